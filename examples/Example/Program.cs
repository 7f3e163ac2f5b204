using System;
using FenriRio.IO;
using FenriRio.Net.AdUtility;

// Calls the libraries as a caller would:
//   init                                  creates the default credentials file
//   write TYPE CONTENT [FILE]             stores one setting (ad, dc, uid, pw, guid, auth)
//   read TYPE [FILE]                      prints one setting
//   domain|forest NAMES [DELIMITER [USER PASSWORD DOMAIN]]
//                                         tells whether any of NAMES is a domain controller
class Program
{
    static void Main(string[] args)
    {
        switch (args[0])
        {
            case "init":
                Console.WriteLine(Configuration.InitLicFile());
                break;
            case "write":
                Console.WriteLine(args.Length > 3 ? Configuration.WriteTo(args[1], args[2], args[3]) : Configuration.WriteTo(args[1], args[2]));
                break;
            case "read":
                Console.WriteLine(args.Length > 2 ? Configuration.ReadFrom(args[1], args[2]) : Configuration.ReadFrom(args[1]));
                break;
            case "domain":
                Console.WriteLine(args.Length > 3 ? DcUtility.DomainControllerExistsInDomain(args[1], args[2], args[3], args[4], args[5])
                    : args.Length > 2 ? DcUtility.DomainControllerExistsInDomain(args[1], args[2]) : DcUtility.DomainControllerExistsInDomain(args[1]));
                break;
            case "forest":
                Console.WriteLine(args.Length > 3 ? DcUtility.DomainControllerExistsInForest(args[1], args[2], args[3], args[4], args[5])
                    : args.Length > 2 ? DcUtility.DomainControllerExistsInForest(args[1], args[2]) : DcUtility.DomainControllerExistsInForest(args[1]));
                break;
        }
    }
}
