using System.Windows;

namespace Accessory.Programming.Software
{
    /// <summary>
    /// Asks for the one-character hardware revision when the devices' versions don't give it.
    /// Revision stays null when the dialog is cancelled.
    /// </summary>
    public partial class HardwareRevisionDialog : Window
    {
        public string Revision { get; private set; }

        public HardwareRevisionDialog()
        {
            InitializeComponent();
            Owner = Main.MainHandler.WPFHandler;
            revisionTbx.Focus();
        }

        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            Revision = revisionTbx.Text.Trim();
            DialogResult = true;
        }
    }
}
