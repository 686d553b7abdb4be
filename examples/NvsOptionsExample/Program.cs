// Opens the NVS options dialog with a registry key of its own and prints what came back.
using System;
using System.Windows.Forms;
using TELDEDOR.HostTools.NvsApp;

static class Program
{
    /// <summary>
    /// Windows Forms dialogs expect the main thread to be a single-threaded apartment, so Main
    /// carries STAThread.
    /// </summary>
    [STAThread]
    static void Main()
    {
        // The dialog gets a registry key path under HKEY_CURRENT_USER of its own, and the using
        // block disposes the form only after its values have been read.
        using (var dialog = new NvsOptionsDialog(@"HKEY_CURRENT_USER\Software\NvsOptionsExample"))
        {
            DialogResult result = dialog.ShowDialog();
            Console.WriteLine("Result: {0}", result);
            // Any result other than OK, such as Cancel, ends the program after printing only the
            // result.
            if (result != DialogResult.OK)
                return;
            Console.WriteLine("Flash PIOs: {0} (MISO {1}, CLOCK {2})", dialog.ApplyFlashPios, dialog.FlashPioMiso, dialog.FlashPioClock);
            Console.WriteLine("E2 PIOs: {0} (WP {1}, SCL {2}, SDA {3})", dialog.ApplyE2Pios, dialog.E2PioWp, dialog.E2PioScl, dialog.E2PioSda);
            Console.WriteLine("Device Id: {0} (subsystem {1}, chip select {2})", dialog.ApplyDeviceId, dialog.DeviceSubsystem, dialog.DeviceChipSelect);
            Console.WriteLine("No check before burn: {0}, no verify after burn: {1}", dialog.NoCheckBeforeBurn, dialog.NoVerifyAfterBurn);
            // Each exclusion region prints its start address and octet count in hex, so a region
            // at 4096 of 256 octets shows as 0x1000 + 0x100.
            foreach (NvsOptionsDialog.ExclusionInfo region in dialog.Exclusions)
                Console.WriteLine("Exclude {0}: {1} 0x{2:X} + 0x{3:X}", region.mRegionName, region.mEnabled, region.mStartAddress, region.mNumOctets);
        }
    }
}
