Option Explicit On
Option Strict On
Option Infer Off

Imports System.Text

Public Class JQueryAK
  ''' <summary>
  ''' Jquery Pluggin
  ''' http://stackoverflow.com/questions/469357/html-text-input-allow-only-numeric-input
  ''' </summary>
  Public Shared Sub InputFilter(ByVal InputClientID As String, ByVal CharType As CharType)
    Dim script As New StringBuilder
    ' Doubled braces are literal braces for AppendFormat, and the enum goes out as its number.
    ' InputFilter("txtAge", CharType.Numeric) emits $(function(){ $('#txtAge').ak_InputFilter(0);
    ' }); for the ak_InputFilter plugin to read.
    script.AppendFormat("$(function(){{ $('#{0}').ak_InputFilter({1}); }});", InputClientID, CInt(CharType))
    Scripts.RegisterClientScriptBlock(script.ToString, "")
  End Sub
  Public Enum CharType
    Numeric = 0
    [Double] = 1
    AlphaNumeric = 11
    AlphaNumericAndSpecialChars = 13
    [Credentials] = 21
    Email = 22
    PhoneNumber = 31
  End Enum

End Class
