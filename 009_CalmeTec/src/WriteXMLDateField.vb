Imports System, System.Xml, System.IO, System.Text

''' <summary>
''' An XmlTextWriter that rewrites the text of elements with the watched local name as
''' day/month/year and leaves all other output unchanged.
''' </summary>
Public Class WriteXMLDateField
    Inherits XmlTextWriter

    Private m_watchElement As String
    ''' <summary>
    ''' Recomputed at every start element as whether its local name equals watchElement,
    ''' case-sensitively; cleared by any end element or after the first text written inside it.
    ''' </summary>
    Private onWatch As Boolean

    Public Sub New(ByVal writer As TextWriter, ByVal watchElement As String)
        MyBase.New(writer)
        m_watchElement = watchElement
    End Sub

    Public Sub New(ByVal Filename As String, ByVal watchElement As String)
        ' Writes the file with ASCII encoding.
        MyBase.New(Filename, Encoding.ASCII)
        m_watchElement = watchElement
    End Sub

    Public Overrides Sub WriteStartElement(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
        MyBase.WriteStartElement(prefix, localName, ns)
        onWatch = (0 = String.Compare(m_watchElement, localName))
    End Sub

    Public Overrides Sub WriteEndElement()
        onWatch = False
        MyBase.WriteEndElement()
    End Sub

    Public Overrides Sub WriteFullEndElement()
        onWatch = False
        MyBase.WriteFullEndElement()
    End Sub

    Public Overrides Sub WriteString(ByVal text As String)
        ' Attribute values are skipped, so only element content is converted.
        If onWatch AndAlso Me.WriteState <> System.Xml.WriteState.Attribute Then
            Try
                ' Parsing uses the current culture; text that fails to parse is written unchanged,
                ' and the / in the format becomes the culture's date separator.
                text = DateTime.Parse(text).ToString("dd/MM/yyyy")
            Catch e As Exception
            End Try
            onWatch = False
        End If

        MyBase.WriteString(text)
    End Sub
End Class
