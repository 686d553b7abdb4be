' Starts a BR/EDR packet-transmit test over up to five listed channels or full hopping. The
' constructor registers twelve parameters. PerformTest reads them back by index, validates the
' channels into a local array, then checks power, payload length for the packet type and LT
' address before calling teRadTxPktStart. Unlike the receive test, it keeps no state between
' calls. On success it flags the radio for stopping and records itself as the running transmitter.
Imports TELDEDOR.HostTools.Common.TestControl

Public Class RadTxPktStartTest
  Inherits QHciRadioTest

  Sub New()

    MyBase.New("PACKET TX")

    ' This order fixes the indices PerformTest reads: channels 0 to 4, then payload at 5 through
    ' LT address at 11.
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter($"Channel 1 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter($"Channel 2 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter($"Channel 3 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter($"Channel 4 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter($"Channel 5 (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter("Payload", CLng(PayloadBitPattern.PSEUDO_RANDOM), TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(PayloadBitPattern)))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter("Packet Type", CLng(PacketType.THREE_DH5), TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(PacketType)))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter($"Power (0-{mMaxPowerLevel})", mMaxPowerLevel, TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter("BT Address", 10116726529UL, TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.BLUETOOTH_ADDRESS))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter("Hop Channels", CLng(HopMode.SPECIFIED_CHANNELS), TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(HopMode)))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter("Packet length (bytes)", 339, TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_SHORT_INTEGER))
    Parameters.Add(New TELDEDOR.HostTools.Common.TestControl.TestParameter($"LT Address (0-{mMaxLtAddr})", DEFAULT_LTADDR, TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))

  End Sub

  Public Overrides Function PerformTest() As Integer

    Dim lResult As Integer = StopIfRequired()

    ' lChannels(4) declares five elements, indices 0 to 4, one for each channel parameter.
    Dim lChannels(4) As Byte
    ' This starts as True and is handed to Validate5ChannelParams together with the array. The
    ' hop-mode check below can still force it to False.
    Dim lSameChannel As Boolean = True
    If (Not Validate5ChannelParams(lChannels, lSameChannel)) Then

      lResult = Test.Failed

    End If

    Dim lPayload As Byte = Parameters(5).Value
    Dim lType As PacketType = Parameters(6).Value
    Dim lPower As Byte = Parameters(7).Value
    Dim lBtAddress As String = Parameters(8).DisplayForm(0)
    ' The hop mode is held as a Byte rather than as HopMode. It is compared with
    ' HopMode.ALL_CHANNELS through its numeric value and passed to the engine in that form.
    Dim lHopMode As Byte = Parameters(9).Value
    Dim lPayloadLength As UInt16 = Parameters(10).Value
    Dim lLtAddr As Byte = Parameters(11).Value

    ' All-channel hopping overrides the listed channels, so no single frequency is reported even
    ' if all five match.
    If (lHopMode = HopMode.ALL_CHANNELS) Then

      lSameChannel = False

    End If

    If (lResult = Test.Passed) Then

      ' The checks run in this order: power, payload length, then LT address. Only the first
      ' failure is reported.
      If (lPower > mMaxPowerLevel) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: Power must be <= {mMaxPowerLevel}")
        lResult = Test.Failed

      ElseIf (Not ValidatePktPayloadLen(Parameters(6).DisplayForm(0), lType, lPayloadLength)) Then

        lResult = Test.Failed

      ElseIf (lLtAddr > mMaxLtAddr) Then

        mReporter.Report(IReporter.ReportWindows.TEST_WINDOW, $"ERROR: LT Address must be <= {CInt(mMaxLtAddr)}")
        lResult = Test.Failed

      End If

    End If

    If (lResult = Test.Passed) Then

      lResult = teRadTxPktStart(TestEngine.TestEngineHandle, lChannels, lPayload, lType, lPower, lBtAddress, lHopMode, lPayloadLength, lLtAddr, 0)

      If (lResult = Test.Passed) Then

        mRadStopRequired = True

        If (lSameChannel) Then

          ReportBrEdrChannelFrequency(lChannels(0))

        End If

        ' mRunningTxTest is set whatever the hop mode, while the frequency report above happens
        ' only for a single fixed channel.
        mRunningTxTest = Me

      End If

    End If

    Return (lResult)

  End Function

End Class
