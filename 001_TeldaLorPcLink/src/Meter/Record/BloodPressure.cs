using System;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// The 8-byte TI pressure record: bytes 0..3 as in BloodGlucose with bit 7 of byte 2 set,
    /// bytes 4..5 the systolic pressure low byte first, byte 6 the diastolic, byte 7 the pulse.
    /// </summary>
    public class BloodPressure : AbstractRecord
    {
        private Int32 systolic;
        private Int32 diastolic;
        private Int32 pulse;

        public BloodPressure(Byte[] data)
            : base(DecodeDate(data, data[3] & 0x1F, data[2] & 0x3F))
        {
            systolic = data[4] + (data[5] << 8);
            diastolic = data[6];
            pulse = data[7];
        }

        public Int32 Systolic
        {
            get { return systolic; }
        }

        public Int32 Diastolic
        {
            get { return diastolic; }
        }

        public Int32 Pulse
        {
            get { return pulse; }
        }

        protected override String Reading
        {
            get { return "pressure " + systolic + "/" + diastolic + " pulse " + pulse; }
        }
    }
}
