/*
 * Holds the login that every service call sends and reports the service version. LogIn stores the
 * user name and the password encrypted by ClassSecEncrypt, and LogOff clears both. The request
 * methods of Config read these values through theUser and theEncryptedPassword. All three
 * GetVersion overloads go through localGetVersion. That method calls GetOPCWCF for the node and
 * then reads m_LastWelreZoVersion. On an exception it zeroes that version and removes the node's
 * entry from m_colOPCWCF.
 */
using System;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {
        // The login of this component, sent with every call: the user name and the password as
        // ClassSecEncrypt encrypts it ("" for an empty password), both "" when nobody is logged in.
        private string m_UserName = "";
        private string m_EncryptedPassword = "";

        private string theUser()
        {
            return m_UserName;
        }

        private string theEncryptedPassword()
        {
            return m_EncryptedPassword;
        }

        [Description("The LogIn Function sets the user name and password that every later call of the component sends to the FENREVEL Service.\r" +
    "UserName is the user to log in as.\r" +
    "Password is the password of the user.")]
        public void LogIn(string UserName, string Password)
        {
            // A null user name is stored as "", so theUser never returns null.
            m_UserName = UserName ?? "";
            // The password is cleared first, so an empty or null Password leaves "" instead of
            // keeping the previous encrypted value.
            m_EncryptedPassword = "";
            if (!string.IsNullOrEmpty(Password))
            {
                // A new ClassSecEncrypt is built on each LogIn and is used only for this one
                // encryption.
                ClassSecEncrypt Crypto = new ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER");
                m_EncryptedPassword = Crypto.EncryptData(Password);
            }
        }

        [Description("The LogOff Function clears the user name and password set by the LogIn method.")]
        public void LogOff()
        {
            // After LogOff, later calls send "" for both the user name and the password.
            m_UserName = "";
            m_EncryptedPassword = "";
        }

        [Description("The GetVersion Function returns the version of the FENREVEL Service.\r" +
    "Returns 0 if service is not reachable.\r" +
    "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.")]
        public int GetVersion(string NetworkNode)
        {
            // This overload discards ErrorString, so the caller sees a failure only as a return of
            // 0.
            string ErrorString = "Success";
            return localGetVersion(NetworkNode, ref ErrorString, "");
        }

        [Description("The GetVersion Function returns the version of the FENREVEL Service.\r" +
    "Returns 0 if service is not reachable.\r" +
    "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
    "ErrorString will be set to Success when function is successful and an error message when in error.")]
        public int GetVersion(string NetworkNode, ref string ErrorString)
        {
            return localGetVersion(NetworkNode, ref ErrorString, "");
        }

        [Description("The GetVersion Function returns the version of the FENREVEL Service.\r" +
    "Returns 0 if service is not reachable.\r" +
    "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
    "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
    "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetVersion(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            return localGetVersion(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// The version GetOPCWCF negotiated with the node, or 0 with ErrorString set when the
        /// service cannot be reached.
        /// </summary>
        private int localGetVersion(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // A blank node means localhost. The same name is used as the key removed from
            // m_colOPCWCF on failure.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            ErrorString = "Success";
            try
            {
                // The return value is ignored. The version is read afterwards from
                // m_LastWelreZoVersion, so this call must come before the check.
                GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Any value below 1 counts as unreachable, including the 0 left behind by an
                // earlier failure.
                if (m_LastWelreZoVersion < 1)
                {
                    ErrorString = "Unable to access service";
                    return 0;
                }
                return m_LastWelreZoVersion;
            }
            catch (Exception ex)
            {
                // Later calls see version 0, and this node's entry is removed. The empty catch
                // keeps a failing Remove from replacing the original exception message.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch { }
                ErrorString = "Error obtaining version, Exception: " + ex.Message;
                return 0;
            }
        }
    }
}
