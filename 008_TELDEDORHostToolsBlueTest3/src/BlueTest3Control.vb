' A Windows Forms test control that connects a Device engine to a shared test-control base class.
' It builds the list of radio, configuration and peripheral tests from the connected chip's
' properties, checks each test against HQ support before running it, and reports outcomes to the
' console. It can also drive an LE tester interface over a serial port. The constructor binds the
' Device through DeviceControl, and the Transport setter feeds both the engine and the base class.
' Connection success, tester-interface events and resets all work through the same enable/disable,
' ResetTests and ReConnect helpers, and the shared ModeChange event is raised whenever the mode
' may have changed.
Imports TELDEDOR.HostTools.Common.Transport
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.XapHelperClr
Imports TELDEDOR.HostTools.Common.TesterInterface

Public Class BlueTest3Control

#Region "Members"
    ''' <summary>
    ''' Stays Nothing until OpenTesterIf first runs and is not cleared by CloseTesterIf, so later
    ''' code checks Connected or Initiated rather than only testing for Nothing.
    ''' </summary>
    Private mTesterIf As LeTesterInterface = Nothing
    ''' <summary>
    ''' A single dialog instance lives as long as the control, so its enabled flag, protocol, port
    ''' and baud persist between ConfigureTesterIf calls and are reused when ConnectionSuccess
    ''' reopens the interface.
    ''' </summary>
    Private ReadOnly mTesterIfDialog As New TesterIfDialog

#End Region

    Public Sub New()
        InitializeComponent()

        ' The Device is given this control, and assigning it through TestEngine stores it in the
        ' base DeviceControl, so the base framework and this class share one engine instance.
        TestEngine = New Device(Me)
        ButtonUser1.Text = "Cold Reset"
        ButtonUser2.Text = "Warm Reset"
        Option1.Text = "Standard"
        Option2.Text = "BER"
    End Sub

#Region "Business logic - Properties"
    ''' <summary>
    ''' Shadows hides the base property, and the attributes keep it out of the designer and its
    ''' serialization; the setter passes the transport to the engine first and then to the base
    ''' class.
    ''' </summary>
    <ComponentModel.Browsable(False), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Shadows Property Transport As ITransport
        Get
            Return (MyBase.Transport)
        End Get
        Set(value As ITransport)
            TestEngine.Transport = value
            MyBase.Transport = value
        End Set
    End Property

    ''' <summary>
    ''' Shared, so it can run before any control exists. It probes the engine library by asking for
    ''' the last error on handle 0, which should return -1. It returns False and sets aErrorMessage
    ''' on any other value or any exception, and leaves aErrorMessage untouched on success.
    ''' </summary>
    Public Shared Function IsDllValid(ByRef aErrorMessage As String) As Boolean
        Dim LeResonse As Boolean

        Try
            ''The DLL returns its in error if an invalid handle is attempted. Use this to test the dll
            Dim LeErrorQuery As Integer = Global.TestEngine.teGetLastError(0UI)
            ''Expect error code -1 with the returned signed integer
            LeResonse = BitConverter.ToInt32(BitConverter.GetBytes(LeErrorQuery), 0) = -1
            If (Not LeResonse) Then
                aErrorMessage = String.Format("Unexpected response from '{0}'", "TestEngine.dll")
            End If
        Catch ex As Exception

            ' LeResonse keeps its default False here, so any exception from the probe makes the
            ' function report the library as invalid.
            aErrorMessage = ex.Message
        End Try

        Return LeResonse

    End Function

    ''' <summary>
    ''' A typed view over the base DeviceControl; the CType throws if DeviceControl ever holds
    ''' something other than a Device.
    ''' </summary>
    Private Property TestEngine As Device
        Get
            Return CType(DeviceControl, Device)
        End Get
        Set(value As Device)
            DeviceControl = value
        End Set
    End Property

    Public ReadOnly Property TesterIf As LeTesterInterface
        Get
            Return mTesterIf
        End Get
    End Property

#End Region

#Region "Business logic - Controls"
    ''' <summary>
    ''' Shared, so subscribers attach at type level and receive events from every instance, with the
    ''' raising control passed as sender.
    ''' </summary>
    Public Shared Event ModeChange As EventHandler

    ''' <summary>
    ''' The reset runs before the base handler, so the base handler sees the device after the cold
    ''' reset.
    ''' </summary>
    Protected Overrides Sub OnButtonUser1Click(e As EventArgs)
        ResetDevice(Device.ResetType.NORMAL_COLD)
        MyBase.OnButtonUser1Click(e)
    End Sub

    Protected Overrides Sub OnButtonUser2Click(e As EventArgs)
        ResetDevice(Device.ResetType.WARM)
        MyBase.OnButtonUser2Click(e)
    End Sub

    Private Sub BlueTest3Control1_ConnectionSuccess(sender As Object, e As EventArgs) Handles MyBase.ConnectionSuccess
        ' Multi chips lose the warm reset. An Atlas chip keeps the cold reset button's earlier
        ' state and text.
        If TestEngine.ChipIsMulti Then
            ButtonUser2.Visible = False
            If Not TestEngine.ChipType = XapHelper.ChipTypes.ChipAtlas Then
                ButtonUser1.Visible = True
                ButtonUser1.Text = "Reset"
            End If
        End If
        ' Close followed by Open rebuilds the interface with a new LeDutTe over the current engine
        ' after each connection; CloseTesterIf does nothing if the interface was not connected.
        If mTesterIfDialog.TesterIfEnabled Then
            CloseTesterIf()
            OpenTesterIf()
        End If
        ' Raised after every connection, even with the tester interface disabled, so listeners
        ' always refresh.
        OnModeChange()

    End Sub

    ''' <summary>
    ''' Callback from the tester interface. Every event first stops the running test. Accepted and
    ''' deactivated events reset the tests. Deactivation tears the interface down and reconnects.
    ''' Every other event, including acceptance, disables local tests and both user buttons until
    ''' CloseTesterIf enables them again.
    ''' </summary>
    Private Sub TifEventHandler(aEventType As LeTesterInterface.TifEvent)
        StopCurrentTest()
        If aEventType = LeTesterInterface.TifEvent.TEST_MODE_REQUEST_ACCEPTED OrElse aEventType = LeTesterInterface.TifEvent.TEST_MODE_DEACTIVATED Then
            ResetTests()
        End If
        If aEventType = LeTesterInterface.TifEvent.TEST_MODE_DEACTIVATED Then
            CloseTesterIf()
            [ReConnect]()
            ResetUI()
        Else
            EnableTests(False)
            EnableControl(ButtonUser1, False)
            EnableControl(ButtonUser2, False)
        End If
    End Sub

    ''' <summary>
    ''' The result of Reset picks the path. A result of 1 resets the tests and re-enables the
    ''' buttons. A result of 0 only re-enables the buttons. Any other value, such as -1, is reported
    ''' as an invalid handle and triggers ReConnect, and the buttons are not re-enabled here.
    ''' </summary>
    Private Sub ResetDevice(aResetType As Device.ResetType)
        ' Buttons are disabled and the wait cursor is shown before the test is stopped and the
        ' blocking reset call runs, so no second action can start meanwhile.
        EnableButtons(False)
        Cursor = Cursors.WaitCursor
        StopCurrentTest()
        Dim ResetResult As Integer = TestEngine.Reset(aResetType)
        If (ResetResult = 1) Or (ResetResult = 0) Then
            If ResetResult = 1 Then
                ResetTests()
            End If
            Cursor = Cursors.Default
            EnableButtons(True)
        Else
            Cursor = Cursors.Default
            Report(IReporter.ReportWindows.CONSOLE, "Invalid truetest handle. Attempting reconnection")
            [ReConnect]()
        End If
    End Sub
#End Region

#Region "Tester Interface"

    Private Sub TesterIfReport(aMessage As String)
        Report(IReporter.ReportWindows.TESTER_IF, aMessage)
    End Sub

    ''' <summary>
    ''' The warning appears only when an interface exists and is Initiated; declining leaves
    ''' everything as it was. Otherwise the interface is always closed before the dialog opens, so
    ''' leaving it disabled in the dialog ends with no interface open.
    ''' </summary>
    Public Sub ConfigureTesterIf()
        Dim configure = True
        If (mTesterIf IsNot Nothing) Then
            If (mTesterIf.Initiated) Then
                If (MessageBox.Show("Tester interface is active. Reconfiguring will cause any running tests to terminate, and may cause the test equipment to report errors." & vbNewLine & " Continue?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes) Then
                    configure = False
                End If
            End If
        End If
        If configure Then
            CloseTesterIf()
            mTesterIfDialog.ShowDialog()
            If (mTesterIfDialog.TesterIfEnabled) Then
                OpenTesterIf()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Protocol TWO_WIRE selects the two-wire class, and any other value selects HCI. If Open fails
    ''' to connect, no banner or ModeChange is produced, and mTesterIf still holds the unconnected
    ''' instance.
    ''' </summary>
    Private Sub OpenTesterIf()
        Dim TesterIfLeDut As New LeDutTe(AddressOf TesterIfReport, TestEngine)
        If (mTesterIfDialog.TesterIfProtocol = LeTesterInterfaceTwoWire.UartProtocol.TWO_WIRE) Then
            mTesterIf = New LeTesterInterfaceTwoWire(AddressOf TesterIfReport, AddressOf TifEventHandler, TesterIfLeDut)
        Else
            mTesterIf = New LeTesterInterfaceHci(AddressOf TesterIfReport, AddressOf TifEventHandler, TesterIfLeDut)
        End If
        mTesterIf.Open(mTesterIfDialog.TesterIfPort, mTesterIfDialog.TesterIfBaud)
        If mTesterIf.Connected Then
            Report(IReporter.ReportWindows.TESTER_IF, "*** LE TESTER INTERFACE ENABLED ***")
            OnModeChange()
        End If
    End Sub

    ''' <summary>
    ''' Acts only on a connected interface, so calling it again when already closed does nothing. It
    ''' reverses the lockout applied by TifEventHandler and raises ModeChange.
    ''' </summary>
    Private Sub CloseTesterIf()
        If mTesterIf IsNot Nothing Then
            If mTesterIf.Connected Then
                mTesterIf.Close()
                EnableTests(True)
                EnableControl(ButtonUser1, True)
                EnableControl(ButtonUser2, True)
                Report(IReporter.ReportWindows.TESTER_IF, "*** LE TESTER INTERFACE DISABLED ***")
                OnModeChange()
            End If
        End If
    End Sub

    Private Sub OnModeChange()
        RaiseEvent ModeChange(Me, New EventArgs)
    End Sub

#End Region

#Region "Basic Test Execution"


    ''' <summary>
    ''' Starts from the test's own validity. For any subclass of TestBase it also rejects tests that
    ''' require HQ on a chip without HQ support. An object whose type is exactly TestBase skips the
    ''' chip check.
    ''' </summary>
    Protected Overrides Function IsTestValid(aTheTest As TestBase) As Boolean
        Dim result As Boolean = aTheTest.GetExecuteValidity()

        If result AndAlso aTheTest.GetType().IsSubclassOf(GetType(TestBase)) Then
            'Extra chip dependent checks
            Dim LeTest As Test = CType(aTheTest, Test)  'NOTE: Ensure BlueTest tests are derived from Test, to inherit property RequiresHq

            If LeTest.RequiresHq And (Not TestEngine.ChipSupportsHq) Then
                result = False
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Makes the same decision as IsTestValid but also writes the reason to the tester-interface
    ''' window when HQ is the cause.
    ''' </summary>
    Protected Overrides Function ReportTestValidity(aTheTest As TestBase) As Boolean
        Dim result As Boolean = aTheTest.GetExecuteValidity()

        If result AndAlso aTheTest.GetType().IsSubclassOf(GetType(TestBase)) Then
            'Extra chip dependent checks and warnings
            Dim LeTest As Test = CType(aTheTest, Test)  'NOTE: Ensure BlueTest tests are derived from Test, to inherit property RequiresHq

            ' This condition is the negation of the one in IsTestValid. For example, RequiresHq
            ' True with ChipSupportsHq False falls to the Else branch, while any other combination
            ' keeps the base result.
            If (Not LeTest.RequiresHq) Or (TestEngine.ChipSupportsHq) Then
                'All is ok, no warning required and use result from base execute validity test
            Else
                Report(IReporter.ReportWindows.TESTER_IF, "Test disabled: Transport supporting HQ required")
                result = False
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' The base class treats only a chip version result of exactly 1 as successful configuration.
    ''' </summary>
    Protected Overrides Function ConfigureDevice() As Boolean
        Return (TestEngine.GetChipVersion = 1)

    End Function

    ''' <summary>
    ''' Builds the test list in display order, with NoTest.Instance entries acting as separators.
    ''' Example: a non-multi family 1 chip without QHci gets the legacy radio tests, CfgLoLvlTest,
    ''' CfgTxPaAttenTest, GetFreqOffsetTest, SetHcFreqTrimTestReg, ProvokeFaultTest, CtsRtsLbTest
    ''' and DeepSleepTest.
    ''' </summary>
    Protected Overrides Sub DefineTests()
        Dim isFamily4Or5 As Boolean = False

        Select Case TestEngine.ChipFamily
            Case 4, 5
                isFamily4Or5 = True

            Case Else
                'Other chip types assumed not to use these functions 
        End Select

        If TestEngine.ChipUsesQHci Then
            AddTest(New RadTxCwStartTest())
            AddTest(New RadTxContStartTest())
            AddTest(New RadRxContStartTest())
            AddTest(New RadTxPktStartTest())
            AddTest(New RadRxPktStartTest())
            AddTest(New RadQhsStartTest())
            AddTest(New RadLeTxBurstTest())
            AddTest(New RadTxEnhancedTest())
            AddTest(New RadRxEnhancedTest())
            AddTest(New RadStopTest())
            AddTest(NoTest.Instance)

            ' Family 5 uses the Cda2 power-table tests, and every other QHci family uses the Cda
            ' versions.
            If TestEngine.ChipFamily = 5 Then
                AddTest(New RadPowerTableGetTestCda2())
                AddTest(New RadPowerTableSetTestCda2())
            Else
                AddTest(New RadPowerTableGetTestCda())
                AddTest(New RadPowerTableSetTestCda())
            End If
            AddTest(New RadSetAfhChannels())
        Else
            'Legacy (QCS) radio test support
            AddTest(New PauseTest())
            AddTest(New RadioStatusFullTest())
            AddTest(NoTest.Instance)
            AddTest(New TxStartTest())
            AddTest(New TxData1Test())
            AddTest(New TxData2Test())
            AddTest(New TxData3Test())
            AddTest(New TxData4Test())
            AddTest(NoTest.Instance)
            AddTest(New RxStart1Test())
            AddTest(New RxStart2Test())
            AddTest(New RxData1Test())
            AddTest(New RxData2Test())
            AddTest(New Ber1Test())
            AddTest(New Ber2Test())
            AddTest(NoTest.Instance)
            AddTest(New LoopBackTest())
            AddTest(New BerLoopBackTest())
        End If

        AddTest(NoTest.Instance)
        AddTest(New EnableDutModeTest())
        AddTest(NoTest.Instance)

        If (Not TestEngine.ChipUsesQHci) Then
            'Legacy (QCS) test support
            AddTest(New CfgFreqTest())
            AddTest(New CfgFreqMsTest())
            AddTest(New CfgPktTest())
            AddTest(New CfgBerTest())
            AddTest(New CfgTxIfTest())
            AddTest(New CfgUapLapTest())
            AddTest(New CfgIqTrimTest())
            AddTest(New CfgTxTrimTest())
            If TestEngine.ChipFamily = 1 then
                'Bc has extra trim and power settings
                AddTest(New CfgLoLvlTest())
                AddTest(New CfgTxPaAttenTest())
            end if
            AddTest(New CfgHoppingSeqTest())
            'The new power table configuration test depends on transports supporting HQ. So moved into non HQ section of test configuration.
            AddTest(New CfgTxPowerTest())
            AddTest(NoTest.Instance) 'Place holder to keep device dependent tests grouped
        End If

        'Now add radio type tests
        if TestEngine.ChipIsMulti andalso (TestEngine.ChipType >= XapHelper.ChipTypes.CHIP_TYPE_AURA2)
            'Extra test(s) executing <HQ/legacy> BLE vs BCH
            AddTest(New BleRadioTxTestEnhanced())
            AddTest(New BleRadioRxTestEnhanced())
            AddTest(New BleRadioEndTestEnhanced())
        else
            ' Reached by non-multi chips and by multi chips whose ChipType orders below
            ' CHIP_TYPE_AURA2.
            AddTest(New BleRadioTxTestBasic())
            AddTest(New BleRadioRxTestBasic())
            AddTest(New BleRadioEndTestBasic())
        end if

        if TestEngine.ChipFamily = 5 then
            AddTest(NoTest.Instance) 'Place holder to keep device dependent tests grouped
            AddTest(New WifiTxTest())
            AddTest(New WifiRxTest())
        end if

        AddTest(NoTest.Instance) 'Place holder to keep device dependent tests grouped
        ' Multi chips of family 4 get the Cda trim setter and other multi families the Cda2 one;
        ' among non-multi chips only family 1 gets frequency-trim tests.
        If TestEngine.ChipIsMulti Then
            'NOTE: These setters generically handle ADF and Hydra (non-HQ/Hq enhanced)
            If TestEngine.ChipFamily = 4 Then
                AddTest(New SetFreqTrimsCdaTest())
            Else
                AddTest(New SetFreqTrimsCda2Test())
            End If
        ElseIf TestEngine.ChipFamily = 1 Then
            AddTest(New GetFreqOffsetTest())
            AddTest(New SetHcFreqTrimTestReg())
        End If
        AddTest(NoTest.Instance)

        If TestEngine.ChipIsMulti Then
            AddTest(New SetPioTestBanked())
            AddTest(New ReadPioTestBanked())
        End If

        AddTest(New ReadAdcTest())

        if TestEngine.ChipFamily = 5 Then
            addTest(new LedTest)
        end if

        If TestEngine.ChipFamily <> 5 Then
            ' Only multi Hydra chips outside family 5 get these two tests.
            If (TestEngine.ChipIsMulti AndAlso TestEngine.ChipType = XapHelper.ChipTypes.CHIP_TYPE_HYDRA) Then
                AddTest(New ReadCSenseTest())   'BC7
                AddTest(New NfcTest())   'BC7
            End If

            ' isFamily4Or5 is true for families 4 and 5, but family 5 never reaches here, so in effect
            ' this excludes family 4.
            If (isFamily4Or5 = False) Then AddTest(New ProvokeFaultTest())
        End If

        If TestEngine.ChipIsMulti Then
            AddTest(New CheckLicenseTest())
        End If

        AddTest(New AppDisableTest())

        AddTest(New ReadChipVersionTest())

        AddTest(NoTest.Instance)

        ' Audio tests go to multi chips; non-multi family 1 chips instead get CTS/RTS loopback and
        ' deep sleep.
        If TestEngine.ChipIsMulti Then
            AddTest(New StartAudioLoopbackTest())
            AddTest(New StopAudioLoopbackTest())
            AddTest(New StartAudioToneTest())
            AddTest(New StopAudioToneTest())
        ElseIf TestEngine.ChipFamily = 1 Then
            AddTest(New CtsRtsLbTest())
            AddTest(New DeepSleepTest())
        End If

        AddTest(NoTest.Instance)
    End Sub

    Protected Overrides Function OnSetTestParameters(aTheTest As TestBase) As List(Of TestParameter)
        ' Copying into a new list lets entries be removed without altering the test's own
        ' Parameters.
        Dim TestParams As New List(Of TestParameter)(aTheTest.Parameters)

        ' Select Case on the Type compares by equality, so subclasses of RxStart1Test or
        ' RxStart2Test do not match.
        Select Case (aTheTest.GetType())
            Case GetType(RxStart1Test), GetType(RxStart2Test)       'Add support for configuring new CLI configurable params
                If StrComp(TestEngine.ChipName(), "BC5", CompareMethod.Text) <> 0 Then
                    ' Removes the entries at indices 3 and 4 for any chip whose name is not BC5
                    ' (ignoring case); the list must hold at least five parameters or RemoveRange
                    ' throws.
                    TestParams.RemoveRange(3, 2)                'Remove unused BC5 specific params fro BC6+
                End If
        End Select

        Return TestParams
    End Function


    ''' <summary>
    ''' Runs the test and reports its outcome. A result of 1 together with a non-zero continuous
    ''' period and ContinuousEnabled makes it the ContinuousTest, replacing any earlier one.
    ''' </summary>
    Protected Overrides Sub PerformTest(aTheTest As TestBase)
        Try
            Dim buffer As String = ""
            ' RunTest fills buffer with a format string whose {0} receives the outcome; for
            ' example "Tx start {0}" with result 1 reports "Tx start successful", and an empty
            ' buffer reports nothing.
            Dim result As Integer = aTheTest.RunTest(buffer)
            If Not String.IsNullOrEmpty(buffer) Then
                If (result = 1) Then
                    Me.Report(IReporter.ReportWindows.CONSOLE, String.Format(buffer, "successful"))
                Else
                    Me.Report(IReporter.ReportWindows.CONSOLE, String.Format(buffer, "failed"))
                End If
            End If

            'Check if test supports continuous measurement
            If (result = 1) Then
                If (aTheTest.GetContinuousTestPeriod() <> 0) AndAlso aTheTest.ContinuousEnabled Then
                    ' Only operate one continuous test (the last set enabled) at a time to avoid lockups in front ends such as the trim tuner.
                    ContinuousTest = aTheTest
                End If
            End If

        Catch ex As OverflowException
            ' This Catch must stay before the general one, because VB tries Catch blocks in order
            ' and the general block would otherwise take overflows too.
            Me.Report(IReporter.ReportWindows.CONSOLE, "Overflow during parameter conversion. Correct the parameter value(s).")
        Catch ex As Exception
            ' Also catches a FormatException from a buffer whose braces are not a valid format
            ' string.
            Me.Report(IReporter.ReportWindows.CONSOLE, "Exception thrown by test: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps only a return of 1 from the test to True; any other value gives False.
    ''' </summary>
    Protected Overrides Function PerformContinuousTest(aTheTest As TestBase) As Boolean
        Dim result As Boolean = False

        If (aTheTest.PerformContinuousTest() = 1) Then
            'Keep indication after "success"
            result = True
        End If

        Return result
    End Function

#End Region

End Class
