' Runs a WiFi receive test that starts reception at a chosen frequency and then reports packet
' statistics repeatedly until stopped. PerformTest validates the frequency, disables the app and,
' when Start is chosen, starts reception and marks itself as the running continuous test. The
' framework then calls PerformContinuousTest every GetContinuousTestPeriod milliseconds, each call
' reading statistics without stopping reception. StopTestMode reads statistics one last time with
' the stop flag set. mFreqMhz and mReportIntervalSecs are captured in PerformTest and reused by
' these later calls.
Imports System.ComponentModel

Imports TELDEDOR.HostTools.Common.TestControl


Public Class WifiRxTest
    Inherits WifiRadioTest

    Private mFreqMhz As UShort
    Private mReportIntervalSecs As Byte


    Private Enum RxControl
        <Description("Start")> RX_START
        <Description("Stop")> RX_STOP
    End Enum

    Public Sub New()
        MyBase.New("WIFI RX")
        Me.ContinuousEnabled = True
        Me.Parameters.Add(New TestParameter("Start/Stop", CLng(RxControl.RX_START), TestParameter.DataType.ENUM, GetType(RxControl)))
        Me.Parameters.Add(New TestParameter("Frequency (MHz)", 2442, TestParameter.DataType.RANGE))
        Me.Parameters.Add(New TestParameter("Report interval (s)", 1, TestParameter.DataType.ENUM))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Its result gates every later step; choosing Stop runs only this, the frequency check and
        ' DisableApp, without starting reception.
        Dim lRC As Integer = StopIfRequired()
        Dim lRxCtrl As RxControl = CType(CInt(Me.Parameters(0).Value), RxControl)
        mFreqMhz = CUShort(Me.Parameters(1).Value)
        mReportIntervalSecs = CByte(Me.Parameters(2).Value)

        If lRC = TestBase.RESULT_SUCCESS Then
            If Not (Me.FreqInRange(mFreqMhz)) Then lRC = TestBase.RESULT_FAILURE
        End If

        If lRC = TestBase.RESULT_SUCCESS Then lRC = TestEngine.DisableApp()

        If lRC = TestBase.RESULT_SUCCESS Then
            If (lRxCtrl = RxControl.RX_START) Then
                lRC = Global.TestEngine.teWifiRadRxStart(TestEngine.TestEngineHandle, mFreqMhz, 0UI)

                ' mRunningTest and ContinuousEnabled are set only when reception actually started.
                If lRC = TestBase.RESULT_SUCCESS Then
                    Me.ContinuousEnabled = True
                    mRunningTest = Me
                End If
            End If
        End If

        Return lRC
    End Function

    ''' <summary>
    ''' Converts the interval chosen in PerformTest to milliseconds, e.g. 1 s gives 1000.
    ''' </summary>
    Public Overrides Function GetContinuousTestPeriod() As Integer
        Return (mReportIntervalSecs * 1000)
    End Function


    ''' <summary>
    ''' A failed status read turns off continuous mode so polling does not continue.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer
        Dim lRC As Integer = GetRxStats(False)

        If lRC <> TestBase.RESULT_SUCCESS Then
            Me.ContinuousEnabled = False
        End If

        Return lRC
    End Function

    ''' <summary>
    ''' Passes the stop request as a byte flag (1 stops reception, 0 keeps it running) at the same
    ''' frequency that was started; the reserved output is ignored.
    ''' </summary>
    Private Function GetRxStats(ByVal aStopRx As Boolean) As Integer
        Dim lStopRx As Byte = If(aStopRx, CByte(1), CByte(0))
        Dim lRssiDbm As Integer
        Dim lTotalPkts As UInteger
        Dim lGoodPkts As UInteger
        Dim lCrcPkts As UInteger
        Dim lReserved As UInteger

        Dim lRC As Integer = Global.TestEngine.teWifiRadRxStatus(TestEngine.TestEngineHandle, mFreqMhz, lStopRx, lRssiDbm, lTotalPkts, lGoodPkts, lCrcPkts, lReserved)

        If lRC <> TestBase.RESULT_SUCCESS Then
            mReporter.Report(IReporter.ReportWindows.SIGNAL, "ERROR: Failed to get RX stats")
        Else
            PrintRxStats(lRssiDbm, lTotalPkts, lGoodPkts, lCrcPkts)
        End If

        Return lRC
    End Function

    Private Sub PrintRxStats(ByVal aRssiDbm As Integer, ByVal aTotalPkts As UInteger, ByVal aGoodPkts As UInteger, ByVal aCrcPkts As UInteger)
        mReporter.Report(IReporter.ReportWindows.SIGNAL, String.Format("{0,-26}{1}", "Total packets: ", aTotalPkts))
        mReporter.Report(IReporter.ReportWindows.SIGNAL, String.Format("{0,-26}{1}", "Good packets: ", aGoodPkts))
        mReporter.Report(IReporter.ReportWindows.SIGNAL, String.Format("{0,-26}{1}", "CRC error packets: ", aCrcPkts))
        mReporter.Report(IReporter.ReportWindows.SIGNAL, String.Format("{0,-26}{1}", "Last RSSI (dBm): ", aRssiDbm))
        ' Packet error rate is the share of packets that were not good, e.g. 200 total and 190
        ' good gives 10 / 200, shown as 5.00%.
        mReporter.Report(IReporter.ReportWindows.RESULT, String.Format("{0,-26}{1:P2}", "PER: ", (aTotalPkts - aGoodPkts) / aTotalPkts))
        mReporter.Report(IReporter.ReportWindows.SIGNAL, "----------------------------------------------------------------------")
    End Sub


    ''' <summary>
    ''' Continuous mode is disabled even when the final status read fails, and that read's code is
    ''' returned.
    ''' </summary>
    Public Overrides Function StopTestMode() As Integer
        Dim lRC As Integer = GetRxStats(True)

        Me.ContinuousEnabled = False

        Return lRC
    End Function
End Class
