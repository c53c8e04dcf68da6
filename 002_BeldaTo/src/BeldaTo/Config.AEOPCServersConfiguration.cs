/*
 * Sends Alarm and Event OPC server requests to the FENREVEL Service: changing one server
 * parameter, saving or loading the configuration to a service-side file path, and fetching the CSV
 * header string. Each private local method gets a connection from GetOPCWCF and checks
 * m_LastWelreZoVersion against a minimum. It then sends either a protobuf FENREVELPacket through
 * SecureFENREVELProtobuf (version 300 or more and UseProtobuf) or a nested object array through
 * SecureWelreZo, as a relay call when RemoteSCADAHostingName is set. Any exception sets the shared
 * m_LastWelreZoVersion to 0 and removes the node's entry from m_colOPCWCF. The public overloads
 * only fill in defaults before calling the local methods.
 */
using System;
using System.Runtime.CompilerServices;

namespace BeldaTo
{
	public partial class Config
	{
		/// <summary>
		/// Returns 1 when the service replies Success, 0 when the parameter name is rejected, the
		/// service version is below 187, the reply is null or the reply reports an error, and -1
		/// when an exception is caught. ErrorString carries the message in each case.
		/// </summary>
		private int localSetAEOPCServerParameter(string Server, string Parameter, object Value, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Defaulting here matters because NetworkNode is used twice: to get the connection
			// and, on failure, as the key removed from m_colOPCWCF.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			IOPCWCF WCFObject = null;
			// ErrorString is overwritten at once, so any value the caller passed in is ignored;
			// only the outcome of this call decides its final text.
			ErrorString = "Success";
			int functionReturnValue = 0;
			try
			{
				WCFObject = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// The request arguments are a fixed three-slot array: a leading 1, the server
				// name, and the new value, which is filled in only for an accepted parameter name.
				object[] Parameters = new object[] {1, Server, null};
				// The name is matched after ToUpper, so "AttributesForComment" and
				// "attributesforcomment" both match. A null Parameter makes ToUpper throw, which
				// lands in the catch block and returns -1.
				switch (Parameter.ToUpper())
				{
					case "ATTRIBUTESFORCOMMENT":
						Parameters[2] = Value;
						break;
					// Any other name returns 0 before any request is sent, so no call reaches the
					// service.
					default:
						ErrorString = "Invalid Parameter";
						functionReturnValue = 0;
						return functionReturnValue;
				}

				// This operation needs service version 187; save, load and the header need only
				// 184, so a service between 184 and 186 accepts those but not this call.
				if (m_LastWelreZoVersion >= 187)
				{

					string[] Data = null;
					// The protobuf route needs both a service version of 300 or more and the
					// client reporting UseProtobuf; otherwise the older object-array route through
					// SecureWelreZo is used, so version alone does not pick the wire format.
					if (m_LastWelreZoVersion >= 300 && WCFObject.UseProtobuf())
					{
						Set_With_FENREVEL_Values set_With_FENREVEL = new Set_With_FENREVEL_Values();
						set_With_FENREVEL.Version = 1;
						// Credentials in the body depend on version. Below 311 the plain user and
						// encrypted password go in. From 311 on, a relay call sends an empty user
						// name and the ABFunctions.ComputeABAsString result in the password field.
						// A direct call from 311 on sets neither field.
						if (m_LastWelreZoVersion < 311)
						{
							set_With_FENREVEL.UserName = theUser();
							set_With_FENREVEL.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							set_With_FENREVEL.UserName = "";
							set_With_FENREVEL.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						// Each slot of Parameters, including the leading 1 and the server name, is
						// wrapped in its own FENREVEL_Value in the same order, so the service gets
						// the same three positions as the object-array route.
						FENREVEL_Value[] FENREVELValues = new FENREVEL_Value[Parameters.Length];
						int i = 0;
						int loopTo = Parameters.Length - 1;
						for (i = 0; i <= loopTo; i++)
							FENREVELValues[i] = new FENREVEL_Value(Parameters[i]);
						set_With_FENREVEL.FENREVELValues = FENREVELValues;

						// The body is serialized on its own first and then put into the packet as
						// raw bytes, so the message is protobuf nested in protobuf.
						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize(ms, set_With_FENREVEL);
						byte[] DataOut = ms.ToArray();


						System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
						FENREVELPacket FENREVELPacket = new FENREVELPacket();
						// A relay host selects packet version 2 with LDCMode 1 and the host name;
						// a direct call uses version 1 and leaves those fields unset. The same
						// flag is passed again to SecureFENREVELProtobuf below, so the two must
						// agree.
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							FENREVELPacket.Version = 2;
							FENREVELPacket.LDCMode = 1;
							FENREVELPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							FENREVELPacket.Version = 1;
						}
						// Command 150 tells the service which operation the body holds; it must
						// match the body type Set_With_FENREVEL_Values.
						FENREVELPacket.CommandNumber = 150;
						FENREVELPacket.DataAsBytes = DataOut;
						ProtoBuf.Serializer.Serialize(ms2, FENREVELPacket);
						byte[] ReturnStream = ms2.ToArray();
						// The reply bytes are read as a protobuf string array with the same layout
						// as the object-array reply: status in element 0 and, on failure, the
						// message in element 1.
						Data = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(WCFObject.SecureFENREVELProtobuf(ReturnStream, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));


					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// In the relay form the leading 2 and 1 come before the host name and an
						// empty string, and then the call name and inner arguments. The inner
						// array names the target "AEOPCServer" and passes the whole Parameters
						// array as one argument.
						object[] DataIn = new object[] {2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "AEOPCServer", Parameters}};
						Data = (string[])ClassByteConvert.FromByte(WCFObject.SecureWelreZo(ClassByteConvert.ToByte(DataIn)));
					}
					else
					{
						// The direct form drops the relay fields and starts with 1, keeping the
						// same inner array as the relay form.
						object[] DataIn = new object[] {1, "SecureSetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "AEOPCServer", Parameters}};
						Data = (string[])ClassByteConvert.FromByte(WCFObject.SecureWelreZo(ClassByteConvert.ToByte(DataIn)));
					}
					// A null reply sets the message but leaves the return value at 0, so callers
					// see a failure without an exception.
					if (Data == null)
					{
						ErrorString = "Error Updating AE OPC Server";
					}
					else
					{
						// Only the exact text "Success" counts as success; on any other status the
						// second element is used as the error message.
						if (Data[0] == "Success")
						{
							functionReturnValue = 1;
						}
						else
						{
							ErrorString = Data[1];
							functionReturnValue = 0;
						}
					}
				}
				else
				{
					// Below version 187 no request is sent, and the caller gets 0 with this
					// message.
					ErrorString = "The FENREVEL Service needs to be updated to support this method.";
					functionReturnValue = 0;
				}
			}
			catch (Exception EX)
			{
				// Setting the shared version to 0 makes the version checks in later calls see 0
				// unless other code sets it again. Removing the node's entry keeps that connection
				// from being used again.
				m_LastWelreZoVersion = 0;
				try
				{
					// Removal is wrapped in its own empty catch so a missing key or a failed
					// removal cannot hide the original exception message built below.
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error Updating AE OPC Server" + "\r\n" + "Exception: " + EX.Message;
				// Returns -1 only here, which lets callers tell a communication failure apart from
				// a refusal (0).
				functionReturnValue = -1;
			}
			return functionReturnValue;
		}

		/// <summary>
		/// The overloads differ only in which arguments they fix: a missing node becomes localhost
		/// and a missing relay host becomes an empty string, which means a direct call.
		/// </summary>
		[System.ComponentModel.Description("The SaveAEOPCServersConfiguration Subroutine saves the current Alarm and Event OPC Servers configuration to the specified file path." + "\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveAEOPCServersConfiguration(string ConfigurationFilePath)
		{
			string ErrorString = "Success";
			// This overload keeps ErrorString in a local, so callers get no report of success or
			// failure.
			localSaveAEOPCServersConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
		}
		[System.ComponentModel.Description("The SaveAEOPCServersConfiguration Subroutine saves the current Alarm and Event OPC Servers configuration to the specified file path." + "\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveAEOPCServersConfiguration(string ConfigurationFilePath, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			localSaveAEOPCServersConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The SaveAEOPCServersConfiguration Subroutine saves the current Alarm and Event OPC Servers configuration to the specified file path." + "\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveAEOPCServersConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// This default has no effect on the result, because the local method sets ErrorString
			// to Success itself before doing any work.
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			localSaveAEOPCServersConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The SaveAEOPCServersConfiguration Subroutine saves the current Alarm and Event OPC Servers configuration to the specified file path." + "\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveAEOPCServersConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			// Only this overload passes a relay host, so only it can reach the service through the
			// relay routes.
			localSaveAEOPCServersConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Asks the service to save the current configuration to ConfigurationFilePath, a path on
		/// the service's side, not the caller's. The result is reported only through ErrorString:
		/// Success, the service's message, or an exception text.
		/// </summary>
		private void localSaveAEOPCServersConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			IOPCWCF WCFObject = null;
			ErrorString = "Success";
			try
			{
				WCFObject = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Save needs version 184. Below that, only ErrorString is set and nothing is sent.
				if (m_LastWelreZoVersion >= 184)
				{
					string[] Data = null;
					if (m_LastWelreZoVersion >= 300 && WCFObject.UseProtobuf())
					{
						Ver_User_Pass_String ver_User_Pass_String = new Ver_User_Pass_String();
						ver_User_Pass_String.Version = 1;
						// Uses the same three-way credential choice as the parameter setter: plain
						// credentials below 311, a computed value with an empty user for relay
						// calls from 311 on, and nothing for direct calls from 311 on.
						if (m_LastWelreZoVersion < 311)
						{
							ver_User_Pass_String.UserName = theUser();
							ver_User_Pass_String.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							ver_User_Pass_String.UserName = "";
							ver_User_Pass_String.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						// The file path travels as the single string value of the body; it is not
						// checked here, so an empty or null path goes to the service as it is.
						ver_User_Pass_String.StringValue = ConfigurationFilePath;

						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize(ms, ver_User_Pass_String);
						byte[] DataOut = ms.ToArray();


						System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
						FENREVELPacket FENREVELPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							FENREVELPacket.Version = 2;
							FENREVELPacket.LDCMode = 1;
							FENREVELPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							FENREVELPacket.Version = 1;
						}
						// Command 88 marks this body as a save request; load sends the same body
						// type with 89, so the command number alone tells the two apart.
						FENREVELPacket.CommandNumber = 88;
						FENREVELPacket.DataAsBytes = DataOut;
						ProtoBuf.Serializer.Serialize(ms2, FENREVELPacket);
						byte[] ReturnStream = ms2.ToArray();
						Data = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(WCFObject.SecureFENREVELProtobuf(ReturnStream, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));

					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// Legacy routes name the operation by the string
						// "SaveAEOPCServersConfiguration" inside the inner array instead of by a
						// command number.
						object[] DataIn = new object[] {2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "SaveAEOPCServersConfiguration", ConfigurationFilePath}};
						Data = (string[])ClassByteConvert.FromByte(WCFObject.SecureWelreZo(ClassByteConvert.ToByte(DataIn)));
					}
					else
					{
						object[] DataIn = new object[] {1, "SecureSetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "SaveAEOPCServersConfiguration", ConfigurationFilePath}};
						Data = (string[])ClassByteConvert.FromByte(WCFObject.SecureWelreZo(ClassByteConvert.ToByte(DataIn)));
					}

					// A null reply gets a fixed message. A reply whose status is not Success puts
					// its second element into ErrorString. A Success reply leaves ErrorString at
					// Success.
					if (Data == null)
					{
						ErrorString = "Error Saving AE OPC Servers Configuration";
					}
					else if (Data[0] != "Success")
					{
						ErrorString = Data[1];
					}
				}
				else
				{
					ErrorString = "AE OPC Servers is not supported in this version of the FENREVEL Service, upgrade to the latest version for AE OPC Servers";
				}
			}
			catch (Exception EX)
			{
				// Same recovery as the other methods: shared version reset to 0 and the node's
				// connection entry removed before the exception message goes into ErrorString.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error Saving AE OPC Servers Configuration" + "\r\n" + "Exception: " + EX.Message;
			}
		}
		/// <summary>
		/// These overloads follow the same defaulting pattern as the save overloads and call the
		/// load method.
		/// </summary>
		[System.ComponentModel.Description("The LoadAEOPCServersConfiguration Subroutine saves the current Alarm and Event OPC Servers configuration to the specified file path." + "\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadAEOPCServersConfiguration(string ConfigurationFilePath)
		{
			string ErrorString = "Success";
			// As with save, the one-argument form gives the caller no way to see an error.
			localLoadAEOPCServersConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
		}
		[System.ComponentModel.Description("The LoadAEOPCServersConfiguration Subroutine saves the current Alarm and Event OPC Servers configuration to the specified file path." + "\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadAEOPCServersConfiguration(string ConfigurationFilePath, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			localLoadAEOPCServersConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The LoadAEOPCServersConfiguration Subroutine saves the current Alarm and Event OPC Servers configuration to the specified file path." + "\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadAEOPCServersConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			localLoadAEOPCServersConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The LoadAEOPCServersConfiguration Subroutine saves the current Alarm and Event OPC Servers configuration to the specified file path." + "\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadAEOPCServersConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			localLoadAEOPCServersConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Mirrors the save method step for step. The differences are command 89, the legacy name
		/// "LoadAEOPCServersConfiguration", and the error texts, so changes to one usually need the
		/// same change in the other.
		/// </summary>
		private void localLoadAEOPCServersConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			IOPCWCF WCFObject = null;
			ErrorString = "Success";
			try
			{
				WCFObject = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 184)
				{
					string[] Data = null;
					if (m_LastWelreZoVersion >= 300 && WCFObject.UseProtobuf())
					{
						Ver_User_Pass_String ver_User_Pass_String = new Ver_User_Pass_String();
						ver_User_Pass_String.Version = 1;
						if (m_LastWelreZoVersion < 311)
						{
							ver_User_Pass_String.UserName = theUser();
							ver_User_Pass_String.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							ver_User_Pass_String.UserName = "";
							ver_User_Pass_String.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						ver_User_Pass_String.StringValue = ConfigurationFilePath;

						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize(ms, ver_User_Pass_String);
						byte[] DataOut = ms.ToArray();


						System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
						FENREVELPacket FENREVELPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							FENREVELPacket.Version = 2;
							FENREVELPacket.LDCMode = 1;
							FENREVELPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							FENREVELPacket.Version = 1;
						}
						// Command 89 selects load for the shared path-carrying body; swapping it
						// with 88 would save instead of load.
						FENREVELPacket.CommandNumber = 89;
						FENREVELPacket.DataAsBytes = DataOut;
						ProtoBuf.Serializer.Serialize(ms2, FENREVELPacket);
						byte[] ReturnStream = ms2.ToArray();
						Data = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(WCFObject.SecureFENREVELProtobuf(ReturnStream, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));

					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// The relay form passes the file path as the last inner argument after the
						// operation name, in the same position the save request uses.
						object[] DataIn = new object[] {2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "LoadAEOPCServersConfiguration", ConfigurationFilePath}};
						Data = (string[])ClassByteConvert.FromByte(WCFObject.SecureWelreZo(ClassByteConvert.ToByte(DataIn)));
					}
					else
					{
						object[] DataIn = new object[] {1, "SecureSetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "LoadAEOPCServersConfiguration", ConfigurationFilePath}};
						Data = (string[])ClassByteConvert.FromByte(WCFObject.SecureWelreZo(ClassByteConvert.ToByte(DataIn)));
					}

					// As with save, success shows only as ErrorString left at Success, since the
					// method returns nothing.
					if (Data == null)
					{
						ErrorString = "Error Loading AE OPC Servers Configuration";
					}
					else if (Data[0] != "Success")
					{
						ErrorString = Data[1];
					}

				}
				else
				{
					ErrorString = "AE OPC Servers is not supported in this version of the FENREVEL Service, upgrade to the latest version for AE OPC Servers support";
				}
			}
			catch (Exception EX)
			{
				// A failed load clears the shared version and cached connection for this node, as
				// the other operations do.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error Loading AE OPC Servers Configuration" + "\r\n" + "Exception: " + EX.Message;
			}
		}
		/// <summary>
		/// The overloads default the node to localhost and the relay host to an empty string; none
		/// of them reports errors, because failures come back as an empty string.
		/// </summary>
		[System.ComponentModel.Description("The AEOPCServersCSVHeaderString Function returns a String of comma-separated heading to be used with the AEOPCServersCSVExport Function." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AEOPCServersCSVHeaderString()
		{
			return localAEOPCServersCSVHeaderString("localhost", "");
		}
		[System.ComponentModel.Description("The AEOPCServersCSVHeaderString Function returns a String of comma-separated heading to be used with the AEOPCServersCSVExport Function." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AEOPCServersCSVHeaderString(string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			return localAEOPCServersCSVHeaderString(NetworkNode, "");
		}
		[System.ComponentModel.Description("The AEOPCServersCSVHeaderString Function returns a String of comma-separated heading to be used with the AEOPCServersCSVExport Function." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string AEOPCServersCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			return localAEOPCServersCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Returns the header text from the service. An empty string covers a version below 184, a
		/// null reply, a non-Success status and any exception, so an empty result does not say
		/// which of these happened.
		/// </summary>
		private string localAEOPCServersCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
		{
			string ReturnString = null;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			IOPCWCF WCFObject = null;
			try
			{
				WCFObject = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// The version is checked right after GetOPCWCF; an old service yields an empty
				// string without any request being sent.
				if (m_LastWelreZoVersion < 184)
				{
					return "";
				}
				if (m_LastWelreZoVersion >= 184)
				{
					object[] Data = null;
					// On the protobuf route this method returns straight from the deserialized
					// reply, so the status check further down applies only to the object-array
					// routes.
					if (m_LastWelreZoVersion >= 300 && WCFObject.UseProtobuf())
					{
						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						FENREVELPacket FENREVELPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							FENREVELPacket.Version = 2;
							FENREVELPacket.LDCMode = 1;
							FENREVELPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							FENREVELPacket.Version = 1;
						}
						// Here the packet carries no body and no credentials, only the command
						// number; the credentials are passed separately to SecureFENREVELProtobuf.
						FENREVELPacket.CommandNumber = 184;
						ProtoBuf.Serializer.Serialize(ms, FENREVELPacket);
						byte[] DataOut = ms.ToArray();
						// The reply here is read as a single protobuf string, not a string array,
						// so it has no status element; whatever string comes back is returned as
						// the header.
						return ProtoBuf.Serializer.Deserialize<string>(new System.IO.MemoryStream(WCFObject.SecureFENREVELProtobuf(DataOut, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));

					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// Legacy header requests use "SecureGetWelreZoObject" and send only the
						// version, credentials and the operation name, with no further arguments.
						object[] DataIn = new object[] {2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "AEOPCServersCSVHeaderString"}};
						Data = ClassByteConvert.FromByte(WCFObject.SecureWelreZo(ClassByteConvert.ToByte(DataIn)));
					}
					else
					{
						object[] DataIn = new object[] {1, "SecureGetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "AEOPCServersCSVHeaderString"}};
						Data = ClassByteConvert.FromByte(WCFObject.SecureWelreZo(ClassByteConvert.ToByte(DataIn)));
					}

					// The object-array reply is read as status in element 0 and header in element
					// 1; both are converted with Convert.ToString because the array holds objects.
					if (Data == null)
					{
						return "";
					}
					else if (Convert.ToString(Data[0]) == "Success")
					{
						ReturnString = Convert.ToString(Data[1]);
						return ReturnString;
					}
					else
					{
						return "";
					}
				}
				else
				{
					return "";
				}
			}
			catch (Exception)
			{
				// Even the header lookup resets the shared version and drops the node's connection
				// on any exception, which affects the version checks of every later call through
				// this class.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				return "";
			}
		}
		/// <summary>
		/// These overloads fill in defaults and hand off to localAEOPCServersCSVExport, which
		/// returns the rows that go with the header string from AEOPCServersCSVHeaderString.
		/// </summary>
		[System.ComponentModel.Description("The AEOPCServersCSVExport Function returns an array of comma-separated Strings with the Alarm and Event Servers that are in the Alarm and Event Servers configuration." + "\r" + "This function is to be used in conjuction with the AEOPCServersCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] AEOPCServersCSVExport()
		{
			string ErrorString = "Success";
			// The local ErrorString here is never returned, so this form cannot tell an empty
			// configuration from a failed call.
			return localAEOPCServersCSVExport("localhost", ref ErrorString, "");
		}
		[System.ComponentModel.Description("The AEOPCServersCSVExport Function returns an array of comma-separated Strings with the Alarm and Event Servers that are in the Alarm and Event Servers configuration." + "\r" + "This function is to be used in conjuction with the AEOPCServersCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] AEOPCServersCSVExport(string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localAEOPCServersCSVExport(NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The AEOPCServersCSVExport Function returns an array of comma-separated Strings with the Alarm and Event Servers that are in the Alarm and Event Servers configuration." + "\r" + "This function is to be used in conjuction with the AEOPCServersCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] AEOPCServersCSVExport(string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// The Success default is passed on by reference, so ErrorString holds whatever the
			// local export method leaves in it.
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localAEOPCServersCSVExport(NetworkNode, ref ErrorString, "");
		}
		[System.ComponentModel.Description("The AEOPCServersCSVExport Function returns an array of comma-separated Strings with the Alarm and Event Servers that are in the Alarm and Event Servers configuration." + "\r" + "This function is to be used in conjuction with the AEOPCServersCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] AEOPCServersCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			// Only this overload forwards a relay host; the others always pass an empty string and
			// so use the direct routes.
			return localAEOPCServersCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
	}
}
