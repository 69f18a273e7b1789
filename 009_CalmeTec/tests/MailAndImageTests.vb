Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class MailAndImageTests

    ' Takes one message on the port of App.config's mailSettings and returns the commands and data.
    Private Shared Function Receive(ByVal send As Action) As String
        Dim listener As New TcpListener(IPAddress.Loopback, New System.Net.Mail.SmtpClient().Port)
        listener.Start()
        Dim received As New System.Text.StringBuilder()
        Dim server As New Thread(Sub()
                                     Using client As TcpClient = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream())
                                         writer.AutoFlush = True
                                         writer.Write("220 localhost" & vbCrLf)
                                         Dim line As String = reader.ReadLine()
                                         Do Until line Is Nothing OrElse line.StartsWith("QUIT")
                                             received.AppendLine(line)
                                             If line.StartsWith("DATA") Then
                                                 writer.Write("354 go on" & vbCrLf)
                                                 Do Until line = "."
                                                     line = reader.ReadLine()
                                                     received.AppendLine(line)
                                                 Loop
                                             End If
                                             writer.Write("250 ok" & vbCrLf)
                                             line = reader.ReadLine()
                                         Loop
                                         writer.Write("221 bye" & vbCrLf)
                                     End Using
                                 End Sub)
        server.Start()
        Try
            send()
            server.Join()
        Finally
            listener.Stop()
        End Try
        Return received.ToString()
    End Function

    <Fact>
    Public Sub MailGoesToEveryRecipient()
        Dim clMail As New Mail()
        clMail.EmailServer = "127.0.0.1"
        clMail.EmailFrom = "server@lorranor.example"
        clMail.EmailTo = "anna@lorranor.example"
        clMail.EmailCC = "bruno@lorranor.example"
        clMail.EmailBCC = "carla@lorranor.example;dario@lorranor.example;"
        clMail.EmailSubjet = "Benvenuta"
        clMail.EmailBody = "<p>Codice</p>"
        Dim received As String = Receive(Sub() clMail.EmailSend())
        For Each rcpt As String In New String() {"anna", "bruno", "carla", "dario"}
            Assert.Contains("RCPT TO:<" & rcpt & "@lorranor.example>", received)
        Next
        Assert.Contains("Subject: Benvenuta", received)
        Assert.Contains("<p>Codice</p>", received)
    End Sub

    <Fact>
    Public Sub ResizeKeepsTheRatioAndCropFillsTheBox()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        For Each size As Size In New Size() {New Size(800, 600), New Size(300, 600)}
            Dim photo As String = Path.Combine(folder, size.Width & ".png")
            Using bmp As New Bitmap(size.Width, size.Height)
                bmp.Save(photo, Imaging.ImageFormat.Png)
            End Using
            ImageUtil.ResizeImage(photo, photo & ".resized.jpg", 200, 200)
            ImageUtil.CropImage(photo, photo & ".cropped.jpg", 150, 100)
        Next
        For Each expected As KeyValuePair(Of String, Size) In New Dictionary(Of String, Size) From {
                {"800.png.resized.jpg", New Size(200, 150)}, {"300.png.resized.jpg", New Size(100, 200)},
                {"800.png.cropped.jpg", New Size(150, 100)}, {"300.png.cropped.jpg", New Size(150, 100)}}
            Using img As Image = Image.FromFile(Path.Combine(folder, expected.Key))
                Assert.Equal(expected.Value, img.Size)
            End Using
        Next
    End Sub

End Class
