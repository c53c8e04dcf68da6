/*
 * Reads and writes alarm logging group parameters on a service reached through GetOPCWCF, either
 * directly by node name or through a cloud relay named by RemoteSCADAHostingName. Public overloads
 * default the node to localhost and the relay name to empty, then hand off to one private core
 * method per operation. Each core method gets the connection, checks the shared
 * m_LastWelreZoVersion field, and then builds either a protobuf request wrapped in a
 * FENREVELPacket or an older object array converted with ClassByteConvert. A reply succeeds only
 * when its status text equals "Success"; otherwise the service's text goes back through
 * ErrorString. Any exception sets m_LastWelreZoVersion to 0 and removes the node's entry from
 * m_colOPCWCF, state shared with the rest of the class.
 */
using System;
using System.IO;
using System.ComponentModel;

namespace BeldaTo {
    public partial class Config {
        /// <summary>
        /// Returns one parameter value of an alarm logging group, or null when the service refuses,
        /// answers with an error, or throws; a string array value comes back joined into one
        /// string. ErrorString is always reassigned, so its incoming value is lost.
        /// </summary>
        private object localGetAlarmLogging_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // An empty node name means the local service.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                // The normalized name is also the key removed from m_colOPCWCF when an exception
                // occurs, so a blank node and "localhost" clear the same entry.
                NetworkNode = "localhost";
            }

            IOPCWCF opcWCF = null;
            // RetVal stays null on every error branch, so null is the failure signal; a parameter
            // whose value really is null also returns null, and only ErrorString tells the two
            // apart.
            object RetVal = null;
            // Set before the try, so every path, including the outer catch, starts from "Success"
            // and overwrites whatever the caller passed in.
            ErrorString = "Success";

            try
            {
                // The connection is obtained first; if this throws, the outer handler runs and
                // clears the cached version and the node's cached entry before any request is
                // built.
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // The service version drives the path: below 128 the read is refused, from 300
                // with protobuf enabled the packet path is used, otherwise the older object-array
                // call is made.
                if (m_LastWelreZoVersion >= 128)
                {
                    // UseProtobuf is called only once the version is at least 300, because &&
                    // stops early; for versions 128 to 299 the older path is taken without calling
                    // it.
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        // The request is serialized twice: the inner Get_Parameter_Value becomes
                        // bytes in this stream, and those bytes then travel inside an outer
                        // FENREVELPacket.
                        System.IO.MemoryStream subMemoryStream = new System.IO.MemoryStream();
                        Get_Parameter_Value localRequest = new Get_Parameter_Value();
                        // Version 1 here labels the inner request layout and is separate from the
                        // outer packet version chosen below.
                        localRequest.Version = 1;
                        // Services below 311 take the user name and encrypted password inside the
                        // request. From 311 on, a cloud request carries an empty user name and a
                        // computed value in the password field, while a local request leaves both
                        // unset.
                        if (m_LastWelreZoVersion < 311)
                        {
                            localRequest.UserName = theUser();
                            localRequest.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            localRequest.UserName = "";
                            localRequest.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // Parameter and group names are sent as given, with no empty or null check
                        // made here.
                        localRequest.ParameterName = Parameter;
                        localRequest.GroupName = Group;
                        ProtoBuf.Serializer.Serialize(subMemoryStream, localRequest);
                        // ToArray copies the serialized inner request out of the stream so it can
                        // be stored in the packet's DataAsBytes.
                        Byte[] baseRequest = subMemoryStream.ToArray();
                        System.IO.MemoryStream FlatOPCPacket = new System.IO.MemoryStream();
                        FENREVELPacket MyOpcFENREVELRequest = new FENREVELPacket();
                        // A cloud relay request needs packet version 2 with LDCMode 1 and the host
                        // name. A direct request uses version 1 with no host.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            MyOpcFENREVELRequest.Version = 2;
                            MyOpcFENREVELRequest.LDCMode = 1;
                            MyOpcFENREVELRequest.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            MyOpcFENREVELRequest.Version = 1;
                        }
                        // The command number tells the receiver which message type to read from
                        // DataAsBytes, so it must match the inner request type serialized above.
                        MyOpcFENREVELRequest.CommandNumber = Function_EnumIndex.f_Get_Parameter_Value;
                        MyOpcFENREVELRequest.DataAsBytes = baseRequest;
                        ProtoBuf.Serializer.Serialize(FlatOPCPacket, MyOpcFENREVELRequest);
                        Byte[] NewPacket = FlatOPCPacket.ToArray();
                        // Credentials travel beside the packet as well as inside it for older
                        // services; the last argument is true exactly when a relay name is given,
                        // matching the packet's LDC fields.
                        Byte[] result = opcWCF.SecureFENREVELProtobuf(NewPacket, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

                        // From 311 on the reply arrives packed and must be unpacked before it is
                        // deserialized. The cloud path keys it with the same computed value sent
                        // in the request, and the local path uses the service's base instance id.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // The key used to unpack depends on the route, mirroring how the
                            // request's password field was filled.
                            string instanceID = "";

                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = opcWCF.BaseInstanceID();
                            }
                            // An unpack failure is reported as a network error with a null result,
                            // without clearing the cached connection as the outer handler would.
                            try
                            {
                                // The first argument is the value computed from user and encrypted
                                // password on both routes; only the instance id argument differs
                                // between cloud and local.
                                result = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, result);
                            }
                            catch (Exception)
                            {
                                ErrorString = "Network Error";
                                return null;
                            }
                        }

                        // The reply bytes, unpacked or raw depending on version, are read as a
                        // Result_FENREVELValue; an exception while reading goes to the outer
                        // handler.
                        Result_FENREVELValue respond = ProtoBuf.Serializer.Deserialize<Result_FENREVELValue>(new System.IO.MemoryStream(result));
                        // The protobuf reply is accepted only when its Result text is exactly
                        // "Success"; any other text is passed back as the error message.
                        if (respond.Result == "Success")
                        {
                            // GetValue turns the wrapped FENREVEL value back into a plain object
                            // for the caller.
                            RetVal = respond.FENREVELValue.GetValue();
                        }
                        else
                        {
                            // The service's own error text replaces "Success" and null is returned
                            // at once, skipping the string-array join.
                            ErrorString = respond.ErrorString;
                            return null;
                        }
                    }
                    else
                    {
                        // Holds the converted reply of the older call; it stays null if the
                        // conversion yields null.
                        object[] ResultArray = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // On the older path the cloud call wraps the command in a header of 2,
                            // 1, host and an empty string, while the local call uses only a
                            // leading 1. The inner array order must match what the service
                            // expects: version, user, password, parameter, group.
                            ResultArray = ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetAlarmDB_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Group } })));
                        }
                        else
                        {
                            ResultArray = ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetAlarmDB_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Group } })));
                        }
                        // A null reply gives a generic error and leaves the return value null.
                        // Otherwise element 0 holds the status, and element 1 holds either the
                        // value or the error text.
                        if (ResultArray == null)
                        {
                            // RetVal is still null here, so the join step below passes null
                            // through and the method returns null with this message.
                            ErrorString = "Error obtaining Alarm Logging Group Parameter";
                        }
                        else if (Convert.ToString(ResultArray[0]) == "Success")
                        {
                            // The value is taken as is; a string array is joined further down, as
                            // on the protobuf path.
                            RetVal = ResultArray[1];
                        }
                        else
                        {
                            // Convert.ToString turns a null element 1 into an empty string, so the
                            // error text may be empty.
                            ErrorString = Convert.ToString(ResultArray[1]);
                        }
                    }
                }
                else
                {
                    // No request is sent when the version is below 128, and the cached connection
                    // is kept because no exception occurred.
                    ErrorString = "Unable to access service";
                    return null;
                }

                // A string array value is joined with semicolons into one string, e.g.
                // {"A","B","C"} becomes "A;B;C". Empty elements are skipped before the first
                // non-empty one, because a separator is only added once the result is non-empty.
                if ((RetVal != null) && (RetVal.GetType() == typeof(String[])))
                {
                    // An empty source array yields "" rather than null. A null or empty element
                    // after the first non-empty one still adds a separator, e.g. {"A","","B"}
                    // becomes "A;;B".
                    string retstr = "";

                    foreach (string s in (String[])RetVal)
                    {
                        if (!string.IsNullOrEmpty(retstr))
                        {
                            retstr += ";";
                        }
                        retstr += s;
                    }
                    return retstr;
                }
                else
                {
                    // Values of any other type, including other array types, are returned exactly
                    // as received.
                    return RetVal;
                }
            }
            catch (Exception ex)
            {
                // Any exception resets the cached version to 0 and drops the cached connection for
                // this node, so the next call must connect again and fetch the version before
                // anything is sent.
                m_LastWelreZoVersion = 0;
                // Removal has its own empty catch so a failure there cannot replace the message of
                // the exception being reported.
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception)
                { }

                // The message puts the fixed prefix on its own line, followed by "Exception: " and
                // the exception text.
                ErrorString = "Error obtaining Alarm Logging Group Parameter\r\n" + "Exception: " + ex.Message;
            }
            // Only the outer catch reaches this return; every path inside the try returns earlier.
            return null;
        }

        /// <summary>
        /// These overloads fill in localhost and an empty relay name. Overloads without ErrorString
        /// discard the message, leaving an empty array as the only sign of failure.
        /// </summary>
        [Description("The GetAlarmLogging_Parameter_Values Function returns an array of object values for the Alarm Logging Group specified.\rThe order of the array corresponds with the GetAlarmLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rGroup is a String of the Alarm Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAlarmLogging_Parameter_Values(string Group)
        {
            // The local ErrorString receives the core method's message and is then dropped.
            string ErrorString = "Success";
            // A blank relay name sends the request over the direct route with packet version 1.
            return (object[])localGetAlarmLogging_Parameter_Values(Group, "localhost", ref ErrorString, "");
        }

        [Description("The GetAlarmLogging_Parameter_Values Function returns an array of object values for the Alarm Logging Group specified.\rThe order of the array corresponds with the GetAlarmLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rGroup is a String of the Alarm Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAlarmLogging_Parameter_Values(string Group, string NetworkNode)
        {
            // The core method repeats this check, so a blank node ends up as localhost either way.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            string ErrorString = "Success";
            return (object[])localGetAlarmLogging_Parameter_Values(Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetAlarmLogging_Parameter_Values Function returns an array of object values for the Alarm Logging Group specified.\rThe order of the array corresponds with the GetAlarmLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rGroup is a String of the Alarm Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAlarmLogging_Parameter_Values(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // A caller's non-empty ErrorString is kept here, but the core method overwrites it
            // with "Success" before any call is made.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            // ErrorString is passed by ref, so the caller sees the core method's final text,
            // "Success" or the error message.
            return (object[])localGetAlarmLogging_Parameter_Values(Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetAlarmLogging_Parameter_Values Function returns an array of object values for the Alarm Logging Group specified.\rThe order of the array corresponds with the GetAlarmLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rGroup is a String of the Alarm Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAlarmLogging_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            // The relay name passes through unchanged; an empty or null one selects the direct
            // route in the core method.
            return (object[])localGetAlarmLogging_Parameter_Values(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// The method always returns an array, never null. Every failure path yields an empty
        /// array, and ErrorString tells failure apart from a group that has no values.
        /// </summary>
        private object[] localGetAlarmLogging_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Starts as an empty array so every early return before a reply is read hands back
            // zero elements instead of null.
            object[] RetVal = new object[0];
            // A second empty array, returned when the result is empty or an exception occurs,
            // distinct from any array built from the reply.
            object[] NewRetVal = new object[0];
            // Position counter for the normalization loop; it is set to 0 again just before that
            // loop.
            int LoopJ = 0;

            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF opcWCF = null;
            ErrorString = "Success";
            try
            {
                // Same connection step as the single read; a throw here returns an empty array
                // through the outer handler.
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                if (m_LastWelreZoVersion >= 128)
                {
                    // The same gates as the single read apply: 128 to enter, and 300 plus
                    // UseProtobuf for the packet path.
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        System.IO.MemoryStream subMemoryStream = new System.IO.MemoryStream();
                        // The request carries the group but no parameter name, unlike the single
                        // read.
                        Get_Parameter_Values localRequest = new Get_Parameter_Values();
                        localRequest.Version = 1;
                        // Credential placement follows the same 311 rule as the single read.
                        if (m_LastWelreZoVersion < 311)
                        {
                            localRequest.UserName = theUser();
                            localRequest.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            localRequest.UserName = "";
                            localRequest.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        localRequest.GroupName = Group;
                        // ConvertPropertiesVersion is sent as "1" on every protobuf read of the
                        // whole group.
                        localRequest.ConvertPropertiesVersion = "1";
                        ProtoBuf.Serializer.Serialize(subMemoryStream, localRequest);
                        Byte[] baseRequest = subMemoryStream.ToArray();
                        System.IO.MemoryStream FlatOPCPacket = new System.IO.MemoryStream();
                        FENREVELPacket MyOpcFENREVELRequest = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            MyOpcFENREVELRequest.Version = 2;
                            MyOpcFENREVELRequest.LDCMode = 1;
                            MyOpcFENREVELRequest.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            MyOpcFENREVELRequest.Version = 1;
                        }
                        // The command must match the Get_Parameter_Values message serialized into
                        // DataAsBytes.
                        MyOpcFENREVELRequest.CommandNumber = Function_EnumIndex.f_Get_Parameter_Values;
                        MyOpcFENREVELRequest.DataAsBytes = baseRequest;
                        ProtoBuf.Serializer.Serialize(FlatOPCPacket, MyOpcFENREVELRequest);
                        Byte[] NewPacket = FlatOPCPacket.ToArray();
                        // The boolean again is true only when a relay name is set.
                        Byte[] result = opcWCF.SecureFENREVELProtobuf(NewPacket, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";

                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                // Local replies from 311+ services are unpacked with the service's
                                // base instance id, as in the single read.
                                instanceID = opcWCF.BaseInstanceID();
                            }
                            try
                            {
                                result = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, result);
                            }
                            catch (Exception)
                            {
                                ErrorString = "Network Error";
                                // RetVal is still the initial empty array here, so an unpack
                                // failure returns zero elements with "Network Error".
                                return RetVal;
                            }
                        }

                        // The reply type is Result_FENREVELValues, read as an array of wrapped
                        // values rather than a single one.
                        Result_FENREVELValues respond = ProtoBuf.Serializer.Deserialize<Result_FENREVELValues>(new System.IO.MemoryStream(result));
                        if (respond.Result == "Success")
                        {
                            // The result has one slot per returned value in server order, which
                            // callers match against the parameter name list.
                            RetVal = new object[respond.FENREVELValues.Length];
                            // A null FENREVELValues makes the Length read throw, which ends in the
                            // outer handler and an empty array.
                            for (int i = 0; i < respond.FENREVELValues.Length; ++i)
                            {
                                RetVal[i] = respond.FENREVELValues[i].GetValue();
                            }
                        }
                        else
                        {
                            ErrorString = respond.ErrorString;
                            // The service's error text is kept and the still empty RetVal is
                            // returned without normalization.
                            return RetVal;
                        }
                    }
                    else
                    {
                        // Older services get the same two call shapes as the single read, with no
                        // parameter name in the inner array.
                        object[] ResultArray = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The inner array is version, user, password and group, in that order.
                            ResultArray = ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetAlarmDB_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                        }
                        else
                        {
                            ResultArray = ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetAlarmDB_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                        }
                        if (ResultArray == null)
                        {
                            // RetVal stays empty, so the loop below does nothing and NewRetVal is
                            // returned with this message.
                            ErrorString = "Error obtaining Alarm Logging Group Parameters";
                        }
                        else if (Convert.ToString(ResultArray[0]) == "Success")
                        {
                            // The old path casts element 1 straight to object[], so a reply of any
                            // other shape throws and falls into the outer handler.
                            RetVal = (object[])ResultArray[1];
                        }
                        else
                        {
                            // RetVal stays empty, so the method returns an empty array with the
                            // service's error text.
                            ErrorString = Convert.ToString(ResultArray[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    // The initial empty array is returned, so a refused service looks like an
                    // empty group except for ErrorString.
                    return RetVal;
                }

                // Each element is normalized in place: null becomes an empty string, and a string
                // array becomes one semicolon-joined string. Other values are left unchanged.
                LoopJ = 0;
                string newstr;
                // Assigning RetVal[LoopJ] inside a foreach over the same array is allowed, because
                // array enumeration does not track element changes; LoopJ must advance once per
                // element to stay in step.
                foreach (object jo in RetVal)
                {
                    if (jo == null)
                    {
                        RetVal[LoopJ] = "";
                    }
                    else if (jo.GetType() == typeof(String[]))
                    {
                        // Joining follows the same rule as the single read, e.g. {"","X","Y"}
                        // becomes "X;Y" because the leading empty element adds no separator.
                        newstr = "";
                        foreach (string s in (String[])jo)
                        {
                            if (!string.IsNullOrEmpty(newstr))
                            {
                                newstr += ";";
                            }
                            newstr += s;
                        }
                        RetVal[LoopJ] = newstr;
                    }
                    // Incremented for every element, including ones left unchanged, so the index
                    // matches the foreach position.
                    LoopJ += 1;
                }
                // An empty result is swapped for a fresh empty array, so callers never receive the
                // array taken from the reply when it has no elements.
                if (RetVal.GetLength(0) > 0)
                {
                    // A non-empty result is returned with its normalized elements.
                    return RetVal;
                }
                return NewRetVal;
            }
            catch (Exception ex)
            {
                // Same reset as in the single read: the cached version drops to 0 and this node's
                // entry leaves m_colOPCWCF.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception)
                { }

                // The plural wording of the message separates this failure from the single read's.
                ErrorString = "Error obtaining Alarm Logging Group Parameters\r\n" + "Exception: " + ex.Message;
                // The fresh empty array is returned, so exceptions never propagate to the caller.
                return NewRetVal;
            }
        }

        /// <summary>
        /// These overloads default the node to localhost and the relay name to empty, then pass
        /// through the core method's 1, 0 or -1 result.
        /// </summary>
        [Description("The SetAlarmLogging_Parameter_Value Function sets an object value for the Alarm Logging Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Alarm Logging Group.\rValue is the desired value to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmLogging_Parameter_Value(string Parameter, object Value, string Group)
        {
            // The local message is discarded, so only the return code shows the outcome.
            string ErrorString = "Success";
            // Value is passed through unchanged; how it is wrapped depends on the path chosen in
            // the core method.
            return localSetAlarmLogging_Parameter_Value(Parameter, Value, Group, "localhost", ref ErrorString, "");
        }

        [Description("The SetAlarmLogging_Parameter_Value Function sets an object value for the Alarm Logging Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Alarm Logging Group.\rValue is the desired value to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmLogging_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localSetAlarmLogging_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The SetAlarmLogging_Parameter_Value Function sets an object value for the Alarm Logging Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Alarm Logging Group.\rValue is the desired value to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmLogging_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localSetAlarmLogging_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The SetAlarmLogging_Parameter_Value Function sets an object value for the Alarm Logging Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Alarm Logging Group.\rValue is the desired value to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmLogging_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            // The relay name decides the packet version, the command number and whether the body
            // is packed.
            return localSetAlarmLogging_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// The method returns 1 when the service reports success, 0 when it answers with an error,
        /// and -1 when the service is unreachable or an exception occurs.
        /// </summary>
        private int localSetAlarmLogging_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Normalized again so the catch block removes the same cache key the public overloads
            // would use.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF opcWCF = null;
            // Set before the try so a return of 1 always comes with "Success".
            ErrorString = "Success";
            try
            {
                // A throw while getting the connection returns -1 through the outer handler.
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Stays false unless the reply's first element equals "Success", so every other
                // outcome inside the version gate returns 0.
                bool Success = false;
                // Writes require service version 60 or higher, a lower threshold than the 128
                // needed for reads.
                if (m_LastWelreZoVersion >= 60)
                {
                    // Receives the reply as strings from whichever path runs, status first.
                    string[] RetKeys = null;
                    // The protobuf path still needs version 300 and UseProtobuf; versions 60 to
                    // 299 go straight to the older call.
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        System.IO.MemoryStream subMemoryStream = new System.IO.MemoryStream();
                        // The request carries parameter, group and value; credentials follow the
                        // same 311 rule as the reads.
                        Set_Parameter_Value newRequest = new Set_Parameter_Value();
                        newRequest.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            newRequest.UserName = theUser();
                            newRequest.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newRequest.UserName = "";
                            newRequest.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        newRequest.ParameterName = Parameter;
                        newRequest.GroupName = Group;
                        // The raw value is wrapped in a FENREVEL_Value so it can be serialized
                        // with the request; which types work is decided by that constructor.
                        newRequest.FENREVELValue = new FENREVEL_Value(Value);
                        ProtoBuf.Serializer.Serialize(subMemoryStream, newRequest);
                        // These bytes may be replaced by their packed form below before being
                        // stored in the packet.
                        Byte[] baseRequest = subMemoryStream.ToArray();
                        System.IO.MemoryStream FlatOPCPacket = new System.IO.MemoryStream();
                        FENREVELPacket MyOpcFENREVELRequest = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            MyOpcFENREVELRequest.Version = 2;
                            MyOpcFENREVELRequest.LDCMode = 1;
                            MyOpcFENREVELRequest.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            MyOpcFENREVELRequest.Version = 1;
                        }
                        // A local write to a 311+ service uses the configuration command, with the
                        // body packed using the computed value and the base instance id. A cloud
                        // write keeps the plain command and an unpacked body.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            MyOpcFENREVELRequest.CommandNumber = Function_EnumIndex.f_Configuration_Set_Parameter_Value;
                            // Packing uses the same pair of inputs, the computed value and the
                            // base instance id, that local 311+ read replies are unpacked with.
                            baseRequest = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), opcWCF.BaseInstanceID(), baseRequest);
                        }
                        else
                        {
                            MyOpcFENREVELRequest.CommandNumber = Function_EnumIndex.f_Set_Parameter_Value;
                        }
                        MyOpcFENREVELRequest.DataAsBytes = baseRequest;
                        ProtoBuf.Serializer.Serialize(FlatOPCPacket, MyOpcFENREVELRequest);
                        // The packet is serialized only after command and body are settled, since
                        // both can change with version and route.
                        Byte[] NewPacket = FlatOPCPacket.ToArray();
                        // The write reply is read as a string array with no unpack step, even on
                        // 311+ services.
                        Stream RetStringRaw = new System.IO.MemoryStream(opcWCF.SecureFENREVELProtobuf(NewPacket, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
                        // The reply is read straight into a string array, with the status text in
                        // element 0.
                        RetKeys = ProtoBuf.Serializer.Deserialize<string[]>(RetStringRaw);
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The reply bytes are converted and then cast to string[], so a reply of
                        // any other type throws and lands in the outer handler, which returns -1.
                        RetKeys = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetAlarmDB_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Value, Group } })));
                    }
                    else
                    {
                        // The local older call puts only 1 before the command name, and the inner
                        // array is version, user, password, parameter, value, group.
                        RetKeys = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetAlarmDB_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Value, Group } })));
                    }

                    // In the reply, element 0 is the status text and element 1 is the error
                    // message when the status is not "Success".
                    if (RetKeys == null)
                    {
                        // A null reply leaves Success false, so the method returns 0 with this
                        // message.
                        ErrorString = "Error updating Alarm Logging Group Parameter";
                    }
                    else if (RetKeys[0] == "Success")
                    {
                        // Only an exact "Success" match counts; any other status is treated as a
                        // refusal.
                        Success = true;
                    }
                    else
                    {
                        // The second element becomes the error text handed back to the caller.
                        ErrorString = RetKeys[1];
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    // -1 is returned with no exception, so the cached connection and version are
                    // kept.
                    return -1;
                }

                if (Success)
                {
                    return 1;
                }
                // Reached after a null reply or a non-"Success" status; ErrorString holds the
                // reason.
                return 0;
            }
            catch (Exception ex)
            {
                // Exceptions anywhere in the try, including from reply casts or deserialization,
                // end up here.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception)
                { }

                // The exception text follows the fixed prefix after a line break.
                ErrorString = "Error updating Alarm Logging Group Parameter\r\n" + "Exception: " + ex.Message;
                // -1 covers both an unreachable service and any exception, so ErrorString is
                // needed to tell them apart.
                return -1;
            }
        }

        [Description("The SetAlarmLogging_Parameter_Values Function sets multiple Parameter values for the Alarm Logging Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Alarm Logging Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmLogging_Parameter_Values(string[] Parameters, object[] Values, string Group)
        {
            // The core method also returns 0 when the service answers with an error status, and
            // that code is passed back here.
            string ErrorString = "Success";
            return localSetAlarmLogging_Parameter_Values(Parameters, Values, Group, "localhost", ref ErrorString, "");
        }

        [Description("The SetAlarmLogging_Parameter_Values Function sets multiple Parameter values for the Alarm Logging Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Alarm Logging Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmLogging_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            // A blank relay name keeps the direct route.
            return localSetAlarmLogging_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The SetAlarmLogging_Parameter_Values Function sets multiple Parameter values for the Alarm Logging Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Alarm Logging Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmLogging_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localSetAlarmLogging_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The SetAlarmLogging_Parameter_Values Function sets multiple Parameter values for the Alarm Logging Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Alarm Logging Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmLogging_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localSetAlarmLogging_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Parameters and Values are paired by index, and the value count sets how many values are
        /// sent. A null Values array throws on the protobuf path, which ends in -1 from the outer
        /// handler.
        /// </summary>
        private int localSetAlarmLogging_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The normalized name is the cache key cleared on failure.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF opcWCF = null;
            ErrorString = "Success";
            try
            {
                // A throw while getting the connection returns -1 through the outer handler.
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                bool Success = false;
                // The write threshold of 60 applies to the batch write as well.
                if (m_LastWelreZoVersion >= 60)
                {
                    string[] RetKeys = null;
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        System.IO.MemoryStream subMemoryStream = new System.IO.MemoryStream();
                        // One request carries all names, all values and the group together.
                        Set_Parameter_Values newRequest = new Set_Parameter_Values();
                        newRequest.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            newRequest.UserName = theUser();
                            newRequest.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newRequest.UserName = "";
                            newRequest.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The names array is stored as given; the code does not compare its length
                        // with Values, so callers must keep both aligned by index.
                        newRequest.ParameterNames = Parameters;
                        newRequest.GroupName = Group;
                        // Each raw value is wrapped in a FENREVEL_Value, keeping the index order so
                        // it stays matched to its parameter name.
                        FENREVEL_Value[] FENREVELValues = new FENREVEL_Value[Values.Length];
                        // LoopI walks 0 to Values.Length - 1, e.g. three values fill slots 0, 1
                        // and 2 of the wrapped array.
                        int LoopI = 0;
                        for (LoopI = 0; LoopI < Values.Length; ++LoopI)
                        {
                            FENREVELValues[LoopI] = new FENREVEL_Value(Values[LoopI]);
                        }
                        newRequest.FENREVELValues = FENREVELValues;
                        // Adding is always false, so these calls only update parameters and never
                        // add them.
                        newRequest.Adding = false;
                        ProtoBuf.Serializer.Serialize(subMemoryStream, newRequest);
                        Byte[] baseRequest = subMemoryStream.ToArray();
                        System.IO.MemoryStream FlatOPCPacket = new System.IO.MemoryStream();
                        FENREVELPacket MyOpcFENREVELRequest = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            MyOpcFENREVELRequest.Version = 2;
                            MyOpcFENREVELRequest.LDCMode = 1;
                            MyOpcFENREVELRequest.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            MyOpcFENREVELRequest.Version = 1;
                        }
                        // The same rule as the single write applies: only local calls to a 311+
                        // service use the packed configuration command.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            MyOpcFENREVELRequest.CommandNumber = Function_EnumIndex.f_Configuration_Set_Parameter_Values;
                            // Packed with the same inputs as the single write's local 311+ body.
                            baseRequest = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), opcWCF.BaseInstanceID(), baseRequest);
                        }
                        else
                        {
                            MyOpcFENREVELRequest.CommandNumber = Function_EnumIndex.f_Set_Parameter_Values;
                        }
                        MyOpcFENREVELRequest.DataAsBytes = baseRequest;
                        ProtoBuf.Serializer.Serialize(FlatOPCPacket, MyOpcFENREVELRequest);
                        Byte[] NewPacket = FlatOPCPacket.ToArray();
                        // The reply is read with no unpack step, as for the single write.
                        Stream RetStringRaw = new System.IO.MemoryStream(opcWCF.SecureFENREVELProtobuf(NewPacket, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
                        RetKeys = ProtoBuf.Serializer.Deserialize<string[]>(RetStringRaw);
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The older cloud call sends the whole Parameters and Values arrays inside
                        // the inner array, after version, user and password and before the group.
                        RetKeys = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetAlarmDB_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Parameters, Values, Group } })));
                    }
                    else
                    {
                        // The local older call differs only in its shorter header of a single 1.
                        RetKeys = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetAlarmDB_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Parameters, Values, Group } })));
                    }

                    // The result is interpreted just as for the single write, so 0 means the
                    // service answered with an error and ErrorString holds its text.
                    if (RetKeys == null)
                    {
                        // A null reply leaves Success false and returns 0 with this message.
                        ErrorString = "Error updating Alarm Logging Group Parmaeters";
                    }
                    else if (RetKeys[0] == "Success")
                    {
                        Success = true;
                    }
                    else
                    {
                        // The second element becomes the error text, and the method returns 0.
                        ErrorString = RetKeys[1];
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    // Below version 60 nothing is sent, and -1 is returned with the connection
                    // kept.
                    return -1;
                }

                if (Success)
                {
                    return 1;
                }
                return 0;
            }
            catch (Exception ex)
            {
                // The cached version and the connection for this node are cleared, so the next
                // call reconnects. A failure while removing the connection is ignored so the
                // original message is still reported.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception)
                { }

                // The message has the fixed prefix, a line break and then the exception text.
                ErrorString = "Error updating Alarm Logging Group Parmaeters\r\n" + "Exception: " + ex.Message;
                // -1 is shared with the unreachable case, so only ErrorString shows which one
                // occurred.
                return -1;
            }
        }
    }
}
