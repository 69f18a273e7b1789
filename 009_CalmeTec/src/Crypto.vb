Imports System.Security
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
''' <summary>
''' Encrypt and Decrypt are a pair: the hash, iteration count, initialization vector, key size and
''' mode below, together with the CryptoVar passphrase and salt, must be identical in both, or
''' previously stored ciphertext such as the DBPasswordC setting no longer decrypts.
''' </summary>
Public Class Crypto

    '#################################################################################
    '#################################################################################
    'ENCRYPT A STRING
    '#################################################################################
    '#################################################################################
    Public Shared Function Encrypt(ByVal plainText As String) As String
        ' Convert strings into byte arrays.
        ' Let us assume that strings only contain ASCII codes.
        ' If strings include Unicode characters, use Unicode, UTF7, or UTF8
        ' encoding.
        Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plainText)

        ' Convert our plaintext into a byte array.
        ' Let us assume that plaintext contains UTF8-encoded characters.

        ' First, we must create a password, from which the key will be derived.
        ' This password will be generated from the specified passphrase and 
        ' salt value. The password will be created using the specified hash 
        ' algorithm. Password creation can be done in several iterations.

        Dim hashAlgorithm As String = "SHA1"
        ' PasswordDeriveBytes hashes passphrase and salt with SHA1 this many times; any change
        ' here yields a different key for every value.
        Dim passwordIterations As Integer = 2
        ' Must stay exactly 16 ASCII characters: 16 bytes match the 128-bit Rijndael block that
        ' CBC needs as its initialization vector.
        Dim initVector As String = "@12BCD34E5F6G78H"
        ' 256 bits asks PasswordDeriveBytes for 32 key bytes (256 / 8), which selects a 256-bit
        ' Rijndael key.
        Dim keySize As Integer = 256

        ' Convert the initialization vector into a byte array.
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)

        ' First, we must create a password, from which the key will be 
        ' derived. This password will be generated from the specified 
        ' passphrase and salt value. The password will be created using
        ' the specified hash algorithm. Password creation can be done in
        ' several iterations.
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(CryptoVar.saltValue)
        Dim password As New PasswordDeriveBytes(CryptoVar.passPhrase, _
          saltValueBytes, hashAlgorithm, _
          passwordIterations)

        ' Use the password to generate pseudo-random bytes for the encryption
        ' key. Specify the size of the key in bytes (instead of bits).
        Dim keyBytes As Byte() = password.GetBytes(CInt(keySize / 8))

        ' Create uninitialized Rijndael encryption object.
        Dim symmetricKey As New RijndaelManaged()
        ' FlushFinalBlock adds the default PKCS7 padding, so the ciphertext is the input rounded
        ' up to the next multiple of 16 bytes: 5 bytes become 16, and 16 bytes become 32.
        symmetricKey.Mode = CipherMode.CBC

        ' Generate encryptor from the existing key bytes and initialization 
        ' vector. Key size will be defined based on the number of the key 
        ' bytes.
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor( _
          keyBytes, _
          initVectorBytes)

        ' Define memory stream which will be used to hold encrypted data.
        Dim memoryStream As New MemoryStream()

        ' Define crypto stream which will be used to encrypt data.
        Dim cryptoStream As New CryptoStream(memoryStream, _
          encryptor, _
          CryptoStreamMode.Write)

        ' Start encrypting.
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)

        ' Finish encrypting.
        cryptoStream.FlushFinalBlock()

        ' Convert our encrypted data from a memory stream into a byte array.
        Dim cipherTextBytes As Byte() = memoryStream.ToArray()

        ' Close both streams.
        memoryStream.Close()
        ' The byte array was already copied out of the memory stream, so closing both streams here
        ' loses nothing.
        cryptoStream.Close()

        ' Convert encrypted data into a base64-encoded string.
        Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)

        ' Return encrypted string.
        Encrypt = cipherText

    End Function

    '#################################################################################
    '#################################################################################
    'DECRYPT A STRING
    '#################################################################################
    '#################################################################################
    Public Shared Function Decrypt(ByVal cipherText As String) As String
        ' Convert strings defining encryption key characteristics into byte
        ' arrays. Let us assume that strings only contain ASCII codes.
        ' If strings include Unicode characters, use Unicode, UTF7, or UTF8
        ' encoding.
        ' Convert our ciphertext into a byte array.
        Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

        ' First, we must create a password, from which the key will be derived.
        ' This password will be generated from the specified passphrase and 
        ' salt value. The password will be created using the specified hash 
        ' algorithm. Password creation can be done in several iterations.

        Dim hashAlgorithm As String = "SHA1"
        ' Must equal the count in Encrypt. Text that is not Base64 throws a FormatException above,
        ' and a wrong key or damaged data fails padding removal while reading; neither is caught
        ' here.
        Dim passwordIterations As Integer = 2

        ' Initialization vector. 
        ' It must be a 16-byte ASCII value (which translates to 16 characters, 
        ' since 1 byte = 1 ASCII character).
        Dim initVector As String = "@12BCD34E5F6G78H"

        ' Must equal the key size in Encrypt, giving the same 32 key bytes.
        Dim keySize As Integer = 256

        ' Convert the initialization vector into a byte array.
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)

        ' First, we must create a password, from which the key will be 
        ' derived. This password will be generated from the specified 
        ' passphrase and salt value. The password will be created using
        ' the specified hash algorithm. Password creation can be done in
        ' several iterations.
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(CryptoVar.saltValue)
        Dim password As New PasswordDeriveBytes(CryptoVar.passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

        ' Use the password to generate pseudo-random bytes for the encryption
        ' key. Specify the size of the key in bytes (instead of bits).
        Dim keyBytes As Byte() = password.GetBytes(CInt(keySize / 8))

        ' Create uninitialized Rijndael encryption object.
        Dim symmetricKey As New RijndaelManaged()

        ' Define cipher mode.
        symmetricKey.Mode = CipherMode.CBC

        ' Generate decryptor from the existing key bytes and initialization 
        ' vector. Key size will be defined based on the number of the key 
        ' bytes.
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor( _
          keyBytes, _
          initVectorBytes)

        ' Define memory stream which will be used to hold encrypted data.
        Dim memoryStream As New MemoryStream(cipherTextBytes)

        ' Define crypto stream which will be used to decrypt data.
        Dim cryptoStream As New CryptoStream(memoryStream, _
          decryptor, _
          CryptoStreamMode.Read)

        ' Since at this point we don't know what the size of decrypted data
        ' will be, allocate the buffer long enough to hold ciphertext;
        ' plaintext is never longer than ciphertext.
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}

        ' Start decrypting.
        Dim decryptedByteCount As Integer = 0
        Dim bytesRead As Integer
        Do
            bytesRead = cryptoStream.Read(plainTextBytes, _
              decryptedByteCount, _
              plainTextBytes.Length - decryptedByteCount)
            decryptedByteCount += bytesRead
        Loop While bytesRead > 0

        ' Close both streams.
        memoryStream.Close()
        ' Only decryptedByteCount bytes are converted, not the whole buffer. The buffer is one
        ' byte longer than the ciphertext because New Byte(n) has upper bound n.
        cryptoStream.Close()

        ' Convert decrypted data into a string. 
        ' Let us assume that the original plaintext string was UTF8-encoded.
        Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, _
          0, _
          decryptedByteCount)

        ' Return decrypted string.
        Return plainText

    End Function


End Class
