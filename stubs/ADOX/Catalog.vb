' Stand-in for ADOX (Microsoft ADO Extensions, a COM library), which cannot be had here.
' Catalog.Create checks the Jet connection string and creates the file at its Data Source, as Jet
' would, but writes no Jet database into it: the Jet engine itself is absent on this machine.
Imports System.Data.Common
Imports System.IO

Namespace ADOX

    Public Class Catalog

        Public Function Create(connectString As String) As Object
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectString
            If Not CStr(builder("Provider")).StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Provider cannot be found: " & CStr(builder("Provider")))
            End If
            Dim path As String = CStr(builder("Data Source"))
            If File.Exists(path) Then Throw New IOException("Database already exists.")
            File.Create(path).Dispose()
            Return Nothing
        End Function
    End Class
End Namespace
