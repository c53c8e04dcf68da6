/*
 * Sends data logging configuration commands to a FENREVEL Service: adding tag aliases, setting
 * group parameters, saving and loading a configuration file, and reading a CSV header. Each public
 * overload fills in defaults (localhost and an empty remote host name) and passes the work to a
 * private local method. That method chooses one of three encodings from m_LastWelreZoVersion,
 * UseProtobuf and RemoteSCADAHostingName. The three are a protobuf message wrapped in a
 * FENREVELPacket, a version 2 object-array packet that names the remote host, and a plain
 * object-array packet. Every local method calls GetOPCWCF before it reads m_LastWelreZoVersion. On
 * any exception, each one sets that version to zero and removes the NetworkNode entry from
 * m_colOPCWCF, so these fields are shared state across all calls on the instance.
 */
using System;

namespace BeldaTo
{
	public partial class Config
	{

		#region "Data Logging Tag Aliases"
        /// <summary>
        /// Returns 1 when the reply's first element is "Success". Returns 0 when the reply is null
        /// or reports a failure, with the failure text copied into ErrorString. Returns -1 when the
        /// service is too old or unreachable, or when an exception is thrown. For example,
        /// m_LastWelreZoVersion 250 gives -1 with the unsupported-version message, while 0 gives -1
        /// with "Unable to access service".
        /// </summary>
        private int localAddDataLoggingAliases(string[] TagNames, string[] TagAliases, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

			// An empty node falls back to localhost, which is also the key that the catch block
			// removes from m_colOPCWCF.
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";

			string[] Results = null;
            // Argument list for both object-array paths below: a leading 1, the user and encrypted
            // password, both name arrays, and the group. The protobuf path builds its own message
            // and does not use this array.
            object[] IVData = new object[] { 1, theUser(), theEncryptedPassword(), TagNames, TagAliases, Group };

			IOPCWCF objOPCWCF = null;

			// Preset to Success so that only the failure branches need to assign it; the caller
			// sees whatever the last assignment left.
			ErrorString = "Success";
			try
            {
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);



                // Tag aliases need service version 277 or later; all other data logging calls here
                // need only 128. The version is read after GetOPCWCF because that call is expected
                // to refresh m_LastWelreZoVersion.
                if (m_LastWelreZoVersion >= 277)
                {
                    IOPCWCF localobjOPCWCF;

                    localobjOPCWCF = objOPCWCF;
                    // Protobuf is used only when the service is version 300 or later and the
                    // connection's UseProtobuf returns true. Otherwise the object-array encoding
                    // is used, in its remote or local form depending on whether a remote host name
                    // was given.
                    if (m_LastWelreZoVersion >= 300 && localobjOPCWCF.UseProtobuf())
                    {
                        System.IO.MemoryStream ms;
                        byte[] cmdargs;
						ms = new System.IO.MemoryStream();
                        Add_Tag_Aliases oAdd_Tag_Aliases = new Add_Tag_Aliases();
                        oAdd_Tag_Aliases.Version = 1;
						// Below version 311 the credentials go inside the message. At 311 or later
						// with a remote host, UserName is blank and EncryptedPassword holds the
						// ComputeABAsString result. At 311 or later with no remote host, neither
						// branch runs and both fields keep their defaults.
						if (m_LastWelreZoVersion < 311)
						{
							oAdd_Tag_Aliases.UserName = theUser();
							oAdd_Tag_Aliases.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							//Do not send these values in the protobuf when using the Remote SCADA Hosting functionality.  The
							//logic is handled by the ConfigPack
							oAdd_Tag_Aliases.UserName = "";
							oAdd_Tag_Aliases.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						oAdd_Tag_Aliases.TagNames = TagNames;
                        oAdd_Tag_Aliases.TagAliases = TagAliases;
                        oAdd_Tag_Aliases.GroupName = Group;

						// The inner message is serialized first so that its bytes can be carried
						// as DataAsBytes inside the outer FENREVELPacket, which is serialized
						// second.
						ProtoBuf.Serializer.Serialize<Add_Tag_Aliases>(ms, oAdd_Tag_Aliases);
                        cmdargs = ms.ToArray();
                        System.IO.MemoryStream oMemoryStream = new System.IO.MemoryStream();
                        FENREVELPacket request = new FENREVELPacket();

						// Example: a RemoteSCADAHostingName of "HostA" gives a packet with Version
						// 2, LDCMode 1 and LDCHost "HostA". An empty name gives Version 1 and
						// leaves the LDC fields unset.
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							//Use Protobuff V2 Safe Harbor configuration
							request.Version = 2;
							request.LDCMode = 1; //Request Mode
							request.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							request.Version = 1;
						}
                        // The command number comes from the Ver2 enum whether or not a remote host
                        // is used.
                        request.CommandNumber = (int)FENREVELFunctions.FENREVELCommandsVer2.SecureAddDataLoggingTagAliases;
                        request.DataAsBytes = cmdargs;

						ProtoBuf.Serializer.Serialize<FENREVELPacket>(oMemoryStream, request);
                        byte[] bytePacket;
                        bytePacket = oMemoryStream.ToArray();

                        // The final flag tells SecureFENREVELProtobuf whether a remote host is in
                        // use. The reply bytes are deserialized as a string array whose first
                        // element is the status.
                        Results = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(localobjOPCWCF.SecureFENREVELProtobuf(bytePacket,theUser(),theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) 
					{
						object[] Packet;
						// Compared with the three-entry local form further down, this form puts
						// the version 2 marker, the mode, the host and an empty service name ahead
						// of the command name and its arguments.
						Packet = new object[]{2, //uses the FENREVEL Packet, version 2
											1, //Request Mode
											RemoteSCADAHostingName, //Remote SCADA Server Name
											"", //Empty local FENREVEL Service.  Reserved for future use.  Use Empty string
											"SecureAddDataLoggingTagAliases",
											IVData};

						// ClassByteConvert turns the object array into bytes for SecureWelreZo,
						// and turns the reply back into an object that is cast to string[]. A
						// reply of any other type makes the cast throw, which sends control to the
						// catch block.
						Results = (string[])ClassByteConvert.FromByte(localobjOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Packet)));
					}

					else
						Results = (string[])ClassByteConvert.FromByte(localobjOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureAddDataLoggingTagAliases", IVData })));

				
					// A null reply leaves the method to fall through to return 0 with a generic
					// message. A reply that is not Success supplies its message in the second
					// element.
					if (ReferenceEquals(Results, null))
                    {
						ErrorString = "Error adding Data Logging Group Tag Aliases";
					}
                    else if (Results[0] == "Success")
                    {
						return 1;
					}
                    else
                    {
						ErrorString = Results[1];
					}
				}
                else if (m_LastWelreZoVersion >= 1)
                {
					// Versions 1 through 276 answered the connection but lack this command, so -1
					// is returned and nothing is sent.
					ErrorString = "This version of FENREVEL Service does not support adding data logging tag aliases.";
					return -1;
				}
                else
                {
					// A version of zero or less is treated as having no usable service at all.
					ErrorString = "Unable to access service";
					return -1;
				}

				// Reached only after a null or failed reply, because a successful reply has
				// already returned 1.
				return 0;

			}
            catch (Exception ex)
            {
				// Zeroing the version makes every version check fail until it is set again. The
				// removal is keyed by NetworkNode, not by the remote host name. A failure inside
				// Remove is ignored so that the original exception message still reaches
				// ErrorString.
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch (Exception) {
				}

				ErrorString = "Error adding Data Logging Group Tag Aliases\r\nException: " + ex.Message;

				return -1;
			}


		}


        #endregion


		#region "Group Parameters"
		/// <summary>
		/// This overload always targets localhost with no remote host and discards ErrorString. The
		/// caller gets only the return code, which is 0 when the service answered with a failure.
		/// </summary>
		[System.ComponentModel.Description("The SetDataLogging_Parameter_Values Function sets multiple Parameter values for the Data Logging Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Data Logging Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        int SetDataLogging_Parameter_Values(string[] Parameters, object[] Values, string Group)
		{
			string ErrorString = "Success";
			return this.localSetDataLogging_Parameter_Values(Parameters, Values, Group, "localhost", ref ErrorString, "");
		}
		/// <summary>
		/// A blank NetworkNode becomes localhost here, and the same check runs again inside the
		/// local method.
		/// </summary>
		[System.ComponentModel.Description("The SetDataLogging_Parameter_Values Function sets multiple Parameter values for the Data Logging Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Data Logging Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        int SetDataLogging_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode)
		{

			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			string ErrorString = "Success";
			return this.localSetDataLogging_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
		}
		/// <summary>
		/// An empty incoming ErrorString is replaced here, but the local method sets ErrorString to
		/// Success on entry, so the value passed in never affects the result.
		/// </summary>
		[System.ComponentModel.Description("The SetDataLogging_Parameter_Values Function sets multiple Parameter values for the Data Logging Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Data Logging Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        int SetDataLogging_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString))
				ErrorString = "Success";
			return this.localSetDataLogging_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The SetDataLogging_Parameter_Values Function sets multiple Parameter values for the Data Logging Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Data Logging Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Data Logging Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        int SetDataLogging_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString))
				ErrorString = "Success";
			return this.localSetDataLogging_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// Uses the same three encodings and the same 1, 0 and -1 results as the tag alias method,
		/// with these differences: the minimum version is 128; any version below that returns -1
		/// with "Unable to access service"; and at 311 or later with no remote host, the payload is
		/// wrapped by ConfigPack and sent under a Ver3 command.
		/// </summary>
		private int localSetDataLogging_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			IOPCWCF objOPCWCF = null;
			ErrorString = "Success";

			try
            {
                // locStatus carries the success flag out of the branches so that the single return
                // at the end can map it to 1 or 0.
                bool locStatus = false;

				objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                if (m_LastWelreZoVersion >= 128)
                {
                    string[] Results = null;
					if (m_LastWelreZoVersion >= 300 && objOPCWCF.UseProtobuf())
					{
                        System.IO.MemoryStream ms;
                        byte[] data;
						ms = new System.IO.MemoryStream();
                        Set_Parameter_Values oSet_Parameter_Values = new Set_Parameter_Values();
						oSet_Parameter_Values.Version = 1;
                        // Same credential rule as the tag alias message: inline below 311; blank
                        // user and the ComputeABAsString result at 311 or later with a remote
                        // host; default values otherwise.
                        if (m_LastWelreZoVersion < 311)
                        {
							oSet_Parameter_Values.UserName = theUser();
							oSet_Parameter_Values.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							//Do not send these values in the protobuf when using the Remote SCADA Hosting functionality.  The
							//logic is handled by the ConfigPack
							oSet_Parameter_Values.UserName = "";
							oSet_Parameter_Values.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						oSet_Parameter_Values.ParameterNames = Parameters;
                        oSet_Parameter_Values.GroupName = Group;

                        // Each object in Values is wrapped one to one in a FENREVEL_Value, so the
                        // array keeps the length and order of Values. Nothing here compares that
                        // length with the length of Parameters.
                        FENREVEL_Value[] oFENREVELValue = new FENREVEL_Value[Values.Length];

                        int J = 0;
                        for (J = 0; J <= Values.Length - 1; J++)
                        {
                            oFENREVELValue[J] = new FENREVEL_Value(Values[J]);
                        }
                        oSet_Parameter_Values.FENREVELValues = oFENREVELValue;

                        oSet_Parameter_Values.Adding = false;


                        ProtoBuf.Serializer.Serialize<Set_Parameter_Values>(ms, oSet_Parameter_Values);
                        data = ms.ToArray();
                        System.IO.MemoryStream oMemoryStream = new System.IO.MemoryStream();
                        FENREVELPacket oRequest = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							//Use Protobuff V2 Safe Harbor configuration
							oRequest.Version = 2;
							oRequest.LDCMode = 1; //Request Mode
							oRequest.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							oRequest.Version = 1;
						}

                        // Example: version 311 with no remote host selects
                        // SecureSetDataLoggingParameterValues from the Ver3 list and replaces data
                        // with the ConfigPack output, built from the ComputeABAsString result and
                        // BaseInstanceID. Version 305, or 311 with a remote host, sends the raw
                        // message under the Ver2 SecureSetDB_Parameter_Values command. This step
                        // must stay before DataAsBytes is assigned, because that assignment reads
                        // data.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            oRequest.CommandNumber = (int)FENREVELFunctions.FENREVELCommandsVer3.SecureSetDataLoggingParameterValues;
                            data = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), objOPCWCF.BaseInstanceID(), data);
                        }
                        else
                        {
                            oRequest.CommandNumber = (int)FENREVELFunctions.FENREVELCommandsVer2.SecureSetDB_Parameter_Values;
                        }

                        oRequest.DataAsBytes = data;


                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(oMemoryStream, oRequest);
                        byte[] bytePacket;
                        bytePacket = oMemoryStream.ToArray();

                        Results = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(objOPCWCF.SecureFENREVELProtobuf(bytePacket,theUser(),theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) 
					{
						object[] Packet;
						// The legacy arguments are built inline here. They have the same six-item
						// shape as the tag alias request, with Parameters and Values in place of
						// the two name arrays.
						Packet = new object[]{2, //uses the FENREVEL Packet, version 2
											1, //Request Mode
											RemoteSCADAHostingName, //Remote SCADA Server Name
											"", //Empty local FENREVEL Service.  Reserved for future use.  Use Empty string
											"SecureSetDB_Parameter_Values",
											new object[]{1, theUser(), theEncryptedPassword(), Parameters, Values, Group}};

						Results = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Packet)));
					}
					else
						Results = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetDB_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Parameters, Values, Group } })));

					// Only the second element of a failed reply is read. A successful reply leaves
					// ErrorString at the Success value set on entry.
					if (ReferenceEquals(Results, null))
                    {
						ErrorString = "Error updating Data Logging Group";
					}
                    else if (Results[0] == "Success")
                    {
						locStatus = true;
					}
                    else
                    {
						ErrorString = Results[1];
					}
				}
                else
                {
					ErrorString = "Unable to access service";
					return -1;
				}

				// A 0 here means the service replied but did not report Success.
				if (locStatus)
					return 1;
				else
					return 0;
			}
            catch (Exception ex)
            {

				// Same recovery as the tag alias method: the version is zeroed, the cached
				// NetworkNode entry is removed, errors from Remove are ignored, and -1 is returned
				// with the exception text added to ErrorString.
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch (Exception) {
				}

				ErrorString = "Error updating Data Logging Group\r\nException: " + ex.Message;

				return -1;


        }


        }
        #endregion


        #region "Save/Load Data Logging Configuration"
        /// <summary>
        /// Save and Load return nothing, so the overloads without a ref ErrorString give the caller
        /// no way to learn that the command failed.
        /// </summary>
        [System.ComponentModel.Description("The SaveDataLoggingConfiguration Subroutine saves the current Data Logging configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        void SaveDataLoggingConfiguration(string ConfigurationFilePath)
		{
			string ErrorString = "Success";
			this.localSaveDataLoggingConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
		}
		[System.ComponentModel.Description("The SaveDataLoggingConfiguration Subroutine saves the current Data Logging configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        void SaveDataLoggingConfiguration(string ConfigurationFilePath, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			string ErrorString = "Success";
			this.localSaveDataLoggingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The SaveDataLoggingConfiguration Subroutine saves the current Data Logging configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        void SaveDataLoggingConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString))
				ErrorString = "Success";
			this.localSaveDataLoggingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The SaveDataLoggingConfiguration Subroutine saves the current Data Logging configuration to the specified file path.\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        void SaveDataLoggingConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString))
				ErrorString = "Success";
			this.localSaveDataLoggingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// Follows the same pattern as the parameter setter but sends only the file path, in a
		/// Ver_User_Pass_String. It always uses the Ver2 SecureSaveDBConfiguration command with no
		/// ConfigPack step, and reports its outcome only through ErrorString.
		/// </summary>
		private void localSaveDataLoggingConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			IOPCWCF objOPCWCF = null;

			ErrorString = "Success";

			try
            {
				objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                if (m_LastWelreZoVersion >= 128)
                {
                    string[] Results = null;
					if (m_LastWelreZoVersion >= 300 && objOPCWCF.UseProtobuf())
					{
                        // Same credential rule as the other messages. At 311 or later with no
                        // remote host, UserName and EncryptedPassword are left at their defaults.
                        Ver_User_Pass_String oVer_User_Pass_String = new Ver_User_Pass_String();
						oVer_User_Pass_String.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
							oVer_User_Pass_String.UserName = theUser();
							oVer_User_Pass_String.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							//Do not send these values in the protobuf when using the Remote SCADA Hosting functionality.  The
							//logic is handled by the ConfigPack
							oVer_User_Pass_String.UserName = "";
							oVer_User_Pass_String.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						// ConfigurationFilePath is passed through unchanged, with no local check
						// for an empty or null value.
						oVer_User_Pass_String.StringValue = ConfigurationFilePath;

                        System.IO.MemoryStream ms = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize<Ver_User_Pass_String>(ms, oVer_User_Pass_String);
                        byte[] cmdargs;
                        cmdargs = ms.ToArray();
                        System.IO.MemoryStream oMemoryStream = new System.IO.MemoryStream();
                        FENREVELPacket request = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							//Use Protobuff V2 Safe Harbor configuration
							request.Version = 2;
							request.LDCMode = 1; //Request Mode
							request.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							request.Version = 1;
						}
                        request.CommandNumber = (int)FENREVELFunctions.FENREVELCommandsVer2.SecureSaveDBConfiguration;
                        request.DataAsBytes = cmdargs;

						ProtoBuf.Serializer.Serialize<FENREVELPacket>(oMemoryStream, request);
                        byte[] bytePacket;
                        bytePacket = oMemoryStream.ToArray();

                        // The reply is deserialized as a string array, the same as in the other
                        // commands in this file.
                        Results = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(objOPCWCF.SecureFENREVELProtobuf(bytePacket,theUser(),theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) 
					{
						object[] Packet;
						Packet = new object[]{2, //uses the FENREVEL Packet, version 2
											1, //Request Mode
											RemoteSCADAHostingName, //Remote SCADA Server Name
											"", //Empty local FENREVEL Service.  Reserved for future use.  Use Empty string
											"SecureSaveDBConfiguration",
											new object[]{1, theUser(), theEncryptedPassword(), ConfigurationFilePath}};

						Results = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Packet)));
					}
					else
						Results = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSaveDBConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));

					// Because the method has no return value, the ErrorString set in this branch
					// is the only signal of the outcome. A Success reply leaves it unchanged.
					if (ReferenceEquals(Results, null))
                    {
						ErrorString = "Error Saving Data Logging Configuration";
					}
                    else if (Results[0] != "Success")
                    {
						ErrorString = Results[1];
					}
				}
                else
                {
					// Below version 128 nothing is sent, and only this message records that fact.
					ErrorString = "Unable to access service";
				}
					

			}
            catch (Exception ex)
            {
				// Same recovery steps as the other methods. Since there is no return value, the
				// exception text in ErrorString is all the caller receives.
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch (Exception) {
				}

				ErrorString = "Error Saving Data Logging Configuration\r\nException: " + ex.Message;
			}

		}

		/// <summary>
		/// Same shape as the Save overloads: without a ref ErrorString the caller cannot see a
		/// failure.
		/// </summary>
		[System.ComponentModel.Description("The LoadDataLoggingConfiguration Subroutine saves the current Data Logging configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        void LoadDataLoggingConfiguration(string ConfigurationFilePath)
		{
			string ErrorString = "Success";
			this.localLoadDataLoggingConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
		}
		[System.ComponentModel.Description("The LoadDataLoggingConfiguration Subroutine saves the current Data Logging configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        void LoadDataLoggingConfiguration(string ConfigurationFilePath, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			string ErrorString = "Success";
			this.localLoadDataLoggingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The LoadDataLoggingConfiguration Subroutine saves the current Data Logging configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        void LoadDataLoggingConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString))
				ErrorString = "Success";
			this.localLoadDataLoggingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The LoadDataLoggingConfiguration Subroutine saves the current Data Logging configuration to the specified file path.\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        void LoadDataLoggingConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString))
				ErrorString = "Success";
			this.localLoadDataLoggingConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// Parallels the save method line for line. It differs only in the
		/// SecureLoadDBConfiguration command, both as the protobuf enum member and as the legacy
		/// name, and in its error wording.
		/// </summary>
		private void localLoadDataLoggingConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			IOPCWCF objOPCWCF = null;

			ErrorString = "Success";

			try
            {
				objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                if (m_LastWelreZoVersion >= 128)
                {
                    string[] Results = null;
					if (m_LastWelreZoVersion >= 300 && objOPCWCF.UseProtobuf())
					{
                        Ver_User_Pass_String oVer_User_Pass_String = new Ver_User_Pass_String();
						oVer_User_Pass_String.Version = 1;
                        // Same three-way credential choice as in the save method: inline below
                        // 311, remote form at 311 or later with a host, defaults otherwise.
                        if (m_LastWelreZoVersion < 311)
                        {
							oVer_User_Pass_String.UserName = theUser();
							oVer_User_Pass_String.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							//Do not send these values in the protobuf when using the Remote SCADA Hosting functionality.  The
							//logic is handled by the ConfigPack
							oVer_User_Pass_String.UserName = "";
							oVer_User_Pass_String.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						oVer_User_Pass_String.StringValue = ConfigurationFilePath;

                        System.IO.MemoryStream ms = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize<Ver_User_Pass_String>(ms, oVer_User_Pass_String);
                        byte[] cmdargs;
                        cmdargs = ms.ToArray();
                        System.IO.MemoryStream oMemoryStream = new System.IO.MemoryStream();
                        FENREVELPacket request = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							//Use Protobuff V2 Safe Harbor configuration
							request.Version = 2;
							request.LDCMode = 1; //Request Mode
							request.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							request.Version = 1;
						}
                        // Like save, this command always comes from the Ver2 enum, even at version
                        // 311 or later.
                        request.CommandNumber = (int)FENREVELFunctions.FENREVELCommandsVer2.SecureLoadDBConfiguration;
                        request.DataAsBytes = cmdargs;

						ProtoBuf.Serializer.Serialize<FENREVELPacket>(oMemoryStream, request);
                        byte[] bytePacket;
                        bytePacket = oMemoryStream.ToArray();

                        Results = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(objOPCWCF.SecureFENREVELProtobuf(bytePacket,theUser(),theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) 
					{
						object[] Packet;
						Packet = new object[]{2, //uses the FENREVEL Packet, version 2
											1, //Request Mode
											RemoteSCADAHostingName, //Remote SCADA Server Name
											"", //Empty local FENREVEL Service.  Reserved for future use.  Use Empty string
											"SecureLoadDBConfiguration",
											new object[]{1, theUser(), theEncryptedPassword(), ConfigurationFilePath}};

						Results = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Packet)));
					}
					else
						Results = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureLoadDBConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath } })));

					// The outcome rules match save: a null reply gives a generic message, a
					// failure copies Results[1], and Success leaves ErrorString unchanged.
					if (ReferenceEquals(Results, null))
                    {
						ErrorString = "Error Loading Data Logging Configuration";
					}
                    else if (Results[0] != "Success")
                    {
						ErrorString = Results[1];
					}
				}
                else
                {
					ErrorString = "Unable to access service";
				}
					

			}
            catch (Exception ex)
            {
				// Recovery mirrors the save method; the ErrorString set in the catch is the only
				// failure report.
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch (Exception) {
				}

				ErrorString = "Error Loading Data Logging Configuration\r\nException: " + ex.Message;
			}

		}
		#endregion

		#region "Data Logging Exports"
		/// <summary>
		/// There is no ErrorString on these overloads. An empty string is the only failure value
		/// the caller can see.
		/// </summary>
		[System.ComponentModel.Description("The DataLoggingCSVHeaderString Function returns a String of comma-separated heading to be used with the DataLoggingCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        string DataLoggingCSVHeaderString()
		{
			return this.localDataLoggingCSVHeaderString("localhost", "");
		}
		[System.ComponentModel.Description("The DataLoggingCSVHeaderString Function returns a String of comma-separated heading to be used with the DataLoggingCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        string DataLoggingCSVHeaderString(string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			return this.localDataLoggingCSVHeaderString(NetworkNode, "");
		}
		[System.ComponentModel.Description("The DataLoggingCSVHeaderString Function returns a String of comma-separated heading to be used with the DataLoggingCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        string DataLoggingCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
			return localDataLoggingCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Unlike the other local methods, this one checks the result of GetOPCWCF for null and has
		/// no minimum-version check. Below 300, or without protobuf, it always uses the
		/// object-array path. It returns an empty string when there is no connection and when an
		/// exception is thrown.
		/// </summary>
		private string localDataLoggingCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
				NetworkNode = "localhost";
            IOPCWCF objOPCWCF = null;

			try
			{
				objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (objOPCWCF != null)
				{
					if (m_LastWelreZoVersion >= 300 && objOPCWCF.UseProtobuf())
					{
						System.IO.MemoryStream ms = new System.IO.MemoryStream();	
						FENREVELPacket request = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							//Use Protobuff V2 Safe Harbor configuration
							request.Version = 2;
							request.LDCMode = 1; //Request Mode
							request.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							request.Version = 1;
						}
						// No DataAsBytes is set because no arguments are sent. The reply is
						// deserialized directly as a single string, not as a string array.
						request.CommandNumber = (int)FENREVELFunctions.FENREVELCommandsVer2.DataLoggingCSVHeaderString;

						ProtoBuf.Serializer.Serialize<FENREVELPacket>(ms, request);
						byte[] bytePacket;
						bytePacket = ms.ToArray();
										
						return ProtoBuf.Serializer.Deserialize<string>(new System.IO.MemoryStream(objOPCWCF.SecureFENREVELProtobuf(bytePacket,theUser(),theEncryptedPassword(),!string.IsNullOrEmpty(RemoteSCADAHostingName))));

					}

					object[] LocResult = null;

					// The legacy path names the command CSVDBHeaderString, while the protobuf path
					// uses the DataLoggingCSVHeaderString enum member. Its only argument is a
					// one-element array holding 1.
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						object[] Packet;
						Packet = new object[]{2, //uses the FENREVEL Packet, version 2
												1, //Request Mode
												RemoteSCADAHostingName, //Remote SCADA Server Name
												"", //Empty local FENREVEL Service.  Reserved for future use.  Use Empty string
												"CSVDBHeaderString", 
												new object[]{1}};

						LocResult = (object[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Packet)));
					}
                    else
					{
						LocResult = (object[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "CSVDBHeaderString", new object[] {1}})));
					}

					// The header is the first element of the reply array, and Convert.ToString
					// gives an empty string for a null element. A null reply array throws, which
					// the catch turns into an empty string.
					return Convert.ToString(LocResult[0]);
				}
				return "";

			}
			catch (Exception)
            {
				// Same recovery as the other methods, but no message is kept, so the reason for
				// the failure is lost to the caller.
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch (Exception) {
				}
				return "";
			}
		}


		/// <summary>
		/// Always queries localhost with no remote host. The ErrorString filled by
		/// localDataLoggingCSVExport is a local variable that is then dropped, so only the returned
		/// array reaches the caller.
		/// </summary>
		[System.ComponentModel.Description("The DataLoggingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Data Logging Group.\rThis function is to be used in conjuction with the DataLoggingCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]public 
        string[] DataLoggingCSVExport()
		{
			string ErrorString = "Success";
			return this.localDataLoggingCSVExport("localhost", ref ErrorString, "");
		}
		#endregion
    }
}
