Namespace TELDEDOR.HostTools.Common.Controls

    ''' <summary>
    ''' An up-down number box whose step is a whole number and whose width fits FieldWidth digits.
    ''' </summary>
    Public Class NumberUpDown
        Inherits NumericUpDown

        Private mFieldWidth As Integer = 5

        ''' <summary>The step of the arrows and arrow keys.</summary>
        Public Shadows Property Increment As ULong
            Get
                Return CULng(MyBase.Increment)
            End Get
            Set(value As ULong)
                MyBase.Increment = value
            End Set
        End Property

        ''' <summary>The number of digits the box is wide enough to show.</summary>
        Public Property FieldWidth As Integer
            Get
                Return mFieldWidth
            End Get
            Set(value As Integer)
                mFieldWidth = value
                Width = TextRenderer.MeasureText(New String("0"c, Math.Max(1, value)), Font).Width + 24
            End Set
        End Property

    End Class

End Namespace
