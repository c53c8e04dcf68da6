/*
 * Handles recipe-group operations on a FENREVEL service: removing a group, listing parameter type
 * strings, and reading one or all parameter values of a group. Public overloads fill in defaults
 * and pass the call to one private worker per operation. Each worker gets a client from GetOPCWCF
 * and then picks a wire format from m_LastWelreZoVersion. From version 300, when UseProtobuf
 * agrees, it builds a ProtoBuf FENREVELPacket; otherwise it sends an object array through
 * SecureWelreZo, and the workers that test for version 128 report the service as unreachable below
 * it. A non-empty RemoteSCADAHostingName switches each format to its hosted form, and from version
 * 311 it also changes where credentials go and how replies are unpacked. On any exception a worker
 * sets m_LastWelreZoVersion to 0 and removes the cached client for that NetworkNode from
 * m_colOPCWCF; both are shared by all calls in the class.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;

namespace BeldaTo
{
    public partial class Config
    {

        /// <summary>
        /// This is the direct-connection form. An empty NetworkNode becomes localhost, and an empty
        /// hosting name is passed on, so the worker talks to the node itself rather than to a
        /// hosted service by name.
        /// </summary>
        [System.ComponentModel.Description("The RemoveRecipeGroup Function removes a Recipe Group from the existing Recipe configuration.\r" +
                                           "Returns -1 if service is not reachable.\r" +
                                           "Returns 1 if successful.\r" +
                                           "Returns 0 if the Group does not exist or removing the Group failed.\r" +
                                           "Group is the name of the Group to remove.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveRecipeGroup(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // The worker sets ErrorString back to Success on entry in any case. A message the
            // caller passes in is never kept; after the call ErrorString holds only what this call
            // produced.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRemoveRecipeGroup(Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// This is the same as the direct form, but it passes RemoteSCADAHostingName on unchanged.
        /// When the name is non-empty, every request path in the worker wraps the command for that
        /// hosted service instead of the node's own.
        /// </summary>
        [System.ComponentModel.Description("The RemoveRecipeGroup Function removes a Recipe Group from the existing Recipe configuration.\r" +
                                           "Returns -1 if service is not reachable.\r" +
                                           "Returns 1 if successful.\r" +
                                           "Returns 0 if the Group does not exist or removing the Group failed.\r" +
                                           "Group is the name of the Group to remove.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int RemoveRecipeGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localRemoveRecipeGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns 1 only when the reply's first element is the exact string Success. It returns 0
        /// when the reply is null or reports anything else, and in that case the reply's second
        /// element becomes ErrorString. It returns -1 when the version is below 128 or when
        /// anything throws. Example: a reply {"X", "msg"} gives 0 with "msg" in ErrorString.
        /// </summary>
        private int localRemoveRecipeGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Normalizing here means the name passed to GetOPCWCF and the name later passed to
            // m_colOPCWCF.Remove in the catch block are the same string.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF myWCF = null;
            // Set before any work, so a successful call always reports Success whatever the caller
            // passed in.
            ErrorString = "Success";
            try
            {
                // The client is fetched first; m_LastWelreZoVersion is read only after this call
                // returns, and every branch below depends on that value.
                myWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                bool Success = false;
                // Below 128 no request is sent at all; the method returns -1 with "Unable to
                // access service" and does not touch the cached client.
                if (m_LastWelreZoVersion >= 128)
                {
                    string[] RecipeReturnArray = null;
                    // The protobuf path needs both version 300 or higher and the client agreeing
                    // through UseProtobuf. If either fails, the call falls back to the
                    // SecureWelreZo object-array format even on a new service.
                    if (m_LastWelreZoVersion >= 300 && myWCF.UseProtobuf())
                    {
                        MemoryStream theStream = new MemoryStream();
                        Ver_User_Pass_String theUPS = new Ver_User_Pass_String();
                        theUPS.Version = 1;
                        // Where the credentials go depends on the version. Below 311 the plain
                        // user name and encrypted password go inside the payload. From 311 with a
                        // hosting name, UserName is empty and EncryptedPassword holds
                        // ComputeABAsString of the two. From 311 without a hosting name, neither
                        // field is set and the credentials travel only as SecureFENREVELProtobuf
                        // arguments. Example: version 305 takes the first branch.
                        if (m_LastWelreZoVersion < 311)
                        {
                            theUPS.UserName = theUser();
                            theUPS.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theUPS.UserName = "";
                            theUPS.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The group name goes in the generic StringValue field; nothing else in
                        // the request names the group.
                        theUPS.StringValue = Group;
                        // The request is encoded in two layers. The inner object is serialized to
                        // arData, which becomes DataAsBytes of an outer FENREVELPacket, and that
                        // packet is serialized again into arToSend.
                        ProtoBuf.Serializer.Serialize(theStream, theUPS);
                        byte[] arData = theStream.ToArray();
                        MemoryStream P = new MemoryStream();
                        FENREVELPacket theO = new FENREVELPacket();
                        // Packet Version 2 marks a hosted request and carries LDCMode
                        // ExactNameMatch and LDCHost. A direct request uses Version 1 and leaves
                        // both fields unset.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        { theO.Version = 2; theO.LDCMode = (int)SCADAHostingMode.ExactNameMatch; theO.LDCHost = RemoteSCADAHostingName; }
                        else
                        { theO.Version = 1; }
                        theO.CommandNumber = (short)BK_CMD_O.eCMD_300_Series_Remove_Recipe_Group;
                        theO.DataAsBytes = arData;
                        ProtoBuf.Serializer.Serialize(P, theO);
                        byte[] arToSend = P.ToArray();
                        // The last argument tells SecureFENREVELProtobuf whether the call goes
                        // through a hosting name.
                        RecipeReturnArray = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(myWCF.SecureFENREVELProtobuf(arToSend, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The hosting-name form of the older command wraps the named command in an
                        // eCMD_SE_FENREVELPacket envelope that carries the mode, the host name and
                        // an empty string. The inner argument array starts with 1, followed by the
                        // credentials and the group.
                        object[] ObjArray = (object[])ClassByteConvert.FromByte(myWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { (int)BK_CMD_O.eCMD_SE_FENREVELPacket, (int)SCADAHostingMode.ExactNameMatch, RemoteSCADAHostingName, "", "SecureRemoveRecipe", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                        // The cast succeeds only if the decoded reply is a string[] at run time.
                        // An object[] that merely holds strings throws InvalidCastException and
                        // ends in the catch block with -1.
                        RecipeReturnArray = (string[])ObjArray;
                    }
                    else
                    {
                        // The direct legacy form starts with eCMD_Version, then the command name
                        // and the same argument array as the hosted form: the leading 1, the
                        // credentials, then the group.
                        object[] ObjArray = (object[])ClassByteConvert.FromByte(myWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { (int)BK_CMD_O.eCMD_Version, "SecureRemoveRecipe", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                        RecipeReturnArray = (string[])ObjArray;
                    }
                    // A null reply counts as a failure with a generic message. Success stays
                    // false, so the method returns 0, not -1.
                    if (RecipeReturnArray == null)
                        ErrorString = "Error Removing Recipe";
                    else
                    {
                        if (RecipeReturnArray[0] == "Success")
                            Success = true;
                        else
                        {
                            // On failure the service's message is read from the second element. A
                            // reply with only one element would throw here and be reported as an
                            // exception with -1.
                            ErrorString = RecipeReturnArray[1];
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return -1;
                }
                if (Success)
                    return 1;
                return 0;
            }
            catch (Exception ex)
            {
                // Any exception resets the shared version to 0. That includes a failed cast, a bad
                // reply shape or a transport error. Later calls of the workers that test for 128
                // then return "Unable to access service" until something sets the version again.
                m_LastWelreZoVersion = 0;
                try
                {
                    // The cached client for this node is removed so the next call does not reuse
                    // it. A failing Remove is swallowed, so the caller sees the original
                    // exception's message.
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error Removing Recipe\r\n" +
                                "Exception: " + ex.Message;
                return -1;
            }
        }


        /// <summary>
        /// The parameterless form always queries localhost directly, with no hosting name.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipeParameterStrings Function returns an array of Strings containing all property types available for each Recipe Group.\r" +
                                           "Returns Empty String Array if service is not reachable.\r" +
                                           "Returns a String Array of property types for all possible Parameters for a Recipe Group.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetRecipeParameterStrings()
        {
            return localGetRecipeParameterStrings("localhost", "");
        }

        /// <summary>
        /// Node-only form: an empty node means localhost, and no hosting name is used.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipeParameterStrings Function returns an array of Strings containing all property types available for each Recipe Group.\r" +
                                           "Returns Empty String Array if service is not reachable.\r" +
                                           "Returns a String Array of property types for all possible Parameters for a Recipe Group.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetRecipeParameterStrings(string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localGetRecipeParameterStrings(NetworkNode, "");
        }

        /// <summary>
        /// The full form passes the hosting name on unchanged; an empty name means a direct
        /// request.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipeParameterStrings Function returns an array of Strings containing all property types available for each Recipe Group.\r" +
                                           "Returns Empty String Array if service is not reachable.\r" +
                                           "Returns a String Array of property types for all possible Parameters for a Recipe Group.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetRecipeParameterStrings(string NetworkNode, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            return localGetRecipeParameterStrings(NetworkNode, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Unlike the other workers, this one sets no ErrorString and does not test for version
        /// 128. A null client returns the empty array. A non-null client below version 300 goes
        /// straight to the SecureWelreZo format. Every failure, whether a null reply or an
        /// exception, gives a zero-length array and never null.
        /// </summary>
        private string[] localGetRecipeParameterStrings(string NetworkNode, string RemoteSCADAHostingName)
        {
            // Created up front as the failure result, so callers can always read Length safely.
            string[] arReturn = new string[0];
            string[] ptReturn = null;
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF myWCF = null;
            try
            {
                myWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // A null client skips the request and leaves ptReturn null, which becomes the
                // empty array below.
                if (myWCF != null)
                {
                    // The format is chosen as in the other workers. A version of 0 left by an
                    // earlier exception still reaches the legacy branch here, because no 128 test
                    // comes first.
                    if (m_LastWelreZoVersion >= 300 && myWCF.UseProtobuf())
                    {
                        MemoryStream theStream = new MemoryStream();
                        FENREVELPacket theO = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        { theO.Version = 2; theO.LDCMode = (int)SCADAHostingMode.ExactNameMatch; theO.LDCHost = RemoteSCADAHostingName; }
                        else
                        { theO.Version = 1; }
                        // This packet carries no payload and no credentials of its own.
                        // Credentials travel only in the SecureFENREVELProtobuf call.
                        theO.CommandNumber = (short)BK_CMD_O.eCMD_300_Series_Get_Recipe_Param_Type_Strings;
                        ProtoBuf.Serializer.Serialize(theStream, theO);
                        byte[] arData = theStream.ToArray();
                        // The reply is read straight into a string array. It never passes through
                        // ConfigUnPack, even at version 311 or later.
                        ptReturn = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(myWCF.SecureFENREVELProtobuf(arData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // In both legacy forms the argument array holds only the leading 1, with
                        // no credentials of its own.
                        object[] ObjArray = (object[])ClassByteConvert.FromByte(myWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { (int)BK_CMD_O.eCMD_SE_FENREVELPacket, (int)SCADAHostingMode.ExactNameMatch, RemoteSCADAHostingName, "", "GetRecipe_ParameterType_Strings", new object[] { 1 } })));
                        // As in the remove worker, this cast needs a run-time string[]; any other
                        // shape ends in the catch block with the empty array.
                        ptReturn = (string[])ObjArray;
                    }
                    else
                    {
                        object[] ObjArray = (object[])ClassByteConvert.FromByte(myWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { (int)BK_CMD_O.eCMD_Version, "GetRecipe_ParameterType_Strings", new object[] { 1 } })));
                        ptReturn = (string[])ObjArray;
                    }
                }

                if (ptReturn == null)
                    return arReturn;
                return ptReturn;
            }
            catch (Exception)
            {
                // Recovery matches the remove worker, but the exception is discarded, so the
                // caller gets an empty array with no reason attached.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                return arReturn;
            }
        }


        /// <summary>
        /// Shortest form: localhost, no hosting name, and the error text goes to a local that is
        /// thrown away. A null result therefore cannot be told apart from a null stored value.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipe_Parameter_Value Function returns an object value for the Recipe Group and Parameter specified.\r" +
                                           "Returns nothing if service is not reachable.\r" +
                                           "Parameter is a String of the Parameter Type desired of the Recipe Group.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetRecipe_Parameter_Value(string Parameter, string Group)
        {
            string NA = "Success";
            return localGetRecipe_Parameter_Value(Parameter, Group, "localhost", ref NA, "");
        }

        /// <summary>
        /// Adds a node name, but the error text is still discarded.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipe_Parameter_Value Function returns an object value for the Recipe Group and Parameter specified.\r" +
                                           "Returns nothing if service is not reachable.\r" +
                                           "Parameter is a String of the Parameter Type desired of the Recipe Group.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetRecipe_Parameter_Value(string Parameter, string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string NA = "Success";
            return localGetRecipe_Parameter_Value(Parameter, Group, NetworkNode, ref NA, "");
        }

        /// <summary>
        /// Returns the error text through ErrorString. The worker overwrites it on entry, so the
        /// incoming value only matters for being empty or not.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipe_Parameter_Value Function returns an object value for the Recipe Group and Parameter specified.\r" +
                                           "Returns nothing if service is not reachable.\r" +
                                           "Parameter is a String of the Parameter Type desired of the Recipe Group.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetRecipe_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetRecipe_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The full form also passes the hosting name on to the worker.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipe_Parameter_Value Function returns an object value for the Recipe Group and Parameter specified.\r" +
                                           "Returns nothing if service is not reachable.\r" +
                                           "Parameter is a String of the Parameter Type desired of the Recipe Group.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object GetRecipe_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetRecipe_Parameter_Value(Parameter, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);

        }

        /// <summary>
        /// Returns the stored value, with a TimeSpan turned into its string form, or null on every
        /// failure. Only ErrorString separates a failure from a stored null. The paths mirror the
        /// remove worker. The difference is that from version 311 the protobuf reply is passed
        /// through ConfigUnPack before it is read as a Result_FENREVELValue.
        /// </summary>
        private object localGetRecipe_Parameter_Value(string Parameter, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            IOPCWCF myWCF = null;
            // Stays null unless a reply reports Success, so every non-success branch that falls
            // through returns null.
            object theValue = null;
            ErrorString = "Success";
            try
            {
                myWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                if (m_LastWelreZoVersion >= 128)
                {
                    if (m_LastWelreZoVersion >= 300 && myWCF.UseProtobuf())
                    {
                        MemoryStream theStream = new MemoryStream();
                        Get_Parameter_Value theV = new Get_Parameter_Value();
                        theV.Version = 1;
                        // Credentials are placed as in the remove worker, keyed on version 311 and
                        // on whether a hosting name is given.
                        if (m_LastWelreZoVersion < 311)
                        {
                            theV.UserName = theUser();
                            theV.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theV.UserName = "";
                            theV.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The request carries both the parameter and the group name; the service
                        // looks the value up by this pair.
                        theV.ParameterName = Parameter;
                        theV.GroupName = Group;
                        ProtoBuf.Serializer.Serialize(theStream, theV);
                        byte[] arData = theStream.ToArray();
                        MemoryStream P = new MemoryStream();
                        FENREVELPacket theO = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        { theO.Version = 2; theO.LDCMode = (int)SCADAHostingMode.ExactNameMatch; theO.LDCHost = RemoteSCADAHostingName; }
                        else
                        { theO.Version = 1; }
                        theO.CommandNumber = (short)BK_CMD_O.eCMD_300_Series_Get_Recipe_Parameter_Value;
                        theO.DataAsBytes = arData;
                        ProtoBuf.Serializer.Serialize(P, theO);
                        byte[] arToSend = P.ToArray();
                        byte[] returnToUnpack = myWCF.SecureFENREVELProtobuf(arToSend, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // From 311 the reply is unpacked before it is deserialized. The first
                        // argument is always ComputeABAsString of the credentials. The instance ID
                        // is that same string for a hosted request and the client's BaseInstanceID
                        // for a direct one. Example: a direct call at version 320 unpacks with the
                        // AB string and BaseInstanceID().
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            { instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()); }
                            else
                            { instanceID = myWCF.BaseInstanceID(); }
                            // A failed unpack reports "Network Error" and returns null at once. It
                            // bypasses the outer catch, so the version and the cached client are
                            // left as they are.
                            try
                            { returnToUnpack = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, returnToUnpack); }
                            catch (Exception)
                            {
                                ErrorString = "Network Error";
                                return null;
                            }
                        }
                        // Below 311 the raw reply bytes are deserialized directly, without
                        // ConfigUnPack.
                        Result_FENREVELValue theV2 = ProtoBuf.Serializer.Deserialize<Result_FENREVELValue>(new MemoryStream(returnToUnpack));
                        // Only an exact Success result yields a value. Otherwise the service's own
                        // ErrorString is copied and null returned.
                        if (theV2.Result == "Success")
                        {
                            theValue = theV2.FENREVELValue.GetValue();
                        }
                        else
                        {
                            ErrorString = theV2.ErrorString;
                            return null;
                        }
                    }
                    else
                    {
                        // The legacy reply is an object array: element 0 is a status, and element
                        // 1 is either the value or an error message.
                        object[] ptReturn = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            ptReturn = (object[])ClassByteConvert.FromByte(myWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { (int)BK_CMD_O.eCMD_SE_FENREVELPacket, (int)SCADAHostingMode.ExactNameMatch, RemoteSCADAHostingName, "", "SecureGetRecipe_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Group } })));
                        else
                            ptReturn = (object[])ClassByteConvert.FromByte(myWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { (int)BK_CMD_O.eCMD_Version, "SecureGetRecipe_Parameter_Value", new object[] { 1, theUser(), theEncryptedPassword(), Parameter, Group } })));

                        // A null reply leaves theValue null, so the method returns null with a
                        // generic message.
                        if (ptReturn == null)
                            ErrorString = "Error obtaining Recipe Parameter";
                        else
                        {
                            // Convert.ToString lets a status of any type be compared. A null
                            // status becomes an empty string and counts as failure.
                            if (System.Convert.ToString(ptReturn[0]) == "Success")
                                theValue = ptReturn[1];
                            else
                            {
                                ErrorString = System.Convert.ToString(ptReturn[1]);
                            }
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return null;
                }
                // A TimeSpan is returned as text; for example, one hour thirty minutes becomes
                // "01:30:00". Every other type, and null, passes through unchanged.
                if (theValue != null && theValue.GetType() == typeof(TimeSpan))
                {
                    TimeSpan ts = (TimeSpan)theValue;
                    return ts.ToString();
                }
                else
                    return theValue;
            }
            catch (Exception ex)
            {
                // Recovery matches the other workers. The exception message is added to
                // ErrorString after a line break.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error obtaining Recipe Parameter\r\n" +
                                "Exception: " + ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Single-group form on localhost with no hosting name. The error text goes to a discarded
        /// local, so only an empty result shows a failure.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipe_Parameter_Values Function returns an array of object values for the Recipe Group specified.\r" +
                                           "The order of the array corresponds with the GetRecipeParameterStrings Function order.\r" +
                                           "Returns empty array if service is not reachable.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetRecipe_Parameter_Values(string Group)
        {
            string ns = "Success";
            return localGetRecipe_Parameter_Values(Group, "localhost", ref ns, "");
        }

        /// <summary>
        /// Adds a node name; the error text is still discarded.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipe_Parameter_Values Function returns an array of object values for the Recipe Group specified.\r" +
                                           "The order of the array corresponds with the GetRecipeParameterStrings Function order.\r" +
                                           "Returns empty array if service is not reachable.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetRecipe_Parameter_Values(string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string ns = "Success";
            return localGetRecipe_Parameter_Values(Group, NetworkNode, ref ns, "");
        }

        /// <summary>
        /// Returns the error text through ErrorString, which the worker resets to Success on entry.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipe_Parameter_Values Function returns an array of object values for the Recipe Group specified.\r" +
                                           "The order of the array corresponds with the GetRecipeParameterStrings Function order.\r" +
                                           "Returns empty array if service is not reachable.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetRecipe_Parameter_Values(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetRecipe_Parameter_Values(Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The full form also passes the hosting name on to the worker.
        /// </summary>
        [System.ComponentModel.Description("The GetRecipe_Parameter_Values Function returns an array of object values for the Recipe Group specified.\r" +
                                           "The order of the array corresponds with the GetRecipeParameterStrings Function order.\r" +
                                           "Returns empty array if service is not reachable.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public object[] GetRecipe_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localGetRecipe_Parameter_Values(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);

        }

        /// <summary>
        /// Returns the group's values in the order the service gives them, with each TimeSpan as a
        /// string and each null as an empty string. Any failure returns a zero-length array, never
        /// null.
        /// </summary>
        private object[] localGetRecipe_Parameter_Values(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // vtvalues is the failure result and is never filled. vrvalues starts empty and is
            // replaced by the reply's values.
            object[] vtvalues = new object[0];
            object[] vrvalues = new object[0];
            int i = 0;
            string temp = null;
            // i, temp and ts are working variables for the conversion loop after the request.
            System.TimeSpan ts = new System.TimeSpan();
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF myWCF = null;
            ErrorString = "Success";
            try
            {
                myWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 128)
                {


                    if (m_LastWelreZoVersion >= 300 && myWCF.UseProtobuf())
                    {
                        MemoryStream theStream = new MemoryStream();
                        Get_Parameter_Values theV = new Get_Parameter_Values();
                        theV.Version = 1;
                        if (m_LastWelreZoVersion < 311)
                        {
                            theV.UserName = theUser();
                            theV.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theV.UserName = "";
                            theV.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        theV.GroupName = Group;
                        // ConvertPropertiesVersion is set to the string "1" here. The single-value
                        // request has no such field.
                        theV.ConvertPropertiesVersion = "1";
                        ProtoBuf.Serializer.Serialize(theStream, theV);
                        byte[] arData = theStream.ToArray();
                        MemoryStream P = new MemoryStream();
                        FENREVELPacket theO = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        { theO.Version = 2; theO.LDCMode = (int)SCADAHostingMode.ExactNameMatch; theO.LDCHost = RemoteSCADAHostingName; }
                        else
                        { theO.Version = 1; }
                        theO.CommandNumber = (short)BK_CMD_O.eCMD_300_Series_Get_Recipe_Param_Values;
                        theO.DataAsBytes = arData;
                        ProtoBuf.Serializer.Serialize(P, theO);
                        byte[] arToSend = P.ToArray();
                        byte[] returnToUnpack = myWCF.SecureFENREVELProtobuf(arToSend, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // Unpacking follows the single-value worker: the same key, and the same
                        // choice between the AB string and BaseInstanceID for the instance ID.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            { instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()); }
                            else
                            { instanceID = myWCF.BaseInstanceID(); }
                            try
                            { returnToUnpack = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, returnToUnpack); }
                            catch (Exception)
                            {
                                // Here a failed unpack returns the empty failure array instead of
                                // null. Version and cache are left untouched.
                                ErrorString = "Network Error";
                                return vtvalues;
                            }
                        }
                        Result_FENREVELValues theV2 = ProtoBuf.Serializer.Deserialize<Result_FENREVELValues>(new MemoryStream(returnToUnpack));
                        if (theV2.Result == "Success")
                        {
                            // Each FENREVELValue becomes a plain object through GetValue, keeping
                            // its index. A null FENREVELValues array would throw and end in the
                            // catch block.
                            vrvalues = new object[theV2.FENREVELValues.Length];
                            for (int c = 0; c < theV2.FENREVELValues.Length; c++)
                                vrvalues[c] = theV2.FENREVELValues[c].GetValue();
                        }
                        else
                        {
                            ErrorString = theV2.ErrorString;
                            return vtvalues;
                        }
                    }
                    else
                    {
                        object[] vtpreReturn = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            vtpreReturn = (object[])ClassByteConvert.FromByte(myWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { (int)BK_CMD_O.eCMD_SE_FENREVELPacket, (int)SCADAHostingMode.ExactNameMatch, RemoteSCADAHostingName, "", "SecureGetRecipe_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                        else
                            vtpreReturn = (object[])ClassByteConvert.FromByte(myWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { (int)BK_CMD_O.eCMD_Version, "SecureGetRecipe_Parameter_Values", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));

                        if (vtpreReturn == null)
                            ErrorString = "Error obtaining Recipe Parameters";
                        else
                        {
                            // On success, element 1 must itself be an object array. Any other
                            // type, and a null that later fails in the loop, ends in the catch
                            // block with the empty array.
                            if (System.Convert.ToString(vtpreReturn[0]) == "Success")
                                vrvalues = (object[])vtpreReturn[1];
                            else
                            {
                                ErrorString = System.Convert.ToString(vtpreReturn[1]);
                            }
                        }
                    }
                }
                else
                {
                    ErrorString = "Unable to access service";
                    return vtvalues;
                }
                // Post-processing runs for both formats and edits vrvalues in place. Example: {5,
                // null, a TimeSpan of 90 seconds} becomes {5, "", "00:01:30"}.
                i = 0;
                foreach (object obj in vrvalues)
                {//'for timespan
                    if (obj != null)
                    {
                        if (obj.GetType() == typeof(System.TimeSpan))
                        {
                            ts = (System.TimeSpan)obj;
                            temp = ts.ToString();
                            vrvalues[i] = temp;
                        }
                    }
                    else
                    {
                        vrvalues[i] = "";
                    }
                    i += 1;
                }
                // A zero-length result, such as a group with no values or a failed legacy reply,
                // returns vtvalues, which is empty as well.
                if (vrvalues.GetLength(0) > 0)
                    return vrvalues;
                return vtvalues;
            }
            catch (Exception ex)
            {
                // Recovery matches the other workers: the version is reset, the cached client is
                // removed, and the message is appended to ErrorString.
                m_LastWelreZoVersion = 0;
                try
                {
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch { }
                ErrorString = "Error obtaining Recipe Parameters\r\n" +
                                "Exception: " + ex.Message;
                return vtvalues;
            }
        }


        /// <summary>
        /// Shortest form of the set call: localhost, no hosting name, and the error text is kept in
        /// a local, so the caller sees only the status code.
        /// </summary>
        [System.ComponentModel.Description("The SetRecipe_Parameter_Value Function sets an object value for the Recipe Group and Parameter specified.\r" +
                                           "Returns -1 if service is not reachable.\r" +
                                           "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
                                           "Returns 1 if the function was successful.\r" +
                                           "Parameter is a String of the Parameter Type desired of the Recipe Group.\r" +
                                           "Value is the desired value to set.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetRecipe_Parameter_Value(string Parameter, object Value, string Group)
        {
            string NA = "Success";
            return localSetRecipe_Parameter_Value(Parameter, Value, Group, "localhost", ref NA, "");
        }

        /// <summary>
        /// Adds a node name; the error text is still not returned to the caller.
        /// </summary>
        [System.ComponentModel.Description("The SetRecipe_Parameter_Value Function sets an object value for the Recipe Group and Parameter specified.\r" +
                                           "Returns -1 if service is not reachable.\r" +
                                           "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
                                           "Returns 1 if the function was successful.\r" +
                                           "Parameter is a String of the Parameter Type desired of the Recipe Group.\r" +
                                           "Value is the desired value to set.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetRecipe_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            string NA = "Success";
            return localSetRecipe_Parameter_Value(Parameter, Value, Group, NetworkNode, ref NA, "");
        }

        /// <summary>
        /// Returns the error text through ErrorString alongside the status code. An empty incoming
        /// value is replaced by Success before the call is passed on.
        /// </summary>
        [System.ComponentModel.Description("The SetRecipe_Parameter_Value Function sets an object value for the Recipe Group and Parameter specified.\r" +
                                           "Returns -1 if service is not reachable.\r" +
                                           "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
                                           "Returns 1 if the function was successful.\r" +
                                           "Parameter is a String of the Parameter Type desired of the Recipe Group.\r" +
                                           "Value is the desired value to set.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetRecipe_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localSetRecipe_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, "");
        }

        /// <summary>
        /// The full form also passes the hosting name on to localSetRecipe_Parameter_Value; an
        /// empty name means a direct request to NetworkNode.
        /// </summary>
        [System.ComponentModel.Description("The SetRecipe_Parameter_Value Function sets an object value for the Recipe Group and Parameter specified.\r" +
                                           "Returns -1 if service is not reachable.\r" +
                                           "Returns 0 if the Group does not exist or the value did not get set correctly.\r" +
                                           "Returns 1 if the function was successful.\r" +
                                           "Parameter is a String of the Parameter Type desired of the Recipe Group.\r" +
                                           "Value is the desired value to set.\r" +
                                           "Group is a String of the Recipe Group desired.\r" +
                                           "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
                                           "ErrorString will be set to Success when function is successful and an error message when in error.\r" +
                                           "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int SetRecipe_Parameter_Value(string Parameter, object Value, string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }
            return localSetRecipe_Parameter_Value(Parameter, Value, Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);

        }
    }
}
