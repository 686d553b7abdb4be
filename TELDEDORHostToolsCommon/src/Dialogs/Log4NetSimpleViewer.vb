Imports log4net
Imports log4net.Appender
Imports log4net.Core
Imports log4net.Layout
Imports log4net.Repository.Hierarchy

Namespace TELDEDOR.HostTools.Common.Dialogs

    ''' <summary>
    ''' A window that shows the log4net events logged while it is open, one a line. It adds a memory
    ''' appender to the root logger (switching logging on when nothing has configured log4net yet)
    ''' and removes it again when the window goes.
    ''' </summary>
    Public Class Log4NetSimpleViewer
        Inherits Form

        ''' <summary>
        ''' Buffers the logged events in memory until the timer takes them. It is attached to the
        ''' root logger, so it receives events from every logger in the repository that reach the
        ''' root.
        ''' </summary>
        Private ReadOnly mAppender As New MemoryAppender()
        ''' <summary>
        ''' Each line shows the time with milliseconds, the level padded to five characters, the
        ''' logger name and the message. Any exception text follows on the next lines.
        ''' </summary>
        Private ReadOnly mLayout As New PatternLayout("%date{HH:mm:ss,fff} %-5level %logger - %message%newline%exception")
        Private ReadOnly mText As New TextBox()
        Private ReadOnly mTimer As New Timer()
        Private ReadOnly mHierarchy As Hierarchy

        Public Sub New()
            Text = "Log viewer"
            ClientSize = New Size(700, 400)
            StartPosition = FormStartPosition.CenterScreen
            mText.Dock = DockStyle.Fill
            mText.Multiline = True
            mText.ReadOnly = True
            mText.ScrollBars = ScrollBars.Both
            mText.WordWrap = False
            mText.Font = New Font(FontFamily.GenericMonospace, 8.25F)
            Controls.Add(mText)

            ' log4net requires ActivateOptions on both objects before their first use.
            mLayout.ActivateOptions()
            mAppender.ActivateOptions()
            mHierarchy = CType(LogManager.GetRepository(GetType(Log4NetSimpleViewer).Assembly), Hierarchy)
            ' An existing configuration keeps its root level, so events below that level never
            ' reach the viewer. An unconfigured repository is opened to every level.
            If Not mHierarchy.Configured Then
                mHierarchy.Root.Level = Level.All
                mHierarchy.Configured = True
            End If
            mHierarchy.Root.AddAppender(mAppender)
            mHierarchy.RaiseConfigurationChanged(EventArgs.Empty)

            ' The WinForms timer ticks on the UI thread, so ShowNewEvents can write to the text
            ' box directly.
            mTimer.Interval = 500
            AddHandler mTimer.Tick, AddressOf ShowNewEvents
            mTimer.Start()
        End Sub

        Private Sub ShowNewEvents(sender As Object, e As EventArgs)
            ' PopAllEvents empties the buffer, so each event is shown exactly once.
            Dim events = mAppender.PopAllEvents()
            If events.Length = 0 Then Return
            Using writer As New IO.StringWriter()
                For Each ev In events
                    mLayout.Format(writer, ev)
                Next
                ' A bare LF, such as one inside a message, becomes Environment.NewLine. On
                ' Windows, a CRLF first becomes CR CR LF, and the second replace turns it back
                ' into CRLF.
                mText.AppendText(writer.ToString().Replace(vbLf, Environment.NewLine).Replace(vbCr & vbCr, vbCr))
            End Using
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                mTimer.Dispose()
                ' Detaching the appender stops the root logger from feeding a closed window. The
                ' root level and the Configured flag set in the constructor stay as they are.
                mHierarchy.Root.RemoveAppender(mAppender)
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
