/*
 * Provides the UDP configuration calls that a client makes against a FENREVEL Service: importing
 * UDP broadcast groups from CSV lines, saving and loading the UDP receive configuration as a file
 * on the service side, fetching the UDP receive CSV header, and the entry points for CSV export.
 * Each public overload fills in defaults (node "localhost", status "Success", no remote hosting
 * name) and then hands off to a private local… worker. The import, save, load and header workers
 * each get a connection from GetOPCWCF and choose a transport from m_LastWelreZoVersion. Below 128
 * they send nothing. At 300 or above with protobuf enabled they send a FENREVELPacket with a
 * command number. Otherwise they send a serialized object array through SecureWelreZo. On any
 * exception the worker resets m_LastWelreZoVersion to 0 and removes the node from m_colOPCWCF,
 * which is state kept on the Config instance and shared with its other calls.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.ComponentModel;
using ProtoBuf;

namespace BeldaTo
{
    public partial class Config
    {
        #region UDPBroadcastCSVImport

        /// <summary>
        /// This is the simplest import overload. It always targets localhost with no remote hosting
        /// name. Its ErrorString is a local variable, so the caller can only see a failure as an
        /// empty return value; a success returns the text that the service sent back.
        /// </summary>
        [Description("The UDPBroadcastCSVImport Function is used to import comma-separated strings to the UDP Broadcast configuration.\r" +
        "Returns a status String describing the success or failure of the import.\r" +
        "Returns Empty String if service is not reachable.\r" +
        "CSVStrings is an array of comma-separated Strings.\r" +
        "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the UDPBroadcastCSVHeaderString Function.\r" +
        "Import all or just a few selected columns, but as a minimum the UDP Broadcast Group Name column must be specified.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPBroadcastCSVImport(string[] CSVStrings)
        {
            string ErrorString = "Success";
            return localUDPBroadcastCSVImport(CSVStrings, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// This works like the one-argument import but lets the caller choose the network node. A
        /// null or empty node falls back to "localhost" before the worker runs.
        /// </summary>
        [Description("The UDPBroadcastCSVImport Function is used to import comma-separated strings to the UDP Broadcast configuration.\r" +
        "Returns a status String describing the success or failure of the import.\r" +
        "Returns Empty String if service is not reachable.\r" +
        "CSVStrings is an array of comma-separated Strings.\r" +
        "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the UDPBroadcastCSVHeaderString Function.\r" +
        "Import all or just a few selected columns, but as a minimum the UDP Broadcast Group Name column must be specified.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPBroadcastCSVImport(string[] CSVStrings, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localUDPBroadcastCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This overload also returns the status through ErrorString. An empty incoming value is
        /// replaced with "Success" here, but the worker sets "Success" again before doing any work.
        /// The value the caller gets back therefore always comes from this call, never from an
        /// earlier one.
        /// </summary>
        [Description("The UDPBroadcastCSVImport Function is used to import comma-separated strings to the UDP Broadcast configuration.\r" +
        "Returns a status String describing the success or failure of the import.\r" +
        "Returns Empty String if service is not reachable.\r" +
        "CSVStrings is an array of comma-separated Strings.\r" +
        "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the UDPBroadcastCSVHeaderString Function.\r" +
        "Import all or just a few selected columns, but as a minimum the UDP Broadcast Group Name column must be specified.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPBroadcastCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localUDPBroadcastCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the full import overload. A non-empty RemoteSCADAHostingName sends the request
        /// through the Live Data Cloud host. That changes the packet version, the packet's host
        /// fields and how credentials are placed in the payload inside the worker.
        /// </summary>
        [Description("The UDPBroadcastCSVImport Function is used to import comma-separated strings to the UDP Broadcast configuration.\r" +
        "Returns a status String describing the success or failure of the import.\r" +
        "Returns Empty String if service is not reachable.\r" +
        "CSVStrings is an array of comma-separated Strings.\r" +
        "The first String in the passed array must be a header String with the unique heading columns that can be obtained with the UDPBroadcastCSVHeaderString Function.\r" +
        "Import all or just a few selected columns, but as a minimum the UDP Broadcast Group Name column must be specified.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPBroadcastCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localUDPBroadcastCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// This is the import worker. If RetStrings[0] is "Success", it returns RetStrings[1] and
        /// leaves ErrorString at "Success". If the status is anything else, it returns "" and puts
        /// RetStrings[1] into ErrorString. A null reply, an old service or an exception also return
        /// "" with an error text.
        /// </summary>
        private string localUDPBroadcastCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            string ReturnStrings = "";
            // This repeats the public overloads' default so the worker behaves the same when
            // called with an empty node. The same name is the key that the catch block removes
            // from m_colOPCWCF.
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF iOPCWCF = null;
            // ErrorString is reset here so that a stale error passed in by the caller cannot
            // survive a successful call.
            ErrorString = "Success";
            try
            {
                // Any exception from getting the connection lands in the catch block below. The
                // import then returns "", and ErrorString carries the exception message.
                iOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // This is the version gate. For example, 127 gets the "not supported" message, 200
                // uses the legacy SecureWelreZo call, and 300 or above uses protobuf when the
                // connection reports support for it.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] RetStrings = null;
                    // The protobuf packet path is used only when the service reports version 300
                    // or higher and the connection itself reports protobuf support. Otherwise the
                    // older object-array call through SecureWelreZo is used.
                    if (m_LastWelreZoVersion >= 300 && iOPCWCF.UseProtobuf())
                    {
                        // The inner payload holds Version 1 plus the CSV lines, and its
                        // credentials depend on the service version. Below 311, the user and
                        // encrypted password go into the body. From 311 with a remote host, the
                        // user name is blank and the password field holds ComputeABAsString of
                        // both values. From 311 without a remote host, neither field is set here;
                        // the body is wrapped by ConfigPack further down instead.
                        Ver_User_Pass_Strings ProtoSt = new Ver_User_Pass_Strings();
                        ProtoSt.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            ProtoSt.UserName = theUser();
                            ProtoSt.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ProtoSt.UserName = "";
                            ProtoSt.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // CSVStrings is passed as it is, header row included. Nothing on this side
                        // parses, counts or validates the columns.
                        ProtoSt.StringValues = CSVStrings;
                        // The payload is serialized on its own first so that its bytes can go into
                        // the outer packet's DataAsBytes field.
                        MemoryStream msProto = new MemoryStream();
                        Serializer.Serialize(msProto, ProtoSt);
                        byte[] Arr1 = msProto.ToArray();
                        MemoryStream ms = new MemoryStream();
                        FENREVELPacket Packet = new FENREVELPacket();
                        // Remote requests use packet Version 2, set LDCMode to 1 and put the
                        // hosting name in LDCHost. Direct requests use Version 1 and leave those
                        // fields unset.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Packet.Version = 2;
                            Packet.LDCMode = 1;
                            Packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            Packet.Version = 1;
                        }
                        // Here is how the command is chosen. Version 305, local or remote, gives
                        // command 173 with the credentials in the body. Version 320 with a remote
                        // host gives 173 with the blank user and the AB string. Version 320
                        // without a remote host gives 1173, and Arr1 is replaced by ConfigPack of
                        // the AB string, the connection's BaseInstanceID and the serialized
                        // payload.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Packet.CommandNumber = 1173;
                            Arr1 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), iOPCWCF.BaseInstanceID(), Arr1);
                        }
                        else
                        {
                            Packet.CommandNumber = 173;
                        }
                        // DataAsBytes has to be assigned after the optional ConfigPack step so
                        // that command 1173 carries the wrapped bytes rather than the plain
                        // payload.
                        Packet.DataAsBytes = Arr1;
                        Serializer.Serialize(ms, Packet);
                        byte[] Arr = ms.ToArray();
                        // The user, the encrypted password and a remote flag travel as separate
                        // arguments next to the packet. The reply bytes are read back as a string
                        // array in status, value order.
                        RetStrings = Serializer.Deserialize<string[]>(new MemoryStream(iOPCWCF.SecureFENREVELProtobuf(Arr, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // This is the legacy remote call. The outer array is {2, 1, host, "",
                        // "SecureSetWelreZoObject", inner}, and inner is {1, user, encrypted
                        // password, "UDPBroadcastCSVImport", CSVStrings}. The operation is named
                        // inside the inner array, not as the outer method name.
                        object[] ArrRet = ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "UDPBroadcastCSVImport", CSVStrings } })));
                        // A null from FromByte casts to null and is handled by the null check
                        // below. Any other result must be a string array at run time, or the cast
                        // exception goes to the catch block.
                        RetStrings = (string[])ArrRet;
                    }
                    else
                    {
                        // This is the legacy direct call. It uses the same inner array, but the
                        // outer array is only {1, "SecureSetWelreZoObject", inner}, with no host
                        // fields.
                        object[] ArrRet = ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "UDPBroadcastCSVImport", CSVStrings } })));
                        RetStrings = (string[])ArrRet;
                    }
                    // A non-null reply is expected to hold the status in slot 0 and the result or
                    // error text in slot 1. An exception from a shorter array goes to the catch
                    // block.
                    if (RetStrings == null) { ErrorString = "Error Importing UDP Broadcast Groups"; }
                    else if (RetStrings[0] == "Success") { ReturnStrings = RetStrings[1]; }
                    else { ErrorString = RetStrings[1]; }
                }
                else
                {
                    // Nothing is sent to a service below version 128. The import returns "" with
                    // this message.
                    ErrorString = "WCF is not supported in this version of the FENREVEL Service, upgrade to the latest version for WCF support";
                }
                return ReturnStrings;
            }
            catch (Exception ex)
            {
                // This drops the stored version and this node's entry in m_colOPCWCF, both held on
                // the Config instance, so neither outlives the failed call.
                m_LastWelreZoVersion = 0;
                // Remove is wrapped in its own try so that a failure there cannot hide the
                // original exception, whose message is reported next.
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Importing UDP Broadcast Groups\r\n" + "Exception: " + ex.Message;
                return "";
            }
        }

        #endregion

        #region SaveUDPReceiveConfiguration

        /// <summary>
        /// This saves the UDP receive configuration to ConfigurationFilePath on localhost. There is
        /// no ErrorString parameter, so the caller gets no indication of success or failure.
        /// </summary>
        [Description("The SaveUDPReceiveConfiguration Subroutine saves the current UDP Receive configuration to the specified file path.\r" +
        "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveUDPReceiveConfiguration(string ConfigurationFilePath)
        {
            string ErrorString = "Success";
            localSaveUDPReceiveConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// This is the same save with a caller-chosen node. An empty node falls back to
        /// "localhost".
        /// </summary>
        [Description("The SaveUDPReceiveConfiguration Subroutine saves the current UDP Receive configuration to the specified file path.\r" +
        "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveUDPReceiveConfiguration(string ConfigurationFilePath, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            localSaveUDPReceiveConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Use this overload to see the outcome. The worker resets ErrorString to "Success" first
        /// and replaces it only on failure.
        /// </summary>
        [Description("The SaveUDPReceiveConfiguration Subroutine saves the current UDP Receive configuration to the specified file path.\r" +
        "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveUDPReceiveConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localSaveUDPReceiveConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the full save overload. A non-empty RemoteSCADAHostingName sends the request
        /// through that host, using packet Version 2 or the legacy host prefix.
        /// </summary>
        [Description("The SaveUDPReceiveConfiguration Subroutine saves the current UDP Receive configuration to the specified file path.\r" +
        "ConfigurationFilePath is the file path to save in reference to the FENREVEL Service.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SaveUDPReceiveConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localSaveUDPReceiveConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// This is the save worker. It shares the import worker's connection and version logic,
        /// with four differences. The payload is one string, the file path, in a
        /// Ver_User_Pass_String. The protobuf command is always 83, with no ConfigPack wrapping. A
        /// successful reply's value is ignored. Only a status other than "Success" changes
        /// ErrorString.
        /// </summary>
        private void localSaveUDPReceiveConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF iOPCWCF = null;
            ErrorString = "Success";
            try
            {
                iOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] RetStrings = null;
                    if (m_LastWelreZoVersion >= 300 && iOPCWCF.UseProtobuf())
                    {
                        // From 311 without a remote host, the body carries no credentials. They
                        // still travel as the separate user and password arguments to
                        // SecureFENREVELProtobuf.
                        Ver_User_Pass_String ProtoSt = new Ver_User_Pass_String();
                        ProtoSt.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            ProtoSt.UserName = theUser();
                            ProtoSt.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ProtoSt.UserName = "";
                            ProtoSt.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        ProtoSt.StringValue = ConfigurationFilePath;
                        MemoryStream msProto = new MemoryStream();
                        Serializer.Serialize(msProto, ProtoSt);
                        byte[] Arr1 = msProto.ToArray();
                        MemoryStream ms = new MemoryStream();
                        FENREVELPacket Packet = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Packet.Version = 2;
                            Packet.LDCMode = 1;
                            Packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            Packet.Version = 1;
                        }
                        // Command 83 is used for every version from 300 upward, whether the
                        // request is local or remote.
                        Packet.CommandNumber = 83;
                        Packet.DataAsBytes = Arr1;
                        Serializer.Serialize(ms, Packet);
                        byte[] Arr = ms.ToArray();
                        RetStrings = Serializer.Deserialize<string[]>(new MemoryStream(iOPCWCF.SecureFENREVELProtobuf(Arr, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The legacy calls name SaveUDPReceiveConfiguration directly as the outer
                        // method and put the path as the fourth inner element. The remote form
                        // adds the {2, 1, host, ""} prefix.
                        object[] ArrRet = ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SaveUDPReceiveConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath} })));
                        RetStrings = (string[])ArrRet;
                    }
                    else
                    {
                        object[] ArrRet = ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SaveUDPReceiveConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath} })));
                        RetStrings = (string[])ArrRet;
                    }
                    // Slot 1 is read only when the status is not "Success", so a one-element
                    // success reply is accepted without error.
                    if (RetStrings == null) { ErrorString = "Error Saving UDP Receive Configuration"; }
                    else if (RetStrings[0] != "Success") { ErrorString = RetStrings[1]; }
                }
                else
                {
                    // Versions below 128 get this message, and nothing is sent.
                    ErrorString = "WCF is not supported in this version of the FENREVEL Service, upgrade to the latest version for WCF";
                }
            }
            catch (Exception ex)
            {
                // Recovery works as in the import: the version is reset to 0, the node's entry is
                // removed, and the exception text is appended to a fixed prefix in ErrorString.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Saving UDP Receive Configuration\r\n" + "Exception: " + ex.Message;
            }
        }

        #endregion

        #region LoadUDPReceiveConfiguration

        /// <summary>
        /// This is the localhost form of the load call. The status is discarded, so use an overload
        /// with ErrorString to detect a failed load.
        /// </summary>
        [Description("The LoadUDPReceiveConfiguration Subroutine saves the current UDP Receive configuration to the specified file path.\r" +
        "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadUDPReceiveConfiguration(string ConfigurationFilePath)
        {
            string ErrorString = "Success";
            localLoadUDPReceiveConfiguration(ConfigurationFilePath, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// This is the load with a caller-chosen node. An empty node becomes "localhost".
        /// </summary>
        [Description("The LoadUDPReceiveConfiguration Subroutine saves the current UDP Receive configuration to the specified file path.\r" +
        "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadUDPReceiveConfiguration(string ConfigurationFilePath, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            localLoadUDPReceiveConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This overload returns the outcome through ErrorString, which the worker resets to
        /// "Success" before it starts.
        /// </summary>
        [Description("The LoadUDPReceiveConfiguration Subroutine saves the current UDP Receive configuration to the specified file path.\r" +
        "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadUDPReceiveConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localLoadUDPReceiveConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the full load overload. The remote hosting name selects packet Version 2 with
        /// LDCHost, or the legacy host prefix.
        /// </summary>
        [Description("The LoadUDPReceiveConfiguration Subroutine saves the current UDP Receive configuration to the specified file path.\r" +
        "ConfigurationFilePath is the file path to load in reference to the FENREVEL Service.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void LoadUDPReceiveConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            localLoadUDPReceiveConfiguration(ConfigurationFilePath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// This is the load worker. It matches the save worker except for protobuf command 87, the
        /// legacy method name LoadUDPReceiveConfiguration and its own error texts. Keep the two
        /// workers in step when changing one of them.
        /// </summary>
        private void localLoadUDPReceiveConfiguration(string ConfigurationFilePath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF iOPCWCF = null;
            ErrorString = "Success";
            try
            {
                iOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] RetStrings = null;
                    if (m_LastWelreZoVersion >= 300 && iOPCWCF.UseProtobuf())
                    {
                        Ver_User_Pass_String ProtoSt = new Ver_User_Pass_String();
                        ProtoSt.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            ProtoSt.UserName = theUser();
                            ProtoSt.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            ProtoSt.UserName = "";
                            ProtoSt.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        ProtoSt.StringValue = ConfigurationFilePath;
                        MemoryStream msProto = new MemoryStream();
                        Serializer.Serialize(msProto, ProtoSt);
                        byte[] Arr1 = msProto.ToArray();
                        MemoryStream ms = new MemoryStream();
                        FENREVELPacket Packet = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Packet.Version = 2;
                            Packet.LDCMode = 1;
                            Packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            Packet.Version = 1;
                        }
                        // Command 87 is the load command. Save sends the same packet layout with
                        // 83.
                        Packet.CommandNumber = 87;
                        Packet.DataAsBytes = Arr1;
                        Serializer.Serialize(ms, Packet);
                        byte[] Arr = ms.ToArray();
                        RetStrings = Serializer.Deserialize<string[]>(new MemoryStream(iOPCWCF.SecureFENREVELProtobuf(Arr, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        object[] ArrRet = ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "LoadUDPReceiveConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath} })));
                        RetStrings = (string[])ArrRet;
                    }
                    else
                    {
                        object[] ArrRet = ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "LoadUDPReceiveConfiguration", new object[] { 1, theUser(), theEncryptedPassword(), ConfigurationFilePath} })));
                        RetStrings = (string[])ArrRet;
                    }
                    // As in the save worker, only a status other than "Success" reads slot 1 into
                    // ErrorString.
                    if (RetStrings == null) { ErrorString = "Error Loading UDP Receive Configuration"; }
                    else if (RetStrings[0] != "Success") { ErrorString = RetStrings[1]; }
                }
                else
                {
                    ErrorString = "WCF is not supported in this version of the FENREVEL Service, upgrade to the latest version for WCF";
                }
            }
            catch (Exception ex)
            {
                // This clears the version and the node's entry so that neither outlives the failed
                // call, then reports the exception message.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Loading UDP Receive Configuration\r\n" + "Exception: " + ex.Message;
            }
        }

        #endregion

        #region UDPReceiveCSVHeaderString

        /// <summary>
        /// This is the parameterless header call against localhost with no remote host. Every kind
        /// of failure comes back as an empty string.
        /// </summary>
        [Description("The UDPReceiveCSVHeaderString Function returns a String of comma-separated heading to be used with the UDPReceiveCSVExport Function.\r" +
        "Returns Empty String if service is not reachable.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPReceiveCSVHeaderString()
        {
            return localUDPReceiveCSVHeaderString("localhost", "");
        }

        /// <summary>
        /// This is the header call for a chosen node. An empty node falls back to "localhost".
        /// </summary>
        [Description("The UDPReceiveCSVHeaderString Function returns a String of comma-separated heading to be used with the UDPReceiveCSVExport Function.\r" +
        "Returns Empty String if service is not reachable.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPReceiveCSVHeaderString(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localUDPReceiveCSVHeaderString(NetworkNode, "");
        }

        /// <summary>
        /// This is the header call through an optional remote hosting name. Pass the same node and
        /// name as the matching export so that the columns line up.
        /// </summary>
        [Description("The UDPReceiveCSVHeaderString Function returns a String of comma-separated heading to be used with the UDPReceiveCSVExport Function.\r" +
        "Returns Empty String if service is not reachable.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string UDPReceiveCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localUDPReceiveCSVHeaderString(NetworkNode, RemoteSCADAHostingName);
        }

        /// <summary>
        /// This is the header worker. Unlike the other workers, it has no ErrorString. An old
        /// service, a null legacy reply, a legacy status other than "Success" and an exception all
        /// return "", so the cause of a failure is not reported.
        /// </summary>
        private string localUDPReceiveCSVHeaderString(string NetworkNode, string RemoteSCADAHostingName)
        {
            string ReturnString = null;
            if (string.IsNullOrEmpty(NetworkNode)) { NetworkNode = "localhost"; }
            IOPCWCF iOPCWCF = null;
            try
            {
                iOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && iOPCWCF.UseProtobuf())
                    {
                        // The protobuf request has no payload body. Only the packet header fields
                        // and command 183 are serialized, and DataAsBytes is left unset.
                        MemoryStream ms = new MemoryStream();
                        FENREVELPacket Packet = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Packet.Version = 2;
                            Packet.LDCMode = 1;
                            Packet.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            Packet.Version = 1;
                        }
                        Packet.CommandNumber = 183;
                        Serializer.Serialize(ms, Packet);
                        byte[] Arr = ms.ToArray();
                        // The reply is read as a single string rather than a status array. This
                        // path therefore makes no "Success" check and returns what the service
                        // sent.
                        return Serializer.Deserialize<string>(new MemoryStream(iOPCWCF.SecureFENREVELProtobuf(Arr, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        // The legacy reply is kept as a plain object array, not cast to string[].
                        // Its slots are converted with Convert.ToString below.
                        object[] ArrRet = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The legacy path asks through SecureGetWelreZoObject with the name
                            // UDPReceiveCSVHeaderString and no further arguments.
                            ArrRet = ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "UDPReceiveCSVHeaderString" } })));
                        }
                        else
                        {
                            // This is the legacy direct form of the same request. It has no host
                            // prefix and uses outer method SecureGetWelreZoObject with the header
                            // name as the last inner element.
                            ArrRet = ClassByteConvert.FromByte(iOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "UDPReceiveCSVHeaderString" } })));
                        }
                        // Convert.ToString turns slot 0 and slot 1 into text, so a value of
                        // another type is still compared and returned as a string.
                        if (ArrRet == null) { return ""; }
                        if (Convert.ToString(ArrRet[0]) == "Success") { ReturnString = Convert.ToString(ArrRet[1]); return ReturnString; }
                        else { return ""; }
                    }
                }
                else
                {
                    // A service below version 128 returns "", the same as one that cannot be
                    // reached, so callers cannot tell the two cases apart.
                    return "";
                }
            }
            catch (Exception)
            {
                // The exception details are dropped here. Only the version reset and the node
                // removal record that something failed.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                return "";
            }
        }

        #endregion

        #region UDPReceiveCSVExport

        /// <summary>
        /// The export overloads only normalise their arguments and delegate to
        /// localUDPReceiveCSVExport. This localhost form keeps ErrorString local, so the status is
        /// not returned.
        /// </summary>
        [Description("The UDPReceiveCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a UDP Receive Group.\r" +
        "This function is to be used in conjuction with the UDPReceiveCSVHeaderString Function.\r" +
        "Returns Empty Array if service is not reachable.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] UDPReceiveCSVExport()
        {
            string ErrorString = "Success";
            return localUDPReceiveCSVExport("localhost", ref ErrorString, "");
        }

        /// <summary>
        /// This is the export for a chosen node. An empty node becomes "localhost", and the status
        /// stays local to this overload.
        /// </summary>
        [Description("The UDPReceiveCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a UDP Receive Group.\r" +
        "This function is to be used in conjuction with the UDPReceiveCSVHeaderString Function.\r" +
        "Returns Empty Array if service is not reachable.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] UDPReceiveCSVExport(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ErrorString = "Success";
            return localUDPReceiveCSVExport(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// An empty ErrorString is replaced with "Success" before delegating.
        /// RemoteSCADAHostingName is passed as "", so no remote hosting name is used.
        /// </summary>
        [Description("The UDPReceiveCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a UDP Receive Group.\r" +
        "This function is to be used in conjuction with the UDPReceiveCSVHeaderString Function.\r" +
        "Returns Empty Array if service is not reachable.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] UDPReceiveCSVExport(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localUDPReceiveCSVExport(NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the full export overload. Read the returned lines against the header from
        /// UDPReceiveCSVHeaderString fetched with the same node and hosting name.
        /// </summary>
        [Description("The UDPReceiveCSVExport Function returns an array of comma-separated Strings, each String representing all attributes of a UDP Receive Group.\r" +
        "This function is to be used in conjuction with the UDPReceiveCSVHeaderString Function.\r" +
        "Returns Empty Array if service is not reachable.\r" +
        "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
        "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
        "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] UDPReceiveCSVExport(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localUDPReceiveCSVExport(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        #endregion
    }
}
