Imports System.Security.Cryptography
Imports System.Text

Public Class CryptorEngine

   ''' <summary>
   ''' Encrypt and Decrypt are inverses only when both are called with the same useHashing value,
   ''' since the flag decides which key bytes TripleDES receives.
   ''' </summary>
   Public Shared Function Encrypt(ByVal toEncrypt As String, ByVal useHashing As Boolean) As String
      Return EncryptExtracted(toEncrypt, useHashing)
   End Function

   Private Shared Function EncryptExtracted(ByVal toEncrypt As String, ByVal useHashing As Boolean) As String

      Dim keyArray As Byte()
      ' Worked example: "abc" gives 3 UTF-8 bytes, PKCS7 pads them to one 8-byte TripleDES block,
      ' and the Base64 of 8 bytes is 12 characters.
      Dim toEncryptArray As Byte() = UTF8Encoding.UTF8.GetBytes(toEncrypt)

      Dim key As String = My.Resources.sk

      ' Hashing turns the resource string into a 16-byte MD5 digest, an accepted TripleDES key
      ' length; without it the raw UTF-8 bytes must already be 16 or 24 bytes long or setting Key
      ' throws.
      If useHashing Then
         Dim hashmd5 As New MD5CryptoServiceProvider
         keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key))

         hashmd5.Clear()
      Else
         keyArray = UTF8Encoding.UTF8.GetBytes(key)
      End If

      Dim tdes As New TripleDESCryptoServiceProvider
      tdes.Key = keyArray
      ' ECB takes no IV, so the key is the only shared setting that Decrypt has to reproduce.
      tdes.Mode = CipherMode.ECB
      tdes.Padding = PaddingMode.PKCS7

      Dim cTransform As ICryptoTransform = tdes.CreateEncryptor()

      Dim resultArray As Byte() = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length)
      tdes.Clear()

      Return Convert.ToBase64String(resultArray, 0, resultArray.Length)
   End Function

   Public Shared Function Decrypt(ByVal cipherString As String, ByVal useHashing As Boolean) As String
      Return DecryptExtracted(cipherString, useHashing)
   End Function

   Private Shared Function DecryptExtracted(ByVal cipherString As String, ByVal useHashing As Boolean) As String

      ' Input that is not Base64 throws FormatException here; a wrong key or corrupted bytes
      ' instead fail the padding check in TransformFinalBlock with a CryptographicException.
      Dim cipherBytes As Byte() = Convert.FromBase64String(cipherString)

      Dim keyArray As Byte()

      Dim key As String = My.Resources.sk
      If useHashing Then
         Dim hashmd5 As New MD5CryptoServiceProvider
         keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key))

         hashmd5.Clear()
      Else
         keyArray = UTF8Encoding.UTF8.GetBytes(key)
      End If
      Dim tdes As New TripleDESCryptoServiceProvider
      tdes.Key = keyArray
      tdes.Mode = CipherMode.ECB
      tdes.Padding = PaddingMode.PKCS7

      Dim cTransform As ICryptoTransform = tdes.CreateDecryptor()
      Dim resultArray As Byte() = cTransform.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length)
      tdes.Clear()

      Return UTF8Encoding.UTF8.GetString(resultArray)
   End Function

End Class
