// A stand-in for the engine service: what a handler gets for one request, and the attributes that
// register handlers.
//
// Handlers are static methods anywhere in this assembly, found by reflection:
//   [Command(n)] static byte[] Name(Request r)                     - protobuf command n (and n+1000, unpacked)
//   [Command(n, PackedReply = true)]                               - the library ConfigUnPacks the reply at >= 311
//   [Legacy("Name")] static object[] Name(LegacyRequest r)         - legacy object-array call
// Every request runs under EngineState.Sync, one at a time, so handlers need no locks of their own.
using System;
using System.IO;
using System.Linq;
using BeldaTo;
using ProtoBuf;

namespace FENREVELService
{
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    internal sealed class CommandAttribute : Attribute
    {
        internal CommandAttribute(int number)
        {
            Number = number;
        }

        internal int Number { get; }

        /// <summary>The reply is ConfigPack'ed at version 311 and later ([P] in the protocol survey).</summary>
        public bool PackedReply { get; set; }
    }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    internal sealed class LegacyAttribute : Attribute
    {
        internal LegacyAttribute(string name)
        {
            Name = name;
        }

        /// <summary>The method name, or the inner name for the Secure(Get|Set)WelreZoObject and GetWelreZoObject dispatchers.</summary>
        internal string Name { get; }
    }

    /// <summary>One protobuf request, already checked and unpacked by the core.</summary>
    internal sealed class Request
    {
        private readonly string m_Key;
        private readonly string m_InstanceID;

        internal Request(FENREVELPacket packet, byte[] data, EngineState state, string user, string key,
            int version, bool packedReply, string instanceID)
        {
            Packet = packet;
            Data = data ?? new byte[0];
            State = state;
            User = user;
            m_Key = key;
            Version = version;
            PackedReply = packedReply;
            m_InstanceID = instanceID;
        }

        internal FENREVELPacket Packet { get; }

        /// <summary>DataAsBytes, already ConfigUnPack'ed for a command sent as N+1000.</summary>
        internal byte[] Data { get; }

        internal EngineState State { get; }

        /// <summary>The user identified at CheckAB (from UEP below 311); "" is the anonymous user.</summary>
        internal string User { get; }

        internal int Version { get; }

        internal bool PackedReply { get; }

        internal T Read<T>()
        {
            return Serializer.Deserialize<T>(new MemoryStream(Data));
        }

        /// <summary>Serialises the reply, packed the way the library unpacks it when the command is PackedReply and the version is 311 or later.</summary>
        internal byte[] Reply<T>(T value)
        {
            byte[] bytes;
            using (MemoryStream ms = new MemoryStream())
            {
                Serializer.Serialize(ms, value);
                bytes = ms.ToArray();
            }
            if (PackedReply && Version >= 311)
            {
                bytes = ABFunctions.ConfigPack(m_Key, m_InstanceID, bytes);
            }
            return bytes;
        }

        /// <summary>{"Error", message}, the shape callers read.</summary>
        internal byte[] Error(string message)
        {
            return Reply(new[] { "Error", message });
        }

        /// <summary>{"Success", rest...}.</summary>
        internal byte[] Ok(params string[] rest)
        {
            return Reply(new[] { "Success" }.Concat(rest).ToArray());
        }
    }

    /// <summary>One legacy object-array call.</summary>
    internal sealed class LegacyRequest
    {
        internal LegacyRequest(object[] args, EngineState state, int version)
        {
            Args = args ?? new object[0];
            State = state;
            Version = version;
        }

        /// <summary>The object[] of arguments as sent (for the dispatchers: {1, user, encryptedPassword, innerName, ...}).</summary>
        internal object[] Args { get; }

        internal EngineState State { get; }

        internal int Version { get; }
    }
}
