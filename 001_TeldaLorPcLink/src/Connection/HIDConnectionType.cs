namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// How the HID-to-UART bridge reaches the meter: by wire, or through a Bluetooth dongle.
    /// </summary>
    public enum HIDConnectionType
    {
        UART,
        BTDongle
    }
}
