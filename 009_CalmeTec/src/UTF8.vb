''' <summary>
''' Converts between .NET strings and strings that hold one character per UTF-8 byte. Encode takes
''' the UTF-8 bytes and maps each one through Chr, so 'é' becomes two characters whose Asc codes are
''' 195 and 169. Decode reverses this by taking Asc of each character as a byte and decoding the
''' bytes as UTF-8. An empty string gives an empty result both ways.
''' </summary>
Public Class UTF8

    Public Shared Function Decode(ByVal strUTFString As String) As String

        Dim bArray As Byte()
        Dim Chiave As Integer = 0
        Dim Buffer As String = ""

        bArray = StringToByteArray(strUTFString)

        Dim chrArray As Char()
        chrArray = System.Text.Encoding.UTF8.GetChars(bArray)

        For Chiave = 0 To UBound(chrArray)
            Buffer = Buffer & CStr(chrArray(Chiave))
        Next

        Return Buffer

    End Function

    Public Shared Function Encode(ByVal strString As String) As String
        Dim bArray As Byte()
        Dim Chiave As Integer
        Dim Buffer As String = ""

        bArray = System.Text.Encoding.UTF8.GetBytes(strString)

        For Chiave = 0 To UBound(bArray)
            Buffer = Buffer & CStr(Chr(CInt(bArray(Chiave))))
        Next

        Return Buffer

    End Function

    Private Shared Function StringToByteArray(ByVal strString As String) As Byte()
        Dim bString(Len(strString) - 1) As Byte
        Dim Chiave As Integer

        For Chiave = 0 To UBound(bString)
            bString(Chiave) = CByte(Asc(Mid$(strString, Chiave + 1, 1)))
        Next

        Return bString

    End Function

End Class
