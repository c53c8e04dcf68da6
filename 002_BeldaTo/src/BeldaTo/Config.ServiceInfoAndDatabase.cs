/*
 * Reads facts from a local or remote service: its assembly version, the licensed and used tag
 * counts, a status list, and rows from a database table. Each public overload replaces a blank
 * NetworkNode with localhost and a blank ErrorString with Success, then calls a private local
 * method. Each local method gets a connection from GetOPCWCF and then reads the shared field
 * m_LastWelreZoVersion. If that value is too low, the call ends with a message. At 300 or above,
 * with UseProtobuf true, it sends a protobuf-net packet. Otherwise it sends an object array
 * converted to bytes by ClassByteConvert. Failures return an empty or zero result and put the
 * reason in ErrorString; the database reply passes through DataTableBinder, which limits the types
 * that may be rebuilt.
 */
using System;
using System.Text;
using System.Net.Sockets;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Data;

namespace BeldaTo
{
    public partial class Config
    {

        #region Advanced Config Methods

        /// <summary>
        /// The overloads return the result of localGetAssemblyVersion unchanged. This one always
        /// targets localhost with no remote hosting name. Its ErrorString is a local variable, so
        /// the caller sees a failure only as an empty string.
        /// </summary>
        [System.ComponentModel.Description("The GetAssemblyVersion Function returns a string containing the assembly version number.\rReturns \" if service is not reachable.\rReturns the assembly version of the service if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetAssemblyVersion()
        {
            // Seeded only to satisfy the ref parameter; localGetAssemblyVersion overwrites it with
            // Success before doing anything else.
            string ErrorString = "Success";
            return localGetAssemblyVersion("localhost", ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetAssemblyVersion Function returns a string containing the assembly version number.\rReturns \" if service is not reachable.\rReturns the assembly version of the service if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetAssemblyVersion(string NetworkNode)
        {
            // Null and empty are both treated as the local machine, so passing either behaves like
            // the parameterless overload.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localGetAssemblyVersion(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Lets the caller read the error message back through ErrorString. Whatever value is
        /// passed in is replaced by the local method.
        /// </summary>
        [System.ComponentModel.Description("The GetAssemblyVersion Function returns a string containing the assembly version number.\rReturns \" if service is not reachable.\rReturns the assembly version of the service if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetAssemblyVersion(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // A blank incoming value becomes Success here, although the local method also sets
            // Success on entry.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetAssemblyVersion(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// A non-empty RemoteSCADAHostingName switches every request built in the local method to
        /// its relayed form. Null or empty keeps the direct form.
        /// </summary>
        [System.ComponentModel.Description("The GetAssemblyVersion Function returns a string containing the assembly version number.\rReturns \" if service is not reachable.\rReturns the assembly version of the service if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetAssemblyVersion(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetAssemblyVersion(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Does the work for all four GetAssemblyVersion overloads. On success it returns the
        /// version text. Every failure returns an empty string with the reason in ErrorString: a
        /// version below 1, a version below 178, a null or non-Success reply, or any exception.
        /// </summary>
        private string localGetAssemblyVersion(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Repeats the localhost default so the method still works if it is called directly
            // with a blank node.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF iOPCWCF = null;
            // Reset on entry, so a message passed in by the caller never survives a successful
            // call.
            ErrorString = "Success";
            try
            {
                // Any exception thrown while obtaining the connection is caught below and turned
                // into an error message instead of propagating.
                iOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The checks read m_LastWelreZoVersion as it stands after GetOPCWCF returns, so
                // these two steps must stay in this order. Examples: 0 ends with the status error
                // and 150 is rejected as unsupported. 250 skips protobuf and uses the object-array
                // request. 300 or more uses protobuf only if UseProtobuf also returns true.
                if (m_LastWelreZoVersion < 1)
                {
                    ErrorString = "Error obtaining System Status";
                    return "";
                }
                else if (m_LastWelreZoVersion < 178)
                {
                    ErrorString = "The version of the FENREVEL Service does not support the GetAssemblyVersion call";
                    return "";
                }
                // Both conditions must hold. A connection to a service at 300 or above that
                // reports UseProtobuf false still falls through to the object-array request.
                if (m_LastWelreZoVersion >= 300 && iOPCWCF.UseProtobuf())
                {
                    System.IO.MemoryStream memStream = new System.IO.MemoryStream();
                    FENREVELPacket packetObj = new FENREVELPacket();
                    // A remote hosting name selects packet Version 2 with LDCMode 1 and LDCHost
                    // set to that name. Otherwise Version 1 is sent and the host fields are left
                    // unset.
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        packetObj.Version = 2;
                        packetObj.LDCMode = 1;
                        packetObj.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                        packetObj.Version = 1;
                    // The command number is the only request field that differs from the tag count
                    // methods, which send 302 and 303.
                    packetObj.CommandNumber = 301;
                    ProtoBuf.Serializer.Serialize<FENREVELPacket>(memStream, packetObj);
                    byte[] packet = memStream.ToArray();

                    // The packet goes to SecureFENREVELProtobuf with theUser() and
                    // theEncryptedPassword(). The final flag is true exactly when a hosting name
                    // was given. The reply bytes decode to a string array: element 0 holds the
                    // status, and element 1 holds either the version or the error text.
                    string[] theRet = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(iOPCWCF.SecureFENREVELProtobuf(packet, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    // A null array is reported with a fixed message rather than being indexed.
                    if (theRet == null)
                    {
                        ErrorString = "Error obtaining Assembly Version";
                        return "";
                    }
                    // Any first element other than the exact, case-sensitive text Success counts
                    // as a failure, and element 1 is copied into ErrorString. An array shorter
                    // than two elements throws and is reported by the catch block.
                    if (theRet[0] == "Success")
                        return theRet[1];
                    else
                        ErrorString = theRet[1];
                    return "";
                }
                // Services below 300, or connections not using protobuf, take this path. The
                // request is an object array turned into bytes by ClassByteConvert and sent
                // through SecureWelreZo.
                object[] theRet2 = null;
                // The relayed layout is {2, 1, host, empty string, method name, parameters} and
                // the direct layout is {1, method name, parameters}. In both, the parameters are
                // {1, user, encrypted password, call name}.
                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                {
                    theRet2 = (object[])ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "GetAssemblyVersion" } })));
                }
                else
                    theRet2 = (object[])ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "GetAssemblyVersion" } })));

                // A null reply sets the message but does not return here. Control reaches the
                // final return below, which yields an empty string.
                if (theRet2 == null)
                {
                    ErrorString = "Error obtaining Assembly Version - null value returned";
                }
                else
                {
                    // Convert.ToString turns a null element into an empty string, so a null status
                    // counts as a failure rather than throwing.
                    if (System.Convert.ToString(theRet2[0]) == "Success")
                        return System.Convert.ToString(theRet2[1]);
                    else
                    {
                        ErrorString = System.Convert.ToString(theRet2[1]);
                        return "";
                    }
                }
            }
            catch (Exception e)
            {
                // Failures in the connection, serialization, the remote call or indexing the reply
                // all end here, with the exception message appended to a fixed prefix.
                ErrorString = "Error obtaining Assembly Version: Exception: " + e.Message;
                return "";
            }
            // Reached only after the null-reply branch above; every other path has already
            // returned.
            return "";
        }

        /// <summary>
        /// Same overload pattern as GetAssemblyVersion, but the failure value is 0. A caller can
        /// tell that apart from a real count of zero only through ErrorString, which this
        /// parameterless overload does not expose.
        /// </summary>
        [System.ComponentModel.Description("The GetNumberOfTagsAllowed Function returns an integer as the number of tags allowed in the license.\rReturns 0 if service is not reachable.\rReturns the number of tags allowed if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetNumberOfTagsAllowed()
        {
            string ErrorString = "Success";
            return localGetNumberOfTagsAllowed("localhost", ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetNumberOfTagsAllowed Function returns an integer as the number of tags allowed in the license.\rReturns 0 if service is not reachable.\rReturns the number of tags allowed if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetNumberOfTagsAllowed(string NetworkNode)
        {
            // A blank node means localhost, as in every overload in this file.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localGetNumberOfTagsAllowed(NetworkNode, ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetNumberOfTagsAllowed Function returns an integer as the number of tags allowed in the license.\rReturns 0 if service is not reachable.\rReturns the number of tags allowed if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetNumberOfTagsAllowed(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // A blank incoming message becomes Success before the call; the local method resets it
            // anyway.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetNumberOfTagsAllowed(NetworkNode, ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetNumberOfTagsAllowed Function returns an integer as the number of tags allowed in the license.\rReturns 0 if service is not reachable.\rReturns the number of tags allowed if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetNumberOfTagsAllowed(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetNumberOfTagsAllowed(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Shared implementation of the GetNumberOfTagsAllowed overloads. It needs a service
        /// version of at least 180 rather than 178, sends command 302 on the protobuf path, and
        /// converts the reply to an int. All failures return 0 with ErrorString set.
        /// </summary>
        private int localGetNumberOfTagsAllowed(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF iOPCWCF = null;
            ErrorString = "Success";
            try
            {
                iOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Example: version 179 passes the assembly-version floor of 178 but is rejected
                // here with the unsupported-call message.
                if (m_LastWelreZoVersion < 1)
                {
                    ErrorString = "Error obtaining GetNumberOfTagsAllowed";
                    return 0;
                }
                else if (m_LastWelreZoVersion < 180)
                {
                    ErrorString = "The version of the FENREVEL Service does not support the GetNumberOfTagsAllowed call";
                    return 0;
                }
                if (m_LastWelreZoVersion >= 300 && iOPCWCF.UseProtobuf())
                {
                    System.IO.MemoryStream memStream = new System.IO.MemoryStream();
                    FENREVELPacket packetObj = new FENREVELPacket();
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        packetObj.Version = 2;
                        packetObj.LDCMode = 1;
                        packetObj.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                        packetObj.Version = 1;
                    packetObj.CommandNumber = 302;
                    ProtoBuf.Serializer.Serialize<FENREVELPacket>(memStream, packetObj);
                    byte[] packet = memStream.ToArray();

                    // The protobuf reply is decoded directly as an int, with no status element to
                    // check. Whatever the bytes decode to is returned, and a decoding exception
                    // ends in the catch block.
                    return ProtoBuf.Serializer.Deserialize<int>(new MemoryStream(iOPCWCF.SecureFENREVELProtobuf(packet, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                }
                object[] theRet = null;
                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                {
                    theRet = (object[])ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "GetNumberOfTagsAllowed" } })));
                }
                else
                    theRet = (object[])ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "GetNumberOfTagsAllowed" } })));

                // As in the assembly version method, a null reply only sets the message and falls
                // through to the trailing return of 0.
                if (theRet == null)
                {
                    ErrorString = "Error obtaining GetNumberOfTagsAllowed";
                }
                else
                {
                    // On success, element 1 goes through Convert.ToInt32. A numeric string such as
                    // 500 or an in-range boxed long converts, while a non-numeric value throws and
                    // is reported by the catch.
                    if (System.Convert.ToString(theRet[0]) == "Success")
                        return System.Convert.ToInt32(theRet[1]);
                    else
                    {
                        ErrorString = System.Convert.ToString(theRet[1]);
                        return 0;
                    }
                }
            }
            catch (Exception e)
            {
                // CR LF puts the exception text on its own line after the fixed prefix.
                ErrorString = "Error obtaining GetNumberOfTagsAllowed\r\nException: " + e.Message;
                return 0;
            }
            return 0;
        }

        /// <summary>
        /// These overloads mirror the tags-allowed ones, differing only in the private method they
        /// call.
        /// </summary>
        [System.ComponentModel.Description("The GetNumberOfTagsUsed Function returns an integer as the number of tags, directopc items, and array elements in use.\rReturns 0 if service is not reachable.\rReturns the number of tags used if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetNumberOfTagsUsed()
        {
            string ErrorString = "Success";
            return localGetNumberOfTagsUsed("localhost", ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetNumberOfTagsUsed Function returns an integer as the number of tags, directopc items, and array elements in use.\rReturns 0 if service is not reachable.\rReturns the number of tags used if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetNumberOfTagsUsed(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localGetNumberOfTagsUsed(NetworkNode, ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetNumberOfTagsUsed Function returns an integer as the number of tags, directopc items, and array elements in use.\rReturns 0 if service is not reachable.\rReturns the number of tags used if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetNumberOfTagsUsed(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetNumberOfTagsUsed(NetworkNode, ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetNumberOfTagsUsed Function returns an integer as the number of tags, directopc items, and array elements in use.\rReturns 0 if service is not reachable.\rReturns the number of tags used if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetNumberOfTagsUsed(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetNumberOfTagsUsed(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Same flow as localGetNumberOfTagsAllowed, including the 180 version floor and the int
        /// reply. Only the command number 303 and the call name sent on the object-array path
        /// differ.
        /// </summary>
        private int localGetNumberOfTagsUsed(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF iOPCWCF = null;
            ErrorString = "Success";
            try
            {
                iOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // A version below 1 is handled apart from the unsupported range so that the two
                // cases get different messages.
                if (m_LastWelreZoVersion < 1)
                {
                    ErrorString = "Error obtaining GetNumberOfTagsUsed";
                    return 0;
                }
                else if (m_LastWelreZoVersion < 180)
                {
                    ErrorString = "The version of the FENREVEL Service does not support the GetNumberOfTagsUsed call";
                    return 0;
                }
                if (m_LastWelreZoVersion >= 300 && iOPCWCF.UseProtobuf())
                {
                    System.IO.MemoryStream memStream = new System.IO.MemoryStream();
                    FENREVELPacket packetObj = new FENREVELPacket();
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        packetObj.Version = 2;
                        packetObj.LDCMode = 1;
                        packetObj.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                        packetObj.Version = 1;
                    packetObj.CommandNumber = 303;
                    ProtoBuf.Serializer.Serialize<FENREVELPacket>(memStream, packetObj);
                    byte[] packet = memStream.ToArray();

                    // The decoded int is returned as is; this path has no status check.
                    return ProtoBuf.Serializer.Deserialize<int>(new MemoryStream(iOPCWCF.SecureFENREVELProtobuf(packet, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                }
                object[] theRet = null;
                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                {
                    theRet = (object[])ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "GetNumberOfTagsUsed" } })));
                }
                else
                    theRet = (object[])ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "GetNumberOfTagsUsed" } })));

                // A null reply sets the message and falls through to the final return of 0.
                if (theRet == null)
                {
                    ErrorString = "Error obtaining GetNumberOfTagsUsed";
                }
                else
                {
                    // Element 0 must be exactly Success; element 1 is then converted with
                    // Convert.ToInt32, and a non-numeric value throws into the catch.
                    if (System.Convert.ToString(theRet[0]) == "Success")
                        return System.Convert.ToInt32(theRet[1]);
                    else
                    {
                        ErrorString = System.Convert.ToString(theRet[1]);
                        return 0;
                    }
                }
            }
            catch (Exception e)
            {
                ErrorString = "Error obtaining GetNumberOfTagsUsed\r\nException: " + e.Message;
                return 0;
            }
            return 0;
        }

        /// <summary>
        /// The parameterless overload passes localhost and an empty hosting name to
        /// localGetSystemStatus, and discards whatever its local ErrorString ends up holding.
        /// </summary>
        [System.ComponentModel.Description("The GetSystemStatus Function is useful for returning an array of string with status information that can be displayed.\rReturns string array with 2 elements with Error in the first element and the message in the second element if service is not reachable.\rReturns string array of varaiable length successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSystemStatus()
        {
            string ErrorString = "Success";
            return localGetSystemStatus("localhost", ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetSystemStatus Function is useful for returning an array of string with status information that can be displayed.\rReturns string array with 2 elements with Error in the first element and the message in the second element if service is not reachable.\rReturns string array of varaiable length successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSystemStatus(string NetworkNode)
        {
            // Null or empty NetworkNode becomes localhost before the call.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localGetSystemStatus(NetworkNode, ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetSystemStatus Function is useful for returning an array of string with status information that can be displayed.\rReturns string array with 2 elements with Error in the first element and the message in the second element if service is not reachable.\rReturns string array of varaiable length successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSystemStatus(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetSystemStatus(NetworkNode, ref ErrorString, "");
        }

        [System.ComponentModel.Description("The GetSystemStatus Function is useful for returning an array of string with status information that can be displayed.\rReturns string array with 2 elements with Error in the first element and the message in the second element if service is not reachable.\rReturns string array of varaiable length successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSystemStatus(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetSystemStatus(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Builds a filter clause from the date range and QueryString, asks the service to run the
        /// query, and returns the rows as a DataTable. Every failure returns the empty table
        /// created on the next line, with ErrorString set. Unlike the other local methods,
        /// ErrorString is not reset on entry, so on success it keeps whatever the caller passed in.
        /// </summary>
        private DataTable localGetDatabaseData(DBProviderTypes DBProvider, string DBServer, string Database, string TableOrView, bool MSSQLWindowsAuthentication, string DBUser, string DBPassword, string[] FieldNames, FieldDataTypes[] DataTypes, bool UseDates, string DateTimeFieldName, System.DateTime StartDate, System.DateTime EndDate, string QueryString, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            DataTable retDataTable = new DataTable();
            // A blank DateTimeFieldName defaults to DateAndTime. When UseDates is false it is
            // replaced again further down.
            if (string.IsNullOrEmpty(DateTimeFieldName))
            {
                DateTimeFieldName = "DateAndTime";
            }
            string theFinalQuery = "";
            string[] dtArray = null;
            try
            {
                // Field names and types are paired by position, so their counts must match.
                // Example: three names with two types returns at once with the length message. A
                // null array throws here and is reported by the first catch.
                if (FieldNames.GetLength(0) != DataTypes.GetLength(0))
                {
                    ErrorString = "FieldNames array length is not the same as the FieldDataTypes";
                    return retDataTable;
                }
                int i = 0;
                // Each FieldDataTypes value is sent as its enum name string, in the same order as
                // FieldNames.
                dtArray = new string[DataTypes.GetLength(0)];
                for (i = 0; i <= DataTypes.GetLength(0) - 1; i++)
                {
                    dtArray[i] = DataTypes[i].ToString();
                }
                DateTime tmpStampS = new DateTime();
                DateTime tmpStampE = new DateTime();
                tmpStampS = StartDate;
                tmpStampE = EndDate;
                // With dates on, an empty or reversed range is rejected: a StartDate equal to
                // EndDate fails just like a StartDate after EndDate.
                if (UseDates == true)
                {
                    if ((tmpStampS >= tmpStampE))
                    {
                        ErrorString = "StartDate must be less than EndDate";
                        return retDataTable;
                    }
                }
                else
                    DateTimeFieldName = "DoNotUse";
                DateTime tmpStampS2 = tmpStampS;
                DateTime tmpStampE2 = tmpStampE;
                // There are four cases: QueryString with dates, QueryString alone, dates alone, or
                // neither. With neither, theFinalQuery stays empty.
                if (!string.IsNullOrEmpty(QueryString))
                {
                    if (UseDates == true)
                    {
                        // Both bounds are written in the yyyy-MM-dd HH:mm:ss pattern inside single
                        // quotes. In SQL, Between includes both ends of the range.
                        theFinalQuery = "WHERE " + DateTimeFieldName + " Between '" + tmpStampS2.ToString("yyyy-MM-dd HH:mm:ss") + "' And '" + tmpStampE2.ToString("yyyy-MM-dd HH:mm:ss") + "'";
                        // A leading WHERE and its space are stripped, matched case-insensitively,
                        // so the caller's text can be joined with AND. Example: field DateAndTime,
                        // QueryString "where Value > 5" and bounds S and E give WHERE DateAndTime
                        // Between 'S' And 'E' AND Value > 5.
                        if (QueryString.ToUpper().StartsWith("WHERE "))
                        {
                            QueryString = QueryString.Remove(0, 6);
                        }
                        theFinalQuery += " AND " + QueryString;
                    }
                    else
                    {
                        theFinalQuery = QueryString;
                    }
                    // If the uppercased text still contains no WHERE anywhere, one is prepended.
                    // Example: with dates off, Value > 5 becomes WHERE Value > 5. A QueryString
                    // that already contains WHERE is sent unchanged.
                    if (theFinalQuery.ToUpper().Contains("WHERE") == false)
                    {
                        theFinalQuery = "WHERE " + theFinalQuery;
                    }
                }
                else if (UseDates == true)
                {
                    // Dates without a QueryString produce only the Between clause.
                    theFinalQuery = "WHERE " + DateTimeFieldName + " Between '" + tmpStampS2.ToString("yyyy-MM-dd HH:mm:ss") + "' And '" + tmpStampE2.ToString("yyyy-MM-dd HH:mm:ss") + "'";
                }
            }
            catch (Exception excep)
            {
                // Errors while validating or building the clause end the call here, before any
                // connection is made.
                ErrorString = "Exception: " + excep.Message;
                return retDataTable;
            }
            try
            {
                if (string.IsNullOrEmpty(NetworkNode))
                {
                    NetworkNode = "localhost";
                }
                IOPCWCF iOPCWCF = null;
                // Connection failure is handled here rather than by the outer catch, so the shared
                // state can be cleared first.
                try
                {
                    iOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                }
                catch
                {
                    // The shared version is set to 0 and the m_colOPCWCF entry under NetworkNode
                    // is removed, so later reads of these fields do not see values from this
                    // attempt. An exception from Remove itself is ignored.
                    m_LastWelreZoVersion = 0;
                    try
                    {
                        m_colOPCWCF.Remove(NetworkNode);
                    }
                    catch
                    {

                    }
                    ErrorString = "Error accessing service.  Make sure it is started and reachable.";
                    return retDataTable;
                }
                // Database reads need version 231 or higher. Example: 230 returns the upgrade
                // message, 250 passes and uses the object-array request, and 300 or more may use
                // protobuf.
                if (m_LastWelreZoVersion < 231)
                {
                    ErrorString = "This function is not supported in this version of service.  Please upgrade the service version.";
                    return retDataTable;
                }
                // Sixteen bytes from the cryptographic random generator form a GUID. Its string
                // form is sent as InstanceGUID, so each call carries a fresh value.
                byte[] fullBytes = new byte[16];
                RNGCryptoServiceProvider rNGCSP = new RNGCryptoServiceProvider();
                rNGCSP.GetBytes(fullBytes);
                System.Guid theInstance = new System.Guid(fullBytes);
                string instanceGUID = theInstance.ToString();
                try
                {
                    // On the protobuf path, the request fields go into a Get_Database_Data
                    // message. That message is serialized and then carried as DataAsBytes inside
                    // the outer packet.
                    if (m_LastWelreZoVersion >= 300 && iOPCWCF.UseProtobuf())
                    {
                        Get_Database_Data theRet = new Get_Database_Data();
                        theRet.Version = 1;
                        theRet.UserName = theUser();
                        theRet.EncryptedPassword = theEncryptedPassword();
                        theRet.InstanceGUID = instanceGUID;
                        theRet.DBProvider = DBProvider.ToString();
                        theRet.DBServer = DBServer;
                        theRet.Database = Database;
                        theRet.TableOrView = TableOrView;
                        theRet.MSSQLWindowsAuthentication = MSSQLWindowsAuthentication;
                        theRet.DBUser = DBUser;
                        theRet.DBPassword = DBPassword;
                        theRet.FieldNames = FieldNames;
                        theRet.HistoryCustomQuery = theFinalQuery;
                        theRet.DateTimeFieldName = DateTimeFieldName;
                        theRet.FieldDataTypes = dtArray;

                        MemoryStream ms = new MemoryStream();
                        ProtoBuf.Serializer.Serialize<Get_Database_Data>(ms, theRet);
                        byte[] packet = ms.ToArray();
                        MemoryStream memStream = new MemoryStream();
                        FENREVELPacket packetObj = new FENREVELPacket();
                        // Version 2 with LDCMode 1 and LDCHost marks a relayed request; a direct
                        // request uses Version 1.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packetObj.Version = 2;
                            packetObj.LDCMode = 1;
                            packetObj.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            packetObj.Version = 1;
                        // Only a direct connection to a service at 311 or above gets command 1061.
                        // Its inner bytes are passed through ABFunctions.ConfigPack, together with
                        // ComputeABAsString over the user and encrypted password and the
                        // connection's BaseInstanceID. Example: version 320 direct uses 1061,
                        // while version 320 with a hosting name, or version 305 direct, sends the
                        // plain bytes with command 61.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            packetObj.CommandNumber = 1061;
                            packet = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), iOPCWCF.BaseInstanceID(), packet);
                        }
                        else
                            packetObj.CommandNumber = 61;
                        packetObj.DataAsBytes = packet;
                        packetObj.DataAsBytes = packet;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(memStream, packetObj);
                        byte[] basePacket = memStream.ToArray();

                        // The reply decodes to Get_Database_Data_Response. Its Success flag
                        // decides between rebuilding the table and copying the reply's
                        // ErrorString.
                        Get_Database_Data_Response theResEx = ProtoBuf.Serializer.Deserialize<Get_Database_Data_Response>(new MemoryStream(iOPCWCF.SecureFENREVELProtobuf(basePacket, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                        if (theResEx.Success == true)
                        {
                            // The table bytes are read with BinaryFormatter. DataTableBinder is
                            // attached before Deserialize, so type names in the stream are checked
                            // against it first; a rejected type throws and ends in the catch
                            // below.
                            System.Runtime.Serialization.Formatters.Binary.BinaryFormatter bf2 = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
                            bf2.Binder = new DataTableBinder();
                            MemoryStream ms2 = new MemoryStream(theResEx.DataAsBytes);
                            ms2.Position = 0;
                            return (DataTable)bf2.Deserialize(ms2);
                        }
                        else
                        {
                            ErrorString = theResEx.ErrorString;
                            return retDataTable;
                        }
                    }
                    // Object-array path for services below 300 or connections not using protobuf.
                    // theParams holds the same values, in the same order, as the protobuf message
                    // fields, led by 1.
                    object[] theRet2 = null;
                    object[] theParams = { 1, theUser(), theEncryptedPassword(), instanceGUID, DBProvider.ToString(), DBServer, Database, TableOrView, MSSQLWindowsAuthentication, DBUser, DBPassword, FieldNames, theFinalQuery, DateTimeFieldName, dtArray };
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The same DataTableBinder is handed to ClassByteConvert.FromByte for the
                        // reply.
                        theRet2 = (object[])ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "GetDatabaseData", theParams })), new DataTableBinder());
                    }
                    else
                        theRet2 = (object[])ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "GetDatabaseData", theParams })), new DataTableBinder());

                    // A null reply returns the empty table with a message.
                    if (theRet2 == null)
                    {
                        ErrorString = "Error obtaining Database Data.  Value returned was null.";
                        return retDataTable;
                    }
                    // On Success, element 1 is cast straight to DataTable. Any other status copies
                    // element 1 into ErrorString.
                    if (Convert.ToString(theRet2[0]) == "Success")
                    {
                        return (DataTable)theRet2[1];
                    }
                    else
                    {
                        ErrorString = Convert.ToString(theRet2[1]);
                        return retDataTable;
                    }
                }
                catch (Exception excepta)
                {
                    // Catches failures in the request, the remote call, the reply decoding and the
                    // binder's type check.
                    ErrorString = "Exception: " + excepta.Message;
                    return retDataTable;
                }
            }
            catch (Exception excep)
            {
                // Outer guard for the steps that sit outside the inner try, such as the version
                // check and the GUID generation.
                ErrorString = "Exception: " + excep.Message;
                return retDataTable;
            }
        }
        /// <summary>
        /// Type filter for rebuilding the table bytes. BindToType either throws for a type it does
        /// not accept or returns null for one it does.
        /// </summary>
        private sealed class DataTableBinder : SerializationBinder
        {
            /// <summary>
            /// Exact full names accepted outside the System.Data namespaces. They are compared
            /// after any trailing [] is removed.
            /// </summary>
            private static readonly string[] s_AllowedTypes = { "System.Version", "System.UnitySerializationHolder", "System.DBNull", "System.Guid", "System.DateTimeOffset", "System.TimeSpan", "System.Collections.ArrayList", "System.Collections.Hashtable", "System.Collections.BitArray", "System.Xml.XmlQualifiedName", "System.Numerics.BigInteger" };

            public override Type BindToType(string assemblyName, string typeName)
            {
                // One trailing [] is removed, so an array type is judged by its element type.
                // Example: System.Guid[] is checked as System.Guid.
                string baseName = typeName.EndsWith("[]") ? typeName.Substring(0, typeName.Length - 2) : typeName;
                // The namespace is everything before the last dot. A name with no dot, or with its
                // only dot at index 0, gets an empty namespace and can pass only through the list.
                int dot = baseName.LastIndexOf('.');
                string ns = dot > 0 ? baseName.Substring(0, dot) : "";
                // A type counts as a data type only if its namespace is exactly System.Data or
                // System.Data.SqlTypes, its assembly name begins with "System.Data,", and it is
                // not System.Data.DataSet. Example: System.Data.DataTable from System.Data passes,
                // while System.Data.DataSet does not.
                bool dataType = (ns == "System.Data" || ns == "System.Data.SqlTypes") && baseName != "System.Data.DataSet" && assemblyName.StartsWith("System.Data,");
                // Any other type not on the list throws. Example: System.IO.FileInfo has namespace
                // System.IO and appears nowhere in s_AllowedTypes.
                if (!dataType && Array.IndexOf(s_AllowedTypes, baseName) < 0)
                    throw new SerializationException("Unexpected type in database data: " + typeName);
                // Returning null instead of a Type leaves the actual lookup to the formatter's
                // usual rules.
                return null;
            }
        }
        #endregion

    }
}
