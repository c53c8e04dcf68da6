/*
 * Asks a local or remote service for its system status, the tag names behind one or many tag IDs,
 * the maintenance expiration and the runtime state, as part of the partial Config class. Each
 * public overload turns a blank NetworkNode into "localhost", seeds ErrorString and hands off to a
 * private local… worker that does the work. Each worker obtains a channel with GetOPCWCF and then
 * branches on the shared field m_LastWelreZoVersion. From 300 up, on a channel whose UseProtobuf
 * is true, it sends a protobuf packet with a command number; otherwise it sends a nested object
 * array through the legacy SecureWelreZo byte call. A non-empty RemoteSCADAHostingName routes
 * either form to that named host, and failures come back as {"Error", message} arrays or empty
 * strings, with the message also placed in ErrorString.
 */
using System;
using System.ComponentModel;
using System.IO;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Returns the service's status strings, or {"Error", message} on failure. The version
        /// decides the outcome: below 1 the service counts as unreachable, 1 to 59 gets the upgrade
        /// message, 60 to 127 gets the generic access error, and 128 or more sends a request. For
        /// example, version 250 uses the legacy object call, while version 305 on a protobuf
        /// channel uses command 304.
        /// </summary>
        private string[] localGetSystemStatus(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Null and empty node names both fall back to the local machine.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // ErrorString starts as "Success" and is replaced only on failure paths, so a caller
            // that still sees "Success" received the service's strings.
            ErrorString = "Success";
            IOPCWCF OPCWCF = null;
            // This is the default error pair; every failure path fills both slots before returning
            // it, so callers can test element 0.
            string[] m_ReturnV = new string[] { "Error", "" };
            try
            {
                // The version tests read m_LastWelreZoVersion only after the channel is obtained,
                // so keep this call ahead of them; any exception it throws lands in the outer
                // catch.
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // A version below 1 is treated as having no usable service at all.
                if (m_LastWelreZoVersion < 1)
                {
                    m_ReturnV[0] = "Error";
                    m_ReturnV[1] = "Unable to access service";
                    ErrorString = "Unable to access service";
                    return m_ReturnV;
                }
                else
                {
                    // Versions 1 to 59 are answered with the upgrade message, without sending any
                    // request.
                    if (m_LastWelreZoVersion < 60)
                    {
                        m_ReturnV[0] = "Error";
                        m_ReturnV[1] = "The version of the FENREVEL Service does not support the GetSystemStatus call, upgrade the FENREVEL Service";
                        ErrorString = "The version of the FENREVEL Service does not support the GetSystemStatus call";
                        return m_ReturnV;
                    }
                    else
                    {
                        // Both request forms need at least 128; versions 60 to 127 drop to the
                        // else branch with the generic access error.
                        if (m_LastWelreZoVersion >= 128)
                        {
                            // The protobuf form needs both version 300 or more and a channel that
                            // reports UseProtobuf; a version-400 channel that reports false still
                            // takes the legacy branch.
                            if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                            {
                                Ver_User_Pass ver_user_pass = new Ver_User_Pass();
                                ver_user_pass.Version = 1;
                                // Below 311 the user name and encrypted password are filled into
                                // the parameter message. From 311 on they are filled only for a
                                // remote host, with a blank user name and the ComputeABAsString
                                // value in the password field; a local call from 311 leaves both
                                // fields at their defaults.
                                if (m_LastWelreZoVersion < 311)
                                {
                                    ver_user_pass.UserName = theUser();
                                    ver_user_pass.EncryptedPassword = theEncryptedPassword();
                                }
                                else
                                {
                                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                    {
                                        ver_user_pass.UserName = "";
                                        ver_user_pass.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                                    }
                                }
                                // The parameter message is serialized on its own, and its bytes
                                // become DataAsBytes of the outer packet, so the service decodes
                                // two protobuf layers.
                                MemoryStream memstream = new MemoryStream();
                                ProtoBuf.Serializer.Serialize<Ver_User_Pass>(memstream, ver_user_pass);
                                byte[] parameters = memstream.ToArray();
                                MemoryStream memstream2 = new MemoryStream();
                                FENREVELPacket fenrevelP = new FENREVELPacket();
                                // Version 2 with LDCMode 1 and LDCHost sends the packet through
                                // the cloud relay to the named host. Version 1 sends it to the
                                // local node. The last argument of SecureFENREVELProtobuf follows
                                // the same test, so the packet form and the call flag always
                                // agree.
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    fenrevelP.Version = 2;
                                    fenrevelP.LDCMode = 1;
                                    fenrevelP.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                {
                                    fenrevelP.Version = 1;
                                }

                                // The command number selects the request on the service side; each
                                // request in this file uses its own number, and that number has to
                                // match what the service expects.
                                fenrevelP.CommandNumber = 304;
                                fenrevelP.DataAsBytes = parameters;
                                ProtoBuf.Serializer.Serialize<FENREVELPacket>(memstream2, fenrevelP);
                                byte[] buffer = memstream2.ToArray();
                                // The user and encrypted password are always passed to the secure
                                // protobuf call as arguments as well, whatever the parameter
                                // message holds.
                                byte[] result2 = OPCWCF.SecureFENREVELProtobuf(buffer, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                                // From 311 the reply bytes must first pass through ConfigUnPack
                                // before they can be parsed; below 311 they are parsed as
                                // received.
                                if (m_LastWelreZoVersion >= 311)
                                {
                                    // The instance ID depends on the route. A remote call reuses
                                    // the ComputeABAsString value that was put into the password
                                    // field, and a local call uses the channel's BaseInstanceID.
                                    string instanceID = "";
                                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                    {
                                        instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                                    }
                                    else
                                    {
                                        instanceID = OPCWCF.BaseInstanceID();
                                    }
                                    // Any exception from unpacking is caught here, not by the
                                    // outer catch, so the caller sees "Invalid security access."
                                    // instead of the generic access message.
                                    try
                                    {
                                        result2 = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, result2);
                                    }
                                    catch (Exception)
                                    {
                                        ErrorString = "Invalid security access.";
                                        m_ReturnV[0] = "Error";
                                        m_ReturnV[1] = "Invalid security access.";
                                        return m_ReturnV;
                                    }
                                }
                                // On success the reply's theStrings array is returned unchanged,
                                // so its length and contents are whatever the service sends.
                                System_Status theStatus = ProtoBuf.Serializer.Deserialize<System_Status>(new MemoryStream(result2));
                                if (theStatus.Success)
                                {
                                    return theStatus.theStrings;
                                }
                                else
                                {
                                    // A failure reported by the service copies its ErrorString
                                    // into both the ref parameter and element 1.
                                    ErrorString = theStatus.ErrorString;
                                    m_ReturnV[0] = "Error";
                                    m_ReturnV[1] = theStatus.ErrorString;
                                    return m_ReturnV;
                                }
                            }
                            else
                            {
                                // This is the legacy branch, used from 128 up, or from 300 up
                                // without protobuf. ClassByteConvert turns the request array into
                                // bytes. The remote form puts 2, 1, the host name and an empty
                                // string before the operation name, and the local form starts with
                                // 1. The inner array carries 1, the user, the encrypted password
                                // and "GetSystemStatus".
                                object[] ReturnObject_SecureByte = null;
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    ReturnObject_SecureByte = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2
                                        , 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "GetSystemStatus" } })));
                                }
                                else
                                {
                                    ReturnObject_SecureByte = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1
                                   , theUser(), theEncryptedPassword(), "GetSystemStatus" } })));
                                }
                                // A null reply sets ErrorString but returns nothing. Control
                                // leaves the try and reaches the version message at the end of the
                                // method, which overwrites this text.
                                if (ReturnObject_SecureByte == null)
                                {
                                    ErrorString = "Error obtaining System Status";
                                }
                                else
                                {
                                    // The reply is read as {"Success", string[]} or as {other,
                                    // message}. Element 1 is cast straight to string[], so a
                                    // success reply of any other shape throws and is reported by
                                    // the catch.
                                    if (Convert.ToString(ReturnObject_SecureByte[0]) == "Success")
                                    {
                                        return (string[])ReturnObject_SecureByte[1];
                                    }
                                    else
                                    {
                                        ErrorString = Convert.ToString(ReturnObject_SecureByte[1]);
                                        m_ReturnV[0] = "Error";
                                        m_ReturnV[1] = Convert.ToString(ReturnObject_SecureByte[1]);
                                        return m_ReturnV;
                                    }
                                }
                            }
                        }
                        else
                        {
                            // Versions 60 to 127 end here, and no request is sent.
                            ErrorString = "Error obtaining System Status";
                            m_ReturnV[0] = "Error";
                            m_ReturnV[1] = "Cannot access Service for GetSystemStatus";
                            return m_ReturnV;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception is caught here, including a failed channel lookup or a reply that
                // fails to parse. Only ErrorString keeps the exception text; the returned array
                // holds a fixed message.
                ErrorString = "Error obtaining System Status" + "\r\n" + "Exception: " + ex.Message;
                m_ReturnV[0] = "Error";
                m_ReturnV[1] = "Cannot access Service for GetSystemStatus";
                return m_ReturnV;
            }
            // Reached only when the legacy reply is null. It replaces the message set in that
            // branch.
            ErrorString = "The version of the FENREVEL Service does not support the GetSystemStatus call";
            return new[] { "Error", "The version of the FENREVEL Service does not support the GetSystemStatus call, upgrade the FENREVEL Service" };
        }

        /// <summary>
        /// This overload always asks localhost, with no remote host, and keeps ErrorString local,
        /// so failures show only in the returned array.
        /// </summary>
        [Description("The GetTagNamesFromTagID Function is useful for returning an array of strings containing the Tag Names that have the TagID provided set in the Value parameter.\r" +
             "Returns string array with 2 elements with Error in the first element and the message in the second element if service is not reachable.\r" +
             "Returns string array of variable length successful.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetTagNamesFromTagID(string TagID)
        {
            string ErrorString = "Success";
            return localGetTagNamesFromTagID(TagID, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty NetworkNode becomes "localhost"; ErrorString is again local and
        /// discarded.
        /// </summary>
        [Description("The GetTagNamesFromTagID Function is useful for returning an array of strings containing the Tag Names that have the TagID provided set in the Value parameter.\r" +
             "Returns string array with 2 elements with Error in the first element and the message in the second element if service is not reachable.\r" +
             "Returns string array of variable length successful.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetTagNamesFromTagID(string TagID, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localGetTagNamesFromTagID(TagID, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty ErrorString is seeded with "Success", but the worker assigns ErrorString
        /// on every path, so the caller's starting value never survives the call.
        /// </summary>
        [Description("The GetTagNamesFromTagID Function is useful for returning an array of strings containing the Tag Names that have the TagID provided set in the Value parameter.\r" +
             "Returns string array with 2 elements with Error in the first element and the message in the second element if service is not reachable.\r" +
             "Returns string array of variable length successful.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetTagNamesFromTagID(string TagID, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetTagNamesFromTagID(TagID, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the only single-ID overload that passes RemoteSCADAHostingName on; a non-empty
        /// value switches the worker to remote routing.
        /// </summary>
        [Description("The GetTagNamesFromTagID Function is useful for returning an array of strings containing the Tag Names that have the TagID provided set in the Value parameter.\r" +
             "Returns string array with 2 elements with Error in the first element and the message in the second element if service is not reachable.\r" +
             "Returns string array of variable length successful.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetTagNamesFromTagID(string TagID, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetTagNamesFromTagID(TagID, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Returns the names of the tags that carry the given TagID, or {"Error", message}. A blank
        /// TagID is rejected before any connection is made, and the service must be at version 235
        /// or more. From 300 on a protobuf channel the worker sends command 305; otherwise it makes
        /// the legacy object call. Either way the reply is read as a flat array whose first element
        /// is the status and whose remaining elements are the names.
        /// </summary>
        private string[] localGetTagNamesFromTagID(string TagID, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // Both slots start empty and are filled only on error paths; a successful lookup
            // returns a freshly built array.
            string[] ReturnT = new string[] { "", "" };
            // This check runs before GetOPCWCF, so a null or empty ID never opens a channel.
            if (string.IsNullOrEmpty(TagID))
            {
                ReturnT[0] = "Error";
                ReturnT[1] = "The TagID was blank";
                ErrorString = "The TagID was blank";
                return ReturnT;
            }
            IOPCWCF OPCWCF = null;
            // ErrorString is reset only after the blank check, which sets its own message and
            // returns.
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Below 235 the call is refused with the upgrade message, and no request is sent.
                if (m_LastWelreZoVersion < 235)
                {
                    ReturnT[0] = "Error";
                    ReturnT[1] = "The version of the FENREVEL Service does not support the GetTagNamesFromTagID call, upgrade the FENREVEL Service";
                    ErrorString = "The version of the FENREVEL Service does not support the GetTagNamesFromTagID call";
                    return ReturnT;
                }
                if (m_LastWelreZoVersion >= 128)
                {
                    object[] ReturnObject_SecureByte = null;
                    // For example, version 240 on any channel takes the legacy branch, while
                    // version 311 on a protobuf channel builds a Ver_User_Pass_String.
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        // The credential rule is the same as for the status request: below 311 the
                        // user and password are filled in, and from 311 only a remote call fills
                        // them, with a blank user.
                        Ver_User_Pass_String ver_user_pass_String = new Ver_User_Pass_String();
                        ver_user_pass_String.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            ver_user_pass_String.UserName = theUser();
                            ver_user_pass_String.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                ver_user_pass_String.UserName = "";
                                ver_user_pass_String.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // StringValue carries the single TagID and is the only field that differs
                        // from the status request's parameters.
                        ver_user_pass_String.StringValue = TagID;
                        MemoryStream memstream = new MemoryStream();
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass_String>(memstream, ver_user_pass_String);
                        byte[] parameters = memstream.ToArray();
                        MemoryStream memstream2 = new MemoryStream();
                        FENREVELPacket fenrevelP = new FENREVELPacket();
                        // The routing follows the same host test as the status request.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            fenrevelP.Version = 2;
                            fenrevelP.LDCMode = 1;
                            fenrevelP.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevelP.Version = 1;
                        }
                        // Command 305 selects this lookup on the service side.
                        fenrevelP.CommandNumber = 305;
                        fenrevelP.DataAsBytes = parameters;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(memstream2, fenrevelP);
                        byte[] buffer = memstream2.ToArray();
                        // The reply is deserialized straight into string[], with no ConfigUnPack
                        // step even from 311, unlike the status request.
                        string[] sTemp = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(OPCWCF.SecureFENREVELProtobuf(buffer, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                        // Array covariance lets the string[] sit in the object[] variable, so the
                        // reply check below handles both request forms.
                        ReturnObject_SecureByte = sTemp;
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The legacy call name here is "SecureSetWelreZoObject" with
                            // "GetTagNamesFromTagID" as the operation and the TagID as the last
                            // nested element. Both the name and the order have to match what the
                            // server expects.
                            ReturnObject_SecureByte = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "GetTagNamesFromTagID", TagID } })));
                        }
                        else
                        {
                            ReturnObject_SecureByte = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "GetTagNamesFromTagID", TagID } })));
                        }
                    }
                    // A null legacy reply sets this message and falls through to the final return,
                    // which replaces it with the version message.
                    if (ReturnObject_SecureByte == null)
                    {
                        ErrorString = "Error obtaining Tag Names from TagID";
                    }
                    else
                    {
                        if (Convert.ToString(ReturnObject_SecureByte[0]) == "Success")
                        {
                            // Element 0 holds the status, so the name count is the length minus
                            // one. For example, {"Success", "Tank1", "Pump2"} gives two names, and
                            // {"Success"} gives an empty array. A zero-length reply throws when
                            // element 0 is read and is reported through the catch.
                            string[] ReturnV = new string[ReturnObject_SecureByte.GetLength(0) - 1];
                            if (ReturnObject_SecureByte.GetLength(0) > 1)
                            {
                                for (int i = 0; i < ReturnV.GetLength(0); i++)
                                {
                                    // Convert.ToString turns a null entry into an empty string, so
                                    // the result never holds nulls.
                                    ReturnV[i] = Convert.ToString(ReturnObject_SecureByte[i + 1]);
                                }
                            }
                            return ReturnV;
                        }
                        else
                        {
                            // A non-success reply carries its message in element 1, which is
                            // copied to both ErrorString and the returned pair.
                            ErrorString = Convert.ToString(ReturnObject_SecureByte[1]);
                            ReturnT[0] = "Error";
                            ReturnT[1] = Convert.ToString(ReturnObject_SecureByte[1]);
                            return ReturnT;
                        }
                    }
                }
                else
                {
                    ErrorString = "Error obtaining Tag Names from TagID";
                    ReturnT[0] = "Error";
                    ReturnT[1] = "Cannot access Service for GetTagNamesFromTagID";
                    return ReturnT;
                }
            }
            catch (Exception ex)
            {
                // Any exception ends here. The returned array names the tag lookup, and
                // ErrorString carries the exception message.
                ErrorString = "Error obtaining System Status" + "\r\n" + "Exception: " + ex.Message;
                ReturnT[0] = "Error";
                ReturnT[1] = "Cannot access Service for GetTagNamesFromTagID";
                return ReturnT;
            }
            ErrorString = "The version of the FENREVEL Service does not support the GetTagNamesFromTagID call";
            return new[] { "Error", "The version of the FENREVEL Service does not support the GetTagNamesFromTagID call, upgrade the FENREVEL Service" };
        }

        /// <summary>
        /// This is the batch lookup, whose overloads mirror the single-ID chain. The shortest one
        /// asks localhost with no remote host and discards ErrorString.
        /// </summary>
        [Description("The GetTagNamesFromTagIDs Function is useful for returning an array of objects containing strings which contains the Tag Names that have the TagID provided set in the Value parameter which is an array of TagIDs.\r" +
            "Returns object array in the same order as the TagIDs provided if successful.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTagNamesFromTagIDs(string[] TagIDs)
        {
            string ErrorString = "Success";
            return localGetTagNamesFromTagIDs(TagIDs, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty NetworkNode becomes "localhost"; ErrorString stays local to this
        /// overload.
        /// </summary>
        [Description("The GetTagNamesFromTagIDs Function is useful for returning an array of objects containing strings which contains the Tag Names that have the TagID provided set in the Value parameter which is an array of TagIDs.\r" +
            "Returns object array in the same order as the TagIDs provided if successful.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTagNamesFromTagIDs(string[] TagIDs, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localGetTagNamesFromTagIDs(TagIDs, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty ErrorString is seeded with "Success", though the worker always assigns
        /// its own value.
        /// </summary>
        [Description("The GetTagNamesFromTagIDs Function is useful for returning an array of objects containing strings which contains the Tag Names that have the TagID provided set in the Value parameter which is an array of TagIDs.\r" +
            "Returns object array in the same order as the TagIDs provided if successful.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTagNamesFromTagIDs(string[] TagIDs, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetTagNamesFromTagIDs(TagIDs, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the only batch overload that passes RemoteSCADAHostingName through to the
        /// worker.
        /// </summary>
        [Description("The GetTagNamesFromTagIDs Function is useful for returning an array of objects containing strings which contains the Tag Names that have the TagID provided set in the Value parameter which is an array of TagIDs.\r" +
            "Returns object array in the same order as the TagIDs provided if successful.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTagNamesFromTagIDs(string[] TagIDs, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetTagNamesFromTagIDs(TagIDs, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Looks up the names for many TagIDs in one request. On success it returns an object[]
        /// with one string[] of names per reply entry; on failure it returns {"Error", message}. A
        /// null array is rejected, while an empty array is sent as is. Like the single-ID lookup it
        /// needs version 235. The protobuf form uses command 306 and decodes a
        /// Get_Tag_Names_From_Tag_IDs_Result.
        /// </summary>
        private object[] localGetTagNamesFromTagIDs(string[] TagIDs, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // These two slots hold the error shape for the early returns; the request paths
            // replace ReturnT with the reply.
            Object[] ReturnT = new object[2];
            if (TagIDs == null)
            {
                ReturnT[0] = "Error";
                ReturnT[1] = "The TagIDs array was blank";
                ErrorString = "The TagIDs array was blank";
                return ReturnT;
            }
            IOPCWCF OPCWCF = null;
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion < 235)
                {
                    ReturnT[0] = "Error";
                    ReturnT[1] = "The version of the FENREVEL Service does not support the GetTagNamesFromTagID call, upgrade the FENREVEL Service";
                    ErrorString = "The version of the FENREVEL Service does not support the GetTagNamesFromTagID call";
                    return ReturnT;
                }
                if (m_LastWelreZoVersion >= 128)
                {
                    // Every branch below assigns ReturnT again before the null test reads it.
                    ReturnT = null;
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        // Ver_User_Pass_Strings carries the whole TagIDs array in StringValues;
                        // the credentials follow the same 311 and remote-host rule as the
                        // single-ID lookup.
                        Ver_User_Pass_Strings ver_user_pass_String = new Ver_User_Pass_Strings();
                        ver_user_pass_String.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            ver_user_pass_String.UserName = theUser();
                            ver_user_pass_String.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                ver_user_pass_String.UserName = "";
                                ver_user_pass_String.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        ver_user_pass_String.StringValues = TagIDs;
                        MemoryStream memstream = new MemoryStream();
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass_Strings>(memstream, ver_user_pass_String);
                        byte[] parameters = memstream.ToArray();
                        MemoryStream memstream2 = new MemoryStream();
                        FENREVELPacket fenrevelP = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            fenrevelP.Version = 2;
                            fenrevelP.LDCMode = 1;
                            fenrevelP.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevelP.Version = 1;
                        }
                        // Command 306 selects the batch lookup on the service side.
                        fenrevelP.CommandNumber = 306;
                        fenrevelP.DataAsBytes = parameters;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(memstream2, fenrevelP);
                        byte[] buffer = memstream2.ToArray();
                        // The reply is decoded as Get_Tag_Names_From_Tag_IDs_Result, without a
                        // ConfigUnPack step.
                        Get_Tag_Names_From_Tag_IDs_Result sTemp = ProtoBuf.Serializer.Deserialize<Get_Tag_Names_From_Tag_IDs_Result>(new MemoryStream(OPCWCF.SecureFENREVELProtobuf(buffer, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                        // The protobuf result is repacked into the legacy {"Success", object[]}
                        // shape, so the shared check below unwraps both request forms the same
                        // way.
                        ReturnT = new object[2];
                        if (sTemp.Success)
                        {
                            ReturnT[0] = "Success";
                            // The result has one slot per reply entry, in reply order. For
                            // example, entries with Strings {"A","B"} and null give
                            // {string[]{"A","B"}, string[0]}.
                            object[] namesPerID = new object[sTemp.ArrayOfStringArrays.Length];

                            for (int k = 0; k < sTemp.ArrayOfStringArrays.Length; k++)
                            {
                                // An entry without names can arrive with null Strings. It becomes
                                // an empty string[], so every slot holds an array.
                                if (sTemp.ArrayOfStringArrays[k].Strings == null)
                                {
                                    string[] tempstrings = new string[0];
                                    namesPerID[k] = tempstrings;
                                }
                                else
                                {
                                    namesPerID[k] = sTemp.ArrayOfStringArrays[k].Strings;
                                }
                            }
                            ReturnT[1] = namesPerID;
                        }
                        else
                        {
                            // On a failure reported by the service, its ErrorString becomes
                            // element 1 and is copied out by the error branch below.
                            ReturnT = new object[2];
                            ReturnT[0] = "Error";
                            ReturnT[1] = sTemp.ErrorString;
                        }
                    }
                    else
                    {
                        // The legacy form sends "GetTagNamesFromTagIDs" as the operation name
                        // itself, with the TagIDs array as the last inner element. The remote form
                        // again puts 2, 1, the host and an empty string in front.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ReturnT = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]{2, 1, RemoteSCADAHostingName, "",
                                "GetTagNamesFromTagIDs", new object[]{1, theUser(), theEncryptedPassword(), TagIDs}})));
                        }
                        else
                        {
                            ReturnT = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]{1, "GetTagNamesFromTagIDs", new object[]{1,
                                theUser(), theEncryptedPassword(), TagIDs}})));
                        }
                    }
                    // A null legacy reply sets this message and then reaches the final return,
                    // which overrides it.
                    if (ReturnT == null)
                    {
                        ErrorString = "Error obtaining Tag Names from TagIDs";
                    }
                    else
                    {
                        if (Convert.ToString(ReturnT[0]) == "Success")
                        {
                            // Success returns element 1 itself, the per-entry array, rather than
                            // the outer pair. A non-object[] element 1 makes the cast throw into
                            // the catch.
                            return (object[])ReturnT[1];
                        }
                        else
                        {
                            ErrorString = Convert.ToString(ReturnT[1]);
                            // The error pair passes element 1 through exactly as the reply gave
                            // it.
                            Object[] ReturnO = new object[2];
                            ReturnO[0] = "Error";
                            ReturnO[1] = ReturnT[1];
                            return ReturnO;
                        }
                    }
                }
                else
                {
                    ErrorString = "Error obtaining Tag Names from TagIDs";
                    Object[] ReturnO = new object[2];
                    ReturnO[0] = "Error";
                    ReturnO[1] = "Cannot access Service for GetTagNamesFromTagID";
                    return ReturnO;
                }
            }
            catch (Exception ex)
            {
                // ErrorString keeps the exception message, while the returned pair gets a fixed
                // text.
                ErrorString = "Error obtaining System Status" + "\r\n" + "Exception: " + ex.Message;
                Object[] ReturnO = new object[2];
                ReturnO[0] = "Error";
                ReturnO[1] = "Cannot access Service for GetTagNamesFromTagIDs";
                return ReturnO;
            }
            // Reached when the legacy reply is null, after that branch set a message that this one
            // overrides.
            ErrorString = "The version of the FENREVEL Service does not support the GetTagNamesFromTagID call";
            return new Object[] { "Error", "The version of the FENREVEL Service does not support the GetTagNamesFromTagID call, upgrade the FENREVEL Service" };
        }

        /// <summary>
        /// This overload asks localhost with no remote host and discards ErrorString, so it reports
        /// failure only as an empty string.
        /// </summary>
        [Description("The GetMaintenanceExpiration Function returns the maintenance expiration date within the service.\r" +
            "Please note that the actual maintenance expiration is retained by the company records of Contoso Systems and the value returned may be out of date.\r" +
            "Returns string Month / Day / Year in the format of 00/00/0000.\r" +
            "Returns blank if a failure occurs.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetMaintenanceExpiration()
        {
            string ErrorString = "Success";
            return localGetMaintenanceExpiration("localhost", ref ErrorString, "");
        }
        /// <summary>
        /// A null or empty NetworkNode becomes "localhost"; ErrorString is local and discarded.
        /// </summary>
        [Description("The GetMaintenanceExpiration Function returns the maintenance expiration date within the service.\r" +
            "Please note that the actual maintenance expiration is retained by the company records of Contoso Systems and the value returned may be out of date.\r" +
            "Returns string Month / Day / Year in the format of 00/00/0000.\r" +
            "Returns blank if a failure occurs.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetMaintenanceExpiration(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localGetMaintenanceExpiration(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty ErrorString is seeded with "Success", but the worker resets it at the
        /// start anyway.
        /// </summary>
        [Description("The GetMaintenanceExpiration Function returns the maintenance expiration date within the service.\r" +
            "Please note that the actual maintenance expiration is retained by the company records of Contoso Systems and the value returned may be out of date.\r" +
            "Returns string Month / Day / Year in the format of 00/00/0000.\r" +
            "Returns blank if a failure occurs.\r" +
           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetMaintenanceExpiration(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetMaintenanceExpiration(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the only expiration overload that passes a remote host on to the worker.
        /// </summary>
        [Description("The GetMaintenanceExpiration Function returns the maintenance expiration date within the service.\r" +
            "Please note that the actual maintenance expiration is retained by the company records of Contoso Systems and the value returned may be out of date.\r" +
            "Returns string Month / Day / Year in the format of 00/00/0000.\r" +
            "Returns blank if a failure occurs.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetMaintenanceExpiration(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetMaintenanceExpiration(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Returns the expiration as zero-padded month/day/year, or "" on failure with ErrorString
        /// set. The protobuf form, from 300 on a protobuf channel, sends command 307 and returns
        /// the reply string unchanged. The legacy form asks for the "LicenseInfo" object and reads
        /// three fields of it. Below 128 no request is sent, LicenseInfo stays null, and the
        /// license error follows.
        /// </summary>
        private string localGetMaintenanceExpiration(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            // Only the legacy path fills this; the protobuf path returns from inside the try.
            object[] LicenseInfo = null;
            IOPCWCF OPCWCF = null;
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    object[] ReturnObject_SecureByte = null;
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        MemoryStream memstream2 = new MemoryStream();
                        FENREVELPacket fenrevelP = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            fenrevelP.Version = 2;
                            fenrevelP.LDCMode = 1;
                            fenrevelP.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevelP.Version = 1;
                        }
                        // Command 307 carries no DataAsBytes, so no credential message is built;
                        // the user and password travel only as arguments of the secure call.
                        fenrevelP.CommandNumber = 307;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(memstream2, fenrevelP);
                        byte[] buffer = memstream2.ToArray();
                        // The reply is a single protobuf string returned as is, and ErrorString
                        // stays "Success" even if the string is empty.
                        string result = ProtoBuf.Serializer.Deserialize<string>(new MemoryStream(OPCWCF.SecureFENREVELProtobuf(buffer, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                        return result;
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Unlike the other legacy requests in this file, the inner array holds
                            // only 1 and "LicenseInfo", with no user or password.
                            ReturnObject_SecureByte = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]{2, 1, RemoteSCADAHostingName, "",
                            "GetWelreZoObject", new object[] {1, "LicenseInfo"}})));
                        }
                        else
                        {
                            ReturnObject_SecureByte = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1
                        , "GetWelreZoObject", new object[] {1, "LicenseInfo"} })));
                        }
                    }
                    // Only a non-null reply is unwrapped; a null reply leaves LicenseInfo null,
                    // which the test below reports.
                    if (ReturnObject_SecureByte != null)
                    {
                        // The license data is element 0 of the reply, cast to object[].
                        LicenseInfo = (object[])ReturnObject_SecureByte[0];
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions return "" with the exception text, and this includes a reply whose
                // element 0 fails the cast.
                ErrorString = "Error obtaining License Information" + "\r\n" + "Exception: " + ex.Message;
                return "";
            }
            if (LicenseInfo == null)
            {
                ErrorString = "Error obtaining License Information";
                return "";
            }
            else
            {
                // A two-element {"Error", message} array is the service's error shape. Any other
                // two-element array goes on to the version test.
                if (LicenseInfo.GetLength(0) == 2)
                {
                    if (Convert.ToString(LicenseInfo[0]) == "Error")
                    {
                        ErrorString = Convert.ToString(LicenseInfo[1]);
                        return "";
                    }
                }
                // Element 0 is compared to 4. At 4 or more, indexes 28, 29 and 30 are read as
                // month, day and year.
                if (Convert.ToInt32(LicenseInfo[0]) >= 4)
                {
                    int m_Month = 0;
                    int m_Day = 0;
                    int m_Year = 0;
                    m_Month = Convert.ToInt32(LicenseInfo[28]);
                    m_Day = Convert.ToInt32(LicenseInfo[29]);
                    m_Year = Convert.ToInt32(LicenseInfo[30]);
                    // Each part is zero-padded: month 3 becomes "03", day 7 becomes "07", and the
                    // year is padded to four digits.
                    return m_Month.ToString("00") + "/" + m_Day.ToString("00") + "/" + m_Year.ToString("0000");
                }
                else
                {
                    // When element 0 is below 4, the worker reports that the maintenance date is
                    // not supported and returns "".
                    ErrorString = "The version of the service does not support the Maintenance Expiration";
                    return "";
                }
            }
        }

        /// <summary>
        /// The InRuntime overloads only normalize their arguments and return whatever
        /// localGetInRuntime returns.
        /// </summary>
        [Description("The InRuntime Function returns the Runtime Status of an FENREVEL Service.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if service is not in Runtime.\r" +
            "Returns 1 if service is in Runtime.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int InRuntime()
        {
            // This overload passes an empty node name as is, while the others substitute
            // "localhost" before calling.
            return localGetInRuntime("", "");
        }

        [Description("The InRuntime Function returns the Runtime Status of an FENREVEL Service.\r" +
          "Returns -1 if service is not reachable.\r" +
          "Returns 0 if service is not in Runtime.\r" +
          "Returns 1 if service is in Runtime.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int InRuntime(string NetworkNode)
        {
            // A null or empty NetworkNode becomes "localhost", and no remote host is passed.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localGetInRuntime(NetworkNode, "");
        }

        [Description("The InRuntime Function returns the Runtime Status of an FENREVEL Service.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if service is not in Runtime.\r" +
            "Returns 1 if service is in Runtime.\r" +
             "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
             "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int InRuntime(string NetworkNode, string RemoteSCADAHostingName)
        {
            // After the node check, RemoteSCADAHostingName is passed through unchanged.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localGetInRuntime(NetworkNode, RemoteSCADAHostingName);
        }
    }
}
