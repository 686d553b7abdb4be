' Defines test-engine tests behind the shared Test framework: a CTS/RTS loopback, deep sleep,
' banked PIO read and write, NFC configuration and LED control. Constructors name each test and
' register any parameters, and PerformTest reads them back by index, so the order of the
' Parameters.Add calls is what PerformTest relies on. The banked PIO tests share Read and Write
' from a common base, which maps a bank's lines before getting or setting them. That base keeps
' the last bank, masks and error-line mask in fields that the failure text uses, and a report
' string is returned through GetReport.
Imports TELDEDOR.HostTools.Common.TestControl

#Region "BER Test"

#Region "Top Level Tests"

'------------------------------------------------------------
Public Class CtsRtsLbTest
    Inherits Test

    Public Sub New()
        MyBase.New("CTS RTS LB")
    End Sub

    Public Overrides Function PerformTest() As Integer

        ' The engine call's status code is returned unchanged, so it alone decides PASS or
        ' failure.
        Return radiotestCtsRtsLb(TestEngine.TestEngineHandle)

    End Function

End Class

'------------------------------------------------------------
Public Class DeepSleepTest
    Inherits Test

    Public Sub New()
        MyBase.New("DEEP SLEEP")
    End Sub

    Public Overrides Function PerformTest() As Integer

        Return radiotestDeepSleep(TestEngine.TestEngineHandle)

    End Function

End Class

#End Region

#Region "PIO"

Public MustInherit Class PioTest
    Inherits Test

    ''' <summary>
    ''' Mask of PIO lines a write may change; only Write sets it.
    ''' </summary>
    Protected mPioMask As UInteger
    ''' <summary>
    ''' Holds the line values, filled by tePioGet in Read and taken from parameter 4 in Write.
    ''' </summary>
    Protected mValue As UInteger

#Region "IReportTest"
    Private mReportStr As String = String.Empty

    ''' <summary>
    ''' NotOverridable, so every PIO subclass reports only through SetReport.
    ''' </summary>
    Protected NotOverridable Overrides Function GetReport() As String
        Return mReportStr
    End Function

    '----------------------------------------------------------------------------------
    Public Sub SetReport(ByVal aReport As String)
        mReportStr = aReport
    End Sub
#End Region

    Public MustOverride Function Read() As Integer
    Public MustOverride Function Write() As Integer

    Protected Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub

End Class

'----------------------------------------------------------------------------------
Public MustInherit Class PioTestBanked
    Inherits PioTest
    Protected Const HEX_FORMAT_32 As String = "0x{0:X8}"

    Protected mMapMask As UInteger
    Protected mDirection As UInteger
    ''' <summary>
    ''' Passed to tePioMap and tePioSet and shown in the failure text as an eight-digit hex mask.
    ''' </summary>
    Protected mErrLines As UInteger
    Protected mBank As UShort

    Public Overrides Function Read() As Integer

        ' Clears earlier failure text so a passing run reports nothing.
        SetReport("")
        mBank = Parameters.Item(0).Value
        mMapMask = Parameters.Item(1).Value

        ' The map mask fills both mapping arguments; if mapping fails, the read is skipped and the
        ' mapping code is returned.
        Dim testReturn As Integer = tePioMap(TestEngine.TestEngineHandle, mBank, mMapMask, mMapMask, mErrLines)
        If testReturn = PASS Then

            testReturn = tePioGet(TestEngine.TestEngineHandle, mBank, mDirection, mValue)
            If testReturn = PASS Then
                mReporter.ReportBits(IReporter.ReportWindows.LIVE, "PIO Direction: 0x{0:X8}", mDirection)
                mReporter.ReportBits(IReporter.ReportWindows.LIVE, "PIO Values:    0x{0:X8}", mValue)
            End If
        End If

        Return testReturn

    End Function

    Public Overrides Function Write() As Integer

        SetReport("")
        mBank = Parameters.Item(0).Value
        mMapMask = Parameters.Item(1).Value
        mPioMask = Parameters.Item(2).Value
        mDirection = Parameters.Item(3).Value
        mValue = Parameters.Item(4).Value

        ' Same mapping step as Read; tePioSet runs only when mapping passes.
        Dim testReturn As Integer = tePioMap(TestEngine.TestEngineHandle, mBank, mMapMask, mMapMask, mErrLines)
        If testReturn = PASS Then
            testReturn = tePioSet(TestEngine.TestEngineHandle, mBank, mPioMask, mDirection, mValue, mErrLines)
        End If

        Return testReturn

    End Function

    '----------------------------------------------------------------------------------
    Protected Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub
End Class

'------------------------------------------------------------
Public Class ReadPioTestBanked : Inherits PioTestBanked

    '--- Constructor ---
    Public Sub New()
        MyBase.New("Read PIO")

        Parameters.Add(New TestParameter("Bank", 0, TestParameter.DataType.INT_DECIMAL))
        Parameters.Add(New TestParameter("Map Mask (hex)", 0, TestParameter.DataType.INT_HEX))

    End Sub

    Public Overrides Function PerformTest() As Integer

        Dim testReturn As Integer = Read()
        If testReturn <> PASS Then
            ' Only the hex suffix is formatted here, so an error mask of 5 ends the text with
            ' 0x00000005, while the {0} after the name is not filled here.
            SetReport(Name & " {0}: Lines could not be read " & String.Format(HEX_FORMAT_32, mErrLines))
        End If

        Return testReturn

    End Function
End Class

'------------------------------------------------------------
Public Class SetPioTestBanked : Inherits PioTestBanked

    '--- Constructor ---
    Public Sub New()
        MyBase.New("Set PIO")

        Parameters.Add(New TestParameter("Bank", 0, TestParameter.DataType.INT_DECIMAL))
        Parameters.Add(New TestParameter("Map Mask (hex)", 0, TestParameter.DataType.INT_HEX))
        Parameters.Add(New TestParameter("PIO Mask (hex)", 0, TestParameter.DataType.INT_HEX))
        Parameters.Add(New TestParameter("Direction (hex)", 0, TestParameter.DataType.INT_HEX))
        Parameters.Add(New TestParameter("Values (hex)", 0, TestParameter.DataType.INT_HEX))

    End Sub


    Public Overrides Function PerformTest() As Integer
        Dim testReturn As Integer = Write()

        If testReturn = PASS Then
            ' Reads back after a successful write so the live window shows the resulting direction
            ' and values; Read clears the report again first.
            testReturn = Read()
        End If

        ' A failure in either Write or Read gives the same "could not be set" text, with whatever
        ' error mask the last call left.
        If testReturn <> PASS Then
            SetReport(Name & " {0}: Lines could not be set " & String.Format(HEX_FORMAT_32, mErrLines))
        End If

        Return testReturn

    End Function

End Class

#End Region

#Region "TestPrep"

Public Class NfcTest
    Inherits Test

    Public Sub New()
        MyBase.New("Configure NFC")

        Parameters.Add(New TestParameter("Enable", True))

    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Parameter 0 is the Enable value and goes to the engine unconverted.
        Return teNfcConfigure(TestEngine.TestEngineHandle, Parameters.Item(0).Value)
    End Function

End Class

Public Class LedTest
    Inherits Test

    Public Sub New()
        MyBase.New("Set LED")
        Parameters.Add(New TestParameter("LED number", 0, TestParameter.DataType.INT_HEX_DECIMAL))
        Parameters.Add(New TestParameter("Enable", True))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' The LED number accepts hex or decimal input, and CByte fails for anything above 255.
        Dim LedNumber As Byte = CByte(Parameters.Item(0).Value)
        ' The Enable value becomes a byte mode for teLedSet, with False giving 0.
        Dim Mode As Byte = CByte(Parameters.Item(1).Value)

        Return teLedSet(TestEngine.TestEngineHandle, LedNumber, Mode)
    End Function

End Class

#End Region

#End Region
