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
    const byte Product = 5;

    static byte[] Payload(byte[] frame) { return frame.Skip(8).Take(frame.Length - 10).ToArray(); }

    static void Elements(params Element[] elements)
    {
        codeplug.cpDict.Clear();
        codeplug.cpItemsCount = new byte[255];
        foreach (Element e in elements) { codeplug.cpDict.Add(e.tag, e); codeplug.cpItemsCount[e.product]++; }
        codeplug.cpItemsCount[Product] += 2;
    }

    static Element El(ushort index, string type = "NumericUpDown", byte size = 4, ushort product = Product)
    {
        return new Element { index = index, tag = "T" + index + "_" + product, type = type, size = size, product = product, edit = true, show = true };
    }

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
            byte[] p = Payload(rig.Next());
            Assert.Equal(0xC2, p[0]);
            Assert.Equal("R01.02.03", AccyUtils.ByteArrayToString(p.Skip(2).Take(p[1]).ToArray()).Split('_')[0]);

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
            Assert.Equal(1, rig.Next()[2]); // refused without access

            AccyUtils.EnableAccessUSB(rig.Dev, TC.Access_Types.Atmel, "Factory");
            Assert.Equal(0, rig.Next()[2]);
            rig.Dev.writeData(read);
            byte[] f = rig.Next();
            Assert.Equal(0x84, f[8]);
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
            AccyUtils.WriteAtmelCodeplug(rig.Dev, Request(0, 1, new byte[] { (byte)TC.Device_Common_Commands.writecp, 0, 4, 0, 4 }.Concat(data).ToArray()));
            Assert.Equal(0x85, rig.Next()[8]);
            rig.Send(0, (byte)TC.Acmp_Definitions.acmp_version_1, (byte)TC.Device_Common_Commands.readcp, 0, 4);
            f = rig.Next();
            codeplug.unpackCodeplugData_Ver1(Product, f.Skip(9).Take(f.Length - 11).ToArray());
            Assert.Equal(new decimal[] { 0xBEEF, 0x0102 }, words.value);
        }
    }

    [Fact]
    public void Audio_profile_set_get_and_custom_upload()
    {
        using (Rig rig = new Rig())
        {
            byte sens = (byte)TC.AudioSetting.AUDIO_SENS, custom = (byte)TC.AudioSetting.AUDIO_CUSTOM;
            AccyUtils.EnableAccessUSB(rig.Dev, TC.Access_Types.PUBLIC, "Public");
            Assert.Equal(0, rig.Next()[2]);
            rig.Send(0, 0, sens, 1, 4);
            byte[] f = rig.Next();
            Assert.True(f.Length == 13 && f[2] == 0 && f[8] == sens);
            rig.Send(0, 0, sens, 0);
            Assert.Equal(4, rig.Next()[10]);

            // custom profile: 0xFF at 0xF608, body from file offset 128 at 0xF680, header (bytes 8-127) at 0xF608 last
            byte[] file = Enumerable.Range(0, 300).Select(i => (byte)(i * 7)).ToArray();
            var writes = new List<Tuple<ushort, byte[]>> { Tuple.Create((ushort)0xF608, new byte[] { 255, 255, 255, 255 }) };
            for (int at = 128; at < file.Length; at += 128)
                writes.Add(Tuple.Create((ushort)(0xF600 + at), file.Skip(at).Take(128).ToArray()));
            writes.Add(Tuple.Create((ushort)0xF608, file.Skip(8).Take(120).ToArray()));
            foreach (var w in writes)
            {
                byte[] p = new byte[5 + w.Item2.Length];
                p[0] = custom;
                AccyUtils.writeUInt16(p, 1, w.Item1);
                AccyUtils.writeUInt16(p, 3, (ushort)w.Item2.Length);
                AccyUtils.copyByteArr(p, 5, w.Item2, 0, w.Item2.Length);
                rig.Send(3, 0, p);
                f = rig.Next();
                Assert.True(f.Length == 15 && f[2] == 0 && f[8] == custom);
            }
            Assert.Equal(file.Skip(8), rig.Sim.CustomMemory.Skip(8).Take(292));
            rig.Send(0, 0, sens, 0);
            Assert.Equal(0xFF, rig.Next()[10]);
            rig.Send(0, 0, sens, 1, 1);
            Assert.Equal(12, rig.Next()[2]); // refused while the custom profile is in use
        }
    }

    [Fact]
    public void Legacy_serial_upgrade_block_by_block_refuses_a_corrupted_block()
    {
        using (Rig rig = new Rig())
        {
            var supported = new Dictionary<string, byte> { { "VID_0CAD&PID_1234&REV_0100", Product } };
            var found = new Dictionary<string, string>();
            Assert.True(AccyUtils.GetUSBDevicesList(supported, ref found) && found.ContainsKey(rig.Port));
            AccyUtils.EnterAtmelDFUMode(rig.Dev);
            Assert.Equal(193, rig.Next()[8]);
            // The device answers first, then re-enumerates in its new mode.
            Assert.True(SpinWait.SpinUntil(AccyUtils.IsDeviceInAtmelDFUMode, 3000));

            byte[] image = Enumerable.Range(0, 10000).Select(i => (byte)(i * 31 >> 3)).ToArray();
            ushort crc = 0;
            bool corrupted = false;
            for (int offset = 0; offset < image.Length;)
            {
                int length = Math.Min(4096, image.Length - offset);
                byte[] announce = new byte[8];
                announce[0] = 253; announce[1] = 3;
                AccyUtils.writeUInt32(announce, 2, (uint)offset);
                AccyUtils.writeUInt16(announce, 6, (ushort)length);
                rig.Send(0, 0, announce);
                Assert.Equal(new byte[] { 253, 0 }, Payload(rig.Next()));
                AccyUtils.BytesBuilder blockBytes = new AccyUtils.BytesBuilder();
                for (int at = offset; at < offset + length; at += 128)
                {
                    byte[] chunk = image.Skip(at).Take(Math.Min(128, offset + length - at)).ToArray();
                    rig.Dev.writeData(chunk);
                    blockBytes.Add(chunk);
                }
                ushort blockCrc = AccyUtils.CalculateCRC(blockBytes.GetBytes(), length, crc);
                bool corrupt = offset == 4096 && !corrupted;
                rig.Send(0, 0, 253, 4, (byte)(blockCrc >> 8), (byte)(blockCrc ^ (corrupt ? 1 : 0)));
                Assert.Equal(new byte[] { 253, (byte)(corrupt ? 1 : 0) }, Payload(rig.Next()));
                corrupted |= corrupt;
                if (corrupt) continue; // refused: the block is sent again
                crc = blockCrc;
                offset += length;
            }
            rig.Send(0, 0, 253, 2);
            Assert.Equal(new byte[] { 253, 0 }, Payload(rig.Next()));
            Assert.Equal(image, rig.Sim.FlashImage("atmel"));
            Assert.True(SpinWait.SpinUntil(() => !AccyUtils.IsDeviceInAtmelDFUMode() && AccyUtils.IsDeviceInAtmelCDCMode(supported, rig.Port), 3000));
        }
    }

    [Fact]
    public void Retrieve_log_reads_the_whole_log()
    {
        using (Rig rig = new Rig())
        {
            rig.Collect = false;
            Assert.Equal(rig.Sim.Log, AccyUtils.ReadDeviceLog(rig.Dev, rig.Sim.Log.Length, 2000));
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
        Assert.Equal(0xFF, buf[buf.Length - 5]); // spare items marked unused
        a.value = b.value = null;
        codeplug.unpackCodeplugData(Product, buf);
        Assert.Equal((decimal)0xDEADBEEF, a.value[0]);
        Assert.Equal(3m, b.value[0]);

        codeplug.unpackCodeplugData_Ver1(Product, new byte[] { 0, 2, 0, 4, 0, 0, 1, 2 });
        codeplug.unpackCodeplugData_Ver1(Product, new byte[] { 0, 6, 0, 6, 0xAB, 0xCD, 0, 1, 0x10, 0 });
        Assert.Equal((decimal)0x102, b.value[0]);
        Assert.Equal(new decimal[] { 0xABCD, 1, 0x1000 }, c.value);
        codeplug.unpackCodeplugData_Ver1(Product, new byte[] { 0, 2, 0, 0 });
        Assert.Equal((decimal)codeplug.RESERVED, b.value[0]);
    }
}
