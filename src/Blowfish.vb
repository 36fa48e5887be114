Imports System.Text
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Parameters

''' <summary>
''' Blowfish in ECB over 8-byte blocks; the cipher itself is BouncyCastle's. The byte arrays are
''' transformed in place, so a length that is not a multiple of 8 throws.
''' </summary>
Public Class Blowfish
    Private Const BlockSize As Integer = 8
    Private _key As KeyParameter

    Public Function cv_BytesFromString(value As String) As Byte()
        Return Encoding.UTF8.GetBytes(value)
    End Function

    Public Sub blf_KeyInit(key As Byte())
        _key = New KeyParameter(key)
    End Sub

    Public Sub blf_EncryptBytes(data As Byte())
        Transform(data, True)
    End Sub

    Public Sub blf_DecryptBytes(data As Byte())
        Transform(data, False)
    End Sub

    Private Sub Transform(data As Byte(), encrypt As Boolean)
        If data.Length Mod BlockSize <> 0 Then Throw New ArgumentException("Blowfish works on whole blocks of 8 bytes.")
        Dim engine As New BlowfishEngine()
        engine.Init(encrypt, _key)
        For offset As Integer = 0 To data.Length - BlockSize Step BlockSize
            engine.ProcessBlock(data, offset, data, offset)
        Next
    End Sub
End Class
