using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Forms;

namespace TELDEDOR.HostTools.NvsApp
{
    /// <summary>
    /// A dialog box that allows the user to specify advanced NVS options, such
    /// as flash PIO numbers, NVS E2 PIO numbers, and the device ID to be used.
    /// When the dialog box has been used to specify options, the results can be
    /// retrieved from the dialog box and used to modify the NVS.
    /// In addition, region exclusion options are retained for future NvsApp
    /// invocations by storing them in the registry.
    /// </summary>
    public partial class NvsOptionsDialog : Form
    {
        private const string ADVANCED_OPTIONS_REG_KEY_NAME     = "Advanced Options";
        private const string EXCLUDE_REGION_REG_KEY_NAME_PREFIX = "ExcludeRegion";
        private const string EXCLUDE_REGION_ENABLE_REG_VALUE_NAME = "Enable";
        private const string EXCLUDE_REGION_NAME_REG_VALUE_NAME = "Name";
        private const string EXCLUDE_REGION_START_REG_VALUE_NAME = "Start";
        private const string EXCLUDE_REGION_NUM_OCTETS_REG_VALUE_NAME = "NumOctets";
        private const int EXCLUDE_COLUMN_INDEX_NAME = 1;
        private const int EXCLUDE_COLUMN_INDEX_START_ADDRESS = 2;
        private const int EXCLUDE_COLUMN_INDEX_NUM_OCTETS = 3;

        private const string DEFAULT_EXCLUDE_REGION_NAME = "NA";
        private const uint DEFAULT_EXCLUDE_REGION_START = 0x00000000;
        private const uint DEFAULT_EXCLUDE_REGION_NUM_OCTETS = 0x1000;
        private const string DEFAULT_NV_EXCLUDE_REGION_NAME = "NV";
        /// <summary>
        /// The default NV region spans 0x00FB4000 to 0x00FCD000 (0x00FB4000 + 0x00019000), well
        /// under the 0x80000000 end limit.
        /// </summary>
        private const uint DEFAULT_NV_EXCLUDE_REGION_START = 0x00FB4000;
        private const uint DEFAULT_NV_EXCLUDE_REGION_NUM_OCTETS = 0x00019000;

        private const int NUM_EXCLUDE_REGIONS = 4;

        private readonly string mRegistryKey;

        private bool mApplyFlashPios;
        private bool mApplyE2Pios;
        private bool mApplyDeviceId;
        private Int16 mFlashPioMiso;
        private Int16 mFlashPioClock;
        private Int16 mE2PioWp;
        private Int16 mE2PioScl;
        private Int16 mE2PioSda;
        private Int16 mDeviceSubsystem;
        private Int16 mDeviceChipSelect;
        private bool mNoCheckBeforeBurn;
        private bool mNoVerifyAfterBurn;

        public bool ApplyFlashPios { get { return mApplyFlashPios; } }
        public bool ApplyE2Pios { get { return mApplyE2Pios; } }
        public bool ApplyDeviceId { get { return mApplyDeviceId; } }
        public Int16 FlashPioMiso { get { return mFlashPioMiso; } }
        public Int16 FlashPioClock { get { return mFlashPioClock; } }
        public Int16 E2PioWp { get { return mE2PioWp; } }
        public Int16 E2PioScl { get { return mE2PioScl; } }
        public Int16 E2PioSda { get { return mE2PioSda; } }
        public Int16 DeviceSubsystem { get { return mDeviceSubsystem; } }
        public Int16 DeviceChipSelect { get { return mDeviceChipSelect; } }
        public bool NoCheckBeforeBurn { get { return mNoCheckBeforeBurn; } }
        public bool NoVerifyAfterBurn { get { return mNoVerifyAfterBurn; } }

        /// <summary>
        /// Container for saving information about a region to ignore during
        /// flash burn operations.
        /// </summary>
        public struct ExclusionInfo
        {
            public readonly bool mEnabled;
            public readonly string mRegionName;
            public readonly UInt32 mStartAddress;
            public readonly UInt32 mNumOctets;

            public ExclusionInfo(
                bool aEnabled,
                string aRegionName,
                UInt32 aStartAddress,
                UInt32 aNumOctets)
            {
                mEnabled    = aEnabled;
                mRegionName = aRegionName;
                mStartAddress = aStartAddress;
                mNumOctets    = aNumOctets;
            }
        }

        private readonly List<ExclusionInfo> mExcludeRegions = new List<ExclusionInfo>();
        public List<ExclusionInfo> Exclusions { get { return mExcludeRegions; } }

        /// <summary>
        /// Constructor, initializes the controls
        /// </summary>
        public NvsOptionsDialog(string aRegistryTopkey)
        {
            // The top key must begin with a registry root name, as Registry.GetValue and SetValue
            // require. Region values end up under "<top>\Advanced Options\ExcludeRegion0" through
            // "ExcludeRegion3".
            mRegistryKey = string.Format(
                "{0}\\{1}",
                aRegistryTopkey,
                ADVANCED_OPTIONS_REG_KEY_NAME);

            //Set defaults
            mApplyFlashPios = false;
            mApplyE2Pios = false;
            mApplyDeviceId = false;
            mFlashPioMiso = 0;
            mFlashPioClock = 0;
            mE2PioWp = 0;
            mE2PioScl = 0;
            mE2PioSda = 0;
            mDeviceSubsystem = 4;
            mDeviceChipSelect = 0;
            mNoCheckBeforeBurn = false;
            mNoVerifyAfterBurn = false;

            // Slot 0 is the NV region and slots 1 to 3 are disabled placeholders. The list always
            // has NUM_EXCLUDE_REGIONS entries, which ReadRegistry indexes and the grid shows one
            // row each.
            mExcludeRegions.Add(new ExclusionInfo(
                false,
                DEFAULT_NV_EXCLUDE_REGION_NAME,
                DEFAULT_NV_EXCLUDE_REGION_START,
                DEFAULT_NV_EXCLUDE_REGION_NUM_OCTETS));
            for (int xi = 0; xi < NUM_EXCLUDE_REGIONS - 1; ++xi)
            {
                mExcludeRegions.Add(new ExclusionInfo(
                    false,
                    DEFAULT_EXCLUDE_REGION_NAME,
                    DEFAULT_EXCLUDE_REGION_START,
                    DEFAULT_EXCLUDE_REGION_NUM_OCTETS));
            }

            InitializeComponent();

            // This must come after the list is filled, since ReadRegistry only overwrites existing
            // entries.
            ReadRegistry();
        }

        private void UpdateControls()
        {
            numericPioMiso.Enabled = checkBoxApplyFlashPio.Checked;
            numericPioClock.Enabled = checkBoxApplyFlashPio.Checked;
            numericPioWp.Enabled = checkBoxApplyE2Pio.Checked;
            numericPioScl.Enabled = checkBoxApplyE2Pio.Checked;
            numericPioSda.Enabled = checkBoxApplyE2Pio.Checked;

            numericSubsystem.Enabled = checkBoxApplyDeviceId.Checked;
            numericChipSelect.Enabled = checkBoxApplyDeviceId.Checked;
        }

        private bool ValidateOptions()
        {
            bool res = true;
            if (checkBoxApplyFlashPio.Checked)
            {
                // PIO values are only compared when their group is applied; disabled values are
                // ignored and may coincide.
                if (numericPioMiso.Value == numericPioClock.Value)
                {
                    MessageBox.Show(
                        "Flash PIOs must be different",
                        "Error",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Hand);
                    res = false;
                }
            }

            if (checkBoxApplyE2Pio.Checked)
            {
                if(numericPioWp.Value == numericPioScl.Value ||
                    numericPioWp.Value == numericPioSda.Value ||
                    numericPioScl.Value == numericPioSda.Value)
                {
                    MessageBox.Show(
                        "E2 PIOs must be different",
                        "Error",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Hand);
                    res = false;
                }
            }

            // Mono raises no grid validation when OK takes the focus, and never raises
            // RowValidating, so a pending cell edit and each row's start + length are checked here.
            res &= dataGridExclusions.EndEdit();
            foreach (DataGridViewRow row in dataGridExclusions.Rows)
            {
                DataGridViewCellCancelEventArgs rowCheck = new DataGridViewCellCancelEventArgs(0, row.Index);
                dataGridExclusions_RowValidating(dataGridExclusions, rowCheck);
                res &= !rowCheck.Cancel;
            }
            // Repainted so that the rows' error icons show under Mono.
            dataGridExclusions.Invalidate();

            return res;
        }

        /// <summary>
        /// Saves the exclusion regions to the registry
        /// </summary>
        private void WriteRegistry()
        {
            for (int xi = 0; xi < mExcludeRegions.Count; ++xi)
            {
                string regionKey = string.Format(
                    "{0}\\{1}{2}",
                    mRegistryKey,
                    EXCLUDE_REGION_REG_KEY_NAME_PREFIX,
                    xi);

                // Convert.ToUInt32 maps true to 1 and false to 0, which ReadRegistry reads back
                // with a non-zero test.
                Registry.SetValue(
                    regionKey,
                    EXCLUDE_REGION_ENABLE_REG_VALUE_NAME,
                    Convert.ToUInt32(mExcludeRegions[xi].mEnabled),
                    RegistryValueKind.DWord);
                Registry.SetValue(
                    regionKey,
                    EXCLUDE_REGION_NAME_REG_VALUE_NAME,
                    mExcludeRegions[xi].mRegionName,
                    RegistryValueKind.String);
                Registry.SetValue(
                    regionKey,
                    EXCLUDE_REGION_START_REG_VALUE_NAME,
                    mExcludeRegions[xi].mStartAddress,
                    RegistryValueKind.DWord);
                Registry.SetValue(
                    regionKey,
                    EXCLUDE_REGION_NUM_OCTETS_REG_VALUE_NAME,
                    mExcludeRegions[xi].mNumOctets,
                    RegistryValueKind.DWord);
            }
        }

        /// <summary>
        /// Reads the exclusion regions from the registry. If a given region does not yet exist
        /// in the registry, the provided defaults are not overwritten
        /// </summary>
        private void ReadRegistry()
        {
            for (int xi = 0; xi < NUM_EXCLUDE_REGIONS; ++xi)
            {
                string regionKey = string.Format(
                    "{0}\\{1}{2}",
                    mRegistryKey,
                    EXCLUDE_REGION_REG_KEY_NAME_PREFIX,
                    xi);

                // With a null default, Registry.GetValue gives null when the region key or value is
                // missing (Mono returns the default even for a missing key). So this test asks whether
                // the slot was ever saved, and an unsaved slot keeps the constructor default.
                if (Registry.GetValue(
                    regionKey,
                    EXCLUDE_REGION_ENABLE_REG_VALUE_NAME,
                    null) != null)
                {
                    bool enabled = Convert.ToUInt32(Registry.GetValue(
                        regionKey,
                        EXCLUDE_REGION_ENABLE_REG_VALUE_NAME,
                        0)) != 0;
                    string name = (string)Registry.GetValue(
                        regionKey,
                        EXCLUDE_REGION_NAME_REG_VALUE_NAME,
                        DEFAULT_NV_EXCLUDE_REGION_NAME);
                    // A DWORD is read back as a signed Int32. Values saved from the grid are at
                    // most 0x7FFFFFFF, so they come back non-negative and Convert.ToUInt32 does
                    // not overflow.
                    UInt32 start = Convert.ToUInt32(Registry.GetValue(
                        regionKey,
                        EXCLUDE_REGION_START_REG_VALUE_NAME,
                        DEFAULT_NV_EXCLUDE_REGION_START));
                    UInt32 numOctets = Convert.ToUInt32(Registry.GetValue(
                        regionKey,
                        EXCLUDE_REGION_NUM_OCTETS_REG_VALUE_NAME,
                        DEFAULT_NV_EXCLUDE_REGION_NUM_OCTETS));

                    // ExclusionInfo is immutable and the list indexer yields a copy, so an entry
                    // is replaced whole rather than edited. This indexing relies on the list
                    // already holding NUM_EXCLUDE_REGIONS entries.
                    mExcludeRegions[xi] = new ExclusionInfo(
                        enabled,
                        name,
                        start,
                        numOctets);
                }
            }
        }

        /// <summary>
        /// Called when the dialog box is launched, initializes the controls on
        /// the dialog box to the current values for each of the options.
        /// </summary>
        private void NvsOptionsDialog_Load(object sender, EventArgs e)
        {
            // NumericUpDown.Value throws if given a value outside its range. These fields must
            // stay within 0 to 63 for the PIOs and 0 to 15 for subsystem and chip select.
            checkBoxApplyFlashPio.Checked = mApplyFlashPios;
            checkBoxApplyE2Pio.Checked = mApplyE2Pios;
            checkBoxApplyDeviceId.Checked = mApplyDeviceId;
            numericPioMiso.Value = mFlashPioMiso;
            numericPioClock.Value = mFlashPioClock;
            numericPioWp.Value = mE2PioWp;
            numericPioScl.Value = mE2PioScl;
            numericPioSda.Value = mE2PioSda;
            numericSubsystem.Value = mDeviceSubsystem;
            numericChipSelect.Value = mDeviceChipSelect;
            checkBoxNoCheckBeforeBurn.Checked = mNoCheckBeforeBurn;
            checkBoxNoVerify.Checked = mNoVerifyAfterBurn;

            dataGridExclusions.Rows.Clear();
            foreach(ExclusionInfo region in mExcludeRegions)
            {
                dataGridExclusions.Rows.Add(
                    new object[]
                    {
                        region.mEnabled,
                        region.mRegionName,
                        region.mStartAddress.ToString("X"),
                        region.mNumOctets.ToString("X"),
                    });

            }

            // Setting Checked to its current value raises no CheckedChanged event, so this
            // explicit call is needed to disable the numerics when a box stays unchecked.
            UpdateControls();
        }

        /// <summary>
        /// Called when the OK button is pressed on the dialog box. Retrieves the
        /// NVS options from the dialog box controls and saves the exclusion
        /// regions for future invocations.
        /// </summary>
        private void ButtonOK_Click(object sender, EventArgs e)
        {
            if (ValidateOptions())
            {
                mApplyFlashPios = checkBoxApplyFlashPio.Checked;
                mApplyE2Pios = checkBoxApplyE2Pio.Checked;
                mApplyDeviceId = checkBoxApplyDeviceId.Checked;
                // The designer caps these controls at 63 or 15, so the cast to Int16 cannot
                // truncate.
                mFlashPioMiso = (Int16)numericPioMiso.Value;
                mFlashPioClock = (Int16)numericPioClock.Value;
                mE2PioWp = (Int16)numericPioWp.Value;
                mE2PioScl = (Int16)numericPioScl.Value;
                mE2PioSda = (Int16)numericPioSda.Value;
                mDeviceSubsystem = (Int16)numericSubsystem.Value;
                mDeviceChipSelect = (Int16)numericChipSelect.Value;
                mNoCheckBeforeBurn = checkBoxNoCheckBeforeBurn.Checked;
                mNoVerifyAfterBurn = checkBoxNoVerify.Checked;

                // The grid allows no added or deleted rows, so rebuilding from it keeps four
                // entries in slot order, matching the ExcludeRegion0 to ExcludeRegion3 keys.
                mExcludeRegions.Clear();
                foreach(DataGridViewRow row in dataGridExclusions.Rows)
                {
                    mExcludeRegions.Add(new ExclusionInfo(
                        Convert.ToBoolean(row.Cells[0].Value),
                        row.Cells[EXCLUDE_COLUMN_INDEX_NAME].Value.ToString(),
                        Convert.ToUInt32(row.Cells[EXCLUDE_COLUMN_INDEX_START_ADDRESS].Value.ToString(), 16),
                        Convert.ToUInt32(row.Cells[EXCLUDE_COLUMN_INDEX_NUM_OCTETS].Value.ToString(), 16)));
                }


                WriteRegistry();
                // Set here, not on buttonOK: Mono raises the closing events as soon as the button
                // sets it, before this handler runs, and resetting it then still closes the form.
                DialogResult = DialogResult.OK;
            }
            else
            {
                // DialogResult stays None, so the dialog stays open and no option is copied out.
                DialogResult = DialogResult.None;
            }
        }

        /// <summary>
        /// Calls UpdateControls when checkBoxApplyFlashPio is checked/unchecked
        /// </summary>
        private void checkBoxApplyFlashPio_CheckedChanged(object sender, EventArgs e)
        {
            UpdateControls();
        }

        /// <summary>
        /// Calls UpdateControls when checkBoxApplyE2Pio is checked/unchecked
        /// </summary>
        private void checkBoxApplyE2Pio_CheckedChanged(object sender, EventArgs e)
        {
            UpdateControls();
        }

        /// <summary>
        /// Calls UpdateControls when checkBoxApplyDeviceId is checked/unchecked
        /// </summary>
        private void checkBoxApplyDeviceId_CheckedChanged(object sender, EventArgs e)
        {
            UpdateControls();
        }

        private void dataGridExclusions_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            string colName = dataGridExclusions.Columns[e.ColumnIndex].HeaderText;

            if (e.ColumnIndex == EXCLUDE_COLUMN_INDEX_NAME)
            {
                if (String.IsNullOrEmpty(e.FormattedValue.ToString()))
                {
                    dataGridExclusions.Rows[e.RowIndex].ErrorText =
                        string.Format("{0} must not be empty", colName);

                    e.Cancel = true;
                }
            }
            else if(e.ColumnIndex == EXCLUDE_COLUMN_INDEX_START_ADDRESS)
            {
                uint val;
                // NumberStyles.HexNumber accepts bare hex digits only, with no "0x" prefix.
                // MaxInputLength 8 keeps input within uint range.
                if(String.IsNullOrEmpty(e.FormattedValue.ToString()) ||
                   !uint.TryParse(
                       e.FormattedValue.ToString(),
                       NumberStyles.HexNumber,
                       CultureInfo.InvariantCulture,
                       out val) ||
                   val > 2147483647 || // NVS2 size limit (0x7FFFFFFF)
                   (val % 2) != 0)
                {
                    dataGridExclusions.Rows[e.RowIndex].ErrorText =
                        string.Format("{0} must be a hexadecimal number <= 0x{1:X}, divisible by 2", colName, 2147483647u);

                    e.Cancel = true;
                }
            }
            else if (e.ColumnIndex == EXCLUDE_COLUMN_INDEX_NUM_OCTETS)
            {
                uint val;
                if (String.IsNullOrEmpty(e.FormattedValue.ToString()) ||
                   !uint.TryParse(
                       e.FormattedValue.ToString(),
                       NumberStyles.HexNumber,
                       CultureInfo.InvariantCulture,
                       out val) ||
                   val == 0 ||
                   val > 2147483647 || // NVS2 size limit (0x7FFFFFFF)
                   (val % 2) != 0)
                {
                    dataGridExclusions.Rows[e.RowIndex].ErrorText =
                        string.Format("{0} must be a non-zero hexadecimal number <= 0x{1:X}, divisible by 2", colName, 2147483647u);

                    e.Cancel = true;
                }
            }

            // This also runs for the Enable column, which has no checks, so leaving any valid cell
            // clears the row's error text.
            if (!e.Cancel)
            {
                dataGridExclusions.Rows[e.RowIndex].ErrorText = "";
            }
        }

        private void dataGridExclusions_RowValidating(object sender, DataGridViewCellCancelEventArgs e)
        {
            // Start and length are each capped at 0x7FFFFFFF by cell validation, so their uint sum
            // is at most 0xFFFFFFFE and cannot wrap. The region end may reach 0x80000000 but not
            // pass it: start 0x7FFFF000 with length 0x1000 passes, and with length 0x1002 it is
            // rejected.
            if (Convert.ToUInt32(dataGridExclusions.Rows[e.RowIndex].Cells[EXCLUDE_COLUMN_INDEX_START_ADDRESS].Value.ToString(), 16)
                + Convert.ToUInt32(dataGridExclusions.Rows[e.RowIndex].Cells[EXCLUDE_COLUMN_INDEX_NUM_OCTETS].Value.ToString(), 16) > 0x80000000)
            {
                dataGridExclusions.Rows[e.RowIndex].ErrorText =
                    string.Format("Start address + length must be <= 0x{0:X}", 0x80000000);

                e.Cancel = true;
            }

        }
    }
}
