// A stand-in for the engine service: the CSV text of its imports and exports (tags, sections, options,
// users, AB tag export files), one line per string; a cell with a comma, quote or line break is quoted.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace FENREVELService
{
    internal static class Csv
    {
        internal static string Cell(object v)
        {
            string s;
            if (v == null)
                s = "";
            else if (v is IFormattable f)
                s = f.ToString(null, CultureInfo.InvariantCulture);
            else
                s = v.ToString();
            if (s.IndexOfAny(new[] { ',', '"', '\r', '\n' }) >= 0)
                s = "\"" + s.Replace("\"", "\"\"") + "\"";
            return s;
        }

        internal static string Line(IEnumerable<object> cells) => string.Join(",", cells.Select(Cell));

        /// <summary>Splits one CSV line, honouring double quotes.</summary>
        internal static string[] Split(string line)
        {
            var cells = new List<string>();
            var cell = new StringBuilder();
            bool quoted = false;
            for (int i = 0; i < (line ?? "").Length; i++)
            {
                char c = line[i];
                if (quoted)
                {
                    if (c == '"' && i + 1 < line.Length && line[i + 1] == '"')
                    {
                        cell.Append('"');
                        i++;
                    }
                    else if (c == '"')
                        quoted = false;
                    else
                        cell.Append(c);
                }
                else if (c == '"')
                    quoted = true;
                else if (c == ',')
                {
                    cells.Add(cell.ToString());
                    cell.Clear();
                }
                else
                    cell.Append(c);
            }
            cells.Add(cell.ToString());
            return cells.ToArray();
        }
    }
}
