Imports System.IO.Ports
Imports Microsoft.Win32

Namespace TELDEDOR.HostTools.Common.TesterInterface

    ''' <summary>
    ''' Edits the LE tester interface settings: enabled, serial port (chosen from this machine's
    ''' ports or typed, e.g. one end of a pty pair), baud rate and UART protocol. The settings are
    ''' kept as values under a registry key of the current user.
    ''' </summary>
    Public Class TesterInterfaceControl
        Inherits UserControl

        ''' <summary>
        ''' Used by the constructor and when the registry holds no baud rate.
        ''' </summary>
        Private Const DEFAULT_BAUD As UInteger = 9600
        Private ReadOnly mEnabled As New CheckBox With {.Text = "Enable LE tester interface", .Location = New Point(3, 3), .Width = 220}
        ''' <summary>
        ''' An editable combo box, so a port name that is not in the list, such as a pty path, can
        ''' be typed.
        ''' </summary>
        Private ReadOnly mPort As New ComboBox With {.Location = New Point(80, 36), .Width = 140}
        Private ReadOnly mBaud As New ComboBox With {.Location = New Point(80, 66), .Width = 140}
        ''' <summary>
        ''' A drop-down list, so only the two entries can be chosen. Each entry's index equals its
        ''' UartProtocol value.
        ''' </summary>
        Private ReadOnly mProtocol As New ComboBox With {.Location = New Point(80, 96), .Width = 140, .DropDownStyle = ComboBoxStyle.DropDownList}

        Public Sub New()
            Size = New Size(228, 130)
            ' The port list is filled once, here, so ports that appear later are missing until the
            ' control is created again.
            mPort.Items.AddRange(SerialPort.GetPortNames())
            mBaud.Items.AddRange(New Object() {"9600", "19200", "38400", "57600", "115200"})
            mProtocol.Items.AddRange(New Object() {"Two-wire UART", "HCI UART"})
            Controls.AddRange(New Control() {mEnabled, mPort, mBaud, mProtocol,
                New Label With {.Text = "Port", .Location = New Point(3, 39), .AutoSize = True},
                New Label With {.Text = "Baud rate", .Location = New Point(3, 69), .AutoSize = True},
                New Label With {.Text = "Protocol", .Location = New Point(3, 99), .AutoSize = True}})
            AddHandler mEnabled.CheckedChanged, Sub() EnableSettings()
            ' The check box starts unchecked, so this assignment raises no CheckedChanged. The
            ' explicit EnableSettings call below sets the initial enabled state.
            TesterIfEnabled = False
            TesterIfBaud = DEFAULT_BAUD
            TesterIfProtocol = LeTesterInterface.UartProtocol.TWO_WIRE
            EnableSettings()
        End Sub

        Public Property TesterIfEnabled As Boolean
            Get
                Return mEnabled.Checked
            End Get
            Set(value As Boolean)
                mEnabled.Checked = value
            End Set
        End Property

        Public Property TesterIfPort As String
            Get
                Return mPort.Text
            End Get
            Set(value As String)
                mPort.Text = value
            End Set
        End Property

        ''' <summary>0 when the text is not a number.</summary>
        Public Property TesterIfBaud As UInteger
            Get
                Dim lBaud As UInteger
                ' The TryParse result is ignored: text that does not parse leaves lBaud at 0.
                UInteger.TryParse(mBaud.Text, lBaud)
                Return lBaud
            End Get
            Set(value As UInteger)
                ' The text is set directly, so any rate can be shown, not only the listed ones.
                mBaud.Text = value.ToString()
            End Set
        End Property

        Public Property TesterIfProtocol As LeTesterInterface.UartProtocol
            Get
                ' When nothing is selected, SelectedIndex is -1, which is not a defined
                ' UartProtocol value.
                Return CType(mProtocol.SelectedIndex, LeTesterInterface.UartProtocol)
            End Get
            Set(value As LeTesterInterface.UartProtocol)
                ' Only 0 and 1 are valid indexes. Any other value makes the combo box throw,
                ' including a stored registry value outside that range.
                mProtocol.SelectedIndex = CInt(value)
            End Set
        End Property

        ''' <summary>Missing values take their defaults: disabled, no port, 9600, two-wire.</summary>
        Public Sub LoadSettingsFromRegistry(aKey As String)
            ' OpenSubKey returns Nothing for a missing key. GetValue then hands back every
            ' default.
            Using lKey As RegistryKey = Registry.CurrentUser.OpenSubKey(aKey)
                TesterIfEnabled = CInt(GetValue(lKey, "TesterIfEnabled", 0)) <> 0
                TesterIfPort = CStr(GetValue(lKey, "TesterIfPort", ""))
                TesterIfBaud = CUInt(GetValue(lKey, "TesterIfBaud", DEFAULT_BAUD))
                TesterIfProtocol = CType(GetValue(lKey, "TesterIfProtocol", 0), LeTesterInterface.UartProtocol)
            End Using
        End Sub

        ''' <summary>
        ''' Returns aDefault when the key is missing or when the key lacks the named value.
        ''' </summary>
        Private Shared Function GetValue(aKey As RegistryKey, aName As String, aDefault As Object) As Object
            Return If(aKey Is Nothing, aDefault, aKey.GetValue(aName, aDefault))
        End Function

        Public Sub SaveSettingsToRegistry(aKey As String)
            ' CreateSubKey creates the key if it is missing and opens it writable, so saving works
            ' on the first run.
            Using lKey As RegistryKey = Registry.CurrentUser.CreateSubKey(aKey)
                lKey.SetValue("TesterIfEnabled", If(TesterIfEnabled, 1, 0))
                lKey.SetValue("TesterIfPort", TesterIfPort)
                ' Written as Integer, so it is stored as a DWORD that the CUInt in
                ' LoadSettingsFromRegistry reads back.
                lKey.SetValue("TesterIfBaud", CInt(TesterIfBaud))
                lKey.SetValue("TesterIfProtocol", CInt(TesterIfProtocol))
            End Using
        End Sub

        ''' <summary>
        ''' Unchecking only disables the settings. Their values stay in the controls and are still
        ''' saved.
        ''' </summary>
        Private Sub EnableSettings()
            mPort.Enabled = mEnabled.Checked
            mBaud.Enabled = mEnabled.Checked
            mProtocol.Enabled = mEnabled.Checked
        End Sub

    End Class

End Namespace
