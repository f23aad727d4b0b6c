/*
 * Chooses whose records a meter call acts on; CurrentUser is the only choice.
 */
namespace TeldaLor.PcLink.Meter
{
    public enum MeterUserNo
    {
        CurrentUser
    }
}
