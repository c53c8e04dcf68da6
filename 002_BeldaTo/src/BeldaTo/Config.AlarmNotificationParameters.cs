/*
 * Wraps alarm notification group operations as calls to a service proxy returned by GetOPCWCF for
 * a network node and an optional remote hosting name: removing a group, listing parameter type
 * names, reading one or all parameter values of a group, and setting a value. Each of the four
 * private local workers chooses a wire format from m_LastWelreZoVersion and the proxy. When the
 * version is at least 300 and the proxy's UseProtobuf returns true, it sends a protobuf
 * FENREVELPacket. Otherwise it sends an object array serialized by ClassByteConvert through
 * SecureWelreZo. Public overloads only default NetworkNode to "localhost", ErrorString to
 * "Success" and the remote name to "" before delegating. On any exception the workers set
 * m_LastWelreZoVersion to 0 and remove the node's entry from m_colOPCWCF.
 */
using System;
using System.ComponentModel;
using System.IO;

namespace BeldaTo
{
    public partial class Config
    {
        #region Alarm_Notification_Group_APIs


        /// <summary>
        /// Returns 1 when the service replies "Success" and 0 when it replies with anything else or
        /// with null. It returns -1 when the version is below 128 or any exception is thrown.
        /// ErrorString is overwritten to "Success" at the start, so the caller's incoming value is
        /// never read. On a 0 result it holds the service's message (reply element 1) or a generic
        /// text. On -1 it holds "Unable to access service" or the exception message.
        /// </summary>
        private int localRemoveAlarmNotificationGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // An empty or null node becomes "localhost". The catch block also uses this value as
            // the key when removing the entry from m_colOPCWCF, so both must see the same name.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            BeldaTo.IOPCWCF svrWelreZo = null;
            ErrorString = "Success";
            try
            {
                svrWelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                bool bReturn = false;
                // GetOPCWCF is expected to refresh m_LastWelreZoVersion. Below 128 this command
                // is not attempted, and the caller gets -1 with "Unable to access service".
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] sReturn = null;
                    {
                        #region Protobuf
                        // Both conditions must hold for the protobuf path: a server at version 300
                        // or above whose proxy reports false for UseProtobuf still gets the
                        // object-array request below.
                        if (m_LastWelreZoVersion >= 300 && svrWelreZo.UseProtobuf() == true)	// Protobuf
                        {
                            MemoryStream m = new MemoryStream();
                            // The inner payload carries version 1, optional credentials and the
                            // group name. It is serialized on its own and then embedded as bytes
                            // in the outer packet, so the request is protobuf nested inside
                            // protobuf.
                            Ver_User_Pass_String I = new Ver_User_Pass_String();
                            I.Version = 1;
                            // Credential rule shared by every payload in this file. Below 311 the
                            // user name and password go inside the payload. At 311 or above, a
                            // local call leaves both fields unset, and a remote call sends an
                            // empty user name with the ComputeABAsString result in
                            // EncryptedPassword. In every case the credentials are also passed as
                            // separate arguments to SecureFENREVELProtobuf.
                            if (m_LastWelreZoVersion < 311)
                            {
                                I.UserName = theUser();
                                I.EncryptedPassword = theEncryptedPassword();
                            }
                            else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                I.UserName = "";
                                I.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            I.StringValue = Group;
                            ProtoBuf.Serializer.Serialize(m, I);
                            byte[] bytes = m.ToArray();
                            MemoryStream m2 = new MemoryStream();
                            FENREVELPacket P = new FENREVELPacket();
                            // Packet header rule repeated in every request here: with a remote
                            // hosting name the packet is version 2 with LDCMode 1 and LDCHost set
                            // to that name, and without one it is version 1 with no host fields.
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                P.Version = 2;
                                P.LDCMode = 1;
                                P.LDCHost = RemoteSCADAHostingName;
                            }
                            else
                            {
                                P.Version = 1;
                            }
                            // The command is sent as a number, cast from the CommandList enum to
                            // short to fit the packet field. The object-array path below sends a
                            // command name string instead.
                            P.CommandNumber = (short)CommandList.RemoveAlarmNotification;
                            P.DataAsBytes = bytes;
                            ProtoBuf.Serializer.Serialize(m2, P);
                            byte[] mybytes = m2.ToArray();
                            // For this command the reply bytes are deserialized straight into
                            // string[], with no ConfigUnPack step even at version 311 or above.
                            // The last argument is true exactly when a remote hosting name was
                            // given.
                            sReturn = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(svrWelreZo.SecureFENREVELProtobuf(mybytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                        }
                        #endregion Protobuf
                        else
                        {
                            // Object-array envelope: remote requests are {2, 1, remote name, "",
                            // command name, arguments} and local requests are {1, command name,
                            // arguments}. The argument array starts with 1, followed by user,
                            // password and the group. The reply is cast to string[], so any other
                            // reply type throws into the catch below.
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                object[] obj3 = new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureRemoveAlarmNotification", new object[] { 1, theUser(), theEncryptedPassword(), Group } };
                                sReturn = (string[])ClassByteConvert.FromByte(svrWelreZo.SecureWelreZo(ClassByteConvert.ToByte(obj3)));
                            }
                            else
                            {
                                object[] obj3 = new object[] { 1, "SecureRemoveAlarmNotification", new object[] { 1, theUser(), theEncryptedPassword(), Group } };
                                sReturn = (string[])ClassByteConvert.FromByte(svrWelreZo.SecureWelreZo(ClassByteConvert.ToByte(obj3)));
                            }
                        }
                    }
                    // Reply convention for the object-array and string-array results: element 0 is
                    // "Success" or not, and element 1 carries the error text. A null reply counts
                    // as a failure with a generic message and still returns 0, not -1, because
                    // bReturn stays false.
                    if (sReturn == null)
                    {
                        ErrorString = "Error Removing Alarm Notification Group";
                    }
                    else if (sReturn[0] == "Success")
                    {
                        bReturn = true;
                    }
                    else
                    {
                        ErrorString = sReturn[1];
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }

                if (bReturn) return 1;
                return 0;
            }
            catch (Exception e)
            {
                // Setting the version to 0 means later checks such as the 128 floor fail until
                // something refreshes it. The removal has its own try so that any exception from
                // it is swallowed and the method still returns -1 with the original exception's
                // message.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Removing Alarm Notification Group\r\nException: " + e.Message;
                return -1;
            }
        }

        #region Alarm_Notification_Parameters

        [Description("The GetAlarmNotificationParameterStrings Function returns an array of Strings containing all property types available for each Alarm Notification Group.\r" +
            "Returns Empty String Array if service is not reachable.\r" +
            "Returns a String Array of property types for all possible Parameters for a Data Logging Group.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAlarmNotificationParameterStrings()
        {
            // Parameterless form: always targets localhost with no remote hosting name.
            return localGetAlarmNotificationParameterStrings("localhost", "");
        }

        [Description("The GetAlarmNotificationParameterStrings Function returns an array of Strings containing all property types available for each Alarm Notification Group.\r" +
            "Returns Empty String Array if service is not reachable.\r" +
            "Returns a String Array of property types for all possible Parameters for a Data Logging Group.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAlarmNotificationParameterStrings(string NetworkNode)
        {
            // The worker repeats this defaulting, so a null or empty node reaches it as
            // "localhost" either way.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            return localGetAlarmNotificationParameterStrings(NetworkNode, "");
        }

        [Description("The GetAlarmNotificationParameterStrings Function returns an array of Strings containing all property types available for each Alarm Notification Group.\r" +
            "Returns Empty String Array if service is not reachable.\r" +
            "Returns a String Array of property types for all possible Parameters for a Data Logging Group.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAlarmNotificationParameterStrings(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            return localGetAlarmNotificationParameterStrings(NetworkNode, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Never returns null and never reports an error text: a null proxy, a null reply and any
        /// exception all yield a new empty array. Unlike the other workers it does not require
        /// version 128. It only needs a non-null proxy, and it still uses the 300 and UseProtobuf
        /// test to pick the format.
        /// </summary>
        private string[] localGetAlarmNotificationParameterStrings(string NetworkNode, string RemoteSCADAHostingName)
        {
            string[] sReturn = new string[0];
            string[] sAPIReturn = null;
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            BeldaTo.IOPCWCF svrWelreZo = null;
            try
            {
                svrWelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // When no proxy is returned, neither request is made and sAPIReturn stays null,
                // which the check below turns into the empty array.
                if (svrWelreZo != null)
                {
                    if (m_LastWelreZoVersion >= 300 && svrWelreZo.UseProtobuf() == true)	// Protobuf
                    {
                        MemoryStream m = new MemoryStream();
                        // This request has no inner payload. The packet carries only the header
                        // and the command number, DataAsBytes is left unset, and the credentials
                        // travel only as arguments to SecureFENREVELProtobuf.
                        FENREVELPacket P = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            P.Version = 2;
                            P.LDCMode = 1;
                            P.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            P.Version = 1;
                        }
                        P.CommandNumber = (short)CommandList.GetAlarmNotification_ParameterType_Strings;
                        ProtoBuf.Serializer.Serialize(m, P);
                        byte[] mybytes = m.ToArray();
                        // The reply is a plain string[] of parameter type names, deserialized
                        // without the ConfigUnPack step that the value reads apply at version 311
                        // or above.
                        sAPIReturn = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(svrWelreZo.SecureFENREVELProtobuf(mybytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The legacy command name comes from converting the CommandList_String
                            // member to its string name. The argument array holds only the leading
                            // 1 and no credentials, unlike the other legacy requests in this file.
                            object[] obj2 = new object[] { 2, 1, RemoteSCADAHostingName, "", Convert.ToString(CommandList_String.GetAlarmNotification_ParameterType_Strings), new object[] { 1 } };
                            sAPIReturn = (string[])ClassByteConvert.FromByte(svrWelreZo.SecureWelreZo(ClassByteConvert.ToByte(obj2)));
                        }
                        else
                        {
                            object[] obj2 = new object[] { 1, Convert.ToString(CommandList_String.GetAlarmNotification_ParameterType_Strings), new object[] { 1 } };
                            sAPIReturn = (string[])ClassByteConvert.FromByte(svrWelreZo.SecureWelreZo(ClassByteConvert.ToByte(obj2)));
                        }
                    }
                }
                // A null reply becomes the empty array, so callers can iterate the result without
                // a null check.
                if (sAPIReturn == null)
                {
                    return sReturn;
                }
                else
                {
                    return sAPIReturn;
                }
            }
            catch (Exception)
            {
                // Same recovery as the other workers, but no message is recorded anywhere. The
                // caller only sees an empty array, exactly as when the service is unreachable.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                return sReturn;
            }
        }

        [Description("The GetAlarmNotification_Parameter_Value Function returns an object value for the Alarm Notification Group and Parameter specified.\r" +
            "Returns nothing if service is not reachable.\r" +
            "Parameter is a String of the Parameter Type desired of the Alarm Logging Group.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetAlarmNotification_Parameter_Value(string Parameter, string Group)
        {
            // This overload has no ErrorString parameter, so the worker's status text is
            // discarded. A null result here cannot be told apart from a stored null value.
            string ErrorString = "Success";
            return localGetAlarmNotification_Parameter_Value(Parameter, Group, "localhost", ref ErrorString, "");
        }

        [Description("The GetAlarmNotification_Parameter_Value Function returns an object value for the Alarm Notification Group and Parameter specified.\r" +
            "Returns nothing if service is not reachable.\r" +
            "Parameter is a String of the Parameter Type desired of the Alarm Logging Group.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetAlarmNotification_Parameter_Value(string Parameter, string Group, string NetworkNode)
        {
            // Targets the given node locally. As in the overload above, the status text is kept in
            // a local variable and lost.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            return localGetAlarmNotification_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetAlarmNotification_Parameter_Value Function returns an object value for the Alarm Notification Group and Parameter specified.\r" +
            "Returns nothing if service is not reachable.\r" +
            "Parameter is a String of the Parameter Type desired of the Alarm Logging Group.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetAlarmNotification_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            // Only an empty incoming value is replaced, but the worker overwrites ErrorString with
            // "Success" before doing anything. The caller's incoming value therefore never affects
            // the result.
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localGetAlarmNotification_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetAlarmNotification_Parameter_Value Function returns an object value for the Alarm Notification Group and Parameter specified.\r" +
            "Returns nothing if service is not reachable.\r" +
            "Parameter is a String of the Parameter Type desired of the Alarm Logging Group.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetAlarmNotification_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            // Full form: passes the remote hosting name through, so a non-empty name switches
            // every request to the version 2 packet or the remote object-array envelope.
            return localGetAlarmNotification_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns the parameter's value, or null on failure with ErrorString set. A stored value
        /// that is itself null also returns null but leaves ErrorString as "Success", so callers
        /// must check ErrorString to tell the two apart. String array values come back joined with
        /// ";", for example {"a","b"} becomes "a;b".
        /// </summary>
        private object localGetAlarmNotification_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            BeldaTo.IOPCWCF svrWelreZo = null;
            object oReturn = null;
            ErrorString = "Success";
            try
            {
                svrWelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Reading a single value requires version 128 or higher. Below that the method
                // returns null with "Unable to access service" without sending anything.
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && svrWelreZo.UseProtobuf() == true)	// Protobuf
                    {
                        MemoryStream m = new MemoryStream();
                        // The Get_Parameter_Value payload carries version 1, credentials according
                        // to the same 311 rule as the group removal, and the parameter and group
                        // names.
                        Get_Parameter_Value G = new Get_Parameter_Value();
                        G.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            G.UserName = theUser();
                            G.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName)) {
                            G.UserName = "";
                            G.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        G.ParameterName = Parameter;
                        G.GroupName = Group;
                        ProtoBuf.Serializer.Serialize(m, G);
                        byte[] bytes = m.ToArray();
                        MemoryStream m2 = new MemoryStream();
                        FENREVELPacket P = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            P.Version = 2;
                            P.LDCMode = 1;
                            P.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            P.Version = 1;
                        }
                        P.CommandNumber = (short)CommandList.GetAlarmNotification_Parameter_Value;
                        P.DataAsBytes = bytes;
                        ProtoBuf.Serializer.Serialize(m2, P);
                        byte[] mybytes = m2.ToArray();
                        // The raw reply bytes are kept in a variable rather than deserialized at
                        // once, because at version 311 or above they must be unpacked first.
                        byte[] bdReturn = svrWelreZo.SecureFENREVELProtobuf(mybytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // At 311 or above, ConfigUnPack receives the ComputeABAsString result, an
                        // instance id and the reply. For remote calls the instance id is that same
                        // ComputeABAsString result, and for local calls it comes from the proxy's
                        // BaseInstanceID. If unpacking throws, the method returns null with
                        // "Network Error". Unlike the outer catch, it keeps m_LastWelreZoVersion
                        // and the m_colOPCWCF entry.
                        if (m_LastWelreZoVersion >= 311) {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } else {
                                instanceID = svrWelreZo.BaseInstanceID();
                            }
                            try {
                                bdReturn = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, bdReturn);
                            } catch (Exception) {
                                ErrorString = "Network Error";
                                return null;
                            }
                        }
                        // Result_FENREVELValue carries a Result string, an ErrorString and a
                        // FENREVELValue. The actual object comes from its GetValue, and it goes
                        // through the string array join below like legacy values do.
                        Result_FENREVELValue oaResult = ProtoBuf.Serializer.Deserialize<Result_FENREVELValue>(new System.IO.MemoryStream(bdReturn));
                        if (oaResult.Result == "Success")
                        {
                            oReturn = oaResult.FENREVELValue.GetValue();
                        }
                        else
                        {
                            // Returning here skips the join step. The service's own error text
                            // replaces the "Success" set at the start.
                            ErrorString = oaResult.ErrorString;
                            return null;
                        }
                    }
                    else
                    {
                        // The legacy reply is read as object[], with element 0 holding the status
                        // and element 1 holding either the value or the error text. The value is
                        // taken as-is, without any type conversion.
                        object[] sReturn = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            object[] obj3 = new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetAlarmNotification_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Group } };
                            sReturn = ClassByteConvert.FromByte(svrWelreZo.SecureWelreZo(ClassByteConvert.ToByte(obj3)));
                        }
                        else
                        {
                            object[] obj3 = new object[] { 1, "SecureGetAlarmNotification_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Group } };
                            sReturn = ClassByteConvert.FromByte(svrWelreZo.SecureWelreZo(ClassByteConvert.ToByte(obj3)));
                        }
                        // A null legacy reply leaves oReturn null, so the method falls through and
                        // returns null with this generic message rather than an exception text.
                        if (sReturn == null)
                        {
                            ErrorString = "Error obtaining Alarm Notification Parameter";
                        }
                        else if (Convert.ToString(sReturn[0]) == "Success")
                        {
                            oReturn = sReturn[1];
                        }
                        else
                        {
                            ErrorString = Convert.ToString(sReturn[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return null;
                }

                // Join rule: a separator is added only once sString is non-empty. {"A","","B"}
                // therefore gives "A;;B", but {"","B"} gives "B" because leading empty entries
                // leave no trace. An empty array gives "".
                if (oReturn != null)
                {
                    // The test is on the exact runtime type, so only a true string[] is joined. An
                    // object[] that happens to hold strings is returned unchanged.
                    if (oReturn.GetType() == typeof(string[]))
                    {
                        string sString = "";
                        foreach (string S in (string[])oReturn)
                        {
                            if (!string.IsNullOrEmpty(sString))
                            {
                                sString += ";";
                            }
                            sString += S;
                        }
                        return sString;
                    }
                    else
                    {
                        return oReturn;
                    }
                }
                else
                {
                    return oReturn;
                }
            }
            catch (Exception e)
            {
                // Any exception, including a failed protobuf deserialization or a bad cast of the
                // legacy reply, lands here. The version is reset, the node's entry is removed, and
                // null is returned with the exception message.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error obtaining Alarm Notification Parameter\r\nException: " + e.Message;
                return null;
            }
        }


        [Description("The GetAlarmNotification_Parameter_Values Function returns an array of object values for the Alarm Notification Group specified.\r" +
            "The order of the array corresponds with the GetAlarmNotificationParameterStrings Function order.\r" +
            "Returns empty array if service is not reachable.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAlarmNotification_Parameter_Values(string Group)
        {
            string ErrorString = "Success";
            // Single-argument form: localhost, no remote name, and the status text discarded.
            return localGetAlarmNotification_Parameter_Values(Group, "localhost", ref ErrorString, "");
        }

        [Description("The GetAlarmNotification_Parameter_Values Function returns an array of object values for the Alarm Notification Group specified.\r" +
            "The order of the array corresponds with the GetAlarmNotificationParameterStrings Function order.\r" +
            "Returns empty array if service is not reachable.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAlarmNotification_Parameter_Values(string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            // Status text is kept in a local and lost. An empty result cannot be told apart from a
            // group that has no values.
            return localGetAlarmNotification_Parameter_Values(Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetAlarmNotification_Parameter_Values Function returns an array of object values for the Alarm Notification Group specified.\r" +
            "The order of the array corresponds with the GetAlarmNotificationParameterStrings Function order.\r" +
            "Returns empty array if service is not reachable.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAlarmNotification_Parameter_Values(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            // As with the single-value read, the worker resets ErrorString to "Success" at its
            // start, so this default only matters for the type's sake.
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localGetAlarmNotification_Parameter_Values(Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetAlarmNotification_Parameter_Values Function returns an array of object values for the Alarm Notification Group specified.\r" +
            "The order of the array corresponds with the GetAlarmNotificationParameterStrings Function order.\r" +
            "Returns empty array if service is not reachable.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAlarmNotification_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localGetAlarmNotification_Parameter_Values(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns every parameter value of the group as object[] and never returns null. All
        /// failures give an empty array, with ErrorString describing the cause. After reading, the
        /// values are normalized: null entries become "" and string[] entries are joined with ";".
        /// The version floor here is 60, lower than the 128 required for a single value.
        /// </summary>
        private object[] localGetAlarmNotification_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Two separate empty arrays: oEmptyReturn is what every failure path returns, while
            // oReturn is replaced by the real result. If a legacy reply is null, oReturn stays
            // empty and the method ends by returning an empty array with the generic message.
            object[] oEmptyReturn = new object[0];
            object[] oReturn = new object[0];
            int iPos = 0;
            string sString = null;
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            BeldaTo.IOPCWCF svrWelreZo = null;
            ErrorString = "Success";
            try
            {
                svrWelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Versions from 60 up to 127 can read all values of a group even though the
                // single-value read above refuses them.
                if (m_LastWelreZoVersion >= 60)
                {
                    if (m_LastWelreZoVersion >= 300 && svrWelreZo.UseProtobuf() == true)	// Protobuf
                    {
                        MemoryStream m = new MemoryStream();
                        // The Get_Parameter_Values payload follows the same 311 credential rule,
                        // names the group and sends ConvertPropertiesVersion "1". No other request
                        // in this file sets that field.
                        Get_Parameter_Values G = new Get_Parameter_Values();
                        G.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            G.UserName = theUser();
                            G.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            G.UserName = "";
                            G.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        G.GroupName = Group;
                        G.ConvertPropertiesVersion = "1";
                        ProtoBuf.Serializer.Serialize(m, G);
                        byte[] bytes = m.ToArray();
                        MemoryStream m2 = new MemoryStream();
                        FENREVELPacket P = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            P.Version = 2;
                            P.LDCMode = 1;
                            P.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            P.Version = 1;
                        }
                        P.CommandNumber = (short)CommandList.GetAlarmNotification_Parameter_Values;
                        P.DataAsBytes = bytes;
                        ProtoBuf.Serializer.Serialize(m2, P);
                        byte[] mybytes = m2.ToArray();
                        byte[] bdReturn = svrWelreZo.SecureFENREVELProtobuf(mybytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // The same 311 unpack step as the single-value read. Its failure returns
                        // the empty array, as the other failure paths in this method do.
                        if (m_LastWelreZoVersion >= 311) {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } else {
                                instanceID = svrWelreZo.BaseInstanceID();
                            }
                            try {
                                bdReturn = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, bdReturn);
                            } catch (Exception) {
                                ErrorString = "Network Error";
                                return oEmptyReturn;
                            }
                        }
                        // Result_FENREVELValues carries an array of values. If that array is null,
                        // reading Length throws and the outer catch returns the empty array with
                        // the exception message.
                        Result_FENREVELValues oaResult = ProtoBuf.Serializer.Deserialize<Result_FENREVELValues>(new System.IO.MemoryStream(bdReturn));
                        if (oaResult.Result == "Success")
                        {
                            // Each wrapped value is converted through GetValue into a new array of
                            // the same length, so positions in the reply keep their positions in
                            // the result.
                            oReturn = new object[oaResult.FENREVELValues.Length];
                            int pos = 0;
                            for (pos = 0; pos < oaResult.FENREVELValues.Length; pos++)
                            {
                                oReturn[pos] = oaResult.FENREVELValues[pos].GetValue();
                            }
                        }
                        else
                        {
                            ErrorString = oaResult.ErrorString;
                            return oEmptyReturn;
                        }
                    }
                    else
                    {
                        object[] obj = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            object[] obj3 = new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetAlarmNotification_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Group } };
                            obj = ClassByteConvert.FromByte(svrWelreZo.SecureWelreZo(ClassByteConvert.ToByte(obj3)));
                        }
                        else
                        {
                            object[] obj3 = new object[] { 1, "SecureGetAlarmNotification_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Group } };
                            obj = ClassByteConvert.FromByte(svrWelreZo.SecureWelreZo(ClassByteConvert.ToByte(obj3)));
                        }
                        if (obj == null)
                        {
                            ErrorString = "Error obtaining Alarm Notification Group Parameters";
                        }
                        else if (Convert.ToString(obj[0]) == "Success")
                        {
                            // Element 1 of a successful legacy reply must itself be an object[].
                            // Any other type makes this cast throw into the catch.
                            oReturn = (object[])obj[1];
                        }
                        else
                        {
                            ErrorString = Convert.ToString(obj[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return oEmptyReturn;
                }

                // Normalization rewrites entries of oReturn in place while iterating it. This is
                // allowed because foreach over an array does not detect element changes. Values
                // that are neither null nor string[] are left untouched.
                iPos = 0;
                foreach (object O in oReturn)
                {
                    if (O == null)
                    {
                        oReturn[iPos] = "";
                    }
                    else if (O.GetType() == typeof(string[]))
                    {
                        // Same join rule as the single-value read, applied per entry, so {"x","y"}
                        // at some position becomes "x;y" at that same position.
                        sString = "";
                        foreach (string S in (string[])O)
                        {
                            if (!string.IsNullOrEmpty(sString))
                            {
                                sString += ";";
                            }
                            sString += S;
                        }
                        oReturn[iPos] = sString;
                    }
                    iPos++;
                }
                // Both branches return an empty or filled array. A zero-length result hands back
                // oEmptyReturn instead of oReturn, which has the same contents.
                if (oReturn.GetLength(0) > 0)
                {
                    return oReturn;
                }
                else
                {
                    return oEmptyReturn;
                }
            }
            catch (Exception e)
            {
                // The error text uses the same prefix as a null legacy reply, with the exception
                // message appended after a line break.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error obtaining Alarm Notification Group Parameters\r\nException: " + e.Message;
                return oEmptyReturn;
            }
        }


        [Description("The SetAlarmNotification_Parameter_Value Function sets an object value for the Alarm Notification Group and Parameter specified.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "Parameter is a String of the Parameter Type desired of the Alarm Notification Group.\r" +
            "Value is the desired value to set.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmNotification_Parameter_Value(string Parameter, object Value, string Group)
        {
            string ErrorString = "Success";
            // Uses localhost with no remote name. The worker's status text is discarded, so
            // callers see only the integer result.
            return localSetAlarmNotification_Parameter_Value(Parameter, Value, Group, "localhost", ref ErrorString, "");
        }

        [Description("The SetAlarmNotification_Parameter_Value Function sets an object value for the Alarm Notification Group and Parameter specified.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "Parameter is a String of the Parameter Type desired of the Alarm Notification Group.\r" +
            "Value is the desired value to set.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmNotification_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode)
        {
            // Empty node names become localhost before delegating, and the status text is again
            // kept only in a local variable.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            return localSetAlarmNotification_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The SetAlarmNotification_Parameter_Value Function sets an object value for the Alarm Notification Group and Parameter specified.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "Parameter is a String of the Parameter Type desired of the Alarm Notification Group.\r" +
            "Value is the desired value to set.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmNotification_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            // Only an empty ErrorString is replaced with "Success". Any other incoming text is
            // handed to the worker unchanged through the ref parameter.
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localSetAlarmNotification_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The SetAlarmNotification_Parameter_Value Function sets an object value for the Alarm Notification Group and Parameter specified.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "Parameter is a String of the Parameter Type desired of the Alarm Notification Group.\r" +
            "Value is the desired value to set.\r" +
            "Group is a String of the Alarm Notification Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmNotification_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            // Full form: the remote hosting name is passed through unchanged, and both defaults
            // above are applied before delegating.
            return localSetAlarmNotification_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        #endregion Alarm_Notification_Parameters

        #endregion Alarm_Notification_Group_APIs
    }
}
