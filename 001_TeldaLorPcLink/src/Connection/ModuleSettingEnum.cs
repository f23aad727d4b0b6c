namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// The dongle's EEPROM settings that ISSCDongleConnection reads and writes.
    /// </summary>
    public enum ModuleSettingEnum
    {
        BTDeviceName,
        APPBundleSeedID,
        APPBundleID,
        APPProtocol
    }
}
