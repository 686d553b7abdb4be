using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using TELDEDOR.Hyd.ConfigurationTools;

namespace TELDEDOR.HostTools.ConfigApp.Controls
{
    /// <summary>
    /// The list of workspace layers (ALL, the store layers from the top down, the defaults), of
    /// which one is viewed and edited. A layer holding a value of the selected key is bold; a layer
    /// holding no value at all is grey; layers outside EditableLayerMask are read only. A change the
    /// user makes is first offered to BeforeLayerChanges, which may refuse it; every change of the
    /// selected layer is then told through AfterLayerChanged.
    /// </summary>
    public class LayerFilter : UserControl
    {
        readonly ListView mList = new ListView();
        readonly ColumnHeader mNameColumn = new ColumnHeader { Text = "Layer", Width = 170 };
        readonly ColumnHeader mAccessColumn = new ColumnHeader { Text = "Access", Width = 70 };
        readonly ColumnHeader mSizeColumn = new ColumnHeader { Text = "Size", Width = 0, TextAlign = HorizontalAlignment.Right };
        readonly ColumnHeader mFreeColumn = new ColumnHeader { Text = "Free", Width = 0, TextAlign = HorizontalAlignment.Right };
        Dictionary<LayerIndex, Layer> mLayers = new Dictionary<LayerIndex, Layer>();
        Layer mSelectedLayer = Layer.Empty;
        BitVector32 mPopulatedLayers;
        BitVector32 mSelectedLayers;
        bool mUpdating;

        public LayerFilter()
        {
            mList.Dock = DockStyle.Fill;
            mList.View = View.Details;
            mList.FullRowSelect = true;
            mList.HideSelection = false;
            mList.MultiSelect = false;
            mList.HeaderStyle = ColumnHeaderStyle.Nonclickable;
            mList.Columns.AddRange(new[] { mNameColumn, mAccessColumn, mSizeColumn, mFreeColumn });
            mList.ItemSelectionChanged += List_ItemSelectionChanged;
            Controls.Add(mList);
        }

        public event EventHandler<CancelEventArgs> BeforeLayerChanges;
        public event EventHandler<LayerEventArgs> AfterLayerChanged;

        /// <summary>Bit n set: layer n can be edited.</summary>
        public uint EditableLayerMask { get; set; }

        public IDictionary<LayerIndex, Layer> Layers
        {
            get { return mLayers; }
        }

        /// <summary>Bit 1 &lt;&lt; n set: layer n holds some value.</summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public BitVector32 PopulatedLayers
        {
            set { mPopulatedLayers = value; UpdateItems(); }
        }

        /// <summary>Bit 1 &lt;&lt; n set: layer n holds a value of the selected key.</summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public BitVector32 SelectedLayers
        {
            set { mSelectedLayers = value; UpdateItems(); }
        }

        /// <summary>
        /// The layer viewed; never null. Setting a layer whose index is listed selects the listed one.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Layer SelectedLayer
        {
            get { return mSelectedLayer; }
            set
            {
                Layer listed;
                Layer layer = value ?? Layer.Empty;
                if (mLayers.TryGetValue(layer.Index, out listed))
                {
                    layer = listed;
                }
                bool changed = layer != mSelectedLayer;
                mSelectedLayer = layer;
                ShowSelection();
                if (changed)
                {
                    AfterLayerChanged?.Invoke(this, new LayerEventArgs(layer));
                }
            }
        }

        /// <summary>
        /// Lists a new set of layers. A listed layer viewed keeps its index where it can; otherwise
        /// the highest editable layer (else ALL) is viewed.
        /// </summary>
        public void ReplaceLayers(Dictionary<LayerIndex, Layer> layers, BitVector32 populated, uint editMask)
        {
            mLayers = new Dictionary<LayerIndex, Layer>(layers);
            mPopulatedLayers = populated;
            EditableLayerMask = editMask;

            mUpdating = true;
            mList.BeginUpdate();
            mList.Items.Clear();
            foreach (Layer layer in mLayers.Values.OrderByDescending(l => l.Index))
            {
                ListViewItem item = new ListViewItem(new[] { layer.Name, string.Empty,
                    layer.StoreSize > 0 ? layer.StoreSize.ToString(CultureInfo.InvariantCulture) : string.Empty,
                    layer.FreeSize >= 0 && layer.StoreSize > 0 ? layer.FreeSize.ToString(CultureInfo.InvariantCulture) : string.Empty });
                item.Tag = layer;
                item.UseItemStyleForSubItems = true;
                mList.Items.Add(item);
            }
            mList.EndUpdate();
            mUpdating = false;
            UpdateItems();

            Layer selected;
            if (mSelectedLayer == Layer.Empty || !mLayers.TryGetValue(mSelectedLayer.Index, out selected))
            {
                selected = mLayers.Values.Where(l => IsEditable(l)).OrderByDescending(l => l.Index).FirstOrDefault();
                if (selected == null && !mLayers.TryGetValue(LayerIndex.ALL, out selected))
                {
                    selected = Layer.Empty;
                }
            }
            mSelectedLayer = null;
            SelectedLayer = selected;
        }

        /// <summary>This chip's stores have sizes: the size columns are shown.</summary>
        public void ConfigureDisplayForFht()
        {
            mSizeColumn.Width = 70;
            mFreeColumn.Width = 70;
        }

        public void ConfigureDisplayForCrsAur()
        {
            mSizeColumn.Width = 0;
            mFreeColumn.Width = 0;
        }

        public void ConfigureDisplayForHyd()
        {
            mSizeColumn.Width = 0;
            mFreeColumn.Width = 0;
        }

        bool IsEditable(Layer layer)
        {
            return (int)layer.Index < 32 && (EditableLayerMask & (1u << (int)layer.Index)) != 0;
        }

        static bool Has(BitVector32 bits, LayerIndex index)
        {
            return (int)index >= 0 && (int)index < 31 && bits[1 << (int)index];
        }

        void UpdateItems()
        {
            foreach (ListViewItem item in mList.Items)
            {
                Layer layer = (Layer)item.Tag;
                bool keyHasValue = Has(mSelectedLayers, layer.Index);
                item.SubItems[1].Text = IsEditable(layer) ? "edit" : "read only";
                item.Font = new Font(mList.Font, keyHasValue ? FontStyle.Bold : FontStyle.Regular);
                item.ForeColor = (layer.Index == LayerIndex.ALL || Has(mPopulatedLayers, layer.Index)) ? SystemColors.WindowText : SystemColors.GrayText;
            }
        }

        void ShowSelection()
        {
            mUpdating = true;
            foreach (ListViewItem item in mList.Items)
            {
                item.Selected = item.Tag == mSelectedLayer;
            }
            mUpdating = false;
        }

        void List_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
        {
            if (mUpdating || !e.IsSelected || e.Item.Tag == mSelectedLayer)
            {
                return;
            }
            CancelEventArgs before = new CancelEventArgs();
            BeforeLayerChanges?.Invoke(this, before);
            if (before.Cancel)
            {
                BeginInvokeOrRun(ShowSelection);
                return;
            }
            SelectedLayer = (Layer)e.Item.Tag;
        }

        void BeginInvokeOrRun(Action action)
        {
            if (IsHandleCreated)
            {
                BeginInvoke(action);
            }
            else
            {
                action();
            }
        }
    }
}
