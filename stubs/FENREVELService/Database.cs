// A stand-in for the engine service: GetDatabaseData (command 61). The stand-in queries SQLite databases
// for real (Database = the file path on the service host); the database servers of the other providers
// are not to be had here and are refused. The DataTable goes back BinaryFormatter-serialised, as the
// library reads it.
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using BeldaTo;
using Microsoft.Data.Sqlite;

namespace FENREVELService
{
    internal static class DatabaseHandlers
    {
        /// <summary>
        /// Selects FieldNames from TableOrView, filtered by the WHERE clause the library composed
        /// (HistoryCustomQuery), into a DataTable whose columns have the requested FieldDataTypes.
        /// </summary>
        [Command(61)]
        internal static byte[] GetDatabaseData(Request r)
        {
            var req = r.Read<Get_Database_Data>();
            if (req.DBProvider != Config.DBProviderTypes.SQLite.ToString())
                return Fail(r, "Database provider " + req.DBProvider + " is not available in the stand-in");
            if (!File.Exists(req.Database))
                return Fail(r, "Database " + req.Database + " not found");
            string[] fields = req.FieldNames ?? new string[0];
            string[] types = req.FieldDataTypes ?? new string[0];
            if (fields.Length == 0 || fields.Length != types.Length || string.IsNullOrEmpty(req.TableOrView))
                return Fail(r, "A table and one data type per field are required");

            var table = new DataTable(req.TableOrView);
            try
            {
                for (int i = 0; i < fields.Length; i++)
                    table.Columns.Add(fields[i], ColumnType((Config.FieldDataTypes)Enum.Parse(typeof(Config.FieldDataTypes), types[i])));
                using (var connection = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = req.Database, Mode = SqliteOpenMode.ReadOnly }.ToString()))
                {
                    connection.Open();
                    var command = connection.CreateCommand();
                    command.CommandText = "SELECT " + string.Join(", ", fields.Select(Quote)) + " FROM " + Quote(req.TableOrView) + " " + (req.HistoryCustomQuery ?? "");
                    using (var reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var row = table.NewRow();
                            for (int i = 0; i < fields.Length; i++)
                                row[i] = reader.IsDBNull(i) ? DBNull.Value : Convert.ChangeType(reader.GetValue(i), table.Columns[i].DataType, CultureInfo.InvariantCulture);
                            table.Rows.Add(row);
                        }
                    }
                }
            }
            catch (Exception ex) when (ex is SqliteException || ex is ArgumentException || ex is FormatException || ex is InvalidCastException || ex is OverflowException)
            {
                return Fail(r, "Error querying the database: " + ex.Message);
            }

            var stream = new MemoryStream();
#pragma warning disable SYSLIB0011 // the library reads the table with BinaryFormatter
            new BinaryFormatter().Serialize(stream, table);
#pragma warning restore SYSLIB0011
            return r.Reply(new Get_Database_Data_Response { Success = true, ErrorString = "", DataAsBytes = stream.ToArray() });
        }

        private static byte[] Fail(Request r, string message) =>
            r.Reply(new Get_Database_Data_Response { Success = false, ErrorString = message });

        private static string Quote(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

        private static Type ColumnType(Config.FieldDataTypes type)
        {
            switch (type)
            {
                case Config.FieldDataTypes.BooleanData: return typeof(bool);
                case Config.FieldDataTypes.IntegerData: return typeof(int);
                case Config.FieldDataTypes.StringData: return typeof(string);
                case Config.FieldDataTypes.DateTimeData: return typeof(DateTime);
                case Config.FieldDataTypes.SingleFloatData: return typeof(float);
                case Config.FieldDataTypes.LongInteger: return typeof(long);
                case Config.FieldDataTypes.ShortInteger: return typeof(short);
                case Config.FieldDataTypes.SByteInteger: return typeof(sbyte);
                default: return typeof(double);
            }
        }
    }
}
