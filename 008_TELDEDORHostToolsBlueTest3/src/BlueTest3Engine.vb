' Defines the enhanced Bluetooth radio TX and RX tests, an AFH channel-map setter, and base
' classes for power-table tests, all driving the device through TestEngine calls and reporting
' through TestBase.mReporter. Each test's constructor builds an ordered parameter list, and
' PerformTest reads it back by index, validates it, packs it and passes it to a TestEngine call,
' returning 1 on success. A successful TX or RX start sets QHciRadioTest.mRadStopRequired. TX also
' records itself in mRunningTxTest so ResetRestart can re-run it instead of issuing an HCI reset.
' RX polls statistics through the continuous-test hooks, keeping running totals until the packet
' limit is met or polling is disabled.
Imports TestEngine
Imports TELDEDOR.HostTools.Common.TestControl
''' <summary>
''' Shared base for the enhanced TX and RX tests. It holds the limits and enums that both use to
''' build their parameter lists and the packed hopping byte.
''' </summary>
Public MustInherit Class RadEnhancedTest
    Inherits QHciRadioTest
    ''' <summary>
    ''' Hop offset occupies the low four bits of the packed hopping byte, so 15 is the largest value
    ''' that fits.
    ''' </summary>
    Protected Const MAX_HOP_OFFSET As Byte = 15
    ''' <summary>
    ''' Edge-channel count occupies bits 4 and 5 of the packed hopping byte, so 3 is the largest
    ''' value that fits.
    ''' </summary>
    Protected Const MAX_EDGE_CHANNELS As Byte = 3
    Protected Sub New(ByRef aName As String)
        MyBase.New(aName)
    End Sub
    ''' <summary>
    ''' The numeric value is shifted into bits 6 and 7 of the packed hopping byte, so every member
    ''' must stay below 4.
    ''' </summary>
    Protected Enum ChannelUsage
        <System.ComponentModel.Description("All")> [ALL] = 0
        <System.ComponentModel.Description("Odd channels")> ONLY_ODD = 1
        <System.ComponentModel.Description("Even channels")> ONLY_EVEN = 2
    End Enum
    ''' <summary>
    ''' Each numeric value is passed to TestEngine as the packet-type byte, so the gaps between
    ''' members are deliberate and must be kept. PerformTest treats any value of LE1M (64) or above
    ''' as LE/QHS, which covers every QHS member (82-86) as well.
    ''' </summary>
    Protected Enum EnhPacketType
        <System.ComponentModel.Description("NULL")> [NULL] = 0
        <System.ComponentModel.Description("POLL")> POLL = 1
        <System.ComponentModel.Description("FHS")> FHS = 2
        <System.ComponentModel.Description("DM1")> DM1 = 3
        <System.ComponentModel.Description("DH1")> DH1 = 4
        <System.ComponentModel.Description("HV1")> HV1 = 5
        <System.ComponentModel.Description("HV2")> HV2 = 6
        <System.ComponentModel.Description("HV3")> HV3 = 7
        <System.ComponentModel.Description("DV")> DV = 8
        <System.ComponentModel.Description("AUX1")> AUX1 = 9

        <System.ComponentModel.Description("DM3")> DM3 = 10
        <System.ComponentModel.Description("DH3")> DH3 = 11

        <System.ComponentModel.Description("DM5")> DM5 = 14
        <System.ComponentModel.Description("DH5")> DH5 = 15

        <System.ComponentModel.Description("EV3")> EV3 = 23
        <System.ComponentModel.Description("EV4")> EV4 = 28
        <System.ComponentModel.Description("EV5")> EV5 = 29

        <System.ComponentModel.Description("2-DH1")> TWO_DH1 = 36
        <System.ComponentModel.Description("3-DH1")> THREE_DH1 = 40

        <System.ComponentModel.Description("2-DH3")> TWO_DH3 = 42
        <System.ComponentModel.Description("3-DH3")> THREE_DH3 = 43

        <System.ComponentModel.Description("2-DH5")> TWO_DH5 = 46
        <System.ComponentModel.Description("3-DH5")> THREE_DH5 = 47

        <System.ComponentModel.Description("2-EV3")> TWO_EV3 = 54
        <System.ComponentModel.Description("3-EV3")> THREE_EV3 = 55

        <System.ComponentModel.Description("2-EV5")> TWO_EV5 = 60
        <System.ComponentModel.Description("3-EV5")> THREE_EV5 = 61

        <System.ComponentModel.Description("LE1M")> LE1M = 64
        <System.ComponentModel.Description("LE2M")> LE2M = 65
        <System.ComponentModel.Description("LE Coded 125k")> LE_CODED_125K = 66
        <System.ComponentModel.Description("LE Coded 500k")> LE_CODED_500K = 67

        <System.ComponentModel.Description("QHS-P2")> QHS_P2 = 82
        <System.ComponentModel.Description("QHS-P3")> QHS_P3 = 83
        <System.ComponentModel.Description("QHS-P4")> QHS_P4 = 84
        <System.ComponentModel.Description("QHS-P5")> QHS_P5 = 85
        <System.ComponentModel.Description("QHS-P6")> QHS_P6 = 86
    End Enum

    ''' <summary>
    ''' Only the selected member's description text reaches the engine, because PerformTest passes
    ''' DisplayForm rather than the numeric value.
    ''' </summary>
    Protected Enum EnhPayloadBitPattern
        <System.ComponentModel.Description("All zeros")> [ALL_ZEROS] = 0
        <System.ComponentModel.Description("All ones")> ALL_ONES = 1
        <System.ComponentModel.Description("10101010")> ALTERNATING_BIT_10101010 = 2
        <System.ComponentModel.Description("11110000")> ALTERNATING_NIBBLE_11110000 = 3
        <System.ComponentModel.Description("PRBS9")> PSEUDO_RANDOM_BS9 = 4
        <System.ComponentModel.Description("PRBS15")> PSEUDO_RANDOM_BS15 = 5
        <System.ComponentModel.Description("01010101")> ALTERNATING_BIT_01010101 = 6
        <System.ComponentModel.Description("00001111")> ALTERNATING_NIBBLE_00001111 = 7
        <System.ComponentModel.Description("Custom pattern")> CUSTOM = 8
    End Enum
    ''' <summary>
    ''' Chosen in the RX test. BURSTING keeps periodic statistics polling on, while CONTINUOUS turns
    ''' it off after the receiver starts.
    ''' </summary>
    Protected Enum SignalType
        <System.ComponentModel.Description("Bursting")> BURSTING = 0
        <System.ComponentModel.Description("Continuous")> CONTINUOUS = 1
    End Enum

End Class
Public Class RadTxEnhancedTest
    Inherits RadEnhancedTest

    ''' <summary>
    ''' PerformTest reads the parameters by index, so their order must match it.
    ''' </summary>
    Public Sub New()
        MyBase.New("ENHANCED TX")
        ' The default is half of mMaxBredrChannel. CByte rounds an exact .5 to the nearest even
        ' number, so an odd maximum yields an even default.
        Parameters.Add(New TestParameter($"Channel (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        ' The list box is populated from EnhPacketType, so the stored value is the enum's numeric
        ' code, and DH5 is the default.
        Parameters.Add(New TestParameter("Packet Type", CLng(EnhPacketType.DH5), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(EnhPacketType)))
        Parameters.Add(New TestParameter("Payload length (bytes)", 339, TestParameter.DataType.UNSIGNED_SHORT_INTEGER))
        Parameters.Add(New TestParameter("ACL min payload length (bytes)", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        ' Entered as hex and read back with CUInt, so the value must fit in 32 bits.
        Parameters.Add(New TestParameter("User payload", 0, TestParameter.DataType.HEX_NUMBER))
        Parameters.Add(New TestParameter("SCO index", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter($"LT Address (0-{mMaxLtAddr})", DEFAULT_LTADDR, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter($"Hop offset (0-{MAX_HOP_OFFSET})", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter($"Edge channels to remove (0-{MAX_EDGE_CHANNELS})", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter("Channel usage", CLng(ChannelUsage.ALL), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(ChannelUsage)))
        Parameters.Add(New TestParameter("Payload bit pattern", CLng(EnhPayloadBitPattern.PSEUDO_RANDOM_BS9), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(EnhPayloadBitPattern)))
        ' Zero keeps the test running until it is stopped.
        Parameters.Add(New TestParameter("Packet limit", 0, TestParameter.DataType.UINT))
        Parameters.Add(New TestParameter("Radio gain", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter($"Power (0-{mMaxPowerLevel})", mMaxPowerLevel, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    End Sub
    ''' <summary>
    ''' Validates all parameters first and calls teRadTxEnhanced only if every check passes. Any
    ''' nonzero result from StopIfRequired other than 1 skips both the checks and the call and is
    ''' returned unchanged.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Dim iReturn As Integer = StopIfRequired()

        ' Get test parameters
        Dim ByteChannel As Byte = CByte(Me.Parameters(0).Value)
        Dim bytePacketType As Byte = CByte(Me.Parameters(1).Value)
        Dim ushortPayloadLen As UShort = CUShort(Me.Parameters(2).Value)
        Dim byteAclMinPayloadLen As Byte = CByte(Me.Parameters(3).Value)
        Dim uint32UserPld As UInt32 = CUInt(Me.Parameters(4).Value)
        Dim byteScoIndex As Byte = CByte(Me.Parameters(5).Value)
        Dim byteLtAddress As Byte = CByte(Me.Parameters(6).Value)
        Dim byteHopOffset As Byte = CByte(Me.Parameters(7).Value)
        Dim byteNumEdgeChannels As Byte = CByte(Me.Parameters(8).Value)
        Dim byteChannelUsage As Byte = CByte(Me.Parameters(9).Value)
        ' The bit pattern reaches TestEngine as its description text (for example "PRBS9"), not as
        ' its enum number.
        Dim strPayloadBitPattern As String = Me.Parameters(10).DisplayForm()(0)
        Dim uint32PacketLimit As UInt32 = CUInt(Me.Parameters(11).Value)
        Dim byteRadGain As Byte = CByte(Me.Parameters(12).Value)
        Dim bytePower As Byte = CByte(Me.Parameters(13).Value)

        ' Packet types from LE1M (64) upward are LE or QHS and are checked against the LE channel
        ' limit and frequency table.
        Dim bLePacketType As Boolean = If(bytePacketType >= EnhPacketType.LE1M, True, False)

        ' The checks run in order, and only the first failure is reported. An LE channel that
        ' passes the LE limit is still tested against the BR/EDR limit by the next branch.
        If iReturn = 1 Then
            If bLePacketType AndAlso ByteChannel > MAX_LE_CHANNEL Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Channel must be <= {0} for LE/QHS TX", MAX_LE_CHANNEL))
                iReturn = 0 ' fail
            ElseIf ByteChannel > MAX_BREDR_CHANNEL Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Channel must be <= {0} for BR/EDR TX", MAX_BREDR_CHANNEL))
                iReturn = 0 ' fail
            ElseIf Not ValidatePktPayloadLen(Me.Parameters(1).DisplayForm()(0), bytePacketType, ushortPayloadLen) Then
                iReturn = 0 ' fail
            ElseIf byteHopOffset > MAX_HOP_OFFSET Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Hop offset must be <= {0}", MAX_HOP_OFFSET))
                iReturn = 0
            ElseIf byteNumEdgeChannels > MAX_EDGE_CHANNELS Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Edge channels to remove must be <= {0}", MAX_EDGE_CHANNELS))
                iReturn = 0
            ElseIf byteLtAddress > MAX_LTADDR Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: LT Address must be <= {0}", MAX_LTADDR))
                iReturn = 0 ' fail
            ElseIf bytePower > mMaxPowerLevel Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Power must be <= {0}", mMaxPowerLevel))
                iReturn = 0
            End If
        End If

        If iReturn = 1 Then
            ' Packs three fields into one byte: hop offset in bits 0-3, edge channels in bits 4-5
            ' and channel usage in bits 6-7. For example, offset 5, 2 edge channels and ONLY_ODD
            ' give 5 Or 32 Or 64 = 101 (0x65). The range checks above keep the first two fields
            ' from spilling into their neighbours.
            Dim byteHopOffsetEdgeChannelUsage As Byte = byteHopOffset Or (byteNumEdgeChannels << 4) Or (byteChannelUsage << 6)
            iReturn = Global.TestEngine.teRadTxEnhanced(Test.TestEngine.TestEngineHandle, ByteChannel, bytePacketType, ushortPayloadLen,
                byteAclMinPayloadLen, uint32UserPld, byteScoIndex, byteLtAddress, byteHopOffsetEdgeChannelUsage, strPayloadBitPattern,
                uint32PacketLimit, byteRadGain, bytePower)
            If iReturn = 1 Then
                ' Marks the radio as busy so a later StopIfRequired knows a stop is needed.
                QHciRadioTest.mRadStopRequired = True

                ' A nonzero hop offset means the radio hops, so there is no single frequency to
                ' report.
                If byteHopOffset = 0 Then
                    If bLePacketType Then
                        ReportLeChannelFrequency(ByteChannel)
                    Else
                        ReportBrEdrChannelFrequency(ByteChannel)
                    End If
                End If

                ' Remembered so that ResetRestart in the power-table tests can re-run this TX test
                ' with the same parameters after changing the table.
                QHciRadioTest.mRunningTxTest = Me
            End If
        End If
        Return iReturn
    End Function
End Class

''' <summary>
''' Starts enhanced reception, then relies on the continuous-test hooks to poll statistics at the
''' chosen interval until the packet limit is reached or polling is disabled.
''' </summary>
Public Class RadRxEnhancedTest
    Inherits RadEnhancedTest
    ''' <summary>
    ''' Upper limit for the RX SW gain parameter, enforced in PerformTest and shown in its label.
    ''' </summary>
    Protected Const MAX_RX_SW_GAIN As Byte = 5

    ''' <summary>
    ''' PerformTest reads the parameters by index, so their order must match it.
    ''' </summary>
    Public Sub New()
        MyBase.New("ENHANCED RX")
        ' Enables periodic polling by default. PerformTest sets it again from the receive type
        ' after a successful start.
        ContinuousEnabled = True
        Parameters.Add(New TestParameter($"Channel (0-{mMaxBredrChannel})", CByte(mMaxBredrChannel / 2), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter("Packet Type", CLng(EnhPacketType.DH5), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(EnhPacketType)))
        Parameters.Add(New TestParameter("Payload length (bytes)", 339, TestParameter.DataType.UNSIGNED_SHORT_INTEGER))
        Parameters.Add(New TestParameter("Sweep gap", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter("Slots to wait", 0, TestParameter.DataType.UINT))
        Parameters.Add(New TestParameter("Receive type", CLng(SignalType.BURSTING), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(SignalType)))
        Parameters.Add(New TestParameter($"LT Address (0-{mMaxLtAddr})", DEFAULT_LTADDR, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter($"Hop offset (0-{MAX_HOP_OFFSET})", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter($"Edge channels to remove (0-{MAX_EDGE_CHANNELS})", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter("Channel usage", CLng(ChannelUsage.ALL), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(ChannelUsage)))
        Parameters.Add(New TestParameter("Payload bit pattern", CLng(EnhPayloadBitPattern.PSEUDO_RANDOM_BS9), TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX, GetType(EnhPayloadBitPattern)))
        ' Zero keeps the test running until it is stopped.
        Parameters.Add(New TestParameter("Packet limit", 0, TestParameter.DataType.UINT))
        Parameters.Add(New TestParameter("Radio gain", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        Parameters.Add(New TestParameter($"RX SW gain (0-{MAX_RX_SW_GAIN})", 0, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
        ' Seconds between statistics polls, converted by GetContinuousTestPeriod. The value is a
        ' Byte, so it ranges from 0 to 255.
        Parameters.Add(New TestParameter("Report interval (s)", 1, TestParameter.DataType.UNSIGNED_INTEGER_LIST_BOX))
    End Sub

    ''' <summary>
    ''' Fields set by PerformTest that GetRxStats and PerformContinuousTest read on later polls.
    ''' </summary>
    Private mReportIntervalSecs As Byte
    Private mPacketLimit As UInt32
    Private mChannel As Byte
    Private mPayloadBytes As UInt16
    Private mReceiveType As SignalType
    Private mHopOffset As Byte
    Private mNumEdgeChannels As Byte
    Private mChannelUsage As ChannelUsage

    ''' <summary>
    ''' Running totals across polls since the last PerformTest. They are 64-bit so summing many
    ''' 32-bit poll values does not overflow.
    ''' </summary>
    Private mTotalPktsRxd As UInt64
    Private mTotalAcErrs As UInt64
    Private mTotalHecErrs As UInt64
    Private mTotalCrcErrs As UInt64
    Private mTotalBitErrs As UInt64

    ''' <summary>
    ''' Follows the same validate-then-call order as the TX test. It also stores the settings that
    ''' the polling methods need in fields, and it does not register itself in mRunningTxTest.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Dim iReturn As Integer = StopIfRequired()

        ' Totals are cleared before any check, so even a failed start begins the next poll from
        ' zero.
        ResetRxCounters()

        ' Get test parameters
        mChannel = CByte(Me.Parameters(0).Value)
        Dim bytePacketType As Byte = CByte(Me.Parameters(1).Value)
        mPayloadBytes = CUShort(Me.Parameters(2).Value)
        Dim byteSweepGap As Byte = CByte(Me.Parameters(3).Value)
        Dim byteSlotsToWait As UInt32 = CUInt(Me.Parameters(4).Value)
        mReceiveType = CType(Me.Parameters(5).Value, SignalType)
        Dim byteLtAddress As Byte = CByte(Me.Parameters(6).Value)
        mHopOffset = CByte(Me.Parameters(7).Value)
        mNumEdgeChannels = CByte(Me.Parameters(8).Value)
        mChannelUsage = CType(Me.Parameters(9).Value, ChannelUsage)
        Dim strPayloadBitPattern As String = Me.Parameters(10).DisplayForm()(0)
        mPacketLimit = CUInt(Me.Parameters(11).Value)
        Dim byteRadGain As Byte = CByte(Me.Parameters(12).Value)
        Dim byteRxSwGain As Byte = CByte(Me.Parameters(13).Value)
        mReportIntervalSecs = CByte(Me.Parameters(14).Value)

        Dim bLePacketType As Boolean = If(bytePacketType >= EnhPacketType.LE1M, True, False)

        If iReturn = 1 Then
            If bLePacketType AndAlso mChannel > MAX_LE_CHANNEL Then
                ' The message says TX although this is the RX test, because the texts match the TX
                ' test's wording.
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Channel must be <= {0} for LE/QHS TX", MAX_LE_CHANNEL))
                iReturn = 0 ' fail
            ElseIf mChannel > MAX_BREDR_CHANNEL Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Channel must be <= {0} for BR/EDR TX", MAX_BREDR_CHANNEL))
                iReturn = 0 ' fail
            ElseIf Not ValidatePktPayloadLen(Me.Parameters(1).DisplayForm()(0), bytePacketType, mPayloadBytes) Then
                iReturn = 0 ' fail
            ElseIf mHopOffset > MAX_HOP_OFFSET Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Hop offset must be <= {0}", MAX_HOP_OFFSET))
                iReturn = 0
            ElseIf mNumEdgeChannels > MAX_EDGE_CHANNELS Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Edge channels to remove must be <= {0}", MAX_EDGE_CHANNELS))
                iReturn = 0
            ElseIf byteLtAddress > MAX_LTADDR Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: LT Address must be <= {0}", MAX_LTADDR))
                iReturn = 0 ' fail
            ElseIf byteRxSwGain > MAX_RX_SW_GAIN Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: RX SW Gain must be <= {0}", MAX_RX_SW_GAIN))
                iReturn = 0
            End If
        End If

        ' The packed byte is built before the result of validation is known but is only used when
        ' iReturn is 1. The layout is the same as in the TX test.
        Dim byteHopOffsetEdgeChannelUsage As Byte = mHopOffset Or (mNumEdgeChannels << 4) Or (CByte(mChannelUsage) << 6)

        If iReturn = 1 Then
            iReturn = Global.TestEngine.teRadRxEnhanced(Test.TestEngine.TestEngineHandle, mChannel, bytePacketType, mPayloadBytes,
                byteSweepGap, byteSlotsToWait, CByte(mReceiveType), byteLtAddress, byteHopOffsetEdgeChannelUsage,
                strPayloadBitPattern, mPacketLimit, byteRadGain, byteRxSwGain)
            If iReturn = 1 Then
                ' Bursting reception keeps statistics polling on, while continuous reception turns
                ' it off, so PerformContinuousTest is not driven in that mode.
                ContinuousEnabled = If(mReceiveType = SignalType.BURSTING, True, False)
                If Not ContinuousEnabled Then
                    TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, "NOTE: RX stats are not reported for continuous receive")
                End If

                QHciRadioTest.mRadStopRequired = True

                If mHopOffset = 0 Then
                    If bLePacketType Then
                        ReportLeChannelFrequency(mChannel)
                    Else
                        ReportBrEdrChannelFrequency(mChannel)
                    End If
                End If
            End If
        End If

        Return iReturn
    End Function

    ''' <summary>
    ''' Converts the seconds parameter into thousandths for the polling period, so an interval of 1
    ''' gives 1000 and 0 gives 0.
    ''' </summary>
    Public Overrides Function GetContinuousTestPeriod() As Integer
        Return CInt(mReportIntervalSecs) * 1000
    End Function

    ''' <summary>
    ''' Called once per polling period. It fetches and reports the latest statistics, then stops the
    ''' radio once the running packet total reaches a nonzero limit.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer
        Dim iReturn As Integer = GetRxStats()

        If iReturn = 1 Then
            ' A packet limit of 0 means no limit is applied here, and polling continues until it
            ' is disabled elsewhere.
            If mPacketLimit > 0 Then
                ' Compares the running total, not the count from this poll. With a limit of 1000
                ' and polls of 400 packets each, the stop happens on the third poll, when the
                ' total reaches 1200.
                If mTotalPktsRxd >= mPacketLimit Then
                    iReturn = Global.TestEngine.teRadStop(Test.TestEngine.TestEngineHandle)
                    If iReturn = 1 Then
                        TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("{0} stopped", Me.Name))
                        ' Cleared only when the stop succeeded, so a failed stop leaves
                        ' StopIfRequired still responsible for stopping the radio.
                        QHciRadioTest.mRadStopRequired = False
                    Else
                        TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Failed to stop {0}", Me.Name))
                    End If
                    ' Polling ends whether or not the stop succeeded, so the limit triggers at
                    ' most one stop attempt.
                    ContinuousEnabled = False
                End If
            End If
        Else
            TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, "ERROR: Failed to get RX stats")
            ' A failed stats read also ends polling, so the error is reported once rather than on
            ' every period.
            ContinuousEnabled = False
        End If

        Return iReturn
    End Function

    Protected Sub ResetRxCounters()
        mTotalPktsRxd = 0
        mTotalAcErrs = 0
        mTotalHecErrs = 0
        mTotalCrcErrs = 0
        mTotalBitErrs = 0
    End Sub

    ''' <summary>
    ''' Reads the counts since the previous read, adds them into the running totals, and prints both
    ''' sets. When REPORT is not the active window, it rewrites INFO with BER computed from the
    ''' totals instead.
    ''' </summary>
    Private Function GetRxStats() As Integer
        Dim uint32PacketsRxd As UInt32
        Dim uint32AcErrs As UInt32
        Dim uint32HecErrs As UInt32
        Dim uint32CrcErrs As UInt32
        Dim uint32BitErrs As UInt32
        Dim sRssi As Int16
        ' The ACL byte count is returned by the call but is not used in either report.
        Dim uint32AclByteCnt As UInt32 = 0
        Dim iReturn As Integer = Global.TestEngine.teRadRxGetStatsEnhanced(Test.TestEngine.TestEngineHandle,
            uint32PacketsRxd, uint32AcErrs, uint32HecErrs, uint32CrcErrs, uint32BitErrs, sRssi, uint32AclByteCnt)

        If iReturn = 1 Then
            mTotalPktsRxd += uint32PacketsRxd
            mTotalAcErrs += uint32AcErrs
            mTotalHecErrs += uint32HecErrs
            mTotalCrcErrs += uint32CrcErrs
            mTotalBitErrs += uint32BitErrs

            ' The REPORT window appends each poll so its history grows. The INFO window is cleared
            ' first, so it always shows only the latest poll.
            If TestBase.mReporter.ActiveReportWindow = IReporter.ReportWindows.REPORT Then
                If mHopOffset = 0 Then
                    TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "Channel: ", mChannel))
                Else
                    TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}", "Channel: Hopping"))
                End If
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, "----------------------------------------------------------------------")
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "Packets received: ", uint32PacketsRxd.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "Access code errors: ", uint32AcErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "HEC errors: ", uint32HecErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "CRC errors: ", uint32CrcErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "Bit errors:", uint32BitErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "RSSI (dBm): ", sRssi.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, "----------------------------------------------------------------------")
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "Total Packets received: ", mTotalPktsRxd.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "Total Access code errors: ", mTotalAcErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "Total HEC errors: ", mTotalHecErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "Total CRC errors: ", mTotalCrcErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0,-26}{1}", "Total Bit errors:", mTotalBitErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, "======================================================================")
            Else
                Dim strBer = "NAN"

                ' BER is left as "NAN" when the payload length or the packet total is zero, which
                ' avoids dividing by zero.
                If mPayloadBytes > 0 AndAlso mTotalPktsRxd > 0 Then
                    ' BER percentage equals total bit errors divided by (payload bytes × 8 × total
                    ' packets) × 100. For example, 339 bytes and 1000 packets give 2,712,000 bits,
                    ' and 27,120 bit errors give 1.00.
                    strBer = String.Format("{0:f2}", (mTotalBitErrs / Convert.ToDouble((mPayloadBytes * 8) * mTotalPktsRxd) * 100))
                End If
                TestBase.mReporter.Clear(IReporter.ReportWindows.INFO)
                If mHopOffset = 0 Then
                    TestBase.mReporter.Report(IReporter.ReportWindows.INFO, String.Format("{0,-23}{1}", "Channel: ", mChannel))
                Else
                    TestBase.mReporter.Report(IReporter.ReportWindows.INFO, String.Format("{0,-23}", "Channels: Hopping"))
                End If
                TestBase.mReporter.Report(IReporter.ReportWindows.INFO, "----------------------------------------------------------------------")
                TestBase.mReporter.Report(IReporter.ReportWindows.INFO, String.Format("{0,-23}{1}", "BER (%):", strBer))
                TestBase.mReporter.Report(IReporter.ReportWindows.INFO, String.Format("{0,-23}{1}", "Packets received: ", uint32PacketsRxd.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.INFO, String.Format("{0,-23}{1}", "Access code errors: ", uint32AcErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.INFO, String.Format("{0,-23}{1}", "HEC errors: ", uint32HecErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.INFO, String.Format("{0,-23}{1}", "CRC errors: ", uint32CrcErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.INFO, String.Format("{0,-23}{1}", "Bit errors:", uint32BitErrs.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.INFO, String.Format("{0,-23}{1}", "RSSI (dBm): ", sRssi.ToString()))
                TestBase.mReporter.Report(IReporter.ReportWindows.INFO, "======================================================================")
            End If
        End If

        Return iReturn
    End Function
End Class

''' <summary>
''' Builds a five-word AFH channel bitmap from its parameters and sends it to the controller as a
''' byte array.
''' </summary>
Public Class RadSetAfhChannels
    Inherits QHciRadioTest
    Public Sub New()
        MyBase.New("SET AFH CHANNELS")
        ' Each parameter is a 16-bit mask covering one range of channels, with the lowest channel
        ' in the range at bit 0.
        Parameters.Add(New TestParameter("Channels 15-0", UInt16.MaxValue, TestParameter.DataType.HEX))
        Parameters.Add(New TestParameter("Channels 31-16", UInt16.MaxValue, TestParameter.DataType.HEX))
        Parameters.Add(New TestParameter("Channels 47-32", UInt16.MaxValue, TestParameter.DataType.HEX))
        Parameters.Add(New TestParameter("Channels 63-48", UInt16.MaxValue, TestParameter.DataType.HEX))
        ' Only 15 channels (64 to 78) remain for the last word, so its default is 0x7FFF with the
        ' top bit clear instead of 0xFFFF.
        Parameters.Add(New TestParameter("Channels 78-64", Int16.MaxValue, TestParameter.DataType.HEX))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Const iNoOfParams As Integer = 5
        Dim intIndex As Integer
        ' Ten bytes, two for each of the five parameters.
        Dim byteData(iNoOfParams * 2 - 1) As Byte

        For intIndex = 0 To iNoOfParams - 1
            ' Splits each 16-bit mask into low byte then high byte. For example, 0x1234 becomes
            ' 0x34 followed by 0x12, so byte 0 holds channels 0-7.
            byteData(intIndex * 2) = CByte(Me.Parameters(intIndex).Value And 255)
            byteData(intIndex * 2 + 1) = CByte((Me.Parameters(intIndex).Value And 65280) >> 8)
        Next intIndex
        Return Global.TestEngine.hciSetAfhHostChannelClass(Test.TestEngine.TestEngineHandle, byteData)
    End Function
End Class

''' <summary>
''' Base for tests that change the BT power table. It tracks whether temperature compensation has
''' been disabled and provides the reporting and reset or restart steps that follow a table change.
''' </summary>
Public MustInherit Class QHciRadioBtPowerTableTest
    Inherits QHciRadioTest


    ' BT power table subsets
    Protected Enum PowerTableEntrySubset
        ''' <summary>
        ''' The four subsets that NUM_SUBSETS counts.
        ''' </summary>
        <System.ComponentModel.Description("BR")> BR = 0
        <System.ComponentModel.Description("EDR")> EDR = 1
        <System.ComponentModel.Description("LE")> LE = 2
        <System.ComponentModel.Description("QHS")> QHS = 3
    End Enum

    Protected Const NUM_SUBSETS As Byte = 4

    ' Variable to keep track of first access to the power table
    Protected mTempCompDisabled As Boolean = False

    Protected Sub New(name As String)
        MyBase.New(name)
    End Sub

    ''' <summary>
    ''' Clearing the flag here makes DisableTempComp write the NVM tag again after a reset.
    ''' </summary>
    Public Overrides Sub Reset()
        MyBase.Reset()
        mTempCompDisabled = False
    End Sub

    ''' <summary>
    ''' Reports how many power levels are active. A count of 1 names entry 0, a larger count names
    ''' the range 0 to mMaxPowerLevel, and 0 adds no range text.
    ''' </summary>
    Protected Sub PrintNumActivePowerLevels()
        Dim strTableEntries As String = String.Empty

        If mNumActivePowerLevels = 1 Then
            strTableEntries = " (table entry 0)"
        ElseIf mNumActivePowerLevels > 1 Then
            strTableEntries = String.Format(" (table entries 0 - {0})", mMaxPowerLevel)
        End If

        TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, "----------------------------------------------------------------------")
        TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("Number of active power levels = {0}{1}", mNumActivePowerLevels, strTableEntries))
        TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, "----------------------------------------------------------------------")
    End Sub

    ''' <summary>
    ''' Applies a table change either by issuing an HCI reset when no TX test is recorded, or by
    ''' re-running the recorded TX test. Re-running keeps the transmission going with its previous
    ''' parameters.
    ''' </summary>
    Protected Function ResetRestart() As Integer
        Dim iReturn As Integer

        If mRunningTxTest Is Nothing Then
            iReturn = Global.TestEngine.hciReset(Test.TestEngine.TestEngineHandle)
            If iReturn <> 1 Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, "ERROR: HCI reset failed")
            End If
        Else
            ' PerformTest validates and restarts the TX test, and on success it stores itself
            ' again in mRunningTxTest.
            iReturn = mRunningTxTest.PerformTest()
            If iReturn = 1 Then
                TestBase.mReporter.Report(IReporter.ReportWindows.REPORT, String.Format("{0} restarted", mRunningTxTest.Name))
            Else
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: Failed to restart {0}", mRunningTxTest.Name))
                ' Forgetting the failed test makes the next call fall back to an HCI reset.
                mRunningTxTest = Nothing
            End If
        End If

        Return iReturn
    End Function

End Class

''' <summary>
''' Adds NVM tag read and write helpers for the power table, plus the one-time
''' temperature-compensation disable.
''' </summary>
Public MustInherit Class QHciRadioBtPowerTableTestCda
    Inherits QHciRadioBtPowerTableTest

    ''' <summary>
    ''' Bytes per subset in one table entry. Four subsets of 5 bytes match the 20-byte
    ''' POWER_TABLE_ENTRY_OCTETS.
    ''' </summary>
    Protected Const NUM_SUBSET_OCTETS As Byte = 5
    ''' <summary>
    ''' Size of one power-table row. A read length must be a nonzero multiple of this value.
    ''' </summary>
    Protected Const POWER_TABLE_ENTRY_OCTETS As Byte = 20
    Protected Const NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE As UInt16 = 1539
    Protected Const NVM_TAG_ID_RADIO_TEMP_COMP_POWER_TABLE_N_ROWS As UInt16 = 1586

    Protected Sub New(name As String)
        MyBase.New(name)
    End Sub

    ' Read the power table.
    '
    ' Note: The data buffer size should be a non-zero multiple of number of octets in a power table entry. If the
    '       data length is greater, the rest are discarded.
    ' Input: 
    '   - dataLen: No of bytes to read
    '   - data: Data buffer to read the data into
    ' Output: 
    '   - readDataLen: Data length read from NVM
    Protected Function ReadPowerTable(dataLen As Byte, ByRef data As Byte(), ByRef readDataLen As Byte) As Integer
        ' Returns 0 for a failed read, and also for a successful read whose length does not hold
        ' whole rows. Any other return code passes through unchanged.
        Dim iReturn As Integer = Global.TestEngine.teNvmTagRead(Test.TestEngine.TestEngineHandle, NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, dataLen, data, readDataLen)
        If iReturn = 0 Then
            TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: NVM read failed for tag ID {0}", NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE))
        ElseIf iReturn = 1 And (readDataLen = 0 Or (readDataLen Mod POWER_TABLE_ENTRY_OCTETS) <> 0) Then
            TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS,
                                      String.Format("ERROR: NVM read data length error for tag ID {0}. Expected non-zero multiple of {1}, got {2}",
                                                    NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, POWER_TABLE_ENTRY_OCTETS, readDataLen))
            iReturn = 0
        End If
        Return iReturn
    End Function

    ' Write to the power table.
    '
    Protected Function WritePowerTable(dataLen As Byte, ByRef data As Byte()) As Integer
        Dim iReturn As Integer
        ' Writes dataLen bytes from data to the table tag. The caller must make sure the length
        ' covers the rows being written.
        iReturn = Global.TestEngine.teNvmTagWrite(Test.TestEngine.TestEngineHandle, NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, dataLen, data)
        If iReturn <> 1 Then
            TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: NVM write failed for tag ID {0}", NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE))
        End If
        Return iReturn
    End Function

    ' Disable temperature compensation by clearing power table N Rows to 0.
    ' 
    ' This is called only on the 1st access to power table
    Protected Function DisableTempComp() As Integer
        ' Starts at 1, so the method reports success without touching NVM once compensation is
        ' already disabled.
        Dim iReturn As Integer = 1
        If Not mTempCompDisabled Then
            ' The buffer is 256 bytes, but dataLen limits the write to the first byte, which holds
            ' the zero row count.
            Dim data(255) As Byte
            Dim dataLen As Byte = 1
            data(0) = 0
            iReturn = Global.TestEngine.teNvmTagWrite(Test.TestEngine.TestEngineHandle, NVM_TAG_ID_RADIO_TEMP_COMP_POWER_TABLE_N_ROWS, dataLen, data)
            If iReturn <> 1 Then
                TestBase.mReporter.Report(IReporter.ReportWindows.ALERTS, String.Format("ERROR: NVM write failed for tag ID {0}", NVM_TAG_ID_RADIO_TEMP_COMP_POWER_TABLE_N_ROWS))
            Else
                ' Set only after a successful write, so a failed write is retried on the next
                ' call.
                mTempCompDisabled = True
            End If
        End If
        Return iReturn
    End Function

End Class
