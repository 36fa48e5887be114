' Stand-in for an SMTP server: it accepts every message on 127.0.0.1 and keeps what arrived (the
' envelope sender, the recipients and the raw message), so that a caller can read it back. It
' speaks the plain SMTP dialogue (EHLO, MAIL, RCPT, DATA, QUIT); no TLS, no AUTH.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class SmtpSink
    Public Class Message
        Public Property Sender As String
        Public ReadOnly Property Recipients As New List(Of String)
        Public Property Data As String
    End Class

    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Property Messages As New List(Of Message)

    ''' <summary>Starts listening and returns the port.</summary>
    Public Function Start() As Integer
        Return StandInServer.Listen(_listener, AddressOf Serve)
    End Function

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim reader As New StreamReader(client.GetStream(), Encoding.UTF8)
            Dim writer As New StreamWriter(client.GetStream(), New UTF8Encoding(False)) With {.NewLine = vbCrLf, .AutoFlush = True}
            writer.WriteLine("220 localhost stand-in SMTP sink")
            Dim current As New Message()
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                Select Case verb
                    ' Only EHLO is greeted, so HELO, RSET and NOOP reach the 502 branch, whereas
                    ' an SMTP server accepts them.
                    Case "EHLO" : writer.WriteLine("250 localhost")
                    Case "MAIL"
                        current = New Message With {.Sender = Address(line)}
                        writer.WriteLine("250 OK")
                    ' Command order is not checked, so RCPT or DATA before any MAIL is accepted
                    ' and fills the initial Message, whereas an SMTP server answers 503.
                    Case "RCPT"
                        current.Recipients.Add(Address(line))
                        writer.WriteLine("250 OK")
                    Case "DATA"
                        writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim data As New StringBuilder()
                        Do
                            Dim dataLine As String = reader.ReadLine()
                            If dataLine Is Nothing OrElse dataLine = "." Then Exit Do
                            data.Append(If(dataLine.StartsWith(".."), dataLine.Substring(1), dataLine)).Append(vbCrLf)
                        Loop
                        current.Data = data.ToString()
                        SyncLock Messages
                            Messages.Add(current)
                        End SyncLock
                        writer.WriteLine("250 OK: queued")
                    Case "QUIT"
                        writer.WriteLine("221 Bye")
                        Exit Do
                    Case Else : writer.WriteLine("502 Command not implemented")
                End Select
            Loop
        End Using
    End Sub

    Private Shared Function Address(line As String) As String
        Dim start As Integer = line.IndexOf("<"c)
        Return line.Substring(start + 1, line.IndexOf(">"c) - start - 1)
    End Function
End Class
