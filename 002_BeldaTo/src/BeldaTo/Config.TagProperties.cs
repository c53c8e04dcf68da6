/*
 * Sends tag-configuration requests to a FENREVEL service. Each public overload fills in defaults
 * and forwards to a private local method that does the work. The local method gets a connection
 * through GetOPCWCF and reads m_LastWelreZoVersion to decide whether the call is allowed and which
 * wire format to use. It then sends either a two-layer protobuf packet or an object-array envelope
 * through SecureWelreZo and checks the status in the reply. Failures return an empty array and put
 * a message in the ref ErrorString. Any exception resets the shared version to 0 and drops the
 * node's cached connection from m_colOPCWCF.
 */
using System;
using System.IO;
using BeldaTo;

namespace BeldaTo
{
	public partial class Config
	{

        // ********************* Task 5135 *******************   Implement TagCSVExportByGroup Function
        // September 16, 2022
        // October 29, 2022 bug fix
        // November 9, 2022 added protobuf and removed base64 encoding for membership method access
        [System.ComponentModel.Description("The TagCSVExportByGroup Function returns an array of comma-separated Strings of all Tags under a referenced group, each String representing all attributes of a Tag.\r"
            + "This function is to be used in conjuction with the TagCSVHeaderString Function.\r"
            + "Returns Empty Array if service is not reachable.\r"
            + "The GroupName is the reference path of the group to export from.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[]  TagCSVExportByGroup (string GroupName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {		
            // A null or blank node is mapped to localhost. localTagCSVExportByGroup repeats this
            // check, so a direct call to the private method gets the same default.
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // An empty incoming ErrorString is replaced here, but localTagCSVExportByGroup sets it
            // to Success before it connects. So the caller's incoming text never comes back; only
            // the text set by the private method does.
            if(string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localTagCSVExportByGroup (GroupName, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Exports every tag under GroupName as one CSV string per tag. It returns the empty ret
        /// array on any failure: a service below version 128, a null reply, a non-Success status or
        /// an exception. The reason goes into ErrorString. On success ErrorString stays Success and
        /// the result is the reply with its leading status element removed.
        /// </summary>
        private string[] localTagCSVExportByGroup (string GroupName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {	
            // Shared empty result for every failure exit, so callers get a zero-length array
            // rather than null.
            string[] ret = new string[0];

            // Stays null unless the reply starts with Success; the null check at the end turns
            // that case into ret.
            string[] CSVTags = null;

            // The default is repeated so a direct call with a blank node still targets localhost.
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF newOPCWCF = null;
            // Set before any network work, so each error branch below only has to overwrite it.
            // Reaching the end with Success means the export worked.
            ErrorString = "Success";
            try 
            {
                // Connecting also refreshes m_LastWelreZoVersion, so every version check below
                // depends on this call running first.
                newOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName); //-- ********* check connection
                // Version gate: a service reporting below 128 gets "Unable to access service" and
                // the empty array, and no request is sent.
                if(m_LastWelreZoVersion >= 128)
                { 
                    // Filled by exactly one of the two transport branches below. The shared
                    // handling after them reads element 0 as the status and, on failure, element 1
                    // as the message.
                    string[] returnedStrings = null;
                    //-------------------------------------------------------------------  Start protobuf section
                    if(m_LastWelreZoVersion >= 300 && newOPCWCF.UseProtobuf())
                    {
                        //-- *************** V1 of header
                        Ver_User_Pass_String_Strings V1_user_pass_string = new Ver_User_Pass_String_Strings();
                        // Protobuf is used only when the service is at version 300 or above and
                        // the connection reports UseProtobuf; otherwise the object-array path
                        // below handles the request. The inner message always uses header version
                        // 1, whatever the outer packet version is.
                        V1_user_pass_string.Version = 1;
                        // Where the credentials go depends on the service version. Below 311, the
                        // plain user and encrypted password travel inside the message. From 311
                        // on, they are left unset for a local node, and for a remote host they
                        // become an empty user plus the ComputeABAsString value of both. In every
                        // case they are also passed separately to SecureFENREVELProtobuf.
                        if(m_LastWelreZoVersion < 311)
                        {
                            V1_user_pass_string.UserName = theUser();
                            V1_user_pass_string.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            //-- membership access to LDC
                            if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // An empty user name with the combined value in the password field
                                // is the membership form used for a remote hosting name.
                                V1_user_pass_string.UserName = "";
                                V1_user_pass_string.EncryptedPassword =  ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // Besides the credentials, the group reference path is the only request
                        // payload.
                        V1_user_pass_string.StringValue = GroupName;

                        // Two serializations happen. The request object becomes bytes here, and
                        // those bytes then become DataAsBytes of the outer FENREVELPacket, which
                        // is serialized into protByteStream2.
                        MemoryStream protByteStream = new MemoryStream();
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass_String_Strings>(protByteStream, V1_user_pass_string);
                        byte[] fenrevelByteArrInVer_User_Pass_String_Strings = protByteStream.ToArray();
                        MemoryStream protByteStream2 = new MemoryStream();
                        FENREVELPacket FENREVELPacketOut = new FENREVELPacket();
                        // A remote hosting name switches the outer header to version 2, with
                        // LDCMode 1 and the host name; without one, the plain version 1 header is
                        // sent. The same emptiness test also sets the last argument of
                        // SecureFENREVELProtobuf, so the two must stay in step.
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacketOut.Version = 2; //-- * switch header version
                            FENREVELPacketOut.LDCMode = 1;
                            FENREVELPacketOut.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPacketOut.Version = 1;
                        }
                        // The command number tells the service how to read DataAsBytes. This
                        // method sends 69 with a Ver_User_Pass_String_Strings payload;
                        // GetTagProperties sends 70 and GetTagsAndParameters sends 42.
                        FENREVELPacketOut.CommandNumber = 69;
                        // DataAsBytes holds the already-serialized inner message, not the object
                        // itself.
                        FENREVELPacketOut.DataAsBytes = fenrevelByteArrInVer_User_Pass_String_Strings;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(protByteStream2, FENREVELPacketOut);
                        byte[] fenrevelByteArrIn = protByteStream2.ToArray();
                    
                        //-- ************ request port
                        byte[] fenrevelByteArrOut = newOPCWCF.SecureFENREVELProtobuf(fenrevelByteArrIn, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

                        // Set when the reply cannot be unpacked. Deserialization is then skipped
                        // and the hand-built error pair below is reported instead.
                        bool returnError = false;
                        //-- decode security -- LDC may have altered comm key -- no need to check tags for now because server knows
                        if(m_LastWelreZoVersion >= 311) //-- ** changed version
                        {
                            // From version 311 on, the reply must go through ConfigUnPack before
                            // it can be deserialized. The first key is always ComputeABAsString of
                            // the credentials. The second key is that same value for a remote host
                            // and the connection's BaseInstanceID for a local node.
                            string instanceID = "";
                            if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID =  ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } 
                            else
                            {
                                instanceID = newOPCWCF.BaseInstanceID();
                            }
                            try {
                                // If unpacking throws, the two-element array {Error, Invalid
                                // security access.} is built. The shared status handling below
                                // then copies the message into ErrorString and returns the empty
                                // array. The outer catch is not reached, so the cached connection
                                // and the version are kept.
                                fenrevelByteArrOut = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, fenrevelByteArrOut);
                            }
                            catch (Exception ex) 
                            {
                                returnedStrings = new string[2];
                                returnedStrings[0] = "Error";
                                returnedStrings[1] = "Invalid security access.";
                                returnError = true;
                            }
                        }
                        // Below version 311, the raw reply bytes are deserialized directly as a
                        // string array.
                        if(!returnError)
                        {
                            returnedStrings = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(fenrevelByteArrOut)); //-- replaced byte array with returned value
                        }
                    }
                    else //-------------------------------------------------------------- Standard serialization
                    {
                       //*********************
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                           // Remote form of the object-array envelope: {2, 1, host, empty string,
                           // method name, arguments}. The arguments are 1, the user, the encrypted
                           // password and then the group name. The reply bytes are converted back
                           // and cast to string[], so a reply of any other type throws into the
                           // catch below.
                           returnedStrings = (string[]) ClassByteConvert.FromByte(newOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, // usees version 2 of protocol
                             1, // LDC mode is AGENT or CLIENT
                             RemoteSCADAHostingName, // required by version 2 LDC
                             "", // empty forwarding to LDC
                             "SecureGetCSVTagStringsByGroup", new Object[] {1, theUser(), theEncryptedPassword(), GroupName}})));  
                        }
                        else
                        {
                            // Local form of the same envelope, {1, method name, arguments}, with
                            // the same argument list.
                            returnedStrings = (string[]) ClassByteConvert.FromByte(newOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "SecureGetCSVTagStringsByGroup", new Object[] {1, theUser(), theEncryptedPassword(), GroupName}})));  
                        }
                    }

                    // A null reply leaves CSVTags null, so the method returns the empty array with
                    // this generic message.
                    if(returnedStrings == null)
                    {
                        ErrorString = "Error Exporting Tags";
                    }
                    else
                    {
                        // Element 0 is the status. Any value other than Success counts as failure,
                        // and element 1 is taken as its message.
                        if(returnedStrings[0] == "Success") // Values need to go in array returned to caller
                        {
                            
                            int index = 0;
                            // The result is the reply without its status element, so its size is
                            // the reply length minus 1. Example: the reply {Success, "A,1", "B,2"}
                            // has length 3 and gives a 2-element array holding "A,1" and "B,2". A
                            // reply of only {Success} gives a non-null empty array, which is
                            // returned as it is.
                            CSVTags = new string[returnedStrings.GetLength(0) - 2 + 1];
                            var loopTo = returnedStrings.GetLength(0) - 1;
                            // The index runs from 1 to the last element and is shifted down by one
                            // when stored.
                            for(index = 1; index <= loopTo; index++)
                            {
                                CSVTags[index - 1] = returnedStrings[index];
                            }
                        }
                        else
                        {
                            // Also reached for the Invalid security access pair built during
                            // unpacking.
                            ErrorString = returnedStrings[1];
                        }
                    }
                //-------------------------------------------------------------------- end protobuf section
                }
                else
                {
                    // Reached only when the version read after connecting is below 128.
                    ErrorString = "Unable to access service";
                    return ret;
                }
            }
            catch (Exception ex) 
            {
                // Any exception resets the shared version to 0. This includes one from GetOPCWCF,
                // from sending, or from a cast or deserialization of the reply.
                m_LastWelreZoVersion = 0;

                try
                {
                    // Drops this node's cached connection from m_colOPCWCF. An exception from
                    // Remove is swallowed so the original exception's message still reaches
                    // ErrorString.
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {

                }
                ErrorString = "Error Exporting Tags, Exception: " + ex.Message;
                return ret;
            }

            // Null here means the reply was null or did not report Success; ErrorString already
            // says which.
            if(CSVTags == null)
            {
                return ret;
            }
            // Success path: the status-free CSV strings, one per tag.
            return CSVTags;
        }
        // ***************************************************************************************************

        // ********************* Task 5040 *******************  Add GetTagProperties Function
        // August 18, 2022
        // September 28, 2022 newly numbered.
        // September 30, 2022 implement service side
        // November 9, 2022 added protobuf and removed base64 encoding for membership method access
        [System.ComponentModel.Description("The GetTagProperties Function returns an array of records containing the properties of specific tags or groups.\r" 
            + "If successful returns the header of column names in the first record, and arrays of properties in the remaining records.\r"
            + "Returns Empty Array if service is not reachable.\r"
            + "TagNames is an array of tag names to return properties from.  Leave empty to return all tags.\r"
            + "GroupNames is an array of Tag Group Names to return all Tags within the groups specified.  Leave empty to return all tags.\r"
            + "DesiredColumns is an array of strings containing the column names desired.  The order returned will be in the same orders as the TagCSVHeaderString.\r"
            + "Set ReturnValuesAsCSVStrings to true to return all records as CSV Strings, set to false to return all records as object arrays.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to." 
            )]
        public object[] GetTagProperties (string[] DesiredColumns, string[] TagNames, string[] GroupNames, bool ReturnValuesAsCSVStrings)
        {		
            // Shortest overload: always localhost and no remote hosting. The error text is kept in
            // a local variable the caller cannot see, so a failure shows only as an empty array.
            string ErrorString = "Success";

            return localGetTagProperties(DesiredColumns, TagNames, GroupNames, ReturnValuesAsCSVStrings, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Adds a network node. As in the first overload, ErrorString is local, so error text does
        /// not reach the caller.
        /// </summary>
        [System.ComponentModel.Description("The GetTagProperties Function returns an array of records containing the properties of specific tags or groups.\r" 
            + "If successful returns the header of column names in the first record, and arrays of properties in the remaining records.\r"
            + "Returns Empty Array if service is not reachable.\r"
            + "TagNames is an array of tag names to return properties from.  Leave empty to return all tags.\r"
            + "GroupNames is an array of Tag Group Names to return all Tags within the groups specified.  Leave empty to return all tags.\r"
            + "DesiredColumns is an array of strings containing the column names desired.  The order returned will be in the same orders as the TagCSVHeaderString.\r"
            + "Set ReturnValuesAsCSVStrings to true to return all records as CSV Strings, set to false to return all records as object arrays.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public object[] GetTagProperties (string[] DesiredColumns, string[] TagNames, string[] GroupNames, bool ReturnValuesAsCSVStrings, string NetworkNode)
        {		
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            string ErrorString = "Success";

            return localGetTagProperties(DesiredColumns, TagNames, GroupNames, ReturnValuesAsCSVStrings, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Adds a ref ErrorString so the caller receives the status text; no remote hosting name is
        /// sent.
        /// </summary>
        [System.ComponentModel.Description("The GetTagProperties Function returns an array of records containing the properties of specific tags or groups.\r" 
            + "If successful returns the header of column names in the first record, and arrays of properties in the remaining records.\r"
            + "Returns Empty Array if service is not reachable.\r"
            + "TagNames is an array of tag names to return properties from.  Leave empty to return all tags.\r"
            + "GroupNames is an array of Tag Group Names to return all Tags within the groups specified.  Leave empty to return all tags.\r"
            + "DesiredColumns is an array of strings containing the column names desired.  The order returned will be in the same orders as the TagCSVHeaderString.\r"
            + "Set ReturnValuesAsCSVStrings to true to return all records as CSV Strings, set to false to return all records as object arrays.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public object[] GetTagProperties (string[] DesiredColumns, string[] TagNames, string[] GroupNames, bool ReturnValuesAsCSVStrings, string NetworkNode, ref string ErrorString)
        {	
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if(string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localGetTagProperties(DesiredColumns, TagNames, GroupNames, ReturnValuesAsCSVStrings, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The only overload that passes RemoteSCADAHostingName through, which switches the request
        /// to the hosted form.
        /// </summary>
        [System.ComponentModel.Description("The GetTagProperties Function returns an array of records containing the properties of specific tags or groups.\r" 
            + "If successful returns the header of column names in the first record, and arrays of properties in the remaining records.\r"
            + "Returns Empty Array if service is not reachable.\r"
            + "TagNames is an array of tag names to return properties from.  Leave empty to return all tags.\r"
            + "GroupNames is an array of Tag Group Names to return all Tags within the groups specified.  Leave empty to return all tags.\r"
            + "DesiredColumns is an array of strings containing the column names desired.  The order returned will be in the same orders as the TagCSVHeaderString.\r"
            + "Set ReturnValuesAsCSVStrings to true to return all records as CSV Strings, set to false to return all records as object arrays.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
            )]
        public object[] GetTagProperties (string[] DesiredColumns, string[] TagNames, string[] GroupNames, bool ReturnValuesAsCSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {		
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if(string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localGetTagProperties(DesiredColumns, TagNames, GroupNames, ReturnValuesAsCSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Fetches property records for the given tags, groups and columns. Below version 1 it
        /// reports an unreachable service, and from 1 to 263 an engine that is too old. The
        /// protobuf path returns from inside the try with either object rows or CSV strings. The
        /// object-array path stores the reply, minus its status element, in Props. Every failure
        /// gives the empty ret array with a message in ErrorString.
        /// </summary>
        private object[] localGetTagProperties (string[] DesiredColumns, string[] TagNames, string[] GroupNames,  bool ReturnValuesAsCSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            object[] ret = new object[0];

            

            // Set only by the object-array path, because the protobuf path returns before it
            // reaches the end.
            object[] Props = null;

            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF newOPCWCF = null;
            ErrorString = "Success";
            try 
            {
                newOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName); //-- ********* check connection

              
                // This function needs version 264, while the CSV export accepts 128. The else
                // branch splits lower versions into unreachable and too old.
                if(m_LastWelreZoVersion >= 264)
                { 
                    
                    //-------------------------------------------------------------------  Start protobuf section
                    if(m_LastWelreZoVersion >= 300 && newOPCWCF.UseProtobuf())
                    {
                        //-- *************** V1 of header
                        Get_Tag_Properties V1_user_pass_string = new Get_Tag_Properties();
                        // Credentials are placed as in the CSV export: plain credentials below
                        // 311, the membership form for a remote host from 311 on, and unset for a
                        // local node from 311 on.
                        V1_user_pass_string.Version = 1;
                        if(m_LastWelreZoVersion < 311)
                        {
                            V1_user_pass_string.UserName = theUser();
                            V1_user_pass_string.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            //-- membership access to LDC
                            if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                V1_user_pass_string.UserName = "";
                                V1_user_pass_string.EncryptedPassword =  ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // The three arrays are copied into the message as given, with no default
                        // substituted for null; GetTagsAndParameters, by contrast, does substitute
                        // defaults for its inputs.
                        V1_user_pass_string.ReferenceGroups = GroupNames;
                        V1_user_pass_string.DesiredColumns = DesiredColumns;
                        V1_user_pass_string.TagNames = TagNames;
                        // The flag is inverted: the service is asked for values when the caller
                        // did not ask for CSV strings.
                        V1_user_pass_string.GetAsValues = !ReturnValuesAsCSVStrings;
                        
                        MemoryStream protByteStream = new MemoryStream();
                        ProtoBuf.Serializer.Serialize<Get_Tag_Properties>(protByteStream, V1_user_pass_string);
                        byte[] fenrevelByteArrIn = protByteStream.ToArray();
                        MemoryStream protByteStream2 = new MemoryStream();
                        FENREVELPacket FENREVELPacketOut = new FENREVELPacket();
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacketOut.Version = 2; //-- * switch header version
                            FENREVELPacketOut.LDCMode = 1;
                            FENREVELPacketOut.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            FENREVELPacketOut.Version = 1;
                        }
                        // Command 70 with a Get_Tag_Properties payload. The outer header follows
                        // the same remote-hosting rule as the CSV export.
                        FENREVELPacketOut.CommandNumber = 70;
                        FENREVELPacketOut.DataAsBytes = fenrevelByteArrIn;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(protByteStream2, FENREVELPacketOut);
                        byte[] fenrevelByteArrIn2 = protByteStream2.ToArray();

                        //-- ************ request port
                        byte[] fenrevelByteArrOut = newOPCWCF.SecureFENREVELProtobuf(fenrevelByteArrIn2, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

                        // Unpacked the same way as in the CSV export. A failure here returns at
                        // once with Network Error, and because the outer catch is skipped, the
                        // cached connection and the version are left as they are.
                        if(m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID =  ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } 
                            else
                            {
                                instanceID = newOPCWCF.BaseInstanceID();
                            }
                            try {
                                fenrevelByteArrOut = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, fenrevelByteArrOut);
                            }
                            catch (Exception ex) 
                            {
                                ErrorString = "Network Error";
                                return ret;
                            }
                        }
                        // Unlike the other two functions, the reply is a
                        // Result_Rows_FENREVEL_Values object with its own Result and ErrorString,
                        // not a status element inside an array. A deserialization failure goes to
                        // the outer catch.
                        Result_Rows_FENREVEL_Values returnedResult = ProtoBuf.Serializer.Deserialize<Result_Rows_FENREVEL_Values>(new MemoryStream(fenrevelByteArrOut));
                        if(returnedResult.Result == "Success")
                        {
                            // The reply's ReturnAsObjects flag, not the caller's
                            // ReturnValuesAsCSVStrings, decides the shape of the result.
                            if(returnedResult.ReturnAsObjects)
                            {
                                // Builds a jagged result with one object[] per row, each filled
                                // with GetValue() of that row's values. Example: two rows of three
                                // values give a 2-element array whose elements are 3-element
                                // object arrays.
                                object[] returnedProtoArr = new object[returnedResult.RowsOfFENREVELValues.Length];
                                //parse each row and put on string array
                                int index = 0;
                                var loopTo = returnedResult.RowsOfFENREVELValues.Length - 1;
                                var loopTo1 = 0;
                           
                                // The upper bound is set in the for initializer: loopTo1 takes the
                                // last row index, so rows 0 through Length-1 are visited. Zero
                                // rows give an empty result.
                                for(loopTo1 = loopTo; index <= loopTo1; index++)
                                {
                                    int i = 0;
                                    object[] arrStrValues = new object[returnedResult.RowsOfFENREVELValues[index].FENREVELValues.Length];
                                    int jMax = returnedResult.RowsOfFENREVELValues[index].FENREVELValues.Length;
                                    
                                    i = 0;
                                    var loopTo2 = jMax - 1;
                                    int iMax = 0;
                                    // Same pattern for the values: iMax is the last value index,
                                    // so each value in the row is copied once, in order.
                                    for(iMax = loopTo2; i <= iMax; i++)
                                    {
                                        arrStrValues[i] = returnedResult.RowsOfFENREVELValues[index].FENREVELValues[i].GetValue();
                                    }
                                    returnedProtoArr[index] = arrStrValues;
                                }
                                // Returned from inside the try, so Props and the end of the method
                                // are skipped.
                                return returnedProtoArr;
                            }
                            else
                            {
                                // CSV form: the service's StringValues array is returned as it is,
                                // with no element removed.
                                return returnedResult.StringValues; //string arrays replaced _returnedResult
                            }
                        }
                        else
                        {
                            // On failure the reply carries its own message, which is copied out
                            // before the empty array is returned.
                            ErrorString = returnedResult.ErrorString;
                            return ret;
                        }
                    }
                    else //-------------------------------------------------------------- Standard serialization
                    {
                        // Object-array path. The reply is read as an object array whose element 0
                        // is a status.
                        object[] bodyArray = null;
                        //*********************
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Remote envelope {2, 1, host, empty string, method name, arguments}.
                            // After 1 and the credentials, the arguments are GroupNames,
                            // DesiredColumns, TagNames and the inverted CSV flag, in that order.
                            bodyArray = ClassByteConvert.FromByte(newOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, // usees version 2 of protocol
                                1, // LDC mode is AGENT or CLIENT
                                RemoteSCADAHostingName, // required by version 2 LDC
                                "", // empty forwarding to LDC
                                "SecureGetTagProperties", new Object[] {1, theUser(), theEncryptedPassword(), GroupNames, DesiredColumns, TagNames, !ReturnValuesAsCSVStrings}})));
                        }
                        else
                        {
                            bodyArray = ClassByteConvert.FromByte(newOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "SecureGetTagProperties", new Object[] {1, theUser(), theEncryptedPassword(), GroupNames, DesiredColumns, TagNames, !ReturnValuesAsCSVStrings}})));
                        }
                        if(bodyArray == null)
                        {
                            ErrorString = "Error Obtaining Tag Properties";
                        }
                        else
                        {
                            // Convert.ToString is used because the elements are plain objects. A
                            // Success status copies elements 1 onward into Props; any other status
                            // makes element 1 the error message.
                            if(Convert.ToString(bodyArray[0]) == "Success") // Values need to go in array returned to caller
                            {
                                int index = 0;
                                // Example: the reply {Success, r1, r2, r3} has length 4 and gives
                                // Props of length 3 holding r1, r2 and r3.
                                Props = new object[bodyArray.GetLength(0) - 1];
                                
                                var loopTo = bodyArray.GetLength(0) - 1;
                                for(index = 1; index <= loopTo; index++)
                                {
                                    Props[index - 1] = bodyArray[index];
                                }
                            }
                            else
                            {
                                ErrorString = Convert.ToString(bodyArray[1]);
                            }
                        }
                    //-------------------------------------------------------------------- end protobuf section
                    }

               
                }
                else
                {
                    // A version below 1 is reported as an unreachable service. Versions 1 to 263
                    // get the upgrade message instead.
                    if(m_LastWelreZoVersion < 1)
                    {
                        ErrorString = "Unable to access service";
                        return ret;
                    }
                    else
                    {
                        ErrorString = "The version of the FENREVEL Engine does not support this function.  Update FENREVEL Engine to version 14.0.0.21 or greater.";
                        return ret;
                    }
                }
            }
            catch (Exception ex) 
            {
                // Same recovery as in the CSV export: the shared version goes to 0, the node's
                // cached connection is removed, and the exception's message is reported.
                m_LastWelreZoVersion = 0;

                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {

                }
                ErrorString = "Error obtaing tag properties, Exception: " + ex.Message;
                return ret;
            }

            if(Props == null)
            {
                return ret;
            }

            return Props;
        }
        // ********************** End of Task 5040 *********************************
        //****************************  Task 5186 ********************************
        // October 12, 2022
        // October 14, 2022 add group heirarchy behavior 
        // november 9, 2022 removed base64 for membership login and added protobuf capability
        [System.ComponentModel.Description("The GetTagsAndParameters Function returns an object array of group names, tag names, and parameter values that are requested.\r"
            + "First element in the array is the version number of the object array structure.  This is an Int32\r"
            + "All other elements is an object array containing Group Name and then an array of Tag Name and Parameters that are requested.\r"
            + "GroupName is the name of the starting Group to obtain all tags and subgroups under it.  Leave blank to get all tags from the service.\r"
            + "Parameters is an array of strings for all parameters to return the values for.  The names are the same that are specified in a CSV Export and can be programmatically obtained with the TagCSVHeaderString function.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTagsAndParameters (string GroupName, string[] Parameters)
        {		
            // Localhost, no remote host and a private ErrorString, so a failure reaches the caller
            // only as an empty array.
            string ErrorString = "Success";

            return localGetTagsAndParameters(GroupName, Parameters, "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// Adds the node; the error text still stays local.
        /// </summary>
        [System.ComponentModel.Description("The GetTagsAndParameters Function returns an object array of group names, tag names, and parameter values that are requested.\r"
            + "First element in the array is the version number of the object array structure.  This is an Int32\r"
            + "All other elements is an object array containing Group Name and then an array of Tag Name and Parameters that are requested.\r"
            + "GroupName is the name of the starting Group to obtain all tags and subgroups under it.  Leave blank to get all tags from the service.\r"
            + "Parameters is an array of strings for all parameters to return the values for.  The names are the same that are specified in a CSV Export and can be programmatically obtained with the TagCSVHeaderString function.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTagsAndParameters (string GroupName, string[] Parameters, string NetworkNode)
        {		
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            string ErrorString = "Success";

            return localGetTagsAndParameters(GroupName, Parameters, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Returns the status through ErrorString; no remote hosting name is sent.
        /// </summary>
        [System.ComponentModel.Description("The GetTagsAndParameters Function returns an object array of group names, tag names, and parameter values that are requested.\r"
            + "First element in the array is the version number of the object array structure.  This is an Int32\r"
            + "All other elements is an object array containing Group Name and then an array of Tag Name and Parameters that are requested.\r"
            + "GroupName is the name of the starting Group to obtain all tags and subgroups under it.  Leave blank to get all tags from the service.\r"
            + "Parameters is an array of strings for all parameters to return the values for.  The names are the same that are specified in a CSV Export and can be programmatically obtained with the TagCSVHeaderString function.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTagsAndParameters (string GroupName, string[] Parameters, string NetworkNode, ref string ErrorString)
        {	
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if(string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localGetTagsAndParameters(GroupName, Parameters, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The only overload that forwards a remote hosting name.
        /// </summary>
        [System.ComponentModel.Description("The GetTagsAndParameters Function returns an object array of group names, tag names, and parameter values that are requested.\r"
            + "First element in the array is the version number of the object array structure.  This is an Int32\r"
            + "All other elements is an object array containing Group Name and then an array of Tag Name and Parameters that are requested.\r"
            + "GroupName is the name of the starting Group to obtain all tags and subgroups under it.  Leave blank to get all tags from the service.\r"
            + "Parameters is an array of strings for all parameters to return the values for.  The names are the same that are specified in a CSV Export and can be programmatically obtained with the TagCSVHeaderString function.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTagsAndParameters (string GroupName, string[] Parameters, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {		
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if(string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localGetTagsAndParameters(GroupName, Parameters, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Returns the tags and requested parameters found under GroupName and requires service
        /// version 147. Unlike the other two local methods, a successful reply is returned whole,
        /// without its first element removed. Only a string Error in element 0 counts as failure.
        /// The protobuf path sends command 42 and turns each returned FENREVEL_Value into its plain
        /// value.
        /// </summary>
        private object[] localGetTagsAndParameters (string GroupName, string[] Parameters, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            object[] ret = new object[0];

            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // A null group becomes an empty name and null parameters become an empty list, so
            // neither request form ever carries null for them.
            if(GroupName == null)
            {
                GroupName = "";
            }
            if(Parameters == null)
            {
                Parameters = new string[0];
            }
            // Components is used only by the object-array path, where it is the last argument. The
            // protobuf path sends GroupName and Parameters as separate fields instead.
            object[] Components = new object[] {1, GroupName, Parameters}; // take complex structure and put it as an array of bytes

            object[] Results = null;
            ErrorString = "Success";

            IOPCWCF newOPCWCF = null;

            try 
            {
                newOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName); //-- ********* check connection
                // Below version 147 the call stops with a version message and sends no request.
                if(m_LastWelreZoVersion < 147)
                {
                    ErrorString = "The version of the FENREVEL Service does not support this function";
                    return ret;
                }
            //-- ************ request port
                
                if(m_LastWelreZoVersion >= 300 && newOPCWCF.UseProtobuf())
                {
                    // Same message type and credential placement as the CSV export, with
                    // Parameters added in StringValues.
                    Ver_User_Pass_String_Strings V1_user_pass_string = new Ver_User_Pass_String_Strings();
                    V1_user_pass_string.Version = 1;
                    if(m_LastWelreZoVersion < 311)
                    {
                        V1_user_pass_string.UserName = theUser();
                        V1_user_pass_string.EncryptedPassword = theEncryptedPassword();
                    }
                    else
                    {
                        //-- membership access to LDC
                        if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            V1_user_pass_string.UserName = "";
                            V1_user_pass_string.EncryptedPassword =  ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                    }
                    V1_user_pass_string.StringValue = GroupName;
                    V1_user_pass_string.StringValues = Parameters;

                    MemoryStream protByteStream = new MemoryStream();
                    ProtoBuf.Serializer.Serialize<Ver_User_Pass_String_Strings>(protByteStream, V1_user_pass_string);
                    byte[] fenrevelByteArrIn = protByteStream.ToArray();
                   
                    MemoryStream protByteStream2 = new MemoryStream();
                    FENREVELPacket FENREVELPacketOut = new FENREVELPacket();
                    if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        FENREVELPacketOut.Version = 2; //-- * switch header version
                        FENREVELPacketOut.LDCMode = 1;
                        FENREVELPacketOut.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                    {
                        FENREVELPacketOut.Version = 1;
                    }
                    // Command 42 tells the service to read DataAsBytes as this
                    // Ver_User_Pass_String_Strings request.
                    FENREVELPacketOut.CommandNumber = 42;
                    FENREVELPacketOut.DataAsBytes = fenrevelByteArrIn;
                    ProtoBuf.Serializer.Serialize<FENREVELPacket>(protByteStream2, FENREVELPacketOut);
                    byte[] fenrevelByteArrIn2 = protByteStream2.ToArray();

                    // Sending and deserializing into FENREVEL_Value[] happen in one expression. A
                    // failure in either lands in the catch.
                    FENREVEL_Value[] TagValues = ProtoBuf.Serializer.Deserialize<FENREVEL_Value[]>(new MemoryStream(newOPCWCF.SecureFENREVELProtobuf(fenrevelByteArrIn2, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));

                    // Each element becomes its plain value through GetValue(), keeping its
                    // position, so Results has the same length as TagValues.
                    Results = new object[TagValues.Length];
                    int index = 0;
                    var loopTo = TagValues.Length - 1;
                    for(index = 0; index <= loopTo; index++)
                    {
                        Results[index] = TagValues[index].GetValue();
                    }
                }
                else
                {
                    if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // In both envelope forms, Components is the single request argument after
                        // 1 and the credentials.
                        Results = ClassByteConvert.FromByte(newOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {2, // usees version 2 of protocol
                            1, // LDC mode is AGENT or CLIENT
                            RemoteSCADAHostingName, // required by version 2 LDC
                            "", // empty forwarding to LDC
                            "GetTagsAndParameters", new Object[] {1, theUser(), theEncryptedPassword(), Components}}))); //-- Components would contain the request
                    }
                    else
                    {
                        Results = ClassByteConvert.FromByte(newOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] {1, "GetTagsAndParameters", new Object[] {1, theUser(), theEncryptedPassword(), Components}})));
                    }
                }
            }
            catch (Exception ex) 
            {
                m_LastWelreZoVersion = 0;

                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {

                }
                ErrorString = "Error obtaining tag values, Exception: " + ex.Message;
                return ret;
            }

            // These reply checks run after the try has finished, so an exception thrown here is
            // not caught by it.
            if(Results == null)
            {
                ErrorString = "Error obtaining tag values";
            }
            else
            {
                // Only a string in element 0 is examined: the text Error marks a failure, with
                // element 1 as its message. Any other string, or a first element that is not a
                // string, means success, and the whole reply is returned.
                if(Results[0].GetType() == typeof(string))
                {
                    if(Convert.ToString(Results[0]) == "Error")
                    {
                        ErrorString = Convert.ToString(Results[1]);
                    }
                    else //-- if not and error, everything is OK
                    {
                        return Results;
                    }
                }
                else
                {
                    return Results;
                }
            }

            // Reached after a null reply or an Error status; ErrorString already holds the reason.
            return ret;
        }
        // ********************* Task 5015 ***********************
        // August 22, 2022
        // September 2, 2022 correction to version number and implementation on service side

        // November 9, 2022 removed base 64 encoding for membership login, added protobuf capability
        [System.ComponentModel.Description("The GetTagValuesByGroup Function returns an array of Tag Names and Values for all of the Tags in the specified group.  Tag Names and Values are alternating with the the array of tags.\r"
            + "Returns Empty Array if service is not reachable.\r"
            + "The returned array of objects will contain first the tag name followed by the value.\r"
            + "Example is element 0 contains Tag01, element 1 contains the value of Tag01 element 2 contains Tag02, element 3 contains the value of Tag02.\r"
            + "If the data quality of the Tag value is bad the individual returned value will be null.\r"
            + "The GroupName is the reference path of the group to get the values from.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetTagValuesByGroup (string GroupName)
        {		
            // Localhost, no remote host and a private ErrorString, so a failure reaches the caller
            // only through the returned array.
            string ErrorString = "Success";

            return localGetTagValuesByGroup(GroupName, "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// Adds a network node; the error text is still kept local and not returned.
        /// </summary>
        [System.ComponentModel.Description("The GetTagValuesByGroup Function returns an array of Tag Names and Values for all of the Tags in the specified group.  Tag Names and Values are alternating with the the array of tags.\r"
            + "Returns Empty Array if service is not reachable.\r"
            + "The returned array of objects will contain first the tag name followed by the value.\r"
            + "Example is element 0 contains Tag01, element 1 contains the value of Tag01 element 2 contains Tag02, element 3 contains the value of Tag02.\r"
            + "If the data quality of the Tag value is bad the individual returned value will be null.\r"
            + "The GroupName is the reference path of the group to get the values from.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
        public object[] GetTagValuesByGroup (string GroupName, string NetworkNode)
        {		
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            string ErrorString = "Success";

            return localGetTagValuesByGroup(GroupName, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Returns the status text through ErrorString; no remote hosting name is sent.
        /// </summary>
        [System.ComponentModel.Description("The GetTagValuesByGroup Function returns an array of Tag Names and Values for all of the Tags in the specified group.  Tag Names and Values are alternating with the the array of tags.\r"
            + "Returns Empty Array if service is not reachable.\r"
            + "The returned array of objects will contain first the tag name followed by the value.\r"
            + "Example is element 0 contains Tag01, element 1 contains the value of Tag01 element 2 contains Tag02, element 3 contains the value of Tag02.\r"
            + "If the data quality of the Tag value is bad the individual returned value will be null.\r"
            + "The GroupName is the reference path of the group to get the values from.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
        public object[] GetTagValuesByGroup (string GroupName, string NetworkNode, ref string ErrorString)
        {	
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if(string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localGetTagValuesByGroup(GroupName, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Forwards the remote hosting name, the only overload here that can reach a hosted
        /// service.
        /// </summary>
        [System.ComponentModel.Description("The GetTagValuesByGroup Function returns an array of Tag Names and Values for all of the Tags in the specified group.  Tag Names and Values are alternating with the the array of tags.\r"
            + "Returns Empty Array if service is not reachable.\r"
            + "The returned array of objects will contain first the tag name followed by the value.\r"
            + "Example is element 0 contains Tag01, element 1 contains the value of Tag01 element 2 contains Tag02, element 3 contains the value of Tag02.\r"
            + "If the data quality of the Tag value is bad the individual returned value will be null.\r"
            + "The GroupName is the reference path of the group to get the values from.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
        public object[] GetTagValuesByGroup (string GroupName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {		
            if(string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if(string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localGetTagValuesByGroup(GroupName, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
	}
}
