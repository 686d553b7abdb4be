// ZaltaVex (006) over the stand-in Bluetooth stack to the stand-in radio, carrying the XNL device (004).
using System;
using System.Linq;
using System.Text;
using System.Threading;
using accyBT;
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

    /// <summary>Joins the link and the XNL device as the Audio tab's connect does: model query, XCMP mode, then each
    /// chunk to the XNL parser and its queued frames to the link until the XCMP handshake completes; later chunks go to idle.</summary>
    void Connect(ZaltaVex link, Action<byte[]> idle)
    {
        var xnl = new xnl_device(false);
        var text = new StringBuilder();
        bool xnlMode = false, done = false;
        xnl.xnl_init_component();
        link.BluetoothConnect(address, chunk =>
        {
            if (done) { idle(chunk); return; }
            if (!xnlMode)
            {
                text.Append(Encoding.ASCII.GetString(chunk));
                xnlMode = text.ToString().Contains("\r\nOK");
                return;
            }
            xnl.xnl_xcmp_data_parser(chunk, (ushort)chunk.Length);
            Flush(link);
            done = xnl_device.device.is_xcmp_authentication_complete;
        });
        link.SendBluetoothMessage(AccyUtils.Bluetooth.AT_CGMM);
        Assert.True(WaitFor(() => text.ToString().Contains("NIBBLER+XCMP")));
        link.SendBluetoothMessage(AccyUtils.Bluetooth.AT_XCMP_0);
        Assert.True(WaitFor(() => done));
    }

    static void Flush(ZaltaVex link)
    {
        lock (xnl_device.device.hw_tx_buffer)
        {
            foreach (var frame in xnl_device.device.hw_tx_buffer)
                link.SendBluetoothMessage(frame.ToArray());
            xnl_device.device.hw_tx_buffer.Clear();
        }
    }

    [Fact]
    public void Connect_CarriesTheXnlHandshake_ThenCleansUp()
    {
        var link = new ZaltaVex();
        Connect(link, chunk => { });
        Assert.Equal(radio.DeviceAddress, xnl_device.device.address);

        link.BTConnectionCleanup();
        Assert.Null(link.Client);
        Assert.Null(link.Writer);
    }

    [Fact]
    public void AudioProfile_ReachesTheAccessoryBehindTheRadio()
    {
        var link = new ZaltaVex();
        byte[] reply = null;
        Connect(link, chunk => { if (AccyUtils.ByteArrayToHexString(chunk).Contains("B41D")) reply = chunk; });
        ushort accessory = xnl_device.device.sysmap_info.First(s => s.logical_identifier >> 8 == (int)SysMapDeviceTypes.DEVICE_TYPE_ACCESSORY &&
                                                                    s.xnl_address != xnl_device.device.address).xnl_address;
        // As audio.xaml.cs: the accessory request wrapped in 0xB41D, 2, 0, length, sent to the accessory's XNL address.
        byte[] Request(byte a, params byte[] payload)
        {
            byte[] command = new byte[9 + payload.Length], message = new byte[command.Length + 6];
            AccyUtils.ConstructACMPRequest(command, a, 0, 0, payload);
            AccyUtils.writeUInt16(message, 0, 0xB41D);
            AccyUtils.writeByte(message, 2, 2);
            AccyUtils.writeUInt16(message, 4, (ushort)command.Length);
            AccyUtils.copyByteArr(message, 6, command, 0, command.Length);
            reply = null;
            xnl_msg_data_msg.xnl_tx_data_msg_to_accy((byte)MessageTypeXNL.CMD_DATA, message, (ushort)message.Length, accessory);
            Flush(link);
            Assert.True(WaitFor(() => reply != null));
            return reply;
        }

        Assert.Equal(0, Request(3, new byte[] { 0x81, 3, 6 }.Concat(AccyUtils.StrToByteArray("Public")).ToArray())[20]);
        byte sens = (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS;
        byte[] set = Request(0, sens, 1, 4);
        Assert.True(set.Length == 31 && set[20] == 0 && set[26] == sens);
        byte[] get = Request(0, sens, 0);
        Assert.True(get.Length == 31 && get[20] == 0 && get[28] == 4);
        link.BTConnectionCleanup();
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
