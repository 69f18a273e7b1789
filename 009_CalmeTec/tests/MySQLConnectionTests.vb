Imports System.Data

' Against the MariaDB of db/start.sh. MySQLConnection("") reads the ApplicationSettings.xml that
' the build copies beside CalmeTec.dll.
Public Class MySQLConnectionTests

    <Fact>
    Public Sub InsertReadAndDelete()
        Dim db As New MySQLConnection("")
        Dim name As String = "ct" & Guid.NewGuid().ToString("N").Substring(0, 12)

        Dim id As Integer = db.InsertSQL("Insert into TblTorneoBan (Username) values ('" & name & "')")
        Assert.True(id > 0)
        Dim ds As DataSet = db.GetDS("Select Username from TblTorneoBan where TorneoBanID=" & id)
        Assert.Equal(name, ds.Tables(0).Rows(0)("Username"))

        Assert.Equal(0, db.ExecuteSQL("Delete from TblTorneoBan where TorneoBanID=" & id))
        Assert.Equal(0, db.GetDS("Select * from TblTorneoBan where TorneoBanID=" & id).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub FailuresReturnNegativeNumbers()
        Dim db As New MySQLConnection("")
        Assert.True(db.ExecuteSQL("Delete from NoSuchTable") < 0)
        Assert.True(db.InsertSQL("Insert into NoSuchTable (Username) values ('x')") < 0)
    End Sub

End Class
