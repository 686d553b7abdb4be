Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace TELDEDOR.HostTools.Common.TesterInterface

    ''' <summary>
    ''' Serves an LE tester on a serial line: reads its commands on a thread of its own, has the
    ''' derived protocol carry each one out on the device under test and answer it. The tester's
    ''' first command is its test-mode request (Initiated, TEST_MODE_REQUEST_ACCEPTED); losing the
    ''' line (the tester unplugged) deactivates test mode (TEST_MODE_DEACTIVATED).
    ''' </summary>
    Public MustInherit Class LeTesterInterface

        Public Enum TifEvent
            TEST_MODE_REQUEST_ACCEPTED
            TEST_MODE_DEACTIVATED
        End Enum

        Public Enum UartProtocol
            TWO_WIRE = 0
            HCI = 1
        End Enum

        Public Delegate Sub ReportDelegate(aMessage As String)
        Public Delegate Sub TifEventDelegate(aEvent As TifEvent)

        ''' <summary>A command whose next byte does not come within this time is discarded.</summary>
        Public Const BYTE_TIMEOUT_MS As Integer = 100

        Protected ReadOnly mDut As ILeDut
        Private ReadOnly mReport As ReportDelegate
        Private ReadOnly mTifEvent As TifEventDelegate
        Private mPort As SerialPort
        Private mPty As PtyPort
        Private mReader As Thread
        Private mStop As Boolean
        Private mConnected As Boolean
        Private mInitiated As Boolean

        Protected Sub New(aReport As ReportDelegate, aTifEvent As TifEventDelegate, aDut As ILeDut)
            mReport = aReport
            mTifEvent = aTifEvent
            mDut = aDut
        End Sub

        ''' <summary>True from a successful Open until Close or the loss of the line.</summary>
        Public ReadOnly Property Connected As Boolean
            Get
                Return mConnected
            End Get
        End Property

        ''' <summary>True once the tester has requested test mode, until the interface closes.</summary>
        Public ReadOnly Property Initiated As Boolean
            Get
                Return mInitiated
            End Get
        End Property

        ''' <summary>
        ''' Opens the port and starts reading. A failure is reported and leaves Connected False.
        ''' Mono's SerialPort cannot open a pseudo-terminal (it sets DTR, which a pty refuses), so on
        ''' Unix a port without modem lines is served through the C library instead.
        ''' </summary>
        Public Sub Open(aPort As String, aBaud As UInteger)
            If Path.DirectorySeparatorChar = "/"c Then mPty = PtyPort.Open(aPort)
            If mPty Is Nothing Then
                Try
                    mPort = New SerialPort(aPort, CInt(aBaud), Parity.None, 8, StopBits.One) With {.ReadTimeout = BYTE_TIMEOUT_MS}
                    mPort.Open()
                Catch ex As Exception
                    mPort = Nothing
                    Report(String.Format("Failed to open tester interface port {0}: {1}", aPort, ex.Message))
                    Return
                End Try
            End If
            mStop = False
            mConnected = True
            mReader = New Thread(AddressOf ReadCommands) With {.IsBackground = True, .Name = "LE tester interface"}
            mReader.Start()
        End Sub

        ''' <summary>
        ''' Stops reading and releases the port; may be called from a TifEvent handler. From another
        ''' thread it waits, a second at most, for the reader to let go of the line, so that the
        ''' reader takes no byte meant for a port opened next.
        ''' </summary>
        Public Sub Close()
            mStop = True
            mConnected = False
            mInitiated = False
            If mPort IsNot Nothing Then mPort.Close()
            If mReader IsNot Nothing AndAlso mReader IsNot Thread.CurrentThread Then mReader.Join(1000)
        End Sub

        ''' <summary>
        ''' Total length of the command that starts the buffer, as far as its bytes tell (at least
        ''' the count it holds while more are needed), or -1 when its first byte starts none.
        ''' </summary>
        Protected MustOverride Function CommandLength(aBuffer As List(Of Byte)) As Integer
        ''' <summary>Carries out one whole command and answers it.</summary>
        Protected MustOverride Sub Execute(aCommand As Byte())

        Protected Sub Report(aMessage As String)
            mReport.Invoke(aMessage)
        End Sub

        Protected Sub Send(ParamArray aBytes As Byte())
            If mPort IsNot Nothing Then
                mPort.Write(aBytes, 0, aBytes.Length)
            Else
                mPty.Write(aBytes)
            End If
        End Sub

        Private Sub ReadCommands()
            Dim lBuffer As New List(Of Byte)
            Try
                Do
                    Dim lByte As Integer = ReadByte()
                    If mStop Then Exit Do
                    If lByte < 0 Then
                        If lBuffer.Count > 0 Then
                            Report("Tester: short command discarded: " & BitConverter.ToString(lBuffer.ToArray()))
                            lBuffer.Clear()
                        End If
                        Continue Do
                    End If
                    lBuffer.Add(CByte(lByte))
                    Dim lLength As Integer = CommandLength(lBuffer)
                    If lLength < 0 Then
                        Report(String.Format("Tester: unknown command byte 0x{0:X2} discarded", lByte))
                        lBuffer.Clear()
                    ElseIf lBuffer.Count >= lLength Then
                        Dim lCommand As Byte() = lBuffer.ToArray()
                        lBuffer.Clear()
                        If Not mInitiated Then
                            mInitiated = True
                            Report("Tester: test mode requested")
                            mTifEvent.Invoke(TifEvent.TEST_MODE_REQUEST_ACCEPTED)
                        End If
                        Execute(lCommand)
                    End If
                Loop
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidOperationException
                If Not mStop Then
                    Report("Tester: line lost (" & ex.Message & "), test mode deactivated")
                    mTifEvent.Invoke(TifEvent.TEST_MODE_DEACTIVATED)
                    Close()
                End If
            End Try
            If mPty IsNot Nothing Then mPty.Close()
        End Sub

        ''' <summary>The next byte, or -1 when none came within BYTE_TIMEOUT_MS.</summary>
        Private Function ReadByte() As Integer
            If mPty IsNot Nothing Then Return mPty.ReadByte(BYTE_TIMEOUT_MS)
            Try
                Return mPort.ReadByte()
            Catch ex As TimeoutException
                Return -1
            End Try
        End Function

        ''' <summary>A pseudo-terminal (such as one end of a socat pty pair) read through libc.</summary>
        Private NotInheritable Class PtyPort
            <StructLayout(LayoutKind.Sequential)>
            Private Structure PollFd
                Public Fd As Integer
                Public Events As Short
                Public REvents As Short
            End Structure

            Private Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100, POLLIN As Short = 1, TIOCMGET As Integer = &H5415
            <DllImport("libc", EntryPoint:="open")> Private Shared Function LibcOpen(aPath As String, aFlags As Integer) As Integer
            End Function
            <DllImport("libc", EntryPoint:="poll")> Private Shared Function LibcPoll(ByRef aFd As PollFd, aCount As IntPtr, aTimeout As Integer) As Integer
            End Function
            <DllImport("libc", EntryPoint:="read")> Private Shared Function LibcRead(aFd As Integer, aBuffer As Byte(), aCount As IntPtr) As IntPtr
            End Function
            <DllImport("libc", EntryPoint:="write")> Private Shared Function LibcWrite(aFd As Integer, aBuffer As Byte(), aCount As IntPtr) As IntPtr
            End Function
            <DllImport("libc", EntryPoint:="ioctl")> Private Shared Function LibcIoctl(aFd As Integer, aRequest As IntPtr, ByRef aValue As Integer) As Integer
            End Function
            <DllImport("libc", EntryPoint:="close")> Private Shared Function LibcClose(aFd As Integer) As Integer
            End Function

            Private ReadOnly mFd As Integer

            Private Sub New(aFd As Integer)
                mFd = aFd
            End Sub

            ''' <summary>Nothing when the path does not open or is a serial port with modem lines.</summary>
            Public Shared Function Open(aPath As String) As PtyPort
                Dim lFd As Integer = LibcOpen(aPath, O_RDWR Or O_NOCTTY)
                Dim lLines As Integer
                If lFd >= 0 AndAlso LibcIoctl(lFd, New IntPtr(TIOCMGET), lLines) < 0 Then Return New PtyPort(lFd)
                If lFd >= 0 Then LibcClose(lFd)
                Return Nothing
            End Function

            Public Function ReadByte(aTimeout As Integer) As Integer
                Dim lPoll As New PollFd With {.Fd = mFd, .Events = POLLIN}
                If LibcPoll(lPoll, New IntPtr(1), aTimeout) <= 0 Then Return -1
                Dim lByte(0) As Byte
                If (lPoll.REvents And POLLIN) = 0 OrElse LibcRead(mFd, lByte, New IntPtr(1)).ToInt64() <> 1 Then
                    Throw New IOException("the line hung up")
                End If
                Return lByte(0)
            End Function

            Public Sub Write(aBytes As Byte())
                If LibcWrite(mFd, aBytes, New IntPtr(aBytes.Length)).ToInt64() <> aBytes.Length Then
                    Throw New IOException("write failed")
                End If
            End Sub

            Public Sub Close()
                LibcClose(mFd)
            End Sub
        End Class

    End Class

End Namespace
