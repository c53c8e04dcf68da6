// A stand-in for the engine service: the property tables (65/384, Properties.cs) of the program's System Status,
// License (and Container Host License) and Users pages, each property under the input type with which the page's
// editor (FENREVELProp.Setup) shows it. System Status and License are read-only views of the runtime and of the
// unlicensed state.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static partial class PropertiesCommands
    {
        // ClassProperty.ePropInputType: the licence page's row beside its QR code, a read-only note, a password box.
        private const int LicenseInfo = 111, Notes = 116, PasswordProtect = 118;

        /// <summary>The runtime's state, and "All": all of it as text, which the page's Copy to Clipboard copies.</summary>
        private static FENREVEL_Property[] SystemStatus(Request r, string item)
        {
            EngineState s = r.State;
            var list = new List<FENREVEL_Property>
            {
                Prop("Version", r.Version), Prop("InRuntime", s.InRuntime), Prop("License", InfoHandlers.LicenseString),
                Prop("TagCount", s.TagCount), Prop("ClientsConnected", s.Clients.Count(c => c.User != null)), Prop("SystemErrors", InfoHandlers.CurrentErrors(s).Count()),
            };
            list.Add(Prop("All", string.Join(Environment.NewLine, list.Select(p => p.Name + ": " + Convert.ToString(p.FENREVELValue.GetValue(), CultureInfo.InvariantCulture))), Notes));
            return InTab("System Status", item, list);
        }

        /// <summary>
        /// An unlicensed engine, which runs in demo mode: its licence code (as 19 gives it) with the QR code row before it
        /// (the code's first display draws the QR code), no key, no paid maintenance; one button per licence command, each of
        /// which the engine refuses (Licence.cs); the update status note and the version update flag the Update Version
        /// button sets.
        /// </summary>
        private static FENREVEL_Property[] License()
        {
            return new[]
            {
                Prop("LicenseInfo", InfoHandlers.LicenseString, LicenseInfo),
                Prop("LicenseCode", LicenceHandlers.Code(), LicCodeCopy), Prop("LicenseKey", "", LicKeySave), Prop("License", InfoHandlers.LicenseString),
                Prop("MaintenanceExpired", true), Prop("EnableDemoMode", true), Prop("UpdateStatus", "", Notes), Prop("VersionUpdate", false),
                Prop("ActivateDemo", "", LicActivateDemo), Prop("ElectronicActivation", "", LicElectronicAct), Prop("ManualActivation", "", LicManualAct),
                Prop("UpdateMaintenance", "", LicUpdateLic), Prop("MoveLicense", "", LicMoveLic), Prop("UpdateVersion", "", UpdateVersion),
            };
        }

        /// <summary>A user: its name, its password (never shown, only replaced) and its security group.</summary>
        private static FENREVEL_Property[] User(EngineState s, string item)
        {
            return new[] { Prop("Name", item ?? ""), Prop("Password", "", PasswordProtect), Prop("Group", item != null && s.UserGroups.TryGetValue(item, out string g) ? g : "") };
        }
    }
}
