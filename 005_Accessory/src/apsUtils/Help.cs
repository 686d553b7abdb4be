using System.Windows.Input;
using Accessory.Programming.Software;

namespace apsUtils
{
    /// <summary>The help file the Help command opens; set by Main.helpMain.</summary>
    public static class HelpProvider
    {
        public static string HelpFileName;
    }

    /// <summary>Handlers of the window's command bindings.</summary>
    public static class Commands
    {
        public static void HelpCmdExecute(object sender, ExecutedRoutedEventArgs e)
        {
            Main.helpMain();
        }

        public static void NoCheckingCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }
    }

    public static class Defs
    {
        /// <summary>Product IDs (config column 2) the tool treats specially.</summary>
        public enum ProductIDs
        {
            /// <summary>The product whose "Custom Speaker Profile" is a checkbox (3 = custom).</summary>
            TankAudioDevice = (int)accyBT.ProductType.SEP_XPR7350E,
        }
    }
}
