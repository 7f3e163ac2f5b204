/*
 * Keeps six settings, in the fixed order ad, dc, uid, pw, guid, auth, as one line of
 * semicolon-separated encrypted fields in a credentials file. By default that file is
 * credentials.lic, in a folder named after the product under the common application data folder.
 * InitLicFile and ReadFromString create the file with six encrypted "0" values when it is missing.
 * WriteTo encrypts one value and hands it to WriteToString, which reads the whole line, swaps in
 * the field for the type, deletes the file and writes the new line. ReadFrom splits the line and
 * decrypts the field for the type, and Encrypter and Decrypter share fixed key arguments so values
 * round-trip.
 */
using System;
using System.IO;
using FenriRio.Security;

namespace FenriRio.IO
{
    /// <summary>
    /// Reads and writes a credentials file holding encrypted, semicolon-separated
    /// settings for this application. It won't check password valid.
    /// </summary>
    public static class Configuration
    {
        /// <summary>
        /// Input the setting to update in credentials file
        /// </summary>
        /// <param name="type"></param>
        /// <param name="content"></param>
        /// <returns>Return if exists, success or not</returns>
        public static bool WriteTo(string type, string content, string filelocation)
        {
            // The value is encrypted here, so WriteToString only places already-encrypted text
            // into a field; a null content throws before the file is touched.
            return WriteToString(filelocation, type, Encrypter(content.ToString()));
        }

        public static bool WriteTo(string type, string content)
        {
            // Builds the default path, the same one InitLicFile and the one-argument ReadFrom use,
            // so all three work on the same file.
            return WriteToString(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\" + System.Windows.Forms.Application.ProductName + "\\credentials.lic",type, Encrypter(content.ToString()));
        }

        public static bool InitLicFile()
        {
            bool result = false;

            // true means the file was already there; its contents are not checked.
            if (System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\" + System.Windows.Forms.Application.ProductName + "\\credentials.lic") == true)
            {
                result = true;
            }
            else
            {
                    // The product folder is created first because StreamWriter does not create
                    // missing directories; CreateDirectory does nothing if the folder already
                    // exists.
                    System.IO.Directory.CreateDirectory(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\" + System.Windows.Forms.Application.ProductName); 
                    System.IO.TextWriter tw = new System.IO.StreamWriter(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + 
                        "\\" + System.Windows.Forms.Application.ProductName + "\\credentials.lic");
                    // Writes six encrypted "0" fields, one per setting, so a later split finds
                    // indexes 0 to 5.
                    tw.WriteLine(Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0"));   
                    tw.Close();
                    // false tells the caller the file is new and holds only defaults.
                    result = false;
            }

            return result;
        }

        /// <summary>
        /// Output the setting in credentials file
        /// </summary>
        /// <param name="type"></param>
        /// <returns>Return if not exists return ERROR</returns>
        public static string ReadFrom(string type, string filelocation)
        {
            string result = "[ERROR]";
            try
            {
                // Only the first line of the file is read. A missing file is created with defaults
                // first; an empty file yields a null line, which makes Split throw, and the catch
                // returns "[ERROR]".
                string content = ReadFromString(filelocation);
                //Split content
                string[] SplitArray = content.Split(';');

                // The field index follows the write order: ad 0, dc 1, uid 2, pw 3, guid 4, auth
                // 5. For a line "A;B;C;D;E;F", "pw" decrypts D. A line with fewer fields throws an
                // index error, which is caught below, while a field that fails to decrypt gives an
                // empty string rather than "[ERROR]".
                if (type == "ad")
                {
                    result = Decrypter(SplitArray[0]);
                }
                else if (type == "dc")
                {
                    result = Decrypter(SplitArray[1]);
                }
                else if (type == "uid")
                {
                    result = Decrypter(SplitArray[2]);
                }
                else if (type == "pw")
                {
                    result = Decrypter(SplitArray[3]);
                }
                else if (type == "guid")
                {
                    result = Decrypter(SplitArray[4]);
                }
                else if (type == "auth")
                {
                    result = Decrypter(SplitArray[5]);
                }
                else
                {
                    // An unknown type raises no exception, so it returns this text rather than
                    // "[ERROR]".
                    result = "[Error in content type. return null]";
                }
            }
            catch
            {
                result = "[ERROR]";
            }

            return result;
        }

        public static string ReadFrom(string type)
        {
            string result = "[error]";
          
            try
            {
                // Does the same lookup as the overload above, on the default path.
                string content = ReadFromString(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\" + System.Windows.Forms.Application.ProductName + "\\credentials.lic");
                //Split content
                string[] SplitArray = content.Split(';');

                if (type == "ad")
                {
                    result = Decrypter(SplitArray[0]);
                }
                else if (type == "dc")
                {
                    result = Decrypter(SplitArray[1]);
                }
                else if (type == "uid")
                {
                    result = Decrypter(SplitArray[2]);
                }
                else if (type == "pw")
                {
                    result = Decrypter(SplitArray[3]);
                }
                else if (type == "guid")
                {
                    result = Decrypter(SplitArray[4]);
                }
                else if (type == "auth")
                {
                    result = Decrypter(SplitArray[5]);
                }
                else
                {
                    result = "[Error in content type. return null]";
                }
            }
            catch
            {
                result = "[ERROR]";
            }

            return result;
        }

        /// <summary>
        /// Core to write file
        /// </summary>
        /// <param name="path"></param>
        /// <param name="type"></param>
        /// <param name="content"></param>
        /// <returns></returns>
        private static bool WriteToString(string path, string type, string content)
        {
            bool result = false;
            string ReStr = "";

            try
            {
                // Reading first preserves the other five fields. ReadFromString creates a missing
                // file with defaults, so a first write still has six fields to splice into.
                string content_result = ReadFromString(path);
                //Split content
                string[] SplitArray = content_result.Split(';');

                if (type == "ad")
                {
                    // For example, the old line "a;b;c;d;e;f" with type "ad" and new encrypted
                    // value X becomes "X;b;c;d;e;f". Any fields past index 5 in the old line are
                    // dropped.
                    ReStr = content + ";" + SplitArray[1] + ";" + SplitArray[2] + ";" + SplitArray[3] + ";" + SplitArray[4] + ";" + SplitArray[5];
                    result = true;
                }
                else if (type == "dc")
                {
                    ReStr = SplitArray[0] + ";" + content + ";" + SplitArray[2] + ";" + SplitArray[3] + ";" + SplitArray[4] + ";" + SplitArray[5];
                    result = true;
                }
                else if (type == "uid")
                {
                    ReStr = SplitArray[0] + ";" + SplitArray[1] + ";" + content + ";" + SplitArray[3] + ";" + SplitArray[4] + ";" + SplitArray[5];
                    result = true;
                }
                else if (type == "pw")
                {
                    ReStr = SplitArray[0] + ";" + SplitArray[1] + ";" + SplitArray[2] + ";" + content + ";" + SplitArray[4] + ";" + SplitArray[5];
                    result = true;
                }
                else if (type == "guid")
                {
                    ReStr = SplitArray[0] + ";" + SplitArray[1] + ";" + SplitArray[2] + ";" + SplitArray[3] + ";" + content + ";" + SplitArray[5];
                    result = true;
                }
                else if (type == "auth")
                {
                    ReStr = SplitArray[0] + ";" + SplitArray[1] + ";" + SplitArray[2] + ";" + SplitArray[3] + ";" + SplitArray[4] + ";" + content;
                    result = true;
                }
                else
                {
                    //Clean old file username and password.
                    ReStr = Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0");
                    // An unknown type still rewrites the file, replaces every setting with
                    // encrypted "0" and reports false.
                    result = false;
                }
            }
            catch
            {
                // A read or split failure, such as an empty file or fewer than six fields, also
                // resets all six fields before the file is rewritten.
                ReStr = Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0");
                result = false;
            }

            if (File.Exists(path) == true)
            {
                // The old file is deleted and then written fresh with the single new line.
                File.Delete(path);
            }

            // If the folder is missing, this StreamWriter throws, and because it is outside the
            // try the exception leaves the method.
            TextWriter tw = new StreamWriter(path);

            tw.WriteLine(ReStr);

            tw.Close();

            return result;
        }

        /// <summary>
        /// Read from file
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        private static string ReadFromString(string path)
        {
            string result = "";
            if (File.Exists(path) == true)
            {
                if (path.Length > 0)
                {
                    TextReader tr = new StreamReader(path);
                    // Only the first line is returned. ReadLine gives null for an empty file, and
                    // each caller's Split then throws inside its own try.
                    result = tr.ReadLine();
                    //Close for the next operator to avoid IO secure issue.
                    tr.Close();
                }
                else
                {
                    //File path is empty.
                }
            }
            else
            {
                // A missing file is created on read with six encrypted "0" fields, and that same
                // default line is returned.
                TextWriter tw = new StreamWriter(path);
                result = Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0") + ";" + Encrypter("0");
                tw.WriteLine(result);
                tw.Close();
            }

            return result;
        }

        private static string Decrypter(string code)
        {
            string result = "";

            try
            {
                // These arguments must match Encrypter's exactly, or stored fields cannot be read
                // back. Any exception is swallowed and an empty string is returned.
                result = Crypto.Decrypt(code, "<passphrase>", "<salt>", "MD5", 1024, "<init-vector>", 256);
            }
            catch
            {
            }

            return result;
        }

        private static string Encrypter(string code)
        {
            string result = "";

            try
            {
                // On failure an empty string is returned, and WriteTo would store it in the field
                // as it is.
                result = Crypto.Encrypt(code, "<passphrase>", "<salt>", "MD5", 1024, "<init-vector>", 256);
            }
            catch
            {
            }

            return result;
        }
    }
}
