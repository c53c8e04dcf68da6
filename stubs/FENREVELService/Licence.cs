// A stand-in for the engine service: the licence commands of the program's licence page (312 save
// key, 313 move, 358 rescan, 19 licence code, 20 maintenance update, 18 version update) and the
// Modbus statistics reset (311). The stand-in is an unlicensed engine: it refuses every key, move,
// maintenance and update request whatever it is sent, and its licence stays "Unlicensed".
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using BeldaTo;

namespace FENREVELService
{
    internal static class LicenceHandlers
    {
        /// <summary>ResetModbusStats: the stand-in polls no Modbus device, so it keeps no statistics to reset.</summary>
        [Command(311)]
        internal static byte[] ResetModbusStats(Request r) => r.Error("The stand-in polls no Modbus device and keeps no Modbus statistics");

        /// <summary>LicenseInfo02 (save a licence key): refused.</summary>
        [Command(312)]
        internal static byte[] SaveLicenseKey(Request r) => r.Error("License key refused: this engine accepts no license key");

        /// <summary>KillLicense (move the licence): there is no licence to move, so no kill code.</summary>
        [Command(313)]
        internal static byte[] KillLicense(Request r) => r.Error("No license to move: this engine is " + InfoHandlers.LicenseString);

        /// <summary>ReScanLicense: the licence found is the one there is.</summary>
        [Command(358)]
        internal static byte[] ReScanLicense(Request r) => r.Ok(InfoHandlers.LicenseString);

        /// <summary>LicenseCode: the code that names this host to the licence service, from its machine name.</summary>
        [Command(19)]
        internal static byte[] GetLicenseCode(Request r) => r.Reply(Code());

        /// <summary>The licence code of this host (19, and the licence page's LicenseCode).</summary>
        internal static string Code()
        {
            byte[] hash = SHA256.HashData(Encoding.UTF8.GetBytes(Environment.MachineName.ToUpperInvariant()));
            return string.Join("-", Enumerable.Range(0, 4).Select(i => Convert.ToHexString(hash, i * 2, 2)));
        }

        /// <summary>MaintenanceUpdate (1020 is its packed form): refused.</summary>
        [Command(20)]
        internal static byte[] MaintenanceUpdate(Request r) => r.Error("Maintenance update refused: this engine is " + InfoHandlers.LicenseString);

        /// <summary>Update (a new engine version): refused.</summary>
        [Command(18)]
        internal static byte[] UpdateVersion(Request r) => r.Reply(new Result_And_ErrorString { Success = false, ErrorString = "Version update refused: this engine is " + InfoHandlers.LicenseString });
    }
}
