using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.DirectoryServices;
using System.DirectoryServices.ActiveDirectory;
using System.Net;
using System.Runtime.InteropServices;
using System.Security.Principal;

namespace FenriRio.Net.AdUtility
{
    public static class DcUtility
    {
        #region Main Methods
        #region Checking the Current Domain
        /// <summary>
        /// Checks the current domain for a list of domain controllers.  If any are found, the method returns "true".
        /// </summary>
        /// <param name="serverNames">The name of servers or ip addresses to check
        /// against the current domain.</param>
        /// <param name="username">The username to use during the query.</param>
        /// <param name="password">The password to use during the query.</param>
        /// <param name="domain">The domain to use during the query.</param>
        /// <returns>Returns true if any of the given servers are found on the current
        /// domain.</returns>
        public static bool DomainControllerExistsInDomain(string[] serverNames, string username, string password, string domain)
        {
            return DomainControllerExistsInternal(new List<string>(serverNames), false, username, password, domain);
        }
        /// <summary>
        /// Checks the current domain for a list of domain controllers.  If any are found, the method returns "true".
        /// </summary>
        /// <param name="serverNames">The name of servers or ip addresses to check
        /// against the current domain.</param>
        /// <param name="deliminator">The deliminator used in the string of server names.</param>
        /// <param name="username">The username to use during the query.</param>
        /// <param name="password">The password to use during the query.</param>
        /// <param name="domain">The domain to use during the query.</param>
        /// <returns>Returns true if any of the given servers are found on the current
        /// domain.</returns>
        public static bool DomainControllerExistsInDomain(string serverNames, string deliminator, string username, string password, string domain)
        {
            return DomainControllerExistsInDomain(serverNames.Split(deliminator.ToCharArray()), username, password, domain);
        }
        /// <summary>
        /// Checks the current domain for a list of domain controllers.  If any are found, the method returns "true".
        /// </summary>
        /// <param name="serverNames">The name of servers or ip addresses to check
        /// against the current domain.</param>
        /// <param name="deliminator">The deliminator used in the string of server names.</param>
        /// <returns>Returns true if any of the given servers are found on the current
        /// domain.</returns>
        public static bool DomainControllerExistsInDomain(string serverNames, string deliminator)
        {
            return DomainControllerExistsInDomain(serverNames, deliminator, null, null, null);
        }
        /// <summary>
        /// Checks the current domain for a list of domain controllers.  If any are found, the method returns "true".
        /// </summary>
        /// <param name="serverNames">The name of servers or ip addresses to check
        /// against the current domain.</param>
        /// <returns>Returns true if any of the given servers are found on the current
        /// domain.</returns>
        public static bool DomainControllerExistsInDomain(string serverNames)
        {
            return DomainControllerExistsInDomain(serverNames, ";", null, null, null);
        }
        #endregion
        #region Checking the Current Forest
        /// <summary>
        /// Checks the current forest for a list of domain controllers.  If any are found, the method returns "true".
        /// </summary>
        /// <param name="serverNames">The name of servers or ip addresses to check
        /// against the current forest.</param>
        /// <param name="username">The username to use during the query.</param>
        /// <param name="password">The password to use during the query.</param>
        /// <param name="domain">The domain to use during the query.</param>
        /// <returns>Returns true if any of the given servers are found on the current
        /// forest.</returns>
        public static bool DomainControllerExistsInForest(string[] serverNames, string username, string password, string domain)
        {
            return DomainControllerExistsInternal(new List<string>(serverNames), true, username, password, domain);
        }
        /// <summary>
        /// Checks the current forest for a list of domain controllers.  If any are found, the method returns "true".
        /// </summary>
        /// <param name="serverNames">The name of servers or ip addresses to check
        /// against the current forest.</param>
        /// <param name="deliminator">The deliminator used in the string of server names.</param>
        /// <param name="username">The username to use during the query.</param>
        /// <param name="password">The password to use during the query.</param>
        /// <param name="domain">The domain to use during the query.</param>
        /// <returns>Returns true if any of the given servers are found on the current
        /// forest.</returns>
        public static bool DomainControllerExistsInForest(string serverNames, string deliminator, string username, string password, string domain)
        {
            return DomainControllerExistsInForest(serverNames.Split(deliminator.ToCharArray()), username, password, domain);
        }
        /// <summary>
        /// Checks the current forest for a list of domain controllers.  If any are found, the method returns "true".
        /// </summary>
        /// <param name="serverNames">The name of servers or ip addresses to check
        /// against the current forest.</param>
        /// <param name="deliminator">The deliminator used in the string of server names.</param>
        /// <returns>Returns true if any of the given servers are found on the current
        /// forest.</returns>
        public static bool DomainControllerExistsInForest(string serverNames, string deliminator)
        {
            return DomainControllerExistsInForest(serverNames, deliminator, null, null, null);
        }
        /// <summary>
        /// Checks the current forest for a list of domain controllers.  If any are found, the method returns "true".
        /// </summary>
        /// <param name="serverNames">The name of servers or ip addresses to check
        /// against the current forest.</param>
        /// <returns>Returns true if any of the given servers are found on the current
        /// forest.</returns>
        public static bool DomainControllerExistsInForest(string serverNames)
        {
            return DomainControllerExistsInForest(serverNames, ";", null, null, null);
        }
        #endregion

        private static bool DomainControllerExistsInternal(List<string> serverNames, bool checkForest, string username, string password, string domain)
        {
            if (UseImpersonation(username, password, domain))
            {
                using (Impersonator impersonator = new Impersonator(username, domain, password))
                {
                    return DomainControllerExistsInternal(serverNames, checkForest);
                }
            }
            else
            {
                return DomainControllerExistsInternal(serverNames, checkForest);
            }
        }
        private static bool DomainControllerExistsInternal(List<string> serverNames, bool checkForest)
        {
            bool result = false;
            // Loop throught he list of domains, checking for the server
            if (checkForest)
            {
                Forest forest = Forest.GetCurrentForest();
                foreach (Domain domain in forest.Domains)
                {
                    foreach (string server in serverNames)
                    {
                        result = DomainControllerExistsInternal(domain, server);
                        if (result)
                            break;
                    }
                    if (result)
                        break;
                }
            }
            else
            {
                foreach (string server in serverNames)
                {
                    result = DomainControllerExistsInternal(Domain.GetCurrentDomain(), server);
                    if (result)
                        break;
                }
            }
            return result;
        }
        private static bool DomainControllerExistsInternal(Domain domain, string serverName)
        {
            bool results = false;
            // Loop through the domain controllers looking for a match.
            foreach (DomainController domainController in domain.DomainControllers)
            {
                // Check to see if the user enter a phrase with a deilim
                string shortName = null;
                if (serverName.Contains("."))
                {
                    shortName = serverName.Split('.')[0];
                }
                else
                    shortName = serverName;

                // Start comparison using NetBIOS name and Full name.
                if (domainController.Name.ToLower().Split('.')[0] == serverName.Trim().ToLower())
                {
                    results = true;
                    break;
                }
                if (domainController.Name.ToLower() == shortName.Trim().ToLower())
                {
                    results = true;
                    break;
                }
                if (domainController.Name.ToLower() == serverName.Trim().ToLower())
                {
                    results = true;
                    break;
                }
                // An IP address is compared with the addresses that the controller's name resolves to.
                if (IPAddress.TryParse(serverName.Trim(), out IPAddress address) && Array.IndexOf(Dns.GetHostAddresses(domainController.Name), address) >= 0)
                {
                    results = true;
                    break;
                }
            }
            return results;
        }
        private static bool UseImpersonation(string username, string password, string domain)
        {
            if (!string.IsNullOrEmpty(username))
            {
                if (!string.IsNullOrEmpty(password))
                {
                    if (!string.IsNullOrEmpty(domain))
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        #endregion
    }
    #region The Private Class
    /// <summary>
    ///  Allows code to be executed under the security context of a specified user account.
    /// </summary>
   internal sealed class Impersonator : IDisposable
    {
        #region Private Member
        // Declare the WindowsImpersonationContext object.
        WindowsImpersonationContext _impersonationContext = null;
        #endregion
       #region Constructors

       /// <summary>
        /// Constructor.Starts the impersonation with the given credentials.Please note that the account that instantiates the Impersonator class 
        /// needs to have the 'Act as part of operating system' privilege set.
        /// </summary>
        /// <param name="userName">The name of the user to act as.</param>
        /// <param name="domainName">The domain name of the user to act as.</param>
        /// <param name="password">The password of the user to act as.</param>
        public Impersonator(string userName, string domainName, string password)
        {
            ImpersonateValidUser(userName, domainName, password);
        }

        #endregion
        #region Private Functions

        /// <summary>
        /// Does the actual impersonation.
        /// </summary>
        /// <param name="userName">The name of the user to act as.</param>
        /// <param name="domain">The domain name of the user to act as.</param>
        /// <param name="password">The password of the user to act as.</param>
        private void ImpersonateValidUser(String userName, String domain, String password)
        {
            WindowsIdentity tempWindowsIdentity = null;
            IntPtr token = IntPtr.Zero;
            IntPtr tokenDuplicate = IntPtr.Zero;
            try
            {
                // Try to revert to self.
                if (NativeMethods.RevertToSelf())
                {
                    if (NativeMethods.LogonUser(userName, domain, password, NativeMethods.LOGON32_LOGON_INTERACTIVE, NativeMethods.LOGON32_PROVIDER_DEFAULT, ref token) != 0)
                    {
                        if (NativeMethods.DuplicateToken(token, 2, ref tokenDuplicate) != 0)
                        {
                            tempWindowsIdentity = new WindowsIdentity(tokenDuplicate);
                            _impersonationContext = tempWindowsIdentity.Impersonate();
                        }
                        else
                        {
                            throw new Win32Exception(Marshal.GetLastWin32Error());
                        }
                    }
                    else
                    {
                        throw new Win32Exception(Marshal.GetLastWin32Error());
                    }
                }
                else
                {
                    throw new Win32Exception(Marshal.GetLastWin32Error());
                }
            }
            finally
            {
                // Close the token.
                if (token != IntPtr.Zero)
                {
                    NativeMethods.CloseHandle(token);
                }
                if (tokenDuplicate != IntPtr.Zero)
                {
                    NativeMethods.CloseHandle(tokenDuplicate);
                }
            }
        }
        /// <summary>
        /// Reverts the impersonation.
        /// </summary>
        private void UndoImpersonation()
        {
            if (_impersonationContext != null)
            {
                _impersonationContext.Undo();
            }
        }

        #endregion

        #region IDisposable Members
        /// <summary>
        /// Ends the impersonation.
        /// </summary>
        public void Dispose()
        {
            UndoImpersonation();
        }

        #endregion

    }
    /// <summary>
    /// Wrapper class for setting the impersonation.
    /// </summary>
    internal static class NativeMethods
    {
        internal const int LOGON32_LOGON_INTERACTIVE = 2;
        internal const int LOGON32_PROVIDER_DEFAULT = 0;

        [DllImport("advapi32.dll", CharSet = CharSet.Ansi, SetLastError = true)]
        internal extern static int LogonUser(
            String lpszUserName,
            String lpszDomain,
            String lpszPassword,
            int dwLogonType,
            int dwLogonProvider,
            ref IntPtr phToken);
        /// <summary>
        /// Gets a handle to a duplicate of the specified access token.
        /// </summary>
        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        internal extern static int DuplicateToken(
            IntPtr hToken,
            int impersonationLevel,
            ref IntPtr hNewToken);
        /// <summary>
        /// Terminates the impersonation of a client application.
        /// </summary>
        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        internal extern static bool RevertToSelf();

        /// <summary>
        /// Closes an open object handle.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        internal extern static bool CloseHandle(IntPtr handle);
    }
 #endregion
}
