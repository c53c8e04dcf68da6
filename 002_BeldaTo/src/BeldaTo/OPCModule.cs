namespace BeldaTo
{
    /// <summary>
    /// Shared result strings and the relay mode of the security calls (Config.SecurityCSV.cs).
    /// The strings are constants because they also appear in Description attributes.
    /// </summary>
    internal static class OPCModule
    {
        internal const string csSUCCESS = "Success";
        internal const string csERROR = "Error";
        internal const string csLOCALHOST = "localhost";

        internal enum SensorPacketMode
        {
            // Slot 2 of the legacy relay envelope, 1 as in every other relayed call.
            LDCDelegation = 1
        }
    }
}
