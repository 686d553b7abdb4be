Imports System.IO
Imports System.Threading
Imports TELDEDOR.HostTools.BlueTest3
Imports TELDEDOR.HostTools.Common.TesterInterface
Imports TELDEDOR.HostTools.Common.Transport

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' BlueTest3 started as the program starts, on a simulated chip, with its tester interface
''' settings pointing at one end of a socat pty pair; the LeTester stand-in holds the other end.
''' Modal dialogs are answered by a timer. The user's settings are put back on Dispose.
''' </summary>
Friend Class Rig
    Implements IDisposable

    ''' <summary>
    ''' The registry key whose tester settings each rig overwrites and later restores.
    ''' </summary>
    Public Const KEY As String = "Software\TELDEDOR\Development Kit\BlueTest3"
    Public ReadOnly App As BlueTest3App
    Public ReadOnly DutPort As String
    Public ReadOnly Tester As LeTester
    ''' <summary>
    ''' The socat process owns the pty pair, and killing it is how Unplug drops the link.
    ''' </summary>
    Private ReadOnly mSocat As Process
    ''' <summary>
    ''' Holds the user's settings as loaded before the rig overwrites them. Dispose writes them
    ''' back.
    ''' </summary>
    Private ReadOnly mSaved As New TesterInterfaceControl
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread. Its ticks therefore run while a modal dialog
    ''' pumps messages, or while WaitFor and Output call DoEvents.
    ''' </summary>
    Private WithEvents mTimer As New Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
    Private mTitle As String
    Private mAnswer As Action(Of Form)

    Public Sub New(aProtocol As LeTesterInterface.UartProtocol, Optional aEnabled As Boolean = True)
        ' A random name per rig keeps the pty links of successive tests apart. The two ends are
        ' the name with "dut" and with "tester" appended.
        Dim name = Path.Combine(Path.GetTempPath(), "lete" & Guid.NewGuid().ToString("N").Substring(0, 8))
        DutPort = name & "dut"
        ' raw,echo=0 passes bytes through unchanged and sends nothing back to the sender.
        mSocat = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0} pty,raw,echo=0,link={1}tester", DutPort, name)) With {.UseShellExecute = False})
        ' socat creates the links asynchronously, so this waits until both exist before anything
        ' opens them.
        WaitFor(Function() File.Exists(DutPort) AndAlso File.Exists(name & "tester"))
        ' Must run before the overwrite below, or the user's settings would be lost.
        mSaved.LoadSettingsFromRegistry(KEY)
        Using c As New TesterInterfaceControl With {.TesterIfEnabled = aEnabled, .TesterIfPort = DutPort, .TesterIfBaud = 115200, .TesterIfProtocol = aProtocol}
            c.SaveSettingsToRegistry(KEY)
        End Using
        ' Set before the app is built and shown, so it is in place when the transport dialog below
        ' is answered with the port name "lete".
        Environment.SetEnvironmentVariable(TransportDialog.PORTS_SETTING, "lete=hydra")
        App = New BlueTest3App
        ' Armed before Show, because the transport dialog comes up during startup.
        Answer("Choose transport", Sub(f)
                                       f.Controls.OfType(Of ComboBox)()(0).SelectedItem = TransportTypes.Usb
                                       f.Controls.OfType(Of ComboBox)()(1).Text = "lete"
                                       f.AcceptButton.PerformClick()
                                   End Sub)
        App.Show()
        ' Startup counts as finished once tests are listed and, when the interface is enabled, the
        ' banner has been printed.
        WaitFor(Function() Find(Of ListBox)("ListBoxTests").Items.Count > 0 AndAlso (Not aEnabled OrElse Output.Contains("ENABLED")))
        ' The second argument selects HCI framing instead of two-wire.
        Tester = New LeTester(name & "tester", aProtocol = LeTesterInterface.UartProtocol.HCI)
    End Sub

    Public ReadOnly Property Control As BlueTest3Control
        Get
            Return App.Controls.OfType(Of BlueTest3Control)().First()
        End Get
    End Property

    Public Function Find(Of T As Control)(aName As String) As T
        ' Searches all descendants and takes the first match. It throws if none is found.
        Return CType(App.Controls.Find(aName, True)(0), T)
    End Function

    Public ReadOnly Property Output As String
        Get
            ' Lets pending UI updates and timer ticks run before the text is read.
            Application.DoEvents()
            Return Find(Of TextBox)("MessageWindowStandard").Text
        End Get
    End Property

    ''' <summary>The next visible form titled aTitle gets aAction; Answered until then is False.</summary>
    Public Sub Answer(aTitle As String, aAction As Action(Of Form))
        mTitle = aTitle
        mAnswer = aAction
    End Sub

    Public ReadOnly Property Answered As Boolean
        Get
            Return mAnswer Is Nothing
        End Get
    End Property

    Public Shared Sub Click(aForm As Form, aText As String)
        Dim all = Function(c As Control) c.Controls.Cast(Of Control)()
        ' Looks only two levels deep, at the form's children and grandchildren.
        Dim buttons = all(aForm).Concat(all(aForm).SelectMany(all)).OfType(Of Button)()
        ' "&" is stripped so that mnemonic captions such as "&OK" match plain text.
        buttons.First(Function(b) b.Text.Replace("&", "") = aText).PerformClick()
    End Sub

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        If mAnswer Is Nothing Then Return
        ' Takes a snapshot because answering can close forms, which would change OpenForms during
        ' enumeration.
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If f.Visible AndAlso f.Text = mTitle Then
                Dim a = mAnswer
                ' Cleared before the call, so the action runs once and Answered becomes True even
                ' if another tick fires during a modal loop inside it.
                mAnswer = Nothing
                a(f)
                Return
            End If
        Next
    End Sub

    ''' <summary>Pulls the tester's cable: the pty pair goes away.</summary>
    Public Sub Unplug()
        If Not mSocat.HasExited Then mSocat.Kill()
        mSocat.WaitForExit()
    End Sub

    Public Shared Function WaitFor(aCondition As Func(Of Boolean), Optional aMs As Integer = 5000) As Boolean
        ' Pumps messages and polls every 20 ms. It returns True on the first success, or False
        ' after aMs, and checks the condition at least once.
        Dim until = DateTime.Now.AddMilliseconds(aMs)
        Do
            Application.DoEvents()
            If aCondition() Then Return True
            Thread.Sleep(20)
        Loop While DateTime.Now < until
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' With the tester active, Close raises the warning, and Yes lets the close go ahead.
        Answer("Warning", Sub(f) Click(f, "Yes"))
        App.Close()
        ' ModeChange is Shared: unhook this form before the next test's control raises it.
        GetType(BlueTest3App).GetProperty("BlueTest3Control1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(App, Nothing)
        App.Dispose()
        ' Runs after the app is gone. The pty pair is removed before the tester's end is disposed.
        Unplug()
        Tester.Dispose()
        mTimer.Dispose()
        ' Runs last, so the user's own settings are what stay in the registry after the test.
        mSaved.SaveSettingsToRegistry(KEY)
    End Sub

End Class
