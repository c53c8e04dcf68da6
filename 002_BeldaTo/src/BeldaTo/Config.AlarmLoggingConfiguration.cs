/*
 * Sends alarm logging configuration requests to a FENREVEL service. The requests save or load the
 * configuration through a file path that the service resolves, fetch the CSV header, export the
 * alarm logging groups as CSV rows, and pass CSV rows on for import. The public overloads only
 * fill in defaults, localhost for an empty node and Success for an empty status, and then call the
 * private local* workers. Each worker gets a connection from GetOPCWCF and reads the version held
 * in m_LastWelreZoVersion. It then builds either a protobuf FENREVELPacket, when the version is at
 * least 300 and the connection's UseProtobuf returns true, or a classic object array for
 * SecureWelreZo, with a hosted or a direct envelope chosen by RemoteSCADAHostingName. When an
 * exception reaches a worker's outer handler, the worker resets the shared m_LastWelreZoVersion to
 * 0 and removes the node's entry from m_colOPCWCF.
 */
using Microsoft.Win32;
using System;
using System.ComponentModel;
using System.Runtime.ConstrainedExecution;
using System.Runtime.Versioning;
using System.Security.Permissions;
using ProtoBuf;
using System.IO;

namespace BeldaTo
{
	partial class Config
	{
        /// <summary>
        /// This overload always targets localhost with no hosted route. The status string it
        /// creates is a local that is never handed back, so a caller of this overload cannot tell
        /// whether the save succeeded; use an overload with ref ErrorString for that.
        /// </summary>
        [Description("The SaveAlarmLoggingConfiguration Subroutine saves the current Alarm Logging configuration to the specified file path." +
            "\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveAlarmLoggingConfiguration (string ConfigurationFilePath)
        {
            // Assume Success unless an error occurs.
            string ErrorString = "Success";
            // An empty remote hosting name makes the worker choose the direct envelope in both the
            // protobuf path and the classic path.
            localSaveAlarmLoggingConfiguration (ConfigurationFilePath, "localhost", ref ErrorString, "");
        }
        
		/// <summary>
		/// Adds a network node, and a null or empty node becomes localhost. As in the shortest
		/// overload, the status stays local and the caller does not see it.
		/// </summary>
		[Description("The SaveAlarmLoggingConfiguration Subroutine saves the current Alarm Logging configuration to the specified file path." +
        	"\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveAlarmLoggingConfiguration (string ConfigurationFilePath, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			// Assume Success unless an error occurs.
			string ErrorString = "Success";
			localSaveAlarmLoggingConfiguration (ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}

		/// <summary>
		/// Reports the outcome through ErrorString. The empty-to-Success default set here does not
		/// last: the worker overwrites ErrorString with Success before it contacts the service, and
		/// afterwards with any failure text.
		/// </summary>
		[Description("The SaveAlarmLoggingConfiguration Subroutine saves the current Alarm Logging configuration to the specified file path." +
        	"\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveAlarmLoggingConfiguration (string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			// An ErrorString that already holds text is not an input either, because the worker
			// replaces it no matter what.
			if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
			localSaveAlarmLoggingConfiguration (ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}

		/// <summary>
		/// Full overload. A non-empty RemoteSCADAHostingName sends the request through the named
		/// hosting service in a version 2 packet, or in the classic hosted envelope, instead of
		/// straight to the node.
		/// </summary>
		[Description("The SaveAlarmLoggingConfiguration Subroutine saves the current Alarm Logging configuration to the specified file path." +
        	"\rConfigurationFilePath is the file path to save in reference to the FENREVEL Service." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveAlarmLoggingConfiguration (string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
			localSaveAlarmLoggingConfiguration (ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Does the save. It takes the connection, checks the service version, sends the path with
		/// either protobuf command 91 or the classic SecureSaveAlarmDBConfiguration call, and then
		/// turns the string array reply into ErrorString. It returns nothing, so ErrorString is the
		/// only result, and it ends as Success only when the reply's first element is Success.
		/// </summary>
		private void localSaveAlarmLoggingConfiguration (string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// The node name is needed both by GetOPCWCF and as the key removed from m_colOPCWCF on
			// failure, so an empty name is made localhost before either use.
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			IOPCWCF theOPCWCF = null;
			// Assume Success unless an error occurs.
			ErrorString = "Success";
			try
			{
				// GetOPCWCF can throw. Any exception from here on goes to the catch block below,
				// which also clears the cached connection for this node.
				theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// GetOPCWCF is expected to record the service version in m_LastWelreZoVersion;
				// any value below 128 counts as unreachable.
				if (m_LastWelreZoVersion >= 128)
				{
                    // Both branches below must leave ret as a string array whose element 0 is
                    // Success, or whose element 1 holds the service's error text. If ret stays
                    // null, a generic save error is reported.
                    string[] ret = null;
                    // Protobuf needs both conditions, so a service of version 300 or higher whose
                    // connection returns false from UseProtobuf still takes the classic branch.
                    // The && also means UseProtobuf is not called on older services.
                    if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                    {
                        // *** Begin Protocol Buffers Section ***
                        Ver_User_Pass_String arg = new Ver_User_Pass_String();
                        // This is the layout version of Ver_User_Pass_String. It is separate from
                        // the packet version set on p further down.
                        arg.Version = 1;
                        // Services below 311 expect the user name and encrypted password inside
                        // the argument; from 311 on they travel on the SecureFENREVELProtobuf call
                        // itself, and only a cloud-hosted route also carries the computed value
                        // here, with an empty user name.
                        if (m_LastWelreZoVersion < 311)
                        {
                            // Only in this branch do the user name and encrypted password go
                            // inside the serialized argument itself.
                            arg.UserName = theUser();
                            arg.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            arg.UserName = "";
                            // ComputeABAsString derives its value from the current user and
                            // encrypted password. The export worker uses the same call to build
                            // the key for unpacking its reply.
                            arg.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // No local file is opened or checked here; the path is only serialized
                        // into the request.
                        arg.StringValue = ConfigurationFilePath;
                        MemoryStream ABMS2 = new MemoryStream();
                        // The argument is serialized on its own and stored as raw bytes in the
                        // packet's DataAsBytes, so the packet carries a nested protobuf message.
                        Serializer.Serialize<Ver_User_Pass_String>(ABMS2, arg);
                        byte[] ABData2 = ABMS2.ToArray();
                        byte[] ABBytes;

                        MemoryStream MS = new MemoryStream();
                        FENREVELPacket p = new FENREVELPacket();
                        // A hosted route uses packet version 2 with LDCMode 1 and the host name. A
                        // direct route uses version 1 and leaves those two fields unset.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            p.Version = 2;
                            p.LDCMode = 1;
                            p.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            p.Version = 1;
                        }
                        // This save sends command 91; the load worker builds the same packet with
                        // 92.
                        p.CommandNumber = 91;
                        p.DataAsBytes = ABData2;
                        Serializer.Serialize<FENREVELPacket>(MS, p);
                        ABBytes = MS.ToArray();

                        // User and encrypted password travel next to the packet on every protobuf
                        // call, and the last argument tells whether the hosted route is in use.
                        // The reply bytes are read as a protobuf string array.
                        ret = Serializer.Deserialize<string[]>(new MemoryStream(theOPCWCF.SecureFENREVELProtobuf(ABBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                        // *** End Protocol Buffers Section ***
                    }
                    else
                    {
                        // *** Begin Classic Section ***
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Classic hosted envelope: 2, 1, the host name, an empty string, the
                            // remote method name, and then that method's argument array, which
                            // starts with 1 followed by user, encrypted password and path.
                            ret = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                                2, 1, RemoteSCADAHostingName, "", "SecureSaveAlarmDBConfiguration", 
                                new object[] {
                                    1, theUser(), theEncryptedPassword(), ConfigurationFilePath
                                }}
                            )));
                        }
                        else
                        {
                            // The classic direct envelope has no routing fields: 1, the method
                            // name, and the same argument array. A reply that is not a string
                            // array throws InvalidCastException at the cast, and the catch block
                            // handles it.
                            ret = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                                1, "SecureSaveAlarmDBConfiguration", 
                                new object[] {
                                    1, theUser(), theEncryptedPassword(), ConfigurationFilePath
                                }}
                            )));
                        }
                        // *** End Classic Section ***
                    }
					// A null reply counts as a failure. A non-null reply whose first element is
					// Success leaves ErrorString as Success.
					if (ret == null)
					{
						ErrorString = "Error Saving Alarm Logging Configuration";
					}
					else if (ret[0] != "Success")
					{
						// The service's second element is passed back unchanged. A failure reply
						// with only one element would throw IndexOutOfRangeException here, and the
						// catch block turns that into an exception message.
						ErrorString = ret[1];
					}
				}
				else
				{
					// No request is sent in this case, and the cached connection is kept.
					ErrorString = "Unable to access service";
				}
			}
			catch (Exception ex)
			{
				// After this reset, every check for a version of at least 128 fails until a
				// version is recorded again. Removing this node's entry from m_colOPCWCF throws
				// away the connection that just failed.
				m_LastWelreZoVersion = 0;
				try
				{
					// The empty inner catch ignores a failed removal, so that ErrorString is still
					// set below.
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch {}
				// For example, an exception with message "timeout" gives the generic save text, a
				// CR LF pair, and then "Exception: timeout".
				ErrorString = "Error Saving Alarm Logging Configuration" + "\r\n" + "Exception: " + ex.Message;
			}
		}

		/// <summary>
		/// Same defaults as the shortest save overload: localhost, no hosted route, and the status
		/// is not handed back.
		/// </summary>
		[Description("The LoadAlarmLoggingConfiguration Subroutine saves the current Alarm Logging configuration to the specified file path." +
        	"\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadAlarmLoggingConfiguration (string ConfigurationFilePath)
		{
			// Assume Success unless an error occurs.
			string ErrorString = "Success";
			localLoadAlarmLoggingConfiguration (ConfigurationFilePath, "localhost", ref ErrorString, "");
		}

		/// <summary>
		/// A null or empty node falls back to localhost; the status is still discarded.
		/// </summary>
		[Description("The LoadAlarmLoggingConfiguration Subroutine saves the current Alarm Logging configuration to the specified file path." +
        	"\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadAlarmLoggingConfiguration (string ConfigurationFilePath, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			// Assume Success unless an error occurs.
			string ErrorString = "Success";
			localLoadAlarmLoggingConfiguration (ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}

		/// <summary>
		/// The caller sees the outcome in ErrorString, which the worker sets to Success first and
		/// then to any failure text.
		/// </summary>
		[Description("The LoadAlarmLoggingConfiguration Subroutine saves the current Alarm Logging configuration to the specified file path." +
        	"\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadAlarmLoggingConfiguration (string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
			localLoadAlarmLoggingConfiguration (ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}

		/// <summary>
		/// A non-empty RemoteSCADAHostingName selects the hosted envelope and packet version 2.
		/// </summary>
		[Description("The LoadAlarmLoggingConfiguration Subroutine saves the current Alarm Logging configuration to the specified file path." +
        	"\rConfigurationFilePath is the file path to load in reference to the FENREVEL Service." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadAlarmLoggingConfiguration (string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
			localLoadAlarmLoggingConfiguration (ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Follows the same flow as localSaveAlarmLoggingConfiguration. Only the protobuf command
		/// number, the classic method name and the generic error text differ. Any change to the
		/// reply handling or to the failure cleanup should be made in both workers, because they
		/// share both.
		/// </summary>
		private void localLoadAlarmLoggingConfiguration (string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			IOPCWCF theOPCWCF = null;
			// Assume Success unless an error occurs.
			ErrorString = "Success";
			try
			{
				// An exception from GetOPCWCF is handled by the catch block below, which drops the
				// node's cached connection.
				theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Uses the same threshold of 128 as the save path to decide whether the service
				// can be used at all.
				if (m_LastWelreZoVersion >= 128)
				{
                    string[] ret = null;
                    // Both the version and UseProtobuf must agree before the protobuf path is
                    // taken.
                    if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                    {
                        // *** Begin Protocol Buffers Section ***
                        Ver_User_Pass_String arg = new Ver_User_Pass_String();
                        arg.Version = 1;
                        // Below 311 the credentials go inside the argument. From 311 on they go
                        // inside it only for a hosted route, as the computed value with an empty
                        // user name.
                        if (m_LastWelreZoVersion < 311)
                        {
                            arg.UserName = theUser();
                            arg.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            arg.UserName = "";
                            // Same derived value that the save worker sends for a hosted route on
                            // a service of version 311 or higher.
                            arg.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The load path is sent unchanged; no local file is read.
                        arg.StringValue = ConfigurationFilePath;
                        MemoryStream ABMS2 = new MemoryStream();
                        Serializer.Serialize<Ver_User_Pass_String>(ABMS2, arg);
                        byte[] ABData2 = ABMS2.ToArray();
                        byte[] ABBytes;

                        MemoryStream MS = new MemoryStream();
                        FENREVELPacket p = new FENREVELPacket();
                        // The routing choice matches the save worker: version 2 with LDCMode 1 and
                        // the host when hosted, otherwise version 1.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            p.Version = 2;
                            p.LDCMode = 1;
                            p.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            p.Version = 1;
                        }
                        // 92 is the only difference from the save packet.
                        p.CommandNumber = 92;
                        p.DataAsBytes = ABData2;
                        Serializer.Serialize<FENREVELPacket>(MS, p);
                        ABBytes = MS.ToArray();

                        // The reply is read as a string array with the same Success-first rule as
                        // the save.
                        ret = Serializer.Deserialize<string[]>(new MemoryStream(theOPCWCF.SecureFENREVELProtobuf(ABBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                        // *** End Protocol Buffers Section ***
                    }
                    else
                    {
                        // *** Begin Classic Section ***
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Classic hosted call to SecureLoadAlarmDBConfiguration, with the same
                            // envelope layout as the save.
                            ret = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                                2, 1, RemoteSCADAHostingName, "", "SecureLoadAlarmDBConfiguration", 
                                new object[] {
                                    1, theUser(), theEncryptedPassword(), ConfigurationFilePath
                                }}
                            )));
                        }
                        else
                        {
                            // Classic direct call. If the reply cannot be cast to a string array,
                            // the exception goes to the catch block.
                            ret = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                                1, "SecureLoadAlarmDBConfiguration", 
                                new object[] {
                                    1, theUser(), theEncryptedPassword(), ConfigurationFilePath
                                }}
                            )));
                        }
                        // *** End Classic Section ***
                    }
					// A null reply gives the generic load error. Otherwise, a first element other
					// than Success makes the second element the message.
					if (ret == null)
					{
						ErrorString = "Error Loading Alarm Logging Configuration";
					}
					else if (ret[0] != "Success")
					{
						// A failure reply shorter than two elements throws here and ends up in the
						// catch block.
						ErrorString = ret[1];
					}
				}
				else
				{
					// Reached when the recorded version is below 128. Nothing is sent.
					ErrorString = "Unable to access service";
				}
			}
			catch (Exception ex)
			{
				// Same cleanup as the save worker: the version is reset to 0 and the node's cached
				// connection is removed.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch {}
				// The exception message is appended after a CR LF pair to the generic load text.
				ErrorString = "Error Loading Alarm Logging Configuration" + "\r\n" + "Exception: " + ex.Message;
			}
		}

		// Additions for Alarm Logging

		[Description("The AlarmLoggingCSVHeaderString Function returns a String of comma-separated heading to be used with the AlarmLoggingCSVExport Function." +
			"\rReturns Empty String if service is not reachable." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AlarmLoggingCSVHeaderString ()
		{
			// Always localhost with no hosted route.
			return localAlarmLoggingCSVHeaderString("localhost", "");
		}

		[Description("The AlarmLoggingCSVHeaderString Function returns a String of comma-separated heading to be used with the AlarmLoggingCSVExport Function." +
			"\rReturns Empty String if service is not reachable." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AlarmLoggingCSVHeaderString (string NetworkNode)
		{
			// A null or empty node falls back to localhost; there is no hosted route.
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			return localAlarmLoggingCSVHeaderString(NetworkNode, "");
		}

		[Description("The AlarmLoggingCSVHeaderString Function returns a String of comma-separated heading to be used with the AlarmLoggingCSVExport Function." +
			"\rReturns Empty String if service is not reachable." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AlarmLoggingCSVHeaderString (string NetworkNode, string RemoteSCADAHostingName)
		{
			// A non-empty RemoteSCADAHostingName selects the hosted envelope.
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			return localAlarmLoggingCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Unlike the other workers, this one judges reachability by a non-null connection instead
		/// of the 128 version threshold. It reports every failure as an empty string with no error
		/// detail. It sends no credentials in the request argument, although the protobuf call
		/// still passes user and encrypted password beside the packet.
		/// </summary>
		private string localAlarmLoggingCSVHeaderString (string NetworkNode, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			IOPCWCF theOPCWCF = null;
			try
			{
				// An exception here is caught below, which returns an empty string after dropping
				// the cached connection.
				theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (theOPCWCF != null)
				{
                    // There is no 128 check before this test, so any non-null connection whose
                    // version is at least 300 and whose UseProtobuf returns true takes the
                    // protobuf path.
                    if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                    {
                        // *** Begin Protocol Buffers Section ***
                        MemoryStream MS = new MemoryStream();
                        FENREVELPacket p = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            p.Version = 2;
                            p.LDCMode = 1;
                            p.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            p.Version = 1;
                        }
                        // Command 242 carries no DataAsBytes payload.
                        p.CommandNumber = 242;
                        Serializer.Serialize<FENREVELPacket>(MS, p);
                        byte[] ABBytes = MS.ToArray();

                        // The reply is read as a single protobuf string, not as an array.
                        return (Serializer.Deserialize<string>(new MemoryStream(theOPCWCF.SecureFENREVELProtobuf(ABBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)))));
                        // *** End Protocol Buffers Section ***
                    }
                    else
                    {
                        // *** Begin Classic Section ***
                        object[] ret = null;
                        // The classic argument array holds only 1; no user or password is sent
                        // here.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Classic hosted envelope: 2, 1, the host name, an empty string, then
                            // CSVAlarmDBHeaderString and its argument array.
                            ret = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                                2, 1, RemoteSCADAHostingName, "", "CSVAlarmDBHeaderString", 
                                new object[] {
                                    1
                                }}
                            )));
                        }
                        else
                        {
                            // Classic direct envelope: 1, the method name, then the argument
                            // array.
                            ret = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                                1, "CSVAlarmDBHeaderString", 
                                new object[] {
                                    1
                                }}
                            )));
                        }
                        // The header is the first element of the classic reply. A null reply
                        // throws NullReferenceException here, and the catch block then returns an
                        // empty string.
                        return (Convert.ToString(ret[0]));
                        // *** End Classic Section ***
                    }
				}
				else
				{
					// Returned when GetOPCWCF gives no connection; nothing is sent.
					return ("");
				}
			}
			catch (Exception)
			{
				// Resets the shared version to 0 even though this worker does not check it against
				// 128.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch {}
				// The caller cannot tell an unreachable service apart from any other failure; both
				// give an empty string.
				return ("");
			}
		}

		/// <summary>
		/// Always localhost with no hosted route. The rows are returned, but the status string
		/// stays local.
		/// </summary>
		[Description("The AlarmLoggingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Alarm Logging Group." +
			"\rThis function is to be used in conjuction with the AlarmLoggingCSVHeaderString Function." +
			"\rReturns Empty Array if service is not reachable." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] AlarmLoggingCSVExport ()
		{
			// Assume Success unless an error occurs.
			string ErrorString = "Success";
			// On any failure this returns the worker's initial empty array, and the error text is
			// lost.
			return localAlarmLoggingCSVExport("localhost", ref ErrorString, "");
		}

		[Description("The AlarmLoggingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Alarm Logging Group." +
			"\rThis function is to be used in conjuction with the AlarmLoggingCSVHeaderString Function." +
			"\rReturns Empty Array if service is not reachable." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] AlarmLoggingCSVExport (string NetworkNode)
		{
			// A null or empty node falls back to localhost; the status is still discarded.
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			// Assume Success unless an error occurs.
			string ErrorString = "Success";
			return localAlarmLoggingCSVExport(NetworkNode, ref ErrorString, "");
		}

		[Description("The AlarmLoggingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Alarm Logging Group." +
			"\rThis function is to be used in conjuction with the AlarmLoggingCSVHeaderString Function." +
			"\rReturns Empty Array if service is not reachable." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] AlarmLoggingCSVExport (string NetworkNode, ref string ErrorString)
		{
			// The caller reads ErrorString to tell a failure apart from a service that has no
			// groups, since both give an empty array.
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
			return localAlarmLoggingCSVExport(NetworkNode, ref ErrorString, "");
		}

		[Description("The AlarmLoggingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Alarm Logging Group." +
			"\rThis function is to be used in conjuction with the AlarmLoggingCSVHeaderString Function." +
			"\rReturns Empty Array if service is not reachable." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] AlarmLoggingCSVExport (string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// A non-empty RemoteSCADAHostingName selects the hosted envelope and packet version 2.
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
			return localAlarmLoggingCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Fetches every alarm logging group as a CSV row. For version 311 or higher, the protobuf
		/// reply must be unpacked with a key derived from the user's credentials before it can be
		/// read. The status element is removed, so only rows are returned, and failures leave the
		/// array empty with the reason in ErrorString.
		/// </summary>
		private string[] localAlarmLoggingCSVExport (string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// The array starts out empty, so every failure path returns an empty array rather than
			// null.
			string[] theReturnArray = new string[] {};
			string[] ret = null;
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			IOPCWCF theOPCWCF = null;
			// Assume Success unless an error occurs.
			ErrorString = "Success";
			try
			{
				// An exception from GetOPCWCF is handled by the catch block below.
				theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Below 128 nothing is sent; the early return below hands back the empty array.
				if (m_LastWelreZoVersion >= 128)
				{
                    // Protobuf is used only for a service of version 300 or higher whose
                    // connection returns true from UseProtobuf.
                    if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                    {
                        // *** Begin Protocol Buffers Section ***
                        Ver_User_Pass arg = new Ver_User_Pass();
                        // Ver_User_Pass has no string field: the export request carries only a
                        // version and the credentials.
                        arg.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            arg.UserName = theUser();
                            arg.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            arg.UserName = "";
                            arg.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        MemoryStream ABMS2 = new MemoryStream();
                        Serializer.Serialize<Ver_User_Pass>(ABMS2, arg);
                        byte[] ABData2 = ABMS2.ToArray();
                        byte[] ABBytes;

                        MemoryStream MS = new MemoryStream();
                        FENREVELPacket p = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            p.Version = 2;
                            p.LDCMode = 1;
                            p.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            p.Version = 1;
                        }
                        // Command 243 is what the export sends.
                        p.CommandNumber = 243;
                        p.DataAsBytes = ABData2;
                        Serializer.Serialize<FENREVELPacket>(MS, p);
                        ABBytes = MS.ToArray();
                        // The reply bytes replace the request bytes in ABBytes.
                        ABBytes = theOPCWCF.SecureFENREVELProtobuf(ABBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        bool ABSecurityError = false;
                        // From version 311 the reply is packed and must be unpacked before
                        // deserializing. Below 311 it is read directly.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // The instance ID is the second input to ConfigUnPack, next to the key
                            // computed from the credentials.
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // For a hosted route the instance ID is the same computed value as
                                // the key.
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                // For a direct route the instance ID comes from the connection's
                                // BaseInstanceID.
                                instanceID = theOPCWCF.BaseInstanceID();
                            }
                            try
                            {
                                // If unpacking throws, the inner catch sets ret to an Error and
                                // "Invalid security access." pair and skips deserializing.
                                // ErrorString then becomes that text, and the connection is kept.
                                ABBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, ABBytes);
                            }
                            catch (Exception)
                            {
                                ret = new string[] { "Error", "Invalid security access." };
                                ABSecurityError = true;
                            }
                        }
                        if(!ABSecurityError)
                        {
                            // Deserializes either the unpacked bytes or, below 311, the raw reply
                            // bytes.
                            ret = Serializer.Deserialize<string[]>(new MemoryStream(ABBytes));
                        }
                        // *** End Protocol Buffers Section ***
                    }
                    else
                    {
                        // *** Begin Classic Section ***
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Classic hosted call to SecureGetCSVAlarmDBStrings; its argument
                            // array has 1, user and encrypted password, with no path.
                            ret = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                                2, 1, RemoteSCADAHostingName, "", "SecureGetCSVAlarmDBStrings", 
                                new object[] {
                                    1, theUser(), theEncryptedPassword()
                                }}
                            )));
                        }
                        else
                        {
                            // Classic direct call. A reply that is not a string array throws at
                            // the cast.
                            ret = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
                                1, "SecureGetCSVAlarmDBStrings", 
                                new object[] {
                                    1, theUser(), theEncryptedPassword()
                                }}
                            )));
                        }
                        // *** End Classic Section ***
                    }
					// A null reply leaves the empty array and sets the generic export error.
					if (ret == null)
					{
						ErrorString = "Error obtaining Alarm Logging Groups";
					}
					else if (ret[0] == "Success")
					{
						// Element 0 is the status, so the rows are elements 1 onward. For example,
						// {Success, a, b} gives a length of 3 - 2 + 1 = 2 and the array {a, b},
						// while {Success} on its own gives an empty array.
						theReturnArray = new string[ret.GetLength(0) - 2 + 1];
						// Copies from index 1 up to the last element, shifting each element down
						// by one place.
						for (int i = 1; i <= ret.GetLength(0) - 1; i++)
						{
							theReturnArray[i - 1] = ret[i];
						}
					}
					else
					{
						// On failure the second element becomes ErrorString and the empty array is
						// kept.
						ErrorString = ret[1];
					}
				}
				else
				{
					// Sent nothing because the recorded version is below 128.
					ErrorString = "Unable to access service";
					return (theReturnArray);
				}
			}
			catch (Exception ex)
			{
				// Same cleanup as the other workers: the version is reset to 0 and the node's
				// cached connection is removed.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch {}
				ErrorString = "Error obtaining Alarm Logging Groups" + "\r\n" + "Exception: " + ex.Message;
				// The empty array goes back on any exception, with the message in ErrorString.
				return (theReturnArray);
			}
			// Both branches return theReturnArray, which holds the rows on success and the initial
			// empty array otherwise.
			if (ret == null)
			{
				return (theReturnArray);
			}
			else
			{
				return (theReturnArray);
			}
		}

		/// <summary>
		/// Always localhost with no hosted route. The status string it creates stays local, so only
		/// the returned string reports the result.
		/// </summary>
		[Description("The AlarmLoggingCSVImport Function is used to import comma-separated strings to the Alarm Logging configuration." +
			"\rReturns a status String describing the success or failure of the import." +
			"\rReturns Empty String if service is not reachable." +
			"\rCSVStrings is an array of comma-separated Strings." +
			"\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the DataLoggingCSVHeaderString Function." +
			"\rImport all or just a few selected columns, but as a minimum the Alarm Logging Group Name column must be specified." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AlarmLoggingCSVImport (string[] CSVStrings)
		{
			// Assume Success unless an error occurs.
			string ErrorString = "Success";
			// CSVStrings is passed on unchanged; its first element is meant to be the header row.
			return localAlarmLoggingCSVImport(CSVStrings, "localhost", ref ErrorString, "");
		}

		[Description("The AlarmLoggingCSVImport Function is used to import comma-separated strings to the Alarm Logging configuration." +
			"\rReturns a status String describing the success or failure of the import." +
			"\rReturns Empty String if service is not reachable." +
			"\rCSVStrings is an array of comma-separated Strings." +
			"\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the DataLoggingCSVHeaderString Function." +
			"\rImport all or just a few selected columns, but as a minimum the Alarm Logging Group Name column must be specified." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AlarmLoggingCSVImport (string[] CSVStrings, string NetworkNode)
		{
			// A null or empty node falls back to localhost; the status is still not handed back.
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			// Assume Success unless an error occurs.
			string ErrorString = "Success";
			return localAlarmLoggingCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
		}

		[Description("The AlarmLoggingCSVImport Function is used to import comma-separated strings to the Alarm Logging configuration." +
			"\rReturns a status String describing the success or failure of the import." +
			"\rReturns Empty String if service is not reachable." +
			"\rCSVStrings is an array of comma-separated Strings." +
			"\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the DataLoggingCSVHeaderString Function." +
			"\rImport all or just a few selected columns, but as a minimum the Alarm Logging Group Name column must be specified." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AlarmLoggingCSVImport (string[] CSVStrings, string NetworkNode, ref string ErrorString)
		{
			// The caller can read ErrorString after the call. An empty ErrorString is replaced
			// with Success before it is handed on.
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
			return localAlarmLoggingCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
		}

		[Description("The AlarmLoggingCSVImport Function is used to import comma-separated strings to the Alarm Logging configuration." +
			"\rReturns a status String describing the success or failure of the import." +
			"\rReturns Empty String if service is not reachable." +
			"\rCSVStrings is an array of comma-separated Strings." +
			"\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the DataLoggingCSVHeaderString Function." +
			"\rImport all or just a few selected columns, but as a minimum the Alarm Logging Group Name column must be specified." +
			"\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
			"\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AlarmLoggingCSVImport (string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// A non-empty RemoteSCADAHostingName is passed on so that the import can use the
			// hosted route.
			if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
			if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
			return localAlarmLoggingCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
	}
}
