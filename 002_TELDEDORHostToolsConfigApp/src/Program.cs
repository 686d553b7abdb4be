using System;
using System.Windows.Forms;
using log4net;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;

namespace TELDEDOR.HostTools.ConfigApp
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            // The engine framework's debug and status lines reach its message handlers only; this
            // one hands them to log4net, which the log viewer (Ctrl+Alt+Shift+D) shows.
            ILog log = LogManager.GetLogger(typeof(MessageHandler));
            using (MessageHandler messages = new MessageHandler())
            {
                messages.Debug += (sender, e) => log.Debug(e.Message);
                messages.Status += (sender, e) =>
                {
                    switch ((StatusLevel)e.Level)
                    {
                        case StatusLevel.Error: log.Error(e.Message); break;
                        case StatusLevel.Warning: log.Warn(e.Message); break;
                        default: log.Info(e.Message); break;
                    }
                };
                Application.EnableVisualStyles();
                Application.Run(new ConfigAppUI());
            }
        }
    }
}

// ConfigAppUI.FilterAndChipSelection.cs imports this namespace without using a type from it.
namespace TELDEDOR.HostTools.ConfigApp.Dialogs { }

// ConfigAppUI.FormEvents.cs imports this namespace without using a type from it. It is declared here,
// not in the Common library, where a namespace of that name would hide Microsoft.Win32.Registry.
namespace TELDEDOR.HostTools.Common.Registry { }
