/*
 * Drives the tag calls of Config against engines started and stopped by each test. The tests cover
 * adding, listing, renaming and removing tags and groups, lookup by TagID, and parameters and
 * property tables. They also move CSV exports and saved configuration files from one engine into a
 * second empty one, look up trend points and data-logging fields, and route calls through a remote
 * hosting name. Overloads with and without ref err are both used, and only those with err report a
 * failure message.
 */
using System;
using System.IO;
using System.Linq;
using FENREVELService;
using Xunit;

namespace BeldaTo.Tests
{
    /// <summary>Tags, tag parameters, tag CSV and files, trend and history lookup, each against an engine of its own.</summary>
    public class TagTests
    {
        [Fact]
        public void TagsAndGroupsAreAddedListedRenamedAndRemoved()
        {
            EngineServer server = EngineFixture.Start();
            string node = "localhost:" + server.Port;
            try
            {
                var c = new Config();
                string err = "";
                // Adding group Pumps under Area also creates Area, since Area is listed at the top
                // level without having been added.
                Assert.Equal(1, c.AddGroup("Pumps", "Area", node));
                Assert.Equal(1, c.AddTag("Flow", "Area.Pumps", node));
                // A second tag of the same name in the same group is refused with 0.
                Assert.Equal(0, c.AddTag("Flow", "Area.Pumps", node, ref err));
                Assert.Equal(1, c.AddTag("Level", "Area", node));
                Assert.Equal(new[] { "Area" }, c.GetGroupNames("", node));
                // GetTagNames lists only the tags directly in the group. GetAllTagNames descends
                // into subgroups and returns full dotted paths.
                Assert.Equal(new[] { "Level" }, c.GetTagNames("Area", node));
                Assert.Equal(new[] { "Area.Level", "Area.Pumps.Flow" }, c.GetAllTagNames("Area", node));
                object[] props = c.GetTagsAndProperties("Area", true, 1, node);
                Assert.Equal(new object[] { "Level", "Double", false }, props.Take(3));
                Assert.Equal("Pumps.Flow", props[11]);

                // After the rename, the tag Flow is reached under Area.Motors without being moved.
                Assert.Equal(1, c.RenameGroup("Pumps", "Motors", "Area", node));
                Assert.Equal(new[] { "Motors" }, c.GetGroupNames("Area", node));
                Assert.Equal(1, c.SetTag_Parameter_Value("Value", "TagID", "T1", "Flow", "Area.Motors", node));
                Assert.Equal(new[] { "Area.Motors.Flow" }, c.GetTagNamesFromTagID("T1", node));
                // One string array is returned per ID, in the order asked, with an empty array for
                // an ID no tag carries, here T2.
                object[] byIds = c.GetTagNamesFromTagIDs(new[] { "T1", "T2" }, node);
                Assert.Equal(new[] { "Area.Motors.Flow" }, (string[])byIds[0]);
                Assert.Empty((string[])byIds[1]);

                Assert.Equal(1, c.RemoveTag("Level", "Area", node));
                // RemoveTag takes a name and a group, while RemoveTags takes full paths.
                Assert.Equal(1, c.RemoveTags(new[] { "Area.Motors.Flow" }, node));
                Assert.Empty(c.GetAllTagNames("", node, ref err));
                Assert.Equal(1, c.RemoveGroup("Area", "", node));
                Assert.Empty(c.GetGroupNames("", node));

                // Group Other is created by AddTag, and DeleteAllTags clears it along with every
                // other tag.
                Assert.Equal(1, c.AddTag("Spare", "Other", node));
                Assert.Equal(1, c.DeleteAllTags(node));
                Assert.Empty(c.GetAllTagNames("", node));
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void TagNamesFromNoTagIDsAreNone()
        {
            EngineServer server = EngineFixture.Start();
            try
            {
                string err = "";
                // An empty ID list gives an empty result and still reports Success.
                Assert.Empty(new Config().GetTagNamesFromTagIDs(new string[0], "localhost:" + server.Port, ref err));
                Assert.Equal("Success", err);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void TagParametersAndValuesAreSetAndReadBack()
        {
            EngineServer server = EngineFixture.Start();
            string node = "localhost:" + server.Port;
            try
            {
                var c = new Config();
                string err = "";
                // The property list gives the position of each property in the arrays returned by
                // GetTag_Parameter_Values, so the test finds Value and Enable with Array.IndexOf
                // rather than with fixed indexes.
                string[] properties = c.GetParameter_Property_Strings(node);
                Assert.Contains("HighAlarm", c.GetTag_Parameter_Strings(node));
                Assert.Equal(1, c.AddTag("T1", "G", node));
                Assert.Equal(1, c.SetTag_Parameter_Value("Value", "Description", "Tank level", "T1", "G", node));
                Assert.Equal("Tank level", c.GetTag_Parameter_Value("Value", "Description", "T1", "G", node));
                // Parallel arrays name the parameter, the property and the value at each index.
                // Here HighAlarm is set with Enable true and Value 90.
                Assert.Equal(1, c.SetTag_Parameter_Values(new[] { "HighAlarm", "HighAlarm" }, new[] { "Enable", "Value" }, new object[] { true, 90.0 }, "T1", "G", node));
                object[] alarm = c.GetTag_Parameter_Values("HighAlarm", "T1", "G", node);
                Assert.Equal(90.0, alarm[Array.IndexOf(properties, "Value")]);
                Assert.Equal(true, alarm[Array.IndexOf(properties, "Enable")]);
                // Runtime names join parameter and property, as in HighAlarmValue. LowAlarmValue,
                // whose alarm was not set, is absent.
                string[] runtimeNames = c.GetTag_Parameter_Names("G.T1", node);
                Assert.Contains("HighAlarmValue", runtimeNames);
                Assert.DoesNotContain("LowAlarmValue", runtimeNames);

                // The first row of the table names the columns and each later row gives one tag.
                // G.T2 did not exist and is created, as GetTagValuesByGroup later shows.
                c.SetTagProperties(new object[] { new object[] { "Tag", "Value - Units" }, new object[] { "G.T2", "m" } }, node, ref err);
                Assert.Equal("Success", err);
                object[] rows = c.GetTagProperties(new[] { "Tag", "Value - Units" }, new[] { "G.T2" }, null, false, node);
                // rows[1] is the G.T2 row, in the same column order as requested.
                Assert.Equal(new object[] { "G.T2", "m" }, (object[])rows[1]);
                object[] byGroup = c.GetTagsAndParameters("G", new[] { "Value - Description" }, node);
                Assert.Equal("G", ((object[])byGroup[1])[0]);
                // Each group entry pairs the group name with a flat array of tag name and value
                // for each tag.
                Assert.Equal(new object[] { "T1", "Tank level" }, (object[])((object[])byGroup[1])[1]);
                // Names and current values alternate in one flat array, and both tags hold 0.0.
                Assert.Equal(new object[] { "T1", 0.0, "T2", 0.0 }, c.GetTagValuesByGroup("G", node));

                // An unknown tag gives null, and the error names its full path.
                Assert.Null(c.GetTag_Parameter_Value("Value", "Description", "Nope", "G", node, ref err));
                Assert.Equal("Tag G.Nope does not exist", err);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void TagCsvAndConfigurationFilesRoundTripIntoAnEmptyEngine()
        {
            // A unique temporary file name, deleted in the outer finally whether or not the test
            // passes.
            string file = Path.Combine(Path.GetTempPath(), "TagTests-" + Guid.NewGuid().ToString("N") + ".tags");
            try
            {
                string header;
                string[] rows;
                EngineServer first = EngineFixture.Start();
                string nodeA = "localhost:" + first.Port;
                try
                {
                    var c = new Config();
                    c.AddTag("Flow", "Area", nodeA);
                    c.AddTag("Level", "", nodeA);
                    // A comma and quotes in the description test CSV quoting across the round
                    // trip.
                    c.SetTag_Parameter_Value("Value", "Description", "flow, \"main\"", "Flow", "Area", nodeA);
                    c.SetTag_Parameter_Value("Value", "HighRange", 250.0, "Flow", "Area", nodeA);
                    header = c.TagCSVHeaderString(nodeA);
                    rows = c.TagCSVExport(nodeA);
                    Assert.Equal(2, rows.Length);
                    // Level was never given a high range, so its exported 100 is the engine's
                    // default, against the 250 set on Flow.
                    Assert.Equal(new[] { "Area.Flow,250", "Level,100" }, c.TagCSVExportWithDesiredColumns(new[] { "Tag", "Value - High Range" }, nodeA));
                    // The group export holds only the Area row, which is rows[0].
                    Assert.Equal(new[] { rows[0] }, c.TagCSVExportByGroup("Area", nodeA));
                    string err = "";
                    c.SaveTagConfiguration(file, nodeA, ref err);
                    Assert.Equal("Success", err);
                }
                finally
                {
                    first.Stop();
                }
                EngineServer second = EngineFixture.Start();
                string nodeB = "localhost:" + second.Port;
                try
                {
                    var c = new Config();
                    // The second engine starts empty, so both rows count as added, and the export
                    // equal to the first engine's shows nothing lost, quoted description included.
                    Assert.Equal("2 Tags added, 0 Tags updated", c.TagCSVImport(new[] { header }.Concat(rows).ToArray(), nodeB));
                    Assert.Equal(rows, c.TagCSVExport(nodeB));
                    c.DeleteAllTags(nodeB);
                    // Loading the saved file after DeleteAllTags rebuilds the same tags.
                    c.LoadTagConfiguration(file, nodeB);
                    Assert.Equal(rows, c.TagCSVExport(nodeB));
                    string err = "";
                    // A header without a Tag column is refused with a message naming the cause.
                    c.TagCSVImport(new[] { "Name,Value - Units", "X,m" }, nodeB, ref err);
                    Assert.Equal("The header has no Tag column", err);
                }
                finally
                {
                    second.Stop();
                }
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void TrendPointsAndHistoryFieldsAreLookedUp()
        {
            EngineServer server = EngineFixture.Start();
            string node = "localhost:" + server.Port;
            try
            {
                var c = new Config();
                string err = "";
                c.AddTag("Flow", "Area.Pumps", node);
                c.AddTag("Level", "Area", node);
                c.AddTag("Temp", "Other", node);
                c.SetTag_Parameter_Value("Value", "TrendPoint", true, "Flow", "Area.Pumps", node);
                // Both spellings, TrendPoint on Value and "Trend Point" on HighAlarm, mark the tag
                // as a trend point. Other holds no trend tag, so only Area is listed.
                c.SetTag_Parameter_Value("HighAlarm", "Trend Point", true, "Level", "Area", node);
                Assert.Equal(new[] { "Area" }, c.GetTrendPointGroupNames("", node));
                Assert.Empty(c.GetTrendPointGroupNames("Nope", node, ref err));
                Assert.Equal("Group Nope does not exist", err);
                Assert.Equal(new[] { "Level" }, c.GetTrendPointTagNames("Area", node));
                // Unlike GetAllTagNames, these names are relative to the group asked for, as in
                // Pumps.Flow.
                Assert.Equal(new[] { "Level", "Pumps.Flow" }, c.GetAllTrendPointTagNames("Area", node));
                Assert.Equal(new[] { "HighAlarm" }, c.GetTrendPointParameterNames("Level", "Area", node));
                // Trend samples are reset by full path, and an unknown path reports the tag as
                // missing.
                c.ResetTrendXSamples(new[] { "Area.Level" }, node, ref err);
                Assert.Equal("Success", err);
                c.ResetTrendXSamples(new[] { "Area.Nope" }, node, ref err);
                Assert.Equal("Tag Area.Nope does not exist", err);

                Assert.Equal(1, c.AddDataLoggingGroup("Log1", node));
                // The field binds Area.Level.Value to log group Log1. It can be looked up from the
                // group and, by tag name, as Log1.LevelField.
                Assert.Equal(1, c.AddDataLoggingField("LevelField", "Area.Level.Value", "Double", 0, "Log1", node));
                Assert.Equal(new[] { "LevelField" }, c.GetHistoryTagNames("Log1", node));
                Assert.Equal(new[] { "Log1.LevelField" }, c.GetHistoryTagNamesFromTagName("Area.Level.Value", node));
            }
            finally
            {
                server.Stop();
            }
        }

        // Remote SCADA hosting: a call with RemoteSCADAHostingName goes to that Live Data Cloud node.
        [Fact]
        public void ATagAddedThroughALiveDataCloudNodeIsOnThatNodeOnly()
        {
            EngineServer server = EngineFixture.Start();
            string node = "localhost:" + server.Port;
            try
            {
                var c = new Config();
                string err = "";
                // The import defines the hosting name Plant1, which later calls pass as their last
                // argument.
                Assert.NotEqual("", c.RemoteSCADAHostingCSVImport(new[] { "Name,EnableHosting,HostingName", "Cloud,True,Plant1" }, node, ref err));
                Assert.Equal(1, c.AddTag("Flow", "Area", node, ref err, "Plant1"));
                Assert.Equal(new[] { "Area.Flow" }, c.GetAllTagNames("", node, ref err, "Plant1"));
                // The tag exists only on the Plant1 node, so the same query without the hosting
                // name finds nothing.
                Assert.Empty(c.GetAllTagNames("", node, ref err));

                // An unknown hosting name gives -1 and a service-access error instead of a refusal
                // by the engine.
                Assert.Equal(-1, c.AddTag("Flow", "Area", node, ref err, "Plant2"));
                Assert.Equal("Unable to access service", err);
            }
            finally
            {
                server.Stop();
            }
        }
    }
}
