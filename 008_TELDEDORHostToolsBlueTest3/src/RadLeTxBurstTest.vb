' Defines an LE transmit-burst radio test on top of QHciRadioTest. The constructor registers five
' parameters. PerformTest reads them back by index, checks power and payload length against the
' limit for the chosen packet family, and only then calls teRadLeTxBurst. A successful start sets
' mRadStopRequired and records the instance in mRunningTxTest, both inherited from the base class.
Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl

Public Class RadLeTxBurstTest
  Inherits QHciRadioTest

  ''' <summary>
  ''' Values 1 to 10 are ordered so that everything from QHS_P2 (6) upward is a QHS type.
  ''' PerformTest relies on that order to pick the payload limit, so any new LE type must stay below
  ''' 6.
  ''' </summary>
  Protected Enum PacketType
    <Description("LE1M")> LE1M = 1
    <Description("LE2M")> LE2M = 2
    <Description("LE Coded 125k")> LE_CODED_125K = 3
    <Description("LE Coded 500k")> LE_CODED_500K = 4
    <Description("LE1M and CSS")> LE1M_AND_CODED_SIMULTANEOUS_SCAN = 5
    <Description("QHS-P2")> QHS_P2 = 6
    <Description("QHS-P3")> QHS_P3 = 7
    <Description("QHS-P4")> QHS_P4 = 8
    <Description("QHS-P5")> QHS_P5 = 9
    <Description("QHS-P6")> QHS_P6 = 10
  End Enum

  ''' <summary>
  ''' There are no explicit values, so members number 0 to 7 in declaration order (PRBS9 = 0,
  ''' 01010101 = 7). Reordering them changes the value handed to teRadLeTxBurst.
  ''' </summary>
  Protected Enum PayloadBitPattern
    <Description("PRBS9")> PSEUDO_RANDOM_BS9
    <Description("11110000")> ALTERNATING_NIBBLE_11110000
    <Description("10101010")> ALTERNATING_BIT_10101010
    <Description("PRBS15")> PSEUDO_RANDOM_BS15
    <Description("All ones")> ALL_ONES
    <Description("All zeros")> ALL_ZEROS
    <Description("00001111")> ALTERNATING_NIBBLE_00001111
    <Description("01010101")> ALTERNATING_BIT_01010101
  End Enum

  Sub New()

    MyBase.New("LE TX BURST")

    ' The order of these Add calls fixes the indices 0 to 4 that PerformTest reads.
    Parameters.Add(New TestParameter("Hop Offset", 1, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, New Long() {1, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}))
    Parameters.Add(New TestParameter("Packet length (bytes)", 255, TestParameter.DataType.UNSIGNED_SHORT_INTEGER))
    Parameters.Add(New TestParameter("Payload", CLng(PayloadBitPattern.PSEUDO_RANDOM_BS9), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(PayloadBitPattern)))
    Parameters.Add(New TestParameter("Packet Type", CLng(PacketType.LE1M), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(PacketType)))
    Parameters.Add(New TestParameter($"Power (0-{mMaxPowerLevel})", mMaxPowerLevel, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))

  End Sub

  Public Overrides Function PerformTest() As Integer

    Dim lResult As Integer

    lResult = StopIfRequired()

    Dim lHopOffset As Byte = Parameters(0).Value
    Dim lByteCount As UInt16 = Parameters(1).Value
    Dim lPayload As PayloadBitPattern = Parameters(2).Value
    Dim lType As PacketType = Parameters(3).Value
    Dim lPower As Byte = Parameters(4).Value

    If (lResult = Test.Passed) Then

      If (lPower > mMaxPowerLevel) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Power must be <= {mMaxPowerLevel}")
        lResult = Test.Failed

      ElseIf (lType >= PacketType.QHS_P2) AndAlso (lByteCount > MAX_QHS_PAYLOAD_LEN) Then

        ' Example: QHS_P3 (7) with a length above MAX_QHS_PAYLOAD_LEN is reported here. LE2M (2)
        ' is never tested here and falls to the next branch, where the limit is
        ' MAX_LE_PAYLOAD_LEN.
        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, "ERROR: Payload length for QHS packets must be <= 1023")
        lResult = Test.Failed

      ElseIf (lType < PacketType.QHS_P2) AndAlso (lByteCount > MAX_LE_PAYLOAD_LEN) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, "ERROR: Payload length for LE packets must be <= 255")
        lResult = Test.Failed

      End If

    End If

    If (lResult = Test.Passed) Then

      lResult = teRadLeTxBurst(TestEngine.TestEngineHandle, lHopOffset, lByteCount, lPayload, lType, lPower)

      If (lResult = Test.Passed) Then

        ' This flag is set only after the engine call succeeds, so a failed start leaves nothing
        ' marked for stopping.
        mRadStopRequired = True

        mRunningTxTest = Me

      End If

    End If

    Return (lResult)

  End Function

End Class
