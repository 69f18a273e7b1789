Imports CalmeTec
''' <summary>
''' Plain value holder whose fields are all Integer and start at 0. Each property reads or writes
''' its field directly, with no range check, so any value, negative included, is stored as given.
''' </summary>
Public Class PosizionePunti
    Private m_Posizione As Integer = 0
    Private m_CoppiaNumero As Integer = 0
    Private m_Punteggio As Integer = 0
    Private m_Risultato As Integer = 0
    Private m_turno As Integer = 0
    Private m_Girone As Integer = 0
    Property Posizione() As Integer
        Get
            Return m_Posizione
        End Get
        Set(ByVal Value As Integer)
            m_Posizione = Value
        End Set
    End Property
    Property CoppiaNumero() As Integer
        Get
            Return m_CoppiaNumero
        End Get
        Set(ByVal Value As Integer)
            m_CoppiaNumero = Value
        End Set
    End Property

    Property Punteggio() As Integer
        Get
            Return m_Punteggio
        End Get
        Set(ByVal Value As Integer)
            m_Punteggio = Value
        End Set
    End Property

    Property Risultato() As Integer
        Get
            Return m_Risultato
        End Get
        Set(ByVal Value As Integer)
            m_Risultato = Value
        End Set
    End Property

    Property Turno() As Integer
        Get
            Return m_turno
        End Get
        Set(ByVal Value As Integer)
            m_turno = Value
        End Set
    End Property

    Property Girone() As Integer
        Get
            Return m_Girone
        End Get
        Set(ByVal Value As Integer)
            m_Girone = Value
        End Set
    End Property


    ''' <summary>
    ''' At class level Dim declares a private field, the same as the Private fields above, so these
    ''' counters are reachable only through their properties.
    ''' </summary>
    Dim m_PartiteGiocate As Integer = 0
    Property PartiteGiocate() As Integer
        Get
            Return m_PartiteGiocate
        End Get
        Set(ByVal Value As Integer)
            m_PartiteGiocate = Value
        End Set
    End Property

    Dim m_PartiteVinte As Integer = 0
    Property PartiteVinte() As Integer
        Get
            Return m_PartiteVinte
        End Get
        Set(ByVal Value As Integer)
            m_PartiteVinte = Value
        End Set
    End Property

    Dim m_PartiteVinteTav As Integer = 0
    Property PartiteVinteTav() As Integer
        Get
            Return m_PartiteVinteTav
        End Get
        Set(ByVal Value As Integer)
            m_PartiteVinteTav = Value
        End Set
    End Property

    Dim m_PartitePareggiate As Integer = 0
    Property PartitePareggiate() As Integer
        Get
            Return m_PartitePareggiate
        End Get
        Set(ByVal Value As Integer)
            m_PartitePareggiate = Value
        End Set
    End Property


    Dim m_PartitePerse As Integer = 0
    Property PartitePerse() As Integer
        Get
            Return m_PartitePerse
        End Get
        Set(ByVal Value As Integer)
            m_PartitePerse = Value
        End Set
    End Property

End Class
''' <summary>
''' Maps rows of TblTorneoTurnoClassifica. The shared methods read and delete rows, while the
''' instance methods AddNew and Update write the current object. ArchiviaTorneo fills the table from
''' a tournament's results, and the last three shared functions build report tables from it.
''' </summary>
Public Class TorneoTurnoClassifica
    ''' <summary>
    ''' Stays 0 until FillClass reads it from a row or AddNew stores the new key. Update uses it as
    ''' its where key.
    ''' </summary>
    Private m_TorneoTurnoClassificaID As Integer = 0
    Private m_TorneoID As Integer = 0
    Private m_TurnoID As Integer = 0
    Private m_UserID As Integer = 0
    Private m_Punteggio As Integer = 0
    Private m_Risultato As Integer = 0
    Private m_TorneoNome As String = ""
    ''' <summary>
    ''' The start date is kept as text and passed through DBFunctions.FormatData both when read in
    ''' FillClass and when written in AddNew and Update.
    ''' </summary>
    Private m_TorneoStartData As String = ""
    Property TorneoTurnoClassificaID() As Integer
        Get
            Return m_TorneoTurnoClassificaID
        End Get
        Set(ByVal Value As Integer)
            m_TorneoTurnoClassificaID = Value
        End Set
    End Property
    Property TorneoID() As Integer
        Get
            Return m_TorneoID
        End Get
        Set(ByVal Value As Integer)
            m_TorneoID = Value
        End Set
    End Property
    Property TurnoID() As Integer
        Get
            Return m_TurnoID
        End Get
        Set(ByVal Value As Integer)
            m_TurnoID = Value
        End Set
    End Property
    Property UserID() As Integer
        Get
            Return m_UserID
        End Get
        Set(ByVal Value As Integer)
            m_UserID = Value
        End Set
    End Property
    Property Punteggio() As Integer
        Get
            Return m_Punteggio
        End Get
        Set(ByVal Value As Integer)
            m_Punteggio = Value
        End Set
    End Property
    Property Risultato() As Integer
        Get
            Return m_Risultato
        End Get
        Set(ByVal Value As Integer)
            m_Risultato = Value
        End Set
    End Property
    Property TorneoNome() As String
        Get
            Return m_TorneoNome
        End Get
        Set(ByVal Value As String)
            m_TorneoNome = Value
        End Set
    End Property
    Property TorneoStartData() As String
        Get
            Return m_TorneoStartData
        End Get
        Set(ByVal Value As String)
            m_TorneoStartData = Value
        End Set
    End Property

    ''' <summary>
    ''' Filter and sort are appended as raw SQL fragments after "where" and "Order by". A blank or
    ''' whitespace-only argument skips its clause. If the query throws, the DataSet created above is
    ''' returned, and it has no tables.
    ''' </summary>
    Public Shared Function GetDS(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataSet
        Dim i As Integer = 0
        Dim sSql As String = ""
        Dim myConn As New MySQLConnection("")
        Dim DS As New DataSet
        sSql = "Select * from TblTorneoTurnoClassifica "
        If FilterString.Trim() <> "" Then
            sSql += " where  " & FilterString
        End If
        If SortString.Trim() <> "" Then
            sSql += " Order by " & SortString
        End If
        Try
            DS = myConn.GetDS(sSql)
        Catch ex As Exception
            Return DS
        End Try
        Return DS
    End Function
    ''' <summary>
    ''' Runs the same query as GetDS and turns each row into an object through FillClass, keeping
    ''' the row order of the result. A failed query gives an empty collection. The instance created
    ''' on this line is only a placeholder that the loop replaces.
    ''' </summary>
    Public Shared Function GetItems(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As Collections.ObjectModel.Collection(Of TorneoTurnoClassifica)
        Dim anItem As New TorneoTurnoClassifica
        Dim ItemList As New Collections.ObjectModel.Collection(Of TorneoTurnoClassifica)
        Dim i As Integer = 0
        Dim sSql As String = ""
        Dim myConn As New MySQLConnection("")
        Dim DS As New DataSet
        sSql = "Select * from TblTorneoTurnoClassifica "
        If FilterString.Trim() <> "" Then
            sSql += " where  " & FilterString
        End If
        If SortString.Trim() <> "" Then
            sSql += " Order by " & SortString
        End If
        Try
            DS = myConn.GetDS(sSql)
        Catch ex As Exception
            Return ItemList
        End Try

        ' Tables(0) is read outside the Try, so the query must have produced a result table. A
        ' table with zero rows simply yields an empty collection.
        For i = 0 To DS.Tables(0).Rows.Count - 1
            anItem = FillClass(DS.Tables(0).Rows(i))
            ItemList.Add(anItem)
        Next
        Return ItemList
    End Function
    ''' <summary>
    ''' Looks up one row by key. When no row matches or the query fails, the caller gets a fresh
    ''' object whose fields are all 0 or empty, so an ID of 0 tells "not found" apart from a loaded
    ''' row.
    ''' </summary>
    Public Shared Function GetItem(ByVal PTorneoTurnoClassificaID As Integer) As TorneoTurnoClassifica
        Dim TorneoTurnoClassifica As New TorneoTurnoClassifica
        Dim i As Integer = 0
        Dim sSql As String = ""
        Dim myConn As New MySQLConnection("")
        Dim DS As New DataSet

        sSql = "Select * from TblTorneoTurnoClassifica "
        sSql += " where TorneoTurnoClassificaID=" & PTorneoTurnoClassificaID

        Try
            DS = myConn.GetDS(sSql)
        Catch ex As Exception
            Return TorneoTurnoClassifica
        End Try

        If DS.Tables(0).Rows.Count > 0 Then
            TorneoTurnoClassifica = FillClass(DS.Tables(0).Rows(0))
        End If
        Return TorneoTurnoClassifica
    End Function
    ''' <summary>
    ''' Concatenating "" with a column value turns DBNull into an empty string. Each numeric field
    ''' therefore becomes 0 for null and the converted column value otherwise. For example, a null
    ''' Punteggio gives "" and then 0, while 15 gives "15" and then 15. The object created on the
    ''' first line is replaced by the one made inside the With block.
    ''' </summary>
    Shared Function FillClass(ByVal RowToFill As DataRow) As TorneoTurnoClassifica
        Dim aTorneoTurnoClassifica As New TorneoTurnoClassifica
        With RowToFill
            aTorneoTurnoClassifica = New TorneoTurnoClassifica
            aTorneoTurnoClassifica.m_TorneoTurnoClassificaID = IIf("" & .Item("TorneoTurnoClassificaID") = "", 0, .Item("TorneoTurnoClassificaID"))
            aTorneoTurnoClassifica.m_TorneoID = IIf("" & .Item("TorneoID") = "", 0, .Item("TorneoID"))
            aTorneoTurnoClassifica.m_TurnoID = IIf("" & .Item("TurnoID") = "", 0, .Item("TurnoID"))
            aTorneoTurnoClassifica.m_UserID = IIf("" & .Item("UserID") = "", 0, .Item("UserID"))
            aTorneoTurnoClassifica.m_Punteggio = IIf("" & .Item("Punteggio") = "", 0, .Item("Punteggio"))
            aTorneoTurnoClassifica.m_Risultato = IIf("" & .Item("Risultato") = "", 0, .Item("Risultato"))
            ' A null name becomes an empty string rather than Nothing, so later calls such as
            ' Replace in AddNew and Update work on it.
            aTorneoTurnoClassifica.m_TorneoNome = "" & .Item("TorneoNome")
            aTorneoTurnoClassifica.m_TorneoStartData = DBFunctions.FormatData("" & .Item("TorneoStartData"))
        End With
        Return aTorneoTurnoClassifica
    End Function
    ''' <summary>
    ''' Inserts every column except the key. Numbers are written as quoted literals, and single
    ''' quotes in the name are doubled so the text stays one SQL string. The return is whatever
    ''' InsertSQL gives, or 0 if it throws. ArchiviaTorneo treats any value of 0 or less as a failed
    ''' insert.
    ''' </summary>
    Function AddNew() As Integer
        Dim MyConn As New MySQLConnection("")
        Dim sSql As String = ""
        Dim NewID As Integer
        sSql = "Insert into TblTorneoTurnoClassifica ("
        sSql += "TorneoID," & vbCrLf
        sSql += "TurnoID," & vbCrLf
        sSql += "UserID," & vbCrLf
        sSql += "Punteggio," & vbCrLf
        sSql += "Risultato, " & vbCrLf
        sSql += "TorneoNome," & vbCrLf
        sSql += "TorneoStartData " & vbCrLf
        sSql += " ) values ("
        sSql += "'" & m_TorneoID & "'," & vbCrLf
        sSql += "'" & m_TurnoID & "'," & vbCrLf
        sSql += "'" & m_UserID & "'," & vbCrLf
        sSql += "'" & m_Punteggio & "'," & vbCrLf
        sSql += "'" & m_Risultato & "', " & vbCrLf
        sSql += "'" & m_TorneoNome.Replace("'", "''") & "'," & vbCrLf
        sSql += "'" & DBFunctions.FormatData(m_TorneoStartData) & "' " & vbCrLf
        sSql += ")"
        Try
            NewID = MyConn.InsertSQL(sSql)
            ' The key is stored on the object only when the insert did not throw, so a later
            ' Update on this object targets the new row.
            m_TorneoTurnoClassificaID = NewID
        Catch ex As Exception
            Return NewID
        End Try
        Return NewID
    End Function
    ''' <summary>
    ''' Rewrites every column of the row whose key equals this object's ID. The object must
    ''' therefore have come from FillClass or a successful AddNew first. The return is ExecuteSQL's
    ''' result, or 0 when the statement throws.
    ''' </summary>
    Function [Update]() As Integer
        Dim MyConn As New MySQLConnection("")
        Dim sSql As String = ""
        Dim Retour As Integer
        sSql = "Update TblTorneoTurnoClassifica set "
        sSql += "TorneoID=" & m_TorneoID & "," & vbCrLf
        sSql += "TurnoID=" & m_TurnoID & "," & vbCrLf
        sSql += "UserID=" & m_UserID & "," & vbCrLf
        sSql += "Punteggio=" & m_Punteggio & "," & vbCrLf
        sSql += "Risultato=" & m_Risultato & ", " & vbCrLf
        sSql += "torneoNome='" & m_TorneoNome.Replace("'", "''") & "'," & vbCrLf
        sSql += "TorneoStartData='" & DBFunctions.FormatData(m_TorneoStartData) & "' " & vbCrLf
        sSql += "where TorneoTurnoClassificaID=" & m_TorneoTurnoClassificaID
        Try
            Retour = MyConn.ExecuteSQL(sSql)
        Catch ex As Exception
            Return Retour
        End Try
        Return Retour
    End Function
    ''' <summary>
    ''' Removes one row by key and returns ExecuteSQL's result, or 0 if the statement throws.
    ''' </summary>
    Public Shared Function Delete(ByVal PID As Integer) As Integer
        Dim MyConn As New MySQLConnection("")
        Dim sSql As String = ""
        Dim RetVal As Integer
        sSql = "Delete from TblTorneoTurnoClassifica where TorneoTurnoClassificaID=" & PID
        Try
            RetVal = MyConn.ExecuteSQL(sSql)
        Catch ex As Exception
            Return RetVal
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Copies a tournament's per-round pair results into this table, writing one row per player.
    ''' Each row stores the player's AssociatoID as UserID and the tournament's description and
    ''' start date. Players not found among the tournament's participants are skipped and listed in
    ''' the returned message.
    ''' </summary>
    Public Shared Function ArchiviaTorneo(ByVal PtorneoID As Integer) As String
        Dim i As Integer = 0
        Dim sSql As String = ""
        Dim MyConn As New MySQLConnection("")
        Dim DS As New DataSet
        ' Guard against archiving twice: any existing row for this tournament stops the import. A
        ' partly failed import also leaves rows behind, so a rerun stops here too.
        If GetItems("TorneoID=" & PtorneoID).Count > 0 Then Return "Torneo già archiviato"
        Dim Torneo As Torneo = Torneo.GetItem(PtorneoID)
        ' Joins each stored position row to the pair table by pair number (CoppiaID =
        ' CoppiaNumerazione) and round (turno = TurnoID). Both sides are restricted to the same
        ' tournament, and the result is ordered by round, so every result row carries both players
        ' of that pair.
        sSql += "select distinct TF.torneoID,Turno, TC.CoppiaID,Tf.Punteggio,TF.Risultato,Partecipante1ID,Partecipante2ID  from  " & vbCrLf
        sSql += "( " & vbCrLf
        sSql += "select TCP.TorneoID , TCP.CoppiaID, TCP.Turno, TCP.Punteggio, TCP.Risultato " & vbCrLf
        sSql += "from tbltorneoclassificaposizione TCP " & vbCrLf
        sSql += ") TF , " & vbCrLf
        sSql += "TbltorneoCoppia TC " & vbCrLf
        sSql += "where  " & vbCrLf
        sSql += "TC.CoppiaNumerazione = tf.CoppiaID and TC.TurnoID = tf.turno " & vbCrLf
        sSql += "and tf.torneoID=" & PtorneoID & " and tc.torneoID=" & PtorneoID & " " & vbCrLf
        sSql += "order by turno " & vbCrLf
        Try
            DS = MyConn.GetDS(sSql)
        Catch ex As Exception
            Return "Errore nell'importazione del torneo"
        End Try
        ' A query that succeeds but matches nothing still has one empty table. It skips this
        ' check, runs no loop iterations, and reports a successful import.
        If DS.Tables.Count = 0 Then Return "Nessun torneo da importare"
        Dim Aclass As TorneoTurnoClassifica
        Dim Apart As Partecipante
        Dim ErrorReturn As String = ""
        ' Participants of this tournament keyed by ID, so each player in a result row is resolved
        ' with one lookup instead of one query per row.
        Dim DictonaryPart As SortedList(Of Integer, Partecipante) = Partecipante.GetItemsList("TorneoID=" & PtorneoID, "")
        For i = 0 To DS.Tables(0).Rows.Count - 1
            With DS.Tables(0).Rows(i)
                Aclass = New TorneoTurnoClassifica
                Apart = New Partecipante
                If DictonaryPart.ContainsKey(.Item("Partecipante1ID")) Then
                    Apart = DictonaryPart(.Item("Partecipante1ID"))
                    ' Both players of a pair get identical score, result, tournament and round
                    ' values. Only UserID differs between their two rows.
                    Aclass.m_Punteggio = .Item("Punteggio")
                    Aclass.m_Risultato = .Item("Risultato")
                    Aclass.m_TorneoID = .Item("TorneoID")
                    Aclass.m_TurnoID = .Item("Turno")
                    Aclass.m_UserID = Apart.AssociatoID
                    Aclass.m_TorneoNome = Torneo.Descrizione
                    Aclass.m_TorneoStartData = Torneo.TorneoInizioData
                    ' Stops at the first failed insert. Rows already written stay in the table.
                    If Aclass.AddNew() <= 0 Then Return "Errore nell'importazione del torneo"
                Else
                    ' Unknown player IDs are collected with a trailing comma; for example, missing
                    ' players 12 and 15 give "12,15,".
                    ErrorReturn &= .Item("Partecipante1ID") & ","
                End If
            End With
            ' The same result row is processed again for the pair's second player, using the same
            ' rules as the first.
            With DS.Tables(0).Rows(i)
                Aclass = New TorneoTurnoClassifica
                Apart = New Partecipante

                If DictonaryPart.ContainsKey(.Item("Partecipante2ID")) Then
                    Apart = DictonaryPart(.Item("Partecipante2ID"))
                    Aclass.m_Punteggio = .Item("Punteggio")
                    Aclass.m_Risultato = .Item("Risultato")
                    Aclass.m_TorneoID = .Item("TorneoID")
                    Aclass.m_TurnoID = .Item("Turno")
                    Aclass.m_UserID = Apart.AssociatoID
                    Aclass.m_TorneoNome = Torneo.Descrizione
                    Aclass.m_TorneoStartData = Torneo.TorneoInizioData
                    If Aclass.AddNew() <= 0 Then Return "Errore nell'importazione del torneo"
                Else
                    ErrorReturn &= .Item("Partecipante2ID") & ","
                End If
            End With
        Next
        ' A non-empty list of missing players changes only the wording: the rows for all players
        ' that were found have already been written.
        If ErrorReturn.Trim() <> "" Then
            Return "Torneo importato correttamente - Tranne i partecipanti : " & ErrorReturn
        Else
            Return "Torneo importato correttamente"
        End If
    End Function

    ''' <summary>
    ''' Builds a standings table. A first query counts each user's rows as Turni and fetches
    ''' Username, ordered by username. For each user, a second query sums Punteggio and Risultato
    ''' over that user's best rows, and positions are then numbered in score order. FilterString is
    ''' inserted into both queries, so it must be valid in each.
    ''' </summary>
    Public Shared Function GetClassificaTurni(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataTable
        Dim i As Integer = 0
        Dim sSql As String = ""
        Dim myConn As New MySQLConnection("")
        Dim DS As New DataSet
        Dim DT As New DataTable
        Dim DS1 As New DataSet
        sSql = "Select T.UserId,Username,Count(T.UserID) Turni, TorneoId from TblTorneoTurnoClassifica T "
        sSql += "left join aspnet_users on aspnet_Users.userID=T.UserId  "
        If FilterString <> "" Then
            sSql += " where " & FilterString
        End If
        sSql += " group by T.UserID order by username "
        Try
            DS1 = myConn.GetDS(sSql)
        Catch ex As Exception
            Return DT
        End Try
        ' Posizione and UserID are String columns, so the numeric position is stored as text.
        DT.Columns.Add("Posizione", GetType(String))
        DT.Columns.Add("UserID", GetType(String))
        DT.Columns.Add("Username", GetType(String))
        DT.Columns.Add("Punteggio", GetType(Integer))
        DT.Columns.Add("Risultato", GetType(Integer))
        DT.Columns.Add("Turni", GetType(Integer))
        Dim R As DataRow
        ' Each user costs one extra query. A user whose query throws is silently left out of the
        ' table.
        For i = 0 To DS1.Tables(0).Rows.Count - 1
            sSql = "Select Sum(Punteggio) Punteggio, sum(Risultato) Risultato, UserId " & vbCrLf
            sSql += "from (select * from tbltorneoturnoclassifica  " & vbCrLf
            sSql += "where userid=" & DS1.Tables(0).Rows(i).Item("UserID") & vbCrLf
            If FilterString.Trim() <> "" Then
                sSql += " and " & FilterString & " " & vbCrLf
            End If

            ' Inside the user's rows, the best come first by Punteggio and then by Risultato, and
            ' "limit 0,32" keeps at most 32 of them. A user with 40 rows has only the best 32
            ' summed, while one with 5 rows has all 5 summed. Turni still counts every row.
            sSql += " order by punteggio desc, risultato desc " & vbCrLf
            sSql += "limit 0,32) T " & vbCrLf
            sSql += "group by userid" & vbCrLf
            Try
                DS = myConn.GetDS(sSql)

                R = DT.NewRow
                ' Provisional number in username order, overwritten once all rows are in.
                R.Item("Posizione") = i + 1
                R.Item("UserID") = DS1.Tables(0).Rows(i).Item("UserID")
                R.Item("Username") = DS1.Tables(0).Rows(i).Item("Username")
                R.Item("Punteggio") = DS.Tables(0).Rows(0).Item("Punteggio")
                R.Item("Risultato") = DS.Tables(0).Rows(0).Item("Risultato")
                R.Item("Turni") = DS1.Tables(0).Rows(i).Item("Turni")
                DT.Rows.Add(R)
                ' The view's sort is the same on every pass. Setting it here means the renumbering
                ' loop below sees rows by Punteggio and then Risultato, both descending.
                DT.DefaultView.Sort = "Punteggio Desc,Risultato Desc"
            Catch ex As Exception
            End Try
        Next
        ' Positions follow the sorted standings, not the username order of the rows.
        For i = 0 To DT.DefaultView.Count - 1
            ' Posizione is not a sort key, so writing it does not reorder the view during the
            ' loop. Equal totals still receive distinct consecutive numbers, and a skipped user
            ' leaves no gap.
            DT.DefaultView(i).Item("Posizione") = i + 1
        Next

        Return DT
    End Function
    ''' <summary>
    ''' The inner query picks the rows matching the filter, best first by Punteggio and then
    ''' Risultato. When NumeroDaConsiderare is above 0 it keeps only that many, while 0 keeps all
    ''' rows. The outer query then reorders the kept rows by SortString, or by tournament when none
    ''' is given. A failure returns an empty DataTable.
    ''' </summary>
    Public Shared Function GetBestTurni(Optional ByVal FilterString As String = "", Optional ByVal NumeroDaConsiderare As Integer = 0, Optional ByVal SortString As String = "") As DataTable
        Dim i As Integer = 0
        Dim sSql As String = ""
        Dim myConn As New MySQLConnection("")
        Dim DS As New DataSet
        Dim DT As New DataTable
        Dim DS1 As New DataSet
        sSql = "Select * from TblTorneoTurnoClassifica T "
        If FilterString <> "" Then
            sSql += "where " & FilterString
        End If
        sSql += " order by Punteggio desc,Risultato desc"
        If NumeroDaConsiderare > 0 Then
            sSql += " limit 0," & NumeroDaConsiderare
        End If
        ' Wrapping is needed so the limit chooses the best rows before the display order is
        ' applied. Sorting the outer query differently does not change which rows are kept. For
        ' example, with 10 the ten best rows are chosen and then listed by torneoID.
        sSql = "Select * from ( " & sSql & " ) T1 "
        If SortString.Trim() <> "" Then
            sSql += "order by " & SortString
        Else
            sSql += "order by T1.torneoID "
        End If
        Try
            DT = myConn.GetDS(sSql).Tables(0)
        Catch ex As Exception
            Return DT
        End Try
        Return DT
    End Function

    Public Shared Function GetTurniList(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataTable
        Dim i As Integer = 0
        Dim sSql As String = ""
        Dim myConn As New MySQLConnection("")
        Dim DS As New DataSet
        ' DISTINCT applies to the whole selected row, not just the bracketed name. Rows written by
        ' ArchiviaTorneo share one name and date per tournament, so each archived tournament
        ' appears once.
        sSql = "Select distinct(torneoNome),torneoStartData,torneoID from TblTorneoTurnoClassifica "
        If FilterString.Trim() <> "" Then
            sSql += " where  " & FilterString
        End If
        If SortString.Trim() <> "" Then
            sSql += " Order by " & SortString
        End If
        Try
            DS = myConn.GetDS(sSql)
        Catch ex As Exception
            ' A failed query gives a new DataTable with no columns, so callers must not assume the
            ' selected columns exist.
            Return New DataTable
        End Try
        Return DS.Tables(0)
    End Function

End Class
