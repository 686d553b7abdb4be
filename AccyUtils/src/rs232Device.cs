// Serial port wrapper the accessory tool uses for its USB CDC accessories. Mono never raises
// SerialPort.DataReceived, so a reader thread of its own raises dataReceivedEvent (sender = the SerialPort).
using System;
using System.IO.Ports;
using System.Threading;

namespace rs232
{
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
        volatile bool running;

        public rs232Device(DeviceConfig config)
        {
            deviceConfig = config ?? new DeviceConfig();
        }

        public bool isDeviceConnected()
        {
            return port != null && port.IsOpen;
        }

        public void openDevice()
        {
            closeDevice();
            port = new SerialPort(deviceConfig.PortName, deviceConfig.BaudRate, deviceConfig.Parity, deviceConfig.DataBits, deviceConfig.StopBits);
            port.Open();
            running = true;
            reader = new Thread(ReadLoop) { IsBackground = true, Name = "rs232 " + deviceConfig.PortName };
            reader.Start(port);
        }

        public void closeDevice()
        {
            running = false;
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
        /// Raises dataReceivedEvent whenever the count of waiting bytes changes; the handlers read
        /// the bytes themselves from the SerialPort passed as sender, as with DataReceived.
        /// </summary>
        void ReadLoop(object state)
        {
            SerialPort sp = (SerialPort)state;
            int seen = 0;
            while (running)
            {
                try
                {
                    int n = sp.BytesToRead;
                    if (n > 0 && n != seen)
                    {
                        SerialDataReceivedEventHandler handler = dataReceivedEvent;
                        if (handler != null)
                            handler(sp, null);
                        n = sp.IsOpen ? sp.BytesToRead : 0;
                    }
                    seen = n;
                }
                catch (Exception)
                {
                    if (!sp.IsOpen) return;
                }
                Thread.Sleep(5);
            }
        }
    }
}
