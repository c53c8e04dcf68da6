/*
 * Gives client-side access to alarm notification CSV export and import, recipe name listing, and
 * adding and removing recipe groups on a service reached through GetOPCWCF. Each public overload
 * fills in defaults and hands off to a private local method. That method obtains a client and
 * reads m_LastWelreZoVersion to choose between a protobuf FENREVELPacket sent to
 * SecureFENREVELProtobuf and a nested object array sent to SecureWelreZo. It then reads a reply
 * array whose first element is "Success" or not and whose second element is the reason. A
 * non-empty RemoteSCADAHostingName switches the request to its cloud form, which carries version 2
 * and the host name. On any exception the local methods set m_LastWelreZoVersion to 0, try to drop
 * the node's entry from m_colOPCWCF, and put the exception message in ErrorString.
 */
namespace BeldaTo
{
	using System;
	using System.ComponentModel;
	using System.IO;
	using ProtoBuf;

	public partial class Config
	{
        /// <summary>
        /// Always targets "localhost" with no cloud host and keeps the error text in a local
        /// variable, so a caller of this form sees a failure only as an empty array.
        /// </summary>
        [Description("The AlarmNotificationCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Alarm Notification Group.\rThis function is to be used in conjuction with the AlarmNotificationCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] AlarmNotificationCSVExport()
        {
        	// localAlarmNotificationCSVExport overwrites this value before reading it, so the
        	// initial "Success" only meets C#'s rule that a ref argument must be definitely
        	// assigned.
        	string ErrorString = "Success";
            return localAlarmNotificationCSVExport("localhost", ref ErrorString, "");
        }
	
		/// <summary>
		/// A null or empty NetworkNode becomes "localhost". Errors stay local here too, so only the
		/// returned array shows the outcome.
		/// </summary>
		[Description("The AlarmNotificationCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Alarm Notification Group.\rThis function is to be used in conjuction with the AlarmNotificationCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] AlarmNotificationCSVExport(string NetworkNode)
		{ 
			if( string.IsNullOrEmpty(NetworkNode) )
				NetworkNode = "localhost";
			string ErrorString = "Success";
			return localAlarmNotificationCSVExport(NetworkNode, ref ErrorString, "");
		}
        
        /// <summary>
        /// Exposes ErrorString to the caller. Replacing an empty value with "Success" does not
        /// change the outcome, because the local method assigns ErrorString before doing any other
        /// work.
        /// </summary>
        [Description("The AlarmNotificationCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Alarm Notification Group.\rThis function is to be used in conjuction with the AlarmNotificationCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] AlarmNotificationCSVExport(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localAlarmNotificationCSVExport(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty RemoteSCADAHostingName keeps the request local; any other value sends it
        /// to that cloud host. NetworkNode still selects the client through GetOPCWCF.
        /// </summary>
        [Description("The AlarmNotificationCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Alarm Notification Group.\rThis function is to be used in conjuction with the AlarmNotificationCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] AlarmNotificationCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localAlarmNotificationCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Fetches the alarm notification group rows. It returns an empty array when the version is
        /// below 128, when the reply is null or not "Success", or when any exception occurs;
        /// otherwise it returns every reply element after the first. ErrorString stays "Success"
        /// only when the reply starts with "Success".
        /// </summary>
        private string[] localAlarmNotificationCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Empty rather than null, so every early exit and every failed reply still gives
            // callers an array they can enumerate.
            string[] ReturnVal = new string[]{};
            string[] ReceivedStrings = null;
            object[] SendStrings;
            // Normalized here as well, so that GetOPCWCF and the m_colOPCWCF.Remove call in the
            // catch both see the same node name.
            if( string.IsNullOrEmpty(NetworkNode) )
				NetworkNode = "localhost";

            IOPCWCF wcf = null;
            // Replaces whatever the caller passed, so ErrorString ends as "Success" unless a later
            // branch overwrites it.
            ErrorString = "Success";
            try
            {
                // Any exception thrown while obtaining the client goes to the catch, which reports
                // it under the "Error obtaining Alarm Notification Groups" prefix.
                wcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Both the version check and the protobuf choice read m_LastWelreZoVersion. It
                // is expected to be refreshed by GetOPCWCF, and any exception resets it to 0.
                // Below 128 the service is treated as unreachable.
                if (m_LastWelreZoVersion >= 128)
                {
                    // Protobuf framing is used only from version 300 on, and only when the client
                    // reports support for it. Otherwise the request is sent as a nested object
                    // array through SecureWelreZo.
                    if (m_LastWelreZoVersion >= 300 && wcf.UseProtobuf())
                    {
                        // Request body for the protobuf path. Its Version of 1 is set
                        // independently of packet.Version further down.
                        Ver_User_Pass user = new Ver_User_Pass();
                        user.Version = 1;
						// Before version 311 the plain user name and encrypted password travel
						// inside the payload. From 311 on, they are set only for a cloud host, and
						// then as an empty user name plus the AB value. A local 311+ request
						// leaves both fields unset and relies on the credentials passed to
						// SecureFENREVELProtobuf.
						if(m_LastWelreZoVersion < 311)
			            {
                        	user.UserName = theUser();
                        	user.EncryptedPassword = theEncryptedPassword();
		            	}
		            	else
		            	{
		            		if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                  			{
		            			user.UserName = ""; 
		            			user.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                  			}
		            	}
                        // The body is serialized first and its bytes become DataAsBytes, so the
                        // packet wraps a body that is already encoded rather than a nested
                        // message.
                        MemoryStream msUser = new MemoryStream();
                        Serializer.Serialize(msUser, user);
                        byte[] sbyteUser = msUser.ToArray();

                        MemoryStream msPacket = new MemoryStream();
                        FENREVELPacket packet = new FENREVELPacket();

                        // A cloud request sets packet Version 2, LDCMode 1 and LDCHost. A local
                        // request sets only Version 1 and leaves the other two fields at their
                        // defaults.
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                        	packet.Version = 2;                        	
                        	packet.LDCMode = 1;
                        	packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        	packet.Version = 1;

                        // The legacy path names the same command with the string in its
                        // SendStrings; this branch uses the number instead.
                        packet.CommandNumber = 259;     //SecureGetCSVAlarmNotificationStrings
                        packet.DataAsBytes = sbyteUser;
                        Serializer.Serialize(msPacket, packet);
                        byte[] packed = msPacket.ToArray();
                        // Credentials travel alongside the packet at every protobuf version. The
                        // final flag is true exactly when a cloud host was given.
                        byte[] configReceived = wcf.SecureFENREVELProtobuf(packed, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        
                        // Stays false for versions 300 to 310, so their reply bytes are
                        // deserialized exactly as received.
                        bool AccessDenied = false;
                        // From 311 on, the reply bytes are unpacked with ConfigUnPack before
                        // deserialization. The unpack uses a key computed from the user and the
                        // encrypted password, plus an instance ID.
                        if(m_LastWelreZoVersion >= 311)
			            {
			            	// A cloud request uses the computed value itself as the instance ID; a
			            	// local request asks the client for BaseInstanceID.
			            	string instanceID = "";
							if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
								instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							else
								instanceID = wcf.BaseInstanceID();
							// An unpack failure is not rethrown. It becomes a reply shaped like a
							// service error, {"Error", "Invalid security access."}, so the shared
							// handling below sets ErrorString to that text and returns the empty
							// array. The catch's version reset and client removal do not run on
							// this path.
							try
							{
	            				configReceived = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, configReceived);
		                  	}
							catch(Exception)
							{
		                  		ReceivedStrings = new string[2];
                				ReceivedStrings[0] = "Error";
                				ReceivedStrings[1] = "Invalid security access.";
                				AccessDenied = true;
		      				}
		            	}
							
						// Skipped after an unpack failure, so the synthetic two-element reply is
						// kept and not overwritten by deserializing bytes that could not be
						// unpacked.
						if(!AccessDenied)        
                        	ReceivedStrings = Serializer.Deserialize<string[]>(new MemoryStream(configReceived)); 
                    }
                    else
                    { 			
                  		// The legacy path runs below version 300, or when UseProtobuf() is false.
                  		// ClassByteConvert turns the nested object array into bytes, and the reply
                  		// bytes are cast back to a string array.
                  		if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                  		{   
							// Cloud form: 2 and 1, then the host, an empty string, the command
							// name and the argument array. The argument array holds 1, the user,
							// the encrypted password and null, because export sends no payload.
							SendStrings = new object[]{2, 1, RemoteSCADAHostingName, "", "SecureGetCSVAlarmNotificationStrings", new object[]{1, theUser(), theEncryptedPassword(), null}};
							ReceivedStrings = (string[])ClassByteConvert.FromByte(wcf.SecureWelreZo(ClassByteConvert.ToByte(SendStrings)));
	                  	}
	                  	else
	                  	{   
							// The local form drops the host fields and sends 1, the command name
							// and the same argument array.
							SendStrings = new object[]{1, "SecureGetCSVAlarmNotificationStrings", new object[]{1, theUser(), theEncryptedPassword(), null}};
							ReceivedStrings = (string[])ClassByteConvert.FromByte(wcf.SecureWelreZo(ClassByteConvert.ToByte(SendStrings)));
	                  	}
	              	}
                    // A null reply leaves ReturnVal as the empty array and sets only the generic
                    // error text.
                    if( ReceivedStrings == null )
					{
		            	ErrorString = "Error obtaining Alarm Notification Groups";
					}
					else
					{
				  		// An empty reply array makes this index throw, and a one-element reply
				  		// that is not "Success" makes the read of element 1 throw. Both cases end
				  		// in the catch below, which resets the version and removes the client.
				  		if( ReceivedStrings[0] == "Success" )
						{
							//First String is Success/Fail,  Second String is Reason, Header and Rows follow
							ReturnVal = new string[(ReceivedStrings.GetLength(0) - 2) + 1];
							for(int Counter = 1; Counter < ReceivedStrings.GetLength(0); Counter ++)
								ReturnVal[Counter-1] = ReceivedStrings[Counter];
						}
						else
						{
							//First String is Success/Fail,  Second String is Reason.
							ErrorString = ReceivedStrings[1];
						}
					}
                }
                else
                {
                	// Reached when m_LastWelreZoVersion is below 128 and GetOPCWCF did not throw.
                	// No client is removed on this path.
                	ErrorString = "Unable to access service";
                    return ReturnVal;
                }
            }
            catch (Exception ex)
            {
                // Every operation in this file reads this field, so the reset affects whichever
                // one checks it next.
                m_LastWelreZoVersion = 0;
                // Failures of Remove are swallowed, so the error text below is still set and the
                // empty array is still returned.
                try
                {
                	//remove copy of WCF Client stored
               		m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                // The exception message follows a CR-LF after the same generic text used for a
                // null reply, so the first line of ErrorString is identical either way.
                ErrorString = "Error obtaining Alarm Notification Groups\r\n" +
                              "Exception: " + ex.Message;
                return new string[]{};
            }
			// Both success and a failure reported by the service leave through here. Callers tell
			// them apart by ErrorString, because both can produce an empty array.
			return ReturnVal;
        }

        /// <summary>
        /// Targets localhost with no cloud host and keeps the error text local. The caller sees
        /// only the status string: null when the service reports a failure, "" when it is
        /// unreachable.
        /// </summary>
        [Description("The AlarmNotificationCSVImport Function is used to import comma-separated strings to the Alarm Notification configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the AlarmNotificationCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Notification Group Name column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string AlarmNotificationCSVImport(string[] CSVStrings)
        {
            string ErrorString = "Success";
            return localAlarmNotificationCSVImport(CSVStrings, "localhost", ref ErrorString, "");
        }
        
        /// <summary>
        /// A null or empty NetworkNode becomes "localhost". The CSV array is passed through
        /// unchanged.
        /// </summary>
        [Description("The AlarmNotificationCSVImport Function is used to import comma-separated strings to the Alarm Notification configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the AlarmNotificationCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Notification Group Name column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string AlarmNotificationCSVImport(string[] CSVStrings, string NetworkNode)
        {
            if( string.IsNullOrEmpty(NetworkNode) )
				NetworkNode = "localhost";
			string ErrorString = "Success";
            return localAlarmNotificationCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }
        
        /// <summary>
        /// ErrorString becomes visible here, but the local method replaces its incoming value.
        /// </summary>
        [Description("The AlarmNotificationCSVImport Function is used to import comma-separated strings to the Alarm Notification configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the AlarmNotificationCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Notification Group Name column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string AlarmNotificationCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localAlarmNotificationCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// A non-empty RemoteSCADAHostingName routes the import to that cloud host; NetworkNode
        /// still picks the client.
        /// </summary>
        [Description("The AlarmNotificationCSVImport Function is used to import comma-separated strings to the Alarm Notification configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the AlarmNotificationCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Notification Group Name column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string AlarmNotificationCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localAlarmNotificationCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
                
        /// <summary>
        /// Sends the CSV rows for import and returns the reply's second element on success. The
        /// return value separates three outcomes: the reason text on success, null when the reply
        /// is null or reports failure, and "" when the service is unreachable or an exception
        /// occurs.
        /// </summary>
        private string localAlarmNotificationCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Starts as null rather than "", so a failed reply can be told apart from the
            // unreachable and exception paths, which return "".
            string ReturnVal = null;
            string[] ReceivedStrings = null;
            object[] SendStrings;
            if( string.IsNullOrEmpty(NetworkNode) )
				NetworkNode = "localhost";

            IOPCWCF wcf = null;
            // Overwrites the caller's value at the start, as the export path does.
            ErrorString = "Success";
            try
            {
                wcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && wcf.UseProtobuf())
                    {
                    	// The credential fields follow the same version and cloud rules as the
                    	// export body. This body also carries the CSV rows in StringValues.
                    	Ver_User_Pass_Strings user = new Ver_User_Pass_Strings();
                        user.Version = 1;
						if(m_LastWelreZoVersion < 311)
			            {
                        	user.UserName = theUser();
                        	user.EncryptedPassword = theEncryptedPassword();
						}
						else
		            	{
		            		if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                  			{
		            			user.UserName = ""; 
		            			user.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                  			}
		            	}
                        // The whole array goes into the body, header row included. No check on the
                        // CSV content is made before sending.
                        user.StringValues = CSVStrings;
                        MemoryStream msUser = new MemoryStream();
                        Serializer.Serialize(msUser, user);
                        byte[] sbyteUser = msUser.ToArray();

                        MemoryStream msPacket = new MemoryStream();
                        FENREVELPacket packet = new FENREVELPacket();
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                        	packet.Version = 2;
                        	packet.LDCMode = 1;
                        	packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        	packet.Version = 1;
                        // Only a local request at version 311 or later gets the packed body and
                        // command 1257. Cloud requests at any version, and local requests from 300
                        // to 310, send the unpacked body as command 257.
                        if(m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                        	packet.CommandNumber = 1257;     //SecureCSVImportAlarmNotifications
                        	// The packed bytes replace sbyteUser, so DataAsBytes below carries
                        	// packed bytes in this branch and the plain serialized body otherwise.
                        	// The key comes from the user and the encrypted password, and the
                        	// instance ID comes from the client.
                        	sbyteUser = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), wcf.BaseInstanceID(), sbyteUser);
						}
						else
						{
                        	packet.CommandNumber = 257;     //SecureCSVImportAlarmNotifications
						}
                        packet.DataAsBytes = sbyteUser;
                        Serializer.Serialize(msPacket, packet);
                        byte[] packed = msPacket.ToArray();

                        // Unlike the export path, the reply bytes are deserialized directly with
                        // no unpack step. A deserialization failure goes to the catch.
                        ReceivedStrings = Serializer.Deserialize<string[]>(new MemoryStream(
                            wcf.SecureFENREVELProtobuf(packed, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {    
                  		// Legacy argument arrays carry the CSV array as their fourth element, in
                  		// the slot where export sends null.
                  		if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                  		{   
							SendStrings = new object[]{2, 1, RemoteSCADAHostingName, "", "SecureCSVImportAlarmNotifications", new object[]{1, theUser(), theEncryptedPassword(), CSVStrings}};
							ReceivedStrings = (string[])ClassByteConvert.FromByte(wcf.SecureWelreZo(ClassByteConvert.ToByte(SendStrings)));
	                  	}
	                  	else
	                  	{
							SendStrings = new object[]{1, "SecureCSVImportAlarmNotifications", new object[]{1, theUser(), theEncryptedPassword(), CSVStrings}};
							ReceivedStrings = (string[])ClassByteConvert.FromByte(wcf.SecureWelreZo(ClassByteConvert.ToByte(SendStrings)));
	                  	}
	              	}
				    // A null reply sets the error text and leaves ReturnVal null.
				    if( ReceivedStrings == null )
					{
		            	ErrorString = "Error Importing Alarm Notification Groups";
					}
					else
					{
				  		// On success only the second element is returned and any further elements
				  		// are ignored. An empty array, or a one-element reply that is not
				  		// "Success", throws when indexed and is reported through the catch.
				  		if( ReceivedStrings[0] == "Success" )
						{
							//First String is Success/Fail,  Second String is Reason
							ReturnVal = ReceivedStrings[1];
						}
						else
						{
							//First String is Success/Fail,  Second String is Reason.
							ErrorString = ReceivedStrings[1];
						}
					}
                }
                else
                {
                	// Returns "" rather than null, which matches the unreachable result in the
                	// Description.
                	ErrorString = "Unable to access service";
                    return "";
                }

                // Both success (the reason text) and a failure reported by the service (null)
                // return here, with ErrorString telling them apart.
                return ReturnVal;
            }
            catch (Exception ex)
            {
                // The same recovery as export: reset the shared version, try to drop the cached
                // client, and return "" with the exception message added to ErrorString.
                m_LastWelreZoVersion = 0;
                try
                {
                	//remove copy of WCF Client stored
           	    	m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Importing Alarm Notification Groups\r\n" +
                              "Exception: " + ex.Message;
                return "";
            }
        }
        
        /// <summary>
        /// Targets localhost as a local request, so errors are visible only as an empty array.
        /// </summary>
        [Description("The GetRecipeNames Function returns a list of the Recipe Groups.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetRecipeNames()
        {
        	string ErrorString = "Success";
            return localGetRecipeNames("localhost", ref ErrorString, "");
        }
	
		/// <summary>
		/// A null or empty NetworkNode becomes "localhost" before the call, and ErrorString stays
		/// local.
		/// </summary>
		[Description("The GetRecipeNames Function returns a list of the Recipe Groups.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetRecipeNames(string NetworkNode)
		{
			if( string.IsNullOrEmpty(NetworkNode) )
				NetworkNode = "localhost";
			string ErrorString = "Success";
			return localGetRecipeNames(NetworkNode, ref ErrorString, "");
		}

        /// <summary>
        /// ErrorString is exposed to the caller, but the local method replaces its incoming value.
        /// </summary>
        [Description("The GetRecipeNames Function returns a list of the Recipe Groups.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetRecipeNames(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetRecipeNames(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// A non-empty RemoteSCADAHostingName selects cloud routing; otherwise the request is
        /// local.
        /// </summary>
        [Description("The GetRecipeNames Function returns a list of the Recipe Groups.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetRecipeNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetRecipeNames(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Lists the recipe groups. Control flow and return shapes match the alarm notification
        /// export: an empty array on any failure, otherwise every reply element after the first.
        /// Unlike export, the protobuf reply is never unpacked, whatever the version.
        /// </summary>
        private string[] localGetRecipeNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            string[] ReturnVal = new string[]{};
            string[] ReceivedStrings = null;
            object[] SendStrings;
            if( string.IsNullOrEmpty(NetworkNode) )
				NetworkNode = "localhost";

            IOPCWCF wcf = null;
            ErrorString = "Success";
            try
            {
                wcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && wcf.UseProtobuf())
                    {
                        // The stream is created before the body is filled in; serialization
                        // happens only after the credential fields are set below.
                        MemoryStream msUser = new MemoryStream();
                        // The credential rules match the other protobuf bodies. This command
                        // carries no payload beyond them.
                        Ver_User_Pass user = new Ver_User_Pass();
                        user.Version = 1;
						if(m_LastWelreZoVersion < 311)
			            {
                        	user.UserName = theUser();
                        	user.EncryptedPassword = theEncryptedPassword();
						}
		            	else
		            	{
		            		if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                  			{
		            			user.UserName = ""; 
		            			user.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                  			}
		            	}
                        Serializer.Serialize(msUser, user);
                        byte[] sbyteUser = msUser.ToArray();

                        MemoryStream msPacket = new MemoryStream();
                        FENREVELPacket packet = new FENREVELPacket();
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                        	packet.Version = 2;
                        	packet.LDCMode = 1;
                        	packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        	packet.Version = 1;

                        // Command 223 is used at every protobuf version; there is no packed
                        // variant for this command.
                        packet.CommandNumber = 223;     //SecureGetRecipeNames
                        packet.DataAsBytes = sbyteUser;
                        Serializer.Serialize(msPacket, packet);
                        byte[] packed = msPacket.ToArray();

                        ReceivedStrings = Serializer.Deserialize<string[]>(new MemoryStream(
                            wcf.SecureFENREVELProtobuf(packed, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        // Legacy argument arrays for this command have three elements and no
                        // payload slot, unlike the export and import arrays.
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                  		{  
                        	SendStrings = new object[]{2, 1, RemoteSCADAHostingName, "", "SecureGetRecipeNames", new object[]{1, theUser(), theEncryptedPassword()}};
	                        ReceivedStrings = (string[])ClassByteConvert.FromByte(wcf.SecureWelreZo(ClassByteConvert.ToByte(SendStrings)));
	                   	}
	                   	else
	                   	{
                        	SendStrings = new object[]{1, "SecureGetRecipeNames", new object[]{1, theUser(), theEncryptedPassword()}};
	                        ReceivedStrings = (string[])ClassByteConvert.FromByte(wcf.SecureWelreZo(ClassByteConvert.ToByte(SendStrings)));
	                   	} 
	               	}
				    // A null reply keeps ReturnVal as the initial empty array.
				    if( ReceivedStrings == null )
					{
		            	ErrorString = "Error obtaining Recipe Names";
					}
					else
					{
				  		if( ReceivedStrings[0] == "Success" )
						{
							//First String is Success/Fail,  Second String is Reason, Header and Rows follow
							ReturnVal = new string[(ReceivedStrings.GetLength(0) - 2) + 1];
							for(int Counter = 1; Counter < ReceivedStrings.GetLength(0); Counter ++)
								ReturnVal[Counter-1] = ReceivedStrings[Counter];
						}
						else
						{
							//First String is Success/Fail,  Second String is Reason.
							ErrorString = ReceivedStrings[1];
						}
					}
                }
                else
                {
                	// A version below 128 returns the initial empty array with the "Unable to
                	// access service" text.
                	ErrorString = "Unable to access service";
                    return ReturnVal;
                }
                
				// Success and a failure reported by the service both return here. An empty array
				// with ErrorString still "Success" means the reply held only its first element.
				return ReturnVal;
            }
            catch (Exception ex)
            {
                // The same recovery as the other operations: reset the version to 0, try to remove
                // the cached client while ignoring failures, and return a fresh empty array with
                // the exception message in ErrorString.
                m_LastWelreZoVersion = 0;
                try
                {
                	//remove copy of WCF Client stored
               		m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error obtaining Recipe Names\r\n" +
                              "Exception: " + ex.Message;
                return new string[]{};
            }
            
        }
        
        /// <summary>
        /// Targets localhost as a local request, so the caller sees only -1, 0 or 1.
        /// </summary>
        [Description("The AddRecipeGroup Function adds a Recipe Group to the existing Recipe configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group already exists or adding the Group failed.\rGroup is the name of the Group to add.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddRecipeGroup(string Group)
        {
			string ErrorString = "Success";
            return localAddRecipeGroup(Group, "localhost", ref ErrorString, "");
        }
	
		/// <summary>
		/// A null or empty NetworkNode becomes "localhost", and ErrorString stays local.
		/// </summary>
		[Description("The AddRecipeGroup Function adds a Recipe Group to the existing Recipe configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group already exists or adding the Group failed.\rGroup is the name of the Group to add.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public int AddRecipeGroup(string Group, string NetworkNode)
		{ 
			if( string.IsNullOrEmpty(NetworkNode) )
				NetworkNode = "localhost";
			string ErrorString = "Success";
			return localAddRecipeGroup(Group, NetworkNode, ref ErrorString, "");
		}

        /// <summary>
        /// ErrorString is exposed to the caller, but the local method replaces its incoming value.
        /// </summary>
        [Description("The AddRecipeGroup Function adds a Recipe Group to the existing Recipe configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group already exists or adding the Group failed.\rGroup is the name of the Group to add.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddRecipeGroup(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localAddRecipeGroup(Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// A non-empty RemoteSCADAHostingName routes the add to that cloud host.
        /// </summary>
        [Description("The AddRecipeGroup Function adds a Recipe Group to the existing Recipe configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group already exists or adding the Group failed.\rGroup is the name of the Group to add.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddRecipeGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localAddRecipeGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Adds one recipe group and maps the outcome to an int. It returns -1 when the version is
        /// below 128 or any exception occurs, 1 when the reply's first element is "Success", and 0
        /// for a null reply or a failure reply. Reply handling is repeated inside each of the three
        /// send branches instead of following them, so a change to it must be made in all three.
        /// </summary>
        private int localAddRecipeGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if( string.IsNullOrEmpty(NetworkNode) )
				NetworkNode = "localhost";

            IOPCWCF wcf = null;
            ErrorString = "Success";
            try
            {
                wcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Declared inside the try, so the catch cannot read it and returns -1 directly.
                bool ReturnVal = false;
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && wcf.UseProtobuf())
                    {
						// This body type carries one string, the group name in StringValue,
						// alongside the credentials.
						Ver_User_Pass_String user = new Ver_User_Pass_String();
                        user.Version = 1;
						if(m_LastWelreZoVersion < 311)
			            {
                        	user.UserName = theUser();
                        	user.EncryptedPassword = theEncryptedPassword();
						}
		            	else
		            	{
		            		if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                  			{
		            			user.UserName = ""; 
		            			user.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                  			}
		            	}
                        // Group is passed unchanged, and a null or empty name is not checked
                        // before sending.
                        user.StringValue = Group;
                        MemoryStream msUser = new MemoryStream();
                        Serializer.Serialize(msUser, user);
                        byte[] sbyteUser = msUser.ToArray();

                        MemoryStream msPacket = new MemoryStream();
                        FENREVELPacket packet = new FENREVELPacket();
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                        	packet.Version = 2;
                        	packet.LDCMode = 1;
                        	packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        	packet.Version = 1;

                        // Sent at every protobuf version, with no packed variant and no unpacking
                        // of the reply.
                        packet.CommandNumber = 220;     //SecureAddRecipe
                        packet.DataAsBytes = sbyteUser;
                        Serializer.Serialize(msPacket, packet);
                        byte[] packed = msPacket.ToArray();

                        string[] ReceivedStrings = Serializer.Deserialize<string[]>(new MemoryStream(
                            wcf.SecureFENREVELProtobuf(packed, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));

                        // Only element 0 decides between 1 and 0. The rest of the reply is read
                        // only as error text.
                        if (ReceivedStrings == null)
                        {
                            ErrorString = "Error Adding Recipe";
                        }
                        else
                        {
                  		    // An empty reply array throws here and yields -1 through the catch
                  		    // rather than 0.
                  		    if( ReceivedStrings[0] == "Success" )
			    			    ReturnVal = true;
						  	else
						  	{
								//First String is Success/Fail,  Second String is Reason.
								ErrorString = ReceivedStrings[1];
							}
                        }
                        
                    }
                    else
                    {    
                  	    // Legacy argument arrays carry the group name as their fourth element.
                  	    if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                  	    {
                            // Cloud form with 2, 1 and the host. Its reply is checked the same way
                            // as in the protobuf branch.
                            object[] SendStrings = new object[]{2, 1, RemoteSCADAHostingName, "", "SecureAddRecipe", new object[]{1, theUser(), theEncryptedPassword(), Group}};
                            string[] ReceivedStrings = (string[])ClassByteConvert.FromByte(wcf.SecureWelreZo(ClassByteConvert.ToByte(SendStrings)));
					
					        if( ReceivedStrings == null )
					        {
					        	ErrorString = "Error Adding Recipe";
					        }
					        else
					        {
				    		    if( ReceivedStrings[0] == "Success" )
			    				    ReturnVal = true;
						  		else
						  		{
									//First String is Success/Fail,  Second String is Reason.
									ErrorString = ReceivedStrings[1];
								}
							}
						}
						else
						{
	                        // Local form with the same reply checks, so a failure reply sets
	                        // ErrorString to its second element and returns 0.
	                        object[] SendStrings = new object[]{1, "SecureAddRecipe", new object[]{1, theUser(), theEncryptedPassword(), Group}};
                            string[] ReceivedStrings = (string[])ClassByteConvert.FromByte(wcf.SecureWelreZo(ClassByteConvert.ToByte(SendStrings)));
					
					        if( ReceivedStrings == null )
					        {
					        	ErrorString = "Error Adding Recipe";
					        }
					        else
					        {
				    		    if( ReceivedStrings[0] == "Success" )
			    				    ReturnVal = true;
						  		else
						  		{
									//First String is Success/Fail,  Second String is Reason.
									ErrorString = ReceivedStrings[1];
								}
							}
						}
	               	}
                }
                else
                {
                	// This path and the catch both return -1, so callers can tell an unreachable
                	// service from an exception only by ErrorString.
                	ErrorString = "Unable to access service";
                    return -1;
                }

                // For example, a reply {"Success", ...} sets ReturnVal and gives 1, while
                // {"Error", "reason"} leaves it false, sets ErrorString to "reason", and gives 0.
                if (ReturnVal)
                    return 1;
                else
                    return 0;
            }
            catch (Exception ex)
            {
                // The same shared recovery as the other operations: the version resets to 0 and
                // the cached client is dropped if possible.
                m_LastWelreZoVersion = 0;
                try
                {
                	//remove copy of WCF Client stored
                	m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                // The exception message follows the same generic text used for a null reply,
                // separated by a CR-LF.
                ErrorString = "Error Adding Recipe\r\n" +
                              "Exception: " + ex.Message;
                return -1 ;
            }
        
        }

        /// <summary>
        /// Targets localhost with no cloud host and keeps the error text local, so the int result
        /// is the only outcome the caller sees.
        /// </summary>
        [Description("The RemoveRecipeGroup Function removes a Recipe Group from the existing Recipe configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group does not exist or removing the Group failed.\rGroup is the name of the Group to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveRecipeGroup(string Group)
        {
			string ErrorString = "Success";
            return localRemoveRecipeGroup(Group, "localhost", ref ErrorString, "");
        }
	
		/// <summary>
		/// A null or empty NetworkNode becomes "localhost" before the call. As in the
		/// single-argument form, ErrorString stays local.
		/// </summary>
		[Description("The RemoveRecipeGroup Function removes a Recipe Group from the existing Recipe configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Group does not exist or removing the Group failed.\rGroup is the name of the Group to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public int RemoveRecipeGroup(string Group, string NetworkNode)
		{ 
			if( string.IsNullOrEmpty(NetworkNode) )
				NetworkNode = "localhost";
			string ErrorString = "Success";
			return localRemoveRecipeGroup(Group, NetworkNode, ref ErrorString, "");
		}
	}
}
