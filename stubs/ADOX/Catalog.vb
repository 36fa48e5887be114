' Stand-in for ADOX (Microsoft ADO Extensions, a COM library), which cannot be had here.
' Catalog.Create creates the file at the Data Source of the Jet connection string, as Jet would, but
' writes no Jet database into it: the Jet engine itself is absent on this machine.
Imports System.Data.Common
Imports System.IO

Namespace ADOX

    Public Class Catalog

        Public Function Create(connectString As String) As Object
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectString
            File.Create(CStr(builder("Data Source"))).Dispose()
            Return Nothing
        End Function
    End Class
End Namespace
