Imports Xunit

Public Class EncryptionTests

  <Fact>
  Public Sub DecryptReturnsTheTextThatEncryptHid()
    ' The text is longer than one block and holds a non-ASCII letter, so the round trip also
    ' covers multi-block input and character encoding.
    Dim sPlain As String = "a password longer than one block, with ü"
    Dim sCipher As String = Encryption.Encrypt(sPlain)
    Assert.NotEqual(sPlain, sCipher)
    Assert.Equal(sPlain, Encryption.Decrypt(sCipher))
  End Sub

  <Fact>
  Public Sub DecryptRefusesTextThatIsNotBase64()
    Assert.Throws(Of FormatException)(Function() Encryption.Decrypt("not base64!"))
  End Sub

End Class
