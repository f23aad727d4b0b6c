using System;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// The older model's 4-byte record: bytes 0..1 the date, byte 2 the hour in bits 0..4 and
    /// value bits 8..10 in bits 5..7, byte 3 the value's low byte. It keeps no minutes.
    /// </summary>
    public class Td4222BloodGlucose : AbstractRecord
    {
        private Int32 value;

        public Td4222BloodGlucose(Byte[] data)
            : base(DecodeDate(data, data[2] & 0x1F, 0))
        {
            value = ((data[2] >> 5) << 8) + data[3];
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
