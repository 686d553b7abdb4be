/*
 * Handles the key tree, the layer filter and the switch between the chip selector and the
 * subsystem key editor on the main configuration form. Selecting a node in advTreeKeys loads
 * metadata details on demand, then sends the key's Metadata to propertyGrid1, its NodeData to
 * keyEditor1 and its populated-layer bitmask to layerFilter1. LoadLayers builds the list of Layer
 * objects and an edit bitmask from the stores reported by mFrameworkFacade. Editing a value
 * recomputes the layer bitmasks, and for AUDIO keys left with no value above the default layer it
 * removes the key node, setting mSkipNodeSelectionEvents so the selection handler stays out of the
 * way. LoadMetadata replaces the metadata provider and framework facade for a database file and,
 * once chips load, calls SetUIMode to enter Chip mode.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using TELDEDOR.HostTools.Common.Controls;
using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using TELDEDOR.HostTools.Common.Dialogs;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.HostTools.Common.Transport;
using TELDEDOR.HostTools.Common.Util;
using TELDEDOR.HostTools.Common.XapHelperClr;
using TELDEDOR.HostTools.ConfigApp.Controls;
using TELDEDOR.Hyd.ConfigurationTools;
using Subsystem = TELDEDOR.Hyd.ConfigurationTools.Subsystem;
using Layer = TELDEDOR.HostTools.ConfigApp.Controls.Layer;
using ColumnHeader = DevComponents.AdvTree.ColumnHeader;

namespace TELDEDOR.HostTools.ConfigApp
{
    public partial class ConfigAppUI : Form
    {

        #region Event actions

        /// <summary>
        /// Top-level nodes carry a Subsystem tag and their children carry a NodeData tag, so the
        /// branch chosen here depends on the depth of the selected node. The whole handler does
        /// nothing while mSkipNodeSelectionEvents is set, which keyEditor1_ValueChanged uses while
        /// it changes the selection itself.
        /// </summary>
        private void advTreeKeys_AfterNodeSelect(object sender, AdvTreeNodeEventArgs e)
        {
            MessageHandler.DebugEntry();
            if (!mSkipNodeSelectionEvents)
            {
                // The cursor is saved before the work so the finally block restores it even when
                // an exception is caught and shown.
                Cursor defaultCursor = Cursor.Current;
                try
                {
                    Cursor = Cursors.WaitCursor;
                    Node treeNode = e.Node;
                    if (null != treeNode && treeNode.Tag is NodeData)
                    {
                        NodeData data = treeNode.Tag as NodeData;
                        // Details are fetched only the first time a key is selected. The call's
                        // result is not assigned, so it is relied on to fill in the Metadata
                        // object it is given before the property grid shows it.
                        if (data.Metadata.Details == null)
                        {
                            mMetadataProvider.GetMetadataDetails(data.Subsystem, data.Metadata);
                        }

                        propertyGrid1.SelectedObject = data.Metadata;
                        propertyGrid1.ExpandAllGridItems();
                        keyEditor1.NodeData = data;

                        // Raw-key subsystems are ADAP_DSP_IDS and AUDIO, and only AUDIO hides the
                        // layer filter. For example, an AUDIO key shows the add button with no
                        // filter, and an ADAP_DSP_IDS key shows both.
                        bool canAddRawKey = (data != null && data.Subsystem != null &&
                                             (data.Subsystem.Type == SubsystemTypes.ADAP_DSP_IDS ||
                                              data.Subsystem.Type == SubsystemTypes.AUDIO));
                        bool isHidingLayers = (data != null && data.Subsystem != null &&
                                               data.Subsystem.Type == SubsystemTypes.AUDIO);

                        // The filter is given only this key's populated layers, not the union
                        // across the tree.
                        layerFilter1.SelectedLayers = PopulatedLayers(treeNode);

                        // For raw-key subsystems the selected layer is reset to Layer.Empty unless
                        // it is LAYER_1, so these keys start on LAYER_1 or on no layer at all.
                        if (canAddRawKey && layerFilter1.SelectedLayer.Index != LayerIndex.LAYER_1)
                        {
                            layerFilter1.SelectedLayer = Layer.Empty;
                        }

                        SetupLayerDisplayArea(canAddRawKey, isHidingLayers);
                        ShowEditLayerText(treeNode, layerFilter1.SelectedLayer);
                    }
                    else
                    {
                        // For a subsystem node the same type rules decide the button and filter
                        // visibility. A null node or any other tag gives false for both, which
                        // hides the add button and shows the filter.
                        bool canAddRawKey = (treeNode != null && treeNode.Tag is Subsystem &&
                                ((treeNode.Tag as Subsystem).Type == SubsystemTypes.ADAP_DSP_IDS ||
                                (treeNode.Tag as Subsystem).Type == SubsystemTypes.AUDIO));
                        bool isHidingLayers = (treeNode != null && treeNode.Tag is Subsystem &&
                                (treeNode.Tag as Subsystem).Type == SubsystemTypes.AUDIO);
                        propertyGrid1.SelectedObject = null;
                        keyEditor1.NodeData = null;
                        // An empty bitvector clears the per-key layer marks while no key is
                        // selected.
                        layerFilter1.SelectedLayers = new BitVector32(0);
                        SetupLayerDisplayArea(canAddRawKey, isHidingLayers);
                        ShowEditLayerText(treeNode, layerFilter1.SelectedLayer);
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions are logged and shown with the handler's name instead of escaping
                    // the event handler.
                    MessageHandler.DebugBasic("Exception", ex);
                    MessageBox.Show(string.Format(CultureInfo.InvariantCulture,
                                "Exception occurred in {0}\r{1}",
                                MethodBase.GetCurrentMethod().Name,
                                ex.Message), AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error,
                                MessageBoxDefaultButton.Button1);
                }
                finally
                {
                    Cursor = defaultCursor;
                }
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// The add button's Visible and Enabled always follow canAddRawKey together, and the layer
        /// filter is hidden only when isHidingLayers is true.
        /// </summary>
        private void SetupLayerDisplayArea(bool canAddRawKey, bool isHidingLayers)
        {
            MessageHandler.DebugEntry();
            layerFilter1.Visible = !isHidingLayers;
            buttonAddNewPsKey.Visible = canAddRawKey;
            buttonAddNewPsKey.Enabled = canAddRawKey;
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Only traces entry and exit; expansion is never cancelled here.
        /// </summary>
        private void advTreeKeys_BeforeExpand(object sender, AdvTreeNodeCancelEventArgs e)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Only traces entry and exit.
        /// </summary>
        private void advTreeKeys_AfterExpand(object sender, AdvTreeNodeEventArgs e)
        {
            MessageHandler.DebugEntry();
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Shared click handler for the tree column headers. It finds the header's column index and
        /// sorts the header's own tree, so one handler can serve both advTreeKeys and advTreeChips.
        /// </summary>
        private void columnHeaderXxxx_Click(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            ColumnHeader header = sender as ColumnHeader;
            if (null != header)
            {
                int iIndex = ColumnIndexFromColumnHeader(header);
                SortTreeByColumn(header.AdvTree, iIndex, mMenuItemsSort);
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// aPsId is overwritten only when the dialog returns OK, so on Cancel the caller keeps its
        /// initial value.
        /// </summary>
        private DialogResult ShowPsStoreKeyDialog(ref int aPsId, Subsystem aActiveSubsystem)
        {
            MessageHandler.DebugEntry();
            DialogResult result = DialogResult.Cancel;
            using (PsStoreKeyDialog dialog = new PsStoreKeyDialog())
            {
                dialog.ActiveSubsystem = aActiveSubsystem;
                result = dialog.ShowDialog();
                if (result == DialogResult.OK)
                {
                    aPsId = dialog.KeyPsId;
                }
            }
            MessageHandler.DebugExit();
            return result;
        }

        private void buttonAddNewPsKey_Click(object sender, EventArgs e)
        {
            //This button is only a valid option for "raw keys"
            //The "raw keys" Subsystems are the only subsystem that does not already contain the maximum possible number of keys
            //Thefore this button is only active on a Subsystem that should not contain every possible key, but can contain additional keys
            MessageHandler.DebugEntry();
            // The target subsystem comes from the selected node's parent when a key is selected,
            // or from the node itself when a subsystem node is selected. With no selection, or a
            // tag that is not a Subsystem, nothing is added.
            Node selectedNode = advTreeKeys.SelectedNode;
            Node parentNode = (selectedNode != null) ? selectedNode.Parent : null;
            Node targetNode = (parentNode != null) ? parentNode : selectedNode;
            Subsystem activeSub = (targetNode != null) ? targetNode.Tag as Subsystem : null;

            if (activeSub != null)
            {
                // val is the initial value written to LAYER_1 for the new key. iPsKeyToAdd starts
                // at 1 and is replaced by the PS id chosen in the dialog.
                string val = "[ 00 00 ]";
                int iPsKeyToAdd = 1;
                if (ShowPsStoreKeyDialog(ref iPsKeyToAdd, activeSub) == DialogResult.OK)
                {
                    //Selected a new key to add to the activeSubsystem, so load the corresponding metadata object for the key
                    SubsystemTypes type = activeSub.Type;
                    // Metadata is looked up by PS id for the current system version and this
                    // subsystem type. A null result ends the operation without adding anything or
                    // marking the form dirty.
                    Metadata mdKey = mMetadataProvider.GetMetadataByPsid(mChip.SystemVersionLabel, type, iPsKeyToAdd);
                    if (mdKey != null)
                    {
                        //Create a new NodeData
                        NodeData newNodeData = new NodeData(mFrameworkFacade, activeSub, mdKey);
                        // The value is written before RefreshSubsystemKeys refetches the tree, so
                        // the rebuilt tree can hold a node for the new key. The search below
                        // selects it only if a node with the metadata's name is found.
                        newNodeData.SetValue(15, 1, LayerIndex.LAYER_1, null, val);

                        //Refetch data for this subsystem
                        RefreshSubsystemKeys();

                        //expand all applicable subsystems
                        //find target child key node and select it
                        advTreeKeys.BeginUpdate();
                        // Every subsystem node is expanded when show-only-set is checked.
                        // Otherwise only the node of the new key's subsystem type is expanded.
                        foreach (Node n in advTreeKeys.Nodes)
                        {
                            Subsystem sub = n.Tag as Subsystem;
                            if (menuItemViewShowOnlySet.Checked || (sub.Type == type))
                            {
                                n.Expanded = true;
                            }
                        }

                        // The search stops at the first match. The break leaves the inner loop,
                        // and the outer loop condition checks bFound, so bFound stays true once a
                        // node matches.
                        bool bFound = false;
                        for (int j = 0; (j < advTreeKeys.Nodes.Count) && (!bFound); j++)
                        {
                            Node n = advTreeKeys.Nodes[j];
                            Subsystem sub = n.Tag as Subsystem;
                            if (sub.Type == type)
                            {
                                foreach (Node keyNode in n.Nodes)
                                {
                                    bFound = ((keyNode.Tag as NodeData).Metadata.Name == mdKey.Name);
                                    if (bFound)
                                    {
                                        //Should attempt to select it
                                        advTreeKeys.SelectedNode = keyNode;
                                        break;
                                    }
                                }
                            }
                        }
                        // Filter runs after EndUpdate so the dynamic filter is applied again to
                        // the rebuilt tree before the new node is scrolled into view.
                        advTreeKeys.EndUpdate();
                        Filter();

                        //Ensure selected node is visible, if it currently exists
                        if (bFound)
                        {
                            advTreeKeys.SelectedNode.EnsureVisible();
                        }

                        //Mark UI dirty
                        mIsDirty = true;
                        RefreshStatusBar();
                    }
                }
            }
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Edits to the key's indexes can change which layers hold values, so the selected key's
        /// bitmask is recomputed. With no selection, only the status bar is refreshed.
        /// </summary>
        private void keyEditor1_IndexesChanged(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            Node selectedNode = advTreeKeys.SelectedNode;
            if (selectedNode != null)
            {
                layerFilter1.SelectedLayers = PopulatedLayers(selectedNode);
            }
            RefreshStatusBar();
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Maps device ids to display names. An unknown id becomes "0x" plus four uppercase hex
        /// digits, for example 3 gives "0x0003" and 255 gives "0x00FF".
        /// </summary>
        private static string DeviceIdToNameStr(ushort aDeviceId)
        {
            switch (aDeviceId)
            {
                case 0:
                    return "ROM";
                case 1:
                    return "OTP";
                case 2:
                    return "SMEM";
                case 4:
                    return "MTP";
                case 15:
                    return "EEPROM";
                default:
                    return "0x" + aDeviceId.ToString("X4");
            }
        }

        /// <summary>
        /// Configures the layer filter display for the chip family, then builds the layer
        /// dictionary: a combined ALL entry, one entry per store with a non-zero DeviceId, and a
        /// BASE_ROM entry. It passes the dictionary, the union of populated layers from
        /// PopulatedLayers() and the edit mask to layerFilter1.ReplaceLayers.
        /// </summary>
        private void LoadLayers()
        {
            MessageHandler.DebugEntry();
            Dictionary<LayerIndex, Layer> layerDict = new Dictionary<LayerIndex, Layer>();

            uint editMask = 0;
            ushort romStoreId = 0;
            // The default format uses only argument 1, so a store with StoreId 3 is named "Layer
            // 3". The FHT format also uses the device name, so device 15 with store 2 gives
            // "EEPROM 0x0002".
            string deviceNameFormat = "Layer {1}";

            if (ChipIsFht(mChipType))
            {
                deviceNameFormat = "{0} 0x{1:X4}";
                layerFilter1.ConfigureDisplayForFht();
            }
            else if (ChipIsCdaNotAmb(mChipType) || ChipIsCda2(mChipType))
            {
                layerFilter1.ConfigureDisplayForCrsAur();
            }
            else if (ChipIsAmb(mChipType))
            {
                layerFilter1.ConfigureDisplayForHyd();
            }
            else if (ChipIsAtl(mChipType))
            {
                layerFilter1.ConfigureDisplayForHyd();
            }
            else
            {
                // An unrecognised chip is reported to the user, but the method still goes on with
                // the Hyd display and builds the layers.
                String message = string.Format(CultureInfo.InvariantCulture, "Unsupported Chip "
                    + "Id 0x{0:X4} found for Chip Name {1} \nSystem Version is {2} \n\n"
                    + "This configuration data is not valid for customer use. \n"
                    + "Upgrade or reinstall with a valid configuration database.", mChip.ChipId,
                    mChip.Name, mChip.SystemVersionLabel);
                MessageHandler.DebugBasic(message);
                MessageBox.Show(message, AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error,
                    MessageBoxDefaultButton.Button1);
                layerFilter1.ConfigureDisplayForHyd();
            }

            // Always include a 'ALL' combined layer.
            layerDict.Add(LayerIndex.ALL, new Layer(LayerIndex.ALL, "ALL (combined)",
                7, 0, 0, -1, false));

            // The loop bound is the smaller of LayerIndex.Highest and the number of stores. For
            // example, if Highest were 6 and there were 4 stores, positions 3 down to 0 would be
            // read.
            int maxPsStoreId = (int)LayerIndex.Highest;

            List<Store> stores = mFrameworkFacade.GetStores();

            if (maxPsStoreId > stores.Count)
            {
                maxPsStoreId = stores.Count;
            }

            // Rip through the list of stores, creating Layer objects and a suitable editMask as we go.
            for (int psStoreId = maxPsStoreId - 1; psStoreId >= 0; psStoreId--)
            {
                Store s = stores[psStoreId];
                if (s.DeviceId > 0)
                {
                    LayerIndex layerIndex = (LayerIndex)psStoreId + 1;
                    layerDict.Add(layerIndex, new Layer(layerIndex, String.Format(deviceNameFormat,
                        DeviceIdToNameStr(s.DeviceId), s.StoreId), s.DeviceId, s.StoreId, s.StoreSize,
                        s.StoreFreeSize, s.Paired));
                    editMask |= (uint)1 << (int)layerIndex;
                }
                else
                {
                    romStoreId = s.StoreId;
                }
            }

            // BASE_ROM is labelled "Device defaults" when the facade reports device defaults.
            // Otherwise it is labelled "ROM defaults" and uses romStoreId, which stays 0 if no
            // store had DeviceId 0.
            if (mFrameworkFacade.HasDeviceDefaults())
            {
                layerDict.Add(LayerIndex.BASE_ROM, new Layer(LayerIndex.BASE_ROM,
                    "Device defaults", 14, 0, 0, -1, false));
            }
            else
            {
                layerDict.Add(LayerIndex.BASE_ROM, new Layer(LayerIndex.BASE_ROM,
                    "ROM defaults", 0, romStoreId, 0, -1, false));
            }

            // Complete any other layer filter setup.
            layerFilter1.ReplaceLayers(layerDict, PopulatedLayers(), editMask);
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Tests the bit at the layer's index. For example, an editMask of 6 (binary 110) makes
        /// layers with index 1 and 2 editable and no others.
        /// </summary>
        private static bool IsLayerEditable(Layer layer, uint editMask)
        {
            return (editMask & (1 << (int)layer.Index)) != 0;
        }

        /// <summary>
        /// ORs the populated-layer bits of every key node. Only two levels are walked, subsystem
        /// nodes and their direct children, and children whose tag is not NodeData are skipped.
        /// </summary>
        BitVector32 PopulatedLayers()
        {
            MessageHandler.DebugEntry();
            int popLayers = 0;
            foreach (Node n in advTreeKeys.Nodes)
            {
                foreach (Node kNode in n.Nodes)
                {
                    NodeData kData = kNode.Tag as NodeData;
                    if (null != kData)
                    {
                        popLayers |= kData.PopulatedLayers.Data;
                    }
                }
            }

            BitVector32 layersBv = new BitVector32(popLayers);
            MessageHandler.DebugExit(layersBv);
            return layersBv;
        }

        /// <summary>
        /// Returns the single key's bitmask. A null node or a node without NodeData gives an empty
        /// bitvector.
        /// </summary>
        private BitVector32 PopulatedLayers(Node keyNode)
        {
            MessageHandler.DebugEntry();
            BitVector32 layersBv = new BitVector32(0);

            if (null != keyNode)
            {
                NodeData kData = keyNode.Tag as NodeData;
                if (null != kData)
                {
                    layersBv = kData.PopulatedLayers;
                }
            }

            MessageHandler.DebugExit(layersBv);
            return layersBv;
        }

        /// <summary>
        /// mIsDirty is taken from the facade's HasValue rather than simply set to true, so the form
        /// can become clean again. Both the tree-wide union and the selected key's bitmask are
        /// refreshed before the AUDIO removal check runs.
        /// </summary>
        private void keyEditor1_ValueChanged(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            mIsDirty = mFrameworkFacade.HasValue();
            Node selectedNode = advTreeKeys.SelectedNode;
            HighlightKeys();
            layerFilter1.PopulatedLayers = PopulatedLayers();
            layerFilter1.SelectedLayers = PopulatedLayers(selectedNode);

            NodeData selectedNodeData = selectedNode.Tag as NodeData;
            bool canAddRawKey = (selectedNodeData.Subsystem.Type == SubsystemTypes.ADAP_DSP_IDS ||
                                 selectedNodeData.Subsystem.Type == SubsystemTypes.AUDIO);
            bool isHidingLayers = (selectedNodeData.Subsystem.Type == SubsystemTypes.AUDIO);

            // raw node which just had it's value cleared
            if (isHidingLayers && !selectedNodeData.HasValuesAboveDefaultLayer)
            {
                mSkipNodeSelectionEvents = true;
                advTreeKeys.SelectedNode = null;
                // The successor is found before Remove, while the node is still attached: the next
                // visible node, or the parent subsystem node if there is none.
                Node successor = selectedNode.NextVisibleNode;
                if (successor == null)
                {
                    successor = selectedNode.Parent;
                }
                selectedNode.Remove();
                // When the successor is null or a subsystem node, the panes are cleared the same
                // way as the selection handler's non-key branch.
                if (successor == null || ! (successor.Tag is NodeData))
                {
                    advTreeKeys.SelectedNode = successor;
                    propertyGrid1.SelectedObject = null;
                    keyEditor1.NodeData = null;
                    layerFilter1.SelectedLayers = new BitVector32(0);
                    SetupLayerDisplayArea(canAddRawKey, isHidingLayers);
                    ShowEditLayerText(selectedNode, layerFilter1.SelectedLayer);
                }
                else
                {
                    // When the successor is a key, the panes are filled the same way as the
                    // selection handler's key branch, but the LAYER_1 reset is not applied.
                    advTreeKeys.SelectedNode = successor;
                    NodeData data = successor.Tag as NodeData;
                    if (data.Metadata.Details == null)
                    {
                        mMetadataProvider.GetMetadataDetails(data.Subsystem, data.Metadata);
                    }

                    propertyGrid1.SelectedObject = data.Metadata;
                    propertyGrid1.ExpandAllGridItems();
                    keyEditor1.NodeData = data;
                    layerFilter1.SelectedLayers = PopulatedLayers(successor);
                    SetupLayerDisplayArea(canAddRawKey, isHidingLayers);
                    ShowEditLayerText(selectedNode, layerFilter1.SelectedLayer);
                }
                // Selection events are handled again only after the replacement selection and the
                // panes are fully set.
                mSkipNodeSelectionEvents = false;
            }
            RefreshStatusBar();
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// The layer change is cancelled unless the key editor confirms that any edit in progress
        /// is completed.
        /// </summary>
        private void layerFilter1_BeforeLayerChanges(object sender, CancelEventArgs e)
        {
            MessageHandler.DebugEntry();
            e.Cancel = !keyEditor1.ConfirmEditCompleted();
            MessageHandler.DebugExit();
        }

        private void layerFilter1_AfterLayerChanged(object sender, LayerEventArgs e)
        {
            MessageHandler.DebugEntry();
            // The editor is switched to the new layer before the highlights and the layer text are
            // refreshed, so those refreshes see the new layer.
            keyEditor1.Layer = e.Layer;

            Cursor oldCursor = Cursor.Current;
            Cursor = Cursors.WaitCursor;

            Node selectedNode = advTreeKeys.SelectedNode;
            HighlightKeys();
            layerFilter1.SelectedLayers = PopulatedLayers(selectedNode);
            ShowEditLayerText(selectedNode, e.Layer);
            Cursor = oldCursor;
            MessageHandler.DebugExit();
        }

        private void layerFilter1_SizeChanged(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            // Stacks the filter under the tree with a 3-pixel gap inside Panel1. For example, a
            // 500-pixel panel and an 80-pixel filter give a 417-pixel tree and a filter top at
            // 420, so the filter ends at 500.
            advTreeKeys.Height = splitContainerSubsystems.Panel1.Height - layerFilter1.Height - 3;
            layerFilter1.Top = advTreeKeys.Height + 3;
            MessageHandler.DebugExit();
        }

        #endregion

        #region app UI

        /// <summary>
        /// Chip shows the chip selector panel, and Subsystem shows the key editor panel.
        /// </summary>
        enum UIMode
        {
            Chip,
            Subsystem,
        }

        /// <summary>
        /// The mode is read from the editor panel's visibility, not from a stored field, so it
        /// always matches the last SetUIMode.
        /// </summary>
        private UIMode GetUIMode()
        {
            if (panelSubsystemEditor.Visible)
            {
                return UIMode.Subsystem;
            }
            else
            {
                return UIMode.Chip;
            }
        }

        /// <summary>
        /// Each call clears the dynamic filter text and shows the filter strip, then swaps panels,
        /// File menu items, default sorting, AcceptButton and window title. Chip mode sorts chips
        /// by release date descending, and Subsystem mode sorts keys by ProgId ascending.
        /// </summary>
        private void SetUIMode(UIMode uiMode)
        {
            MessageHandler.DebugEntry();
            toolStripTextBoxDynamicFilter.Clear();
            toolStripFilter.Visible = true;

            if (uiMode == UIMode.Chip)
            {
                statusStripMessage.Visible = false;
                statusStripLastLoad.Visible = false;
                toolStripCheckBoxKeysWithValues.Visible = false;

                menuItemFileConnection.Visible = false;
                menuItemFileLoad.Visible = false;
                menuItemFileSave.Visible = false;
                menuItemFileCreateStore.Visible = false;
                menuItemFileSep1.Visible = false;
                menuItemFileChangeSystem.Visible = false;

                panelChipSelector.Visible = true;
                panelSubsystemEditor.Visible = false;

                InitDynamicMenus(advTreeChips, (int)ChipColumn.DateReleased, eSortDirection.Descending);

                this.AcceptButton = buttonSelectChip;

                advTreeChips.Enabled = true;
                advTreeChips.Focus();

                // Don't show version label when we aren't looking at a system (actual chip dependent)
                this.Text = AssemblyInfo.Title() + " : " + mCurrentMetadataSourceName;
            }
            else if (uiMode == UIMode.Subsystem)
            {
                statusStripMessage.Visible = true;
                statusStripLastLoad.Visible = true;
                toolStripCheckBoxKeysWithValues.Visible = true;

                menuItemFileConnection.Visible = false;
                menuItemFileLoad.Visible = true;
                menuItemFileSave.Visible = true;
                // Create Store is offered only in Subsystem mode, and only for FHT chips.
                menuItemFileCreateStore.Visible = (mChip != null) && (ChipIsFht(mChipType));
                menuItemFileSep1.Visible = true;
                menuItemFileChangeSystem.Visible = true;

                panelChipSelector.Visible = false;
                panelSubsystemEditor.Visible = true;

                InitDynamicMenus(advTreeKeys, (int)KeyColumn.ProgId, eSortDirection.Ascending);

                // With no AcceptButton, Enter in the key editor no longer clicks buttonSelectChip.
                this.AcceptButton = null;

                advTreeKeys.Enabled = true;
                advTreeKeys.Focus();

                if ((mChip != null) && !string.IsNullOrEmpty(mChip.SystemVersionLabel))
                {
                    this.Text = AssemblyInfo.Title() + " : " + mChip.SystemVersionLabel +
                        " from " + mCurrentMetadataSourceName;
                }
                else
                {
                    this.Text = AssemblyInfo.Title() + " : " + mCurrentMetadataSourceName;
                }
            }

            RefreshStatusBar();
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Looks for three forms in order, all case-insensitive: "option=value", then "option
        /// value", then the first argument ending in fileExt that does not start with "-". For
        /// example, with option "-db" and arguments "-db x.sdb", the first pass finds nothing and
        /// the second returns "x.sdb". An empty "-db=" counts as missing and falls through to the
        /// later forms. Null is returned when no form matches.
        /// </summary>
        static string GetCmdLineOptionStr(string option, string fileExt)
        {
            string optionStr = null;
            string longFormWithEquals = option + "=";
            string[] args = Environment.GetCommandLineArgs();

            foreach (var arg in args)
            {
                if (arg.StartsWith(longFormWithEquals, StringComparison.OrdinalIgnoreCase))
                {
                    optionStr = arg.Substring(longFormWithEquals.Length);
                    break;
                }
            }

            if (string.IsNullOrEmpty(optionStr))
            {
                for (int i = 0; i < args.Length; ++i)
                {
                    if (args[i].Equals(option, StringComparison.OrdinalIgnoreCase))
                    {
                        // An option given as the last argument has no value to take, so this pass
                        // returns nothing.
                        if (i >= args.Length - 1)
                        {
                            break;
                        }

                        optionStr = args[i + 1];
                        break;
                    }
                }
            }

            if (string.IsNullOrEmpty(optionStr) && !string.IsNullOrEmpty(fileExt))
            {
                for (int i = 0; i < args.Length; ++i)
                {
                    if (args[i].EndsWith(fileExt, StringComparison.OrdinalIgnoreCase) && !args[i].StartsWith("-"))
                    {
                        optionStr = args[i];
                        break;
                    }
                }
            }

            return optionStr;
        }

        /// <summary>
        /// The source name, mMetadataProvider and mFrameworkFacade are replaced before the error
        /// checks below, so they point at the new path even when false is returned. Chip mode is
        /// entered only when the facade reports no error and LoadChips succeeds. Every failure path
        /// shows a message and returns false.
        /// </summary>
        private bool LoadMetadata(string metadataDatabasePath)
        {
            MessageHandler.DebugEntry();
            bool result = false;

            if (System.IO.File.Exists(metadataDatabasePath))
            {
                mCurrentMetadataSourceName = metadataDatabasePath;

                mMetadataProvider = new NetMetadataProvider(metadataDatabasePath);
                mFrameworkFacade = new FrameworkFacade(metadataDatabasePath);

                string errStr = mFrameworkFacade.GetLastError();

                if (string.IsNullOrEmpty(errStr))
                {
                    if (LoadChips())
                    {
                        SetUIMode(UIMode.Chip);
                        result = true;
                    }
                    else
                    {
                        string message = string.Format(CultureInfo.InvariantCulture,
                            "No systems found in database: {0}", Path.GetFileName(metadataDatabasePath));
                        MessageHandler.DebugBasic(message);
                        MessageBox.Show(message, AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error,
                            MessageBoxDefaultButton.Button1);
                    }
                }
                else
                {
                    string message = string.Format(CultureInfo.InvariantCulture, "Initialisation error: {0}", errStr);
                    MessageHandler.DebugBasic(message);
                    MessageBox.Show(message, AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error,
                        MessageBoxDefaultButton.Button1);
                }
            }
            else
            {
                string message = string.Format(CultureInfo.InvariantCulture, "Database file '{0}' not found",
                    Path.GetFileName(metadataDatabasePath));
                MessageHandler.DebugBasic(message);
                MessageBox.Show(message, AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error,
                    MessageBoxDefaultButton.Button1);
            }

            MessageHandler.DebugExit(result);

            return result;
        }

        private bool LoadMetadataDialog()
        {
            MessageHandler.DebugEntry();
            bool result = false;

            using (OpenFileDialog openFileDialog = new OpenFileDialog())
            {
                string oldMetadataDatabasePath = "";
                try
                {
                    // If reading the registry value or taking its directory throws, the dialog
                    // falls back to the executable's folder.
                    oldMetadataDatabasePath = mRegistry.GetRegistry(STR_DefaultMetadataDatabase, null);
                    openFileDialog.InitialDirectory = Path.GetDirectoryName(oldMetadataDatabasePath);
                }
                catch
                {
                    openFileDialog.InitialDirectory = Path.GetDirectoryName(Application.ExecutablePath);
                }
                openFileDialog.Title = "Choose a Chip Configuration Database";
                openFileDialog.Filter = "Config Database files (*.sdb)|*.sdb|All files (*.*)|*.*";
                openFileDialog.RestoreDirectory = true;

                if (openFileDialog.ShowDialog(this) == DialogResult.OK)
                {
                    result = LoadMetadata(openFileDialog.FileName);

                    // The user is asked to save the path only after a successful load of a file
                    // whose path differs, compared without regard to case, from the stored one.
                    if (result && (!openFileDialog.FileName.Equals(oldMetadataDatabasePath, StringComparison.InvariantCultureIgnoreCase)))
                    {
                        if (MessageBox.Show("Use this Chip Configuration Database next time?",
                                "Chip Configuration Database has changed", MessageBoxButtons.YesNo,
                                MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.Yes)
                        {
                            try
                            {
                                // A failed registry write is reported as denied access, and the
                                // load result is kept.
                                mRegistry.SetRegistry(STR_DefaultMetadataDatabase, openFileDialog.FileName);
                            }
                            catch
                            {
                                string message = string.Format(CultureInfo.InvariantCulture,
                                    "Access to registry key '{0}' was denied.", STR_DefaultMetadataDatabase);
                                MessageHandler.DebugBasic(message);
                                MessageBox.Show(message,
                                    AssemblyInfo.Title(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                            }
                        }
                    }
                }
            }
            MessageHandler.DebugExit(result);
            return result;
        }

        /// <summary>
        /// Returns true when it is fine to discard the current state. A pending editor edit must be
        /// confirmed first, and then, if mIsDirty is set, the user must answer Yes; No is the
        /// default button.
        /// </summary>
        private bool NoChangesToSave()
        {
            MessageHandler.DebugEntry();
            bool confirmed = (keyEditor1 == null) || keyEditor1.ConfirmEditCompleted();

            if (confirmed && mIsDirty)
            {
                if (MessageBox.Show("Values have not been saved, continue?", AssemblyInfo.Title(),
                        MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) !=
                    DialogResult.Yes)
                {
                    confirmed = false;
                }
            }

            MessageHandler.DebugExit(confirmed);

            return confirmed;
        }

        /// <summary>
        /// Scrolls only when the tree is shown and its selected node's IsVisible is true. It
        /// returns whether it scrolled.
        /// </summary>
        private static bool EnsureNodeVisible(AdvTree advTree)
        {
            MessageHandler.DebugEntry();
            bool ensured = false;

            if (advTree != null && advTree.Visible && advTree.SelectedNode != null && advTree.SelectedNode.IsVisible)
            {
                advTree.SelectedNode.EnsureVisible();
                ensured = true;
            }

            MessageHandler.DebugExit(ensured);
            return ensured;
        }

        #endregion

    }
}
