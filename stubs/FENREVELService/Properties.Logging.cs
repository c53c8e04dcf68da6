// A stand-in for the engine service: the list editors and choice lists of the data logging (and its One Click
// set), recipe and data route pages, served by the property commands (Properties.cs). The lists are the section
// parameters the library edits (data logging Fields, recipe Tags, DataRouteTags: one "a|b|..." entry per row),
// shown to the page as its list editors hold them and taken back from them; the database providers are the
// library's DBProviderTypes. The data logging tag aliases ("tag|alias") go to the page's key/alias list, tag and alias
// in turn, under the name the page reads.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static partial class PropertiesCommands
    {
        // ClassProperty.ePropInputType of the list editors: the data logging field list (eList, its CSV import and
        // export), the recipe tag list (eRecipe101, its CSV import and export) and the data route list (eDataRoute,
        // its add, edit and delete).
        private const int FieldList = 5, RecipeList = 23, DataRouteList = 11;
        private const string RouteTags = "DataRouteTags";
        // The data logging page names its field list DBFields (PropertyForm.DataLoggingCSVImport.vb CSV import); the section's Fields.
        private const string FieldsName = "DBFields", Fields = "Fields";
        // The data logging page names its tag alias list DataChangeTagsWithAlias (PropertyForm.TagListCSV.xaml.vb CSV import).
        private const string AliasesName = "DataChangeTagsWithAlias", Aliases = "TagAliases";

        /// <summary>The page's editor of a section parameter that is not a plain value; null for a plain one.</summary>
        private static FENREVEL_Property PageProp(string section, string parameter, object value)
        {
            string[] entries = value as string[];
            if (s_ListEditors.TryGetValue((section, parameter), out int editor))
                return Prop(parameter, value, editor);
            if (parameter == "DBProvider" && (section == SectionStore.DataLogging || section == SectionStore.Recipe || section == SectionStore.DataRoute))
                return Choice(parameter, Enum.GetNames(typeof(Config.DBProviderTypes)), value);
            if (section == SectionStore.DataLogging && parameter == Aliases)
                return Prop(AliasesName, entries.SelectMany(e => Parts(e, 2).Take(2)).ToArray(), KeyAliasList);
            if (section == SectionStore.DataLogging && parameter == Fields)
            {
                // "field|tag|type|length", then "|True" for an insert-only field.
                string[][] rows = entries.Select(e => Parts(e, 5)).ToArray();
                return Prop(FieldsName, View(rows.Length, r => rows[r][0], r => rows[r][1].Split(','), r => rows[r][2], r => Int(rows[r][3]), r => rows[r][4] == "True"), FieldList);
            }
            if (section == SectionStore.Recipe && parameter == "Tags")
            {
                // "tag|field|type|length" (the columns of a recipe field file); a bare tag is its own field.
                string[][] rows = entries.Select(e => Parts(e, 4)).ToArray();
                return Prop(parameter, View(rows.Length, r => rows[r][1] == "" ? rows[r][0] : rows[r][1], r => rows[r][0].Split(','), r => rows[r][2], r => Int(rows[r][3])), RecipeList);
            }
            if (section == SectionStore.DataRoute && parameter == RouteTags)
            {
                // "destination|use source|source|data type|value|delay".
                string[][] rows = entries.Select(e => Parts(e, 6)).ToArray();
                return Prop(parameter, View(rows.Length, r => rows[r][0], r => rows[r][1] == "1" || rows[r][1] == "-1" || rows[r][1].Equals("True", StringComparison.OrdinalIgnoreCase),
                    r => rows[r][2], r => rows[r][3], r => rows[r][4], r => double.TryParse(rows[r][5], NumberStyles.Float, CultureInfo.InvariantCulture, out double d) ? d : 0.0), DataRouteList);
            }
            return null;
        }

        /// <summary>The page's list values (and the field and tag alias lists' names) as the section keeps them, in place.</summary>
        private static void FromPage(string section, string[] names, object[] values)
        {
            for (int i = 0; i < names.Length; i++)
            {
                if (section == SectionStore.DataLogging && names[i] == AliasesName)
                {
                    string[] pairs = values[i] as string[] ?? new string[0];
                    names[i] = Aliases;
                    values[i] = Enumerable.Range(0, pairs.Length / 2).Select(p => pairs[2 * p] + "|" + pairs[2 * p + 1]).ToArray();
                    continue;
                }
                if (!(values[i] is object[] view) || view.Length < 2)
                    continue;
                if (section == SectionStore.DataLogging && names[i] == FieldsName)
                {
                    names[i] = Fields;
                    values[i] = Entries(view, 5).Select(c => string.Join("|", c[0], Tags(c[1]), Text(c[2]), Text(c[3])) + (Convert.ToBoolean(c[4], CultureInfo.InvariantCulture) ? "|True" : "")).ToArray();
                }
                else if (section == SectionStore.Recipe && names[i] == "Tags")
                    values[i] = Entries(view, 4).Select(c => string.Join("|", Tags(c[1]), Text(c[0]), Text(c[2]), Text(c[3]))).ToArray();
                else if (section == SectionStore.DataRoute && names[i] == RouteTags)
                    values[i] = Entries(view, 6).Select(c => string.Join("|", c.Select(Text))).ToArray();
            }
        }

        /// <summary>A list as the page's list editors hold it: {3, N, then one block of N per column}.</summary>
        private static object[] View(int n, params Func<int, object>[] columns)
        {
            var view = new List<object> { 3, n };
            foreach (Func<int, object> column in columns)
                view.AddRange(Enumerable.Range(0, n).Select(column));
            return view.ToArray();
        }

        /// <summary>The rows of such a list, each its first count columns.</summary>
        private static object[][] Entries(object[] view, int count)
        {
            int n = Convert.ToInt32(view[1], CultureInfo.InvariantCulture);
            return Enumerable.Range(0, n).Select(r => Enumerable.Range(0, count).Select(c => view[2 + r + n * c]).ToArray()).ToArray();
        }

        private static string[] Parts(string entry, int count)
        {
            return (entry + new string('|', count)).Split('|');
        }

        private static int Int(string text)
        {
            return int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out int i) ? i : 0;
        }

        private static string Text(object value)
        {
            return Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
        }

        /// <summary>A row's tags (one, or several of a stored procedure's parameters), joined with ','.</summary>
        private static string Tags(object value)
        {
            return value is IEnumerable list && !(value is string) ? string.Join(",", list.Cast<object>().Select(Text)) : Text(value);
        }
    }
}
