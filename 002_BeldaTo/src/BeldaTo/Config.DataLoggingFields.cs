/*
 * Adds columns to an existing wide-table data logging group, one field or several at once, and
 * adds tag-to-alias mappings to a narrow-table group, on a service reached by network node and
 * optionally through a remote hosting name. The public overloads only fill in defaults, turning an
 * empty node into "localhost", and then call a private worker. Each worker gets a connection from
 * GetOPCWCF and reads the shared m_LastWelreZoVersion field that this call is expected to refresh.
 * From that version it refuses the request, sends a protobuf packet, or sends a legacy serialized
 * object array through SecureWelreZo. A reply whose first element is "Success" gives 1 and any
 * other reply gives 0. Unsupported versions, version zero and exceptions give -1; an exception
 * also zeroes the version and drops the cached connection for the node.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Security;
using System.Security.Cryptography;
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BeldaTo
{
	public partial class Config
	{
        /// <summary>
        /// Single-field overload for a local or directly addressed node; it passes an empty remote
        /// hosting name, so the worker builds the non-remote packet or array forms.
        /// </summary>
        [Description("The AddDataLoggingField Function adds just one field to an existing Data Logging Group specified that is a wide table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "FieldName is the field name to add to the logging group.\r" +
            "TagName is the tag name to assign to the field.\r" +
            "DataType is a string of the field data type.\r" +
            "StringLength is the length of the string field if the data type is a string.\r" +
            "Group is a String of the Data Logging Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingField(String FieldName, String TagName, String DataType, Int32 StringLength, String Group, String NetworkNode, ref String ErrorString)
        {
            //Add one field to a Data Logging Wide table Group.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            // This default is only cosmetic, because localAddDataLoggingField overwrites
            // ErrorString with "Success" before it contacts the service anyway. Callers therefore
            // see "Success" unless an error path writes a message.
            if (String.IsNullOrEmpty(ErrorString))
            { ErrorString = "Success"; }
            // The empty string as the last argument selects the local routing in the worker:
            // packet Version 1, or the three-element legacy array.
            return localAddDataLoggingField(FieldName, TagName, DataType, StringLength, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full single-field overload. A non-empty RemoteSCADAHostingName makes the worker wrap the
        /// request for that remote host instead of sending it directly to NetworkNode.
        /// </summary>
        [Description("The AddDataLoggingField Function adds just one field to an existing Data Logging Group specified that is a wide table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "FieldName is the field name to add to the logging group.\r" +
            "TagName is the tag name to assign to the field.\r" +
            "DataType is a string of the field data type.\r" +
            "StringLength is the length of the string field if the data type is a string.\r" +
            "Group is a String of the Data Logging Group desired.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingField(String FieldName, String TagName, String DataType, Int32 StringLength, String Group, String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            //Add one field to a Data Logging Wide table Group.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            if (String.IsNullOrEmpty(ErrorString))
            { ErrorString = "Success"; }
            // The return value comes straight from the worker: 1 on success, 0 on a rejected or
            // null reply, and -1 when the service is unreachable, too old, or an exception occurs.
            return localAddDataLoggingField(FieldName, TagName, DataType, StringLength, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Worker for one wide-table field, shared by both public overloads. It needs version 183
        /// or newer; below that the request is refused without being sent. The outcome is returned
        /// as an int code and ErrorString is set as a side effect.
        /// </summary>
        private int localAddDataLoggingField(String FieldName, String TagName, String DataType, Int32 StringLength, String Group, String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            // Repeated here so the worker still connects to localhost if it is ever called
            // directly with an empty node.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            //Add one field to a Data Logging Wide table Group.
            String[] returnString = null;
            // Legacy argument block with eight slots. Slot 0 is a constant 1, slots 1 and 2 hold
            // the credentials, and slots 3 to 7 hold the field definition in the order the legacy
            // call is built with. It is built before the version is known and goes unused on the
            // protobuf path.
            object[] SecureAddDataLoggingFieldParms = new object[8];
            SecureAddDataLoggingFieldParms[0] = 1;
            // theUser and theEncryptedPassword are read here and again later on the protobuf path,
            // so both reads happen during one call.
            SecureAddDataLoggingFieldParms[1] = theUser();
            SecureAddDataLoggingFieldParms[2] = theEncryptedPassword();
            SecureAddDataLoggingFieldParms[3] = FieldName;
            SecureAddDataLoggingFieldParms[4] = TagName;
            SecureAddDataLoggingFieldParms[5] = DataType;
            SecureAddDataLoggingFieldParms[6] = StringLength;
            SecureAddDataLoggingFieldParms[7] = Group;
            // Kept outside the try so the catch block could see it, although the catch cleans up
            // by node name instead.
            IOPCWCF NewOPCWCF = null;

            // Reset before any early return. An error message from an earlier call cannot leak
            // into this call's result.
            ErrorString = "Success";

            try
            {
                // This call both returns the connection and updates m_LastWelreZoVersion, so the
                // version checks below must come after it. If it throws, the catch returns -1 and
                // forgets the node.
                NewOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The server version is read after GetOPCWCF, which is expected to refresh
                // m_LastWelreZoVersion for this node. 183 and up can add a single field, 1 to
                // 182 is reported as unsupported, and 0 is reported as unreachable.
                if (m_LastWelreZoVersion >= 183)
                {
                    // Protobuf needs both a server version of 300 or more and the connection's own
                    // agreement through UseProtobuf. For example, version 250 still takes the
                    // legacy branch below.
                    if (m_LastWelreZoVersion >= 300 && NewOPCWCF.UseProtobuf())
                    {
                        // The stream holds only the inner message. The outer FENREVELPacket is
                        // serialized into a second stream further down.
                        MemoryStream msObject = new MemoryStream();
                        Add_DBField MsgObject = new Add_DBField();
                        MsgObject.Version = 1;
                        // Servers older than 311 expect the credentials inside the message itself.
                        // For example, version 305 gets the plain user and the encrypted password
                        // here.
                        if (m_LastWelreZoVersion < 311)
                        {
                            MsgObject.UserName = theUser();
                            MsgObject.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // From 311 on, a remote request sends an empty user name and puts a
                            // value computed from user and password into the password slot. A
                            // local request on 311 or newer leaves both members at their defaults
                            // and relies on the credentials passed to SecureFENREVELProtobuf.
                            MsgObject.UserName = "";
                            MsgObject.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        MsgObject.FieldName = FieldName;
                        MsgObject.TagName = TagName;
                        MsgObject.DataType = DataType;
                        MsgObject.StringLength = StringLength;
                        MsgObject.GroupName = Group;

                        // The inner message is serialized first because its bytes become the
                        // DataAsBytes payload of the outer packet.
                        ProtoBuf.Serializer.Serialize<Add_DBField>(msObject, MsgObject);
                        byte[] messageParms = msObject.ToArray();

                        //Create the packet for sending to the server.
                        MemoryStream PacketWithParmsmsObject = new MemoryStream();
                        // The envelope carries routing and the command number. The per-command
                        // data travels as opaque bytes inside it.
                        FENREVELPacket FENREVELPacket = new FENREVELPacket();
                        // Remote routing uses packet Version 2 together with LDCMode 1 and the
                        // target host. For example, a call with RemoteSCADAHostingName set sends
                        // Version 2, while an empty name sends Version 1 with no host.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacket.Version = 2;
                            FENREVELPacket.LDCMode = 1;
                            FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPacket.Version = 1;
                        }
                        // This command number is what tells the service to treat the payload as an
                        // Add_DBField. The other workers in this partial class use 160 and 161 for
                        // their own message types.
                        FENREVELPacket.CommandNumber = 159;
                        FENREVELPacket.DataAsBytes = messageParms;

                        // The outer packet is sent with the credentials passed separately. The
                        // last argument tells SecureFENREVELProtobuf whether the request goes to a
                        // remote host, and the reply bytes are read back as a string array.
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(PacketWithParmsmsObject, FENREVELPacket);
                        byte[] PacketWithParms = PacketWithParmsmsObject.ToArray();
                        //Execute the command
                        returnString = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(NewOPCWCF.SecureFENREVELProtobuf(PacketWithParms, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        // This is the legacy path, for servers from 183 up to 299 or connections
                        // that do not use protobuf. The command is identified by its function name
                        // string instead of a number.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Remote legacy layout has six elements: 2 and 1 mirror the packet
                            // Version and LDCMode values, then come the host, an empty string, the
                            // function name and the argument block.
                            object[] sendParms = new object[6];
                            sendParms[0] = 2;
                            sendParms[1] = 1;
                            sendParms[2] = RemoteSCADAHostingName;
                            sendParms[3] = "";
                            sendParms[4] = "SecureAddDataLoggingField";
                            sendParms[5] = SecureAddDataLoggingFieldParms;
                            returnString = (String[])ClassByteConvert.FromByte(NewOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(sendParms)));
                        }
                        else
                        {
                            // Local legacy layout has three elements: 1, the function name and the
                            // argument block.
                            object[] sendParms = new object[3];
                            sendParms[0] = 1;
                            sendParms[1] = "SecureAddDataLoggingField";
                            sendParms[2] = SecureAddDataLoggingFieldParms;
                            // If the deserialized reply is not a string array, the cast throws.
                            // The catch then reports it as -1 and drops the connection.
                            returnString = (String[])ClassByteConvert.FromByte(NewOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(sendParms)));
                        }
                    }
                    // A null reply counts as a failed update. It returns 0 at the end of the
                    // block, not -1.
                    if (returnString == null)
                    {
                        ErrorString = "Error updating Data Logging Group Parmeter";
                    }
                    else
                    {
                        // Only an exact "Success" in the first element counts as success. If the
                        // reply array is empty, indexing it throws and the catch turns that into
                        // -1.
                        if (returnString[0] == "Success")
                        { return 1; }
                        else
                        {
                            // The second element is expected to carry the server's message. A
                            // one-element non-success reply throws here and ends in the catch with
                            // -1.
                            ErrorString = returnString[1];
                        }
                    }
                }
                else if (m_LastWelreZoVersion >= 1)
                {
                    // This branch covers versions 1 to 182. It shares -1 with the unreachable
                    // case, so only ErrorString tells the two apart.
                    ErrorString = "This version of FENREVEL Service does not support incremental adding data logging fields.";
                    return -1;
                }
                else//If version is zero then we could not find the wcf service.
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }

                // Reached only after a null or non-success reply. Success has already returned 1
                // and every other branch has returned -1.
                return 0;
            }
            catch (Exception e)
            {
                // Zeroing the shared version means a later check sees the service as unreachable
                // until GetOPCWCF refreshes the version again.
                m_LastWelreZoVersion = 0;
                try
                {
                    // Removing the cached connection for this node makes the next call build a
                    // fresh one. The cache is keyed by NetworkNode even when a remote hosting name
                    // was used, and any failure of Remove is ignored so the error message below is
                    // still returned.
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                { }
                // The exception text is appended after a fixed prefix, so callers can match on the
                // prefix.
                ErrorString = "Error updating Data Logging Group Parmeter\r\nException: " + e.Message;
                return -1;
            }
        }


        /// <summary>
        /// Shortest multi-field overload, always aimed at localhost with no remote host. The four
        /// arrays are forwarded as given; they are not compared for length or null in this method.
        /// </summary>
        [Description("The AddDataLoggingFields Function adds multiple fields to an existing Data Logging Group specified that is a wide table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "FieldNames is a string array of the field names to add to the logging group.\r" +
            "TagNames is a string array the tag names to assign to each field.\r" +
            "DataTypes is a string array of the field data types.\r" +
            "StringLengths is an integer array of the length of the string field if the data type is a string.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingFields(String[] FieldNames, String[] TagNames, String[] DataTypes, Int32[] StringLengths, String Group)
        {
            //Add multiple fields to a Data Logging Wide table Group.
            String ErrorString = "Success";
            // ErrorString here is a local variable, so the caller gets only the numeric code from
            // this overload.
            return localAddDataLoggingFields(FieldNames, TagNames, DataTypes, StringLengths, Group, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Same as the five-argument form, but the node can be chosen. An empty or null node still
        /// falls back to localhost.
        /// </summary>
        [Description("The AddDataLoggingFields Function adds multiple fields to an existing Data Logging Group specified that is a wide table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "FieldNames is a string array of the field names to add to the logging group.\r" +
            "TagNames is a string array the tag names to assign to each field.\r" +
            "DataTypes is a string array of the field data types.\r" +
            "StringLengths is an integer array of the length of the string field if the data type is a string.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingFields(String[] FieldNames, String[] TagNames, String[] DataTypes, Int32[] StringLengths, String Group, String NetworkNode)
        {
            //Add multiple fields to a Data Logging Wide table Group.
            String ErrorString = "Success";
            // Normalized before the call so an empty node reaches the worker already as
            // "localhost".
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            return localAddDataLoggingFields(FieldNames, TagNames, DataTypes, StringLengths, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Overload that also returns the error text through ErrorString; remote routing is not
        /// available from it.
        /// </summary>
        [Description("The AddDataLoggingFields Function adds multiple fields to an existing Data Logging Group specified that is a wide table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "FieldNames is a string array of the field names to add to the logging group.\r" +
            "TagNames is a string array the tag names to assign to each field.\r" +
            "DataTypes is a string array of the field data types.\r" +
            "StringLengths is an integer array of the length of the string field if the data type is a string.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingFields(String[] FieldNames, String[] TagNames, String[] DataTypes, Int32[] StringLengths, String Group, String NetworkNode, ref String ErrorString)
        {
            //Add multiple fields to a Data Logging Wide table Group.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            // The worker overwrites ErrorString at its start, so this default only matters if the
            // worker is bypassed.
            if (String.IsNullOrEmpty(ErrorString))
            { ErrorString = "Success"; }
            return localAddDataLoggingFields(FieldNames, TagNames, DataTypes, StringLengths, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full multi-field overload. A non-empty RemoteSCADAHostingName routes the whole batch to
        /// that remote host in one request.
        /// </summary>
        [Description("The AddDataLoggingFields Function adds multiple fields to an existing Data Logging Group specified that is a wide table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "FieldNames is a string array of the field names to add to the logging group.\r" +
            "TagNames is a string array the tag names to assign to each field.\r" +
            "DataTypes is a string array of the field data types.\r" +
            "StringLengths is an integer array of the length of the string field if the data type is a string.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingFields(String[] FieldNames, String[] TagNames, String[] DataTypes, Int32[] StringLengths, String Group, String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            //Add multiple fields to a Data Logging Wide table Group.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            if (String.IsNullOrEmpty(ErrorString))
            { ErrorString = "Success"; }
            return localAddDataLoggingFields(FieldNames, TagNames, DataTypes, StringLengths, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Worker for adding several wide-table fields in one request. It follows the same steps as
        /// the single-field worker but needs version 277 or newer and sends the arrays whole. For
        /// example, version 250 is enough for a single field but is refused here with -1.
        /// </summary>
        private int localAddDataLoggingFields(String[] FieldNames, String[] TagNames, String[] DataTypes, Int32[] StringLengths, String Group, String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            //Add multiple fields to a Data Logging Wide table Group.
            String[] returnString = null;
            // The legacy argument block has the same eight-slot shape as the single-field one, but
            // slots 3 to 6 hold the arrays themselves.
            object[] SecureAddDataLoggingFieldsParms = new object[8];
            SecureAddDataLoggingFieldsParms[0] = 1;
            SecureAddDataLoggingFieldsParms[1] = theUser();
            SecureAddDataLoggingFieldsParms[2] = theEncryptedPassword();
            SecureAddDataLoggingFieldsParms[3] = FieldNames;
            SecureAddDataLoggingFieldsParms[4] = TagNames;
            SecureAddDataLoggingFieldsParms[5] = DataTypes;
            SecureAddDataLoggingFieldsParms[6] = StringLengths;
            SecureAddDataLoggingFieldsParms[7] = Group;
            IOPCWCF NewOPCWCF = null;

            // Reset up front so an early -1 carries this call's message and not an earlier one.
            ErrorString = "Success";

            try
            {
                // Must run before the version test because it refreshes m_LastWelreZoVersion; a
                // throw here is caught below and returns -1.
                NewOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The threshold is 277 here, higher than the 183 used by the single-field worker.
                // Versions 1 to 276 get the unsupported message.
                if (m_LastWelreZoVersion >= 277)
                {
                    // Versions 277 to 299, or a connection that declines protobuf, fall through to
                    // the legacy array path.
                    if (m_LastWelreZoVersion >= 300 && NewOPCWCF.UseProtobuf())
                    {
                        MemoryStream msObject = new MemoryStream();
                        Add_DBFields MsgObject = new Add_DBFields();
                        MsgObject.Version = 1;
                        // Below 311 the plain credentials go inside Add_DBFields. From 311 on they
                        // go there only in the remote case, as an empty user and a computed
                        // password value.
                        if (m_LastWelreZoVersion < 311)
                        {
                            MsgObject.UserName = theUser();
                            MsgObject.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            MsgObject.UserName = "";
                            MsgObject.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The arrays are stored as references in the message and serialized as
                        // they are, so their lengths and order reach the service unchanged.
                        MsgObject.FieldNames = FieldNames;
                        MsgObject.TagNames = TagNames;
                        MsgObject.DataTypes = DataTypes;
                        MsgObject.StringLengths = StringLengths;
                        MsgObject.GroupName = Group;
                        ProtoBuf.Serializer.Serialize<Add_DBFields>(msObject, MsgObject);
                        byte[] messageParms = msObject.ToArray();

                        //Create the packet for sending to the server.
                        MemoryStream PacketWithParmsmsObject = new MemoryStream();
                        // The envelope is built the same way as in the single-field worker; only
                        // the command number and the payload type differ.
                        FENREVELPacket FENREVELPacket = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacket.Version = 2;
                            FENREVELPacket.LDCMode = 1;
                            FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPacket.Version = 1;
                        }
                        // Command number 160 marks the payload as Add_DBFields, separate from 159
                        // for one field and 161 for one alias.
                        FENREVELPacket.CommandNumber = 160;
                        FENREVELPacket.DataAsBytes = messageParms;

                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(PacketWithParmsmsObject, FENREVELPacket);
                        byte[] PacketWithParms = PacketWithParmsmsObject.ToArray();
                        //Execute the command
                        returnString = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(NewOPCWCF.SecureFENREVELProtobuf(PacketWithParms, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        // Legacy routing picks the six-element remote layout or the three-element
                        // local layout, the same as the single-field worker but with the plural
                        // function name.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            object[] sendParms = new object[6];
                            sendParms[0] = 2;
                            sendParms[1] = 1;
                            sendParms[2] = RemoteSCADAHostingName;
                            sendParms[3] = "";
                            sendParms[4] = "SecureAddDataLoggingFields";
                            sendParms[5] = SecureAddDataLoggingFieldsParms;
                            returnString = (String[])ClassByteConvert.FromByte(NewOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(sendParms)));
                        }
                        else
                        {
                            // Local legacy call: a leading 1, the function name, then the
                            // eight-slot argument block.
                            object[] sendParms = new object[3];
                            sendParms[0] = 1;
                            sendParms[1] = "SecureAddDataLoggingFields";
                            sendParms[2] = SecureAddDataLoggingFieldsParms;
                            returnString = (String[])ClassByteConvert.FromByte(NewOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(sendParms)));
                        }
                    }
                    // A null reply gives 0 with a generic message, not -1.
                    if (returnString == null)
                    {
                        ErrorString = "Error adding Data Logging Group Fields";
                    }
                    else
                    {
                        // An exact "Success" in the first element gives 1. Otherwise the second
                        // element becomes ErrorString, and a missing element throws into the
                        // catch.
                        if (returnString[0] == "Success")
                        { return 1; }
                        else
                        {
                            ErrorString = returnString[1];
                        }
                    }
                }
                else if (m_LastWelreZoVersion >= 1)
                {
                    // Versions 1 to 276: the service was reached but is too old, yet the call
                    // still returns the same -1 as unreachable.
                    ErrorString = "This version of FENREVEL Service does not support adding data logging fields.";
                    return -1;
                }
                else//If version is zero then we could not find the wcf service.
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }

                // Only a null or non-success reply gets here, giving 0.
                return 0;
            }
            catch (Exception e)
            {
                // The version is cleared and the node's cached connection removed, so the next
                // call on any worker starts from a fresh GetOPCWCF.
                m_LastWelreZoVersion = 0;
                try
                {
                    // Removal is by NetworkNode alone, and any failure during removal is
                    // swallowed.
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                { }
                ErrorString = "Error adding Data Logging Group Fields\r\nException: " + e.Message;
                return -1;
            }
        }


        /// <summary>
        /// Narrow-table counterpart that adds one tag with its alias, always to localhost with no
        /// remote host. The error text is not returned to the caller.
        /// </summary>
        [Description("The AddDataLoggingTagAlias Function adds a single tag with defined alias to an existing Data Logging Group specified that is a narrow table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "TagName is a string of the tag name to assign.\r" +
            "TagAlias is a string of the alias name to assign.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingTagAlias(String TagName, String TagAlias, String Group)
        {
            //Add one tag alias to a Data Logging Narrow table Group.
            String ErrorString = "Success";
            // A local ErrorString collects the message, so it is dropped after the call and only
            // the int code is visible.
            return localAddDataLoggingAlias(TagName, TagAlias, Group, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Single-alias overload with a selectable node but no access to the error text.
        /// </summary>
        [Description("The AddDataLoggingTagAlias Function adds a single tag with defined alias to an existing Data Logging Group specified that is a narrow table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "TagName is a string of the tag name to assign.\r" +
            "TagAlias is a string of the alias name to assign.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingTagAlias(String TagName, String TagAlias, String Group, String NetworkNode)
        {
            //Add one tag alias to a Data Logging Narrow table Group.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            // Set after the node default; the worker overwrites it again before use.
            String ErrorString = "Success";
            return localAddDataLoggingAlias(TagName, TagAlias, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Single-alias overload that returns the error text through ErrorString but always uses
        /// direct, non-remote routing.
        /// </summary>
        [Description("The AddDataLoggingTagAlias Function adds a single tag with defined alias to an existing Data Logging Group specified that is a narrow table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "TagName is a string of the tag name to assign.\r" +
            "TagAlias is a string of the alias name to assign.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingTagAlias(String TagName, String TagAlias, String Group, String NetworkNode, ref String ErrorString)
        {
            //Add one tag alias to a Data Logging Narrow table Group.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            // Only a default; localAddDataLoggingAlias resets ErrorString to "Success" itself
            // before contacting the service.
            if (String.IsNullOrEmpty(ErrorString))
            { ErrorString = "Success"; }
            return localAddDataLoggingAlias(TagName, TagAlias, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full single-alias overload; a non-empty RemoteSCADAHostingName sends the request to that
        /// remote host.
        /// </summary>
        [Description("The AddDataLoggingTagAlias Function adds a single tag with defined alias to an existing Data Logging Group specified that is a narrow table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "TagName is a string of the tag name to assign.\r" +
            "TagAlias is a string of the alias name to assign.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingTagAlias(String TagName, String TagAlias, String Group, String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            //Add one tag alias to a Data Logging Narrow table Group.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            if (String.IsNullOrEmpty(ErrorString))
            { ErrorString = "Success"; }
            // Returns the worker's code unchanged: 1, 0 or -1, as with the field functions.
            return localAddDataLoggingAlias(TagName, TagAlias, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Worker for one narrow-table alias. It requires version 277 or newer, uses protobuf
        /// command 161 from version 300 when the connection allows it, and otherwise uses the
        /// legacy call named SecureAddDataLoggingTagAlias.
        /// </summary>
        private int localAddDataLoggingAlias(String TagName, String TagAlias, String Group, String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            //Add one tag alias to a Data Logging Narrow table Group.
            String[] returnString = null;
            // The alias argument block has six slots: 1, user, encrypted password, tag, alias and
            // group. That is two fewer than the field blocks because there is no data type or
            // length.
            object[] SecureAddDataLoggingTagAliasParms = new object[6];
            SecureAddDataLoggingTagAliasParms[0] = 1;
            SecureAddDataLoggingTagAliasParms[1] = theUser();
            SecureAddDataLoggingTagAliasParms[2] = theEncryptedPassword();
            SecureAddDataLoggingTagAliasParms[3] = TagName;
            SecureAddDataLoggingTagAliasParms[4] = TagAlias;
            SecureAddDataLoggingTagAliasParms[5] = Group;
            IOPCWCF NewOPCWCF = null;

            // Reset first so the version checks and the catch start from a clean message.
            ErrorString = "Success";

            try
            {
                // The call refreshes m_LastWelreZoVersion and must precede the checks below.
                NewOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The same 277 threshold as the multi-field worker; versions 1 to 276 are reported
                // as not supporting tag aliases.
                if (m_LastWelreZoVersion >= 277)
                {
                    // Both conditions are needed for protobuf. For example, version 320 with
                    // UseProtobuf false still uses the legacy array.
                    if (m_LastWelreZoVersion >= 300 && NewOPCWCF.UseProtobuf())
                    {
                        MemoryStream msObject = new MemoryStream();
                        Add_Tag_Alias MsgObject = new Add_Tag_Alias();
                        MsgObject.Version = 1;
                        // Version-dependent credential placement, the same rule as in the field
                        // workers: plain values below 311, and an empty user with a computed
                        // password for remote calls from 311 on.
                        if (m_LastWelreZoVersion < 311)
                        {
                            MsgObject.UserName = theUser();
                            MsgObject.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            MsgObject.UserName = "";
                            MsgObject.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // Only tag, alias and group are carried; there is no data type or length
                        // for narrow-table entries.
                        MsgObject.TagName = TagName;
                        MsgObject.TagAlias = TagAlias;
                        MsgObject.GroupName = Group;

                        ProtoBuf.Serializer.Serialize<Add_Tag_Alias>(msObject, MsgObject);
                        byte[] messageParms = msObject.ToArray();

                        //Create the packet for sending to the server.
                        MemoryStream PacketWithParmsmsObject = new MemoryStream();
                        FENREVELPacket FENREVELPacket = new FENREVELPacket();
                        // A remote host gives packet Version 2, LDCMode 1 and LDCHost; otherwise
                        // Version 1 with no host.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacket.Version = 2;
                            FENREVELPacket.LDCMode = 1;
                            FENREVELPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPacket.Version = 1;
                        }
                        // Command number 161 tells the service the payload is an Add_Tag_Alias.
                        FENREVELPacket.CommandNumber = 161;
                        FENREVELPacket.DataAsBytes = messageParms;

                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(PacketWithParmsmsObject, FENREVELPacket);
                        byte[] PacketWithParms = PacketWithParmsmsObject.ToArray();
                        //Execute the command
                        returnString = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(NewOPCWCF.SecureFENREVELProtobuf(PacketWithParms, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        // Legacy routing uses the same six-element remote and three-element local
                        // layouts as the field workers.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            object[] sendParms = new object[6];
                            sendParms[0] = 2;
                            sendParms[1] = 1;
                            sendParms[2] = RemoteSCADAHostingName;
                            sendParms[3] = "";
                            sendParms[4] = "SecureAddDataLoggingTagAlias";
                            sendParms[5] = SecureAddDataLoggingTagAliasParms;
                            returnString = (String[])ClassByteConvert.FromByte(NewOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(sendParms)));
                        }
                        else
                        {
                            // Local legacy call with the function name
                            // SecureAddDataLoggingTagAlias and the six-slot argument block.
                            object[] sendParms = new object[3];
                            sendParms[0] = 1;
                            sendParms[1] = "SecureAddDataLoggingTagAlias";
                            sendParms[2] = SecureAddDataLoggingTagAliasParms;
                            returnString = (String[])ClassByteConvert.FromByte(NewOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(sendParms)));
                        }
                    }
                    // A null reply is treated as a failed add and ends in 0.
                    if (returnString == null)
                    {
                        ErrorString = "Error adding Data Logging Group Tag Alias";
                    }
                    else
                    {
                        // Only "Success" in the first element returns 1. A rejected reply copies
                        // its second element into ErrorString, and a missing element throws into
                        // the catch.
                        if (returnString[0] == "Success")
                        { return 1; }
                        else
                        {
                            ErrorString = returnString[1];
                        }
                    }
                }
                else if (m_LastWelreZoVersion >= 1)
                {
                    // The service was found but its version is below 277; this still returns -1.
                    ErrorString = "This version of FENREVEL Service does not support adding data logging tag alias.";
                    return -1;
                }
                else//If version is zero then we could not find the wcf service.
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }

                // Reached only for a null or rejected reply.
                return 0;
            }
            catch (Exception e)
            {
                // Clearing the version and dropping the node's connection forces the next call to
                // reconnect through GetOPCWCF.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                { }
                ErrorString = "Error adding Data Logging Group Tag Alias\r\nException: " + e.Message;
                return -1;
            }
        }


        /// <summary>
        /// Multi-alias overload aimed at localhost without remote routing. The two arrays are
        /// passed on to localAddDataLoggingAliases as given.
        /// </summary>
        [Description("The AddDataLoggingTagAliases Function adds multiple tags with defined alias to an existing Data Logging Group specified that is a narrow table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "TagNames is a string array the tag names to assign.\r" +
            "TagAliases is a string array the alias names to assign.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingTagAliases(String[] TagNames, String[] TagAliases, String Group)
        {
            //Add multiple tag aliases to a Data Logging Narrow table Group.
            String ErrorString = "Success";
            // The error text stays in this local variable and is not returned.
            return localAddDataLoggingAliases(TagNames, TagAliases, Group, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Multi-alias overload with a selectable node; an empty node falls back to localhost.
        /// </summary>
        [Description("The AddDataLoggingTagAliases Function adds multiple tags with defined alias to an existing Data Logging Group specified that is a narrow table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "TagNames is a string array of the tag names to assign.\r" +
            "TagAliases is a string array of the alias names to assign.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingTagAliases(String[] TagNames, String[] TagAliases, String Group, String NetworkNode)
        {
            //Add multiple tag aliases to a Data Logging Narrow table Group.
            String ErrorString = "Success";
            // The node default is applied here before delegating, so the worker receives
            // "localhost" rather than an empty string.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            return localAddDataLoggingAliases(TagNames, TagAliases, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Multi-alias overload that returns the error text through ErrorString and always uses
        /// direct routing.
        /// </summary>
        [Description("The AddDataLoggingTagAliases Function adds multiple tags with defined alias to an existing Data Logging Group specified that is a narrow table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "TagNames is a string array of the tag names to assign.\r" +
            "TagAliases is a string array of the alias names to assign.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingTagAliases(String[] TagNames, String[] TagAliases, String Group, String NetworkNode, ref String ErrorString)
        {
            //Add multiple tag aliases to a Data Logging Narrow table Group.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            // Fills in "Success" only when the caller passed an empty or null ErrorString.
            if (String.IsNullOrEmpty(ErrorString))
            { ErrorString = "Success"; }
            return localAddDataLoggingAliases(TagNames, TagAliases, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full multi-alias overload; a non-empty RemoteSCADAHostingName routes the batch to that
        /// remote host.
        /// </summary>
        [Description("The AddDataLoggingTagAliases Function adds multiple tags with defined alias to an existing Data Logging Group specified that is a narrow table format.\r" +
            "Returns -1 if service is not reachable.\r" +
            "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
            "Returns 1 if the function was successful.\r" +
            "TagNames is a string array of the tag names to assign.\r" +
            "TagAliases is a string array of the alias names to assign.\r" +
            "Group is a String of the Data Logging Group to add the fields to.\r" +
            "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
            "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
            "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddDataLoggingTagAliases(String[] TagNames, String[] TagAliases, String Group, String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            //Add multiple tag aliases to a Data Logging Narrow table Group.
            if (String.IsNullOrEmpty(NetworkNode))
            { NetworkNode = "localhost"; }
            if (String.IsNullOrEmpty(ErrorString))
            { ErrorString = "Success"; }
            // The result code and any error text come from localAddDataLoggingAliases, which
            // receives the normalized node and the caller's remote host name.
            return localAddDataLoggingAliases(TagNames, TagAliases, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
    }
}
