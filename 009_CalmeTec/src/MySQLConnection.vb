Imports System.Xml
Imports System.IO
Imports Microsoft.VisualBasic
Imports MySql.Data.MySqlClient


Public Class MySQLConnection

    Dim clLog As Log
    ''' <summary>
    ''' GetConn points this at the connection it opens and resets it to Nothing before returning, so
    ''' the open connection is reachable only through GetConn's return value.
    ''' </summary>
    Public Conn As New MySql.Data.MySqlClient.MySqlConnection

    Private m_DBName As String = ""
    Private m_Port As String = ""
    Private m_Username As String = ""
    Private m_Password As String = ""
    Private m_DBServer As String = ""
    Public Property DBName() As String
        Get
            Return (m_DBName)
        End Get
        Set(ByVal Value As String)
            m_DBName = Value
        End Set
    End Property
    Public Property Port() As String
        Get
            Return (m_Port)
        End Get
        Set(ByVal Value As String)
            m_Port = Value
        End Set
    End Property
    Public Property Username() As String
        Get
            Return (m_Username)
        End Get
        Set(ByVal Value As String)
            m_Username = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return (m_Password)
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property
    Public Property DBServer() As String
        Get
            Return (m_DBServer)
        End Get
        Set(ByVal Value As String)
            m_DBServer = Value
        End Set
    End Property


    ''' <summary>
    ''' Without a path nothing is read here; GetConn later loads ApplicationSettings.xml from the
    ''' assembly folder.
    ''' </summary>
    Public Sub New(Optional ByVal SettingsFile As String = "")
        If SettingsFile <> "" Then
            LoadDBSettings(SettingsFile)
        End If
        clLog = New Log("")
    End Sub

    Public Function LoadDBSettings(Optional ByVal SettingsFile As String = "") As Boolean
        Dim blnReturn As Boolean = False

        ' Once DBName and DBServer are both non-blank, the file is not read again and True is
        ' returned, even when a different SettingsFile is passed, so every GetConn after the first
        ' reuses the cached values.
        If DBName.Trim <> "" And DBServer.Trim <> "" Then
            blnReturn = True
            Return blnReturn
        End If

        Dim SourcePath As String
        Dim fiSettingFile As FileInfo
        Dim xndItem As XmlNode
        Dim xdoSettingFile As XmlDocument

        If SettingsFile = "" Then
            ' CodeBase is a file URI; LocalPath turns it into a path, and removing the file name
            ' leaves the folder with its trailing separator, e.g. C:\App\bin\Lib.dll gives
            ' C:\App\bin\ApplicationSettings.xml.
            SourcePath = New Uri(System.Reflection.Assembly.GetAssembly(System.Type.GetType(Me.ToString)).CodeBase).LocalPath
            SourcePath = Replace(SourcePath, Path.GetFileName(SourcePath), "", , , vbBinaryCompare)
            fiSettingFile = New FileInfo(SourcePath & "ApplicationSettings.xml")
        Else
            fiSettingFile = New FileInfo(SettingsFile)
        End If

        xdoSettingFile = New XmlDocument
        ' A missing or malformed file throws here, and the exception reaches the caller of the
        ' constructor or GetConn.
        xdoSettingFile.Load(fiSettingFile.FullName)

        Dim strItem, strInner As String
        ' Needs an ApplicationSettings root with a DBSettings child; child element names match
        ' case-insensitively and unknown ones are ignored.
        For Each xndItem In xdoSettingFile("ApplicationSettings")("DBSettings")
            strItem = UCase(xndItem.Name)

            If strItem = "DBSERVER" Then
                Me.DBServer = xndItem.InnerText
            ElseIf strItem = "DBNAME" Then
                Me.DBName = xndItem.InnerText
            ElseIf strItem = "PORT" Then
                Me.Port = xndItem.InnerText
            ElseIf strItem = "DBUSER" Then
                Me.Username = xndItem.InnerText
            ElseIf strItem = "DBPASSWORD" Then
                Me.Password = xndItem.InnerText
            ElseIf strItem = "DBPASSWORDC" Then
                strInner = xndItem.InnerText
                If strInner.Trim <> "" Then
                    Me.Password = Crypto.Decrypt(strInner)
                End If
            End If
        Next

        ' Every path reaching here returns True; failures surface as exceptions rather than False.
        blnReturn = True
        xdoSettingFile = Nothing
        fiSettingFile = Nothing

        Return blnReturn
    End Function


    ''' <summary>
    ''' Opens a fresh connection on every call, with pooling off so each is a separate server
    ''' connection; the caller owns it and must close it.
    ''' </summary>
    Public Overridable Function GetConn() As MySql.Data.MySqlClient.MySqlConnection
        Dim StrSQL As String
        Dim clReg As NetRegStg.cRegStg
        Dim collAllReg As Collection = New Collection
        clReg = New NetRegStg.cRegStg

        If Not LoadDBSettings() Then
            Return Nothing
        End If

        StrSQL = "Server=" & Me.DBServer & ";Database=" & Me.DBName & ";Uid=" & Me.Username & ";Pwd=" & Me.Password & ";Charset=utf8;Pooling=false;"
        ' Port is appended only when non-blank, otherwise the driver's default port applies; e.g.
        ' Port 3307 ends the string with Pooling=false;Port=3307;.
        If Me.Port.Trim <> "" Then StrSQL &= "Port=" & Me.Port.Trim & ";"

        Conn = New MySql.Data.MySqlClient.MySqlConnection(StrSQL)
        Conn.ConnectionString = StrSQL
        Conn.Open()

        GetConn = Conn
        collAllReg = Nothing
        clReg = Nothing
        Conn = Nothing
    End Function

    ''' <summary>
    ''' GetConn runs outside any Try, so a failed open propagates; a failed query closes the
    ''' connection and rethrows, while errors during the final cleanup are ignored.
    ''' </summary>
    Public Function GetDS(ByVal StrSQL As String) As DataSet
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet

        cmd.Connection = GetConn()
        cmd.CommandText = StrSQL
        da.SelectCommand = cmd
        Try
            da.Fill(ds)
        Catch
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
            Throw
        End Try

        GetDS = ds

        Try
            da.Dispose()
            cmd.Connection.Close()
            cmd.Dispose()
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
            Conn.Dispose()
        Catch ex As Exception

        End Try
    End Function

    Public Function ExecuteString(ByVal StrSQL As String) As String
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet

        ' Opened outside the Try, so connection failures propagate instead of yielding an empty
        ' string.
        cmd.Connection = GetConn()
        cmd.CommandText = StrSQL
        da.SelectCommand = cmd

        Try
            da.Fill(ds)

            ' First column of the first row; no rows, no result table (Tables(0) throws) or a NULL
            ' that cannot convert to String all end as an empty string.
            If ds.Tables(0).Rows.Count > 0 Then
                ExecuteString = ds.Tables(0).Rows(0).Item(0)
            Else
                ExecuteString = ""
            End If

            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ExecuteString = ""
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 on success and discards the affected-row count; any failure, including opening the
    ''' connection, returns a non-positive code derived from Err.Number.
    ''' </summary>
    Public Function ExecuteSQL(ByVal StrSQL As String) As Integer
        Dim cmd As New MySqlCommand

        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            cmd.ExecuteNonQuery()
            cmd.Connection.Close()
            ExecuteSQL = 0

            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Positive error numbers are negated, e.g. Err.Number 5 returns -5.
            ExecuteSQL = IIf(Err.Number > 0, -1 * Err.Number, Err.Number)
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' The scalar is converted to Integer: a count of 42 returns 42 and no rows gives Nothing and
    ''' so 0, while NULL or a value outside Integer range throws and lands in the Catch.
    ''' </summary>
    Public Function ExecuteScalar(ByVal StrSQL As String) As Integer
        Dim cmd As New MySqlCommand

        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            ExecuteScalar = cmd.ExecuteScalar

            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ExecuteScalar = IIf(Err.Number > 0, Err.Number * -1, Err.Number)
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Pushes the changes in ds's TableName table through da.Update; the select only supplies the
    ''' schema MySqlCommandBuilder needs to build the commands. Returns 0 on success and the
    ''' positive Err.Number on failure, unlike the negated codes elsewhere.
    ''' </summary>
    Public Function InsertDS(ByVal ds As DataSet, ByVal TableName As String, ByVal FieldsZero As String, Optional ByVal StrSQL As String = "") As Integer
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim dtm As New Data.Common.DataTableMapping
        Dim dcb As New MySqlCommandBuilder(da)

        Try
            cmd.Connection = GetConn()
            If StrSQL <> "" Then
                cmd.CommandText = StrSQL
            Else
                ' The condition is appended verbatim, e.g. TableName orders and FieldsZero id=0
                ' give Select * from orders where id=0; a non-empty StrSQL replaces this query.
                cmd.CommandText = "Select * from " & TableName & " where " & FieldsZero
            End If

            da.SelectCommand = cmd
            da.InsertCommand = dcb.GetInsertCommand()
            ' Building the update command needs a primary key or unique column in the selected
            ' table; otherwise this throws and InsertDS returns the error number.
            da.UpdateCommand = dcb.GetUpdateCommand()
            da.Update(ds, TableName)

            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try

        Catch ex As Exception
            InsertDS = Err.Number
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function

    Public Function InsertSQL(ByVal StrSQL As String) As Integer
        Dim cmd As New MySqlCommand

        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            cmd.ExecuteNonQuery()
            ' LAST_INSERT_ID is per connection, so it must run on the same connection as the
            ' insert; it gives 0 when no auto-increment value was generated there.
            cmd.CommandText = "(SELECT LAST_INSERT_ID())"
            InsertSQL = cmd.ExecuteScalar()

            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try

        Catch ex As Exception
            InsertSQL = IIf(Err.Number > 0, -1 * Err.Number, Err.Number)
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()

            clLog.WriteLog("SqlServerConnection.InsertSQL", "", ex.Message & vbCrLf & StrSQL & vbCrLf)
        End Try
    End Function

End Class
