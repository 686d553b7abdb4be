// Stand-in for the DevComponents AdvTree node model (nodes, cells, column headers, events):
// only the members 002 uses, written from its callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using DevComponents.DotNetBar;

namespace DevComponents.AdvTree
{
    public enum eSortDirection { None, Ascending, Descending }
    public enum eTreeAction { Code, Mouse, Keyboard }
    public enum eNodeExpandVisibility { Auto, Visible, Hidden }
    public enum eSelectionStyle { HighlightCells, FullRowSelect }
    public enum eColumnImageAlignment { Left, Right }

    public class AdvTreeNodeEventArgs : EventArgs
    {
        public AdvTreeNodeEventArgs(eTreeAction action, Node node) { Action = action; Node = node; }
        public eTreeAction Action { get; }
        public Node Node { get; }
    }

    public class AdvTreeNodeCancelEventArgs : AdvTreeNodeEventArgs
    {
        public AdvTreeNodeCancelEventArgs(eTreeAction action, Node node) : base(action, node) { }
        public bool Cancel { get; set; }
    }

    public delegate void AdvTreeNodeEventHandler(object sender, AdvTreeNodeEventArgs e);
    public delegate void AdvTreeNodeCancelEventHandler(object sender, AdvTreeNodeCancelEventArgs e);

    public class NodeConnector
    {
        public Color LineColor { get; set; }
    }

    public class Cell
    {
        string mText = string.Empty;
        public Cell() { }
        public Cell(string text) { Text = text; }
        public Node Parent { get; internal set; }
        public string Text { get { return mText; } set { mText = value ?? string.Empty; Parent?.Invalidate(); } }
        public ElementStyle StyleNormal { get; set; }
        public string Tooltip { get; set; }
    }

    public class CellCollection : Collection<Cell>
    {
        readonly Node mOwner;
        internal CellCollection(Node owner) { mOwner = owner; }
        protected override void InsertItem(int index, Cell item) { item.Parent = mOwner; base.InsertItem(index, item); mOwner.Invalidate(); }
    }

    /// <summary>The children of a tree or of a node, in display order.</summary>
    public class NodeCollection : Collection<Node>
    {
        internal readonly AdvTree Tree;
        internal readonly Node Owner;
        internal NodeCollection(AdvTree tree, Node owner) { Tree = tree; Owner = owner; }

        internal AdvTree OwnerTree { get { return Tree ?? Owner?.TreeControl; } }

        protected override void InsertItem(int index, Node item)
        {
            item.Parent = Owner;
            item.mRootTree = Tree;
            base.InsertItem(index, item);
            OwnerTree?.NodesChanged(null);
        }

        protected override void RemoveItem(int index)
        {
            Node node = this[index];
            AdvTree tree = OwnerTree;
            base.RemoveItem(index);
            node.Parent = null;
            node.mRootTree = null;
            tree?.NodesChanged(node);
        }

        protected override void ClearItems()
        {
            AdvTree tree = OwnerTree;
            List<Node> removed = new List<Node>(this);
            base.ClearItems();
            foreach (Node node in removed)
            {
                node.Parent = null;
                node.mRootTree = null;
                tree?.NodesChanged(node);
            }
        }

        public void Sort(IComparer comparer)
        {
            List<Node> nodes = new List<Node>(this);
            nodes.Sort((a, b) => comparer.Compare(a, b));
            Items.Clear();
            foreach (Node node in nodes)
                Items.Add(node);
            OwnerTree?.NodesChanged(null);
        }
    }

    public class Node
    {
        internal AdvTree mRootTree;
        bool mExpanded;
        bool mVisible = true;

        public Node()
        {
            Cells = new CellCollection(this);
            Nodes = new NodeCollection(null, this);
            Cells.Add(new Cell());
        }

        /// <summary>The text of the first cell.</summary>
        public string Text { get { return Cells[0].Text; } set { Cells[0].Text = value; } }
        public CellCollection Cells { get; }
        public NodeCollection Nodes { get; }
        public object Tag { get; set; }
        public Node Parent { get; internal set; }
        public eNodeExpandVisibility ExpandVisibility { get; set; }
        public bool FullRowBackground { get; set; }
        public bool HasChildNodes { get { return Nodes.Count > 0; } }
        public AdvTree TreeControl { get { return Parent != null ? Parent.TreeControl : mRootTree; } }
        internal int Level { get { return Parent == null ? 0 : Parent.Level + 1; } }

        public bool Visible
        {
            get { return mVisible; }
            set { if (mVisible != value) { mVisible = value; Invalidate(); } }
        }

        public bool Expanded
        {
            get { return mExpanded; }
            // Collapsing a node raises no event in this stub; only expanding asks the tree through
            // its BeforeExpand and AfterExpand calls. AdvTree itself also raises BeforeCollapse
            // and AfterCollapse when a node collapses.
            set
            {
                if (mExpanded == value)
                    return;
                AdvTree tree = TreeControl;
                if (value && tree != null && !tree.RaiseBeforeExpand(this))
                    return;
                mExpanded = value;
                Invalidate();
                if (value)
                    tree?.RaiseAfterExpand(this);
            }
        }

        /// <summary>Shown on screen: visible itself, and every parent visible and expanded.</summary>
        public bool IsVisible
        {
            get
            {
                if (!mVisible)
                    return false;
                for (Node p = Parent; p != null; p = p.Parent)
                    if (!p.mVisible || !p.mExpanded)
                        return false;
                return true;
            }
        }

        /// <summary>The node shown after this one, or null.</summary>
        public Node NextVisibleNode
        {
            get
            {
                AdvTree tree = TreeControl;
                if (tree == null)
                    return null;
                List<Node> rows = tree.DisplayedNodes();
                int i = rows.IndexOf(this);
                if (i < 0)
                {
                    // A node that is not shown continues after its nearest shown ancestor.
                    for (Node p = Parent; p != null && i < 0; p = p.Parent)
                        i = rows.IndexOf(p);
                }
                return (i >= 0 && i + 1 < rows.Count) ? rows[i + 1] : null;
            }
        }

        public void Remove()
        {
            if (Parent != null)
                Parent.Nodes.Remove(this);
            else
                mRootTree?.Nodes.Remove(this);
        }

        public void EnsureVisible()
        {
            for (Node p = Parent; p != null; p = p.Parent)
                p.Expanded = true;
            TreeControl?.ScrollToNode(this);
        }

        internal void Invalidate()
        {
            TreeControl?.NodesChanged(null);
        }

        public override string ToString() { return Text; }
    }

    /// <summary>A column width; only the absolute pixel width is used.</summary>
    public class ColumnWidth
    {
        int mAbsolute = 100;
        internal ColumnHeader Owner;
        public int Absolute { get { return mAbsolute; } set { mAbsolute = value; Owner?.Changed(); } }
    }

    public class ColumnHeader
    {
        Image mImage;
        eSortDirection mSortDirection;
        bool mVisible = true;
        string mText = string.Empty;

        public ColumnHeader() { Width = new ColumnWidth { Owner = this }; }
        public ColumnHeader(string text) : this() { Text = text; }

        public event EventHandler Click;

        public AdvTree AdvTree { get; internal set; }
        public string ColumnName { get; set; }
        public string Name { get; set; }
        public bool Editable { get; set; }
        public eColumnImageAlignment ImageAlignment { get; set; }
        public int MinimumWidth { get; set; }
        public bool SortingEnabled { get; set; }
        public bool StretchToFill { get; set; }
        public ColumnWidth Width { get; }
        public IComparer SortComparer { get; set; }
        public IComparer SortComparerReverse { get; set; }
        public string Text { get { return mText; } set { mText = value ?? string.Empty; Changed(); } }
        public Image Image { get { return mImage; } set { mImage = value; Changed(); } }
        public eSortDirection SortDirection { get { return mSortDirection; } set { mSortDirection = value; Changed(); } }
        public bool Visible { get { return mVisible; } set { mVisible = value; Changed(); } }

        internal void Changed() { AdvTree?.NodesChanged(null); }
        internal void OnClick() { Click?.Invoke(this, EventArgs.Empty); }
        public override string ToString() { return Text; }
    }

    public class ColumnHeaderCollection : Collection<ColumnHeader>
    {
        readonly AdvTree mOwner;
        internal ColumnHeaderCollection(AdvTree owner) { mOwner = owner; }
        protected override void InsertItem(int index, ColumnHeader item) { item.AdvTree = mOwner; base.InsertItem(index, item); mOwner.NodesChanged(null); }
    }
}
