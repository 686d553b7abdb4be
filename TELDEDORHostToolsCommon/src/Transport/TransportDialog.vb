Imports System.Collections.Generic
Imports Microsoft.Win32

Namespace TELDEDOR.HostTools.Common.Transport

    ''' <summary>
    ''' Lets the user choose how a tool reaches the device: transport, port and baud rate, plus any
    ''' yes/no options the tool adds. The ports offered are those this machine lists in the
    ''' environment variable TELDEDOR_TRANSPORT_PORTS ("port=device;port=device"); another port can
    ''' be typed. The last choice is kept in the registry under the application name.
    ''' </summary>
    Public Class TransportDialog
        Inherits Form
        Implements ITransport

        Public Const PORTS_SETTING As String = "TELDEDOR_TRANSPORT_PORTS"
        Private Const REG_KEY_PATH As String = "Software\TELDEDOR\Development Kit\"
        Private Const UART_TYPES As TransportTypes = TransportTypes.Usb Or TransportTypes.Transusb_H4 Or TransportTypes.Ftdi Or TransportTypes.DEBUG

        ''' <summary>
        ''' Drop-down list only, so the user can pick nothing but a listed entry. The entries are
        ''' boxed TransportTypes or DebugTransTypes values, not strings, and SelectedType tells the
        ''' two apart by their type.
        ''' </summary>
        Private ReadOnly mTypeBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(90, 12), .Width = 200}
        ''' <summary>
        ''' The port box is editable, so a port that ConfiguredPorts does not list can be typed.
        ''' OkClick therefore reads Text, not SelectedItem.
        ''' </summary>
        Private ReadOnly mPortBox As New ComboBox With {.Location = New Point(90, 42), .Width = 200}
        ''' <summary>
        ''' Also editable; OkClick parses its text with UInteger.TryParse, so a typed rate such as
        ''' 230400 is accepted.
        ''' </summary>
        Private ReadOnly mBaudBox As New ComboBox With {.Location = New Point(90, 72), .Width = 200}
        ''' <summary>
        ''' Starts 0 high and grows with each check box AddBoolOption adds. OnLoad places the
        ''' buttons under its Bottom, so options must be added before the dialog is shown.
        ''' </summary>
        Private ReadOnly mOptions As New FlowLayoutPanel With {.Location = New Point(12, 102), .Size = New Size(280, 0), .FlowDirection = FlowDirection.TopDown, .AutoSize = True}
        Private ReadOnly mOk As New Button With {.Text = "OK", .Size = New Size(75, 23)}
        ''' <summary>
        ''' Cancel closes the dialog through its own DialogResult. OK has none, so the dialog stays
        ''' open until OkClick sets DialogResult after its checks pass.
        ''' </summary>
        Private ReadOnly mCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Size = New Size(75, 23)}
        Private ReadOnly mBoolOptions As New Dictionary(Of String, CheckBox)

        ''' <summary>
        ''' These four results back the ITransport properties. They keep their defaults ("", 0)
        ''' unless OK succeeds, so callers should read them only after a DialogResult of OK.
        ''' </summary>
        Private mPort As String = ""
        Private mTrans As String = ""
        Private mType As TransportTypes
        Private mBaudRate As UInt32

        Public Property ApplicationName As String = ""
        Public Property TransportTypesAllowed As TransportTypes
        Public Property DebugTransTypesAllowed As DebugTransTypes

        Public Sub New()
            Text = "Choose transport"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            AutoScaleMode = AutoScaleMode.None
            ClientSize = New Size(304, 170)
            Controls.Add(New Label With {.Text = "Transport", .Location = New Point(12, 15), .AutoSize = True})
            Controls.Add(New Label With {.Text = "Port", .Location = New Point(12, 45), .AutoSize = True})
            Controls.Add(New Label With {.Text = "Baud rate", .Location = New Point(12, 75), .AutoSize = True})
            mBaudBox.Items.AddRange(New Object() {"9600", "38400", "115200", "921600"})
            Controls.AddRange(New Control() {mTypeBox, mPortBox, mBaudBox, mOptions, mOk, mCancel})
            AcceptButton = mOk
            CancelButton = mCancel
            ' The baud box is enabled only for UART_TYPES. Picking a debug transport maps to
            ' DEBUG, which is in the mask, so the box stays enabled. OnLoad's first selection
            ' raises this event, which sets the initial state.
            AddHandler mTypeBox.SelectedIndexChanged, Sub() mBaudBox.Enabled = (SelectedType() And UART_TYPES) <> 0
            AddHandler mOk.Click, AddressOf OkClick
        End Sub

        ''' <summary>Adds a check box the caller reads back with GetBoolOption after OK.</summary>
        Public Sub AddBoolOption(aName As String, aText As String, aValue As Boolean)
            Dim box As New CheckBox With {.Name = aName, .Text = aText, .Checked = aValue, .AutoSize = True}
            ' Indexing the dictionary rather than calling Add means a repeated name replaces the
            ' earlier entry. Both boxes stay on the panel, but only the later one is read back.
            mBoolOptions(aName) = box
            mOptions.Controls.Add(box)
        End Sub

        Public Function GetBoolOption(aName As String) As Boolean
            Dim box As CheckBox = Nothing
            ' An unknown name gives False. AndAlso keeps box.Checked from being read when
            ' TryGetValue found nothing.
            Return mBoolOptions.TryGetValue(aName, box) AndAlso box.Checked
        End Function

        ''' <summary>The ports (and what is attached to each) that this machine's setting lists.</summary>
        Public Shared Function ConfiguredPorts() As Dictionary(Of String, String)
            Dim ports As New Dictionary(Of String, String)
            ' An unset variable becomes "" and splits into one empty entry, which is skipped. For
            ' example, "COM3=bc5; COM4" gives COM3→bc5 and COM4→"". With a split count of 2, any
            ' further '=' stays in the device text, and a repeated port keeps its last device.
            For Each entry In If(Environment.GetEnvironmentVariable(PORTS_SETTING), "").Split(";"c)
                Dim parts = entry.Split(New Char() {"="c}, 2)
                If parts(0).Trim() <> "" Then ports(parts(0).Trim()) = If(parts.Length > 1, parts(1).Trim(), "")
            Next
            Return ports
        End Function

        Protected Overrides Sub OnLoad(e As EventArgs)
            mTypeBox.Items.Clear()
            ' GetValues yields only the defined single-bit members. DEBUG itself is never listed;
            ' the allowed debug transports below stand in for it.
            For Each t As TransportTypes In [Enum].GetValues(GetType(TransportTypes))
                If t <> TransportTypes.DEBUG AndAlso (TransportTypesAllowed And t) <> 0 Then mTypeBox.Items.Add(t)
            Next
            For Each t As DebugTransTypes In [Enum].GetValues(GetType(DebugTransTypes))
                If t <> DebugTransTypes.Unknown AndAlso (DebugTransTypesAllowed And t) <> 0 Then mTypeBox.Items.Add(t)
            Next
            mPortBox.Items.Clear()
            For Each p In ConfiguredPorts().Keys
                mPortBox.Items.Add(p)
            Next
            ' OpenSubKey gives Nothing when the key has never been written, and the ?. calls then
            ' fall back to the defaults. The path must match the one OkClick writes.
            Using key = Registry.CurrentUser.OpenSubKey(REG_KEY_PATH & ApplicationName)
                Dim lastType = If(key?.GetValue("TransportType"), "").ToString()
                For i As Integer = 0 To mTypeBox.Items.Count - 1
                    ' The saved name is matched against each item's ToString, the same text
                    ' OkClick stores. A type that is no longer allowed matches nothing and is left
                    ' to the fallback below.
                    If mTypeBox.Items(i).ToString() = lastType Then mTypeBox.SelectedIndex = i
                Next
                ' A saved port is restored even when it is no longer configured. Otherwise the
                ' first configured port is used, or "" when there are none.
                mPortBox.Text = If(key?.GetValue("TransportPort"), If(mPortBox.Items.Count > 0, mPortBox.Items(0), "")).ToString()
                mBaudBox.Text = If(key?.GetValue("TransportBaud"), "115200").ToString()
            End Using
            ' Selecting the first type also fires the handler that enables or disables the baud
            ' box. With no allowed types nothing is selected, and OK refuses.
            If mTypeBox.SelectedIndex < 0 AndAlso mTypeBox.Items.Count > 0 Then mTypeBox.SelectedIndex = 0
            ' At width 304, OK spans x 134–209 and Cancel 217–292, leaving a 12-pixel right
            ' margin. The client height is then fitted to 12 pixels below the buttons.
            mOk.Location = New Point(ClientSize.Width - 170, mOptions.Bottom + 10)
            mCancel.Location = New Point(ClientSize.Width - 87, mOk.Top)
            ClientSize = New Size(ClientSize.Width, mOk.Bottom + 12)
            ' The base OnLoad is called last, so Load handlers see the boxes already filled.
            MyBase.OnLoad(e)
        End Sub

        Private Function SelectedType() As TransportTypes
            ' With nothing selected, the fallback 0 casts to a TransportTypes with no UART bits.
            Return If(TypeOf mTypeBox.SelectedItem Is DebugTransTypes, TransportTypes.DEBUG, CType(If(mTypeBox.SelectedItem, 0), TransportTypes))
        End Function

        Private Sub OkClick(sender As Object, e As EventArgs)
            Dim baud As UInteger
            ' The baud text is validated even for transports that ignore it, so unreadable text in
            ' a disabled box still blocks OK.
            If mTypeBox.SelectedItem Is Nothing OrElse mPortBox.Text.Trim() = "" OrElse Not UInteger.TryParse(mBaudBox.Text, baud) Then
                MessageBox.Show("Choose a transport, a port and a baud rate.", Text)
                Return
            End If
            mType = SelectedType()
            ' Transports outside UART_TYPES report a baud rate of 0, whatever the box holds.
            mBaudRate = If((mType And UART_TYPES) <> 0, baud, 0UI)
            Dim lPort = mPortBox.Text.Trim()
            ' The test is on the enum name, so TransSpi_H5, Transspi_UsbDbg, Transspi_Di,
            ' Transspi_Usb and BtchgrFirstSpi turn port 3 into "SPIPORT=3". All other types, DEBUG
            ' included, pass the port unchanged.
            mTrans = If(mType.ToString().ToUpperInvariant().Contains("SPI"), "SPIPORT=" & lPort, lPort)
            ' Display form, e.g. "Usb COM3", or "H5 COM3" for a debug transport.
            mPort = mTypeBox.SelectedItem.ToString() & " " & lPort
            ' CreateSubKey opens the key or creates it; the values saved here are what OnLoad
            ' restores next time.
            Using key = Registry.CurrentUser.CreateSubKey(REG_KEY_PATH & ApplicationName)
                key.SetValue("TransportType", mTypeBox.SelectedItem.ToString())
                key.SetValue("TransportPort", lPort)
                key.SetValue("TransportBaud", mBaudBox.Text)
            End Using
            DialogResult = DialogResult.OK
        End Sub

        Public ReadOnly Property Port As String Implements ITransport.Port
            Get
                Return mPort
            End Get
        End Property

        Public ReadOnly Property Trans As String Implements ITransport.Trans
            Get
                Return mTrans
            End Get
        End Property

        Public ReadOnly Property Type As TransportTypes Implements ITransport.Type
            Get
                Return mType
            End Get
        End Property

        Public ReadOnly Property BaudRate As UInt32 Implements ITransport.BaudRate
            Get
                Return mBaudRate
            End Get
        End Property

    End Class

End Namespace
