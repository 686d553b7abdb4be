Namespace TELDEDOR.HostTools.Common.Controls

    ''' <summary>
    ''' An error box that names what failed (the context) and lists the error's lines, one a line.
    ''' </summary>
    Public Class MultilineErrorMessage
        Inherits Form

        Private ReadOnly mContext As New Label()
        Private ReadOnly mLines As New TextBox()
        Private ReadOnly mOk As New Button()

        Public Sub New()
            Text = "Error"
            ClientSize = New Size(460, 220)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            mContext.SetBounds(12, 12, 436, 34)
            mLines.SetBounds(12, 50, 436, 124)
            mLines.Multiline = True
            mLines.ReadOnly = True
            mLines.ScrollBars = ScrollBars.Vertical
            mOk.SetBounds(373, 184, 75, 25)
            mOk.Text = "OK"
            mOk.DialogResult = DialogResult.OK
            AcceptButton = mOk
            CancelButton = mOk
            Controls.AddRange(New Control() {mContext, mLines, mOk})
        End Sub

        ''' <summary>Shows the context and the lines in a modal box.</summary>
        Public Overloads Sub Show(aContext As String, aLines As String())
            mContext.Text = aContext
            mLines.Text = String.Join(Environment.NewLine, aLines)
            ShowDialog()
        End Sub

    End Class

End Namespace
