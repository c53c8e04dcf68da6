using System;
using System.IO;
using System.Linq;
using FENREVELService;
using Xunit;

namespace BeldaTo.Tests
{
    /// <summary>Library jobs L5-L8 (tags, tag parameters, tag CSV and files, trend and history lookup), each against an engine of its own.</summary>
    public class TagTests
    {
        /// <summary>An engine stand-in on a free loopback port, stopped at Dispose.</summary>
        private sealed class Engine : IDisposable
        {
            internal readonly EngineServer Server = new EngineServer(0, 311);

            internal Engine()
            {
                Server.Start();
            }

            internal string Node => "localhost:" + Server.Port;

            public void Dispose()
            {
                Server.Stop();
            }
        }

        [Fact]
        public void TagsAndGroupsAreAddedListedRenamedAndRemoved()
        {
            using (var e = new Engine())
            {
                var c = new Config();
                string err = "";
                Assert.Equal(1, c.AddGroup("Pumps", "Area", e.Node));
                Assert.Equal(1, c.AddTag("Flow", "Area.Pumps", e.Node));
                Assert.Equal(1, c.AddTag("Level", "Area", e.Node));
                Assert.Equal(new[] { "Area" }, c.GetGroupNames("", e.Node));
                Assert.Equal(new[] { "Level" }, c.GetTagNames("Area", e.Node));
                Assert.Equal(new[] { "Level", "Pumps.Flow" }, c.GetAllTagNames("Area", e.Node));
                object[] props = c.GetTagsAndProperties("Area", true, 1, e.Node);
                Assert.Equal(new object[] { "Level", "Double", false }, props.Take(3));
                Assert.Equal("Pumps.Flow", props[11]);

                Assert.Equal(1, c.RenameGroup("Pumps", "Motors", "Area", e.Node));
                Assert.Equal(new[] { "Motors" }, c.GetGroupNames("Area", e.Node));
                Assert.Equal(1, c.SetTag_Parameter_Value("Value", "TagID", "T1", "Flow", "Area.Motors", e.Node));
                Assert.Equal(new[] { "Area.Motors.Flow" }, c.GetTagNamesFromTagID("T1", e.Node));
                object[] byIds = c.GetTagNamesFromTagIDs(new[] { "T1", "T2" }, e.Node);
                Assert.Equal(new[] { "Area.Motors.Flow" }, (string[])byIds[0]);
                Assert.Empty((string[])byIds[1]);

                Assert.Equal(1, c.RemoveTag("Level", "Area", e.Node));
                Assert.Equal(1, c.RemoveTags(new[] { "Area.Motors.Flow" }, e.Node));
                Assert.Empty(c.GetAllTagNames("", e.Node, ref err));
                Assert.Equal(1, c.RemoveGroup("Area", "", e.Node));
                Assert.Empty(c.GetGroupNames("", e.Node));

                Assert.Equal(1, c.AddTag("Spare", "Other", e.Node));
                Assert.Equal(1, c.DeleteAllTags(e.Node));
                Assert.Empty(c.GetAllTagNames("", e.Node));
            }
        }

        [Fact]
        public void AddingATagTwiceOrRemovingAMissingOneIsRefused()
        {
            using (var e = new Engine())
            {
                var c = new Config();
                string err = "";
                Assert.Equal(1, c.AddTag("Flow", "Area", e.Node, ref err));
                Assert.Equal(0, c.AddTag("Flow", "Area", e.Node, ref err));
                Assert.Equal("Tag Area.Flow already exists", err);
                Assert.Equal(0, c.RemoveTag("Nope", "Area", e.Node, ref err));
                Assert.Equal("Tag Area.Nope does not exist", err);
            }
        }

        [Fact]
        public void TagParametersAndValuesAreSetAndReadBack()
        {
            using (var e = new Engine())
            {
                var c = new Config();
                string err = "";
                string[] properties = c.GetParameter_Property_Strings(e.Node);
                Assert.Contains("HighAlarm", c.GetTag_Parameter_Strings(e.Node));
                Assert.Equal(1, c.AddTag("T1", "G", e.Node));
                Assert.Equal(1, c.SetTag_Parameter_Value("Value", "Description", "Tank level", "T1", "G", e.Node));
                Assert.Equal("Tank level", c.GetTag_Parameter_Value("Value", "Description", "T1", "G", e.Node));
                Assert.Equal(1, c.SetTag_Parameter_Values(new[] { "HighAlarm", "HighAlarm" }, new[] { "Enable", "Value" }, new object[] { true, 90.0 }, "T1", "G", e.Node));
                object[] alarm = c.GetTag_Parameter_Values("HighAlarm", "T1", "G", e.Node);
                Assert.Equal(90.0, alarm[Array.IndexOf(properties, "Value")]);
                Assert.Equal(true, alarm[Array.IndexOf(properties, "Enable")]);
                string[] runtimeNames = c.GetTag_Parameter_Names("G.T1", e.Node);
                Assert.Contains("HighAlarmValue", runtimeNames);
                Assert.DoesNotContain("LowAlarmValue", runtimeNames);

                c.SetTagProperties(new object[] { new object[] { "Tag", "Value - Units" }, new object[] { "G.T2", "m" } }, e.Node, ref err);
                Assert.Equal("Success", err);
                object[] rows = c.GetTagProperties(new[] { "Tag", "Value - Units" }, new[] { "G.T2" }, null, false, e.Node);
                Assert.Equal(new object[] { "G.T2", "m" }, (object[])rows[1]);
                object[] byGroup = c.GetTagsAndParameters("G", new[] { "Value - Description" }, e.Node);
                Assert.Equal("G", ((object[])byGroup[1])[0]);
                Assert.Equal(new object[] { "T1", "Tank level" }, (object[])((object[])byGroup[1])[1]);
                Assert.Equal(new object[] { "T1", 0.0, "T2", 0.0 }, c.GetTagValuesByGroup("G", e.Node));

                Assert.Null(c.GetTag_Parameter_Value("Value", "Description", "Nope", "G", e.Node, ref err));
                Assert.Equal("Tag G.Nope does not exist", err);
            }
        }

        [Fact]
        public void TagCsvAndConfigurationFilesRoundTripIntoAnEmptyEngine()
        {
            string file = Path.Combine(Path.GetTempPath(), "TagTests-" + Guid.NewGuid().ToString("N") + ".tags");
            try
            {
                string header;
                string[] rows;
                using (var a = new Engine())
                {
                    var c = new Config();
                    c.AddTag("Flow", "Area", a.Node);
                    c.AddTag("Level", "", a.Node);
                    c.SetTag_Parameter_Value("Value", "Description", "flow, \"main\"", "Flow", "Area", a.Node);
                    c.SetTag_Parameter_Value("Value", "HighRange", 250.0, "Flow", "Area", a.Node);
                    header = c.TagCSVHeaderString(a.Node);
                    rows = c.TagCSVExport(a.Node);
                    Assert.Equal(2, rows.Length);
                    Assert.Equal(new[] { "Area.Flow,250", "Level,100" }, c.TagCSVExportWithDesiredColumns(new[] { "Tag", "Value - High Range" }, a.Node));
                    Assert.Equal(new[] { rows[0] }, c.TagCSVExportByGroup("Area", a.Node));
                    string err = "";
                    c.SaveTagConfiguration(file, a.Node, ref err);
                    Assert.Equal("Success", err);
                }
                using (var b = new Engine())
                {
                    var c = new Config();
                    Assert.Equal("2 Tags added, 0 Tags updated", c.TagCSVImport(new[] { header }.Concat(rows).ToArray(), b.Node));
                    Assert.Equal(rows, c.TagCSVExport(b.Node));
                    c.DeleteAllTags(b.Node);
                    c.LoadTagConfiguration(file, b.Node);
                    Assert.Equal(rows, c.TagCSVExport(b.Node));
                    string err = "";
                    c.TagCSVImport(new[] { "Name,Value - Units", "X,m" }, b.Node, ref err);
                    Assert.Equal("The header has no Tag column", err);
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
            using (var e = new Engine())
            {
                var c = new Config();
                string err = "";
                c.AddTag("Flow", "Area.Pumps", e.Node);
                c.AddTag("Level", "Area", e.Node);
                c.AddTag("Temp", "Other", e.Node);
                c.SetTag_Parameter_Value("Value", "TrendPoint", true, "Flow", "Area.Pumps", e.Node);
                c.SetTag_Parameter_Value("HighAlarm", "Trend Point", true, "Level", "Area", e.Node);
                Assert.Equal(new[] { "Area" }, c.GetTrendPointGroupNames("", e.Node));
                Assert.Equal(new[] { "Level" }, c.GetTrendPointTagNames("Area", e.Node));
                Assert.Equal(new[] { "Level", "Pumps.Flow" }, c.GetAllTrendPointTagNames("Area", e.Node));
                Assert.Equal(new[] { "HighAlarm" }, c.GetTrendPointParameterNames("Level", "Area", e.Node));
                c.ResetTrendXSamples(new[] { "Area.Level" }, e.Node, ref err);
                Assert.Equal("Success", err);
                c.ResetTrendXSamples(new[] { "Area.Nope" }, e.Node, ref err);
                Assert.Equal("Tag Area.Nope does not exist", err);

                Assert.Equal(1, c.AddDataLoggingGroup("Log1", e.Node));
                Assert.Equal(1, c.AddDataLoggingField("LevelField", "Area.Level.Value", "Double", 0, "Log1", e.Node));
                Assert.Equal(new[] { "LevelField" }, c.GetHistoryTagNames("Log1", e.Node));
                Assert.Equal(new[] { "Log1.LevelField" }, c.GetHistoryTagNamesFromTagName("Area.Level.Value", e.Node));
            }
        }
    }
}
