Imports System.Text

Public Class CryptTests
    <Fact>
    Public Sub J07_Blowfish_RoundTrip()
        Dim plain As Byte() = Encoding.ASCII.GetBytes("sixteen bytes!!!")
        Dim encrypted As Byte() = Crypt.BlowFish.Encrypt(CType(plain.Clone(), Byte()), "secret")
        Assert.NotEqual(plain, encrypted)
        Assert.Equal(plain, Crypt.BlowFish.Decrypt(CType(encrypted.Clone(), Byte()), "secret"))
        Assert.NotEqual(plain, Crypt.BlowFish.Decrypt(CType(encrypted.Clone(), Byte()), "other key"))
        Assert.Null(Crypt.BlowFish.Encrypt(New Byte(4) {}, "secret"))
    End Sub
End Class
