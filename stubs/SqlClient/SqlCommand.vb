' Stand-in for System.Data.SqlClient.SqlCommand, SqlParameter and SqlParameterCollection (written from their
' callers in src/): the T-SQL text is rewritten for PostgreSQL (TsqlRewriter.vb) and run through Npgsql on the
' connection's current transaction. FOR XML AUTO results are rebuilt as XML here, and a duplicate key error
' carries SQL Server's wording, which the server code looks for.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Text
Imports Npgsql

Namespace Global.System.Data.SqlClient

    Public Class SqlCommand
        Inherits DbCommand

        Private conn As SqlConnection
        Private tx As SqlTransaction
        Private ReadOnly params As New SqlParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As SqlConnection, transaction As SqlTransaction)
            CommandText = cmdText
            conn = connection
            tx = transaction
        End Sub

        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

        Public Shadows Property Connection As SqlConnection
            Get
                Return conn
            End Get
            Set(value As SqlConnection)
                conn = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return conn
            End Get
            Set(value As DbConnection)
                conn = CType(value, SqlConnection)
            End Set
        End Property

        ' a completed transaction reads as Nothing, as in SqlClient
        Public Shadows Property Transaction As SqlTransaction
            Get
                If tx IsNot Nothing AndAlso tx.Connection Is Nothing Then tx = Nothing
                Return tx
            End Get
            Set(value As SqlTransaction)
                tx = value
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return Transaction
            End Get
            Set(value As DbTransaction)
                tx = CType(value, SqlTransaction)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As SqlParameterCollection
            Get
                Return params
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return params
            End Get
        End Property

        ''' <summary>
        ''' Does nothing here, so a running command is not interrupted; SqlClient's Cancel asks the
        ''' server to stop it.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        ''' <summary>
        ''' Does nothing here; SqlClient's Prepare creates a prepared version of the statement on
        ''' the server.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqlParameter()
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Dim r As RewriteResult = Nothing
            Dim c As NpgsqlCommand = PgCommand(r)
            ' SQL Server runs a batch of blanks as an empty batch
            If CommandText <> "" AndAlso c.CommandText.Trim() = "" Then Return -1
            Try
                Return c.ExecuteNonQuery()
            Catch ex As PostgresException
                ' Server errors come out as DataException wrapping the PostgresException, never as
                ' SqlException, so callers get no SQL Server error Number to test; only the
                ' duplicate-key message text imitates SQL Server.
                Throw Translate(ex, c.CommandText)
            End Try
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using rd As DbDataReader = ExecuteDbDataReader(CommandBehavior.Default)
                If rd.Read() Then Return rd.GetValue(0)
            End Using
            Return Nothing
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Dim r As RewriteResult = Nothing
            Dim c As NpgsqlCommand = PgCommand(r)
            Try
                ' This branch ignores the CommandBehavior argument and returns the whole document
                ' in one row, whereas SQL Server splits FOR XML output over several rows of
                ' limited length.
                If r IsNot Nothing AndAlso r.ForXml IsNot Nothing Then
                    Dim t As New DataTable()
                    t.Columns.Add("XML_F52E2B61-18A1-11d1-B105-00805F49916B", GetType(String))
                    Using rd As NpgsqlDataReader = c.ExecuteReader()
                        t.Rows.Add(BuildXml(rd, r.ForXml))
                    End Using
                    Return t.CreateDataReader()
                End If
                Return c.ExecuteReader(behavior)
            Catch ex As PostgresException
                Throw Translate(ex, c.CommandText)
            End Try
        End Function

        Private Function PgCommand(ByRef r As RewriteResult) As NpgsqlCommand
            If conn Is Nothing Then Throw New InvalidOperationException("The command has no Connection.")
            Dim sql As String
            ' The connection's open transaction is used whatever the command's Transaction
            ' property holds; SqlClient instead throws InvalidOperationException when a command on
            ' a connection with a pending transaction does not have that transaction set.
            Dim active As SqlTransaction = conn.CurrentTransaction
            ' Parameter Direction is ignored: every parameter goes in as an input argument, and
            ' output or return-value parameters are never filled, unlike SqlClient.
            If CommandType = CommandType.StoredProcedure Then
                Dim args As New List(Of String)
                For Each p As SqlParameter In params
                    args.Add(p.ParameterName.TrimStart("@"c) & " => @" & p.ParameterName.TrimStart("@"c))
                Next
                sql = "SELECT * FROM " & CommandText.Replace("[", "").Replace("]", "") & "(" & String.Join(", ", args) & ")"
            Else
                r = TsqlRewriter.Rewrite(CommandText)
                sql = r.Sql
                If active IsNot Nothing AndAlso active.LockReads AndAlso r.Lockable Then sql &= " FOR UPDATE"
            End If
            Dim c As New NpgsqlCommand(sql, conn.Pg)
            If active IsNot Nothing Then c.Transaction = active.Pg
            c.CommandTimeout = CommandTimeout
            For Each p As SqlParameter In params
                ' a string goes untyped, so the server reads it as the type of its place (citext, timestamp, ...)
                Dim np As New NpgsqlParameter(p.ParameterName.TrimStart("@"c), If(p.Value, DBNull.Value))
                If TypeOf p.Value Is String Then np.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown
                c.Parameters.Add(np)
            Next
            Return c
        End Function

        ' the server code tells duplicate keys apart by SQL Server's message text
        Private Shared Function Translate(ex As PostgresException, sql As String) As Exception
            Dim msg As String = ex.Message
            If ex.SqlState = "23505" Then
                Dim kind As String = If(ex.ConstraintName.StartsWith("pk", StringComparison.OrdinalIgnoreCase) OrElse ex.ConstraintName.EndsWith("_pkey"), "PRIMARY KEY", "UNIQUE KEY")
                msg = String.Format("Violation of {0} constraint '{1}'. Cannot insert duplicate key in object 'dbo.{2}'. {3}", kind, ex.ConstraintName, UCase(ex.TableName), ex.Detail)
            End If
            Return New DataException(msg & " [PostgreSQL: " & sql & "]", ex)
        End Function

        ' FOR XML AUTO[, ELEMENTS]: one element per table alias, nested in select-list order; consecutive rows
        ' with the same values for a level share its element; NULL values are left out
        Private Shared Function BuildXml(rd As NpgsqlDataReader, x As ForXmlInfo) As String
            Dim b As New StringBuilder()
            Dim n As Integer = rd.FieldCount
            Dim levels As Integer = x.Levels.Count
            Dim prev As Object() = Nothing
            Dim open As Integer = 0
            While rd.Read()
                Dim row(n - 1) As Object
                rd.GetValues(row)
                ' first level whose values differ from the previous row
                Dim d As Integer = 0
                If prev IsNot Nothing Then
                    While d < open AndAlso SameLevel(prev, row, x, d) : d += 1 : End While
                End If
                For l As Integer = open - 1 To d Step -1
                    b.Append("</").Append(XmlName(x.Levels(l))).Append(">")
                Next
                open = d
                For l As Integer = d To levels - 1
                    Dim cols As New List(Of Integer)
                    For i As Integer = 0 To Math.Min(n, x.ColumnLevel.Count) - 1
                        If x.ColumnLevel(i) = l AndAlso Not IsDBNull(row(i)) Then cols.Add(i)
                    Next
                    If cols.Count = 0 AndAlso l > 0 Then Exit For
                    b.Append("<").Append(XmlName(x.Levels(l)))
                    If Not x.Elements Then
                        For Each i As Integer In cols
                            b.Append(" ").Append(XmlName(x.ColumnName(i))).Append("=""").Append(Security.SecurityElement.Escape(XmlValue(row(i)))).Append("""")
                        Next
                    End If
                    b.Append(">")
                    If x.Elements Then
                        For Each i As Integer In cols
                            Dim e As String = XmlName(x.ColumnName(i))
                            b.Append("<").Append(e).Append(">").Append(Security.SecurityElement.Escape(XmlValue(row(i)))).Append("</").Append(e).Append(">")
                        Next
                    End If
                    open = l + 1
                Next
                prev = row
            End While
            For l As Integer = open - 1 To 0 Step -1
                b.Append("</").Append(XmlName(x.Levels(l))).Append(">")
            Next
            Return b.ToString()
        End Function

        Private Shared Function SameLevel(a As Object(), b As Object(), x As ForXmlInfo, level As Integer) As Boolean
            For i As Integer = 0 To Math.Min(a.Length, x.ColumnLevel.Count) - 1
                If x.ColumnLevel(i) = level AndAlso Not Object.Equals(a(i), b(i)) Then Return False
            Next
            Return True
        End Function

        Private Shared Function XmlName(name As String) As String
            Return Xml.XmlConvert.EncodeLocalName(name)
        End Function

        Private Shared Function XmlValue(v As Object) As String
            If TypeOf v Is DateTime Then
                Dim d As DateTime = CType(v, DateTime)
                Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fff"), Globalization.CultureInfo.InvariantCulture)
            End If
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class SqlParameter
        Inherits DbParameter

        Public Sub New()
        End Sub

        Public Sub New(parameterName As String, value As Object)
            Me.ParameterName = parameterName
            Me.Value = value
        End Sub

        ''' <summary>
        ''' DbType stays String when Value is assigned; SqlClient's SqlParameter infers it from the
        ''' value's type unless it is set explicitly.
        ''' </summary>
        Public Overrides Property DbType As DbType = DbType.String
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        Public Overrides Sub ResetDbType()
            DbType = DbType.String
        End Sub
    End Class

    Public Class SqlParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly items As New List(Of SqlParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return items
            End Get
        End Property

        ''' <summary>
        ''' There is no check for Nothing or for a parameter that already belongs to another
        ''' collection; SqlClient rejects both with an exception.
        ''' </summary>
        Public Overrides Function Add(value As Object) As Integer
            items.Add(CType(value, SqlParameter))
            Return items.Count - 1
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each v As Object In values : Add(v) : Next
        End Sub

        Public Overrides Sub Clear()
            items.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return items.Contains(TryCast(value, SqlParameter))
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(items, Collections.ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As Collections.IEnumerator
            Return items.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return items(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return items(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return items.IndexOf(TryCast(value, SqlParameter))
        End Function

        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return items.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            items.Insert(index, CType(value, SqlParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            items.Remove(CType(value, SqlParameter))
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            items(index) = CType(value, SqlParameter)
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            items(IndexOf(parameterName)) = CType(value, SqlParameter)
        End Sub
    End Class
End Namespace
