using System;
using System.Windows.Forms;

namespace TELDEDOR.HostTools.ConfigApp
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new ConfigAppUI());
        }
    }
}

// ConfigAppUI.3.cs imports this namespace without using a type from it.
namespace TELDEDOR.HostTools.ConfigApp.Dialogs { }

// ConfigAppUI.6.cs imports this namespace without using a type from it. It is declared here, not in
// the Common library, where a namespace of that name would hide Microsoft.Win32.Registry.
namespace TELDEDOR.HostTools.Common.Registry { }
