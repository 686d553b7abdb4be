// Serial port wrapper the accessory tool uses for its USB CDC accessories. Mono never raises
// SerialPort.DataReceived, so a reader thread of its own raises dataReceivedEvent (sender = the SerialPort).
using System;
using System.IO;
using System.IO.Ports;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;

namespace rs232
{
    /// <summary>
    /// Defaults give 115200 baud, 8 data bits, no parity and one stop bit; PortName has no default
    /// and must be set before openDevice.
    /// </summary>
    public class DeviceConfig
    {
        public string PortName;
        public int BaudRate = 115200;
        public int DataBits = 8;
        public Parity Parity = Parity.None;
        public StopBits StopBits = StopBits.One;
    }

    public class rs232Device
    {
        public DeviceConfig deviceConfig;
        public event SerialDataReceivedEventHandler dataReceivedEvent;

        SerialPort port;
        Thread reader;
        /// <summary>
        /// Set by openDevice and closeDevice on the caller's thread and read by the reader thread
        /// on each pass; volatile lets the loop see the stop without a lock.
        /// </summary>
        volatile bool running;

        public rs232Device(DeviceConfig config)
        {
            // A null config falls back to the defaults, so deviceConfig is not null after
            // construction.
            deviceConfig = config ?? new DeviceConfig();
        }

        public bool isDeviceConnected()
        {
            return port != null && port.IsOpen;
        }

        public void openDevice()
        {
            // Closing first stops any earlier reader thread and port, so reopening never leaves
            // two loops reading the same device.
            closeDevice();
            port = new SerialPort(deviceConfig.PortName, deviceConfig.BaudRate, deviceConfig.Parity, deviceConfig.DataBits, deviceConfig.StopBits);
            try
            {
                port.Open();
            }
            catch (System.IO.IOException)
            {
                // Only an IOException takes this path; any other exception from Open, or an
                // IOException thrown here, leaves openDevice before a reader thread starts.
                OpenWithoutModemLines(port);
            }
            running = true;
            reader = new Thread(ReadLoop) { IsBackground = true, Name = "rs232 " + deviceConfig.PortName };
            // The port is handed to the thread, so the loop keeps its own reference after
            // closeDevice sets the field to null.
            reader.Start(port);
        }

        /// <summary>
        /// Mono's SerialPort.Open sets DTR/RTS, which a pty (socat pair) refuses ("Inappropriate ioctl");
        /// this opens the same port stream without touching the modem lines.
        /// </summary>
        static void OpenWithoutModemLines(SerialPort sp)
        {
            const BindingFlags any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic;
            Type streamType = typeof(SerialPort).Assembly.GetType("System.IO.Ports.SerialPortStream");
            if (streamType == null)
                throw new IOException("Cannot open " + sp.PortName);
            int fd = (int)streamType.GetMethod("open_serial", any).Invoke(null, new object[] { sp.PortName });
            if (fd == -1 || !(bool)streamType.GetMethod("set_attributes", any).Invoke(null, new object[] { fd, sp.BaudRate, sp.Parity, sp.DataBits, sp.StopBits, sp.Handshake }))
                throw new IOException("Cannot open " + sp.PortName);
            // Creating the stream uninitialized skips its constructor, so only the fields set
            // below are filled.
            object stream = FormatterServices.GetUninitializedObject(streamType);
            streamType.GetField("fd", any).SetValue(stream, fd);
            streamType.GetField("read_timeout", any).SetValue(stream, sp.ReadTimeout);
            streamType.GetField("write_timeout", any).SetValue(stream, sp.WriteTimeout);
            // Installing the stream and setting is_open makes IsOpen true, and later reads and
            // writes go through this fd.
            typeof(SerialPort).GetField("stream", any).SetValue(sp, stream);
            typeof(SerialPort).GetField("is_open", any).SetValue(sp, true);
        }

        public void closeDevice()
        {
            running = false;
            // The join is skipped when a handler on the reader thread calls closeDevice, since a
            // thread cannot wait for itself; elsewhere the wait is capped at one second.
            if (reader != null && reader != Thread.CurrentThread)
                reader.Join(1000);
            reader = null;
            if (port != null)
            {
                try { port.Close(); } catch (Exception) { }
                port = null;
            }
        }

        public void writeData(byte[] data)
        {
            if (!isDeviceConnected())
                throw new InvalidOperationException("The device is not connected.");
            port.Write(data, 0, data.Length);
        }

        /// <summary>
        /// Raises dataReceivedEvent while bytes wait and someone listens; the handlers read the bytes
        /// themselves from the SerialPort passed as sender, as with DataReceived.
        /// </summary>
        void ReadLoop(object state)
        {
            SerialPort sp = (SerialPort)state;
            while (running)
            {
                try
                {
                    SerialDataReceivedEventHandler handler = dataReceivedEvent;
                    // Copying the event first means an unsubscribe between the check and the call
                    // cannot null it; the event args are always null.
                    if (handler != null && sp.BytesToRead > 0)
                        handler(sp, null);
                }
                catch (Exception)
                {
                    // Errors from a handler or BytesToRead are swallowed while the port is open;
                    // once it is closed, the loop ends.
                    if (!sp.IsOpen) return;
                }
                // Polls every 5 ms; bytes a handler leaves unread raise the event again on the
                // next pass.
                Thread.Sleep(5);
            }
        }
    }
}
