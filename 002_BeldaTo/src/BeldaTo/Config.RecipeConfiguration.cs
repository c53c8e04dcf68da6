/*
 * Sends recipe requests to a service reached through the IOPCWCF client that GetOPCWCF returns for
 * a node and an optional hosting name. The requests set one or several parameter values in a
 * group, send a configuration file path for saving or loading, or fetch a CSV header string.
 * Public overloads turn an empty node into "localhost" and an empty hosting name into a direct
 * request, then pass to a local* method. That method picks a wire format from
 * m_LastWelreZoVersion. At 300 or above with UseProtobuf, arguments are serialized with
 * protobuf-net into a FENREVELPacket and sent through SecureFENREVELProtobuf; otherwise an object
 * array goes through ClassByteConvert and SecureWelreZo, and any exception clears
 * m_LastWelreZoVersion and drops the node's entry from m_colOPCWCF.
 */
using System;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {

        /// <summary>
        /// Sends one parameter value for one group and reports the outcome both as a return code
        /// and in ErrorString. It returns 1 when the reply's first entry is "Success". It returns 0
        /// when the reply is null or reports failure. It returns -1 when the version is below 128
        /// or any exception is thrown. ErrorString is overwritten only on those failure paths.
        /// </summary>
        private int localSetRecipe_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // An empty or null node means the local machine; the same name is the key removed from
            // m_colOPCWCF in the catch below.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF ServiceClient = null;
            // Reset on entry, so whatever the caller passed in is discarded, and "Success"
            // survives only if no failure branch below writes over it.
            ErrorString = "Success";
            try
            {
                // Obtaining the client is inside the try, so a failure here ends in the catch and
                // returns -1.
                ServiceClient = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                bool Success = false;
                // The version is read after GetOPCWCF has run. Below 128 nothing is sent at all.
                // From 128 to 299, or when UseProtobuf is false, the object-array path is used.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] CommResults = null;
                    // Both conditions are needed for protobuf: version 305 with UseProtobuf false
                    // still takes the object-array branch.
                    if ((m_LastWelreZoVersion >= 300) && ServiceClient.UseProtobuf())
                    {
                        // Two serializations happen in turn: first the argument message into
                        // DataMemStream, then the outer packet carrying those bytes into
                        // FENREVELMemStream.
                        System.IO.MemoryStream DataMemStream = new System.IO.MemoryStream();
                        Set_Parameter_Value Args = new Set_Parameter_Value();
                        Args.Version = 1;
                        // Where the credentials go depends on version and target. Below 311 the
                        // plain user and encrypted password go into the arguments. At 311 or above
                        // with a hosting name, UserName is empty and EncryptedPassword holds the
                        // ComputeABAsString result. At 311 or above without a hosting name,
                        // neither field is set, and the credential string goes into the ConfigPack
                        // wrapping further down instead.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Args.UserName = theUser();
                            Args.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Args.UserName = "";
                            Args.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        Args.ParameterName = Parameter;
                        Args.GroupName = Group;
                        // The raw object is wrapped in FENREVEL_Value because protobuf-net cannot
                        // serialize a bare object field.
                        Args.FENREVELValue = new FENREVEL_Value(Value);
                        ProtoBuf.Serializer.Serialize(DataMemStream, Args);
                        // ToArray copies only the bytes written, so DataBytes has exactly the
                        // length of the serialized message.
                        byte[] DataBytes = DataMemStream.ToArray();
                        System.IO.MemoryStream FENREVELMemStream = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELProtoPacket = new FENREVELPacket();
                        // A hosting name makes the packet Version 2 with LDCMode 1 and LDCHost set
                        // to that name; without one the packet is Version 1 and carries no host.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELProtoPacket.Version = 2;
                            FENREVELProtoPacket.LDCMode = 1;
                            FENREVELProtoPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELProtoPacket.Version = 1;
                        }
                        // Worked cases: version 311 with no hosting name gives command 1225, and
                        // DataBytes is replaced by ConfigPack output built from the credential
                        // string and BaseInstanceID. Version 311 with a hosting name, or any
                        // version from 300 to 310, gives command 225 with the argument bytes
                        // unwrapped.
                        if ((m_LastWelreZoVersion >= 311) && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELProtoPacket.CommandNumber = 1225;
                            // DataBytes is reassigned before it goes into the packet, so the
                            // packet carries the packed form, not the raw argument bytes.
                            DataBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), ServiceClient.BaseInstanceID(), DataBytes);
                        }
                        else
                        {
                            FENREVELProtoPacket.CommandNumber = 225;
                        }
                        FENREVELProtoPacket.DataAsBytes = DataBytes;
                        ProtoBuf.Serializer.Serialize(FENREVELMemStream, FENREVELProtoPacket);
                        byte[] FENREVELPacketBytes = FENREVELMemStream.ToArray();
                        // The last argument to SecureFENREVELProtobuf is true exactly when a
                        // hosting name is given; the reply bytes are read back as a string array
                        // with protobuf-net.
                        CommResults = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(ServiceClient.SecureFENREVELProtobuf(FENREVELPacketBytes, theUser(), theEncryptedPassword(), !(string.IsNullOrEmpty(RemoteSCADAHostingName)))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Object-array remote layout: 2 and 1, then the hosting name, an empty
                        // string and the method name, then an inner array of 1, user, encrypted
                        // password, parameter, value and group. The reply is cast to string[], so
                        // a reply of another type throws and is handled by the catch.
                        CommResults = (string[])ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetRecipe_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Value, Group } })));
                    }
                    else
                    {
                        // Object-array local layout drops the routing entries: 1 and the method
                        // name, followed by the same inner argument array.
                        CommResults = (string[])ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetRecipe_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Value, Group } })));
                    }
                    // A null reply counts as a failure with a fixed message and returns 0, not -1.
                    if (CommResults == null)
                    {
                        ErrorString = "Error Updating Recipe Parameter";
                    }
                    else if (CommResults[0] == "Success")
                    {
                        Success = true;
                    }
                    else
                    {
                        // On a reported failure the second entry is taken as the error text. A
                        // reply with fewer than two entries throws here and ends in the catch with
                        // -1.
                        ErrorString = CommResults[1];
                    }
                }
                else
                {
                    // A version below 128 is reported as unreachable without sending anything.
                    ErrorString = "Unable to access service";
                    return -1;
                }
                if (Success)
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
                // Clears the stored version and discards this node's entry in m_colOPCWCF. The
                // Remove has its own try so that an error there cannot replace the original
                // exception message.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception)
                {
                }
                // The fixed prefix and the exception text sit on separate lines, joined by CR LF.
                ErrorString = "Error Updating Recipe Parameter\r\nException: " + ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Uses localhost with no hosting name and keeps the error text in a local, so a caller of
        /// this overload learns the outcome only from the return code.
        /// </summary>
        [Description("The SetRecipe_Parameter_Values Function sets multiple Parameter values for the Recipe Group specified." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if the function was successful." + "\r" + "Parameters is a String array of the Parameter Types desired of the Recipe Group." + "\r" + "Values is an Object array the desired values to set." + "\r" + "Group is a String of the Recipe Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetRecipe_Parameter_Values(string[] Parameters, object[] Values, string Group)
        {
            string ErrorString = "Success";
            return localSetRecipe_Parameter_Values(Parameters, Values, Group, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// An empty or null node falls back to localhost here and again in the private method; the
        /// error text is not passed back to the caller.
        /// </summary>
        [Description("The SetRecipe_Parameter_Values Function sets multiple Parameter values for the Recipe Group specified." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if the function was successful." + "\r" + "Parameters is a String array of the Parameter Types desired of the Recipe Group." + "\r" + "Values is an Object array the desired values to set." + "\r" + "Group is a String of the Recipe Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetRecipe_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localSetRecipe_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The caller gets the error text through ErrorString. A null or empty value is replaced
        /// here, and the private method resets it to "Success" on entry before any request.
        /// </summary>
        [Description("The SetRecipe_Parameter_Values Function sets multiple Parameter values for the Recipe Group specified." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if the function was successful." + "\r" + "Parameters is a String array of the Parameter Types desired of the Recipe Group." + "\r" + "Values is an Object array the desired values to set." + "\r" + "Group is a String of the Recipe Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetRecipe_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localSetRecipe_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This overload passes a hosting name through; an empty name gives the same direct request
        /// as the shorter overloads.
        /// </summary>
        [Description("The SetRecipe_Parameter_Values Function sets multiple Parameter values for the Recipe Group specified." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if the function was successful." + "\r" + "Parameters is a String array of the Parameter Types desired of the Recipe Group." + "\r" + "Values is an Object array the desired values to set." + "\r" + "Group is a String of the Recipe Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetRecipe_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localSetRecipe_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Multi-value form of the single-parameter sender, with the same return codes (1, 0, -1)
        /// and the same ErrorString rules. It sends the name array and a converted value array, and
        /// uses commands 224 and 1224 where the single sender uses 225 and 1225.
        /// </summary>
        private int localSetRecipe_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF ServiceClient = null;
            ErrorString = "Success";
            try
            {
                ServiceClient = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                bool Success = false;
                // Same version gates as the single-value sender: nothing is sent below 128, and
                // protobuf is used only at 300 or above with UseProtobuf true.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] CommResults = null;
                    if ((m_LastWelreZoVersion >= 300) && ServiceClient.UseProtobuf())
                    {
                        System.IO.MemoryStream DataMemStream = new System.IO.MemoryStream();
                        Set_Parameter_Values Args = new Set_Parameter_Values();
                        Args.Version = 1;
                        // Same credential placement as the single-value sender. At 311 or above
                        // without a hosting name the fields stay unset, because the credential
                        // string travels through ConfigPack below.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Args.UserName = theUser();
                            Args.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Args.UserName = "";
                            Args.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The names array is passed as given and the values are converted
                        // separately below, so the two arrays are paired only by index; the code
                        // does not compare their lengths.
                        Args.ParameterNames = Parameters;
                        Args.GroupName = Group;
                        // Each value is wrapped on its own so the service receives one typed
                        // FENREVEL_Value per parameter. The loop follows Values.Length, so an empty
                        // array sends an empty set.
                        FENREVEL_Value[] Values2 = new FENREVEL_Value[Values.Length];
                        {
                            // Values.Length is read once into withBlock. A null Values array has
                            // already thrown at the allocation above and ended in the catch with
                            // -1.
                            var withBlock = Values.Length;
                            for (int Idx = 0; Idx < withBlock; Idx++)
                            {
                                Values2[Idx] = new FENREVEL_Value(Values[Idx]);
                            }
                        }
                        Args.FENREVELValues = Values2;
                        // Adding is set to false on every protobuf request from this method.
                        Args.Adding = false;
                        ProtoBuf.Serializer.Serialize(DataMemStream, Args);
                        byte[] DataBytes = DataMemStream.ToArray();
                        System.IO.MemoryStream FENREVELMemStream = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELProtoPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELProtoPacket.Version = 2;
                            FENREVELProtoPacket.LDCMode = 1;
                            FENREVELProtoPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELProtoPacket.Version = 1;
                        }
                        // Example: version 320 without a hosting name sends command 1224 with
                        // ConfigPack-wrapped data; version 320 with a hosting name sends 224 with
                        // the plain argument bytes.
                        if ((m_LastWelreZoVersion >= 311) && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELProtoPacket.CommandNumber = 1224;
                            DataBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), ServiceClient.BaseInstanceID(), DataBytes);
                        }
                        else
                        {
                            FENREVELProtoPacket.CommandNumber = 224;
                        }
                        FENREVELProtoPacket.DataAsBytes = DataBytes;
                        ProtoBuf.Serializer.Serialize(FENREVELMemStream, FENREVELProtoPacket);
                        byte[] FENREVELPacketBytes = FENREVELMemStream.ToArray();
                        // The reply is read the same way as in the single-value sender: a string
                        // array whose first entry signals success.
                        CommResults = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(ServiceClient.SecureFENREVELProtobuf(FENREVELPacketBytes, theUser(), theEncryptedPassword(), !(string.IsNullOrEmpty(RemoteSCADAHostingName)))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // In the object-array forms the raw Values array is sent without
                        // FENREVEL_Value wrapping, with the names array beside it.
                        CommResults = (string[])ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetRecipe_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Parameters, Values, Group } })));
                    }
                    else
                    {
                        CommResults = (string[])ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetRecipe_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Parameters, Values, Group } })));
                    }
                    // A null reply returns 0 with a fixed message. A first entry other than
                    // "Success" returns 0, with the service's second entry as the message.
                    if (CommResults == null)
                    {
                        ErrorString = "Error updating Recipe Parameters";
                    }
                    else if (CommResults[0] == "Success")
                    {
                        Success = true;
                    }
                    else
                    {
                        ErrorString = CommResults[1];
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }
                if (Success)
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
                // Failure handling matches the single-value sender: the version is cleared, the
                // node entry is removed with any Remove error swallowed, and -1 is returned.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception)
                {
                }
                ErrorString = "Error updating Recipe Parameters\r\nException: " + ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// The method returns nothing, so overloads without a ref ErrorString give the caller no
        /// way to see whether the request succeeded.
        /// </summary>
        [Description("The SaveRecipeConfiguration Subroutine saves the current Recipe configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveRecipeConfiguration(string ConfigurationFilePath)
        {
            string ErrorString = "Success";
            localSaveRecipeConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
        }

        [Description("The SaveRecipeConfiguration Subroutine saves the current Recipe configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveRecipeConfiguration(string ConfigurationFilePath, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            localSaveRecipeConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        [Description("The SaveRecipeConfiguration Subroutine saves the current Recipe configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveRecipeConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localSaveRecipeConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        [Description("The SaveRecipeConfiguration Subroutine saves the current Recipe configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveRecipeConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localSaveRecipeConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// The outcome is reported only through ErrorString. It stays "Success" unless the reply is
        /// null, its first entry is not "Success", the version is below 128, or an exception is
        /// thrown.
        /// </summary>
        private void localSaveRecipeConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF ServiceClient = null;
            ErrorString = "Success";
            try
            {
                ServiceClient = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] CommResults = null;
                    if ((m_LastWelreZoVersion >= 300) && ServiceClient.UseProtobuf())
                    {
                        // The request body holds only the version, the credentials and one string,
                        // the file path, which is sent as text and not checked here.
                        Ver_User_Pass_String Args = new Ver_User_Pass_String();
                        Args.Version = 1;
                        // Same credential rules as the parameter senders, but this request has no
                        // ConfigPack step. At 311 or above without a hosting name, the credentials
                        // are absent from the arguments and go only through the
                        // SecureFENREVELProtobuf call.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Args.UserName = theUser();
                            Args.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Args.UserName = "";
                            Args.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        Args.StringValue = ConfigurationFilePath;
                        System.IO.MemoryStream DataMemStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize(DataMemStream, Args);
                        byte[] DataBytes = DataMemStream.ToArray();
                        System.IO.MemoryStream FENREVELMemStream = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELProtoPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELProtoPacket.Version = 2;
                            FENREVELProtoPacket.LDCMode = 1;
                            FENREVELProtoPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELProtoPacket.Version = 1;
                        }
                        // The command number is 97 for every protobuf request, whatever the
                        // version or target. The parameter senders switch between two numbers at
                        // 311.
                        FENREVELProtoPacket.CommandNumber = 97;
                        FENREVELProtoPacket.DataAsBytes = DataBytes;
                        ProtoBuf.Serializer.Serialize(FENREVELMemStream, FENREVELProtoPacket);
                        byte[] FENREVELPacketBytes = FENREVELMemStream.ToArray();
                        CommResults = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(ServiceClient.SecureFENREVELProtobuf(FENREVELPacketBytes, theUser(), theEncryptedPassword(), !(string.IsNullOrEmpty(RemoteSCADAHostingName)))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The object-array inner array holds 1, user, encrypted password and the
                        // path.
                        CommResults = (string[])ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSaveRecipeConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                    }
                    else
                    {
                        CommResults = (string[])ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSaveRecipeConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                    }
                    if (CommResults == null)
                    {
                        ErrorString = "Error Saving Recipe Configiuration";
                    }
                    else if (CommResults[0] != "Success")
                    {
                        ErrorString = CommResults[1];
                    }
                }
                else
                {
                    // There is no return code, so the caller sees this only through ErrorString.
                    ErrorString = "Unable to access service";
                }
            }
            catch (Exception ex)
            {
                // Same recovery as the other senders: the version is cleared and the node entry
                // removed, with any Remove error ignored.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception)
                {
                }
                ErrorString = "Error Saving Recipe Configiuration\r\nException: " + ex.Message;
            }
        }

        /// <summary>
        /// Each overload here mirrors the matching SaveRecipeConfiguration overload and differs
        /// only in the private method it calls.
        /// </summary>
        [Description("The LoadRecipeConfiguration Subroutine saves the current Recipe configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadRecipeConfiguration(string ConfigurationFilePath)
        {
            string ErrorString = "Success";
            localLoadRecipeConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
        }

        [Description("The LoadRecipeConfiguration Subroutine saves the current Recipe configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadRecipeConfiguration(string ConfigurationFilePath, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            localLoadRecipeConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        [Description("The LoadRecipeConfiguration Subroutine saves the current Recipe configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadRecipeConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localLoadRecipeConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        [Description("The LoadRecipeConfiguration Subroutine saves the current Recipe configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadRecipeConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localLoadRecipeConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Same structure as the save method, with packet command 98 and a different object-array
        /// method name; ErrorString is again the only result.
        /// </summary>
        private void localLoadRecipeConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF ServiceClient = null;
            ErrorString = "Success";
            try
            {
                ServiceClient = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] CommResults = null;
                    if ((m_LastWelreZoVersion >= 300) && ServiceClient.UseProtobuf())
                    {
                        Ver_User_Pass_String Args = new Ver_User_Pass_String();
                        Args.Version = 1;
                        // At 311 or above without a hosting name these fields stay unset and no
                        // ConfigPack step follows, as in the save method.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Args.UserName = theUser();
                            Args.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Args.UserName = "";
                            Args.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        Args.StringValue = ConfigurationFilePath;
                        System.IO.MemoryStream DataMemStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize(DataMemStream, Args);
                        byte[] DataBytes = DataMemStream.ToArray();
                        System.IO.MemoryStream FENREVELMemStream = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELProtoPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELProtoPacket.Version = 2;
                            FENREVELProtoPacket.LDCMode = 1;
                            FENREVELProtoPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELProtoPacket.Version = 1;
                        }
                        // Fixed at 98 for every protobuf request, whatever the version.
                        FENREVELProtoPacket.CommandNumber = 98;
                        FENREVELProtoPacket.DataAsBytes = DataBytes;
                        ProtoBuf.Serializer.Serialize(FENREVELMemStream, FENREVELProtoPacket);
                        byte[] FENREVELPacketBytes = FENREVELMemStream.ToArray();
                        CommResults = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(ServiceClient.SecureFENREVELProtobuf(FENREVELPacketBytes, theUser(), theEncryptedPassword(), !(string.IsNullOrEmpty(RemoteSCADAHostingName)))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        CommResults = (string[])ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureLoadRecipeConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                    }
                    else
                    {
                        CommResults = (string[])ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureLoadRecipeConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                    }
                    // ErrorString changes only on a null reply or a first entry other than
                    // "Success".
                    if (CommResults == null)
                    {
                        ErrorString = "Error Loading Recipe Configiuration";
                    }
                    else if (CommResults[0] != "Success")
                    {
                        ErrorString = CommResults[1];
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                }
            }
            catch (Exception ex)
            {
                // Failure clears the version and the node entry, as in the save method, and leaves
                // the exception text in ErrorString.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception)
                {
                }
                ErrorString = "Error Loading Recipe Configiuration\r\nException: " + ex.Message;
            }
        }

        /// <summary>
        /// Returns the header text directly. An unreachable service gives an empty string rather
        /// than a message, since there is no ErrorString parameter.
        /// </summary>
        [Description("The RecipeCSVHeaderString Function returns a String of comma-separated heading to be used with the RecipeCSVExport Function." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RecipeCSVHeaderString()
        {
            return localRecipeCSVHeaderString("localhost", "");
        }

        [Description("The RecipeCSVHeaderString Function returns a String of comma-separated heading to be used with the RecipeCSVExport Function." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RecipeCSVHeaderString(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localRecipeCSVHeaderString(NetworkNode, "");
        }

        [Description("The RecipeCSVHeaderString Function returns a String of comma-separated heading to be used with the RecipeCSVExport Function." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RecipeCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localRecipeCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
        }

        /// <summary>
        /// This method checks for a null client instead of testing the version against 128. So with
        /// a non-null client and a version below 300 it takes the object-array path.
        /// </summary>
        private string localRecipeCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF ServiceClient = null;
            try
            {
                ServiceClient = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if ((ServiceClient != null))
                {
                    // The header request carries no arguments, so DataAsBytes is left unset and no
                    // credentials are placed in the packet; they pass only through the
                    // SecureFENREVELProtobuf call.
                    if ((m_LastWelreZoVersion >= 300) && ServiceClient.UseProtobuf())
                    {
                        System.IO.MemoryStream FENREVELMemStream = new System.IO.MemoryStream();
                        FENREVELPacket FENREVELProtoPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELProtoPacket.Version = 2;
                            FENREVELProtoPacket.LDCMode = 1;
                            FENREVELProtoPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELProtoPacket.Version = 1;
                        }
                        // The packet carries only version, routing and command 230.
                        FENREVELProtoPacket.CommandNumber = 230;
                        ProtoBuf.Serializer.Serialize(FENREVELMemStream, FENREVELProtoPacket);
                        byte[] FENREVELPacketBytes = FENREVELMemStream.ToArray();
                        // The reply is read back as a single string, not a string array.
                        return ProtoBuf.Serializer.Deserialize<string>(new System.IO.MemoryStream(ServiceClient.SecureFENREVELProtobuf(FENREVELPacketBytes, theUser(), theEncryptedPassword(), !(string.IsNullOrEmpty(RemoteSCADAHostingName)))));
                    }
                    else
                    {
                        // The object-array reply is kept as object[] and its first element
                        // converted with Convert.ToString, which turns a null element into an
                        // empty string. A null reply throws at the index and ends in the catch.
                        object[] CommResults = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The inner argument array holds only the 1; no credentials go into
                            // this request body.
                            CommResults = ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "CSVRecipeHeaderString", new object[] { 1 } })));
                        }
                        else
                        {
                            CommResults = ClassByteConvert.FromByte(ServiceClient.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "CSVRecipeHeaderString", new object[] { 1 } })));
                        }
                        return Convert.ToString(CommResults[0]);
                    }
                }
                else
                {
                    // A null client returns an empty string without touching the cache or the
                    // version.
                    return "";
                }
            }
            catch (Exception)
            {
                // Any exception clears the version, drops the node entry and returns an empty
                // string.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception)
                {
                }
                return "";
            }
        }
        /// <summary>
        /// You can use this function to programmatically get the array of comma-separated values to export the recipe parameters to a comma-separated file.
        /// </summary>
        [Description("The RecipeCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Recipe Group." + "\r" + "This function is to be used in conjuction with the RecipeCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] RecipeCSVExport()
        {
            // Fixed to localhost with no hosting name; the error text stays in this local and is
            // not returned.
            string ErrorString = "Success";
            return localRecipeCSVExport("localhost", ref ErrorString, "");
        }
    }
}
