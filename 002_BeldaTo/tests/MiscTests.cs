/*
 * Drives the public Config methods for access checks, engine options, runtime alarms, OPC DA, OPC
 * UA and AB browsing, AB tag import, host folder listing, custom objects, database queries and the
 * version list against an EngineServer reached as "localhost:PORT". Tests that add users, tags or
 * global rows, need an empty engine, or need an older engine version start a private server and
 * stop it in finally. The rest use the shared fixture server, so whatever they set stays there for
 * later tests of the collection. Each test gets its own temporary folder, created in the
 * constructor and deleted with its contents in Dispose.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using FENREVELService;
using Microsoft.Data.Sqlite;
using Xunit;

namespace BeldaTo.Tests
{
    /// <summary>Access checks, options, runtime alarms, host browsing, files, custom objects, database query, versions.</summary>
    [Collection("Engine")]
    public class MiscTests : IDisposable
    {
        /// <summary>
        /// OPC DA server name the engine lists; expected full item ids below are this name, a dot,
        /// then the branch path.
        /// </summary>
        private const string Server = "StandIn.Simulator.1";
        private readonly EngineFixture Fixture;
        private readonly string Node;
        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets a folder of its own; the
        /// GUID keeps folder names from colliding.
        /// </summary>
        private readonly string TempDir = Path.Combine(Path.GetTempPath(), "BeldaToMiscTests-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// The fixture comes through the "Engine" collection, so its server and state are the same
        /// objects for every test here and in SectionTests.
        /// </summary>
        public MiscTests(EngineFixture fixture)
        {
            Fixture = fixture;
            Node = fixture.Node;
            Directory.CreateDirectory(TempDir);
        }

        public void Dispose()
        {
            // The recursive delete removes everything the tests wrote; it throws if a file is
            // still held open, which is why the SQLite test clears its connection pools.
            Directory.Delete(TempDir, true);
        }

        [Fact]
        public void TagAccessIsGrantedToKnownUsersOnlyAndTokensAreIssued()
        {
            // A private server, because this test adds a user and a security group that would
            // otherwise stay in the shared engine.
            EngineServer server = EngineFixture.Start();
            try
            {
                // The user table maps a name to the stored form EncryptPassword produces, which is
                // what the engine compares a log-in password against.
                server.State.Users["admin"] = EngineState.EncryptPassword("secret");
                string node = "localhost:" + server.Port;
                var c = new Config();
                // The credentials given to LogIn go with this Config's later calls; the refused
                // case at the end shows the engine judges them and not only the user and password
                // arguments.
                c.LogIn("admin", "secret");
                string[] tags = { "Pump.Flow", "Pump.Level" };
                // Both checks return the subset of the given tags the user may access; admin gets
                // all of them, in the order passed.
                Assert.Equal(tags, c.CheckTagAccessRead("admin", "secret", tags, node));
                Assert.Equal(tags, c.CheckTagAccessWrite("admin", "secret", tags, node));

                // A user whose security group allows no writes may read only.
                string err = "";
                // Each import takes the header line first, then one row per item: a group Viewers
                // with writes off, then user viewer with password pw placed in it.
                c.SecurityCSVImport(new[] { "Name,AllowWrite", "Viewers,False" }, node, ref err);
                c.SecurityUsersCSVImport(new[] { "Name,Password,Group", "viewer,pw,Viewers" }, node, ref err);
                Assert.Equal(tags, c.CheckTagAccessRead("viewer", "pw", tags, node));
                // A permission refusal is not an error: the write list is empty but err is
                // Success, unlike the bad-credential cases below, which set a message naming the
                // user.
                Assert.Empty(c.CheckTagAccessWrite("viewer", "pw", tags, node, ref err));
                Assert.Equal("Success", err);

                Assert.Empty(c.CheckTagAccessWrite("admin", "wrong", tags, node, ref err));
                Assert.Equal("Invalid user name or password for admin", err);
                Assert.Empty(c.CheckTagAccessRead("guest", "", tags, node, ref err));
                Assert.Equal("Invalid user name or password for guest", err);

                string token = c.GetToken("admin", "secret", node);
                // A token is 32 characters and each request issues a new one, so two calls with
                // the same credentials give different tokens.
                Assert.Equal(32, token.Length);
                Assert.NotEqual(token, c.GetToken("admin", "secret", node));

                // A log-in the engine refuses gets no token, and the engine's error.
                var refused = new Config();
                refused.LogIn("admin", "wrong");
                // The user and password arguments are right, yet no token comes back, because this
                // Config's log-in is wrong; the message carries no user name.
                Assert.Equal("", refused.GetToken("admin", "secret", node, ref err));
                Assert.Equal("Invalid user name or password", err);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void OptionsAreSetReadImportedSavedAndLoaded()
        {
            var c = new Config();
            string err = "";
            // SetOption answers with a result string; GetOption returns the value in its own type,
            // here a double, so 2.5 compares exactly.
            Assert.Equal("Success", c.SetOption("DefaultPollRate", 2.5, Node));
            Assert.Equal(2.5, c.GetOption("DefaultPollRate", Node));
            // SetOptions pairs the name and value arrays by index.
            Assert.Equal("Success", c.SetOptions(new[] { "MaxClientConnections", "DataBufferingEnabled" }, new object[] { 7, true }, Node));
            // With false, GetOptions returns two arrays, names at [0] and values at [1], aligned
            // by index, so a value is found through the index of its name.
            object[] options = c.GetOptions(false, Node);
            string[] names = (string[])options[0];
            object[] values = (object[])options[1];
            Assert.Equal(7, values[Array.IndexOf(names, "MaxClientConnections")]);
            Assert.Equal(true, values[Array.IndexOf(names, "DataBufferingEnabled")]);

            // With true it returns the CSV form: a header string and a value string, taken while
            // DefaultPollRate is 2.5 and fed back later as two import lines.
            object[] csv = c.GetOptions(true, Node);
            string optionsFile = Fixture.Server.State.OptionsFile;
            // SaveOptions and LoadOptions use the engine's OptionsFile, so it is pointed into
            // TempDir to keep the shared server's own file untouched, and put back in finally.
            Fixture.Server.State.OptionsFile = Path.Combine(TempDir, "Options.json");
            try
            {
                c.SaveOptions(Node, ref err);
                Assert.Equal("Success", err);
                // Saved at 2.5, set to 9, then the earlier CSV imported: reading 2.5 shows the
                // import overwrites the current value.
                Assert.Equal("Success", c.SetOption("DefaultPollRate", 9.0, Node));
                Assert.Equal("Success", c.OptionsCSVImport(new[] { (string)csv[0], (string)csv[1] }, Node));
                Assert.Equal(2.5, c.GetOption("DefaultPollRate", Node));
                // Set to 9 again and the saved file loaded: 2.5 returns, so the file holds the
                // values as they were at save time.
                Assert.Equal("Success", c.SetOption("DefaultPollRate", 9.0, Node));
                c.LoadOptions(Node, ref err);
                Assert.Equal("Success", err);
                Assert.Equal(2.5, c.GetOption("DefaultPollRate", Node));
            }
            finally
            {
                Fixture.Server.State.OptionsFile = optionsFile;
            }

            // A blank option name gives null and a message instead of a value.
            Assert.Null(c.GetOption("", Node, ref err));
            Assert.Equal("Option name was blank", err);
            // For an unknown option SetOption returns the error text itself.
            Assert.Equal("Option NoSuchOption does not exist", c.SetOption("NoSuchOption", 1, Node, ref err));
            // A value that cannot be read as the option's type is refused with a message naming
            // the option and echoing the raw text.
            Assert.Equal("Invalid value for option MaxClientConnections: many", c.OptionsCSVImport(new[] { "MaxClientConnections", "many" }, Node, ref err));
        }

        [Fact]
        public void AddedAlarmsAreListedUpdatedAndGrouped()
        {
            var c = new Config();
            string err = "";
            DateTime now = DateTime.Now;
            // AddAlarms takes parallel arrays, one entry per alarm; this call adds A1 and A2.
            c.AddAlarms(new[] { "A1", "A2" }, new[] { "High", "Digital" }, new[] { "Boiler", "Line1" }, new[] { 1, 2 },
                new[] { "Temperature high", "Conveyor stopped" }, new[] { true, true }, new[] { 101.5, 1.0 }, new[] { now, now },
                new[] { 0, 0 }, new[] { false, true }, new[] { false, false }, Node, ref err, "");
            Assert.Equal("Success", err);
            // Calling again with the existing name A1 replaces its row instead of adding one, so
            // three rows come back: the header and two alarms.
            c.AddAlarms(new[] { "A1" }, new[] { "High" }, new[] { "Boiler" }, new[] { 1 }, new[] { "Temperature high" }, new[] { false },
                new[] { 80.0 }, new[] { now }, new[] { 0 }, new[] { false }, new[] { false }, Node, ref err, "");

            object[] rows = c.GetAllAlarms(Node, ref err);
            Assert.Equal(3, rows.Length);
            // Row 0 is the 23-column header; the alarm rows follow it.
            Assert.Equal(23, ((object[])rows[0]).Length);
            object[] a1 = (object[])rows[1], a2 = (object[])rows[2];
            // A1 carries the second call's values: the sixth and tenth argument arrays land at
            // indexes 5 and 6, both false now, and the seventh at index 9, 80.0 in place of 101.5.
            Assert.Equal(new object[] { "A1", "High", "Boiler", 1, "Temperature high", false, false }, a1[..7]);
            Assert.Equal(80.0, a1[9]);
            // A2 keeps its first-call true flags at those same indexes.
            Assert.Equal(new object[] { "A2", true, true }, new[] { a2[0], a2[5], a2[6] });
            // Boiler was given twice but is listed once.
            Assert.Equal(new[] { "Boiler", "Line1" }, c.GetAllAlarmGroups(Node));
        }

        [Fact]
        public void GetAllAlarmsBeforeAnyAlarmGivesTheHeaderOnly()
        {
            // A fresh server, because the shared one may already hold alarms added by another
            // test.
            EngineServer server = EngineFixture.Start();
            try
            {
                string err = "";
                object[] rows = new Config().GetAllAlarms("localhost:" + server.Port, ref err);
                // With no alarms the result is not empty: it still holds the one 23-column header
                // row.
                Assert.Equal(23, ((object[])Assert.Single(rows)).Length);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void OpcDaBrowsingWalksTheStandInNamespace()
        {
            var c = new Config();
            string err = "";
            // DA servers and alarm-event servers come from separate lists.
            Assert.Equal(new[] { Server }, c.GetListOfOPCServers(Node));
            Assert.Equal(new[] { "StandIn.AlarmsEvents.1" }, c.GetListOfAEOPCServers(Node));
            // An empty branch path browses the root.
            Assert.Equal(new[] { "Machine1", "Machine2" }, c.GetOPCBranches(Server, "", Node));
            // The display-name form alternates, for each branch, its name and its dotted path.
            Assert.Equal(new[] { "Motors", "Machine1.Motors" }, c.GetOPCBranchesWithDisplayNames(Server, "Machine1", Node));
            // Items alternate short name and full item id; only this branch's own items appear,
            // not those under Motors.
            Assert.Equal(new[] { "Pressure", Server + ".Machine1.Pressure", "Temperature", Server + ".Machine1.Temperature" }, c.GetOPCItems(Server, "Machine1", Node));
            // The All form also walks sub-branches, so the Motors items appear, and it returns
            // only full ids.
            Assert.Equal(new[] { Server + ".Machine1.Motors.Running", Server + ".Machine1.Motors.Speed", Server + ".Machine1.Pressure", Server + ".Machine1.Temperature" },
                c.GetOPCItemsAll(Server, "Machine1", Node));
            // The item is written as server, backslash, item. Of the five flags, the two passed
            // false sit at index 1 and 4, and those slots come back null here.
            Assert.Equal(new object[] { 0, null, "Machine 1 temperature", "degC", null, "" },
                c.GetOPCItemProperties(Server + "\\Machine1.Temperature", true, false, true, true, false, Node));

            // Failures return an empty array and put the reason in err.
            Assert.Empty(c.GetOPCBranches("NoSuchServer", "", Node, ref err));
            Assert.Equal("OPC server NoSuchServer not found", err);
            Assert.Empty(c.GetOPCItemsAll("", "", Node, ref err));
            Assert.Equal("OPC Server was not specified", err);
            // Without the backslash separator the item is refused with the expected syntax in the
            // message.
            c.GetOPCItemProperties("Machine1.Temperature", true, true, true, true, true, Node, ref err, "");
            Assert.Equal("Invalid OPCItem, syntax is OPCServer\\OPCItem", err);
        }

        [Fact]
        public void OpcUaAndAbBrowsingAnswerFromTheStandInNamespace()
        {
            var c = new Config();
            string err = "";
            // An empty node id browses the root; result [0] holds the branches as a names array
            // and a node-id array.
            object[] root = c.OPCUABrowse("opc.tcp://localhost:4840", "", "", false, false, false, false, "", "", "", true, Node);
            Assert.Equal(new[] { "Machine1", "Machine2" }, ((object[])root[0])[0]);
            Assert.Equal(new[] { "ns=2;s=Machine1", "ns=2;s=Machine2" }, ((object[])root[0])[1]);
            object[] machine1 = c.OPCUABrowse("opc.tcp://localhost:4840", "", "ns=2;s=Machine1", false, false, false, false, "", "", "", true, Node);
            Assert.Equal(new[] { "Motors" }, ((object[])machine1[0])[0]);
            // Result [1] holds the variables as parallel arrays: [0] names, [1] node ids, [4] data
            // type names.
            object[] variables = (object[])machine1[1];
            Assert.Equal(new[] { "Pressure", "Temperature" }, variables[0]);
            Assert.Equal(new[] { "ns=2;s=Machine1.Pressure", "ns=2;s=Machine1.Temperature" }, variables[1]);
            Assert.Equal(new[] { "Double Float", "Double Float" }, variables[4]);
            // An http URL is refused with an empty array and a message carrying the URL; the
            // opc.tcp URLs above are answered.
            Assert.Empty(c.OPCUABrowse("http://localhost", "", "", false, false, false, false, "", "", "", true, Node, ref err));
            Assert.Equal("Invalid OPC UA server URL http://localhost", err);

            Assert.Equal(new[] { "Conveyor", "MainProgram" }, c.GetABPrograms("PLC1", Node));
            object[] tags = c.GetABTags("PLC1", "MainProgram", Node);
            // Each tag entry holds the program-scoped address, the data type, then the short name.
            Assert.Equal(new[] { "Program:MainProgram.Motor1Speed", "REAL", "Motor1Speed" }, tags[0]);
            Assert.Empty(c.GetABTags("PLC1", "NoProgram", Node, ref err));
            Assert.Equal("Program NoProgram not found in the controller", err);
            // A blank driver interface name is refused with its own message.
            Assert.Empty(c.GetABPrograms("", Node, ref err));
            Assert.Equal("Driver Interface is not specified.", err);
        }

        [Fact]
        public void ImportABTagsAddsTheExportedVariablesToTheTagTree()
        {
            string file = Path.Combine(TempDir, "plc.csv");
            // A CSV with a TYPE,SCOPE,NAME header: a controller tag whose quoted description holds
            // a comma, a tag of type MyType, and a tag scoped to MainProgram.
            File.WriteAllLines(file, new[]
            {
                "TYPE,SCOPE,NAME,DESCRIPTION,DATATYPE,SPECIFIER,ATTRIBUTES",
                "TAG,,LineSpeed,\"Line speed, m/s\",\"REAL\",,",
                "TAG,,Recipe,,\"MyType\",,",
                "TAG,MainProgram,Motor1Run,,\"BOOL\",,",
            });
            // A private server, since the import adds tags to the engine's tag tree.
            EngineServer server = EngineFixture.Start();
            try
            {
                string node = "localhost:" + server.Port;
                var c = new Config();
                string err = "";
                c.ImportABTags(file, "AB", 0.5, Config.LogixType.Logix5000, "PLC1", node, ref err, "");
                Assert.Equal("Success", err);
                // Only LineSpeed and Motor1Run arrive: the MyType tag is left out, the
                // program-scoped tag gets its program as a folder, and the quoted comma did not
                // split its row.
                Assert.Equal(new[] { "AB.LineSpeed", "AB.MainProgram.Motor1Run" }, c.GetAllTagNames("AB", node));
                // The program-scoped tag's AB address carries the Program: prefix, and its BOOL
                // type reads back as Boolean.
                Assert.Equal("Program:MainProgram.Motor1Run", c.GetTag_Parameter_Value("Value", "ABAddress", "Motor1Run", "AB.MainProgram", node));
                Assert.Equal("Boolean", c.GetTag_Parameter_Value("Value", "DataType", "Motor1Run", "AB.MainProgram", node));

                // An empty path and a file that does not exist each set a message of their own.
                c.ImportABTags("", "AB", 0.5, Config.LogixType.Logix5000, "PLC1", node, ref err, "");
                Assert.Equal("No file path specified", err);
                c.ImportABTags(file + ".missing", "AB", 0.5, Config.LogixType.Logix5000, "PLC1", node, ref err, "");
                Assert.Equal("File " + file + ".missing not found", err);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void DirectoriesAndFilesOfAHostFolderAreListed()
        {
            // Two subfolders and three files, two of them .csv, give listings known in advance.
            Directory.CreateDirectory(Path.Combine(TempDir, "sub1"));
            Directory.CreateDirectory(Path.Combine(TempDir, "sub2"));
            foreach (string f in new[] { "a.csv", "b.txt", "c.csv" })
                File.WriteAllText(Path.Combine(TempDir, f), "");
            var c = new Config();
            string err = "";
            // The bool chooses bare names or full paths.
            Assert.Equal(new[] { "sub1", "sub2" }, c.GetListOfDirectories(TempDir, false, Node));
            Assert.Equal(new[] { Path.Combine(TempDir, "sub1"), Path.Combine(TempDir, "sub2") }, c.GetListOfDirectories(TempDir, true, Node));
            // The extension is passed without a dot.
            Assert.Equal(new[] { "a.csv", "c.csv" }, c.GetListOfFiles(TempDir, "csv", false, Node));
            Assert.Equal(new[] { Path.Combine(TempDir, "b.txt") }, c.GetListOfFiles(TempDir, "txt", true, Node));
            // An empty folder path lists roots, so the temp folder's root is among them.
            Assert.Contains(Path.GetPathRoot(TempDir), c.GetListOfDirectories("", true, Node));

            Assert.Empty(c.GetListOfFiles("", "csv", false, Node, ref err));
            Assert.Equal("The DirectoryPath was not specified.", err);
            // A folder that does not exist gives an empty list and a message naming it.
            Assert.Empty(c.GetListOfDirectories(Path.Combine(TempDir, "none"), false, Node, ref err));
            Assert.Equal("Directory " + Path.Combine(TempDir, "none") + " does not exist", err);
        }

        [Fact]
        public void CustomObjectsAreSetReadDeletedAndCleared()
        {
            var c = new Config();
            string err = "";
            // Cleared first, because the shared engine may hold objects from earlier tests.
            c.ClearAllCustomObjectValues(Node);
            c.SetCustomObjectValue("Speed", 12.5, Node);
            c.SetCustomObjectValue("Line", "Line 1", Node);
            // A blank name is refused, leaving the two named objects as the only ones.
            c.SetCustomObjectValue("", 1, Node, ref err);
            Assert.Equal("The custom object name is blank", err);
            // Names come back in name order, Line before Speed, although Speed was set first.
            Assert.Equal(new[] { "Line", "Speed" }, c.GetCustomObjectNames(Node));
            // Values keep their type; 12.5 returns as a double.
            Assert.Equal(12.5, c.GetCustomObjectValue("Speed", Node));

            c.DeleteCustomObjectValue("Speed", Node, ref err);
            Assert.Equal("Success", err);
            // After deletion a read gives null and a not-found message, and a second delete of the
            // same name reports the same.
            Assert.Null(c.GetCustomObjectValue("Speed", Node, ref err));
            Assert.Equal("Custom object Speed does not exist", err);
            c.DeleteCustomObjectValue("Speed", Node, ref err);
            Assert.Equal("Custom object Speed does not exist", err);

            // Clearing at the end leaves the shared engine with no custom objects.
            c.ClearAllCustomObjectValues(Node);
            Assert.Empty(c.GetCustomObjectNames(Node));
        }

        [Fact]
        public void DatabaseDataIsQueriedFromAnSQLiteDatabase()
        {
            // The database is a file in TempDir with three readings on three days, two of them for
            // Flow.
            string db = Path.Combine(TempDir, "history.db");
            using (var connection = new SqliteConnection("Data Source=" + db))
            {
                connection.Open();
                var create = connection.CreateCommand();
                create.CommandText = "CREATE TABLE Readings (DateAndTime TEXT, Tag TEXT, Value REAL)";
                create.ExecuteNonQuery();
                foreach (var (time, tag, value) in new[] { ("2024-01-01 10:00:00", "Flow", 1.5), ("2024-01-02 10:00:00", "Level", 2.5), ("2024-01-03 10:00:00", "Flow", 3.5) })
                {
                    var insert = connection.CreateCommand();
                    insert.CommandText = "INSERT INTO Readings VALUES ($t, $g, $v)";
                    insert.Parameters.AddWithValue("$t", time);
                    insert.Parameters.AddWithValue("$g", tag);
                    insert.Parameters.AddWithValue("$v", value);
                    insert.ExecuteNonQuery();
                }
            }
            // Releases the pooled SQLite connection so this process no longer holds the file open
            // while the engine reads it or Dispose deletes the folder.
            SqliteConnection.ClearAllPools();
            var c = new Config();
            string err = "";
            string[] fields = { "DateAndTime", "Tag", "Value" };
            // Types pair with field names by index and set the column types of the returned table.
            var types = new[] { Config.FieldDataTypes.DateTimeData, Config.FieldDataTypes.StringData, Config.FieldDataTypes.DoubleFloatData };

            // The range from 2024-01-01 12:00 to 2024-01-04 drops the reading of 01-01 10:00, and
            // the filter drops Level on 01-02, leaving the Flow reading of 01-03 with 3.5.
            var table = c.GetDatabaseData(Config.DBProviderTypes.SQLite, "", db, "Readings", false, "", "", fields, types, true, "",
                new DateTime(2024, 1, 1, 12, 0, 0), new DateTime(2024, 1, 4), "Tag = 'Flow'", Node, ref err);
            // A successful query leaves err empty rather than setting it to Success.
            Assert.Equal("", err);
            Assert.Single(table.Rows);
            Assert.Equal(new object[] { new DateTime(2024, 1, 3, 10, 0, 0), "Flow", 3.5 }, table.Rows[0].ItemArray);
            // DateAndTime, stored as text in SQLite, comes back typed as DateTime because its
            // field type is DateTimeData.
            Assert.Equal(typeof(DateTime), table.Columns[0].DataType);

            // Three field names with one data type are refused with a message.
            c.GetDatabaseData(Config.DBProviderTypes.SQLite, "", db, "Readings", false, "", "", fields, new[] { Config.FieldDataTypes.StringData },
                false, "", DateTime.MinValue, DateTime.MinValue, "", Node, ref err);
            Assert.Equal("FieldNames array length is not the same as the FieldDataTypes", err);
        }

        [Fact]
        public void DatabaseQueryBelowVersion311CarriesTheLoggedInUser()
        {
            // A server reporting version 305; the expected error is the engine's own reply, so the
            // request built for that version with admin logged in reached the engine and was
            // answered.
            EngineServer server = EngineFixture.Start(305);
            try
            {
                server.State.Users["admin"] = EngineState.EncryptPassword("secret");
                var c = new Config();
                c.LogIn("admin", "secret");
                string err = "";
                c.GetDatabaseData(Config.DBProviderTypes.SQLServer, "db1", "History", "Readings", true, "", "", new[] { "Tag" },
                    new[] { Config.FieldDataTypes.StringData }, false, "", DateTime.MinValue, DateTime.MinValue, "", "localhost:" + server.Port, ref err);
                Assert.Equal("Database provider SQLServer is not available in the stand-in", err);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public async Task AvailableVersionsAreReadFromALocalFileOrALoopbackHttpAddress()
        {
            // Three versions out of order; the result lists the highest first.
            string text = string.Join(Environment.NewLine, "16.0.0.3", "17.0.0.1", "15.0.0.2");
            string[] expected = { "17.0.0.1", "16.0.0.3", "15.0.0.2" };
            string file = Path.Combine(TempDir, "versions.txt");
            File.WriteAllText(file, text);
            var c = new Config();
            Assert.Equal(expected, c.GetAvailableVersionsFromDownloadServer(file));
            File.WriteAllText(file, string.Join(Environment.NewLine, "9.0.0.4", "10.0.0.1"));
            Assert.Equal(new[] { "10.0.0.1", "9.0.0.4" }, c.GetAvailableVersionsFromDownloadServer(file));

            // A one-shot HTTP responder on a free loopback port that serves the first version
            // text.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Task serve = Task.Run(() =>
            {
                using (TcpClient client = listener.AcceptTcpClient())
                using (NetworkStream stream = client.GetStream())
                {
                    var request = new StringBuilder();
                    var buffer = new byte[4096];
                    int read;
                    // Reads until the blank line that ends the request headers, or until the
                    // client closes.
                    while (!request.ToString().Contains("\r\n\r\n") && (read = stream.Read(buffer, 0, buffer.Length)) > 0)
                        request.Append(Encoding.ASCII.GetString(buffer, 0, read));
                    byte[] body = Encoding.UTF8.GetBytes(text);
                    // Content-Length and Connection: close tell the client where the body ends.
                    byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK\r\nContent-Type: text/plain\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
                    stream.Write(head, 0, head.Length);
                    stream.Write(body, 0, body.Length);
                }
            });
            try
            {
                Assert.Equal(expected, c.GetAvailableVersionsFromDownloadServer("http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port + "/fenrevel-versions.txt"));
                // The timeout turns a responder that never got a request into a failure instead of
                // a hang.
                await serve.WaitAsync(TimeSpan.FromSeconds(10));
            }
            finally
            {
                // Stopping the listener also ends a waiting AcceptTcpClient if no request ever
                // came.
                listener.Stop();
            }

            // A failed read does not throw: the result is a single string starting with an error
            // text.
            string[] missing = c.GetAvailableVersionsFromDownloadServer(Path.Combine(TempDir, "none.txt"));
            Assert.StartsWith("Error - Version from server verifcation failed.", Assert.Single(missing));
        }
    }
}
