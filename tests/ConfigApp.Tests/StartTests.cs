/*
 * Drives the program's main window through the Ui helper and checks what it shows. Ui starts the
 * form with a copied example database remembered as the default, answers modal boxes from a timer
 * and records their text in Seen. Tests reach private controls and handlers by reflection through
 * Ui.Get and Ui.Call, then pump queued messages before asserting. PickSystem and Key are shared
 * across the test classes. LogViewerTests does not use Ui: it runs the program's own Main and
 * steers it from a timer.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using DevComponents.AdvTree;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.HostTools.ConfigApp;
using TELDEDOR.HostTools.ConfigApp.Controls;
using Xunit;

public class StartTests
{
    /// <summary>
    /// FindNodeByText is given true so the search goes below top-level chip nodes, where version
    /// rows such as A06 sit. With no input file, the select button's click path runs. With a file,
    /// SelectChipAndLoad is invoked with that path as its only argument.
    /// </summary>
    internal static void PickSystem(Ui ui, string rom, string input = null)
    {
        AdvTree chips = ui.Get<AdvTree>("advTreeChips");
        chips.SelectedNode = chips.FindNodeByText(rom, true);
        if (input == null)
            ui.Get<Button>("buttonSelectChip").PerformClick();
        else
            ui.Call("SelectChipAndLoad", input);
        // PerformClick can leave posted messages unhandled, so Pump runs several DoEvents rounds
        // before callers read the key tree or the title.
        Ui.Pump();
    }

    internal static Node Key(Ui ui, string name)
    {
        // Keys sit under subsystem nodes, so one level of children is flattened. First throws when
        // no key has that text, which fails the calling test.
        return ui.Get<AdvTree>("advTreeKeys").Nodes.Cast<Node>().SelectMany(n => n.Nodes.Cast<Node>()).First(n => n.Text == name);
    }

    [Fact]
    public void OpensTheRememberedDatabaseAndListsItsChips()
    {
        // The constructor clears the remembered system label, so no system loads and no prompt
        // opens; the empty Seen check depends on this.
        using (var ui = new Ui())
        {
            AdvTree chips = ui.Get<AdvTree>("advTreeChips");
            Assert.Equal(new[] { "FHT-A06", "AMB-B01", "CRS-C02" }, chips.Nodes.Cast<Node>().Select(n => n.Text));
            Node version = chips.Nodes[0].Nodes[0];
            Assert.Equal(new[] { "A06", "fht_a06_r1", "2021-03-15", "Fehrahalt headset firmware r1" }, version.Cells.Cast<Cell>().Select(c => c.Text));
            Assert.EndsWith("example.sdb", ui.Form.Text);
            Assert.Empty(ui.Seen);
            // The visibility check follows straight after the assignment with no pump, so
            // filtering runs as the text changes. Only the first chip's version matches 'headset',
            // and it matches through its description.
            ui.Get<ToolStripTextBox>("toolStripTextBoxDynamicFilter").Text = "headset";
            Assert.Equal(new[] { true, false, false }, chips.Nodes.Cast<Node>().Select(n => n.Nodes[0].Visible));
        }
    }

    [Fact]
    public void FileOpenDatabaseLoadsItAndRemembersItWhenAsked()
    {
        using (var ui = new Ui())
        {
            // A copy gives the dialog a path other than the remembered default, so the title and
            // registry checks show that the database really changed.
            string other = System.IO.Path.Combine(ui.Dir, "other.sdb");
            System.IO.File.Copy(System.IO.Path.Combine(ui.Dir, "example.sdb"), other);
            // Every modal form goes through this handler. The prompt about next time gets Yes.
            // Anything else, here the open dialog, goes to Choose, which types the path, presses
            // Open and returns null so the dialog's result is left alone.
            ui.Answer = (f, text) => text.Contains("next time?") ? DialogResult.Yes : Ui.Choose(f, other);
            ui.Get<ToolStripMenuItem>("menuItemFileOpen").PerformClick();
            Assert.EndsWith("other.sdb", ui.Form.Text);
            Assert.Equal(3, ui.Get<AdvTree>("advTreeChips").Nodes.Count);
            // Answering Yes stored the new path under the same name Ui.Remember set before the
            // test.
            Assert.Equal(other, new TELDEDOR.HostTools.Common.Util.Registry().GetRegistry("DefaultMetadataDatabase"));
        }
    }

    [Fact]
    public void PickingASystemShowsItsKeysAndStoresAndIsRemembered()
    {
        using (var ui = new Ui())
        {
            // This takes the button path. The default No answer declines loading from a device,
            // and Single asserts that exactly one box appeared.
            PickSystem(ui, "A06");
            Assert.Contains("Would you like to load keys from a connected device now?", ui.Seen.Single());
            AdvTree keys = ui.Get<AdvTree>("advTreeKeys");
            Assert.Equal(new[] { "Application", "Audio" }, keys.Nodes.Cast<Node>().Select(n => n.Text));
            Assert.Equal(new[] { "POWER_MODE", "Power mode", "3" }, Key(ui, "POWER_MODE").Cells.Cast<Cell>().Select(c => c.Text));
            Assert.Equal(new[] { "ALL (combined)", "MTP 0x1001", "EEPROM 0x0001", "ROM defaults" },
                ui.Get<LayerFilter>("layerFilter1").Layers.OrderByDescending(l => l.Key).Select(l => l.Value.Name));
            // The constructor set this label to empty, so a value here can only come from picking
            // the system.
            Assert.Equal("fht_a06_r1", new TELDEDOR.HostTools.Common.Util.Registry().GetRegistry("DefaultChipVersionLabel"));
            Assert.Contains("fht_a06_r1 from", ui.Form.Text);
        }
    }
}

public class BrowseAndHelpTests
{
    /// <summary>
    /// Returns the visible key names under one subsystem node (the first by default), so a row
    /// hidden by a filter shows up as a missing name.
    /// </summary>
    static string[] Shown(AdvTree keys, int subsystem = 0)
    {
        return keys.Nodes[subsystem].Nodes.Cast<Node>().Where(n => n.Visible).Select(n => n.Text).ToArray();
    }

    [Fact]
    public void BrowsingFiltersSortsHidesColumnsAndShowsTooltips()
    {
        using (var ui = new Ui())
        {
            // Loading the example text file gives keys stored values, which the tooltip and the
            // show-only-set switch depend on.
            StartTests.PickSystem(ui, "A06", System.IO.Path.Combine(ui.Dir, "example.htf"));
            AdvTree keys = ui.Get<AdvTree>("advTreeKeys");
            // FACTORY_CAL is an internal key, so it stays out of this list until internal keys are
            // shown.
            Assert.Equal(new[] { "BATTERY_MV", "BD_ADDR", "CHANNEL_GAIN", "DEVICE_NAME", "LINK_CONFIG", "POWER_MODE", "TX_POWER", "VOLUME_STEPS" }, Shown(keys));
            // The expected tooltip ends with a space and must match exactly; it names the layer
            // holding the key's value.
            Assert.Equal("Has data in EEPROM 0x0001 ", StartTests.Key(ui, "BATTERY_MV").Cells[1].Tooltip);

            ui.Get<ToolStripTextBox>("toolStripTextBoxDynamicFilter").Text = "power";
            Assert.Equal(new[] { "POWER_MODE", "TX_POWER" }, Shown(keys));
            // With show-only-set on, even the broad filter 'a' keeps FACTORY_CAL hidden until
            // internal keys are shown too, so the two view switches combine.
            ui.Get<ToolStripMenuItem>("menuItemViewShowOnlySet").PerformClick();
            ui.Get<ToolStripTextBox>("toolStripTextBoxDynamicFilter").Text = "a";
            Assert.DoesNotContain("FACTORY_CAL", Shown(keys));
            ui.Get<ToolStripMenuItem>("menuItemViewShowInternalKeys").PerformClick();
            Assert.Contains("FACTORY_CAL", Shown(keys));

            // Hiding the Description column takes it out of the text filter.
            ui.Get<ToolStripTextBox>("toolStripTextBoxDynamicFilter").Text = "transmit";
            // 'transmit' appears only in TX_POWER's description, not in its name, so the filter
            // matches through that column alone.
            Assert.Equal(new[] { "TX_POWER" }, Shown(keys));
            // mMenuItemsView is read as an array of column toggles, and index 1 matches
            // Columns[1].
            ui.Get<ToolStripMenuItem[]>("mMenuItemsView")[1].PerformClick();
            Assert.False(keys.Columns[1].Visible);
            Assert.Empty(Shown(keys));

            ui.Get<ToolStripTextBox>("toolStripTextBoxDynamicFilter").Text = "";
            // Column 2 holds the PSID; POWER_MODE's third cell, 3, is the PSID the engine tests
            // write it with.
            var psid = keys.Columns[2];
            // The header handler is invoked with the column as sender. The first click sorts
            // ascending and the second reverses it, so CHANNEL_GAIN (PSID 8) lands below the
            // higher-numbered keys in the check that follows.
            ui.Call("columnHeaderXxxx_Click", psid, System.EventArgs.Empty);
            Assert.Equal(eSortDirection.Ascending, psid.SortDirection);
            ui.Call("columnHeaderXxxx_Click", psid, System.EventArgs.Empty);
            Assert.Equal(new[] { "SERIAL_BLOB", "BATTERY_MV", "FACTORY_CAL", "CHANNEL_GAIN" }, Shown(keys).Take(4));
        }
    }

    [Fact]
    public void HelpAboutHotkeysAndTheDebugLoggingPrompt()
    {
        // beforeShow runs after the form is built but before Show, so debug logging is already on
        // when the form starts and raises its prompt. The Yes answer turns logging off, as the
        // next lines assert.
        using (var ui = new Ui(u =>
        {
            MessageHandler.SetDebugLevel(DebugLevel.Basic, true, Group.Application);
            u.Answer = (f, text) => DialogResult.Yes;
        }))
        {
            Assert.Contains("Debug logging is currently enabled", ui.Seen[0]);
            Assert.False(MessageHandler.IsDebugLevelEnabled(DebugLevel.Basic));

            ui.Get<ToolStripMenuItem>("menuItemHelpAbout").PerformClick();
            Assert.StartsWith("About", ui.Seen[1]);

            // The help file ships beside the program, so Help Contents is shown and opens it in
            // the viewer MONO_HELP_VIEWER names (here a script noting what it was given).
            string viewer = Path.Combine(ui.Dir, "viewer.sh"), opened = Path.Combine(ui.Dir, "opened.txt");
            File.WriteAllText(viewer, "#!/bin/sh\necho \"$@\" > " + opened + "\n");
            // The viewer must be executable to be started. WaitForExit keeps chmod from finishing
            // after the click.
            Process.Start("chmod", "+x " + viewer).WaitForExit();
            Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", viewer);
            Assert.True(ui.Get<ToolStripMenuItem>("menuItemHelpContents").Available);
            ui.Get<ToolStripMenuItem>("menuItemHelpContents").PerformClick();
            // The viewer runs as a separate process, so the test polls up to 50 times at 100 ms,
            // about five seconds, for its output file.
            for (int i = 0; i < 50 && !File.Exists(opened); i++)
                Thread.Sleep(100);
            // Trim removes the newline that echo adds before the file name is checked.
            Assert.EndsWith("ConfigTools.chm", File.ReadAllText(opened).Trim());

            var split = ui.Get<SplitContainer>("splitContainerMetadataKeyEditor");
            Assert.True(split.Panel1Collapsed);
            // The form's protected OnKeyDown is called directly with Ctrl+Shift+Alt+M, which
            // expands the collapsed editor pane without a real key press.
            ui.Call("OnKeyDown", new KeyEventArgs(Keys.M | Keys.Shift | Keys.Control | Keys.Alt));
            Assert.False(split.Panel1Collapsed);
            // Ctrl+Shift+Alt+D toggles the log viewer: the first press shows it and the second
            // hides it.
            ui.Call("OnKeyDown", new KeyEventArgs(Keys.D | Keys.Shift | Keys.Control | Keys.Alt));
            Assert.True(ui.Get<Form>("mLogViewer").Visible);
            ui.Call("OnKeyDown", new KeyEventArgs(Keys.D | Keys.Shift | Keys.Control | Keys.Alt));
            Assert.False(ui.Get<Form>("mLogViewer").Visible);
        }
    }
}

public class LogViewerTests
{
    [Fact]
    public void TheProgramsStartHandsDebugLinesToTheLogViewer()
    {
        // Without Ui, the test writes the registry itself: the database points into the examples
        // folder and the system label is cleared.
        Ui.Remember("DefaultMetadataDatabase", Path.Combine(Ui.Examples, "example.sdb"));
        Ui.Remember("DefaultChipVersionLabel", "");
        string shown = string.Empty;
        int ticks = 0;
        using (var timer = new System.Windows.Forms.Timer { Interval = 100 })
        {
            timer.Tick += (s, e) =>
            {
                // A tick can fire before Main shows its form, so an absent or hidden form just
                // waits for the next tick.
                ConfigAppUI form = Application.OpenForms.OfType<ConfigAppUI>().FirstOrDefault(f => f.Visible);
                FieldInfo viewer = typeof(ConfigAppUI).GetField("mLogViewer", BindingFlags.NonPublic | BindingFlags.Instance);
                if (form == null)
                    return;
                // The viewer field stays null until the D hotkey first creates it, so this block
                // runs once. Basic debug is enabled only long enough to log one line, then every
                // level is turned off again so later tests start quiet.
                if (viewer.GetValue(form) == null)
                {
                    typeof(ConfigAppUI).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance)
                        .Invoke(form, new object[] { new KeyEventArgs(Keys.D | Keys.Shift | Keys.Control | Keys.Alt) });
                    MessageHandler.SetDebugLevel(DebugLevel.Basic, true, Group.Application);
                    MessageHandler.DebugBasic("a line for the viewer");
                    MessageHandler.SetDebugLevel(DebugLevel.All, false, Group.Application);
                }
                // Single expects the viewer to contain exactly one TextBox, the one the log lines
                // go into.
                shown = ((Form)viewer.GetValue(form)).Controls.OfType<TextBox>().Single().Text;
                // Closing the main form ends Main. After 50 ticks, about five seconds, the form
                // closes anyway, so a missing line fails the assert instead of hanging the run.
                if (shown.Contains("a line for the viewer") || ++ticks > 50)
                    form.Close();
            };
            timer.Start();
            // Program and Main are non-public, so reflection finds them, and this call returns
            // only once the timer has closed the form.
            typeof(ConfigAppUI).Assembly.GetType("TELDEDOR.HostTools.ConfigApp.Program")
                .GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
        }
        // The viewer prefixes each line with its level and the full name of the logging class.
        Assert.Contains("DEBUG TELDEDOR.HostTools.Common.EngineFrameworkClr.MessageHandler - a line for the viewer", shown);
    }
}
