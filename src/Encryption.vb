' Encrypts and decrypts strings symmetrically, using a passphrase, salt and IV held in shared
' fields. Encrypt and Decrypt each derive the same key from those fields with Rfc2898DeriveBytes
' and run Rijndael in CBC mode over UTF-8 bytes. Ciphertext travels as Base64, so Decrypt only
' reverses text that Encrypt produced with identical field values.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public NotInheritable Class Encryption
  Private Shared passPhrase As String = "<PASS_PHRASE>"
  Private Shared saltValue As String = "<SALT_VALUE>"
  Private Shared hashAlgorithm As String = "MD5"
  Private Shared passwordIterations As Integer = 5
  ''' <summary>
  ''' Its ASCII bytes become the CBC IV, so it must encode to exactly 16 bytes, the default Rijndael
  ''' block size, or creating the transform throws.
  ''' </summary>
  Private Shared initVector As String = "<INIT_VECTOR_16>" ' 16 bytes
  ''' <summary>
  ''' Key length in bits; divided by 8 it gives the number of bytes requested from the key
  ''' derivation, 32 here.
  ''' </summary>
  Private Shared keySize As Integer = 256 ' can be 192 or 128

  Private Sub New()

  End Sub

  Public Shared Function Encrypt(plaintext As String) As String
    Dim plainTextBytes As Byte()
    Dim memoryStream As MemoryStream
    Dim cryptoStream As CryptoStream
    Dim rijndaelManaged As RijndaelManaged
    Dim encryptor As ICryptoTransform
    Dim saltValueBytes As Byte()
    Dim initVectorBytes As Byte()
    Dim password As Rfc2898DeriveBytes
    Dim cipherTextBytes As Byte()
    Dim keyBytes As Byte()
    Dim cipherText As String
    saltValueBytes = Encoding.ASCII.GetBytes(saltValue)
    initVectorBytes = Encoding.ASCII.GetBytes(initVector)
    plainTextBytes = Encoding.UTF8.GetBytes(plaintext)
    password = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
    keyBytes = password.GetBytes(keySize \ 8)
    rijndaelManaged = New RijndaelManaged()
    rijndaelManaged.Mode = CipherMode.CBC
    encryptor = rijndaelManaged.CreateEncryptor(keyBytes, initVectorBytes)
    memoryStream = New MemoryStream()
    cryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
    cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
    ' FlushFinalBlock writes the padded last block, and reading the stream before it would lose
    ' that block. With the default PKCS7 padding, a 5-byte input becomes 16 bytes (24 Base64
    ' characters) and a 16-byte input becomes 32 bytes.
    cryptoStream.FlushFinalBlock()
    cipherTextBytes = memoryStream.ToArray()
    memoryStream.Close()
    cryptoStream.Close()
    cipherText = Convert.ToBase64String(cipherTextBytes)
    Return cipherText
  End Function

  Public Shared Function Decrypt(cipherText As String) As String
    Dim cipherTextBytes As Byte()
    Dim memoryStream As MemoryStream
    Dim cryptoStream As CryptoStream
    Dim rijndaelManaged As RijndaelManaged
    Dim decryptor As ICryptoTransform
    Dim saltValueBytes As Byte()
    Dim initVectorBytes As Byte()
    Dim password As Rfc2898DeriveBytes
    Dim decryptedBytes As Byte()
    Dim decryptedByteCount As Integer
    Dim plaintext As String
    Dim keyBytes As Byte()
    saltValueBytes = Encoding.ASCII.GetBytes(saltValue)
    initVectorBytes = Encoding.ASCII.GetBytes(initVector)
    ' Input that is not valid Base64 throws FormatException here; nothing in this class catches
    ' errors, so they reach the caller.
    cipherTextBytes = Convert.FromBase64String(cipherText)
    password = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
    keyBytes = password.GetBytes(keySize \ 8)
    rijndaelManaged = New RijndaelManaged()
    rijndaelManaged.Mode = CipherMode.CBC
    decryptor = rijndaelManaged.CreateDecryptor(keyBytes, initVectorBytes)
    memoryStream = New MemoryStream(cipherTextBytes)
    cryptoStream = New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
    ' Decrypted text is never longer than the ciphertext, so a buffer of the ciphertext's length
    ' is enough; decryptedByteCount then trims it to the bytes actually read.
    decryptedBytes = New Byte(cipherTextBytes.Length - 1) {}
    decryptedByteCount = cryptoStream.Read(decryptedBytes, 0, decryptedBytes.Length)
    memoryStream.Close()
    cryptoStream.Close()
    plaintext = Encoding.UTF8.GetString(decryptedBytes, 0, decryptedByteCount)
    Return plaintext
  End Function
End Class
