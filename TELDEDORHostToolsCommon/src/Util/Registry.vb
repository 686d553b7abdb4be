Namespace TELDEDOR.HostTools.Common.Util

    ''' <summary>
    ''' The program's remembered settings: string values under HKCU\Software\[Company\]Product of
    ''' the running program (file-backed under Mono).
    ''' </summary>
    Public Class Registry

        Private ReadOnly mKeyPath As String

        Public Sub New()
            Dim company = AssemblyInfo.Company()
            mKeyPath = "Software\" & If(String.IsNullOrEmpty(company), "", company & "\") & AssemblyInfo.Product()
        End Sub

        ''' <summary>The stored value, or Nothing when there is none.</summary>
        Public Function GetRegistry(aName As String) As String
            Return GetRegistry(aName, Nothing)
        End Function

        ''' <summary>The stored value, or aDefault when there is none.</summary>
        Public Function GetRegistry(aName As String, aDefault As String) As String
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(mKeyPath)
                If key Is Nothing Then Return aDefault
                Dim value = key.GetValue(aName)
                Return If(value Is Nothing, aDefault, value.ToString())
            End Using
        End Function

        ''' <summary>Stores the value; throws when the key can't be written.</summary>
        Public Sub SetRegistry(aName As String, aValue As String)
            Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(mKeyPath)
                key.SetValue(aName, If(aValue, ""))
            End Using
        End Sub

    End Class

End Namespace
