/*
 * Reads and writes engine options on a local or cloud-hosted service. Public overloads fill in
 * defaults and forward to private workers. Each worker first calls GetOPCWCF, which leaves the
 * service version in the shared field m_LastWelreZoVersion, and that number picks the route. A
 * version that is too old gives an error text. Version 300 or later with UseProtobuf gives a
 * nested protobuf request wrapped in FENREVELPacket. Otherwise a nested object array goes through
 * ClassByteConvert and SecureWelreZo. From version 311 the reply is unpacked with a key made from
 * the user's credentials, and local set requests are packed too. An exception inside the get or
 * set workers resets m_LastWelreZoVersion to 0 and drops the node's entry from m_colOPCWCF.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Newtonsoft.Json;
using ProtoBuf;
using System.ComponentModel;

namespace BeldaTo
{
    public partial class Config
    {
        //*********************************************************************************************************
        //The localGetOption Function is used to get an option of the OAS Engine.
        //Returns Option Value.
        //Returns Nothing if service is not reachable.
        //OptionName is the String name of the option to return.
        //NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for "localhost" connection.
        //ErrorString will be set to Success when function is successful and an error message when in error.
        //RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        //*********************************************************************************************************
        private object localGetOption(string OptionName, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // A null or empty name is rejected before any connection is attempted, so the service
            // is never contacted and m_LastWelreZoVersion is left as it was.
            if (string.IsNullOrEmpty(OptionName))
            {
                ErrorString = "Option name was blank";
                return null;
            }

            // A blank node falls back to localhost, and this substituted name is also the key
            // removed from m_colOPCWCF in the catch below, so a blank caller input clears the
            // localhost entry.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }


            IOPCWCF Srvc = null;

            // Preset to Success so a successful return leaves it that way; every failure path
            // below overwrites it before returning null.
            ErrorString = "Success";



            try
            {

                // Both the node and the cloud host name go to GetOPCWCF; any exception it raises
                // is handled by the outer catch.
                Srvc = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The version check uses the value that GetOPCWCF left in m_LastWelreZoVersion,
                // so the call above must come first. Getting an option needs 277 or later, and the
                // protobuf route also needs 300 or later and a service that reports UseProtobuf.
                if (m_LastWelreZoVersion >= 277)
                {

                    // Every route fills a two-slot reply: slot 0 is the status text, and slot 1 is
                    // the option value on success or the error text otherwise.
                    object[] Results = null;
                    // For example, version 305 with UseProtobuf true takes this route, while
                    // version 290, or 305 with UseProtobuf false, takes the object-array route
                    // further down.
                    if (m_LastWelreZoVersion >= 300 && Srvc.UseProtobuf())
                    {
                        // PROTOBUF

                        var GetOptionObj = new Get_Option();
                        GetOptionObj.Version = 1;


                        // Below 311 the user name and encrypted password go into the body as they
                        // are. From 311 a local call leaves both fields unset, and a cloud call
                        // sends an empty user name with a value computed from both credentials in
                        // the password field.
                        if (m_LastWelreZoVersion < 311)
                        {
                            GetOptionObj.UserName = theUser();
                            GetOptionObj.EncryptedPassword = theEncryptedPassword();
                        } else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // get option from remote live data cloud scada.  Need to send username and encrypted password against salt
                                GetOptionObj.UserName = "";
                                GetOptionObj.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }

                        GetOptionObj.ConvertPropertiesVersion = 1;
                        GetOptionObj.Name = OptionName;


                        // The Get_Option body is serialized first and then carried as raw bytes
                        // inside FENREVELPacket, with command 201.
                        System.IO.MemoryStream requestMS = new System.IO.MemoryStream();
                        // The protobuf-net Serializer writes the Get_Option body into its own
                        // stream, and those bytes become the inner payload of the outer packet.
                        Serializer.Serialize(requestMS, GetOptionObj);
                        byte[] requestData = requestMS.ToArray();

                        // Now Wrap it
                        System.IO.MemoryStream oasMS = new System.IO.MemoryStream();
                        FENREVELPacket oas = new FENREVELPacket();
                        // A cloud host needs packet version 2 with the client LDC mode and the
                        // host name; a local call uses version 1 and leaves the LDC fields unset.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            oas.Version = 2;
                            oas.LDCMode = (int)FENREVELPacket.LDCModeConstants.Client;
                            oas.LDCHost = RemoteSCADAHostingName;
                        } else
                        {
                            oas.Version = 1;
                        }
                        
                        // On every version the get body is sent as serialized, with no ConfigPack
                        // step, unlike the local set requests from 311.
                        oas.CommandNumber = 201;
                        oas.DataAsBytes = requestData;

                        Serializer.Serialize(oasMS, oas);
                        byte[] oasData = oasMS.ToArray();



                        // Now secure it
                        byte[] securedOASResult = Srvc.SecureFENREVELProtobuf(oasData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // Set when the unpack step below has already put an error into Results, so
                        // that deserializing the reply is skipped.
                        bool hasReturnResults = false;
                        // From 311 the reply comes back packed. It is unpacked with a key computed
                        // from the user and encrypted password. The second value is that same
                        // computed string for a cloud call and the service's BaseInstanceID for a
                        // local one.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // config file is packed. Decrypt it
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // remote
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } else
                            {
                                instanceID = Srvc.BaseInstanceID();
                            }
                            // A failure while unpacking is turned into an Error / Network Error
                            // reply rather than thrown, so the caller gets null with ErrorString
                            // set to Network Error.
                            try
                            {
                                securedOASResult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, securedOASResult);
                            } catch (Exception)
                            {
                                Results = new object[2];
                                Results[0] = "Error";
                                Results[1] = "Network Error";
                                hasReturnResults = true;
                            }
                        }

                        // Reached with plain reply bytes, either below 311 or after a successful
                        // unpack.
                        if (!hasReturnResults)
                        {
                            // Now unpack it
                            var securedOASResultObj = Serializer.Deserialize<Get_Option_Result>(new System.IO.MemoryStream(securedOASResult));

                            Results = new object[2];
                            // On success the value is taken out of its FENREVEL_Value wrapper
                            // through GetValue. On failure the server's ErrorString goes where the
                            // value would go, so the shared check below can hand it to the caller.
                            if (securedOASResultObj.Success)
                            {
                                Results[1] = securedOASResultObj.FENREVELValue.GetValue();

                                Results[0] = "Success";

                            } else
                            {
                                Results[0] = "Error";
                                Results[1] = securedOASResultObj.ErrorString;
                            }
                        }



                    } else {
                        // Object-array route for services from 277 that are either below 300 or do
                        // not report UseProtobuf. A cloud request is a six-slot array: packet
                        // version 2, client LDC mode, host name, an empty slot, the method name
                        // and the argument array.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
                            // remote live data cloud

                            var tempResults = new object[6];
                            tempResults[0] = 2;
                            tempResults[1] = (int)FENREVELPacket.LDCModeConstants.Client;
                            tempResults[2] = RemoteSCADAHostingName;
                            tempResults[3] = "";

                            tempResults[4] = "SecureGetOption";

                            // Arguments are version 1, user, encrypted password, a constant 1 and
                            // the option name, the same fields the protobuf body carries.
                            var tempResults4 = new object[5];
                            tempResults4[0] = 1;
                            tempResults4[1] = theUser();
                            tempResults4[2] = theEncryptedPassword();
                            tempResults4[3] = 1;
                            tempResults4[4] = OptionName;

                            tempResults[5] = tempResults4;

                            // The array is turned into bytes and secured by SecureWelreZo, and the
                            // reply bytes are turned back into an object array with the expected
                            // status and payload shape.
                            Results = ClassByteConvert.FromByte(Srvc.SecureWelreZo(ClassByteConvert.ToByte(tempResults)));
                        } else {
                           
                            // A local request is a three-slot array: version 1, the method name
                            // and the same five argument values.
                            var tempResults = new object[3];
                            tempResults[0] = 1;
                            tempResults[1] = "SecureGetOption";
                            var tempResults2 = new object[5];
                            tempResults2[0] = 1;
                            tempResults2[1] = theUser();
                            tempResults2[2] = theEncryptedPassword();
                            tempResults2[3] = 1;
                            tempResults2[4] = OptionName;
                            tempResults[2] = tempResults2;

                            Results = ClassByteConvert.FromByte(Srvc.SecureWelreZo(ClassByteConvert.ToByte(tempResults)));
                        }
                    }

                    // A null reply from either route means nothing usable came back, so the caller
                    // gets a fixed message and null.
                    if (Results == null)
                    {
                        ErrorString = "Error Obtaining Option";
                        return null;
                    }

                    // The status is compared as text, so any value whose string form is Success
                    // counts. An empty reply array throws here and ends in the outer catch.
                    if (Convert.ToString(Results[0]) == "Success")
                    {
                        // ErrorString still holds the Success preset, so the caller sees Success
                        // together with the value.
                        return Results[1];
                    } else
                    {
                        ErrorString = Convert.ToString(Results[1]);
                        return null;
                    }


                }
                else
                {
                    // Version 0 or below means the service could not be reached, which is also the
                    // state the catch leaves behind. Versions 1 to 276 reach the service but
                    // cannot get options.
                    if (m_LastWelreZoVersion < 1)
                    {
                        ErrorString ="Unable to access service";
                    } else
                    {
                        
                        ErrorString = "The version of the OAS Engine does not support this function.  Update OAS Engine to version 16.0.0.3 or greater.";
                        
                    }

                    return null;
                }



            }
            catch (Exception ex)
            {
                // Clearing the version makes later checks treat the service as unreachable until
                // the version is set again.
                m_LastWelreZoVersion = 0;
                // The cached entry for this node is dropped. Any failure of that removal is
                // ignored, so the original exception's message is what gets reported.
                try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}

                ErrorString = "Error obtaing option, Exception: " + ex.Message;
                return null;

            }
        }
        /// <summary>
        /// The SetOptions Function is used to multiple options of the OAS Engine.
        /// Returns a status String of Success if all properties updated or details of the error if the function did not succeed.
        /// Returns Empty String if service is not reachable.
        /// OptionNames is an array of Strings for each option name to set.
        /// OptionValues is an array of Objects for each option value to set.
        /// NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        /// <param name="OptionNames"></param>
        /// <param name="OptionValues"></param>
        /// <param name="NetworkNode"></param>
        /// <param name="ErrorString"></param>
        /// <remarks></remarks>
        [Description("The SetOptions Function is used to multiple options of the OAS Engine.\rReturns a status String of Success if all properties updated or details of the error if the function did not succeed.\rReturns Empty String if service is not reachable.\rOptionNames is an array of Strings for each option name to set.\rOptionValues is an array of Objects for each option value to set.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string SetOptions(string[] OptionNames, object[] OptionValues)
        {
            // This local ErrorString only fills the ref parameter. The caller sees the outcome
            // through the return value alone, which is Success or the error text.
            string ErrorString = "Success";
            return localSetOptions(OptionNames, OptionValues, "localhost", ref ErrorString, "");
        }
        [Description("The SetOptions Function is used to multiple options of the OAS Engine.\rReturns a status String of Success if all properties updated or details of the error if the function did not succeed.\rReturns Empty String if service is not reachable.\rOptionNames is an array of Strings for each option name to set.\rOptionValues is an array of Objects for each option value to set.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string SetOptions(string[] OptionNames, object[] OptionValues, string NetworkNode)
        {
            // A blank node is replaced here and again in localSetOptions, so it reaches GetOPCWCF
            // as localhost.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            string ErrorString = "Success";
            return localSetOptions(OptionNames, OptionValues, NetworkNode, ref ErrorString, "");
        }
        [Description("The SetOptions Function is used to multiple options of the OAS Engine.\rReturns a status String of Success if all properties updated or details of the error if the function did not succeed.\rReturns Empty String if service is not reachable.\rOptionNames is an array of Strings for each option name to set.\rOptionValues is an array of Objects for each option value to set.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string SetOptions(string[] OptionNames, object[] OptionValues, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // An empty incoming ErrorString is preset to Success. localSetOptions then sets it to
            // Success again before any work, so on return it holds the same text as the return
            // value.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }


            return localSetOptions(OptionNames, OptionValues, NetworkNode, ref ErrorString, "");

        }
        [Description("The SetOptions Function is used to multiple options of the OAS Engine.\rReturns a status String of Success if all properties updated or details of the error if the function did not succeed.\rReturns Empty String if service is not reachable.\rOptionNames is an array of Strings for each option name to set.\rOptionValues is an array of Objects for each option value to set.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string SetOptions(string[] OptionNames, object[] OptionValues, string NetworkNode,
			ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Only this overload forwards a caller-supplied cloud host name. The others pass an
            // empty one, which selects the local packet shapes.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localSetOptions(OptionNames, OptionValues, NetworkNode, ref ErrorString, RemoteSCADAHostingName);

        }
        /// <summary>
        /// Sets several options in one request and returns Success or the error text, which is also
        /// left in ErrorString. Needs version 259 or later. Route selection mirrors localGetOption,
        /// but the body is a three-level Config_Values request.
        /// </summary>
        private string localSetOptions(string[] OptionNames, object[] OptionValues, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF Srvc = null;

            // Reset whatever the caller passed in, so stale text from an earlier call cannot
            // become the result.
            ErrorString = "Success";


            try
            {
                // This call sets m_LastWelreZoVersion for every check below, so it must run first.
                Srvc = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (m_LastWelreZoVersion >= 259) // Supports SetOption
                {

                    // Protobuf needs both version 300 or later and a service that reports
                    // UseProtobuf; otherwise the object-array route below is used.
                    if (m_LastWelreZoVersion >= 300 && Srvc.UseProtobuf()) {
                        // PROTOBUF

                        var ConfigValueObjV5 = new Config_Values();
                        ConfigValueObjV5.Version = 1;
                        // Credentials follow the same rule as the get route: plain fields below
                        // 311, nothing for a local call from 311, and an empty user name with a
                        // computed value for a cloud call from 311.
                        if (m_LastWelreZoVersion < 311)
                        {
                            ConfigValueObjV5.UserName = theUser();
                            ConfigValueObjV5.EncryptedPassword = theEncryptedPassword();
                        } else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // set option from remote live data cloud scada.  Need to send username and encrypted password against salt
                                ConfigValueObjV5.UserName = "";
                                ConfigValueObjV5.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        ConfigValueObjV5.ConvertPropertiesVersion = 1;
                        ConfigValueObjV5.FromConfigApp = false;
                        // The config type Options and the method name SetProperties appear again
                        // as plain strings in the object-array route below.
                        ConfigValueObjV5.ConfigType = "Options";

                        var ConfigSubValueObj = new Config_Sub_Values();
                        ConfigSubValueObj.Version = 1;
                        ConfigSubValueObj.MethodName = "SetProperties";


                        var SetPropsObj = new Config_SetProperties();
                        // Names go in as the caller's array. The lengths of the names and values
                        // arrays are not compared here.
                        SetPropsObj.ItemNames = OptionNames;

                        // One FENREVEL_Value is made per entry in OptionValues, and the names go in
                        // unchanged. The server pairs ItemNames[i] with FENREVELValues[i]. Passing null
                        // for OptionValues throws here, and that exception is reported through the
                        // outer catch.
                        var OASValuesObj = new FENREVEL_Value[OptionValues.Length];
                        int i = 0;

                        for (i = 0; i < OptionValues.Length; i++)
                        {

                            OASValuesObj[i] = new FENREVEL_Value(OptionValues[i]);

                        }

                        SetPropsObj.FENREVELValues = OASValuesObj;

                        // The request is nested three levels deep. SetProperties is serialized
                        // into Config_Sub_Values, which is serialized into Config_Values, which is
                        // then wrapped in FENREVELPacket. Each level carries the inner bytes in
                        // PackedValueFromRequest or DataAsBytes.
                        System.IO.MemoryStream setMS = new System.IO.MemoryStream();
                        Serializer.Serialize(setMS, SetPropsObj);
                        byte[] setData = setMS.ToArray();

                        ConfigSubValueObj.PackedValueFromRequest = setData;

                        System.IO.MemoryStream requestMS = new System.IO.MemoryStream();
                        Serializer.Serialize(requestMS, ConfigSubValueObj);
                        byte[] requestData = requestMS.ToArray();

                        ConfigValueObjV5.PackedValueFromRequest = requestData;

                        System.IO.MemoryStream requestMS2 = new System.IO.MemoryStream();
                        Serializer.Serialize(requestMS2, ConfigValueObjV5);
                        byte[] requestDataFinal = requestMS2.ToArray();


                        // Now Wrap it
                        System.IO.MemoryStream oasMS = new System.IO.MemoryStream();
                        FENREVELPacket oas = new FENREVELPacket();
                        // Same header rule as the get route: version 2 with client LDC mode and
                        // the host for a cloud host, version 1 otherwise.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // oas packet version 2
                            oas.Version = 2;
                            oas.LDCMode = (int)FENREVELPacket.LDCModeConstants.Client;
                            oas.LDCHost = RemoteSCADAHostingName;
                        } else
                        {
                            
                            oas.Version = 1;
                        }

                        // Only a local call on 311 or later packs the request, using the
                        // credential-derived key and the service's BaseInstanceID, and uses
                        // command 1065. Every other protobuf case, including a cloud call on 311
                        // or later, sends the plain body with command 65.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            oas.CommandNumber = 1065;

                            requestDataFinal = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), Srvc.BaseInstanceID(), requestDataFinal);

                        } else
                        {
                            oas.CommandNumber = 65;
                        }
                        
                        // DataAsBytes gets the packed bytes with command 1065 and the plain
                        // Config_Values bytes with command 65.
                        oas.DataAsBytes = requestDataFinal;

                        Serializer.Serialize(oasMS, oas);
                        // The whole FENREVELPacket is serialized, and SecureFENREVELProtobuf then secures it
                        // with the user's credentials. Its last argument is true only for a cloud
                        // host.
                        byte[] oasData = oasMS.ToArray();



                        // Now secure it
                        byte[] securedOASResult = Srvc.SecureFENREVELProtobuf(oasData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // From 311 the reply is unpacked on both local and cloud calls, even when
                        // the request went out unpacked. The second value is the computed
                        // credential string for a cloud call and BaseInstanceID for a local one.
                        if (m_LastWelreZoVersion>=311){
                            // config file is packed. Decrypt it
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // remote
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } else
                            {
                                instanceID = Srvc.BaseInstanceID();
                            }
                            // If unpacking fails, the method returns Network Error at once and the
                            // reply is never deserialized.
                            try
                            {
                                securedOASResult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, securedOASResult);
                            } catch (Exception)
                            {
                                ErrorString = "Network Error";
                                return ErrorString;
                            }
                        }

                        // Now unpack it
                        var securedOASResultObj = Serializer.Deserialize<Config_Values_Result>(new System.IO.MemoryStream(securedOASResult));
                        // On success the literal Success is returned, matching the preset
                        // ErrorString. On failure the server's message becomes both the ref value
                        // and the return value.
                        if (securedOASResultObj.Success)
                        {
                            return "Success";
                        } else
                        {
                            
                            ErrorString = securedOASResultObj.ErrorString;
                            return ErrorString;
                        }

                        
                    } else {

                        // Object-array route for services from 259 that are either below 300 or do
                        // not report UseProtobuf.
                        object[] Results = null;

                        // Replaced in both branches below. The cloud header takes six slots and
                        // the local one three, so the payload index differs.
                        var typeValues = new object[3]; // local packet

                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
                            typeValues = new object[6]; // remote packet
                            typeValues[0] = 2;
                            typeValues[1] = (int)FENREVELPacket.LDCModeConstants.Client;
                            typeValues[2] = RemoteSCADAHostingName;
                            typeValues[3] = "";

                            typeValues[4] = "SecureConfigValues";
                        } else {
                            typeValues = new object[3]; // local packet
                            typeValues[0] = 1;
                            typeValues[1] = "SecureConfigValues";
                        }

                        // Outer arguments are version 1, user, encrypted password, the config type
                        // Options, and in the last slot the serialized SetProperties call.
                        var setValues2 = new object[5];
                        setValues2[0] = 1;
                        setValues2[1] = theUser();
                        setValues2[2] = theEncryptedPassword();
                        setValues2[3] = "Options";

                        // The SetProperties call is its own array of version, method name and
                        // arguments. It is turned into bytes separately before going into
                        // setValues2, matching the nested packing of the protobuf route.
                        var setValues3 = new object[3];
                        setValues3[0] = 1;
                        setValues3[1] = "SetProperties";

                        // Arguments are an empty first slot, the names array and the values array,
                        // as the caller gave them.
                        var setValues4 = new object[3];
                        setValues4[0] = "";
                        setValues4[1] = OptionNames;
                        setValues4[2] = OptionValues;

                        setValues3[2] = setValues4;
                        setValues2[4] = ClassByteConvert.ToByte(setValues3);

                        // The payload goes after the header: slot 5 of the six-slot cloud array,
                        // or slot 2 of the three-slot local one.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
                            typeValues[5] = setValues2;
                        } else {
                            typeValues[2] = setValues2;
                        }

                        Results = ClassByteConvert.FromByte(Srvc.SecureWelreZo(ClassByteConvert.ToByte(typeValues)));
                        // A null reply sets a fixed message and falls through to the shared return
                        // of ErrorString at the end of the try.
                        if (Results == null)
                        {
                            ErrorString = "Error importing Options";
                        } else
                        {
                            // Any status other than Success takes slot 1 as the error text, which
                            // then leaves through the shared return below.
                            if (Convert.ToString(Results[0]) == "Success")
                            {
                                return "Success";
                            } else
                            {
                               
                                ErrorString = Convert.ToString(Results[1]);

                            }
                        }

                    }


                }
                else
                {
                    // 0 or less means an unreachable service, including after a reset by the
                    // catch. Versions 1 to 258 reached the service, but it cannot set options.
                    if (m_LastWelreZoVersion < 1)
                    {
                        ErrorString = "Unable to access service";
                    } else
                    {
                        ErrorString = "OAS Service version needs to be upgraded to support setting Options.";
                    }

                }


                // Reached by the object-array failures and the version errors; every success path
                // has already returned.
                return ErrorString;


            }
            catch (Exception ex)
            {
                // Same recovery as localGetOption: the version is cleared, the node's cached entry
                // is removed while any failure of that removal is ignored, and the exception
                // message goes into the returned text.
                m_LastWelreZoVersion = 0;
                try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
                ErrorString = "Error setting Options\r\nException: " + ex.Message;
                return ErrorString;
            }
        }
        //*********************************************************************************************************
        //The SetOption Function is used to set an individual option of the OAS Engine.
        //Returns a status String of Success if the property is updated or details of the error if the function did not succeed.
        //Returns Empty String if service is not reachable.
        //OptionName is a String with option name to set.
        //OptionValue is an Object value to set.
        //NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        //ErrorString will be set to Success when function is successful and an error message when in error.
        //RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        //*********************************************************************************************************
        [Description("The SetOption Function is used to set an individual option of the OAS Engine.\rReturns a status String of Success if the property is updated or details of the error if the function did not succeed.\rReturns Empty String if service is not reachable.\rOptionName is a String with option name to set.\rOptionValue is an Object value to set.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string SetOption(string OptionName, object OptionValue)
        {
            // The outcome reaches the caller only through the return value; the node is fixed to
            // localhost with no cloud host.
            string ErrorString = "Success";
            return localSetOption(OptionName, OptionValue, "localhost", ref ErrorString, "");
        }
        [Description("The SetOption Function is used to set an individual option of the OAS Engine.\rReturns a status String of Success if the property is updated or details of the error if the function did not succeed.\rReturns Empty String if service is not reachable.\rOptionName is a String with option name to set.\rOptionValue is an Object value to set.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string SetOption(string OptionName, object OptionValue, string NetworkNode)
        {
            // A blank node is replaced here and again inside localSetOption.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            string ErrorString = "Success";
            return localSetOption(OptionName, OptionValue, NetworkNode, ref ErrorString, "");
        }
        [Description("The SetOption Function is used to set an individual option of the OAS Engine.\rReturns a status String of Success if the property is updated or details of the error if the function did not succeed.\rReturns Empty String if service is not reachable.\rOptionName is a String with option name to set.\rOptionValue is an Object value to set.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string SetOption(string OptionName, object OptionValue, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // An empty incoming ErrorString is preset to Success. localSetOption resets it anyway,
            // so on return it matches the return value.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }


            return localSetOption(OptionName, OptionValue, NetworkNode, ref ErrorString, "");

        }
        [Description("The SetOption Function is used to set an individual option of the OAS Engine.\rReturns a status String of Success if the property is updated or details of the error if the function did not succeed.\rReturns Empty String if service is not reachable.\rOptionName is a String with option name to set.\rOptionValue is an Object value to set.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string SetOption(string OptionName, object OptionValue, string NetworkNode, ref string ErrorString,
			string RemoteSCADAHostingName)
        {
            // Only this overload forwards a caller-supplied cloud host name; the rest pass an
            // empty one.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localSetOption(OptionName, OptionValue, NetworkNode, ref ErrorString, RemoteSCADAHostingName);

        }


        /// <summary>
        /// Sets one option. It follows localSetOptions step for step, with the same version limits,
        /// command numbers, packing and error texts, and wraps the single name and value into
        /// one-element arrays.
        /// </summary>
        private string localSetOption(string OptionName, object OptionValue, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF Srvc = null;

            // Reset here, so whatever the public overloads preset is replaced before any work
            // starts.
            ErrorString = "Success";


            try
            {
                Srvc = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // m_LastWelreZoVersion is set by the GetOPCWCF call above. Setting needs 259 or
                // later, and protobuf needs 300 or later plus UseProtobuf.
                if (m_LastWelreZoVersion >= 259) // Supports SetOption
                {

                    // Below 300, or without UseProtobuf, the object-array route further down is
                    // used.
                    if (m_LastWelreZoVersion >= 300 && Srvc.UseProtobuf()) {
                        // PROTOBUF

                        var ConfigValueObjV5 = new Config_Values();
                        ConfigValueObjV5.Version = 1;
                        // Same credential rule as the other routes: plain fields below 311, none
                        // for a local call from 311, and an empty user with a computed value for a
                        // cloud call.
                        if (m_LastWelreZoVersion < 311)
                        {
                            ConfigValueObjV5.UserName = theUser();
                            ConfigValueObjV5.EncryptedPassword = theEncryptedPassword();
                        } else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // set option from remote live data cloud scada.  Need to send username and encrypted password against salt
                                ConfigValueObjV5.UserName = "";
                                ConfigValueObjV5.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }
                        ConfigValueObjV5.ConvertPropertiesVersion = 1;
                        ConfigValueObjV5.FromConfigApp = false;
                        ConfigValueObjV5.ConfigType = "Options";

                        var ConfigSubValueObj = new Config_Sub_Values();
                        ConfigSubValueObj.Version = 1;
                        ConfigSubValueObj.MethodName = "SetProperties";

                        // The single name and value are wrapped into one-element arrays in the
                        // same three-slot shape the object-array path uses, so the protobuf body
                        // matches a SetOptions call with one entry. For example, ("X", 5) becomes
                        // ItemNames {"X"} and FENREVELValues {5}.
                        var tempSetProps = new object[] { "", new string[]{OptionName}, new object[]{OptionValue}};

                        var SetPropsObj = new Config_SetProperties();
                        // The cast recovers the string array from slot 1, giving exactly one item
                        // name.
                        SetPropsObj.ItemNames = (string[])tempSetProps[1];

                        // This is always length 1, because slot 2 holds a single value. A null
                        // OptionValue still gives one element, passed to FENREVEL_Value as null.
                        var OASValuesObj = new FENREVEL_Value[((object[])tempSetProps[2]).Length];
                        int i = 0;

                        for (i = 0; i < ((object[])tempSetProps[2]).Length; i++)
                        {

                            OASValuesObj[i] = new FENREVEL_Value(((object[])tempSetProps[2])[i]);

                        }

                        SetPropsObj.FENREVELValues = OASValuesObj;

                        // Serialized through the same three levels as in localSetOptions:
                        // SetProperties, then Config_Sub_Values, then Config_Values.
                        System.IO.MemoryStream setMS = new System.IO.MemoryStream();
                        Serializer.Serialize(setMS, SetPropsObj);
                        byte[] setData = setMS.ToArray();

                        ConfigSubValueObj.PackedValueFromRequest = setData;

                        System.IO.MemoryStream requestMS = new System.IO.MemoryStream();
                        Serializer.Serialize(requestMS, ConfigSubValueObj);
                        byte[] requestData = requestMS.ToArray();

                        ConfigValueObjV5.PackedValueFromRequest = requestData;

                        System.IO.MemoryStream requestMS2 = new System.IO.MemoryStream();
                        Serializer.Serialize(requestMS2, ConfigValueObjV5);
                        byte[] requestDataFinal = requestMS2.ToArray();


                        // Now Wrap it
                        System.IO.MemoryStream oasMS = new System.IO.MemoryStream();
                        FENREVELPacket oas = new FENREVELPacket();
                        // Version 2 with client LDC mode and the host for a cloud host; version 1
                        // for a local call.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // oas packet version 2
                            oas.Version = 2;
                            oas.LDCMode = (int)FENREVELPacket.LDCModeConstants.Client;
                            oas.LDCHost = RemoteSCADAHostingName;
                        } else
                        {
                            oas.Version = 1;
                        }

                        // For example, version 311 with no cloud host packs the body and uses
                        // 1065, while version 305, or any cloud host, sends the plain body with
                        // 65.
                        if (m_LastWelreZoVersion >= 311 && string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            oas.CommandNumber = 1065;

                            requestDataFinal = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), Srvc.BaseInstanceID(), requestDataFinal);

                        } else
                        {
                            oas.CommandNumber = 65;
                        }
                        
                        oas.DataAsBytes = requestDataFinal;

                        Serializer.Serialize(oasMS, oas);
                        byte[] oasData = oasMS.ToArray();



                        // Now secure it
                        byte[] securedOASResult = Srvc.SecureFENREVELProtobuf(oasData, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        // From 311 the reply is unpacked for local and cloud calls alike, using
                        // the computed credential string for a cloud call and BaseInstanceID
                        // locally as the second value.
                        if (m_LastWelreZoVersion>=311){
                            // config file is packed. Decrypt it
                            string instanceID = "";
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                // remote
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            } else
                            {
                                instanceID = Srvc.BaseInstanceID();
                            }
                            // If unpacking fails, the method returns Network Error before the
                            // reply is deserialized.
                            try
                            {
                                securedOASResult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, securedOASResult);
                            } catch (Exception)
                            {
                                ErrorString = "Network Error";
                                return ErrorString;
                            }
                        }

                        // Now unpack it
                        var securedOASResultObj = Serializer.Deserialize<Config_Values_Result>(new System.IO.MemoryStream(securedOASResult));
                        // Success returns the literal text. Otherwise the server's message is
                        // stored in ErrorString and returned.
                        if (securedOASResultObj.Success)
                        {
                            return "Success";
                        } else
                        {
                            
                            ErrorString = securedOASResultObj.ErrorString;
                            return ErrorString;
                        }

                        
                    } else {

                        // Object-array route for services from 259 that are below 300 or lack
                        // protobuf; the header shapes match localSetOptions.
                        object[] Results = null;

                        var typeValues = new object[3]; // local packet

                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
                            typeValues = new object[6]; // remote packet
                            typeValues[0] = 2;
                            typeValues[1] = (int)FENREVELPacket.LDCModeConstants.Client;
                            typeValues[2] = RemoteSCADAHostingName;
                            typeValues[3] = "";

                            typeValues[4] = "SecureConfigValues";
                        } else {
                            typeValues = new object[3]; // local packet
                            typeValues[0] = 1;
                            typeValues[1] = "SecureConfigValues";
                        }

                        var setValues2 = new object[5];
                        setValues2[0] = 1;
                        setValues2[1] = theUser();
                        setValues2[2] = theEncryptedPassword();
                        setValues2[3] = "Options";

                        var setValues3 = new object[3];
                        setValues3[0] = 1;
                        setValues3[1] = "SetProperties";

                        var setValues4 = new object[3];
                        setValues4[0] = "";
                        // The single name and value are wrapped in one-element arrays, so the
                        // server receives the same argument shape as a SetOptions call with one
                        // entry.
                        setValues4[1] = new string[]{OptionName};
                        setValues4[2] = new object[]{OptionValue};

                        setValues3[2] = setValues4;
                        setValues2[4] = ClassByteConvert.ToByte(setValues3);

                        // The payload sits at slot 5 of the cloud header and slot 2 of the local
                        // one.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName)) {
                            typeValues[5] = setValues2;
                        } else {
                            typeValues[2] = setValues2;
                        }

                        Results = ClassByteConvert.FromByte(Srvc.SecureWelreZo(ClassByteConvert.ToByte(typeValues)));
                        // A null reply sets a fixed message and falls through to the shared return
                        // at the end of the try.
                        if (Results == null)
                        {
                            ErrorString = "Error importing Options";
                        } else
                        {
                            // Any other status takes slot 1 as the error text and leaves through
                            // the shared return.
                            if (Convert.ToString(Results[0]) == "Success")
                            {
                                return "Success";
                            } else
                            {
                               
                                ErrorString = Convert.ToString(Results[1]);

                            }
                        }

                    }


                }
                else
                {
                    // 0 or less is reported as unreachable; versions 1 to 258 get the upgrade
                    // message.
                    if (m_LastWelreZoVersion < 1)
                    {
                        ErrorString = "Unable to access service";
                    } else
                    {
                        ErrorString = "OAS Service version needs to be upgraded to support setting Options.";
                    }

                }


                // Reached by object-array failures and version errors only; success paths have
                // already returned.
                return ErrorString;


            }
            catch (Exception ex)
            {
                // The version is cleared and the node's cached entry is dropped, and any failure
                // of that removal is ignored so the exception message is what gets reported.
                m_LastWelreZoVersion = 0;
                try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
                ErrorString = "Error setting Options\r\nException: " + ex.Message;
                return ErrorString;

            }
        }
        /// <summary>
        /// The OptionsCSVImport Function is used to import comma seperated strings to set the OAS Engine options.
        /// Returns a status String describing the success or failure of the import.
        /// Returns Empty String if service is not reachable.
        /// CSVStrings is an array of comma seperated Strings.
        /// 
        ///  The first String in the passed array must be a header String with the unique heading columns that can be obtained with the GetOptions Function with the ReturnValuesAsCSVStrings paramter set to true.
        ///  Import all or just a few selected columns.
        /// 
        /// NetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.
        /// ErrorString will be set to Success when function is successful and an error message when in error.
        /// RemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.
        /// </summary>
        /// <param name="CSVStrings"></param>
        /// <param name="NetworkNode"></param>
        /// <param name="ErrorString"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        /// 
        [Description("The OptionsCSVImport Function is used to import comma seperated strings to set the OAS Engine options.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma seperated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the GetOptions Function with the ReturnValuesAsCSVStrings paramter set to true.\rImport all or just a few selected columns.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
        public string OptionsCSVImport(string[] CSVStrings)
        {
            // The outcome reaches the caller only through the return value; the node is fixed to
            // localhost and the cloud host name is empty.
            string ErrorString = "Success";
            return localOptionsCSVImport(CSVStrings, "localhost", ref ErrorString, "");
        }
        [Description("The OptionsCSVImport Function is used to import comma seperated strings to set the OAS Engine options.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma seperated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the GetOptions Function with the ReturnValuesAsCSVStrings paramter set to true.\rImport all or just a few selected columns.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string OptionsCSVImport(string[] CSVStrings, string NetworkNode)
        {
            // A blank node becomes localhost before forwarding.
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }

            string ErrorString = "Success";
            return localOptionsCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }
        [Description("The OptionsCSVImport Function is used to import comma seperated strings to set the OAS Engine options.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma seperated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the GetOptions Function with the ReturnValuesAsCSVStrings paramter set to true.\rImport all or just a few selected columns.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string OptionsCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            // An empty incoming ErrorString is preset to Success before localOptionsCSVImport
            // receives it by reference.
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            return localOptionsCSVImport(CSVStrings, NetworkNode, ref ErrorString, "");
        }
        [Description("The OptionsCSVImport Function is used to import comma seperated strings to set the OAS Engine options.\rReturns a status String describing the success or failure of the import.\rReturns Empty String if service is not reachable.\rCSVStrings is an array of comma seperated Strings.\rThe first String in the passed array must be a header String with the unique heading columns that can be obtained with the GetOptions Function with the ReturnValuesAsCSVStrings paramter set to true.\rImport all or just a few selected columns.\rNetworkNode is the name of the network node of the OAS Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud OAS Service to connect to.")]
		public string OptionsCSVImport(string[] CSVStrings, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
            {
                NetworkNode = "localhost";
            }
            if (string.IsNullOrEmpty(ErrorString))
            {
                ErrorString = "Success";
            }

            // Only this overload forwards a caller-supplied cloud host name.
            return localOptionsCSVImport(CSVStrings, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

    }
}
