' Provides a base class and three concrete tests for RF radio tests that go through the TestEngine
' teRad* calls. The shared fields mRadStopRequired and mRunningTxTest track whether a radio test
' may still be active, across all instances. Each PerformTest first calls StopIfRequired, so a new
' test stops any earlier one before it starts. The first constructor to run reads an NVM tag to
' set the shared power-level count and mMaxPowerLevel, which the CW TX test uses for its parameter
' label and its check. GetRxStats keeps adding per-channel counters into instance arrays until
' ResetRxCounters or Reset clears them. RadRxContStartTest starts continuous RX and then reads
' RSSI through the continuous-test overrides.
Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Base class for RF tests that are run via teRadXxxx() HCI commands
''' </summary>
Public MustInherit Class QHciRadioTest
    Inherits Test

#Region "Data types"

    ''' <summary>
    ''' The Description text is the display name; the members take ordinal values 0 and 1.
    ''' </summary>
    Protected Enum HopMode
        <Description("Specified 5")> SPECIFIED_CHANNELS
        <Description("All")> ALL_CHANNELS
    End Enum


    ''' <summary>
    ''' Defines packet type codes as per "HCI Interface" and "C Programming interface" specs
    ''' </summary>
    Protected Enum PacketType
        ''' <summary>
        ''' Values are explicit codes, not positions, and some numbers are skipped (DH3 = 11 is
        ''' followed by DM5 = 14), so never convert between a member's index and its code.
        ''' </summary>
        <Description("NULL")> NULL = 0
        <Description("POLL")> POLL = 1
        <Description("FHS")> FHS = 2
        <Description("DM1")> DM1 = 3
        <Description("DH1")> DH1 = 4
        <Description("HV1")> HV1 = 5
        <Description("HV2")> HV2 = 6
        <Description("HV3")> HV3 = 7
        <Description("DV")> DV = 8
        <Description("AUX1")> AUX1 = 9
        <Description("DM3")> DM3 = 10
        <Description("DH3")> DH3 = 11
        <Description("DM5")> DM5 = 14
        <Description("DH5")> DH5 = 15
        <Description("EV3")> EV3 = 23
        <Description("EV4")> EV4 = 28
        <Description("EV5")> EV5 = 29
        ''' <summary>
        ''' The names cannot start with a digit, so the EDR types are spelled out here, and the
        ''' Description supplies the usual "2-DH1" form.
        ''' </summary>
        <Description("2-DH1")> TWO_DH1 = 36
        <Description("3-DH1")> THREE_DH1 = 40
        <Description("2-DH3")> TWO_DH3 = 42
        <Description("3-DH3")> THREE_DH3 = 43
        <Description("2-DH5")> TWO_DH5 = 46
        <Description("3-DH5")> THREE_DH5 = 47
        <Description("2-EV3")> TWO_EV3 = 54
        <Description("3-EV3")> THREE_EV3 = 55
        <Description("2-EV5")> TWO_EV5 = 60
        <Description("3-EV5")> THREE_EV5 = 61
    End Enum


    ''' <summary>
    ''' Selects how GetRxStats combines the five per-slot values returned by the device: slot 0
    ''' only, all slots summed, or all slots listed separately.
    ''' </summary>
    Protected Enum StatsMode
        SINGLE_CHANNEL
        SPECIFIED_HOP_CHANNELS_SAME
        SPECIFIED_HOP_CHANNELS_DIFFERENT
        ALL_CHANNELS_HOPPING
    End Enum


    ''' <summary>
    ''' Members take ordinal values 0 to 4 in the order declared.
    ''' </summary>
    Protected Enum PayloadBitPattern
        <Description("All zeros")> ALL_ZEROS
        <Description("All ones")> ALL_ONES
        <Description("Alternating bit")> ALTERNATING_BIT
        <Description("Alternating nibble")> ALTERNATING_NIBBLE
        <Description("Pseudo-random")> PSEUDO_RANDOM
    End Enum

#End Region

#Region "Constants"
    ''' <summary>
    ''' This is the base for both channel-to-frequency formulas: BR/EDR channels are 1 MHz apart and
    ''' LE channels are 2 MHz apart.
    ''' </summary>
    Protected Const CHANNEL_0_FREQ_MHZ As UInt16 = 2402
    Protected Const MAX_BREDR_CHANNEL As Byte = 78
    Protected Const MAX_LE_CHANNEL As Byte = 39
    Protected Const DEFAULT_BREDR_CHANNEL As Byte = 39
    ''' <summary>
    ''' This is both the upper bound used to check the NVM power-level count and the fallback count
    ''' when that read fails.
    ''' </summary>
    Protected Const MAX_POWER_TABLE_ENTRIES As Byte = 12
    Protected Const MAX_LTADDR As Byte = 7
    ''' <summary>
    ''' These equal the upper-case constants above, so either name gives the same limit.
    ''' </summary>
    Protected Const mMaxBredrChannel As Byte = MAX_BREDR_CHANNEL
    Protected Const mMaxLeChannel As Byte = MAX_LE_CHANNEL
    Protected Const mMaxLtAddr As Byte = MAX_LTADDR
    Protected Const DEFAULT_LTADDR As Byte = 1
    ''' <summary>
    ''' Sets the size of every per-channel array here and of the arrays handed to teRadRxGetStats,
    ''' and it is the loop bound in Validate5ChannelParams.
    ''' </summary>
    Protected Const MAX_HOP_CHANNELS As Integer = 5
    Protected Const MAX_QHS_PAYLOAD_LEN As UInt16 = 1023
    Protected Const MAX_LE_PAYLOAD_LEN As UInt16 = 255
    ''' <summary>
    ''' The constructor reads this NVM tag ID to learn how many TX power table entries are active.
    ''' </summary>
    Protected Const NVM_TAG_ID_TX_POWER_CTRL_NUM_TX_POWER_TABLE_ENTRY As UInt16 = &H604
#End Region

#Region "Data"
    ''' <summary>
    ''' GetRxStats only reads this array: single-channel reports show index 0, and
    ''' SPECIFIED_HOP_CHANNELS_DIFFERENT reports join all five entries.
    ''' </summary>
    Protected mChannels As Byte() = {0, 0, 0, 0, 0}
    ''' <summary>
    ''' These are running totals per slot over successive GetRxStats calls, kept as ULong so
    ''' repeated UInteger reads can add up. Only ResetRxCounters sets them back to zero.
    ''' </summary>
    Protected mPacketsRdAllch(MAX_HOP_CHANNELS - 1) As ULong
    Protected mAccCodeErrsAllch(MAX_HOP_CHANNELS - 1) As ULong
    Protected mHecErrsAllch(MAX_HOP_CHANNELS - 1) As ULong
    Protected mCrcErrsAllch(MAX_HOP_CHANNELS - 1) As ULong
    Protected mBitErrsAllch(MAX_HOP_CHANNELS - 1) As ULong
    ''' <summary>
    ''' The sum of the packets received in all five slots over every GetRxStats call since the last
    ''' reset.
    ''' </summary>
    Protected mTotalPktsRxdAllChannels As ULong
    ''' <summary>
    ''' One value is shared by all instances. A CW TX test sets it to the running instance, and it
    ''' is cleared whenever a stop succeeds or Reset runs.
    ''' </summary>
    Protected Shared mRunningTxTest As QHciRadioTest = Nothing
    ''' <summary>
    ''' Shared flag. When it is True, StopIfRequired sends teRadStop. The constructor and Reset set
    ''' it, so the first start after either always stops the radio first.
    ''' </summary>
    Protected Shared mRadStopRequired As Boolean = False
    ''' <summary>
    ''' Zero means the NVM read has not happened yet. After the constructor block it always holds a
    ''' value from 1 to MAX_POWER_TABLE_ENTRIES.
    ''' </summary>
    Protected Shared mNumActivePowerLevels As Byte = 0
    Protected Shared mMaxPowerLevel As Byte = 0
#End Region

#Region "Methods"

    ''' <summary>
    ''' Clears every per-slot accumulator and the grand total so the next GetRxStats report starts
    ''' counting from zero.
    ''' </summary>
    Protected Sub ResetRxCounters()
        For i As Integer = 0 To MAX_HOP_CHANNELS - 1 Step 1
            mPacketsRdAllch(i) = 0
            mAccCodeErrsAllch(i) = 0
            mHecErrsAllch(i) = 0
            mCrcErrsAllch(i) = 0
            mBitErrsAllch(i) = 0
        Next

        mTotalPktsRxdAllChannels = 0

    End Sub

    ''' <summary>
    ''' Reads one set of RX statistics from the device and adds them to the running totals. It
    ''' writes a text report to DEFAULT_WINDOW when that is the active window, and otherwise a
    ''' report with BER to STATS_WINDOW. When the engine call does not return 1, nothing is added or
    ''' reported and that value is returned unchanged.
    ''' </summary>
    Protected Function GetRxStats(aMode As StatsMode) As Integer

        Dim packetLen As UInt16
        Dim pktsRd(MAX_HOP_CHANNELS - 1) As UInteger
        Dim accCodeErrs(MAX_HOP_CHANNELS - 1) As UInteger
        Dim hecErrs(MAX_HOP_CHANNELS - 1) As UInteger
        Dim crcErrs(MAX_HOP_CHANNELS - 1) As UInteger
        Dim bitErrs(MAX_HOP_CHANNELS - 1) As UInteger
        Dim rssiDbm(MAX_HOP_CHANNELS - 1) As Short
        Dim result As Integer
        Dim strPacketsRd As String
        Dim strAccCodeErrs As String
        Dim strHecErrs As String
        Dim strCrcErrs As String
        Dim strBitErrs As String
        Dim strRssi As String
        Dim strTotalPktsRd As String
        Dim strAccCodeErrsAllch As String
        Dim strHecErrsAllch As String
        Dim strCrcErrsAllch As String
        Dim strBitErrsAllch As String
        Dim pktsRdTotal As ULong
        Dim bitErrsTotal As ULong

        ' packetLen and all six arrays are filled by the engine call. Each array has one entry per
        ' hop slot, MAX_HOP_CHANNELS in all.
        result = Global.TestEngine.teRadRxGetStats(TestEngine.TestEngineHandle, packetLen, pktsRd, accCodeErrs, hecErrs,
                                            crcErrs, bitErrs, rssiDbm, 0)

        If result = 1 Then

            For i As Integer = 0 To MAX_HOP_CHANNELS - 1 Step 1
                ' The accumulation runs in every mode, so the totals include slots that
                ' single-channel modes never display.
                mPacketsRdAllch(i) += pktsRd(i)
                mAccCodeErrsAllch(i) += accCodeErrs(i)
                mHecErrsAllch(i) += hecErrs(i)
                mCrcErrsAllch(i) += crcErrs(i)
                mBitErrsAllch(i) += bitErrs(i)
                '-----------------------------------------
                ' Total packets rxd count for all channels
                '-----------------------------------------
                mTotalPktsRxdAllChannels += pktsRd(i)
            Next

            ' Sums the per-call values, the RSSI and the accumulated values over all five slots,
            ' so the report shows one combined figure for each.
            If aMode = StatsMode.SPECIFIED_HOP_CHANNELS_SAME Then   ' use array values for all channels
                Dim accCodeErrsTotal As ULong
                Dim hecErrsTotal As ULong
                Dim crcErrsTotal As ULong
                Dim rssiTotal As Integer
                Dim allChPktsRdTotal As ULong
                Dim allChAccCodeErrsTotal As ULong
                Dim allChHecErrsTotal As ULong
                Dim allChCrcErrsTotal As ULong
                Dim allChBitErrsTotal As ULong
                Dim avrgRssi As Short

                Dim loopcount As Integer = 0

                Do While (loopcount < MAX_HOP_CHANNELS)
                    pktsRdTotal += pktsRd(loopcount)
                    accCodeErrsTotal += accCodeErrs(loopcount)
                    hecErrsTotal += hecErrs(loopcount)
                    crcErrsTotal += crcErrs(loopcount)
                    bitErrsTotal += bitErrs(loopcount)
                    rssiTotal += rssiDbm(loopcount)
                    allChPktsRdTotal += mPacketsRdAllch(loopcount)
                    allChAccCodeErrsTotal += mAccCodeErrsAllch(loopcount)
                    allChHecErrsTotal += mHecErrsAllch(loopcount)
                    allChCrcErrsTotal += mCrcErrsAllch(loopcount)
                    allChBitErrsTotal += mBitErrsAllch(loopcount)
                    loopcount += 1
                Loop

                ' The average always divides by five, even for slots that received nothing. For
                ' example, readings of -60, -61, -60, -62 and -61 sum to -304, and -304 / 5 =
                ' -60.8, which CShort rounds to -61.
                avrgRssi = CShort(rssiTotal / MAX_HOP_CHANNELS)

                strPacketsRd = pktsRdTotal.ToString
                strAccCodeErrs = accCodeErrsTotal.ToString
                strHecErrs = hecErrsTotal.ToString
                strCrcErrs = crcErrsTotal.ToString
                strBitErrs = bitErrsTotal.ToString
                strRssi = avrgRssi.ToString

                strTotalPktsRd = allChPktsRdTotal.ToString
                strAccCodeErrsAllch = allChAccCodeErrsTotal.ToString
                strHecErrsAllch = allChHecErrsTotal.ToString
                strCrcErrsAllch = allChCrcErrsTotal.ToString
                strBitErrsAllch = allChBitErrsTotal.ToString

            ElseIf aMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT Then
                ' Each field becomes a comma list in slot order, for example "12,0,9,11,10".
                strPacketsRd = String.Join(",", pktsRd)
                strAccCodeErrs = String.Join(",", accCodeErrs)
                strHecErrs = String.Join(",", hecErrs)
                strCrcErrs = String.Join(",", crcErrs)
                strBitErrs = String.Join(",", bitErrs)
                strRssi = String.Join(",", rssiDbm)

                strTotalPktsRd = String.Join(",", mPacketsRdAllch)
                strAccCodeErrsAllch = String.Join(",", mAccCodeErrsAllch)
                strHecErrsAllch = String.Join(",", mHecErrsAllch)
                strCrcErrsAllch = String.Join(",", mCrcErrsAllch)
                strBitErrsAllch = String.Join(",", mBitErrsAllch)

            Else
                ' SINGLE_CHANNEL and ALL_CHANNELS_HOPPING both report only slot 0 of the device
                ' arrays and of the accumulators.
                strPacketsRd = pktsRd(0).ToString
                strAccCodeErrs = accCodeErrs(0).ToString
                strHecErrs = hecErrs(0).ToString
                strCrcErrs = crcErrs(0).ToString
                strBitErrs = bitErrs(0).ToString
                strRssi = rssiDbm(0).ToString

                strTotalPktsRd = mPacketsRdAllch(0).ToString
                strAccCodeErrsAllch = mAccCodeErrsAllch(0).ToString
                strHecErrsAllch = mHecErrsAllch(0).ToString
                strCrcErrsAllch = mCrcErrsAllch(0).ToString
                strBitErrsAllch = mBitErrsAllch(0).ToString

            End If

            ' The default window gets the per-call figures and the running totals. Any other
            ' active window leads to the BER report in STATS_WINDOW, which leaves out the totals.
            If (mReporter.ActiveReportWindow = IReporter.ReportWindows.DEFAULT_WINDOW) Then
                If (aMode = StatsMode.ALL_CHANNELS_HOPPING) Then
                    mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                    String.Format("{0,-26}{1}", "Channels: ", "ALL"))
                ElseIf (aMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT) Then
                    mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                    String.Format("{0,-26}{1}", "Channels: ", String.Join(",", mChannels)))
                Else
                    mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                    String.Format("{0,-26}{1}", "Channel: ", mChannels(0)))
                End If
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW, "----------------------------------------------------------------------")
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "Packets received: ", strPacketsRd))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "Access code errors: ", strAccCodeErrs))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "HEC errors: ", strHecErrs))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "CRC errors: ", strCrcErrs))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "Bit errors:", strBitErrs))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "RSSI (dBm): ", strRssi))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 "----------------------------------------------------------------------")
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "Total Packets received: ", strTotalPktsRd))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "Total Access code errors: ", strAccCodeErrsAllch))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "Total HEC errors: ", strHecErrsAllch))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "Total CRC errors: ", strCrcErrsAllch))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                 String.Format("{0,-26}{1}", "Total Bit errors:", strBitErrsAllch))
                mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW,
                                   "======================================================================")

            Else
                ' Entries stay Nothing when packetLen is 0 or when a mode fills only slot 0, so
                ' the BER line can come out empty.
                Dim berDiffChs(MAX_HOP_CHANNELS - 1) As String

                If packetLen > 0 Then
                    If aMode = StatsMode.SPECIFIED_HOP_CHANNELS_SAME Then
                        If (pktsRdTotal > 0) Then
                            ' BER in percent is bit errors divided by the bits received, times
                            ' 100. For example, a 27-byte length, 100 packets and 54 bit errors
                            ' give 54 / (27 * 8 * 100) = 0.0025, shown as "0.25".
                            berDiffChs(0) = String.Format("{0:f2}", bitErrsTotal / Convert.ToDouble(packetLen * 8 * pktsRdTotal) * 100)
                        Else
                            berDiffChs(0) = "NAN"
                        End If
                    Else
                        For i As Integer = 0 To MAX_HOP_CHANNELS - 1 Step 1
                            If (pktsRd(i) > 0) Then
                                ' Uses the same formula as the combined case but for each slot on
                                ' its own. A slot with no packets shows "NAN" instead of dividing
                                ' by zero.
                                berDiffChs(i) = String.Format("{0:f2}", bitErrs(i) / (packetLen * 8 * pktsRd(i)) * 100)
                            Else
                                berDiffChs(i) = "NAN"
                            End If
                            ' In these two modes only slot 0 is meaningful, so the loop stops
                            ' after computing it.
                            If (aMode = StatsMode.ALL_CHANNELS_HOPPING) OrElse aMode = StatsMode.SINGLE_CHANNEL Then
                                Exit For
                            End If
                        Next
                    End If
                End If

                Dim strCH As String
                ' Only the DIFFERENT mode shows all five BER values; every other mode shows entry
                ' 0.
                If aMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT Then
                    strCH = String.Join(",", berDiffChs)
                Else
                    strCH = berDiffChs(0)
                End If

                ' Clearing first means each call replaces the previous stats block instead of
                ' adding to it.
                mReporter.Clear(IReporter.ReportWindows.STATS_WINDOW)
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "Packet length (bytes): ", packetLen))
                If (aMode = StatsMode.ALL_CHANNELS_HOPPING) Then
                    mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "Channels: ", "ALL"))
                ElseIf (aMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT) Then
                    mReporter.Report(IReporter.ReportWindows.STATS_WINDOW,
                                    String.Format("{0,-23}{1}", "Channels: ", String.Join(",", mChannels)))
                Else
                    mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "Channel: ", mChannels(0)))
                End If
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, "----------------------------------------------------------------------")
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "BER (%):", strCH))
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "Packets received: ", strPacketsRd))
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "Access code errors: ", strAccCodeErrs))
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "HEC errors: ", strHecErrs))
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "CRC errors: ", strCrcErrs))
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "Bit errors:", strBitErrs))
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, String.Format("{0,-23}{1}", "RSSI (dBm): ", strRssi))
                mReporter.Report(IReporter.ReportWindows.STATS_WINDOW, "======================================================================")

            End If

        End If

        ' Returns the raw engine status, where 1 means success, regardless of which window was
        ' written.
        Return result

    End Function

    ''' <summary>
    ''' If an RF test is running send the "stop test" command,
    ''' otherwise do nothing.
    ''' </summary>
    Protected Function StopIfRequired() As Integer
        ' Starting at 1 means that "no stop needed" counts as success for callers, which go on
        ' only when the result is 1.
        Dim result As Integer = 1

        If (mRadStopRequired = True) Then
            result = Global.TestEngine.teRadStop(TestEngine.TestEngineHandle)
            If (result = 1) Then
                ' The flag and the running-test reference are cleared only on success. After a
                ' failed stop the flag stays True, so the next call tries again.
                mRadStopRequired = False
                mRunningTxTest = Nothing
            Else
                mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW, "ERROR: Failed to stop radio test")
            End If
        End If

        Return result
    End Function


    ''' <summary>
    ''' BR/EDR channel n is at 2402 + n MHz. For example, channel 39 gives 2441 MHz and channel 78
    ''' gives 2480 MHz.
    ''' </summary>
    Protected Function GetBrEdrChannelFrequencyMhz(aChannel As Byte) As UInt16
        Return CHANNEL_0_FREQ_MHZ + aChannel
    End Function

    Protected Sub ReportBrEdrChannelFrequency(aChannel As Byte)
        mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW, $"Channel frequency = {GetBrEdrChannelFrequencyMhz(aChannel)}MHz")
    End Sub

    Protected Function GetLeChannelFrequencyMhz(aChannel As Byte) As UInt16
        ' LE channel n is at 2402 + 2n MHz, so channel 39 gives 2480 MHz. The product is an
        ' Integer, so a Byte cannot overflow it before CUShort.
        Return CHANNEL_0_FREQ_MHZ + CUShort(aChannel * 2)
    End Function

    Protected Sub ReportLeChannelFrequency(aChannel As Byte)
        mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW, $"Channel frequency = {GetLeChannelFrequencyMhz(aChannel)}MHz")
    End Sub

    ''' <summary>
    ''' Copies test parameters 0 to 4 into the caller's array, which needs at least five entries,
    ''' and checks each against the BR/EDR limit. On the first out-of-range value it reports,
    ''' returns False and reads no further parameters. aSameChannel is True only if every value read
    ''' equals the one before it.
    ''' </summary>
    Protected Function Validate5ChannelParams(ByRef aChannels As Byte(), ByRef aSameChannel As Boolean) As Boolean

        Dim result As Boolean = True

        aSameChannel = True

        For index = 0 To MAX_HOP_CHANNELS - 1 Step 1

            aChannels(index) = CByte(Me.Parameters(index).Value)
            If (aChannels(index) > MAX_BREDR_CHANNEL) Then
                mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW, $"ERROR: Channels must be <= {MAX_BREDR_CHANNEL}")
                result = False
                Exit For
            End If

            If (index > 0) AndAlso (aChannels(index) <> aChannels(index - 1)) Then
                aSameChannel = False
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Asks the engine for the largest payload allowed for the packet type code. A status other
    ''' than 1 is treated as an unknown type. aPktTypeName is used only in the error text.
    ''' </summary>
    Protected Function ValidatePktPayloadLen(aPktTypeName As String, aPktTypeId As Byte, aPayloadBytes As UInt16) _
        As Boolean

        Dim result As Boolean = False
        Dim maxLen As UInt16

        If (Global.TestEngine.teRadGetMaxPayloadLen(aPktTypeId, maxLen) <> 1) Then
            mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW, $"ERROR: Packet type {aPktTypeId} is unknown")
        ElseIf (aPayloadBytes > maxLen) Then
            mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW,
                                $"ERROR: Payload bytes must be <= {maxLen} for packet type {aPktTypeName}")
        Else
            result = True
        End If

        Return result

    End Function

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Besides the base reset, this makes the next start send a stop, forgets any running TX test
    ''' and clears the RX accumulators.
    ''' </summary>
    Public Overrides Sub Reset()
        MyBase.Reset()
        mRadStopRequired = True
        mRunningTxTest = Nothing
        ResetRxCounters()
    End Sub

#End Region

#Region "Constructors"

    Public Sub New(aName As String)
        MyBase.New(aName)
        ' Set on every construction, so the first test started afterwards stops the radio before
        ' starting its own test.
        mRadStopRequired = True
        ' Determine the maximum number of TX power levels supported by the device
        If (mNumActivePowerLevels = 0) Then
            ' A one-byte buffer holds the single count value that the tag is expected to hold.
            Dim tagData As Byte() = New Byte(0) {} 'Tag data length is expected to be 1
            Dim tagLen As Byte = 1
            Dim returnedTagDataItems As Byte = Nothing
            Dim result As Integer = Global.TestEngine.teNvmTagRead(TestEngine.TestEngineHandle,
                                                            NVM_TAG_ID_TX_POWER_CTRL_NUM_TX_POWER_TABLE_ENTRY,
                                                            tagLen,
                                                            tagData,
                                                            returnedTagDataItems)
            If (result = 1) Then
                If (returnedTagDataItems <> tagLen) Then
                    mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW,
                                     $"ERROR: NVM read data length error for tag ID {NVM_TAG_ID_TX_POWER_CTRL_NUM_TX_POWER_TABLE_ENTRY}. Expected {tagLen}, got {returnedTagDataItems}.")
                    ' Setting result to 0 sends a wrong-length read into the fallback below, the
                    ' same way a failed read does.
                    result = 0
                ElseIf (tagData(0) < 1) OrElse (tagData(0) > MAX_POWER_TABLE_ENTRIES) Then
                    mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW,
                                     $"ERROR: Number of active power levels ({tagData(0)}) is out of range (1 - {MAX_POWER_TABLE_ENTRIES}).")
                    result = 0
                Else
                    mNumActivePowerLevels = tagData(0)
                End If
            End If
            ' A failed read, a wrong length or an out-of-range count all fall back to
            ' MAX_POWER_TABLE_ENTRIES, so later instances skip this block.
            If (result <> 1) Then
                mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW,
                                 $"Warning: Failed to obtain valid number of active TX power levels from device, assuming max ({MAX_POWER_TABLE_ENTRIES}).")
                mNumActivePowerLevels = MAX_POWER_TABLE_ENTRIES
            End If
            ' Levels are numbered from 0, so 8 active levels give a maximum of 7. The 1-to-MAX
            ' range check keeps the subtraction from going below zero.
            mMaxPowerLevel = CByte(mNumActivePowerLevels - 1)
        End If
    End Sub

#End Region

End Class

''' <summary>
''' Stop an ongoing radio test
''' </summary>
Public Class RadStopTest
    Inherits QHciRadioTest

#Region "Methods"

    ''' <summary>
    ''' Sends the stop unconditionally, unlike StopIfRequired, and clears the shared state only when
    ''' the engine returns 1.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Dim result As Integer = Global.TestEngine.teRadStop(TestEngine.TestEngineHandle)
        If (result = 1) Then
            mRadStopRequired = False
            mRunningTxTest = Nothing
        End If
        Return result
    End Function

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New("RF TEST STOP")
    End Sub

#End Region

End Class

''' <summary>
''' Start CW TX test
''' </summary>
Public Class RadTxCwStartTest
    Inherits QHciRadioTest

#Region "Constructors"

    Public Sub New()
        MyBase.New("CW TX")
        ' Parameter order matters: PerformTest reads index 0 as the channel and index 1 as the
        ' power.
        Me.Parameters.Add(New TestParameter($"Channel (0-{MAX_BREDR_CHANNEL})", DEFAULT_BREDR_CHANNEL, TestParameter.DataType.UINT))
        ' The base constructor has already run, so mMaxPowerLevel holds the device's value (or the
        ' fallback) when the label and default are built.
        Me.Parameters.Add(New TestParameter($"Power (0-{mMaxPowerLevel})", mMaxPowerLevel, TestParameter.DataType.UINT))
    End Sub

#End Region

#Region "Methods"

    Public Overrides Function PerformTest() As Integer
        ' Any earlier test is stopped first. The range checks below still run if the stop failed,
        ' but the transmit starts only while result is 1.
        Dim result As Integer = StopIfRequired()
        Dim channel As Byte = CByte(Me.Parameters(0).Value)
        Dim power As Byte = CByte(Me.Parameters(1).Value)
        If (channel > MAX_BREDR_CHANNEL) Then
            mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW, $"ERROR: Channel must be <= {MAX_BREDR_CHANNEL}")
            result = 0
        ElseIf (power > mMaxPowerLevel) Then
            mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW, $"ERROR: Power must be <= {mMaxPowerLevel}")
            result = 0
        End If
        If (result = 1) Then
            result = Global.TestEngine.teRadTxCwStart(TestEngine.TestEngineHandle, channel, power)
            If (result = 1) Then
                ReportBrEdrChannelFrequency(channel)
                mRadStopRequired = True
                ' Records this instance as the running TX test, and the flag makes the next test
                ' stop it.
                mRunningTxTest = Me
            End If
        End If
        Return result
    End Function

#End Region

End Class

''' <summary>
''' Start continuous radio RX (RSSI) test
''' </summary>
Public Class RadRxContStartTest
    Inherits QHciRadioTest

#Region "Inner Classes"

    ''' <summary>
    ''' Values 0 and 1 are passed to the engine as the technology byte, and they also choose between
    ''' the LE and BR/EDR frequency formulas.
    ''' </summary>
    Protected Enum TechType As Byte
        <Description("BREDR")>
        BREDR
        <Description("LE")>
        LE
    End Enum

    ''' <summary>
    ''' The ordinal value, 0 to 3, is sent as the PHY byte, and it is sent even for BR/EDR.
    ''' </summary>
    Protected Enum LePhy As Byte
        <Description("1M")>
        LE_1M
        <Description("2M")>
        LE_2M
        <Description("Coded S=8")>
        LE_CODED_S8
        <Description("Coded S=2")>
        LE_CODED_S2
    End Enum

    ''' <summary>
    ''' The ordinal position, not a gain order, is sent to the device, so HIGH is 0 and HIGH_PLUS is
    ''' 4. Reordering the members changes the values sent.
    ''' </summary>
    Protected Enum SwGain As Byte
        <Description("High")>
        HIGH
        <Description("Normal")>
        NORMAL
        <Description("Low")>
        LOW
        <Description("Low-Minus")>
        LOW_MINUS
        <Description("High-Plus")>
        HIGH_PLUS
    End Enum

#End Region

#Region "Data"

    ''' <summary>
    ''' These values are copied from the parameters in PerformTest so the continuous RSSI reads use
    ''' the settings the test was started with.
    ''' </summary>
    Private mReportIntervalSecs As Byte
    Private mTechType As TechType
    Private mChannel As Byte
    Private mNumSamples As Byte

#End Region

#Region "Constructors"

    Public Sub New()

        MyBase.New("CONTINUOUS RX")

        Me.ContinuousEnabled = True
        ' Parameter indices 0 to 5 (tech, channel, gain, PHY, samples, interval) are read by
        ' position in PerformTest, so keep this order.
        Me.Parameters.Add(New TestParameter("Tech. Type", TechType.BREDR,
        TestParameter.DataType.UINT, GetType(TechType)))
        Me.Parameters.Add(New TestParameter($"Channel (0-{MAX_BREDR_CHANNEL})", DEFAULT_BREDR_CHANNEL,
            TestParameter.DataType.UINT))
        Me.Parameters.Add(New TestParameter("SW Gain", SwGain.NORMAL, TestParameter.DataType.UINT,
                                            GetType(SwGain)))
        Me.Parameters.Add(New TestParameter("LE PHY", LePhy.LE_1M, TestParameter.DataType.UINT, GetType(LePhy)))
        Me.Parameters.Add(New TestParameter("Num. Samples", 10UI, TestParameter.DataType.UINT))
        Me.Parameters.Add(New TestParameter("Report interval (s)", 1, TestParameter.DataType.UINT))

    End Sub

#End Region

#Region "Overrides"

    Public Overrides Function PerformTest() As Integer
        Dim result As Integer = StopIfRequired()
        Dim gain As Byte
        Dim phy As Byte

        ' The fields are refreshed before the stop result is checked, so they change even when the
        ' test does not start.
        mTechType = CType(Me.Parameters(0).Value, TechType)
        mChannel = CByte(Me.Parameters(1).Value)
        gain = CByte(Me.Parameters(2).Value)
        phy = CByte(Me.Parameters(3).Value)
        mNumSamples = CByte(Me.Parameters(4).Value)
        mReportIntervalSecs = CByte(Me.Parameters(5).Value)

        If (result = 1) Then
            ' LE channels must be 0 to 39, and anything else is checked against the BR/EDR limit
            ' of 78. An LE channel that passes the first check can never fail the second.
            If (mTechType = TechType.LE) AndAlso (mChannel > MAX_LE_CHANNEL) Then
                mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW, $"ERROR: Channel must be <= {MAX_LE_CHANNEL} for LE RX")
                result = 0
            ElseIf (mChannel > MAX_BREDR_CHANNEL) Then
                mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW, $"ERROR: Channel must be <= {MAX_BREDR_CHANNEL} for BR/EDR RX")
                result = 0
            End If
        End If
        If result = 1 Then
            ' The tech type goes to the engine as its byte value. gain and phy are sent as the raw
            ' parameter values without range checks.
            result = Global.TestEngine.teRadRxContStart(TestEngine.TestEngineHandle, CType(mTechType, Byte), mChannel, gain, phy)
            If result = 1 Then
                If mTechType = TechType.LE Then
                    ReportLeChannelFrequency(mChannel)
                Else
                    ReportBrEdrChannelFrequency(mChannel)
                End If
                mRadStopRequired = True
                ' This turns continuous mode back on after an earlier failed RSSI read turned it
                ' off.
                Me.ContinuousEnabled = True
            End If
        End If
        Return result
    End Function

    Public Overrides Function GetContinuousTestPeriod() As Integer
        ' Converts the interval from seconds to milliseconds, so 1 s gives 1000. An interval of 0
        ' gives a period of 0.
        Return mReportIntervalSecs * 1000
    End Function

    Public Overrides Function PerformContinuousTest() As Integer

        Dim rssiDb As SByte
        ' mNumSamples is passed to the engine together with the stored tech type and channel. The
        ' result is returned in rssiDb as a signed byte.
        Dim result As Integer = Global.TestEngine.teRadRxGetRssi(TestEngine.TestEngineHandle, CType(mTechType, Byte), mChannel, mNumSamples, rssiDb)

        If (result = 1) Then
            mReporter.Report(IReporter.ReportWindows.DEFAULT_WINDOW, $"RSSI (dBm): {rssiDb.ToString}")
        Else
            mReporter.Report(IReporter.ReportWindows.SUMMARY_WINDOW, "ERROR: Failed to get RSSI")
            ' After a failed read, continuous mode is turned off so no more RSSI reads are
            ' reported until the test is started again.
            Me.ContinuousEnabled = False
        End If
        Return result

    End Function

#End Region

End Class
