/*
 * Lists OPC event servers and browses OPC branches through the FENREVEL service, using a service
 * proxy that GetOPCWCF returns for a network node or cloud host. Public overloads fill in default
 * node, error text and cloud host, then call a private worker. Each worker checks
 * m_LastWelreZoVersion once GetOPCWCF has run and picks one of two request formats. At 300 and
 * above, if the proxy reports protobuf support, it sends a protobuf request wrapped in a
 * FENREVELPacket; otherwise it sends an object array through SecureWelreZo. Replies are string
 * arrays whose first element is "Success" or an error marker, with the message at index 1. Any
 * exception resets the stored version to 0 and drops the node's entry from m_colOPCWCF.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Net.Sockets;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {

        /// <summary>
        /// Fetches the event-server list for a node and returns the entries after the "Success"
        /// marker. On any failure it returns an empty array and puts the reason in ErrorString. It
        /// needs a service version of at least 184 and sends command 283 over protobuf or
        /// SecureGetListOfAEOPCServers over the older call.
        /// </summary>
        private string[] localGetListOfAEOPCServers(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The empty array is the result of every failure path, so callers get an empty array,
            // never null.
            string[] retValue = new string[0];
            string theGUID = null;
            string[] theArray = null;
            // A blank node name becomes "localhost" so that GetOPCWCF and the removal in the catch
            // block both use a real key.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF oc = null;
            // ErrorString is reset here, so any value the caller passed in is overwritten before
            // the call is made.
            ErrorString = "Success";
            try
            {
                // GetOPCWCF runs before the version check, and the check reads
                // m_LastWelreZoVersion right after it returns.
                oc = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 184)
                {
                    // "localhost" is turned into an empty string only after GetOPCWCF has run with
                    // the original name. From here on, an empty NetworkNode means a local call,
                    // and the catch block removes the entry under "localhost" again.
                    if (NetworkNode == "localhost")
                    {
                        NetworkNode = "";
                    }
                    if (string.IsNullOrEmpty(NetworkNode))
                    {
                        // The prefix marks the caller as local ("L") or remote ("R") ahead of the
                        // instance GUID. It is sent as SendAppGUID in both request formats.
                        theGUID = "L" + ModuleNetworkConnect.InstanceGUID();
                    }
                    else
                    {
                        theGUID = "R" + ModuleNetworkConnect.InstanceGUID();
                    }
                    string[] inArray = null;
                    // The protobuf path needs a version of at least 300 and a proxy whose
                    // UseProtobuf returns true. If either fails, the older object-array call is
                    // used, even on a newer service.
                    if (m_LastWelreZoVersion >= 300 && oc.UseProtobuf())
                    {
                        MemoryStream tmpStream = new MemoryStream();
                        // Request body: a versioned Get_List_Of_OPCServers_3 record, serialized on
                        // its own and then placed inside the outer packet as raw bytes.
                        Get_List_Of_OPCServers_3 dataIn = new Get_List_Of_OPCServers_3();
                        dataIn.Version = 1;
                        // The credential fields depend on the service version. Below 311, the
                        // plain user name and encrypted password are sent. From 311 with a cloud
                        // host, the user name is empty and the password field carries the AB value
                        // computed from both. From 311 without a cloud host, both fields are left
                        // unset and the credentials go only as arguments to SecureFENREVELProtobuf.
                        if (m_LastWelreZoVersion < 311)
                        {
                            dataIn.UserName = theUser();
                            dataIn.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            dataIn.UserName = "";
                            dataIn.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The event-server request sends an empty NodeName, while the branch
                        // requests below send "localhost".
                        dataIn.NodeName = "";
                        dataIn.SendAppGUID = theGUID;
                        dataIn.SpecVersion = 0;
                        ProtoBuf.Serializer.Serialize(tmpStream, dataIn);
                        Byte[] packedData1 = tmpStream.ToArray();
                        MemoryStream tmpStream2 = new MemoryStream();
                        FENREVELPacket osin = new FENREVELPacket();
                        // A cloud host switches the outer packet to version 2 with LDCMode 1 and
                        // the host name, so the service can route the command on. Without one, a
                        // version 1 packet goes straight to the connected service.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            osin.Version = 2;
                            osin.LDCMode = 1;
                            osin.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            osin.Version = 1;
                        }
                        // Command 283 selects the event-server list. The two branch methods below
                        // both use 284.
                        osin.CommandNumber = 283;
                        osin.DataAsBytes = packedData1;
                        ProtoBuf.Serializer.Serialize(tmpStream2, osin);
                        var os = tmpStream2.ToArray();
                        // Credentials go as call arguments as well as inside the request. The last
                        // flag is true only when a cloud host name is set.
                        Byte[] rt = oc.SecureFENREVELProtobuf(os, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        bool haveInvalidSecurityError = false;
                        // From version 311 the reply is packed and must be unpacked with the AB
                        // value of the credentials before it can be deserialized.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            // The second unpack key is the AB value again for a cloud host, or the
                            // proxy's BaseInstanceID for a direct connection.
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = oc.BaseInstanceID();
                            }
                            // The unpack failure is caught here and not in the outer catch. A bad
                            // key then yields an "Invalid security access." reply without
                            // resetting the stored version or dropping the cached proxy.
                            try
                            {
                                rt = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, rt);
                            }
                            catch (Exception)
                            {
                                inArray = new string[] { "Error", "Invalid security access." };
                                haveInvalidSecurityError = true;
                            }
                        }
                        if (!haveInvalidSecurityError)
                        {
                            // Deserialization is skipped after an unpack failure, so the error
                            // array built in the catch above is kept as the reply.
                            inArray = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(rt));
                        }
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Older format, cloud host: the leading 2 and 1 and the host name come
                        // before the method name, and the argument array repeats the credentials,
                        // GUID and an empty node name.
                        inArray = ((string[])(ClassByteConvert.FromByte((oc.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetListOfAEOPCServers", new object[] { 1, theUser(), theEncryptedPassword(), "", theGUID, 0 } }))))));
                    }
                    else
                    {
                        // Older format, direct: a leading 1, the method name and the same argument
                        // array as the cloud form.
                        inArray = ((string[])(ClassByteConvert.FromByte((oc.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetListOfAEOPCServers", new object[] { 1, theUser(), theEncryptedPassword(), "", theGUID, 0 } }))))));
                    }
                    // A null reply gives a general error message, and theArray stays null, so the
                    // empty array is returned below.
                    if (inArray == null)
                    {
                        ErrorString = "Error obtaining List of AE OPC Servers";
                    }
                    else if (inArray[0] == "Success")
                    {
                        // The new array has one slot per entry after the status. For example
                        // {"Success","S1","S2"} has length 3, giving (3-2)+1 = 2 slots holding
                        // "S1" and "S2". A lone {"Success"} gives an empty array, which is
                        // returned as a success.
                        theArray = new string[(inArray.GetLength(0) - 2) + 1];
                        for (var n = 1; n <= inArray.GetLength(0) - 1; n++)
                            theArray[n - 1] = inArray[n];
                    }
                    else
                    {
                        // Any status other than "Success" is treated as an error with its message
                        // at index 1. A one-element error reply would throw here and end up in the
                        // outer catch.
                        ErrorString = inArray[1];
                    }
                }
                else
                {
                    // Below 184 the service is reachable but too old, which is told apart from
                    // version 0 or 1, where it is treated as unreachable.
                    if (m_LastWelreZoVersion > 1)
                    {
                        ErrorString = "The FENREVEL Service needs to be updated to support this method.";
                        return retValue;
                    }
                    else
                    {
                        ErrorString = "Unable to access service";
                        return retValue;
                    }
                }
                // theArray is set only on a "Success" reply, so null here means an error was
                // already written to ErrorString.
                if (theArray == null)
                {
                    return retValue;
                }
                return theArray;
            }
            catch (Exception ex)
            {
                // Any exception, including a failed GetOPCWCF or a malformed reply, resets the
                // stored version to 0 so the next call does not trust it.
                m_LastWelreZoVersion = 0;
                try
                {
                    // NetworkNode may have been blanked above for version 184 and up, so it is
                    // mapped back to "localhost" to remove the entry it was stored under. Errors
                    // from the removal are ignored.
                    m_colOPCWCF.Remove(string.IsNullOrEmpty(NetworkNode) ? "localhost" : NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error obtaining List of AE OPC Servers" + "\r\n" + "Exception: " + ex.Message;
                return retValue;
            }
        }
        /// <summary>
        /// Shortest overload: localhost, no cloud host, and a local error string the caller never
        /// sees, so failures show only as an empty array.
        /// </summary>
        [Description("The GetOPCBranches Function returns a list of Branches from the OPC Servers as a String Array." + "\r" + "Returns empty String Array if no Branches are found or if the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCBranches(string OPCServer, string ReferencePath)
        {
            string ErrorText = "Success";
            return localGetOPCBranches(OPCServer, ReferencePath, "localhost", ref ErrorText, "");
        }
        [Description("The GetOPCBranches Function returns a list of Branches from the OPC Servers as a String Array." + "\r" + "Returns empty String Array if no Branches are found or if the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCBranches(string OPCServer, string ReferencePath, string NetworkNode)
        {
            // An empty node name means localhost, as the Description text says.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorText = "Success";
            return localGetOPCBranches(OPCServer, ReferencePath, NetworkNode, ref ErrorText, "");
        }
        [Description("The GetOPCBranches Function returns a list of Branches from the OPC Servers as a String Array." + "\r" + "Returns empty String Array if no Branches are found or if the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCBranches(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // A blank ErrorString is set to "Success" before the call, though the worker resets it
            // on entry anyway.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetOPCBranches(OPCServer, ReferencePath, NetworkNode, ref ErrorString, "");
        }
        [Description("The GetOPCBranches Function returns a list of Branches from the OPC Servers as a String Array." + "\r" + "Returns empty String Array if no Branches are found or if the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCBranches(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            // Only this overload passes a cloud host name on. Every other overload passes an empty
            // string, which means a direct connection.
            return localGetOPCBranches(OPCServer, ReferencePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Browses one branch level of an OPC server and returns one name per child branch. It
        /// needs a version of at least 128 and sends command 284 or SecureGetOPCBranches4. It
        /// shares its request with the display-name variant and differs only in keeping half of the
        /// reply.
        /// </summary>
        private string[] localGetOPCBranches(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            string[] retValue = new string[0];
            string theGUID = null;
            string[] theArray = null;
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF oc = null;
            ErrorString = "Success";
            try
            {
                oc = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Branch browsing needs only version 128, lower than the 184 needed by the
                // event-server list. Any older version gets the unreachable message.
                if (m_LastWelreZoVersion >= 128)
                {
                    // Unlike the event-server method, NetworkNode is never blanked here, so
                    // "localhost" itself is what selects the "L" prefix.
                    if (string.IsNullOrEmpty(NetworkNode) || NetworkNode == "localhost")
                    {
                        theGUID = "L" + ModuleNetworkConnect.InstanceGUID();
                    }
                    else
                    {
                        theGUID = "R" + ModuleNetworkConnect.InstanceGUID();
                    }
                    string[] inArray = null;
                    if (m_LastWelreZoVersion >= 300 && oc.UseProtobuf())
                    {
                        MemoryStream tmpStream = new MemoryStream();
                        Get_OPCBranches_4 dataIn = new Get_OPCBranches_4();
                        dataIn.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            dataIn.UserName = theUser();
                            dataIn.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            dataIn.UserName = "";
                            dataIn.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // NodeName is always sent as "localhost", whatever node the proxy was
                        // built for. The target node is chosen by the proxy, not by this field.
                        dataIn.NodeName = "localhost";
                        dataIn.SendAppGUID = theGUID;
                        dataIn.ServerName = OPCServer;
                        dataIn.ReferencePath = ReferencePath;
                        ProtoBuf.Serializer.Serialize(tmpStream, dataIn);
                        Byte[] packedData1 = tmpStream.ToArray();
                        MemoryStream tmpStream2 = new MemoryStream();
                        FENREVELPacket osin = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            osin.Version = 2;
                            osin.LDCMode = 1;
                            osin.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            osin.Version = 1;
                        }
                        // Same command number and request record as
                        // GetOPCBranchesWithDisplayNames, so both get identical replies and differ
                        // only in how they are unpacked.
                        osin.CommandNumber = 284;
                        osin.DataAsBytes = packedData1;
                        ProtoBuf.Serializer.Serialize(tmpStream2, osin);
                        var os = tmpStream2.ToArray();
                        Byte[] rt = oc.SecureFENREVELProtobuf(os, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        bool haveInvalidSecurityError = false;
                        // Unpacking for version 311 and up works as in the event-server method: an
                        // AB value or BaseInstanceID as the second key, with a failure turned into
                        // an "Invalid security access." reply.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = oc.BaseInstanceID();
                            }
                            try
                            {
                                rt = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, rt);
                            }
                            catch (Exception)
                            {
                                inArray = new string[] { "Error", "Invalid security access." };
                                haveInvalidSecurityError = true;
                            }
                        }
                        if (!haveInvalidSecurityError)
                        {
                            inArray = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(rt));
                        }
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Cloud form of SecureGetOPCBranches4: the argument array carries the
                        // credentials, a fixed "localhost" node, the GUID, the server name and the
                        // reference path.
                        inArray = ((string[])(ClassByteConvert.FromByte((oc.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetOPCBranches4", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", theGUID, OPCServer, ReferencePath } }))))));
                    }
                    else
                    {
                        inArray = ((string[])(ClassByteConvert.FromByte((oc.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetOPCBranches4", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", theGUID, OPCServer, ReferencePath } }))))));
                    }
                    if (inArray == null)
                    {
                        ErrorString = "Error obtaining OPC Branches";
                    }
                    else if (inArray[0] == "Success")
                    {
                        // Entries after the status come in pairs, and the array holds one slot per
                        // pair. For example {"Success","a1","b1","a2","b2"} has length 5, giving
                        // 4/2 = 2 slots.
                        theArray = new string[Convert.ToInt32((inArray.GetLength(0) - 1) / (double)(2))];
                        int rt2 = 0;
                        bool takePath = false;
                        // takePath flips on every pass starting from false, so it copies index 2,
                        // 4, and so on, keeping the second entry of each pair. In the example
                        // above the result is {"b1","b2"}.
                        for (var n = 1; n <= inArray.GetLength(0) - 1; n++)
                        {
                            if (takePath)
                            {
                                theArray[rt2] = inArray[n];
                                rt2 = rt2 + 1;
                            }
                            takePath = !takePath;
                        }
                    }
                    else
                    {
                        ErrorString = inArray[1];
                    }
                }
                else
                {
                    // Branch browsing has a single message for every version below 128, including
                    // 0.
                    ErrorString = "Unable to access service";
                    return retValue;
                }
                if (theArray == null)
                {
                    return retValue;
                }
                return theArray;
            }
            catch (Exception ex)
            {
                // Same recovery as above: the version resets to 0 and the cached proxy is dropped.
                // NetworkNode still holds "localhost" or the caller's name, so it can be used as
                // the key directly.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error obtaining OPC Branches" + "\r\n" + "Exception: " + ex.Message;
                return retValue;
            }
        }
        /// <summary>
        /// The display-name overloads mirror GetOPCBranches, but they return the reply's name pairs
        /// in full instead of one name per branch.
        /// </summary>
        [Description("The GetOPCBranchesWithDisplayNames Function returns a list of Branches from the OPC Servers both Display Name and Actual Name as a String Array." + "\r" + "Returns empty String Array if no Branches are found or if the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCBranchesWithDisplayNames(string OPCServer, string ReferencePath)
        {
            string ErrorText = "Success";
            return localGetOPCBranchesWithDisplayNames(OPCServer, ReferencePath, "localhost", ref ErrorText, "");
        }
        [Description("The GetOPCBranchesWithDisplayNames Function returns a list of Branches from the OPC Servers both Display Name and Actual Name as a String Array." + "\r" + "Returns empty String Array if no Branches are found or if the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCBranchesWithDisplayNames(string OPCServer, string ReferencePath, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorText = "Success";
            return localGetOPCBranchesWithDisplayNames(OPCServer, ReferencePath, NetworkNode, ref ErrorText, "");
        }
        [Description("The GetOPCBranchesWithDisplayNames Function returns a list of Branches from the OPC Servers both Display Name and Actual Name as a String Array." + "\r" + "Returns empty String Array if no Branches are found or if the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCBranchesWithDisplayNames(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetOPCBranchesWithDisplayNames(OPCServer, ReferencePath, NetworkNode, ref ErrorString, "");
        }
        [Description("The GetOPCBranchesWithDisplayNames Function returns a list of Branches from the OPC Servers both Display Name and Actual Name as a String Array." + "\r" + "Returns empty String Array if no Branches are found or if the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCBranchesWithDisplayNames(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetOPCBranchesWithDisplayNames(OPCServer, ReferencePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Sends the same command 284 or SecureGetOPCBranches4 request as localGetOPCBranches, but
        /// copies every entry after the status, so callers get flat pairs of names. It differs in
        /// where the GUID is built and in the message for an old service.
        /// </summary>
        private string[] localGetOPCBranchesWithDisplayNames(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            string[] retValue = new string[0];
            string theGUID = null;
            string[] theArray = null;
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF oc = null;
            ErrorString = "Success";
            try
            {
                oc = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Here the GUID is built before the version check, so it is computed even when the
                // service turns out to be too old.
                if (string.IsNullOrEmpty(NetworkNode) || NetworkNode == "localhost")
                {
                    theGUID = "L" + ModuleNetworkConnect.InstanceGUID();
                }
                else
                {
                    theGUID = "R" + ModuleNetworkConnect.InstanceGUID();
                }
                // Same minimum version of 128 as the plain branch browse.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] inArray = null;
                    if (m_LastWelreZoVersion >= 300 && oc.UseProtobuf())
                    {
                        MemoryStream tmpStream = new MemoryStream();
                        Get_OPCBranches_4 dataIn = new Get_OPCBranches_4();
                        dataIn.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            dataIn.UserName = theUser();
                            dataIn.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            dataIn.UserName = "";
                            dataIn.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        dataIn.NodeName = "localhost";
                        dataIn.SendAppGUID = theGUID;
                        dataIn.ServerName = OPCServer;
                        dataIn.ReferencePath = ReferencePath;
                        ProtoBuf.Serializer.Serialize(tmpStream, dataIn);
                        Byte[] packedData1 = tmpStream.ToArray();

                        MemoryStream tmpStream2 = new MemoryStream();
                        FENREVELPacket osin = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            osin.Version = 2;
                            osin.LDCMode = 1;
                            osin.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            osin.Version = 1;
                        }
                        // Command 284 is shared with localGetOPCBranches; only the copy loop below
                        // differs.
                        osin.CommandNumber = 284;
                        osin.DataAsBytes = packedData1;
                        ProtoBuf.Serializer.Serialize(tmpStream2, osin);
                        var os = tmpStream2.ToArray();
                        Byte[] rt = oc.SecureFENREVELProtobuf(os, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        bool haveInvalidSecurityError = false;
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = oc.BaseInstanceID();
                            }
                            try
                            {
                                rt = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, rt);
                            }
                            catch (Exception)
                            {
                                inArray = new string[] { "Error", "Invalid security access." };
                                haveInvalidSecurityError = true;
                            }
                        }
                        if (!haveInvalidSecurityError)
                        {
                            inArray = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(rt));
                        }
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        inArray = ((string[])(ClassByteConvert.FromByte((oc.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetOPCBranches4", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", theGUID, OPCServer, ReferencePath } }))))));
                    }
                    else
                    {
                        // Direct older-format call, identical to the one in localGetOPCBranches.
                        inArray = ((string[])(ClassByteConvert.FromByte((oc.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetOPCBranches4", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", theGUID, OPCServer, ReferencePath } }))))));
                    }
                    if (inArray == null)
                    {
                        ErrorString = "Error obtaining OPC Branches";
                    }
                    else if (inArray[0] == "Success")
                    {
                        // One slot per entry after the status, pairs kept in order. For example
                        // {"Success","a1","b1"} becomes {"a1","b1"}, so callers read the array two
                        // entries at a time.
                        theArray = new string[inArray.GetLength(0) - 1];
                        for (var n = 1; n <= inArray.GetLength(0) - 1; n++)
                            theArray[n - 1] = inArray[n];
                    }
                    else
                    {
                        ErrorString = inArray[1];
                    }
                }
                else
                {
                    // For versions below 128 this method reports a missing WCF feature, not an
                    // unreachable service.
                    ErrorString = "The version of FENREVEL Service does not support WCF";
                    return retValue;
                }
                if (theArray == null)
                {
                    return retValue;
                }
                return theArray;
            }
            catch (Exception ex)
            {
                // Reset and cache removal work as in the other workers, keyed by the unchanged
                // NetworkNode.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error obtaining OPC Branches" + "\r\n" + "Exception: " + ex.Message;
                return retValue;
            }
        }
        /// <summary>
        /// The GetOPCItems overloads apply the same defaults as the branch overloads: localhost, a
        /// throwaway error string and no cloud host. They then hand off to localGetOPCItems.
        /// </summary>
        [Description("The GetOPCItems Function returns a list of Items from the OPC Servers as a String Array." + "\r" + "Returns both the Display Name and Qualified Item Path of each OPC Item." + "\r" + "Returns empty String Array if no Items are found or the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCItems(string OPCServer, string ReferencePath)
        {
            string ErrorText = "Success";
            return localGetOPCItems(OPCServer, ReferencePath, "localhost", ref ErrorText, "");
        }
        [Description("The GetOPCItems Function returns a list of Items from the OPC Servers as a String Array." + "\r" + "Returns both the Display Name and Qualified Item Path of each OPC Item." + "\r" + "Returns empty String Array if no Items are found or the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCItems(string OPCServer, string ReferencePath, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorText = "Success";
            // A blank node is first mapped to "localhost", then the call is made with no cloud
            // host.
            return localGetOPCItems(OPCServer, ReferencePath, NetworkNode, ref ErrorText, "");
        }
        [Description("The GetOPCItems Function returns a list of Items from the OPC Servers as a String Array." + "\r" + "Returns both the Display Name and Qualified Item Path of each OPC Item." + "\r" + "Returns empty String Array if no Items are found or the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCItems(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // As with the branch overloads, a blank ErrorString starts out as "Success".
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetOPCItems(OPCServer, ReferencePath, NetworkNode, ref ErrorString, "");
        }
        [Description("The GetOPCItems Function returns a list of Items from the OPC Servers as a String Array." + "\r" + "Returns both the Display Name and Qualified Item Path of each OPC Item." + "\r" + "Returns empty String Array if no Items are found or the FENREVEL Service is not reachable." + "\r" + "OPCServer is the name of the OPC Server to browse." + "\r" + "ReferencePath is a string of the branches path to browse." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCItems(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            // Only the five-argument overload passes the caller's cloud host name on to
            // localGetOPCItems.
            return localGetOPCItems(OPCServer, ReferencePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
    }
}
