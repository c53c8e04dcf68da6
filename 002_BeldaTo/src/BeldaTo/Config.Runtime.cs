/*
 * Reads and changes the runtime state, license status and data buffering of a FENREVEL service
 * through an IOPCWCF proxy, either on a network node or on a hosted target named by
 * RemoteSCADAHostingName. The public overloads replace an empty node with "localhost" and then
 * forward to a private local worker, or do the work themselves. Each worker gets its proxy from
 * GetOPCWCF and then picks a wire format from m_LastWelreZoVersion. At 300 or above, when the
 * proxy reports UseProtobuf, it sends a protobuf FENREVELPacket through SecureFENREVELProtobuf.
 * Otherwise, above a per-method minimum version, it sends an object array packed by
 * ClassByteConvert through SecureWelreZo. Failures come back as -1, 0, fallback strings or
 * ErrorString text, and every catch also zeroes m_LastWelreZoVersion and removes the node from
 * m_colOPCWCF, which changes shared state for all later calls.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using System.ComponentModel;
using BeldaTo;
using System.IO;
using System.Xml.Serialization;
using ProtoBuf;
namespace BeldaTo
{
    public partial class Config
    {
        #region localGet

        /// <summary>
        /// Returns 1 when the service reports true for the InRuntime query, 0 when it reports
        /// false, and -1 when no proxy is available or the call throws. For example, a reply that
        /// deserializes to true gives 1.
        /// </summary>
        private int localGetInRuntime(string NetworkNode, string RemoteSCADAHostingName)
        {
            // An empty node name and a null one both become "localhost". The same name is later
            // the key removed from m_colOPCWCF, so the normalized value must be used throughout.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF proxy = null;
            try
            {
                // Unlike the other workers here, this one checks for a null proxy explicitly. It
                // then treats that case exactly like an exception: version zeroed, node entry
                // removed, result -1.
                proxy = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (proxy == null)
                {
                    // Zeroing the shared version sends later calls in this class to their lowest
                    // branch for as long as the field stays 0. The removal is wrapped in an empty
                    // catch so a failed removal cannot hide the -1 result.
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
                bool returnValue = false;


                // The && short-circuits, so UseProtobuf is only asked when the version is at least
                // 300. For example, version 299 never calls it and goes straight to the
                // SecureWelreZo form.
                if (m_LastWelreZoVersion >= 300 && proxy.UseProtobuf())
                {
                    MemoryStream packet = new MemoryStream();
                    FENREVELPacket fenrevelPacket = new FENREVELPacket();

                    // Packet version 2 with LDCMode 1 and LDCHost set is how every method here
                    // addresses a hosted target. Version 1 with no host addresses the node
                    // directly. The same flag is passed as the last argument of
                    // SecureFENREVELProtobuf, so the packet and that argument must agree.
                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        fenrevelPacket.Version = 2;
                        fenrevelPacket.LDCMode = 1;
                        fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                        fenrevelPacket.Version = 1;
                    // CommandNumber alone selects the remote operation in the protobuf form. This
                    // query sends no DataAsBytes payload, unlike the start and stop packets
                    // further down, which carry serialized credentials.
                    fenrevelPacket.CommandNumber = 375;
                    // protobuf-net writes the packet into the MemoryStream. ToArray then copies
                    // the written bytes out as the request body.
                    Serializer.Serialize<FENREVELPacket>(packet, fenrevelPacket);
                    byte[] bytes1 = packet.ToArray();
                    // The reply bytes are read back as a protobuf bool. If they are not a valid
                    // bool message, the deserializer throws and the catch below returns -1.
                    returnValue = Serializer.Deserialize<bool>(new System.IO.MemoryStream(proxy.SecureFENREVELProtobuf(bytes1, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                }
                else
                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    returnValue = Convert.ToBoolean(ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "InRuntime", new object[] { 1 } })))[0]);
                else
                    returnValue = Convert.ToBoolean(ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "InRuntime", new object[] { 1 } })))[0]);

                // Maps the bool onto the int contract: true gives 1, false gives 0. The value -1
                // is reserved for the failure paths above and below.
                if (returnValue)
                    return 1;
                else
                    return 0;
            }
            catch
            {
                // Any exception from GetOPCWCF, serialization or the remote call ends here. The
                // handler clears the same shared state as the null-proxy case and returns -1,
                // never rethrowing.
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

        #pragma warning restore
        #endregion
        #region StartRuntime StopRuntime Methods

        // ''' <summary>
        // '''   The StartRuntime Subroutine Starts the FENREVEL Service Runtime Mode.
        // '''  If the Service is already in Runtime Mode no method occurs.
        // '''  NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        // '''  ErrorString will be set to Success when function is successful and an error message when in error.
        // '''  RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        // ''' </summary>
        #pragma warning disable
        [Description("The StartRuntime Subroutine Starts the FENREVEL Service Runtime Mode.\rIf the Service is already in Runtime Mode no method occurs.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void StartRuntime()
        {
            // The parameterless overload fixes the node to "localhost" and the hosting name to
            // empty. The call therefore addresses the local service directly, and the ErrorString
            // result is discarded.
            string ErrorString = "Success";
            localStartRuntime("localhost", ref ErrorString, "");
        }
        [Description("The StartRuntime Subroutine Starts the FENREVEL Service Runtime Mode.\rIf the Service is already in Runtime Mode no method occurs.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void StartRuntime(string NetworkNode)
        {
            // Normalizing here duplicates the check inside localStartRuntime. The worker still
            // handles an empty name on its own if it is called directly.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            localStartRuntime(NetworkNode, ref ErrorString, "");
        }
        [Description("The StartRuntime Subroutine Starts the FENREVEL Service Runtime Mode.\rIf the Service is already in Runtime Mode no method occurs.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void StartRuntime(string NetworkNode, ref string ErrorString)
        {
            // This overload passes an empty hosting name, so the worker builds a version 1 packet
            // or the short legacy array.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // An empty or null ErrorString from the caller is replaced with "Success" before the
            // worker runs. The worker then sets it again based on the outcome.
            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            localStartRuntime(NetworkNode, ref ErrorString, "");
        }
        [Description("The StartRuntime Subroutine Starts the FENREVEL Service Runtime Mode.\rIf the Service is already in Runtime Mode no method occurs.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void StartRuntime(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // This is the only StartRuntime overload that forwards a hosting name. All the other
            // overloads pass "".
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            localStartRuntime(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Starts runtime on the target and reports the outcome only through ErrorString. On
        /// success it stays "Success"; otherwise it holds the service's message, a fixed message,
        /// or a fixed prefix with the exception text.
        /// </summary>
        private void localStartRuntime(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF proxy = null;
            // The caller's input value is overwritten at once. Only the branches below decide the
            // final text.
            ErrorString = "Success";
            try
            {
                proxy = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Below 128, including 0 after a failure, no request is sent and ErrorString
                // becomes "Unable to access service".
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] arReturn = null;
                    // Same protobuf gate as the other methods: version 300 or above, and the proxy
                    // must report UseProtobuf.
                    if (m_LastWelreZoVersion >= 300 && proxy.UseProtobuf())
                    {
                        // The inner Ver_User_Pass message carries credentials inside the packet,
                        // in addition to the user and password that SecureFENREVELProtobuf
                        // receives as separate arguments.
                        Ver_User_Pass vup = new Ver_User_Pass();
                        vup.Version = 1;
                        // For versions 300 to 310 the plain user and encrypted password go into
                        // the inner message, whether or not a host is named. For example, version
                        // 310 with a hosting name still sends theUser() here.
                        if (m_LastWelreZoVersion < 311) {
                            vup.UserName = theUser();
                            vup.EncryptedPassword = theEncryptedPassword();
                        }
                        else {
                            // At 311 or above with no hosting name, neither field of vup is
                            // assigned here. Only Version = 1 is set explicitly.
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {                            
                                vup.UserName = "";
                                // For a hosted target on 311 or later, the user name is sent empty
                                // and the password field holds the value ComputeABAsString derives
                                // from both credentials. The plain credentials still travel as the
                                // outer arguments of SecureFENREVELProtobuf.
                                vup.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                                }
                        }
                        // The request is serialized in two layers: first vup into bytes1, then
                        // those bytes stored in DataAsBytes of the outer FENREVELPacket, which is
                        // serialized again into packet2.
                        MemoryStream packet = new MemoryStream();
                        Serializer.Serialize<Ver_User_Pass>(packet, vup);
                        byte[] bytes1 = packet.ToArray();
                        MemoryStream packet2 = new MemoryStream();
                        FENREVELPacket fenrevelPacket = new FENREVELPacket();

                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            fenrevelPacket.Version = 2;
                            fenrevelPacket.LDCMode = 1;
                            fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            fenrevelPacket.Version = 1;
                        // Start uses command 376 and stop uses 377. Both use the same two-layer
                        // layout, so a change to one usually needs the same change in the other.
                        fenrevelPacket.CommandNumber = 376;
                        fenrevelPacket.DataAsBytes = bytes1;
                        Serializer.Serialize<FENREVELPacket>(packet2, fenrevelPacket);
                        byte[] bytes = packet2.ToArray();
                        // The reply is read as a string array. The same shape comes back from the
                        // legacy SecureWelreZo branches below, which send the method name
                        // "SecureSetWelreZoObject" with credentials, "StartRuntime" and true.
                        arReturn = Serializer.Deserialize<string[]>(new MemoryStream(proxy.SecureFENREVELProtobuf(bytes, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                    } else
                      if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                           arReturn = (string[])ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "StartRuntime", true } })));
                        else
                           arReturn = (string[])ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "StartRuntime", true } })));
                    // A null array gives a fixed message. Otherwise element 0 is the status and
                    // element 1 the message when the status is not "Success". For example,
                    // {"Success"} leaves ErrorString as "Success", while {"Error", "Denied"} sets
                    // it to "Denied".
                    if (arReturn == null)
                        ErrorString = "Error Starting Runtime";
                    else if (arReturn[0] != "Success")
                        ErrorString = arReturn[1];
                }
                else
                    ErrorString = "Unable to access service";
            }
            catch (Exception ex)
            {
                // Same recovery as every other worker here: the shared version is zeroed and the
                // node's entry is removed, so later calls in this class see version 0 until the
                // field is set again.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The exception message is appended after a fixed prefix and a CR LF line break,
                // so callers can still match the first line.
                ErrorString = "Error Starting Runtime" + "\r\n" + "Exception: " + ex.Message;
            }
        }
        #pragma warning restore
        #endregion
        #region StopRuntime & StopPublishing Methods

        // ''' <summary>
        // '''   The StopRuntime Subroutine Stops the FENREVEL Service Runtime Mode.
        // '''  If the Service is not in Runtime Mode no method occurs.
        // '''  NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        // '''  ErrorString will be set to Success when function is successful and an error message when in error.
        // '''  RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        // ''' </summary>
        #pragma warning disable
        [Description("The StopRuntime Subroutine Stops the FENREVEL Service Runtime Mode.\rIf the Service is not in Runtime Mode no method occurs.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void StopRuntime()
        {
            // Passing "" here ends up at "localhost" anyway, because localStopRuntime normalizes
            // an empty node, the same as StartRuntime() passing "localhost" directly.
            string ErrorString = "Success";
            localStopRuntime("", ref ErrorString, "");
        }
        [Description("The StopRuntime Subroutine Stops the FENREVEL Service Runtime Mode.\rIf the Service is not in Runtime Mode no method occurs.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void StopRuntime(string NetworkNode)
        {
            // An empty name becomes "localhost" here. The worker repeats the check for direct
            // callers.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            localStopRuntime(NetworkNode, ref ErrorString, "");
        }
        [Description("The StopRuntime Subroutine Stops the FENREVEL Service Runtime Mode.\rIf the Service is not in Runtime Mode no method occurs.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void StopRuntime(string NetworkNode, ref string ErrorString)
        {
            // This overload forwards an empty hosting name, so the worker addresses the node
            // directly.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // Replaces an empty ErrorString with "Success". The worker resets it first thing
            // anyway.
            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            localStopRuntime(NetworkNode, ref ErrorString, "");
        }
        [Description("The StopRuntime Subroutine Stops the FENREVEL Service Runtime Mode.\rIf the Service is not in Runtime Mode no method occurs.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void StopRuntime(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // This is the only StopRuntime overload that forwards a hosting name.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            localStopRuntime(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Mirrors localStartRuntime step for step. The differences are command 377, the method
        /// name "StopRuntime" in the legacy array, and "Stopping" in the fixed error texts.
        /// </summary>
        [Description("The StopRuntime Subroutine Stops the FENREVEL Service Runtime Mode.\rIf the Service is not in Runtime Mode no method occurs.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        private void localStopRuntime(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF proxy = null;
            // As in the start path, the incoming value is discarded. The branches below decide the
            // final text.
            ErrorString = "Success";
            try
            {
                proxy = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Below 128 nothing is sent, and the caller gets "Unable to access service".
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] arReturn = null;
                    // Protobuf is used only when both the version test and the proxy's UseProtobuf
                    // hold. Otherwise the legacy SecureWelreZo form is used.
                    if (m_LastWelreZoVersion >= 300 && proxy.UseProtobuf())
                    {
                        Ver_User_Pass vup = new Ver_User_Pass();
                        vup.Version = 1;
                        // Version 300 to 310: plain credentials go into the inner message.
                        // Example: version 305 sends theUser() and theEncryptedPassword()
                        // unchanged.
                        if (m_LastWelreZoVersion < 311)
                        {
                            vup.UserName = theUser();
                            vup.EncryptedPassword = theEncryptedPassword();
                        }
                        else
                        {
                            // Version 311 or above with a hosting name: an empty user name, and
                            // the ComputeABAsString result in the password field, the same as in
                            // the start path.
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                vup.UserName = "";
                                vup.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        // The inner credentials message is serialized first, because its bytes
                        // become the DataAsBytes of the outer packet.
                        MemoryStream packet = new MemoryStream();
                        Serializer.Serialize<Ver_User_Pass>(packet, vup);
                        byte[] bytes1 = packet.ToArray();
                        MemoryStream packet2 = new MemoryStream();
                        FENREVELPacket fenrevelPacket = new FENREVELPacket();

                        // Version 2 with LDCMode 1 and LDCHost set is the hosted form. Version 1
                        // is the direct form, matching the last argument passed to
                        // SecureFENREVELProtobuf.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            fenrevelPacket.Version = 2;
                            fenrevelPacket.LDCMode = 1;
                            fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                            fenrevelPacket.Version = 1;
                        // Command 377 is sent together with the credential bytes from bytes1.
                        fenrevelPacket.CommandNumber = 377;
                        fenrevelPacket.DataAsBytes = bytes1;
                        Serializer.Serialize<FENREVELPacket>(packet2, fenrevelPacket);
                        byte[] bytes = packet2.ToArray();
                        // The reply is read as a string array, with the status at index 0 and the
                        // message at index 1, the same as the legacy form.
                        arReturn = Serializer.Deserialize<string[]>(new MemoryStream(proxy.SecureFENREVELProtobuf(bytes, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                    } else
                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        arReturn = (string[])ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "StopRuntime", true } })));
                    else
                        arReturn = (string[])ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "StopRuntime", true } })));
                    // A null reply gives a fixed message. A non-"Success" status copies element 1
                    // into ErrorString. Success leaves "Success".
                    if (arReturn == null)
                        ErrorString = "Error Stopping Runtime";
                    else if (arReturn[0] != "Success")
                        ErrorString = arReturn[1];
                }
                else
                    ErrorString = "Unable to access service";
            }
            catch (Exception ex)
            {
                // Failure recovery shared with all the other workers: zero the version and drop
                // the node entry, ignoring any error from the removal.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // Fixed prefix, CR LF, then the exception message. This is the only place the
                // exception text reaches the caller.
                ErrorString = "Error Stopping Runtime" + "\r\n" + "Exception: " + ex.Message;
            }
        }
        #pragma warning restore

        #endregion
        #region GetLicenseString/GetFullyLicensed

        #region GetLicenseString

        // ''' <summary>
        // '''   The GetLicenseString Function returns a string of the FENREVEL Service license.
        // '''  Returns FENREVEL Service Not Reachable if service is not reachable.
        // '''  Returns the license string if successful.
        // '''  NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        // '''  RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        // ''' </summary>
        #pragma warning disable
        [Description("The GetLicenseString Function returns a string of the FENREVEL Service license.\rReturns FENREVEL Service Not Reachable if service is not reachable.\rReturns the license string if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetLicenseString()
        {
            // Local node, no hosting name.
            return localGetLicenseString("localhost", "");
        }
        [Description("The GetLicenseString Function returns a string of the FENREVEL Service license.\rReturns FENREVEL Service Not Reachable if service is not reachable.\rReturns the license string if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetLicenseString(string NetworkNode)
        {
            // An empty or null node becomes "localhost" before forwarding.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            return localGetLicenseString(NetworkNode, "");
        }
        [Description("The GetLicenseString Function returns a string of the FENREVEL Service license.\rReturns FENREVEL Service Not Reachable if service is not reachable.\rReturns the license string if successful.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string GetLicenseString(string NetworkNode, string RemoteSCADAHostingName)
        {
            // This is the only GetLicenseString overload that forwards a hosting name.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            return localGetLicenseString(NetworkNode, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Returns the license text. It returns "Unable to access service" when the version is
        /// below 128, or 0 after an earlier failure, and "FENREVEL Service Not Reachable" when the
        /// call throws. Callers cannot tell these strings from real license text by type alone.
        /// </summary>
        private string localGetLicenseString(string NetworkNode, string RemoteSCADAHostingName)
        {
            // The node name is normalized again for direct calls, since it is also the key removed
            // on failure.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF proxy = null;
            
            // Every path returns a string. There is no ErrorString, so failures are signalled only
            // by the two fixed texts returned below.
            try
            {
                // The proxy is fetched first, because the version read on the next line is checked
                // only after this call.
                proxy = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // In the legacy part below, the inner else pairs with the hosting-name test. The
                // final else pairs with the version 128 test, which gives three outcomes: hosted
                // request, direct request, or "Unable to access service".
                if (m_LastWelreZoVersion >= 300 && proxy.UseProtobuf())
                {
                    
                    MemoryStream packet = new MemoryStream();
                    FENREVELPacket fenrevelPacket = new FENREVELPacket();

                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        fenrevelPacket.Version = 2;
                        fenrevelPacket.LDCMode = 1;
                        fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                        fenrevelPacket.Version = 1;
                    // Command 344 carries no payload. Only the addressing fields and the command
                    // number are set.
                    fenrevelPacket.CommandNumber = 344;
                    Serializer.Serialize<FENREVELPacket>(packet, fenrevelPacket);
                    byte[] bytes1 = packet.ToArray();
                    // The reply bytes are read as a protobuf string and returned as-is.
                    return Serializer.Deserialize<string>(new System.IO.MemoryStream(proxy.SecureFENREVELProtobuf(bytes1, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                } else 
                    if (m_LastWelreZoVersion >= 128)
                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        return Convert.ToString(ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "GetLicenseString", new object[] { 1 } })))[0]);
                    else
                        return Convert.ToString(ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "GetLicenseString", new object[] { 1 } })))[0]);
                else
                    return "Unable to access service";
            }
            catch
            {
                // Same recovery as the other workers. The returned text is "FENREVEL Service Not
                // Reachable", not the version message.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                return "FENREVEL Service Not Reachable";
            }
        }
        #pragma warning restore

        #endregion
        #region GetFullyLicensed

        // ''' <summary>
        // '''   The GetFullyLicensed Function returns the license status of an FENREVEL Service.
        // '''  Returns -1 if service is not reachable.
        // '''  Returns 0 if the service is not yet fully licensed, running in demo mode or disabled.
        // '''  Returns 1 if the service has been licensed.
        // '''  NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        // '''  RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        // ''' </summary>
        #pragma warning disable
        [Description("The GetFullyLicensed Function returns the license status of an FENREVEL Service.\rReturns -1 if service is not reachable.\rReturns 0 if the service is not yet fully licensed, running in demo mode or disabled.\rReturns 1 if the service has been licensed.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetFullyLicensed()
        {
            // Local node, no hosting name.
            return localGetFullyLicensed("localhost", "");
        }
        [Description("The GetFullyLicensed Function returns the license status of an FENREVEL Service.\rReturns -1 if service is not reachable.\rReturns 0 if the service is not yet fully licensed, running in demo mode or disabled.\rReturns 1 if the service has been licensed.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetFullyLicensed(string NetworkNode)
        {
            // An empty node name becomes "localhost".
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            return localGetFullyLicensed(NetworkNode, "");
        }
        [Description("The GetFullyLicensed Function returns the license status of an FENREVEL Service.\rReturns -1 if service is not reachable.\rReturns 0 if the service is not yet fully licensed, running in demo mode or disabled.\rReturns 1 if the service has been licensed.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int GetFullyLicensed(string NetworkNode, string RemoteSCADAHostingName)
        {
            // This is the only GetFullyLicensed overload that forwards a hosting name.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            return localGetFullyLicensed(NetworkNode, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Returns 1 for a true reply and 0 for false. It returns -1 both when the version is below
        /// 128, with no request sent, and when any exception occurs.
        /// </summary>
        private int localGetFullyLicensed(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF proxy = null;
            try
            {
                proxy = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // The protobuf form needs version 300 or above and a proxy that reports
                // UseProtobuf. Version 300 with UseProtobuf false falls through to the 128 test
                // below.
                if (m_LastWelreZoVersion >= 300 && proxy.UseProtobuf())
                {
                    bool returnValue = false;
                    MemoryStream packet = new MemoryStream();
                    FENREVELPacket fenrevelPacket = new FENREVELPacket();

                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        fenrevelPacket.Version = 2;
                        fenrevelPacket.LDCMode = 1;
                        fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                        fenrevelPacket.Version = 1;
                    // Command 359 is sent with no payload.
                    fenrevelPacket.CommandNumber = 359;
                    Serializer.Serialize<FENREVELPacket>(packet, fenrevelPacket);
                    byte[] bytes1 = packet.ToArray();
                    // The reply must deserialize as a protobuf bool. Otherwise the exception is
                    // caught and the result is -1.
                    returnValue = Serializer.Deserialize<bool>(new System.IO.MemoryStream(proxy.SecureFENREVELProtobuf(bytes1, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                    // true gives 1 and false gives 0, the same mapping as the legacy branch below.
                    if (returnValue)
                        return 1;
                    else
                        return 0;
                } else
                    if (m_LastWelreZoVersion >= 128)
                {
                    // Used for versions 128 and up when protobuf is not used. Example: version 200
                    // sends the "GetFullyLicensed" method name in the array and converts element 0
                    // of the reply to a bool.
                    bool returnValue = false;
                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        returnValue = Convert.ToBoolean(ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "GetFullyLicensed", new object[] { 1 } })))[0]);
                    else
                        returnValue = Convert.ToBoolean(ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "GetFullyLicensed", new object[] { 1 } })))[0]);
                    // Same mapping as the protobuf branch, so callers see one contract whichever
                    // wire format was used.
                    if (returnValue)
                        return 1;
                    else
                        return 0;
                }
                else
                    return -1;
            }
            catch (Exception)
            {
                // The exception is ignored apart from triggering recovery: the version is zeroed,
                // the node entry is removed, and the result is -1.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // -1 here cannot be told apart from the below-128 case above.
                return -1;
            }
        }
        #pragma warning restore

        #endregion
        #endregion
        #region DataBufferingIsActive/InitialBufferTime

        // ''' <summary>
        // '''   DataBufferingIsActive Function returns a boolean if the database buffering is currently active.
        // '''  Returns a Boolean with the value of True if the Data Buffering is currently active.
        // '''  NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        // '''  ErrorString will be set to Success when function is successful and an error message when in error.
        // '''  RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        // ''' </summary>
        #pragma warning disable
        [Description("DataBufferingIsActive Function returns a boolean if the database buffering is currently active.\rReturns a Boolean with the value of True if the Data Buffering is currently active.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool DataBufferingIsActive(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // An empty node name becomes "localhost". This method has no overloads and is the only
            // entry point for this query.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF proxy = null;
            // ErrorString starts as "Success" and keeps it on both successful return paths. Since
            // false also comes back on errors, callers must check ErrorString to tell "not
            // buffering" from failure.
            ErrorString = "Success";
            try
            {
                proxy = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Version 300 or above implies the 142 minimum below is also met, so the protobuf
                // branch does not test it again.
                if (m_LastWelreZoVersion >= 300 && proxy.UseProtobuf())
                {
                    MemoryStream packet = new MemoryStream();
                    FENREVELPacket fenrevelPacket = new FENREVELPacket();
                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        fenrevelPacket.Version = 2;
                        fenrevelPacket.LDCMode = 1;
                        fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                        fenrevelPacket.Version = 1;
                    // Command 345 is sent with no payload.
                    fenrevelPacket.CommandNumber = 345;
                    Serializer.Serialize<FENREVELPacket>(packet, fenrevelPacket);
                    byte[] bytes1 = packet.ToArray();
                    // Returns directly with ErrorString still "Success". A reply that is not a
                    // valid bool message throws into the catch.
                    return Serializer.Deserialize<bool>(new System.IO.MemoryStream(proxy.SecureFENREVELProtobuf(bytes1, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                }
                else
                if (m_LastWelreZoVersion >= 142)
                {
                    // The legacy form needs version 142 or above, a higher minimum than the 128
                    // used by the runtime and license methods. The request names
                    // "SecureGetWelreZoObject" and passes the credentials and the property name.
                    object[] vret = null;
                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        vret = ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "DataBufferingIsActive" } })));
                    else
                        vret = ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "DataBufferingIsActive" } })));
                    // Element 0 is the status and element 1 the value. The direct (bool) cast
                    // throws if element 1 is not a boxed bool, and the catch then reports the
                    // error.
                    if (vret == null)
                        ErrorString = "Error Obtaining DataBufferingIsActive";
                    else if (Convert.ToString(vret[0]) == "Success")
                        return (bool)vret[1];
                    else
                        ErrorString = Convert.ToString(vret[1]);
                }
                else
                {
                    // Versions below 142 get this message and false, without any request being
                    // sent.
                    ErrorString = "The version of FENREVEL Service does not support this function, please update the service.";
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Same recovery as the other workers. Afterwards the shared version stays 0 until
                // something sets it again.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // Fixed prefix, CR LF, then the exception message.
                ErrorString = "Error Obtaining DataBufferingIsActive" + "\r\n" + "Exception: " + ex.Message;
            }
            // Reached after a null reply, a non-"Success" status or an exception. ErrorString has
            // already been set in each of those cases.
            return false;
        }
        #pragma warning restore
        // ''' <summary>
        // '''   InitialBufferTime Function returns a date for the first time that the data buffering occured for the most recent buffering session.
        // '''  Returns a Date.
        // '''  NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.
        // '''  ErrorString will be set to Success when function is successful and an error message when in error.
        // '''  RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.
        // ''' </summary>
        #pragma warning disable
        [Description("InitialBufferTime Function returns a date for the first time that the data buffering occured for the most recent buffering session.\rReturns a Date.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public DateTime InitialBufferTime(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // An empty node name becomes "localhost".
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF proxy = null;
            // ErrorString is cleared to "Success" first. DateTime.MinValue is the fallback on
            // every failure path, so ErrorString is what tells a failure from a real value.
            ErrorString = "Success";
            try
            {
                proxy = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Same gate as DataBufferingIsActive. At 300 or above the 142 minimum is already
                // met.
                if (m_LastWelreZoVersion >= 300 && proxy.UseProtobuf())
                {
                    MemoryStream packet = new MemoryStream();
                    FENREVELPacket fenrevelPacket = new FENREVELPacket();
                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        fenrevelPacket.Version = 2;
                        fenrevelPacket.LDCMode = 1;
                        fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                        fenrevelPacket.Version = 1;
                    // Command 346 is sent with no payload.
                    fenrevelPacket.CommandNumber = 346;
                    Serializer.Serialize<FENREVELPacket>(packet, fenrevelPacket);
                    byte[] bytes1 = packet.ToArray();
                    // The reply is deserialized as a protobuf DateTime and returned with
                    // ErrorString still "Success".
                    return Serializer.Deserialize<DateTime>(new System.IO.MemoryStream(proxy.SecureFENREVELProtobuf(bytes1, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))));
                }
                else
                if (m_LastWelreZoVersion >= 142)
                {
                    // Versions 142 and up without protobuf send "SecureGetWelreZoObject" with the
                    // credentials and "InitialBufferTime".
                    object[] vret = null;
                    if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        vret = ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "InitialBufferTime" } })));
                    else
                        vret = ClassByteConvert.FromByte(proxy.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "InitialBufferTime" } })));
                    // Unlike the bool cast in DataBufferingIsActive, Convert.ToDateTime also
                    // accepts a convertible value such as a date string in element 1. A value it
                    // cannot convert throws into the catch.
                    if (vret == null)
                        ErrorString = "Error Obtaining InitialBufferTime";
                    else if (Convert.ToString(vret[0]) == "Success")
                        return Convert.ToDateTime(vret[1]);
                    else
                        ErrorString = Convert.ToString(vret[1]);
                }
                else
                {
                    // Below 142 no request is sent. The caller gets this message and
                    // DateTime.MinValue.
                    ErrorString = "The version of FENREVEL Service does not support this function, please update the service.";
                    return DateTime.MinValue;
                }
            }
            catch (Exception ex)
            {
                // Failure recovery: the version is zeroed and the node entry removed, with any
                // error from the removal ignored.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // Fixed prefix, CR LF, then the exception message.
                ErrorString = "Error Obtaining InitialBufferTime" + "\r\n" + "Exception: " + ex.Message;
            }
            // Reached after a null reply, a non-"Success" status or an exception. In each case
            // ErrorString already holds a message.
            return DateTime.MinValue;
        }
        #pragma warning restore
        #endregion

    }

}
