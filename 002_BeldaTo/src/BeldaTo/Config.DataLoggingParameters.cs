/*
 * Reads and writes data logging settings on a remote service: the list of parameter types, one
 * parameter value or all values of a group, setting a value, and adding a field. Each private
 * worker gets a channel from GetOPCWCF. It then reads m_LastWelreZoVersion to choose between a
 * protobuf request (a FENREVELPacket, sent through SecureFENREVELProtobuf) and an older
 * object-array request (serialized with ClassByteConvert, sent through SecureWelreZo). A non-empty
 * remote host name turns either request into its LDC form. On any exception a worker sets the
 * shared version to 0 and removes the node's cached channel from m_colOPCWCF. The public overloads
 * only fill in defaults and delegate.
 */
using System;
using System.ComponentModel;
using System.IO;
using ProtoBuf;



namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Public entry point. A blank node becomes "localhost". Any failure shows up only as an
        /// empty array, because this method has no error string.
        /// </summary>
        [Description("The GetDataLoggingParameterStrings Function returns an array of Strings containing all property types available for each Data Logging Group.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of property types for all possible Parameters for a Data Logging Group.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetDataLoggingParameterStrings(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            return localGetDataLoggingParameterStrings(NetworkNode, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Unlike the value getters below, this method has no version-128 gate. It only needs a
        /// non-null channel. Every failure path returns the same empty array, so callers never get
        /// null.
        /// </summary>
        private string[] localGetDataLoggingParameterStrings(string NetworkNode, string RemoteSCADAHostingName)
        {
            // Also returned when the channel is null or the reply deserializes to null.
            string[] theReturn = new string[] {}; //return Empty string array if service not accessible
            string[] configOPCState = null;
            // Repeats the default so that a direct call with a blank node still resolves to
            // localhost.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }

            IOPCWCF FeaturesWCF = null;
            try
            {
                // The channel is looked up per node and remote host. Its version and protobuf
                // support decide the branch below.
                FeaturesWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName); //Get the WCF for the network node for all cases
                // A null channel skips both requests, leaves configOPCState null, and ends in the
                // empty array at the null check below.
                if (FeaturesWCF != null)
                {
                    // Both conditions are required, so a service that reports version 300 or more
                    // but declines protobuf still gets the old request. With && the UseProtobuf
                    // call is not made when the version is below 300.
                    if (m_LastWelreZoVersion >= 300 && FeaturesWCF.UseProtobuf())
                    {
                        //start new protobuf procedure
                        MemoryStream strm = new MemoryStream();
                        // This request has no parameters, so the packet carries only routing
                        // fields and a command number, with no DataAsBytes.
                        FENREVELPacket thePacket = new FENREVELPacket();
                        // A remote host sets the LDC version, the SecureFENREVELPacket mode and
                        // the host name. A local call sets only LocalVersion.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = (int)DAEnums.FENREVELPacketVersion.LDCVersion;
                            thePacket.LDCMode = (int)DAEnums.LDCMode.SecureFENREVELPacket;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = (int)DAEnums.FENREVELPacketVersion.LocalVersion;
                        }
                        
                        // Command 163 is the number this request uses; the other methods here send
                        // 164, 165, 158 or 1158. Each number is paired with the reply type its
                        // method deserializes.
                        thePacket.CommandNumber = 163;
                        
                        // The packet is serialized whole, and the bytes go out together with the
                        // current user and encrypted password.
                        Serializer.Serialize(strm, thePacket);
                        byte[] strMSG = strm.ToArray();
                        // The last argument is true only for a remote host. The reply is read
                        // directly as a protobuf string array, with no ConfigUnPack step, unlike
                        // the 164 and 165 replies.
                        configOPCState = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(FeaturesWCF.SecureFENREVELProtobuf(strMSG, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        // The old remote form is six elements: version, mode, host, an empty
                        // string, the command name and the parameter array. The local form drops
                        // the middle three.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            //start old system
                            object[] theCommand = new object[] {
                                        (int)DAEnums.FENREVELPacketVersion.LDCVersion,  // Start Remote Packet
                                        (int)DAEnums.LDCMode.SecureFENREVELPacket,  //Do Not subpacket this command
                                        RemoteSCADAHostingName,
                                        "",
                                        "GetDB_ParameterType_Strings",  //command
                                        new object[] { (int)DAEnums.SOSFeaturesVersion.okFeaturesVersion }    //Params
                            };
                            // The cast to string[] throws if the service replies with any other
                            // type, and the catch block then returns the empty array.
                            configOPCState = (string[])ClassByteConvert.FromByte(FeaturesWCF.SecureWelreZo(ClassByteConvert.ToByte(theCommand)));
                        }
                        else
                        {
                            object[] theCommand = new object[] {
                                (int)DAEnums.FENREVELPacketVersion.LocalVersion,
                                "GetDB_ParameterType_Strings",  //command
                                new object[] { (int)DAEnums.SOSFeaturesVersion.okFeaturesVersion }    //Params
                            };
                            // Same call as the remote branch. Only the shape of the command array
                            // differs.
                            configOPCState = (string[])ClassByteConvert.FromByte(FeaturesWCF.SecureWelreZo(ClassByteConvert.ToByte(theCommand)));
                        }
                    }
                  
                }
                // A null reply is turned into the empty array, so callers can index the result
                // length without a null check.
                if (configOPCState == null) { return theReturn; }
                return configOPCState;
            }
            catch (Exception)
            {
                // Setting the version to 0 makes the other methods' version checks fail until the
                // version is set again. Dropping the cached channel means the next GetOPCWCF call
                // for this node cannot reuse it.
                m_LastWelreZoVersion = 0;
                try
                {
                    // Any exception from this removal is swallowed, so the method still returns
                    // the empty array rather than throwing.
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                return theReturn;   //Return Empty string array if loading state throws exception
            }
        }

        /// <summary>
        /// Always uses localhost and no remote host. The error string lives only in this method, so
        /// the caller sees only the returned object.
        /// </summary>
        [Description("The GetDataLogging_Parameter_Value Function returns an object value for the Data Logging Group and Parameter specified.\rReturns nothing if service is not reachable.\rParameter is a String of the Parameter Type desired of the Data Logging Group.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetDataLogging_Parameter_Value(string Parameter, string Group)
        {
            // Discarded after the call, because this overload gives the caller no way to read it.
            string ErrorString = "Success";
            return localGetDataLogging_Parameter_Value(Parameter, Group, "localhost", ref ErrorString, "");
        }

        [Description("The GetDataLogging_Parameter_Value Function returns an object value for the Data Logging Group and Parameter specified.\rReturns nothing if service is not reachable.\rParameter is a String of the Parameter Type desired of the Data Logging Group.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetDataLogging_Parameter_Value(string Parameter, string Group, string NetworkNode)
        {
            // A blank node falls back to localhost. The error text is still hidden from the
            // caller.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            return localGetDataLogging_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetDataLogging_Parameter_Value Function returns an object value for the Data Logging Group and Parameter specified.\rReturns nothing if service is not reachable.\rParameter is a String of the Parameter Type desired of the Data Logging Group.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetDataLogging_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString)
        {
            // The error text reaches the caller through ref. The local method sets it to Success
            // itself before any work, so the value passed in never survives the call.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localGetDataLogging_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetDataLogging_Parameter_Value Function returns an object value for the Data Logging Group and Parameter specified.\rReturns nothing if service is not reachable.\rParameter is a String of the Parameter Type desired of the Data Logging Group.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetDataLogging_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The full overload. A non-empty RemoteSCADAHostingName routes the request through the
            // LDC packet form.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localGetDataLogging_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns null with ErrorString set on any failure, and an empty string when the service
        /// reports Success with no value. A TimeSpan comes back as its string form. Any other value
        /// is returned as the service sent it.
        /// </summary>
        private object localGetDataLogging_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF FeaturesWCF = null;
            object theReturn = null;
            // ErrorString is reset first, so only errors found in this call are reported.
            ErrorString = "Success";

            try
            {
                // The channel is not null-checked here. Any call on a null channel throws and ends
                // in the catch block, with the node's cache entry removed.
                FeaturesWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName); //Get the WCF for the network node for all cases
                // Services below version 128 are refused outright, with "Unable to access service"
                // and null.
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && FeaturesWCF.UseProtobuf())
                    {
                        //start new protobuf procedure
                        MemoryStream strm = new MemoryStream();
                        // The request is framed twice. This inner message holds the parameter and
                        // group, and the outer FENREVELPacket below carries its bytes.
                        Get_Parameter_Value theParams = new Get_Parameter_Value();
                        theParams.Version = 1;
                        // Credentials inside the message depend on the version. Below 311 they are
                        // the user and encrypted password. At 311 or more with a remote host, the
                        // user name is empty and the password field holds ComputeABAsString of the
                        // two. At 311 or more locally, neither field is set. Example: version 305
                        // includes the credentials; version 320 locally does not.
                        if (m_LastWelreZoVersion < 311)
                        {
                            theParams.UserName = theUser();
                            theParams.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theParams.UserName = "";
                            theParams.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        theParams.ParameterName = Parameter;
                        theParams.GroupName = Group;
                        // Serializing the inner message first lets its bytes be dropped into
                        // DataAsBytes as an opaque payload.
                        Serializer.Serialize(strm, theParams);
                        byte[] params64 = strm.ToArray();
                        //put in standard FENREVELPacket
                        MemoryStream strm64 = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        // Same routing choice as the other protobuf requests: LDC fields for a
                        // remote host, LocalVersion otherwise.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = (int)DAEnums.FENREVELPacketVersion.LDCVersion;
                            thePacket.LDCMode = (int)DAEnums.LDCMode.SecureFENREVELPacket;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = (int)DAEnums.FENREVELPacketVersion.LocalVersion;
                        }
                        // Command 164 with an inner Get_Parameter_Value payload. The reply is read
                        // as Result_FENREVELValue below.
                        thePacket.CommandNumber = 164;
                        thePacket.DataAsBytes = params64;
                        Serializer.Serialize(strm64, thePacket);
                        byte[] parentPacket = strm64.ToArray();
                        // Credentials are passed again at the transport level, on every version,
                        // besides whatever the inner message holds.
                        byte[] resByte = FeaturesWCF.SecureFENREVELProtobuf(parentPacket, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName));
                        // From version 311 on, the reply arrives packed and must be unpacked
                        // before it can be deserialized. The second key is ComputeABAsString for a
                        // remote host, or the channel's BaseInstanceID for a local one.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } else
                            {
                                instanceID = FeaturesWCF.BaseInstanceID();
                            }
                            try
                            {
                                // The first key is always ComputeABAsString of the current user
                                // and encrypted password, so a change in either between request
                                // and reply would break the unpacking.
                                resByte = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, resByte);
                            } catch (Exception)
                            {
                                // An unpack failure is handled here, so unlike other exceptions it
                                // neither resets the version nor drops the cached channel.
                                ErrorString = "Network Error";
                                return null;
                            }
                        }
                        // The status field is compared exactly against "Success". Any other text,
                        // including a different case, takes the error branch.
                        Result_FENREVELValue result1 = Serializer.Deserialize<Result_FENREVELValue>(new MemoryStream(resByte));
                        if (result1.Result == "Success")
                        {
                            // GetValue turns the wrapped FENREVEL value back into a plain object
                            // for the conversions at the end of the method.
                            theReturn = result1.FENREVELValue.GetValue();
                        }
                        else
                        {
                            // The server's own error text is passed through. The early return
                            // skips the empty-string and TimeSpan conversions.
                            ErrorString = result1.ErrorString;
                            return null;
                        }
                    }
                    else
                    {
                        //Start old method
                        object[] configOPCState = null;
                        // The old request sends the features version, user, encrypted password,
                        // parameter and group as positional parameters. The reply is an object
                        // array whose element 0 is the status and element 1 is the value or error
                        // text.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            object[] theCommand = new object[] {
                                        (int)DAEnums.FENREVELPacketVersion.LDCVersion,  // Start Remote Packet
                                        (int)DAEnums.LDCMode.SecureFENREVELPacket,  //Do Not subpacket this command
                                        RemoteSCADAHostingName,
                                        "",
                                        "SecureGetDB_Parameter_Value",  //command
                                        new object[] { (int)DAEnums.SOSFeaturesVersion.okFeaturesVersion, theUser() , theEncryptedPassword(), Parameter, Group }    //Params
                            };
                            configOPCState = (Object[])ClassByteConvert.FromByte(FeaturesWCF.SecureWelreZo(ClassByteConvert.ToByte(theCommand)));
                        }
                        else
                        {
                            object[] theCommand = new object[] {
                                (int)DAEnums.FENREVELPacketVersion.LocalVersion,
                                "SecureGetDB_Parameter_Value",  //command
                            new object[] { (int)DAEnums.SOSFeaturesVersion.okFeaturesVersion, theUser() , theEncryptedPassword(), Parameter, Group }    //Params
                        };
                            configOPCState = (Object[])ClassByteConvert.FromByte(FeaturesWCF.SecureWelreZo(ClassByteConvert.ToByte(theCommand)));
                        }
                        // A null reply sets the error but leaves theReturn null, so the method
                        // continues and returns an empty string. Callers must check ErrorString
                        // rather than the returned value here.
                        if (configOPCState == null) { ErrorString = "Error obtaining Data Logging Parameter"; }
                        else
                        {
                            // Convert.ToString lets element 0 be any type. A reply with fewer than
                            // two elements throws on index 1 and is handled by the catch block.
                            if (System.Convert.ToString(configOPCState[0]) == "Success")
                            {
                                theReturn = configOPCState[1];
                            }
                            else
                            {
                                // The error text is taken from element 1. theReturn stays null and
                                // becomes an empty string below.
                                ErrorString = System.Convert.ToString(configOPCState[1]); //return error
                            }
                        }
                    }
                }
                else
                {
                    // No request is sent when the version gate fails.
                    ErrorString = "Unable to access service";  //Return nothing if published Version is not available.
                    return null; //returns nothing.
                }
                // Null becomes "" so a successful read never returns null. The TimeSpan check
                // compares exact types, so a value of one hour thirty minutes returns "01:30:00".
                if (theReturn == null) { theReturn = ""; }
                else if (theReturn.GetType() == typeof(TimeSpan))
                {
                    TimeSpan theTS = (TimeSpan)theReturn;
                    return theTS.ToString();
                }
                return theReturn;  //Return the object set in the group parameter
            }
            catch (Exception notUsed)
            {
                // Same recovery as the other methods: version to 0 and the node's cached channel
                // removed before the error is reported.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                // The exception message is appended after a CR LF pair, so ErrorString can hold
                // two lines.
                ErrorString = "Error obtaining Data Logging Parameter\r\nException: " + notUsed.Message;
                return null;   //Return nothing if accessing state throws exception
            }
        }

        /// <summary>
        /// Localhost only, and no error text for the caller. An empty result cannot be told apart
        /// from a failure.
        /// </summary>
        [Description("The GetDataLogging_Parameter_Values Function returns an array of object values for the Data Logging Group specified.\rThe order of the array corresponds with the GetDataLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetDataLogging_Parameter_Values(string Group)
        {
            string ErrorString = "Success";
            return localGetDataLogging_Parameter_Values(Group, "localhost", ref ErrorString, "");
        }

        [Description("The GetDataLogging_Parameter_Values Function returns an array of object values for the Data Logging Group specified.\rThe order of the array corresponds with the GetDataLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetDataLogging_Parameter_Values(string Group, string NetworkNode)
        {
            // A blank node falls back to localhost. The error text stays local.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            return localGetDataLogging_Parameter_Values(Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetDataLogging_Parameter_Values Function returns an array of object values for the Data Logging Group specified.\rThe order of the array corresponds with the GetDataLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetDataLogging_Parameter_Values(string Group, string NetworkNode, ref string ErrorString)
        {
            // ErrorString is exposed through ref, but the local method resets it to Success before
            // doing any work.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localGetDataLogging_Parameter_Values(Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetDataLogging_Parameter_Values Function returns an array of object values for the Data Logging Group specified.\rThe order of the array corresponds with the GetDataLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetDataLogging_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The full overload, passing the remote host through unchanged.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localGetDataLogging_Parameter_Values(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Follows the single-value method, but uses command 165 and Get_Parameter_Values, and
        /// builds an object array. Elements are then normalized in place: null becomes "" and a
        /// TimeSpan becomes its string. Every failure returns a zero-length array, never null.
        /// </summary>
        private object[] localGetDataLogging_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The one instance returned on every failure or empty outcome in this method.
            object[] emptyArray = new object[0]; //return Empty string array if service not accessible
            object[] configOPCState = null;
            int ctr = 0;
            string strTime = null;
            // Only a holder for the TimeSpan conversion in the loop below; the initial zero value
            // is always overwritten before use.
            TimeSpan theTS = new TimeSpan();
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF FeaturesWCF = null;
            ErrorString = "Success";

            try
            {
                FeaturesWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName); //Get the WCF for the network node for all cases
                // The same version-128 gate as the single-value read. Below it the empty array is
                // returned with "Unable to access service".
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && FeaturesWCF.UseProtobuf())
                    {
                        //start new protobuf procedure
                        MemoryStream strm = new MemoryStream();
                        Get_Parameter_Values theParams = new Get_Parameter_Values();
                        theParams.Version = 1;
                        // Same credential rule as the single-value request: plain below 311,
                        // ComputeABAsString for a remote host at 311 or more, none for a local
                        // host at 311 or more.
                        if (m_LastWelreZoVersion < 311)
                        {
                            theParams.UserName = theUser();
                            theParams.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theParams.UserName = "";
                            theParams.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        theParams.GroupName = Group;
                        // Sent as the string "1" on every call. It is a field of the inner message
                        // that only this request sets.
                        theParams.ConvertPropertiesVersion = "1";
                        Serializer.Serialize(strm, theParams);
                        byte[] params64 = strm.ToArray();
                        //put in standard FENREVELPacket
                        MemoryStream strm64 = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = (int)DAEnums.FENREVELPacketVersion.LDCVersion;
                            thePacket.LDCMode = (int)DAEnums.LDCMode.SecureFENREVELPacket;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = (int)DAEnums.FENREVELPacketVersion.LocalVersion;
                        }
                        // Command 165 pairs with the Result_FENREVELValues reply read below.
                        thePacket.CommandNumber = 165;
                        thePacket.DataAsBytes = params64;
                        Serializer.Serialize(strm64, thePacket);
                        byte[] parentPacket = strm64.ToArray();
                        byte[] resByte = FeaturesWCF.SecureFENREVELProtobuf(parentPacket, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName));
                        // From version 311 on, the reply must be unpacked first, with the same key
                        // choice as the single-value read: ComputeABAsString for a remote host,
                        // BaseInstanceID for a local one.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } else
                            {
                                instanceID = FeaturesWCF.BaseInstanceID();
                            }
                            try
                            {
                                resByte = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, resByte);
                            } catch (Exception)
                            {
                                // Handled here without resetting the version or dropping the
                                // channel, unlike failures that reach the outer catch.
                                ErrorString = "Network Error";
                                return emptyArray;
                            }

                        }
                        Result_FENREVELValues results = Serializer.Deserialize<Result_FENREVELValues>(new MemoryStream(resByte));
                        if (results.Result == "Success")
                        {
                            // The array length follows the server's value count. A count of zero
                            // gives a zero-length array, which ends up as emptyArray at the length
                            // check below.
                            configOPCState = new object[results.FENREVELValues.Length];
                            for (int i = 0; i < results.FENREVELValues.Length; i++)
                            {
                                // Each wrapped value is unwrapped in order, so position i matches
                                // the server's i-th value.
                                configOPCState[i] = results.FENREVELValues[i].GetValue();
                            }
                        }
                        else
                        {
                            // The early return skips normalization and hands back the shared empty
                            // array.
                            ErrorString = results.ErrorString;
                            return emptyArray;
                        }
                    }
                    else
                    {
                        //start old system
                        object[] theValues = null;
                        // In the old reply, element 0 is the status and element 1 is itself an
                        // object array of the values.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            object[] theCommand = new object[] {
                                        (int)DAEnums.FENREVELPacketVersion.LDCVersion,  // Start Remote Packet
                                        (int)DAEnums.LDCMode.SecureFENREVELPacket,  //Do Not subpacket this command
                                        RemoteSCADAHostingName,
                                        "",
                                        "SecureGetDB_Parameter_Values",  //command
                                        new object[] { (int)DAEnums.SOSFeaturesVersion.okFeaturesVersion, theUser(), theEncryptedPassword(), Group }    //Params
                                    };
                            // The cast to Object[] throws on any other reply type and lands in the
                            // catch block.
                            theValues = (Object[])ClassByteConvert.FromByte(FeaturesWCF.SecureWelreZo(ClassByteConvert.ToByte(theCommand)));
                        }
                        else
                        {
                            object[] theCommand = new object[] {
                                (int)DAEnums.FENREVELPacketVersion.LocalVersion,
                                "SecureGetDB_Parameter_Values",  //command
                                new object[] { (int)DAEnums.SOSFeaturesVersion.okFeaturesVersion, theUser(), theEncryptedPassword(), Group }    //Params
                            };
                            theValues = (Object[])ClassByteConvert.FromByte(FeaturesWCF.SecureWelreZo(ClassByteConvert.ToByte(theCommand)));
                        }
                        // A null reply leaves configOPCState null, so the method returns
                        // emptyArray with this error text.
                        if (theValues == null) { ErrorString = "Error returning Data Logging Group Parameters"; }
                        else
                        {
                            if (System.Convert.ToString(theValues[0]) == "Success")
                            {
                                // The inner array is cast and used directly, so the loop below
                                // rewrites the deserialized reply's own elements.
                                configOPCState = (Object[])theValues[1];
                            }
                            else
                            {
                                ErrorString = System.Convert.ToString(theValues[1]); //return error
                            }
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";  //Return nothing if published Version is not available.
                    return emptyArray; //returns empty array.
                }
                // ctr follows the foreach position so elements can be replaced by index. Writing
                // to array elements during foreach is allowed, since the length does not change.
                ctr = 0;
                if (configOPCState == null)
                {
                    return emptyArray;
                }
                else
                {
                    foreach (Object item in configOPCState)
                    {
                        // Example: a reply of [5, null, a TimeSpan of ten seconds] becomes [5, "",
                        // "00:00:10"]. Other types are left untouched.
                        if (item != null)
                        {
                            // An exact type check. Only boxed TimeSpan values are converted.
                            if (item.GetType() == typeof(TimeSpan))
                            {
                                theTS = (TimeSpan)item;
                                strTime = System.Convert.ToString(theTS.ToString());
                                configOPCState[ctr] = strTime;
                            }
                        }
                        else
                        {
                            // Null elements become empty strings, so callers can index every
                            // position without a null check.
                            configOPCState[ctr] = "";
                        }
                        ctr = ctr + 1;
                    }
                    // A zero-length result is replaced by emptyArray, so every empty outcome
                    // returns the same instance.
                    if (configOPCState.GetLength(0) > 0)
                    {
                        return configOPCState;  //Return the object array set in the group parameter if not all empty string
                    } else
                    {
                        return emptyArray;
                    }
                }
            }
            catch (Exception notUsed1)
            {
                // Same recovery as the other methods before the empty array is returned.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                // As in the single-value read, the exception message follows a CR LF pair.
                ErrorString = "Error returning Data Logging Group Parameters\r\nException: " + notUsed1.Message;
                return emptyArray;   //Return nothing if accessing state throws exception
            }
        }

        /// <summary>
        /// Localhost only. The caller gets just the -1, 0 or 1 code, without the error text.
        /// </summary>
        [Description("The SetDataLogging_Parameter_Value Function sets an object value for the Data Logging Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Data Logging Group.\rValue is the desired value to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetDataLogging_Parameter_Value(string Parameter, object Value, string Group)
        {
            string ErrorString = "Success";
            return localSetDataLogging_Parameter_Value(Parameter, Value, Group, "localhost", ref ErrorString, "");
        }

        [Description("The SetDataLogging_Parameter_Value Function sets an object value for the Data Logging Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Data Logging Group.\rValue is the desired value to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetDataLogging_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode)
        {
            // A blank node falls back to localhost. The error text is discarded.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            return localSetDataLogging_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The SetDataLogging_Parameter_Value Function sets an object value for the Data Logging Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Data Logging Group.\rValue is the desired value to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetDataLogging_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString)
        {
            // ErrorString is exposed through ref, but the local method sets it to Success before
            // doing any work.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localSetDataLogging_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, "");
        }

        [Description("The SetDataLogging_Parameter_Value Function sets an object value for the Data Logging Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Data Logging Group.\rValue is the desired value to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetDataLogging_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The full overload, passing the remote host through so the packet can be routed to
            // it.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localSetDataLogging_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns -1 when the version gate fails or an exception is thrown, 0 when the reply is
        /// null or reports anything other than Success, and 1 on success. ErrorString carries the
        /// reason in both failure cases.
        /// </summary>
        private int localSetDataLogging_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF FeaturesWCF = null;
            ErrorString = "Success";

            try
            {
                // Starts false, so any path that does not reach a Success reply ends in return
                // code 0.
                bool theRes = false;
                FeaturesWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName); //Get the WCF for the network node for all cases
                if (m_LastWelreZoVersion >= 128)
                {
                    // Both request paths store their reply here as a string array: element 0 is
                    // the status and element 1 is the error text. One check below handles them
                    // both.
                    string[] theResult = null;
                    if (m_LastWelreZoVersion >= 300 && FeaturesWCF.UseProtobuf())
                    {
                        //start new protobuf procedure
                        MemoryStream strm = new MemoryStream();
                        Set_Parameter_Value theParams = new Set_Parameter_Value();
                        theParams.Version = 1;
                        // Same credential rule as the reads: plain below 311, ComputeABAsString
                        // with an empty user for a remote host at 311 or more, neither field for a
                        // local host at 311 or more.
                        if (m_LastWelreZoVersion < 311)
                        {
                            theParams.UserName = theUser();
                            theParams.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theParams.UserName = "";
                            theParams.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        theParams.ParameterName = Parameter;
                        theParams.GroupName = Group;
                        // The value is wrapped in FENREVEL_Value so protobuf can carry any object
                        // type. The old path sends the raw object instead.
                        theParams.FENREVELValue = new FENREVEL_Value(Value);
                        // The inner message, including the wrapped value, is serialized before the
                        // outer packet is built.
                        Serializer.Serialize(strm, theParams);
                        byte[] params64 = strm.ToArray();
                        //put in standard FENREVELPacket
                        MemoryStream strm64 = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = (int)DAEnums.FENREVELPacketVersion.LDCVersion;
                            thePacket.LDCMode = (int)DAEnums.LDCMode.SecureFENREVELPacket;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = (int)DAEnums.FENREVELPacketVersion.LocalVersion;
                        }
                        // At version 311 or more on a local host, the inner bytes are packed with
                        // ConfigPack and sent as command 1158. Otherwise they go out unpacked as
                        // 158. Example: version 315 local gives 1158; version 315 remote, or 305
                        // local, gives 158.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.CommandNumber = 1158;
                            // Packing uses ComputeABAsString as the first key and the channel's
                            // BaseInstanceID as the second. This happens before DataAsBytes is
                            // set, so the packed bytes are what gets sent.
                            params64 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), FeaturesWCF.BaseInstanceID(), params64);
                        } else
                        {
                            thePacket.CommandNumber = 158;
                        }
                        thePacket.DataAsBytes = params64;
                        Serializer.Serialize(strm64, thePacket);
                        byte[] parentPacket = strm64.ToArray();
                        // The reply is read directly as a string array. Unlike the 164 and 165
                        // replies, no unpack step is applied on any version.
                        theResult = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(FeaturesWCF.SecureFENREVELProtobuf(parentPacket, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        //Start old method
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The old request sends the raw Value among the positional parameters,
                            // so it must be a type ClassByteConvert can serialize.
                            object[] theCommand = new object[] {
                                        (int)DAEnums.FENREVELPacketVersion.LDCVersion,  // Start Remote Packet
                                        (int)DAEnums.LDCMode.SecureFENREVELPacket,  //Do Not subpacket this command
                                        RemoteSCADAHostingName,
                                        "",
                                        "SecureSetDB_Parameter_Value",  //command
                                        new object[] { (int)DAEnums.SOSFeaturesVersion.okFeaturesVersion, theUser(), theEncryptedPassword(), Parameter, Value, Group }    //Params
                                    };
                            // The cast to string[] throws on any other reply type and yields -1
                            // from the catch block.
                            theResult = (string[])ClassByteConvert.FromByte(FeaturesWCF.SecureWelreZo(ClassByteConvert.ToByte(theCommand)));
                        }
                        else
                        {
                            object[] theCommand = new object[] {
                                (int)DAEnums.FENREVELPacketVersion.LocalVersion,
                                "SecureSetDB_Parameter_Value", //command
                                new object[] { (int)DAEnums.SOSFeaturesVersion.okFeaturesVersion, theUser(), theEncryptedPassword(), Parameter, Value, Group }    //Params
                            };
                            theResult = (string[])ClassByteConvert.FromByte(FeaturesWCF.SecureWelreZo(ClassByteConvert.ToByte(theCommand)));
                        }
                    }
                    // Checked in order: a null reply, then element 0. A failure reply with only
                    // one element throws on index 1 and returns -1 instead of 0.
                    if (theResult == null) { ErrorString = "Error updating Data Logging Group Parmeter"; }
                    else if (theResult[0] == "Success")
                    {
                        theRes = true;
                    }
                    else
                    {
                        // The server's error text is passed through, and theRes stays false, so
                        // the method returns 0.
                        ErrorString = theResult[1];
                        //return error
                    }
                }
                else
                {
                    // No request is sent below version 128.
                    ErrorString = "Unable to access service";  //Return nothing if published Version is not available.
                    return -1; //returns -1.
                }
                if (theRes)
                {
                    return 1; //return success
                } else
                {
                    return 0; //returns error
                }

            }
            catch (Exception notUsed)
            {
                // An exception resets the shared version, removes the node's cached channel and
                // returns -1, unlike the 0 returned for a server-reported failure.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                // The exception message follows a CR LF pair after the fixed text.
                ErrorString = "Error updating Data Logging Group Parmeter\r\nException: " + notUsed.Message;
                return -1;   //Return -1 if sending config throws exception
            }
        }

        /// <summary>
        /// Localhost and no remote host. The error text stays local, so only the return code
        /// reaches the caller.
        /// </summary>
        [Description("The AddDataLoggingField Function adds just one field to an existing Data Logging Group specified that is a wide table format.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rFieldName is the field name to add to the logging group.\rTagName is the tag name to assign to the field.\rDataType is a string of the field data type.\rStringLength is the length of the string field if the data type is a string.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingField(string FieldName, string TagName, string DataType, int StringLength, string Group)
        {
            // Discarded after the call.
            string ErrorString = "Success";
            return localAddDataLoggingField(FieldName, TagName, DataType, StringLength, Group, "localhost", ref ErrorString, "");
        }

        [Description("The AddDataLoggingField Function adds just one field to an existing Data Logging Group specified that is a wide table format.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rFieldName is the field name to add to the logging group.\rTagName is the tag name to assign to the field.\rDataType is a string of the field data type.\rStringLength is the length of the string field if the data type is a string.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingField(string FieldName, string TagName, string DataType, int StringLength, string Group, string NetworkNode)
        {
            // A blank node falls back to localhost. StringLength and DataType are passed through
            // unchanged.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            return localAddDataLoggingField(FieldName, TagName, DataType, StringLength, Group, NetworkNode, ref ErrorString, "");
        }

    }
}
