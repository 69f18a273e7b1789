Imports System.Data.SqlClient, System.IO
Imports System.Xml

''' <summary>
''' Deriving from MarshalByRefObject lets remoting callers in another application domain use an
''' instance by reference.
''' </summary>
Public Class SqlServerConnection
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' GetConn stores every connection it opens here, and GetDS and ExecuteString reuse it while it
    ''' is Open; ExecuteSQL, ExecuteScalar, InsertDS and InsertSQL close that same object, so the
    ''' next GetDS or ExecuteString opens a new one.
    ''' </summary>
    Public Shared Conn As SqlConnection
    Dim clLog As Log

    ' Database connectivity related
    Private m_DBServerName As String
    Private m_DBName As String
    ''' <summary>
    ''' An IntSec of S, in any case, selects a SQL login with DBUser and DBPwd; any other value,
    ''' empty included, selects integrated security.
    ''' </summary>
    Private m_IntSec As String
    Private m_DBUser As String
    Private m_DBPwd As String
    ''' <summary>
    ''' When non-empty, GetConn takes all settings from GetAllRegKey for Company and Product on
    ''' every call instead of from the XML file.
    ''' </summary>
    Private m_Company As String
    Private m_Product As String

    Public Property DBServerName() As String
        Get
            Return (m_DBServerName)
        End Get
        Set(ByVal Value As String)
            m_DBServerName = Value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return (m_DBName)
        End Get
        Set(ByVal Value As String)
            m_DBName = Value
        End Set
    End Property
    Public Property IntSec() As String
        Get
            Return (m_IntSec)
        End Get
        Set(ByVal Value As String)
            m_IntSec = Value
        End Set
    End Property
    Public Property DBUser() As String
        Get
            Return (m_DBUser)
        End Get
        Set(ByVal Value As String)
            m_DBUser = Value
        End Set
    End Property
    Public Property DBPwd() As String
        Get
            Return (m_DBPwd)
        End Get
        Set(ByVal Value As String)
            m_DBPwd = Value
        End Set
    End Property
    Public Property Company() As String
        Get
            Return (m_Company)
        End Get
        Set(ByVal Value As String)
            m_Company = Value
        End Set
    End Property
    Public Property Product() As String
        Get
            Return (m_Product)
        End Get
        Set(ByVal Value As String)
            m_Product = Value
        End Set
    End Property

    Public Sub New(Optional ByVal SettingsFile As String = "")
        If SettingsFile <> "" Then
            LoadDBSettings(SettingsFile)
        End If
        clLog = New Log("")
    End Sub

    ''' <summary>
    ''' Always rereads the file and overwrites the matching properties; the password is read as
    ''' plain text with no decryption step.
    ''' </summary>
    Public Function LoadDBSettings(Optional ByVal SettingsFile As String = "") As Boolean
        Dim blnReturn As Boolean = False

        Dim SourcePath As String
        Dim fiSettingFile As FileInfo
        Dim xndItem As XmlNode
        Dim xdoSettingFile As XmlDocument

        If SettingsFile = "" Then
            SourcePath = Replace(Replace(UCase(System.Reflection.Assembly.GetAssembly(System.Type.GetType(Me.ToString)).CodeBase), UCase("File:///"), "", , , vbBinaryCompare), "/", "\")
            SourcePath = Replace(SourcePath, Path.GetFileName(SourcePath), "", , , vbBinaryCompare)
            fiSettingFile = New FileInfo(SourcePath & "ApplicationSettings.xml")
        Else
            fiSettingFile = New FileInfo(SettingsFile)
        End If

        xdoSettingFile = New XmlDocument
        xdoSettingFile.Load(fiSettingFile.FullName)

        Dim strItem As String
        ' Needs ApplicationSettings/DBSettings; child names match case-insensitively, and unknown
        ' ones, DBPASSWORDC included, are ignored.
        For Each xndItem In xdoSettingFile("ApplicationSettings")("DBSettings")
            strItem = UCase(xndItem.Name)
            If strItem = "DBNAME" Then
                Me.DBName = xndItem.InnerText
            ElseIf strItem = "DBSERVER" Then
                Me.DBServerName = xndItem.InnerText
            ElseIf strItem = "DBINTEGRATEDSECURITY" Then
                Me.IntSec = xndItem.InnerText
            ElseIf strItem = "DBUSER" Then
                Me.DBUser = xndItem.InnerText
            ElseIf strItem = "DBPASSWORD" Then
                Me.DBPwd = "" & xndItem.InnerText
            End If
        Next

        blnReturn = True
        xdoSettingFile = Nothing
        fiSettingFile = Nothing

        Return blnReturn
    End Function

    ''' <summary>
    ''' Opens a new connection on each call and also publishes it through the shared Conn; the local
    ''' Conn here hides that field, hence the class-qualified name below.
    ''' </summary>
    Public Overridable Function GetConn() As SqlConnection
        Dim Conn As New SqlConnection
        Dim StrSQL As String
        Dim clReg As NetRegStg.cRegStg
        Dim collAllReg As Collection = New Collection
        clReg = New NetRegStg.cRegStg

        ' Without a Company, the XML file is read only while DBServerName or DBName is still
        ' empty, so later calls reuse the loaded values.
        If Me.Company = "" Then
            If Me.DBServerName = "" Or Me.DBName = "" Then
                If Not LoadDBSettings() Then
                    Return Nothing
                End If
            End If
        Else
            collAllReg = clReg.GetAllRegKey(Me.Company, Me.Product)
            Me.DBServerName = collAllReg.Item("DBServerName")
            Me.DBName = collAllReg.Item("DBName")
            Me.IntSec = collAllReg.Item("IntegratedSecurity")
            Me.DBUser = collAllReg.Item("DBUser")
            Me.DBPwd = collAllReg.Item("DBPwd")
        End If

        If UCase(Me.IntSec) = "S" Then
            ' For example IntSec s, DBServerName SRV1 and DBName Sales give a SQL-login string
            ' with data source=SRV1 and initial catalog=Sales; persist security info=False drops
            ' the password from ConnectionString once the connection opens.
            StrSQL = "workstation id=" & Me.DBServerName & ";packet size=4096;user id=" & Me.DBUser & ";Password=" & Me.DBPwd & ";data source=" & Me.DBServerName & ";persist security info=False;initial catalog=" & Me.DBName
        Else
            StrSQL = "workstation id=" & Me.DBServerName & ";packet size=4096;integrated security=SSPI;data source=" & Me.DBServerName & ";persist security info=False;initial catalog=" & Me.DBName
        End If


        Conn.ConnectionString = StrSQL
        Conn.Open()

        SqlServerConnection.Conn = Conn
        GetConn = Conn
        collAllReg = Nothing
        clReg = Nothing
        Conn = Nothing

    End Function

    ''' <summary>
    ''' Reuses the shared connection when it is open, otherwise opens one through GetConn; the
    ''' connection is left open for the next call, and query errors propagate.
    ''' </summary>
    Public Function GetDS(ByVal StrSQL As String) As DataSet
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet

        If Not SqlServerConnection.Conn Is Nothing Then
            If SqlServerConnection.Conn.State = ConnectionState.Open Then
                cmd.Connection = SqlServerConnection.Conn
            Else
                cmd.Connection = GetConn()
            End If
        Else
            cmd.Connection = GetConn()
        End If

        cmd.CommandText = StrSQL
        da.SelectCommand = cmd
        da.Fill(ds)

        Return ds
    End Function

    Public Function ExecuteString(ByVal StrSQL As String) As String
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet

        ' Same connection choice as GetDS, made outside the Try, so connection failures propagate.
        If Not SqlServerConnection.Conn Is Nothing Then
            If SqlServerConnection.Conn.State = ConnectionState.Open Then
                cmd.Connection = SqlServerConnection.Conn
            Else
                cmd.Connection = GetConn()
            End If
        Else
            cmd.Connection = GetConn()
        End If

        cmd.CommandText = StrSQL
        da.SelectCommand = cmd

        Try
            da.Fill(ds)

            ' First column of the first row; no rows, no result table or a NULL that cannot
            ' convert to String all give an empty string.
            If ds.Tables(0).Rows.Count > 0 Then
                ExecuteString = ds.Tables(0).Rows(0).Item(0)
            Else
                ExecuteString = ""
            End If
        Catch ex As Exception
            ExecuteString = ""
        End Try
    End Function

    ''' <summary>
    ''' Always opens a new connection, which also replaces the shared Conn, and the Finally closes
    ''' it; returns 0 on success or the negated Err.Number on failure, e.g. 5 becomes -5.
    ''' </summary>
    Public Function ExecuteSQL(ByVal StrSQL As String) As Integer
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            cmd.ExecuteNonQuery()
            cmd.Connection.Close()
            ExecuteSQL = 0
        Catch ex As Exception
            ExecuteSQL = IIf(Err.Number > 0, -1 * Err.Number, Err.Number)
        Finally
            If Not cmd.Connection Is Nothing Then cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row converted to Integer; failures, including a NULL
    ''' result that cannot convert, return the negated Err.Number.
    ''' </summary>
    Public Function ExecuteScalar(ByVal StrSQL As String) As Integer
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            ExecuteScalar = cmd.ExecuteScalar
            cmd.Connection.Close()
        Catch ex As Exception
            ExecuteScalar = IIf(Err.Number > 0, Err.Number * -1, Err.Number)
        Finally
            If Not cmd.Connection Is Nothing Then cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Pushes ds's TableName changes through da.Update, with the insert command built by
    ''' SqlCommandBuilder from the select's schema; returns 0 on success and the positive Err.Number
    ''' on failure.
    ''' </summary>
    Public Function InsertDS(ByVal ds As DataSet, ByVal TableName As String, ByVal FieldsZero As String) As Long
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim dtm As New Data.Common.DataTableMapping
        Dim dcb As New SqlCommandBuilder(da)

        Try
            cmd.Connection = GetConn()
            cmd.CommandText = "Select * from " & TableName & " where " & FieldsZero
            da.SelectCommand = cmd
            da.InsertCommand = dcb.GetInsertCommand()
            da.Update(ds, TableName)
        Catch ex As Exception
            InsertDS = Err.Number
        Finally
            If Not cmd.Connection Is Nothing Then cmd.Connection.Close()
        End Try
    End Function

    Public Function InsertSQL(ByVal StrSQL As String) As Integer
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetConn()
            ' A timeout of 0 lets the batch run without a time limit.
            cmd.CommandTimeout = 0
            ' SCOPE_IDENTITY in the same batch returns the identity this insert generated in this
            ' scope; the INSERT yields no result set, so ExecuteScalar reads the SELECT's value as
            ' Integer, and a NULL from a table without identity lands in the Catch.
            cmd.CommandText = StrSQL & vbCrLf & "select SCOPE_IDENTITY()"
            InsertSQL = cmd.ExecuteScalar()
            cmd.Connection.Close()
        Catch ex As Exception
            InsertSQL = IIf(Err.Number > 0, -1 * Err.Number, Err.Number)

            clLog.WriteLog("SqlServerConnection.InsertSQL", "", ex.Message & vbCrLf & StrSQL & vbCrLf)
        Finally
            If Not cmd.Connection Is Nothing Then cmd.Connection.Close()
        End Try
    End Function
End Class
