' Runs a WLAN transmit test mode on the device and keeps track of at most one running mode through
' the Shared field mRunningTest in WifiRadioTest. StopIfRequired calls StopTestMode on whichever
' test last started a mode, and clears the slot only when that stop succeeds.
' WifiTxTest.PerformTest follows this order: it stops the previous mode, validates its nine
' parameters, calls TestEngine.DisableApp, and may query the target power. It then starts
' transmission with teWifiRadTx and records itself as the running test. As a result, the next
' PerformTest on any WifiRadioTest subclass switches the mode off first.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl

Public Class WifiTxTest
   Inherits WifiRadioTest

   'CONSTANTS
   Const MIN_PACKET_LEN As UInt16 = 100US
   ''' <summary>
   ''' Packet lengths from 100 to 4090 bytes inclusive are enforced, but only in FRAME and TX99
   ''' modes.
   ''' </summary>
   Const MAX_PACKET_LEN As UInt16 = 4090US

   'Some radios only take integer values so power is x2
   Const DEFAULT_SPECIFIED_POWER As UInt16 = 16US
   ''' <summary>
   ''' Power is given in half-dBm units, so the default 16 means 8 dBm and the limit 35 means 17.5
   ''' dBm.
   ''' </summary>
   Const MAX_SPECIFIED_POWER As UInt16 = 35US

   Const MIN_DUTY_CYCLE As Byte = 1
   Const MAX_DUTY_CYCLE As Byte = 100
   ''' <summary>
   ''' The duty cycle is checked against the range 1 to 100 only in FRAME mode; the default of 99
   ''' passes.
   ''' </summary>
   Const DEFAULT_DUTY_CYCLE As Byte = 99

   Private Enum TxMode
      <Description("Off")> OFF = 0
      <Description("Sine (CW)")> SINE = 1
      <Description("Frame (lim. pkts.)")> FRAME = 2
      <Description("Pkt. (continuous)")> TX99 = 3
   End Enum

   ''' <summary>
   ''' Each rate is passed to the device as its number. There are gaps between the 11b group (0-6),
   ''' the OFDM group (10-14) and the MCS group (20-23).
   ''' </summary>
   Private Enum Rate
      'sine/11b rates
      <Description("1 Mbps (lpa)")> RATE_1MBPS_LP = 0
      <Description("2 Mbps (lpa)")> RATE_2MBPS_LP = 1
      <Description("5.5 Mbps (lpa)")> RATE_5_5MBPS_LP = 2
      <Description("11 Mbps (lpa)")> RATE_11MBPS_LP = 3
      <Description("2 Mbps (spa)")> RATE_2MBPS_SP = 4
      <Description("5.5 Mbps (spa)")> RATE_5_5MBPS_SP = 5
      <Description("11 Mbps (spa)")> RATE_11MBPS_SP = 6

      'other rates
      <Description("6 Mbps")> RATE_6MBPS = 10
      <Description("9 Mbps")> RATE_9MBPS = 11
      <Description("12 Mbps")> RATE_12MBPS = 12
      <Description("18 Mbps")> RATE_18MBPS = 13
      <Description("24 Mbps")> RATE_24MBPS = 14


      <Description("MCS 0")> RATE_MCS0 = 20
      <Description("MCS 1")> RATE_MCS1 = 21
      <Description("MCS 2")> RATE_MCS2 = 22
      <Description("MCS 3")> RATE_MCS3 = 23
   End Enum

   Private Enum PowerMode
      <Description("Auto")> AUTO
      <Description("Specified")> SPECIFIED
   End Enum

   ''' <summary>
   ''' GI_SHORT is 1 and GI_LONG is 2; 0 is not a member.
   ''' </summary>
   Private Enum GuardInterval
      <Description("Short")> GI_SHORT = 1
      <Description("Long")> GI_LONG
   End Enum

   ''' <summary>
   ''' Parameters are added in the order PerformTest reads them, indices 0 to 8, so inserting one
   ''' shifts every later index.
   ''' </summary>
   Sub New()
      MyBase.New("WIFI TX")

      Dim txModeTp As New TestParameter("Mode", TxMode.TX99, TestParameter.DataType.INDEX, GetType(TxMode))
      Parameters.Add(txModeTp)

      Dim freqTp As New TestParameter("Frequency (MHz)", 2442L, TestParameter.DataType.LONG_Renamed)
      Parameters.Add(freqTp)

      Dim rateTp As New TestParameter("Rate", Rate.RATE_24MBPS, TestParameter.DataType.LONG_Renamed, GetType(Rate))
      Parameters.Add(rateTp)

      Dim giTp As New TestParameter("Guard Interval", GuardInterval.GI_SHORT, TestParameter.DataType.INDEX, GetType(GuardInterval))
      Parameters.Add(giTp)

      'Leave uncapped when set to zero (Max packets)
      Dim maxPktsTp As New TestParameter("Max. Packets", 0L, TestParameter.DataType.LONG_Renamed)
      Parameters.Add(maxPktsTp)

      Dim pktLenTp As New TestParameter("Packet length (bytes)", 1500L, TestParameter.DataType.LONG_Renamed)
      Parameters.Add(pktLenTp)

      'NOTE: 
      'Some Radios only support the "AUTO" power mode and re-report whatever power sent set. Whilst other radios 
      'can do a "Specified" power mode. 
      Dim pwrModeTp As New TestParameter("Power Mode", PowerMode.AUTO, TestParameter.DataType.INDEX, GetType(PowerMode))
      Parameters.Add(pwrModeTp)

      Dim pwrValTp As New TestParameter("Power (dBm x2)", DEFAULT_SPECIFIED_POWER, TestParameter.DataType.LONG_Renamed)
      Parameters.Add(pwrValTp)

      Dim dutyCycleTp As New TestParameter("Duty Cycle", DEFAULT_DUTY_CYCLE, TestParameter.DataType.INDEX)
      Parameters.Add(dutyCycleTp)
   End Sub

   Public Overrides Function StopTestMode() As Integer
      ' Passing all zeros sends mode 0, which is TxMode.OFF, together with zeroed settings.
      Return Global.TestEngine.teWifiRadTx(TestEngine.TestEngineHandle, 0, 0, 0, 0, 0, 0, 0, 0, 0)
   End Function

   Public Overloads Overrides Function PerformTest() As Integer
      Dim tgtPwr As Double
      ' If stopping the previous mode fails, result is not 1 and every later step is skipped,
      ' though the parameters below are still converted.
      Dim result As Integer = StopIfRequired()
      Dim mode As Byte = CByte(Parameters.Item(0).Value)
      Dim freq As UInt16 = CUShort(Parameters.Item(1).Value)
      Dim txRate As UInt16 = CUShort(Parameters.Item(2).Value)
      Dim gi As Byte = CByte(Parameters.Item(3).Value)
      Dim maxPkts As UInt16 = CUShort(Parameters.Item(4).Value)
      Dim pktLen As UInt16 = CUShort(Parameters.Item(5).Value)
      Dim pwrMode As Byte = CByte(Parameters.Item(6).Value)
      Dim pwrVal As UInt16 = CUShort(Parameters.Item(7).Value)
      Dim dutyCycle As Byte = CByte(Parameters.Item(8).Value)

      If result = 1 Then
         'Check the frequency
         If FreqInRange(freq) = False Then
            result = 0
         Else
            'Check for packet length
            If (mode = TxMode.FRAME OrElse mode = TxMode.TX99) AndAlso (pktLen < MIN_PACKET_LEN OrElse pktLen > MAX_PACKET_LEN) Then
               ' These checks form one ElseIf chain, so only the first matching branch runs. For
               ' example, SINE mode with SPECIFIED power only warns and skips the power-value and
               ' duty-cycle checks. A FRAME run with power 40 fails on power, and its duty cycle
               ' is never checked.
               mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Packet length must be between {0} and {1}", MIN_PACKET_LEN, MAX_PACKET_LEN))
               result = 0
            ElseIf mode = TxMode.SINE AndAlso pwrMode = PowerMode.SPECIFIED Then
               'Check for SPECIFIED power in SINE mode
               mReporter.Report(IReporter.ReportWindows.Results, "WARNING: Power settings ignored due to selected mode.")
            ElseIf pwrVal > MAX_SPECIFIED_POWER Then
               'Check power value
               mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Power value must be less than {0}.", MAX_SPECIFIED_POWER))
               result = 0
            ElseIf mode = TxMode.FRAME Then
               'This check applies regardless if 'AUTO' or 'SPECIFIED' due to a 11G radio
               'Check for valid duty cycle value
               If (dutyCycle < MIN_DUTY_CYCLE) OrElse (dutyCycle > MAX_DUTY_CYCLE) Then
                  mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Duty Cycle must be between {0} and {1}", MIN_DUTY_CYCLE, MAX_DUTY_CYCLE))
                  result = 0
               End If
            End If
            ' This runs after the chain and only if result is still 1. With maxPkts > 0 in SINE or
            ' TX99 mode it warns, but the value is still passed to teWifiRadTx.
            If result = 1 AndAlso maxPkts > 0 AndAlso mode <> TxMode.OFF AndAlso mode <> TxMode.FRAME Then
               'Max packets only for frame mode
               mReporter.Report(IReporter.ReportWindows.Results, "WARNING: Max. Packets value ignored due to selected mode.")
            End If
         End If
      End If

      'Prevent the audio app from interfering
      If result = 1 Then
         ' The return value of DisableApp replaces result, so a failure here stops the test before
         ' anything is transmitted.
         result = TestEngine.DisableApp
      End If

      'Work out the target power with the channel loss already added
      If (result = 1) AndAlso (mode <> TxMode.OFF AndAlso pwrMode = PowerMode.AUTO) Then
         ' The target power is queried only for a non-OFF mode with AUTO power. tgtPwr is reported
         ' but not passed on; teWifiRadTx still receives pwrVal.
         result = Global.TestEngine.teWifiRadTxGetTgtPwr(TestEngine.TestEngineHandle, freq, txRate, 0US, tgtPwr)
         If result = 1 Then
            mReporter.Report(IReporter.ReportWindows.Results, String.Format("Target power = {0} dBm.", tgtPwr))
         End If
      End If

      If result = 1 Then
         ' Selecting OFF mode also goes through this call and is recorded as running, so its
         ' StopTestMode is called before the next start.
         result = Global.TestEngine.teWifiRadTx(TestEngine.TestEngineHandle, mode, freq, txRate, gi, maxPkts, pktLen, pwrMode, pwrVal, dutyCycle)
         If result = 1 Then
            mRunningTest = Me
         End If
      End If

      Return result
   End Function
End Class

''' <summary>
''' Base for the WLAN radio tests; it provides the Shared running-test slot, the stop-before-start
''' helper and the band check.
''' </summary>
Public MustInherit Class WifiRadioTest
      Inherits Test

   'FREQUENCY RANGE VALUES
   Const MIN_FREQ_2G4 As UInt16 = 2412US
   ''' <summary>
   ''' The allowed bands are 2412-2484 MHz and 5160-5885 MHz, both inclusive.
   ''' </summary>
   Const MAX_FREQ_2G4 As UInt16 = 2484US
   Const MIN_FREQ_5G As UInt16 = 5160US
   Const MAX_FREQ_5G As UInt16 = 5885US

   ''' <summary>
   ''' Each subclass switches off its own hardware mode here; StopIfRequired reaches this through
   ''' the Shared slot.
   ''' </summary>
   Public MustOverride Function StopTestMode() As Integer

   ''' <summary>
   ''' Keeps track of the running test
   ''' </summary>
   Protected Shared mRunningTest As WifiRadioTest = Nothing

   ''' <summary>
   ''' Reset clears the slot without calling StopTestMode.
   ''' </summary>
   Public Overrides Sub Reset()
      MyBase.Reset()
      mRunningTest = Nothing
   End Sub

   Public Sub New(ByVal aName As String)
      'Target the base
      MyBase.New(aName)

      ' The slot is Shared, so constructing any subclass clears it without stopping the mode that
      ' was being tracked.
      mRunningTest = Nothing
   End Sub

   Protected Function StopIfRequired() As Integer
      Dim result As Integer = 1
      ' The slot is cleared only when the stop succeeds, so after a failure the next call tries
      ' the same test's StopTestMode again.
      If mRunningTest IsNot Nothing Then
         result = mRunningTest.StopTestMode
         If result = 1 Then
            mRunningTest = Nothing
         Else
            mReporter.Report(IReporter.ReportWindows.Results, "ERROR: Failed to stop previous test mode")
         End If
      End If
      Return result
   End Function

   ''' <summary>
   ''' Checks if frequency value is within range of 2.4GHz and 5GHz band
   ''' </summary>
   ''' <param name="aFreqMhz">The frequency value to be checked with</param>
   ''' <returns>True if frequency value is within range, otherwise False</returns>
   Protected Function FreqInRange(ByVal aFreqMhz As UInt16) As Boolean
      Dim inRange As Boolean = False

      ' For example, 2442 lies in the first band and passes, while 5000 falls between the bands
      ' and is reported together with both ranges.
      If ((aFreqMhz >= MIN_FREQ_2G4) AndAlso (aFreqMhz <= MAX_FREQ_2G4)) OrElse _
      ((aFreqMhz >= MIN_FREQ_5G) AndAlso (aFreqMhz <= MAX_FREQ_5G)) Then
         inRange = True
      Else
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Frequency ({0} MHz) is outside of the allowed ranges ({1} - {2}, {3} - {4})", aFreqMhz, MIN_FREQ_2G4, MAX_FREQ_2G4, MIN_FREQ_5G, MAX_FREQ_5G))
      End If

      Return inRange
   End Function

End Class
