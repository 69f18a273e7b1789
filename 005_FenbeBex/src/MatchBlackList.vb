Imports System
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.SqlClient
Imports CalmeTec
Imports CalmeTec.DBFunctions

''' <summary>
''' Maps rows of TblMatchBlackList to objects and back, and answers whether two users may be paired.
''' The shared readers build a select, fetch a DataSet through MySQLConnection, and turn each row
''' into an instance with FillClass. AddNew and Update write an instance's fields back, lowercasing
''' both usernames and passing dates through FormatData. CanTakePosition and CheckUserBlackList each
''' run two queries, one for each ordering of the two users, and return False as soon as either
''' query finds a match or fails. Every method creates its own connection object, and the shared
''' methods keep no state between calls.
''' </summary>
Public Class MatchBlackList

#Region "Declarations"
  ''' <summary>
  ''' Stays 0 until AddNew stores the new id or FillClass loads a row. Update uses it in its where
  ''' clause, so updating an unsaved instance targets id 0.
  ''' </summary>
  Private m_MatchBlackListID As Integer = 0 
  Private m_Username1 As String = "" 
  Private m_Username2 As String = "" 
  Private m_FromData As String = "" 
  Private m_ToData As String = "" 
  Private m_Room As String = "" 
#End Region

#Region "Properties"
Public Property MatchBlackListID() As Integer
 Get
     Return m_MatchBlackListID
 End Get
 Set(ByVal Value As Integer)
     m_MatchBlackListID = Value
 End Set
End Property

Public Property Username1() As String
 Get
     Return m_Username1
 End Get
 Set(ByVal Value As String)
     m_Username1 = Value
 End Set
End Property

Public Property Username2() As String
 Get
     Return m_Username2
 End Get
 Set(ByVal Value As String)
     m_Username2 = Value
 End Set
End Property

Public Property FromData() As String
 Get
     Return m_FromData
 End Get
 Set(ByVal Value As String)
     m_FromData = Value
 End Set
End Property

Public Property ToData() As String
 Get
     Return m_ToData
 End Get
 Set(ByVal Value As String)
     m_ToData = Value
 End Set
End Property

Public Property Room() As String
 Get
     Return m_Room
 End Get
 Set(ByVal Value As String)
     m_Room = Value
 End Set
End Property

#End Region

#Region "Methods"


''' <summary>
''' FilterString and SortString are appended verbatim after "where" and "Order by", so callers must
''' pass complete SQL fragments with any quoting already done. Blank or whitespace-only values leave
''' the clause out, and query errors are rethrown.
''' </summary>
Public Shared Function GetDS(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataSet
     Dim ndc As New MySQLConnection("")

     Dim ds As New DataSet
     Dim i As Integer = 0
     Dim sSQL As String = ""

     sSQL = "Select * from TblMatchBlackList "

     If FilterString.Trim <> "" Then
         sSQL &= " where  " & FilterString
     End If

     If SortString.Trim() <> "" Then
         sSQL &= " Order by " & SortString
     End If

     Try
         ds = ndc.GetDS(sSQL)
     Catch ex As Exception
         Throw
     End Try
     Return ds
 End Function

 ''' <summary>
 ''' Builds the query the same way as GetDS, then turns each row of the first table into an item
 ''' through FillClass, in table order. An empty result gives an empty collection, while a failed
 ''' query is rethrown.
 ''' </summary>
 Public Shared Function GetItems(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As Collection(Of MatchBlackList)
     Dim items As New Collection(Of MatchBlackList)
     Dim i As New MatchBlackList
     Dim ndc As New MySQLConnection("")

     Dim ds As New DataSet
     Dim idx As Integer = 0
     Dim sSQL As String = ""

     sSQL = "Select * from TblMatchBlackList "

     If FilterString.Trim <> "" Then
         sSQL &= " where  " & FilterString
     End If

     If SortString.Trim() <> "" Then
         sSQL &= " Order by " & SortString
     End If

     Try
         ds = ndc.GetDS(sSQL)
     Catch ex As Exception
         Throw
     End Try

     For idx = 0 To ds.Tables(0).Rows.Count - 1
         i = FillClass(ds.Tables(0).Rows(idx))
         items.Add(i)
     Next
     Return items
 End Function

 ''' <summary>
 ''' Never returns Nothing. If the query fails or no row has the id, the caller gets a fresh
 ''' instance with MatchBlackListID 0 and empty strings, so check the id to tell a miss from a hit.
 ''' </summary>
 Public Shared Function GetItem(ByVal PMatchBlackListID As Integer) As MatchBlackList
     Dim i As New MatchBlackList
     Dim ndc As New MySQLConnection("")

     Dim ds As New DataSet
     Dim idx As Integer = 0
     Dim sSQL As String = ""

     sSQL = "Select * from TblMatchBlackList "

     sSQL &= " where MatchBlackListID=" & PMatchBlackListID

     Try
         ds = ndc.GetDS(sSQL)
     Catch ex As Exception
         Return i
     End Try

     If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
         i = FillClass(ds.Tables(0).Rows(0))
     End If

     Return i
 End Function

 ''' <summary>
 ''' Expects columns with the same names as the fields, since Item throws on a missing column.
 ''' Concatenating with "" turns DBNull into an empty string.
 ''' </summary>
 Public Shared Function FillClass(ByVal RowToFill As DataRow) As MatchBlackList
     Dim rwfilled As New MatchBlackList

     With RowToFill
         rwfilled = New MatchBlackList
         ' A null or empty id becomes 0. For example, DBNull gives "" after the concatenation and
         ' so selects 0; otherwise the column value is converted to Integer.
         rwfilled.m_MatchBlackListID = IIf("" & .Item("MatchBlackListID") = "", 0, .Item("MatchBlackListID"))
         rwfilled.m_Username1 = "" & .Item("Username1")
         rwfilled.m_Username2 = "" & .Item("Username2")
         ' FormatData is applied here on read and again in AddNew and Update on write.
         rwfilled.m_FromData = FormatData("" & .Item("FromData"))
         rwfilled.m_ToData = FormatData("" & .Item("ToData"))
         rwfilled.m_Room = "" & .Item("Room")
     End With

     Return rwfilled
 End Function

 ''' <summary>
 ''' Usernames are stored lowercased with single quotes doubled. Room keeps its case, which is why
 ''' CanTakePosition compares it through LCase. The value InsertSQL returns becomes the instance id
 ''' and is also returned. On failure the exception is rethrown and the id is left unchanged.
 ''' </summary>
 Public Function AddNew() As Integer
     Dim ndc As New MySQLConnection("")

     Dim sSQL As String = ""

     sSQL = "Insert into TblMatchBlackList ("
     sSQL &= "Username1," & vbCrLf
     sSQL &= "Username2," & vbCrLf
     sSQL &= "FromData," & vbCrLf
     sSQL &= "ToData," & vbCrLf
     sSQL &= "Room " & vbCrLf
     sSQL &= " ) values ("
     sSQL &= "'" & m_Username1.ToLower.Replace("'", "''") & "'," & vbCrLf
     sSQL &= "'" & m_Username2.ToLower.Replace("'", "''") & "'," & vbCrLf
     sSQL &= "'" & FormatData(m_FromData) & "'," & vbCrLf
     sSQL &= "'" & FormatData(m_ToData) & "'," & vbCrLf
     sSQL &= "'" & m_Room.Replace("'", "''") & "' " & vbCrLf
     sSQL &= ")"

     Dim res As Integer
     Try
         res = ndc.InsertSQL(sSQL)
         m_MatchBlackListID = res
     Catch ex As Exception
         Throw
     End Try
     Return res
 End Function

 ''' <summary>
 ''' Overwrites every column of the row whose id matches this instance. Returns what ExecuteSQL
 ''' returns, and errors are rethrown.
 ''' </summary>
 Public Function Update() As Integer
     Dim ndc As New MySQLConnection("")
     Dim res As Integer
     Dim sSQL As String = ""

     sSQL = "Update TblMatchBlackList set "
     sSQL &= "Username1='" & m_Username1.ToLower.Replace("'", "''") & "'," & vbCrLf
     sSQL &= "Username2='" & m_Username2.ToLower.Replace("'", "''") & "'," & vbCrLf
     sSQL &= "FromData='" & FormatData(m_FromData) & "'," & vbCrLf
     sSQL &= "ToData='" & FormatData(m_ToData) & "'," & vbCrLf
     sSQL &= "Room='" & m_Room.Replace("'", "''") & "' " & vbCrLf
     sSQL &= "where MatchBlackListID=" & m_MatchBlackListID

     Try
         res = ndc.ExecuteSQL(sSQL)
     Catch ex As Exception
         Throw
     End Try
     Return res
 End Function

  ''' <summary>
  ''' Errors are swallowed here, so a failed delete returns 0, the default of res.
  ''' </summary>
  Public Shared Function Delete(ByVal PID As Integer) As Integer
     Dim ndc As New MySQLConnection("")
     Dim res As Integer
     Dim sSQL As String = ""

     sSQL = "Delete from TblMatchBlackList where MatchBlackListID=" & PID

     Try
         res = ndc.ExecuteSQL(sSQL)
     Catch ex As Exception
         Return res
     End Try
     Return res
 End Function

 ''' <summary>
 ''' A pair is blocked when a row lists the two users in either order, today lies between FromData
 ''' and ToData inclusive, and the row's room matches PRoom case-insensitively or is 'tutte'. For
 ''' example, a row (anna, bob, 'Blue') makes CanTakePosition("Bob", "Anna", "blue") return False on
 ''' the second query. Any failed query also returns False.
 ''' </summary>
 Public Shared Function CanTakePosition(ByVal PUsername1 As String, ByVal PUsername2 As String, ByVal PRoom As String) As Boolean
     Dim i As New MatchBlackList
     Dim ndc As New MySQLConnection("")

     Dim ds As New DataSet
     Dim idx As Integer = 0
     Dim sSQL As String = ""
     Dim bRet As Boolean = True

     sSQL = "Select * from TblMatchBlackList "

     ' Username columns are compared without LCase, so this relies on AddNew and Update having
     ' stored them lowercased.
     sSQL &= " where Username1='" & PUsername1.ToLower.Replace("'", "''") & "' "
     sSQL &= " and username2='" & PUsername2.ToLower.Replace("'", "''") & "' "
     ' The date bounds compare today's short date, passed through FormatData, with the stored text
     ' values.
     sSQL &= " and FromData<='" & FormatData(Now.ToShortDateString) & "' "
     sSQL &= " and toData>='" & FormatData(Now.ToShortDateString) & "' "
     sSQL &= " and ( LCase(room)='" & PRoom.ToLower.Replace("'", "''") & "' "
     sSQL &= " or LCase(room)='tutte') "

     Try
         ds = ndc.GetDS(sSQL)
     Catch ex As Exception
         Return False
     End Try

     If ds.Tables.Count > 0 Then
         If ds.Tables(0).Rows.Count > 0 Then
             Return False
         End If
     End If

     ' The second pass swaps the users, so a row entered in either direction blocks the pair.
     sSQL = "Select * from TblMatchBlackList "

     sSQL &= " where Username1='" & PUsername2.ToLower.Replace("'", "''") & "' "
     sSQL &= " and username2='" & PUsername1.ToLower.Replace("'", "''") & "' "
     sSQL &= " and FromData<='" & FormatData(Now.ToShortDateString) & "' "
     sSQL &= " and toData>='" & FormatData(Now.ToShortDateString) & "' "
     sSQL &= " and ( LCase(room)='" & PRoom.ToLower.Replace("'", "''") & "' "
     sSQL &= " or LCase(room)='tutte') "

     Try
         ds = ndc.GetDS(sSQL)
     Catch ex As Exception
         Return False
     End Try

     If ds.Tables.Count > 0 Then
         If ds.Tables(0).Rows.Count > 0 Then
             Return False
         End If
     End If

     Return True
 End Function

 ''' <summary>
 ''' Returns False when either user has the other in their community blacklist, or when a query
 ''' fails. The first query counts entries owned by PUsername2's user id that list PUsername1's id;
 ''' the second query swaps the two. Usernames are matched case-insensitively. If either name has no
 ''' aspnet_users row, the join counts 0 and that direction passes.
 ''' </summary>
 Public Shared Function CheckUserBlackList(ByVal PUsername1 As String, ByVal PUsername2 As String) As Boolean
     Dim i As New MatchBlackList
     Dim ndc As New MySQLConnection("")

     Dim ds As New DataSet
     Dim idx As Integer = 0
     Dim sSQL As String = ""

     sSQL = "select count(*) from  " & _
            "(Select UserID from aspnet_users where lCase(username)='" & PUsername1.ToLower.Replace("'", "''") & "') BLK," & _
            "(Select UserID from aspnet_users where lCase(username)='" & PUsername2.ToLower.Replace("'", "''") & "') U," & _
            "community_user_blacklist cub " & _
            "where cub.BlackListedID = Blk.UserID " & _
            "and U.UserId = Cub.UserID "

     Try
         ds = ndc.GetDS(sSQL)
     Catch ex As Exception
         Return False
     End Try

     If ds.Tables.Count > 0 Then
         If ds.Tables(0).Rows.Count > 0 Then
             ' Item(0) is the count. It comes back as an Object and is compared with 0 through
             ' late binding.
             If ds.Tables(0).Rows(0).Item(0) > 0 Then Return False
         End If
     End If

     ' Reverse direction: entries owned by PUsername1 that list PUsername2.
     sSQL = "select count(*) from  " & _
            "(Select UserID from aspnet_users where lCase(username)='" & PUsername2.ToLower.Replace("'", "''") & "') BLK," & _
            "(Select UserID from aspnet_users where lCase(username)='" & PUsername1.ToLower.Replace("'", "''") & "') U," & _
            "community_user_blacklist cub " & _
            "where cub.BlackListedID = Blk.UserID " & _
            "and U.UserId = Cub.UserID "

     Try
         ds = ndc.GetDS(sSQL)
     Catch ex As Exception
         Return False
     End Try

     If ds.Tables.Count > 0 Then
         If ds.Tables(0).Rows.Count > 0 Then
             If ds.Tables(0).Rows(0).Item(0) > 0 Then Return False
         End If
     End If

     Return True
 End Function

#End Region
End Class
