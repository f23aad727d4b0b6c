namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// The dongle's last answer, as ISSCDongleConnection's receive handler reads it.
    /// </summary>
    public enum ISSCStatusEnum
    {
        Non,
        CommandSuccess,
        CommandFail,
        DisconnectByUser,
        DisconnectByTimeout,
        CreatingNewLink,
        DiscoveryNewDevice,
        ConnectSuccess,
        ConnectFail,
        ConnectTimeout,
        DiscoverySuccess,
        ATCmdSuccess,
        ATCmdFail
    }
}
