using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using TELDEDOR.HostTools.NvsApp;
using Xunit;

public class NvsOptionsDialogTests : IDisposable
{
    private readonly string mKey = @"HKEY_CURRENT_USER\Software\NvsAppTests\" + Guid.NewGuid().ToString("N");
    private string mMessage = "";
    private bool mStayedOpen;

    public void Dispose()
    {
        Registry.CurrentUser.DeleteSubKeyTree(@"Software\NvsAppTests", false);
    }

    private static T C<T>(Form aForm, string aName) where T : Control
    {
        return (T)aForm.Controls.Find(aName, true)[0];
    }

    /// <summary>
    /// Shows the dialog, runs aAction once it is up, presses OK, records any message box text
    /// (closing the box) and whether the dialog stays open, then cancels it if it did.
    /// </summary>
    private DialogResult PressOk(NvsOptionsDialog aDialog, Action<DataGridView> aAction)
    {
        var timer = new Timer { Interval = 300 };
        timer.Tick += (s, e) =>
        {
            foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f != aDialog).ToArray())
            {
                mMessage = (string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
                box.Close();
                return;
            }
            timer.Stop();
            mStayedOpen = aDialog.Visible && aDialog.DialogResult == DialogResult.None;
            aDialog.Close();
        };
        aDialog.Shown += (s, e) =>
        {
            aAction(C<DataGridView>(aDialog, "dataGridExclusions"));
            timer.Start();
            C<Button>(aDialog, "buttonOK").PerformClick();
        };
        return aDialog.ShowDialog();
    }

    [Fact]
    public void OpensWithDefaultsAndGroupsEnableTheirFields()
    {
        using (var dialog = new NvsOptionsDialog(mKey))
        {
            Assert.Equal(new[] { "NV FB4000 19000 False", "NA 0 1000 False", "NA 0 1000 False", "NA 0 1000 False" },
                dialog.Exclusions.Select(x => $"{x.mRegionName} {x.mStartAddress:X} {x.mNumOctets:X} {x.mEnabled}"));
            Assert.Equal(4, dialog.DeviceSubsystem);
            dialog.Shown += (s, e) =>
            {
                foreach (var group in new[] { "FlashPio:numericPioMiso", "E2Pio:numericPioSda", "DeviceId:numericSubsystem" })
                {
                    var names = group.Split(':');
                    Assert.False(C<NumericUpDown>(dialog, names[1]).Enabled);
                    C<CheckBox>(dialog, "checkBoxApply" + names[0]).Checked = true;
                    Assert.True(C<NumericUpDown>(dialog, names[1]).Enabled);
                }
                dialog.Close();
            };
            Assert.Equal(DialogResult.Cancel, dialog.ShowDialog());
        }
    }

    [Fact]
    public void OkReturnsOptionsAndSavesRegionsForTheNextDialog()
    {
        using (var dialog = new NvsOptionsDialog(mKey))
        {
            Assert.Equal(DialogResult.OK, PressOk(dialog, grid =>
            {
                C<CheckBox>(dialog, "checkBoxApplyFlashPio").Checked = true;
                C<NumericUpDown>(dialog, "numericPioMiso").Value = 7;
                C<NumericUpDown>(dialog, "numericPioClock").Value = 5;
                C<CheckBox>(dialog, "checkBoxApplyDeviceId").Checked = true;
                C<NumericUpDown>(dialog, "numericChipSelect").Value = 3;
                C<CheckBox>(dialog, "checkBoxNoVerify").Checked = true;
                grid.Rows[1].SetValues(true, "APP", "20000", "4000");
            }));
            Assert.True(dialog.ApplyFlashPios && dialog.ApplyDeviceId && dialog.NoVerifyAfterBurn);
            Assert.False(dialog.ApplyE2Pios || dialog.NoCheckBeforeBurn);
            Assert.Equal(new short[] { 7, 5, 4, 3 }, new[] { dialog.FlashPioMiso, dialog.FlashPioClock, dialog.DeviceSubsystem, dialog.DeviceChipSelect });
            Assert.Equal("APP", dialog.Exclusions[1].mRegionName);
        }
        using (var next = new NvsOptionsDialog(mKey))
        {
            var region = next.Exclusions[1];
            Assert.Equal((true, "APP", 0x20000u, 0x4000u), (region.mEnabled, region.mRegionName, region.mStartAddress, region.mNumOctets));
            Assert.Equal("NA", next.Exclusions[2].mRegionName);
        }
    }

    [Theory]
    [InlineData("Flash", "Flash PIOs must be different", "")]
    [InlineData("E2", "E2 PIOs must be different", "")]
    [InlineData("Cell", "", "Start address (0x) must be a hexadecimal number <= 0x7FFFFFFF, divisible by 2")]
    [InlineData("Region", "", "Start address + length must be <= 0x80000000")]
    public void BadOptionsAreRefusedAndTheDialogStaysOpen(string aCase, string aMessage, string aRowError)
    {
        var dialog = new NvsOptionsDialog(mKey);
        Assert.Equal(DialogResult.Cancel, PressOk(dialog, grid =>
        {
            if (aCase == "Flash" || aCase == "E2")
                C<CheckBox>(dialog, "checkBoxApply" + aCase + "Pio").Checked = true;
            if (aCase == "Cell")
            {
                grid.CurrentCell = grid.Rows[0].Cells[2];
                grid.BeginEdit(true);
                grid.EditingControl.Text = "XYZ";
            }
            if (aCase == "Region")
                grid.Rows[0].Cells[3].Value = "7FFFFFF0";
        }));
        Assert.True(mStayedOpen);
        Assert.Equal(aMessage, mMessage);
        Assert.Equal(aRowError, C<DataGridView>(dialog, "dataGridExclusions").Rows[0].ErrorText);
        Assert.Null(Registry.GetValue(mKey + @"\Advanced Options\ExcludeRegion0", "Enable", null));
        dialog.Dispose();
    }
}
