''' <summary>
''' Shared helpers that convert date and number strings between display and storage forms, compute
''' ages and date differences, name months in Italian, and build or check a personal code that ends
''' in a check letter. CalcoloCodFis and CheckCodFis share the same checksum over the first 15
''' characters. Characters at odd positions are looked up in one table and characters at even
''' positions in another. The lookup values are summed, and the total modulo 26 selects the letter.
''' Several functions catch exceptions and fall back to an empty string, the input, zero or False.
''' </summary>
Public Class DBFunctions

    ''' <summary>
    ''' Converts in both directions depending on the shape of the input. A string with "/" read as
    ''' dd/mm/yyyy becomes yyyymmdd. An 8-character yyyymmdd becomes dd/mm/yyyy. Any other length is
    ''' read as yymmdd and becomes dd/mm/yy. Blank input is returned as it is, an empty masked date
    ''' "/  /" gives "", and a parse failure gives "".
    ''' </summary>
    Public Shared Function FormatData(ByVal DataString As String) As String
        FormatData = DataString
        Try
            If Trim(DataString) = "" Then Exit Function
            If DataString.Trim = "/  /" Then FormatData = "" : Exit Function
            If InStr(DataString, "/") > 0 Then
                Dim ListaDati() As String = Split(DataString, "/")
                ' Day and month are padded to two digits, so 5/3/yyyy becomes yyyy0305.
                FormatData = ListaDati(2) & Format(CInt(ListaDati(1)), "00") & Format(CInt(ListaDati(0)), "00")
            ElseIf DataString.Length = 8 Then
                FormatData = DataString.Substring(6, 2) & "/" & DataString.Substring(4, 2) & "/" & DataString.Substring(0, 4)
            Else
                FormatData = DataString.Substring(4, 2) & "/" & DataString.Substring(2, 2) & "/" & DataString.Substring(0, 2)
            End If
        Catch ex As Exception
            FormatData = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a format mask with CifreDescimali zeros after the point and appends Zeri zeros to the
    ''' number text before formatting. For example, "12" with 2 decimals and 1 zero gives "120",
    ''' which is formatted with "0.00". If parsing fails, the comma-converted input is returned.
    ''' </summary>
    Public Shared Function FormatNumber(ByVal Number As String, ByVal CifreDescimali As Integer, ByVal Zeri As Integer) As String
        Dim ReturnValue$ = ""
        Dim Mask$ = ""
        Dim I As Integer, ZeriTemp As String = "", NumZeri As Integer = 0

        ' Makes the decimal separator a comma before CDbl parses the text. That parse depends on
        ' the current culture.
        Number = Number.Replace(".", ",")

        ' A negative decimal count is treated as its absolute value.
        If CifreDescimali < 0 Then CifreDescimali = (CifreDescimali * -1)

        If CifreDescimali > 0 Then
            For I% = 0 To CifreDescimali - 1
                Mask$ = Mask$ & "0"
            Next I%
            If Mask$.Trim <> "" Then Mask$ = "0." & Mask$
        End If

        ' With no decimals, the value is converted to an integer first, and the mask stays empty,
        ' which gives general formatting.
        If CifreDescimali = 0 Then Number = CInt(Number)

        If Zeri > 0 Then
            For I = 0 To Zeri - 1
                ZeriTemp &= "0"
            Next
        End If
        ReturnValue$ = Number & ZeriTemp

        Try
            ReturnValue$ = Format(CDbl(ReturnValue$), Mask$)
            FormatNumber = ReturnValue$
        Catch ex As Exception
            FormatNumber = Number
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Counts the difference in calendar years, then subtracts one if this year's birthday is still
    ''' to come. Input that is not a date gives 0.
    ''' </summary>
    Public Shared Function GetEta(ByVal DataNascita As String) As Integer
        If Not IsDate(DataNascita) Then
            GetEta = 0
        Else
            Dim Nascita As Date = CDate(DataNascita)
            GetEta = DateDiff(DateInterval.Year, Nascita, Now)
            Try
                ' A 29/02 birthday in a non-leap year cannot be built for the current year, and the
                ' uncorrected year difference is returned.
                If New Date(Now.Year, Nascita.Month, Nascita.Day) > Now.Date Then
                    GetEta -= 1
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Input without "-" is rendered as universal sortable yyyy-MM-dd HH:mm:ss with the trailing Z
    ''' removed. Input with "-" is rendered as the culture's short date and short time. Blank input
    ''' is returned unchanged, and non-date or failing input gives "".
    ''' </summary>
    Public Shared Function FormatDataNuke(ByVal DataString As String) As String
        Try
            FormatDataNuke = DataString
            If Trim(DataString) = "" Then Exit Function
            If Not IsDate(DataString) Then
                FormatDataNuke = ""
                Exit Function
            End If
            If Not DataString.Contains("-") Then
                FormatDataNuke = CDate(DataString).GetDateTimeFormats("u"c)(0).Replace("Z", "")
            Else
                FormatDataNuke = CDate(DataString).ToShortDateString & " " & CDate(DataString).ToShortTimeString
            End If
        Catch ex As Exception
            FormatDataNuke = ""
        End Try
    End Function

    ''' <summary>
    ''' Values 1 to 12 map to Italian month names, and any other value gives "N.D.".
    ''' </summary>
    Public Shared Function GetMonthsName(ByVal Month As Integer) As String
        Select Case Month
            Case 1
                Return "Gennaio"
            Case 2
                Return "Febbraio"
            Case 3
                Return "Marzo"
            Case 4
                Return "Aprile"
            Case 5
                Return "Maggio"
            Case 6
                Return "Giugno"
            Case 7
                Return "Luglio"
            Case 8
                Return "Agosto"
            Case 9
                Return "Settembre"
            Case 10
                Return "Ottobre"
            Case 11
                Return "Novembre"
            Case 12
                Return "Dicembre"
            Case Else
                Return "N.D."
        End Select
    End Function

    ''' <summary>
    ''' Interval uses the DateDiff string codes, such as "d" or "yyyy", and the result is Data2
    ''' minus Data1 in those units.
    ''' </summary>
    Public Shared Function GetDateDiff(ByVal Interval As String, ByVal Data1 As Date, ByVal Data2 As Date) As Long
        Return DateDiff(Interval, Data1, Data2)
    End Function

    ''' <summary>
    ''' Assembles the code from three surname letters, three first-name letters, the last two digits
    ''' of the year, a month letter, the two-digit day and Provincia, then appends the check letter.
    ''' Characters that are not plain A to Z letters are ignored.
    ''' </summary>
    Public Shared Function CalcoloCodFis(ByVal Cognome As String, ByVal Nome As String, ByVal DataNascita As Date, ByVal Sesso As String, ByVal Provincia As String) As String
        Dim partialAmount As Long
        Dim a As Integer
        Dim totalAmount As Long

        Dim CFTemp As String = ""
        Cognome = StrConv(Cognome, VbStrConv.Uppercase)

        'find and append consonants for lastname
        Dim s_letters As String = ""
        Dim iCounter As String = ""
        ' Collects consonants and stops at the third one, while gathering vowels for padding.
        ' Missing letters are filled first with vowels, then with X.
        For a = 1 To Len(Cognome)
            If InStr("AEIOU", Mid(Cognome, a, 1)) Then
                s_letters = s_letters & Mid(Cognome, a, 1)

            ElseIf InStr("BCDFGHJKLMNPQRSTVWXYZ", Mid(Cognome, a, 1)) Then
                iCounter = iCounter & Mid(Cognome, a, 1)

            Else
                'nothing found, ie special characters
                'do nothing
            End If

            If Len(iCounter) = 3 Then
                Exit For
            End If
        Next

        If Len(iCounter) < 3 Then
            iCounter = iCounter & Left(s_letters, 3 - Len(iCounter))
        End If

        If Len(iCounter) < 3 Then
            iCounter = iCounter & "XXX"
            iCounter = iCounter.Substring(0, 3)
        End If

        CFTemp = iCounter


        'find and append consonants for first name
        Nome = StrConv(Nome, VbStrConv.Uppercase)
        s_letters = ""
        iCounter = ""
        For a = 1 To Len(Nome)
            If InStr("AEIOU", Mid(Nome, a, 1)) Then
                s_letters = s_letters & Mid(Nome, a, 1)

            ElseIf InStr("BCDFGHJKLMNPQRSTVWXYZ", Mid(Nome, a, 1)) Then
                iCounter = iCounter & Mid(Nome, a, 1)

            Else

            End If

        Next

        ' With four or more consonants, the first, third and fourth are used, so BCDF gives BDF.
        ' With exactly three, they are kept. With fewer, vowels and then X fill the gap.
        If Len(iCounter) >= 4 Then
            iCounter = Left(iCounter, 1) & Mid(iCounter, 3, 2)
        ElseIf Len(iCounter) = 3 Then

        Else
            iCounter = Left(iCounter & s_letters, 3)
            If Len(iCounter) < 3 Then
                iCounter = Left(iCounter & "XXX", 3)
            End If
        End If

        CFTemp = CFTemp & iCounter

        'find and append year
        CFTemp = CFTemp & Microsoft.VisualBasic.Right(Format(Year(DataNascita), "0000"), 2)

        'find and append month
        CFTemp = CFTemp & Microsoft.VisualBasic.Mid("ABCDEHLMPRST", Month(DataNascita), 1)

        'find and append day of month
        If UCase(Sesso) = "F" Then
            ' Female codes add 40 to the day, so day 7 becomes 47. Month 6 maps to H through the
            ' month-letter table.
            CFTemp = CFTemp & Format((DataNascita.Day + 40), "00")
        Else
            CFTemp = CFTemp & Format(DataNascita.Day, "00")
        End If
        'append residence
        CFTemp = CFTemp & Provincia

        'find and append the last control letter (which changes with all others)

        'calculate partial amounts
        totalAmount = 0
        a = 1
        Do
            ' The position found in the table is turned into a value by (position - 1) And 32766,
            ' divided by 2. This gives each adjacent pair of table entries the same value, so
            ' positions 1 and 2 both give 0. An empty Mid result beyond the end of the string is
            ' found at position 1 and adds nothing.
            partialAmount = InStr("B1A0KKPPLLC2QQD3RRE4VVOOSSF5TTG6UUH7MMI8NNJ9WWZZYYXX", Mid(CFTemp, a, 1))
            totalAmount = totalAmount + ((partialAmount - 1) And 32766) / 2
            a = a + 1
            ' Odd positions 1 to 15 use the first table and even positions 2 to 14 use the second,
            ' so only 15 characters count.
            If a > 15 Then
                Exit Do
            End If
            partialAmount = InStr("A0B1C2D3E4F5G6H7I8J9KKLLMMNNOOPPQQRRSSTTUUVVWWXXYYZZ", Mid(CFTemp, a, 1))
            totalAmount = totalAmount + ((partialAmount - 1) And 32766) / 2
            a = a + 1
        Loop
        ' The total modulo 26 gives 0 to 25, and that number indexes the alphabet to produce the
        ' check letter.
        totalAmount = totalAmount Mod 26
        'get the last control letter from the table above
        CFTemp = CFTemp & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", totalAmount + 1, 1)
        Return CFTemp
    End Function

    ''' <summary>
    ''' Recomputes the check letter from every character except the last and compares it with the
    ''' last character, ignoring case. The input is not uppercased before the lookup, so a character
    ''' missing from a table adds (0 - 1 And 32766) / 2 = 16383. An empty string throws on Substring
    ''' and returns False.
    ''' </summary>
    Public Shared Function CheckCodFis(ByVal codiceFiscale As String) As Boolean
        Try
            'find the last control letter (which changes with all others)
            Dim partialAmount As Long
            Dim a As Integer

            Dim c As String
            c = codiceFiscale.Substring(0, codiceFiscale.Length - 1)
            Dim ultimo As String = Microsoft.VisualBasic.Right(codiceFiscale, 1)

            'calculate partial amounts
            Dim totalAmount As Long = 0
            a = 1
            Do
                partialAmount = InStr("B1A0KKPPLLC2QQD3RRE4VVOOSSF5TTG6UUH7MMI8NNJ9WWZZYYXX", Mid(c, a, 1))
                totalAmount = totalAmount + ((partialAmount - 1) And 32766) / 2
                a = a + 1
                If a > 15 Then
                    Exit Do
                End If
                partialAmount = InStr("A0B1C2D3E4F5G6H7I8J9KKLLMMNNOOPPQQRRSSTTUUVVWWXXYYZZ", Mid(c, a, 1))
                totalAmount = totalAmount + ((partialAmount - 1) And 32766) / 2
                a = a + 1
            Loop
            totalAmount = totalAmount Mod 26
            'get the last control letter from the table above
            Dim lastLetter As String
            lastLetter = Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", totalAmount + 1, 1)
            If lastLetter.ToUpper = ultimo.ToUpper Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
