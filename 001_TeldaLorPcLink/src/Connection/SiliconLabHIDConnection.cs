/*
 * Drives a meter through a HID-to-UART bridge by way of a native DLL. The meter is reached either
 * straight over the UART or through a Bluetooth dongle that is steered with text AT commands.
 * ConnectMeter enumerates the bridges that match the VID/PID and opens one by index with
 * initHIDCable. Over UART with no rate chosen it probes 19200 and then 9600; on the dongle path it
 * first dials a MAC, either given or found by inquiry, with AT, ATS318 and ATD. Then
 * ConnectWithMeter checks that the meter answers. The native handle, the chosen rate, the
 * remembered bridge index and the dongle flag are shared by all these methods, so a connect must
 * come before Send and Receive, and DisconnectMeter releases the handle.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using TeldaLor.PcLink.Exceptions;
using log4net;
using System.Threading;
using TeldaLor.PcLink.Meter;
using System.Timers;
using System.Management;

// @控制元件 SiliconLab Bluetooth Connection Class V4
namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// Relies on AbstractConnection for RxTimeoutInMs, IsMeterAlive, IsMeterAliveNoChecksum and
    /// GetMeterInfo. It keeps a single native handle in hidDevice, which each open overwrites.
    /// </summary>
    public class SiliconLabHIDConnection : AbstractConnection
    {
        #region   CSharp Wrap DLL Import
        
        // return value
        private const byte HID_UART_SUCCESS = 0x00;
        /// <summary>
        /// Status codes of the native functions. Calls below compare their int result against
        /// HID_UART_SUCCESS where they check it at all, and ReceiveAT also accepts
        /// HID_UART_READ_TIMED_OUT.
        /// </summary>
        private const byte HID_UART_DEVICE_NOT_FOUND = 0x01;
        private const byte HID_UART_INVALID_HANDLE = 0x02;
        private const byte HID_UART_INVALID_DEVICE_OBJECT = 0x03;
        private const byte HID_UART_INVALID_PARAMETER = 0x04;
        private const byte HID_UART_INVALID_REQUEST_LENGTH = 0x05;
        private const byte HID_UART_READ_ERROR = 0x10;
        private const byte HID_UART_WRITE_ERROR = 0x11;
        private const byte HID_UART_READ_TIMED_OUT = 0x12;
        private const byte HID_UART_WRITE_TIMED_OUT = 0x13;
        private const byte HID_UART_DEVICE_IO_FAILED = 0x14;
        private const byte HID_UART_DEVICE_ACCESS_ERROR = 0x15;
        private const byte HID_UART_DEVICE_NOT_SUPPORTED = 0x16;
        private const byte HID_UART_UNKNOWN_ERROR = 0xFF;
        // string type
        private const byte HID_UART_GET_VID_STR = 0x01;
        private const byte HID_UART_GET_PID_STR = 0x02;
        private const byte HID_UART_GET_PATH_STR = 0x03;
        private const byte HID_UART_GET_SERIAL_STR = 0x04;
        private const byte HID_UART_GET_MANUFACTURER_STR = 0x05;
        private const byte HID_UART_GET_PRODUCT_STR = 0x06;
        private const uint HID_UART_DEVICE_STRLEN = 260;
        // parity error reasons
        private const byte HID_UART_PARITY_ERROR = 0x01;
        private const byte HID_UART_OVERRUN_ERROR = 0x02;
        // uart parameter
        private const byte HID_UART_FIVE_DATA_BITS = 0x00;
        private const byte HID_UART_SIX_DATA_BITS = 0x01;
        private const byte HID_UART_SEVEN_DATA_BITS = 0x02;
        private const byte HID_UART_EIGHT_DATA_BITS = 0x03;
        private const byte HID_UART_NO_PARITY = 0x00;
        private const byte HID_UART_ODD_PARITY = 0x01;
        private const byte HID_UART_EVEN_PARITY = 0x02;
        private const byte HID_UART_MARK_PARITY = 0x03;
        private const byte HID_UART_SPACE_PARITY = 0x04;
        private const byte HID_UART_SHORT_STOP_BIT = 0x00;
        private const byte HID_UART_LONG_STOP_BIT = 0x01;
        private const byte HID_UART_NO_FLOW_CONTROL = 0x00;
        private const byte HID_UART_RTS_CTS_FLOW_CONTROL = 0x01;
        // Input output buffer size

        private const uint HID_UART_MIN_READ_SIZE = 1;
        private const uint HID_UART_MAX_READ_SIZE = 32768;
        private const uint HID_UART_MIN_WRITE_SIZE = 1;
        private const uint HID_UART_MAX_WRITE_SIZE = 4096;

        /// <summary>
        /// Each import returns a status code matching the constants above, and its ref parameters
        /// (device handle, counts, open flag) are filled in by the DLL.
        /// </summary>
        [DllImport("TeldaLorHIDtoUART.dll")]
        static extern int HidUart_GetNumDevices(ref uint numDevices, ushort vid, ushort pid);
        [DllImport("TeldaLorHIDtoUART.dll")]
        static extern int HidUart_Open(ref IntPtr device, uint deviceNum, ushort vid, ushort pid);
        [DllImport("TeldaLorHIDtoUART.dll", EntryPoint = "HidUart_Close")]
        static extern int HidUart_Close(IntPtr device);
        [DllImport("TeldaLorHIDtoUART.dll")]
        static extern int HidUart_IsOpened(IntPtr device, ref int opened);
        [DllImport("TeldaLorHIDtoUART.dll", EntryPoint = "HidUart_SetUartEnable")]
        static extern int HidUart_SetUartEnable(IntPtr device, int enable);
        [DllImport("TeldaLorHIDtoUART.dll")]
        static extern int HidUart_Read(IntPtr device, byte[] buffer, uint numBytesToRead, ref uint numBytesRead);
        [DllImport("TeldaLorHIDtoUART.dll")]
        static extern int HidUart_Write(IntPtr device, byte[] buffer, uint numBytesToWrite, ref uint numBytesWritten);
        [DllImport("TeldaLorHIDtoUART.dll")]
        static extern int HidUart_FlushBuffers(IntPtr device, int flushTransmit, int flushReceive);
        [DllImport("TeldaLorHIDtoUART.dll")]
        static extern int HidUart_SetTimeouts(IntPtr device, uint readTimeout, uint writeTimeout);
        [DllImport("TeldaLorHIDtoUART.dll", EntryPoint = "HidUart_SetUartConfig")]
        static extern int HidUart_SetUartConfig(IntPtr device, uint baudRate, byte dataBits, byte parity, byte stopBits, byte flowControl);
        [DllImport("TeldaLorHIDtoUART.dll")]
        static extern int HidUart_Reset(IntPtr device);
        #endregion
        private static readonly ILog log = LogManager.GetLogger(typeof(SiliconLabHIDConnection));
        /// <summary>
        /// Passed to every enumerate and open call, so device indexes count within the list for
        /// this VID/PID pair.
        /// </summary>
        private ushort meterVID = 0;
        private ushort meterPID = 0;
        /// <summary>
        /// Zero means "not chosen yet": the connect paths then try 19200 and then 9600.
        /// ConnectWithMeter puts it back to zero after any failed handshake over UART, so the next
        /// ConnectMeter probes again.
        /// </summary>
        private uint baudRate = 0;// HID uart default is 0
        /// <summary>
        /// Reads 0 until a rate is picked, and again after a failed handshake over UART.
        /// </summary>
        public uint getBaudRate { get { return baudRate; } }
        /// <summary>
        /// Handed to IsMeterAlive and IsMeterAliveNoChecksum as their argument on every handshake.
        /// </summary>
        private int connectRetryTime = 2;
        /// <summary>
        /// Read and write timeout that AT() sets on the device before it sends its first command.
        /// </summary>
        private uint rxATCmdTimeoutInMS = 200;
        /// <summary>
        /// Zero means no handle. HidUart_Open in initHIDCable fills it, and it goes back to zero
        /// only after a close that succeeded.
        /// </summary>
        private IntPtr hidDevice = IntPtr.Zero;
        /// <summary>
        /// Selects the branch taken in connectSpecifiedHID, ConnectWithMeter and DisconnectMeter.
        /// </summary>
        private HIDConnectionType connectWay = HIDConnectionType.UART;
        /// <summary>
        /// When true, the dongle dials macAddress directly. The inquiry path sets it as soon as it
        /// tries its first MAC.
        /// </summary>
        private bool isAssignMac = false;
        private string macAddress;
        /// <summary>
        /// Set only after a successful ATD dial. While it is true, ConnectBTDongle returns true
        /// without reopening or dialling, and DisconnectMeter clears it.
        /// </summary>
        private bool isBTDongleConnected = false;
        /// <summary>
        /// Index of the bridge that last connected. Zero also means none is remembered, which does
        /// no harm because the full scan starts at index 0 anyway.
        /// </summary>
        private uint connectedHIDNO = 0;

        /// <summary>
        /// 訊號連接器
        /// </summary>
        /// <param name="meterVID">HID Meter's VID</param>
        /// <param name="meterPID">HID Meter's PID</param>
        public SiliconLabHIDConnection(ushort meterVID, ushort meterPID)
        {
            // UART with rate probing: baudRate 0 makes the first connect try 19200 and then 9600.
            this.meterVID = meterVID;
            this.meterPID = meterPID;
            this.baudRate = 0;
            this.connectWay = HIDConnectionType.UART;
        }

        /// <summary>
        /// 訊號連接器
        /// </summary>
        /// <param name="meterVID">HID Meter's VID</param>
        /// <param name="meterPID">HID Meter's PID</param>
        /// <param name="baudRate">HID Meter's Baud Rate</param>
        public SiliconLabHIDConnection(ushort meterVID, ushort meterPID, BaudRateType baudRate)
        {
            this.meterVID = meterVID;
            this.meterPID = meterPID;
            // The enum value, cast to uint, is passed to SetUartConfig as the rate. Since it is
            // not zero, no probing happens, and a failed handshake throws. Either enum value keeps
            // the UART path.
            this.baudRate = (uint)baudRate;
            if (baudRate == BaudRateType.BR9600) this.connectWay = HIDConnectionType.UART;
            else this.connectWay = HIDConnectionType.UART;
        }
        /// <summary>
        /// 訊號連接器
        /// </summary>
        /// <param name="meterVID">HID Meter's VID</param>
        /// <param name="meterPID">HID Meter's PID</param>
        /// <param name="conType">Connection Type</param>
        public SiliconLabHIDConnection(ushort meterVID, ushort meterPID, HIDConnectionType conType)
            : this(meterVID, meterPID)
        {
            // The delegated constructor has already set UART and rate 0. The switch then fixes the
            // dongle at 19200 and leaves any other type at 0.
            this.connectWay = conType;
            switch (conType)
            {
                case HIDConnectionType.UART:
                    this.baudRate = 0;
                    break;
                case HIDConnectionType.BTDongle:
                    this.baudRate = 19200;
                    break;
                default:
                    break;
            }
        }
        /// <summary>
        /// 訊號連接器
        /// </summary>
        /// <param name="meterVID">HID Meter's VID</param>
        /// <param name="meterPID">HID Meter's PID</param>
        /// <param name="mac">MAC of HID Meter</param>
        public SiliconLabHIDConnection(ushort meterVID, ushort meterPID, string mac)
        {
            // With a MAC given, connect skips the inquiry and dials this MAC at 19200.
            this.connectWay = HIDConnectionType.BTDongle;
            this.baudRate = 19200;
            this.meterVID = meterVID;
            this.meterPID = meterPID;
            this.isAssignMac = true;
            this.macAddress = mac;
        }
        /// <summary>
        /// Get or Set connection type
        /// </summary>
        public HIDConnectionType HIDConnectWay
        {
            get
            {
                return this.connectWay;
            }
            set
            {
                // Only the path changes here; baudRate keeps whatever the constructor chose.
                this.connectWay = value;
            }
        }

        /// <summary>
        /// 查詢 HID 設備數量(不保證在之所有連發該量的 HID 機器都是 TeldaLor designed device)
        /// </summary>
        /// <returns>回傳 HID 設備數量，如果回傳 0 則表示 PC 端沒有找到任何 TeldaLor HID 設備</returns>
        public int QueryDeviceAmount()
        {
            // Any non-success status is reported as zero devices, so a driver error looks the same
            // as no bridge at all.
            uint numDevices = 0;
            return (HidUart_GetNumDevices(ref numDevices, meterVID, meterPID) != HID_UART_SUCCESS) ?
                0 : (int)numDevices;
        }

        public override int RxTimeoutInMs
        {
            get
            {
                return base.RxTimeoutInMs;
            }
            set
            {
                // The value is stored in the base first, so a closed connection picks it up at the
                // next initHIDCable. With a handle open it is also pushed to the device as both
                // the read and the write timeout. A driver failure throws after the new value is
                // already stored.
                base.RxTimeoutInMs = value;
                if (IsConnectionOpened())
                {
                    if (HidUart_SetTimeouts(hidDevice, (uint)value, (uint)value) != HID_UART_SUCCESS)
                    {
                        throw new Exception("set RxTimeoutInMs property fail");
                    }
                }
            }
        }

        /// <summary>
        /// 連接 Teldalor 機器
        /// </summary>
        public override bool ConnectMeter()
        {
            // When a bridge index is remembered, only that bridge is tried. A
            // ConnectToMeterException thrown for it, such as on a fixed-rate failure, is not
            // caught here and reaches the caller. If the second enumeration fails, false is
            // returned.
            bool isConnected = false;
            uint HIDNumber = 0;
            //先檢查是否連接了指定的HID Meter
            if (QueryDeviceAmount() < 1) throw new ConnectToMeterException("HID meter not found");
            if (HidUart_GetNumDevices(ref HIDNumber, meterVID, meterPID) == HID_UART_SUCCESS)
            {
                if (this.connectedHIDNO == 0)
                {
                    isConnected = connectAllHID(HIDNumber);
                }
                else
                {
                    if (connectSpecifiedHID(this.connectedHIDNO)) isConnected = true;
                    else
                    {
                        // Clearing the index makes the recursive call take the full-scan branch,
                        // so the recursion goes only one level deep.
                        this.connectedHIDNO = 0;
                        isConnected = ConnectMeter();
                    }
                }
            }
            return isConnected;
        }

        /// <summary>
        /// Same flow as ConnectMeter, but a bridge only counts when the meter's project code also
        /// matches meterName.
        /// </summary>
        public bool ConnectMeter(MeterType meterName)
        {
            bool isConnected = false;
            uint HIDNumber = 0;
            //先檢查是否連接了指定的HID Meter
            if (QueryDeviceAmount() < 1) throw new ConnectToMeterException("HID meter not found");
            if (HidUart_GetNumDevices(ref HIDNumber, meterVID, meterPID) == HID_UART_SUCCESS)
            {
                if (this.connectedHIDNO == 0)
                {
                    isConnected = connectAllHID(HIDNumber, meterName);
                }
                else
                {
                    if (connectSpecifiedHID(this.connectedHIDNO,meterName)) isConnected = true;
                    else
                    {
                        this.connectedHIDNO = 0;
                        isConnected = ConnectMeter(meterName);
                    }
                }
            }
            return isConnected;
        }

        private bool connectAllHID(uint hidDeviceNumber)
        {
            bool connected = false;
            ConnectToMeterException failure = null;
            // Bridges are tried in enumeration order, and the first one that succeeds wins. Its
            // index is kept for the next connect. A bridge that throws (fixed baud) does not end
            // the scan; its exception is thrown only when no bridge connected.
            for (uint i = 0; i < hidDeviceNumber; i++) // check each hid device
            {
                try
                {
                    if (connectSpecifiedHID(i))
                    {
                        this.connectedHIDNO = i;
                        connected = true;
                        break;
                    }
                }
                catch (ConnectToMeterException ex) { failure = ex; }
            }
            // When every bridge just returned false, the method returns false without an
            // exception.
            if (!connected && failure != null) throw failure;
            return connected;
        }
        /// <summary>
        /// Returns true when bridge i ends up open with a meter answering. Probing over UART never
        /// throws from here, while a fixed rate throws on failure.
        /// </summary>
        private bool connectSpecifiedHID(uint i)
        {
            bool isOk = false;
            switch (connectWay)
            {
                case HIDConnectionType.UART:
                    if (this.baudRate == 0)
                    {
                        // 19200 is tried before 9600. Every failed attempt closes the handle
                        // before the next rate reopens it, and the first success ends the loop.
                        BaudRateType[] tryBaudRateArray = new BaudRateType[] { BaudRateType.BR19200, BaudRateType.BR9600 };
                        foreach (BaudRateType br in tryBaudRateArray)
                        {
                            this.baudRate = (uint)br;
                            if (initHIDCable(i))
                            {
                                if (ConnectWithMeter()) { isOk = true; break; }
                                else DisconnectMeter();
                            }
                            else DisconnectMeter();
                        }
                    }
                    else
                    {
                        // With a fixed rate there is a single attempt. A failure closes the handle
                        // and throws, and connectAllHID keeps that exception while it tries the
                        // next bridge.
                        if (initHIDCable(i))
                        {
                            if (ConnectWithMeter()) return true;
                            else
                            {
                                DisconnectMeter();
                                throw new ConnectToMeterException("connectSpecifiedHID::ConnectWithMeter Fail");
                            }
                        }
                        else
                        {
                            DisconnectMeter();
                            throw new ConnectToMeterException("connectSpecifiedHID::initHIDCable Fail ");
                        }
                    }
                    break;
                case HIDConnectionType.BTDongle:
                    // The remembered MAC is dialled. On failure false is returned and the handle
                    // is left as ConnectBTDongle left it.
                    if (isAssignMac)
                    {
                        if (ConnectBTDongle(i) && ConnectWithMeter()) return true;
                    }
                    else
                    {
                        // With no MAC given, the dongle runs an inquiry and each MAC found is
                        // dialled in turn until one connects (none when the inquiry failed).
                        // isAssignMac stays true afterwards, so later connects dial the last MAC
                        // tried. The handle is closed after the loop only when no MAC connected.
                        List<string> macArList = DiscoveryTeldalorDeviceMac(false);
                        for (int macArIdx = 0; macArList != null && macArIdx < macArList.Count; macArIdx++)
                        {
                            this.macAddress = macArList[macArIdx];
                            this.isAssignMac = true;
                            if (ConnectBTDongle(i) && ConnectWithMeter()) { isOk = true; break; }
                        }
                        if (!isOk) DisconnectMeter();
                    }
                    break;
                default:break;
            }
            return isOk;
        }

        private bool connectAllHID(uint hidDeviceNumber, MeterType projCode)
        {
            bool connected = false;
            ConnectToMeterException failure = null;
            for (uint i = 0; i < hidDeviceNumber; i++) // check each hid device
            {
                try
                {
                    if (connectSpecifiedHID(i,projCode))
                    {
                        this.connectedHIDNO = i;
                        connected = true;
                        break;
                    }
                }
                catch (ConnectToMeterException ex) { failure = ex; }
            }
            if (!connected && failure != null) throw failure;
            return connected;
        }
        /// <summary>
        /// Probing here differs from connectSpecifiedHID(uint) in two ways. An open or configure
        /// failure throws at once without trying 9600, and a meter that answers but reports another
        /// project code is closed before the next rate is tried.
        /// </summary>
        private bool connectSpecifiedHID(uint i ,MeterType projCode)
        {
            bool isOk = false;
            switch (this.connectWay)
            {
                case HIDConnectionType.UART:
                    if (this.baudRate == 0)
                    {
                        BaudRateType[] tryBaudRateArray = new BaudRateType[] { BaudRateType.BR19200, BaudRateType.BR9600 };
                        foreach (BaudRateType br in tryBaudRateArray)
                        {
                            this.baudRate = (uint)br;
                            if (initHIDCable(i))
                            {
                                if (ConnectWithMeter() && CheckMeterType(projCode))
                                {
                                    isOk = true;
                                    break;
                                }
                                else DisconnectMeter();
                            }
                            else
                            {
                                DisconnectMeter();
                                throw new ConnectToMeterException("ConnectWithMeter");
                            }
                        }
                    }
                    else
                    {
                        if (initHIDCable(i))
                        {
                            if (ConnectWithMeter() && CheckMeterType(projCode)) return true;
                            else
                            {
                                DisconnectMeter();
                                throw new ConnectToMeterException("ConnectWithMeter fail");
                            }
                        }
                        else
                        {
                            DisconnectMeter();
                            throw new ConnectToMeterException("initHIDCable fail");
                        }
                    }
                    break;
                case HIDConnectionType.BTDongle:
                    if (isAssignMac)
                    {
                        if (ConnectBTDongle(i) && ConnectWithMeter() && CheckMeterType(projCode)) return true;
                    }
                    else
                    {
                        List<string> macArList = DiscoveryTeldalorDeviceMac(false);
                        for (int macArIdx = 0; macArList != null && macArIdx < macArList.Count; macArIdx++)
                        {
                            this.macAddress = macArList[macArIdx];
                            this.isAssignMac = true;
                            // The loop stops at the first MAC whose meter also matches projCode.
                            // The DisconnectMeter below runs only when none matched.
                            if (ConnectBTDongle(i) && ConnectWithMeter() && CheckMeterType(projCode))
                            {
                                isOk = true;
                                break;
                            }
                        }
                        if (!isOk) DisconnectMeter();
                    }
                    break;
                default: break;
            }
            return isOk;
        }
        /// <summary>
        /// Compares "Td" plus the project number from GetMeterInfo with the enum member's name,
        /// case-sensitively. For example, ProjectNo 1234 gives "Td1234", which matches only a
        /// member named Td1234. A handshake must already have succeeded.
        /// </summary>
        private bool CheckMeterType(MeterType meterName)
        {
            string shortMeterName = "Td" + this.GetMeterInfo().ProjectNo;
            if (shortMeterName == meterName.ToString()) return true;
            return false;
        }
        /// <summary>
        /// The steps run in order, each only when the one before it succeeded: reopen bridge idx,
        /// wake the dongle with AT, send ATS318, then dial the MAC. Without a MAC, or with
        /// isAssignMac false, nothing is opened and the current flag is returned. Exceptions are
        /// rethrown to the caller.
        /// </summary>
        private bool ConnectBTDongle(uint idx)
        {
            try
            {
                if (isBTDongleConnected) return true;
                if (this.macAddress != null && this.isAssignMac)
                {
                    if (
                        initHIDCable(idx) &&
                        AT() &&
                        ATS318() &&
                        ATD(this.macAddress)
                       ) this.isBTDongleConnected = true;
                }
                return isBTDongleConnected;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Over UART the checksum handshake runs first, and the no-checksum form runs only when it
        /// fails. The dongle path uses the checksum form alone.
        /// </summary>
        private bool ConnectWithMeter()
        {
            bool connected = false;
            switch (this.connectWay)
            {
                case HIDConnectionType.UART:
                    if (IsMeterAlive(connectRetryTime) || IsMeterAliveNoChecksum(connectRetryTime)) connected = true;
                    break;
                case HIDConnectionType.BTDongle:
                    if (this.IsMeterAlive(connectRetryTime)) connected = true;
                    break;
                default:break;
            }

            if (!connected)
            {
                DisconnectMeter();
                // Over UART, resetting to zero makes the next connect probe the baud rate again; a
                // rate given by the caller is not kept after a failure. The dongle keeps its 19200.
                if (this.connectWay == HIDConnectionType.UART) this.baudRate = 0;
            }

            return connected;
        }
        /// <summary>
        /// Unlike ConnectMeter, an open handle whose meter answers is reused without reopening, and
        /// no bridge index is remembered. Failures never throw: every bridge and rate is tried, and
        /// false comes back at the end.
        /// </summary>
        private bool ConnectMeterOld()
        {
            if (QueryDeviceAmount() < 1) throw new ConnectToMeterException("HID meter not found");
            if (IsConnectionOpened() &&
                (IsMeterAlive(connectRetryTime) || IsMeterAliveNoChecksum(connectRetryTime)))
                return true;

            uint HIDNumber = 0;
            if (HidUart_GetNumDevices(ref HIDNumber, meterVID, meterPID) == HID_UART_SUCCESS)
            {
                for (uint i = 0; i < HIDNumber; i++) // check each hid device
                {
                    if (this.baudRate == 0)
                    {
                        //Try BR
                        foreach (BaudRateType br in new BaudRateType[] { BaudRateType.BR19200, BaudRateType.BR9600 })
                        {
                            if (br != BaudRateType.NotDefined)
                            {
                                baudRate = (uint)br;
                                if (initHIDCable(i))
                                {
                                    if (IsMeterAlive(connectRetryTime) || IsMeterAliveNoChecksum(connectRetryTime))
                                    {
                                        return true;
                                    }
                                    else
                                    {
                                        DisconnectMeter();
                                        // Back to zero, so the next bridge in the loop also enters
                                        // the probing branch.
                                        this.baudRate = 0;
                                    }
                                }
                                else
                                {
                                    DisconnectMeter();
                                }
                            }
                        }
                    }
                    else
                    {
                        // specific BR mean no retry to find baud rate
                        if (initHIDCable(i))
                        {
                            if (IsMeterAlive(connectRetryTime) || IsMeterAliveNoChecksum(connectRetryTime))
                            {
                                return true;
                            }
                            else
                            {
                                DisconnectMeter();
                            }
                        }
                        else
                        {
                            DisconnectMeter();
                        }
                    }
                }// end for loop
            }
            return false;
        }

        /// <summary>
        /// Any open handle is closed first, and the pointer is zeroed only when that close
        /// succeeds. The open, configure and timeout steps short-circuit, so a false result can
        /// leave the handle open; the UART connect paths run DisconnectMeter after false. The frame
        /// is 8 data bits, no parity, short stop bit and no flow control, at the current baudRate.
        /// </summary>
        private bool initHIDCable(uint i)
        {
            int isOpen = 0;
            if (HidUart_IsOpened(hidDevice, ref isOpen) == HID_UART_SUCCESS &&
                isOpen == 1 &&
                HidUart_Close(hidDevice) == HID_UART_SUCCESS)
            {
                hidDevice = IntPtr.Zero;
            }

            return ((HidUart_Open(ref hidDevice, i, meterVID, meterPID) == HID_UART_SUCCESS) &&
                (HidUart_SetUartConfig(hidDevice, baudRate, HID_UART_EIGHT_DATA_BITS, HID_UART_NO_PARITY, HID_UART_SHORT_STOP_BIT, HID_UART_NO_FLOW_CONTROL) == HID_UART_SUCCESS) &&
                (HidUart_SetTimeouts(hidDevice, (uint)this.RxTimeoutInMs, (uint)this.RxTimeoutInMs) == HID_UART_SUCCESS));
        }
        /// <summary>
        /// True only with a non-zero handle for which the driver reports an open flag of 1. A
        /// driver error counts as closed.
        /// </summary>
        private bool IsConnectionOpened()
        {
            int isOpen = 0;
            return (hidDevice != IntPtr.Zero &&
                HidUart_IsOpened(hidDevice, ref isOpen) == HID_UART_SUCCESS &&
                isOpen == 1);
        }

        /// <summary>
        /// Does nothing when no handle is open, and then the dongle flag is also left unchanged.
        /// The replies to +++AT and ATH are not checked, and the flag is cleared either way. If the
        /// close fails, the handle is kept and the failure is only logged.
        /// </summary>
        public override void DisconnectMeter()
        {
            if (IsConnectionOpened())
            {
                // Before the handle is closed, the dongle is switched from data mode to command
                // mode with "+++AT". Then ATH hangs up the radio link and the buffers are drained,
                // so the next connect opens and dials again.
                if(this.isBTDongleConnected && this.connectWay == HIDConnectionType.BTDongle)
                {
                    ChangeToATMode();
                    ATH();
                    ClearIOBuffer();
                    this.isBTDongleConnected = false;
                }
                int closeStatus = HidUart_Close(hidDevice);
                if (closeStatus == HID_UART_SUCCESS) hidDevice = IntPtr.Zero;
                else log.Error("CloseConnectionFail");
            }
        }
        public override void DisconnectBluetooth()
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// Flushes both driver buffers, then makes one read of up to 1024 bytes to drain what
        /// arrived after the flush. The bytes and both statuses are discarded, and the read can
        /// wait up to the device's current read timeout.
        /// </summary>
        protected override void ClearIOBuffer()
        {

            HidUart_FlushBuffers(hidDevice, 1, 1);

            uint leftCnt = 1024;
            uint rxCnt = leftCnt;
            byte[] rxby = new byte[leftCnt];

            HidUart_Read(hidDevice, rxby, leftCnt, ref rxCnt);

        }

        /// <summary>
        /// Each byte goes out in its own HidUart_Write call, and the first failing write stops the
        /// loop. The method throws unless every byte's write returned success. An empty array also
        /// throws, because isSent stays false.
        /// </summary>
        public override void Send(byte[] txCmd)
        {
            log.Debug("txCmd : " + MeterCmdUtil.ConvertToHexString(txCmd));
            uint dataLength = (uint)txCmd.Length;
            uint txlen = 1;
            uint txcnt = 0;
            uint sentCnt = 0;
            bool isSent = false;
            byte[] txCmdArray = new byte[1];

            for (int z = 0; z < dataLength; z++)
            {
                txCmdArray[0] = txCmd[z];
                if (HidUart_Write(hidDevice, txCmdArray, txlen, ref txcnt) == HID_UART_SUCCESS)
                {
                    isSent = true;
                    sentCnt++;
                }
                else break;
            }

            if (!isSent || sentCnt != dataLength) throw new Exception("call Send(...) method fail");
        }

        /// <summary>
        /// With the error flag set, calls made through this type fail to compile, while a call made
        /// through the base type reaches the throw.
        /// </summary>
        [Obsolete("not support this method", true)]
        public override void Send(string txCmd)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The base RxTimeoutInMs serves as the overall deadline.
        /// </summary>
        public override byte[] Receive(int rxCmdLength)
        {
            return this.Receive(rxCmdLength, RxTimeoutInMs);
        }

        [Obsolete("not support this method", true)]
        public override string Receive()
        {
            throw new NotSupportedException();
        }

        public override byte[] Receive(int rxCmdLength, int rxTimeoutInMS)
        {
            byte[] rxArray = new byte[rxCmdLength];
            byte[] rxPart = new byte[rxCmdLength];
            uint RxExpected = (uint)rxArray.Length;
            uint RxActual = 0;
            uint RxTotal = 0;
            DateTime startTime = DateTime.Now;
            // Each read asks for the bytes still missing, and what it returns is put after the
            // bytes read before, until all rxCmdLength bytes are in. The deadline is checked
            // against the wall clock after each short read, so one blocking read can push the
            // total past rxTimeoutInMS.
            while (HidUart_Read(hidDevice, rxPart, RxExpected - RxTotal, ref RxActual) != HID_UART_SUCCESS || (RxExpected > RxTotal + RxActual))
            {
                // Example: for 10 bytes, a read returning 4 copies them to offset 0, and the next
                // read asks for 6. If that read returns all 6, the loop ends and the copy after it
                // places them at offset 4. Bytes from a read with a failed status are copied too,
                // and on timeout the partial bytes are dropped along with the exception.
                Array.Copy(rxPart, 0, rxArray, RxTotal, RxActual);
                RxTotal += RxActual;
                RxActual = 0;
                if ((DateTime.Now - startTime).TotalMilliseconds > rxTimeoutInMS)
                {
                    throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                }

                Thread.Sleep(1);
            }
            Array.Copy(rxPart, 0, rxArray, RxTotal, RxActual);
            log.Debug("rxCmd : " + MeterCmdUtil.ConvertToHexString(rxArray) + " / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);

            return rxArray;
        }
        /// <summary>
        /// Sets both device timeouts to rxTimeout, and they stay set after return. It then makes a
        /// single read of up to 1024 bytes. A timed-out read counts as success, so the reply may be
        /// partial or empty, and any other status returns null.
        /// </summary>
        public byte[] ReceiveAT(uint rxTimeout)
        {
            byte[] rxArray = new byte[1024];
            uint RxExpected = (uint)rxArray.Length;
            uint RxActual = 0;
            int rslt = HidUart_SetTimeouts(hidDevice, rxTimeout, rxTimeout);
            rslt = HidUart_Read(hidDevice, rxArray, RxExpected, ref RxActual);
            switch (rslt)
            {
                case HID_UART_READ_TIMED_OUT:
                case HID_UART_SUCCESS:
                    {
                        byte[] rxFinArray = new byte[RxActual];
                        for (int i = 0; i < RxActual; i++) rxFinArray[i] = rxArray[i];
                        return rxFinArray;
                    }
                default:
                    break;
            }
            return null;
        }
        /// <summary>
        /// The same single read as ReceiveAT(uint), but with whatever timeouts the device already
        /// has.
        /// </summary>
        public byte[] ReceiveAT()
        {
            byte[] rxArray = new byte[1024];
            uint RxExpected = (uint)rxArray.Length;
            uint RxActual = 0;
            int rslt = 0;
            rslt = HidUart_Read(hidDevice, rxArray, RxExpected, ref RxActual);
            switch (rslt)
            {
                case HID_UART_READ_TIMED_OUT:
                case HID_UART_SUCCESS:
                    {
                        byte[] rxFinArray = new byte[RxActual];
                        for (int i = 0; i < RxActual; i++) rxFinArray[i] = rxArray[i];
                        return rxFinArray;
                    }
                default:
                    break;
            }

            return null;
        }

        /// <summary>
        /// Sets the short AT timeouts, then expects a reply containing OK within 1000 ms.
        /// </summary>
        private bool AT()
        {
            HidUart_SetTimeouts(hidDevice, this.rxATCmdTimeoutInMS, this.rxATCmdTimeoutInMS);
            return IsSendAndReceiveCorrectRxATCmd("\rAT\r", "OK", 1000);
        }
        /// <summary>
        /// Expects OK within 600 ms. ConnectBTDongle needs this to pass before it dials.
        /// </summary>
        private bool ATS318()
        {
            return IsSendAndReceiveCorrectRxATCmd("ATS318=111111\r", "OK", 600);
        }
        /// <summary>
        /// Waits up to 30 s for the inquiry's OK. macList is cleared only once the reply has
        /// arrived, so on a timeout the caller's list stays as it was and false is returned. Lines
        /// shorter than 17 characters are skipped, the tag is matched without regard to case, and
        /// repeated MACs keep their first position.
        /// </summary>
        private bool ATBINQ(ref List<String> macList)
        {
            try
            {
                string myAllBinq = SendAndReceiveATCmd("AT+BINQ 0x1F00\r", "OK", 30000);
                macList.Clear();
                string[] myBinqLines = myAllBinq.Split('\n');
                for (int i = 0; i < myBinqLines.Length; i++)
                {
                    if (myBinqLines[i].Length >= 17 && myBinqLines[i].ToUpper().Contains("1F00"))
                    {
                        int myIndex = myBinqLines[i].ToUpper().IndexOf("1F00", 0);
                        // The MAC is the 12 characters that end one character before "1F00". For
                        // example, with "1F00" at index 20, characters 7 through 18 are taken. If
                        // fewer than 13 characters come before it, Substring throws. That
                        // exception is caught and the method returns false.
                        string mymac = myBinqLines[i].Substring(myIndex - 13, 12);
                        if (!macList.Contains(mymac)) macList.Add(mymac);
                    }
                }
                return true;

            }
            catch (Exception ex)
            {
                log.Debug(ex.Message);
            }
            return false;
        }
        /// <summary>
        /// Success means a reply containing CONNECT within 8000 ms. On false, connectSpecifiedHID
        /// moves on to the next MAC.
        /// </summary>
        private bool ATD(string mac)
        {
            HidUart_SetTimeouts(hidDevice, (uint)this.RxTimeoutInMs, (uint)this.RxTimeoutInMs);
            return IsSendAndReceiveCorrectRxATCmd("ATD " + mac + "\r", "CONNECT", 8000);
        }
        /// <summary>
        /// Expects NO CARRIER within 5000 ms. DisconnectMeter ignores the result.
        /// </summary>
        private bool ATH()
        {
            return IsSendAndReceiveCorrectRxATCmd("ATH\r", "NO CARRIER", 5000);
        }
        /// <summary>
        /// The escape string goes out with no carriage return, and OK is awaited for up to 3000 ms.
        /// </summary>
        private bool ChangeToATMode()
        {
            return IsSendAndReceiveCorrectRxATCmd("+++AT", "OK", 3000);
        }
        /// <summary>
        /// Throws when no bridge is enumerated. Bridges are tried by index, and the list from the
        /// first one where open, AT and the inquiry all succeed is returned; that list can be
        /// empty. Null means that none succeeded or that enumeration failed. With the flag false,
        /// the last bridge opened stays open for the caller.
        /// </summary>
        public List<string> DiscoveryTeldalorDeviceMac(bool isReleaseHardwareResourceAfterInvoke)
        {
            if (QueryDeviceAmount() < 1) throw new ConnectToMeterException("HID meter not found");
            uint HIDNumber = 0;
            List<String> returnMacList = new List<string>();
            try
            {
                if (HidUart_GetNumDevices(ref HIDNumber, meterVID, meterPID) == HID_UART_SUCCESS)
                {
                    for (uint i = 0; i < HIDNumber; i++) // check each hid device
                    {
                        if (initHIDCable(i) && AT() && ATBINQ(ref returnMacList)) return returnMacList;
                    }
                }
                return null;
            }
            finally
            {
                if (isReleaseHardwareResourceAfterInvoke) DisconnectMeter();
            }
        }
        /// <summary>
        /// Any exception, including the timeout from SendAndReceiveATCmd or a failed Send, is
        /// logged at debug level and becomes false.
        /// </summary>
        private bool IsSendAndReceiveCorrectRxATCmd(string txATCmd, string correctRxATCmdValue, int timeoutInMS)
        {
            try
            {
                string myReplyData = SendAndReceiveATCmd(txATCmd, correctRxATCmdValue, timeoutInMS);
                if (myReplyData.Contains(correctRxATCmdValue))
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                log.Debug(ex.Message);
            }
            return false;
        }
        /// <summary>
        /// Text is converted with Encoding.Default in both directions. Replies build up across
        /// reads, so a stop value split over two reads still matches. Null reads add nothing and
        /// the loop goes on.
        /// </summary>
        private string SendAndReceiveATCmd(string txATCmd, string stopValueForRxATCmd, int timeoutInMS)
        {
            DateTime startTime = DateTime.Now;    // performance time
            StringBuilder myBuilder = new StringBuilder();
            try
            {
                Send(Encoding.Default.GetBytes(txATCmd));
                while (true)
                {
                    byte[] tryGetData = ReceiveAT((uint)timeoutInMS);
                    if (tryGetData != null)
                    {
                        myBuilder.Append(Encoding.Default.GetString(tryGetData));
                        if (myBuilder.ToString().Contains(stopValueForRxATCmd))
                        {
                            log.Debug("rxATCmd : " + myBuilder.ToString());
                            return myBuilder.ToString();
                        }
                    }

                    // The deadline is checked only between reads, and each ReceiveAT can wait
                    // timeoutInMS on its own. With 1000 ms, a read returning at 900 ms and a
                    // following silent read throw only near 1900 ms.
                    DateTime now = DateTime.Now;     //end measure
                    if ((now - startTime).TotalMilliseconds > timeoutInMS)
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
