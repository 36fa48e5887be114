Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Math

Public Class Crypt

   ''' <summary>
   ''' Each buffer call copies the managed arrays into unmanaged memory, calls DgDllImporter, then
   ''' copies the result back. The string methods wrap the buffer methods with UTF-8 and Base64, so
   ''' text made by EncryptString is meant for DecryptString with the same salt.
   ''' </summary>
   <Obsolete()>
   Public Class DgTools____OBSOLETE


      ''' <summary>
      ''' Encrypt the contents of a buffer using the `DgTools.dll` file.
      ''' </summary>
      Public Shared Function DgEncryptBuffer(BufIn() As Byte, BufOut() As Byte, Salt As String) As Boolean
         ' BufOut must already be allocated to exactly BufIn's length. An empty input or a length
         ' mismatch skips the native call, returns False and leaves BufOut untouched.
         Dim BufLength As Integer = BufIn.Length
         Dim BufOutLength As Integer = BufOut.Length
         Dim RtnOK As Boolean = False
         ' VB's And evaluates both comparisons without short-circuiting, which is harmless here
         ' because both are plain integer tests.
         If (BufLength > 0 And BufLength = BufOutLength) Then
            ' Three unmanaged blocks are used: a copy of the input, an output area of the same
            ' length, and the salt as an ANSI string. The native entry point receives raw pointers
            ' rather than managed arrays.
            Dim BuffIn As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(BufLength)
            Dim BuffOut As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(BufLength)
            Dim StPtr As IntPtr = Runtime.InteropServices.Marshal.StringToHGlobalAnsi(Salt)
            Runtime.InteropServices.Marshal.Copy(BufIn, 0, BuffIn, BufIn.Length)
            RtnOK = DgDllImporter.DgDllEncryptBuffer(BuffIn, BuffOut, BufLength, StPtr)
            ' The output block is copied back whatever the native call returned, so BufOut is
            ' overwritten even when RtnOK is False.
            Runtime.InteropServices.Marshal.Copy(BuffOut, BufOut, 0, BufLength)
            Runtime.InteropServices.Marshal.FreeHGlobal(BuffIn)
            Runtime.InteropServices.Marshal.FreeHGlobal(BuffOut)
            Runtime.InteropServices.Marshal.FreeHGlobal(StPtr)
         End If
         Return RtnOK
      End Function

      ''' <summary>
      ''' Decrypt the contents of a buffer using the `DgTools.dll` file.
      ''' </summary>
      Public Shared Function DgDecryptBuffer(BufIn() As Byte, BufOut() As Byte, Salt As String) As Boolean
         ' Mirrors DgEncryptBuffer step for step except for the native entry point. The same
         ' equal-length rule applies, so the plaintext and ciphertext buffers are the same size.
         Dim BufLength As Integer = BufIn.Length
         Dim BufOutLength As Integer = BufOut.Length
         Dim RtnOK As Boolean = False
         If (BufLength > 0 And BufLength = BufOutLength) Then
            Dim BuffIn As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(BufLength)
            Dim BuffOut As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(BufLength)
            Dim StPtr As IntPtr = Runtime.InteropServices.Marshal.StringToHGlobalAnsi(Salt)
            Runtime.InteropServices.Marshal.Copy(BufIn, 0, BuffIn, BufIn.Length)
            RtnOK = DgDllImporter.DgDllDecryptBuffer(BuffIn, BuffOut, BufLength, StPtr)
            Runtime.InteropServices.Marshal.Copy(BuffOut, BufOut, 0, BufLength)
            Runtime.InteropServices.Marshal.FreeHGlobal(BuffIn)
            Runtime.InteropServices.Marshal.FreeHGlobal(BuffOut)
            Runtime.InteropServices.Marshal.FreeHGlobal(StPtr)
         End If
         Return RtnOK
      End Function


      ''' <summary>
      ''' Encrypt a string using the `DgTools.dll` file.  This call returns an empty string if an error is thrown.
      ''' </summary>
      Public Shared Function EncryptString(inString As String, salt As String) As String
         ' In VB string comparison Nothing counts as "", so both Nothing and empty input return
         ' "". A False result from the native call also returns "".
         Dim Stmp As String = ""
         If (inString > "") Then
            Dim IStr() As Byte = InOut.StringToByteArray(inString, Encoding.UTF8)
            ' The output is sized to the UTF-8 byte count, so "héllo" (6 bytes) gives OStr(0 To
            ' 5). The Base64 text then encodes exactly that many bytes.
            Dim OStr(0 To IStr.Length - 1) As Byte
            If (DgEncryptBuffer(IStr, OStr, salt)) Then
               Stmp = Convert.ToBase64String(OStr)
            End If
         End If
         Return Stmp
      End Function

      ''' <summary>
      ''' Decrypt a string using the `DgTools.dll` file.  This call returns an empty string if an error is thrown.
      ''' </summary>
      Public Shared Function DecryptString(inString As String, salt As String) As String
         Dim Stmp As String = ""
         If (inString > "") Then
            ' A malformed Base64 string throws inside the Try and is swallowed. The caller then
            ' sees "", just as for empty input or a failed native call.
            Try
               Dim IStr() As Byte = Convert.FromBase64String(inString)
               Dim OStr(0 To IStr.Length - 1) As Byte
               If (DgDecryptBuffer(IStr, OStr, salt)) Then
                  Stmp = InOut.ByteArrayToString(OStr, Encoding.UTF8)
               End If
            Catch ex As Exception
            End Try
         End If
         Return Stmp
      End Function


   End Class

   ''' <summary>
   ''' Keys here are XML key strings, unlike RSAEncryption below, which uses Base64 CSP blobs; the
   ''' two formats are not interchangeable.
   ''' </summary>
   Public Class RSA

     ''' <summary>
     ''' UnicodeEncoding is UTF-16, two bytes per character, so "AB" becomes 4 bytes.
     ''' RSAResult.AsString decodes with the same encoding. Each layer wraps failures with its own
     ''' prefix, so messages stack, as in "Encrypt(String): Encrypt(Bytes): RSAEncrypt(): ...".
     ''' </summary>
     Public Shared Function Encrypt(ByVal Data As String, ByVal Publickey As String) As RSAResult
         Try
             Dim ByteConverter As New Text.UnicodeEncoding
             Return Encrypt(ByteConverter.GetBytes(Data), Publickey)
         Catch ex As Exception
             Throw New Exception("Encrypt(String): " & ex.Message, ex)
         End Try
     End Function

     Public Shared Function Encrypt(ByVal Data() As Byte, ByVal Publickey As String) As RSAResult
         Try
             ' This provider is used only to parse the XML key. ExportParameters(False) passes on
             ' just the modulus and exponent, even if the XML also holds private fields.
             Dim CSP As New RSACryptoServiceProvider
             CSP.FromXmlString(Publickey)
             ' False selects PKCS#1 v1.5 padding rather than OAEP. With that padding the data may
             ' be at most the key size in bytes minus 11 (117 bytes for a 1024-bit key); longer
             ' data throws.
             Return New RSAResult(RSAEncrypt(Data, CSP.ExportParameters(False), False))
         Catch ex As Exception
             Throw New Exception("Encrypt(Bytes): " & ex.Message, ex)
         End Try
     End Function

     Public Shared Function Decrypt(ByVal Data() As Byte, ByVal Privatekey As String) As RSAResult
         Try
             Dim CSP As New RSACryptoServiceProvider
             ' Privatekey must carry the private components, or ExportParameters(True) throws. The
             ' failure surfaces as "Decrypt(): ...".
             CSP.FromXmlString(Privatekey)
             Return New RSAResult(RSADecrypt(Data, CSP.ExportParameters(True), False))
         Catch ex As Exception
             Throw New Exception("Decrypt(): " & ex.Message, ex)
         End Try
     End Function

     Private Shared Function RSAEncrypt(ByVal DataToEncrypt() As Byte, ByVal RSAKeyInfo As RSAParameters, ByVal DoOAEPPadding As Boolean) As Byte()
         Try

             ' A fresh provider per call, disposed by the Using block, keeps no key state between
             ' calls.
             Dim RSA As New RSACryptoServiceProvider
             Dim Encrypted() As Byte

             Using RSA
                 RSA.ImportParameters(RSAKeyInfo)
                 Encrypted = RSA.Encrypt(DataToEncrypt, DoOAEPPadding)
             End Using
             Return Encrypted
         Catch ex As CryptographicException
             Throw New Exception("RSAEncrypt(): " & ex.Message, ex)
         End Try
     End Function

     Private Shared Function RSADecrypt(ByVal DataToDecrypt() As Byte, ByVal RSAKeyInfo As RSAParameters, ByVal DoOAEPPadding As Boolean) As Byte()
         Try

             Dim RSA As New RSACryptoServiceProvider
             Dim Decrypted() As Byte

             Using RSA
                 RSA.ImportParameters(RSAKeyInfo)
                 Decrypted = RSA.Decrypt(DataToDecrypt, DoOAEPPadding)
             End Using
             Return Decrypted
         Catch ex As CryptographicException
             Throw New Exception("RSADecrypt(): " & ex.Message, ex)
         End Try
     End Function

     ''' <summary>
     ''' Stores the array reference it is given without copying it, so later changes to that array
     ''' show through all three properties.
     ''' </summary>
     Public Class RSAResult
         Private _Data() As Byte
         Sub New(ByVal Data() As Byte)
             _Data = Data
         End Sub
         Public ReadOnly Property AsBytes() As Byte()
             Get
                 Return _Data
             End Get
         End Property
         ''' <summary>
         ''' Decodes as UTF-16, which recovers text only for decrypted data that was produced by
         ''' Encrypt(String). For ciphertext, use AsBase64String.
         ''' </summary>
         Public ReadOnly Property AsString() As String
             Get
                 Dim ByteConverter As New Text.UnicodeEncoding
                 Return ByteConverter.GetString(_Data)
             End Get
         End Property
         Public ReadOnly Property AsBase64String() As String
             Get
                 Return Convert.ToBase64String(_Data)
             End Get
         End Property
     End Class

 End Class

   ''' <summary>
   ''' Provides methods that encrypt or decrypt string data using RSA asymmetric algorithm.
   ''' </summary>
   Public Class RSAEncryption

      ''' <summary>
      ''' Creates a new RSA key pair.
      ''' </summary>
      Public Shared Function CreateKeyPair() As KeyPair
         ' ProviderType 1 selects the full RSA CSP type (PROV_RSA_FULL). Encrypt and Decrypt use
         ' the same type, so the exported blobs import back cleanly.
         Dim providerParams As CspParameters = New CspParameters With {.ProviderType = 1}
         ' Builds a 2048-bit key. Both halves are exported as CSP blobs and Base64-encoded so they
         ' can be stored as text.
         Dim RSA As RSACryptoServiceProvider = New RSACryptoServiceProvider(2048, providerParams)
         Dim keyPair As KeyPair = New KeyPair With {
     .PublicKey = Convert.ToBase64String(RSA.ExportCspBlob(False)),
     .PrivateKey = Convert.ToBase64String(RSA.ExportCspBlob(True))
   }
         ' Disposed once both blobs are exported; from here on the key pair exists only in the two
         ' strings.
         RSA.Dispose()
         Return keyPair
      End Function

      ''' <summary>
      ''' Encrypts data.
      ''' </summary>
      Public Shared Function Encrypt(publicKey As String, data As Byte()) As EncryptResult
         Dim providerParams As CspParameters = New CspParameters With {.ProviderType = 1}
         Dim RSA As RSACryptoServiceProvider = New RSACryptoServiceProvider(providerParams)
         RSA.ImportCspBlob(Convert.FromBase64String(publicKey))
         ' PKCS#1 v1.5 padding with a 2048-bit key from CreateKeyPair limits data to 256 - 11 =
         ' 245 bytes. Longer input throws a CryptographicException, which is not caught here.
         Dim encrypedData As Byte() = RSA.Encrypt(data, False)
         RSA.Clear()
         RSA.Dispose()
         Return New EncryptResult(encrypedData)
      End Function

      ''' <summary>
      ''' Encrypts string.
      ''' </summary>
      Public Shared Function Encrypt(publicKey As String, str As String) As EncryptResult
         ' Uses UTF-8, unlike Crypt.RSA, so the 245-byte limit counts UTF-8 bytes: 245 ASCII
         ' characters, but fewer when characters need several bytes.
         Dim data As Byte() = Encoding.UTF8.GetBytes(str)
         Return Encrypt(publicKey, data)
      End Function

      ''' <summary>
      ''' Decrypts data.
      ''' </summary>
      Public Shared Function Decrypt(privateKey As String, data As Byte()) As DecryptResult
         Dim providerParams As CspParameters = New CspParameters With {.ProviderType = 1}
         Dim RSA As RSACryptoServiceProvider = New RSACryptoServiceProvider(providerParams)
         ' Needs the private blob from CreateKeyPair. A public-only blob imports, but the Decrypt
         ' call then fails.
         RSA.ImportCspBlob(Convert.FromBase64String(privateKey))
         Dim decyptedData As Byte() = RSA.Decrypt(data, False)
         RSA.Clear()
         RSA.Dispose()
         Return New DecryptResult(decyptedData)
      End Function

      ''' <summary>
      ''' Decrypts Base64 string.
      ''' </summary>
      Public Shared Function Decrypt(privateKey As String, str As String) As DecryptResult
         ' Expects Base64 as produced by EncryptResult.AsString; invalid Base64 throws a
         ' FormatException.
         Dim data As Byte() = Convert.FromBase64String(str)
         Return Decrypt(privateKey, data)
      End Function

      ''' <summary>
      ''' RSA example
      ''' </summary>
      Public Class Example
         ''' <summary>
         ''' Creates a new key pair on every call, round-trips a fixed sentence, and adds rows
         ''' through pairs of HTML.AddTD calls: True with a caption, False with its value.
         ''' </summary>
         Public Shared Function GetTable() As Table
            Dim keyPair As KeyPair = CreateKeyPair()
            Dim str As String = "The dog hunts the hunter..."
            Dim encyptResult As EncryptResult = Encrypt(keyPair.PublicKey, str)
            Dim decryptResult As DecryptResult = Decrypt(keyPair.PrivateKey, encyptResult.AsByte)
            Dim table As Table = New Table
            HTML.AddTD(table, True, "Public key")
            HTML.AddTD(table, False, keyPair.PublicKey)
            HTML.AddTD(table, True, "Private key")
            HTML.AddTD(table, False, keyPair.PrivateKey)
            HTML.AddTD(table, True, "Plain text")
            HTML.AddTD(table, False, str)
            HTML.AddTD(table, True, "Encrypted text")
            ' EncryptResult.AsString is already Base64, because ciphertext bytes are not readable
            ' text.
            HTML.AddTD(table, False, encyptResult.AsString)
            HTML.AddTD(table, True, "Encrypted Base64")
            HTML.AddTD(table, True, "Decrypted text")
            HTML.AddTD(table, False, decryptResult.AsString)
            HTML.AddTD(table, True, "Decrypted Base64")
            Return table
         End Function
      End Class

      ''' <summary>
      ''' RSA key pair
      ''' </summary>
      Public Class KeyPair
         Public Property PublicKey As String
         Public Property PrivateKey As String
      End Class

      ''' <summary>
      ''' RSA encrypt result
      ''' </summary>
      Public Class EncryptResult
         ''' <summary>
         ''' AsString here returns Base64, whereas DecryptResult.AsString decodes UTF-8; the same
         ''' property name gives different kinds of output.
         ''' </summary>
         Private _Data As Byte()

         Public Sub New(data As Byte())
            Me._Data = data
         End Sub

         Public ReadOnly Property AsByte() As Byte()
            Get
               Return Me._Data
            End Get
         End Property

         Public ReadOnly Property AsString() As String
            Get
               Return Convert.ToBase64String(Me._Data)
            End Get
         End Property
      End Class

      ''' <summary>
      ''' RSA decrypt result
      ''' </summary>
      Public Class DecryptResult
         Private _Data As Byte()

         Public Sub New(data As Byte())
            Me._Data = data
         End Sub

         Public ReadOnly Property AsByte() As Byte()
            Get
               Return Me._Data
            End Get
         End Property

         Public ReadOnly Property AsString() As String
            Get
               ' UTF-8 decoding matches Encrypt(publicKey, str). Bytes encrypted from another
               ' encoding would come back garbled.
               Return Encoding.UTF8.GetString(Me._Data)
            End Get
         End Property
      End Class
   End Class

   ''' <summary>
   ''' Holds a single configured Aes instance. Each call builds a new transform from it, so every
   ''' call uses the same key and IV, and pEncoding is used for the key, the IV and all string data.
   ''' </summary>
   Public Class AES
      Private pEncryptor As System.Security.Cryptography.Aes
      Private pEncoding As Encoding

      ''' <summary>
      ''' SHA-1 yields 20 bytes. ReDim Preserve keeps the first length bytes, so length 16 gives the
      ''' first 16; a length above 20 pads with zeros.
      ''' </summary>
      Private Function TruncateHash(key As String, length As Integer, enc As Text.Encoding) As Byte()
         Dim sha1Hasher As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
         Dim cleartextBytes As Byte() = enc.GetBytes(key)
         Dim hash As Byte() = sha1Hasher.ComputeHash(cleartextBytes)
         ReDim Preserve hash(length - 1)
         Return hash
      End Function

      Public Sub New(key As String, iv As String, keySize As Integer, encryptionMode As System.Security.Cryptography.CipherMode, enc As Encoding)
         pEncryptor = System.Security.Cryptography.Aes.Create
         pEncoding = enc
         ' 128 is the only AES block size, so the IV must be 16 bytes.
         pEncryptor.BlockSize = 128
         pEncryptor.Mode = encryptionMode
         'ECB mode is supported but comes with caveats (e.g., repeated blocks are the same).
         pEncryptor.KeySize = keySize
         'Several different key lengths are supported.
         pEncryptor.Key = enc.GetBytes(key)
         ' The key bytes are the encoded key string as-is, so they must be 16, 24 or 32 bytes;
         ' setting Key also resets KeySize to that length. The IV likewise must encode to 16
         ' bytes, for example 16 ASCII characters, or the IV setter throws.
         Dim ivBuff As Byte() = enc.GetBytes(iv)
         ' An empty iv string becomes 16 zero bytes, since ReDim ivBuff(15) covers indices 0 to
         ' 15.
         If ivBuff.Length = 0 Then
            ReDim ivBuff(15)
         End If
         pEncryptor.IV = ivBuff
      End Sub

      ''' <summary>
      ''' Aes.Create defaults to PKCS7 padding, so the ciphertext rounds up to the next multiple of
      ''' 16. A 5-byte input gives 16 bytes (24 Base64 characters); exactly 16 bytes gives 32.
      ''' </summary>
      Public Function EncryptData(inputString As String) As String
         Dim dataToEncrypt() As Byte = pEncoding.GetBytes(inputString)
         Dim ms As MemoryStream = New MemoryStream
         Dim cs As CryptoStream = New CryptoStream(ms, pEncryptor.CreateEncryptor(), CryptoStreamMode.Write)
         cs.Write(dataToEncrypt, 0, dataToEncrypt.Length)
         ' FlushFinalBlock writes the padded last block. Reading ms before this call would miss
         ' that block.
         cs.FlushFinalBlock()
         Dim buff As Byte() = ms.ToArray
         ms.Close()
         cs.Close()
         Return Convert.ToBase64String(buff, 0, buff.Length)
      End Function

      Public Function EncryptData(inData() As Byte) As Byte()
         Dim ms As MemoryStream = New MemoryStream
         Dim cs As CryptoStream = New CryptoStream(ms, pEncryptor.CreateEncryptor(), CryptoStreamMode.Write)
         cs.Write(inData, 0, inData.Length)
         cs.FlushFinalBlock()
         Dim buff As Byte() = ms.ToArray
         ms.Close()
         cs.Close()
         Return buff
      End Function

      ''' <summary>
      ''' Decryption failures such as a wrong key, bad padding or a wrong length return text
      ''' starting "[AES DECRYPT ERROR] " instead of throwing. Callers can tell them from plaintext
      ''' only by that prefix.
      ''' </summary>
      Public Function DecryptData(inputString As String) As String
         Dim Stmp As String = ""
         ' Parsed before the Try, so invalid Base64 throws a FormatException to the caller instead
         ' of producing the error text.
         Dim dataToDecrypt() As Byte = Convert.FromBase64String(inputString)
         Dim ms As MemoryStream = New MemoryStream
         Dim cs As CryptoStream = New CryptoStream(ms, pEncryptor.CreateDecryptor(), CryptoStreamMode.Write)
         Try
            cs.Write(dataToDecrypt, 0, dataToDecrypt.Length)
            cs.FlushFinalBlock()
            Dim buff As Byte() = ms.ToArray
            Stmp = pEncoding.GetString(buff, 0, buff.Length)
         Catch ex As Exception
            Stmp = "[AES DECRYPT ERROR] " + ex.Message
         Finally
            ms.Close()
         End Try
         Return Stmp
      End Function

      ''' <summary>
      ''' Returns Nothing instead of throwing when decryption fails, so callers must check for
      ''' Nothing.
      ''' </summary>
      Public Function DecryptData(inData() As Byte) As Byte()
         Dim RtnVal() As Byte = Nothing
         Dim ms As MemoryStream = New MemoryStream
         Dim cs As CryptoStream = New CryptoStream(ms, pEncryptor.CreateDecryptor(), CryptoStreamMode.Write)
         Try
            cs.Write(inData, 0, inData.Length)
            cs.FlushFinalBlock()
            RtnVal = ms.ToArray
         Catch ex As Exception
         Finally
            ms.Close()
         End Try
         Return RtnVal
      End Function

   End Class


   ''' <summary>
   ''' A wrapper around `SHA256` and `SHA512` hash algorithms.
   ''' </summary>
   Public Class SHA
      ''' <summary>
      ''' The length of the `SHA` hash: `SHA-256` or `SHA-512`.
      ''' </summary>
      Public Enum SHALength As Integer
         SHA256 = 256
         SHA512 = 512
      End Enum

      ''' <summary>
      ''' Generates a `SHA-256` to `SHA-512` bit string from an input string.  This one is more popularly used.
      ''' </summary>
      Public Shared Function GenerateSHAString(inString As String, shaLength As SHALength) As String
         ' Empty or Nothing input returns "" rather than the hash of an empty string.
         If (inString = "") Then Return ""
         Dim bytes() As Byte = Encoding.UTF8.GetBytes(inString)
         Dim hash() As Byte = Nothing
         ' Use input string to calculate the SHA hash
         Select Case shaLength
            Case SHALength.SHA256
               Using SHA256Managed As New System.Security.Cryptography.SHA256Managed()
                  hash = SHA256Managed.ComputeHash(bytes)
               End Using
            Case SHALength.SHA512
               Using SHA512Managed As New System.Security.Cryptography.SHA512Managed()
                  hash = SHA512Managed.ComputeHash(bytes)
               End Using
         End Select
         ' Two lowercase hex digits per byte give 64 characters for SHA256 and 128 for SHA512. An
         ' enum value outside the two cases leaves hash as Nothing and returns "".
         Dim hashString As New System.Text.StringBuilder()
         If (Not hash Is Nothing) Then
            For x As Integer = 0 To hash.Length - 1
               hashString.Append(hash(x).ToString("x2"))
            Next
         End If
         Return hashString.ToString()
      End Function

   End Class


   ''' <summary>
   ''' DES Encryption and Decryption - Built From Code Found At MSDN
   ''' </summary>
   Public Class DES
      ' Requires 64-bit key (8 bytes); replace this placeholder with the real key
      Private Shared KEY_64() As Byte = {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
      ''' <summary>
      ''' Both methods share these arrays, so DES_Decrypt reverses text made by DES_Encrypt while
      ''' the arrays are unchanged. DES uses 8-byte blocks, hence the 8-byte IV.
      ''' </summary>
      Private Shared IV_64() As Byte = {&H0, &H1, &H2, &H3, &H4, &H5, &H6, &H7} 'Must be exactly 8 bytes in length

      ''' <summary>
      ''' DES Encryption Using KEY_64 And IV_64
      ''' </summary>
      Public Shared Function DES_Encrypt(ByVal value As String) As String
         ' Empty or Nothing input returns "" without encrypting.
         Dim sEncrypted As String = ""
         If value <> "" Then
            Dim DES As New System.Security.Cryptography.DESCryptoServiceProvider
            Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = DES.CreateEncryptor(KEY_64, IV_64)
            Dim MStream As New MemoryStream()
            Dim CStream As New CryptoStream(MStream, DESEncrypter, CryptoStreamMode.Write)
            ' The StreamWriter writes UTF-8. Its Flush must come before FlushFinalBlock; otherwise
            ' characters still buffered in the writer would be missing from the ciphertext.
            Dim SWriter As New StreamWriter(CStream)
            SWriter.Write(value)
            SWriter.Flush()
            CStream.FlushFinalBlock()
            MStream.Flush()
            ' GetBuffer returns the stream's internal array, which can be longer than the data, so
            ' the Length argument trims it. For example, "abc" is 3 bytes, padded to one 8-byte
            ' block, giving 12 Base64 characters.
            sEncrypted = Convert.ToBase64String(MStream.GetBuffer(), 0, CInt(MStream.Length()))
         End If
         Return sEncrypted
      End Function

      ''' <summary>
      ''' DES Decryption Using KEY_64 And IV_64
      ''' </summary>
      Public Shared Function DES_Decrypt(ByVal value As String) As String
         Dim sDecrypted As String = ""
         If value <> "" Then
            Dim DES As New System.Security.Cryptography.DESCryptoServiceProvider
            Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = DES.CreateDecryptor(KEY_64, IV_64)
            ' In Read mode the CryptoStream decrypts as the StreamReader pulls bytes. Invalid
            ' Base64, a wrong key or bad padding throws, and nothing here catches it.
            Dim Buffer As Byte() = Convert.FromBase64String(value)
            Dim MStream As New MemoryStream(Buffer)
            Dim CStream As New CryptoStream(MStream, DESDecrypter, CryptoStreamMode.Read)
            Dim SReader As New StreamReader(CStream)
            sDecrypted = SReader.ReadToEnd()
         End If
         Return sDecrypted
      End Function

   End Class ' End Class DES


   ''' <summary>
   ''' Triple DES Encryption And Decryption - Built From Code Found At MSDN
   ''' </summary>
   Public Class TripleDES

      ''' <summary>
      ''' Encrypt Buffer
      ''' </summary>
      Public Shared Function EncryptBuffer(ByVal inBuff() As Byte, salt As String) As Byte()

         ' The key is the MD5 digest of the UTF-8 salt, 16 bytes, which TripleDES accepts as a
         ' two-key key. The same salt always yields the same key.
         Dim hashMD5 As New MD5CryptoServiceProvider
         Dim keyByte() As Byte = hashMD5.ComputeHash(Encoding.UTF8.GetBytes(salt))
         hashMD5.Clear()

         Dim tdesProvider As New TripleDESCryptoServiceProvider
         tdesProvider.Key = keyByte
         ' ECB uses no IV, so identical 8-byte plaintext blocks produce identical ciphertext
         ' blocks, and equal inputs with equal salts give equal outputs.
         tdesProvider.Mode = CipherMode.ECB
         tdesProvider.Padding = PaddingMode.PKCS7

         Dim encryptIt As ICryptoTransform = tdesProvider.CreateEncryptor()
         ' PKCS7 pads to the next multiple of 8: 10 bytes become 16, and 8 bytes also become 16.
         Dim cipherBytes() As Byte = encryptIt.TransformFinalBlock(inBuff, 0, inBuff.Length)
         tdesProvider.Clear()


         Return cipherBytes
      End Function

      ''' <summary>
      ''' Decrypt Buffer
      ''' </summary>
      Public Shared Function DecryptBuffer(ByVal inBuff() As Byte, salt As String) As Byte()

         Dim hashMD5 As New MD5CryptoServiceProvider
         Dim keyByte() As Byte = hashMD5.ComputeHash(Encoding.UTF8.GetBytes(salt))
         hashMD5.Clear()

         Dim tdesProvider As New TripleDESCryptoServiceProvider
         tdesProvider.Key = keyByte
         tdesProvider.Mode = CipherMode.ECB
         tdesProvider.Padding = PaddingMode.PKCS7

         Dim decryptIt As ICryptoTransform = tdesProvider.CreateDecryptor()
         ' A wrong salt usually fails the padding check and throws a CryptographicException, which
         ' is not caught here.
         Dim cipherBytes() As Byte = decryptIt.TransformFinalBlock(inBuff, 0, inBuff.Length)
         tdesProvider.Clear()

         Return cipherBytes
      End Function


   End Class ' End Class TripleDES


   ''' <summary>
   ''' A wrapper around the `MD5` algorithm
   ''' </summary>
   Public Class MD5
      ''' <summary>
      ''' Generates a `MD5` string from an input string.  The `MD5` string can be returned in `Upper` or `Lower` case...
      ''' </summary>
      Public Shared Function MD5Hash(ByVal inString As String, Optional format As MD5Format = MD5Format.Lower) As String

         ' Empty or Nothing input returns "" instead of the hash of empty data.
         If (inString = "") Then Return ""

         ' ASCII encoding replaces each character above 127 with '?', so "é" and "?" hash the
         ' same. Results match UTF-8 hashing only for pure ASCII input.
         Dim sBytes() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(inString)
         Dim HashValue() As Byte

         Dim hasher As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
         HashValue = hasher.ComputeHash(sBytes)

         Dim result As New StringBuilder
         ' Always 32 hex characters, two per byte of the 16-byte digest.
         Dim fmt As String = CStr(IIf(format = MD5Format.Lower, "x2", "X2"))
         Dim Value As Byte
         For Each Value In HashValue
            result.Append(Value.ToString(fmt))
         Next Value
         Return result.ToString
      End Function

      ''' <summary>
      ''' Control the return of the `MD5` hash in `Upper` or `Lower` format
      ''' </summary>
      Public Enum MD5Format
         ''' <summary>
         ''' The MD5 hash will be Lower case
         ''' </summary>
         Lower = 0
         ''' <summary>
         ''' The MD5 hash will be Upper case
         ''' </summary>
         Upper = 1
      End Enum

   End Class


   ''' <summary>
   ''' A wrapper around the `Crc32` algorithms
   ''' </summary>
   Public Class Crc32
      ''' <summary>
      ''' The shared constructor fills this 256-entry table once, before the first call to
      ''' ComputeChecksum.
      ''' </summary>
      Private Shared table As UInteger()

      ''' <summary>
      ''' Builds the lookup table used to compute the `CRC-32` code of a byte array
      ''' </summary>
      Shared Sub New()
         ' Each entry is the byte value i shifted right eight times, XORed with the polynomial
         ' whenever the low bit is 1; table(0) is therefore 0.
         Dim crc32Polynomial As UInteger = &HEDB88320UI 'equals 3988292384
         table = New UInteger(0 To 255) {}
         Dim temp As UInteger = 0UI
         For i As UInteger = 0UI To CUInt(table.Length - 1)
            temp = i
            For j As Integer = 8 To 1 Step -1
               If (temp And 1UI) = 1UI Then
                  temp = (temp >> 1) Xor crc32Polynomial
               Else
                  temp >>= 1
               End If
            Next
            table(CInt(i)) = temp
         Next
      End Sub

      ''' <summary>
      ''' Computes the `UInt` Checksum of a byte array
      ''' </summary>
      Public Shared Function ComputeChecksum(ByVal bytes As Byte()) As UInteger
         ' Starting from all ones and inverting at the end gives the standard CRC-32: ASCII
         ' "123456789" yields &HCBF43926. An empty array returns Not &HFFFFFFFF, which is 0.
         Dim crc As UInteger = &HFFFFFFFFUI
         For i As Integer = 0 To bytes.Length - 1
            ' The low byte of crc XORed with the input byte picks the table entry; the &HFF mask
            ' keeps CByte within 0 to 255.
            Dim index As Byte = CByte(((crc) And &HFFUI) Xor bytes(i))
            crc = ((crc >> 8) Xor table(index))
         Next
         Return Not crc
      End Function
   End Class

   ''' <summary>
   ''' Provides methods that encrypt or decrypt string data using XOR boolean operator algorithm.
   ''' </summary>
   Public Class XOREncrypt
      ''' <summary>
      ''' `XOR` encryption of a string
      ''' </summary>
      Public Shared Function XOR_encrypt(ByVal inString As String, ByVal key As String) As String
         ' The key collapses to the sum of its character codes, and only that sum Mod 256 is used,
         ' so every character is XORed with one byte. For key "AB", 65 + 66 = 131, and 'A' (65)
         ' Xor 131 = 194. Applying the function again with the same key restores the text. key
         ' must not be Nothing, because key.Length is read.
         Dim lastKey As Integer = 0
         For f As Integer = 0 To key.Length - 1
            lastKey = lastKey + Asc(key.Substring(f, 1))
         Next
         Dim lenStr As Integer = Len(inString)
         Dim temp As New StringBuilder()
         For i As Integer = 1 To lenStr
            ' An empty key or a sum divisible by 256 gives 0, so the text comes back unchanged.
            temp.Append(Chr((lastKey Mod 256) Xor Asc(Mid(inString, i, 1))))
         Next i
         Return temp.ToString
      End Function
   End Class

   ''' <summary>
   ''' A wrapper around the `BlowFish` crypto library
   ''' </summary>
   Public Class BlowFish
     ''' <summary>
     ''' Any exception is swallowed and Nothing is returned, so callers must check for Nothing.
     ''' </summary>
     Public Shared Function Decrypt(inBytes() As Byte, saltKey As String) As Byte()
         Dim RtnBytes() As Byte = Nothing
         Dim bfCryptor As New Global.HelpersBrileVia.Blowfish
         Try
             Dim keyBytes() As Byte = bfCryptor.cv_BytesFromString(saltKey)
             bfCryptor.blf_KeyInit(keyBytes)
             bfCryptor.blf_DecryptBytes(inBytes)
             ' Returns the same array object as inBytes, not a new one, so whatever
             ' blf_DecryptBytes did to it is visible through the caller's reference too.
             RtnBytes = inBytes
         Catch ex As Exception
         End Try
         Return RtnBytes
     End Function
     ''' <summary>
     ''' Same shape as Decrypt: one helper instance per call, Nothing on any exception, and the
     ''' returned array is the caller's own inBytes.
     ''' </summary>
     Public Shared Function Encrypt(inBytes() As Byte, saltKey As String) As Byte()
         Dim RtnBytes() As Byte = Nothing
         Dim bfCryptor As New Global.HelpersBrileVia.Blowfish
         Try
             Dim keyBytes() As Byte = bfCryptor.cv_BytesFromString(saltKey)
             bfCryptor.blf_KeyInit(keyBytes)
             bfCryptor.blf_EncryptBytes(inBytes)
             RtnBytes = inBytes
         Catch ex As Exception
         End Try
         Return RtnBytes
     End Function

 End Class


   ''' <summary>
   ''' A wrapper around the `NinjaComTools` COM object.
   ''' </summary>
   Public Class NinjaToolsXWCG

      ''' <summary>
      ''' Encrypts a string with the `NinjaComTools` COM object
      ''' </summary>
      Public Shared Function EncryptString(ByVal PlainStr As String, SaltKey As String) As String
         ' A new COM object is created per call, and its exceptions propagate to the caller
         ' uncaught.
         Dim oEnc As NinjaTools.NinjaComTools = New NinjaTools.NinjaComTools
         Return oEnc.EncryptString(PlainStr, SaltKey)
      End Function

      ''' <summary>
      ''' Decrypts a string with the `NinjaComTools` COM object
      ''' </summary>
      Public Shared Function DecryptString(ByVal EncryptedStr As String, SaltKey As String) As String
         Dim oEnc As NinjaTools.NinjaComTools = New NinjaTools.NinjaComTools
         Return oEnc.DecryptString(EncryptedStr, SaltKey)
      End Function

      ''' <summary>
      ''' Encrypts a buffer with the `NinjaComTools` COM object
      ''' </summary>
      Public Shared Function EncryptBuffer(ByVal inBuff() As Byte, salt As String) As Byte()

         Dim rtnBuff() As Byte
         Dim oEnc As NinjaTools.NinjaComTools = New NinjaTools.NinjaComTools
         ' The output is preallocated to the input length; empty input gives ReDim (0 To -1), a
         ' zero-length array. rtnBuff is returned as-is after the COM call.
         ReDim rtnBuff(0 To inBuff.Length - 1)

         oEnc.EncryptBuffer(inBuff, rtnBuff, salt, NinjaTools.BufferCryptType.bctBlowFish)
         Return rtnBuff
      End Function

      ''' <summary>
      ''' Decrypts a buffer with the `NinjaComTools` COM object
      ''' </summary>
      Public Shared Function DecryptBuffer(ByVal inBuff() As Byte, salt As String) As Byte()

         Dim rtnBuff() As Byte
         Dim oEnc As NinjaTools.NinjaComTools = New NinjaTools.NinjaComTools
         ReDim rtnBuff(0 To inBuff.Length - 1)

         ' bctBlowFish is passed in both directions, so DecryptBuffer expects output from
         ' EncryptBuffer with the same salt.
         oEnc.DecryptBuffer(inBuff, rtnBuff, salt, NinjaTools.BufferCryptType.bctBlowFish)
         Return rtnBuff
      End Function

   End Class

End Class
