Imports System.Collections.ObjectModel
Imports CalmeTec
''' <summary>
''' Holds one row of TblTorneoClassificaPosizione. The shared methods read rows into new instances.
''' AddNew, Update and the Delete overloads write the current field values back as SQL built by
''' string concatenation.
''' </summary>
Public Class ClassificaPosizione
    ''' <summary>
    ''' Every field starts at 0. GetItems and GetItem also store 0 for a column whose text is empty,
    ''' so a database null and a value never set look the same to callers.
    ''' </summary>
    Private m_TorneoID As Integer = 0
    Private m_CoppiaID As Integer = 0
    Private m_Turno As Integer = 0
    Private m_Girone As Integer = 0
    Private m_Punteggio As Integer = 0
    Private m_Risultato As Integer = 0
    Private m_PartiteGiocate As Integer = 0
    Private m_PartiteVinte As Integer = 0
    Private m_PartiteVinteTav As Integer = 0
    Private m_PartitePareggiate As Integer = 0
    Private m_PartitePerse As Integer = 0
    ''' <summary>
    ''' TorneoID, TurnoID and CoppiaID together form the key that GetItem filters on and that Update
    ''' uses in its where clause.
    ''' </summary>
    Public Property TorneoID() As Integer
        Get
            Return m_TorneoID
        End Get
        Set(ByVal value As Integer)
            m_TorneoID = value
        End Set
    End Property
    Public Property CoppiaID() As Integer
        Get
            Return m_CoppiaID
        End Get
        Set(ByVal value As Integer)
            m_CoppiaID = value
        End Set
    End Property
    ''' <summary>
    ''' The property is named TurnoID, but it reads and writes m_Turno, which maps to the column
    ''' Turno in every SQL statement here.
    ''' </summary>
    Public Property TurnoID() As Integer
        Get
            Return m_Turno
        End Get
        Set(ByVal value As Integer)
            m_Turno = value
        End Set
    End Property
    Public Property Girone() As Integer
        Get
            Return m_Girone
        End Get
        Set(ByVal value As Integer)
            m_Girone = value
        End Set
    End Property

    Public Property Punteggio() As Integer
        Get
            Return m_Punteggio
        End Get
        Set(ByVal value As Integer)
            m_Punteggio = value
        End Set
    End Property
    Public Property Risultato() As Integer
        Get
            Return m_Risultato
        End Get
        Set(ByVal value As Integer)
            m_Risultato = value
        End Set
    End Property
    Public Property PartiteGiocate() As Integer
        Get
            Return m_PartiteGiocate
        End Get
        Set(ByVal value As Integer)
            m_PartiteGiocate = value
        End Set
    End Property
    Public Property PartiteVinte() As Integer
        Get
            Return m_PartiteVinte
        End Get
        Set(ByVal value As Integer)
            m_PartiteVinte = value
        End Set
    End Property
    Public Property PartiteVinteTav() As Integer
        Get
            Return m_PartiteVinteTav
        End Get
        Set(ByVal value As Integer)
            m_PartiteVinteTav = value
        End Set
    End Property
    Public Property PartitePareggiate() As Integer
        Get
            Return m_PartitePareggiate
        End Get
        Set(ByVal value As Integer)
            m_PartitePareggiate = value
        End Set
    End Property
    Public Property PartitePerse() As Integer
        Get
            Return m_PartitePerse
        End Get
        Set(ByVal value As Integer)
            m_PartitePerse = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the raw DataSet for callers that bind or inspect columns directly. FilterString is
    ''' appended verbatim after "where" and SortString after "Order by", and a blank or
    ''' whitespace-only string leaves its clause out. For example, "TorneoID=3" and "Punteggio desc"
    ''' give "Select * from TblTorneoClassificaPosizione  where  TorneoID=3 Order by Punteggio
    ''' desc".
    ''' </summary>
    Public Shared Function GetDS(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataSet
        Dim _mysqlConnection As MySQLConnection
        Dim _ds As DataSet
        Dim tempRandomID As Integer = 0
        Dim sql As String = ""
        _mysqlConnection = New MySQLConnection("")
        _ds = New DataSet
        sql = "Select * from TblTorneoClassificaPosizione "
        If Not FilterString.Trim = "" Then sql &= " where  " & FilterString
        If Not SortString.Trim = "" Then sql &= " Order by " & SortString
        ' Throw without an argument rethrows the original exception with its stack trace, so query
        ' errors reach the caller unchanged.
        Try
            _ds = _mysqlConnection.GetDS(sql)
        Catch ex As Exception
            Throw
        End Try
        Return _ds
    End Function

    ''' <summary>
    ''' Runs the same query as GetDS and turns each row into a new ClassificaPosizione, keeping the
    ''' row order set by SortString. When no row matches, it returns an empty collection rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetItems(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As Collection(Of ClassificaPosizione)
        Dim _ClassificaPosizione As ClassificaPosizione
        Dim Items As New Collection(Of ClassificaPosizione)
        _ClassificaPosizione = New ClassificaPosizione
        Dim _mysqlConnection As MySQLConnection
        Dim _ds As DataSet
        Dim tempRandomID As Integer = 0
        Dim sql As String = ""
        _mysqlConnection = New MySQLConnection("")
        _ds = New DataSet
        sql = "Select * from TblTorneoClassificaPosizione "
        If Not FilterString.Trim = "" Then sql &= " where  " & FilterString
        If Not SortString.Trim = "" Then sql &= " Order by " & SortString
        Try
            _ds = _mysqlConnection.GetDS(sql)
        Catch ex As Exception
            Throw
        End Try
        ' With zero rows the loop is skipped and Items stays empty.
        If _ds.Tables(0).Rows.Count > 0 Then
            For tempRandomID = 0 To _ds.Tables(0).Rows.Count - 1
                Dim dr As DataRow = _ds.Tables(0).Rows(tempRandomID)
                ' A fresh instance is needed for every row. Reusing one object would add the same
                ' reference repeatedly, and every entry would end up holding the last row's
                ' values.
                _ClassificaPosizione = New ClassificaPosizione
                ' Concatenating with "" turns DBNull into an empty string, and that case becomes
                ' 0. Any other value is converted implicitly to Integer. For example, a null
                ' Punteggio gives "" and then 0, while a stored 12 gives "12" and then 12.
                _ClassificaPosizione.m_TorneoID = IIf(("" & dr.Item("TorneoID")) = "", 0, dr.Item("TorneoID"))
                _ClassificaPosizione.m_Turno = IIf(("" & dr.Item("Turno")) = "", 0, dr.Item("Turno"))
                _ClassificaPosizione.m_Girone = IIf(("" & dr.Item("Girone")) = "", 0, dr.Item("Girone"))
                _ClassificaPosizione.m_CoppiaID = IIf(("" & dr.Item("CoppiaID")) = "", 0, dr.Item("CoppiaID"))
                _ClassificaPosizione.m_Punteggio = IIf(("" & dr.Item("Punteggio")) = "", 0, dr.Item("Punteggio"))
                _ClassificaPosizione.m_Risultato = IIf(("" & dr.Item("Risultato")) = "", 0, dr.Item("Risultato"))
                _ClassificaPosizione.m_PartiteGiocate = IIf(("" & dr.Item("PartiteGiocate")) = "", 0, dr.Item("PartiteGiocate"))
                _ClassificaPosizione.m_PartiteVinte = IIf(("" & dr.Item("PartiteVinte")) = "", 0, dr.Item("PartiteVinte"))
                _ClassificaPosizione.m_PartiteVinteTav = IIf(("" & dr.Item("PartiteVinteTav")) = "", 0, dr.Item("PartiteVinteTav"))
                _ClassificaPosizione.m_PartitePareggiate = IIf(("" & dr.Item("PartitePareggiate")) = "", 0, dr.Item("PartitePareggiate"))
                _ClassificaPosizione.m_PartitePerse = IIf(("" & dr.Item("PartitePerse")) = "", 0, dr.Item("PartitePerse"))
                Items.Add(_ClassificaPosizione)
            Next
        End If
        Return Items
    End Function
    ''' <summary>
    ''' Looks up a single position by tournament, round and pair, and Girone is not part of the
    ''' match. If several rows match, only the first is read. If none match, the method returns an
    ''' instance with every field at 0 rather than Nothing, so callers can spot a miss by checking
    ''' for TorneoID = 0.
    ''' </summary>
    Public Shared Function GetItem(ByVal TorneoID As Integer, ByVal _TurnoID As Integer, ByVal _coppiaid As Integer) As ClassificaPosizione
        Dim _ClassificaPosizione As New ClassificaPosizione
        Dim _mysqlConnection As MySQLConnection
        Dim _ds As DataSet
        Dim tempRandomID As Integer = 0
        Dim sql As String = ""
        _mysqlConnection = New MySQLConnection("")
        _ds = New DataSet
        sql = "Select * from TblTorneoClassificaPosizione "
        ' The three integers are concatenated straight into the where clause. Column names are
        ' case-insensitive in MySQL, so "coppiaid" matches CoppiaID.
        sql &= " where TorneoID=" & TorneoID & " "
        sql &= " and Turno=" & _TurnoID & " "
        sql &= " and coppiaid=" & _coppiaid & " "
        Try
            _ds = _mysqlConnection.GetDS(sql)
        Catch ex As Exception
            Throw
        End Try
        ' Without this check, Rows(0) would throw on an empty result. Skipping it returns the
        ' zero-filled object created above.
        If _ds.Tables(0).Rows.Count > 0 Then
            Dim dr As DataRow = _ds.Tables(0).Rows(0)
            _ClassificaPosizione = New ClassificaPosizione
            _ClassificaPosizione.m_TorneoID = IIf(("" & dr.Item("TorneoID")) = "", 0, dr.Item("TorneoID"))
            _ClassificaPosizione.m_Turno = IIf(("" & dr.Item("Turno")) = "", 0, dr.Item("Turno"))
            _ClassificaPosizione.m_Girone = IIf(("" & dr.Item("Girone")) = "", 0, dr.Item("Girone"))
            _ClassificaPosizione.m_CoppiaID = IIf(("" & dr.Item("CoppiaID")) = "", 0, dr.Item("CoppiaID"))
            _ClassificaPosizione.m_Punteggio = IIf(("" & dr.Item("Punteggio")) = "", 0, dr.Item("Punteggio"))
            _ClassificaPosizione.m_Risultato = IIf(("" & dr.Item("Risultato")) = "", 0, dr.Item("Risultato"))
            _ClassificaPosizione.m_PartiteGiocate = IIf(("" & dr.Item("PartiteGiocate")) = "", 0, dr.Item("PartiteGiocate"))
            _ClassificaPosizione.m_PartiteVinte = IIf(("" & dr.Item("PartiteVinte")) = "", 0, dr.Item("PartiteVinte"))
            _ClassificaPosizione.m_PartiteVinteTav = IIf(("" & dr.Item("PartiteVinteTav")) = "", 0, dr.Item("PartiteVinteTav"))
            _ClassificaPosizione.m_PartitePareggiate = IIf(("" & dr.Item("PartitePareggiate")) = "", 0, dr.Item("PartitePareggiate"))
            _ClassificaPosizione.m_PartitePerse = IIf(("" & dr.Item("PartitePerse")) = "", 0, dr.Item("PartitePerse"))
        End If
        Return _ClassificaPosizione
    End Function
    ''' <summary>
    ''' Inserts every field of this instance as a new row and returns whatever InsertSQL reports.
    ''' Unlike GetItems and Update, an exception here is caught and ret is returned at its default
    ''' of 0, so the caller gets no exception.
    ''' </summary>
    Public Function AddNew() As Integer
        Dim ret As Integer
        Dim _mysqlConnection As MySQLConnection = New MySQLConnection("")
        Dim sql As String = ""
        ' The column list and the value list below must stay in the same order, because the values
        ' are positional.
        sql = "Insert into TblTorneoClassificaPosizione ("
        sql &= "TorneoID," & vbCrLf
        sql &= "Turno," & vbCrLf
        sql &= "Girone," & vbCrLf
        sql &= "CoppiaID," & vbCrLf
        sql &= "Punteggio," & vbCrLf
        sql &= "Risultato," & vbCrLf
        sql &= "PartiteGiocate," & vbCrLf
        sql &= "PartiteVinte," & vbCrLf
        sql &= "PartiteVinteTav," & vbCrLf
        sql &= "PartitePareggiate," & vbCrLf
        sql &= "PartitePerse" & vbCrLf
        sql &= " ) values ("
        ' Integers are concatenated without quotes. Each vbCrLf only splits the statement across
        ' lines and does not change its meaning to MySQL.
        sql &= m_TorneoID & "," & vbCrLf
        sql &= m_Turno & "," & vbCrLf
        sql &= m_Girone & "," & vbCrLf
        sql &= m_CoppiaID & "," & vbCrLf
        sql &= m_Punteggio & "," & vbCrLf
        sql &= m_Risultato & "," & vbCrLf
        sql &= m_PartiteGiocate & "," & vbCrLf
        sql &= m_PartiteVinte & "," & vbCrLf
        sql &= m_PartiteVinteTav & "," & vbCrLf
        sql &= m_PartitePareggiate & "," & vbCrLf
        sql &= m_PartitePerse & vbCrLf
        sql &= ")"
        Try
            ret = _mysqlConnection.InsertSQL(sql)
        Catch ex As Exception
            Return ret
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes every field back to the row matched by the current CoppiaID, TorneoID and Turno, and
    ''' returns the result of ExecuteSQL. Errors are rethrown, as in the readers.
    ''' </summary>
    Public Function Update() As Integer
        Dim _mysqlConnection As MySQLConnection = New MySQLConnection("")
        Dim ret As Integer
        Dim sql As String = ""
        sql = "Update TblTorneoClassificaPosizione set "
        ' The key columns are also set, but only to the same values the where clause matches on,
        ' so this never moves a row to another key.
        sql &= "TorneoID=" & m_TorneoID & "," & vbCrLf
        sql &= "Turno=" & m_Turno & "," & vbCrLf
        sql &= "Girone=" & m_Girone & "," & vbCrLf
        sql &= "CoppiaID=" & m_CoppiaID & "," & vbCrLf
        sql &= "Punteggio=" & m_Punteggio & ", " & vbCrLf
        sql &= "Risultato=" & m_Risultato & ", " & vbCrLf
        sql &= "PartiteGiocate=" & m_PartiteGiocate & ", " & vbCrLf
        sql &= "PartiteVinte=" & m_PartiteVinte & ", " & vbCrLf
        sql &= "PartiteVinteTav=" & m_PartiteVinteTav & ", " & vbCrLf
        sql &= "PartitePareggiate=" & m_PartitePareggiate & ", " & vbCrLf
        sql &= "PartitePerse=" & m_PartitePerse & " " & vbCrLf
        ' The row is located by the current field values. Changing TorneoID, Turno or CoppiaID
        ' before calling Update therefore targets a different row instead of renaming the existing
        ' one.
        sql &= "where CoppiaID = " & m_CoppiaID & " " & vbCrLf
        sql &= "And TorneoID = " & m_TorneoID & " " & vbCrLf
        sql &= "and Turno=" & m_Turno & " " & vbCrLf
        Try
            ret = _mysqlConnection.ExecuteSQL(sql)
        Catch ex As Exception
            Throw
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Each argument adds a filter only when it is greater than zero. With both left at 0, no where
    ''' clause is added and every row in the table is deleted. For example, turno=2, torneoID=0
    ''' gives "where  turno=2", while turno=0, torneoID=5 gives "where  torneoId=5". Exceptions are
    ''' swallowed and ret is returned at its default of 0.
    ''' </summary>
    Public Shared Function Delete(Optional ByVal turno As Integer = 0, Optional ByVal torneoID As Integer = 0) As Integer
        Dim _mysqlConnection As MySQLConnection = New MySQLConnection("")
        Dim ret As Integer
        Dim sql As String = ""
        sql = "Delete from TblTorneoClassificaPosizione "
        If turno > 0 Then sql &= " where  turno=" & turno
        ' The connector is " and " only when the turno clause was already added. Otherwise this
        ' filter opens the where clause itself.
        If torneoID > 0 Then sql &= If(turno > 0, " and ", " where  ") & "torneoId=" & torneoID
        Try
            ret = _mysqlConnection.ExecuteSQL(sql)
        Catch ex As Exception
            Return ret
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' A call with three arguments resolves to this overload, which always filters on all three
    ''' values. A 0 here matches rows whose column is 0, unlike the optional overload, where 0 means
    ''' no filter. Failures return 0, as in the other Delete.
    ''' </summary>
    Public Shared Function Delete(ByVal turno As Integer, ByVal torneoID As Integer, ByVal CoppiaNumero As Integer) As Integer
        Dim _mysqlConnection As MySQLConnection = New MySQLConnection("")
        Dim ret As Integer
        Dim sql As String = ""
        sql = "Delete from TblTorneoClassificaPosizione "
        sql &= " where  turno=" & turno
        sql &= " and torneoId=" & torneoID
        sql &= " and CoppiaId=" & CoppiaNumero
        Try
            ret = _mysqlConnection.ExecuteSQL(sql)
        Catch ex As Exception
            Return ret
        End Try
        Return ret
    End Function
End Class
