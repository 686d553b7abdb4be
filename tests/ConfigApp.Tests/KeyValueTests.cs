/*
 * Exercises the configuration app's key editor through its controls: loading and saving text files
 * and binary folders, editing values in layers, and the errors shown for bad values. The helpers
 * find the editor's value box, its buttons and its bottom error label, and select keys in the
 * tree. Each helper pumps messages after acting, so the form has handled the click or selection
 * before the test looks. Dialogs are answered through ui.Answer.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using TELDEDOR.HostTools.Common.Controls;
using TELDEDOR.HostTools.ConfigApp.Controls;
using TELDEDOR.Hyd.ConfigurationTools;
using Xunit;

public class KeyValueTests
{
    /// <summary>
    /// The editor holds a single TextBox, which holds the value being edited.
    /// </summary>
    static TextBox ValueBox(Ui ui)
    {
        return ui.Get<KeyEditor>("keyEditor1").Controls.OfType<TextBox>().Single();
    }

    static void Press(Ui ui, string button)
    {
        ui.Get<KeyEditor>("keyEditor1").Controls.OfType<FlowLayoutPanel>().SelectMany(p => p.Controls.OfType<Button>()).Single(b => b.Text == button).PerformClick();
        // Pumping lets the click's effects reach the controls before the caller checks them.
        Ui.Pump();
    }

    static string Error(Ui ui)
    {
        // The error text is the label docked at the bottom of the editor; it is empty when the
        // last apply succeeded.
        return ui.Get<KeyEditor>("keyEditor1").Controls.OfType<Label>().Single(l => l.Dock == DockStyle.Bottom).Text;
    }

    static void Select(Ui ui, string key)
    {
        ui.Get<AdvTree>("advTreeKeys").SelectedNode = StartTests.Key(ui, key);
        Ui.Pump();
    }

    [Fact]
    public void LoadsTextAtStartAndSavesAndLoadsItThroughTheFileMenu()
    {
        using (var ui = new Ui())
        {
            // After example.htf is loaded at start, POWER_MODE has the selected style, BATTERY_MV
            // the populated style and PAIRING_KEY the normal style.
            StartTests.PickSystem(ui, "A06", Path.Combine(ui.Dir, "example.htf"));
            Assert.StartsWith("Keys last loaded from file [", ui.Get<ToolStripStatusLabel>("statusStripLastLoad").Text);
            Assert.Same(ui.Get<ElementStyle>("elementStyleSelected"), StartTests.Key(ui, "POWER_MODE").Cells[0].StyleNormal);
            Assert.Same(ui.Get<ElementStyle>("elementStylePopulated"), StartTests.Key(ui, "BATTERY_MV").Cells[0].StyleNormal);
            Assert.Same(ui.Get<ElementStyle>("elementStyleNormal"), StartTests.Key(ui, "PAIRING_KEY").Cells[0].StyleNormal);

            string saved = Path.Combine(ui.Dir, "saved.htf"), again = Path.Combine(ui.Dir, "again.htf");
            // Every file dialog is answered with saved.htf, so the save and the load below use the
            // same file.
            ui.Answer = (f, text) => Ui.Choose(f, saved);
            ui.Call("menuItemFileSaveText_Click", null, EventArgs.Empty);
            ui.Call("menuItemFileLoadText_Click", null, EventArgs.Empty);
            Assert.EndsWith("saved.htf]", ui.Get<ToolStripStatusLabel>("statusStripLastLoad").Text);
            Assert.Same(ui.Get<ElementStyle>("elementStylePopulated"), StartTests.Key(ui, "BATTERY_MV").Cells[0].StyleNormal);
            // Saving the reloaded keys again must give exactly the text of the first save.
            Assert.True((bool)ui.Call("SaveKeysToText", ui.Get<Chip>("mChip"), again));
            Assert.Equal(File.ReadAllText(saved), File.ReadAllText(again));
        }
    }

    [Fact]
    public void SavesABinaryFolderAfterTheDeletePromptAndLoadsItBack()
    {
        using (var ui = new Ui())
        {
            StartTests.PickSystem(ui, "B01");
            Select(ui, "I2C_ADDRESS");
            ValueBox(ui).Text = "0x51";
            Press(ui, "&Apply");
            string folder = Path.Combine(ui.Dir, "amb");
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "old.txt"), "");
            // Both remembered paths point at the folder, which already holds a stray file.
            Ui.Remember("BinaryOutputPath", folder);
            Ui.Remember("BinaryInputPath", folder);
            // Answers Yes to the prompt about deleting the folder's files and gives the folder to
            // the chooser.
            ui.Answer = (f, text) => text.Contains("delete them all") ? DialogResult.Yes : Ui.Choose(f, folder);
            ui.Call("menuItemFileSaveBinary_Click", null, EventArgs.Empty);
            // Once the save succeeds, the stray file is gone and the unsaved marker is cleared.
            Assert.False(File.Exists(Path.Combine(folder, "old.txt")));
            Assert.Equal("", ui.Get<ToolStripStatusLabel>("statusStripUnsavedChanges").Text);

            ui.Call("menuItemFileLoadBinary_Click", null, EventArgs.Empty);
            Assert.StartsWith("Keys last loaded from folder [", ui.Get<ToolStripStatusLabel>("statusStripLastLoad").Text);
            var node = (NodeData)StartTests.Key(ui, "I2C_ADDRESS").Tag;
            Assert.Equal("I2C_ADDRESS = 0x51", ui.Get<FrameworkFacade>("mFrameworkFacade").GetValue(node.Subsystem, 1, null, 1));
        }
    }

    [Fact]
    public void EditsAValueInALayerAndRefusesMalformedValuesAndReadOnlyLayers()
    {
        using (var ui = new Ui())
        {
            StartTests.PickSystem(ui, "A06", Path.Combine(ui.Dir, "example.htf"));
            Select(ui, "POWER_MODE");
            // The normal view shows the value together with the enum's names and numbers; raw mode
            // shows only the stored text.
            Assert.Contains("LOW", ValueBox(ui).Text);
            Assert.Contains("OFF(0)", ValueBox(ui).Text);
            ui.Get<ToolStripMenuItem>("menuItemViewRawEditMode").PerformClick();
            Assert.Equal("LOW", ValueBox(ui).Text);
            ui.Get<ToolStripMenuItem>("menuItemViewRawEditMode").PerformClick();

            ValueBox(ui).Text = "SLOW";
            Press(ui, "&Apply");
            // SLOW is not one of the names, so an error appears; OFF is accepted and marks the
            // keys as unsaved.
            Assert.NotEqual("", Error(ui));
            ValueBox(ui).Text = "OFF";
            Press(ui, "&Apply");
            Assert.Equal("", Error(ui));
            Assert.Equal("Unsaved Changes", ui.Get<ToolStripStatusLabel>("statusStripUnsavedChanges").Text);
            var layers = ui.Get<LayerFilter>("layerFilter1");
            // The edit goes to the selected layer, whose index the test expects to be
            // LayerIndex.Application - 13.
            Assert.Equal(LayerIndex.Application - 13, layers.SelectedLayer.Index);
            var node = (NodeData)StartTests.Key(ui, "POWER_MODE").Tag;
            Assert.Equal("POWER_MODE = OFF", ui.Get<FrameworkFacade>("mFrameworkFacade").GetValue(node.Subsystem, 3, null, 2));

            // The defaults are read only; a pending edit holds the layer until it is applied or dropped.
            ValueBox(ui).Text = "FULL";
            ListView list = layers.Controls.OfType<ListView>().Single();
            // Cancel keeps the MTP layer selected and the pending FULL in place. No drops the edit
            // and lets ROM defaults be selected, where the box is read-only.
            ui.Answer = (f, text) => DialogResult.Cancel;
            list.Items.Cast<ListViewItem>().Single(i => i.Text == "ROM defaults").Selected = true;
            Ui.Pump();
            Assert.Equal("MTP 0x1001", layers.SelectedLayer.Name);
            Assert.Contains("has been changed but not applied", ui.Seen.Last());
            ui.Answer = (f, text) => DialogResult.No;
            list.Items.Cast<ListViewItem>().Single(i => i.Text == "ROM defaults").Selected = true;
            Ui.Pump();
            Assert.Equal("ROM defaults", layers.SelectedLayer.Name);
            Assert.True(ValueBox(ui).ReadOnly);
            Assert.Contains("FULL", ValueBox(ui).Text);
        }
    }

    [Fact]
    public void RefusesNumbersOutsideTheKeysRangeAndEnumNamesItLacks()
    {
        using (var ui = new Ui())
        {
            StartTests.PickSystem(ui, "A06", Path.Combine(ui.Dir, "example.htf"));
            var node = (NodeData)StartTests.Key(ui, "TX_POWER").Tag;
            FrameworkFacade facade = ui.Get<FrameworkFacade>("mFrameworkFacade");
            Select(ui, "TX_POWER");
            ValueBox(ui).Text = "99";
            Press(ui, "&Apply");
            // 99 lies outside TX_POWER's range -20..10; Revert drops the edit, and the stored -10
            // stays.
            Assert.Equal("TX_POWER: 99 is outside -20..10", Error(ui));
            Press(ui, "Re&vert");
            Assert.Equal("TX_POWER = -10", facade.GetValue(node.Subsystem, 4, null, 2));

            string file = Path.Combine(ui.Dir, "mine.htf");
            ui.Answer = (f, text) => Ui.Choose(f, file);
            File.WriteAllText(file, "[APP]\nTX_POWER = 3\nPOWER_MODE = MEDIUM\n");
            ui.Call("menuItemFileLoadText_Click", null, EventArgs.Empty);
            Assert.Contains("mine.htf, line 3: POWER_MODE: 'MEDIUM' is not one of OFF, LOW, FULL", ui.Seen.Last());
            // CHANNEL_GAIN.1 names a table entry, and -40000 lies below its range -32768..32767.
            File.WriteAllText(file, "[APP]\nCHANNEL_GAIN.1 = -40000\n");
            ui.Call("menuItemFileLoadText_Click", null, EventArgs.Empty);
            Assert.Contains("mine.htf, line 2: CHANNEL_GAIN: -40000 is outside -32768..32767", ui.Seen.Last());
            Assert.Equal("TX_POWER = -10", facade.GetValue(node.Subsystem, 4, null, 2));
        }
    }

    [Fact]
    public void RefusesAValueWhoseStoredTextWouldNotReadBack()
    {
        using (var ui = new Ui())
        {
            StartTests.PickSystem(ui, "A06");
            Select(ui, "BD_ADDR");
            // A value that can't be stored and read back unchanged is refused before anything is
            // set.
            ValueBox(ui).Text = "11:22:33";
            Press(ui, "&Apply");
            Assert.StartsWith("'11:22:33' can't be stored for BD_ADDR", Error(ui));
            Assert.False(ui.Get<FrameworkFacade>("mFrameworkFacade").HasValue());
        }
    }

    [Fact]
    public void ACommentEndingAValueLineIsNotPartOfTheValue()
    {
        using (var ui = new Ui())
        {
            // The text file and the binary folder must give the same LINK_CONFIG, and the editor
            // shows the middle field as 0x05.
            foreach (string input in new[] { "example.htf", "binary" })
            {
                StartTests.PickSystem(ui, "A06", Path.Combine(ui.Dir, input));
                var node = (NodeData)StartTests.Key(ui, "LINK_CONFIG").Tag;
                Assert.Equal("LINK_CONFIG = { 1, 5, 0x0200 }", ui.Get<FrameworkFacade>("mFrameworkFacade").GetValue(node.Subsystem, 6, null, 2));
                Select(ui, "LINK_CONFIG");
                Assert.Contains("0x05", ValueBox(ui).Text);
            }
        }
    }

    [Fact]
    public void TableIndexesPickTheValueShown()
    {
        using (var ui = new Ui())
        {
            StartTests.PickSystem(ui, "A06", Path.Combine(ui.Dir, "example.htf"));
            Select(ui, "CHANNEL_GAIN");
            Assert.StartsWith("0", ValueBox(ui).Text);
            // The NumberUpDown in the first panel picks the table index; index 2 shows a value
            // starting with -6.
            ui.Get<KeyEditor>("keyEditor1").Controls.OfType<FlowLayoutPanel>().First().Controls[0].Controls.OfType<NumberUpDown>().Single().Value = 2;
            Ui.Pump();
            Assert.StartsWith("-6", ValueBox(ui).Text);
        }
    }

    [Fact]
    public void TheDspIdsSubsystemOffersTheAddKeyButtonBesideTheLayerFilter()
    {
        using (var ui = new Ui())
        {
            StartTests.PickSystem(ui, "C02");
            AdvTree keys = ui.Get<AdvTree>("advTreeKeys");
            // For system C02, Nodes[0] is expected to be the DSP ids subsystem.
            keys.SelectedNode = keys.Nodes[0];
            Ui.Pump();
            Assert.True(ui.Get<Button>("buttonAddNewPsKey").Visible);
            Assert.True(ui.Get<LayerFilter>("layerFilter1").Visible);
        }
    }

    [Fact]
    public void AddsAPsKeyToTheAudioSubsystemAndGivesItAValue()
    {
        using (var ui = new Ui())
        {
            StartTests.PickSystem(ui, "A06");
            AdvTree keys = ui.Get<AdvTree>("advTreeKeys");
            // For A06, Nodes[1] is the audio subsystem; the add dialog is answered with key 4661
            // and OK.
            keys.SelectedNode = keys.Nodes[1];
            Button add = ui.Get<Button>("buttonAddNewPsKey");
            Assert.True(add.Visible);
            ui.Answer = (f, text) =>
            {
                f.Controls.OfType<TextBox>().Single().Text = "4661";
                f.Controls.OfType<Button>().Single(b => b.Text == "OK").PerformClick();
                return null;
            };
            add.PerformClick();
            Ui.Pump();
            Assert.Equal("4661", keys.SelectedNode.Text);
            // A new key starts as 00 00; the value is entered as bytes between % [ and ] %.
            Assert.Contains("00 00", ValueBox(ui).Text);
            ValueBox(ui).Text = "% [ 01 02 ] %";
            Press(ui, "&Apply");
            Assert.Equal("", Error(ui));
            var node = (NodeData)keys.SelectedNode.Tag;
            Assert.Contains("01 02", ui.Get<FrameworkFacade>("mFrameworkFacade").GetValue(node.Subsystem, 4661, null, 1));
            Assert.Equal("Unsaved Changes", ui.Get<ToolStripStatusLabel>("statusStripUnsavedChanges").Text);
            // A raw key whose value is removed leaves the tree.
            Press(ui, "&Delete value");
            Assert.DoesNotContain(keys.Nodes[1].Nodes.Cast<Node>(), n => n.Text == "4661");
        }
    }

    [Fact]
    public void ExitAsksAboutUnsavedChanges()
    {
        using (var ui = new Ui())
        {
            StartTests.PickSystem(ui, "A06", Path.Combine(ui.Dir, "example.htf"));
            Select(ui, "TX_POWER");
            ValueBox(ui).Text = "5";
            Press(ui, "&Apply");
            // No answer has been set yet, so the prompt does not confirm and the form stays
            // visible; answering Yes lets the exit hide the form.
            ui.Get<ToolStripMenuItem>("menuItemFileExit").PerformClick();
            Assert.Equal("Values have not been saved, continue?", ui.Seen.Last());
            Assert.True(ui.Form.Visible);
            ui.Answer = (f, text) => DialogResult.Yes;
            ui.Get<ToolStripMenuItem>("menuItemFileExit").PerformClick();
            Assert.False(ui.Form.Visible);
        }
    }
}
