// Stand-in for the 32feet device picker: a list of the stand-in stack's devices with OK/Cancel.
using System.Linq;
using System.Windows.Forms;
using InTheHand.Net.Bluetooth.Factory;
using InTheHand.Net.Sockets;

namespace InTheHand.Windows.Forms
{
    public class SelectBluetoothDeviceDialog
    {
        public BluetoothDeviceInfo SelectedDevice { get; private set; }

        public DialogResult ShowDialog()
        {
            using (var form = new Form { Text = "Select Bluetooth Device", Width = 320, Height = 240 })
            {
                var list = new ListBox { Dock = DockStyle.Fill, DisplayMember = "DeviceName" };
                // Only the devices named by INTHEHAND_DEVICES are listed, with no radio search as
                // the 32feet picker runs.
                list.Items.AddRange(StandInStack.Devices().Select(d => (object)d.Key).ToArray());
                var ok = new Button { Text = "OK", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
                form.Controls.Add(list);
                form.Controls.Add(ok);
                form.AcceptButton = ok;
                DialogResult result = form.ShowDialog();
                SelectedDevice = list.SelectedItem as BluetoothDeviceInfo;
                return SelectedDevice == null ? DialogResult.Cancel : result;
            }
        }
    }
}
