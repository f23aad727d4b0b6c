/*
 * Tests ISSCDongleConnection against an isscdongle process that each test starts with the port
 * name and two addresses. The constructor first deletes any old port file and waits for one output
 * line before a test runs. Dispose disconnects Bluetooth if a connection was made, then kills the
 * process and waits for it to exit.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Exceptions;
using Xunit;

namespace TeldaLor.PcLink.Tests
{
    /// <summary>
    /// ISSCDongleConnection on the dongle stand-in, started on a pseudo-terminal for each test.
    /// </summary>
    public class IsscDongleTests : IDisposable
    {
        private const string Port = "ISSCT";
        private readonly Process dongle;
        private ISSCDongleConnection connection;

        public IsscDongleTests()
        {
            File.Delete(Port);
            dongle = Process.Start(new ProcessStartInfo(Path.Combine(AppContext.BaseDirectory, "isscdongle"), Port + " 001A7DDA7113 00A0508899AA") { RedirectStandardOutput = true });
            // ReadLine blocks until the process prints, so no test starts before it.
            dongle.StandardOutput.ReadLine();
        }

        public void Dispose()
        {
            if (connection != null)
                connection.DisconnectBluetooth();
            dongle.Kill();
            dongle.WaitForExit();
        }

        [Fact]
        public void MissingPortRaisesCreateConnectionException()
        {
            // A port name that doesn't exist fails in the constructor.
            Assert.Throws<CreateConnectionException>(() => new ISSCDongleConnection("NOPORT9", "00A0508899AA"));
        }

        [Fact]
        public void DiscoveryListsTheAddressesAndStops()
        {
            connection = new ISSCDongleConnection(Port, "00A0508899AA");
            Assert.True(connection.discovery());
            Assert.Equal(new[] { "001A7DDA7113", "00A0508899AA" }, connection.getMacList);
            Assert.True(connection.stopDiscovery());
        }

        [Fact]
        public void LinkCarriesSettingsAndBypassUntilTerminated()
        {
            connection = new ISSCDongleConnection(Port, "00A0508899AA");
            Assert.True(connection.ConnectMeter());
            Assert.True(connection.btInit());
            Assert.True(connection.linkSetup());
            Assert.True(connection.writeEEPROM(ModuleSettingEnum.APPBundleID, "com.teldalor"));
            Assert.True(connection.writeEEPROM(ModuleSettingEnum.BTDeviceName, "Meter42"));
            Assert.True(connection.readEEPROM(ModuleSettingEnum.BTDeviceName));
            // Reads come back padded with NULs to a fixed width per setting. Meter42 is 7
            // characters plus 9 NULs, making 16; com.teldalor is 12 plus 20, making 32.
            Assert.Equal("Meter42" + new string('\0', 9), connection.EEPResult);
            Assert.True(connection.readEEPROM(ModuleSettingEnum.APPBundleID));
            Assert.Equal("com.teldalor" + new string('\0', 20), connection.EEPResult);
            Assert.True(connection.DataByPass(new byte[] { 0x5A }));
            Assert.True(connection.DataByPass(new byte[12]));
            Assert.True(connection.linkTerminate());
        }

        [Fact]
        public void UnknownAddressAndBypassWithoutLinkAreRefused()
        {
            // An address outside the two given at start can't connect, and bypass without a link
            // is refused.
            connection = new ISSCDongleConnection(Port, "112233445566");
            Assert.False(connection.ConnectMeter());
            Assert.False(connection.DataByPass(new byte[] { 0x5A }));
        }
    }
}
