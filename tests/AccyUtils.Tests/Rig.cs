// A pty pair (socat), the stand-in accessory on one end and the tool's rs232Device on the other.
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Threading;
using AccessorySim;
using accyUtils;
using rs232;
using Xunit;

sealed class Rig : IDisposable
{
    static int count;
    public readonly Accessory Sim;
    public readonly string Port, Dir;
    public rs232Device Dev;
    public bool Collect = true;
    readonly Process socat;
    readonly AccyUtils.FrameReader reader = new AccyUtils.FrameReader();
    readonly BlockingCollection<byte[]> frames = new BlockingCollection<byte[]>();

    public Rig()
    {
        // The process id plus a counter keeps the folders of rigs in the same run apart.
        Dir = Path.Combine(Path.GetTempPath(), "accyG" + Process.GetCurrentProcess().Id + "_" + Interlocked.Increment(ref count));
        Directory.CreateDirectory(Dir);
        Environment.SetEnvironmentVariable("ACCY_USB_BUS", Path.Combine(Dir, "usb"));
        Port = Path.Combine(Dir, "A");
        socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + Port + " pty,raw,echo=0,link=" + Dir + "/B") { UseShellExecute = false });
        // Waits up to 5 seconds, 50 times 100 ms, for socat to create both links.
        for (int i = 0; i < 50 && !(File.Exists(Port) && File.Exists(Dir + "/B")); i++) Thread.Sleep(100);
        Sim = new Accessory(Dir + "/B", Port);
        Sim.Start();
        Assert.True(AccyUtils.ConnectRS232(ref Dev, Port, 115200, 8, Parity.None, StopBits.One));
        Dev.dataReceivedEvent += (s, e) =>
        {
            // When Collect is false, the bytes stay in the port for code that reads them directly.
            if (!Collect) return;
            SerialPort sp = (SerialPort)s;
            byte[] data = new byte[sp.BytesToRead];
            sp.Read(data, 0, data.Length);
            // The same reader is used across events and hands back each frame it finds; each of
            // these goes into the queue.
            foreach (byte[] f in reader.Add(data)) frames.Add(f);
        };
    }

    public void Send(byte a, byte c, params byte[] payload)
    {
        byte[] request = new byte[9 + payload.Length];
        AccyUtils.ConstructACMPRequest(request, a, 0, c, payload);
        Dev.writeData(request);
    }

    /// <summary>Next reply frame, or null after ms.</summary>
    public byte[] Next(int ms = 3000)
    {
        byte[] f;
        return frames.TryTake(out f, ms) ? f : null;
    }

    public void Dispose()
    {
        AccyUtils.DisconnectRS232(ref Dev);
        Sim.Dispose();
        // Failures to stop socat or to delete the folder are ignored so that disposal finishes.
        try { socat.Kill(); socat.WaitForExit(2000); } catch (Exception) { }
        try { Directory.Delete(Dir, true); } catch (Exception) { }
    }
}
