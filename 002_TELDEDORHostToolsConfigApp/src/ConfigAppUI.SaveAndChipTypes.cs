/*
 * Handles the File menu commands that write the edited key configuration to a text file or to a
 * connected chip (merging or replacing), create a key store on a chip, and exit. It also holds
 * static chip-type predicates and builds the column-driven View, Sort and Filter menus. Save and
 * create commands first call keyEditor1.ConfirmEditCompleted, then gather settings through modal
 * dialogs that are re-shown until their values pass a validator. They show a wait cursor during
 * the operation and clear mIsDirty only when it succeeds. mLoadedFrom records where the workspace
 * came from and decides whether warnings and transport prompts appear. The menu code keeps three
 * item arrays indexed by tree column, each item tagged with its ColumnHeader, so click handlers
 * can map an item back to its column and sibling items.
 */
using System;
using System.Resources;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Reflection;
using System.Globalization;
using System.Linq;

using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.HostTools.Common.Util;
using TELDEDOR.HostTools.Common.Dialogs;
using TELDEDOR.HostTools.Common.XapHelperClr;
using TELDEDOR.HostTools.Common.Transport;
using TELDEDOR.HostTools.ConfigApp.Controls;
using DevComponents.AdvTree;

namespace TELDEDOR.HostTools.ConfigApp
{
    public partial class ConfigAppUI : Form
    {
        /// <summary>
        /// Records the origin of the current workspace in mLoadedFrom. Only DataSourceDevice and
        /// DataSourceUnknown are assigned in this code, and comparisons with DataSourceDevice
        /// decide whether saving or creating a store warns the user and asks for a transport.
        /// </summary>
        enum KeyDataSource
        {
            DataSourceUnknown,
            DataSourceDevice,
            DataSourceHtfFile,
            DataSourceBinFolder,
            DataSourceText
        }

        #region File Menu Events

        /// <summary>
        /// Writes the workspace to a text file chosen by the user, and does nothing if
        /// ConfirmEditCompleted returns false. The dialog starts in the directory remembered under
        /// STR_TextOutputPath, unless an HTF file was loaded; then it proposes that file's folder,
        /// base name and extension instead.
        /// </summary>
        private void menuItemFileSaveText_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (keyEditor1.ConfirmEditCompleted())
            {
                using (System.Windows.Forms.SaveFileDialog fdlg = new System.Windows.Forms.SaveFileDialog())
                {
                    string savepath = mRegistry.GetRegistry(STR_TextOutputPath, null);

                    if (!string.IsNullOrEmpty(mHtfInputFile))
                    {
                        savepath = Path.GetDirectoryName(mHtfInputFile);
                        fdlg.FileName = Path.GetFileNameWithoutExtension(mHtfInputFile);
                        fdlg.DefaultExt = Path.GetExtension(mHtfInputFile);
                    }

                    fdlg.Title = "Select the file in which to save the keys";
                    fdlg.InitialDirectory = savepath;
                    fdlg.Filter = STR_TextFileDialogFilter;
                    fdlg.FilterIndex = 0;

                    if (fdlg.ShowDialog(this) == DialogResult.OK)
                    {
                        savepath = fdlg.FileName;
                        // The chosen folder is remembered before the save runs, so it is stored
                        // even when SaveKeysToText fails.
                        mRegistry.SetRegistry(STR_TextOutputPath, Path.GetDirectoryName(savepath));

                        Cursor savedCursor = Cursor.Current;
                        this.Cursor = Cursors.WaitCursor;

                        // The dirty flag is cleared and the status bar refreshed only when
                        // SaveKeysToText reports success; a failure leaves the workspace marked as
                        // edited.
                        if (SaveKeysToText(mChip, savepath))
                        {
                            mIsDirty = false;
                            RefreshStatusBar();
                        }

                        this.Cursor = savedCursor;

                    }
                }
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Both device save commands share FileSaveDeviceWithMerge: this one passes true so the
        /// workspace merges with what the chip holds, while the Replace command passes false.
        /// </summary>
        private void menuItemFileSaveDeviceMerge_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (keyEditor1.ConfirmEditCompleted())
            {
                FileSaveDeviceWithMerge(true);
            }

            MessageHandler.DebugExit();
        }

        private void menuItemFileSaveDeviceReplace_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (keyEditor1.ConfirmEditCompleted())
            {
                FileSaveDeviceWithMerge(false);
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Writes the workspace to the chip after up to three gates: a Yes/No warning when the data
        /// did not come from a device, a mandatory transport choice, and, for Amb chips, the EEPROM
        /// settings dialog. Cancelling any gate returns without touching the chip or the dirty
        /// flag.
        /// </summary>
        private void FileSaveDeviceWithMerge(bool isMerging)
        {
            MessageHandler.DebugEntry();

            bool doIt = false;
            if (mLoadedFrom != KeyDataSource.DataSourceDevice)
            {
                // data was not loaded from device
                string msg = "This configuration data was not originally loaded from a chip, but will overwrite the contents of the chip." + "\n\nContinue?";

                // The message depends on the mode: merge warns of merging, replace warns of
                // overwriting, and replace with no loaded data (HasValue false) warns that the
                // chip will receive an empty configuration.
                if (isMerging)
                {
                    msg = "This configuration data was not originally loaded from a chip, but will merge with the contents of the chip." + "\n\nContinue?";
                }
                else
                {
                    if (!mFrameworkFacade.HasValue())
                    {
                        msg = "No configuration data loaded." + "\nThis will overwrite the contents of the chip with an empty configuration.\n\n" + "Continue?";
                    }
                }

                // Button2 makes No the default, so pressing Enter declines the write.
                doIt = ((MessageBox.Show(msg, AssemblyInfo.Title(), MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) == DialogResult.Yes));
            }
            else
            {
                doIt = true;
            }

            if (doIt)
            {
                // Clearing mTransportStr means a transport chosen earlier is not reused. The loop
                // ends only once mTransportStr is non-blank again after an OK from
                // ShowTransportDialog, or returns when that dialog is cancelled.
                mTransportStr = null;

                while (string.IsNullOrWhiteSpace(mTransportStr))
                {
                    // Force the user to choose
                    if (ShowTransportDialog(true) != DialogResult.OK)
                    {
                        // cancelled
                        MessageHandler.DebugExit();
                        return;
                    }
                }

                // Amb chips also need accepted EEPROM size exponent and I2C mask values before the
                // write; cancelling that dialog aborts the save.
                if (ChipIsAmb(mChipType) && (ShowEepromSettingsDialog() != DialogResult.OK))
                {
                    MessageHandler.DebugExit();
                    return;
                }

                Cursor savedCursor = Cursor.Current;
                this.Cursor = Cursors.WaitCursor;

                if (SaveKeysToDevice(isMerging))
                {
                    mIsDirty = false;
                    RefreshStatusBar();
                }

                this.Cursor = savedCursor;
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Creates a key store on the chip, then reloads the workspace from the device. With
        /// unsaved edits, or with data not loaded from a device, the user is asked whether to
        /// discard workspace values. Answering Yes sets doItAnswer to false, which is passed to
        /// LoadFromDeviceUenergy. When the data came from a device and is clean, no question is
        /// asked and doItAnswer stays true.
        /// </summary>
        private void menuItemFileCreateStore_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            if (keyEditor1.ConfirmEditCompleted())
            {
                bool doItAnswer = true;
                if (mIsDirty)
                {
                    if (System.Windows.Forms.MessageBox.Show("Any store and key values currently present in the device will be merged with the Workspace values during this process. \n\n" + "Would you like to discard any existing Workspace values?", "Workspace contains unsaved user edits", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button2) == DialogResult.Yes)
                    {
                        doItAnswer = false;
                    }
                }
                else if (mLoadedFrom != KeyDataSource.DataSourceDevice)
                {
                    if (System.Windows.Forms.MessageBox.Show("Any store and key values present in the device will be merged with the Workspace values during this process. \n\n" + "Would you like to discard any existing Workspace values?", "Workspace may not exactly match device", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button2) == DialogResult.Yes)
                    {
                        doItAnswer = false;
                    }
                }

                /* Defaults to use for the dialog */
                TELDEDOR.Hyd.ConfigurationTools.DeviceNvsTypes location = TELDEDOR.Hyd.ConfigurationTools.DeviceNvsTypes.DeviceNvsFs;
                // Dialog defaults are the file-system location, store id 0x1001 (4097) and 0x2000
                // bytes (8192), which lies inside the 14..67104768 range that
                // StoreParamsHaveErrors accepts.
                int storeid = 0x1001;
                int size = 0x2000;  /* 8KB */
                int app_id = 0;
                bool store_paired = false;

                DialogResult result = ShowCreateStoreDialog(ref location, ref storeid, ref size, ref app_id, ref store_paired);

                if (result == DialogResult.OK)
                {
                    // A workspace loaded from a device already has a connection in
                    // ConnectionAsStr. Otherwise the transport dialog must also return OK, or the
                    // store is not created.
                    if (mLoadedFrom != KeyDataSource.DataSourceDevice)
                    {
                        /* Transport not set */
                        result = ShowTransportDialog(false);
                    }
                }

                if (result == DialogResult.OK)
                {
                    Cursor savedCursor = Cursor.Current;
                    this.Cursor = Cursors.WaitCursor;

                    // CreateKeyStore receives the connection from ConnectionAsStr plus the values
                    // from the dialog; its boolean result alone decides which branch below runs.
                    bool storeCreated = mFrameworkFacade.CreateKeyStore(ConnectionAsStr, location, storeid, size, app_id, store_paired);

                    // mLoadedFrom is reset before the outcome is known, so any failure below
                    // leaves the source Unknown and later saves will warn. It becomes
                    // DataSourceDevice only after a successful reload.
                    mLoadedFrom = KeyDataSource.DataSourceUnknown;

                    if (storeCreated)
                    {
                        MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Created store ({0}) using: [{1}]", storeid, ConnectionAsStr);

                        if (mFrameworkFacade.LoadFromDeviceUenergy(ConnectionAsStr, doItAnswer))
                        {
                            mLoadedFrom = KeyDataSource.DataSourceDevice;
                            // The dirty flag is cleared only when the user chose to discard
                            // workspace values; otherwise, as the prompt told them, their
                            // workspace values are merged in and stay marked as edited.
                            if (!doItAnswer)
                            {
                                mIsDirty = false;
                            }
                            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Loaded system:{0} using {1}", mChip.SystemVersionLabel, ConnectionAsStr);
                            OnFileLoaded();
                        }
                        else
                        {
                            // On load failure the last framework error is shown with this method's
                            // name, and the same message is logged.
                            string loadFailure = string.Format(CultureInfo.InvariantCulture, "Failed to load system:{0} using {1}", mChip.SystemVersionLabel, ConnectionAsStr);
                            NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, loadFailure);
                            MessageHandler.DebugBasic(loadFailure);
                        }
                    }
                    else
                    {
                        string createFailure = string.Format(CultureInfo.InvariantCulture, "Failure creating store({0}) using: {1}", storeid, ConnectionAsStr);
                        NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, createFailure);
                        MessageHandler.DebugBasic(createFailure);
                    }

                    this.Cursor = savedCursor;
                }

                // Layers and the layer filter are refreshed whether the store was created,
                // creation failed, or a dialog was cancelled.
                LoadLayers();
                layerFilter1.SelectedLayers = PopulatedLayers(advTreeKeys.SelectedNode);
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Shows CreateStoreDialog seeded from the ref values and re-shows it while the user
        /// presses OK with values that StoreParamsHaveErrors rejects, so OK is returned only with
        /// accepted values. The ref arguments are overwritten on each OK. After a rejected entry
        /// followed by Cancel they hold the rejected values, so callers read them only on OK.
        /// </summary>
        private DialogResult ShowCreateStoreDialog(ref TELDEDOR.Hyd.ConfigurationTools.DeviceNvsTypes aLocation, ref int aStoreId, ref int aStoreSizeInBytes, ref int aApplicationId, ref bool aPaired)
        {
            MessageHandler.DebugEntry();

            DialogResult result = DialogResult.Cancel;

            // The dialog is told whether to offer paired stores by ChipSupportsPairedStores, which
            // is true only for Fht chips other than the one excluded ROM name.
            using (CreateStoreDialog dlg = new CreateStoreDialog(ChipSupportsPairedStores()))
            {
                /* Current Default values for store configuration */
                dlg.StoreLocation = aLocation;
                dlg.StoreId = aStoreId;
                dlg.StoreSizeInBytes = aStoreSizeInBytes;
                dlg.LinkedApplicationId = aApplicationId;
                dlg.PairedStore = aPaired;

                do
                {
                    result = dlg.ShowDialog();

                    if (result == DialogResult.OK)
                    {
                        aLocation = dlg.StoreLocation;
                        aStoreId = dlg.StoreId;
                        aStoreSizeInBytes = dlg.StoreSizeInBytes;
                        aApplicationId = dlg.LinkedApplicationId;
                        aPaired = dlg.PairedStore;
                    }
                }
                while (result == DialogResult.OK && StoreParamsHaveErrors(aLocation, aStoreId, aStoreSizeInBytes, aApplicationId, aPaired));
            }

            MessageHandler.DebugExit(result);

            return result;
        }

        /// <summary>
        /// Returns true and shows one error box for the first failing check, in this order:
        /// location must be Sqifi, Mm or Fs; store id must not be negative; size must be
        /// 14..67104768 bytes inclusive; linked application id must not be negative. For example, a
        /// size of 10 reports the range and makes the dialog reappear, while 0x2000 passes. aPaired
        /// is not checked.
        /// </summary>
        private bool StoreParamsHaveErrors(TELDEDOR.Hyd.ConfigurationTools.DeviceNvsTypes aLocation, int aStoreId, int aStoreSizeInBytes, int aApplicationId, bool aPaired)
        {
            MessageHandler.DebugEntry();

            bool hasErrors = true;
            bool locationIsValid = true;

            switch (aLocation)
            {
                case TELDEDOR.Hyd.ConfigurationTools.DeviceNvsTypes.DeviceNvsSqifi:
                case TELDEDOR.Hyd.ConfigurationTools.DeviceNvsTypes.DeviceNvsMm:
                case TELDEDOR.Hyd.ConfigurationTools.DeviceNvsTypes.DeviceNvsFs:
                    break;
                default:
                {
                    MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Invalid store location {0}", aLocation), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                    locationIsValid = false;
                    break;
                }
            }

            if (locationIsValid)
            {
                if (aStoreId < 0)
                {
                    MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Invalid store Id {0} [must be bigger than {1}]", aStoreId, 0), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                }
                else if (aStoreSizeInBytes < 14 || aStoreSizeInBytes > 67104768)
                {
                    MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Invalid store size {0} bytes [range {1}..{2}]", aStoreSizeInBytes, 14, 67104768), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                }
                else if (aApplicationId < 0)
                {
                    MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Invalid store linked application Id {0} [must be bigger than {1}]", aApplicationId, 0), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                }
                else
                {
                    hasErrors = false;
                }
            }

            MessageHandler.DebugExit(hasErrors);

            return hasErrors;
        }

        /// <summary>
        /// Edits the EEPROM size exponent and I2C mask, starting from the current HydEepromSizeExp
        /// and HydEepromI2cMask. The dialog is re-shown until OK comes with accepted values or the
        /// user cancels. Edits go to local copies, so the properties change only on a final OK; a
        /// cancel after a rejected entry leaves them as they were.
        /// </summary>
        private DialogResult ShowEepromSettingsDialog()
        {
            MessageHandler.DebugEntry();

            int sizeExp = HydEepromSizeExp;
            int i2cMask = HydEepromI2cMask;

            DialogResult result = DialogResult.Cancel;

            using (EepromSettingsDialog dlg = new EepromSettingsDialog())
            {
                // The chip name is prefixed to the dialog's own caption so the window shows which
                // chip the settings apply to.
                dlg.Text = mChip.Name + " - " + dlg.Text;
                dlg.HydEepromSizeExp = sizeExp;
                dlg.HydEepromI2cMask = i2cMask;

                do
                {
                    result = dlg.ShowDialog();

                    if (result == DialogResult.OK)
                    {
                        sizeExp = dlg.HydEepromSizeExp;
                        i2cMask = dlg.HydEepromI2cMask;
                    }
                }
                while (result == DialogResult.OK && EepromSettingsHaveErrors(sizeExp, i2cMask));

                if (result == DialogResult.OK)
                {
                    HydEepromSizeExp = sizeExp;
                    HydEepromI2cMask = i2cMask;
                }
            }

            MessageHandler.DebugExit(result);

            return result;
        }

        /// <summary>
        /// Accepts an exponent of 0..15 and a mask of 0..31, both inclusive. The exponent is
        /// checked first, so when both are out of range only the exponent error is shown. For
        /// example, (16, 3) fails and (15, 31) passes.
        /// </summary>
        private bool EepromSettingsHaveErrors(int aHydEepromSizeExp, int aHydEepromI2cMask)
        {
            MessageHandler.DebugEntry();

            bool hasErrors = true;

            if (aHydEepromSizeExp < 0 || aHydEepromSizeExp > 15)
            {
                MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Invalid EEPROM Size Exponent {0} [range {1}..{2}]", aHydEepromSizeExp, 0, 15), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
            }
            else if (aHydEepromI2cMask < 0 || aHydEepromI2cMask > 31)
            {
                MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Invalid EEPROM I2C Mask {0} [range {1}..{2}]", aHydEepromI2cMask, 0, 31), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
            }
            else
            {
                hasErrors = false;
            }

            MessageHandler.DebugExit(hasErrors);

            return hasErrors;
        }

        /// <summary>
        /// Closes only when NoChangesToSave returns true. mIsDirty is cleared and the status bar
        /// refreshed first, so the closing form no longer reports pending edits.
        /// </summary>
        private void menuItemFileExit_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            if (NoChangesToSave())
            {
                mIsDirty = false;
                RefreshStatusBar();
                Close();
            }
            MessageHandler.DebugExit();
        }

        #endregion File Menu Events

        #region Global Utility Functions

        /// <summary>
        /// True for the Fht and Amb types and for every type accepted by ChipIsCdaNotAmb or
        /// ChipIsCda2. Any other type, such as the one ChipIsAtl matches, returns false.
        /// </summary>
        private static bool CanConnectWith(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = false;

            if (ChipIsFht(chipType) || ChipIsAmb(chipType) || ChipIsCdaNotAmb(chipType) || ChipIsCda2(chipType))
            {
                result = true;
            }

            MessageHandler.DebugExit(result);

            return result;
        }

        /// <summary>
        /// Binary use is refused only for the Fht type; every other type returns true.
        /// </summary>
        private static bool CanUseBinary(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = true;

            if (ChipIsFht(chipType))
            {
                result = false;
            }

            MessageHandler.DebugExit(result);

            return result;
        }

        /// <summary>
        /// The raw id is cast to ChipVersions and handed to XapHelper, whose ChipType property
        /// performs the actual mapping to a chip type.
        /// </summary>
        private static XapHelper.ChipTypes ChipIdToType(System.UInt16 chipId)
        {
            MessageHandler.DebugEntry();

            XapHelper helper = new XapHelper((XapHelper.ChipVersions)chipId);
            XapHelper.ChipTypes chipType = helper.ChipType;

            MessageHandler.DebugExit(chipType);

            return chipType;
        }

        private static bool ChipIsFht(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool isChipFht = (chipType == XapHelper.ChipTypes.ChipFehrahalt);

            MessageHandler.DebugExit(isChipFht);

            return isChipFht;
        }

        /// <summary>
        /// Paired stores are offered only for an Fht chip whose RomName differs from the single
        /// excluded value. It reads the instance fields mChipType and mChip, which is why it is not
        /// static like the other predicates.
        /// </summary>
        private bool ChipSupportsPairedStores()
        {
            MessageHandler.DebugEntry();

            bool result = (ChipIsFht(mChipType) && (mChip.RomName != "A05"));
            MessageHandler.DebugExit(result);

            return result;
        }

        private static bool ChipIsAmb(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = (chipType == XapHelper.ChipTypes.ChipAmber);

            MessageHandler.DebugExit(result);

            return result;
        }

        private static bool ChipIsCrs(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = (chipType == XapHelper.ChipTypes.ChipCrescendo);

            MessageHandler.DebugExit(result);

            return result;
        }

        /// <summary>
        /// Matches both AuraStore types; ChipIsAupStp below likewise covers both AuraStp types.
        /// </summary>
        private static bool ChipIsAurSto(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = ((chipType == XapHelper.ChipTypes.ChipAuraStore) || (chipType == XapHelper.ChipTypes.ChipAuraStoreEco));

            MessageHandler.DebugExit(result);

            return result;
        }

        private static bool ChipIsAupStp(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = ((chipType == XapHelper.ChipTypes.ChipAuraStp) || (chipType == XapHelper.ChipTypes.ChipAuraStpUpd));

            MessageHandler.DebugExit(result);

            return result;
        }

        private static bool ChipIsMor(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = (chipType == XapHelper.ChipTypes.ChipMorph);

            MessageHandler.DebugExit(result);

            return result;
        }

        /// <summary>
        /// Groups the three AriesAr6 variants; ChipIsCda2 builds on this group.
        /// </summary>
        private static bool ChipIsAriAr6Due(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = ((chipType == XapHelper.ChipTypes.ChipAriesAr6) || (chipType == XapHelper.ChipTypes.ChipAriesAr6ClEco) || (chipType == XapHelper.ChipTypes.ChipAriesAr6ThinTune));

            MessageHandler.DebugExit(result);

            return result;
        }

        /// <summary>
        /// True for any of the three AriesAr6 variants or for ChipCorvette.
        /// </summary>
        private static bool ChipIsCda2(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = (ChipIsAriAr6Due(chipType) || (chipType == XapHelper.ChipTypes.ChipCorvette));

            MessageHandler.DebugExit(result);

            return result;
        }

        /// <summary>
        /// Accepts Crescendo, both AuraStore types, both AuraStp types, Morph and plain ChipAries.
        /// The AriesAr6 variants are not listed here but in ChipIsCda2, and any other type,
        /// ChipAmber included, returns false.
        /// </summary>
        private static bool ChipIsCdaNotAmb(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result;
            switch (chipType)
            {
                case XapHelper.ChipTypes.ChipCrescendo:
                case XapHelper.ChipTypes.ChipAuraStore:
                case XapHelper.ChipTypes.ChipAuraStoreEco:
                case XapHelper.ChipTypes.ChipAuraStp:
                case XapHelper.ChipTypes.ChipAuraStpUpd:
                case XapHelper.ChipTypes.ChipMorph:
                case XapHelper.ChipTypes.ChipAries:
                    result = true;
                    break;
                default:
                    result = false;
                    break;
            }

            MessageHandler.DebugExit(result);

            return result;
        }

        private static bool ChipIsAtl(XapHelper.ChipTypes chipType)
        {
            MessageHandler.DebugEntry();

            bool result = (chipType == XapHelper.ChipTypes.ChipAtlas);

            MessageHandler.DebugExit(result);

            return result;
        }
        #endregion Global Utility Functions

        #region Menu Construction

        /// <summary>
        /// Rebuilds the View menu and the filter drop-down from advTree's columns. For each column
        /// it creates a View item (checkable, mirroring column visibility), a Sort item, and a
        /// Filter item (checkable, initially checked), all tagged with the ColumnHeader. The arrays
        /// are indexed by column position, so index i in each array refers to column i. The wait
        /// cursor is restored in finally even if building fails.
        /// </summary>
        private void InitDynamicMenus(DevComponents.AdvTree.AdvTree advTree, int initialSortColumnIndex, eSortDirection initialSortOrder)
        {
            MessageHandler.DebugEntry();
            Cursor savedCursor = Cursor.Current;
            try
            {
                this.Cursor = Cursors.WaitCursor;

                // build the menus and make sure they reflect the current column settings

                DevComponents.AdvTree.ColumnHeaderCollection headers = advTree.Columns;

                mMenuItemsView = new System.Windows.Forms.ToolStripMenuItem[headers.Count];
                mMenuItemsSort = new System.Windows.Forms.ToolStripMenuItem[headers.Count];
                mMenuItemsFilter = new System.Windows.Forms.ToolStripMenuItem[headers.Count];
                int iHeader;
                System.Windows.Forms.ToolStripMenuItem item;
                string headerText;
                for (iHeader = 0; iHeader < headers.Count; iHeader++)
                {
                    headerText = headers[iHeader].Text;
                    // menuItemViewXxxx
                    item = new System.Windows.Forms.ToolStripMenuItem(string.Format(CultureInfo.InvariantCulture, Properties.Resources.ViewX0, headerText), null, new System.EventHandler(menuItemViewXxxx_Click));
                    item.ToolTipText = string.Format(CultureInfo.InvariantCulture, Properties.Resources.ShowsTheX0InTheTable, headerText);
                    item.Tag = headers[iHeader];
                    item.CheckOnClick = true;
                    item.Checked = headers[iHeader].Visible;
                    mMenuItemsView[iHeader] = item;

                    // menuItemSortByXxxx
                    item = new System.Windows.Forms.ToolStripMenuItem(string.Format(CultureInfo.InvariantCulture, Properties.Resources.SortByX0, headerText), null, new System.EventHandler(menuItemSortByXxxx_Click));
                    item.ToolTipText = string.Format(CultureInfo.InvariantCulture, Properties.Resources.SortsTheTableByTheX0, headerText);
                    item.Tag = headers[iHeader];
                    mMenuItemsSort[iHeader] = item;

                    // menuItemFilterOnXxxx
                    item = new System.Windows.Forms.ToolStripMenuItem(string.Format(CultureInfo.InvariantCulture, Properties.Resources.IncludeX0InFilter, headerText), null, new System.EventHandler(menuItemFilterOnXxxx_Click));
                    item.ToolTipText = string.Format(CultureInfo.InvariantCulture, Properties.Resources.IncludesTheX0InTheFilter, headerText);
                    item.Tag = headers[iHeader];
                    item.CheckOnClick = true;
                    item.Checked = true;
                    mMenuItemsFilter[iHeader] = item;
                }

                menuItemView.DropDownItems.Clear();
                menuItemView.DropDownItems.AddRange(mMenuItemsView);
                menuItemView.DropDownItems.Add(new System.Windows.Forms.ToolStripSeparator());
                menuItemView.DropDownItems.AddRange(mMenuItemsSort);
                // Only the key tree gets the show-only-set, internal-keys and raw-edit items,
                // placed after a second separator.
                if (advTree == advTreeKeys)
                {
                    menuItemView.DropDownItems.Add(new System.Windows.Forms.ToolStripSeparator());
                    menuItemView.DropDownItems.Add(menuItemViewShowOnlySet);
                    menuItemView.DropDownItems.Add(menuItemViewShowInternalKeys);
                    menuItemView.DropDownItems.Add(menuItemViewRawEditMode);
                }

                menuItemView.Enabled = true;

                toolStripDropDownButtonFilterMode.DropDownItems.Clear();
                toolStripDropDownButtonFilterMode.DropDownItems.AddRange(mMenuItemsFilter);

                // Clearing every column's direction hides all header sort icons before the initial
                // sort is applied.
                for (int i = 0; i < advTree.Columns.Count; i++)
                {
                    advTree.Columns[i].SortDirection = eSortDirection.None;// don't show sort icon in the column header
                }

                // The initial column is primed with the reverse of initialSortOrder, then its Sort
                // item is clicked, so the applied order follows from how menuItemSortByXxxx_Click
                // treats the stored direction; for example, Ascending primes Descending.
                // initialSortColumnIndex must be valid for both the column collection and
                // mMenuItemsSort.
                advTree.Columns[initialSortColumnIndex].SortDirection = (initialSortOrder == eSortDirection.Ascending ? eSortDirection.Descending : eSortDirection.Ascending);
                mMenuItemsSort[initialSortColumnIndex].PerformClick();
            }
            finally
            {
                this.Cursor = savedCursor;
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Counts visible columns through the checked View items. When only one remains, its item
        /// is disabled so the last column cannot be hidden; otherwise every View item is enabled.
        /// With one column visible, the unchecked items keep whatever Enabled state they already
        /// had.
        /// </summary>
        private void menuItemView_DropDownOpening(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            // Build the sub menus
            int shownColumnCount = 0;
            foreach (System.Windows.Forms.ToolStripMenuItem item in mMenuItemsView)
            {
                if (item.Checked)
                {
                    shownColumnCount++;
                }
            }

            foreach (System.Windows.Forms.ToolStripMenuItem item in mMenuItemsView)
            {
                if (shownColumnCount == 1)
                {
                    if (item.Checked)
                    {
                        item.Enabled = false;
                    }
                }
                else
                {
                    item.Enabled = true;
                }
            }

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Runs after CheckOnClick has toggled a View item. The item's Checked state becomes the
        /// column's visibility and is passed to set_UncheckIfDisabled for the matching Sort and
        /// Filter items, found through the column index. Only ArgumentException is caught, logged
        /// and shown in a message box; other exceptions propagate.
        /// </summary>
        private void menuItemViewXxxx_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();

            System.Windows.Forms.ToolStripMenuItem menuItem = sender as System.Windows.Forms.ToolStripMenuItem;

            try
            {
                DevComponents.AdvTree.ColumnHeader header = menuItem.Tag as DevComponents.AdvTree.ColumnHeader;

                bool show = menuItem.Checked;
                header.Visible = show;

                int columnIndex = ColumnIndexFromColumnHeader(header);

                set_UncheckIfDisabled(mMenuItemsSort[columnIndex], show);
                set_UncheckIfDisabled(mMenuItemsFilter[columnIndex], show);

                // add to filter, when being made visible
                if (show && !mMenuItemsFilter[columnIndex].Checked)
                {
                    // Showing a column puts it back in the filter. PerformClick on a CheckOnClick
                    // item toggles it to checked and runs menuItemFilterOnXxxx_Click, so the
                    // filter handler sees the change just as it would a user click.
                    mMenuItemsFilter[columnIndex].PerformClick();
                }
            }
            catch (ArgumentException ex)
            {
                MessageHandler.DebugBasic("Exception", ex);
                System.Windows.Forms.MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Exception occurred in {0}\r{1}", MethodBase.GetCurrentMethod().Name, ex.Message), AssemblyInfo.Title(), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error, System.Windows.Forms.MessageBoxDefaultButton.Button1);
            }

            MessageHandler.DebugExit();
        }

        #endregion Menu Construction

    }
}
