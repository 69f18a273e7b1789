' Reads or rewrites the text of one element at ApplicationSettings/<ParentTagName>/<TagName> in an
' XML settings file. By default the file is ApplicationSettings.xml next to the assembly
' containing XMLSettings. Each call loads the whole document again. SetXMLTagValue saves the file
' only after a matching element has been replaced.
Imports System.Xml
Imports System.IO
Imports System.Reflection.Assembly
Imports System.Reflection.BindingFlags

Public Class XMLSettings

#Region " ---------------------------------- GET Method ----------------------------------"
    Public Overloads Shared Function GetXMLTagValue(ByVal TagName As String, ByVal ParentTagName As String, Optional ByVal SettingsFile As String = "") As String
        Dim Value As String

        Dim fiSettings As FileInfo
        If SettingsFile = "" Then
            ' The type is looked up by its full name; if that name does not resolve, GetType
            ' returns Nothing and GetAssembly throws.
            Dim Percorso As String = New Uri(GetAssembly(Type.GetType("CalmeTec.XMLSettings")).CodeBase).LocalPath
            Percorso = Replace(Percorso, Path.GetFileName(Percorso), "")
            fiSettings = New System.IO.FileInfo(Percorso & "ApplicationSettings.xml")
        Else
            fiSettings = New System.IO.FileInfo(SettingsFile)
        End If

        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        doc.Load(fiSettings.FullName)

        Dim NodeItem As XmlNode
        ' Each indexer returns the first child element with that name, matched case-sensitively. A
        ' missing parent throws NullReferenceException here, and a missing tag throws on the next
        ' line.
        NodeItem = doc("ApplicationSettings")(ParentTagName)(TagName)

        Value = NodeItem.InnerText

        doc = Nothing
        fiSettings = Nothing

        Return Value
    End Function
#End Region

#Region " ---------------------------------- SET Method ----------------------------------"
    Public Overloads Shared Sub SetXMLTagValue(ByVal TagName As String, ByVal ParentTagName As String, ByVal Value As String, Optional ByVal SettingsFile As String = "")

        Dim fiSettings As FileInfo
        If SettingsFile = "" Then
            Dim Percorso As String = New Uri(GetAssembly(Type.GetType("CalmeTec.XMLSettings")).CodeBase).LocalPath
            Percorso = Replace(Percorso, Path.GetFileName(Percorso), "")
            fiSettings = New System.IO.FileInfo(Percorso & "ApplicationSettings.xml")
        Else
            fiSettings = New System.IO.FileInfo(SettingsFile)
        End If

        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        doc.Load(fiSettings.FullName)

        Dim Chiave As Integer

        ' Every direct child named TagName is replaced, and the file is saved after each
        ' replacement. ReplaceChild keeps the child count unchanged, so the indexes stay valid. If
        ' nothing matches, the file is not written.
        For Chiave = 0 To doc("ApplicationSettings")(ParentTagName).ChildNodes.Count - 1
            If doc("ApplicationSettings")(ParentTagName).ChildNodes(Chiave).Name = TagName Then

                Dim OrgNode As XmlNode = doc("ApplicationSettings")(ParentTagName).ChildNodes(Chiave)
                Dim NewNode As XmlNode

                ' The deep clone keeps the element's attributes, and setting InnerText then
                ' replaces all of its content with a single text node.
                NewNode = OrgNode.Clone
                NewNode.InnerText = Value

                doc("ApplicationSettings")(ParentTagName).ReplaceChild(NewNode, OrgNode)
                doc.Save(fiSettings.FullName)

            End If
        Next

        doc = Nothing
        fiSettings = Nothing

    End Sub
#End Region

End Class
