/*
 * Drives Config calls against an EngineServer to check log-in handling at versions 311 and 310,
 * service info and the system-error log, the licence info of an unlicensed engine, runtime start
 * and stop, and buffering status. Tests that add users or need an untouched engine start a server
 * of their own with EngineFixture.Start and stop it in finally. The others share the fixture's
 * engine through the "Engine" collection and reach it by m_Engine.Node. Each call reports through
 * its ref error string, which reads "Success" after a call that worked.
 */
using System;
using FENREVELService;
using Xunit;

namespace BeldaTo.Tests
{
    /// <summary>Logging in, service info and diagnostics, licence info, runtime and buffering status, through BeldaTo.Config against the engine stand-in.</summary>
    [Collection("Engine")]
    public class ServiceInfoTests
    {
        /// <summary>
        /// Engine shared by the tests of the "Engine" collection, so what one test leaves there can
        /// be seen by the others, such as the Security system error raised in
        /// ServiceInfoAndDiagnostics.
        /// </summary>
        private readonly EngineFixture m_Engine;

        public ServiceInfoTests(EngineFixture engine)
        {
            m_Engine = engine;
        }

        [Fact]
        public void LogInIsCheckedAtCheckABAndAWrongPasswordIsRefused()
        {
            EngineServer server = EngineFixture.Start();
            try
            {
                // Once a user exists, anonymous callers are refused, so this test runs on a server
                // of its own. The user is stored with the encrypted form of its password.
                server.State.Users["admin"] = EngineState.EncryptPassword("secret");
                string node = "localhost:" + server.Port;
                Config config = new Config();
                string error = "";

                config.LogIn("admin", "wrong");
                // GetVersion still answers with a wrong password. The refusal shows only on the
                // calls after it, with one message for a status read and another for a command.
                Assert.Equal(311, config.GetVersion(node));
                config.GetSystemStatus(node, ref error);
                Assert.Equal("Invalid security access.", error);
                config.StartRuntime(node, ref error);
                Assert.Equal("Invalid user name or password", error);
                // The refused StartRuntime leaves the engine out of runtime.
                Assert.False(server.State.InRuntime);

                config.LogIn("admin", "secret");
                Assert.Contains("Version: 311", config.GetSystemStatus(node, ref error));
                Assert.Equal("Success", error);

                // After LogOff the calls fail as with a wrong password, not as anonymous, because
                // a user is defined. AddTag returns 0 and creates no tag.
                config.LogOff();
                config.GetSystemStatus(node, ref error);
                Assert.Equal("Invalid security access.", error);
                Assert.Equal(0, config.AddTag("Flow", "", node, ref error));
                Assert.Equal("Invalid user name or password", error);
                Assert.Empty(server.State.Tags);

                config.LogIn("admin", "secret");
                Assert.Equal(1, config.AddTag("Flow", "", node, ref error));
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void BelowVersion311TheCredentialsTravelInTheRequest()
        {
            EngineServer server = EngineFixture.Start(310);
            try
            {
                server.State.Users["admin"] = EngineState.EncryptPassword("secret");
                string node = "localhost:" + server.Port;
                Config config = new Config();
                string error = "";

                // At 310 the credentials go with each request, so the change to a wrong password
                // takes effect on the very next call.
                config.LogIn("admin", "secret");
                Assert.Contains("Version: 310", config.GetSystemStatus(node, ref error));
                Assert.Equal("Success", error);

                config.LogIn("admin", "wrong");
                config.StartRuntime(node, ref error);
                Assert.Equal("Invalid user name or password", error);
                Assert.False(server.State.InRuntime);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void ServiceInfoAndDiagnostics()
        {
            string node = m_Engine.Node;
            Config config = new Config();
            string error = "";

            Assert.Equal(EngineServer.AssemblyVersion, config.GetAssemblyVersion(node, ref error));
            Assert.Contains("Version: 311", config.GetSystemStatus(node, ref error));
            // The shared engine defines no user, so this client is listed as Anonymous with its
            // address and port.
            Assert.Contains(config.GetClientUsers(node, ref error), u => u.StartsWith("Anonymous@127.0.0.1:"));
            Assert.Empty(config.GetLiveDataCloudNodesConnected(node, ref error));
            Assert.Equal("Success", error);

            // A log in the engine does not know is refused and shows as a system error.
            Config intruder = new Config();
            intruder.LogIn("intruder", "guess");
            // The return value is ignored. The call is made only so that the unknown log-in is
            // recorded as a Security system error.
            intruder.GetVersion(node);
            bool[] inError = null;
            // Empty filters list every error type, with inError filled so that each entry matches
            // the type at the same index.
            string[] types = config.GetSystemErrors("", "", "", ref inError, node, ref error);
            Assert.True(inError[Array.IndexOf(types, "Security")]);
            // Filtering by type, subtype "Log In" and the address narrows the list to the refused
            // log-in message.
            string[] messages = config.GetSystemErrors("Security", "Log In", "127.0.0.1", ref inError, node, ref error);
            Assert.EndsWith("Log in refused: invalid user name or password", messages[0]);
            Assert.True(inError[0]);
            Assert.Equal("Success", error);
        }

        [Fact]
        public void SystemErrorsOfAFreshEngineAreNone()
        {
            // A server of its own is used because the shared engine may already hold the Security
            // error from ServiceInfoAndDiagnostics.
            EngineServer server = EngineFixture.Start();
            try
            {
                bool[] inError = null;
                string error = "";
                Assert.Empty(new Config().GetSystemErrors("", "", "", ref inError, "localhost:" + server.Port, ref error));
                Assert.Equal("Success", error);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void LicenceInfoOfAnUnlicensedEngine()
        {
            // A server of its own makes the used-tag count exactly the two tags added here.
            EngineServer server = EngineFixture.Start();
            try
            {
                string node = "localhost:" + server.Port;
                Config config = new Config();
                string error = "";

                config.AddTag("Flow", "", node, ref error);
                config.AddTag("Level", "", node, ref error);
                Assert.Equal(2, config.GetNumberOfTagsUsed(node, ref error));
                Assert.Equal(0, config.GetNumberOfTagsAllowed(node, ref error));
                Assert.Equal("Unlicensed", config.GetLicenseString(node));
                Assert.Equal(0, config.GetFullyLicensed(node));
                Assert.Equal("00/00/0000", config.GetMaintenanceExpiration(node, ref error));
                // The OEM code is stored by the engine and read back unchanged.
                config.SetOEMCode("OEM-42", node, ref error);
                Assert.Equal("OEM-42", config.GetOEMCode(node, ref error));
                Assert.Equal("Success", error);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void RuntimeStartsAndStops()
        {
            string node = m_Engine.Node;
            Config config = new Config();
            string error = "";

            // Runtime is stopped again at the end, which returns the shared engine to a stopped
            // state.
            config.StartRuntime(node, ref error);
            Assert.Equal("Success", error);
            Assert.Equal(1, config.InRuntime(node));
            Assert.True(config.Started(node, ref error));
            Assert.False(config.Stopped(node, ref error));

            config.StopRuntime(node, ref error);
            Assert.Equal("Success", error);
            Assert.Equal(0, config.InRuntime(node));
            Assert.False(config.Started(node, ref error));
            Assert.True(config.Stopped(node, ref error));
        }

        [Fact]
        public void BufferingStatusOfAnEngineThatBuffersNothing()
        {
            string node = m_Engine.Node;
            Config config = new Config();
            string error = "";
            // Ok checks error after the call that set it, because C# evaluates the argument, that
            // is the call writing error through ref, before Ok's body runs. It then passes the
            // value through to the outer assertion.
            T Ok<T>(T value)
            {
                Assert.Equal("Success", error);
                return value;
            }

            Assert.False(Ok(config.DataBufferingIsActive(node, ref error, "")));
            Assert.Equal(DateTime.MinValue, Ok(config.InitialBufferTime(node, ref error, "")));
            Assert.Equal(DateTime.MinValue, Ok(config.LastBufferTime(node, ref error, "")));
            Assert.Equal(0, Ok(config.DataBufferingSeconds(node, ref error, "")));
            Assert.False(Ok(config.AlarmBufferingIsActive(node, ref error, "")));
            Assert.Equal(DateTime.MinValue, Ok(config.InitialAlarmBufferTime(node, ref error, "")));
            Assert.Equal(DateTime.MinValue, Ok(config.LastAlarmBufferTime(node, ref error, "")));
            Assert.Equal(0, Ok(config.AlarmBufferingSeconds(node, ref error, "")));
        }
    }
}
