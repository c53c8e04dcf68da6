/*
 * Queries a FENREVEL service for the state of data and alarm buffering, and clears its custom
 * objects. Each query method, and the private clear helper, follows the same steps. It turns an
 * empty NetworkNode into localhost, gets a connection object from GetOPCWCF, then reads the shared
 * m_LastWelreZoVersion field. Below the method's minimum it only sets an upgrade message. At 300
 * or higher, when the connection reports UseProtobuf, it sends a FENREVELPacket that carries a
 * command number; otherwise it sends a nested object array through SecureWelreZo. ErrorString is
 * set to Success first and overwritten on failure, and any exception clears m_LastWelreZoVersion
 * and removes the node's entry from m_colOPCWCF.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Xml.Serialization;
using Newtonsoft.Json;
using ProtoBuf;

namespace BeldaTo
{
    public partial class Config
    {
        #region LastBufferTime

        /// <summary>
        /// Returns the service's last buffer time and needs service version 142 or higher. On every
        /// failure path it returns DateTime.MinValue, so a caller has to read ErrorString, not the
        /// date, to tell an error from a real result.
        /// </summary>
        [Description("LastBufferTime Function returns a date for the last time that the data buffering occurred.\rReturns a Date.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public DateTime LastBufferTime(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Null and empty both mean the local machine. The name after this step is also the key
            // later removed from m_colOPCWCF in the catch block, so an empty argument affects the
            // "localhost" entry.
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF OPCWCF = null;
            // Set before the try so that a return which does not overwrite it reports Success.
            // This includes the protobuf path, which never writes ErrorString itself.
            ErrorString = "Success";
            try
            {
                // The version check right after this call reads m_LastWelreZoVersion, a field
                // shared by every method here. That field must already describe the service this
                // call connected to; GetOPCWCF is the only call made before the check.
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Version gate. A service at 150 passes here, while one at 120 skips to the
                // upgrade message and returns DateTime.MinValue without sending any request.
                if (m_LastWelreZoVersion >= 142)
                {
                    // ok we have protobuf support
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        // Protobuf path, taken only when the version is at least 300 and
                        // UseProtobuf returns true. A service at 250 fails the first test and uses
                        // the object-array branch even if protobuf is enabled.
                        MemoryStream stream = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        // A non-empty remote host routes the request onward: Version 2, LDCMode 1
                        // and the host name, against Version 1 for a direct call. The same test
                        // sets the last argument to SecureFENREVELProtobuf, so the packet fields
                        // and that flag always match.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = 2;
                            thePacket.LDCMode = 1;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = 1;
                        }

                        // Only the command number tells the service which query this is. Each
                        // method in this file sets its own value, from 347 to 353.
                        thePacket.CommandNumber = 347;
                        // The packet is written into the stream, and ToArray then copies out all
                        // written bytes whatever the stream position is.
                        Serializer.Serialize(stream, thePacket);

                        byte[] theBytes = stream.ToArray();

                        // The reply bytes are read straight into a DateTime. Any exception from
                        // the call or from reading the reply is handled by the catch below, which
                        // also drops this node's cached connection.
                        return Serializer.Deserialize<DateTime>(new MemoryStream(OPCWCF.SecureFENREVELProtobuf(theBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        // Legacy path: ClassByteConvert.ToByte turns the request object array into
                        // bytes, and FromByte turns the reply bytes back into an object array.
                        object[] theArray = null;
                        // The remote form is {2, 1, host, "", "SecureGetWelreZoObject", inner} and
                        // the local form is {1, "SecureGetWelreZoObject", inner}. In both, inner
                        // is {1, user, encrypted password, "LastBufferTime"}, and the last string
                        // names the value requested.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "LastBufferTime" } })));
                        }
                        else
                        {
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "LastBufferTime" } })));
                        }

                        // A null reply is a failure with a fixed message. Execution then falls
                        // through to the final DateTime.MinValue return.
                        if (theArray == null)
                        {
                            ErrorString = "Error Obtaining LastBufferTime";
                        }
                        else
                        {
                            // In the reply, element 0 is a status string and element 1 holds
                            // either the value (on Success) or the service's error text.
                            // {"Success", d} returns d as a date, while any other status copies
                            // element 1 into ErrorString and falls through to DateTime.MinValue.
                            if (Convert.ToString(theArray[0]) == "Success")
                            {
                                // Convert.ToDateTime keeps a DateTime element as it is and parses
                                // a string element. A string that is not a date throws, and the
                                // catch handles it.
                                return Convert.ToDateTime(theArray[1]);
                            }
                            ErrorString = Convert.ToString(theArray[1]);
                        }
                    }
                }
                else
                {
                    // With a version below the minimum, no connection traffic beyond GetOPCWCF
                    // takes place and the method returns at once.
                    ErrorString = "The version of FENREVEL Service does not support this function, please update the service.";
                    return DateTime.MinValue;
                }
            }

            catch (Exception ex)
            {
                // assume exception is caused by communication error to the server
                try
                {
                    // The catch treats every exception as a communication failure. Resetting the
                    // shared version to 0 and removing this node's entry from m_colOPCWCF affects
                    // every method of the class, not just this one. The empty inner catch makes
                    // sure a failure during cleanup cannot stop the message below from being set.
                    m_LastWelreZoVersion = 0;
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // The message keeps the method name and adds the exception text after a CR LF.
                ErrorString = "Error Obtaining LastBufferTime" + "\r\n" + "Exception: " + ex.Message;
            }

            // Reached after a null reply, a non-Success status or an exception, and ErrorString
            // has been overwritten in each case.
            return DateTime.MinValue;
        }

        #endregion

        #region DataBufferingSeconds

        /// <summary>
        /// Same flow as LastBufferTime, with command 348, an int result and the same 142 minimum.
        /// On failure it returns 0, which is also a possible real count, so ErrorString decides.
        /// </summary>
        [Description("DataBufferingSeconds Function returns an integer of the amount of time data buffering has been active.\rReturns an Integer.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int DataBufferingSeconds(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Empty or null becomes localhost, which is also the m_colOPCWCF key the catch
            // removes.
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF OPCWCF = null;
            // Success until a failure path below replaces it.
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Same minimum of 142 as LastBufferTime; the three alarm-buffering methods below
                // require 189 instead.
                if (m_LastWelreZoVersion >= 142)
                {
                    // ok we have protobuf support
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        // Protobuf path, taken only when the version is at least 300 and the
                        // connection reports UseProtobuf.
                        MemoryStream stream = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        // The remote host decides the packet Version and LDC fields and, further
                        // down, the last SecureFENREVELProtobuf argument.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = 2;
                            thePacket.LDCMode = 1;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = 1;
                        }
                        // 348 differs from the LastBufferTime request only in this command number.
                        thePacket.CommandNumber = 348;
                        Serializer.Serialize(stream, thePacket);

                        byte[] theBytes = stream.ToArray();

                        // The protobuf reply is read as an int. Exceptions go to the catch, which
                        // returns 0.
                        return Serializer.Deserialize<int>(new MemoryStream(OPCWCF.SecureFENREVELProtobuf(theBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        object[] theArray = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The inner array names "DataBufferingSeconds"; the wrapping is the
                            // same remote or local form used by the other queries.
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "DataBufferingSeconds" } })));
                        }
                        else
                        {
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "DataBufferingSeconds" } })));
                        }
                        // A null reply sets a fixed message and falls through to return 0.
                        if (theArray == null)
                        {
                            ErrorString = "Error Obtaining DataBufferingSeconds";
                        }
                        else
                        {
                            if (Convert.ToString(theArray[0]) == "Success")
                            {
                                // Convert.ToInt32 accepts any convertible element: a long 42 or
                                // the string "42" both give 42. A value outside the int range
                                // throws, and the catch handles it.
                                return Convert.ToInt32(theArray[1]);
                            }

                            // For a non-Success status, element 1 is the service's error text.
                            ErrorString = Convert.ToString(theArray[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "The version of FENREVEL Service does not support this function, please update the service.";
                    return 0;
                }
            }
            catch (Exception ex)
            {
                // assume exception is caused by communication error to the server
                try
                {
                    // After this cleanup m_LastWelreZoVersion is 0 and this node's entry is gone
                    // from m_colOPCWCF, for all methods.
                    m_LastWelreZoVersion = 0;
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }

                ErrorString = "Error Obtaining DataBufferingSeconds" + "\r\n" + "Exception: " + ex.Message;
            }

            // The common failure value; ErrorString tells it apart from a real 0.
            return 0;
        }

        #endregion

        #region AlarmBufferingIsActive

        /// <summary>
        /// Command 349, bool result, minimum version 189. A service at 150 gives false with the
        /// upgrade message, the same false that means buffering is inactive, so ErrorString must be
        /// checked.
        /// </summary>
        [Description("AlarmBufferingIsActive Function returns a boolean if the database buffering is currently active.\rReturns a Boolean with the value of True if the Alarm Buffering is currently active.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public bool AlarmBufferingIsActive(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Null or empty becomes localhost before the connection lookup and the cache key used
            // in the catch.
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF OPCWCF = null;
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // The 189 threshold is shared by all three alarm-buffering queries; 142 is enough
                // only for the two data-buffering ones above.
                if (m_LastWelreZoVersion >= 189)
                {
                    // ok we have protobuf support
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        // Protobuf path; the version must also be at least 300 and UseProtobuf
                        // must return true.
                        MemoryStream stream = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = 2;
                            thePacket.LDCMode = 1;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = 1;
                        }
                        // 349 selects this query on the service.
                        thePacket.CommandNumber = 349;
                        Serializer.Serialize(stream, thePacket);

                        byte[] theBytes = stream.ToArray();

                        // The protobuf reply is read directly as a bool.
                        return Serializer.Deserialize<bool>(new MemoryStream(OPCWCF.SecureFENREVELProtobuf(theBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        object[] theArray = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The inner array names "AlarmBufferingIsActive" and travels in the
                            // remote or local wrapper chosen by the host test.
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "AlarmBufferingIsActive" } })));
                        }
                        else
                        {
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "AlarmBufferingIsActive" } })));
                        }
                        // A null reply gives a fixed message and the final false.
                        if (theArray == null)
                        {
                            ErrorString = "Error Obtaining AlarmBufferingIsActive";
                        }
                        else
                        {
                            if (Convert.ToString(theArray[0]) == "Success")
                            {
                                // A direct cast, unlike the Convert calls in the other methods, so
                                // element 1 must already be a boxed bool. A string such as "True",
                                // or a number, throws InvalidCastException; the catch turns it
                                // into an error and also clears the cached connection.
                                return (bool) theArray[1];
                            }

                            // For a non-Success status, element 1 holds the service's error text.
                            ErrorString = Convert.ToString(theArray[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "The version of FENREVEL Service does not support this function, please update the service.";
                    return false;
                }
            }
            catch (Exception ex)
            {
                // assume exception is caused by communication error to the server
                try
                {
                    // Shared cleanup: the version is reset and this node's cached connection
                    // removed.
                    m_LastWelreZoVersion = 0;
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }

                ErrorString = "Error Obtaining AlarmBufferingIsActive" + "\r\n" + "Exception: " + ex.Message;
            }

            // False is returned on every failure path and cannot be told apart from "not active"
            // without ErrorString.
            return false;
        }

        #endregion

        #region InitialAlarmBufferTime
        /// <summary>
        /// Command 350, DateTime result, minimum version 189. It returns DateTime.MinValue on any
        /// failure.
        /// </summary>
        [Description("InitialAlarmBufferTime Function returns a date for the first time that the alarm buffering occured for the most recent buffering session.\rReturns a Date.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public DateTime InitialAlarmBufferTime(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Null or empty becomes localhost.
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF OPCWCF = null;
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // A service between 142 and 188 can answer LastBufferTime but gets the upgrade
                // message here.
                if (m_LastWelreZoVersion >= 189)
                {
                    // ok we have protobuf support
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        // Protobuf path for services at 300 or higher that report UseProtobuf.
                        MemoryStream stream = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = 2;
                            thePacket.LDCMode = 1;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = 1;
                        }
                        // 350 selects the initial alarm buffer time.
                        thePacket.CommandNumber = 350;
                        Serializer.Serialize(stream, thePacket);

                        byte[] theBytes = stream.ToArray();

                        // The reply is read as a DateTime. Errors in the call or while reading go
                        // to the catch.
                        return Serializer.Deserialize<DateTime>(new MemoryStream(OPCWCF.SecureFENREVELProtobuf(theBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        object[] theArray = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The inner array names "InitialAlarmBufferTime". The remote wrapper
                            // adds the host plus the fixed 2, 1 and "" elements before the call
                            // name.
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "InitialAlarmBufferTime" } })));
                        }
                        else
                        {
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "InitialAlarmBufferTime" } })));
                        }
                        // A null reply sets a fixed message and falls through to
                        // DateTime.MinValue.
                        if (theArray == null)
                        {
                            ErrorString = "Error Obtaining InitialAlarmBufferTime";
                        }
                        else
                        {
                            if (Convert.ToString(theArray[0]) == "Success")
                            {
                                // Convert.ToDateTime keeps a DateTime element as it is and parses
                                // a string one. A string that cannot be parsed throws into the
                                // catch.
                                return Convert.ToDateTime(theArray[1]);
                            }

                            // Any status other than Success puts element 1 into ErrorString.
                            ErrorString = Convert.ToString(theArray[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "The version of FENREVEL Service does not support this function, please update the service.";
                    return DateTime.MinValue;
                }
            }
            catch (Exception ex)
            {
                // assume exception is caused by communication error to the server
                try
                {
                    // Communication-failure cleanup shared by every method: the version goes to 0
                    // and this node's cached connection is removed.
                    m_LastWelreZoVersion = 0;
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }

                ErrorString = "Error Obtaining InitialAlarmBufferTime" + "\r\n" + "Exception: " + ex.Message;
            }

            // The failure value, which only ErrorString tells apart from a real minimum date.
            return DateTime.MinValue;
        }

        #endregion

        #region LastAlarmBufferTime

        /// <summary>
        /// Command 351, DateTime result, minimum version 189. It has the same failure value,
        /// DateTime.MinValue, as the other date queries.
        /// </summary>
        [Description("LastAlarmBufferTime Function returns a date for the last time that the alarm buffering occurred.\rReturns a Date.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public DateTime LastAlarmBufferTime(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Null or empty becomes localhost.
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF OPCWCF = null;
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Same 189 gate as the other alarm-buffering methods.
                if (m_LastWelreZoVersion >= 189)
                {
                    // ok we have protobuf support
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        // Protobuf path; the version must be at least 300 and UseProtobuf must
                        // return true.
                        MemoryStream stream = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = 2;
                            thePacket.LDCMode = 1;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = 1;
                        }
                        // 351 selects the last alarm buffer time.
                        thePacket.CommandNumber = 351;
                        Serializer.Serialize(stream, thePacket);

                        byte[] theBytes = stream.ToArray();

                        // The reply is read as a DateTime. Any exception is handled by the catch.
                        return Serializer.Deserialize<DateTime>(new MemoryStream(OPCWCF.SecureFENREVELProtobuf(theBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        object[] theArray = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The inner array names "LastAlarmBufferTime" in the legacy request.
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "LastAlarmBufferTime" } })));
                        }
                        else
                        {
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "LastAlarmBufferTime" } })));
                        }
                        // A null reply gives a fixed message and DateTime.MinValue.
                        if (theArray == null)
                        {
                            ErrorString = "Error Obtaining LastAlarmBufferTime";
                        }
                        else
                        {
                            if (Convert.ToString(theArray[0]) == "Success")
                            {
                                // Element 1 is converted only when element 0 is "Success". A
                                // non-date string throws into the catch.
                                return Convert.ToDateTime(theArray[1]);
                            }

                            // Error text from the service when the status is not Success.
                            ErrorString = Convert.ToString(theArray[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "The version of FENREVEL Service does not support this function, please update the service.";
                    return DateTime.MinValue;
                }
            }
            catch (Exception ex)
            {
                // assume exception is caused by communication error to the server
                try
                {
                    // Resets the shared version and drops this node's cached connection.
                    m_LastWelreZoVersion = 0;
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }

                ErrorString = "Error Obtaining LastAlarmBufferTime" + "\r\n" + "Exception: " + ex.Message;
            }

            // Reached on every failure path.
            return DateTime.MinValue;
        }

        #endregion

        #region AlarmBufferingSeconds

        /// <summary>
        /// Command 352, int result, minimum version 189. It returns 0 on any failure, which also
        /// counts as a real value.
        /// </summary>
        [Description("AlarmBufferingSeconds Function returns an integer of the amount of time alarm buffering has been active.\rReturns an Integer.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public int AlarmBufferingSeconds(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Null or empty becomes localhost.
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF OPCWCF = null;
            ErrorString = "Success";
            try
            {
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Same 189 gate as the other alarm-buffering methods.
                if (m_LastWelreZoVersion >= 189)
                {
                    // ok we have protobuf support
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        // Protobuf path when the version is at least 300 and the connection
                        // reports UseProtobuf.
                        MemoryStream stream = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = 2;
                            thePacket.LDCMode = 1;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = 1;
                        }
                        // 352 selects the alarm buffering seconds.
                        thePacket.CommandNumber = 352;
                        Serializer.Serialize(stream, thePacket);

                        byte[] theBytes = stream.ToArray();

                        // The reply is read as an int. Any exception goes to the catch and gives
                        // 0.
                        return Serializer.Deserialize<int>(new MemoryStream(OPCWCF.SecureFENREVELProtobuf(theBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    }
                    else
                    {
                        object[] theArray = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // The inner array names "AlarmBufferingSeconds".
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "AlarmBufferingSeconds" } })));
                        }
                        else
                        {
                            theArray = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureGetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "AlarmBufferingSeconds" } })));
                        }
                        // A null reply sets a fixed message and falls through to 0.
                        if (theArray == null)
                        {
                            ErrorString = "Error Obtaining AlarmBufferingSeconds";
                        }
                        else
                        {
                            if (Convert.ToString(theArray[0]) == "Success")
                            {
                                // Convert.ToInt32 accepts a numeric or numeric-string element.
                                // Values outside the int range throw into the catch.
                                return Convert.ToInt32(theArray[1]);
                            }

                            // Service error text for a non-Success status.
                            ErrorString = Convert.ToString(theArray[1]);
                        }
                    }
                }
                else
                {
                    ErrorString = "The version of FENREVEL Service does not support this function, please update the service.";
                    return 0;
                }
            }
            catch (Exception ex)
            {
                // assume exception is caused by communication error to the server
                try
                {
                    m_LastWelreZoVersion = 0;
                    // Same shared cleanup as every other method in this file.
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }

                ErrorString = "Error Obtaining AlarmBufferingSeconds" + "\r\n" + "Exception: " + ex.Message;
            }

            // The failure value; check ErrorString to tell it from a real 0.
            return 0;
        }

        #endregion
        #region Custom Objects

        // Custom Object Clear
        [Description("ClearAllCustomObjectValues Subroutine removes all custom objects in the service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void ClearAllCustomObjectValues()
        {
            // This overload always targets localhost with no remote host. Its ErrorString is a
            // local variable, so the caller cannot learn whether the clear worked.
            string ErrorString = "Success";
            localClearAllCustomObjectValues("localhost", ref ErrorString, "");
        }

        [Description("ClearAllCustomObjectValues Subroutine removes all custom objects in the service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void ClearAllCustomObjectValues(string NetworkNode)
        {
            // Null or empty becomes localhost before delegating.
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            // The result message is dropped after the call; the ref overloads expose it.
            string ErrorString = "Success";
            localClearAllCustomObjectValues(NetworkNode, ref ErrorString, "");
        }

        [Description("ClearAllCustomObjectValues Subroutine removes all custom objects in the service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void ClearAllCustomObjectValues(string NetworkNode, ref string ErrorString)
        {
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            // The helper sets ErrorString to Success again before doing any work, so the value
            // passed in is replaced either way.
            if ((string.IsNullOrEmpty(ErrorString)))
            {
                ErrorString = "Success";
            }
            // An empty remote host selects the direct, non-routed request forms in the helper.
            localClearAllCustomObjectValues(NetworkNode, ref ErrorString, "");
        }

        [Description("ClearAllCustomObjectValues Subroutine removes all custom objects in the service.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public void ClearAllCustomObjectValues(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Null or empty becomes localhost.
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            // The caller's value is overwritten by the helper in any case.
            if ((string.IsNullOrEmpty(ErrorString)))
            {
                ErrorString = "Success";
            }

            // Only this overload passes a remote host through; the other three pass an empty
            // string.
            localClearAllCustomObjectValues(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }


        /// <summary>
        /// Shared worker for the four ClearAllCustomObjectValues overloads. It returns nothing, so
        /// the outcome appears only in ErrorString. It needs service version 91, lower than any
        /// query in this file.
        /// </summary>
        private void localClearAllCustomObjectValues(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            IOPCWCF OPCWCF = null;
            // Success unless the version check, the reply status or an exception replaces it.
            ErrorString = "Success";
            try
            {
                // Connection lookup comes first because the version check reads
                // m_LastWelreZoVersion afterwards.
                OPCWCF = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);

                // Version 91 gate. A service at 100 can clear custom objects here but gets the
                // upgrade message from every buffering query above.
                if (m_LastWelreZoVersion >= 91)
                {
                    // Protobuf path for services at 300 or higher that report UseProtobuf.
                    if (m_LastWelreZoVersion >= 300 && OPCWCF.UseProtobuf())
                    {
                        MemoryStream stream = new MemoryStream();
                        FENREVELPacket thePacket = new FENREVELPacket();
                        // The remote host sets packet Version 2, LDCMode 1 and LDCHost, matching
                        // the flag passed to SecureFENREVELProtobuf below.
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            thePacket.Version = 2;
                            thePacket.LDCMode = 1;
                            thePacket.LDCHost = RemoteSCADAHostingName;
                        }
                        else
                        {
                            thePacket.Version = 1;
                        }
                        // 353 selects the clear request.
                        thePacket.CommandNumber = 353;
                        Serializer.Serialize(stream, thePacket);

                        byte[] theBytes = stream.ToArray();
                        // The reply bytes are not read, so on this path ErrorString stays Success
                        // unless the call throws.
                        OPCWCF.SecureFENREVELProtobuf(theBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
                    }
                    else
                    {

                        // Legacy path; the reply array is checked for status only.
                        object[] theResult = null;
                        if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                        {
                            // Uses "SecureSetWelreZoObject" rather than the Get form used by the
                            // queries. The inner array has a fifth element, null, after the name
                            // "CustomObjectClear".
                            theResult = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectClear", null } })));
                        }
                        else
                        {
                            theResult = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(new object[] { 1, "SecureSetWelreZoObject", new object[] { 1, theUser(), theEncryptedPassword(), "CustomObjectClear", null } })));
                        }
                        // A null reply gives a fixed message. A non-Success status copies element
                        // 1. A Success status leaves ErrorString as Success and reads nothing
                        // else.
                        if (theResult == null)
                        {
                            ErrorString = "Error Deleting Custom Objects";
                        }
                        else if (Convert.ToString(theResult[0]) != "Success")
                        {
                            ErrorString = Convert.ToString(theResult[1]);
                        }
                    }
                }
                else
                {
                    // With a version below 91, only this message is set and no clear request is
                    // sent; the text ends with CR LF.
                    ErrorString = "Error Deleting Custom Objects, this version of OPC Systems does not support Custom Objects.  Upgrade the FENREVEL Service.\r\n";
                }
            }
            catch (Exception ex)
            {
                // assume the exception is cause by communication error to server
                try
                {
                    // Same cleanup as the queries: the version goes to 0 and this node's cached
                    // connection is removed.
                    m_LastWelreZoVersion = 0;
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch
                {
                }
                // Method-specific prefix followed by the exception message after a CR LF.
                ErrorString = "Error Deleting Custom Objects" + "\r\n" + "Exception: " + ex.Message;
            }

        }

        // Custom Object Function List
        [Description("The GetCustomObjectNames Function returns a list of names defined as custom objects in the service.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Names.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetCustomObjectNames()
        {
            // Targets localhost with no remote host, and the error text is dropped. The array from
            // localGetCustomObjectNames is returned unchanged.
            string ErrorString = "Success";
            return localGetCustomObjectNames("localhost", ref ErrorString, "");
        }

        [Description("The GetCustomObjectNames Function returns a list of names defined as custom objects in the service.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Names.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetCustomObjectNames(string NetworkNode)
        {
            // Null or empty becomes localhost before delegating.
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            // This ErrorString is local, so failures are visible only through whatever array the
            // helper returns.
            string ErrorString = "Success";
            return localGetCustomObjectNames(NetworkNode, ref ErrorString, "");
        }

        [Description("The GetCustomObjectNames Function returns a list of names defined as custom objects in the service.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Names.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetCustomObjectNames(string NetworkNode, ref string ErrorString)
        {
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            // An empty incoming value becomes Success before the helper is called.
            if ((string.IsNullOrEmpty(ErrorString)))
            {
                ErrorString = "Success";
            }
            // Passes an empty remote host, so only direct requests are made through this overload.
            return localGetCustomObjectNames(NetworkNode, ref ErrorString, "");
        }

        [Description("The GetCustomObjectNames Function returns a list of names defined as custom objects in the service.\rReturns Empty String Array if service is not reachable.\rReturns a String Array of Names.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public string[] GetCustomObjectNames(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            if ((string.IsNullOrEmpty(NetworkNode)))
            {
                NetworkNode = "localhost";
            }

            // An empty incoming value becomes Success before the helper is called.
            if ((string.IsNullOrEmpty(ErrorString)))
            {
                ErrorString = "Success";
            }

            // Only this overload forwards a remote host name. Every overload returns whatever
            // localGetCustomObjectNames returns.
            return localGetCustomObjectNames(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }

        #endregion
    }
}
