Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>Helpers of the admin and client-UI tests: the fault detail and ApplySQL rows.</summary>
Public Module AdminTestHelpers
    ''' <summary>
    ''' The result is the text of the first Fault/detail anywhere in the answer, or Nothing when
    ''' there is none. Tests compare it with the exact message of a refusal.
    ''' </summary>
    Public Function Detail(ByVal dom As XmlDocument) As String
        Dim node As XmlNode = dom.SelectSingleNode("//Fault/detail")
        If node Is Nothing Then Return Nothing
        Return node.InnerText
    End Function

    ''' <summary>ApplySQL as admin; the rows of the first statement.</summary>
    Public Function Sql(ByVal statements As String) As XmlNodeList
        Dim r As XmlDocument = TestServer.Serve("ApplySQL", statements)
        ' The test fails here unless Fault gives Nothing for the answer.
        Assert.Null(TestServer.Fault(r))
        ' Only the rows of the first sql element are returned. Callers that send several
        ' statements run them all but read the rows of the first alone.
        Return r.SelectNodes("//Result/sql[1]/recordset/row")
    End Function

    Public Function Result(ByVal dom As XmlDocument) As String
        ' The text of the first Result element is returned. An answer without one, such as a
        ' fault, throws here instead of returning a value.
        Return dom.SelectSingleNode("//Result").InnerText
    End Function
End Module

''' <summary>Runs alone: LoadCache, ClearCache, ResetServerCache and ClearHistory replace or empty the cache every request shares.</summary>
<CollectionDefinition("Cache administration", DisableParallelization:=True)>
Public Class CacheAdministrationCollection
End Class

''' <summary>
''' Tests in this collection run with parallelization disabled, as the collection definition above
''' sets.
''' </summary>
<Collection("Cache administration")>
Public Class AdminTests
    <Fact>
    Public Sub Schema_ItemType_Property_RelationshipType_are_created_altered_and_dropped()
        Dim t As String = "C7T" & Uniq()
        ' The catalog queries below compare lower(table_name), so the lowered name is kept.
        Dim tl As String = t.ToLower()
        ' One add creates the type, a keyed string property Code, an indexed item property ref, an
        ' Allowed Permission and a RelationshipType named t & "R". The RelationshipType gets its
        ' own table, which is matched below as tl & "r".
        Dim r As XmlDocument = TestServer.Aml("<Item type='ItemType' action='add'><name>" & t & "</name><Relationships>" &
            "<Item type='Property' action='add'><name>Code</name><data_type>string</data_type><stored_length>16</stored_length><is_keyed>1</is_keyed><keyed_name_order>1</keyed_name_order></Item>" &
            "<Item type='Property' action='add'><name>ref</name><data_type>item</data_type><data_source>A1000000000000000000000000000004</data_source><is_indexed>1</is_indexed></Item>" &
            "<Item type='Allowed Permission' action='add'><related_id>A8000000000000000000000000000001</related_id><is_default>1</is_default></Item>" &
            "<Item type='RelationshipType' action='add'><name>" & t & "R</name><related_id>A1000000000000000000000000000004</related_id></Item></Relationships></Item>")
        Assert.Null(TestServer.Fault(r))
        Dim columns As String = "SELECT lower(table_name) t, column_name c, data_type d FROM INFORMATION_SCHEMA.COLUMNS WHERE lower(table_name) IN ('" & tl & "', '" & tl & "r') AND column_name IN ('code', 'ref', 'source_id', 'related_id') ORDER BY 1, 2"
        ' Four columns are expected: code and ref on the type's table, and source_id and
        ' related_id on the relationship's table.
        Assert.Equal(4, Sql("<sql>" & columns & "</sql>").Count)
        ' the relationship table refers to both ends; the keyed property is unique (with generation); ref is indexed
        Dim constraints As String = "SELECT lower(table_name) t, constraint_type k FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS WHERE lower(table_name) IN ('" & tl & "', '" & tl & "r') AND constraint_type IN ('FOREIGN KEY', 'UNIQUE') ORDER BY 1, 2"
        Dim rows As XmlNodeList = Sql("<sql>" & constraints & "</sql>")
        ' The rows are joined as table|type with commas, in table then type order. For tl "c7tx",
        ' this gives c7tx|UNIQUE,c7txr|FOREIGN KEY,c7txr|FOREIGN KEY.
        Assert.Equal(tl & "|UNIQUE," & tl & "r|FOREIGN KEY," & tl & "r|FOREIGN KEY", String.Join(",", rows.Cast(Of XmlNode).Select(Function(n) n.SelectSingleNode("t").InnerText & "|" & n.SelectSingleNode("k").InnerText)))
        ' The pattern '%(ref)%' matches an index definition whose column list is exactly ref, in
        ' the pg_indexes catalog.
        Assert.Equal(1, Sql("<sql>SELECT indexname FROM pg_indexes WHERE tablename = '" & tl & "' AND indexdef LIKE '%(ref)%'</sql>").Count)
        ' unique keyed value
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='" & t & "' action='add'><code>11</code></Item>")))
        ' A second row with the same keyed value must fault. The count that follows shows that
        ' only the first row was stored.
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='" & t & "' action='add'><code>11</code></Item>")))
        Assert.Equal(1, Sql("<sql>SELECT id FROM [" & t & "]</sql>").Count)
        ' AlterColumn (length, then type), DropColumn
        Dim where As String = """[PROPERTY].name='{0}' AND [PROPERTY].source_id=(SELECT id FROM [ITEMTYPE] WHERE name='" & t & "')"""
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Property' action='edit' where=" & String.Format(where, "code") & "><stored_length>40</stored_length></Item>")))
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Property' action='edit' where=" & String.Format(where, "code") & "><data_type>integer</data_type></Item>")))
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Property' action='delete' where=" & String.Format(where, "ref") & "/>")))
        rows = Sql("<sql>" & columns & "</sql>")
        ' After ref is dropped, three columns remain. Ordering by table and then column puts code
        ' on the type's table first, so rows(0) shows the changed type.
        Assert.Equal(3, rows.Count)
        Assert.Equal("integer", rows(0).SelectSingleNode("d").InnerText)
        ' the relationship ItemType cannot go while its RelationshipType uses it; DropTable of both with the source type
        Assert.Contains("used in RelationshipType", TestServer.Fault(TestServer.Aml("<Item type='ItemType' action='delete' where=""[ITEMTYPE].name='" & t & "R'""/>")))
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='ItemType' action='delete' where=""[ITEMTYPE].name='" & t & "'""/>")))
        ' Deleting the source type removes both tables, so the column query finds nothing.
        Assert.Equal(0, Sql("<sql>" & columns & "</sql>").Count)
    End Sub

    <Fact>
    Public Sub Property_with_a_reserved_or_invalid_name_is_refused()
        Dim r As XmlDocument = TestServer.Aml("<Item type='ItemType' action='add'><name>C7T" & Uniq() & "</name><Relationships>" &
            "<Item type='Property' action='add'><name>select</name><data_type>string</data_type></Item></Relationships></Item>")
        Assert.NotNull(TestServer.Fault(r))
    End Sub

    <Fact>
    Public Sub ApplySQL_selects_transforms_and_executes_only_for_admins()
        ' Three statements go in one request: a plain select, a transformed one written with
        ' $[ItemType], and an update that touches no row. The update's sql element comes back
        ' empty.
        Dim r As XmlDocument = TestServer.Serve("ApplySQL", "<sql>SELECT login_name FROM [USER] WHERE id='A5000000000000000000000000000001'</sql>" &
            "<sql transform='true'>SELECT name FROM $[ItemType] WHERE name='Life Cycle State'</sql><sql>UPDATE [USER] SET first_name=first_name WHERE 1=0</sql>")
        Assert.Equal("admin", r.SelectSingleNode("//Result/sql[1]/recordset/row/login_name").InnerText)
        Assert.Equal("Life Cycle State", r.SelectSingleNode("//Result/sql[2]/recordset/row/name").InnerText)
        Assert.Equal("", r.SelectSingleNode("//Result/sql[3]").InnerXml)
        Dim user As String = PlainUser()
        ' PlainUser supplies a second login, for which the privileged action is refused with this
        ' exact detail.
        Assert.Equal("Privileged [ApplySQL] not allowed for user", Detail(TestServer.Serve("ApplySQL", "<sql>SELECT 1 x</sql>", user)))
    End Sub

    <Fact>
    Public Sub ApplyUpdate_runs_once_and_is_recorded()
        Dim number As String = "C7U" & Uniq()
        ' The body carries Number, Name, Generation and an Update of type C#. The number makes the
        ' record of this run findable in APPLIED_UPDATES.
        Dim body As String = "<Item><Number>" & number & "</Number><Name>upd_" & number & "</Name><Generation>1</Generation><Update><Type>C#</Type><Body>return this;</Body><Data/></Update></Item>"
        Dim r As XmlDocument = TestServer.Serve("ApplyUpdate", body)
        Assert.Null(TestServer.Fault(r))
        Assert.Equal("upd_" & number, Sql("<sql>SELECT name FROM [APPLIED_UPDATES] WHERE up_number='" & number & "'</sql>")(0).InnerText)
        ' The same body a second time answers faultcode 10, and a body without Number answers 2.
        Assert.Equal("10", TestServer.Serve("ApplyUpdate", body).SelectSingleNode("//faultcode").InnerText)
        Assert.Equal("2", TestServer.Serve("ApplyUpdate", "<Item><Name>x</Name></Item>").SelectSingleNode("//faultcode").InnerText)
        ' The number is changed here so the repeat check does not answer first. Type VB then
        ' answers 13.
        Assert.Equal("13", TestServer.Serve("ApplyUpdate", body.Replace(number, number & "v").Replace("C#", "VB")).SelectSingleNode("//faultcode").InnerText)
        Assert.Equal("Privileged [ApplyUpdate] not allowed for user", Detail(TestServer.Serve("ApplyUpdate", body, PlainUser())))
    End Sub

    <Fact>
    Public Sub RebuildKeyedName_SetNullBooleanTo0_restore_columns()
        Dim user As String = PlainUser()
        ' The plain user's keyed_name is spoiled and logon_enabled is set to NULL, so both actions
        ' have something to restore.
        Sql("<sql>UPDATE [USER] SET keyed_name='stale', logon_enabled=NULL WHERE login_name='" & user & "'</sql>")
        Assert.Equal("ok", Result(TestServer.Serve("RebuildKeyedName", "<Item><ItemTypes>User</ItemTypes></Item>")))
        ' This action's answer is read from the document element, not from a Result element.
        Assert.Equal("Ok", TestServer.Serve("SetNullBooleanTo0", "<Item/>").DocumentElement.InnerText)
        Dim row As XmlNode = Sql("<sql>SELECT keyed_name, logon_enabled FROM [USER] WHERE login_name='" & user & "'</sql>")(0)
        ' The rebuilt keyed_name must equal the login name.
        Assert.Equal(user, row.SelectSingleNode("keyed_name").InnerText)
        Assert.Equal("0", row.SelectSingleNode("logon_enabled").InnerText)
    End Sub

    <Fact>
    Public Sub RebuildView_makes_a_new_form_for_the_view()
        Dim name As String = "C7F" & Uniq()
        ' Both ids are 32 upper-case hex characters from the Guid "N" format. common holds the
        ' created_on, created_by_id and permission_id values that both inserts share.
        Dim formId As String = Guid.NewGuid().ToString("N").ToUpper()
        Dim viewId As String = Guid.NewGuid().ToString("N").ToUpper()
        Dim common As String = "'2024-01-01T00:00:00', 'A5000000000000000000000000000001', 'A8000000000000000000000000000001'"
        Sql("<sql>INSERT INTO [FORM] (id, keyed_name, config_id, created_on, created_by_id, permission_id, name) VALUES ('" & formId & "', '" & name & "', '" & formId & "', " & common & ", '" & name & "')</sql>" &
            "<sql>INSERT INTO [VIEW] (id, keyed_name, config_id, created_on, created_by_id, permission_id, source_id, related_id, type) VALUES ('" & viewId & "', '', '" & viewId & "', " & common & ", 'A1000000000000000000000000000005', '" & formId & "', 'default')</sql>")
        Dim r As XmlDocument = TestServer.Serve("RebuildView", "<Item type='View' id='" & viewId & "'/>")
        Assert.Null(TestServer.Fault(r))
        ' Exactly one form with that name must be linked by a view from that source, and it must
        ' not be the inserted form.
        Dim forms As XmlNodeList = Sql("<sql>SELECT f.id FROM [FORM] f, [VIEW] v WHERE f.name='" & name & "' AND v.related_id=f.id AND v.source_id='A1000000000000000000000000000005'</sql>")
        Assert.Equal(1, forms.Count)
        Assert.NotEqual(formId, forms(0).InnerText)
        ' A View without an id answers faultcode 2. Rebuilding the same view id a second time
        ' answers 3.
        Assert.Equal("2", TestServer.Serve("RebuildView", "<Item type='View'/>").SelectSingleNode("//faultcode").InnerText)
        Assert.Equal("3", TestServer.Serve("RebuildView", "<Item type='View' id='" & viewId & "'/>").SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub ClearHistory_is_root_only()
        ' The admin empties HISTORY. A plain user gets faultcode 9 here, not the Privileged
        ' message that other actions give.
        Assert.Equal("ok", Result(TestServer.Serve("ClearHistory", "<Item/>")))
        Assert.Equal(0, Sql("<sql>SELECT id FROM [HISTORY]</sql>").Count)
        Assert.Equal("9", TestServer.Serve("ClearHistory", "<Item/>", PlainUser()).SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub ExportItemType_writes_the_tree_under_Logs()
        ' With save_to_files='1', each Item of the export is also written as a file in a folder
        ' under Logs beside the test binaries. The file count must equal the number of Item
        ' elements.
        Dim r As XmlDocument = TestServer.Serve("ExportItemType", "<ExportItemType><Item type='ItemType' id='A1000000000000000000000000000006' save_to_files='1'/></ExportItemType>")
        Assert.Null(TestServer.Fault(r))
        Assert.NotNull(r.SelectSingleNode("/AML/Item[@type='ItemType'][@id='A1000000000000000000000000000006']"))
        Assert.NotNull(r.SelectSingleNode("/AML/Item[@type='ItemType']/Relationships/Item[@type='Allowed Permission']/related_id/Item[@id='A8000000000000000000000000000001']"))
        Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "ItemType_Alias_A1000000000000000000000000000006")
        Assert.True(File.Exists(Path.Combine(folder, "ItemType_Alias_A1000000000000000000000000000006.xml")))
        Assert.Equal(r.SelectNodes("/AML/Item").Count, Directory.GetFiles(folder).Length)
        ' the List and the Sequence of the list and sequence properties of 'C2 Doc' (db/3-versions.sql) go with it
        r = TestServer.Serve("ExportItemType", "<ExportItemType><Item type='ItemType' id='C2000000000000000000000000000001'/></ExportItemType>")
        Assert.NotNull(r.SelectSingleNode("/AML/Item[@type='List'][@id='C2C00000000000000000000000000001']"))
        Assert.NotNull(r.SelectSingleNode("/AML/Item[@type='Sequence'][@id='C2E00000000000000000000000000001']"))
        ' a where clause in place of the id
        r = TestServer.Serve("ExportItemType", "<ExportItemType><Item type='Permission' where=""[PERMISSION].name='World Access'""/></ExportItemType>")
        Assert.Null(TestServer.Fault(r))
        Assert.Equal("A8000000000000000000000000000002", r.SelectSingleNode("/AML/Item[@type='Permission']/@id").Value)
        ' A request without the ExportItemType root answers 1, an Item without an id or where
        ' answers 2, and an unknown type answers 3.
        Assert.Equal("1", TestServer.Serve("ExportItemType", "<Item type='ItemType' id='A1000000000000000000000000000006'/>").SelectSingleNode("//faultcode").InnerText)
        Assert.Equal("2", TestServer.Serve("ExportItemType", "<ExportItemType><Item type='ItemType'/></ExportItemType>").SelectSingleNode("//faultcode").InnerText)
        Assert.Equal("3", TestServer.Serve("ExportItemType", "<ExportItemType><Item type='NoSuchType' id='1'/></ExportItemType>").SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub CheckImportedItemType_checks_the_input_only()
        ' The whole answer document is just <Empty />. A request without an Item answers faultcode
        ' 1.
        Assert.Equal("<Empty />", TestServer.Serve("CheckImportedItemType", "<CheckImportedItemType><Item type='ItemType'/></CheckImportedItemType>").OuterXml)
        Assert.Equal("1", TestServer.Serve("CheckImportedItemType", "<CheckImportedItemType/>").SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub SaveCache_LoadCache_ClearCache_ResetServerCache_CacheDiag()
        Dim saved As XmlDocument = TestServer.Serve("SaveCache", "<Item/>")
        Assert.StartsWith("Saved ", Result(saved))
        ' SaveCache stores a CONFIGURATION row with objectID 'cache'. The newest one is the copy
        ' just saved, and it is then loaded back.
        Dim id As String = Sql("<sql>SELECT TOP 1 id FROM [CONFIGURATION] WHERE objectID='cache' ORDER BY created_on DESC</sql>")(0).InnerText
        Assert.StartsWith("Loaded cache in ", Result(TestServer.Serve("LoadCache", "<Item id='" & id & "'/>")))
        ' An id with no saved cache is refused with this exact message.
        Assert.Equal("no saved cache available by id", TestServer.Fault(TestServer.Serve("LoadCache", "<Item id='C7000000000000000000000000000000'/>")))
        Assert.Equal("Ok", Result(TestServer.Serve("ClearCache", "<Item/>")))
        ' clearing marks the saved copies stale
        Assert.Equal("stale", Sql("<sql>SELECT objectID FROM [CONFIGURATION] WHERE id='" & id & "'</sql>")(0).InnerText)
        Assert.Equal("Ok", Result(TestServer.Serve("ResetServerCache", "<Item/>")))
        Dim diag As XmlDocument = TestServer.Serve("CacheDiag", "<diag name='CacheXML'/>")
        ' CacheXML returns VALUE elements with a KEY_0 attribute, and CacheDependsXML returns Item
        ' elements holding VALUE. Other names, or a request without diag, are refused with their
        ' own messages.
        Assert.NotNull(diag.SelectSingleNode("//Result/VALUE[@KEY_0]"))
        Assert.NotNull(TestServer.Serve("CacheDiag", "<diag name='CacheDependsXML'/>").SelectSingleNode("//Result/Item/VALUE"))
        Assert.Equal("unknown diag name specified", TestServer.Fault(TestServer.Serve("CacheDiag", "<diag name='x'/>")))
        Assert.Equal("no diag specified", TestServer.Fault(TestServer.Serve("CacheDiag", "<Item/>")))
    End Sub

    <Fact>
    Public Sub Cache_and_diagnostic_actions_refuse_plain_users()
        Dim user As String = PlainUser()
        ' Each of these actions must refuse the plain user with the same detail pattern.
        ' TestFunction is the control case that the plain user may run.
        For Each action As String In {"ClearCache", "ResetServerCache", "LoadCache", "SaveCache", "CacheDiag", "ServerErrorTest"}
            Assert.Equal("Privileged [" & action & "] not allowed for user", Detail(TestServer.Serve(action, "<Item/>", user)))
        Next
        Assert.Equal("ok", Result(TestServer.Serve("TestFunction", "<Item/>", user)))
    End Sub

    <Fact>
    Public Sub ServerErrorTest_LogMessage_TestFunction()
        ' SendErrorAndStop answers faultcode 999 with its own detail. divide-by-zero answers with
        ' the overflow message, and an unknown error name is echoed in the fault.
        Dim r As XmlDocument = TestServer.Serve("ServerErrorTest", "<Item><error>SendErrorAndStop</error></Item>")
        Assert.Equal("999", r.SelectSingleNode("//faultcode").InnerText)
        Assert.Equal("testing SendErrorAndStop", Detail(r))
        Assert.Equal("Arithmetic operation resulted in an overflow.", TestServer.Fault(TestServer.Serve("ServerErrorTest", "<Item><error>divide-by-zero</error></Item>")))
        Assert.Equal("Utilities: ServerErrorTest: Unknown error test: x", TestServer.Fault(TestServer.Serve("ServerErrorTest", "<Item><error>x</error></Item>")))
        ' LogMessage answers with a Result text, here "debug log not open", not with a fault.
        Assert.Equal("debug log not open", Result(TestServer.Serve("LogMessage", "<message>hello</message>")))
        Assert.Equal("ok", Result(TestServer.Serve("TestFunction", "<Item/>")))
    End Sub
End Class
