Imports Xunit

Public Class CipherTests
    <Theory>
    <InlineData("petty cash 1500.00")>
    <InlineData("Piñas – ₱ 250")>
    Public Sub EncryptThenDecryptGivesTheTextBack(plain As String)
        Dim cipherText = clsJCypher.StringCipher.Encrypt(plain, "branch-key")
        ' The cipher text must differ from the plain text, and non-ASCII characters must survive
        ' the round trip.
        Assert.NotEqual(plain, cipherText)
        Assert.Equal(plain, clsJCypher.StringCipher.Decrypt(cipherText, "branch-key"))
    End Sub
End Class
