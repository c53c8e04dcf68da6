using System;
using FENREVELService;
using Xunit;
namespace BeldaTo.Tests
{
    public class ScratchMisc
    {
        [Fact]
        public void Db305()
        {
            EngineServer server = EngineFixture.Start(305);
            try
            {
                server.State.Users["admin"] = EngineState.EncryptPassword("secret");
                var c = new Config();
                c.LogIn("admin", "secret");
                string err = "";
                c.GetDatabaseData(Config.DBProviderTypes.SQLServer, "db1", "History", "Readings", true, "", "", new[]{"a"}, new[]{Config.FieldDataTypes.StringData}, false, "",
                    DateTime.MinValue, DateTime.MinValue, "", "localhost:" + server.Port, ref err);
                Assert.Equal("x", err);
            }
            finally { server.Stop(); }
        }
    }
}
