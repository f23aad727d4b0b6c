namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// Meter models by name: "Td" and the 4-digit model number that the meter reports.
    /// </summary>
    public enum MeterType
    {
        Td4222
    }
}
