Imports System.Linq
Imports System.Xml
Imports Xunit

''' <summary>Core item jobs through the request flow: apply AML, add, get, update, edit, merge, create, skip,
''' delete, purge, lock, unlock, relationships, permissions, keyed_name, server events, history, locked items,
''' query criteria, runAs. Types 'Core Part', 'Core Part BOM', 'Core View' come from db/3-core.sql.</summary>
Public Class CoreTests
    ''' <summary>
    ''' Password sent with every request made through Aml and Soap below. The runAs attributes give
    ''' it as admin's password.
    ''' </summary>
    Private Const Pwd As String = "607920B64FE136F9AB2389E371852AF2"
    ''' <summary>
    ''' Id expected in created_by_id and locked_by_id when the admin login acts.
    ''' </summary>
    Private Const AdminId As String = "A5000000000000000000000000000001"

    Private Shared Function U() As String
        Return Uniq()
    End Function

    ''' <summary>
    ''' Asserts the answer is a fault, showing the whole answer if it is not. It returns the fault
    ''' text for content checks.
    ''' </summary>
    Private Shared Function Bad(ByVal dom As XmlDocument) As String
        Assert.True(TestServer.Fault(dom) IsNot Nothing, dom.OuterXml)
        Return TestServer.Fault(dom)
    End Function

    ''' <summary>
    ''' TestServer.Aml with the fixed password; the login defaults to the admin login.
    ''' </summary>
    Private Shared Function Aml(ByVal items As String, Optional ByVal login As String = TestServer.Admin) As XmlDocument
        Return TestServer.Aml(items, login, Pwd)
    End Function

    ''' <summary>
    ''' Wraps the item in an element named after the action. For example, Soap("LockItem", "&lt;Item
    ''' .../&gt;") sends &lt;LockItem&gt;&lt;Item .../&gt;&lt;/LockItem&gt;.
    ''' </summary>
    Private Shared Function Soap(ByVal action As String, ByVal item As String, Optional ByVal login As String = TestServer.Admin) As XmlDocument
        Return TestServer.Serve(action, "<" & action & ">" & item & "</" & action & ">", login, Pwd)
    End Function

    ''' <summary>
    ''' Text of a property of the first Result item. It returns Nothing when the element is absent,
    ''' so callers can tell absent from empty.
    ''' </summary>
    Private Shared Function Prop(ByVal dom As XmlDocument, ByVal name As String) As String
        Dim node As XmlNode = dom.SelectSingleNode("//Result/Item/" & name)
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

    ''' <summary>A plain user (its alias identity only) made by admin through AML; returns the login.</summary>
    Private Shared Function UserId(ByVal login As String) As String
        ' Looks up the User by login_name as admin and returns its id attribute. Callers compare
        ' it with locked_by_id and created_by_id.
        Return Ok(Aml("<Item type='User' action='get' select='id'><login_name>" & login & "</login_name></Item>")).SelectSingleNode("//Result/Item/@id").Value
    End Function

    Private Shared Function AddPart(ByVal number As String, Optional ByVal login As String = TestServer.Admin, Optional ByVal extra As String = "") As String
        ' extra is placed inside the Item, for example a cost or permission_id element. The name
        ' is N followed by the number.
        Dim r As XmlDocument = Ok(Aml("<Item type='Core Part' action='add'><item_number>" & number & "</item_number><name>N" & number & "</name>" & extra & "</Item>", login))
        Return CType(r.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
    End Function

    <Fact>
    Public Sub Item_actions_add_get_lock_update_unlock_delete()
        Dim n As String = U()
        Dim add As XmlDocument = Ok(Aml("<Item type='Core Part' action='add'><item_number>" & n & "</item_number><name>N" & n & "</name></Item>"))
        Dim id As String = CType(add.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
        ' keyed_name is item_number, a space, then name: for the number 42 it is "42 N42".
        Assert.Equal(n & " N" & n, Prop(add, "keyed_name"))
        Assert.Equal(AdminId, Prop(add, "created_by_id"))
        Assert.Equal("N" & n, Prop(Ok(Aml("<Item type='Core Part' action='get' id='" & id & "'/>")), "name"))
        ' The lock answer already carries the locker's id in locked_by_id.
        Assert.Equal(AdminId, Prop(Ok(Aml("<Item type='Core Part' action='lock' id='" & id & "'/>")), "locked_by_id"))
        Ok(Aml("<Item type='Core Part' action='update' id='" & id & "'><name>M" & n & "</name></Item>"))
        ' Appending an empty string turns Nothing into "". The check therefore passes whether
        ' locked_by_id is missing or empty after unlock.
        Assert.Equal("", Prop(Ok(Aml("<Item type='Core Part' action='unlock' id='" & id & "'/>")), "locked_by_id") & "")
        Dim got As XmlDocument = Ok(Aml("<Item type='Core Part' action='get' id='" & id & "' select='name,keyed_name'/>"))
        ' keyed_name is recomputed from the updated name, M in place of N.
        Assert.Equal(n & " M" & n, Prop(got, "keyed_name"))
        Ok(Aml("<Item type='Core Part' action='delete' id='" & id & "'/>"))
        ' After delete, a get by id is a fault.
        Bad(Aml("<Item type='Core Part' action='get' id='" & id & "'/>"))
    End Sub

    <Fact>
    Public Sub Apply_AML_many_items_in_one_transaction()
        Dim n As String = U()
        ' Two Item elements in one request give two Result items.
        Dim r As XmlDocument = Ok(Aml("<Item type='Core Part' action='add'><item_number>" & n & "a</item_number></Item><Item type='Core Part' action='add'><item_number>" & n & "b</item_number></Item>"))
        Assert.Equal(2, r.SelectNodes("//Result/Item").Count)
        ' a failing item rolls back the items before it
        Bad(Aml("<Item type='Core Part' action='add'><item_number>" & n & "c</item_number></Item><Item type='Core Part' action='bogus_action'/>"))
        ' The c part, added before the failing item, was not kept, so a get for it fails.
        Bad(Aml("<Item type='Core Part' action='get'><item_number>" & n & "c</item_number></Item>"))
        ' A root element other than Item gives an Unknown tag fault.
        Assert.Contains("Unknown tag", Bad(Aml("<Thing/>")))
        ' Soap wraps the Item in ApplyAML with no AML element, and the fault text names AML.
        Assert.Contains("AML", Bad(Soap("ApplyAML", "<Item type='Core Part' action='get'/>")))
    End Sub

    <Fact>
    Public Sub Add_checks_the_given_id()
        Dim id As String = Guid.NewGuid().ToString("N").ToUpper()
        ' A given upper-case id of 32 hex digits becomes the new item's id.
        Dim r As XmlDocument = Ok(Aml("<Item type='Core Part' action='add' id='" & id & "'><item_number>" & U() & "</item_number></Item>"))
        Assert.Equal(id, r.SelectSingleNode("//Result/Item/@id").Value)
        ' The same id in lower case is refused as not a valid id.
        Assert.Contains("not a valid id", Bad(Aml("<Item type='Core Part' action='add' id='" & id.ToLower() & "'><item_number>x</item_number></Item>")))
        ' the same id again: the insert fails (the database layer rolls back and closes on a SQL error)
        Bad(Aml("<Item type='Core Part' action='add' id='" & id & "'><item_number>" & U() & "</item_number></Item>"))
    End Sub

    <Fact>
    Public Sub Soap_actions()
        Dim n As String = U()
        Dim add As XmlDocument = Ok(Soap("AddItem", "<Item type='Core Part'><item_number>" & n & "</item_number></Item>"))
        Dim id As String = CType(add.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
        Assert.Equal(n, Prop(Ok(Soap("GetItem", "<Item type='Core Part' id='" & id & "'/>")), "item_number"))
        Ok(Soap("LockItem", "<Item type='Core Part' id='" & id & "'/>"))
        Ok(Soap("UpdateItem", "<Item type='Core Part' id='" & id & "'><cost>1</cost></Item>"))
        Ok(Soap("UnlockItem", "<Item type='Core Part' id='" & id & "'/>"))
        ' EditItem changes cost from 1 to 2, which is read back through ApplyItem carrying its own
        ' get action.
        Ok(Soap("EditItem", "<Item type='Core Part' id='" & id & "'><cost>2</cost></Item>"))
        Assert.Equal("2", Prop(Ok(Soap("ApplyItem", "<Item type='Core Part' action='get' id='" & id & "' select='cost'/>")), "cost"))
        ' SkipItem changes nothing but answers with the item.
        Assert.Equal(id, Ok(Soap("SkipItem", "<Item type='Core Part' id='" & id & "'/>")).SelectSingleNode("//Result/Item/@id").Value)
        ' MergeItem on an existing id updates it, setting cost to 3.
        Ok(Soap("MergeItem", "<Item type='Core Part' id='" & id & "'><cost>3</cost></Item>"))
        Assert.Equal("3", Prop(Ok(Soap("GetItem", "<Item type='Core Part' id='" & id & "' select='cost'/>")), "cost"))
        Dim made As XmlDocument = Ok(Soap("CreateItem", "<Item type='Core Part'><item_number>" & n & "c</item_number></Item>"))
        ' A second CreateItem with the same item_number returns the first one's id instead of
        ' making a new item.
        Dim made2 As XmlDocument = Ok(Soap("CreateItem", "<Item type='Core Part'><item_number>" & n & "c</item_number></Item>"))
        Assert.Equal(made.SelectSingleNode("//Result/Item/@id").Value, made2.SelectSingleNode("//Result/Item/@id").Value)
        Ok(Soap("DeleteItem", "<Item type='Core Part' id='" & id & "'/>"))
        ' The created part is purged. The first part was deleted just before, so its get below
        ' fails.
        Ok(Soap("PurgeItem", "<Item type='Core Part' id='" & made.SelectSingleNode("//Result/Item/@id").Value & "'/>"))
        Bad(Soap("GetItem", "<Item type='Core Part' id='" & id & "'/>"))
        ' An unknown SOAP action name gives a not supported fault.
        Assert.Contains("not supported", Bad(Soap("NoSuchAction", "<Item type='Core Part'/>")))
    End Sub

    <Fact>
    Public Sub Item_actions_edit_merge_create_skip_purge_recache()
        Dim n As String = U()
        Dim id As String = AddPart(n)
        ' edit answers with the new cost.
        Assert.Equal("7", Prop(Ok(Aml("<Item type='Core Part' action='edit' id='" & id & "'><cost>7</cost></Item>")), "cost"))
        ' merge with a where clause that matches nothing adds the item.
        Dim merged As XmlDocument = Ok(Aml("<Item type='Core Part' action='merge' where=""item_number='" & n & "m'""><item_number>" & n & "m</item_number></Item>"))
        Dim mid As String = merged.SelectSingleNode("//Result/Item/@id").Value
        ' merge by id updates the item just added, setting cost to 8.
        Ok(Aml("<Item type='Core Part' action='merge' id='" & mid & "'><cost>8</cost></Item>"))
        ' recache answers with the stored cost, 8.
        Assert.Equal("8", Prop(Ok(Aml("<Item type='Core Part' action='recache' id='" & mid & "' select='cost'/>")), "cost"))
        ' create with an existing item_number returns that part's id.
        Assert.Equal(id, Ok(Aml("<Item type='Core Part' action='create'><item_number>" & n & "</item_number></Item>")).SelectSingleNode("//Result/Item/@id").Value)
        Assert.Equal(id, Ok(Aml("<Item type='Core Part' action='skip' id='" & id & "'/>")).SelectSingleNode("//Result/Item/@id").Value)
        ' An Item with no action attribute also answers with the item's id.
        Assert.Equal(id, Ok(Aml("<Item type='Core Part' id='" & id & "'/>")).SelectSingleNode("//Result/Item/@id").Value)
        ' The SOAP action name AddItem is accepted as an AML action too.
        Ok(Aml("<Item type='Core Part' action='AddItem'><item_number>" & n & "a</item_number></Item>"))
        Ok(Aml("<Item type='Core Part' action='purge' id='" & mid & "'/>"))
        Bad(Aml("<Item type='Core Part' action='get' id='" & mid & "'/>"))
        ' merge with neither id nor where fails.
        Bad(Aml("<Item type='Core Part' action='merge'><cost>1</cost></Item>"))
        Bad(Aml("<Item type='No Such Type' action='get'/>"))
    End Sub

    <Fact>
    Public Sub Relationships_children()
        Dim n As String = U()
        Dim child As String = AddPart(n & "c")
        ' The first BOM line points at an existing part by id. The second adds a new part inline
        ' as its related_id.
        Dim add As XmlDocument = Ok(Aml("<Item type='Core Part' action='add'><item_number>" & n & "</item_number><Relationships>" &
            "<Item type='Core Part BOM' action='add'><quantity>1</quantity><related_id>" & child & "</related_id></Item>" &
            "<Item type='Core Part BOM' action='add'><quantity>2</quantity><related_id><Item type='Core Part' action='add'><item_number>" & n & "d</item_number></Item></related_id></Item>" &
            "</Relationships></Item>"))
        Dim id As String = add.SelectSingleNode("//Result/Item/@id").Value
        ' The nested get returns the BOM lines ordered by quantity, so bom(0) is the quantity 1
        ' line to child.
        Dim rels As XmlDocument = Ok(Aml("<Item type='Core Part' action='get' id='" & id & "' select='item_number'><Relationships><Item type='Core Part BOM' action='get' select='quantity,related_id' orderBy='quantity'/></Relationships></Item>"))
        Dim bom As XmlNodeList = rels.SelectNodes("//Result/Item/Relationships/Item")
        Assert.Equal(2, bom.Count)
        Dim r1 As String = CType(bom(0), XmlElement).GetAttribute("id"), r2 As String = CType(bom(1), XmlElement).GetAttribute("id")
        Assert.Equal(child, bom(0).SelectSingleNode("related_id/Item/@id").Value)
        ' One edit carries several child actions. r1 goes from 1 to 5, r2 is fetched and then
        ' excluded, create adds 9, and merge finds no quantity 10 line and adds one.
        Ok(Aml("<Item type='Core Part' action='edit' id='" & id & "'><Relationships>" &
            "<Item type='Core Part BOM' action='update' id='" & r1 & "'><quantity>5</quantity></Item>" &
            "<Item type='Core Part BOM' action='get' id='" & r2 & "'/>" &
            "<Item type='Core Part BOM' action='exclude' id='" & r2 & "'/>" &
            "<Item type='Core Part BOM' action='create'><quantity>9</quantity><related_id>" & child & "</related_id></Item>" &
            "<Item type='Core Part BOM' action='merge' where=""quantity='10'""><quantity>10</quantity><related_id>" & child & "</related_id></Item>" &
            "</Relationships></Item>"))
        rels = Ok(Aml("<Item type='Core Part BOM' action='get' select='quantity' orderBy='quantity'><source_id>" & id & "</source_id></Item>"))
        ' The rows are 5, 2 (r2, kept through exclude), 9 and 10. The expected order puts 10
        ' before 2, so quantity sorts as text here.
        Assert.Equal("10,2,5,9", String.Join(",", rels.SelectNodes("//Result/Item/quantity").Cast(Of XmlNode)().Select(Function(x) x.InnerText)))
        ' skip leaves the parent untouched while its children act: r1 is deleted, r2 purged, and
        ' the quantity 9 line is edited to 11.
        Ok(Aml("<Item type='Core Part' action='skip' id='" & id & "'><Relationships>" &
            "<Item type='Core Part BOM' action='delete' id='" & r1 & "'/><Item type='Core Part BOM' action='purge' id='" & r2 & "'/>" &
            "<Item type='Core Part BOM' action='edit' where=""quantity='9'""><quantity>11</quantity></Item></Relationships></Item>"))
        rels = Ok(Aml("<Item type='Core Part BOM' action='get' select='quantity' orderBy='quantity'><source_id>" & id & "</source_id></Item>"))
        Assert.Equal("10,11", String.Join(",", rels.SelectNodes("//Result/Item/quantity").Cast(Of XmlNode)().Select(Function(x) x.InnerText)))
        ' An unknown child action fails the whole edit.
        Dim f As String = Bad(Aml("<Item type='Core Part' action='edit' id='" & id & "'><Relationships><Item type='Core Part BOM' action='bogus' id='" & r1 & "'/></Relationships></Item>"))
        Assert.NotNull(f)
        ' a part in its own BOM: deleting it deletes the relationship and the part
        Dim self As String = AddPart(n & "s")
        Ok(Aml("<Item type='Core Part' action='edit' id='" & self & "'><Relationships><Item type='Core Part BOM' action='add'><related_id>" & self & "</related_id></Item></Relationships></Item>"))
        Ok(Aml("<Item type='Core Part' action='delete' id='" & self & "'/>"))
        Bad(Aml("<Item type='Core Part' action='get' id='" & self & "'/>"))
        ' a source id with an apostrophe is looked up as a value (sort order, parent type), as any unknown source id is
        Assert.Equal("O'Brien", Prop(Ok(Aml("<Item type='Core Part BOM' action='add'><source_id>O'Brien</source_id><quantity>1</quantity></Item>")), "source_id"))
        ' The RelationshipType add fails through a check, not a database exception.
        Assert.DoesNotContain("InnovatorDatabaseException", Bad(Aml("<Item type='RelationshipType' action='add'><source_id>O'Brien</source_id><name>rt" & n & "</name></Item>")))
    End Sub

    <Fact>
    Public Sub Query_criteria()
        Dim n As String = U()
        ' Costs 30, 10 and 20 give different orders by cost and by item_number.
        Dim a As String = AddPart(n & "a", , "<cost>30</cost>")
        Dim b As String = AddPart(n & "b", , "<cost>10</cost>")
        Dim c As String = AddPart(n & "c", , "<cost>20</cost>")
        ' Part a gets a BOM line to b, read back below with levels.
        Ok(Aml("<Item type='Core Part' action='edit' id='" & a & "'><Relationships><Item type='Core Part BOM' action='add'><related_id>" & b & "</related_id></Item></Relationships></Item>"))
        ' like with % and orderBy cost DESC gives a (30), c (20), b (10).
        Dim r As XmlDocument = Ok(Aml("<Item type='Core Part' action='get' select='item_number,cost' orderBy='cost DESC'><item_number condition='like'>" & n & "%</item_number></Item>"))
        Assert.Equal(n & "a," & n & "c," & n & "b", String.Join(",", r.SelectNodes("//Result/Item/item_number").Cast(Of XmlNode)().Select(Function(x) x.InnerText)))
        ' name is outside select, so it is absent.
        Assert.Null(r.SelectSingleNode("//Result/Item/name"))
        ' Raw where clause: among this test's parts only a (30) and c (20) exceed 15. The &gt;
        ' entity is the escaped form of > inside the attribute.
        r = Ok(Aml("<Item type='Core Part' action='get' select='item_number' where=""[CORE_PART].item_number LIKE '" & n & "%' AND [CORE_PART].cost &gt; '15'"" orderBy='item_number'/>"))
        Assert.Equal(2, r.SelectNodes("//Result/Item").Count)
        ' Three parts ordered a, b, c in pages of 2: page 2 holds c alone, and pagemax is 2
        ' because 3 items need two pages.
        r = Ok(Aml("<Item type='Core Part' action='get' select='item_number' orderBy='item_number' page='2' pagesize='2'><item_number condition='like'>" & n & "%</item_number></Item>"))
        Assert.Equal(1, r.SelectNodes("//Result/Item").Count)
        Assert.Equal(n & "c", Prop(r, "item_number"))
        Assert.Equal("2", CType(r.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("pagemax"))
        ' levels='1' expands the BOM relationships together with their related part.
        r = Ok(Aml("<Item type='Core Part' action='get' id='" & a & "' levels='1'/>"))
        Assert.Equal(b, r.SelectSingleNode("//Result/Item/Relationships/Item[@type='Core Part BOM']/related_id/Item/@id").Value)
        r = Ok(Aml("<Item type='Core Part' action='get' select='item_number'><item_number condition='in'>'" & n & "a','" & n & "c'</item_number></Item>"))
        Assert.Equal(2, r.SelectNodes("//Result/Item").Count)
        ' is_null='1' clears c's cost, which the is null condition then matches.
        Ok(Aml("<Item type='Core Part' action='edit' id='" & c & "'><cost is_null='1'/></Item>"))
        r = Ok(Aml("<Item type='Core Part' action='get' select='item_number'><item_number condition='like'>" & n & "%</item_number><cost condition='is null'/></Item>"))
        Assert.Equal(n & "c", Prop(r, "item_number"))
        ' An OR element matches either item_number, giving a and b.
        r = Ok(Aml("<Item type='Core Part' action='get' select='item_number'><OR><item_number>" & n & "a</item_number><item_number>" & n & "b</item_number></OR></Item>"))
        Assert.Equal(2, r.SelectNodes("//Result/Item").Count)
        ' created_by_id(login_name) expands the creator item with only its login_name.
        r = Ok(Aml("<Item type='Core Part' action='get' select='created_by_id(login_name)' id='" & a & "'/>"))
        Assert.Equal("admin", r.SelectSingleNode("//Result/Item/created_by_id/Item/login_name").InnerText)
        ' A get that matches nothing is a fault, not an empty Result.
        Bad(Aml("<Item type='Core Part' action='get'><item_number>" & n & "zz</item_number></Item>"))
        ' unquoted values are quoted one by one; a quoted value may hold a comma or a doubled apostrophe
        Assert.Equal(2, Ok(Aml("<Item type='Core Part' action='get' select='item_number'><item_number condition='in'>" & n & "a, " & n & "c</item_number></Item>")).SelectNodes("//Result/Item").Count)
        AddPart(n & "O'Brien, J")
        ' Inside quotes, the doubled apostrophe stands for one and the comma does not split the
        ' value, so both parts match.
        Assert.Equal(2, Ok(Aml("<Item type='Core Part' action='get' select='item_number'><item_number condition='in'>'" & n & "O''Brien, J','" & n & "b'</item_number></Item>")).SelectNodes("//Result/Item").Count)
    End Sub

    <Fact>
    Public Sub Permissions_for_a_plain_user()
        Dim login As String = PlainUser()
        Dim mine As String = AddPart(U(), login)
        Dim adminPart As String = AddPart(U())
        ' Added by admin with a permission_id under which the plain user cannot get the part, as
        ' the gets below show.
        Dim hidden As String = AddPart(U(), TestServer.Admin, "<permission_id>A8000000000000000000000000000004</permission_id>")
        ' Owner Access: the creator may update and delete, World only get
        Ok(Aml("<Item type='Core Part' action='edit' id='" & mine & "'><cost>4</cost></Item>", login))
        ' Admin's part is open for a get by the plain user.
        Ok(Aml("<Item type='Core Part' action='get' id='" & adminPart & "'/>", login))
        Bad(Aml("<Item type='Core Part' action='get' id='" & hidden & "'/>", login))
        ' A list get drops the hidden part without a fault: one row for two ids.
        Dim list As XmlDocument = Ok(Aml("<Item type='Core Part' action='get' select='id'><id condition='in'>'" & mine & "','" & hidden & "'</id></Item>", login))
        Assert.Equal(1, list.SelectNodes("//Result/Item").Count)
        Bad(Aml("<Item type='Core Part' action='lock' id='" & adminPart & "'/>", login))
        Bad(Aml("<Item type='Core Part' action='edit' id='" & adminPart & "'><cost>4</cost></Item>", login))
        Bad(Aml("<Item type='Core Part' action='delete' id='" & adminPart & "'/>", login))
        ' The plain user may not add a Permission, though a runAs below does it.
        Bad(Aml("<Item type='Permission' action='add'><name>p" & U() & "</name></Item>", login))
        ' relationships take the parent's access (use_src_access)
        Bad(Aml("<Item type='Core Part' action='skip' id='" & adminPart & "'><Relationships><Item type='Core Part BOM' action='add'><quantity>1</quantity></Item></Relationships></Item>", login))
        ' The same child add under the user's own part succeeds.
        Ok(Aml("<Item type='Core Part' action='skip' id='" & mine & "'><Relationships><Item type='Core Part BOM' action='add'><quantity>1</quantity></Item></Relationships></Item>", login))
        Ok(Aml("<Item type='Core Part' action='delete' id='" & mine & "'/>", login))
        ' A login that matches no user is refused.
        Bad(Aml("<Item type='Core Part' action='get'/>", "nobody_" & U()))
    End Sub

    <Fact>
    Public Sub Lock_rules_and_locked_items()
        Dim login As String = PlainUser()
        Dim id As String = AddPart(U(), login)
        ' Update without a prior lock fails, even for the creator.
        Bad(Aml("<Item type='Core Part' action='update' id='" & id & "'><cost>1</cost></Item>", login))
        Ok(Aml("<Item type='Core Part' action='lock' id='" & id & "'/>", login))
        ' While the part is locked, one LockedItems row has it as source_id.
        Dim locked As XmlDocument = Ok(Aml("<Item type='LockedItems' action='get'><source_id>" & id & "</source_id></Item>"))
        Assert.Equal(1, locked.SelectNodes("//Result/Item").Count)
        ' locked by the user: admin may not update, lock or delete it
        Bad(Aml("<Item type='Core Part' action='edit' id='" & id & "'><cost>1</cost></Item>"))
        ' Lock and delete by admin fail as well.
        Bad(Aml("<Item type='Core Part' action='lock' id='" & id & "'/>"))
        Bad(Aml("<Item type='Core Part' action='delete' id='" & id & "'/>"))
        ' another user may not unlock it, whatever locked_by_id the request gives (so the owner's unlock below still finds it locked)
        Dim other As String = PlainUser()
        ' The request's locked_by_id claims the other user, yet the fault still says the part is
        ' locked by someone else.
        Assert.Contains("locked by", Bad(Aml("<Item type='Core Part' action='unlock' id='" & id & "' locked_by_id='" & UserId(other) & "'/>", other)))
        Ok(Aml("<Item type='Core Part' action='unlock' id='" & id & "'/>", login))
        ' After unlock, the LockedItems get finds nothing, which is a fault.
        Bad(Aml("<Item type='LockedItems' action='get'><source_id>" & id & "</source_id></Item>"))
        ' UnlockAll (admins only) clears every lock
        Ok(Aml("<Item type='Core Part' action='lock' id='" & id & "'/>", login))
        ' The plain user is refused; admin's UnlockAll succeeds.
        Bad(Soap("UnlockAll", "<Item/>", login))
        Ok(Soap("UnlockAll", "<Item/>"))
        Assert.Equal("", Prop(Ok(Aml("<Item type='Core Part' action='get' id='" & id & "' select='locked_by_id'/>")), "locked_by_id") & "")
        ' unlock_on_logout: LogOff unlocks what the user locked, unless skip_unlock='1'
        Ok(Aml("<Item type='Core Part' action='lock' id='" & id & "'/>", login))
        ' LogOff with an empty body unlocks the part.
        Ok(Soap("LogOff", "", login))
        Assert.Equal("", Prop(Ok(Aml("<Item type='Core Part' action='get' id='" & id & "' select='locked_by_id'/>")), "locked_by_id") & "")
        Ok(Aml("<Item type='Core Part' action='lock' id='" & id & "'/>", login))
        Ok(TestServer.Serve("LogOff", "<logoff skip_unlock='1'/>", login, Pwd))
        ' With skip_unlock the lock stays, still held by the user's id.
        Assert.Equal(UserId(login), Prop(Ok(Aml("<Item type='Core Part' action='get' id='" & id & "' select='locked_by_id'/>")), "locked_by_id"))
        ' a dependent item (Operation, db/5-apqp.sql) no relationship refers to is not locked
        Dim pp As String = Ok(Aml("<Item type='Process Planner' action='add'><name>p" & U() & "</name><Relationships><Item type='Process Planner Operation' action='add'>" &
            "<related_id><Item type='Operation' action='add'><name>o" & U() & "</name></Item></related_id></Item></Relationships></Item>")).SelectSingleNode("//Result/Item/@id").Value
        ' The relationship row is read for its own id and for the Operation's id.
        Dim rel As XmlElement = Ok(Aml("<Item type='Process Planner Operation' action='get' select='related_id'><source_id>" & pp & "</source_id></Item>")).SelectSingleNode("//Result/Item")
        ' Clearing related_id leaves the Operation with no relationship pointing at it.
        Ok(Aml("<Item type='Process Planner Operation' action='edit' id='" & rel.GetAttribute("id") & "'><related_id is_null='1'/></Item>"))
        Assert.Contains("is not locked by you", Detail(Aml("<Item type='Operation' action='update' id='" & rel.SelectSingleNode("related_id/Item/@id").Value & "'><name>x</name></Item>")))
        ' Locking an id that matches no row fails.
        Bad(Aml("<Item type='Core Part' action='lock' id='" & "0000000000000000000000000000DEAD" & "'/>"))
        ' An id holding an apostrophe gives a doesn't exist fault.
        Assert.Contains("doesn't exist", Bad(Aml("<Item type='Core Part' action='lock' id=""O'Brien""/>")))
        ' delete with neither id nor where fails.
        Bad(Aml("<Item type='Core Part' action='delete'/>"))
        ' UpdateItem on an id that matches nothing fails.
        Bad(Soap("UpdateItem", "<Item type='Core Part' id='0000000000000000000000000000DEAD'><cost>1</cost></Item>"))
    End Sub

    <Fact>
    Public Sub Save_history_writes_history()
        Dim id As String = AddPart(U())
        Ok(Aml("<Item type='Core Part' action='edit' id='" & id & "'><cost>1</cost></Item>"))
        ' The edit left a history_id of 32 characters on the part.
        Dim hid As String = Prop(Ok(Aml("<Item type='Core Part' action='get' id='" & id & "' select='history_id'/>")), "history_id")
        Assert.Equal(32, hid.Length)
        ' History rows carry that history_id as source_id; ordered by created_on, they include
        ' both add and update.
        Dim h As XmlDocument = Ok(Aml("<Item type='History' action='get' select='action' orderBy='created_on'><source_id>" & hid & "</source_id></Item>"))
        Dim actions As String = String.Join(",", h.SelectNodes("//Result/Item/action").Cast(Of XmlNode)().Select(Function(x) x.InnerText))
        Assert.Contains("add", actions)
        Assert.Contains("update", actions)
    End Sub

    <Fact>
    Public Sub Server_event_runs_internal_method()
        ' Adding a Core View fails with a fault that mentions polymorphic, compared in lower case.
        Dim f As String = Bad(Aml("<Item type='Core View' action='add'><name>v" & U() & "</name></Item>"))
        Assert.Contains("polymorphic", f.ToLower())
        ' A get on the type fails as well.
        Bad(Aml("<Item type='Core View' action='get'><name>v%</name></Item>"))
        ' onBeforeUpdate stops the edit after its lock; the request is rolled back, so the row stays unlocked
        Assert.Contains("polymorphic_item_onBeforeUpdate", Bad(Aml("<Item type='Core View' action='edit' id='C1F00000000000000000000000000001'><name>x</name></Item>")))
        ' The row keeps its name and has no locked_by_id.
        Dim row As XmlDocument = Ok(Aml("<Item type='Core View' action='get' id='C1F00000000000000000000000000001' select='name,locked_by_id'/>"))
        Assert.Equal("Core View One", Prop(row, "name"))
        Assert.Null(Prop(row, "locked_by_id"))
    End Sub

    <Fact>
    Public Sub RunAs_and_impersonate()
        Dim login As String = PlainUser()
        Dim uid As String = UserId(login)
        ' runAs with admin's password: the part is recorded as created by admin.
        Dim r As XmlDocument = Ok(Aml("<Item type='Core Part' action='add' runAs='admin:" & Pwd & "'><item_number>" & U() & "</item_number></Item>", login))
        Assert.Equal(AdminId, Prop(r, "created_by_id"))
        ' With impersonate='0' the calling user is recorded as the creator instead.
        r = Ok(Aml("<Item type='Core Part' action='add' runAs='admin:" & Pwd & "' impersonate='0'><item_number>" & U() & "</item_number></Item>", login))
        Assert.Equal(uid, Prop(r, "created_by_id"))
        ' run as admin may add what the user may not
        Ok(Aml("<Item type='Permission' action='add' runAs='admin:" & Pwd & "'><name>p" & U() & "</name></Item>", login))
        ' runAs on a relationship child
        Dim mine As String = AddPart(U(), login)
        ' runAs on the child only: the BOM line is recorded as created by admin.
        r = Ok(Aml("<Item type='Core Part' action='edit' id='" & mine & "'><Relationships><Item type='Core Part BOM' action='add' runAs='admin:" & Pwd & "'><quantity>1</quantity></Item></Relationships></Item>", login))
        Assert.Equal(AdminId, Prop(Ok(Aml("<Item type='Core Part BOM' action='get' select='created_by_id'><source_id>" & mine & "</source_id></Item>")), "created_by_id"))
        ' A wrong password or an unknown login in runAs fails, whether on a child or on a top
        ' item.
        Bad(Aml("<Item type='Core Part' action='edit' id='" & mine & "'><Relationships><Item type='Core Part BOM' action='add' runAs='admin:wrong'/></Relationships></Item>", login))
        Bad(Aml("<Item type='Core Part' action='add' runAs='admin:wrong'><item_number>" & U() & "</item_number></Item>", login))
        Bad(Aml("<Item type='Core Part' action='add' runAs='nobody_" & U() & ":x'><item_number>" & U() & "</item_number></Item>", login))
    End Sub
    <Fact>
    Public Sub Get_exports_to_a_file_that_create_reads()
        Dim file As String = "ex_" & Uniq()
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Identity' action='get' select='name' export='1' file='" & file & "'><name>World</name></Item>")))
        Assert.True(System.IO.File.Exists(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "export", file & ".xml")))
        ' create with the same file attribute answers with the Identity id this test expects,
        ' rather than adding a new item.
        Dim created As XmlDocument = TestServer.Aml("<Item type='Identity' action='create' file='" & file & "'/>")
        Assert.Equal("A4000000000000000000000000000003", created.SelectSingleNode("//Result/Item/@id").Value)
    End Sub

End Class
