using System;
using System.ComponentModel;
using System.IO;

namespace BeldaTo
{
    public partial class Config
    {
        //Begin Public Methods, Functions and Subroutines That Can Be Called By OPC Clients

        // True mean fully started (may want to keep this procedure and at the end check that connection driver's are running as well)
        [Description("Started Function returns true with the Runtime if fully started.\rReturns a Boolean, True for fully started, False for in the process of starting or stopping, or stopped.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool Started(string NetworkNode, ref string ErrorString) //Backwards compatible pos Version 311
        {
            // called when OPC group is first created to see if OPC server connection is "started"
            // returns False if error communicating with FENREVEL.Service or if server is in the process of starting or stopping or is in the stopped state, or can't get the status
            if (String.IsNullOrEmpty(NetworkNode)) {
                // A blank node name means the local machine.
                NetworkNode = "localhost";
            }
            // Only a blank ErrorString is replaced here. The callee sets it to "Success" again in
            // any case.
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            return localStarted(NetworkNode, ref ErrorString, "");
        }

        // True mean fully started (may want to keep this procedure and at the end check that connection driver's are running as well)
        [Description("Started Function returns true with the Runtime if fully started.\rReturns a Boolean, True for fully started, False for in the process of starting or stopping, or stopped.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool Started(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName) //Backwards compatible pos Version 311
        {
            // called when OPC group is first created to see if OPC server connection is "started"
            // returns False if error communicating with FENREVEL.Service or if server is in the process of starting or stopping or is in the stopped state, or can't get the status
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            return localStarted(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// This is the shared worker behind both Started overloads. An empty RemoteSCADAHostingName
        /// means a direct connection.
        /// </summary>
        private bool localStarted(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName) // pos Version 311 in GetOPCWCF
        {
            // ErrorString Will Be Set, if error return False
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }

            IOPCWCF com = null;
            // ErrorString always restarts at "Success" here, whatever the caller passed in.
            ErrorString = "Success";
            bool Starting = false;
            try {
                com = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);    // Call OPC Server Object

                Object[] Results = null;

                // Services older than 128 return false together with an upgrade message.
                if (m_LastWelreZoVersion >= 128)    // See if this method was available in the version of FENREVEL.Service
                {
                    // The protobuf path is used only when the version is 300 or later and the
                    // connection reports UseProtobuf. Otherwise the legacy object-array call is
                    // made.
                    if (m_LastWelreZoVersion >= 300 && com.UseProtobuf()) {
                        MemoryStream stream = new MemoryStream();
                        FENREVELPacket oPack = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // A relayed call must mark the packet with Version 2, LDCMode 1 and
                            // the relay host. A direct call only sets Version 1.
                            oPack.Version = 2;   // Always send 2 when using LDC
                            oPack.LDCMode = 1;
                            oPack.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            oPack.Version = 1;
                        }
                        oPack.CommandNumber = 310;  // This command
                        ProtoBuf.Serializer.Serialize(stream, oPack);
                        // The last argument tells the transport whether the call is relayed. It
                        // must match the packet fields set above.
                        byte[] randomByte = com.SecureFENREVELProtobuf(stream.ToArray(), theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName));
                        MemoryStream stream2 = new MemoryStream(randomByte);
                        // This command's reply is a bare protobuf Boolean with no status wrapper,
                        // so a failure shows up only as an exception.
                        Starting = ProtoBuf.Serializer.Deserialize<Boolean>(stream2);
                        // GetOPCWCF also checks the version using the method GetFENREVELServiceVersion then call
                        //      UseProtobuf function to determine if we use Protbuf to Access the FENREVEL Engine or continue to use old way
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Legacy relayed calls prefix the request with 2, 1, the host and an
                            // empty string. Direct calls start with 1. The inner array is always
                            // 1, user, encrypted password, then the property name.
                            Results = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "Started" } })));
                        }
                        else
                        {
                            Results = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "Started" } })));
                        }

                        if (Results is null) {
                            ErrorString = "Error Obtaining Started Status";
                        }
                        else {
                            // Legacy replies put the status in slot 0 and the value, or the error
                            // message, in slot 1.
                            if (Convert.ToString(Results[0]) == "Success") {
                                // The cast throws if slot 1 is not a bool. The catch below then
                                // turns that into an error string.
                                Starting = (bool)Results[1];
                            }
                            else {
                                ErrorString = Convert.ToString(Results[1]);
                            }
                        }
                    }
                }
                else {
                    // Error call is not supported in this version of WelreZo
                    ErrorString = "This version of the FENREVEL Service does not support this function.  Please upgrade the Service.";
                }
            }
            catch (Exception e) {
                // After any failure the cached version is cleared and this node's entry is removed
                // from m_colOPCWCF. The empty catch keeps a failing Remove from replacing the
                // original exception message.
                m_LastWelreZoVersion = 0;
                try {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Obtaining Started Status" + "\r\nException: " + e.Message;
            }
            // False covers being stopped, starting, stopping and every error. Only ErrorString
            // tells them apart.
            return Starting;
        }

        // get the OEM Code for this instance of FENREVEL.Service
        [Description("GetOEMCode Function returns the OEM Code.\rReturns a String containing the OEM Code.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetOEMCode() //Backwards compatible pos Version 311
        {
            // This overload discards ErrorString, so a failure shows only as an empty return
            // value.
            string ErrorString = "Success";
            return localGetOEMCode("localhost", ref ErrorString, "");
        }

        // get the OEM Code for this instance of FENREVEL.Service, also set ErrorString for return error status
        [Description("GetOEMCode Function returns the OEM Code.\rReturns a String containing the OEM Code.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetOEMCode(string NetworkNode) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            // The error text stays local to this overload and is never shown to the caller.
            string ErrorString = "Success";
            return localGetOEMCode(NetworkNode, ref ErrorString, "");
        }

        // get the OEM Code for this instance of FENREVEL.Service, also set ErrorString for return error status
        [Description("GetOEMCode Function returns the OEM Code.\rReturns a String containing the OEM Code.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetOEMCode(string NetworkNode, ref string ErrorString) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            return localGetOEMCode(NetworkNode, ref ErrorString, "");
        }

        // get the OEM Code for this instance of FENREVEL.Service, also set ErrorString for return error status
        [Description("GetOEMCode Function returns the OEM Code.\rReturns a String containing the OEM Code.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetOEMCode(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            // An empty RemoteSCADAHostingName selects a direct connection to NetworkNode.
            return localGetOEMCode(NetworkNode, ref ErrorString, RemoteSCADAHostingName);     // RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to
        }

        /// <summary>
        /// This returns the code on success and an empty string on every failure, with the reason
        /// left in ErrorString.
        /// </summary>
        private string localGetOEMCode(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName) // pos Version 311 in GetOPCWCF
        {
            // ErrorString Will Be Set, if error return EMPTY
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }

            IOPCWCF com = null;
            ErrorString = "Success";
            try {
                com = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);    // Call OPC Server Object
                Object[] Results = null;

                if (m_LastWelreZoVersion >= 128)    // See if this method was available in the version of FENREVEL.Service
                {
                    if (m_LastWelreZoVersion >= 300 && com.UseProtobuf()) {
                        Ver_User_Pass oVPU = new Ver_User_Pass();
                        oVPU.Version = 1;
                        // Before version 311 the credentials travel inside the request body. From
                        // 311 on they go there only for the cloud relay, as an empty user name
                        // plus a value derived from ABFunctions. On a direct node they are left
                        // unset.
                        if (m_LastWelreZoVersion < 311) {
                            oVPU.UserName = theUser();
                            oVPU.EncryptedPassword = theEncryptedPassword();
                        }
                        else {
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName)){
                                oVPU.UserName = "";
                                oVPU.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        MemoryStream stream = new MemoryStream();
                        ProtoBuf.Serializer.Serialize(stream, oVPU);
                        byte[] randomByte = stream.ToArray();

                        MemoryStream stream2 = new MemoryStream();
                        FENREVELPacket oPack = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            oPack.Version = 2;   // Always send 2 when using LDC
                            oPack.LDCMode = 1;
                            oPack.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            oPack.Version = 1;
                        }
                        oPack.CommandNumber = 314;  // This command
                        // The inner message is serialized first and carried as opaque bytes inside
                        // the outer packet. The outer packet then carries the route and the
                        // command number.
                        oPack.DataAsBytes = randomByte;  // Add the Version, Username and Password
                        ProtoBuf.Serializer.Serialize(stream2, oPack);
                        byte[] randomByte2 = stream2.ToArray();

                        byte[] randomByte3 = com.SecureFENREVELProtobuf(randomByte2, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName));

                        MemoryStream stream3 = new MemoryStream(randomByte3);
                        // The reply carries a Success flag, an ErrorString and the Value, and is
                        // read only after the send has completed.
                        Result_Value_String oResult = ProtoBuf.Serializer.Deserialize<Result_Value_String>(stream3);
                        if (!oResult.Success)
                        {
                            ErrorString = oResult.ErrorString;
                        }
                        else
                        {
                            // This is the only successful exit of the protobuf path. Every other
                            // path falls through to the empty return at the end.
                            return oResult.Value;
                        }
                        // GetOPCWCF also checks the version using the method GetFENREVELServiceVersion then call
                        //      UseProtobuf function to determine if we use Protbuf to Access the FENREVEL Engine or continue to use old way
                    }
                    else
                    {
                        // need username & password to set OEM code so changed from GetWelreZoObject -> SecureGetWelreZoObject() and added 1 + User + Encrypted Password
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Results = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "OEMCode" } })));
                        }
                        else
                        {
                            Results = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "OEMCode" } })));
                        }

                        if (Results is null) {
                            ErrorString = "Error Obtaining OEM Code";
                        }
                        else {
                            if (Convert.ToString(Results[0]) == "Success") {
                                // On a legacy success, slot 1 is converted to a string as the OEM
                                // code.
                                return Convert.ToString(Results[1]);
                            }
                            else {
                                ErrorString = Convert.ToString(Results[1]);
                            }
                        }
                    }
                }
                else {
                    // Error call is not supported in this version of WelreZo
                    ErrorString = "Unable to access service";
                    // Versions below 128 are reported as unreachable here, unlike Started, which
                    // reports them as needing an upgrade.
                    return "";
                }
            }
            catch (Exception e) {
                m_LastWelreZoVersion = 0;
                try {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Obtaining OEM Code" + "\r\nException: " + e.Message;
            }
            return "";
        }

        // set the OEM Code for this instance of FENREVEL.Service
        [Description("SetOEMCode Subroutine sets the OEM Code.\rValue is the desired value for OEM Code\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SetOEMCode(string Value) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            string ErrorString = "Success";
            // SetOEMCode returns nothing, so this overload gives the caller no way to see a
            // failure.
            localSetOEMCode(Value, "localhost", ref ErrorString, "");
        }

        // set the OEM Code for this instance of FENREVEL.Service
        [Description("SetOEMCode Subroutine sets the OEM Code.\rValue is the desired value for OEM Code\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SetOEMCode(string Value, string NetworkNode) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            // The error text stays local to this overload, so a failed set goes unreported here.
            string ErrorString = "Success";
            localSetOEMCode(Value, NetworkNode, ref ErrorString, "");
        }

        // set the OEM Code for this instance of FENREVEL.Service, also pass back an ErrorString of "Success" or a different Error String 
        [Description("SetOEMCode Subroutine sets the OEM Code.\rValue is the desired value for OEM Code\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SetOEMCode(string Value, string NetworkNode, ref string ErrorString) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // But also returns ErrorString as "Success" when success or error info if failure.
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            localSetOEMCode(Value, NetworkNode, ref ErrorString, "");
        }

        // set the OEM Code for this instance of FENREVEL.Service, also pass back an ErrorString of "Success" or a different Error String 
        [Description("SetOEMCode Subroutine sets the OEM Code.\rValue is the desired value for OEM Code\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SetOEMCode(string Value, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // But also returns ErrorString as "Success" when success or error info if failure.
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            // An empty RemoteSCADAHostingName selects a direct connection to NetworkNode.
            localSetOEMCode(Value, NetworkNode, ref ErrorString, RemoteSCADAHostingName);       // RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to
        }

        /// <summary>
        /// On success ErrorString stays "Success". Any failure replaces it with the service's
        /// message or the exception text.
        /// </summary>
        private void localSetOEMCode(string Value, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName) // pos Version 311 in GetOPCWCF
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }

            IOPCWCF com = null;
            ErrorString = "Success";
            try {
                com = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);    // Call OPC Server Object
                Object[] Results = null;

                if (m_LastWelreZoVersion >= 128)    // See if this method was available in the version of FENREVEL.Service
                {
                    if (m_LastWelreZoVersion >= 300 && com.UseProtobuf()) {
                        Ver_User_Pass_String oVPUS = new Ver_User_Pass_String();
                        oVPUS.Version = 1;
                        // The credential rule is the same as for reading the OEM code: plain
                        // credentials before version 311, a derived value only for the cloud relay
                        // from 311 on, and nothing for a direct node.
                        if (m_LastWelreZoVersion < 311) {
                            oVPUS.UserName = theUser();
                            oVPUS.EncryptedPassword = theEncryptedPassword();
                        }
                        else {
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName)) {
                                oVPUS.UserName = "";
                                oVPUS.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // The new OEM code travels in the same inner message as the credentials,
                        // so it is serialized together with them into DataAsBytes.
                        oVPUS.StringValue = Value;
                        MemoryStream stream = new MemoryStream();
                        ProtoBuf.Serializer.Serialize(stream, oVPUS);
                        byte[] randomByte = stream.ToArray();

                        MemoryStream stream2 = new MemoryStream();
                        FENREVELPacket oPack = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            oPack.Version = 2;   // Always send 2 when using LDC
                            oPack.LDCMode = 1;
                            oPack.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            oPack.Version = 1;
                        }
                        oPack.CommandNumber = 315;  // This command
                        oPack.DataAsBytes = randomByte;  // Add the Version, Username and Password
                        ProtoBuf.Serializer.Serialize(stream2, oPack);
                        byte[] randomByte2 = stream2.ToArray();

                        byte[] randomByte3 = com.SecureFENREVELProtobuf(randomByte2, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName));

                        MemoryStream stream3 = new MemoryStream(randomByte3);
                        Result_And_ErrorString oResult = ProtoBuf.Serializer.Deserialize<Result_And_ErrorString>(stream3);
                        // Only the Success flag is checked. A successful set leaves ErrorString
                        // untouched.
                        if (!oResult.Success)
                        {
                            ErrorString = oResult.ErrorString;
                        }
                        // GetOPCWCF also checks the version using the method GetFENREVELServiceVersion then call
                        //      UseProtobuf function to determine if we use Protbuf to Access the FENREVEL Engine or continue to use old way
                    }
                    else
                    {
                        // need username & password to set OEM code so changed from SetWelreZoObject -> SecureSetWelreZoObject() and added 1 + User + Encrypted Password
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The legacy set call adds the new value after the property name in
                            // the inner array.
                            Results = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "OEMCode", Value } })));
                        }
                        else
                        {
                            Results = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "OEMCode", Value } })));
                        }

                        if (Results is null) {
                            ErrorString = "Error Setting OEM Code";
                        }
                        else {
                            // A legacy reply with any status other than "Success" carries its
                            // message in slot 1.
                            if (Convert.ToString(Results[0]) != "Success") {
                                ErrorString = Convert.ToString(Results[1]);
                            }
                        }
                    }
                }
                else {
                    // Services older than 128 cannot take the set, and the call ends with only
                    // this message.
                    ErrorString = "Unable to access service";
                }
            }
            catch (Exception e) {
                m_LastWelreZoVersion = 0;
                try {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Setting OEM Code" + "\r\nException: " + e.Message;
            }
        }

        // get the FENREVEL.Engine Driver Options
        [Description("The GetOptions Function returns an array of option names and an array of values.\rReturns Empty Array if service is not reachable.\rIf successful returns the header of column names in the first record, and arrays of option values in the second.\rSet ReturnValuesAsCSVStrings to true to return header and property values as CSV Strings, set to false to return values as object.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetOptions(bool ReturnValuesAsCSVStrings) //Backwards compatible pos Version 311
        {
            string ErrorString = "Success";
            // This overload discards ErrorString, so the caller sees only an empty array on
            // failure.
            return localGetOptions(ReturnValuesAsCSVStrings, "localhost", ref ErrorString, "");
        }

        // get the FENREVEL.Engine Driver Options
        [Description("The GetOptions Function returns an array of option names and an array of values.\rReturns Empty Array if service is not reachable.\rIf successful returns the header of column names in the first record, and arrays of option values in the second.\rSet ReturnValuesAsCSVStrings to true to return header and property values as CSV Strings, set to false to return values as object.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetOptions(bool ReturnValuesAsCSVStrings, string NetworkNode) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            // The error text stays local to this overload, so only an empty array signals failure.
            string ErrorString = "Success";
            return localGetOptions(ReturnValuesAsCSVStrings, NetworkNode, ref ErrorString, "");
        }

        // get the FENREVEL.Engine Driver Options
        [Description("The GetOptions Function returns an array of option names and an array of values.\rReturns Empty Array if service is not reachable.\rIf successful returns the header of column names in the first record, and arrays of option values in the second.\rSet ReturnValuesAsCSVStrings to true to return header and property values as CSV Strings, set to false to return values as object.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetOptions(bool ReturnValuesAsCSVStrings, string NetworkNode, ref string ErrorString) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            return localGetOptions(ReturnValuesAsCSVStrings, NetworkNode, ref ErrorString, "");
        }

        // get the FENREVEL.Engine Driver Options
        [Description("The GetOptions Function returns an array of option names and an array of values.\rReturns Empty Array if service is not reachable.\rIf successful returns the header of column names in the first record, and arrays of option values in the second.\rSet ReturnValuesAsCSVStrings to true to return header and property values as CSV Strings, set to false to return values as object.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetOptions(bool ReturnValuesAsCSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            // An empty RemoteSCADAHostingName selects a direct connection to NetworkNode.
            return localGetOptions(ReturnValuesAsCSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);     // RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to
        }

        /// <summary>
        /// This returns [names, values] on success. Those are CSV strings or objects depending on
        /// ReturnValuesAsCSVStrings.
        /// </summary>
        private object[] localGetOptions(bool ReturnValuesAsCSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName) //Backwards compatible pos Version 311
        {
            // ErrorString Will Be Set, if error return Empty Array
            object[] emptyResult = new object[0];
            object[] Results = null;
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }

            IOPCWCF com = null;
            ErrorString = "Success";
            try {
                com = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);    // Call OPC Server Object
                // & binds tighter than ||, so the CSV form needs version 260 or later and the
                // object form needs 277 or later. For example, at version 270 a CSV request goes
                // ahead and an object request falls to the version error below.
                if (m_LastWelreZoVersion >= 260 & ReturnValuesAsCSVStrings || m_LastWelreZoVersion >= 277 & !ReturnValuesAsCSVStrings)
                {
                    Object[] Options = null;

                    if (m_LastWelreZoVersion >= 300 && com.UseProtobuf()) {
                        Get_Options oGO = new Get_Options();
                        oGO.Version = 1;
                        // Before version 311 the credentials travel inside the request body. From
                        // 311 on they go there only when routed through the cloud relay, as an
                        // empty user name and a value derived from ABFunctions. On a direct node
                        // those fields are left unset.
                        if (m_LastWelreZoVersion < 311) {
                            oGO.UserName = theUser();
                            oGO.EncryptedPassword = theEncryptedPassword();
                        }
                        else {
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                oGO.UserName = "";
                                oGO.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // This field is set on every protobuf request, whatever the route.
                        oGO.ConvertPropertiesVersion = 1;
                        MemoryStream stream = new MemoryStream();
                        ProtoBuf.Serializer.Serialize(stream, oGO);
                        byte[] randomByte = stream.ToArray();

                        MemoryStream stream2 = new MemoryStream();
                        FENREVELPacket oPack = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            oPack.Version = 2;   // Always send 2 when using LDC
                            oPack.LDCMode = 1;
                            oPack.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            oPack.Version = 1;
                        }
                        if (ReturnValuesAsCSVStrings) {
                            // The command number alone tells the service whether to reply with CSV
                            // strings or with typed values. The matching deserialization below
                            // must agree with it.
                            oPack.CommandNumber = 199;
                        }
                        else {
                            oPack.CommandNumber = 200;
                        }
                        oPack.DataAsBytes = randomByte;
                        ProtoBuf.Serializer.Serialize(stream2, oPack);
                        byte[] randomByte2 = stream2.ToArray();

                        byte[] randomByte3 = com.SecureFENREVELProtobuf(randomByte2, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName));

                        bool decodeOK = false;

                        // From version 311 the reply comes back packed and must be unpacked before
                        // protobuf can read it. Reading it raw would fail or produce garbage.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // Unpack bytes
                            string instanceID = "";
                            // The unpack key depends on the route: through the cloud relay it is
                            // derived from the user and encrypted password, and on a direct node
                            // it is the connection's BaseInstanceID. It has to be chosen the same
                            // way the service packed the reply.
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = com.BaseInstanceID();
                            }
                            try
                            {
                                randomByte3 = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, randomByte3);
                            }
                            catch (Exception)
                            {
                                // If unpacking fails, the call reports a network error in the
                                // usual status array instead of throwing, so the cached connection
                                // is kept.
                                Options = new object[2];
                                Options[0] = "Error";
                                Options[1] = "Network Error";
                                // decodeOK here means the result has already been filled in, not
                                // that decoding worked. Setting it skips deserializing bytes that
                                // could not be unpacked.
                                decodeOK = true;
                            }
                        }

                        if (!decodeOK)
                        {
                            MemoryStream stream3 = new MemoryStream(randomByte3);
                            if (ReturnValuesAsCSVStrings)
                            {
                                // The CSV reply is a plain string array. A null reply leaves
                                // Options null, which is then reported as "Error Obtaining
                                // Options".
                                string[] CSVResult = ProtoBuf.Serializer.Deserialize<string[]>(stream3);
                                if (!(CSVResult is null))
                                {
                                    // The array is copied into object[] so that the CSV reply and
                                    // the object reply go through the same status check.
                                    Options = new object[CSVResult.Length];
                                    CSVResult.CopyTo(Options, 0);
                                }
                                // GetOPCWCF also checks the version using the method GetFENREVELServiceVersion then call
                                //      UseProtobuf function to determine if we use Protbuf to Access the FENREVEL Engine or continue to use old way
                            }
                            else
                            {
                                Get_Options_Result oGOResult = ProtoBuf.Serializer.Deserialize<Get_Options_Result>(stream3);
                                // The two-slot array only carries the error path, as status plus
                                // message.
                                Options = new object[2];
                                if (oGOResult.Success)
                                {
                                    // Each value is unwrapped through GetValue, so the caller
                                    // receives plain objects in the same order as Names.
                                    object[] PropertyValues = new object[oGOResult.FENREVELValues.Length];
                                    int j;
                                    for (j = 0; j < oGOResult.FENREVELValues.Length; j++)
                                    {
                                        PropertyValues[j] = oGOResult.FENREVELValues[j].GetValue();
                                    }
                                    // Options is rebuilt with three slots so that it has the same
                                    // status, names and values layout as the legacy reply. The
                                    // shared check below can then read index 0 and copy indexes 1
                                    // and 2.
                                    Options = new object[3];
                                    Options[1] = oGOResult.Names;
                                    Options[2] = PropertyValues;
                                    Options[0] = "Success";
                                    // GetOPCWCF also checks the version using the method GetFENREVELServiceVersion then call
                                    //      UseProtobuf function to determine if we use Protbuf to Access the FENREVEL Engine or continue to use old way
                                }
                                else
                                {
                                    Options[0] = "Error";
                                    Options[1] = oGOResult.ErrorString;
                                }
                            }
                        }
                    }
                    else if (ReturnValuesAsCSVStrings)  // Old Mechanism
                    {
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Options = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureCSVExportOptions", new object[] { 1, theUser(), theEncryptedPassword() } })));
                        }
                        else
                        {
                            Options = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureCSVExportOptions", new object[] { 1, theUser(), theEncryptedPassword() } })));
                        }
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Options = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetOptions", new object[] { 1, theUser(), theEncryptedPassword() } })));
                        }
                        else
                        {
                            Options = ClassByteConvert.FromByte(com.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetOptions", new object[] { 1, theUser(), theEncryptedPassword() } })));
                        }
                    }
                    // From here on, every branch has left Options either null or as [status,
                    // names-or-message, values]. On success only the names and values are passed
                    // back, as a two-element array.
                    if (Options is null) {
                        ErrorString = "Error Obtaining Options";
                    }
                    else {
                        if (Convert.ToString(Options[0]) == "Success") {
                            Results = new object[2];
                            Results[0] = Options[1];
                            Results[1] = Options[2];
                        }
                        else {
                            // On failure, slot 1 holds the service's message, which becomes the
                            // caller's error text.
                            ErrorString = Convert.ToString(Options[1]);

                        }
                    }
                }
                else {
                    // A version below 1 is what the catch blocks leave behind after a failed call.
                    // In that case this reports the service as unreachable rather than as too old.
                    if (m_LastWelreZoVersion < 1) {
                        ErrorString = "Unable to access service";
                        return emptyResult;

                    }
                    else if (ReturnValuesAsCSVStrings) {
                        // The upgrade message differs by form, because the object form needs a
                        // newer engine than the CSV form.
                        ErrorString = "The version of the FENREVEL Engine does not support this function.  Update FENREVEL Engine to version 14.0.0.13 or greater.";
                    }
                    else {
                        ErrorString = "The version of the FENREVEL Engine does not support this function.  Update FENREVEL Engine to version 16.0.0.3 or greater.";
                    }
                    return emptyResult;
                }
            }
            catch (Exception e) {
                m_LastWelreZoVersion = 0;
                try {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                // Failures return the empty array straight away, so the Results check at the end
                // is never reached with stale data.
                ErrorString = "Error obtaing options, Exception: " + e.Message;
                return emptyResult;
            }

            // Callers always get an array and never null. The array is empty on any failure, and
            // ErrorString says why.
            if (Results is null) {
                return emptyResult;
            }
            else {
                return Results;
            }
        }

        // get the FENREVEL.Engine Driver Option
        [Description("The GetOption Function returns the value of the option specified.\rReturns null if service is not reachable or option name not found.\rIf successful returns the value of the option specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetOption(string OptionName) //Backwards compatible pos Version 311
        {
            string ErrorString = "Success";
            // This overload discards ErrorString, so the caller sees only the returned value.
            return localGetOption(OptionName, "localhost", ref ErrorString, "");
        }

        // get the FENREVEL.Engine Driver Option
        [Description("The GetOption Function returns the value of the option specified.\rReturns null if service is not reachable or option name not found.\rIf successful returns the value of the option specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetOption(string OptionName, string NetworkNode) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            // ErrorString Will Be Set, if there has been no error = "Success" so this must be cleared manually between calls
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            // The error text stays local to this overload and is not passed back.
            string ErrorString = "Success";
            return localGetOption(OptionName, NetworkNode, ref ErrorString, "");
        }

        // get the FENREVEL.Engine Driver Option
        [Description("The GetOption Function returns the value of the option specified.\rReturns null if service is not reachable or option name not found.\rIf successful returns the value of the option specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetOption(string OptionName, string NetworkNode, ref string ErrorString) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            // Only a blank ErrorString is replaced, so a non-empty value passes through to the
            // callee as given.
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            return localGetOption(OptionName, NetworkNode, ref ErrorString, "");
        }

        // get the FENREVEL.Engine Driver Option
        [Description("The GetOption Function returns the value of the option specified.\rReturns null if service is not reachable or option name not found.\rIf successful returns the value of the option specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetOption(string OptionName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName) //Backwards compatible pos Version 311
        {
            // called by OPC Client programs
            if (String.IsNullOrEmpty(NetworkNode)) {
                NetworkNode = "localhost";
            }
            if (String.IsNullOrEmpty(ErrorString)) {
                ErrorString = "Success"; // Clear out old errors, assume Success
            }
            // An empty RemoteSCADAHostingName selects a direct connection to NetworkNode.
            return localGetOption(OptionName, NetworkNode, ref ErrorString, RemoteSCADAHostingName);     // RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to
        }
    }
}
