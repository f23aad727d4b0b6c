using System;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// The 8-byte TI glucose record: bytes 0..1 the date, byte 2 the minute (bit 7 clear), byte 3
    /// the hour, bytes 4..5 the value in mg/dL, low byte first.
    /// </summary>
    public class BloodGlucose : AbstractRecord
    {
        private Int32 value;

        public BloodGlucose(Byte[] data)
            : base(DecodeDate(data, data[3] & 0x1F, data[2] & 0x3F))
        {
            value = data[4] + (data[5] << 8);
        }

        public Int32 Value
        {
            get { return value; }
        }

        protected override String Reading
        {
            get { return "glucose " + value; }
        }
    }
}
