' Four hardware tests deal with crystal frequency: one measures and reports the offset at a
' nominal channel, and three write frequency trim settings, each for a different chip family or
' chip type. Every class follows the same pattern: the constructor adds its parameters and decides
' once whether the connected chip supports the test, GetExecuteValidity returns that decision, and
' PerformTest reads the parameters, calls the engine and reports text. Inside PerformTest, lRC
' carries the first failing result forward, so later checks and engine calls are skipped once a
' step fails, and that code is returned.
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.XapHelperClr

Public Class GetFreqOffsetTest
    Inherits Test

    Private ReadOnly mSupported As Boolean = False


    Public Sub New()
        MyBase.New("Get Freq. Offset")

        Me.Parameters.Add(New TestParameter("Nominal Freq. (MHz)", 2441, TestParameter.DataType.RANGE))
        Dim lRssiDbm As Double
        ' Support needs chip family 1 and a successful trial RSSI read at 2441 MHz; AndAlso means
        ' the trial read is only attempted on family 1.
        mSupported = (TestEngine.ChipFamily = 1) AndAlso (Global.TestEngine.refEpGetRssiDbm(TestEngine.TestEngineHandle, 2441, 50, lRssiDbm) = TestBase.RESULT_SUCCESS)
    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        Return mSupported
    End Function

    ''' <summary>
    ''' Runs only when the RXDATA1 call succeeds; if the offset read then fails, nothing more is
    ''' reported but its code is still returned.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Dim lNominalFreqMhz As UShort = CUShort(Me.Parameters(0).Value)
        Dim lRC As Integer = Global.TestEngine.radiotestRxdata1(TestEngine.TestEngineHandle, lNominalFreqMhz, 0, 0) ' HW bug, so need to give it a nudge...
        Dim lFreqOffsetPpm As Double

        If lRC <> TestBase.RESULT_SUCCESS Then
            mReporter.Report(IReporter.ReportWindows.TEXT, "RXDATA1 failed")
        Else
            mReporter.Report(IReporter.ReportWindows.TEXT, "RXDATA1 successful")

            lRC = Global.TestEngine.refEpGetFreqOffset(TestEngine.TestEngineHandle, lFreqOffsetPpm, 100)

            If lRC = TestBase.RESULT_SUCCESS Then
                ' The MHz value is scaled to kHz before conversion, e.g. 2441 MHz becomes 2441000
                ' kHz.
                Dim lFreqOffset_kHz As Double = PpmToKhzOffset(lNominalFreqMhz * 1000UI, lFreqOffsetPpm)

                mReporter.Report(IReporter.ReportWindows.TEXT, String.Format("    Approx. frequency offset (kHz): {0:f3}", lFreqOffset_kHz))
            End If
        End If

        Return lRC
    End Function


    ''' <summary>
    ''' Converts a parts-per-million offset into kHz at the given frequency, e.g. 2441000 kHz at 10
    ''' ppm gives 2441000 * 10 / 1000000 = 24.41 kHz.
    ''' </summary>
    Private Function PpmToKhzOffset(ByVal aFreqKhz As UInteger, ByVal aPpm As Double) As Double
        Return (aFreqKhz * aPpm) / 1000000
    End Function
End Class


Public Class SetFreqTrimsCdaTest
    Inherits Test

    Private ReadOnly mSupported As Boolean = False

    Private Const MIN_TRIM_VALUE As Short = -16
    Private Const MAX_TRIM_VALUE As Short = 15
    Private Const MAX_LOAD_CAP_VALUE As UShort = 31

    Public Sub New()
        MyBase.New("Set Freq. Trims")

        Me.Parameters.Add(New TestParameter(String.Format("Load Cap. (0...{0})", MAX_LOAD_CAP_VALUE), 16, TestParameter.DataType.RANGE))
        Me.Parameters.Add(New TestParameter(String.Format("Freq. Trim ({0}...{1})", MIN_TRIM_VALUE, MAX_TRIM_VALUE), 0, TestParameter.DataType.NUMERIC))
        ' Only chip family 4 runs this test.
        mSupported = (TestEngine.ChipFamily = 4)
    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        Return mSupported
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim lRC As Integer = TestBase.RESULT_SUCCESS

        Dim lLoadCap As UShort = CUShort(Me.Parameters(0).Value)
        Dim lFreqTrim As Short  = CShort(Me.Parameters(1).Value)

        ' The load capacitance is unsigned, so only the upper bound needs checking; the trim is
        ' range-checked only if this passes.
        If lLoadCap > MAX_LOAD_CAP_VALUE Then
            mReporter.Report(IReporter.ReportWindows.TEXT, String.Format("ERROR: Load Capacitance must be between 0 and {0}", MAX_LOAD_CAP_VALUE))
            lRC = TestBase.RESULT_FAILURE
        End If

        If (lRC = TestBase.RESULT_SUCCESS) Then

            If (lFreqTrim < MIN_TRIM_VALUE) OrElse (lFreqTrim > MAX_TRIM_VALUE) Then
                mReporter.Report(IReporter.ReportWindows.TEXT, String.Format("ERROR: Freq. Trim must be between {0} and {1}", MIN_TRIM_VALUE, MAX_TRIM_VALUE))
                lRC = TestBase.RESULT_FAILURE
            End If
        End If

        If (lRC = TestBase.RESULT_SUCCESS) Then
            lRC = Global.TestEngine.teMcSetXtalLoadCapacitance(TestEngine.TestEngineHandle, lLoadCap)

            If (lRC <> TestBase.RESULT_SUCCESS) Then
                mReporter.Report(IReporter.ReportWindows.TEXT, "ERROR: Failed to set Load Capacitance")
            End If
        End If

        If (lRC = TestBase.RESULT_SUCCESS) Then
            ' Reinterprets the signed trim's bits as unsigned for the engine call, e.g. -16
            ' becomes 0xFFF0 (65520), while 0 to 15 are unchanged.
            Dim lTrimAsTwosComplement As UShort = BitConverter.ToUInt16(BitConverter.GetBytes(lFreqTrim), 0)
            Dim lOriginalMibValue As Short = 0

            ' Only reached after the load capacitance was set successfully, so a failed
            ' capacitance write leaves the trim untouched.
            lRC = Global.TestEngine.teMcSetXtalFreqTrim(TestEngine.TestEngineHandle, lTrimAsTwosComplement, lOriginalMibValue)

            If (lRC <> TestBase.RESULT_SUCCESS) Then
                mReporter.Report(IReporter.ReportWindows.TEXT, "ERROR: Failed to set Freq. Trim")
            End If
        End If

        Return lRC
    End Function
End Class


Public Class SetFreqTrimsCda2Test
    Inherits Test

    Private ReadOnly mSupported As Boolean = False

    Private Const MAX_FINE_TRIM_VALUE As Short = 31
    Private Const MAX_COARSE_TRIM_VALUE As UShort = 31

    Public Sub New()
        MyBase.New("Set Freq. Trims")
        Me.Parameters.Add(New TestParameter(String.Format("Coarse Trim (0...{0})", MAX_COARSE_TRIM_VALUE), 16, TestParameter.DataType.RANGE))
        Me.Parameters.Add(New TestParameter(String.Format("Fine Trim (0...{0})", MAX_FINE_TRIM_VALUE), 16, TestParameter.DataType.RANGE))
        ' Only chip family 5 runs this test; both trims are unsigned, so only upper bounds are
        ' checked.
        mSupported = (TestEngine.ChipFamily = 5)
    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        Return mSupported
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim lRC As Integer = TestBase.RESULT_SUCCESS
        Dim lCrsTrim As UShort = CUShort(Me.Parameters(0).Value)
        Dim lFineTrim As UShort = CUShort(Me.Parameters(1).Value)

        If (lCrsTrim > MAX_COARSE_TRIM_VALUE) Then
            mReporter.Report(IReporter.ReportWindows.TEXT, String.Format("ERROR: Coarse trim must be between 0 and {0}", MAX_COARSE_TRIM_VALUE))
            lRC = TestBase.RESULT_FAILURE
        End If

        If (lRC = TestBase.RESULT_SUCCESS) Then
            If (lFineTrim > MAX_FINE_TRIM_VALUE) Then
                mReporter.Report(IReporter.ReportWindows.TEXT, String.Format("ERROR: Fine trim must be between 0 and {0}", MAX_FINE_TRIM_VALUE))
                lRC = TestBase.RESULT_FAILURE
            End If
        End If

        ' Coarse trim is written before fine trim, and the fine trim write is skipped if the
        ' coarse one fails.
        If (lRC = TestBase.RESULT_SUCCESS) Then
            lRC = Global.TestEngine.teCda2SetXtalCoarseTrim(TestEngine.TestEngineHandle, lCrsTrim)

            If (lRC <> TestBase.RESULT_SUCCESS) Then
                mReporter.Report(IReporter.ReportWindows.TEXT, "ERROR: Failed to set coarse trim")
            End If
        End If

        If (lRC = TestBase.RESULT_SUCCESS) Then
            lRC = Global.TestEngine.teCda2SetXtalFineTrim(TestEngine.TestEngineHandle, lFineTrim)

            If (lRC <> TestBase.RESULT_SUCCESS) Then
                mReporter.Report(IReporter.ReportWindows.TEXT, "ERROR: Failed to set fine trim")
            End If
        End If

        Return lRC
    End Function
End Class


Public Class SetHcFreqTrimTestReg
    Inherits Test

    Private ReadOnly mSupported As Boolean = False

    Public Sub New()
        MyBase.New("Set Freq. trim")
        Me.Parameters.Add(New TestParameter("Freq. Trim (hex)", &H32, TestParameter.DataType.HEX))
        ' Unlike the family-specific tests, support here depends on the exact chip type.
        mSupported = (TestEngine.ChipType = XapHelper.ChipTypes.BC02)
    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        Return mSupported
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim lOriginalMibValue As Short = 0
        Dim lTrim As UShort = CUShort(Me.Parameters(0).Value)
        ' The trim is passed as entered, with no range check or sign conversion, and the call
        ' writes a value back into lOriginalMibValue.
        Dim lRC As Integer = Global.TestEngine.teMcSetXtalFreqTrim(TestEngine.TestEngineHandle, lTrim, lOriginalMibValue)

        If (lRC = TestBase.RESULT_SUCCESS) Then
            ' Shows both the requested trim and the returned MIB value in hex and decimal.
            mReporter.Report(IReporter.ReportWindows.TEXT, String.Format("    XtalFreqTrim MIB value for trim value 0x{0:X2} ({1}) = 0x{2:X2} ({3})", lTrim, lTrim, lOriginalMibValue, lOriginalMibValue))
        End If

        Return lRC
    End Function
End Class
