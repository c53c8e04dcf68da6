/*
 * Asks a FENREVEL service for the properties of one OPC item and for OPC UA browse results, and
 * adds public overloads that fill in default arguments before handing off to private workers. Each
 * worker gets a connection from GetOPCWCF, reads m_LastWelreZoVersion right after that call and
 * UseProtobuf on the connection, and picks a transport from them. One transport builds a protobuf
 * request wrapped in a FENREVELPacket and sends it through SecureFENREVELProtobuf. The other
 * builds a positional object array, serializes it with ClassByteConvert and sends it through
 * SecureWelreZo. Results come back as object arrays, and the ErrorString passed by reference
 * carries "Success" or a message. Any exception during a call sets m_LastWelreZoVersion to 0 and
 * removes that node's entry from the shared m_colOPCWCF collection.
 */
using System;
using System.Linq;
using System.IO;
using System.Text;
using System.Data;
using System.Collections.Generic;
using ProtoBuf;
using Newtonsoft.Json;
using System.ComponentModel;
using System.Net;

namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Returns a six-slot array: [0] data type, [1] scan rate, [2] description, [3] units, [4]
        /// EU type, [5] enumerated-value text. A slot that was not requested, or that the reply did
        /// not flag, stays null, except slot 5, which several branches set to "" when no usable EU
        /// info exists. Failures are reported only through ErrorString, and the array is returned
        /// as filled so far; it is never null.
        /// </summary>
        private Object[] localGetOPCItemProperties(string OPCItem, bool ReturnDataType, bool ReturnScanRate, bool ReturnDescription, bool ReturnUnits, bool ReturnEnumeratedValue, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The size is fixed at six so that callers can read each property by position whatever
            // the request asked for.
            Object[] retObj = new object[6];
            string AppGUID = null;

            // An empty node name is treated as the local service. It is mapped to "localhost" here
            // so that GetOPCWCF and the cache key used by the catch get the same name.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            // Holds one flag per retObj slot, in slot order. The last two both come from
            // ReturnEnumeratedValue, so EU type (slot 4) and EU info (slot 5) are always requested
            // together.
            bool[] ReturnBools = { ReturnDataType, ReturnScanRate, ReturnDescription, ReturnUnits, ReturnEnumeratedValue, ReturnEnumeratedValue };

            // Set before any remote work. Every failure branch below overwrites it, so a caller
            // that still sees "Success" received a full reply.
            ErrorString = "Success";
            IOPCWCF objOPCWCF = null;

            try
            {
                // Runs inside the outer try, so a connection failure here goes to the catch at the
                // bottom. That catch resets the version and drops the cached connection.
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Services that report a version below 128 get the "does not support" message, and
                // no request is sent.
                if (m_LastWelreZoVersion >= 128)
                {
                    // "localhost" is turned back into "" so that one IsNullOrEmpty test decides
                    // local versus remote. The catch maps "" back to "localhost" when it removes
                    // the cache entry.
                    if (NetworkNode == "localhost")
                    {
                        NetworkNode = "";
                    }

                    // If we are local, then register as a local connection
                    if (string.IsNullOrEmpty(NetworkNode))
                    {
                        // The "L" or "R" prefix is the only difference between a local and a
                        // remote registration; the instance GUID after it is the same.
                        AppGUID = "L" + ModuleNetworkConnect.InstanceGUID();
                    }
                    else
                    {
                        AppGUID = "R" + ModuleNetworkConnect.InstanceGUID();
                    }

                    string ServerName = null;
                    string URL = OPCItem;
                    int slashindex = 0;
                    // A leading double backslash means the path starts with a node name, which is
                    // stripped off. Example: @"\\Node1\Server.1\Group.Tag" becomes
                    // "Node1\Server.1\Group.Tag". The next backslash is found at index 5, and
                    // removing 6 characters leaves "Server.1\Group.Tag". The node part is thrown
                    // away; the target node comes only from NetworkNode.
                    if (URL.StartsWith(@"\\"))
                    {
                        URL = URL.Remove(0, 2);
                        slashindex = URL.IndexOf(@"\");
                        // A path like @"\\Node1" with no further backslash names only a node. It
                        // is rejected before any request is sent.
                        if (slashindex < 0)
                        {
                            ErrorString = "Cannot use GetProperties on Server";
                            return retObj;
                        }
                        else
                        {
                            URL = URL.Remove(0, slashindex + 1);
                        }
                    }

                    try
                    {
                        // Splits on backslash to pull out the server name. Example:
                        // "Server.1\Group.Tag" gives {"Server.1", "Group.Tag"}.
                        string[] sl1 = URL.Split(@"\".ToCharArray());
                        // A single segment means no item follows the server name, so the function
                        // returns with the syntax message.
                        if (sl1.GetLength(0) < 2)
                        {
                            ErrorString = @"Invalid OPCItem, syntax is OPCServer\OPCItem";
                            return retObj;
                        }
                        else
                        {
                            ServerName = sl1[0];
                            // Removes only the server name and one separator, so any further
                            // backslashes stay in the item path. Example: "Server.1\A\B" gives
                            // ServerName "Server.1" and URL "A\B".
                            URL = URL.Remove(0, ServerName.Length + 1);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any exception while splitting is reported with the same message as a
                        // node-only path. It does not reach the outer catch, so the connection
                        // stays cached.
                        ErrorString = "Cannot use GetProperties on Server";
                        return retObj;
                    }

                    object[] retRetObj = null;

                    // The protobuf transport needs a service version of at least 300 and a
                    // connection that reports UseProtobuf. Otherwise the positional object-array
                    // transport in the else branch is used.
                    if (m_LastWelreZoVersion >= 300 && objOPCWCF.UseProtobuf())
                    {
                        // New Protobuf method
                        MemoryStream stream1 = new MemoryStream();

                        Get_Property_Items newEntryData = new Get_Property_Items();
                        // This is the version of the inner request contract, separate from the
                        // outer packet version set further down.
                        newEntryData.Version = 1;
                        // Credential placement depends on the service version. Below 311, the user
                        // and encrypted password travel in the request itself. From 311 with a
                        // hosting name, the user is blank and the AB string takes the password
                        // field. From 311 without a hosting name, both fields are left unset, and
                        // credentials go only as the SecureFENREVELProtobuf arguments.
                        if (m_LastWelreZoVersion < 311)
                        {
                            newEntryData.UserName = theUser();
                            newEntryData.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newEntryData.UserName = "";
                            newEntryData.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // NodeName is always "localhost" in the payload. Which node answers is
                        // decided by the connection GetOPCWCF returned, not by this field.
                        newEntryData.NodeName = "localhost";
                        newEntryData.SendAppGUID = AppGUID;
                        newEntryData.ServerName = ServerName;
                        newEntryData.FullItemPath = URL;
                        // The six flags are sent as they are. Which slots get filled is decided by
                        // the Include flags in the reply, not by these flags.
                        newEntryData.PropertiesToReturn = ReturnBools;

                        // The payload is serialized first, and those bytes become DataAsBytes of
                        // the outer packet. This gives two protobuf layers that the service
                        // unwraps in turn.
                        Serializer.Serialize(stream1, newEntryData);

                        byte[] tmpArray1 = stream1.ToArray();

                        MemoryStream stream2 = new MemoryStream();

                        FENREVELPacket ODPacket = new FENREVELPacket();
                        // With a hosting name, packet version 2 plus LDCMode 1 and LDCHost routes
                        // the request through that host. A plain local or remote call uses packet
                        // version 1 and leaves those fields unset.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ODPacket.Version = 2;
                            ODPacket.LDCMode = 1;
                            ODPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            ODPacket.Version = 1;
                        }
                        // The command number is what tells the service to treat DataAsBytes as a
                        // Get_Property_Items request.
                        ODPacket.CommandNumber = (int)FENREVELProtobufCommands.FENREVELCommands.GetOPCItemProperties;
                        ODPacket.DataAsBytes = tmpArray1;

                        Serializer.Serialize(stream2, ODPacket);

                        byte[] tmpArray2 = stream2.ToArray();
                        // The last argument is true only when a hosting name is given, and it
                        // matches the packet routing chosen above. The returned bytes are the
                        // reply, still packed for services at version 311 or above.
                        MemoryStream stream3 = new MemoryStream(objOPCWCF.SecureFENREVELProtobuf(tmpArray2, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName)));
                        byte[] tmpArray3 = stream3.ToArray();
                        // Replies from version 311 on must be unpacked before they can be
                        // deserialized. The key is the AB string of the current credentials, and
                        // the instance ID is that same AB string for hosted calls or the
                        // connection's BaseInstanceID otherwise.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = objOPCWCF.BaseInstanceID();
                            }
                            // An unpack failure is reported as a security error and returns at
                            // once. It does not go through the outer catch, so the cached
                            // connection and the version are kept.
                            try
                            {
                                tmpArray3 = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, tmpArray3);
                            }
                            catch (Exception ex)
                            {
                                ErrorString = "Invalid security access.";
                                return retObj;
                            }
                        }
                        MemoryStream stream4 = new MemoryStream(tmpArray3);

                        // The reply type differs from the request type. Only its Status,
                        // ErrorString and Properties fields are used here.
                        var oscrObj = Serializer.Deserialize<KeyGUID_OPC_Properties>(stream4);

                        // When Status is false, the service's own ErrorString is passed to the
                        // caller and every slot stays null.
                        if (oscrObj.Status)
                        {
                            // Only the first properties entry is read, even if the reply holds
                            // more than one.
                            if (oscrObj.Properties.Length > 0)
                            {
                                // Each slot is filled only when the reply's matching Include flag
                                // is set. A property the caller asked for but the service left out
                                // stays null.
                                if (oscrObj.Properties[0].IncludeDataType)
                                {
                                    retObj[0] = oscrObj.Properties[0].DataTypeAsInt;
                                }
                                if (oscrObj.Properties[0].IncludeScanRate)
                                {
                                    retObj[1] = oscrObj.Properties[0].ScanRate;
                                }
                                if (oscrObj.Properties[0].IncludeDescription)
                                {
                                    retObj[2] = oscrObj.Properties[0].Description;
                                }
                                if (oscrObj.Properties[0].IncludeUnits)
                                {
                                    retObj[3] = oscrObj.Properties[0].Units;
                                }
                                // EU info is read only when the EU type is 2 or higher. Example:
                                // EUTypeAsInt 1 puts 1 in slot 4 and "" in slot 5; EUTypeAsInt 2
                                // with IncludeEUInfo set goes on to decode EUInfoAsBytes.
                                if (oscrObj.Properties[0].IncludeEUType)
                                {
                                    retObj[4] = oscrObj.Properties[0].EUTypeAsInt;
                                    if (oscrObj.Properties[0].IncludeEUInfo && oscrObj.Properties[0].EUTypeAsInt >= 2)
                                    {
                                        Object eup = null;
                                        if (oscrObj.Properties[0].EUInfoAsBytes != null)
                                        {
                                            // In this transport, EU info arrives as UTF-8 JSON
                                            // text, not as an object, so it is decoded and parsed
                                            // before use.
                                            var tmpEUstring = System.Text.Encoding.UTF8.GetString(oscrObj.Properties[0].EUInfoAsBytes);
                                            eup = Newtonsoft.Json.JsonConvert.DeserializeObject<Object>(tmpEUstring);
                                            // Only a JSON array whose items are all strings
                                            // becomes string[]. Example: ["Off","On"] becomes
                                            // {"Off","On"}. An empty array passes the All test and
                                            // becomes an empty string[]. An object, a number or a
                                            // mixed array stays a JToken and produces "" below.
                                            if (eup is Newtonsoft.Json.Linq.JArray && ((Newtonsoft.Json.Linq.JArray)eup).All(t => t.Type == Newtonsoft.Json.Linq.JTokenType.String))
                                            {
                                                eup = ((Newtonsoft.Json.Linq.JArray)eup).ToObject<string[]>();
                                            }
                                            // Only a string[] reaches GetStringFromArrayOfStrings.
                                            // Every other shape writes "" to slot 5, so the slot
                                            // is never left holding a raw JSON token.
                                            if (eup.GetType().IsArray)
                                            {
                                                if (eup.GetType().GetElementType() == typeof(string))
                                                {
                                                    var SomeArray = (string[])eup;
                                                    retObj[5] = GetStringFromArrayOfStrings(SomeArray);
                                                }
                                                else
                                                {
                                                    retObj[5] = "";
                                                }
                                            }
                                            else
                                            {
                                                retObj[5] = "";
                                            }
                                        }
                                        else
                                        {
                                            retObj[5] = "";
                                        }
                                    }
                                    else
                                    {
                                        retObj[5] = "";
                                    }
                                }
                                else
                                {
                                    retObj[5] = "";
                                }
                                // Returns with ErrorString still "Success", including when some
                                // slots stayed null because the reply did not flag them.
                                return retObj;
                            }
                            else
                            {
                                // Status was true but the list was empty. The caller gets a fixed
                                // message and an array of nulls.
                                ErrorString = "Properites were not returned";
                                return retObj;
                            }
                        }
                        else
                        {
                            ErrorString = oscrObj.ErrorString;
                            return retObj;
                        }
                    }
                    else
                    {
                        // Legacy transport: the request is a positional object array. On success,
                        // the reply is an array whose element 0 is the status text.
                        object[] SendOPCData = null;

                        // The hosted form puts 2, 1, the host name and "" before the command name;
                        // the local form puts only 1. The inner argument array is the same in both
                        // forms.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            SendOPCData = new object[] { 2, 1, RemoteSCADAHostingName, "",
                            "SecureGetPropertyItems",
                            new object[] { 1, theUser(), theEncryptedPassword(), "localhost",
                                AppGUID, ServerName, URL, ReturnBools }
                        };
                            // ClassByteConvert turns the array into bytes and back. The result is
                            // cast into retRetObj for the index-based parsing below.
                            retRetObj = ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendOPCData)));
                        }
                        else
                        {
                            SendOPCData = new object[] { 1, "SecureGetPropertyItems",
                                new object[] { 1, theUser(), theEncryptedPassword(),
                                "localhost", AppGUID, ServerName, URL, ReturnBools } };
                            retRetObj = ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendOPCData)));
                        }

                        // A null reply is reported with its own message and does not pass through
                        // the catch, so the connection stays cached.
                        if (retRetObj == null)
                        {
                            ErrorString = "Error obtaining OPC Properties";
                            return retObj;
                        }
                        // Reply layout: element 0 is the status text. On failure, element 1
                        // carries the message that is copied into ErrorString.
                        if (Convert.ToString(retRetObj[0]) == "Success")
                        {
                            // Drops the status element so that RetValues[k] equals retRetObj[k +
                            // 1]. Example: a 15-element reply gives 14 entries, since FinalSize -
                            // 2 + 1 is FinalSize - 1.
                            int FinalSize = retRetObj.GetLength(0);
                            object[] RetValues = new object[FinalSize - 2 + 1];
                            for (int i = 1; i < retRetObj.GetLength(0); i++)
                            {
                                RetValues[i - 1] = retRetObj[i];
                            }

                            int valindex = 0;
                            int CbIndex = 0;

                            // For property i, the reply flag is at RetValues[2i + 2] and the value
                            // at RetValues[2i + 3]. Example: i = 3 (units) reads flags at 8 and
                            // value at 9, which are retRetObj[9] and [10]. At i = 5 the value
                            // index is 13, so a full reply needs at least 15 elements;
                            // RetValues[0] and [1] are never read.
                            for (int i = 0; i <= 5; i++)
                            {
                                valindex = i * 2 + 2;

                                // A property is copied only when both the caller's flag and the
                                // reply's flag are true. The (bool) cast throws if the reply holds
                                // anything else at that index, and the outer catch then handles
                                // it.
                                if (ReturnBools[i] && (bool)RetValues[valindex])
                                {
                                    switch (i)
                                    {
                                        case 0:
                                            retObj[0] = RetValues[valindex + 1];
                                            break;
                                        case 1:
                                            retObj[1] = RetValues[valindex + 1];
                                            break;
                                        case 2:
                                            retObj[2] = RetValues[valindex + 1];
                                            break;
                                        case 3:
                                            retObj[3] = RetValues[valindex + 1];
                                            break;
                                        case 4:
                                            // Stores the raw EU type and also converts it to an
                                            // int for the i = 5 step. If the conversion fails, the
                                            // exception is swallowed, slot 4 keeps the raw value,
                                            // and CbIndex stays 0.
                                            try
                                            {
                                                retObj[4] = RetValues[valindex + 1];
                                                CbIndex = Convert.ToInt32(RetValues[valindex + 1]);
                                            }
                                            catch (Exception ex)
                                            {
                                            }
                                            break;
                                        // Depends on the loop running i = 4 before i = 5. CbIndex
                                        // keeps its starting 0 when the reply did not flag the EU
                                        // type, and then slot 5 becomes "".
                                        case 5:
                                            if (CbIndex >= 2)
                                            {
                                                try
                                                {
                                                    // In this transport, EU info arrives as an object
                                                    // already, with no JSON decoding. Only a string[] is
                                                    // passed to GetStringFromArrayOfStrings; anything
                                                    // else yields "".
                                                    Object eup = RetValues[valindex + 1];
                                                    if (eup.GetType().IsArray)
                                                    {
                                                        if (eup.GetType().GetElementType() == typeof(string))
                                                        {
                                                            var SomeArray = (string[])eup;
                                                            retObj[5] = GetStringFromArrayOfStrings(SomeArray);
                                                        }
                                                        else
                                                        {
                                                            retObj[5] = "";
                                                        }
                                                    }
                                                    else
                                                    {
                                                        retObj[5] = "";
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    // Any failure while reading EU info, such as a null
                                                    // value, is swallowed here. It leaves "" in slot 5
                                                    // and does not end the whole call.
                                                    retObj[5] = "";
                                                }
                                            }
                                            else
                                            {
                                                retObj[5] = "";
                                            }
                                            break;
                                    }
                                }
                            }
                            // ErrorString is still "Success" at this point, whichever slots were
                            // filled.
                            return retObj;
                        }
                        else
                        {
                            // Passes on the service's failure text from reply element 1; every
                            // slot stays null.
                            ErrorString = Convert.ToString(retRetObj[1]);
                            return retObj;
                        }
                    }
                }
                else
                {
                    // Reached for any version below 128, including 0, which the catch below sets
                    // after a failure.
                    ErrorString = "The version of FENREVEL Service does not support this function";
                    return retObj;
                }
            }
            catch (System.Exception ex)
            {
                // Resets the shared version and removes the cached connection. The node name is
                // mapped from "" back to "localhost" because it was cleared above for the local
                // case. Errors from Remove are ignored so that the message below is still set.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(string.IsNullOrEmpty(NetworkNode) ? "localhost" : NetworkNode);
                }
                catch
                {
                }
                // The exception text is added after a CRLF so the caller can tell a transport
                // failure from a service-reported error.
                ErrorString = "Error obtaining OPC Item Properties" + "\r\n" + "Exception: " + ex.Message;
                return retObj;
            }
        }

        /// <summary>
        /// Shortest overload: browses through the local service with no hosting name. Its
        /// ErrorString is a local variable, so the caller can see a failure only as an empty
        /// returned array.
        /// </summary>
        [Description("The OPCUABrowse Function returns an object array of sub arrays containing folder and variable information for nodes returned from an OPC UA Server.\rReturns object array containing 2 object arrays, 1 for folders and one for variables.\rFolders array contains 2 string arrays with folder names and folder node ids.\rVariables array contains 6 string arrays with variable names, variable node ids, variable namespaces, variable descriptions, variable data types, and variable id types.\rReturns empty array if the FENREVEL Service is not reachable.\rServerURL is the url of the server to browse.\rSecurityProfile is the security profile of the server to browse.\rNodeID is the starting position to browse.\rGetOnlyVariables will return only variables and not folders.\rGetAllNodes will return all nodes and subnodes from the starting position specified.\rUseSecurity to use best security avaiable.\rUseUserSecurity to specify a username and password for security.\rUserName is the username when UseUserSecurity is set.\rPassword is the password when UseUserSecurity is set.\rDomainNameOverride is the domain name to allow if the certificate is invalid.\rAllowInvalidCertificate is an override on security to allow connection if invalid certificate from server.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public Object[] OPCUABrowse(string ServerURL, string SecurityProfile, string NodeID, bool GetOnlyVariables, bool GetAllNodes, bool UseSecurity, bool UseUserSecurity, string UserName, string Password, string DomainNameOverride, bool AllowInvalidCertificate)
        {
            // This local value is thrown away after the call; localOPCUABrowse overwrites it in
            // any case.
            string ErrorString = "Success";
            return localOPCUABrowse(ServerURL, SecurityProfile, NodeID, GetOnlyVariables, GetAllNodes, UseSecurity, UseUserSecurity, UserName, Password, DomainNameOverride, AllowInvalidCertificate, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Same as the shortest overload, but lets the caller pick the node. A null or empty node
        /// falls back to "localhost".
        /// </summary>
        [Description("The OPCUABrowse Function returns an object array of sub arrays containing folder and variable information for nodes returned from an OPC UA Server.\rReturns object array containing 2 object arrays, 1 for folders and one for variables.\rFolders array contains 2 string arrays with folder names and folder node ids.\rVariables array contains 6 string arrays with variable names, variable node ids, variable namespaces, variable descriptions, variable data types, and variable id types.\rReturns empty array if the FENREVEL Service is not reachable.\rServerURL is the url of the server to browse.\rSecurityProfile is the security profile of the server to browse.\rNodeID is the starting position to browse.\rGetOnlyVariables will return only variables and not folders.\rGetAllNodes will return all nodes and subnodes from the starting position specified.\rUseSecurity to use best security avaiable.\rUseUserSecurity to specify a username and password for security.\rUserName is the username when UseUserSecurity is set.\rPassword is the password when UseUserSecurity is set.\rDomainNameOverride is the domain name to allow if the certificate is invalid.\rAllowInvalidCertificate is an override on security to allow connection if invalid certificate from server.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public Object[] OPCUABrowse(string ServerURL, string SecurityProfile, string NodeID, bool GetOnlyVariables, bool GetAllNodes, bool UseSecurity, bool UseUserSecurity, string UserName, string Password, string DomainNameOverride, bool AllowInvalidCertificate, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localOPCUABrowse(ServerURL, SecurityProfile, NodeID, GetOnlyVariables, GetAllNodes, UseSecurity, UseUserSecurity, UserName, Password, DomainNameOverride, AllowInvalidCertificate, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Adds a by-reference ErrorString so the caller can see the outcome. Filling in "Success"
        /// for an empty value has no lasting effect, because localOPCUABrowse sets it again before
        /// any work.
        /// </summary>
        [Description("The OPCUABrowse Function returns an object array of sub arrays containing folder and variable information for nodes returned from an OPC UA Server.\rReturns object array containing 2 object arrays, 1 for folders and one for variables.\rFolders array contains 2 string arrays with folder names and folder node ids.\rVariables array contains 6 string arrays with variable names, variable node ids, variable namespaces, variable descriptions, variable data types, and variable id types.\rReturns empty array if the FENREVEL Service is not reachable.\rServerURL is the url of the server to browse.\rSecurityProfile is the security profile of the server to browse.\rNodeID is the starting position to browse.\rGetOnlyVariables will return only variables and not folders.\rGetAllNodes will return all nodes and subnodes from the starting position specified.\rUseSecurity to use best security avaiable.\rUseUserSecurity to specify a username and password for security.\rUserName is the username when UseUserSecurity is set.\rPassword is the password when UseUserSecurity is set.\rDomainNameOverride is the domain name to allow if the certificate is invalid.\rAllowInvalidCertificate is an override on security to allow connection if invalid certificate from server.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public Object[] OPCUABrowse(string ServerURL, string SecurityProfile, string NodeID, bool GetOnlyVariables, bool GetAllNodes, bool UseSecurity, bool UseUserSecurity, string UserName, string Password, string DomainNameOverride, bool AllowInvalidCertificate, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localOPCUABrowse(ServerURL, SecurityProfile, NodeID, GetOnlyVariables, GetAllNodes, UseSecurity, UseUserSecurity, UserName, Password, DomainNameOverride, AllowInvalidCertificate, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full overload and the only one that passes a hosting name. A non-empty
        /// RemoteSCADAHostingName routes the request through that host in both transports.
        /// </summary>
        [Description("The OPCUABrowse Function returns an object array of sub arrays containing folder and variable information for nodes returned from an OPC UA Server.\rReturns object array containing 2 object arrays, 1 for folders and one for variables.\rFolders array contains 2 string arrays with folder names and folder node ids.\rVariables array contains 6 string arrays with variable names, variable node ids, variable namespaces, variable descriptions, variable data types, and variable id types.\rReturns empty array if the FENREVEL Service is not reachable.\rServerURL is the url of the server to browse.\rSecurityProfile is the security profile of the server to browse.\rNodeID is the starting position to browse.\rGetOnlyVariables will return only variables and not folders.\rGetAllNodes will return all nodes and subnodes from the starting position specified.\rUseSecurity to use best security avaiable.\rUseUserSecurity to specify a username and password for security.\rUserName is the username when UseUserSecurity is set.\rPassword is the password when UseUserSecurity is set.\rDomainNameOverride is the domain name to allow if the certificate is invalid.\rAllowInvalidCertificate is an override on security to allow connection if invalid certificate from server.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public Object[] OPCUABrowse(string ServerURL, string SecurityProfile, string NodeID, bool GetOnlyVariables, bool GetAllNodes, bool UseSecurity, bool UseUserSecurity, string UserName, string Password, string DomainNameOverride, bool AllowInvalidCertificate, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localOPCUABrowse(ServerURL, SecurityProfile, NodeID, GetOnlyVariables, GetAllNodes, UseSecurity, UseUserSecurity, UserName, Password, DomainNameOverride, AllowInvalidCertificate, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns either an empty array on any failure, or a two-element array. Element 0 holds
        /// {folder names, folder node IDs}, and element 1 holds six arrays of variable names, node
        /// IDs, namespaces, descriptions, data types and ID types. ErrorString starts as "Success"
        /// and is overwritten on every failure branch.
        /// </summary>
        private Object[] localOPCUABrowse(string ServerURL, string SecurityProfile, string NodeID, bool GetOnlyVariables, bool GetAllNodes, bool UseSecurity, bool UseUserSecurity, string UserName, string Password, string DomainNameOverride, bool AllowInvalidCertificate, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The same zero-length array is returned on every failure path, so callers can test
            // Length == 0.
            object[] retvals = new object[0];
            object[] retRetObj = null;

            // Positional argument block used only by the legacy transport; its order is the
            // contract the service reads. A null NodeID is sent as "", which is also done for the
            // protobuf field.
            Object[] sendData = { (int)FENREVELProtobufCommands.OASOPCUABrowse.BrowseOPCServerForNodes, ServerURL, UseSecurity, DomainNameOverride, ((NodeID == null) ? "" : NodeID), GetOnlyVariables, UseUserSecurity, UserName, Password, GetAllNodes, SecurityProfile, AllowInvalidCertificate };

            // The node name is always non-empty from here on, so the catch can use it directly as
            // the cache key.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF objOPCWCF = null;

            ErrorString = "Success";

            try
            {
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // OPC UA browsing needs service version 218 or higher; lower versions go to the
                // else branch with a message.
                if (m_LastWelreZoVersion >= 218)
                {
                    // Same transport choice as the properties lookup: protobuf from version 300
                    // when the connection supports it.
                    if (m_LastWelreZoVersion >= 300 && objOPCWCF.UseProtobuf())
                    {
                        // New Protobuf method
                        MemoryStream stream1 = new MemoryStream();

                        OPC_UA_Browse newEntryData = new OPC_UA_Browse();
                        // Browse requests use contract version 5, unlike the properties request,
                        // which uses 1.
                        newEntryData.Version = 5;
                        // Same credential rules as the properties request. Below 311 the
                        // credentials go in the payload; from 311 with a hosting name, the user is
                        // blank and the AB string is used; otherwise neither field is set.
                        if (m_LastWelreZoVersion < 311)
                        {
                            newEntryData.UserName = theUser();
                            newEntryData.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            newEntryData.UserName = "";
                            newEntryData.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        newEntryData.ServerURL = ServerURL;
                        // The field name is used as the protobuf contract spells it; its value is
                        // the caller's UseSecurity flag.
                        newEntryData.UseSecurtiy = UseSecurity;
                        newEntryData.DomainNameSecurityOverride = DomainNameOverride;
                        newEntryData.StartingNodeID = ((NodeID == null) ? "" : NodeID);
                        newEntryData.GetOnlyVariables = GetOnlyVariables;
                        newEntryData.UseUsername = UseUserSecurity;
                        newEntryData.OPCUAUsername = UserName;
                        newEntryData.OPCUAPassword = Password;
                        newEntryData.GetAllItems = GetAllNodes;
                        // The caller's SecurityProfile is sent in the EndPoint field.
                        newEntryData.EndPoint = SecurityProfile;
                        newEntryData.AllowInvalidCertificate = AllowInvalidCertificate;

                        Serializer.Serialize(stream1, newEntryData);

                        byte[] tmpArray1 = stream1.ToArray();

                        MemoryStream stream2 = new MemoryStream();

                        FENREVELPacket ODPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ODPacket.Version = 2;
                            ODPacket.LDCMode = 1;
                            ODPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            ODPacket.Version = 1;
                        }
                        ODPacket.CommandNumber = (int)FENREVELProtobufCommands.FENREVELCommands.OPCUABrowse;
                        ODPacket.DataAsBytes = tmpArray1;

                        Serializer.Serialize(stream2, ODPacket);

                        byte[] tmpArray2 = stream2.ToArray();

                        // Unlike the properties reply, this reply is deserialized straight away,
                        // with no ConfigUnPack step, whatever the version.
                        byte[] tmpArray3 = objOPCWCF.SecureFENREVELProtobuf(tmpArray2, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));

                        MemoryStream stream3 = new MemoryStream(tmpArray3);
                        var oscrObj = Serializer.Deserialize<OPC_UA_Browse_Result>(stream3);

                        // On success, the six variable arrays come back in the same order as the
                        // legacy transport builds them, so callers get one shape from either
                        // transport.
                        if (oscrObj.Success)
                        {
                            object[] RetArray1 = new object[] { oscrObj.FolderNames, oscrObj.FolderNodeIDs };
                            object[] RetArray2 = new object[] { oscrObj.VariableNames, oscrObj.VariableNodeIDs, oscrObj.VariableNamespaces, oscrObj.VariableDescriptions, oscrObj.VariableDataTypes, oscrObj.VariableIdTypes };

                            return new object[] { RetArray1, RetArray2 };
                        }
                        else
                        {
                            ErrorString = oscrObj.ErrorString;
                            return retvals;
                        }
                    }
                    else
                    {
                        // Legacy transport: only retRetObj is set here. The reply is parsed after
                        // the try block, which is why control falls through rather than returning.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            object[] SendOPCData = { 2, 1, RemoteSCADAHostingName, "",
                            "OPCUABrowse",
                            new object[] { 1, theUser(), theEncryptedPassword(), sendData
                            }
                        };
                            retRetObj = ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendOPCData)));
                        }
                        else
                        {
                            object[] SendOPCData = { 1, "OPCUABrowse", new object[]
                            { 1, theUser(), theEncryptedPassword(), sendData } };
                            retRetObj = ClassByteConvert.FromByte(objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendOPCData)));
                        }
                    }
                }
                else
                {
                    // Versions 1 through 217 get the "does not support OPC UA" message; a version
                    // of 0 gets the "not reachable" message.
                    if (m_LastWelreZoVersion >= 1)
                    {
                        ErrorString = "The version of FENREVEL Engine does not support OPC UA";
                    }
                    else
                    {
                        ErrorString = "The FENREVEL Engine is not reachable";
                    }
                    return retvals;
                }
            }
            catch (System.Exception ex)
            {
                // Resets the shared version and removes this node's cached connection. NetworkNode
                // cannot be empty here, so no mapping back to "localhost" is needed, unlike the
                // properties path.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error obtaining nodes from OPC UA Server" + "\r\n" + "Exception: " + ex.Message;
                return retvals;
            }

            // Only the legacy transport reaches this point, because every protobuf and version
            // branch returns inside the try.
            if (retRetObj == null)
            {
                ErrorString = "Error obtaining access to FENREVEL Engine for nodes from OPC UA Server";
                return retvals;
            }
            // Reply layout: [0] status text, [1] element count, [2] and [3] folder arrays, [4] to
            // [8] variable arrays, and [9] ID types when present.
            if (Convert.ToString(retRetObj[0]) == "Success")
            {
                // An element count below 2 means the reply has no ID-type array. VariableIdTypes
                // then stays empty so that the variables result still has six entries. Example: a
                // count of 1 reads only indices 0 through 8.
                int uaElements = Convert.ToInt32(retRetObj[1]);

                // These casts run after the try block, so an InvalidCastException from a reply of
                // the wrong shape is not handled by its catch and reaches the caller.
                string[] FolderNames = (string[])retRetObj[2];
                string[] FolderNodeIDs = (string[])retRetObj[3];
                string[] VariableNames = (string[])retRetObj[4];
                string[] VariableNodeIDs = (string[])retRetObj[5];
                string[] VariableNamespaces = (string[])retRetObj[6];
                string[] VariableDescriptions = (string[])retRetObj[7];
                string[] VariableDataTypes = (string[])retRetObj[8];
                string[] VariableIdTypes = new string[0];
                if (uaElements >= 2)
                {
                    VariableIdTypes = (string[])retRetObj[9];
                }

                object[] RetArray1 = new object[] { FolderNames, FolderNodeIDs };
                object[] RetArray2 = new object[] { VariableNames, VariableNodeIDs, VariableNamespaces, VariableDescriptions, VariableDataTypes, VariableIdTypes };

                return new object[] { RetArray1, RetArray2 };
            }
            // On a non-success reply, element 1 holds the error text and the empty array is
            // returned.
            ErrorString = Convert.ToString(retRetObj[1]);
            return retvals;
        }

        /// <summary>
        /// Group-name overloads: each one fills in defaults and forwards to localGetGroupNames.
        /// This one passes an empty ReferenceGroup, the local node and no hosting name, and keeps
        /// ErrorString private to itself.
        /// </summary>
        [Description("The GetGroupNames Function returns a list of Groups in the specified ReferenceGroup path.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Groups in the ReferenceGroup.\rReferenceGroup is a string of the Group path to retrieve the Groups from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetGroupNames()
        {
            string ErrorString = "Success";
            return localGetGroupNames("", "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Uses the given ReferenceGroup on the local node. The outcome text is not returned to the
        /// caller.
        /// </summary>
        [Description("The GetGroupNames Function returns a list of Groups in the specified ReferenceGroup path.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Groups in the ReferenceGroup.\rReferenceGroup is a string of the Group path to retrieve the Groups from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetGroupNames(string ReferenceGroup)
        {
            string ErrorString = "Success";
            return localGetGroupNames(ReferenceGroup, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// A null or empty node falls back to "localhost" before forwarding. There is no hosting
        /// name, and ErrorString stays local.
        /// </summary>
        [Description("The GetGroupNames Function returns a list of Groups in the specified ReferenceGroup path.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Groups in the ReferenceGroup.\rReferenceGroup is a string of the Group path to retrieve the Groups from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetGroupNames(string ReferenceGroup, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localGetGroupNames(ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Adds a by-reference ErrorString; an empty value is set to "Success" before forwarding.
        /// </summary>
        [Description("The GetGroupNames Function returns a list of Groups in the specified ReferenceGroup path.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Groups in the ReferenceGroup.\rReferenceGroup is a string of the Group path to retrieve the Groups from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetGroupNames(string ReferenceGroup, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetGroupNames(ReferenceGroup, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Full overload and the only group-name form that forwards a hosting name; the node and
        /// ErrorString defaults match the shorter forms.
        /// </summary>
        [Description("The GetGroupNames Function returns a list of Groups in the specified ReferenceGroup path.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Groups in the ReferenceGroup.\rReferenceGroup is a string of the Group path to retrieve the Groups from.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetGroupNames(string ReferenceGroup, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetGroupNames(ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

    }
}
