' Parses date and time strings by hand into a Date. Dates can be year-first or day-first with
' slash, dot or dash separators, and an optional time can follow after a T or a space. Every parse
' failure is caught, and the fixed default is returned instead of an exception.
Partial Public Class Converts

    Public Class [Date]

        Public Shared Function StringToDate(str As String) As Date
            ' The default is 1899-12-31 00:00.
            Dim year As Integer = 1899
            Dim month As Integer = 12
            Dim day As Integer = 31
            Dim hour As Integer = 0
            Dim min As Integer = 0
            Dim sec As Integer = 0
            Dim dt As Date = New Date(year, month, day, hour, min, sec)

            Try

                ' A null str throws on Contains inside the Try, so it also returns the default.
                ' The slash, dot or dash delimiter is chosen from the date part only.
                Dim delimiterDay As String = IIf(str.Contains("T"), "T", " ")
                Dim split_DateTime As String() = Split(str, delimiterDay)
                Dim delimiter As String = IIf(split_DateTime(0).Contains("/"), "/", IIf(split_DateTime(0).Contains("."), ".", "-"))
                Dim split_Date As String() = Split(split_DateTime(0), delimiter)

                ' A first part of exactly four characters is read as yyyy-mm-dd. Any other length
                ' is read as dd-mm-yyyy, so mm-dd-yyyy input has its day and month read the other
                ' way round.
                If split_Date(0).Length = 4 Then
                    ' String-to-Integer assignments convert implicitly, so a non-numeric part
                    ' throws and falls into the catch.
                    year = split_Date(0)
                    month = split_Date(1)
                    day = split_Date(2)
                Else
                    year = split_Date(2)
                    month = split_Date(1)
                    day = split_Date(0)
                End If

                If split_DateTime.Length > 1 Then

                    Dim split_Time As String() = Split(split_DateTime(1), ":")
                    hour = split_Time(0)
                    min = split_Time(1)
                    ' Fractional seconds are cut off at the dot. A time without a seconds part
                    ' makes split_Time(2) throw, and the default is returned even though the date
                    ' part was valid.
                    If split_Time(2).Contains(".") Then
                        split_Time(2) = split_Time(2).Substring(0, split_Time(2).IndexOf("."))
                    End If
                    sec = split_Time(2)

                End If
                ' dt changes only when every part parses and forms a valid date. An out-of-range
                ' value such as month 13 also ends in the catch.
                dt = New Date(year, month, day, hour, min, sec)
            Catch ex As Exception

            End Try
            Return dt
        End Function

    End Class

End Class
