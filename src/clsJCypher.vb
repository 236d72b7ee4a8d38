Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Linq
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography

''' <summary>
''' Holds only the nested StringCipher, whose members are all Shared.
''' </summary>
Public Class clsJCypher
    Public NotInheritable Class StringCipher
        ' This constant is used to determine the keysize of the encryption algorithm in bits.
        ' We divide this by 8 within the code below to get the equivalent number of bytes.
        Private Const keysize As Integer = 256

        ''' <summary>
        ''' Encrypt and Decrypt both use this fixed IV, so the same plaintext with the same
        ''' passphrase always gives the same ciphertext.
        ''' </summary>
        Private Const initVector As String = "IVPLACEHOLDER123"

        ''' <summary>
        ''' The private constructor stops the class from being created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Derives a key from the passphrase with PasswordDeriveBytes and no salt, then encrypts
        ''' the UTF-8 bytes in CBC mode with the default PKCS7 padding, and returns Base64. Decrypt
        ''' needs the same passphrase.
        ''' </summary>
        Shared Function Encrypt(ByVal plainText As String, ByVal passPhrase As String) As String
            Dim InitVectorBytes = System.Text.Encoding.UTF8.GetBytes(initVector)
            Dim plainTextBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(plainText)
            Dim password As New PasswordDeriveBytes(passPhrase, Nothing)
            ' keysize / 8 is 256 / 8 = 32, so the key is 256 bits; Rijndael keeps its default
            ' 128-bit block.
            Dim keyBytes() As Byte = password.GetBytes(keysize / 8)
            Dim symmetricKey As New RijndaelManaged()
            symmetricKey.Mode = CipherMode.CBC
            Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, InitVectorBytes)
            Dim memoryStream As New IO.MemoryStream
            Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
            ' FlushFinalBlock writes the padded last block; without it, the final bytes would be
            ' missing from memoryStream.
            cryptoStream.FlushFinalBlock()
            Dim cipherTextBytes() As Byte = memoryStream.ToArray()
            memoryStream.Close()
            cryptoStream.Close()
            Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
            Return cipherText
        End Function

        ''' <summary>
        ''' Reverses Encrypt: it decodes the Base64, derives the same 32-byte key, and decrypts
        ''' through a reading CryptoStream.
        ''' </summary>
        Shared Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String) As String

            Dim InitVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)
            Dim cipherTextBytes() As Byte = Convert.FromBase64String(cipherText)
            Dim password As New PasswordDeriveBytes(passPhrase, Nothing)
            Dim keyBytes() As Byte = password.GetBytes(keysize / 8)

            Dim symmetricKey As New RijndaelManaged()
            symmetricKey.Mode = CipherMode.CBC
            Dim decryptor As ICryptoTransform = _
                symmetricKey.CreateDecryptor(keyBytes, InitVectorBytes)

            Dim memoryStream As New IO.MemoryStream(cipherTextBytes)
            Dim cryptoStream As New CryptoStream(memoryStream, _
                                                 decryptor, _
                                                 CryptoStreamMode.Read)

            ' Padding makes the ciphertext at least as long as the plaintext, so a buffer the size
            ' of the ciphertext is enough. decryptedByteCount then limits the text conversion to
            ' the bytes actually produced.
            Dim plainTextBytes(cipherTextBytes.Length - 1) As Byte
            Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, _
                                                                  0, _
                                                                  plainTextBytes.Length)
            memoryStream.Close()
            cryptoStream.Close()
            Dim plainText As String = Text.Encoding.UTF8.GetString(plainTextBytes, _
                                                                   0, _
                                                                   decryptedByteCount)

            Return plainText
        End Function
    End Class
End Class
