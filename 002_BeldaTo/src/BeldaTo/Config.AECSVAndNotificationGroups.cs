using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.ComponentModel;
using System.IO;

namespace BeldaTo
{
    public partial class Config
    {
        private string[] localAEOPCServersCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // This shared empty array is the result for every failure path.
            string[] empty_csvstrings = new string[0];
            string[] return_csvstrings = null;

            // A null or empty node means the local machine.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            object[] returnArr = null;
            IOPCWCF opcWCF = null;

            // ErrorString is reset at the start, so whatever the caller passed in is overwritten.
            ErrorString = "Success";

            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Export and import need service version 184 or later. Versions 300 and up may
                // switch to protobuf, and 311 and up add packing and scrambling.
                // m_LastWelreZoVersion is the value left by GetOPCWCF.
                if (m_LastWelreZoVersion >= 184)
                {
                    if ((m_LastWelreZoVersion >= 300) && opcWCF.UseProtobuf())
                    {
                        Ver_User_Pass newUserPass = new Ver_User_Pass();
                        newUserPass.Version = 1;
                        // Below version 311 the inner message carries the plain user name and
                        // encrypted password. At 311 or later, a cloud call sends an empty user
                        // name with the ComputeABAsString value as the password. A local call at
                        // 311 or later leaves both unset and relies on the credentials passed to
                        // SecureFENREVELProtobuf.
                        if (m_LastWelreZoVersion < 311)
                        {
                            newUserPass.UserName = theUser();
                            newUserPass.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newUserPass.UserName = "";
                            newUserPass.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }

                        System.IO.MemoryStream newMemoryStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize(newMemoryStream, newUserPass);
                        byte[] submittedBytes = newMemoryStream.ToArray();

                        MemoryStream protobufstream = new MemoryStream();

                        FENREVELPacket newFENREVELPacket = new FENREVELPacket();
                        // Cloud requests use packet Version 2, with LDCMode 1 and the host name,
                        // so the service can route them. Local requests use Version 1 and no host.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newFENREVELPacket.Version = 2;
                            newFENREVELPacket.LDCMode = 1;
                            newFENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            newFENREVELPacket.Version = 1;
                        }
                        newFENREVELPacket.CommandNumber = 194;
                        newFENREVELPacket.DataAsBytes = submittedBytes;
                        ProtoBuf.Serializer.Serialize(protobufstream, newFENREVELPacket);
                        byte[] submittedArray = protobufstream.ToArray();
                        // Secure on Service using secure data and encrypted string.
                        byte[] retBytes = opcWCF.SecureFENREVELProtobuf(submittedArray, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        bool badSecurity = false;
                        string[] retStrings = null;
                        // Only services at version 311 or later scramble this reply, so older
                        // replies go straight to deserialization.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = opcWCF.BaseInstanceID();
                            }

                            //unscramble these bytes.
                            try
                            {
                                // The reply is unpacked with a key built from the user and
                                // encrypted password, plus a second value. For cloud calls that
                                // second value is the same ComputeABAsString result. For local
                                // calls it is the service's BaseInstanceID. Any exception while
                                // unpacking becomes an "Error"/"Invalid security access." pair,
                                // and the protobuf deserialize below is skipped.
                                retBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, retBytes);
                            }
                            catch (Exception)
                            {
                                retStrings = new string[] { "Error", "Invalid security access." };
                                badSecurity = true;
                            }
                        }
                        if (!badSecurity)
                        {
                            retStrings = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(retBytes));
                        }
                        // The reply is a status word at index 0. On success, the CSV lines follow
                        // from index 1, so {"Success", "hdr", "row1"} yields {"hdr", "row1"}. On
                        // failure, index 1 holds the message.
                        if (retStrings[0] == "Success")
                        {
                            // The new array is one shorter than the reply to drop the status word.
                            // A reply of just {"Success"} gives an empty array.
                            string[] csvLines = new string[retStrings.Length - 1];
                            for (int i = 0; i < csvLines.Length; i++)
                            {
                                csvLines[i] = retStrings[i + 1];
                            }
                            return csvLines;
                        }
                        // Failure is reported only through ErrorString, and the caller gets an
                        // empty array rather than null.
                        ErrorString = retStrings[1];
                        //only return this.
                        return empty_csvstrings;
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // This is the non-protobuf path, used for services from 184 up to 300, or
                        // when UseProtobuf is false. For a cloud call, the object array puts 2, 1,
                        // the host name and an empty string ahead of the method name. A local call
                        // starts with 1. Inside the array are the argument version 1, user,
                        // encrypted password and the operation name.
                        returnArr = ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                        2, 
                        1, 
                        RemoteSCADAHostingName, 
                        "", 
                        "SecureGetWelreZoObject", 
                        new object[] {
                            1, 
                            this.theUser(), 
                            this.theEncryptedPassword(), 
                            "AEOPCServersCSVExport"
                        }
                        })));
                    }
                    else
                    {
                        // This is the local form of the same request. It has no host fields, so
                        // the method name sits at index 1.
                        returnArr = ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                        1, 
                        "SecureGetWelreZoObject", 
                        new object[] {
                            1, 
                            this.theUser(), 
                            this.theEncryptedPassword(), 
                            "AEOPCServersCSVExport"
                        }
                        })));
                    }

                    // A null reply sets a generic message. Execution then falls through to the end
                    // of the method and returns the empty array.
                    if ((returnArr == null))
                    {
                        ErrorString = "Error Exporting Remote SCADA Hosting Groups";
                    }
                    else
                    {
                        if ((System.Convert.ToString(returnArr[0]) == "Success"))
                        {
                            // In the non-protobuf reply, index 1 already holds the whole string
                            // array of CSV lines, not the individual lines as in the protobuf
                            // path.
                            return_csvstrings = ((string[])(returnArr[1]));
                            return return_csvstrings;
                        }
                        else
                        {
                            ErrorString = System.Convert.ToString(returnArr[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "AE OPC Servers is not supported in this version of the FENREVEL Service, upgrade to the latest version for AE OPC Servers support";
                }

            }
            catch (Exception ex)
            {
                // Any exception zeroes the cached version and drops the cached connection for this
                // node. The next call then reconnects and reads the version again. A failure to
                // remove the connection is ignored so that the original error is still reported.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                    // Ignored
                }
                ErrorString = "Error Exporting AE OPC Servers\r\nException: " + ex.Message;
                return empty_csvstrings;
            }

            // After a non-success reply, return_csvstrings is still null here, so the method never
            // returns null.
            if ((return_csvstrings == null))
            {
                return empty_csvstrings;
            }
            else
            {
                return return_csvstrings;
            }

        }

        /// <summary>
        /// The AEOPCServersCSVImport Function is used to import comma-separated strings to the Alarm and Event OPC Servers configuration.
        /// Returns a status String describing the success or failure of the import.
        /// Returns Empty String if service is not reachable.
        /// CSVStrings is an array of comma-separated Strings.
        /// The first String in the passed array must be a header String with the unique heading columns that can be obtained with the AEOPCServersCSVHeaderString Function.
        /// Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The AEOPCServersCSVImport Function is used to import comma-separated strings to the Alarm and Event OPC Servers configuration." + "\r" +
            "Returns a status String describing the success or failure of the import." + "\r" + 
            "Returns Empty String if service is not reachable." + "\r" + 
            "CSVStrings is an array of comma-separated Strings."  + "\r" + 
            "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the AEOPCServersCSVHeaderString Function." + "\r" + 
            "Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified." + "\r" + 
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + 
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public string AEOPCServersCSVImport(string[] CSVStrings)
        {
            // This overload throws away the error text, so callers only see the returned status
            // string.
            string errs = "Success";
            return localAEOPCServersCSVImport(CSVStrings, "localhost", ref errs, "");
        }
        /// <summary>
        /// The AEOPCServersCSVImport Function is used to import comma-separated strings to the Alarm and Event OPC Servers configuration.
        /// Returns a status String describing the success or failure of the import.
        /// Returns Empty String if service is not reachable.
        /// CSVStrings is an array of comma-separated Strings.
        /// The first String in the passed array must be a header String with the unique heading columns that can be obtained with the AEOPCServersCSVHeaderString Function.
        /// Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The AEOPCServersCSVImport Function is used to import comma-separated strings to the Alarm and Event OPC Servers configuration." + "\r" +
            "Returns a status String describing the success or failure of the import." + "\r" +
            "Returns Empty String if service is not reachable." + "\r" +
            "CSVStrings is an array of comma-separated Strings." + "\r" +
            "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the AEOPCServersCSVHeaderString Function." + "\r" +
            "Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public string AEOPCServersCSVImport(string[] CSVStrings, string NetworkNode)
        {
            // An empty node is mapped to localhost here as well as in the private method, so both
            // entry points agree.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            string errs = "Success";
            return localAEOPCServersCSVImport(CSVStrings, NetworkNode, ref errs, "");
        }
        /// <summary>
        /// The AEOPCServersCSVImport Function is used to import comma-separated strings to the Alarm and Event OPC Servers configuration.
        /// Returns a status String describing the success or failure of the import.
        /// Returns Empty String if service is not reachable.
        /// CSVStrings is an array of comma-separated Strings.
        /// The first String in the passed array must be a header String with the unique heading columns that can be obtained with the AEOPCServersCSVHeaderString Function.
        /// Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The AEOPCServersCSVImport Function is used to import comma-separated strings to the Alarm and Event OPC Servers configuration." + "\r" +
            "Returns a status String describing the success or failure of the import." + "\r" +
            "Returns Empty String if service is not reachable." + "\r" +
            "CSVStrings is an array of comma-separated Strings." + "\r" +
            "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the AEOPCServersCSVHeaderString Function." + "\r" +
            "Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public string AEOPCServersCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // Setting ErrorString here has no lasting effect, because the private method resets it
            // to Success before any work is done.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localAEOPCServersCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The AEOPCServersCSVImport Function is used to import comma-separated strings to the Alarm and Event OPC Servers configuration.
        /// Returns a status String describing the success or failure of the import.
        /// Returns Empty String if service is not reachable.
        /// CSVStrings is an array of comma-separated Strings.
        /// The first String in the passed array must be a header String with the unique heading columns that can be obtained with the AEOPCServersCSVHeaderString Function.
        /// Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The AEOPCServersCSVImport Function is used to import comma-separated strings to the Alarm and Event OPC Servers configuration." + "\r" +
            "Returns a status String describing the success or failure of the import." + "\r" +
            "Returns Empty String if service is not reachable." + "\r" +
            "CSVStrings is an array of comma-separated Strings." + "\r" +
            "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the AEOPCServersCSVHeaderString Function." + "\r" +
            "Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public string AEOPCServersCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // A blank node name falls back to localhost. An empty RemoteSCADAHostingName selects
            // the direct, non-cloud request forms.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localAEOPCServersCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        private string localAEOPCServersCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // An empty string is returned unless the service reports success.
            string retString = "";


            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF opcWCF = null;

            // This overwrites the Success or caller value that the public overloads put in
            // ErrorString.
            ErrorString = "Success";

            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                if (m_LastWelreZoVersion >= 184)
                {
                    string[] ret = null;
                    if ((m_LastWelreZoVersion >= 300) && opcWCF.UseProtobuf())
                    {
                        // The import uses the Ver_User_Pass_Strings message because it has to
                        // carry the string array, where the export uses the plain Ver_User_Pass.
                        Ver_User_Pass_Strings newUserPass = new Ver_User_Pass_Strings();
                        newUserPass.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            newUserPass.UserName = theUser();
                            newUserPass.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newUserPass.UserName = "";
                            newUserPass.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }

                        // The whole CSV array, header line first, travels in StringValues of the
                        // inner message.
                        newUserPass.StringValues = CSVStrings;

                        System.IO.MemoryStream newMemoryStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize(newMemoryStream, newUserPass);
                        byte[] submittedBytes = newMemoryStream.ToArray();

                        MemoryStream protobufstream = new MemoryStream();

                        FENREVELPacket newFENREVELPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newFENREVELPacket.Version = 2;
                            newFENREVELPacket.LDCMode = 1;
                            newFENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            newFENREVELPacket.Version = 1;
                        }
                        // Only a local call to a service at 311 or later uses command 1176. For
                        // it, the serialized payload is packed with a key from the user's
                        // credentials and the service's BaseInstanceID. Cloud calls and older
                        // services send the unpacked payload with command 176.
                        if ((m_LastWelreZoVersion >= 311) && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            //pack this with machine PC as well as encrypted password, so we can't misuse this plug into another pc and work.
                            newFENREVELPacket.CommandNumber = 1176;
                            // Packing must happen after the inner message is serialized and before
                            // DataAsBytes is assigned, because the packed bytes replace
                            // submittedBytes.
                            submittedBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()),
                                opcWCF.BaseInstanceID(), submittedBytes);
                        }
                        else
                        {
                            newFENREVELPacket.CommandNumber = 176;
                        }

                        newFENREVELPacket.DataAsBytes = submittedBytes;
                        ProtoBuf.Serializer.Serialize(protobufstream, newFENREVELPacket);
                        byte[] submittedArray = protobufstream.ToArray();
                        // Secure on Service using secure data and encrypted string.
                        ret = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(
                            opcWCF.SecureFENREVELProtobuf(submittedArray, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))
                        ));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // For a cloud call the CSV array is appended as the last argument after
                        // the operation name, in the same layout as the export.
                        ret = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                            2, 
                            1, 
                            RemoteSCADAHostingName, 
                            "", 
                            "SecureSetWelreZoObject", 
                            new object[] {
                                1, 
                                this.theUser(), 
                                this.theEncryptedPassword(), 
                                "AEOPCServersCSVImport",
                                CSVStrings
                            }
                        })));
                    }
                    else
                    {
                        ret = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                            1, 
                            "SecureSetWelreZoObject", 
                            new object[] {
                                1, 
                                this.theUser(), 
                                this.theEncryptedPassword(), 
                                "AEOPCServersCSVImport", 
                                CSVStrings
                            }
                        })));
                    }

                    // A null reply leaves retString empty and sets the error. A non-success reply
                    // also leaves it empty but takes its message from index 1.
                    if ((ret == null))
                    {
                        ErrorString = "Error Importing AE OPC Servers";
                    }
                    else if (ret[0] == "Success")
                    {
                        // On success, index 1 of the reply is the service's status text for the
                        // import, and that text is returned.
                        retString = ret[1];
                    }
                    else
                    {
                        ErrorString = ret[1];
                    }
                }
                else
                {
                    // Below version 184 the method returns an empty string with this message. It
                    // makes no import request.
                    ErrorString = "AE OPC Servers is not supported in this version of the FENREVEL Service, upgrade to the latest version for AE OPC Servers support";
                }

                return retString;
            }
            catch (Exception ex)
            {
                // Each failure clears the cached version and the connection for this node, the
                // same as in the export, so the next call reconnects.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                    // Ignored
                }
                ErrorString = "Error Importing AE OPC Servers\r\nException: " + ex.Message;
                // An exception returns an empty string, the same value as an unreachable service,
                // so ErrorString is what tells them apart.
                return "";
            }

        }

        /// <summary>
        /// The GetAlarmNotificationNames Function returns a list of the Alarm Notification Groups.
        /// Returns Empty String Array if service is not reachable.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The GetAlarmNotificationNames Function returns a list of the Alarm Notification Groups." + "\r" + 
            "Returns Empty String Array if service is not reachable." + "\r" + 
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + 
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public string[] GetAlarmNotificationNames()
        {
            // The error text is discarded here, so an empty array is all the caller sees on
            // failure.
            string errs = "Success";
            return localGetAlarmNotificationNames("localhost", ref errs, "");
        }

        /// <summary>
        /// The GetAlarmNotificationNames Function returns a list of the Alarm Notification Groups.
        /// Returns Empty String Array if service is not reachable.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The GetAlarmNotificationNames Function returns a list of the Alarm Notification Groups." + "\r" + 
            "Returns Empty String Array if service is not reachable." + "\r" + 
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + 
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public string[] GetAlarmNotificationNames(string NetworkNode)
        {
            // A null or empty node means the local machine.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            string errs = "Success";
            return localGetAlarmNotificationNames(NetworkNode, ref errs, "");
        }

        /// <summary>
        /// The GetAlarmNotificationNames Function returns a list of the Alarm Notification Groups.
        /// Returns Empty String Array if service is not reachable.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The GetAlarmNotificationNames Function returns a list of the Alarm Notification Groups." + "\r" + 
            "Returns Empty String Array if service is not reachable." + "\r" + 
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + 
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public string[] GetAlarmNotificationNames(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localGetAlarmNotificationNames(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The GetAlarmNotificationNames Function returns a list of the Alarm Notification Groups.
        /// Returns Empty String Array if service is not reachable.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The GetAlarmNotificationNames Function returns a list of the Alarm Notification Groups." + "\r" + 
            "Returns Empty String Array if service is not reachable." + "\r" + 
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + 
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public string[] GetAlarmNotificationNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // A blank node name falls back to localhost. The cloud host name is passed through
            // unchanged.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localGetAlarmNotificationNames(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        private string[] localGetAlarmNotificationNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

            string[] empty_csvstrings = new string[0];
            string[] return_csvstrings = null;

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF opcWCF = null;

            ErrorString = "Success";

            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Listing notification groups needs only service version 128, lower than the 184
                // needed for the AE OPC server export and import.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] returnArr = null;
                    if ((m_LastWelreZoVersion >= 300) && opcWCF.UseProtobuf())
                    {
                        System.IO.MemoryStream newMemoryStream = new System.IO.MemoryStream();
                        Ver_User_Pass newUserPass = new Ver_User_Pass();
                        newUserPass.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            newUserPass.UserName = theUser();
                            newUserPass.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newUserPass.UserName = "";
                            newUserPass.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        ProtoBuf.Serializer.Serialize(newMemoryStream, newUserPass);
                        byte[] submittedBytes = newMemoryStream.ToArray();
                        MemoryStream protobufstream = new MemoryStream();

                        FENREVELPacket newFENREVELPacket = new FENREVELPacket();

                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newFENREVELPacket.Version = 2;
                            newFENREVELPacket.LDCMode = 1;
                            newFENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            newFENREVELPacket.Version = 1;
                        }
                        // The request carries only credentials; there is no string payload, unlike
                        // adding or removing a group.
                        newFENREVELPacket.CommandNumber = 251;
                        newFENREVELPacket.DataAsBytes = submittedBytes;
                        ProtoBuf.Serializer.Serialize(protobufstream, newFENREVELPacket);
                        byte[] submittedArray = protobufstream.ToArray();
                        // Secure on Service using secure data and encrypted string.
                        returnArr = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(
                            opcWCF.SecureFENREVELProtobuf(submittedArray, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))
                        ));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // For cloud calls the legacy request puts 2, 1, the host name and an empty
                        // string before the method name. The arguments are only version 1, user
                        // and encrypted password.
                        returnArr = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                        2, 
                        1, 
                        RemoteSCADAHostingName, 
                        "", 
                        "SecureGetAlarmNotificationNames",
                        new object[] {
                            1, 
                            this.theUser(), 
                            this.theEncryptedPassword()
                        }
                        })));
                    }
                    else
                    {
                        returnArr = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                        1, 
                        "SecureGetAlarmNotificationNames",
                        new object[] {
                            1, 
                            this.theUser(), 
                            this.theEncryptedPassword()
                        }
                        })));
                    }

                    if ((returnArr == null))
                    {
                        ErrorString = "Error obtaining Alarm Notification Names";
                    }
                    else if (returnArr[0] == "Success")
                    {
                        // The size is Length - 2 + 1, that is Length - 1, which drops the status
                        // word. A reply of {"Success", "G1", "G2"} gives {"G1", "G2"}.
                        return_csvstrings = new string[(returnArr.GetLength(0) - 2 + 1)];
                        // The loop starts at 1 to skip the status word and shifts each name down
                        // by one slot.
                        for (int idx = 1; idx < returnArr.GetLength(0); idx++)
                        {
                            return_csvstrings[idx - 1] = returnArr[idx];
                        }
                    }
                    else
                    {
                        ErrorString = returnArr[1];
                    }
                }
                else
                {
                    // Below version 128 the method returns an empty array with this message.
                    // Nothing is sent to the service.
                    ErrorString = "Unable to access service";
                    //Only return this.
                    return empty_csvstrings;
                }
                // Null and non-success replies both end here as an empty array, so callers never
                // get null.
                if ((return_csvstrings == null))
                {
                    return empty_csvstrings;
                }
                else
                {
                    return return_csvstrings;
                }

            }
            catch (Exception ex)
            {
                // The cached version is cleared and the connection for this node is dropped, so
                // the next call reconnects and reads the version again. An error while removing is
                // ignored.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                    // Ignored
                }
                ErrorString = "Error obtaining Alarm Notification Names\r\nException: " + ex.Message;
                return empty_csvstrings;
            }
        }

        /// <summary>
        /// The AddAlarmNotificationGroup Function adds an Alarm Notification Group to the existing Alarm Logging configuration.
        /// Returns -1 if service is not reachable.
        /// Returns 1 if successful.
        /// Returns 0 if the Group already exists or adding the Group failed.
        /// Group is the name of the Group to add.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The AddAlarmNotificationGroup Function adds an Alarm Notification Group to the existing Alarm Logging configuration." + "\r" + 
            "Returns -1 if service is not reachable." + "\r" + 
            "Returns 1 if successful." + "\r" + 
            "Returns 0 if the Group already exists or adding the Group failed." + "\r" + 
            "Group is the name of the Group to add." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + 
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public int AddAlarmNotificationGroup(string Group)
        {
            // The error text is discarded, so callers get only -1, 0 or 1.
            string errs = "Success";
            return localAddAlarmNotificationGroup(Group, "localhost", ref errs, "");
        }

        /// <summary>
        /// The AddAlarmNotificationGroup Function adds an Alarm Notification Group to the existing Alarm Logging configuration.
        /// Returns -1 if service is not reachable.
        /// Returns 1 if successful.
        /// Returns 0 if the Group already exists or adding the Group failed.
        /// Group is the name of the Group to add.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The AddAlarmNotificationGroup Function adds an Alarm Notification Group to the existing Alarm Logging configuration." + "\r" +
            "Returns -1 if service is not reachable." + "\r" +
            "Returns 1 if successful." + "\r" +
            "Returns 0 if the Group already exists or adding the Group failed." + "\r" +
            "Group is the name of the Group to add." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public int AddAlarmNotificationGroup(string Group, string NetworkNode)
        {
            // A blank node name falls back to localhost before the call.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            string errs = "Success";
            return localAddAlarmNotificationGroup(Group, NetworkNode, ref errs, "");
        }

        /// <summary>
        /// The AddAlarmNotificationGroup Function adds an Alarm Notification Group to the existing Alarm Logging configuration.
        /// Returns -1 if service is not reachable.
        /// Returns 1 if successful.
        /// Returns 0 if the Group already exists or adding the Group failed.
        /// Group is the name of the Group to add.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The AddAlarmNotificationGroup Function adds an Alarm Notification Group to the existing Alarm Logging configuration." + "\r" +
            "Returns -1 if service is not reachable." + "\r" +
            "Returns 1 if successful." + "\r" +
            "Returns 0 if the Group already exists or adding the Group failed." + "\r" +
            "Group is the name of the Group to add." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public int AddAlarmNotificationGroup(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // This default is replaced anyway, because the private method sets ErrorString to
            // Success itself.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localAddAlarmNotificationGroup(Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The AddAlarmNotificationGroup Function adds an Alarm Notification Group to the existing Alarm Logging configuration.
        /// Returns -1 if service is not reachable.
        /// Returns 1 if successful.
        /// Returns 0 if the Group already exists or adding the Group failed.
        /// Group is the name of the Group to add.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The AddAlarmNotificationGroup Function adds an Alarm Notification Group to the existing Alarm Logging configuration." + "\r" +
            "Returns -1 if service is not reachable." + "\r" +
            "Returns 1 if successful." + "\r" +
            "Returns 0 if the Group already exists or adding the Group failed." + "\r" +
            "Group is the name of the Group to add." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public int AddAlarmNotificationGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // A blank node name falls back to localhost. The cloud host name is passed through
            // unchanged.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localAddAlarmNotificationGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        private int localAddAlarmNotificationGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF opcWCF = null;

            ErrorString = "Success";

            try
            {
                bool retval = false;
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Adding a group needs service version 128 or later.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] returnArr = null;
                    if ((m_LastWelreZoVersion >= 300) && opcWCF.UseProtobuf())
                    {
                        // Ver_User_Pass_String carries the single group name in StringValue.
                        Ver_User_Pass_String newUserPass = new Ver_User_Pass_String();
                        newUserPass.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            newUserPass.UserName = theUser();
                            newUserPass.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newUserPass.UserName = "";
                            newUserPass.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The group name is sent as given, with no empty or null check on this
                        // side.
                        newUserPass.StringValue = Group;
                        System.IO.MemoryStream newMemoryStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize(newMemoryStream, newUserPass);
                        byte[] submittedBytes = newMemoryStream.ToArray();
                        MemoryStream protobufstream = new MemoryStream();

                        FENREVELPacket newFENREVELPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newFENREVELPacket.Version = 2;
                            newFENREVELPacket.LDCMode = 1;
                            newFENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            newFENREVELPacket.Version = 1;
                        }
                        newFENREVELPacket.CommandNumber = 244;
                        newFENREVELPacket.DataAsBytes = submittedBytes;
                        ProtoBuf.Serializer.Serialize(protobufstream, newFENREVELPacket);
                        byte[] submittedArray = protobufstream.ToArray();
                        // Secure on Service using secure data and encrypted string.
                        returnArr = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(
                            opcWCF.SecureFENREVELProtobuf(submittedArray, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))
                        ));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // For cloud calls the legacy request puts the host prefix first and the
                        // group name last among the arguments.
                        returnArr = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                        2, 
                        1, 
                        RemoteSCADAHostingName, 
                        "", 
                        "SecureAddAlarmNotification",
                        new object[] {
                            1, 
                            this.theUser(), 
                            this.theEncryptedPassword(), 
                            Group
                        }
                        })));
                    }
                    else
                    {
                        returnArr = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                        1, 
                        "SecureAddAlarmNotification",
                        new object[] {
                            1, 
                            this.theUser(), 
                            this.theEncryptedPassword(), 
                            Group
                        }
                        })));
                    }


                    // A null reply and a non-success reply both leave retval false, so the method
                    // returns 0. Only the message differs.
                    if ((returnArr == null))
                    {
                        ErrorString = "Error Adding Alarm Notification Group";
                    }
                    else if (returnArr[0] == "Success")
                    {
                        retval = true;
                    }
                    else
                    {
                        ErrorString = returnArr[1];
                    }
                }
                else
                {
                    // Below version 128 the method returns -1 with no request sent, the same value
                    // an exception gives.
                    ErrorString = "Unable to access service";
                    return -1;
                }

                // The result is 1 only when the service replied "Success" at index 0.
                if (retval)
                {
                    return 1;
                }
                else
                {
                    return 0;
                }
            }
            catch (Exception ex)
            {
                // An exception returns -1 after clearing the cached version and dropping this
                // node's connection so that the next call reconnects.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                    // Ignored
                }
                ErrorString = "Error Adding Alarm Notification Group\r\nException: " + ex.Message;
                return -1;
            }

        }

        /// <summary>
        /// The RemoveAlarmNotificationGroup Function removes an Alarm Notification Group from the existing Alarm Logging configuration.
        /// Returns -1 if service is not reachable.
        /// Returns 1 if successful.
        /// Returns 0 if the Group does not exist or removing the Group failed.
        /// Group is the name of the Group to remove.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The RemoveAlarmNotificationGroup Function removes an Alarm Notification Group from the existing Alarm Logging configuration." + "\r" + 
            "Returns -1 if service is not reachable." + "\r" + 
            "Returns 1 if successful." + "\r" + 
            "Returns 0 if the Group does not exist or removing the Group failed." + "\r" + 
            "Group is the name of the Group to remove." + "\r" + 
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + 
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public int RemoveAlarmNotificationGroup(string Group)
        {
            // The error text is discarded, so callers get only the integer result.
            string errs = "Success";
            return localRemoveAlarmNotificationGroup(Group, "localhost", ref errs, "");
        }

        /// <summary>
        /// The RemoveAlarmNotificationGroup Function removes an Alarm Notification Group from the existing Alarm Logging configuration.
        /// Returns -1 if service is not reachable.
        /// Returns 1 if successful.
        /// Returns 0 if the Group does not exist or removing the Group failed.
        /// Group is the name of the Group to remove.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The RemoveAlarmNotificationGroup Function removes an Alarm Notification Group from the existing Alarm Logging configuration." + "\r" +
            "Returns -1 if service is not reachable." + "\r" +
            "Returns 1 if successful." + "\r" +
            "Returns 0 if the Group does not exist or removing the Group failed." + "\r" +
            "Group is the name of the Group to remove." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public int RemoveAlarmNotificationGroup(string Group, string NetworkNode)
        {
            // A blank node name falls back to localhost before the call.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            string errs = "Success";
            return localRemoveAlarmNotificationGroup(Group, NetworkNode, ref errs, "");
        }

        /// <summary>
        /// The RemoveAlarmNotificationGroup Function removes an Alarm Notification Group from the existing Alarm Logging configuration.
        /// Returns -1 if service is not reachable.
        /// Returns 1 if successful.
        /// Returns 0 if the Group does not exist or removing the Group failed.
        /// Group is the name of the Group to remove.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The RemoveAlarmNotificationGroup Function removes an Alarm Notification Group from the existing Alarm Logging configuration." + "\r" +
            "Returns -1 if service is not reachable." + "\r" +
            "Returns 1 if successful." + "\r" +
            "Returns 0 if the Group does not exist or removing the Group failed." + "\r" +
            "Group is the name of the Group to remove." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public int RemoveAlarmNotificationGroup(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // Only an empty ErrorString gets a default here. The value is passed by reference, so
            // the called method sets the final text.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localRemoveAlarmNotificationGroup(Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The RemoveAlarmNotificationGroup Function removes an Alarm Notification Group from the existing Alarm Logging configuration.
        /// Returns -1 if service is not reachable.
        /// Returns 1 if successful.
        /// Returns 0 if the Group does not exist or removing the Group failed.
        /// Group is the name of the Group to remove.
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        [Description("The RemoveAlarmNotificationGroup Function removes an Alarm Notification Group from the existing Alarm Logging configuration." + "\r" +
            "Returns -1 if service is not reachable." + "\r" +
            "Returns 1 if successful." + "\r" +
            "Returns 0 if the Group does not exist or removing the Group failed." + "\r" +
            "Group is the name of the Group to remove." + "\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public int RemoveAlarmNotificationGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // A blank node name falls back to localhost. The cloud host name is passed through
            // unchanged, and an empty host means a direct connection.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localRemoveAlarmNotificationGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
    }
}
