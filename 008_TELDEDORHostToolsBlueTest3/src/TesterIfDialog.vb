Imports TELDEDOR.HostTools.Common.TesterInterface

''' <summary>
''' The fields hold the settings last accepted with OK or loaded at construction. The control holds
''' the values being edited.
''' </summary>
Public Class TesterIfDialog

    ' Registry path to store settings
    Private Const APP_TOP_REG_KEY_PATH As String = "Software\TELDEDOR\Development Kit\BlueTest3"

    ' Winform will remember the data only when the dialog is closed.
    Private mEnabled As Boolean = False
    Private mPort As String = ""
    ''' <summary>
    ''' These defaults are replaced in the constructor by whatever the control loads.
    ''' </summary>
    Private mBaud As UInteger = 9600
    Private mProtocol As LeTesterInterface.UartProtocol = LeTesterInterface.UartProtocol.TWO_WIRE

    Public ReadOnly Property TesterIfEnabled() As Boolean
        Get
            Return mEnabled
        End Get
    End Property

    Public ReadOnly Property TesterIfPort() As String
        Get
            Return mPort
        End Get
    End Property

    Public ReadOnly Property TesterIfBaud() As UInteger
        Get
            Return mBaud
        End Get
    End Property

    Public ReadOnly Property TesterIfProtocol() As LeTesterInterface.UartProtocol
        Get
            Return mProtocol
        End Get
    End Property

    Private Sub TesterIfDialog_FormClosing(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        Dim OkClicked As Boolean = Me.DialogResult = Windows.Forms.DialogResult.OK

        ' Only OK saves. Any other dialog result reloads the control from the registry, so the
        ' edits are discarded.
        If OkClicked Then
            ' Keep most update setting
            If OptionChanged() Then
                UpdateSettingsFromControls()
            End If
            ' Save data to registry whatever it is.
            TesterIfControl.SaveSettingsToRegistry(APP_TOP_REG_KEY_PATH)
        Else
            ' Revert those changes.
            ' Load under top app key
            TesterIfControl.LoadSettingsFromRegistry(APP_TOP_REG_KEY_PATH)
        End If

    End Sub

    Private Function OptionChanged() As Boolean
        Return TesterIfControl.TesterIfEnabled <> mEnabled OrElse _
            Not TesterIfControl.TesterIfPort.Equals(mPort) OrElse _
            TesterIfControl.TesterIfBaud <> mBaud OrElse _
            Not TesterIfControl.TesterIfProtocol = mProtocol
    End Function

    Private Sub UpdateSettingsFromControls()
        mEnabled = TesterIfControl.TesterIfEnabled
        mPort = TesterIfControl.TesterIfPort
        mBaud = TesterIfControl.TesterIfBaud
        mProtocol = TesterIfControl.TesterIfProtocol
    End Sub

    '----------------------------------------------------------------------------------
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Load persistent options.
        ' The TesterIfControl may not have been created if MyBase was not yet initialized.
        ' Load under top app key
        TesterIfControl.LoadSettingsFromRegistry(APP_TOP_REG_KEY_PATH)
        ' Seeding the fields from the loaded control makes OptionChanged compare against the
        ' stored values, not the defaults above.
        UpdateSettingsFromControls()

    End Sub

End Class
