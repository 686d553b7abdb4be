Imports System.IO
Imports System.Text.RegularExpressions
Imports TELDEDOR.HostTools.BlueTest3
Imports TELDEDOR.HostTools.Common.TestControl
Imports Xunit

''' <summary>BlueTest3's jobs (start, pick, execute, continuous run, reset, display and log, faults, about, help, close), each run from the control as the program joins it.</summary>
Public Class JobTests

    <Fact>
    Public Sub Start_RetriesEachSecondUntilTheChipAnswers_ThenListsItsTestsAndTitlesTheWindow()
        ' Bench is opened on port 9 without waiting, while the ports setting maps only port 1 to
        ' the chip, so the first open fails. The variable set below maps port 9 too, and the
        ' control is then expected to fill its list within 2.5 s without any further action from
        ' the test.
        Using app As New BlueTest3App, b As New Bench("cda2", "9", False)
            Assert.True(Bench.WaitFor(Function() b.Output.Contains("Failed to open Usb 9.")))
            Environment.SetEnvironmentVariable("TELDEDOR_TRANSPORT_PORTS", "9=cda2")
            Assert.True(Bench.WaitFor(Function() b.List.Items.Count > 0, 2500))
            Assert.Contains("Chip Family Corvette", b.Output)
            Assert.Equal("CW TX", b.List.SelectedItem)
            Assert.Contains("WIFI TX", b.List.Items.Cast(Of String)())
            ' app is only constructed, never shown, yet its title is checked: the connection made
            ' through the Bench is what sets it.
            Assert.EndsWith(" - Test Command Mode", app.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Start_ARefusedTransportEntryKeepsTheDialogOpenAndTheProgramRunning()
        ' AppBench answers the first transport dialog with an empty port, because Seen is still
        ' empty then. The refusal box is recorded, and the reopened dialog finds Seen non-empty
        ' and gets port 1, which gives exactly these three entries in this order.
        Using a As New AppBench("cda")
            Assert.Equal({"OK on port ''", "Choose a transport, a port and a baud rate.", "OK on port '1'"}, a.Seen)
            Assert.Equal("CW TX", a.Find(Of ListBox)("ListBoxTests").SelectedItem)
        End Using
    End Sub

    <Fact>
    Public Sub Pick_ShowsDefaults_AndATestInvalidForTheChipCannotRun()
        ' BIT ERR1 on this chip shows four default values, and its Execute button stays disabled
        ' with a reason in the output. Picking TXSTART and then Set Freq. trim shows the button
        ' state is worked out again on every pick.
        Using b As New Bench("bc4")
            Dim editors = b.Pick("BIT ERR1")
            Assert.Equal({"2441", "False", "0", "10000"}, editors.Select(Function(e) e.Text))
            Assert.False(b.Find(Of Button)("ButtonExecute").Enabled)
            Assert.Contains("Test disabled: Transport supporting HQ required", b.Output)
            b.Pick("TXSTART")
            Assert.True(b.Find(Of Button)("ButtonExecute").Enabled)
            b.Pick("Set Freq. trim")
            Assert.False(b.Find(Of Button)("ButtonExecute").Enabled)
        End Using
    End Sub

    <Theory>
    <InlineData("cda2")>
    <InlineData("cda")>
    <InlineData("hydra")>
    <InlineData("bc7")>
    <InlineData("bc02")>
    Public Sub Execute_EveryValidTestTheChipOffers_Succeeds(chip As String)
        Using b As New Bench(chip)
            ' Entries starting with "---" are skipped before picking. ToList takes a copy, so the
            ' loop does not walk the live Items collection while tests run.
            For Each name In b.List.Items.Cast(Of String)().Where(Function(n) Not n.StartsWith("---")).ToList()
                b.Pick(name)
                ' A test the chip cannot run leaves Execute disabled, and Run would then report
                ' nothing.
                If Not b.Find(Of Button)("ButtonExecute").Enabled Then Continue For
                Dim report = b.Run(name)
                Assert.NotEmpty(report)
                ' The check is on lowercased text, so "Failed" in any case counts as a failure.
                Assert.DoesNotContain("failed", report.ToLowerInvariant())
                Assert.DoesNotContain("Exception", report)
            Next
            ' Only hydra is expected to have printed this line by the end of the run.
            If chip = "hydra" Then Assert.Contains("Device application disabled", b.Output)
        End Using
    End Sub

    <Fact>
    Public Sub Execute_ContinuousTestPollsUntilAnotherTestRuns()
        Using b As New Bench("cda2")
            b.Run("PACKET RX")
            ' PACKET RX keeps adding "Total Packets received" lines after Run returns, so the test
            ' waits for at least two and checks that the second total is larger.
            Assert.True(Bench.WaitFor(Function() Counts(b.Output, "Total Packets received").Count >= 2, 4000))
            Dim totals = Counts(b.Output, "Total Packets received")
            Assert.True(totals(1) > totals(0))
            b.Run("CW TX")
            ' Starting CW TX must stop the polling: after a 2.2 s idle wait, the count of these
            ' lines has not grown.
            Dim polls = Counts(b.Output, "Total Packets received").Count
            Bench.WaitFor(Function() False, 2200)
            Assert.Equal(polls, Counts(b.Output, "Total Packets received").Count)
        End Using
    End Sub

    <Fact>
    Public Sub Reset_ColdAndWarm_AndAnInvalidHandleReconnects()
        Using b As New Bench("bc7")
            ' ButtonUser1 performs the cold reset and ButtonUser2 the warm one.
            b.Find(Of Button)("ButtonUser1").PerformClick()
            Assert.Contains("Chip cold reset : success", b.Output)
            b.Find(Of Button)("ButtonUser2").PerformClick()
            Assert.Contains("Chip warm reset : success", b.Output)
            ' The engine handle is closed behind the control's back. The next reset then meets an
            ' invalid handle and reconnects, which is why a second "Transport active." line and a
            ' refilled list are awaited before BIT ERR1 runs again.
            Global.TestEngine.closeTestEngine(CType(TestBase.DeviceControl, Device).TestEngineHandle)
            b.Find(Of Button)("ButtonUser1").PerformClick()
            Assert.Contains("Invalid truetest handle. Attempting reconnection", b.Output)
            Assert.True(Bench.WaitFor(Function() Counts(b.Output, "Transport active.").Count = 2 AndAlso b.List.Items.Count > 0, 3000))
            Assert.Contains("BIT ERR1 successful", b.Run("BIT ERR1"))
        End Using
    End Sub

    <Fact>
    Public Sub Display_BerShowsCompactStats_AndLogSavesAndCopiesItsPath()
        Using b As New Bench("cda2")
            ' The log path is kept in the Tag of the filename box. Any old file is deleted so that
            ' what is read comes from this run.
            Dim log = CStr(b.Find(Of TextBox)("TextBoxFilename").Tag)
            If File.Exists(log) Then File.Delete(log)
            b.Find(Of CheckBox)("SaveCheckBox").Checked = True
            ' With Option2 chosen, the BER stats go to the MessageWindowOther pane and the packet
            ' totals stay out of the standard pane.
            b.Find(Of RadioButton)("Option2").PerformClick()
            b.Run("PACKET RX")
            Assert.True(Bench.WaitFor(Function() b.Output("MessageWindowOther").Contains("BER (%):"), 3000))
            Assert.DoesNotContain("Total Packets received", b.Output)
            b.Find(Of CheckBox)("SaveCheckBox").Checked = False
            ' The file is read only after saving has been switched off.
            Assert.Contains("PACKET RX successful", File.ReadAllText(log))
            ' The first item of the filename box's context menu puts the log path on the
            ' clipboard.
            b.Find(Of TextBox)("TextBoxFilename").ContextMenuStrip.Items(0).PerformClick()
            Assert.Equal(log, Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub Faults_ProvokedOnAnHqChip_AreReported()
        Using b As New Bench("hydra")
            ' "2A" goes into the first editor of Provoke Fault. The fault description comes later,
            ' so it is awaited, and the output is shown if the wait fails.
            Assert.Contains("Provoke Fault 0x2A successful", b.Run("Provoke Fault", "2A"))
            Assert.True(Bench.WaitFor(Function() b.Output.Contains("Description: Firmware fault 2A"), 3000), b.Output)
            Assert.Contains("Code: 0x2A", b.Output)
        End Using
    End Sub

    <Fact>
    Public Sub SetFreqTrims_TakesANegativeTrim()
        Using b As New Bench("cda")
            ' The second editor takes the negative trim "-3".
            Assert.Contains("Set Freq. Trims successful", b.Run("Set Freq. Trims", "16", "-3"))
        End Using
    End Sub

    <Fact>
    Public Sub RadioStatus_ShowsTheCsra64105PowerWordsTheTxTestSent_UnderTheirLabels()
        Using b As New Bench("csra64105")
            ' Attenuation 15, magnitude 5, exponent 0: the external word is 0xF5, the internal one 0.
            b.Run("TXDATA1", Nothing, "15")
            Dim status = b.Run("RADIO STATUS FULL")
            ' In multiline mode, "$" after an optional "\r" anchors each value to the end of its
            ' line, so 0 cannot match the start of a longer number. 245 is 0xF5 in decimal.
            Assert.Matches(New Regex("Internal transmission level: +0\r?$", RegexOptions.Multiline), status)
            Assert.Matches(New Regex("External transmission level: +245\r?$", RegexOptions.Multiline), status)
        End Using
    End Sub

    <Fact>
    Public Sub AboutHelpAndClose()
        Using a As New AppBench("cda")
            ' The About box is modal; AppBench's timer records its text in Seen and closes it with
            ' OK.
            a.App.ContextMenu.MenuItems.Cast(Of MenuItem)().First(Function(m) m.Text = "About BlueTest3...").PerformClick()
            Assert.Contains("Version", a.Seen.Last())
            Assert.True(a.Find(Of Button)("ButtonHelp").Enabled)
            a.Find(Of Button)("ButtonClose").PerformClick()
            Assert.True(a.App.IsDisposed)
            ' Clicking Close must dispose the program and also disconnect the device.
            Assert.False(TestBase.DeviceControl.Connected)
        End Using
    End Sub

    ''' <summary>
    ''' Splits the text on CRLF or LF and keeps the lines that start with aLabel. The text after the
    ''' last space is parsed as a Long, and anything unparsable counts as 0. For example, "Total
    ''' Packets received 37" gives 37, and a line ending in a space gives 0.
    ''' </summary>
    Private Shared Function Counts(aText As String, aLabel As String) As List(Of Long)
        Return aText.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith(aLabel)) _
            .Select(Function(l) If(Long.TryParse(l.Substring(l.LastIndexOf(" ") + 1), 0), CLng(l.Substring(l.LastIndexOf(" ") + 1)), 0L)).ToList()
    End Function

End Class
