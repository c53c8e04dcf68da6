/*
 * Exposes the service's tag configuration through public overloads: saving it to a file path,
 * loading it from a path, and exporting it as CSV text, either whole or by chosen columns. Each
 * public overload fills in defaults (an empty node becomes "localhost", an empty remote hosting
 * name means a direct connection) and hands off to a private local method. The local method gets a
 * connection from GetOPCWCF and uses m_LastWelreZoVersion to choose the wire format. Version 300
 * or above, when the connection accepts protobuf, sends a serialized FENREVELPacket through
 * SecureFENREVELProtobuf; any other case sends an object array through SecureWelreZo. On any
 * exception the local method zeroes m_LastWelreZoVersion, drops the cached connection for the node
 * from m_colOPCWCF and reports the failure through ErrorString or an empty result instead of
 * throwing.
 */
using ProtoBuf;
using System;
using System.ComponentModel;
using System.IO;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Direct-connection save that passes an empty remote hosting name; callers read the
        /// outcome from ErrorString, which ends as "Success" or a message.
        /// </summary>
        [Description("The SaveTagConfiguration Subroutine saves the current Tag configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveTagConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // localSaveTagConfiguration resets ErrorString to "Success" before any work, so the
            // value passed in never survives; this check only matters before that call.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localSaveTagConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Save overload taking a remote hosting name; a non-empty name makes every later branch
        /// use the remote packet or array form.
        /// </summary>
        [Description("The SaveTagConfiguration Subroutine saves the current Tag configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveTagConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localSaveTagConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Shared save body. It picks a request format from the last known service version, sends
        /// the path for the service to write to, and maps the reply onto ErrorString. The first
        /// reply element is "Success" or the second holds the message. This method never throws:
        /// failures become messages.
        /// </summary>
        private void localSaveTagConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Repeated here because this private method can be reached with an empty node, and the
            // node is also the key removed from m_colOPCWCF on failure.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF opcwcf = null;

            // Start from "Success" so that only the failure branches below have to write to the
            // string.
            ErrorString = "Success";
            try
            {
                // GetOPCWCF runs before the version check because the comparisons below read
                // m_LastWelreZoVersion; nothing in this method sets that field.
                opcwcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Below 128 neither request format is used and the call reports "Unable to access
                // service"; after a caught exception the field is 0, which also lands here on a
                // later call unless something else updates it.
                if (m_LastWelreZoVersion >= 128)
                {

                    string[] ResultArray = null;

                    // The protobuf form needs both a version of at least 300 and a connection that
                    // says it accepts protobuf; otherwise the legacy object-array form is used
                    // even on newer services.
                    if ((m_LastWelreZoVersion >= 300) && opcwcf.UseProtobuf())
                    {
                        Ver_User_Pass_String PB_String = new Ver_User_Pass_String();
                        PB_String.Version = 1;
                        // Credentials inside the payload depend on version. Below 311 the plain
                        // user and encrypted password go in. At 311 or above with a remote name,
                        // the user is empty and the password field holds the
                        // ABFunctions.ComputeABAsString value. At 311 or above without a remote
                        // name, neither field is set and only the credentials passed to
                        // SecureFENREVELProtobuf travel.
                        if (m_LastWelreZoVersion < 311)
                        {
                            PB_String.UserName = theUser();
                            PB_String.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            PB_String.UserName = "";
                            PB_String.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The path is sent as a string and is interpreted on the service side, not
                        // checked or resolved on this machine.
                        PB_String.StringValue = ConfigurationFilePath;

                        MemoryStream PB_Stream1 = new MemoryStream();
                        // Serialize the inner message first: its bytes become DataAsBytes of the
                        // outer packet, so the payload is encoded twice, once inside the other.
                        Serializer.Serialize(PB_Stream1, PB_String);
                        byte[] PB_Array1 = PB_Stream1.ToArray();

                        MemoryStream PB_Stream = new MemoryStream();

                        // Packet version 2 with LDCMode 1 and LDCHost is used only for a non-empty
                        // remote hosting name; a direct connection sends version 1 with those
                        // fields left unset.
                        FENREVELPacket FENREVELPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacket.Version = 2;
                            FENREVELPacket.LDCMode = 1;
                            FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPacket.Version = 1;
                        }
                        // Save sends command number 78 where the load path sends 80; the rest of
                        // the packet is built the same way in both.
                        FENREVELPacket.CommandNumber = 78;
                        FENREVELPacket.DataAsBytes = PB_Array1;

                        Serializer.Serialize(PB_Stream, FENREVELPacket);
                        byte[] PB_Array = PB_Stream.ToArray();

                        // The final argument tells SecureFENREVELProtobuf whether a remote hosting
                        // name was given, matching the packet version chosen above. The reply
                        // bytes are read back as a protobuf string array in the same
                        // Success/message layout as the legacy reply.
                        ResultArray = Serializer.Deserialize<string[]>(new MemoryStream(opcwcf.SecureFENREVELProtobuf(PB_Array, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Legacy remote form: {2, 1, host, "", method name, arguments}, with
                        // arguments {1, user, encrypted password, path}; ClassByteConvert turns
                        // the array to bytes and the reply back to an object, which is cast to
                        // string[].
                        ResultArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSaveConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                    }
                    else
                    {
                        // Legacy direct form drops the host fields: {1, method name, arguments},
                        // with the same argument array as the remote form.
                        ResultArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSaveConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                    }
                    // A null reply gets a fixed message, since there is no second element to read
                    // an error from.
                    if (ResultArray == null)
                    {
                        ErrorString = "Error Saving Tag Configuration";
                        return;
                    }

                    // Only element 0 is checked against "Success"; on failure element 1 is used as
                    // the message, so a one-element non-success reply throws and is reported by
                    // the catch block.
                    if ((string)(ResultArray.GetValue(0)) != "Success")
                    {
                        ErrorString = (string)(ResultArray.GetValue(1));
                        return;
                    }
                }
                else
                {
                    // Reached only when the version is below 128, whether from an old service or
                    // from a zero left by an earlier failure.
                    ErrorString = "Unable to access service";
                }
                return;
            }
            catch (Exception ex)
            {
                // Zeroing the version makes the next call through these methods fail the 128 check
                // unless the field is set again.
                m_LastWelreZoVersion = 0;
                // Remove is wrapped on its own so that a failure to drop the cached connection
                // cannot hide the original exception message below.
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The message carries only ex.Message; the exception type and stack are not kept.
                ErrorString = "Error Saving Tag Configuration\r\nException: " + ex.Message;
                return;
            }
        }

        /// <summary>
        /// Simplest load form: always localhost, no remote host, and the outcome string is kept
        /// locally, so the caller cannot see whether the load succeeded.
        /// </summary>
        [Description("The LoadTagConfiguration Subroutine saves the current Tag configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadTagConfiguration(string ConfigurationFilePath)
        {
            string ErrorString = "Success";
            localLoadTagConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Load on a chosen node; like the one-argument form it discards the result string.
        /// </summary>
        [Description("The LoadTagConfiguration Subroutine saves the current Tag configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadTagConfiguration(string ConfigurationFilePath, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            localLoadTagConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Load on a chosen node that reports the outcome through ErrorString.
        /// </summary>
        [Description("The LoadTagConfiguration Subroutine saves the current Tag configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadTagConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localLoadTagConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full load form; a non-empty remote hosting name switches every request to the remote
        /// packet or array layout.
        /// </summary>
        [Description("The LoadTagConfiguration Subroutine saves the current Tag configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadTagConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localLoadTagConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Shared load body, built step for step like localSaveTagConfiguration: same version
        /// gates, credential rules and Success/message reply. It differs only in command 80 for
        /// protobuf and "SecureLoadConfiguration" for the legacy form.
        /// </summary>
        private void localLoadTagConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF opcwcf = null;

            // Reset before the try so every return path below leaves either "Success" or a
            // specific message.
            ErrorString = "Success";
            try
            {
                opcwcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {

                    string[] ResultArray = null;

                    // Same protobuf gate as in save: version 300 or above and UseProtobuf both
                    // true.
                    if ((m_LastWelreZoVersion >= 300) && opcwcf.UseProtobuf())
                    {
                        Ver_User_Pass_String PB_String = new Ver_User_Pass_String();
                        PB_String.Version = 1;
                        // Same three-way credential rule as in save: plain credentials below 311,
                        // the computed value with an empty user for remote hosts at 311 and above,
                        // and nothing at 311 and above for direct connections.
                        if (m_LastWelreZoVersion < 311)
                        {
                            PB_String.UserName = theUser();
                            PB_String.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            PB_String.UserName = "";
                            PB_String.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        PB_String.StringValue = ConfigurationFilePath;

                        MemoryStream PB_Stream1 = new MemoryStream();
                        Serializer.Serialize(PB_Stream1, PB_String);
                        byte[] PB_Array1 = PB_Stream1.ToArray();

                        MemoryStream PB_Stream = new MemoryStream();

                        FENREVELPacket FENREVELPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacket.Version = 2;
                            FENREVELPacket.LDCMode = 1;
                            FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPacket.Version = 1;
                        }
                        // Command 80 is the only field that differs from the save packet.
                        FENREVELPacket.CommandNumber = 80;
                        FENREVELPacket.DataAsBytes = PB_Array1;

                        Serializer.Serialize(PB_Stream, FENREVELPacket);
                        byte[] PB_Array = PB_Stream.ToArray();

                        // The reply is read as a string array, Success in element 0 or a message
                        // in element 1.
                        ResultArray = Serializer.Deserialize<string[]>(new MemoryStream(opcwcf.SecureFENREVELProtobuf(PB_Array, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Legacy remote load: {2, 1, host, "", "SecureLoadConfiguration", {1,
                        // user, encrypted password, path}}.
                        ResultArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureLoadConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                    }
                    else
                    {
                        ResultArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureLoadConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                    }
                    // A null reply has no message element, so a fixed load error text is used.
                    if (ResultArray == null)
                    {
                        ErrorString = "Error Loading Tag Configuration";
                        return;
                    }

                    // Example: a reply {"Error", "File not found"} sets ErrorString to "File not
                    // found"; {"Success"} leaves it as "Success".
                    if ((string)(ResultArray.GetValue(0)) != "Success")
                    {
                        ErrorString = (string)(ResultArray.GetValue(1));
                        return;
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                }
                return;
            }
            catch (Exception ex)
            {
                // Same recovery as save: zero the version and drop the cached connection for this
                // node, ignoring any error from the removal.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error Loading Tag Configuration\r\nException: " + ex.Message;
                return;
            }
        }

        /// <summary>
        /// Header row for the CSV export, read from localhost without a remote host.
        /// </summary>
        [Description("The TagCSVHeaderString Function returns a String of comma-separated heading to be used with the TagCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string TagCSVHeaderString()
        {
            return localTagCSVHeaderString("localhost", "");
        }

        /// <summary>
        /// Header from a chosen node; an empty node becomes localhost.
        /// </summary>
        [Description("The TagCSVHeaderString Function returns a String of comma-separated heading to be used with the TagCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string TagCSVHeaderString(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localTagCSVHeaderString(NetworkNode, "");
        }

        /// <summary>
        /// Header with an optional remote hosting name.
        /// </summary>
        [Description("The TagCSVHeaderString Function returns a String of comma-separated heading to be used with the TagCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string TagCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localTagCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns the service's CSV header line, or "" when there is no connection or any
        /// exception occurs. It has no error string, so "" is the only failure signal. Unlike the
        /// other local methods it does not require version 128; it only checks that a connection
        /// object came back.
        /// </summary>
        private string localTagCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF opcwcf = null;

            try
            {
                opcwcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // A null connection skips both formats and falls through to the empty-string
                // return.
                if (opcwcf != null)
                {
                    // The protobuf header request carries no inner payload: the packet has only
                    // version, optional remote fields and the command number.
                    if ((m_LastWelreZoVersion >= 300) && opcwcf.UseProtobuf())
                    {
                        MemoryStream PB_Stream = new MemoryStream();
                        FENREVELPacket FENREVELPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacket.Version = 2;
                            FENREVELPacket.LDCMode = 1;
                            FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPacket.Version = 1;
                        }
                        // Command 102 with no DataAsBytes; no credentials go inside the packet,
                        // only the ones passed to SecureFENREVELProtobuf.
                        FENREVELPacket.CommandNumber = 102;

                        Serializer.Serialize(PB_Stream, FENREVELPacket);
                        byte[] PB_Array = PB_Stream.ToArray();

                        // The reply is read as a CSV_Header_String message and only its Header
                        // field is returned.
                        return Serializer.Deserialize<CSV_Header_String>(new MemoryStream(opcwcf.SecureFENREVELProtobuf(PB_Array, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)))).Header;
                    }
                    else
                    {
                        Array ResultArray = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Legacy remote header request: {2, 1, host, "", "CSVHeaderString",
                            // {1}}; unlike the secure methods, no credentials are in the argument
                            // array.
                            ResultArray = (Array)ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "CSVHeaderString", new object[] { 1 } })));
                        }
                        else
                        {
                            ResultArray = (Array)ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "CSVHeaderString", new object[] { 1 } })));
                        }
                        // Element 0 of the reply is the header; Convert.ToString turns a null
                        // element into an empty string, while a null reply array throws and is
                        // handled by the catch.
                        return System.Convert.ToString(ResultArray.GetValue(0));
                    }
                }
                // Reached only when GetOPCWCF returned null.
                return "";
            }
            catch (Exception)
            {
                // Header failures reset the same shared state as the other methods, so a failed
                // header call also makes a following export report "Unable to access service".
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The exception is dropped; callers see the same "" as for a missing connection.
                return "";
            }
        }
        /// <summary>
        /// Full export from localhost; passing null for the columns asks for every column.
        /// </summary>
        [Description("The TagCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Tag.\rThis function is to be used in conjuction with the TagCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExport()
        {
            string ErrorString = "Success";
            return localTagCSVExport(null, "localhost", ref  ErrorString, "");
        }

        /// <summary>
        /// Full export from a chosen node; the result string is kept locally, so an empty array is
        /// the only failure sign here.
        /// </summary>
        [Description("The TagCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Tag.\rThis function is to be used in conjuction with the TagCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExport(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localTagCSVExport(null, NetworkNode, ref  ErrorString, "");
        }

        /// <summary>
        /// Full export that reports the outcome through ErrorString.
        /// </summary>
        [Description("The TagCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Tag.\rThis function is to be used in conjuction with the TagCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExport(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localTagCSVExport(null, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full export with an optional remote hosting name; null columns again mean every column.
        /// </summary>
        [Description("The TagCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Tag.\rThis function is to be used in conjuction with the TagCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localTagCSVExport(null, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Column-limited export from localhost. Column order in the output follows the header, not
        /// the order given here.
        /// </summary>
        [Description("The TagCSVExportWithDesiredColumns Function returns an array of comma-separated Strings, each String representing specified attributes of a Tag.\rReturns Empty Array if service is not reachable.\rDesiredColumns is an array of strings containing the column names desired.  The order returned will be in the same orders as the TagCSVHeaderString.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExportWithDesiredColumns(string[] DesiredColumns)
        {
            string ErrorString = "Success";
            return localTagCSVExport(DesiredColumns, "localhost", ref  ErrorString, "");
        }

        /// <summary>
        /// Column-limited export from a chosen node, without an outcome string.
        /// </summary>
        [Description("The TagCSVExportWithDesiredColumns Function returns an array of comma-separated Strings, each String representing specified attributes of a Tag.\rReturns Empty Array if service is not reachable.\rDesiredColumns is an array of strings containing the column names desired.  The order returned will be in the same orders as the TagCSVHeaderString.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExportWithDesiredColumns(string[] DesiredColumns, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localTagCSVExport(DesiredColumns, NetworkNode, ref  ErrorString, "");
        }

        /// <summary>
        /// Column-limited export from a chosen node that reports through ErrorString.
        /// </summary>
        [Description("The TagCSVExportWithDesiredColumns Function returns an array of comma-separated Strings, each String representing specified attributes of a Tag.\rReturns Empty Array if service is not reachable.\rDesiredColumns is an array of strings containing the column names desired.  The order returned will be in the same orders as the TagCSVHeaderString.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExportWithDesiredColumns(string[] DesiredColumns, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localTagCSVExport(DesiredColumns, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full column-limited form; every export overload ends in localTagCSVExport.
        /// </summary>
        [Description("The TagCSVExportWithDesiredColumns Function returns an array of comma-separated Strings, each String representing specified attributes of a Tag.\rReturns Empty Array if service is not reachable.\rDesiredColumns is an array of strings containing the column names desired.  The order returned will be in the same orders as the TagCSVHeaderString.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExportWithDesiredColumns(string[] DesiredColumns, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localTagCSVExport(DesiredColumns, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Shared export body. It asks the service for tag CSV lines, all columns when
        /// DesignedColumns is null, and strips the leading status element. It returns the remaining
        /// lines, or an empty array on any failure with the reason in ErrorString. From version 311
        /// the protobuf reply is also unpacked with ABFunctions.ConfigUnPack before it is read.
        /// </summary>
        private string[] localTagCSVExport(string[] DesignedColumns, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Start with an empty array so that every early return and the catch block hand back
            // an empty, non-null array.
            string[] RetArray = new string[] { };
            string[] ResultArray = null;
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF opcwcf = null;

            // Reset so that the result string reflects only this call.
            ErrorString = "Success";
            try
            {
                opcwcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Same 128 gate as save and load: below it nothing is requested and an empty array
                // is returned.
                if (m_LastWelreZoVersion >= 128)
                {
                    if ((m_LastWelreZoVersion >= 300) && opcwcf.UseProtobuf())
                    {
                        // Ver_User_Pass_Strings carries a string array instead of one string; the
                        // credential rules below match save and load.
                        Ver_User_Pass_Strings PB_String = new Ver_User_Pass_Strings();
                        PB_String.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            PB_String.UserName = theUser();
                            PB_String.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            PB_String.UserName = "";
                            PB_String.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }

                        // With null columns StringValues is left unset, which the service receives
                        // as no column filter.
                        if (DesignedColumns != null)
                        {
                            PB_String.StringValues = DesignedColumns;
                        }
                        MemoryStream PB_Stream_01 = new MemoryStream();
                        Serializer.Serialize(PB_Stream_01, PB_String);
                        byte[] PB_Array_01 = PB_Stream_01.ToArray();

                        MemoryStream PB_Stream = new MemoryStream();

                        FENREVELPacket FENREVELPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacket.Version = 2;
                            FENREVELPacket.LDCMode = 1;
                            FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPacket.Version = 1;
                        }
                        // Export uses command 66; the inner payload is the credentials and
                        // optional column list.
                        FENREVELPacket.CommandNumber = 66;
                        FENREVELPacket.DataAsBytes = PB_Array_01;

                        Serializer.Serialize(PB_Stream, FENREVELPacket);
                        byte[] PB_Array = PB_Stream.ToArray();

                        // The raw reply is kept as bytes because from version 311 it must be
                        // unpacked before it can be read as protobuf.
                        byte[] ReturnArray = opcwcf.SecureFENREVELProtobuf(PB_Array, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        bool bolFail = false;
                        // From 311 the reply goes through ABFunctions.ConfigUnPack with two
                        // inputs. One is the computed value of user and encrypted password. The
                        // other is an instance ID: that same computed value for remote hosts, or
                        // BaseInstanceID from the connection for direct ones.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(),theEncryptedPassword());
                            }
                            else
                            {
                                // A direct connection takes its instance ID from the connection
                                // object instead of computing it from the credentials.
                                instanceID = opcwcf.BaseInstanceID();
                            }
                            // The unpack has its own try so that a failure becomes an access
                            // error, not the generic exception message of the outer catch.
                            try
                            {
                                ReturnArray = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, ReturnArray);
                            }
                            catch (Exception)
                            {
                                // This replacement reply goes through the normal checks below:
                                // element 0 is not "Success", so ErrorString becomes "Invalid
                                // security access." and an empty array is returned.
                                ResultArray = new string[2] { "Error", "Invalid security access." };
                                bolFail = true;
                            }
                        }
                        // Deserialization is skipped after a failed unpack so that the error reply
                        // set above is kept.
                        if (!bolFail)
                        {
                            ResultArray = Serializer.Deserialize<string[]>(new MemoryStream(ReturnArray));
                        }
                    }
                    else if (DesignedColumns == null || (m_LastWelreZoVersion < 141))
                    {
                        // Legacy full export from a remote host: arguments {1, user, encrypted
                        // password} with no column list. This branch is also used when columns
                        // were given but the version is below 141, so those services return every
                        // column.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ResultArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetCSVTagStrings", new object[] { 1, theUser(), theEncryptedPassword() } })));
                        }
                        else
                        {
                            ResultArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetCSVTagStrings", new object[] { 1, theUser(), theEncryptedPassword() } })));
                        }
                    }
                    else
                    {
                        // Legacy export with columns, used only at version 141 or above: arguments
                        // start with 2 and carry the column array after the credentials.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ResultArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetCSVTagStrings", new object[] { 2, theUser(), theEncryptedPassword(), DesignedColumns } })));
                        }
                        else
                        {
                            ResultArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetCSVTagStrings", new object[] { 2, theUser(), theEncryptedPassword(), DesignedColumns } })));
                        }
                    }

                    // A null reply gives a fixed message and the empty array.
                    if (ResultArray == null)
                    {
                        ErrorString = "Error Exporting Tags";
                        return RetArray;
                    }


                    // A reply with no elements throws on index 0 and is reported by the catch
                    // block as an exception message.
                    if (ResultArray[0] == "Success")
                    {
                        int i = 0;
                        // The new array is one shorter than the reply to drop the status element.
                        // Example: {"Success", "a,b", "c,d"} has length 3, so the size is (3 - 2)
                        // + 1 = 2, and the loop copies index 1 to 0 and index 2 to 1. A reply of
                        // just {"Success"} gives an empty array and leaves ErrorString as
                        // "Success".
                        RetArray = new string[((ResultArray.GetLength(0) - 2) + 1 - 0)];
                        for (i = 1; i < ResultArray.GetLength(0); i++)
                        {
                            RetArray[i - 1] = ResultArray[i];
                        }
                    }
                    else
                    {
                        // On a non-success status the second element is taken as the message and
                        // no tag lines are returned.
                        ErrorString = ResultArray[1];
                        return RetArray;
                    }
                }
                else
                {
                    // An early return here keeps RetArray empty, the same shape as every other
                    // failure.
                    ErrorString = "Unable to access service";
                    return RetArray;
                }
            }
            catch (Exception ex)
            {
                // Same shared-state reset as the other methods: version to 0 and the cached
                // connection for this node removed, ignoring errors from the removal.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // Unlike save and load, the export message uses a comma, not a line break, before
                // the exception text.
                ErrorString = "Error Exporting Tags, Exception: " + ex.Message;
                return RetArray;
            }
            // Reached only on success, returning the copied lines.
            return RetArray;
        }

        /// <summary>
        /// Group export from localhost without an outcome string; GroupName is passed on unchanged
        /// as the group path.
        /// </summary>
        [Description("The TagCSVExportByGroup Function returns an array of comma-separated Strings of all Tags under a referenced group, each String representing all attributes of a Tag.\rThis function is to be used in conjuction with the TagCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rThe GroupName is the reference path of the group to export from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExportByGroup(string GroupName)
        {
            string ErrorString = "Success";
            return localTagCSVExportByGroup(GroupName, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Group export from a chosen node; an empty node becomes localhost and the result string
        /// is kept locally.
        /// </summary>
        [Description("The TagCSVExportByGroup Function returns an array of comma-separated Strings of all Tags under a referenced group, each String representing all attributes of a Tag.\rThis function is to be used in conjuction with the TagCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rThe GroupName is the reference path of the group to export from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExportByGroup(string GroupName, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localTagCSVExportByGroup(GroupName, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Group export that reports through ErrorString; only an empty ErrorString is changed to
        /// "Success" before the call.
        /// </summary>
        [Description("The TagCSVExportByGroup Function returns an array of comma-separated Strings of all Tags under a referenced group, each String representing all attributes of a Tag.\rThis function is to be used in conjuction with the TagCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rThe GroupName is the reference path of the group to export from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] TagCSVExportByGroup(string GroupName, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localTagCSVExportByGroup(GroupName, NetworkNode, ref ErrorString, "");
        }
    }
}
