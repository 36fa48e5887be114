Option Explicit On
Option Strict On
Option Infer Off

Public Class Log

  ''' <summary>
  ''' Resolves the path in place (ByRef), so callers then write to the resolved path. A path not
  ''' starting with a drive such as C:\ counts as relative and is prefixed with the application's
  ''' physical path, so logs\app.txt becomes the app root followed by logs\app.txt.
  ''' </summary>
  Private Shared Sub CreateFolderIfNotExist(ByRef logFilePath As String)
    If Not String.IsNullOrEmpty(logFilePath) Then    ' log path is not empty
      If logFilePath.Length > 2 And Not logFilePath.Substring(1).StartsWith(":\") Then ' subdir inside the app directory;adding current folder on path
        With System.Web.HttpContext.Current.Request
          logFilePath = .PhysicalApplicationPath & logFilePath
        End With
      End If
    End If

    If Not String.IsNullOrEmpty(logFilePath) Then   ' create dir if not exist
      ' The folder is everything before the last backslash. A path with no backslash makes
      ' Substring throw, and the public callers swallow that error.
      Dim s As String = logFilePath.Substring(0, logFilePath.LastIndexOf("\"))
      Dim di As New System.IO.DirectoryInfo(s)
      If Not di.Exists Then
        di.Create()
      End If
    End If
  End Sub

  Private Shared Sub WriteInFile(ByVal logFilePath As String, ByVal content As String)
    ' True appends to an existing file and creates the file if it is missing.
    Using sw As New System.IO.StreamWriter(logFilePath, True)
      sw.WriteLine(content)
    End Using
  End Sub

  ''' <summary>
  ''' Writes the timestamp, a tab, the name, a tab and the value. AppendLine plus WriteLine leave an
  ''' empty line after each entry. Every failure is swallowed, so logging never throws to the
  ''' caller.
  ''' </summary>
  Public Shared Sub WriteLine(ByVal logFilePath As String, ByVal name As String, ByVal value As String)
    Try
      CreateFolderIfNotExist(logFilePath)

      Dim content As New System.Text.StringBuilder
      content.AppendFormat("{0}{1}", Format(Now, "yyyy-MM-dd HH:mm:ss"), vbTab)
      content.AppendFormat("{0}{1}", name, vbTab)
      content.AppendLine(value)

      WriteInFile(logFilePath, content.ToString)

    Catch ex As Exception
      ' do nothing
    End Try
  End Sub

  Public Shared Sub WriteLogFile(ByVal logFilePath As String, ByVal content As String)
    Try
      CreateFolderIfNotExist(logFilePath)

      WriteInFile(logFilePath, content)

    Catch ex As Exception
      ' do nothing
    End Try
  End Sub

  Public Shared Sub WriteLogFile(ByVal logFilePath As String, ByVal exep As Exception)
    Try
      CreateFolderIfNotExist(logFilePath)

      Dim content As New System.Text.StringBuilder
      ' Writes one line per exception down the InnerException chain, outermost first. Each
      ' timestamp is directly followed by the message with no separator.
      Do Until exep Is Nothing
        content.Append(String.Format("{0}", Format(Now, "yyyy-MM-dd HH:mm:ss")))
        content.AppendLine(String.Format("{0}", exep.Message))
        exep = exep.InnerException
      Loop

      WriteInFile(logFilePath, content.ToString)

    Catch ex As Exception
      ' do nothing
    End Try
  End Sub

End Class '  /class
