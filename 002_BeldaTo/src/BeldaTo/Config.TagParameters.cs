/*
 * Deletes every tag, lists the parameter types and property types a tag can have, lists one tag's
 * runtime parameter names, and reads one Tag.Parameter.Property value, all through an IOPCWCF
 * connection. Each public overload turns a null or empty network node into "localhost" and passes
 * an empty cloud host where it takes none, then calls a private local method. That method gets its
 * connection from GetOPCWCF and uses m_LastWelreZoVersion to pick a wire format. At 300 or above
 * with UseProtobuf() true, it sends a protobuf FENREVELPacket that wraps an inner payload and a
 * command number. Otherwise it sends a SecureWelreZo object array, in a cloud form or a plain
 * form. The two shared fields tie the methods together: on any caught exception the private
 * methods set m_LastWelreZoVersion to 0 and remove the node's entry from m_colOPCWCF, then report
 * failure through a return value (-1, 0, null or an empty array) and, where present, the
 * ErrorString ref.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Text.RegularExpressions;
using ProtoBuf;
using Newtonsoft.Json;

namespace BeldaTo
{
    public partial class Config
    {
        #region New BeldaTo_20
#pragma warning disable 612
#pragma warning disable 618

        /// <summary>
        /// Overload with no cloud host. An empty network node becomes localhost, and
        /// localDeleteAllTags gets an empty RemoteSCADAHostingName, so only the non-cloud request
        /// forms are used. The result is -1 when nothing was sent or an exception occurred, 0 when
        /// the service answered with a failure or no reply, and 1 when it answered Success.
        /// </summary>
        [Description("The DeleteAllTags Function removes all Tags from the existing Tag configuration.\r"
            + "Returns -1 if service is not reachable.\r"
            + "Returns 0 if error occurs.\r"
            + "Returns 1 if successful.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public Int32 DeleteAllTags(String NetworkNode, ref String ErrorString)
        {
            // Null and "" are treated alike, so both reach the same localhost connection and the
            // same m_colOPCWCF key.
            if (String.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";

            if (String.IsNullOrEmpty(ErrorString))
                ErrorString = "Success";

            // An empty string is passed as the cloud host. The local method tests it with
            // String.IsNullOrEmpty, so null and "" would choose the same branches.
            return localDeleteAllTags(NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Cloud-capable overload. A non-empty RemoteSCADAHostingName makes localDeleteAllTags send
        /// an outer packet of version 2 with the host name, or the six-element SecureWelreZo array.
        /// An empty one behaves exactly like the two-argument overload.
        /// </summary>
        [Description("The DeleteAllTags Function removes all Tags from the existing Tag configuration.\r"
            + "Returns -1 if service is not reachable.\r"
            + "Returns 0 if error occurs.\r"
            + "Returns 1 if successful.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public Int32 DeleteAllTags(String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            // Same node defaulting as the two-argument overload. RemoteSCADAHostingName is passed
            // through untouched, null included.
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            if ( String.IsNullOrEmpty( ErrorString ))
                ErrorString = "Success";

            return localDeleteAllTags(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Core of DeleteAllTags. It gets the connection, gates on m_LastWelreZoVersion, sends
        /// SecureDeleteAllTags with the user and encrypted password, and maps the String[] reply to
        /// 1 or 0. Example: version 320, UseProtobuf() true and an empty host send an outer Version
        /// 1 packet around a Ver_User_Pass with only Version set. Version 250 with host "X" sends
        /// the array {2, 1, "X", "", "SecureDeleteAllTags", {1, user, password}}.
        /// </summary>
        private Int32 localDeleteAllTags(String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            // The normalised NetworkNode is also the key the catch block removes from m_colOPCWCF,
            // so the removed entry matches the node name given to GetOPCWCF.
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            IOPCWCF objOPCWCF = null;
            // Reset on entry, so any text the caller left in ErrorString is replaced. After this
            // point only the failure paths change it.
            ErrorString = "Success";
            try
            {
                // The connection is chosen from both the node and the cloud host name, and every
                // request on this path goes through this one object.
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // Requests are sent only when m_LastWelreZoVersion is at least 128. It is read
                // after GetOPCWCF has run. Below 128 nothing is sent and the method returns -1
                // with "Unable to access service", the same code the catch block uses for a thrown
                // exception.
                if (m_LastWelreZoVersion >= 128)
                {
                    // Stays null unless one of the three branches below assigns a reply. The null
                    // test after them turns a missing reply into return 0.
                    String[] ReturnArray = null;
                    // Both conditions must hold, and UseProtobuf() is only called once the version
                    // test passes. Version 320 with UseProtobuf() false therefore still uses the
                    // SecureWelreZo arrays below.
                    if ((m_LastWelreZoVersion >= 300) && objOPCWCF.UseProtobuf())
                    {
                        // The encoding has two layers. The command's own payload is serialized
                        // first into InnerData, and those bytes then become DataAsBytes of the
                        // outer FENREVELPacket.
                        MemoryStream InnerData = new MemoryStream();
                        // Deleting all tags takes no argument, so only Version and, depending on
                        // the server version, the credential fields are set on this payload.
                        Ver_User_Pass theInnerData = new Ver_User_Pass();
                        // The inner payload format version is fixed at 1, apart from both
                        // m_LastWelreZoVersion and the outer packet Version.
                        theInnerData.Version = 1;
                        // Where the credentials go depends on the version. Below 311, the user
                        // name and encrypted password ride inside the inner payload. At 311 or
                        // above with a cloud host, UserName is empty and EncryptedPassword carries
                        // ABFunctions.ComputeABAsString of the two. At 311 or above for a local or
                        // networked server, both fields stay unset. The credentials are still
                        // passed separately to SecureFENREVELProtobuf in every case.
                        if (m_LastWelreZoVersion < 311)
                        {
                            theInnerData.UserName = theUser();
                            theInnerData.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // On the cloud path UserName is set to "" explicitly, while the
                            // 311-and-above local path leaves both credential fields at their
                            // defaults.
                            theInnerData.UserName = "";
                            theInnerData.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // Tell protobuf to write our data to the InnerData
                        Serializer.Serialize(InnerData, theInnerData);

                        // convert that data to a byte[]
                        byte[] InnerDataArray = InnerData.ToArray();


                        // The outer packet goes into its own stream. The reply is later read as a
                        // protobuf String[] whose first element is compared with Success.
                        MemoryStream OuterData = new MemoryStream();
                        FENREVELPacket theOuterData = new FENREVELPacket();
                        // A non-empty RemoteSCADAHostingName selects outer packet version 2 with
                        // LDCMode 1 and the host name. Otherwise version 1 is sent with no LDC
                        // fields. The same test decides the last argument of
                        // SecureFENREVELProtobuf, so the two must stay in step.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theOuterData.Version = 2;
                            theOuterData.LDCMode = 1;
                            theOuterData.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            theOuterData.Version = 1;
                        }
                        // The command number picks the server operation in protobuf form. The
                        // SecureWelreZo branches name the same operation by the string
                        // SecureDeleteAllTags instead.
                        theOuterData.CommandNumber = 71; // Security Name For SecureDeleteAllTags
                        // The inner payload travels as opaque bytes inside the outer packet, next
                        // to the version, LDC fields and command number.
                        theOuterData.DataAsBytes = InnerDataArray;

                        // Tell protobuf to write our data to the OuterData
                        Serializer.Serialize(OuterData, theOuterData);

                        // convert that data to a byte[]
                        byte[] OuterDataArray = OuterData.ToArray();

                        // Retrieve the resulting string[]
                        ReturnArray =
                            Serializer.Deserialize<String[]>(new MemoryStream(
                                objOPCWCF.SecureFENREVELProtobuf(OuterDataArray, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))
                           ));
                    }
                    else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Cloud form of the request: version 2, UseLDC 1, host name, empty
                        // CustomArgs, command name and argument array. ClassByteConvert.ToByte
                        // turns it into bytes, and the reply is converted back and cast to
                        // String[]. A reply of another type throws InvalidCastException, and the
                        // catch block reports it as -1.
                        ReturnArray = (String [])(ClassByteConvert.FromByte(
                            objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                            {
                                2, //Int16 Version
                                1, //Int16 UseLDC
                                RemoteSCADAHostingName, //string LDCHostingName
                                "", //string CustomArgs
                                "SecureDeleteAllTags",
                                new object [] 
                                {
                                    1,
                                    theUser(),
                                    theEncryptedPassword()
                                }
                            }))));
                    }
                    else
                    {
                        // Plain form with only version 1, the command name and the argument array.
                        // The argument array starts with 1, matching the inner payload Version of
                        // the protobuf form, then the user and encrypted password.
                        ReturnArray = (String[])(ClassByteConvert.FromByte(
                            objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                            {
                                1,
                                "SecureDeleteAllTags",
                                new object [] 
                                {
                                    1,
                                    theUser(),
                                    theEncryptedPassword()
                                }
                            }))));
                    }
                    // A null reply from any of the three branches counts as a service-side failure
                    // (0), not an unreachable service (-1).
                    if (ReturnArray == null)
                    {
                        ErrorString = "Error Deleting All Tags";
                        return 0;
                    }
                    else if (ReturnArray[0] == "Success")
                    {
                        // Only the exact string Success in element 0 counts. String == is ordinal
                        // and case-sensitive, so "success" takes the error branch.
                        return 1;
                    }
                    else
                    {
                        // Any other first element means the second element holds the server's
                        // error text. A reply with one element throws IndexOutOfRangeException
                        // here, which the catch block reports as -1.
                        ErrorString = ReturnArray[1];
                        return 0;
                    }
                }
                else
                {
                    // Reached when the version is below 128, for example 0, the value every catch
                    // block in this file stores after an exception. No request is sent.
                    ErrorString = "Unable to access service";
                    return -1;
                }

            }
            catch (Exception Ex)
            {
                // Every method here reads this shared field. While it stays 0, DeleteAllTags and
                // GetTag_Parameter_Value take their below-128 branch and the listing methods use
                // the SecureWelreZo arrays.
                m_LastWelreZoVersion = 0;
                // The entry is removed by NetworkNode alone, not by cloud host. Any exception from
                // the removal is swallowed, so the method still returns -1 with the message below.
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch { }
                // The exception message follows a CR LF, so ErrorString holds the fixed text on
                // one line and the cause on the next.
                ErrorString = "Error Deleting All Tags" + "\r\nException: " + Ex.Message;
                return -1;
            }
        }


        /// <summary>
        /// The parameterless form always asks the local service with no cloud host, using the fixed
        /// node name "localhost".
        /// </summary>
        [Description("The GetTag_Parameter_Strings Function returns an array of Strings containing all Parameter Types available for each Tag.\r"
            + "Returns Empty String Array if service is not reachable.\r"
            + "Returns a String Array of Parameter Types for all Tags.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public String[] GetTag_Parameter_Strings()
        {
            // Both arguments are fixed, so this form can never reach a cloud host or another node.
            return localGetTag_Parameter_Strings("localhost", "");
        }
        /// <summary>
        /// Overload for a named node. Null or empty falls back to localhost, and no cloud host is
        /// used.
        /// </summary>
        [Description("The GetTag_Parameter_Strings Function returns an array of Strings containing all Parameter Types available for each Tag.\r"
            + "Returns Empty String Array if service is not reachable.\r"
            + "Returns a String Array of Parameter Types for all Tags.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public String[] GetTag_Parameter_Strings(String NetworkNode)
        {
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            return localGetTag_Parameter_Strings(NetworkNode, "");
        }
        /// <summary>
        /// Cloud-capable overload. A non-empty host switches both the protobuf packet and the array
        /// request to their version 2 forms.
        /// </summary>
        [Description("The GetTag_Parameter_Strings Function returns an array of Strings containing all Parameter Types available for each Tag.\r"
            + "Returns Empty String Array if service is not reachable.\r"
            + "Returns a String Array of Parameter Types for all Tags.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public String[] GetTag_Parameter_Strings(String NetworkNode, String RemoteSCADAHostingName)
        {
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            return localGetTag_Parameter_Strings(NetworkNode, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Core of GetTag_Parameter_Strings. Unlike DeleteAllTags it has no 128 gate and puts no
        /// credentials in the request payload. It checks the connection for null, sends command 56,
        /// or the name GetTag_Parameter_Strings, with the single argument 1, and returns the
        /// String[] reply as is. Example: a null connection gives an empty array, and version 120
        /// with a live connection still sends the array request.
        /// </summary>
        private String[] localGetTag_Parameter_Strings(String NetworkNode, String RemoteSCADAHostingName)
        {
            // Returned only from the catch block, so an exception yields a new empty array rather
            // than null.
            String[] ReturnArray = new String[0];
            // Starts empty so a null connection returns an empty array. If a branch assigns a null
            // reply, null is returned as is.
            String[] Values = new String[0];
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            IOPCWCF objOPCWCF = null;
            try
            {
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // A null connection skips sending entirely and falls through to return the initial
                // empty Values.
                if (objOPCWCF != null)
                {
                    // With no 128 gate here, any version below 300, including 0, uses the
                    // SecureWelreZo arrays.
                    if ((m_LastWelreZoVersion >= 300) && objOPCWCF.UseProtobuf())
                    {
                        MemoryStream InnerData = new MemoryStream();
                        // The whole inner payload is a bare Int16 of 1, since the request carries
                        // no other argument.
                        Int16 theInnerData = 1;
                        // Tell protobuf to write our data to the InnerData
                        Serializer.Serialize(InnerData, theInnerData);

                        // convert that data to a byte[]
                        byte[] InnerDataArray = InnerData.ToArray();


                        MemoryStream OuterData = new MemoryStream();
                        FENREVELPacket theOuterData = new FENREVELPacket();
                        // Same outer-packet rule as DeleteAllTags: version 2 with LDC fields only
                        // for a non-empty cloud host, otherwise version 1.
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theOuterData.Version = 2;
                            theOuterData.LDCMode = 1;
                            theOuterData.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            theOuterData.Version = 1;
                        }
                        theOuterData.CommandNumber = 56; // Security Name For GetTag_Parameter_Strings
                        theOuterData.DataAsBytes = InnerDataArray;

                        // Tell protobuf to write our data to the OuterData
                        Serializer.Serialize(OuterData, theOuterData);

                        // convert that data to a byte[]
                        byte[] OuterDataArray = OuterData.ToArray();

                        // Retrieve the resulting string[]
                        Values =
                            Serializer.Deserialize<String[]>(new MemoryStream(
                                objOPCWCF.SecureFENREVELProtobuf(OuterDataArray, theUser(), theEncryptedPassword(),!String.IsNullOrEmpty(RemoteSCADAHostingName))
                           ));
                    }
                    else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The array form passes only the argument 1 after the operation name. The
                        // user and password appear only in the protobuf call to
                        // SecureFENREVELProtobuf.
                        Values = (String[])(ClassByteConvert.FromByte(
                            objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                            {
                                2, //Int16 Version
                                1, //Int16 UseLDC
                                RemoteSCADAHostingName, //string LDCHostingName
                                "", //string CustomArgs
                                "GetTag_Parameter_Strings",
                                new object [] 
                                {
                                    1
                                }
                            }))));

                    }
                    else
                    {
                        Values = (String[])(ClassByteConvert.FromByte(
                            objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                            {
                                1,
                                "GetTag_Parameter_Strings",
                                new object [] 
                                {
                                    1
                                }
                            }))));
                    }
                }
                // Reached both when a reply arrived and when GetOPCWCF returned null. In the
                // second case the initial empty array comes back, so an empty result alone does
                // not show whether the node was reachable.
                return Values;

            }
            catch (Exception)
            {
                // Same recovery as DeleteAllTags: the shared version is zeroed and the node's
                // entry dropped. The exception is discarded, so no message reaches the caller.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch { }
                // Always the empty array created at entry, never null.
                return ReturnArray;
            }
        }

        /// <summary>
        /// The parameterless form always asks localhost with no cloud host.
        /// </summary>
        [Description("The GetParameter_Property_Strings Function returns an array of Strings containing all property types available for each Parameter.\r"
            + "Returns Empty String Array if service is not reachable.\r"
            + "Returns a String Array of property types for all Parameters.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public String[] GetParameter_Property_Strings()
        {
            return localGetParameter_Property_Strings("localhost", "");
        }
        [Description("The GetParameter_Property_Strings Function returns an array of Strings containing all property types available for each Parameter.\r"
            + "Returns Empty String Array if service is not reachable.\r"
            + "Returns a String Array of property types for all Parameters.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public String[] GetParameter_Property_Strings(String NetworkNode)
        {
            // Null or empty node falls back to localhost, and the cloud host stays empty.
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            return localGetParameter_Property_Strings(NetworkNode, "");
        }
        [Description("The GetParameter_Property_Strings Function returns an array of Strings containing all property types available for each Parameter.\r"
            + "Returns Empty String Array if service is not reachable.\r"
            + "Returns a String Array of property types for all Parameters.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public String[] GetParameter_Property_Strings(String NetworkNode, String RemoteSCADAHostingName)
        {
            // Node defaulting as above. A non-empty cloud host selects the version 2 request
            // forms.
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            return localGetParameter_Property_Strings(NetworkNode, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Core of GetParameter_Property_Strings. It follows localGetTag_Parameter_Strings step for
        /// step, but uses command number 57 and, in the array forms, the operation name
        /// GetTag_ParameterType_Strings.
        /// </summary>
        private String[] localGetParameter_Property_Strings(String NetworkNode, String RemoteSCADAHostingName)
        {
            // Returned only from the catch block, so an exception yields an empty array, not null.
            String[] ReturnArray = new String[0];
            // Starts empty so a null connection from GetOPCWCF returns an empty array.
            String[] Values = new String[0];
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            IOPCWCF objOPCWCF = null;
            try
            {
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (objOPCWCF != null)
                {
                    // Example: version 300 with UseProtobuf() true sends command 57 with a bare
                    // Int16 of 1. Version 299 sends the array form, and so does version 0 after an
                    // earlier exception.
                    if ((m_LastWelreZoVersion >= 300) && objOPCWCF.UseProtobuf())
                    {
                        MemoryStream InnerData = new MemoryStream();
                        // As in the parameter-types request, the inner payload is only the Int16
                        // format version 1.
                        Int16 theInnerData = 1;
                        // Tell protobuf to write our data to the InnerData
                        Serializer.Serialize(InnerData, theInnerData);

                        // convert that data to a byte[]
                        byte[] InnerDataArray = InnerData.ToArray();


                        MemoryStream OuterData = new MemoryStream();
                        FENREVELPacket theOuterData = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theOuterData.Version = 2;
                            theOuterData.LDCMode = 1;
                            theOuterData.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            theOuterData.Version = 1;
                        }
                        // Command 57 differs from 56 only in which list the server returns. The
                        // packet layout is the same.
                        theOuterData.CommandNumber = 57; // Security Name for GetParameter_Property_String
                        theOuterData.DataAsBytes = InnerDataArray;

                        // Tell protobuf to write our data to the OuterData
                        Serializer.Serialize(OuterData, theOuterData);

                        // convert that data to a byte[]
                        byte[] OuterDataArray = OuterData.ToArray();

                        // Retrieve the resulting string[]
                        Values =
                            Serializer.Deserialize<String[]>(new MemoryStream(
                                objOPCWCF.SecureFENREVELProtobuf(OuterDataArray, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))
                           ));
                    }
                    else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // The server receives the string GetTag_ParameterType_Strings in array
                        // form, so renaming it changes which operation the request names.
                        Values = (String[])(ClassByteConvert.FromByte(
                            objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                            {
                                2, //Int16 Version
                                1, //Int16 UseLDC
                                RemoteSCADAHostingName, //string LDCHostingName
                                "", //string CustomArgs
                                "GetTag_ParameterType_Strings",
                                new object [] 
                                {
                                    1
                                }
                            }))));
                    }
                    else
                    {
                        // Plain form with the same operation name and argument as the cloud form,
                        // minus the LDC fields.
                        Values = (String[])(ClassByteConvert.FromByte(
                            objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                            {
                                1,
                                "GetTag_ParameterType_Strings",
                                new object [] 
                                {
                                    1
                                }
                            }))));
                    }
                }
                // Returns the reply unchanged, or the empty initial array when the connection was
                // null.
                return Values;

            }
            catch (Exception)
            {
                // Same shared recovery as the other methods: the version is zeroed and the node's
                // entry removed, and the exception is dropped silently.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch { }
                return ReturnArray;
            }
        }



        /// <summary>
        /// This form always queries localhost with no cloud host. TagName is passed through
        /// unchanged.
        /// </summary>
        [Description("The GetTag_Parameter_Names Function returns an array of Strings containing all Parameter Names that can be used from runtime access for the Tag provided.\r"
            + "Returns Empty String Array if service is not reachable.\r"
            + "TagName is the name of the tag to obtain the runtime parameter names from.  Integer tags will "
            + "return additional Bit properties and alarm limites when enabled will return alarm property "
            + "information.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public String[] GetTag_Parameter_Names(String TagName)
        {
            // Node and cloud host are fixed to localhost and empty.
            return localGetTagParameterNames(TagName, "localhost", "");
        }
        /// <summary>
        /// Overload for a named node. Null or empty becomes localhost.
        /// </summary>
        [Description("The GetTag_Parameter_Names Function returns an array of Strings containing all Parameter Names that can be used from runtime access for the Tag provided.\r"
            + "Returns Empty String Array if service is not reachable.\r"
            + "TagName is the name of the tag to obtain the runtime parameter names from.  Integer tags will "
            + "return additional Bit properties and alarm limites when enabled will return alarm property "
            + "information.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public String[] GetTag_Parameter_Names(String TagName, String NetworkNode)
        {
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            return localGetTagParameterNames(TagName, NetworkNode, "");
        }
        /// <summary>
        /// Cloud-capable overload. Only NetworkNode is defaulted, and TagName and
        /// RemoteSCADAHostingName go through as given.
        /// </summary>
        [Description("The GetTag_Parameter_Names Function returns an array of Strings containing all Parameter Names that can be used from runtime access for the Tag provided.\r"
            + "Returns Empty String Array if service is not reachable.\r"
            + "TagName is the name of the tag to obtain the runtime parameter names from.  Integer tags will "
            + "return additional Bit properties and alarm limites when enabled will return alarm property "
            + "information.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public String[] GetTag_Parameter_Names(String TagName, String NetworkNode, String RemoteSCADAHostingName)
        {
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            return localGetTagParameterNames(TagName, NetworkNode, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Core of GetTag_Parameter_Names. It sends TagName and returns the server's String[] of
        /// runtime parameter names. The protobuf form wraps it in a Version_String with Version 1
        /// under command 50. The array forms send GetParameterNames with the arguments {1,
        /// TagName}.
        /// </summary>
        private String[] localGetTagParameterNames(String TagName, String NetworkNode, String RemoteSCADAHostingName)
        {
            String[] ReturnArray = new String[0];
            // Unlike the two listing methods, Values starts null. A null connection from GetOPCWCF
            // therefore returns null, while an exception returns the empty ReturnArray.
            String[] Values = null;
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            IOPCWCF objOPCWCF = null;
            try
            {
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                if (objOPCWCF != null)
                {
                    // Version 0, as set by a catch block, still sends the array form here, because
                    // this method has no 128 gate.
                    if ((m_LastWelreZoVersion >= 300) && objOPCWCF.UseProtobuf())
                    {
                        MemoryStream InnerData = new MemoryStream();
                        // Version_String carries a format version and one string, which here is
                        // the tag name.
                        Version_String theInnerData = new Version_String();
                        theInnerData.Version = 1;
                        // TagName goes out as given. No null or empty check is made before
                        // sending.
                        theInnerData.TheString = TagName;
                        // Tell protobuf to write our data to the InnerData
                        Serializer.Serialize(InnerData, theInnerData);

                        // convert that data to a byte[]
                        byte[] InnerDataArray = InnerData.ToArray();


                        MemoryStream OuterData = new MemoryStream();
                        FENREVELPacket theOuterData = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theOuterData.Version = 2;
                            theOuterData.LDCMode = 1;
                            theOuterData.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            theOuterData.Version = 1;
                        }
                        // Command 50 pairs with the string GetParameterNames used by the array
                        // forms below.
                        theOuterData.CommandNumber = 50; // Security Name for GetParameterNames
                        theOuterData.DataAsBytes = InnerDataArray;

                        // Tell protobuf to write our data to the OuterData
                        Serializer.Serialize(OuterData, theOuterData);

                        // convert that data to a byte[]
                        byte[] OuterDataArray = OuterData.ToArray();

                        // Retrieve the resulting string[]
                        Values =
                            Serializer.Deserialize<String[]>(new MemoryStream(
                                objOPCWCF.SecureFENREVELProtobuf(OuterDataArray, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName))
                           ));
                    }
                    else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        // Cloud form: version 2, UseLDC 1, host, empty CustomArgs, then
                        // GetParameterNames with {1, TagName}.
                        Values = (String[])(ClassByteConvert.FromByte(
                            objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                            {
                                2, //Int16 Version
                                1, //Int16 UseLDC
                                RemoteSCADAHostingName, //string LDCHostingName
                                "", //string CustomArgs
                                "GetParameterNames",
                                new object [] 
                                {
                                    1,
                                    TagName
                                }
                            }))));
                    }
                    else
                    {
                        // Plain form with the same command name and arguments, led by version 1.
                        Values = (String[])(ClassByteConvert.FromByte(
                            objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                            {
                                1,
                                "GetParameterNames",
                                new object [] 
                                {
                                    1,
                                    TagName
                                }
                            }))));
                    }
                }
                // Returns the reply as received, which may be null either when the connection was
                // null or when the reply itself was null.
                return Values;

            }
            catch (Exception)
            {
                // Shared recovery: the version is zeroed, the node's entry removed and the
                // exception dropped.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch { }
                // An empty array, so callers can tell an exception (empty) from a null connection
                // (null).
                return ReturnArray;
            }
        }


        /// <summary>
        /// The shortest overload passes an empty ReferenceGroup, localhost and no cloud host.
        /// ErrorString is a local here, so the caller sees only the value or null and never the
        /// reason.
        /// </summary>
        [Description("The GetTag_Parameter_Value Function returns an object value for the Tag.Parameter.Property specified.\r"
            + "Returns nothing if service is not reachable.\r"
            + "Parameter is a String of the Parameter Type desired of the Tag.\r"
            + "PropertyType is a String of the Property Type desired of the Parameter.\r"
            + "TagName is a String of the Tag desired.\r"
            + "ReferenceGroup is a String of the Group(s) where the Tag is to be contained.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public object GetTag_Parameter_Value(String Parameter, String PropertyType, String TagName)
        {
            // Exists only to give the ref parameter of localGetTag_Parameter_Value somewhere to
            // write. Its final value is thrown away.
            String ErrorString = "Success";
            return localGetTag_Parameter_Value(Parameter, PropertyType, TagName, "", "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// Adds ReferenceGroup, but still uses localhost with no cloud host and discards the error
        /// text.
        /// </summary>
        [Description("The GetTag_Parameter_Value Function returns an object value for the Tag.Parameter.Property specified.\r"
            + "Returns nothing if service is not reachable.\r"
            + "Parameter is a String of the Parameter Type desired of the Tag.\r"
            + "PropertyType is a String of the Property Type desired of the Parameter.\r"
            + "TagName is a String of the Tag desired.\r"
            + "ReferenceGroup is a String of the Group(s) where the Tag is to be contained.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public object GetTag_Parameter_Value(String Parameter, String PropertyType, String TagName, String ReferenceGroup)
        {
            String ErrorString = "Success";
            return localGetTag_Parameter_Value(Parameter, PropertyType, TagName, ReferenceGroup, "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// Adds a network node, defaulted to localhost when null or empty. Error text is still
        /// discarded.
        /// </summary>
        [Description("The GetTag_Parameter_Value Function returns an object value for the Tag.Parameter.Property specified.\r"
            + "Returns nothing if service is not reachable.\r"
            + "Parameter is a String of the Parameter Type desired of the Tag.\r"
            + "PropertyType is a String of the Property Type desired of the Parameter.\r"
            + "TagName is a String of the Tag desired.\r"
            + "ReferenceGroup is a String of the Group(s) where the Tag is to be contained.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public object GetTag_Parameter_Value(String Parameter, String PropertyType, String TagName, String ReferenceGroup, String NetworkNode)
        {
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            // Local ErrorString again, so a null return carries no reason for the caller.
            String ErrorString = "Success";
            return localGetTag_Parameter_Value(Parameter, PropertyType, TagName, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// The first overload that returns the error text to the caller through ErrorString.
        /// </summary>
        [Description("The GetTag_Parameter_Value Function returns an object value for the Tag.Parameter.Property specified.\r"
            + "Returns nothing if service is not reachable.\r"
            + "Parameter is a String of the Parameter Type desired of the Tag.\r"
            + "PropertyType is a String of the Property Type desired of the Parameter.\r"
            + "TagName is a String of the Tag desired.\r"
            + "ReferenceGroup is a String of the Group(s) where the Tag is to be contained.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public object GetTag_Parameter_Value(String Parameter, String PropertyType, String TagName, String ReferenceGroup, String NetworkNode, ref String ErrorString)
        {
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            if ( String.IsNullOrEmpty( ErrorString ))
                ErrorString = "Success";

            return localGetTag_Parameter_Value(Parameter, PropertyType, TagName, ReferenceGroup, NetworkNode, ref ErrorString, "");
        }
        /// <summary>
        /// Full overload. A non-empty RemoteSCADAHostingName selects the version 2 request forms
        /// and the cloud credential and unpack rules.
        /// </summary>
        [Description("The GetTag_Parameter_Value Function returns an object value for the Tag.Parameter.Property specified.\r"
            + "Returns nothing if service is not reachable.\r"
            + "Parameter is a String of the Parameter Type desired of the Tag.\r"
            + "PropertyType is a String of the Property Type desired of the Parameter.\r"
            + "TagName is a String of the Tag desired.\r"
            + "ReferenceGroup is a String of the Group(s) where the Tag is to be contained.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public object GetTag_Parameter_Value(String Parameter, String PropertyType, String TagName, String ReferenceGroup, String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            if ( String.IsNullOrEmpty( ErrorString ))
                ErrorString = "Success";

            return localGetTag_Parameter_Value( Parameter, PropertyType, TagName, ReferenceGroup, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
        /// <summary>
        /// Reads one value addressed by Parameter, PropertyType, TagName and ReferenceGroup. Like
        /// DeleteAllTags it is gated at version 128. It then sends command 58 as a
        /// Get_Tag_Parameter_Value payload, or SecureGetTag_Parameter_Value as an array of user,
        /// password, Parameter, PropertyType, TagName and ReferenceGroup. Every failure path
        /// returns null and writes a message to ErrorString.
        /// </summary>
        private object localGetTag_Parameter_Value(String Parameter, String PropertyType, String TagName, String ReferenceGroup, String NetworkNode, ref String ErrorString, String RemoteSCADAHostingName)
        {
            if ( String.IsNullOrEmpty( NetworkNode ))
                NetworkNode = "localhost";

            IOPCWCF objOPCWCF = null;
            // Reset on entry, so Success remains only when a value is returned from a success
            // branch.
            ErrorString = "Success";
            try
            {
                objOPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // The 128 gate matches DeleteAllTags. Below it nothing is sent, ErrorString
                // becomes Unable to access service and null is returned.
                if (m_LastWelreZoVersion >= 128)
                {
                    if ((m_LastWelreZoVersion >= 300) && objOPCWCF.UseProtobuf())
                    {
                        MemoryStream InnerData = new MemoryStream();
                        // This payload holds the credential fields, set by the rule below, plus
                        // the four addressing strings.
                        Get_Tag_Parameter_Value theInnerData = new Get_Tag_Parameter_Value();
                        theInnerData.Version = 1;
                        // The same credential placement rule as DeleteAllTags applies to this
                        // payload: inside it below 311, IXSANO string for a cloud host from 311,
                        // unset for a local server from 311.
                        if (m_LastWelreZoVersion < 311)
                        {
                            theInnerData.UserName = theUser();
                            theInnerData.EncryptedPassword = theEncryptedPassword();
                        }
                        else if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theInnerData.UserName = "";
                            theInnerData.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                        }
                        // The four addressing fields are set for every server version, after the
                        // credential fields. Protobuf does not depend on the order of these
                        // assignments, but the array form below passes the same values by
                        // position.
                        theInnerData.ParameterName = Parameter;
                        theInnerData.PropertyName = PropertyType;
                        theInnerData.TagName = TagName;
                        theInnerData.ReferenceGroup = ReferenceGroup;
                        // Tell protobuf to write our data to the InnerData
                        Serializer.Serialize(InnerData, theInnerData);

                        // convert that data to a byte[]
                        byte[] InnerDataArray = InnerData.ToArray();


                        MemoryStream OuterData = new MemoryStream();
                        FENREVELPacket theOuterData = new FENREVELPacket();
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theOuterData.Version = 2;
                            theOuterData.LDCMode = 1;
                            theOuterData.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            theOuterData.Version = 1;
                        }
                        // Command 58 pairs with the string SecureGetTag_Parameter_Value used by
                        // the array forms.
                        theOuterData.CommandNumber = 58; // Security Name For GetTag_Parameter_Value
                        theOuterData.DataAsBytes = InnerDataArray;

                        // Tell protobuf to write our data to the OuterData
                        Serializer.Serialize(OuterData, theOuterData);

                        // convert that data to a byte[]
                        byte[] OuterDataArray = OuterData.ToArray();

                        // Retrieve the result_FENREVELValue
                        byte[] ResultArray =
                             objOPCWCF.SecureFENREVELProtobuf(OuterDataArray, theUser(), theEncryptedPassword(), !String.IsNullOrEmpty(RemoteSCADAHostingName));

                        // From version 311 the protobuf reply arrives packed and must be unpacked
                        // before deserializing. The key is the IXSANO string of user and password
                        // for a cloud host, and BaseInstanceID() of the connection otherwise.
                        if (m_LastWelreZoVersion >= 311)
                        {
                            // The unpack key depends on the target. For a cloud host it is the
                            // same ComputeABAsString result passed as the first argument, so both
                            // arguments are equal. Otherwise it is objOPCWCF.BaseInstanceID() of
                            // this connection.
                            String instanceID = "";
                            if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                                instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                            else
                                instanceID = objOPCWCF.BaseInstanceID();
                            // An unpack failure is handled here, not by the outer catch. It
                            // returns null with Network Error and neither zeroes
                            // m_LastWelreZoVersion nor removes the node from m_colOPCWCF.
                            try
                            {
                                // ConfigUnPack receives the ComputeABAsString result of user and
                                // encrypted password, the instanceID chosen above, and the raw
                                // reply bytes. Its output replaces ResultArray before
                                // deserialization.
                                ResultArray = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()),
                                        instanceID, ResultArray);
                            }
                            catch (Exception)
                            {
                                // Network Error sets an unpack failure apart from this method's
                                // other failure messages.
                                ErrorString = "Network Error";
                                return null;
                            }
                        }
                        // The reply is read as Result_FENREVELValue. The value is returned only
                        // when Result is "Success". Otherwise the server's ErrorString is passed
                        // back with a null value.
                        Result_FENREVELValue result =
                            Serializer.Deserialize<Result_FENREVELValue>(new MemoryStream(
                                ResultArray
                           ));
                        // Exact, case-sensitive comparison, as in DeleteAllTags.
                        if (result.Result == "Success")
                        {
                            // GetValue() turns the FENREVELValue into the plain object handed to
                            // the caller.
                            return result.FENREVELValue.GetValue();
                        }
                        else
                        {
                            // The server's own error text is passed through unchanged, so
                            // ErrorString can hold whatever message the service sends.
                            ErrorString = result.ErrorString;
                            return null;
                        }

                    }
                    else
                    {
                        // Array path, taken for versions 128 to 299, or for 300 and above when
                        // UseProtobuf() is false. The reply is kept as object[], so element 1 can
                        // be returned as the value on success or converted to error text
                        // otherwise.
                        object[] ReturnArray = null;
                        if (!String.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Cloud form: version 2, UseLDC 1, host, empty CustomArgs, then the
                            // command name and its seven arguments: 1, user, password, Parameter,
                            // PropertyType, TagName and ReferenceGroup.
                            ReturnArray =
                                ClassByteConvert.FromByte(
                                objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                                {
                                    2,
                                    1,
                                    RemoteSCADAHostingName,
                                    "",
                                    "SecureGetTag_Parameter_Value",
                                    new object [] 
                                    {
                                        1,
                                        theUser()
                                        ,theEncryptedPassword()
                                        ,Parameter
                                        ,PropertyType
                                        ,TagName
                                        ,ReferenceGroup
                                    }
                                })));
                        }
                        else
                        {
                            // Plain form with the same seven arguments in the same order, led by
                            // version 1 and the command name.
                            ReturnArray = 
                                ClassByteConvert.FromByte(
                                objOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[]
                                {
                                    1,
                                    "SecureGetTag_Parameter_Value",
                                    new object [] 
                                    {
                                        1,
                                        theUser(),
                                        theEncryptedPassword(),
                                        Parameter,
                                        PropertyType,
                                        TagName,
                                        ReferenceGroup
                                    }
                                })));
                        }
                        // A null reply is reported with the same text as an exception, so
                        // ErrorString alone does not tell the two apart.
                        if (ReturnArray == null)
                        {
                            ErrorString = "Error obtianing Tag Parameter";
                            return null;
                        }
                        else if (Convert.ToString(ReturnArray[0]) == "Success")
                        {
                            // Element 1 is returned exactly as ClassByteConvert.FromByte produced
                            // it, with no conversion, so its runtime type is whatever the reply
                            // carried.
                            return (ReturnArray[1]);
                        }
                        else
                        {
                            // Convert.ToString turns a null element 1 into an empty ErrorString
                            // rather than throwing.
                            ErrorString = Convert.ToString(ReturnArray[1]);
                            return null;
                        }
                    }
                }
                else
                {
                    // Version below 128, for example 0 after an earlier exception. No request is
                    // sent.
                    ErrorString = "Unable to access service";
                    return null;
                }
            }
            catch (Exception)
            {
                // Any exception from the connection, serialization or reading the reply lands here
                // for the shared recovery steps. Unlike DeleteAllTags, the exception message is
                // not added to ErrorString.
                m_LastWelreZoVersion = 0;
                try { m_colOPCWCF.Remove(NetworkNode); }
                catch { }
                // Same text as the null-reply case, so callers get one message for both.
                ErrorString = "Error obtianing Tag Parameter";
                return null;
            }
        }


        /// <summary>
        /// Two-argument form: reads every property of one parameter of TagName with an empty
        /// ReferenceGroup, on localhost and with no cloud host. ErrorString is a local, so the
        /// caller gets no error text.
        /// </summary>
        [Description("The GetTag_Parameter_Values Function returns an array of object values for the Tag.Parameter specified.\r"
            + "The order of the array corresponds with the GetParameter_Property_Strings Function order.\r"
            + "Returns empty array if service is not reachable.\r"
            + "Parameter is a String of the Parameter Type desired of the Tag.\r"
            + "TagName is a String of the Tag desired.\r"
            + "ReferenceGroup is a String of the Group(s) where the Tag is to be contained.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public object[] GetTag_Parameter_Values(String Parameter, String TagName)
        {
            // Starts as Success and is thrown away after the call.
            String ErrorString = "Success";
            // Arguments are passed in the order Parameter, TagName, ReferenceGroup "", node
            // localhost, ErrorString and cloud host "".
            return localGetTag_Parameter_Values(Parameter, TagName, "", "localhost", ref ErrorString, "");
        }
        /// <summary>
        /// Same as the two-argument form but with the caller's ReferenceGroup. Node and cloud host
        /// stay fixed to localhost and empty.
        /// </summary>
        [Description("The GetTag_Parameter_Values Function returns an array of object values for the Tag.Parameter specified.\r"
            + "The order of the array corresponds with the GetParameter_Property_Strings Function order.\r"
            + "Returns empty array if service is not reachable.\r"
            + "Parameter is a String of the Parameter Type desired of the Tag.\r"
            + "TagName is a String of the Tag desired.\r"
            + "ReferenceGroup is a String of the Group(s) where the Tag is to be contained.\r"
            + "NetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\r"
            + "ErrorString will be set to Success when function is successful and an error message when in error.\r"
            + "RemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to."
        )]
        public object[] GetTag_Parameter_Values(String Parameter, String TagName, String ReferenceGroup)
        {
            // Local only, as in the two-argument form. Its final value never reaches the caller.
            String ErrorString = "Success";
            // The caller's ReferenceGroup is passed unchanged, null included.
            return localGetTag_Parameter_Values(Parameter, TagName, ReferenceGroup, "localhost", ref ErrorString, "");
        }
#pragma warning restore 612
#pragma warning restore 618
        #endregion
    }
}
