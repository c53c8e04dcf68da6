/*
 * Recipe CSV export and import and Report Group add and remove calls are sent to a FENREVEL
 * service, either on a network node or routed through a remote hosting name, and the outcome is
 * folded into a return value plus an ErrorString message. Each public overload only fills in
 * defaults: a blank NetworkNode becomes "localhost", a missing ErrorString becomes "Success", and
 * a missing remote host becomes "". It then delegates to a private local method. Every local
 * method follows the same path. It gets a proxy from GetOPCWCF, reads the shared
 * m_LastWelreZoVersion to choose between a two-layer protobuf packet and a legacy serialized
 * object array, and maps the reply's status element to the result. On any exception, the local
 * method sets m_LastWelreZoVersion to 0 and removes the node's entry from m_colOPCWCF, so these
 * methods share and change connection state held elsewhere in Config.
 */
using System;
using System.Collections.Generic;

using System.IO;

using System.Security.Principal;
using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Security;
using System.Net.Http.Headers;
using System.Text.RegularExpressions;
using System.Runtime.CompilerServices;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {
        #region  RecipeCSV

        /// <summary>
        /// Shortest export overload: it always uses an empty remote host name, and its error text
        /// stays in a local variable, so on failure the caller sees only the empty array and not
        /// the reason.
        /// </summary>
        [Description("The RecipeCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Recipe Group." + "\r" + "This function is to be used in conjuction with the RecipeCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] RecipeCSVExport(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // This local is passed by ref only to satisfy the shared signature, and its final
            // value is discarded when the method returns.
            string ErrorString = "Success";
            return localRecipeCSVExport(NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Same as the short overload, but the caller's ErrorString receives the outcome, which is
        /// "Success" or the message set by localRecipeCSVExport.
        /// </summary>
        [Description("The RecipeCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Recipe Group." + "\r" + "This function is to be used in conjuction with the RecipeCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] RecipeCSVExport(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localRecipeCSVExport(NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The only export overload that can route the request through a remote hosting name; an
        /// empty or null name gives the same behavior as a direct node call.
        /// </summary>
        [Description("The RecipeCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a Recipe Group." + "\r" + "This function is to be used in conjuction with the RecipeCSVHeaderString Function." + "\r" + "Returns Empty Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] RecipeCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localRecipeCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Builds and sends the export request, then strips the leading status element from the
        /// reply. The result holds only the CSV rows on success, and it is an empty array on every
        /// failure path, so the caller never gets null.
        /// </summary>
        string[] localRecipeCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Shared empty result that is returned for the unreachable case, the exception case
            // and any reply that was not a success.
            string[] StringValues = new string[0];
            // This stays null unless the service reply starts with "Success"; the check at the end
            // of the method turns null into the empty array.
            string[] retValue = null;

            // The node name is normalized again here, so the connection lookup and the cache
            // removal in the catch block use the same key even if a caller passes a blank name.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF WelreZo = null;
            // Any value the caller passed in is overwritten; after this, only failure branches
            // change the value.
            ErrorString = "Success";
            try
            {
                // Gets the proxy for this node and optional remote host; if it throws, the catch
                // block below handles the failure like any other exception.
                WelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // m_LastWelreZoVersion is read right after GetOPCWCF, which is expected to
                // refresh it for this node. Below version 128 the service is treated as
                // unreachable, and the method returns an empty array without contacting it.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] aRetValue = null;
                    // The protobuf packet is used only when the version is at least 300 and the
                    // proxy also reports UseProtobuf; otherwise the legacy object-array call is
                    // made, with or without a remote host.
                    if (m_LastWelreZoVersion >= 300 && WelreZo.UseProtobuf())
                    {
                        // The inner record carries a format version of 1 and, depending on the
                        // server version handled just below, the credentials.
                        Ver_User_Pass LocalRecord = new Ver_User_Pass();
                        LocalRecord.Version = 1;
                        // Credentials are carried inside the record only for servers below version
                        // 311. At 311 and above, a cloud call sends an empty user name and the
                        // derived credential value instead. A direct call at 311 and above leaves
                        // both fields unset, and the credentials travel only as arguments to
                        // SecureFENREVELProtobuf.
                        if (m_LastWelreZoVersion < 311)
                        {
                            LocalRecord.UserName = theUser();
                            LocalRecord.EncryptedPassword = theEncryptedPassword();
                        } else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            LocalRecord.UserName = "";
                            LocalRecord.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // Serialization happens in two layers: the inner record's bytes become
                        // DataAsBytes of the outer FENREVELPacket, which is written to a new
                        // stream so the two payloads do not mix.
                        System.IO.MemoryStream tmpStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass>(tmpStream, LocalRecord);
                        byte[] PBData = tmpStream.ToArray();
                        tmpStream = new System.IO.MemoryStream();
                        FENREVELPacket Record = new FENREVELPacket();
                        // A remote host name turns the packet into version 2 with LDCMode 1 and
                        // the host in LDCHost; a direct call keeps version 1 and leaves those
                        // routing fields unset.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Record.Version = 2;
                            Record.LDCMode = 1;
                            Record.LDCHost = RemoteSCADAHostingName;
                        } else {
                            Record.Version = 1;
                        }
                        // Export sends command 231 with the inner record as its data.
                        Record.CommandNumber = 231;
                        Record.DataAsBytes = PBData;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(tmpStream, Record);
                        byte[] o = tmpStream.ToArray();
                        // Credentials are also passed as separate arguments, together with a flag
                        // that is true only when a remote host name was given.
                        byte[] retBytes = WelreZo.SecureFENREVELProtobuf(o, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // Records an unpack failure so that the deserialization step below is
                        // skipped and the synthetic error reply is kept.
                        bool Exception = false;
                        // From version 311 on, the reply bytes must go through ConfigUnPack before
                        // they can be deserialized as a string array.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // The second unpack argument depends on routing: for a remote host it
                            // is the same derived credential value used as the key, and for a
                            // direct call it is the proxy's BaseInstanceID.
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } else {
                                instanceID = WelreZo.BaseInstanceID();
                            }
                            try
                            {
                                // The key is derived from the user and encrypted password, so it
                                // has to match what the service used when it packed the reply.
                                retBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, retBytes);
                            } catch (Exception e)
                            {
                                aRetValue = new string[2];
                                aRetValue[0] = "Error";
                                aRetValue[1] = "Invalid security access.";
                                Exception = true;
                            }
                        }
                        if (!Exception)
                        {
                            // A successful protobuf reply is a string array whose first element is
                            // the status and whose remaining elements are the data.
                            System.IO.MemoryStream tmpRetStream = new System.IO.MemoryStream(retBytes);
                            aRetValue = ProtoBuf.Serializer.Deserialize<string[]>(tmpRetStream);
                        }
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The legacy call to a remote host uses a six-element array (2, 1, host,
                        // "", method name, arguments), and the arguments again start with 1
                        // followed by the user and encrypted password.
                        aRetValue = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[6] { 2, 1, RemoteSCADAHostingName, "", "SecureGetCSVRecipeStrings", new object[3] { 1, theUser(), theEncryptedPassword() } })));
                    } else {
                        // The legacy direct call uses a three-element array: 1, the method name,
                        // and the same argument array.
                        aRetValue = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[3] { 1, "SecureGetCSVRecipeStrings", new object[3] { 1, theUser(), theEncryptedPassword() } })));
                    }
                    // A null reply is reported with a fixed message, and the method returns the
                    // empty array because retValue stays null.
                    if ((aRetValue == null))
                    {
                        ErrorString = "Error Exporting Recipes";
                    } else if ((aRetValue[0] == "Success"))
                    {
                        // The result has one slot fewer than the reply because the status element
                        // is dropped. For example, with the reply {"Success","a,b","c,d"}, the
                        // length is 3 and the result has 2 slots.
                        retValue = new string[aRetValue.GetLength(0) - 1];
                        int i;
                        {
                            var withBlock = aRetValue.GetLength(0) - 1;
                            // Tracing that example: i runs from 1 to 2, so retValue[0]="a,b" and
                            // retValue[1]="c,d". A reply of just {"Success"} gives a zero-length
                            // array, and that array is returned as is.
                            for (i = 1; i <= withBlock; i++)
                                retValue[i - 1] = aRetValue[i];
                        }
                    } else {
                        // A failure reply is expected to carry its message in element 1; a reply
                        // with only one element would throw here, and the catch block would handle
                        // it as an exception.
                        ErrorString = aRetValue[1];
                    }
                } else {
                    // Returns right away, so the caller gets the empty array with this message and
                    // the connection cache is not touched.
                    ErrorString = "Unable to access service";
                    return StringValues;
                }
            } catch (Exception ex)
            {
                // Resetting the version to 0 means the stored value no longer reports a usable
                // service until GetOPCWCF sets it again.
                m_LastWelreZoVersion = 0;
                try
                {
                    // Removes the cached proxy stored under the node name (the remote host name is
                    // not part of the key); if the removal throws, that is ignored so the error
                    // message below is still set.
                    m_colOPCWCF.Remove(NetworkNode);
                } catch
                {
                }
                // The message is the operation's fixed error text, then CR LF, then the exception
                // message. For example: "Error Exporting Recipes\r\nException: <message>".
                ErrorString = "Error Exporting Recipes" + '\r' + '\n' + "Exception: " + ex.Message;
                return StringValues;
            }
            // Turns the null result of a null or failed reply into the shared empty array.
            if (retValue == null)
                return StringValues;

            return retValue;
        }
        /// <summary>
        /// Shortest import overload: it always targets localhost with no remote host, and the
        /// caller cannot see ErrorString, only the returned status text.
        /// </summary>
        [Description("The RecipeCSVImport Function is used to import comma-separated strings to the Recipe configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the RecipeCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Recipe Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RecipeCSVImport(string[] CSVStrings)
        {
            string ErrorString = "Success";
            return localRecipeCSVImport(CSVStrings, "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// Same as the short overload but for a chosen node, where a blank name still means
        /// localhost; ErrorString is still kept internal.
        /// </summary>
        [Description("The RecipeCSVImport Function is used to import comma-separated strings to the Recipe configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the RecipeCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Recipe Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RecipeCSVImport(string[] CSVStrings, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return localRecipeCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The caller's ErrorString receives "Success" or the failure message, while the return
        /// value carries the service's status text.
        /// </summary>
        [Description("The RecipeCSVImport Function is used to import comma-separated strings to the Recipe configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the RecipeCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Recipe Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RecipeCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localRecipeCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The only import overload that can route through a remote hosting name.
        /// </summary>
        [Description("The RecipeCSVImport Function is used to import comma-separated strings to the Recipe configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the RecipeCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Recipe Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string RecipeCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localRecipeCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Sends the whole CSV array, header row included, to the service. It returns the service's
        /// status text on success and "" on every failure, with the reason placed in ErrorString.
        /// </summary>
        string localRecipeCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Stays "" unless the reply starts with "Success", so a null or failed reply also
            // returns an empty string.
            string retValue = "";

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF WelreZo = null;
            ErrorString = "Success";
            try
            {
                WelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] aRetValue = null;
                    if (m_LastWelreZoVersion >= 300 && WelreZo.UseProtobuf())
                    {
                        // Same credential rules as in export, by server version and routing, but
                        // this record type also carries the string array.
                        Ver_User_Pass_Strings LocalRecord = new Ver_User_Pass_Strings();
                        LocalRecord.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            LocalRecord.UserName = theUser();
                            LocalRecord.EncryptedPassword = theEncryptedPassword();
                        } else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            LocalRecord.UserName = "";
                            LocalRecord.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The array is sent unchanged; the header at index 0 is not checked here,
                        // and a null array is placed in the record as is.
                        LocalRecord.StringValues = CSVStrings;
                        System.IO.MemoryStream tmpStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass_Strings>(tmpStream, LocalRecord);
                        byte[] PBData = tmpStream.ToArray();
                        tmpStream = new System.IO.MemoryStream();
                        FENREVELPacket Record = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Record.Version = 2;
                            Record.LDCMode = 1;
                            Record.LDCHost = RemoteSCADAHostingName;
                        } else {
                            Record.Version = 1;
                        }
                        // Only direct calls to version 311 and above use command 1229 and wrap the
                        // inner bytes with ConfigPack, keyed by the derived credential value and
                        // BaseInstanceID; every other protobuf call sends command 229 with the
                        // bytes unwrapped.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Record.CommandNumber = 1229;
                            PBData = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), WelreZo.BaseInstanceID(), PBData);
                        } else {
                            Record.CommandNumber = 229;
                        }
                        Record.DataAsBytes = PBData;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(tmpStream, Record);
                        byte[] o = tmpStream.ToArray();
                        // The reply is deserialized straight into a string array, without the
                        // unpack step that export performs at version 311 and above.
                        byte[] retBytes = WelreZo.SecureFENREVELProtobuf(o, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        System.IO.MemoryStream tmpRetStream = new System.IO.MemoryStream(retBytes);
                        aRetValue = ProtoBuf.Serializer.Deserialize<string[]>(tmpRetStream);
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Legacy remote call: the same six-element layout as export, with the CSV
                        // array added as a fourth argument.
                        aRetValue = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[6] { 2, 1, RemoteSCADAHostingName, "", "SecureCSVImportRecipes", new object[4] { 1, theUser(), theEncryptedPassword(), CSVStrings } })));
                    } else {
                        // Legacy direct call with the three-element layout; the CSV array is again
                        // the last argument.
                        aRetValue = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[3] { 1, "SecureCSVImportRecipes", new object[4] { 1, theUser(), theEncryptedPassword(), CSVStrings } })));
                    }
                    if ((aRetValue == null))
                    {
                        ErrorString = "Error Importing Recipes";
                    } else {
                        if ((aRetValue[0] == "Success"))
                        {
                            // On success, element 1 is the service's status text, and it becomes
                            // the return value while ErrorString stays "Success".
                            retValue = aRetValue[1];
                        }
                        else
                        {
                            // On failure, element 1 becomes the error message, and the method
                            // still returns the "" default.
                            ErrorString = aRetValue[1];
                        }
                    }
                } else {
                    ErrorString = "Unable to access service";
                    // The unreachable case returns "" without touching the connection cache.
                    return "";
                }
                // This single return covers the success, null and failure-reply cases, which
                // differ only in retValue and ErrorString.
                return retValue;
            } catch (Exception ex)
            {
                // Same recovery as in export: the version is reset, the node's cached proxy is
                // removed with errors ignored, and "" is returned with the exception text.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                } catch
                {
                }
                ErrorString = "Error Importing Recipes" + '\r' + '\n' + "Exception: " + ex.Message;
                return "";
            }
        }
        #endregion

        #region  AddReportGroup

        /// <summary>
        /// Shortest add overload: it targets localhost, and the caller gets only the numeric code,
        /// not ErrorString.
        /// </summary>
        [Description("The AddReportGroup Function adds a Report Group to the existing Report configuration." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if successful." + "\r" + "Returns 0 if the Group already exists or adding the Group failed." + "\r" + "Group is the name of the Group to add." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddReportGroup(string Group)
        {
            string ErrorString = "Success";
            return localAddReportGroup(Group, "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// For a chosen node, where a blank name means localhost; the error text is still
        /// discarded.
        /// </summary>
        [Description("The AddReportGroup Function adds a Report Group to the existing Report configuration." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if successful." + "\r" + "Returns 0 if the Group already exists or adding the Group failed." + "\r" + "Group is the name of the Group to add." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddReportGroup(string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return localAddReportGroup(Group, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Exposes ErrorString, so a 0 result can be told apart as a null reply or a message from
        /// the service.
        /// </summary>
        [Description("The AddReportGroup Function adds a Report Group to the existing Report configuration." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if successful." + "\r" + "Returns 0 if the Group already exists or adding the Group failed." + "\r" + "Group is the name of the Group to add." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddReportGroup(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localAddReportGroup(Group, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The only add overload that can route through a remote hosting name.
        /// </summary>
        [Description("The AddReportGroup Function adds a Report Group to the existing Report configuration." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if successful." + "\r" + "Returns 0 if the Group already exists or adding the Group failed." + "\r" + "Group is the name of the Group to add." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AddReportGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localAddReportGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Maps the outcome to an int: 1 for a "Success" reply, 0 for a null or failed reply, and
        /// -1 when the service version is too low or any exception occurs.
        /// </summary>
        int localAddReportGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF WelreZo = null;
            ErrorString = "Success";
            try
            {
                WelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // This stays false unless the reply reports success, which makes 0 the default for
                // any completed call that does not succeed.
                bool retValue = false;
                // Adding a group needs only version 60, a lower minimum than the other operations
                // in this file.
                if (m_LastWelreZoVersion >= 60)
                {
                    string[] aRetValue = null;
                    if (m_LastWelreZoVersion >= 300 && WelreZo.UseProtobuf())
                    {
                        // A single-string record is used because the group name is the only data
                        // sent.
                        Ver_User_Pass_String LocalRecord = new Ver_User_Pass_String();
                        LocalRecord.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            LocalRecord.UserName = theUser();
                            LocalRecord.EncryptedPassword = theEncryptedPassword();
                        } else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            LocalRecord.UserName = "";
                            LocalRecord.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The group name is sent unchecked; an empty or null name goes to the
                        // service as is.
                        LocalRecord.StringValue = Group;
                        System.IO.MemoryStream tmpStream = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass_String>(tmpStream, LocalRecord);
                        byte[] PBData = tmpStream.ToArray();
                        tmpStream = new System.IO.MemoryStream();
                        FENREVELPacket Record = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Record.Version = 2;
                            Record.LDCMode = 1;
                            Record.LDCHost = RemoteSCADAHostingName;
                        } else {
                            Record.Version = 1;
                        }
                        // Adding a report group sends command 260, and the reply is deserialized
                        // without any unpack step.
                        Record.CommandNumber = 260;
                        Record.DataAsBytes = PBData;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(tmpStream, Record);
                        byte[] o = tmpStream.ToArray();
                        byte[] retBytes = WelreZo.SecureFENREVELProtobuf(o, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        System.IO.MemoryStream tmpRetStream = new System.IO.MemoryStream(retBytes);
                        aRetValue = ProtoBuf.Serializer.Deserialize<string[]>(tmpRetStream);
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Legacy remote call that sends the group name as the fourth argument
                        // after the credentials.
                        aRetValue = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[6] { 2, 1, RemoteSCADAHostingName, "", "SecureAddReport", new object[4] { 1, theUser(), theEncryptedPassword(), Group } })));
                    } else {
                        // Legacy direct call with the same arguments in the three-element layout.
                        aRetValue = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[3] { 1, "SecureAddReport", new object[4] { 1, theUser(), theEncryptedPassword(), Group } })));
                    }
                    // A null reply sets a fixed message and later yields 0, not -1.
                    if ((aRetValue == null))
                    {
                        ErrorString = "Error Adding Report";
                    } else if ((aRetValue[0] == "Success"))
                    {
                        retValue = true;
                    }
                    else
                    {
                        // A failure reply also yields 0, with the service's message from element
                        // 1; a one-element reply would throw and give -1 through the catch block.
                        ErrorString = aRetValue[1];
                    }
                } else {
                    ErrorString = "Unable to access service";
                    // -1 is returned only here and in the catch block, so callers can tell
                    // "service not usable" apart from "request refused".
                    return -1;
                }
                if (retValue)
                {
                    return 1;
                } else {
                    return 0;
                }
            } catch (Exception ex)
            {
                // Any exception, including one raised while reading the reply, resets the version
                // and drops the node's cached proxy before -1 is returned.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                } catch
                {
                }
                ErrorString = "Error Adding Report" + '\r' + '\n' + "Exception: " + ex.Message;
                return -1;
            }
        }

        #endregion

        #region  RemoveReportGroup

        /// <summary>
        /// Shortest remove overload: it targets localhost and returns only the numeric code.
        /// </summary>
        [Description("The RemoveReportGroup Function removes a Report Group from the existing Report configuration." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if successful." + "\r" + "Returns 0 if the Group does not exist or removing the Group failed." + "\r" + "Group is the name of the Group to remove." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveReportGroup(string Group)
        {
            string ErrorString = "Success";
            return localRemoveReportGroup(Group, "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// For a chosen node, where a blank name means localhost; ErrorString is not exposed.
        /// </summary>
        [Description("The RemoveReportGroup Function removes a Report Group from the existing Report configuration." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if successful." + "\r" + "Returns 0 if the Group does not exist or removing the Group failed." + "\r" + "Group is the name of the Group to remove." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveReportGroup(string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return localRemoveReportGroup(Group, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Exposes ErrorString so the caller can read why a 0 or -1 was returned.
        /// </summary>
        [Description("The RemoveReportGroup Function removes a Report Group from the existing Report configuration." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if successful." + "\r" + "Returns 0 if the Group does not exist or removing the Group failed." + "\r" + "Group is the name of the Group to remove." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveReportGroup(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localRemoveReportGroup(Group, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The only remove overload that can route through a remote hosting name.
        /// </summary>
        [Description("The RemoveReportGroup Function removes a Report Group from the existing Report configuration." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if successful." + "\r" + "Returns 0 if the Group does not exist or removing the Group failed." + "\r" + "Group is the name of the Group to remove." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveReportGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localRemoveReportGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Mirrors localAddReportGroup: it returns 1 for success, 0 for a null or failed reply, and
        /// -1 when the service is unusable or an exception occurs; it differs in its version
        /// minimum, command number and legacy method name.
        /// </summary>
        int localRemoveReportGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF WelreZo = null;
            ErrorString = "Success";
            try
            {
                WelreZo = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                bool retValue = false;
                // Removing a group needs version 128, unlike the minimum of 60 used for adding
                // one.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] aRetValue = null;
                    if (m_LastWelreZoVersion >= 300 && WelreZo.UseProtobuf())
                    {
                        // The stream for the inner record is created before the record itself; it
                        // is used once and then replaced for the outer packet.
                        System.IO.MemoryStream tmpStream = new System.IO.MemoryStream();
                        Ver_User_Pass_String LocalRecord = new Ver_User_Pass_String();
                        LocalRecord.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            LocalRecord.UserName = theUser();
                            LocalRecord.EncryptedPassword = theEncryptedPassword();
                        } else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            LocalRecord.UserName = "";
                            LocalRecord.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The group name goes into the record unchecked, just as it does when
                        // adding a group.
                        LocalRecord.StringValue = Group;
                        ProtoBuf.Serializer.Serialize<Ver_User_Pass_String>(tmpStream, LocalRecord);
                        byte[] PBData = tmpStream.ToArray();
                        tmpStream = new System.IO.MemoryStream();
                        FENREVELPacket Record = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Record.Version = 2;
                            Record.LDCMode = 1;
                            Record.LDCHost = RemoteSCADAHostingName;
                        } else {
                            Record.Version = 1;
                        }
                        // Removing a report group sends command 261, and the reply is again
                        // deserialized directly.
                        Record.CommandNumber = 261;
                        Record.DataAsBytes = PBData;
                        ProtoBuf.Serializer.Serialize<FENREVELPacket>(tmpStream, Record);
                        byte[] o = tmpStream.ToArray();
                        byte[] retBytes = WelreZo.SecureFENREVELProtobuf(o, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        System.IO.MemoryStream tmpRetStream = new System.IO.MemoryStream(retBytes);
                        aRetValue = ProtoBuf.Serializer.Deserialize<string[]>(tmpRetStream);
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Legacy remote call naming the remove method on the service, with the
                        // group as the last argument.
                        aRetValue = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[6] { 2, 1, RemoteSCADAHostingName, "", "SecureRemoveReport", new object[4] { 1, theUser(), theEncryptedPassword(), Group } })));
                    } else {
                        aRetValue = (string[])ClassByteConvert.FromByte(WelreZo.SecureWelreZo(ClassByteConvert.ToByte(new object[3] { 1, "SecureRemoveReport", new object[4] { 1, theUser(), theEncryptedPassword(), Group } })));
                    }
                    // A null reply leads to 0 with a fixed message; no exception is raised and the
                    // cache is left in place.
                    if ((aRetValue == null))
                    {
                        ErrorString = "Error Removing Report";
                    } else if ((aRetValue[0] == "Success"))
                    {
                        retValue = true;
                    }
                    else
                    {
                        ErrorString = aRetValue[1];
                    }
                } else {
                    ErrorString = "Unable to access service";
                    return -1;
                }
                // Reached after any completed call, and it converts the success flag to 1 or 0.
                if (retValue)
                {
                    return 1;
                } else {
                    return 0;
                }
            } catch (Exception ex)
            {
                // The same recovery as the other operations: the version is reset, the cached
                // proxy is removed with errors ignored, and -1 is returned.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                } catch
                {
                }
                ErrorString = "Error Removing Report" + '\r' + '\n' + "Exception: " + ex.Message;
                return -1;
            }
        }

        #endregion

        #region  GetReport_Parameter_Value

        /// <summary>
        /// Reads one parameter value of a Report Group on localhost; the result is an object whose
        /// type depends on the parameter, and ErrorString stays internal.
        /// </summary>
        [Description("The GetReport_Parameter_Value Function returns an object value for the Report Group and Parameter specified." + "\r" + "Returns nothing if service is not reachable." + "\r" + "Parameter is a String of the Parameter Type desired of the Report Group." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetReport_Parameter_Value(string Parameter, string Group)
        {
            string ErrorString = "Success";
            return localGetReport_Parameter_Value(Parameter, Group, "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// For a chosen node, where a blank name means localhost; the error text is still
        /// discarded.
        /// </summary>
        [Description("The GetReport_Parameter_Value Function returns an object value for the Report Group and Parameter specified." + "\r" + "Returns nothing if service is not reachable." + "\r" + "Parameter is a String of the Parameter Type desired of the Report Group." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetReport_Parameter_Value(string Parameter, string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return localGetReport_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Exposes ErrorString and passes an empty remote host name, so this overload always talks
        /// directly to the node.
        /// </summary>
        [Description("The GetReport_Parameter_Value Function returns an object value for the Report Group and Parameter specified." + "\r" + "Returns nothing if service is not reachable." + "\r" + "Parameter is a String of the Parameter Type desired of the Report Group." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetReport_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // The ErrorString default is applied before delegating, in the same way as in the
            // other overloads in this file.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetReport_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, "");
        }
        #endregion
    }
}
