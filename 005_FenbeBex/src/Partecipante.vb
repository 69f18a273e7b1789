Imports System.Collections.ObjectModel


''' <summary>
''' Maps one row of TblTorneoPartecipante: instances hold the column values, shared methods query
''' the table and build instances from the rows, and instance methods write one instance back.
''' </summary>
Public Class Partecipante
    ''' <summary>
    ''' Stays 0 until a loader fills it or AddNew stores the generated key. Update targets the row
    ''' by this value, and GetItemsList uses it as the key.
    ''' </summary>
    Private m_PartecipanteID As Integer = 0
    Private m_TorneoID As Integer = 0
    Private m_AssociatoID As Integer = 0
    ''' <summary>
    ''' Filled only by the loaders that join aspnet_users (GetItemsList and GetItemsWithUsername).
    ''' GetItems and GetItem leave it empty, and AddNew and Update never write it.
    ''' </summary>
    Private m_Username As String = ""
    Private m_SocioProposto As String = ""
    ''' <summary>
    ''' Punteggio and Risultato are the totals that UpdateScores recomputes by summing the per-round
    ''' classification rows of the pairs this participant belonged to.
    ''' </summary>
    Private m_Punteggio As Integer = 0
    Private m_Risultato As Integer = 0

    Public Property PartecipanteID() As Integer
        Get
            Return m_PartecipanteID
        End Get
        Set(ByVal Value As Integer)
            m_PartecipanteID = Value
        End Set
    End Property
    Public Property TorneoID() As Integer
        Get
            Return m_TorneoID
        End Get
        Set(ByVal Value As Integer)
            m_TorneoID = Value
        End Set
    End Property
    Public Property AssociatoID() As Integer
        Get
            Return m_AssociatoID
        End Get
        Set(ByVal Value As Integer)
            m_AssociatoID = Value
        End Set
    End Property
    Public Property Username() As String
        Get
            Return m_Username
        End Get
        Set(ByVal Value As String)
            m_Username = Value
        End Set
    End Property
    Public Property SocioProposto() As String
        Get
            Return m_SocioProposto
        End Get
        Set(ByVal Value As String)
            m_SocioProposto = Value
        End Set
    End Property
    Public Property Punteggio() As Integer
        Get
            Return m_Punteggio
        End Get
        Set(ByVal Value As Integer)
            m_Punteggio = Value
        End Set
    End Property
    Public Property Risultato() As Integer
        Get
            Return m_Risultato
        End Get
        Set(ByVal Value As Integer)
            m_Risultato = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns the raw rows as a DataSet. If the query throws, the DataSet created at the start is
    ''' returned with no tables, so callers should check Tables.Count before reading Tables(0).
    ''' </summary>
    Public Shared Function GetDS(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataSet
        Dim idx As Integer = 0
        Dim _sSQL As String = ""
        Dim _Db As New CalmeTec.MySQLConnection("")
        Dim _dtRet As New DataSet
        _sSQL = "Select * from TblTorneoPartecipante "
        ' Parses as (FilterString.Trim = "") = False, so a filter made only of spaces is skipped.
        ' The text is appended verbatim and must be a valid SQL condition: "TorneoID=3" produces
        ' "Select * from TblTorneoPartecipante  where  TorneoID=3".
        If FilterString.Trim = "" = False Then _sSQL += " where  " & FilterString
        If SortString.Trim = "" = False Then _sSQL += " Order by " & SortString
        Try
            _dtRet = _Db.GetDS(_sSQL)
        Catch ex As Exception
            Return _dtRet
        End Try
        Return _dtRet
    End Function


    ''' <summary>
    ''' Lists the participants of one tournament who are not yet in any pair, with their usernames,
    ''' sorted by username. The inner join with aspnet_users leaves out participants whose
    ''' AssociatoID has no matching UserID.
    ''' </summary>
    Public Shared Function GetPartecipanteScoppiato(ByVal TorneoID As Integer) As DataSet
        Dim idx As Integer = 0
        Dim _sSQL As String = ""
        Dim _Db As New CalmeTec.MySQLConnection("")
        Dim _dtRet As New DataSet
        _sSQL = "select PartecipanteID ,Username,SocioProposto " & vbCrLf
        _sSQL &= "from tbltorneopartecipante a,aspnet_users b " & vbCrLf
        ' The two NOT IN subqueries exclude anyone already stored in tbltorneocoppia for this
        ' tournament, as either first or second member.
        _sSQL &= "     where  a.PartecipanteID not in (select partecipante1ID from tbltorneocoppia where torneoID=" & TorneoID & ") " & vbCrLf
        _sSQL &= "      and   a.PartecipanteID not in (select partecipante2ID from tbltorneocoppia where torneoID=" & TorneoID & ") " & vbCrLf
        _sSQL &= "      and   b.UserID= a.AssociatoID " & vbCrLf
        _sSQL &= "      and   a.torneoID=" & TorneoID & vbCrLf
        _sSQL &= "order by username "
        Try
            _dtRet = _Db.GetDS(_sSQL)
        Catch ex As Exception
            Return _dtRet
        End Try
        Return _dtRet
    End Function

    ''' <summary>
    ''' Counts the rows for one tournament. The scalar is converted implicitly to Integer. Any
    ''' exception yields 0, which looks the same as a tournament with no participants.
    ''' </summary>
    Public Shared Function GetNumeroPartecipanti(ByVal TorneoID As Integer) As Integer
        Dim idx As Integer = 0
        Dim _sSQL As String = ""
        Dim _Db As New CalmeTec.MySQLConnection("")
        Dim _dtRet As New DataSet
        _sSQL = "select count(PartecipanteID) " & vbCrLf
        _sSQL &= "from tbltorneopartecipante " & vbCrLf
        _sSQL &= "     where  torneoID=" & TorneoID & vbCrLf
        Try
            Return _Db.ExecuteScalar(_sSQL)
        Catch ex As Exception
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Builds one Partecipante per row in query order, so SortString takes effect. Username stays
    ''' empty because this query has no join. On a failed query it returns an empty collection.
    ''' </summary>
    Public Shared Function GetItems(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As Collection(Of Partecipante)
        Dim ResultItems As New Collection(Of Partecipante)
        Dim newItem As New Partecipante
        Dim idx As Integer = 0
        Dim _sSQL As String = ""
        Dim _Db As New CalmeTec.MySQLConnection("")
        Dim _dtRet As New DataSet
        _sSQL = "Select * from TblTorneoPartecipante "
        If FilterString.Trim = "" = False Then _sSQL += " where  " & FilterString
        If SortString.Trim = "" = False Then _sSQL += " Order by " & SortString
        Try
            _dtRet = _Db.GetDS(_sSQL)
        Catch ex As Exception
            Return ResultItems
        End Try
        For idx = 0 To _dtRet.Tables(0).Rows.Count - 1
            Dim myRow As DataRow = _dtRet.Tables(0).Rows(idx)
            ' A fresh object is needed for each row. Without it, every entry in the collection
            ' would be the same instance, holding the values of the last row.
            newItem = New Partecipante
            ' Concatenating a DBNull with "" gives "", so NULL or empty columns become 0.
            ' Otherwise IIf returns the raw column value, which is converted implicitly to Integer
            ' on assignment.
            newItem.m_PartecipanteID = IIf("" & myRow.Item("PartecipanteID") = "", 0, myRow.Item("PartecipanteID"))
            newItem.m_TorneoID = IIf("" & myRow.Item("TorneoID") = "", 0, myRow.Item("TorneoID"))
            newItem.m_AssociatoID = IIf("" & myRow.Item("AssociatoID") = "", 0, myRow.Item("AssociatoID"))
            newItem.m_SocioProposto = "" & myRow.Item("SocioProposto")
            newItem.m_Punteggio = IIf("" & myRow.Item("Punteggio") = "", 0, myRow.Item("Punteggio"))
            newItem.m_Risultato = IIf("" & myRow.Item("Risultato") = "", 0, myRow.Item("Risultato"))
            ResultItems.Add(newItem)
        Next
        Return ResultItems
    End Function

    ''' <summary>
    ''' Same mapping as GetItems, but joined to aspnet_users so that Username is filled. The result
    ''' is keyed by PartecipanteID, so iteration order is ascending ID whatever SortString says.
    ''' </summary>
    Public Shared Function GetItemsList(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As SortedList(Of Integer, Partecipante)
        Dim ResultItems As New SortedList(Of Integer, Partecipante)
        Dim newItem As New Partecipante
        Dim idx As Integer = 0
        Dim _sSQL As String = ""
        Dim _Db As New CalmeTec.MySQLConnection("")
        Dim _dtRet As New DataSet
        _sSQL = "Select a.*,b.Username from TblTorneoPartecipante a,aspnet_users b "
        _sSQL &= "where a.AssociatoID=b.UserID "
        ' FilterString is appended with "and" here, because the WHERE clause already holds the
        ' join condition.
        If FilterString.Trim = "" = False Then _sSQL += " and  " & FilterString
        If SortString.Trim = "" = False Then _sSQL += " Order by " & SortString
        Try
            _dtRet = _Db.GetDS(_sSQL)
        Catch ex As Exception
            Return ResultItems
        End Try
        For idx = 0 To _dtRet.Tables(0).Rows.Count - 1
            Dim myRow As DataRow = _dtRet.Tables(0).Rows(idx)
            newItem = New Partecipante
            newItem.m_PartecipanteID = IIf("" & myRow.Item("PartecipanteID") = "", 0, myRow.Item("PartecipanteID"))
            newItem.m_TorneoID = IIf("" & myRow.Item("TorneoID") = "", 0, myRow.Item("TorneoID"))
            newItem.m_AssociatoID = IIf("" & myRow.Item("AssociatoID") = "", 0, myRow.Item("AssociatoID"))
            newItem.m_Username = "" & myRow.Item("Username")
            newItem.m_SocioProposto = "" & myRow.Item("SocioProposto")
            newItem.m_Punteggio = IIf("" & myRow.Item("Punteggio") = "", 0, myRow.Item("Punteggio"))
            newItem.m_Risultato = IIf("" & myRow.Item("Risultato") = "", 0, myRow.Item("Risultato"))
            ' SortedList.Add throws ArgumentException on a duplicate key. This call sits outside
            ' the Try, so two rows with the same PartecipanteID would raise the exception to the
            ' caller.
            ResultItems.Add(newItem.PartecipanteID, newItem)
        Next
        Return ResultItems
    End Function

    ''' <summary>
    ''' Returns a blank Partecipante (PartecipanteID 0) when the query fails or finds no row, so
    ''' callers detect "not found" by ID 0 rather than by Nothing. Username is not loaded.
    ''' </summary>
    Public Shared Function GetItem(ByVal PPartecipanteID As Integer) As Partecipante
        Dim newItem As New Partecipante
        Dim idx As Integer = 0
        Dim _sSQL As String = ""
        Dim _Db As New CalmeTec.MySQLConnection("")
        Dim _dtRet As New DataSet
        _sSQL = "Select * from TblTorneoPartecipante "
        _sSQL &= " where PartecipanteID=" & PPartecipanteID
        Try
            _dtRet = _Db.GetDS(_sSQL)
        Catch ex As Exception
            Return newItem
        End Try
        If _dtRet.Tables(0).Rows.Count = 0 Then Return newItem
        ' idx is still 0 here, so only the first row is mapped.
        Dim myRow As DataRow = _dtRet.Tables(0).Rows(idx)
        newItem = New Partecipante
        newItem.m_PartecipanteID = IIf("" & myRow.Item("PartecipanteID") = "", 0, myRow.Item("PartecipanteID"))
        newItem.m_TorneoID = IIf("" & myRow.Item("TorneoID") = "", 0, myRow.Item("TorneoID"))
        newItem.m_AssociatoID = IIf("" & myRow.Item("AssociatoID") = "", 0, myRow.Item("AssociatoID"))
        newItem.m_SocioProposto = "" & myRow.Item("SocioProposto")
        newItem.m_Punteggio = IIf("" & myRow.Item("Punteggio") = "", 0, myRow.Item("Punteggio"))
        newItem.m_Risultato = IIf("" & myRow.Item("Risultato") = "", 0, myRow.Item("Risultato"))
        Return newItem
    End Function

    ''' <summary>
    ''' Same join and mapping as GetItemsList, but returns a Collection in query order. SortString
    ''' therefore decides the order, and rows with repeated IDs are all kept.
    ''' </summary>
    Public Shared Function GetItemsWithUsername(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As Collection(Of Partecipante)
        Dim ResultItems As New Collection(Of Partecipante)
        Dim newItem As New Partecipante
        Dim idx As Integer = 0
        Dim _sSQL As String = ""
        Dim _Db As New CalmeTec.MySQLConnection("")
        Dim _dtRet As New DataSet
        _sSQL = "Select a.*,b.Username from TblTorneoPartecipante a,aspnet_users b "
        _sSQL &= "where a.AssociatoID=b.UserID "
        If FilterString.Trim = "" = False Then _sSQL += " and  " & FilterString
        If SortString.Trim = "" = False Then _sSQL += " Order by " & SortString
        Try
            _dtRet = _Db.GetDS(_sSQL)
        Catch ex As Exception
            Return ResultItems
        End Try
        For idx = 0 To _dtRet.Tables(0).Rows.Count - 1
            Dim myRow As DataRow = _dtRet.Tables(0).Rows(idx)
            newItem = New Partecipante
            newItem.m_PartecipanteID = IIf("" & myRow.Item("PartecipanteID") = "", 0, myRow.Item("PartecipanteID"))
            newItem.m_TorneoID = IIf("" & myRow.Item("TorneoID") = "", 0, myRow.Item("TorneoID"))
            newItem.m_AssociatoID = IIf("" & myRow.Item("AssociatoID") = "", 0, myRow.Item("AssociatoID"))
            newItem.m_Username = "" & myRow.Item("Username")
            newItem.m_SocioProposto = "" & myRow.Item("SocioProposto")
            newItem.m_Punteggio = IIf("" & myRow.Item("Punteggio") = "", 0, myRow.Item("Punteggio"))
            newItem.m_Risultato = IIf("" & myRow.Item("Risultato") = "", 0, myRow.Item("Risultato"))
            ResultItems.Add(newItem)
        Next
        Return ResultItems
    End Function

    ''' <summary>
    ''' Returns the joined rows as a DataTable for binding. It returns an empty DataTable when the
    ''' query throws or yields no table.
    ''' </summary>
    Public Shared Function GetDTWithUsername(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataTable
        Dim idx As Integer = 0
        Dim _sSQL As String = ""
        Dim _Db As New CalmeTec.MySQLConnection("")
        Dim _dtRet As New DataSet
        Dim _dtTable As New DataTable
        _sSQL = "Select a.*,b.Username from TblTorneoPartecipante a,aspnet_users b "
        _sSQL &= "where a.AssociatoID=b.UserID "
        If FilterString.Trim = "" = False Then _sSQL += " and  " & FilterString
        If SortString.Trim = "" = False Then _sSQL += " Order by " & SortString
        Try
            _dtRet = _Db.GetDS(_sSQL)
        Catch ex As Exception
            Return _dtTable
        End Try
        ' Guards against a DataSet with no tables, which indexing Tables(0) would otherwise fail
        ' on.
        If _dtRet.Tables.Count > 0 Then _dtTable = _dtRet.Tables(0)
        Return _dtTable
    End Function

    ''' <summary>
    ''' Inserts every column except PartecipanteID, which the database assigns, and Username, which
    ''' belongs to aspnet_users. Numbers are sent as quoted strings. If InsertSQL throws, the result
    ''' is 0 and m_PartecipanteID keeps its old value.
    ''' </summary>
    Public Function AddNew() As Integer
        Dim _db As New CalmeTec.MySQLConnection("")
        Dim _NewID As Integer
        Dim _sSQL As String = ""
        _sSQL = "Insert into TblTorneoPartecipante ("
        _sSQL += "TorneoID,"
        _sSQL += "AssociatoID,"
        _sSQL += "SocioProposto, "
        _sSQL += "Punteggio, "
        _sSQL += "Risultato"
        _sSQL += " ) values ("
        _sSQL += "'" & m_TorneoID & "',"
        _sSQL += "'" & m_AssociatoID & "',"
        ' Doubling single quotes keeps the literal intact: O'Neil becomes 'O''Neil'.
        _sSQL += "'" & m_SocioProposto.Replace("'", "''") & "',"
        _sSQL += "'" & m_Punteggio & "',"
        _sSQL += "'" & m_Risultato & "'"
        _sSQL += ")"
        Try
            _NewID = _db.InsertSQL(_sSQL)
            ' Storing the new key lets a later Update on this same instance reach the inserted
            ' row.
            m_PartecipanteID = _NewID
        Catch ex As Exception
            Return _NewID
        End Try
        Return _NewID
    End Function

    ''' <summary>
    ''' Writes every stored column back to the row whose PartecipanteID equals this instance's. On
    ''' an instance never loaded or added, that ID is 0. Returns ExecuteSQL's result, or 0 if it
    ''' throws.
    ''' </summary>
    Public Function Update() As Integer
        Dim _db As New CalmeTec.MySQLConnection("")
        Dim _Result As Integer
        Dim _sSQL As String = ""
        _sSQL = "Update TblTorneoPartecipante set "
        _sSQL &= "TorneoID=" & m_TorneoID & ","
        _sSQL &= "AssociatoID=" & m_AssociatoID & ","
        _sSQL &= "SocioProposto='" & m_SocioProposto.Replace("'", "''") & "', "
        _sSQL &= "Punteggio=" & m_Punteggio & ","
        _sSQL &= "Risultato=" & m_Risultato & " "
        _sSQL &= " where PartecipanteID=" & m_PartecipanteID
        Try
            _Result = _db.ExecuteSQL(_sSQL)
        Catch ex As Exception
            Return _Result
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Writes the given totals directly without recomputing them from the classification rows.
    ''' Compare UpdateScores below.
    ''' </summary>
    Public Shared Function UpdateScores_old(ByVal PPartecipanteID As Integer, ByVal PPunteggio As Integer, ByVal PRisultato As Integer) As Integer
        Dim _db As New CalmeTec.MySQLConnection("")
        Dim _Result As Integer
        Dim _sSQL As String = ""
        Dim _Dt As New DataSet
        _sSQL = "Update TblTorneoPartecipante set "
        _sSQL &= "Punteggio=" & PPunteggio & ","
        _sSQL &= "Risultato=" & PRisultato & " "
        _sSQL &= " where PartecipanteID=" & PPartecipanteID
        Try
            _Result = _db.ExecuteSQL(_sSQL)
        Catch ex As Exception
            Return _Result
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Deletes one row by PartecipanteID. On an exception it returns _Result, which is never
    ''' assigned, so the caller gets 0.
    ''' </summary>
    Shared Function Delete(ByVal PID As Integer) As Integer
        Dim _db As New CalmeTec.MySQLConnection("")
        Dim _Result, _RetValue As Integer
        Dim _sSQL As String = ""
        _sSQL = "Delete from TblTorneoPartecipante where PartecipanteID=" & PID
        Try
            _RetValue = _db.ExecuteSQL(_sSQL)
        Catch ex As Exception
            Return _Result
        End Try
        Return _RetValue
    End Function

    ''' <summary>
    ''' Deletes by this instance's TorneoID and AssociatoID, not by PartecipanteID. Every row for
    ''' that member in that tournament is removed.
    ''' </summary>
    Public Function Delete() As Integer
        Dim _db As New CalmeTec.MySQLConnection("")
        Dim _Result, _RetValue As Integer
        Dim _sSQL As String = ""
        _sSQL = "Delete from TblTorneoPartecipante where TorneoID=" & m_TorneoID & " and AssociatoID=" & m_AssociatoID
        Try
            _RetValue = _db.ExecuteSQL(_sSQL)
        Catch ex As Exception
            Return _Result
        End Try
        Return _RetValue
    End Function

    ''' <summary>
    ''' Same delete as the parameterless overload, but it uses the arguments and ignores the
    ''' instance's own fields.
    ''' </summary>
    Public Function Delete(ByVal _TorneoID As Integer, ByVal _AssociatoID As Integer) As Integer
        Dim _db As New CalmeTec.MySQLConnection("")
        Dim _Result, _RetValue As Integer
        Dim _sSQL As String = ""
        _sSQL = "Delete from TblTorneoPartecipante where TorneoID=" & _TorneoID & " and AssociatoID=" & _AssociatoID
        Try
            _RetValue = _db.ExecuteSQL(_sSQL)
        Catch ex As Exception
            Return _Result
        End Try
        Return _RetValue
    End Function

    ''' <summary>
    ''' Removes every participant row of one tournament. Returns ExecuteSQL's result, or 0 on an
    ''' exception.
    ''' </summary>
    Shared Function DeleteByTorneo(ByVal PTorneoID As Integer) As Integer
        Dim _db As New CalmeTec.MySQLConnection("")
        Dim _Result, _RetValue As Integer
        Dim _sSQL As String = ""
        _sSQL = "Delete from TblTorneoPartecipante where TorneoID=" & PTorneoID
        Try
            _RetValue = _db.ExecuteSQL(_sSQL)
        Catch ex As Exception
            Return _Result
        End Try
        Return _RetValue
    End Function

    ''' <summary>
    ''' Recomputes a participant's totals in two statements, a select followed by an update. Both
    ''' must succeed for the stored Punteggio and Risultato to change.
    ''' </summary>
    Public Shared Function UpdateScores(ByVal PPartecipanteID As Integer, ByVal PTorneoID As Integer) As Integer
        Dim _Punteggio As Integer = 0
        Dim _Risultato As Integer = 0
        Dim _db As New CalmeTec.MySQLConnection("")
        Dim _Result As Integer
        Dim _sSQL As String = ""
        Dim _Dt As New DataSet
        ' Subquery A holds the tournament's pair rows where the participant is either member. Each
        ' is matched to the classification row with the same pair number and round. Grouping by
        ' TorneoID collapses these into one row of sums: rounds scored 10 and 7 give Punteggio 17.
        _sSQL = "select sum(Punteggio) Punteggio,sum(Risultato) risultato, A.CoppiaID, TCP.TorneoID " & vbCrLf
        _sSQL &= "from TbltorneoClassificaposizione  TCP, " & vbCrLf
        _sSQL &= "( " & vbCrLf
        _sSQL &= "Select * from " & vbCrLf
        _sSQL &= "tblTorneoCoppia " & vbCrLf
        _sSQL &= "where (Partecipante1ID =" & PPartecipanteID & " or Partecipante2ID=" & PPartecipanteID & ") and torneoID=" & PTorneoID & " " & vbCrLf
        _sSQL &= ") A " & vbCrLf
        _sSQL &= "where TCP.CoppiaID=A.CoppiaNumerazione and TCP.turno=A.turnoid " & vbCrLf
        _sSQL &= "and TCP.TorneoID=" & PTorneoID & " " & vbCrLf
        _sSQL &= "group by TCP.TorneoID " & vbCrLf
        Try
            _Dt = _db.GetDS(_sSQL)
            ' When no classification rows match, no row comes back and both totals stay 0. The
            ' update below then resets the participant's stored scores to 0.
            If _Dt.Tables(0).Rows.Count > 0 Then
                ' The aliases "Punteggio" and "risultato" are looked up by name. DataTable column
                ' lookup falls back to a case-insensitive match, so "Risultato" finds "risultato".
                _Punteggio = _Dt.Tables(0).Rows(0).Item("Punteggio")
                _Risultato = _Dt.Tables(0).Rows(0).Item("Risultato")
            End If
        Catch ex As Exception
            ' A failed select returns 0 before the update runs, leaving the stored totals
            ' unchanged.
            Return _Result
        End Try
        ' The same connection object is reused for the update that stores the freshly summed
        ' totals.
        _sSQL = "Update TblTorneoPartecipante set "
        _sSQL &= "Punteggio=" & _Punteggio & ","
        _sSQL &= "Risultato=" & _Risultato & " "
        _sSQL &= " where PartecipanteID=" & PPartecipanteID
        Try
            _Result = _db.ExecuteSQL(_sSQL)
        Catch ex As Exception
            Return _Result
        End Try
        Return _Result
    End Function


End Class
