using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Xml;
using accyBT;
using accyUtils;
using Accessory.Programming.Software;
using XnlXcmpDevice;
using Xunit;

public class AccessoryTests
{
    [Fact]
    public void DeviceNodesNotifyTheTreeAndTheProgressLists()
    {
        var changed = new List<string>();
        var group = new GroupNode { Text = "Speaker Adapter", ProductID = 7 };
        var device = new DeviceNode { Text = "Device1", Product = group };
        device.PropertyChanged += (s, e) => changed.Add(e.PropertyName);
        int added = 0;
        group.Devices.CollectionChanged += (s, e) => added++;

        group.Devices.Add(device);
        device.ProgressValue = 50;
        device.ImagePath = "Images\\Hourglass.png";
        device.StatusMessage = "upgrading";

        Assert.Equal(1, added);
        Assert.Equal(new[] { "ProgressValue", "ImagePath", "StatusMessage" }, changed);
        Assert.Equal(7, device.Product.ProductID);
    }

    [Fact]
    public void AccessoryMessagesOfTheAudioTabStartTheirOwnTransactions()
    {
        new xnl_device(false).xnl_init_component();
        var d = xnl_device.device;
        d.state = xnl_states_t.XCMP_OVER_XNL_MESSAGING;
        d.is_ack_feature_enabled = false;
        d.address = 0x0011;
        d.tx_transaction_id_base = 0x12;
        d.transaction_id_counter = 5;
        d.rx_transaction_id = 0x7777;
        d.src_address = 0x0033;
        d.hw_tx_buffer.Clear();

        foreach (MessageTypeXNL type in new[] { MessageTypeXNL.CMD_INFO, MessageTypeXNL.CMD_DATA })
            xnl_msg_data_msg.xnl_tx_data_msg_to_accy((byte)type, new byte[] { 0x00, 0x0F, 0x00 }, 3, 0x0042);

        Assert.Equal(2, d.hw_tx_buffer.Count);
        for (int i = 0; i < 2; i++)
        {
            byte[] frame = d.hw_tx_buffer[i].ToArray();
            Assert.Equal(new byte[] { 0x00, 0x42 }, frame.Skip(4).Take(2));             // to the accessory
            Assert.Equal(new byte[] { 0x12, (byte)(5 + i) }, frame.Skip(8).Take(2));    // new transaction id
        }
        // The sysmap entries the audio tab queries carry the device type this stack announces.
        Assert.Equal(xnl_config.XNL_DEVICE_CONN_REQUEST_DEVICE_TYPE_ACCY, (byte)SysMapDeviceTypes.DEVICE_TYPE_ACCESSORY);
    }

    [Fact]
    public void ShippedConfigurationIsEncryptedAndTheSpeakerProfileKeysOneProduct()
    {
        // The start decrypts both files (Main.Decrypt); they ship as one EncryptedData element each.
        foreach (string file in new[] { "config.lmx", "resource.lmx" })
        {
            var doc = new XmlDocument();
            doc.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config", file));
            Assert.Single(doc.GetElementsByTagName("EncryptedData"));
        }
        // The custom speaker profile checkbox is shown and written for the same product.
        Assert.Equal((int)apsUtils.Defs.ProductIDs.TankAudioDevice, (int)ProductType.SEP_XPR7350E);
    }
}
