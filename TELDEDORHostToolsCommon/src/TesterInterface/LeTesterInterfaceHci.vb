Imports System.Collections.Generic

Namespace TELDEDOR.HostTools.Common.TesterInterface

    ''' <summary>
    ''' The HCI UART transport of the LE test commands: a command packet is 0x01, the opcode (two
    ''' bytes, least significant first), the parameter length and the parameters. Each command is
    ''' answered with a Command Complete event (0x04 0x0E length, one command credit, the opcode,
    ''' the status and the return parameters).
    ''' </summary>
    Public Class LeTesterInterfaceHci
        Inherits LeTesterInterface

        ''' <summary>
        ''' The first byte of an HCI UART command packet. Any other first byte makes CommandLength
        ''' return -1, and the base class then discards that byte.
        ''' </summary>
        Private Const COMMAND_PACKET As Byte = &H1
        ''' <summary>
        ''' HCI opcodes are OGF shifted left by 10 plus OCF. The LE commands have OGF 8, which gives
        ''' the 0x20xx values.
        ''' </summary>
        Private Const HCI_RESET As Integer = &HC03
        Private Const HCI_READ_BD_ADDR As Integer = &H1009
        Private Const HCI_LE_READ_LOCAL_SUPPORTED_FEATURES As Integer = &H2003
        Private Const HCI_LE_RECEIVER_TEST As Integer = &H201D
        Private Const HCI_LE_TRANSMITTER_TEST As Integer = &H201E
        Private Const HCI_LE_TEST_END As Integer = &H201F
        Private Const HCI_LE_ENHANCED_RECEIVER_TEST As Integer = &H2033
        Private Const HCI_LE_ENHANCED_TRANSMITTER_TEST As Integer = &H2034
        Private Const STATUS_SUCCESS As Byte = 0
        Private Const STATUS_UNKNOWN_COMMAND As Byte = &H1
        Private Const STATUS_INVALID_PARAMETERS As Byte = &H12
        Private Const STATUS_UNSPECIFIED_ERROR As Byte = &H1F
        ''' <summary>
        ''' True while a receiver test started by this interface is running, so that Test_End asks
        ''' the device for the packet count. Reset, the transmitter tests and a successful Test_End
        ''' clear it.
        ''' </summary>
        Private mRxRunning As Boolean

        Public Sub New(aReport As ReportDelegate, aTifEvent As TifEventDelegate, aDut As ILeDut)
            MyBase.New(aReport, aTifEvent, aDut)
        End Sub

        ''' <summary>
        ''' While the 4-byte header is incomplete, it asks for 4 bytes, then for 4 plus the
        ''' parameter length. Example: 01 1D 20 01 asks for 5 bytes, so the channel byte completes
        ''' the command.
        ''' </summary>
        Protected Overrides Function CommandLength(aBuffer As List(Of Byte)) As Integer
            If aBuffer(0) <> COMMAND_PACKET Then Return -1
            Return If(aBuffer.Count < 4, 4, 4 + aBuffer(3))
        End Function

        Protected Overrides Sub Execute(aCommand As Byte())
            ' The opcode comes least significant byte first: bytes 1D 20 give 0x201D.
            Dim lOpcode As Integer = aCommand(1) Or CInt(aCommand(2)) << 8
            ' New Byte(n - 5) has n - 4 elements, which are the parameters after the header. A
            ' command without parameters gives an empty array.
            Dim lParams As Byte() = New Byte(aCommand.Length - 5) {}
            Array.Copy(aCommand, 4, lParams, 0, lParams.Length)
            Dim lOk As Boolean
            Dim lReturn As Byte() = {}
            Dim lNeeded As Integer
            ' This first pass fixes the size of the return parameters and the minimum parameter
            ' count. Error answers therefore still carry zero-filled return parameters of the
            ' expected length.
            Select Case lOpcode
                Case HCI_RESET
                Case HCI_READ_BD_ADDR
                    lReturn = New Byte(5) {}
                Case HCI_LE_READ_LOCAL_SUPPORTED_FEATURES
                    lReturn = New Byte(7) {}
                Case HCI_LE_RECEIVER_TEST
                    lNeeded = 1
                Case HCI_LE_TRANSMITTER_TEST, HCI_LE_ENHANCED_RECEIVER_TEST
                    lNeeded = 3
                Case HCI_LE_ENHANCED_TRANSMITTER_TEST
                    lNeeded = 4
                Case HCI_LE_TEST_END
                    lReturn = New Byte(1) {}
                Case Else
                    Report(String.Format("Tester: unknown HCI command 0x{0:X4}", lOpcode))
                    CommandComplete(lOpcode, STATUS_UNKNOWN_COMMAND, lReturn)
                    Return
            End Select
            ' Reset, Read_BD_ADDR, Read_Local_Supported_Features and Test_End need no parameters,
            ' so they never fail this check.
            If lParams.Length < lNeeded Then
                Report(String.Format("Tester: HCI command 0x{0:X4} too short", lOpcode))
                CommandComplete(lOpcode, STATUS_INVALID_PARAMETERS, lReturn)
                Return
            End If

            Select Case lOpcode
                Case HCI_RESET
                    Report("Tester: HCI_Reset")
                    mRxRunning = False
                    lOk = mDut.Reset()
                Case HCI_READ_BD_ADDR
                    Report("Tester: HCI_Read_BD_ADDR")
                    Dim lAddr As String = mDut.ReadBdAddr()
                    Dim lValue As ULong
                    ' The address must be exactly 12 hex digits. When parsing fails, lValue stays
                    ' 0 and six zero bytes are returned. On a little-endian machine,
                    ' "0011223344AA" gives AA 44 33 22 11 00, least significant byte first as HCI
                    ' orders it.
                    lOk = lAddr.Length = 12 AndAlso ULong.TryParse(lAddr, Globalization.NumberStyles.HexNumber, Nothing, lValue)
                    Array.Copy(BitConverter.GetBytes(lValue), lReturn, 6)
                Case HCI_LE_READ_LOCAL_SUPPORTED_FEATURES
                    Report("Tester: HCI_LE_Read_Local_Supported_Features")
                    Dim lFeatures As ULong
                    lOk = mDut.Lerlsf(lFeatures)
                    lReturn = BitConverter.GetBytes(lFeatures)
                Case HCI_LE_RECEIVER_TEST
                    Report(String.Format("Tester: HCI_LE_Receiver_Test, channel {0}", lParams(0)))
                    lOk = mDut.Lert(lParams(0))
                    ' The receiver flag is set only when the device actually started the test.
                    mRxRunning = lOk
                Case HCI_LE_ENHANCED_RECEIVER_TEST
                    Report(String.Format("Tester: HCI_LE_Receiver_Test [v2], channel {0}, PHY {1}, modulation index {2}", lParams(0), lParams(1), lParams(2)))
                    lOk = mDut.Leert(lParams(0), lParams(1), lParams(2))
                    mRxRunning = lOk
                Case HCI_LE_TRANSMITTER_TEST
                    Report(String.Format("Tester: HCI_LE_Transmitter_Test, channel {0}, length {1}, payload {2}", lParams(0), lParams(1), lParams(2)))
                    lOk = mDut.Lett(lParams(0), lParams(1), lParams(2))
                    mRxRunning = False
                Case HCI_LE_ENHANCED_TRANSMITTER_TEST
                    Report(String.Format("Tester: HCI_LE_Transmitter_Test [v2], channel {0}, length {1}, payload {2}, PHY {3}", lParams(0), lParams(1), lParams(2), lParams(3)))
                    lOk = mDut.Leett(lParams(0), lParams(1), lParams(2), lParams(3))
                    mRxRunning = False
                Case HCI_LE_TEST_END
                    Report("Tester: HCI_LE_Test_End")
                    Dim lPackets As UShort
                    lOk = mDut.Lete(mRxRunning, lPackets)
                    ' When ending fails, the flag is kept, so a repeated Test_End still asks the
                    ' device for the packet count.
                    If lOk Then mRxRunning = False
                    lReturn = BitConverter.GetBytes(lPackets)
            End Select
            ' Every failure reported by the device is answered with status 0x1F.
            CommandComplete(lOpcode, If(lOk, STATUS_SUCCESS, STATUS_UNSPECIFIED_ERROR), lReturn)
        End Sub

        Private Sub CommandComplete(aOpcode As Integer, aStatus As Byte, aReturn As Byte())
            ' The layout is 04 (event packet), 0E (Command Complete), then the length: one credit
            ' byte, two opcode bytes and one status byte, plus the return parameters. Test_End,
            ' for example, has length 6.
            Dim lEvent As New List(Of Byte) From {&H4, &HE, CByte(4 + aReturn.Length), 1, CByte(aOpcode And &HFF), CByte(aOpcode >> 8), aStatus}
            lEvent.AddRange(aReturn)
            Send(lEvent.ToArray())
        End Sub

    End Class

End Namespace
