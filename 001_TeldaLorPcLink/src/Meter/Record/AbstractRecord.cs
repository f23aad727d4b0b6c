using System;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// A stored measurement and the time it was taken.
    /// </summary>
    public abstract class AbstractRecord
    {
        private DateTime measureTime;

        protected AbstractRecord(DateTime measureTime)
        {
            this.measureTime = measureTime;
        }

        public DateTime MeasureTime
        {
            get { return measureTime; }
        }

        /// <summary>
        /// Bytes 0 and 1 hold the date as the meter's clock packs it: byte 0 the low 3 month bits
        /// above a 5-bit day, byte 1 the years since 2000 above the month's top bit.
        /// </summary>
        protected static DateTime DecodeDate(Byte[] data, Int32 hour, Int32 minute)
        {
            int day = data[0] & 0x1F;
            int month = (data[0] >> 5) + ((data[1] & 0x01) << 3);
            int year = (data[1] >> 1) + 2000;
            return new DateTime(year, month, day, hour, minute, 0);
        }

        /// <summary>
        /// The measured values as text, such as "glucose 132".
        /// </summary>
        protected abstract String Reading { get; }

        public override String ToString()
        {
            return measureTime.ToString("yyyy/MM/dd HH:mm") + " " + Reading;
        }
    }
}
