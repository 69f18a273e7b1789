' Collects the parts of an SMTP message in properties and sends the message in one call. EmailSend
' reads the properties and builds a MailMessage with plain and HTML views of the same body. It
' then adds CC, BCC and attachments and sends through an SmtpClient for EmailServer. It
' authenticates with either the process's network credentials or EmailFrom and Password. All
' properties must be set before EmailSend; EmailFrom, EmailTo, EmailBody and EmailServer are read
' without checks for empty values.
Imports System.Net.Mail
Imports System.Text
Imports System.Net.Mime

Public Class Mail
    Private clLog As CalmeTec.Log

#Region " * * * * * * * * * DEBUGS * * * * * * * * *"

#End Region

#Region " * * * * * * * * * ATTRIBUTES * * * * * * * * * "

    Private m_EmailFrom As String = ""
    Public Property EmailFrom() As String
        Set(ByVal value As String)
            m_EmailFrom = value
        End Set
        Get
            Return m_EmailFrom
        End Get
    End Property

    Private m_Password As String = ""
    Public Property Password() As String
        Set(ByVal value As String)
            m_Password = value
        End Set
        Get
            Return m_Password
        End Get
    End Property

    Private m_EmailTo As String = ""
    Public Property EmailTo() As String
        Set(ByVal value As String)
            m_EmailTo = value
        End Set
        Get
            Return m_EmailTo
        End Get
    End Property

    Private m_EmailCC As String = ""
    Public Property EmailCC() As String
        Set(ByVal value As String)
            m_EmailCC = value
        End Set
        Get
            Return m_EmailCC
        End Get
    End Property

    Private m_EmailBCC As String = ""
    Public Property EmailBCC() As String
        Set(ByVal value As String)
            m_EmailBCC = value
        End Set
        Get
            Return m_EmailBCC
        End Get
    End Property

    Private m_EmailSubjet As String = ""
    Public Property EmailSubjet() As String
        Set(ByVal value As String)
            m_EmailSubjet = value
        End Set
        Get
            Return m_EmailSubjet
        End Get
    End Property

    ''' <summary>
    ''' This field has no default, so EmailBody must be set before EmailSend, which calls ToString
    ''' on it.
    ''' </summary>
    Private m_EmailBody As String
    Public Property EmailBody() As String
        Set(ByVal value As String)
            m_EmailBody = value
        End Set
        Get
            Return m_EmailBody
        End Get
    End Property

    Enum EmailPriorities
        Low = 0
        Normal = 1
        High = 2
    End Enum

    Private m_EmailPriority As EmailPriorities = EmailPriorities.Normal
    Public Property EmailPriority() As EmailPriorities
        Set(ByVal value As EmailPriorities)
            m_EmailPriority = value
        End Set
        Get
            Return m_EmailPriority
        End Get
    End Property

    Private m_EmailServer As String = ""
    Public Property EmailServer() As String
        Set(ByVal value As String)
            m_EmailServer = value
        End Set
        Get
            Return m_EmailServer
        End Get
    End Property

    ''' <summary>
    ''' Paths of files to attach; entries that are Nothing or empty are skipped.
    ''' </summary>
    Private m_EmailAttachment() As String
    Public Property EmailAttachment() As String()
        Set(ByVal value As String())
            m_EmailAttachment = value
        End Set
        Get
            Return m_EmailAttachment
        End Get
    End Property

    Private m_IsBodyHtml As Boolean = False
    Public Property IsBodyHtml() As Boolean
        Set(ByVal value As Boolean)
            m_IsBodyHtml = value
        End Set
        Get
            Return m_IsBodyHtml
        End Get
    End Property

#End Region

#Region " * * * * * * * * * EVENTS * * * * * * * * * "

#End Region

#Region " * * * * * * * * * METHODS * * * * * * * * * "

    Public Sub New()
        ' The Log is built without a settings file, so nothing is read here.
        clLog = New Log
    End Sub

    ''' <summary>
    ''' UserDefaultCredentials True authenticates with the process's network credentials; False uses
    ''' EmailFrom as the user name and Password. Exceptions raised while building or sending the
    ''' message reach the caller.
    ''' </summary>
    Public Function EmailSend(Optional ByVal UserDefaultCredentials As Boolean = True) As Integer
        ' From and To are trimmed first; an empty or malformed address throws here, before any
        ' other property is read.
        Dim mail As New MailMessage(EmailFrom.Trim, EmailTo.Trim)
        ' The later BodyEncoding assignment inside the With block replaces this one.
        mail.BodyEncoding = System.Text.Encoding.GetEncoding("iso-8859-1")

        ' The plain-text alternative carries EmailBody as well. Body itself is never set,
        ' so the content travels only in the two views.
        Dim plainView As AlternateView = AlternateView.CreateAlternateViewFromString(EmailBody.ToString, Nothing, MediaTypeNames.Text.Plain)
        plainView.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
        mail.AlternateViews.Add(plainView)

        ' The HTML view is added after the plain one, and MIME alternatives list the preferred
        ' form last, so capable clients show the HTML version.
        Dim htmlView As AlternateView = AlternateView.CreateAlternateViewFromString(EmailBody.ToString, Nothing, MediaTypeNames.Text.Html)
        htmlView.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
        mail.AlternateViews.Add(htmlView)

        With mail
            .Subject = EmailSubjet
            .IsBodyHtml = IsBodyHtml
            .BodyEncoding = System.Text.Encoding.Unicode

            ' EmailCC is taken as a single address and is not split.
            If EmailCC <> "" Then
                .CC.Add(New MailAddress(EmailCC))
            End If

            If EmailBCC <> "" Then
                If EmailBCC.Contains(";") Then
                    Dim Destinatari() As String = Split(EmailBCC, ";")
                    For Chiave As Integer = 0 To Destinatari.Length - 1
                        If Destinatari(Chiave) & "" <> "" Then
                            .Bcc.Add(Destinatari(Chiave))
                        End If
                    Next
                Else
                    .Bcc.Add(New MailAddress(EmailBCC))
                End If
            End If

            If Not EmailAttachment Is Nothing Then
                For Chiave As Integer = 0 To EmailAttachment.Length - 1
                    ' Appending "" makes a Nothing entry compare as empty, so it is skipped
                    ' instead of failing.
                    If EmailAttachment(Chiave) & "" <> "" Then
                        ' Attachment opens the file by its path, so a missing file throws before
                        ' anything is sent.
                        .Attachments.Add(New Attachment(EmailAttachment(Chiave)))
                    End If
                Next
            End If
        End With

        Dim mailClient As New SmtpClient(EmailServer.ToString)

        ' The default credentials, as UseDefaultCredentials = True sets them (Mono's SmtpClient
        ' throws on that setter). Assigning Credentials afterwards overrides this, so the
        ' explicit-credential branch must stay after this line.
        mailClient.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
        ' This is the same value as the host given to the constructor above.
        mailClient.Host = m_EmailServer

        If UserDefaultCredentials = False Then
            ' The credential carries no domain, so the user name is sent as given.
            mailClient.Credentials = New System.Net.NetworkCredential(EmailFrom, Password)
        End If

        ' Finally disposes both objects, which releases the attachment files and the connection
        ' whether or not Send throws. The exception still propagates.
        Try
            mailClient.Send(mail)
        Finally
            mail.Dispose()
            mailClient.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Sends with the default credentials and discards the result, for callers that need a Sub.
    ''' </summary>
    Public Sub EmailSendSub()
        Dim retVal As Integer

        retVal = EmailSend()

    End Sub
#End Region

End Class
