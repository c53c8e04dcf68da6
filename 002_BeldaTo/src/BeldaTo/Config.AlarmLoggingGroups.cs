/*
 * Sends alarms and alarm logging group requests from Config to a service connection obtained
 * through GetOPCWCF, either on a named network node or through a relay host named by
 * RemoteSCADAHostingName. Each public overload fills in defaults, turning an empty node into
 * localhost, and forwards to a private local method that does the work. The local methods choose
 * one of three wire formats from m_LastWelreZoVersion and the connection's UseProtobuf answer: a
 * protobuf FENREVELPacket wrapping an inner packet, or a positional object array for a relayed or
 * a direct call. Replies are read as string arrays. On an exception the local methods zero
 * m_LastWelreZoVersion and drop the node's entry from m_colOPCWCF.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using System.ComponentModel;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using ProtoBuf;

namespace BeldaTo
{
public partial class Config
{
	#region Function - AddAlarms
	/// <summary>
	/// Sends eleven arrays of alarm fields as given, with no checks on their lengths, and reports
	/// only through ErrorString, which stays Success unless the version check, the reply or an
	/// exception replaces it. Example: a reply of {"Failed", "Unknown group"} leaves ErrorString as
	/// Unknown group.
	/// </summary>
	private void localAddAlarms(string[] AlarmIDs, string[] AlarmTypes, string[] AlarmGroups, int[] AlarmPriorities, string[] AlarmText, bool[] AlarmActive, double[] AlarmValues, DateTime[] AlarmTimeStamps, int[] AlarmTimeDelays, bool[] AcknowledgeImmediately, bool[] ForceNewAlarm, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
	{
		// Normalizing here also matters for the catch block, which removes the entry keyed by this
		// normalized name from m_colOPCWCF.
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		// Positional payload for the legacy AddAlarms call: a leading 1, then the eleven arrays in
		// parameter order. It is built up front but used only by the two non-protobuf branches;
		// entries are identified only by position, so reordering them changes their meaning.
		object[] arrData = new object[12] {
			1,
			AlarmIDs,
			AlarmTypes,
			AlarmGroups,
			AlarmPriorities,
			AlarmText,
			AlarmActive,
			AlarmValues,
			AlarmTimeStamps,
			AlarmTimeDelays,
			AcknowledgeImmediately,
			ForceNewAlarm
		};

		IOPCWCF opcWCF = null;
		// Reset on entry so a caller's earlier value never survives; only the failure paths below
		// replace it.
		ErrorString = "Success";

		try {
			// The version checks below read m_LastWelreZoVersion only after this call.
			opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
			// Below 128 nothing is sent, and the caller gets Unable to access service.
			if (m_LastWelreZoVersion >= 128) {
				string[] strResult = null;
				// Protobuf is used only when the version is at least 300 and the connection's
				// UseProtobuf returns true; otherwise the object-array formats below are used,
				// even on newer versions.
				if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf()) {
					// Inner packet filled field by field from the parameters;
					// AcknowledgeImmediately is stored as AckDirectly.
					Add_Alarms hostObject = new Add_Alarms();
					// Populate Packet
					hostObject.Version = 1;
					// Below 311 the user name and encrypted password travel inside the inner
					// packet. From 311 on they are placed there only for a cloud relay, as an
					// empty user name plus the ComputeABAsString result. For local and network
					// nodes those fields stay unset. In every case the credentials are still
					// passed as separate arguments to SecureFENREVELProtobuf.
					if (m_LastWelreZoVersion < 311) {
						hostObject.UserName = theUser();
						hostObject.EncryptedPassword = theEncryptedPassword();
					} else {
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							hostObject.UserName = "";
							hostObject.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
					}
					hostObject.AlarmIDs = AlarmIDs;
					hostObject.AlarmTypes = AlarmTypes;
					hostObject.AlarmGroups = AlarmGroups;
					hostObject.AlarmPriorities = AlarmPriorities;
					hostObject.AlarmText = AlarmText;
					hostObject.AlarmActive = AlarmActive;
					hostObject.AlarmValues = AlarmValues;
					hostObject.AlarmTimestamps = AlarmTimeStamps;
					hostObject.AlarmTimeDelays = AlarmTimeDelays;
					hostObject.AckDirectly = AcknowledgeImmediately;
					hostObject.ForceNewAlarm = ForceNewAlarm;

					// The inner packet is serialized with protobuf-net first, so its bytes can be
					// carried in the outer packet's DataAsBytes.
					MemoryStream HostMemoryStream = new MemoryStream();
					Serializer.Serialize(HostMemoryStream, hostObject);
					byte[] HostBytes = HostMemoryStream.ToArray();

					// Create FENREVEL Packet
					MemoryStream PacketMemoryStream = new MemoryStream();
					FENREVELPacket PacketFENREVEL = new FENREVELPacket();
					// A relayed packet is marked Version 2 with LDCMode 1 and carries the relay
					// host name. A direct packet is Version 1 with no host. The bool argument
					// passed to SecureFENREVELProtobuf must agree with this choice.
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
						PacketFENREVEL.Version = 2;
						PacketFENREVEL.LDCMode = 1;
						PacketFENREVEL.LDCHost = RemoteSCADAHostingName;
					}
					else {
						PacketFENREVEL.Version = 1;
					}
					// Each request in this file uses its own command number inside the same outer
					// packet shape.
					PacketFENREVEL.CommandNumber = 378;
					PacketFENREVEL.DataAsBytes = HostBytes;
					Serializer.Serialize(PacketMemoryStream, PacketFENREVEL);
					byte[] FENREVELPacketBytes = PacketMemoryStream.ToArray();

					// Sends the outer bytes with the credentials and a relay flag that is true
					// exactly when a relay host is named. The reply bytes are then deserialized as
					// a string array.
					strResult = Serializer.Deserialize<string[]>(new MemoryStream(opcWCF.SecureFENREVELProtobuf(FENREVELPacketBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
				}
				else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
					// Relayed legacy request: a leading 2 and 1, the relay host, an empty string
					// and the remote method name. These are followed by the inner arguments 1,
					// user, encrypted password, AddAlarms and arrData.
					object[] arrSend = new object[6] {
						2,
						1,
						RemoteSCADAHostingName,
						"",
						"SecureSetWelreZoObject",
						new object[5] {
							1,
							theUser(),
							theEncryptedPassword(),
							"AddAlarms",
							arrData
						}
					};
					// ClassByteConvert turns the array into bytes for SecureWelreZo. The reply
					// bytes are cast to a string array, and a reply of any other type throws into
					// the catch block.
					strResult = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(arrSend)));
				}
				else {
					// Direct legacy request: the same inner arguments as the relayed one, with
					// only a leading 1 and the method name and no host.
					object[] arrSend = new object[3] {
						1,
						"SecureSetWelreZoObject",
						new object[5] {
							1,
							theUser(),
							theEncryptedPassword(),
							"AddAlarms",
							arrData
						}
					};
					strResult = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(arrSend)));
				}

				// A null reply gets a generic message. A first entry other than Success takes its
				// error text from the second entry.
				if (strResult == null) {
					ErrorString = "Error Adding Alarms";
				}
				else if (strResult[0] != "Success") {
					ErrorString = strResult[1];
				}
			}
			else {
				ErrorString = "Unable to access service";
			}
		} catch (Exception ex) {
			// Zeroing the version makes every version check here fail until m_LastWelreZoVersion
			// is set again. The empty inner catch ignores any failure of the removal, so the error
			// text below is still set.
			m_LastWelreZoVersion = 0;
			try {
				m_colOPCWCF.Remove(NetworkNode);
			} catch {
			}
			// The message joins a fixed prefix and the exception text with a carriage return and
			// line feed.
			ErrorString = "Error Adding Alarms" + "\r\n" + "Exception: " + ex.Message;
		}
	}
	#endregion

	#region AddAlarmLoggingGroup Functions
	//** Adds a new Alarm Logging Group to the Alarm Logging System
	[Description("The AddAlarmLoggingGroup Function adds an Alarm Logging Group to the existing Alarm Logging configuration.\r" +
	"Returns -1 if service is not reachable.\r" +
	"Returns 1 if successful.\r" +
	"Returns 0 if the Group already exists or adding the Group failed.\r" +
	"Group is the name of the Group to add.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public int AddAlarmLoggingGroup(string Group)
	{
		// The shortest overload always targets localhost with no relay and discards the error
		// text, so the caller sees only the return code.
		string ErrorString = "Success";
		return localAddAlarmLoggingGroup(Group, "localhost", ref ErrorString, "");
	}

	[Description("The AddAlarmLoggingGroup Function adds an Alarm Logging Group to the existing Alarm Logging configuration.\r" +
	"Returns -1 if service is not reachable.\r" +
	"Returns 1 if successful.\r" +
	"Returns 0 if the Group already exists or adding the Group failed.\r" +
	"Group is the name of the Group to add.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public int AddAlarmLoggingGroup(string Group, string NetworkNode)
	{
		// An empty or null node means localhost here, as in every overload.
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		string ErrorString = "Success";
		return localAddAlarmLoggingGroup(Group, NetworkNode, ref ErrorString, "");
	}

	[Description("The AddAlarmLoggingGroup Function adds an Alarm Logging Group to the existing Alarm Logging configuration.\r" +
	"Returns -1 if service is not reachable.\r" +
	"Returns 1 if successful.\r" +
	"Returns 0 if the Group already exists or adding the Group failed.\r" +
	"Group is the name of the Group to add.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public int AddAlarmLoggingGroup(string Group, string NetworkNode, ref string ErrorString)
	{
		// Normalized before forwarding, although the local method repeats the same check.
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		// An empty caller string is replaced before forwarding; the local method sets it to
		// Success again on entry.
		if (string.IsNullOrEmpty(ErrorString)) {
			ErrorString = "Success";
		}
		return localAddAlarmLoggingGroup(Group, NetworkNode, ref ErrorString, "");
	}

	[Description("The AddAlarmLoggingGroup Function adds an Alarm Logging Group to the existing Alarm Logging configuration.\r" +
	"Returns -1 if service is not reachable.\r" +
	"Returns 1 if successful.\r" +
	"Returns 0 if the Group already exists or adding the Group failed.\r" +
	"Group is the name of the Group to add.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public int AddAlarmLoggingGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
	{
		// This overload is the only add overload that passes a relay host through.
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		if (string.IsNullOrEmpty(ErrorString)) {
			ErrorString = "Success";
		}
		return localAddAlarmLoggingGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
	}

	/// <summary>
	/// Returns 1 when the reply's first entry is Success. It returns 0 for a null reply or any
	/// other first entry, and -1 when the version is below 128 or an exception occurs. Example: a
	/// reply of {"Failed", "Group exists"} returns 0 with ErrorString set to Group exists.
	/// </summary>
	private int localAddAlarmLoggingGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
	{
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		IOPCWCF opcWCF = null;
		ErrorString = "Success";

		try {
			opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
			// Result stays false unless the reply says Success, so a null reply and an error reply
			// both end as 0.
			bool Result = false;
			if (m_LastWelreZoVersion >= 128) {
				string[] strResult = null;
				if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf()) {
					// Generic inner packet of version, credentials and one string; here the string
					// is the group name.
					Ver_User_Pass_String hostObject = new Ver_User_Pass_String();
					// Populate Packet
					hostObject.Version = 1;
					// Same credential rule as in localAddAlarms: below 311 the credentials are
					// always filled in, and from 311 only for a relay host.
					if (m_LastWelreZoVersion < 311) {
						hostObject.UserName = theUser();
						hostObject.EncryptedPassword = theEncryptedPassword();
					} else {
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							hostObject.UserName = "";
							hostObject.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
					}
					hostObject.StringValue = Group;

					MemoryStream HostMemoryStream = new MemoryStream();
					Serializer.Serialize(HostMemoryStream, hostObject);
					byte[] HostBytes = HostMemoryStream.ToArray();

					// Create FENREVEL Packet
					MemoryStream PacketMemoryStream = new MemoryStream();
					FENREVELPacket PacketFENREVEL = new FENREVELPacket();
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
						PacketFENREVEL.Version = 2;
						PacketFENREVEL.LDCMode = 1;
						PacketFENREVEL.LDCHost = RemoteSCADAHostingName;
					}
					else {
						PacketFENREVEL.Version = 1;
					}
					// Only the command number and the inner packet content separate this request
					// from the remove request below.
					PacketFENREVEL.CommandNumber = 232;
					PacketFENREVEL.DataAsBytes = HostBytes;
					Serializer.Serialize(PacketMemoryStream, PacketFENREVEL);
					byte[] FENREVELPacketBytes = PacketMemoryStream.ToArray();

					strResult = Serializer.Deserialize<string[]>(new MemoryStream(opcWCF.SecureFENREVELProtobuf(FENREVELPacketBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
				}
				else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
					// Relayed legacy call to SecureAddAlarmDB with inner arguments 1, user,
					// encrypted password and the group name.
					object[] arrSend = new object[6] {
						2,
						1,
						RemoteSCADAHostingName,
						"",
						"SecureAddAlarmDB",
						new object[4] {
							1,
							theUser(),
							theEncryptedPassword(),
							Group
						}
					};
					strResult = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(arrSend)));
				}
				else {
					object[] arrSend = new object[3] {
						1,
						"SecureAddAlarmDB",
						new object[4] {
							1,
							theUser(),
							theEncryptedPassword(),
							Group
						}
					};
					strResult = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(arrSend)));
				}

				// ErrorString keeps Success only in the branch that sets Result.
				if (strResult == null) {
					ErrorString = "Error Adding Alarm Logging Group";
				}
				else if (strResult[0] == "Success") {
					Result = true;
				}
				else {
					ErrorString = strResult[1];
				}
			}
			else {
				ErrorString = "Unable to access service";
				// Returns early, so -1 is kept apart from the 0 that an answered but failed
				// request gives.
				return -1;
			}
			// Reached only after a reply was handled, so 0 means the service answered with failure
			// or with nothing, not that it was unreachable.
			if (Result) {
				return 1;
			}
			else {
				return 0;
			}
		} catch (Exception ex) {
			// An exception returns -1, the same code as an unreachable service, with the exception
			// text in ErrorString.
			m_LastWelreZoVersion = 0;
			try {
				m_colOPCWCF.Remove(NetworkNode);
			} catch {
			}
			ErrorString = "Error Adding Alarm Logging Group" + "\r\n" + "Exception: " + ex.Message;
			return -1;
		}
	}
	#endregion

	#region RemoveAlarmLoggingGroup Functions
	//** Removes an Alarm Logging Group from the Alarm Logging System
	[Description("The RemoveAlarmLoggingGroup Function removes an Alarm Logging Group from the existing Alarm Logging configuration.\r" +
	"Returns -1 if service is not reachable.\r" +
	"Returns 1 if successful.\r" +
	"Returns 0 if the Group does not exist or removing the Group failed.\r" +
	"Group is the name of the Group to remove.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public int RemoveAlarmLoggingGroup(string Group)
	{
		// Targets localhost with no relay and discards the error text.
		string ErrorString = "Success";
		return localRemoveAlarmLoggingGroup(Group, "localhost", ref ErrorString, "");
	}

	[Description("The RemoveAlarmLoggingGroup Function removes an Alarm Logging Group from the existing Alarm Logging configuration.\r" +
	"Returns -1 if service is not reachable.\r" +
	"Returns 1 if successful.\r" +
	"Returns 0 if the Group does not exist or removing the Group failed.\r" +
	"Group is the name of the Group to remove.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public int RemoveAlarmLoggingGroup(string Group, string NetworkNode)
	{
		// An empty or null node means localhost.
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		string ErrorString = "Success";
		return localRemoveAlarmLoggingGroup(Group, NetworkNode, ref ErrorString, "");
	}

	[Description("The RemoveAlarmLoggingGroup Function removes an Alarm Logging Group from the existing Alarm Logging configuration.\r" +
	"Returns -1 if service is not reachable.\r" +
	"Returns 1 if successful.\r" +
	"Returns 0 if the Group does not exist or removing the Group failed.\r" +
	"Group is the name of the Group to remove.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public int RemoveAlarmLoggingGroup(string Group, string NetworkNode, ref string ErrorString)
	{
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		// An empty caller string is replaced before forwarding; the local method sets it to
		// Success again on entry.
		if (string.IsNullOrEmpty(ErrorString)) {
			ErrorString = "Success";
		}
		return localRemoveAlarmLoggingGroup(Group, NetworkNode, ref ErrorString, "");
	}

	[Description("The RemoveAlarmLoggingGroup Function removes an Alarm Logging Group from the existing Alarm Logging configuration.\r" +
	"Returns -1 if service is not reachable.\r" +
	"Returns 1 if successful.\r" +
	"Returns 0 if the Group does not exist or removing the Group failed.\r" +
	"Group is the name of the Group to remove.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public int RemoveAlarmLoggingGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
	{
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		if (string.IsNullOrEmpty(ErrorString)) {
			ErrorString = "Success";
		}
		return localRemoveAlarmLoggingGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
	}

	/// <summary>
	/// Mirrors localAddAlarmLoggingGroup with a different command number and remote method name. It
	/// returns 1 on Success, 0 for a null or failed reply, and -1 when the version is below 128 or
	/// on an exception.
	/// </summary>
	private int localRemoveAlarmLoggingGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
	{
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		IOPCWCF opcWCF = null;
		ErrorString = "Success";

		try {
			opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
			bool Result = false;
			if (m_LastWelreZoVersion >= 128) {
				string[] strResult = null;
				// Same protobuf gate as the add path: at least version 300 and a true UseProtobuf.
				if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf()) {
					// Create Host Packet
					MemoryStream HostMemoryStream = new MemoryStream();
					// The host stream is created before the packet here, unlike the add path; the
					// serialized bytes are the same either way.
					Ver_User_Pass_String hostObject = new Ver_User_Pass_String();
					// Populate Packet
					hostObject.Version = 1;
					// Credentials go in the inner packet below 311, and from 311 only for a relay
					// host, as an empty user name plus the ComputeABAsString result.
					if (m_LastWelreZoVersion < 311) {
						hostObject.UserName = theUser();
						hostObject.EncryptedPassword = theEncryptedPassword();
					} else {
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							hostObject.UserName = "";
							hostObject.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
					}
					hostObject.StringValue = Group;
					Serializer.Serialize(HostMemoryStream, hostObject);
					byte[] HostBytes = HostMemoryStream.ToArray();

					// Create FENREVEL Packet
					MemoryStream PacketMemoryStream = new MemoryStream();
					FENREVELPacket PacketFENREVEL = new FENREVELPacket();
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
						PacketFENREVEL.Version = 2;
						PacketFENREVEL.LDCMode = 1;
						PacketFENREVEL.LDCHost = RemoteSCADAHostingName;
					}
					else {
						PacketFENREVEL.Version = 1;
					}
					// Differs from the add request only in this command number.
					PacketFENREVEL.CommandNumber = 233;
					PacketFENREVEL.DataAsBytes = HostBytes;
					Serializer.Serialize(PacketMemoryStream, PacketFENREVEL);
					byte[] FENREVELPacketBytes = PacketMemoryStream.ToArray();

					strResult = Serializer.Deserialize<string[]>(new MemoryStream(opcWCF.SecureFENREVELProtobuf(FENREVELPacketBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
				}
				else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
					// Relayed legacy call to SecureRemoveAlarmDB with inner arguments 1, user,
					// encrypted password and the group name.
					object[] arrSend = new object[6] {
						2,
						1,
						RemoteSCADAHostingName,
						"",
						"SecureRemoveAlarmDB",
						new object[4] {
							1,
							theUser(),
							theEncryptedPassword(),
							Group
						}
					};
					strResult = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(arrSend)));
				}
				else {
					object[] arrSend = new object[3] {
						1,
						"SecureRemoveAlarmDB",
						new object[4] {
							1,
							theUser(),
							theEncryptedPassword(),
							Group
						}
					};
					strResult = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(arrSend)));
				}

				// A null reply keeps Result false, so the method returns 0 with a generic message.
				if (strResult == null) {
					ErrorString = "Error Removing Alarm Logging Group";
				}
				else if (strResult[0] == "Success") {
					Result = true;
				}
				else {
					ErrorString = strResult[1];
				}
			}
			else {
				// Below version 128 nothing is sent, and -1 is returned.
				ErrorString = "Unable to access service";
				return -1;
			}
			if (Result) {
				return 1;
			}
			else {
				return 0;
			}
		} catch (Exception ex) {
			// Clears the version and the node's entry, then reports -1 with the exception text.
			m_LastWelreZoVersion = 0;
			try {
				m_colOPCWCF.Remove(NetworkNode);
			} catch {
			}
			ErrorString = "Error Removing Alarm Logging Group" + "\r\n" + "Exception: " + ex.Message;
			return -1;
		}
	}
	#endregion

	#region GetAlarmLoggingParameterStrings Functions
	//** Returns an array of Strings containing Alarm Logging parameter types for all Alarm Logging Groups.
	[Description("The GetAlarmLoggingParameterStrings Function returns an array of Strings containing all property types available for each Alarm Logging Group.\r" +
	"Returns Empty String Array if service is not reachable.\r" +
	"Returns a String Array of property types for all possible Parameters for a Data Logging Group.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public string[] GetAlarmLoggingParameterStrings()
	{
		// Targets localhost with no relay.
		return localGetAlarmLoggingParameterStrings("localhost", "");
	}

	[Description("The GetAlarmLoggingParameterStrings Function returns an array of Strings containing all property types available for each Alarm Logging Group.\r" +
	"Returns Empty String Array if service is not reachable.\r" +
	"Returns a String Array of property types for all possible Parameters for a Data Logging Group.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public string[] GetAlarmLoggingParameterStrings(string NetworkNode)
	{
		// An empty or null node means localhost.
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		return localGetAlarmLoggingParameterStrings(NetworkNode, "");
	}

	[Description("The GetAlarmLoggingParameterStrings Function returns an array of Strings containing all property types available for each Alarm Logging Group.\r" +
	"Returns Empty String Array if service is not reachable.\r" +
	"Returns a String Array of property types for all possible Parameters for a Data Logging Group.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public string[] GetAlarmLoggingParameterStrings(string NetworkNode, string RemoteSCADAHostingName)
	{
		// Only this overload passes a relay host through.
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		return localGetAlarmLoggingParameterStrings(NetworkNode, RemoteSCADAHostingName);
	}

	/// <summary>
	/// Returns the reply array as received, or an empty array, never null: an empty array comes
	/// back for a null connection, a null reply or an exception. Unlike the group methods there is
	/// no check for version 128 and no error text.
	/// </summary>
	private string[] localGetAlarmLoggingParameterStrings(string NetworkNode, string RemoteSCADAHostingName)
	{
		// Pre-built empty result shared by the null-reply and exception paths.
		string[] arrResult = new string[0];
		string[] strResult = null;
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}

		IOPCWCF opcWCF = null;

		try {
			opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
			// A null connection skips the request entirely, leaving strResult null so the empty
			// array is returned.
			if (opcWCF != null) {
				// The protobuf gate is the same as in the other methods: at least version 300 and
				// a true UseProtobuf.
				if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf()) {
					// Create FENREVEL Packet
					MemoryStream PacketMemoryStream = new MemoryStream();
					FENREVELPacket PacketFENREVEL = new FENREVELPacket();
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
						PacketFENREVEL.Version = 2;
						PacketFENREVEL.LDCMode = 1;
						PacketFENREVEL.LDCHost = RemoteSCADAHostingName;
					}
					else {
						PacketFENREVEL.Version = 1;
					}
					// This request carries no inner packet and no credentials in the packet.
					// DataAsBytes is left unset, and the credentials go only as arguments to
					// SecureFENREVELProtobuf.
					PacketFENREVEL.CommandNumber = 238;
					Serializer.Serialize(PacketMemoryStream, PacketFENREVEL);
					byte[] FENREVELPacketBytes = PacketMemoryStream.ToArray();

					strResult = Serializer.Deserialize<string[]>(new MemoryStream(opcWCF.SecureFENREVELProtobuf(FENREVELPacketBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
				}
				else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
					// Legacy requests name GetAlarmDB_ParameterType_Strings and pass only a single
					// 1 as inner arguments, with no user name or password.
					object[] arrSend = new object[6] {
						2,
						1,
						RemoteSCADAHostingName,
						"",
						"GetAlarmDB_ParameterType_Strings",
						new object[1] {
							1
						}
					};
					// The reply is cast to a string array; a reply of another type throws and ends
					// in the empty array.
					strResult = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(arrSend)));
				}
				else {
					object[] arrSend = new object[3] {
						1,
						"GetAlarmDB_ParameterType_Strings",
						new object[1] {
							1
						}
					};
					strResult = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(arrSend)));
				}
			}

			// No check of the first entry is made; whatever array the service returns is handed
			// back as the list of parameter strings.
			if (strResult == null) {
				return arrResult;
			}
			else {
				return strResult;
			}
		} catch (Exception) {
			// Failure is visible to the caller only as an empty array, while the version and the
			// node's entry are cleared as in the other methods.
			m_LastWelreZoVersion = 0;
			try {
				m_colOPCWCF.Remove(NetworkNode);
			} catch {
			}
			return arrResult;
		}
	}
	#endregion

	#region Function - GetAlarmLogging_Parameter_Value
	[Description("The GetAlarmLogging_Parameter_Value Function returns an object value for the Alarm Logging Group and Parameter specified.\r" +
	"Returns nothing if service is not reachable.\r" +
	"Parameter is a String of the Parameter Type desired of the Alarm Logging Group.\r" +
	"Group is a String of the Alarm Logging Group desired.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public object GetAlarmLogging_Parameter_Value(string Parameter, string Group)
	{
		// Forwards with localhost and no relay; the error string is local, so the caller never
		// sees it.
		string ErrorString = "Success";
		return localGetAlarmLogging_Parameter_Value(Parameter, Group, "localhost", ref ErrorString, "");
	}

	[Description("The GetAlarmLogging_Parameter_Value Function returns an object value for the Alarm Logging Group and Parameter specified.\r" +
	"Returns nothing if service is not reachable.\r" +
	"Parameter is a String of the Parameter Type desired of the Alarm Logging Group.\r" +
	"Group is a String of the Alarm Logging Group desired.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public object GetAlarmLogging_Parameter_Value(string Parameter, string Group, string NetworkNode)
	{
		// An empty or null node means localhost.
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		string ErrorString = "Success";
		return localGetAlarmLogging_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, "");
	}

	[Description("The GetAlarmLogging_Parameter_Value Function returns an object value for the Alarm Logging Group and Parameter specified.\r" +
	"Returns nothing if service is not reachable.\r" +
	"Parameter is a String of the Parameter Type desired of the Alarm Logging Group.\r" +
	"Group is a String of the Alarm Logging Group desired.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public object GetAlarmLogging_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString)
	{
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		// An empty caller string is replaced before forwarding.
		if (string.IsNullOrEmpty(ErrorString)) {
			ErrorString = "Success";
		}
		return localGetAlarmLogging_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, "");
	}

	[Description("The GetAlarmLogging_Parameter_Value Function returns an object value for the Alarm Logging Group and Parameter specified.\r" +
	"Returns nothing if service is not reachable.\r" +
	"Parameter is a String of the Parameter Type desired of the Alarm Logging Group.\r" +
	"Group is a String of the Alarm Logging Group desired.\r" +
	"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
	"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
	"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
	public object GetAlarmLogging_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
	{
		// Normalizes the node and error string, then forwards all arguments, including the relay
		// host, unchanged.
		if (string.IsNullOrEmpty(NetworkNode)) {
			NetworkNode = "localhost";
		}
		if (string.IsNullOrEmpty(ErrorString)) {
			ErrorString = "Success";
		}
		return localGetAlarmLogging_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
	}
	#endregion
}
}
