Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace App.Security
Friend NotInheritable Class StringCipher
    ''' <summary>
    ''' The one TripleDES provider holds the key and IV set in the constructor. Encrypt and Decrypt
    ''' both use it, so one instance decrypts what it encrypted.
    ''' </summary>
    Dim tripleDesProvider As New TripleDESCryptoServiceProvider
    Protected Friend Sub New(ByVal key As [String])
        ' Key and IV both come from DeriveKey. Each byte length is the provider's bit size divided
        ' by a constant. The IV input is a fixed empty string, so it does not depend on the key
        ' argument.
        tripleDesProvider.Key = DeriveKey(key, tripleDesProvider.KeySize \ Constants.GetInteger(752))
        tripleDesProvider.IV = DeriveKey("", tripleDesProvider.BlockSize \ Constants.GetInteger(756))
    End Sub
    ''' <summary>
    ''' DeriveKey hashes the UTF-16 bytes of the text with SHA-1. ReDim Preserve then cuts the
    ''' 20-byte hash, or pads it with zeros, to the length adjusted by two constants.
    ''' </summary>
    Protected Friend Function DeriveKey(ByVal key As [String], ByVal length As Integer) As Byte()
        Dim hasher As New SHA1CryptoServiceProvider()
        Dim keyBytes As Byte() = Encoding.Unicode.GetBytes(key)
        Dim hash As Byte() = hasher.ComputeHash(keyBytes)
        ReDim Preserve hash(length - Constants.GetInteger(728) + Constants.GetInteger(732) - 1)
        Return hash
    End Function
    Protected Friend Function Encrypt(ByVal plainText As [String]) As [String]
        ' Encoding.Unicode here must match the GetString call in Decrypt, or decrypted text comes
        ' back garbled.
        Dim plainBytes As Byte() = Encoding.Unicode.GetBytes(plainText)
        Dim output As New MemoryStream()
        Dim encryptStream As New CryptoStream(output, tripleDesProvider.CreateEncryptor(), CType(Constants.GetInteger(736), CryptoStreamMode))
        encryptStream.Write(plainBytes, CInt(Constants.GetInteger(740)), plainBytes.Length)
        ' FlushFinalBlock writes the padded last block. Without it, the final block is missing
        ' from the output.
        encryptStream.FlushFinalBlock()
        Return Convert.ToBase64String(output.ToArray())
    End Function
    Protected Friend Function Decrypt(ByVal encryptedText As [String]) As [String]
        ' Any failure, such as bad Base64, a wrong key or bad padding, returns an empty string
        ' instead of throwing.
        Try
            Dim encryptedBytes As Byte() = Convert.FromBase64String(encryptedText)
            Dim output As New MemoryStream()
            Dim decryptStream As New CryptoStream(output, tripleDesProvider.CreateDecryptor(), CType(Constants.GetInteger(744), CryptoStreamMode))
            decryptStream.Write(encryptedBytes, CInt(Constants.GetInteger(748)), encryptedBytes.Length)
            decryptStream.FlushFinalBlock()
            Return Encoding.Unicode.GetString(output.ToArray())
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
End Namespace
