Imports System.Collections.Generic

Namespace TELDEDOR.HostTools.Common.TesterInterface

    ''' <summary>
    ''' The Bluetooth Direct Test Mode two-wire UART interface. Each command is two bytes, most
    ''' significant first: CMD (bits 15-14), Frequency or Control (13-8), Length or Parameter (7-2),
    ''' PKT (1-0). CMD 0 is LE_Test_Setup, 1 LE_Receiver_Test, 2 LE_Transmitter_Test, 3 LE_Test_End.
    ''' The answer is two bytes too: an LE_Test_Status event (bit 15 clear, response in bits 14-1,
    ''' bit 0 set on error) or, for LE_Test_End, an LE_Packet_Report event (bit 15 set, packets
    ''' received in bits 14-0).
    ''' </summary>
    Public Class LeTesterInterfaceTwoWire
        Inherits LeTesterInterface

        Private Const STATUS_ERROR As Integer = 1
        Private mLengthUpper As Integer
        Private mPhy As Byte = 1
        Private mModIndex As Byte
        Private mRxRunning As Boolean

        Public Sub New(aReport As ReportDelegate, aTifEvent As TifEventDelegate, aDut As ILeDut)
            MyBase.New(aReport, aTifEvent, aDut)
        End Sub

        Protected Overrides Function CommandLength(aBuffer As List(Of Byte)) As Integer
            Return 2
        End Function

        Protected Overrides Sub Execute(aCommand As Byte())
            Dim lWord As Integer = CInt(aCommand(0)) << 8 Or aCommand(1)
            Dim lChannel As Byte = CByte((lWord >> 8) And &H3F)
            Dim lParameter As Integer = (lWord >> 2) And &H3F
            Dim lOk As Boolean
            Select Case lWord >> 14
                Case 0
                    TestSetup(lChannel, lParameter)
                    Return
                Case 1
                    Report(String.Format("Tester: LE_Receiver_Test, channel {0}", lChannel))
                    If mPhy = 1 AndAlso mModIndex = 0 Then
                        lOk = mDut.Lert(lChannel)
                    Else
                        ' The receiver's PHY has one Coded value for both coding schemes.
                        lOk = mDut.Leert(lChannel, If(mPhy = 4, CByte(3), mPhy), mModIndex)
                    End If
                    mRxRunning = lOk
                Case 2
                    ' PKT 3 is the all-ones payload.
                    Dim lPayload As Byte = If((lWord And 3) = 3, CByte(4), CByte(lWord And 3))
                    Dim lLength As Byte = CByte(mLengthUpper << 6 Or lParameter)
                    Report(String.Format("Tester: LE_Transmitter_Test, channel {0}, length {1}, payload {2}", lChannel, lLength, lPayload))
                    lOk = If(mPhy = 1, mDut.Lett(lChannel, lLength, lPayload), mDut.Leett(lChannel, lLength, lPayload, mPhy))
                    mRxRunning = False
                Case Else
                    Report("Tester: LE_Test_End")
                    Dim lPackets As UShort
                    If mDut.Lete(mRxRunning, lPackets) Then
                        mRxRunning = False
                        SendEvent(&H8000 Or (lPackets And &H7FFF))
                        Return
                    End If
            End Select
            SendEvent(If(lOk, 0, STATUS_ERROR))
        End Sub

        ''' <summary>
        ''' Control 0 resets (parameter 0), 1 sets the upper two bits of the transmit length, 2 the
        ''' PHY (1-4), 3 the modulation index (0 standard, 1 stable) and 4 reads the test case
        ''' features. Any other control or parameter is answered with an error.
        ''' </summary>
        Private Sub TestSetup(aControl As Integer, aParameter As Integer)
            Dim lOk As Boolean = False
            Dim lResponse As Integer = 0
            Select Case aControl
                Case 0
                    Report("Tester: LE_Test_Setup, reset")
                    If aParameter = 0 Then
                        mLengthUpper = 0
                        mPhy = 1
                        mModIndex = 0
                        mRxRunning = False
                        lOk = mDut.Reset()
                    End If
                Case 1
                    lOk = aParameter <= 3
                    If lOk Then mLengthUpper = aParameter
                Case 2
                    lOk = aParameter >= 1 AndAlso aParameter <= 4
                    If lOk Then mPhy = CByte(aParameter)
                Case 3
                    lOk = aParameter <= 1
                    If lOk Then mModIndex = CByte(aParameter)
                Case 4
                    Report("Tester: LE_Test_Setup, read supported features")
                    Dim lFeatures As ULong
                    lOk = mDut.Lerlsf(lFeatures)
                    ' Response bits: 1 data length extension, 2 LE 2M PHY, 3 stable modulation
                    ' index transmitter, 4 LE Coded PHY (LE feature bits 5, 8, 9 and 11).
                    lResponse = CInt((lFeatures >> 5) And 1UL) << 1 Or CInt((lFeatures >> 8) And 3UL) << 2 Or CInt((lFeatures >> 11) And 1UL) << 4
                Case Else
                    Report(String.Format("Tester: unknown LE_Test_Setup control 0x{0:X2}", aControl))
            End Select
            SendEvent(lResponse << 1 Or If(lOk, 0, STATUS_ERROR))
        End Sub

        Private Sub SendEvent(aEvent As Integer)
            Send(CByte(aEvent >> 8), CByte(aEvent And &HFF))
        End Sub

    End Class

End Namespace
