using System;
using FENREVELService;
using Xunit;

namespace BeldaTo.Tests
{
    /// <summary>
    /// One engine stand-in on a free loopback port, shared by the tests of the "Engine" collection
    /// (which run one after another). Tests that must not share state start their own with Start.
    /// </summary>
    public sealed class EngineFixture : IDisposable
    {
        public EngineFixture()
        {
            Server = Start();
        }

        internal EngineServer Server { get; }

        /// <summary>"localhost:PORT" of the shared stand-in.</summary>
        public string Node => "localhost:" + Server.Port;

        /// <summary>Starts a stand-in of its own on a free loopback port; the caller stops it.</summary>
        internal static EngineServer Start(int version = 311)
        {
            EngineServer server = new EngineServer(0, version);
            server.Start();
            return server;
        }

        public void Dispose()
        {
            Server.Stop();
        }
    }

    [CollectionDefinition("Engine")]
    public class EngineCollection : ICollectionFixture<EngineFixture>
    {
    }
}
