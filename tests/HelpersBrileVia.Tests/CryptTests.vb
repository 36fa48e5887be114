Imports System.Security.Cryptography
Imports System.Text

Public Class CryptTests
    <Fact>
    Public Sub J01_AES_RoundTrip()
        ' Each 16-character ASCII string is 16 bytes under UTF-8, which fits the 128-bit size
        ' passed. The umlauts in the sample text check that the chosen encoding survives the round
        ' trip.
        Dim aes As New Crypt.AES("0123456789abcdef", "fedcba9876543210", 128, CipherMode.CBC, Encoding.UTF8)
        Dim encrypted As String = aes.EncryptData("Grüße")
        Assert.Equal("Grüße", aes.DecryptData(encrypted))
        Dim bytes As Byte() = {1, 2, 3, 4, 5}
        Assert.Equal(bytes, aes.DecryptData(aes.EncryptData(bytes)))

        Dim wrongKey As New Crypt.AES("abcdef0123456789", "fedcba9876543210", 128, CipherMode.CBC, Encoding.UTF8)
        ' A failed string decrypt returns text with this prefix instead of throwing, while the
        ' Byte() overload below returns Nothing.
        Assert.StartsWith("[AES DECRYPT ERROR] ", wrongKey.DecryptData(encrypted))
        Assert.Null(wrongKey.DecryptData(aes.EncryptData(bytes)))
    End Sub

    <Fact>
    Public Sub J02_RSA_XmlKeys_RoundTrip()
        Using csp As New RSACryptoServiceProvider(1024)
            ' ToXmlString(False) exports only the public parameters, which is enough to encrypt.
            ' ToXmlString(True) below adds the private ones that decryption needs.
            Dim encrypted As Crypt.RSA.RSAResult = Crypt.RSA.Encrypt("plain text", csp.ToXmlString(False))
            Assert.Equal("plain text", Crypt.RSA.Decrypt(encrypted.AsBytes, csp.ToXmlString(True)).AsString)
            ' The Base64 view must decode to exactly the bytes of AsBytes.
            Assert.Equal(encrypted.AsBytes, Convert.FromBase64String(encrypted.AsBase64String))
        End Using
    End Sub

    <Fact>
    Public Sub J03_RSA_CspBlobs_RoundTripAndExampleTable()
        Dim pair As Crypt.RSAEncryption.KeyPair = Crypt.RSAEncryption.CreateKeyPair()
        Dim encrypted As Crypt.RSAEncryption.EncryptResult = Crypt.RSAEncryption.Encrypt(pair.PublicKey, "hunter")
        Assert.Equal("hunter", Crypt.RSAEncryption.Decrypt(pair.PrivateKey, encrypted.AsString).AsString)
        ' RSA output is as long as the modulus, so 256 bytes means CreateKeyPair makes 2048-bit
        ' keys (256 × 8).
        Assert.Equal(256, encrypted.AsByte.Length)

        Dim table As Web.UI.WebControls.Table = Crypt.RSAEncryption.Example.GetTable()
        Dim cells As New List(Of String)
        For Each row As Web.UI.WebControls.TableRow In table.Rows
            For Each cell As Web.UI.WebControls.TableCell In row.Cells
                cells.Add(cell.Text)
            Next
        Next
        Assert.Contains("The dog hunts the hunter...", cells)
        ' The sentence must appear in exactly two cells of the example table.
        Assert.Equal(2, cells.FindAll(Function(c) c = "The dog hunts the hunter...").Count)
    End Sub

    <Fact>
    Public Sub J04_Hashes_KnownVectors()
        ' These are the standard test vectors for "abc", and the hash comes back as lowercase hex.
        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", Crypt.SHA.GenerateSHAString("abc", Crypt.SHA.SHALength.SHA256))
        Assert.StartsWith("ddaf35a193617aba", Crypt.SHA.GenerateSHAString("abc", Crypt.SHA.SHALength.SHA512))
        ' Empty input yields an empty string, not the hash of zero bytes.
        Assert.Equal("", Crypt.SHA.GenerateSHAString("", Crypt.SHA.SHALength.SHA256))
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Crypt.MD5.MD5Hash("abc"))
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", Crypt.MD5.MD5Hash("abc", Crypt.MD5.MD5Format.Upper))
        ' 0xCBF43926 is the standard CRC-32 check value for the ASCII digits 1 to 9.
        Assert.Equal(&HCBF43926UI, Crypt.Crc32.ComputeChecksum(Encoding.ASCII.GetBytes("123456789")))
    End Sub

    <Fact>
    Public Sub J05_DES_TripleDES_RoundTrip()
        ' Neither DES call takes a key, so the round trip depends on key material the methods hold
        ' themselves.
        Dim encrypted As String = Crypt.DES.DES_Encrypt("some text")
        Assert.NotEqual("some text", encrypted)
        Assert.Equal("some text", Crypt.DES.DES_Decrypt(encrypted))
        Dim data As Byte() = Encoding.UTF8.GetBytes("triple DES buffer")
        Dim buffer As Byte() = Crypt.TripleDES.EncryptBuffer(data, "salt")
        Assert.Equal(data, Crypt.TripleDES.DecryptBuffer(buffer, "salt"))
    End Sub

    <Fact>
    Public Sub J06_XOR_Twice_GivesInput()
        ' A one-character key XORs every character with "k" (107). For example, "H" 72 = 01001000
        ' XOR 01101011 = 00100011 = 35, and "o" 111 gives 4.
        Assert.Equal(ChrW(35) & ChrW(14) & ChrW(7) & ChrW(7) & ChrW(4), Crypt.XOREncrypt.XOR_encrypt("Hello", "k"))
        Dim once As String = Crypt.XOREncrypt.XOR_encrypt("Hello", "secret")
        Assert.NotEqual("Hello", once)
        ' XOR with the same key is its own inverse, so encrypting twice restores the input.
        Assert.Equal("Hello", Crypt.XOREncrypt.XOR_encrypt(once, "secret"))
    End Sub

    <Fact>
    Public Sub J07_Blowfish_RoundTrip()
        ' The 16 ASCII bytes fill exactly two 8-byte Blowfish blocks.
        Dim plain As Byte() = Encoding.ASCII.GetBytes("sixteen bytes!!!")
        ' Copies are passed so that plain and encrypted stay intact for the comparisons, even if
        ' the methods work on the array they receive.
        Dim encrypted As Byte() = Crypt.BlowFish.Encrypt(CType(plain.Clone(), Byte()), "secret")
        Assert.NotEqual(plain, encrypted)
        Assert.Equal(plain, Crypt.BlowFish.Decrypt(CType(encrypted.Clone(), Byte()), "secret"))
        ' Five bytes are not a whole number of 8-byte blocks, and Encrypt answers with Nothing.
        Assert.Null(Crypt.BlowFish.Encrypt(New Byte(4) {}, "secret"))
    End Sub

    <Fact>
    Public Sub J08_NinjaTools_RoundTrip()
        Dim encrypted As String = Crypt.NinjaToolsXWCG.EncryptString("plain text", "salt")
        Assert.NotEqual("plain text", encrypted)
        Assert.Equal("plain text", Crypt.NinjaToolsXWCG.DecryptString(encrypted, "salt"))
        ' The 17-byte text checks that an odd length survives EncryptBuffer and DecryptBuffer.
        Dim data As Byte() = Encoding.UTF8.GetBytes("odd length buffer")
        Dim buffer As Byte() = Crypt.NinjaToolsXWCG.EncryptBuffer(data, "salt")
        Assert.Equal(data, Crypt.NinjaToolsXWCG.DecryptBuffer(buffer, "salt"))
    End Sub

#Disable Warning BC40008
    <Fact>
    Public Sub J09_DgTools_RoundTrip()
        Dim data As Byte() = Encoding.UTF8.GetBytes("native buffer")
        ' The caller supplies output arrays of the input's length. The methods fill them and
        ' report success as a Boolean.
        Dim encrypted(data.Length - 1) As Byte
        Assert.True(Crypt.DgTools____OBSOLETE.DgEncryptBuffer(data, encrypted, "salt"))
        Dim decrypted(data.Length - 1) As Byte
        Assert.True(Crypt.DgTools____OBSOLETE.DgDecryptBuffer(encrypted, decrypted, "salt"))
        Assert.Equal(data, decrypted)
        ' A two-byte output is shorter than the 13-byte input, so encryption reports False.
        Assert.False(Crypt.DgTools____OBSOLETE.DgEncryptBuffer(data, New Byte(1) {}, "salt"))

        Dim text As String = Crypt.DgTools____OBSOLETE.EncryptString("Grüße", "salt")
        Assert.NotEqual("", text)
        Assert.Equal("Grüße", Crypt.DgTools____OBSOLETE.DecryptString(text, "salt"))
    End Sub
#Enable Warning BC40008
End Class
