/*
 * Handles the configuration tool's chip tree and key tree: choosing a chip, building its subsystem
 * and key nodes, and filtering and sorting those nodes from menus and the toolbar. LoadChips fills
 * advTreeChips. SelectChipAndLoad takes the selected chip, resets mFrameworkFacade, and can load
 * HTF text or binary data. It then rebuilds advTreeKeys through LoadSubsystems and
 * RefreshSubsystemKeys. Filter(AdvTree) works from shared menu state: the "show only set" and
 * "show internal keys" items, the filter-icon images on column headers, and the dynamic filter
 * text box. Every handler that changes one of these calls Filter again, so the tree visibility
 * stays current.
 */
using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Rendering;
using TELDEDOR.Hyd.ConfigurationTools;
using TELDEDOR.HostTools.Common.CommonTypes;
using TELDEDOR.HostTools.Common.Dialogs;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.HostTools.Common.LicenseChecker;
using TELDEDOR.HostTools.Common.Util;
using TELDEDOR.HostTools.Common.XapHelperClr;
using TELDEDOR.HostTools.ConfigApp.Controls;
using TELDEDOR.HostTools.ConfigApp.Dialogs;
using TELDEDOR.HostTools.ConfigApp.Properties;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using ColumnHeader = DevComponents.AdvTree.ColumnHeader;

namespace TELDEDOR.HostTools.ConfigApp
{
    public partial class ConfigAppUI : Form
    {
        /// <summary>
        /// Clicks the item before disabling it, so a checked item's own click handler gets to clear
        /// it while it can still be clicked. Enabling an item, or disabling one that is already
        /// unchecked, only sets Enabled.
        /// </summary>
        private static void set_UncheckIfDisabled(ToolStripMenuItem menuItem, bool value)
        {
            MessageHandler.DebugEntry();
            if (!value && menuItem.Checked)
                menuItem.PerformClick();                // If disabled uncheck it
            menuItem.Enabled = value;
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Shared handler for the sort menu items, whose Tag holds the ColumnHeader to sort by.
        /// Enum.Parse in ColumnIndexFromColumnHeader throws ArgumentException when the column name
        /// is not an enum member. That error is shown in a message box here and is not passed on.
        /// </summary>
        private void menuItemSortByXxxx_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            ToolStripMenuItem menuItem = sender as ToolStripMenuItem;
            try
            {
                ColumnHeader columnHeader = menuItem.Tag as ColumnHeader;
                int columnIndex = ColumnIndexFromColumnHeader(columnHeader);
                SortTreeByColumn(columnHeader.AdvTree, columnIndex, mMenuItemsSort);
            }
            catch (ArgumentException ae)
            {
                MessageHandler.DebugBasic("Exception", ae);
                MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Exception occurred in {0}\r{1}", MethodBase.GetCurrentMethod().Name, ae.Message), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Maps a header to its index by parsing its ColumnName as a ChipColumn or KeyColumn member
        /// name, depending on which tree owns it. The member's numeric value is the index. A header
        /// from any other tree gives 0.
        /// </summary>
        private int ColumnIndexFromColumnHeader(ColumnHeader columnHeader)
        {
            int columnIndex = 0;

            // Chips Tree sort
            if (columnHeader.AdvTree == advTreeChips)
                columnIndex = (int)Enum.Parse(typeof(ChipColumn), columnHeader.ColumnName);

            // Keys Tree sort
            if (columnHeader.AdvTree == advTreeKeys)
                columnIndex = (int)Enum.Parse(typeof(KeyColumn), columnHeader.ColumnName);

            return columnIndex;
        }

        /// <summary>
        /// Only UIMode.Chip selects the chip tree; every other mode, Subsystem included, gives the
        /// keys tree.
        /// </summary>
        private AdvTree GetActiveTree()
        {
            if (GetUIMode() == UIMode.Chip)
                return advTreeChips;
            else
                return advTreeKeys;
        }

        /// <summary>
        /// Toggles the check state by hand and then re-filters. Unchecking shows more nodes, so
        /// only in that case is the current node scrolled back into view.
        /// </summary>
        private void menuItemViewShowOnlySet_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            menuItemViewShowOnlySet.Checked = !menuItemViewShowOnlySet.Checked;
            Filter();
            if (!menuItemViewShowOnlySet.Checked)
                EnsureNodeVisible(GetActiveTree());
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Mirrors the menu item's state onto the toolbar check box, so both controls always show
        /// the same setting.
        /// </summary>
        private void menuItemViewShowOnlySet_CheckedChanged(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            CheckBox checkBox = toolStripCheckBoxKeysWithValues.Control as CheckBox;
            if(checkBox != null)
            {
                checkBox.Checked = menuItemViewShowOnlySet.Checked;
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Checking this item reveals nodes that were hidden, so EnsureNodeVisible runs only after
        /// checking, not after unchecking.
        /// </summary>
        private void menuItemViewShowInternalKeys_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            menuItemViewShowInternalKeys.Checked = !menuItemViewShowInternalKeys.Checked;
            Filter();
            if (menuItemViewShowInternalKeys.Checked)
                EnsureNodeVisible(GetActiveTree());
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// The editor's UseRawEditor flag is the source of truth, and the menu check mark is copied
        /// from it after the toggle.
        /// </summary>
        private void menuItemViewRawEditMode_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            keyEditor1.UseRawEditor = !keyEditor1.UseRawEditor;
            menuItemViewRawEditMode.Checked = keyEditor1.UseRawEditor;
            MessageHandler.DebugExit();
        }

        private void menuItemHelpAbout_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            using (AboutDialog frmAbout = new AboutDialog())
            {
                // Places the dialog 50 pixels right of and 75 pixels below the main form's
                // top-left corner.
                frmAbout.Location = this.Location + new Size(50, 75);
                frmAbout.ShowDialog();
            }
            MessageHandler.DebugExit();
        }

        private void menuItemHelpContents_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            string chmPath = FindHelpFor(STR_HelpFile);
            Help.ShowHelp(this, chmPath);
            MessageHandler.DebugExit();
        }

        private string FindHelpFor(string aHelpFile)
        {
            MessageHandler.DebugEntry();
            // Check for the existence of help file in Help relative to run location
            string runFileRoot = AppDomain.CurrentDomain.BaseDirectory;
            string helpPath = Path.Combine(runFileRoot, @"Help\" + aHelpFile);
            if (!File.Exists(helpPath))
            {
                helpPath = Path.Combine(runFileRoot, @"..\..\..\Help\" + aHelpFile);
                if (!File.Exists(helpPath))
                    helpPath = Path.Combine(runFileRoot, aHelpFile);
            }
            MessageHandler.DebugExit(helpPath);
            return helpPath;
        }

        /// <summary>
        /// The Tag of each filter menu item is a column header. A filter icon on that header marks
        /// the column as one the text filter searches, because Filter(AdvTree) tests
        /// columns[i].Image != null.
        /// </summary>
        private void menuItemFilterOnXxxx_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            ToolStripMenuItem menuItem = sender as ToolStripMenuItem;
            ColumnHeader columnHeader = menuItem.Tag as ColumnHeader;
            if (menuItem.Checked)
                columnHeader.Image = Resources.filter;
            else
                columnHeader.Image = null;
            // Re-filters the tree that owns the clicked column, which may not be the active tree.
            Filter(columnHeader.AdvTree);
            // Disable unchecking the last filter
            int count = 0;
            foreach (ToolStripMenuItem item in mMenuItemsFilter)
            {
                if (item.Checked)
                    count++;
            }
            // With exactly one filter checked, that item is disabled so at least one column always
            // stays searchable, and unchecked items keep their current Enabled state. With two or
            // more checked, every item is enabled only when its column is visible.
            foreach (ToolStripMenuItem item in mMenuItemsFilter)
            {
                if (count == 1)
                {
                    if (item.Checked)
                        item.Enabled = false;
                }
                else
                {
                    columnHeader = item.Tag as ColumnHeader;
                    item.Enabled = columnHeader.Visible;
                }
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Hides or shows the child (key) nodes under each top-level node; the top-level nodes are
        /// not touched. A node stays visible only if it passes all active tests in turn: has values
        /// above the default layer when "show only set" applies, is not internal or missing
        /// metadata when internal keys are hidden, and has the filter text in a searchable column.
        /// The set and internal tests apply only to advTreeKeys.
        /// </summary>
        private void Filter(AdvTree advTree)
        {
            MessageHandler.DebugEntry();
            // Upper-casing both the filter and the cell text makes the match case-insensitive.
            string stringFilter = toolStripTextBoxDynamicFilter.Text.ToUpperInvariant();
            bool bStringFiltering = !string.IsNullOrEmpty(stringFilter);
            bool setFiltering = menuItemViewShowOnlySet.Checked && advTree == advTreeKeys;
            // True when the "show internal keys" menu item is unchecked, so the code below hides
            // internal keys while the item is unchecked and shows them only when it is checked.
            bool hideInternalKeys = !menuItemViewShowInternalKeys.Checked && advTree == advTreeKeys;
            advTree.BeginUpdate();
            try
            {
                ColumnHeaderCollection columns = advTree.Columns;
                
                // When any filter is active, every child node is hidden first. The text-filter
                // branch below only ever sets Visible to true, so non-matching nodes rely on this
                // pass to stay hidden.
                if (setFiltering || bStringFiltering || hideInternalKeys)
                {
                    foreach (Node node in advTree.Nodes)
                    {
                        foreach (Node childNode in node.Nodes)
                        {
                            childNode.Visible = false;
                        }
                    }
                    // Ends and restarts the update so the hidden state is committed before the
                    // second pass decides which nodes to show again.
                    advTree.EndUpdate();
                    advTree.BeginUpdate();
                }
                
                foreach (Node node in advTree.Nodes)
                {
                    foreach (Node childNode in node.Nodes)
                    {
                        Boolean visible;
                        NodeData nodeData = childNode.Tag as NodeData;
                        // A node whose Tag is not NodeData fails the "show only set" test; without
                        // set filtering, every node starts as visible.
                        visible = setFiltering ? nodeData != null && nodeData.HasValuesAboveDefaultLayer : true;
                        if (visible && hideInternalKeys)
                        {
                            if (nodeData == null || nodeData.Metadata == null || nodeData.Metadata.MetadataType == MetadataTypes.Internal)
                                visible = false;
                        }
                        // Text filtering runs only for nodes that passed the earlier tests. Nodes
                        // that failed go to the else branch and are hidden there.
                        if (visible && bStringFiltering)
                        {
                            // Check that one visible column with a filter icon contains the filter string
                            for (int i = 0; i < columns.Count; i++)
                            {
                                // Example: filter "GAIN" and a visible filter-marked column whose
                                // cell reads "MicGain". "MICGAIN" contains "GAIN", so the node is
                                // shown and the remaining columns are not checked.
                                if (columns[i].Visible && columns[i].Image != null && childNode.Cells[i].Text.ToUpperInvariant().Contains(stringFilter))
                                {
                                    childNode.Visible = true;
                                    break;
                                }
                            }
                        }
                        else
                        {
                            childNode.Visible = visible;
                        }
                    }
                }
            }
            finally
            {
                advTree.EndUpdate();
            }
            MessageHandler.DebugExit();
        }

        private void Filter()
        {
            MessageHandler.DebugEntry();
            // The clear button is enabled by filter text or by "show only set", but not by the
            // internal-keys setting.
            toolStripButtonClearFilter.Enabled = !string.IsNullOrEmpty(toolStripTextBoxDynamicFilter.Text) || menuItemViewShowOnlySet.Checked;
            AdvTree advTree = GetActiveTree();
            Filter(advTree);
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Turns "show only set" off through its click handler, which toggles it and so is called
        /// only when it is checked. Then empties the filter text.
        /// </summary>
        private void toolStripButtonClearFilter_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            if (menuItemViewShowOnlySet.Checked)
                menuItemViewShowOnlySet_Click(sender, e);
            toolStripTextBoxDynamicFilter.Clear();
            EnsureNodeVisible(GetActiveTree());
            MessageHandler.DebugExit();
        }

        private void toolStripTextBoxDynamicFilter_TextChanged(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            Filter();
            EnsureNodeVisible(GetActiveTree());
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Routes the toolbar check box through the menu item's click handler, keeping the menu
        /// item as the single owner of the setting.
        /// </summary>
        private void toolStripCheckBoxKeysWithValues_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            menuItemViewShowOnlySet_Click(sender, e);
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Rebuilds the chip tree with one top-level node per chip name and one child per chip
        /// record; each child's Tag holds its Chip. Returns true only when the provider returns a
        /// non-empty list and every chip is added without an exception. It also sets
        /// mDefaultNodeToSelect for the caller to use.
        /// </summary>
        private bool LoadChips()
        {
            MessageHandler.DebugEntry();
            Cursor saveCursor = Cursor.Current;

            // Check command line for the default chip version label and select it in the chip tree
            string defaultChipVersionLabel = GetCmdLineOptionStr("-system", ""); // No default
            if (string.IsNullOrEmpty(defaultChipVersionLabel))
            {
                // Check the registry for the label persisted from the last run
                defaultChipVersionLabel = mRegistry.GetRegistry(STR_DefaultChipVersionLabel);
            }

            mDefaultNodeToSelect = null;
            bool result = false;
            try
            {
                Cursor = Cursors.WaitCursor;
                advTreeChips.BeginUpdate();
                advTreeChips.Nodes.Clear();

                try
                {
                    List<Chip> chips = mMetadataProvider.GetChips();
                    if (chips != null && chips.Count > 0)
                    {
                        foreach (Chip chip in chips)
                        {
                            // Start by searching for the part number in the existing nodes
                            DevComponents.AdvTree.Node nodePartNumber = advTreeChips.FindNodeByText(chip.Name, true);
                            if (nodePartNumber == null)
                            {
                                // Couldn't find the part number so create a new one
                                nodePartNumber = new DevComponents.AdvTree.Node();
                                nodePartNumber.Text = chip.Name;
                                nodePartNumber.FullRowBackground = true;
                                advTreeChips.Nodes.Add(nodePartNumber);
                            }

                            // Add the combined record of chip and firmware version data as a child to the part number node
                            DevComponents.AdvTree.Node node = new DevComponents.AdvTree.Node();
                            node.Text = chip.RomName;
                            node.Cells.Add(new Cell(chip.SystemVersionLabel));
                            node.Cells.Add(new Cell(chip.BuildDate));
                            node.Cells.Add(new Cell(chip.SystemDescription));
                            node.FullRowBackground = true;
                            node.Tag = chip;
                            // Only the first chip whose SystemVersionLabel matches the default
                            // label, ignoring case, becomes the default selection.
                            if (mDefaultNodeToSelect == null)
                            {
                                if (!string.IsNullOrEmpty(defaultChipVersionLabel)
                                    && chip.SystemVersionLabel.Equals(defaultChipVersionLabel, StringComparison.OrdinalIgnoreCase))
                                {
                                    mDefaultNodeToSelect = node;
                                }
                            }
                            nodePartNumber.Nodes.Add(node);
                        }
                        result = true;
                    }
                }
                catch (Exception ex)
                {
                    // A failure from the provider or while adding nodes is reported here. result
                    // stays false, but the nodes added so far remain in the tree.
                    MessageHandler.DebugBasic("Exception", ex);
                    MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Exception occurred in {0}\r{1}", MethodBase.GetCurrentMethod().Name, ex.Message), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                }

                advTreeChips.EndUpdate();

                // If there is only one Firmware node, open it
                if (advTreeChips.Nodes.Count == 1)
                {
                    advTreeChips.Nodes[0].Expanded = true;
                    // If only one firmware node exists, select it
                    if (advTreeChips.Nodes[0].Nodes.Count == 1)
                    {
                        mDefaultNodeToSelect = advTreeChips.Nodes[0].Nodes[0];
                    }
                }
            }
            finally
            {
                Cursor = saveCursor;
            }
            MessageHandler.DebugExit(result);
            return result;
        }

        private void buttonSelectChip_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            SelectChip();
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Part-number nodes have no Tag, so the select button is enabled only for firmware child
        /// nodes, which carry a Chip.
        /// </summary>
        private void advTreeChips_SelectedIndexChanged(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            DevComponents.AdvTree.Node node = advTreeChips.SelectedNode;
            buttonSelectChip.Enabled = node != null && node.Tag != null;
            MessageHandler.DebugExit();
        }

        private void advTreeChips_DoubleClick(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            SelectChip();
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Writes to the registry only when the label is non-empty and differs from the stored
        /// value. Any failure while writing is logged and ignored.
        /// </summary>
        private void PersistChipSelection(string chipVersionLabel)
        {
            MessageHandler.DebugEntry();
            if (!string.IsNullOrEmpty(chipVersionLabel))
            {
                if (chipVersionLabel != mRegistry.GetRegistry(STR_DefaultChipVersionLabel))
                {
                    try
                    {
                        mRegistry.SetRegistry(STR_DefaultChipVersionLabel, chipVersionLabel);
                    }
                    catch
                    {
                        MessageHandler.DebugBasic(string.Format(CultureInfo.InvariantCulture, "Access to registry key '{0}' was denied.", STR_DefaultChipVersionLabel));
                    }
                }
            }
            MessageHandler.DebugExit();
        }

        private void SelectChip()
        {
            SelectChipAndLoad(null);
        }

        /// <summary>
        /// With a null or empty path this is the interactive chip selection, which ends by asking
        /// the user to load keys. A ".htf" path loads text data and a directory path loads binary
        /// data; any other path loads nothing beyond the blank data. Nothing happens unless the
        /// selected node carries a Tag.
        /// </summary>
        private void SelectChipAndLoad(string loadDataFrom)
        {
            MessageHandler.DebugEntry();
            bool firstLoad = !string.IsNullOrEmpty(loadDataFrom);           // True if loading from a text or binary file
            DevComponents.AdvTree.Node node = advTreeChips.SelectedNode;
            if (node != null && node.Tag != null)
            {
                mChip = node.Tag as Chip;
                if (mChip == null)
                {
                    mChipType = default(XapHelper.ChipTypes);
                }
                else
                {
                    // Only a valid Chip is saved as the next default; a Tag of another type leaves
                    // mChipType at its default value.
                    mChipType = ChipIdToType(mChip.ChipId);
                    // Persist valid chip selection
                    PersistChipSelection(mChip.SystemVersionLabel);
                }

                menuItemViewShowOnlySet.Checked = false;                        // Filtering on keys with values must be turned off when changing chip data source

                // OwningChip is set before LoadBlank, and LoadBlank resets the framework before
                // any file load, so the chip's earlier data does not carry over.
                mFrameworkFacade.OwningChip = mChip;
                mFrameworkFacade.LoadBlank();
                mLoadedFrom = KeyDataSource.DataSourceUnknown;

                if (firstLoad)
                {
                    if (loadDataFrom.EndsWith(".htf", StringComparison.OrdinalIgnoreCase))
                    {
                        if (File.Exists(loadDataFrom))
                        {
                            mFrameworkFacade.LoadText(loadDataFrom, false);
                        }
                        // The HTF source and path are recorded even when the file does not exist
                        // and nothing was loaded. "Show only set" turns on only if the framework
                        // then holds values.
                        mLoadedFrom = KeyDataSource.DataSourceHtfFile;
                        mHtfInputFile = loadDataFrom;
                        menuItemViewShowOnlySet.Checked = mFrameworkFacade.HasValue();
                    }
                    else if (Directory.Exists(loadDataFrom))
                    {
                        mFrameworkFacade.LoadBinary(loadDataFrom, false);
                        mLoadedFrom = KeyDataSource.DataSourceBinFolder;
                        mBinFolderPath = loadDataFrom;
                        // A binary folder load always turns on "show only set".
                        menuItemViewShowOnlySet.Checked = true;
                    }
                }

                // Subsystems and layers are rebuilt for the new chip, and the key editor is
                // cleared, before the UI switches to subsystem mode.
                LoadSubsystems();
                LoadLayers();
                keyEditor1.NodeData = null;
                SetUIMode(UIMode.Subsystem);

                // If loading data from a file then complete the load process and display it
                if (firstLoad)
                {
                    OnFileLoaded();
                }
                else
                {
                    // Get the UI to select the first key in case we need to display a warning message
                    // To prevent issues only process the first key when the tree has been selected
                    advTreeKeys.SelectedNode = FindFirstVisibleKey();
                    layerFilter1.SelectedLayers = PopulatedLayers(advTreeKeys.SelectedNode);
                    Filter();
                    // And ask the user what to do next
                    AskUserToLoadKeys();
                }
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Offers loading from a connected device when CanConnectWith accepts the chip type, and
        /// from an HTF text file otherwise. The matching menu handler is called directly with null
        /// event arguments.
        /// </summary>
        private void AskUserToLoadKeys()
        {
            bool canConnect = CanConnectWith(mChipType);
            if (MessageBox.Show("Use \"File->Load Keys from\" menu option to read chip configuration data, and \"File->Save Keys to\" to write changes.\n\n" +
                                "Would you like to load keys from a " + (canConnect ? "connected device now?" : "HTF format text file now?"),
                                "No chip configuration data loaded", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                == DialogResult.Yes)
            {
                if (canConnect)
                    menuItemFileLoadDevice_Click(this, null);
                else
                    menuItemFileLoadText_Click(this, null);
            }
        }

        /// <summary>
        /// A null subsystem list is reported as a framework error and the key tree is left
        /// unchanged. Otherwise known defaults are recreated before the tree is rebuilt, and the
        /// sort and filter menus are then set up with ProgId ascending.
        /// </summary>
        private void LoadSubsystems()
        {
            MessageHandler.DebugEntry();
            try
            {
                mSubsystems = mMetadataProvider.GetSubsystems(mChip.SystemVersionLabel);
                if (mSubsystems == null)
                {
                    NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, "Failed to retrieve subsystems from metadata");
                }
                else
                {
                    // Get the framework to recreate any known default values
                    mFrameworkFacade.ReloadKnownDefaults(mSubsystems);
                    // Refresh the tree
                    mSkipHighlightRecalc = true;
                    // mSkipHighlightRecalc is set only while the tree is rebuilt.
                    // RefreshSubsystemKeys catches its own exceptions, so the flag is always
                    // cleared afterwards.
                    RefreshSubsystemKeys();
                    mSkipHighlightRecalc = false;

                    InitDynamicMenus(advTreeKeys, (int)KeyColumn.ProgId, eSortDirection.Ascending);                    // Setup the sort and filter menus
                }
            }
            catch (Exception ex)
            {
            	MessageHandler.DebugBasic("Exception", ex);
                MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Exception occurred in {0}\r{1}", MethodBase.GetCurrentMethod().Name, ex.Message), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Builds one top-level node per subsystem and one child node per key. Each child's Tag is
        /// a NodeData wrapping the framework, the subsystem and the key's metadata. With an empty
        /// subsystem list the old nodes are kept, and only the tree's Tag is updated.
        /// </summary>
        private void RefreshSubsystemKeys()
        {
            MessageHandler.DebugEntry();
            Cursor saveCursor = Cursor.Current;
            try
            {
                Cursor = Cursors.WaitCursor;
                // Store the chip on the tree so that further checks in the tree can use it
                advTreeKeys.Tag = mChip;
                if (mSubsystems.Count > 0)
                {
                    advTreeKeys.Nodes.Clear();

                    // Count the number of times each subsystem name occurs to check for duplicates
                    Dictionary<string, int> nameCounts = new Dictionary<string, int> { };

                    // First pass over the subsystems: counts how many share each Name, so the
                    // second pass can tell duplicate names apart.
                    foreach (Subsystem subsystem in mSubsystems)
                    {
                        if (nameCounts.ContainsKey(subsystem.Name))
                        {
                            nameCounts[subsystem.Name]++;
                        }
                        else
                        {
                            nameCounts.Add(subsystem.Name, 1);
                        }
                    }

                    foreach (Subsystem subsystem in mSubsystems)
                    {
                        Node subsystemNode = new Node { Tag = subsystem };
                        int count = 1;
                        // Every name was counted in the first pass, so TryGetValue always
                        // overwrites the initial 1.
                        nameCounts.TryGetValue(subsystem.Name, out count);
                        string subsystemName = !string.IsNullOrEmpty(subsystem.Alias) ? subsystem.Alias : subsystem.Name;
                        // Example: two subsystems named "Audio" each get a count of 2, so they
                        // show as "Audio (<layer>)". The Alias replaces the name when set, but
                        // duplicates are still detected by Name.
                        if (count > 1)
                        {
                            subsystemNode.Text = string.Format(CultureInfo.InvariantCulture, "{0} ({1})", subsystemName, subsystem.Layer);
                        }
                        else
                        {
                            subsystemNode.Text = subsystemName;
                        }
                        subsystemNode.ExpandVisibility = eNodeExpandVisibility.Visible;
                        subsystemNode.FullRowBackground = true;

                        advTreeKeys.Nodes.Add(subsystemNode);
                        // Errors are caught per subsystem. A failing subsystem keeps its empty
                        // node, and the loop goes on with the next one.
                        try
                        {
                            Dictionary<int, Metadata> metadata = mMetadataProvider.GetMetadatas(mChip.SystemVersionLabel, subsystem.Version, subsystem.Type);
                            if (metadata == null)
                            {
                                NodeData.ShowLastFrameworkError(MethodBase.GetCurrentMethod().Name, "Failed to retrieve metadata");
                            }
                            else
                            {
                                try
                                {
                                    advTreeKeys.BeginUpdate();
                                    // Add the normal metadata for this subystem, but in the special case of "raw mode" these are added further below
                                    if (subsystem.Type != SubsystemTypes.RawMode)
                                    {
                                        foreach (Metadata item in metadata.Values)
                                        {
                                            switch (item.AccessRight)
                                            {
                                                case AccessRights.NONE:
                                                    break;
                                                // continue here applies to the enclosing foreach, so
                                                // write-only keys get no node; every other access
                                                // right falls through to node creation.
                                                case AccessRights.WRITE_ONLY:                               // Skip write only keys: "Can be overridden by other layers"
                                                    continue;
                                                case AccessRights.READ_ONLY:
                                                    break;
                                                case AccessRights.READ_WRITE:
                                                    break;
                                                case AccessRights.INIT_ONLY:                                // Now shown in the UI, "Read only after power-up and must be specified within the build"
                                                    break;
                                            }
                                            Node childItem = new Node();
                                            childItem.Text = KeyColumnContent(item, KeyColumn.ProgId);
                                            childItem.Cells.Add(new Cell(KeyColumnContent(item, KeyColumn.Label)));
                                            childItem.Cells.Add(new Cell(KeyColumnContent(item, KeyColumn.PSID)));
                                            NodeData nodeData = new NodeData(mFrameworkFacade, subsystem, item);
                                            childItem.Tag = nodeData;
                                            childItem.Visible = true;                                       // Allow for filtering, with all keys visible by default
                                            subsystemNode.Nodes.Add(childItem);
                                        }
                                    }
                                    // In the case of raw mode the metadata must be processed specially by the NodeData object to add values to each key
                                    MetadataDetails rawDetails = new MetadataDetails("RAW");            // Assume RAW mode only involves register keys
                                    // Runs for every subsystem, not only raw-mode ones. Each
                                    // returned metadata item gets the same "RAW" details object
                                    // before its node is built.
                                    foreach (KeyValuePair<int, Metadata> metadataKvp in mFrameworkFacade.GetPopulatedRawmodeMetadata(subsystem))
                                    {
                                        Metadata item = metadataKvp.Value;
                                        item.SetDetails(rawDetails);
                                        Node childItem = new Node();
                                        childItem.Text = KeyColumnContent(item, KeyColumn.ProgId);
                                        childItem.Cells.Add(new Cell(KeyColumnContent(item, KeyColumn.Label)));
                                        childItem.Cells.Add(new Cell(KeyColumnContent(item, KeyColumn.PSID)));
                                        NodeData nodeData = new NodeData(mFrameworkFacade, subsystem, item);
                                        childItem.Tag = nodeData;
                                        childItem.Visible = true;                                       // Allow for filtering, with all keys visible by default
                                        subsystemNode.Nodes.Add(childItem);
                                    }
                                    // Always make subsystems visible so that empty subsystems can be seen
                                    subsystemNode.Visible = true;
                                }
                                finally
                                {
                                    advTreeKeys.EndUpdate();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageHandler.DebugBasic("Exception", ex);
                            MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Exception occurred in {0}\r{1}", MethodBase.GetCurrentMethod().Name, ex.Message), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                        }
                    }
                    // Finds the first column that has a sort direction and re-sorts the freshly
                    // built nodes by it. Before SortTreeByColumn is called, Ascending is rewritten
                    // to None and Descending to Ascending.
                    for (int i = 0; i < advTreeKeys.Columns.Count; i++)
                    {
                        if (advTreeKeys.Columns[i].SortDirection == eSortDirection.Ascending)
                        {
                            advTreeKeys.Columns[i].SortDirection = eSortDirection.None;
                            SortTreeByColumn(advTreeKeys, i, mMenuItemsSort);
                            break;
                        }
                        else if (advTreeKeys.Columns[i].SortDirection == eSortDirection.Descending)
                        {
                            advTreeKeys.Columns[i].SortDirection = eSortDirection.Ascending;
                            SortTreeByColumn(advTreeKeys, i, mMenuItemsSort);
                            break;
                        }
                    }

                    advTreeKeys.BeginUpdate();
                    // A lone subsystem is left expanded. With several, each node is expanded and
                    // then collapsed again, so all of them end up collapsed.
                    if (advTreeKeys.Nodes.Count == 1)
                    {
                        advTreeKeys.Nodes[0].Expanded = true;
                    }
                    else
                    {
                        for (int i = 0; i < advTreeKeys.Nodes.Count; i++)
                        {
                            advTreeKeys.Nodes[i].Expanded = true;
                            advTreeKeys.Nodes[i].Expanded = false;
                        }
                    }
                    advTreeKeys.EndUpdate();
                    HighlightKeys();
                    layerFilter1.SelectedLayers = PopulatedLayers(advTreeKeys.SelectedNode);
                }
            }
            catch (Exception ex)
            {
                MessageHandler.DebugBasic("Exception", ex);
                MessageBox.Show(string.Format(CultureInfo.InvariantCulture, "Exception occurred in {0}\r{1}", MethodBase.GetCurrentMethod().Name, ex.Message), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
            }
            finally
            {
                Cursor = saveCursor;
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Cancels a change of selection when the key editor reports its edit is not complete. The
        /// check is skipped while mSkipNodeSelectionEvents is set or when no node is selected yet.
        /// </summary>
        private void advTreeKeys_BeforeNodeSelect(object sender, AdvTreeNodeCancelEventArgs e)
        {
            MessageHandler.DebugEntry();
            if (!mSkipNodeSelectionEvents && advTreeKeys.SelectedNode != null)
            {
                e.Cancel = !keyEditor1.ConfirmEditCompleted();
            }
            MessageHandler.DebugExit();
        }
    }
}
