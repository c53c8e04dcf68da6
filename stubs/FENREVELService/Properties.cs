// A stand-in for the engine service: the property commands every configuration page of the program
// uses, 65 (Config_Values) and 384 (Config_Values_with_Encryption), packed as 1065 / 1384. The
// request names a ConfigType and a method: GetDefaultProperties, GetListViewNames, GetProperties or
// SetProperties. The properties are the parameters and defaults of the state the library's own
// commands use (the section stores, the tags, the users, the options), so the program and the
// library edit one state. System Status and License are read-only views of the runtime,
// system-error and unlicensed state (Properties.Status.cs). The alarm notification and report pages also get their test buttons.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using BeldaTo;
using ProtoBuf;

namespace FENREVELService
{
    internal static partial class PropertiesCommands
    {
        private const string OneClick = "One Click Data Logging";
        private const string BaseGroup = "DBBaseGroupName";
        // ClassProperty.ePropInputType of the program's list editors, buttons and licence page fields.
        private const int ENone = 115;
        private const int UDPBroadcastList = 140;
        private const int UDPReceiveList = 141;
        private const int TestEmail = 74;
        private const int TestSMS = 75;
        private const int EnableAllEvents = 19;
        private const int DisableAllEvents = 15;
        private const int WriteValue = 83;
        private const int LicActivateDemo = 30, LicCodeCopy = 31, LicElectronicAct = 32, LicKeySave = 33, LicManualAct = 34, LicMoveLic = 35, LicUpdateLic = 36;
        private const int UpdateVersion = 81;
        private const int FileBrowse = 21;
        private const int ABAddress = 1, Calc = 6, JSONStructure = 28, OPCItem = 42, OPCUAItem = 45;

        /// <summary>The buttons of a page (tests, the security page's "Enable All" and "Disable All", the tags page's "Write Value"): properties shown with no value, left out when the page sets its properties.</summary>
        private static readonly Dictionary<string, (string Name, int InputType)[]> s_Buttons = new Dictionary<string, (string, int)[]>
        {
            { "Alarm Notification", new[] { ("TestEmail", TestEmail), ("TestSMS", TestSMS), ("TestVoice", TestVoice), ("VerifySMSFromNumber", VerifyFromNumber), ("VerifyVoiceFromNumber", VerifyFromNumber) } },
            { "Reports", new[] { ("TestReportEmail", TestEmail) } },
            { "Security", new[] { ("EnableAll", EnableAllEvents), ("DisableAll", DisableAllEvents) } },
            { "Tags", new[] { ("Value_WriteValue", WriteValue) } },
        };

        /// <summary>ConfigType -> the section store that holds its items.</summary>
        private static readonly Dictionary<string, string> s_Stores = new Dictionary<string, string>
        {
            { "Drivers", SectionStore.DriverInterface },
            { "Data Logging", SectionStore.DataLogging },
            { OneClick, SectionStore.DataLogging },
            { "Alarm Logging", SectionStore.AlarmLogging },
            { "Alarm Notification", SectionStore.AlarmNotification },
            { "Alarm And Event OPC Servers", SectionStore.AEOPCServers },
            { "Reports", SectionStore.Report },
            { "Recipes", SectionStore.Recipe },
            { "Data Route", SectionStore.DataRoute },
            { "Live Data Cloud Servers", SectionStore.RemoteSCADAHosting },
            { "Security", SectionStore.SecurityGroups },
        };

        /// <summary>
        /// Config_Values (65) or Config_Values_with_Encryption (384); the reply is the matching
        /// Config_Values_Result[_with_Encryption], its packed value the method's answer.
        /// </summary>
        [Command(65, PackedReply = true)]
        [Command(384, PackedReply = true)]
        internal static byte[] ConfigValues(Request r)
        {
            bool encrypted = r.Packet.CommandNumber % 1000 == 384;
            string type;
            byte[] packed;
            if (encrypted)
            {
                var req = r.Read<Config_Values_with_Encryption>();
                type = req.ConfigType;
                packed = req.GetPackedValueFromRequest();
            }
            else
            {
                var req = r.Read<Config_Values>();
                type = req.ConfigType;
                packed = req.PackedValueFromRequest;
            }
            var sub = Read<Config_Sub_Values>(packed);
            byte[] answer = Dispatch(r, type ?? "", sub, out string error);
            if (encrypted)
                return r.Reply(error == null ? new Config_Values_Result_with_Encryption(answer ?? new byte[0]) { Success = true, ErrorString = "" }
                    : new Config_Values_Result_with_Encryption { Success = false, ErrorString = error });
            return r.Reply(new Config_Values_Result { Success = error == null, ErrorString = error ?? "", PackedValueFromResponse = answer });
        }

        private static byte[] Dispatch(Request r, string type, Config_Sub_Values sub, out string error)
        {
            error = null;
            switch (sub.MethodName)
            {
                case "GetDefaultProperties":
                    return Bytes(Properties(r, type, null, out error));
                case "GetProperties":
                    string item = Read<string>(sub.PackedValueFromRequest) ?? "";
                    FENREVEL_Property[] props = Properties(r, type, item, out error);
                    if (type != "Tags" || error != null)
                        return Bytes(props);
                    SectionStore drivers = r.State.Sections[SectionStore.DriverInterface];
                    return Bytes(new Get_All_Data_For_A_Tag_Result
                    {
                        Success = true,
                        ErrorString = "",
                        FENREVELProperties = props,
                        DriverNames = drivers.Names(),
                        DriverTypes = r.State.DriverTypes(),
                    });
                case "GetListViewNames":
                    return ListViewNames(r.State, type, out error);
                case "SetProperties":
                    error = SetProperties(r.State, type, Read<Config_SetProperties>(sub.PackedValueFromRequest), sub.Version);
                    return null;
            }
            error = "Method " + sub.MethodName + " is not supported by the stand-in";
            return null;
        }

        /// <summary>The properties of a page: the defaults when item is null, else the values of that item.</summary>
        private static FENREVEL_Property[] Properties(Request r, string type, string item, out string error)
        {
            error = null;
            EngineState s = r.State;
            switch (type)
            {
                case "Tags":
                    TagRecord t = new TagRecord();
                    if (item != null && !s.Tags.TryGetValue(item, out t))
                        break;
                    return TagProperties(s, item, t);
                case "Users":
                    if (item != null && !s.Users.ContainsKey(item))
                        break;
                    return User(s, item);
                case "Options":
                    // The configuration file paths pick a file, the other paths (log files, retained values) a folder.
                    return s.Options.Select(o => Prop(o.Key, o.Value, o.Key == "MQTTBrokerTopicAliases" ? KeyAliasList : o.Key.EndsWith("ConfigurationFilePath", StringComparison.Ordinal) ? FileBrowse
                        : o.Key.EndsWith("Path", StringComparison.Ordinal) ? DirectoryBrowse : ENone)).ToArray();
                case "System Status":
                    return SystemStatus(r, item);
                case "License":
                    return License();
                case "UDP Broadcast":
                    SectionStore b = s.Sections[SectionStore.UDPBroadcast];
                    object[] clients = { b.Names().Select(n => (string)b.Get(n, "IPAddress", out string unused)).ToArray(), b.Names().Select(n => (int)b.Get(n, "Port", out string unused)).ToArray() };
                    return new[] { Prop("ClientIPsAndPorts", clients, UDPBroadcastList) };
                case "UDP Receive":
                    SectionStore u = s.Sections[SectionStore.UDPReceive];
                    return new[] { Prop("PortNumbers", u.Names().Select(n => (int)u.Get(n, "Port", out string unused)).ToArray(), UDPReceiveList) };
                default:
                    if (!s_Stores.TryGetValue(type, out string name))
                    {
                        error = "Configuration type " + type + " is not supported by the stand-in";
                        return null;
                    }
                    SectionStore store = s.Sections[name];
                    object[] values = item == null ? store.Parameters.Select(store.Default).ToArray() : store.GetAll(item, out error);
                    if (error != null)
                        return null;
                    // A list goes as its ';'-joined text (the page shows a value in a text box and sends that text back),
                    // but for the pages' list editors and choice lists (PageProp).
                    var list = store.Parameters.Select((p, i) => PageProp(name, p, values[i]) ?? Prop(p, values[i] is string[] a ? SectionStore.ToText(a) : values[i])).ToList();
                    if (type == OneClick)
                        list[0] = Prop(BaseGroup, values[0], TagGroup);
                    if (s_Buttons.TryGetValue(type, out var buttons))
                        list.AddRange(buttons.Select(b => Prop(b.Name, "", b.InputType)));
                    return type == "Alarm Notification" ? NotificationPage(item, list) : InTab(type, item, list);
            }
            error = type + " " + item + " does not exist";
            return null;
        }

        private static byte[] ListViewNames(EngineState s, string type, out string error)
        {
            error = null;
            if (type == "Users")
                return Bytes(s.Users.Keys.ToArray());
            if (type == "SecEnableNames")
            {
                // The security group switches that "enable all" turns on, and those it turns off (off by default).
                // Protobuf sends an empty list as nothing, which the page cannot loop over: an empty list goes
                // as one blank name, which the page skips.
                SectionStore groups = s.Sections[SectionStore.SecurityGroups];
                string[] Switches(bool on) => groups.Parameters.Where(p => groups.Default(p) is bool b && b == on).DefaultIfEmpty("").ToArray();
                return Bytes(new Config_GetListViewNames_SecEnableNames_Result { EnableNames = Switches(true), DisableNames = Switches(false) });
            }
            if (!s_Stores.TryGetValue(type, out string name))
            {
                error = "Configuration type " + type + " is not supported by the stand-in";
                return null;
            }
            SectionStore store = s.Sections[name];
            if (type == "Drivers")
                return Bytes(new Config_GetListViewNames_Drivers_Result { DriverNames = store.Names(), DriverTypes = s.DriverTypes() });
            return Bytes(store.Names());
        }

        /// <summary>Sets the named properties of the item, adding it when it is new; all or none. Null when done, else the error.</summary>
        private static string SetProperties(EngineState s, string type, Config_SetProperties req, short subVersion)
        {
            string[] names = req.ItemNames ?? new string[0];
            object[] values = (req.FENREVELValues ?? new FENREVEL_Value[0]).Select(v => v?.GetValue()).ToArray();
            if (names.Length != values.Length)
                return "The number of property names and values differ";
            if (s_Buttons.TryGetValue(type, out var buttons))
            {
                values = values.Where((v, i) => !buttons.Any(b => b.Name == names[i])).ToArray();
                names = names.Where(n => !buttons.Any(b => b.Name == n)).ToArray();
            }
            object Value(string n) => Array.IndexOf(names, n) < 0 ? null : values[Array.IndexOf(names, n)];
            switch (type)
            {
                case "Options":
                    return OptionsHandlers.SetAll(s, names, values);
                case "Tags":
                    return SetTag(s, req.Name, names, values);
                case "Users":
                    return SetUser(s, req.Name, Value("Password"), Convert.ToString(Value("Group"), CultureInfo.InvariantCulture), subVersion);
                case "UDP Broadcast":
                    object[] clients = Value("ClientIPsAndPorts") as object[] ?? new object[] { new string[0], new int[0] };
                    string[] ips = (string[])clients[0];
                    return Replace(s.Sections[SectionStore.UDPBroadcast], ips.Select((ip, i) => new object[] { ip, ((int[])clients[1])[i] }).ToArray(), "IPAddress", "Port");
                case "UDP Receive":
                    return Replace(s.Sections[SectionStore.UDPReceive], ((int[])Value("PortNumbers") ?? new int[0]).Select(p => new object[] { p }).ToArray(), "Port");
            }
            if (!s_Stores.TryGetValue(type, out string name))
                return "Properties of " + type + " cannot be set";
            SectionStore store = s.Sections[name];
            FromPage(name, names, values);
            string key = type == OneClick ? BaseGroup : SectionStore.NameParameter;
            string group = type != OneClick && !string.IsNullOrEmpty(req.Name) ? req.Name : Convert.ToString(Value(key), CultureInfo.InvariantCulture);
            if (req.Adding && s_AddedBySetProperties.Contains(type) && store.Exists(group))
                return store.Add(group);
            bool adding = !store.Exists(group);
            string error = adding ? store.Add(group) : null;
            if (error == null)
                error = store.Set(group, names.Where(n => n != key).ToArray(), values.Where((v, i) => names[i] != key).ToArray());
            if (error != null && adding)
                store.Remove(group);
            return error;
        }

        /// <summary>
        /// The tags page's editors: TagName and Name, then a tab per parameter and one for the value target
        /// (the page reads tabs 1-7), each property named "Prefix_Name" as the page looks it up. Data type,
        /// source, driver interface and AB data type are choice lists; the OPC item, OPC UA node and AB address rows
        /// open the dialogs that browse for them, the calculations and the JSON structure their editors. The page's properties
        /// that the tag model has no place for are kept on the tag by their name. The defaults (item null) carry the tab markers.
        /// </summary>
        private static FENREVEL_Property[] TagProperties(EngineState s, string item, TagRecord t)
        {
            SectionStore drivers = s.Sections[SectionStore.DriverInterface];
            string[] sources = new[] { "Value" }.Concat(s.DriverTypes()).ToArray();
            object Kept(string name, object def) => t.Values.TryGetValue(name, out object v) ? v : def;
            var list = new List<FENREVEL_Property> { Prop("TagName", item == null ? "" : item.Substring(item.LastIndexOf('.') + 1)), Prop("Name", item ?? "") };
            for (int p = 0; p <= TagTree.Parameters.Length; p++)
            {
                bool target = p == TagTree.Parameters.Length;
                string tab = target ? "Target" : TagTree.PageName(TagTree.Parameters[p]);
                if (item == null)
                    list.Add(Tab("<TAB>", tab, target ? tab : TagTree.Parameters[p][1]));
                if (target)
                {
                    list.Add(Prop("Value_TargetEnable", Kept("Value_TargetEnable", false)));
                    list.Add(Prop("Value_TargetOPCItem", Kept("Value_TargetOPCItem", ""), OPCItem));
                    list.Add(Prop("Value_TargetOPCUpdateRate", Kept("Value_TargetOPCUpdateRate", 1.0)));
                    list.Add(Choice("Value_TargetDestinationType", new[] { "Tag" }.Concat(sources.Skip(1)), Kept("Value_TargetDestinationType", "Tag")));
                    foreach (string n in new[] { "Value_TargetMQTTDriverInterface", "Value_TargetAzureIoTDriverInterface" })
                        list.Add(Choice(n, drivers.Names(), Kept(n, "")));
                }
                else
                {
                    if (p == 0)
                    {
                        list.AddRange(s_TagViews.Select(n => Prop(n, "")).Concat(s_Buttons["Tags"].Select(b => Prop(b.Name, "", b.InputType))));
                        list.Add(Prop(KeysAndTags, Kept(KeysAndTags, null) ?? new string[0], KeyAliasList));
                    }
                    for (int q = 0; q < TagTree.Properties.Length; q++)
                    {
                        string name = tab + "_" + TagTree.PageName(TagTree.Properties[q]);
                        object v = TagTree.Get(t, p, q);
                        bool dataType = q == TagTree.PropertyIndex("DataType");
                        string[] choices = dataType ? s_DataTypeNames : q == TagTree.PropertyIndex("DataSource") ? sources
                            : q == TagTree.PropertyIndex("DriverInterface") ? drivers.Names() : q == TagTree.PropertyIndex("ABLogixDataType") ? s_ABLogixDataTypes : null;
                        int input = q == TagTree.PropertyIndex("OPCItem") ? OPCItem : q == TagTree.PropertyIndex("OPCUANodeID") ? OPCUAItem : q == TagTree.PropertyIndex("ABAddress") ? ABAddress : ENone;
                        list.Add(choices == null ? Prop(name, v, input) : Choice(name, choices, dataType ? DataTypeName(v) : v));
                    }
                    list.Add(Prop(tab + "_OPCUANamespace", Kept(tab + "_OPCUANamespace", "")));
                    list.Add(Choice(tab + "_OPCUAIdType", s_OPCUAIdTypes, Kept(tab + "_OPCUAIdType", "String")));
                    list.Add(Prop(tab + "_OPCUpdateRate", Kept(tab + "_OPCUpdateRate", 1.0)));
                    list.Add(Prop(tab + "_Calculation", Kept(tab + "_Calculation", ""), Calc));
                    if (p == 0)
                    {
                        list.Add(Prop("Value_OPCEnumerated", Kept("Value_OPCEnumerated", false)));
                        list.Add(Prop("Value_OPCEnumeratedValues", Kept("Value_OPCEnumeratedValues", "")));
                        list.Add(Prop("Value_JSONStructure", Kept("Value_JSONStructure", ""), JSONStructure));
                    }
                    if (p > 0)
                        list.Add(Prop(tab + "_AlarmEnableWithTag", Kept(tab + "_AlarmEnableWithTag", false)));
                }
                if (item == null)
                    list.Add(Tab("</TAB>", tab, ""));
            }
            return list.ToArray();
        }

        private static readonly string[] s_TagViews = { "Value_ActualValue", "Value_DataQuality", "Value_Timestamp" };
        // The tags page's key/alias list ("key _:_ tag" entries), kept on the tag.
        private const string KeysAndTags = "Value_KeysAndTags";
        // The tag data types in the order of the program's data type lists (its write-value dialog reads the index), and the
        // names the tags page gives them (PropertyForm.Enum_DataTypes; a space goes as "_x_"), which its browse dialogs select by.
        private static readonly string[] s_DataTypes = { "Double", "Single", "SByte", "Byte", "Short", "UShort", "Integer", "UInteger", "Long", "ULong", "Boolean", "String" };
        private static readonly string[] s_DataTypeNames = { "Double_x_Float", "Single_x_Float", "SByte", "Byte", "Short_x_Integer", "Unsigned_x_Short_x_Integer", "Integer", "Unsigned_x_Integer", "Long_x_Integer", "Unsigned_x_Long_x_Integer", "Boolean", "String" };

        /// <summary>The tags page's name of a tag data type; a name it does not know is kept.</summary>
        private static string DataTypeName(object dataType)
        {
            int i = Array.IndexOf(s_DataTypes, dataType as string);
            return i < 0 ? dataType as string : s_DataTypeNames[i];
        }

        private static readonly string[] s_OPCUAIdTypes = { "Numeric", "String", "Guid", "Opaque" };
        // The AB data types of the program's AB address browser (FormBrowseABAddress ComboBoxABDataType).
        private static readonly string[] s_ABLogixDataTypes = { "Logix", "String" };

        /// <summary>A tab marker: its name (an identifier, the TabItem's Name), header and image (a file of graphicsDark and graphicsLight).</summary>
        private static FENREVEL_Property Tab(string marker, string name, string header, string image = "appbar.tag.png")
        {
            FENREVEL_Property tab = Prop(marker, "");
            tab.Description = name;
            tab.Help = header;
            tab.Binding = image;
            tab.PropertyType = "blank";
            return tab;
        }

        /// <summary>
        /// Pages that get no panel before their first tab (PropertyForm.UIProps.vb SetUpUIProps): ConfigType -> the one tab
        /// (name, header, image) that holds their properties.
        /// </summary>
        private static readonly Dictionary<string, (string Name, string Header, string Image)> s_Tabs = new Dictionary<string, (string, string, string)>
        {
            { "Data Logging", ("DataLogging", "Data Logging", "appbar.DB.png") },
            { OneClick, ("DataLogging", "Data Logging", "appbar.DB.png") },
            { "Recipes", ("Recipe", "Recipe", "appbar.journal.png") },
            { "Data Route", ("DataRoute", "Data Route", "appbar.tag-transfer.png") },
            { "Security", ("Security", "Security", "appbar.lock.png") },
            { "System Status", ("SystemStatus", "System Status", "appbar.globe.png") },
            { "Alarm Logging", ("AlarmLogging", "Alarm Logging", "appbar.sound.3.png") },
        };

        /// <summary>The defaults (item null) inside the page's tab, for a page listed in s_Tabs; the properties as they are otherwise.</summary>
        private static FENREVEL_Property[] InTab(string type, string item, IEnumerable<FENREVEL_Property> props)
        {
            if (item != null || !s_Tabs.TryGetValue(type, out var tab))
                return props.ToArray();
            return new[] { Tab("<TAB>", tab.Name, tab.Header, tab.Image) }.Concat(props).Concat(new[] { Tab("</TAB>", tab.Name, "", tab.Image) }).ToArray();
        }

        /// <summary>A choice list as the page's editors read it: index, name and "1" on the chosen one (kept when not a choice).</summary>
        private static FENREVEL_Property Choice(string name, IEnumerable<string> choices, object chosen)
        {
            string c = Convert.ToString(chosen, CultureInfo.InvariantCulture) ?? "";
            string[] all = choices.Concat(new[] { c }).Where(x => x != "").Distinct().ToArray();
            FENREVEL_Property prop = Prop(name, all.SelectMany((x, i) => new[] { i.ToString(CultureInfo.InvariantCulture), x, x == c ? "1" : "0" }).ToArray());
            prop.PropertyType = "System.Linq.Enumerable";
            return prop;
        }

        /// <summary>Tag properties are "Parameter_Property" (either name), the data type by either name; TagName and Name name the tag, which is added when new.</summary>
        private static string SetTag(EngineState s, string full, string[] names, object[] values)
        {
            if (string.IsNullOrEmpty(full))
                return "The Tag name is blank";
            var kept = TagProperties(s, "", new TagRecord()).ToDictionary(x => x.Name, x => x.FENREVELValue.GetValue());
            var set = new List<Action<TagRecord>>();
            for (int i = 0; i < names.Length; i++)
            {
                if (names[i] == "TagName" || names[i] == "Name" || s_TagViews.Contains(names[i]))
                    continue;
                string[] parts = (names[i] ?? "").Split(new[] { '_' }, 2);
                int p = TagTree.ParameterIndex(parts[0]);
                int q = parts.Length < 2 ? -1 : TagTree.PropertyIndex(parts[1]);
                string n = names[i];
                bool model = p >= 0 && q >= 0;
                // A property the tag model has no place for is kept by its name, as its default's type (a choice as the text chosen).
                object def = null;
                if (!model && !kept.TryGetValue(n ?? "", out def))
                    return "Invalid property " + n;
                if (model)
                    def = TagTree.Get(new TagRecord(), p, q);
                int named = q == TagTree.PropertyIndex("DataType") ? Array.FindIndex(s_DataTypeNames, x => x.Replace("_x_", " ") == values[i] as string) : -1;
                object value = named < 0 ? values[i] : s_DataTypes[named];
                try
                {
                    if (!(def is string[]))
                        value = Convert.ChangeType(value, def.GetType(), CultureInfo.InvariantCulture);
                }
                catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is OverflowException)
                {
                    return "Invalid value for property " + names[i];
                }
                if (model)
                    set.Add(t => TagTree.Set(t, p, q, value));
                else
                    set.Add(t => t.Values[n] = value);
            }
            TagTree.AddTag(s, full);
            foreach (Action<TagRecord> a in set)
                a(s.Tags[full]);
            return null;
        }

        /// <summary>A user and its security group; the password in its plain form (below 311) or as its key (sub version 3, 311 and later), or kept when empty.</summary>
        private static string SetUser(EngineState s, string user, object password, string group, short subVersion)
        {
            if (string.IsNullOrEmpty(user))
                return "The user name is blank";
            if (!string.IsNullOrEmpty(group) && !s.Sections[SectionStore.SecurityGroups].Exists(group))
                return "Security group " + group + " does not exist";
            string current = s.Users.TryGetValue(user, out string c) ? c : "";
            s.Users[user] = string.IsNullOrEmpty(password as string) ? current : subVersion == 3 ? null : EngineState.EncryptPassword((string)password);
            // Sub version 3 (311 and later) carries the password as its key ComputeABAsString(user, encrypted password).
            if (!string.IsNullOrEmpty(password as string))
            {
                s.PasswordKeys.Remove(user);
                if (subVersion == 3)
                    s.PasswordKeys[user] = (string)password;
            }
            s.UserGroups[user] = group ?? "";
            return null;
        }

        /// <summary>
        /// Makes a list-like section hold exactly the entries given (values of the parameters named):
        /// groups that match an entry stay, the others go, and each missing entry is added as a group
        /// named by its values joined with ':'.
        /// </summary>
        private static string Replace(SectionStore store, object[][] entries, params string[] parameters)
        {
            string Key(object[] e) => string.Join(":", e.Select(SectionStore.ToText));
            var wanted = entries.Select(Key).ToList();
            foreach (string g in store.Names())
                if (!wanted.Remove(Key(parameters.Select(p => store.Get(g, p, out string unused)).ToArray())))
                    store.Remove(g);
            foreach (object[] e in entries.Where(e => wanted.Contains(Key(e))))
            {
                string error = store.Add(Key(e)) ?? store.Set(Key(e), parameters, e);
                if (error != null)
                    return error;
            }
            return null;
        }

        private static FENREVEL_Property Prop(string name, object value, int inputType = ENone)
        {
            return new FENREVEL_Property
            {
                Name = name,
                Description = name,
                Help = "",
                PropertyType = value.GetType().FullName,
                FENREVELValue = new FENREVEL_Value(value),
                InputType = inputType,
                Binding = "",
                Units = "",
            };
        }

        private static T Read<T>(byte[] bytes)
        {
            return Serializer.Deserialize<T>(new MemoryStream(bytes ?? new byte[0]));
        }

        private static byte[] Bytes<T>(T value)
        {
            if (value == null)
                return null;
            using (MemoryStream ms = new MemoryStream())
            {
                Serializer.Serialize(ms, value);
                return ms.ToArray();
            }
        }
    }
}
