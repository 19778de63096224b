' Implements the Innovator database contract for SQL Server through SqlClient, with one
' SqlConnection and at most one SqlTransaction per instance. The connection string is built from
' an XML element's attributes. Every query, stored-procedure call and DDL statement runs on
' commands bound to both the connection and the transaction. Most public data calls that fail roll
' back, close the connection and rethrow as InnovatorDatabaseException, usually with the SQL text
' appended. OpenConnection must come first, and BeginTransaction also creates the permissions
' function from an embedded script when it is missing. DDL helpers check that the table exists
' first, and take new constraint and index names from the "DB Constraint Number" sequence, which
' GetNextSequenceValue advances on its own connection.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Class InnovatorSQLServerDatabase
    Inherits InnovatorDatabase
    ''' <summary>
    ''' Created by OpenConnection and used by every command. ConnectionState and RollbackAndClose
    ''' read its State, so they fail with a null reference if OpenConnection was never called.
    ''' </summary>
    Private connection As SqlConnection
    ''' <summary>
    ''' Stays Nothing until BeginTransaction, and commands built while it is Nothing run outside any
    ''' transaction. CommitTransaction does not clear it, so RollbackTransaction relies on
    ''' isTransactionActive rather than on this reference.
    ''' </summary>
    Private transaction As SqlTransaction

    ''' <summary>
    ''' XmlElement.GetAttribute returns "" for a missing attribute, so an absent connect_timeout
    ''' becomes 300 seconds. For example, database="D" and server="S" with no timeout give
    ''' "database=D;server=S;user=...;password=...;Connect Timeout=300". The password comes from
    ''' DBUTIL1.getpwd, not from an attribute read here.
    ''' </summary>
    Public Sub New(ByVal DBConnectNd As System.Xml.XmlElement)
        MyBase.New(DBConnectNd)
        Dim ct As String
        Dim dbName As String = DBConnectNd.GetAttribute("database")
        Dim server As String = DBConnectNd.GetAttribute("server")
        Dim uid As String = DBConnectNd.GetAttribute("uid")
        Dim pwd As String = DBUTIL1.getpwd(DBConnectNd)
        Me.databaseConnectType = DBConnectNd.GetAttribute("dbType")
        ct = DBConnectNd.GetAttribute("connect_timeout")
        If ct = "" Then ct = "300"
        Me.connectionString = "database=" & dbName & ";server=" & server & ";user=" & uid & ";password=" & pwd & ";Connect Timeout=" & ct
    End Sub

    ''' <summary>
    ''' Builds a new SqlConnection from the string composed in the constructor, so each call
    ''' replaces the field with a fresh connection.
    ''' </summary>
    Public Overrides Sub OpenConnection()
        Me.connection = New SqlConnection(Me.connectionString)
        Me.connection.Open()
    End Sub

    Public Overrides Sub CloseConnection()
        Me.connection.Close()
    End Sub

    ''' <summary>
    ''' With no level given, the transaction uses ReadCommitted.
    ''' </summary>
    Public Overrides Sub BeginTransaction()
        Me.BeginTransaction(IsolationLevel.ReadCommitted)
    End Sub

    ''' <summary>
    ''' isTransactionActive is set only after everything has succeeded. If a step fails,
    ''' RollbackTransaction skips the rollback because the flag is still False, but closing the
    ''' connection in RollbackAndClose discards the uncommitted SqlClient transaction.
    ''' </summary>
    Public Overrides Sub BeginTransaction(ByVal level As IsolationLevel)
        Try
            Me.transaction = Me.connection.BeginTransaction(level)
            ' When the permissions function had to be created, its script is committed on its own
            ' and a fresh transaction is opened at the same level. The caller then starts with an
            ' empty transaction. CommitTransaction clears the flag, and the next step sets it
            ' again.
            If Me.AfterBeginTransaction() Then
                Me.CommitTransaction()
                Me.transaction = Me.connection.BeginTransaction(level)
            End If
            Me.isTransactionActive = True
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when it had to run the creation script. It also rewrites the shared
    ''' PermissionsFunction.FullName on every call, so that name always follows the current
    ''' SESSION_USER.
    ''' </summary>
    Private Function AfterBeginTransaction() As Boolean
        Dim result As Boolean = False
        Dim sql_get_function As String = "SELECT OBJECT_ID(SESSION_USER+'.{0}') id, SESSION_USER su_name"
        Dim sql As String = String.Format(sql_get_function, InnovatorDatabase.PermissionsFunction.ShortName)
        Dim rs As InnovatorDataSet = Me.ExecuteSelect(sql)
        Dim procID As String = rs.Item("id", "")
        ' If SESSION_USER is dbo, FullName becomes "dbo." followed by ShortName. An empty id is
        ' read as meaning no such object exists under that user.
        InnovatorDatabase.PermissionsFunction.FullName = String.Format("{0}.{1}", CStr(rs.Item("su_name", "")), InnovatorDatabase.PermissionsFunction.ShortName)
        rs.Close()
        If procID = "" Then
            Dim executing_assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            Dim x As String() = executing_assembly.GetManifestResourceNames
            Dim st As System.IO.Stream
            Dim sr As System.IO.StreamReader
            ' The resource name is looked up relative to the namespace of this object's type. A
            ' missing resource throws when the StreamReader is built, and BeginTransaction's
            ' handler catches that.
            st = executing_assembly.GetManifestResourceStream(Me.GetType, "getPermissionsEx.sql")

            sr = New System.IO.StreamReader(st)
            sql = sr.ReadToEnd
            sr.Close()
            st.Close()

            ' Fills the script's placeholders. Table names go through GetTableName, so they arrive
            ' upper-cased and bracketed, e.g. "[ACCESS]".
            sql = sql.Replace("$full_function_name$", InnovatorDatabase.PermissionsFunction.FullName)
            sql = sql.Replace("$ACCESS$", Me.GetTableName("ACCESS"))
            sql = sql.Replace("$IDENTITY$", Me.GetTableName("IDENTITY"))
            sql = sql.Replace("$max_identity_list_length$", InnovatorDatabase.PermissionsFunction.MAX_IDENTITY_LIST_LENGTH.ToString())
            ' Runs inside the transaction that was just begun. On failure ExecuteSQL has already
            ' closed the connection, so the RollbackAndClose in BeginTransaction's handler then
            ' does nothing.
            Me.ExecuteSQL(sql)
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Clears the active flag even when there was no transaction to commit. A commit failure closes
    ''' the connection before rethrowing.
    ''' </summary>
    Public Overrides Sub CommitTransaction()
        Try
            If Not Me.transaction Is Nothing Then Me.transaction.Commit()
            Me.isTransactionActive = False
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rolls back only while the flag says a transaction is open. Unlike the data calls, a failure
    ''' here is rethrown without closing the connection.
    ''' </summary>
    Public Overrides Sub RollbackTransaction()
        Try
            If Me.isTransactionActive AndAlso Not IsNothing(transaction) Then
                Me.transaction.Rollback()
                Me.isTransactionActive = False
            End If
        Catch ex As Exception
            Throw New InnovatorDatabaseException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing once the connection is closed, so the nested error paths can call it more than
    ''' once. The connection must have been opened at least once.
    ''' </summary>
    Public Overrides Sub RollbackAndClose()
        If Me.connection.State <> System.Data.ConnectionState.Closed Then
            Me.RollbackTransaction()
            Me.CloseConnection()
        End If
    End Sub

    Public Overrides ReadOnly Property HasActiveTransaction() As Boolean
        Get
            Return Me.isTransactionActive
        End Get
    End Property

    ''' <summary>
    ''' Reads the connection directly, so it needs OpenConnection to have been called.
    ''' </summary>
    Public Overrides ReadOnly Property ConnectionState() As System.Data.ConnectionState
        Get
            Return Me.connection.State
        End Get
    End Property

    ''' <summary>
    ''' itemCount is ByRef: it first holds the number of rows on the page and may then be replaced
    ''' by a total count. On any failure the error message carries the SQL as modified here.
    ''' </summary>
    Public Overrides Function ExecutePageSelect(ByVal sql As String, ByVal curPage As Integer, ByVal pageSize As Integer, ByVal orderBy As String, ByRef itemCount As Integer, ByVal maxRecords As Integer) As InnovatorDataSet
        Try
            ' compose the orderBy if needed
            If Not Regex.IsMatch(sql, "order by ([^\)])+$", RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
                ' Multiline makes $ match at the end of any line, and the class rejects ')', so an
                ' ORDER BY inside a subquery does not count. "SELECT a FROM (SELECT b FROM u ORDER
                ' BY b) x" gets orderBy appended, while "SELECT a FROM t ORDER BY a" is left
                ' unchanged.
                sql += " ORDER BY " & orderBy
            End If
            ' Page 3 with pageSize 20 gives startRecord 40. The adapter runs the full query, skips
            ' the first 40 rows and keeps at most 20.
            Dim startRecord As Integer = (curPage - 1) * pageSize
            Dim dSet As DataSet = Me.ExecuteSelectNative(sql, startRecord, pageSize, Nothing)
            itemCount = dSet.Tables(0).Rows.Count
#Region "Does reaching maxRecords mean max reaced"
            ' The separate count runs when maxRecords is -1 or exceeds the rows on this page. With
            ' maxRecords 20 and a full page of 20 rows, itemCount stays 20.
            If maxRecords = -1 OrElse maxRecords > itemCount Then
                ' The count query keeps the text up to the first "select", inserts COUNT(*) and
                ' resumes at the first "from" bounded by spaces, newlines or '|'. The +1 skips the
                ' single delimiter the match starts on. "SELECT a, b FROM t ORDER BY a" becomes
                ' "SELECT COUNT(*) FROM t ", because the ORDER BY is then cut.
                Dim isdx As Integer = Me.GetIndexOf(sql, "select")
                Dim ifromdx As Integer = Me.GetIndexOf(sql, "[\n| ]+from[\n| ]+")
                ifromdx += 1
                Dim countSql As String = sql.Substring(0, isdx + "select".Length) & " COUNT(*) " & sql.Substring(ifromdx)
                ' Everything from the first "order by" onward is dropped, since the sort columns,
                ' including any orderBy appended above, would not be part of the single aggregate
                ' row.
                If (Me.GetIndexOf(countSql, "order by") > -1) Then
                    countSql = countSql.Substring(0, Me.GetIndexOf(countSql, "order by"))
                End If
                Dim dsCount As InnovatorDataSet = Me.ExecuteSelect(countSql)
                itemCount = dsCount(0)
                dsCount.Close()
            End If
#End Region
            Return New InnovatorDataSet(dSet)
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message & " in SQL: " & sql)
        End Try
    End Function

    ''' <summary>
    ''' The pattern is a case-insensitive regular expression, not a literal. Returns the index of
    ''' the first match, or -1 when there is none.
    ''' </summary>
    Private Function GetIndexOf(ByVal value As String, ByVal pattern As String) As Integer
        Dim m As Match = Regex.Match(value, pattern, RegexOptions.IgnoreCase)
        If m.Success Then
            Return m.Index
        End If
        Return -1
    End Function

    Public Overrides Function CallSelect(ByVal procName As String, ByRef params As System.Collections.Hashtable) As InnovatorDataSet
        Try
            Return New InnovatorDataSet(Me.CallSelectNative(procName, params))
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message & " in stored procedure: " & procName)
        End Try
    End Function

    ''' <summary>
    ''' Each Hashtable key becomes a parameter name bound to its value. Stored-procedure parameters
    ''' are matched by name, so the unspecified Hashtable order does not matter. Values are only
    ''' sent: nothing is copied back into params, although it is passed ByRef.
    ''' </summary>
    Protected Function CallSelectNative(ByVal procName As String, ByRef params As System.Collections.Hashtable) As DataSet
        Dim dSet As New DataSet
        Dim da As New SqlDataAdapter
        Dim dc As SqlCommand
        Dim pname As String
        Dim par As SqlParameter

        dc = New SqlCommand(procName, Me.connection, Me.transaction)
        dc.CommandTimeout = Me.CommandTimeout
        dc.CommandType = CommandType.StoredProcedure

        For Each pname In params.Keys
            par = New SqlParameter(pname, params.Item(pname))
            dc.Parameters.Add(par)
        Next
        da.SelectCommand = dc

        da.Fill(dSet)
        Return dSet
    End Function

    Public Overrides Function CallSelectScalar(ByVal procName As String, ByRef params As Hashtable) As Object
        Try
            Return CallSelectScalarNative(procName, params)
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message & " in stored procedure: " & procName)
        End Try
    End Function

    ''' <summary>
    ''' ExecuteScalar yields the first column of the first row, or Nothing when the procedure
    ''' returns no rows.
    ''' </summary>
    Protected Function CallSelectScalarNative(ByVal procName As String, ByRef params As Hashtable) As Object
        Dim dc As New SqlCommand(procName, connection, transaction)
        dc.CommandTimeout = Me.CommandTimeout
        dc.CommandType = CommandType.StoredProcedure

        For Each pname As String In params.Keys
            Dim par As New SqlParameter(pname, params.Item(pname))
            dc.Parameters.Add(par)
        Next

        Return dc.ExecuteScalar()
    End Function

    Public Overrides Function ExecuteSelect(ByVal SelectQuery As String) As InnovatorDataSet
        Try

            Return New InnovatorDataSet(Me.ExecuteSelectNative(SelectQuery))
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message & " in SQL: " & SelectQuery)
        End Try
    End Function

    ''' <summary>
    ''' Fills every result set of the batch into the DataSet. Multi-statement batches such as the
    ''' catalog lookups below therefore return their final SELECT as a table.
    ''' </summary>
    Protected Function ExecuteSelectNative(ByVal SelectQuery As String) As DataSet
        Dim da As New SqlDataAdapter
        Dim SelectCommand As New SqlCommand(SelectQuery, connection, transaction)
        SelectCommand.CommandTimeout = CommandTimeout
        da.SelectCommand = SelectCommand
        Dim dSet As New DataSet
        da.Fill(dSet)
        Return dSet
    End Function

    Protected Function ExecuteSelectNative(ByVal SelectQuery As String, ByVal startRecord As Integer, ByVal maxRecords As Integer, ByVal srcTable As String) As DataSet
        Dim da As New SqlDataAdapter
        Dim SelectCommand As New SqlCommand(SelectQuery, connection, transaction)
        SelectCommand.CommandTimeout = CommandTimeout
        da.SelectCommand = SelectCommand
        Dim dSet As New DataSet
        ' A Nothing table name falls back to "Table", the adapter's default, so the page lands in
        ' Tables(0) as ExecutePageSelect expects.
        If IsNothing(srcTable) Then srcTable = "Table"
        da.Fill(dSet, startRecord, maxRecords, srcTable)
        Return dSet
    End Function

    ''' <summary>
    ''' Returns the data together with the adapter that filled it. GetNextSequenceValue relies on
    ''' this when it changes a value and calls Update on the result.
    ''' </summary>
    Public Overrides Function ExecuteQuery(ByVal SelectQuery As String) As InnovatorDataSet4Update
        Try
            Dim da As New SqlDataAdapter
            Dim SelectCommand As New SqlCommand(SelectQuery, connection, transaction)
            SelectCommand.CommandTimeout = CommandTimeout
            da.SelectCommand = SelectCommand
            Dim dSet As New DataSet
            da.Fill(dSet)
            Return New InnovatorSqlServerDataSet4Update(dSet, da)
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message & " in SQL: " & SelectQuery)
        End Try
    End Function

    Public Overrides Function ExecuteSelect(ByVal SelectQuery As String, ByVal params As Hashtable) As InnovatorDataSet
        Try
            Dim da As New SqlDataAdapter
            da.SelectCommand = NewCommand(SelectQuery, params)
            Dim dSet As New DataSet
            da.Fill(dSet)
            Return New InnovatorDataSet(dSet)
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message & " in SQL: " & SelectQuery)
        End Try
    End Function

    Public Overrides Function ExecuteSQL(ByVal sql As String, ByVal params As Hashtable) As Integer
        Try
            Return NewCommand(sql, params).ExecuteNonQuery()
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message & " in SQL: " & sql)
        End Try
    End Function

    ' A command on this connection and transaction whose parameters are the entries of params.
    Private Function NewCommand(ByVal sql As String, ByVal params As Hashtable) As SqlCommand
        ' Text commands bind SqlClient parameters by name, so the SQL must use the Hashtable keys
        ' as its parameter names.
        Dim Command As New SqlCommand(sql, connection, transaction)
        Command.CommandTimeout = CommandTimeout
        For Each pname As String In params.Keys
            Command.Parameters.Add(New SqlParameter(pname, params.Item(pname)))
        Next
        Return Command
    End Function

    Public Overrides Function ExecuteSQL(ByVal sql As String) As Integer
        Try
            Dim Command As New SqlCommand(sql, connection, Me.transaction)
            Command.CommandTimeout = Me.CommandTimeout
            Return Command.ExecuteNonQuery()
        Catch ex As Exception
            Me.RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message & " in SQL: " & sql)
        End Try
    End Function

    ''' <summary>
    ''' ExecuteNonQuery reports -1 for statements other than INSERT, UPDATE and DELETE, so most DDL
    ''' returns True here. Only a statement that reports zero affected rows gives False.
    ''' </summary>
    Public Overrides Function ExecuteDDL(ByVal sql As String, ByRef rollback_sql As String) As Boolean
        Return Me.ExecuteSQL(sql) <> 0
    End Function
    ''' <summary>
    ''' Upper-cases the name and wraps it in brackets unless it already starts with '['. "Item"
    ''' becomes "[ITEM]" and "[Item]" becomes "[ITEM]".
    ''' </summary>
    Public Overrides Function GetTableName(ByVal name As String) As String
        name = UCase(name)
        If Left(name, 1) = "[" Then
            Return name
        Else
            Return "[" & name & "]"
        End If
    End Function

    ''' <summary>
    ''' This and the following small functions return SQL Server spellings of functions and
    ''' operators, for SQL that is composed elsewhere.
    ''' </summary>
    Public Overrides Function sqlNull() As String
        Return "isnull"
    End Function

    Public Overrides Function sqlNow() As String
        Return "GETDATE()"
    End Function

    Public Overrides Function sqlSubstring() As String
        Return "SUBSTRING"
    End Function

    Public Overrides Function sqlLength() As String
        Return "LEN"
    End Function

    Public Overrides Function sqlStringPlus() As String
        Return "+"
    End Function

    ''' <summary>
    ''' Only the "date" type is wrapped in a cast. Any other type returns the expression unchanged.
    ''' </summary>
    Public Overrides Function sqlCast(ByVal data As String, ByVal InnovatorType As String) As String
        If InnovatorType = "date" Then
            Return " CAST(" & data & " AS DATETIME) "
        End If
        Return data
    End Function

    ''' <summary>
    ''' SQL Server allows SELECT without FROM, so this dialect fragment is a single space.
    ''' </summary>
    Public Overrides Function sqlSelectFromNothing() As String
        Return " "
    End Function

    ''' <summary>
    ''' Style 20 of CONVERT reads "yyyy-mm-dd hh:mi:ss", which matches the pattern handed to
    ''' parseFromDate.
    ''' </summary>
    Friend Overrides Function ConvertDotNetDateToSqlDate(ByVal dt As Date) As String
        Return String.Format("CONVERT(DATETIME, '{0}', 20)", parseFromDate(dt, "yyyy-MM-dd HH:mm:ss"))
    End Function

    ''' <summary>
    ''' Creates a table with only an id CHAR(32) primary key. The constraint name comes from the
    ''' sequence, which is read on its own connection, and the table name may carry the
    ''' new_object_owner prefix.
    ''' </summary>
    Public Overrides Sub CreateTable(ByVal tableName As String)
        Dim sql As String
        sql = "CREATE TABLE " & Me.GetDBObjectOwnerPrefix() & Me.GetTableName(tableName)
        sql = sql & "(id CHAR(32),CONSTRAINT " & Me.GetNewPKName
        sql = sql & " PRIMARY KEY (id))"
        Me.ExecuteDDL(sql)
    End Sub

    Public Overrides Sub RenameTable(ByVal oldTableName As String, ByVal newTableName As String)
        If Not Me.TableExists(oldTableName) Then Exit Sub

        Dim sql As String
        ' sp_rename receives the raw names, with embedded quotes doubled and without the
        ' bracketing GetTableName adds elsewhere.
        sql = "EXECUTE sp_rename '" & Replace(oldTableName, "'", "''") & "', '" & Replace(newTableName, "'", "''") & "'"
        Me.ExecuteDDL(sql)
    End Sub

    Public Overrides Sub DropTable(ByVal tableName As String)
        If Not Me.TableExists(tableName) Then Exit Sub

        Dim sql As String
        sql = "DROP TABLE " & Me.GetTableName(tableName)
        Me.ExecuteDDL(sql)
    End Sub

    Public Overrides Sub AddColumn(ByVal tableName As String, ByVal columnName As String, ByVal columnDefinition As String)
        If Not Me.TableExists(tableName) Then Exit Sub

        tableName = Me.GetTableName(tableName)
        Dim sql As String
        ' The column name and definition are inserted verbatim, so the caller supplies valid T-SQL
        ' for both.
        sql = "ALTER TABLE " & tableName & " ADD " & columnName & " " & columnDefinition
        Me.ExecuteDDL(sql)
    End Sub

    Public Overrides Sub RenameColumn(ByVal tableName As String, ByVal oldColumnName As String, ByVal newColumnName As String)
        If Not Me.TableExists(tableName) Then Exit Sub

        tableName = Me.GetTableName(tableName)
        Dim sql As String
        ' sp_rename takes "table.column" plus 'COLUMN'. The table part is already bracketed, e.g.
        ' "[ITEM].old_name".
        sql = "EXECUTE sp_rename '" & Replace(tableName, "'", "''") & "." & Replace(oldColumnName, "'", "''") & "', '" & Replace(newColumnName, "'", "''") & "', 'COLUMN'"
        Me.ExecuteDDL(sql)
    End Sub

    Public Overrides Sub AlterColumn(ByVal tableName As String, ByVal columnName As String, ByVal oldColumnDefinition As String, ByVal newColumnDefinition As String)
        If Not Me.TableExists(tableName) Then Exit Sub

        tableName = Me.GetTableName(tableName)
        Dim sql As String

        sql = "ALTER TABLE " & tableName & " ALTER COLUMN " & columnName & " " & newColumnDefinition
        Me.ExecuteDDL(sql)
    End Sub

    Public Overrides Sub DropColumn(ByVal tableName As String, ByVal columnName As String)
        If Not Me.TableExists(tableName) Then Exit Sub

        Dim sql As String
        sql = "ALTER TABLE " & Me.GetTableName(tableName) & " DROP COLUMN " & columnName
        Me.ExecuteDDL(sql)
    End Sub

    ''' <summary>
    ''' An empty name means the sequence row was not found, and then no constraint is added.
    ''' </summary>
    Public Overrides Sub AddColumnConstraints(ByVal tableName As String, ByVal columName As String, ByVal defaultConstr As String)
        If Not Me.TableExists(tableName) Then Exit Sub

        Dim defConstrN As String = Me.GetNewDefConstrName()
        If defConstrN <> "" Then
            Dim sql As String
            sql = " ALTER TABLE " & Me.GetTableName(tableName) & " ADD CONSTRAINT " & defConstrN & " DEFAULT " & defaultConstr & " FOR " & columName
            Me.ExecuteDDL(sql)
        End If
    End Sub

    Public Overrides Sub DropColumnConstraints(ByVal tableName As String, ByVal columnName As String)
        If Not Me.TableExists(tableName) Then Exit Sub

        ' GetExistentDefConstrName returns Nothing when there is no default. VB string comparison
        ' treats Nothing as equal to "", so that case skips the DROP.
        Dim defConstrN As String = Me.GetExistentDefConstrName(tableName, columnName)
        If defConstrN <> "" Then
            Dim sql As String
            sql = "ALTER TABLE " & Me.GetTableName(tableName) & " DROP CONSTRAINT [" & defConstrN & "] "
            Me.ExecuteDDL(sql)
        End If
    End Sub

    ''' <summary>
    ''' Finds an index on the table whose keys include the column, excluding rows whose status has
    ''' bit 64 or bit 2 set. Only the first row is used, and "" means none was found. Table and
    ''' column names are upper-cased before they are matched against the catalog.
    ''' </summary>
    Public Overrides Function GetExistentIndexName(ByVal tableName As String, ByVal columnName As String) As String
        Dim result As String
        Dim rs As InnovatorDataSet
        Dim sql As String

        tableName = UCase(tableName)
        columnName = UCase(columnName)

        sql = " DECLARE @tableID int;" & vbNewLine & _
        " SELECT @tableID=id FROM sysobjects where name='" & Replace(tableName, "'", "''") & "' and type='U';" & vbNewLine & _
        " SELECT name indexName FROM sysindexes" & vbNewLine & _
        " WHERE" & vbNewLine & _
        " id=@tableID and" & vbNewLine & _
        " indid in (SELECT indid FROM sysindexkeys" & vbNewLine & _
        "           WHERE" & vbNewLine & _
        "            id=@tableID and" & vbNewLine & _
        "            colid=(SELECT colid FROM syscolumns where id=@tableID and name='" & Replace(columnName, "'", "''") & "')" & vbNewLine & _
        "          ) and" & vbNewLine & _
        " (status & 64)=0 and (status & 2)=0"

        rs = Me.ExecuteSelect(sql)
        If rs.Eof Then
            result = ""
        ElseIf rs.IsNull("indexName") Then
            result = ""
        Else
            result = CStr(rs.Item("indexName"))
        End If
        rs.Close()
        rs = Nothing

        Return result
    End Function

    ''' <summary>
    ''' The sequence value gets an "ind" prefix, so "000123" becomes "ind000123". Results longer
    ''' than 30 characters are rejected.
    ''' </summary>
    Public Overrides Function GetNewIndexName() As String
        Dim result As String

        result = Me.GetNextSequenceValue("DB Constraint Number", "name")
        If result <> "" Then
            result = "ind" & result
            If Len(result) > 30 Then
                Throw New InnovatorDatabaseException("GetNewIndexName: index name is too long (" & result & ").")
            End If
        End If
        Return result
    End Function

    Public Overrides Sub AddIndex(ByVal tableName As String, ByVal columnName As String)
        If Not Me.TableExists(tableName) Then Exit Sub

        Dim indexName As String
        Dim sql As String

        indexName = Me.GetNewIndexName
        sql = "CREATE INDEX " & indexName & " ON " & Me.GetTableName(tableName) & " (" & columnName & ")"
        Me.ExecuteDDL(sql)
    End Sub

    ''' <summary>
    ''' Does nothing when no matching index is found. Otherwise it uses the table.index form of DROP
    ''' INDEX.
    ''' </summary>
    Public Overrides Sub RemoveIndex(ByVal tableName As String, ByVal columnName As String)
        Dim indexName As String
        Dim sql As String

        indexName = Me.GetExistentIndexName(tableName, columnName)
        If indexName <> "" Then
            sql = "DROP INDEX " & Me.GetTableName(tableName) & "." & indexName
            Me.ExecuteDDL(sql)
        End If
    End Sub

    ''' <summary>
    ''' Reads the table with "WHERE 1 = 0" to get an empty, typed schema for exactly the Hashtable's
    ''' columns, then adds one row for the adapter to insert. Keys id and name give " SELECT id,
    ''' name FROM t WHERE 1 = 0", where ToString drops the trailing ", ". The table name is used as
    ''' given.
    ''' </summary>
    Public Overrides Sub InsertOneRow(ByVal tableName As String, ByRef hTable As System.Collections.Hashtable)
        If hTable.Count = 0 Then Exit Sub

        Try
            Dim colName As String
            Dim sql_names As New System.Text.StringBuilder()
            For Each colName In hTable.Keys
                sql_names.Append(colName)
                sql_names.Append(", ")
            Next

            Dim sql As String = " SELECT " & sql_names.ToString(0, sql_names.Length - 2) & " FROM " & tableName & " WHERE 1 = 0"

            Dim command As New SqlCommand(sql, Me.connection, Me.transaction)
            Dim da As New SqlDataAdapter
            da.SelectCommand = command
            Dim ds As New DataSet
            da.Fill(ds)
            ' The builder attaches to the adapter and generates the INSERT when Update runs.
            ' Clearing the local variable does not detach it.
            Dim builder As New SqlCommandBuilder(da)
            builder.QuotePrefix = "["
            builder.QuoteSuffix = "]"
            builder = Nothing
            'insert 1 row 
            With ds.Tables(0)
                Dim dr As DataRow = .NewRow()
                For Each colName In hTable.Keys
                    dr.Item(colName) = hTable.Item(colName)
                Next
                .Rows.Add(dr)
            End With
            da.Update(ds)
            ds = Nothing
        Catch ex As Exception
            RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The where clause must match a single row. More than one raises an error, and zero rows fail
    ''' at Rows(0). Either error is rewrapped after the connection is rolled back and closed.
    ''' </summary>
    Public Overrides Sub UpdateOneRow(ByVal tableName As String, ByVal whereCond As String, ByRef hTable As System.Collections.Hashtable)
        If hTable.Count = 0 Then Exit Sub

        Try
            Dim colName As String
            Dim sqlResult As String = ""
            For Each colName In hTable.Keys
                If sqlResult <> "" Then sqlResult &= ", "
                sqlResult &= colName
            Next
            ' SqlCommandBuilder can only generate an UPDATE when the select includes a key column,
            ' so id is added if the caller did not set it.
            If Not hTable.Contains("id") Then sqlResult &= ", id"

            Dim sql As String = " SELECT " & sqlResult & " FROM " & tableName & " " & whereCond

            Dim command As New SqlCommand(sql, Me.connection, Me.transaction)
            Dim da As New SqlDataAdapter
            da.SelectCommand = command
            Dim ds As New DataSet
            da.Fill(ds)
            Dim builder As New SqlCommandBuilder(da)
            builder.QuotePrefix = "["
            builder.QuoteSuffix = "]"
            builder = Nothing
            'update 1 row
            With ds.Tables(0)
                If .Rows.Count > 1 Then Throw New InnovatorDatabaseException("UpdateOneRow error: SELECT return more then one row in SQL: " & sql)
                Dim dr As DataRow = .Rows(0)
                For Each colName In hTable.Keys
                    dr.Item(colName) = hTable.Item(colName)
                Next
            End With
            da.Update(ds)
        Catch ex As Exception
            RollbackAndClose()
            Throw New InnovatorDatabaseException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when criteriaType is neither "id" nor "name", or when no sequence row matches.
    ''' The increment runs on a second connection under a Serializable transaction and commits on
    ''' its own, apart from this object's transaction. UPDLOCK holds the row until that commit, so
    ''' concurrent callers take turns.
    ''' </summary>
    Public Overrides Function GetNextSequenceValue(ByVal sequenceID As String, ByVal criteriaType As String) As String
        Dim result As String = ""

        'check "criteriaType" argument (possible values)
        If criteriaType = "id" OrElse criteriaType = "name" Then
            Dim rs As InnovatorDataSet4Update
            Dim db As InnovatorDatabase = Nothing
            Dim i, padTo, nextIdValue, [step] As Integer
            Dim padWith, prefix, suffix As String
            Dim sequenceSql As String
            Dim sequenceTable As String

            Try
                db = New InnovatorSQLServerDatabase(Me.databaseConnectNd)
                db.OpenConnection()
                db.BeginTransaction(System.Data.IsolationLevel.Serializable)

                sequenceTable = db.GetTableName("Sequence")
                sequenceSql = " SELECT id, current_value, step, " & _
                    " pad_to, pad_with, prefix, suffix " & _
                    " FROM " & sequenceTable & " WITH (UPDLOCK) WHERE " & _
                    criteriaType & "='" & Replace(sequenceID, "'", "''") & "'"
                'lock the row until end of the transaction
                rs = db.ExecuteQuery(sequenceSql)
                If Not rs.Eof Then
                    padWith = ""
                    prefix = ""
                    suffix = ""
                    result = sequenceID
                    nextIdValue = 0
                    If Not rs.IsNull("current_value") Then nextIdValue = CInt(rs.Item("current_value"))
                    [step] = 1
                    If Not rs.IsNull("step") Then [step] = CInt(rs.Item("step"))
                    padTo = 0
                    If Not rs.IsNull("pad_to") Then padTo = CInt(rs.Item("pad_to"))
                    If Not rs.IsNull("pad_with") Then padWith = CStr(rs.Item("pad_with"))
                    If Not rs.IsNull("prefix") Then prefix = CStr(rs.Item("prefix"))
                    If Not rs.IsNull("suffix") Then suffix = CStr(rs.Item("suffix"))
                    ' current_value 41, step 1, pad_to 6, pad_with "0" and no prefix or suffix
                    ' store 42 and return "000042". A null step counts as 1. pad_with is prepended
                    ' once per missing digit, so a multi-character pad gives a longer result.
                    nextIdValue = nextIdValue + [step]
                    rs.Item("current_value") = nextIdValue
                    rs.Update()
                    db.CommitTransaction()
                    db.CloseConnection()
                    result = CStr(nextIdValue)
                    For i = 1 To padTo - Len(result)
                        result = padWith & result
                    Next
                    result = prefix & result & suffix
                Else
                    db.CommitTransaction()
                    db.CloseConnection()
                End If
            Catch ex As Exception
                ' Rolls back the helper connection and also this object's own connection before
                ' rethrowing.
                If Not IsNothing(db) Then db.RollbackAndClose()
                RollbackAndClose()
                Throw New InnovatorDatabaseException(ex.Message)
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' A bracketed name has its brackets stripped, so "[ITEM]" is looked up as "ITEM". Views do not
    ''' count as tables.
    ''' </summary>
    Public Overrides Function TableExists(ByVal atableName As String) As Boolean
        Dim rs As InnovatorDataSet
        Dim sql As String

        atableName = UCase(atableName)
        If Left(atableName, 1) = "[" Then atableName = Mid(atableName, 2, Len(atableName) - 2)

        sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = '" & Replace(atableName, "'", "''") & "' and TABLE_TYPE <> 'VIEW'"
        rs = Me.ExecuteSelect(sql)
        TableExists = Not rs.Eof
        rs.Close()
    End Function

    ''' <summary>
    ''' Finds the PK-type object whose parent is the named user table. Returns "" when there is
    ''' none.
    ''' </summary>
    Public Overrides Function GetExistentPKName(ByVal tableName As String) As String
        Dim result As String
        Dim rs As InnovatorDataSet
        Dim sql As String
        tableName = UCase(tableName)
        sql = "select name pkName from sysobjects where " & _
        " parent_obj=(select id from sysobjects where name='" & Replace(tableName, "'", "''") & _
        "' and type='U') and " & _
        " xtype='PK'"
        rs = Me.ExecuteSelect(sql)
        result = ""
        If Not rs.Eof Then
            If Not rs.IsNull("pkName") Then
                result = CStr(rs.Item("pkName"))
            End If
        End If
        rs.Close()
        rs = Nothing
        GetExistentPKName = result
    End Function

    ''' <summary>
    ''' The sequence value gets a "pk" prefix and must stay within 30 characters. The same pattern
    ''' is used with "un", "fk" and "def" below.
    ''' </summary>
    Public Overrides Function GetNewPKName() As String
        Dim result As String
        Dim result2 As String

        result = Me.GetNextSequenceValue("DB Constraint Number", "name")
        If result <> "" Then
            result = "pk" & result
            If Len(result) > 30 Then
                Throw New InnovatorDatabaseException("GetNewPKName: primary key name is too long (" & result & ").")
            End If
        End If
        result2 = result
        GetNewPKName = result2
    End Function

    ''' <summary>
    ''' Returns only the first unique constraint found on the table, or "".
    ''' </summary>
    Public Overrides Function GetExistentUConstrName(ByVal tableName As String) As String
        Dim rs As InnovatorDataSet
        Dim sql, result As String

        tableName = UCase(tableName)
        sql = "select name uconstrName from sysobjects where " & _
        " parent_obj=(select id from sysobjects where name='" & Replace(tableName, "'", "''") & _
        "' and type='U') and " & _
        " xtype='UQ'"
        rs = Me.ExecuteSelect(sql)
        result = ""
        If Not rs.Eof Then
            If Not rs.IsNull("uconstrName") Then
                result = CStr(rs.Item("uconstrName"))
            End If
        End If
        rs.Close()
        rs = Nothing
        Return result
    End Function

    Public Overrides Function GetNewUConstrName() As String
        Dim result As String
        Dim result2 As String

        result = Me.GetNextSequenceValue("DB Constraint Number", "name")
        If result <> "" Then
            result = "un" & result
            If Len(result) > 30 Then
                Throw New InnovatorDatabaseException("GetNewUConstrName: unique constraint name is too long (" & result & ").")
            End If
        End If
        result2 = result
        GetNewUConstrName = result2
    End Function

    ''' <summary>
    ''' Finds a foreign-key constraint tied to the given column of the table. Only the first row is
    ''' used, and "" means none.
    ''' </summary>
    Public Overrides Function GetExistentFKName(ByVal tableName As String, ByVal columnName As String) As String
        Dim rs As InnovatorDataSet
        Dim sql, result As String
        result = ""

        tableName = UCase(tableName)
        columnName = UCase(columnName)
        sql = "DECLARE @tableID int;" & vbNewLine & _
        "SELECT @tableID=id FROM sysobjects WHERE name='" & Replace(tableName, "'", "''") & "' and type='U';" & vbNewLine & _
        "SELECT name fkName FROM sysobjects" & vbNewLine & _
        "WHERE" & vbNewLine & _
        " id in (" & vbNewLine & _
        "     SELECT constid FROM sysconstraints" & vbNewLine & _
        "     WHERE" & vbNewLine & _
        "      id=@tableID and" & vbNewLine & _
        "      colid=(SELECT colid FROM syscolumns WHERE id=@tableID and name='" & Replace(columnName, "'", "''") & "')" & vbNewLine & _
        "    ) and" & vbNewLine & _
        " type='F';"
        rs = Me.ExecuteSelect(sql)
        If Not rs.Eof Then
            If Not rs.IsNull("fkName") Then
                result = CStr(rs.Item("fkName"))
            End If
        End If
        rs.Close()
        rs = Nothing

        Return result
    End Function

    Public Overrides Function GetNewFKName() As String
        Dim result As String = Me.GetNextSequenceValue("DB Constraint Number", "name")
        If result <> "" Then
            result = "fk" & result
            If result.Length > 30 Then
                Throw New InnovatorDatabaseException("GetNewFKName: foreign key name is too long (" & result & ")")
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Unlike the other lookups, this one returns Nothing rather than "" when the column has no
    ''' default constraint.
    ''' </summary>
    Public Overrides Function GetExistentDefConstrName(ByVal tableName As String, ByVal columnName As String) As String
        Dim result As String = Nothing
        Dim rs As InnovatorDataSet
        Dim sql As String

        tableName = UCase(tableName)
        columnName = UCase(columnName)
        sql = "DECLARE @tableID int;" & vbNewLine & _
       "SELECT @tableID=id FROM sysobjects WHERE name='" & Replace(tableName, "'", "''") & "' and type='U';" & vbNewLine & _
       "SELECT name defcName FROM sysobjects" & vbNewLine & _
       "WHERE" & vbNewLine & _
       " id in (" & vbNewLine & _
       "     SELECT constid FROM sysconstraints" & vbNewLine & _
       "     WHERE" & vbNewLine & _
       "      id=@tableID and" & vbNewLine & _
       "      colid=(SELECT colid FROM syscolumns WHERE id=@tableID and name='" & Replace(columnName, "'", "''") & "')" & vbNewLine & _
       "    ) and" & vbNewLine & _
       " type='D';"

        rs = Me.ExecuteSelect(sql)
        If Not rs.Eof Then
            If Not rs.IsNull("defcName") Then
                result = CStr(rs.Item("defcName"))
            End If
        End If
        rs.Close()
        rs = Nothing

        Return result
    End Function

    Public Overrides Function GetNewDefConstrName() As String
        GetNewDefConstrName = Me.GetNextSequenceValue("DB Constraint Number", "name")
        If GetNewDefConstrName <> "" Then
            GetNewDefConstrName = "def" & GetNewDefConstrName
            If Len(GetNewDefConstrName) > 30 Then
                Throw New InnovatorDatabaseException("GetNewDefConstrName: default constraint name is too long (" & GetNewDefConstrName & ").")
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a two-element array with the raw description in both slots.
    ''' </summary>
    Public Overrides Function ParseDBError(ByVal ErrorDescription As String) As String()
        Dim result(1) As String

        result(0) = ErrorDescription
        result(1) = ErrorDescription

        Return result
    End Function

    ''' <summary>
    ''' The new_object_owner attribute, when present, turns into a bracketed schema prefix such as
    ''' "[owner].". Otherwise nothing is prefixed.
    ''' </summary>
    Public Overrides Function GetDBObjectOwnerPrefix() As String
        Dim owner As String = Me.databaseConnectNd.GetAttribute("new_object_owner")
        If owner <> "" Then
            Return "[" & owner & "]."
        End If

        Return ""
    End Function
End Class
