/*
 * Runs each configuration section's Config methods against the engine with one data-driven pattern
 * over several sections. Of binds a Config's method groups into a Section bundle through delegates
 * whose signatures match them, so one test body calls AddDataLoggingGroup, AddRecipeGroup and the
 * rest alike. Sections with groups share the fixture engine and remove their group before
 * finishing; sections whose groups come only by import and cannot be removed start a private
 * engine. A round trip goes through the same stages: add or import, set and read, CSV export,
 * remove, import back, save and load a file on the service host, then the error cases.
 */
using System;
using System.IO;
using System.Linq;
using FENREVELService;
using Xunit;

namespace BeldaTo.Tests
{
    // The configuration sections, through the public Config methods against the
    // engine stand-in. Each section's methods are their own code in the library, so the data-driven
    // tests run the same job over sections, never the same section with other values.
    [Collection("Engine")]
    public class SectionTests
    {
        /// <summary>
        /// These delegates mirror the Config signatures, including the ref error argument that Func
        /// and Action cannot express, so the method groups convert to them directly.
        /// </summary>
        private delegate int GroupOp(string group, string node, ref string error);
        private delegate string[] ListOp(string node, ref string error);
        private delegate int SetOne(string parameter, object value, string group, string node, ref string error);
        private delegate int SetMany(string[] parameters, object[] values, string group, string node, ref string error);
        private delegate object GetOne(string parameter, string group, string node, ref string error);
        private delegate object[] GetMany(string group, string node, ref string error);
        private delegate string ImportOp(string[] lines, string node, ref string error);
        private delegate void FileOp(string path, string node, ref string error);

        /// <summary>The methods of one section; Text is one of its string parameters.</summary>
        private sealed class Section
        {
            /// <summary>
            /// Members a section lacks stay null; the CSV-only sections fill just Export, Header,
            /// Import, Save and Load.
            /// </summary>
            internal GroupOp Add, Remove;
            internal ListOp Names, Export;
            internal Func<string, string[]> ParameterStrings;
            internal SetOne Set;
            internal SetMany SetAll;
            internal GetOne Get;
            internal GetMany GetAll;
            internal Func<string, string> Header;
            internal ImportOp Import;
            internal FileOp Save, Load;
            /// <summary>
            /// Text names a string parameter of the section that the round trip sets and reads
            /// back.
            /// </summary>
            internal string Text;
        }

        /// <summary>
        /// Binds every delegate to the Config given, so a Section built on a Config with a refused
        /// log-in makes its calls with those credentials.
        /// </summary>
        private static Section Of(string name, Config c)
        {
            switch (name)
            {
                case "DataLogging":
                    return new Section { Add = c.AddDataLoggingGroup, Remove = c.RemoveDataLoggingGroup, Names = c.GetDataLoggingNames, Export = c.DataLoggingCSVExport, ParameterStrings = c.GetDataLoggingParameterStrings, Set = c.SetDataLogging_Parameter_Value, SetAll = c.SetDataLogging_Parameter_Values, Get = c.GetDataLogging_Parameter_Value, GetAll = c.GetDataLogging_Parameter_Values, Header = c.DataLoggingCSVHeaderString, Import = c.DataLoggingCSVImport, Save = c.SaveDataLoggingConfiguration, Load = c.LoadDataLoggingConfiguration, Text = "TableName" };
                case "AlarmLogging":
                    return new Section { Add = c.AddAlarmLoggingGroup, Remove = c.RemoveAlarmLoggingGroup, Names = c.GetAlarmLoggingNames, Export = c.AlarmLoggingCSVExport, ParameterStrings = c.GetAlarmLoggingParameterStrings, Set = c.SetAlarmLogging_Parameter_Value, SetAll = c.SetAlarmLogging_Parameter_Values, Get = c.GetAlarmLogging_Parameter_Value, GetAll = c.GetAlarmLogging_Parameter_Values, Header = c.AlarmLoggingCSVHeaderString, Import = c.AlarmLoggingCSVImport, Save = c.SaveAlarmLoggingConfiguration, Load = c.LoadAlarmLoggingConfiguration, Text = "TableName" };
                case "AlarmNotification":
                    return new Section { Add = c.AddAlarmNotificationGroup, Remove = c.RemoveAlarmNotificationGroup, Names = c.GetAlarmNotificationNames, Export = c.AlarmNotificationCSVExport, ParameterStrings = c.GetAlarmNotificationParameterStrings, Set = c.SetAlarmNotification_Parameter_Value, SetAll = c.SetAlarmNotification_Parameter_Values, Get = c.GetAlarmNotification_Parameter_Value, GetAll = c.GetAlarmNotification_Parameter_Values, Header = c.AlarmNotificationCSVHeaderString, Import = c.AlarmNotificationCSVImport, Save = c.SaveAlarmNotificationConfiguration, Load = c.LoadAlarmNotificationConfiguration, Text = "Recipients" };
                case "Recipe":
                    return new Section { Add = c.AddRecipeGroup, Remove = c.RemoveRecipeGroup, Names = c.GetRecipeNames, Export = c.RecipeCSVExport, ParameterStrings = c.GetRecipeParameterStrings, Set = c.SetRecipe_Parameter_Value, SetAll = c.SetRecipe_Parameter_Values, Get = c.GetRecipe_Parameter_Value, GetAll = c.GetRecipe_Parameter_Values, Header = c.RecipeCSVHeaderString, Import = c.RecipeCSVImport, Save = c.SaveRecipeConfiguration, Load = c.LoadRecipeConfiguration, Text = "TableName" };
                case "UDPBroadcast":
                    return new Section { Export = c.UDPBroadcastCSVExport, Header = c.UDPBroadcastCSVHeaderString, Import = c.UDPBroadcastCSVImport, Save = c.SaveUDPBroadcastConfiguration, Load = c.LoadUDPBroadcastConfiguration };
                case "UDPReceive":
                    return new Section { Export = c.UDPReceiveCSVExport, Header = c.UDPReceiveCSVHeaderString, Import = c.UDPReceiveCSVImport, Save = c.SaveUDPReceiveConfiguration, Load = c.LoadUDPReceiveConfiguration };
                // Any name not matched above falls to RemoteSCADAHosting.
                default:
                    return new Section { Export = c.RemoteSCADAHostingCSVExport, Header = c.RemoteSCADAHostingCSVHeaderString, Import = c.RemoteSCADAHostingCSVImport, Save = c.SaveRemoteSCADAHostingConfiguration, Load = c.LoadRemoteSCADAHostingConfiguration };
            }
        }

        private readonly string m_Node;

        public SectionTests(EngineFixture fixture)
        {
            m_Node = fixture.Node;
        }

        private static string TempFile()
        {
            // A unique .csv path in the temp folder for save and load; the finally deletes it, and
            // File.Delete does nothing when the file was never written.
            return Path.Combine(Path.GetTempPath(), "sections-" + Guid.NewGuid().ToString("N") + ".csv");
        }

        // Data logging, alarm logging, alarm notification, recipes.
        [Theory]
        [InlineData("DataLogging")]
        [InlineData("AlarmLogging")]
        [InlineData("AlarmNotification")]
        [InlineData("Recipe")]
        public void GroupSectionRoundTrip(string name)
        {
            // Add returns 1 on success; Names lists only the new group because each run removes
            // its group before it ends.
            Section s = Of(name, new Config());
            string group = name + "Group", error = "", file = TempFile();
            try
            {
                Assert.Equal(1, s.Add(group, m_Node, ref error));
                Assert.Equal(new[] { group }, s.Names(m_Node, ref error));

                // SetAll pairs names and values by index; Set then overwrites the Text parameter
                // with "second".
                Assert.Equal(1, s.SetAll(new[] { "Enabled", s.Text }, new object[] { true, "first" }, group, m_Node, ref error));
                Assert.Equal(1, s.Set(s.Text, "second", group, m_Node, ref error));
                string[] parameters = s.ParameterStrings(m_Node);
                // GetAll values line up with ParameterStrings, so each is found at the index of
                // its parameter name, and Name holds the group itself.
                object[] values = s.GetAll(group, m_Node, ref error);
                Assert.Equal(parameters.Length, values.Length);
                Assert.Equal(group, values[Array.IndexOf(parameters, "Name")]);
                Assert.Equal(true, values[Array.IndexOf(parameters, "Enabled")]);
                Assert.Equal("second", s.Get(s.Text, group, m_Node, ref error));

                // A log in the engine refuses: its reply cannot be unpacked, and the read gives the empty array.
                Config refused = new Config();
                refused.LogIn("operator", "wrong");
                // A Config logged in with a wrong password gets the empty array, and err reads
                // Network Error because the reply cannot be unpacked.
                Assert.Empty(Of(name, refused).GetAll(group, m_Node, ref error));
                Assert.Equal("Network Error", error);

                // CSV export, then import into the emptied section.
                string[] csv = new[] { s.Header(m_Node) }.Concat(s.Export(m_Node, ref error)).ToArray();
                Assert.Equal(2, csv.Length);
                // The group is removed first, so the import alone recreates it; a non-empty import
                // result marks success.
                Assert.Equal(1, s.Remove(group, m_Node, ref error));
                Assert.Empty(s.Names(m_Node, ref error));
                Assert.NotEqual("", s.Import(csv, m_Node, ref error));
                Assert.Equal("second", s.Get(s.Text, group, m_Node, ref error));

                // Save and load a configuration file on the service host.
                s.Save(file, m_Node, ref error);
                Assert.Equal("Success", error);
                Assert.Equal(1, s.Remove(group, m_Node, ref error));
                s.Load(file, m_Node, ref error);
                Assert.Equal("Success", error);
                Assert.Equal(true, s.Get("Enabled", group, m_Node, ref error));

                // A group that does not exist.
                Assert.Equal(0, s.Set(s.Text, "x", "NoSuchGroup", m_Node, ref error));
                Assert.Equal("Group NoSuchGroup does not exist", error);
                Assert.Null(s.Get(s.Text, "NoSuchGroup", m_Node, ref error));
                Assert.Equal("Group NoSuchGroup does not exist", error);

                // Removing the group leaves the shared engine as it was for the next section.
                Assert.Equal(1, s.Remove(group, m_Node, ref error));
            }
            finally
            {
                File.Delete(file);
            }
        }

        // Fields and tag aliases of a data logging group.
        [Fact]
        public void DataLoggingFieldsAndTagAliases()
        {
            Config c = new Config();
            string error = "";
            Assert.Equal(1, c.AddDataLoggingGroup("Narrow", m_Node, ref error));
            // AddDataLoggingField takes field name, tag, type and length; 0 is passed for Double
            // and 40 for the String field below.
            Assert.Equal(1, c.AddDataLoggingField("Temp", "Tank.Temp.Value", "Double", 0, "Narrow", m_Node, ref error));
            // The plural forms take parallel arrays paired by index.
            Assert.Equal(1, c.AddDataLoggingFields(new[] { "Level", "Note" }, new[] { "Tank.Level.Value", "Tank.Note.Value" }, new[] { "Double", "String" }, new[] { 0, 40 }, "Narrow", m_Node, ref error));
            Assert.Equal(1, c.AddDataLoggingTagAlias("Tank.Temp.Value", "T", "Narrow", m_Node, ref error));
            Assert.Equal(1, c.AddDataLoggingTagAliases(new[] { "Tank.Level.Value" }, new[] { "L" }, "Narrow", m_Node, ref error));

            // Fields read back as one string each, name|tag|type|length, in the order they were
            // added across both calls.
            Assert.Equal(new[] { "Temp|Tank.Temp.Value|Double|0", "Level|Tank.Level.Value|Double|0", "Note|Tank.Note.Value|String|40" },
                c.GetDataLogging_Parameter_Value("Fields", "Narrow", m_Node, ref error));
            // Aliases read back as tag|alias strings, in the order added.
            Assert.Equal(new[] { "Tank.Temp.Value|T", "Tank.Level.Value|L" }, c.GetDataLogging_Parameter_Value("TagAliases", "Narrow", m_Node, ref error));

            // Adding a field to a missing group returns 0 with the group message.
            Assert.Equal(0, c.AddDataLoggingField("Temp", "Tank.Temp.Value", "Double", 0, "NoSuchGroup", m_Node, ref error));
            Assert.Equal("Group NoSuchGroup does not exist", error);
            Assert.Equal(1, c.RemoveDataLoggingGroup("Narrow", m_Node, ref error));
        }

        // Reports: no names, export or save/load in the library; an import may name a few columns.
        [Fact]
        public void ReportGroupParametersAndImport()
        {
            Config c = new Config();
            string error = "";
            Assert.Equal(1, c.AddReportGroup("Daily", m_Node, ref error));
            // Sets Enabled and FilePath together, then ReportType alone to CSV.
            Assert.Equal(1, c.SetReport_Parameter_Values(new[] { "Enabled", "FilePath" }, new object[] { true, "daily.pdf" }, "Daily", m_Node, ref error));
            Assert.Equal(1, c.SetReport_Parameter_Value("ReportType", "CSV", "Daily", m_Node, ref error));
            object[] values = c.GetReport_Parameter_Values("Daily", m_Node, ref error);
            // One value comes back per column of the report CSV header.
            Assert.Equal(c.ReportCSVHeaderString(m_Node).Split(',').Length, values.Length);
            Assert.Contains("CSV", values);

            Assert.Equal(1, c.RemoveReportGroup("Daily", m_Node, ref error));
            // After removal, an import naming only Name and FilePath recreates Daily: FilePath
            // comes from the row, and ReportType, absent from the import header, reads PDF rather
            // than the CSV set before.
            Assert.NotEqual("", c.ReportCSVImport(new[] { "Name,FilePath", "Daily,weekly.pdf" }, m_Node, ref error));
            Assert.Equal("weekly.pdf", c.GetReport_Parameter_Value("FilePath", "Daily", m_Node, ref error));
            Assert.Equal("PDF", c.GetReport_Parameter_Value("ReportType", "Daily", m_Node, ref error));

            Assert.Null(c.GetReport_Parameter_Value("FilePath", "NoSuchGroup", m_Node, ref error));
            Assert.Equal("Group NoSuchGroup does not exist", error);
            Assert.Equal(1, c.RemoveReportGroup("Daily", m_Node, ref error));
        }

        // UDP broadcast and UDP receive, remote SCADA hosting: groups come only by CSV import
        // and the library removes none, so each runs on an engine of its own.
        [Theory]
        [InlineData("UDPBroadcast")]
        [InlineData("UDPReceive")]
        [InlineData("RemoteSCADAHosting")]
        public void CsvOnlySectionRoundTrip(string name)
        {
            Section s = Of(name, new Config());
            string error = "", file = TempFile();
            // A private engine, because these sections cannot remove a group and imported rows
            // would stay in the shared one.
            EngineServer server = EngineFixture.Start();
            string node = "localhost:" + server.Port;
            try
            {
                string header = s.Header(node);
                Assert.StartsWith("Name,", header);
                // The second header column is the enable flag, whose name differs between
                // sections.
                string enabled = header.Split(',')[1]; // Enabled, or EnableHosting
                // A new engine exports no rows, and err is Success.
                Assert.Empty(s.Export(node, ref error));
                Assert.Equal("Success", error);
                // An import may name just two columns; the exported row starts with them and
                // carries the other columns after.
                Assert.NotEqual("", s.Import(new[] { "Name," + enabled, "First,True" }, node, ref error));
                string[] saved = s.Export(node, ref error);
                Assert.Single(saved);
                Assert.StartsWith("First,True", saved[0]);

                s.Save(file, node, ref error);
                Assert.Equal("Success", error);
                // A second row imported under the full header makes two rows; loading the saved
                // file brings back only the saved row, so Load replaces rather than adds.
                Assert.NotEqual("", s.Import(new[] { header, saved[0].Replace("First", "Second") }, node, ref error));
                Assert.Equal(2, s.Export(node, ref error).Length);
                s.Load(file, node, ref error);
                Assert.Equal("Success", error);
                Assert.Equal(saved, s.Export(node, ref error));

                // An import without the Name column changes nothing.
                Assert.Equal("", s.Import(new[] { enabled, "False" }, node, ref error));
                Assert.Equal("The header must have a Name column", error);
                Assert.Equal(saved, s.Export(node, ref error));
            }
            finally
            {
                // The private server is stopped and the file deleted even when an assertion fails.
                server.Stop();
                File.Delete(file);
            }
        }

        // Alarm-and-event OPC servers.
        [Fact]
        public void AEOPCServersRoundTrip()
        {
            Config c = new Config();
            string error = "", file = TempFile();
            try
            {
                Assert.Equal(1, c.AddAEOPCServer("AE.Server.1", m_Node, ref error));
                // A string array value is written to CSV joined with semicolons, as the expected
                // export row shows; ClassicOPC and OPCClassicServer export as False and empty.
                Assert.Equal(1, c.SetAEOPCServerParameter("AE.Server.1", "AttributesForComment", new[] { "Operator", "Area" }, m_Node, ref error));
                Assert.Equal(new[] { "AE.Server.1" }, c.GetAEOPCServerNames(m_Node, ref error));
                string[] csv = new[] { c.AEOPCServersCSVHeaderString(m_Node) }.Concat(c.AEOPCServersCSVExport(m_Node, ref error)).ToArray();
                Assert.Equal(new[] { "Name,AttributesForComment,ClassicOPC,OPCClassicServer", "AE.Server.1,Operator;Area,False," }, csv);

                Assert.Equal(1, c.RemoveAEOPCServer("AE.Server.1", m_Node, ref error));
                Assert.Empty(c.GetAEOPCServerNames(m_Node, ref error));
                // Import restores the removed server; save, remove and load restore it again,
                // exporting the same row.
                Assert.NotEqual("", c.AEOPCServersCSVImport(csv, m_Node, ref error));
                c.SaveAEOPCServersConfiguration(file, m_Node, ref error);
                Assert.Equal(1, c.RemoveAEOPCServer("AE.Server.1", m_Node, ref error));
                c.LoadAEOPCServersConfiguration(file, m_Node, ref error);
                Assert.Equal("Success", error);
                Assert.Equal(csv.Skip(1), c.AEOPCServersCSVExport(m_Node, ref error));

                // The library accepts only AttributesForComment; the service refuses an unknown server.
                Assert.Equal(0, c.SetAEOPCServerParameter("AE.Server.1", "Severity", 5, m_Node, ref error));
                Assert.Equal("Invalid Parameter", error);
                // Removing an unknown server returns 0 with the same wording the group sections
                // use.
                Assert.Equal(0, c.RemoveAEOPCServer("NoSuchServer", m_Node, ref error));
                Assert.Equal("Group NoSuchServer does not exist", error);
                Assert.Equal(1, c.RemoveAEOPCServer("AE.Server.1", m_Node, ref error));
            }
            finally
            {
                File.Delete(file);
            }
        }

        // Driver interfaces: no Add in the library, so the interface comes by CSV import.
        [Fact]
        public void DriverInterfaceRoundTrip()
        {
            Config c = new Config();
            string error = "";
            // Import is the only way to create PLC1; its row sets Driver to Modbus.
            Assert.NotEqual("", c.DriverInterfaceCSVImport(new[] { "Name,Driver", "PLC1,Modbus" }, m_Node, ref error));
            Assert.Equal(new[] { "PLC1" }, c.GetDriverInterfaceNames(m_Node, ref error));
            Assert.Equal(1, c.SetDriverInterface_Parameter_Value("IPAddress", "127.0.0.1", "PLC1", m_Node, ref error));
            Assert.Equal("Modbus", c.GetDriverInterface_Parameter_Value("Driver", "PLC1", m_Node, ref error));
            object[] values = c.GetDriverInterface_Parameter_Values("PLC1", m_Node, ref error);
            // Values align with GetDriverInterfaceParameterStrings, so IPAddress is found by its
            // index.
            Assert.Equal("127.0.0.1", values[Array.IndexOf(c.GetDriverInterfaceParameterStrings(m_Node), "IPAddress")]);
            Config refused = new Config();
            refused.LogIn("operator", "wrong");
            // A refused log-in gets the empty array here with Invalid security access., not the
            // Network Error of the group sections.
            Assert.Empty(refused.GetDriverInterface_Parameter_Values("PLC1", m_Node, ref error));
            Assert.Equal("Invalid security access.", error);
            // An unknown interface also gives an empty array.
            Assert.Empty(c.GetDriverInterface_Parameter_Values("NoSuchInterface", m_Node, ref error));

            string[] csv = new[] { c.DriverInterfaceCSVHeaderString(m_Node) }.Concat(c.DriverInterfaceCSVExport(m_Node, ref error)).ToArray();
            Assert.Equal(1, c.RemoveDriverInterface("PLC1", m_Node, ref error));
            Assert.Empty(c.GetDriverInterfaceNames(m_Node, ref error));
            // Export, remove and import back keep the IPAddress set earlier.
            Assert.NotEqual("", c.DriverInterfaceCSVImport(csv, m_Node, ref error));
            Assert.Equal("127.0.0.1", c.GetDriverInterface_Parameter_Value("IPAddress", "PLC1", m_Node, ref error));

            // The library looks the parameter up in the names the service returns.
            Assert.Null(c.GetDriverInterface_Parameter_Value("NoSuchParameter", "PLC1", m_Node, ref error));
            Assert.Equal("Parameter not found.", error);
            // Setting a value on an unknown interface returns 0; the last remove leaves the shared
            // engine without PLC1.
            Assert.Equal(0, c.SetDriverInterface_Parameter_Value("Driver", "x", "NoSuchInterface", m_Node, ref error));
            Assert.Equal(1, c.RemoveDriverInterface("PLC1", m_Node, ref error));
        }
    }
}
