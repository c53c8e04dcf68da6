using FENREVELService;
using Xunit;

namespace BeldaTo.Tests
{
    // Security groups and users, on an engine of its own: once a user is defined the anonymous
    // log-in is refused, so this must not share an engine with other tests.
    public class SecurityTests
    {
        [Fact]
        public void SecurityGroupsAndUsersByCsvImportAndUserLogIn()
        {
            EngineServer server = EngineFixture.Start();
            try
            {
                string node = "localhost:" + server.Port, error = "";
                Config admin = new Config();
                Assert.NotEqual("", admin.SecurityCSVImport(new[] { "Name,Description", "Operators,Shift staff" }, node, ref error));
                Assert.Equal(new[] { "Operators" }, admin.GetSecurityGroupNames(node, ref error));
                string[] groups = admin.SecurityCSVExport(node, ref error);
                Assert.Equal(admin.SecurityCSVHeaderString(node), groups[0]);
                Assert.Equal(1, admin.RemoveSecurityGroup("Operators", node, ref error));
                Assert.Empty(admin.GetSecurityGroupNames(node, ref error));
                Assert.NotEqual("", admin.SecurityCSVImport(groups, node, ref error));
                Assert.Equal(new[] { "Operators" }, admin.GetSecurityGroupNames(node, ref error));

                // A user of a group that does not exist is refused.
                Assert.Equal("", admin.SecurityUsersCSVImport(new[] { "Name,Password,Group", "op1,pw1,NoSuchGroup" }, node, ref error));
                Assert.Equal("Line 2: security group NoSuchGroup does not exist", error);
                Assert.NotEqual("", admin.SecurityUsersCSVImport(new[] { "Name,Password,Group", "op1,pw1,Operators" }, node, ref error));
                Assert.Equal(new[] { "op1" }, admin.GetSecurityUserNames(node, ref error));

                // Export, remove, import the export: the user logs in with the same password.
                string[] users = admin.SecurityUsersCSVExport(node, ref error);
                Assert.Equal(admin.SecurityUsersCSVHeaderString(node), users[0]);
                Assert.Equal(1, admin.RemoveSecurityUser("op1", node, ref error));
                Assert.Equal(0, admin.RemoveSecurityUser("op1", node, ref error));
                Assert.NotEqual("", admin.SecurityUsersCSVImport(users, node, ref error));

                Config user = new Config();
                user.LogIn("op1", "pw1");
                Assert.Equal(new[] { "op1" }, user.GetSecurityUserNames(node, ref error));
                Assert.Equal("Success", error);
            }
            finally
            {
                server.Stop();
            }
        }

        /// <summary>Below 311 the users export reply is not packed, and is read all the same.</summary>
        [Fact]
        public void SecurityUsersCsvExportBelow311()
        {
            EngineServer server = EngineFixture.Start(305);
            try
            {
                string node = "localhost:" + server.Port, error = "";
                Config admin = new Config();
                Assert.NotEqual("", admin.SecurityUsersCSVImport(new[] { "Name,Password", "op1,pw1" }, node, ref error));
                admin.LogIn("op1", "pw1");
                string[] users = admin.SecurityUsersCSVExport(node, ref error);
                Assert.Equal("Success", error);
                Assert.StartsWith("op1,", users[1]);
            }
            finally
            {
                server.Stop();
            }
        }
    }
}
