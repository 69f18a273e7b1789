' Wraps OleDb access to a Jet database file whose location and password come from XML settings.
' GetConn loads those settings on first use, builds the Jet connection string and opens the
' connection. GetDS, ExecuteSQL, ExecuteScalar, InsertSQL and InsertDS each get their connection
' from GetConn. DBPath and DBPassword are kept on the instance, so the settings are read once per
' instance unless DBPath is set back to empty. The execute and insert helpers return failures as
' numbers instead of throwing.
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Web.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.IO
Public Class AccessConnection

    ''' <summary>
    ''' An empty value makes GetConn reload the settings. A value containing "/" is treated as
    ''' relative and resolved against the application folder.
    ''' </summary>
    Property DBPath As String
    Property DBPassword As String = ""

    ''' <summary>
    ''' A non-blank encrypted DBPasswordC setting overrides the plain DBPassword. If decryption
    ''' fails, the plain value read just before it is kept.
    ''' </summary>
    Private Sub LoadDBSettins()
        DBPath = CalmeTec.XMLSettings.GetXMLTagValue("DBPath", "DBSettings", "")
        DBPassword = CalmeTec.XMLSettings.GetXMLTagValue("DBPassword", "DBSettings", "")
        Try

            Dim DBPasswordC As String = CalmeTec.XMLSettings.GetXMLTagValue("DBPasswordC", "DBSettings", "")
            If DBPasswordC.Trim <> "" Then
                DBPassword = CalmeTec.Crypto.Decrypt(DBPasswordC)
            End If
        Catch ex As Exception
            'Silenzia gli errori per compatibilità registri precedenti
        End Try
        If InStr(DBPath, "/") > 0 Then
            Dim BinPath As String = Replace(Replace(UCase(System.Reflection.Assembly.GetAssembly(System.Type.GetType(Me.ToString())).CodeBase), UCase("File:///"), ""), "/", "\")
            ' Removes the file name and keeps the folder, so the example becomes C:\SITE\BIN\.
            BinPath = Replace(BinPath, System.IO.Path.GetFileName(BinPath), "")
            ' Strips the BIN folder so that relative database paths resolve from its parent. The
            ' example becomes C:\SITE\, and a DBPath of App_Data/db.mdb then becomes
            ' C:\SITE\App_Data\db.mdb.
            BinPath = BinPath.Replace("BIN\", "")
            BinPath = BinPath.Replace("BIN", "")
            DBPath = BinPath & DBPath.Replace("/", "\")
        End If

    End Sub

    ''' <summary>
    ''' Returns a connection that is already open, and the caller is responsible for closing it.
    ''' </summary>
    Function GetConn() As DbConnection
        GetConn = New OleDbConnection
        If DBPath = "" Then Call LoadDBSettins()

        ' An empty password leaves out the password clause entirely, as the existing note
        ' explains.
        If DBPassword = "" Then
            GetConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath & ""

        Else
            GetConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath & ";" & _
            "Jet OLEDB:Database Password=" & DBPassword
        End If
        'Aggiunta nuova condizione di verifica se psw vuota in quanto verificato non crea il database con password
        GetConn.Open()

    End Function

    ''' <summary>
    ''' Exceptions are not caught here and reach the caller. A CommandTimeout of 0 removes the time
    ''' limit on the query.
    ''' </summary>
    Function GetDS(ByVal StrSQL As String) As DataSet
        Dim Cmd As New OleDbCommand
        Dim Oda As New OleDbDataAdapter
        Dim TmpTable As New DataSet
        Cmd.Connection = GetConn()
        Cmd.CommandText = StrSQL
        Cmd.CommandTimeout = 0
        Oda.SelectCommand = Cmd
        Oda.Fill(TmpTable)
        GetDS = TmpTable
        Cmd.Connection.Close()
    End Function

    ''' <summary>
    ''' Returns the affected-row count only when GetNumericValue is True, and 0 otherwise. On error
    ''' it returns the negated Err.Number, so an error number of 5 gives -5.
    ''' </summary>
    Function ExecuteSQL(ByVal StrSQL As String, Optional ByVal GetNumericValue As Boolean = False) As Integer
        Dim Cmd As New OleDbCommand
        Try
            Cmd.Connection = GetConn()
            Cmd.CommandText = StrSQL
            ExecuteSQL = Cmd.ExecuteNonQuery()
            Cmd.Connection.Close()
            If Not GetNumericValue Then ExecuteSQL = 0
        Catch ex As Exception
            ExecuteSQL = IIf(Err.Number > 0, (-1 * Err.Number), Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' The scalar result is converted implicitly to Integer. A failed conversion or query is caught
    ''' and returned as a negative error number.
    ''' </summary>
    Function ExecuteScalar(ByVal StrSQL As String) As Integer
        Dim Cmd As New OleDbCommand
        Try
            Cmd.Connection = GetConn()
            Cmd.CommandText = StrSQL
            ExecuteScalar = Cmd.ExecuteScalar
            Cmd.Connection.Close()
        Catch ex As Exception
            ExecuteScalar = IIf(Err.Number > 0, (Err.Number * -1), Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' After the insert, DMax reads the largest IDName value in TableName and returns it as the
    ''' result. Single quotes are doubled because both names are embedded as string arguments of
    ''' DMax.
    ''' </summary>
    Function InsertSQL(ByVal StrSQL As String, ByVal TableName As String, ByVal IDName As String) As Integer
        Dim Cmd As New OleDbCommand
        Dim StrGetID As String = ""
        Dim Result As Integer = 0

        Try
            Cmd.Connection = GetConn()
            Cmd.CommandText = StrSQL
            Result = Cmd.ExecuteNonQuery()
            Cmd.Connection.Close()

            ' With IDName "ID" and TableName "Orders", the query becomes Select
            ' dmax('ID','Orders').
            StrGetID = "Select dmax('" & Replace(IDName, "'", "''") & "','" & Replace(TableName, "'", "''") & "')"
            Result = ExecuteScalar(StrGetID)
        Catch ex As Exception
            Result = IIf(Err.Number > 0, (-1 * Err.Number), Err.Number)
        End Try
        InsertSQL = Result
    End Function

    ''' <summary>
    ''' The Select built from TableName and the FieldsZero condition is used so that
    ''' OleDbCommandBuilder can derive an insert command from the table schema. Update then inserts
    ''' the rows of ds's TableName table that are marked as added. Returns 0 on success and the
    ''' positive Err.Number on failure.
    ''' </summary>
    Function InsertDS(ByVal ds As DataSet, ByVal TableName As String, ByVal FieldsZero As String) As Long
        Dim cmd As New OleDbCommand
        Dim oda As New OleDbDataAdapter
        Dim dtm As New DataTableMapping
        Dim custCB As New OleDbCommandBuilder(oda)

        Try
            cmd.Connection = GetConn()
            cmd.CommandText = "Select * from " & TableName & " where " & FieldsZero
            oda.SelectCommand = cmd
            oda.InsertCommand = custCB.GetInsertCommand()
            oda.Update(ds, TableName)
            InsertDS = 0
        Catch ex As Exception
            InsertDS = Err.Number
        End Try

    End Function

End Class
