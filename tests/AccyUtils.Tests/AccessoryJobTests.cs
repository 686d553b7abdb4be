// The accessory jobs of the tool through rs232Device and AccyUtils against the stand-in accessory.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using AccessorySim;
using accycp;
using accyUtils;
using Xunit;
using TC = accyUtils.AccyUtils.TestCommands;

public class AccessoryJobTests
{
    /// <summary>
    /// Product number used by the test elements; Elements adds two spare items to its count.
    /// </summary>
    const byte Product = 5;

    /// <summary>
    /// Strips the 8 header bytes and the 2 trailing bytes, so a 13-byte reply gives 3 payload
    /// bytes.
    /// </summary>
    static byte[] Payload(byte[] frame) { return frame.Skip(8).Take(frame.Length - 10).ToArray(); }

    /// <summary>
    /// Replaces the static codeplug catalogue with the given elements and counts each one under its
    /// product. It then adds two to Product's count, so a packed buffer for three elements has room
    /// for five 5-byte items.
    /// </summary>
    static void Elements(params Element[] elements)
    {
        codeplug.cpDict.Clear();
        codeplug.cpItemsCount = new byte[255];
        foreach (Element e in elements) { codeplug.cpDict.Add(e.tag, e); codeplug.cpItemsCount[e.product]++; }
        codeplug.cpItemsCount[Product] += 2;
    }

    /// <summary>
    /// The tag is "T", the index, "_" and the product; for example, El(1) gives "T1_5". Elements
    /// that differ in index or product therefore get distinct keys in cpDict.
    /// </summary>
    static Element El(ushort index, string type = "NumericUpDown", byte size = 4, ushort product = Product)
    {
        return new Element { index = index, tag = "T" + index + "_" + product, type = type, size = size, product = product, edit = true, show = true };
    }

    /// <summary>
    /// A request is 9 bytes plus the payload; ConstructACMPRequest fills in the header bytes a, 0
    /// and c, then the payload.
    /// </summary>
    static byte[] Request(byte a, byte c, params byte[] payload)
    {
        byte[] r = new byte[9 + payload.Length];
        AccyUtils.ConstructACMPRequest(r, a, 0, c, payload);
        return r;
    }

    [Fact]
    public void Identify_blinks_each_configured_led()
    {
        using (Rig rig = new Rig())
        {
            AccyUtils.IdentifyDevice(ref rig.Dev, new[] { "Red", "N/A", "Green" });
            System.Threading.Thread.Sleep(300);
            Assert.Equal(new[] { "Red", "Green" }, rig.Sim.IdentifiedLeds);
        }
    }

    [Fact]
    public void Device_information_gives_version_and_build_checksum()
    {
        using (Rig rig = new Rig())
        {
            AccyUtils.EnterAtmelTestMode(rig.Dev);
            AccyUtils.GetDeviceInfo(rig.Dev);
            // p[1] is the length of the version text that follows; only the part before '_' is
            // compared.
            byte[] p = Payload(rig.Next());
            Assert.Equal(0xC2, p[0]);
            Assert.Equal("R01.02.03", AccyUtils.ByteArrayToString(p.Skip(2).Take(p[1]).ToArray()).Split('_')[0]);

            // The expected checksum is the CRC of the full version text with seed 0, written as
            // four hex digits. The call yields two frames: the first has a length byte at 14 and
            // the text from 15, the second has the text after two payload bytes.
            AccyUtils.GetDeviceFWChecksum(rig.Dev, "06");
            byte[] version = AccyUtils.StrToByteArray("R01.02.03_A1");
            string expected = AccyUtils.CalculateCRC(version, version.Length, 0).ToString("X4");
            byte[] upgradeForm = rig.Next(), infoForm = rig.Next();
            Assert.Equal(134, upgradeForm[8]);
            Assert.Equal(expected, AccyUtils.ByteArrayToHexString(upgradeForm.Skip(15).Take(upgradeForm[14]).ToArray()));
            Assert.Equal(expected, AccyUtils.ByteArrayToHexString(Payload(infoForm).Skip(2).ToArray()));
        }
    }

    [Fact]
    public void Codeplug_read_needs_access_and_unpacks_the_reply()
    {
        using (Rig rig = new Rig())
        {
            Element a = El(1), b = El(3), missing = El(9), common = El(2, product: codeplug.ALL_PRODUCTS);
            Elements(a, b, missing, common);
            byte[] read = Request(0, (byte)TC.Acmp_Definitions.acmp_version, (byte)TC.Device_Common_Commands.readcp);
            rig.Dev.writeData(read);
            // Byte 2 of a reply is its status: 1 here, and 0 once access has been granted.
            Assert.Equal(1, rig.Next()[2]); // refused without access

            AccyUtils.EnableAccessUSB(rig.Dev, TC.Access_Types.Atmel, "Factory");
            Assert.Equal(0, rig.Next()[2]);
            rig.Dev.writeData(read);
            byte[] f = rig.Next();
            Assert.Equal(0x84, f[8]);
            // The data of the read reply starts after byte 8 and stops before the 2 trailing
            // bytes.
            codeplug.unpackCodeplugData(Product, f.Skip(9).Take(f.Length - 11).ToArray());
            Assert.Equal(new decimal[] { 5, 100, codeplug.RESERVED, 1 }, new[] { a, b, missing, common }.Select(e => e.value[0]));
        }
    }

    [Fact]
    public void Codeplug_pack_write_and_read_back_both_layouts()
    {
        using (Rig rig = new Rig())
        {
            Element a = El(1), b = El(3), words = El(4, "TextBox", 2);
            Elements(a, b, words);
            AccyUtils.EnableAccessUSB(rig.Dev, TC.Access_Types.Atmel, "Factory");
            rig.Next();

            // version 0: all items in one request
            a.value = new decimal[] { 7 };
            b.value = new decimal[] { 0x12345678 };
            // Three elements plus two spares give 5 items, so the buffer is 25 bytes.
            byte[] packed = new byte[codeplug.cpItemsCount[Product] * 5];
            codeplug.packCodeplugData(Product, ref packed);
            AccyUtils.WriteAtmelCodeplug(rig.Dev, Request(0, 0, new byte[] { (byte)TC.Device_Common_Commands.writecp }.Concat(packed).ToArray()));
            Assert.Equal(0x85, rig.Next()[8]);
            a.value = b.value = null;
            rig.Send(0, 0, (byte)TC.Device_Common_Commands.readcp);
            byte[] f = rig.Next();
            codeplug.unpackCodeplugData(Product, f.Skip(9).Take(f.Length - 11).ToArray());
            Assert.Equal(7m, a.value[0]);
            Assert.Equal((decimal)0x12345678, b.value[0]);

            // version 1: one record per element, [writecp, index, length, data]
            byte[] data = AccyUtils.HexStringToByteArray("BEEF0102");
            // Index 4 and length 4 as 16-bit values, high byte first, followed by 4 bytes of data.
            AccyUtils.WriteAtmelCodeplug(rig.Dev, Request(0, 1, new byte[] { (byte)TC.Device_Common_Commands.writecp, 0, 4, 0, 4 }.Concat(data).ToArray()));
            Assert.Equal(0x85, rig.Next()[8]);
            rig.Send(0, (byte)TC.Acmp_Definitions.acmp_version_1, (byte)TC.Device_Common_Commands.readcp, 0, 4);
            f = rig.Next();
            codeplug.unpackCodeplugData_Ver1(Product, f.Skip(9).Take(f.Length - 11).ToArray());
            // A TextBox of size 2 splits the 4 data bytes into two 16-bit values, 0xBEEF and
            // 0x0102.
            Assert.Equal(new decimal[] { 0xBEEF, 0x0102 }, words.value);
        }
    }

    /// <summary>An audio tab request over USB (audio.xaml.cs): header bytes a, 0, 0; the reply frame.</summary>
    static byte[] Audio(Rig rig, byte a, params byte[] payload)
    {
        rig.Send(a, 0, payload);
        return rig.Next();
    }

    /// <summary>A custom profile write as Upload and Erase send it: [AUDIO_CUSTOM, address, length, data]; checks the 15-byte reply.</summary>
    static void Custom(Rig rig, ushort address, ushort length, byte[] data)
    {
        byte custom = (byte)TC.AudioSetting.AUDIO_CUSTOM;
        // Five header bytes: the setting, then the address and the length as 16-bit values at
        // offsets 1 and 3.
        byte[] p = new byte[5 + data.Length];
        p[0] = custom;
        AccyUtils.writeUInt16(p, 1, address);
        AccyUtils.writeUInt16(p, 3, length);
        AccyUtils.copyByteArr(p, 5, data, 0, data.Length);
        byte[] f = Audio(rig, 3, p);
        Assert.True(f.Length == 15 && f[2] == 0 && f[8] == custom);
    }

    [Fact]
    public void Audio_profile_set_get_upload_and_erase()
    {
        using (Rig rig = new Rig())
        {
            byte sens = (byte)TC.AudioSetting.AUDIO_SENS;
            AccyUtils.EnableAccessUSB(rig.Dev, TC.Access_Types.PUBLIC, "Public");
            Assert.NotNull(rig.Next());
            // The last byte, 4, picks the fifth profile; a Get with 0 reports that index at byte
            // 10.
            byte[] f = Audio(rig, 0, sens, 1, 4); // Set "Profile 5"
            Assert.True(f.Length == 13 && f[2] == 0 && f[8] == sens);
            Assert.Equal(4, Audio(rig, 0, sens, 0)[10]);

            // Upload: erased marker at 0xF608, body from file offset 128 at 0xF680, then bytes 8-127 at 0xF608
            byte[] file = Enumerable.Range(0, 300).Select(i => (byte)(i * 7)).ToArray();
            Custom(rig, 0xF608, 4, new byte[] { 255, 255, 255, 255 });
            // For a 300-byte file this writes 128 bytes at 0xF680 and the last 44 at 0xF700; file
            // offset n always lands at 0xF600 + n.
            for (int at = 128; at < file.Length; at += 128)
                Custom(rig, (ushort)(0xF600 + at), (ushort)Math.Min(128, file.Length - at), file.Skip(at).Take(128).ToArray());
            Custom(rig, 0xF608, 120, file.Skip(8).Take(120).ToArray());
            // File bytes 8 to 299, 292 in all, must sit at the same offsets in the custom memory.
            // Bytes 0 to 7 are not written in this test.
            Assert.Equal(file.Skip(8), rig.Sim.CustomMemory.Skip(8).Take(292));
            Assert.Equal(0xFF, Audio(rig, 0, sens, 0)[10]);  // Get: custom
            Assert.Equal(12, Audio(rig, 0, sens, 1, 1)[2]);  // Set refused while the custom profile is in use

            // Erase: 20 blocks of 0xFF from 0xF600
            for (int i = 0; i < 20; i++)
                Custom(rig, (ushort)(0xF600 + 128 * i), 128, Enumerable.Repeat((byte)255, 128).ToArray());
            // The 20 blocks cover 0xF600 to 0xFFFF, 2560 bytes. Once they all hold 0xFF, Get
            // reports profile index 4 again, the one set before the upload.
            Assert.Equal(4, Audio(rig, 0, sens, 0)[10]);
        }
    }

    static void Acked(Rig rig, params byte[] payload)
    {
        rig.Send(0, 0, payload);
        // Each step that goes through Acked must be acknowledged with the payload 253, 0.
        Assert.Equal(new byte[] { 253, 0 }, Payload(rig.Next()));
    }

    /// <summary>
    /// 253 and 3, then the offset as a 32-bit value at 2 and the length as a 16-bit value at 6; 8
    /// bytes in all.
    /// </summary>
    static byte[] BlockRequest(uint offset, int length)
    {
        byte[] request = { 253, 3, 0, 0, 0, 0, 0, 0 };
        AccyUtils.writeUInt32(request, 2, offset);
        AccyUtils.writeUInt16(request, 6, (ushort)length);
        return request;
    }

    /// <summary>The legacy serial upgrade as upgrade.xaml.cs sends it: the first block request names 4096 bytes,
    /// the image goes raw in 128-byte chunks, a block closes at 4096 bytes, on a short chunk or once the whole file
    /// is sent, with its chained CRC; the next block names 4096 or the rest; flash complete ends it.</summary>
    [Theory]
    [InlineData(1000)]
    [InlineData(4352)]
    public void Legacy_serial_upgrade(int size)
    {
        using (Rig rig = new Rig())
        {
            // Maps the hardware id string to Product; it is used at the end to recognise the
            // device back in CDC mode.
            var supported = new Dictionary<string, byte> { { "VID_0CAD&PID_1234&REV_0100", Product } };
            AccyUtils.EnterAtmelDFUMode(rig.Dev);
            // The test expects byte 8 of the reply to be 193 before the device changes mode.
            Assert.Equal(193, rig.Next()[8]);
            // The device answers first, then re-enumerates in its new mode.
            Assert.True(SpinWait.SpinUntil(AccyUtils.IsDeviceInAtmelDFUMode, 3000));

            byte[] image = Enumerable.Range(0, size).Select(i => (byte)(i * 31 >> 3)).ToArray();
            // The first block request names 4096 bytes even when the image is only 1000 bytes
            // long.
            Acked(rig, BlockRequest(0, 4096));
            uint offset = 0, sent = 0;
            // crc carries over between blocks, because each block's CRC is seeded with the
            // previous one.
            ushort inBlock = 0, crc = 0;
            AccyUtils.BytesBuilder blockBytes = new AccyUtils.BytesBuilder();
            for (int at = 0; at < image.Length; at += 128)
            {
                byte[] chunk = image.Skip(at).Take(128).ToArray();
                rig.Dev.writeData(chunk);
                inBlock += (ushort)chunk.Length;
                sent += (uint)chunk.Length;
                blockBytes.Add(chunk);
                // For 1000 bytes, seven 128-byte chunks and one 104-byte chunk close a single
                // block. For 4352 bytes, 32 chunks fill a 4096-byte block; the next request names
                // the remaining 256 bytes, and the second chunk after it closes that block because
                // sent then equals the image length.
                if (inBlock == 4096 || chunk.Length < 128 || sent == image.Length)
                {
                    crc = AccyUtils.CalculateCRC(blockBytes.GetBytes(), inBlock, crc);
                    // The CRC is sent high byte first.
                    Acked(rig, 253, 4, (byte)(crc >> 8), (byte)crc);
                    offset += inBlock;
                    inBlock = 0;
                    blockBytes.Clear();
                    // Once the whole image has been sent, no further block is requested.
                    if (sent < image.Length)
                        Acked(rig, BlockRequest(offset, (int)Math.Min(4096, image.Length - sent)));
                }
            }
            Acked(rig, 253, 2);
            Assert.Equal(image, rig.Sim.FlashImage("atmel"));
            // After flashing, the device must leave DFU mode and reappear in CDC mode on the same
            // port within 3 seconds.
            Assert.True(SpinWait.SpinUntil(() => !AccyUtils.IsDeviceInAtmelDFUMode() && AccyUtils.IsDeviceInAtmelCDCMode(supported, rig.Port), 3000));
        }
    }

    [Fact]
    public void Retrieve_log_reads_the_configured_size()
    {
        using (Rig rig = new Rig())
        {
            // With collection off, the Rig's handler leaves the incoming bytes in the port for
            // ReadDeviceLog to read itself.
            rig.Collect = false;
            byte[] log = AccyUtils.ReadDeviceLog(rig.Dev, 512, 2000);
            Assert.Equal(rig.Sim.Log.Concat(Enumerable.Repeat((byte)0xFF, 512 - rig.Sim.Log.Length)), log);
        }
    }

    [Theory]
    [InlineData(Accessory.Faults.LeadingJunk, true)]
    [InlineData(Accessory.Faults.BadCrc, false)]
    [InlineData(Accessory.Faults.ShortFrame, false)]
    public void Reply_framing_errors(Accessory.Faults fault, bool accepted)
    {
        using (Rig rig = new Rig())
        {
            rig.Collect = false;
            rig.Sim.Fault = fault;
            // Leading junk before a frame is skipped and the read succeeds; a bad CRC or a short
            // frame makes ReadDeviceLog return null.
            Assert.Equal(accepted, AccyUtils.ReadDeviceLog(rig.Dev, 100, 500) != null);
        }
    }

    [Fact]
    public void Request_with_bad_crc_gets_no_answer()
    {
        using (Rig rig = new Rig())
        {
            byte[] info = Request(0, 0, 0x42);
            info[info.Length - 1] ^= 0xFF;
            rig.Dev.writeData(info);
            Assert.Null(rig.Next(500));
            // A correct request sent afterwards still gets its reply.
            AccyUtils.GetDeviceInfo(rig.Dev);
            Assert.Equal(0xC2, rig.Next()[8]);
        }
    }

    [Fact]
    public void Codeplug_pack_unpack_round_trip_both_versions()
    {
        Element a = El(1), b = El(2, "ComboBox"), c = El(6, "TextBox", 2);
        Elements(a, b, c);
        a.value = new decimal[] { 0xDEADBEEF };
        b.value = new decimal[] { 3 };
        byte[] buf = new byte[codeplug.cpItemsCount[Product] * 5];
        codeplug.packCodeplugData(Product, ref buf);
        // a, b and c plus two spares make 25 bytes; the last 5-byte item is a spare and is
        // expected to start with 0xFF.
        Assert.Equal(0xFF, buf[buf.Length - 5]); // spare items marked unused
        // The values are cleared so that they can only come back from the buffer.
        a.value = b.value = null;
        codeplug.unpackCodeplugData(Product, buf);
        Assert.Equal((decimal)0xDEADBEEF, a.value[0]);
        Assert.Equal(3m, b.value[0]);

        // A version 1 record is index, length and data, with each 16-bit field high byte first.
        // Index 2, length 4 and data 00 00 01 02 give b the value 0x102.
        codeplug.unpackCodeplugData_Ver1(Product, new byte[] { 0, 2, 0, 4, 0, 0, 1, 2 });
        // Index 6 with 6 bytes fills c's three 16-bit values: 0xABCD, 1 and 0x1000.
        codeplug.unpackCodeplugData_Ver1(Product, new byte[] { 0, 6, 0, 6, 0xAB, 0xCD, 0, 1, 0x10, 0 });
        Assert.Equal((decimal)0x102, b.value[0]);
        Assert.Equal(new decimal[] { 0xABCD, 1, 0x1000 }, c.value);
        // A record of length 0 sets the value to RESERVED.
        codeplug.unpackCodeplugData_Ver1(Product, new byte[] { 0, 2, 0, 0 });
        Assert.Equal((decimal)codeplug.RESERVED, b.value[0]);
    }
}
