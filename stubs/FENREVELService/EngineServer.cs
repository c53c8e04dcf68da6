// A stand-in for the engine service: the server side of the TCP protocol that the library's
// OASTCP.OASTCPClient speaks. Loopback only, in memory.
//
// Frames (little-endian, as BitConverter writes them):
//   client -> [double 1.0][int32 n][Client_Send (n bytes)][body (Client_Send.Length bytes)]
//             or, legacy, [double bodyLength][BinaryFormatter object[]]
//   server -> [double 1.0][int32 n][Server_Send (n bytes)][body], written in one buffer, with the
//             engine's version in Server_Send; legacy replies too, or [double 0] for "nothing".
// Bodies of an options frame: [10] asks for the CheckAB challenge; [1,1,1,1]+32 bytes is its
// solution; anything else is a FENREVELPacket.
// At version >= 311 a connection is identified at CheckAB; below it, each request is identified by
// the UEP credentials it carries (field 2 of the request body). Requests of a connection that is
// not identified as a known user get {"Error", ...}, except the version queries (300, 317, 319) that
// clients send first, before their first CheckAB, and the runtime status (310) that the watch window's
// node clients send with no credentials below 311 and to Live Data Cloud nodes.
// A packet with LDCMode 1 is relayed to the Live Data Cloud node LDCHost, which the stand-in plays
// itself: one engine state of its own per hosting name that 27 lists (see Relayed).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using BeldaTo;
using ProtoBuf;

namespace FENREVELService
{
    internal sealed class EngineServer
    {
        private const string InvalidLogin = "Invalid user name or password";

        private static readonly Dictionary<int, Handler> s_Commands = new Dictionary<int, Handler>();
        private static readonly Dictionary<string, Func<LegacyRequest, object[]>> s_Legacy = new Dictionary<string, Func<LegacyRequest, object[]>>(StringComparer.Ordinal);

        private readonly int m_RequestedPort;
        private readonly Random m_Random = new Random();
        private readonly List<TcpClient> m_Open = new List<TcpClient>();
        private TcpListener m_Listener;
        private volatile bool m_Stopping;

        static EngineServer()
        {
            List<string> duplicates = new List<string>();
            foreach (MethodInfo m in typeof(EngineServer).Assembly.GetTypes()
                .SelectMany(t => t.GetMethods(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic)))
            {
                foreach (CommandAttribute c in m.GetCustomAttributes<CommandAttribute>())
                {
                    if (s_Commands.ContainsKey(c.Number))
                    {
                        duplicates.Add("command " + c.Number);
                        continue;
                    }
                    s_Commands[c.Number] = new Handler((Func<Request, byte[]>)m.CreateDelegate(typeof(Func<Request, byte[]>)), c.PackedReply);
                }
                foreach (LegacyAttribute l in m.GetCustomAttributes<LegacyAttribute>())
                {
                    if (s_Legacy.ContainsKey(l.Name))
                    {
                        duplicates.Add("legacy " + l.Name);
                        continue;
                    }
                    s_Legacy[l.Name] = (Func<LegacyRequest, object[]>)m.CreateDelegate(typeof(Func<LegacyRequest, object[]>));
                }
            }
            if (duplicates.Count > 0)
            {
                throw new InvalidOperationException("Engine stand-in: handlers registered twice: " + string.Join(", ", duplicates));
            }
        }

        /// <param name="port">Port on 127.0.0.1; 0 picks a free one (read Port after Start).</param>
        /// <param name="version">The version reported in every reply header and in the command 300 reply.</param>
        internal EngineServer(int port, int version)
        {
            m_RequestedPort = port;
            Version = version;
        }

        internal int Port { get; private set; }

        internal int Version { get; }

        internal EngineState State { get; } = new EngineState();

        /// <summary>The Live Data Cloud nodes played for relayed packets: hosting name -> its engine state, made empty at its first packet.</summary>
        private readonly Dictionary<string, EngineState> m_Nodes = new Dictionary<string, EngineState>(StringComparer.Ordinal);

        /// <summary>Sent with every CheckAB challenge; the key of packed requests and replies.</summary>
        internal string BaseInstanceID { get; } = Guid.NewGuid().ToString();

        internal void Start()
        {
            m_Listener = new TcpListener(IPAddress.Loopback, m_RequestedPort);
            m_Listener.Start();
            Port = ((IPEndPoint)m_Listener.LocalEndpoint).Port;
            Thread accept = new Thread(AcceptLoop) { IsBackground = true, Name = "Engine stand-in accept" };
            accept.Start();
        }

        internal void Stop()
        {
            m_Stopping = true;
            try { m_Listener?.Stop(); }
            catch (SocketException) { }
            lock (m_Open)
            {
                foreach (TcpClient c in m_Open)
                {
                    c.Close();
                }
                m_Open.Clear();
            }
        }

        private void AcceptLoop()
        {
            while (!m_Stopping)
            {
                TcpClient tcp;
                try
                {
                    tcp = m_Listener.AcceptTcpClient();
                }
                catch (Exception) when (m_Stopping)
                {
                    return;
                }
                catch (SocketException)
                {
                    continue;
                }
                lock (m_Open)
                {
                    m_Open.Add(tcp);
                }
                Thread t = new Thread(() => Serve(tcp)) { IsBackground = true, Name = "Engine stand-in client" };
                t.Start();
            }
        }

        /// <summary>Per-connection protocol state.</summary>
        private sealed class Connection
        {
            internal ClientInfo Client;
            internal short Offset;
            internal string Challenge;
            /// <summary>BaseInstanceID once a challenge has handed it to the client, "" before.</summary>
            internal string InstanceID = "";
            /// <summary>The latest CheckAB was refused: the next protobuf request drops the identity.</summary>
            internal bool Refused;
            /// <summary>Per Live Data Cloud node, the key of the credentials the last relayed request carried.</summary>
            internal readonly Dictionary<string, string> NodeKeys = new Dictionary<string, string>(StringComparer.Ordinal);
        }

        private void Serve(TcpClient tcp)
        {
            Connection conn = new Connection
            {
                Client = new ClientInfo(tcp.Client.RemoteEndPoint?.ToString() ?? ""),
            };
            lock (m_Random)
            {
                conn.Offset = (short)(4811 + m_Random.Next(1, 1000));
            }
            lock (State.Sync)
            {
                State.Clients.Add(conn.Client);
            }
            try
            {
                NetworkStream stream = tcp.GetStream();
                while (!m_Stopping)
                {
                    byte[] header = ReadExactly(stream, 8);
                    if (header == null)
                    {
                        return;
                    }
                    double first = BitConverter.ToDouble(header, 0);
                    byte[] reply;
                    if (first == 1.0)
                    {
                        int optionsLength = BitConverter.ToInt32(ReadExactly(stream, 4) ?? throw new EndOfStreamException(), 0);
                        Client_Send options = Serializer.Deserialize<Client_Send>(new MemoryStream(ReadExactly(stream, optionsLength) ?? throw new EndOfStreamException()));
                        byte[] body = ReadExactly(stream, options.Length) ?? throw new EndOfStreamException();
                        byte[] replyBody;
                        lock (State.Sync)
                        {
                            replyBody = HandleOptionsBody(conn, body);
                        }
                        reply = OptionsFrame(conn, replyBody);
                    }
                    else
                    {
                        byte[] body = ReadExactly(stream, (int)first) ?? throw new EndOfStreamException();
                        object[] result;
                        lock (State.Sync)
                        {
                            result = HandleLegacy(conn, body);
                        }
                        reply = result == null ? BitConverter.GetBytes(0.0) : OptionsFrame(conn, ClassByteConvert.ToByte(result));
                    }
                    stream.Write(reply, 0, reply.Length);
                }
            }
            catch (Exception)
            {
                // The client went away or sent a frame that cannot be read: drop the connection.
            }
            finally
            {
                lock (State.Sync)
                {
                    State.Clients.Remove(conn.Client);
                }
                lock (m_Open)
                {
                    m_Open.Remove(tcp);
                }
                tcp.Close();
            }
        }

        private static byte[] ReadExactly(NetworkStream stream, int count)
        {
            byte[] buffer = new byte[count];
            int got = 0;
            while (got < count)
            {
                int n = stream.Read(buffer, got, count - got);
                if (n == 0)
                {
                    if (got == 0)
                    {
                        return null;
                    }
                    throw new EndOfStreamException();
                }
                got += n;
            }
            return buffer;
        }

        /// <summary>[1.0][options length][Server_Send][body] in one buffer.</summary>
        private byte[] OptionsFrame(Connection conn, byte[] body)
        {
            Server_Send options = new Server_Send
            {
                Version = 1,
                FENREVELVersion = (short)Version,
                Offset = conn.Offset,
                Length = body.Length,
            };
            lock (m_Random)
            {
                options.Handshake = m_Random.Next(1, 1073736821);
            }
            byte[] optionBytes;
            using (MemoryStream ms = new MemoryStream())
            {
                Serializer.Serialize(ms, options);
                optionBytes = ms.ToArray();
            }
            byte[] frame = new byte[12 + optionBytes.Length + body.Length];
            Array.Copy(BitConverter.GetBytes(1.0), 0, frame, 0, 8);
            Array.Copy(BitConverter.GetBytes(optionBytes.Length), 0, frame, 8, 4);
            Array.Copy(optionBytes, 0, frame, 12, optionBytes.Length);
            Array.Copy(body, 0, frame, 12 + optionBytes.Length, body.Length);
            return frame;
        }

        private byte[] HandleOptionsBody(Connection conn, byte[] body)
        {
            if (body.Length == 1 && body[0] == 10)
            {
                return Challenge(conn);
            }
            if (body.Length == 36 && body[0] == 1 && body[1] == 1 && body[2] == 1 && body[3] == 1)
            {
                return Solution(conn, body.Skip(4).ToArray());
            }

            FENREVELPacket packet;
            try
            {
                packet = Serializer.Deserialize<FENREVELPacket>(new MemoryStream(body));
            }
            catch (Exception)
            {
                return Serialize(new[] { "Error", "The request is not a FENREVELPacket" });
            }
            return Dispatch(conn, packet);
        }

        /// <summary>CheckAB step 2: {P, BaseInstanceID}.</summary>
        private byte[] Challenge(Connection conn)
        {
            conn.Challenge = Guid.NewGuid().ToString("N");
            conn.InstanceID = BaseInstanceID;
            return Serialize(new[] { conn.Challenge, BaseInstanceID });
        }

        /// <summary>
        /// CheckAB step 4: the solution is ComputeAB(P, ComputeABAsString(user, encryptedPassword)) of
        /// one known login. Accepted: [1,1,1,1] and the connection is that user. Refused: [0,0,0,0],
        /// and the request that follows runs without an identity when it is a protobuf request. A
        /// legacy call is challenged with empty credentials (SecureWelreZo) and carries its own, so
        /// its refused challenge leaves a logged-in connection as it was.
        /// </summary>
        private byte[] Solution(Connection conn, byte[] solution)
        {
            string p = conn.Challenge;
            conn.Challenge = null;
            if (p != null)
            {
                foreach (KeyValuePair<string, string> login in State.LoginKeys())
                {
                    if (ABFunctions.ComputeAB(p, login.Value).SequenceEqual(solution))
                    {
                        conn.Client.User = login.Key;
                        conn.Client.Key = login.Value;
                        conn.Refused = false;
                        RecordLogIn(conn, login.Key);
                        return new byte[] { 1, 1, 1, 1 };
                    }
                }
            }
            RecordLogIn(conn, null);
            conn.Refused = true;
            return new byte[] { 0, 0, 0, 0 };
        }

        /// <summary>Records a log-in of the connection as user (none for the anonymous user), or its refusal for null, as a security system error.</summary>
        private void RecordLogIn(Connection conn, string user)
        {
            string address = conn.Client.Address.Split(':')[0];
            if (user == null)
            {
                State.AddSystemError("Security", "Log In", address, "Log in refused: " + InvalidLogin.ToLowerInvariant(), true);
            }
            else if (user != "")
            {
                State.AddSystemError("Security", "Log In", address, "User " + user + " logged in", false);
            }
        }

        private byte[] Dispatch(Connection conn, FENREVELPacket packet)
        {
            int number = packet.CommandNumber;
            Handler handler;
            if (!s_Commands.TryGetValue(number, out handler) && number >= 1000)
            {
                s_Commands.TryGetValue(number - 1000, out handler);
            }

            EngineState state;
            string user;
            string key;
            string instanceID;
            if (packet.LDCMode == 1)
            {
                state = Relayed(conn, packet, out user, out key);
                instanceID = key;
            }
            else
            {
                if (conn.Refused)
                {
                    conn.Refused = false;
                    conn.Client.User = conn.Client.Key = null;
                }
                state = State;
                user = conn.Client.User;
                key = conn.Client.Key;
                instanceID = conn.InstanceID;
                if (Version < 311)
                {
                    // Credentials travel in the request body (UEP, field 2) below 311. A request without
                    // them (an empty body: InRuntime, GetAssemblyVersion, ...) runs as the connection's
                    // last identified user, or as the anonymous user while no user has a password (the
                    // program's Users page adds a user, then sets its password); a wrong UEP is refused
                    // and clears the connection's identity. A log-in as another user and each refusal
                    // are recorded as at CheckAB.
                    bool anonymous = State.Users.Values.All(password => password == "");
                    if (ReadUEP(packet.DataAsBytes, out string uepUser, out string uepPassword))
                    {
                        bool known = State.IsKnownLogin(uepUser, uepPassword) || (anonymous && uepUser + uepPassword == "");
                        if (!known || uepUser != conn.Client.User)
                        {
                            RecordLogIn(conn, known ? uepUser : null);
                        }
                        conn.Client.User = user = known ? uepUser : null;
                        conn.Client.Key = key = known ? ABFunctions.ComputeABAsString(uepUser, uepPassword) : null;
                    }
                    else if (user == null && anonymous)
                    {
                        user = "";
                        key = ABFunctions.ComputeABAsString("", "");
                    }
                }
            }

            if (state == null || (user == null && number != 300 && number != 310 && number != 317 && number != 319))
            {
                string message = state == null ? "Live Data Cloud node " + packet.LDCHost + " is not hosted by this service" : InvalidLogin;
                // A relayed error is packed as its reply would be, with the key its request carried.
                return packet.LDCMode == 1 ? new Request(packet, null, State, "", key, Version, handler != null && handler.PackedReply, instanceID).Error(message)
                    : Serialize(new[] { "Error", message });
            }
            if (handler == null)
            {
                return Serialize(new[] { "Error", "Command " + number + " not supported by the stand-in" });
            }

            byte[] data = packet.DataAsBytes;
            if (number >= 1000)
            {
                try
                {
                    data = ABFunctions.ConfigUnPack(key, instanceID, data ?? new byte[0]);
                }
                catch (Exception)
                {
                    return Serialize(new[] { "Error", "Invalid security access." });
                }
            }

            Request request = new Request(packet, data, state, user ?? "", key ?? "", Version, handler.PackedReply, instanceID);
            try
            {
                return handler.Run(request);
            }
            catch (Exception e)
            {
                return request.Error("Command " + number + " failed in the stand-in: " + e.Message);
            }
        }

        /// <summary>
        /// A packet relayed to the Live Data Cloud node LDCHost: that node's engine state while 27
        /// lists it (hosting enabled), else null. The client skips CheckAB for relayed packets, so the
        /// node's user is found from the credentials in the request body (UEP, field 2: from 311
        /// UserName "" and EncryptedPassword = ComputeABAsString(user, encrypted password), below it
        /// the pair itself), or from those the connection's last relayed request to the node carried,
        /// or is the anonymous user while the node has none; null when the node has no such user. The
        /// key is that credentials' key string, with which packed requests and replies are keyed (as
        /// key and as instance ID). The connection's own identity is left as it is.
        /// </summary>
        private EngineState Relayed(Connection conn, FENREVELPacket packet, out string user, out string key)
        {
            string host = packet.LDCHost ?? "";
            if (ReadUEP(packet.DataAsBytes, out string uepUser, out string uepPassword))
            {
                conn.NodeKeys[host] = key = Version >= 311 ? uepPassword : ABFunctions.ComputeABAsString(uepUser, uepPassword);
            }
            else if (!conn.NodeKeys.TryGetValue(host, out key))
            {
                key = ABFunctions.ComputeABAsString("", "");
            }
            user = null;
            if (!DataRouteCommands.HostingNames(State, true).Contains(host))
            {
                return null;
            }
            if (!m_Nodes.TryGetValue(host, out EngineState node))
            {
                m_Nodes[host] = node = new EngineState();
            }
            string nodeKey = key;
            user = node.LoginKeys().Where(l => l.Value == nodeKey).Select(l => l.Key).FirstOrDefault();
            return node;
        }

        /// <summary>The program seals its U_EP with a base key of its own (U_EP.vb), the library with the one its U_EP holds.</summary>
        private const string ProgramUEPBaseKey = "PLACEHOLDER_BASE_KEY_32_CHARS_00";

        /// <summary>The U_EP credentials at field 2 of a request body, from the library or the program; false, with ("", ""), when there are none.</summary>
        private static bool ReadUEP(byte[] data, out string user, out string encryptedPassword)
        {
            user = "";
            encryptedPassword = "";
            if (data == null || data.Length == 0)
            {
                return false;
            }
            try
            {
                U_EP uep = Serializer.Deserialize<Ver_User_Pass>(new MemoryStream(data)).UEP;
                if (uep != null && uep.DataAsBytes != null)
                {
                    try
                    {
                        user = uep.UserName ?? "";
                        encryptedPassword = uep.EncryptedPassword ?? "";
                    }
                    catch (Exception)
                    {
                        User_EncryptedPassword pair = Serializer.Deserialize<User_EncryptedPassword>(new MemoryStream(UsersCSVWithEncryption.Unseal(uep.Seed, ProgramUEPBaseKey, uep.DataAsBytes)));
                        user = pair.Username ?? "";
                        encryptedPassword = pair.EncyprtedPassword ?? "";
                    }
                    return true;
                }
            }
            catch (Exception)
            {
                // Field 2 of this request is something else: no credentials.
            }
            return false;
        }

        /// <summary>
        /// Legacy call {1, "Name", args}; the dispatchers carry the inner name ({1, user, encPw,
        /// "Inner", ...} or GetWelreZoObject {1, "Inner"}). Relayed calls ({2, 1, host, ...}) are not
        /// served: null, which the client reads as "nothing".
        /// </summary>
        private object[] HandleLegacy(Connection conn, byte[] body)
        {
            conn.Refused = false;
            object[] call = ClassByteConvert.FromByte(body);
            if (call == null || call.Length < 3 || !(call[0] is int) || (int)call[0] != 1)
            {
                return null;
            }
            string name = Convert.ToString(call[1]);
            object[] args = call[2] as object[] ?? new object[0];
            string user = conn.Client.User ?? (State.IsKnownLogin("", "") ? "" : null);
            if (name == "SecureGetWelreZoObject" || name == "SecureSetWelreZoObject")
            {
                if (args.Length < 4)
                {
                    return new object[] { "Error", "Missing arguments" };
                }
                name = Convert.ToString(args[3]);
                user = State.IsKnownLogin(Convert.ToString(args[1]), Convert.ToString(args[2])) ? Convert.ToString(args[1]) : null;
            }
            else if (name == "GetWelreZoObject" && args.Length >= 2)
            {
                name = Convert.ToString(args[1]);
            }
            else if (name.StartsWith("Secure", StringComparison.Ordinal) && args.Length >= 3 && args[1] is string && args[2] is string)
            {
                user = State.IsKnownLogin((string)args[1], (string)args[2]) ? (string)args[1] : null;
            }
            if (user == null && name != "GetVersion" && name != "GetVersionInRuntimeAndLicenseString")
            {
                return new object[] { "Error", InvalidLogin };
            }
            if (!s_Legacy.TryGetValue(name, out Func<LegacyRequest, object[]> handler))
            {
                return new object[] { "Error", name + " not supported by the stand-in" };
            }
            try
            {
                return handler(new LegacyRequest(args, State, Version));
            }
            catch (Exception e)
            {
                return new object[] { "Error", name + " failed in the stand-in: " + e.Message };
            }
        }

        private static byte[] Serialize<T>(T value)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                Serializer.Serialize(ms, value);
                return ms.ToArray();
            }
        }

        private sealed class Handler
        {
            internal Handler(Func<Request, byte[]> run, bool packedReply)
            {
                Run = run;
                PackedReply = packedReply;
            }

            internal Func<Request, byte[]> Run { get; }
            internal bool PackedReply { get; }
        }

        /// <summary>Command 300: the version, the same number as in every reply header.</summary>
        [Command(300)]
        private static byte[] GetVersion(Request r)
        {
            return r.Reply(new Response_GetVersion_6
            {
                FENREVELVersion = (short)r.Version,
                IsNetCore = true,
                WinOS = RuntimeInformation.IsOSPlatform(OSPlatform.Windows),
                LinuxOS = RuntimeInformation.IsOSPlatform(OSPlatform.Linux),
                AssemblyVersion = AssemblyVersion,
                ProductVersion = AssemblyVersion,
                ProcessorType = RuntimeInformation.ProcessArchitecture.ToString().ToLowerInvariant(),
            });
        }

        /// <summary>Legacy GetVersion, the fallback of the library's version query: {version}.</summary>
        [Legacy("GetVersion")]
        private static object[] LegacyGetVersion(LegacyRequest r)
        {
            return new object[] { r.Version };
        }

        /// <summary>The stand-in's own assembly version, four parts.</summary>
        internal static string AssemblyVersion => typeof(EngineServer).Assembly.GetName().Version.ToString();
    }
}
