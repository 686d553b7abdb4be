Imports TELDEDOR.HostTools.BlueTest3
Imports TELDEDOR.HostTools.Common.TesterInterface
Imports TELDEDOR.HostTools.Common.TesterInterface.LeTesterInterface
Imports Xunit

''' <summary>The LE tester interface jobs from BlueTest3's start (configure, open, tester commands, test mode, closing), and the tester command reader's error paths.</summary>
Public Class JobTests

    ''' <summary>
    ''' Builds uppercase hex with no separators, so the bytes {&amp;H0, &amp;H2C} become "002C" and
    ''' expected replies can be written as compact strings.
    ''' </summary>
    Private Shared Function Hex(aBytes As Byte()) As String
        Return BitConverter.ToString(aBytes).Replace("-", "")
    End Function

    ''' <summary>
    ''' Covers the options dialog opened from the context menu. OK applies the settings at once and
    ''' stores them, reopening the dialog shows them again, and Cancel leaves both the live
    ''' interface and the stored settings as they were.
    ''' </summary>
    <Fact>
    Public Sub Configure_OkSavesAndOpensTheInterface_TheDialogShowsThemAgain_CancelKeepsThem()
        ' Starts disabled on TWO_WIRE, so the OK below has to change both the enabled flag and the
        ' protocol.
        Using r As New Rig(UartProtocol.TWO_WIRE, False)
            Dim shown As String = Nothing
            ' The answer is armed before PerformClick because the dialog is modal, and the rig's
            ' timer answers it from inside the click's message loop.
            r.Answer("LE Tester Interface Options", Sub(f)
                                                        Dim c = f.Controls.OfType(Of TesterInterfaceControl)().First()
                                                        c.TesterIfEnabled = True
                                                        c.TesterIfBaud = 57600
                                                        c.TesterIfProtocol = UartProtocol.HCI
                                                        Rig.Click(f, "OK")
                                                    End Sub)
            r.App.ContextMenu.MenuItems(0).PerformClick()
            Assert.Contains("*** LE TESTER INTERFACE ENABLED ***", r.Output)
            ' Choosing HCI in the dialog decides which interface class gets built.
            Assert.IsType(Of LeTesterInterfaceHci)(r.Control.TesterIf)
            r.Answer("LE Tester Interface Options", Sub(f)
                                                        Dim c = f.Controls.OfType(Of TesterInterfaceControl)().First()
                                                        ' Records what the dialog shows before the edits
                                                        ' below, which Cancel must throw away.
                                                        shown = String.Join(",", c.TesterIfEnabled, c.TesterIfPort = r.DutPort, c.TesterIfBaud, c.TesterIfProtocol)
                                                        c.TesterIfEnabled = False
                                                        c.TesterIfBaud = 9600
                                                        Rig.Click(f, "Cancel")
                                                    End Sub)
            r.App.ContextMenu.MenuItems(0).PerformClick()
            Assert.Equal("True,True,57600,HCI", shown)
            Assert.True(r.Control.TesterIf.Connected)
            ' A new dialog loads the stored settings, so this shows that OK saved enabled and
            ' 57600 and that Cancel did not store False and 9600.
            Using d As New TesterIfDialog
                Assert.Equal("True,57600", String.Join(",", d.TesterIfEnabled, d.TesterIfBaud))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Enabled_PortOpensAtConnection_ReportedAndTitled()
        Using r As New Rig(UartProtocol.HCI)
            Assert.Contains("*** LE TESTER INTERFACE ENABLED ***", r.Output)
            Assert.EndsWith(" - LE Tester Interface Mode", r.App.Text)
        End Using
    End Sub

    <Fact>
    Public Sub HciTester_RunsResetBdAddrRxTxAndTestEnd_ThroughLeDutTe()
        Using r As New Rig(UartProtocol.HCI)
            ' Sends HCI Reset, whose reply is only a status byte.
            Assert.Equal("00", Hex(r.Tester.Hci(&HC03)))
            Assert.Equal("002C1B0A5B0200", Hex(r.Tester.Hci(&H1009)))
            ' Starts the receiver test on channel 19, then sleeps so the simulated chip can count
            ' packets before Test End.
            Assert.Equal("00", Hex(r.Tester.Hci(&H201D, 19)))
            Threading.Thread.Sleep(300)
            Dim ended = r.Tester.Hci(&H201F)
            Assert.Equal(0, ended(0))
            ' The Test End reply is a status byte followed by a 16-bit packet count read from
            ' offset 1. It must be nonzero and must match the count printed in the log.
            Assert.True(BitConverter.ToUInt16(ended, 1) > 0)
            Assert.Contains("Packets received = " & BitConverter.ToUInt16(ended, 1), r.Output)
            Assert.Equal("00", Hex(r.Tester.Hci(&H201E, 19, 37, 0)))
            ' The Test End after a transmitter test reports a count of zero.
            Assert.Equal("000000", Hex(r.Tester.Hci(&H201F)))
            Assert.Contains("BLE TEST TX successful", r.Output)
        End Using
    End Sub

    <Fact>
    Public Sub TwoWireTester_RunsResetRxTestEndWithPacketReportAndLongTx()
        Using r As New Rig(UartProtocol.TWO_WIRE)
            ' Each call passes a command and three fields and gets back a 16-bit reply.
            Assert.Equal(0, r.Tester.TwoWire(0, 0, 0, 0))
            Assert.Equal(0, r.Tester.TwoWire(1, 19, 0, 0))
            Threading.Thread.Sleep(300)
            Dim report = r.Tester.TwoWire(3, 0, 0, 0)
            ' The report carries the &H8000 flag with the packet count in the low 15 bits, so
            ' &H8005 means 5 packets. Being greater than &H8000 therefore requires at least one
            ' packet.
            Assert.True(report > &H8000)
            Assert.Contains("Packets received = " & (report And &H7FFF), r.Output)
            ' A command 0 with nonzero fields goes ahead of the TX. The TX's logged length is then
            ' 200, although its own length field is 8.
            Assert.Equal(0, r.Tester.TwoWire(0, 1, 3, 0))
            Assert.Equal(0, r.Tester.TwoWire(2, 7, 8, 3))
            Assert.Contains("channel 7, length 200, payload 4", r.Output)
            ' After transmitting, the report is the bare flag: &H8000 And &H7FFF = 0 packets.
            Assert.Equal(&H8000, r.Tester.TwoWire(3, 0, 0, 0))
        End Using
    End Sub

    <Fact>
    Public Sub TestModeRequest_DisablesTestsAndResets_DeactivationReconnectsToTestCommandMode()
        Using r As New Rig(UartProtocol.TWO_WIRE)
            Dim execute = r.Find(Of Button)("ButtonExecute")
            ' Tests must be runnable before the tester takes over, so that their disabling below
            ' means something.
            Assert.True(Rig.WaitFor(Function() execute.Enabled))
            r.Tester.TwoWire(0, 0, 0, 0)
            ' A single tester command switches the app into tester mode and disables both test
            ' buttons.
            Assert.True(Rig.WaitFor(Function() Not execute.Enabled AndAlso Not r.Find(Of Button)("ButtonUser1").Enabled))
            Assert.True(r.Control.TesterIf.Initiated)
            r.Unplug()
            Assert.True(Rig.WaitFor(Function() r.Output.Contains("*** LE TESTER INTERFACE DISABLED ***") AndAlso
                                        r.Output.Split({"Transport active."}, StringSplitOptions.None).Length = 3 AndAlso execute.Enabled))
            Assert.EndsWith(" - Test Command Mode", r.App.Text)
            Assert.False(r.Control.TesterIf.Connected)
        End Using
    End Sub

    <Fact>
    Public Sub Reconnecting_AfterALostHandle_ClosesTheOpenInterfaceBeforeOpeningANewOne()
        Using r As New Rig(UartProtocol.HCI)
            Dim before = r.Control.TesterIf
            ' Closes the engine handle behind the app's back, so the next user action finds the
            ' handle lost and reconnects.
            Global.TestEngine.closeTestEngine(CType(TELDEDOR.HostTools.Common.TestControl.TestBase.DeviceControl, Device).TestEngineHandle)
            r.Find(Of Button)("ButtonUser1").PerformClick()
            ' This is a reference comparison: a new interface object must replace the old one, not
            ' merely reopen it.
            Assert.True(Rig.WaitFor(Function() r.Control.TesterIf IsNot before AndAlso r.Control.TesterIf.Connected))
            Assert.False(before.Connected)
            ' The new interface answers on the same pty that the old one had open.
            Assert.Equal("00", Hex(r.Tester.Hci(&HC03)))
        End Using
    End Sub

    <Fact>
    Public Sub Closing_WhileTheTesterIsActive_AsksFirst()
        Using r As New Rig(UartProtocol.HCI)
            ' Makes the tester active, so that closing the app raises the warning.
            r.Tester.Hci(&HC03)
            r.Answer("Warning", Sub(f) Rig.Click(f, "No"))
            r.App.Close()
            ' The answer being consumed proves the warning appeared. Answering No then keeps the
            ' app open and the interface connected.
            Assert.True(r.Answered)
            Assert.True(r.App.Visible)
            Assert.True(r.Control.TesterIf.Connected)
        End Using
    End Sub

    ''' <summary>"|" in aSend is a pause longer than the reader waits for a command's next byte.</summary>
    <Theory>
    <InlineData(UartProtocol.HCI, "01FFFC00", "040E0401FFFC01")>
    <InlineData(UartProtocol.HCI, "02011D200113", "040E04011D2000")>
    <InlineData(UartProtocol.HCI, "011D2000", "040E04011D2012")>
    <InlineData(UartProtocol.HCI, "011D20|011D200113", "040E04011D2000")>
    <InlineData(UartProtocol.HCI, "011D200128", "040E04011D201F")>
    <InlineData(UartProtocol.TWO_WIRE, "3F00", "0001")>
    <InlineData(UartProtocol.TWO_WIRE, "4C|4C00", "0000")>
    <InlineData(UartProtocol.TWO_WIRE, "6800", "0001")>
    Public Sub Reader_UnknownShortOrFailedCommands_AreAnsweredOrDiscarded(protocol As UartProtocol, send As String, reply As String)
        Using r As New Rig(protocol)
            ' Each part is sent separately with a 300 ms pause, so the reader times out on a
            ' fragment before the next part arrives.
            For Each part In send.Split("|"c)
                r.Tester.Send(Enumerable.Range(0, part.Length \ 2).Select(Function(i) Convert.ToByte(part.Substring(2 * i, 2), 16)).ToArray())
                Threading.Thread.Sleep(300)
            Next
            ' Collects whatever arrives within 500 ms. A discarded fragment must add no bytes, so
            ' only the single expected reply may appear.
            Assert.Equal(reply, Hex(r.Tester.Receive(Integer.MaxValue, 500)))
        End Using
    End Sub

End Class
