using System;
using System.IO;
using System.Diagnostics;
using System.Windows.Forms;

using DevComponents.DotNetBar;
using DevComponents.AdvTree;
using DevComponents.Editors;

using TELDEDOR.Hyd.ConfigurationTools;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.HostTools.Common.Registry;
using TELDEDOR.HostTools.ConfigApp.Controls.ValueEditors;
using TELDEDOR.HostTools.Common.Dialogs;


namespace TELDEDOR.HostTools.ConfigApp
{
    public partial class ConfigAppUI : Form
    {
        #region Events

        protected override void OnShown(EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (MessageHandler.IsDebugLevelEnabled(DebugLevel.Basic))
            {
                MessageHandler.DebugBasic("Detected debug logging on - app may be slow!");
                if (MessageBox.Show("Warning - Debug logging is currently enabled.\n" +
                    "This will significantly slow down the application.\n\n" +
                    "Logging is normally expected to be turned off unless you are debugging a problem related to the use of this application.\n" +
                    "It is possible to speed things up by temporarily disabling some of this logging for the duration of this application run.\n\n" +
                    "Would you like to do that now?\n",
                    TELDEDOR.HostTools.Common.Util.AssemblyInfo.Title(),
                    MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) == DialogResult.Yes)
                {
                    MessageHandler.DebugBasic("Turning off Application debug logging");
                    MessageHandler.DebugBasic("Turning off ConfigFwManagedLib debug logging");
                    MessageHandler.DebugBasic("Turning off ConfigToolsCoreFrameworkLib debug logging");
                    MessageHandler.DebugBasic("Turning off Utility debug logging");

                    // Logging is switched off per group for this run only; the four groups match
                    // the four messages logged above, which are written before logging stops.
                    MessageHandler.SetDebugLevel(DebugLevel.All, false, Group.Application);
                    MessageHandler.SetDebugLevel(DebugLevel.All, false, Group.ConfigFwManagedLib);
                    MessageHandler.SetDebugLevel(DebugLevel.All, false, Group.ConfigToolsCoreFrameworkLib);
                    MessageHandler.SetDebugLevel(DebugLevel.All, false, Group.Utility);
                }
                else
                {
                    MessageHandler.DebugBasic("User chose to leave debug logging on");
                }
            }


            // The debug prompt is shown before the base handler, so Shown subscribers run only
            // after the user has answered it.
            base.OnShown(e);

            if (Debugger.IsAttached)
            {
                this.statusStripMessage.Text = "Click here to set 'form' properties";
            }
            else
            {
                // Outside a debugger the metadata panel starts hidden; Ctrl+Alt+Shift+M can still
                // toggle it.
                this.splitContainerMetadataKeyEditor.Panel1Collapsed = true;
                this.statusStripMessage.Text = string.Empty;
            }

            // The Help menu item is shown only if the help file can be found on disk.
            if (File.Exists(FindHelpFor(STR_HelpFile)))
                this.menuItemHelpContents.Visible = true;

            toolStripFilter.Visible = false;
            statusStripMessage.Visible = false;
            statusStripLastLoad.Visible = false;

            // Parse the command-line options:
            string inputFile = GetCmdLineOptionStr("-input", ".htf");
            // A relative path is made absolute against the current directory at startup; if
            // resolution throws (invalid characters, bad format), the input file is dropped rather
            // than aborting startup.
            try
            {
                if (!Path.IsPathRooted(inputFile))
                    inputFile = Path.GetFullPath(inputFile);
            }
            catch
            {
                inputFile = null;
            }

            // Load the key metadata definitions and the chip configuration
            // database (SDB file) to use (comprising the device metadata and
            // the locally-stored key values).
            bool metadataLoaded = false;
            string db = GetCmdLineOptionStr("-database", ".sdb");
            // An empty result covers both a missing option and one rejected by
            // GetCmdLineOptionStr, so either case falls back to the stored default.
            if (string.IsNullOrEmpty(db))
            {
                // Fall back to using the stored default database if the
                // command-line option wasn't specified or is invalid:
                db = mRegistry.GetRegistry(STR_DefaultMetadataDatabase, null);
            }
            // With neither a command-line nor a stored database, metadataLoaded stays false and
            // the user is prompted below.
            if (!string.IsNullOrEmpty(db))
                metadataLoaded = this.LoadMetadata(db);

            // The cursor is reset before any message box or file dialog, so those are not shown
            // with a busy cursor left from loading.
            this.Cursor = Cursors.Default;

            // If we haven't successfully loaded the device metadata, show a
            // message, then show a file chooser dialog.
            if (!metadataLoaded)
            {
                // Show a message box to emphasize that this application can
                // only work with a particular version of the device, as
                // specified in the SDB file.
                MessageBox.Show("This program uses the chip configuration database file (*.sdb)" +
                    " that was used to generate the firmware image for your device.\n\n" +
                    "The SDB file includes configuration key information for your device.\n\n" +
                    "NOTE: Always use the SDB file that matches your device and firmware version.\n\n" +
                    "(To avoid seeing this message again, choose a database, and choose" +
                    " to \"Use this Chip Configuration Database next time\" when prompted.)",
                    TELDEDOR.HostTools.Common.Util.AssemblyInfo.Title(),
                    MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1);


                // Allow the user to choose a chip to load metadata for:
                metadataLoaded = LoadMetadataDialog();
            }

            // If the metadata is available, select the correct chip (if
            // specified) and key-set. Else show a simple message.
            if (metadataLoaded)
            {
                // Without a default node, the input file is not loaded even though metadata is
                // available.
                if (mDefaultNodeToSelect != null)
                {
                    this.advTreeChips.SelectNode(mDefaultNodeToSelect, DevComponents.AdvTree.eTreeAction.Code);
                    // The chip node is selected first so that SelectChipAndLoad opens the input
                    // file against that chip.
                    this.SelectChipAndLoad(inputFile);
                }
                this.Cursor = Cursors.Default;
            }
            else
            {
                // Show "key metadata not loaded" message:
                this.SetUIMode(UIMode.Chip);
                MessageBox.Show("Could not load the configuration metadata from the chip configuration database" +
                    " (SDB file).\n\n" +
                    "Please select the matching chip configuration database (SDB file) for your device, using the File menu.",
                    TELDEDOR.HostTools.Common.Util.AssemblyInfo.Title(),
                    MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
            }


            MessageHandler.DebugExit();
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            MessageHandler.DebugEntry();
            
            base.OnSizeChanged(e);
            // Resizing can scroll the selected node out of view, so it is brought back into view
            // after the base layout runs.
            EnsureNodeVisible(GetActiveTree());

            // As the window gets compressed, ensure the status bar items don't push each other off the form:
            RefreshStatusBar();

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Prompts, asks user to confirm to save changes or not, if there are unsaved changes.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            MessageHandler.DebugEntry();

            // Cancel stays set when NoChangesToSave returns false, so the form remains open and
            // nothing below tears down the log viewer.
            e.Cancel = !NoChangesToSave();  // Prompt for the unsaved changes if any

            // The log viewer is only closed when the close will really proceed; otherwise a
            // cancelled close would leave the user without it.
            if (!e.Cancel && (mLogViewer != null))
            {
                mLogViewer.Close();
                mLogViewer.Dispose();
            }

            base.OnFormClosing(e);

            MessageHandler.DebugExit();
        }
        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            MessageHandler.DebugEntry();

            base.OnFormClosed(e);

            // Framework teardown happens after the base handler so FormClosed subscribers still
            // run against an initialised framework.
            Framework.Deinit();

            MessageHandler.DebugExit();
        }

        private void statusStripMessage_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            // The property grid shows the form itself; the status text offering this is only set
            // when a debugger is attached.
            this.propertyGrid1.SelectedObject = this;
            MessageHandler.DebugExit();
        }
        #endregion Events

        #region Protected methods
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            switch (e.KeyData)
            {
                case Hotkey_Debug:   // Ctrl+Alt+Shift+D
                    // A new viewer is created if none exists or the previous one was disposed,
                    // because a disposed form cannot be shown again.
                    if ((mLogViewer == null) || mLogViewer.IsDisposed)
                        mLogViewer = new Log4NetSimpleViewer();
                    // The same key combination toggles the viewer between shown and hidden.
                    mLogViewer.Visible = !mLogViewer.Visible;
                    e.Handled = true;
                    break;

                case Hotkey_Metadata:   // Ctrl+Alt+Shift+M
                    splitContainerMetadataKeyEditor.Panel1Collapsed = !splitContainerMetadataKeyEditor.Panel1Collapsed;
                    e.Handled = true;
                    break;

                default:
                    break;
            }
        }
        #endregion Protected methods
    }
}
