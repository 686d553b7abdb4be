/*
 * Drives the configuration app's device menus against VirtualChip chips described by chip.txt
 * files in the test folder. MakeChip writes a chip under chips/<port> and points VIRTUALCHIP_DIR
 * at it. Connect answers the transport dialog with that port and records the transports offered.
 * The tests then load keys from the chip, write them back with or without merging, and create
 * stores, checking the resulting messages, layers, values and chip.txt lines.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TELDEDOR.HostTools.Common.Transport;
using TELDEDOR.HostTools.ConfigApp;
using TELDEDOR.HostTools.ConfigApp.Controls;
using TELDEDOR.Hyd.ConfigurationTools;
using Xunit;

/// <summary>Reading keys from a chip, writing them to it and creating a store, on VirtualChip chips in the test's folder.</summary>
public class DeviceTests
{
    /// <summary>
    /// A chip with two sized stores and one empty store; the layers test shows stores 0x0001 and
    /// 0x1001 as the EEPROM and MTP layers.
    /// </summary>
    const string Fht = "id 0x0110\ncapacity 32768\nstore 15 0x0001 8192 0 0\nstore 4 0x1001 4096 0 1\nstore 0 0x0010 0 0 0\n";
    /// <summary>
    /// Each transport list the dialog offered, comma-joined, so that tests can check what a system
    /// offers and how many times the dialog appeared.
    /// </summary>
    readonly List<string> mTransports = new List<string>();

    /// <summary>
    /// With exampleStores set, the files from the test folder's binary directory are copied next to
    /// chip.txt. The returned path lets tests read what a write left on the chip.
    /// </summary>
    static string MakeChip(Ui ui, string port, string chipTxt, bool exampleStores = false)
    {
        string root = Path.Combine(ui.Dir, "chips"), dir = Path.Combine(root, port);
        Directory.CreateDirectory(dir);
        File.WriteAllText(Path.Combine(dir, "chip.txt"), chipTxt);
        foreach (string file in exampleStores ? Directory.GetFiles(Path.Combine(ui.Dir, "binary")) : new string[0])
            File.Copy(file, Path.Combine(dir, Path.GetFileName(file)));
        Environment.SetEnvironmentVariable("VIRTUALCHIP_DIR", root);
        return Path.Combine(dir, "chip.txt");
    }

    /// <summary>Answers the transport dialog with the first transport offered, the port and the reset option; other forms as <paramref name="other"/> says, else OK (Yes to a question).</summary>
    Func<Form, string, DialogResult?> Connect(string port, bool reset = false, Func<Form, DialogResult?> other = null, int type = 0)
    {
        return (f, text) =>
        {
            // Other forms go to other first. If other is missing or returns null, the answer falls
            // back to Yes for texts containing "Continue?" or "discard", and to OK otherwise.
            if (!(f is TransportDialog))
                return other?.Invoke(f) ?? (text.Contains("Continue?") || text.Contains("discard") ? DialogResult.Yes : DialogResult.OK);
            ComboBox[] boxes = f.Controls.OfType<ComboBox>().ToArray();
            mTransports.Add(string.Join(",", boxes[0].Items.Cast<object>()));
            // type picks the transport by its position in the offered list; the second box takes
            // the port text.
            boxes[0].SelectedIndex = type;
            boxes[1].Text = port;
            // Every option check box in the dialog's panels is set to the reset value.
            foreach (CheckBox option in f.Controls.OfType<FlowLayoutPanel>().SelectMany(p => p.Controls.OfType<CheckBox>()))
                option.Checked = reset;
            // The dialog is closed by clicking OK, so the function itself returns null.
            f.Controls.OfType<Button>().First(b => b.Text == "OK").PerformClick();
            return null;
        };
    }

    static Subsystem SubsystemOf(Ui ui, string key)
    {
        return ((NodeData)StartTests.Key(ui, key).Tag).Subsystem;
    }

    static string[] Layers(Ui ui)
    {
        // Ordered by highest key first, so the combined layer comes before the stores and the
        // defaults.
        return ui.Get<LayerFilter>("layerFilter1").Layers.OrderByDescending(l => l.Key).Select(l => l.Value.Name).ToArray();
    }

    [Fact]
    public void ReadsTheChipsStoresAsLayersAndRefusesAChipOfAnotherFamily()
    {
        using (var ui = new Ui())
        {
            MakeChip(ui, "COM1", Fht, true);
            MakeChip(ui, "COM2", "id 0x0120\ncapacity 8192\nstore 15 0x0001 4096 0 0\n");
            StartTests.PickSystem(ui, "A06");
            FrameworkFacade facade = ui.Get<FrameworkFacade>("mFrameworkFacade");

            ui.Answer = Connect("COM2");
            ui.Call("menuItemFileLoadDevice_Click", null, EventArgs.Empty);
            // Chip id 0x0120 is refused for system A06, and nothing is loaded.
            Assert.Contains(ui.Seen, s => s.Contains("The connected device chip type (0x0C) does not match"));
            // Single also proves the dialog appeared exactly once for this load.
            Assert.Equal("Transusb_H4,Transspi_Di,H5", mTransports.Single());
            Assert.False(facade.HasValue());

            ui.Answer = Connect("COM1");
            ui.Call("menuItemFileLoadDevice_Click", null, EventArgs.Empty);
            // BATTERY_MV comes from the example store files copied into COM1.
            Assert.Equal("BATTERY_MV = 3900", facade.GetValue(SubsystemOf(ui, "BATTERY_MV"), 10, null, 1));
            Assert.Equal(new[] { "ALL (combined)", "MTP 0x1001", "EEPROM 0x0001", "Device defaults" }, Layers(ui));
        }
    }

    [Fact]
    public void MergesAndReplacesTheChipsKeysAndReadsThemBack()
    {
        using (var ui = new Ui())
        {
            MakeChip(ui, "COM1", Fht, true);
            StartTests.PickSystem(ui, "A06");
            FrameworkFacade facade = ui.Get<FrameworkFacade>("mFrameworkFacade");
            Subsystem app = SubsystemOf(ui, "TX_POWER");
            Assert.True(facade.SetValue(app, 4, null, 15, 1, 1, "-20"));
            ui.Answer = Connect("COM1");

            // When merging, keys already on the chip are kept, so BATTERY_MV survives beside the
            // new TX_POWER.
            ui.Call("FileSaveDeviceWithMerge", true);
            ui.Call("LoadKeysFromDevice");
            Assert.Equal("TX_POWER = -20", facade.GetValue(app, 4, null, 1));
            Assert.Equal("BATTERY_MV = 3900", facade.GetValue(app, 10, null, 1));

            // Emptying BATTERY_MV and writing without merging replaces the chip's keys, so
            // BATTERY_MV no longer reads back.
            Assert.True(facade.SetValue(app, 10, null, 15, 1, 1, ""));
            ui.Call("FileSaveDeviceWithMerge", false);
            ui.Call("LoadKeysFromDevice");
            Assert.Equal("TX_POWER = -20", facade.GetValue(app, 4, null, 1));
            Assert.Equal("", facade.GetValue(app, 10, null, 1));
        }
    }

    [Fact]
    public void WritesAnEepromChipWithItsSettingsAndRefusesAnEepromTooSmall()
    {
        using (var ui = new Ui())
        {
            string chipTxt = MakeChip(ui, "COM2", "id 0x0120\ncapacity 8192\nstore 15 0x0001 4096 0 0\n");
            StartTests.PickSystem(ui, "B01");
            FrameworkFacade facade = ui.Get<FrameworkFacade>("mFrameworkFacade");
            Subsystem hyd = SubsystemOf(ui, "I2C_ADDRESS");
            Assert.True(facade.SetValue(hyd, 1, null, 15, 1, 1, "0x51"));
            // One exponent per EEPROM dialog: 16 is refused and 3 gives an 8-byte store too small
            // for the keys, and the test expects both messages from the first write. 12 gives 4096
            // bytes, the size in chip.txt, for the second write.
            var exponents = new Queue<int>(new[] { 16, 3, 12 });
            ui.Answer = Connect("COM2", other: f =>
            {
                var eeprom = f as EepromSettingsDialog;
                if (eeprom == null)
                    return null;
                eeprom.HydEepromSizeExp = exponents.Dequeue();
                eeprom.HydEepromI2cMask = 5;
                return DialogResult.OK;
            });

            ui.Call("FileSaveDeviceWithMerge", false);
            Assert.Contains(ui.Seen, s => s.Contains("Invalid EEPROM Size Exponent 16"));
            Assert.Contains(ui.Seen, s => s.Contains("don't fit in store 0x0001 of 8 bytes"));
            ui.Call("FileSaveDeviceWithMerge", false);
            Assert.Contains("store 15 0x0001 4096 0 0", File.ReadAllText(chipTxt));
            Assert.Contains("i2cmask 5", File.ReadAllText(chipTxt));
            // LoadBlank clears the app's values, so the value read back can only come from the
            // chip.
            facade.LoadBlank();
            ui.Call("LoadKeysFromDevice");
            Assert.Equal("I2C_ADDRESS = 0x51", facade.GetValue(hyd, 1, null, 1));
        }
    }

    [Fact]
    public void WritesAnSpiChipAndResetsItWhenAsked()
    {
        using (var ui = new Ui())
        {
            // Port "1" with transport index 2, the third transport offered for system C02.
            string chipTxt = MakeChip(ui, "1", "id 0x0210\ncapacity 65536\nstore 2 0x0001 16384 0 0\n");
            StartTests.PickSystem(ui, "C02");
            FrameworkFacade facade = ui.Get<FrameworkFacade>("mFrameworkFacade");
            Subsystem core = SubsystemOf(ui, "CLOCK_KHZ");
            Assert.True(facade.SetValue(core, 1, null, 2, 1, 1, "48000"));
            ui.Answer = Connect("1", reset: true, type: 2);

            ui.Call("FileSaveDeviceWithMerge", false);
            Assert.Equal("TransSpi_H5,Transspi_UsbDbg,Transspi_Usb", mTransports.Single());
            // The reset option leaves a reset count of 1 in chip.txt.
            Assert.Contains("resets 1", File.ReadAllText(chipTxt));
            facade.LoadBlank();
            ui.Call("LoadKeysFromDevice");
            Assert.Equal("CLOCK_KHZ = 48000", facade.GetValue(core, 1, null, 1));
        }
    }

    [Fact]
    public void CreatesAStoreThenRefusesAnIdAlreadyUsedAndAStoreThatDoesNotFit()
    {
        using (var ui = new Ui())
        {
            MakeChip(ui, "COM1", Fht, true);
            StartTests.PickSystem(ui, "A06");
            // One size per CreateStoreDialog. 10 bytes is refused, and the second entry, 4096
            // bytes under 0x1002, is then created in the same call. 0x1001 clashes with an
            // existing store, and 65536 bytes exceed the free space.
            var stores = new Queue<int[]>(new[] { new[] { 0x1002, 10 }, new[] { 0x1002, 4096 }, new[] { 0x1001, 16 }, new[] { 0x1003, 65536 } });
            ui.Answer = Connect("COM1", other: f =>
            {
                var dialog = f as CreateStoreDialog;
                if (dialog == null)
                    return null;
                int[] store = stores.Dequeue();
                dialog.StoreId = store[0];
                dialog.StoreSizeInBytes = store[1];
                return DialogResult.OK;
            });

            ui.Call("menuItemFileCreateStore_Click", null, EventArgs.Empty);
            Assert.Contains(ui.Seen, s => s.Contains("Invalid store size 10 bytes"));
            Assert.Contains("MTP 0x1002", Layers(ui));
            // The chip's existing keys are still loaded after the store is created.
            Assert.Equal("BATTERY_MV = 3900", ui.Get<FrameworkFacade>("mFrameworkFacade").GetValue(SubsystemOf(ui, "BATTERY_MV"), 10, null, 1));

            ui.Call("menuItemFileCreateStore_Click", null, EventArgs.Empty);
            Assert.Contains(ui.Seen, s => s.Contains("Store id 0x1001 is already used on the device."));
            ui.Call("menuItemFileCreateStore_Click", null, EventArgs.Empty);
            Assert.Contains(ui.Seen, s => s.Contains("A store of 65536 bytes doesn't fit: the device has 16384 bytes free."));
            // The four earlier layers plus MTP 0x1002; the refused stores add none.
            Assert.Equal(5, ui.Get<LayerFilter>("layerFilter1").Layers.Count);
        }
    }
}
