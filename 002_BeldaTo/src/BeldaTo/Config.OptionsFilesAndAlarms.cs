/*
 * Runs four remote operations against a FENREVEL service: importing option CSV lines, saving
 * options, loading options and reading all alarms; it also has forwarding overloads for a
 * directory listing. Each worker calls GetOPCWCF for the node and then reads m_LastWelreZoVersion
 * to choose a path. The newer path serializes a request with ProtoBuf inside a FENREVELPacket and
 * sends it through SecureFENREVELProtobuf. The older path packs an object array and sends it
 * through SecureWelreZo. On any exception, a worker sets the shared version to 0, drops the node's
 * entry from m_colOPCWCF and reports the exception text through ErrorString.
 */
using System;
using System.IO;

namespace BeldaTo
{

	public partial class Config
	{
        /// <summary>
        /// Sends CSV lines to the service for option import and returns "Success" or the error
        /// text, which is also written to ErrorString. The call needs service version 260 or newer.
        /// At 300 or newer, when the connection reports protobuf support, the call uses the
        /// protobuf packet path. Otherwise it falls back to the object-array SecureWelreZo call.
        /// </summary>
        private string localOptionsCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
			// A blank node becomes "localhost" before anything else runs, because the same value
			// is also the key removed from m_colOPCWCF in the catch block.
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			IOPCWCF oOPC = null;
			// ErrorString starts as "Success" and is replaced only on a failure path, so the
			// caller sees "Success" only when the service reports success.
			ErrorString = "Success";
			try
            {
				oOPC = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// m_LastWelreZoVersion is checked only after GetOPCWCF, so the version must be
				// one that call just set for this node. A value below 1 means no usable
				// connection, and 1 through 259 means the service is too old for import.
				if (this.m_LastWelreZoVersion >= 260)
                {
					string[] vOut = null;
					// The protobuf path needs two things: version 300 or newer, and a connection
					// whose UseProtobuf() returns true. A version-300 service without protobuf
					// support still takes one of the object-array branches below.
					if (this.m_LastWelreZoVersion >= 300 && oOPC.UseProtobuf())
					{
						CSV_Import newObj = new CSV_Import();
						newObj.Version = 1;
						// Credentials in the inner message depend on version. Below 311, the plain
						// user and encrypted password go in. At 311 or newer with a remote host,
						// UserName is empty and the password field holds the ComputeABAsString
						// value. At 311 or newer with no remote host, neither field is set here.
						// For example, version 305 sends plain credentials, and version 315 with a
						// host name sends the computed string.
						if (this.m_LastWelreZoVersion < 311)
						{
							newObj.UserName = this.theUser();
							newObj.EncryptedPassword = this.theEncryptedPassword();
						}
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							newObj.UserName = "";
							newObj.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
						}
						// The whole CSVStrings array goes into the inner message as one field;
						// nothing here splits or validates the lines.
						newObj.Strings = CSVStrings;
						// The inner message is serialized first, and its bytes become the payload
						// of the outer packet serialized into a second stream.
						MemoryStream stream1 = new MemoryStream();
						ProtoBuf.Serializer.Serialize(stream1, newObj);
						Byte[] bData = stream1.ToArray();
						MemoryStream stream = new MemoryStream();
						FENREVELPacket opack = new FENREVELPacket();
						// A non-empty remote host name switches the packet to Version 2 with
						// LDCMode 1 and the host in LDCHost. Without one, the packet is Version 1
						// with no host fields.
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							opack.Version = 2;
							opack.LDCMode = 1;
							opack.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							opack.Version = 1;
						}
						// Command choice example: version 315 with no remote host takes 1202 and
						// wraps the payload. Version 315 with a host, or any version from 300 to
						// 310, takes 202 with the payload unwrapped.
						if (this.m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							opack.CommandNumber = 1202;
							// ConfigPack wraps the serialized CSV_Import bytes together with the
							// computed credential string and the connection's BaseInstanceID. It
							// replaces bData, so the packet carries the wrapped bytes and not the
							// plain message.
							bData = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword()), oOPC.BaseInstanceID(), bData);
						}
						else
						{
							opack.CommandNumber = 202;
						}
						opack.DataAsBytes = bData;
						ProtoBuf.Serializer.Serialize(stream, opack);
						Byte[] data = stream.ToArray();
						// The same user and password are passed beside the packet, and the last
						// argument is true exactly when a remote host name was given. The reply
						// bytes are read back as a string array.
						vOut = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(oOPC.SecureFENREVELProtobuf(data, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
						// The remote object-array form puts 2, 1, the host name and an empty
						// string ahead of the method name. The argument array is 1, user,
						// encrypted password, then the CSV lines.
						vOut = (string[])ClassByteConvert.FromByte(oOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureCSVImportOptions", new object[] { 1, this.theUser(), this.theEncryptedPassword(), CSVStrings } })));
					}
					else
                    {
						// The local object-array form is just 1, the method name and the same
						// argument array.
						vOut = (string[])ClassByteConvert.FromByte(oOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureCSVImportOptions", new object[] { 1, this.theUser(), this.theEncryptedPassword(), CSVStrings } })));
					}
					// Reply contract: a null reply becomes a fixed message, a first element of
					// "Success" returns at once, and any other reply is expected to carry its
					// error text in the second element.
					if (vOut == null)
                    {
						ErrorString = "Error importing Options";
					}
					else if (vOut[0] == "Success")
                    {
						return "Success";
					}
					else
                    {
						ErrorString = vOut[1];
					}
				}
				else if (this.m_LastWelreZoVersion < 1)
                {
					ErrorString = "Unable to access service";
				}
				else
                {
					ErrorString = "FENREVEL Service version needs to be upgraded to support importing Options.";
				}
				// Every path that reaches here returns the error text, which is also what
				// ErrorString holds.
				return ErrorString;
			}
            catch (Exception eex)
            {
				// Setting the version to 0 makes it read as "no usable connection" until it is set
				// again. Removing the cached connection for this node means the next call does not
				// reuse the failed one. Any error from the removal is ignored, so the original
				// exception message is still reported.
				this.m_LastWelreZoVersion = 0;
				try
                {
					this.m_colOPCWCF.Remove(NetworkNode);
				} 
				catch (Exception ex)
                {
				}
				ErrorString = "Error importing Options\r\nException: " + eex.Message;
				return ErrorString;
			}
		}

        /// <summary>
        /// With no node given, this overload targets localhost and keeps ErrorString in a local
        /// variable, so any failure text is discarded and the caller gets no signal.
        /// </summary>
        [System.ComponentModel.Description("The SaveOptions Subroutine saves the current Option configuration.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveOptions()
        {
			string ErrorString = "Success";
			localSaveOptions("localhost", ref ErrorString);
		}
        /// <summary>
        /// Same as the parameterless form but for a chosen node; the error text is likewise not
        /// returned.
        /// </summary>
        [System.ComponentModel.Description("The SaveOptions Subroutine saves the current Option configuration.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveOptions(string NetworkNode)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			localSaveOptions(NetworkNode, ref ErrorString);
		}
        /// <summary>
        /// localSaveOptions resets ErrorString to "Success" at its start, so the caller should read
        /// it only after the call, not rely on what was passed in.
        /// </summary>
        [System.ComponentModel.Description("The SaveOptions Subroutine saves the current Option configuration.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveOptions(string NetworkNode, ref string ErrorString)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
            {
				ErrorString = "Success";
			}
			localSaveOptions(NetworkNode, ref ErrorString);
		}
        /// <summary>
        /// Only this overload passes a remote host name; the shorter overloads let localSaveOptions
        /// default it to an empty string, which selects the local packet and object-array forms.
        /// </summary>
        [System.ComponentModel.Description("The SaveOptions Subroutine saves the current Option configuration.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveOptions(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
            {
				ErrorString = "Success";
			}
			localSaveOptions(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
        /// <summary>
        /// Follows the same version gate, credential rules, packet header and reply handling as the
        /// CSV import worker. The differences are a lower threshold of 128, a fixed command 203
        /// with no ConfigPack wrapping, and an inner message that holds only version and
        /// credentials. It returns nothing, so the outcome is visible only through ErrorString.
        /// </summary>
        private void localSaveOptions(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName = "")
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			IOPCWCF oOPC = null;
			ErrorString = "Success";
			try
            {
				oOPC = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Any version below 128, whether 0 after a failure or an old service, gives
				// "Unable to access service"; unlike the import worker, there is no separate
				// upgrade message.
				if (this.m_LastWelreZoVersion >= 128)
                {
					string[] vOut = null;
					if (this.m_LastWelreZoVersion >= 300 && oOPC.UseProtobuf())
                    {
						Ver_User_Pass oba = new Ver_User_Pass();
						oba.Version = 1;
						// Credentials follow the same three cases as the import worker; at 311 or
						// newer with no remote host, both fields stay at their defaults.
						if (this.m_LastWelreZoVersion < 311)
                        {
							oba.UserName = this.theUser();
							oba.EncryptedPassword = this.theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
							oba.UserName = "";
							oba.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
						}
						MemoryStream stream1 = new MemoryStream();
						ProtoBuf.Serializer.Serialize<Ver_User_Pass>(stream1, oba);
						Byte[] bData = stream1.ToArray();
						MemoryStream stream = new MemoryStream();
						FENREVELPacket opack = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
							opack.Version = 2;
							opack.LDCMode = 1;
							opack.LDCHost = RemoteSCADAHostingName;
						}
						else
                        {
							opack.Version = 1;
						}
						// Command 203 is used for every protobuf-capable version; no
						// version-dependent command switch exists here.
						opack.CommandNumber = 203;
						opack.DataAsBytes = bData;
						ProtoBuf.Serializer.Serialize<FENREVELPacket>(stream, opack);
						Byte[] data = stream.ToArray();
						// The reply is read as a string array, just like the import worker, and
						// checked by the block below.
						vOut = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(oOPC.SecureFENREVELProtobuf(data, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
						// The legacy path reaches save through the generic
						// SecureSetWelreZoObject method, using the action name "SaveOptions"
						// and a null value.
						vOut = (string[])ClassByteConvert.FromByte(oOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "SaveOptions", null } })));
					}
					else
                    {
						// Same generic method and "SaveOptions" action as the remote branch,
						// without the host prefix.
						vOut = (string[])ClassByteConvert.FromByte(oOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "SaveOptions", null } })));
					}
					// A reply whose first element is "Success" leaves ErrorString as set at the
					// start, so success needs no assignment here.
					if (vOut == null)
                    {
						ErrorString = "Error Saving Options";
					}
					else if (vOut[0] != "Success")
                    {
						ErrorString = vOut[1];
					}
				}
                else
                {
					ErrorString = "Unable to access service";
				}
			}
            catch (Exception eex)
            {
				// Same recovery as the import worker: the version goes to 0, the node's cached
				// connection is dropped, and any error from that removal is ignored.
				this.m_LastWelreZoVersion = 0;
				try
                {
					this.m_colOPCWCF.Remove(NetworkNode);
				}
				catch (Exception ex)
                {
				}
				ErrorString = "Error Saving Options\r\nException: " + eex.Message;
			}
		}

        /// <summary>
        /// The LoadOptions overloads mirror the SaveOptions ones: the shorter forms default to
        /// localhost and discard the error text, and only the longest passes a remote host name.
        /// </summary>
        [System.ComponentModel.Description("The LoadOptions Subroutine loads the current Option configuration from the default Options file.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadOptions()
        {
			string ErrorString = "Success";
			localLoadOptions("localhost", ref ErrorString);
		}
        /// <summary>
        /// Blank node becomes localhost; ErrorString is local and not returned.
        /// </summary>
        [System.ComponentModel.Description("The LoadOptions Subroutine loads the current Option configuration from the default Options file.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadOptions(string NetworkNode)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			localLoadOptions(NetworkNode, ref ErrorString);
		}
        /// <summary>
        /// The incoming ErrorString is replaced by localLoadOptions, which starts from "Success".
        /// </summary>
        [System.ComponentModel.Description("The LoadOptions Subroutine loads the current Option configuration from the default Options file.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadOptions(string NetworkNode, ref string ErrorString)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
            {
				ErrorString = "Success";
			}
			localLoadOptions(NetworkNode, ref ErrorString);
		}
        /// <summary>
        /// Passing an empty host name here behaves the same as the shorter overloads.
        /// </summary>
        [System.ComponentModel.Description("The LoadOptions Subroutine loads the current Option configuration from the default Options file.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadOptions(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
            {
				ErrorString = "Success";
			}
			localLoadOptions(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
        /// <summary>
        /// Identical in structure to localSaveOptions. Only the command number 204, the action
        /// string "LoadOptions" in the object-array calls and the failure message text differ, so a
        /// change to one of these two workers usually needs the same change in the other.
        /// </summary>
        private void localLoadOptions(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName = "")
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			IOPCWCF oOPC = null;
			ErrorString = "Success";
			try
            {
				oOPC = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Same 128 threshold as save; lower versions, including 0 after a failure, report
				// "Unable to access service".
				if (this.m_LastWelreZoVersion >= 128)
                {
					string[] vOut = null;
					if (this.m_LastWelreZoVersion >= 300 && oOPC.UseProtobuf())
                    {
						Ver_User_Pass oba = new Ver_User_Pass();
						oba.Version = 1;
						if (this.m_LastWelreZoVersion < 311)
                        {
							oba.UserName = this.theUser();
							oba.EncryptedPassword = this.theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
							oba.UserName = "";
							oba.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
						}
						MemoryStream stream1 = new MemoryStream();
						ProtoBuf.Serializer.Serialize<Ver_User_Pass>(stream1, oba);
						Byte[] bData = stream1.ToArray();
						MemoryStream stream = new MemoryStream();
						FENREVELPacket opack = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
							opack.Version = 2;
							opack.LDCMode = 1;
							opack.LDCHost = RemoteSCADAHostingName;
						}
						else
                        {
							opack.Version = 1;
						}
						// Command 204 is fixed for all protobuf-capable versions, as 203 is for
						// save.
						opack.CommandNumber = 204;
						opack.DataAsBytes = bData;
						ProtoBuf.Serializer.Serialize<FENREVELPacket>(stream, opack);
						Byte[] data = stream.ToArray();
						vOut = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(oOPC.SecureFENREVELProtobuf(data, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
						// The load request goes through the generic SecureSetWelreZoObject method
						// with the action name "LoadOptions" and a null value.
						vOut = (string[])ClassByteConvert.FromByte(oOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "LoadOptions", null } })));
					}
					else
                    {
						vOut = (string[])ClassByteConvert.FromByte(oOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, this.theUser(), this.theEncryptedPassword(), "LoadOptions", null } })));
					}
					// A null reply or a non-success first element sets ErrorString; the second
					// element is taken as the error text.
					if (vOut == null)
                    {
						ErrorString = "Error Loading Options";
					}
					else if (vOut[0] != "Success")
                    {
						ErrorString = vOut[1];
					}
				}
                else
                {
					ErrorString = "Unable to access service";
				}
			}
            catch (Exception eex)
            {
				// On exception, the version goes to 0 and the node's cached connection is removed
				// so it is not reused.
				this.m_LastWelreZoVersion = 0;
				try
                {
					this.m_colOPCWCF.Remove(NetworkNode);
				}
				catch (Exception ex)
                {
				}
				ErrorString = "Error Loading Options\r\nException: " + eex.Message;
			}
		}


        /// <summary>
        /// Returns whatever localGetAllAlarms builds for localhost; the caller cannot see the error
        /// text, so an empty array is the only failure signal.
        /// </summary>
        [System.ComponentModel.Description("The GetAllAlarms Function returns an array of all alarms from the FENREVEL Engine.\rReturns Empty Array if service is not reachable.\rIf successful returns the header of column names in the first record.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public object[] GetAllAlarms()
        {
			string ErrorString = "Success";
			return localGetAllAlarms("localhost", ref ErrorString);
		}
        /// <summary>
        /// Blank node becomes localhost; the error text stays in a local variable.
        /// </summary>
        [System.ComponentModel.Description("The GetAllAlarms Function returns an array of all alarms from the FENREVEL Engine.\rReturns Empty Array if service is not reachable.\rIf successful returns the header of column names in the first record.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAllAlarms(string NetworkNode)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localGetAllAlarms(NetworkNode, ref ErrorString);
		}
        /// <summary>
        /// The incoming ErrorString is overwritten by the worker, which starts from "Success".
        /// </summary>
        [System.ComponentModel.Description("The GetAllAlarms Function returns an array of all alarms from the FENREVEL Engine.\rReturns Empty Array if service is not reachable.\rIf successful returns the header of column names in the first record.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAllAlarms(string NetworkNode, ref string ErrorString)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
            {
				ErrorString = "Success";
			}
			return localGetAllAlarms(NetworkNode, ref ErrorString);
		}
        /// <summary>
        /// Only this overload forwards a remote host name to the worker.
        /// </summary>
        [System.ComponentModel.Description("The GetAllAlarms Function returns an array of all alarms from the FENREVEL Engine.\rReturns Empty Array if service is not reachable.\rIf successful returns the header of column names in the first record.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetAllAlarms(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
            {
				ErrorString = "Success";
			}
			return localGetAllAlarms(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
        /// <summary>
        /// Needs version 278 or newer. The protobuf path builds a jagged result itself, with a
        /// header row of column names followed by one row per alarm. The object-array path returns
        /// the service's second reply element as the whole result. Every failure returns the empty
        /// array created at the start.
        /// </summary>
        private object[] localGetAllAlarms(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName = "")
        {
			// Starting from an empty array means each error branch, including the early returns,
			// hands back an empty array rather than null.
			object[] vReturn = { };
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			IOPCWCF oOPC = null;
			ErrorString = "Success";
			try
            {
				oOPC = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Versions 1 through 277 get a message asking for an engine update, and versions
				// below 1 get "Unable to access service".
				if (this.m_LastWelreZoVersion >= 278)
                {
					object[] vOut = null;
					if (this.m_LastWelreZoVersion >= 300 && oOPC.UseProtobuf())
                    {
						Ver_User_Pass oba = new Ver_User_Pass();
						oba.Version = 1;
						if (this.m_LastWelreZoVersion < 311)
                        {
							oba.UserName = this.theUser();
							oba.EncryptedPassword = this.theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
							oba.UserName = "";
							oba.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
						}
						MemoryStream stream1 = new MemoryStream();
						ProtoBuf.Serializer.Serialize<Ver_User_Pass>(stream1, oba);
						Byte[] bData = stream1.ToArray();
						MemoryStream stream = new MemoryStream();
						FENREVELPacket opack = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
							opack.Version = 2;
							opack.LDCMode = 1;
							opack.LDCHost = RemoteSCADAHostingName;
						}
						else
                        {
							opack.Version = 1;
						}
						opack.CommandNumber = 205;
						opack.DataAsBytes = bData;
						ProtoBuf.Serializer.Serialize<FENREVELPacket>(stream, opack);
						Byte[] data = stream.ToArray();
						// The reply is a typed response with a Success flag, header columns, alarm
						// records and its own error text, not the string array the options calls
						// use.
						Get_All_Alarms_Response apa = ProtoBuf.Serializer.Deserialize<Get_All_Alarms_Response>(new MemoryStream(oOPC.SecureFENREVELProtobuf(data, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
						if (apa.Success)
                        {
							int HeadLen = apa.HeaderColumns.Length;
							// The header must have exactly 23 columns, because each alarm row
							// below is built with 23 fixed fields in a set order. Any other count
							// returns the empty array with an error message.
							if (HeadLen != 23)
                            {
								ErrorString = "The number of alarm fields does not match, contact support@vendor.example";
								return vReturn;
							}
							// Row 0 holds a copy of the header, and alarm i goes to row i + 1. For
							// example, 5 alarms give a 6-element array whose rows each hold 23
							// values.
							object[] newArray = new object[apa.Alarms.Length + 1];
							object[] harray = new object[HeadLen];
							apa.HeaderColumns.CopyTo(harray, 0);
							newArray[0] = harray;
							for (int i = 0; i < apa.Alarms.Length; i++)
                            {
                                // The field order here must line up with the 23 header columns by
                                // position, because callers match values to names only by index.
                                newArray[i + 1] = new object[] { apa.Alarms[i].AlarmID, apa.Alarms[i].AlarmType, apa.Alarms[i].Group, apa.Alarms[i].Priority, apa.Alarms[i].Text, apa.Alarms[i].Active, apa.Alarms[i].Acked, apa.Alarms[i].AlarmLimit, apa.Alarms[i].AlarmValue, apa.Alarms[i].ClearedValue, apa.Alarms[i].AlarmDateTime, apa.Alarms[i].ClearedDateTime, apa.Alarms[i].AckedDateTime, apa.Alarms[i].AckedUser, apa.Alarms[i].TimeDelay, apa.Alarms[i].TimeOffset, apa.Alarms[i].Units, apa.Alarms[i].Document, apa.Alarms[i].Comment, apa.Alarms[i].LastUserForComment, apa.Alarms[i].TagName, apa.Alarms[i].TagReference, apa.Alarms[i].TagParameter };
                            }
							vReturn = newArray;
						}
						else
                        {
							ErrorString = apa.ErrorString;
						}
						// The protobuf path returns here, so the null and "Success" checks below
						// apply only to the two object-array replies.
						return vReturn;
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
						// The remote object-array request has the same prefix as the options
						// calls, and its argument array holds only 1, user and encrypted password.
						vOut = ClassByteConvert.FromByte(oOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetAllAlarms", new object[] { 1, this.theUser(), this.theEncryptedPassword() } })));
					}
					else
                    {
						// The local form omits the 2, 1, host and empty-string prefix.
						vOut = ClassByteConvert.FromByte(oOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetAllAlarms", new object[] { 1, this.theUser(), this.theEncryptedPassword() } })));
					}
					if (vOut == null)
                    {
						ErrorString = "Error Obtaining Alarms";
					}
					else if (Convert.ToString(vOut[0]) != "Success")
                    {
						ErrorString = Convert.ToString(vOut[1]);
					}
					else
                    {
						// On success, the second reply element is cast to object[] and returned as
						// the whole result, with no header-length check like the one on the
						// protobuf path.
						vReturn = (object[])vOut[1];
					}
				}
				else if (this.m_LastWelreZoVersion >= 1)
                {
					ErrorString = "The version of the FENREVEL Engine does not support this function.  Update FENREVEL Engine to version 16.0.0.17 or greater.";
				}
				else
                {
					ErrorString = "Unable to access service";
				}
			}
            catch (Exception eex)
            {
				// Same recovery as the other workers: version reset, cached connection for the
				// node removed, removal errors ignored, and the empty array returned.
				this.m_LastWelreZoVersion = 0;
				try
                {
					this.m_colOPCWCF.Remove(NetworkNode);
				}
				catch (Exception ex)
                {
				}
				ErrorString = "Error obtaing alarms, Exception: " + eex.Message;
			}
			// Reached by the object-array paths and by the version checks; the protobuf path
			// returns earlier.
			return vReturn;
		}

        /// <summary>
        /// Forwards to localGetListOfDirectories against localhost with an empty remote host name;
        /// ErrorString is local, so the caller gets only the returned array.
        /// </summary>
        [System.ComponentModel.Description("The GetListOfDirectories function returns a list of directories for the path provided from the FENREVEL Engine system.\rReturns a string array of directories or an empty string array if an error occurs.  Use the ErrorString to see what the error is.\rDirectoryPath is a string containing the directory path to return the sub directories from.  Set as blank to return the drives from the root.  The DirectoryPath should end with a directory seperator character for the operating system.  \\ for Windows / for Linux.\rReturnFullPath when set to true will return the full directory path for each directory returned.  When set to false only the sub directory name will be returned.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetListOfDirectories(string DirectoryPath, bool ReturnFullPath)
        {
			string ErrorString = "Success";
			return localGetListOfDirectories(DirectoryPath, ReturnFullPath, "localhost", ref ErrorString, "");
		}
        /// <summary>
        /// Blank node becomes localhost; the remote host name is always passed as empty.
        /// </summary>
        [System.ComponentModel.Description("The GetListOfDirectories function returns a list of directories for the path provided from the FENREVEL Engine system.\rReturns a string array of directories or an empty string array if an error occurs.  Use the ErrorString to see what the error is.\rDirectoryPath is a string containing the directory path to return the sub directories from.  Set as blank to return the drives from the root.  The DirectoryPath should end with a directory seperator character for the operating system.  \\ for Windows / for Linux.\rReturnFullPath when set to true will return the full directory path for each directory returned.  When set to false only the sub directory name will be returned.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetListOfDirectories(string DirectoryPath, bool ReturnFullPath, string NetworkNode)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localGetListOfDirectories(DirectoryPath, ReturnFullPath, NetworkNode, ref ErrorString, "");
		}
        /// <summary>
        /// An empty incoming ErrorString is set to "Success" before forwarding; the remote host
        /// name is still passed as empty.
        /// </summary>
        [System.ComponentModel.Description("The GetListOfDirectories function returns a list of directories for the path provided from the FENREVEL Engine system.\rReturns a string array of directories or an empty string array if an error occurs.  Use the ErrorString to see what the error is.\rDirectoryPath is a string containing the directory path to return the sub directories from.  Set as blank to return the drives from the root.  The DirectoryPath should end with a directory seperator character for the operating system.  \\ for Windows / for Linux.\rReturnFullPath when set to true will return the full directory path for each directory returned.  When set to false only the sub directory name will be returned.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetListOfDirectories(string DirectoryPath, bool ReturnFullPath, string NetworkNode, ref string ErrorString)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
            {
				ErrorString = "Success";
			}
			return localGetListOfDirectories(DirectoryPath, ReturnFullPath, NetworkNode, ref ErrorString, "");
		}
        /// <summary>
        /// The only directory-listing overload that forwards a caller-supplied remote host name.
        /// </summary>
        [System.ComponentModel.Description("The GetListOfDirectories function returns a list of directories for the path provided from the FENREVEL Engine system.\rReturns a string array of directories or an empty string array if an error occurs.  Use the ErrorString to see what the error is.\rDirectoryPath is a string containing the directory path to return the sub directories from.  Set as blank to return the drives from the root.  The DirectoryPath should end with a directory seperator character for the operating system.  \\ for Windows / for Linux.\rReturnFullPath when set to true will return the full directory path for each directory returned.  When set to false only the sub directory name will be returned.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetListOfDirectories(string DirectoryPath, bool ReturnFullPath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
			if (string.IsNullOrEmpty(NetworkNode))
            {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
            {
				ErrorString = "Success";
			}
			return localGetListOfDirectories(DirectoryPath, ReturnFullPath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}


    }
}
