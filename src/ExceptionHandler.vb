Imports System.Text
''' <summary>
''' Renders an exception and its chain of inner exceptions as an HTML fragment. WriteExceptionBody
''' creates the StringBuilder and hands it to BuildExceptionBody, which writes a bold heading, the
''' red message and the stack trace for each exception, then recurses on InnerException with the
''' root flag off. Only the root block starts with the current time.
''' </summary>
Public Class ExceptionHandler
    Public Shared Function WriteExceptionBody(ex As Exception, replaceNewLinesToBR As Boolean) As String
        Dim sb As New StringBuilder()

        BuildExceptionBody(sb, ex, True)

        ' Newlines become <br> only here, after the whole chain has been appended.
        If replaceNewLinesToBR Then
            Return Replace(sb.ToString, Environment.NewLine, "<br>")
        Else
            Return sb.ToString()
        End If
    End Function
    Private Shared Sub BuildExceptionBody(sb As StringBuilder, ex As Exception, isRootException As Boolean)
        If isRootException Then
            sb.Append(Now.ToString())
            sb.AppendLine()
            sb.AppendLine()
            sb.Append("<b>Exception:</b>")
        Else
            sb.AppendLine()
            sb.AppendLine()
            sb.Append("<b>Inner exception:</b>")
        End If

        sb.AppendLine()
        sb.AppendFormat("<span style='color:red'>{0}</span>", ex.Message)
        sb.AppendLine()
        sb.AppendLine()
        sb.Append("<b>Stack trace:</b>")
        sb.AppendLine()
        sb.Append(ex.StackTrace)

        If ex.InnerException IsNot Nothing Then
            BuildExceptionBody(sb, ex.InnerException, False)
        End If
    End Sub
End Class
