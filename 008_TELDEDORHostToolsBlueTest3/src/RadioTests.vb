' Defines the tests run against a chip through TestEngine. Each constructor registers named, typed
' inputs in Parameters. PerformTest reads them back by position, narrows them to the widths the
' native call takes, and returns that call's status; this code treats a status of 1 as success.
' GetReport returns either an empty string or a line with a {0} slot for the outcome. Radio tests
' share RadioTest for clamping values and packing transmit power into two words. The BER tests add
' a continuous mode that polls error counters and prints them either as a list or as a rolling
' table.
Imports TELDEDOR.HostTools.Common
Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Reads one ADC channel and writes its raw value in hex, or a failure line, to the Main window.
''' </summary>
Public Class ReadAdcTest
  Inherits Test
  Public Sub New()
    MyBase.New("Read ADC")

    ' Single-chip parts default to channel 0. On multi-chip parts the default depends on chip
    ' type: 24 for CT_BC7P17 and 9 for any other type.
    Dim defaultAdcNumber As Long = 0

    If TestEngine.ChipIsMulti Then
      If TestEngine.ChipType = XapHelperClr.XapHelper.ChipTypes.CT_BC7P17 Then
        defaultAdcNumber = 24
      Else
        defaultAdcNumber = 9
      End If
    End If
    Parameters.Add(New TestParameter("ADC number", defaultAdcNumber, TestParameter.DataType.Integer))
    ' The delay and flag inputs exist only for chip family 4, so indexes 1 and 2 are valid only
    ' then. PerformTest guards its reads with the same test.
    If TestEngine.ChipFamily = 4 Then
      Parameters.Add(New TestParameter("Delay (ms)", CType(0, Long), TestParameter.DataType.Integer))
      Parameters.Add(New TestParameter("Extra flag", CType(0, Long), TestParameter.DataType.Integer))
    End If
  End Sub

  Protected Overrides Function GetReport() As String
    Return String.Empty
  End Function

  Public Overrides Function PerformTest() As Integer
    Dim resp As UShort
    Dim delay As UShort
    Dim extraFlag As UShort
    ' For any other family, delay and extraFlag keep their default of 0, so teAdcGet still gets
    ' all four arguments.
    If TestEngine.ChipFamily = 4 Then
      delay = CType(Parameters(1).Value, UShort)
      extraFlag = CType(Parameters(2).Value, UShort)
    End If

    Dim retval As Integer = Global.TestEngine.teAdcGet(TestEngine.TestEngineHandle, CType(Parameters(0).Value, UShort), delay, extraFlag, resp)

    If retval = 1 Then
      ' The X format prints upper-case hex, so a reading of 255 shows as 0xFF.
      mReporter.Report(IReporter.ReportWindows.Main, String.Format("ADC {0} value: 0x{1:X}", Parameters(0).Value, resp))
    Else
      mReporter.Report(IReporter.ReportWindows.Main, String.Format("ADC {0} could not be read", Parameters(0).Value))
    End If

    Return retval
  End Function
End Class

''' <summary>
''' Same pattern as ReadAdcTest for a single capacitive pad, but the value read is 32 bits wide.
''' </summary>
Public Class ReadCSenseTest
  Inherits Test
  Public Sub New()
    MyBase.New("Read Capacitive Sensor")
    Parameters.Add(New TestParameter("Pad number", CType(0, Long), TestParameter.DataType.Integer))
  End Sub

  Protected Overrides Function GetReport() As String
    Return String.Empty
  End Function

  Public Overrides Function PerformTest() As Integer
    Dim resp As UInteger

    Dim retval As Integer = Global.TestEngine.teCapacitiveSensorRead(TestEngine.TestEngineHandle, CType(Parameters(0).Value, UShort), resp)

    If retval = 1 Then
      mReporter.Report(IReporter.ReportWindows.Main, String.Format("Capacitive Sense Pad {0} value: 0x{1:X}", Parameters(0).Value, resp))
    Else
      mReporter.Report(IReporter.ReportWindows.Main, String.Format("Capacitive Sense Pad {0} could not be read", Parameters(0).Value))
    End If

    Return retval
  End Function
End Class

''' <summary>
''' Returns the status of TestEngine.DisableApp directly. It takes no parameters and keeps the base
''' report.
''' </summary>
Public Class AppDisableTest
  Inherits Test
  Public Sub New()
    MyBase.New("Disable Application")
  End Sub

  Public Overrides Function PerformTest() As Integer
    Return TestEngine.DisableApp()
  End Function
End Class

Public Class CheckLicenseTest
  Inherits Test
  Public Sub New()
    MyBase.New("Check License")
    Parameters.Add(New TestParameter("Feature ID", CType(0, Long), TestParameter.DataType.Integer))
  End Sub

  Protected Overrides Function GetReport() As String
    Return String.Empty
  End Function

  Public Overrides Function PerformTest() As Integer
    ' The feature list is an array of one element. licensed is sized from its upper bound to
    ' match, so New Byte(0) holds one entry and the loop below runs once.
    Dim features() As UInt16 = {CType(Parameters(0).Value, UInt16)}
    Dim licensed() As Byte = New Byte(features.GetUpperBound(0)) {}
    Dim retval As Integer = Global.TestEngine.teCheckLicenses(TestEngine.TestEngineHandle, CType(features.Length, UInt16), _
                                                     features, licensed)

    If retval = 1 Then
      ' Any nonzero byte in licensed counts as licensed; only 0 reads as unlicensed.
      For i As Integer = 0 To features.GetUpperBound(0)
        mReporter.Report(IReporter.ReportWindows.Main, _
                         String.Format("Feature {0} is {1}.", _
                                       features(i), _
                                       If(licensed(i) = 0, "unlicensed", "licensed")))
      Next
    Else
      ' Name is the title given to the base constructor, here "Check License".
      mReporter.Report(IReporter.ReportWindows.Main, String.Format("{0} FAILED", Name))
    End If

    Return retval
  End Function
End Class

''' <summary>
''' Keeps the outcome of the connect step in mExtraResult so that GetReport can append it after the
''' status slot.
''' </summary>
Public Class EnableDutModeTest
  Inherits Test
  'Handles both "enable dev connect (if necessary)" and "enter DUT mode"
  'in a single call

  Private mExtraResult As String = String.Empty

  Public Sub New()
    MyBase.New("ENABLE DUT MODE")
  End Sub

  Protected Overrides Function GetReport() As String
    ' The {0} is left unescaped for a later format with the status, e.g. "ENABLE DUT MODE {0}
    ' (Device made connectable)".
    Return MyBase.Name + " {0}" + mExtraResult
  End Function

  Public Overrides Function PerformTest() As Integer

    Dim result As Integer
    ' Over QHCi the hci calls are used, otherwise the bccmd calls. Every path sets mExtraResult,
    ' so a rerun never carries over the previous run's suffix.
    If TestEngine.ChipUsesQHci Then
      'the OF will handle the manual-enable-connect in QHCi mode
      result = Global.TestEngine.hciSlave(TestEngine.TestEngineHandle)
      ' If hciSlave does not return 1, DUT mode is not attempted and hciSlave's status is returned
      ' as is.
      If result = 1 Then
        'connection successful
        mExtraResult = " (Device made connectable)"
        ' From here on, the returned status is that of the DUT-mode call, while mExtraResult still
        ' describes the connect step.
        result = Global.TestEngine.hciEnableDeviceUnderTestMode(TestEngine.TestEngineHandle)
      Else
        mExtraResult = " (Enable Dev Connect error)"
      End If
    Else
      result = Global.TestEngine.bccmdEnableDeviceConnect(TestEngine.TestEngineHandle)

      'If the enable dev connect succeeds, or fails because device is already connectable
      'then we go on to enter DUT mode
      If result = 1 Then 'status = success
        mExtraResult = " (Device made connectable)"
      ElseIf result = 2 Then 'status = device already connectable
        mExtraResult = " (Device not made connectable)"
      Else
        mExtraResult = " (Enable Dev Connect error)"
        ' Any status other than 1 or 2 stops here, before DUT mode, and is returned unchanged.
        Return result
      End If

      result = Global.TestEngine.bccmdEnableDeviceUnderTestMode(TestEngine.TestEngineHandle)
    End If

    Return result
  End Function
End Class

Public Class ProvokeFaultTest
  Inherits Test

  ''' <summary>
  ''' Kept in a field so GetReport shows the fault from the last run; before any run it is 0.
  ''' </summary>
  Private mFaultToProvoke As UInt16

  Public Sub New()
    MyBase.New("Provoke Fault")
    Parameters.Add(New TestParameter("Fault (hex)", CType(0, Long), TestParameter.DataType.Hex4))
    mRequiresHq = True
  End Sub

  Protected Overrides Function GetReport() As String
    ' The doubled braces leave a literal {0} slot after formatting, so fault 0x1A gives "Provoke
    ' Fault 0x1A {0}".
    Return String.Format(Name + " 0x{0:X} {{0}}", mFaultToProvoke)
  End Function

  Public Overrides Function PerformTest() As Integer
    ' The Hex4 input is narrowed to 16 bits before it is stored and sent.
    mFaultToProvoke = CType(Parameters(0).Value, UInt16)
    Return Global.TestEngine.bccmdProvokeFault(TestEngine.TestEngineHandle, mFaultToProvoke)
  End Function
End Class

Public Class ReadChipVersionTest
  Inherits Test
  Public Sub New()
    MyBase.New("Read Chip Version")
  End Sub

  Protected Overrides Function GetReport() As String
    Return String.Empty
  End Function

  Public Overrides Function PerformTest() As Integer
    Return TestEngine.GetChipVersion()
  End Function
End Class

#Region "RadioTest related classes"

''' <summary>
''' Base for radio tests. It supplies a report line with a status slot and helpers that turn one
''' Power parameter into the two 16-bit words the transmit calls take, in one of two layouts chosen
''' by chip type.
''' </summary>
Public MustInherit Class RadioTest
  Inherits Test

  ''' <summary>
  ''' Default LO frequency in MHz for Ber1Test and BerLoopBackTest.
  ''' </summary>
  Protected Const DEFAULT_LO_FREQ As Integer = 2441
  Protected Const HQ_TIMEOUT_MS As Integer = 3000

  Protected Enum PowerControlMode
    LEGACY
    ATTEN_MAG_EXP
  End Enum

  ''' <summary>
  ''' These strings serve as labels in parameter names and in range warnings, so a warning names the
  ''' same element the user typed.
  ''' </summary>
  Protected Const INTPA_DISP_STRING As String = "Int"
  Protected Const EXTPA_DISP_STRING As String = "Ext"

  Protected Const ATTEN_DISP_STRING As String = "Atn"
  Protected Const EXP_DISP_STRING As String = "Exp"
  Protected Const MAG_DISP_STRING As String = "Mag"

  Protected Const CWMAG_DISP_STRING As String = "Magnitude"

  ''' <summary>
  ''' Only the two CSRA64105 chip types named here use the attenuation/magnitude/exponent layout;
  ''' every other chip gets LEGACY.
  ''' </summary>
  Protected Function GetPowerControlMode() As PowerControlMode
    Dim retVal As PowerControlMode = PowerControlMode.LEGACY
    If TestEngine.ChipType = XapHelperClr.XapHelper.ChipTypes.CT_CSRA64105_BIT5 OrElse _
    TestEngine.ChipType = XapHelperClr.XapHelper.ChipTypes.CT_CSRA64105_BIT6 Then
      retVal = PowerControlMode.ATTEN_MAG_EXP
    End If
    Return retVal
  End Function

  ''' <summary>
  ''' Clamps aValue into aMin to aMax and writes a warning to the HyperTerminal window when it does.
  ''' For example, 20 with range 0-15 warns and returns 15, and -9 with range -8 to 7 returns -8.
  ''' In-range values pass through unchanged.
  ''' </summary>
  Protected Function CheckValueRangeAndCorrect(ByVal aLabel As String, ByVal aValue As Long, _
                                               ByVal aMin As Long, ByVal aMax As Long) As Long
    Dim retVal As Long = aValue
    If aValue > aMax Then
      mReporter.Report(IReporter.ReportWindows.HyperTerminal, _
                       String.Format("Warning: ""{0}"" value ({1}) is out of range ({2} - {3}). " & _
                        "Value sent will be set to maximum.", aLabel, aValue, aMin, aMax))
      retVal = aMax
    ElseIf aValue < aMin Then
      mReporter.Report(IReporter.ReportWindows.HyperTerminal, _
                       String.Format("Warning: ""{0}"" value ({1}) is out of range ({2} - {3}). " & _
                        "Value sent will be set to minimum.", aLabel, aValue, aMin, aMax))
      retVal = aMin
    End If
    Return retVal
  End Function

  ''' <summary>
  ''' Builds the first power word. In ATTEN_MAG_EXP mode it takes the exponent (element 2), clamps
  ''' it to 0-3, keeps two bits and moves them to bits 4-5, so exponent 2 gives 0x20. In LEGACY mode
  ''' it is the internal PA value (element 1) clamped to 0-255. Returns 0 when the parameter is
  ''' Nothing or not of Power type.
  ''' </summary>
  Protected Function Power1(ByVal aParamIndex As Integer) As UShort
    Dim retVal As UShort = 0
    If Parameters(aParamIndex) IsNot Nothing _
    AndAlso Parameters(aParamIndex).Type = TestParameter.DataType.Power Then
      If GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP Then
        retVal = CType((CheckValueRangeAndCorrect(EXP_DISP_STRING, Parameters(aParamIndex).ValueArray(2), 0, 3) And &H3) << 4, UShort)
      Else
        retVal = CType(CheckValueRangeAndCorrect(INTPA_DISP_STRING, Parameters(aParamIndex).ValueArray(1), 0, 255), UShort)
      End If
    End If
    Return retVal
  End Function

  ''' <summary>
  ''' Builds the second power word. In ATTEN_MAG_EXP mode, attenuation (element 0, range 0-15) fills
  ''' bits 4-7 and magnitude (element 1, range -8 to 7) fills bits 0-3. In LEGACY mode it is the
  ''' external PA value (element 0) clamped to 0-255.
  ''' </summary>
  Protected Function Power2(ByVal aParamIndex As Integer) As UShort
    Dim retVal As UShort = 0
    If Parameters(aParamIndex) IsNot Nothing _
    AndAlso Parameters(aParamIndex).Type = TestParameter.DataType.Power Then
      If GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP Then
        Dim atten As Long = CheckValueRangeAndCorrect(ATTEN_DISP_STRING, Parameters(aParamIndex).ValueArray(0), 0, 15)
        Dim mag As Long = CheckValueRangeAndCorrect(MAG_DISP_STRING, Parameters(aParamIndex).ValueArray(1), -8, 7)
        ' Masking with &HF keeps a negative magnitude as its four-bit two's-complement form: -3
        ' becomes 13. So atten 2, mag 5 gives 0x25, and atten 2, mag -3 gives 0x2D.
        retVal = CType((atten And &HF) << 4 Or (mag And &HF), UShort)
      Else
        retVal = CType(CheckValueRangeAndCorrect(EXTPA_DISP_STRING, Parameters(aParamIndex).ValueArray(0), 0, 255) And &HFF, UShort)
      End If
    End If
    Return retVal
  End Function

  ''' <summary>
  ''' Adds one Power parameter whose element order is the one Power1 and Power2 read: Atn, Mag, Exp,
  ''' or else Ext, Int. The defaults {2,5,0} decode to Power1 0 and Power2 0x25; {255,50} decode to
  ''' Power1 50 and Power2 255.
  ''' </summary>
  Protected Sub AddPowerParamsPktTx()
    If GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP Then
      Parameters.Add(New TestParameter( _
      String.Format("Power ({0},{1},{2})", _
                    ATTEN_DISP_STRING, MAG_DISP_STRING, EXP_DISP_STRING), _
                    New Long() {2, 5, 0}))
    Else
      Parameters.Add( _
      New TestParameter(String.Format("Power ({0},{1})", EXTPA_DISP_STRING, INTPA_DISP_STRING), _
      New Long() {255, 50}))
    End If
  End Sub

  Public Sub New(ByVal aName As String)
    MyBase.New(aName)
  End Sub

  Protected Overrides Function GetReport() As String
    ' Report line with a {0} slot for the status, e.g. "Radio Test CFG PKT {0}".
    Return "Radio Test " + Name + " {0}"
  End Function
End Class

''' <summary>
''' Radio tests that can also run continuously. The buffers below are shared with the
''' PerformContinuousTest of subclasses.
''' </summary>
Public MustInherit Class CtsRadioTest
  Inherits RadioTest

  Protected Const DATA_ARRAY_SIZE As Integer = 64

  ''' <summary>
  ''' In VB the number in the declaration is the upper index, so each buffer has 65 elements,
  ''' indexes 0 to 64.
  ''' </summary>
  Protected mDataArrayUI(DATA_ARRAY_SIZE) As UInteger
  Protected mDataArrayUS(DATA_ARRAY_SIZE) As UInt16

  Public Sub New(ByVal aName As String)
    MyBase.New(aName)
    MyBase.ContinuousEnabled = True
  End Sub

  Public Overrides Function GetContinuousTestPeriod() As Integer
    Return 500
  End Function

End Class

Public MustInherit Class BerTest
  Inherits CtsRadioTest

  ''' <summary>
  ''' Row counter for the table view. It runs from 0 to 13, and the table is cleared and given a new
  ''' header whenever it is 0.
  ''' </summary>
  Private mBerCount As Integer

  Public Sub New(ByVal aName As String)
    MyBase.New(aName)
    mRequiresHq = True
  End Sub

  Public Overrides Function PerformContinuousTest() As Integer
    ' The buffer is filled with counters, of which indexes 0 to 8 are read below. Nothing is
    ' printed unless the call returns 1.
    Dim retVal As Integer = Global.TestEngine.hqGetBer(TestEngine.TestEngineHandle, 1000, mDataArrayUI)

    If retVal = 1 Then
      ' When Main is the active window, each poll prints a labelled list there. When any other
      ' window is active, each poll adds one compact row to the Table window.
      If mReporter.ActiveReportWindow = IReporter.ReportWindows.Main Then
        mReporter.Report(IReporter.ReportWindows.Main, "Bits received:            " & Format(mDataArrayUI(0), "D"))
        mReporter.Report(IReporter.ReportWindows.Main, "Bits in error:            " & Format(mDataArrayUI(1), "D"))
        mReporter.Report(IReporter.ReportWindows.Main, "Access code bit errors:   " & Format(mDataArrayUI(2), "D"))
        mReporter.Report(IReporter.ReportWindows.Main, "Packets received:         " & Format(mDataArrayUI(3), "D"))
        mReporter.Report(IReporter.ReportWindows.Main, "Packets expected:         " & Format(mDataArrayUI(4), "D"))
        mReporter.Report(IReporter.ReportWindows.Main, "Packets w/ header error:  " & Format(mDataArrayUI(5), "D"))
        mReporter.Report(IReporter.ReportWindows.Main, "Packets w/ CRC error:     " & Format(mDataArrayUI(6), "D"))
        mReporter.Report(IReporter.ReportWindows.Main, "Packets w/ uncorr errors: " & Format(mDataArrayUI(7), "D"))
        mReporter.Report(IReporter.ReportWindows.Main, "Sync timeouts:            " & Format(mDataArrayUI(8), "D"))
        mReporter.Report(IReporter.ReportWindows.Main, "==================================")
      Else
        ' Percent of bits in error is bits in error * 100 / bits received, so 5 of 1000 gives 0.5.
        ' UInteger times Integer is computed as Long and / gives a Double, so there is no
        ' overflow, and zero bits received yields NaN or infinity rather than an exception.
        Dim ber As Double = (mDataArrayUI(1) * 100) / mDataArrayUI(0)

        ' On the first row of each block of 14, the table is cleared and the header is rewritten.
        If (mBerCount = 0) Then
          mReporter.Clear(IReporter.ReportWindows.Table)
          mReporter.Report(IReporter.ReportWindows.Table, "%BER  #Bit    #ACErr  #RPkt   #EPkt   #Hdr    #CRC    #Uncorr #Sync")
        End If

        ' Each field is left-aligned: the rate in 6 columns with two decimals (0.5 gives "0.50  ")
        ' and each counter in 8. The bits-in-error count is not a column itself, only the rate
        ' built from it.
        Dim str As String = String.Format("{0,-6:f}", ber)
        str += String.Format("{0,-8:d}", mDataArrayUI(0))
        str += String.Format("{0,-8:d}", mDataArrayUI(2))
        str += String.Format("{0,-8:d}", mDataArrayUI(3))
        str += String.Format("{0,-8:d}", mDataArrayUI(4))
        str += String.Format("{0,-8:d}", mDataArrayUI(5))
        str += String.Format("{0,-8:d}", mDataArrayUI(6))
        str += String.Format("{0,-8:d}", mDataArrayUI(7))
        str += String.Format("{0,-8:d}", mDataArrayUI(8))

        mReporter.Report(IReporter.ReportWindows.Table, str)

        mBerCount += 1
        ' After 14 rows the counter goes back to 0, so the next poll starts a fresh table.
        If mBerCount = 14 Then mBerCount = 0
      End If 'active window = main

    End If

    Return retVal
  End Function
End Class

#End Region

#Region "BER Tests"

''' <summary>
''' Parameters are passed in order: LO frequency as UShort, hi-side flag as Byte, RX attenuation as
''' UShort and sample size as UInteger.
''' </summary>
Public Class Ber1Test
  Inherits BerTest
  Public Sub New()
    MyBase.New("BIT ERR1")
    Parameters.Add(New TestParameter("LO Freq. (MHz)", CType(DEFAULT_LO_FREQ, Long)))
    Parameters.Add(New TestParameter("hi-side", False))
    Parameters.Add(New TestParameter("RX Attenuation", CType(0, Long)))
    Parameters.Add(New TestParameter("Sample Size", CType(10000, Long)))
  End Sub

  Public Overrides Function PerformTest() As Integer
    Return Global.TestEngine.radiotestBer1(TestEngine.TestEngineHandle, CType(Parameters(0).Value, UShort), _
                                    CType(Parameters(1).Value, Byte), CType(Parameters(2).Value, UShort), _
                                    CType(Parameters(3).Value, UInteger))
  End Function
End Class

''' <summary>
''' Same shape as Ber1Test, with a country code in place of the LO frequency.
''' </summary>
Public Class Ber2Test
  Inherits BerTest
  Public Sub New()
    MyBase.New("BIT ERR2")
    Parameters.Add(New TestParameter("Country Code", CType(0, Long)))
    Parameters.Add(New TestParameter("hi-side", False))
    Parameters.Add(New TestParameter("RX Attenuation", CType(0, Long)))
    Parameters.Add(New TestParameter("Sample Size", CType(10000, Long)))
  End Sub

  Public Overrides Function PerformTest() As Integer
    Return Global.TestEngine.radiotestBer2(TestEngine.TestEngineHandle, CType(Parameters(0).Value, UShort), _
                                    CType(Parameters(1).Value, Byte), CType(Parameters(2).Value, UShort), _
                                    CType(Parameters(3).Value, UInteger))
  End Function
End Class

''' <summary>
''' The Power parameter sits at index 1, between frequency and sample size. That is why Power1(1)
''' and Power2(1) decode it and sample size is read from index 2.
''' </summary>
Public Class BerLoopBackTest
  Inherits BerTest
  Public Sub New()
    MyBase.New("BER LOOP BACK")
    Parameters.Add(New TestParameter("LO Freq. (MHz)", CType(DEFAULT_LO_FREQ, Long)))
    AddPowerParamsPktTx()
    Parameters.Add(New TestParameter("Sample Size", CType(10000, Long)))
  End Sub

  Public Overrides Function PerformTest() As Integer
    Return Global.TestEngine.radiotestBerLoopback(TestEngine.TestEngineHandle, CType(Parameters(0).Value, UShort), _
                                    Power1(1), _
                                    Power2(1), _
                                    CType(Parameters(2).Value, UInteger))
  End Function

End Class

#End Region

Public Class CfgBerTest
  Inherits RadioTest
  Public Sub New()
    MyBase.New("CFG BIT ERR")
    Parameters.Add(New TestParameter("Sample Size", CType(1600000, Long)))
    Parameters.Add(New TestParameter("Reset", False))
  End Sub

  Public Overrides Function PerformTest() As Integer
    ' The reset flag is sent as a Byte alongside the sample size, which is narrowed to UInteger.
    Return Global.TestEngine.radiotestCfgBitError(TestEngine.TestEngineHandle, CType(Parameters(0).Value, UInteger), CType(Parameters(1).Value, Byte))
  End Function
End Class

Public Class CfgFreqTest
  Inherits RadioTest
  Public Sub New()
    MyBase.New("CFG FREQ")
    Parameters.Add(New TestParameter("TX/RX Int (us)", CType(1250, Long)))
    Parameters.Add(New TestParameter("Loopback (us)", CType(1875, Long)))
    Parameters.Add(New TestParameter("Report Int (s)", CType(1, Long)))
  End Sub

  Public Overrides Function PerformTest() As Integer
    Return Global.TestEngine.radiotestCfgFreq(TestEngine.TestEngineHandle, _
                                       CType(Parameters(0).Value, UInt16), CType(Parameters(1).Value, UInt16), _
                                       CType(Parameters(2).Value, UInt16))
  End Function
End Class

''' <summary>
''' Same inputs as CfgFreqTest, except that the report interval is labelled in milliseconds (default
''' 1000) and is sent through radiotestCfgFreqMs.
''' </summary>
Public Class CfgFreqMsTest
  Inherits RadioTest
  Public Sub New()
    MyBase.New("CFG FREQ MS")
    Parameters.Add(New TestParameter("TX/RX Int (us)", CType(1250, Long)))
    Parameters.Add(New TestParameter("Loopback (us)", CType(1875, Long)))
    Parameters.Add(New TestParameter("Report Int (ms)", CType(1000, Long)))
  End Sub

  Public Overrides Function PerformTest() As Integer
    Return Global.TestEngine.radiotestCfgFreqMs(TestEngine.TestEngineHandle, _
                                         CType(Parameters(0).Value, UInt16), CType(Parameters(1).Value, UInt16), _
                                         CType(Parameters(2).Value, UInt16))
  End Function
End Class

''' <summary>
''' Takes five 16-bit channel masks, starting from the lowest word. By the labels, bit n of word k
''' is channel 16k+n. The defaults set every bit except bit 15 of the last word, i.e. channels 0
''' through 78.
''' </summary>
Public Class CfgHoppingSeqTest
  Inherits RadioTest
  Public Sub New()
    MyBase.New("CFG HOPPING SEQ")
    Parameters.Add(New TestParameter("Channels 15-0", CType(&HFFFF, Long), TestParameter.DataType.bin))
    Parameters.Add(New TestParameter("Channels 31-16", CType(&HFFFF, Long), TestParameter.DataType.bin))
    Parameters.Add(New TestParameter("Channels 47-32", CType(&HFFFF, Long), TestParameter.DataType.bin))
    Parameters.Add(New TestParameter("Channels 63-48", CType(&HFFFF, Long), TestParameter.DataType.bin))
    Parameters.Add(New TestParameter("Channels 78-64", CType(&H7FFF, Long), TestParameter.DataType.bin))
  End Sub

  Public Overrides Function PerformTest() As Integer
    ' The five values are narrowed to UInt16 and sent as one array in the same order.
    Dim channels() As UInt16 = {CType(Parameters(0).Value, UInt16), CType(Parameters(1).Value, UInt16), _
                                CType(Parameters(2).Value, UInt16), CType(Parameters(3).Value, UInt16), _
                                CType(Parameters(4).Value, UInt16)}
    Return Global.TestEngine.radiotestCfgHoppingSeq(TestEngine.TestEngineHandle, channels)
  End Function
End Class

Public Class CfgIqTrimTest
  Inherits RadioTest
  Public Sub New()
    MyBase.New("CFG IQ TRIM")
    Parameters.Add(New TestParameter("IQ Trim (hex)", CType(&H149, Long), TestParameter.DataType.Hex4))
  End Sub

  Public Overrides Function PerformTest() As Integer
    Return Global.TestEngine.radiotestCfgIqTrim(TestEngine.TestEngineHandle, CType(Parameters(0).Value, UInt16))
  End Function
End Class

Public Class CfgLoLvlTest
  Inherits RadioTest
  Public Sub New()
    MyBase.New("CFG LO LVL")
    Parameters.Add(New TestParameter("LO level (0-15)", CType(13, Long)))
  End Sub

  Public Overrides Function PerformTest() As Integer
    Return Global.TestEngine.radiotestCfgLoLvl(TestEngine.TestEngineHandle, CType(Parameters(0).Value, UInt16))
  End Function
End Class

Public Class CfgPktTest
  Inherits RadioTest

  ''' <summary>
  ''' The values are the numbers sent to radiotestCfgPkt. A member with no value follows the
  ''' previous one, so DH1 is 4 through DH5 at 15, THREE_EV3 is 23, THREE_DH1 is 24, and THREE_DH3
  ''' through THREE_DH5 are 27 to 31.
  ''' </summary>
  Private Enum PacketType As UInt16
    <ComponentModel.Description("DM1")> DM1 = &H3
    <ComponentModel.Description("DH1")> DH1
    <ComponentModel.Description("HV1")> HV1
    <ComponentModel.Description("HV2")> HV2
    <ComponentModel.Description("HV3")> HV3
    <ComponentModel.Description("DV")> DV
    <ComponentModel.Description("AUX1")> AUX1
    <ComponentModel.Description("DM3")> DM3
    <ComponentModel.Description("DH3")> DH3
    <ComponentModel.Description("EV4")> EV4
    <ComponentModel.Description("EV5")> EV5
    <ComponentModel.Description("DM5")> DM5
    <ComponentModel.Description("DH5")> DH5
    <ComponentModel.Description("2-DH1")> TWO_DH1 = 20
    <ComponentModel.Description("2-EV3")> TWO_EV3 = 22
    <ComponentModel.Description("3-EV3")> THREE_EV3
    <ComponentModel.Description("3-DH1")> THREE_DH1
    <ComponentModel.Description("2-DH3")> TWO_DH3 = 26
    <ComponentModel.Description("3-DH3")> THREE_DH3
    <ComponentModel.Description("2-EV5")> TWO_EV5
    <ComponentModel.Description("3-EV5")> THREE_EV5
    <ComponentModel.Description("2-DH5")> TWO_DH5
    <ComponentModel.Description("3-DH5")> THREE_DH5
  End Enum

  ''' <summary>
  ''' Largest Packet Size accepted for each type; there is an entry for every member of PacketType.
  ''' </summary>
  Private Shared ReadOnly mMaxPacketSizeDict As New Dictionary(Of PacketType, UInt16) From _
  {{PacketType.DM1, 17}, _
   {PacketType.DH1, 27}, _
   {PacketType.HV1, 10}, _
   {PacketType.HV2, 20}, _
   {PacketType.HV3, 30}, _
   {PacketType.DV, 19}, _
   {PacketType.AUX1, 29}, _
   {PacketType.DM3, 121}, _
   {PacketType.DH3, 183}, _
   {PacketType.EV4, 120}, _
   {PacketType.EV5, 180}, _
   {PacketType.DM5, 224}, _
   {PacketType.DH5, 339}, _
   {PacketType.TWO_DH1, 54}, _
   {PacketType.TWO_EV3, 60}, _
   {PacketType.THREE_EV3, 90}, _
   {PacketType.THREE_DH1, 83}, _
   {PacketType.TWO_DH3, 367}, _
   {PacketType.THREE_DH3, 552}, _
   {PacketType.TWO_EV5, 360}, _
   {PacketType.THREE_EV5, 540}, _
   {PacketType.TWO_DH5, 679}, _
   {PacketType.THREE_DH5, 1021}}

  Public Sub New()
    MyBase.New("CFG PKT")
    Parameters.Add(New TestParameter("Packet Type", CType(PacketType.DH1, Long), _
                                     TestParameter.DataType.Integer, GetType(PacketType)))
    ' The default size is the DH1 maximum, 27, to match the default type.
    Parameters.Add(New TestParameter("Packet Size", _
                                     CType(mMaxPacketSizeDict(PacketType.DH1), Long), _
                                     TestParameter.DataType.Integer))
  End Sub

  Public Overrides Function PerformTest() As Integer
    Dim retVal As Integer

    Dim pktType As PacketType = CType(Parameters(0).Value, PacketType)
    Dim pktSize As UInt16 = CType(Parameters(1).Value, UInt16)
    ' A type value that is not a PacketType member, such as 16, has no entry, and the lookup
    ' throws KeyNotFoundException.
    Dim pktSizeMax As UInt16 = mMaxPacketSizeDict(pktType)

    ' Oversized input is refused without calling the radio. For example, DH1 with size 30 exceeds
    ' 27, so it reports an error and returns 0, a status other than 1.
    If pktSize > pktSizeMax Then
      mReporter.Report(IReporter.ReportWindows.HyperTerminal, _
                       String.Format("ERROR: Packet Size for {0} must be <= {1}", _
                                     Parameters(0).DisplayForm(0), pktSizeMax))
      retVal = 0
    Else
      retVal = Global.TestEngine.radiotestCfgPkt(TestEngine.TestEngineHandle, CType(pktType, UInt16), pktSize)
    End If
    Return retVal

  End Function
End Class

Public Class CfgTxIfTest
  Inherits RadioTest
  Public Sub New()
    MyBase.New("CFG TX IF")
    Parameters.Add(New TestParameter("IF Offset", CType(0, Long), TestParameter.DataType.ValueSeparatedByCommas))
  End Sub

  Public Overrides Function PerformTest() As Integer
    ' The offset is signed, so it is narrowed to Int16 rather than UInt16.
    Return Global.TestEngine.radiotestCfgTxIf(TestEngine.TestEngineHandle, CType(Parameters(0).Value, Int16))
  End Function
End Class

Public Class CfgTxPaAttenTest
  Inherits RadioTest
  Public Sub New()
    MyBase.New("CFG TX PA ATTEN")
    Parameters.Add(New TestParameter("TX PA Atten", CType(0, Long), TestParameter.DataType.Integer))
  End Sub

  Public Overrides Function PerformTest() As Integer
    Return Global.TestEngine.radiotestCfgTxPaAtten(TestEngine.TestEngineHandle, CType(Parameters(0).Value, UInt16))
  End Function
End Class

Public Class CfgTxPowerTest
  Inherits RadioTest
  Public Sub New()
    MyBase.New("CFG TX POWER")
    Parameters.Add(New TestParameter("Power target (dBm)", CType(0, Long), TestParameter.DataType.ValueSeparatedByCommas))
  End Sub

  Public Overrides Function PerformTest() As Integer
    ' The power target in dBm is signed, so negative targets are passed as Int16.
    Return Global.TestEngine.radiotestCfgTxPower(TestEngine.TestEngineHandle, CType(Parameters(0).Value, Int16))
  End Function

End Class
