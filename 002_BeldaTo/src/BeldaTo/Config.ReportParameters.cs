/*
 * Reads and writes the parameters of a named report group on a FENREVEL service, either on a
 * network node directly or through a Live Data Cloud host when RemoteSCADAHostingName is given.
 * Each overload fills in defaults, such as localhost and an empty host name, and hands off to a
 * private local worker. The worker gets a service proxy from GetOPCWCF and picks a wire format
 * from the shared m_LastWelreZoVersion. From version 300, when the service agrees, it sends a
 * protobuf request wrapped in a FENREVELPacket; otherwise it sends an object array converted by
 * ClassByteConvert through SecureWelreZo. From version 311 the credential handling changes, and
 * ABFunctions packs or unpacks the payloads. The workers report errors through the ref ErrorString
 * together with null, an empty array, -1 or 0, and any exception also resets m_LastWelreZoVersion
 * to 0 and drops the node's entry from m_colOPCWCF.
 */
using ProtoBuf;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;

namespace BeldaTo
{
    public partial class Config
    {
        #region Properties

        /// <summary>
        /// Public entry for reading a single value. An empty NetworkNode becomes localhost before
        /// the call, and an empty or null RemoteSCADAHostingName keeps the request direct instead
        /// of going through a cloud host.
        /// </summary>
        [Description("The GetReport_Parameter_Value Function returns an object value for the Report Group and Parameter specified." + "\r" + "Returns nothing if service is not reachable." + "\r" + "Parameter is a String of the Parameter Type desired of the Report Group." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetReport_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            // ErrorString is only seeded here. The worker sets it to Success before any work, so
            // whatever the caller passed in is replaced either way.
            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localGetReport_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Fetches one parameter of one group and returns it as a plain object. A TimeSpan result
        /// is returned as its string form. Every failure returns null and puts the reason in
        /// ErrorString.
        /// </summary>
        private object localGetReport_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // The worker applies the same localhost default itself, so the node name used to
            // remove the cached entry in the catch block is never empty.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF ReportService = null;
            object ReturnValue = null;
            // Set before the try so that every return path starts from Success; only the failure
            // branches replace it.
            ErrorString = "Success";
            try
            {
                // GetOPCWCF supplies the proxy for this node and host. The version checks below
                // read m_LastWelreZoVersion as it stands after this call, and a throw from here
                // lands in the catch at the end.
                ReportService = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Servers reporting a version under 128 get no request at all: the method returns
                // null with Unable to access service. Example: version 100 stops here, version 200
                // takes the legacy path, and version 300 with UseProtobuf true takes the protobuf
                // path.
                if (m_LastWelreZoVersion >= 128)
                {

                    // The protobuf path needs both a version of 300 or more and a true answer from
                    // UseProtobuf. A 300+ service that answers false still takes the legacy array
                    // path below.
                    if (m_LastWelreZoVersion >= 300 && ReportService.UseProtobuf()) //Always try to use protobuf
                    {
                        // Two separate MemoryStreams are used. This one holds only the serialized
                        // request body, and getparapackwriter later holds the envelope around it.
                        MemoryStream getparawriter = new MemoryStream();
                        Get_Parameter_Value paradata = new Get_Parameter_Value();
                        // Version 1 of the request body layout. It is separate from the envelope
                        // Version set on the packet further down.
                        paradata.Version = 1;
                        // Servers below version 311 take the user name and encrypted password
                        // inside the request body. From 311 on, a cloud-hosted call puts an empty
                        // user name and a value derived from both credentials in the password
                        // field. A direct call at 311 or later leaves both fields unset, because
                        // the credentials also go as arguments to SecureFENREVELProtobuf.
                        if (m_LastWelreZoVersion < 311)
                        {
                            paradata.UserName = theUser();
                            paradata.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            paradata.UserName = "";
                            paradata.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // Parameter and Group go into the request unchanged; no null or empty
                        // check is made on this side.
                        paradata.ParameterName = Parameter;
                        paradata.GroupName = Group;
                        // The request body is serialized on its own first, then carried as bytes
                        // inside the FENREVELPacket envelope, which is itself serialized for
                        // sending.
                        Serializer.Serialize<Get_Parameter_Value>(getparawriter, paradata);
                        byte[] tosendpara = getparawriter.ToArray();
                        MemoryStream getparapackwriter = new MemoryStream();
                        FENREVELPacket getparapack = new FENREVELPacket();
                        // A hosting name switches the envelope to Version 2 and fills LDCMode and
                        // LDCHost with the target host. Without one, the envelope is Version 1 and
                        // neither LDC field is set.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            getparapack.Version = 2;
                            getparapack.LDCMode = 1; //FENREVEL_User is all that is supported currently for the Get
                            getparapack.LDCHost = RemoteSCADAHostingName;

                        }
                        else
                        {
                            getparapack.Version = 1;
                        }
                        // 267 selects the single-parameter read; localGetReport_Parameter_Values
                        // sends 268. Unlike the setters, this read uses the same command number at
                        // every server version.
                        getparapack.CommandNumber = 267;
                        getparapack.DataAsBytes = tosendpara;
                        Serializer.Serialize<FENREVELPacket>(getparapackwriter, getparapack);
                        byte[] tosendparapacked = getparapackwriter.ToArray();
                        // The final argument is true exactly when a hosting name is given. In
                        // every protobuf case the user name and encrypted password also go as
                        // plain arguments to this call, whatever the body carries.
                        byte[] pararesult = ReportService.SecureFENREVELProtobuf(tosendparapacked, theUser(), theEncryptedPassword(), (String.IsNullOrEmpty(RemoteSCADAHostingName) == false));

                        // From 311 the reply bytes pass through ConfigUnPack before they are
                        // deserialized. For a hosted call the instance ID is the same
                        // credential-derived string that serves as the key; for a direct call it
                        // is the service's BaseInstanceID.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = ReportService.BaseInstanceID();
                            }
                            // An unpack failure returns null with Network Error instead of falling
                            // into the outer catch, so m_LastWelreZoVersion and the cached node
                            // entry stay as they were.
                            try
                            {
                                pararesult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, pararesult);
                            }
                            catch (Exception)
                            {
                                ErrorString = "Network Error";
                                return null;
                            }
                        }

                        // The value comes back as a FENREVEL_Value. GetValue turns it into a plain
                        // object; on failure the server's ErrorString is passed through and null
                        // is returned.
                        Result_FENREVELValue paraval = Serializer.Deserialize<Result_FENREVELValue>(new MemoryStream(pararesult));
                        // The Result field must equal Success exactly, since string == in C# is an
                        // ordinal, case-sensitive comparison. Any other text is treated as
                        // failure, and the server's ErrorString is handed back.
                        if (paraval.Result == "Success")
                        {
                            ReturnValue = paraval.FENREVELValue.GetValue();
                        }
                        else
                        {
                            ErrorString = paraval.ErrorString;
                            return null;
                        }



                    }
                    else //Otherwise use legacy byte methodology
                    {
                        // Legacy path: ClassByteConvert.ToByte turns the request object array into
                        // bytes, SecureWelreZo sends them, and ClassByteConvert.FromByte turns the
                        // reply back into an object array. The credentials travel inside the inner
                        // argument array, not as call arguments.
                        Object[] netarray = null;
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The hosted layout has six slots: mode 2, a version, the hosting
                            // name, an empty string, the remote method name and the argument
                            // array. Example for parameter P in group G: {2, 1, host, "",
                            // "SecureGetReport_Parameter_Value", {1, user, encrypted password, P,
                            // G}}.
                            Object[] getparam = new object[6];
                            getparam[0] = 2; //2 - ReWebServiceParameter is not an array and 1 - ReWebServiceParameter is an array
                            getparam[1] = 1;  //Version get
                            getparam[2] = RemoteSCADAHostingName; //not used by IsOnHostingNetwork
                            getparam[3] = ""; //Not used by IsOnHostingNetwork
                            getparam[4] = "SecureGetReport_Parameter_Value";
                            // Inner arguments are a leading 1, the user name, the encrypted
                            // password, then Parameter and Group, in that order.
                            Object[] secparams = new object[5];
                            secparams[0] = 1;
                            secparams[1] = theUser();
                            secparams[2] = theEncryptedPassword();
                            secparams[3] = Parameter;
                            secparams[4] = Group;
                            getparam[5] = secparams;
                            netarray = ClassByteConvert.FromByte(ReportService.SecureWelreZo(ClassByteConvert.ToByte(getparam)));
                        }
                        else
                        {
                            // The direct layout has three slots: mode 1, the method name and the
                            // same five-item argument array as the hosted case, for example {1,
                            // "SecureGetReport_Parameter_Value", {1, user, encrypted password, P,
                            // G}}.
                            Object[] getparam = new object[3];
                            getparam[0] = 1; //2 - ReWebServiceParameter is not an array and 1 - ReWebServiceParameter is an array
                            getparam[1] = "SecureGetReport_Parameter_Value";
                            Object[] secparams = new object[5];
                            secparams[0] = 1;
                            secparams[1] = theUser();
                            secparams[2] = theEncryptedPassword();
                            secparams[3] = Parameter;
                            secparams[4] = Group;
                            getparam[2] = secparams;
                            netarray = ClassByteConvert.FromByte(ReportService.SecureWelreZo(ClassByteConvert.ToByte(getparam)));
                        }
                        // The reply is read by position: slot 0 is the status text, and slot 1 is
                        // the value on success or the error message otherwise. A null reply leaves
                        // ReturnValue null and sets a generic error. A reply with fewer entries
                        // than the slot read throws, and the catch reports it.
                        if (netarray == null)
                            ErrorString = "Error Obtaining Report Parameter";
                        else if (Convert.ToString(netarray[0]) == "Success")
                            ReturnValue = netarray[1];
                        else
                            ErrorString = Convert.ToString(netarray[1]);
                    }

                }
                else
                {
                    ErrorString = "Unable to access service";
                    return null;
                }



                // Only an exact TimeSpan type is converted. For example, 1 hour 30 minutes comes
                // back as "01:30:00". Every other type, and null, is returned as is.
                if (ReturnValue != null)
                    if (ReturnValue.GetType() == typeof(TimeSpan))
                        return ((TimeSpan)ReturnValue).ToString();

                return ReturnValue;
            }
            catch (Exception e)
            {
                // Any exception resets the shared version to 0 and removes this node's entry from
                // m_colOPCWCF. A failure of that removal is swallowed, so the original exception
                // message still reaches ErrorString.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The message is a fixed prefix and the exception text, joined by CR LF.
                ErrorString = "Error Obtaining Report Parameter" + "\r\n" + "Exception: " + e.Message;
                return null;
            }
        }

        /// <summary>
        /// Shortest overload: always localhost, no hosting name, and the error text stays in a
        /// local variable. A caller of this form sees only an empty array when something fails,
        /// with no reason.
        /// </summary>
        [Description("The GetReport_Parameter_Values Function returns an array of object values for the Report Group specified." + "\r" + "The order of the array corresponds with the GetReportParameterStrings Function order." + "\r" + "Returns empty array if service is not reachable.\rGroup is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetReport_Parameter_Values(string Group)
        {
            string ErrorString = "Success";
            return localGetReport_Parameter_Values(Group, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Same as the one-argument form but with a chosen node. Errors are again visible only as
        /// an empty array.
        /// </summary>
        [Description("The GetReport_Parameter_Values Function returns an array of object values for the Report Group specified.\rThe order of the array corresponds with the GetReportParameterStrings Function order." + "\r" + "Returns empty array if service is not reachable.\rGroup is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetReport_Parameter_Values(string Group, string NetworkNode)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            string ErrorString = "Success";
            return localGetReport_Parameter_Values(Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The only public overload of this read that returns the error text to the caller. It
        /// still never uses a hosting name.
        /// </summary>
        [Description("The GetReport_Parameter_Values Function returns an array of object values for the Report Group specified." + "\r" + "The order of the array corresponds with the GetReportParameterStrings Function order." + "\r" + "Returns empty array if service is not reachable." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetReport_Parameter_Values(string Group, string NetworkNode, ref string ErrorString)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localGetReport_Parameter_Values(Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Private overload that also takes a hosting name. It is the only overload here that
        /// passes one through to the worker for the multi-value read.
        /// </summary>
        private object[] GetReport_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localGetReport_Parameter_Values(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Reads every parameter value of Group in one request and returns them in the order the
        /// service supplies them. Before the array is returned, TimeSpan entries become strings and
        /// null entries become empty strings. Every failure returns a zero-length array and sets
        /// ErrorString.
        /// </summary>
        private object[] localGetReport_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Both arrays start with zero length, so a path that never fills ReturnValues, such as
            // a null legacy reply or a failure status, still ends with an empty array and not
            // null.
            object[] EmptyValues = new object[0];
            object[] ReturnValues = new object[0];
            // ii serves first as the index when copying protobuf values and is then reset to 0 for
            // the post-processing loop.
            int ii = 0;
            string tspstring = null;
            TimeSpan tsp = new TimeSpan();

            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF ReportService = null;
            ErrorString = "Success";

            try
            {
                ReportService = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // The multi-value read accepts servers from version 60, lower than the 128 needed
                // by the single read and both setters. Example: a version 100 server answers here,
                // but GetReport_Parameter_Value refuses it.
                if (m_LastWelreZoVersion >= 60)
                {
                    if (m_LastWelreZoVersion >= 300 && ReportService.UseProtobuf()) //Always try to use protobuf
                    {
                        MemoryStream getparawriter = new MemoryStream();
                        Get_Parameter_Values paradata = new Get_Parameter_Values();
                        paradata.Version = 1;
                        // Same credential rules as the single read. Before 311 the credentials go
                        // in the body; from 311 a hosted call sends an empty user and the derived
                        // value; a direct call at 311 or later leaves both unset.
                        if (m_LastWelreZoVersion < 311)
                        {
                            paradata.UserName = theUser();
                            paradata.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            paradata.UserName = "";
                            paradata.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        paradata.GroupName = Group;
                        // Unlike the single read, this request names no parameter, only the group.
                        // It also sends ConvertPropertiesVersion as the string "1".
                        paradata.ConvertPropertiesVersion = "1";
                        Serializer.Serialize<Get_Parameter_Values>(getparawriter, paradata);
                        byte[] tosendpara = getparawriter.ToArray();
                        MemoryStream getparapackwriter = new MemoryStream();
                        FENREVELPacket getparapack = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            getparapack.Version = 2;
                            getparapack.LDCMode = 1; //FENREVEL_User is all that is supported currently for the Get
                            getparapack.LDCHost = RemoteSCADAHostingName;

                        }
                        else
                        {
                            getparapack.Version = 1;
                        }
                        // 268 is the multi-value read command. The rest of the envelope matches
                        // the single read, including Version 2 with the LDC fields for a hosted
                        // call.
                        getparapack.CommandNumber = 268;
                        getparapack.DataAsBytes = tosendpara;
                        Serializer.Serialize<FENREVELPacket>(getparapackwriter, getparapack);
                        byte[] tosendparapacked = getparapackwriter.ToArray();
                        byte[] pararesult = ReportService.SecureFENREVELProtobuf(tosendparapacked, theUser(), theEncryptedPassword(), (String.IsNullOrEmpty(RemoteSCADAHostingName) == false));

                        // Same unpack step as the single read, but a failure here reports Invalid
                        // security access. and returns an empty array. As there, it bypasses the
                        // outer catch and leaves the cached state alone.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                            else
                            {
                                instanceID = ReportService.BaseInstanceID();
                            }
                            try
                            {
                                pararesult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, pararesult);
                            }
                            catch (Exception)
                            {
                                ErrorString = "Invalid security access.";
                                return EmptyValues;
                            }
                        }

                        // On success each FENREVELValues entry is unwrapped with GetValue into a
                        // new array of the same length and order. A Success reply whose
                        // FENREVELValues is null throws at Length and ends in the outer catch.
                        Result_FENREVELValues parainfo = Serializer.Deserialize<Result_FENREVELValues>(new MemoryStream(pararesult));
                        if (parainfo.Result == "Success")
                        {
                            ReturnValues = new Object[parainfo.FENREVELValues.Length];
                            for (ii = 0; ii < parainfo.FENREVELValues.Length; ii++)
                            {
                                ReturnValues[ii] = parainfo.FENREVELValues[ii].GetValue();
                            }
                        }
                        else
                        {
                            ErrorString = parainfo.ErrorString;
                            return EmptyValues;
                        }
                    }
                    else //Otherwise use legacy byte methodology
                    {

                        // The legacy layout matches the single read except for the method name and
                        // a four-item argument array that ends with Group after the credentials.
                        Object[] netarray = null;
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Hosted form: {2, 1, host, "", "SecureGetReport_Parameter_Values",
                            // {1, user, encrypted password, Group}}.
                            Object[] getparam = new object[6];
                            getparam[0] = 2; //2 - ReWebServiceParameter is not an array and 1 - ReWebServiceParameter is an array
                            getparam[1] = 1;  //Version get
                            getparam[2] = RemoteSCADAHostingName; //not used by IsOnHostingNetwork
                            getparam[3] = ""; //Not used by IsOnHostingNetwork
                            getparam[4] = "SecureGetReport_Parameter_Values";
                            Object[] secparams = new object[4];
                            secparams[0] = 1;
                            secparams[1] = theUser();
                            secparams[2] = theEncryptedPassword();
                            secparams[3] = Group;
                            getparam[5] = secparams;
                            netarray = ClassByteConvert.FromByte(ReportService.SecureWelreZo(ClassByteConvert.ToByte(getparam)));
                        }
                        else
                        {                        
                            // Direct form: {1, "SecureGetReport_Parameter_Values", {1, user,
                            // encrypted password, Group}}.
                            Object[] getparam = new object[3];
                            getparam[0] = 1; //2 - ReWebServiceParameter is not an array and 1 - ReWebServiceParameter is an array
                            getparam[1] = "SecureGetReport_Parameter_Values";
                            Object[] secparams = new object[4];
                            secparams[0] = 1; 
                            secparams[1] = theUser(); 
                            secparams[2] = theEncryptedPassword(); 
                            secparams[3] = Group;
                            getparam[2] = secparams;
                            netarray = ClassByteConvert.FromByte(ReportService.SecureWelreZo(ClassByteConvert.ToByte(getparam)));
                        }
                        // On success, slot 1 is cast to an object array; a value of any other type
                        // throws and is caught below. On failure, slot 1 is the error text and
                        // ReturnValues stays empty.
                        if (netarray == null)
                            ErrorString = "Error Obtaining Report Parameters";
                        else if (Convert.ToString(netarray[0]) == "Success")
                            ReturnValues = (object[])netarray[1];
                        else
                            ErrorString = Convert.ToString(netarray[1]);
                    }

                }
                else
                {
                    ErrorString = "Unable to access service";
                    return EmptyValues;
                }



                // Post-processing changes ReturnValues in place. Setting elements of an array
                // inside a foreach over it is allowed, because the array's length never changes.
                // Example: {5, TimeSpan 00:00:10, null} becomes {5, "00:00:10", ""}.
                ii = 0;
                foreach (object thisobj in ReturnValues)
                {
                    if (thisobj != null)
                    {
                        if (thisobj.GetType() == typeof(TimeSpan))
                        {
                            tsp = (TimeSpan)thisobj;
                            tspstring = tsp.ToString();
                            ReturnValues[ii] = tspstring;
                        }
                    }
                    else
                    {
                        // Null entries become empty strings here. The single read, by contrast,
                        // returns a null value unchanged.
                        ReturnValues[ii] = "";
                    }
                    ii++;
                }
                // A non-empty result is returned as filled, and a zero-length result returns
                // EmptyValues, which is also zero-length. From the array alone, an empty group and
                // a failure look the same; only ErrorString tells them apart.
                if (ReturnValues.GetLength(0) > 0)
                    return ReturnValues;
                else
                    return EmptyValues;
            }
            catch (Exception e)
            {
                // Same recovery as the single read: the version is reset to 0, the node entry is
                // dropped, and an empty array is returned with the exception message.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error Obtaining Report Parameters" + "\r\n" + "Exception: " + e.Message;
                return EmptyValues;
            }
        }

        /// <summary>
        /// Fixed to localhost with no hosting name. The error text stays local, so the caller sees
        /// only -1, 0 or 1.
        /// </summary>
        [Description("The SetReport_Parameter_Value Function sets an object value for the Report Group and Parameter specified." + "\r" + "Returns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly." + "\r" + "Returns 1 if the function was successful." + "\r" + "Parameter is a String of the Parameter Type desired of the Report Group." + "\r" + "Value is the desired value to set." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetReport_Parameter_Value(string Parameter, object Value, string Group)
        {
            string ErrorString = "Success";
            return localSetReport_Parameter_Value(Parameter, Value, Group, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Adds a choice of node; the error text is still not returned.
        /// </summary>
        [Description("The SetReport_Parameter_Value Function sets an object value for the Report Group and Parameter specified." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 0 if the Group does not exist or the value did not get set correctly." + "\r" + "Returns 1 if the function was successful." + "\r" + "Parameter is a String of the Parameter Type desired of the Report Group." + "\r" + "Value is the desired value to set." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetReport_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            string ErrorString = "Success";
            return localSetReport_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Returns the error text through ErrorString but never uses a hosting name.
        /// </summary>
        [Description("The SetReport_Parameter_Value Function sets an object value for the Report Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Report Group.\rValue is the desired value to set.\rGroup is a String of the Report Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetReport_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localSetReport_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The only overload of the single setter that can reach a cloud host, by passing
        /// RemoteSCADAHostingName through to the worker.
        /// </summary>
        [Description("The SetReport_Parameter_Value Function sets an object value for the Report Group and Parameter specified.\rReturns -1 if service is not reachable.\rReturns 0 if the Group does not exist or the value did not get set correctly.\rReturns 1 if the function was successful.\rParameter is a String of the Parameter Type desired of the Report Group.\rValue is the desired value to set.\rGroup is a String of the Report Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetReport_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localSetReport_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Writes one parameter value and maps the outcome to an int. It returns 1 when the reply's
        /// first entry is Success, 0 when the reply is null or reports a failure, and -1 when the
        /// version is below 128 or anything throws. Both protocol branches leave a string array
        /// reply that is checked in one place after them.
        /// </summary>
        private int localSetReport_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF ReportService = null;
            ErrorString = "Success";

            try
            {
                ReportService = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // ReturnValue turns true only on a Success reply, so every other path that reaches
                // the end returns 0.
                bool ReturnValue = false;

                if (m_LastWelreZoVersion >= 128)
                {
                    // Both protocol branches store their reply in intstringarray, so the status
                    // check after the branches serves both.
                    String[] intstringarray = null;
                    if (m_LastWelreZoVersion >= 300 && ReportService.UseProtobuf()) //Always try to use protobuf
                    {
                        MemoryStream setparawriter = new MemoryStream();
                        Set_Parameter_Value paradata = new Set_Parameter_Value();
                        paradata.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            paradata.UserName = theUser();
                            paradata.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            paradata.UserName = "";
                            paradata.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        paradata.ParameterName = Parameter;
                        paradata.GroupName = Group;
                        // The value is wrapped in FENREVEL_Value, the same type whose GetValue
                        // unwraps replies in the read methods.
                        paradata.FENREVELValue = new FENREVEL_Value(Value);
                        Serializer.Serialize<Set_Parameter_Value>(setparawriter, paradata);
                        byte[] tosendpara = setparawriter.ToArray();
                        MemoryStream setparapackwriter = new MemoryStream();
                        FENREVELPacket setparapack = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            setparapack.Version = 2;
                            setparapack.LDCMode = 1; //FENREVEL_User is all that is supported currently for the Get
                            setparapack.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            setparapack.Version = 1;
                        }
                        // Only a direct call to a server at 311 or later packs the body with
                        // ConfigPack and uses command 1265. ConfigPack is keyed by the
                        // credential-derived string and the service's BaseInstanceID. A hosted
                        // call or an older server sends the plain body under 265. Example: version
                        // 320 with no host sends 1265 packed, version 320 with a host sends 265
                        // plain, and version 305 sends 265 plain.
                        if (m_LastWelreZoVersion >= 311 && String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            setparapack.CommandNumber = 1265;
                            tosendpara = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), ReportService.BaseInstanceID(), tosendpara);
                        }
                        else
                        {
                            setparapack.CommandNumber = 265;
                        }
                        setparapack.DataAsBytes = tosendpara;
                        Serializer.Serialize<FENREVELPacket>(setparapackwriter, setparapack);
                        byte[] tosendparapacked = setparapackwriter.ToArray();

                        // The reply is deserialized straight into a string array. Unlike in the
                        // read methods, there is no unpack step, even at 311 or later.
                        intstringarray = Serializer.Deserialize<String[]>(new MemoryStream(ReportService.SecureFENREVELProtobuf(tosendparapacked, theUser(), theEncryptedPassword(), (String.IsNullOrEmpty(RemoteSCADAHostingName) == false))));
                    }
                    else //Otherwise use legacy byte methodology
                    {
                        // The legacy set sends six inner arguments: 1, user, encrypted password,
                        // Parameter, Value and Group. Value goes in as the raw object, not wrapped
                        // in FENREVEL_Value as in the protobuf branch.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Object[] getparam = new object[6];
                            getparam[0] = 2; //2 - ReWebServiceParameter is not an array and 1 - ReWebServiceParameter is an array
                            getparam[1] = 1;  //Version get
                            getparam[2] = RemoteSCADAHostingName; //not used by IsOnHostingNetwork
                            getparam[3] = ""; //Not used by IsOnHostingNetwork
                            getparam[4] = "SecureSetReport_Parameter_Value";
                            Object[] secparams = new object[6];
                            secparams[0] = 1;
                            secparams[1] = theUser();
                            secparams[2] = theEncryptedPassword();
                            secparams[3] = Parameter;
                            secparams[4] = Value;
                            secparams[5] = Group;
                            getparam[5] = secparams;
                            // The converted reply is cast to a string array; a reply of any other
                            // type throws and becomes -1 in the catch.
                            intstringarray = (String[])ClassByteConvert.FromByte(ReportService.SecureWelreZo((ClassByteConvert.ToByte(getparam))));
                        }
                        else
                        {
                            Object[] getparam = new object[3];
                            getparam[0] = 1; //2 - ReWebServiceParameter is not an array and 1 - ReWebServiceParameter is an array
                            getparam[1] = "SecureSetReport_Parameter_Value";
                            Object[] secparams = new object[6];
                            secparams[0] = 1;
                            secparams[1] = theUser();
                            secparams[2] = theEncryptedPassword();
                            secparams[3] = Parameter;
                            secparams[4] = Value;
                            secparams[5] = Group;
                            getparam[2] = secparams;
                            intstringarray = (String[])ClassByteConvert.FromByte(ReportService.SecureWelreZo((ClassByteConvert.ToByte(getparam))));
                        }
                    }
                    // Slot 0 is the status and slot 1 the error text. A failure reply with only
                    // one entry throws when slot 1 is read and ends as -1.
                    if (intstringarray == null)
                        ErrorString = "Error Updating Report Parameter";
                    else if (intstringarray[0] == "Success")
                        ReturnValue = true;
                    else
                        ErrorString = intstringarray[1];

                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }

                if (ReturnValue)
                    return 1;
                else
                    return 0;
            }
            catch (Exception e)
            {
                // Same recovery as the reads. The -1 returned here is the same value as for a
                // server below version 128, so only ErrorString tells the two cases apart.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error Updating Report Parameter" + "\r\n" + "Exception: " + e.Message;
                return -1;
            }
        }

        /// <summary>
        /// Fixed to localhost with no hosting name. Parameters and Values are sent as given and
        /// paired by index, and the error text is not returned.
        /// </summary>
        [Description("The SetReport_Parameter_Values Function sets multiple Parameter values for the Report Group specified." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if the function was successful." + "\r" + "Parameters is a String array of the Parameter Types desired of the Report Group." + "\r" + "Values is an Object array the desired values to set." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetReport_Parameter_Values(string[] Parameters, object[] Values, string Group)
        {
            string ErrorString = "Success";
            return localSetReport_Parameter_Values(Parameters, Values, Group, "localhost", ref ErrorString, "");
        }

        /// <summary>
        /// Adds a choice of node; the error text is still not returned.
        /// </summary>
        [Description("The SetReport_Parameter_Values Function sets multiple Parameter values for the Report Group specified." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if the function was successful." + "\r" + "Parameters is a String array of the Parameter Types desired of the Report Group." + "\r" + "Values is an Object array the desired values to set." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetReport_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            string ErrorString = "Success";
            return localSetReport_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// Returns the error text through ErrorString but never uses a hosting name.
        /// </summary>
        [Description("The SetReport_Parameter_Values Function sets multiple Parameter values for the Report Group specified.\rReturns -1 if service is not reachable.\rReturns 1 if the function was successful.\rParameters is a String array of the Parameter Types desired of the Report Group.\rValues is an Object array the desired values to set.\rGroup is a String of the Report Group desired.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetReport_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localSetReport_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The only overload of the multi-value setter that passes a hosting name through to the
        /// worker.
        /// </summary>
        [Description("The SetReport_Parameter_Values Function sets multiple Parameter values for the Report Group specified." + "\r" + "Returns -1 if service is not reachable." + "\r" + "Returns 1 if the function was successful." + "\r" + "Parameters is a String array of the Parameter Types desired of the Report Group." + "\r" + "Values is an Object array the desired values to set." + "\r" + "Group is a String of the Report Group desired." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "ErrorString will be set to Success when function is successful and an error message when in error." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetReport_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localSetReport_Parameter_Values(Parameters, Values, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Writes several parameters in one request and maps the outcome to 1, 0 or -1 the same way
        /// as the single setter. It differs in its command numbers, 264 and 1264, in the Adding
        /// flag sent as false, and in carrying arrays instead of single items.
        /// </summary>
        private int localSetReport_Parameter_Values(string[] Parameters, object[] Values, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {

            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF ReportService = null;
            ErrorString = "Success";

            try
            {
                ReportService = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                bool ReturnValue = false;

                if (m_LastWelreZoVersion >= 128)
                {
                    String[] intstringarray = null;
                    if (m_LastWelreZoVersion >= 300 && ReportService.UseProtobuf()) //Always try to use protobuf
                    {
                        MemoryStream setparaswriter = new MemoryStream();
                        Set_Parameter_Values paradata = new Set_Parameter_Values();
                        paradata.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            paradata.UserName = theUser();
                            paradata.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            paradata.UserName = "";
                            paradata.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // Parameters is sent as given; its length is not compared with that of
                        // Values here.
                        paradata.ParameterNames = Parameters;
                        paradata.GroupName = Group;
                        // Each value is wrapped in FENREVEL_Value in the same order, so Values[i]
                        // is meant for Parameters[i]. A null Values array throws here and is
                        // reported through the outer catch as -1.
                        FENREVEL_Value[] vals = new FENREVEL_Value[Values.Length];
                        int jj = 0;
                        for (jj = 0; jj < Values.Length; jj++)
                        {
                            vals[jj] = new FENREVEL_Value(Values[jj]);
                        }
                        paradata.FENREVELValues = vals;
                        paradata.Adding = false;
                        Serializer.Serialize<Set_Parameter_Values>(setparaswriter, paradata);
                        byte[] tosendpara = setparaswriter.ToArray();
                        MemoryStream setparapackwriter = new MemoryStream();
                        FENREVELPacket setparapack = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            setparapack.Version = 2;
                            setparapack.LDCMode = 1; //FENREVEL_User is all that is supported currently for the Get
                            setparapack.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            setparapack.Version = 1;
                        }
                        // Same packing rule as the single setter: a direct call to a server at 311
                        // or later packs the body and uses 1264, and all other calls send it plain
                        // under 264.
                        if (m_LastWelreZoVersion >= 311 && String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            setparapack.CommandNumber = 1264;
                            tosendpara = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), ReportService.BaseInstanceID(), tosendpara);
                        }
                        else
                        {
                            setparapack.CommandNumber = 264;
                        }
                        setparapack.DataAsBytes = tosendpara;
                        Serializer.Serialize<FENREVELPacket>(setparapackwriter, setparapack);
                        byte[] tosendparapacked = setparapackwriter.ToArray();

                        // As in the single setter, the reply is read directly as a string array,
                        // with no unpack step.
                        intstringarray = Serializer.Deserialize<String[]>(new MemoryStream(ReportService.SecureFENREVELProtobuf(tosendparapacked, theUser(), theEncryptedPassword(), (String.IsNullOrEmpty(RemoteSCADAHostingName) == false))));
                    }
                    else //Otherwise use legacy byte methodology
                    {
                        // The legacy form puts the whole Parameters and Values arrays in as two
                        // inner arguments, with Values as raw objects. Hosted form: {2, 1, host,
                        // "", "SecureSetReport_Parameter_Values", {1, user, encrypted password,
                        // Parameters, Values, Group}}.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Object[] getparam = new object[6];
                            getparam[0] = 2; //2 - ReWebServiceParameter is not an array and 1 - ReWebServiceParameter is an array
                            getparam[1] = 1;  //Version get
                            getparam[2] = RemoteSCADAHostingName; //not used by IsOnHostingNetwork
                            getparam[3] = ""; //Not used by IsOnHostingNetwork
                            getparam[4] = "SecureSetReport_Parameter_Values";
                            Object[] secparams = new object[6];
                            secparams[0] = 1;
                            secparams[1] = theUser();
                            secparams[2] = theEncryptedPassword();
                            secparams[3] = Parameters;
                            secparams[4] = Values;
                            secparams[5] = Group;
                            getparam[5] = secparams;
                            intstringarray = (string[])ClassByteConvert.FromByte(ReportService.SecureWelreZo((ClassByteConvert.ToByte(getparam))));
                        }
                        else
                        {
                            // Direct form: {1, "SecureSetReport_Parameter_Values", {1, user,
                            // encrypted password, Parameters, Values, Group}}.
                            Object[] getparam = new object[3];
                            getparam[0] = 1; //2 - ReWebServiceParameter is not an array and 1 - ReWebServiceParameter is an array
                            getparam[1] = "SecureSetReport_Parameter_Values";
                            Object[] secparams = new object[6];
                            secparams[0] = 1;
                            secparams[1] = theUser();
                            secparams[2] = theEncryptedPassword();
                            secparams[3] = Parameters;
                            secparams[4] = Values;
                            secparams[5] = Group;
                            getparam[2] = secparams;
                            intstringarray = (string[])ClassByteConvert.FromByte(ReportService.SecureWelreZo((ClassByteConvert.ToByte(getparam))));
                        }
                    }
                    // One status check serves both branches. Success gives 1, while a null reply
                    // or any other status gives 0 with the reason in ErrorString.
                    if (intstringarray == null)
                        ErrorString = "Error Updating Report Parameters";
                    else if (intstringarray[0] == "Success")
                        ReturnValue = true;
                    else
                        ErrorString = intstringarray[1];

                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }

                if (ReturnValue)
                    return 1;
                else
                    return 0;
            }
            catch (Exception e)
            {
                // Same recovery as the other workers: the version is reset to 0, the node entry is
                // dropped, and -1 is returned with the exception message.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                ErrorString = "Error Updating Report Parameters" + "\r\n" + "Exception: " + e.Message;
                return -1;
            }

        }

        /// <summary>
        /// Returns the CSV heading text for localhost with no hosting name. The work is done by
        /// localReportCSVHeaderString.
        /// </summary>
        [Description("The ReportCSVHeaderString Function returns a String of comma-separated heading to be used with the ReportCSVExport Function." + "\r" + "Returns Empty String if service is not reachable." + "\r" + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection." + "\r" + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string ReportCSVHeaderString()
        {
            return localReportCSVHeaderString("localhost", "");
        }

        #endregion
    }
}
