Imports System.IO
Imports System.Globalization
Imports System.Threading

Public Class CalmeTecTests

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
    End Sub

    Private Shared Function SettingsFile(ByVal body As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        IO.File.WriteAllText(file, "<ApplicationSettings>" & body & "</ApplicationSettings>")
        Return file
    End Function

    <Fact>
    Public Sub FormatDataConvertsBothWays()
        Assert.Equal("20200305", DBFunctions.FormatData("5/3/2020"))
        Assert.Equal("05/03/2020", DBFunctions.FormatData("20200305"))
        Assert.Equal("05/03/20", DBFunctions.FormatData("200305"))
        Assert.Equal("", DBFunctions.FormatData("/  /"))
    End Sub

    <Fact>
    Public Sub GetEtaCountsCompletedYears()
        Dim birthday As Date = Today.AddYears(-30)
        Assert.Equal(30, DBFunctions.GetEta(birthday.AddDays(-1).ToString("dd/MM/yyyy")))
        Assert.Equal(30, DBFunctions.GetEta(birthday.ToString("dd/MM/yyyy")))
        Assert.Equal(29, DBFunctions.GetEta(birthday.AddDays(1).ToString("dd/MM/yyyy")))
        Assert.Equal(0, DBFunctions.GetEta("not a date"))
    End Sub

    <Fact>
    Public Sub CheckCodFisChecksTheControlLetter()
        Assert.True(DBFunctions.CheckCodFis("RSSMRA85T10A562S"))
        Assert.False(DBFunctions.CheckCodFis("RSSMRA85T10A562T"))
        Assert.False(DBFunctions.CheckCodFis(""))
    End Sub

    <Fact>
    Public Sub CryptoRoundTrip()
        Dim cipher As String = Crypto.Encrypt("segreto è")
        Assert.NotEqual("segreto è", cipher)
        Assert.Equal("segreto è", Crypto.Decrypt(cipher))
    End Sub

    <Fact>
    Public Sub OtpHasItsLengthAndAlphabet()
        Assert.Matches("^[0-9A-Z]{16}$", OTP.GeneraOTP())
        Assert.Matches("^[0-9A-Z]{4} [0-9A-Z]{4}$", OTP.GeneraOTPWithLenght(8, 4))
        Assert.Equal("", OTP.GeneraOTPWithLenght(0))
    End Sub

    <Fact>
    Public Sub Utf8EncodeAndDecode()
        Dim encoded As String = UTF8.Encode("è")
        Assert.Equal(2, encoded.Length)
        Assert.Equal("è", UTF8.Decode(encoded))
    End Sub

    <Fact>
    Public Sub XmlSettingsGetAndSet()
        Dim file As String = SettingsFile("<DBSettings><DBServer>old</DBServer></DBSettings>")
        Assert.Equal("old", XMLSettings.GetXMLTagValue("DBServer", "DBSettings", file))
        XMLSettings.SetXMLTagValue("DBServer", "DBSettings", "127.0.0.1", file)
        Assert.Equal("127.0.0.1", XMLSettings.GetXMLTagValue("DBServer", "DBSettings", file))
    End Sub

    <Fact>
    Public Sub LogWritesALine()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim file As String = SettingsFile("<LogSettings><Active>True</Active><LogPath>" & folder &
                                          "</LogPath><LogApplicationName>Test</LogApplicationName><FilenameWithNow>False</FilenameWithNow></LogSettings>")
        Dim clLog As New Log(file)
        Assert.Equal(0, clLog.WriteLog("Save", "ok"))
        Dim text As String = IO.File.ReadAllText(Directory.GetFiles(folder)(0))
        Assert.Contains("Nome Routine: Save -  - Evento : ok", text)

        ' A log turned off in its settings writes nothing.
        Dim off As String = SettingsFile("<LogSettings><Active>False</Active><LogPath>" & folder & "-off</LogPath></LogSettings>")
        Assert.Equal(0, New Log(off).WriteLog("Save", "ok"))
        Assert.False(Directory.Exists(folder & "-off"))
    End Sub

    <Fact>
    Public Sub EventLogFormsLoadTheirResources()
        Using main As New FrmMain(), prop As New FrmProperty()
            Assert.Equal(3, main.ImgLst.Images.Count)
            Assert.NotNull(main.Icon)
            Assert.Equal(3, prop.ImgLst.Images.Count)
        End Using
    End Sub

End Class
