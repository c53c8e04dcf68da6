// A stand-in for the engine service: the state of the configuration sections.
// Each section is one SectionStore of named groups holding parameter -> value; the parameter lists
// and their defaults are the stand-in's own (a default's type is the parameter's type; the alarm notification
// group's are the settings of its page, Properties.AlarmNotification.cs). Data logging and
// recipe lines end in Enabled, which every group fills: the program drops a CSV line that ends in an empty cell.
using System;
using System.Collections.Generic;
using System.Linq;

namespace FENREVELService
{
    partial class EngineState
    {
        /// <summary>The configuration sections by name.</summary>
        internal readonly Dictionary<string, SectionStore> Sections = new Dictionary<string, SectionStore>
        {
            { SectionStore.DataLogging, new SectionStore("LoggingRate", 1.0, "DBProvider", "SQLite", "DBName", "", "TableName", "", "Fields", new string[0], "TagAliases", new string[0], "StoredProcedureLogging", false, "Enabled", false) { NameColumn = "Logging Group Name" } },
            { SectionStore.AlarmLogging, new SectionStore("Enabled", false, "DBProvider", "SQLite", "DBName", "", "TableName", "") },
            { SectionStore.AlarmNotification, new SectionStore(PropertiesCommands.NotificationParameters()) },
            { SectionStore.Recipe, new SectionStore("DBProvider", "SQLite", "TableName", "", "Tags", new string[0], "UseStoredProcedure", false, "Enabled", false) { NameColumn = "Recipe Name" } },
            { SectionStore.Report, new SectionStore("Enabled", false, "ReportType", "PDF", "FilePath", "", "Tags", new string[0]) },
            { SectionStore.UDPBroadcast, new SectionStore("Enabled", false, "IPAddress", "", "Port", 0, "Tags", new string[0]) },
            { SectionStore.UDPReceive, new SectionStore("Enabled", false, "Port", 0) },
            { SectionStore.RemoteSCADAHosting, new SectionStore("EnableHosting", false, "Server", "", "HostingName", "", "Port", 58727) },
            { SectionStore.AEOPCServers, new SectionStore("AttributesForComment", new string[0], "ClassicOPC", false, "OPCClassicServer", "") },
            { SectionStore.DriverInterface, new SectionStore("Driver", "", "Enabled", false, "IPAddress", "", "OPCUAServer", "", "OPCUAEndPoint", "",
                "DriversThatStartWithIncludeList", new string[0], "DriversThatStartWithDisableList", new string[0], "SpBFilterGroups", new string[0],
                "SpBFilterEdgeNodes", new string[0], "SpBFilterDevices", new string[0], "Tags_To_Publish", new string[0]) },
            { SectionStore.SecurityGroups, new SectionStore("Description", "", "AllowRead", true, "AllowWrite", true, "Tags", new string[0], "TrendHistory", new string[0]) },
            { SectionStore.DataRoute, new SectionStore("Enabled", false, "DBProvider", "SQLite", "Server", "", "Database", "", "TableName", "", "DataRouteTags", new string[0]) },
        };

        /// <summary>The driver (type) of each driver interface, in the order of its names.</summary>
        internal string[] DriverTypes()
        {
            SectionStore drivers = Sections[SectionStore.DriverInterface];
            return drivers.Names().Select(d => Convert.ToString(drivers.Get(d, "Driver", out string unused))).ToArray();
        }

        /// <summary>The configuration file each section (by store name, or "Tags", "Options", ...) last saved or loaded.</summary>
        internal readonly Dictionary<string, string> LastUsedPaths = new Dictionary<string, string>(StringComparer.Ordinal);

        /// <summary>The security group of each user defined by a users CSV import; the password is in the core's users.</summary>
        internal readonly Dictionary<string, string> UserGroups = new Dictionary<string, string>(StringComparer.Ordinal);
    }
}
