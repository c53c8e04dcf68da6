/*
 * Exposes data logging CSV export and import, alarm logging group name lookup and the entry
 * overloads for posting alarms as members of the partial Config class. Each public overload either
 * fixes the node to localhost or replaces an empty one with it, defaults ErrorString, and hands
 * off to a private worker. Each worker gets a connection from GetOPCWCF and then branches on
 * m_LastWelreZoVersion. Below 128 it reports the service unreachable. From 300, if the connection
 * allows protobuf, it sends a serialized credential message inside a FENREVELPacket. Otherwise it
 * sends an object array through SecureWelreZo. Replies are string arrays led by a status word, and
 * in the three workers here any exception resets the version to 0 and removes the node's entry
 * from m_colOPCWCF.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// This overload has no ref ErrorString, so the caller can't see why an empty array came
        /// back. The error text stays in a local variable that is dropped once the call returns.
        /// </summary>
        [Description("The DataLoggingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Data Logging Group." + "\r" + "This function is to be used in conjuction with the DataLoggingCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] DataLoggingCSVExport(string NetworkNode)
        {
            // A null or empty node name means the local machine.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // The worker overwrites this value on entry, and nothing reads it after the call, so
            // the starting value has no effect on the result.
            string ErrorString = "Success";
            return localDataLoggingCSVExport(NetworkNode, ref ErrorString);
        }
        /// <summary>
        /// The caller reads the outcome through ErrorString: "Success", the service's own error
        /// text, or a fixed prefix followed by exception text.
        /// </summary>
        [Description("The DataLoggingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Data Logging Group." + "\r" + "This function is to be used in conjuction with the DataLoggingCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] DataLoggingCSVExport(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // An empty ErrorString passed in is replaced before the call, but the worker resets it
            // to "Success" on entry anyway.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localDataLoggingCSVExport(NetworkNode, ref ErrorString);
        }
        /// <summary>
        /// A non-empty RemoteSCADAHostingName changes three things in the worker together: the
        /// packet version and routing fields, the credential fields for 311+ services, and the key
        /// used to unpack 311+ replies.
        /// </summary>
        [Description("The DataLoggingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Data Logging Group." + "\r" + "This function is to be used in conjuction with the DataLoggingCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] DataLoggingCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // A null RemoteSCADAHostingName behaves the same as an empty one, because every route
            // check in the worker uses string.IsNullOrEmpty.
            return localDataLoggingCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Shared worker for all DataLoggingCSVExport overloads. An empty RemoteSCADAHostingName
        /// means a direct connection to NetworkNode. ErrorString is always reset to "Success" on
        /// entry, so the caller's earlier value is overwritten. It returns an empty array, never
        /// null.
        /// </summary>
        string[] localDataLoggingCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName = "")
        {
            // Assigned only when the service reply starts with "Success". Its null state tells the
            // final check to return the empty Result instead.
            string[] TempArray = null;
            // A zero-length array used for every failure return, so callers of this worker never
            // receive null.
            string[] Result = new string[0];
            // Normalizing here means the catch block removes the same node name that was passed to
            // GetOPCWCF.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF opcWCF = default(IOPCWCF);
            ErrorString = "Success";
            try
            {
                // m_LastWelreZoVersion is read only after this returns. If it is still 0 from an
                // earlier failure, the call ends in the "Unable to access service" branch.
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Services reporting a version below 128 are treated as unreachable. From 300 on,
                // the protobuf path is used when the connection allows it. Otherwise the older
                // object-array path is used, with a different array shape for cloud hosts.
                if (m_LastWelreZoVersion >= 128)
                {
                    // Holds the reply from whichever of the three paths runs. If it is still null
                    // afterwards, the generic export error message is chosen below.
                    string[] Result2 = null;
                    // Both conditions must hold. A 300+ service whose connection reports
                    // UseProtobuf as false still takes one of the object-array paths below.
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        // The export sends no parameters besides the version and the credential
                        // fields set here.
                        Ver_User_Pass Ver_User_Pass = new Ver_User_Pass();
                        // The payload version stays 1 on every route and service version, separate
                        // from the packet version set further down.
                        Ver_User_Pass.Version = 1;
                        // Services older than 311 receive the plain user name and encrypted
                        // password inside the payload. From 311 on, only cloud-host calls fill
                        // these fields, with an empty user name and a computed value instead.
                        // Direct 311+ calls leave both fields unset and rely on the credentials
                        // passed with the transport call.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Ver_User_Pass.UserName = theUser();
                            Ver_User_Pass.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                Ver_User_Pass.UserName = "";
                                // The computed string is derived from theUser() and
                                // theEncryptedPassword(). The same call supplies the first unpack
                                // key for the reply, so both must come from the same credentials.
                                Ver_User_Pass.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // The credential message is serialized first. Its bytes become the
                        // packet's DataAsBytes, so the request is one protobuf message nested
                        // inside another.
                        System.IO.MemoryStream MemoryStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize(MemoryStream, Ver_User_Pass);
                        byte[] DataAsBytes = MemoryStream.ToArray();
                        // A separate stream is used for the outer packet, so the inner bytes are
                        // carried only through the DataAsBytes field.
                        System.IO.MemoryStream MemoryStreamFENREVELPacket = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELPacket = new FENREVELPacket();
                        // A cloud-host call needs packet version 2 with the LDC mode and host name
                        // so the request is routed to that host. Direct calls use version 1 and
                        // leave those fields unset.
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
                        // The export sends command number 186 on every route and every
                        // protobuf-capable version. The import worker instead changes its number
                        // together with packing.
                        FENREVELPacket.CommandNumber = 186;
                        FENREVELPacket.DataAsBytes = DataAsBytes;
                        ProtoBuf.Serializer.Serialize(MemoryStreamFENREVELPacket, FENREVELPacket);
                        byte[] MessageStrBytes = MemoryStreamFENREVELPacket.ToArray();
                        // The boolean argument is true exactly when a cloud host name was given.
                        // theUser() and theEncryptedPassword() go to the transport on every route,
                        // including direct 311+ calls whose payload fields were left unset.
                        byte[] RetStr = opcWCF.SecureFENREVELProtobuf(MessageStrBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // Starts false, so the reply is deserialized below when no unpack runs or
                        // when the unpack succeeds.
                        bool returnFlag = false;
                        // Versions 300 to 310 skip the unpack and read the reply as sent. On the
                        // request side, these same versions send plain credentials in the payload.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // The second unpack key differs by route. Cloud hosts use the same
                            // computed value as the first key, and direct connections use the
                            // service's base instance ID. Using the wrong one for a route makes
                            // the unpack fail.
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            else
                                instanceID = opcWCF.BaseInstanceID();
                            try
                            {
                                // From version 311 on, the reply payload arrives packed and must
                                // be unpacked before protobuf can read it. A failure here is
                                // reported as a security access error instead of reaching the
                                // outer catch. That keeps the cached connection and the version
                                // number in place.
                                RetStr = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, RetStr);
                            }
                            catch (Exception ex)
                            {
                                Result2 = new string[] { "Error", "Invalid security access."};
                                // Stops the deserialization below from running on a payload that
                                // could not be unpacked. The "Error" reply built above then goes
                                // through the normal status check, so ErrorString gets "Invalid
                                // security access."
                                returnFlag = true; // making sure we exit the main if
                            }
                        }
                        // Runs on 300 to 310 replies as received and on 311+ replies after a
                        // successful unpack. It is skipped only when the unpack threw.
                        if (returnFlag == false)
                            Result2 = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(RetStr));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Cloud-host object-array layout: 2 and 1, then the host name and an empty
                        // string, then the operation name and an argument array of 1, user and
                        // encrypted password. The reply is cast to string[], so a reply of another
                        // type throws and is handled by the outer catch.
                        Result2 = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(
                            new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetCSVDBStrings", new object[] { 1, theUser(), theEncryptedPassword() } }
                        )));
                    }
                    else
                    {
                        // The direct layout starts with 1 and the operation name, followed by the
                        // same argument array. It lacks the host name and the empty string that
                        // the cloud form carries.
                        Result2 = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(
                            new object[] { 1, "SecureGetCSVDBStrings", new object[] { 1, theUser(), theEncryptedPassword() } }
                        )));
                    }
                    // Every path that did not return early reaches this check, including a failed
                    // unpack, which supplies a non-null "Error" reply.
                    if (Result2 == null)
                    {
                        // No exception text is added here, unlike the catch block. TempArray stays
                        // null, so the empty array is returned.
                        ErrorString = "Error Exporting Data Logging Groups";
                    }
                    else
                    {
                        // Element 0 of the reply is a status word. On anything other than
                        // "Success", element 1 is taken as the error text, so an error reply must
                        // carry at least two elements or the indexing throws and the outer catch
                        // handles it.
                        if (Result2[0] == "Success")
                        {
                            // Copies everything after the leading "Success" marker, so the result
                            // has one element fewer than the reply. For example, a 4-element reply
                            // { "Success", a, b, c } gives { a, b, c }. A reply holding only
                            // "Success" gives an empty array, because the size works out to (1 -
                            // 2) + 1 = 0.
                            TempArray = new string[(Result2.GetLength(0) - 2) + 1];
                            int i = 0;
                            // The loop starts at 1 to skip the status word, and i - 1 moves each
                            // item down one slot. With { "Success", a, b }, i = 1 writes a to slot
                            // 0 and i = 2 writes b to slot 1.
                            for (i = 1; i < Result2.GetLength(0); i++)
                            {
                                TempArray[i - 1] = Result2[i];
                            }
                        }
                        else
                        {
                            // The service's text goes to ErrorString while TempArray stays null,
                            // so the caller receives an empty array alongside the message.
                            ErrorString = Result2[1];
                        }
                    }
                }
                else
                {
                    // The catch block does not run on this path, so the cached connection and the
                    // version number are left unchanged.
                    ErrorString = "Unable to access service";
                    return Result;
                }
            }
            catch (Exception ex)
            {
                // Any failure resets the cached version and drops this node's cached connection,
                // so the next call connects again and learns the version anew. A failure while
                // removing the entry is ignored so the original exception text still reaches
                // ErrorString.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception ex3)
                {
                }
                // The fixed prefix and the exception message are joined by CR LF, so ErrorString
                // shows the context and the cause on separate lines.
                ErrorString = "Error Exporting Data Logging Groups" + "\r\n" + "Exception: " + ex.Message;
                return Result;
            }
            // TempArray stays null when the reply was null or not a success. The caller then gets
            // the empty array and must check ErrorString to tell an empty result from an error.
            if (TempArray == null)
                return Result;
            // A reply holding only "Success" reaches here as a zero-length TempArray, which looks
            // the same to the caller as the failure result.
            return TempArray;
        }
        /// <summary>
        /// This overload gives the caller no ErrorString and no choice of node. The only sign of
        /// failure is an empty returned string.
        /// </summary>
        [Description("The DataLoggingCSVImport Function is used to import comma-separated strings to the Data Logging configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the DataLoggingCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Logging Group Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string DataLoggingCSVImport(string[] CSVStrings)
        {
            string ErrorString = "Success";
            // This overload always connects to localhost with no cloud host.
            return localDataLoggingCSVImport(CSVStrings, "localhost", ref ErrorString);
        }
        /// <summary>
        /// An empty node name still means localhost. The error detail stays in a local variable and
        /// is not returned.
        /// </summary>
        [Description("The DataLoggingCSVImport Function is used to import comma-separated strings to the Data Logging configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the DataLoggingCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Logging Group Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string DataLoggingCSVImport(string[] CSVStrings, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return localDataLoggingCSVImport(CSVStrings, NetworkNode, ref ErrorString);
        }
        /// <summary>
        /// The caller reads the import outcome here. The returned string carries the service's
        /// status text only on success.
        /// </summary>
        [Description("The DataLoggingCSVImport Function is used to import comma-separated strings to the Data Logging configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the DataLoggingCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Logging Group Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string DataLoggingCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localDataLoggingCSVImport(CSVStrings, NetworkNode, ref ErrorString);
        }
        /// <summary>
        /// A non-empty RemoteSCADAHostingName routes the import through the cloud host. It also
        /// keeps 311+ requests unpacked under command 172.
        /// </summary>
        [Description("The DataLoggingCSVImport Function is used to import comma-separated strings to the Data Logging configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the DataLoggingCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Logging Group Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string DataLoggingCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localDataLoggingCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Shared worker for all DataLoggingCSVImport overloads. It returns an empty string when
        /// the service can't be reached or a call fails, with the reason in ErrorString.
        /// ErrorString is reset to "Success" on entry.
        /// </summary>
        string localDataLoggingCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName = "")
        {
            // Set only from a "Success" reply. It stays empty after an error reply, a null reply
            // or an exception, so callers must read ErrorString to find out why.
            string Result = "";
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF opcWCF = default(IOPCWCF);
            ErrorString = "Success";
            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The version gates match the export: below 128 returns early, and 300+ with
                // UseProtobuf takes the packet path.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] Result2 = null;
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        Ver_User_Pass_Strings Ver_User_Pass_Strings = new Ver_User_Pass_Strings();
                        Ver_User_Pass_Strings.Version = 1;
                        // The credential fields follow the same rules as the export: plain values
                        // before 311, an empty user and a computed value for 311+ cloud calls, and
                        // nothing for 311+ direct calls.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Ver_User_Pass_Strings.UserName = theUser();
                            Ver_User_Pass_Strings.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                Ver_User_Pass_Strings.UserName = "";
                                Ver_User_Pass_Strings.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // The CSV lines travel inside the same serialized message as the
                        // credentials. The first line is expected to be the header row.
                        Ver_User_Pass_Strings.StringValues = CSVStrings;
                        // Serialization happens before packing. On 311+ direct calls ConfigPack
                        // wraps these already serialized bytes, not the message object.
                        System.IO.MemoryStream MemoryStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize(MemoryStream, Ver_User_Pass_Strings);
                        byte[] DataAsBytes = MemoryStream.ToArray();
                        System.IO.MemoryStream MemoryStreamFENREVELPacket = new System.IO.MemoryStream();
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
                        // Direct imports to 311+ services pack the payload with the base instance
                        // ID and use command 1172. Cloud-host imports and older services send it
                        // unpacked as command 172, so the command number and the packing must
                        // change together.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacket.CommandNumber = 1172;
                            // Packing uses the same computed credential string and BaseInstanceID
                            // that the export worker uses as unpack keys on direct 311+ calls.
                            DataAsBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), opcWCF.BaseInstanceID(), DataAsBytes);
                        }
                        else
                        {
                            FENREVELPacket.CommandNumber = 172;
                        }
                        // DataAsBytes is read after the optional ConfigPack, so the packet carries
                        // packed bytes only on the 1172 route.
                        FENREVELPacket.DataAsBytes = DataAsBytes;
                        ProtoBuf.Serializer.Serialize(MemoryStreamFENREVELPacket, FENREVELPacket);
                        byte[] MessageStrBytes = MemoryStreamFENREVELPacket.ToArray();
                        // As in the export, the boolean argument marks a cloud-host call, and the
                        // credentials are passed to the transport on every route.
                        byte[] RetStr = opcWCF.SecureFENREVELProtobuf(MessageStrBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // Unlike the export, the import reply is read without an unpack step on
                        // any version, so a change to how 311+ replies are packed would have to be
                        // handled here separately.
                        Result2 = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(RetStr));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The object-array fallback adds CSVStrings as the fourth element of the
                        // argument array, after the leading 1, the user and the encrypted
                        // password.
                        Result2 = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(
                            new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureCSVImportDBs", new object[] { 1, theUser(), theEncryptedPassword(), CSVStrings } }
                        )));
                    }
                    else
                    {
                        // Direct fallback. The argument array is identical to the cloud form; only
                        // the host name and the empty string are absent from the outer array.
                        Result2 = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(
                            new object[] { 1, "SecureCSVImportDBs", new object[] { 1, theUser(), theEncryptedPassword(), CSVStrings } }
                        )));
                    }
                    // A null reply gets the generic import message without exception text, and the
                    // empty Result is returned.
                    if (Result2 == null)
                    {
                        ErrorString = "Error importing Data Logging Configuration";
                    }
                    else
                    {
                        // On success, element 1 holds the service's status text and becomes the
                        // return value. On failure, element 1 becomes ErrorString and an empty
                        // string is returned.
                        if (Result2[0] == "Success")
                        {
                            // Element 1 becomes the returned status text, and any later elements
                            // are ignored. A reply holding only "Success" makes this index throw,
                            // and the catch block then reports the exception text.
                            Result = Result2[1];
                        }
                        else
                        {
                            ErrorString = Result2[1];
                        }
                    }
                }
                else
                {
                    // Returns before the closing return of the try block. No cached state is
                    // cleared on this path.
                    ErrorString = "Unable to access service";
                    return "";
                }
                // Reached on every non-exception path that passes the version gate. Result is
                // non-empty only after a "Success" reply.
                return Result;
            }
            catch (Exception ex)
            {
                // Same cleanup as the export worker: the version goes back to 0 and the node's
                // entry is removed, with any removal error ignored.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception ex3)
                {
                }
                // The fixed import prefix and the exception message are joined by CR LF, and the
                // empty string is returned.
                ErrorString = "Error importing Data Logging Configuration" + "\r\n" + "Exception: " + ex.Message;
                return "";
            }
        }
        /// <summary>
        /// Uses localhost with a direct connection. Any error detail is dropped together with the
        /// local ErrorString.
        /// </summary>
        [Description("The GetAlarmLoggingNames Function returns a list of the Alarm Logging Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAlarmLoggingNames()
        {
            string ErrorString = "Success";
            return localGetAlarmLoggingNames("localhost", ref ErrorString);
        }
        /// <summary>
        /// An empty node name is replaced with localhost. The error detail still stays local to
        /// this overload.
        /// </summary>
        [Description("The GetAlarmLoggingNames Function returns a list of the Alarm Logging Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAlarmLoggingNames(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return localGetAlarmLoggingNames(NetworkNode, ref ErrorString);
        }
        /// <summary>
        /// The caller reads the outcome through ErrorString. An empty value passed in starts as
        /// "Success", and the worker resets it anyway.
        /// </summary>
        [Description("The GetAlarmLoggingNames Function returns a list of the Alarm Logging Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAlarmLoggingNames(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetAlarmLoggingNames(NetworkNode, ref ErrorString);
        }
        /// <summary>
        /// A non-empty RemoteSCADAHostingName switches the request to packet version 2 and the
        /// cloud-host object-array layout.
        /// </summary>
        [Description("The GetAlarmLoggingNames Function returns a list of the Alarm Logging Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAlarmLoggingNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetAlarmLoggingNames(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Shared worker for all GetAlarmLoggingNames overloads. It returns an empty array when the
        /// service can't be reached, on an error reply, or on an exception, with the reason in
        /// ErrorString.
        /// </summary>
        string[] localGetAlarmLoggingNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName = "")
        {
            string[] Result = new string[0];
            // Filled only from a "Success" reply. It stays null on every other path, which makes
            // the method return the empty Result.
            string[] TempArray = null;
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF opcWCF = default(IOPCWCF);
            ErrorString = "Success";
            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] Result2 = null;
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        // The credential stream is created before the message here, the reverse of
                        // the export's order. This has no effect on the bytes that are produced.
                        System.IO.MemoryStream MemoryStream = new System.IO.MemoryStream();
                        Ver_User_Pass Ver_User_Pass = new Ver_User_Pass();
                        Ver_User_Pass.Version = 1;
                        // The credential field rules by version and route are the same as in the
                        // export and import workers.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Ver_User_Pass.UserName = theUser();
                            Ver_User_Pass.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                Ver_User_Pass.UserName = "";
                                Ver_User_Pass.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        ProtoBuf.Serializer.Serialize(MemoryStream, Ver_User_Pass);
                        byte[] DataAsBytes = MemoryStream.ToArray();
                        System.IO.MemoryStream MemoryStreamFENREVELPacket = new System.IO.MemoryStream();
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
                        // The alarm name request sends command 235 on every route and version, and
                        // it carries only the credentials as parameters.
                        FENREVELPacket.CommandNumber = 235;
                        FENREVELPacket.DataAsBytes = DataAsBytes;
                        ProtoBuf.Serializer.Serialize(MemoryStreamFENREVELPacket, FENREVELPacket);
                        byte[] MessageStrBytes = MemoryStreamFENREVELPacket.ToArray();
                        // The alarm group name reply is deserialized straight from the transport
                        // result, with no unpack step on any version.
                        Result2 = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(opcWCF.SecureFENREVELProtobuf(MessageStrBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Cloud-host object-array form with the operation name
                        // SecureGetAlarmDBNames and the usual argument array of 1, user and
                        // encrypted password.
                        Result2 = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(
                            new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetAlarmDBNames", new object[] { 1, theUser(), theEncryptedPassword() } }
                        )));
                    }
                    else
                    {
                        // The direct form drops the leading 2, the host name and the empty string,
                        // and keeps the same operation name and arguments.
                        Result2 = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(
                            new object[] { 1, "SecureGetAlarmDBNames", new object[] { 1, theUser(), theEncryptedPassword() } }
                        )));
                    }
                    // A null reply gets the generic message without exception text and falls
                    // through to the empty Result.
                    if (Result2 == null)
                    {
                        ErrorString = "Error Returning Alarm Logging Group Names";
                    }
                    else
                    {
                        if (Result2[0] == "Success")
                        {
                            // Removes the leading "Success" marker in the same way as the export.
                            // For example, { "Success", g1, g2 } gives { g1, g2 }.
                            TempArray = new string[(Result2.GetLength(0) - 2) + 1];
                            int i = 0;
                            for (i = 1; i < Result2.GetLength(0); i++)
                            {
                                TempArray[i - 1] = Result2[i];
                            }
                        }
                        else
                        {
                            // A non-"Success" reply with only one element makes this index throw,
                            // so the catch block reports exception text instead of the service's
                            // message.
                            ErrorString = Result2[1];
                        }
                    }
                }
                else
                {
                    // Returns the empty Result without touching the cached connection or the
                    // version number.
                    ErrorString = "Unable to access service";
                    return Result;
                }
            }
            catch (Exception ex)
            {
                // Resets the version so the next call reads it again after reconnecting. Removing
                // the node's entry makes that next call obtain a new connection.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception ex3)
                {
                }
                // The fixed prefix and the exception message are joined by CR LF, and the empty
                // array is returned.
                ErrorString = "Error Returning Alarm Logging Group Names" + "\r\n" + "Exception: " + ex.Message;
                return Result;
            }
            // TempArray is null after an error reply or a null reply, so the shared empty array is
            // returned instead.
            if (TempArray == null)
                return Result;
            return TempArray;
        }
        /// <summary>
        /// Every overload sends its arrays to localAddAlarms. Each array holds one entry per alarm,
        /// so all of them should be the same length.
        /// </summary>
        [Description("The AddAlarms Subroutine provide the ability to programmatically add any alarm type and message you like.  With this method you can add multiple alarms in one call" + "\r" + "AlarmIDs is an array of strings containing the unique alarm ID for each alarm." + "\r" + "AlarmTypes is an array of strings containing the Alarm Type.  Use Operator Event for posting an operator event." + "\r" + "AlarmGroups is an array of strings containing the Alarm Group for the alarm." + "\r" + "AlarmPriorities is an array of integers containing the Alarm Priority for the alarm." + "\r" + "AlarmText is an array of strings containing the Alarm Text for the alarm." + "\r" + "AlarmActive is an array of booleans containing for the active state of the alarm." + "\r" + "AlarmValues is an array of double values containing for the value for the alarm." + "\r" + "AlarmTimeStamps is an array of dates for the time of the alarm." + "\r" + "AlarmTimeDelays is an array of integers for an optional time delay in seconds before pointing the alarm." + "\r" + "AcknowledgeImmediately is an array of booleans to acknowledge the alarm immediately when posted.  Set to true for operator events." + "\r" + "ForceNewAlarm is an array of booleans to force a new occurance of the alarm if the alarm id already exists.  Set to true for operator events." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void AddAlarms(string[] AlarmIDs, string[] AlarmTypes, string[] AlarmGroups, int[] AlarmPriorities, string[] AlarmText, bool[] AlarmActive, double[] AlarmValues, DateTime[] AlarmTimeStamps, int[] AlarmTimeDelays, bool[] AcknowledgeImmediately, bool[] ForceNewAlarm)
        {
            // Discarded after the call, so this overload gives the caller no way to learn whether
            // posting the alarms worked.
            string ErrorString = "Success";
            // An empty cloud host name selects a direct connection to the node.
            localAddAlarms(AlarmIDs, AlarmTypes, AlarmGroups, AlarmPriorities, AlarmText, AlarmActive, AlarmValues, AlarmTimeStamps, AlarmTimeDelays, AcknowledgeImmediately, ForceNewAlarm, "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// Adds a node choice. An empty or null name is replaced with localhost before the worker
        /// sees it.
        /// </summary>
        [Description("The AddAlarms Subroutine provide the ability to programmatically add any alarm type and message you like.  With this method you can add multiple alarms in one call" + "\r" + "AlarmIDs is an array of strings containing the unique alarm ID for each alarm." + "\r" + "AlarmTypes is an array of strings containing the Alarm Type.  Use Operator Event for posting an operator event." + "\r" + "AlarmGroups is an array of strings containing the Alarm Group for the alarm." + "\r" + "AlarmPriorities is an array of integers containing the Alarm Priority for the alarm." + "\r" + "AlarmText is an array of strings containing the Alarm Text for the alarm." + "\r" + "AlarmActive is an array of booleans containing for the active state of the alarm." + "\r" + "AlarmValues is an array of double values containing for the value for the alarm." + "\r" + "AlarmTimeStamps is an array of dates for the time of the alarm." + "\r" + "AlarmTimeDelays is an array of integers for an optional time delay in seconds before pointing the alarm." + "\r" + "AcknowledgeImmediately is an array of booleans to acknowledge the alarm immediately when posted.  Set to true for operator events." + "\r" + "ForceNewAlarm is an array of booleans to force a new occurance of the alarm if the alarm id already exists.  Set to true for operator events." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void AddAlarms(string[] AlarmIDs, string[] AlarmTypes, string[] AlarmGroups, int[] AlarmPriorities, string[] AlarmText, bool[] AlarmActive, double[] AlarmValues, DateTime[] AlarmTimeStamps, int[] AlarmTimeDelays, bool[] AcknowledgeImmediately, bool[] ForceNewAlarm, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // The posting outcome stays in this local variable and is not visible to the caller.
            string ErrorString = "Success";
            localAddAlarms(AlarmIDs, AlarmTypes, AlarmGroups, AlarmPriorities, AlarmText, AlarmActive, AlarmValues, AlarmTimeStamps, AlarmTimeDelays, AcknowledgeImmediately, ForceNewAlarm, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The caller reads the outcome through ErrorString. An empty value passed in starts as
        /// "Success".
        /// </summary>
        [Description("The AddAlarms Subroutine provide the ability to programmatically add any alarm type and message you like.  With this method you can add multiple alarms in one call" + "\r" + "AlarmIDs is an array of strings containing the unique alarm ID for each alarm." + "\r" + "AlarmTypes is an array of strings containing the Alarm Type.  Use Operator Event for posting an operator event." + "\r" + "AlarmGroups is an array of strings containing the Alarm Group for the alarm." + "\r" + "AlarmPriorities is an array of integers containing the Alarm Priority for the alarm." + "\r" + "AlarmText is an array of strings containing the Alarm Text for the alarm." + "\r" + "AlarmActive is an array of booleans containing for the active state of the alarm." + "\r" + "AlarmValues is an array of double values containing for the value for the alarm." + "\r" + "AlarmTimeStamps is an array of dates for the time of the alarm." + "\r" + "AlarmTimeDelays is an array of integers for an optional time delay in seconds before pointing the alarm." + "\r" + "AcknowledgeImmediately is an array of booleans to acknowledge the alarm immediately when posted.  Set to true for operator events." + "\r" + "ForceNewAlarm is an array of booleans to force a new occurance of the alarm if the alarm id already exists.  Set to true for operator events." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void AddAlarms(string[] AlarmIDs, string[] AlarmTypes, string[] AlarmGroups, int[] AlarmPriorities, string[] AlarmText, bool[] AlarmActive, double[] AlarmValues, DateTime[] AlarmTimeStamps, int[] AlarmTimeDelays, bool[] AcknowledgeImmediately, bool[] ForceNewAlarm, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // Passes an empty cloud host name, so this overload always uses a direct connection to
            // the node.
            localAddAlarms(AlarmIDs, AlarmTypes, AlarmGroups, AlarmPriorities, AlarmText, AlarmActive, AlarmValues, AlarmTimeStamps, AlarmTimeDelays, AcknowledgeImmediately, ForceNewAlarm, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Passes all eleven alarm arrays, the node and the caller's host name through to the
        /// worker.
        /// </summary>
        [Description("The AddAlarms Subroutine provide the ability to programmatically add any alarm type and message you like.  With this method you can add multiple alarms in one call" + "\r" + "AlarmIDs is an array of strings containing the unique alarm ID for each alarm." + "\r" + "AlarmTypes is an array of strings containing the Alarm Type.  Use Operator Event for posting an operator event." + "\r" + "AlarmGroups is an array of strings containing the Alarm Group for the alarm." + "\r" + "AlarmPriorities is an array of integers containing the Alarm Priority for the alarm." + "\r" + "AlarmText is an array of strings containing the Alarm Text for the alarm." + "\r" + "AlarmActive is an array of booleans containing for the active state of the alarm." + "\r" + "AlarmValues is an array of double values containing for the value for the alarm." + "\r" + "AlarmTimeStamps is an array of dates for the time of the alarm." + "\r" + "AlarmTimeDelays is an array of integers for an optional time delay in seconds before pointing the alarm." + "\r" + "AcknowledgeImmediately is an array of booleans to acknowledge the alarm immediately when posted.  Set to true for operator events." + "\r" + "ForceNewAlarm is an array of booleans to force a new occurance of the alarm if the alarm id already exists.  Set to true for operator events." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void AddAlarms(string[] AlarmIDs, string[] AlarmTypes, string[] AlarmGroups, int[] AlarmPriorities, string[] AlarmText, bool[] AlarmActive, double[] AlarmValues, DateTime[] AlarmTimeStamps, int[] AlarmTimeDelays, bool[] AcknowledgeImmediately, bool[] ForceNewAlarm, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // RemoteSCADAHostingName is passed unchanged, including a null value. Only the node
            // name and ErrorString are normalized here.
            localAddAlarms(AlarmIDs, AlarmTypes, AlarmGroups, AlarmPriorities, AlarmText, AlarmActive, AlarmValues, AlarmTimeStamps, AlarmTimeDelays, AcknowledgeImmediately, ForceNewAlarm, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
    }
}
