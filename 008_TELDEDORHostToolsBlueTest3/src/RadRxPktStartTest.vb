' Runs a BR/EDR packet-receive test and keeps reporting receive statistics. PerformTest resets the
' RX counters, validates the five channel parameters into the shared mChannels array, and checks
' payload length and LT address. It then sets the packet limit with teRadRxPktCfg and only after
' that starts reception with teRadRxPktStart. Hop mode, the same-channel flag, the packet limit
' and the report interval are kept in fields. On each poll, PerformContinuousTest uses them to
' pick the stats mode and to stop the radio once the limit has been reached.
Imports TELDEDOR.HostTools.Common.TestControl

Public Class RadRxPktStartTest
  Inherits QHciRadioTest

  Private mReportIntervalSecs As Byte

  ' these members are used to pass values between PerformTest() and PerformContinuousTest()
  Dim mHopMode As HopMode
  Dim mSameChannel As Boolean
  ''' <summary>
  ''' Zero means no limit: PerformContinuousTest stops the radio only when this value is above zero.
  ''' </summary>
  Dim mPacketLimit As UInt16

  Sub New()

    MyBase.New("PACKET RX")

    ' enable continuous reading of test
    ContinuousEnabled = True

    ' Each channel defaults to half of mMaxBredrChannel. The division yields a Double and CByte
    ' rounds half to even, so an odd maximum such as 79 gives 39.5, which becomes 40.
    Parameters.Add(New TestParameter($"Channel 1 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TestParameter($"Channel 2 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TestParameter($"Channel 3 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TestParameter($"Channel 4 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TestParameter($"Channel 5 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TestParameter("Payload", CLng(PayloadBitPattern.PSEUDO_RANDOM), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(PayloadBitPattern)))
    Parameters.Add(New TestParameter("Packet Type", CLng(PacketType.THREE_DH5), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(PacketType)))
    ' The default address is a 64-bit literal, but PerformTest passes the parameter's display
    ' form, a string, to the engine.
    Parameters.Add(New TestParameter("BT Address", 10116726529UL, TestParameter.DataType.BLUETOOTH_ADDRESS))
    Parameters.Add(New TestParameter("Hop Channels", CLng(HopMode.SPECIFIED_CHANNELS), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(HopMode)))
    Parameters.Add(New TestParameter("Packet length (bytes)", 339, TestParameter.DataType.UNSIGNED_SHORT_INTEGER))
    Parameters.Add(New TestParameter($"LT Address (0-{mMaxLtAddr})", DEFAULT_LTADDR, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TestParameter("Packet count", 0, TestParameter.DataType.UNSIGNED_SHORT_INTEGER))
    Parameters.Add(New TestParameter("Report interval (s)", CUInt(1), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))

  End Sub

  Public Overrides Function PerformTest() As Integer
    Dim lResult As Integer = StopIfRequired()

    ResetRxCounters()

    ' Receives mChannels and mSameChannel, which the rest of this method and PerformContinuousTest
    ' then read. A failure here only marks the result as failed; the remaining parameters are
    ' still read.
    If (Not Validate5ChannelParams(mChannels, mSameChannel)) Then

      lResult = Test.Failed

    End If

    Dim lPayload As Byte = Parameters(5).Value
    Dim lPacketType As PacketType = Parameters(6).Value
    Dim lBtAddress As String = Parameters(7).DisplayForm(0)
    mHopMode = Parameters(8).Value
    Dim lPayloadLength As UInt16 = Parameters(9).Value
    Dim lLtAddr As Byte = Parameters(10).Value
    mPacketLimit = Parameters(11).Value
    mReportIntervalSecs = Parameters(12).Value

    ' Sanity check: specified hopping takes precedence over specified channels
    If (mHopMode = HopMode.ALL_CHANNELS) Then
      ' Forcing this flag to False makes PerformContinuousTest use ALL_CHANNELS_HOPPING and skips
      ' the single-frequency report after start.
      mSameChannel = False
    End If

    If (lResult = Test.Passed) Then

      ' The check receives the packet type's display text as well as its value. No message is
      ' written here on failure, unlike the LT address branch.
      If (Not ValidatePktPayloadLen(Parameters(6).DisplayForm(0), lPacketType, lPayloadLength)) Then

        lResult = Test.Failed

      ElseIf (lLtAddr > mMaxLtAddr) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: LT Address must be <= {CInt(mMaxLtAddr)}")
        lResult = Test.Failed

      End If

    End If

    If (lResult = Test.Passed) Then

      ' The limit is configured before reception starts, and a failure here skips teRadRxPktStart
      ' entirely.
      lResult = teRadRxPktCfg(TestEngine.TestEngineHandle, mPacketLimit)
      If lResult <> Test.Passed Then
        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, "ERROR: teRadRxPktCfg FAILED")
      End If

    End If

    If (lResult = Test.Passed) Then

      lResult = teRadRxPktStart(TestEngine.TestEngineHandle, mChannels, lPayload, lPacketType, lBtAddress, mHopMode, lPayloadLength, lLtAddr, 0)

      If (lResult = Test.Passed) Then

        ContinuousEnabled = True

        mRadStopRequired = True

        ' A single frequency is reported only when all channels match. Listed channels that differ
        ' produce no frequency report.
        If (mSameChannel) Then

          ReportBrEdrChannelFrequency(mChannels(0))

        End If

      End If

    End If

    Return (lResult)

  End Function

  Public Overrides Function GetContinuousTestPeriod() As Integer
    Return (mReportIntervalSecs * 1000)
  End Function

  Public Overrides Function PerformContinuousTest() As Integer

    Dim lStatsMode As StatsMode

    ' If the channels are all the same, the mode is SPECIFIED_HOP_CHANNELS_SAME. Otherwise
    ' SPECIFIED_CHANNELS gives SPECIFIED_HOP_CHANNELS_DIFFERENT, and any other hop mode gives
    ' ALL_CHANNELS_HOPPING.
    If (mSameChannel) Then

      lStatsMode = StatsMode.SPECIFIED_HOP_CHANNELS_SAME

    Else

      If (mHopMode = HopMode.SPECIFIED_CHANNELS) Then

        lStatsMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT

      Else

        lStatsMode = StatsMode.ALL_CHANNELS_HOPPING

      End If

    End If

    Dim lResult = GetRxStats(lStatsMode)

    If (lResult = Test.Passed) Then

      ' When packet limit is reached, disable continuous testing (final stats are already displayed)
      If (mPacketLimit > 0) AndAlso (mTotalPktsRxdAllChannels >= mPacketLimit) Then

        ' Example: with a limit of 100 and 103 packets counted after this poll, the radio is
        ' stopped here. A limit of 0 never reaches this point.
        lResult = teRadStop(TestEngine.TestEngineHandle)

        If (lResult = Test.Passed) Then

          mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"{Name} stopped")
          ' The flag is cleared only when the stop succeeded, so a failed stop leaves it set.
          ' Continuous mode is turned off either way.
          mRadStopRequired = False

        Else

          mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Failed to stop {Name}")

        End If

        ContinuousEnabled = False

      End If

    Else

      mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Failed to get RX stats")
      ContinuousEnabled = False

    End If

    Return (lResult)
  End Function

End Class
