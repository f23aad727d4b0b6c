using System;
using TeldaLor.PcLink.Meter;
using TeldaLor.PcLink.Exceptions;

namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// A link to a meter. A command is 51 CC D0 D1 D2 D3 A3. The checksum form adds an 8th byte,
    /// the low byte of the sum of the seven, and its replies end with the same sum of their own
    /// bytes. Each exchange clears the buffers, sends, and reads the reply, and is tried again
    /// on a timeout or a bad checksum until the retries are used up.
    /// </summary>
    public abstract class AbstractConnection
    {
        private Int32 rxTimeoutInMs = 500;
        /// <summary>
        /// The form of the last probe that a meter answered; GetMeterInfo speaks it.
        /// </summary>
        private bool isChecksumMeter = true;

        public virtual Int32 RxTimeoutInMs
        {
            get { return rxTimeoutInMs; }
            set { rxTimeoutInMs = value; }
        }

        public abstract bool ConnectMeter();
        public abstract void DisconnectMeter();
        public abstract void DisconnectBluetooth();
        protected abstract void ClearIOBuffer();
        public abstract void Send(Byte[] txCmd);
        public abstract void Send(String txCmd);
        public abstract String Receive();
        public abstract Byte[] Receive(Int32 rxCmdLength);
        public abstract Byte[] Receive(Int32 rxCmdLength, Int32 rxTimeoutInMS);

        public Byte[] SendAndReceive(Byte[] txCmd, Int32 rxCmdLength)
        {
            return SendAndReceive(txCmd, rxCmdLength, 1);
        }

        public Byte[] SendAndReceive(Byte[] txCmd, Int32 rxCmdLength, Int32 retryTimes)
        {
            Byte[] frame = new Byte[txCmd.Length + 1];
            txCmd.CopyTo(frame, 0);
            frame[txCmd.Length] = CheckSum(txCmd, txCmd.Length);
            return Exchange(frame, rxCmdLength, retryTimes, true);
        }

        public Byte[] SendAndReceiveNoChecksum(Byte[] txCmd, Int32 rxCmdLength, Int32 retryTimes)
        {
            return Exchange(txCmd, rxCmdLength, retryTimes, false);
        }

        public bool IsMeterAlive(Int32 retryTimes)
        {
            return Probe(true, retryTimes);
        }

        public bool IsMeterAliveNoChecksum(Int32 retryTimes)
        {
            return Probe(false, retryTimes);
        }

        /// <summary>
        /// The model word at 0x88, read in the form that the meter answered last.
        /// </summary>
        public MeterInfo GetMeterInfo()
        {
            Byte[] reply = ReadModelWord(isChecksumMeter, 1);
            return new MeterInfo(String.Format("Td{0:d4}", reply[5] * 256 + reply[4]), String.Empty, 1);
        }

        private bool Probe(bool hasChecksum, Int32 retryTimes)
        {
            try
            {
                ReadModelWord(hasChecksum, retryTimes);
                isChecksumMeter = hasChecksum;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        private Byte[] ReadModelWord(bool hasChecksum, Int32 retryTimes)
        {
            Byte[] command = new Byte[] { 0x51, 0x22, 0x88, 0x00, 0x00, 0x00, 0xA3 };
            return hasChecksum ? SendAndReceive(command, 8, retryTimes) : SendAndReceiveNoChecksum(command, 7, retryTimes);
        }

        private Byte[] Exchange(Byte[] frame, Int32 rxCmdLength, Int32 retryTimes, bool hasChecksum)
        {
            for (int attempt = 1; ; attempt++)
            {
                try
                {
                    ClearIOBuffer();
                    Send(frame);
                    Byte[] reply = Receive(rxCmdLength);
                    if (hasChecksum && reply[rxCmdLength - 1] != CheckSum(reply, rxCmdLength - 1))
                        throw new CheckSumException("bad checksum: " + MeterCmdUtil.ConvertToHexString(reply));
                    return reply;
                }
                catch (Exception) when (attempt < retryTimes)
                {
                }
            }
        }

        private static Byte CheckSum(Byte[] data, Int32 length)
        {
            int sum = 0;
            for (int i = 0; i < length; i++)
                sum += data[i];
            return (Byte)sum;
        }
    }
}
