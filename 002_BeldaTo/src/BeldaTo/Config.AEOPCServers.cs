/*
 * Client-side calls that send alarm-and-event OPC server configuration requests to a FENREVEL
 * service, either on a network node or through a remote hosting name: importing alarm logging CSV
 * lines, listing servers, adding and removing servers, and setting a server parameter. Each public
 * overload defaults a blank NetworkNode to "localhost" and forwards to a private worker. Each
 * worker shown here first gets a proxy from GetOPCWCF, then chooses a wire format from
 * m_LastWelreZoVersion. At 300 or above, with UseProtobuf true, it sends a protobuf FENREVELPacket
 * through SecureFENREVELProtobuf. Otherwise it sends a nested object array through
 * ClassByteConvert and SecureWelreZo. Replies are read as an array whose element 0 is "Success" or
 * not and whose element 1 holds the payload or the error text. On an exception the worker zeroes
 * m_LastWelreZoVersion and drops the node's entry from m_colOPCWCF.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Sends a set of CSV lines for alarm logging import and returns the reply's element 1 as
        /// is when element 0 is "Success". It returns "" when the service version is below 128,
        /// when the reply is null, when the service reports an error, or when an exception is
        /// thrown. In each of those cases ErrorString carries the reason. The caller's incoming
        /// ErrorString value is always replaced, because it is reset to "Success" before any work
        /// is done.
        /// </summary>
        private string localAlarmLoggingCSVImport(string[] CSVStrings,string NetworkNode, ref string ErrorString,string RemoteSCADAHostingName)
        {
            string ret = "";
            
            // A blank node becomes "localhost". The same value is the key that the catch block
            // removes from m_colOPCWCF, so both places see the same name.
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";

            IOPCWCF instanceOfIOPCWCF = null;
            // Every failure branch below overwrites ErrorString. A call that succeeds leaves it at
            // "Success".
            ErrorString = "Success";

            try
            {
                // m_LastWelreZoVersion is only checked after this call returns. If the call
                // throws, the catch block runs instead and resets the version to 0.
                instanceOfIOPCWCF = GetOPCWCF(NetworkNode,RemoteSCADAHostingName);
                // Services below version 128 get no request. The method returns "" with "Unable to
                // access service".
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] Result = null;
                    // Both conditions must hold for the protobuf path. A service at 300 or above
                    // whose proxy reports UseProtobuf false still gets the legacy object-array
                    // format below.
                    if (m_LastWelreZoVersion >= 300 && instanceOfIOPCWCF.UseProtobuf())
                    {
                        Ver_User_Pass_Strings VUPSV = new Ver_User_Pass_Strings();
                        VUPSV.Version = 1;
                        // Credentials are placed in three tiers. At version 305, user and
                        // encrypted password go in the message. At 311 or above with a remote
                        // hosting name, the user name is empty and only the AB string from
                        // ComputeABAsString is sent. At 311 or above with no remote name, neither
                        // field is set here, and the payload is wrapped by ConfigPack further down
                        // instead.
                        if (m_LastWelreZoVersion < 311)
                        {
                            VUPSV.UserName = this.theUser();
                            VUPSV.EncryptedPassword = this.theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Send only encrypted string, not user and password
                            VUPSV.UserName = "";
                            VUPSV.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
                        }
                        // The CSV lines go in unchanged as StringValues of the inner message.
                        // Serializing this message gives the bytes that the outer packet carries.
                        VUPSV.StringValues = CSVStrings;
                        System.IO.MemoryStream ms1 = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass_Strings>(ms1, VUPSV);
                        byte[] bytes = ms1.ToArray();

                        System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELPack = new FENREVELPacket();
                        // A remote hosting name selects packet Version 2 with LDCMode 1 and the
                        // host name in LDCHost. A blank name selects Version 1 with no LDC fields
                        // set.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) 
                        {
                            FENREVELPack.Version = 2; // LDC
                            FENREVELPack.LDCMode = 1;
                            FENREVELPack.LDCHost = RemoteSCADAHostingName;
                        }
                        else 
                        {
                            FENREVELPack.Version = 1;
                        }
                        // Only a local call to a service at 311 or above uses command 1241, with
                        // the inner bytes wrapped by ConfigPack together with the AB string and
                        // the proxy's BaseInstanceID. Every other protobuf case sends command 241
                        // with the plain bytes. For example, version 311 with remote name "X"
                        // takes the 241 branch.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPack.CommandNumber = 1241;
                            bytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceOfIOPCWCF.BaseInstanceID() , bytes);
                        }
                        else 
                        {
                            FENREVELPack.CommandNumber = 241;
                        }
                        // This assignment must come after the ConfigPack step, so that the packet
                        // carries the wrapped bytes when wrapping happened.
                        FENREVELPack.DataAsBytes = bytes;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(ms2, FENREVELPack);
                        byte[] serializedFENREVELPacket = ms2.ToArray();
                        // The final argument is true exactly when a remote hosting name was given,
                        // which matches the LDC fields set on the packet. The reply bytes are
                        // deserialized directly as a string array.
                        Result = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(instanceOfIOPCWCF.SecureFENREVELProtobuf(serializedFENREVELPacket, theUser(), theEncryptedPassword(),!string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) 
                    {
                        // The legacy remote envelope is {2, 1, host, "", method name, inner args}.
                        // The inner args begin with 1 and carry the user, the encrypted password
                        // and the CSV lines. The reply is cast to string[], so a reply of any
                        // other shape throws into the catch block.
                        Result = (string[])ClassByteConvert.FromByte(instanceOfIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureCSVImportAlarmDBs", new object[] { 1, this.theUser(), this.theEncryptedPassword(), CSVStrings } })));
                    }
                    else
                    {
                        // The legacy local envelope is shorter, {1, method name, inner args}, with
                        // the same inner argument array as the remote form.
                        Result = (string[])ClassByteConvert.FromByte(instanceOfIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureCSVImportAlarmDBs", new object[] { 1, this.theUser(), this.theEncryptedPassword(), CSVStrings } })));
                    }
                    // A null reply sets the error text and leaves ret at "", which is then
                    // returned.
                    if (Result == null)
                    {
                        ErrorString = "Error Importing Alarm Logging Groups";
                    }
                    else
                    {
                        // Both branches read Result[1], so the reply needs at least two elements.
                        // A shorter array throws IndexOutOfRangeException, which the catch block
                        // turns into an error string.
                        if (Result[0] == "Success")
                        {
                            ret = Result[1];
                        }
                        else
                        {
                            ErrorString = Result[1];
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return "";
                }
                return ret;
            }
            catch (Exception ex)
            {
                // On any exception the cached version is zeroed and the node's entry is removed
                // from m_colOPCWCF. Because the removal sits in its own empty catch, failing to
                // remove the entry cannot hide the original exception message.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch {}
                ErrorString = "Error Importing Alarm Logging Groups\r\nException: " + ex.Message;
                return "";
            }
        }

        /// <summary>
        /// This is the simplest overload. It always targets "localhost" with no remote name and
        /// keeps ErrorString in a local variable, so the caller can only tell a failure by getting
        /// an empty array back.
        /// </summary>
        [System.ComponentModel.Description("The GetAEOPCServerNames Function returns a list of the Alarm and Event OPC Server Names.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public string[] GetAEOPCServerNames()
        {
            string ErrorString = "Success";
            return localGetAEOPCServerNames("localhost", ref ErrorString,"");
        }

        /// <summary>
        /// Same as the parameterless overload, but for a chosen node. A null or empty node still
        /// falls back to "localhost".
        /// </summary>
        [System.ComponentModel.Description("The GetAEOPCServerNames Function returns a list of the Alarm and Event OPC Server Names.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public string[] GetAEOPCServerNames(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            string ErrorString = "Success";
            return localGetAEOPCServerNames(NetworkNode, ref ErrorString,"");
        }

        /// <summary>
        /// The ErrorString is filled in only when it is empty. The worker resets it to "Success"
        /// anyway, so what the caller passes in has no effect on the result.
        /// </summary>
        [System.ComponentModel.Description("The GetAEOPCServerNames Function returns a list of the Alarm and Event OPC Server Names.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public string[] GetAEOPCServerNames(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localGetAEOPCServerNames(NetworkNode, ref ErrorString,"");
        }

        /// <summary>
        /// This is the full overload. An empty RemoteSCADAHostingName means a direct connection to
        /// NetworkNode, and a non-empty one selects the LDC packet fields or the longer legacy
        /// envelope.
        /// </summary>
        [System.ComponentModel.Description("The GetAEOPCServerNames Function returns a list of the Alarm and Event OPC Server Names.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public string[] GetAEOPCServerNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localGetAEOPCServerNames(NetworkNode, ref ErrorString,RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns the server names as a string array. Failure branches return a new empty array
        /// rather than null, and ErrorString explains the failure. On the legacy path the array is
        /// whatever element 1 of the reply holds after a cast to string[].
        /// </summary>
        private string[] localGetAEOPCServerNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // This is shared by every failure return, so callers can iterate the result without
            // checking for null on those paths.
            string[] emptyStringArray = new string[] { };
            string[] ret = null;
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";

            IOPCWCF instanceOfIOPCWCF = null;
            ErrorString = "Success";

            try
            {
                instanceOfIOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Listing needs version 128 or later. Command 156 is used on the protobuf path,
                // and "GetOPCAEServerNames" through SecureGetWelreZoObject in the older format.
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && instanceOfIOPCWCF.UseProtobuf())
                    {
                        System.IO.MemoryStream ms1 = new System.IO.MemoryStream();
                        // This message carries only version and credentials, because listing takes
                        // no argument. The credential tiers are the same as in the CSV import,
                        // except that a local call at 311 or above leaves both fields unset and
                        // does no ConfigPack wrapping.
                        Ver_User_Pass UserPass = new Ver_User_Pass();
                        UserPass.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            UserPass.UserName = this.theUser();
                            UserPass.EncryptedPassword = this.theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Send only encrypted string, not user and password
                            UserPass.UserName = "";
                            UserPass.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
                        }
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass>(ms1, UserPass);
                        byte[] bytes = ms1.ToArray();

                        System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELPack = new FENREVELPacket();
                        // The same LDC switch as elsewhere: a remote name gives Version 2, LDCMode
                        // 1 and LDCHost, and no remote name gives Version 1.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPack.Version = 2; // LDC
                            FENREVELPack.LDCMode = 1;
                            FENREVELPack.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPack.Version = 1;
                        }
                        FENREVELPack.CommandNumber = 156;
                        FENREVELPack.DataAsBytes = bytes;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(ms2, FENREVELPack);
                        byte[] serializedFENREVELPacket = ms2.ToArray();
                        // The reply is read as a string array whose first element is a status.
                        string[] Result = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(instanceOfIOPCWCF.SecureFENREVELProtobuf(serializedFENREVELPacket, theUser(), theEncryptedPassword(),!string.IsNullOrEmpty(RemoteSCADAHostingName))));
                        // On success the status element is stripped by copying the elements from
                        // index 1 onward. For example, {"Success","SrvA","SrvB"} becomes
                        // {"SrvA","SrvB"}, and {"Success"} alone becomes an empty array of length
                        // 0.
                        if (Result[0] == "Success")
                        {
                            string[] NewResult = new string[Result.Length - 1];
                            for (int i = 0; i < NewResult.Length; i++)
                                NewResult[i] = Result[i + 1];
                            ret = NewResult;
                        }
                        else
                        {
                            // On a failure status, element 1 is taken as the error text and the
                            // empty array is returned.
                            ErrorString = Result[1];
                            return emptyStringArray;
                        }
                    }
                    else
                    {
                        // Unlike the protobuf path, the legacy reply is kept as object[]. The
                        // status is converted with Convert.ToString before comparing, and element
                        // 1 is cast to string[] only on success.
                        object[] Result = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Result = ClassByteConvert.FromByte(instanceOfIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "GetOPCAEServerNames" } })));
                        }
                        else
                        {
                            Result = ClassByteConvert.FromByte(instanceOfIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "GetOPCAEServerNames" } })));
                        }
                        // A null legacy reply returns the empty array with a fixed error message,
                        // without looking at any element.
                        if (Result == null)
                        {
                            ErrorString = "Error obtaining AE OPC Server Names";
                            return emptyStringArray;
                        }
                        else
                        {
                            if (Convert.ToString(Result[0]) == "Success")
                            {
                                ret = (string[])Result[1];
                            }
                            else
                            {
                                ErrorString = Convert.ToString(Result[1]);
                                return emptyStringArray;
                            }
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return emptyStringArray;
                }
                return ret;
            }
            catch (Exception ex)
            {
                // This is the same recovery as the other workers: the version is zeroed and the
                // node's cached entry removed, and only the error text tells which operation
                // failed.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch {}
                ErrorString = "Error obtaining AE OPC Server Names\r\nException: " + ex.Message;
                return emptyStringArray;
            }
        }

        /// <summary>
        /// Adds a server on localhost. The int result is 1 on success, 0 on a reported failure or
        /// an old service, and -1 when an exception was caught. The ErrorString here is local and
        /// is not returned to the caller.
        /// </summary>
        [System.ComponentModel.Description("The AddAEOPCServer Function adds an Alarm and Event OPC Server to the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group already exists or adding the Group failed.\rServer is the name of the Server to add.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int AddAEOPCServer(string Server)
        {
            string ErrorString = "Success";
            return localAddAEOPCServer(Server, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// This overload targets the given node, with a blank node meaning "localhost". There is no
        /// remote hosting name and the error text is not returned.
        /// </summary>
        [System.ComponentModel.Description("The AddAEOPCServer Function adds an Alarm and Event OPC Server to the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group already exists or adding the Group failed.\rServer is the name of the Server to add.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int AddAEOPCServer(string Server, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            string ErrorString = "Success";
            return localAddAEOPCServer(Server, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The error text comes back through the ref ErrorString. An empty incoming value is filled
        /// in but is then overwritten by the worker.
        /// </summary>
        [System.ComponentModel.Description("The AddAEOPCServer Function adds an Alarm and Event OPC Server to the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group already exists or adding the Group failed.\rServer is the name of the Server to add.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int AddAEOPCServer(string Server, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localAddAEOPCServer(Server, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the full form. A non-empty RemoteSCADAHostingName routes the add through the LDC
        /// packet fields or the longer legacy envelope.
        /// </summary>
        [System.ComponentModel.Description("The AddAEOPCServer Function adds an Alarm and Event OPC Server to the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group already exists or adding the Group failed.\rServer is the name of the Server to add.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int AddAEOPCServer(string Server, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localAddAEOPCServer(Server, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Adds a server by name. It returns 1 when the reply's element 0 is "Success". It returns
        /// 0 when the service reports failure, when the version is below 184, or when the reply is
        /// null, in which case control falls through to the final return. It returns -1 when an
        /// exception is caught.
        /// </summary>
        private int localAddAEOPCServer(string Server, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            IOPCWCF instanceOfIOPCWCF = null;
            ErrorString = "Success";

            try
            {
                instanceOfIOPCWCF = GetOPCWCF(NetworkNode,RemoteSCADAHostingName);
                // The leading 1 is a version marker sent ahead of the server name. The legacy path
                // sends this array as is. The protobuf path wraps each element in a FENREVEL_Value,
                // in the same order.
                object[] parameter = { 1, Server };
                // Adding needs version 184, higher than the 128 needed for listing. Older services
                // get a message saying the service must be updated, and the method returns 0
                // rather than -1.
                if (m_LastWelreZoVersion >= 184)
                {
                    string[] Result = null;
                    if (m_LastWelreZoVersion >= 300 && instanceOfIOPCWCF.UseProtobuf())
                    {
                        // The inner message carries the parameter array as typed FENREVEL_Value
                        // entries, next to the same tiered credentials used by the other workers.
                        Set_With_FENREVEL_Values SWOASV = new Set_With_FENREVEL_Values();
                        SWOASV.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            SWOASV.UserName = this.theUser();
                            SWOASV.EncryptedPassword = this.theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Send only encrypted string, not user and password
                            SWOASV.UserName = "";
                            SWOASV.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
                        }
                        // Each object in the parameter array becomes one FENREVEL_Value in the
                        // same position. For Server "A" the result is [FENREVEL_Value(1),
                        // FENREVEL_Value("A")].
                        FENREVEL_Value[] objSWOASV = new FENREVEL_Value[parameter.Length];
                        for (int i = 0; i < parameter.Length; i++)
                        {
                            objSWOASV[i] = new FENREVEL_Value(parameter[i]);
                        }
                        SWOASV.FENREVELValues = objSWOASV;
                        System.IO.MemoryStream ms1 = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize<Set_With_FENREVEL_Values>(ms1, SWOASV);
                        byte[] bytes = ms1.ToArray();

                        System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELPack = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPack.Version = 2; // LDC
                            FENREVELPack.LDCMode = 1;
                            FENREVELPack.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPack.Version = 1;
                        }
                        // Command 149 adds a server on the protobuf path. The older format calls
                        // "AddAEOPCServer" through SecureSetWelreZoObject.
                        FENREVELPack.CommandNumber = 149;
                        FENREVELPack.DataAsBytes = bytes;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(ms2, FENREVELPack);
                        byte[] serializedFENREVELPacket = ms2.ToArray();
                        // The reply is deserialized as a string array and checked by the status
                        // test after the if/else chain.
                        Result = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(instanceOfIOPCWCF.SecureFENREVELProtobuf(serializedFENREVELPacket, theUser(), theEncryptedPassword(),!string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) 
                    {
                        // The legacy remote call wraps the method name "AddAEOPCServer" and the
                        // parameter array inside a SecureSetWelreZoObject call, in the same
                        // envelope layout used for the CSV import.
                        Result = (string[])ClassByteConvert.FromByte(instanceOfIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "AddAEOPCServer", parameter } })));
                    }
                    else 
                    {
                        // This is the local legacy form, with no host fields.
                        Result = (string[])ClassByteConvert.FromByte(instanceOfIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "AddAEOPCServer", parameter } })));
                    }
                    // A null reply only sets the error text. Execution then leaves the try block
                    // and reaches the final return 0.
                    if (Result == null)
                    {
                        ErrorString = "Error Adding AE OPC Server";
                    }
                    else
                    {
                        if (Result[0] == "Success")
                        {
                            return 1;
                        }
                        else
                        {
                            ErrorString = Result[1];
                            return 0;
                        }
                    }
                }
                else
                {
                    ErrorString = "The FENREVEL Service needs to be updated to support this method.";
                    return 0;
                }
            }
            catch (Exception ex)
            {
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch {}
                ErrorString = "Error Adding AE OPC Server\r\nException: " + ex.Message;
                return -1;
            }
            // This is reached only through the null-reply branch, which sets the error text but
            // returns nothing itself.
            return 0;
        }

        /// <summary>
        /// Removes a server on localhost. It returns the same codes as AddAEOPCServer: 1, 0 or -1.
        /// The error text is kept locally and not returned.
        /// </summary>
        [System.ComponentModel.Description("The RemoveAEOPCServer Function removes an Alarm and Event OPC Server from the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Server does not exist or removing the Group failed.\rServer is the name of the Server to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int RemoveAEOPCServer(string Server)
        {
            string ErrorString = "Success";
            return localRemoveAEOPCServer(Server, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// This overload targets the given node, with a blank node meaning "localhost". There is no
        /// remote hosting name.
        /// </summary>
        [System.ComponentModel.Description("The RemoveAEOPCServer Function removes an Alarm and Event OPC Server from the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Server does not exist or removing the Group failed.\rServer is the name of the Server to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int RemoveAEOPCServer(string Server, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            string ErrorString = "Success";
            return localRemoveAEOPCServer(Server, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The error text comes back through the ref ErrorString. An incoming empty value is filled
        /// in and then reset by the worker.
        /// </summary>
        [System.ComponentModel.Description("The RemoveAEOPCServer Function removes an Alarm and Event OPC Server from the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Server does not exist or removing the Group failed.\rServer is the name of the Server to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int RemoveAEOPCServer(string Server, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localRemoveAEOPCServer(Server, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the full form. It forwards the RemoteSCADAHostingName so that the worker can
        /// pick the LDC or the direct route.
        /// </summary>
        [System.ComponentModel.Description("The RemoveAEOPCServer Function removes an Alarm and Event OPC Server from the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Server does not exist or removing the Group failed.\rServer is the name of the Server to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int RemoveAEOPCServer(string Server, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localRemoveAEOPCServer(Server, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Removes a server by name, with the same return codes and the same version-184 gate as
        /// the add worker. The protobuf message differs: it is a single-string message carrying
        /// only the server name, not a FENREVEL_Value array.
        /// </summary>
        private int localRemoveAEOPCServer(string Server, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            IOPCWCF instanceOfIOPCWCF = null;
            ErrorString = "Success";

            try
            {
                // This array is sent only on the legacy paths. The protobuf path puts Server
                // straight into StringValue and ignores the leading 1.
                object[] parameter = { 1, Server };
                instanceOfIOPCWCF = GetOPCWCF(NetworkNode,RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 184)
                {
                    string[] Result = null;
                    if (m_LastWelreZoVersion >= 300 && instanceOfIOPCWCF.UseProtobuf())
                    {
                        System.IO.MemoryStream ms1 = new System.IO.MemoryStream();
                        Ver_User_Pass_String SWOASV = new Ver_User_Pass_String();
                        SWOASV.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            SWOASV.UserName = this.theUser();
                            SWOASV.EncryptedPassword = this.theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Send only encrypted string, not user and password
                            SWOASV.UserName = "";
                            SWOASV.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
                        }
                        // The server name is the only payload field. The credentials follow the
                        // same tiers as the other workers, so a local call at 311 or above leaves
                        // them unset in this message.
                        SWOASV.StringValue = Server;
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass_String>(ms1, SWOASV);
                        byte[] bytes = ms1.ToArray();

                        System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELPack = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPack.Version = 2; // LDC
                            FENREVELPack.LDCMode = 1;
                            FENREVELPack.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPack.Version = 1;
                        }
                        // Command 152 removes a server on the protobuf path. The older format
                        // calls "DeleteAEOPCServer" through SecureSetWelreZoObject.
                        FENREVELPack.CommandNumber = 152;
                        FENREVELPack.DataAsBytes = bytes;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(ms2, FENREVELPack);
                        byte[] serializedFENREVELPacket = ms2.ToArray();
                        // The reply is a string array. Element 0 decides between return 1 and
                        // return 0, with element 1 giving the error text.
                        Result = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(instanceOfIOPCWCF.SecureFENREVELProtobuf(serializedFENREVELPacket, theUser(), theEncryptedPassword(),!string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The legacy remote call names the method "DeleteAEOPCServer" inside
                        // SecureSetWelreZoObject and passes the same two-element parameter array.
                        Result = (string[])ClassByteConvert.FromByte(instanceOfIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "DeleteAEOPCServer", parameter } })));
                    }
                    else 
                    {
                        Result = (string[])ClassByteConvert.FromByte(instanceOfIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "DeleteAEOPCServer", parameter } })));
                    }
                    // As in the add worker, a null reply only sets ErrorString and falls through
                    // to the final return 0.
                    if (Result == null)
                    {
                        ErrorString = "Error Removing AE OPC Server";
                    }
                    else
                    {
                        if (Result[0] == "Success")
                        {
                            return 1;
                        }
                        else
                        {
                            ErrorString = Result[1];
                            return 0;
                        }
                    }
                }
                else
                {
                    ErrorString = "The FENREVEL Service needs to be updated to support this method.";
                    return 0;
                }
            }
            catch (Exception ex)
            {
                // The exception path zeroes the version and removes the node's entry. It is the
                // only path that returns -1.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch {}
                ErrorString = "Error Removing AE OPC Server\r\nException: " + ex.Message;
                return -1;
            }
            // This is reached only when the reply was null.
            return 0;
        }

        /// <summary>
        /// Sets one named parameter of a server on localhost. Value is passed as an untyped object,
        /// so its shape has to match what the service expects for that Parameter. The return code
        /// comes from localSetAEOPCServerParameter.
        /// </summary>
        [System.ComponentModel.Description("The SetAEOPCServerParameter Function updates an Alarm and Event OPC Server in the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the update failed.\rServer is the name of the Server to update.\rParameter is the name of the Parameter to update. (Example AttributesForComment)\rValue is the value to update. (Example for AttributesForComment would be an array of Attribute names)\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int SetAEOPCServerParameter(string Server, string Parameter, object Value)
        {
            string ErrorString = "Success";
            return localSetAEOPCServerParameter(Server, Parameter, Value, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// This overload is for a chosen node, with a blank node meaning "localhost". The error
        /// text stays local.
        /// </summary>
        [System.ComponentModel.Description("The SetAEOPCServerParameter Function updates an Alarm and Event OPC Server in the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the update failed.\rServer is the name of the Server to update.\rParameter is the name of the Parameter to update. (Example AttributesForComment)\rValue is the value to update. (Example for AttributesForComment would be an array of Attribute names)\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int SetAEOPCServerParameter(string Server, string Parameter, object Value, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            string ErrorString = "Success";
            return localSetAEOPCServerParameter(Server, Parameter, Value, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The error text comes back through the ref ErrorString. An empty incoming value is
        /// replaced by "Success" before the call is forwarded.
        /// </summary>
        [System.ComponentModel.Description("The SetAEOPCServerParameter Function updates an Alarm and Event OPC Server in the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the update failed.\rServer is the name of the Server to update.\rParameter is the name of the Parameter to update. (Example AttributesForComment)\rValue is the value to update. (Example for AttributesForComment would be an array of Attribute names)\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int SetAEOPCServerParameter(string Server, string Parameter, object Value, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localSetAEOPCServerParameter(Server, Parameter, Value, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the full form. It forwards Server, Parameter, Value, the node, ErrorString and
        /// RemoteSCADAHostingName unchanged after the blank-node and empty-error defaults are
        /// applied.
        /// </summary>
        [System.ComponentModel.Description("The SetAEOPCServerParameter Function updates an Alarm and Event OPC Server in the existing Alarm and Event OPC Servers configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the update failed.\rServer is the name of the Server to update.\rParameter is the name of the Parameter to update. (Example AttributesForComment)\rValue is the value to update. (Example for AttributesForComment would be an array of Attribute names)\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] public int SetAEOPCServerParameter(string Server, string Parameter, object Value, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localSetAEOPCServerParameter(Server, Parameter, Value, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
    }
}
