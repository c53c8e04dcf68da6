/*
 * Lets a caller browse AB controller programs and tags, and list, add and remove data logging
 * groups, by sending requests to a FENREVEL service. Each public overload fills in a default
 * network node of "localhost", and sometimes a default ErrorString, and then hands off to a
 * private local* method. Each of the local* methods shown gets a channel from GetOPCWCF and reads
 * m_LastWelreZoVersion to pick a path. The path is either a protobuf FENREVELPacket sent through
 * SecureFENREVELProtobuf, an older SecureWelreZo object-array call for the data logging methods,
 * or an error message. When an exception occurs, m_LastWelreZoVersion is reset to 0 and the entry
 * for the node is removed from m_colOPCWCF.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Security.Cryptography.X509Certificates;
using System.IO;
using ProtoBuf;
namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Gets the program-and-tag names for one driver interface as a flat string array, using a
        /// protobuf AB_Browse request with GetABTags set to false. On every failure it returns an
        /// empty array and puts the reason in ErrorString, so the caller must check ErrorString to
        /// tell an error from a controller that has no entries.
        /// </summary>
        private string[] localGetABPrograms(string DriverInterface, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // A blank node becomes "localhost". This normalised name is also the key that the
            // catch block removes from m_colOPCWCF.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            // This empty array is returned on every failure path, so this method never returns
            // null.
            string[] Results = new string[0];
            // This check happens before any channel is requested, so a missing driver name never
            // reaches the service and never resets the cached version.
            if (string.IsNullOrEmpty(DriverInterface))
            {
                ErrorString = "Driver Interface is not specified.";
                return Results;
            }

            IOPCWCF theOPC = null;
            // Any text the caller passed in is overwritten here. ErrorString changes again only on
            // a failure path, so "Success" stays as the result when the browse works.
            ErrorString = "Success";

            try
            {
                // The version checks below read m_LastWelreZoVersion right after this call.
                // Keep this call first so the version belongs to the channel just obtained.
                theOPC = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // The single & evaluates both operands, so UseProtobuf() is called even when the
                // version is below 300. A version of 300 or more with protobuf support sends the
                // request. Otherwise a version below 1 (for example 0, which the catch block sets)
                // reports "Unable to access service". Any other case, such as version 250, or
                // version 320 on a channel without protobuf, reports that the method is not
                // supported.
                if ((this.m_LastWelreZoVersion >= 300) & theOPC.UseProtobuf())
                {
                    MemoryStream protoStream = new MemoryStream();
                    AB_Browse Data = new AB_Browse();

                    // This is the version of the inner AB_Browse payload. It is separate from the
                    // outer packet's Version, which is set below.
                    Data.Version = 1;
                    // Below version 311 the payload always carries the user name and encrypted
                    // password. From 311 on, the payload carries credentials only for a relayed
                    // host, as a value computed by ABFunctions with an empty user name. A local
                    // call then leaves them unset and relies on the credentials passed to
                    // SecureFENREVELProtobuf.
                    if (this.m_LastWelreZoVersion < 311)
                    {
                        Data.UserName = this.theUser();
                        Data.EncryptedPassword = this.theEncryptedPassword();
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Data.UserName = "";
                            Data.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                    }
                    Data.DriverName = DriverInterface;
                    // GetABTags false with an empty ProgramName is what marks this as a program
                    // listing. localGetABTags sends the same command with true and a program name.
                    Data.GetABTags = false;
                    Data.ProgramName = "";
                    Serializer.Serialize(protoStream, Data);
                    // ToArray copies the whole buffer whatever the stream position is, so the
                    // stream does not need to be rewound after Serialize.
                    byte[] aryData = protoStream.ToArray();
                    MemoryStream protoStream2 = new MemoryStream();

                    // The request is nested: the serialized AB_Browse bytes become DataAsBytes of
                    // an outer FENREVELPacket, which is serialized again.
                    FENREVELPacket fenrevelPacket = new FENREVELPacket();
                    // A non-empty RemoteSCADAHostingName makes this a relayed request. The packet
                    // becomes Version 2 with LDCMode 1 and LDCHost set to the host name. A local
                    // request stays at Version 1 and leaves those fields unset.
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        fenrevelPacket.Version = 2;
                        fenrevelPacket.LDCMode = 1;
                        fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                    {
                        fenrevelPacket.Version = 1;
                    }
                    // Command 14 is the same command that localGetABTags sends. The service tells
                    // the two requests apart only by the GetABTags and ProgramName fields of the
                    // payload.
                    fenrevelPacket.CommandNumber = 14;
                    fenrevelPacket.DataAsBytes = aryData;

                    Serializer.Serialize(protoStream2, fenrevelPacket);
                    byte[] aryProto = protoStream2.ToArray();

                    // Credentials are passed at the transport level on every call, whatever the
                    // payload holds. The last argument is true exactly when the packet was built
                    // as Version 2 for a relayed host.
                    byte[] aryBack = theOPC.SecureFENREVELProtobuf(aryProto, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                    // A MemoryStream built over the reply bytes starts at position 0, so
                    // Deserialize reads the whole reply.
                    MemoryStream ms = new MemoryStream(aryBack);

                    // The reply is decoded directly as AB_Browse_Result, not as a FENREVELPacket,
                    // so the request is wrapped but the response is not.
                    AB_Browse_Result Back = Serializer.Deserialize<AB_Browse_Result>(ms);

                    if (Back.Success)
                    {
                        ArrayList theList = new ArrayList();
                        // Only ProgramAndTag is kept from each entry. LogixType and Tag are
                        // dropped, unlike in localGetABTags.
                        foreach (AB_Browse_Tag item in Back.ABTags)
                        {
                            theList.Add(item.ProgramAndTag);
                        }

                        // ToArray(typeof(string)) builds an array whose runtime type is string[],
                        // which is what allows the cast. An element of any other type would throw
                        // InvalidCastException, which the catch block handles.
                        return (string[])theList.ToArray(typeof(string));
                    }
                    else
                    {
                        // The service's own error text is passed through unchanged, and the caller
                        // still gets an empty array.
                        ErrorString = Back.ErrorString;
                        return Results;
                    }
                }
                else if (this.m_LastWelreZoVersion < 1)
                {
                    ErrorString = "Unable to access service";
                }
                else
                {
                    ErrorString = "FENREVEL Service version does not support this method.";
                }

                // Both version-related error branches end here with the empty array; only the
                // message differs.
                return Results;
            }
            catch (Exception ex)
            {
                // Setting the cached version to 0 sends the methods in this file to their "Unable
                // to access service" branches, unless a later GetOPCWCF call sets it again.
                this.m_LastWelreZoVersion = 0;
                // The entry is removed by NetworkNode even for relayed calls. Any exception from
                // Remove is ignored, so the message reported below comes from the original
                // exception.
                try { this.m_colOPCWCF.Remove(NetworkNode); } catch { }
                // The message joins a fixed prefix and the exception text with a CRLF, which
                // callers can show as two lines.
                ErrorString = "Error obtaining AB Programs\r\nException: " + ex.Message;
                return Results;
            }
        }

        [Description(
"The GetABTags Function returns an array string arrays of PLC program variables containing address and data type from the AB Logix controller.\r" +
"Returns empty array if service is not reachable.\r" +
"DriverInterface is a String of the driver interface defined to connect with the controller.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public object[] GetABTags(string DriverInterface, string Program)
        {
            // ErrorString is only a local variable here, so the reason for an empty result is
            // lost. Use an overload that takes ref ErrorString to see it.
            string ErrorString = "Success";
            return localGetABTags(DriverInterface, Program, "localhost", ref ErrorString, "");
        }

        [Description(
"The GetABTags Function returns an array string arrays of PLC program variables containing address and data type from the AB Logix controller.\r" +
"Returns empty array if service is not reachable.\r" +
"DriverInterface is a String of the driver interface defined to connect with the controller.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public object[] GetABTags(string DriverInterface, string Program, string NetworkNode)
        {
            // A blank node is replaced before delegating, although localGetABTags repeats the same
            // check.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return localGetABTags(DriverInterface, Program, NetworkNode, ref ErrorString, "");
        }

        [Description(
"The GetABTags Function returns an array string arrays of PLC program variables containing address and data type from the AB Logix controller.\r" +
"Returns empty array if service is not reachable.\r" +
"DriverInterface is a String of the driver interface defined to connect with the controller.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public object[] GetABTags(string DriverInterface, string Program, string NetworkNode, ref string ErrorString)
        {
            // This default has no effect on the result, because localGetABTags sets ErrorString to
            // "Success" before doing any work.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            return localGetABTags(DriverInterface, Program, NetworkNode, ref ErrorString, "");

        }

        [Description(
"The GetABTags Function returns an array string arrays of PLC program variables containing address and data type from the AB Logix controller.\r" +
"Returns empty array if service is not reachable.\r" +
"DriverInterface is a String of the driver interface defined to connect with the controller.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public object[] GetABTags(string DriverInterface, string Program, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            // This is the only GetABTags overload that passes RemoteSCADAHostingName through.
            // Every other overload sends an empty string, so they always build a local Version 1
            // packet.
            return localGetABTags(DriverInterface, Program, NetworkNode, ref ErrorString, RemoteSCADAHostingName);

        }

        /// <summary>
        /// Follows the same request flow, version gates, credential rules and catch handling as
        /// localGetABPrograms. The difference is that it asks for the variables of one program and
        /// returns richer entries: each element of the returned object[] is a string[3] for one
        /// tag.
        /// </summary>
        private object[] localGetABTags(string DriverInterface, string Program, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            // This empty object[] is what the caller gets on a missing driver, an unsupported
            // version, a service failure or an exception.
            object[] Results = new object[0];
            if (string.IsNullOrEmpty(DriverInterface))
            {
                ErrorString = "Driver Interface is not specified.";
                return Results;
            }

            IOPCWCF theOPC = null;
            ErrorString = "Success";

            try
            {
                theOPC = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // This is the same gate as in localGetABPrograms. The single & means UseProtobuf()
                // is called even when the version is below 300.
                if ((this.m_LastWelreZoVersion >= 300) & theOPC.UseProtobuf())
                {
                    MemoryStream protoStream = new MemoryStream();
                    AB_Browse Data = new AB_Browse();

                    Data.Version = 1;
                    // The credential fields follow the version 311 rule described in
                    // localGetABPrograms.
                    if (this.m_LastWelreZoVersion < 311)
                    {
                        Data.UserName = this.theUser();
                        Data.EncryptedPassword = this.theEncryptedPassword();
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            Data.UserName = "";
                            Data.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                    }
                    Data.DriverName = DriverInterface;
                    // Setting GetABTags to true with ProgramName set to Program turns command 14
                    // into a variable listing for that program. Program is passed as given.
                    Data.GetABTags = true;
                    Data.ProgramName = Program;
                    Serializer.Serialize(protoStream, Data);
                    byte[] aryData = protoStream.ToArray();
                    MemoryStream protoStream2 = new MemoryStream();

                    FENREVELPacket fenrevelPacket = new FENREVELPacket();
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        fenrevelPacket.Version = 2;
                        fenrevelPacket.LDCMode = 1;
                        fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                    {
                        fenrevelPacket.Version = 1;
                    }
                    // This is command 14 again, shared with the program listing.
                    fenrevelPacket.CommandNumber = 14;
                    fenrevelPacket.DataAsBytes = aryData;

                    Serializer.Serialize(protoStream2, fenrevelPacket);
                    byte[] aryProto = protoStream2.ToArray();

                    // The last argument is true only for a relayed host, matching the Version 2
                    // packet built above.
                    byte[] aryBack = theOPC.SecureFENREVELProtobuf(aryProto, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                    MemoryStream ms = new MemoryStream(aryBack);

                    AB_Browse_Result Back = Serializer.Deserialize<AB_Browse_Result>(ms);

                    if (Back.Success)
                    {
                        ArrayList theList = new ArrayList();
                        foreach (AB_Browse_Tag item in Back.ABTags)
                        {
                            // Each tag becomes a three-element string array of ProgramAndTag,
                            // LogixType and Tag, in that order. For example, a reply with two tags
                            // gives an object[] of length 2, and element[1][1] is the second tag's
                            // Logix type.
                            theList.Add(new string[3] {item.ProgramAndTag, item.LogixType, item.Tag });
                        }

                        // ToArray(typeof(object)) returns an object[] whose elements are string
                        // arrays. Callers must cast each element to string[] to read its fields.
                        return (object[])theList.ToArray(typeof(object));
                    }
                    else
                    {
                        // A service-side failure keeps the empty result and passes the service's
                        // text through.
                        ErrorString = Back.ErrorString;
                        return Results;
                    }
                }
                else if (this.m_LastWelreZoVersion < 1)
                {
                    ErrorString = "Unable to access service";
                }
                else
                {
                    ErrorString = "FENREVEL Service version does not support this method.";
                }

                // This return is reached only from the two version error branches; the protobuf
                // branch always returns inside itself.
                return Results;
            }
            catch (Exception ex)
            {
                // As in localGetABPrograms, resetting the version and dropping the entry for
                // NetworkNode makes later calls report "Unable to access service" until the
                // version is set again.
                this.m_LastWelreZoVersion = 0;
                try { this.m_colOPCWCF.Remove(NetworkNode); } catch { }
                // The prefix here says "AB Variables", which lets callers tell this failure apart
                // from the program listing's failure.
                ErrorString = "Error obtaining AB Variables\r\nException: " + ex.Message;
                return Results;
            }
        }


        [Description(
"The GetDataLoggingNames Function returns a list of the Data Logging Groups.\r" +
"Returns Empty String Array if service is not reachable.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public string[] GetDataLoggingNames()
        {
            // The status is discarded here, so an empty array can mean either no groups or an
            // error.
            string ErrorString = "Success";
            return this.localGetDataLoggingNames("localhost", ref ErrorString, "");
        }

        [Description(
"The GetDataLoggingNames Function returns a list of the Data Logging Groups.\r" +
"Returns Empty String Array if service is not reachable.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public string[] GetDataLoggingNames(string NetworkNode)
        {
            // A blank node falls back to "localhost" before the call.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return this.localGetDataLoggingNames(NetworkNode, ref ErrorString, "");
        }

        [Description(
"The GetDataLoggingNames Function returns a list of the Data Logging Groups.\r" +
"Returns Empty String Array if service is not reachable.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public string[] GetDataLoggingNames(string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // The local method sets ErrorString to "Success" on entry, so this default only
            // applies if that changes.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return this.localGetDataLoggingNames(NetworkNode, ref ErrorString, "");
        }

        [Description(
"The GetDataLoggingNames Function returns a list of the Data Logging Groups.\r" +
"Returns Empty String Array if service is not reachable.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public string[] GetDataLoggingNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // This is the only GetDataLoggingNames overload that forwards a relay host; the others
            // send an empty string.
            return this.localGetDataLoggingNames(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Returns the data logging group names. It needs service version 128 or later and uses
        /// protobuf from 300 on when the channel supports it. Otherwise it uses the older
        /// SecureWelreZo object call. Both paths yield a string[] whose first element is a
        /// status.
        /// </summary>
        private string[] localGetDataLoggingNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Result1 is the empty array returned on every failure. Result2 stays null until a
            // reply whose first element is "Success".
            string[] Result1 = new string[0];
            string[] Result2 = null;

            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF theOPC = null;
            ErrorString = "Success";

            try
            {
                theOPC = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // The threshold here is 128, not 300. Versions from 128 to 299, and channels
                // without protobuf, use the older SecureWelreZo call, while anything below 128
                // (including 0 after an exception) reports "Unable to access service".
                if (this.m_LastWelreZoVersion >= 128)
                {
                    string[] Result;
                    // Unlike the AB methods, && short-circuits here, so UseProtobuf() is called
                    // only when the version is 300 or more.
                    if (((this.m_LastWelreZoVersion >= 300) && theOPC.UseProtobuf()))
                    {
                        MemoryStream protoStream = new MemoryStream();

                        // Ver_User_Pass carries only the payload version and credentials, because
                        // listing groups needs no other parameter.
                        Ver_User_Pass Data = new Ver_User_Pass();
                        Data.Version = 1;

                        // The credential fields follow the same version 311 rule as in
                        // localGetABPrograms.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Data.UserName = this.theUser();
                            Data.EncryptedPassword = this.theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                Data.UserName = "";
                                Data.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }

                        Serializer.Serialize(protoStream, Data);
                        byte[] aryData = protoStream.ToArray();
                        MemoryStream protoStream2 = new MemoryStream();

                        FENREVELPacket fenrevelPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            fenrevelPacket.Version = 2;
                            fenrevelPacket.LDCMode = 1;
                            fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevelPacket.Version = 1;
                        }
                        // Command 155 selects the group-name listing on the service.
                        fenrevelPacket.CommandNumber = 155;
                        fenrevelPacket.DataAsBytes = aryData;

                        Serializer.Serialize(protoStream2, fenrevelPacket);
                        byte[] aryProto = protoStream2.ToArray();

                        // The last argument is true only when a relay host was given, in step with
                        // the packet Version 2 set above.
                        byte[] aryBack = theOPC.SecureFENREVELProtobuf(aryProto, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        MemoryStream ms = new MemoryStream(aryBack);

                        // The protobuf reply is a plain string[] whose first element is the
                        // status, the same shape the older path returns.
                        Result = Serializer.Deserialize<string[]>(ms);
                    }
                    else
                    {
                        // In the older path, ClassByteConvert serializes an object array. The
                        // relayed form puts 2, 1, the host name and an empty string before the
                        // method name. The local form puts 1 before it. The argument array holds
                        // 1, the user and the encrypted password. If the reply is not a string[],
                        // the cast throws and the catch block handles it.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            Result = (string[])ClassByteConvert.FromByte(theOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetDBNames", new object[] { 1, theUser(), theEncryptedPassword() } })));
                        else
                            Result = (string[])ClassByteConvert.FromByte(theOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetDBNames", new object[] { 1, theUser(), theEncryptedPassword() } })));
                    }

                    // A null reply gives a fixed error message and no list. A reply that is not
                    // "Success" is expected to carry its message at index 1. A reply too short for
                    // the index read throws IndexOutOfRangeException and ends in the catch block.
                    if (Result == null)
                        ErrorString = "Error obtaining Data Logging Group Names";
                    else if (Result[0] == "Success")
                    {
                        // The status element is dropped by copying indexes 1 onward, so the new
                        // length is Length - 1. For example, {"Success","Trend","Alarms"} gives
                        // {"Trend","Alarms"}. {"Success"} alone gives a non-null array of length
                        // 0, which is returned as it is.
                        Result2 = new string[Result.GetLength(0) - 2 + 1];
                        int I = 0;
                        for (I = 1; I < Result.GetLength(0); I++)
                            Result2[I - 1] = Result[I];
                    }
                    else
                        ErrorString = Result[1];
                }
                else
                {
                    // This covers versions below 128, including 0 after a failed call.
                    ErrorString = "Unable to access service";
                    return Result1;
                }

                // Result2 is still null after a null or failed reply, and then the empty Result1
                // is returned instead.
                if (Result2 == null)
                    return Result1;
                return Result2;
            }
            catch (Exception ex)
            {
                // Resetting the version to 0 and removing the node's entry puts later calls in
                // this file on their "Unable to access service" path until the version is set
                // again.
                this.m_LastWelreZoVersion = 0;
                try { this.m_colOPCWCF.Remove(NetworkNode); } catch { }
                ErrorString = "Error obtaining Data Logging Group Names\r\nException: " + ex.Message;
                return Result1;
            }
        }

        [Description(
"The AddDataLoggingGroup Function adds a Data Logging Group to the existing Data Logging configuration.\r" +
"Returns -1 if service is not reachable.\r" +
"Returns 1 if successful.\r" +
"Returns 0 if the Group already exists or adding the Group failed.\r" +
"Group is the name of the Group to add.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public int AddDataLoggingGroup(string Group)
        {
            // The status is discarded here, so a 0 result cannot be told apart as an existing
            // group or some other failure.
            string ErrorString = "Success";
            return this.localAddDataLoggingGroup(Group, "localhost", ref ErrorString, "");
        }

        [Description(
"The AddDataLoggingGroup Function adds a Data Logging Group to the existing Data Logging configuration.\r" +
"Returns -1 if service is not reachable.\r" +
"Returns 1 if successful.\r" +
"Returns 0 if the Group already exists or adding the Group failed.\r" +
"Group is the name of the Group to add.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public int AddDataLoggingGroup(string Group, string NetworkNode)
        {
            // A blank node becomes "localhost" before the call.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return this.localAddDataLoggingGroup(Group, NetworkNode, ref ErrorString, "");
        }

        [Description(
"The AddDataLoggingGroup Function adds a Data Logging Group to the existing Data Logging configuration.\r" +
"Returns -1 if service is not reachable.\r" +
"Returns 1 if successful.\r" +
"Returns 0 if the Group already exists or adding the Group failed.\r" +
"Group is the name of the Group to add.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public int AddDataLoggingGroup(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // The local method sets ErrorString to "Success" on entry, so this default does not
            // reach the result.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return this.localAddDataLoggingGroup(Group, NetworkNode, ref ErrorString, "");
        }

        [Description(
"The AddDataLoggingGroup Function adds a Data Logging Group to the existing Data Logging configuration.\r" +
"Returns -1 if service is not reachable.\r" +
"Returns 1 if successful.\r" +
"Returns 0 if the Group already exists or adding the Group failed.\r" +
"Group is the name of the Group to add.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public int AddDataLoggingGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // Only this overload forwards RemoteSCADAHostingName; the others always send an empty
            // host name.
            return this.localAddDataLoggingGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Adds one data logging group and turns the outcome into a number. It returns -1 when the
        /// version is below 128 or an exception occurs, 1 on a "Success" reply, and 0 on a null
        /// reply or any other status, with ErrorString explaining 0 and -1.
        /// </summary>
        private int localAddDataLoggingGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF theOPC = null;
            ErrorString = "Success";

            try
            {
                // Only a reply whose first element is "Success" sets this flag, and that flag
                // alone decides between 1 and 0.
                bool Success = false;

                theOPC = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // The gates match localGetDataLoggingNames: below 128 means unreachable, protobuf
                // from 300 when the channel supports it, and the older call otherwise.
                if (this.m_LastWelreZoVersion >= 128)
                {
                    string[] Result;
                    if (((this.m_LastWelreZoVersion >= 300) && theOPC.UseProtobuf()))
                    {
                        // Ver_User_Pass_String adds a StringValue field to the credentials, and
                        // that field carries the group name.
                        Ver_User_Pass_String Data = new Ver_User_Pass_String();
                        Data.Version = 1;

                        // The credential fields follow the version 311 rule described in
                        // localGetABPrograms.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Data.UserName = this.theUser();
                            Data.EncryptedPassword = this.theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                Data.UserName = "";
                                Data.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }

                        // Group is copied as given; no check for blank names happens here.
                        Data.StringValue = Group;
                        MemoryStream protoStream = new MemoryStream();
                        Serializer.Serialize(protoStream, Data);
                        byte[] aryData = protoStream.ToArray();
                        MemoryStream protoStream2 = new MemoryStream();

                        FENREVELPacket fenrevelPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            fenrevelPacket.Version = 2;
                            fenrevelPacket.LDCMode = 1;
                            fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevelPacket.Version = 1;
                        }
                        // Command 148 selects adding a group.
                        fenrevelPacket.CommandNumber = 148;
                        fenrevelPacket.DataAsBytes = aryData;

                        Serializer.Serialize(protoStream2, fenrevelPacket);
                        byte[] aryProto = protoStream2.ToArray();

                        // The last argument is true only for a relayed host, matching the packet
                        // Version 2.
                        byte[] aryBack = theOPC.SecureFENREVELProtobuf(aryProto, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        MemoryStream ms = new MemoryStream(aryBack);

                        Result = Serializer.Deserialize<string[]>(ms);
                    }
                    else
                    {
                        // The older call sends SecureAddDB with Group as the fourth argument after
                        // 1, the user and the encrypted password. The relayed form again puts 2,
                        // 1, the host and an empty string first.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            Result = (string[])ClassByteConvert.FromByte(theOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureAddDB", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                        else
                            Result = (string[])ClassByteConvert.FromByte(theOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureAddDB", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                    }

                    // A null reply and a failure reply both lead to 0 below. A failure reply must
                    // have a message at index 1, or the index read throws and the result becomes
                    // -1.
                    if (Result == null)
                        ErrorString = "Error Adding Data Logging Group";
                    else if (Result[0] == "Success")
                        Success = true;
                    else
                        ErrorString = Result[1];
                }
                else
                {
                    // Returning -1 here keeps "service too old or unreachable" separate from the 0
                    // of a rejected request.
                    ErrorString = "Unable to access service";
                    return -1;
                }

                // A request that reached the service but was refused ends as 0.
                if (Success)
                    return 1;
                return 0;
            }
            catch (Exception ex)
            {
                // After any exception, the version reset and cache removal make later calls return
                // -1 until the version is set again.
                this.m_LastWelreZoVersion = 0;
                try { this.m_colOPCWCF.Remove(NetworkNode); } catch { }
                ErrorString = "Error Adding Data Logging Group\r\nException: " + ex.Message;
                return -1;
            }
        }

        [Description(
"The RemoveDataLoggingGroup Function removes a Data Logging Group from the existing Data Logging configuration.\r" +
"Returns -1 if service is not reachable.\r" +
"Returns 1 if successful.\r" +
"Returns 0 if the Group does not exist or removing the Group failed.\r" +
"Group is the name of the Group to remove.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public int RemoveDataLoggingGroup(string Group)
        {
            // The status is discarded here; only the -1, 0 or 1 code reaches the caller.
            string ErrorString = "Success";
            return this.localRemoveDataLoggingGroup(Group, "localhost", ref ErrorString, "");
        }

        [Description(
"The RemoveDataLoggingGroup Function removes a Data Logging Group from the existing Data Logging configuration.\r" +
"Returns -1 if service is not reachable.\r" +
"Returns 1 if successful.\r" +
"Returns 0 if the Group does not exist or removing the Group failed.\r" +
"Group is the name of the Group to remove.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public int RemoveDataLoggingGroup(string Group, string NetworkNode)
        {
            // A blank node becomes "localhost" before the call.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            string ErrorString = "Success";
            return this.localRemoveDataLoggingGroup(Group, NetworkNode, ref ErrorString, "");
        }

        [Description(
"The RemoveDataLoggingGroup Function removes a Data Logging Group from the existing Data Logging configuration.\r" +
"Returns -1 if service is not reachable.\r" +
"Returns 1 if successful.\r" +
"Returns 0 if the Group does not exist or removing the Group failed.\r" +
"Group is the name of the Group to remove.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public int RemoveDataLoggingGroup(string Group, string NetworkNode, ref string ErrorString)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            // The local method sets ErrorString to "Success" on entry, so this default does not
            // reach the result.
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            return this.localRemoveDataLoggingGroup(Group, NetworkNode, ref ErrorString, "");
        }

        [Description(
"The RemoveDataLoggingGroup Function removes a Data Logging Group from the existing Data Logging configuration.\r" +
"Returns -1 if service is not reachable.\r" +
"Returns 1 if successful.\r" +
"Returns 0 if the Group does not exist or removing the Group failed.\r" +
"Group is the name of the Group to remove.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"ErrorString will be set to Success when function is successful and an error message when in error.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public int RemoveDataLoggingGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            if (string.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";
            // Only this overload forwards RemoteSCADAHostingName to the local method.
            return this.localRemoveDataLoggingGroup(Group, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        /// <summary>
        /// Removes one data logging group with the same return codes as localAddDataLoggingGroup:
        /// -1 for version below 128 or an exception, 1 for a "Success" reply, and 0 for a null or
        /// refused reply. It uses command 151 and the older SecureRemoveDB call.
        /// </summary>
        private int localRemoveDataLoggingGroup(string Group, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            IOPCWCF theOPC = null;
            ErrorString = "Success";

            try
            {
                bool Success = false;

                theOPC = this.GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                if (this.m_LastWelreZoVersion >= 128)
                {
                    string[] Result;
                    if (((this.m_LastWelreZoVersion >= 300) && theOPC.UseProtobuf()))
                    {
                        MemoryStream protoStream = new MemoryStream();
                        // This is the same payload type as for adding; only the command number
                        // tells the service to remove.
                        Ver_User_Pass_String Data = new Ver_User_Pass_String();

                        Data.Version = 1;
                        // The credential fields follow the version 311 rule described in
                        // localGetABPrograms.
                        if (m_LastWelreZoVersion < 311)
                        {
                            Data.UserName = this.theUser();
                            Data.EncryptedPassword = this.theEncryptedPassword();
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            {
                                Data.UserName = "";
                                Data.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            }
                        }

                        // The group name goes in StringValue, as in localAddDataLoggingGroup.
                        Data.StringValue = Group;
                        Serializer.Serialize(protoStream, Data);
                        byte[] aryData = protoStream.ToArray();
                        MemoryStream protoStream2 = new MemoryStream();

                        FENREVELPacket fenrevelPacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            fenrevelPacket.Version = 2;
                            fenrevelPacket.LDCMode = 1;
                            fenrevelPacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            fenrevelPacket.Version = 1;
                        }
                        // Command 151 selects removing a group.
                        fenrevelPacket.CommandNumber = 151;
                        fenrevelPacket.DataAsBytes = aryData;

                        Serializer.Serialize(protoStream2, fenrevelPacket);
                        byte[] aryProto = protoStream2.ToArray();

                        // The last argument is true only for a relayed host, matching the packet
                        // Version 2.
                        byte[] aryBack = theOPC.SecureFENREVELProtobuf(aryProto, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                        MemoryStream ms = new MemoryStream(aryBack);

                        Result = Serializer.Deserialize<string[]>(ms);
                    }
                    else
                    {
                        // The older call sends SecureRemoveDB with Group as the last argument,
                        // using the same relayed and local forms as the add call.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                            Result = (string[])ClassByteConvert.FromByte(theOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureRemoveDB", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                        else
                            Result = (string[])ClassByteConvert.FromByte(theOPC.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureRemoveDB", new object[] { 1, theUser(), theEncryptedPassword(), Group } })));
                    }

                    // A failure reply must have a message at index 1. A shorter reply throws, and
                    // the caller gets -1 from the catch block.
                    if (Result == null)
                        ErrorString = "Error Removing Data Logging Group";
                    else if (Result[0] == "Success")
                        Success = true;
                    else
                        ErrorString = Result[1];
                }
                else
                {
                    // Versions below 128, including 0 after an exception, give -1.
                    ErrorString = "Unable to access service";
                    return -1;
                }

                // A refused request and a null reply both end as 0 here.
                if (Success)
                    return 1;
                return 0;
            }
            catch (Exception ex)
            {
                // After any exception, the version reset and cache removal make later calls return
                // -1 until the version is set again.
                this.m_LastWelreZoVersion = 0;
                try { this.m_colOPCWCF.Remove(NetworkNode); } catch { }
                ErrorString = "Error Removing Data Logging Group\r\nException: " + ex.Message;
                return -1;
            }
        }

        [Description(
"The GetDataLoggingParameterStrings Function returns an array of Strings containing all property types available for each Data Logging Group.\r" +
"Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of property types for all possible Parameters for a Data Logging Group.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public string[] GetDataLoggingParameterStrings()
        {
            // This overload has no ErrorString; it always uses "localhost" and no relay host.
            return this.localGetDataLoggingParameterStrings("localhost", "");
        }

        [Description(
"The GetDataLoggingParameterStrings Function returns an array of Strings containing all property types available for each Data Logging Group.\r" +
"Returns Empty String Array if service is not reachable.\r" +
"Returns a String Array of property types for all possible Parameters for a Data Logging Group.\r" +
"NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r" +
"RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
)]
        public string[] GetDataLoggingParameterStrings(string NetworkNode)
        {
            // A blank node becomes "localhost", and an empty relay host is always passed, so this
            // overload never builds a relayed request.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            return this.localGetDataLoggingParameterStrings(NetworkNode, "");
        }

    }
}
