using System;
using System.Collections.Generic;

using Object = System.Object;
using System.Linq;

namespace BeldaTo
{
	public partial class Config
	{

		private string[] localGetTrendPointParameterNames(string TagName, string ReferenceGroup, string NetworkNode, string RemoteSCADAHostingName)
		{
			// This empty array is the fallback for every failure path, so callers get an empty
			// result instead of null.
			string[] s = new string[0];
			string[] os = null;
			// An empty or null node is treated as a connection to the local machine.
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			IOPCWCF iwcf = null;
			try {
				iwcf = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                    if (iwcf != null) {
					// The compact binary path is used only when the server reports version 300 or
					// later and the connection also supports it. Otherwise the older object
					// request is sent.
					if (this.m_LastWelreZoVersion >= 300 && iwcf.UseProtobuf()) {
						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						Get_Trend_Point_Parameter_Names GTPPN = new Get_Trend_Point_Parameter_Names();
						GTPPN.Version = 1;
						GTPPN.TagName = TagName;
						GTPPN.ReferenceGroup = ReferenceGroup;
						ProtoBuf.Serializer.Serialize(ms, GTPPN);
						byte[] data = ms.ToArray();
						System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
						// The outer packet wraps the serialized request. Version 2 with LDCMode 1
						// and a host name routes the call through the named cloud host, while
						// version 1 goes straight to the connected node.
						FENREVELPacket FENREVELPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							FENREVELPacket.Version = 2;
							FENREVELPacket.LDCMode = 1;
							FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                            }
						else {
							FENREVELPacket.Version = 1;
							}
						// The command number selects the server operation and must match the
						// request type serialized into DataAsBytes.
						FENREVELPacket.CommandNumber = 53;
						FENREVELPacket.DataAsBytes = data;
						ProtoBuf.Serializer.Serialize(ms2, FENREVELPacket);
						byte[] data2 = ms2.ToArray();
						// The last argument tells the transport whether the call is routed through
						// a cloud host. It must agree with the packet version chosen above.
						os = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(iwcf.SecureFENREVELProtobuf(data2, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
						// The older request for a cloud host uses the layout {2, 1, host, "",
						// method, arguments}. A direct call uses {1, method, arguments}.
						os = (string[])ClassByteConvert.FromByte(iwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							2,
							1,
							RemoteSCADAHostingName,
							"",
							"GetTrendPointParameterNames",
							new object[] {1, TagName, ReferenceGroup}
										})));
                        }
					else {
						os = (string[])ClassByteConvert.FromByte(iwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							1,
							"GetTrendPointParameterNames",
							new object[] {1, TagName, ReferenceGroup}
										})));
					}
                    }

                // If nothing was assigned, an empty array is returned, so callers never receive
                // null. This also covers the case where no connection could be obtained.
                if (os == null)
                {
                    return s;
                }
                else
                {
                    return os;
                }

			} catch (Exception ex) {
				// Any failure resets the recorded server version to 0 and drops the cached
				// connection for this node. The next call then has to reconnect and learn the
				// version again instead of reusing a channel that may be broken.
				this.m_LastWelreZoVersion = 0;
				// The removal is wrapped on its own so that a failure here cannot escape the outer
				// catch. The caller still gets the empty array.
				try {
					this.m_colOPCWCF.Remove(NetworkNode);
				}
				catch {
					// do nothing
				}
				return s;
			}
		}
		/// <summary>
		/// The GetHistoryTagNames Function returns a list of Field Names in the Data Logging Group.
		/// Returns Empty String if service is not reachable.
		/// Returns a String Array of Field Names in the Data Logging Group.
		/// Group is a string of the Data Logging Group path to retrieve the Field Names from.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetHistoryTagNames Function returns a list of Field Names in the Data Logging Group.\rReturns Empty String if service is not reachable.\rReturns a String Array of Field Names in the Data Logging Group.\rGroup is a string of the Data Logging Group path to retrieve the Field Names from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetHistoryTagNames(string Group)
		{
			string ErrorString = "Success";
			// Uses the local node, sends no cloud host, and discards the error text.
			return localGetHistoryTagNames(Group, "localhost", ref ErrorString, "");
		}
		/// <summary>
		/// The GetHistoryTagNames Function returns a list of Field Names in the Data Logging Group.
		/// Returns Empty String if service is not reachable.
		/// Returns a String Array of Field Names in the Data Logging Group.
		/// Group is a string of the Data Logging Group path to retrieve the Field Names from.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetHistoryTagNames Function returns a list of Field Names in the Data Logging Group.\rReturns Empty String if service is not reachable.\rReturns a String Array of Field Names in the Data Logging Group.\rGroup is a string of the Data Logging Group path to retrieve the Field Names from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetHistoryTagNames(string Group, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localGetHistoryTagNames(Group, NetworkNode, ref ErrorString, "");
		}
		/// <summary>
		/// The GetHistoryTagNames Function returns a list of Field Names in the Data Logging Group.
		/// Returns Empty String if service is not reachable.
		/// Returns a String Array of Field Names in the Data Logging Group.
		/// Group is a string of the Data Logging Group path to retrieve the Field Names from.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetHistoryTagNames Function returns a list of Field Names in the Data Logging Group.\rReturns Empty String if service is not reachable.\rReturns a String Array of Field Names in the Data Logging Group.\rGroup is a string of the Data Logging Group path to retrieve the Field Names from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetHistoryTagNames(string Group, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			// A null or empty ErrorString is filled with "Success" here, but the private method
			// always overwrites it anyway.
			if (string.IsNullOrEmpty(ErrorString)) {
				ErrorString = "Success";
			}
			return localGetHistoryTagNames(Group, NetworkNode, ref ErrorString, "");
		}
		/// <summary>
		/// The GetHistoryTagNames Function returns a list of Field Names in the Data Logging Group.
		/// Returns Empty String if service is not reachable.
		/// Returns a String Array of Field Names in the Data Logging Group.
		/// Group is a string of the Data Logging Group path to retrieve the Field Names from.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetHistoryTagNames Function returns a list of Field Names in the Data Logging Group.\rReturns Empty String if service is not reachable.\rReturns a String Array of Field Names in the Data Logging Group.\rGroup is a string of the Data Logging Group path to retrieve the Field Names from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetHistoryTagNames(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString)) {
				ErrorString = "Success";
			}
			return localGetHistoryTagNames(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		private string[] localGetHistoryTagNames(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			string[] s = new string[0];
			string[] os = null;
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			IOPCWCF iwcf = null;
			// ErrorString is always reset here, so any value the caller passed in is overwritten.
			ErrorString = "Success";
			try {
				iwcf = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Field names by group need a server version of at least 128. A version of 0, left
				// behind after a failure or when no connection was made, also lands in the else
				// branch.
				if (this.m_LastWelreZoVersion >= 128) {
					string[] z = null;
					if (this.m_LastWelreZoVersion >= 300 && iwcf.UseProtobuf()) {
						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						Ver_User_Pass_String vupst = new Ver_User_Pass_String();
						vupst.Version = 1;
						// Servers older than 311 take the user name and encrypted password inside
						// the request. On 311 or later, only calls routed through a cloud host
						// send a derived credential with an empty user name. Direct calls leave
						// both fields unset, and the credentials go to the transport instead.
						if (this.m_LastWelreZoVersion < 311) {
							vupst.UserName = this.theUser();
							vupst.EncryptedPassword = this.theEncryptedPassword();
                                }
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							vupst.UserName = "";
							vupst.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
						}
						vupst.StringValue = Group;
						ProtoBuf.Serializer.Serialize(ms, vupst);
						byte[] data = ms.ToArray();
						System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
						FENREVELPacket FENREVELPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							FENREVELPacket.Version = 2;
							FENREVELPacket.LDCMode = 1;
							FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                                }
						else {
							FENREVELPacket.Version = 1;
							}
						// Command 166 lists the field names of a data logging group, with the
						// group path sent as StringValue.
						FENREVELPacket.CommandNumber = 166;
						FENREVELPacket.DataAsBytes = data;
						ProtoBuf.Serializer.Serialize(ms2, FENREVELPacket);
						byte[] data2 = ms2.ToArray();
						z = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(iwcf.SecureFENREVELProtobuf(data2, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
						z = (string[])ClassByteConvert.FromByte(iwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							2,
							1,
							RemoteSCADAHostingName,
							"",
							"SecureGetHistoryTagNames",
							new object[] {1, this.theUser(), this.theEncryptedPassword(), Group}
											})));
					}
					else {
						z = (string[])ClassByteConvert.FromByte(iwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetHistoryTagNames", new object[] {1, this.theUser(), this.theEncryptedPassword(), Group} })));
						}
					// A null reply is reported as an error and gives the empty array.
					if (z == null) {
						ErrorString = "Error obtaining History Field Names";
						return s;
					}
					else if (z[0] == "Success") {
						int i = 0;
						// The reply's first element is a status word and the rest are names, so
						// the result has one slot fewer than the reply. A reply of {"Success",
						// "A", "B"} gives a three-element z and a two-element result {"A", "B"}; a
						// reply of only {"Success"} gives an empty array.
						os = new string[z.GetLength(0) - 2 + 1];
						for (i = 1; i <= z.GetLength(0) - 1; i++) {
							os[i - 1] = z[i];
						}
					}
					else {
						ErrorString = z[1];
						return s;
					}
					}
				else {
					ErrorString = "Unable to access service";
					return s;
				}
                if (os == null)
                {
                    return s;
                }
                else
                {
                    return os;
                }
			} catch (Exception ex) {
				// The cached version and connection are reset so the next call starts over.
				// Because the version becomes 0, a call before reconnecting would fail the version
				// check and report the service as unreachable.
				this.m_LastWelreZoVersion = 0;
				try {
					this.m_colOPCWCF.Remove(NetworkNode);
				}
				catch {
					// do nothing
				}
				ErrorString = "Error obtaining History Field Names";
				return s;
			}
		}
		/// <summary>
		/// The GetHistoryTagNamesFromTagName Function returns a list of Data Logging Groups and Field Names where the TagName is defined.
		/// Returns Empty String if service is not reachable.
		/// Returns a String Array of Field Names in the Data Logging Group.
		/// TagName is a string of the Tag Name to check for.  The parmeter should be be included.  Example: myGroup.myTag.Value
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetHistoryTagNamesFromTagName Function returns a list of Data Logging Groups and Field Names where the TagName is defined.\rReturns Empty String if service is not reachable.\rReturns a String Array of Field Names in the Data Logging Group.\rTagName is a string of the Tag Name to check for.  The parmeter should be be included.  Example: myGroup.myTag.Value\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetHistoryTagNamesFromTagName(string TagName)
		{
			string ErrorString = "Success";
			return localGetHistoryTagNamesFromTagName(TagName, "localhost", ref ErrorString, "");
		}
		/// <summary>
		/// The GetHistoryTagNamesFromTagName Function returns a list of Data Logging Groups and Field Names where the TagName is defined.
		/// Returns Empty String if service is not reachable.
		/// Returns a String Array of Field Names in the Data Logging Group.
		/// TagName is a string of the Tag Name to check for.  The parmeter should be be included.  Example: myGroup.myTag.Value
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetHistoryTagNamesFromTagName Function returns a list of Data Logging Groups and Field Names where the TagName is defined.\rReturns Empty String if service is not reachable.\rReturns a String Array of Field Names in the Data Logging Group.\rTagName is a string of the Tag Name to check for.  The parmeter should be be included.  Example: myGroup.myTag.Value\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetHistoryTagNamesFromTagName(string TagName, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localGetHistoryTagNamesFromTagName(TagName, NetworkNode, ref ErrorString, "");
		}
		/// <summary>
		/// The GetHistoryTagNamesFromTagName Function returns a list of Data Logging Groups and Field Names where the TagName is defined.
		/// Returns Empty String if service is not reachable.
		/// Returns a String Array of Field Names in the Data Logging Group.
		/// TagName is a string of the Tag Name to check for.  The parmeter should be be included.  Example: myGroup.myTag.Value
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetHistoryTagNamesFromTagName Function returns a list of Data Logging Groups and Field Names where the TagName is defined.\rReturns Empty String if service is not reachable.\rReturns a String Array of Field Names in the Data Logging Group.\rTagName is a string of the Tag Name to check for.  The parmeter should be be included.  Example: myGroup.myTag.Value\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetHistoryTagNamesFromTagName(string TagName, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString)) {
				ErrorString = "Success";
			}
			return localGetHistoryTagNamesFromTagName(TagName, NetworkNode, ref ErrorString, "");
		}
		/// <summary>
		/// The GetHistoryTagNamesFromTagName Function returns a list of Data Logging Groups and Field Names where the TagName is defined.
		/// Returns Empty String if service is not reachable.
		/// Returns a String Array of Field Names in the Data Logging Group.
		/// TagName is a string of the Tag Name to check for.  The parmeter should be be included.  Example: myGroup.myTag.Value
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetHistoryTagNamesFromTagName Function returns a list of Data Logging Groups and Field Names where the TagName is defined.\rReturns Empty String if service is not reachable.\rReturns a String Array of Field Names in the Data Logging Group.\rTagName is a string of the Tag Name to check for.  The parmeter should be be included.  Example: myGroup.myTag.Value\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetHistoryTagNamesFromTagName(string TagName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString)) {
				ErrorString = "Success";
			}
			return localGetHistoryTagNamesFromTagName(TagName, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		private string[] localGetHistoryTagNamesFromTagName(string TagName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			string[] s = new string[0];
			string[] os = null;
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			IOPCWCF iwcf = null;
			ErrorString = "Success";
			try {
				iwcf = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Looking up field names by tag needs a server version of at least 216.
				if (this.m_LastWelreZoVersion >= 216) {
					string[] z = null;
					if (this.m_LastWelreZoVersion >= 300 && iwcf.UseProtobuf()) {
						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						Ver_User_Pass_String vupst = new Ver_User_Pass_String();
						vupst.Version = 1;
						if (this.m_LastWelreZoVersion < 311) {
							vupst.UserName = this.theUser();
							vupst.EncryptedPassword = this.theEncryptedPassword();
                                }
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							vupst.UserName = "";
							vupst.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
						}
						vupst.StringValue = TagName;
						ProtoBuf.Serializer.Serialize(ms, vupst);
						byte[] data = ms.ToArray();
						System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
						FENREVELPacket FENREVELPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							FENREVELPacket.Version = 2;
							FENREVELPacket.LDCMode = 1;
							FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                                }
						else {
							FENREVELPacket.Version = 1;
							}
						// Command 167 looks up field names by tag name, with the tag sent as
						// StringValue.
						FENREVELPacket.CommandNumber = 167;
						FENREVELPacket.DataAsBytes = data;
						ProtoBuf.Serializer.Serialize(ms2, FENREVELPacket);
						byte[] data2 = ms2.ToArray();
						z = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(iwcf.SecureFENREVELProtobuf(data2, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
						z = (string[])ClassByteConvert.FromByte(iwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							2,
							1,
							RemoteSCADAHostingName,
							"",
							"SecureGetHistoryTagNamesFromTagName",
							new object[] {1, this.theUser(), this.theEncryptedPassword(), TagName}
											})));
					}
					else {
						z = (string[])ClassByteConvert.FromByte(iwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetHistoryTagNamesFromTagName", new object[] {1, this.theUser(), this.theEncryptedPassword(), TagName} })));
						}
					if (z == null) {
						ErrorString = "Error obtaining History Field Names";
						return s;
					}
					else if (z[0] == "Success") {
						int i = 0;
						// The first element of z is the status word, so the copy starts at index 1
						// and drops it. A reply of {"Success", "Grp1.Field1"} yields
						// {"Grp1.Field1"}.
						os = new string[z.GetLength(0) - 2 + 1];
						for (i = 1; i <= z.GetLength(0) - 1; i++) {
							os[i - 1] = z[i];
						}
					}
					else {
						ErrorString = z[1];
						return s;
					}
					}
				else {
					// A version below 1 means no connection was established. A lower but nonzero
					// version means the server is reachable but too old for this method.
					if (this.m_LastWelreZoVersion < 1) {
						ErrorString = "Unable to access service";
					}
					else {
						ErrorString = "The version of service does not support this method";
					}
					return s;
				}
                if (os == null)
                {
                    return s;
                }
                else
                {
                    return os;
                }
			} catch (Exception ex) {
				// As in the other lookups, the version and cached connection are cleared so the
				// next request reconnects from scratch.
				this.m_LastWelreZoVersion = 0;
				try {
					this.m_colOPCWCF.Remove(NetworkNode);
				}
				catch {
					// do nothing
				}
				ErrorString = "Error obtaining History Field Names";
				return s;
			}
		}

		/// <summary>
		/// The GetDriverInterfaceNames Function returns a list of the Driver Interfaces.
		/// Returns Empty String Array if service is not reachable.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetDriverInterfaceNames Function returns a list of the Driver Interfaces.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetDriverInterfaceNames()
		{
			string ErrorString = "Success";
			return localGetDriverInterfaceNames("localhost", ref ErrorString, "");
		}
		/// <summary>
		/// The GetDriverInterfaceNames Function returns a list of the Driver Interfaces.
		/// Returns Empty String Array if service is not reachable.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetDriverInterfaceNames Function returns a list of the Driver Interfaces.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetDriverInterfaceNames(string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localGetDriverInterfaceNames(NetworkNode, ref ErrorString, "");
		}
		/// <summary>
		/// The GetDriverInterfaceNames Function returns a list of the Driver Interfaces.
		/// Returns Empty String Array if service is not reachable.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetDriverInterfaceNames Function returns a list of the Driver Interfaces.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetDriverInterfaceNames(string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString)) {
				ErrorString = "Success";
			}
			return localGetDriverInterfaceNames(NetworkNode, ref ErrorString, "");
		}
		/// <summary>
		/// The GetDriverInterfaceNames Function returns a list of the Driver Interfaces.
		/// Returns Empty String Array if service is not reachable.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The GetDriverInterfaceNames Function returns a list of the Driver Interfaces.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetDriverInterfaceNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString)) {
				ErrorString = "Success";
			}
			return localGetDriverInterfaceNames(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		private string[] localGetDriverInterfaceNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			string[] s = new string[0];
			string[] os = null;
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			IOPCWCF iwcf = null;
			ErrorString = "Success";
			try {
				iwcf = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Driver interface names need a server version of at least 195.
				if (this.m_LastWelreZoVersion >= 195) {
					string[] z = null;
					if (this.m_LastWelreZoVersion >= 300 && iwcf.UseProtobuf()) {
						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						// This request carries no string payload, so the plain
						// version/user/password message is used.
						Ver_User_Pass vup = new Ver_User_Pass();
						vup.Version = 1;
						if (this.m_LastWelreZoVersion < 311) {
							vup.UserName = this.theUser();
							vup.EncryptedPassword = this.theEncryptedPassword();
                                }
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							vup.UserName = "";
							vup.EncryptedPassword = ABFunctions.ComputeABAsString(this.theUser(), this.theEncryptedPassword());
						}
						ProtoBuf.Serializer.Serialize(ms, vup);
						byte[] data = ms.ToArray();
						System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
						FENREVELPacket FENREVELPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							FENREVELPacket.Version = 2;
							FENREVELPacket.LDCMode = 1;
							FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                                }
						else {
							FENREVELPacket.Version = 1;
							}
						// Command 170 lists the driver interface names.
						FENREVELPacket.CommandNumber = 170;
						FENREVELPacket.DataAsBytes = data;
						ProtoBuf.Serializer.Serialize(ms2, FENREVELPacket);
						byte[] data2 = ms2.ToArray();
						z = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(iwcf.SecureFENREVELProtobuf(data2, this.theUser(), this.theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
						// Older servers reach this list through a general object request, with the
						// object name passed as the last argument.
						z = (string[])ClassByteConvert.FromByte(iwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
							2,
							1,
							RemoteSCADAHostingName,
							"",
							"SecureGetWelreZoObject",
							new object[] {1, this.theUser(), this.theEncryptedPassword(), "GetDriverInterfaceNames"}
											})));
					}
					else {
						z = (string[])ClassByteConvert.FromByte(iwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] {1, this.theUser(), this.theEncryptedPassword(), "GetDriverInterfaceNames"} })));
						}
					if (z == null) {
						ErrorString = "Error obtaining Driver Interface Names";
                            }
					else if (z[0] == "Success") {
						// The status word is stripped: with z of length n, the result has n - 1
						// names taken from z[1] to z[n-1].
						os = new string[z.GetLength(0) - 2 + 1];
						int i = 0;
						for (i = 1; i <= z.GetLength(0) - 1; i++) {
							os[i - 1] = z[i];
						}
					}
					else {
						ErrorString = z[1];
						}
					}
				else {
					// A version below 1 means no connection. Any other version below 195 is
					// reachable but too old.
					if (this.m_LastWelreZoVersion < 1) {
						ErrorString = "Unable to access service";
					}
					else {
						ErrorString = "The FENREVEL Service version needs to be upgraded to support Driver Interfaces.";
						}
					return s;
					}
                if (os == null)
                {
                    return s;
                }
                else
                {
                    return os;
                }
			} catch (Exception ex) {
				// The cached version and connection are cleared. Unlike the other lookups, the
				// exception message is added to the error text.
				this.m_LastWelreZoVersion = 0;
				try {
					this.m_colOPCWCF.Remove(NetworkNode);
				}
				catch {
					// do nothing
				}
				// The exception message is added on a new line after the generic error text.
				ErrorString = "Error obtaining Driver Interface Names" + "\r\n" + "Exception: " + ex.Message;
				return s;
			}
		}
		/// <summary>
		/// The RemoveDriverInterface Function removes a Driver Interface Group from the existing Driver Interface configuration.
		/// Returns -1 if service is not reachable.
		/// Returns 1 if successful.
		/// Returns 0 if the Driver Interface does not exist or removing the Driver Interface failed.
		/// Name is the name of the Driver Interface to remove.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The RemoveDriverInterface Function removes a Driver Interface Group from the existing Driver Interface configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Driver Interface does not exist or removing the Driver Interface failed.\rName is the name of the Driver Interface to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public int RemoveDriverInterface(string Name)
		{
			string ErrorString = "Success";
			// Uses the local node with no cloud host. The error text is not returned to the
			// caller.
			return localRemoveDriverInterface(Name, "localhost", ref ErrorString, "");
		}
		/// <summary>
		/// The RemoveDriverInterface Function removes a Driver Interface Group from the existing Driver Interface configuration.
		/// Returns -1 if service is not reachable.
		/// Returns 1 if successful.
		/// Returns 0 if the Driver Interface does not exist or removing the Driver Interface failed.
		/// Name is the name of the Driver Interface to remove.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The RemoveDriverInterface Function removes a Driver Interface Group from the existing Driver Interface configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Driver Interface does not exist or removing the Driver Interface failed.\rName is the name of the Driver Interface to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public int RemoveDriverInterface(string Name, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localRemoveDriverInterface(Name, NetworkNode, ref ErrorString, "");
		}
		/// <summary>
		/// The RemoveDriverInterface Function removes a Driver Interface Group from the existing Driver Interface configuration.
		/// Returns -1 if service is not reachable.
		/// Returns 1 if successful.
		/// Returns 0 if the Driver Interface does not exist or removing the Driver Interface failed.
		/// Name is the name of the Driver Interface to remove.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The RemoveDriverInterface Function removes a Driver Interface Group from the existing Driver Interface configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Driver Interface does not exist or removing the Driver Interface failed.\rName is the name of the Driver Interface to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public int RemoveDriverInterface(string Name, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString)) {
				ErrorString = "Success";
			}
			return localRemoveDriverInterface(Name, NetworkNode, ref ErrorString, "");
		}
		/// <summary>
		/// The RemoveDriverInterface Function removes a Driver Interface Group from the existing Driver Interface configuration.
		/// Returns -1 if service is not reachable.
		/// Returns 1 if successful.
		/// Returns 0 if the Driver Interface does not exist or removing the Driver Interface failed.
		/// Name is the name of the Driver Interface to remove.
		/// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
		/// ErrorString will be set to Success when function is successful and an error message when in error.
		/// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
		/// </summary>
		[System.ComponentModel.Description("The RemoveDriverInterface Function removes a Driver Interface Group from the existing Driver Interface configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Driver Interface does not exist or removing the Driver Interface failed.\rName is the name of the Driver Interface to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public int RemoveDriverInterface(string Name, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// A blank node falls back to the local machine before the removal request is sent.
			if (string.IsNullOrEmpty(NetworkNode)) {
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString)) {
				ErrorString = "Success";
			}
			// The return code and error text come from the private removal method, which follows
			// the -1, 0 and 1 convention described in the summary.
			return localRemoveDriverInterface(Name, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
	}
}
