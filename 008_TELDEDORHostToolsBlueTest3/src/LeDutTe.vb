' Implements the BLE direct-test operations of ILeDut on a connected Device, choosing per chip
' between legacy commands (bccmd, PS reads, radiotestBle) and HCI LE commands. Multi-core chips at
' Bc8 or above take the HCI enhanced test path; others use radiotestBle, and family 1 uses bccmd
' and PS reads for reset and address. mTestModeActive records whether a receive or transmit test
' was started, so Lete knows whether anything must be ended. Each native result goes through
' CheckTeRes, which reports success or failure through the delegate.
Imports TELDEDOR.HostTools.Common
Imports TELDEDOR.HostTools.Common.TesterInterface

Public Class LeDutTe
    Inherits ILeDut

#Region "Contructor"
    Public Delegate Sub ReportDelegate(aMessage As String)
    ''' <summary>
    ''' The handle is copied here, so the Device must already be connected; reconnecting it later
    ''' leaves this object holding the earlier value.
    ''' </summary>
    Public Sub New(aReportDelegate As ReportDelegate, aTestEngine As Device)
        mReportDelegate = aReportDelegate
        mTestEngine = aTestEngine
        mConnHandle = aTestEngine.TestEngineHandle
    End Sub
#End Region

#Region "Variables"
    Private ReadOnly mReportDelegate As ReportDelegate
    Private ReadOnly mTestEngine As Device = Nothing
    Private ReadOnly mConnHandle As UInteger = Nothing
    ''' <summary>
    ''' Set by any successful test start and cleared by Reset or a successful Lete.
    ''' </summary>
    Private mTestModeActive As Boolean = False
#End Region

    'Reset
    Public Overrides Function Reset() As Boolean
        ' Family 1 gets a bccmd warm reset, all others an HCI reset. The test flag is cleared
        ' whatever the result.
        Dim lRes As Integer
        If (mTestEngine.ChipFamily = 1) Then
            lRes = CheckTeRes(TestEngine.bccmdSetWarmReset(mConnHandle, CType(2000, UInteger)), "Chip warm reset :")
        Else
            lRes = CheckTeRes(TestEngine.hciReset(mConnHandle), "HCI reset :")
        End If

        mTestModeActive = False

        Return (lRes = 1)
    End Function
    Public Overrides Function ReadBdAddr() As String
        Dim lBdAddr As String = String.Empty
        Dim lLAP As UInteger
        Dim lUAP As Byte
        Dim lNAP As UShort
        Dim lRes As Integer

        ' Three sources: family 1 reads the address parts directly, Bc8 and above take the HCI
        ' string as is, and the rest read four words with psRead and unpack them.
        If (mTestEngine.ChipFamily = 1) Then
            lRes = CheckTeRes(TestEngine.psReadBdAddr(mConnHandle, lLAP, lUAP, lNAP), "Read BD_ADDR :")
        ElseIf (mTestEngine.ChipType >= XapHelperClr.XapHelper.ChipTypes.Bc8) Then
            Dim tmp As New System.Text.StringBuilder()
            lRes = CheckTeRes(TestEngine.hciReadBdAddr(mConnHandle, tmp), "Read BD_ADDR :")
            If (lRes = 1) Then
                lBdAddr = tmp.ToString()
            End If
        Else
            Dim lPskey(3) As UShort
            Dim lPskeyRead As UShort

            lRes = CheckTeRes(TestEngine.psRead(mConnHandle, 1, 8, CUShort(lPskey.Length), lPskey, lPskeyRead), "Read BD_ADDR :")

            If lRes = 1 Then
                If lPskeyRead <> lPskey.Length Then
                    Report(String.Format("Error reading BD_ADDR, expected {0} words, got {1}", lPskey.Length, lPskeyRead))
                    lRes = 0
                Else

                    ' Word 0's low byte gives LAP bits 16 to 23, word 1 the low 16 bits, word 2's
                    ' low byte the UAP, and word 3 the NAP. Example: {&H12, &H3456, &H78, &H9ABC}
                    ' gives LAP 0x123456, UAP 0x78 and NAP 0x9ABC.
                    lLAP = lPskey(1) Or CType(lPskey(0) And &HFF, UInteger) << 16
                    lUAP = CType(lPskey(2) And &HFF, Byte)
                    lNAP = lPskey(3)
                End If
            End If
        End If

        If (lRes = 1) Then
            If (String.IsNullOrEmpty(lBdAddr)) Then
                ' NAP, UAP and LAP as 4, 2 and 6 hex digits; the example above becomes
                ' "9ABC78123456". Any failure returns an empty string.
                lBdAddr = String.Format("{0:X4}{1:X2}{2:X6}", lNAP, lUAP, lLAP)
            End If
            Report(String.Format("BD_ADDR = 0x{0}", lBdAddr))
        End If

        Return lBdAddr
    End Function
    Public Overrides Function Lert(aChannel As Byte) As Boolean
        Dim lRes As Integer
        ' Multi-core Bc8 and above go to Leert with PHY 1 and modulation index 0.
        If (mTestEngine.ChipIsMulti AndAlso mTestEngine.ChipType >= XapHelperClr.XapHelper.ChipTypes.Bc8) Then
            Return Leert(aChannel, 1, 0)
        End If

        lRes = CheckTeRes(TestEngine.radiotestBle(mConnHandle, BleRadioTest.TestCommands.TEST_RX, aChannel, 0, 0), "BLE TEST RX")
        If lRes = 1 Then
            mTestModeActive = True
        End If
        Return lRes = 1
    End Function
    Public Overrides Function Lett(aChannel As Byte, aLength As Byte, aPayloadType As Byte) As Boolean
        Dim lRes As Integer
        ' Multi-core Bc8 and above go to Leett with PHY 1.
        If (mTestEngine.ChipIsMulti AndAlso mTestEngine.ChipType >= XapHelperClr.XapHelper.ChipTypes.Bc8) Then
            Return Leett(aChannel, aLength, aPayloadType, 1)
        End If

        lRes = CheckTeRes(TestEngine.radiotestBle(mConnHandle, BleRadioTest.TestCommands.TEST_TX, aChannel, aLength, aPayloadType), "BLE TEST TX")
        If lRes = 1 Then
            mTestModeActive = True
        End If
        Return lRes = 1
    End Function

    ''' <summary>
    ''' Always uses the HCI enhanced command, whatever the chip.
    ''' </summary>
    Public Overrides Function Leert(aChannel As Byte, aPhy As Byte, aModIndex As Byte) As Boolean
        Dim lRes As Integer

        lRes = CheckTeRes(TestEngine.hciLeEnhancedReceiverTest(mConnHandle, aChannel, aPhy, aModIndex), "BLE TEST RX")
        If lRes = 1 Then
            mTestModeActive = True
        End If
        Return lRes = 1
    End Function

    Public Overrides Function Leett(aChannel As Byte, aLength As Byte, aPayloadType As Byte, aPhy As Byte) As Boolean
        Dim lRes As Integer

        lRes = CheckTeRes(TestEngine.hciLeEnhancedTransmitterTest(mConnHandle, aChannel, aLength, aPayloadType, aPhy), "BLE TEST TX")
        If lRes = 1 Then
            mTestModeActive = True
        End If
        Return lRes = 1
    End Function

    ''' <summary>
    ''' Returns True without touching the chip when no test is active. The Bc8 threshold here
    ''' matches the one used to start, so a test is ended on the same path that began it.
    ''' The flag stays set if ending fails, so the call can be repeated.
    ''' </summary>
    Public Overrides Function Lete(aRxRunning As Boolean, ByRef aNumPackets As UShort) As Boolean
        Dim lRes As Integer = 1
        If (mTestModeActive) Then
            If (mTestEngine.ChipIsMulti AndAlso mTestEngine.ChipType >= XapHelperClr.XapHelper.ChipTypes.Bc8) Then
                lRes = CheckTeRes(TestEngine.hciLeTestEnd(mConnHandle, aNumPackets), "BLE TEST END")
                If lRes = 1 Then
                    mTestModeActive = False
                End If
            Else
                lRes = CheckTeRes(TestEngine.radiotestBle(mConnHandle, BleRadioTest.TestCommands.TEST_END, 0, 0, 0), "BLE TEST END")
                If lRes = 1 Then
                    mTestModeActive = False
                    If aRxRunning Then
                        ' On the legacy path the receive count comes from a separate HQ query,
                        ' made only after the end succeeds and only for a receive test. The HCI
                        ' path gets it from the end command itself.
                        lRes = CheckTeRes(TestEngine.hqGetBleRxPktCount(mConnHandle, 1000, aNumPackets), "Get Rx Results")
                    End If
                End If
            End If
            If lRes = 1 Then
                If aRxRunning Then
                    Report(String.Format("Packets received = {0}", aNumPackets))
                End If
            End If
        End If

        Return (lRes = 1)
    End Function

    ''' <summary>
    ''' The mask is zeroed first, so chips below Bc6 or not multi-core return True with no features.
    ''' </summary>
    Public Overrides Function Lerlsf(ByRef aFeatures As ULong) As Boolean
        Dim lRes As Integer = 1
        aFeatures = 0
        If mTestEngine.ChipIsMulti AndAlso mTestEngine.ChipType >= XapHelperClr.XapHelper.ChipTypes.Bc6 Then
            lRes = TestEngine.hciLeReadLocalSupportedFeatures(mConnHandle, aFeatures)
            If lRes = 1 Then
                Report(String.Format("LE Features mask = 0x{0:X16}", aFeatures))
            Else
                Report("Error reading LE Local Supported Features")
            End If
        Else
            Report("LE supported features not read, no features reported")
        End If

        Return (lRes = 1)
    End Function


#Region "Internal"
    ''' <summary>
    ''' Returns the result unchanged; only the message depends on it.
    ''' </summary>
    Private Function CheckTeRes(aResult As Integer, aName As String) As Integer
        If (aResult = 1) Then
            Report(String.Format("{0} successful", aName))
        Else
            Report(String.Format("{0} failed", aName))
        End If
        Return aResult
    End Function
    Private Sub Report(aMessage As String)
        mReportDelegate.Invoke(aMessage)
    End Sub
#End Region
End Class
