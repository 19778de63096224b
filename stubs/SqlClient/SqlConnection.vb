' Stand-in for System.Data.SqlClient.SqlConnection and SqlTransaction (written from their callers in src/):
' one PostgreSQL connection through Npgsql. It reads the SqlClient-style connection string the driver builds
' (server=host[,port];database=..;user=..;password=..;Connect Timeout=..); role and database names are lowercase
' in PostgreSQL. Serializable is run as Read Committed with its plain SELECTs locking rows (FOR UPDATE), which
' gives the sequence update the same one-at-a-time effect.
Imports System.Data.Common
Imports Npgsql

Namespace Global.System.Data.SqlClient

    Public Class SqlConnection
        Inherits DbConnection

        Private sqlConnectionString As String = ""
        Friend ReadOnly Pg As New NpgsqlConnection()
        Friend CurrentTransaction As SqlTransaction

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return sqlConnectionString
            End Get
            Set(value As String)
                sqlConnectionString = value
                Dim b As New NpgsqlConnectionStringBuilder()
                For Each pair As String In value.Split(";"c)
                    Dim eq As Integer = pair.IndexOf("="c)
                    If eq < 0 Then Continue For
                    Dim v As String = pair.Substring(eq + 1).Trim()
                    ' Only these five keys are read, and any other key is skipped without error;
                    ' SqlClient also accepts synonyms such as Data Source, Initial Catalog and
                    ' User ID, and rejects keywords it does not know.
                    Select Case pair.Substring(0, eq).Trim().ToLowerInvariant()
                        Case "server"
                            Dim parts As String() = v.Split(","c)
                            b.Host = parts(0).Trim()
                            If parts.Length > 1 Then b.Port = CInt(parts(1).Trim())
                        Case "database" : b.Database = v.ToLowerInvariant()
                        Case "user" : b.Username = v.ToLowerInvariant()
                        Case "password" : b.Password = v
                        Case "connect timeout" : b.Timeout = Math.Min(CInt(v), 1024)
                    End Select
                Next
                b.SearchPath = "public,tsql"
                b.IncludeErrorDetail = True
                Pg.ConnectionString = b.ConnectionString
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Pg.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Pg.Host
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Pg.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(Pg.State = ConnectionState.Closed, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Overrides Sub Open()
            Pg.Open()
            PgCompat.Ensure(Pg)
        End Sub

        Public Overrides Sub Close()
            CurrentTransaction = Nothing
            Pg.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Pg.ChangeDatabase(databaseName.ToLowerInvariant())
        End Sub

        Public Shadows Function BeginTransaction() As SqlTransaction
            Return BeginTransaction(IsolationLevel.ReadCommitted)
        End Function

        Public Shadows Function BeginTransaction(level As IsolationLevel) As SqlTransaction
            Return New SqlTransaction(Me, level)
        End Function

        Protected Overrides Function BeginDbTransaction(level As IsolationLevel) As DbTransaction
            Return BeginTransaction(level)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCommand("", Me, Nothing)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Pg.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqlTransaction
        Inherits DbTransaction

        Private conn As SqlConnection
        Private ReadOnly level As IsolationLevel
        Friend Pg As NpgsqlTransaction
        ' Serializable: plain SELECTs take row locks instead
        Friend ReadOnly LockReads As Boolean

        Friend Sub New(connection As SqlConnection, level As IsolationLevel)
            If connection.CurrentTransaction IsNot Nothing Then Throw New InvalidOperationException("SqlConnection does not support parallel transactions.")
            Me.conn = connection
            Me.level = level
            LockReads = (level = IsolationLevel.Serializable)
            Pg = connection.Pg.BeginTransaction(If(LockReads, IsolationLevel.ReadCommitted, level))
            connection.CurrentTransaction = Me
        End Sub

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return level
            End Get
        End Property

        ' Nothing once committed or rolled back, as in SqlClient
        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return conn
            End Get
        End Property

        Public Shadows ReadOnly Property Connection As SqlConnection
            Get
                Return conn
            End Get
        End Property

        Public Overrides Sub Commit()
            Finish(True)
        End Sub

        Public Overrides Sub Rollback()
            Finish(False)
        End Sub

        Private Sub Finish(commit As Boolean)
            If conn Is Nothing Then Throw New InvalidOperationException("This SqlTransaction has completed; it is no longer usable.")
            Try
                If commit Then Pg.Commit() Else Pg.Rollback()
            Finally
                If conn.CurrentTransaction Is Me Then conn.CurrentTransaction = Nothing
                conn = Nothing
            End Try
        End Sub
    End Class
End Namespace
