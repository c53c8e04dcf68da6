/*
 * Exposes driver-interface configuration calls on the partial Config class: setting one group
 * parameter, fetching the CSV header, exporting all groups as CSV lines, importing CSV lines, and
 * listing controller programs. The set, header, export and import workers each get a connection
 * object from GetOPCWCF for the node, then pick a transport from m_LastWelreZoVersion. Below 195
 * they refuse. From 300 with UseProtobuf() they send a protobuf FENREVELPacket through
 * SecureFENREVELProtobuf; otherwise they send a ClassByteConvert object array through
 * SecureWelreZo. A RemoteSCADAHostingName switches either path to a forwarded form naming that
 * host, and any exception resets m_LastWelreZoVersion to 0 and drops the node's entry from
 * m_colOPCWCF.
 */
using System;
using System.ComponentModel;

namespace BeldaTo
{
	public partial class Config
	{
		/// <summary>
		/// Sends one parameter change for the driver interface group named Group and maps the reply
		/// to an eBRALARIAOpcDataGateway code. It returns eSuccess when the reply's first entry is
		/// "Success" and eFail for any other reply, copying the second entry to ErrorString. It
		/// returns eErrOPCIFException when the version is too low, the service is unreachable or
		/// any step throws.
		/// </summary>
		int localSetDriverInterface_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			string[] Params = new string[1];
			object[] Vals = new Object[1];

			// Empty node names default to localhost first, so the name removed from m_colOPCWCF on
			// failure is the same defaulted name passed to GetOPCWCF.
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";

			// A "Name" parameter is sent alone as a single pair and Group is not included; any
			// other parameter is preceded by a Name pair carrying Group, e.g. Parameter "X", Value
			// 5, Group "G" gives Params {"Name","X"} and Vals {"G",5}.
			if (Parameter == "Name")
			{
				Params[0] = Parameter;
				Vals[0] = Value;
			}
			else
            {
				Params = new string[2];
				Vals = new Object[2];

				Params[0] = "Name";
				Vals[0] = Group;

				Params[1] = Parameter;
				Vals[1] = Value;
			}

			// Argument block for the object-array path: a leading false, then the parallel name
			// and value arrays, where Params[i] pairs with Vals[i].
			object[] Arr = new Object[3];
			Arr[0] = false;
			Arr[1] = Params;
			Arr[2] = Vals;

			bool IsGood = false;
			IOPCWCF theNetObj = null;
			// ErrorString starts as "Success" and is overwritten only by the failure branches, so
			// a successful call leaves it that way.
			ErrorString = "Success";
			try
			{
				// m_LastWelreZoVersion is read right after this call, so the version checks below
				// use whatever value is current once the connection object has been obtained.
				theNetObj = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 195)
				{
					string[] ComArray = null;

					// The protobuf path needs both a version of at least 300 and a connection
					// reporting UseProtobuf(); any other version from 195 up falls through to the
					// object-array requests.
					if (m_LastWelreZoVersion >= 300 && theNetObj.UseProtobuf())
					{
						System.IO.MemoryStream m = new System.IO.MemoryStream();
						Set_Properties thesnd = new Set_Properties();
						thesnd.Version = 1;
						// Credentials go into the message only below 311, or as an empty user plus
						// the ComputeABAsString result when forwarding to a remote host; from 311
						// a local call leaves both fields unset because the whole payload is
						// packed with that value further down.
						if (m_LastWelreZoVersion < 311)
						{
							thesnd.UserName = theUser();
							thesnd.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							thesnd.UserName = "";
							thesnd.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						thesnd.ParameterNames = Params;
						// Each value is wrapped in a FENREVEL_Value so the object-typed Vals can
						// be serialized, index for index with ParameterNames.
						FENREVEL_Value[] vals = new FENREVEL_Value[Vals.Length];
						for (int i = 0; i < Vals.Length; i++)
							vals[i] = new FENREVEL_Value(Vals[i]);
						thesnd.FENREVELValues = vals;
						thesnd.Adding = false;
						thesnd.AddOrUpdate = false;
						// Two-stage encoding: the Set_Properties message is serialized first, then
						// its bytes become DataAsBytes of an outer FENREVELPacket, which is
						// serialized again for sending.
						ProtoBuf.Serializer.Serialize<Set_Properties>(m, thesnd);
						byte[] databuf = m.ToArray();
						System.IO.MemoryStream s = new System.IO.MemoryStream();
						FENREVELPacket sndpkt = new FENREVELPacket();
						// A remote host raises the packet to Version 2 with LDCMode 1 and the host
						// name; without one the packet stays at Version 1. Every protobuf request
						// in this file sets up its header the same way.
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							sndpkt.Version = 2;
							sndpkt.LDCMode = 1;
							sndpkt.LDCHost = RemoteSCADAHostingName;
						}
						else
							sndpkt.Version = 1;
						// Only a local call at 311 or later takes the packed form: the serialized
						// Set_Properties bytes are replaced by ConfigPack output keyed by the
						// ComputeABAsString value and the connection's BaseInstanceID, with a
						// separate command number. Remote or older calls send the bytes unchanged.
						if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							sndpkt.CommandNumber = 1210;
							databuf = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), theNetObj.BaseInstanceID(), databuf);
						}
						else
							sndpkt.CommandNumber = 210;
						sndpkt.DataAsBytes = databuf;
						ProtoBuf.Serializer.Serialize<FENREVELPacket>(s, sndpkt);
						byte[] buf2Send = s.ToArray();
						// The last argument tells SecureFENREVELProtobuf whether a remote host is
						// addressed; the reply is decoded as a string array in the same status
						// layout the object-array path returns, so one check after the branch
						// serves both.
						ComArray = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(theNetObj.SecureFENREVELProtobuf(buf2Send, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						ComArray = (string[])ClassByteConvert.FromByte(theNetObj.SecureWelreZo(
							ClassByteConvert.ToByte(new Object[] {2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new Object[] { 1, theUser(), theEncryptedPassword(), "SetDriverInterfaceProperties", Arr } })));
					else
						ComArray = (string[])ClassByteConvert.FromByte(theNetObj.SecureWelreZo(
							ClassByteConvert.ToByte(new Object[] { 1, "SecureSetWelreZoObject", new Object[] { 1, theUser(), theEncryptedPassword(), "SetDriverInterfaceProperties", Arr } })));

					// Shared status layout: element 0 is "Success" or not, and element 1 carries
					// the message on failure; a null reply gets a fixed message and leaves IsGood
					// false, so eFail is returned.
					if (ComArray == null)
						ErrorString = "Error updating Driver Interface Group Parameter";
					else if (ComArray[0] == "Success")
						IsGood = true;
					else
						ErrorString = ComArray[1];
				}
				else
				{
					// m_LastWelreZoVersion below 1 means no version was obtained, so the
					// service is treated as unreachable rather than as too old.
					if (m_LastWelreZoVersion < 1)
						ErrorString = "Unable to access service";
					else
						ErrorString = "FENREVEL Service version does not support Driver Interfaces.";
					// Returns before IsGood is checked, so a version below 195 is reported as
					// eErrOPCIFException rather than eFail.
					return ((int)eBRALARIAOpcDataGateway.eErrOPCIFException);
				}
			}
			catch (Exception e)
			{
				// Any failure resets the stored version to 0 and removes the node's entry from
				// m_colOPCWCF; the Remove has its own empty catch so a failing removal cannot
				// replace the original exception message.
				m_LastWelreZoVersion = 0;
				try
				{ m_colOPCWCF.Remove(NetworkNode); }
				catch { }
				ErrorString = "Error updating Driver Interface Group Parmeter\r\nException: " + e.Message;
				return ((int)eBRALARIAOpcDataGateway.eErrOPCIFException);
			}

			if (IsGood)
				return ((int)eBRALARIAOpcDataGateway.eSuccess);
			else
				return ((int)eBRALARIAOpcDataGateway.eFail);
		}

		[Description("The DriverInterfaceCSVHeaderString Function returns a String of comma-separated heading to be used with the DriverInterCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string DriverInterfaceCSVHeaderString()
		{
			// Always queries localhost directly and never a remote host.
			return localDriverInterfaceCSVHeaderString("localhost", "");
		}

		[Description("The DriverInterfaceCSVHeaderString Function returns a String of comma-separated heading to be used with the DriverInterCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string DriverInterfaceCSVHeaderString(string NetworkNode)
		{
			// Null or empty NetworkNode becomes localhost here and again in the worker, so both
			// entry paths reach the worker with a usable node name.
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			return localDriverInterfaceCSVHeaderString(NetworkNode, "");
		}

		[Description("The DriverInterfaceCSVHeaderString Function returns a String of comma-separated heading to be used with the DriverInterCSVExport Function.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string DriverInterfaceCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			return localDriverInterfaceCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Returns the CSV header text, or "" when the version is below 195 or any step throws; no
		/// error text is reported, so an empty result is the only failure signal.
		/// </summary>
		string localDriverInterfaceCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
		{
			string Ret = null;

			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";

			IOPCWCF theNetObj = null;
			try
			{
				theNetObj = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

				// The version is checked before any request is built, so an old or failed
				// connection returns "" at once.
				if (m_LastWelreZoVersion < 195)
					return "";
				if (m_LastWelreZoVersion >= 300 && theNetObj.UseProtobuf())
				{
					System.IO.MemoryStream n = new System.IO.MemoryStream();
					// This packet carries no DataAsBytes payload and no credentials of its own;
					// the user and encrypted password reach the service only through the
					// SecureFENREVELProtobuf arguments.
					FENREVELPacket sndpkt = new FENREVELPacket();
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						sndpkt.Version = 2;
						sndpkt.LDCMode = 1;
						sndpkt.LDCHost = RemoteSCADAHostingName;
					}
					else
						sndpkt.Version = 1;
					sndpkt.CommandNumber = 185;
					ProtoBuf.Serializer.Serialize<FENREVELPacket>(n, sndpkt);
					byte[] buf2Send = n.ToArray();
					// The reply is a single protobuf string returned directly; because this is
					// inside the try, a decode failure still lands in the catch and yields "".
					return ProtoBuf.Serializer.Deserialize<string>(new System.IO.MemoryStream(theNetObj.SecureFENREVELProtobuf(buf2Send, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
				}
				else
				{
					object[] RetArray = null;

					if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						RetArray = ClassByteConvert.FromByte(theNetObj.SecureWelreZo(
							ClassByteConvert.ToByte(new Object[] { 2, 1, RemoteSCADAHostingName, "", "CSVDriverInterfaceHeaderString", new Object[] { 1 } })));
					else
						RetArray = ClassByteConvert.FromByte(theNetObj.SecureWelreZo(
							ClassByteConvert.ToByte(new Object[] { 1, "CSVDriverInterfaceHeaderString", new Object[] { 1 } })));

					// Only element 0 of the decoded reply is used, and Convert.ToString turns a
					// null element into an empty string.
					Ret = Convert.ToString(RetArray[0]);
				}
			}
			catch (Exception)
			{
				// Same reset as the other workers, but the exception text is discarded and "" is
				// returned.
				m_LastWelreZoVersion = 0;
				try
				{ m_colOPCWCF.Remove(NetworkNode); }
				catch { }
				Ret = "";
			}

			return Ret;
		}

		[Description("The DriverInterfaceCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Driver Interface Group.\rThis function is to be used in conjuction with the DriverInterfaceCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] DriverInterfaceCSVExport()
		{
			// ErrorString is a local here, so error text is lost and the caller sees only an empty
			// array on failure.
			string ErrorString = "Success";
			return localDriverInterfaceCSVExport("localhost", ref ErrorString, "");
		}

		[Description("The DriverInterfaceCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Driver Interface Group.\rThis function is to be used in conjuction with the DriverInterfaceCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] DriverInterfaceCSVExport(string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			string ErrorString = "Success";
			return localDriverInterfaceCSVExport(NetworkNode, ref ErrorString, "");
		}

		[Description("The DriverInterfaceCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Driver Interface Group.\rThis function is to be used in conjuction with the DriverInterfaceCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] DriverInterfaceCSVExport(string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			// The worker sets ErrorString to "Success" before doing anything else, so the value
			// passed in is replaced in every case.
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			return localDriverInterfaceCSVExport(NetworkNode, ref ErrorString, "");
		}

		[Description("The DriverInterfaceCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Driver Interface Group.\rThis function is to be used in conjuction with the DriverInterfaceCSVHeaderString Function.\rReturns Empty Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] DriverInterfaceCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			return localDriverInterfaceCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Returns the exported CSV lines with the status entry stripped. On a low version, an
		/// unreachable service, an error reply or an exception it returns an empty array and puts
		/// the reason in ErrorString.
		/// </summary>
		string[] localDriverInterfaceCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Ret starts as an empty array so every early return yields a non-null result.
			string[] Ret = new string[0];
			string[] RetVal = null;

			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";

			IOPCWCF theNetObj = null;
			ErrorString = "Success";
			try
			{
				theNetObj = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

				if (m_LastWelreZoVersion >= 195)
				{
					if (m_LastWelreZoVersion >= 300 && theNetObj.UseProtobuf())
					{
						// Ver_User_Pass carries only the version and, depending on the version and
						// remote host, the credentials, following the same rules as the set
						// worker.
						Ver_User_Pass thesnd = new Ver_User_Pass();
						thesnd.Version = 1;
						if (m_LastWelreZoVersion < 311)
						{
							thesnd.UserName = theUser();
							thesnd.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							thesnd.UserName = "";
							thesnd.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize<Ver_User_Pass>(ms, thesnd);
						byte[] databuf = ms.ToArray();
						System.IO.MemoryStream n = new System.IO.MemoryStream();
						FENREVELPacket sndpkt = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							sndpkt.Version = 2;
							sndpkt.LDCMode = 1;
							sndpkt.LDCHost = RemoteSCADAHostingName;
						}
						else
							sndpkt.Version = 1;
						sndpkt.CommandNumber = 208;
						sndpkt.DataAsBytes = databuf;
						ProtoBuf.Serializer.Serialize<FENREVELPacket>(n, sndpkt);
						byte[] buf2Send = n.ToArray();
						// Unlike set and import, this request is never packed, but from 311 the
						// reply is unpacked, so the two directions are handled differently.
						byte[] replydata = theNetObj.SecureFENREVELProtobuf(buf2Send, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
						bool unpackerror = false;
						if (m_LastWelreZoVersion >= 311)
						{
							// The unpack key depends on the target: a remote call uses the
							// ComputeABAsString value as the instance identifier and a local call
							// uses the connection's BaseInstanceID; the first argument is the
							// ComputeABAsString value in both cases.
							string instanceID = "";
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
								instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							else
								instanceID = theNetObj.BaseInstanceID();
							// A failed unpack is not rethrown: it builds a two-element error
							// reply, so the status check below sets ErrorString to "Invalid
							// security access." and the result stays empty.
							try
							{
								replydata = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, replydata);
							}
							catch (Exception)
							{
								RetVal = new string[2];
								RetVal[0] = "Error"; RetVal[1] = "Invalid security access.";
								unpackerror = true;
							}
						}
						// Skipped after an unpack failure so the substituted error reply is not
						// overwritten by decoding the raw data.
						if (!unpackerror)
							RetVal = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(replydata));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						RetVal = (string[])ClassByteConvert.FromByte(
							theNetObj.SecureWelreZo(ClassByteConvert.ToByte(new Object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetCSVDriverInterfaces", new Object[] { 1, theUser(), theEncryptedPassword() } })));
					else
						RetVal = (string[])ClassByteConvert.FromByte(
							theNetObj.SecureWelreZo(ClassByteConvert.ToByte(new Object[] { 1, "SecureGetCSVDriverInterfaces", new Object[] { 1, theUser(), theEncryptedPassword() } })));
				}
				else
				{
					// Same unreachable versus too-old split as in the set worker, with upgrade
					// wording; Ret is still the empty array from the start.
					if (m_LastWelreZoVersion < 1)
						ErrorString = "Unable to access service";
					else
						ErrorString = "FENREVEL Service version needs to be upgraded to support Driver Interfaces.";
					return Ret;
				}
			}
			catch (Exception e)
			{
				// Clears the version and the node's entry like the other workers and returns the
				// still-empty Ret.
				m_LastWelreZoVersion = 0;
				try
				{ m_colOPCWCF.Remove(NetworkNode); }
				catch { }
				ErrorString = "Error Exporting Driver Interface Groups\r\nException: " + e.Message;
				return Ret;
			}

			// A null reply or a non-"Success" status leaves Ret empty and only sets ErrorString.
			if (RetVal == null)
				ErrorString = "Error Exporting Driver Interface Groups";
			else if (RetVal[0] == "Success")
			{
				// The copy drops element 0, so the result is one shorter than the reply:
				// {"Success","a","b"} gives {"a","b"}, and a bare {"Success"} gives an empty
				// array.
				Ret = new string[RetVal.GetLength(0) - (2 - 1)];
				for (int i = 1; i < RetVal.GetLength(0); i++)
					Ret[i - 1] = RetVal[i];
			}
			else
				ErrorString = RetVal[1];

			if (Ret == null)
				return new string[0];
			else
				return Ret;
		}

		[Description("The DriverInterfaceCSVImport Function is used to import comma-separated strings to the Driver Interface configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the DriverInterfaceCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Logging Group Name column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string DriverInterfaceCSVImport(string[] CSVStrings)
		{
			// ErrorString is discarded in this overload, so a failed import surfaces only as an
			// empty returned string.
			string ErrorString = "Success";
			return localDriverInterfaceCSVImport(CSVStrings, "localhost", ref ErrorString, "");
		}

		[Description("The DriverInterfaceCSVImport Function is used to import comma-separated strings to the Driver Interface configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the DriverInterfaceCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Logging Group Name column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string DriverInterfaceCSVImport(string[] CSVStrings, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			string ErrorString = "Success";
			return localDriverInterfaceCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
		}

		[Description("The DriverInterfaceCSVImport Function is used to import comma-separated strings to the Driver Interface configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the DriverInterfaceCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Logging Group Name column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string DriverInterfaceCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			return localDriverInterfaceCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
		}

		[Description("The DriverInterfaceCSVImport Function is used to import comma-separated strings to the Driver Interface configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the DriverInterfaceCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Logging Group Name column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string DriverInterfaceCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			return localDriverInterfaceCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Sends all CSVStrings in one request and returns the service's status text from element 1
		/// of a successful reply. Failures return "" with the reason in ErrorString. CSVStrings is
		/// passed on as given, so the caller must put the header line first.
		/// </summary>
		string localDriverInterfaceCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			string Ret = "";

			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";

			IOPCWCF theNetObj = null;
			ErrorString = "Success";
			try
			{
				theNetObj = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

				if (m_LastWelreZoVersion >= 195)
				{
					string[] ComArray = null;
					if (m_LastWelreZoVersion >= 300 && theNetObj.UseProtobuf())
					{
						// Ver_User_Pass_Strings follows the set worker's credential rules and
						// carries the CSV lines in StringValues.
						Ver_User_Pass_Strings thesnd = new Ver_User_Pass_Strings();
						thesnd.Version = 1;
						if (m_LastWelreZoVersion < 311)
						{
							thesnd.UserName = theUser();
							thesnd.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							thesnd.UserName = "";
							thesnd.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						thesnd.StringValues = CSVStrings;

						System.IO.MemoryStream m = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize<Ver_User_Pass_Strings>(m, thesnd);
						byte[] databuf = m.ToArray();

						System.IO.MemoryStream s = new System.IO.MemoryStream();
						FENREVELPacket sndpkt = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							sndpkt.Version = 2;
							sndpkt.LDCMode = 1;
							sndpkt.LDCHost = RemoteSCADAHostingName;
						}
						else
							sndpkt.Version = 1;
						// As in the set worker, a local call from 311 on is packed with ConfigPack
						// and uses a separate command number; the reply, however, is decoded
						// without unpacking.
						if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							sndpkt.CommandNumber = 1179;
							databuf = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), theNetObj.BaseInstanceID(), databuf);
						}
						else
							sndpkt.CommandNumber = 179;
						sndpkt.DataAsBytes = databuf;

						ProtoBuf.Serializer.Serialize<FENREVELPacket>(s, sndpkt);
						byte[] buf2Send = s.ToArray();
						ComArray = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(theNetObj.SecureFENREVELProtobuf(buf2Send, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						ComArray = (string[])ClassByteConvert.FromByte(
							theNetObj.SecureWelreZo(ClassByteConvert.ToByte(new Object[] { 2, 1, RemoteSCADAHostingName, "", "SecureCSVImportDriverInterfaces", new Object[] { 1, theUser(), theEncryptedPassword(), CSVStrings } })));
					else
						ComArray = (string[])ClassByteConvert.FromByte(
							theNetObj.SecureWelreZo(ClassByteConvert.ToByte(new Object[] { 1, "SecureCSVImportDriverInterfaces", new Object[] { 1, theUser(), theEncryptedPassword(), CSVStrings } })));

					// On success the second reply element becomes the returned import result while
					// ErrorString stays "Success"; on failure that element becomes ErrorString and
					// Ret stays "".
					if (ComArray == null)
						ErrorString = "Error importing Driver Interface Configuration";
					else if (ComArray[0] == "Success")
						Ret = ComArray[1];
					else
						ErrorString = ComArray[1];
				}
				else
				{
					if (m_LastWelreZoVersion < 1)
						ErrorString = "Unable to access service";
					else
						ErrorString = "FENREVEL Service version needs to be upgraded to support Driver Interfaces.";
					return "";
				}

				// Returned from inside the try, so the catch below handles only exceptions, never
				// a status reply.
				return Ret;
			}
			catch (Exception e)
			{
				// Resets the version and the node's entry, keeps the exception message in
				// ErrorString and returns "".
				m_LastWelreZoVersion = 0;
				try
				{ m_colOPCWCF.Remove(NetworkNode); }
				catch { }
				ErrorString = "Error importing Driver Interface Configuration\r\nException: " + e.Message;
				return "";
			}
		}

		[Description("The GetABPrograms Function returns a string array of PLC program names from the AB Logix controller.\rReturns empty array if service is not reachable.\rDriverInterface is a String of the driver interface defined to connect with the controller.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetABPrograms(string DriverInterface)
		{
			// Queries the given driver interface on localhost; error text is discarded.
			string ErrorString = "Success";
			return localGetABPrograms(DriverInterface, "localhost", ref ErrorString, "");
		}

		[Description("The GetABPrograms Function returns a string array of PLC program names from the AB Logix controller.\rReturns empty array if service is not reachable.\rDriverInterface is a String of the driver interface defined to connect with the controller.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetABPrograms(string DriverInterface, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			string ErrorString = "Success";
			return localGetABPrograms(DriverInterface, NetworkNode, ref ErrorString, "");
		}

		[Description("The GetABPrograms Function returns a string array of PLC program names from the AB Logix controller.\rReturns empty array if service is not reachable.\rDriverInterface is a String of the driver interface defined to connect with the controller.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetABPrograms(string DriverInterface, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			return localGetABPrograms(DriverInterface, NetworkNode, ref ErrorString, "");
		}

		[Description("The GetABPrograms Function returns a string array of PLC program names from the AB Logix controller.\rReturns empty array if service is not reachable.\rDriverInterface is a String of the driver interface defined to connect with the controller.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetABPrograms(string DriverInterface, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Fills the defaults and delegates to localGetABPrograms; this is the only overload
			// that passes a remote host through.
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			return localGetABPrograms(DriverInterface, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
	}
}
