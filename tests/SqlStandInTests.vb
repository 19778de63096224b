Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' The SQL Server stand-in (stubs/SqlClient over PostgreSQL) driven through InnovatorSQLServerDatabase with the
''' statement shapes the server code sends. Needs the database of stubs/sqlserver-start.sh with db/ loaded.
''' </summary>
Public Class SqlStandInTests
    Implements IDisposable

    ''' <summary>
    ''' Every test in this class drops and recreates this one table name. Raw DDL and DML bracket
    ''' the bare name, while the SELECTs go through db.GetTableName(T).
    ''' </summary>
    Private Const T As String = "SQLT_ITEM"
    ''' <summary>
    ''' xUnit creates a new class instance for each fact, so each test gets its own connection. The
    ''' field initializer opens it before the constructor body runs, which is why the constructor
    ''' can issue SQL at once.
    ''' </summary>
    Private ReadOnly db As InnovatorSQLServerDatabase = Open()

    Public Sub New()
        ' A table left behind by an earlier failed run would make the CREATE below fail, so it is
        ' dropped first. The existence check uses the same sysobjects lookup shape the server code
        ' sends.
        db.ExecuteSQL("IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & T & "' AND type = 'U') DROP TABLE [" & T & "]")
        ' The UNIQUE constraint on name is what the duplicate-key test needs for its unique-key
        ' wording. Because comparisons ignore case, 'GAMMA2' collides with a stored 'Gamma2'.
        db.ExecuteSQL("CREATE TABLE [" & T & "] (id CHAR(32) NOT NULL PRIMARY KEY, name VARCHAR(32) NULL, n INT NULL, d DATETIME NULL, CONSTRAINT un_sqlt UNIQUE (name))")
    End Sub

    ''' <summary>
    ''' Reads InnovatorServerConfig.xml from the test output folder and builds the database from its
    ''' /Innovator/DB-Connection element. The connection is opened before it is returned, so the
    ''' file must be there before any test instance exists.
    ''' </summary>
    Private Shared Function Open() As InnovatorSQLServerDatabase
        Dim config As New XmlDocument()
        config.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InnovatorServerConfig.xml"))
        Dim d As New InnovatorSQLServerDatabase(CType(config.SelectSingleNode("/Innovator/DB-Connection"), XmlElement))
        d.OpenConnection()
        Return d
    End Function

    ''' <summary>
    ''' A test can end with the connection closed, so it is reopened if needed. Without that, the
    ''' DROP would fail and leave the table behind for the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If db.ConnectionState = ConnectionState.Closed Then db.OpenConnection()
        db.ExecuteSQL("DROP TABLE [" & T & "]")
        db.CloseConnection()
    End Sub

    ''' <summary>
    ''' A Nothing name becomes SQL NULL; any other name becomes an N'...' literal. The day is
    ''' appended after a fixed "0", so only days 1 to 9 give a valid date. For example, day 3 yields
    ''' the third day of the month at 10:00, parsed with style 20.
    ''' </summary>
    Private Sub Insert(id As String, name As String, n As Integer, Optional day As Integer = 1)
        db.ExecuteSQL("INSERT INTO [" & T & "] (id, name, n, d) VALUES ('" & id & "', " & If(name Is Nothing, "NULL", "N'" & name & "'") & ", " & n & ", CONVERT(DATETIME, '2024-01-0" & day & " 10:00:00', 20))")
    End Sub

    <Fact>
    Public Sub ExecuteSelectAndSql_InTransactions()
        ' The rollback must undo the insert, and the Eof check right after it proves the table is
        ' still empty.
        db.BeginTransaction()
        Insert("A1", "Alpha", 1)
        db.RollbackTransaction()
        Assert.True(db.ExecuteSelect("SELECT id FROM " & db.GetTableName(T)).Eof)
        ' The batch expects 4 affected rows in total: 1 for each INSERT plus 2 for the UPDATE.
        ' That leaves A1 with n 11 and A2 with n 12.
        db.BeginTransaction()
        ' one batch without ";" between statements (APQPBaselineInternal)
        Assert.Equal(4, db.ExecuteSQL("INSERT INTO [" & T & "] (id, name, n) VALUES ('A1', 'Alpha', 1)" & vbNewLine &
            "INSERT INTO [" & T & "] (id, name, n) VALUES ('A2', NULL, 2)" & vbNewLine & "UPDATE [" & T & "] SET n=n+10 WHERE id IN ('A1','A2')"))
        ' Committed state: A1 has name Alpha and n 11; A2 has a NULL name and n 12.
        db.CommitTransaction()
        ' citext compares like SQL Server's default collation; NULL sorts first; TOP; isnull; '+' on strings
        Dim rs As InnovatorDataSet = db.ExecuteSelect("SELECT TOP 1 id, isnull(name, 'none') + '/' + id nm FROM " & db.GetTableName(T) & " WHERE id IN ('a1','a2') AND n=12 OR name='ALPHA' ORDER BY name")
        ' AND binds tighter than OR. A2 passes (id IN ('a1','a2') AND n=12) only because 'a2'
        ' matches 'A2' case-insensitively. A1 passes through name='ALPHA'. With both rows
        ' qualifying, the NULL name sorts first, so TOP 1 returns A2.
        Assert.Equal("A2", rs("id"))
        ' isnull turns A2's NULL name into 'none', and '+' joins the strings, giving none/A2.
        Assert.Equal("none/A2", rs("nm"))
        ' Two rows matched the filter, so a count of one shows TOP 1 actually cut the result.
        Assert.Equal(1, rs.RowsNumber)
        ' the catalog query shape of GetExistentFKName / GetExistentIndexName (DECLARE + sysobjects)
        rs = db.ExecuteSelect("DECLARE @tableID int;" & vbNewLine & "SELECT @tableID=id FROM sysobjects WHERE name='" & T & "' and type='U';" & vbNewLine &
            "SELECT name pkName FROM sysobjects WHERE parent_obj=@tableID and xtype='PK'")
        ' The PRIMARY KEY on id gives the table a PK entry in sysobjects. The @tableID set in the
        ' second statement must carry over into the third statement of the same batch for that row
        ' to be found.
        Assert.False(rs.Eof)
    End Sub

    <Fact>
    Public Sub PageSelect_DateConvert_ForXml()
        ' This creates B1 to B5, with n and the day both equal to i and lowercase names b1 to b5.
        For i As Integer = 1 To 5
            Insert("B" & i, "b" & i, i, i)
        Next
        Dim count As Integer
        ' With n DESC the order is B5, B4, B3, B2, B1, so the second page of two rows starts at
        ' B3. count receives the total of 5 matching rows regardless of paging.
        Dim page As InnovatorDataSet = db.ExecutePageSelect("SELECT id, name FROM " & db.GetTableName(T) & " WHERE n > 0", 2, 2, "n DESC", count, -1)
        Assert.Equal(5, count)
        Assert.Equal("B3", page("id"))
        ' GetItem.Criteria.vb date search and ConvertDotNetDateToSqlDate
        Dim rs As InnovatorDataSet = db.ExecuteSelect("SELECT id FROM " & db.GetTableName(T) & " WHERE convert(varchar(10),d,101) + ' ' + convert(varchar(8),d,8) LIKE '01/03/2024 10:%' AND d >= CONVERT(DATETIME, '2024-01-03 00:00:00', 20)")
        ' Style 101 renders month/day/year and style 8 renders hh:mm:ss. Only B3's third-day
        ' timestamp fits the LIKE pattern, and it also passes the >= bound.
        Assert.Equal("B3", rs("id"))
        ' FOR XML AUTO (Cache.vb) and FOR XML AUTO, ELEMENTS over aliased joins (GetItem.HistoryAndConfig.vb)
        Dim x As New XmlDocument()
        ' FOR XML AUTO returns one fragment in the first column of the first row, so it is wrapped
        ' in <r> to make a loadable document. The alias Item names each element, and the columns
        ' become attributes.
        x.LoadXml("<r>" & CStr(db.ExecuteSelect("SELECT id, name, d FROM " & db.GetTableName(T) & " Item WHERE n < 3 ORDER BY n FOR XML AUTO")(0)) & "</r>")
        Assert.Equal(2, x.SelectNodes("/r/Item").Count)
        ' The DATETIME column comes back as an attribute in ISO 8601 form, with a T separator and
        ' no fractional seconds.
        Assert.Equal("2024-01-02T10:00:00", x.SelectSingleNode("/r/Item[@id='B2']/@d").Value)
        ' In this self-join, T2 matches only when n > 3, so only B4 and B5 get a nested T2.
        ' ELEMENTS turns the columns into child elements, and each table alias becomes one nesting
        ' level.
        x.LoadXml("<r>" & CStr(db.ExecuteSelect("SELECT T1.id as F1, T1.n as F2, T2.name as F3 FROM " & db.GetTableName(T) & " T1 LEFT OUTER JOIN " & db.GetTableName(T) & " T2 ON T1.id = T2.id AND T2.n > 3 ORDER BY T1.id FOR XML AUTO, ELEMENTS")(0)) & "</r>")
        ' The LEFT OUTER JOIN keeps all five T1 rows even when T2 has no match.
        Assert.Equal(5, x.SelectNodes("/r/T1").Count)
        Assert.Equal("b5", x.SelectSingleNode("/r/T1[F1='B5']/T2/F3").InnerText)
        ' There are two T2 elements, one each for B4 and B5; the other rows produce no T2 at all.
        Assert.Equal(2, x.SelectNodes("//T2").Count)
    End Sub

    <Fact>
    Public Sub InsertUpdateOneRow_DuplicateKeyWording()
        Dim table As String = db.GetTableName(T)
        ' This same Hashtable is inserted a second time further down, on purpose, to collide on
        ' the primary key.
        Dim row As New Hashtable From {{"id", "C1"}, {"name", "Gamma"}, {"n", 7}}
        db.InsertOneRow(table, row)
        ' UpdateOneRow takes the WHERE clause as text plus a column-to-value map. The Date value
        ' must round-trip to the second, which the next assertions check.
        db.UpdateOneRow(table, "WHERE id='C1'", New Hashtable From {{"name", "Gamma2"}, {"d", New Date(2024, 2, 3, 4, 5, 6)}})
        Dim rs As InnovatorDataSet = db.ExecuteSelect("SELECT name, n, d FROM " & table & " WHERE id='C1'")
        Assert.Equal("Gamma2", rs("name"))
        Assert.Equal(New Date(2024, 2, 3, 4, 5, 6), CDate(rs("d")))
        ' AddItem.vb classifies these by SQL Server's message text
        Dim ex As Exception = Assert.Throws(Of InnovatorDatabaseException)(Sub() db.InsertOneRow(table, row))
        ' By now the stored name is Gamma2, while the reused row still says Gamma. Only the
        ' primary key on id can be violated, so the message must carry the PRIMARY KEY wording.
        Assert.Contains("Violation of PRIMARY KEY constraint", ex.Message)
        ' The connection is reopened after the expected failure so the next statement has an open
        ' connection.
        db.OpenConnection()
        ' The new id C2 avoids the primary key. 'GAMMA2' equals the stored 'Gamma2' only under
        ' case-insensitive comparison, so the UNIQUE constraint is what fails.
        ex = Assert.Throws(Of InnovatorDatabaseException)(Sub() db.InsertOneRow(table, New Hashtable From {{"id", "C2"}, {"name", "GAMMA2"}}))
        Assert.Contains("Violation of UNIQUE KEY constraint", ex.Message)
        db.OpenConnection()
    End Sub

    <Fact>
    Public Sub Ddl_Sequence_TableExists()
        Const X As String = "SQLT_DDL"
        db.DropTable(X)
        ' Two successive draws from the same sequence must be strictly increasing.
        Dim s As Integer = CInt(db.GetNextSequenceValue("DB Constraint Number", "name"))
        Assert.True(CInt(db.GetNextSequenceValue("DB Constraint Number", "name")) > s)
        db.CreateTable(X)
        Assert.True(db.TableExists(X))
        ' CreateTable must give the new table a primary key whose name begins with "pk".
        Assert.StartsWith("pk", db.GetExistentPKName(X))
        db.AddColumn(X, "qty", "VARCHAR(32) NULL")
        ' AlterColumn takes both the old and the new definition. The column becomes INTEGER before
        ' the default is added, so the CAST default fits the column type.
        db.AlterColumn(X, "qty", "VARCHAR(32) NULL", "INTEGER NULL")
        ' The insert supplies only id, so qty takes this default of 5. The "qty + 1 - 1" query
        ' then proves the stored value behaves as a number.
        db.AddColumnConstraints(X, "qty", "CAST('5' AS INTEGER)")
        db.ExecuteSQL("INSERT INTO [" & X & "] (id) VALUES ('D1')")
        Assert.Equal(5, CInt(db.ExecuteSelect("SELECT qty + 1 - 1 q FROM [" & X & "]")("q")))
        ' GetExistentDefConstrName returns a name while a default exists and an empty string once
        ' it is gone.
        Assert.NotEqual("", db.GetExistentDefConstrName(X, "qty"))
        db.DropColumnConstraints(X, "qty")
        Assert.True(db.GetExistentDefConstrName(X, "qty") = "")
        ' The same present-then-absent check is repeated for indexes through GetExistentIndexName.
        db.AddIndex(X, "qty")
        Assert.NotEqual("", db.GetExistentIndexName(X, "qty"))
        db.RemoveIndex(X, "qty")
        Assert.Equal("", db.GetExistentIndexName(X, "qty"))
        ' DropColumn uses the new name, so it only succeeds if the rename actually took effect.
        db.RenameColumn(X, "qty", "amount")
        db.DropColumn(X, "amount")
        db.DropTable(X)
        Assert.False(db.TableExists(X))
    End Sub

    <Fact>
    Public Sub PermissionFunction_FromResource()
        ' the first BeginTransaction creates <session user>.aras_getPermissionsEx0002 from getPermissionsEx.sql
        db.BeginTransaction()
        ' OBJECT_ID yields NULL for a missing object. A non-DBNull result therefore shows the
        ' function exists in the session user's schema once a transaction has begun.
        Assert.False(db.ExecuteSelect("SELECT OBJECT_ID(SESSION_USER+'.aras_getPermissionsEx0002') id")("id") Is DBNull.Value)
        ' SQLTACC1 grants can_get, but not can_update, to identity SQLTIDENT1 and is limited by a
        ' zone prefix. SQLTACC2 grants the same to the Creator identity with no zone.
        db.ExecuteSQL("INSERT INTO [ACCESS] (id, created_on, created_by_id, config_id, permission_id, source_id, related_id, can_get, can_update, zone) VALUES " &
            "('SQLTACC1', GETDATE(), 'U', 'SQLTACC1', 'P', 'SQLTPERM1', 'SQLTIDENT1', '1', '0', '192.168'), " &
            "('SQLTACC2', GETDATE(), 'U', 'SQLTACC2', 'P', 'SQLTPERM2', (SELECT id FROM [IDENTITY] WHERE name='Creator'), '1', '0', NULL)")
        ' The function's arguments are filled in this order: the permission column name, the row
        ' id, the permission id, the created-by value, two NULLs, the identity list, the client
        ' address, and a fixed 'USER1'. Every call passes the SQLTACC1 row's id.
        Dim check As Func(Of String, String, String, String, String, Integer) =
            Function(perm, permission, identities, ip, createdBy) CInt(db.ExecuteSelect(String.Format(
                "SELECT innovator.aras_getPermissionsEx0002('{0}',id,'{1}','{4}',NULL,NULL,'{2}','{3}','USER1') c FROM [ACCESS] WHERE id='SQLTACC1'",
                perm, permission, identities, ip, createdBy))("c"))
        ' The identity list contains SQLTIDENT1 and the address falls inside the zone prefix, so
        ' can_get returns 1.
        Assert.Equal(1, check("can_get", "SQLTPERM1", "X1,SQLTIDENT1", "192.168.1.5", "U"))
        ' The row stores '0' for can_update, so the result is 0 even though identity and zone
        ' match.
        Assert.Equal(0, check("can_update", "SQLTPERM1", "X1,SQLTIDENT1", "192.168.1.5", "U"))
        ' The address lies outside the zone prefix, which alone turns the grant off.
        Assert.Equal(0, check("can_get", "SQLTPERM1", "X1,SQLTIDENT1", "10.0.0.1", "U"))
        ' Without SQLTIDENT1 in the identity list, the grant does not apply.
        Assert.Equal(0, check("can_get", "SQLTPERM1", "X1", "192.168.1.5", "U"))
        ' The Creator grant applies only when created-by equals the fixed final argument 'USER1'.
        ' Here it does, giving 1; the next call passes 'U' and gets 0.
        Assert.Equal(1, check("can_get", "SQLTPERM2", "X1", "10.0.0.1", "USER1"))
        Assert.Equal(0, check("can_get", "SQLTPERM2", "X1", "10.0.0.1", "U"))
        ' The rollback removes the inserted ACCESS rows, so they never persist in the shared
        ' database.
        db.RollbackTransaction()
    End Sub
End Class
