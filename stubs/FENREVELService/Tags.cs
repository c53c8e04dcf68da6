// A stand-in for the engine service: the tag model shared by the tag handlers:
// the parameters and properties every tag has, with their defaults, tag and group paths, CSV columns
// and the row import that TagCSVImport and SetTagProperties share.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace FENREVELService
{
    /// <summary>One tag: the parameter.property values set on it, by "Parameter.Property" key, and when each parameter's Value last changed.</summary>
    internal class TagRecord
    {
        internal readonly Dictionary<string, object> Values = new Dictionary<string, object>(StringComparer.Ordinal);
        internal readonly DateTime[] ValueChanged = Enumerable.Repeat(DateTime.Now, TagTree.Parameters.Length).ToArray();
    }

    internal static class TagTree
    {
        /// <summary>The parameters of every tag (GetTag_Parameter_Strings order): name, CSV name, the tags page's prefix when another.</summary>
        internal static readonly string[][] Parameters =
        {
            new[] { "Value", "Value" },
            new[] { "HighHighAlarm", "High High Alarm", "HiHi" },
            new[] { "HighAlarm", "High Alarm", "Hi" },
            new[] { "LowAlarm", "Low Alarm", "Lo" },
            new[] { "LowLowAlarm", "Low Low Alarm", "LoLo" },
            new[] { "DigitalAlarm", "Digital Alarm", "Dig" },
            new[] { "ROCAlarm", "ROC Alarm", "ROC" },
        };

        /// <summary>The properties of every parameter (GetParameter_Property_Strings order): name, CSV name, the tags page's name when another.</summary>
        internal static readonly string[][] Properties =
        {
            new[] { "Value", "Value" },
            new[] { "DataType", "Data Type" },
            new[] { "DataSource", "Source", "ParameterSource" },
            new[] { "Description", "Description", "Desc" },
            new[] { "Units", "Units" },
            new[] { "HighRange", "High Range" },
            new[] { "LowRange", "Low Range" },
            new[] { "Enable", "Enable", "AlarmEnable" },
            new[] { "Priority", "Priority" },
            new[] { "Text", "Text" },
            new[] { "TrendPoint", "Trend Point" },
            new[] { "TagID", "TagID" },
            new[] { "DriverInterface", "Driver Interface" },
            new[] { "PollingRate", "Driver Interface Polling Rate" },
            new[] { "ABAddress", "AB Address" },
            new[] { "ABLogixDataType", "AB Logix Data Type" },
            new[] { "OPCItem", "OPC Item" },
            new[] { "OPCUANodeID", "OPC UA Node ID" },
        };

        /// <summary>The value a property reads as until it is set; its type is the property's type.</summary>
        private static readonly object[] Defaults = { 0.0, "Double", "Value", "", "", 100.0, 0.0, false, 0, "", false, "", "", 1.0, "", "", "", "" };

        internal const string TagColumn = "Tag";
        internal const string LastColumn = "Last Column";

        // ---- names and paths ----

        /// <summary>The full path of Name under Group ("" is the root).</summary>
        internal static string Full(string group, string name)
        {
            return string.IsNullOrEmpty(group) ? (name ?? "") : group + "." + name;
        }

        /// <summary>The group path of a full tag or group name: everything before the last dot.</summary>
        internal static string GroupOf(string full)
        {
            int dot = full.LastIndexOf('.');
            return dot > 0 ? full.Substring(0, dot) : "";
        }

        /// <summary>Whether full lies in group: directly, or at any depth when deep.</summary>
        internal static bool InGroup(string full, string group, bool deep)
        {
            if (deep)
                return string.IsNullOrEmpty(group) || full.StartsWith(group + ".", StringComparison.Ordinal);
            return GroupOf(full) == (group ?? "");
        }

        /// <summary>Full's name as seen from group.</summary>
        internal static string Relative(string full, string group)
        {
            return string.IsNullOrEmpty(group) ? full : full.Substring(group.Length + 1);
        }

        /// <summary>Adds a group path and every parent of it.</summary>
        internal static void EnsureGroup(EngineState s, string path)
        {
            for (string g = path; !string.IsNullOrEmpty(g) && s.TagGroups.Add(g); g = GroupOf(g))
            {
            }
        }

        /// <summary>Adds a tag with default values, creating its groups; false when it exists already.</summary>
        internal static bool AddTag(EngineState s, string full)
        {
            if (s.Tags.ContainsKey(full))
                return false;
            EnsureGroup(s, GroupOf(full));
            s.Tags[full] = new TagRecord();
            return true;
        }

        // ---- parameters and properties ----

        /// <summary>The index of a parameter or property by any of its names, -1 when unknown.</summary>
        private static int IndexOf(string[][] table, string name)
        {
            for (int i = 0; i < table.Length; i++)
                if (table[i].Any(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)))
                    return i;
            return -1;
        }

        /// <summary>The name the tags page gives a parameter (its prefix) or a property.</summary>
        internal static string PageName(string[] row) => row[row.Length > 2 ? 2 : 0];

        internal static int ParameterIndex(string name) => IndexOf(Parameters, name);

        internal static int PropertyIndex(string name) => IndexOf(Properties, name);

        private static string Key(int p, int q) => Parameters[p][0] + "." + Properties[q][0];

        internal static object Get(TagRecord t, int p, int q)
        {
            return t.Values.TryGetValue(Key(p, q), out object v) ? v : Defaults[q];
        }

        internal static void Set(TagRecord t, int p, int q, object value)
        {
            if (q == PropertyIndex("Value") && !Equals(Get(t, p, q), value))
                t.ValueChanged[p] = DateTime.Now;
            t.Values[Key(p, q)] = value;
        }

        /// <summary>Sets Parameter.Property of a tag; null when done, else the error message.</summary>
        internal static string Set(EngineState s, string full, string parameter, string property, object value)
        {
            if (!s.Tags.TryGetValue(full, out TagRecord t))
                return "Tag " + full + " does not exist";
            int p = ParameterIndex(parameter);
            if (p < 0)
                return "Invalid Parameter " + parameter;
            int q = PropertyIndex(property);
            if (q < 0)
                return "Invalid Property " + property + " of Parameter " + parameter;
            Set(t, p, q, value);
            return null;
        }

        internal static bool GetBool(TagRecord t, string parameter, string property)
        {
            return Get(t, ParameterIndex(parameter), PropertyIndex(property)) is bool b && b;
        }

        /// <summary>Names of the tag's parameters whose Trend Point is on.</summary>
        internal static string[] TrendParameters(TagRecord t)
        {
            int q = PropertyIndex("TrendPoint");
            return Enumerable.Range(0, Parameters.Length).Where(p => Get(t, p, q) is bool b && b).Select(p => Parameters[p][0]).ToArray();
        }

        internal static bool IsTrendPoint(TagRecord t) => TrendParameters(t).Length > 0;

        // ---- CSV columns ----

        /// <summary>Every column of the tag CSV: Tag, one per parameter and property, Last Column.</summary>
        internal static string[] Columns()
        {
            var cols = new List<string> { TagColumn };
            foreach (string[] p in Parameters)
                foreach (string[] q in Properties)
                    cols.Add(p[1] + " - " + q[1]);
            cols.Add(LastColumn);
            return cols.ToArray();
        }

        /// <summary>The parameter and property a column stands for ("Value - Data Type" or "Value.DataType").</summary>
        internal static bool TryColumn(string column, out int p, out int q)
        {
            p = q = -1;
            if (column == null)
                return false;
            string[] parts = column.Split(new[] { " - " }, 2, StringSplitOptions.None);
            if (parts.Length != 2)
                parts = column.Split(new[] { '.' }, 2);
            if (parts.Length != 2)
                return false;
            p = ParameterIndex(parts[0].Trim());
            q = PropertyIndex(parts[1].Trim());
            return p >= 0 && q >= 0;
        }

        /// <summary>The columns asked for, in header order; all of them when none are asked for.</summary>
        internal static string[] SelectColumns(string[] desired)
        {
            string[] all = Columns();
            if (desired == null || desired.Length == 0)
                return all;
            return all.Where(c => desired.Any(d => string.Equals(d, c, StringComparison.OrdinalIgnoreCase)
                || (TryColumn(d, out int dp, out int dq) && TryColumn(c, out int cp, out int cq) && dp == cp && dq == cq))).ToArray();
        }

        /// <summary>The value of one column for a tag.</summary>
        internal static object Cell(string full, TagRecord t, string column)
        {
            if (column == TagColumn)
                return full;
            if (column == LastColumn)
                return LastColumn;
            return TryColumn(column, out int p, out int q) ? Get(t, p, q) : null;
        }

        /// <summary>A CSV cell as a value of the property's type; the text itself when it does not parse.</summary>
        private static object ParseCell(string text, int q)
        {
            object def = Defaults[q];
            if (def is double && double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double d))
                return d;
            if (def is int && int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out int i))
                return i;
            if (def is bool && bool.TryParse(text, out bool b))
                return b;
            return text;
        }

        // ---- import ----

        /// <summary>
        /// Imports rows under a header row that names the columns (TagCSVImport, SetTagProperties): a
        /// tag that exists is updated, one that does not is added. Cells given as text are read as the
        /// property's type. Returns the reply: {"Success", summary} or {"Error", message}.
        /// </summary>
        internal static string[] Import(EngineState s, object[] header, IEnumerable<object[]> rows, bool cellsAreText)
        {
            if (header == null)
                return new[] { "Error", "No header row was given" };
            string[] cols = header.Select(h => Convert.ToString(h, CultureInfo.InvariantCulture)?.Trim()).ToArray();
            int tagCol = Array.IndexOf(cols, TagColumn);
            if (tagCol < 0)
                return new[] { "Error", "The header has no Tag column" };
            int added = 0, updated = 0, skipped = 0;
            foreach (object[] row in rows)
            {
                string name = row != null && tagCol < row.Length ? Convert.ToString(row[tagCol], CultureInfo.InvariantCulture) : "";
                if (string.IsNullOrWhiteSpace(name))
                {
                    skipped++;
                    continue;
                }
                if (AddTag(s, name))
                    added++;
                else
                    updated++;
                TagRecord t = s.Tags[name];
                for (int c = 0; c < cols.Length && c < row.Length; c++)
                {
                    if (c == tagCol || !TryColumn(cols[c], out int p, out int q))
                        continue;
                    Set(t, p, q, cellsAreText ? ParseCell(Convert.ToString(row[c], CultureInfo.InvariantCulture), q) : row[c]);
                }
            }
            string summary = added + " Tags added, " + updated + " Tags updated";
            if (skipped > 0)
                summary += ", " + skipped + " rows without a Tag name skipped";
            return new[] { "Success", summary };
        }
    }
}
