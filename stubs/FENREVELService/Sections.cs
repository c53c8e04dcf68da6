// A stand-in for the engine service: one plain in-memory store of a configuration section (data
// logging, alarm logging, ... driver interfaces, security groups). A section holds named groups, each
// a parameter -> value dictionary; "Name" is the first parameter and is the group's name. The CSV
// form is a header of the parameter names and one line of values per group, arrays joined with ';'.
// Save writes that CSV to a file on this host (a bare name in the configuration files directory), Load reads it
// back in place of the section.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace FENREVELService
{
    internal class SectionStore
    {
        internal const string DataLogging = "DataLogging";
        internal const string AlarmLogging = "AlarmLogging";
        internal const string AlarmNotification = "AlarmNotification";
        internal const string Recipe = "Recipe";
        internal const string Report = "Report";
        internal const string UDPBroadcast = "UDPBroadcast";
        internal const string UDPReceive = "UDPReceive";
        internal const string RemoteSCADAHosting = "RemoteSCADAHosting";
        internal const string AEOPCServers = "AEOPCServers";
        internal const string DriverInterface = "DriverInterface";
        internal const string SecurityGroups = "SecurityGroups";
        internal const string DataRoute = "DataRoute";

        internal const string NameParameter = "Name";

        private readonly List<string> m_Parameters = new List<string> { NameParameter };
        private readonly Dictionary<string, object> m_Defaults = new Dictionary<string, object>(StringComparer.Ordinal);
        // Groups in the order they were added: name -> parameter -> value (Name itself is the key).
        private readonly List<KeyValuePair<string, Dictionary<string, object>>> m_Groups = new List<KeyValuePair<string, Dictionary<string, object>>>();

        /// <summary>The parameters after Name, as pairs of name and default value.</summary>
        internal SectionStore(params object[] parametersAndDefaults)
        {
            for (int i = 0; i < parametersAndDefaults.Length; i += 2)
            {
                m_Parameters.Add((string)parametersAndDefaults[i]);
                m_Defaults[(string)parametersAndDefaults[i]] = parametersAndDefaults[i + 1];
            }
        }

        internal string[] Parameters { get { return m_Parameters.ToArray(); } }

        /// <summary>The heading of the Name column in the CSV header ("Logging Group Name", "Recipe Name", ...); imports take either.</summary>
        internal string NameColumn { get; set; } = NameParameter;

        /// <summary>The value a parameter of a new group starts with ("" for Name); its type is the parameter's type.</summary>
        internal object Default(string parameter)
        {
            return parameter == NameParameter ? "" : m_Defaults[parameter];
        }

        internal string[] Names()
        {
            return m_Groups.Select(g => g.Key).ToArray();
        }

        internal bool Exists(string group)
        {
            return Find(group) >= 0;
        }

        /// <summary>Adds a group with default values; null when done, else the error text.</summary>
        internal string Add(string group)
        {
            if (string.IsNullOrEmpty(group))
                return "A group name is required";
            if (Exists(group))
                return "Group " + group + " already exists";
            var values = new Dictionary<string, object>(StringComparer.Ordinal);
            foreach (var d in m_Defaults)
                values[d.Key] = d.Value is string[] ? new string[0] : d.Value;
            m_Groups.Add(new KeyValuePair<string, Dictionary<string, object>>(group, values));
            return null;
        }

        internal string Remove(string group)
        {
            int i = Find(group);
            if (i < 0)
                return NotFound(group);
            m_Groups.RemoveAt(i);
            return null;
        }

        internal void Clear()
        {
            m_Groups.Clear();
        }

        /// <summary>The value of one parameter of a group; the error text in error when there is none.</summary>
        internal object Get(string group, string parameter, out string error)
        {
            int i = Find(group);
            error = i < 0 ? NotFound(group) : !m_Parameters.Contains(parameter) ? "Invalid parameter " + parameter : null;
            if (error != null)
                return null;
            return parameter == NameParameter ? m_Groups[i].Key : m_Groups[i].Value[parameter];
        }

        /// <summary>All values of a group in the order of Parameters; null with the error text when there is no such group.</summary>
        internal object[] GetAll(string group, out string error)
        {
            int i = Find(group);
            error = i < 0 ? NotFound(group) : null;
            if (error != null)
                return null;
            return m_Parameters.Select(p => p == NameParameter ? m_Groups[i].Key : m_Groups[i].Value[p]).ToArray();
        }

        /// <summary>Sets parameters of a group, all or none; setting Name renames the group. Null when done, else the error text.</summary>
        internal string Set(string group, string[] parameters, object[] values)
        {
            int i = Find(group);
            if (i < 0)
                return NotFound(group);
            if (parameters == null || values == null || parameters.Length != values.Length)
                return "The number of parameters and values differ";
            string name = m_Groups[i].Key;
            var changed = new Dictionary<string, object>(m_Groups[i].Value, StringComparer.Ordinal);
            for (int p = 0; p < parameters.Length; p++)
            {
                if (parameters[p] == NameParameter)
                {
                    name = Convert.ToString(values[p], CultureInfo.InvariantCulture);
                    if (string.IsNullOrEmpty(name) || (name != m_Groups[i].Key && Exists(name)))
                        return "Cannot rename group " + m_Groups[i].Key + " to " + name;
                    continue;
                }
                if (parameters[p] == null || !m_Defaults.ContainsKey(parameters[p]))
                    return "Invalid parameter " + parameters[p];
                object converted;
                if (!TryConvert(values[p], m_Defaults[parameters[p]], out converted))
                    return "Invalid value for parameter " + parameters[p];
                changed[parameters[p]] = converted;
            }
            m_Groups[i] = new KeyValuePair<string, Dictionary<string, object>>(name, changed);
            return null;
        }

        internal string Header()
        {
            return Csv.Line(new[] { NameColumn }.Concat(m_Parameters.Skip(1)));
        }

        /// <summary>One CSV line per group, in the order of Header.</summary>
        internal string[] Export()
        {
            return m_Groups.Select(g => Csv.Line(GetAll(g.Key, out string unused).Select(ToText))).ToArray();
        }

        /// <summary>
        /// Imports a header line and group lines: the header names the columns (Name is required, the
        /// others any of Parameters); a group that exists is updated, else added. Nothing is changed when
        /// a line is wrong. Returns the summary, or null with the error text.
        /// </summary>
        internal string Import(string[] lines, out string error)
        {
            error = null;
            lines = (lines ?? new string[0]).Where(l => !string.IsNullOrWhiteSpace(l)).ToArray();
            if (lines.Length == 0)
            {
                error = "No CSV strings to import";
                return null;
            }
            // A file written as a header and an export that was only the header repeats the header: skip the repeat.
            string header = lines[0];
            lines = lines.Where((l, i) => i == 0 || l != header).ToArray();
            string[] columns = Csv.Split(lines[0]).Select(c => c == NameColumn ? NameParameter : c).ToArray();
            int nameColumn = Array.IndexOf(columns, NameParameter);
            if (nameColumn < 0)
            {
                error = "The header must have a Name column";
                return null;
            }
            string unknown = columns.FirstOrDefault(c => !m_Parameters.Contains(c));
            if (unknown != null)
            {
                error = "Unknown column " + unknown;
                return null;
            }
            var rows = new List<string[]>();
            for (int l = 1; l < lines.Length; l++)
            {
                string[] cells = Csv.Split(lines[l]);
                if (cells.Length != columns.Length || string.IsNullOrEmpty(cells[nameColumn]))
                {
                    error = "Line " + (l + 1) + " does not match the header or has no name";
                    return null;
                }
                for (int c = 0; c < columns.Length; c++)
                {
                    if (c != nameColumn && !TryConvert(cells[c], m_Defaults[columns[c]], out object unused))
                    {
                        error = "Line " + (l + 1) + ": invalid value for " + columns[c];
                        return null;
                    }
                }
                rows.Add(cells);
            }
            int added = 0, updated = 0;
            foreach (string[] cells in rows)
            {
                string group = cells[nameColumn];
                if (Exists(group))
                    updated++;
                else
                {
                    Add(group);
                    added++;
                }
                string[] parameters = columns.Where((c, i) => i != nameColumn).ToArray();
                object[] values = cells.Where((c, i) => i != nameColumn).Cast<object>().ToArray();
                Set(group, parameters, values);
            }
            return added + " added, " + updated + " updated";
        }

        /// <summary>Writes the section as CSV to a file on this host. Null when done, else the error text.</summary>
        internal string Save(string path)
        {
            if (string.IsNullOrEmpty(path))
                return "A configuration file path is required";
            try
            {
                File.WriteAllLines(FileHandlers.ConfigFile(path), new[] { Header() }.Concat(Export()), Encoding.UTF8);
                return null;
            }
            catch (Exception ex)
            {
                return "Cannot save " + path + ": " + ex.Message;
            }
        }

        /// <summary>Replaces the section by the groups in a file Save wrote. Null when done, else the error text.</summary>
        internal string Load(string path)
        {
            string file = FileHandlers.ConfigFile(path);
            if (string.IsNullOrEmpty(path) || !File.Exists(file))
                return "Configuration file " + path + " does not exist";
            string[] lines;
            try
            {
                lines = File.ReadAllLines(file, Encoding.UTF8);
            }
            catch (Exception ex)
            {
                return "Cannot load " + path + ": " + ex.Message;
            }
            var saved = m_Groups.ToList();
            Clear();
            Import(lines, out string error);
            if (error != null)
            {
                m_Groups.AddRange(saved);
                return "Cannot load " + path + ": " + error;
            }
            return null;
        }

        private int Find(string group)
        {
            return m_Groups.FindIndex(g => g.Key == group);
        }

        internal static string NotFound(string group)
        {
            return "Group " + group + " does not exist";
        }

        /// <summary>Converts a value or its CSV text to the type of the parameter's default.</summary>
        internal static bool TryConvert(object value, object defaultValue, out object converted)
        {
            converted = null;
            try
            {
                if (defaultValue is string[])
                {
                    if (value is string[])
                        converted = value;
                    else if (value is object[])
                        converted = ((object[])value).Select(o => Convert.ToString(o, CultureInfo.InvariantCulture)).ToArray();
                    else
                    {
                        string text = Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
                        converted = text.Length == 0 ? new string[0] : text.Split(';');
                    }
                    return true;
                }
                if (value == null)
                    return false;
                if (defaultValue is bool && value is string)
                {
                    converted = bool.Parse((string)value);
                    return true;
                }
                converted = Convert.ChangeType(value, defaultValue.GetType(), CultureInfo.InvariantCulture);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        internal static string ToText(object value)
        {
            if (value is string[])
                return string.Join(";", (string[])value);
            if (value is double)
                return ((double)value).ToString("R", CultureInfo.InvariantCulture);
            return Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
        }
    }
}
