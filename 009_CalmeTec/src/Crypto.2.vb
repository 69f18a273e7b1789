Imports System.Security.Cryptography
Imports System.Text

Public Class Crypto

    ''' <summary>
    ''' Created once per instance in the constructor; SetKey and SetIV reload the key and IV before
    ''' every encryption or decryption.
    ''' </summary>
    Private DES As TripleDESCryptoServiceProvider
    Private MD5 As MD5CryptoServiceProvider
    Private bytKey() As Byte ' 24 chars long
    Private bytIV() As Byte ' 8 chars long


    ''' <summary>
    ''' Both passphrases are hashed into the key and IV on each call, so Encrypt and Decrypt only
    ''' round-trip while these values stay unchanged.
    ''' </summary>
    Private Shared m_Provider As String = "YOUR_ENCRYPTION_KEY"
    Private Shared m_IV As String = "YOUR_ENCRYPTION_IV"


    ''' <summary>
    ''' Private, so instances exist only inside the shared Encrypt and Decrypt.
    ''' </summary>
    Private Sub New()
        DES = New TripleDESCryptoServiceProvider()
        MD5 = New MD5CryptoServiceProvider()
    End Sub


    Private Function Md5Hash(ByVal Value As String) As Byte()
        Return MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(Value))
    End Function


    ''' <summary>
    ''' Input goes to UTF-8, through Triple DES with the provider's default CBC mode and PKCS7
    ''' padding, then to Base64; e.g. 5 bytes pad to one 8-byte block and give 12 Base64 characters.
    ''' </summary>
    Private Function EncryptString(ByVal Value As String) As String
        Dim strReturnValue As String = ""
        Dim Buffer() As Byte = Encoding.UTF8.GetBytes(Value)


        SetKey(m_Provider)
        SetIV(m_IV)


        Dim DESEncrypter As ICryptoTransform = DES.CreateEncryptor
        Dim Result() As Byte = DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length)
        strReturnValue = Convert.ToBase64String(Result)

        DESEncrypter = Nothing
        Return (strReturnValue)
    End Function


    Private Function DecryptString(ByVal Value As String) As String
        ' Malformed Base64 throws here, and a mismatched key or padding throws in
        ' TransformFinalBlock; nothing is caught.
        Dim strByte() As Byte = Convert.FromBase64String(Value)


        SetKey(m_Provider)
        SetIV(m_IV)


        Dim DESDecrypter As ICryptoTransform = DES.CreateDecryptor
        Dim Buffer() As Byte = DESDecrypter.TransformFinalBlock(strByte, 0, strByte.Length)
        Return System.Text.Encoding.UTF8.GetString(Buffer)
    End Function


    Private Sub SetKey(ByVal Key As String)
        bytKey = Md5Hash(Key)
        ' MD5 yields 16 bytes; growing the array to index 23 keeps them and appends 8 zero bytes,
        ' giving a 24-byte key.
        ReDim Preserve bytKey(23)
        DES.Key = bytKey
    End Sub


    Private Sub SetIV(ByVal IV As String)
        bytIV = Md5Hash(IV)
        ' Keeps the first 8 of the 16 hash bytes, matching the Triple DES block size.
        ReDim Preserve bytIV(7)
        DES.IV = bytIV
    End Sub


    Shared Function Encrypt(ByVal Value As String) As String
        Dim DES As Crypto


        DES = New Crypto
        Encrypt = DES.EncryptString(Value)
    End Function


    Shared Function Decrypt(ByVal Value As String) As String
        Dim DES As Crypto


        DES = New Crypto
        Decrypt = DES.DecryptString(Value)
    End Function

End Class
