using System.Windows;
using System.Windows.Controls;

namespace apsUtils
{
    /// <summary>A bool passed by reference: whether a tab shows its close button.</summary>
    public class BoolReference
    {
        public bool Value;

        public BoolReference(bool value)
        {
            Value = value;
        }

        public static implicit operator BoolReference(bool value)
        {
            return new BoolReference(value);
        }
    }

    /// <summary>
    /// A tab item whose header, when closeable, carries an "x" button that raises CloseTab; the
    /// window handles it (CloseableTabItem.CloseTab on the tab control) and removes the tab.
    /// </summary>
    public class CloseableTabItem : TabItem
    {
        public static readonly RoutedEvent CloseTabEvent = EventManager.RegisterRoutedEvent(
            "CloseTab", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(CloseableTabItem));

        public event RoutedEventHandler CloseTab
        {
            add { AddHandler(CloseTabEvent, value); }
            remove { RemoveHandler(CloseTabEvent, value); }
        }

        private readonly BoolReference closeable;
        private StackPanel headerPanel;

        public CloseableTabItem(BoolReference closeable)
        {
            this.closeable = closeable;
        }

        protected override void OnHeaderChanged(object oldHeader, object newHeader)
        {
            base.OnHeaderChanged(oldHeader, newHeader);
            if (closeable == null || !closeable.Value || newHeader == headerPanel)
            {
                return;
            }
            Button closeBtn = new Button { Content = "x", Margin = new Thickness(6, 0, 0, 0), Padding = new Thickness(3, 0, 3, 0), ToolTip = "Close" };
            closeBtn.Click += (s, e) => RaiseEvent(new RoutedEventArgs(CloseTabEvent, this));
            headerPanel = new StackPanel { Orientation = Orientation.Horizontal };
            headerPanel.Children.Add(new ContentPresenter { Content = newHeader, VerticalAlignment = VerticalAlignment.Center });
            headerPanel.Children.Add(closeBtn);
            Header = headerPanel;
        }
    }
}
