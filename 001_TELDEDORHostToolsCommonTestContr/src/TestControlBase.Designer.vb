Option Explicit On
Option Strict On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TestControlBase
    Inherits System.Windows.Forms.UserControl

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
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
        Me.ListBoxTests = New System.Windows.Forms.ListBox()
        Me.GroupBoxTestResults = New System.Windows.Forms.GroupBox()
        Me.Option2 = New System.Windows.Forms.RadioButton()
        Me.Option1 = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ButtonBrowse = New System.Windows.Forms.Button()
        Me.TextBoxFilename = New System.Windows.Forms.TextBox()
        Me.SaveCheckBox = New System.Windows.Forms.CheckBox()
        Me.MessageWindowStandard = New System.Windows.Forms.TextBox()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.GroupBoxTestArgs = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanelParams = New System.Windows.Forms.TableLayoutPanel()
        Me.GroupBoxTestCmds = New System.Windows.Forms.GroupBox()
        Me.ButtonExecute = New System.Windows.Forms.Button()
        Me.MessageWindowOther = New System.Windows.Forms.TextBox()
        Me.ButtonUser1 = New System.Windows.Forms.Button()
        Me.ButtonUser2 = New System.Windows.Forms.Button()
        Me.ButtonClose = New System.Windows.Forms.Button()
        Me.ButtonHelp = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ContextMenuStripTextBoxFilename = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupBoxTestResults.SuspendLayout()
        Me.GroupBoxTestArgs.SuspendLayout()
        Me.GroupBoxTestCmds.SuspendLayout()
        Me.ContextMenuStripTextBoxFilename.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListBoxTests
        '
        Me.ListBoxTests.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ListBoxTests.Location = New System.Drawing.Point(8, 16)
        Me.ListBoxTests.Name = "ListBoxTests"
        Me.ListBoxTests.Size = New System.Drawing.Size(152, 186)
        Me.ListBoxTests.TabIndex = 0
        '
        'GroupBoxTestResults
        '
        Me.GroupBoxTestResults.Controls.Add(Me.Option2)
        Me.GroupBoxTestResults.Controls.Add(Me.Option1)
        Me.GroupBoxTestResults.Controls.Add(Me.Label1)
        Me.GroupBoxTestResults.Controls.Add(Me.ButtonBrowse)
        Me.GroupBoxTestResults.Controls.Add(Me.TextBoxFilename)
        Me.GroupBoxTestResults.Controls.Add(Me.SaveCheckBox)
        Me.GroupBoxTestResults.Location = New System.Drawing.Point(6, 231)
        Me.GroupBoxTestResults.Name = "GroupBoxTestResults"
        Me.GroupBoxTestResults.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.GroupBoxTestResults.Size = New System.Drawing.Size(518, 80)
        Me.GroupBoxTestResults.TabIndex = 22
        Me.GroupBoxTestResults.TabStop = False
        Me.GroupBoxTestResults.Text = "Test Results"
        '
        'Option2
        '
        Me.Option2.Location = New System.Drawing.Point(436, 16)
        Me.Option2.Name = "Option2"
        Me.Option2.Size = New System.Drawing.Size(64, 32)
        Me.Option2.TabIndex = 7
        Me.Option2.Text = "Option2"
        '
        'Option1
        '
        Me.Option1.Checked = True
        Me.Option1.Location = New System.Drawing.Point(348, 16)
        Me.Option1.Name = "Option1"
        Me.Option1.Size = New System.Drawing.Size(72, 32)
        Me.Option1.TabIndex = 6
        Me.Option1.TabStop = True
        Me.Option1.Text = "Option1"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(284, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 16)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Display :"
        '
        'ButtonBrowse
        '
        Me.ButtonBrowse.Location = New System.Drawing.Point(118, 16)
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.ButtonBrowse.Size = New System.Drawing.Size(88, 24)
        Me.ButtonBrowse.TabIndex = 2
        Me.ButtonBrowse.Text = "Browse for file"
        '
        'TextBoxFilename
        '
        Me.TextBoxFilename.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.TextBoxFilename.Location = New System.Drawing.Point(14, 48)
        Me.TextBoxFilename.Name = "TextBoxFilename"
        Me.TextBoxFilename.Size = New System.Drawing.Size(486, 20)
        Me.TextBoxFilename.TabIndex = 0
        Me.TextBoxFilename.Text = ".\logfile.txt"
        '
        'SaveCheckBox
        '
        Me.SaveCheckBox.Location = New System.Drawing.Point(14, 16)
        Me.SaveCheckBox.Name = "SaveCheckBox"
        Me.SaveCheckBox.Size = New System.Drawing.Size(104, 24)
        Me.SaveCheckBox.TabIndex = 10
        Me.SaveCheckBox.Text = "Save to file"
        '
        'MessageWindowStandard
        '
        Me.MessageWindowStandard.BackColor = System.Drawing.SystemColors.Window
        Me.MessageWindowStandard.Font = New System.Drawing.Font("Courier New", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MessageWindowStandard.Location = New System.Drawing.Point(6, 317)
        Me.MessageWindowStandard.Multiline = True
        Me.MessageWindowStandard.Name = "MessageWindowStandard"
        Me.MessageWindowStandard.ReadOnly = True
        Me.MessageWindowStandard.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.MessageWindowStandard.Size = New System.Drawing.Size(518, 234)
        Me.MessageWindowStandard.TabIndex = 23
        Me.MessageWindowStandard.Text = "MessageWindow1"
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Filter = "Text Files (*.txt)|*.txt"
        '
        'GroupBoxTestArgs
        '
        Me.GroupBoxTestArgs.Controls.Add(Me.TableLayoutPanelParams)
        Me.GroupBoxTestArgs.Location = New System.Drawing.Point(179, 9)
        Me.GroupBoxTestArgs.Name = "GroupBoxTestArgs"
        Me.GroupBoxTestArgs.Size = New System.Drawing.Size(262, 214)
        Me.GroupBoxTestArgs.TabIndex = 21
        Me.GroupBoxTestArgs.TabStop = False
        Me.GroupBoxTestArgs.Text = "Test Arguments"
        '
        'TableLayoutPanelParams
        '
        Me.TableLayoutPanelParams.AutoScroll = True
        Me.TableLayoutPanelParams.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanelParams.ColumnCount = 1
        Me.TableLayoutPanelParams.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanelParams.Location = New System.Drawing.Point(6, 16)
        Me.TableLayoutPanelParams.MaximumSize = New System.Drawing.Size(250, 186)
        Me.TableLayoutPanelParams.MinimumSize = New System.Drawing.Size(250, 186)
        Me.TableLayoutPanelParams.Name = "TableLayoutPanelParams"
        Me.TableLayoutPanelParams.RowCount = 1
        Me.TableLayoutPanelParams.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelParams.Size = New System.Drawing.Size(250, 186)
        Me.TableLayoutPanelParams.TabIndex = 30
        '
        'GroupBoxTestCmds
        '
        Me.GroupBoxTestCmds.Controls.Add(Me.ListBoxTests)
        Me.GroupBoxTestCmds.Location = New System.Drawing.Point(6, 9)
        Me.GroupBoxTestCmds.Name = "GroupBoxTestCmds"
        Me.GroupBoxTestCmds.Size = New System.Drawing.Size(166, 214)
        Me.GroupBoxTestCmds.TabIndex = 20
        Me.GroupBoxTestCmds.TabStop = False
        Me.GroupBoxTestCmds.Text = "Test Commands"
        '
        'ButtonExecute
        '
        Me.ButtonExecute.Location = New System.Drawing.Point(447, 109)
        Me.ButtonExecute.Name = "ButtonExecute"
        Me.ButtonExecute.Size = New System.Drawing.Size(75, 23)
        Me.ButtonExecute.TabIndex = 24
        Me.ButtonExecute.Text = "Execute"
        '
        'MessageWindowOther
        '
        Me.MessageWindowOther.BackColor = System.Drawing.SystemColors.Window
        Me.MessageWindowOther.Font = New System.Drawing.Font("Courier New", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MessageWindowOther.Location = New System.Drawing.Point(6, 317)
        Me.MessageWindowOther.Multiline = True
        Me.MessageWindowOther.Name = "MessageWindowOther"
        Me.MessageWindowOther.ReadOnly = True
        Me.MessageWindowOther.Size = New System.Drawing.Size(518, 234)
        Me.MessageWindowOther.TabIndex = 27
        Me.MessageWindowOther.Text = "MessageWindow2"
        Me.MessageWindowOther.WordWrap = False
        '
        'ButtonUser1
        '
        Me.ButtonUser1.Location = New System.Drawing.Point(447, 148)
        Me.ButtonUser1.Name = "ButtonUser1"
        Me.ButtonUser1.Size = New System.Drawing.Size(75, 23)
        Me.ButtonUser1.TabIndex = 25
        Me.ButtonUser1.Text = "User 1"
        '
        'ButtonUser2
        '
        Me.ButtonUser2.Location = New System.Drawing.Point(447, 187)
        Me.ButtonUser2.Name = "ButtonUser2"
        Me.ButtonUser2.Size = New System.Drawing.Size(75, 23)
        Me.ButtonUser2.TabIndex = 26
        Me.ButtonUser2.Text = "User 2"
        '
        'ButtonClose
        '
        Me.ButtonClose.Location = New System.Drawing.Point(447, 32)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(75, 23)
        Me.ButtonClose.TabIndex = 28
        Me.ButtonClose.Text = "Close"
        '
        'ButtonHelp
        '
        Me.ButtonHelp.Location = New System.Drawing.Point(447, 70)
        Me.ButtonHelp.Name = "ButtonHelp"
        Me.ButtonHelp.Size = New System.Drawing.Size(75, 23)
        Me.ButtonHelp.TabIndex = 29
        Me.ButtonHelp.Text = "Help"
        '
        'ContextMenuStripTextBoxFilename
        '
        Me.ContextMenuStripTextBoxFilename.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyToolStripMenuItem})
        Me.ContextMenuStripTextBoxFilename.Name = "ContextMenuStrip1"
        Me.ContextMenuStripTextBoxFilename.Size = New System.Drawing.Size(150, 26)
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(149, 22)
        Me.CopyToolStripMenuItem.Text = "Copy full path"
        '
        'TestControlBase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.ButtonHelp)
        Me.Controls.Add(Me.ButtonClose)
        Me.Controls.Add(Me.GroupBoxTestResults)
        Me.Controls.Add(Me.MessageWindowStandard)
        Me.Controls.Add(Me.GroupBoxTestArgs)
        Me.Controls.Add(Me.GroupBoxTestCmds)
        Me.Controls.Add(Me.ButtonExecute)
        Me.Controls.Add(Me.MessageWindowOther)
        Me.Controls.Add(Me.ButtonUser1)
        Me.Controls.Add(Me.ButtonUser2)
        Me.MaximumSize = New System.Drawing.Size(530, 558)
        Me.MinimumSize = New System.Drawing.Size(530, 558)
        Me.Name = "TestControlBase"
        Me.Size = New System.Drawing.Size(530, 558)
        Me.GroupBoxTestResults.ResumeLayout(False)
        Me.GroupBoxTestResults.PerformLayout()
        Me.GroupBoxTestArgs.ResumeLayout(False)
        Me.GroupBoxTestCmds.ResumeLayout(False)
        Me.ContextMenuStripTextBoxFilename.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private WithEvents GroupBoxTestCmds As System.Windows.Forms.GroupBox
    Private WithEvents GroupBoxTestArgs As System.Windows.Forms.GroupBox
    Private WithEvents GroupBoxTestResults As System.Windows.Forms.GroupBox
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents ButtonBrowse As System.Windows.Forms.Button
    Private WithEvents TextBoxFilename As System.Windows.Forms.TextBox
    Private WithEvents SaveCheckBox As System.Windows.Forms.CheckBox
    Private WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog

    Protected WithEvents ListBoxTests As System.Windows.Forms.ListBox
    Protected WithEvents MessageWindowStandard As System.Windows.Forms.TextBox
    Protected WithEvents MessageWindowOther As System.Windows.Forms.TextBox
    Protected WithEvents ButtonUser1 As System.Windows.Forms.Button
    Protected WithEvents ButtonUser2 As System.Windows.Forms.Button
    Protected WithEvents Option1 As System.Windows.Forms.RadioButton
    Protected WithEvents Option2 As System.Windows.Forms.RadioButton
    Protected WithEvents ButtonExecute As System.Windows.Forms.Button
    Protected WithEvents ButtonClose As System.Windows.Forms.Button
    Protected WithEvents ButtonHelp As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ContextMenuStripTextBoxFilename As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Protected WithEvents TableLayoutPanelParams As System.Windows.Forms.TableLayoutPanel

End Class 'TestControlBase
