Imports System.Reflection
Imports System.Threading
Imports TELDEDOR.HostTools.BlueTest3
Imports TELDEDOR.HostTools.Common.Transport

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' BlueTest3Control on a form, connected to a simulated chip through the transport dialog, driven
''' through its own list, editors and buttons.
''' </summary>
Friend Class Bench
    Implements IDisposable

    Public ReadOnly Form As New Form
    Public ReadOnly Control As BlueTest3Control
    ' The LE tester interface this machine may have enabled for BlueTest3 stays off while a bench runs.
    Friend Const APP_KEY As String = "Software\TELDEDOR\Development Kit\BlueTest3"
    Private ReadOnly mTesterIfEnabled As Object = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(APP_KEY).GetValue("TesterIfEnabled")
    Public ReadOnly Transport As New TransportDialog With {.ApplicationName = "BlueTest3.Tests", .TransportTypesAllowed = TransportTypes.Usb}

    ''' <summary>Attaches aChip to port 1 of this machine's setting and opens aPort.</summary>
    Public Sub New(aChip As String, Optional aPort As String = "1", Optional aWait As Boolean = True)
        Environment.SetEnvironmentVariable(TransportDialog.PORTS_SETTING, "1=" & aChip)
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(APP_KEY).SetValue("TesterIfEnabled", 0)
        Control = New BlueTest3Control
        Form.Controls.Add(Control)
        Form.Show()
        Transport.Show()
        Transport.Controls.OfType(Of ComboBox)().ElementAt(1).Text = aPort
        Transport.AcceptButton.PerformClick()
        Control.Transport = Transport
        If aWait Then WaitFor(Function() List.Items.Count > 0)
    End Sub

    Public Function Find(Of T As Control)(aName As String) As T
        Return CType(Control.Controls.Find(aName, True)(0), T)
    End Function

    Public ReadOnly Property List As ListBox
        Get
            Return Find(Of ListBox)("ListBoxTests")
        End Get
    End Property

    Public ReadOnly Property Output(Optional aPane As String = "MessageWindowStandard") As String
        Get
            Application.DoEvents()
            Return Find(Of TextBox)(aPane).Text
        End Get
    End Property

    Public Shared Function WaitFor(aCondition As Func(Of Boolean), Optional aMs As Integer = 5000) As Boolean
        Dim until = DateTime.Now.AddMilliseconds(aMs)
        Do
            Application.DoEvents()
            If aCondition() Then Return True
            Thread.Sleep(20)
        Loop While DateTime.Now < until
        Return False
    End Function

    ''' <summary>Selects a test and returns its parameter editors' input boxes.</summary>
    Public Function Pick(aTest As String) As List(Of Control)
        List.SelectedItem = aTest
        Application.DoEvents()
        Return Find(Of TableLayoutPanel)("TableLayoutPanelParams").Controls.Cast(Of Control)() _
            .Select(Function(ed) ed.Controls.Cast(Of Control)().First(Function(c) c.Visible AndAlso (TypeOf c Is TextBox OrElse TypeOf c Is ComboBox))).ToList()
    End Function

    ''' <summary>Runs a test with optional new values for its first parameters; returns what it reported.</summary>
    Public Function Run(aTest As String, ParamArray aValues() As String) As String
        Dim editors = Pick(aTest)
        For i = 0 To aValues.Length - 1
            If aValues(i) IsNot Nothing Then editors(i).Text = aValues(i)
        Next
        Dim before = Output.Length
        Find(Of Button)("ButtonExecute").PerformClick()
        Return Output.Substring(before)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Control.Close()
        Transport.Dispose()
        Form.Dispose()
        If mTesterIfEnabled IsNot Nothing Then Microsoft.Win32.Registry.CurrentUser.CreateSubKey(APP_KEY).SetValue("TesterIfEnabled", mTesterIfEnabled)
    End Sub
End Class

''' <summary>
''' BlueTest3App started as the user starts it, with aChip on port 1 of this machine's setting. A
''' timer plays the user at its modal forms: the transport dialog gets an empty port first, then
''' port 1; every other box is recorded in Seen and closed with OK.
''' </summary>
Friend Class AppBench
    Implements IDisposable

    Public ReadOnly App As New BlueTest3App
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly mTimer As New System.Windows.Forms.Timer With {.Interval = 50}
    ' The program keeps its transport choice and tester interface settings under APP_KEY; they are put back afterwards.
    Private ReadOnly mSaved As New Dictionary(Of String, Object)

    Public Sub New(aChip As String)
        Environment.SetEnvironmentVariable(TransportDialog.PORTS_SETTING, "1=" & aChip)
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Bench.APP_KEY)
            For Each name In key.GetValueNames()
                mSaved(name) = key.GetValue(name)
            Next
            key.SetValue("TesterIfEnabled", 0)
        End Using
        AddHandler mTimer.Tick, AddressOf PlayUser
        mTimer.Start()
        App.Show()
        Bench.WaitFor(Function() Find(Of ListBox)("ListBoxTests").Items.Count > 0)
    End Sub

    Private Sub PlayUser(sender As Object, e As EventArgs)
        Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Modal AndAlso Not TypeOf f Is TransportDialog)
        Dim dialog = Application.OpenForms.OfType(Of TransportDialog)().FirstOrDefault(Function(f) f.Visible)
        If box IsNot Nothing Then
            Dim message = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Seen.Add(If(message IsNot Nothing, CStr(message.GetValue(box)), box.Controls("LabelInfo")?.Text))
            box.DialogResult = DialogResult.OK
        ElseIf dialog IsNot Nothing Then
            Dim port = If(Seen.Count = 0, "", "1")
            Seen.Add("OK on port '" & port & "'")
            dialog.Controls.OfType(Of ComboBox)().ElementAt(1).Text = port
            ' Clicked once this tick is over: the timer doesn't tick again while its handler runs.
            dialog.BeginInvoke(New Action(AddressOf dialog.AcceptButton.PerformClick))
        End If
    End Sub

    Public Function Find(Of T As Control)(aName As String) As T
        Return CType(App.Controls.Find(aName, True)(0), T)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
        If Not App.IsDisposed Then App.Close()
        App.Dispose()
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Bench.APP_KEY)
            For Each name In key.GetValueNames()
                If mSaved.ContainsKey(name) Then key.SetValue(name, mSaved(name)) Else key.DeleteValue(name)
            Next
        End Using
    End Sub
End Class
