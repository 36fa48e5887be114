Imports System.IO
Imports System.Text
Imports System.Security.AccessControl

''' <summary>
''' Handle some input/output string conversion method & related
''' </summary>
Public Class InOut

#Region "Files, texts and bytes reading/writing"


    ''' <summary>
    ''' Read text data from file and close
    ''' </summary>
    ''' <param name="Path">text file path</param>
    ''' <param name="ex">Return exception</param>
    Public Shared Function ReadTextData(Path As String, _
                                        ByRef ex As Exception) As String

        ' A missing file returns an empty string and leaves ex untouched. ex is only ever
        ' assigned on failure, never cleared, so callers must reset it before the call.
        Dim s As String = ""
        Dim f As New IO.FileInfo(Path)
        If f.Exists Then
            Try
                ' StreamReader defaults to UTF-8 here and still honours a byte order mark.
                Dim sr As New IO.StreamReader(Path)
                s = sr.ReadToEnd()
                sr.Close()
                sr.Dispose()
            Catch excpt As Exception
                ex = excpt
            End Try
        End If
        Return s
    End Function


    ''' <summary>
    ''' Write text data (Create if not exists and overwite) - file will be closed 
    ''' </summary>
    ''' <param name="Path">File path</param>
    ''' <param name="Text">Text data to write</param>
    ''' <param name="ex">Returned exception</param>
    Public Shared Sub WriteTextData(Path As String, _
                                    Text As String, _
                                    ByRef ex As Exception)

        ' crea il file qualora non esistesse
        Dim fl As New System.IO.FileInfo(Path)
        ' A failure to create the file is recorded, but writing is still attempted afterwards.
        ' ex then holds the last failure.
        If Not fl.Exists Then
            Try
                Dim tmp As IO.FileStream = fl.Create()
                tmp.Close()
            Catch excpt As Exception
                ex = excpt
            End Try
        End If

        'scrivi testo
        Try
            ' Passing False overwrites any existing content. StreamWriter writes UTF-8 without
            ' a byte order mark by default.
            Dim sr As New System.IO.StreamWriter(Path, False)
            sr.Write(Text)
            sr.Flush()
            sr.Close()
        Catch excpt As Exception
            ex = excpt
        End Try
    End Sub
#End Region

#Region "Conversion"

    ''' <summary>
    ''' Convert Stream to string
    ''' </summary>
    ''' <param name="inStream">stream to convert</param>
    Public Shared Function StreamToString(inStream As Stream) As String

        ' Reads from the stream's current position to its end. The reader is not disposed, so
        ' inStream stays open and remains owned by the caller.
        Dim sr As New StreamReader(inStream, System.Text.Encoding.UTF8)
        Return sr.ReadToEnd()
    End Function

    ''' <summary>
    ''' Convert String, using given encoding, to (New Memory)Stream
    ''' </summary>
    ''' <param name="inStr">Text string to convert</param>
    ''' <param name="enc">Text encoding to use</param>
    Public Shared Function StringToStream(inStr As String, _
                                           enc As System.Text.Encoding) As Stream

        Dim arr() As Byte
        ' The new stream starts at position 0, ready to read.
        arr = enc.GetBytes(inStr)
        Return New MemoryStream(arr)
    End Function

    ''' <summary>
    ''' Convert string, using UTF-8 encoding, into byte array
    ''' </summary>
    ''' <param name="str">String to convert in byte array</param>
    Public Shared Function StringToByteArray(str As String) As Byte()

        ' UTF-8 output has no byte order mark. "A" becomes 1 byte here and 2 bytes with the
        ' Unicode overload.
        Return StringToByteArray(str, System.Text.Encoding.UTF8)
    End Function

    ''' <summary>
    ''' Convert String, using Unicode Encoding, into byte array
    ''' </summary>
    ''' <param name="str">String to convert in byte array</param>
    Public Shared Function StringToByteArray_Unicode(str As String) As Byte()

        Return StringToByteArray(str, System.Text.Encoding.Unicode)
    End Function

    ''' <summary>
    ''' Convert string to byte array with given encoding
    ''' </summary>
    Public Shared Function StringToByteArray(str As String, _
                                              enc As System.Text.Encoding) As Byte()

        Return enc.GetBytes(str)
    End Function


    ''' <summary>
    ''' Convert byte array to string with default encoding
    ''' </summary>
    Public Shared Function ByteArrayToString(ByRef bytes() As Byte) As String
        ' Encoding.Default is the system ANSI code page, so text written with the UTF-8
        ' overloads may not read back identically.
        Return ByteArrayToString(bytes, System.Text.Encoding.Default)
    End Function

    ''' <summary>
    ''' Convert byte array to string with given encoding
    ''' </summary>
    Public Shared Function ByteArrayToString(ByRef bytes() As Byte, _
                                             enc As System.Text.Encoding) As String
        Dim s As String = ""

        ' Nothing or an empty array gives an empty string.
        If Not bytes Is Nothing AndAlso bytes.Length > 0 Then
            s = enc.GetString(bytes)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Convert Stream to a byte array
    ''' </summary>
    ''' <param name="inStream">stream to convert</param>
    ''' <param name="streamLength">length of the stream (pre-code)</param>
    Public Shared Function StreamToByteArray(inStream As Stream, _
                                            streamLength As Long) As Byte()

        ' Reads exactly streamLength bytes from the current position. ReadByte throws
        ' EndOfStreamException if the stream ends sooner. A length of 0 gives an empty array,
        ' and a negative length gives Nothing.
        If streamLength < 0 Then
            Return Nothing
        Else
            Dim rc As New BinaryReader(inStream)
            Dim c As Integer = 0
            ' A VB array bound is the last index, so streamLength - 1 yields streamLength
            ' elements.
            Dim tmpBytes(streamLength - 1) As Byte

            Do While c < streamLength
                tmpBytes(c) = rc.ReadByte
                c += 1
            Loop

            Return tmpBytes
        End If

    End Function

    ''' <summary>
    ''' Convert a MemoryStream into a string, using given encoding
    ''' </summary>
    ''' <param name="ms">Memory Stream to convert</param>
    Public Shared Function MemoryStreamToString(ms As MemoryStream, _
                                                    enc As System.Text.Encoding) As String
        Dim Byts() As Byte
        ' ToArray copies the whole content, whatever the current Position is.
        Byts = ms.ToArray
        Return enc.GetString(Byts)
    End Function

    ''' <summary>
    ''' Convert string to (New Memory)Stream
    ''' </summary>
    ''' <param name="str">String to convert</param>
    Public Shared Function StringToMemoryStream(str As String) As MemoryStream
        Dim ms As New MemoryStream
        Dim sw As New StreamWriter(ms)
        sw.Write(str)
        sw.Flush()
        ' Closing the writer also closes ms. Callers get a closed stream: ToArray still works
        ' on it, but Read and Seek throw.
        sw.Close()
        Return ms
    End Function

    ''' <summary>
    ''' Convert File (UTF8) to String
    ''' </summary>
    ''' <param name="err">Error if any</param>
    ''' <param name="inFilePath">File to convert</param>
    ''' <returns>String representation of opened file</returns>
    Public Shared Function FileToString(ByRef err As String, _
                                  inFilePath As String) As String
        ' On failure an empty string is returned, and err receives only the exception message.
        Dim str As String = ""

        Try
            Using sr As New StreamReader(inFilePath, Text.Encoding.UTF8)
                str = sr.ReadToEnd()
                sr.Close()
                sr.Dispose()
            End Using

        Catch ex As Exception
            err = ex.Message
        End Try

        Return str
    End Function


    ''' <summary>
    ''' Get encoding from file path
    ''' </summary>
    Public Shared Function GetEncoding(filePath As String) As Text.Encoding
        ' Zip stops at the shorter sequence. A file shorter than the UTF-8 preamble is
        ' compared only on its own bytes, and an empty file counts as UTF-8.
        Dim bom() As Byte = System.IO.File.ReadAllBytes(filePath)
        Dim utf8Preamble() As Byte = System.Text.Encoding.UTF8.GetPreamble()
        Dim utf8BomDetected As Boolean = Enumerable.Zip(bom, utf8Preamble, Function(x, _
                                                                                        y) x = y).All(Function(x) _
                                                                                                          x)

        If utf8BomDetected Then
            Return System.Text.Encoding.UTF8
        Else
            Return System.Text.Encoding.Default
        End If

    End Function


    ''' <summary>
    ''' Convert File to String
    ''' </summary>
    ''' <param name="filePath">File to convert</param>
    ''' <returns>String representation of opened file</returns>
    Public Shared Function FileToString(filePath As String, _
                                        ByRef ex As Exception) As String
        Dim str As String = ""

        Try
            ' GetEncoding runs inside the Try, so a missing file also ends up in ex.
            Using sr As New StreamReader(filePath, GetEncoding(filePath))
                str = sr.ReadToEnd()
                sr.Close()
                sr.Dispose()
            End Using

        Catch exception As Exception
            ex = exception
        End Try

        Return str
    End Function


    ''' <summary>
    ''' Convert File into byte array and close file after conversion
    ''' </summary>
    ''' <param name="err1">Error if any (as in use string)</param>
    ''' <param name="inFilePath">File to convert</param>
    ''' <returns>Converted bytes</returns>
    Public Shared Function FileToByteArray(ByRef err1 As String, _
                                  inFilePath As String) As Byte()
        ' This overload has three outcomes. An open failure returns Nothing with a message in
        ' err1, an empty file returns Nothing with an "empty" message, and otherwise the bytes
        ' are returned.
        Dim bytes As Byte() = Nothing
        Dim fs As System.IO.FileStream = Nothing

        ' OPEN FILE
        Try
            fs = New System.IO.FileStream(inFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Catch ex As Exception
            err1 = String.Format("Cannot open file ""{0}""!" & vbLf & vbLf & "{1}", inFilePath, ex.Message)
        End Try

        ' CONVERT
        If Not fs Is Nothing AndAlso fs.Length > 0 Then
            Dim br As New BinaryReader(fs)
            ' CInt limits the read length, so files of 2 GB or more cannot be read this way.
            bytes = New Byte((fs.Length) - 1) {}

            br.Read(bytes, 0, CInt(fs.Length))
            br.Close()
            fs.Close()
            fs.Dispose()
        ElseIf fs IsNot Nothing Then
            err1 = String.Format("File ""{0}"" is empty!", inFilePath)
        End If

        Return bytes
    End Function


    ''' <summary>
    ''' Convert File into byte array and close file after conversion
    ''' </summary>
    ''' <param name="inFilePath">File to convert</param>
    ''' <returns>Converted bytes</returns>
    Public Shared Function FileToByteArray(ByRef ex As Exception, _
                                           inFilePath As String) As Byte()

        Dim bytes As Byte() = Nothing
        Dim fs As System.IO.FileStream = Nothing

        ' OPEN FILE
        Try
            fs = New System.IO.FileStream(inFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Catch excpt As Exception
            ' The original exception is kept as InnerException.
            ex = New Exception("Cannot open file: " & inFilePath, excpt)
        End Try

        ' CONVERT
        If Not fs Is Nothing AndAlso fs.Length > 0 Then
            Dim br As New BinaryReader(fs)
            bytes = New Byte((fs.Length) - 1) {}

            br.Read(bytes, 0, CInt(fs.Length))
            br.Close()
            fs.Close()
            fs.Dispose()
        ElseIf fs IsNot Nothing Then
            ex = New Exception("File " & inFilePath & " is empty")
        End If


        Return bytes
    End Function

    ''' <summary>
    ''' Check file existence and accessibility
    ''' </summary>
    ''' <param name="Path">Path to check</param>
    ''' <returns>True if file exists and is accessible</returns>
    Public Shared Function FileIsAccessible(Path As String) As Boolean
        ' True only when the file can be opened for reading at this moment. A missing file, a
        ' lock or a lack of permission all give False, and the answer can change right after
        ' the check.
        Dim out As Boolean = False

        Try
            Dim fs As New FileStream(Path, FileMode.Open, FileAccess.Read)
            fs.Close()
            fs.Dispose()
            out = True
        Catch x As Exception
            out = False
        End Try

        Return out
    End Function

    ''' <summary>
    ''' Convert Byte array into file
    ''' </summary>
    ''' <param name="err">Error if any</param>
    ''' <param name="inBytes">array of bytes to cast</param>
    ''' <param name="savePath">where to save file</param>
    ''' <returns>Ok/Error</returns>
    Public Shared Function BytesToFile(ByRef err As String, _
                                        inBytes() As Byte, _
                                         savePath As String) As Boolean
        Dim out As Boolean = False
        ' File initialize (must close always)
        Dim fs As New FileStream(savePath, FileMode.Create)

        Try
            ' Write buffer to file
            fs.Write(inBytes, 0, inBytes.Length)
            out = True

        Catch
            err = "Cannot write buffer on """ & savePath & """!"
        Finally
            fs.Close()
        End Try

        Return out
    End Function

#End Region

#Region "File and folder operations"

    ''' <summary>
    ''' Moves all files from source folder to destination folder
    ''' </summary>
    ''' <param name="err">error</param>
    ''' <param name="sourceFolder">source folder path</param>
    ''' <param name="destinationFolder">destination folder path</param>
    ''' <param name="iterateForSubFolders">Iterates subfolders (preserve hierarchy inside destination folder)</param>
    ''' <param name="patterns">patterns to match for file selection - "source path" version</param>
    Public Shared Sub MoveAllFiles(ByRef err As String, _
                                    sourceFolder As String, _
                                    destinationFolder As String, _
                                    iterateForSubFolders As Boolean, _
                                    patterns() As String)

        ' Each pattern is listed separately, so a file that matches two patterns appears
        ' twice. err keeps only the last failure message, and a missing sourceFolder throws to
        ' the caller.
        Dim arrFiles As New ArrayList

        ' Fill arr with all the files from source folder (all files if there is no pattern)
        If patterns Is Nothing OrElse patterns.Length = 0 Then
            arrFiles.AddRange(Directory.GetFiles(sourceFolder))

        Else
            For Each pat In patterns
                arrFiles.AddRange(Directory.GetFiles(sourceFolder, pat))
            Next
        End If

        ' Check destination and create path if it does not exist
        Dim ex As Exception
        ' File.Exists is False for a folder path, so CreateDirectory always runs. It does
        ' nothing when the folder already exists.
        If Not System.IO.File.Exists(destinationFolder) Then
            Try
                ' crea la cartella qualora non esistesse
                IO.Directory.CreateDirectory(destinationFolder)
            Catch ex
                err = ex.Message
            End Try
        End If

        ' Try to move every single file
        For Each f As String In arrFiles
            Try
                ' File.Move fails when the target name already exists. That file stays in the
                ' source folder and err is set.
                File.Move(f, Path.Combine(destinationFolder, Path.GetFileName(f)))
            Catch ex
                err = ex.Message
            End Try
        Next

        ' ITERATE DEEPER 
        If Not iterateForSubFolders Then
            Return
        End If

        ' Iterate a new recursive call for each subfolder
        Dim subFolderPath As String
        Dim subFolderName As String
        ' The recursion passes True, so every depth is visited and subfolder names are kept
        ' under the destination. Emptied source folders are not removed.
        For Each subFolderPath In Directory.GetDirectories(sourceFolder)
            subFolderName = System.IO.Path.GetFileName(subFolderPath)
            MoveAllFiles(err, subFolderPath, Path.Combine(destinationFolder, subFolderName), True, patterns)
        Next
    End Sub


    ''' <summary>
    ''' Copy all files from source folder to destination folder
    ''' </summary>
    ''' <param name="err">error</param>
    ''' <param name="sourceFolder">source folder path</param>
    ''' <param name="destinationFolder">destination folder path</param>
    ''' <param name="iterateForSubFolders">Iterates subfolders (preserve hierarchy inside destination folder)</param>
    ''' <param name="patterns">patterns to match for file selection - "source path" version</param>
    Public Shared Sub CopyAllFiles(ByRef err As String, _
                                    sourceFolder As String, _
                                    destinationFolder As String, _
                                    iterateForSubFolders As Boolean, _
                                    patterns() As String)

        Dim arrFiles As New ArrayList

        ' Fill arr with all the files from source folder (all files if there is no pattern)
        ' this folder SHALL exist
        If patterns Is Nothing OrElse patterns.Length = 0 Then
            arrFiles.AddRange(Directory.GetFiles(sourceFolder))

        Else
            For Each pat In patterns
                arrFiles.AddRange(Directory.GetFiles(sourceFolder, pat))
            Next
        End If

        ' Check destination and create path if it does not exist
        Dim ex As Exception
        If Not IO.File.Exists(destinationFolder) Then
            Try
                ' crea la cartella qualora non esistesse
                IO.Directory.CreateDirectory(destinationFolder)
            Catch ex
                err = ex.Message
            End Try
        End If


        ' Try to copy every single file
        For Each f As String In arrFiles
            Try
                ' No overwrite: an existing destination file is kept and err is set.
                File.Copy(f, Path.Combine(destinationFolder, Path.GetFileName(f)))
            Catch ex
                err = ex.Message
            End Try
        Next

        ' ITERATE DEEPER 
        If Not iterateForSubFolders Then
            Return
        End If

        ' Iterate a new recursive call for each subfolder
        Dim subFolderPath As String
        Dim subFolderName As String
        For Each subFolderPath In Directory.GetDirectories(sourceFolder)
            subFolderName = System.IO.Path.GetFileName(subFolderPath)
            CopyAllFiles(err, subFolderPath, Path.Combine(destinationFolder, subFolderName), True, patterns)
        Next
    End Sub

    ''' <summary>
    ''' Duplicate a file (overwite)
    ''' </summary>
    ''' <param name="err">return err if any</param>
    ''' <param name="sourceFilePath">source path</param>
    ''' <param name="destFilePath">destination path</param>
    ''' <returns>ok/error</returns>
    Public Shared Function CopyFile(ByRef err As String, _
                sourceFilePath As String, _
                destFilePath As String) As Boolean

        Dim out As Boolean = False

        Try
            ' True overwrites an existing destination file.
            System.IO.File.Copy(sourceFilePath, destFilePath, True)
            out = True
        Catch
            err = "Cannot duplicate file on """ & destFilePath & """!"
        End Try

        Return out
    End Function

    ''' <summary>
    ''' Duplicate a file (overwite)
    ''' </summary>
    ''' <param name="ex">return exception if any</param>
    ''' <param name="sourceFilePath">source path</param>
    ''' <param name="destFilePath">destination path</param>
    ''' <returns>ok/error</returns>
    Public Shared Function CopyFile(ByRef ex As Exception, _
                                    sourceFilePath As String, _
                                    destFilePath As String) As Boolean
        Try
            System.IO.File.Copy(sourceFilePath, destFilePath, True)
        Catch excpt As Exception
            ex = New Exception("Cannot duplicate file to:" & destFilePath, excpt)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Remove directory
    ''' </summary>
    ''' <param name="dirPath">directory to remove</param>
    Public Shared Sub DeleteDirectory(dirPath As String)

        ' A missing folder is a no-op. Children are removed first because a non-recursive
        ' Delete fails on a non-empty folder.
        Dim f As New DirectoryInfo(dirPath)
        If Not f.Exists Then Return

        Dim dirInfo As DirectoryInfo
        For Each dirInfo In f.GetDirectories
            DeleteDirectory(dirInfo.FullName)
        Next

        Dim fileInfo As FileInfo
        For Each fileInfo In f.GetFiles
            DeleteFile(fileInfo.FullName)
        Next

        Try
            ' Failures are swallowed. A file that cannot be deleted silently keeps itself and
            ' every folder above it.
            f.Delete()
        Catch e As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Remove directory CONTENT (no selfcheck) and any subdirs
    ''' </summary>
    ''' <param name="dirPath">directory to empty</param>
    Public Shared Sub DeleteDirectoryContent(dirPath As String)

        ' The folder itself is kept; only what it contains is removed.
        Dim f As New DirectoryInfo(dirPath)
        If Not f.Exists Then Return

        For Each dirInfo As DirectoryInfo In f.GetDirectories
            DeleteDirectory(dirInfo.FullName)
        Next

        For Each fileInfo As FileInfo In f.GetFiles
            DeleteFile(fileInfo.FullName)
        Next

    End Sub


    ''' <summary>
    ''' Remove file
    ''' </summary>
    ''' <param name="filePath">file to remove</param>
    Public Shared Sub DeleteFile(filePath As String)

        Dim f As New FileInfo(filePath)
        If Not f.Exists Then Return

        Try
            f.Delete()
        Catch e As Exception
        End Try
    End Sub

#End Region

#Region "Buffers and sequences management"

    ''' <summary>
    ''' Return index of given buffer FOR inside the searchIn buffer (-1 if nothing or if a buffer is empty)
    ''' </summary>
    ''' <param name="searchIn">buffer to look inside</param>
    ''' <param name="searchFor">buffer to look for in searchIn</param>
    ''' <returns>buffer index/-1</returns>
    Public Shared Function ByteArrayIndexSearch(searchIn As Byte(), _
                                         searchFor As Byte()) As Integer

        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim bos As Integer = -1

        ' avoid empty or not searched conditions
        If ((searchIn Is Nothing OrElse searchIn.Length = 0) Or (searchFor Is Nothing OrElse searchFor.Length = 0)) Then
            Return bos
        End If

        ' Both buffers must be non-empty, so searchFor(0) is always valid here.
        For i = 0 To (searchIn.Length - 1)
            If searchIn(i).Equals(searchFor(j)) Then

                If j = 0 Then
                    bos = i
                End If

                j += 1
                If j = searchFor.Length Then
                    Exit For
                End If

            Else
                If j > 0 Then
                    ' Rewinds to where the partial match began, and Next then moves one past
                    ' it, so overlapping starts are retried. For example, searching {1,1,2}
                    ' for {1,2} returns 1.
                    i = bos
                End If
                bos = -1
                j = 0
            End If
        Next
        ' A partial match that runs off the end of searchIn is not a hit.
        If j < searchFor.Length Then
            bos = -1
        End If
        Return bos

    End Function

#End Region

#Region "Other"


    ''' <summary>
    ''' Grant access to Windows account for given directory 
    ''' </summary>
    Public Shared Function GrantModifyAccessToFolder(ByRef ex As Exception, _
                                                      windowsAccountUserName As String, _
                                                      folderName As String) As Boolean
        Dim dInfo As DirectoryInfo = Nothing
        Dim dSecurity As DirectorySecurity = Nothing
        Dim accessRule As FileSystemAccessRule = Nothing

        Try

            ' Empty arguments or a missing folder return False without setting ex. Nothing for
            ' either argument throws inside the Try and does set ex.
            If windowsAccountUserName.Length < 1 Then
                Return False
            End If
            If folderName.Length < 1 Then
                Return False
            End If
            If Not Directory.Exists(folderName) Then
                Return False
            End If

            dInfo = New DirectoryInfo(folderName)

            dSecurity = dInfo.GetAccessControl()

            ' The inheritance flags extend the rule to the folder's files and subfolders, and
            ' PropagationFlags.None keeps it on the folder too.
            accessRule = New FileSystemAccessRule(windowsAccountUserName, _
                                                  FileSystemRights.Modify, _
                                                  InheritanceFlags.ObjectInherit Or _
                                                  InheritanceFlags.ContainerInherit, PropagationFlags.None, _
                                                  AccessControlType.Allow)

            ' SetAccessRule replaces the existing allow rules for this account instead of
            ' adding another one.
            dSecurity.SetAccessRule(accessRule)

            dInfo.SetAccessControl(dSecurity)


            Return True
        Catch excpt As Exception
            ex = excpt
            Return False
        End Try

    End Function

#End Region


End Class
