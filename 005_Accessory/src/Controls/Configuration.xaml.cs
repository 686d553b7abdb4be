using System.Collections;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using accyBT;
using accycp;

namespace Accessory.Programming.Software
{
    /// <summary>
    /// The Configuration tab: the device and its codeplug components on the left; for the selected
    /// component, each shown element's label and control (made by Main from resource.lmx) on the right.
    /// </summary>
    public partial class Configuration : UserControl
    {
        /// <summary>
        /// The "Custom Speaker Profile" checkbox of the product that stores that item as a profile
        /// type; Main fills it from and writes it to the element.
        /// </summary>
        public static class SpkProfileUIElements
        {
            public static readonly CheckBox SpkProfileCheckBox = new CheckBox { VerticalAlignment = VerticalAlignment.Center };
        }

        public Configuration()
        {
            InitializeComponent();
        }

        /// <summary>Lays out the elements of the selected component (all of them for the device).</summary>
        private void codeplugTrv_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            Cleanup();
            GroupNode device = (codeplugTrv.ItemsSource as IEnumerable)?.OfType<GroupNode>().FirstOrDefault();
            if (device == null || e.NewValue == null)
            {
                return;
            }
            string component = (e.NewValue as DeviceNode)?.Text;
            foreach (Element el in codeplug.cpDict.Values)
            {
                if (el.product != device.ProductID || !el.show || el.controlLbl == null || el.control == null
                    || (component != null && el.component != component))
                {
                    continue;
                }
                object control = el.control;
                if (el.product == (byte)ProductType.SEP_XPR7350E && el.label == "Custom Speaker Profile" && control is CheckBox)
                {
                    control = SpkProfileUIElements.SpkProfileCheckBox;
                }
                StackPanel row = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 2, 0, 2) };
                row.Children.Add((UIElement)el.controlLbl);
                ((FrameworkElement)control).Margin = new Thickness(10, 0, 0, 0);
                row.Children.Add((UIElement)control);
                itemsPnl.Children.Add(row);
            }
        }

        /// <summary>Frees the element controls from this tab so a later Configuration tab can show them.</summary>
        public void Cleanup()
        {
            foreach (StackPanel row in itemsPnl.Children)
            {
                row.Children.Clear();
            }
            itemsPnl.Children.Clear();
        }
    }
}
