// Stand-in for the System.DirectoryServices.ActiveDirectory members that FenriRio.Net.AdUtility
// and Tray Users call, which Mono leaves unimplemented. The current domain is the one that
// USERDNSDOMAIN names, as Windows sets it for a domain logon; domains and domain controllers are
// read from the directory, binding as the current login (anonymously).
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Novell.Directory.Ldap;

namespace System.DirectoryServices.ActiveDirectory
{
    public enum DirectoryContextType { Domain }

    public class DirectoryContext
    {
        /// <summary>A null username binds as the current login.</summary>
        public DirectoryContext(DirectoryContextType contextType, string name, string username, string password)
        {
            Name = name;
            UserName = username;
            Password = password;
        }
        public string Name { get; }
        internal string UserName { get; }
        internal string Password { get; }
    }

    public class ActiveDirectoryOperationException : Exception
    {
        public ActiveDirectoryOperationException(string message) : base(message) { }
    }

    public class Domain
    {
        readonly DirectoryContext context;

        internal Domain(string name, DirectoryContext context = null)
        {
            Name = name;
            this.context = context;
        }

        public string Name { get; }

        public static Domain GetCurrentDomain()
        {
            using (var c = Ldap.Open(CurrentDomainName()))
                return new Domain(DnsName(c.RootDse("defaultNamingContext")));
        }

        /// <summary>
        /// Only wraps the name in this stub; the real GetDomain contacts the domain and throws if
        /// it cannot be found.
        /// </summary>
        public static Domain GetDomain(DirectoryContext context) => new Domain(context.Name, context);

        /// <summary>The computer objects with the SERVER_TRUST_ACCOUNT bit of userAccountControl.</summary>
        public DomainControllerCollection DomainControllers
        {
            get
            {
                // Binds anonymously even when the Domain came from a context with a user, unlike
                // the real class, which uses the context's credentials.
                using (var c = Ldap.Open(Name))
                    return new DomainControllerCollection(c.Search(DistinguishedName(Name), LdapConnection.SCOPE_SUB,
                        "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))", new[] { "dNSHostName" })
                        .Select(e => new DomainController(e.getAttribute("dNSHostName").StringValue, this)).ToList());
            }
        }

        public DirectoryEntry GetDirectoryEntry() => new DirectoryEntry("LDAP://" + Name + "/" + DistinguishedName(Name), context?.UserName, context?.Password);

        internal static string CurrentDomainName() => Environment.GetEnvironmentVariable("USERDNSDOMAIN")
            ?? throw new ActiveDirectoryOperationException("Current security context is not associated with an Active Directory domain or forest.");

        internal static string DistinguishedName(string dnsName) => "DC=" + string.Join(",DC=", dnsName.Split('.'));

        internal static string DnsName(string distinguishedName) => string.Join(".", distinguishedName.Split(',').Select(p => p.Substring(p.IndexOf('=') + 1)));
    }

    public class DomainController
    {
        internal DomainController(string name, Domain domain)
        {
            Name = name;
            Domain = domain;
        }

        /// <summary>The DNS host name.</summary>
        public string Name { get; }

        public Domain Domain { get; }

        public DirectorySearcher GetDirectorySearcher() => new DirectorySearcher(new DirectoryEntry("LDAP://" + Name + "/" + Domain.DistinguishedName(Domain.Name)));
    }

    public class DomainControllerCollection : ReadOnlyCollection<DomainController>
    {
        internal DomainControllerCollection(IList<DomainController> list) : base(list) { }
    }

    public class Forest
    {
        readonly string host, partitions;

        Forest(string host, string partitions)
        {
            this.host = host;
            this.partitions = partitions;
        }

        public static Forest GetCurrentForest()
        {
            string host = Domain.CurrentDomainName();
            using (var c = Ldap.Open(host))
                return new Forest(host, "CN=Partitions," + c.RootDse("configurationNamingContext"));
        }

        /// <summary>The domains' crossRef objects under CN=Partitions.</summary>
        public DomainCollection Domains
        {
            get
            {
                using (var c = Ldap.Open(host))
                    return new DomainCollection(c.Search(partitions, LdapConnection.SCOPE_ONE, "(&(objectClass=crossRef)(nETBIOSName=*))", new[] { "dnsRoot" })
                        .Select(e => new Domain(e.getAttribute("dnsRoot").StringValue)).ToList());
            }
        }
    }

    public class DomainCollection : ReadOnlyCollection<Domain>
    {
        internal DomainCollection(IList<Domain> list) : base(list) { }
    }
}
