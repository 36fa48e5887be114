' Stand-in for the NinjaComTools COM component (NinjaTools), which cannot be had here.
' Only the members that HelpersBrileVia calls: keyed Blowfish in 8-bit CFB mode (BouncyCastle), so
' the output keeps the input's length and decrypts back with the same salt. Strings travel as Base64.
Imports System.Security.Cryptography
Imports System.Text
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Parameters

Namespace NinjaTools

    Public Enum BufferCryptType
        bctBlowFish
    End Enum

    Public Class NinjaComTools

        Public Function EncryptString(plainStr As String, saltKey As String) As String
            Return Convert.ToBase64String(Transform(Encoding.UTF8.GetBytes(plainStr), saltKey, True))
        End Function

        Public Function DecryptString(encryptedStr As String, saltKey As String) As String
            Return Encoding.UTF8.GetString(Transform(Convert.FromBase64String(encryptedStr), saltKey, False))
        End Function

        Public Sub EncryptBuffer(inBuff As Byte(), outBuff As Byte(), salt As String, cryptType As BufferCryptType)
            Transform(inBuff, salt, True).CopyTo(outBuff, 0)
        End Sub

        Public Sub DecryptBuffer(inBuff As Byte(), outBuff As Byte(), salt As String, cryptType As BufferCryptType)
            Transform(inBuff, salt, False).CopyTo(outBuff, 0)
        End Sub

        Private Shared Function Transform(data As Byte(), salt As String, encrypt As Boolean) As Byte()
            Dim key As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(salt))
            Dim cipher As New BufferedBlockCipher(New CfbBlockCipher(New BlowfishEngine(), 8))
            cipher.Init(encrypt, New ParametersWithIV(New KeyParameter(key), New Byte(7) {}))
            Return cipher.DoFinal(data)
        End Function
    End Class
End Namespace
