// Serial link and device commands of the accessory tool (USB CDC accessory, 115200 8N1).
// Every command is one request frame (AccyUtils.Frames.cs); the callers read the replies themselves.
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using rs232;

namespace accyUtils
{
    public static partial class AccyUtils
    {
        // First payload byte of the device commands; the device answers with the code | 0x80.
        const byte CMD_TEST_MODE = 0x01, CMD_ATMEL_DFU = 0x02, CMD_CSR_MODE = 0x03, CMD_READ_LOG = 0x07,
                   CMD_DSP_DFU = 0x08, CMD_IDENTIFY = 0x0B, CMD_DEVICE_INFO = 0x42, CMD_ACCESS = 0x81;
        const string DEFAULT_CHECKSUM_COMMAND = "06";
        const int LOG_CHUNK = 128;

        public static bool ConnectRS232(ref rs232Device device, string portName, int baudRate, int dataBits, Parity parity, StopBits stopBits)
        {
            try
            {
                if (device == null)
                    device = new rs232Device(null);
                device.deviceConfig.PortName = portName;
                device.deviceConfig.BaudRate = baudRate;
                device.deviceConfig.DataBits = dataBits;
                device.deviceConfig.Parity = parity;
                device.deviceConfig.StopBits = stopBits;
                device.openDevice();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Closes the port; the object stays (callers detach handlers and test isDeviceConnected afterwards).</summary>
        public static void DisconnectRS232(ref rs232Device device)
        {
            if (device != null)
                device.closeDevice();
        }

        static void SendCommand(rs232Device device, byte group, params byte[] payload)
        {
            byte[] request = new byte[9 + payload.Length];
            ConstructACMPRequest(request, group, 0, 0, payload);
            device.writeData(request);
        }

        public static void EnterAtmelTestMode(rs232Device device) { SendCommand(device, 0, CMD_TEST_MODE); }

        public static void EnterAtmelDFUMode(rs232Device device) { SendCommand(device, 0, CMD_ATMEL_DFU); }

        public static void EnterCSRMode(rs232Device device) { SendCommand(device, 0, CMD_CSR_MODE); }

        public static void EnterDspDFUMode(rs232Device device) { SendCommand(device, 0, CMD_DSP_DFU); }

        /// <summary>Asks for the version text; the reply is 0xC2 [length, text].</summary>
        public static void GetDeviceInfo(rs232Device device) { SendCommand(device, 0, CMD_DEVICE_INFO); }

        /// <summary>csCommand is the product's checksum request in hex (configuration column 19).</summary>
        public static void GetDeviceFWChecksum(rs232Device device, string csCommand)
        {
            SendCommand(device, 0, HexStringToByteArray(string.IsNullOrWhiteSpace(csCommand) || csCommand == "N/A" ? DEFAULT_CHECKSUM_COMMAND : csCommand));
        }

        public static void EnableAccessUSB(rs232Device device, TestCommands.Access_Types accessType, string password)
        {
            byte[] payload = new byte[3 + password.Length];
            writeByte(payload, 0, CMD_ACCESS);
            writeByte(payload, 1, (byte)accessType);
            writeByte(payload, 2, (byte)password.Length);
            copyByteArr(payload, 3, StrToByteArray(password), 0, password.Length);
            SendCommand(device, 3, payload);
        }

        public static void WriteAtmelCodeplug(rs232Device device, byte[] request) { device.writeData(request); }

        /// <summary>Blinks each configured LED in turn (leds: the product's LED names; "N/A" = none).</summary>
        public static void IdentifyDevice(ref rs232Device device, string[] leds)
        {
            for (int i = 0; i < leds.Length; i++)
            {
                if (leds[i] == "N/A") continue;
                SendCommand(device, 0, new[] { CMD_IDENTIFY, (byte)i }.Concat(StrToByteArray(leds[i])).ToArray());
                Thread.Sleep(100);
            }
        }

        /// <summary>
        /// Reads logSize bytes of the device log in chunks: request 0x07 [offset u32, length u16],
        /// reply 0x87 [offset u32, length u16, data]. Null when a chunk is not answered within timeoutMs.
        /// </summary>
        public static byte[] ReadDeviceLog(rs232Device device, int logSize, int timeoutMs)
        {
            FrameReader reader = new FrameReader();
            Queue<byte[]> replies = new Queue<byte[]>();
            SerialDataReceivedEventHandler handler = (s, e) =>
            {
                SerialPort sp = (SerialPort)s;
                byte[] data = new byte[sp.BytesToRead];
                sp.Read(data, 0, data.Length);
                lock (replies)
                    foreach (byte[] f in reader.Add(data)) replies.Enqueue(f);
            };
            device.dataReceivedEvent += handler;
            try
            {
                byte[] log = new byte[logSize];
                for (int offset = 0; offset < logSize; offset += LOG_CHUNK)
                {
                    ushort count = (ushort)Math.Min(LOG_CHUNK, logSize - offset);
                    byte[] payload = new byte[7];
                    writeByte(payload, 0, CMD_READ_LOG);
                    writeUInt32(payload, 1, (uint)offset);
                    writeUInt16(payload, 5, count);
                    SendCommand(device, 0, payload);
                    byte[] chunk = null;
                    for (int t = 0; chunk == null && t < timeoutMs; t += 10)
                    {
                        Thread.Sleep(10);
                        lock (replies)
                            while (chunk == null && replies.Count > 0)
                            {
                                byte[] f = replies.Dequeue();
                                // type 0, payload 0x87, same offset and length
                                if (f[2] == 0 && f[8] == (CMD_READ_LOG | 0x80) && f.Length == 17 + count &&
                                    (f[9] << 24 | f[10] << 16 | f[11] << 8 | f[12]) == offset)
                                    chunk = f;
                            }
                    }
                    if (chunk == null)
                        return null;
                    copyByteArr(log, offset, chunk, 15, count);
                }
                return log;
            }
            finally
            {
                device.dataReceivedEvent -= handler;
            }
        }
    }
}
