Imports System.Xml
Imports Xunit

''' <summary>Client UI metadata on the Form/View/Grid/TOC rows of db/4-admin.sql and types the tests make.</summary>
Public Class ClientUITests
    ''' <summary>
    ''' Id of the ItemType that GetItemTypeByFormID returns for UserForm. It is also the related_id
    ''' of each RelationshipType that NewTypeWithTabs creates.
    ''' </summary>
    Private Const UserType As String = "A1000000000000000000000000000004"
    ''' <summary>
    ''' Relationship type id passed as relTypeID or as the relationshiptype attribute when the tests
    ''' build the Alias tables and grids of AdminUser.
    ''' </summary>
    Private Const AliasRel As String = "A2000000000000000000000000000003"
    ''' <summary>
    ''' Id of the User whose Alias relationships feed the relationship table and grid tests. Its
    ''' Alias grid lists the identity named Innovator Admin.
    ''' </summary>
    Private Const AdminUser As String = "A5000000000000000000000000000001"
    ''' <summary>
    ''' Form id that GetFormForDisplay answers with for the name C7 User Form, and that
    ''' GetItemTypeByFormID maps to UserType.
    ''' </summary>
    Private Const UserForm As String = "C7500000000000000000000000000001"
    ''' <summary>
    ''' Ready SQL value list for the created_on, created_by_id and permission_id columns. It is
    ''' spliced into the ITEM_ACTION insert right after its first four values.
    ''' </summary>
    Private Const Common As String = "'2024-01-01T00:00:00', 'A5000000000000000000000000000001', 'A8000000000000000000000000000001'"

    ''' <summary>
    ''' Returns the faultcode text of an answer. If the answer has no Fault, SelectSingleNode
    ''' returns Nothing and InnerText throws a NullReferenceException, so this is only called on
    ''' requests expected to fail.
    ''' </summary>
    Private Shared Function Code(ByVal dom As XmlDocument) As String
        Return dom.SelectSingleNode("//Fault/faultcode").InnerText
    End Function

    ''' <summary>
    ''' Returns 32 hex digits with no dashes (Guid format N), upper-cased. It gives each row
    ''' inserted by SQL below its own id.
    ''' </summary>
    Private Shared Function NewId() As String
        Return Guid.NewGuid().ToString("N").ToUpper()
    End Function

    ''' <summary>A classified ItemType with a parameter property and three relationship types R1..R3; returns its id.</summary>
    Private Shared Function NewTypeWithTabs(ByVal name As String) As String
        ' Builds three RelationshipType adds named after the type plus R1, R2 and R3, each related
        ' to UserType. For the name C7Bx the tabs are C7BxR1, C7BxR2 and C7BxR3.
        Dim rels As String = ""
        For i As Integer = 1 To 3
            rels &= "<Item type='RelationshipType' action='add'><name>" & name & "R" & i & "</name><related_id>" & UserType & "</related_id></Item>"
        Next
        Dim r As XmlDocument = TestServer.Aml("<Item type='ItemType' action='add'><name>" & name & "</name><class_structure><![CDATA[<class id='x'><class id='Big'/></class>]]></class_structure><Relationships>" &
            "<Item type='Property' action='add'><name>size</name><label>Size</label><data_type>string</data_type><stored_length>8</stored_length><class_path>/*/Big</class_path></Item>" & rels & "</Relationships></Item>")
        ' A fault answer has no Result id to read, so the fault is checked first.
        Assert.Null(TestServer.Fault(r))
        Return r.SelectSingleNode("//Result/Item/@id").Value
    End Function

    <Fact>
    Public Sub GetItemTypeForClient_returns_the_type_and_hides_actions_the_user_cannot_get()
        Dim name As String = "C7C" & Uniq()
        ' Minimal ItemType add. The server fills in the rest, such as the keyed_name Property
        ' checked below.
        Dim r As XmlDocument = TestServer.Aml("<Item type='ItemType' action='add'><name>" & name & "</name></Item>")
        Dim typeId As String = r.SelectSingleNode("//Result/Item/@id").Value
        Dim actionId As String = NewId()
        ' The Action row and the Item Action row linking typeId to it are written straight to the
        ' tables. The Action carries a different permission_id than Common gives the link, and the
        ' assertions below show the plain user gets the link but not the Action.
        AdminTestHelpers.Sql("<sql>INSERT INTO [ACTION] (id, keyed_name, config_id, created_on, created_by_id, permission_id, name) VALUES ('" & actionId & "', 'a', '" & actionId & "', '2024-01-01T00:00:00', 'A5000000000000000000000000000001', 'A8000000000000000000000000000004', 'C7 action')</sql>" &
            "<sql>INSERT INTO [ITEM_ACTION] (id, keyed_name, config_id, created_on, created_by_id, permission_id, source_id, related_id) VALUES ('" & NewId() & "', '', '" & NewId() & "', " & Common & ", '" & typeId & "', '" & actionId & "')</sql>")
        Dim user As String = PlainUser()
        ' Asked by name as a plain user.
        r = TestServer.Serve("GetItemTypeForClient", "<Item type='ItemType'><name>" & name & "</name></Item>", user)
        Assert.Null(TestServer.Fault(r))
        Assert.NotNull(r.SelectSingleNode("//Result/Item[@id='" & typeId & "']/Relationships/Item[@type='Property'][name='keyed_name']"))
        ' For that user, related_id holds only the Action id as text, not an expanded Action item.
        Assert.Equal(actionId, r.SelectSingleNode("//Item[@type='Item Action']/related_id").InnerXml)
        ' Asked by id with the default login, related_id comes back expanded into the Action item
        ' with its name.
        r = TestServer.Serve("GetItemTypeForClient", "<Item type='ItemType'><id>" & typeId & "</id></Item>")
        Assert.Equal("C7 action", r.SelectSingleNode("//Item[@type='Item Action']/related_id/Item[@type='Action']/name").InnerText)
        ' Fault codes by cause: 1 for an Item whose type is not ItemType, 2 when neither name nor
        ' id is given, 3 when no type matches the given name.
        Assert.Equal("1", Code(TestServer.Serve("GetItemTypeForClient", "<Item type='Form'/>")))
        Assert.Equal("2", Code(TestServer.Serve("GetItemTypeForClient", "<Item type='ItemType'/>")))
        Assert.Equal("3", Code(TestServer.Serve("GetItemTypeForClient", "<Item type='ItemType'><name>no such type</name></Item>")))
    End Sub

    <Fact>
    Public Sub GetFormForDisplay_and_GetItemTypeByFormID()
        ' Form by name as a plain user. The answer nests Body items and then Field items, and the
        ' login_name Field carries the label Login.
        Dim r As XmlDocument = TestServer.Serve("GetFormForDisplay", "<Item type='Form'><name>C7 User Form</name></Item>", PlainUser())
        Assert.Equal("Login", r.SelectSingleNode("//Result/Item[@id='" & UserForm & "']/Relationships/Item[@type='Body']/Relationships/Item[@type='Field'][name='login_name']/label").InnerText)
        ' The same form by id.
        r = TestServer.Serve("GetFormForDisplay", "<Item type='Form'><id>" & UserForm & "</id></Item>")
        Assert.Equal("C7 User Form", r.SelectSingleNode("//Result/Item/name").InnerText)
        ' An unknown name gives a fault string that names it, not only a code.
        Assert.Equal("Form nope was not found", TestServer.Fault(TestServer.Serve("GetFormForDisplay", "<Item type='Form'><name>nope</name></Item>")))
        ' As with GetItemTypeForClient: code 2 without name or id, code 1 for a non-Form item.
        Assert.Equal("2", Code(TestServer.Serve("GetFormForDisplay", "<Item type='Form'/>")))
        Assert.Equal("1", Code(TestServer.Serve("GetFormForDisplay", "<Item type='View'/>")))
        ' The form id is read from the id attribute, not an id element. The answer is the ItemType
        ' the form belongs to.
        r = TestServer.Serve("GetItemTypeByFormID", "<Item type='Form' id='" & UserForm & "'/>")
        Assert.Equal(UserType, r.SelectSingleNode("//Result/Item[@type='ItemType']/@id").Value)
        Assert.Equal("2", Code(TestServer.Serve("GetItemTypeByFormID", "<Item type='Form'/>")))
        ' A well-formed id that matches no form gives code 3.
        Assert.Equal("3", Code(TestServer.Serve("GetItemTypeByFormID", "<Item type='Form' id='C7000000000000000000000000000000'/>")))
    End Sub

    <Fact>
    Public Sub Tabbar_and_parameters_grid_of_a_classified_type()
        Dim name As String = "C7B" & Uniq()
        Dim typeId As String = NewTypeWithTabs(name)
        Dim rel As New Dictionary(Of String, String)
        ' The add answer only gives the type id. So the relationship type ids are read from the
        ' table by source_id and keyed by their names, for the HIDE_IN and EXCLUSION rows below.
        For Each row As XmlNode In AdminTestHelpers.Sql("<sql>SELECT id, name FROM [RELATIONSHIPTYPE] WHERE source_id='" & typeId & "'</sql>")
            rel(row.SelectSingleNode("name").InnerText) = row.SelectSingleNode("id").InnerText
        Next
        ' R2 is hidden in the tab view; R1 and R3 exclude each other
        AdminTestHelpers.Sql("<sql>INSERT INTO [HIDE_IN] (id, source_id, hide_in) VALUES ('" & NewId() & "', '" & rel(name & "R2") & "', 'tab view')</sql>" &
            "<sql>INSERT INTO [EXCLUSION] (id, source_id, related_id) VALUES ('" & NewId() & "', '" & rel(name & "R1") & "', '" & rel(name & "R3") & "')</sql>")
        ' The item id only has to be present; a fresh NewId that matches no row is enough for the
        ' tabbar.
        Dim r As XmlDocument = TestServer.Serve("GenerateRelationshipsTabbar", "<Item type='" & name & "' id='" & NewId() & "'/>", PlainUser())
        Dim tabs As XmlNodeList = r.SelectNodes("//Result/tabbar/tab")
        ' Parameters comes first, then R1 and R3. R2 is missing because of its tab view HIDE_IN
        ' row.
        Assert.Equal("Parameters," & name & "R1," & name & "R3", String.Join(",", tabs.Cast(Of XmlElement).Select(Function(t) t.GetAttribute("label"))))
        ' The EXCLUSION row points one way only, from R1 to R3, yet both tabs list the other as
        ' excluded. The tabbar reports the pair in both directions.
        Assert.Equal(rel(name & "R3"), r.SelectSingleNode("//tab[@label='" & name & "R1']/exclusions/exclude_tab/@id").Value)
        Assert.Equal(rel(name & "R1"), r.SelectSingleNode("//tab[@label='" & name & "R3']/exclusions/exclude_tab/@id").Value)
        ' Code 2 when the id attribute is missing; code 3 for an unknown type.
        Assert.Equal("2", Code(TestServer.Serve("GenerateRelationshipsTabbar", "<Item type='" & name & "'/>")))
        Assert.Equal("3", Code(TestServer.Serve("GenerateRelationshipsTabbar", "<Item type='no such type' id='1'/>")))
        ' the parameters grid lists the properties of the item's class
        r = TestServer.Serve("GenerateParametersGrid", "<Item type='" & name & "'><classification>/*/Big</classification></Item>")
        Assert.Equal("Size", r.SelectSingleNode("//Result/table/tr[@action=""'size'""]/td[1]").InnerText)
        ' A classification naming only the root matches no class_path, so the grid has no rows and
        ' no fault.
        r = TestServer.Serve("GenerateParametersGrid", "<Item type='" & name & "'><classification>/" & name & "</classification></Item>")
        Assert.Null(r.SelectSingleNode("//tr"))
        ' A path missing the slash after the asterisk is rejected with code 4, rather than simply
        ' matching nothing.
        Assert.Equal("4", Code(TestServer.Serve("GenerateParametersGrid", "<Item type='" & name & "'><classification>/*Big</classification></Item>")))
        Assert.Equal("3", Code(TestServer.Serve("GenerateParametersGrid", "<Item type='no such type'/>")))
    End Sub

    <Fact>
    Public Sub Relationship_grids_and_tables_of_the_admin_aliases()
        Dim user As String = PlainUser()
        ' The Alias relationships of AdminUser, built into a table for a plain user. Its header
        ' row holds an Is Alias column.
        Dim r As XmlDocument = TestServer.Serve("GenerateRelationshipsTable", "<Item type='User' id='" & AdminUser & "' relationshiptype='" & AliasRel & "'/>", user)
        Assert.NotNull(r.SelectSingleNode("//Result/table/thead/th[.='Is Alias']"))
        ' Code 2 without relationshiptype; code 3 for an unknown one.
        Assert.Equal("2", Code(TestServer.Serve("GenerateRelationshipsTable", "<Item type='User' id='" & AdminUser & "'/>")))
        Assert.Equal("3", Code(TestServer.Serve("GenerateRelationshipsTable", "<Item type='User' id='" & AdminUser & "' relationshiptype='C7000000000000000000000000000000'/>")))
        ' One request shape serves both PopulateRelationshipsGrid and PopulateRelationshipsTable:
        ' the item id, its type name and the relationship type id.
        Dim table As String = "<table><itemID>" & AdminUser & "</itemID><type>User</type><relTypeID>" & AliasRel & "</relTypeID></table>"
        r = TestServer.Serve("PopulateRelationshipsGrid", table)
        ' The grid answers with AML: each Alias row with its related Identity expanded.
        Assert.Equal("Innovator Admin", r.SelectSingleNode("//Result/Item[@type='Alias']/related_id/Item[@type='Identity']/name").InnerText)
        ' The table answers with HTML as text inside Result, hence the substring check on
        ' InnerText.
        Assert.Contains("<td>Innovator Admin</td>", TestServer.Serve("PopulateRelationshipsTable", table).SelectSingleNode("//Result").InnerText)
        ' a related item's list value with an apostrophe
        Dim doc As String = Ok(TestServer.Aml("<Item type='C2 Doc' action='add'><name>c7" & Uniq() & "</name><Relationships><Item type='C2 Doc Part' action='add'><related_id>" &
            "<Item type='C2 Doc' action='add'><name>c7" & Uniq() & "</name><status>it's</status></Item></related_id></Item></Relationships></Item>")).SelectSingleNode("//Result/Item/@id").Value
        ' The doc has one C2 Doc Part relationship whose related, newly added C2 Doc has the
        ' status it's. Its table shows how a list value with an apostrophe is escaped.
        Dim docTable As String = "<table><itemID>" & doc & "</itemID><type>C2 Doc</type><relTypeID>C2100000000000000000000000000001</relTypeID></table>"
        ' The apostrophe comes out as the numeric entity &#39; inside the cell.
        Assert.Contains("<td>it&#39;s</td>", Ok(TestServer.Serve("PopulateRelationshipsTable", docTable)).SelectSingleNode("//Result").InnerText)
        ' PopulateRelationshipsTables takes no relTypeID and answers with all of the item's tables
        ' under one tables element.
        Assert.Contains("<td>Innovator Admin</td>", TestServer.Serve("PopulateRelationshipsTables", "<table><itemID>" & AdminUser & "</itemID><type>User</type></table>").SelectSingleNode("//Result/tables").InnerText)
        ' Code 1 when itemID is missing; code 2 when the relationship type id matches nothing.
        Assert.Equal("1", Code(TestServer.Serve("PopulateRelationshipsGrid", "<table><type>User</type></table>")))
        Assert.Equal("2", Code(TestServer.Serve("PopulateRelationshipsGrid", table.Replace(AliasRel, "C7000000000000000000000000000000"))))
        Assert.Equal("1", Code(TestServer.Serve("PopulateRelationshipsTable", "<table><type>User</type></table>")))
        ' An unknown type is also code 1 for the plural form.
        Assert.Equal("1", Code(TestServer.Serve("PopulateRelationshipsTables", "<table><type>no such type</type></table>")))
    End Sub

    <Fact>
    Public Sub GetMainTreeItems_follows_TOC_access()
        ' Default login: the Administration category holds User, with its icon path, and Identity.
        Dim r As XmlDocument = TestServer.Serve("GetMainTreeItems", "<Item/>")
        Assert.NotNull(r.SelectSingleNode("//MainTree/Category[@name='Administration']/Item[@name='User'][@open_icon='icons/def_itemtype.gif']"))
        Assert.NotNull(r.SelectSingleNode("//MainTree/Category[@name='Administration']/Item[@name='Identity']"))
        ' A plain user loses the User entry but keeps Identity, so entries are filtered one by one
        ' by TOC access.
        r = TestServer.Serve("GetMainTreeItems", "<Item/>", PlainUser())
        Assert.Null(r.SelectSingleNode("//Item[@name='User']"))
        Assert.NotNull(r.SelectSingleNode("//MainTree/Category[@name='Administration']/Item[@name='Identity']"))
    End Sub

    <Fact>
    Public Sub GetConfigurableGridMetadata_describes_the_grid()
        ' The grid item and its Grid Column relationships come back under a grid element, with an
        ' xslt element beside them in Result.
        Dim r As XmlDocument = TestServer.Serve("GetConfigurableGridMetadata", "<Item type='Grid' id='C7500000000000000000000000000005'/>")
        Assert.Null(TestServer.Fault(r))
        Assert.Equal("C7 Users", r.SelectSingleNode("//grid/Item[@type='Grid']/name").InnerText)
        Assert.Equal("login_name", r.SelectSingleNode("//grid/Item/Relationships/Item[@type='Grid Column']/property").InnerText)
        Assert.NotNull(r.SelectSingleNode("//Result/xslt"))
        ' A missing id and an unknown id both give code 1.
        Assert.Equal("1", Code(TestServer.Serve("GetConfigurableGridMetadata", "<Item type='Grid'/>")))
        Assert.Equal("1", Code(TestServer.Serve("GetConfigurableGridMetadata", "<Item type='Grid' id='C7000000000000000000000000000000'/>")))
    End Sub

    <Fact>
    Public Sub A_grid_can_be_locked_edited_and_deleted()
        ' Lock, update while locked, unlock, then edit with no explicit lock, then delete. Each
        ' step must answer without a fault.
        Dim id As String = Ok(TestServer.Aml("<Item type='Grid' action='add'><name>C7G" & Uniq() & "</name></Item>")).SelectSingleNode("//Result/Item/@id").Value
        Ok(TestServer.Aml("<Item type='Grid' action='lock' id='" & id & "'/>"))
        Ok(TestServer.Aml("<Item type='Grid' action='update' id='" & id & "'><merge_path>m</merge_path></Item>"))
        Ok(TestServer.Aml("<Item type='Grid' action='unlock' id='" & id & "'/>"))
        Ok(TestServer.Aml("<Item type='Grid' action='edit' id='" & id & "'><query>q</query></Item>"))
        Ok(TestServer.Aml("<Item type='Grid' action='delete' id='" & id & "'/>"))
    End Sub
End Class
