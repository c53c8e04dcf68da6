/*
 * Reads and writes tag parameter values on a FENREVEL service, either directly on a network node
 * or relayed through a named cloud host, and forwards a request to save the tag configuration.
 * Each public overload fills in defaults (localhost for a blank node, an empty reference group, an
 * empty cloud host, "Success" as error text) and hands off to one private worker per operation.
 * The workers get a connection from GetOPCWCF and branch on the shared m_LastWelreZoVersion field:
 * a protobuf request wrapped in a FENREVELPacket when the version is 300 or more and the
 * connection reports protobuf support, otherwise a positional object array sent through
 * SecureWelreZo. Any exception resets that field to 0 and removes the node's entry from
 * m_colOPCWCF, so the next call builds a new connection. Reads return an empty array on failure,
 * while setters return 1 on success, 0 when the reply was not a success, and -1 when the version
 * is too low or an exception occurred.
 */
using System;
using System.ComponentModel;
using Newtonsoft.Json;
namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Read overload without error output or cloud host; the empty string passed as the last
        /// argument keeps every branch of the worker on the direct, non-relayed route.
        /// </summary>
        [Description("The GetTag_Parameter_Values Function returns an array of object values for the Tag.Parameter specified.\rThe order of the array corresponds with the GetParameter_Property_Strings Function order.\rReturns empty array if service is not reachable.\rParameter is a String of the Parameter Type desired of the Tag.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTag_Parameter_Values(string Parameter, string TagName, string ReferenceGroup, string NetworkNode)
        {

            // A null or empty node becomes localhost here, so the node name handed to GetOPCWCF
            // and later to m_colOPCWCF.Remove is never blank.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // This overload has no error output, so failures can only be seen as an empty array.
            string argErrorString = "Success";
            // The worker's result is passed straight through, so an empty array here covers both a
            // failure and a protobuf reply that held no values.
            return localGetTag_Parameter_Values(Parameter, TagName, ReferenceGroup, NetworkNode, ref argErrorString, "");
        }

        /// <summary>
        /// Read overload that reports the outcome through ErrorString but still goes direct, since
        /// the cloud host is passed as an empty string.
        /// </summary>
        [Description("The GetTag_Parameter_Values Function returns an array of object values for the Tag.Parameter specified.\rThe order of the array corresponds with the GetParameter_Property_Strings Function order.\rReturns empty array if service is not reachable.\rParameter is a String of the Parameter Type desired of the Tag.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTag_Parameter_Values(string Parameter, string TagName, string ReferenceGroup, string NetworkNode, ref string ErrorString)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // A caller's non-empty error text is passed on but then overwritten inside, so its
            // input value never affects the result.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetTag_Parameter_Values(Parameter, TagName, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full read overload; a non-empty RemoteSCADAHostingName switches the worker to the
        /// relayed packet form and the cloud credential handling.
        /// </summary>
        [Description("The GetTag_Parameter_Values Function returns an array of object values for the Tag.Parameter specified.\rThe order of the array corresponds with the GetParameter_Property_Strings Function order.\rReturns empty array if service is not reachable.\rParameter is a String of the Parameter Type desired of the Tag.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTag_Parameter_Values(string Parameter, string TagName, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetTag_Parameter_Values(Parameter, TagName, ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Shared worker for every read overload. It returns the value array on success and
        /// EmptyResult otherwise, with ErrorString carrying the reason. A caller can see three
        /// outcomes: values with Success, an empty array with Success when a protobuf reply held no
        /// values, or an empty array with an error message.
        /// </summary>
        private object[] localGetTag_Parameter_Values(string Parameter, string TagName, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // A fresh zero-length array returned on every failure path, so callers can test Length
            // rather than null.
            object[] EmptyResult = new object[0];
            // Filled only by the legacy branch; the protobuf branch returns before reaching the
            // length check further down.
            object[] theResults = null;

            // Repeated here so the worker does not depend on its callers having substituted the
            // default.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF WelreZoWCF = null;

            // The error text is reset here even though the public overloads may have set it, so a
            // caller's previous message never survives a call.
            ErrorString = "Success";

            // Everything that talks to the service sits in this try, so network, serialization and
            // cast failures all end in the catch below with the generic read error.
            try
            {
                // The version checks that follow read m_LastWelreZoVersion as it stands once this
                // call returns; it is a class field shared with the other operations, not a value
                // returned here.
                WelreZoWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Tag parameter reads need service version 128 or later; older services get
                // "Unable to access service" and an empty array. Versions 300 and up use the
                // protobuf path only when the connection reports protobuf support, otherwise they
                // fall back to the object-array format.
                if (m_LastWelreZoVersion >= 128)
                {

                    // UseProtobuf is asked only when the version is 300 or more, because && stops
                    // at the first false. Example: version 305 with UseProtobuf true takes this
                    // branch; 305 with false, or 250, sends the legacy object array.
                    if (m_LastWelreZoVersion >= 300 && WelreZoWCF.UseProtobuf() == true)
                    {
                        // The request body is serialized into its own stream first, then embedded
                        // as bytes inside the outer packet, which is serialized a second time.
                        System.IO.MemoryStream Msg_Requestmem = new System.IO.MemoryStream();
                        Get_Tag_Parameter_Value aRequest = new Get_Tag_Parameter_Value();
                        // Read requests send request version 2, while the set requests in this
                        // file send version 1.
                        aRequest.Version = 2;
                        // Below version 311 the credentials go inside the request. From 311 they
                        // are only placed there for cloud-relayed requests, as an empty user name
                        // with the computed value in the password field; direct requests leave
                        // both unset and rely on the packed transport.
                        if (m_LastWelreZoVersion < 311)
                        {
                            // Example: at version 310 both credentials go into the request whether
                            // or not a cloud host is given; at 311 a direct request leaves them
                            // unset.
                            aRequest.UserName = theUser();
                            aRequest.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                        {
                            // for LDC, we always send AB from config
                            aRequest.UserName = "";
                            aRequest.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // Names are copied as given, with no null or empty check before sending.
                        aRequest.ParameterName = Parameter;
                        aRequest.TagName = TagName;
                        aRequest.ReferenceGroup = ReferenceGroup;
                        ProtoBuf.Serializer.Serialize(Msg_Requestmem, aRequest);
                        // ToArray copies the stream's contents, so the embedded bytes do not
                        // depend on the stream afterwards.
                        byte[] Msg_RequestBytes = Msg_Requestmem.ToArray();
                        System.IO.MemoryStream Send_Messagemem = new System.IO.MemoryStream();

                        FENREVELPacket Send_Message = new FENREVELPacket();
                        // Cloud-relayed requests use packet version 2 with the relay mode flag and
                        // target host name; direct requests use packet version 1 with no host.
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                        {
                            Send_Message.Version = 2;
                            Send_Message.LDCMode = 1;
                            Send_Message.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            Send_Message.Version = 1;
                        }
                        Send_Message.CommandNumber = 60;
                        Send_Message.DataAsBytes = Msg_RequestBytes;
                        // Only these outer packet bytes go to the transport, and the credentials
                        // are passed alongside them as separate arguments.
                        ProtoBuf.Serializer.Serialize(Send_Messagemem, Send_Message);
                        byte[] Send_MessageBin = Send_Messagemem.ToArray();
                        // The last argument tells the transport whether the request is
                        // cloud-relayed.
                        byte[] resultbytes = WelreZoWCF.SecureFENREVELProtobuf(Send_MessageBin, theUser(), theEncryptedPassword(), string.IsNullOrEmpty(RemoteSCADAHostingName) == false);

                        // From version 311 the reply body is packed and must be unpacked before
                        // deserializing. Requests for this command are still sent unpacked under
                        // command 60, unlike the set methods, which pack the body and switch
                        // command number for direct connections.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // Chosen before unpacking so one ConfigUnPack call serves both routes.
                            string instanceID = "";
                            // A non-empty host selects the computed credential value; a null or
                            // empty host uses the connection's own base instance ID.
                            if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            else
                                instanceID = WelreZoWCF.BaseInstanceID();
                            try
                            {
                                // The key comes from the configured user and password on both
                                // routes; only the second argument differs, holding the same value
                                // for a cloud request and the service's base instance ID for a
                                // direct one. Replies that fail to unpack are reported as a
                                // network error with an empty array rather than thrown.
                                resultbytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, resultbytes);
                            }
                            catch (Exception)
                            {
                                // A Message has been decoded incorrectly!  Unable to send request so reply with network error.
                                ErrorString = "Network Error";
                                // Returning here skips the outer catch, so a reply that fails to
                                // unpack leaves the version and cached connection in place, unlike
                                // any other exception in this method.
                                return EmptyResult;
                            }
                        }
                        // Deserialization runs outside the inner try; a malformed reply that gets
                        // this far throws into the outer catch and resets the connection.
                        Result_FENREVELValues resultData  = ProtoBuf.Serializer.Deserialize<Result_FENREVELValues>(new System.IO.MemoryStream(resultbytes));

                        // Values are converted one by one from the wire wrapper into plain
                        // objects, in the same order the service sends them.
                        if (resultData.Result == "Success")
                        {
                            // A success reply with a null value list would throw here and fall
                            // into the outer catch, resetting the cached connection.
                            object[] values = new object[resultData.FENREVELValues.Length];
                            int cnt0 = 0;

                            // Runs from 0 to Length - 1, so a zero-length list yields an empty
                            // array returned with Success.
                            for (cnt0 = 0; cnt0 <= resultData.FENREVELValues.Length - 1; cnt0++)
                            {
                                values[cnt0] = resultData.FENREVELValues[cnt0].GetValue();
                            }

                            return values;
                        }
                        else
                        {
                            // The service's own error text is passed through unchanged and
                            // returned with the empty array.
                            ErrorString = resultData.ErrorString;
                            return EmptyResult;
                        }
                    }
                    else
                    {
                        // Holds the deserialized legacy reply; a null here is turned into an error
                        // by the check below.
                        object[] aResult = null;
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                        {
                            // Cloud requests in the legacy format carry a leading 2, 1, the host
                            // name and an empty string before the command name; direct requests
                            // carry only a leading 1.
                            object[] aRequest = new object[]{2, 1, RemoteSCADAHostingName, "", "SecureGetTag_Parameter_Values", new object[]
                            {
                                (m_LastWelreZoVersion >= 213) ? 2 : 1,
                                theUser(),
                                theEncryptedPassword(),
                                Parameter,
                                TagName,
                                ReferenceGroup
                            }
                            };
                            aResult = ClassByteConvert.FromByte(WelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(aRequest)));
                        }
                        else
                        {
                            // Direct legacy request: a leading 1, the command name, then the
                            // argument array. The inner array's first element is 2 from version
                            // 213 on and 1 below it; the rest follow the fixed order user,
                            // password, parameter, tag, group, the same as in the cloud form
                            // above.
                            object[] aRequest = new object[]{1, "SecureGetTag_Parameter_Values", new object[]
                            {
                                (m_LastWelreZoVersion >= 213) ? 2 : 1,
                                theUser(),
                                theEncryptedPassword(),
                                Parameter,
                                TagName,
                                ReferenceGroup
                            }
                            };
                            aResult = ClassByteConvert.FromByte(WelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(aRequest)));
                        }

                        // The legacy reply is a two-element array: "Success" and the value array,
                        // or an error code and message in the second slot.
                        if (aResult == null)
                        {
                            // A missing reply uses the same generic text as an empty value list
                            // and as an exception, so callers cannot tell these apart by
                            // ErrorString.
                            ErrorString = "Error obtaining Tag Parameters";
                            return EmptyResult;
                        }
                        else if (Convert.ToString(aResult[0]) == "Success")
                        {
                            // The second slot is cast to object[]; any other type throws
                            // InvalidCastException into the outer catch.
                            theResults = (object[])(aResult[1]);
                        }
                        else
                        {
                            // Convert.ToString turns a null message into an empty string, so
                            // ErrorString may be empty on this path.
                            ErrorString = Convert.ToString(aResult[1]);
                            return EmptyResult;
                        }
                    }

                    // A successful legacy reply with no values is still treated as an error. The
                    // protobuf path returns its values directly and skips this check, so an empty
                    // protobuf result comes back as an empty array with "Success".
                    if (theResults.GetLength(0) > 0)
                    {
                        return theResults;
                    }
                    else
                    {
                        ErrorString = "Error obtaining Tag Parameters";
                        return EmptyResult;
                    }
                }
                else
                {
                    // Reached when the version after connecting is below 128; no exception is
                    // involved, so the cached connection is kept.
                    ErrorString = "Unable to access service";
                    return EmptyResult;
                }
            }
            catch (Exception)
            {
                // Any exception resets the cached version to 0 and drops the cached connection for
                // this node, so the next call reconnects and probes the version again. If removal
                // itself throws, that is ignored so the caller still gets the error text and empty
                // result.
                m_LastWelreZoVersion = 0;
                try
                {
                    // Removal is keyed by the node name alone, dropping whatever entry is stored
                    // under that name.
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error obtaining Tag Parameters";
                return EmptyResult;
            }
        }

        /// <summary>
        /// Shortest set overload: the result code is the only feedback, since the error text stays
        /// in a local.
        /// </summary>
        [Description("The SetTag_Parameter_Value Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Tag.\rPropertyType is a String of the Property Type desired of the Parameter.\rValue is the desired value to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Value(string Parameter, string PropertyType, object Value, string TagName)
        {
            string argErrorString = "Success";
            // The shortest overloads always target localhost with an empty reference group and no
            // cloud host.
            return localSetTag_Parameter_Value(Parameter, PropertyType, Value, TagName, "", "localhost", ref argErrorString, "");
        }

        /// <summary>
        /// Adds the reference group but still targets localhost directly with no error output.
        /// </summary>
        [Description("The SetTag_Parameter_Value Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Tag.\rPropertyType is a String of the Property Type desired of the Parameter.\rValue is the desired value to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Value(string Parameter, string PropertyType, object Value, string TagName, string ReferenceGroup)
        {
            string argErrorString = "Success";
            return localSetTag_Parameter_Value(Parameter, PropertyType, Value, TagName, ReferenceGroup, "localhost", ref argErrorString, "");
        }

        /// <summary>
        /// Adds the node; a blank node falls back to localhost here before the worker repeats that
        /// check.
        /// </summary>
        [Description("The SetTag_Parameter_Value Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Tag.\rPropertyType is a String of the Property Type desired of the Parameter.\rValue is the desired value to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Value(string Parameter, string PropertyType, object Value, string TagName, string ReferenceGroup, string NetworkNode)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string argErrorString = "Success";
            return localSetTag_Parameter_Value(Parameter, PropertyType, Value, TagName, ReferenceGroup, NetworkNode, ref argErrorString, "");
        }

        /// <summary>
        /// Adds error reporting through ErrorString; the incoming text is replaced by the worker in
        /// every case.
        /// </summary>
        [Description("The SetTag_Parameter_Value Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Tag.\rPropertyType is a String of the Property Type desired of the Parameter.\rValue is the desired value to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Value(string Parameter, string PropertyType, object Value, string TagName, string ReferenceGroup, string NetworkNode, ref string ErrorString)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localSetTag_Parameter_Value(Parameter, PropertyType, Value, TagName, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full single-value set overload, the only one of its group that can route the request
        /// through a cloud host.
        /// </summary>
        [Description("The SetTag_Parameter_Value Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Tag.\rPropertyType is a String of the Property Type desired of the Parameter.\rValue is the desired value to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Value(string Parameter, string PropertyType, object Value, string TagName, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localSetTag_Parameter_Value(Parameter, PropertyType, Value, TagName, ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Shared worker for every single-value set overload. It returns 1 when the reply's first
        /// element is Success, 0 for a null reply or any other first element, and -1 when the
        /// version is below 60 or an exception occurs. ErrorString is reset to Success at the start
        /// and changed only on the non-success paths.
        /// </summary>
        private int localSetTag_Parameter_Value(string Parameter, string PropertyType, object Value, string TagName, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF WelreZoWCF = null;

            // Because this is reset first, a successful call always leaves ErrorString as Success
            // whatever its input was.
            ErrorString = "Success";

            try
            {
                // As in the read path, the version tests below read the shared field after this
                // call returns.
                WelreZoWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Set only when the reply says Success; every other path that does not return
                // early ends in 0.
                bool aSuccess = false;
                // A single parameter can be set on service version 60 or later, a lower minimum
                // than the read and multi-value paths, which need 128.
                if (m_LastWelreZoVersion >= 60)
                {
                    string[] aResult = null;
                    // Example: a version of 200 skips protobuf even when the connection supports
                    // it and goes to one of the legacy branches below.
                    if (m_LastWelreZoVersion >= 300 && WelreZoWCF.UseProtobuf() == true)
                    {
                        // Same two-stage build as the read path: request body first, then the
                        // outer packet.
                        System.IO.MemoryStream Msg_Requestmem = new System.IO.MemoryStream();
                        Set_Tag_Parameter_Value aRequest = new Set_Tag_Parameter_Value();
                        aRequest.Version = 1;
                        // Same credential rule as the read path: explicit credentials below 311, a
                        // computed value in the password field for cloud requests from 311 on, and
                        // nothing for direct requests from 311 on, where the body is packed
                        // instead.
                        if (m_LastWelreZoVersion < 311)
                        {
                            aRequest.UserName = theUser();
                            aRequest.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                        {
                            // for LDC, we always want to use Auth Config
                            aRequest.UserName = "";
                            aRequest.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // Both names are sent as given, with no null or empty check.
                        aRequest.ParameterName = Parameter;
                        aRequest.PropertyName = PropertyType;
                        aRequest.TagName = TagName;
                        aRequest.ReferenceGroup = ReferenceGroup;
                        // The value is wrapped in FENREVEL_Value for the wire; the legacy branches
                        // below send the raw object instead.
                        aRequest.FENREVELValue = new FENREVEL_Value(Value);
                        ProtoBuf.Serializer.Serialize(Msg_Requestmem, aRequest);
                        // Captured before the pack step below may replace it with its packed form.
                        byte[] Msg_RequestBytes = Msg_Requestmem.ToArray();

                        System.IO.MemoryStream Send_Messagemem = new System.IO.MemoryStream();

                        // Relayed packets use version 2 with the host and direct ones version 1,
                        // chosen independently of the service version.
                        FENREVELPacket Send_Message = new FENREVELPacket();
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                        {
                            Send_Message.Version = 2;
                            Send_Message.LDCMode = 1;
                            Send_Message.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            Send_Message.Version = 1;
                        }
                        // Direct connections to version 311 or later pack the request body and use
                        // command 1055 instead of 55. Cloud-relayed requests keep 55 and an
                        // unpacked body, and carry the credential value in the request itself.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Example: version 315 with a blank host gives 1055 and a packed body;
                            // the same version with a host gives 55 unpacked; version 305 gives 55
                            // either way.
                            Send_Message.CommandNumber = 1055;
                            // Packing uses the computed value from the configured credentials and
                            // the connection's base instance ID, the same pair the read path uses
                            // to unpack direct replies.
                            Msg_RequestBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), WelreZoWCF.BaseInstanceID(), Msg_RequestBytes);
                        }
                        else
                        {
                            Send_Message.CommandNumber = 55;
                        }
                        // Assigned after the pack step so the packet carries whichever form was
                        // chosen.
                        Send_Message.DataAsBytes = Msg_RequestBytes;
                        ProtoBuf.Serializer.Serialize(Send_Messagemem, Send_Message);
                        byte[] Send_MessageBin = Send_Messagemem.ToArray();
                        // Unlike the read path from version 311 on, this reply is not unpacked; it
                        // is deserialized straight into strings.
                        byte[] resultData = WelreZoWCF.SecureFENREVELProtobuf(Send_MessageBin, theUser(), theEncryptedPassword(), string.IsNullOrEmpty(RemoteSCADAHostingName) == false);

                        // Both protobuf and legacy replies are read as a string array: element 0
                        // is "Success" or otherwise, and element 1 holds the error message.
                        aResult = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(resultData));


                    }
                    else if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                    {
                        // Legacy cloud set: after the 2, 1, host and empty-string prefix, the
                        // inner array always starts with 1, then user, password, parameter,
                        // property, the raw value, tag and group.
                        object[] aRequest = new object[]{2, 1, RemoteSCADAHostingName, "", "SecureSetTag_Parameter_Value", new object[]
                        {
                            1,
                            theUser(),
                            theEncryptedPassword(),
                            Parameter,
                            PropertyType,
                            Value,
                            TagName,
                            ReferenceGroup
                        }
                        };
                        // A non-null reply of another type makes the string[] cast throw, landing
                        // in the catch with -1.
                        aResult = (string[])ClassByteConvert.FromByte(WelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(aRequest)));
                    }
                    else
                    {
                        // Direct legacy set uses only the leading 1 and command name before the
                        // same inner array.
                        object[] aRequest = new object[]{1, "SecureSetTag_Parameter_Value", new object[]
                        {
                            1,
                            theUser(),
                            theEncryptedPassword(),
                            Parameter,
                            PropertyType,
                            Value,
                            TagName,
                            ReferenceGroup
                        }
                        };
                        aResult = (string[])ClassByteConvert.FromByte(WelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(aRequest)));
                    }

                    // A null reply leaves aSuccess false, so the method returns 0 with this
                    // message rather than -1.
                    if (aResult == null)
                    {
                        ErrorString = "Error setting tag parameter";
                    }
                    else if (aResult[0] == "Success")
                    {
                        aSuccess = true;
                    }
                    else
                    {
                        // Reading the second element assumes a failure reply has at least two
                        // entries; a shorter one throws into the catch.
                        ErrorString = aResult[1];
                    }
                }
                else
                {
                    // Versions below 60 stop here without sending a request and without resetting
                    // the cache.
                    ErrorString = "Unable to access service";
                    return -1;
                }

                if (aSuccess)
                    return 1;
                // A reply arrived but did not report Success; ErrorString then holds the service's
                // text or the null-reply message.
                return 0;
            }
            catch (Exception)
            {
                // Same recovery as the read path: the version is reset and the node's cached
                // connection dropped so the next call starts fresh; -1 marks the service as
                // unreachable, as opposed to 0, which means the service answered but refused the
                // change.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // This text differs from the version-too-low message, so the two -1 cases can be
                // told apart by ErrorString.
                ErrorString = "Service is not reachable for setting tag parameter";
                return -1;
            }
        }

        /// <summary>
        /// Multi-value counterpart of the shortest set overload: localhost, empty group, no cloud
        /// host and no error output.
        /// </summary>
        [Description("The SetTag_Parameter_Values Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Tag.\rPropertyTypes is a String array of the Property Type desired of the Parameter.\rValues is an Object array the desired values to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Values(string[] Parameters, string[] PropertyTypes, object[] Values, string TagName)
        {
            string argErrorString = "Success";
            return localSetTag_Parameter_Values(Parameters, PropertyTypes, Values, TagName, "", "localhost", ref argErrorString, "");
        }

        /// <summary>
        /// Adds the reference group; still direct to localhost.
        /// </summary>
        [Description("The SetTag_Parameter_Values Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Tag.\rPropertyTypes is a String array of the Property Type desired of the Parameter.\rValues is an Object array the desired values to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Values(string[] Parameters, string[] PropertyTypes, object[] Values, string TagName, string ReferenceGroup)
        {
            string argErrorString = "Success";
            return localSetTag_Parameter_Values(Parameters, PropertyTypes, Values, TagName, ReferenceGroup, "localhost", ref argErrorString, "");
        }

        /// <summary>
        /// Adds the node, falling back to localhost when it is blank.
        /// </summary>
        [Description("The SetTag_Parameter_Values Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Tag.\rPropertyTypes is a String array of the Property Type desired of the Parameter.\rValues is an Object array the desired values to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Values(string[] Parameters, string[] PropertyTypes, object[] Values, string TagName, string ReferenceGroup, string NetworkNode)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string argErrorString = "Success";
            return localSetTag_Parameter_Values(Parameters, PropertyTypes, Values, TagName, ReferenceGroup, NetworkNode, ref argErrorString, "");
        }

        /// <summary>
        /// Adds ErrorString, which after the call holds Success or the worker's message.
        /// </summary>
        [Description("The SetTag_Parameter_Values Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Tag.\rPropertyTypes is a String array of the Property Type desired of the Parameter.\rValues is an Object array the desired values to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Values(string[] Parameters, string[] PropertyTypes, object[] Values, string TagName, string ReferenceGroup, string NetworkNode, ref string ErrorString)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localSetTag_Parameter_Values(Parameters, PropertyTypes, Values, TagName, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full multi-value overload, the only one in its group that passes a cloud host on.
        /// </summary>
        [Description("The SetTag_Parameter_Values Function sets an object value for the Tag.Parameter.Property specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Tag.\rPropertyTypes is a String array of the Property Type desired of the Parameter.\rValues is an Object array the desired values to set.\rTagName is a String of the Tag desired.\rReferenceGroup is a String of the Group(s) where the Tag is to be contained.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetTag_Parameter_Values(string[] Parameters, string[] PropertyTypes, object[] Values, string TagName, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localSetTag_Parameter_Values(Parameters, PropertyTypes, Values, TagName, ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Shared worker for every multi-value set overload. Parameters, PropertyTypes and Values
        /// travel as parallel arrays. The result codes match the single-value worker, except that
        /// the minimum version is 128 and a non-success reply always ends with the generic not-set
        /// message.
        /// </summary>
        private int localSetTag_Parameter_Values(string[] Parameters, string[] PropertyTypes, object[] Values, string TagName, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF WelreZoWCF = null;

            ErrorString = "Success";

            try
            {
                WelreZoWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                bool aSuccess = false;
                // Multi-value sets need service version 128 or later.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] aResult = null;

                    // Example: a version between 128 and 299 always uses a legacy branch, whatever
                    // UseProtobuf would report.
                    if (m_LastWelreZoVersion >= 300 && WelreZoWCF.UseProtobuf() == true)
                    {
                        System.IO.MemoryStream Msg_Requestmem = new System.IO.MemoryStream();
                        Set_Tag_Parameter_Values aRequest = new Set_Tag_Parameter_Values();
                        aRequest.Version = 1;
                        // Same credential rule as the other protobuf requests.
                        if (m_LastWelreZoVersion < 311)
                        {
                            aRequest.UserName = theUser();
                            aRequest.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                        {
                            // for LDC, we always send AB from config
                            aRequest.UserName = "";
                            aRequest.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The name arrays go into the request as arrays; only the values need
                        // wrapping below.
                        aRequest.ParameterNames = Parameters;
                        aRequest.PropertyNames = PropertyTypes;
                        aRequest.TagName = TagName;
                        aRequest.ReferenceGroup = ReferenceGroup;
                        int cnt0 = 0;
                        // Each value is wrapped for the wire. The three arrays are sent as given,
                        // with no check that their lengths match. A null Values array throws here
                        // and is reported as unreachable with -1.
                        FENREVEL_Value[] wValues = new FENREVEL_Value[Values.Length];
                        // Runs from 0 to Length - 1; an empty Values array sends an empty wrapper
                        // array.
                        for (cnt0 = 0; cnt0 <= Values.Length - 1; cnt0++)
                        {
                            wValues[cnt0] = new FENREVEL_Value(Values[cnt0]);
                        }
                        aRequest.FENREVELValues = wValues;
                        ProtoBuf.Serializer.Serialize(Msg_Requestmem, aRequest);
                        byte[] Msg_RequestBytes = Msg_Requestmem.ToArray();

                        System.IO.MemoryStream Send_Messagemem = new System.IO.MemoryStream();

                        FENREVELPacket Send_Message = new FENREVELPacket();
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                        {
                            Send_Message.Version = 2;
                            Send_Message.LDCMode = 1;
                            Send_Message.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            Send_Message.Version = 1;
                        }
                        // Direct connections to version 311 or later pack the body and use command
                        // 1054; otherwise command 54 is sent unpacked. This must stay paired with
                        // the single-value setter's 1055/55 choice.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Send_Message.CommandNumber = 1054;
                            // Same packing pair as the single-value setter: the computed
                            // credential value and the connection's base instance ID.
                            Msg_RequestBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), WelreZoWCF.BaseInstanceID(), Msg_RequestBytes);
                        }
                        else
                        {
                            // Example: at version 305, or with a cloud host at any version, this
                            // branch sends 54.
                            Send_Message.CommandNumber = 54;
                        }
                        Send_Message.DataAsBytes = Msg_RequestBytes;
                        ProtoBuf.Serializer.Serialize(Send_Messagemem, Send_Message);
                        byte[] Send_MessageBin = Send_Messagemem.ToArray();
                        byte[] resultData = WelreZoWCF.SecureFENREVELProtobuf(Send_MessageBin, theUser(), theEncryptedPassword(), string.IsNullOrEmpty(RemoteSCADAHostingName) == false);

                        // Like the single-value setter, the reply is not unpacked before
                        // deserializing.
                        aResult = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(resultData));
                    }
                    else if (string.IsNullOrEmpty(RemoteSCADAHostingName) == false)
                    {
                        // Legacy cloud form with whole arrays in the inner slots: parameters,
                        // property types and raw values each occupy one element between the
                        // credentials and the tag.
                        object[] aRequest = new object[]{2, 1, RemoteSCADAHostingName, "", "SecureSetTag_Parameter_Values", new object[]
                        {
                            1,
                            theUser(),
                            theEncryptedPassword(),
                            Parameters,
                            PropertyTypes,
                            Values,
                            TagName,
                            ReferenceGroup
                        }
                        };
                        aResult = (string[])ClassByteConvert.FromByte(WelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(aRequest)));
                    }
                    else
                    {
                        // Direct legacy form, the same inner array without the cloud prefix.
                        object[] aRequest = new object[]{1, "SecureSetTag_Parameter_Values", new object[]
                        {
                            1,
                            theUser(),
                            theEncryptedPassword(),
                            Parameters,
                            PropertyTypes,
                            Values,
                            TagName,
                            ReferenceGroup
                        }
                        };
                        aResult = (string[])ClassByteConvert.FromByte(WelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(aRequest)));
                    }

                    if (aResult == null)
                    {
                        // Set on a null reply, but replaced below by the generic not-set text
                        // because aSuccess stays false.
                        ErrorString = "Error setting tag parameters";
                    }
                    else if (aResult[0] == "Success")
                    {
                        aSuccess = true;
                    }
                    else
                    {
                        // Also overwritten below, so the service's message does not reach the
                        // caller on this route.
                        ErrorString = aResult[1];
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }

                if (aSuccess)
                    return 1;
                // Unlike the single-value setter, any non-success here overwrites the service's
                // error message with this generic text before returning 0.
                ErrorString = "Tag Parameters were not set";
                return 0;
            }
            catch (Exception)
            {
                // Same recovery as the single-value setter: version reset, cached connection
                // removed, failure to remove ignored, and -1 returned.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The plural wording tells this apart from the single-value setter's unreachable
                // message.
                ErrorString = "Service is not reachable for setting tag parameters";
                return -1;
            }
        }

        /// <summary>
        /// Saves through localSaveTagConfiguration on localhost with no cloud host; the path is
        /// handed on as given.
        /// </summary>
        [Description("The SaveTagConfiguration Subroutine saves the current Tag configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveTagConfiguration(string ConfigurationFilePath)
        {
            string argErrorString = "Success";
            // The error text from saving is not visible to callers of this overload.
            localSaveTagConfiguration(ConfigurationFilePath, "localhost", ref argErrorString, "");
        }

        /// <summary>
        /// Node overload; a blank node becomes localhost, and the error text still stays in a
        /// local.
        /// </summary>
        [Description("The SaveTagConfiguration Subroutine saves the current Tag configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveTagConfiguration(string ConfigurationFilePath, string NetworkNode)
        {

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string argErrorString = "Success";
            localSaveTagConfiguration(ConfigurationFilePath, NetworkNode, ref argErrorString, "");
        }
    }
}
