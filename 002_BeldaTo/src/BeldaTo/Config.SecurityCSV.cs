/*
 * Exports and imports a FENREVEL service's security configuration (security groups and security
 * users) as arrays of comma-separated strings. Each public overload first fills in defaults: an
 * empty node becomes OPCModule.csLOCALHOST and an empty ErrorString becomes csSUCCESS. It then
 * hands off to a private local* worker. The group export, user export and group import workers
 * each get a proxy from GetOPCWCF and choose a protocol from m_LastWelreZoVersion: protobuf
 * packets through SecureFENREVELProtobuf for newer services, or an object array through
 * SecureWelreZo for older ones. They turn the reply into a result plus an ErrorString message, and
 * on any exception they clear m_LastWelreZoVersion and drop the node's entry from m_colOPCWCF.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Principal;
using ProtoBuf;
namespace BeldaTo
{
	public partial class Config
	{
		//Instanced functions
		[Description("The SecurityCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Security Group." + "\r" + "This function is to be used in conjuction with the SecurityCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] SecurityCSVExport(string NetworkNode)
		{
			// Local-only overload with no Live Data Cloud host; ErrorString is a throwaway local,
			// so the caller sees a failure only as an empty array.
			string RemoteSCADAHostingName = string.Empty;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			string ErrorString = OPCModule.csSUCCESS;
			return localSecurityCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// Reports the outcome through ErrorString. The worker resets ErrorString to csSUCCESS
		/// before doing anything, so the value passed in is never read back.
		/// </summary>
		[Description("The SecurityCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Security Group." + "\r" + "This function is to be used in conjuction with the SecurityCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] SecurityCSVExport(string NetworkNode, ref string ErrorString)
		{
			string RemoteSCADAHostingName = string.Empty;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = OPCModule.csSUCCESS;
			}
			return localSecurityCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Full overload. A non-empty RemoteSCADAHostingName asks for Live Data Cloud delegation,
		/// which on the protobuf protocol produces an error reply rather than data.
		/// </summary>
		[Description("The SecurityCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Security Group." + "\r" + "This function is to be used in conjuction with the SecurityCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] SecurityCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = OPCModule.csSUCCESS;
			}
			return localSecurityCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// Returns the group CSV lines, or on any failure the zero-length array created below with
		/// the reason in ErrorString. The two protocols build the result differently: the protobuf
		/// reply keeps its length and gets the header from localSecurityCSVHeaderString in slot 0,
		/// while an older-protocol reply of {csSUCCESS, "a", "b"} becomes {"a", "b"}.
		/// </summary>
		private string[] localSecurityCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Zero-length fallback, returned whenever CSVExport stays null or an exception is
			// caught, so callers never receive null.
			string[] localSecurityCSVExport = new string[0];
			string[] CSVExport = null;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			IOPCWCF oIOPCWCF = null;
			// Reset here, so whatever the overloads put in ErrorString is replaced; only the error
			// branches below change it again.
			ErrorString = OPCModule.csSUCCESS;
			try
			{
				// The version checks below read m_LastWelreZoVersion only after this call has
				// returned the proxy.
				oIOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

				// Services reporting a version below 128 are refused, and the matching else branch
				// sets the unsupported-version message.
				if (m_LastWelreZoVersion >= 128)
				{
					// Reply in the status-first layout: slot 0 holds csSUCCESS or csERROR, and on
					// error slot 1 holds the message. Every branch below either fills it in that
					// layout, leaves it null, or returns early.
					string[] VarPassValue = null;
					// The protobuf protocol needs both a service version of 300 or more and
					// UseProtobuf() on the proxy; otherwise the older SecureWelreZo object-array
					// call is used.
					if (m_LastWelreZoVersion >= 300 && oIOPCWCF.UseProtobuf())
					{
						// Inner request message. Its StringValue is left empty, so it carries only
						// its version and, for older services, the credentials.
						Ver_User_Pass_String theProtobufStringString = new Ver_User_Pass_String();
						theProtobufStringString.Version = 1;
						// Protobuf group export is done only without a Live Data Cloud host; with
						// one, the else branch builds an error reply instead.
						if (string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							// Below version 311 the credentials travel inside the inner message.
							// From 311 on they are left out and are used instead to unpack the
							// reply.
							if (m_LastWelreZoVersion < 311)
							{
								theProtobufStringString.UserName = theUser();
								theProtobufStringString.EncryptedPassword = theEncryptedPassword();
							}
							theProtobufStringString.StringValue = "";
							MemoryStream theProtobufStringStringStream = new MemoryStream();
							Serializer.Serialize(theProtobufStringStringStream, theProtobufStringString);
							byte[] theProtobufStringStringByteArray = theProtobufStringStringStream.ToArray();

							MemoryStream theProtobufFENREVELPacketStream = new MemoryStream();
							// Outer envelope: the serialized inner message goes in DataAsBytes,
							// and CommandNumber selects the operation on the service.
							FENREVELPacket theProtobufFENREVELPacket = new FENREVELPacket();
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								theProtobufFENREVELPacket.Version = 2;
								// Live Data Cloud
								theProtobufFENREVELPacket.LDCMode = 1;
								// Delegation
								theProtobufFENREVELPacket.LDCHost = RemoteSCADAHostingName;
							}
							else
							{
								theProtobufFENREVELPacket.Version = 1;
							}
							// Command number for the group export; the user export in this file
							// sends 146, and the import sends 115 or 1115.
							theProtobufFENREVELPacket.CommandNumber = 113;
							theProtobufFENREVELPacket.DataAsBytes = theProtobufStringStringByteArray;
							Serializer.Serialize(theProtobufFENREVELPacketStream, theProtobufFENREVELPacket);
							byte[] theSerializedArray = theProtobufFENREVELPacketStream.ToArray();
							// Credentials are also passed to the transport call in every version;
							// the last argument flags a Live Data Cloud delegated request.
							byte[] theEncodedReply = oIOPCWCF.SecureFENREVELProtobuf(theSerializedArray, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

							// Set when unpacking fails, so the error reply built in the catch is
							// not overwritten by deserializing bytes that were never unpacked.
							bool boolSkipResultProcessing = false;
							// From version 311 the reply arrives packed. ConfigUnPack reverses it
							// using a value computed from the user and encrypted password,
							// together with the instance ID.
							if (m_LastWelreZoVersion >= 311)
							{
								// Second key input to ConfigUnPack, taken from the proxy's
								// BaseInstanceID on this local path.
								string instanceID = "";
								if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
								{
									instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
								}
								else
								{
									instanceID = oIOPCWCF.BaseInstanceID();
								}
								try
								{
									theEncodedReply = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, theEncodedReply);
								}
								catch (Exception)
								{
									// Any exception from ConfigUnPack is reported as "Network
									// Error" in the status-first layout, and the final status
									// check copies the same text into ErrorString again.
									VarPassValue = new string[2];
									VarPassValue[0] = OPCModule.csERROR;
									VarPassValue[1] = "Network Error";
									ErrorString = "Network Error";
									boolSkipResultProcessing = true;
								}
							}
							if (!boolSkipResultProcessing)
							{
								// If the bytes are not a valid CSV_DB_With_Fields_Export message,
								// the exception reaches the outer catch.
								CSV_DB_With_Fields_Export theProtobufResult = Serializer.Deserialize<CSV_DB_With_Fields_Export>(new MemoryStream(theEncodedReply));
								if (theProtobufResult.Success)
								{
									// Only the first entry of CSVDBFields is used. If Success is
									// true but CSVDBFields is null or empty, nothing is assigned,
									// VarPassValue stays null and ErrorString becomes "Error
									// Exporting Security Groups".
									int i = 0;
									if ((theProtobufResult.CSVDBFields != null))
									{
										int g = 0;
										if (i < theProtobufResult.CSVDBFields.Length)
										{
											VarPassValue = theProtobufResult.CSVDBFields[i].CSVStrings;
											// Same length as the returned strings: slot 0 is
											// overwritten by the header line and slots 1 onward
											// are copied as they are. For example, three returned
											// strings give {header, row1, row2}.
											CSVExport = new string[((VarPassValue.GetLength(0)))];
											// Header comes from localSecurityCSVHeaderString with
											// the same node and host, so the columns match what
											// SecurityCSVHeaderString reports.
											CSVExport[0] = localSecurityCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
											for (g = 1; g < VarPassValue.GetLength(0); g++)
											{
												CSVExport[g] = VarPassValue[g];
											}
											if (CSVExport == null)
											{
												return (localSecurityCSVExport);
											}
											// A successful protobuf export returns here and skips
											// the status-first handling below, whose copy would
											// drop slot 0.
											return CSVExport;
										}
									}
								}
								else
								{
									// A failed reply is converted to the status-first layout, so
									// the shared check below moves the service's message into
									// ErrorString.
									VarPassValue = new string[2];
									VarPassValue[0] = OPCModule.csERROR;
									VarPassValue[1] = theProtobufResult.ErrorString;
									ErrorString = theProtobufResult.ErrorString;
								}
							}

						}
						else
						{
							// ErrorString is not set here directly; the shared check below reads
							// this message from slot 1.
							VarPassValue = new string[2];
							VarPassValue[0] = OPCModule.csERROR;
							VarPassValue[1] = "Security export is not supported over Live Data Cloud";
						}
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// Older protocol through Live Data Cloud: a six-element array of packet
						// version 2, the LDCDelegation mode, the target host, an empty field, the
						// remote method name and its argument array. It is serialized with
						// ClassByteConvert, and the reply is converted back and cast to string[].
						VarPassValue = (string[])(ClassByteConvert.FromByte(oIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[6]
						{
							2,
							(int)OPCModule.SensorPacketMode.LDCDelegation,
							RemoteSCADAHostingName,
							"",
							"SecureGetCSVSecurityStrings",
							new object[3] { 1, theUser(), theEncryptedPassword() }
						}))));
					}
					else
					{
						// Older protocol to the node itself: packet version 1, the method name and
						// the argument array {1, user, encrypted password}.
						VarPassValue = (string[])(ClassByteConvert.FromByte(oIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[3] { 1, "SecureGetCSVSecurityStrings", new object[3] { 1, theUser(), theEncryptedPassword() } }))));
					}
					// A null reply, as opposed to an error array, gets a generic message.
					if (VarPassValue == null)
					{
						ErrorString = "Error Exporting Security Groups";
					}
					else if (Convert.ToString(VarPassValue[0]) == OPCModule.csSUCCESS)
					{
						// Drops the status element: a reply of n strings gives n - 1 lines. For
						// example, {csSUCCESS, "a", "b"} gives {"a", "b"}.
						CSVExport = new string[((VarPassValue.GetLength(0)) - 2 + 1)];
						int i = 0;
						uint g = 0;
						i = 1;
						// The uint bound is never reached. The break ends the loop once i passes
						// the last reply index, and g - 1 always equals i - 1 as the copy target.
						for (g = 1; g <= uint.MaxValue; g++)
						{
							if (i < VarPassValue.GetLength(0))
							{
								CSVExport[Convert.ToInt32(g - 1)] = VarPassValue[i];
							}
							else
							{
								break;
							}
							i += 1;
						}
					}
					else
					{
						// Error reply: slot 1 carries the service's message.
						ErrorString = Convert.ToString(VarPassValue[1]);
					}
				}
				else
				{
					ErrorString = "Security is not supported in this version of the FENREVEL Service, upgrade to the latest version for Security support";
				}
			}
			catch (Exception ex)
			{
				// Clears the stored service version and removes this node's entry from
				// m_colOPCWCF. Any failure in Remove is ignored, so the error message below is
				// still set.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error Exporting Security Groups" + "\r\n" + "Exception: " + ex.Message;
				// Failures come back as an empty array plus ErrorString, never as a thrown
				// exception.
				return localSecurityCSVExport;
			}

			// Reached when no branch returned early. A null CSVExport here means an error was
			// recorded in ErrorString.
			if (CSVExport == null)
			{
				return (localSecurityCSVExport);
			}
			return CSVExport;
		}

		/// <summary>
		/// Parameterless overload: always targets OPCModule.csLOCALHOST with no Live Data Cloud
		/// host and discards ErrorString.
		/// </summary>
		[Description("The SecurityUsersCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Security User." + "\r" + "This function is to be used in conjuction with the SecurityUsersCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] SecurityUsersCSVExport()
		{
			string RemoteSCADAHostingName = string.Empty;
			string ErrorString = OPCModule.csSUCCESS;
			return localSecurityUsersCSVExport(OPCModule.csLOCALHOST, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// Node-only overload; an empty node falls back to localhost and ErrorString is discarded.
		/// </summary>
		[Description("The SecurityUsersCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Security User." + "\r" + "This function is to be used in conjuction with the SecurityUsersCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] SecurityUsersCSVExport(string NetworkNode)
		{
			string RemoteSCADAHostingName = string.Empty;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			string ErrorString = OPCModule.csSUCCESS;
			return localSecurityUsersCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// ErrorString receives the outcome; the worker resets it before use, so the passed value
		/// only matters if the call throws before that.
		/// </summary>
		[Description("The SecurityUsersCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Security User." + "\r" + "This function is to be used in conjuction with the SecurityUsersCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] SecurityUsersCSVExport(string NetworkNode, ref string ErrorString)
		{
			string RemoteSCADAHostingName = string.Empty;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = OPCModule.csSUCCESS;
			}
			return localSecurityUsersCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Full overload; a Live Data Cloud host on the protobuf protocol yields an error reply
		/// instead of users.
		/// </summary>
		[Description("The SecurityUsersCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Security User." + "\r" + "This function is to be used in conjuction with the SecurityUsersCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] SecurityUsersCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = OPCModule.csSUCCESS;
			}
			return localSecurityUsersCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// Returns the user CSV lines with the header from localSecurityUsersCSVHeaderString in
		/// slot 0, for both protocols, unlike the group export whose older-protocol path drops slot
		/// 0. For example, {csSUCCESS, "u1", "u2"} becomes {header, "u1", "u2"}.
		/// </summary>
		private string[] localSecurityUsersCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			string[] localSecurityUsersCSVExport = new string[0];
			string[] CSVExport = null;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			IOPCWCF oIOPCWCF = null;
			ErrorString = OPCModule.csSUCCESS;
			try
			{
				oIOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

				// Same gates as the group export: versions below 128 are refused, and protobuf
				// needs version 300 or more plus UseProtobuf().
				if (m_LastWelreZoVersion >= 128)
				{
					string[] VarPassValue = null;
					if (m_LastWelreZoVersion >= 300 && oIOPCWCF.UseProtobuf())
					{
						if (string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							// Message version 2 is sent from service version 303 on, the same
							// threshold at which the reply is read as Strings_with_Encryption
							// below.
							Ver_User_Pass theProtobufStringString = new Ver_User_Pass();
							if (m_LastWelreZoVersion >= 303)
							{
								theProtobufStringString.Version = 2;
							}
							else
							{
								theProtobufStringString.Version = 1;
							}
							// Credentials are embedded only below version 311; from 311 they are
							// used to unpack the reply.
							if (m_LastWelreZoVersion < 311)
							{
								theProtobufStringString.UserName = theUser();
								theProtobufStringString.EncryptedPassword = theEncryptedPassword();
							}
							else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								theProtobufStringString.UserName = "";
								theProtobufStringString.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
							MemoryStream theProtobufStringStringStream = new MemoryStream();
							Serializer.Serialize(theProtobufStringStringStream, theProtobufStringString);
							byte[] theProtobufStringStringByteArray = theProtobufStringStringStream.ToArray();

							MemoryStream theProtobufFENREVELPacketStream = new MemoryStream();
							FENREVELPacket theProtobufFENREVELPacket = new FENREVELPacket();
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								theProtobufFENREVELPacket.Version = 2;
								// Live Data Cloud
								theProtobufFENREVELPacket.LDCMode = 1;
								// Delegation
								theProtobufFENREVELPacket.LDCHost = RemoteSCADAHostingName;
							}
							else
							{
								theProtobufFENREVELPacket.Version = 1;
							}
							// Command number for the user export.
							theProtobufFENREVELPacket.CommandNumber = 146;
							theProtobufFENREVELPacket.DataAsBytes = theProtobufStringStringByteArray;
							Serializer.Serialize(theProtobufFENREVELPacketStream, theProtobufFENREVELPacket);
							byte[] theSerializedArray = theProtobufFENREVELPacketStream.ToArray();
							byte[] theEncodedReply = oIOPCWCF.SecureFENREVELProtobuf(theSerializedArray, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

							{
								// Receives the instance ID and serves as the second key input to
								// ConfigUnPack.
								string thePassword = "";
								if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
								{
									VarPassValue = new string[2];
									VarPassValue[0] = OPCModule.csERROR;
									VarPassValue[1] = "Cannot obtain users over Live Data Cloud.";
								}
								else
								{
									thePassword = oIOPCWCF.BaseInstanceID();
									try
									{
										if (m_LastWelreZoVersion >= 311)
										{
											// From version 311 the reply is unpacked before it is
											// deserialized.
											theEncodedReply = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), thePassword, theEncodedReply);
										}

										MemoryStream theProtobufDataStream = new MemoryStream(theEncodedReply);
										// From 303 the reply is a Strings_with_Encryption message
										// whose GetStrings supplies the array; older services
										// return a plain protobuf string array.
										if (m_LastWelreZoVersion >= 303)
										{
											Strings_with_Encryption theProtobufUnpackedData = Serializer.Deserialize<Strings_with_Encryption>(theProtobufDataStream);
											VarPassValue = theProtobufUnpackedData.GetStrings();
										}
										else
										{
											VarPassValue = Serializer.Deserialize<string[]>(theProtobufDataStream);
										}
									}
									catch (Exception)
									{
										// Any failure while unpacking or deserializing becomes an
										// "Invalid security access." error reply, so these errors
										// never reach the outer catch.
										VarPassValue = new string[2];
										VarPassValue[0] = OPCModule.csERROR;
										VarPassValue[1] = "Invalid security access.";
									}
								}
							}
						}
						else
						{
							// Live Data Cloud requests on the protobuf protocol end here; the
							// shared check below moves this message into ErrorString.
							VarPassValue = new string[2];
							VarPassValue[0] = OPCModule.csERROR;
							VarPassValue[1] = "Remote security access is not supported on Live Data Cloud";
						}
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// Older protocol through Live Data Cloud, with the same six-element layout
						// as the group export but calling SecureGetCSVUserStrings.
						VarPassValue = (string[])(ClassByteConvert.FromByte(oIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[6]
						{
							2,
							(int)OPCModule.SensorPacketMode.LDCDelegation,
							RemoteSCADAHostingName,
							"",
							"SecureGetCSVUserStrings",
							new object[3] { 1, theUser(), theEncryptedPassword() }
						}))));
					}
					else
					{
						// Older protocol to the node itself, with the same three-element layout as
						// the group export.
						VarPassValue = (string[])(ClassByteConvert.FromByte(oIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[3] { 1, "SecureGetCSVUserStrings", new object[3] { 1, theUser(), theEncryptedPassword() } }))));
					}
					if (VarPassValue == null)
					{
						ErrorString = "Error Exporting Security Users";
					}
					else if (Convert.ToString(VarPassValue[0]) == OPCModule.csSUCCESS)
					{
						// The header is fetched before the copy and written over the status
						// element in slot 0.
						string theCSVHeaderString = localSecurityUsersCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
						// Same length as the reply, because slot 0 is reused for the header rather
						// than dropped.
						CSVExport = new string[(VarPassValue.GetLength(0))];
						int i = 0;
						CSVExport[(int)0] = theCSVHeaderString;
						// i is an int compared with uint.MaxValue, so the bound is never hit; the
						// break ends the loop after the last reply index.
						for (i = 1; i <= uint.MaxValue; i++)
						{
							if (i < VarPassValue.GetLength(0))
							{
								CSVExport[Convert.ToInt32(i)] = VarPassValue[Convert.ToInt32(i)];
							}
							else
							{
								break;
							}
						}
					}
					else
					{
						// Error reply: slot 1 carries the message.
						ErrorString = Convert.ToString(VarPassValue[1]);
					}
				}
				else
				{
					ErrorString = "Security is not supported in this version of the FENREVEL Service, upgrade to the latest version for Security support";
				}
			}
			catch (Exception ex)
			{
				// Same recovery as the group export: the version is cleared and the node's entry
				// removed, ignoring any Remove failure.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error Exporting Security Users" + "\r\n" + "Exception: " + ex.Message;
				return localSecurityUsersCSVExport;
			}

			if (CSVExport == null)
			{
				return (localSecurityUsersCSVExport);
			}
			return CSVExport;
		}

		/// <summary>
		/// Imports to the local node with no host; the status text is returned, but ErrorString is
		/// discarded.
		/// </summary>
		[Description("The SecurityCSVImport Function is used to import comma-separated strings to the Security configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the SecurityCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Security Group Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SecurityCSVImport(string[] CSVStrings)
		{
			string RemoteSCADAHostingName = string.Empty;
			string ErrorString = OPCModule.csSUCCESS;
			return localSecurityCSVImport(CSVStrings, OPCModule.csLOCALHOST, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// An empty node falls back to localhost; ErrorString is discarded.
		/// </summary>
		[Description("The SecurityCSVImport Function is used to import comma-separated strings to the Security configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the SecurityCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Security Group Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SecurityCSVImport(string[] CSVStrings, string NetworkNode)
		{
			string RemoteSCADAHostingName = string.Empty;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			string ErrorString = OPCModule.csSUCCESS;
			return localSecurityCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// ErrorString receives the outcome, while the return value carries the service's status
		/// text.
		/// </summary>
		[Description("The SecurityCSVImport Function is used to import comma-separated strings to the Security configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the SecurityCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Security Group Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SecurityCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
		{
			string RemoteSCADAHostingName = string.Empty;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = OPCModule.csSUCCESS;
			}
			return localSecurityCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Full overload; on services of version 311 or newer a Live Data Cloud host is rejected
		/// before anything is sent.
		/// </summary>
		[Description("The SecurityCSVImport Function is used to import comma-separated strings to the Security configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the SecurityCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Security Group Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SecurityCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = OPCModule.csSUCCESS;
			}
			return localSecurityCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// Sends CSVStrings to the service and returns the status text from slot 1 of a successful
		/// reply. An unsupported version, an error reply or an exception yields an empty string,
		/// with the reason in ErrorString. A Live Data Cloud request to a 311-or-newer service
		/// instead returns the error message itself.
		/// </summary>
		private string localSecurityCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Empty status, returned unless the reply reports success.
			string localSecurityCSVImport = string.Empty;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			IOPCWCF oIOPCWCF = null;
			ErrorString = OPCModule.csSUCCESS;
			try
			{
				oIOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

				if (m_LastWelreZoVersion >= 128)
				{
					string[] VarPassValue = null;
					if (m_LastWelreZoVersion >= 300 && oIOPCWCF.UseProtobuf())
					{
						// Request message carrying the CSV lines; its Version is 1 for every
						// service version.
						CSV_Import_With_SubArrays theProtobufCSVImportWithSubArrays = new CSV_Import_With_SubArrays();
						theProtobufCSVImportWithSubArrays.Version = 1;
						// Below 311 the credentials are embedded. From 311 they are not, and Live
						// Data Cloud imports are rejected here.
						if (m_LastWelreZoVersion < 311)
						{
							theProtobufCSVImportWithSubArrays.UserName = theUser();
							theProtobufCSVImportWithSubArrays.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							ErrorString = "Remote security configuration is not supported over Live Data Cloud";
							// The message is returned as the status string as well as placed in
							// ErrorString.
							return ErrorString;
						}
						// The lines are passed unchanged; the header row is not checked here.
						theProtobufCSVImportWithSubArrays.CSVStrings = CSVStrings;
						MemoryStream theProtobufCSVImportWithSubArraysStream = new MemoryStream();
						Serializer.Serialize(theProtobufCSVImportWithSubArraysStream, theProtobufCSVImportWithSubArrays);
						byte[] theProtobufCSVImportWithSubArraysByteArray = theProtobufCSVImportWithSubArraysStream.ToArray();

						MemoryStream theProtobufFENREVELPacketStream = new MemoryStream();
						FENREVELPacket theProtobufFENREVELPacket = new FENREVELPacket();
						// The delegation envelope is reached only for services below 311, since
						// newer ones returned above when a host was given.
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							theProtobufFENREVELPacket.Version = 2;
							// Live Data Cloud
							theProtobufFENREVELPacket.LDCMode = 1;
							// Delegation
							theProtobufFENREVELPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							theProtobufFENREVELPacket.Version = 1;
						}
						// For local requests to 311 or newer, the payload is packed with
						// ConfigPack using the same key inputs the exports pass to ConfigUnPack,
						// and 1115 is sent in place of 115.
						if ((m_LastWelreZoVersion >= 311) && (string.IsNullOrEmpty(RemoteSCADAHostingName)))
						{
							theProtobufFENREVELPacket.CommandNumber = 1115;
							theProtobufCSVImportWithSubArraysByteArray = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), oIOPCWCF.BaseInstanceID(), theProtobufCSVImportWithSubArraysByteArray);
						}
						else
						{
							theProtobufFENREVELPacket.CommandNumber = 115;
						}
						theProtobufFENREVELPacket.DataAsBytes = theProtobufCSVImportWithSubArraysByteArray;
						Serializer.Serialize(theProtobufFENREVELPacketStream, theProtobufFENREVELPacket);
						byte[] theSerializedArray = theProtobufFENREVELPacketStream.ToArray();
						byte[] theEncodedReply = oIOPCWCF.SecureFENREVELProtobuf(theSerializedArray, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
						MemoryStream theProtobufStringStringStream = new MemoryStream(theEncodedReply);
						// The reply is deserialized straight into a string array without
						// unpacking, in the status-first layout: {csSUCCESS, status} or {csERROR,
						// message}.
						VarPassValue = Serializer.Deserialize<string[]>(theProtobufStringStringStream);
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// Older protocol through Live Data Cloud; the argument array adds
						// CSVStrings as a fourth element after version, user and encrypted
						// password.
						VarPassValue = (string[])(ClassByteConvert.FromByte(oIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[6]
						{
							2,
							(int)OPCModule.SensorPacketMode.LDCDelegation,
							RemoteSCADAHostingName,
							"",
							"SecureCSVImportSecurities",
							new object[4] { 1, theUser(), theEncryptedPassword(), CSVStrings }
						}))));
					}
					else
					{
						// Older protocol to the node itself, calling SecureCSVImportSecurities
						// with the same four-element argument array.
						VarPassValue = (string[])(ClassByteConvert.FromByte(oIOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[3] { 1, "SecureCSVImportSecurities", new object[4] { 1, theUser(), theEncryptedPassword(), CSVStrings } }))));
					}
					if (VarPassValue == null)
					{
						ErrorString = "Error Importing Security Groups";
					}
					else if (Convert.ToString(VarPassValue[0]) == OPCModule.csSUCCESS)
					{
						// The success status string comes from slot 1.
						localSecurityCSVImport = Convert.ToString(VarPassValue[1]);
					}
					else
					{
						ErrorString = Convert.ToString(VarPassValue[1]);
					}
				}
				else
				{
					ErrorString = "Security is not supported in this version of the FENREVEL Service, upgrade to the latest version for Security support";
				}
				// Returned from inside the try, so the empty default also covers the null-reply,
				// error-reply and unsupported-version paths.
				return localSecurityCSVImport;
			}
			catch (Exception ex)
			{
				// The version is cleared and the node's entry removed, ignoring any Remove
				// failure.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				// The exception message goes into ErrorString, and the caller gets an empty status
				// string.
				ErrorString = "Error Importing Security Groups" + "\r\n" + "Exception: " + ex.Message;
				return "";
			}
		}

		/// <summary>
		/// Imports users to the local node and discards ErrorString, delegating to
		/// localSecurityUsersCSVImport.
		/// </summary>
		[Description("The SecurityUsersCSVImport Function is used to import comma-separated strings to the Security User configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the SecurityUsersCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Security User Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SecurityUsersCSVImport(string[] CSVStrings)
		{
			string RemoteSCADAHostingName = string.Empty;
			string ErrorString = OPCModule.csSUCCESS;
			return localSecurityUsersCSVImport(CSVStrings, OPCModule.csLOCALHOST, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// An empty node falls back to localhost; ErrorString is discarded.
		/// </summary>
		[Description("The SecurityUsersCSVImport Function is used to import comma-separated strings to the Security User configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the SecurityUsersCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Security User Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SecurityUsersCSVImport(string[] CSVStrings, string NetworkNode)
		{
			string RemoteSCADAHostingName = string.Empty;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			string ErrorString = OPCModule.csSUCCESS;
			return localSecurityUsersCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
		/// <summary>
		/// An empty ErrorString is replaced with csSUCCESS before delegating.
		/// </summary>
		[Description("The SecurityUsersCSVImport Function is used to import comma-separated strings to the Security User configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the SecurityUsersCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Security User Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SecurityUsersCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
		{
			string RemoteSCADAHostingName = string.Empty;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = OPCModule.csSUCCESS;
			}
			return localSecurityUsersCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		/// <summary>
		/// Full overload; passes the Live Data Cloud host through unchanged.
		/// </summary>
		[Description("The SecurityUsersCSVImport Function is used to import comma-separated strings to the Security User configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the SecurityUsersCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Security User Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to " + OPCModule.csSUCCESS + " when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string SecurityUsersCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = OPCModule.csLOCALHOST;
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = OPCModule.csSUCCESS;
			}
			return localSecurityUsersCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
	}
}
