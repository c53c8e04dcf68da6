/*
 * Sends tag operations to a FENREVEL Service and returns its replies: reading one group's tag
 * values, importing AB tags from an export file, importing CSV tag configuration, setting tag
 * properties and resetting trend samples. Public overloads fill in a default node and error text,
 * then hand off to a private local worker. Each worker gets a connection from GetOPCWCF, and only
 * then reads m_LastWelreZoVersion to decide whether the call is allowed. The worker then picks
 * either a nested protobuf packet or an object array sent through SecureWelreZo, routed either
 * straight to the node or through a named cloud host. Replies carry a status string first. Most
 * workers react to an exception by zeroing the cached version and dropping the node's cached
 * connection.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;

namespace BeldaTo
{
	public partial class Config
	{
		#region "Public Functions"

		/// <summary>
		/// Returns an empty array whenever the call fails, with the reason left in ErrorString. An
		/// empty node means localhost, and a null group becomes an empty string.
		/// </summary>
		private object[] localGetTagValuesByGroup(string GroupName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Starting from a zero-length array means every failure path, including the version
			// check and the catch, returns an empty array rather than null.
			object[] TagArray = new object[0];
			if (string.IsNullOrEmpty(NetworkNode))
			{
				// The normalized value is also the key passed to m_colOPCWCF.Remove in the catch,
				// so "" and null both clear the "localhost" entry.
				NetworkNode = "localhost";
			}
			if (GroupName == null)
			{
				GroupName = "";
			}
			IOPCWCF mobjWelreZoWCF = null;
			// Whatever the caller passed in ErrorString is discarded here; later branches
			// overwrite it only when something goes wrong.
			ErrorString = "Success";
			try
			{
				// The version check on the next line reads the field right after this call, so the
				// two must stay in this order.
				mobjWelreZoWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Versions 101 through 109 and 111 and above support this call; version 110 alone
                // is rejected.
                if ((m_LastWelreZoVersion >= 101 && m_LastWelreZoVersion < 110) || m_LastWelreZoVersion >= 111)
                {
                    object[] returnValues = null;
					// The protobuf path is taken only when the service reports version 300 or
					// later and the connection itself agrees to use protobuf; otherwise the older
					// object-array call through SecureWelreZo is used.
					if (m_LastWelreZoVersion >= 300 && mobjWelreZoWCF.UseProtobuf())
					{
						//convert to protobuf
						Ver_User_Pass_String sendVal = new Ver_User_Pass_String();
						// This Version belongs to the inner message and is set separately from the
						// outer packet Version chosen below.
						sendVal.Version = 1;
						// Below version 311 the credentials travel inside the message. From 311 on
						// they go inside only for a cloud-hosted target, as an empty user name
						// plus a value computed from user and password; for a local target both
						// fields stay unset.
						if (m_LastWelreZoVersion < 311)
						{
							sendVal.UserName = theUser();
							sendVal.EncryptedPassword = theEncryptedPassword();
						}
						else
						{
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								sendVal.UserName = "";
								sendVal.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
						}
						sendVal.StringValue = GroupName;
						// Two streams are used: the first holds the serialized request message,
						// the second the packet that carries those bytes as DataAsBytes.
						System.IO.MemoryStream stream = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize<Ver_User_Pass_String>(stream, sendVal);
						byte[] theBytes = stream.ToArray();
						System.IO.MemoryStream streamOut = new System.IO.MemoryStream();

						FENREVELPacket abMessagePacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							// Packet version 2 with LDCMode 1 and LDCHost routes the request
							// through the named cloud service; version 1 goes straight to the
							// node.
							abMessagePacket.Version = 2;
							abMessagePacket.LDCMode = 1;
							abMessagePacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							abMessagePacket.Version = 1;
						}
						// Command 43 is the group-value read; the reply is an array of
						// FENREVEL_Value that is unwrapped into plain objects.
						abMessagePacket.CommandNumber = 43;
						// The packet embeds the already serialized message bytes, so the service
						// decodes the packet first and then the inner message.
						abMessagePacket.DataAsBytes = theBytes;
						ProtoBuf.Serializer.Serialize<FENREVELPacket>(streamOut, abMessagePacket);

						// The credentials are also passed to the call itself, whatever the
						// version. The final flag is true only when a cloud host name was given,
						// matching the packet routing chosen above.
						byte[] inBytes = mobjWelreZoWCF.SecureFENREVELProtobuf(streamOut.ToArray(), theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
						FENREVEL_Value[] outValue = ProtoBuf.Serializer.Deserialize<FENREVEL_Value[]>(new System.IO.MemoryStream(inBytes));
						returnValues = new object[outValue.Length];
						for (int i = 0; i < outValue.Length; i++)
						{
							// Unwrapping each value lets the protobuf reply take the same object[]
							// shape as the object-array replies, with the status at index 0, so
							// the check below serves both paths.
							returnValues[i] = outValue[i].GetValue();
						}
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// The cloud form wraps the call as {2, 1, host, "", method, args}, and the
						// local form at the next call as {1, method, args}; the group name is
						// appended directly to the request name "GetTagValuesByGroup".
						returnValues = ClassByteConvert.FromByte(mobjWelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "GetTagValuesByGroup" + GroupName}})));
					}
					else
					{
						// This local form skips the host and the empty-string slot, so the inner
						// argument array sits at index 2 instead of 5.
						returnValues = ClassByteConvert.FromByte(mobjWelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "SecureGetWelreZoObject", new object[] {1, theUser(), theEncryptedPassword(), "GetTagValuesByGroup" + GroupName}})));
					}

					// A null reply counts as a failure, and TagArray keeps its zero-length initial
					// value.
					if (returnValues == null)
					{
						ErrorString = "Error obtaining tag values";
					}
					else
					{
						// The first returned element is the status. On success the rest are tag
						// values; otherwise the second element carries the error message.
						if (Convert.ToString(returnValues[0]) == "Success")
						{
							// Shrinks the array to one slot per returned value after the leading
							// status, e.g. 5 returned entries give a 4-element TagArray filled
							// from returnValues[1..4].
							TagArray = Util.RedimPreserve(TagArray, returnValues.GetLength(0) - 2 + 1);
							// A reply holding only the status, length 1, gives 1 - 2 + 1 = 0
							// slots, so the loop never runs and an empty array comes back with
							// ErrorString still "Success".
							for (int i = 0; i < TagArray.GetLength(0) - 0; i++)
							{
								TagArray[i] = returnValues[i + 1];
							}

						}
						else
						{
							// On a failed status the second element is taken as the message, and
							// TagArray stays empty.
							ErrorString = Convert.ToString(returnValues[1]);
						}
					}
				}
				else
				{
					// This also catches version 0, the value left after an earlier exception, so a
					// cleared connection here reads as an unsupported version.
					ErrorString = "The version of the FENREVEL Service does not support this function";
				}
			}
			catch (Exception e)
			{
				// Any exception zeroes the cached service version and drops the cached connection
				// for this node, so the next call goes back through GetOPCWCF instead of reusing a
				// connection that just failed.
				m_LastWelreZoVersion = 0;
				try
				{
					// Any exception from Remove is swallowed, so the message reported below is
					// always the one from the original failure.
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				// Only the exception message is kept; the exception itself goes no further than
				// this method.
				ErrorString = "Error obtaining tag values, Exception: " + e.Message;
			}
			return TagArray;
		}


		[Description("The ImportABTags will import all tags defined in either a RSLogix500 or RSLgix5000 export file\rFilePath is the path on the OPC Systems Server where the RSLogix Exported file is located. File Type is CSV for Logix 5000 or .EAS for RS Logix 500 \rTagGroup is the grpuo name to add the imported tags to.\rPollRate is the rate (in seconds) to poll the PLC for data.\rRSLogixType is the either Logix 500 or Logix 5000.\rDriverInterface is the name of the driver interface to use for communicating to the Allen Bradley PLC.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void ImportABTags(string FilePath, string TagGroup, double PollRate, LogixType RSLogixType, string DriverInterface, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
			{
				// An empty node is spelled "localhost" before the worker runs, which later maps it
				// back to "" for its local/remote choice.
				if (string.IsNullOrEmpty(NetworkNode))
				{
					NetworkNode = "localhost";
				}
				// A non-empty ErrorString from the caller survives this wrapper, but the worker
				// resets it to "Success" before doing anything else.
				if (string.IsNullOrEmpty(ErrorString))
				{
					ErrorString = "Success";
				}
				localImportABTags(FilePath, TagGroup, PollRate, RSLogixType, DriverInterface, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
			}

			/// <summary>
			/// Rejects a missing file path or tag group before connecting, and needs service
			/// version 170 or later. Unlike the other calls, a failure in GetOPCWCF here is not
			/// caught and does not clear the cached connection.
			/// </summary>
			private void localImportABTags(string FilePath, string TagGroup, double PollRate, LogixType RSLogixType, string DriverInterface, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			IOPCWCF mobjWelreZoWCF = null;
			string[] returnString;

			ErrorString = "Success";
			// Both input checks run before GetOPCWCF, so a missing path or group never opens or
			// reuses a connection.
			if (string.IsNullOrEmpty(FilePath))
			{
				ErrorString = "No file path specified";
				return;
			}
			if (string.IsNullOrEmpty(TagGroup))
			{
				ErrorString = "No tag group specified";
				return;
			}

			mobjWelreZoWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

			// For example, version 169 is rejected and 170 goes ahead. A zeroed version left by a
			// failed call elsewhere also lands here and reads as too old.
			if (m_LastWelreZoVersion < 170)
            {
				ErrorString = "FENREVEL Service version is too old";
				return;
            }

			// "localhost" is turned into an empty node so the local and remote prefixes below are
			// chosen the same way for both spellings of a local connection.
			if (NetworkNode == "localhost")
			{
				NetworkNode = "";
			}
			string aNodeIP = null;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				aNodeIP = "L" + ModuleNetworkConnect.InstanceGUID();
            }
            else
            {
				aNodeIP = "R" + ModuleNetworkConnect.InstanceGUID();
			}

			//import AB tags
			try
			{
				// V is the request format number and goes first in the object-array argument list.
				int V = 1;

				// The last three slots are sent as null placeholders in the object-array form of
				// the call.
				object[] inputs = new object[] {V, theUser(), theEncryptedPassword(), FilePath, TagGroup, PollRate, RSLogixType, DriverInterface, null, null, null};

				if (m_LastWelreZoVersion >= 300 && mobjWelreZoWCF.UseProtobuf())
				{
					//convert to protobuf
					Import_AB_Tags sendVal = new Import_AB_Tags();
					sendVal.Version = 1;
					// Below 311 the plain user and encrypted password are embedded. At 311 and
					// above only a cloud target embeds them, as an empty user name plus the
					// computed value.
					if (m_LastWelreZoVersion < 311)
                    {
						sendVal.UserName = theUser();
						sendVal.EncryptedPassword = theEncryptedPassword();
                    }
					else
                    {
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
							sendVal.UserName = "";
							sendVal.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());							
						}
					}
					sendVal.FilePath = FilePath;
					sendVal.TagGroup = TagGroup;
					sendVal.PollRate = PollRate;
					// The enum is sent as its integer value in the protobuf message.
					sendVal.RSLogixType = (int)RSLogixType;
					sendVal.DriverInterface = DriverInterface;
					System.IO.MemoryStream stream = new System.IO.MemoryStream();
					ProtoBuf.Serializer.Serialize<Import_AB_Tags>(stream, sendVal);
					byte[] theBytes = stream.ToArray();
					System.IO.MemoryStream streamOut = new System.IO.MemoryStream();

					// Packet Version 2 carries the cloud routing fields; Version 1 leaves LDCMode
					// and LDCHost unset.
					FENREVELPacket abMessagePacket = new FENREVELPacket();
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
						abMessagePacket.Version = 2;
						abMessagePacket.LDCMode = 1;
						abMessagePacket.LDCHost = RemoteSCADAHostingName;
					}
					else
                    {
						abMessagePacket.Version = 1;
                    }
					// From version 311 on, a local target uses command 1101, with the payload
					// wrapped by ConfigPack using the computed credential and the connection's
					// base instance ID; cloud targets and older services use the plain command
					// 101. The CSV import (99/1099) and property set (100/1100) calls follow the
					// same pattern.
					if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
						abMessagePacket.CommandNumber = 1101;
						// ConfigPack is applied after the message is serialized and before it is
						// put in the packet, so on this path DataAsBytes holds the packed bytes
						// and not the raw message.
						theBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), mobjWelreZoWCF.BaseInstanceID(), theBytes);
                    }
					else
                    {
						abMessagePacket.CommandNumber = 101;
                    }
					abMessagePacket.DataAsBytes = theBytes;
					ProtoBuf.Serializer.Serialize<FENREVELPacket>(streamOut, abMessagePacket);

					byte[] inBytes = mobjWelreZoWCF.SecureFENREVELProtobuf(streamOut.ToArray(), theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
					// The reply decodes as a string array laid out as status, then message.
					returnString = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(inBytes));
				}
				else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
				{
					// The cast throws when the reply is not a string array, and the catch below
					// reports that as an import error.
					returnString = (string[])ClassByteConvert.FromByte(mobjWelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, 1, RemoteSCADAHostingName, "", "SecureImportABTags", inputs})));
				}
				else
				{
					returnString = (string[])ClassByteConvert.FromByte(mobjWelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "SecureImportABTags", inputs})));
				}

				// A null reply leaves ErrorString at "Success"; only an explicit non-success
				// status from the service is reported.
				if (returnString != null)
				{				
					// The second element is read only when the status is not "Success".
					if (returnString[0] != "Success")
					{
						ErrorString = returnString[1];
					}
				}
			}
			catch (Exception e)
			{
				// Exceptions thrown inside this try are reported, but m_LastWelreZoVersion and the
				// cached connection are left as they are, unlike the other workers.
				ErrorString = "Error Importing AB Tags from file\r\nException: " + e.Message;
			}
		}


		[Description("The TagCSVImport Function is used to import comma-separated strings to the Tag configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the TagCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Tag column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string TagCSVImport(string[] CSVStrings)
		{
			// The overloads without a node default to localhost with no cloud host. The ref
			// overloads keep a caller's non-empty ErrorString, but the local worker overwrites it
			// with "Success" anyway.
			string ErrorString = "Success";
			// Passing "" as the cloud host sends the request straight to the node.
			return localTagCSVImport(CSVStrings, "localhost", ref ErrorString, "");
		}


		[Description("The TagCSVImport Function is used to import comma-separated strings to the Tag configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the TagCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Tag column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string TagCSVImport(string[] CSVStrings, string NetworkNode)
		{
			// Only null or empty is replaced. Any other text, including "localhost" itself, is
			// passed on unchanged.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localTagCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
		}


		[Description("The TagCSVImport Function is used to import comma-separated strings to the Tag configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the TagCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Tag column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string TagCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			// This overload still has no cloud host, so the last argument is "".
			return localTagCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
		}


		[Description("The TagCSVImport Function is used to import comma-separated strings to the Tag configuration.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma-separated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the TagCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Tag column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string TagCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			// This is the only TagCSVImport overload that can route through a cloud host.
			return localTagCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Needs service version 128 or later. It returns the service's message from the second
		/// reply element, or an empty string when the service is unreachable, the version is too
		/// old, or an exception occurs.
		/// </summary>
		private string localTagCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Stays empty when the reply is null, so a null reply and an unreachable service both
			// return "".
			string returnString = "";
			// The worker normalizes the node itself rather than relying on every wrapper having
			// done it.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			IOPCWCF mobjWelreZoWCF = null;
			ErrorString = "Success";
			try
			{
				mobjWelreZoWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Any version below 128, whether 0 after a failure or an old service, gets the
				// same "Unable to access service" text.
				if (m_LastWelreZoVersion >= 128)
				{
					string[] returnValues = null;
					if (m_LastWelreZoVersion >= 300 && mobjWelreZoWCF.UseProtobuf())
                    {
						//convert to protobuf
						Ver_User_Pass_Strings sendVal = new Ver_User_Pass_Strings();
						sendVal.Version = 1;
						// Same credential rule as the other workers: embed below 311, and at 311
						// or later embed only for a cloud target.
						if (m_LastWelreZoVersion < 311)
						{
							sendVal.UserName = theUser();
							sendVal.EncryptedPassword = theEncryptedPassword();
						}
						else
						{
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								sendVal.UserName = "";
								sendVal.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
						}
						// The CSV lines go as they are, header line first; this method does not
						// check them.
						sendVal.StringValues = CSVStrings;
						System.IO.MemoryStream stream = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize<Ver_User_Pass_Strings>(stream, sendVal);
						byte[] theBytes = stream.ToArray();
						System.IO.MemoryStream streamOut = new System.IO.MemoryStream();

						FENREVELPacket abMessagePacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							abMessagePacket.Version = 2;
							abMessagePacket.LDCMode = 1;
							abMessagePacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							abMessagePacket.Version = 1;
						}
						if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
							// Command 1099 with ConfigPack serves only a local target at 311 or
							// above; everything else uses command 99.
							abMessagePacket.CommandNumber = 1099;
							theBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), mobjWelreZoWCF.BaseInstanceID(), theBytes);
                        }
						else
                        {
							abMessagePacket.CommandNumber = 99;
                        }
						abMessagePacket.DataAsBytes = theBytes;
						ProtoBuf.Serializer.Serialize<FENREVELPacket>(streamOut, abMessagePacket);

						byte[] inBytes = mobjWelreZoWCF.SecureFENREVELProtobuf(streamOut.ToArray(), theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
						// The reply is a string array, status first and message second.
						returnValues = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(inBytes));
						
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
						// The object-array form sends the CSV lines as the fourth element of the
						// inner argument array, after the version and both credential values.
						returnValues = (string[])ClassByteConvert.FromByte(mobjWelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, 1, RemoteSCADAHostingName, "", "SecureCSVImport", new object[] {1, theUser(), theEncryptedPassword(), CSVStrings}})));
					}
					else
					{
						returnValues = (string[])ClassByteConvert.FromByte(mobjWelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "SecureCSVImport", new object[] {1, theUser(), theEncryptedPassword(), CSVStrings}})));
					}

					// A null reply sets ErrorString but still returns the empty returnString.
					if (returnValues == null)
					{
						ErrorString = "Error Importing Tag Configuration";
					}
					else
					{
						// The second element is returned even on success, so callers get the
						// service's import summary rather than an empty string.
						returnString = returnValues[1];
						if (returnValues[0] != "Success")
						{
							// On failure the same message is both returned and written to
							// ErrorString.
							ErrorString = returnValues[1];
						}
					}
				}
				else
				{
					ErrorString = "Unable to access service";
					// Returns before the return statement below, so the result is always "" when
					// the version check fails.
					return "";
				}

				return returnString;
			}
			catch (Exception e)
			{
				m_LastWelreZoVersion = 0;
				try
				{
					// Dropping the cached connection makes the next call for this node go back
					// through GetOPCWCF.
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error Importing Tag Configuration\r\nException: " + e.Message;
				// The exception text goes to ErrorString only; the return value is "".
				return "";
			}
		}


		[Description("The SetTagProperties Function is used to import values the Tag configuration.  If the tag exists the properties will be updated.  If the tag does not exist it will be created with the desired property values.\rReturns a status String describing the success or failure of the import.\rReturns Error String if service is not reachable.\rPropertyValues is an array of object array.\rThe first row array must be a header array with the unique heading columns that can be obtained with the TagCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Tag column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SetTagProperties(object[] PropertyValues)
		{
			string ErrorString = "Success";
			// The single-argument form always targets localhost with no cloud host.
			return localSetTagProperties(PropertyValues, "localhost", ref ErrorString, "");
		}


		[Description("The SetTagProperties Function is used to import values the Tag configuration.  If the tag exists the properties will be updated.  If the tag does not exist it will be created with the desired property values.\rReturns a status String describing the success or failure of the import.\rReturns Error String if service is not reachable.\rPropertyValues is an array of object array.\rThe first row array must be a header array with the unique heading columns that can be obtained with the TagCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Tag column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SetTagProperties(object[] PropertyValues, string NetworkNode)
		{
			// Same defaulting as the TagCSVImport overloads, so both families treat an empty node
			// the same way.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localSetTagProperties(PropertyValues, NetworkNode, ref ErrorString, "");
		}


		[Description("The SetTagProperties Function is used to import values the Tag configuration.  If the tag exists the properties will be updated.  If the tag does not exist it will be created with the desired property values.\rReturns a status String describing the success or failure of the import.\rReturns Error String if service is not reachable.\rPropertyValues is an array of object array.\rThe first row array must be a header array with the unique heading columns that can be obtained with the TagCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Tag column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SetTagProperties(object[] PropertyValues, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localSetTagProperties(PropertyValues, NetworkNode, ref ErrorString, "");
		}


		[Description("The SetTagProperties Function is used to import values the Tag configuration.  If the tag exists the properties will be updated.  If the tag does not exist it will be created with the desired property values.\rReturns a status String describing the success or failure of the import.\rReturns Error String if service is not reachable.\rPropertyValues is an array of object array.\rThe first row array must be a header array with the unique heading columns that can be obtained with the TagCSVHeaderString Function.\rImport all or just a few selected columns, but as a minimum the Tag column must be specified.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SetTagProperties(object[] PropertyValues, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			// This is the only SetTagProperties overload that forwards a cloud host.
			return localSetTagProperties(PropertyValues, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Needs version 264 or later. Unlike the CSV import, every failure path returns a
		/// non-empty message, prefixed with "Error: " for version problems.
		/// </summary>
		private string localSetTagProperties(object[] PropertyValues, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Every path below either replaces this value or returns something else, so an empty
			// string never reaches the caller.
			string returnString = "";
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			IOPCWCF mobjWelreZoWCF = null;
			ErrorString = "Success";
			try
			{
				mobjWelreZoWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// Version 264 is the lowest accepted; 263 falls to the "Update FENREVEL Engine"
				// branch.
				if (m_LastWelreZoVersion >= 264)
				{
					string[] returnValues = null;
					if (m_LastWelreZoVersion >= 300 && mobjWelreZoWCF.UseProtobuf())
					{
						Set_Values sendVal = new Set_Values();
						sendVal.Version = 1;
						// The credential choice matches the other workers, keyed on version 311
						// and on whether a cloud host was given.
						if (m_LastWelreZoVersion < 311)
						{
							sendVal.UserName = theUser();
							sendVal.EncryptedPassword = theEncryptedPassword();
						}
						else
						{
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								sendVal.UserName = "";
								sendVal.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
						}
						// Each row of PropertyValues must itself be an object[]; the first row is
						// the header. Each cell is wrapped as a FENREVEL_Value, so a row that is
						// not an object array throws and lands in the catch below.
						Array_of_FENREVEL_Values[] AA = new Array_of_FENREVEL_Values[PropertyValues.Length];
						for (int i = 0; i < PropertyValues.Length; i++)
                        {
							object[] SS = (object[])PropertyValues[i];
							FENREVEL_Value[] FENREVEL_Values = new FENREVEL_Value[SS.Length];
							for (int j = 0; j < SS.Length; j++)
                            {
								// Each cell is wrapped whatever its type; how a given type is
								// carried is up to FENREVEL_Value.
								FENREVEL_Values[j] = new FENREVEL_Value(SS[j]);
                            }
							AA[i] = new Array_of_FENREVEL_Values(FENREVEL_Values);
                        }
						sendVal.RowsOfFENREVELValues = AA;
						// FromRESTAPI is always false on this path, since the call comes from this
						// client.
						sendVal.FromRESTAPI = false;
						System.IO.MemoryStream stream = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize<Set_Values>(stream, sendVal);
						byte[] theBytes = stream.ToArray();
						System.IO.MemoryStream streamOut = new System.IO.MemoryStream();

						FENREVELPacket abMessagePacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							abMessagePacket.Version = 2;
							abMessagePacket.LDCMode = 1;
							abMessagePacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							abMessagePacket.Version = 1;
						}
						if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							// Command 1100 with ConfigPack serves only a local target at 311 or
							// above; cloud targets and older services use 100.
							abMessagePacket.CommandNumber = 1100;
							theBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), mobjWelreZoWCF.BaseInstanceID(), theBytes);
						}
						else
						{
							abMessagePacket.CommandNumber = 100;
						}
						abMessagePacket.DataAsBytes = theBytes;
						ProtoBuf.Serializer.Serialize<FENREVELPacket>(streamOut, abMessagePacket);

						byte[] inBytes = mobjWelreZoWCF.SecureFENREVELProtobuf(streamOut.ToArray(), theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
						// The reply is decoded as a string array of status and message, the same
						// shape as the other two paths.
						returnValues = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(inBytes));						
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// The object-array paths send PropertyValues unchanged, without the
						// per-row wrapping the protobuf path does.
						returnValues = (string[])ClassByteConvert.FromByte(mobjWelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, 1, RemoteSCADAHostingName, "", "SecureSetTagProperties", new object[] {1, theUser(), theEncryptedPassword(), PropertyValues}})));
					}
					else
					{
						returnValues = (string[])ClassByteConvert.FromByte(mobjWelreZoWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "SecureSetTagProperties", new object[] {1, theUser(), theEncryptedPassword(), PropertyValues}})));
					}

					if (returnValues == null)
					{
						ErrorString = "Error Setting Tag Properties";
						// The error text doubles as the return value, so a caller that ignores
						// ErrorString still sees the failure.
						returnString = ErrorString;
					}
					else
					{
						// The service message is returned on success too, so the caller gets its
						// summary whatever the status.
						returnString = returnValues[1];
						if (returnValues[0] != "Success")
						{
							ErrorString = returnValues[1];
						}
					}
				}
				else if (m_LastWelreZoVersion >= 1)
				{
					ErrorString = "The version of the FENREVEL Engine does not support this function.  Update FENREVEL Engine to version 14.0.0.21 or greater.";
					return "Error: " + ErrorString;
				}
				else
				{
					// Only version 0 reaches this branch, such as after a failed connection zeroed
					// the cached version.
					ErrorString = "Unable to access service";
					return "Error: " + ErrorString;
				}

				return returnString;
			}
			catch (Exception e)
			{
				// Zeroing the version here also makes the next call's version check fail until
				// GetOPCWCF is run again.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				// The caller gets the same text both as ErrorString and as the return value.
				ErrorString = "Error Importing Tag Configuration\r\nException: " + e.Message;
				return ErrorString;
			}
		}


		/// <summary>
		/// Every overload forwards to localResetTrendXSamples, defaulting an empty node to
		/// localhost. The public wrappers never report errors back to a caller who did not pass
		/// ErrorString by ref.
		/// </summary>
		[Description("The ResetTrendXSamples Function clears all data samples for the tag names specified.\rTagNames is an array of strings containing the tags to reset.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void ResetTrendXSamples(string[] TagNames)
		{
			// The local ErrorString is dropped after the call, so this overload gives the caller
			// no feedback.
			string ErrorString = "Success";
			localResetTrendXSamples(TagNames, "localhost", ref ErrorString, "");
		}


		[Description("The ResetTrendXSamples Function clears all data samples for the tag names specified.\rTagNames is an array of strings containing the tags to reset.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void ResetTrendXSamples(string[] TagNames, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			// Any error text the worker writes to this local copy is discarded on return.
			localResetTrendXSamples(TagNames, NetworkNode, ref ErrorString, "");
		}


		[Description("The ResetTrendXSamples Function clears all data samples for the tag names specified.\rTagNames is an array of strings containing the tags to reset.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void ResetTrendXSamples(string[] TagNames, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// Keeps a non-empty value the caller passed in, and defaults to "Success" only when it
			// is null or empty.
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			localResetTrendXSamples(TagNames, NetworkNode, ref ErrorString, "");
		}


		[Description("The ResetTrendXSamples Function clears all data samples for the tag names specified.\rTagNames is an array of strings containing the tags to reset.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void ResetTrendXSamples(string[] TagNames, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			// This is the only ResetTrendXSamples overload that passes a cloud host on.
			localResetTrendXSamples(TagNames, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		#endregion
	}
}
