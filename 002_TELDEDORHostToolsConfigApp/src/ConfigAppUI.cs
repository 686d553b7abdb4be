/*
 * Handles the File-menu side of the configuration editor window: opening a chip metadata database,
 * choosing a device connection, and loading or saving key sets from a blank set, a binary folder,
 * a text file or a device. Every load handler follows the same shape. It proceeds only when
 * NoChangesToSave allows, picks a source and loads keys. It then clears mIsDirty, records
 * mLoadedFrom and calls OnFileLoaded. The Load and Save submenus are rebuilt from mChipType each
 * time they open, so the entries offered depend on the loaded database's chip. Device access goes
 * through ShowTransportDialog, which stores the connection fields that ConnectionAsStr turns into
 * the string GetChipType opens to check the attached chip.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using TELDEDOR.Hyd.ConfigurationTools;
using TELDEDOR.HostTools.Common.Util;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using DevComponents.AdvTree;
using TELDEDOR.HostTools.Common.Controls;
using System.IO;
using DevComponents.DotNetBar;
using TELDEDOR.HostTools.Common.XapHelperClr;
using TELDEDOR.HostTools.Common.Transport;
using TELDEDOR.HostTools.ConfigApp.Controls;
using TELDEDOR.HostTools.Common.Dialogs;


namespace TELDEDOR.HostTools.ConfigApp
{
    public partial class ConfigAppUI : System.Windows.Forms.Form
    {
        const string STR_HelpFile = "ConfigTools.chm";

        /// <summary>
        /// Registry value names; the last four hold folders that the load and save handlers read to
        /// seed their dialogs and write back once the user picks a location.
        /// </summary>
        const string STR_DefaultMetadataDatabase = "DefaultMetadataDatabase";
        const string STR_DefaultChipVersionLabel = "DefaultChipVersionLabel";
        const string STR_BinaryInputPath = "BinaryInputPath";
        const string STR_TextInputPath = "TextInputPath";
        const string STR_BinaryOutputPath = "BinaryOutputPath";
        const string STR_TextOutputPath = "TextOutputPath";

        /// <summary>
        /// Two filter entries: .htf text files first, then all files.
        /// </summary>
        const string STR_TextFileDialogFilter = "Text files (*.htf)|*.htf|All files (*.*)|*.*";

        /// <summary>
        /// If this is non-null after a database has been opened, menuItemFileOpen_Click selects
        /// this node in advTreeChips and then calls SelectChip. Whatever sets it during the load
        /// therefore decides which chip version is shown afterwards.
        /// </summary>
        Node mDefaultNodeToSelect = null;

        /// <summary>
        /// Ctrl+Shift+Alt+D and Ctrl+Shift+Alt+M, held as combined Keys flag values so they can be
        /// compared with a key event's full key data.
        /// </summary>
        const Keys Hotkey_Debug = Keys.D | Keys.Control | Keys.Shift | Keys.Alt;
        const Keys Hotkey_Metadata = Keys.M | Keys.Control | Keys.Shift | Keys.Alt;
        Log4NetSimpleViewer mLogViewer;
        NetMetadataProvider mMetadataProvider;
        string mCurrentMetadataSourceName;

        /// <summary>
        /// Full path of the text file last loaded; set by the text load handler together with
        /// mLoadedFrom = DataSourceHtfFile.
        /// </summary>
        string mHtfInputFile;
        /// <summary>
        /// Folder last loaded from in binary form; set together with mLoadedFrom =
        /// DataSourceBinFolder.
        /// </summary>
        string mBinFolderPath;

        /// <summary>
        /// Passed to SaveKeysToBinary as the chip whose keys are written out.
        /// </summary>
        Chip mChip;
        /// <summary>
        /// Chip type of the loaded database. It chooses the transports ShowTransportDialog offers
        /// and the Load/Save submenu entries, and it is the reference type for the connected-device
        /// check.
        /// </summary>
        XapHelper.ChipTypes mChipType;
        List<Subsystem> mSubsystems;

        /// <summary>
        /// Builds the connection string that GetChipType opens, from the three fields
        /// ShowTransportDialog fills in. Only the H4 form uses mBaud: with mTransportStr "COM3" and
        /// mBaud 115200 it ends in "HCIPORT=COM3 HCIBAUD=115200". The other forms append
        /// mTransportStr after fixed settings, and any transport type not listed gives an empty
        /// string.
        /// </summary>
        string ConnectionAsStr
        {
            get
            {
                switch (this.mTransportType)
                {
                    case TransportTypes.Transusb_H4:
                        return "CSRTRANS=H4 HCIPORT=" + this.mTransportStr + " HCIBAUD=" + mBaud.ToString();
                    case TransportTypes.TransSpi_H5:
                        return "CSRTRANS=SPI SPITRANS=TRB " + this.mTransportStr;
                    case TransportTypes.Transspi_Di:
                        return "CSRTRANS=SPI " + this.mTransportStr;
                    case TransportTypes.Transusb_Pt:
                        return "TRANS=PTAP;HIFID=" + this.mTransportStr;
                    case TransportTypes.Transspi_UsbDbg:
                        return "CSRTRANS=SPI SPITRANS=USBDBG " + this.mTransportStr;
                    case TransportTypes.Transspi_Usb:
                        return "CSRTRANS=SPI SPITRANS=USB " + this.mTransportStr;
                    default:
                        return "";
                }
            }
        }

        ToolStripMenuItem[] mMenuItemsView;
        ToolStripMenuItem[] mMenuItemsSort;
        ToolStripMenuItem[] mMenuItemsFilter;

        /// <summary>
        /// Unsaved-change flag. Each load handler clears it after loading, and a successful binary
        /// save clears it. NoChangesToSave is consulted before any load or database change discards
        /// the current keys.
        /// </summary>
        bool mIsDirty = false;
        /// <summary>
        /// Where the current key set came from; a blank load and a failed device load both leave it
        /// as DataSourceUnknown.
        /// </summary>
        KeyDataSource mLoadedFrom = KeyDataSource.DataSourceUnknown;

        bool mSkipHighlightRecalc = false;
        bool mSkipNodeSelectionEvents = false;

        FrameworkFacade mFrameworkFacade;

        /// <summary>
        /// Connection settings copied from the transport dialog. They are only overwritten when the
        /// dialog returns OK, and they keep the new values even when the chip-type check that
        /// follows rejects the device.
        /// </summary>
        string mTransportStr;
        TransportTypes mTransportType;
        UInt32 mBaud;
        /// <summary>
        /// Remembered reset choice, passed as the initial state of the reset check box and updated
        /// from it after an accepted write dialog.
        /// </summary>
        bool mDoResetAfterWritingToDevice = false;
        private const int HydDefaultEepromSizeExp = 12;
        private const int HydDefaultEepromI2cMask = 0;

        int HydEepromSizeExp   { get; set; }
        int HydEepromI2cMask { get; set; }

        System.ComponentModel.IContainer components;
        System.Windows.Forms.ToolStripMenuItem dynamicallyBuiltMenuToolStripMenuItem;
        System.Windows.Forms.MenuStrip menuStrip1;
        System.Windows.Forms.ToolStripMenuItem menuItemFile;
        System.Windows.Forms.ToolStripMenuItem menuItemFileMerge;
        System.Windows.Forms.ToolStripMenuItem menuItemFileRunQuery;
        System.Windows.Forms.ToolStripMenuItem menuItemFileDump;
        System.Windows.Forms.ToolStripSeparator menuItemFileSep2;
        System.Windows.Forms.ToolStripMenuItem menuItemFileExit;
        System.Windows.Forms.ToolStripMenuItem menuItemEntry;
        System.Windows.Forms.ToolStripMenuItem menuItemEntryRead;
        System.Windows.Forms.ToolStripMenuItem menuItemEntrySet;
        System.Windows.Forms.ToolStripSeparator menuItemEntrySep1;
        System.Windows.Forms.ToolStripMenuItem menuItemEntryDelete;
        System.Windows.Forms.ToolStripSeparator menuItemEntrySep2;
        System.Windows.Forms.ToolStripMenuItem menuItemEntryEditRaw;
        System.Windows.Forms.ToolStripSeparator menuItemEntrySep3;
        System.Windows.Forms.ToolStripMenuItem menuItemStores;
        System.Windows.Forms.ToolStripMenuItem menuItemStores_TIFR;
        System.Windows.Forms.ToolStripMenuItem menuItemStores_I;
        System.Windows.Forms.ToolStripMenuItem menuItemStores_T;
        System.Windows.Forms.ToolStripMenuItem menuItemStores_F;
        System.Windows.Forms.ToolStripMenuItem menuItemStores_IFR;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmode;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmodeNone;
        System.Windows.Forms.ToolStripSeparator menuItemBootmodeSep1;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmode0;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmode1;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmode2;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmode3;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmode4;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmode5;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmode6;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmode7;
        System.Windows.Forms.ToolStripSeparator menuItemBootmodeSep2;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmodeDeleteOverride;
        System.Windows.Forms.ToolStripSeparator menuItemBootmodeSep3;
        System.Windows.Forms.ToolStripMenuItem menuItemBootmodeShowOnlyOverrides;
        System.Windows.Forms.ToolStripMenuItem menuItemView;
        System.Windows.Forms.ToolStripMenuItem menuItemViewShowOnlySet;
        System.Windows.Forms.ToolStripMenuItem menuItemViewShowInternalKeys;
        System.Windows.Forms.ToolStripMenuItem menuItemFactory;
        System.Windows.Forms.ToolStripMenuItem menuItemFactorySet;
        System.Windows.Forms.ToolStripMenuItem menuItemFactoryRestore;
        System.Windows.Forms.ToolStripMenuItem menuItemFactoryRestoreAll;
        System.Windows.Forms.ToolStripMenuItem menuItemHelp;
        System.Windows.Forms.ToolStripMenuItem menuItemHelpFirmwareVersion;
        System.Windows.Forms.ToolStripMenuItem menuItemHelpContents;
        System.Windows.Forms.ToolStripMenuItem menuItemHelpAbout;
        System.Windows.Forms.ToolStripContainer toolStripContainer1;
        System.Windows.Forms.ToolStrip toolStripFilter;
        System.Windows.Forms.ToolStripLabel toolStripLabel1;
        System.Windows.Forms.ToolStripTextBox toolStripTextBoxDynamicFilter;
        System.Windows.Forms.ToolStripControlHost toolStripCheckBoxKeysWithValues;
        System.Windows.Forms.ToolStripButton toolStripButtonClearFilter;
        System.Windows.Forms.ToolStripDropDownButton toolStripDropDownButtonFilterMode;
        System.Windows.Forms.SplitContainer splitContainerSubsystems;
        System.Windows.Forms.StatusStrip statusStrip1;
        DevComponents.AdvTree.AdvTree advTreeChips;
        DevComponents.AdvTree.ColumnHeader columnHeaderChipName;
        DevComponents.AdvTree.ColumnHeader columnHeaderChipVersion;
        DevComponents.AdvTree.ColumnHeader columnHeaderChipDate;
        DevComponents.AdvTree.ColumnHeader columnHeaderChipDescription;
        System.Windows.Forms.ToolStripMenuItem menuItemFilterDynamic;
        System.Windows.Forms.ToolStripMenuItem menuItemViewDynamic;
        System.Windows.Forms.ToolStripSeparator menuItemViewSep1;
        System.Windows.Forms.ToolStripStatusLabel statusStripMessage;
        System.Windows.Forms.ToolStripStatusLabel statusStripLastLoad;
        System.Windows.Forms.ToolStripStatusLabel statusStripUnsavedChanges;
        System.Windows.Forms.ToolStripMenuItem menuItemFileConnection;
        System.Windows.Forms.ToolStripMenuItem menuItemFileOpen;
        System.Windows.Forms.ToolStripSeparator menuItemFileSep1;
        System.Windows.Forms.Panel panelSubsystemEditor;
        System.Windows.Forms.ToolStripMenuItem menuItemFileLoad;
        System.Windows.Forms.ToolStripMenuItem menuItemFileSave;
        System.Windows.Forms.ToolStripMenuItem menuItemFileCreateStore;
        System.Windows.Forms.ToolStripMenuItem menuItemStores_R;
        DevComponents.DotNetBar.StyleManager styleManager1;
        System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        System.Windows.Forms.ToolStripMenuItem dummyToolStripMenuItem;
        System.Windows.Forms.ToolStripMenuItem dummyToolStripMenuItem1;
        TELDEDOR.HostTools.ConfigApp.Controls.LayerFilter layerFilter1;
        DevComponents.AdvTree.AdvTree advTreeKeys;
        DevComponents.AdvTree.ColumnHeader columnHeaderKeyCol0;
        DevComponents.AdvTree.ColumnHeader columnHeaderKeyCol1;
        DevComponents.AdvTree.ColumnHeader columnHeaderKeyCol2;
        DevComponents.AdvTree.NodeConnector nodeConnector;
        DevComponents.DotNetBar.ElementStyle elementStyleNormal;
        DevComponents.DotNetBar.ElementStyle elementStylePopulated;
        DevComponents.DotNetBar.ElementStyle elementStyleSelected;
        System.Windows.Forms.SplitContainer splitContainerMetadataKeyEditor;
        System.Windows.Forms.PropertyGrid propertyGrid1;
        TELDEDOR.HostTools.ConfigApp.Controls.KeyEditor keyEditor1;
        System.Windows.Forms.Panel panelChipSelector;
        System.Windows.Forms.Button buttonSelectChip;
        System.Windows.Forms.Button buttonAddNewPsKey;
        System.Windows.Forms.ToolStripMenuItem menuItemFileChangeSystem;
        System.Windows.Forms.ToolStripMenuItem menuItemViewRawEditMode;

        #region Main window opening / closing functions


        /// <summary>
        /// Opens a chip metadata database only when NoChangesToSave allows the current keys to be
        /// abandoned. The dirty flag is cleared only when LoadMetadataDialog reports success, since
        /// a freshly loaded database has nothing unsaved.
        /// </summary>
        private void menuItemFileOpen_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (NoChangesToSave())
            {
                // Cleared first so that a node left over from an earlier open is not re-selected
                // after this load.
                mDefaultNodeToSelect = null;

                // Open the standard Chip Metadata file dialog
                if (LoadMetadataDialog())
                {
                    // SD database load was succesful: We expect a brand new, unsaved database.
                    mIsDirty = false;

                    // if we've just loaded a new database: Restore the ChipVersion prior to it being loaded
                    if (mDefaultNodeToSelect != null)
                    {
                        // SelectChip is called directly after the node is selected in code, so the
                        // restored chip version is applied as if the user had chosen it.
                        advTreeChips.SelectNode(mDefaultNodeToSelect, eTreeAction.Code);
                        SelectChip();
                    }
                }
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Returns the window to chip selection mode. The current keys are only abandoned, with the
        /// dirty flag cleared and the status bar refreshed, when NoChangesToSave permits.
        /// </summary>
        private void menuItemFileChangeSystem_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (NoChangesToSave())
            {
                mIsDirty = false;
                RefreshStatusBar();
                SetUIMode(UIMode.Chip);
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// The dialog result is ignored here; an accepted dialog updates the stored connection
        /// settings as a side effect.
        /// </summary>
        private void menuItemFileConnection_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            ShowTransportDialog();

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Asks the user for a device connection, limiting the choices to transports that suit the
        /// database's chip group, then opens the connection once to read the attached chip's type.
        /// Returns OK only when the dialog was accepted and the connected chip is both known and
        /// compatible with mChipType; either check failing shows an error box and turns the result
        /// into Cancel. When aWritingToDevice is true for an SPI-class chip, a reset-after-write
        /// option is added to the dialog.
        /// </summary>
        DialogResult ShowTransportDialog(bool aWritingToDevice = false)
        {
            MessageHandler.DebugEntry();

            DialogResult res = DialogResult.Cancel;

            // The dialog is disposed when the block ends, after its values have been copied into
            // the fields.
            using (TransportDialog td = new TransportDialog())
            {
                td.Text = "Choose how to connect to the device";
                td.ApplicationName = "ConfigApp";

                // Set only for the two chip groups whose allowed transports are all SPI-based;
                // together with aWritingToDevice it decides whether the reset option is offered.
                bool isSpi = false;
                // The branches are tested in order, so a chip type matching more than one
                // predicate takes the first match. A chip in none of the three groups is offered
                // only Transusb_Pt, and its debug transport setting is left at the dialog's
                // default.
                if (ChipIsFht(mChipType))
                {
                    // TransportTypes values are combined as flags, so the dialog offers each
                    // transport whose bit is set.
                    td.TransportTypesAllowed = TELDEDOR.HostTools.Common.Transport.TransportTypes.Transusb_H4 | TELDEDOR.HostTools.Common.Transport.TransportTypes.Transspi_Di;
                    td.DebugTransTypesAllowed = TELDEDOR.HostTools.Common.Transport.DebugTransTypes.H5;
                }
                else if (ChipIsCdaNotAmb(mChipType))
                {
                    td.TransportTypesAllowed = TELDEDOR.HostTools.Common.Transport.TransportTypes.TransSpi_H5 | TELDEDOR.HostTools.Common.Transport.TransportTypes.Transspi_UsbDbg | TELDEDOR.HostTools.Common.Transport.TransportTypes.Transspi_Usb;
                    td.DebugTransTypesAllowed = TELDEDOR.HostTools.Common.Transport.DebugTransTypes.Unknown;
                    isSpi = true;
                }
                else if (ChipIsCda2(mChipType))
                {
                    td.TransportTypesAllowed = TELDEDOR.HostTools.Common.Transport.TransportTypes.Transspi_UsbDbg;
                    td.DebugTransTypesAllowed = TELDEDOR.HostTools.Common.Transport.DebugTransTypes.Unknown;
                    isSpi = true;
                }
                else
                {
                    td.TransportTypesAllowed = TELDEDOR.HostTools.Common.Transport.TransportTypes.Transusb_Pt;
                }

                if (isSpi && aWritingToDevice)
                {
                    // The option name must match the one read back with GetBoolOption below.
                    td.AddBoolOption("checkBoxResetAfterWrite", "Reset the device after writing", mDoResetAfterWritingToDevice);
                }

                res = td.ShowDialog();
                if (res == DialogResult.OK)
                {
                    // Stored before the chip check, so a rejected connection still replaces the
                    // previous settings.
                    this.mTransportStr = td.Trans;
                    this.mTransportType = td.Type;
                    this.mBaud = td.BaudRate;

                    if (aWritingToDevice)
                    {
                        // Only write requests update the remembered reset choice; the stored value
                        // is reused as the initial state next time.
                        mDoResetAfterWritingToDevice = td.GetBoolOption("checkBoxResetAfterWrite");
                    }

                    XapHelper.ChipTypes connectedChipType;
                    // An empty string means the stream opened and reported a known chip type; only
                    // then is compatibility checked.
                    string connError = GetChipType(ConnectionAsStr, out connectedChipType);
                    if (!string.IsNullOrEmpty(connError))
                    {
                        res = DialogResult.Cancel;
                        MessageBox.Show(connError, "Connected device type check failure", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                    }
                    else if (!ConnectedChipTypeMatches(connectedChipType, mChipType))
                    {
                        res = DialogResult.Cancel;
                        // Both types are printed as two-digit hex bytes; for example, a ChipTypes
                        // value of 10 appears as 0x0A.
                        MessageBox.Show($"The connected device chip type (0x{((byte)connectedChipType):X2}) does not match the current chip configuration database (SDB file), which is for chip type 0x{((byte)mChipType):X2}." + "\n\nPlease change the chip configuration database (\"File->Open Database...\")", "Connected device / SDB compatibility test failure", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                    }
                }
            }

            MessageHandler.DebugExit(res);
            return res;
        }

        /// <summary>
        /// Opens a transport stream on aConnection, reads the chip type through a helper built on
        /// that stream, and closes the stream again. Returns an empty string on success. If the
        /// stream cannot be opened or the chip type is UnknownChip, it returns an error message
        /// instead. aChipType stays UnknownChip unless a chip type was read. It is static and
        /// touches no form state.
        /// </summary>
        static string GetChipType(string aConnection, out XapHelper.ChipTypes aChipType)
        {
            MessageHandler.DebugEntry();

            string error = string.Empty;
            aChipType = XapHelper.ChipTypes.UnknownChip;

            // MaxValue acts as the not-opened marker: success needs both a zero return code and a
            // handle that the open call has replaced.
            uint transStream = UInt32.MaxValue;

            if ((NativeMethods.pttrans_stream_open(ref transStream, aConnection) == 0) &&
                transStream != UInt32.MaxValue)
            {
                // The helper wraps the native object obtained from the open stream and is used
                // only to read the chip type.
                var helper = new XapHelper(NativeMethods.GetCXapHelperFromStream(transStream));
                aChipType = helper.ChipType;

                // Closed straight after the type is read and before the result is judged, so the
                // stream is released whether the chip is known or not.
                NativeMethods.pttrans_stream_close(transStream);

                if (aChipType == XapHelper.ChipTypes.UnknownChip)
                {
                    error = $"Chip type on connection \"{aConnection}\" is unknown (unsupported).";
                    MessageHandler.DebugBasic(error);
                }
            }
            else
            {
                error = $"There was an error communicating with the device ({aConnection}).";
                MessageHandler.DebugBasic(error);
            }

            MessageHandler.DebugExit(error);
            return error;
        }

        /// <summary>
        /// Treats the connected chip as compatible when it equals the database chip type, or when
        /// both types fall in the same one of three chip families. Because &amp;&amp; binds tighter
        /// than ||, each family test needs both types in that family. The connected type is the
        /// first argument and the database type the second.
        /// </summary>
        static bool ConnectedChipTypeMatches(XapHelper.ChipTypes aChipType, XapHelper.ChipTypes aDbChipType)
        {
            MessageHandler.DebugEntry();

            bool res = aDbChipType == aChipType ||
                ChipIsAurSto(aDbChipType) && ChipIsAurSto(aChipType) ||
                ChipIsAupStp(aDbChipType) && ChipIsAupStp(aChipType) ||
                ChipIsAriAr6Due(aDbChipType) && ChipIsAriAr6Due(aChipType);

            MessageHandler.DebugExit(res);
            return res;
        }

        /// <summary>
        /// Rebuilds the Load submenu each time it opens so its entries follow the current
        /// mChipType: Binary only when CanUseBinary allows, Text always, and Device only when
        /// CanConnectWith allows. Clearing first stops entries piling up across openings.
        /// </summary>
        private void menuItemFileLoad_DropDownOpening(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            // Delete all the current menu items...
            menuItemFileLoad.DropDownItems.Clear();

            if (CanUseBinary(mChipType))
            {
                ToolStripMenuItem menuItemFileLoadBinary = new ToolStripMenuItem();
                menuItemFileLoadBinary.Name = "menuItemFileLoadBinary";
                menuItemFileLoadBinary.Size = new System.Drawing.Size(152, 22);
                menuItemFileLoadBinary.Text = "Binary";
                menuItemFileLoadBinary.Click += new EventHandler(menuItemFileLoadBinary_Click);

                menuItemFileLoad.DropDownItems.Add(menuItemFileLoadBinary);
            }

            ToolStripMenuItem menuItemFileLoadText = new ToolStripMenuItem();
            menuItemFileLoadText.Name = "menuItemFileLoadText";
            menuItemFileLoadText.Size = new System.Drawing.Size(152, 22);
            menuItemFileLoadText.Text = "Text";
            menuItemFileLoadText.Click += new EventHandler(menuItemFileLoadText_Click);

            menuItemFileLoad.DropDownItems.Add(menuItemFileLoadText);

            if (CanConnectWith(mChipType))
            {
                ToolStripMenuItem menuItemFileLoadDevice = new ToolStripMenuItem();
                menuItemFileLoadDevice.Name = "menuItemFileLoadDevice";
                menuItemFileLoadDevice.Size = new System.Drawing.Size(152, 22);
                menuItemFileLoadDevice.Text = "Device";
                menuItemFileLoadDevice.Click += new EventHandler(menuItemFileLoadDevice_Click);

                menuItemFileLoad.DropDownItems.Add(menuItemFileLoadDevice);
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Replaces the keys with a blank set. Unlike the other loads, it unchecks
        /// menuItemViewShowOnlySet, and it records no source because there is none.
        /// </summary>
        private void menuItemFileLoadBlank_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (NoChangesToSave())
            {
                System.Windows.Forms.Cursor oldCursor = Cursor.Current;
                Cursor = Cursors.WaitCursor;

                menuItemViewShowOnlySet.Checked = false;

                LoadKeysFromBlank();

                mIsDirty = false;
                mLoadedFrom = KeyDataSource.DataSourceUnknown;
                OnFileLoaded();

                Cursor = oldCursor;
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Loads keys from a folder picked in a dialog seeded with the last binary input folder.
        /// The chosen folder is saved to the registry before loading, then kept as mBinFolderPath
        /// with mLoadedFrom set to DataSourceBinFolder. Cancelling the dialog leaves everything
        /// unchanged.
        /// </summary>
        private void menuItemFileLoadBinary_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (NoChangesToSave())
            {
                // Load the last folder used for binary input
                using (FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog())
                {
                    string inputPath = mRegistry.GetRegistry(STR_BinaryInputPath, null);

                    folderBrowserDialog.Description = "Select folder from which to load keys";
                    folderBrowserDialog.SelectedPath = inputPath;
                    folderBrowserDialog.ShowNewFolderButton = false;

                    if (folderBrowserDialog.ShowDialog(this) == System.Windows.Forms.DialogResult.OK)
                    {
                        inputPath = folderBrowserDialog.SelectedPath;

                        // Save the folder used for binary input for next time
                        mRegistry.SetRegistry(STR_BinaryInputPath, inputPath);


                        System.Windows.Forms.Cursor oldCursor = System.Windows.Forms.Cursor.Current;
                        Cursor = Cursors.WaitCursor;

                        menuItemViewShowOnlySet.Checked = true;

                        // No result from LoadKeysFromBinary is checked, so the state below is set
                        // after every load attempt.
                        LoadKeysFromBinary(inputPath);

                        mIsDirty = false;
                        mLoadedFrom = KeyDataSource.DataSourceBinFolder;
                        mBinFolderPath = inputPath;
                        OnFileLoaded();

                        Cursor = oldCursor;
                    }
                }
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Loads keys from a single text file chosen in an open-file dialog. The registry keeps the
        /// file's folder rather than the file itself, so picking C:\keys\board.htf stores C:\keys
        /// for the next dialog, while mHtfInputFile keeps the full path.
        /// </summary>
        private void menuItemFileLoadText_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (NoChangesToSave())
            {
                // Setup to pick up HTF file for download
                using (OpenFileDialog openFileDialog = new OpenFileDialog())
                {
                    string inputPath = mRegistry.GetRegistry(STR_TextInputPath, null);

                    // Load the last folder used for text input
                    openFileDialog.Title = "Select file from which to load keys";
                    openFileDialog.InitialDirectory = inputPath;
                    openFileDialog.Filter = STR_TextFileDialogFilter;
                    openFileDialog.FilterIndex = 0;

                    if (openFileDialog.ShowDialog(this) == System.Windows.Forms.DialogResult.OK)
                    {
                        inputPath = openFileDialog.FileName;

                        // Save the folder used for text input for next time
                        mRegistry.SetRegistry(STR_TextInputPath, Path.GetDirectoryName(inputPath));

                        System.Windows.Forms.Cursor oldCursor = System.Windows.Forms.Cursor.Current;
                        Cursor = Cursors.WaitCursor;

                        menuItemViewShowOnlySet.Checked = true;

                        LoadKeysFromText(openFileDialog.FileName);

                        mIsDirty = false;
                        mLoadedFrom = KeyDataSource.DataSourceHtfFile;
                        mHtfInputFile = openFileDialog.FileName;
                        OnFileLoaded();

                        Cursor = oldCursor;
                    }
                }
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Loads keys from a connected device. mTransportStr is cleared so the transport dialog is
        /// always shown at least once, and the loop repeats until an accepted dialog yields a
        /// non-blank transport string. A cancel or a failed chip check returns without loading and
        /// leaves the transport string cleared.
        /// </summary>
        private void menuItemFileLoadDevice_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (NoChangesToSave())
            {

                this.mTransportStr = null; // Put db object in desired state

                while (string.IsNullOrWhiteSpace(mTransportStr))
                {
                    if (ShowTransportDialog() != DialogResult.OK)
                    {
                        MessageHandler.DebugExit();
                        return;
                    }
                }

                // We now have the correct Transport: Proceed with the load...

                System.Windows.Forms.Cursor oldCursor = Cursor.Current;
                Cursor = Cursors.WaitCursor;

                menuItemViewShowOnlySet.Checked = true;

                // Unlike the file loads, the device load reports success. On failure the source is
                // recorded as unknown, but the dirty flag is still cleared and OnFileLoaded still
                // runs.
                if (LoadKeysFromDevice())
                {
                    mLoadedFrom = KeyDataSource.DataSourceDevice;
                }
                else
                {
                    mLoadedFrom = KeyDataSource.DataSourceUnknown;
                }

                mIsDirty = false;
                OnFileLoaded();

                Cursor = oldCursor;

            } // NoChangesToSave...

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Rebuilds the Save submenu each time it opens. Every entry is disabled when
        /// mFrameworkFacade.HasValue() is false, except Device Replace for chips where
        /// ChipIsCdaNotAmb is true. A Device Merge entry appears only for chips where ChipIsFht is
        /// true, and the Replace label names dev_cfg and PS for the two Cda groups.
        /// </summary>
        private void menuItemFileSave_DropDownOpening(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            // Delete all the current menu items...
            menuItemFileSave.DropDownItems.Clear();

            if (CanUseBinary(mChipType))
            {
                ToolStripMenuItem menuItemFileSaveBinary = new ToolStripMenuItem();
                menuItemFileSaveBinary.Name = "menuItemFileSaveBinary";
                menuItemFileSaveBinary.Size = new System.Drawing.Size(152, 22);
                menuItemFileSaveBinary.Text = "Binary";
                menuItemFileSaveBinary.Click += new EventHandler(menuItemFileSaveBinary_Click);
                menuItemFileSaveBinary.Enabled = mFrameworkFacade.HasValue();

                menuItemFileSave.DropDownItems.Add(menuItemFileSaveBinary);
            }

            ToolStripMenuItem menuItemFileSaveText = new ToolStripMenuItem();
            menuItemFileSaveText.Name = "menuItemFileSaveText";
            menuItemFileSaveText.Size = new System.Drawing.Size(152, 22);
            menuItemFileSaveText.Text = "Text";
            menuItemFileSaveText.Click += new EventHandler(menuItemFileSaveText_Click);
            menuItemFileSaveText.Enabled = mFrameworkFacade.HasValue();

            menuItemFileSave.DropDownItems.Add(menuItemFileSaveText);

            if (CanConnectWith(mChipType))
            {
                if (ChipIsFht(mChipType))
                {
                    ToolStripMenuItem menuItemFileSaveDeviceMerge = new ToolStripMenuItem();
                    menuItemFileSaveDeviceMerge.Name = "menuItemFileSaveDeviceMerge";
                    menuItemFileSaveDeviceMerge.Size = new System.Drawing.Size(152, 22);
                    menuItemFileSaveDeviceMerge.Text = "Device (Merge)";
                    menuItemFileSaveDeviceMerge.Click += new EventHandler(menuItemFileSaveDeviceMerge_Click);
                    menuItemFileSaveDeviceMerge.Enabled = mFrameworkFacade.HasValue();

                    menuItemFileSave.DropDownItems.Add(menuItemFileSaveDeviceMerge);
                }

                ToolStripMenuItem menuItemFileSaveDeviceReplace = new ToolStripMenuItem();
                menuItemFileSaveDeviceReplace.Name = "menuItemFileSaveDeviceReplace";
                menuItemFileSaveDeviceReplace.Size = new System.Drawing.Size(152, 22);
                if (ChipIsCdaNotAmb(mChipType) || ChipIsCda2(mChipType))
                {
                    menuItemFileSaveDeviceReplace.Text = "Device (Replace dev_cfg and PS)";
                }
                else
                {
                    menuItemFileSaveDeviceReplace.Text = "Device (Replace)";
                }
                menuItemFileSaveDeviceReplace.Click += new EventHandler(menuItemFileSaveDeviceReplace_Click);

                bool isSpi = ChipIsCdaNotAmb(mChipType);
                // Both operands are plain bools, so the non-short-circuit | gives the same result
                // as ||.
                menuItemFileSaveDeviceReplace.Enabled = mFrameworkFacade.HasValue() | isSpi;

                menuItemFileSave.DropDownItems.Add(menuItemFileSaveDeviceReplace);
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Saves keys as binary files into a chosen folder, once keyEditor1.ConfirmEditCompleted
        /// allows it. A non-empty target folder prompts the user: Yes deletes every file in it, No
        /// asks whether same-named files may be overwritten, and Cancel aborts. mIsDirty is cleared
        /// only when SaveKeysToBinary reports success.
        /// </summary>
        private void menuItemFileSaveBinary_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (keyEditor1.ConfirmEditCompleted())
            {
                // Now do the save...
                using (System.Windows.Forms.FolderBrowserDialog folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog())
                {
                    // Load the last folder used for binary output
                    string outputPath = mRegistry.GetRegistry(STR_BinaryOutputPath, null);

                    folderBrowserDialog.Description = "Select the folder in which to save the keys (binary)";
                    folderBrowserDialog.SelectedPath = outputPath;

                    if (folderBrowserDialog.ShowDialog(this) == System.Windows.Forms.DialogResult.OK)
                    {
                        // Stays true for an empty folder, so an empty target is written to without
                        // any prompt.
                        bool containsAllFiles = true;

                        // The folder is remembered in the registry even if the save is later
                        // abandoned at the prompts or fails.
                        outputPath = folderBrowserDialog.SelectedPath;
                        // Save the folder used for binary output for next time
                        mRegistry.SetRegistry(STR_BinaryOutputPath, outputPath);

                        DirectoryInfo outputDI = new DirectoryInfo(outputPath);
                        // GetFiles lists only the files directly in the folder; subfolders are
                        // neither counted nor deleted.
                        FileInfo[] files = outputDI.GetFiles();

                        if (files.Length > 0)
                        {
                            string deleteQuestionString = String.Format(System.Globalization.CultureInfo.CurrentUICulture, "Folder '{0}' contains some existing files.\nWould you like to delete them all now?", outputPath);

                            string overwriteQuestionString = String.Format(System.Globalization.CultureInfo.CurrentUICulture, "Proceeding with the save to folder '{0}' will overwrite any existing files that have the same name.\n\nDo you want to save here anyway?", outputPath);

                            {
                                DialogResult userResult = MessageBox.Show(deleteQuestionString, AssemblyInfo.Title(),
                                    MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2);

                                if (userResult == DialogResult.Yes)
                                {
                                    foreach (FileInfo file in files)
                                    {
                                        // Attributes are reset to Normal first because
                                        // FileInfo.Delete refuses read-only files.
                                        file.Attributes = System.IO.FileAttributes.Normal;
                                        file.Delete();
                                    }

                                    containsAllFiles = true;
                                }
                                else if (userResult == DialogResult.No)
                                {
                                    userResult = MessageBox.Show(overwriteQuestionString, AssemblyInfo.Title(),
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2);

                                    // Answering No to the overwrite question abandons the save.
                                    containsAllFiles = userResult == DialogResult.Yes ? true : false;
                                }
                                else // userResult == DialogResult.Cancel
                                {
                                    containsAllFiles = false;
                                }
                            }
                        }

                        if (containsAllFiles)
                        {
                            // Do the actual saving of keys...
                            System.Windows.Forms.Cursor oldCursor = Cursor.Current;
                            Cursor = Cursors.WaitCursor;

                            // Only a successful save clears the dirty flag; mLoadedFrom is left
                            // unchanged, so the key set keeps its original recorded source.
                            if (SaveKeysToBinary(mChip, outputPath))
                            {
                                mIsDirty = false;
                                RefreshStatusBar();
                            }

                            Cursor = oldCursor;

                        } // containsAllFiles
                    }
                }
            }

            MessageHandler.DebugExit();
        }

        #endregion
    }
}
