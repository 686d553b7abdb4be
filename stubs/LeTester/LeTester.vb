' Stand-in for the LE RF tester, the test equipment that drives BlueTest3's LE tester interface.
' It runs on the other end of a serial line, normally a socat pty pair:
'   socat pty,raw,echo=0,link=/tmp/ttyDUT pty,raw,echo=0,link=/tmp/ttyTESTER
' and sends Direct Test Mode two-wire commands or HCI LE test commands, printing each reply.
'   LeTester PORT twowire|hci COMMAND...
' Commands: reset, bdaddr (hci), features, rx CH [PHY MOD], tx CH LEN PAYLOAD [PHY], end,
' wait MS, raw HEXBYTES (sent as they are; whatever comes back is printed).
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading

Public Class LeTester
    Implements IDisposable

    Public Const REPLY_TIMEOUT_MS As Integer = 2000
    Private ReadOnly mIn As FileStream
    Private ReadOnly mOut As FileStream
    Private ReadOnly mReceived As New BlockingCollection(Of Byte)
    Private ReadOnly mHci As Boolean

    Public Sub New(aPort As String, aHci As Boolean)
        mHci = aHci
        mOut = New FileStream(aPort, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
        mIn = New FileStream(aPort, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim lReader As New Thread(AddressOf ReadLine) With {.IsBackground = True}
        lReader.Start()
    End Sub

    Private Sub ReadLine()
        Dim lBuffer(255) As Byte
        Try
            Do
                Dim n As Integer = mIn.Read(lBuffer, 0, lBuffer.Length)
                If n <= 0 Then Exit Do
                For i As Integer = 0 To n - 1
                    mReceived.Add(lBuffer(i))
                Next
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    Public Sub Send(ParamArray aBytes As Byte())
        mOut.Write(aBytes, 0, aBytes.Length)
        mOut.Flush()
    End Sub

    ''' <summary>The received bytes until aCount have come or aTimeout ms pass without one.</summary>
    Public Function Receive(aCount As Integer, Optional aTimeout As Integer = REPLY_TIMEOUT_MS) As Byte()
        Dim lBytes As New List(Of Byte)
        Dim b As Byte
        While lBytes.Count < aCount AndAlso mReceived.TryTake(b, aTimeout)
            lBytes.Add(b)
        End While
        Return lBytes.ToArray()
    End Function

    ''' <summary>Sends a two-wire command word; returns the event word, or -1 when none came.</summary>
    Public Function TwoWire(aCmd As Integer, aChannelOrControl As Integer, aLengthOrParameter As Integer, aPkt As Integer) As Integer
        Dim lWord As Integer = aCmd << 14 Or aChannelOrControl << 8 Or aLengthOrParameter << 2 Or aPkt
        Send(CByte(lWord >> 8), CByte(lWord And &HFF))
        Dim lReply As Byte() = Receive(2)
        Return If(lReply.Length = 2, CInt(lReply(0)) << 8 Or lReply(1), -1)
    End Function

    ''' <summary>Sends an HCI command; returns the Command Complete status and return parameters.</summary>
    Public Function Hci(aOpcode As Integer, ParamArray aParameters As Byte()) As Byte()
        Dim lPacket As New List(Of Byte) From {1, CByte(aOpcode And &HFF), CByte(aOpcode >> 8), CByte(aParameters.Length)}
        lPacket.AddRange(aParameters)
        Send(lPacket.ToArray())
        Dim lHeader As Byte() = Receive(3)
        ' Only a Command Complete event (packet indicator 4, event code 0x0E) counts as a reply.
        ' HCI also lets a controller answer with other events, such as Command Status, which this
        ' stub reports as no reply.
        If lHeader.Length < 3 OrElse lHeader(0) <> 4 OrElse lHeader(1) <> &HE Then Return Nothing
        Dim lBody As Byte() = Receive(lHeader(2))
        If lBody.Length < 4 OrElse (lBody(1) Or CInt(lBody(2)) << 8) <> aOpcode Then Return Nothing
        Return lBody.Skip(3).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mOut.Dispose()
        mIn.Dispose()
    End Sub

    ''' <summary>Runs one command and prints its reply; False when no reply came.</summary>
    Public Function Run(aArgs As Queue(Of String)) As Boolean
        Dim lName As String = aArgs.Dequeue().ToLowerInvariant()
        Dim lNumber = Function() CInt(aArgs.Dequeue())
        Select Case lName
            Case "wait"
                Thread.Sleep(lNumber())
                Return True
            Case "raw"
                Send(Enumerable.Range(0, aArgs.Peek().Length \ 2).Select(Function(i) Convert.ToByte(aArgs.Peek().Substring(2 * i, 2), 16)).ToArray())
                aArgs.Dequeue()
                Console.WriteLine("raw: reply " & BitConverter.ToString(Receive(Integer.MaxValue, 500)))
                Return True
        End Select
        If mHci Then
            Dim r As Byte()
            Select Case lName
                Case "reset" : r = Hci(&HC03)
                Case "bdaddr" : r = Hci(&H1009)
                Case "features" : r = Hci(&H2003)
                Case "end" : r = Hci(&H201F)
                Case "rx"
                    Dim ch = lNumber()
                    r = If(aArgs.Count >= 2 AndAlso Char.IsDigit(aArgs.Peek()(0)), Hci(&H2033, CByte(ch), CByte(lNumber()), CByte(lNumber())), Hci(&H201D, CByte(ch)))
                Case "tx"
                    Dim p As Byte() = {CByte(lNumber()), CByte(lNumber()), CByte(lNumber())}
                    r = If(aArgs.Count >= 1 AndAlso Char.IsDigit(aArgs.Peek()(0)), Hci(&H2034, p(0), p(1), p(2), CByte(lNumber())), Hci(&H201E, p))
                Case Else : Throw New ArgumentException("unknown command " & lName)
            End Select
            If r Is Nothing OrElse r.Length = 0 Then
                Console.WriteLine(lName & ": no Command Complete")
                Return False
            End If
            Dim lText As String = String.Format("{0}: status 0x{1:X2}", lName, r(0))
            If lName = "bdaddr" AndAlso r.Length = 7 Then lText &= " BD_ADDR " & String.Concat(r.Skip(1).Reverse().Select(Function(b) b.ToString("X2")))
            If lName = "features" AndAlso r.Length = 9 Then lText &= String.Format(" features 0x{0:X16}", BitConverter.ToUInt64(r, 1))
            If lName = "end" AndAlso r.Length = 3 Then lText &= " packets " & BitConverter.ToUInt16(r, 1)
            Console.WriteLine(lText)
            Return True
        End If
        Dim lEvents As New List(Of Integer)
        Select Case lName
            Case "reset" : lEvents.Add(TwoWire(0, 0, 0, 0))
            Case "features" : lEvents.Add(TwoWire(0, 4, 0, 0))
            Case "end" : lEvents.Add(TwoWire(3, 0, 0, 0))
            Case "rx"
                Dim ch = lNumber()
                If aArgs.Count >= 2 AndAlso Char.IsDigit(aArgs.Peek()(0)) Then
                    lEvents.Add(TwoWire(0, 2, lNumber(), 0))
                    lEvents.Add(TwoWire(0, 3, lNumber(), 0))
                End If
                lEvents.Add(TwoWire(1, ch, 0, 0))
            Case "tx"
                Dim ch = lNumber(), len = lNumber(), pl = lNumber()
                If aArgs.Count >= 1 AndAlso Char.IsDigit(aArgs.Peek()(0)) Then lEvents.Add(TwoWire(0, 2, lNumber(), 0))
                lEvents.Add(TwoWire(0, 1, len >> 6, 0))
                lEvents.Add(TwoWire(2, ch, len And &H3F, If(pl = 4, 3, pl)))
            Case Else : Throw New ArgumentException("unknown command " & lName)
        End Select
        For Each e As Integer In lEvents
            If e < 0 Then
                Console.WriteLine(lName & ": no event")
                Return False
            ElseIf (e And &H8000) <> 0 Then
                Console.WriteLine("{0}: LE_Packet_Report packets {1}", lName, e And &H7FFF)
            Else
                Console.WriteLine("{0}: LE_Test_Status {1} response 0x{2:X4}", lName, If((e And 1) = 0, "success", "error"), e >> 1)
            End If
        Next
        Return True
    End Function

    Public Shared Function Main(aArgs As String()) As Integer
        If aArgs.Length < 3 OrElse (aArgs(1) <> "hci" AndAlso aArgs(1) <> "twowire") Then
            Console.WriteLine("usage: LeTester PORT twowire|hci COMMAND...")
            Return 2
        End If
        Dim lArgs As New Queue(Of String)(aArgs.Skip(2))
        Using lTester As New LeTester(aArgs(0), aArgs(1) = "hci")
            While lArgs.Count > 0
                If Not lTester.Run(lArgs) Then Return 1
            End While
        End Using
        Return 0
    End Function

End Class
