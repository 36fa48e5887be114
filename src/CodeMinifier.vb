Imports NUglify

''' <summary>
''' Minifies the style sheets and scripts that the page helpers register; NUglify does the work.
''' On a parse error the code is returned as it came.
''' </summary>
Public Class CodeMinifier
    Public Shared Function MinifyStyleSheet(css As String) As String
        Dim result As UglifyResult = Uglify.Css(css)
        Return If(result.HasErrors, css, result.Code)
    End Function

    Public Shared Function MinifyJavaScript(js As String) As String
        Dim result As UglifyResult = Uglify.Js(js)
        Return If(result.HasErrors, js, result.Code)
    End Function
End Class
