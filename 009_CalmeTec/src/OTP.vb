''' <summary>
''' Generates random codes made of digits and uppercase letters from a shared cryptographic
''' generator. SecureRnd turns four random bytes into a fraction in [0,1) by dividing the unsigned
''' 32-bit value by 2^32. Each character scales that fraction to 48 + 42·r and rounds it with CLng.
''' It retries until the code falls in '0'-'9' or 'A'-'Z', so codes 58 to 64 are drawn again.
''' GeneraOTP always yields 16 characters. GeneraOTPWithLenght yields Lenght characters with a space
''' before each SpacesEach-th one, so 8 and 4 give a form such as 'AB12 CD34'.
''' </summary>
Public Class OTP

    Private Shared ReadOnly RandomGenerator As New System.Security.Cryptography.RNGCryptoServiceProvider

    Private Shared Function SecureRnd() As Single
        Dim RandomBytes(3) As Byte
        RandomGenerator.GetBytes(RandomBytes)
        Return CSng(BitConverter.ToUInt32(RandomBytes, 0) / 4294967296.0)
    End Function

    Public Shared Function GeneraOTP() As String
        Dim i As Integer, sBuffer As String, n As Long

        Dim ValueCheck As Boolean

        sBuffer = ""
        ValueCheck = False

        'LOOP per riempire le stringhe
        For i = 0 To 15

            ValueCheck = False

            Do Until ValueCheck

                n = CLng(48 + (90 - 48) * SecureRnd())

                If n >= 48 And n <= 57 Then ValueCheck = True
                If n >= 65 And n <= 90 Then ValueCheck = True

            Loop

            sBuffer = sBuffer & Chr(n)

        Next

        GeneraOTP = sBuffer

    End Function

    Public Shared Function GeneraOTPWithLenght(ByVal Lenght As Integer, Optional ByVal SpacesEach As Integer = 0) As String

        Dim i As Integer, sBuffer As String, n As Long
        Dim ValueCheck As Boolean

        sBuffer = ""
        ValueCheck = False

        'LOOP per riempire le stringhe
        For i = 0 To Lenght - 1

            ValueCheck = False

            Do Until ValueCheck

                n = CLng(48 + (90 - 48) * SecureRnd())

                If n >= 48 And n <= 57 Then ValueCheck = True
                If n >= 65 And n <= 90 Then ValueCheck = True

            Loop

            If SpacesEach > 0 And i > 0 Then
                If i / SpacesEach = Int(i / SpacesEach) Then sBuffer = sBuffer & Space(1)
            End If

            sBuffer = sBuffer & Chr(n)

        Next

        Return sBuffer.Trim


    End Function

End Class
