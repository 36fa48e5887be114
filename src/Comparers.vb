''' <summary>
''' Groups IComparer implementations that order System.IO.FileInfo objects for non-generic sorts
''' such as Array.Sort or ArrayList.Sort. Each comparer casts both arguments with DirectCast, so an
''' element that is not a FileInfo throws InvalidCastException, and a Nothing element throws
''' NullReferenceException when its property is read. The comparers keep no state, so one instance
''' can be reused for any number of sorts.
''' </summary>
Public Class Comparers

    Public Class FileInfo

        Public Class CreationTime_ASC
            Implements System.Collections.IComparer
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
                Dim FI1 As System.IO.FileInfo = DirectCast(x, System.IO.FileInfo)
                Dim FI2 As System.IO.FileInfo = DirectCast(y, System.IO.FileInfo)

                ' FileInfo caches attribute data when it is first read. A file changed after that
                ' sorts by the older value unless Refresh is called.
                Dim dtCREATIONTIME_FI1 As Date = FI1.CreationTime
                Dim dtCREATIONTIME_FI2 As Date = FI2.CreationTime
                If Date.Compare(dtCREATIONTIME_FI1, dtCREATIONTIME_FI2) > 0 Then
                    Return 1
                ElseIf Date.Compare(dtCREATIONTIME_FI1, dtCREATIONTIME_FI2) < 0 Then
                    Return -1
                Else
                    Return 0
                End If
            End Function
        End Class

        Public Class CreationTime_DESC
            Implements System.Collections.IComparer
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
                Dim FI1 As System.IO.FileInfo = DirectCast(x, System.IO.FileInfo)
                Dim FI2 As System.IO.FileInfo = DirectCast(y, System.IO.FileInfo)

                Dim dtCREATIONTIME_FI1 As Date = FI1.CreationTime
                Dim dtCREATIONTIME_FI2 As Date = FI2.CreationTime
                ' The signs are swapped compared with CreationTime_ASC, so newer files come first.
                ' Equal times return 0, and an unstable sort such as Array.Sort keeps no defined
                ' order between those files.
                If Date.Compare(dtCREATIONTIME_FI1, dtCREATIONTIME_FI2) < 0 Then
                    Return 1
                ElseIf Date.Compare(dtCREATIONTIME_FI1, dtCREATIONTIME_FI2) > 0 Then
                    Return -1
                Else
                    Return 0
                End If
            End Function
        End Class

        Public Class Size
            Implements System.Collections.IComparer
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
                Dim FI1 As System.IO.FileInfo = DirectCast(x, System.IO.FileInfo)
                Dim FI2 As System.IO.FileInfo = DirectCast(y, System.IO.FileInfo)

                ' Length is in bytes and the order is smallest first. Reading Length for a
                ' FileInfo whose file does not exist throws FileNotFoundException.
                Dim intSIZE_FI1 As Long = FI1.Length
                Dim intSIZE_FI2 As Long = FI2.Length
                If intSIZE_FI1 > intSIZE_FI2 Then
                    Return 1
                ElseIf intSIZE_FI1 < intSIZE_FI2 Then
                    Return -1
                Else
                    Return 0
                End If
            End Function
        End Class

    End Class

End Class
