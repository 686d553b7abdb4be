' Defines the radio test commands that the host test tool can run against a device. Each class
' adds its parameters in its constructor in a fixed order, and its PerformTest reads them back by
' index, narrows them to the native types and forwards them with the engine handle to a
' Global.TestEngine call; a status of 1 means success. Tests that set mRequiresHq pull results
' back with an hq call after starting and print them through mReporter. Continuous tests repeat a
' read or restart in PerformContinuousTest. The BLE tests share one Shared mLastGoodCommand, so
' starting TX or RX first ends whatever a previous BLE test left running. The Basic family uses
' radiotestBle plus an hq packet-count query, while the Enhanced family uses HCI LE test commands
' whose end call returns the count itself.
Imports System.ComponentModel

Imports TELDEDOR.HostTools.Common
Imports TELDEDOR.HostTools.Common.Dialogs
Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Sends a single trim value. The "0-7" in the label is not enforced here; PerformTest only narrows
''' the value to UShort.
''' </summary>
Public Class CfgTxTrimTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("CFG TX TRIM")
        Parameters.Add(New TestParameter("Trim (0-7)", 7, TestParameter.DataType.u16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestCfgTxTrim(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value))
    End Function
End Class

''' <summary>
''' Both values are entered as hex. The UAP is narrowed to UShort and the LAP to UInteger, in
''' parameter order 0 then 1.
''' </summary>
Public Class CfgUapLapTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("CFG UAP/LAP")
        Parameters.Add(New TestParameter("UAP (hex)", &H6B, TestParameter.DataType.Hex))
        Parameters.Add(New TestParameter("LAP (hex)", &HC6FB7E, TestParameter.DataType.Hex))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestCfgUapLap(Test.TestEngine.TestEngineHandle, CType(Parameters.Item(0).Value, UShort), CType(Parameters.Item(1).Value, UInteger))
    End Function
End Class

''' <summary>
''' Parameter 0 is the LO frequency; the power parameters come from AddPowerParamsPktTx, and
''' PerformTest reads them back through Power1(1) and Power2(1).
''' </summary>
Public Class LoopBackTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("LOOP BACK")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.DataType.u16))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestLoopback(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), Me.Power1(1), Me.Power2(1))
    End Function
End Class

''' <summary>
''' Takes no parameters and passes only the engine handle.
''' </summary>
Public Class PauseTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("PAUSE")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestPause(Test.TestEngine.TestEngineHandle)
    End Function
End Class

Public Class RadioStatusFullTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("RADIO STATUS FULL")
        ' Needed because PerformTest reads the status array back with an hq call after issuing the
        ' command.
        mRequiresHq = True
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' UShort(10) allocates 11 elements (indices 0 to 10); only indices 0 to 9 are reported
        ' below.
        Dim Status() As UShort = New UShort(10) {}
        Dim ReturnVal As Integer

        ReturnVal = Global.TestEngine.radiotestRadioStatusArray(Test.TestEngine.TestEngineHandle)

        ' The read-back is only tried if the command was accepted, so ReturnVal ends up as the
        ' status of whichever step failed first.
        If ReturnVal = 1 Then
            ReturnVal = Global.TestEngine.hqGetRadioStatusArray(Test.TestEngine.TestEngineHandle, Status, HQ_TIMEOUT_MS)
        End If

        ' Nothing is printed unless both the command and the read-back returned 1.
        If ReturnVal = 1 Then
            mReporter.Report(IReporter.ReportWindows.Main, "Radio Status Full Report:")
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    Internal transmission level:       {0}", Status(0)))
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    External transmission level:       {0}", Status(1)))
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    Internal receiver gain:            {0}", Status(2)))
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    Local oscillator level:            {0}", Status(3)))
            ' X4 prints four upper-case hex digits, so a value of 26 shows as 0x001A.
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    IQ trim:                      0x{0:X4}", Status(4)))
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    Signal/image ratio for IQ trim:    {0}", Status(5)))
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    Internal receiver attenuation:     {0}", Status(6)))
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    Local Oscillator Amplitude:        {0}", Status(7)))
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    Frequency Error:              0x{0:X4}", Status(8)))
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("    Receive Frequency Error:           {0}", Status(9)))
        End If

        Return ReturnVal
    End Function
End Class

''' <summary>
''' Base for RXDATA1 and RXDATA2. Each continuous tick reads receive statistics into mDataArrayUS
''' with a timeout of 1000 and prints its first five elements, so that array must hold at least five
''' entries.
''' </summary>
Public MustInherit Class RxDataTest
    Inherits CtsRadioTest

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
        mRequiresHq = True
    End Sub

    Public Overrides Function PerformContinuousTest() As Integer
        Dim ReturnVal As Integer

        ReturnVal = Global.TestEngine.hqGetRxdata(Test.TestEngine.TestEngineHandle, 1000, mDataArrayUS)

        If ReturnVal = 1 Then
            mReporter.Report(IReporter.ReportWindows.Main, String.Format("RXPKTSTATS: NP: {0}, NGP: {1}, NCP: {2}, RSSI: {3},{4}.", mDataArrayUS(0), mDataArrayUS(1), mDataArrayUS(2), mDataArrayUS(3), mDataArrayUS(4)))
        End If

        Return ReturnVal
    End Function
End Class

''' <summary>
''' The three parameters map in order to the LO frequency, the hi-side flag narrowed to Byte, and
''' the attenuation.
''' </summary>
Public Class RxData1Test
    Inherits RxDataTest

    Public Sub New()
        MyBase.New("RXDATA1")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.DataType.u16))
        Parameters.Add(New TestParameter("hi-side", False))
        Parameters.Add(New TestParameter("RX Attenuation", 0, TestParameter.DataType.u16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestRxdata1(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), CByte(Parameters.Item(1).Value), CUShort(Parameters.Item(2).Value))
    End Function
End Class

''' <summary>
''' Same layout as RxData1Test except parameter 0 is a country code instead of an LO frequency.
''' </summary>
Public Class RxData2Test
    Inherits RxDataTest

    Public Sub New()
        MyBase.New("RXDATA2")
        Parameters.Add(New TestParameter("Country Code", 0, TestParameter.DataType.u16))
        Parameters.Add(New TestParameter("hi-side", False))
        Parameters.Add(New TestParameter("RX Attenuation", 0, TestParameter.DataType.u16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestRxdata2(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), CByte(Parameters.Item(1).Value), CUShort(Parameters.Item(2).Value))
    End Function
End Class

''' <summary>
''' Declares five receive parameters in a fixed order. GetRxAttenuation depends on indices 2, 3 and
''' 4, so reordering them changes what is sent.
''' </summary>
Public MustInherit Class RxStartTest
    Inherits CtsRadioTest

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.DataType.u16))
        Parameters.Add(New TestParameter("hi-side", False))
        Parameters.Add(New TestParameter("RX Attenuation", 0, TestParameter.DataType.u16))
        Parameters.Add(New TestParameter("RX Mix Attn", 0, TestParameter.DataType.u16))
        Parameters.Add(New TestParameter("I2I level", 0, TestParameter.DataType.u16))
    End Sub

    ''' <summary>
    ''' Returns a Long. Callers narrow it with CUShort before passing it on.
    ''' </summary>
    Public Function GetRxAttenuation() As Long
        Dim aAtten As Long

        ' On BC5 the three fields are packed into one word: bits 0-3 hold attenuation, bits 4-5
        ' the mix attenuation, and bits 8-9 the I2I level. For example, 5, 2 and 1 give 5 + 32 +
        ' 256 = 293 (0x125). Out-of-range inputs are silently truncated by the masks, so an
        ' attenuation of 18 (0x12) contributes only 2.
        If (TestEngine.ChipName = "BC5") Then
            aAtten = (Parameters.Item(2).Value And &HF) + _
                         ((Parameters.Item(3).Value And &H3) << 4) + _
                         ((Parameters.Item(4).Value And &H3) << 8)
        Else
            ' Other chips send only the plain attenuation, and the mix and I2I parameters are
            ' ignored.
            aAtten = Parameters.Item(2).Value
        End If

        Return aAtten
    End Function

End Class

''' <summary>
''' Uses the inherited parameters, with the attenuation computed by GetRxAttenuation. It sets no
''' mRequiresHq and adds no continuous override.
''' </summary>
Public Class RxStart1Test
    Inherits RxStartTest

    Public Sub New()
        MyBase.New("RXSTART1")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestRxstart1(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), CByte(Parameters.Item(1).Value), CUShort(Me.GetRxAttenuation()))
    End Function

End Class

Public Class RxStart2Test
    Inherits RxStartTest
    ''' <summary>
    ''' The same count is used to start the test and to fetch and print samples. Changing it changes
    ''' both together.
    ''' </summary>
    Private Const RSSI_SAMPLES As UShort = 10

    Public Sub New()
        MyBase.New("RXSTART2")
        mRequiresHq = True
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestRxstart2(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), CByte(Parameters.Item(1).Value), CUShort(Me.GetRxAttenuation()), RSSI_SAMPLES)
    End Function

    ''' <summary>
    ''' Replaces the inherited continuous read with an RSSI fetch of RSSI_SAMPLES values into
    ''' mDataArrayUS, using a timeout of 1000.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer
        Dim ReturnVal As Integer
        Dim Counter As UShort

        ReturnVal = Global.TestEngine.hqGetRssi(Test.TestEngine.TestEngineHandle, 1000, RSSI_SAMPLES, mDataArrayUS)

        If ReturnVal = 1 Then
            ' Prints exactly RSSI_SAMPLES entries (0 to 9), so mDataArrayUS must have at least
            ' that many elements.
            For Counter = 0 To (RSSI_SAMPLES - 1)
                mReporter.Report(IReporter.ReportWindows.Main, String.Format("RSSI: {0}.", mDataArrayUS(Counter)))
            Next Counter
        End If

        Return ReturnVal
    End Function

End Class

''' <summary>
''' Layout is the LO frequency followed by the power parameters from AddPowerParamsPktTx, the same
''' as LoopBackTest.
''' </summary>
Public Class TxData1Test
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXDATA1")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.DataType.u16))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestTxdata1(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), Me.Power1(1), Me.Power2(1))
    End Function
End Class

''' <summary>
''' Uses a country code in parameter 0 where the other TXDATA tests use an LO frequency.
''' </summary>
Public Class TxData2Test
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXDATA2")
        Parameters.Add(New TestParameter("Country Code", 0, TestParameter.DataType.u16))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestTxdata2(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), Me.Power1(1), Me.Power2(1))
    End Function
End Class

''' <summary>
''' Same parameter layout and call pattern as TxData1Test, but calls the third transmit variant.
''' </summary>
Public Class TxData3Test
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXDATA3")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.DataType.u16))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestTxdata3(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), Me.Power1(1), Me.Power2(1))
    End Function
End Class

''' <summary>
''' Same parameter layout and call pattern as TxData1Test, but calls the fourth transmit variant.
''' </summary>
Public Class TxData4Test
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXDATA4")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.DataType.u16))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestTxdata4(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), Me.Power1(1), Me.Power2(1))
    End Function
End Class

Public Class TxStartTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXSTART")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.DataType.u16))
        ' The shape of parameter 1 depends on the power control mode at construction. In
        ' ATTEN_MAG_EXP it is a single value defaulting to 4095; otherwise it is a two-element
        ' array of external then internal power, defaulting to 255 and 50.
        If (Me.GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP) Then
            Parameters.Add(New TestParameter(String.Format("Power ({0})", CWMAG_DISP_STRING), 4095, TestParameter.DataType.u16))
        Else
            Parameters.Add(New TestParameter(String.Format("Power ({0},{1})", EXTPA_DISP_STRING, INTPA_DISP_STRING), _
                                             New Long() {255, 50}))
        End If

        ' The modulation frequency is signed (s16) and is passed with CShort, so negative values
        ' are allowed.
        Parameters.Add(New TestParameter("Modulat'n Freq.", 0, TestParameter.DataType.s16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim aIntPower As UShort
        Dim aExtPower As UShort

        ' The mode is queried again here and must match the mode used in the constructor.
        ' Otherwise the code reads Value where an array was stored, or the reverse.
        If (Me.GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP) Then
            Dim myattenval As Long
            ' The combined value is checked against 0-4095 before it is split.
            myattenval = Me.CheckValueRangeAndCorrect(Me.CWMAG_DISP_STRING, Parameters.Item(1).Value, 0, 4095)
            ' The low 8 bits become internal power and bits 8-11 become external power. For
            ' example, 0x3A5 gives internal 0xA5 = 165 and external 3, and 4095 gives 255 and 15.
            aIntPower = (myattenval And &HFF)
            aExtPower = (myattenval And &HF00) >> 8
        Else
            Dim aExternalPA As Long
            ' Element 0 is the external amplifier setting and element 1 the internal one. Each is
            ' checked against 0-255 and then masked to one byte.
            aExternalPA = Me.CheckValueRangeAndCorrect(EXTPA_DISP_STRING, Parameters.Item(1).ValueArray(0), 0, 255)
            aIntPower = (CheckValueRangeAndCorrect(INTPA_DISP_STRING, Parameters.Item(1).ValueArray(1), 0, 255) And &HFF)
            aExtPower = aExternalPA And &HFF
        End If
        Return Global.TestEngine.radiotestTxstart(Test.TestEngine.TestEngineHandle, CUShort(Parameters.Item(0).Value), _
                                           aIntPower, aExtPower, CShort(Parameters.Item(2).Value))
    End Function
End Class


' **************************************************************************
' *
' * BLE Radio test abstract base class
' *
' **************************************************************************
Public MustInherit Class BleRadioTest
    Inherits Test

    ''' <summary>
    ''' The order matters: EndIfRequired treats any value above TEST_END (RX = 1, TX = 2) as a
    ''' running test.
    ''' </summary>
    Public Enum TestCommands As Byte
        TEST_END = 0
        TEST_RX
        TEST_TX
    End Enum

    ''' <summary>
    ''' The numeric value, 0 to 7 in declaration order, is the payload byte sent to the device. The
    ''' Description attributes hold the short labels.
    ''' </summary>
    Public Enum BitPattern As Byte
        <Description("Pseudo-rdm 9")> PSEUDO_RANDOM_BIT_SEQ_9 = 0
        <Description("Alt. 11110000")> ALTERNATING_NIBBLE_1_FIRST
        <Description("Alt. 10101010")> ALTERNATING_BIT_1_FIRST
        <Description("Pseudo-rdm 15")> PSEUDO_RANDOM_BIT_SEQ_15
        <Description("All Ones")> ALL_ONES
        <Description("All Zeros")> ALL_ZEROS
        <Description("Alt. 00001111")> ALTERNATING_NIBBLE_0_FIRST
        <Description("Alt. 01010101")> ALTERNATING_BIT_0_FIRST
    End Enum

    ''' <summary>
    ''' Both the Basic and Enhanced families use these names, so the TX, RX and END tests keep the
    ''' same names whichever family is built.
    ''' </summary>
    Public Const TX_TEST_NAME As String = "BLE TEST TX"
    Public Const RX_TEST_NAME As String = "BLE TEST RX"
    Public Const END_TEST_NAME As String = "BLE TEST END"

    ''' <summary>
    ''' Shared across every BLE test instance of both families. It records the last command that
    ''' returned 1, so one test can end what another started.
    ''' </summary>
    Protected Shared mLastGoodCommand As BleRadioTest.TestCommands

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
        ' Creating any BLE test resets the shared state to TEST_END, whatever another instance had
        ' started.
        mLastGoodCommand = BleRadioTest.TestCommands.TEST_END
    End Sub

    ''' <summary>
    ''' Also clears the shared state, so the next TX or RX start will not send an end first.
    ''' </summary>
    Public Overrides Sub Reset()
        MyBase.Reset()
        mLastGoodCommand = BleRadioTest.TestCommands.TEST_END
    End Sub

    ''' <summary>
    ''' End any Radio Test and report on any packets received
    ''' </summary>
    ''' <returns>1 if successful.</returns>
    Protected MustOverride Function TestEndAndReport() As Integer

    ''' <summary>
    ''' End any Radio Test in progress if necessary
    ''' </summary>
    ''' <returns>1 if successful.</returns>
    Protected Function EndIfRequired() As Integer
        ' Starts at 1 so that "nothing running" counts as success and the caller goes on to start
        ' its command.
        Dim RtnVal As Integer = 1

        ' Calls the family-specific end only while a TX or RX start is recorded.
        If mLastGoodCommand > BleRadioTest.TestCommands.TEST_END Then
            RtnVal = TestEndAndReport()
        End If

        Return RtnVal
    End Function

End Class


Public MustInherit Class BleRadioTestBasic
    Inherits BleRadioTest

    ''' <summary>
    ''' Used as the timeout for the packet-count query and, in BleRadioRxTestBasic, as the
    ''' per-second multiplier for the continuous period.
    ''' </summary>
    Protected Const PKT_REPORT_TIMEOUT_MS As Integer = 1000

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub

    ''' <summary>
    ''' Runs a valid BLE RADIOTEST command. Updates the status to reflect
    ''' the last valid command.
    ''' </summary>
    ''' <param name="aCommand">The command</param>
    ''' <param name="aChannel">Tx/Rx channel</param>
    ''' <param name="aTxLen">Tx packet length</param>
    ''' <param name="aTxPayload">Tx payload pattern</param>
    ''' <returns>1 if successful.</returns>
    Protected Function RunTestCommand(ByVal aCommand As BleRadioTest.TestCommands, _
                                      ByVal aChannel As Byte, ByVal aTxLen As Byte, _
                                      ByVal aTxPayload As Byte) As Integer
        Dim ReturnVal As Integer

        ' For RX, callers pass 0 for the length and payload.
        ReturnVal = Global.TestEngine.radiotestBle(Test.TestEngine.TestEngineHandle, CByte(aCommand), aChannel, aTxLen, aTxPayload)

        ' State is updated only on success, so a failed start leaves the previous record in place.
        If ReturnVal = 1 Then
            mLastGoodCommand = aCommand
        End If

        Return ReturnVal
    End Function

    Protected Overrides Function TestEndAndReport() As Integer
        Dim ReturnVal As Integer
        Dim Count As UShort

        ' Sends the end command with zero channel, length and payload.
        ReturnVal = Global.TestEngine.radiotestBle(Test.TestEngine.TestEngineHandle, CByte(BleRadioTest.TestCommands.TEST_END), 0, 0, 0)

        If ReturnVal = 1 Then

            ' The packet count is only queried after an RX run; after TX nothing is fetched.
            If mLastGoodCommand = BleRadioTest.TestCommands.TEST_RX Then
                ReturnVal = Global.TestEngine.hqGetBleRxPktCount(Test.TestEngine.TestEngineHandle, PKT_REPORT_TIMEOUT_MS, Count)
                If ReturnVal = 1 Then
                    mReporter.Report(IReporter.ReportWindows.Main, String.Format("Received packet count: {0}", Count))
                End If
            End If

            ' Cleared whenever the end command succeeded, even if the count query then failed. In
            ' that case the returned status still reports the query failure.
            mLastGoodCommand = BleRadioTest.TestCommands.TEST_END

        End If

        Return ReturnVal
    End Function
End Class

Public Class BleRadioTxTestBasic
    Inherits BleRadioTestBasic

    Public Sub New()
        MyBase.New(BleRadioTest.TX_TEST_NAME)
        ' The index order (channel, length, pattern) matches the argument order of RunTestCommand.
        ' The label ranges are not checked here.
        Parameters.Add(New TestParameter("Channel (0-39)", 0, TestParameter.DataType.u8))
        Parameters.Add(New TestParameter("Length (0-255)", 37, TestParameter.DataType.u8))
        Parameters.Add(New TestParameter("Bit pattern", CLng(BleRadioTest.BitPattern.PSEUDO_RANDOM_BIT_SEQ_9), TestParameter.DataType.u8, GetType(BleRadioTest.BitPattern)))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim ReturnVal As Integer

        ' Ends any running BLE test first. If that end fails, TX is not started and the failure
        ' status is returned.
        ReturnVal = Me.EndIfRequired()

        If ReturnVal = 1 Then
            ReturnVal = Me.RunTestCommand(BleRadioTest.TestCommands.TEST_TX, _
                                          CType(Parameters.Item(0).Value, Byte), _
                                          CType(Parameters.Item(1).Value, Byte), _
                                          CType(Parameters.Item(2).Value, Byte))
        End If

        Return ReturnVal
    End Function
End Class


Public Class BleRadioRxTestBasic
    Inherits BleRadioTestBasic

    Public Sub New()
        MyBase.New(BleRadioTest.RX_TEST_NAME)
        Parameters.Add(New TestParameter("Channel (0-39)", 0, TestParameter.DataType.u8))
        Parameters.Add(New TestParameter("Report Int (s)", 0, TestParameter.DataType.u32))
        ' Needed because ending an RX run here fetches the packet count with an hq call.
        mRequiresHq = True
        ContinuousEnabled = True
    End Sub

    Public Overrides Function GetContinuousTestPeriod() As Integer
        ' The report interval is in seconds. For example, 5 gives 5000, and the largest UShort,
        ' 65535, gives 65,535,000, which still fits in an Integer.
        Return CUShort(Parameters.Item(1).Value) * PKT_REPORT_TIMEOUT_MS
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim ReturnVal As Integer

        ' Same end-then-start order as the TX test. Only the channel is sent, with zero length and
        ' payload.
        ReturnVal = Me.EndIfRequired()

        If ReturnVal = 1 Then
            ReturnVal = Me.RunTestCommand(BleRadioTest.TestCommands.TEST_RX, _
                                          CByte(Parameters.Item(0).Value), 0, 0)
        End If

        Return ReturnVal
    End Function

    Public Overrides Function PerformContinuousTest() As Integer
        ' Starts at 0, so a tick that finds no RX running returns 0 without touching the device.
        Dim ReturnVal As Integer = 0

        'If the last good command was RX, stop the test, report the packet count and start again
        If mLastGoodCommand = BleRadioTest.TestCommands.TEST_RX Then
            ' TestEndAndReport sets the state to TEST_END, so if the restart below fails, later
            ' ticks return 0 until RX is started again.
            ReturnVal = Me.TestEndAndReport()

            'If successful, restart the RX
            If ReturnVal = 1 Then
                ReturnVal = Me.RunTestCommand(BleRadioTest.TestCommands.TEST_RX, _
                                              CByte(Parameters.Item(0).Value), 0, 0)
            End If

        End If

        Return ReturnVal
    End Function

End Class

Public Class BleRadioEndTestBasic
    Inherits BleRadioTestBasic

    Public Sub New()
        MyBase.New(BleRadioTest.END_TEST_NAME)
    End Sub

    ''' <summary>
    ''' Always sends the end command, even when no test is recorded as running.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Return Me.TestEndAndReport
    End Function
End Class

' **************************************************************************
' *
' * BLE Radio abstract base test class
' *
' **************************************************************************
Public MustInherit Class BleRadioTestEnhanced
    Inherits BleRadioTest

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub

    ''' <summary>
    ''' The received count comes back from the same end call through Count, so no separate hq query
    ''' is needed.
    ''' </summary>
    Protected Overrides Function TestEndAndReport() As Integer
        Dim ReturnVal As Integer
        Dim Count As UShort

        ReturnVal = Global.TestEngine.hciLeTestEnd(Test.TestEngine.TestEngineHandle, Count)

        If ReturnVal = 1 Then

            ' The count is only printed after an RX run; after TX the returned count is ignored.
            If mLastGoodCommand = BleRadioTest.TestCommands.TEST_RX Then
                mReporter.Report(IReporter.ReportWindows.Main, String.Format("Received packet count: {0}", Count))
            End If

            ' Cleared only when the end call returned 1; otherwise the previous command stays
            ' recorded.
            mLastGoodCommand = BleRadioTest.TestCommands.TEST_END

        End If

        Return ReturnVal
    End Function

    ''' <summary>
    ''' Prints a warning only; the caller still starts the test. A PHY value of 2 is the 2M setting
    ''' in both TxPhy and RxPhy.
    ''' </summary>
    Protected Sub WarnIf2LePhyNotApplicable(ByVal aChannel As Byte, ByVal aPhy As Byte)

        If aPhy = 2 Then

            Select Case aChannel
                Case 0, 12, 39 'These are the broadcast channels
                    mReporter.Report(IReporter.ReportWindows.MainError, "WARNING: The 2M PHY option is not supported for channels 0, 12 and 39 " +
                                        "in end user scenarios, as per the BT specification. Therefore, " +
                                        "product certification testing should not be performed with the 2M " +
                                        "PHY on these channels.")
            End Select

        End If

    End Sub
End Class

Public Class BleRadioTxTestEnhanced
    Inherits BleRadioTestEnhanced

    ''' <summary>
    ''' Values start at 1 and are passed directly as the PHY byte: 1M = 1, 2M = 2, Coded S=8 = 3,
    ''' Coded S=2 = 4.
    ''' </summary>
    Private Enum TxPhy As Byte
        <Description("1M")> PHY_1M = 1
        <Description("2M")> PHY_2M
        <Description("Coded S=8")> PHY_CODED_S8
        <Description("Coded S=2")> PHY_CODED_S2
    End Enum

    Public Sub New()
        MyBase.New(BleRadioTest.TX_TEST_NAME)
        Parameters.Add(New TestParameter("Channel (0-39)", 0, TestParameter.DataType.u8))
        Parameters.Add(New TestParameter("Length (0-255)", 37, TestParameter.DataType.u8))
        Parameters.Add(New TestParameter("Bit pattern", CLng(BleRadioTest.BitPattern.PSEUDO_RANDOM_BIT_SEQ_9), TestParameter.DataType.u8, GetType(BleRadioTest.BitPattern)))
        Parameters.Add(New TestParameter("PHY", CLng(TxPhy.PHY_1M), TestParameter.DataType.u8, GetType(TxPhy)))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim ReturnVal As Integer

        ' The parameters are read whether or not the end succeeded, but they are only used below
        ' when it did.
        ReturnVal = Me.EndIfRequired()

        Dim aChannel As Byte = CType(Parameters.Item(0).Value, Byte)
        Dim aPhy As Byte = CType(Parameters.Item(3).Value, Byte)

        If ReturnVal = 1 Then
            WarnIf2LePhyNotApplicable(aChannel, aPhy)

            ' The arguments are channel, length, bit pattern and PHY, taken from parameters 0, 2
            ' (via 1 and 2) and 3.
            ReturnVal = Global.TestEngine.hciLeEnhancedTransmitterTest(Test.TestEngine.TestEngineHandle, _
                                                                aChannel, CType(Parameters.Item(1).Value, Byte), _
                                                                CType(Parameters.Item(2).Value, Byte), aPhy)
            ' This family has no RunTestCommand, so the shared state is updated here, and only on
            ' success.
            If ReturnVal = 1 Then
                mLastGoodCommand = BleRadioTest.TestCommands.TEST_TX
            End If
        End If

        Return ReturnVal
    End Function
End Class

Public Class BleRadioRxTestEnhanced
    Inherits BleRadioTestEnhanced

    ''' <summary>
    ''' The values are sent as bytes: RX PHY 1 to 3, and modulation index 0 (standard) or 1
    ''' (stable).
    ''' </summary>
    Private Enum RxPhy As Byte
        <Description("1M")> PHY_1M = 1
        <Description("2M")> PHY_2M
        <Description("Coded")> PHY_CODED
    End Enum

    Private Enum ModIndex As Byte
        <Description("Standard")> STANDARD = 0
        <Description("Stable")> STABLE
    End Enum

    Public Sub New()
        MyBase.New(BleRadioTest.RX_TEST_NAME)
        ' mRequiresHq is not set because the packet count comes from the end call itself.
        ContinuousEnabled = True
        Parameters.Add(New TestParameter("Channel (0-39)", 0, TestParameter.DataType.u8))
        Parameters.Add(New TestParameter("PHY", CLng(RxPhy.PHY_1M), TestParameter.DataType.u8, GetType(RxPhy)))
        Parameters.Add(New TestParameter("Mod. Index", CLng(ModIndex.STANDARD), TestParameter.DataType.u8, GetType(ModIndex)))
        Parameters.Add(New TestParameter("Report Int (s)", 0, TestParameter.DataType.u32))
    End Sub

    Public Overrides Function GetContinuousTestPeriod() As Integer
        ' The report interval is parameter 3 here, in seconds; for example, 10 gives a period of
        ' 10000.
        Return CType(Parameters.Item(3).Value, UInt16) * 1000
    End Function


    ''' <summary>
    ''' Shared by PerformTest and the continuous restart, so both send the same channel, PHY and
    ''' modulation index and record RX only on success.
    ''' </summary>
    Private Function StartTest() As Integer
        Dim ReturnVal As Integer

        ReturnVal = Global.TestEngine.hciLeEnhancedReceiverTest(Test.TestEngine.TestEngineHandle, CType(Parameters.Item(0).Value, Byte), _
                                                         CType(Parameters.Item(1).Value, Byte), CType(Parameters.Item(2).Value, Byte))
        If ReturnVal = 1 Then
            mLastGoodCommand = BleRadioTest.TestCommands.TEST_RX
        End If

        Return ReturnVal
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim ReturnVal As Integer

        ' If ending a previous run fails, neither the warning nor the start happens.
        ReturnVal = Me.EndIfRequired()

        If ReturnVal = 1 Then
            WarnIf2LePhyNotApplicable(CType(Parameters.Item(0).Value, Byte), CType(Parameters.Item(1).Value, Byte))

            ReturnVal = Me.StartTest()
        End If

        Return ReturnVal
    End Function

    Public Overrides Function PerformContinuousTest() As Integer
        ' Starts at 0, so ticks that find no RX running return 0 without sending anything.
        Dim ReturnVal As Integer = 0

        'If the last good command was RX, stop the test, report the packet count and start again
        If mLastGoodCommand = BleRadioTest.TestCommands.TEST_RX Then
            ReturnVal = Me.TestEndAndReport()

            'If successful, restart the RX
            If ReturnVal = 1 Then
                ReturnVal = Me.StartTest()
            End If

        End If

        Return ReturnVal
    End Function
End Class

Public Class BleRadioEndTestEnhanced
    Inherits BleRadioTestEnhanced

    Public Sub New()
        MyBase.New(BleRadioTest.END_TEST_NAME)
    End Sub

    ''' <summary>
    ''' Sends the HCI end regardless of the recorded state and prints the count only if RX had been
    ''' running.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Return Me.TestEndAndReport()
    End Function
End Class
