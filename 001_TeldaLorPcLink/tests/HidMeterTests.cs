/*
 * Checks SiliconLabHIDConnection and Td4222 end to end. Each test writes lines describing a meter
 * to one shared file, connects, and compares what the meter calls return. Every test rewrites that
 * file, so parallel running is turned off for the assembly. Connect keeps the connection in a
 * field so that Dispose, which xUnit calls after each test, can disconnect it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Exceptions;
using TeldaLor.PcLink.Meter;
using TeldaLor.PcLink.Meter.Record;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TeldaLor.PcLink.Tests
{
    /// <summary>
    /// SiliconLabHIDConnection and Td4222 joined as the example joins them, on the bridge stand-in.
    /// </summary>
    public class HidMeterTests : IDisposable
    {
        private const ushort Vid = 0x10C4, Pid = 0xEA80;
        private SiliconLabHIDConnection connection;

        /// <summary>
        /// A checksum meter at 19200 with a serial, a clock and two records. The tests expect the
        /// first record line as index 0 and the second as index 1.
        /// </summary>
        private static readonly string[] TiMeter = {
            "baud 19200", "checksum 1", "model 4222", "variant 2015", "serial 0123456789abcdef", "clock 2026/12/15 10:30",
            "record 2026/12/14 21:05 glucose 132", "record 2026/12/14 07:40 pressure 128 84 71" };

        private static void Meter(IEnumerable<string> lines)
        {
            // TELDALOR_METER names the file, else meter.txt in the working directory is used; each
            // call replaces the whole file.
            File.WriteAllLines(Environment.GetEnvironmentVariable("TELDALOR_METER") ?? "meter.txt", lines);
        }

        private Td4222 Connect(SiliconLabHIDConnection with)
        {
            connection = with;
            // The connection is stored first, so Dispose still disconnects it if the assert below
            // fails.
            Td4222 meter = new Td4222(connection, 0, 0, 60, 2);
            Assert.True(connection.ConnectMeter());
            return meter;
        }

        public void Dispose()
        {
            // The field is null when a test never stored a connection.
            if (connection != null)
                connection.DisconnectMeter();
        }

        [Fact]
        public void TiChecksumMeterGivesModelSerialAndRecords()
        {
            Meter(TiMeter);
            Td4222 meter = Connect(new SiliconLabHIDConnection(Vid, Pid));
            // No rate was given, yet 19200 is reported, the rate in the meter lines.
            Assert.Equal(19200u, connection.getBaudRate);
            Assert.Equal(MeterType.Td4222, meter.GetMeterType());
            Assert.Equal("4222", meter.GetMeterInfo().ProjectNo);
            Assert.Equal("0123456789abcdef", meter.GetSerialNumber());
            Assert.Equal(2, meter.GetRecordAmount());
            BloodGlucose glucose = Assert.IsType<BloodGlucose>(meter.GetRecord(0));
            // The glucose record keeps its minute, 21:05, unlike the older record in the 9600
            // test.
            Assert.Equal(new DateTime(2026, 12, 14, 21, 5, 0), glucose.MeasureTime);
            Assert.Equal(132, glucose.Value);
            BloodPressure pressure = Assert.IsType<BloodPressure>(meter.GetRecord(1));
            Assert.Equal(new[] { 128, 84, 71 }, new[] { pressure.Systolic, pressure.Diastolic, pressure.Pulse });
        }

        [Fact]
        public void ClockAndClearLastOnTheMeter()
        {
            Meter(TiMeter);
            // Clock and clear are written over a fixed 19200 link and then checked over a fresh
            // link with no rate. They must therefore hold on the meter between connections.
            Td4222 meter = Connect(new SiliconLabHIDConnection(Vid, Pid, BaudRateType.BR19200));
            meter.SetDateTime(new DateTime(2027, 9, 30, 23, 59, 0));
            meter.ClearAllRecords();
            connection.DisconnectMeter();
            meter = Connect(new SiliconLabHIDConnection(Vid, Pid));
            Assert.Equal(new DateTime(2027, 9, 30, 23, 59, 0), meter.GetDateTime());
            Assert.Equal(0, meter.GetRecordAmount());
        }

        [Fact]
        public void PlainOlderMeterAt9600IsFoundByProbing()
        {
            Meter(new[] { "baud 9600", "checksum 0", "model 4222", "variant 2005", "serial 00112233aabbccdd",
                "record 2026/12/14 21:05 glucose 532", "record 2026/12/13 07:40 glucose 88" });
            // With no rate given and checksum 0, ConnectMeter has to find 9600 and the plain form
            // on its own.
            Td4222 meter = Connect(new SiliconLabHIDConnection(Vid, Pid));
            Assert.Equal(9600u, connection.getBaudRate);
            Assert.Equal("00112233aabbccdd", meter.GetSerialNumber());
            Assert.Equal(2, meter.GetRecordAmount());
            Td4222BloodGlucose newest = Assert.IsType<Td4222BloodGlucose>(meter.GetRecord(0));
            // The older record keeps no minutes, so 21:05 reads as 21:00. The value 532 is 2*256 +
            // 20, so byte 2 holds 2 in bits 5..7 and byte 3 holds 20.
            Assert.Equal(new DateTime(2026, 12, 14, 21, 0, 0), newest.MeasureTime);
            Assert.Equal(532, newest.Value);
            Assert.Equal(88, ((Td4222BloodGlucose)meter.GetRecord(1)).Value);
        }

        [Fact]
        public void FullAndEmptyMemoryOfTheOlderModel()
        {
            List<string> lines = new List<string> { "checksum 0", "model 4222", "variant 2005" };
            for (int i = 0; i < 448; i++)
                lines.Add("record 2026/01/01 10:00 glucose " + (i + 100));
            Meter(lines);
            Td4222 meter = Connect(new SiliconLabHIDConnection(Vid, Pid));
            Assert.Equal(448, meter.GetRecordAmount());
            Assert.Equal(100, ((Td4222BloodGlucose)meter.GetRecord(0)).Value);
            Assert.Equal(547, ((Td4222BloodGlucose)meter.GetRecord(447)).Value);
            // The extra word line moves where index 0 starts. Index 10 then reads 100, the first
            // listed, and index 9 reads 547, the last. Index 0 reads 538, so the index wraps over
            // all 448 slots.
            lines.Add("word 00FC 0009");
            Meter(lines);
            connection.DisconnectMeter();
            meter = Connect(new SiliconLabHIDConnection(Vid, Pid));
            Assert.Equal(448, meter.GetRecordAmount());
            Assert.Equal(new[] { 538, 547, 100, 537 },
                Array.ConvertAll(new[] { 0, 9, 10, 447 }, i => ((Td4222BloodGlucose)meter.GetRecord(i)).Value));
            meter.ClearAllRecords();
            Assert.Equal(0, meter.GetRecordAmount());
        }

        [Fact]
        public void BridgesAreCountedAndScannedUpToTheMeter()
        {
            Meter(new[] { "bridges 3", "checksum 0", "model 4222", "variant 2005" });
            // Three bridges are counted. A default link and a fixed 19200 link both reach this
            // plain meter, which has no records.
            Assert.Equal(3, new SiliconLabHIDConnection(Vid, Pid).QueryDeviceAmount());
            Assert.Equal(0, Connect(new SiliconLabHIDConnection(Vid, Pid)).GetRecordAmount());
            connection.DisconnectMeter();
            Assert.Equal(0, Connect(new SiliconLabHIDConnection(Vid, Pid, BaudRateType.BR19200)).GetRecordAmount());
        }

        [Fact]
        public void ConnectMeterByTypeChecksTheModel()
        {
            Meter(new[] { "model 4223", "variant 2015" });
            // A typed connect refuses model 4223 with false. The same connection object then
            // succeeds once the file holds model 4222.
            connection = new SiliconLabHIDConnection(Vid, Pid);
            new Td4222(connection, 0, 0, 60, 2);
            Assert.False(connection.ConnectMeter(MeterType.Td4222));
            Meter(TiMeter);
            Assert.True(connection.ConnectMeter(MeterType.Td4222));
        }

        [Fact]
        public void NoBridgeOrWrongFixedBaudRaisesConnectToMeterException()
        {
            Meter(new[] { "bridges 0" });
            // Here ConnectMeter throws instead of returning false, both with no bridge and with a
            // fixed rate the meter does not use.
            Assert.Throws<ConnectToMeterException>(() => new SiliconLabHIDConnection(Vid, Pid).ConnectMeter());
            Meter(new[] { "baud 9600", "model 4222" });
            connection = new SiliconLabHIDConnection(Vid, Pid, BaudRateType.BR19200);
            new Td4222(connection, 0, 0, 60, 2);
            Assert.Throws<ConnectToMeterException>(() => connection.ConnectMeter());
        }

        [Fact]
        public void ReplyWithBadChecksumRaisesCheckSumException()
        {
            List<string> lines = new List<string>(TiMeter) { "badsum 2B" };
            Meter(lines);
            // Connect still succeeds, and the bad sum first shows on the record count. On the last
            // retry Exchange's catch filter no longer matches, so the CheckSumException escapes.
            Td4222 meter = Connect(new SiliconLabHIDConnection(Vid, Pid));
            Assert.Throws<CheckSumException>(() => meter.GetRecordAmount());
        }

        [Fact]
        public void ReplyArrivingInPiecesIsJoined()
        {
            Meter(new List<string>(TiMeter) { "split 3" });
            Assert.Equal("0123456789abcdef", Connect(new SiliconLabHIDConnection(Vid, Pid)).GetSerialNumber());
        }

        [Fact]
        public void DongleDialsAGivenAddressAndHangsUp()
        {
            Meter(new List<string>(TiMeter) { "dongle 001A7DDA7113 00A0508899AA" });
            // After DisconnectMeter, reads throw, and ConnectMeter on the same object dials again.
            // A meter without checksums behind the dongle gives false.
            Td4222 meter = Connect(new SiliconLabHIDConnection(Vid, Pid, "00A0508899AA"));
            Assert.Equal("0123456789abcdef", meter.GetSerialNumber());
            connection.DisconnectMeter();
            Assert.ThrowsAny<Exception>(() => meter.GetSerialNumber());
            Assert.True(connection.ConnectMeter());
            Assert.Equal(2, meter.GetRecordAmount());
            connection.DisconnectMeter();
            Meter(new List<string>(TiMeter) { "dongle 001A7DDA7113 00A0508899AA", "checksum 0" });
            Assert.False(connection.ConnectMeter());
            Meter(new List<string>(TiMeter) { "dongle 001A7DDA7113 00A0508899AA" });
            Assert.True(connection.ConnectMeter());
        }

        [Fact]
        public void DongleInquiryFindsAddressesAndConnects()
        {
            Meter(new List<string>(TiMeter) { "dongle 001A7DDA7113 00A0508899AA" });
            // Inquiry returns both addresses in the order the dongle line lists them.
            Assert.Equal(new[] { "001A7DDA7113", "00A0508899AA" },
                new SiliconLabHIDConnection(Vid, Pid, HIDConnectionType.BTDongle).DiscoveryTeldalorDeviceMac(true));
            Td4222 meter = Connect(new SiliconLabHIDConnection(Vid, Pid, HIDConnectionType.BTDongle));
            Assert.Equal(2, meter.GetRecordAmount());
            connection.DisconnectMeter();
            connection = new SiliconLabHIDConnection(Vid, Pid, HIDConnectionType.BTDongle);
            meter = new Td4222(connection, 0, 0, 60, 2);
            Assert.True(connection.ConnectMeter(MeterType.Td4222));
            Assert.Equal(2, meter.GetRecordAmount());
        }

        [Fact]
        public void DongleInquiryWithNoDongleFailsToConnect()
        {
            Meter(TiMeter);
            connection = new SiliconLabHIDConnection(Vid, Pid, HIDConnectionType.BTDongle);
            new Td4222(connection, 0, 0, 60, 2);
            // With no dongle line, both connect forms return false rather than throwing.
            Assert.False(connection.ConnectMeter());
            Assert.False(connection.ConnectMeter(MeterType.Td4222));
        }
    }
}
