/*
 * Sends Report CSV header and import requests, and fetches Security group and user name lists, to
 * a service reached through an IOPCWCF proxy from GetOPCWCF. Each public overload only fills in
 * defaults (empty node becomes "localhost", empty error string becomes "Success") and hands off to
 * one private local method per operation. Those methods read the shared m_LastWelreZoVersion after
 * obtaining the proxy and use it to choose between a protobuf FENREVELPacket request and an older
 * ClassByteConvert object-array request. A non-empty RemoteSCADAHostingName switches both request
 * forms to their remote variant. On any exception the shared version is reset to 0 and the cached
 * proxy for the node is dropped from m_colOPCWCF.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {
        #region "ReportCSVHeaderString functions"

        /// <summary>
        /// Single-argument overload: an empty or null node becomes "localhost" and an empty remote
        /// host name is passed, so the local form of the request is always built.
        /// </summary>
        [Description("The ReportCSVHeaderString Function returns a String of comma-separated heading to be used with the ReportCSVExport Function." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string ReportCSVHeaderString(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localReportCSVHeaderString(NetworkNode, "");
        }
        /// <summary>
        /// Same node defaulting as above; RemoteSCADAHostingName is passed through unchanged, and
        /// an empty value still selects the local form in localReportCSVHeaderString.
        /// </summary>
        [Description("The ReportCSVHeaderString Function returns a String of comma-separated heading to be used with the ReportCSVExport Function." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string ReportCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localReportCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Requests the header line from the service and returns it as a string, or "" when no
        /// proxy is available or any step throws. The protobuf path is used only when
        /// m_LastWelreZoVersion is at least 300 and the proxy reports UseProtobuf; otherwise the
        /// object-array call is made.
        /// </summary>
        private string localReportCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            // Defaulting is repeated here because NetworkNode is also the key removed from
            // m_colOPCWCF in the catch block, and that key should match the one used to fetch the
            // proxy.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF IWCF = null;
            try
            {
                // GetOPCWCF may return null; that case skips both request forms and yields "" from
                // the else branch below.
                IWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (IWCF != null)
                {
                    // The single & evaluates both sides, so UseProtobuf is called on the proxy
                    // even when the version is below 300. The version is read after GetOPCWCF, so
                    // whatever value that call leaves decides the branch.
                    if ((m_LastWelreZoVersion >= 300) & (IWCF.UseProtobuf() == true))
                    {
                        System.IO.MemoryStream memoryStreamFENREVELPacket = new System.IO.MemoryStream();

                        FENREVELPacket FENREVELPacketConfigOutput = new FENREVELPacket();
                        // Packet Version 1 is the local form; Version 2 with LDCMode 1 and LDCHost
                        // carries the remote host name instead.
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacketConfigOutput.Version = 1;
                        }
                        else
                        {
                            FENREVELPacketConfigOutput.Version = 2;
                            FENREVELPacketConfigOutput.LDCMode = 1;
                            FENREVELPacketConfigOutput.LDCHost = RemoteSCADAHostingName;
                        }
                        // This request sets no DataAsBytes payload; the command number alone
                        // identifies it.
                        FENREVELPacketConfigOutput.CommandNumber = 270;
                        ProtoBuf.Serializer.Serialize(memoryStreamFENREVELPacket, FENREVELPacketConfigOutput);
                        byte[] ba = memoryStreamFENREVELPacket.ToArray();

                        // The last argument is true only when a remote host name was given. The
                        // reply bytes are read back as a single protobuf-encoded string, which is
                        // returned directly.
                        return ProtoBuf.Serializer.Deserialize<string>(new System.IO.MemoryStream(IWCF.SecureFENREVELProtobuf(ba, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        // Older request form: an object array is turned into bytes, sent through
                        // SecureWelreZo, and the reply bytes are turned back into an object array.
                        object[] ov = null;
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Local shape is { 1, method name, argument array }.
                            ov = ClassByteConvert.FromByte(IWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "CSVReportHeaderString", new object[] { 1 } })));
                        }
                        else
                        {
                            // Remote shape inserts the host: { 2, 1, host, "", method name,
                            // argument array }, with the method name and arguments unchanged from
                            // the local shape.
                            ov = ClassByteConvert.FromByte(IWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "CSVReportHeaderString", new object[] { 1 } })));
                        }
                        // Only the first element of the reply is used; an empty reply array throws
                        // here and ends in the catch block, returning "".
                        return System.Convert.ToString(ov[0]);
                    }
                }
                else
                {
                    return "";
                }
            }
            catch (Exception)
            {
                // Resetting the shared version to 0 affects every method in this class that reads
                // m_LastWelreZoVersion, not just this one.
                m_LastWelreZoVersion = 0;
                try
                {
                    // Remove may throw; the empty catch keeps that from escaping so the method
                    // still returns "".
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                return "";
            }
        }
        #endregion

        #region "ReportCSVImport functions"
        /// <summary>
        /// Always targets localhost with no remote host. The error string is a local discarded
        /// after the call, so the return value is the only outcome this overload exposes: "" on any
        /// failure.
        /// </summary>
        [Description("The ReportCSVImport Function is used to import comma-separated strings to the Report configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the ReportCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Report Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string ReportCSVImport(string[] CSVStrings)
        {
            string tempErrorString = "Success";
            return localReportCSVImport(CSVStrings, "localhost", ref tempErrorString, "");
        }
        /// <summary>
        /// Like the single-argument overload but with a caller-chosen node; the error text is still
        /// discarded.
        /// </summary>
        [Description("The ReportCSVImport Function is used to import comma-separated strings to the Report configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the ReportCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Report Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string ReportCSVImport(string[] CSVStrings, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string tempErrorString = "Success";
            return localReportCSVImport(CSVStrings, NetworkNode, ref tempErrorString, "");
        }
        /// <summary>
        /// Exposes the error text through ErrorString. The empty-value default here does not decide
        /// the result, since localReportCSVImport overwrites ErrorString with "Success" before
        /// doing anything else.
        /// </summary>
        [Description("The ReportCSVImport Function is used to import comma-separated strings to the Report configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the ReportCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Report Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string ReportCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localReportCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Full overload; a non-empty RemoteSCADAHostingName makes every request built downstream
        /// use its remote form.
        /// </summary>
        [Description("The ReportCSVImport Function is used to import comma-separated strings to the Report configuration." + "\r" + "Returns a status String describing the success or failure of the import." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "CSVStrings is an array of comma-separated Strings." + "\r" + "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the ReportCSVHeaderString Function." + "\r" + "Import all or just a few selected columns, but as a minimum the Report Name column must be specified." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string ReportCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localReportCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Sends the CSV rows to the service and returns the success text the service sends back,
        /// or "" with ErrorString holding the reason. The rows go unchanged; the header-first
        /// layout described in the attribute is passed through and not checked here.
        /// </summary>
        private string localReportCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            string retVal = "";
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF IWCF = null;
            // Reset first so a message left from a previous call never survives a successful
            // import.
            ErrorString = "Success";

            try
            {
                IWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Versions below 128 get "Unable to access service" without any request being
                // sent. The proxy is not null-checked on this path, so a null proxy makes the
                // UseProtobuf call below throw and ends in the catch block.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] sa = null;
                    if ((m_LastWelreZoVersion >= 300) & (IWCF.UseProtobuf() == true))
                    {
                        // Credential placement depends on version: below 311 the plain user and
                        // encrypted password go in the body; from 311 with a remote host the user
                        // name is empty and the password field carries the ComputeABAsString
                        // value; from 311 locally neither is set here and the credentials travel
                        // through ConfigPack instead.
                        Ver_User_Pass_Strings Ver_User_Pass_StringsInput = new Ver_User_Pass_Strings();
                        Ver_User_Pass_StringsInput.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            Ver_User_Pass_StringsInput.UserName = theUser();
                            Ver_User_Pass_StringsInput.EncryptedPassword = theEncryptedPassword();
                        }
                        else if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Ver_User_Pass_StringsInput.UserName = "";
                            Ver_User_Pass_StringsInput.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The CSV rows are placed in the request as given, with no trimming or
                        // header check.
                        Ver_User_Pass_StringsInput.StringValues = CSVStrings;

                        System.IO.MemoryStream memoryStreamConfigInput = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize(memoryStreamConfigInput, Ver_User_Pass_StringsInput);
                        byte[] baConfigConfigInput = memoryStreamConfigInput.ToArray();

                        System.IO.MemoryStream memoryStreamFENREVELPacket = new System.IO.MemoryStream();

                        FENREVELPacket FENREVELPacketConfigOutput = new FENREVELPacket();
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacketConfigOutput.Version = 1;
                        }
                        else
                        {
                            FENREVELPacketConfigOutput.Version = 2;
                            FENREVELPacketConfigOutput.LDCMode = 1;
                            FENREVELPacketConfigOutput.LDCHost = RemoteSCADAHostingName;
                        }
                        // Only the local form at version 311 or above uses command 1269 and wraps
                        // the serialized body with ConfigPack, keyed by the ComputeABAsString
                        // value and the proxy's BaseInstanceID. Remote requests at any version,
                        // and local ones below 311, use 269 with the body unwrapped.
                        if ((m_LastWelreZoVersion >= 311) && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacketConfigOutput.CommandNumber = 1269;
                            baConfigConfigInput = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), IWCF.BaseInstanceID(), baConfigConfigInput);
                        }
                        else
                        {
                            FENREVELPacketConfigOutput.CommandNumber = 269;
                        }
                        // Assigned after the branch above so the packet carries the wrapped body
                        // whenever ConfigPack ran; moving it earlier would send the unwrapped
                        // bytes.
                        FENREVELPacketConfigOutput.DataAsBytes = baConfigConfigInput;
                        ProtoBuf.Serializer.Serialize(memoryStreamFENREVELPacket, FENREVELPacketConfigOutput);
                        byte[] ba = memoryStreamFENREVELPacket.ToArray();

                        // The reply is decoded straight to string[]; unlike the security-names
                        // path, no ConfigUnPack step is applied to it.
                        sa = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(IWCF.SecureFENREVELProtobuf(ba, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        // The older form calls "SecureCSVImportReports" with { 1, user, encrypted
                        // password, rows }, adding the host prefix when a remote host is named.
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            sa = (string[])ClassByteConvert.FromByte(IWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureCSVImportReports", new object[] { 1, theUser(), theEncryptedPassword(), CSVStrings } })));
                        }
                        else
                        {
                            sa = (string[])ClassByteConvert.FromByte(IWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureCSVImportReports", new object[] { 1, theUser(), theEncryptedPassword(), CSVStrings } })));
                        }
                    }

                    // The reply follows a status-then-value layout. {"Success", "x"} returns "x"
                    // and leaves ErrorString as "Success"; {"Error", "msg"} returns "" and sets
                    // ErrorString to "msg". A reply with fewer than two elements throws on index 1
                    // and is handled by the catch block.
                    if (sa == null)
                    {
                        ErrorString = "Error Importing Reports";
                    }
                    else if (sa[0] == "Success")
                    {
                        retVal = sa[1];
                    }
                    else
                    {
                        ErrorString = sa[1];
                    }
                }
                else
                {
                    // Returns before retVal is read, so this branch always yields "".
                    ErrorString = "Unable to access service";
                    return "";
                }

                return retVal;
            }
            catch (Exception ex)
            {
                // Same reset as the header method; the exception message is appended to the error
                // text so the caller sees why the call failed.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error Importing Reports" + "\r\n" + "Exception: " + ex.Message;
                return "";
            }
        }
        #endregion

        #region "GetSecurityGroupNames functions"
        /// <summary>
        /// Always targets localhost with the error text discarded. The caller sees an empty array
        /// both when no groups exist and when the call fails.
        /// </summary>
        [Description("The GetSecurityGroupNames Function returns a list of the Security Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSecurityGroupNames()
        {
            string tempErrorString = "Success";
            return localGetSecurityGroupNames("localhost", ref tempErrorString, "");
        }
        /// <summary>
        /// Caller-chosen node, error text still discarded.
        /// </summary>
        [Description("The GetSecurityGroupNames Function returns a list of the Security Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSecurityGroupNames(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string tempErrorString = "Success";
            return localGetSecurityGroupNames(NetworkNode, ref tempErrorString, "");
        }
        /// <summary>
        /// Exposes the error text; it is overwritten with "Success" at the start of
        /// localGetSecurityGroupNames anyway.
        /// </summary>
        [Description("The GetSecurityGroupNames Function returns a list of the Security Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSecurityGroupNames(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetSecurityGroupNames(NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Full overload; the remote host name is passed on unchanged.
        /// </summary>
        [Description("The GetSecurityGroupNames Function returns a list of the Security Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSecurityGroupNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetSecurityGroupNames(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Fetches the Security group names and returns them, or saNone with ErrorString set. From
        /// version 303 the protobuf path wraps an inner "GetListViewNames" request inside a
        /// Security config request; below that, or when UseProtobuf is false, the older
        /// "SecureGetSecurityNames" call is used.
        /// </summary>
        private string[] localGetSecurityGroupNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Returned by every failure path in this method in place of null.
            string[] saNone = { };
            string[] sa = null;

            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF IWCF = null;
            ErrorString = "Success";

            try
            {
                IWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Below 128 no request is sent and the upgrade message at the end of this block is
                // set instead.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] returnSA = null;
                    // The single & evaluates UseProtobuf even when the version is below 303, so
                    // the proxy must be non-null at this point or the catch block runs.
                    if ((m_LastWelreZoVersion >= 303) & (IWCF.UseProtobuf() == true))
                    {
                        Config_Values Config_ValuesInput = null;
                        Config_Values_with_Encryption Config_ValuesInput_with_Encryption = null;
                        if (m_LastWelreZoVersion >= 303)
                        {
                            // The outer request marks the Security config type with
                            // ConvertPropertiesVersion 2 and FromConfigApp true. Credentials go in
                            // the body only for a remote host, as an empty user name plus the
                            // ComputeABAsString value.
                            Config_ValuesInput_with_Encryption = new Config_Values_with_Encryption();
                            Config_ValuesInput_with_Encryption.Version = 1;
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                Config_ValuesInput_with_Encryption.UserName = "";
                                Config_ValuesInput_with_Encryption.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            Config_ValuesInput_with_Encryption.ConvertPropertiesVersion = 2;
                            Config_ValuesInput_with_Encryption.FromConfigApp = true;
                            Config_ValuesInput_with_Encryption.ConfigType = "Security";
                        }
                        else
                        {
                            Config_ValuesInput = new Config_Values();
                            Config_ValuesInput.Version = 1;
                            Config_ValuesInput.UserName = theUser();
                            Config_ValuesInput.EncryptedPassword = theEncryptedPassword();
                            Config_ValuesInput.ConvertPropertiesVersion = 2;
                            Config_ValuesInput.FromConfigApp = true;
                            Config_ValuesInput.ConfigType = "Security";
                        }
                        // The inner request names the method to run; it is serialized first so its
                        // bytes can be embedded in the outer request before the outer one is
                        // serialized.
                        Config_Sub_Values Config_Sub_ValuesInput = new Config_Sub_Values();
                        Config_Sub_ValuesInput.Version = 1;
                        Config_Sub_ValuesInput.MethodName = "GetListViewNames";
                        System.IO.MemoryStream memoryStreamConfigSubInput = new System.IO.MemoryStream();
                        ProtoBuf.Serializer.Serialize(memoryStreamConfigSubInput, Config_Sub_ValuesInput);
                        byte[] baConfigSubInput = memoryStreamConfigSubInput.ToArray();
                        if (m_LastWelreZoVersion >= 303)
                        {
                            // The inner bytes are attached through SetPackedValueFromRequest, and
                            // the result is later read back with GetPackedValueFromResponse.
                            Config_ValuesInput_with_Encryption.SetPackedValueFromRequest(baConfigSubInput);
                        }
                        else
                        {
                            Config_ValuesInput.PackedValueFromRequest = baConfigSubInput;
                        }

                        System.IO.MemoryStream memoryStreamConfigInput = new System.IO.MemoryStream();
                        if (m_LastWelreZoVersion >= 303)
                        {
                            ProtoBuf.Serializer.Serialize(memoryStreamConfigInput, Config_ValuesInput_with_Encryption);
                        }
                        else
                        {
                            ProtoBuf.Serializer.Serialize(memoryStreamConfigInput, Config_ValuesInput);
                        }
                        byte[] baConfigInput = memoryStreamConfigInput.ToArray();

                        System.IO.MemoryStream memoryStreamFENREVELPacket = new System.IO.MemoryStream();

                        FENREVELPacket FENREVELPacketConfigOutput = new FENREVELPacket();
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacketConfigOutput.Version = 1;
                        }
                        else
                        {
                            FENREVELPacketConfigOutput.Version = 2;
                            FENREVELPacketConfigOutput.LDCMode = 1;
                            FENREVELPacketConfigOutput.LDCHost = RemoteSCADAHostingName;
                        }
                        // Local requests at 311 or above use command 1384 with the body wrapped by
                        // ConfigPack. Others use 384 from 303, or 65 below that.
                        if ((m_LastWelreZoVersion >= 311) && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            FENREVELPacketConfigOutput.CommandNumber = 1384;
                            baConfigInput = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), IWCF.BaseInstanceID(), baConfigInput);
                        }
                        else
                        {
                            if (m_LastWelreZoVersion >= 303)
                            {
                                FENREVELPacketConfigOutput.CommandNumber = 384;
                            }
                            else
                            {
                                FENREVELPacketConfigOutput.CommandNumber = 65;
                            }
                        }
                        FENREVELPacketConfigOutput.DataAsBytes = baConfigInput;
                        ProtoBuf.Serializer.Serialize(memoryStreamFENREVELPacket, FENREVELPacketConfigOutput);
                        byte[] ba = memoryStreamFENREVELPacket.ToArray();

                        // The last argument is true only when a remote host name was given,
                        // matching the Version 2 packet form.
                        byte[] retBytes = IWCF.SecureFENREVELProtobuf(ba, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        bool keepGoing = false;
                        // From 311 the reply is unpacked for both local and remote calls. The key
                        // is the ComputeABAsString value, and the instance ID is that same value
                        // for a remote host or the proxy's BaseInstanceID locally.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = IWCF.BaseInstanceID();
                            }
                            // An unpack failure does not throw further. It builds an {"Error",
                            // "Network Error"} result, and setting keepGoing to true skips the
                            // decoding block so the status check below reports it.
                            try
                            {
                                retBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, retBytes);
                            }
                            catch (Exception)
                            {
                                returnSA = new string[2];
                                returnSA[0] = "Error";
                                returnSA[1] = "Network Error";
                                ErrorString = "Network Error";
                                keepGoing = true;
                            }
                        }
                        if (!keepGoing)
                        {
                            System.IO.MemoryStream memoryStreamConfigOutput = new System.IO.MemoryStream(retBytes);
                            if (m_LastWelreZoVersion >= 303)
                            {
                                // On success the inner packed value is decoded to string[] and
                                // returned at once, so it bypasses the status-element stripping
                                // applied further down to other replies.
                                Config_Values_Result_with_Encryption Config_Values_ResultOutput = ProtoBuf.Serializer.Deserialize<Config_Values_Result_with_Encryption>(memoryStreamConfigOutput);

                                if (Config_Values_ResultOutput.Success)
                                {
                                    returnSA = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(Config_Values_ResultOutput.GetPackedValueFromResponse()));
                                    return returnSA;
                                }
                                else
                                {
                                    // A failed result becomes {"Error", message}. The status check
                                    // below then sees a non-"Success" first element, reassigns the
                                    // same message to ErrorString, leaves sa null, and the method
                                    // returns saNone.
                                    returnSA = new string[2];
                                    returnSA[0] = "Error";
                                    returnSA[1] = Config_Values_ResultOutput.ErrorString;
                                    ErrorString = Config_Values_ResultOutput.ErrorString;
                                }
                            }
                            else
                            {
                                Config_Values_Result Config_Values_ResultOutput = ProtoBuf.Serializer.Deserialize<Config_Values_Result>(memoryStreamConfigOutput);

                                if (Config_Values_ResultOutput.Success)
                                {
                                    // This branch mirrors the one above for the result type
                                    // without encryption, reading PackedValueFromResponse
                                    // directly.
                                    returnSA = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(Config_Values_ResultOutput.PackedValueFromResponse));
                                    return returnSA;
                                }
                                else
                                {
                                    returnSA = new string[2];
                                    returnSA[0] = "Error";
                                    returnSA[1] = Config_Values_ResultOutput.ErrorString;
                                    ErrorString = Config_Values_ResultOutput.ErrorString;
                                }
                            }
                        }
                    }
                    else
                    {
                        // The older form calls "SecureGetSecurityNames" with { 1, user, encrypted
                        // password }, adding the host prefix when a remote host is named.
                        if (string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            returnSA = (string[])ClassByteConvert.FromByte(IWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetSecurityNames", new object[] { 1, theUser(), theEncryptedPassword() } })));
                        }
                        else
                        {
                            returnSA = (string[])ClassByteConvert.FromByte(IWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetSecurityNames", new object[] { 1, theUser(), theEncryptedPassword() } })));
                        }
                    }

                    // Replies here carry a status in element 0 followed by the names. An empty
                    // reply array throws on index 0 and is handled by the catch block.
                    if (returnSA == null)
                    {
                        ErrorString = "Error Obtaining Security Group Names";
                    }
                    else if (returnSA[0] == "Success")
                    {
                        // The status element is dropped: length n yields n - 1 names. Example:
                        // {"Success", "Admins", "Ops"} has length 3, giving an array of 3 - 2 + 1
                        // = 2 holding "Admins" and "Ops". {"Success"} alone gives an empty array.
                        sa = new string[returnSA.GetLength(0) - 2 + 1];
                        int i = 0;
                        for (i = 1; i < returnSA.GetLength(0); i++)
                        {
                            sa[i - 1] = returnSA[i];
                        }
                    }
                    else
                    {
                        ErrorString = returnSA[1];
                    }
                }
                else
                {
                    ErrorString = "Security is not supported in this version of the FENREVEL Service, upgrade to the latest version for Security support";
                }
                // sa stays null after a null reply, an error reply, or the version gate, and each
                // of those returns the empty saNone.
                if (sa == null)
                {
                    return saNone;
                }
                else
                {
                    return sa;
                }
            }
            catch (Exception ex)
            {
                // Same reset as the other methods: the shared version goes to 0 and the cached
                // proxy for this node is removed, with any failure of Remove swallowed.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The exception message is appended so the caller can tell a thrown failure from a
                // service-reported one.
                ErrorString = "Error Obtaining Security Group Names" + "\r\n" + "Exception: " + ex.Message;
                return saNone;
            }
        }
        #endregion

        #region "GetSecurityUserNames functions"
        /// <summary>
        /// Mirrors the group-name overloads with the same localhost default and discarded error
        /// text, but delegates to localGetSecurityUserNames.
        /// </summary>
        [Description("The GetSecurityUserNames Function returns a list of the Security Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSecurityUserNames()
        {
            string tempErrorString = "Success";
            return localGetSecurityUserNames("localhost", ref tempErrorString, "");
        }
        /// <summary>
        /// Caller-chosen node with the error text discarded; an empty node becomes "localhost".
        /// </summary>
        [Description("The GetSecurityUserNames Function returns a list of the Security Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSecurityUserNames(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string tempErrorString = "Success";
            return localGetSecurityUserNames(NetworkNode, ref tempErrorString, "");
        }
        /// <summary>
        /// Exposes the error text to the caller, defaulting an empty value to "Success" before
        /// delegating.
        /// </summary>
        [Description("The GetSecurityUserNames Function returns a list of the Security Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSecurityUserNames(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetSecurityUserNames(NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Full overload; a non-empty RemoteSCADAHostingName is passed to localGetSecurityUserNames
        /// unchanged.
        /// </summary>
        [Description("The GetSecurityUserNames Function returns a list of the Security Groups." + "\r" + "Returns Empty String Array if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetSecurityUserNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetSecurityUserNames(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        #endregion
    }
}
