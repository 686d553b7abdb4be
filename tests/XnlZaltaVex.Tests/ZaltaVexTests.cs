// ZaltaVex (006) over the stand-in Bluetooth stack to the stand-in radio, carrying the XNL device (004).
using System;
using System.Linq;
using System.Text;
using System.Threading;
using accyUtils;
using InTheHand.Net;
using RadioPeer;
using XnlXcmpDevice;
using Xunit;
using zaltaVex;

public class ZaltaVexTests : IDisposable
{
    readonly StandInRadio radio = new StandInRadio(0);
    readonly BluetoothAddress address = BluetoothAddress.Parse("00A0C9112233");

    public ZaltaVexTests()
    {
        radio.Start();
        Environment.SetEnvironmentVariable("INTHEHAND_DEVICES", "00A0C9112233,Radio,127.0.0.1:" + radio.Port);
    }

    public void Dispose()
    {
        radio.Stop();
        Environment.SetEnvironmentVariable("INTHEHAND_DEVICES", null);
    }

    static bool WaitFor(Func<bool> done)
    {
        for (int i = 0; i < 50 && !done(); i++)
            Thread.Sleep(100);
        return done();
    }

    [Fact]
    public void BluetoothIsEnabled_OnlyWithAStack()
    {
        Assert.True(ZaltaVex.BluetoothIsEnabled());
        Environment.SetEnvironmentVariable("INTHEHAND_DEVICES", null);
        Assert.False(ZaltaVex.BluetoothIsEnabled());
    }

    [Fact]
    public void DiscoverDevices_ListsTheRadio()
    {
        Assert.Equal(address, ZaltaVex.DiscoverDevices(true, true, false, false).Single().DeviceAddress);
    }

    [Fact]
    public void Connect_CarriesTheXnlHandshake_ThenCleansUp()
    {
        var link = new ZaltaVex();
        var xnl = new xnl_device(false);
        var text = new StringBuilder();
        bool xnlMode = false;
        xnl.xnl_init_component();
        link.BluetoothConnect(address, chunk =>
        {
            if (!xnlMode)
            {
                text.Append(Encoding.ASCII.GetString(chunk));
                xnlMode = text.ToString().Contains("\r\nOK");
                return;
            }
            xnl.xnl_xcmp_data_parser(chunk, (ushort)chunk.Length);
            lock (xnl_device.device.hw_tx_buffer)
            {
                foreach (var frame in xnl_device.device.hw_tx_buffer)
                    link.SendBluetoothMessage(frame.ToArray());
                xnl_device.device.hw_tx_buffer.Clear();
            }
        });
        link.SendBluetoothMessage(AccyUtils.Bluetooth.AT_CGMM);
        Assert.True(WaitFor(() => text.ToString().Contains("NIBBLER+XCMP")));
        link.SendBluetoothMessage(AccyUtils.Bluetooth.AT_XCMP_0);
        Assert.True(WaitFor(() => xnl_device.device.is_xcmp_authentication_complete));
        Assert.Equal(radio.DeviceAddress, xnl_device.device.address);

        link.BTConnectionCleanup();
        Assert.Null(link.Client);
        Assert.Null(link.Writer);
    }

    [Fact]
    public void LostLink_EndsTheReader()
    {
        var link = new ZaltaVex();
        bool answered = false;
        link.BluetoothConnect(address, chunk => answered = true);
        link.SendBluetoothMessage(AccyUtils.Bluetooth.AT_CGMM);
        Assert.True(WaitFor(() => answered));
        radio.Drop();
        Assert.True(WaitFor(() => link.Writer == null));
    }
}
