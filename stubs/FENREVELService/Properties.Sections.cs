// A stand-in for the engine service: what the property commands (Properties.cs) give the section pages
// beyond their parameters: the lists a page shows in a list editor of its own, the rows whose Browse
// opens the dialog that picks their value, and the pages whose SetProperties is their add, which refuse
// a name that exists as the section add commands do. A security group's Tags and TrendHistory are the
// categories of the program's "Security Categories" region (PropertyForm.SecurityCSV.vb SecTagsType): tags picked in
// the tag browser, "group.field" data logging fields in the field browser.
using System.Collections.Generic;

namespace FENREVELService
{
    internal static partial class PropertiesCommands
    {
        // ClassProperty.ePropInputType of the list editors (display types).
        private const int AlarmGroupList = 3;
        private const int OPCAEAttributeList = 117;
        // The name list (ListSecTag): its tag list (TagBrowser), field list (DBFieldBrowser) and the free text driver and
        // Sparkplug B filter lists (dlgAddTag); the key/alias list: "key _:_ tag" on the tags page, else tag and id, topic
        // or alias in turn.
        private const int TagNameList = 25, FieldNameList = 66, DriverNameList = 24, KeyAliasList = 8;

        // ClassProperty.ePropInputType of the rows whose Browse opens a dialog (FENREVELProp.Browse.vb btnBrowse_Click).
        private const int AEServerName = 2, DirectoryBrowse = 14, LiveDataCloud = 40, OPCUAEndPoint = 44, OPCUAServers = 46, ReportFile = 55, TagGroup = 71;

        /// <summary>(section, parameter) -> the input type of the list editor that shows the parameter's String() as it is, or of the dialog that picks its value (PageProp); the page sends back what it holds.</summary>
        private static readonly Dictionary<(string, string), int> s_ListEditors = new Dictionary<(string, string), int>
        {
            { (SectionStore.AlarmNotification, "AlarmGroups"), AlarmGroupList },
            { (SectionStore.AEOPCServers, "AttributesForComment"), OPCAEAttributeList },
            { (SectionStore.SecurityGroups, "Tags"), TagNameList },
            { (SectionStore.SecurityGroups, "TrendHistory"), FieldNameList },
            { (SectionStore.DriverInterface, "DriversThatStartWithIncludeList"), DriverNameList },
            { (SectionStore.DriverInterface, "DriversThatStartWithDisableList"), DriverNameList },
            { (SectionStore.DriverInterface, "SpBFilterGroups"), DriverNameList },
            { (SectionStore.DriverInterface, "SpBFilterEdgeNodes"), DriverNameList },
            { (SectionStore.DriverInterface, "SpBFilterDevices"), DriverNameList },
            { (SectionStore.DriverInterface, "Tags_To_Publish"), KeyAliasList },
            { (SectionStore.DriverInterface, "OPCUAServer"), OPCUAServers },
            { (SectionStore.DriverInterface, "OPCUAEndPoint"), OPCUAEndPoint },
            { (SectionStore.AEOPCServers, "OPCClassicServer"), AEServerName },
            { (SectionStore.Report, "FilePath"), ReportFile },
            { (SectionStore.RemoteSCADAHosting, "Server"), LiveDataCloud },
        };

        /// <summary>
        /// The pages that add an item by SetProperties with Adding set (their legacy request carries the flag too,
        /// PropertyForm.SetPropertiesAndButtons.vb); the others add by their section's add command first and then set the new item's
        /// properties with Adding set.
        /// </summary>
        private static readonly HashSet<string> s_AddedBySetProperties = new HashSet<string>
        {
            "Drivers", "Alarm And Event OPC Servers", "Live Data Cloud Servers",
        };
    }
}
