Imports CalmeTec
Imports System.Collections.ObjectModel
''' <summary>
''' Holds one row of TblTorneoCoppia, which pairs two participant IDs within a tournament and a
''' turn. Its shared functions read, insert, update, delete and renumber those rows through
''' MySQLConnection, and each call opens its own MySQLConnection instance.
''' </summary>
Public Class Coppia
#Region "costanti della classe"
    ''' <summary>
    ''' Stays 0 until GetItem, GetItems, GetCoppiaCognomiClass or a successful AddNew fills it.
    ''' Update and Delete use this value in their where clause.
    ''' </summary>
    Private m_CoppiaID As Integer = 0
    ''' <summary>
    ''' This is the position number of the pair within its tournament. GetMaxNumeroCoppia supplies
    ''' the next free value, and NumeraCoppie shifts existing values up or down by one.
    ''' </summary>
    Private m_CoppiaNumerazione As Integer = 0
    Private m_TorneoID As Integer = 0
    Private m_Partecipante1ID As Integer = 0
    Private m_Partecipante2ID As Integer = 0
    ''' <summary>
    ''' Only GetCoppiaCognomiClass fills the two usernames. AddNew and Update never write them back,
    ''' and GetItem and GetItems leave them as empty strings.
    ''' </summary>
    Private m_UsernameI As String = ""
    Private m_UsernameII As String = ""
    Private m_Confermato As Integer = 0
    ''' <summary>
    ''' A TurnoID of 0 passed to GetCoppiaCognomi or GetMaxNumeroCoppia means no turn filter, so
    ''' every turn of the tournament is included.
    ''' </summary>
    Private m_TurnoID As Integer = 0
#End Region
#Region "proprieta della classe"
    Public Property CoppiaID() As Integer
        Get
            Return m_CoppiaID
        End Get
        Set(ByVal valore As Integer)
            m_CoppiaID = valore
        End Set
    End Property
    Public Property CoppiaNumerazione() As Integer
        Get
            Return m_CoppiaNumerazione
        End Get
        Set(ByVal valore As Integer)
            m_CoppiaNumerazione = valore
        End Set
    End Property
    Public Property TorneoID() As Integer
        Get
            Return m_TorneoID
        End Get
        Set(ByVal valore As Integer)
            m_TorneoID = valore
        End Set
    End Property
    Public Property Partecipante1ID() As Integer
        Get
            Return m_Partecipante1ID
        End Get
        Set(ByVal valore As Integer)
            m_Partecipante1ID = valore
        End Set
    End Property
    Public Property Partecipante2ID() As Integer
        Get
            Return m_Partecipante2ID
        End Get
        Set(ByVal valore As Integer)
            m_Partecipante2ID = valore
        End Set
    End Property
    Public Property UsernameI() As String
        Get
            Return m_UsernameI
        End Get
        Set(ByVal valore As String)
            m_UsernameI = valore
        End Set
    End Property
    Public Property UsernameII() As String
        Get
            Return m_UsernameII
        End Get
        Set(ByVal valore As String)
            m_UsernameII = valore
        End Set
    End Property

    Public Property Confermato() As Integer
        Get
            Return m_Confermato
        End Get
        Set(ByVal valore As Integer)
            m_Confermato = valore
        End Set
    End Property

    Public Property TurnoID() As Integer
        Get
            Return m_TurnoID
        End Get
        Set(ByVal valore As Integer)
            m_TurnoID = valore
        End Set
    End Property

#End Region
#Region "metodi della classe"
    ''' <summary>
    ''' Returns the raw rows of TblTorneoCoppia. The filter and sort strings are appended verbatim
    ''' as SQL fragments, so FilterString "TorneoID=5" produces "... where  TorneoID=5". If the
    ''' query throws, the DataSet created at the start is returned, and it has no tables.
    ''' </summary>
    Public Shared Function GetDS(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataSet
        Dim CurrErr As Integer = 0
        Dim StrSQL As String = ""
        Dim MysqlDB As New MySQLConnection("")
        Dim mydataset As New DataSet

        StrSQL = "Select * from TblTorneoCoppia "
        If FilterString.Trim <> "" Then StrSQL += " where  " & FilterString

        If SortString.Trim <> "" Then StrSQL += " Order by " & SortString

        Try
            mydataset = MysqlDB.GetDS(StrSQL)
        Catch ex As Exception
            Return mydataset
        End Try
        Return mydataset
    End Function
    ''' <summary>
    ''' Resolves both participants of each pair to usernames by going from participant to
    ''' AssociatoID to aspnet_users.UserID. The pair table is read twice: derived table TA resolves
    ''' Partecipante1ID and TB resolves Partecipante2ID. Left joins keep pairs whose participant has
    ''' no matching user, and the username is then null.
    ''' </summary>
    Public Shared Function GetCoppiaCognomi(ByVal torneoid As Integer, Optional ByVal coppianum As Integer = 0, Optional ByVal TurnoID As Integer = 0) As DataTable
        Dim CurrErr As Integer = 0
        Dim StrSQL As String = ""
        Dim MysqlDB As New MySQLConnection("")
        Dim mydataset As New DataSet
        Dim strTurno As String = ""
        ' The turn condition is built once and placed inside both inner selects. This keeps TA and
        ' TB limited to the same turn before they are matched.
        If TurnoID > 0 Then
            strTurno = " and turnoID=" & TurnoID & " "
        End If
        StrSQL = "select TA.CoppiaID,TA.CoppiaNumerazione," & ControlChars.CrLf
        StrSQL += "UsernameI,UsernameII,Partecipante1ID,Partecipante2ID,TA.Confermato,TA.TurnoID " & ControlChars.CrLf
        StrSQL += "from ( " & ControlChars.CrLf
        StrSQL += "select Username UsernameI,Partecipante1ID,CoppiaID,CoppiaNumerazione, Confermato, TurnoID from " & ControlChars.CrLf
        StrSQL += "(select * " & ControlChars.CrLf
        StrSQL += "from TblTorneoCoppia a " & ControlChars.CrLf
        StrSQL += "where torneoID=" & torneoid & strTurno & ") b " & ControlChars.CrLf
        StrSQL += "left join TblTorneoPartecipante c on b.Partecipante1ID=c.PartecipanteID " & ControlChars.CrLf
        StrSQL += "left join aspnet_users d on d.UserID=c.AssociatoID " & ControlChars.CrLf
        ' TA and TB are combined with a comma join. The CoppiaID condition further down reduces
        ' this to one row per pair, carrying both usernames.
        StrSQL += ") TA," & ControlChars.CrLf
        StrSQL += "( " & ControlChars.CrLf
        StrSQL += "select Username UsernameII,Partecipante2ID,CoppiaID,CoppiaNumerazione from " & ControlChars.CrLf
        StrSQL += "(select * from TblTorneoCoppia a where torneoID=" & torneoid & strTurno & ") b " & ControlChars.CrLf
        StrSQL += "left join TblTorneoPartecipante c on b.Partecipante2ID=c.PartecipanteID " & ControlChars.CrLf
        StrSQL += "left join aspnet_users d on d.UserID=c.AssociatoID "
        StrSQL += ") TB " & ControlChars.CrLf
        StrSQL += "where TA.CoppiaID = TB.CoppiaID " & ControlChars.CrLf
        StrSQL += ""
        ' A coppianum of 0 returns every pair of the tournament. A positive value keeps only the
        ' pair with that number.
        If coppianum > 0 Then
            StrSQL += "and TA.CoppiaNumerazione=" & coppianum & " "
        End If
        If TurnoID > 0 Then
            StrSQL += "and TA.TurnoID=" & TurnoID & " "
        End If

        ' The result is ordered by turn first and then by pair number, so pairs of one turn come
        ' out consecutively.
        StrSQL += "Order by TA.TurnoID, TA.CoppiaNumerazione"

        Try
            mydataset = MysqlDB.GetDS(StrSQL)
        Catch ex As Exception
            ' On failure this returns Nothing rather than an empty table. GetCoppiaCognomiClass
            ' checks for that before reading rows.
            Return Nothing
        End Try
        Return mydataset.Tables(0)

    End Function
    ''' <summary>
    ''' Turns the rows from GetCoppiaCognomi into Coppia objects, with usernames filled in. TorneoID
    ''' comes from the argument because the query does not select that column. A failed or empty
    ''' query yields an empty collection, never Nothing.
    ''' </summary>
    Public Shared Function GetCoppiaCognomiClass(ByVal torneoid As Integer, Optional ByVal coppianum As Integer = 0, Optional ByVal TurnoId As Integer = 0) As Collection(Of Coppia)
        Dim objColl As New Collection(Of Coppia)
        Dim obj As New Coppia
        Dim CurrErr As Integer = 0
        Dim StrSQL As String = ""
        Dim MysqlDB As New MySQLConnection("")
        Dim mydatatable As New DataTable
        Try
            mydatatable = GetCoppiaCognomi(torneoid, coppianum, TurnoId)
        Catch ex As Exception
            Return objColl
        End Try

        If mydatatable IsNot Nothing AndAlso mydatatable.Rows.Count > 0 Then
            For CurrErr = 0 To mydatatable.Rows.Count - 1 Step 1
                With mydatatable.Rows(CurrErr)
                    ' A fresh instance per row keeps each collection item independent. Reusing obj
                    ' would make every entry point to the last row.
                    obj = New Coppia
                    ' Concatenating with "" turns a DBNull column into "", so null columns become
                    ' 0. For example, a null Confermato gives "" and stores 0, while a value 3
                    ' gives "3" and stores 3 converted to Integer.
                    obj.m_CoppiaID = IIf("" & .Item("CoppiaID") = "", 0, .Item("CoppiaID"))
                    obj.m_CoppiaNumerazione = IIf("" & .Item("CoppiaNumerazione") = "", 0, .Item("CoppiaNumerazione"))
                    obj.m_TorneoID = torneoid
                    obj.m_Partecipante1ID = IIf("" & .Item("Partecipante1ID") = "", 0, .Item("Partecipante1ID"))
                    obj.m_Partecipante2ID = IIf("" & .Item("Partecipante2ID") = "", 0, .Item("Partecipante2ID"))
                    ' Usernames are assigned through the properties, and a null username from a
                    ' left join becomes "".
                    obj.UsernameI = "" & .Item("UsernameI")
                    obj.UsernameII = "" & .Item("UsernameII")
                    obj.m_Confermato = IIf("" & .Item("Confermato") = "", 0, .Item("Confermato"))
                    ' The name "TurnoId" still finds the column "TurnoID", because DataRow lookups
                    ' by column name ignore case unless two columns differ only in case.
                    obj.m_TurnoID = IIf("" & .Item("TurnoId") = "", 0, .Item("TurnoID"))
                    objColl.Add(obj)
                End With
            Next
        End If

        Return objColl

    End Function
    ''' <summary>
    ''' Runs the same query as GetDS and maps each row to a Coppia using the same null-to-0
    ''' conversions. UsernameI and UsernameII stay empty strings.
    ''' </summary>
    Public Shared Function GetItems(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As Collection(Of Coppia)
        Dim objColl As New Collection(Of Coppia)
        Dim obj As New Coppia
        Dim CurrErr As Integer = 0
        Dim StrSQL As String = ""
        Dim MysqlDB As New MySQLConnection("")
        Dim mydataset As New DataSet

        StrSQL = "Select * from TblTorneoCoppia "
        If FilterString.Trim <> "" Then StrSQL += " where  " & FilterString

        If SortString.Trim <> "" Then StrSQL += " Order by " & SortString

        Try
            mydataset = MysqlDB.GetDS(StrSQL)
        Catch ex As Exception
            Return objColl
        End Try

        ' The code reads Tables(0) directly, so it relies on GetDS returning at least one table
        ' whenever it does not throw.
        If mydataset.Tables(0).Rows.Count > 0 Then
            For CurrErr = 0 To mydataset.Tables(0).Rows.Count - 1 Step 1
                With mydataset.Tables(0).Rows(CurrErr)
                    obj = New Coppia
                    obj.m_CoppiaID = IIf("" & .Item("CoppiaID") = "", 0, .Item("CoppiaID"))
                    obj.m_CoppiaNumerazione = IIf("" & .Item("CoppiaNumerazione") = "", 0, .Item("CoppiaNumerazione"))
                    obj.m_TorneoID = IIf("" & .Item("TorneoID") = "", 0, .Item("TorneoID"))
                    obj.m_Partecipante1ID = IIf("" & .Item("Partecipante1ID") = "", 0, .Item("Partecipante1ID"))
                    obj.m_Partecipante2ID = IIf("" & .Item("Partecipante2ID") = "", 0, .Item("Partecipante2ID"))
                    obj.m_Confermato = IIf("" & .Item("Confermato") = "", 0, .Item("Confermato"))
                    obj.m_TurnoID = IIf("" & .Item("TurnoId") = "", 0, .Item("TurnoID"))
                    objColl.Add(obj)
                End With
            Next
        End If

        Return objColl

    End Function

    ''' <summary>
    ''' If no row has this CoppiaID or the query throws, the result is a new Coppia whose CoppiaID
    ''' is 0. Callers can test for 0 to detect "not found".
    ''' </summary>
    Public Shared Function GetItem(ByVal PCoppiaID As Integer) As Coppia
        Dim Obj As New Coppia
        Dim CurrErr As Integer = 0
        Dim StrSQL As String = ""
        Dim MysqlDB As New MySQLConnection("")
        Dim mydataset As New DataSet
        StrSQL = "Select * from TblTorneoCoppia "
        StrSQL += " where CoppiaID=" & PCoppiaID

        Try
            mydataset = MysqlDB.GetDS(StrSQL)
        Catch ex As Exception
            Return Obj
        End Try

        If mydataset.Tables(0).Rows.Count > 0 Then
            ' Only the first row is read, since CoppiaID is used as the row's identifier.
            With mydataset.Tables(0).Rows(0)
                Obj = New Coppia
                Obj.m_CoppiaID = IIf("" & .Item("CoppiaID") = "", 0, .Item("CoppiaID"))
                Obj.m_CoppiaNumerazione = IIf("" & .Item("CoppiaNumerazione") = "", 0, .Item("CoppiaNumerazione"))
                Obj.m_TorneoID = IIf("" & .Item("TorneoID") = "", 0, .Item("TorneoID"))
                Obj.m_Partecipante1ID = IIf("" & .Item("Partecipante1ID") = "", 0, .Item("Partecipante1ID"))
                Obj.m_Partecipante2ID = IIf("" & .Item("Partecipante2ID") = "", 0, .Item("Partecipante2ID"))
                Obj.m_Confermato = IIf("" & .Item("Confermato") = "", 0, .Item("Confermato"))
                Obj.m_TurnoID = IIf("" & .Item("TurnoId") = "", 0, .Item("TurnoID"))
            End With
        End If
        Return Obj
    End Function
    ''' <summary>
    ''' Inserts every field except CoppiaID and the usernames. Each value is written as a quoted
    ''' literal, and MySQL converts it for the numeric columns.
    ''' </summary>
    Public Function AddNew() As Integer
        Dim mydb As New MySQLConnection("")
        Dim StrSQL As String = ""
        Dim newid As Integer
        StrSQL = "Insert into TblTorneoCoppia ("
        StrSQL += "CoppiaNumerazione," & ControlChars.CrLf
        StrSQL += "TorneoID," & ControlChars.CrLf
        StrSQL += "Partecipante1ID," & ControlChars.CrLf
        StrSQL += "Partecipante2ID, " & ControlChars.CrLf
        StrSQL += "Confermato, " & ControlChars.CrLf
        StrSQL += "TurnoID " & ControlChars.CrLf
        StrSQL += " ) values ("
        StrSQL += "'" & m_CoppiaNumerazione & "'," & ControlChars.CrLf
        StrSQL += "'" & m_TorneoID & "'," & ControlChars.CrLf
        StrSQL += "'" & m_Partecipante1ID & "'," & ControlChars.CrLf
        StrSQL += "'" & m_Partecipante2ID & "', " & ControlChars.CrLf
        StrSQL += "'" & m_Confermato & "', " & ControlChars.CrLf
        StrSQL += "'" & m_TurnoID & "' " & ControlChars.CrLf
        StrSQL += ")"
        Try
            ' The ID returned by InsertSQL is stored in m_CoppiaID, so a later Update or Delete on
            ' this object targets the new row. If InsertSQL throws, newid keeps its Integer
            ' default of 0 and m_CoppiaID is left unchanged.
            newid = mydb.InsertSQL(StrSQL)
            m_CoppiaID = newid
        Catch ex As Exception
            Return newid
        End Try
        Return newid
    End Function
    ''' <summary>
    ''' Writes every stored column back to the row identified by m_CoppiaID. It returns the value
    ''' from ExecuteSQL, or 0 if the statement throws. An object that was never loaded or inserted
    ''' still has CoppiaID 0 and therefore targets CoppiaID 0.
    ''' </summary>
    Public Function Update() As Integer
        Dim mydb As New MySQLConnection("")
        Dim StrSQL As String = ""
        StrSQL = "Update TblTorneoCoppia set "
        StrSQL += "CoppiaNumerazione=" & m_CoppiaNumerazione & ","
        StrSQL += "TorneoID=" & m_TorneoID & ","
        StrSQL += "Partecipante1ID=" & m_Partecipante1ID & ","
        StrSQL += "Partecipante2ID=" & m_Partecipante2ID & ", "
        StrSQL += "Confermato=" & m_Confermato & ", "
        StrSQL += "TurnoID=" & m_TurnoID & " "
        StrSQL += "where CoppiaID=" & m_CoppiaID
        Try
            Return mydb.ExecuteSQL(StrSQL)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Removes one pair by its ID. It returns the ExecuteSQL result, or 0 when the statement
    ''' throws, because CurrErr is still 0 at that point.
    ''' </summary>
    Public Shared Function Delete(ByVal PID As Integer) As Integer
        Dim mydb As New MySQLConnection("")
        Dim StrSQL As String = ""
        Dim CurrErr As Integer = 0
        StrSQL = "Delete from TblTorneoCoppia where CoppiaID=" & PID

        Try
            CurrErr = mydb.ExecuteSQL(StrSQL)
        Catch ex As Exception
            Return CurrErr
        End Try
        Return CurrErr

    End Function
    ''' <summary>
    ''' Removes every pair of the tournament across all of its turns. The return convention is the
    ''' same as in Delete.
    ''' </summary>
    Public Shared Function DeleteByTorneo(ByVal PID As Integer) As Integer
        Dim mydb As New MySQLConnection("")
        Dim StrSQL As String = ""
        Dim CurrErr As Integer = 0
        StrSQL = "Delete from TblTorneoCoppia where TorneoID=" & PID

        Try
            CurrErr = mydb.ExecuteSQL(StrSQL)
        Catch ex As Exception
            Return CurrErr
        End Try
        Return CurrErr

    End Function
    ''' <summary>
    ''' Shifts by one the number of every pair in the tournament whose number is at or above
    ''' PCoppiaNumerazione. The filter has no TurnoID, so pairs in every turn are shifted. Crescente
    ''' True adds one, which frees that number. The default False subtracts one: after pair 3 of
    ''' pairs 1 to 5 is deleted, calling this with 3 turns 4 and 5 into 3 and 4. If it is called
    ''' before the delete, pair 3 becomes 2 and duplicates the existing pair 2.
    ''' </summary>
    Public Shared Function NumeraCoppie(ByVal PTorneoID As Integer, ByVal PCoppiaNumerazione As Integer, Optional ByVal Crescente As Boolean = False) As Integer
        Dim mydb As New MySQLConnection("")
        Dim StrSQL As String = ""
        Dim CurrErr As Integer = 0
        StrSQL = "Update TblTorneoCoppia "
        If Crescente Then
            StrSQL += "Set CoppiaNumerazione = CoppiaNumerazione+1 "
        Else
            StrSQL += "Set CoppiaNumerazione = CoppiaNumerazione-1 "
        End If
        StrSQL += " where TorneoID=" & PTorneoID
        StrSQL += " and CoppiaNumerazione>=" & PCoppiaNumerazione
        Try
            CurrErr = mydb.ExecuteSQL(StrSQL)
        Catch ex As Exception
            Return CurrErr
        End Try
        Return CurrErr

    End Function

    ''' <summary>
    ''' Returns the next free pair number, which is the highest existing number plus one, optionally
    ''' counted within one turn. For example, a maximum of 7 gives 8. ifnull makes an empty
    ''' tournament return 0 + 1 = 1, and a failed query also returns 1.
    ''' </summary>
    Public Shared Function GetMaxNumeroCoppia(ByVal PTorneoID As Integer, Optional ByVal PTurnoID As Integer = 0) As Integer
        Dim Obj As New Coppia
        Dim CurrErr As Integer = 0
        Dim StrSQL As String = ""
        Dim MysqlDB As New MySQLConnection("")
        Dim mydataset As New DataSet
        StrSQL = "Select ifnull(max(CoppiaNumerazione),0) from TblTorneoCoppia "
        StrSQL += " where torneoID=" & PTorneoID
        If PTurnoID > 0 Then
            StrSQL += " and TurnoID=" & PTurnoID
        End If
        Try
            Return MysqlDB.ExecuteScalar(StrSQL) + 1
        Catch ex As Exception
            Return 1
        End Try
    End Function

#End Region
End Class
