using System;
using System.Security;
using System.Security.Principal;
using System.Security.Cryptography;
using System.Collections.Generic;
using System.IO;
using System.ComponentModel;

#if ((NETFX_CORE == false) && (NETSTANDARD2_0 == false))
using System.Web.Http;
#endif

#if (NETFX_CORE)
using ClsEncryptString = Opc.UaFx.ClsEncryptString;
#endif
#if (NETSTANDARD2_0)
using System.Text.RegularExpressions;
#endif
using System.Linq;
using BeldaTo;

namespace BeldaTo
{
	public partial class Config
	{

		private string localSecurityUsersCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			string ReturnedString = "";
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			IOPCWCF WelreZo = null;
			ErrorString = "Success";
			try {
				WelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 128) {
					string[] returnedStringArray = null;
					if (m_LastWelreZoVersion >= 300 && WelreZo.UseProtobuf()) {
						Ver_User_Pass_Strings localSecInfo = new Ver_User_Pass_Strings();
						localSecInfo.Version = 1;
						if (m_LastWelreZoVersion < 311) {
							localSecInfo.UserName = theUser();
							localSecInfo.EncryptedPassword = theEncryptedPassword();
						} else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							localSecInfo.UserName = "";
							localSecInfo.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						localSecInfo.StringValues = CSVStrings;

												MemoryStream localSecStream = new MemoryStream();
						ProtoBuf.Serializer.Serialize(localSecStream, localSecInfo);
						byte[] localSecBytes = localSecStream.ToArray();

												MemoryStream theStream = new MemoryStream();
						FENREVELPacket PacketToSend = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							PacketToSend.Version = 2;
							PacketToSend.LDCHost = RemoteSCADAHostingName;
							PacketToSend.LDCMode = 1;
						} else {
							PacketToSend.Version = 1;
						}
						if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							PacketToSend.CommandNumber = 1147;
							localSecBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), WelreZo.BaseInstanceID(), localSecBytes);
						} else {
							PacketToSend.CommandNumber = 147;
						}

						PacketToSend.DataAsBytes = localSecBytes;

						ProtoBuf.Serializer.Serialize(theStream, PacketToSend);
						byte[] packetBytes = theStream.ToArray();

						returnedStringArray = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(WelreZo.SecureFENREVELProtobuf(packetBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					} else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
returnedStringArray = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
2,
1,
RemoteSCADAHostingName,
"",
"SecureCSVImportUsers",
new object[] {
1,
theUser(),
theEncryptedPassword(),
CSVStrings
}
})));
					} else {
returnedStringArray = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
1,
"SecureCSVImportUsers",
new object[] {
1,
theUser(),
theEncryptedPassword(),
CSVStrings
}
})));
					}
					if (returnedStringArray == null) {
						ErrorString = "Error Importing Security Users";
					} else if (returnedStringArray[0] == "Success") {
						ReturnedString = returnedStringArray[1];
					} else {
						ErrorString = returnedStringArray[1];
					}
				} else {
					ErrorString = "Security is not supported in this version of the FENREVEL Service, upgrade to the latest version for Security support";
				}
				return ReturnedString;
			} catch (Exception exc) {
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch {
				}
				ErrorString = "Error Importing Security Users" + "\r\n" + "Exception: " + exc.Message;
				return "";
			}
		}


		#region. UDP Broadcast Commands.

		[global::System.ComponentModel.Description("The SaveUDPBroadcastConfiguration Subroutine saves the current UDP Broadcast configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveUDPBroadcastConfiguration(string ConfigurationFilePath)
		{
			string ErrorString = "Success";
			localSaveUDPBroadcastConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
		}

		[global::System.ComponentModel.Description("The SaveUDPBroadcastConfiguration Subroutine saves the current UDP Broadcast configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveUDPBroadcastConfiguration(string ConfigurationFilePath, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			string ErrorString = "Success";
			localSaveUDPBroadcastConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}

		[global::System.ComponentModel.Description("The SaveUDPBroadcastConfiguration Subroutine saves the current UDP Broadcast configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveUDPBroadcastConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			localSaveUDPBroadcastConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}

		[global::System.ComponentModel.Description("The SaveUDPBroadcastConfiguration Subroutine saves the current UDP Broadcast configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void SaveUDPBroadcastConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			localSaveUDPBroadcastConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		private void localSaveUDPBroadcastConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			IOPCWCF WelreZo = null;
			ErrorString = "Success";
			try {
				WelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 128) {
					string[] returnedStringArray = null;
					if (m_LastWelreZoVersion >= 300 && WelreZo.UseProtobuf()) {
						Ver_User_Pass_String localSecInfo = new Ver_User_Pass_String();
						localSecInfo.Version = 1;
						if (m_LastWelreZoVersion < 311) {
							localSecInfo.UserName = theUser();
							localSecInfo.EncryptedPassword = theEncryptedPassword();
						} else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							localSecInfo.UserName = "";
							localSecInfo.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						localSecInfo.StringValue = ConfigurationFilePath;

												MemoryStream localSecStream = new MemoryStream();
						ProtoBuf.Serializer.Serialize(localSecStream, localSecInfo);
						byte[] localSecBytes = localSecStream.ToArray();

												MemoryStream theStream = new MemoryStream();
						FENREVELPacket PacketToSend = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							PacketToSend.Version = 2;
							PacketToSend.LDCHost = RemoteSCADAHostingName;
							PacketToSend.LDCMode = 1;
						} else {
							PacketToSend.Version = 1;
						}
						PacketToSend.CommandNumber = 82;
						PacketToSend.DataAsBytes = localSecBytes;

						ProtoBuf.Serializer.Serialize(theStream, PacketToSend);
						byte[] packetBytes = theStream.ToArray();

						returnedStringArray = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(WelreZo.SecureFENREVELProtobuf(packetBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					} else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
returnedStringArray = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
2,
1,
RemoteSCADAHostingName,
"",
"SaveUDPBroadcastConfiguration",
new object[] {
1,
theUser(),
theEncryptedPassword(),
ConfigurationFilePath
}
})));
					} else {
returnedStringArray = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
1,
"SaveUDPBroadcastConfiguration",
new object[] {
1,
theUser(),
theEncryptedPassword(),
ConfigurationFilePath
}
})));
					}
					if (returnedStringArray == null) {
						ErrorString = "Error Saving UDP Broadcast Configuration";
					} else if (returnedStringArray[0] != "Success") {
						ErrorString = returnedStringArray[1];
					}
				} else {
					ErrorString = "WCF is not supported in this version of the FENREVEL Service, upgrade to the latest version for WCF";
				}
			} catch (Exception exc) {
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch {
				}
				ErrorString = "Error Saving UDP Broadcast Configuration" + "\r\n" + "Exception: " + exc.Message;
			}
		}

		[global::System.ComponentModel.Description("The LoadUDPBroadcastConfiguration Subroutine saves the current UDP Broadcast configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadUDPBroadcastConfiguration(string ConfigurationFilePath)
		{
			string ErrorString = "Success";
			localLoadUDPBroadcastConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
		}

		[global::System.ComponentModel.Description("The LoadUDPBroadcastConfiguration Subroutine saves the current UDP Broadcast configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadUDPBroadcastConfiguration(string ConfigurationFilePath, string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			string ErrorString = "Success";
			localLoadUDPBroadcastConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}

		[global::System.ComponentModel.Description("The LoadUDPBroadcastConfiguration Subroutine saves the current UDP Broadcast configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadUDPBroadcastConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			localLoadUDPBroadcastConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
		}

		[global::System.ComponentModel.Description("The LoadUDPBroadcastConfiguration Subroutine saves the current UDP Broadcast configuration to the specified file path.\r" + "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public void LoadUDPBroadcastConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			localLoadUDPBroadcastConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		private void localLoadUDPBroadcastConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			IOPCWCF WelreZo = null;
			ErrorString = "Success";
			try {
				WelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 128) {
					string[] returnedStringArray = null;
					if (m_LastWelreZoVersion >= 300 && WelreZo.UseProtobuf()) {
						Ver_User_Pass_String localSecInfo = new Ver_User_Pass_String();
						localSecInfo.Version = 1;
						if (m_LastWelreZoVersion < 311) {
							localSecInfo.UserName = theUser();
							localSecInfo.EncryptedPassword = theEncryptedPassword();
						} else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							localSecInfo.UserName = "";
							localSecInfo.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						localSecInfo.StringValue = ConfigurationFilePath;

												MemoryStream localSecStream = new MemoryStream();
						ProtoBuf.Serializer.Serialize(localSecStream, localSecInfo);
						byte[] localSecBytes = localSecStream.ToArray();

												MemoryStream theStream = new MemoryStream();
						FENREVELPacket PacketToSend = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							PacketToSend.Version = 2;
							PacketToSend.LDCHost = RemoteSCADAHostingName;
							PacketToSend.LDCMode = 1;
						} else {
							PacketToSend.Version = 1;
						}
						PacketToSend.CommandNumber = 86;
						PacketToSend.DataAsBytes = localSecBytes;

						ProtoBuf.Serializer.Serialize(theStream, PacketToSend);
						byte[] packetBytes = theStream.ToArray();

						returnedStringArray = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(WelreZo.SecureFENREVELProtobuf(packetBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					} else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
returnedStringArray = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
2,
1,
RemoteSCADAHostingName,
"",
"LoadUDPBroadcastConfiguration",
new object[] {
1,
theUser(),
theEncryptedPassword(),
ConfigurationFilePath
}
})));
					} else {
returnedStringArray = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
1,
"LoadUDPBroadcastConfiguration",
new object[] {
1,
theUser(),
theEncryptedPassword(),
ConfigurationFilePath
}
})));
					}
					if (returnedStringArray == null) {
						ErrorString = "Error Loading UDP Broadcast Configuration";
					} else if (returnedStringArray[0] != "Success") {
						ErrorString = returnedStringArray[1];
					}
				} else {
					ErrorString = "WCF is not supported in this version of the FENREVEL Service, upgrade to the latest version for WCF";
				}
			} catch (Exception exc) {
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch {
				}
				ErrorString = "Error Loading UDP Broadcast Configuration" + "\r\n" + "Exception: " + exc.Message;
			}
		}

		// CSV

		[global::System.ComponentModel.Description("The UDPBroadcastCSVHeaderString Function returns a String of comma-separated heading to be used with the UDPBroadcastCSVExport Function.\r" + "Returns Empty String if service is not reachable.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string UDPBroadcastCSVHeaderString()
		{
			return localUDPBroadcastCSVHeaderString("localhost", "");
		}

		[global::System.ComponentModel.Description("The UDPBroadcastCSVHeaderString Function returns a String of comma-separated heading to be used with the UDPBroadcastCSVExport Function.\r" + "Returns Empty String if service is not reachable.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string UDPBroadcastCSVHeaderString(string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			return localUDPBroadcastCSVHeaderString(NetworkNode, "");
		}

		[global::System.ComponentModel.Description("The UDPBroadcastCSVHeaderString Function returns a String of comma-separated heading to be used with the UDPBroadcastCSVExport Function.\r" + "Returns Empty String if service is not reachable.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string UDPBroadcastCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			return localUDPBroadcastCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
		}

		private string localUDPBroadcastCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
		{
			string ReturnedString = null;
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			IOPCWCF WelreZo = null;
			try {
				WelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 128) {
					if (m_LastWelreZoVersion >= 300 && WelreZo.UseProtobuf()) {
						MemoryStream theStream = new MemoryStream();
						FENREVELPacket PacketToSend = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							PacketToSend.Version = 2;
							PacketToSend.LDCHost = RemoteSCADAHostingName;
							PacketToSend.LDCMode = 1;
						} else {
							PacketToSend.Version = 1;
						}
						PacketToSend.CommandNumber = 182;
						ProtoBuf.Serializer.Serialize(theStream, PacketToSend);
						byte[] packetBytes = theStream.ToArray();

						return ProtoBuf.Serializer.Deserialize<string>(new MemoryStream(WelreZo.SecureFENREVELProtobuf(packetBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
					} else {
						object[] returnedData = null;
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
returnedData = ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
2,
1,
RemoteSCADAHostingName,
"",
"SecureGetWelreZoObject",
new object[] {
1,
theUser(),
theEncryptedPassword(),
"UDPBroadcastCSVHeaderString"
}
})));
						} else {
returnedData = ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
1,
"SecureGetWelreZoObject",
new object[] {
1,
theUser(),
theEncryptedPassword(),
"UDPBroadcastCSVHeaderString"
}
})));
						}
						if (returnedData == null) {
							return "";
						} else if (Convert.ToString(returnedData[0]) == "Success") {
							ReturnedString = Convert.ToString(returnedData[1]);
							return ReturnedString;
						} else {
							return "";
						}
					}
				} else {
					return "";
				}
			} catch (Exception) {
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch {
				}
				return "";
			}
		}

		[global::System.ComponentModel.Description("The UDPBroadcastCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a UDP Broadcast Group.\r" + "This function is to be used in conjuction with the UDPBroadcastCSVHeaderString Function.\r" + "Returns Empty Array if service is not reachable.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] UDPBroadcastCSVExport()
		{
			string ErrorString = "Success";
			return localUDPBroadcastCSVExport("localhost", ref ErrorString, "");
		}

		[global::System.ComponentModel.Description("The UDPBroadcastCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a UDP Broadcast Group.\r" + "This function is to be used in conjuction with the UDPBroadcastCSVHeaderString Function.\r" + "Returns Empty Array if service is not reachable.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] UDPBroadcastCSVExport(string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			string ErrorString = "Success";
			return localUDPBroadcastCSVExport(NetworkNode, ref ErrorString, "");
		}

		[global::System.ComponentModel.Description("The UDPBroadcastCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a UDP Broadcast Group.\r" + "This function is to be used in conjuction with the UDPBroadcastCSVHeaderString Function.\r" + "Returns Empty Array if service is not reachable.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] UDPBroadcastCSVExport(string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			return localUDPBroadcastCSVExport(NetworkNode, ref ErrorString, "");
		}

		[global::System.ComponentModel.Description("The UDPBroadcastCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a UDP Broadcast Group.\r" + "This function is to be used in conjuction with the UDPBroadcastCSVHeaderString Function.\r" + "Returns Empty Array if service is not reachable.\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" + "ErrorString will be set to Success when function is successful and an error message when in error.\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] UDPBroadcastCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			if (string.IsNullOrEmpty(ErrorString)) ErrorString = "Success";
			return localUDPBroadcastCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		private string[] localUDPBroadcastCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			string[] returnedStringArray = null;
			if (string.IsNullOrEmpty(NetworkNode)) NetworkNode = "localhost";
			object[] returnedData = null;
			IOPCWCF WelreZo = null;
			string[] ReturnedString = { };

			ErrorString = "Success";
			try {
				WelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 128) {
					if (m_LastWelreZoVersion >= 300 && WelreZo.UseProtobuf()) {
						Ver_User_Pass localSecInfo = new Ver_User_Pass();
						localSecInfo.Version = 1;
						if (m_LastWelreZoVersion < 311) {
							localSecInfo.UserName = theUser();
							localSecInfo.EncryptedPassword = theEncryptedPassword();
						} else if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							localSecInfo.UserName = "";
							localSecInfo.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}

												MemoryStream localSecStream = new MemoryStream();
						ProtoBuf.Serializer.Serialize(localSecStream, localSecInfo);
						byte[] localSecBytes = localSecStream.ToArray();

												MemoryStream theStream = new MemoryStream();
						FENREVELPacket PacketToSend = new FENREVELPacket();

						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
							PacketToSend.Version = 2;
							PacketToSend.LDCHost = RemoteSCADAHostingName;
							PacketToSend.LDCMode = 1;
						} else {
							PacketToSend.Version = 1;
						}
						PacketToSend.CommandNumber = 187;
						PacketToSend.DataAsBytes = localSecBytes;

						ProtoBuf.Serializer.Serialize(theStream, PacketToSend);
						byte[] packetBytes = theStream.ToArray();

						byte[] theReturnedBytes = WelreZo.SecureFENREVELProtobuf(packetBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
						bool ErrorOccurred = false;
						string[] theStringArray = null;
						if (m_LastWelreZoVersion >= 311) {
							string instanceID = "";
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
								instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							} else {
								instanceID = WelreZo.BaseInstanceID();
							}
							try {
								theReturnedBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, theReturnedBytes);
							} catch (Exception) {
								theStringArray = new string[2] {"Error", "Invalid security access."};
								ErrorOccurred = true;
							}
						}
						if (!ErrorOccurred)	theStringArray = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(theReturnedBytes));
						if (theStringArray.Length > 0 && theStringArray[0] == "Error") {
							ErrorString = theStringArray[1];
							return ReturnedString;
						}

						return theStringArray;
					} else {
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
returnedData = ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
2,
1,
RemoteSCADAHostingName,
"",
"SecureGetWelreZoObject",
new object[] {
1,
theUser(),
theEncryptedPassword(),
"UDPBroadcastCSVExport"
}
})));
						} else {
returnedData = ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[] {
1,
"SecureGetWelreZoObject",
new object[] {
1,
theUser(),
theEncryptedPassword(),
"UDPBroadcastCSVExport"
}
})));
						}
					}
					if (returnedData == null) {
						ErrorString = "Error Exporting UDP Broadcast Groups";
					} else if (Convert.ToString(returnedData[0]) == "Success") {
						returnedStringArray = (string[])returnedData[1];
						if (returnedStringArray == null) {
							ErrorString = "Error Exporting UDP Broadcast Groups";
						}
					} else {
						ErrorString = Convert.ToString(returnedData[1]);
					}
				} else {
					ErrorString = "WCF is not supported in this version of the FENREVEL Service, upgrade to the latest version for WCF support";
				}
			} catch (Exception exc) {
				m_LastWelreZoVersion = 0;
				try {
					m_colOPCWCF.Remove(NetworkNode);
				} catch {
				}
				ErrorString = "Error Exporting UDP Broadcast Groups" + "\r\n" + "Exception: " + exc.Message;
				return ReturnedString;
			}
			return returnedStringArray ?? ReturnedString;
		}

        #endregion
    }
}
