/*
 * Sends group requests to a service: list group names, add a group, remove a group and rename a
 * group. Each reply becomes a result plus an ErrorString. Every worker first gets a connection
 * from GetOPCWCF and then reads m_LastWelreZoVersion to choose the wire format: below 128 nothing
 * is sent; from 300, if the connection reports UseProtobuf, a command payload goes inside a
 * FENREVELPacket; otherwise an object array goes through ClassByteConvert to SecureWelreZo. A
 * non-empty RemoteSCADAHostingName switches either format to its routed form. Replies are string
 * arrays that start with "Success" or else carry error text second. On any exception a worker
 * clears the version and drops the node's entry from m_colOPCWCF.
 */
using ProtoBuf;
using System;
using System.IO;
using ComponentModel = System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Returns the group names under ReferenceGroup, in one of three shapes. An empty array
        /// comes back when the version is below 128 or an exception is thrown. Null comes back,
        /// with ErrorString set, when the reply is null or not Success. Otherwise the reply comes
        /// back without its leading status element. Callers of this method must therefore handle
        /// both null and a zero-length array.
        /// </summary>
        private string[] localGetGroupNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The empty array returned on the no-service path and the exception path, so those two
            // cases never give the caller null.
            var Items = new string[0];
            // Stays null unless the reply reports Success, so a failed or missing reply returns
            // null rather than an empty array.
            string[] vResponse = null;

            // The defaulted value also matters after connecting: the same NetworkNode string is
            // the key removed from m_colOPCWCF in the catch block, so that key is never empty.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF opcWCF = null;
            // ErrorString is reset here whatever the caller passed in, and only the failure paths
            // below change it again.
            ErrorString = "Success";

            try
            {
                // The version checks below use m_LastWelreZoVersion as it stands after this
                // call, so the connection must be obtained first.
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // 128 is the lowest version at which any request is sent. Below it the method
                // returns the empty Items array with "Unable to access service".
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] sList = null;

                    // The protobuf path needs both a version of at least 300 and the connection
                    // reporting UseProtobuf. If either test fails, the object-array forms below
                    // are used even against a newer service.
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        using (var ms = new MemoryStream())
                        {
                            // The payload carries only credentials and ReferenceGroup. Its own
                            // Version is fixed at 1, whatever version the service reports.
                            Get_Group_Names cntr = new Get_Group_Names();
                            cntr.Version = 1;
                            // Below version 311 the credentials travel inside the payload in plain
                            // form. From 311, a remote hosting name gets a blank user and a value
                            // computed by ABFunctions from user and password. A local call from
                            // 311 leaves both fields unset, and credentials go only as arguments
                            // to SecureFENREVELProtobuf.
                            if (m_LastWelreZoVersion < 311)
                            {
                                cntr.UserName = theUser();
                                cntr.EncryptedPassword = theEncryptedPassword();
                            }
                            else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                cntr.UserName = "";
                                cntr.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            cntr.ReferenceGroup = ReferenceGroup;

                            // The inner payload is serialized and taken out with ToArray before
                            // the outer packet exists, because the packet carries those bytes as
                            // its data.
                            Serializer.Serialize(ms, cntr);
                            byte[] sb = ms.ToArray();
                            //Now make this the packet's Data
                            using (var stmOP = new MemoryStream())
                            {
                                FENREVELPacket op = new FENREVELPacket();
                                // A remote hosting name makes this a version 2 packet with LDCMode
                                // 1 and LDCHost naming the target. A local call uses version 1 and
                                // leaves both routing fields unset.
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    op.Version = 2;
                                    op.LDCMode = 1;
                                    op.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                {
                                    op.Version = 1;
                                }
                                // The command number tells the receiver what the bytes in
                                // DataAsBytes hold.
                                op.CommandNumber = (Int32)FENREVELPacket.CommandNumbers.OP__Get_Group_Names;
                                op.DataAsBytes = sb;

                                Serializer.Serialize(stmOP, op);
                                byte[] pb = stmOP.ToArray();
                                // The reply bytes are read as a string array in the same
                                // status-first layout as the legacy reply, so one block of reply
                                // handling serves every path. The final argument is true exactly
                                // when a remote hosting name was given, matching the packet
                                // version chosen above.
                                sList = Serializer.Deserialize<string[]>(new MemoryStream(opcWCF.SecureFENREVELProtobuf(pb, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                            }
                        }
                    }
                    else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The routed legacy request is {2, 1, host, "", command name, arguments}.
                        // The arguments start with 1, the user and the encrypted password, then
                        // ReferenceGroup. ClassByteConvert turns the array into bytes, and turns
                        // the reply back into an object that is cast to string[].
                        object[] vList = { 2, 1, RemoteSCADAHostingName, "", "SecureGetGroupNames", new object[] { 1, theUser(), theEncryptedPassword(), ReferenceGroup } };
                        sList = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(vList)));
                    }
                    else
                    {
                        // The local legacy request leaves out the routing prefix: {1, command
                        // name, arguments}, with the same argument array as the routed form.
                        object[] vList = { 1, "SecureGetGroupNames", new object[] { 1, theUser(), theEncryptedPassword(), ReferenceGroup } };
                        sList = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(vList)));
                    }
                    // A null reply counts as a failure with a fixed message. vResponse then stays
                    // null, and null is returned.
                    if (sList == null)
                    {
                        ErrorString = "Error obtaining Group Names";
                    }
                    else
                    {
                        // Only an exact "Success" in the first element counts as success. Any
                        // other first element means the second element holds the service's error
                        // text.
                        if (sList[0] == "Success")
                        {
                            int ndx = 0;
                            // The copy drops the status element. For the reply {"Success", "A",
                            // "B"} the size is 3 - 2 + 1 = 2, and the loop copies indexes 1 and 2
                            // into 0 and 1, giving {"A", "B"}. A reply of just {"Success"} gives
                            // size 0, an empty array.
                            vResponse = new string[sList.GetLength(0) - 2 + 1];
                            for (ndx = 1; ndx <= sList.GetLength(0) - 1; ndx++)
                            {
                                vResponse[ndx - 1] = sList[ndx];
                            }
                        }
                        else
                        {
                            // vResponse is left null here, so the caller receives null together
                            // with this message.
                            ErrorString = sList[1];
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return Items;
                }
                // Reached on success, on a null reply and on a failed reply alike. Only the
                // success case returns a non-null array.
                return vResponse;
            }
            catch (Exception e)
            {
                // Clearing the version and removing this node's entry from m_colOPCWCF keep a
                // later request from reusing this connection or its stale version. Any failure
                // from Remove is ignored, so the error result below is still produced.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The exception message is appended to ErrorString, and the empty Items array is
                // returned rather than null.
                ErrorString = "Error obtaining Group Names, Exception: " + e.Message;
                return Items;
            }
        }

        /// <summary>
        /// Adds Group with an empty ReferenceGroup on localhost and no remote hosting name.
        /// ErrorString is a local here, so the caller sees only the 1, 0 or -1 result.
        /// </summary>
        [ComponentModel.Description("The AddGroup Function adds a Group to the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group already exists or adding the Group failed." +
            "\rGroup is the name of the Group to add." +
            "\rReferenceGroup is a string of the Group path to add the Group to." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddGroup(string Group)
        {
            string ErrorString = "Success";
            return localAddGroup(Group, "", "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Same as the one-argument form but with the caller's ReferenceGroup. The error text is
        /// still discarded.
        /// </summary>
        [ComponentModel.Description("The AddGroup Function adds a Group to the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group already exists or adding the Group failed." +
            "\rGroup is the name of the Group to add." +
            "\rReferenceGroup is a string of the Group path to add the Group to." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddGroup(string Group, string ReferenceGroup)
        {
            string ErrorString = "Success";
            return localAddGroup(Group, ReferenceGroup, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty NetworkNode becomes localhost before delegating. Only the numeric result
        /// is returned.
        /// </summary>
        [ComponentModel.Description("The AddGroup Function adds a Group to the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group already exists or adding the Group failed." +
            "\rGroup is the name of the Group to add." +
            "\rReferenceGroup is a string of the Group path to add the Group to." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddGroup(string Group, string ReferenceGroup, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localAddGroup(Group, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The ref ErrorString gives the error text back to the caller. An empty incoming value is
        /// set to Success first, but localAddGroup overwrites it at entry, so the incoming value
        /// never affects the request.
        /// </summary>
        [ComponentModel.Description("The AddGroup Function adds a Group to the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group already exists or adding the Group failed." +
            "\rGroup is the name of the Group to add." +
            "\rReferenceGroup is a string of the Group path to add the Group to." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddGroup(string Group, string ReferenceGroup, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localAddGroup(Group, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The only AddGroup overload that forwards RemoteSCADAHostingName. A non-empty name routes
        /// the request through that host in either wire format.
        /// </summary>
        [ComponentModel.Description("The AddGroup Function adds a Group to the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group already exists or adding the Group failed." +
            "\rGroup is the name of the Group to add." +
            "\rReferenceGroup is a string of the Group path to add the Group to." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddGroup(string Group, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localAddGroup(Group, ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Sends one add-group request and maps the outcome to a number. It returns -1 when the
        /// version is below 128 or an exception occurs, 1 when the reply's first element is
        /// "Success", and 0 otherwise, including for a null reply. Version gating, credential
        /// placement and packet routing follow the same rules as localGetGroupNames.
        /// </summary>
        private int localAddGroup(string Group, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF opcWCF = null;
            // Set only by a Success reply. Every other path that reaches the final test returns 0.
            bool Result = false;
            ErrorString = "Success";
            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Below version 128 the method returns -1 and nothing is sent to the service.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] sList = null;
                    // Both conditions must hold for the protobuf path. Otherwise one of the
                    // object-array forms below is sent.
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        using (var ms = new MemoryStream())
                        {
                            // The payload carries the new group's Name and the ReferenceGroup it
                            // goes under, along with credentials placed according to the version.
                            Add_Tag_Group cntr = new Add_Tag_Group();
                            cntr.Version = 1;
                            if (m_LastWelreZoVersion < 311)
                            {
                                cntr.UserName = theUser();
                                cntr.EncryptedPassword = theEncryptedPassword();
                            }
                            else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                cntr.UserName = "";
                                cntr.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            cntr.Name = Group;
                            cntr.ReferenceGroup = ReferenceGroup;

                            Serializer.Serialize(ms, cntr);
                            byte[] sb = ms.ToArray();
                            //Now make this the packet's Data
                            using (var stmOP = new MemoryStream())
                            {
                                FENREVELPacket op = new FENREVELPacket();
                                // The remote hosting name decides both the packet version and the
                                // routing flag passed to SecureFENREVELProtobuf, so the two must
                                // agree.
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    op.Version = 2;
                                    op.LDCMode = 1;
                                    op.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                {
                                    op.Version = 1;
                                }
                                // The payload shape alone does not mark this as an add, because
                                // the remove path sends the same Add_Tag_Group type. This command
                                // number is what separates the two requests.
                                op.CommandNumber = (Int32)FENREVELPacket.CommandNumbers.OP__Add_Group;
                                op.DataAsBytes = sb;

                                Serializer.Serialize(stmOP, op);
                                byte[] pb = stmOP.ToArray();
                                // The reply is read as a string array with the same layout as the
                                // legacy reply, so one status check below serves both paths.
                                sList = Serializer.Deserialize<string[]>(new MemoryStream(opcWCF.SecureFENREVELProtobuf(pb, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                            }
                        }
                    }
                    else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Routed legacy request: {2, 1, host, "", "SecureAddGroup", {1, user,
                        // encrypted password, Group, ReferenceGroup}}. The group name comes before
                        // the reference path in the argument order.
                        object[] vList = { 2, 1, RemoteSCADAHostingName, "", "SecureAddGroup", new object[] { 1, theUser(), theEncryptedPassword(), Group, ReferenceGroup } };
                        sList = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(vList)));
                    }
                    else
                    {
                        // Local legacy request without the routing prefix. The argument order
                        // matches the routed form.
                        object[] vList = { 1, "SecureAddGroup", new object[] { 1, theUser(), theEncryptedPassword(), Group, ReferenceGroup } };
                        sList = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(vList)));
                    }
                    // A null reply sets a message and leaves Result false, so the method returns
                    // 0, not -1.
                    if (sList == null)
                    {
                        ErrorString = "Could not add tag.";
                    }
                    else
                    {
                        if (sList[0] == "Success")
                        {
                            Result = true;
                        }
                        else
                        {
                            // If the reply has no second element, reading it throws. The catch
                            // below then handles it and the method returns -1.
                            ErrorString = sList[1];
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    // -1 is shared with the exception path, so the number alone does not tell an
                    // old service from a failed call. ErrorString does.
                    return -1;
                }
                if (Result)
                {
                    return 1;
                }
                else
                {
                    return 0;
                }
            }
            catch (Exception)
            {
                // Any exception clears the version, drops this node's cached connection, ignores
                // any failure from Remove, and reports -1. ErrorString is not changed here, so it
                // keeps whatever value it had when the exception was thrown.
                m_LastWelreZoVersion = 0;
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
        /// Removes Group with an empty ReferenceGroup on localhost. The error text stays local, so
        /// only the numeric result reaches the caller.
        /// </summary>
        [ComponentModel.Description("The RemoveGroup Function removes a Group from the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group does not exist or removing the Group failed." +
            "\rGroup is the name of the Group to remove." +
            "\rReferenceGroup is a string of the Group path to remove the Group from." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveGroup(string Group)
        {
            string ErrorString = "Success";
            return localRemoveGroup(Group, "", "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Uses the caller's ReferenceGroup, still on localhost, and still returns no error text.
        /// </summary>
        [ComponentModel.Description("The RemoveGroup Function removes a Group from the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group does not exist or removing the Group failed." +
            "\rGroup is the name of the Group to remove." +
            "\rReferenceGroup is a string of the Group path to remove the Group from." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveGroup(string Group, string ReferenceGroup)
        {
            string ErrorString = "Success";
            return localRemoveGroup(Group, ReferenceGroup, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty NetworkNode falls back to localhost before delegating.
        /// </summary>
        [ComponentModel.Description("The RemoveGroup Function removes a Group from the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group does not exist or removing the Group failed." +
            "\rGroup is the name of the Group to remove." +
            "\rReferenceGroup is a string of the Group path to remove the Group from." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveGroup(string Group, string ReferenceGroup, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localRemoveGroup(Group, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The incoming ErrorString is only given a default. localRemoveGroup resets it to Success
        /// at entry and sets it again on failure.
        /// </summary>
        [ComponentModel.Description("The RemoveGroup Function removes a Group from the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group does not exist or removing the Group failed." +
            "\rGroup is the name of the Group to remove." +
            "\rReferenceGroup is a string of the Group path to remove the Group from." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveGroup(string Group, string ReferenceGroup, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRemoveGroup(Group, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The only RemoveGroup overload that forwards a RemoteSCADAHostingName.
        /// </summary>
        [ComponentModel.Description("The RemoveGroup Function removes a Group from the existing Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Group does not exist or removing the Group failed." +
            "\rGroup is the name of the Group to remove." +
            "\rReferenceGroup is a string of the Group path to remove the Group from." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveGroup(string Group, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRemoveGroup(Group, ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Same control flow and result codes as localAddGroup. It returns -1 for a version below
        /// 128 or an exception, 1 for a Success reply, and 0 for a null or failed reply.
        /// </summary>
        private int localRemoveGroup(string Group, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF opcWCF = null;
            bool Result = false;
            ErrorString = "Success";
            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] sList = null;
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        using (var ms = new MemoryStream())
                        {
                            // Reuses the Add_Tag_Group message for its Name and ReferenceGroup
                            // fields. The command number set further down is what distinguishes
                            // this request.
                            Add_Tag_Group cntr = new Add_Tag_Group();
                            cntr.Version = 1;
                            if (m_LastWelreZoVersion < 311)
                            {
                                cntr.UserName = theUser();
                                cntr.EncryptedPassword = theEncryptedPassword();
                            }
                            else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                cntr.UserName = "";
                                cntr.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            cntr.Name = Group;
                            cntr.ReferenceGroup = ReferenceGroup;

                            Serializer.Serialize(ms, cntr);
                            byte[] sb = ms.ToArray();
                            //Now make this the packet's Data
                            using (var stmOP = new MemoryStream())
                            {
                                FENREVELPacket op = new FENREVELPacket();
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    op.Version = 2;
                                    op.LDCMode = 1;
                                    op.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                {
                                    op.Version = 1;
                                }
                                // With the payload type shared with the add request, this command
                                // number is the only difference between the two protobuf requests.
                                op.CommandNumber = (Int32)FENREVELPacket.CommandNumbers.OP__Remove_Group;
                                op.DataAsBytes = sb;

                                Serializer.Serialize(stmOP, op);
                                byte[] pb = stmOP.ToArray();
                                // The routing flag is true exactly when a remote hosting name was
                                // given, matching the packet version chosen above.
                                sList = Serializer.Deserialize<string[]>(new MemoryStream(opcWCF.SecureFENREVELProtobuf(pb, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                            }
                        }
                    }
                    else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Routed legacy form with "SecureRemoveGroup". The arguments are {1, user,
                        // encrypted password, Group, ReferenceGroup}, in the same order as the add
                        // request.
                        object[] vList = { 2, 1, RemoteSCADAHostingName, "", "SecureRemoveGroup", new object[] { 1, theUser(), theEncryptedPassword(), Group, ReferenceGroup } };
                        sList = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(vList)));
                    }
                    else
                    {
                        // Local legacy form without the routing prefix, with the same argument
                        // order.
                        object[] vList = { 1, "SecureRemoveGroup", new object[] { 1, theUser(), theEncryptedPassword(), Group, ReferenceGroup } };
                        sList = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(vList)));
                    }
                    // A null reply returns 0 with a fixed message, as in the add path.
                    if (sList == null)
                    {
                        ErrorString = "Error removing group";
                    }
                    else
                    {
                        if (sList[0] == "Success")
                        {
                            Result = true;
                        }
                        else
                        {
                            // A reply with no second element throws here, and the catch below
                            // turns that into -1.
                            ErrorString = sList[1];
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }
                if (Result)
                {
                    return 1;
                }
                else
                {
                    return 0;
                }
            }
            catch (Exception)
            {
                // Clears the version and drops the cached connection for this node, so later calls
                // do not reuse them, then reports -1.
                m_LastWelreZoVersion = 0;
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
        /// Renames within an empty ReferenceGroup on localhost. The error text is discarded,
        /// leaving only the numeric result.
        /// </summary>
        [ComponentModel.Description("The RenameGroup Function renames an existing Group in the Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Old Group does not exist, the New Group already exists, or renaming the Group failed." +
            "\rOldGroup is the name of the existing Group to rename." +
            "\rNewGroup is the name to change the Group to." +
            "\rReferenceGroup is a string of the Group path to rename the Group in." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RenameGroup(string OldGroupName, string NewGroupName)
        {
            string ErrorString = "Success";
            return localRenameGroup(OldGroupName, NewGroupName, "", "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Uses the caller's ReferenceGroup, still on localhost with no error text returned.
        /// </summary>
        [ComponentModel.Description("The RenameGroup Function renames an existing Group in the Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Old Group does not exist, the New Group already exists, or renaming the Group failed." +
            "\rOldGroup is the name of the existing Group to rename." +
            "\rNewGroup is the name to change the Group to." +
            "\rReferenceGroup is a string of the Group path to rename the Group in." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RenameGroup(string OldGroupName, string NewGroupName, string ReferenceGroup)
        {
            string ErrorString = "Success";
            return localRenameGroup(OldGroupName, NewGroupName, ReferenceGroup, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty NetworkNode falls back to localhost before delegating.
        /// </summary>
        [ComponentModel.Description("The RenameGroup Function renames an existing Group in the Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Old Group does not exist, the New Group already exists, or renaming the Group failed." +
            "\rOldGroup is the name of the existing Group to rename." +
            "\rNewGroup is the name to change the Group to." +
            "\rReferenceGroup is a string of the Group path to rename the Group in." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RenameGroup(string OldGroupName, string NewGroupName, string ReferenceGroup, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localRenameGroup(OldGroupName, NewGroupName, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The incoming ErrorString is only given a default. localRenameGroup resets it at entry
        /// and sets it again on failure.
        /// </summary>
        [ComponentModel.Description("The RenameGroup Function renames an existing Group in the Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Old Group does not exist, the New Group already exists, or renaming the Group failed." +
            "\rOldGroup is the name of the existing Group to rename." +
            "\rNewGroup is the name to change the Group to." +
            "\rReferenceGroup is a string of the Group path to rename the Group in." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RenameGroup(string OldGroupName, string NewGroupName, string ReferenceGroup, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRenameGroup(OldGroupName, NewGroupName, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The only RenameGroup overload that forwards a RemoteSCADAHostingName.
        /// </summary>
        [ComponentModel.Description("The RenameGroup Function renames an existing Group in the Tag configuration." +
            "\rReturns -1 if service is not reachable." +
            "\rReturns 1 if successful." +
            "\rReturns 0 if the Old Group does not exist, the New Group already exists, or renaming the Group failed." +
            "\rOldGroup is the name of the existing Group to rename." +
            "\rNewGroup is the name to change the Group to." +
            "\rReferenceGroup is a string of the Group path to rename the Group in." +
            "\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\rErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RenameGroup(string OldGroupName, string NewGroupName, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRenameGroup(OldGroupName, NewGroupName, ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Sends one rename request. The result codes match localAddGroup: -1 for a version below
        /// 128 or an exception, 1 for a Success reply, and 0 for a null or failed reply.
        /// </summary>
        private int localRenameGroup(string OldGroupName, string NewGroupName, string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF opcWCF = null;
            bool Result = false;
            ErrorString = "Success";
            try
            {
                opcWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] sList = null;
                    if (m_LastWelreZoVersion >= 300 && opcWCF.UseProtobuf())
                    {
                        using (var ms = new MemoryStream())
                        {
                            // The payload holds both the old and new names and the ReferenceGroup
                            // they sit under. Credentials are placed by version as in the other
                            // workers.
                            Rename_Tag_Group cntr = new Rename_Tag_Group();
                            cntr.Version = 1;
                            if (m_LastWelreZoVersion < 311)
                            {
                                cntr.UserName = theUser();
                                cntr.EncryptedPassword = theEncryptedPassword();
                            }
                            else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                cntr.UserName = "";
                                cntr.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            cntr.OldGroupName = OldGroupName;
                            cntr.NewGroupName = NewGroupName;
                            cntr.ReferenceGroup = ReferenceGroup;

                            Serializer.Serialize(ms, cntr);
                            byte[] sb = ms.ToArray();
                            //Now make this the packet's Data
                            using (var stmOP = new MemoryStream())
                            {
                                FENREVELPacket op = new FENREVELPacket();
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    op.Version = 2;
                                    op.LDCMode = 1;
                                    op.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                {
                                    op.Version = 1;
                                }
                                // OP__Rename_Group tells the receiver that the data bytes are a
                                // Rename_Tag_Group.
                                op.CommandNumber = (Int32)FENREVELPacket.CommandNumbers.OP__Rename_Group;
                                op.DataAsBytes = sb;

                                Serializer.Serialize(stmOP, op);
                                byte[] pb = stmOP.ToArray();
                                // Read as a status-first string array so the shared reply check
                                // below applies.
                                sList = Serializer.Deserialize<string[]>(new MemoryStream(opcWCF.SecureFENREVELProtobuf(pb, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                            }
                        }
                    }
                    else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Routed legacy arguments are {1, user, encrypted password, OldGroupName,
                        // NewGroupName, ReferenceGroup}. The old name must come before the new
                        // one.
                        object[] vList = { 2, 1, RemoteSCADAHostingName, "", "SecureRenameGroup", new object[] { 1, theUser(), theEncryptedPassword(), OldGroupName, NewGroupName, ReferenceGroup } };
                        sList = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(vList)));
                    }
                    else
                    {
                        // Local legacy form without the routing prefix, with the same argument
                        // order.
                        object[] vList = { 1, "SecureRenameGroup", new object[] { 1, theUser(), theEncryptedPassword(), OldGroupName, NewGroupName, ReferenceGroup } };
                        sList = (string[])ClassByteConvert.FromByte(opcWCF.SecureWelreZo(ClassByteConvert.ToByte(vList)));
                    }
                    // A null reply returns 0 with a fixed message.
                    if (sList == null)
                    {
                        ErrorString = "Error renaming Group";
                    }
                    else
                    {
                        if (sList[0] == "Success")
                        {
                            Result = true;
                        }
                        else
                        {
                            // A reply with no second element throws here, and the catch below
                            // returns -1.
                            ErrorString = sList[1];
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }
                if (Result)
                {
                    return 1;
                }
                else
                {
                    return 0;
                }
            }
            catch (Exception)
            {
                // Clears the version and the cached connection for this node, ignores any failure
                // from Remove, and reports -1.
                m_LastWelreZoVersion = 0;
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
        /// Lists alarm groups on localhost through localGetAllAlarmGroups, with no remote hosting
        /// name. The caller gets only the array, never the error text.
        /// </summary>
        [ComponentModel.Description("The GetAllAlarmGroups Function returns a list of Alarm Groups in the current Tag Configuration." +
            "\r\nReturns Empty String Array if service is not reachable." +
            "\r\nNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r\nErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAllAlarmGroups()
        {
            string ErrorString = "Success";
            return localGetAllAlarmGroups("localhost", ref ErrorString, "");
        }
        /// <summary>
        /// A null or empty NetworkNode falls back to localhost before delegating.
        /// </summary>
        [ComponentModel.Description("The GetAllAlarmGroups Function returns a list of Alarm Groups in the current Tag Configuration." +
            "\r\nReturns Empty String Array if service is not reachable." +
            "\r\nNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r\nErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAllAlarmGroups(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localGetAllAlarmGroups(NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Gives the error text back through the ref parameter. An empty incoming value is replaced
        /// with Success before delegating.
        /// </summary>
        [ComponentModel.Description("The GetAllAlarmGroups Function returns a list of Alarm Groups in the current Tag Configuration." +
            "\r\nReturns Empty String Array if service is not reachable." +
            "\r\nNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." +
            "\r\nErrorString will be set to Success when function is successful and an error message when in error." +
            "\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetAllAlarmGroups(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetAllAlarmGroups(NetworkNode, ref ErrorString, "");
        }

    }
}
