// Runs the accessory stand-in: AccessorySim [devicePty] [hostPty] [name] [hardwareId] [revision] [AtmelDFU|NxpDFU]
// e.g. after `socat -d -d pty,raw,echo=0,link=/tmp/ttyA pty,raw,echo=0,link=/tmp/ttyB`:
//   mono AccessorySim.exe /tmp/ttyB /tmp/ttyA   (the tool then opens /tmp/ttyA)
using System;
using System.Threading;

namespace AccessorySim
{
    static class Program
    {
        static void Main(string[] args)
        {
            string Arg(int i, string d) { return args.Length > i ? args[i] : d; }
            using (var accessory = new Accessory(Arg(0, "/tmp/ttyB"), Arg(1, "/tmp/ttyA"), Arg(2, "accy1"), Arg(3, "VID_0CAD&PID_1234"), Arg(4, "0100")))
            {
                accessory.DfuMode = Arg(5, "AtmelDFU");
                var stop = new ManualResetEvent(false);
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
                accessory.Start();
                Console.WriteLine("accessory " + accessory.Name + " on " + accessory.HostPort + " (USB list: " + FlashTools.UsbBus.Folder + "); Ctrl+C stops");
                stop.WaitOne();
            }
        }
    }
}
