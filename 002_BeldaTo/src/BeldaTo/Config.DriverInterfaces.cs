using System;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// The ''' GetDriverInterface_Parameter_Value Function returns an object value for the Driver Interface Group and Parameter specified.
        /// ''' Returns nothing if service is not reachable.
        /// ''' Parameter is a String of the Parameter Type desired of the Driver Interface Group.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterface_Parameter_Value Function returns an object value for the Driver Interface Group and Parameter specified.\rReturns nothing if service is not reachable.\rParameter is a String of the Parameter Type desired of the Driver Interface Group.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public object GetDriverInterface_Parameter_Value(string Parameter, string Name)
        {
            // This overload has no way to report errors. The error text is held in a local
            // variable and discarded, so a null return is the only sign of failure.
            string ErrorString = "Success";
            return localGetDriverInterface_Parameter_Value(Parameter, Name, "localhost", ref ErrorString);
        }

        /// <summary>
        /// ''' GetDriverInterface_Parameter_Value Function returns an object value for the Driver Interface Group and Parameter specified.
        /// ''' Returns nothing if service is not reachable.
        /// ''' Parameter is a String of the Parameter Type desired of the Driver Interface Group.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterface_Parameter_Value Function returns an object value for the Driver Interface Group and Parameter specified.\rReturns nothing if service is not reachable.\rParameter is a String of the Parameter Type desired of the Driver Interface Group.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public object GetDriverInterface_Parameter_Value(string Parameter, string Name, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            string ErrorString = "Success";
            return localGetDriverInterface_Parameter_Value(Parameter, Name, NetworkNode, ref ErrorString);
        }

        /// <summary>
        /// ''' GetDriverInterface_Parameter_Value Function returns an object value for the Driver Interface Group and Parameter specified.
        /// ''' Returns nothing if service is not reachable.
        /// ''' Parameter is a String of the Parameter Type desired of the Driver Interface Group.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterface_Parameter_Value Function returns an object value for the Driver Interface Group and Parameter specified.\rReturns nothing if service is not reachable.\rParameter is a String of the Parameter Type desired of the Driver Interface Group.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public object GetDriverInterface_Parameter_Value(string Parameter, string Name, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            // An empty ErrorString is filled in before the call, but the private method overwrites
            // it with "Success" anyway.
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localGetDriverInterface_Parameter_Value(Parameter, Name, NetworkNode, ref ErrorString);

        }

        /// <summary>
        /// ''' GetDriverInterface_Parameter_Value Function returns an object value for the Driver Interface Group and Parameter specified.
        /// ''' Returns nothing if service is not reachable.
        /// ''' Parameter is a String of the Parameter Type desired of the Driver Interface Group.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterface_Parameter_Value Function returns an object value for the Driver Interface Group and Parameter specified.\rReturns nothing if service is not reachable.\rParameter is a String of the Parameter Type desired of the Driver Interface Group.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public object GetDriverInterface_Parameter_Value(string Parameter, string Name, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            // RemoteSCADAHostingName is passed through unchanged. An empty or null value means a
            // direct connection to NetworkNode rather than through the relay.
            return localGetDriverInterface_Parameter_Value(Parameter, Name, NetworkNode, ref ErrorString, RemoteSCADAHostingName);

        }

        /// <summary>
        /// ''' GetDriverInterface_Parameter_Value Function returns an object value for the Driver Interface Group and Parameter specified.
        /// ''' Returns nothing if service is not reachable.
        /// ''' Parameter is a String of the Parameter Type desired of the Driver Interface Group.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        private object localGetDriverInterface_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName = "")
        {
            // An empty or null node falls back to localhost, even when one of the public overloads
            // has already done this. The private method may be reached by other paths.
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            object[] aryReturn = null;
            IOPCWCF Service = null;
            // ErrorString is reset to "Success" here. Any value the caller passed in is therefore
            // never seen, and it changes only when a failure is recorded.
            ErrorString = "Success";
            try
            {
                Service = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The version gates run in tiers. Below 195 the service has no Driver Interface
                // calls at all. From 300 a protobuf request is used, but only if the connection
                // reports protobuf support. From 311 the reply comes back packed and must be
                // unpacked before it can be read. Any other case falls back to the object-array
                // call further down.
                if (m_LastWelreZoVersion >= 195)
                {
                    if (m_LastWelreZoVersion >= 300 && Service.UseProtobuf())
                    {
                        var ms = new System.IO.MemoryStream();
                        var req = new Get_Properties();
                        req.Version = 1;
                        // UserName needed in situations with old config and new driver or old driver and new config
                        if (m_LastWelreZoVersion < 311)
                        {
                            req.UserName = theUser();
                            req.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            req.UserName = "";
                            req.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        req.Name = Group;
                        req.ConvertPropertiesVersion = 1;
                        req.ReturnAll = false;
                        ProtoBuf.Serializer.Serialize(ms, req);
                        var data = ms.ToArray();
                        var ms2 = new System.IO.MemoryStream();
                        var pkt = new FENREVELPacket();
                        // A relayed call needs packet version 2 with LDCMode 1 and the relay host
                        // name. A direct call uses version 1 and leaves those fields unset.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            pkt.Version = 2;
                            pkt.LDCMode = 1;
                            pkt.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            pkt.Version = 1;
                        }
                        // Command 209 asks for the property names and values of the group named in
                        // the request. ReturnAll is false, so the lookup below can only match
                        // names that the service chose to return.
                        pkt.CommandNumber = 209;
                        pkt.DataAsBytes = data;
                        ProtoBuf.Serializer.Serialize(ms2, pkt);

                        byte[] bytes = ms2.ToArray();
                        bytes = Service.SecureFENREVELProtobuf(bytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // From 311 the reply is packed. A local call unpacks it with the instance
                        // ID of the service, and a relayed call uses the same derived credential
                        // value that is passed as the first argument. If unpacking fails, the
                        // method reports "Invalid security access." and returns null without
                        // reading the reply.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = (string.IsNullOrEmpty(RemoteSCADAHostingName) ? Service.BaseInstanceID() : ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()));
                            try
                            {
                                bytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, bytes);
                            }
                            catch (Exception)
                            {
                                ErrorString = "Invalid security access.";
                                return null;
                            }
                        }
                        var theResult = ProtoBuf.Serializer.Deserialize<Get_Properties_Result>(new System.IO.MemoryStream(bytes));
                        // A failed reply returns null with the error text from the service. A
                        // successful reply holds Names and FENREVELValues as parallel arrays, where
                        // entry i of each belongs to the same parameter.
                        if (theResult.Success)
                        {
                            object[] ret = new object[theResult.FENREVELValues.Length];
                            for (int i = 0, loopTo = theResult.FENREVELValues.Length - 1; i <= loopTo; i++)
                            {
                                // The match is an exact, case-sensitive string comparison, and the
                                // first match wins. A name that does not match gives "Parameter
                                // not found." and null. A null Parameter matches nothing unless
                                // the service returned a null name.
                                if (Parameter == theResult.Names[i])
                                {
                                    return theResult.FENREVELValues[i].GetValue();
                                }
                            }
                            ErrorString = "Parameter not found.";
                            return null;
                        }
                        else
                        {
                            ErrorString = theResult.ErrorString;
                            return null;
                        }
                    }
                    else
                    {
                        // On the older object-array path, a relayed request is wrapped as 2, 1,
                        // host, an empty string, the method name, then the arguments. A direct
                        // request is wrapped as 1, the method name, then the arguments. The inner
                        // arguments are a version of 1, the user, the encrypted password and the
                        // group.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            aryReturn = (ClassByteConvert.FromByte(Service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetDriverInterfaceProperties", new object[] { 1, theUser(), theEncryptedPassword(), Group } }))));
                        }
                        else
                        {
                            aryReturn = (ClassByteConvert.FromByte(Service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetDriverInterfaceProperties", new object[] { 1, theUser(), theEncryptedPassword(), Group } }))));
                        }
                    }
                }
                else
                {
                    // A version of 0 means no service could be reached. Any version from 1 up to
                    // the gate means a service was reached but is too old for this call.
                    if (m_LastWelreZoVersion >= 1)
                    {
                        ErrorString = "OAS Service version does not support Driver Interfaces.";
                    }
                    else
                    {
                        ErrorString = "Unable to access service";
                    }
                    return null;
                }
            }
            catch (Exception ex)
            {
                // A failure anywhere in the request sets the cached version to 0 and drops the
                // cached connection for this node. The next call therefore connects again instead
                // of reusing a connection that may be broken.
                m_LastWelreZoVersion = 0;
                // Removing the cached connection can itself throw, for example when the node has
                // no entry. That error is ignored so the caller sees the message from the original
                // exception.
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error obtaining Driver Interface Parameter" + "\r\n" + "Exception: " + ex.Message;
                return null;
            }
            // The object-array reply is laid out as [0] the status text, [1] the names or the
            // error message, and [2] the values. Names and values are matched by index.
            if (aryReturn is null)
            {
                ErrorString = "Error obtaining Driver Interface Parameter";
            }
            else if ((string)aryReturn[0] == "Success")
            {
                // The names array is assumed to be at least as long as the values array. Each name
                // is looked up at the same index in the values.
                string[] sNames = (string[])aryReturn[1];
                object[] oValues = (object[])aryReturn[2];
                for (int i = 0, loopTo = sNames.GetLength(0) - 1; i <= loopTo; i++)
                {
                    if (Parameter == sNames[i])
                    {
                        return oValues[i];
                    }
                }
            }
            else
            {
                ErrorString = (string)aryReturn[1];
            }
            return null;
        }
        /// <summary>
        /// ''' GetDriverInterface_Parameter_Values Function returns an array of object values for the Driver Interface Group specified.
        /// ''' The order of the array corresponds with the GetDataLoggingParameterStrings Function order.
        /// ''' Returns empty array if service is not reachable.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterface_Parameter_Values Function returns an array of object values for the Driver Interface Group specified.\rThe order of the array corresponds with the GetDataLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public object[] GetDriverInterface_Parameter_Values(string Name)
        {
            string ErrorString = "Success";
            return localGetDriverInterface_Parameter_Values(Name, "localhost", ref ErrorString);
        }

        /// <summary>
        /// ''' GetDriverInterface_Parameter_Values Function returns an array of object values for the Driver Interface Group specified.
        /// ''' The order of the array corresponds with the GetDataLoggingParameterStrings Function order.
        /// ''' Returns empty array if service is not reachable.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterface_Parameter_Values Function returns an array of object values for the Driver Interface Group specified.\rThe order of the array corresponds with the GetDataLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public object[] GetDriverInterface_Parameter_Values(string Name, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            string ErrorString = "Success";
            return localGetDriverInterface_Parameter_Values(Name, NetworkNode, ref ErrorString);
        }

        /// <summary>
        /// ''' GetDriverInterface_Parameter_Values Function returns an array of object values for the Driver Interface Group specified.
        /// ''' The order of the array corresponds with the GetDataLoggingParameterStrings Function order.
        /// ''' Returns empty array if service is not reachable.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterface_Parameter_Values Function returns an array of object values for the Driver Interface Group specified.\rThe order of the array corresponds with the GetDataLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public object[] GetDriverInterface_Parameter_Values(string Name, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localGetDriverInterface_Parameter_Values(Name, NetworkNode, ref ErrorString);
        }

        /// <summary>
        /// ''' GetDriverInterface_Parameter_Values Function returns an array of object values for the Driver Interface Group specified.
        /// ''' The order of the array corresponds with the GetDataLoggingParameterStrings Function order.
        /// ''' Returns empty array if service is not reachable.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterface_Parameter_Values Function returns an array of object values for the Driver Interface Group specified.\rThe order of the array corresponds with the GetDataLoggingParameterStrings Function order.\rReturns empty array if service is not reachable.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public object[] GetDriverInterface_Parameter_Values(string Name, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localGetDriverInterface_Parameter_Values(Name, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// ''' GetDriverInterface_Parameter_Values Function returns an array of object values for the Driver Interface Group specified.
        /// ''' The order of the array corresponds with the GetDataLoggingParameterStrings Function order.
        /// ''' Returns empty array if service is not reachable.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        private object[] localGetDriverInterface_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName = "")
        {
            // The empty array is returned for an unsupported or unreachable service, for an
            // exception, for a failed unpack and for a failed reply.
            object[] FunctionReturn = new object[0];
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            object[] aryReturn = null;
            IOPCWCF Service = null;
            ErrorString = "Success";
            try
            {
                Service = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 195)
                {
                    if (m_LastWelreZoVersion >= 300 && Service.UseProtobuf())
                    {
                        var ms = new System.IO.MemoryStream();
                        var req = new Get_Properties();
                        req.Version = 1;
                        // UserName needed in situations with old config and new driver or old driver and new config
                        if (m_LastWelreZoVersion < 311)
                        {
                            req.UserName = theUser();
                            req.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            req.UserName = "";
                            req.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        req.Name = Group;
                        req.ConvertPropertiesVersion = 1;
                        req.ReturnAll = false;
                        ProtoBuf.Serializer.Serialize(ms, req);
                        var data = ms.ToArray();
                        var ms2 = new System.IO.MemoryStream();
                        var pkt = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            pkt.Version = 2;
                            pkt.LDCMode = 1;
                            pkt.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            pkt.Version = 1;
                        }
                        pkt.CommandNumber = 209;
                        pkt.DataAsBytes = data;
                        ProtoBuf.Serializer.Serialize(ms2, pkt);

                        byte[] bytes = ms2.ToArray();
                        bytes = Service.SecureFENREVELProtobuf(bytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = (string.IsNullOrEmpty(RemoteSCADAHostingName) ? Service.BaseInstanceID() : ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()));
                            try
                            {
                                bytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, bytes);
                            }
                            catch (Exception)
                            {
                                ErrorString = "Invalid security access.";
                                return FunctionReturn;
                            }
                        }
                        // A successful reply is converted value by value, so the result has the
                        // same length and order as FENREVELValues. The parameter names are not returned
                        // here, so callers pair the values with names by position.
                        var theResult = ProtoBuf.Serializer.Deserialize<Get_Properties_Result>(new System.IO.MemoryStream(bytes));
                        if (theResult.Success)
                        {
                            object[] ret2 = new object[theResult.FENREVELValues.Length];
                            for (int i = 0, loopTo = theResult.FENREVELValues.Length - 1; i <= loopTo; i++)
                            {
                                ret2[i] = theResult.FENREVELValues[i].GetValue();
                            }
                            return ret2;
                        }
                        else
                        {
                            ErrorString = theResult.ErrorString;
                            return FunctionReturn;
                        }
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            aryReturn = (ClassByteConvert.FromByte(Service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetDriverInterfaceProperties", new object[] { 1, theUser(), theEncryptedPassword(), Group } }))));
                        }
                        else
                        {
                            aryReturn = (ClassByteConvert.FromByte(Service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetDriverInterfaceProperties", new object[] { 1, theUser(), theEncryptedPassword(), Group } }))));
                        }
                    }
                }
                else
                {
                    if (m_LastWelreZoVersion >= 1)
                    {
                        ErrorString = "OAS Service version does not support Driver Interfaces.";
                    }
                    else
                    {
                        ErrorString = "Unable to access service";
                    }
                    return FunctionReturn;
                }
            }
            catch (Exception ex)
            {
                // This is the same reset as in the single-value read. It clears the cached version
                // and connection so the next call reconnects.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error obtaining Driver Interface Parameter" + "\r\n" + "Exception: " + ex.Message;
                return FunctionReturn;
            }
            if (aryReturn is null)
            {
                ErrorString = "Error obtaining Driver Interface Parameter";
            }
            else
            {
                // On success, element [2] of the object-array reply, the values array, is returned
                // as it is. The names in [1] are not returned.
                if ((string)aryReturn[0] == "Success")
                {
                    return (object[])aryReturn[2];
                }
                else
                {
                    ErrorString = (string)aryReturn[1];
                }
            }
            return FunctionReturn;
        }
        /// <summary>
        /// ''' SetDriverInterface_Parameter_Value Function sets an object value for the Driver Interface Group and Parameter specified.
        /// ''' If the Driver Interface specified does not exist it will be added.
        /// ''' Returns -1 if service is not reachable.
        /// ''' Returns 0 if the value did not get set correctly.
        /// ''' Returns 1 if the function was successful.
        /// ''' Parameter is a String of the Parameter Type desired of the Driver Interface Group.
        /// ''' Value is the desired value to set.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The SetDriverInterface_Parameter_Value Function sets an object value for the Driver Interface Group and Parameter specified.\rIf the Driver Interface specified does not exist it will be added.\rReturns -1 if service is not reachable.\rReturns 0 if the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Driver Interface Group.\rValue is the desired value to set.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public int SetDriverInterface_Parameter_Value(string Parameter, object Value, string Name)
        {
            string ErrorString = "Success";
            return localSetDriverInterface_Parameter_Value(Parameter, Value, Name, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// ''' SetDriverInterface_Parameter_Value Function sets an object value for the Driver Interface Group and Parameter specified.
        /// ''' If the Driver Interface specified does not exist it will be added.
        /// ''' Returns -1 if service is not reachable.
        /// ''' Returns 0 if the value did not get set correctly.
        /// ''' Returns 1 if the function was successful.
        /// ''' Parameter is a String of the Parameter Type desired of the Driver Interface Group.
        /// ''' Value is the desired value to set.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The SetDriverInterface_Parameter_Value Function sets an object value for the Driver Interface Group and Parameter specified.\rIf the Driver Interface specified does not exist it will be added.\rReturns -1 if service is not reachable.\rReturns 0 if the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Driver Interface Group.\rValue is the desired value to set.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public int SetDriverInterface_Parameter_Value(string Parameter, object Value, string Name, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            string ErrorString = "Success";
            return localSetDriverInterface_Parameter_Value(Parameter, Value, Name, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// ''' SetDriverInterface_Parameter_Value Function sets an object value for the Driver Interface Group and Parameter specified.
        /// ''' If the Driver Interface specified does not exist it will be added.
        /// ''' Returns -1 if service is not reachable.
        /// ''' Returns 0 if the value did not get set correctly.
        /// ''' Returns 1 if the function was successful.
        /// ''' Parameter is a String of the Parameter Type desired of the Driver Interface Group.
        /// ''' Value is the desired value to set.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The SetDriverInterface_Parameter_Value Function sets an object value for the Driver Interface Group and Parameter specified.\rIf the Driver Interface specified does not exist it will be added.\rReturns -1 if service is not reachable.\rReturns 0 if the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Driver Interface Group.\rValue is the desired value to set.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public int SetDriverInterface_Parameter_Value(string Parameter, object Value, string Name, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localSetDriverInterface_Parameter_Value(Parameter, Value, Name, NetworkNode, ref ErrorString, "");

        }

        /// <summary>
        /// ''' SetDriverInterface_Parameter_Value Function sets an object value for the Driver Interface Group and Parameter specified.
        /// ''' If the Driver Interface specified does not exist it will be added.
        /// ''' Returns -1 if service is not reachable.
        /// ''' Returns 0 if the value did not get set correctly.
        /// ''' Returns 1 if the function was successful.
        /// ''' Parameter is a String of the Parameter Type desired of the Driver Interface Group.
        /// ''' Value is the desired value to set.
        /// ''' Name is a String of the Driver Interface Group desired.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' ErrorString will be set to Success when function is successful and an error message when in error.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The SetDriverInterface_Parameter_Value Function sets an object value for the Driver Interface Group and Parameter specified.\rIf the Driver Interface specified does not exist it will be added.\rReturns -1 if service is not reachable.\rReturns 0 if the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Driver Interface Group.\rValue is the desired value to set.\rName is a String of the Driver Interface Group desired.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public int SetDriverInterface_Parameter_Value(string Parameter, object Value, string Name, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
            return localSetDriverInterface_Parameter_Value(Parameter, Value, Name, NetworkNode, ref ErrorString, RemoteSCADAHostingName);

        }

        /// <summary>
        /// This returns 1 when the service reports success and 0 when the reply is null or reports
        /// a failure. It returns -1 when the service is unreachable, too old, or an exception is
        /// thrown.
        /// </summary>
        private int localRemoveDriverInterface(string Name, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName = "")
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            IOPCWCF Service = null;
            ErrorString = "Success";
            try
            {
                bool FunctionReturn = false;
                Service = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 195)
                {
                    string[] aryReturn = null;
                    if (m_LastWelreZoVersion >= 300 && Service.UseProtobuf())
                    {
                        var msBytes = new System.IO.MemoryStream();
                        var reqBytes = new Ver_User_Pass_String();
                        reqBytes.Version = 1;
                        // The credential rules are the same as for the property read: plain
                        // credentials only before 311, and the derived value with an empty user
                        // name for relayed calls from 311.
                        if (m_LastWelreZoVersion < 311)
                        {
                            reqBytes.UserName = theUser();
                            reqBytes.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            reqBytes.UserName = "";
                            reqBytes.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        reqBytes.StringValue = Name;
                        ProtoBuf.Serializer.Serialize(msBytes, reqBytes);

                        byte[] Bytes = msBytes.ToArray();

                        var msPacket = new System.IO.MemoryStream();
                        var pkt = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            pkt.Version = 2;
                            pkt.LDCMode = 1;
                            pkt.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            pkt.Version = 1;
                        }
                        // Command 169 carries the group name in StringValue.
                        pkt.CommandNumber = 169;
                        // RemoveDriverInterface
                        pkt.DataAsBytes = Bytes;
                        ProtoBuf.Serializer.Serialize(msPacket, pkt);

                        byte[] bytesPacket = msPacket.ToArray();
                        // This reply is read straight as a string array without the unpack step
                        // used by the property read. It has the same layout as the object-array
                        // reply, with [0] the status and [1] the error text.
                        aryReturn = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(Service.SecureFENREVELProtobuf(bytesPacket, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The older path sends the removal through the generic set call, with
                            // the action name "RemoveDriverInterface" followed by the group name.
                            aryReturn = (string[])(ClassByteConvert.FromByte(Service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "RemoveDriverInterface", Name } }))));
                        }
                        else
                        {
                            aryReturn = (string[])(ClassByteConvert.FromByte(Service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "RemoveDriverInterface", Name } }))));
                        }
                    }

                    if (aryReturn is null)
                    {
                        ErrorString = "Error Removing Driver Interface Group";
                    }
                    else
                    {
                        // Only the exact text "Success" in the first element counts as success.
                        // Any other text is treated as a failure, and the second element is copied
                        // out as the error message.
                        if (aryReturn[0] == "Success")
                        {
                            FunctionReturn = true;
                        }
                        else
                        {
                            ErrorString = aryReturn[1];
                        }
                    }
                }
                else
                {
                    if (m_LastWelreZoVersion >= 1)
                    {
                        ErrorString = "OAS Service version does not support Driver Interfaces";
                    }
                    else
                    {
                        ErrorString = "Unable to access service";
                    }
                    // The -1 return here marks an unsupported or unreachable service, so callers
                    // can tell it apart from a removal that the service refused (0).
                    return -1;
                }
                if (FunctionReturn)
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
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error Removing Data Logging Group" + "\r\n" + "Exception: " + ex.Message;
                return -1;
            }
        }
        /// <summary>
        /// ''' GetDriverInterfaceParameterStrings Function returns an array of Strings containing all property types available for each Driver Interface Group.
        /// ''' Returns Empty String Array if service is not reachable.
        /// ''' Returns a String Array of property types for all possible Parameters for a Driver Interface Group.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterfaceParameterStrings Function returns an array of Strings containing all property types available for each Driver Interface Group.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of property types for all possible Parameters for a Driver Interface Group.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public string[] GetDriverInterfaceParameterStrings()
        {
            return localGetDriverInterfaceParameterStrings("localhost");
        }

        /// <summary>
        /// ''' GetDriverInterfaceParameterStrings Function returns an array of Strings containing all property types available for each Driver Interface Group.
        /// ''' Returns Empty String Array if service is not reachable.
        /// ''' Returns a String Array of property types for all possible Parameters for a Driver Interface Group.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterfaceParameterStrings Function returns an array of Strings containing all property types available for each Driver Interface Group.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of property types for all possible Parameters for a Driver Interface Group.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public string[] GetDriverInterfaceParameterStrings(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            return localGetDriverInterfaceParameterStrings(NetworkNode);
        }

        /// <summary>
        /// ''' GetDriverInterfaceParameterStrings Function returns an array of Strings containing all property types available for each Driver Interface Group.
        /// ''' Returns Empty String Array if service is not reachable.
        /// ''' Returns a String Array of property types for all possible Parameters for a Driver Interface Group.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        [System.ComponentModel.Description("The GetDriverInterfaceParameterStrings Function returns an array of Strings containing all property types available for each Driver Interface Group.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of property types for all possible Parameters for a Driver Interface Group.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public string[] GetDriverInterfaceParameterStrings(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            return localGetDriverInterfaceParameterStrings(NetworkNode, RemoteSCADAHostingName);
        }

        /// <summary>
        /// ''' GetDriverInterfaceParameterStrings Function returns an array of Strings containing all property types available for each Driver Interface Group.
        /// ''' Returns Empty String Array if service is not reachable.
        /// ''' Returns a String Array of property types for all possible Parameters for a Driver Interface Group.
        /// ''' NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ''' RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        private string[] localGetDriverInterfaceParameterStrings(string NetworkNode, string RemoteSCADAHostingName = "")
        {
            string[] FunctionReturn = new string[0];
            object aryReturn = null;
            if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
            IOPCWCF Service = null;
            try
            {
                Service = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Listing parameter names needs at least version 203, which is higher than the 195
                // needed to read or remove groups. Below it, an empty array is returned and no
                // error text is given.
                if (m_LastWelreZoVersion >= 203)
                {
                    if (m_LastWelreZoVersion >= 300 && Service.UseProtobuf())
                    {
                        var msPacket = new System.IO.MemoryStream();
                        var pkt = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            pkt.Version = 2;
                            pkt.LDCMode = 1;
                            pkt.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            pkt.Version = 1;
                        }
                        // Command 168 sends no request body and no credentials in the packet.
                        // Credentials are passed only to the secured call.
                        pkt.CommandNumber = 168;
                        // GetDriverInterface_ParameterType_Strings
                        ProtoBuf.Serializer.Serialize(msPacket, pkt);

                        byte[] bytesPacket = msPacket.ToArray();
                        // The protobuf reply is returned directly as the list of names, and it is
                        // not unpacked first.
                        return ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(Service.SecureFENREVELProtobuf(bytesPacket, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // On the older path the list comes from the generic get call, using
                            // the name "GetDriverInterface_ParameterType_Strings".
                            aryReturn = ClassByteConvert.FromByte(Service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "GetWelreZoObject", new object[] { 1, "GetDriverInterface_ParameterType_Strings" } })));
                        }
                        else
                        {
                            aryReturn = ClassByteConvert.FromByte(Service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "GetWelreZoObject", new object[] { 1, "GetDriverInterface_ParameterType_Strings" } })));
                        }
                    }

                    if (aryReturn is null)
                    {
                        return FunctionReturn;
                    }
                    else
                    {
                        // The object-array reply holds the names as its first element, and they
                        // are cast straight to a string array.
                        return (string[])((object[])aryReturn)[0];
                    }
                }
                else
                {
                    return FunctionReturn;
                }
            }
            catch (Exception)
            {
                // This failure path has no error string to set. The cached version and connection
                // are cleared and an empty array is returned.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                return FunctionReturn;
            }
        }
    }
}
