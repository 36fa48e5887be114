Option Explicit On
Option Strict On
Option Infer Off

Imports System.Net.Mail
Imports System.IO


Public Class EMail

  ''' <summary>
  ''' Holds one recipient for SendMail. ReceiverType decides whether the address goes to the To, CC
  ''' or BCC list.
  ''' </summary>
  Public Class EmailReceiver
    Public ReceiverType As EmailReceiverType
    Public Email As String
    Public Name As String
    ''' <summary>
    ''' Uses the address itself as the display name.
    ''' </summary>
    Public Sub New(ByVal _receiverType As EmailReceiverType, ByVal _email As String)
      ReceiverType = _receiverType
      Email = _email
      Name = _email
    End Sub
    Public Sub New(ByVal _receiverType As EmailReceiverType, ByVal _email As String, ByVal _name As String)
      ReceiverType = _receiverType
      Email = _email
      Name = _name
      ' VB compares Nothing as equal to "", so both a missing name and an empty name fall back to
      ' the address.
      If Name = "" Then Name = Email
    End Sub
    ''' <summary>
    ''' Here the name comes before the email, unlike the other constructors. The type is matched by
    ''' enum name ignoring case, so "cc" or "Bcc" select CC and BCC. An unmatched string leaves the
    ''' field at its default value, To (0).
    ''' </summary>
    Public Sub New(ByVal _receiverTypeString As String, ByVal _name As String, ByVal _email As String)
      For Each t As EmailReceiverType In [Enum].GetValues(GetType(EmailReceiverType))
        ' A Nothing type string makes ToLower throw, and the catch then sets To.
        Try
          If [Enum].GetName(GetType(EmailReceiverType), t).ToLower = _receiverTypeString.ToLower Then
            ReceiverType = t
          End If
        Catch ex As Exception
          ReceiverType = EmailReceiverType.To
        End Try
      Next
      ' Unlike the second constructor, an empty name is kept and not replaced by the address.
      Name = _name
      Email = _email
    End Sub
  End Class '  /class

  ''' <summary>
  ''' SendMail builds each mail attachment from FileName and Bytes.
  ''' </summary>
  Public Class EmailAttachment
    Public FileName As String
    Public FileSize As Int32
    Public Bytes As Byte()
    Public Sub New(ByVal _fileName As String, ByVal _fileSize As Int32, ByVal _bytes As Byte())
      FileName = _fileName
      FileSize = _fileSize
      Bytes = _bytes
    End Sub
  End Class

  ''' <summary>
  ''' Returns True only when SmtpClient.Send completes, and any send error returns False with its
  ''' message in exceptionMessage. If MailAddress rejects a receiver's address, that receiver is
  ''' skipped and its message also goes to exceptionMessage, but sending still goes ahead. So True
  ''' can come back with exceptionMessage set, and with several bad receivers the last message wins.
  ''' </summary>
  Public Shared Function SendMail(ByVal smtp As Structures.SMTP,
                                  ByVal Receivers As List(Of EmailReceiver),
                                  ByVal Subject As String,
                                  ByVal Body As String,
                                  ByVal Attachments As List(Of EmailAttachment),
                                  ByRef exceptionMessage As String) As Boolean

    Dim smtpClient As New SmtpClient
    With smtpClient
      .Host = smtp.Host
      ' Port 0 means unset and falls back to 25, the standard SMTP port.
      .Port = If((smtp.Port = 0), 25, smtp.Port)
      .EnableSsl = smtp.EnableSSL
      .UseDefaultCredentials = False
      .DeliveryMethod = SmtpDeliveryMethod.Network
      .Credentials = New Net.NetworkCredential(smtp.Username, smtp.Password)
    End With
    Dim msg As New MailMessage
    With msg
      .From = New MailAddress(smtp.EMail, smtp.Name)
      .SubjectEncoding = Text.Encoding.UTF8
      .BodyEncoding = Text.Encoding.UTF8
      .Priority = MailPriority.Normal
      ' The body is sent as HTML, UTF-8 encoded like the subject.
      .IsBodyHtml = True
      .Subject = Subject
      .Body = Body
      'Receivers
      For Each r As EmailReceiver In Receivers
        ' A ReceiverType value outside the three enum members matches no branch, and that receiver
        ' is dropped.
        If r.ReceiverType = EmailReceiverType.To Then
          Try
            .To.Add(New MailAddress(r.Email, r.Name))
          Catch ex As Exception
            exceptionMessage = ex.Message
          End Try
        ElseIf r.ReceiverType = EmailReceiverType.CC Then
          Try
            .CC.Add(New MailAddress(r.Email, r.Name))
          Catch ex As Exception
            exceptionMessage = ex.Message
          End Try
        ElseIf r.ReceiverType = EmailReceiverType.BCC Then
          Try
            .Bcc.Add(New MailAddress(r.Email, r.Name))
          Catch ex As Exception
            exceptionMessage = ex.Message
          End Try
        End If
      Next
      'Attachments
      If Attachments IsNot Nothing Then
        For Each fa As EmailAttachment In Attachments
          .Attachments.Add(New Net.Mail.Attachment(New MemoryStream(fa.Bytes), fa.FileName))
        Next
      End If
    End With '/msg

    Dim rslt As Boolean = False
    Try
      smtpClient.Send(msg)
      rslt = True
    Catch ex As Exception
      exceptionMessage = ex.Message
    End Try
    Return rslt
  End Function
  Public Enum EmailReceiverType
    [To] = 0
    [CC] = 1
    [BCC] = 2
  End Enum

End Class '  /class
