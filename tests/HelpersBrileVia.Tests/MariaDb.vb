Imports System.IO

''' <summary>
''' A private MariaDB server for the SQL2 tests: its own data folder under the temp path, on a free
''' loopback port, without grant tables; a database "hbv" is created. Killed at the end.
''' </summary>
Public Class MariaDb
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly _server As Process

    Public Sub New()
        Dim root As String = Path.Combine(Path.GetTempPath(), "hbv_mariadb_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        WebHost.RunTool("mariadb-install-db", String.Format("--no-defaults --datadir={0}/data --user=root --skip-test-db --auth-root-authentication-method=normal", root))
        Port = WebHost.FreePort()
        _server = Process.Start(New ProcessStartInfo("mariadbd", String.Format(
            "--no-defaults --datadir={0}/data --user=root --port={1} --bind-address=127.0.0.1 --socket={0}/mariadb.sock --pid-file={0}/mariadb.pid --skip-grant-tables --log-error={0}/error.log", root, Port)) With {.UseShellExecute = False})
        Dim deadline As Date = Now.AddSeconds(60)
        Do
            Threading.Thread.Sleep(500)
            Try
                WebHost.RunTool("mariadb", String.Format("--no-defaults -h127.0.0.1 -P{0} -uroot -e ""CREATE DATABASE IF NOT EXISTS hbv""", Port))
                Exit Do
            Catch ex As Exception When Now < deadline
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _server.Kill()
        Catch
        End Try
    End Sub
End Class
