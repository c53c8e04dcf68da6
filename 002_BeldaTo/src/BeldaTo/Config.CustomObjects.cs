/*
 * Lets a client list, read, write and delete named custom objects held by a remote service, and
 * ask whether that service's runtime is stopped or started. Each public overload fills in defaults
 * and hands off to a private local method. That method gets a connection from GetOPCWCF, checks
 * the shared m_LastWelreZoVersion against a minimum, and then sends either a protobuf
 * FENREVELPacket through SecureFENREVELProtobuf or a nested object array through SecureWelreZo. A
 * non-empty RemoteSCADAHostingName changes the packet version or the shape of the outer array on
 * both paths. Results come back as return values and status text comes back through the ref
 * ErrorString. When an exception reaches their catch, the list, get, set, delete and Stopped
 * methods reset the version to 0 and remove the node from m_colOPCWCF, so the next call starts
 * from a fresh connection.
 */
using System;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {
        #region "CustomObject "

        /// <summary>
        /// Returns the custom object names stored by the service on NetworkNode, or by
        /// RemoteSCADAHostingName when that is given. ErrorString is always reset to "Success"
        /// first, so a caller's earlier text never survives. On every failure path the result is an
        /// empty array, not null.
        /// </summary>
        private string[] localGetCustomObjectNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Shared empty result for every failure path, so callers can loop over the return
            // value without a null check on errors.
            var arrReturn = new string[0];
            // results stays null until the success branch fills it, and the final return of the
            // try reads it. A reply of {"Success"} with nothing after it gives an empty array
            // here, not null.
            string[] results = null;
            // Defaulting must happen before the try, because the catch removes this same
            // NetworkNode from m_colOPCWCF. An empty or null input therefore removes the
            // "localhost" entry, which is the name GetOPCWCF was given.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            // Declared outside the try but used only inside it. The catch does not touch it.
            IOPCWCF theOPCWCF = null;
            ErrorString = "Success";
            try
            {
                // Both the node and the hosting name are passed, so the connection depends on the
                // pair. Any exception thrown while connecting goes straight to the catch, which
                // clears the cached version and this node's entry.
                theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Services that report a version below 128 do not handle custom objects.
                // m_LastWelreZoVersion is read only after GetOPCWCF, so it reflects the node
                // that was just connected.
                if (m_LastWelreZoVersion >= 128)
                {
                    {
                        // Typed as string[] in this method only. Both reply paths convert straight
                        // to string[], so a reply of any other array type throws an
                        // InvalidCastException, and the catch reports it as "Error obtaining
                        // Names".
                        string[] arr = null;
                        // The protobuf path needs both a service at version 300 or later and a
                        // connection that reports UseProtobuf. Otherwise the older object-array
                        // protocol is used, even on a new service.
                        if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                        {
                            {
                                // Holds only the serialized request. ToArray copies every byte
                                // written, whatever the stream position.
                                System.IO.MemoryStream inputStream = new System.IO.MemoryStream();
                                // Only the version, the LDC fields and the command number are set
                                // on this packet.
                                var theFENREVELPacket = new FENREVELPacket();
                                // A packet that names a hosting name is sent as version 2 with
                                // LDCMode 1 so that the LDC fields are carried. Local and direct
                                // remote calls stay at version 1. All four operations in this file
                                // build the packet the same way.
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    theFENREVELPacket.Version = 2;
                                    theFENREVELPacket.LDCMode = 1;
                                    // The same hosting name also decides the last argument of
                                    // SecureFENREVELProtobuf below, so the packet and the call
                                    // flag always agree.
                                    theFENREVELPacket.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                    theFENREVELPacket.Version = 1;
                                // This command has no DataAsBytes payload. The command number
                                // alone selects the name listing.
                                theFENREVELPacket.CommandNumber = (int)InternalWelreZoForm.FENREVEL_Commands.enumGetCustomObjectNames;
                                // Serializing the packet is the only step before the send. Nothing
                                // is wrapped inside it for this command.
                                ProtoBuf.Serializer.Serialize(inputStream, theFENREVELPacket);
                                // These bytes are sent as they are, along with the user name and
                                // encrypted password from theUser and theEncryptedPassword.
                                var theOriginalBuffer = inputStream.ToArray();
                                // The final argument tells SecureFENREVELProtobuf whether this is a
                                // hosted (LDC) call. It must agree with the packet version chosen
                                // above.
                                arr = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(theOPCWCF.SecureFENREVELProtobuf(theOriginalBuffer, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                            }
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            {
                                // Older protocol through a hosting name: the outer array is {2, 1,
                                // host, "", method, payload}, and the method name and credentials
                                // go inside the payload. The local form below omits the host
                                // fields and starts {1, method, payload}.
                                arr = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo((ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectGetNames", null } }))));
                            }
                        }
                        else
                        {
                            {
                                // Local form of the older protocol: {1, "SecureSetWelreZoObject",
                                // payload}. The payload is {1, user, encrypted password,
                                // "CustomObjectGetNames", null}, and the null fills the slot where
                                // set passes its {1, name, value} array and delete passes the
                                // object name.
                                var arg = new object[] { 1, "SecureSetWelreZoObject",
                            new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectGetNames", null } };
                                // The reply is cast directly to string[]. Element 0 is the status
                                // text and the names follow from element 1.
                                arr = (string[])ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(arg)));
                            }
                        }

                        // A null reply is treated as a failure and gets a fixed message, because
                        // the service sent no status text.
                        if (arr == null)
                        {
                            {
                                // This fixed text is also the text the catch uses, so a caller
                                // cannot tell a null reply from an exception by the message.
                                ErrorString = "Error obtaining Names";
                                return arrReturn;  // Returns no names
                            }
                        }
                        else if (arr[0] == "Success")
                        {
                            {
                                // Element 0 is the status, so copying starts at index 1 and each
                                // name moves down by one slot.
                                int i = 0;
                                // One shorter than the reply because of the status slot. For
                                // example, {"Success", "Tank1", "Pump2"} has length 3 and gives
                                // results of length 2, holding {"Tank1", "Pump2"}. An empty reply
                                // array throws at arr[0] before this point and ends in the catch.
                                results = new string[arr.GetLength(0) - 1];
                                // For a one-dimensional array, GetLength(0) equals Length.
                                for (i = 1; i < arr.GetLength(0); i++)
                                    results[i - 1] = arr[i];
                            }
                        }
                        else
                        {
                            {
                                // On failure, element 1 holds the service's error text.
                                ErrorString = arr[1];
                                // If the failure reply has only one element, arr[1] above throws,
                                // and the catch replaces the message with "Error obtaining Names".
                                return arrReturn;  // Returns no names
                            }
                        }
                    }
                }
                else
                {
                    {
                        // The message ends with a CR LF pair. The get and set version messages end
                        // the same way.
                        ErrorString = @"Error Setting Custom Object, this version of OPC Systems does not support Custom Objects.  Upgrade the FENREVEL Service." + "\r\n";
                        return arrReturn;  // Returns no names
                    }
                }

                // Reached only on the success branch, where results has been filled. Every other
                // branch inside the try returns early.
                return results;
            }
            catch (System.Exception)
            {
                {
                    // Any exception sets the cached version to 0 and drops this node from
                    // m_colOPCWCF, so version and connection state are not carried into later
                    // calls. A failure of Remove itself is ignored, so the error message below is
                    // still set.
                    m_LastWelreZoVersion = 0;
                    // The inner try keeps a failing Remove from escaping the catch, so the method
                    // still returns the empty array and does not throw to the caller.
                    try
                    {
                        // Removal is keyed by the node name only, not by the hosting name.
                        m_colOPCWCF.Remove(NetworkNode);
                    }
                    catch
                    {
                    }
                    // This catch has no exception variable, so unlike get, set, delete and
                    // Stopped, no exception text is added to the message.
                    ErrorString = @"Error obtaining Names";
                    return arrReturn;  // Returns no names
                }
            }
        }

        /// <summary>
        /// The overloads in each group differ only in their defaults. NetworkNode defaults to
        /// "localhost", ErrorString to "Success" and the hosting name to "". The overloads without
        /// a ref ErrorString discard the error text, so those callers see only the returned value.
        /// </summary>
        [DescriptionAttribute("GetCustomObjectValue Function returns the custom value for the custom object name that is previously stored with the CustomObjectSetValue.\rReturns the value of the custom object.  If the custom object does not exist a null value is returned.\rObjectName is the name of the custom object to return.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetCustomObjectValue(string ObjectName)
        {
            // The local copy is thrown away after the call, so this overload gives no way to tell
            // a missing object from an error. Both return null.
            string ErrorString = "Success";
            return localGetCustomObjectValue(ObjectName, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// DescriptionAttribute text is metadata read through reflection, for example by designers
        /// and property browsers. It has no effect on how the call runs.
        /// </summary>
        [DescriptionAttribute("GetCustomObjectValue Function returns the custom value for the custom object name that is previously stored with the CustomObjectSetValue.\rReturns the value of the custom object.  If the custom object does not exist a null value is returned.\rObjectName is the name of the custom object to return.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetCustomObjectValue(string ObjectName, string NetworkNode)
        {
            // The local method applies the same default again, so a null or empty node ends up at
            // "localhost" either way.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            // Passes "" as the hosting name, so the call goes directly to the node.
            return localGetCustomObjectValue(ObjectName, NetworkNode, ref ErrorString, "");
        }

        [DescriptionAttribute("GetCustomObjectValue Function returns the custom value for the custom object name that is previously stored with the CustomObjectSetValue.\rReturns the value of the custom object.  If the custom object does not exist a null value is returned.\rObjectName is the name of the custom object to return.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetCustomObjectValue(string ObjectName, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // This only fills an empty caller value. The local method overwrites ErrorString with
            // "Success" anyway before it does any work.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localGetCustomObjectValue(ObjectName, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The only get overload that can route through a hosting name.
        /// </summary>
        [DescriptionAttribute("GetCustomObjectValue Function returns the custom value for the custom object name that is previously stored with the CustomObjectSetValue.\rReturns the value of the custom object.  If the custom object does not exist a null value is returned.\rObjectName is the name of the custom object to return.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetCustomObjectValue(string ObjectName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // RemoteSCADAHostingName is passed without a null check. The local method tests it
            // only with string.IsNullOrEmpty, so null and "" act the same.
            return localGetCustomObjectValue(ObjectName, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns the stored value, or null. Null is returned both when the object does not exist
        /// and on any error, so ErrorString is the only way to tell them apart.
        /// </summary>
        private object localGetCustomObjectValue(string ObjectName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Defaulted here so the Remove in the catch uses the same key as GetOPCWCF.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            // Scoped like this in every local method. The variable is read only inside the try.
            IOPCWCF theOPCWCF = null;
            ErrorString = "Success";
            try
            {
                // Both version thresholds below are checked against the field as it stands after
                // this call returns.
                theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Reading a value needs only version 91, while listing, setting and deleting need
                // 128.
                if (m_LastWelreZoVersion >= 91)
                {
                    {
                        // If UseProtobuf is false on a service at 300 or later, the request goes
                        // to the older SecureWelreZo path in the else branch.
                        if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                        {
                            {
                                // Despite its name, theSetCommand here carries a read request.
                                // Only Version, the optional credentials and StringValue are set.
                                var theSetCommand = new Ver_User_Pass_String();
                                // This is the version of the inner message, separate from the
                                // packet version chosen below.
                                theSetCommand.Version = 1;
                                // How credentials go in the inner message depends on the service
                                // version. Below 311 the user name and encrypted password are sent
                                // as they are. From 311 on, a hosted call sends an empty user name
                                // and a value computed by ComputeABAsString. A local call from 311
                                // on leaves both fields unset, and the credentials passed to
                                // SecureFENREVELProtobuf are used instead.
                                if (m_LastWelreZoVersion < 311)
                                {
                                    // Example: a service at version 305 takes this branch and gets
                                    // the user name and encrypted password as they are, whether or
                                    // not a hosting name is given.
                                    theSetCommand.UserName = theUser();
                                    theSetCommand.EncryptedPassword = theEncryptedPassword();
                                }
                                else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))  // v311+ Support LDC.
                                {
                                    // Example: a service at version 320 with a hosting name takes
                                    // this branch. A local call at 320 matches neither branch and
                                    // leaves both fields at their defaults.
                                    theSetCommand.UserName = "";
                                    theSetCommand.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());    // v311+ turn password pure into a hash for the User Credentails for LDC.
                                }
                                // Set on every path. The object name travels only in this field.
                                theSetCommand.StringValue = ObjectName;
                                // The request is serialized twice. The inner command becomes
                                // DataAsBytes, and then the outer packet wrapping it is serialized
                                // and sent.
                                System.IO.MemoryStream argstream = new System.IO.MemoryStream();
                                // Inner serialization. These bytes become DataAsBytes of the outer
                                // packet, so the service has to read two protobuf layers.
                                ProtoBuf.Serializer.Serialize(argstream, theSetCommand);
                                var theInnerBuffer = argstream.ToArray();
                                // A separate stream from argstream, so the outer packet's bytes
                                // are not mixed with the inner message's bytes.
                                System.IO.MemoryStream inputStream = new System.IO.MemoryStream();
                                var theFENREVELPacket = new FENREVELPacket();
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    theFENREVELPacket.Version = 2;
                                    theFENREVELPacket.LDCMode = 1;
                                    theFENREVELPacket.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                    theFENREVELPacket.Version = 1;
                                // The command number tells the service how to read DataAsBytes.
                                // Here it is a Ver_User_Pass_String.
                                theFENREVELPacket.CommandNumber = (int)InternalWelreZoForm.FENREVEL_Commands.enumGetCustomObjectValue;
                                theFENREVELPacket.DataAsBytes = theInnerBuffer;
                                // DataAsBytes is assigned before this call, so the inner bytes are
                                // part of what gets serialized.
                                ProtoBuf.Serializer.Serialize(inputStream, theFENREVELPacket);
                                var theOriginalBuffer = inputStream.ToArray();
                                // The reply bytes are wrapped in a new MemoryStream that starts at
                                // position 0, so deserialization reads the whole reply.
                                var CustomObjectValue = ProtoBuf.Serializer.Deserialize<Custom_Object_Value>(new System.IO.MemoryStream(theOPCWCF.SecureFENREVELProtobuf(theOriginalBuffer, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                                // On success the value is unwrapped from its FENREVEL_Value
                                // container through GetValue. On failure the service's ErrorString
                                // is passed back to the caller.
                                if (CustomObjectValue.Success)
                                {
                                    {
                                        // A reply with Success true but no FENREVELValue would
                                        // throw a NullReferenceException here. The catch then
                                        // resets the connection and reports the exception text.
                                        return CustomObjectValue.FENREVELValue.GetValue();
                                    }
                                }
                                else
                                {
                                    {
                                        // The service's own text replaces "Success". The null
                                        // returned next looks the same as a missing object unless
                                        // the caller checks ErrorString.
                                        ErrorString = CustomObjectValue.ErrorString;
                                        return null;
                                    }
                                }
                            }
                        }
                        else
                        {
                            {
                                // object[] here, unlike the list method, because element 1 can be
                                // any type the service stored.
                                object[] arr = null;
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    {
                                        // In the older protocol the object name is appended to the
                                        // method key instead of being sent as a separate argument.
                                        // For example, "Tank1" becomes
                                        // "CustomObjectGetValueTank1".
                                        arr = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo((ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectGetValue" + ObjectName } }))));
                                    }
                                }
                                else
                                {
                                    {
                                        {
                                            // Local form: {1, "SecureGetWelreZoObject", {1, user,
                                            // encrypted password, key}}. The payload has four
                                            // elements and no separate argument slot, because the
                                            // name is already in the key.
                                            var arg = new object[] { 1, "SecureGetWelreZoObject",
                                    new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectGetValue" + ObjectName } };
                                            // Reply element 0 is the status. On success element 1
                                            // is the value, and on failure it is the error text.
                                            arr = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(arg)));
                                        }
                                    }
                                }

                                // The null and failure branches only set ErrorString and then fall
                                // through to the final return null.
                                if (arr is null)
                                {
                                    {
                                        // Falls through to the return null at the end of the
                                        // method.
                                        ErrorString = @"Error Obtaining Custom Object";
                                    }
                                }
                                else if (Convert.ToString(arr[0]) == "Success")
                                {
                                    {
                                        // Element 1 is returned as the service sent it, with no
                                        // cast. Its type depends on what was stored.
                                        return arr[1];
                                    }
                                }
                                else
                                {
                                    {
                                        // Convert.ToString turns a null element into an empty
                                        // string, so ErrorString can end up empty here. It is
                                        // never set to null on this path.
                                        ErrorString = Convert.ToString(arr[1]);
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    {
                        // Services below version 91 are never contacted with a request. The
                        // connection from GetOPCWCF stays open and is not removed.
                        ErrorString = @"Error Obtaining Custom Object, this version of OPC Systems does not support Custom Objects.  Upgrade the FENREVEL Service." + "\r\n";
                        return null;
                    }
                }
            }
            catch (System.Exception ex)
            {
                {
                    // The same recovery as the other operations: the version is reset and the
                    // connection is dropped. The exception message is appended to the error text
                    // here.
                    m_LastWelreZoVersion = 0;
                    // A failure inside Remove is swallowed here as well, so the exception text
                    // below still reaches the caller.
                    try
                    {
                        m_colOPCWCF.Remove(NetworkNode);
                    }
                    catch
                    {
                    }
                    // Example of the result: "Error Obtaining Custom Object", then CR LF, then
                    // "Exception: " followed by ex.Message.
                    ErrorString = @"Error Obtaining Custom Object" + "\r\n" + @"Exception: " + ex.Message;
                }
            }
            // Reached after a null reply, a failure reply or an exception. The only non-null
            // result comes from the two success returns above.
            return null;
        }

        [DescriptionAttribute("SetCustomObjectValue Subroutine sets a value to a custom object in the service to be later retreived with the GetCustomObjectValue function.\rObjectName is the name of the custom object to return.\rValue is the desired value for the custom object.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SetCustomObjectValue(string ObjectName, Object Value)
        {
            // As with get, this overload discards ErrorString, so a failed write is silent for its
            // callers.
            string ErrorString = "Success";
            localSetCustomObjectValue(ObjectName, Value, "localhost", ref ErrorString, "");
        }

        [DescriptionAttribute("SetCustomObjectValue Subroutine sets a value to a custom object in the service to be later retreived with the GetCustomObjectValue function.\rObjectName is the name of the custom object to return.\rValue is the desired value for the custom object.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SetCustomObjectValue(string ObjectName, Object Value, string NetworkNode)
        {
            // Empty or null becomes "localhost". The local method repeats the check.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            localSetCustomObjectValue(ObjectName, Value, NetworkNode, ref ErrorString, "");
        }

        [DescriptionAttribute("SetCustomObjectValue Subroutine sets a value to a custom object in the service to be later retreived with the GetCustomObjectValue function.\rObjectName is the name of the custom object to return.\rValue is the desired value for the custom object.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SetCustomObjectValue(string ObjectName, Object Value, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // Any value the caller passed is overwritten with "Success" in the local method before
            // any work starts.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            localSetCustomObjectValue(ObjectName, Value, NetworkNode, ref ErrorString, "");
        }

        [DescriptionAttribute("SetCustomObjectValue Subroutine sets a value to a custom object in the service to be later retreived with the GetCustomObjectValue function.\rObjectName is the name of the custom object to return.\rValue is the desired value for the custom object.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void SetCustomObjectValue(string ObjectName, Object Value, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // The only set overload that takes a hosting name.
            localSetCustomObjectValue(ObjectName, Value, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Stores Value under ObjectName. ErrorString stays "Success" unless a failure is detected.
        /// </summary>
        private void localSetCustomObjectValue(string ObjectName, Object Value, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Same default as the other operations, so the catch removes the key that was used to
            // connect.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF theOPCWCF = null;
            ErrorString = "Success";
            try
            {
                // Connects before any version check, so even an unsupported service is reached
                // once.
                theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Writing needs 128, a higher minimum than reading, which needs only 91.
                if (m_LastWelreZoVersion >= 128)
                {
                    {
                        // Same protocol choice as the other operations. Version and UseProtobuf
                        // must both allow protobuf.
                        if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                        {
                            {
                                // Unlike the get request, this inner message carries no
                                // credentials or version. Only KeyName and FENREVELValue are set.
                                var theSetCommand = new Set_Custom_Object_Value();
                                theSetCommand.KeyName = ObjectName;
                                // The value is wrapped in FENREVEL_Value so that protobuf can carry
                                // an arbitrary object type.
                                theSetCommand.FENREVELValue = new FENREVEL_Value(Value);
                                // Holds the inner Set_Custom_Object_Value bytes, which become
                                // DataAsBytes below.
                                System.IO.MemoryStream innerMemoryStream = new System.IO.MemoryStream();
                                ProtoBuf.Serializer.Serialize(innerMemoryStream, theSetCommand);
                                var theInnerBuffer = innerMemoryStream.ToArray();
                                // A fresh stream for the outer packet. Reusing innerMemoryStream
                                // would append the packet after the inner bytes.
                                System.IO.MemoryStream inputStream = new System.IO.MemoryStream();
                                var theFENREVELPacket = new FENREVELPacket();
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    theFENREVELPacket.Version = 2;
                                    theFENREVELPacket.LDCMode = 1;
                                    theFENREVELPacket.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                    theFENREVELPacket.Version = 1;
                                // enumSetCustomObjectValue tells the service to read DataAsBytes
                                // as a Set_Custom_Object_Value.
                                theFENREVELPacket.CommandNumber = (int)InternalWelreZoForm.FENREVEL_Commands.enumSetCustomObjectValue;
                                theFENREVELPacket.DataAsBytes = theInnerBuffer;
                                ProtoBuf.Serializer.Serialize(inputStream, theFENREVELPacket);
                                var theOriginalBuffer = inputStream.ToArray();
                                // The reply is a Result_And_ErrorString. Its text is copied only
                                // when Success is false.
                                var theResult_And_ErrorString = ProtoBuf.Serializer.Deserialize<Result_And_ErrorString>(new System.IO.MemoryStream(theOPCWCF.SecureFENREVELProtobuf(theOriginalBuffer, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                                // On success ErrorString keeps the "Success" set at the start of
                                // the method, so nothing is written here.
                                if (!theResult_And_ErrorString.Success)
                                {
                                    {
                                        ErrorString = theResult_And_ErrorString.ErrorString;
                                    }
                                }
                            }
                        }
                        else
                        {
                            {
                                // Receives the older protocol's reply: element 0 is the status and
                                // element 1 the error text on failure.
                                object[] arr = null;
                                // In the older protocol the set arguments are {1, name, value}.
                                // This array is nested as the last element of the credential
                                // payload.
                                var arg = new object[] { 1,
                            ObjectName, Value };
                                // The hosted form adds {2, 1, host, ""} in front of the method
                                // name, and the payload stays the same.
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    {
                                        // Payload layout: {1, user, encrypted password,
                                        // "CustomObjectSetValue", {1, name, value}}. The inner
                                        // array is the arg built above.
                                        arr = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo((ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectSetValue", arg } }))));
                                    }
                                }
                                else
                                {
                                    {
                                        {
                                            // Local outer array: {1, "SecureSetWelreZoObject",
                                            // payload}. The payload matches the hosted one.
                                            var arg2 = new object[] { 1, "SecureSetWelreZoObject",
                                    new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectSetValue", arg } };
                                            // Only the status element is checked on success. Any
                                            // further elements in the reply are ignored.
                                            arr = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(arg2)));
                                        }
                                    }
                                }

                                // A null reply is treated as failure because there is no status to
                                // read.
                                if (arr is null)
                                {
                                    {
                                        ErrorString = @"Error Setting Custom Object";
                                    }
                                }
                                else if (Convert.ToString(arr[0]) != "Success")
                                {
                                    {
                                        // A failure reply with only one element throws at arr[1],
                                        // and the catch then reports the exception text.
                                        ErrorString = Convert.ToString(arr[1]);
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    {
                        // Covers services below version 128, including those at 91 to 127 that can
                        // still read values.
                        ErrorString = @"Error Setting Custom Object, this version of OPC Systems does not support Custom Objects.  Upgrade the FENREVEL Service." + "\r\n";
                    }
                }
            }
            catch (System.Exception ex)
            {
                {
                    // Clearing the version makes the next call's threshold checks use whatever
                    // value is in place after its own GetOPCWCF call.
                    m_LastWelreZoVersion = 0;
                    try
                    {
                        m_colOPCWCF.Remove(NetworkNode);
                    }
                    catch
                    {
                    }
                    // The exception message is appended after a CR LF, as in get and delete.
                    ErrorString = @"Error Setting Custom Object" + "\r\n" + @"Exception: " + ex.Message;
                }
            }
        }

        [DescriptionAttribute("DeleteCustomObjectValue Subroutine removes a custom object in the service.\rObjectName is the name of the custom object to delete.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void DeleteCustomObjectValue(string ObjectName)
        {
            // The error text is discarded. Callers that need to know whether the delete worked
            // must use an overload with a ref ErrorString.
            string ErrorString = "Success";
            localDeleteCustomObjectValue(ObjectName, "localhost", ref ErrorString, "");
        }

        [DescriptionAttribute("DeleteCustomObjectValue Subroutine removes a custom object in the service.\rObjectName is the name of the custom object to delete.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void DeleteCustomObjectValue(string ObjectName, string NetworkNode)
        {
            // Defaults the node, as in the other operation groups.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            localDeleteCustomObjectValue(ObjectName, NetworkNode, ref ErrorString, "");
        }

        [DescriptionAttribute("DeleteCustomObjectValue Subroutine removes a custom object in the service.\rObjectName is the name of the custom object to delete.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void DeleteCustomObjectValue(string ObjectName, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // The local method overwrites this with "Success" before doing any work.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            localDeleteCustomObjectValue(ObjectName, NetworkNode, ref ErrorString, "");
        }

        [DescriptionAttribute("DeleteCustomObjectValue Subroutine removes a custom object in the service.\rObjectName is the name of the custom object to delete.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void DeleteCustomObjectValue(string ObjectName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // The only delete overload that passes a hosting name.
            localDeleteCustomObjectValue(ObjectName, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Deletes ObjectName on the service. The outcome is reported only through ErrorString.
        /// </summary>
        private void localDeleteCustomObjectValue(string ObjectName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Same node default as the other operations, so the catch removes the matching entry.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF theOPCWCF = null;
            ErrorString = "Success";
            try
            {
                // Connects before the version check, as in set.
                theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Delete uses the same 128 minimum as list and set.
                if (m_LastWelreZoVersion >= 128)
                {
                    {
                        // The protobuf path is chosen only when both the version and UseProtobuf
                        // allow it.
                        if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                        {
                            {
                                // Holds the protobuf encoding of the bare ObjectName string.
                                System.IO.MemoryStream innerMemoryStream = new System.IO.MemoryStream();
                                // The inner payload is the name string serialized by itself, with
                                // no wrapper message, unlike the get and set requests.
                                ProtoBuf.Serializer.Serialize(innerMemoryStream, ObjectName);
                                var theInnerBuffer = innerMemoryStream.ToArray();
                                System.IO.MemoryStream inputStream = new System.IO.MemoryStream();
                                var theFENREVELPacket = new FENREVELPacket();
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    theFENREVELPacket.Version = 2;
                                    theFENREVELPacket.LDCMode = 1;
                                    theFENREVELPacket.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                    theFENREVELPacket.Version = 1;
                                // enumCustomObjectDeleteValue tells the service that DataAsBytes
                                // holds only a serialized string.
                                theFENREVELPacket.CommandNumber = (int)InternalWelreZoForm.FENREVEL_Commands.enumCustomObjectDeleteValue;
                                theFENREVELPacket.DataAsBytes = theInnerBuffer;
                                ProtoBuf.Serializer.Serialize(inputStream, theFENREVELPacket);
                                var theOriginalBuffer = inputStream.ToArray();
                                // The call flag is derived from RemoteSCADAHostingName, the same
                                // test that set the packet version above.
                                var theResult_And_ErrorString = ProtoBuf.Serializer.Deserialize<Result_And_ErrorString>(new System.IO.MemoryStream(theOPCWCF.SecureFENREVELProtobuf(theOriginalBuffer, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                                // The reply is a Result_And_ErrorString. Its text is copied only
                                // when Success is false.
                                if (!theResult_And_ErrorString.Success)
                                {
                                    {
                                        // Copied only on failure. A successful delete leaves
                                        // "Success" in place.
                                        ErrorString = theResult_And_ErrorString.ErrorString;
                                    }
                                }
                            }
                        }
                        else
                        {
                            {
                                // Receives the older protocol's reply, with the status first.
                                object[] arr = null;
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    {
                                        // The older protocol sends the name as a separate payload
                                        // argument, unlike the get request, which appends it to
                                        // the key.
                                        arr = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo((ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectDeleteValue", ObjectName } }))));
                                    }
                                }
                                else
                                {
                                    {
                                        {
                                            // Local outer array: {1, "SecureSetWelreZoObject", {1,
                                            // user, encrypted password, "CustomObjectDeleteValue",
                                            // name}}.
                                            var arg = new object[] { 1, "SecureSetWelreZoObject",
                                     new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectDeleteValue", ObjectName } };
                                            // Delete sends no value, so only the status and error
                                            // text are read from the reply.
                                            arr = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(arg)));
                                        }
                                    }
                                }

                                // Fixed text, because there is no reply to take a message from.
                                if (arr is null)
                                {
                                    {
                                        ErrorString = @"Error Deleting Custom Object";
                                    }
                                }
                                else if (Convert.ToString(arr[0]) != "Success")
                                {
                                    {
                                        // Convert.ToString turns a null error element into an
                                        // empty string.
                                        ErrorString = Convert.ToString(arr[1]);
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    {
                        // Covers services below version 128. No request is sent to them.
                        ErrorString = @"Error Deleting Custom Object, this version of OPC Systems does not support WCF.  Upgrade the FENREVEL Service." + "\r\n";
                    }
                }
            }
            catch (System.Exception ex)
            {
                {
                    // Every failure that reaches this catch drops the cached version and the
                    // connection for this node.
                    m_LastWelreZoVersion = 0;
                    try
                    {
                        m_colOPCWCF.Remove(NetworkNode);
                    }
                    catch
                    {
                    }
                    // Built as the fixed text, CR LF, then "Exception: " and the exception
                    // message.
                    ErrorString = @"Error Deleting Custom Object" + "\r\n" + @"Exception: " + ex.Message;
                }
            }
        }

        // Runtime State
        [DescriptionAttribute("Stopped Function returns true with the Runtime if fully stopped.\rReturns a Boolean, True for fully stopped, False for in the process of starting or stopping, or started.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool Stopped()
        {
            // The result is false both when the runtime is not fully stopped and on error, and
            // this overload discards the text that tells the two apart.
            string ErrorString = "Success";
            return localStopped("localhost", ref ErrorString, "");
        }

        [DescriptionAttribute("Stopped Function returns true with the Runtime if fully stopped.\rReturns a Boolean, True for fully stopped, False for in the process of starting or stopping, or started.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool Stopped(string NetworkNode)
        {
            // Empty or null becomes "localhost". The local method repeats this.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return localStopped(NetworkNode, ref ErrorString, "");
        }

        [DescriptionAttribute("Stopped Function returns true with the Runtime if fully stopped.\rReturns a Boolean, True for fully stopped, False for in the process of starting or stopping, or started.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool Stopped(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // Overwritten with "Success" by localStopped before any work.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return localStopped(NetworkNode, ref ErrorString, "");
        }

        [DescriptionAttribute("Stopped Function returns true with the Runtime if fully stopped.\rReturns a Boolean, True for fully stopped, False for in the process of starting or stopping, or started.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool Stopped(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // The only Stopped overload that routes through a hosting name.
            return localStopped(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Reports whether the runtime is fully stopped. False means started, starting or stopping,
        /// and false is also returned on every error, so check ErrorString before trusting a false
        /// result.
        /// </summary>
        private bool localStopped(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Defaulted first so that the Remove in the catch matches the key used to connect.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF theOPCWCF = null;
            ErrorString = "Success";
            try
            {
                // The version is read after this call, when the threshold checks below run.
                theOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The runtime state query needs version 94 or later.
                if (m_LastWelreZoVersion >= 94)
                {
                    {
                        // Same protocol choice as the custom object operations.
                        if (m_LastWelreZoVersion >= 300 && theOPCWCF.UseProtobuf())
                        {
                            {
                                // Holds only the packet, because this command carries no inner
                                // message.
                                System.IO.MemoryStream inputStream = new System.IO.MemoryStream();
                                var theFENREVELPacket = new FENREVELPacket();
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    theFENREVELPacket.Version = 2;
                                    theFENREVELPacket.LDCMode = 1;
                                    theFENREVELPacket.LDCHost = RemoteSCADAHostingName;
                                }
                                else
                                    theFENREVELPacket.Version = 1;
                                // As with listing names, no DataAsBytes is attached. The reply is
                                // a bare serialized bool.
                                theFENREVELPacket.CommandNumber = (int)InternalWelreZoForm.FENREVEL_Commands.enumStopped;
                                ProtoBuf.Serializer.Serialize(inputStream, theFENREVELPacket);
                                var theOriginalBuffer = inputStream.ToArray();
                                // Returns straight from the try. ErrorString stays at "Success" on
                                // this path.
                                return ProtoBuf.Serializer.Deserialize<bool>(new System.IO.MemoryStream(theOPCWCF.SecureFENREVELProtobuf(theOriginalBuffer, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                            }
                        }
                        else
                        {
                            {
                                // object[] because reply element 1 is read as a boxed bool.
                                object[] arr = null;
                                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                                {
                                    {
                                        // The hosted form uses SecureGetWelreZoObject, like get,
                                        // and a four-element payload that ends with the key
                                        // "Stopped".
                                        arr = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo((ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "Stopped" } }))));
                                    }
                                }
                                else
                                {
                                    {
                                        {
                                            // Local form: {1, "SecureGetWelreZoObject", {1, user,
                                            // encrypted password, "Stopped"}}.
                                            var arg = new object[] { 1, "SecureGetWelreZoObject",
                                    new object[] { 1, theUser(), theEncryptedPassword(), "Stopped" } };
                                            // Element 0 of the reply is the status and element 1
                                            // holds the state.
                                            arr = ClassByteConvert.FromByte(theOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(arg)));
                                        }
                                    }
                                }

                                // A null reply falls through to the final return false with this
                                // message set.
                                if (arr is null)
                                {
                                    {
                                        // This fixed text is also the first line of the message
                                        // the catch builds.
                                        ErrorString = @"Error Obtaining Stopped Status";
                                    }
                                }
                                else if (Convert.ToString(arr[0]) == "Success")
                                {
                                    {
                                        // Element 1 must be a boxed bool. The cast throws
                                        // otherwise, and the catch below then reports the failure.
                                        return (bool)arr[1];
                                    }
                                }
                                else
                                {
                                    {
                                        // After this the method falls through and returns false.
                                        ErrorString = Convert.ToString(arr[1]);
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    {
                        // This message has no trailing CR LF, unlike the custom object version
                        // messages.
                        ErrorString = "This version of the FENREVEL Service does not support this function.  Please upgrade the Service.";
                    }
                }
            }
            catch (System.Exception ex)
            {
                {
                    // The same recovery as the custom object calls: the version is reset, the node
                    // is removed from m_colOPCWCF and any Remove failure is ignored.
                    m_LastWelreZoVersion = 0;
                    try
                    {
                        m_colOPCWCF.Remove(NetworkNode);
                    }
                    catch
                    {
                    }
                    // The exception message follows "Exception: " on a new line.
                    ErrorString = @"Error Obtaining Stopped Status" + "\r\n" + @"Exception: " + ex.Message;
                }
            }
            // Shared fallback for the null, error, unsupported-version and exception paths.
            return false;
        }

        // Runtime State
        [DescriptionAttribute("Started Function returns true with the Runtime if fully started.\rReturns a Boolean, True for fully started, False for in the process of starting or stopping, or stopped.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool Started()
        {
            // The local copy is discarded when the method returns.
            string ErrorString = "Success";
            // Uses the same defaults as Stopped, a local node with no hosting name, and the error
            // text is discarded.
            return localStarted("localhost", ref ErrorString, "");
        }

        /// <summary>
        /// DescriptionAttribute text only. It does not change how the call runs.
        /// </summary>
        [DescriptionAttribute("Started Function returns true with the Runtime if fully started.\rReturns a Boolean, True for fully started, False for in the process of starting or stopping, or stopped.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool Started(string NetworkNode)
        {
            // Empty or null becomes "localhost" before the call.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // Starts at "Success" and is dropped after the call, so this overload returns only the
            // bool.
            string ErrorString = "Success";
            // Passes "" as the hosting name, so the request goes directly to the node.
            return localStarted(NetworkNode, ref ErrorString, "");
        }
        #endregion
    }
}
