<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TestParameterEditor
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.LabelText = New System.Windows.Forms.Label()
        Me.TextBoxValue = New System.Windows.Forms.TextBox()
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ComboBoxValue = New System.Windows.Forms.ComboBox()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelText
        '
        Me.LabelText.Location = New System.Drawing.Point(3, 3)
        Me.LabelText.Name = "LabelText"
        Me.LabelText.Size = New System.Drawing.Size(112, 27)
        Me.LabelText.TabIndex = 11
        '
        'TextBoxValue
        '
        Me.TextBoxValue.Location = New System.Drawing.Point(115, 0)
        Me.TextBoxValue.Name = "TextBoxValue"
        Me.TextBoxValue.Size = New System.Drawing.Size(104, 20)
        Me.TextBoxValue.TabIndex = 10
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'ComboBoxValue
        '
        Me.ComboBoxValue.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxValue.FormattingEnabled = True
        Me.ComboBoxValue.Location = New System.Drawing.Point(115, 9)
        Me.ComboBoxValue.Name = "ComboBoxValue"
        Me.ComboBoxValue.Size = New System.Drawing.Size(106, 21)
        Me.ComboBoxValue.TabIndex = 14
        '
        'TestParameterEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.ComboBoxValue)
        Me.Controls.Add(Me.LabelText)
        Me.Controls.Add(Me.TextBoxValue)
        Me.Name = "TestParameterEditor"
        Me.Size = New System.Drawing.Size(221, 30)
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents LabelText As System.Windows.Forms.Label
    Private WithEvents TextBoxValue As System.Windows.Forms.TextBox
    Private WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
    Friend WithEvents ComboBoxValue As System.Windows.Forms.ComboBox
End Class
