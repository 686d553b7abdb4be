/*
 * Holds the main configuration form's code for sorting trees, reporting status, loading and saving
 * key data, and setting up the form. Each load and save method logs, delegates the work to
 * mFrameworkFacade, and on failure shows the framework's last error before returning false.
 * OnFileLoaded rebuilds the key tree and layer list, selects a first key, restyles keys by layer
 * and refreshes the status bar, in that order. The status bar text is built from mLoadedFrom, the
 * stored file or folder path, mChip and mIsDirty. The constructor lays out the key columns, and
 * OnLoad installs the sort comparers that SortTreeByColumn relies on and initialises Framework
 * with the executable's folder.
 */
using System;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using System.Globalization;

using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using TELDEDOR.HostTools.Common.Util;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.HostTools.ConfigApp.Controls;
using TELDEDOR.Hyd.ConfigurationTools;
using ColumnHeader = DevComponents.AdvTree.ColumnHeader;

namespace TELDEDOR.HostTools.ConfigApp
{
    public partial class ConfigAppUI : Form
    {
        #region Private Data

        // For persistence of registry values between instances of the program
        private readonly Registry mRegistry = new Registry();

        #endregion

        #region Class helper methods

        /// <summary>
        /// Toggles the sort of one column: a column currently Ascending becomes Descending, and a
        /// column that is None or Descending becomes Ascending. For example, three clicks on an
        /// unsorted column give Ascending with the Up image, then Descending with Down, then
        /// Ascending again. Only the children of each top-level node are sorted; the top-level
        /// nodes keep their order. When menuItems is given, it must have an entry at columnIndex.
        /// </summary>
        private static void SortTreeByColumn
                ( AdvTree           advTree
                , int               columnIndex
                , System.Windows.Forms.ToolStripMenuItem[] menuItems
                )
        {
            MessageHandler.DebugEntry();

            ColumnHeader column = advTree.Columns[columnIndex];
            // The old direction must be read before the loop below resets every column to None,
            // because it decides which way to sort.
            eSortDirection oldSortDirection = column.SortDirection;

            // Remove all images
            if (menuItems != null)
            {
                // Clearing every image first leaves the arrow on the sorted column's menu item
                // alone.
                foreach (System.Windows.Forms.ToolStripMenuItem item in menuItems)
                {
                    item.Image = null;
                }
            }

            // BeginUpdate batches the resets and sorts into one repaint at EndUpdate.
            advTree.BeginUpdate();

            // Iterate and clear all header variables
            for (int i = 0; i < advTree.Columns.Count; i++)
            {
                // Only the sorted column keeps a direction, so the header shows a single sort
                // indicator.
                advTree.Columns[i].SortDirection = eSortDirection.None;
            }

            if (oldSortDirection == eSortDirection.Ascending)
            {
                foreach (Node node in advTree.Nodes)
                {
                    // SortComparerReverse and SortComparer are the comparers assigned in OnLoad.
                    node.Nodes.Sort(column.SortComparerReverse);
                }
                column.SortDirection = eSortDirection.Descending;
                if (menuItems != null)
                {
                    menuItems[columnIndex].Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.Down;
                }
            }
            else
            {
                foreach (Node node in advTree.Nodes)
                {
                    node.Nodes.Sort(column.SortComparer);
                }
                column.SortDirection = eSortDirection.Ascending;
                if (menuItems != null)
                {
                    menuItems[columnIndex].Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.Up;
                }
            }
            advTree.EndUpdate();

            // Runs after EndUpdate so it works on the sorted, repainted layout.
            EnsureNodeVisible(advTree);

            MessageHandler.DebugExit();
            // {advTree} is modified.
        }

        #endregion

        #region Class methods

        /// <summary>
        /// Picks the status text in priority order. A node whose subsystem is Uenergy or HydEeprom
        /// is always reported as editable under the subsystem alias, whatever layer is selected.
        /// Otherwise the layer name is shown as editable or READ ONLY according to layerFilter1's
        /// editable mask. With no node, or a tag that is not NodeData, the message is cleared.
        /// </summary>
        private void ShowEditLayerText(Node selectedNode, Layer layer)
        {
            MessageHandler.DebugEntry();
            if (selectedNode != null && selectedNode.Tag is NodeData)
            {
                NodeData nodeData = selectedNode.Tag as NodeData;
                if (   nodeData != null
                    && nodeData.Subsystem != null
                    && (   nodeData.Subsystem.Type == SubsystemTypes.Uenergy
                        || nodeData.Subsystem.Type == SubsystemTypes.HydEeprom
                       )
                   )
                {
                    statusStripMessage.Text = string.Format(CultureInfo.InvariantCulture, "Editing values in '{0}'", nodeData.Subsystem.Alias);
                }
                else if (IsLayerEditable(layer, layerFilter1.EditableLayerMask))
                {
                    statusStripMessage.Text = string.Format(CultureInfo.InvariantCulture, "Editing values in '{0}'", layer.Name);
                }
                else
                {
                    statusStripMessage.Text = string.Format(CultureInfo.InvariantCulture, "Showing READ ONLY values from '{0}'", layer.Name);
                }
            }
            else
            {
                statusStripMessage.Text = string.Empty;
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Rewrites all three status bar fields from the current selection, load source and dirty
        /// flag.
        /// </summary>
        private void RefreshStatusBar()
        {
            MessageHandler.DebugEntry();
            // A null tree is passed on as a null node, which ShowEditLayerText turns into an empty
            // message.
            ShowEditLayerText(advTreeKeys == null ? null : advTreeKeys.SelectedNode, layerFilter1.SelectedLayer);

            // Assumes escaping path and dots for statusbar
            const string suffix = "]";
            // Stays empty when no branch matches, for example when the source is a file but
            // mHtfInputFile is empty and no chip version label is set.
            string lastLoadString = string.Empty;
            if (mLoadedFrom == KeyDataSource.DataSourceDevice)
            {
                lastLoadString = "Keys last loaded from a Device";
            }
            else if (mLoadedFrom == KeyDataSource.DataSourceHtfFile && !string.IsNullOrEmpty(mHtfInputFile))
            {
                string prefix = "Keys last loaded from file [";
                // The path is given only the pixels left after the prefix and suffix are measured
                // in the label's font, so the full text fits the label width.
                string path = Common.Dialogs.Utils.FitPathToSpace(
                    statusStripLastLoad.Width - TextRenderer.MeasureText(prefix, statusStripLastLoad.Font).Width - TextRenderer.MeasureText(suffix, statusStripLastLoad.Font).Width,
                    statusStripLastLoad.Font, mHtfInputFile);
                lastLoadString = prefix + path + suffix;
            }
            else if (mLoadedFrom == KeyDataSource.DataSourceBinFolder && !string.IsNullOrEmpty(mBinFolderPath))
            {
                string prefix = "Keys last loaded from folder [";
                string path = Common.Dialogs.Utils.FitPathToSpace(
                    statusStripLastLoad.Width - TextRenderer.MeasureText(prefix, statusStripLastLoad.Font).Width - TextRenderer.MeasureText(suffix, statusStripLastLoad.Font).Width,
                    statusStripLastLoad.Font, mBinFolderPath);
                lastLoadString = prefix + path + suffix;
            }
            else if (mChip != null && !string.IsNullOrEmpty(mChip.SystemVersionLabel))
            {
                // Reached only when the source is not a device, or a file or folder with a known
                // path. This covers an unknown source, or a file or folder source with an empty
                // path.
                if (mFrameworkFacade.HasValue())
                {
                    lastLoadString = "Keys last loaded from [Unknown]";
                }
                else
                {
                    lastLoadString = "Keys not yet loaded";
                }
            }
            statusStripLastLoad.Text = lastLoadString;

            // The text is cleared rather than hidden when there are no unsaved changes.
            if (mIsDirty)
            {
                statusStripUnsavedChanges.Text = "Unsaved Changes";
            }
            else
            {
                statusStripUnsavedChanges.Text = "";
            }

            MessageHandler.DebugExit();
            //Modifies {statusStripMessage}, {statusStripLastLoad} and {statusStripUnsavedChanges}
        }

        // Build a string of 'Has data in a, b, c, d.' for the layers of the box containing
        // data in the advTreeKeys
        private string BuildTooltipTextForNode(NodeData nodeData, bool isKeyPopulated)
        {
            // Returns null for keys with no data above the default layer, which clears the cell
            // tooltips in HighlightKeys.
            if (isKeyPopulated)
            {
                StringBuilder sb = new StringBuilder("Has data in ");
                bool addComma = false;
                // Walks from the highest layer down and stops before index 0, so layer 0 is never
                // listed. For example, with layers 3 and 1 populated the text is "Has data in "
                // plus layer 3's name, ", ", layer 1's name and a trailing space.
                for (LayerIndex index = LayerIndex.Highest; index > 0; --index)
                {
                    if (nodeData.IsLayerPopulated(index))
                    {
                        // The flag puts separators only between names, never before the first.
                        if (addComma)
                        {
                            sb.Append(", ");
                        }
                        else
                        {
                            addComma = true;
                        }
                        sb.Append(layerFilter1.Layers[index].Name);
                    }
                }
                sb.Append(" ");
                return sb.ToString();
            }
            return null;
        }

        /// <summary>
        /// Restyles second-level key nodes by where their data lives. The style is
        /// elementStyleSelected if the currently viewed layer holds data, elementStylePopulated if
        /// only other layers above the default do, and elementStyleNormal otherwise. Root nodes and
        /// deeper descendants are left untouched.
        /// </summary>
        private void HighlightKeys()
        {
            MessageHandler.DebugEntry();

            // Callers can set mSkipHighlightRecalc to suppress this pass, for example during bulk
            // changes.
            if (mSkipHighlightRecalc)
            {
                MessageHandler.DebugExit();
                return;
            }

            advTreeKeys.BeginUpdate();

            LayerIndex columnViewingLayerIndex = layerFilter1.SelectedLayer.Index;
            foreach (Node root in advTreeKeys.Nodes)
            {
                foreach (Node node in root.Nodes)
                {
                    if (node != null)
                    {
                        NodeData nodeData = node.Tag as NodeData;
                        if (nodeData != null)
                        {
                            bool isKeyPopulated = nodeData.HasValuesAboveDefaultLayer;
                            // Requires isKeyPopulated, so a key with data only in the default
                            // layer never gets the selected style, even while that layer is
                            // viewed.
                            bool isLayerPopulated = isKeyPopulated && nodeData.IsLayerPopulated(columnViewingLayerIndex);
                            string tooltipText = BuildTooltipTextForNode(nodeData, isKeyPopulated);
                            ElementStyle newStyle = (isLayerPopulated ? elementStyleSelected :
                                                     isKeyPopulated ? elementStylePopulated : elementStyleNormal);
                            // Every cell gets the same style and tooltip, so the whole row reads
                            // as one.
                            foreach (Cell cell in node.Cells)
                            {
                                cell.StyleNormal = newStyle;
                                cell.Tooltip = tooltipText;
                            }
                        }
                    }
                }
            }

            advTreeKeys.EndUpdate();
            // Refresh forces a repaint after the batched style changes.
            advTreeKeys.Refresh();

            MessageHandler.DebugExit();
            // {advTreeKeys} gets modified.
        }

        /// <summary>
        /// The chip is used only in log and error text; the facade saves its own current state to
        /// folderPath.
        /// </summary>
        private bool SaveKeysToBinary(Chip chip, string folderPath)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Saving system:{0} to {1}", chip.SystemVersionLabel, folderPath);
            bool result = mFrameworkFacade.SaveBinary(folderPath);
            if (result)
            {
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Saved system:{0} keys to {1}", chip.SystemVersionLabel, folderPath);
            }
            else
            {
                string message = string.Format(CultureInfo.InvariantCulture, "Failed to save system:{0} to {1}", chip.SystemVersionLabel, folderPath);
                // Shows the framework's last error to the user before logging, and the method
                // still returns false.
                NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, message);
                MessageHandler.DebugBasic(message);
            }
            MessageHandler.DebugExit(result);
            return result;
        }


        /// <summary>
        /// Mirrors SaveKeysToBinary but writes a single text file through SaveText.
        /// </summary>
        private bool SaveKeysToText(Chip chip, string fileName)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Saving system:{0} to {1}", chip.SystemVersionLabel, fileName);
            bool result = mFrameworkFacade.SaveText(fileName);
            if (result)
            {
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Saved system:{0} keys to {1}", chip.SystemVersionLabel, fileName);
            }
            else
            {
                string message = string.Format(CultureInfo.InvariantCulture, "Failed to save system:{0} to {1}", chip.SystemVersionLabel, fileName);
                NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, message);
                MessageHandler.DebugBasic(message);
            }
            MessageHandler.DebugExit(result);
            return result;
        }


        /// <summary>
        /// Selects the facade write call by chip type. FHT chips use the Uenergy path, which alone
        /// uses isMerging. AMB chips use the HydEeprom path with the EEPROM size exponent and I2C
        /// mask. CDA chips that are not AMB, and CDA2 chips, use the HydCrs path with the reset
        /// flag.
        /// </summary>
        private bool SaveKeysToDevice(bool isMerging)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(
                    CultureInfo.InvariantCulture, "Saving system:{0} to {1}",
                    mChip.SystemVersionLabel, ConnectionAsStr);

            // Starts false so that a chip type matching no branch takes the failure path and shows
            // an error.
            bool result = false;
            if (ChipIsFht(mChipType))
            {
                result = mFrameworkFacade.SaveToDeviceUenergy(ConnectionAsStr, isMerging);
            }
            else if (ChipIsAmb(mChipType))
            {
                result = mFrameworkFacade.SaveToDeviceHydEeprom(ConnectionAsStr, HydEepromSizeExp, HydEepromI2cMask);
            }
            else if (ChipIsCdaNotAmb(mChipType) || ChipIsCda2(mChipType))
            {
                result = mFrameworkFacade.SaveToDeviceHydCrs(ConnectionAsStr, mDoResetAfterWritingToDevice);
            }

            if (result)
            {
                MessageHandler.DebugEnhancedFormat(
                        CultureInfo.InvariantCulture, "Saved system:{0} keys to {1}",
                        mChip.SystemVersionLabel, ConnectionAsStr);
            }
            else
            {
                string message = string.Format(
                        CultureInfo.InvariantCulture, "Failed to save system:{0} to {1}",
                        mChip.SystemVersionLabel, ConnectionAsStr);
                NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, message);
                MessageHandler.DebugBasic(message);
            }
            MessageHandler.DebugExit(result);
            return result;
        }

        /// <summary>
        /// Returns the first visible leaf key below the first root, skipping nodes that have
        /// children. If there is no such leaf, it falls back to the first root, and returns null
        /// only for an empty tree.
        /// </summary>
        private Node FindFirstVisibleKey()
        {
            MessageHandler.DebugEntry();

            // Starts after the first root, so the first root is returned only through the fallback
            // below.
            Node node = (advTreeKeys.Nodes.Count > 0) ? advTreeKeys.Nodes[0].NextVisibleNode : null;
            while (node != null && node.HasChildNodes)
            {
                node = node.NextVisibleNode;
            }

            if (node == null && advTreeKeys.Nodes.Count > 0)
            {
                node = advTreeKeys.Nodes[0];
            }

            if (node == null)
            {
                MessageHandler.DebugExit("No nodes in advTreeKeys");
            }
            else
            {
                MessageHandler.DebugExit(node);
            }

            return node;
        }



        /// <summary>
        /// Rebuilds the key view for newly loaded data. The order matters: the tree and layers must
        /// exist before filtering, selection, highlighting and the layer filter update can read
        /// them.
        /// </summary>
        private void OnFileLoaded()
        {
            MessageHandler.DebugEntry();

            // Set up to display the subsustem key structure
            if (UIMode.Subsystem != GetUIMode())
            {
                SetUIMode(UIMode.Subsystem);
            }

            // Create the nodes in the key tree
            RefreshSubsystemKeys();

            // Show layers
            LoadLayers();

            // Show only set keys
            if (menuItemViewShowOnlySet.Checked)
            {
                // With only one root there is nothing extra to expand before filtering.
                if (advTreeKeys.Nodes.Count > 1)
                {
                    // No folder for HYD structure so must do manually to
                    // show the populated columns
                    advTreeKeys.BeginUpdate();
                    // Expands every root so Filter works on fully shown populated keys.
                    for (int i = 0; i < advTreeKeys.Nodes.Count; i++)
                    {
                        advTreeKeys.Nodes[i].Expanded = true;
                    }
                    advTreeKeys.EndUpdate();
                }

                // Run the filter
                Filter();
            }

            // Pick a selection...
            Node node = FindFirstVisibleKey();
            // Clears any earlier selection first, so a tree with no candidate ends up with nothing
            // selected.
            advTreeKeys.SelectedNode = null;
            if (node != null)
            {
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Select node {0}", node.Text);
                advTreeKeys.SelectedNode = node;
            }

            // Runs after LoadLayers because it reads layerFilter1's selected layer and layer
            // names.
            HighlightKeys();

            // Update the layer filter to show which layers the
            // selected node has populated
            layerFilter1.SelectedLayers = PopulatedLayers(advTreeKeys.SelectedNode);

            // Update status bar text
            RefreshStatusBar();

            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Loads an empty key set on top of freshly reloaded defaults, with the same failure
        /// reporting as the other loaders.
        /// </summary>
        private bool LoadKeysFromBlank()
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Loading system:{0} from blank", mChip.SystemVersionLabel);

            // Ensure keys are defaulted
            mFrameworkFacade.ReloadKnownDefaults(mSubsystems);

            // Runs after ReloadKnownDefaults so values not set by the load keep their defaults.
            bool result = mFrameworkFacade.LoadBlank();

            if (result)
            {
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Loaded system:{0} from blank", mChip.SystemVersionLabel);
            }
            else
            {
                string message = string.Format(CultureInfo.InvariantCulture, "Failed to load system:{0} from blank", mChip.SystemVersionLabel);
                NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, message);
                MessageHandler.DebugBasic(message);
            }
            MessageHandler.DebugExit(result);
            return result;
        }

        /// <summary>
        /// Like LoadKeysFromText, but reads the folder's binary files through LoadBinary.
        /// </summary>
        private bool LoadKeysFromBinary(string folderPath)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Loading system:{0} from folder {1}", mChip.SystemVersionLabel, folderPath);

            // Ensure keys are defaulted
            mFrameworkFacade.ReloadKnownDefaults(mSubsystems);

            // Runs after ReloadKnownDefaults, so keys the folder does not set keep their defaults.
            bool result = mFrameworkFacade.LoadBinary(folderPath, false);
            if (result)
            {
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Loaded system:{0} from folder {1}", mChip.SystemVersionLabel, folderPath);
            }
            else
            {
                MessageHandler.DebugEnhanced("Failed to load keys, clearing down");
                string message = string.Format(CultureInfo.InvariantCulture, "Failed to load system:{0} from folder {1}", mChip.SystemVersionLabel, folderPath);
                NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, message);
                MessageHandler.DebugBasic(message);
            }
            MessageHandler.DebugExit(result);
            return result;
        }


        /// <summary>
        /// Resets the subsystems to known defaults, loads the text file, and reports failure
        /// through the framework error dialog.
        /// </summary>
        private bool LoadKeysFromText(string filePath)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Loading system:{0} from {1}", mChip.SystemVersionLabel, filePath);

            // Ensure keys are defaulted
            mFrameworkFacade.ReloadKnownDefaults(mSubsystems);

            bool result = mFrameworkFacade.LoadText(filePath, false);
            if (result)
            {
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "Loaded system:{0} from {1}", mChip.SystemVersionLabel, filePath);
            }
            else
            {
                string message = string.Format(CultureInfo.InvariantCulture, "Failed to load system:{0} from {1}", mChip.SystemVersionLabel, filePath);
                NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, message);
                MessageHandler.DebugBasic(message);
            }
            MessageHandler.DebugExit(result);
            return result;
        }


        /// <summary>
        /// Uses the same chip-type dispatch as SaveKeysToDevice. FHT and AMB chips are read through
        /// their own calls, and CDA and CDA2 chips are read from device RAM through HydCrs. An
        /// unmatched chip type returns false and shows an error.
        /// </summary>
        private bool LoadKeysFromDevice()
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugEnhancedFormat(
                    CultureInfo.InvariantCulture, "Loading system:{0} from {1}",
                    mChip.SystemVersionLabel, ConnectionAsStr);

            // Ensure keys are defaulted
            mFrameworkFacade.ReloadKnownDefaults(mSubsystems);

            bool result = false;
            if (ChipIsFht(mChipType))
            {
                result = mFrameworkFacade.LoadFromDeviceUenergy(ConnectionAsStr, false);
            }
            else if (ChipIsAmb(mChipType))
            {
                result = mFrameworkFacade.LoadFromDeviceHydEeprom(ConnectionAsStr, false);
            }
            else if (ChipIsCdaNotAmb(mChipType) || ChipIsCda2(mChipType))
            {
                result = mFrameworkFacade.LoadFromDeviceHydCrs(ConnectionAsStr, DeviceNvsTypes.DeviceNvsRam);
            }

            if (result)
            {
                MessageHandler.DebugEnhancedFormat(
                        CultureInfo.InvariantCulture, "Loaded system:{0} from [{1}]",
                        mChip.SystemVersionLabel, ConnectionAsStr);
            }
            else
            {
                string message = string.Format(
                        CultureInfo.InvariantCulture, "Failed to load system:{0} from [{1}]",
                        mChip.SystemVersionLabel, ConnectionAsStr);
                NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, message);
                MessageHandler.DebugBasic(message);
            }
            MessageHandler.DebugExit(result);
            return result;
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Sets the form's state fields before InitializeComponent, then configures the key
        /// columns. The flags start false, so highlighting and node selection events are active and
        /// the device is not reset after writing.
        /// </summary>
        public ConfigAppUI()
        {
            MessageHandler.DebugEntry();

            mCurrentMetadataSourceName = string.Empty;
            mLoadedFrom = KeyDataSource.DataSourceUnknown;
            mSkipHighlightRecalc = false;
            mSkipNodeSelectionEvents = false;
            mDoResetAfterWritingToDevice = false;
            HydEepromSizeExp = HydDefaultEepromSizeExp;     // default to 4096 length eeprom
            HydEepromI2cMask = HydDefaultEepromI2cMask;

            InitializeComponent();

            // Works on minimal information. Meta must be populated for useful information
            // on a particular connection. Since there is no connection yet, or no metadata,
            // it must do.
            advTreeKeys.SuspendLayout();
            // Column i is treated as KeyColumn value i, so the enum order must match the
            // designer's column order.
            for (int i = 0; i < advTreeKeys.Columns.Count; ++i)
            {
                CustomiseKeyColumn(advTreeKeys.Columns[i], (KeyColumn)i);
            }
            // Passing true performs the layout suspended above once, after all columns are set.
            advTreeKeys.ResumeLayout(true);

            MessageHandler.DebugExit();
        }

        #endregion

        // Determines column names and widths
        private static void CustomiseKeyColumn(ColumnHeader columnHeader, KeyColumn keyColumn)
        {
            // Each named column gets its enum name as ColumnName and a fixed width (150, 140 and
            // 70 pixels). Any other column is hidden.
            switch (keyColumn)
            {
            case KeyColumn.ProgId:
                columnHeader.ColumnName = keyColumn.ToString();
                columnHeader.Text       = "Programmer ID";
                columnHeader.Width.Absolute = 150;
                break;

            case KeyColumn.Label:
                columnHeader.ColumnName = keyColumn.ToString();
                columnHeader.Text       = "Description";
                columnHeader.Width.Absolute = 140;
                break;

            case KeyColumn.PSID:
                columnHeader.ColumnName = keyColumn.ToString();
                columnHeader.Text       = "PSID";
                columnHeader.Width.Absolute = 70;
                break;

            default:
                columnHeader.Visible = false;
                break;
            }
        }

        /// <summary>
        /// Gives the cell text for one key column from its metadata. Unnamed columns return an
        /// empty string, matching the columns that CustomiseKeyColumn hides.
        /// </summary>
        private static string KeyColumnContent(Metadata metadata, KeyColumn keyColumn)
        {
            switch (keyColumn)
            {
            case KeyColumn.ProgId:
                return metadata.Name;
            case KeyColumn.Label:
                return MetadataHelpers.DisplayName(metadata);
            case KeyColumn.PSID:
                // The PSID is formatted with the invariant culture, so the text does not vary with
                // the user's locale.
                return metadata.Psid.ToString(CultureInfo.InvariantCulture);
            default:
                return string.Empty;
            }
        }

        #region Override methods

        /// <summary>
        /// The metadata provider is disposed whether or not disposing is true, while the designer's
        /// components are disposed only when it is.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            MessageHandler.DebugEntry();
            if (mMetadataProvider != null)
            {
                mMetadataProvider.Dispose();
            }
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
            MessageHandler.DebugExit();
            // Releases unmanaged and - optionally - managed resources
        }

        /// <summary>
        /// Finishes the layout after the base load, installs the sort comparers and initialises
        /// Framework.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            MessageHandler.DebugEntry();
            base.OnLoad(e);
            // Both panels fill the form with no border.
            panelChipSelector.BorderStyle = BorderStyle.None;
            panelChipSelector.Dock = DockStyle.Fill;
            panelSubsystemEditor.BorderStyle = BorderStyle.None;
            panelSubsystemEditor.Dock = DockStyle.Fill;

            // The chip tree columns use Level1NodeComparer2 with column indices 0 to 3, and the
            // key columns use Level1NodeComparer1 with indices 0 to 2. SortTreeByColumn picks
            // between each forward and reverse pair.
            columnHeaderChipName.SortComparer = new Level1NodeComparer2(0, 1);
            columnHeaderChipName.SortComparerReverse = new Level1NodeComparer2Reverse(0, 1);
            columnHeaderChipVersion.SortComparer = new Level1NodeComparer2(1, 1);
            columnHeaderChipVersion.SortComparerReverse = new Level1NodeComparer2Reverse(1, 1);
            columnHeaderChipDate.SortComparer = new Level1NodeComparer2(2, 1);
            columnHeaderChipDate.SortComparerReverse = new Level1NodeComparer2Reverse(2, 1);
            columnHeaderChipDescription.SortComparer = new Level1NodeComparer2(3, 1);
            columnHeaderChipDescription.SortComparerReverse = new Level1NodeComparer2Reverse(3, 1);

            columnHeaderKeyCol0.SortComparer = new Level1NodeComparer1(0);
            columnHeaderKeyCol0.SortComparerReverse = new Level1NodeComparer1Reverse(0);
            columnHeaderKeyCol1.SortComparer = new Level1NodeComparer1(1);
            columnHeaderKeyCol1.SortComparerReverse = new Level1NodeComparer1Reverse(1);
            columnHeaderKeyCol2.SortComparer = new Level1NodeComparer1(2);
            columnHeaderKeyCol2.SortComparerReverse = new Level1NodeComparer1Reverse(2);

            // Framework is initialised with the folder holding the running assembly rather than
            // the current working directory.
            Framework.Init(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
            MessageHandler.DebugExit();
        }

        #endregion
    }
}
