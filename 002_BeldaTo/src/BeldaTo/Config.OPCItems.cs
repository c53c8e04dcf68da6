using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;

namespace BeldaTo
{
    public partial class Config
    {

        /// <summary>
        /// This method browses one branch of OPCServer and returns the qualified item paths
        /// directly under ReferencePath. ErrorString is always overwritten, starting with
        /// "Success".
        /// </summary>
        private string[] localGetOPCItems(string OPCServer, string ReferencePath, string NetworkNode,  ref string ErrorString, string RemoteSCADAHostingName)
        {
            string[] retval = new string[0];
            string strSendGUID = null;
            string[] retitems = null;
            // A blank node is treated as "localhost", both for choosing the connection and as the
            // key used when that connection is dropped after an error.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF service = null;
            ErrorString = "Success" ;
            try
            {

                //open connection to the service

                service = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The sending GUID is prefixed with L for a local connection and R for a network
                // node, so the service can tell which kind of caller it is.
                if (string.IsNullOrEmpty(NetworkNode) || NetworkNode == "localhost")
                    strSendGUID = "L" + ModuleNetworkConnect.InstanceGUID();
                else
                    strSendGUID = "R" + ModuleNetworkConnect.InstanceGUID();
                // Services older than version 128 are not browsed at all. The caller gets an empty
                // array and "Unable to access service".
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] strServerRetVal = null;
                    // From version 300 the compact protobuf protocol is used, but only when the
                    // service also reports UseProtobuf. Otherwise the older object-array call is
                    // used even on new services.
                    if (m_LastWelreZoVersion >= 300 && service.UseProtobuf())
                    {
                        System.IO.MemoryStream ms = new System.IO.MemoryStream();
                        Get_OPCBranches_4 tItem = new Get_OPCBranches_4();
                        tItem.Version = 1;
                        // Below version 311 the user name and encrypted password travel inside the
                        // request body. From 311 onward they stay blank for local calls, and for
                        // cloud calls the name is blank and the password field carries the value
                        // from ComputeABAsString.
                        if (m_LastWelreZoVersion < 311)
                        {
                            tItem.UserName = theUser();
                            tItem.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            if (! string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                tItem.UserName = "";
                                tItem.EncryptedPassword = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // The node name sent to the service is always "localhost". The NetworkNode
                        // argument only chooses which service endpoint GetOPCWCF connects to.
                        tItem.NodeName = "localhost";
                        tItem.SendAppGUID = strSendGUID;
                        tItem.ServerName = OPCServer;
                        tItem.ReferencePath = ReferencePath;
                        ProtoBuf.Serializer.Serialize<Get_OPCBranches_4>(ms, tItem);
                        byte[] Item = ms.ToArray();
                        System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
                        BeldaTo.FENREVELPacket tPacket = new BeldaTo.FENREVELPacket();
                        // Cloud-hosted requests use packet version 2 with LDCMode 1 and the host
                        // name, so the service forwards the request. Local and network-node
                        // requests use packet version 1.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            tPacket.Version = 2;
                            tPacket.LDCMode = 1;
                            tPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            tPacket.Version = 1;
                        }
                        tPacket.CommandNumber = 285;
                        tPacket.DataAsBytes = Item;
                        ProtoBuf.Serializer.Serialize<BeldaTo.FENREVELPacket>(ms2, tPacket);
                        byte[] fullItems = ms2.ToArray();
                        byte[] retData = service.SecureFENREVELProtobuf(fullItems, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        bool abError = false;
                        // From version 311 the reply is packed and must be unpacked before
                        // deserialising. For cloud calls the key is derived from the user
                        // credentials, and otherwise it comes from the service's BaseInstanceID.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = service.BaseInstanceID();
                            }
                            try
                            {
                                // An unpack failure is reported as "Invalid security access."
                                // rather than thrown, so the outer catch does not reset the cached
                                // version or connection for a credentials problem.
                                retData = BeldaTo.ABFunctions.ConfigUnPack(BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, retData);
                            }
                            catch (Exception ex)
                            {
                                strServerRetVal = new string[2];
                                strServerRetVal[0] = "Error";
                                strServerRetVal[1] = "Invalid security access.";
                                abError = true;
                            }

                        }
                        // The unpacked bytes are read as a plain string[] with the status in
                        // element 0, the same layout as the legacy reply.
                        if (!abError)
                            strServerRetVal = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(retData));
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Legacy cloud calls wrap the command in a { 2, 1, host, "", command,
                            // args } envelope, while local calls use { 1, command, args }. The
                            // inner argument order of version, user, password, node, GUID, server
                            // and path has to match what the service expects.
                            strServerRetVal = ClassByteConvert.FromByte(service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetBrowseOPCItems3", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", strSendGUID, OPCServer, ReferencePath } }))) as string[];
                        }
                        else
                        {
                            strServerRetVal = ClassByteConvert.FromByte(service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetBrowseOPCItems3", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", strSendGUID, OPCServer, ReferencePath } }))) as string[];
                        }
                    }
                    // A null here means the legacy reply could not be cast to string[]. On the
                    // protobuf path, a security unpack failure is turned into an "Error" pair
                    // instead, so it reports its own message.
                    if (strServerRetVal == null)
                    {
                        ErrorString = "Error obtaining OPC Items" ;
                    }
                    else if (strServerRetVal[0] == "Success")
                    {
                        // The reply holds a status in element 0 followed by the items, so the
                        // result has one fewer element. For example, a reply of length 4 gives 3
                        // items, copied from indices 1 to 3 into 0 to 2.
                        retitems = new string[strServerRetVal.GetLength(0) - 2 + 1];
                        var loopTo = strServerRetVal.GetLength(0) - 1;
                        for (int i = 1; i <= loopTo; i++)
                            retitems[i - 1] = strServerRetVal[i];
                    }
                    else
                    {
                        // Any reply whose first element is not "Success" is expected to carry its
                        // message in element 1.
                        ErrorString = strServerRetVal[1] ;
                    }
                }
                else
                {
                    ErrorString = "Unable to access service" ;
                    return retval;
                }
                if (retitems == null)
                {
                    return retval;
                }
                else
                {
                    return retitems;
                }
            }
            catch (System.Exception ex)
            {
                // After any failure the cached version is reset to 0 and the connection for this
                // node is dropped. This makes the next call through GetOPCWCF build a new
                // connection and read the version again instead of reusing a broken channel.
                m_LastWelreZoVersion = 0;
                // Remove may throw if the node is not cached. That failure is ignored so that the
                // original exception message still reaches ErrorString.
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (Exception ex3)
                {
                }
                ErrorString = "Error obtaining OPC Items\r\nException: " + ex.Message ;
                // Only this path returns null. The other failure paths return the empty array in
                // retval, so callers must handle both.
                return null;
            }
        }

        /// <summary>
        /// The GetOPCItemsAll Function returns a list of all OPC Items from an OPC Server from the starting branch as a String Array.
        /// Returns the Qualified Item Path of each OPC Item.
        /// Returns empty String Array if no Items are found or the FENREVEL Service is not reachable.
        /// OPCServer is the name of the OPC Server to browse.
        /// ReferencePath is a string of the starting branch to browse.  Leave blank if you want all items from the OPC Server
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        /// <param name="OPCServer"></param>
        /// <param name="ReferencePath"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        [System.ComponentModel.Description("The GetOPCItemsAll Function returns a list of all OPC Items from an OPC Server from the starting branch as a String Array.\r" +
"Returns the Qualified Item Path of each OPC Item.\r" +
"Returns empty String Array if no Items are found or the FENREVEL Service is not reachable.\r" +
"OPCServer is the name of the OPC Server to browse.\r" +
"ReferencePath is a string of the starting branch to browse.  Leave blank if you want all items from the OPC Server\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCItemsAll(string OPCServer, string ReferencePath)
        {
            string strError = "Success";
            // This overload has no error output, so any failure is seen only as an empty array.
            return localGetOPCItemsAll(OPCServer, ReferencePath, "localhost", ref strError, "");
        }
        /// <summary>
        /// The GetOPCItemsAll Function returns a list of all OPC Items from an OPC Server from the starting branch as a String Array.
        /// Returns the Qualified Item Path of each OPC Item.
        /// Returns empty String Array if no Items are found or the FENREVEL Service is not reachable.
        /// OPCServer is the name of the OPC Server to browse.
        /// ReferencePath is a string of the starting branch to browse.  Leave blank if you want all items from the OPC Server
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        /// <param name="OPCServer"></param>
        /// <param name="ReferencePath"></param>
        /// <param name="NetworkNode"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        [System.ComponentModel.Description("The GetOPCItemsAll Function returns a list of all OPC Items from an OPC Server from the starting branch as a String Array.\r" +
"Returns the Qualified Item Path of each OPC Item.\r" +
"Returns empty String Array if no Items are found or the FENREVEL Service is not reachable.\r" +
"OPCServer is the name of the OPC Server to browse.\r" +
"ReferencePath is a string of the starting branch to browse.  Leave blank if you want all items from the OPC Server\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCItemsAll(string OPCServer, string ReferencePath, string NetworkNode)
        {
            // A blank node falls back to the local service.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string strError = "Success";
            return localGetOPCItemsAll(OPCServer, ReferencePath, NetworkNode, ref strError, "");
        }
        /// <summary>
        /// The GetOPCItemsAll Function returns a list of all OPC Items from an OPC Server from the starting branch as a String Array.
        /// Returns the Qualified Item Path of each OPC Item.
        /// Returns empty String Array if no Items are found or the FENREVEL Service is not reachable.
        /// OPCServer is the name of the OPC Server to browse.
        /// ReferencePath is a string of the starting branch to browse.  Leave blank if you want all items from the OPC Server
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        /// <param name="OPCServer"></param>
        /// <param name="ReferencePath"></param>
        /// <param name="NetworkNode"></param>
        /// <param name="ErrorString"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        [System.ComponentModel.Description("The GetOPCItemsAll Function returns a list of all OPC Items from an OPC Server from the starting branch as a String Array.\r" +
"Returns the Qualified Item Path of each OPC Item.\r" +
"Returns empty String Array if no Items are found or the FENREVEL Service is not reachable.\r" +
"OPCServer is the name of the OPC Server to browse.\r" +
"ReferencePath is a string of the starting branch to browse.  Leave blank if you want all items from the OPC Server\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCItemsAll(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // A blank ErrorString is seeded with "Success". The browse method overwrites it
            // anyway.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success" ;
            return localGetOPCItemsAll(OPCServer, ReferencePath, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The GetOPCItemsAll Function returns a list of all OPC Items from an OPC Server from the starting branch as a String Array.
        /// Returns the Qualified Item Path of each OPC Item.
        /// Returns empty String Array if no Items are found or the FENREVEL Service is not reachable.
        /// OPCServer is the name of the OPC Server to browse.
        /// ReferencePath is a string of the starting branch to browse.  Leave blank if you want all items from the OPC Server
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        /// <param name="OPCServer"></param>
        /// <param name="ReferencePath"></param>
        /// <param name="NetworkNode"></param>
        /// <param name="ErrorString"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        [System.ComponentModel.Description("The GetOPCItemsAll Function returns a list of all OPC Items from an OPC Server from the starting branch as a String Array.\r" +
"Returns the Qualified Item Path of each OPC Item.\r" +
"Returns empty String Array if no Items are found or the FENREVEL Service is not reachable.\r" +
"OPCServer is the name of the OPC Server to browse.\r" +
"ReferencePath is a string of the starting branch to browse.  Leave blank if you want all items from the OPC Server\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetOPCItemsAll(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // An empty RemoteSCADAHostingName means a direct call and not a cloud-hosted one.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetOPCItemsAll(OPCServer, ReferencePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// This method returns every item under ReferencePath, either with one whole-tree call or
        /// by walking the branches level by level on older services. ErrorString starts as
        /// "Success" and keeps the last error message seen.
        /// </summary>
        private string[] localGetOPCItemsAll(string OPCServer, string ReferencePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            string[] retval = new string[0];
            string strSendGUID = null;
            ArrayList retitems = new ArrayList();
            IOPCWCF service = null;
            ErrorString = "Success" ;
            // A missing server name returns an empty array at once, without opening a connection.
            if (string.IsNullOrEmpty(OPCServer))
            {
                ErrorString = "OPC Server was not specified" ;
                return retval;
            }
            // The connection is opened before the version check because m_LastWelreZoVersion is
            // read right after GetOPCWCF is called.
            service = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
            // Services below version 60 are rejected before any request is made.
            if (m_LastWelreZoVersion < 60)
            {
                ErrorString = "FENREVEL Service version is too old" ;
                return retval;
            }
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string[] strServerRetVal = null;
            string[] serBranchItems = null;
            // "localhost" is mapped to an empty string here only so that the check below chooses
            // the L prefix. The connection above was already opened with the original node name.
            if (NetworkNode == "localhost")
                NetworkNode = "";
            if (string.IsNullOrEmpty(NetworkNode))
                strSendGUID = "L" + ModuleNetworkConnect.InstanceGUID();
            else
                strSendGUID = "R" + ModuleNetworkConnect.InstanceGUID();
            try
            {
                // Services from version 138 onward can browse the whole tree in one
                // "SecureGetBrowseOPCItemsAll" call. Older services fall through to the walk in
                // the else-branch, which makes two round trips for every branch.
                if (m_LastWelreZoVersion >= 138)
                {
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        strServerRetVal = ClassByteConvert.FromByte(service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetBrowseOPCItemsAll", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", strSendGUID, OPCServer, ReferencePath } }))) as string[];
                    }
                    else
                    {
                        strServerRetVal = ClassByteConvert.FromByte(service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetBrowseOPCItemsAll", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", strSendGUID, OPCServer, ReferencePath } }))) as string[];
                    }
                    // A null reply leaves ErrorString as "Success" and returns an empty array.
                    if (strServerRetVal != null)
                    {
                        if (strServerRetVal[0] == "Success")
                        {
                            var loopTo = strServerRetVal.GetLength(0) - 1;
                            for (int i = 1; i <= loopTo; i++)
                                retitems.Add(strServerRetVal[i]);
                        }
                        else
                        {
                            ErrorString = strServerRetVal[1] ;
                        }
                    }
                }
                else
                {
                    ArrayList branches = new ArrayList();
                    // An empty ReferencePath starts the walk at the root of the server.
                    branches.Add(ReferencePath);
                    // This is a breadth-first walk of the tree. Each pass snapshots the queued
                    // branches into repbranches and clears the queue, so branches found during the
                    // pass are browsed on the next pass. The walk ends when a whole level returns
                    // no sub-branches.
                    while (branches.Count > 0)
                    {
                        // The queue is copied before it is cleared because it is refilled while
                        // repbranches is being iterated. Adding to an ArrayList inside its own
                        // foreach would throw.
                        string[] repbranches = new string[branches.Count];
                        branches.CopyTo(repbranches, 0);
                        branches.Clear();
                        foreach (string thebranch in repbranches)
                        {
                            if (m_LastWelreZoVersion >= 300 && service.UseProtobuf())
                            {
                                System.IO.MemoryStream ms = new System.IO.MemoryStream();
                                Get_OPCBranches_4 tItem = new Get_OPCBranches_4();
                                tItem.Version = 1;
                                if (m_LastWelreZoVersion < 311)
                                {
                                    tItem.UserName = theUser();
                                    tItem.EncryptedPassword = theEncryptedPassword();
                                }
                                else
                                {
                                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                    {
                                        tItem.UserName = "";
                                        tItem.EncryptedPassword = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                                    }
                                }
                                tItem.NodeName = "localhost";
                                tItem.SendAppGUID = strSendGUID;
                                tItem.ServerName = OPCServer;
                                tItem.ReferencePath = thebranch;
                                ProtoBuf.Serializer.Serialize<Get_OPCBranches_4>(ms, tItem);
                                byte[] Item = ms.ToArray();
                                System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
                                BeldaTo.FENREVELPacket tPacket = new BeldaTo.FENREVELPacket();
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    tPacket.Version = 2;
                                    tPacket.LDCMode = 1;
                                    tPacket.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                {
                                    tPacket.Version = 1;
                                }
                                tPacket.CommandNumber = 285;
                                tPacket.DataAsBytes = Item;
                                ProtoBuf.Serializer.Serialize<BeldaTo.FENREVELPacket>(ms2, tPacket);
                                byte[] fullItems = ms2.ToArray();
                                byte[] retData = service.SecureFENREVELProtobuf(fullItems, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                                bool abError = false;
                                if (m_LastWelreZoVersion >= 311)
                                {
                                    string instanceID = "";
                                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                    {
                                        instanceID = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                                    }
                                    else
                                    {
                                        instanceID = service.BaseInstanceID();
                                    }
                                    try
                                    {
                                        retData = BeldaTo.ABFunctions.ConfigUnPack(BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, retData);
                                    }
                                    catch (Exception ex)
                                    {
                                        strServerRetVal = new string[2];
                                        strServerRetVal[0] = "Error";
                                        strServerRetVal[1] = "Invalid security access.";
                                        abError = true;
                                    }

                                }
                                if (!abError)
                                    strServerRetVal = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(retData));
                            }
                            else
                            {
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    strServerRetVal = ClassByteConvert.FromByte(service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetBrowseOPCItems3", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", strSendGUID, OPCServer, thebranch } }))) as string[];
                                }
                                else
                                {
                                    strServerRetVal = ClassByteConvert.FromByte(service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetBrowseOPCItems3", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", strSendGUID, OPCServer, thebranch } }))) as string[];
                                }
                            }
                            // This is the second request for the same branch. It asks for
                            // sub-branches with command 284, while the request above asks for the
                            // items of that branch with command 285. Both requests use the same
                            // packet layout and the same security unpacking.
                            if (m_LastWelreZoVersion >= 300 && service.UseProtobuf())
                            {
                                System.IO.MemoryStream ms = new System.IO.MemoryStream();
                                Get_OPCBranches_4 tItem = new Get_OPCBranches_4();
                                tItem.Version = 1;
                                if (m_LastWelreZoVersion < 311)
                                {
                                    tItem.UserName = theUser();
                                    tItem.EncryptedPassword = theEncryptedPassword();
                                }
                                else
                                {
                                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                    {
                                        tItem.UserName = "";
                                        tItem.EncryptedPassword = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                                    }
                                }
                                tItem.NodeName = "localhost";
                                tItem.SendAppGUID = strSendGUID;
                                tItem.ServerName = OPCServer;
                                tItem.ReferencePath = thebranch;
                                ProtoBuf.Serializer.Serialize<Get_OPCBranches_4>(ms, tItem);
                                byte[] Item = ms.ToArray();
                                System.IO.MemoryStream ms2 = new System.IO.MemoryStream();
                                BeldaTo.FENREVELPacket tPacket = new BeldaTo.FENREVELPacket();
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    tPacket.Version = 2;
                                    tPacket.LDCMode = 1;
                                    tPacket.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                {
                                    tPacket.Version = 1;
                                }
                                // Command 284 returns branches, not items. Its reply goes into
                                // serBranchItems, which only feeds the walk queue and never goes
                                // into the returned items.
                                tPacket.CommandNumber = 284;
                                tPacket.DataAsBytes = Item;
                                ProtoBuf.Serializer.Serialize<BeldaTo.FENREVELPacket>(ms2, tPacket);
                                byte[] fullItems = ms2.ToArray();
                                byte[] retData = service.SecureFENREVELProtobuf(fullItems, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                                bool abError = false;
                                if (m_LastWelreZoVersion >= 311)
                                {
                                    string instanceID = "";
                                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                    {
                                        instanceID = BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                                    }
                                    else
                                    {
                                        instanceID = service.BaseInstanceID();
                                    }
                                    try
                                    {
                                        retData = BeldaTo.ABFunctions.ConfigUnPack(BeldaTo.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, retData);
                                    }
                                    catch (Exception ex)
                                    {
                                        serBranchItems = new string[2];
                                        serBranchItems[0] = "Error";
                                        serBranchItems[1] = "Invalid security access.";
                                        abError = true;
                                    }

                                }
                                if (!abError)
                                    serBranchItems = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(retData));
                            }
                            else
                            {
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    serBranchItems = ClassByteConvert.FromByte(service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetOPCBranches4", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", strSendGUID, OPCServer, thebranch } }))) as string[];
                                }
                                else
                                {
                                    serBranchItems = ClassByteConvert.FromByte(service.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetOPCBranches4", new object[] { 1, theUser(), theEncryptedPassword(), "localhost", strSendGUID, OPCServer, thebranch } }))) as string[];
                                }
                            }
                            // For each branch, the item reply is merged into retitems. A
                            // non-"Success" reply only overwrites ErrorString and does not stop
                            // the walk, so the last failing branch decides the message the caller
                            // sees.
                            if (strServerRetVal != null)
                            {
                                if (strServerRetVal[0] == "Success")
                                {
                                    var loopTo = strServerRetVal.GetLength(0) - 1;
                                    for (int i = 1; i <= loopTo; i++)
                                        retitems.Add(strServerRetVal[i]);
                                }
                                else
                                {
                                    ErrorString = strServerRetVal[1] ;
                                }
                            }
                            // The branch reply is read as pairs after the status entry; isitem
                            // flips on every entry, so only the second entry of each pair (indices
                            // 2, 4, 6 …) is queued as a branch to browse next. For example, a
                            // reply of "Success", "A", "PathA", "B", "PathB" queues "PathA" and
                            // "PathB".
                            if ((serBranchItems != null) && serBranchItems[0] == "Success")
                            {
                                var loopTo1 = serBranchItems.GetLength(0) - 1;
                                bool isitem = false;
                                for (int i = 1; i <= loopTo1; i++)
                                {
                                    if (isitem)
                                    {
                                        branches.Add(serBranchItems[i]);
                                    }
                                    isitem = !isitem;
                                }
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Unlike the single-branch browse, a failure here keeps the cached connection and
                // version, and returns an empty array rather than null.
                ErrorString = "Error obtaining OPC Items\r\nException: " + ex.Message ;
                return retval;
            }
            // The collected paths are returned in the order they were found, level by level.
            // Nothing removes duplicates.
            return retitems.ToArray(typeof(string)) as string[];
        }

        /// <summary>
        /// The GetOPCItemProperties Function returns the values for the properties of the OPC Item specified as an Object Array.
        /// Returns the array of values for the properties specified.
        /// The length of the array returned is always 6.  The values returned within the array depend on if the property attributes are set to be returned.
        /// Element 0 = Data Type.
        /// 0 = Double Float
        /// 1 = Single Float
        /// 2 = Signed Byte
        /// 3 = Unsigned Byte
        /// 4 = Short Integer
        /// 5 = Unsigned Short Integer
        /// 6 = Integer
        /// 7 = Unsigned Integer
        /// 8 = Long Integer
        /// 9 = Unsigned Long Integer
        /// 10 = Boolean
        /// 11 = String
        /// 12 = Array Double
        /// 13 = Array Integer
        /// 14 = Array String
        /// 15 = Array Single
        /// 16 = Array Byte
        /// 17 = Array Bool
        /// 18 = Object Type
        /// Element 1 = Scan Rate.
        /// Element 2 = Description.
        /// Element 3 = Units.
        /// Element 4 = Enumated Value.
        /// Element 5 = Enumartion Strings, each one separated by semicolon.
        /// Returns empty Object Array if the OPC Item is not found or the FENREVEL Service is not reachable.
        /// OPCItem is the name of the OPC Server and OPC Item to get the properties from.  The syntax is OPCServer\OPCItem.
        /// ReturnDataType should be set to True to return the Data Type
        /// ReturnScanRate should be set to True to return the Scan Rate
        /// ReturnDescription should be set to True to return the Description
        /// ReturnUnits should be set to True to return the Units
        /// ReturnEnumeratedValue should be set to True to return the Is Enemurated Value and the Enumerated Strings
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        /// <param name="OPCItem"></param>
        /// <param name="ReturnDataType"></param>
        /// <param name="ReturnScanRate"></param>
        /// <param name="ReturnDescription"></param>
        /// <param name="ReturnUnits"></param>
        /// <param name="ReturnEnumeratedValue"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        [System.ComponentModel.Description("The GetOPCItemProperties Function returns the values for the properties of the OPC Item specified as an Object Array.\r" +
"Returns the array of values for the properties specified.\r" +
"The length of the array returned is always 6.  The values returned within the array depend on if the property attributes are set to be returned.\r" +
"Element 0 = Data Type.\r" +
"0 = Double Float\r" +
"1 = Single Float\r" +
"2 = Signed Byte\r" +
"3 = Unsigned Byte\r" +
"4 = Short Integer\r" +
"5 = Unsigned Short Integer\r" +
"6 = Integer\r" +
"7 = Unsigned Integer\r" +
"8 = Long Integer\r" +
"9 = Unsigned Long Integer\r" +
"10 = Boolean\r" +
"11 = String\r" +
"12 = Array Double\r" +
"13 = Array Integer\r" +
"14 = Array String\r" +
"15 = Array Single\r" +
"16 = Array Byte\r" +
"17 = Array Bool\r" +
"18 = Object Type\r" +
"Element 1 = Scan Rate.\r" +
"Element 2 = Description.\r" +
"Element 3 = Units.\r" +
"Element 4 = Enumated Value.\r" +
"Element 5 = Enumartion Strings, each one separated by semicolon.\r" +
"Returns empty Object Array if the OPC Item is not found or the FENREVEL Service is not reachable.\r" +
"OPCItem is the name of the OPC Server and OPC Item to get the properties from.  The syntax is OPCServer\\OPCItem.\r" +
"ReturnDataType should be set to True to return the Data Type\r" +
"ReturnScanRate should be set to True to return the Scan Rate\r" +
"ReturnDescription should be set to True to return the Description\r" +
"ReturnUnits should be set to True to return the Units\r" +
"ReturnEnumeratedValue should be set to True to return the Is Enemurated Value and the Enumerated Strings\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetOPCItemProperties(string OPCItem, bool ReturnDataType, bool ReturnScanRate, bool ReturnDescription, bool ReturnUnits, bool ReturnEnumeratedValue)
        {
            string strError = "Success";
            // The local service is used, and the error text is discarded.
            return localGetOPCItemProperties(OPCItem, ReturnDataType, ReturnScanRate, ReturnDescription, ReturnUnits, ReturnEnumeratedValue, "localhost", ref strError, "");
        }
        /// <summary>
        /// The GetOPCItemProperties Function returns the values for the properties of the OPC Item specified as an Object Array.
        /// Returns the array of values for the properties specified.
        /// The length of the array returned is always 6.  The values returned within the array depend on if the property attributes are set to be returned.
        /// Element 0 = Data Type.
        /// 0 = Double Float
        /// 1 = Single Float
        /// 2 = Signed Byte
        /// 3 = Unsigned Byte
        /// 4 = Short Integer
        /// 5 = Unsigned Short Integer
        /// 6 = Integer
        /// 7 = Unsigned Integer
        /// 8 = Long Integer
        /// 9 = Unsigned Long Integer
        /// 10 = Boolean
        /// 11 = String
        /// 12 = Array Double
        /// 13 = Array Integer
        /// 14 = Array String
        /// 15 = Array Single
        /// 16 = Array Byte
        /// 17 = Array Bool
        /// 18 = Object Type
        /// Element 1 = Scan Rate.
        /// Element 2 = Description.
        /// Element 3 = Units.
        /// Element 4 = Enumated Value.
        /// Element 5 = Enumartion Strings, each one separated by semicolon.
        /// Returns empty Object Array if the OPC Item is not found or the FENREVEL Service is not reachable.
        /// OPCItem is the name of the OPC Server and OPC Item to get the properties from.  The syntax is OPCServer\OPCItem.
        /// ReturnDataType should be set to True to return the Data Type
        /// ReturnScanRate should be set to True to return the Scan Rate
        /// ReturnDescription should be set to True to return the Description
        /// ReturnUnits should be set to True to return the Units
        /// ReturnEnumeratedValue should be set to True to return the Is Enemurated Value and the Enumerated Strings
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        /// <param name="OPCItem"></param>
        /// <param name="ReturnDataType"></param>
        /// <param name="ReturnScanRate"></param>
        /// <param name="ReturnDescription"></param>
        /// <param name="ReturnUnits"></param>
        /// <param name="ReturnEnumeratedValue"></param>
        /// <param name="NetworkNode"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        [System.ComponentModel.Description("The GetOPCItemProperties Function returns the values for the properties of the OPC Item specified as an Object Array.\r" +
"Returns the array of values for the properties specified.\r" +
"The length of the array returned is always 6.  The values returned within the array depend on if the property attributes are set to be returned.\r" +
"Element 0 = Data Type.\r" +
"0 = Double Float\r" +
"1 = Single Float\r" +
"2 = Signed Byte\r" +
"3 = Unsigned Byte\r" +
"4 = Short Integer\r" +
"5 = Unsigned Short Integer\r" +
"6 = Integer\r" +
"7 = Unsigned Integer\r" +
"8 = Long Integer\r" +
"9 = Unsigned Long Integer\r" +
"10 = Boolean\r" +
"11 = String\r" +
"12 = Array Double\r" +
"13 = Array Integer\r" +
"14 = Array String\r" +
"15 = Array Single\r" +
"16 = Array Byte\r" +
"17 = Array Bool\r" +
"18 = Object Type\r" +
"Element 1 = Scan Rate.\r" +
"Element 2 = Description.\r" +
"Element 3 = Units.\r" +
"Element 4 = Enumated Value.\r" +
"Element 5 = Enumartion Strings, each one separated by semicolon.\r" +
"Returns empty Object Array if the OPC Item is not found or the FENREVEL Service is not reachable.\r" +
"OPCItem is the name of the OPC Server and OPC Item to get the properties from.  The syntax is OPCServer\\OPCItem.\r" +
"ReturnDataType should be set to True to return the Data Type\r" +
"ReturnScanRate should be set to True to return the Scan Rate\r" +
"ReturnDescription should be set to True to return the Description\r" +
"ReturnUnits should be set to True to return the Units\r" +
"ReturnEnumeratedValue should be set to True to return the Is Enemurated Value and the Enumerated Strings\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetOPCItemProperties(string OPCItem, bool ReturnDataType, bool ReturnScanRate, bool ReturnDescription, bool ReturnUnits, bool ReturnEnumeratedValue, string NetworkNode)
        {
            // A blank node falls back to the local service before the call is passed on.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string strError = "Success";
            return localGetOPCItemProperties(OPCItem, ReturnDataType, ReturnScanRate, ReturnDescription, ReturnUnits, ReturnEnumeratedValue, NetworkNode, ref strError, "");
        }
        /// <summary>
        /// The GetOPCItemProperties Function returns the values for the properties of the OPC Item specified as an Object Array.
        /// Returns the array of values for the properties specified.
        /// The length of the array returned is always 6.  The values returned within the array depend on if the property attributes are set to be returned.
        /// Element 0 = Data Type.
        /// 0 = Double Float
        /// 1 = Single Float
        /// 2 = Signed Byte
        /// 3 = Unsigned Byte
        /// 4 = Short Integer
        /// 5 = Unsigned Short Integer
        /// 6 = Integer
        /// 7 = Unsigned Integer
        /// 8 = Long Integer
        /// 9 = Unsigned Long Integer
        /// 10 = Boolean
        /// 11 = String
        /// 12 = Array Double
        /// 13 = Array Integer
        /// 14 = Array String
        /// 15 = Array Single
        /// 16 = Array Byte
        /// 17 = Array Bool
        /// 18 = Object Type
        /// Element 1 = Scan Rate.
        /// Element 2 = Description.
        /// Element 3 = Units.
        /// Element 4 = Enumated Value.
        /// Element 5 = Enumartion Strings, each one separated by semicolon.
        /// Returns empty Object Array if the OPC Item is not found or the FENREVEL Service is not reachable.
        /// OPCItem is the name of the OPC Server and OPC Item to get the properties from.  The syntax is OPCServer\OPCItem.
        /// ReturnDataType should be set to True to return the Data Type
        /// ReturnScanRate should be set to True to return the Scan Rate
        /// ReturnDescription should be set to True to return the Description
        /// ReturnUnits should be set to True to return the Units
        /// ReturnEnumeratedValue should be set to True to return the Is Enemurated Value and the Enumerated Strings
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        /// <param name="OPCItem"></param>
        /// <param name="ReturnDataType"></param>
        /// <param name="ReturnScanRate"></param>
        /// <param name="ReturnDescription"></param>
        /// <param name="ReturnUnits"></param>
        /// <param name="ReturnEnumeratedValue"></param>
        /// <param name="NetworkNode"></param>
        /// <param name="ErrorString"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        [System.ComponentModel.Description("The GetOPCItemProperties Function returns the values for the properties of the OPC Item specified as an Object Array.\r" +
"Returns the array of values for the properties specified.\r" +
"The length of the array returned is always 6.  The values returned within the array depend on if the property attributes are set to be returned.\r" +
"Element 0 = Data Type.\r" +
"0 = Double Float\r" +
"1 = Single Float\r" +
"2 = Signed Byte\r" +
"3 = Unsigned Byte\r" +
"4 = Short Integer\r" +
"5 = Unsigned Short Integer\r" +
"6 = Integer\r" +
"7 = Unsigned Integer\r" +
"8 = Long Integer\r" +
"9 = Unsigned Long Integer\r" +
"10 = Boolean\r" +
"11 = String\r" +
"12 = Array Double\r" +
"13 = Array Integer\r" +
"14 = Array String\r" +
"15 = Array Single\r" +
"16 = Array Byte\r" +
"17 = Array Bool\r" +
"18 = Object Type\r" +
"Element 1 = Scan Rate.\r" +
"Element 2 = Description.\r" +
"Element 3 = Units.\r" +
"Element 4 = Enumated Value.\r" +
"Element 5 = Enumartion Strings, each one separated by semicolon.\r" +
"Returns empty Object Array if the OPC Item is not found or the FENREVEL Service is not reachable.\r" +
"OPCItem is the name of the OPC Server and OPC Item to get the properties from.  The syntax is OPCServer\\OPCItem.\r" +
"ReturnDataType should be set to True to return the Data Type\r" +
"ReturnScanRate should be set to True to return the Scan Rate\r" +
"ReturnDescription should be set to True to return the Description\r" +
"ReturnUnits should be set to True to return the Units\r" +
"ReturnEnumeratedValue should be set to True to return the Is Enemurated Value and the Enumerated Strings\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetOPCItemProperties(string OPCItem, bool ReturnDataType, bool ReturnScanRate, bool ReturnDescription, bool ReturnUnits, bool ReturnEnumeratedValue, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // A blank ErrorString is seeded with "Success" before the call is passed on.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetOPCItemProperties(OPCItem, ReturnDataType, ReturnScanRate, ReturnDescription, ReturnUnits, ReturnEnumeratedValue, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The GetOPCItemProperties Function returns the values for the properties of the OPC Item specified as an Object Array.
        /// Returns the array of values for the properties specified.
        /// The length of the array returned is always 6.  The values returned within the array depend on if the property attributes are set to be returned.
        /// Element 0 = Data Type.
        /// 0 = Double Float
        /// 1 = Single Float
        /// 2 = Signed Byte
        /// 3 = Unsigned Byte
        /// 4 = Short Integer
        /// 5 = Unsigned Short Integer
        /// 6 = Integer
        /// 7 = Unsigned Integer
        /// 8 = Long Integer
        /// 9 = Unsigned Long Integer
        /// 10 = Boolean
        /// 11 = String
        /// 12 = Array Double
        /// 13 = Array Integer
        /// 14 = Array String
        /// 15 = Array Single
        /// 16 = Array Byte
        /// 17 = Array Bool
        /// 18 = Object Type
        /// Element 1 = Scan Rate.
        /// Element 2 = Description.
        /// Element 3 = Units.
        /// Element 4 = Enumated Value.
        /// Element 5 = Enumartion Strings, each one separated by semicolon.
        /// Returns empty Object Array if the OPC Item is not found or the FENREVEL Service is not reachable.
        /// OPCItem is the name of the OPC Server and OPC Item to get the properties from.  The syntax is OPCServer\OPCItem.
        /// ReturnDataType should be set to True to return the Data Type
        /// ReturnScanRate should be set to True to return the Scan Rate
        /// ReturnDescription should be set to True to return the Description
        /// ReturnUnits should be set to True to return the Units
        /// ReturnEnumeratedValue should be set to True to return the Is Enemurated Value and the Enumerated Strings
        /// NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        /// </summary>
        /// <param name="OPCItem"></param>
        /// <param name="ReturnDataType"></param>
        /// <param name="ReturnScanRate"></param>
        /// <param name="ReturnDescription"></param>
        /// <param name="ReturnUnits"></param>
        /// <param name="ReturnEnumeratedValue"></param>
        /// <param name="NetworkNode"></param>
        /// <param name="ErrorString"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        [System.ComponentModel.Description("The GetOPCItemProperties Function returns the values for the properties of the OPC Item specified as an Object Array.\r" +
"Returns the array of values for the properties specified.\r" +
"The length of the array returned is always 6.  The values returned within the array depend on if the property attributes are set to be returned.\r" +
"Element 0 = Data Type.\r" +
"0 = Double Float\r" +
"1 = Single Float\r" +
"2 = Signed Byte\r" +
"3 = Unsigned Byte\r" +
"4 = Short Integer\r" +
"5 = Unsigned Short Integer\r" +
"6 = Integer\r" +
"7 = Unsigned Integer\r" +
"8 = Long Integer\r" +
"9 = Unsigned Long Integer\r" +
"10 = Boolean\r" +
"11 = String\r" +
"12 = Array Double\r" +
"13 = Array Integer\r" +
"14 = Array String\r" +
"15 = Array Single\r" +
"16 = Array Byte\r" +
"17 = Array Bool\r" +
"18 = Object Type\r" +
"Element 1 = Scan Rate.\r" +
"Element 2 = Description.\r" +
"Element 3 = Units.\r" +
"Element 4 = Enumated Value.\r" +
"Element 5 = Enumartion Strings, each one separated by semicolon.\r" +
"Returns empty Object Array if the OPC Item is not found or the FENREVEL Service is not reachable.\r" +
"OPCItem is the name of the OPC Server and OPC Item to get the properties from.  The syntax is OPCServer\\OPCItem.\r" +
"ReturnDataType should be set to True to return the Data Type\r" +
"ReturnScanRate should be set to True to return the Scan Rate\r" +
"ReturnDescription should be set to True to return the Description\r" +
"ReturnUnits should be set to True to return the Units\r" +
"ReturnEnumeratedValue should be set to True to return the Is Enemurated Value and the Enumerated Strings\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetOPCItemProperties(string OPCItem, bool ReturnDataType, bool ReturnScanRate, bool ReturnDescription, bool ReturnUnits, bool ReturnEnumeratedValue, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // The node and error text are normalised in the same way as in the other overloads,
            // and the host name is passed through unchanged.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetOPCItemProperties(OPCItem, ReturnDataType, ReturnScanRate, ReturnDescription, ReturnUnits, ReturnEnumeratedValue, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
    }
}
