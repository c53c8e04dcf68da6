/*
 * Reads tag names and properties from a tag-configuration service, and adds, removes or
 * bulk-removes tags there; thin public overloads fill in defaults and forward to one private
 * worker per operation. Each worker gets a client from GetOPCWCF for the node or relay host, then
 * chooses a protocol from m_LastWelreZoVersion. At 300 or above, and only when the client reports
 * UseProtobuf, it serializes a request object, wraps it in a FENREVELPacket with a command number
 * and calls SecureFENREVELProtobuf. Otherwise it sends a positional object array, naming the
 * method, through SecureWelreZo. Replies carry a status string plus either data or error text,
 * which is reported through the ref ErrorString. Any exception zeroes m_LastWelreZoVersion and
 * removes the node's entry from m_colOPCWCF.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Collections.Generic;
using Newtonsoft.Json;
using ProtoBuf;
using System.Linq;
using System.Text.RegularExpressions;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Returns the tag names and properties under ReferenceGroup as a flat object array, or an
        /// empty array on any failure with the reason in ErrorString. GetAllTagNames and Version
        /// are passed through to the service. It needs service version 185 or higher. Below that, a
        /// nonzero version gives the upgrade message and 0 gives 'Unable to access service'.
        /// </summary>
        private object[] localGetTagsAndProperties(string ReferenceGroup, bool GetAllTagNames, int Version, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // This one empty array is returned on every failure path. A group with no tags also
            // yields a zero-length array, so callers must read ErrorString to tell the two cases
            // apart.
            object[] empty = new object[0];
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF OPCWCF = null;
            // Set before any work, so that only the failure paths overwrite it; whatever the
            // caller passed in is discarded.
            ErrorString = "Success";
            // Sent in the request as DirectCall; in this method it is always false.
            bool IsDirectCall = false;
            try
            {
                // The version checks below read m_LastWelreZoVersion only after this call returns.
                // A throw here goes to the outer catch, which clears the node's cached entry.
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 185)
                {
                    object[] TagsAndProps = null;
                    // The protobuf path needs both a service version of 300 or more and the client
                    // reporting UseProtobuf. If either fails, the code falls back to the
                    // positional-array protocol in the else branch.
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        MemoryStream theDataStream = new MemoryStream();
                        Get_Tags_And_Properties ourGet_Tags_And_Properties = new Get_Tags_And_Properties();
                        // This is a narrowing cast: only values from -32768 to 32767 pass
                        // unchanged, and 40000, for example, arrives as -25536.
                        ourGet_Tags_And_Properties.Version = (short)Version;
                        // Services older than 311 take the plain user name and encrypted password
                        // inside the request body. From 311 on, only relay calls put credentials
                        // in the body, as a derived string with an empty user name. Direct calls
                        // leave both fields unset and depend on the credentials passed to
                        // SecureFENREVELProtobuf.
                        if (m_LastWelreZoVersion < 311)
                        {
                            ourGet_Tags_And_Properties.UserName = theUser();
                            ourGet_Tags_And_Properties.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Use FENREVEL username and password as a basis for ABPlus Websocket credentials
                                ourGet_Tags_And_Properties.UserName = "";
                                ourGet_Tags_And_Properties.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        ourGet_Tags_And_Properties.ReferenceGroup = ReferenceGroup;
                        ourGet_Tags_And_Properties.GetAllTagNames = GetAllTagNames;
                        ourGet_Tags_And_Properties.DirectCall = IsDirectCall;
                        // The inner request is serialized first and carried as opaque bytes in
                        // DataAsBytes of the outer packet built next.
                        Serializer.Serialize(theDataStream, ourGet_Tags_And_Properties);
                        byte[] theData = theDataStream.ToArray();

                        MemoryStream theSendDataStream = new MemoryStream();
                        FENREVELPacket ourPacket = new FENREVELPacket();
                        // A relay host switches the envelope to version 2, with LDCMode 1 and
                        // LDCHost naming the target. Without one, the packet is version 1 and
                        // carries no host.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ourPacket.Version = 2;
                            ourPacket.LDCMode = 1;
                            ourPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            ourPacket.Version = 1;
                        // Command 49 is the number this request is sent under; the add, remove and
                        // bulk-remove workers use 45, 46 and 47 with the same envelope.
                        ourPacket.CommandNumber = 49;
                        ourPacket.DataAsBytes = theData;
                        Serializer.Serialize(theSendDataStream, ourPacket);
                        byte[] theSendData = theSendDataStream.ToArray();
                        // OPCService WCF call
                        byte[] theSecureData = OPCWCF.SecureFENREVELProtobuf(theSendData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

                        // Set only when unpacking the secured reply throws. It turns into the
                        // 'Network Error' result instead of reaching the outer catch, so in that
                        // case m_LastWelreZoVersion and the node's entry in m_colOPCWCF are left
                        // as they are.
                        bool isBad = false;
                        // From service version 311, the reply bytes go through ConfigUnPack before
                        // deserializing. For older versions, they are deserialized as received.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // In the relay case, both key arguments given to ConfigUnPack end up
                            // as the same derived string.
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Use FENREVEL username and password as a basis for ABPlus Websocket credentials
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                // All others use the service's base instance ID as part of the AB+ security
                                instanceID = OPCWCF.BaseInstanceID();
                            }
                            try
                            {
                                // Replaces theSecureData with the unpacked bytes. A throw here is
                                // caught locally and flagged rather than propagated.
                                theSecureData = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, theSecureData);
                            }
                            catch (Exception)
                            {
                                isBad = true;
                            }
                        }
                        if (isBad)
                        {
                            ErrorString = "Network Error";
                            return empty;
                        }
                        else
                        {
                            // Only the protobuf path reaches this deserialization. The legacy path
                            // joins the shared result check further down instead.
                            Tags_And_Properties ourTags_And_Properties = Serializer.Deserialize<Tags_And_Properties>(new MemoryStream(theSecureData));
                            // The status is compared with the exact string 'Success', so any other
                            // value, including different casing, returns empty with the service's
                            // own ErrorString.
                            if (ourTags_And_Properties.Result == "Success")
                            {
                                // Flattens each tag into 11 consecutive slots: name, data type,
                                // trend flag, the six alarm-limit flags (high-high, high, low,
                                // low-low, digital, ROC), then high and low range. With 3 tags the
                                // array has 33 entries, and the second tag's HighRange sits at
                                // index 1*11+9 = 20.
                                object[] rtn = new object[ourTags_And_Properties.TagsAndProps.Length * 11];
                                Tag_And_Properties ourTag_And_Properties = null;
                                for (int i = 0; i < ourTags_And_Properties.TagsAndProps.Length; i++)
                                {
                                    ourTag_And_Properties = ourTags_And_Properties.TagsAndProps[i];
                                    rtn[i * 11] = ourTag_And_Properties.TagName;
                                    rtn[(i * 11) + 1] = ourTag_And_Properties.DataType;
                                    rtn[(i * 11) + 2] = ourTag_And_Properties.IsTrendPoint;
                                    rtn[(i * 11) + 3] = ourTag_And_Properties.IsHighHighAlarmLimit;
                                    rtn[(i * 11) + 4] = ourTag_And_Properties.IsHighAlarmLimit;
                                    rtn[(i * 11) + 5] = ourTag_And_Properties.IsLowAlarmLimit;
                                    rtn[(i * 11) + 6] = ourTag_And_Properties.IsLowLowAlarmLimit;
                                    rtn[(i * 11) + 7] = ourTag_And_Properties.IsDigitalAlarmLimit;
                                    rtn[(i * 11) + 8] = ourTag_And_Properties.IsROCAlarmLimit;
                                    rtn[(i * 11) + 9] = ourTag_And_Properties.HighRange;
                                    rtn[(i * 11) + 10] = ourTag_And_Properties.LowRange;
                                }
                                // Zero tags gives a zero-length array here too, with ErrorString
                                // still 'Success'.
                                return rtn;
                            }
                            else
                            {
                                ErrorString = ourTags_And_Properties.ErrorString;
                                return empty;
                            }
                        }
                    }
                    else
                    {
                        // Legacy protocol. The relay form puts 2, 1, the host and an empty string
                        // before the method name; the direct form puts only 1. The inner array
                        // starts with 1, then the user, the encrypted password and the request
                        // arguments in fixed order.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            TagsAndProps = (object[])(ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetTagsAndProperties", new object[] { 1, theUser(), theEncryptedPassword(), ReferenceGroup, GetAllTagNames, Version }}))));
                        }
                        else
                        {
                            // Direct form of the same call, without the relay prefix. The reply is
                            // cast to object[], and any other type throws InvalidCastException
                            // into the outer catch.
                            TagsAndProps = (object[])(ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetTagsAndProperties", new object[] { 1, theUser(), theEncryptedPassword(), ReferenceGroup, GetAllTagNames, Version }}))));
                        }
                    }
                    // Only the legacy path reaches this check. A null reply gives the generic
                    // error; otherwise element 0 is the status, and element 1 is either the
                    // payload array or the error text.
                    if (TagsAndProps == null)
                    {
                        ErrorString = "Error obtaining Tag Names and Properties";
                        return empty;
                    }
                    else
                    {
                        if (Convert.ToString(TagsAndProps[0]) == "Success")
                        {
                            // The payload is returned as the service sent it, without the 11-slot
                            // reshaping done on the protobuf path.
                            return (object[])(TagsAndProps[1]);
                        }
                        else
                        {
                            ErrorString = Convert.ToString(TagsAndProps[1]);
                            return empty;
                        }
                    }
                }
                else
                {
                    // A version between 1 and 184 means a service answered but is too old, while 0
                    // is treated as no service at all.
                    if (m_LastWelreZoVersion > 0)
                    {
                        ErrorString = "The version of the FENREVEL Service does not support this method, upgrade the FENREVEL Service";
                        return empty;
                    }
                    else
                    {
                        ErrorString = "Unable to access service";
                        return empty;
                    }
                }
            }
            catch (Exception)
            {
                // Unable to access server so destroy OPCWCF object that is causing the problem
                m_LastWelreZoVersion = 0;
                // Any exception from Remove is swallowed, so the method still returns its normal
                // failure result.
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // Every other exception ends here with the same generic message, including
                // failures in serialization, in the remote call or in casting the reply.
                ErrorString = "Error obtaining Tag Names and Properties";
                return empty;
            }
        }

        //Functions
        //AddTag
        [Description("The AddTag Function adds a Tag to the existing Tag configuration.\r\nReturns -1 if service is not reachable.\r\nReturns 1 if successful.\r\nReturns 0 if the Tag already exists or adding the Tag failed.\r\nTag is the name of the Tag to add.\rReferenceGroup is a string of the Group path to add the Tag to.\r\nNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r\nErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddTag(string Tag)
        {
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            // Uses the root group (empty ReferenceGroup), the local node and no relay host.
            // ErrorString is a local, so the caller sees only the return code.
            return localAddTag(Tag, "", "localhost", ref ErrorString, "");
        }

        [Description("The AddTag Function adds a Tag to the existing Tag configuration.\r\nReturns -1 if service is not reachable.\r\nReturns 1 if successful.\r\nReturns 0 if the Tag already exists or adding the Tag failed.\r\nTag is the name of the Tag to add.\rReferenceGroup is a string of the Group path to add the Tag to.\r\nNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r\nErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddTag(string Tag, string ReferenceGroup)
        {
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            // Same as the one-argument form, but adds to the given group.
            return localAddTag(Tag, ReferenceGroup, "localhost", ref ErrorString, "");
        }

        [Description("The AddTag Function adds a Tag to the existing Tag configuration.\r\nReturns -1 if service is not reachable.\r\nReturns 1 if successful.\r\nReturns 0 if the Tag already exists or adding the Tag failed.\r\nTag is the name of the Tag to add.\rReferenceGroup is a string of the Group path to add the Tag to.\r\nNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r\nErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddTag(string Tag, string ReferenceGroup, string NetworkNode)
        {
            // localAddTag applies the same null-or-empty default, so the forwarded result is the
            // same either way.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            return localAddTag(Tag, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        [Description("The AddTag Function adds a Tag to the existing Tag configuration.\r\nReturns -1 if service is not reachable.\r\nReturns 1 if successful.\r\nReturns 0 if the Tag already exists or adding the Tag failed.\r\nTag is the name of the Tag to add.\rReferenceGroup is a string of the Group path to add the Tag to.\r\nNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r\nErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddTag(string Tag, string ReferenceGroup, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // Defaulting ErrorString here does not change the outcome, because localAddTag resets
            // it to 'Success' before doing anything else.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localAddTag(Tag, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        [Description("The AddTag Function adds a Tag to the existing Tag configuration.\r\nReturns -1 if service is not reachable.\r\nReturns 1 if successful.\r\nReturns 0 if the Tag already exists or adding the Tag failed.\r\nTag is the name of the Tag to add.\rReferenceGroup is a string of the Group path to add the Tag to.\r\nNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r\nErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddTag(string Tag, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            // The full form. A non-empty RemoteSCADAHostingName routes the request through the
            // relay envelope instead of addressing the node directly.
            return localAddTag(Tag, ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Adds one tag. Returns 1 on success; 0 when the service answers with a non-success status
        /// or no reply; and -1 when the version is below 128 or any exception occurs. Unlike the
        /// tags-and-properties read, it does not unpack the reply for version 311 or later: the
        /// bytes from SecureFENREVELProtobuf are deserialized straight into a string array.
        /// </summary>
        private int localAddTag(string Tag, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF OPCWCF = null;
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Stays false unless element 0 of the reply is 'Success', so every failure inside
                // the version branch that is not an exception maps to 0.
                bool bSuccess = false;
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] Result = null;
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        MemoryStream theDataStream = new MemoryStream();
                        Add_Tag_Group ourAdd_Tag_Group = new Add_Tag_Group();
                        // The request version is fixed at 1 here, whereas the tags-and-properties
                        // request forwards a version supplied by the caller.
                        ourAdd_Tag_Group.Version = 1;
                        // Credentials follow the same three cases as in localGetTagsAndProperties.
                        // Below 311 they go in the body. From 311, relay calls carry derived
                        // credentials with an empty user name, and direct calls carry none in the
                        // body.
                        if (m_LastWelreZoVersion < 311)
                        {
                            ourAdd_Tag_Group.UserName = theUser();
                            ourAdd_Tag_Group.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Use FENREVEL username and password as a basis for ABPlus Websocket credentials
                                ourAdd_Tag_Group.UserName = "";
                                ourAdd_Tag_Group.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // The tag is sent as a bare name with ReferenceGroup in its own field; no
                        // combined dotted path is built.
                        ourAdd_Tag_Group.Name = Tag;
                        ourAdd_Tag_Group.ReferenceGroup = ReferenceGroup;
                        Serializer.Serialize(theDataStream, ourAdd_Tag_Group);
                        byte[] theData = theDataStream.ToArray();

                        MemoryStream theSendDataStream = new MemoryStream();
                        FENREVELPacket ourPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ourPacket.Version = 2;
                            ourPacket.LDCMode = 1;
                            ourPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            ourPacket.Version = 1;
                        // Command 45 is what separates adding from removing; localRemoveTag sends
                        // the same Add_Tag_Group shape under 46.
                        ourPacket.CommandNumber = 45;
                        ourPacket.DataAsBytes = theData;
                        Serializer.Serialize(theSendDataStream, ourPacket);
                        byte[] theSendData = theSendDataStream.ToArray();

                        // OPCService WCF call
                        byte[] theSecureData = OPCWCF.SecureFENREVELProtobuf(theSendData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

                        // The reply is read as a string array: element 0 is the status, and
                        // element 1 is the error text when the status is not 'Success'.
                        Result = Serializer.Deserialize<string[]>(new MemoryStream(theSecureData));
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Legacy call by the method name 'SecureAddTag', with inner arguments
                            // 1, user, encrypted password, tag and group. The relay form adds the
                            // 2, 1, host and empty-string prefix.
                            Result = (string[])(ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureAddTag", new object[] { 1, theUser(), theEncryptedPassword(), Tag, ReferenceGroup } }))));
                        }
                        else
                        {
                            // The reply is cast to string[]. Any other type throws into the catch,
                            // and the method then returns -1.
                            Result = (string[])(ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureAddTag", new object[] { 1, theUser(), theEncryptedPassword(), Tag, ReferenceGroup } }))));
                        }
                    }
                    if (Result == null)
                    {
                        // A null reply leaves bSuccess false, so the method returns 0 with this
                        // message rather than -1.
                        ErrorString = "Error adding Tag.";
                    }
                    else
                    {
                        if (Result[0] == "Success")
                        {
                            bSuccess = true;
                        }
                        else
                        {
                            ErrorString = Result[1];
                        }
                    }
                }
                else
                {
                    // Any version below 128, including an older service that did answer, is
                    // reported as unreachable and returns -1.
                    ErrorString = "Unable to access service";
                    return -1;
                }
                if (bSuccess)
                    return 1;
                else
                    return 0;
            }
            catch (Exception)
            {
                // Unable to access server so destroy OPCWCF object that is causing the problem
                m_LastWelreZoVersion = 0;
                // The version is zeroed and the node's entry removed. ErrorString keeps the
                // 'Success' set at the start, so only the -1 return signals this failure.
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                return -1;
            }
        }

        //RemoveTag

        [Description("The RemoveTag Function removes a Tag from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Tag does not exist.\rTag is the name of the Tag to remove.\rReferenceGroup is a string of the Group path to remove the Tag from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveTag(string Tag)
        {
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            // Removes from the root group on the local node with no relay host. The error text
            // stays local.
            return localRemoveTag(Tag, "", "localhost", ref ErrorString, "");
        }

        [Description("The RemoveTag Function removes a Tag from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Tag does not exist.\rTag is the name of the Tag to remove.\rReferenceGroup is a string of the Group path to remove the Tag from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveTag(string Tag, string ReferenceGroup)
        {
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            // Same as the one-argument form, but removes from the given group.
            return localRemoveTag(Tag, ReferenceGroup, "localhost", ref ErrorString, "");
        }

        [Description("The RemoveTag Function removes a Tag from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Tag does not exist.\rTag is the name of the Tag to remove.\rReferenceGroup is a string of the Group path to remove the Tag from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveTag(string Tag, string ReferenceGroup, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            return localRemoveTag(Tag, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        [Description("The RemoveTag Function removes a Tag from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Tag does not exist.\rTag is the name of the Tag to remove.\rReferenceGroup is a string of the Group path to remove the Tag from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveTag(string Tag, string ReferenceGroup, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // localRemoveTag resets ErrorString to 'Success' at once, so this default is
            // overwritten.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRemoveTag(Tag, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        [Description("The RemoveTag Function removes a Tag from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Tag does not exist.\rTag is the name of the Tag to remove.\rReferenceGroup is a string of the Group path to remove the Tag from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveTag(string Tag, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRemoveTag(Tag, ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Removes one tag by name and group. Return codes, the 128 version gate and the exception
        /// recovery match localAddTag. The only protocol differences are command 46 on the protobuf
        /// path and the method name 'SecureRemoveTag' on the legacy path.
        /// </summary>
        private int localRemoveTag(string Tag, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF OPCWCF = null;
            bool bSuccess = false;
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Same 128 threshold as adding: older services, and those not reached, return -1.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] Result = null;
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        MemoryStream theDataStream = new MemoryStream();
                        // The remove request reuses the Add_Tag_Group message and differs from the
                        // add request only in the command number set below.
                        Add_Tag_Group ourAdd_Tag_Group = new Add_Tag_Group();
                        ourAdd_Tag_Group.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            ourAdd_Tag_Group.UserName = theUser();
                            ourAdd_Tag_Group.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Use FENREVEL username and password as a basis for ABPlus Websocket credentials
                                ourAdd_Tag_Group.UserName = "";
                                ourAdd_Tag_Group.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        ourAdd_Tag_Group.Name = Tag;
                        ourAdd_Tag_Group.ReferenceGroup = ReferenceGroup;
                        Serializer.Serialize(theDataStream, ourAdd_Tag_Group);
                        byte[] theData = theDataStream.ToArray();

                        MemoryStream theSendDataStream = new MemoryStream();
                        FENREVELPacket ourPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ourPacket.Version = 2;
                            ourPacket.LDCMode = 1;
                            ourPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            ourPacket.Version = 1;
                        ourPacket.CommandNumber = 46;
                        ourPacket.DataAsBytes = theData;
                        Serializer.Serialize(theSendDataStream, ourPacket);
                        byte[] theSendData = theSendDataStream.ToArray();

                        // OPCService WCF call
                        byte[] theSecureData = OPCWCF.SecureFENREVELProtobuf(theSendData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

                        // Status and error text come back in elements 0 and 1, as for adding a
                        // tag.
                        Result = Serializer.Deserialize<string[]>(new MemoryStream(theSecureData));
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Result = (string[])(ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureRemoveTag", new object[] { 1, theUser(), theEncryptedPassword(), Tag, ReferenceGroup } }))));
                        }
                        else
                        {
                            Result = (string[])(ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureRemoveTag", new object[] { 1, theUser(), theEncryptedPassword(), Tag, ReferenceGroup } }))));
                        }
                    }
                    if (Result == null)
                    {
                        // Unlike localAddTag, the message for a null reply includes the tag name,
                        // for example 'Error removing Tag Pump1'.
                        ErrorString = "Error removing Tag " + Tag;
                    }
                    else
                    {
                        if (Result[0] == "Success")
                        {
                            bSuccess = true;
                        }
                        else
                        {
                            ErrorString = Result[1];
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }
                if (bSuccess)
                    return 1;
                else
                    return 0;
            }
            catch (Exception)
            {
                // Unable to access server so destroy OPCWCF object that is causing the problem
                m_LastWelreZoVersion = 0;
                // As in localAddTag, ErrorString stays 'Success' on this path; only -1 reports the
                // failure.
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                return -1;
            }
        }


        //RemoveTags

        [Description("The RemoveTags Function removes multiple Tag from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Tag does not exist.\rTag is the name of the Tag to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveTags(string[] Tags)
        {
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            // Tags here are full names, and any group path travels inside each name rather than as
            // a separate argument.
            return localRemoveTags(Tags, "localhost", ref ErrorString, "");
        }

        [Description("The RemoveTags Function removes multiple Tag from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Tag does not exist.\rTag is the name of the Tag to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveTags(string[] Tags, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            return localRemoveTags(Tags, NetworkNode, ref ErrorString, "");
        }

        [Description("The RemoveTags Function removes multiple Tag from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Tag does not exist.\rTag is the name of the Tag to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveTags(string[] Tags, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRemoveTags(Tags, NetworkNode, ref ErrorString, "");
        }

        [Description("The RemoveTags Function removes multiple Tag from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 1 if successful.\rReturns 0 if the Tag does not exist.\rTag is the name of the Tag to remove.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveTags(string[] Tags, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRemoveTags(Tags, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Removes several tags in one request. On the protobuf path the full names are sent
        /// unchanged in a Ver_User_Pass_Strings message under command 47. On the legacy path each
        /// name is first split into tag and group. Return codes and recovery match localRemoveTag,
        /// with a single status for the whole batch.
        /// </summary>
        private int localRemoveTags(string[] Tags, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF OPCWCF = null;
            bool bSuccess = false;
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] Result = null;
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        MemoryStream theDataStream = new MemoryStream();
                        // This message carries the names as StringValues and has no group field,
                        // so any group path has to stay inside each name.
                        Ver_User_Pass_Strings ourSString = new Ver_User_Pass_Strings();
                        ourSString.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            ourSString.UserName = theUser();
                            ourSString.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Use FENREVEL username and password as a basis for ABPlus Websocket credentials
                                ourSString.UserName = "";
                                ourSString.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        ourSString.StringValues = Tags;
                        Serializer.Serialize(theDataStream, ourSString);
                        byte[] theData = theDataStream.ToArray();

                        MemoryStream theSendDataStream = new MemoryStream();
                        FENREVELPacket ourPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ourPacket.Version = 2;
                            ourPacket.LDCMode = 1;
                            ourPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            ourPacket.Version = 1;
                        // Command 47 is used for the batch removal; the envelope and credential
                        // handling match the single-tag workers.
                        ourPacket.CommandNumber = 47;
                        ourPacket.DataAsBytes = theData;
                        Serializer.Serialize(theSendDataStream, ourPacket);
                        byte[] theSendData = theSendDataStream.ToArray();

                        // OPCService WCF call
                        byte[] theSecureData = OPCWCF.SecureFENREVELProtobuf(theSendData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

                        Result = Serializer.Deserialize<string[]>(new MemoryStream(theSecureData));
                    }
                    else
                    {

                        // These are parallel arrays: index i of each belongs to Tags[i]. A null
                        // Tags throws on Length and ends in the catch with -1.
                        string[] tagNames = new string[Tags.Length];
                        string[] GroupNames = new string[Tags.Length];
                        for (int i = 0; i <= Tags.Length - 1; i++)
                        {
                            string s = Tags[i];
                            // Splits at the last dot, so 'Plant.Line1.Pump' becomes tag 'Pump' and
                            // group 'Plant.Line1'. Because spos must be above 0, a name with no
                            // dot (-1) or only a leading dot (0) is kept whole with an empty
                            // group. A trailing dot, as in 'Plant.', gives an empty tag name with
                            // group 'Plant'.
                            int spos = s.LastIndexOf(".");
                            if (spos > 0)
                            {
                                tagNames[i] = s.Substring(spos + 1);
                                GroupNames[i] = s.Remove(spos);
                            }
                            else
                            {
                                tagNames[i] = s;
                                GroupNames[i] = "";
                            }
                        }
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Sends the two parallel arrays as the last inner arguments of
                            // 'SecureRemoveTags'.
                            Result = (string[])(ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureRemoveTags", new object[] { 1, theUser(), theEncryptedPassword(), tagNames, GroupNames } }))));
                        }
                        else
                        {
                            Result = (string[])(ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureRemoveTags", new object[] { 1, theUser(), theEncryptedPassword(), tagNames, GroupNames } }))));
                        }
                    }
                    // One status covers the whole batch; this method reports no per-tag outcome.
                    if (Result == null)
                    {
                        ErrorString = "Error removing Tags ";
                    }
                    else
                    {
                        if (Result[0] == "Success")
                        {
                            bSuccess = true;
                        }
                        else
                        {
                            ErrorString = Result[1];
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }
                if (bSuccess)
                    return 1;
                else
                    return 0;
            }
            catch (Exception)
            {
                // Unable to access server so destroy OPCWCF object that is causing the problem
                m_LastWelreZoVersion = 0;
                // ErrorString keeps 'Success' on this path as well, so only -1 signals the
                // failure.
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                return -1;
            }
        }


        /// <summary>
        /// Clears every tag on the local node with no relay host by forwarding to
        /// localDeleteAllTags. The error text is local, so only the return code reaches the caller.
        /// </summary>
        [Description("The DeleteAllTags Function removes all Tags from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 0 if error occurs.\rReturns 1 if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int DeleteAllTags()
        {
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            return localDeleteAllTags("localhost", ref ErrorString, "");
        }

        [Description("The DeleteAllTags Function removes all Tags from the existing Tag configuration.\rReturns -1 if service is not reachable.\rReturns 0 if error occurs.\rReturns 1 if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int DeleteAllTags(string NetworkNode)
        {
            // A null or empty node defaults to the local machine before the call is forwarded.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            //Default OPC FENREVEL implementation
            string ErrorString = "Success";
            return localDeleteAllTags(NetworkNode, ref ErrorString, "");
        }
    }
}
