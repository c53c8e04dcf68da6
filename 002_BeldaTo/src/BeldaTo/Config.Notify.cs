/*
 * Sends Alarm Notification requests (set one or several group parameters, save or load the
 * configuration file, fetch the CSV header) to the FENREVEL service on a network node, either
 * directly or relayed through a Live Data Cloud host. Each public overload fills in defaults and
 * calls one private local* worker. The worker gets a connection from GetOPCWCF, then reads
 * m_LastWelreZoVersion to choose between a protobuf FENREVELPacket and the older SecureWelreZo
 * object-array call. A "Success" first element in the returned string array means success. On any
 * exception the worker sets m_LastWelreZoVersion to 0 and drops the cached connection for that
 * node from m_colOPCWCF.
 */
using System;
using System.ComponentModel;
using System.IO;
using ProtoBuf;

namespace BeldaTo
{
    public partial class Config
    {
        #region Alarm Notification Additions

        #region Alarm Notification Configuration

        /// <summary>
        /// Sets one parameter of an Alarm Notification group and returns -1 if the service is below
        /// version 128 or an exception occurs, 1 if the service answers "Success", and 0 otherwise.
        /// ErrorString is always written: "Success", the service's message, or a local error text.
        /// The server version read after GetOPCWCF selects the wire format and how the credentials
        /// are carried.
        /// </summary>
        private int localSetAlarmNotification_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // An empty node name becomes "localhost". This same value is the key removed from
            // m_colOPCWCF in the catch block, so the lookup and the removal use the same name.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF ConWelreZo = null;
            // Any text the caller passed in is replaced here. Every later path either leaves
            // "Success" or overwrites it with an error.
            ErrorString = "Success";

            try
            {
                // GetOPCWCF is called before the version check because m_LastWelreZoVersion is
                // read right after it. If this call throws, control goes straight to the catch
                // block and the result is -1.
                ConWelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Becomes true only when the reply's first element is "Success". It decides
                // between returning 1 and 0 at the end.
                bool Operation = false;

                // m_LastWelreZoVersion is read after GetOPCWCF, which is expected to refresh it
                // for this connection. Below 128 the service is treated as unreachable and -1 is
                // returned without sending anything.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] strReturn = null;
                    // Protobuf needs both a server version of at least 300 and a connection that
                    // reports UseProtobuf. For example, version 250, or version 305 with
                    // UseProtobuf false, takes the SecureWelreZo path further down.
                    if ((m_LastWelreZoVersion >= 300) && (ConWelreZo.UseProtobuf()))
                    {
                        // Protobuf communication


                        MemoryStream ms1 = new MemoryStream();
                        // The inner payload. It is serialized on its own and then embedded as
                        // bytes in the outer FENREVELPacket.
                        Set_Parameter_Value spv = new Set_Parameter_Value();
                        spv.Version = 1;
                        // Servers from version 300 up to 310 get the plain user name and encrypted
                        // password inside the payload itself.
                        if (m_LastWelreZoVersion < 311)
                        {
                            spv.UserName = theUser();
                            spv.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            // For version 311 and above with no relay host, the payload carries no
                            // credentials. They are added later, when ConfigPack wraps the
                            // serialized bytes under command 1253.
                            if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Real-Time - Standard
                            }
                            else
                            {
                                // For version 311 and above through a relay host, the user name is
                                // sent empty and the password field carries the value that
                                // ComputeABAsString derives from the user name and encrypted
                                // password.
                                spv.UserName = "";
                                spv.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        spv.ParameterName = Parameter;
                        spv.GroupName = Group;
                        // FENREVEL_Value wraps the untyped value so protobuf can serialize an
                        // object of any supported type.
                        spv.FENREVELValue = new FENREVEL_Value(Value);

                        // The payload must be fully serialized before the packet is built, because
                        // the 311+ local branch below replaces these bytes with the ConfigPack
                        // result.
                        ProtoBuf.Serializer.Serialize(ms1, spv);
                        Byte[] inputbytes = ms1.ToArray();

                        // Define the Data Packet
                        MemoryStream ms = new MemoryStream();
                        // The outer envelope. Its Version tells the receiver whether the LDC relay
                        // fields are present.
                        FENREVELPacket FENREVELData = new FENREVELPacket();
                        // An empty RemoteSCADAHostingName means a direct call, packet Version 1.
                        // Otherwise the packet is Version 2 with LDCMode 1 and names the relay
                        // host in LDCHost.
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELData.Version = 1;
                        }
                        else
                        {
                            FENREVELData.Version = 2;
                            FENREVELData.LDCMode = 1;
                            FENREVELData.LDCHost = RemoteSCADAHostingName;
                        }
                        // Worked cases: version 320 with no relay gives command 1253 and
                        // ConfigPack-wrapped bytes. Version 320 through a relay, or version 305
                        // either way, gives command 253 with the bytes as serialized.
                        if ((m_LastWelreZoVersion >= 311) && (string.IsNullOrEmpty(RemoteSCADAHostingName)))
                        {
                            FENREVELData.CommandNumber = 1253; // Encrypted AB Authentication
                            // Store the Version, User Name as ENC_AB_PASSWORD and OPCClientNumber as encrypted
                            inputbytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), ConWelreZo.BaseInstanceID(), inputbytes);
                        }
                        else
                        {
                            FENREVELData.CommandNumber = 253;  // Unencrypted
                        }
                        // Whichever bytes were chosen above (plain or ConfigPack-wrapped) become
                        // the packet body.
                        FENREVELData.DataAsBytes = inputbytes;
                        Serializer.Serialize(ms, FENREVELData);
                        Byte[] outputbytes = ms.ToArray();

                        // Send Data and Obtain Return
                        MemoryStream msReturn = new MemoryStream(ConWelreZo.SecureFENREVELProtobuf(outputbytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
                        // The reply is decoded as a protobuf string array, the same shape the
                        // legacy path casts to, so one result check below serves both paths.
                        strReturn = Serializer.Deserialize<string[]>(msReturn);
                    }
                    else
                    {
                        // Legacy path: the request is an object array that ClassByteConvert turns
                        // into bytes. The reply is converted back and cast to string[].
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Direct form: {1, method name, arguments}. The arguments start with
                            // their own version 1, followed by user, encrypted password,
                            // parameter, value and group.
                            strReturn = (string[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetAlarmNotification_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Value, Group } })));
                        }
                        else
                        {
                            // Relay form: {2, 1, relay host, "", method name, arguments}, carrying
                            // the same argument array as the direct form.
                            strReturn = (string[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetAlarmNotification_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Value, Group } })));
                        }
                    }

                    // A null reply leaves Operation false, so the method returns 0 with a generic
                    // message. A failure reply takes its text from element 1; if that element is
                    // missing, the index throws and the catch returns -1.
                    if (strReturn is null) { ErrorString = "Error Updating Alarm Notification Parameter"; }
                    else if (strReturn[0] == "Success") { Operation = true; }
                    else { ErrorString = strReturn[1]; }
                }
                else
                {
                    // Versions below 128 (including 0, which the catch block sets) return -1 here
                    // without contacting the service.
                    ErrorString = "Unable to access service";
                    return -1;
                }

                // Reaching this point means the service was contacted, so the result can only be 1
                // or 0. The value -1 comes solely from the early return and the catch block.
                if (Operation)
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
                // Resetting the version to 0 makes later calls see "unable to access service"
                // until m_LastWelreZoVersion is set again.
                m_LastWelreZoVersion = 0;
                // Removing the cached connection means the next lookup for this node does not find
                // this connection. Any error from the removal itself is ignored so that it cannot
                // mask the original exception.
                try { m_colOPCWCF.Remove(NetworkNode); } catch { }
                // The exception message is appended after a line break, so callers get both the
                // operation context and the cause in one string.
                ErrorString = "Error Updating Alarm Notification Parameter" + "\r\nException: " + ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Plural form of the single-parameter setter. Parameters and Values travel as parallel
        /// arrays in one request. The structure, thresholds and -1/0/1 results match the single
        /// version; only the payload type, the command numbers (252/1252) and the legacy method
        /// name differ.
        /// </summary>
        private int localSetAlarmNotification_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF ConWelreZo = null;
            ErrorString = "Success";

            try
            {
                ConWelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                bool Operation = false;

                if (m_LastWelreZoVersion >= 128)
                {
                    string[] strReturn = null;
                    if ((m_LastWelreZoVersion >= 300) && (ConWelreZo.UseProtobuf()))
                    {
                        // Protobuf communication

                        MemoryStream ms1 = new MemoryStream();
                        // Carries the arrays in one Set_Parameter_Values message, so all
                        // parameters of the group are sent in a single round trip.
                        Set_Parameter_Values spv = new Set_Parameter_Values();
                        spv.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            spv.UserName = theUser();
                            spv.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Real-Time - Standard
                            }
                            else
                            {
                                spv.UserName = "";
                                spv.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // The names array is assigned as given. The values are converted element
                        // by element below.
                        spv.ParameterNames = Parameters;
                        spv.GroupName = Group;
                        // Each object is wrapped in FENREVEL_Value so protobuf can serialize it.
                        // With Values null, Values.Length throws; the catch then returns -1 and
                        // drops the connection. An empty Values array sends an empty list.
                        FENREVEL_Value[] FENREVELValues = new FENREVEL_Value[Values.Length];
                        for (int i = 0, loopTo = Values.Length - 1; i <= loopTo; i++)
                            FENREVELValues[i] = new FENREVEL_Value(Values[i]);
                        spv.FENREVELValues = FENREVELValues;
                        // This call always sends Adding as false. No overload in this file lets a
                        // caller change it.
                        spv.Adding = false;

                        ProtoBuf.Serializer.Serialize(ms1, spv);
                        Byte[] inputbytes = ms1.ToArray();

                        // Define the Data Packet
                        MemoryStream ms = new MemoryStream();
                        FENREVELPacket FENREVELData = new FENREVELPacket();

                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELData.Version = 1;
                        }
                        else
                        {
                            FENREVELData.Version = 2;
                            FENREVELData.LDCMode = 1;
                            FENREVELData.LDCHost = RemoteSCADAHostingName;
                        }
                        // Same rule as the single setter: version 311 or above with no relay uses
                        // the ConfigPack-wrapped command 1252. All other protobuf cases use 252.
                        if ((m_LastWelreZoVersion >= 311) && (string.IsNullOrEmpty(RemoteSCADAHostingName)))
                        {
                            FENREVELData.CommandNumber = 1252; // Encrypted AB Authentication
                            // Store the Version, User Name as ENC_AB_PASSWORD and OPCClientNumber as encrypted
                            inputbytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), ConWelreZo.BaseInstanceID(), inputbytes);

                        }
                        else
                        {
                            FENREVELData.CommandNumber = 252;  // Unencrypted
                        }
                        
                        FENREVELData.DataAsBytes = inputbytes;
                        Serializer.Serialize(ms, FENREVELData);
                        Byte[] outputbytes = ms.ToArray();

                        // Send Data and Obtain Return
                        MemoryStream msReturn = new MemoryStream(ConWelreZo.SecureFENREVELProtobuf(outputbytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
                        strReturn = Serializer.Deserialize<string[]>(msReturn);
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The legacy call passes the two arrays themselves as arguments, after
                            // the argument version, user and encrypted password.
                            strReturn = (string[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetAlarmNotification_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Parameters, Values, Group } })));
                        }
                        else
                        {
                            strReturn = (string[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetAlarmNotification_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Parameters, Values, Group } })));
                        }
                    }

                    // Same interpretation as the single setter, but the null-reply message names
                    // the group rather than a parameter.
                    if (strReturn is null)  { ErrorString = "Error Updating Alarm Notification Group"; }
                    else if (strReturn[0] == "Success") { Operation = true; }
                    else { ErrorString = strReturn[1]; }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }
                if (Operation)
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
                // Same recovery as the single setter: version reset to 0, cached connection
                // dropped, -1 returned.
                m_LastWelreZoVersion = 0;
                try {m_colOPCWCF.Remove(NetworkNode);} catch {}
                ErrorString = "Error Updating Alarm Notification Group" + "\r\nException: " + ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Uses only the local node, with no relay. ErrorString is a local variable here, so the
        /// caller gets just the -1/0/1 result and none of the message text.
        /// </summary>
        [Description("The SetAlarmNotification_Parameter_Values Function sets multiple Parameter values for the Alarm Notification Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Alarm Notificaiton Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Alarm Notification Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmNotification_Parameter_Values(string[] Parameters, object[] Values, string Group)
        {
            string ErrorString = "Success";
            // Calls the worker with NetworkNode "localhost" and RemoteSCADAHostingName "", which
            // means a direct connection.
            return this.localSetAlarmNotification_Parameter_Values(Parameters, Values, Group, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Lets the caller pick the node. An empty or null node falls back to "localhost". The
        /// error text is still discarded.
        /// </summary>
        [Description("The SetAlarmNotification_Parameter_Values Function sets multiple Parameter values for the Alarm Notification Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Alarm Notificaiton Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Alarm Notification Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmNotification_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            return this.localSetAlarmNotification_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Returns the error text through ErrorString, with no relay host.
        /// </summary>
        [Description("The SetAlarmNotification_Parameter_Values Function sets multiple Parameter values for the Alarm Notification Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Alarm Notificaiton Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Alarm Notification Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmNotification_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            // The worker sets ErrorString to "Success" on entry, so the value set here is
            // overwritten and whatever the caller passed in never matters.
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return this.localSetAlarmNotification_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full form. A non-empty RemoteSCADAHostingName sends the request through that Live Data
        /// Cloud host, using packet Version 2 or the relay legacy envelope.
        /// </summary>
        [Description("The SetAlarmNotification_Parameter_Values Function sets multiple Parameter values for the Alarm Notification Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Alarm Notificaiton Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Alarm Notification Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetAlarmNotification_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            // Calls the worker with every argument as given; the defaults applied in this overload
            // only cover an empty node name and an empty ErrorString.
            return localSetAlarmNotification_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        #endregion

        #region  Alarm Notification Configuration Files
        /// <summary>
        /// Asks the service to write its current Alarm Notification configuration to
        /// ConfigurationFilePath, a path resolved on the service side. It returns nothing, so
        /// ErrorString is the only outcome: "Success", the service's message, "Unable to access
        /// service" when the version is below 128, or the exception text.
        /// </summary>
        private void localSaveAlarmNotificationConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF ConWelreZo = null;
            ErrorString = "Success";

            try
            {
                ConWelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                if (m_LastWelreZoVersion >= 128)
                {
                    string[] strReturn = null;
                    if ((m_LastWelreZoVersion >= 300) && (ConWelreZo.UseProtobuf()))
                    {
                        // Protobuf communication

                        Ver_User_Pass_String sPath = new Ver_User_Pass_String();
                        // The payload reuses the generic version/user/password/string message,
                        // with the path in StringValue. Credentials follow the same rules as the
                        // setters: plain below 311, an empty user and ComputeABAsString through a
                        // relay at 311 and above, and neither set for a direct call at 311 and
                        // above.
                        sPath.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            sPath.UserName = theUser();
                            sPath.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Real-Time - Standard
                            }
                            else
                            {
                                sPath.UserName = "";
                                sPath.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // The path goes to the service unchanged. Nothing here checks it or
                        // resolves it locally.
                        sPath.StringValue = ConfigurationFilePath;

                        MemoryStream ms1 = new MemoryStream();
                        ProtoBuf.Serializer.Serialize(ms1, sPath);
                        Byte[] inputbytes = ms1.ToArray();

                        // Define the Data Packet
                        MemoryStream ms = new MemoryStream();
                        FENREVELPacket FENREVELData = new FENREVELPacket();
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELData.Version = 1;
                        }
                        else
                        {
                            FENREVELData.Version = 2;
                            FENREVELData.LDCMode = 1;
                            FENREVELData.LDCHost = RemoteSCADAHostingName;
                        }
                        // Save uses one fixed command number. Unlike the setters, there is no
                        // separate ConfigPack-wrapped command, so the payload bytes are sent
                        // exactly as serialized.
                        FENREVELData.CommandNumber = 93; // FENREVELType.SaveAlarmNotificationConfiguration
                        FENREVELData.DataAsBytes = inputbytes;
                        Serializer.Serialize(ms, FENREVELData);
                        Byte[] outputbytes = ms.ToArray();

                        // Send Data and Obtain Return
                        MemoryStream msReturn = new MemoryStream(ConWelreZo.SecureFENREVELProtobuf(outputbytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
                        strReturn = Serializer.Deserialize<string[]>(msReturn);
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            strReturn = (string[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSaveAlarmNotificationConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                        }
                        else
                        {
                            strReturn = (string[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSaveAlarmNotificationConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                        }
                    }

                    // There is no return code, so success is signalled only by leaving ErrorString
                    // as "Success". A failure reply with fewer than two elements throws, and the
                    // catch records that as an exception.
                    if (strReturn is null) { ErrorString = "Error Saving Alarm Notification Configuration"; }
                    else if (strReturn[0] != "Success") { ErrorString = (strReturn[1]); }
                }
                else
                {
                    // Below version 128 nothing is sent and nothing is thrown; only the message
                    // reports the problem.
                    ErrorString = "Unable to access service";
                }
            }
            catch (Exception ex)
            {
                // Same recovery as the setters, except that the method is void and the failure
                // shows only in ErrorString.
                m_LastWelreZoVersion = 0;
                try {m_colOPCWCF.Remove(NetworkNode);} catch {}
                ErrorString = "Error Saving Alarm Notification Configuration" + "\r\nException: " + ex.Message;
            }
        }

        /// <summary>
        /// Saves through the local node. The outcome is held in a local ErrorString, so this
        /// overload gives the caller no indication of success or failure.
        /// </summary>
        [Description("The SaveAlarmNotificationConfiguration Subroutine saves the current Alarm Notification configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveAlarmNotificationConfiguration(string ConfigurationFilePath)
        {
            // Starts as "Success" only to satisfy the ref parameter; the worker overwrites it
            // anyway.
            string ErrorString = "Success";
            localSaveAlarmNotificationConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Saves through the given node, or "localhost" when NetworkNode is empty. As with the
        /// one-argument form, the caller cannot see the result.
        /// </summary>
        [Description("The SaveAlarmNotificationConfiguration Subroutine saves the current Alarm Notification configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveAlarmNotificationConfiguration(string ConfigurationFilePath, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            localSaveAlarmNotificationConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The first save overload that reports the outcome, through ErrorString, with no relay
        /// host.
        /// </summary>
        [Description("The SaveAlarmNotificationConfiguration Subroutine saves the current Alarm Notification configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveAlarmNotificationConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            // Filling in "Success" here has no effect on the result, because the worker resets
            // ErrorString on entry.
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            localSaveAlarmNotificationConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full save form. A non-empty RemoteSCADAHostingName routes the request through that Live
        /// Data Cloud host.
        /// </summary>
        [Description("The SaveAlarmNotificationConfiguration Subroutine saves the current Alarm Notification configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveAlarmNotificationConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            localSaveAlarmNotificationConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Asks the service to read the Alarm Notification configuration from
        /// ConfigurationFilePath, a path on the service side. Apart from the protobuf command
        /// number and the legacy method name, this follows the same steps, credential rules and
        /// ErrorString results as the save worker.
        /// </summary>
        private void localLoadAlarmNotificationConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF ConWelreZo = null;
            ErrorString = "Success";

            try
            {
                ConWelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                if (m_LastWelreZoVersion >= 128)
                {
                    string[] strReturn = null;
                    if ((m_LastWelreZoVersion >= 300) && (ConWelreZo.UseProtobuf()))
                    {
                        // Protobuf communication

                        Ver_User_Pass_String sPath = new Ver_User_Pass_String();
                        // Uses the same message shape as save, so the credential handling from
                        // version 300 through 310 and from 311 onward matches the save worker
                        // exactly.
                        sPath.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            sPath.UserName = theUser();
                            sPath.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Real-Time - Standard
                            }
                            else
                            {
                                sPath.UserName = "";
                                sPath.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        sPath.StringValue = ConfigurationFilePath;

                        MemoryStream ms1 = new MemoryStream();
                        ProtoBuf.Serializer.Serialize(ms1, sPath);
                        Byte[] inputbytes = ms1.ToArray();

                        // Define the Data Packet
                        MemoryStream ms = new MemoryStream();
                        FENREVELPacket FENREVELData = new FENREVELPacket();
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELData.Version = 1;
                        }
                        else
                        {
                            FENREVELData.Version = 2;
                            FENREVELData.LDCMode = 1;
                            FENREVELData.LDCHost = RemoteSCADAHostingName;
                        }
                        // A fixed command with no ConfigPack variant; the payload bytes are sent
                        // as serialized.
                        FENREVELData.CommandNumber = 94; // FENREVELType.LoadAlarmNotificationConfiguration
                        FENREVELData.DataAsBytes = inputbytes;
                        Serializer.Serialize(ms, FENREVELData);
                        Byte[] outputbytes = ms.ToArray();

                        // Send Data and Obtain Return
                        MemoryStream msReturn = new MemoryStream(ConWelreZo.SecureFENREVELProtobuf(outputbytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
                        strReturn = Serializer.Deserialize<string[]>(msReturn);
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            strReturn = (string[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureLoadAlarmNotificationConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                        }
                        else
                        {
                            strReturn = (string[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureLoadAlarmNotificationConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));
                        }
                    }
                    // Success leaves ErrorString untouched, still holding the "Success" set on
                    // entry. A failure copies element 1 of the reply.
                    if (strReturn is null) { ErrorString = "Error Loading Alarm Notification Configuration"; }
                    else if (strReturn[0] != "Success") { ErrorString = (strReturn[1]); }
                }
                else
                {
                    ErrorString = "Unable to access service";
                }
            }
            catch (Exception ex)
            {
                // Same recovery as the other workers: the version drops to 0 and the node's cached
                // connection is removed.
                m_LastWelreZoVersion = 0;
                try {m_colOPCWCF.Remove(NetworkNode);} catch {}
                ErrorString = "Error Loading Alarm Notification Configuration" + "\r\nException: " + ex.Message;
            }
        }

        /// <summary>
        /// Loads through the local node. The local ErrorString hides the outcome from the caller.
        /// </summary>
        [Description("The LoadAlarmNotificationConfiguration Subroutine saves the current Alarm Notification configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadAlarmNotificationConfiguration(string ConfigurationFilePath)
        {
            string ErrorString = "Success";
            localLoadAlarmNotificationConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Loads through the given node, falling back to "localhost". The outcome is still hidden.
        /// </summary>
        [Description("The LoadAlarmNotificationConfiguration Subroutine saves the current Alarm Notification configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadAlarmNotificationConfiguration(string ConfigurationFilePath, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            localLoadAlarmNotificationConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Reports the load outcome through ErrorString, with no relay host.
        /// </summary>
        [Description("The LoadAlarmNotificationConfiguration Subroutine saves the current Alarm Notification configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadAlarmNotificationConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            localLoadAlarmNotificationConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full load form, with an optional relay host.
        /// </summary>
        [Description("The LoadAlarmNotificationConfiguration Subroutine saves the current Alarm Notification configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadAlarmNotificationConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            localLoadAlarmNotificationConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        #endregion

        #region  Alarm Notification Export Archive

        /// <summary>
        /// Fetches the CSV column header text from the service. It returns "" when no connection
        /// object is available or when any exception occurs, and the service's string otherwise.
        /// Unlike the other workers, it does not require version 128 before sending, and it has no
        /// ErrorString.
        /// </summary>
        private string localAlarmNotificationCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF ConWelreZo;
            try
            {
                ConWelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // This method tests for a null connection instead of using the version-128 gate,
                // so a non-null connection is used even when m_LastWelreZoVersion is below 128. In
                // that case it takes the legacy path, because the protobuf test needs version 300
                // or more.
                if (ConWelreZo is object)
                {
                    // The same protobuf condition as the other workers: version 300 or above and
                    // UseProtobuf true.
                    if ((m_LastWelreZoVersion >= 300) && (ConWelreZo.UseProtobuf()))
                    {
                        // Protobuf communication

                        // Define the Data Packet
                        MemoryStream ms = new MemoryStream();
                        // The request has no arguments, so the packet is sent without DataAsBytes
                        // and no credentials are placed in a payload; they travel only in the
                        // SecureFENREVELProtobuf call.
                        FENREVELPacket FENREVELData = new FENREVELPacket();
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELData.Version = 1;
                        }
                        else
                        {
                            FENREVELData.Version = 2;
                            FENREVELData.LDCMode = 1;
                            FENREVELData.LDCHost = RemoteSCADAHostingName;
                        }
                        // The header request has no arguments, so the packet leaves DataAsBytes
                        // unset and carries only the command and the relay fields.
                        FENREVELData.CommandNumber = 258; // FENREVELType.CSVAlarmNotificationHeaderString
                        Serializer.Serialize(ms, FENREVELData);
                        Byte[] outputbytes = ms.ToArray();

                        // Send Data and Obtain Return
                        MemoryStream msReturn = new MemoryStream(ConWelreZo.SecureFENREVELProtobuf(outputbytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
                        // Here the reply is a single protobuf string, not the string array used by
                        // the other workers.
                        return (Serializer.Deserialize<string>(msReturn));
                    }
                    else
                    {
                        // The legacy reply is treated as an object array whose first element holds
                        // the header.
                        object[] Returned = null;
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The legacy argument array holds only its version 1. No user or
                            // password is placed in it.
                            Returned = (object[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "CSVAlarmNotificationHeaderString", new object[] { 1 } })));
                        }
                        else
                        {
                            Returned = (object[])ClassByteConvert.FromByte(ConWelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "CSVAlarmNotificationHeaderString", new object[] { 1 } })));
                        }
                        // Convert.ToString turns a null first element into an empty string. An
                        // empty Returned array throws instead, and the catch then returns "".
                        return (Convert.ToString(Returned[0]));
                    }
                }
                else
                {
                    // No connection object means no request is attempted and the caller gets an
                    // empty header.
                    return "";
                }
            }
            catch (Exception)
            {
                // Failure clears the version and the cached connection, like the other workers.
                // The exception is swallowed, and the only sign of it is the empty result.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode);} catch {}
                return "";
            }
        }

        /// <summary>
        /// Uses the local node with no relay. An empty return value can mean the service was
        /// unreachable or that the service returned an empty header.
        /// </summary>
        [Description("The AlarmNotificationCSVHeaderString Function returns a String of comma-separated heading to be used with the AlarmNotificationCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string AlarmNotificationCSVHeaderString()
        {
            return this.localAlarmNotificationCSVHeaderString("localhost", "");
        }

        [Description("The AlarmNotificationCSVHeaderString Function returns a String of comma-separated heading to be used with the AlarmNotificationCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string AlarmNotificationCSVHeaderString(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            return this.localAlarmNotificationCSVHeaderString(NetworkNode, "");
        }

        [Description("The AlarmNotificationCSVHeaderString Function returns a String of comma-separated heading to be used with the AlarmNotificationCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string AlarmNotificationCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            return this.localAlarmNotificationCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
        }
        #endregion
        #endregion
    }
}
