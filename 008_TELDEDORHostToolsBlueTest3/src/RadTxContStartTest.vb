' Starts continuous transmission on one channel for BR/EDR, LE or QHS modulation types.
' PerformTest reads five parameters back by index and decides from the numeric range of the type
' whether it is an LE mode. It then checks the channel against the matching maximum, and checks
' power and pattern length, before calling teRadTxContStart. After a successful start it reports
' the frequency using the LE or BR/EDR channel map, flags the radio for stopping and records
' itself as the running transmitter.
Imports System.ComponentModel

Imports TELDEDOR.HostTools.Common.TestControl

Public Class RadTxContStartTest
  Inherits QHciRadioTest

  ''' <summary>
  ''' Defines all allowed modulating signals for continuous transmission, other than unmodulated carrier.
  ''' </summary>
  Protected Enum TransmitType As Byte

    ''' <summary>
    ''' The byte codes fall into two blocks: BR/EDR from &amp;H4 to &amp;HD, and LE plus QHS from
    ''' &amp;H24 to &amp;H39. PerformTest treats only &amp;H24 to &amp;H2A as LE, so LE_CW to
    ''' LE2M_PATTERN must stay contiguous.
    ''' </summary>
    <Description("BREDR CW")> BREDR_CW = &H4

    <Description("BREDR 1-PR9")> BREDR_1_PRBS9 = &H5

    <Description("BREDR 1-PR15")> BREDR_1_PRBS15 = &H6

    <Description("BREDR 1-Patt")> BREDR_1_PATTERN = &H7

    <Description("BREDR 2-PR9")> BREDR_2_PRBS9 = &H8

    <Description("BREDR 2-PR15")> BREDR_2_PRBS15 = &H9

    <Description("BREDR 2-Patt")> BREDR_2_PATTERN = &HA

    <Description("BREDR 3-PR9")> BREDR_3_PRBS9 = &HB

    <Description("BREDR 3-PR15")> BREDR_3_PRBS15 = &HC

    <Description("BREDR 3-Patt")> BREDR_3_PATTERN = &HD

    <Description("LE CW")> LE_CW = &H24

    <Description("LE1M PR9")> LE1M_PRBS9 = &H25

    <Description("LE1M PR15")> LE1M_PRBS15 = &H26

    <Description("LE1M Patt")> LE1M_PATTERN = &H27

    <Description("LE2M PR9")> LE2M_PRBS9 = &H28

    <Description("LE2M PR15")> LE2M_PRBS15 = &H29

    <Description("LE2M Patt")> LE2M_PATTERN = &H2A

    ''' <summary>
    ''' QHS codes start at &amp;H2B, above LE2M_PATTERN. They therefore fall outside the LE range
    ''' and are checked against mMaxBredrChannel, like BR/EDR.
    ''' </summary>
    <Description("QHS-P2 PR9")> QHS_P2_PRBS9 = &H2B

    <Description("QHS-P2 PR15")> QHS_P2_PRBS15 = &H2C

    <Description("QHS-P2 Patt")> QHS_P2_PATTERN = &H2D

    <Description("QHS-P3 PR9")> QHS_P3_PRBS9 = &H2E

    <Description("QHS-P3 PR15")> QHS_P3_PRBS15 = &H2F

    <Description("QHS-P3 Patt")> QHS_P3_PATTERN = &H30

    <Description("QHS-P4 PR9")> QHS_P4_PRBS9 = &H31

    <Description("QHS-P4 PR15")> QHS_P4_PRBS15 = &H32

    <Description("QHS-P4 Patt")> QHS_P4_PATTERN = &H33

    <Description("QHS-P5 PR9")> QHS_P5_PRBS9 = &H34

    <Description("QHS-P5 PR15")> QHS_P5_PRBS15 = &H35

    <Description("QHS-P5 Patt")> QHS_P5_PATTERN = &H36

    <Description("QHS-P6 PR9")> QHS_P6_PRBS9 = &H37

    <Description("QHS-P6 PR15")> QHS_P6_PRBS15 = &H38

    <Description("QHS-P6 Patt")> QHS_P6_PATTERN = &H39

  End Enum

  Sub New()

    MyBase.New("CONTINUOUS TX")

    Parameters.Add(New TestParameter($"Channel (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))

    Parameters.Add(New TestParameter($"Power (0-{mMaxPowerLevel})", mMaxPowerLevel, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))

    Parameters.Add(New TestParameter("Type", CLng(TransmitType.BREDR_1_PRBS9), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(TransmitType)))

    ' The pattern length defaults to 2 bits, with the pattern below defaulting to 1. PerformTest
    ' rejects lengths outside 1 to 32.
    Parameters.Add(New TestParameter($"Pattern bits (1-32)", 2, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))

    Parameters.Add(New TestParameter("Pattern (hex)", 1, TestParameter.DataType.HEX_NUMBER))

  End Sub

  Public Overrides Function PerformTest() As Integer

    Dim lResult As Integer

    lResult = StopIfRequired()

    Dim lChannel As Byte = Parameters(0).Value
    Dim lPower As Byte = Parameters(1).Value
    Dim lType As TransmitType = Parameters(2).Value
    Dim lLen As Byte = Parameters(3).Value
    ' The pattern is read as a UInt32, which matches the 32-bit upper bound on pattern length.
    Dim lPattern As UInt32 = Parameters(4).Value

    ' Is this type an LE test mode?
    Dim lIsLeMode As Boolean = ((CInt(lType) >= CInt(TransmitType.LE_CW)) AndAlso (CInt(lType) <= CInt(TransmitType.LE2M_PATTERN)))

    If (lResult = Test.Passed) Then

      ' Example: LE1M_PATTERN (&H27) lies within &H24 to &H2A, so it is LE and is checked against
      ' mMaxLeChannel first. QHS_P2_PRBS9 (&H2B) is not LE and meets only the mMaxBredrChannel
      ' check. Because of the ElseIf, an in-range LE channel still faces the BR/EDR bound as well.
      If (lIsLeMode AndAlso (lChannel > mMaxLeChannel)) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Channel must be <= {CInt(mMaxLeChannel)} for LE TX")
        lResult = Test.Failed

      ElseIf (lChannel > mMaxBredrChannel) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Channel must be <= {CInt(mMaxBredrChannel)} for BR/EDR/QHS TX")
        lResult = Test.Failed

      ElseIf (lPower > mMaxPowerLevel) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Power must be <= {mMaxPowerLevel}")
        lResult = Test.Failed

      ElseIf ((lLen < 1) OrElse (lLen > 32)) Then

        ' lLen is the pattern bit count from parameter 3. For example, 0 and 33 are rejected,
        ' while 1 and 32 pass.
        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Packet length must be 1 - 32")
        lResult = Test.Failed

      End If

    End If

    If (lResult = Test.Passed) Then

      lResult = teRadTxContStart(TestEngine.TestEngineHandle, lChannel, lPower, lType, lLen, lPattern)

      If (lResult = Test.Passed) Then

        ' The frequency report follows the same LE test as the channel check, so QHS types are
        ' reported with the BR/EDR map.
        If (lIsLeMode) Then
          ReportLeChannelFrequency(lChannel)
        Else
          ReportBrEdrChannelFrequency(lChannel)
        End If
        mRadStopRequired = True

        mRunningTxTest = Me

      End If

    End If

    Return lResult

  End Function

End Class
