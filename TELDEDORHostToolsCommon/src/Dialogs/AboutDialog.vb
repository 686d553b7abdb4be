Imports TELDEDOR.HostTools.Common.Util

Namespace TELDEDOR.HostTools.Common.Dialogs

    ''' <summary>About box of the running tool: title, version, company, copyright and description.</summary>
    Public Class AboutDialog
        Inherits Form

        ''' <summary>
        ''' Builds the whole dialog in code. The caption and the info text are read from
        ''' AssemblyInfo once, here in the constructor, and are not refreshed while the dialog is
        ''' open.
        ''' </summary>
        Public Sub New()
            Text = "About " & AssemblyInfo.Title()
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            ' No automatic scaling, so the fixed pixel positions and sizes below stay the same
            ' whatever the system font or DPI.
            AutoScaleMode = AutoScaleMode.None
            ClientSize = New Size(340, 170)
            Dim info As New Label With {.Location = New Point(12, 12), .Size = New Size(316, 110), .Name = "LabelInfo",
                .Text = String.Join(Environment.NewLine, AssemblyInfo.Product(), "Version " & AssemblyInfo.Version(),
                    AssemblyInfo.Company(), AssemblyInfo.Copyright(), "", AssemblyInfo.Description())}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(253, 135), .Size = New Size(75, 23)}
            Controls.AddRange(New Control() {info, ok})
            ' OK is both the accept and the cancel button, so Enter and Escape each close the
            ' dialog with DialogResult.OK.
            AcceptButton = ok
            CancelButton = ok
        End Sub

    End Class

End Namespace
