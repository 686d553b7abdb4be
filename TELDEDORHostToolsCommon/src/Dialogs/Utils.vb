Namespace TELDEDOR.HostTools.Common.Dialogs

    ''' <summary>Text helpers shared by the tools' dialogs.</summary>
    Public NotInheritable Class Utils

        Private Sub New()
        End Sub

        ''' <summary>Shortens a path so it fits the control's width in the control's font.</summary>
        Public Shared Function FitPathToControl(aControl As Control, aPath As String) As String
            Return FitPathToSpace(aControl.ClientSize.Width, aControl.Font, aPath)
        End Function

        ''' <summary>
        ''' Shortens a path to fit aWidth pixels in aFont: leading folders after the root give way to
        ''' "...", the file name stays. A path that fits is returned unchanged.
        ''' </summary>
        Public Shared Function FitPathToSpace(aWidth As Integer, aFont As Font, aPath As String) As String
            If String.IsNullOrEmpty(aPath) OrElse TextRenderer.MeasureText(aPath, aFont).Width <= aWidth Then Return aPath
            Dim sep = If(aPath.Contains("\"), "\"c, IO.Path.DirectorySeparatorChar)
            Dim parts = aPath.Split(sep)
            Dim root = parts(0) & sep & "..."
            Dim fitted = aPath
            For first = 2 To parts.Length - 1
                fitted = root & sep & String.Join(sep, parts, first, parts.Length - first)
                If TextRenderer.MeasureText(fitted, aFont).Width <= aWidth Then Exit For
            Next
            Return fitted
        End Function

    End Class

End Namespace
