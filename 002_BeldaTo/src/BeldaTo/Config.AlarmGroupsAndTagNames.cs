/*
 * Queries a remote service for alarm group names, connected Live Data Cloud nodes and tag names,
 * and forwards tag-and-property requests. Each public overload fills in defaults, such as
 * "localhost" for a blank node, and hands off to a private local* method that does the real work.
 * Each private method gets an IOPCWCF connection from GetOPCWCF and reads m_LastWelreZoVersion to
 * decide whether the request is refused, sent as a protobuf FENREVELPacket, or sent as a legacy
 * object array through ClassByteConvert and SecureWelreZo. Every reply is read as a status in
 * element 0 followed by data. Any exception resets m_LastWelreZoVersion to 0 and removes the
 * node's entry from m_colOPCWCF, so both are state shared across all of these calls.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using Newtonsoft.Json;
using JsonSerializer = Newtonsoft.Json.JsonSerializer;
using ProtoBuf;

namespace BeldaTo
{
	public partial class Config 
	{
		
		/// <summary>
		/// Fills in defaults and delegates. Whatever ErrorString holds on entry does not survive,
		/// because localGetAllAlarmGroups sets it to "Success" before doing any work and replaces
		/// it on every failure path.
		/// </summary>
		[Description("The GetAllAlarmGroups Function returns a list of Alarm Groups in the current Tag Configuration.\r\n" + "Returns Empty String Array if service is not reachable.\r\n" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r\n" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetAllAlarmGroups(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
{
	if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}

			return localGetAllAlarmGroups(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
}

/// <summary>
/// Returns the alarm group names, or a zero-length array on any failure, never null, since every
/// exit returns arrNames. The result is always paired with a status or error text in ErrorString.
/// </summary>
private string[] localGetAllAlarmGroups(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
{
	// Starts as a zero-length array so every early return and the catch hand back an empty array
	// instead of null.
	var arrNames = new string[0];

			string[] arrRet = null;

			// Defaulted again so the key used to drop the cached connection in the catch is never
			// empty, even if this method is called without going through the public overload.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			IOPCWCF objOpcWCF = null;
			// Discards any caller-supplied text up front; from here on ErrorString stays "Success"
			// unless a failure branch overwrites it.
			ErrorString = "Success";

			try
			{
				// The version checks below read m_LastWelreZoVersion after this call, so the call
				// must come first. An exception thrown here lands in the catch, which resets that
				// version and drops the cached connection for this node.
				objOpcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

				// Services below 128 get no request at all. At 128 and above, one of three formats
				// is chosen: protobuf when the version is at least 300 and the connection reports
				// UseProtobuf, a routed legacy array when a remote host name is given, and a plain
				// legacy array otherwise.
				if (m_LastWelreZoVersion >= 128)
				{
					if (m_LastWelreZoVersion >= 300 && objOpcWCF.UseProtobuf())
					{
						var ms = new MemoryStream();
						// How credentials go into the inner message depends on the version. From
						// 300 to 310 it carries the user and encrypted password. From 311 on it
						// carries an empty user name and an ABFunctions value only when a remote
						// host is named; otherwise only Version is set. Credentials are still
						// passed separately to SecureFENREVELProtobuf in every case.
						Ver_User_Pass pass = new Ver_User_Pass();
						pass.Version = 1;

						if (m_LastWelreZoVersion < 311)
						{
							pass.UserName = theUser();
							pass.EncryptedPassword = theEncryptedPassword();
						}
						else
						{
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								pass.UserName = "";
								pass.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
						}

						// The inner message is serialized first, and its bytes become the payload
						// (DataAsBytes) of the outer packet.
						Serializer.Serialize((Stream)ms, pass);
						byte[] aUserPass = ms.ToArray();

						var msPacket = new MemoryStream();
						FENREVELPacket packet = new FENREVELPacket();

						// A named remote host switches the outer packet to Version 2 and adds the
						// LDCMode and LDCHost routing fields. Without one, the packet is Version 1
						// and those fields are left unset.
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							packet.Version = 2;
							packet.LDCMode = 1;
							packet.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							packet.Version = 1;
						}

						// Each protobuf request in this file carries its own command number: 336
						// here, 27 for connected nodes and 48 for tag names.
						packet.CommandNumber = 336;
						packet.DataAsBytes = aUserPass;

						Serializer.Serialize((Stream)msPacket, packet);
						byte[] aPacket = msPacket.ToArray();

						// The reply bytes are deserialized straight into the same string array
						// layout the legacy path returns, so the status check below serves both
						// paths. The final argument is true only when a remote host is named.
						arrRet = Serializer.Deserialize<string[]>(new MemoryStream(objOpcWCF.SecureFENREVELProtobuf(aPacket, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// Legacy routed form: a five-element array holding 2, 1, the host name, an
						// empty string and the method name, with the argument array {1, user,
						// encrypted password} last.
						arrRet = (string[])ClassByteConvert.FromByte(objOpcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetAllAlarmGroups", new object[] { 1, theUser(), theEncryptedPassword() } })));
					}
					else
					{
						// Legacy local form: a three-element array holding 1, the method name and
						// the same argument array.
						arrRet = (string[])ClassByteConvert.FromByte(objOpcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetAllAlarmGroups", new object[] { 1, theUser(), theEncryptedPassword() } })));
					}

					// A null reply gets its own error text instead of reaching the index lookups
					// below.
					if (arrRet == null)
					{
						ErrorString = "Could not obtain Alarm Groups";
						return arrNames;
					}

					// Reply layout is status first, names after. For example, {"Success","A","B"}
					// has length 3, so arrNames gets size 3-2+1 = 2 and becomes {"A","B"}.
					// {"Success"} alone gives a zero-length array with ErrorString left as
					// "Success".
					if (arrRet[0] == "Success")
					{
						ErrorString = "Success";
						arrNames = new string[arrRet.GetLength(0) - 2 + 1];

						if (arrRet.GetLength(0) > 1)
						{
							int iCtr = 0;

							for (iCtr = 1; iCtr < arrRet.GetLength(0); iCtr++)
							{
								arrNames[iCtr - 1] = arrRet[iCtr];
							}
						}

						return arrNames;
					}
					else
					{
						// On a non-success status, the second element is taken as the error text
						// and the empty array is returned.
						ErrorString = arrRet[1];
						return arrNames;
					}
				}
				else
				{
					// Reached only when the version read after connecting is below 128.
					ErrorString = "Unable to access service";
					return arrNames;
				}
			}
			catch (Exception)
			{
				// Resetting the version to 0 and removing this node's cached entry keeps later
				// calls from reusing the state that just failed. The empty inner catch stops a
				// failing Remove from escaping, so the caller still gets an empty array.
				m_LastWelreZoVersion = 0;

				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}

				// The catch sets an error text, so a caller can tell an unreachable service from
				// an empty list of groups.
				ErrorString = "Could not obtain Alarm Groups";
				return arrNames;
			}
}
		/// <summary>
		/// Always asks localhost. ErrorString is a local variable here, so the caller cannot see
		/// the error text; a failure shows only as an empty array.
		/// </summary>
		[Description("The GetLiveDataCloudNodesConnected Function returns a list of Live Data Cloud nodes that are connected to the Network Node.\r\n" + "Returns Empty String Array if service is not reachable.\r\n" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r\n" +
"ErrorString will be set to Success when function is successful and an error message when in error.")]
public string[] GetLiveDataCloudNodesConnected()
{
			string ErrorString = "Success";
			return localGetLiveDataCloudNodesConnected("localhost", ref ErrorString);
}

		[Description("The GetLiveDataCloudNodesConnected Function returns a list of Live Data Cloud nodes that are connected to the Network Node.\r\n" + "Returns Empty String Array if service is not reachable.\r\n" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r\n" +
"ErrorString will be set to Success when function is successful and an error message when in error.")]
public string[] GetLiveDataCloudNodesConnected(string NetworkNode)
{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			string ErrorString = "Success";

			return localGetLiveDataCloudNodesConnected(NetworkNode, ref ErrorString);
}

		[Description("The GetLiveDataCloudNodesConnected Function returns a list of Live Data Cloud nodes that are connected to the Network Node.\r\n" + "Returns Empty String Array if service is not reachable.\r\n" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r\n" +
"ErrorString will be set to Success when function is successful and an error message when in error.")]
public string[] GetLiveDataCloudNodesConnected(string NetworkNode, ref string ErrorString)
{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}

			return localGetLiveDataCloudNodesConnected(NetworkNode, ref ErrorString);
}

/// <summary>
/// Asks the node itself for its connected Live Data Cloud nodes. It never routes to a remote host
/// and needs version 140 or later. Both reply formats are normalised into a two-element object
/// array: status, then either a string array of nodes or an error text.
/// </summary>
private string[] localGetLiveDataCloudNodesConnected(string NetworkNode, ref string ErrorString)
{
			var arrNames = new string[0];

			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			IOPCWCF objOpcWCF = null;
			ErrorString = "Success";

			try
			{
				// An empty remote host name is passed, so this request always goes to NetworkNode
				// directly.
				objOpcWCF = GetOPCWCF(NetworkNode, "");

				if (m_LastWelreZoVersion >= 140)
				{
					object[] arrRet = null;

					// The protobuf form uses command 27 and an outer packet that is always Version
					// 1. From 300 to 310 the inner message carries the user and encrypted
					// password; from 311 on it carries only its Version. The final argument to
					// SecureFENREVELProtobuf is false.
					if (m_LastWelreZoVersion >= 300 && objOpcWCF.UseProtobuf())
					{
						var ms = new MemoryStream();
						Ver_User_Pass pass = new Ver_User_Pass();
						pass.Version = 1;

						if (m_LastWelreZoVersion < 311)
						{
							pass.UserName = theUser();
							pass.EncryptedPassword = theEncryptedPassword();
						}

						Serializer.Serialize((Stream)ms, pass);
						byte[] aUserPass = ms.ToArray();

						var msPacket = new MemoryStream();
						FENREVELPacket packet = new FENREVELPacket();
						packet.Version = 1;
						packet.CommandNumber = 27;
						packet.DataAsBytes = aUserPass;

						Serializer.Serialize((Stream)msPacket, packet);
						byte[] aPacket = msPacket.ToArray();

						// The Connected_Nodes reply is repacked into the same status-then-data
						// object array the legacy call returns, so a single check below serves
						// both formats.
						Connected_Nodes pNodes = Serializer.Deserialize<Connected_Nodes>(new MemoryStream(objOpcWCF.SecureFENREVELProtobuf(aPacket, theUser(), theEncryptedPassword(), false)));
						arrRet = new object[2];
						arrRet[0] = pNodes.Result;

						// A null Nodes list becomes a zero-length string array, so the success
						// branch returns an empty array instead of null.
						if (pNodes.Nodes == null)
						{
							var strTemp = new string[0];
							arrRet[1] = strTemp;
						}
						else
						{
							arrRet[1] = pNodes.Nodes;
						}
					}
					else
					{
						// The legacy form asks SecureGetWelreZoObject for a named object and is
						// expected to return the two-element status/data array directly.
						arrRet = ClassByteConvert.FromByte(objOpcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "RemoteSCADAHostingNodesConnected" } })));
					}

					if (arrRet != null)
					{
						// Convert.ToString compares the status even when element 0 is not typed as
						// a string. On success, element 1 must be a string array: any other type
						// makes the cast throw, and the catch then handles it.
						if (Convert.ToString(arrRet[0]) == "Success")
						{
							return (string[])arrRet[1];
						}
						else
						{
							// On failure, the second element carries the error text and the empty
							// array is returned.
							ErrorString = Convert.ToString(arrRet[1]);
							return arrNames;
						}
					}
					else
					{
						ErrorString = "Could not obtain Live Data Cloud Nodes that are connected";
						return arrNames;
					}
				}
				else
				{
					// Reached when the service reports a version below 140, the minimum this query
					// accepts.
					ErrorString = "Live Data Cloud is not supported by this version of WelreZo.NET.  Upgrade the FENREVEL Service to enable the Live Data Cloud feature.";
					return arrNames;
				}
			}
			catch (Exception)
			{
				// Same cleanup as the alarm-group call: the version is reset to 0 and this node's
				// cached connection is dropped, with any failure of Remove swallowed.
				m_LastWelreZoVersion = 0;

				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}

				// As with alarm groups, a failure here returns an empty array with an error text
				// in ErrorString.
				ErrorString = "Could not obtain Live Data Cloud Nodes that are connected";
				return arrNames;
			}
}
		/// <summary>
		/// Asks localhost for the tags directly in the root group, which is an empty ReferenceGroup
		/// string, without descending into subgroups. The error text is not returned to the caller.
		/// </summary>
		[Description("The GetTagNames Function returns a list of Tags in the specified ReferenceGroup path.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetTagNames()
{
			string ErrorString = "Success";
			return localGetTagNames("", "localhost", ref ErrorString, "", false);
		}

		[Description("The GetTagNames Function returns a list of Tags in the specified ReferenceGroup path.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetTagNames(string ReferenceGroup)
{
			string ErrorString = "Success";
			return localGetTagNames(ReferenceGroup, "localhost", ref ErrorString, "", false);
		}

		[Description("The GetTagNames Function returns a list of Tags in the specified ReferenceGroup path.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetTagNames(string ReferenceGroup, string NetworkNode)
{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			string ErrorString = "Success";
			return localGetTagNames(ReferenceGroup, NetworkNode, ref ErrorString, "", false);
		}

		[Description("The GetTagNames Function returns a list of Tags in the specified ReferenceGroup path.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString)
{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}

			return localGetTagNames(ReferenceGroup, NetworkNode, ref ErrorString, "", false);
		}

		[Description("The GetTagNames Function returns a list of Tags in the specified ReferenceGroup path.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}

			return localGetTagNames(ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName, false);
		}

		[Description("The GetAllTagNames Function returns a list of all of the Tags from the specified ReferenceGroup path and all tags in all sub groups within the Reference Group.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup and all tags within the sub groups of the Reference Group.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetAllTagNames()
{
			string ErrorString = "Success";
			return localGetTagNames("", "localhost", ref ErrorString, "", true);
		}

		[Description("The GetAllTagNames Function returns a list of all of the Tags from the specified ReferenceGroup path and all tags in all sub groups within the Reference Group.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup and all tags within the sub groups of the Reference Group.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetAllTagNames(string ReferenceGroup)
{
			string ErrorString = "Success";
			return localGetTagNames(ReferenceGroup, "localhost", ref ErrorString, "", true);
		}

		[Description("The GetAllTagNames Function returns a list of all of the Tags from the specified ReferenceGroup path and all tags in all sub groups within the Reference Group.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup and all tags within the sub groups of the Reference Group.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetAllTagNames(string ReferenceGroup, string NetworkNode)
{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			string ErrorString = "Success";
			return localGetTagNames(ReferenceGroup, NetworkNode, ref ErrorString, "", true);
		}

		[Description("The GetAllTagNames Function returns a list of all of the Tags from the specified ReferenceGroup path and all tags in all sub groups within the Reference Group.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup and all tags within the sub groups of the Reference Group.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetAllTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString)
{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}

			return localGetTagNames(ReferenceGroup, NetworkNode, ref ErrorString, "", true);
		}

		[Description("The GetAllTagNames Function returns a list of all of the Tags from the specified ReferenceGroup path and all tags in all sub groups within the Reference Group.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup and all tags within the sub groups of the Reference Group.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
public string[] GetAllTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}

			return localGetTagNames(ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName, true);
		}

/// <summary>
/// Shared by both the GetTagNames and GetAllTagNames families, with the last parameter selecting
/// recursion. The structure matches localGetAllAlarmGroups, except that protobuf replies from 311
/// on are unpacked before being deserialized.
/// </summary>
private string[] localGetTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName, bool GetAllTagNames)
{
			var arrNames = new string[0];

			string[] arrRet = null;

			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			IOPCWCF objOpcWCF = null;
			ErrorString = "Success";
			// Starts false and takes the caller's flag only from version 173 on. For example,
			// GetAllTagNames() against version 150 skips protobuf (which needs 300) and sends the
			// legacy request with argument version 1 and a null flag, so only the group's own tags
			// come back.
			bool bGetAllTagNames = false;

			try
			{
				objOpcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

				if (m_LastWelreZoVersion >= 173)
				{
					bGetAllTagNames = GetAllTagNames;
				}

				// The same 128 minimum and three-way format choice as the alarm-group request.
				if (m_LastWelreZoVersion >= 128)
				{
					if (m_LastWelreZoVersion >= 300 && objOpcWCF.UseProtobuf())
					{
						var ms = new MemoryStream();
						// This message carries the same credential fields as the alarm-group
						// message, plus the group path and the recursion flag. Credentials are
						// filled in by the same version rules.
						Get_Tag_Names packet2 = new Get_Tag_Names();
						packet2.Version = 1;

						if (m_LastWelreZoVersion < 311)
						{
							packet2.UserName = theUser();
							packet2.EncryptedPassword = theEncryptedPassword();
						}
						else
						{
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								packet2.UserName = "";
								packet2.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
						}

						packet2.ReferenceGroup = ReferenceGroup;
						packet2.GetAllTagNames = bGetAllTagNames;

						Serializer.Serialize((Stream)ms, packet2);
						byte[] aUserPass = ms.ToArray();

						var msPacket = new MemoryStream();
						FENREVELPacket packet = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							packet.Version = 2;
							packet.LDCMode = 1;
							packet.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							packet.Version = 1;
						}

						// Command 48 marks the tag-name request.
						packet.CommandNumber = 48;
						packet.DataAsBytes = aUserPass;

						Serializer.Serialize((Stream)msPacket, packet);
						byte[] aPacket = msPacket.ToArray();
						// The raw reply is kept aside because, from 311 on, it must be unpacked
						// before it can be deserialized.
						byte[] aResult = objOpcWCF.SecureFENREVELProtobuf(aPacket, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

						bool bAlreadyChanged = false;

						// From 311 on, the reply goes through ABFunctions.ConfigUnPack. The
						// instance ID is the computed ABFunctions value when a remote host is
						// named, and the connection's BaseInstanceID otherwise.
						if (m_LastWelreZoVersion >= 311)
						{
							string instanceID = "";

							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
							else
							{
								instanceID = objOpcWCF.BaseInstanceID();
							}

							// An unpack failure is turned into the reply {"Error","Invalid
							// security access."} instead of reaching the outer catch. The version
							// and cached connection are therefore kept, and the status check below
							// reports that text through ErrorString.
							try
							{
								aResult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, aResult);
							}
							catch (Exception)
							{
								arrRet = new string[2];
								arrRet[0] = "Error";
								arrRet[1] = "Invalid security access.";
								bAlreadyChanged = true;
							}
						}

						// Skipped once the unpack failure has already produced a reply; otherwise
						// it deserializes either the unpacked bytes or, below 311, the raw bytes.
						if (!bAlreadyChanged)
						{
							arrRet = Serializer.Deserialize<string[]>(new MemoryStream(aResult));
						}
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// For recursive requests, the argument array uses version 2 and carries
						// the flag. Otherwise it uses version 1 with null in the flag slot, so
						// older services see no recursion value.
						if (bGetAllTagNames)
						{
							arrRet = (string[])ClassByteConvert.FromByte(objOpcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetTagNames", new object[] { 2, theUser(), theEncryptedPassword(), ReferenceGroup, bGetAllTagNames } })));
						}
						else
						{
							arrRet = (string[])ClassByteConvert.FromByte(objOpcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetTagNames", new object[] { 1, theUser(), theEncryptedPassword(), ReferenceGroup, null } })));
						}
					}
					else
					{
						// The same split as the routed form, sent without the host-routing prefix.
						if (bGetAllTagNames)
						{
							arrRet = (string[])ClassByteConvert.FromByte(objOpcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetTagNames", new object[] { 2, theUser(), theEncryptedPassword(), ReferenceGroup, bGetAllTagNames } })));
						}
						else
						{
							arrRet = (string[])ClassByteConvert.FromByte(objOpcWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetTagNames", new object[] { 1, theUser(), theEncryptedPassword(), ReferenceGroup, null } })));
						}
					}

					// A null reply sets the error text and returns the empty array before any
					// indexing.
					if (arrRet == null)
					{
						ErrorString = "Error obtaining Tag Names";
						return arrNames;
					}

					// Same layout as alarm groups. {"Success","T1"} gives a one-element array
					// {"T1"}, and {"Success"} gives size 0, with the loop body never running. The
					// success branch falls through to the final return instead of returning here.
					if (arrRet[0] == "Success")
					{
						int iCtr = 0;

						arrNames = new string[arrRet.GetLength(0) - 2 + 1];

						for (iCtr = 1; iCtr < arrRet.GetLength(0); iCtr++)
						{
							arrNames[iCtr - 1] = arrRet[iCtr];
						}
					}
					else
					{
						// On a non-success status, the second element becomes the error text.
						ErrorString = arrRet[1];
						return arrNames;
					}
				}
				else
				{
					// Reached only when the version read after connecting is below 128.
					ErrorString = "Unable to access service";
					return arrNames;
				}

				// Reached only from the success branch, with arrNames filled in and ErrorString
				// still "Success".
				return arrNames;
			}
			catch (Exception)
			{
				// Same cleanup as the other queries: the version is reset to 0 and the cached
				// connection for this node is dropped, with any failure of Remove ignored.
				m_LastWelreZoVersion = 0;

				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}

				// As with the alarm-group call, a failure here reports an error text instead of
				// leaving "Success".
				ErrorString = "Error obtaining Tag Names";
				return arrNames;
			}
		}

		/// <summary>
		/// Forwards to localGetTagsAndProperties with localhost and no remote host. Version is
		/// passed through unchanged, and the error text stays local, so only the returned array
		/// shows the outcome.
		/// </summary>
		[Description("The GetTagsAndProperties Function returns an array of TagNames and common properties from the specified starting ReferenceGroup path.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup and all tags within the sub groups of the Reference Group.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" + "ReturnAllTags will return all tags in all sub groups within the ReferenceGroup specified.\r" +
"Version is an Integer value specifying which list of properties to return.\r" + "Version 1: TagName as String, Data Type as String, Is Trend Point as Boolean, High High Alarm Enabled as Boolean, High Alarm Enabled as Boolean, Low Alarm Enabled as Boolean, Low Low Alarm Enabled as Boolean, Digital Alarm Enabled as Boolean, ROC Alarm Enabled as Boolean.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]		
		public object[] GetTagsAndProperties(string ReferenceGroup, bool ReturnAllTags, int Version)
		{
			string ErrorString = "Success";
			return localGetTagsAndProperties(ReferenceGroup, ReturnAllTags, Version, "localhost", ref ErrorString, "");
		}

		[Description("The GetTagsAndProperties Function returns an array of TagNames and common properties from the specified starting ReferenceGroup path.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup and all tags within the sub groups of the Reference Group.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" + "ReturnAllTags will return all tags in all sub groups within the ReferenceGroup specified.\r" +
"Version is an Integer value specifying which list of properties to return.\r" + "Version 1: TagName as String, Data Type as String, Is Trend Point as Boolean, High High Alarm Enabled as Boolean, High Alarm Enabled as Boolean, Low Alarm Enabled as Boolean, Low Low Alarm Enabled as Boolean, Digital Alarm Enabled as Boolean, ROC Alarm Enabled as Boolean.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]		
		public object[] GetTagsAndProperties(string ReferenceGroup, bool ReturnAllTags, int Version, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			string ErrorString = "Success";
			return localGetTagsAndProperties(ReferenceGroup, ReturnAllTags, Version, NetworkNode, ref ErrorString, "");
		}

		[Description("The GetTagsAndProperties Function returns an array of TagNames and common properties from the specified starting ReferenceGroup path.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup and all tags within the sub groups of the Reference Group.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" + "ReturnAllTags will return all tags in all sub groups within the ReferenceGroup specified.\r" +
"Version is an Integer value specifying which list of properties to return.\r" + "Version 1: TagName as String, Data Type as String, Is Trend Point as Boolean, High High Alarm Enabled as Boolean, High Alarm Enabled as Boolean, Low Alarm Enabled as Boolean, Low Low Alarm Enabled as Boolean, Digital Alarm Enabled as Boolean, ROC Alarm Enabled as Boolean.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]		
		public object[] GetTagsAndProperties(string ReferenceGroup, bool ReturnAllTags, int Version, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}

			return localGetTagsAndProperties(ReferenceGroup, ReturnAllTags, Version, NetworkNode, ref ErrorString, "");
		}

		[Description("The GetTagsAndProperties Function returns an array of TagNames and common properties from the specified starting ReferenceGroup path.\r" + "Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of Tags in the ReferenceGroup and all tags within the sub groups of the Reference Group.\r" + "ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" + "ReturnAllTags will return all tags in all sub groups within the ReferenceGroup specified.\r" +
"Version is an Integer value specifying which list of properties to return.\r" + "Version 1: TagName as String, Data Type as String, Is Trend Point as Boolean, High High Alarm Enabled as Boolean, High Alarm Enabled as Boolean, Low Alarm Enabled as Boolean, Low Low Alarm Enabled as Boolean, Digital Alarm Enabled as Boolean, ROC Alarm Enabled as Boolean.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]		
		public object[] GetTagsAndProperties(string ReferenceGroup, bool ReturnAllTags, int Version, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}

			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}

			return localGetTagsAndProperties(ReferenceGroup, ReturnAllTags, Version, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}		
	}
}
