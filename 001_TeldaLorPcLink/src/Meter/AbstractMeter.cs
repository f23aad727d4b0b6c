using System;
using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Meter.Record;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// A meter reached through a connection. The receive timeout given here becomes the
    /// connection's; the retries are used by the checksum memory read. The transmit delays are
    /// taken for the meters that need them and not used by the bridge or dongle connections.
    /// </summary>
    public abstract class AbstractMeter
    {
        protected AbstractConnection connection;
        protected Int32 retryTimes;

        protected AbstractMeter(AbstractConnection connection, Int32 txOneByteDelayInMs, Int32 txCommandDelayInMs, Int32 rxTimeoutInMS, Int32 retryTimes)
        {
            this.connection = connection;
            this.retryTimes = retryTimes;
            connection.RxTimeoutInMs = rxTimeoutInMS;
        }

        /// <summary>
        /// Reads one 16-bit word with the checksum form of the 0x22 command. The word is in reply
        /// bytes 4 and 5, returned low byte first.
        /// </summary>
        public virtual Byte[] GetMemoryData(Byte lowByteAddress, Byte highByteAddress)
        {
            Byte[] reply = connection.SendAndReceive(new Byte[] { 0x51, 0x22, lowByteAddress, highByteAddress, 0x00, 0x00, 0xA3 }, 8, retryTimes);
            return new Byte[] { reply[4], reply[5] };
        }

        public abstract MeterType GetMeterType();
        public abstract MeterInfo GetMeterInfo();
        public abstract int GetRecordAmount(MeterUserNo userNo);
        public abstract AbstractRecord GetRecord(int recIndex, MeterUserNo userNo);
        public abstract void ClearAllRecords(MeterUserNo userNo);
        public abstract DateTime GetDateTime();
        public abstract void SetDateTime(DateTime dateTime);
        public abstract string GetSerialNumber();
    }
}
