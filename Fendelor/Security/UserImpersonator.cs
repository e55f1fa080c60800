using System;
using System.Reflection;
using System.Security.Principal;
using System.Runtime.InteropServices;
using System.Threading;
using System.Web;
using Fendelor.Logging;
using Fendelor.Tuple;


namespace Fendelor.Security
{
    /// <summary>
    /// Wrap an instance in a using block so Dispose reverts the identity and closes the logon
    /// handle. WindowsIdentity.Impersonate applies only to the calling thread, so Undo or Dispose
    /// should run on that same thread.
    /// </summary>
    public class UserImpersonator : IDisposable
    {
        #region Native Methods

        private enum LogonProvider : uint
        {
            Default = 0, // default for platform (use this!)
            WinNT35 = 1,
            WinNT40 = 2, // uses NTLM
            WinNT50 = 3  // negotiates Kerb or NTLM
        }

        [DllImport("advapi32.dll", EntryPoint = "LogonUser", SetLastError = true)]  
        private static extern bool LogonUser(
            string principal,  
            string authority,  
            string password,  
            LogonSessionType logonType,  
            UserImpersonator.LogonProvider logonProvider,  
            out IntPtr token);  

        [DllImport("kernel32.dll", EntryPoint = "CloseHandle", SetLastError = true)]  
        private static extern bool CloseHandle(IntPtr handle);

        #endregion

        #region Fields

        private WindowsImpersonationContext _impersonatedUser = null;
        private IntPtr _token = IntPtr.Zero;
        private bool _impersonated = false; // true when this object has successfully impersonated another user

        #endregion
    
        #region Public Methods

         /// <summary>
         /// Impersonate as the user with the given user name and password
         /// </summary>
         /// <returns>True if impersonation is successful</returns>
        public bool Impersonate(string userName, string password)
        {
           // Without an explicit session type, a Network logon is used.
           return Impersonate(userName, password, LogonSessionType.Network);
        }

        public bool Impersonate(string userName, string password, LogonSessionType sessionType)
        {
            // The context and token fields are about to be overwritten, so they must be released
            // first. Otherwise the earlier identity could not be reverted and its handle would
            // leak.
            if (_impersonated)
                Undo(); // already have a user impersonated, but before we impersonate another user, undo the current impersonation first

            // The check comes after Undo, so a rejected call still drops any earlier
            // impersonation.
            if (String.IsNullOrEmpty(userName) || String.IsNullOrEmpty(password))
            {
                throw new ArgumentException();
            }

            try
            {
                Pair<string, string> user = parseUserName(userName);
                _impersonated = LogonUser(user.First, user.Second, password, sessionType, LogonProvider.Default, out _token);
                if (_impersonated)
                {
                    WindowsIdentity identity = new WindowsIdentity(_token);
                    _impersonatedUser = identity.Impersonate();                    
                }
                else
                    Logger.Log(LogLevel.Error, String.Format("Unable to impersonate user {0}.", userName), MethodBase.GetCurrentMethod());
            }
            catch (Exception e)
            {
                _impersonated = false;
                if (!string.IsNullOrEmpty(userName))
                    Logger.Log(LogLevel.Error, e, String.Format("Unable to impersonate {0}.", userName), MethodBase.GetCurrentMethod());
                else
                    Logger.Log(LogLevel.Error, e, MethodBase.GetCurrentMethod());
            }

            return _impersonated;
        }

        /// <summary>
        /// Impersonate as the user represented by the current thread's or request's WindowsIdentity
        /// </summary>
        /// <returns>True if impersonation is successful</returns>
        public bool Impersonate()
        {
            // A non-Windows identity, such as one from forms authentication, becomes null through
            // the "as" cast, so the overload below throws ArgumentNullException.
            return Impersonate(currentIdentity as WindowsIdentity);
        }

        /// <summary>
        /// Impersonate using the given <see cref="WindowsIdentity"/>
        /// </summary>
        /// <param name="identity">The identity used in the impersonation</param>
        /// <returns>True if impersonation is successful</returns>
        public bool Impersonate(WindowsIdentity identity)
        {
            if (_impersonated)
                Undo(); // already have a user impersonated, but before we impersonate another user, undo the current impersonation first

            if (identity == null)
            {
                throw new ArgumentNullException("Unable to impersonate because the identity is null.");
            }

            try
            {
                _impersonatedUser = identity.Impersonate();
                _impersonated = true;
            }
            catch (Exception e)
            {
                _impersonated = false;
                if (identity != null && !string.IsNullOrEmpty(identity.Name))
                    Logger.Log(LogLevel.Error, e, String.Format("Unable to impersonate {0}.", identity.Name), MethodBase.GetCurrentMethod());
                else
                    Logger.Log(LogLevel.Error, e, MethodBase.GetCurrentMethod());
            }

            return _impersonated;
        }
        
        /// <summary>
        /// Undo the impersonation
        /// </summary>
        public void Undo()
        {
            if (_impersonatedUser != null)
            {
                // Revert to the original identity before closing the token it was created from.
                _impersonatedUser.Undo();
                _impersonatedUser = null;
            }
            // A token exists only after a LogonUser call. Identity-based impersonation leaves it
            // zero.
            if (_token != IntPtr.Zero)
            {
                CloseHandle(_token);
                _token = IntPtr.Zero;
            }

            _impersonated = false;
        }

        #endregion

        #region Private Properties

        /// <summary>
        /// Get the current user (thread or request).
        /// </summary>
        IIdentity currentIdentity
        {
            get
            {
                IIdentity identity = null;

                // The request's user takes precedence over the thread principal whenever an HTTP
                // context exists.
                if (HttpContext.Current != null && HttpContext.Current.User != null && HttpContext.Current.User.Identity != null)
                {
                    identity = HttpContext.Current.User.Identity;
                }
                else if (Thread.CurrentPrincipal != null)
                {
                    identity = Thread.CurrentPrincipal.Identity;
                }

                return identity;
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Parses a userName into domain and username components
        /// </summary>
        /// <param name="userName">Either a username or a domain\username combo.</param>
        /// <returns>Pair where the First element is the username and the Second element is the domain.</returns>
        private Pair<string, string> parseUserName(string userName)
        {
            Pair<string, string> user = new Pair<string, string>(userName, string.Empty);
            // Split with a count of 2 keeps any later backslashes in the user part. For example,
            // "CORP\svc" gives First "svc" and Second "CORP", and "a\b\c" gives Second "a" and
            // First "b\c". With no backslash, Second stays empty.
            if (userName.IndexOf(@"\") > -1)
            {
                string[] nameSplit = userName.Split(@"\".ToCharArray(), 2);
                if (nameSplit.Length > 0)
                {
                    // ".\name" means a local account, so the machine name replaces the dot.
                    if (String.Compare(nameSplit[0], ".", StringComparison.InvariantCulture) == 0)
                        user.Second = Environment.MachineName;
                    else
                        user.Second = nameSplit[0];                        
                }

                if (nameSplit.Length > 1)
                {
                    user.First = nameSplit[1];
                }
            }
            return user;
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            // The handle is already closed here, so the finalizer has nothing left to do.
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing && _impersonatedUser != null)
            {
                _impersonatedUser.Undo();
                _impersonatedUser = null;
            }
            if (_token != IntPtr.Zero)
            {
                CloseHandle(_token);
                _token = IntPtr.Zero;
            }
            _impersonated = false;
        }

        #endregion

        #region Destructor

        /// <summary>
        /// The finalizer only closes the native handle. The impersonation context is a managed
        /// object that may already be finalized, so it is touched only when disposing is true.
        /// </summary>
        ~UserImpersonator()
        {
            Dispose(false);
        }
        
        #endregion
    }
}
