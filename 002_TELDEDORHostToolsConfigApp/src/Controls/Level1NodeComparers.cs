using System;
using System.Collections;
using System.Globalization;
using DevComponents.AdvTree;

namespace TELDEDOR.HostTools.ConfigApp.Controls
{
    /// <summary>
    /// Orders the nodes of one tree level by the text of one column: numerically when both texts
    /// are numbers (the PSID column), else alphabetically ignoring case.
    /// </summary>
    public class Level1NodeComparer1 : IComparer
    {
        readonly int mColumn;

        public Level1NodeComparer1(int column)
        {
            mColumn = column;
        }

        public virtual int Compare(object x, object y)
        {
            return CompareColumn((Node)x, (Node)y, mColumn);
        }

        internal static int CompareColumn(Node x, Node y, int column)
        {
            string a = column < x.Cells.Count ? x.Cells[column].Text : string.Empty;
            string b = column < y.Cells.Count ? y.Cells[column].Text : string.Empty;
            long na, nb;
            if (long.TryParse(a, NumberStyles.Integer, CultureInfo.InvariantCulture, out na) &&
                long.TryParse(b, NumberStyles.Integer, CultureInfo.InvariantCulture, out nb))
            {
                return na.CompareTo(nb);
            }
            return string.Compare(a, b, StringComparison.CurrentCultureIgnoreCase);
        }
    }

    public class Level1NodeComparer1Reverse : Level1NodeComparer1
    {
        public Level1NodeComparer1Reverse(int column)
            : base(column)
        {
        }

        public override int Compare(object x, object y)
        {
            return -base.Compare(x, y);
        }
    }

    /// <summary>Orders by one column, and nodes equal there by a second column.</summary>
    public class Level1NodeComparer2 : IComparer
    {
        readonly int mColumn;
        readonly int mTieColumn;

        public Level1NodeComparer2(int column, int tieColumn)
        {
            mColumn = column;
            mTieColumn = tieColumn;
        }

        public virtual int Compare(object x, object y)
        {
            int result = Level1NodeComparer1.CompareColumn((Node)x, (Node)y, mColumn);
            return result != 0 ? result : Level1NodeComparer1.CompareColumn((Node)x, (Node)y, mTieColumn);
        }
    }

    public class Level1NodeComparer2Reverse : Level1NodeComparer2
    {
        public Level1NodeComparer2Reverse(int column, int tieColumn)
            : base(column, tieColumn)
        {
        }

        public override int Compare(object x, object y)
        {
            return -base.Compare(x, y);
        }
    }
}
