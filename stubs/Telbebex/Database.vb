' Stand-in for the Warehouse Pro vendor library (Telbebex.Data.Database): runs the parts' SQL on MariaDB through
' MySql.Data, after SqlTranslator has turned its SQL Server forms and ? placeholders into MariaDB's.
Imports MySql.Data.MySqlClient

Namespace Telbebex.Data

    Public Class Database

        ' Names of one meaning share one value: 0 Access, 1 SQL Server, 2 MySQL syntax, 4 Oracle.
        Public Enum DatabaseTypes
            ACCESS = 0
            MSAccess = 0
            MDB = 0
            SQL = 1
            dtMSSQL = 1
            NETBASE = 2
            MySql = 2
            ORACLE = 4
        End Enum

        ' The same values under the names 006 uses.
        Public Enum DBTypes
            MS_Access = 0
            MS_SqlServer = 1
            PostgreSQL = 2
        End Enum

        Public Shared CommandTimeOut As Integer = 30
        Public DatabaseName As String = ""
        Public DatabasePath As String = ""
        Public ServerName As String = ""
        Public UserName As String = ""
        Public UserPassword As String = ""
        Public UseThreading As Boolean
        Public UseTransactions As Boolean

        Friend Shared Last As Database
        Private ReadOnly dbType As DatabaseTypes
        Private ReadOnly gate As New Object()
        Private conn As MySqlConnection
        Private trans As MySqlTransaction

        ' An Access .mdb: there is no Jet here, so TestConnection fails for it.
        Public Sub New(mdbPath As String)
            DatabasePath = mdbPath
            dbType = DatabaseTypes.ACCESS
        End Sub

        Public Sub New(server As String, user As String, password As String, dbName As String, type As DatabaseTypes)
            Me.New(server, user, password, dbName, type, "")
        End Sub

        Public Sub New(server As String, user As String, password As String, dbName As String, type As DatabaseTypes, oracleSID As String)
            ServerName = server : UserName = user : UserPassword = password : DatabaseName = dbName
            dbType = type
            Last = Me
        End Sub

        Public ReadOnly Property DatabaseType As DatabaseTypes
            Get
                Return dbType
            End Get
        End Property

        Public Function TestConnection() As Boolean
            Try
                SyncLock gate
                    Open()
                End SyncLock
                Return True
            Catch
                Return False
            End Try
        End Function

        Private Function Open() As MySqlConnection
            If dbType = DatabaseTypes.ACCESS Then Throw New NotSupportedException("Access databases are not available here")
            If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then Return conn
            If conn IsNot Nothing Then conn.Dispose()
            Dim cs As New MySqlConnectionStringBuilder("AllowUserVariables=true;Convert Zero Datetime=true;CharSet=utf8mb4;SslMode=None")
            cs.Server = ServerName : cs.Database = DatabaseName : cs.UserID = UserName : cs.Password = UserPassword
            conn = New MySqlConnection(cs.ConnectionString)
            conn.Open()
            ' No strict mode, so SQL Server-style loose inserts pass (backslashes in literals are doubled by SqlTranslator).
            Using cmd As New MySqlCommand("SET SESSION sql_mode='NO_ENGINE_SUBSTITUTION'", conn)
                cmd.ExecuteNonQuery()
            End Using
            trans = Nothing
            Return conn
        End Function

        Private Function Command(sql As String, args As Object()) As MySqlCommand
            Dim cmd As New MySqlCommand(SqlTranslator.Translate(sql), Open(), trans)
            cmd.CommandTimeout = CommandTimeOut
            If args IsNot Nothing Then
                For i As Integer = 0 To args.Length - 1
                    Dim v As Object = args(i)
                    If v Is Nothing Then
                        v = DBNull.Value
                    ElseIf TypeOf v Is [Enum] Then
                        v = Convert.ToInt32(v)
                    End If
                    cmd.Parameters.AddWithValue("@p" & i, v)
                Next
            End If
            Return cmd
        End Function

        Public Function ExecuteDataset(sql As String) As DataSet
            Return ExecuteDataset(sql, New Object() {})
        End Function

        ' The second string names the table; where the SQL has a ? it is the parameter's value instead.
        Public Function ExecuteDataset(sql As String, tableName As String) As DataSet
            Dim n As Integer
            SqlTranslator.Translate(sql, n)
            If n > 0 Then Return ExecuteDataset(sql, New Object() {tableName})
            Dim ds As DataSet = ExecuteDataset(sql, New Object() {})
            ds.Tables(0).TableName = tableName
            Return ds
        End Function

        Public Function ExecuteDataset(sql As String, ParamArray args As Object()) As DataSet
            Dim ds As New DataSet()
            SyncLock gate
                Using cmd As MySqlCommand = Command(sql, args), da As New MySqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End SyncLock
            Dim tables As List(Of DataTable) = ds.Tables.Cast(Of DataTable)().ToList()
            ds.Tables.Clear()
            For Each t As DataTable In tables : ds.Tables.Add(ToInt32(t)) : Next
            If ds.Tables.Count = 0 Then ds.Tables.Add()
            Return ds
        End Function

        ' First column of the first row; Nothing when there is no row. Whole numbers come back as Int32 where they fit.
        Public Function ExecuteScalar(sql As String, ParamArray args As Object()) As Object
            Dim v As Object
            SyncLock gate
                Using cmd As MySqlCommand = Command(sql, args)
                    v = cmd.ExecuteScalar()
                End Using
            End SyncLock
            If (TypeOf v Is Long OrElse TypeOf v Is ULong) AndAlso Fits(v) Then v = Convert.ToInt32(v)
            Return v
        End Function

        Public Function ExecuteNonQuery(sql As String, ParamArray args As Object()) As Integer
            SyncLock gate
                Using cmd As MySqlCommand = Command(sql, args)
                    Return cmd.ExecuteNonQuery()
                End Using
            End SyncLock
        End Function

        Public Function ExecuteNonQuerySpecial(sql As String, args As Object()) As Integer
            Return ExecuteNonQuery(sql, args)
        End Function

        ' INSERT returning the new AUTO_INCREMENT ID (used by the nomenclatures and operations).
        Friend Function ExecuteInsert(sql As String, ParamArray args As Object()) As Integer
            SyncLock gate
                Using cmd As MySqlCommand = Command(sql, args)
                    cmd.ExecuteNonQuery()
                    Return CInt(cmd.LastInsertedId)
                End Using
            End SyncLock
        End Function

        Friend ReadOnly Property InTransaction As Boolean
            Get
                Return trans IsNot Nothing
            End Get
        End Property

        Public Sub BeginTransaction()
            SyncLock gate
                trans = Open().BeginTransaction()
            End SyncLock
        End Sub

        Public Sub CommitTransaction()
            SyncLock gate
                If trans IsNot Nothing Then trans.Commit()
                trans = Nothing
            End SyncLock
        End Sub

        Public Sub RollBackTransaction()
            SyncLock gate
                If trans IsNot Nothing Then trans.Rollback()
                trans = Nothing
            End SyncLock
        End Sub

        Private Shared Function Fits(v As Object) As Boolean
            Return Convert.ToDecimal(v) >= Integer.MinValue AndAlso Convert.ToDecimal(v) <= Integer.MaxValue
        End Function

        ' MariaDB gives BIGINT for COUNT, MAX(x)+1 and literals where SQL Server gives int: make such columns Int32.
        Private Shared Function ToInt32(t As DataTable) As DataTable
            Dim cols As New List(Of Integer)
            For Each c As DataColumn In t.Columns
                If (c.DataType Is GetType(Long) OrElse c.DataType Is GetType(ULong)) AndAlso
                   t.Rows.Cast(Of DataRow)().All(Function(r) r.IsNull(c) OrElse Fits(r(c))) Then cols.Add(c.Ordinal)
            Next
            If cols.Count = 0 Then Return t
            Dim n As DataTable = t.Clone()
            For Each i As Integer In cols : n.Columns(i).DataType = GetType(Integer) : Next
            For Each r As DataRow In t.Rows : n.Rows.Add(r.ItemArray) : Next
            n.AcceptChanges()
            Return n
        End Function

    End Class

    ' The SQL Server value under the name 037 writes (DatabaseType.SQL, through Imports Telbebex.Data).
    Public Enum DatabaseType
        SQL = 1
    End Enum

End Namespace
