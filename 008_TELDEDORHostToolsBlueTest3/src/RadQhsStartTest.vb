' Runs a QHS radio test on one LE channel, in either transmit or receive mode. PerformTest resets
' the RX counters, reads eight parameters by index and validates channel, payload length and
' power. It warns about restricted channels and then starts the engine through teRadQhsStart. In
' RX mode it enables continuous operation: GetContinuousTestPeriod supplies the period from the
' stored report interval, and PerformContinuousTest fetches single-channel RX stats. In TX mode it
' registers itself in mRunningTxTest instead.
Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl


Public Class RadQhsStartTest
  Inherits QHciRadioTest

  ' LE channel 19 is a good default (2440MHz, adjacent to BREDR channel 39)
  Private Const DEFAULT_LE_CHANNEL As Byte = 19

  ''' <summary>
  ''' This bound is used both in the parameter label and in the range check in PerformTest.
  ''' </summary>
  Private Const MAX_PAYLOAD_LEN As UShort = 1023

  ''' <summary>
  ''' PerformTest copies the report-interval parameter into this field, and GetContinuousTestPeriod
  ''' reads it, so the period always reflects the last started run.
  ''' </summary>
  Private mReportIntervalSecs As Byte

  Rem
  Rem Local enumerations
  Rem

  Private Enum TestMode
    ''' <summary>
    ''' TX is 2, so RX is implicitly 3. The raw value goes to teRadQhsStart as the mode, so the
    ''' actual numbers matter, not just the order.
    ''' </summary>
    <Description("TX")> TX = 2
    <Description("RX")> RX
  End Enum

  Private Enum PhyRate
    ''' <summary>
    ''' Rates run from 6 up to QHS6P = 10, the same numbering that QHS_P2 to QHS_P6 have in the
    ''' PacketType of RadLeTxBurstTest.
    ''' </summary>
    <Description("QHS 2 Mbps")> QHS2P = 6
    <Description("QHS 3 Mbps")> QHS3P
    <Description("QHS 4 Mbps")> QHS4P
    <Description("QHS 5 Mbps")> QHS5P
    <Description("QHS 6 Mbps")> QHS6P
  End Enum

  Sub New()

    MyBase.New("QHS")

    Parameters.Add(New TestParameter("Test mode", CLng(TestMode.TX), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(TestMode)))
    Parameters.Add(New TestParameter($"Channel (0-{mMaxLeChannel})", DEFAULT_LE_CHANNEL, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TestParameter($"Payload len (0-{MAX_PAYLOAD_LEN})", MAX_PAYLOAD_LEN, TestParameter.DataType.UNSIGNED_SHORT_INTEGER))
    Parameters.Add(New TestParameter("Payload", CLng(BleRadioTest.BitPattern.PSEUDO_RANDOM_BIT_SEQ_9), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(BleRadioTest.BitPattern)))
    Parameters.Add(New TestParameter("PHY rate", CLng(PhyRate.QHS2P), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(PhyRate)))
    Parameters.Add(New TestParameter($"TX power (0-{mMaxPowerLevel})", mMaxPowerLevel, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TestParameter("TX packet limit", CLng(0), TestParameter.DataType.UNSIGNED_SHORT_INTEGER))
    ' The interval is converted with CByte in PerformTest, which throws OverflowException for any
    ' value above 255.
    Parameters.Add(New TestParameter("Report interval (s)", CUInt(1), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))

  End Sub

  ''' <summary>
  ''' This only warns. Channels 0, 12 and 39 produce a message but never fail the test, and the
  ''' method is called only after the channel has passed the range check.
  ''' </summary>
  Protected Sub WarnIfQhsNotApplicable(ByVal aChannel As Byte)
    ' LE channels 0 to 39

    Select Case aChannel

      Case 0, 12, 39
        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"WARNING: QHS is not supported for channels 0, 12 and 39 in end user scenarios. Therefore, product certification testing should not be performed with QHS on these channels.")

    End Select

  End Sub

  Public Overrides Function PerformTest() As Integer

    Dim lResult As Integer
    Dim lMode As TestMode
    Dim lHqPhyRate As PhyRate
    Dim lPayload As BleRadioTest.BitPattern
    Dim lPayloadLen As UInt16
    Dim lPowerLvl As Byte
    Dim lPktLimit As UInt16

    lResult = StopIfRequired()

    ResetRxCounters()

    lMode = CInt(Parameters(0).Value)
    ' The channel is stored in the first slot of the inherited mChannels array. The range check,
    ' the warning, the engine call and the frequency report all read it from there.
    mChannels(0) = CByte(Parameters(1).Value)
    lPayloadLen = CUShort(Parameters(2).Value)
    lPayload = CByte(Parameters(3).Value)
    lHqPhyRate = CInt(Parameters(4).Value)
    lPowerLvl = CByte(Parameters(5).Value)
    lPktLimit = CUShort(Parameters(6).Value)
    mReportIntervalSecs = CByte(Parameters(7).Value)

    If (lResult = Test.Passed) Then

      If (mChannels(0) > mMaxLeChannel) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Channel must be <= {CInt(mMaxLeChannel)}")
        lResult = Test.Failed

      ElseIf (lPayloadLen > MAX_PAYLOAD_LEN) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Payload length must be <= {MAX_PAYLOAD_LEN}")
        lResult = Test.Failed

      ElseIf (lPowerLvl > mMaxPowerLevel) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: TX power must be <= {mMaxPowerLevel}")
        lResult = Test.Failed

      End If

    End If

    If (lResult = Test.Passed) Then

      ' end user scenario warning
      WarnIfQhsNotApplicable(mChannels(0))

      lResult = teRadQhsStart(TestEngine.TestEngineHandle, lMode, mChannels(0), lPayloadLen, lPayload,
                              lHqPhyRate, lPowerLvl, lPktLimit, 0, 0, 1, 0, Nothing)

      If (lResult = Test.Passed) Then

        mRadStopRequired = True

        ReportLeChannelFrequency(mChannels(0))

        ' In TX mode, continuous mode stays off and the test becomes the running transmitter. In
        ' RX mode, mRunningTxTest is cleared and continuous mode is turned on so that RX stats are
        ' polled.
        If (lMode = TestMode.TX) Then

          ContinuousEnabled = False

          mRunningTxTest = Me

        Else

          ContinuousEnabled = True

          mRunningTxTest = Nothing

        End If

      End If

    End If

    Return lResult

  End Function

  Public Overrides Function GetContinuousTestPeriod() As Integer
    ' Converts seconds to milliseconds. For example, an interval of 2 gives 2000, and an interval
    ' of 0 gives a period of 0.
    Return (mReportIntervalSecs * 1000)
  End Function

  Public Overrides Function PerformContinuousTest() As Integer

    Dim lResult = GetRxStats(StatsMode.SINGLE_CHANNEL)

    ' Any failure to read stats turns continuous mode off, so polling stops. The error code is
    ' still returned to the caller.
    If (lResult <> Test.Passed) Then

      mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Failed to get RX stats")
      ContinuousEnabled = False

    End If

    Return (lResult)
  End Function

End Class
