/*
 * Two checks. First, with the shared XNL device set up for XCMP messaging without
 * acknowledgements, each message sent to an accessory goes to the given address under a new
 * transaction id. Second, both shipped configuration files hold exactly one EncryptedData element.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml;
using accyBT;
using XnlXcmpDevice;
using Xunit;

public class AccessoryTests
{
    [Fact]
    public void AccessoryMessagesOfTheAudioTabStartTheirOwnTransactions()
    {
        // Sets up the static device, then sets its fields so that the frame bytes checked below
        // are known in advance.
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
            // Bytes 4 and 5 hold 0x0042, the address passed to the call, not the device's
            // src_address 0x0033.
            Assert.Equal(new byte[] { 0x00, 0x42 }, frame.Skip(4).Take(2));             // to the accessory
            // The id is the base byte followed by the counter: 0x12, 5 for the first message and
            // 0x12, 6 for the second, rather than rx_transaction_id 0x7777.
            Assert.Equal(new byte[] { 0x12, (byte)(5 + i) }, frame.Skip(8).Take(2));    // new transaction id
        }
    }

    [Fact]
    public void ShippedConfigurationIsEncrypted()
    {
        // The start decrypts both files (Main.Decrypt); they ship as one EncryptedData element each.
        foreach (string file in new[] { "config.lmx", "resource.lmx" })
        {
            var doc = new XmlDocument();
            doc.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config", file));
            Assert.Single(doc.GetElementsByTagName("EncryptedData"));
        }
    }
}
