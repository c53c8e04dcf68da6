/*
 * Asks a FENREVEL service which of a list of tags a given user may write to, either directly over
 * TCP or relayed through a RemoteSCADAHostingName host. The public CheckTagAccessWrite overloads
 * fill in defaults and pass the work to localCheckTagAccessWrite. That method gets a connection
 * from GetOPCWCF and picks the protobuf or the legacy object-array request format from the service
 * version. GetOPCWCF reuses a connection cached per NetworkNode in m_colOPCWCF, or opens a new one
 * after a socket reachability check. On both paths it writes the queried version into the shared
 * field m_LastWelreZoVersion, which its caller reads right after. Most failures reset that field
 * to 0, and exceptions during the tag check also evict the node's cached connection.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Threading;
using System.IO;
using Newtonsoft.Json;
using ProtoBuf;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Members take implicit values in declaration order, SQLServer = 0 through SQLite = 8, so
        /// inserting or reordering members renumbers every member after the change.
        /// </summary>
        public enum DBProviderTypes
        {
            SQLServer,
            MSAccess,
            Oracle,
            mySQL,
            MongoDB,
            Cassandra,
            PostgreSQL,
            MariaDB,
            SQLite
        }

        /// <summary>
        /// By declaration order Logix500 is 0 and Logix5000 is 1.
        /// </summary>
        public enum LogixType
        {
            Logix500,
            Logix5000
        }

        /// <summary>
        /// Implicit values run from DoubleFloatData = 0 to SByteInteger = 8 in declaration order;
        /// new members belong at the end if existing numeric values must keep their meaning.
        /// </summary>
        public enum FieldDataTypes
        {
            DoubleFloatData,
            BooleanData,
            IntegerData,
            StringData,
            DateTimeData,
            SingleFloatData,
            LongInteger,
            ShortInteger,
            SByteInteger
        }

        /// <summary>
        /// Version of the service behind the connection GetOPCWCF last returned, written as a side
        /// effect of that call and read right after it by localCheckTagAccessWrite to choose the
        /// request format; 0 means unknown or failed. It is one field shared by every cached node.
        /// </summary>
        private int m_LastWelreZoVersion;
        /// <summary>
        /// Connection cache keyed by the NetworkNode string exactly as passed, so "host" and
        /// "host:58727" are separate entries; the SortedList indexer yields null for a missing key,
        /// which GetOPCWCF reads as nothing cached.
        /// </summary>
        private SortedList m_colOPCWCF = new SortedList();
        /// <summary>
        /// Port used when NetworkNode has no ":port" suffix or the suffix is not a number.
        /// </summary>
        private int m_TCPPortNumber = 58727;

        /// <summary>
        /// Overload without an error output: the message goes into a local that is then dropped, so
        /// on failure the caller sees only an empty array.
        /// </summary>
        [Description("The CheckTagAccessWrite Function returns a list of Tags that have write access from the UserName and Password specified.\r" +
    "This method requires Security access for Get Secuirty Parameters from the user and password specified in the LogIn method of the component.\r" +
    "Returns Empty String Array if service is not reachable.\r" +
    "Returns a String Array of Tags that are allowed for Write Access.\r" +
    "UserName is the user to verify with the Tags.\r" +
    "Password is the password of the user to verify with the Tags.\r" +
    "Tags is a list of tags to check in the service, do not include the remote network path in the tag names.\r" +
    "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
    "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
    "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] CheckTagAccessWrite(string UserName, string Password, string[] Tags, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localCheckTagAccessWrite(UserName, Password, Tags, NetworkNode, ref ErrorString, "");
        }


        /// <summary>
        /// A null or empty ErrorString is set to "Success" first, but localCheckTagAccessWrite
        /// overwrites it in every case with "Success" or the error message.
        /// </summary>
        [Description("The CheckTagAccessWrite Function returns a list of Tags that have write access from the UserName and Password specified.\r" +
    "This method requires Security access for Get Secuirty Parameters from the user and password specified in the LogIn method of the component.\r" +
    "Returns Empty String Array if service is not reachable.\r" +
    "Returns a String Array of Tags that are allowed for Write Access.\r" +
    "UserName is the user to verify with the Tags.\r" +
    "Password is the password of the user to verify with the Tags.\r" +
    "Tags is a list of tags to check in the service, do not include the remote network path in the tag names.\r" +
    "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
    "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
    "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] CheckTagAccessWrite(string UserName, string Password, string[] Tags, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localCheckTagAccessWrite(UserName, Password, Tags, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full overload; a non-empty RemoteSCADAHostingName sends the tag check, and the second
        /// version query in GetOPCWCF, through that host instead of straight to NetworkNode.
        /// </summary>
        [Description("The CheckTagAccessWrite Function returns a list of Tags that have write access from the UserName and Password specified.\r" +
    "This method requires Security access for Get Secuirty Parameters from the user and password specified in the LogIn method of the component.\r" +
    "Returns Empty String Array if service is not reachable.\r" +
    "Returns a String Array of Tags that are allowed for Write Access.\r" +
    "UserName is the user to verify with the Tags.\r" +
    "Password is the password of the user to verify with the Tags.\r" +
    "Tags is a list of tags to check in the service, do not include the remote network path in the tag names.\r" +
    "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
    "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
    "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] CheckTagAccessWrite(string UserName, string Password, string[] Tags, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localCheckTagAccessWrite(UserName, Password, Tags, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns the tags the service reports as writable for UserName, or an empty array with
        /// ErrorString set to the reason. The connection and m_LastWelreZoVersion come from the
        /// same GetOPCWCF call, so the version checks below refer to the service just queried.
        /// </summary>
        private string[] localCheckTagAccessWrite(string UserName, string Password, string[] Tags, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Shared result for every failure path; each return of this method gives a non-null
            // array.
            string[] EmptyArray = new string[0];
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF theOPCWCF = null;
            ErrorString = "Success";
            try
            {
                // Must run before any version check, because this call is what sets
                // m_LastWelreZoVersion for this node.
                theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // GetOPCWCF leaves the version at 0 on most of its failure paths, so an
                // unreachable node also ends here with this message and theOPCWCF is never used.
                if (m_LastWelreZoVersion < 128)
                {
                    //Old version, no support
                    ErrorString = "Error - FENREVEL Service version does not support WCF." + Environment.NewLine + "Update Service to recent version to implement this method";
                    return EmptyArray;
                }

                string[] returnedTags = null;
                // Argument block for the legacy formats: a leading 1, the user to check, that
                // user's password encrypted with ClassSecEncrypt, and the tags. The protobuf
                // branch does not send this array but reuses encryptedPassword.
                object[] parameters = new object[4];
                parameters[0] = 1;
                parameters[1] = UserName;
                ClassSecEncrypt Crypto = new ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER");
                string encryptedPassword = Crypto.EncryptData(Password);
                parameters[2] = encryptedPassword;
                parameters[3] = Tags;

                // The protobuf format needs both a service version of 300 or later and a
                // connection whose UseProtobuf returns true; otherwise one of the two legacy
                // branches below is used.
                if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                {
                    Check_Tag_Access check_Tag_Access = new Check_Tag_Access();
                    check_Tag_Access.Version = 1;
                    // Below 311 the values of theUser() and theEncryptedPassword() go inside the
                    // request. From 311 they are set only when relayed, with a blank user name and
                    // ABFunctions.ComputeABAsString of those values in the password field. A
                    // direct call on 311 or later leaves both fields unset.
                    if (m_LastWelreZoVersion < 311)
                    {
                        check_Tag_Access.UserName = theUser();
                        check_Tag_Access.EncryptedPassword = theEncryptedPassword();
                    }
                    else
                    {
                        //LDC, assigned by access control
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            check_Tag_Access.UserName = "";
                            check_Tag_Access.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                    }
                    // The user being checked is separate from the connecting user: these fields
                    // carry the UserName and encrypted password passed in, not theUser().
                    check_Tag_Access.UserNameToCheck = UserName;
                    check_Tag_Access.EncryptedPasswordToCheck = encryptedPassword;
                    check_Tag_Access.Tags = Tags;
                    byte[] bin_check_Tag_Access;
                    using (var ms = new MemoryStream())
                    {
                        // Serialization happens twice: the request becomes bytes here, then
                        // travels as DataAsBytes inside a FENREVELPacket, which is serialized
                        // again below.
                        Serializer.Serialize(ms, check_Tag_Access);
                        bin_check_Tag_Access = ms.ToArray();
                    }
                    FENREVELPacket fenrevelPacket = new FENREVELPacket();
                    // Relayed requests use packet Version 2 with LDCMode 1 and the host name;
                    // direct ones use Version 1 and leave LDCMode and LDCHost unset.
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        fenrevelPacket.Version = 2;
                        fenrevelPacket.LDCMode = 1;
                        fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                    {
                        fenrevelPacket.Version = 1;
                    }
                    fenrevelPacket.CommandNumber = 328;
                    fenrevelPacket.DataAsBytes = bin_check_Tag_Access;
                    byte[] bin_fenrevelPacket;
                    using (var ms = new MemoryStream())
                    {
                        Serializer.Serialize(ms, fenrevelPacket);
                        bin_fenrevelPacket = ms.ToArray();
                    }
                    // The last argument tells the connection whether the packet is relayed; the
                    // reply bytes are read as a plain string array and checked by the same status
                    // logic as the legacy replies.
                    byte[] request = theOPCWCF.SecureFENREVELProtobuf(bin_fenrevelPacket, theUser(), theEncryptedPassword(), (!string.IsNullOrEmpty(RemoteSCADAHostingName)));
                    returnedTags = Serializer.Deserialize<string[]>(new MemoryStream(request));
                }
                else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                {
                    // LDC
                    returnedTags = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, 1,
                                     RemoteSCADAHostingName,
                                     "",
                                     "SecureSetWelreZoObject",
                                     new object[] {1, theUser(), theEncryptedPassword(), nameof(CheckTagAccessWrite), parameters}})));
                }
                else
                {
                    // Legacy direct call: the outer array is 1, the command name and an inner
                    // array of the caller credentials, the method name and parameters. The relayed
                    // variant above prefixes 2, 1, the host and an empty string instead of the
                    // leading 1. ClassByteConvert converts both ways.
                    returnedTags = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1,
                                     "SecureSetWelreZoObject",
                                     new object[] {1, theUser(), theEncryptedPassword(),
                                                   nameof(CheckTagAccessWrite), parameters}})));
                }

                // Reply layout: element 0 is the status; on "Success" the remaining elements are
                // the writable tags, otherwise element 1 holds the error text.
                if (returnedTags == null)
                {
                    ErrorString = "Error obtaining Tags";
                    return EmptyArray;
                }
                else if (returnedTags[0] == "Success")
                {
                    int i = 0;
                    // Drops the status element: for {"Success","T1","T2"} the length is (3-1-1)+1
                    // = 2 and the loop copies T1 and T2 into slots 0 and 1; a reply of just
                    // {"Success"} gives an empty array.
                    string[] newString = new string[(returnedTags.GetLength(0) - 1 - 1) + 1];
                    i = 1;
                    for (; i < returnedTags.GetLength(0); i++)
                    {
                        newString[i - 1] = returnedTags[i];
                    }
                    return newString;

                }
                else
                {
                    // For a reply {status, message} with any status other than "Success", the
                    // message becomes ErrorString and no tags are returned.
                    ErrorString = returnedTags[1];
                    return EmptyArray;
                }

            }
            catch (Exception ex)
            {
                // Any exception resets the version and evicts the node's cached connection, so the
                // next call builds a new connection and queries the version again.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch { }

                ErrorString = "Error obtaining Tags, Exception: " + ex.Message;
                return EmptyArray;
            }
        }

        /// <summary>
        /// Registers a reachability check for NetworkNode and port under guid with
        /// ModuleNetworkConnect, then polls every 50 ms, blocking the calling thread until the
        /// result is nonzero. Callers read -1 as failure and values above 0 as reachable.
        /// </summary>
        private int CheckNetworkConnection(string NetworkNode, int port, string guid)
        {
            ModuleNetworkConnect.AddSocketNodeToCheck(NetworkNode, port, guid, true);

            int socketState = 0;
            while (socketState == 0)
            {
                socketState = ModuleNetworkConnect.CheckForSocketResult(guid);
                if (socketState == 0)
                {
                    Thread.Sleep(50);
                }
            }
            return socketState;
        }

        /// <summary>
        /// Returns true only when allFailed is still false and the socket result is positive. A
        /// result of -1 also zeroes m_LastWelreZoVersion and sets allFailed, which makes GetOPCWCF
        /// return null. Any other non-positive result just returns false.
        /// </summary>
        internal bool CheckPreferredNetwork(string NetworkNode, int localTCPPortNumber, string guid, ref bool allFailed)
        {
            //Function verifies that we can reach the remote destination via the TCPIP method

            int socketState = 0;

            socketState = CheckNetworkConnection(NetworkNode, localTCPPortNumber, guid);

            if (socketState == -1)
            {
                m_LastWelreZoVersion = 0;
                allFailed = true;
            }
            return (!allFailed) & (socketState > 0);
        }

        /// <summary>
        /// Returns a connection for the node with m_LastWelreZoVersion set to the service
        /// version, or null when the node cannot be reached or its version cannot be read. A cached
        /// connection is tried first; a new one is cached only after its version query succeeds.
        /// </summary>
        private IOPCWCF GetOPCWCF(string NetworkNode, string RemoteSCADAHostingName)
        {
            IOPCWCF theOPCWCF = null;
            int FENREVELVersion = 0;
            // Cached path: the version is queried again on each call, because m_LastWelreZoVersion
            // is shared by all nodes and may still hold another node's value.
            theOPCWCF = (IOPCWCF)m_colOPCWCF[NetworkNode];
            if (theOPCWCF != null)
            {
                try
                {
                    bool TryLegacy = false;
                    // FInd version to determine connection methodology
                    try
                    {
                        byte[] GetVersionPreface;
                        using (var ms = new MemoryStream())
                        {
                            // Version probe: the payload is the integer 6 serialized by protobuf,
                            // sent as command 300 in a direct packet (LDCMode 0), and the reply is
                            // read as Response_GetVersion_6.
                            Serializer.Serialize(ms, 6);
                            GetVersionPreface = ms.ToArray();
                        }
                        FENREVELPacket fenrevelPacket = new FENREVELPacket();
                        fenrevelPacket.Version = 1;
                        fenrevelPacket.LDCMode = 0;
                        fenrevelPacket.CommandNumber = 300;
                        fenrevelPacket.DataAsBytes = GetVersionPreface;
                        byte[] bin_fenrevelPacket;
                        using (var ms = new MemoryStream())
                        {
                            Serializer.Serialize(ms, fenrevelPacket);
                            bin_fenrevelPacket = ms.ToArray();
                        }
                        Response_GetVersion_6 fenrevelVersion = Serializer.Deserialize<Response_GetVersion_6>(new MemoryStream(theOPCWCF.SecureFENREVELProtobuf(bin_fenrevelPacket, theUser(), theEncryptedPassword(), false)));
                        // A version below 1, or any exception, sends the probe to the legacy
                        // GetVersion call; if that also throws, the outer catch drops the cached
                        // entry.
                        if (fenrevelVersion.FENREVELVersion < 1)
                        {
                            TryLegacy = true;
                        }
                        else
                        {
                            FENREVELVersion = fenrevelVersion.FENREVELVersion;
                        }
                    }
                    catch (Exception)
                    {
                        TryLegacy = true;
                    }
                    if (TryLegacy)
                    {
                        // The legacy reply is an object array whose first element is the version,
                        // converted with Convert.ToInt32.
                        FENREVELVersion = Convert.ToInt32(ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "GetVersion", new object[] {6}})))[0]);
                    }


                    try
                    {
                        // For a relayed service, the version that matters is the one behind the
                        // relay, so it is queried again through the host. It replaces the direct
                        // version before m_LastWelreZoVersion is set.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Reset so the relayed probe decides on its own whether to fall back,
                            // whatever happened in the direct probe.
                            TryLegacy = false;
                            // The relayed probe uses protobuf only when the direct service is 300
                            // or later and the connection supports it; otherwise it goes straight
                            // to the legacy relayed GetVersion.
                            if (FENREVELVersion >= 300 && theOPCWCF.UseProtobuf())
                            {
                                try
                                {
                                    byte[] GetVersionPreface;
                                    using (var ms = new MemoryStream())
                                    {
                                        Serializer.Serialize(ms, 6);
                                        GetVersionPreface = ms.ToArray();
                                    }
                                    FENREVELPacket fenrevelPacket = new FENREVELPacket();
                                    fenrevelPacket.Version = 2;
                                    fenrevelPacket.LDCMode = 1;
                                    fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                                    fenrevelPacket.CommandNumber = 300;
                                    fenrevelPacket.DataAsBytes = GetVersionPreface;
                                    byte[] bin_fenrevelPacket;
                                    using (var ms = new MemoryStream())
                                    {
                                        Serializer.Serialize(ms, fenrevelPacket);
                                        bin_fenrevelPacket = ms.ToArray();
                                    }
                                    Response_GetVersion_6 fenrevelVersion = Serializer.Deserialize<Response_GetVersion_6>(new MemoryStream(theOPCWCF.SecureFENREVELProtobuf(bin_fenrevelPacket, theUser(), theEncryptedPassword(), (!string.IsNullOrEmpty(RemoteSCADAHostingName)))));
                                    // FENREVELVersion is overwritten before the check, but
                                    // m_LastWelreZoVersion is set here only for a valid reply; an
                                    // invalid one falls through to the legacy relayed query, which
                                    // sets it.
                                    FENREVELVersion = fenrevelVersion.FENREVELVersion;
                                    if (fenrevelVersion.FENREVELVersion < 1)
                                    {
                                        TryLegacy = true;
                                    }
                                    else
                                    {
                                        m_LastWelreZoVersion = FENREVELVersion;
                                    }
                                }
                                catch (Exception)
                                {
                                    TryLegacy = true;
                                }
                            }
                            else
                            {
                                TryLegacy = true;
                            }

                            if (TryLegacy)
                            {
                                FENREVELVersion = Convert.ToInt32(ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, 1, RemoteSCADAHostingName,
                                                            "",
                                                            "GetVersion", new object[] {6} })))[0]);
                                m_LastWelreZoVersion = FENREVELVersion;
                            }
                        }
                        else
                        {
                            m_LastWelreZoVersion = FENREVELVersion;
                        }
                        return theOPCWCF;
                    }
                    catch
                    {
                        //"Direct" Connect is not available on remote (not supported on this version)
                        m_LastWelreZoVersion = 0;
                        // This path returns null without removing the node from m_colOPCWCF, so
                        // the next call tries the same cached connection again.
                        return null;
                    }
                }
                catch (Exception)
                {
                    // We can't connect to this network node
                    m_LastWelreZoVersion = 0;
                    // Removing the entry makes execution fall through to the new-connection code
                    // below instead of returning.
                    m_colOPCWCF.Remove(NetworkNode);
                }
            }


            try
            {
                // New-connection path; the guid identifies this call's reachability check in
                // ModuleNetworkConnect.
                string aGuid = System.Guid.NewGuid().ToString();
                bool allFailed = false;
                int port = m_TCPPortNumber;
                string aNode = NetworkNode;
                // Splits an optional port at the last colon: "plc1:1234" gives aNode "plc1" and
                // port 1234. For "plc1:abc" or "plc1:" Convert.ToInt32 throws, the empty catch
                // swallows it and port stays 58727. The cache key stays the full NetworkNode.
                int splitPosition = NetworkNode.LastIndexOf(":");
                bool preferredNetworkOPCAvailable = false;
                if (splitPosition > -1)
                {
                    string aPort = NetworkNode.Remove(0, splitPosition + 1);
                    aNode = NetworkNode.Remove(splitPosition);

                    try
                    {
                        port = Convert.ToInt32(aPort);
                    }
                    catch { }
                }
                preferredNetworkOPCAvailable = CheckPreferredNetwork(aNode, port, aGuid, ref allFailed);

                if (allFailed)
                {
                    return null;
                }

                // Cleared so no earlier node's version stays in place while this node is probed.
                m_LastWelreZoVersion = 0;
                theOPCWCF = null;
                // When the check did not report success, no client is created and theOPCWCF stays
                // null; the probe calls below then throw and the method returns null through the
                // catch.
                if (preferredNetworkOPCAvailable)
                {
                    OASTCP.OASTCPClient theOASTCPClient = new OASTCP.OASTCPClient();
                    // A Connect exception skips both the probe and caching and lands in the last
                    // catch, which returns null.
                    theOASTCPClient.Connect(aNode, port);
                    theOPCWCF = theOASTCPClient;
                }

                // Same direct-then-relayed version probing as the cached path; on failure the new
                // client is closed before null is returned, so it is never cached.
                try
                {
                    bool TryLegacy = false;
                    FENREVELVersion = 0;
                    // FInd version to determine connection methodology
                    try
                    {
                        byte[] GetVersionPreface;
                        using (var ms = new MemoryStream())
                        {
                            Serializer.Serialize(ms, 6);
                            GetVersionPreface = ms.ToArray();
                        }
                        FENREVELPacket fenrevelPacket = new FENREVELPacket();
                        fenrevelPacket.Version = 1;
                        fenrevelPacket.LDCMode = 0;
                        fenrevelPacket.CommandNumber = 300;
                        fenrevelPacket.DataAsBytes = GetVersionPreface;
                        byte[] bin_fenrevelPacket;
                        using (var ms = new MemoryStream())
                        {
                            Serializer.Serialize(ms, fenrevelPacket);
                            bin_fenrevelPacket = ms.ToArray();
                        }
                        Response_GetVersion_6 fenrevelVersion = Serializer.Deserialize<Response_GetVersion_6>(new MemoryStream(theOPCWCF.SecureFENREVELProtobuf(bin_fenrevelPacket, theUser(), theEncryptedPassword(), false)));
                        if (fenrevelVersion.FENREVELVersion < 1)
                        {
                            TryLegacy = true;
                        }
                        else
                        {
                            FENREVELVersion = fenrevelVersion.FENREVELVersion;
                        }
                    }
                    catch (Exception)
                    {
                        TryLegacy = true;
                    }
                    if (TryLegacy)
                    {
                        FENREVELVersion = Convert.ToInt32(ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "GetVersion", new object[] {6}})))[0]);
                    }


                    try
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            TryLegacy = false;
                            if (FENREVELVersion >= 300 && theOPCWCF.UseProtobuf())
                            {
                                try
                                {
                                    byte[] GetVersionPreface;
                                    using (var ms = new MemoryStream())
                                    {
                                        Serializer.Serialize(ms, 6);
                                        GetVersionPreface = ms.ToArray();
                                    }
                                    FENREVELPacket fenrevelPacket = new FENREVELPacket();
                                    fenrevelPacket.Version = 2;
                                    fenrevelPacket.LDCMode = 1;
                                    fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                                    fenrevelPacket.CommandNumber = 300;
                                    fenrevelPacket.DataAsBytes = GetVersionPreface;
                                    byte[] bin_fenrevelPacket;
                                    using (var ms = new MemoryStream())
                                    {
                                        Serializer.Serialize(ms, fenrevelPacket);
                                        bin_fenrevelPacket = ms.ToArray();
                                    }
                                    Response_GetVersion_6 fenrevelVersion = Serializer.Deserialize<Response_GetVersion_6>(new MemoryStream(theOPCWCF.SecureFENREVELProtobuf(bin_fenrevelPacket, theUser(), theEncryptedPassword(), (!string.IsNullOrEmpty(RemoteSCADAHostingName)))));
                                    FENREVELVersion = fenrevelVersion.FENREVELVersion;
                                    if (fenrevelVersion.FENREVELVersion < 1)
                                    {
                                        TryLegacy = true;
                                    }
                                    else
                                    {
                                        m_LastWelreZoVersion = FENREVELVersion;
                                    }
                                }
                                catch (Exception)
                                {
                                    TryLegacy = true;
                                }
                            }
                            else
                            {
                                TryLegacy = true;
                            }

                            if (TryLegacy)
                            {
                                FENREVELVersion = Convert.ToInt32(ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, 1, RemoteSCADAHostingName,
                                                            "",
                                                            "GetVersion", new object[] {6} })))[0]);
                                m_LastWelreZoVersion = FENREVELVersion;
                            }
                        }
                        else
                        {
                            m_LastWelreZoVersion = FENREVELVersion;
                        }
                    }
                    catch
                    {
                        //"Direct" Connect is not available on remote (not supported on this version)
                        m_LastWelreZoVersion = 0;
                        (theOPCWCF as OASTCP.OASTCPClient)?.Close();
                        // Closed here, unlike the cached path, because this client has not been
                        // stored anywhere yet.
                        return null;
                    }
                }
                catch (Exception)
                {
                    // We can't connect to this network node
                    m_LastWelreZoVersion = 0;
                    (theOPCWCF as OASTCP.OASTCPClient)?.Close();
                    theOPCWCF = null;
                    return null;
                }

                // Cached only after the version probe succeeded, under the full NetworkNode
                // including any port suffix.
                m_colOPCWCF.Add(NetworkNode, theOPCWCF);
            }
            catch (Exception)
            {
                // Clears any entry for the node so a later call starts over; the empty catch
                // ignores removal errors.
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch { }
                return null;
            }
            return theOPCWCF;
        }

        //****************************************
        //*   Encryption keys
        //****************************************

        private string GetEncryptionKey(int Index)
        {
            //simple lookup of keys only

            switch (Index)
            {
                // Only indexes 1 and 2 map to a key; any other index gives an empty string.
                case 1:
                    return "ENCRYPTION_KEY_1_PLACEHOLDER";
                case 2:
                    return "ENCRYPTION_KEY_2_PLACEHOLDER";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Joins with "|": {"a","b","c"} gives "a|b|c", a single element gives itself, and null or
        /// an empty array gives "". Elements are copied as they are, and a null element adds
        /// nothing, so {"a",null} gives "a|".
        /// </summary>
        private string GetStringFromArrayOfStrings(string[] ArrayOfStrings)
        {
            if ((ArrayOfStrings == null))
            {
                return "";
            }
            if ((ArrayOfStrings.GetLength(0) < 1))
            {
                return "";
            }
            int i = 0;
            string retval = "";

            i = 0;
            for (; (i < (ArrayOfStrings.GetLength(0))); i++)
            {
                // The separator goes before every element but the first, so there is none at
                // either end.
                if ((i > 0))
                {
                    retval = (retval + "|");
                }
                retval = (retval + ArrayOfStrings[i]);
            }

            return retval;
        }
    }
}
