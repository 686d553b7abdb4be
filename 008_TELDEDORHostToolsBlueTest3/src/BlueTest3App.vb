' Hosts BlueTest3Control1 and builds the application shell around it: a startup DLL check, menu
' entries for tester-interface configuration and About, a required transport choice, and a title
' bar that shows the current mode. OnLoad validates the DLL and builds both the context menu and
' the system-menu additions. OnShown then makes the user pick a transport before handing it to the
' control. WndProc routes system-menu commands to the same handlers the context menu uses, and
' OnClosing shuts down the tester interface and the control unless the user cancels.
Imports TELDEDOR.HostTools.Common.Util
Imports TELDEDOR.HostTools.Common.Transport
Imports System.ComponentModel

Public Class BlueTest3App

#Region "Windows API stuff for adding/catching context menu events"
    'this code adds items to the system menu, which is the menu that
    'appears when: 1) you alt+space, or 2) right click the program icon at the
    'top left of the form, or 3) left click on the form border at the very
    'top of the window.
    Private Declare Function GetSystemMenu Lib "user32" (ByVal hwnd As Integer, ByVal bRevert As Boolean) As Integer
    Private Declare Function AppendMenu Lib "user32" Alias "AppendMenuA" (ByVal hMenu As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpNewItem As String) As Integer

    Private Const MF_SEPARATOR As Integer = 2048
    Private Const WM_SYSCOMMAND As Integer = &H112
    ''' <summary>
    ''' The IDM_ values are passed to AppendMenu as item IDs and come back in WParam of
    ''' WM_SYSCOMMAND, so they must match the Select Case in WndProc.
    ''' </summary>
    Private Const IDM_ABOUT As Integer = 1000
    Private Const IDS_ABOUT As String = "About BlueTest3..."
    Private Const IDM_TESTER_IF As Integer = 1001
    Private Const IDS_TESTER_IF As String = "LE Tester Interface Configuration"
#End Region

#Region "Creation/definition code (even the ContextMenu goes in here)"
    Public Shared Sub Main()
        ' Runs the VB default instance of this form as the main window.
        Application.Run(BlueTest3App)
    End Sub

    ''' <summary>
    ''' Owned by the form and attached in OnLoad; items are added there, not at construction.
    ''' </summary>
    Private ReadOnly mContextMenu As New ContextMenu
    Private ReadOnly mTransportDialog As New TransportDialog
#End Region

#Region "Menu handlers for our context menu and the 'real' Windows menu"
    Private Sub MenuAbout_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using about As New Common.Dialogs.AboutDialog
            about.ShowDialog()
        End Using
    End Sub

    Private Sub BlueTest3Control1_ButtonCloseClick(sender As Object, e As EventArgs) Handles BlueTest3Control1.ButtonCloseClick
        Me.Close()
    End Sub

    Private Sub MenuTesterIf_Click(ByVal sender As Object, ByVal e As EventArgs)
        BlueTest3Control1.ConfigureTesterIf()
    End Sub
#End Region

#Region "Event handlers for FUS3 events"
    Private Sub BlueTest3Control1_ModeChange(sender As Object, e As EventArgs) Handles BlueTest3Control1.ModeChange
        UpdateTitleBar()
    End Sub


    Private Delegate Sub UpdateTitleBarCallback()
    ''' <summary>
    ''' ModeChange may be raised off the UI thread, so the method re-invokes itself synchronously on
    ''' the form's thread before touching Text. The suffix reflects whether a tester interface
    ''' exists and is connected.
    ''' </summary>
    Private Sub UpdateTitleBar()
        If Me.InvokeRequired Then
            Dim d As New UpdateTitleBarCallback(AddressOf UpdateTitleBar)
            Me.Invoke(d, New Object() {})
        Else
            If Me.BlueTest3Control1.TesterIf IsNot Nothing AndAlso Me.BlueTest3Control1.TesterIf.Connected Then
                Me.Text = AssemblyInfo.Title & " - LE Tester Interface Mode"
            Else
                Me.Text = AssemblyInfo.Title & " - Test Command Mode"
            End If
        End If

    End Sub

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub
    Protected Overloads Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim msg As String = ""
        ' IsDllValid fills msg with the failure reason, which is shown below before the process
        ' ends.
        If BlueTest3Control.IsDllValid(msg) Then
            'setup additional menu handlers here
            Me.ContextMenu = mContextMenu
            AddHandler Me.ContextMenu.MenuItems.Add(IDS_TESTER_IF).Click, AddressOf MenuTesterIf_Click
            AddHandler Me.ContextMenu.MenuItems.Add(IDS_ABOUT).Click, AddressOf MenuAbout_Click

            'now do the complicated Windows API calls to add to the upper left corner menu...
            ' Where user32 is missing (Mono on Linux) there is no system menu to extend; the
            ' context menu above still offers both items.
            Try
                Dim hSysMenu As Integer = GetSystemMenu(Me.Handle.ToInt32, False)
                ' A separator with no text sets the added items apart from the standard
                ' system-menu entries.
                AppendMenu(hSysMenu, MF_SEPARATOR, 0, CType(Nothing, String))
                AppendMenu(hSysMenu, 0, IDM_TESTER_IF, IDS_TESTER_IF)
                AppendMenu(hSysMenu, 0, IDM_ABOUT, IDS_ABOUT)
            Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            End Try

            ' The help file is expected in a help subfolder beside the executable.
            Me.BlueTest3Control1.HelpFilePath = System.IO.Path.GetDirectoryName( _
                System.Reflection.Assembly.GetExecutingAssembly.Location) + _
                 "\help\bluetest3.chm"

        Else
            ' {0} is CRLF, giving a heading, a blank line, then the reason. End stops the process,
            ' so MyBase.OnLoad is never reached on failure.
            msg = String.Format("Program cannot continue{0}{0}{1}", Chr(13) + Chr(10), msg)
            MsgBox(msg, MsgBoxStyle.Critical)
            End
        End If
        MyBase.OnLoad(e)
    End Sub
    Protected Overloads Overrides Sub OnShown(ByVal e As EventArgs)
        ' Runs after OnLoad, so the dialog gets the form's title as its application name.
        mTransportDialog.ApplicationName = Me.Text
        mTransportDialog.TransportTypesAllowed = TransportTypes.BtchgrFirstSpi Or TransportTypes.Usb Or TransportTypes.TestControlDongle Or _
            TransportTypes.TestControlNetwork Or TransportTypes.Ethernet Or TransportTypes.Ftdi
        mTransportDialog.DebugTransTypesAllowed = DebugTransTypes.Rf2Uart Or DebugTransTypes.DebugUart

        ' Anything but OK ends the program; the control never runs without a transport.
        If mTransportDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then End
        BlueTest3Control1.Transport = mTransportDialog
        MyBase.OnShown(e)
    End Sub

    Protected Overloads Overrides Sub OnClosing(e As CancelEventArgs)
        If Me.BlueTest3Control1.TesterIf IsNot Nothing AndAlso _
           Me.BlueTest3Control1.TesterIf.Initiated Then
            ' Answering No cancels the close and leaves the tester interface running.
            If MessageBox.Show("Tester interface is active. Reconfiguring will cause any running tests to terminate, and may cause the test equipment to report errors." + Chr(13) + Chr(10) + " Continue?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> Windows.Forms.DialogResult.Yes Then e.Cancel = True
        End If
        ' The tester interface is closed before the control, and the base Closing event is raised
        ' only when the close goes ahead.
        If Not e.Cancel Then
            'dispose of testerinterface
            If BlueTest3Control1.TesterIf IsNot Nothing Then
                BlueTest3Control1.TesterIf.Close()
            End If
            BlueTest3Control1.Close()
            MyBase.OnClosing(e)
        End If
    End Sub

    Protected Overloads Overrides Sub WndProc(ByRef m As Message)
        ' The base handles standard system commands first; the custom IDs pass through it
        ' untouched and are matched afterwards.
        MyBase.WndProc(m)
        If m.Msg = WM_SYSCOMMAND Then
            Select Case m.WParam.ToInt32
                Case IDM_ABOUT
                    MenuAbout_Click(Me, EventArgs.Empty)
                Case IDM_TESTER_IF
                    MenuTesterIf_Click(Me, EventArgs.Empty)
            End Select
        End If
    End Sub

End Class
