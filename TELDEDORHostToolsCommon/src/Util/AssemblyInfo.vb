Imports System.Reflection

Namespace TELDEDOR.HostTools.Common.Util

    ''' <summary>
    ''' Details of the program that is running, read from the entry assembly's attributes (the
    ''' library itself when there is no entry assembly, as under some test runners).
    ''' </summary>
    Public NotInheritable Class AssemblyInfo

        Private Sub New()
        End Sub

        Private Shared Function Program() As Assembly
            Return If(Assembly.GetEntryAssembly(), GetType(AssemblyInfo).Assembly)
        End Function

        Private Shared Function Attribute(Of T As System.Attribute)() As T
            Return CType(Program().GetCustomAttributes(GetType(T), False).FirstOrDefault(), T)
        End Function

        ''' <summary>The title attribute, or the assembly name when it has none.</summary>
        Public Shared Function Title() As String
            Dim a = Attribute(Of AssemblyTitleAttribute)()
            Return If(a Is Nothing OrElse a.Title = "", Name(), a.Title)
        End Function

        Public Shared Function Company() As String
            Dim a = Attribute(Of AssemblyCompanyAttribute)()
            Return If(a Is Nothing, "", a.Company)
        End Function

        Public Shared Function Name() As String
            Return Program().GetName().Name
        End Function

        Public Shared Function Product() As String
            Dim a = Attribute(Of AssemblyProductAttribute)()
            Return If(a Is Nothing, Name(), a.Product)
        End Function

        Public Shared Function Copyright() As String
            Dim a = Attribute(Of AssemblyCopyrightAttribute)()
            Return If(a Is Nothing, "", a.Copyright)
        End Function

        Public Shared Function Description() As String
            Dim a = Attribute(Of AssemblyDescriptionAttribute)()
            Return If(a Is Nothing, "", a.Description)
        End Function

        Public Shared Function Version() As String
            Return Program().GetName().Version.ToString()
        End Function

    End Class

End Namespace
