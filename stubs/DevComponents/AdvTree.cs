// Stand-in for the DevComponents AdvTree control: a multi-column tree that draws its column
// headers (text, image, sort mark), nodes and cells (with their cell styles), expands and
// collapses, selects with Before/After events, scrolls, and shows cell tooltips. Only the members
// 002 uses are here. LicenseKey is accepted and ignored.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace DevComponents.AdvTree
{
    /// <summary>
    /// Draws a multi-column tree control and handles its selection, scrolling and input. The shown
    /// columns are laid out left to right, and the visible nodes under expanded parents are
    /// flattened into one list of rows. Painting, hit tests, scrolling and arrow-key moves all read
    /// that row list, starting from the top-row offset that UpdateScrollBar clamps and the scroll
    /// bar drives. Every selection change, whether from the SelectedNode setter, a mouse click or
    /// an arrow key, goes through SelectNode. SelectNode raises BeforeNodeSelect, which can cancel
    /// the change, then AfterNodeSelect and SelectedIndexChanged. While BeginUpdate calls outnumber
    /// EndUpdate calls, NodesChanged skips the scroll-bar update and the repaint.
    /// </summary>
    public class AdvTree : Control, ISupportInitialize
    {
        const int HeaderHeight = 20;
        const int ImageSize = 12;

        readonly VScrollBar mScroll = new VScrollBar();
        readonly ToolTip mToolTip = new ToolTip();
        Node mSelectedNode;
        int mUpdateCount;
        int mTopRow;
        string mShownTooltip;

        public AdvTree()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw |
                     ControlStyles.UserPaint | ControlStyles.Selectable | ControlStyles.StandardDoubleClick, true);
            Nodes = new NodeCollection(this, null);
            Columns = new ColumnHeaderCollection(this);
            Styles = new ElementStyleCollection();
            BackgroundStyle = new ElementStyle();
            BackColor = SystemColors.Window;
            mScroll.Dock = DockStyle.Right;
            mScroll.ValueChanged += (s, e) => { mTopRow = mScroll.Value; Invalidate(); };
            Controls.Add(mScroll);
        }

        public event AdvTreeNodeEventHandler AfterExpand;
        public event AdvTreeNodeCancelEventHandler BeforeExpand;
        public event AdvTreeNodeEventHandler AfterNodeSelect;
        public event AdvTreeNodeCancelEventHandler BeforeNodeSelect;
        public event EventHandler SelectedIndexChanged;

        public NodeCollection Nodes { get; }
        public ColumnHeaderCollection Columns { get; }
        public ElementStyleCollection Styles { get; }
        public ElementStyle BackgroundStyle { get; }
        public ElementStyle NodeStyle { get; set; }
        public NodeConnector NodesConnector { get; set; }
        /// <summary>
        /// Only stored in this stub: headers cannot be dragged to reorder columns, unlike
        /// DevComponents AdvTree, where setting this lets the user move columns.
        /// </summary>
        public bool AllowUserToReorderColumns { get; set; }
        /// <summary>
        /// Only stored in this stub: nodes cannot be dragged anywhere, unlike DevComponents
        /// AdvTree, where this turns on node drag and drop.
        /// </summary>
        public bool DragDropEnabled { get; set; }
        public bool DragDropNodeCopyEnabled { get; set; }
        public int ExpandWidth { get; set; } = 14;
        /// <summary>
        /// Only stored in this stub: no node is highlighted under the mouse, unlike DevComponents
        /// AdvTree, where hot tracking marks the node the pointer is over.
        /// </summary>
        public bool HotTracking { get; set; }
        public string LicenseKey { get; set; }
        public string PathSeparator { get; set; } = "\\";
        public eSelectionStyle SelectionBoxStyle { get; set; }

        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }

        #region Selection and nodes

        /// <summary>
        /// Setting the selection raises BeforeNodeSelect (which may cancel it), then
        /// AfterNodeSelect and SelectedIndexChanged.
        /// </summary>
        public Node SelectedNode
        {
            get { return mSelectedNode; }
            set { SelectNode(value, eTreeAction.Code); }
        }

        public void SelectNode(Node node, eTreeAction action)
        {
            if (node == mSelectedNode)
                return;
            AdvTreeNodeCancelEventArgs before = new AdvTreeNodeCancelEventArgs(action, node);
            BeforeNodeSelect?.Invoke(this, before);
            if (before.Cancel)
                return;
            mSelectedNode = node;
            if (node != null)
                ScrollToNode(node);
            Invalidate();
            AfterNodeSelect?.Invoke(this, new AdvTreeNodeEventArgs(action, node));
            SelectedIndexChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Depth-first search over all nodes for the first whose text matches.</summary>
        public Node FindNodeByText(string text, bool ignoreCase)
        {
            StringComparison cmp = ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
            Stack<Node> pending = new Stack<Node>();
            for (int i = Nodes.Count - 1; i >= 0; i--)
                pending.Push(Nodes[i]);
            while (pending.Count > 0)
            {
                Node node = pending.Pop();
                if (string.Equals(node.Text, text, cmp))
                    return node;
                for (int i = node.Nodes.Count - 1; i >= 0; i--)
                    pending.Push(node.Nodes[i]);
            }
            return null;
        }

        public void BeginUpdate() { mUpdateCount++; }

        public void EndUpdate()
        {
            if (mUpdateCount > 0)
                mUpdateCount--;
            if (mUpdateCount == 0)
                NodesChanged(null);
        }

        /// <summary>Called when nodes, cells or columns change; a removed node drops the selection it holds.</summary>
        internal void NodesChanged(Node removed)
        {
            if (removed != null && mSelectedNode != null)
            {
                for (Node n = mSelectedNode; n != null; n = n.Parent)
                {
                    if (n == removed)
                    {
                        mSelectedNode = null;
                        break;
                    }
                }
            }
            if (mUpdateCount == 0)
            {
                UpdateScrollBar();
                Invalidate();
            }
        }

        internal bool RaiseBeforeExpand(Node node)
        {
            AdvTreeNodeCancelEventArgs e = new AdvTreeNodeCancelEventArgs(eTreeAction.Code, node);
            BeforeExpand?.Invoke(this, e);
            return !e.Cancel;
        }

        internal void RaiseAfterExpand(Node node)
        {
            AfterExpand?.Invoke(this, new AdvTreeNodeEventArgs(eTreeAction.Code, node));
        }

        /// <summary>The nodes shown, top to bottom.</summary>
        internal List<Node> DisplayedNodes()
        {
            List<Node> rows = new List<Node>();
            AddDisplayed(Nodes, rows);
            return rows;
        }

        static void AddDisplayed(NodeCollection nodes, List<Node> rows)
        {
            foreach (Node node in nodes)
            {
                if (!node.Visible)
                    continue;
                rows.Add(node);
                if (node.Expanded)
                    AddDisplayed(node.Nodes, rows);
            }
        }

        internal void ScrollToNode(Node node)
        {
            int row = DisplayedNodes().IndexOf(node);
            if (row < 0)
                return;
            int visibleRows = VisibleRowCount;
            if (row < mTopRow)
                mTopRow = row;
            else if (row >= mTopRow + visibleRows)
                mTopRow = row - visibleRows + 1;
            UpdateScrollBar();
            Invalidate();
        }

        #endregion

        #region Layout and painting

        int RowHeight { get { return Math.Max(Font.Height, NodeStyle?.Font?.Height ?? 0) + 4; } }

        int VisibleRowCount { get { return Math.Max(1, (ClientSize.Height - HeaderHeight) / RowHeight); } }

        void UpdateScrollBar()
        {
            int rows = DisplayedNodes().Count;
            int visibleRows = VisibleRowCount;
            int maxTop = Math.Max(0, rows - visibleRows);
            mTopRow = Math.Max(0, Math.Min(mTopRow, maxTop));
            mScroll.Visible = rows > visibleRows;
            mScroll.Minimum = 0;
            mScroll.LargeChange = visibleRows;
            mScroll.Maximum = Math.Max(0, rows - 1);
            mScroll.Value = mTopRow;
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            UpdateScrollBar();
        }

        /// <summary>The left edge and width of each shown column; a StretchToFill column takes the space left.</summary>
        List<KeyValuePair<int, Rectangle>> ColumnBounds()
        {
            List<KeyValuePair<int, Rectangle>> bounds = new List<KeyValuePair<int, Rectangle>>();
            int available = ClientSize.Width - (mScroll.Visible ? mScroll.Width : 0);
            int x = 0;
            for (int i = 0; i < Columns.Count; i++)
            {
                ColumnHeader column = Columns[i];
                if (!column.Visible)
                    continue;
                int width = Math.Max(column.Width.Absolute, column.MinimumWidth);
                if (column.StretchToFill)
                    width = Math.Max(width, available - x);
                bounds.Add(new KeyValuePair<int, Rectangle>(i, new Rectangle(x, 0, width, HeaderHeight)));
                x += width;
            }
            return bounds;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            g.Clear(Enabled ? BackColor : SystemColors.Control);
            List<KeyValuePair<int, Rectangle>> columns = ColumnBounds();
            Font nodeFont = NodeStyle?.Font ?? Font;

            foreach (KeyValuePair<int, Rectangle> kv in columns)
            {
                ColumnHeader column = Columns[kv.Key];
                Rectangle r = kv.Value;
                g.FillRectangle(SystemBrushes.Control, r);
                ControlPaint.DrawBorder3D(g, r, Border3DStyle.RaisedInner);
                int textRight = r.Right - 4;
                if (column.Image != null)
                {
                    int ix = column.ImageAlignment == eColumnImageAlignment.Right ? r.Right - ImageSize - 4 : r.Left + 4;
                    g.DrawImage(column.Image, new Rectangle(ix, r.Top + (HeaderHeight - ImageSize) / 2, ImageSize, ImageSize));
                    textRight -= ImageSize + 4;
                }
                if (column.SortDirection != eSortDirection.None)
                {
                    int ax = textRight - 8, ay = r.Top + HeaderHeight / 2;
                    Point[] arrow = column.SortDirection == eSortDirection.Ascending
                        ? new[] { new Point(ax, ay + 3), new Point(ax + 8, ay + 3), new Point(ax + 4, ay - 3) }
                        : new[] { new Point(ax, ay - 3), new Point(ax + 8, ay - 3), new Point(ax + 4, ay + 3) };
                    g.FillPolygon(SystemBrushes.ControlDarkDark, arrow);
                    textRight -= 12;
                }
                TextRenderer.DrawText(g, column.Text, Font, new Rectangle(r.Left + 4, r.Top, Math.Max(0, textRight - r.Left - 4), r.Height),
                    SystemColors.ControlText, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine);
            }

            List<Node> rows = DisplayedNodes();
            int rowHeight = RowHeight;
            int width = ClientSize.Width - (mScroll.Visible ? mScroll.Width : 0);
            for (int row = mTopRow, y = HeaderHeight; row < rows.Count && y < ClientSize.Height; row++, y += rowHeight)
            {
                Node node = rows[row];
                bool selected = node == mSelectedNode;
                if (selected)
                    g.FillRectangle(Focused ? SystemBrushes.Highlight : SystemBrushes.ControlLight, new Rectangle(0, y, width, rowHeight));
                int indent = node.Level * ExpandWidth;
                for (int c = 0; c < columns.Count; c++)
                {
                    int colIndex = columns[c].Key;
                    Rectangle r = new Rectangle(columns[c].Value.Left, y, columns[c].Value.Width, rowHeight);
                    if (colIndex == 0)
                    {
                        if (node.HasChildNodes || node.ExpandVisibility == eNodeExpandVisibility.Visible)
                            DrawExpander(g, new Rectangle(r.Left + indent + 2, y + (rowHeight - 9) / 2, 9, 9), node.Expanded);
                        r = new Rectangle(r.Left + indent + 14, y, Math.Max(0, r.Width - indent - 14), rowHeight);
                    }
                    if (colIndex >= node.Cells.Count)
                        continue;
                    Cell cell = node.Cells[colIndex];
                    ElementStyle style = cell.StyleNormal ?? NodeStyle;
                    Font font = style?.Font ?? nodeFont;
                    Color color = selected && Focused ? SystemColors.HighlightText
                        : (style != null && !style.TextColor.IsEmpty ? style.TextColor : ForeColor);
                    TextRenderer.DrawText(g, cell.Text, font, new Rectangle(r.Left + 2, r.Top, Math.Max(0, r.Width - 4), r.Height), color,
                        TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine | TextFormatFlags.NoPrefix);
                }
            }
        }

        static void DrawExpander(Graphics g, Rectangle r, bool expanded)
        {
            g.FillRectangle(SystemBrushes.Window, r);
            g.DrawRectangle(SystemPens.ControlDark, r);
            int my = r.Top + r.Height / 2, mx = r.Left + r.Width / 2;
            g.DrawLine(SystemPens.ControlText, r.Left + 2, my, r.Right - 2, my);
            if (!expanded)
                g.DrawLine(SystemPens.ControlText, mx, r.Top + 2, mx, r.Bottom - 2);
        }

        #endregion

        #region Mouse and keyboard

        /// <summary>The column index and the node (null for the header) at a point.</summary>
        bool HitTest(Point p, out int columnIndex, out Node node, out bool onExpander)
        {
            columnIndex = -1;
            node = null;
            onExpander = false;
            foreach (KeyValuePair<int, Rectangle> kv in ColumnBounds())
            {
                if (p.X >= kv.Value.Left && p.X < kv.Value.Right)
                    columnIndex = kv.Key;
            }
            if (p.Y < HeaderHeight)
                return columnIndex >= 0;
            List<Node> rows = DisplayedNodes();
            int row = mTopRow + (p.Y - HeaderHeight) / RowHeight;
            if (row < 0 || row >= rows.Count)
                return false;
            node = rows[row];
            int indent = node.Level * ExpandWidth;
            onExpander = columnIndex == 0 && p.X >= indent && p.X < indent + 14;
            return true;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            if (e.Button != MouseButtons.Left || !HitTest(e.Location, out int column, out Node node, out bool onExpander))
                return;
            if (node == null)
            {
                if (column >= 0)
                    Columns[column].OnClick();
            }
            else if (onExpander)
            {
                node.Expanded = !node.Expanded;
            }
            else
            {
                SelectNode(node, eTreeAction.Mouse);
            }
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            mTopRow -= Math.Sign(e.Delta) * 3;
            UpdateScrollBar();
            Invalidate();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            string text = null;
            if (HitTest(e.Location, out int column, out Node node, out bool onExpander) && node != null && column >= 0 && column < node.Cells.Count)
                text = node.Cells[column].Tooltip;
            if (text != mShownTooltip)
            {
                mShownTooltip = text;
                if (text == null)
                    mToolTip.Hide(this);
                else
                    mToolTip.Show(text, this, e.X + 12, e.Y + 20, 5000);
            }
        }

        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Up:
                case Keys.Down:
                case Keys.Left:
                case Keys.Right:
                    return true;
            }
            return base.IsInputKey(keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled)
                return;
            List<Node> rows = DisplayedNodes();
            int row = mSelectedNode == null ? -1 : rows.IndexOf(mSelectedNode);
            switch (e.KeyCode)
            {
                case Keys.Down:
                    if (row + 1 < rows.Count)
                        SelectNode(rows[row + 1], eTreeAction.Keyboard);
                    break;
                case Keys.Up:
                    if (row > 0)
                        SelectNode(rows[row - 1], eTreeAction.Keyboard);
                    break;
                case Keys.Right:
                    if (mSelectedNode != null)
                        mSelectedNode.Expanded = true;
                    break;
                case Keys.Left:
                    if (mSelectedNode != null)
                        mSelectedNode.Expanded = false;
                    break;
                default:
                    return;
            }
            e.Handled = true;
        }

        protected override void OnGotFocus(EventArgs e) { base.OnGotFocus(e); Invalidate(); }
        protected override void OnLostFocus(EventArgs e) { base.OnLostFocus(e); Invalidate(); }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                mToolTip.Dispose();
            base.Dispose(disposing);
        }
    }
}
