/*
 * Talks to a meter through an AbstractConnection using 7-byte request frames that begin with 0x51
 * and end with 0xA3, with parameters in bytes 2 to 5. Most operations first probe memory word
 * 0x8A. If the 7-byte no-checksum read fails, IsHasCheckSum is set, and the base-class read and
 * the 8-byte SendAndReceive calls are used instead. A 0x8A value of 2015 selects the TI command
 * set; any other value selects the memory-map path, where records are read from address 256
 * onward. On that path GetRecordAmount must run before GetRecord, since it sets TotalIdx and
 * NewestIdx.
 */
using System;
using System.Linq;
using System.Text;
using System.Diagnostics;
using TeldaLor.PcLink.Meter;
using TeldaLor.PcLink.Meter.Record;
using TeldaLor.PcLink.Connection;
using log4net;
using TeldaLor.PcLink.Exceptions;

namespace TeldaLor.PcLink.Meter
{
    public class Td4222 : AbstractMeter
    {
        /// <summary>
        /// Non-TI records are 4-byte slots that start at address 256, with up to 448 of them;
        /// GetRecordNotTI uses all three constants.
        /// </summary>
        private const Int32 MemoryBase = 256;
        private const Int32 MemoryOffset = 4;
        private const Int32 MaxRecord = 448;
        /// <summary>
        /// Ring position after the newest record, that is the stored index + 1, or 0 when the
        /// stored index is 0xFFFF. Only GetRecordAmountNotTI sets it.
        /// </summary>
        private Int32 NewestIdx = 0;
        /// <summary>
        /// Record count from the last GetRecordAmountNotTI call, and 0 until that call runs.
        /// </summary>
        private Int32 TotalIdx = 0;
        private bool IsTIFlag = false;
        /// <summary>
        /// True when the 7-byte GetMemoryData below threw and the base-class read was used, and it
        /// then selects the 8-byte SendAndReceive calls. Each probe resets it.
        /// </summary>
        private bool IsHasCheckSum = false;
        private static readonly ILog log = LogManager.GetLogger(typeof(Td4222));
        

        public Td4222(AbstractConnection connection, Int32 txOneByteDelayInMs, Int32 txCommandDelayInMs, Int32 rxTimeoutInMS, Int32 retryTimes)
            : base(connection, txOneByteDelayInMs, txCommandDelayInMs, rxTimeoutInMS, retryTimes)
        {
        }

        /// <summary>
        /// Reads one 16-bit memory word. The address goes into bytes 2 and 3, and the reply's bytes
        /// 4 and 5 come back as low and high. A connection failure throws, and the probes use that
        /// to detect the other frame type.
        /// </summary>
        public override Byte[] GetMemoryData(Byte lowByteAddress, Byte highByteAddress)
        {
            Byte[] getValue, rtnB;
            Byte[] commandRead = new Byte[] { 0x51, 0x22, 0x00, 0x00, 0x00, 0x00, 0xA3 };
            commandRead[2] = lowByteAddress;
            commandRead[3] = highByteAddress;
            getValue = connection.SendAndReceiveNoChecksum(commandRead, 7, 2);
            rtnB = new Byte[2];
            rtnB[0] = getValue[4];
            rtnB[1] = getValue[5];
            return rtnB;
        }

        #region Is TD-4222(TI) & Has Check-Sum
        /// <summary>
        /// Reads the word at 0x8A, low byte first. Bytes 0xDF and 0x07 give 7*256 + 223 = 2015,
        /// which is the only value that returns true. The call also sets IsHasCheckSum, and if the
        /// base read throws as well, that exception reaches the caller.
        /// </summary>
        public bool IsTIModel()
        {
            bool isti = false;
            Byte[] memoryData = new byte[2];
            try
            {
                memoryData = GetMemoryData(0x8A, 0x00);//TI has CheckSum
                IsHasCheckSum = false;
            }
            catch (System.Exception ex)
            {
                memoryData = base.GetMemoryData(0x8A, 0x00);//Old TI don't have CheckSum
                IsHasCheckSum = true;
            }
            switch (memoryData[1] * 256 + memoryData[0])
            {
                case 2015:
                    isti = true;
                    break;
                case 2005:
                default:
                    isti = false;
                    break;
            }
            return isti;
        }
        /// <summary>
        /// Runs the same probe as IsTIModel without the comparison. Only which read succeeded
        /// matters; the value read is not used.
        /// </summary>
        private void checkHasCheckSum()
        {
            Byte[] memoryData;
            try
            {
                memoryData = GetMemoryData(0x8A, 0x00);//TI has CheckSum
                IsHasCheckSum = false;
            }
            catch (System.Exception ex)
            {
                memoryData = base.GetMemoryData(0x8A, 0x00);//Old TI don't have CheckSum
                IsHasCheckSum = true;
            }
        }
        #endregion

        #region GetMeterType()

        /// <summary>
        /// Word 0x88 becomes a four-digit code: bytes 0x7E 0x10 give 4222 and the name "Td4222",
        /// and 42 would give "Td0042". A code not named in MeterType makes Enum.Parse throw
        /// ArgumentException.
        /// </summary>
        public override MeterType GetMeterType()
        {
            checkHasCheckSum();

            Byte[] memoryData;
            if (IsHasCheckSum)
                memoryData = base.GetMemoryData(0x88, 0x00);//base: Total 10  Bytes have CheckSum
            else
                memoryData = GetMemoryData(0x88, 0x00);
            string meterCode = string.Format("{0:d4}", memoryData[1] * 256 + memoryData[0]);
            return (MeterType)Enum.Parse(typeof(MeterType), "Td" + meterCode);
        }
        #endregion

        #region GetMeterInfo()

        /// <summary>
        /// Takes its model name from GetMeterType, so it costs the same probe and read.
        /// </summary>
        public override MeterInfo GetMeterInfo()
        {
            return new MeterInfo(GetMeterType().ToString(), String.Empty, 1);
        }
        #endregion

        #region GetRecordAmount()
        /// <summary>
        /// 4222 to promise only has one user.
        /// </summary>
        public override int GetRecordAmount(MeterUserNo userNo)
        {
            return GetRecordAmount();
        }

        /// <summary>
        /// Runs the TI probe and stores the result in IsTIFlag. On the memory-map path this call
        /// also primes TotalIdx and NewestIdx for GetRecordNotTI.
        /// </summary>
        public int GetRecordAmount()
        {
            IsTIFlag = IsTIModel();
            if (IsTIFlag)
                return GetRecordAmountTI();
            else
                return GetRecordAmountNotTI();
        }

        /// <summary>
        /// The count comes from reply bytes 2 and 3, low byte first, so 0x2C 0x01 gives 300.
        /// </summary>
        private int GetRecordAmountTI()
        {
            Byte[] record;
            if (IsHasCheckSum)
                record = connection.SendAndReceive(new Byte[] { 0x51, 0x2B, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 8);
            else
                record = connection.SendAndReceiveNoChecksum(new Byte[] { 0x51, 0x2B, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 7, 1);
            int nCount = (record[3] << 8) + record[2];
            log.Debug("Storage Number : " + nCount);
            return nCount;
        }

        /// <summary>
        /// Word 0xFE holds the last stored index and word 0xFC the newest slot, and each is stored
        /// one below the value used here; 0xFFFF means none. For example, 0x0009 at 0xFE gives 10
        /// records.
        /// </summary>
        private int GetRecordAmountNotTI()
        {
            Byte[] record;
            if (IsHasCheckSum)
                record = base.GetMemoryData(0xFE, 0x00);
            else
                record = GetMemoryData(0xFE, 0x00);
            int nCount = (record[1] << 8) + record[0];
            if (nCount == 0xffff)
                nCount = 0;
            else
                nCount++;

            if (IsHasCheckSum)
                record = base.GetMemoryData(0xFC, 0x00);
            else
                record = GetMemoryData(0xFC, 0x00);
            NewestIdx = (record[1] << 8) + record[0];
            if (NewestIdx == 0xffff)
                NewestIdx = 0;
            else
                NewestIdx++;
            TotalIdx = nCount;
            return nCount;
        }
        #endregion
        #region GetRecord()
        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            return GetRecord(recIndex);
        }
        /// <summary>
        /// Probes the model again on every call, so each record costs the probe's read on top of
        /// its own.
        /// </summary>
        public AbstractRecord GetRecord(int recIndex)
        {
            if (IsTIModel())
                return GetRecordTI(recIndex);
            else
                return GetRecordNotTI(recIndex);
        }

        /// <summary>
        /// Index 300 splits into low byte 0x2C and high byte 0x01, and for indexes up to 255 the
        /// high byte stays 0. Two commands with the same index each return 4 payload bytes in reply
        /// bytes 2 to 5, and these are joined into one 8-byte record.
        /// </summary>
        private AbstractRecord GetRecordTI(int recIndex)
        {
            int idxlow = 0;
            int idxhigh = 0;
            if (recIndex > 0xff)
            {
                idxlow = recIndex & 0xff;
                idxhigh = recIndex >> 8;
            }
            else
            {
                idxlow = recIndex;
            }
            Byte[] bufrecords, bufrecordssub;
            Byte[] commandRecord = new Byte[] { 0x51, 0x25, 0x00, 0x00, 0x00, 0x00, 0xA3 };
            commandRecord[2] = (byte)idxlow;
            commandRecord[3] = (byte)idxhigh;
            Byte[] commandRecordSub = new Byte[] { 0x51, 0x26, 0x00, 0x00, 0x00, 0x00, 0xA3 };
            commandRecordSub[2] = (byte)idxlow;
            commandRecordSub[3] = (byte)idxhigh;
            if (IsHasCheckSum)
            {
                bufrecords = connection.SendAndReceive(commandRecord, 8, 1);
                bufrecordssub = connection.SendAndReceive(commandRecordSub, 8, 1);
            }
            else
            {
                bufrecords = connection.SendAndReceiveNoChecksum(commandRecord, 7, 1);
                bufrecordssub = connection.SendAndReceiveNoChecksum(commandRecordSub, 7, 1);
            }

            Byte[] merge = new byte[8];
            merge[0] = bufrecords[2];
            merge[1] = bufrecords[3];
            merge[2] = bufrecords[4];
            merge[3] = bufrecords[5];
            merge[4] = bufrecordssub[2];
            merge[5] = bufrecordssub[3];
            merge[6] = bufrecordssub[4];
            merge[7] = bufrecordssub[5];

            // The top bit of the third record byte picks the record type: clear gives BloodGlucose
            // and set gives BloodPressure.
            if ((merge[2] & 0x80) / 0x80 == 0)
            {// step 6 series
                return new BloodGlucose(merge);
            }
            else
            {// step 7 series
                return new BloodPressure(merge);
            }
        }

        private AbstractRecord GetRecordNotTI(int recIndex)
        {
            Byte lowAddress = 0;
            Byte highAddress = 0;
            int address = 0;
            Byte[] recordData = new byte[4];
            // Records are 4 bytes from address 256, and index 0 is the newest. With TotalIdx 10,
            // index 0 is at 256 + 9*4 = 292 and index 9 at 256. A full memory wraps around: the
            // newest record is in slot NewestIdx - 1 and the older ones run down from there, then
            // on from the top slot.
            if (TotalIdx < MaxRecord)
            {
                address = MemoryBase + (TotalIdx - recIndex - 1) * MemoryOffset;
            }
            else if (TotalIdx == MaxRecord)
            {
                // With NewestIdx 5, index 0 is slot 4 (address 272), index 4 is slot 0 (address
                // 256), and index 5 wraps to slot 447 (address 2044).
                if (recIndex < NewestIdx)
                    address = MemoryBase + (NewestIdx - recIndex - 1) * MemoryOffset;
                else
                    address = MemoryBase + (MaxRecord + NewestIdx - recIndex - 1) * MemoryOffset;
            }
            Byte[] memoryData;
            // Each record takes two 16-bit reads, at the address and at address + 2. Address 292
            // (0x124) is read as low 0x24 with high 0x01, and then as 0x26 with 0x01.
            for (int i = 0; i < 2; i++)
            {
                lowAddress = Convert.ToByte((address + 2 * i) & 0xff);
                highAddress = Convert.ToByte((address + 2 * i) >> 8);
                if (IsHasCheckSum)
                    memoryData = base.GetMemoryData(lowAddress, highAddress);
                else
                    memoryData = GetMemoryData(lowAddress, highAddress);
                recordData[2 * i] = memoryData[0];
                recordData[2 * i + 1] = memoryData[1];
            }
            return new Td4222BloodGlucose(recordData);
        }
        #endregion

        #region ClearAllRecords()
        public void ClearAllRecords()
        {
            ClearAllRecords(MeterUserNo.CurrentUser);
        }
        /// <summary>
        /// userNo is ignored. Two frames with command 0x32 carry the addresses 0xFC and 0xFE that
        /// GetRecordAmountNotTI reads, with 0x0000 and 0xFFFF in bytes 4 and 5; a 0xFFFF at 0xFE
        /// reads back as zero records. The replies are not checked.
        /// </summary>
        public override void ClearAllRecords(MeterUserNo userNo)
        {
            checkHasCheckSum();

            if (IsHasCheckSum)//TI has CheckSum
            {
                connection.SendAndReceive(new Byte[] { 0x51, 0x32, 0xFC, 0x00, 0x00, 0x00, 0xA3 }, 8, 1);
                connection.SendAndReceive(new Byte[] { 0x51, 0x32, 0xFE, 0x00, 0xFF, 0xFF, 0xA3 }, 8, 1);
            }
            else
            {
                connection.SendAndReceiveNoChecksum(new Byte[] { 0x51, 0x32, 0xFC, 0x00, 0x00, 0x00, 0xA3 }, 7, 1);
                connection.SendAndReceiveNoChecksum(new Byte[] { 0x51, 0x32, 0xFE, 0x00, 0xFF, 0xFF, 0xA3 }, 7, 1);
            }
        }       
        #endregion
        #region GetDateTime()
        /// <summary>
        /// Reply bytes 2 and 3 pack the day (5 bits), the month (4 bits, split 3 + 1) and the year
        /// offset (7 bits). Byte 4 holds minutes in 6 bits and byte 5 hours in 5 bits, and seconds
        /// are always 0. Out-of-range fields such as month 0 make the DateTime constructor throw
        /// ArgumentOutOfRangeException.
        /// </summary>
        public override DateTime GetDateTime()
        {
            checkHasCheckSum();

            Byte[] nValue;
            if (IsHasCheckSum)
                nValue = connection.SendAndReceive(new Byte[] { 0x51, 0x23, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 8, 1);//TD4222 has CheckSum
            else
                nValue = connection.SendAndReceiveNoChecksum(new Byte[] { 0x51, 0x23, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 7, 1);//TD4222 don't have CheckSum

            int day = (nValue[2] & 0x1F); 
            // The month's low 3 bits are the top of byte 2 and its bit 3 is bit 0 of byte 3, so
            // month 12 is stored as 4 and 1.
            int month = (nValue[2] >> 5) + ((nValue[3] & 0x01) << 3);
            int year = (nValue[3] >> 1) + 2000;//2000 ~ 2127
            int minute = (nValue[4] & 0x3F);
            int hour = (nValue[5] & 0x1F);
            DateTime dt = new DateTime(year, month, day, hour, minute, 0);
            log.Debug("Get System Clock Time : " + dt.ToString("yyyy/MM/dd HH:mm:ss"));
            return dt;
        }
        #endregion
        #region SetDateTime()
        /// <summary>
        /// Packs the fields in the same layout GetDateTime reads. Day 15 in month 12 gives byte 2 =
        /// (4 &lt;&lt; 5) + 15 = 143, with bit 0 of byte 3 set. Seconds are dropped. The byte casts
        /// keep only the low 8 bits, so years outside 2000 to 2127 do not round-trip.
        /// </summary>
        public override void SetDateTime(DateTime dateTime)
        {
            log.Debug("Set System Clock Time : " + dateTime.ToString("yyyy/MM/dd HH:mm:ss"));

            int year = dateTime.Year;
            int month = dateTime.Month;
            int date = dateTime.Day;
            int hour = dateTime.Hour;
            int minute = dateTime.Minute;
            Byte[] commandWrite = new byte[7];
            commandWrite[0] = 0x51;
            commandWrite[1] = 0x33;
            commandWrite[2] = (byte)(((month & 0x07) << 5) + date);
            commandWrite[3] = (byte)(((year - 2000) << 1) + (month >> 3));
            commandWrite[4] = (byte)minute;
            commandWrite[5] = (byte)hour;
            commandWrite[6] = 0xA3;

            // The frame is built before the probe, and the probe only decides which send call
            // carries it.
            checkHasCheckSum();
            if(IsHasCheckSum)
                connection.SendAndReceive(commandWrite, 8, 1);
            else
                connection.SendAndReceiveNoChecksum(commandWrite, 7, 1);
        }
        #endregion
        #region GetSerialNumber()
        public override string GetSerialNumber()
        {
            if (IsTIModel())
                return GetSerialNumberTI();
            else
                return GetSerialNumberNotTI();
        }
        /// <summary>
        /// The 16 lowercase hex digits are hi bytes 5 to 2 followed by low bytes 5 to 2, each reply
        /// read back to front. For example, hi bytes 2 to 5 of 01 02 03 04 start the number with
        /// "04030201".
        /// </summary>
        private string GetSerialNumberTI()
        {
            Byte[] low, hi;
            StringBuilder str = new StringBuilder();

            if (IsHasCheckSum)
            {
                low = connection.SendAndReceive(new Byte[] { 0x51, 0x27, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 8, 1);
                hi = connection.SendAndReceive(new Byte[] { 0x51, 0x28, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 8, 1);
            }
            else
            {
                low = connection.SendAndReceiveNoChecksum(new Byte[] { 0x51, 0x27, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 7, 1);
                hi = connection.SendAndReceiveNoChecksum(new Byte[] { 0x51, 0x28, 0x00, 0x00, 0x00, 0x00, 0xA3 }, 7, 1);
            }
            str.Append(String.Format("{0:x2}", hi[5]));
            str.Append(String.Format("{0:x2}", hi[4]));
            str.Append(String.Format("{0:x2}", hi[3]));
            str.Append(String.Format("{0:x2}", hi[2]));
            str.Append(String.Format("{0:x2}", low[5]));
            str.Append(String.Format("{0:x2}", low[4]));
            str.Append(String.Format("{0:x2}", low[3]));
            str.Append(String.Format("{0:x2}", low[2]));
            return str.ToString();
        }
        /// <summary>
        /// Reads the four words at 0xCA, 0xCC, 0xCE and 0xD0 and writes each one high byte first,
        /// giving 16 lowercase hex digits.
        /// </summary>
        private string GetSerialNumberNotTI()
        {
            StringBuilder resultStr = new StringBuilder();
            
            Byte firstAddress = 0xCA;
            Byte address;
            Byte[] value;
		    for (int i = 0; i < 4; i++)
		    {
			    address = Convert.ToByte(firstAddress + (2*i));
                if (IsHasCheckSum)
                    value = base.GetMemoryData(address, 0x00);
                else
                    value = GetMemoryData(address, 0x00);
                resultStr.Append(String.Format("{0:x2}", value[1]));
                resultStr.Append(String.Format("{0:x2}", value[0]));
		    }
	
            return resultStr.ToString();
	
        }
        #endregion
    }
}
