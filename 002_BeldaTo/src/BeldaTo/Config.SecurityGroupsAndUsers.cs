/*
 * Runs security administration calls against a FENREVEL service: it lists security user names,
 * removes a security group or user, and reads the CSV header strings used for group and user
 * export. Each public overload fills in "localhost" for an empty node and an empty remote host
 * name where none is given, then calls a private local method that does the work. Each private
 * method calls GetOPCWCF first and then branches on m_LastWelreZoVersion and opcwcf.UseProtobuf().
 * Below 128 nothing is sent. From 300, when the connection reports protobuf, a numbered
 * FENREVELPacket goes through SecureFENREVELProtobuf; otherwise a ClassByteConvert object array
 * goes through SecureWelreZo. On any exception each method zeroes m_LastWelreZoVersion and drops
 * the node's entry from m_colOPCWCF before returning its failure value.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {

        /// <summary>
        /// Asks the service for the security user names. It never returns null: on any failure it
        /// returns an empty array and sets ErrorString. The request format depends on
        /// m_LastWelreZoVersion: below 128 security is unsupported, from 300 protobuf is used
        /// when the connection allows it, from 303 encrypted config values are used, and from 311
        /// local calls are packed with the caller's credentials.
        /// </summary>
        private string[] localGetSecurityUserNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // emptyString is what every failure path hands back, so callers get a zero-length
            // array instead of null. returnString stays null unless a "Success" reply is stripped
            // further down, and that null is what selects emptyString at the end.
            string[] emptyString = new string[0];
            string[] returnString = null;
            // A null or empty node means localhost; this is also the key later passed to
            // m_colOPCWCF.Remove in the catch block.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF opcwcf = null;
            string[] iStringArray = null;
            // ErrorString is reset on entry, so whatever the caller passed in is overwritten;
            // later steps replace it only on failure.
            ErrorString = "Success";

            try
            {
                // GetOPCWCF must run before the version checks, because every branch below reads
                // m_LastWelreZoVersion.
                opcwcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Below 128 no request is made: ErrorString gets the not-supported text and the
                // method falls through to return emptyString.
                if (m_LastWelreZoVersion >= 128)
                {
                    // The protobuf path needs both a version of at least 300 and a connection that
                    // reports UseProtobuf; a newer service on a non-protobuf connection still
                    // takes the SecureWelreZo object-array call further down.
                    if (m_LastWelreZoVersion >= 300 && opcwcf.UseProtobuf())
                    {
                        // Only one of these two is built, chosen by the 303 gate, and the other
                        // stays null; the same gate is tested again when packing and serializing,
                        // so all three checks have to agree or a null object is used.
                        var config_values = default(Config_Values);
                        var config_values_encryption = default(Config_Values_with_Encryption);
                        if (m_LastWelreZoVersion >= 303)
                        {
                            config_values_encryption = new Config_Values_with_Encryption();
                            config_values_encryption.Version = 1;
                            // From 303 up to 310 the user name and encrypted password travel as
                            // plain fields. From 311 with no remote host neither field is set
                            // here, because the credentials go in through ConfigPack further down
                            // instead.
                            if (m_LastWelreZoVersion < 311)
                            {
                                config_values_encryption.UserName = theUser();
                                config_values_encryption.EncryptedPassword = theEncryptedPassword();
                            }
                            else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Don't send user/password separately - will be sent as part of Packed FENREVELPacket
                                config_values_encryption.UserName = "";
                                // Even though Packed value is encrypted, send a string password that is created from user+password
                                // Service will UnPack with user+ABC password combination created the same way, but not allow any other user to work with Unpack
                                config_values_encryption.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            // These settings are identical in both request shapes, so a change to
                            // one shape's fields should be mirrored in the other branch.
                            config_values_encryption.ConvertPropertiesVersion = 2;
                            config_values_encryption.FromConfigApp = true;
                            config_values_encryption.ConfigType = "Users";
                        }
                        else
                        {
                            config_values = new Config_Values();
                            config_values.Version = 1;
                            config_values.UserName = theUser();
                            config_values.EncryptedPassword = theEncryptedPassword();
                            config_values.ConvertPropertiesVersion = 2;
                            config_values.FromConfigApp = true;
                            config_values.ConfigType = "Users";
                        }
                        // The inner request carries only the method name GetListViewNames. Its
                        // serialized bytes become the packed value of the outer Config_Values
                        // object, which is serialized in turn, so the FENREVELPacket carries two
                        // nested protobuf layers.
                        var sub_values = new Config_Sub_Values();
                        sub_values.Version = 1;
                        sub_values.MethodName = "GetListViewNames";
                        var ms1 = new MemoryStream();
                        ProtoBuf.Serializer.Serialize(ms1, sub_values);
                        byte[] myData1 = ms1.ToArray();
                        if (m_LastWelreZoVersion >= 303)
                        {
                            config_values_encryption.SetPackedValueFromRequest(myData1);
                        }
                        else
                        {
                            config_values.PackedValueFromRequest = myData1;
                        }

                        var ms2 = new MemoryStream();
                        if (m_LastWelreZoVersion >= 303)
                        {
                            ProtoBuf.Serializer.Serialize(ms2, config_values_encryption);
                        }
                        else
                        {
                            ProtoBuf.Serializer.Serialize(ms2, config_values);
                        }
                        byte[] myBytes = ms2.ToArray();

                        // A remote host switches the packet to version 2 with LDCMode 1 and the
                        // host in LDCHost; a local call uses version 1 and leaves those fields
                        // unset.
                        var msoasPacket = new MemoryStream();
                        var packetFromConfig = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packetFromConfig.Version = 2;
                            packetFromConfig.LDCMode = 1;
                            packetFromConfig.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            packetFromConfig.Version = 1;
                        }
                        // Command choice here: 1384 for version 311 and up with no remote host,
                        // 384 for 303 and up otherwise, and 65 for 300 to 302. So version 305
                        // local gets 384, and version 312 through a remote host also gets 384 and
                        // is not passed through ConfigPack.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Special command for Config App only
                            packetFromConfig.CommandNumber = 1384;
                            // Encrypt Config Service packet with same user/password
                            // Service only accepts encrypted packets for this special call
                            myBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()),
                                    opcwcf.BaseInstanceID(),myBytes);
                        }
                        else if (m_LastWelreZoVersion >= 303)
                        {
                            packetFromConfig.CommandNumber = 384;
                        }
                        else
                        {
                            packetFromConfig.CommandNumber = 65;
                        }
                        // DataAsBytes holds the serialized Config_Values bytes; they are
                        // ConfigPack output only in the 1384 case.
                        packetFromConfig.DataAsBytes = myBytes;
                        ProtoBuf.Serializer.Serialize(msoasPacket, packetFromConfig);
                        byte[] recdata = msoasPacket.ToArray();
                        // The last argument tells SecureFENREVELProtobuf whether a remote host is
                        // in use. The user and encrypted password are passed to it on every path,
                        // whatever went into the packet itself.
                        byte[] oasbyteresult = opcwcf.SecureFENREVELProtobuf(recdata, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // funcfailed marks an unpack failure, so deserialization is skipped and
                        // the prepared "Error" array drives the result.
                        bool funcfailed = false;
                        // From 311 every reply is unpacked, remote or local, even though only the
                        // local request was packed. The first key argument is always the
                        // credential-derived string; the second is that same string for a remote
                        // host, or BaseInstanceID for a local call, matching what ConfigPack used
                        // on the request side.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // Decode at Config App
                            string instanceID;
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = opcwcf.BaseInstanceID();
                            }
                            try
                            {
                                // Unpacked with same credentials as used to pack
                                oasbyteresult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()),
                                    instanceID, oasbyteresult);
                            }
                            catch (Exception)
                            {
                                // The failure array is shaped like a service error reply, so the
                                // shared status check after this block sets ErrorString from
                                // element 1 again and the method returns emptyString.
                                iStringArray = new string[2];
                                iStringArray[0] = "Error";
	                            iStringArray[1] = "Network Error";
                                ErrorString = "Network Error";
                                funcfailed = true;
                            }
                        }
                        if (!funcfailed)
                        {
                            var ms3 = new MemoryStream(oasbyteresult);
                            if (m_LastWelreZoVersion >= 303)
                            {
                                // From 303 the reply is a Config_Values_Result_with_Encryption. On
                                // Success its packed value is deserialized straight into the name
                                // list and returned at once, so the "Success"-prefix stripping
                                // further down is not applied on this path.
                                var config_values_encryption_result = ProtoBuf.Serializer.Deserialize<Config_Values_Result_with_Encryption>(ms3);
                                if (config_values_encryption_result.Success)
                                {
                                    iStringArray = ProtoBuf.Serializer.Deserialize<string[]>(
                                        new MemoryStream(config_values_encryption_result.GetPackedValueFromResponse()));
                                    return iStringArray;
                                }
                                else
                                {
                                    // A failed result is turned into the same {"Error", message}
                                    // shape, so the shared check after the protobuf block sets
                                    // ErrorString again and emptyString is returned.
                                    iStringArray = new string[2];
                                    iStringArray[0] = "Error";
                                    iStringArray[1] = config_values_encryption_result.ErrorString;
                                    ErrorString = config_values_encryption_result.ErrorString;
                                }
                            }
                            else
                            {
                                // From 300 to 302 the reply is a plain Config_Values_Result. On
                                // success its packed bytes become iStringArray and flow to the
                                // shared check, which expects element 0 to be "Success".
                                var config_values_result = ProtoBuf.Serializer.Deserialize<Config_Values_Result>(ms3);
                                if (config_values_result.Success)
                                {
                                    iStringArray = ProtoBuf.Serializer.Deserialize<string[]>(
                                       new MemoryStream(config_values_result.PackedValueFromResponse));
                                }
                                else
                                {
                                    iStringArray = new string[2];
                                    iStringArray[0] = "Error";
                                    iStringArray[1] = config_values_result.ErrorString;
                                    ErrorString = config_values_result.ErrorString;
                                }
                            }
                        }
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // In the legacy call through a remote host, the object array is {2, 1,
                        // host, "", method name, arguments}, and the arguments are 1, the user and
                        // the encrypted password. ClassByteConvert turns it into bytes,
                        // SecureWelreZo sends them, and the reply is cast back to string[]. A
                        // reply of another type throws InvalidCastException and ends in the catch
                        // block.
                        iStringArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(
                            ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetUserNames", new object[] { 1, theUser(), theEncryptedPassword() } })));
                    }
                    else
                    {
                        // The local legacy form has no routing prefix and sends {1, method name,
                        // arguments} with the same argument array.
                        iStringArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(
                            ClassByteConvert.ToByte(new object[] { 1, "SecureGetUserNames", new object[] { 1, theUser(), theEncryptedPassword() } })));
                    }
                    // A null reply leaves returnString null, so the generic ErrorString set here
                    // goes with an emptyString return.
                    if (iStringArray == null)
                    {
                        ErrorString = "Error Obtaining Security User Names";
                    }
                    else if (iStringArray[0] == "Success")
                    {
                        // Element 0 is the status, so the names are elements 1 to n-1. For
                        // {"Success", "Admin", "Operator"}, n is 3, the new array gets 3 - 2 + 1 =
                        // 2 slots, and the loop copies indices 1 and 2 into 0 and 1. A reply of
                        // just {"Success"} gives a zero-length array, which is returned as is.
                        returnString = new string[iStringArray.GetLength(0) - 2 + 1];
                        System.Int32 iLoopC = 0;
                        var loopTo = iStringArray.GetLength (0) - 1;
                        for (iLoopC = 1; iLoopC <= loopTo; iLoopC += 1)
                            returnString[iLoopC - 1] = iStringArray[iLoopC];
                    }
                    else
                    {
                        // Any other status takes element 1 as the message. A reply with a single
                        // element throws IndexOutOfRangeException here and ends in the catch
                        // block.
                        ErrorString = iStringArray[1];
                    }
                }
                else
                {
                    ErrorString = "Security is not supported in this version of the FENREVEL Service, upgrade to the latest version for Security support";
                }
                if (returnString is null)
                {
                    return emptyString;
                }
                else
                {
                    return returnString;
                }
            }
            catch (Exception e)
            {
                // Zeroing m_LastWelreZoVersion means any version test made before it is set again
                // sees 0, below every gate in this class. The node's entry is then removed from
                // m_colOPCWCF, and any error from that removal is swallowed so the message below
                // is still set.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                } // ' Hurry and remove in failure case, same as done in CreateObject Function when used for a server connection.
                // The message is the fixed prefix, a CRLF, then the exception text.
                ErrorString = "Error Obtaining Security User Names" + "\r\n" + "Exception: " + e.Message;
                return emptyString;
            }
        }


        /// <summary>
        /// This overload always targets localhost with no remote host. Its ErrorString is a local
        /// that is thrown away, so the caller sees only the 1, 0 or -1 result.
        /// </summary>
        [Description("The RemoveSecurityGroup Function removes a Security Group from the existing Security configuration." +
  "\rReturns -1 if service is not reachable." +
  "\rReturns 1 if successful." +
  "\rReturns 0 if the Group does not exist or removing the Group failed." +
  "\rGroup is the name of the Group to remove." +
  "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
  "\rErrorString will be set to Success when function is successful and an error message when in error." +
  "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveSecurityGroup(string Group)
        {
            string ErrorString = "Success";
            return localRemoveSecurityGroup(Group,  "localhost",  ref ErrorString, "");
        }


        /// <summary>
        /// A null or empty node falls back to localhost; the error text is again discarded.
        /// </summary>
        [Description("The RemoveSecurityGroup Function removes a Security Group from the existing Security configuration." +
  "\rReturns -1 if service is not reachable." +
  "\rReturns 1 if successful." +
  "\rReturns 0 if the Group does not exist or removing the Group failed." +
  "\rGroup is the name of the Group to remove." +
  "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
  "\rErrorString will be set to Success when function is successful and an error message when in error." +
  "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveSecurityGroup(string Group,  string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            return localRemoveSecurityGroup(Group,  NetworkNode,  ref ErrorString, "");
        }


        /// <summary>
        /// The default set here is not read by the work method: localRemoveSecurityGroup resets
        /// ErrorString to "Success" on entry and overwrites it on failure, so callers should read
        /// it only after the call returns.
        /// </summary>
        [Description("The RemoveSecurityGroup Function removes a Security Group from the existing Security configuration." +
  "\rReturns -1 if service is not reachable." +
  "\rReturns 1 if successful." +
  "\rReturns 0 if the Group does not exist or removing the Group failed." +
  "\rGroup is the name of the Group to remove." +
  "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
  "\rErrorString will be set to Success when function is successful and an error message when in error." +
  "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveSecurityGroup(string Group,  string NetworkNode,  ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localRemoveSecurityGroup(Group,  NetworkNode,  ref ErrorString, "");
        }


        /// <summary>
        /// This is the only overload that forwards a remote host; passing an empty
        /// RemoteSCADAHostingName makes the same call as the three-argument form.
        /// </summary>
        [Description("The RemoveSecurityGroup Function removes a Security Group from the existing Security configuration." +
  "\rReturns -1 if service is not reachable." +
  "\rReturns 1 if successful." +
  "\rReturns 0 if the Group does not exist or removing the Group failed." +
  "\rGroup is the name of the Group to remove." +
  "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
  "\rErrorString will be set to Success when function is successful and an error message when in error." +
  "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveSecurityGroup(string Group,  string NetworkNode,  ref string ErrorString,  string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localRemoveSecurityGroup(Group,  NetworkNode,  ref ErrorString, RemoteSCADAHostingName);
        }
 	
        /// <summary>
        /// Returns 1 only when the reply's element 0 is "Success". It returns 0 for a service below
        /// 128, a null reply or any other status, and -1 only from the catch block, so any
        /// exception in the try gives -1, not just an unreachable service.
        /// </summary>
        private int localRemoveSecurityGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF opcwcf = null;
            string[] iStringArray = null;
            ErrorString = "Success";

            try
            {
                opcwcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                bool returnResult = false;
                if (m_LastWelreZoVersion >= 128)
                {
                    // The protobuf request is a single Ver_User_Pass_String with the group name in
                    // StringValue; there is no inner Config_Sub_Values layer as in the user-name
                    // listing.
                    if (m_LastWelreZoVersion >= 300 && opcwcf.UseProtobuf())
                    {
                        var ms1 = new MemoryStream();
                        var pack_user_pass_string = new Ver_User_Pass_String();
                        pack_user_pass_string.Version = 1;
                        // The credentials are handled as in the user-name listing: plain fields
                        // before 311, a derived password for a remote host from 311, and nothing
                        // set for a local call from 311, where ConfigPack carries them.
                        if (m_LastWelreZoVersion < 311)
                        {
                            pack_user_pass_string.UserName = theUser();
                            pack_user_pass_string.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Don't send user/password separately - will be sent as part of Packed FENREVELPacket
                            pack_user_pass_string.UserName = "";
                            // Even though Packed value is encrypted, send a string password that is created from user+password
                            // Service will UnPack with user+ABC password combination created the same way, but not allow any other user to work with Unpack
                            pack_user_pass_string.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        pack_user_pass_string.StringValue = Group;
                        ProtoBuf.Serializer.Serialize(ms1, pack_user_pass_string);

                        byte[] myBytes = ms1.ToArray();
                        var msoasPacket = new MemoryStream();
                        var packetFromConfig = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packetFromConfig.Version = 2;
                            packetFromConfig.LDCMode = 1;
                            packetFromConfig.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            packetFromConfig.Version = 1;
                        }
                        // The only choice is 1104 for version 311 and up with no remote host, and
                        // 104 for every other protobuf case, including 300 to 310 and remote calls
                        // from 311. Unlike the user-name listing, 303 brings no separate command.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Special command for Config App only
                            packetFromConfig.CommandNumber = 1104;
                            // Encrypt Config Service packet with same user/password
                            // Service only accepts encrypted packets for this special call
                            myBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()),
                                opcwcf.BaseInstanceID(), myBytes);
                        }
                        else
                        {
                            packetFromConfig.CommandNumber = 104;
                        }
                        packetFromConfig.DataAsBytes = myBytes;
                        ProtoBuf.Serializer.Serialize(msoasPacket, packetFromConfig);
                        byte[] recdata = msoasPacket.ToArray();
                        // The reply is deserialized directly as string[] with no ConfigUnPack
                        // step, even when the request was packed, and its element 0 is then tested
                        // exactly like a legacy reply.
                        iStringArray = ProtoBuf.Serializer.Deserialize<string[]>(
                            new MemoryStream(opcwcf.SecureFENREVELProtobuf(recdata, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The legacy method is SecureRemoveSecurity, with the group name added as
                        // the fourth argument after 1, user and encrypted password; the remote
                        // form carries the same {2, 1, host, ""} routing prefix as elsewhere.
                        iStringArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(
                            ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureRemoveSecurity", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                    }
                    else
                    {
                        iStringArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(
                            ClassByteConvert.ToByte(new object[] { 1, "SecureRemoveSecurity", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                    }
                    if (iStringArray == null)
                    {
                        ErrorString = "Error Removing Security Group";
                    }
                    else if (iStringArray[0] == "Success")
                    {
                        returnResult = true;
                    }
                    else
                    {
                        ErrorString = iStringArray[1];
                    }
                }
                else
                {
                    ErrorString = "Security is not supported in this version of the FENREVEL Service, upgrade to the latest version for Security support";
                }
                // returnResult becomes true only through the "Success" branch, so every other
                // outcome in the try ends as 0.
                if (returnResult)
                {
                    return 1;
                }
                else
                {
                    return 0;
                }
            }
            catch (Exception e)
            {
                // The failure cleanup is the same as in the user-name listing: version zeroed,
                // node entry removed, removal errors ignored, and -1 returned with the exception
                // text in ErrorString.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                } // ' Hurry and remove in failure case, same as done in CreateObject Function when used for a server connection.
                ErrorString = "Error Removing Security Group" + "\r\n" + "Exception: " + e.Message;
                return -1;
            }
        }

        /// <summary>
        /// These overloads mirror RemoveSecurityGroup: this one is localhost only, and its error
        /// text is discarded.
        /// </summary>
        [Description("The RemoveSecurityUser Function removes a Security User from the existing Security configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the User does not exist or removing the User failed." +
            "\rUserName is the name of the User to remove." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveSecurityUser(string UserName)
        {
            string ErrorString = "Success";
            return localRemoveSecurityUser(UserName, "localhost", ref ErrorString, "");
        }


        [Description("The RemoveSecurityUser Function removes a Security User from the existing Security configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the User does not exist or removing the User failed." +
            "\rUserName is the name of the User to remove." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveSecurityUser(string UserName, string NetworkNode)
        {
            // A null or empty node becomes localhost before the call, and the work method applies
            // the same default again.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            string ErrorString = "Success";
            return localRemoveSecurityUser(UserName, NetworkNode, ref ErrorString, "");
        }


        [Description("The RemoveSecurityUser Function removes a Security User from the existing Security configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the User does not exist or removing the User failed." +
            "\rUserName is the name of the User to remove." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveSecurityUser(string UserName, string NetworkNode, ref string ErrorString)
        {
            // The caller's ErrorString is overwritten on entry by localRemoveSecurityUser, so the
            // "Success" default here only matters if the call throws before that point.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localRemoveSecurityUser(UserName, NetworkNode, ref ErrorString, "");
        }


        [Description("The RemoveSecurityUser Function removes a Security User from the existing Security configuration." +
  "\rReturns -1 if service is not reachable." +
  "\rReturns 1 if successful." +
  "\rReturns 0 if the User does not exist or removing the User failed." +
  "\rUserName is the name of the User to remove." +
  "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
  "\rErrorString will be set to Success when function is successful and an error message when in error." +
  "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveSecurityUser(string UserName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Only this overload forwards RemoteSCADAHostingName; note that the work method
            // refuses it on the protobuf path.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            if (string.IsNullOrEmpty(ErrorString)) { ErrorString = "Success"; }
            return localRemoveSecurityUser(UserName, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Return codes follow localRemoveSecurityGroup: 1 on a "Success" reply, 0 for an old
        /// service, a null reply, any other status or a refused remote protobuf call, and -1 from
        /// the catch block.
        /// </summary>
        private int localRemoveSecurityUser(string UserName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF opcwcf = null;
            string[] iStringArray = null;
            ErrorString = "Success";

            try
            {
                opcwcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                bool returnResult = false;
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && opcwcf.UseProtobuf())
                    {
                        var ms1 = new MemoryStream();
                        var pack_user_pass_string = new Ver_User_Pass_String();
                        pack_user_pass_string.Version = 1;
                        // Unlike group removal, the protobuf path runs only without a remote host.
                        // With one, the else branch builds an "Error" reply instead of sending a
                        // request, so the method returns 0 with that text. Remote removal still
                        // goes through the legacy SecureWelreZo call when protobuf is not in use.
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Before 311 the credentials ride in the request fields; from 311 they
                            // are left unset and carried by ConfigPack instead.
                            if (m_LastWelreZoVersion < 311)
                            {
                                pack_user_pass_string.UserName = theUser();
                                pack_user_pass_string.EncryptedPassword = theEncryptedPassword();
                            }
                            pack_user_pass_string.StringValue = UserName;
                            ProtoBuf.Serializer.Serialize(ms1, pack_user_pass_string);

                            byte[] myBytes = ms1.ToArray();
                            var msoasPacket = new MemoryStream();
                            var packetFromConfig = new FENREVELPacket();
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                packetFromConfig.Version = 2;
                                packetFromConfig.LDCMode = 1;
                                packetFromConfig.LDCHost = RemoteSCADAHostingName;
                            }
                            else
                            {
                                packetFromConfig.Version = 1;
                            }
                            // Command 1137 is used from version 311, with the body packed under
                            // the credential-derived string and BaseInstanceID; 300 to 310 use 137
                            // with the body unpacked.
                            if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // Special command for Config App only
                                packetFromConfig.CommandNumber = 1137;
                                // Encrypt Config Service packet with same user/password
                                // Service only accepts encrypted packets for this special call
                                myBytes = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()),
                                    opcwcf.BaseInstanceID(), myBytes);
                            }
                            else
                            {
                                packetFromConfig.CommandNumber = 137;
                            }
                            packetFromConfig.DataAsBytes = myBytes;
                            ProtoBuf.Serializer.Serialize(msoasPacket, packetFromConfig);
                            byte[] recdata = msoasPacket.ToArray();
                            // As in group removal, the reply is read directly as string[] without
                            // ConfigUnPack.
                            iStringArray = ProtoBuf.Serializer.Deserialize<string[]>(
                                new MemoryStream(opcwcf.SecureFENREVELProtobuf(recdata, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                        }
                        else
                        {
                            // The message in element 1 reaches ErrorString through the shared
                            // status check below, and the method returns 0.
                            iStringArray = new string[2];
                            iStringArray[0] = "Error";
                            iStringArray[1] = "Security functions are not supported over Live Data Cloud";
                        }
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The legacy method is SecureRemoveUser, with the user name to remove as
                        // the fourth argument after 1, the caller's user and encrypted password.
                        iStringArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(
                            ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureRemoveUser", new object[] { 1, theUser(), theEncryptedPassword(), UserName } })));
                    }
                    else
                    {
                        iStringArray = (string[])ClassByteConvert.FromByte(opcwcf.SecureWelreZo(
                            ClassByteConvert.ToByte(new object[] { 1, "SecureRemoveUser", new object[] { 1, theUser(), theEncryptedPassword(), UserName } })));
                    }
                    if (iStringArray == null)
                    {
                        ErrorString = "Error Removing Security User";
                    }
                    else if (iStringArray[0] == "Success")
                    {
                        returnResult = true;
                    }
                    else
                    {
                        // A non-Success reply must carry a message in element 1; a one-element
                        // reply throws here and is reported as -1 by the catch.
                        ErrorString = iStringArray[1];
                    }
                }
                else
                {
                    ErrorString = "Security is not supported in this version of the FENREVEL Service, upgrade to the latest version for Security support";
                }
                if (returnResult)
                {
                    return 1;
                }
                else
                {
                    return 0;
                }
            }
            catch (Exception e)
            {
                // The same cleanup as the other methods: version zeroed, node entry dropped, and
                // -1 returned with the exception text.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                } // ' Hurry and remove in failure case, same as done in CreateObject Function when used for a server connection.
                ErrorString = "Error Removing Security User" + "\r\n" + "Exception: " + e.Message;
                return -1;
            }
        }


        /// <summary>
        /// No overload of this function exposes an ErrorString, so a failure is visible to callers
        /// only as an empty string.
        /// </summary>
        [Description("The SecurityCSVHeaderString Function returns a String of comma-separated heading to be used with the SecurityCSVExport Function." +
          "\rReturns Empty String if service is not reachable." +
          "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
          "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string SecurityCSVHeaderString()
        {
            return localSecurityCSVHeaderString("localhost", "");
        }


        [Description("The SecurityCSVHeaderString Function returns a String of comma-separated heading to be used with the SecurityCSVExport Function." +
          "\rReturns Empty String if service is not reachable." +
          "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
          "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string SecurityCSVHeaderString(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            return localSecurityCSVHeaderString(NetworkNode, "");
        }


        [Description("The SecurityCSVHeaderString Function returns a String of comma-separated heading to be used with the SecurityCSVExport Function." +
          "\rReturns Empty String if service is not reachable." +
          "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
          "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string SecurityCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            return localSecurityCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
        }
 	
        /// <summary>
        /// Returns the header text, or "" for a service below 128 or any exception; the two cases
        /// look the same to the caller.
        /// </summary>
        private string localSecurityCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF opcwcf = null;
            string returnHeadString;
            try
            {
                opcwcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && opcwcf.UseProtobuf())
                    {
                        var ms1 = new MemoryStream();
                        var packetFromConfig = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packetFromConfig.Version = 2;
                            packetFromConfig.LDCMode = 1;
                            packetFromConfig.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            packetFromConfig.Version = 1;
                        }
                        // Command 112 carries no data payload: the packet holds only the routing
                        // fields and the number, and the credentials go only to
                        // SecureFENREVELProtobuf. The reply is a single protobuf string.
                        packetFromConfig.CommandNumber = 112;
                        ProtoBuf.Serializer.Serialize(ms1, packetFromConfig);
                        byte[] recdata = ms1.ToArray();
                        returnHeadString = ProtoBuf.Serializer.Deserialize<string>(
                            new MemoryStream(opcwcf.SecureFENREVELProtobuf(recdata, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        object[] headerReply = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            headerReply = ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "CSVSecurityHeaderString", new object[] { 1 } })));
                        }
                        else
                        {
                            headerReply = ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "CSVSecurityHeaderString", new object[] { 1 } })));
                        }
                        // A legacy reply is an object array whose element 0 is the header.
                        // Convert.ToString turns a null element into "", and a null or empty reply
                        // array throws here and is caught, which also yields "".
                        returnHeadString = Convert.ToString(headerReply[0]);
                    }
                }
                else
                {
                    returnHeadString = "";
                }
            }
            catch (Exception)
            {
                // The cleanup matches the other methods, but no message is kept; the exception is
                // dropped and "" returned.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                } // Hurry and remove in failure case, same as done in CreateObject Function when used for a server connection.
                returnHeadString = "";
            }
            return returnHeadString;
        }

        /// <summary>
        /// This is the users counterpart of SecurityCSVHeaderString; it is localhost only, with no
        /// remote host.
        /// </summary>
        [Description("The SecurityUsersCSVHeaderString Function returns a String of comma-separated heading to be used with the SecurityUsersCSVExport Function." +
            "\rReturns Empty String if service is not reachable." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string SecurityUsersCSVHeaderString()
        {
            return localSecurityUsersCSVHeaderString( "localhost", "");
        }

        [Description("The SecurityUsersCSVHeaderString Function returns a String of comma-separated heading to be used with the SecurityUsersCSVExport Function." +
          "\rReturns Empty String if service is not reachable." +
          "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
          "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string SecurityUsersCSVHeaderString(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            return localSecurityUsersCSVHeaderString( NetworkNode, "");
        }

        [Description("The SecurityUsersCSVHeaderString Function returns a String of comma-separated heading to be used with the SecurityUsersCSVExport Function." +
          "\rReturns Empty String if service is not reachable." +
          "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
          "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string SecurityUsersCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            return localSecurityUsersCSVHeaderString( NetworkNode, RemoteSCADAHostingName);
        }

        /// <summary>
        /// The logic matches localSecurityCSVHeaderString, with command 145 on the protobuf path
        /// and CSVUserHeaderString on the legacy path.
        /// </summary>
        private string localSecurityUsersCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName )
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF opcwcf = null;
            string returnHeadString;

            try
            {
                opcwcf = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && opcwcf.UseProtobuf())
                    {
                        var ms1 = new MemoryStream();
                        var packetFromConfig = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packetFromConfig.Version = 2;
                            packetFromConfig.LDCMode = 1;
                            packetFromConfig.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            packetFromConfig.Version = 1;
                        }
                        // Command 145 also sends no payload; only routing fields and the number go
                        // in the packet.
                        packetFromConfig.CommandNumber = 145;
                        ProtoBuf.Serializer.Serialize(ms1, packetFromConfig);
                        byte[] recdata = ms1.ToArray();
                        returnHeadString = ProtoBuf.Serializer.Deserialize<string>(
                            new MemoryStream (opcwcf.SecureFENREVELProtobuf(recdata, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        object[] headerReply = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            headerReply = ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "CSVUserHeaderString", new object[] { 1 } })));
                        }
                        else
                        {
                            headerReply = ClassByteConvert.FromByte(opcwcf.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "CSVUserHeaderString", new object[] { 1 } })));
                        }
                        // As for the group header, a null element gives "", and a null or empty
                        // reply array ends in the catch with "".
                        returnHeadString = Convert.ToString(headerReply[0]);
                    }
                }
                else
                {
                    returnHeadString = "";
                }
            }
            catch (Exception)
            {
                // A failure resets the version and drops the node's m_colOPCWCF entry, so the next
                // call for this node does not find the old entry.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                } // Hurry and remove in failure case, same as done in CreateObject Function when used for a server connection.
                returnHeadString = "";
            }
            return returnHeadString;
        }
        /// <summary>
        /// This overload routes to localhost with no remote host; its ErrorString is a local that
        /// is discarded, so only the returned array reaches the caller.
        /// </summary>
        [Description("The SecurityCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Security Group." +
            "\rThis function is to be used in conjuction with the SecurityCSVHeaderString Function." +
            "\rReturns Empty Array if service is not reachable." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] SecurityCSVExport()
        {
            string ErrorString = "Success";
            return localSecurityCSVExport( "localhost", ref ErrorString, "");
        }
    }
}
