/*
 * Exports and imports UDP Receive group settings as CSV rows, and saves or loads the Remote SCADA
 * Hosting configuration, by calling a FENREVEL service on a chosen network node, optionally
 * relayed to a remote hosting name. Each public overload fills in defaults and forwards to a
 * private worker, and only the four-argument overloads pass a relay name through. Each worker gets
 * a connection from GetOPCWCF, checks m_LastWelreZoVersion after that call, and then takes one of
 * two paths. With version 300 or above and UseProtobuf true it sends a two-level protobuf packet
 * through SecureFENREVELProtobuf; otherwise it sends an object array through SecureWelreZo. On any
 * exception a worker sets m_LastWelreZoVersion to 0 and removes the node's entry from m_colOPCWCF,
 * state that every worker here shares.
 */
using System;
using Newtonsoft.Json;
using System.ComponentModel;
using System.IO;
using ProtoBuf;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Returns the UDP Receive CSV rows from the service, or a zero-length array with
        /// ErrorString holding the reason. No path returns null, because a null reply on either
        /// path ends in the empty array. ErrorString is set to "Success" at the start, so any value
        /// the caller passes in is ignored.
        /// </summary>
        private string[] localUDPReceiveCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // A zero-length array rather than null, so callers can loop over the result without a
            // null check even after a failure.
            string[] returnValue = new string[] { };
            string[] CSVStrings = null;
            // The node is normalised before the try block because the same string is the key
            // removed from m_colOPCWCF in the catch, and a blank key would not match the
            // "localhost" entry.
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            object[] OPCObj = null;
            IOPCWCF opcWCF = null;
            ErrorString = "Success";

            try
            {
                // The version gates below read m_LastWelreZoVersion only after this call, so
                // nothing that reads the version may move above it.
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Below 128 no request is sent and the unsupported message is returned in
                // ErrorString. For example, version 127 gives that message and an empty array,
                // while version 128 goes on to the legacy path if it fails the next test.
                if (m_LastWelreZoVersion >= 128)
                {
                    // Both conditions are needed for protobuf. For example, version 300 with
                    // UseProtobuf false still uses the object-array path in the else branch, as
                    // does any version from 128 to 299.
                    if ((m_LastWelreZoVersion >= 300) && (opcWCF.UseProtobuf()))
                    {
                        // The export sends no input of its own, so the payload is just a version
                        // number and the credentials set below.
                        Ver_User_Pass v_u_p = new Ver_User_Pass();
                        v_u_p.Version = 1;
                        // Credential placement depends on the service version. Below 311 the user
                        // and encrypted password go in the payload as they are. At 311 and above a
                        // relayed call sends an empty user name and the combined credential
                        // string. A local 311+ call leaves both fields unset and relies on the
                        // credentials passed to SecureFENREVELProtobuf.
                        if (m_LastWelreZoVersion < 311)
                        {
                            v_u_p.UserName = theUser();
                            v_u_p.EncryptedPassword = theEncryptedPassword();
                        }
                        else if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            v_u_p.UserName = "";
                            v_u_p.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        };
                        // The inner Ver_User_Pass bytes are produced first because they become
                        // DataAsBytes of the outer FENREVELPacket, giving a packet nested inside a
                        // packet.
                        MemoryStream memStream = new MemoryStream();
                        Serializer.Serialize<Ver_User_Pass>(memStream, v_u_p);
                        byte[] sendArray = memStream.ToArray();

                        MemoryStream OASmemStream = new MemoryStream();
                        FENREVELPacket fenrevel = new FENREVELPacket();
                        // A relayed request is marked with packet Version 2, LDCMode 1 and the
                        // relay host name. A local request is plain Version 1 with no host. The
                        // same test decides the last argument of SecureFENREVELProtobuf, so the two
                        // must stay in step.
                        if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            fenrevel.Version = 2;
                            fenrevel.LDCMode = 1;
                            fenrevel.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevel.Version = 1;
                        }
                        // Command 188 is used for both local and relayed calls and for every
                        // version from 300 up. Unlike the import, the outgoing payload is never
                        // packed here, although from 311 up the reply is unpacked.
                        fenrevel.CommandNumber = 188;
                        fenrevel.DataAsBytes = sendArray;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(OASmemStream, fenrevel);
                        byte[] OASarray = OASmemStream.ToArray();
                        // The credentials go both inside the payload and as separate arguments.
                        // The final flag is true exactly when RemoteSCADAHostingName is non-empty,
                        // which is the same test that chose packet Version 2.
                        byte[] rtnArray = opcWCF.SecureFENREVELProtobuf(OASarray, theUser(), theEncryptedPassword(), ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != "")));
                        bool ProcessError = false;
                        string[] strRtng = null;
                        // From 311 up the reply bytes must be unpacked before deserialising. Below
                        // 311 they are deserialised as received.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // The unpack instance ID depends on the route. A relayed call uses the
                            // combined credential string, so that string serves as both key and
                            // instance ID. A local call uses the connection's BaseInstanceID with
                            // the same credential key.
                            string instanceID = "";
                            if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = opcWCF.BaseInstanceID();
                            }
                            // Any unpack failure is reported as an access error rather than passed
                            // to the outer catch. As a result this case does not reset
                            // m_LastWelreZoVersion or drop the cached connection.
                            try
                            {
                                rtnArray = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, rtnArray);
                            }
                            catch(Exception)
                            {
                                strRtng = new string[2];
                                strRtng[0] = "Error";
                                strRtng[1] = "Invalid security access.";
                                ProcessError = true;
                            }
                        }
                        // ProcessError skips deserialisation when unpacking failed, so the bytes
                        // that could not be unpacked are not parsed.
                        if (!ProcessError)
                        {
                            strRtng = Serializer.Deserialize<string[]>(new MemoryStream(rtnArray));
                        }
                        // Protobuf replies hold either ["Error", message] or the CSV rows
                        // themselves, with no leading "Success" element. For example,
                        // ["Error","Invalid security access."] returns an empty array with that
                        // message in ErrorString. Any other array, including an empty one, is
                        // returned as the rows.
                        if (strRtng.Length > 0 && strRtng[0] == "Error")
                        {
                            ErrorString = strRtng[1];
                            return returnValue;
                        }
                        else
                        {
                            return strRtng;
                        }
                    }
                    else
                    {
                        // The relayed legacy request adds 2, 1, the host name and an empty string
                        // before the method name. The local request adds only 1. In both, the
                        // inner array holds the version, user, encrypted password and the
                        // operation name.
                        if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            OPCObj = ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte((new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "UDPReceiveCSVExport" } }))));
                        }
                        else
                        {
                            OPCObj = ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte((new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "UDPReceiveCSVExport" } }))));
                        }
                        // A legacy reply is an object array: element 0 is the status and element 1
                        // is either the string[] of rows or an error message. A null reply leaves
                        // CSVStrings null, so the empty array is returned.
                        if (OPCObj == null)
                        {
                            ErrorString = "Error Exporting UDP Receive Groups";
                        }
                        else if (Convert.ToString(OPCObj[0]) == "Success")
                        {
                            // A null element 1 casts without error and is caught by the check
                            // below. An element of another type throws, and the outer catch turns
                            // that into the exception message.
                            CSVStrings = (String[])(OPCObj[1]);
                            if (CSVStrings == null) //Typecast Returned Object as an Array of Strings
                            {
                                ErrorString = "Error Exporting UDP Receive Groups";
                            }
                        }
                        else
                        {
                            // Any status other than "Success" is taken as an error whose text is
                            // in element 1.
                            ErrorString = Convert.ToString(OPCObj[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "WCF is not supported in this version of the FENREVEL Service, upgrade to the latest version for WCF support";
                }
            }
            catch (Exception e)
            {
                // Every failure inside the try, including connection, serialisation and cast
                // errors, lands here. The removal from m_colOPCWCF is keyed by NetworkNode, not by
                // the relay name, and it sits in its own empty catch so a failed removal cannot
                // replace the original error.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                // The message is the fixed prefix, a CRLF and the exception text.
                ErrorString = "Error Exporting UDP Receive Groups" + "\r\n" + "Exception: " + e.Message;
                return returnValue;
            }
            // Only the legacy success path sets CSVStrings, because the protobuf path has already
            // returned. Reaching here with null therefore means a version-gate or legacy failure.
            if (CSVStrings == null)
            {
                return returnValue;
            }
            else
            {
                return CSVStrings;
            }
        }

        [Description("The UDPReceiveCSVImport Function is used to import comma-separated strings to the UDP Receive configuration." +
            "\r" + "Returns a status String describing the success or failure of the import." +
            "\r" + "Returns Empty String if service is not reachable." +
            "\r" + "CSVStrings is an array of comma-separated Strings." +
            "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the UDPReceiveCSVHeaderString Function." +
            "\r" + "Import all or just a few selected columns, but as a minimum the UDP Receive Group Name column must be specified." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPReceiveCSVImport(String[] CSVStrings)
        {
            // With only the rows given, the call targets localhost with no relay. Its local
            // ErrorString is discarded, so the caller sees failure only as an empty return string.
            String ErrorString = "Success";
            return localUDPReceiveCSVImport(CSVStrings, "localhost", ref ErrorString, "");
        }

        [Description("The UDPReceiveCSVImport Function is used to import comma-separated strings to the UDP Receive configuration." +
            "\r" + "Returns a status String describing the success or failure of the import." +
            "\r" + "Returns Empty String if service is not reachable." +
            "\r" + "CSVStrings is an array of comma-separated Strings." +
            "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the UDPReceiveCSVHeaderString Function." +
            "\r" + "Import all or just a few selected columns, but as a minimum the UDP Receive Group Name column must be specified." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPReceiveCSVImport(String[] CSVStrings, String NetworkNode)
        {
            // Same as the one-argument form, but with a chosen node. The error text is still
            // discarded.
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            String ErrorString = "Success";
            return localUDPReceiveCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }

        [Description("The UDPReceiveCSVImport Function is used to import comma-separated strings to the UDP Receive configuration." +
            "\r" + "Returns a status String describing the success or failure of the import." +
            "\r" + "Returns Empty String if service is not reachable." +
            "\r" + "CSVStrings is an array of comma-separated Strings." +
            "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the UDPReceiveCSVHeaderString Function." +
            "\r" + "Import all or just a few selected columns, but as a minimum the UDP Receive Group Name column must be specified." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPReceiveCSVImport(String[] CSVStrings, String NetworkNode, ref string ErrorString)
        {
            // Blank values are normalised here, but the worker resets ErrorString to "Success" at
            // its own start, so the incoming value has no effect on the result.
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            if ((ErrorString == null) || (ErrorString == "")) ErrorString = "Success";
            return localUDPReceiveCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }

        [Description("The UDPReceiveCSVImport Function is used to import comma-separated strings to the UDP Receive configuration." +
            "\r" + "Returns a status String describing the success or failure of the import." +
            "\r" + "Returns Empty String if service is not reachable." +
            "\r" + "CSVStrings is an array of comma-separated Strings." +
            "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the UDPReceiveCSVHeaderString Function." +
            "\r" + "Import all or just a few selected columns, but as a minimum the UDP Receive Group Name column must be specified." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPReceiveCSVImport(String[] CSVStrings, String NetworkNode, ref string ErrorString, String RemoteSCADAHostingName)
        {
            // Only this overload passes RemoteSCADAHostingName on, so relayed imports need all
            // four arguments.
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            if ((ErrorString == null) || (ErrorString == "")) ErrorString = "Success";
            return localUDPReceiveCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Sends the CSV rows, header row first, to the service. On success it returns element 1 of
        /// the reply. On every failure it returns an empty string and puts the reason in
        /// ErrorString.
        /// </summary>
        private string localUDPReceiveCSVImport(String[] CSVStrings, String NetworkNode, ref string ErrorString, String RemoteSCADAHostingName)
        {
            // The empty string stays the result for the version-gate path, the null-reply path and
            // the error-status path.
            string rtnValue = "";
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            IOPCWCF opcWCF = null;
            ErrorString = "Success";
            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    String[] strRtng = null;
                    if ((m_LastWelreZoVersion >= 300) && (opcWCF.UseProtobuf()))
                    {
                        // This payload type adds StringValues to the version and credential
                        // fields, and that is how the rows travel.
                        Ver_User_Pass_Strings v_u_p = new Ver_User_Pass_Strings();
                        v_u_p.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            v_u_p.UserName = theUser();
                            v_u_p.EncryptedPassword = theEncryptedPassword();
                        }
                        else if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            v_u_p.UserName = "";
                            v_u_p.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        };
                        // The rows go into the payload unchanged. This method does not check the
                        // header or any row.
                        v_u_p.StringValues = CSVStrings;
                        MemoryStream memStream = new MemoryStream();
                        Serializer.Serialize<Ver_User_Pass_Strings>(memStream, v_u_p);
                        byte[] sendArray = memStream.ToArray();

                        MemoryStream OASmemStream = new MemoryStream();
                        FENREVELPacket fenrevel = new FENREVELPacket();
                        if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            fenrevel.Version = 2;
                            fenrevel.LDCMode = 1;
                            fenrevel.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevel.Version = 1;
                        }
                        // Only a local call at 311 or above uses command 1174 with a
                        // ConfigPack-packed payload. Relayed calls and any version below 311 use
                        // command 174 with the plain payload. For example, local 311 uses 1174 and
                        // is packed, relayed 311 uses 174 and is plain, and local 305 uses 174 and
                        // is plain.
                        if ((m_LastWelreZoVersion >= 311) && ((RemoteSCADAHostingName == null) || (RemoteSCADAHostingName == "")))
                        {
                            fenrevel.CommandNumber = 1174;
                            // ConfigPack replaces sendArray, so it must run after the inner
                            // serialisation and before DataAsBytes is set. Its key is the combined
                            // credential string and its instance is the connection's
                            // BaseInstanceID.
                            sendArray = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), opcWCF.BaseInstanceID(), sendArray);
                        }
                        else
                        {
                            fenrevel.CommandNumber = 174;
                        }
                        fenrevel.DataAsBytes = sendArray;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(OASmemStream, fenrevel);
                        byte[] OASarray = OASmemStream.ToArray();

                        byte[] rtnArray = opcWCF.SecureFENREVELProtobuf(OASarray, theUser(), theEncryptedPassword(), ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != "")));
                        // The reply is deserialised directly on both commands. It is expected to
                        // be a status and value pair, the same shape as the legacy reply.
                        strRtng = Serializer.Deserialize<string[]>(new MemoryStream(rtnArray));
                    }
                    else
                    {
                        // The legacy import calls SecureSetWelreZoObject, with the rows appended
                        // as the fifth element of the inner array. The reply is cast straight to
                        // string[].
                        if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            strRtng = (String[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte((new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "UDPReceiveCSVImport", CSVStrings } }))));
                        }
                        else
                        {
                            strRtng = (String[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte((new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "UDPReceiveCSVImport", CSVStrings } }))));
                        }
                    }
                    // Reply handling is shared by both paths: a null reply gives a fixed message,
                    // a ["Success", s] reply returns s, and any other status puts element 1 into
                    // ErrorString.
                    if (strRtng == null)
                    {
                        ErrorString = "Error Importing UDP Receive Groups";
                    }
                    else if (strRtng[0] == "Success")
                    {
                        rtnValue = strRtng[1];
                    }
                    else
                    {
                        ErrorString = strRtng[1];
                    }
                }
                else
                {
                    ErrorString = "WCF is not supported in this version of the FENREVEL Service, upgrade to the latest version for WCF support";
                }
                // The return sits inside the try, so the version-gate path also returns the empty
                // rtnValue.
                return rtnValue;
            }
            catch (Exception e)
            {
                // This uses the same cleanup as the export: reset the cached version, drop the
                // node's connection entry while ignoring removal failures, and return an empty
                // string.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Importing UDP Receive Groups" + "\r\n" + "Exception: " + e.Message;
                return "";
            }
        }

        [Description("The SaveRemoteSCADAHostingConfiguration Subroutine saves the current Remote SCADA Hosting configuration to the specified file path." +
            "\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveRemoteSCADAHostingConfiguration(String ConfigurationFilePath)
        {
            // The method is void and its ErrorString is local, so this overload gives the caller
            // no sign of success or failure.
            String ErrorString = "Success";
            localSaveRemoteSCADAHostingConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
        }

        [Description("The SaveRemoteSCADAHostingConfiguration Subroutine saves the current Remote SCADA Hosting configuration to the specified file path." +
            "\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveRemoteSCADAHostingConfiguration(String ConfigurationFilePath, String NetworkNode)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            String ErrorString = "Success";
            // Only the node can be chosen here, and the outcome is still not visible to the
            // caller.
            localSaveRemoteSCADAHostingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        [Description("The SaveRemoteSCADAHostingConfiguration Subroutine saves the current Remote SCADA Hosting configuration to the specified file path." +
            "\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveRemoteSCADAHostingConfiguration(String ConfigurationFilePath, String NetworkNode, ref string ErrorString)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            // The normalisation only matters if the worker is changed, because it resets
            // ErrorString to "Success" on entry.
            if ((ErrorString == null) || (ErrorString == "")) ErrorString = "Success";
            localSaveRemoteSCADAHostingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        [Description("The SaveRemoteSCADAHostingConfiguration Subroutine saves the current Remote SCADA Hosting configuration to the specified file path." +
            "\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveRemoteSCADAHostingConfiguration(String ConfigurationFilePath, String NetworkNode, ref string ErrorString, String RemoteSCADAHostingName)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            if ((ErrorString == null) || (ErrorString == "")) ErrorString = "Success";
            // Only this overload forwards a relay name for saving.
            localSaveRemoteSCADAHostingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Asks the service to save its Remote SCADA Hosting configuration. The path is only sent
        /// as a string, and nothing here reads or writes a local file. The result is reported only
        /// through ErrorString.
        /// </summary>
        private void localSaveRemoteSCADAHostingConfiguration(String ConfigurationFilePath, String NetworkNode, ref string ErrorString, String RemoteSCADAHostingName)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            IOPCWCF opcWCF = null;
            ErrorString = "Success";

            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // This feature needs version 140 rather than 128, so services at 128 to 139 get
                // the unsupported message without any request being sent.
                if (m_LastWelreZoVersion >= 140)
                {
                    String[] strRtng = null;
                    if ((m_LastWelreZoVersion >= 300) && (opcWCF.UseProtobuf()))
                    {
                        // Ver_User_Pass_String carries one StringValue, which here is the
                        // configuration path.
                        Ver_User_Pass_String v_u_p = new Ver_User_Pass_String();
                        v_u_p.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            v_u_p.UserName = theUser();
                            v_u_p.EncryptedPassword = theEncryptedPassword();
                        }
                        else if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            v_u_p.UserName = "";
                            v_u_p.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        };
                        v_u_p.StringValue = ConfigurationFilePath;
                        MemoryStream memStream = new MemoryStream();
                        Serializer.Serialize<Ver_User_Pass_String>(memStream, v_u_p);
                        byte[] sendArray = memStream.ToArray();

                        MemoryStream OASmemStream = new MemoryStream();
                        FENREVELPacket fenrevel = new FENREVELPacket();
                        if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            fenrevel.Version = 2;
                            fenrevel.LDCMode = 1;
                            fenrevel.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevel.Version = 1;
                        }
                        // Command 84 is used for local and relayed calls at every protobuf
                        // version. There is no ConfigPack or unpack step, unlike the UDP Receive
                        // calls.
                        fenrevel.CommandNumber = 84;
                        fenrevel.DataAsBytes = sendArray;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(OASmemStream, fenrevel);
                        byte[] OASarray = OASmemStream.ToArray();

                        byte[] rtnArray = opcWCF.SecureFENREVELProtobuf(OASarray, theUser(), theEncryptedPassword(), ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != "")));
                        strRtng = Serializer.Deserialize<string[]>(new MemoryStream(rtnArray));
                    }
                    else
                    {
                        if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            // The legacy save calls SaveRemoteSCADAHostServersConfiguration with
                            // the path as the fourth element of the inner array.
                            strRtng = (String[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte((new object[] { 2, 1, RemoteSCADAHostingName, "", "SaveRemoteSCADAHostServersConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } }))));
                        }
                        else
                        {
                            strRtng = (String[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte((new object[] { 1, "SaveRemoteSCADAHostServersConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } }))));
                        }
                    }
                    // The content of a successful reply is ignored. Only a null reply or a status
                    // other than "Success" changes ErrorString.
                    if (strRtng == null)
                    {
                        ErrorString = "Error Saving Remote SCADA Hosting Configuration";
                    }
                    else if (strRtng[0] != "Success")
                    {
                        ErrorString = strRtng[1];
                    }
                }
                else
                {
                    ErrorString = "Remote SCADA Hosting is not supported in this version of the FENREVEL Service, upgrade to the latest version for Remote SCADA Hosting";
                }
            }
            catch (Exception e)
            {
                // This uses the same cleanup as the other workers, so a failed save also clears
                // the cached version and the node's connection entry.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Saving Remote SCADA Hosting Configuration" + "\r\n" + "Exception: " + e.Message;
            }
        }

        [Description("The LoadRemoteSCADAHostingConfiguration Subroutine saves the current Remote SCADA Hosting configuration to the specified file path." +
            "\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadRemoteSCADAHostingConfiguration(String ConfigurationFilePath)
        {
            // This overload targets localhost with no relay, and it discards the outcome just as
            // the one-argument save does.
            String ErrorString = "Success";
            localLoadRemoteSCADAHostingConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
        }

        [Description("The LoadRemoteSCADAHostingConfiguration Subroutine saves the current Remote SCADA Hosting configuration to the specified file path." +
            "\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadRemoteSCADAHostingConfiguration(String ConfigurationFilePath, String NetworkNode)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            String ErrorString = "Success";
            // Only the node can be chosen, and the outcome is not returned to the caller.
            localLoadRemoteSCADAHostingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        [Description("The LoadRemoteSCADAHostingConfiguration Subroutine saves the current Remote SCADA Hosting configuration to the specified file path." +
            "\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadRemoteSCADAHostingConfiguration(String ConfigurationFilePath, String NetworkNode, ref string ErrorString)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            if ((ErrorString == null) || (ErrorString == "")) ErrorString = "Success";
            // The incoming ErrorString only sets a starting value, which the worker overwrites.
            localLoadRemoteSCADAHostingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        [Description("The LoadRemoteSCADAHostingConfiguration Subroutine saves the current Remote SCADA Hosting configuration to the specified file path." +
            "\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadRemoteSCADAHostingConfiguration(String ConfigurationFilePath, String NetworkNode, ref string ErrorString, String RemoteSCADAHostingName)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            if ((ErrorString == null) || (ErrorString == "")) ErrorString = "Success";
            // Only this overload forwards a relay name for loading.
            localLoadRemoteSCADAHostingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Mirrors the save worker with the same version gates, payload type, reply handling and
        /// cleanup. It differs only in the command number and the legacy method name.
        /// </summary>
        private void localLoadRemoteSCADAHostingConfiguration(String ConfigurationFilePath, String NetworkNode, ref string ErrorString, String RemoteSCADAHostingName)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            IOPCWCF opcWCF = null;
            ErrorString = "Success";

            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The same 140 gate as saving applies, so save and load are available on exactly
                // the same service versions.
                if (m_LastWelreZoVersion >= 140)
                {
                    String[] strRtng = null;
                    if ((m_LastWelreZoVersion >= 300) && (opcWCF.UseProtobuf()))
                    {
                        Ver_User_Pass_String v_u_p = new Ver_User_Pass_String();
                        v_u_p.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            v_u_p.UserName = theUser();
                            v_u_p.EncryptedPassword = theEncryptedPassword();
                        }
                        else if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            v_u_p.UserName = "";
                            v_u_p.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        };
                        v_u_p.StringValue = ConfigurationFilePath;
                        MemoryStream memStream = new MemoryStream();
                        Serializer.Serialize<Ver_User_Pass_String>(memStream, v_u_p);
                        byte[] sendArray = memStream.ToArray();

                        MemoryStream OASmemStream = new MemoryStream();
                        FENREVELPacket fenrevel = new FENREVELPacket();
                        if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            fenrevel.Version = 2;
                            fenrevel.LDCMode = 1;
                            fenrevel.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevel.Version = 1;
                        }
                        // Command 85 selects loading. Everything else in the packet matches the
                        // save request.
                        fenrevel.CommandNumber = 85;
                        fenrevel.DataAsBytes = sendArray;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(OASmemStream, fenrevel);
                        byte[] OASarray = OASmemStream.ToArray();
                        byte[] rtnArray = opcWCF.SecureFENREVELProtobuf(OASarray, theUser(), theEncryptedPassword(), ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != "")));
                        strRtng = Serializer.Deserialize<string[]>(new MemoryStream(rtnArray));
                    }
                    else
                    {
                        if ((RemoteSCADAHostingName != null) && (RemoteSCADAHostingName != ""))
                        {
                            // The legacy load calls LoadRemoteSCADAHostServersConfiguration with
                            // the path as the fourth element of the inner array.
                            strRtng = (String[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte((new object[] { 2, 1, RemoteSCADAHostingName, "", "LoadRemoteSCADAHostServersConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } }))));
                        }
                        else
                        {
                            strRtng = (String[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte((new object[] { 1, "LoadRemoteSCADAHostServersConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } }))));
                        }
                    }
                    // As with saving, success leaves ErrorString at "Success" and the reply value
                    // is not used.
                    if (strRtng == null)
                    {
                        ErrorString = "Error Loading Remote SCADA Hosting Configuration";
                    }
                    else if (strRtng[0] != "Success")
                    {
                        ErrorString = strRtng[1];
                    }
                }
                else
                {
                    ErrorString = "Remote SCADA Hosting is not supported in this version of the FENREVEL Service, upgrade to the latest version for Remote SCADA Hosting";
                }
            }
            catch (Exception e)
            {
                // Any exception resets the cached version and drops the node's connection entry
                // before the message is built.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Loading Remote SCADA Hosting Configuration" + "\r\n" + "Exception: " + e.Message;
            }
        }

        [Description("The RemoteSCADAHostingCSVHeaderString Function returns a String of comma-separated heading to be used with the RemoteSCADAHostingCSVExport Function." +
            "\r" + "Returns Empty String if service is not reachable." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RemoteSCADAHostingCSVHeaderString()
        {
            // The no-argument form asks localhost with no relay.
            return localRemoteSCADAHostingCSVHeaderString("localhost", "");
        }

        [Description("The RemoteSCADAHostingCSVHeaderString Function returns a String of comma-separated heading to be used with the RemoteSCADAHostingCSVExport Function." +
            "\r" + "Returns Empty String if service is not reachable." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RemoteSCADAHostingCSVHeaderString(String NetworkNode)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            // A blank node becomes localhost, and no relay name is passed.
            return localRemoteSCADAHostingCSVHeaderString(NetworkNode, "");
        }

        [Description("The RemoteSCADAHostingCSVHeaderString Function returns a String of comma-separated heading to be used with the RemoteSCADAHostingCSVExport Function." +
            "\r" + "Returns Empty String if service is not reachable." +
            "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RemoteSCADAHostingCSVHeaderString(String NetworkNode, String RemoteSCADAHostingName)
        {
            if ((NetworkNode == null) || (NetworkNode == "")) NetworkNode = "localhost";
            // The relay name is passed through as given, so a blank value means a local request
            // and a non-blank value means a relayed one.
            return localRemoteSCADAHostingCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
        }
    }
}
