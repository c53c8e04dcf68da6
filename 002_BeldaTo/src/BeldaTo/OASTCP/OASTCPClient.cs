using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace BeldaTo.OASTCP
{
    /// <summary>
    /// Synchronous request/response client over TCP, the transport behind IOPCWCF. Each call frames
    /// one request with CreateDataMessage, then reads until the header's body length is reached. The
    /// start/complete counters make each call wait for all earlier calls to finish, and handshake
    /// state carries over from one message to the next.
    /// </summary>
    internal class OASTCPClient : IOPCWCF
    {
        private TcpClient client = null;
        // Values are in milliseconds: two minutes, and ten minutes for receiving and for sending
        // frames over 1,024,000 bytes.
        private const int commtimeout = 120000;
        private const int receivecommtimeout = 10 * 60000;

        //Persistent variables to manage the handshake algorithm
        private bool m_UseProtobuf = false;
        private short m_FENREVELVersion;
        private int m_ClientHandshake = 0;
        private int m_Handshake = 0;
        private short m_HandshakeOffset = 0;

        private Random m_tempRnd = new Random();

        // m_msgStartCount counts requests begun and m_msgCompleteCount counts requests finished.
        private long m_msgStartCount = 0;
        private long m_msgCompleteCount = 0;
        private string m_activeA = "";
        private string m_activeB = "";
        private bool m_ABSent = false;

        private string m_BaseInstanceID = "";

        /// <summary>
        /// Connects to the first IPv4 address of hostname.
        /// </summary>
        internal void Connect(string hostname, int port)
        {
            IPAddress addr = null;

            //resolve the hostname to an IPv4 address
            try
            {
                foreach (IPAddress ipaddr in Dns.GetHostAddresses(hostname))
                {
                    if (ipaddr.AddressFamily == AddressFamily.InterNetwork)
                    {
                        addr = ipaddr;
                        break;
                    }
                }
            }
            catch (Exception)
            {
            }

            if (addr == null)
            {
                throw new ApplicationException("Could not resolve hostname to IP: " + hostname);
            }
            Connect(new IPEndPoint(addr, port));
            //On reconnect set msgCompleteCount to current, as earlier messages won't be answered.
            m_msgCompleteCount = m_msgStartCount;
        }

        internal void Connect(IPEndPoint remoteHost)
        {
            // Drops any previous socket and resets the counters before a new connection is opened.
            Close();
            client = new TcpClient();
            client.ReceiveTimeout = receivecommtimeout;
            client.SendTimeout = commtimeout;
            client.Connect(remoteHost);

            m_msgCompleteCount = m_msgStartCount;
        }

        internal void Close()
        {
            if (client != null)
            {
                try
                {
                    client.Close();
                }
                catch (Exception)
                {
                    //don't care as we were closing anyway
                }
            }
            //if closed then things are back to clean state, outstanding sends must not deadlock
            m_msgCompleteCount = m_msgStartCount;
        }

        /// <summary>
        /// A startHeader of 0 sends a plain length-prefixed frame, and a value above 0 sends an
        /// options header carrying the handshake. Returns the body without its header, or null when
        /// the server reports a length of 0. Throws ApplicationException when the A/B check fails.
        /// </summary>
        protected byte[] SendData(byte[] sdata, int startHeader, string A, string B, bool IsLDC)
        {
            //Only complete when all previous send messages have been received.
            long currentCount = Interlocked.Increment(ref m_msgStartCount) - 1;
            while (currentCount > Interlocked.Read(ref m_msgCompleteCount))
            {
                Thread.Sleep(100);
            }
            //Only perform an A/B check if required
            if (CheckAB(A, B, IsLDC) == false)
            {
                m_msgCompleteCount += 1;
                throw new ApplicationException("Network Error");
            }

            try
            {
                NetworkStream netstream = client.GetStream();
                byte[] dataMsg = CreateDataMessage(sdata, startHeader);

                if (dataMsg.Length > (1024 * 1000))
                {
                    client.SendTimeout = receivecommtimeout;
                }
                else
                {
                    client.SendTimeout = commtimeout;
                }

                netstream.Write(dataMsg, 0, dataMsg.Length);

                byte[] reply = ReceiveMessage(netstream);
                if (reply == null)
                {
                    m_msgCompleteCount += 1;
                    return null;
                }

                //Only perform an A/B check if required
                if (CheckAB(A, B, IsLDC) == false)
                {
                    throw new ApplicationException("Network Error");
                }

                m_msgCompleteCount += 1;
                return reply;
            }
            catch (Exception)
            {
                m_msgCompleteCount += 1;
                throw;
            }
        }

        /// <summary>
        /// Reads one reply and returns its body, or null when its first double is 0. An options
        /// header (first double 1) updates the version, the handshake and UseProtobuf; any other
        /// first double is the body length of a plain reply and sets version 0.
        /// </summary>
        private byte[] ReceiveMessage(NetworkStream netstream)
        {
            //Read in presumed length with one read, then if need more substantiate a new buffer of larger size
            client.ReceiveBufferSize = 1024;
            byte[] buffer = new byte[client.ReceiveBufferSize];

            int bytesRead = 0;
            List<byte> ms = new List<byte>();
            int bytesReadInMessage = 0;
            double length = 0;
            int bytesInMessage;

            // The first read must hold the whole header and the options.
            bytesRead = netstream.Read(buffer, 0, buffer.Length);
            while (bytesRead > 0)
            {
                bytesInMessage = 0;
                if (bytesReadInMessage == 0)
                {
                    length = BitConverter.ToDouble(buffer, 0);

                    if (length == 0)
                    {
                        return null;
                    }

                    bytesInMessage = 8;

                    // 1 means an options header follows: a 4-byte length at offset 8, then a
                    // protobuf Server_Send at offset 12 that holds the body length.
                    if (length == 1)
                    {
                        int optionsLen = ReadOptionsLength(buffer, bytesRead);
                        byte[] optsBuf = new byte[optionsLen];
                        Array.Copy(buffer, 12, optsBuf, 0, optionsLen);

                        Server_Send options = ProtoBuf.Serializer.Deserialize<Server_Send>(new MemoryStream(optsBuf));

                        m_FENREVELVersion = options.FENREVELVersion;
                        int ServerHandshake = options.Handshake;
                        // The offset is taken from the first options header that sets it.
                        if (m_HandshakeOffset == 0)
                        {
                            m_HandshakeOffset = (short)(options.Offset - 4811);
                        }

                        m_Handshake = ServerHandshake + m_HandshakeOffset - m_ClientHandshake;
                        length = options.Length;
                        m_UseProtobuf = true;
                        bytesInMessage = 12 + optionsLen;
                    }
                    else
                    {
                        // A plain header sets the version to 0, which disables CheckAB.
                        m_FENREVELVersion = 0;
                        m_UseProtobuf = false;
                    }
                }

                int numBytesN = bytesRead - bytesInMessage;
                byte[] bufferN = new byte[numBytesN];
                Array.Copy(buffer, bytesInMessage, bufferN, 0, numBytesN);
                ms.AddRange(bufferN);
                bytesReadInMessage += bufferN.Length;

                // Ends when nothing is pending and at least length body bytes have been collected.
                if (netstream.DataAvailable == false)
                {
                    if (bytesReadInMessage >= length)
                    {
                        break;
                    }
                }

                client.ReceiveBufferSize = NextReadSize(length);
                buffer = new byte[client.ReceiveBufferSize];
                bytesRead = netstream.Read(buffer, 0, buffer.Length);
            }

            return ms.ToArray();
        }

        /// <summary>
        /// Runs only when the last header reported version 311 or later and IsLDC is false. It
        /// starts a challenge exchange when no pair has been accepted yet or when A or B differ from
        /// the accepted pair. Returns false on a zero-length reply or any exception. When the reply
        /// is not the 1,1,1,1 acknowledgement it still returns true, but no pair stays accepted (the
        /// service dropped the earlier one too), so the next call challenges again.
        /// </summary>
        protected bool CheckAB(string A, string B, bool IsLDC)
        {
            //Only perform an A/B check if required
            if (m_FENREVELVersion >= 311)
            {
                bool bGenerate = false;

                if (IsLDC == false)
                {
                    if (m_ABSent == false)
                    {
                        bGenerate = true;
                    }
                    else if (A != m_activeA)
                    {
                        bGenerate = true;
                    }
                    else if (B != m_activeB)
                    {
                        bGenerate = true;
                    }
                }

                if (bGenerate)
                {
                    try
                    {
                        // The challenge request is a one-byte payload sent with an options header.
                        byte[] payload = new byte[] { 10 };
                        NetworkStream netstream = client.GetStream();
                        byte[] dataMsg = CreateDataMessage(payload, 1);

                        if (dataMsg.Length > (1024 * 1000))
                        {
                            client.SendTimeout = receivecommtimeout;
                        }
                        else
                        {
                            client.SendTimeout = commtimeout;
                        }

                        client.SendBufferSize = dataMsg.Length;
                        netstream.Write(dataMsg, 0, dataMsg.Length);

                        byte[] challenge = ReceiveMessage(netstream);
                        if (challenge == null)
                        {
                            return false;
                        }

                        //Compute reply, send solution, read response with results
                        // The reply is a protobuf string array: the challenge, then the base
                        // instance ID.
                        string[] addData = ProtoBuf.Serializer.Deserialize<string[]>(new MemoryStream(challenge));
                        string PValue = addData[0];
                        m_BaseInstanceID = addData[1];

                        string ABstring = ABFunctions.ComputeABAsString(A, B);

                        byte[] solution = ABFunctions.ComputeAB(PValue, ABstring);

                        // 36 bytes: four marker bytes of 1, then the solution from offset 4.
                        byte[] solutionData = new byte[36];
                        solution.CopyTo(solutionData, 4);
                        solutionData[0] = 1;
                        solutionData[1] = 1;
                        solutionData[2] = 1;
                        solutionData[3] = 1;

                        byte[] dataMsg2 = CreateDataMessage(solutionData, 1);

                        if (dataMsg2.Length > (1024 * 1000))
                        {
                            client.SendTimeout = receivecommtimeout;
                        }
                        else
                        {
                            client.SendTimeout = commtimeout;
                        }

                        client.SendBufferSize = dataMsg2.Length;
                        netstream.Write(dataMsg2, 0, dataMsg2.Length);

                        byte[] checkData = ReceiveMessage(netstream);
                        if (checkData == null)
                        {
                            return false;
                        }

                        //Verify response: only an exact 4-byte reply of 1,1,1,1 records the pair as accepted.
                        m_ABSent = false;
                        if (checkData.Length == 4)
                        {
                            if (checkData[0] == 1 && checkData[1] == 1 && checkData[2] == 1 && checkData[3] == 1)
                            {
                                m_activeA = A;
                                m_activeB = B;
                                m_ABSent = true;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Both the 12-byte header and the options must lie inside the bytes of the first read,
        /// otherwise InvalidDataException is thrown.
        /// </summary>
        private static int ReadOptionsLength(byte[] buffer, int bytesRead)
        {
            if (bytesRead < 12)
            {
                throw new InvalidDataException("Message header is incomplete");
            }
            int optionsLen = BitConverter.ToInt32(buffer, 8);
            if (optionsLen < 0 || optionsLen > bytesRead - 12)
            {
                throw new InvalidDataException("Message options length is out of range");
            }
            return optionsLen;
        }

        /// <summary>
        /// The next read size: the body length, at most 1,024,000 and at least 1.
        /// </summary>
        private static int NextReadSize(double length)
        {
            if (double.IsNaN(length) || length < 1)
            {
                return 1;
            }
            return (int)Math.Min(length, 1024 * 1000);
        }

        /// <summary>
        /// The layout with startHeader above 0 is [8-byte double startHeader][4-byte options
        /// length][Client_Send][data], otherwise [8-byte double data.Length][data].
        /// </summary>
        private byte[] CreateDataMessage(byte[] data, int startHeader)
        {
            int intheader = 8;
            if (startHeader > 0)
            {
                // The client handshake sent is never 0.
                m_ClientHandshake = m_tempRnd.Next(1073736821);
                if (m_ClientHandshake == 0)
                {
                    m_ClientHandshake = 1;
                }

                MemoryStream ms = new MemoryStream();
                Client_Send sendMsg = new Client_Send();
                sendMsg.Version = 1;
                sendMsg.ClientHandshake = m_ClientHandshake;
                // Stays 0 until a response has carried an options header that set m_Handshake.
                if (m_Handshake == 0)
                {
                    sendMsg.Handshake = 0;
                }
                else
                {
                    sendMsg.Handshake = m_Handshake + 2184;
                }
                // Length covers only the body, not the 12-byte header or the options.
                sendMsg.Length = data.Length;

                ProtoBuf.Serializer.Serialize<Client_Send>(ms, sendMsg);

                byte[] options = ms.ToArray();
                intheader = options.Length + 12;
                byte[] returndata = new byte[data.Length + intheader];
                // 1 as the leading double says an options header follows.
                Array.Copy(BitConverter.GetBytes((double)startHeader), returndata, 8);
                Array.Copy(BitConverter.GetBytes(options.Length), 0, returndata, 8, 4);
                Array.Copy(options, 0, returndata, 12, options.Length);
                Array.Copy(data, 0, returndata, intheader, data.Length);
                return returndata;
            }
            else
            {
                byte[] returndata = new byte[data.Length + intheader];
                //Message length as double, then the body
                Array.Copy(BitConverter.GetBytes((double)data.Length), returndata, 8);
                Array.Copy(data, 0, returndata, intheader, data.Length);
                return returndata;
            }
        }

        /// <summary>
        /// Uses the plain frame with empty A and B, so no handshake fields are sent.
        /// </summary>
        public byte[] SecureWelreZo(byte[] Value)
        {
            return SendData(Value, 0, "", "", false);
        }

        public byte[] SecureFENREVELProtobuf(byte[] Value, string A, string B, bool IsLDC)
        {
            return SendData(Value, 1, A, B, IsLDC);
        }

        /// <summary>
        /// Reflects the last response header: true after an options header, false after a plain one.
        /// </summary>
        public bool UseProtobuf()
        {
            return m_UseProtobuf;
        }

        public short FENREVELVersion()
        {
            return m_FENREVELVersion;
        }

        public string BaseInstanceID()
        {
            return m_BaseInstanceID;
        }
    }
}
