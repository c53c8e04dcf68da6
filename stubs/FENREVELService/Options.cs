// A stand-in for the engine service: service options (commands 199-204; 65 in Properties.cs). The options are one
// dictionary in EngineState; SaveOptions/LoadOptions write and read it as JSON in EngineState.OptionsFile.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.Json;
using BeldaTo;

namespace FENREVELService
{
    internal static class OptionsHandlers
    {
        /// <summary>GetOptions as CSV: {"Success", header line of names, line of values}.</summary>
        [Command(199, PackedReply = true)]
        internal static byte[] GetOptionsCSV(Request r)
        {
            return r.Ok(Csv.Line(r.State.Options.Keys), Csv.Line(r.State.Options.Values.Select(ToText)));
        }

        /// <summary>GetOptions as values.</summary>
        [Command(200, PackedReply = true)]
        internal static byte[] GetOptions(Request r)
        {
            return r.Reply(new Get_Options_Result
            {
                Success = true,
                Names = r.State.Options.Keys.ToArray(),
                FENREVELValues = r.State.Options.Values.Select(v => new FENREVEL_Value(v)).ToArray(),
            });
        }

        /// <summary>GetOption.</summary>
        [Command(201, PackedReply = true)]
        internal static byte[] GetOption(Request r)
        {
            var req = r.Read<Get_Option>();
            if (req.Name == null || !r.State.Options.TryGetValue(req.Name, out object value))
                return r.Reply(new Get_Option_Result { Success = false, ErrorString = "Option " + req.Name + " does not exist" });
            return r.Reply(new Get_Option_Result { Success = true, FENREVELValue = new FENREVEL_Value(value) });
        }

        /// <summary>OptionsCSVImport: a header line of names and a line of values, as GetOptions CSV gives them.</summary>
        [Command(202)]
        internal static byte[] OptionsCSVImport(Request r)
        {
            string[] lines = r.Read<CSV_Import>().Strings ?? new string[0];
            if (lines.Length < 2)
                return r.Error("The CSV strings need a header line of option names and a line of values");
            string[] names = Csv.Split(lines[0]);
            string[] values = Csv.Split(lines[1]);
            if (names.Length != values.Length)
                return r.Error("The CSV header has " + names.Length + " columns and the values " + values.Length);
            string error = SetAll(r.State, names, values);
            return error == null ? r.Ok() : r.Error(error);
        }

        /// <summary>SaveOptions: writes the options to the engine's options file.</summary>
        [Command(203)]
        internal static byte[] SaveOptions(Request r)
        {
            var text = r.State.Options.ToDictionary(o => o.Key, o => ToText(o.Value));
            Directory.CreateDirectory(Path.GetDirectoryName(r.State.OptionsFile));
            File.WriteAllText(r.State.OptionsFile, JsonSerializer.Serialize(text));
            r.State.LastUsedPaths["Options"] = r.State.OptionsFile;
            return r.Ok();
        }

        /// <summary>LoadOptions: reads the options back from the engine's options file.</summary>
        [Command(204)]
        internal static byte[] LoadOptions(Request r)
        {
            if (!File.Exists(r.State.OptionsFile))
                return r.Error("No saved options to load");
            var text = JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(r.State.OptionsFile));
            string error = SetAll(r.State, text.Keys.ToArray(), text.Values.ToArray());
            if (error == null)
                r.State.LastUsedPaths["Options"] = r.State.OptionsFile;
            return error == null ? r.Ok() : r.Error(error);
        }

        /// <summary>
        /// Sets each named option, converting the value to the option's type; nothing is changed when a
        /// name is unknown or a value does not convert. Returns null or the error.
        /// </summary>
        internal static string SetAll(EngineState state, string[] names, object[] values)
        {
            var converted = new object[names.Length];
            for (int i = 0; i < names.Length; i++)
            {
                if (!state.Options.TryGetValue(names[i], out object old))
                    return "Option " + names[i] + " does not exist";
                try
                {
                    // A list takes the entries sent, or the ';'-joined text the CSV and the options file hold.
                    if (old is string[])
                        SectionStore.TryConvert(values[i], old, out converted[i]);
                    else
                        converted[i] = Convert.ChangeType(values[i], old.GetType(), CultureInfo.InvariantCulture);
                }
                catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is OverflowException)
                {
                    return "Invalid value for option " + names[i] + ": " + values[i];
                }
            }
            for (int i = 0; i < names.Length; i++)
                state.Options[names[i]] = converted[i];
            return null;
        }

        private static string ToText(object value) => SectionStore.ToText(value);
    }
}
