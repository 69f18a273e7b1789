Imports System.Collections.ObjectModel
Imports CalmeTec

''' <summary>
''' Maps rows of TblTorneoBan to objects. The shared methods read rows into DataSets or objects, and
''' the instance methods write the current field values back.
''' </summary>
Public Class TorneoBan
	Private m_TorneoBanID As Integer = 0
	Public Property TorneoBanID() As Integer
		Get
			Return m_TorneoBanID
		End Get
		Set(byval value As Integer)
			m_TorneoBanID = value
		End Set
	End Property
	Private m_Username As String = ""
	Public Property Username() As String
		Get
			Return m_Username
		End Get
		Set(byval value As String)
			m_Username = value
		End Set
	End Property

	''' <summary>
	''' Builds "Select * from TblTorneoBan", adding the filter after " where " and the sort after "
	''' Order by " only when each is non-blank after trimming. For example, FilterString
	''' "Username='x'" gives "... where  Username='x'". Both strings go into the SQL text unchanged.
	''' </summary>
	Public Shared Function GetDS( optional byval FilterString as string="" , optional byval SortString as string="") as DataSet
		dim Ris as DataSet
		dim rowsAffacted as integer = 0
		dim SQLSTring as string = ""
		Dim DB as new MySQLConnection("")
		Ris=New DataSet()
		SQLSTring="Select * from TblTorneoBan "
		if FilterString.Trim <> "" then
		SQLSTring+=" where  " & FilterString 
		end if
		if SortString.trim<>"" then
		SQLSTring+=" Order by " & SortString
		End IF
		Try
			Ris = DB.GetDS(SQLSTring)
			return ris
		Catch ex as exception
			Throw
		end try
	End Function
	''' <summary>
	''' Runs the same query as GetDS and turns each row of the first table into a TorneoBan through
	''' FillClass, keeping row order. An empty result gives an empty collection.
	''' </summary>
	Public Shared Function GetItems( optional byval FilterString as string="" , optional byval SortString as string="") as Collection(Of TorneoBan)
		Dim ris as New Collection(Of TorneoBan)
		Dim obj as new TorneoBan
		
		dim Ris2 as DataSet
		dim rowsAffacted as integer = 0
		dim SQLSTring as string = ""
		Dim DB as new MySQLConnection("")
		Ris2=New DataSet()
		SQLSTring="Select * from TblTorneoBan "
		if FilterString.Trim <> "" then
		SQLSTring+=" where  " & FilterString 
		end if
		if SortString.trim<>"" then
		SQLSTring+=" Order by " & SortString
		End IF
		Try
		Ris2 = DB.GetDS(SQLSTring)
		Catch ex as exception
			Throw
		end try
		
		For rowsAffacted = 0 To Ris2.Tables(0).Rows.count - 1
			obj=FillClass(Ris2.Tables(0).Rows(rowsAffacted))
			Ris.Add(Obj)
		Next

		Return ris
	End Function
	''' <summary>
	''' When no row matches, returns a new TorneoBan with TorneoBanID 0 and an empty Username, so
	''' callers can test the ID for 0.
	''' </summary>
	Public Shared Function GetItem(byval PTorneoBanID as Integer) as TorneoBan
		Dim ris as New TorneoBan
		
		dim Ris2 as DataSet
		dim rowsAffacted as integer = 0
		dim SQLSTring as string = ""
		Dim DB as new MySQLConnection("")
		Ris2=New DataSet()
		SQLSTring="Select * from TblTorneoBan "
		SQLSTring+=" where TorneoBanID=" & PTorneoBanID
		Try
		Ris2 = DB.GetDS(SQLSTring)
		Catch ex as exception
			Throw
		end try
		If Ris2.Tables(0).Rows.Count > 0 Then
			Ris=FillClass(Ris2.Tables(0).Rows(0))
		End If
		Return ris
	End Function
	Public Shared Function FillClass(byval RowToFill as DataRow) as TorneoBan
		Dim obj as new TorneoBan
		With RowToFill
		obj = NEW TorneoBan
		' A DBNull or empty ID concatenates to "" and becomes 0; otherwise the column value is
		' used.
		Obj.m_TorneoBanID=IIF("" & .item("TorneoBanID")="",0,.item("TorneoBanID"))
		' Prefixing "" turns DBNull into an empty string.
		Obj.m_Username="" & .item("Username")
		End With
		
		Return obj
	End Function
	''' <summary>
	''' Only Username is inserted. The value InsertSQL returns becomes both the result and the new
	''' TorneoBanID. If InsertSQL throws, the error is swallowed and 0 is returned, leaving the ID
	''' unchanged.
	''' </summary>
	Public Function AddNew() as integer
		Dim ris as integer
		Dim DB as New MySQLConnection("")
		Dim SQLString as String = ""
		SQLString = "Insert into TblTorneoBan ("
		SQLString+="Username " & vbcrlf
		SQLSTring+=" ) values ("
			' Backslashes are doubled before quotes are doubled, so a'b\ is written as 'a''b\\'.
			SQLString += "'" & m_Username.Replace("\","\\").Replace("'","''") & "' " &  vbcrlf 
		SQLSTring+=")"
		Try
			ris = DB.InsertSQL(SQLString)
			m_TorneoBanID=ris
		Catch ex as exception
			Return ris
		End Try
		Return ris
	End Function
	''' <summary>
	''' Rewrites Username on the row whose ID equals m_TorneoBanID and returns whatever ExecuteSQL
	''' returns. Errors are rethrown.
	''' </summary>
	Public Function Update() as integer
		Dim DB as New MySQLConnection("")
		Dim ris as integer
		Dim SQLString as String = ""
		SQLString = "Update TblTorneoBan set "
		SQLString+="Username='" & m_Username.Replace("\","\\").Replace("'","''") & "' " & vbcrlf 
		SQLSTring+="where TorneoBanID=" & m_TorneoBanID
		Try
			Ris=db.ExecuteSQL(SQLString)
		Catch ex as exception
			Throw
		End Try
		Return Ris
	End Function
	''' <summary>
	''' Shared, so it takes the ID as an argument instead of an instance. It returns ExecuteSQL's
	''' result and rethrows errors.
	''' </summary>
	Public Shared Function Delete(byval PID As Integer) as Integer
		Dim DB as New MySQLConnection("")
		Dim rowsaffected as integer
		Dim SQLString as String = ""
		SQLString = "Delete from TblTorneoBan where TorneoBanID=" & Pid
		Try
			rowsaffected=db.ExecuteSQL(SQLString)
		Catch ex as exception
			Throw
		End Try
		return rowsaffected
	End Function
End Class
