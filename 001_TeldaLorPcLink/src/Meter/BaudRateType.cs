namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// Each value is the rate itself, so a cast gives the baud rate; NotDefined is zero.
    /// </summary>
    public enum BaudRateType : uint
    {
        NotDefined = 0,
        BR9600 = 9600,
        BR19200 = 19200
    }
}
