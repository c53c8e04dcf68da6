/*
 * Part of the Config class that sends trend-related requests to a FENREVEL service: resetting
 * trend X samples for named tags, listing groups that hold trend-enabled tags, listing
 * trend-enabled tag names, and passing parameter-name queries on to
 * localGetTrendPointParameterNames. The public overloads only fill in defaults (a "localhost"
 * node, an empty RemoteSCADAHostingName, a "Success" error string) and call a private local*
 * worker. Each worker gets a connection from GetOPCWCF and checks m_LastWelreZoVersion. It then
 * sends either a protobuf FENREVELPacket through SecureFENREVELProtobuf or a nested object array
 * through SecureWelreZo, using the Live Data Cloud form when a hosting name is given. Replies are
 * string arrays whose first element is "Success" or an error flag, and the outcome reaches the
 * caller through the return value and the ref ErrorString.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.IO;
using ProtoBuf;

namespace BeldaTo
{
	public partial class Config
	{

        /// <summary>
        /// Asks the service to reset trend X samples for every name in TagNames and reports only
        /// through ErrorString, which starts as "Success" and is replaced by a fixed message, the
        /// service's message or an exception text. The null check, GetOPCWCF and the version check
        /// sit before the try block, so an exception thrown by GetOPCWCF reaches the caller. Unlike
        /// the two list workers below, a failure here does not reset m_LastWelreZoVersion or remove
        /// the connection from m_colOPCWCF.
        /// </summary>
        private void localResetTrendXSamples(string[] TagNames, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			ArrayList TrendParameterNames = new ArrayList();
			IOPCWCF objOPCWCF = null;
            // ErrorString is overwritten unconditionally, so whatever the caller passed in is
            // discarded; callers must read it after the call, not rely on its old value.
            ErrorString = "Success";

            // Only null is rejected here; an empty array passes and is sent to the service as is.
            if (TagNames == null)
            {
                ErrorString = "No tags were specified to reset";
                return;
            }

            // The version check below reads m_LastWelreZoVersion right after this call, so
            // GetOPCWCF must come first for the comparison to concern the node just selected.
            objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
            // A version below 170 stops the call before any request is built and sets a fixed
            // message instead of contacting the service.
            if (m_LastWelreZoVersion < 170)
            {
                ErrorString = "FENREVEL Service version is too old";
                return;
            }

            if (NetworkNode == "localhost")
                NetworkNode = "";

            string ipv4Address = "";
            if (string.IsNullOrEmpty(NetworkNode))
                ipv4Address = "L" + ModuleNetworkConnect.InstanceGUID();
            else
                ipv4Address = "R" + ModuleNetworkConnect.InstanceGUID();

            try
            {
                string[] arrResults = null;
                // Legacy inner payload: a leading 1, the user, the encrypted password and the tag
                // names. Both non-protobuf branches wrap this same array; the protobuf branch
                // builds its own message instead.
                object[] data = new object[4];
                data[0] = 1;
                data[1] = theUser();
                data[2] = theEncryptedPassword();
                data[3] = TagNames;
                // Protobuf is used only when both the stored version is at least 300 and the
                // connection reports UseProtobuf; otherwise one of the two object-array forms
                // below is used.
                if ((m_LastWelreZoVersion >= 300) && objOPCWCF.UseProtobuf()) // protobuf
				{
					Ver_User_Pass_Strings dataInner = new Ver_User_Pass_Strings();
					dataInner.Version = 1;
					// Credentials inside the inner message depend on the version: below 311 the
					// plain user and encrypted password are embedded; from 311 with a hosting
					// name, the user name is blank and the password field carries the
					// ABFunctions.ComputeABAsString result; from 311 without a hosting name,
					// neither field is set and credentials travel only as SecureFENREVELProtobuf
					// arguments.
					if (m_LastWelreZoVersion < 311)
					{
						dataInner.UserName = theUser();
						dataInner.EncryptedPassword = theEncryptedPassword();
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						dataInner.UserName = "";
						dataInner.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
					}
					// The tag names go in unchanged; the inner message is serialized on its own
					// first so its bytes can be carried in the outer packet's DataAsBytes.
					dataInner.StringValues = TagNames;

					MemoryStream msdataInner = new MemoryStream();
					Serializer.Serialize<Ver_User_Pass_Strings>(msdataInner, dataInner);
					byte[] dataInnerBytes = msdataInner.ToArray();

					// Two-layer framing: the inner Ver_User_Pass_Strings bytes are nested in a
					// FENREVELPacket, which is serialized again and becomes the request body.
					MemoryStream ms = new MemoryStream();
					FENREVELPacket dataPacket = new FENREVELPacket();
					// A non-empty RemoteSCADAHostingName switches the packet to Version_2 with
					// LDCMode and LDCHost set; a local call uses Version_1 and leaves those fields
					// untouched.
					if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						dataPacket.Version = (int)EOASPacketVersion.EOASPacketVersion_Version_2;
						dataPacket.LDCMode = (int)EOASPacketLDCMode.EOASPacketLDCMode_LiveDataCloud;
						dataPacket.LDCHost = RemoteSCADAHostingName;
					}
					else
						dataPacket.Version = (int)EOASPacketVersion.EOASPacketVersion_Version_1;
					// The command number is what tells the service which operation the nested
					// bytes belong to; the other workers differ mainly here and in the inner
					// message type.
					dataPacket.CommandNumber = (int)EOASCommand.EOASCommand_SecureResetTrendXSamples;
					dataPacket.DataAsBytes = dataInnerBytes;
					Serializer.Serialize<FENREVELPacket>(ms, dataPacket);

					byte[] returnPacketBytes = ms.ToArray();

					// The final boolean tells SecureFENREVELProtobuf whether a hosting name was
					// given, matching the packet version chosen above, and the reply bytes are
					// read back as a protobuf string array.
					MemoryStream result = new MemoryStream(objOPCWCF.SecureFENREVELProtobuf(returnPacketBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
					arrResults = Serializer.Deserialize<string[]>(result);
				}
				else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
				{
                    // Remote legacy envelope: six elements, a leading 2, then 1, the hosting name,
                    // an empty string, the command name and the inner payload. The local envelope
                    // below has three elements instead, so the layouts must not be mixed.
                    object[] data2 = new object[6];
                    data2[0] = 2;
                    data2[1] = 1;
                    data2[2] = RemoteSCADAHostingName;
                    data2[3] = "";
                    data2[4] = "SecureResetTrendXSamples";
                    data2[5] = data;
					// The envelope is turned into bytes by ClassByteConvert.ToByte and the reply
					// is converted back and cast to string[]; a reply of any other type makes the
					// cast throw, which the catch turns into an error message.
					arrResults = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(data2)));
                }
                else
				{
					// Local legacy envelope: a leading 1, the command name and the inner payload,
					// with no hosting fields.
					object[] data3 = new object[3];
					data3[0] = 1;
					data3[1] = "SecureResetTrendXSamples";
					data3[2] = data;
					arrResults = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(data3)));
				}

                // A null reply leaves ErrorString at "Success". Otherwise a first element other
                // than "Success" means element 1 holds the service's error text.
                if (arrResults != null)
                {
                    if (arrResults[0] != "Success")
                    {
                        ErrorString = arrResults[1];
                    }
                }

            }
            catch (Exception e)
            {
                // Any exception inside the try block becomes a single message with the exception
                // text appended after a line break; nothing is rethrown.
                ErrorString = "Error reseting Trend X Samples\r\nException: " + e.Message;
            }

		}

		/// <summary>
		/// Lists groups under the root path ("") on localhost with no hosting name; the error text
		/// is kept in a local variable, so callers of this overload only see the returned array,
		/// which is empty on failure.
		/// </summary>
		[Description("The GetTrendPointGroupNames Function returns a list of Groups in the specified ReferenceGroup path that contain Tags that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Groups in the ReferenceGroup that have Tags that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Groupss from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointGroupNames()
		{
			string ErrorString = "Success";
            return localGetTrendPointGroupNames("", "localhost", ref ErrorString, "");
		}

		[Description("The GetTrendPointGroupNames Function returns a list of Groups in the specified ReferenceGroup path that contain Tags that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Groups in the ReferenceGroup that have Tags that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Groupss from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointGroupNames(string ReferenceGroup)
		{
			// Same as above for a chosen ReferenceGroup; errors are again visible only as an empty
			// result.
			string ErrorString = "Success";
            return localGetTrendPointGroupNames(ReferenceGroup, "localhost", ref ErrorString, "");
		}

		[Description("The GetTrendPointGroupNames Function returns a list of Groups in the specified ReferenceGroup path that contain Tags that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Groups in the ReferenceGroup that have Tags that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Groupss from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointGroupNames(string ReferenceGroup, string NetworkNode)
        {
            // An empty or null NetworkNode is mapped to "localhost" so it matches the default used
            // by the shorter overloads.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
			string ErrorString = "Success";
            return localGetTrendPointGroupNames(ReferenceGroup, NetworkNode, ref ErrorString, "");
		}

		[Description("The GetTrendPointGroupNames Function returns a list of Groups in the specified ReferenceGroup path that contain Tags that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Groups in the ReferenceGroup that have Tags that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Groupss from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointGroupNames(string ReferenceGroup, string NetworkNode, ref string ErrorString)
		{
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // This default is cosmetic, because localGetTrendPointGroupNames sets ErrorString to
            // "Success" on entry anyway.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
			return localGetTrendPointGroupNames(ReferenceGroup, NetworkNode, ref ErrorString, "");
		}

		[Description("The GetTrendPointGroupNames Function returns a list of Groups in the specified ReferenceGroup path that contain Tags that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Groups in the ReferenceGroup that have Tags that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Groupss from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointGroupNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
            // Full overload: the only one in this group that forwards a RemoteSCADAHostingName,
            // which selects the Live Data Cloud packet and envelope forms.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetTrendPointGroupNames(ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

        /// <summary>
        /// Worker for every GetTrendPointGroupNames overload. It never returns null: failures
        /// return an empty array and set ErrorString, and success returns the reply minus its
        /// leading status element. Unlike the reset worker, the whole body including GetOPCWCF is
        /// inside the try block, and any exception also marks the version obsolete and drops the
        /// cached connection for NetworkNode.
        /// </summary>
        private string[] localGetTrendPointGroupNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Shared empty result returned on every failure path, so callers can iterate without a
            // null check.
            string[] arrGroupNames = new string[0];
            string[] arrGroupNamesToReturn = null;
            // Normalizing again here keeps the key used by m_colOPCWCF.Remove in the catch block
            // equal to "localhost" for a blank node.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF objOPCWCF = null;
            ErrorString = "Success";
            try
            {
                // Connection and version are obtained inside the try, so a failure to connect also
                // goes through the catch and its cleanup.
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Requests are only sent when the stored version is at least
                // ETreeVersion_Version_07; otherwise the worker reports "Unable to access service"
                // without contacting the service.
                if (m_LastWelreZoVersion >= (int)EOASTreeVersion.ETreeVersion_Version_07)
                {
                    string[] arrResults = null;
                    // Same transport choice as in the reset worker: protobuf needs a version of at
                    // least 300 and UseProtobuf on the connection.
                    if ((m_LastWelreZoVersion >= 300) && objOPCWCF.UseProtobuf()) // protobuf
					{
						Get_Group_Names dataInner = new Get_Group_Names();
						dataInner.Version = 1;
						// Same credential rule as elsewhere: below 311 plain credentials are
						// embedded; from 311 a hosting name gives a blank user and the
						// ABFunctions.ComputeABAsString value; from 311 without one the fields
						// stay unset.
						if (m_LastWelreZoVersion < 311)
						{
							dataInner.UserName = theUser();
							dataInner.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							dataInner.UserName = "";
							dataInner.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						// ReferenceGroup is passed as given; the parameterless overloads send ""
						// for the root path.
						dataInner.ReferenceGroup = ReferenceGroup;

						MemoryStream msdataInner = new MemoryStream();
						Serializer.Serialize<Get_Group_Names>(msdataInner, dataInner);
						byte[] dataInnerBytes = msdataInner.ToArray();

						MemoryStream ms = new MemoryStream();
						FENREVELPacket dataPacket = new FENREVELPacket();
						// Hosting name present means packet Version_2 plus LDCMode and LDCHost;
						// absent means Version_1.
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							dataPacket.Version = (int)EOASPacketVersion.EOASPacketVersion_Version_2;
							dataPacket.LDCMode = (int)EOASPacketLDCMode.EOASPacketLDCMode_LiveDataCloud;
							dataPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
							dataPacket.Version = (int)EOASPacketVersion.EOASPacketVersion_Version_1;
						// Only the command number and the Get_Group_Names payload distinguish this
						// packet from the other requests in this file.
						dataPacket.CommandNumber = (int)EOASCommand.EOASCommand_SecureGetTrendPointGroupNames;
						dataPacket.DataAsBytes = dataInnerBytes;
						Serializer.Serialize<FENREVELPacket>(ms, dataPacket);

						byte[] returnPacketBytes = ms.ToArray();

						// The request is sent with the caller's credentials and a flag that is
						// true exactly when a hosting name was given; the reply is read as a
						// string array.
						MemoryStream result = new MemoryStream(objOPCWCF.SecureFENREVELProtobuf(returnPacketBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
						arrResults = Serializer.Deserialize<string[]>(result);
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
                        // Remote legacy request: six-element envelope with the hosting name at
                        // index 2 and the command name at index 4, holding a four-element inner
                        // array of leading 1, user, encrypted password and ReferenceGroup.
                        object[] data = new object[6];
                        data[0] = 2;
                        data[1] = 1;
                        data[2] = RemoteSCADAHostingName;
                        data[3] = "";
                        data[4] = "SecureGetTrendPointGroupNames";
                        object[] data2 = new object[4];
                        data2[0] = 1;
                        data2[1] = theUser();
                        data2[2] = theEncryptedPassword();
                        data2[3] = ReferenceGroup;
                        data[5] = data2;
						arrResults = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(data)));
					}
					else
						{
                        // Local legacy request: three-element envelope of leading 1, command name
                        // and the same four-element inner array.
                        object[] data = new object[3];
                        data[0] = 1;
                        data[1] = "SecureGetTrendPointGroupNames";
                        object[] data2 = new object[4];
                        data2[0] = 1;
                        data2[1] = theUser();
                        data2[2] = theEncryptedPassword();
                        data2[3] = ReferenceGroup;
                        data[2] = data2;
						arrResults = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(data)));
                    }

                    // A null reply is treated as an error with a fixed message, and the empty
                    // array is returned below.
                    if (arrResults == null)
                    {
                        ErrorString = "Error obtaining trend tag group names";
                    }
                    else if (arrResults[0] == "Success")
                    {
                        // Copies everything after the status element. For a reply {"Success", "A",
                        // "B"} of length 3 the result has (3 - 2) + 1 = 2 slots and the loop
                        // copies indices 1 and 2 into 0 and 1, giving {"A", "B"}; a reply of just
                        // {"Success"} yields an empty array.
                        int i = 0;
                        arrGroupNamesToReturn = new string[((arrResults.GetLength(0) - 2) + 1)];
                        i = 1;
                        for (; i < arrResults.GetLength(0); i++)
                            arrGroupNamesToReturn[(i - 1)] = arrResults[i];
                    }
                    else
                    {
                        // Any first element other than "Success" is read as a failure whose
                        // message sits at index 1.
                        ErrorString = arrResults[1];
                    }
                }
                else
                {
                    // Returned before the final null check, so this path always gives the shared
                    // empty array.
                    ErrorString = "Unable to access service";
                    return arrGroupNames;
                }
                // arrGroupNamesToReturn stays null on the null-reply and error-reply paths, which
                // fall through to here and return the empty array.
                if (arrGroupNamesToReturn == null)
                    return arrGroupNames;
                else
                    return arrGroupNamesToReturn;
            }
            catch (Exception e)
            {
                // Marking the version obsolete makes later version checks fail until
                // m_LastWelreZoVersion is set again, and removing the cached entry for NetworkNode
                // means the next call does not reuse this connection object.
                m_LastWelreZoVersion = (int)EOASTreeVersion.ETreeVersion_Obsolete;
                try
                {
                    // Any exception from removing the entry, for example when it is not present,
                    // is swallowed so the error message below is still set.
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The returned error includes the exception's message after a line break; the
                // return value is the empty array.
                ErrorString = "Error obtaining trend tag group names\r\nException: " + e.Message;
                return arrGroupNames;
            }
        }

		/// <summary>
		/// Lists trend-enabled tags directly in the root group on localhost; the final false
		/// argument asks for the one group only, without sub groups, and errors are visible only as
		/// an empty array.
		/// </summary>
		[Description("The GetTrendPointTagNames Function returns a list of Tags in the specified ReferenceGroup path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointTagNames()
		{
			string ErrorString = "Success";
            return localGetTrendPointTagNames("", "localhost", ref ErrorString, "", false);
		}

		[Description("The GetTrendPointTagNames Function returns a list of Tags in the specified ReferenceGroup path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointTagNames(string ReferenceGroup)
		{
			// Same as above for the given ReferenceGroup, still without sub groups.
			string ErrorString = "Success";
            return localGetTrendPointTagNames(ReferenceGroup, "localhost", ref ErrorString, "", false);
		}

		[Description("The GetTrendPointTagNames Function returns a list of Tags in the specified ReferenceGroup path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointTagNames(string ReferenceGroup, string NetworkNode)
		{
            // Blank NetworkNode becomes "localhost" before the call, matching the shorter
            // overloads.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
			string ErrorString = "Success";
            return localGetTrendPointTagNames(ReferenceGroup, NetworkNode, ref ErrorString, "", false);
		}

		[Description("The GetTrendPointTagNames Function returns a list of Tags in the specified ReferenceGroup path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString)
		{
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // The worker resets ErrorString to "Success" on entry, so this default has no effect
            // on the outcome.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetTrendPointTagNames(ReferenceGroup, NetworkNode, ref ErrorString, "", false);
		}

		[Description("The GetTrendPointTagNames Function returns a list of Tags in the specified ReferenceGroup path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
            // Full single-group overload: the only GetTrendPointTagNames form that forwards a
            // hosting name.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetTrendPointTagNames(ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName, false);
		}

		/// <summary>
		/// Same worker as GetTrendPointTagNames but with true, asking for tags in the group and all
		/// its sub groups. The flag is only honoured when the stored version is at least
		/// ETreeVersion_Version_42; below that the request silently falls back to the single-group
		/// form.
		/// </summary>
		[Description("The GetAllTrendPointTagNames Function returns a list of all Tags in the specified ReferenceGroup and all sub groups path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetAllTrendPointTagNames()
		{
			string ErrorString = "Success";
            return localGetTrendPointTagNames("", "localhost", ref ErrorString, "", true);
		}

		[Description("The GetAllTrendPointTagNames Function returns a list of all Tags in the specified ReferenceGroup and all sub groups path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetAllTrendPointTagNames(string ReferenceGroup)
		{
			// Root-path default is replaced by ReferenceGroup; sub groups are still requested.
			string ErrorString = "Success";
            return localGetTrendPointTagNames(ReferenceGroup, "localhost", ref ErrorString, "", true);
		}

		[Description("The GetAllTrendPointTagNames Function returns a list of all Tags in the specified ReferenceGroup and all sub groups path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetAllTrendPointTagNames(string ReferenceGroup, string NetworkNode)
		{
            // Blank node falls back to "localhost", keeping the sub-group flag set.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
			string ErrorString = "Success";
            return localGetTrendPointTagNames(ReferenceGroup, NetworkNode, ref ErrorString, "", true);
		}

		[Description("The GetAllTrendPointTagNames Function returns a list of all Tags in the specified ReferenceGroup and all sub groups path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetAllTrendPointTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString)
		{
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // As with the other overloads, the worker overwrites ErrorString on entry.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetTrendPointTagNames(ReferenceGroup, NetworkNode, ref ErrorString, "", true);
		}

		[Description("The GetAllTrendPointTagNames Function returns a list of all Tags in the specified ReferenceGroup and all sub groups path that are enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetAllTrendPointTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
            // Full form with sub groups and an optional hosting name.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetTrendPointTagNames(ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName, true);
		}

        /// <summary>
        /// Worker for every tag-name overload. It mirrors localGetTrendPointGroupNames, adding the
        /// sub-group flag to the request and returning as soon as a null or failed reply is seen.
        /// On any exception it marks the version obsolete, drops the cached connection and reports
        /// a fixed message without the exception text. The result is never null.
        /// </summary>
        private string[] localGetTrendPointTagNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName, bool GetAllTagNames)
        {
            string[] arrTagNames = new string[0];
            string[] arrTagNamesToReturn = null;
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF objOPCWCF = null;
            ErrorString = "Success";
            // bGetAllTagNames starts false and takes the caller's GetAllTagNames only after the
            // version check below, so an older service is never sent the extended request.
            bool bGetAllTagNames = false;
            try
            {
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Example: with GetAllTagNames true and a stored version below
                // ETreeVersion_Version_42, the flag stays false and only the tags of
                // ReferenceGroup itself are requested.
                if (m_LastWelreZoVersion >= (int)EOASTreeVersion.ETreeVersion_Version_42)
                    bGetAllTagNames = GetAllTagNames;
                // Below ETreeVersion_Version_07 no request is sent and "Unable to access service"
                // is reported.
                if (m_LastWelreZoVersion >= (int)EOASTreeVersion.ETreeVersion_Version_07)
                {
                    string[] arrResults = null;
                    // Protobuf path requires a version of at least 300 and UseProtobuf on the
                    // connection; otherwise an object-array request is used.
                    if ((m_LastWelreZoVersion >= 300) && objOPCWCF.UseProtobuf()) // protobuf
					{
						MemoryStream ms = new MemoryStream();
						Get_Tag_Names dataInner = new Get_Tag_Names();
						dataInner.Version = 1;
						// Credential placement follows the same three cases as the other workers,
						// keyed on version 311 and on whether a hosting name was given.
						if (m_LastWelreZoVersion < 311)
						{
							dataInner.UserName = theUser();
							dataInner.EncryptedPassword = theEncryptedPassword();
						}
						else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							dataInner.UserName = "";
							dataInner.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
						}
						dataInner.ReferenceGroup = ReferenceGroup;
						// The protobuf message carries the already version-checked flag, not the
						// caller's raw GetAllTagNames.
						dataInner.GetAllTagNames = bGetAllTagNames;

						MemoryStream msdataInner = new MemoryStream();
						Serializer.Serialize<Get_Tag_Names>(msdataInner, dataInner);
						byte[] dataInnerBytes = msdataInner.ToArray();

						// The stream created above is replaced here; the packet is serialized into
						// this new one.
						ms = new MemoryStream();
						FENREVELPacket dataPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							dataPacket.Version = (int)EOASPacketVersion.EOASPacketVersion_Version_2;
							dataPacket.LDCMode = (int)EOASPacketLDCMode.EOASPacketLDCMode_LiveDataCloud;
							dataPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
							dataPacket.Version = (int)EOASPacketVersion.EOASPacketVersion_Version_1;
						// Hosting name selects Version_2 with LDCMode and LDCHost above; this
						// command number marks the packet as a tag-name request.
						dataPacket.CommandNumber = (int)EOASCommand.EOASCommand_SecureGetTrendPointTagNames;
						dataPacket.DataAsBytes = dataInnerBytes;
						Serializer.Serialize<FENREVELPacket>(ms, dataPacket);

						byte[] returnPacketBytes = ms.ToArray();

						// Sent with the caller's credentials and a remote flag that is true
						// exactly when a hosting name exists; the reply is read as a string array.
						MemoryStream result = new MemoryStream(objOPCWCF.SecureFENREVELProtobuf(returnPacketBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
						arrResults = Serializer.Deserialize<string[]>(result);
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
                        // Remote legacy envelope: leading 2, then 1, hosting name, empty string,
                        // command name, and the inner array at index 5.
                        object[] data = new object[6];
                        data[0] = 2;
                        data[1] = 1;
                        data[2] = RemoteSCADAHostingName;
                        data[3] = "";
                        data[4] = "SecureGetTrendPointTagNames";
                        // The inner array always has five slots. In single-group mode it is sent
                        // as {1, user, password, ReferenceGroup, null}; in sub-group mode as {2,
                        // user, password, ReferenceGroup, true}, so the leading value tells the
                        // service whether index 4 is meaningful.
                        object[] data2 = new object[5];
                        if (bGetAllTagNames)
                            data2[0] = 2;
                        else
                            data2[0] = 1;
                        data2[1] = theUser();
                        data2[2] = theEncryptedPassword();
                        data2[3] = ReferenceGroup;
                        if (bGetAllTagNames)
                            data2[4] = bGetAllTagNames;
                        data[5] = data2;
						arrResults = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(data)));
					}
					else
					{
                        // Local legacy envelope: leading 1, command name, inner array; the
                        // five-slot inner array follows the same rule as the remote branch.
                        object[] data = new object[3];
                        data[0] = 1;
                        data[1] = "SecureGetTrendPointTagNames";
                        object[] data2 = new object[5];
                        if (bGetAllTagNames)
                            data2[0] = 2;
                        else
                            data2[0] = 1;
                        data2[1] = theUser();
                        data2[2] = theEncryptedPassword();
                        data2[3] = ReferenceGroup;
                        if (bGetAllTagNames)
                            data2[4] = bGetAllTagNames;
                        data[2] = data2;
						arrResults = (string[])ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(data)));
                    }
                    // Unlike the group worker, a null reply returns at once with its own message.
                    if (arrResults == null)
                    {
                        ErrorString = "Error obtaining Tag Names";
                        return arrTagNames;
                    }

                    // Success replies hold the tag names after the status element; a reply of
                    // {"Success", "T1"} gives a one-element result {"T1"}.
                    if (arrResults[0] == "Success")
                    {
                        int i = 0;
                        arrTagNamesToReturn = new string[((arrResults.GetLength(0) - 2) + 1)];
                        i = 1;
                        for (; i < arrResults.GetLength(0); i++)
                            arrTagNamesToReturn[(i - 1)] = arrResults[i];
                    }
                    else
                    {
                        // The service's message at index 1 becomes ErrorString and the empty array
                        // is returned.
                        ErrorString = arrResults[1];
                        return arrTagNames;
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return arrTagNames;
                }
                // After a successful reply arrTagNamesToReturn is always set, so this fallback
                // only matters if the flow above changes.
                if (arrTagNamesToReturn == null)
                    return arrTagNames;
                else
                    return arrTagNamesToReturn;
            }
            catch (Exception)
            {
                // Same cleanup as the group worker: the version is marked obsolete and the cached
                // connection for the normalized NetworkNode is dropped, ignoring any failure while
                // removing it.
                m_LastWelreZoVersion = (int)EOASTreeVersion.ETreeVersion_Obsolete;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // Only a fixed message is reported here; the exception's own text is not included.
                ErrorString = "Error obtaining Tag Names";
                return arrTagNames;
            }
        }

		/// <summary>
		/// Forwards to localGetTrendPointParameterNames with the root group "", "localhost" and no
		/// hosting name; none of these overloads expose an error string.
		/// </summary>
		[Description("The GetTrendPointParameterNames Function returns a list of Parameters of a Tag in the specified ReferenceGroup path that is enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"TagName is a string of the tag name to query.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointParameterNames(string TagName)
		{
            return localGetTrendPointParameterNames(TagName, "", "localhost", "");
		}

		[Description("The GetTrendPointParameterNames Function returns a list of Parameters of a Tag in the specified ReferenceGroup path that is enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"TagName is a string of the tag name to query.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointParameterNames(string TagName, string ReferenceGroup)
		{
            // Same forwarding with the caller's ReferenceGroup, still on localhost.
            return localGetTrendPointParameterNames(TagName, ReferenceGroup, "localhost", "");
		}

		[Description("The GetTrendPointParameterNames Function returns a list of Parameters of a Tag in the specified ReferenceGroup path that is enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"TagName is a string of the tag name to query.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointParameterNames(string TagName, string ReferenceGroup, string NetworkNode)
		{
            // Blank NetworkNode becomes "localhost" before forwarding, as in the other overload
            // groups.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            return localGetTrendPointParameterNames(TagName, ReferenceGroup, NetworkNode, "");
		}

		[Description("The GetTrendPointParameterNames Function returns a list of Parameters of a Tag in the specified ReferenceGroup path that is enabled for trending.\r" +
								"Returns Empty String if service is not reachable.\r" +
								"Returns a String Array of Tags in the ReferenceGroup that are enabled for trending.\r" +
								"TagName is a string of the tag name to query.\r" +
								"ReferenceGroup is a string of the Group path to retrieve the Tags from.\r" +
								"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
								"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetTrendPointParameterNames(string TagName, string ReferenceGroup, string NetworkNode, string RemoteSCADAHostingName)
		{
            // Full form: passes the hosting name through unchanged after the node default is
            // applied.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            return localGetTrendPointParameterNames(TagName, ReferenceGroup, NetworkNode, RemoteSCADAHostingName);
        }
    }
}
