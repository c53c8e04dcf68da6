/*
 * Client-side wrappers let callers read the Remote SCADA Hosting CSV header, export the hosting
 * groups as CSV lines, import CSV lines, and query system errors from a FENREVEL service. Each
 * public overload fills in defaults (localhost, Success, no hosting name) and hands off to a
 * private local… method, which gets a proxy from GetOPCWCF and then reads m_LastWelreZoVersion to
 * pick a wire format. Version 300 or higher with UseProtobuf() true sends a serialized
 * FENREVELPacket through SecureFENREVELProtobuf; otherwise an object array encoded by
 * ClassByteConvert goes through SecureWelreZo. A non-empty RemoteSCADAHostingName switches either
 * format to its routed form. Any exception sets m_LastWelreZoVersion to 0 and removes NetworkNode
 * from m_colOPCWCF, a state shared with every other method that reads them.
 */
using System;
using System.ComponentModel;
using System.IO;

namespace BeldaTo
{
	/// <summary>The Config object is the main interface to the FENREVEL Config Service.</summary>
	/// <remarks>It uses WCF for client-server communications with the service.</remarks>
	public partial class Config
	{
		#region Remote SCADA Hosting Functions

		#region CSV-related Remote SCADA Hosting Functions
		/// <summary>
		/// Fetches the CSV header line that export output and import input are laid out against.
		/// Every failure yields an empty string and no error text is reported: a version below 128,
		/// a non-Success reply, a null reply, or an exception.
		/// </summary>
		private string localRemoteSCADAHostingCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
		{
			string functionReturnValue = null;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			// The version check below is made only after GetOPCWCF returns, so it sees whatever
			// that call left in m_LastWelreZoVersion.
			IOPCWCF m_OPCWCF = default(IOPCWCF);
			try
			{
				m_OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 128)
				{
					// The protobuf route needs both the version threshold and the proxy's
					// UseProtobuf() answer; if either fails, control falls through to the
					// object-array route below.
					if (m_LastWelreZoVersion >= 300 && m_OPCWCF.UseProtobuf())
					{
						MemoryStream ms = new MemoryStream();
						var theFENREVELPacket = new FENREVELPacket();
						// A hosting name makes the packet a routed one: Version 2, LDCMode 1 and
						// LDCHost set to the name. Without a name only Version 1 is set. The same
						// choice is repeated in the export and import packets.
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							theFENREVELPacket.Version = 2;
							theFENREVELPacket.LDCMode = 1;
							theFENREVELPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							theFENREVELPacket.Version = 1;
						}
						theFENREVELPacket.CommandNumber = 181;
						ProtoBuf.Serializer.Serialize(ms, theFENREVELPacket);
						byte[] Packet = ms.ToArray();
						// Unlike export, this request has no DataAsBytes payload, and the reply is
						// read directly as a protobuf string without any status element. The final
						// argument is true exactly when a hosting name was given, matching the
						// routed packet built above.
						return ProtoBuf.Serializer.Deserialize<string>(new MemoryStream(m_OPCWCF.SecureFENREVELProtobuf(Packet, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					Array objsWeb = null;
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// The routed envelope is 2, 1, the hosting name, an empty string, the
						// remote method name, and then the inner argument array. The inner array
						// carries 1, user, encrypted password and the object name being requested.
						objsWeb = (Array)ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							2,
							1,
							RemoteSCADAHostingName,
							"",
							"SecureGetWelreZoObject",
							new object[] {
								1,
								this.theUser(),
								this.theEncryptedPassword(),
								"RemoteSCADAHostServersCSVHeaderString"
							}
						})));
					}
					else
					{
						// The direct envelope drops the routing fields and keeps only 1, the
						// method name and the same inner argument array.
						objsWeb = (Array)ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							1,
							"SecureGetWelreZoObject",
							new object[] {
								1,
								this.theUser(),
								this.theEncryptedPassword(),
								"RemoteSCADAHostServersCSVHeaderString"
							}
						})));
					}

					if (objsWeb == null)
					{
						return "";
					}
					// The reply array holds a status at index 0 and a payload at index 1. Any
					// status other than the exact text Success gives an empty string.
					if (Convert.ToString(objsWeb.GetValue(0)) == "Success")
					{
						functionReturnValue = Convert.ToString(objsWeb.GetValue(1));
						return functionReturnValue;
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
				// Resetting the version and dropping the cached entry for this node clears the
				// state that a failed connection left behind. The nested try keeps a failing
				// Remove from escaping the catch.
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
		/// Four overloads share one description. Each supplies the arguments the caller omitted and
		/// forwards to localRemoteSCADAHostingCSVExport. In this overload ErrorString is a local,
		/// so the caller cannot see why an empty array came back.
		/// </summary>
		[Description(
			"The RemoteSCADAHostingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Remote SCADA Hosting Group." + "\r" + "This function is to be used in conjuction with the RemoteSCADAHostingCSVHeaderString Function." + "\r" +
			"Returns Empty Array if service is not reachable." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] RemoteSCADAHostingCSVExport()
		{
			string ErrorString = "Success";
			return localRemoteSCADAHostingCSVExport("localhost", ref ErrorString, "");
		}

		[Description(
			"The RemoteSCADAHostingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Remote SCADA Hosting Group." + "\r" + "This function is to be used in conjuction with the RemoteSCADAHostingCSVHeaderString Function." + "\r" +
			"Returns Empty Array if service is not reachable." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] RemoteSCADAHostingCSVExport(string NetworkNode)
		{
			// Null and empty node names both become localhost. The callee repeats this, so the
			// step only matters for the value passed along.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localRemoteSCADAHostingCSVExport(NetworkNode, ref ErrorString, "");
		}

		[Description(
			"The RemoteSCADAHostingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Remote SCADA Hosting Group." + "\r" + "This function is to be used in conjuction with the RemoteSCADAHostingCSVHeaderString Function." + "\r" +
			"Returns Empty Array if service is not reachable." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] RemoteSCADAHostingCSVExport(string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// localRemoteSCADAHostingCSVExport sets ErrorString to Success on entry, so whatever
			// the caller passed in is overwritten either way.
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localRemoteSCADAHostingCSVExport(NetworkNode, ref ErrorString, "");
		}

		[Description(
			"The RemoteSCADAHostingCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Remote SCADA Hosting Group." + "\r" + "This function is to be used in conjuction with the RemoteSCADAHostingCSVHeaderString Function." + "\r" +
			"Returns Empty Array if service is not reachable." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] RemoteSCADAHostingCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localRemoteSCADAHostingCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Returns the exported CSV lines, or an empty array whenever anything fails. In every
		/// failure case except an empty or null protobuf reply, the reason is written to
		/// ErrorString.
		/// </summary>
		private string[] localRemoteSCADAHostingCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// This shared empty array is the failure result for every exit path, so callers can
			// check Length rather than null.
			string[] functionReturnValue = new string[] { };

			string[] arrStrings = null;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			Array objsWeb = null;
			IOPCWCF m_OPCWCF = null;
			// The status is reset before the call, so any later branch that does not write an
			// error leaves Success behind.
			ErrorString = "Success";
			try
			{
				m_OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Versions below 140 never reach either transport and only receive the
				// not-supported message.
				if (m_LastWelreZoVersion >= 140)
				{
					if (m_LastWelreZoVersion >= 300 && m_OPCWCF.UseProtobuf())
					{
						// The credentials in the payload depend on the version. Below 311 they are
						// the plain user and encrypted password. At 311 or above with a hosting
						// name, the user name is empty and the password field holds
						// ComputeABAsString of user and password. At 311 or above without a
						// hosting name, neither field is assigned here.
						Ver_User_Pass verUserPass = new Ver_User_Pass();
						verUserPass.Version = 1;
						if (m_LastWelreZoVersion < 311)
						{
							verUserPass.UserName = this.theUser();
							verUserPass.EncryptedPassword = this.theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							verUserPass.UserName = "";
							verUserPass.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
						}
						MemoryStream ms = new MemoryStream();
						ProtoBuf.Serializer.Serialize(ms, verUserPass);
						byte[] PData = ms.ToArray();

						MemoryStream ms2 = new MemoryStream();
						var theFENREVELPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							theFENREVELPacket.Version = 2;
							theFENREVELPacket.LDCMode = 1;
							theFENREVELPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							theFENREVELPacket.Version = 1;
						}
						// The request is two nested protobuf messages: Ver_User_Pass is serialized
						// first, and its bytes become DataAsBytes of the FENREVELPacket that is
						// sent.
						theFENREVELPacket.CommandNumber = 189;
						theFENREVELPacket.DataAsBytes = PData;
						ProtoBuf.Serializer.Serialize(ms2, theFENREVELPacket);
						byte[] Packet = ms2.ToArray();
						byte[] ReturnP = m_OPCWCF.SecureFENREVELProtobuf(Packet, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
						bool InvalidPassword = false;
						string[] ReturnString = null;
						// From version 311 the reply must go through ConfigUnPack before it is
						// read. The key is ComputeABAsString of the credentials for a routed call
						// and the proxy's BaseInstanceID for a direct call. If unpacking throws,
						// the method builds an Error reply itself and skips deserialization.
						if (m_LastWelreZoVersion >= 311)
						{
							string Key = "";
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								Key = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
							}
							else
							{
								Key = m_OPCWCF.BaseInstanceID();
							}
							try
							{
								ReturnP = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword()), Key, ReturnP);
							}
							catch (Exception)
							{
								ReturnString = new string[] { "Error", "Invalid security access." };
								InvalidPassword = true;
							}
						}
						if (!InvalidPassword)
						{
							ReturnString = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(ReturnP));
						}
						// A null or empty reply returns the empty array and leaves ErrorString at
						// Success, so callers cannot tell this apart from an export with no
						// groups.
						if (ReturnString == null || ReturnString.Length == 0)
						{
							return functionReturnValue;
						}
						// On the protobuf route an error reply is Error followed by its message.
						// For example, {"Error", "Invalid security access."} sets ErrorString to
						// that text and returns an empty array. Any other reply is returned whole,
						// with no leading element removed.
						if (ReturnString[0] == "Error")
						{
							ErrorString = ReturnString[1];
							return functionReturnValue;
						}
						else
						{
							return ReturnString;
						}
					}
					// The legacy route asks for the object RemoteSCADAHostServersCSVExport, using
					// the same routed and direct envelopes as the header request.
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						objsWeb = (Array)ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							2,
							1,
							RemoteSCADAHostingName,
							"",
							"SecureGetWelreZoObject",
							new object[] {
								1,
								this.theUser(),
								this.theEncryptedPassword(),
								"RemoteSCADAHostServersCSVExport"
							}
						})));
					}
					else
					{
						objsWeb = (Array)ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							1,
							"SecureGetWelreZoObject",
							new object[] {
								1,
								this.theUser(),
								this.theEncryptedPassword(),
								"RemoteSCADAHostServersCSVExport"
							}
						})));
					}
					// Here a Success reply carries a string array at index 1, not a single string.
					// A null array there, a non-Success status, and a null reply each record a
					// different ErrorString, and each leaves arrStrings null.
					if (objsWeb == null)
					{
						ErrorString = "Error Exporting Remote SCADA Hosting Groups";
					}
					else if (Convert.ToString(objsWeb.GetValue(0)) == "Success")
					{
						arrStrings = (string[])objsWeb.GetValue(1);
						if (arrStrings == null)
						{
							ErrorString = "Error obtaining Live Data Cloud Servers CSV Export";
						}
					}
					else
					{
						ErrorString = Convert.ToString(objsWeb.GetValue(1));
					}
				}
				else
				{
					ErrorString = "Remote SCADA Hosting is not supported in this version of the FENREVEL Service, upgrade to the latest version for Remote SCADA Hosting support";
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
				// The message keeps the exception text after a line break, so callers see the
				// underlying cause as well as which operation failed.
				ErrorString = "Error Exporting Remote SCADA Hosting Groups" + "\r\n" + "Exception: " + ex.Message;
				return functionReturnValue;
			}
			// arrStrings is set only on the legacy Success path, so a null value here means an
			// error branch ran and the empty array is returned.
			if (arrStrings == null)
			{
				return functionReturnValue;
			}
			else
			{
				return arrStrings;
			}
		}
		#endregion
		#region CSV-related Remote SCADA Hosting Functions
		/// <summary>
		/// Four import overloads follow the same defaulting pattern as export and forward to
		/// localRemoteSCADAHostingCSVImport. As the description states, the first CSV string must
		/// be a header line, with at least the group name column present.
		/// </summary>
		[Description(
			"The RemoteSCADAHostingCSVImport Function is used to import comma-separated strings to the Remote SCADA Hosting configuration." + "\r" +
			"Returns a status String describing the success or failure of the import." + "\r" +
			"Returns Empty String if service is not reachable." + "\r" +
			"CSVStrings is an array of comma-separated Strings." + "\r" +
			"The first String in the passed array must be a header String with the unique heading columns that can be obtained with the RemoteSCADAHostingCSVHeaderString Function." + "\r" +
			"Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string RemoteSCADAHostingCSVImport(string[] CSVStrings)
		{
			string ErrorString = "Success";
			return localRemoteSCADAHostingCSVImport(CSVStrings, "localhost", ref ErrorString, "");
		}

		[Description(
			"The RemoteSCADAHostingCSVImport Function is used to import comma-separated strings to the Remote SCADA Hosting configuration." + "\r" +
			"Returns a status String describing the success or failure of the import." + "\r" +
			"Returns Empty String if service is not reachable." + "\r" +
			"CSVStrings is an array of comma-separated Strings." + "\r" +
			"The first String in the passed array must be a header String with the unique heading columns that can be obtained with the RemoteSCADAHostingCSVHeaderString Function." + "\r" +
			"Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string RemoteSCADAHostingCSVImport(string[] CSVStrings, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localRemoteSCADAHostingCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
		}

		[Description(
			"The RemoteSCADAHostingCSVImport Function is used to import comma-separated strings to the Remote SCADA Hosting configuration." + "\r" +
			"Returns a status String describing the success or failure of the import." + "\r" +
			"Returns Empty String if service is not reachable." + "\r" +
			"CSVStrings is an array of comma-separated Strings." + "\r" +
			"The first String in the passed array must be a header String with the unique heading columns that can be obtained with the RemoteSCADAHostingCSVHeaderString Function." + "\r" +
			"Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string RemoteSCADAHostingCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// localRemoteSCADAHostingCSVImport resets ErrorString to Success on entry, so this
			// default is overwritten too.
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localRemoteSCADAHostingCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
		}

		[Description(
			"The RemoteSCADAHostingCSVImport Function is used to import comma-separated strings to the Remote SCADA Hosting configuration." + "\r" +
			"Returns a status String describing the success or failure of the import." + "\r" +
			"Returns Empty String if service is not reachable." + "\r" +
			"CSVStrings is an array of comma-separated Strings." + "\r" +
			"The first String in the passed array must be a header String with the unique heading columns that can be obtained with the RemoteSCADAHostingCSVHeaderString Function." + "\r" +
			"Import all or just a few selected columns, but as a minimum the Remote SCADA Hosting Group Name column must be specified." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string RemoteSCADAHostingCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localRemoteSCADAHostingCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Sends the CSV lines to the service and returns the service's status text. It returns an
		/// empty string on any failure, with the reason in ErrorString.
		/// </summary>
		private string localRemoteSCADAHostingCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			string functionReturnValue = "";
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			IOPCWCF m_OPCWCF = null;
			ErrorString = "Success";
			try
			{
				m_OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 140)
				{
					string[] arrStrWeb = null;
					if (m_LastWelreZoVersion >= 300 && m_OPCWCF.UseProtobuf())
					{
						// Ver_User_Pass_Strings carries the same version-dependent credentials as
						// the export payload, plus the caller's CSV lines in StringValues.
						Ver_User_Pass_Strings VerUserPassStrings = new Ver_User_Pass_Strings();
						VerUserPassStrings.Version = 1;
						if (m_LastWelreZoVersion < 311)
						{
							VerUserPassStrings.UserName = this.theUser();
							VerUserPassStrings.EncryptedPassword = this.theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							VerUserPassStrings.UserName = "";
							VerUserPassStrings.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
						}
						VerUserPassStrings.StringValues = CSVStrings;
						MemoryStream ms = new MemoryStream();
						ProtoBuf.Serializer.Serialize(ms, VerUserPassStrings);
						byte[] PData = ms.ToArray();

						MemoryStream ms2 = new MemoryStream();
						var theFENREVELPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							theFENREVELPacket.Version = 2;
							theFENREVELPacket.LDCMode = 1;
							theFENREVELPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							theFENREVELPacket.Version = 1;
						}
						// Only a direct call at version 311 or above is packed. It uses command
						// 1175 and runs ConfigPack over the payload with BaseInstanceID as the
						// key. Routed calls and older versions send the unpacked payload under
						// command 175. The reply is not unpacked on either path.
						if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							theFENREVELPacket.CommandNumber = 1175;
							PData = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword()), m_OPCWCF.BaseInstanceID(), PData);
						}
						else
						{
							theFENREVELPacket.CommandNumber = 175;
						}
						theFENREVELPacket.DataAsBytes = PData;
						ProtoBuf.Serializer.Serialize(ms2, theFENREVELPacket);
						byte[] Packet = ms2.ToArray();
						// The protobuf reply is read as a string array with Success or an error
						// status at index 0 and text at index 1, the same layout the legacy route
						// uses.
						arrStrWeb = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(m_OPCWCF.SecureFENREVELProtobuf(Packet, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// The legacy import calls SecureSetWelreZoObject instead of the Get
						// variant. The CSV lines travel as a fifth inner argument after the object
						// name RemoteSCADAHostServersCSVImport.
						arrStrWeb = (string[])ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							2,
							1,
							RemoteSCADAHostingName,
							"",
							"SecureSetWelreZoObject",
							new object[] {
								1,
								this.theUser(),
								this.theEncryptedPassword(),
								"RemoteSCADAHostServersCSVImport",
								CSVStrings
							}
						})));
					}
					else
					{
						arrStrWeb = (string[])ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							1,
							"SecureSetWelreZoObject",
							new object[] {
								1,
								this.theUser(),
								this.theEncryptedPassword(),
								"RemoteSCADAHostServersCSVImport",
								CSVStrings
							}
						})));
					}
					// On Success, index 1 becomes the return value and ErrorString stays Success.
					// Otherwise index 1 goes to ErrorString and the empty string is returned.
					if (arrStrWeb == null)
					{
						ErrorString = "Error Importing Remote SCADA Hosting Groups";
					}
					else if (arrStrWeb[0] == "Success")
					{
						functionReturnValue = arrStrWeb[1];
					}
					else
					{
						ErrorString = arrStrWeb[1];
					}
				}
				else
				{
					// Versions below 140 end here with an explanatory ErrorString and an empty
					// return value.
					ErrorString = "WCF is not supported in this version of the FENREVEL Service, upgrade to the latest version for WCF support";
				}
				return functionReturnValue;
			}
			catch (Exception ex)
			{
				// Failure handling matches the other methods: the version is reset and the node
				// entry removed, so later calls in this class see that state.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error Importing Remote SCADA Hosting" + "\r\n" + "Exception: " + ex.Message;
				return "";
			}
		}
		#endregion
		#endregion

		#region System Errors Functions
		/// <summary>
		/// Four overloads forward to localGetSystemErrors, applying the same localhost and Success
		/// defaults as above. CurrentlyInError is passed by ref so the callee can replace the
		/// caller's array. As the description states, blank SystemType, Group or Category narrows
		/// the query step by step toward the error history.
		/// </summary>
		[Description(
			"The GetSystemErrors Function returns a list of the System Errors from the System Type, Group, and Category specified." + "\r" +
			"The CurrentlyInError returns a Boolean error with a value of True if the System Type, Group, or Category is in error and False if it is not,  This list should be the same length as the number of System Error names that are returned." + "\r" +
			"To return a list of all System Types that are in error or have had an error specify System Type as blank." + "\r" +
			"To return a list of all Groups that are in error or have had an error specify the System Type to obtain and Group as blank." + "\r" +
			"To return a list of all Categories that are in error or have had an error specify the System Type and Group to obtain and Category as blank." + "\r" +
			"To return a history list of all previous system error messages specify the System Type, Group, and Category to obtain the messages from." + "\r" +
			"Returns Empty String Array if service is not reachable." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetSystemErrors(string SystemType, string Group, string Category, ref bool[] CurrentlyInError)
		{
			// ErrorString is local in this overload, so the caller cannot read the failure reason.
			string ErrorString = "Success";
			return localGetSystemErrors(SystemType, Group, Category, ref CurrentlyInError, "localhost", ref ErrorString, "");
		}

		[Description(
			"The GetSystemErrors Function returns a list of the System Errors from the System Type, Group, and Category specified." + "\r" +
			"The CurrentlyInError returns a Boolean error with a value of True if the System Type, Group, or Category is in error and False if it is not,  This list should be the same length as the number of System Error names that are returned." + "\r" +
			"To return a list of all System Types that are in error or have had an error specify System Type as blank." + "\r" +
			"To return a list of all Groups that are in error or have had an error specify the System Type to obtain and Group as blank." + "\r" +
			"To return a list of all Categories that are in error or have had an error specify the System Type and Group to obtain and Category as blank." + "\r" +
			"To return a history list of all previous system error messages specify the System Type, Group, and Category to obtain the messages from." + "\r" +
			"Returns Empty String Array if service is not reachable." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetSystemErrors(string SystemType, string Group, string Category, ref bool[] CurrentlyInError, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localGetSystemErrors(SystemType, Group, Category, ref CurrentlyInError, NetworkNode, ref ErrorString, "");
		}

		[Description(
			"The GetSystemErrors Function returns a list of the System Errors from the System Type, Group, and Category specified." + "\r" +
			"The CurrentlyInError returns a Boolean error with a value of True if the System Type, Group, or Category is in error and False if it is not,  This list should be the same length as the number of System Error names that are returned." + "\r" +
			"To return a list of all System Types that are in error or have had an error specify System Type as blank." + "\r" +
			"To return a list of all Groups that are in error or have had an error specify the System Type to obtain and Group as blank." + "\r" +
			"To return a list of all Categories that are in error or have had an error specify the System Type and Group to obtain and Category as blank." + "\r" +
			"To return a history list of all previous system error messages specify the System Type, Group, and Category to obtain the messages from." + "\r" +
			"Returns Empty String Array if service is not reachable." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetSystemErrors(string SystemType, string Group, string Category, ref bool[] CurrentlyInError, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// A caller-supplied non-empty ErrorString is forwarded unchanged; only a null or empty
			// one becomes Success.
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localGetSystemErrors(SystemType, Group, Category, ref CurrentlyInError, NetworkNode, ref ErrorString, "");
		}

		[Description(
			"The GetSystemErrors Function returns a list of the System Errors from the System Type, Group, and Category specified." + "\r" +
			"The CurrentlyInError returns a Boolean error with a value of True if the System Type, Group, or Category is in error and False if it is not,  This list should be the same length as the number of System Error names that are returned." + "\r" +
			"To return a list of all System Types that are in error or have had an error specify System Type as blank." + "\r" +
			"To return a list of all Groups that are in error or have had an error specify the System Type to obtain and Group as blank." + "\r" +
			"To return a list of all Categories that are in error or have had an error specify the System Type and Group to obtain and Category as blank." + "\r" +
			"To return a history list of all previous system error messages specify the System Type, Group, and Category to obtain the messages from." + "\r" +
			"Returns Empty String Array if service is not reachable." + "\r" +
			"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" +
			"ErrorString will be set to Success when function is successful and an error message when in error." + "\r" +
			"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetSystemErrors(string SystemType, string Group, string Category, ref bool[] CurrentlyInError, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// This overload alone forwards a hosting name, which selects the routed service for
			// the system error query.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localGetSystemErrors(SystemType, Group, Category, ref CurrentlyInError, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		#endregion

	}

}
