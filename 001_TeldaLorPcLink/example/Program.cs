/*
 * Runs one library job chosen by the command-line words and prints each result. Main wraps Run, so
 * any exception is printed as its type name and message and the program exits with 1. Run returns
 * 2 when the arguments fit no job and 0 otherwise. Meter builds a HID connection, connects a
 * Td4222 and may set its clock or clear it before reading. Issc takes an ISSCDongleConnection
 * through discovery, link, EEPROM and bypass in turn.
 */
using System;
using System.Collections.Generic;
using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Meter;

namespace TeldaLor.PcLink.Example
{
    /// <summary>
    /// Runs each job of the library from the command line; the usage text lists them.
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// The two IDs handed to every SiliconLabHIDConnection made here.
        /// </summary>
        private const ushort Vid = 0x10C4;
        private const ushort Pid = 0xEA80;

        public static int Main(string[] args)
        {
            try
            {
                return Run(args);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.GetType().Name + ": " + ex.Message);
                return 1;
            }
        }

        /// <summary>
        /// Each branch needs its exact argument count, so "count extra" falls through to the usage
        /// text. For discover, a null address list becomes an empty one, which prints just "found:
        /// ".
        /// </summary>
        private static int Run(string[] args)
        {
            if (args.Length == 1 && args[0] == "count")
                Console.WriteLine("bridges: " + new SiliconLabHIDConnection(Vid, Pid).QueryDeviceAmount());
            else if (args.Length == 1 && args[0] == "discover")
                Console.WriteLine("found: " + string.Join(" ", new SiliconLabHIDConnection(Vid, Pid, HIDConnectionType.BTDongle).DiscoveryTeldalorDeviceMac(true) ?? new List<string>()));
            else if (args.Length >= 2 && args[0] == "meter")
                return Meter(args);
            else if (args.Length == 3 && args[0] == "issc")
                Issc(args[1], args[2]);
            else
            {
                Console.WriteLine("usage: Example count | discover | issc PORT ADDRESS\n" +
                    "       Example meter (uart [9600|19200] | dongle [ADDRESS]) [typed] [clock YYYY/MM/DD-HH:MM] [clear]");
                return 2;
            }
            return 0;
        }

        private static int Meter(string[] args)
        {
            List<string> options = new List<string>(args);
            SiliconLabHIDConnection connection;
            // A dongle with a 12-character third word dials that address and otherwise scans. For
            // the wire, 9600 or 19200 is cast to BaudRateType, whose values are the rates
            // themselves. Any other third word, such as typed, uses the two-argument constructor.
            if (args[1] == "dongle")
                connection = args.Length > 2 && args[2].Length == 12
                    ? new SiliconLabHIDConnection(Vid, Pid, args[2])
                    : new SiliconLabHIDConnection(Vid, Pid, HIDConnectionType.BTDongle);
            else if (args.Length > 2 && (args[2] == "9600" || args[2] == "19200"))
                connection = new SiliconLabHIDConnection(Vid, Pid, (BaudRateType)uint.Parse(args[2]));
            else
                connection = new SiliconLabHIDConnection(Vid, Pid);
            // The meter is built on the connection before ConnectMeter, the same order the tests
            // use.
            Td4222 meter = new Td4222(connection, 0, 0, 200, 2);
            bool connected = options.Contains("typed") ? connection.ConnectMeter(MeterType.Td4222) : connection.ConnectMeter();
            Console.WriteLine("connected: " + connected + " at " + connection.getBaudRate);
            if (!connected)
                return 1;
            // IndexOf gives -1 when clock is absent, and index 0 is always "meter", so a value
            // above 0 means it is present. A missing or malformed time after it throws, and Main
            // reports that with exit 1.
            int clock = options.IndexOf("clock");
            if (clock > 0)
                meter.SetDateTime(DateTime.ParseExact(args[clock + 1], "yyyy/MM/dd-HH:mm", null));
            // Clock and clear run before the reads, so the printed clock and record count already
            // show their effect.
            if (options.Contains("clear"))
                meter.ClearAllRecords();
            Console.WriteLine("model: " + meter.GetMeterType() + " (" + meter.GetMeterInfo() + ")");
            Console.WriteLine("serial: " + meter.GetSerialNumber());
            Console.WriteLine("clock: " + meter.GetDateTime().ToString("yyyy/MM/dd HH:mm"));
            int amount = meter.GetRecordAmount();
            Console.WriteLine("records: " + amount);
            for (int i = 0; i < amount; i++)
                Console.WriteLine(i + ": " + meter.GetRecord(i));
            // This is reached only on success; an exception above skips the disconnect.
            connection.DisconnectMeter();
            return 0;
        }

        private static void Issc(string port, string address)
        {
            ISSCDongleConnection dongle = new ISSCDongleConnection(port, address);
            Console.WriteLine("discovery: " + dongle.discovery() + " " + string.Join(" ", dongle.getMacList));
            Console.WriteLine("stopDiscovery: " + dongle.stopDiscovery());
            Console.WriteLine("ConnectMeter: " + dongle.ConnectMeter());
            Console.WriteLine("btInit: " + dongle.btInit() + " linkSetup: " + dongle.linkSetup());
            foreach (ModuleSettingEnum setting in Enum.GetValues(typeof(ModuleSettingEnum)))
            {
                // Writes a value numbered by the setting, so APPBundleID gives TeldaLor2. Results
                // are printed and not checked, so a failed step does not stop the next one.
                // TrimEnd drops the NUL padding of EEPResult for display.
                bool written = dongle.writeEEPROM(setting, "TeldaLor" + (int)setting);
                Console.WriteLine(setting + ": write " + written + " read " + dongle.readEEPROM(setting) + " \"" + dongle.EEPResult.TrimEnd('\0') + "\"");
            }
            Console.WriteLine("DataByPass: " + dongle.DataByPass(new byte[] { 0x5A }));
            Console.WriteLine("linkTerminate: " + dongle.linkTerminate());
            dongle.DisconnectBluetooth();
        }
    }
}
