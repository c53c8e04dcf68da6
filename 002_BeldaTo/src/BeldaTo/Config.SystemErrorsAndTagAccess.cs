/*
 * Fetches system errors, connected client users, a web token and per-user tag read access from a
 * FENREVEL service on a network node, optionally through a remote hosting name. Each public
 * overload fills in defaults and hands off to a private local* method. That method gets a client
 * from GetOPCWCF and branches on the shared m_LastWelreZoVersion. Below the method's minimum
 * version it returns an error message. At 300 or higher, when UseProtobuf agrees, it sends a
 * protobuf command packet through SecureFENREVELProtobuf; otherwise it sends a ClassByteConvert
 * object array through SecureWelreZo. Failures return an empty array or string with the reason in
 * the ref ErrorString, and an exception in the exchange zeroes m_LastWelreZoVersion and drops the
 * node's entry from m_colOPCWCF.
 */
using System;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Returns system error messages with a parallel flag array saying which entries are in
        /// error. SystemType, Group and Category act as filters, and which of them are empty
        /// decides both the reply layout and whether each message gets a timestamp prefix.
        /// </summary>
        private string[] localGetSystemErrors(string SystemType, string Group, string Category, ref bool[] CurrentlyInError, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            string[] aTempArray = new string[] { };
            // Reset before any work, so every failure return leaves callers with an empty flag
            // array rather than whatever they passed in.
            CurrentlyInError = new bool[] { };

            // The normalized node name is also the key later passed to m_colOPCWCF.Remove when an
            // exception occurs.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            object[] objResp = null;

            // Legacy argument block: a leading 1, the component's user and encrypted password,
            // then the three filters. Only the legacy branch sends it.
            object[] oaArgs = new object[6];
            oaArgs[0] = 1;
            oaArgs[1] = theUser();
            oaArgs[2] = theEncryptedPassword();
            oaArgs[3] = SystemType;
            oaArgs[4] = Group;
            oaArgs[5] = Category;

            IOPCWCF OPCWCF = null;
            // Preset to Success; every failure path overwrites it, so Success remains only when a
            // list is returned.
            ErrorString = "Success";

            try
            {
                OPCWCF = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // GetOPCWCF is called before this check and is expected to refresh
                // m_LastWelreZoVersion. A value of 0 means the service could not be reached, 1
                // to 156 means the service is too old, and 157 or more means the call is
                // supported.
                if (this.m_LastWelreZoVersion >= 157)
                {
                    // Protobuf is used only when the service reports 300 or higher and the
                    // client's UseProtobuf agrees; otherwise the legacy object-array call runs,
                    // even on newer services.
                    if ((this.m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf()))
                    {
                        //  COMMAND   SCRIPT
                        // 329        255329,(packet proto)
                        //

                        var data = new Get_System_Errors() { Version = 1 };

                        // Where the credentials go depends on the version. Below 311 the
                        // component's user and encrypted password go inside the body. From 311
                        // with a remote host, the user is blank and the password field holds the
                        // ComputeABAsString value. From 311 on a local call both fields keep their
                        // defaults, and only the outer SecureFENREVELProtobuf arguments carry
                        // credentials.
                        if (this.m_LastWelreZoVersion < 311)
                        {
                            data.UserName = theUser();
                            data.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            //username would be empty, leave the security to the AB string.
                            data.UserName = "";
                            data.EncryptedPassword = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }

                        // The filters are copied as given; empty values are sent as they are and
                        // only affect how the reply is formatted below.
                        data.SystemType = SystemType;
                        data.Group = Group;
                        data.Category = Category;

                        // Serialization happens twice: the command body is serialized first, and
                        // its bytes then become DataAsBytes of a FENREVELPacket that is serialized
                        // again.
                        System.IO.MemoryStream mStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize<Get_System_Errors>(mStream, data);

                        byte[] cmdData = mStream.ToArray();

                        System.IO.MemoryStream mStream2 = new System.IO.MemoryStream();

                        //Preload the FENREVELPacket and send over this way
                        var packet = new FENREVELPacket();
                        // A remote host makes the packet version 2, with LDCMode 1 and the host
                        // name in LDCHost; local calls send version 1 without those fields.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packet.Version = 2;
                            packet.LDCMode = 1;
                            packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            packet.Version = 1;


                        // 329 selects the system-errors command; the other methods here use 330,
                        // 326 and 327.
                        packet.CommandNumber = 329;
                        packet.DataAsBytes = cmdData;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(mStream2, packet);

                        byte[] byData = mStream2.ToArray();

                        // The last argument is true exactly when a remote host name was given,
                        // matching the packet's LDC fields.
                        byte[] byRespData = OPCWCF.SecureFENREVELProtobuf(byData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)); //byte array overload

                        // From version 311 the reply must go through ConfigUnPack before it can be
                        // deserialized. The key pair is the AB string plus an instance ID, which
                        // is the AB string again for remote hosts and the client's BaseInstanceID
                        // otherwise.
                        if (this.m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                instanceID = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            else
                                instanceID = OPCWCF.BaseInstanceID();
                            // A failed unpack returns a security message directly instead of
                            // reaching the outer catch, so the cached client and the stored
                            // version are kept.
                            try
                            {
                                byRespData = BeldaTo.ABFunctions.ConfigUnPack(BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, byRespData);
                            }
                            catch (Exception)
                            {
                                ErrorString = "Invalid security access.";
                                return aTempArray;
                            }
                        }

                        // The reply carries Success, ErrorString and a SystemErrors array whose
                        // entries hold Message, IsError and ErrorTime.
                        var result = ProtoBuf.Serializer.Deserialize<System_Errors_Result>(new System.IO.MemoryStream(byRespData));
                        if (result.Success)
                        {
                            int i = 0;
                            // With no SystemType, each message is copied unchanged and its IsError
                            // goes into the same index of CurrentlyInError.
                            if (string.IsNullOrEmpty(SystemType))
                            {
                                int iCnt = result.SystemErrors.Length;
                                CurrentlyInError = new bool[iCnt];
                                string[] aList = new string[iCnt];
                                i = 0;
                                for (i = 0; i < iCnt; i++)
                                {
                                    aList[i] = result.SystemErrors[i].Message;
                                    CurrentlyInError[i] = result.SystemErrors[i].IsError;
                                }
                                return aList;
                            }
                            else
                            {
                                bool bIsError = false;
                                string sErrorDescription = null;
                                DateTime dtErrorTime = default(DateTime);

                                int iCnt = result.SystemErrors.Length;
                                CurrentlyInError = new bool[iCnt];
                                string[] aList = new string[iCnt];
                                i = 0;
                                for (i = 0; i < iCnt; i++)
                                {
                                    // A time prefix is added only when both Group and Category are
                                    // set: short date, a space, 24-hour time with milliseconds
                                    // such as 14:05:09.123, a space, then the message.
                                    if (string.IsNullOrEmpty(Group) || string.IsNullOrEmpty(Category))
                                    {
                                        sErrorDescription = result.SystemErrors[i].Message;
                                    }
                                    else
                                    {
                                        dtErrorTime = result.SystemErrors[i].ErrorTime;
                                        sErrorDescription = result.SystemErrors[i].Message;
                                        sErrorDescription = dtErrorTime.ToShortDateString() + " " + dtErrorTime.ToString("HH:mm:ss.fff") + " " + sErrorDescription;
                                    }

                                    bIsError = result.SystemErrors[i].IsError;
                                    CurrentlyInError[i] = bIsError;
                                    aList[i] = sErrorDescription;
                                }
                                return aList;
                            }
                        }
                        else
                        {
                            // The service's own error text is passed through, and CurrentlyInError
                            // stays the empty array set at the top.
                            ErrorString = result.ErrorString;
                            return aTempArray;
                        }
                    }
                    else
                    {
                        // Legacy envelope: a remote call sends {2, 1, host, "", method, args} and
                        // a local call sends {1, method, args}. The reply bytes are decoded back
                        // into an object array and parsed after the try block.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            objResp = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetServiceErrors", oaArgs })));
                        else
                        {
                            objResp = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetServiceErrors", oaArgs })));
                        }
                    }
                }
                else if (this.m_LastWelreZoVersion >= 1)
                {
                    ErrorString = "Service Version does not support GetSystemErrors, upgrade service.";
                    return aTempArray;
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return aTempArray;
                }
            }
            catch (Exception ex)
            {
                // An exception anywhere in the exchange marks the service as unreachable by
                // zeroing the shared version and drops this node's cached client. An exception
                // from Remove itself is swallowed so the original message is still reported.
                this.m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The exception text is appended after a line break, keeping the first line a
                // fixed phrase.
                ErrorString = "Error Obtaining System Errors\r\nException: " + ex.Message;
                return aTempArray;
            }

            // Only the legacy branch reaches this point; a null decoded reply counts as a failure.
            if (objResp == null)
            {
                ErrorString = "Error Obtaining System Errors";
                return aTempArray;
            }

            // Slot 0 of a legacy reply is the status string; on failure slot 1 holds the message.
            if (Convert.ToString(objResp[0]) == "Success")
            {
                int i = 0;
                int iStartArrayIndex = 0;
                int iArraySize = 0;
                int iArrayOffset = 0;
                int ss1;

                // Without SystemType the layout is objResp[1] holding the count, followed by
                // (message, flag) pairs. For a count of 2, the messages are at 2 and 4 and the
                // flags at 3 and 5.
                if (string.IsNullOrEmpty(SystemType))
                {
                    ss1 = Convert.ToInt32(objResp[1]);
                    CurrentlyInError = new bool[ss1];
                    string[] aList = new string[ss1];
                    i = 0;
                    for (i = 0; i < ss1; i++)
                    {
                        aList[i] = Convert.ToString(objResp[(i * 2) + 2]);
                        CurrentlyInError[i] = Convert.ToBoolean(objResp[(i * 2) + 3]);
                    }
                    return aList;
                }
                else
                {
                    bool bIsError = false;
                    string sErrorDescription = null;
                    DateTime dtErrorTime = default(DateTime);

                    // Each filter shape has its own layout, described by the index of the count,
                    // the record stride and the index of the first record. With Group empty, the
                    // count is at 1 and two-field (message, flag) records start at 2.
                    if (string.IsNullOrEmpty(Group))
                    {
                        iStartArrayIndex = 1;
                        iArraySize = 2;
                        iArrayOffset = 2;
                    }
                    else if (string.IsNullOrEmpty(Category))
                    {
                        // With Category empty, the count is at 1 but records are three slots wide
                        // from index 2. Only the first two fields of each record are read: record
                        // 1 spans 5 to 7, and slots 5 and 6 are used.
                        iStartArrayIndex = 1;
                        iArraySize = 3;
                        iArrayOffset = 2;
                    }
                    else
                    {
                        // With both filters set, objResp[1] is one error flag for every entry, the
                        // count is at 4, and (time, message) pairs start at 5. Record 1 is read
                        // from slots 7 and 8, and slots 2 and 3 are not read.
                        bIsError = Convert.ToBoolean(objResp[1]);
                        iStartArrayIndex = 4;
                        iArraySize = 2;
                        iArrayOffset = 5;
                    }

                    // Convert.ToInt32 of the count slot sizes both output arrays, so they always
                    // have the same length.
                    ss1 = Convert.ToInt32(objResp[iStartArrayIndex]);
                    CurrentlyInError = new bool[ss1];
                    string[] aList = new string[ss1];
                    i = 0;
                    for (i = 0; i < ss1; i++)
                    {
                        // Only the layouts without a timestamp read a flag per record; with both
                        // filters set, bIsError keeps the single value read from objResp[1].
                        if (string.IsNullOrEmpty(Group) || string.IsNullOrEmpty(Category))
                        {
                            sErrorDescription = Convert.ToString(objResp[(i * iArraySize) + iArrayOffset]);
                            bIsError = Convert.ToBoolean(objResp[(i * iArraySize) + (iArrayOffset + 1)]);
                        }
                        else
                        {
                            dtErrorTime = Convert.ToDateTime(objResp[(i * iArraySize) + iArrayOffset]);
                            sErrorDescription = Convert.ToString(objResp[(i * iArraySize) + (iArrayOffset + 1)]);
                            // Same date and time format as the protobuf branch, so callers see
                            // identical strings from both transports.
                            sErrorDescription = dtErrorTime.ToShortDateString() + " " + dtErrorTime.ToString("HH:mm:ss.fff") + " " + sErrorDescription;
                        }
                        CurrentlyInError[i] = bIsError;
                        aList[i] = sErrorDescription;
                    }
                    return aList;
                }
            }
            else
            {
                ErrorString = Convert.ToString(objResp[1]);
                return aTempArray;
            }
        }

        /// <summary>
        /// GetClientUsers overloads all call localGetClientUsers. This one pins localhost and no
        /// remote host.
        /// </summary>
        [Description("The GetClientUsers Function returns a list of users that are currently connected to the service.\rIf there was no username specified in the client connection the string is blank for the client connection.\rThe same user may be logged in to multiple clients.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetClientUsers()
        {
            // sTemp is thrown away after the call, so this overload cannot say why a returned list
            // is empty.
            string sTemp = "Success";
            return localGetClientUsers("localhost", ref sTemp, "");
        }

        [Description("The GetClientUsers Function returns a list of users that are currently connected to the service.\rIf there was no username specified in the client connection the string is blank for the client connection.\rThe same user may be logged in to multiple clients.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetClientUsers(string NetworkNode)
        {
                // The empty-node fallback is repeated here and again in localGetClientUsers.
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            string sTemp = "Success";
            return localGetClientUsers(NetworkNode, ref sTemp, "");
        }

        [Description("The GetClientUsers Function returns a list of users that are currently connected to the service.\rIf there was no username specified in the client connection the string is blank for the client connection.\rThe same user may be logged in to multiple clients.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetClientUsers(string NetworkNode, ref string ErrorString)
        {
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            // An empty ErrorString is seeded with Success, although localGetClientUsers sets
            // Success itself before any work.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetClientUsers(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full overload: RemoteSCADAHostingName is passed through, and a non-empty value routes
        /// the call through the LDC fields or the remote envelope.
        /// </summary>
        [Description("The GetClientUsers Function returns a list of users that are currently connected to the service.\rIf there was no username specified in the client connection the string is blank for the client connection.\rThe same user may be logged in to multiple clients.\rReturns Empty String Array if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetClientUsers(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localGetClientUsers(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns the users connected to the service and needs version 200 or higher. A protobuf
        /// reply is a string array that is either the user list or an in-band error pair; a legacy
        /// reply carries the list in objResp[1].
        /// </summary>
        private string[] localGetClientUsers(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            string[] aTempArray = new string[] { };

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            object[] objResp = null;

            // Legacy arguments hold only the component's own credentials; this request has no
            // filters.
            object[] oaArgs = new object[3];
            oaArgs[0] = 1;
            oaArgs[1] = theUser();
            oaArgs[2] = theEncryptedPassword();

            IOPCWCF OPCWCF = null;

            ErrorString = "Success";

            try
            {
                OPCWCF = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Minimum version is 200: values 1 to 199 get the upgrade message, and 0 means
                // GetOPCWCF did not reach the service.
                if (this.m_LastWelreZoVersion >= 200)
                {
                    if ((this.m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf()))
                    {
                        //  COMMAND   SCRIPT
                        //  330       255330,(packet proto)
                        //

                        var data = new Ver_User_Pass() { Version = 1 };
                        // Same credential placement as the other protobuf requests: in the body
                        // below 311, a blank user plus the AB string for remote hosts from 311,
                        // and otherwise left at the defaults.
                        if (this.m_LastWelreZoVersion < 311)
                        {
                            data.UserName = theUser();
                            data.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            data.UserName = "";
                            data.EncryptedPassword = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }

                        System.IO.MemoryStream mStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass>(mStream, data);

                        byte[] cmdData = mStream.ToArray();

                        System.IO.MemoryStream mStream2 = new System.IO.MemoryStream();

                        //Preload the FENREVELPacket and send over this way
                        var packet = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packet.Version = 2;
                            packet.LDCMode = 1;
                            packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            packet.Version = 1;

                        // 330 selects the client-users command; the body carries only the
                        // credential fields.
                        packet.CommandNumber = 330;
                        packet.DataAsBytes = cmdData;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(mStream2, packet);

                        byte[] byData = mStream2.ToArray();

                        // Here the reply is deserialized directly, with no ConfigUnPack step at
                        // any version.
                        byte[] byRespData = OPCWCF.SecureFENREVELProtobuf(byData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)); //byte array overload
                        //COMMAND	SCRIPT
                        //330		String Array

                        var result = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(byRespData));
                        // An error is recognized only as exactly two elements with "Error" first;
                        // any other array, including an empty one, is returned as the user list.
                        if (result.Length == 2 && result[0] == "Error")
                        {
                            ErrorString = result[1];
                            return aTempArray;
                        }
                        else
                            return result;
                    }
                    else
                    {
                        // The legacy call names SecureGetClientUsers and uses the same two
                        // envelope shapes as the other methods.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            objResp = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetClientUsers", oaArgs })));
                        else
                            objResp = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetClientUsers", oaArgs })));
                    }
                }
                else if (this.m_LastWelreZoVersion >= 1)
                {
                    ErrorString = "Service Version does not support GetClientUsers, upgrade service.";
                    return aTempArray;
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return aTempArray;
                }
            }
            catch (Exception ex)
            {
                // Same recovery as elsewhere: zero the version, drop the node's cached client and
                // ignore any failure of that removal.
                this.m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error Obtaining Client Users\r\nException: " + ex.Message;
                return aTempArray;
            }

            // After the try, aTempArray is replaced only when slot 0 is Success, in which case it
            // becomes the string array in slot 1; otherwise the empty array comes back with
            // ErrorString set.
            if (objResp == null)
                ErrorString = "Error Obtaining System Errors";
            else if (Convert.ToString(objResp[0]) == "Success")
                aTempArray = (string[])objResp[1];
            else
                ErrorString = Convert.ToString(objResp[0]);
            return aTempArray;
        }

        /// <summary>
        /// GetToken overloads all call localGetToken. This one uses localhost, no remote host and a
        /// discarded error string.
        /// </summary>
        [Description("The GetToken Function returns a token string for the HTML HMI interface for authentication.\rUsername is the user name for the authentication passed from the client.\rPassword is the password for the authentication passed from the client.\rReturns a String containing the token to use by the HTML client.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetToken(string UserName, string Password)
        {
            // sErrLocal starts empty rather than Success; localGetToken sets it on entry anyway,
            // and the value is never returned to the caller.
            string sErrLocal = "";
            return localGetToken(UserName, Password, "localhost", ref sErrLocal, "");
        }

        [Description("The GetToken Function returns a token string for the HTML HMI interface for authentication.\rUsername is the user name for the authentication passed from the client.\rPassword is the password for the authentication passed from the client.\rReturns a String containing the token to use by the HTML client.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetToken(string UserName, string Password, string NetworkNode)
        {
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            string sErrLocal = "";
            return localGetToken(UserName, Password, NetworkNode, ref sErrLocal, "");
        }

        [Description("The GetToken Function returns a token string for the HTML HMI interface for authentication.\rUsername is the user name for the authentication passed from the client.\rPassword is the password for the authentication passed from the client.\rReturns a String containing the token to use by the HTML client.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetToken(string UserName, string Password, string NetworkNode, ref string ErrorString)
        {
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetToken(UserName, Password, NetworkNode, ref ErrorString, "");
        }

        [Description("The GetToken Function returns a token string for the HTML HMI interface for authentication.\rUsername is the user name for the authentication passed from the client.\rPassword is the password for the authentication passed from the client.\rReturns a String containing the token to use by the HTML client.\rReturns Empty String if service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetToken(string UserName, string Password, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            // Full overload: the remote host name decides which envelope or packet fields
            // localGetToken uses.
            return localGetToken(UserName, Password, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Requests a web token and needs version 158 or higher. It returns "" on every failure,
        /// with the reason in ErrorString.
        /// </summary>
        private string localGetToken(string UserName, string Password, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            object[] objResp = null;

            // Four slots are allocated and the fourth stays null. Slot 0 is 1, and slots 1 and 2
            // hold the caller's UserName and Password, not the component login.
            object[] oaArgs = new object[4];
            oaArgs[0] = 1;
            oaArgs[1] = UserName;
            oaArgs[2] = Password;

            IOPCWCF OPCWCF = null;
            ErrorString = "Success";

            try
            {
                OPCWCF = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Versions 1 to 157 get the upgrade message; 0 means the service was not reached.
                if (this.m_LastWelreZoVersion >= 158)
                {
                    if ((this.m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf()))
                    {
                        //  COMMAND   SCRIPT
                        //  326       255326,(packet proto)
                        //

                        var data = new Ver_User_Pass() { Version = 1 };
                        // The protobuf body gets only the component's credentials under the usual
                        // version rule; the UserName and Password passed to this method are not
                        // put into it.
                        if (this.m_LastWelreZoVersion < 311)
                        {
                            data.UserName = theUser();
                            data.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            data.UserName = "";
                            data.EncryptedPassword = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }

                        System.IO.MemoryStream mStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass>(mStream, data);

                        byte[] cmdData = mStream.ToArray();

                        System.IO.MemoryStream mStream2 = new System.IO.MemoryStream();

                        //Preload the FENREVELPacket and send over this way
                        var packet = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packet.Version = 2;
                            packet.LDCMode = 1;
                            packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            packet.Version = 1;

                        // 326 selects the token command.
                        packet.CommandNumber = 326;
                        packet.DataAsBytes = cmdData;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(mStream2, packet);

                        byte[] byData = mStream2.ToArray();

                        byte[] byRespData = OPCWCF.SecureFENREVELProtobuf(byData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)); //byte array overload

                        //COMMAND	SCRIPT
                        //326		string

                        // An error comes back in-band as the two-element array ["Error", message].
                        var result = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(byRespData));
                        // The reply is first read as a string array only to detect the error pair.
                        if (result.Length == 2 && result[0] == "Error")
                        {
                            ErrorString = result[1];
                            return "";
                        }
                        // Without an error pair, the same reply bytes are deserialized again as a
                        // single string, which is the token.
                        return ProtoBuf.Serializer.Deserialize<string>(new System.IO.MemoryStream(byRespData));
                    }
                    else
                    {
                        // The legacy call names GetWebToken and sends oaArgs with the caller's
                        // credentials.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            objResp = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "GetWebToken", oaArgs })));
                        else
                            objResp = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "GetWebToken", oaArgs })));
                    }
                }
                else if (this.m_LastWelreZoVersion >= 1)
                {
                    ErrorString = "Service Version does not support GetWebToken, upgrade service.";
                    return "";
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return "";
                }
            }
            catch (Exception ex)
            {
                // Same recovery as the other methods; the token is "" in this case.
                this.m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error Obtaining System Errors\r\nException: " + ex.Message;
                return "";
            }

            // A legacy reply has the status in slot 0 and either the token or the error message in
            // slot 1.
            if (objResp == null)
            {
                ErrorString = "Error Obtaining System Errors";
                return "";
            }
            else if (Convert.ToString(objResp[0]) == "Success")
                return Convert.ToString(objResp[1]);
            else
            {
                ErrorString = Convert.ToString(objResp[1]);
                return "";
            }
        }

        /// <summary>
        /// CheckTagAccessRead overloads all call localCheckTagAccessRead. This one fixes localhost,
        /// no remote host and a discarded error string.
        /// </summary>
        [Description("The CheckTagAccessRead Function returns a list of Tags that have read access from the UserName and Password specified.\rThis method requires Security access for Get Secuirty Parameters from the user and password specified in the LogIn method of the component.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Tags that are allowed for Read Access.\rUserName is the user to verify with the Tags.\rPassword is the password of the user to verify with the Tags.\rTags is a list of tags to check in the service, do not include the remote network path in the tag names.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] CheckTagAccessRead(string UserName, string Password, string[] Tags)
        {
            string sErrLocal = "Success";
            return localCheckTagAccessRead(UserName, Password, Tags, "localhost", ref sErrLocal, "");
        }

        [Description("The CheckTagAccessRead Function returns a list of Tags that have read access from the UserName and Password specified.\rThis method requires Security access for Get Secuirty Parameters from the user and password specified in the LogIn method of the component.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Tags that are allowed for Read Access.\rUserName is the user to verify with the Tags.\rPassword is the password of the user to verify with the Tags.\rTags is a list of tags to check in the service, do not include the remote network path in the tag names.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] CheckTagAccessRead(string UserName, string Password, string[] Tags, string NetworkNode)
        {
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            string sErrLocal = "Success";
            return localCheckTagAccessRead(UserName, Password, Tags, NetworkNode, ref sErrLocal, "");
        }

        [Description("The CheckTagAccessRead Function returns a list of Tags that have read access from the UserName and Password specified.\rThis method requires Security access for Get Secuirty Parameters from the user and password specified in the LogIn method of the component.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Tags that are allowed for Read Access.\rUserName is the user to verify with the Tags.\rPassword is the password of the user to verify with the Tags.\rTags is a list of tags to check in the service, do not include the remote network path in the tag names.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] CheckTagAccessRead(string UserName, string Password, string[] Tags, string NetworkNode, ref string ErrorString)
        {
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localCheckTagAccessRead(UserName, Password, Tags, NetworkNode, ref ErrorString, "");
        }

        [Description("The CheckTagAccessRead Function returns a list of Tags that have read access from the UserName and Password specified.\rThis method requires Security access for Get Secuirty Parameters from the user and password specified in the LogIn method of the component.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Tags that are allowed for Read Access.\rUserName is the user to verify with the Tags.\rPassword is the password of the user to verify with the Tags.\rTags is a list of tags to check in the service, do not include the remote network path in the tag names.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] CheckTagAccessRead(string UserName, string Password, string[] Tags, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
                if (string.IsNullOrEmpty(NetworkNode))
                    NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            // Full overload: ErrorString and RemoteSCADAHostingName flow straight through.
            return localCheckTagAccessRead(UserName, Password, Tags, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Asks the service which of Tags the given user may read, and needs version 128 or higher.
        /// The checked password is encrypted locally, while the component's own credentials
        /// authenticate the request. Both transports return a string array whose slot 0 is the
        /// status and whose remaining slots are the allowed tags.
        /// </summary>
        private string[] localCheckTagAccessRead(string UserName, string Password, string[] Tags, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            string[] aTempArray = new string[] { };

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF OPCWCF = null;
            ErrorString = "Success";

            try
            {
                OPCWCF = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // One message covers every version below 128, including 0 when the service was not
                // reached.
                if (this.m_LastWelreZoVersion >= 128)
                {
                    string[] aResp = null;

                    // Legacy arguments: a leading 1, the user to check, the encrypted password and
                    // the tag array.
                    object[] aArgs = new object[4];
                    aArgs[0] = 1;
                    aArgs[1] = UserName;
                    // The checked user's password is encrypted with ClassSecEncrypt, and the same
                    // enPass goes into both the protobuf body and the legacy arguments.
                    ClassSecEncrypt secEnc = new ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER");
                    string enPass = secEnc.EncryptData(Password);
                    aArgs[2] = enPass;
                    aArgs[3] = Tags;

                    if ((this.m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf()))
                    {
                        //  COMMAND   SCRIPT
                        //  327       255327,(packet proto)
                        //

                        var data = new Check_Tag_Access() { Version = 1 };
                        if (this.m_LastWelreZoVersion < 311)
                        {
                            data.UserName = theUser();
                            data.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            data.UserName = "";
                            data.EncryptedPassword = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }

                        // The checked user's name, encrypted password and tags are set at every
                        // version, separately from the authenticating fields above.
                        data.UserNameToCheck = UserName;
                        data.EncryptedPasswordToCheck = enPass;
                        data.Tags = Tags;

                        System.IO.MemoryStream mStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize<Check_Tag_Access>(mStream, data);

                        byte[] cmdData = mStream.ToArray();

                        System.IO.MemoryStream mStream2 = new System.IO.MemoryStream();

                        //Preload the FENREVELPacket and send over this way
                        var packet = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packet.Version = 2;
                            packet.LDCMode = 1;
                            packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            packet.Version = 1;

                        // 327 selects the tag-access check.
                        packet.CommandNumber = 327;
                        packet.DataAsBytes = cmdData;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(mStream2, packet);

                        byte[] byData = mStream2.ToArray();

                        // The reply is deserialized without ConfigUnPack, as a plain string array.
                        byte[] byRespData = OPCWCF.SecureFENREVELProtobuf(byData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)); //byte array overload

                        //COMMAND	SCRIPT
                        //327		String Array
                        aResp = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(byRespData));
                    }
                    else
                    {
                        // The legacy path wraps the request in SecureSetWelreZoObject with the
                        // component's own credentials and the method name "CheckTagAccessRead".
                        // The reply is cast straight to a string array.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            aResp = (string[])ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "CheckTagAccessRead", aArgs } })));
                        else
                            aResp = (string[])ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "CheckTagAccessRead", aArgs } })));
                    }
                    // Both transports meet here with aResp in the same status-first layout.
                    if (aResp == null)
                    {
                        ErrorString = "Error obtaining Tags";
                        return aTempArray;
                    }
                    else if (Convert.ToString(aResp[0]) == "Success")
                    {
                        int i = 0;
                        // Everything after the status slot is copied: (length - 2) + 1 slots,
                        // which is length - 1. For ["Success","A","B"] the list has size 2 and
                        // holds "A" and "B" from indices 1 and 2; a lone "Success" gives an empty
                        // list.
                        string[] aList = new string[(aResp.GetLength(0) - 2) + 1];
                        for (i = 1; i <= aResp.GetLength(0) - 1; i++)
                        {
                            aList[i - 1] = aResp[i];
                        }
                        return aList;
                    }
                    else
                    {
                        // On a failure status, slot 1 holds the message.
                        ErrorString = aResp[1];
                        return aTempArray;
                    }
                }
                else
                {
                    // Environment.NewLine splits the message onto two lines.
                    ErrorString = "Error - FENREVEL Service version does not support WCF." + Environment.NewLine + "Update Service to recent version to implement this method";
                    return aTempArray;
                }
            }
            catch (Exception ex)
            {
                // Same recovery: zero the version and drop the node's cached client, swallowing
                // any error from Remove.
                this.m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error obtaining Tags, Exception: " + ex.Message;
                return aTempArray;
            }
        }

        /// <summary>
        /// CheckTagAccessWrite overload that pins localhost and no remote host.
        /// </summary>
        [Description("The CheckTagAccessWrite Function returns a list of Tags that have write access from the UserName and Password specified.\rThis method requires Security access for Get Secuirty Parameters from the user and password specified in the LogIn method of the component.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Tags that are allowed for Write Access.\rUserName is the user to verify with the Tags.\rPassword is the password of the user to verify with the Tags.\rTags is a list of tags to check in the service, do not include the remote network path in the tag names.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] CheckTagAccessWrite(string UserName, string Password, string[] Tags)
        {
            string sErrLocal = "Success";
            // sErrLocal is local, so this overload reports failure only through an empty array.
            return localCheckTagAccessWrite(UserName, Password, Tags, "localhost", ref sErrLocal, "");
        }
    }
}
