/*
 * Drives a Bluetooth dongle over a serial port by writing binary command frames and waiting for
 * replies. Each command method clears the buffers, sends one frame through Send, then polls
 * isscStatus until a state it accepts appears or its own time limit passes; it returns false on
 * timeout or error instead of throwing. Replies arrive on the port's DataReceived thread. Event
 * frames (type 0x04) go to three parsers and AT text frames (type 0x02) go to ATCmdParse, and
 * these set isscStatus, macList and EEPData for the waiting method. All commands share that one
 * status field and each resets it, so a second command started while another waits would overwrite
 * the first one's state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using log4net;
using TeldaLor.PcLink.Meter;
using System.IO.Ports;
using System.Threading;
using TeldaLor.PcLink.Exceptions;

namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// Holds one serial port and the last reply state for the dongle. The peer address comes from
    /// the constructor or from connectMac, and ConnectMeter sends it.
    /// </summary>
    public class ISSCDongleConnection : AbstractConnection
    {
        /// <summary>
        /// Applied to the port in the constructor, together with 8 data bits, no parity and one
        /// stop bit.
        /// </summary>
        private const int baudRate = 115200;

        /// <summary>
        /// Write-only. It replaces the address that the next ConnectMeter sends through
        /// linkConfiguration, and it does not reconnect on its own.
        /// </summary>
        public string connectMac
        {
            set { _mac = value; }
        }
        /// <summary>
        /// Expected as twelve hex digits, such as "001122334455". linkConfiguration reads it in
        /// 2-digit pairs from the end backwards.
        /// </summary>
        private string _mac = string.Empty;
        private SerialPort serialPort;
        /// <summary>
        /// Last reply state. The receive thread writes it and the polling loops read it, and
        /// ClearIOBuffer resets it to Non before each command.
        /// </summary>
        private ISSCStatusEnum isscStatus;
        /// <summary>
        /// Text decoded from the last "OK" AT reply that carried a length field after ':'.
        /// readEEPROM(ModuleSettingEnum) empties it first, so a read that gets no such reply leaves
        /// it empty.
        /// </summary>
        private string EEPData;
        public string EEPResult
        {
            get { return EEPData; }
        }
        /// <summary>
        /// Records the setting passed to the last readEEPROM or writeEEPROM call.
        /// </summary>
        private ModuleSettingEnum EEPStatus;
        /// <summary>
        /// Starts empty and afterwards holds the addresses from the most recent discovery event.
        /// </summary>
        private List<string> macList = new List<string>();
        /// <summary>
        /// Returns the list object that is current at call time. After a later discovery the caller
        /// must read this property again to see the new results.
        /// </summary>
        public List<string> getMacList
        {
            get { return macList; }
        }

        #region PcLink_3.02.78(July/1/ 2015)
        /// <summary>
        /// The port is opened only to prove that it can be opened. The finally block closes it
        /// again on success and on failure, so ConnectMeter or discovery must reopen it. Any
        /// failure, including a null portName, is rethrown as CreateConnectionException.
        /// </summary>
        public ISSCDongleConnection(string portName, string mac)
	    {
            try
            {
                _mac = mac;
                isscStatus = ISSCStatusEnum.Non;
                serialPort = new SerialPort(portName.ToUpper());
                // DataReceived runs on a thread-pool thread. It sets isscStatus, EEPData and
                // macList from the replies, and the command methods below poll those fields
                // from the calling thread.
                serialPort.DataReceived += new SerialDataReceivedEventHandler(serialPort_DataReceived);
                serialPort.Parity = Parity.None;
                serialPort.StopBits = StopBits.One;
                serialPort.DataBits = 8;
                serialPort.ReadTimeout = 2000;
                serialPort.DtrEnable = false;
                serialPort.RtsEnable = false;
                serialPort.BaudRate = baudRate;

                if (serialPort.IsOpen)
                    serialPort.Close();
                serialPort.Open();
            }
            catch (Exception ex)
            {
                log.Debug("ISSCDongleConnection catch ::" + ex.Message);
                throw new CreateConnectionException(ex.Message);
            }
            finally
            {
                if ((serialPort != null) && (serialPort.IsOpen))
                    serialPort.Close();
            }
	    }

        /// <summary>
        /// Reopens the port if needed. It returns true only when the dongle answers the link
        /// configuration frame with CommandSuccess within 3 s. A null port or any exception gives
        /// false rather than a throw.
        /// </summary>
        public override bool ConnectMeter()
        {
            bool status = false;
            try
            {
                if (serialPort != null)
                {
                    if (!serialPort.IsOpen)
                        serialPort.Open();

                    if (linkConfiguration())
                        status = true;
                }
            }
            catch (Exception ex)
            {
                log.Debug("ISSC ConnectMeter catch ::" + ex.Message);
            }
            return status;
        }

        public override void DisconnectMeter()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Sends the terminate frame, then closes and disposes the port whatever linkTerminate
        /// returns.
        /// </summary>
        public override void DisconnectBluetooth()
        {
            linkTerminate();
            serialPort.Close();
            serialPort.Dispose();
        }

        protected override void ClearIOBuffer()
        {
            // Every command clears the buffers just before it sends, so the status left by the
            // command before is cleared with them and each wait sees only its own answer.
            isscStatus = ISSCStatusEnum.Non;
            serialPort.DiscardInBuffer();
            serialPort.DiscardOutBuffer();
        }

        public override void Send(String txCmd)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Write failures are logged and swallowed. A caller waiting on isscStatus only learns of
        /// them when its timeout passes.
        /// </summary>
        public override void Send(Byte[] txCmd)
        {
            log.Debug("txCmd : " + MeterCmdUtil.ConvertToHexString(txCmd));
            
            try
            {
                serialPort.Write(txCmd, 0, txCmd.Length);
            }
            catch (Exception e)
            {
                log.Debug("Send::" + e.Message);
                Console.WriteLine("Send::" + e.Message);
            }
        }

        public override string Receive()
        {
            throw new NotImplementedException();
        }

        public override Byte[] Receive(Int32 rxCmdLength)
        {
            throw new NotImplementedException();
        }

        public override Byte[] Receive(Int32 rxCmdLength, Int32 rxTimeoutInMS)
        {
            throw new NotImplementedException();
        }

        /// Bluetooth commands
        private bool linkConfiguration()
        {
            // The 11-byte frame is four header bytes, then 0x14 and the six address bytes. In
            // every frame built in this class, byte 3 equals the number of bytes after it, here 7.
            // A missing or short _mac makes Substring throw inside the try, so the method returns
            // false.
            byte[] command = new byte[11];
            DateTime startTime;
            bool status = false;
            try
            {
                command[0] = 0x01;
                command[1] = 0x10;
                command[2] = 0xFD;
                command[3] = 0x07;
                command[4] = 0x14;
                // Address pairs go in reverse order: for "001122334455", bytes 5 to 10 become 0x55
                // 0x44 0x33 0x22 0x11 0x00.
                command[5] = Convert.ToByte(_mac.Substring(10,2),16);
                command[6] = Convert.ToByte(_mac.Substring(8,2), 16);
                command[7] = Convert.ToByte(_mac.Substring(6,2), 16);
                command[8] = Convert.ToByte(_mac.Substring(4,2), 16);
                command[9] = Convert.ToByte(_mac.Substring(2,2), 16);
                command[10] = Convert.ToByte(_mac.Substring(0,2), 16);

                // isscStatus is cleared by ClearIOBuffer and set by the receive handler. Each loop
                // polls it every 1 ms
                // until the expected state appears or the time limit passes. The timeout is thrown
                // only to reach the catch block, so the caller sees false.
                startTime = DateTime.Now;
                // Clearing must come before Send. If it came after, a fast reply's status could be
                // reset to Non and the wait would time out.
                ClearIOBuffer();
                Send(command);
                while (true)
                {
                    // CommandFail or any other state does not end the loop. Only CommandSuccess or
                    // the 3 s limit does, so a refusal still costs the full wait.
                    if (isscStatus == ISSCStatusEnum.CommandSuccess)
                    {
                        status = true;
                        break;
                    }
                    if ((DateTime.Now - startTime).TotalMilliseconds > 3000)
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception e)
            {  
                log.Debug("linkConfiguration::" + e.Message);
            }
            return status;
        }

        /// <summary>
        /// Sends a header-only frame (byte 3 is 0) and accepts either ConnectSuccess or
        /// DisconnectByUser within 1 s. discovery calls it first and does not check the result.
        /// </summary>
        public bool btInit()
        {
            byte[] command = new byte[4];
            DateTime startTime;
            bool status = false;
            try
            {
                command[0] = 0x01;
                command[1] = 0x24;
                command[2] = 0xFD;
                command[3] = 0x00;

                startTime = DateTime.Now;
                ClearIOBuffer();
                Send(command);
                while (true)
                {
                    if ((isscStatus == ISSCStatusEnum.ConnectSuccess) ||
                        (isscStatus == ISSCStatusEnum.DisconnectByUser))
                    {
                        status = true;
                        break;
                    }
                    if ((DateTime.Now - startTime).TotalMilliseconds > 1000)
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception e)
            {
                log.Debug("linkSetup::" + e.Message);
            }
            return status;
        }

        /// <summary>
        /// Waits up to 60 s for a ConnectSuccess link notification. A CommandSuccess reply alone
        /// does not end the wait, so the loop runs until the 0xC1 event with status 128 arrives.
        /// </summary>
        public bool linkSetup()
        {
            byte[] command = new byte[6];
            DateTime startTime;
            bool status = false;
            try
            {
                command[0] = 0x01;
                command[1] = 0x11;
                command[2] = 0xFD;
                command[3] = 0x02;
                command[4] = 0x1F;
                command[5] = 0x20;

                ClearIOBuffer();
                startTime = DateTime.Now;
                Send(command);
                Console.WriteLine("linkSetup::Send");
                while (true)
                {
                    if (isscStatus == ISSCStatusEnum.ConnectSuccess)
                    {
                        status = true;
                        break;
                    }
                    if ((DateTime.Now - startTime).TotalMilliseconds > 60000)
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception e)
            {
                log.Debug("linkSetup::" + e.Message);
            }
            return status;
        }

        /// <summary>
        /// Returns true on any of three states within 10 s: the user-disconnect link event, a
        /// command-complete success, or a connect-success event.
        /// </summary>
        public bool linkTerminate()
        {
            byte[] command = new byte[5];
            DateTime startTime;
            bool status = false;
            try
            {
                command[0] = 0x01;
                command[1] = 0x13;
                command[2] = 0xFD;
                command[3] = 0x01;
                command[4] = 0;

                startTime = DateTime.Now;
                ClearIOBuffer();
                Send(command);
                Console.WriteLine("linkTerminate::Send");
                while (true)
                {
                    if ((isscStatus == ISSCStatusEnum.DisconnectByUser) ||
                        (isscStatus == ISSCStatusEnum.CommandSuccess) ||
                        (isscStatus == ISSCStatusEnum.ConnectSuccess)) // icon changed to connected mode but not to close
                    {
                        status = true;
                        break;
                    }
                    if ((DateTime.Now - startTime).TotalMilliseconds > 10000)
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception e)
            {
                log.Debug("linkTerminate::" + e.Message);
            }
            return status;
        }

        /// <summary>
        /// Opens the port if it is closed, runs btInit, then sends the search frame and waits up to
        /// 40 s for the 0xC2 discovery event. After a true result the found addresses are in
        /// getMacList. A null serialPort makes the IsOpen check below throw, and the catch turns
        /// that into false.
        /// </summary>
        public bool discovery()
        {
            byte[] command = new byte[9];
            DateTime startTime;
            bool status = false;
            try
            {
                if (serialPort != null)
                {
                    if (!serialPort.IsOpen)
                        serialPort.Open();

                    btInit();
                }
                Console.WriteLine("Port::" + serialPort.IsOpen);
                command[0] = 0x01;
                command[1] = 0x12;
                command[2] = 0xFD;
                command[3] = 0x05;
                command[4] = 0x02;
                command[5] = 0x01;
                command[6] = 0x00;
                command[7] = 0x01;
                command[8] = 0x00;

                startTime = DateTime.Now;
                ClearIOBuffer();
                Send(command);
                while (true)
                {
                    if (isscStatus == ISSCStatusEnum.DiscoverySuccess)
                    {
                        status = true;
                        break;
                    }
                    if ((DateTime.Now - startTime).TotalMilliseconds > 40000)
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception e)
            {
                log.Debug("discovery::" + e.Message);
            }
            return status;
        }

        /// <summary>
        /// Uses the same 9-byte frame as discovery, with bytes 4 and 5 set to zero. It accepts
        /// CommandSuccess or a user-disconnect event within 40 s.
        /// </summary>
        public bool stopDiscovery()
        {
            byte[] command = new byte[9];
            DateTime startTime;
            bool status = false;
            try
            {
                Console.WriteLine("stopDiscovery");
                command[0] = 0x01;
                command[1] = 0x12;
                command[2] = 0xFD;
                command[3] = 0x05;
                command[4] = 0x00;
                command[5] = 0x00;
                command[6] = 0x00;
                command[7] = 0x01;
                command[8] = 0x00;

                startTime = DateTime.Now;
                ClearIOBuffer();
                Send(command);
                while (true)
                {
                     if ((isscStatus == ISSCStatusEnum.DisconnectByUser)||
                        (isscStatus == ISSCStatusEnum.CommandSuccess))
                    {
                        status = true;
                        break;
                    }
                    if ((DateTime.Now - startTime).TotalMilliseconds > 40000)
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception e)
            {
                log.Debug("stopDiscovery::" + e.Message);
            }
            return status;
        }

        /// <summary>
        /// Handles one frame per call, and the first byte picks the frame kind; any other first
        /// byte is consumed and dropped. Event frames are read as an event code, a length byte,
        /// then exactly that many parameter bytes. For example, 04 C0 02 xx 00 gives rxData {xx,
        /// 00} and then CommandSuccess.
        /// </summary>
        private void serialPort_DataReceived(object obj, SerialDataReceivedEventArgs e)
        {
            try
            {
                byte packetType = (byte)serialPort.ReadByte();
                Console.WriteLine("PacketType::" + packetType);
                switch (packetType)
                {
                    case 0x04:
                        byte eventCode = (byte)serialPort.ReadByte();
                        byte parameterTotalLength = (byte)serialPort.ReadByte();
                        Console.WriteLine("eventCode::" + eventCode);
                        Console.WriteLine("length::" + parameterTotalLength);
                        // ReadByte blocks up to the 2000 ms ReadTimeout for each byte. A short frame
                        // throws TimeoutException, which the catch below logs.
                        byte[] rxData = new byte[parameterTotalLength];
                        for (int i = 0; i < parameterTotalLength; i++)
                        {
                            rxData[i] = (byte)serialPort.ReadByte();
                            Console.WriteLine("," + rxData[i]);
                        }
                        // Event codes other than 0xC0, 0xC1 and 0xC2 are read in full and
                        // discarded, so they leave isscStatus unchanged.
                        switch (eventCode)
                        {
                            case 0xC0:
                                CmdCompleteParse_0xC0(rxData);
                                break;
                            case 0xC1:
                                CmdLinkNotificationParse_0xC1(rxData);
                                break;
                            case 0xC2:
                                CmdDiscoveryParse_0xC2(rxData);
                                break;
                        }
                        break;//  parameterTotalLength +2 is event length.
                    case 0x02:
                        // AT replies are taken as all the text buffered at this moment, without
                        // the type byte.
                        ATCmdParse(serialPort.ReadExisting());
                        break;
                }
            }
            catch (Exception ex)
            {
                // A frame that breaks off is dropped here, on the port's own thread, and the
                // command that waits for it times out.
                log.Debug("serialPort_DataReceived::" + ex.Message);
            }
        }

        /// <summary>
        /// The status is the second parameter byte: zero gives CommandSuccess and anything else
        /// gives CommandFail. A frame with fewer than two bytes throws, and the handler's catch
        /// drops it.
        /// </summary>
        private void CmdCompleteParse_0xC0(byte[] rxData)
        {
            if (rxData[1] == 0)
                isscStatus = ISSCStatusEnum.CommandSuccess;
            else
                isscStatus = ISSCStatusEnum.CommandFail;
        }

        /// <summary>
        /// Maps the second parameter byte to a link state. Values not listed leave isscStatus as it
        /// was, so a waiting command keeps polling.
        /// </summary>
        private void CmdLinkNotificationParse_0xC1(byte[] rxData)
        {
            switch (rxData[1])
            {
                case 00: isscStatus = ISSCStatusEnum.DisconnectByUser; break;
                case 01: isscStatus = ISSCStatusEnum.DisconnectByTimeout; break;
                case 02: isscStatus = ISSCStatusEnum.CreatingNewLink; break;
                case 03: isscStatus = ISSCStatusEnum.DiscoveryNewDevice; break;
                case 128: isscStatus = ISSCStatusEnum.ConnectSuccess; break;
                case 129: isscStatus = ISSCStatusEnum.ConnectFail; break;
                case 130: isscStatus = ISSCStatusEnum.ConnectTimeout; break;
            }
        }

        /// <summary>
        /// Every discovery event puts a new list in place of the old, so a list that a caller holds
        /// is never changed under it. Each 6 bytes form one address, written with the last byte
        /// first: 55 44 33 22 11 00 becomes "001122334455". All-zero slots are skipped, and a
        /// trailing partial group is ignored.
        /// </summary>
        private void CmdDiscoveryParse_0xC2(byte[] rxData)
        {
            List<string> found = new List<string>();
            string newMAC = string.Empty;
            for (int i = 0; i < rxData.Length; i++)
            {
                newMAC = rxData[i].ToString("X2") + newMAC;
                if (newMAC.Length == 12)
                {
                    if (newMAC != "000000000000")
                        found.Add(newMAC);

                    newMAC = string.Empty;
                }
            }
            macList = found;
            isscStatus = ISSCStatusEnum.DiscoverySuccess;
        }

        /// <summary>
        /// Any reply containing "OK" counts as ATCmdSuccess, whether or not a data field was
        /// decoded, and any other text gives ATCmdFail. EEPData is rebuilt only when at least five
        /// characters follow the first ':'.
        /// </summary>
        private void ATCmdParse(string rxData)
        {
            if (rxData.Contains("OK"))
            {
                int idx = rxData.IndexOf(":",0);
                if (!(idx + 6 > rxData.Length))
                {
                    // The two digits are hex, so "20" means 32 characters, not 20.
                    int length = Convert.ToInt16(rxData.Substring(idx + 1, 2), 16);
                    idx += 3;
                    // After the colon and the two length digits come that many bytes as hex pairs,
                    // each turned into one character. ":0441424344" gives "ABCD". What follows
                    // them, such as CR LF or "OK", is not read.
                    string tmpString = rxData.Substring(idx, rxData.Length - idx).Replace("\r", "");
                    EEPData = string.Empty;
                    // If fewer hex digits follow than the length asks for, Substring throws before
                    // isscStatus is set; the handler logs it and the waiting command times out.
                    for (int i = 0; i < 2 * length; i = i + 2)
                    {
                        EEPData += Convert.ToChar(Convert.ToInt16(tmpString.Substring(i, 2), 16));
                    }
                }
                isscStatus = ISSCStatusEnum.ATCmdSuccess;
            }
            else
            {
                isscStatus = ISSCStatusEnum.ATCmdFail;
            }
        }

        /// <summary>
        /// Picks the EEPROM start address and byte length, both as hex text, for the setting and
        /// runs the read; on true the text is in EEPResult. A setting not listed sends address 0000
        /// with length 00.
        /// </summary>
        public bool readEEPROM(ModuleSettingEnum settingType)
        {
            EEPData = string.Empty;
            string startAddress = string.Empty;
            string length = string.Empty;

            EEPStatus = settingType;
            switch (settingType)
            {
                case ModuleSettingEnum.BTDeviceName:
                    startAddress = "000b";
                    // Lengths are hex byte counts: "10" is 16 bytes and "0a" is 10.
                    length = "10";
                    break;
                case ModuleSettingEnum.APPBundleSeedID:
                    startAddress = "0128";
                    length = "0a";
                    break;
                case ModuleSettingEnum.APPBundleID:
                    startAddress = "0152";
                    length = "20";
                    break;
                case ModuleSettingEnum.APPProtocol:
                    startAddress = "0132";
                    length = "20";  // 32 Byte
                    break;
            }

            return readEEPROM(startAddress, length);
        }

        /// <summary>
        /// Turns content into ASCII hex pairs and pads with "00" pairs up to the slot size. For
        /// BTDeviceName, "ABC" becomes "414243" followed by 13 "00" pairs, 16 bytes in all. Content
        /// longer than the slot is sent whole, since the padding loop then adds nothing.
        /// </summary>
        public bool writeEEPROM(ModuleSettingEnum settingType, string content)
        {
            string startAddress = string.Empty;
            string length = string.Empty;
            EEPStatus = settingType;
            switch (settingType)
            {
                case ModuleSettingEnum.BTDeviceName:
                    startAddress = "000b";
                    length = "10";  // 16 Byte
                    break;
                case ModuleSettingEnum.APPBundleSeedID:
                    startAddress = "0128";
                    length = "0a";  // 10 Byte
                    break;
                case ModuleSettingEnum.APPBundleID:
                    startAddress = "0152";
                    length = "20";  // 32 Byte
                    break;
                case ModuleSettingEnum.APPProtocol:
                    startAddress = "0132";
                    length = "20";  // 32 Byte
                    break;
            }
            string strContent;
            int strLength; //strLength不足依size padding 0x00
            // Encoding.ASCII gives one byte per character, with non-ASCII characters becoming '?',
            // so content.Length below equals the byte count.
            byte[] cntArray = System.Text.Encoding.ASCII.GetBytes(content);
            strLength = Convert.ToInt16(length, 16);
            strContent = string.Empty;
            // Each byte becomes two uppercase hex digits, so strContent always has an even length.
            for (int i = 0; i < cntArray.Length; i++)
                strContent += cntArray[i].ToString("X2");
            // 因iPhone EEPROM size 不能存滿(0x00,0x00...) (實際0x00,0xff...)，故不足補0x00
            for (int i = content.Length; i < strLength; i++)
                strContent += "00";
            return writeEEPROM(startAddress, length, strContent);
        }

        /// <summary>
        /// Builds the AT text, such as "+ISSC_R_EEP:000b10". That text is 18 characters and fills
        /// bytes 7 to 24 exactly, and byte 3 is 0x16 = 22, the text plus the two CR LF pairs. A
        /// longer text overruns the 27-byte array inside the second try and returns false. Errors
        /// while building the text surface as ParameterException.
        /// </summary>
        private bool readEEPROM(string startAddress, string length)
        {
            byte[] command = new byte[27];
            byte[] asciiBytes;
            string cmdATCommand;
            DateTime startTime;
            bool status = false;
            try
            {
                cmdATCommand = "+ISSC_R_EEP:" + startAddress.PadLeft(4 - startAddress.Length, '0') + length.PadLeft(2 - length.Length, '0');
            }
            catch (Exception e)
            {
                throw new ParameterException(e.Message);
            }
            try
            {
                command[0] = 0x02;
                command[1] = 0x01;
                command[2] = 0x20;
                command[3] = 0x16;
                command[4] = 0x00;
                command[5] = 0x0D;
                command[6] = 0x0A;
                asciiBytes = Encoding.ASCII.GetBytes(cmdATCommand);

                for (int i = 0; i < cmdATCommand.Length; i++)
                    command[7 + i] = asciiBytes[i];

                command[25] = 0x0D;
                command[26] = 0x0A;
                startTime = DateTime.Now;

                ClearIOBuffer();
                Send(command);
                while (true)
                {

                    // An AT reply without "OK" sets ATCmdFail, but only ATCmdSuccess ends this
                    // loop, so a refusal still waits the full second before false.
                    if (isscStatus == ISSCStatusEnum.ATCmdSuccess)
                    {
                        status = true;
                        break;
                    }
                    if ((DateTime.Now - startTime).TotalMilliseconds > 1000)
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception e)
            {
                log.Debug("readEEPROM::"+ e.Message);
            }
            return status;
        }

        /// <summary>
        /// The length argument is replaced by the byte count of content, so 32 hex digits give
        /// "10". For BTDeviceName this yields the 50-character text "+ISSC_W_EEP:000B10..." and a
        /// 59-byte frame. Byte 3 is 16 + 32 + 6 = 54, which is the text length plus four.
        /// </summary>
        private bool writeEEPROM(string startAddress, string length, string content)
        {
            byte[] command;
            byte[] asciiBytes;
            string cmdATCommand;
            int dataLength; // string contnet length
            DateTime startTime;
            bool status = false;
            try
            {
                dataLength = content.Length / 2;
                length = dataLength.ToString("X2");
                cmdATCommand = "+ISSC_W_EEP:" + startAddress.ToUpper().PadLeft(4 - startAddress.Length, '0') + length + content;
            }
            catch (Exception e)
            {
                throw new ParameterException(e.Message);
            }

            try
            {
                
                asciiBytes = Encoding.ASCII.GetBytes(cmdATCommand);
                command = new byte[asciiBytes.Length + 9];
                command[0] = 0x02;
                command[1] = 0x01;
                command[2] = 0x00;
                command[3] = (byte)(16 + content.Length + 6);
                command[4] = 0x00;
                command[5] = 0x0D;
                command[6] = 0x0A;

                dataLength = 7;
                for (int i = 0; i < cmdATCommand.Length; i++)
                {
                    dataLength = 7 + i;
                    command[dataLength] = asciiBytes[i];
                }
                // After the loop, dataLength sits on the last text byte, so the pre-increments
                // place CR LF right after it, at 7 + text length and 8 + text length.
                command[++dataLength] = 0x0D;
                command[++dataLength] = 0x0A;
                
                startTime = DateTime.Now;

                ClearIOBuffer();
                Send(command);
                while (true)
                {

                    if (isscStatus == ISSCStatusEnum.ATCmdSuccess)
                    {
                        status = true;
                        break;
                    }
                    if ((DateTime.Now - startTime).TotalMilliseconds > 10000)// 1000/9600s(# of TXbit)*(91+12)(# of packet)*1000
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception e)
            {
                log.Debug("writeEEPROM::" + e.Message);
            }
            return status;
        }

        /// <summary>
        /// Wraps raw bytes as hex text, so {0x51, 0x24} becomes "+ISSC_BYPASS:5124", and returns
        /// true on an "OK" AT reply within 3 s. A null array throws inside the first try and
        /// surfaces as ParameterException. An empty array still sends the bare prefix.
        /// </summary>
        public bool DataByPass(byte[] txData)
        {
            byte[] command;
            byte[] asciiBytes;
            string cmdATCommand,hexString;
            DateTime startTime;
            bool status = false;
            try
            {
                hexString = string.Empty;
                for (int i = 0; i < txData.Length; i++)
                    hexString += txData[i].ToString("X2");
                cmdATCommand = "+ISSC_BYPASS:"+hexString;
            }
            catch (Exception e)
            {
                throw new ParameterException(e.Message);
            }
            try
            {
                // As in writeEEPROM, the frame is the AT text plus 7 header bytes and CR LF, and
                // byte 3 counts the text and the two CR LF pairs.
                command = new byte[cmdATCommand.Length + 9];
                command[0] = 0x02;
                command[1] = 0x01;
                command[2] = 0x20;
                command[3] = (byte)(cmdATCommand.Length + 4);
                command[4] = 0x00;
                command[5] = 0x0D;
                command[6] = 0x0A;
                asciiBytes = Encoding.ASCII.GetBytes(cmdATCommand);
                for (int i = 0; i < cmdATCommand.Length; i++)
                    command[7 + i] = asciiBytes[i];
                command[7 + cmdATCommand.Length] = 0x0D;
                command[8 + cmdATCommand.Length] = 0x0A;
                startTime = DateTime.Now;

                ClearIOBuffer();
                Send(command);
                while (true)
                {

                    if (isscStatus == ISSCStatusEnum.ATCmdSuccess)
                    {
                        status = true;
                        break;
                    }
                    if ((DateTime.Now - startTime).TotalMilliseconds > 3000)
                    {
                        throw new TimeoutException("timeout happen / process time(millisec) : " + (DateTime.Now - startTime).TotalMilliseconds);
                    }
                    Thread.Sleep(1);
                }
            }
            catch (Exception e)
            {
                log.Debug("readEEPROM::"+ e.Message);
            }
            return status;
        }
        #endregion
        private static readonly ILog log = LogManager.GetLogger(typeof(ISSCDongleConnection));
    }
}
