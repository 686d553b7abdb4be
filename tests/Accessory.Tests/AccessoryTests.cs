using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Text;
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

    /// <summary>Decrypts a shipped .lmx as Main.Decrypt does (key and IV from the code's password and salt).</summary>
    static XmlDocument Load(string file, string password, string salt)
    {
        var doc = new XmlDocument { PreserveWhitespace = true };
        doc.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config", file));
        var crypto = new RijndaelManaged();
        var bytes = new PasswordDeriveBytes(Encoding.UTF8.GetBytes(password), Encoding.UTF8.GetBytes(salt));
        crypto.IV = bytes.GetBytes(crypto.BlockSize / 8);
        crypto.Key = bytes.GetBytes(crypto.KeySize / 8);
        var encrypted = (XmlElement)doc.GetElementsByTagName("EncryptedData")[0];
        var data = new EncryptedData();
        data.LoadXml(encrypted);
        var exml = new EncryptedXml();
        exml.ReplaceData(encrypted, exml.DecryptData(data, crypto));
        return doc;
    }

    static string[][] Rows(XmlNode sheet)
    {
        return sheet.SelectNodes(".//*[local-name()='Row']").Cast<XmlNode>()
                    .Select(r => r.ChildNodes.Cast<XmlNode>().Select(c => c.InnerText).ToArray()).ToArray();
    }

    [Fact]
    public void ShippedConfigurationNamesDetectedDevicesAndTheirCodeplugs()
    {
        XmlDocument config = Load("config.lmx", "<config-password>", "<config-salt>");
        XmlDocument resource = Load("resource.lmx", "RESOURCE_PASSWORD_PLACEHOLDER", "RESOURCE_SALT_PLACEHOLDER");
        string[][] products = Rows(config.SelectSingleNode("//*[@*[local-name()='Name']='Products']")).Skip(1).ToArray();
        int max = int.Parse(products[0][1]);
        Assert.Equal("MAX_PRODUCTS", products[0][0]);

        string[] sheets = resource.SelectNodes("//*[local-name()='Worksheet']").Cast<XmlElement>()
                                  .Select(w => w.GetAttribute("ss:Name").Split('=')[0]).ToArray();
        foreach (string[] p in products.Skip(1))
        {
            Assert.True(byte.Parse(p[1]) < max);
            // Each USB key is one AccyUtils builds for a detected device (hardware id + revision).
            foreach (string key in p[3].Split(';'))
                Assert.Equal(key, AccyUtils.BuildUSBLookupKey(key.Substring(0, 17), key.Substring(22)));
            Assert.Equal(p[16] == "Y", sheets.Contains(p[1]));                            // configurable ⇔ has a codeplug sheet
        }

        // The custom speaker profile checkbox is shown and written for the same product.
        XmlNode speaker = resource.SelectSingleNode("//*[local-name()='Row'][.//*[.='Custom Speaker Profile']]/ancestor::*[local-name()='Worksheet']");
        string product = ((XmlElement)speaker).GetAttribute("ss:Name").Split('=')[0];
        Assert.Equal((byte)ProductType.SEP_XPR7350E, byte.Parse(product));
        Assert.Equal((int)apsUtils.Defs.ProductIDs.TankAudioDevice, (int)ProductType.SEP_XPR7350E);
    }
}
