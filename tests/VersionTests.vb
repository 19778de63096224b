Imports System.Xml
Imports Xunit

''' <summary>Versions, copies, queries over versions and relations, new-item templates, ids and sequences (db/3-versions.sql).</summary>
Public Class VersionTests
    ''' <summary>
    ''' Ok asserts there is no Fault first; then the first Result Item's id attribute is returned. A
    ''' missing Item throws a NullReferenceException.
    ''' </summary>
    Private Shared Function Id(ByVal r As XmlDocument) As String
        Return Ok(r).SelectSingleNode("//Result/Item/@id").Value
    End Function

    ''' <summary>
    ''' inner is spliced into the Item as raw XML, which lets callers add property or Relationships
    ''' elements.
    ''' </summary>
    Private Shared Function AddDoc(ByVal name As String, Optional ByVal inner As String = "") As String
        Return Id(TestServer.Aml("<Item type='C2 Doc' action='add'><name>" & name & "</name>" & inner & "</Item>"))
    End Function

    ''' <summary>
    ''' Unlike Id, this does no Fault check. It returns the inner text of the first Result Item's
    ''' child with that name and throws if that child is missing.
    ''' </summary>
    Private Shared Function Prop(ByVal r As XmlDocument, ByVal name As String) As String
        Return r.SelectSingleNode("//Result/Item/" & name).InnerText
    End Function

    <Fact>
    Public Sub Version_makes_a_new_generation_and_moves_float_references()
        ' The Uniq suffix keeps item names from clashing across runs on the shared database.
        Dim s As String = Uniq()
        Dim d As String = AddDoc("d" & s)
        ' p refers to d in two ways: the ref_id item property and a C2 Doc Part relationship. Both
        ' references are later expected to follow d to its new generation.
        Dim p As String = AddDoc("p" & s, "<ref_id>" & d & "</ref_id><Relationships><Item type='C2 Doc Part' action='add'><related_id>" & d & "</related_id></Item></Relationships>")
        ' Versioning returns a new item with its own id rather than changing d in place.
        Dim v As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc' action='version' id='" & d & "'/>"))
        Dim d2 As String = v.SelectSingleNode("//Result/Item/@id").Value
        Assert.NotEqual(d, d2)
        Assert.Equal("2", Prop(v, "generation"))
        ' config_id stays the first generation's id, and that is what ties the generations
        ' together.
        Assert.Equal(d, Prop(v, "config_id"))
        ' major_rev stays A, because d was never in a released state; compare the B revision in
        ' the edit test.
        Assert.Equal("A", Prop(v, "major_rev"))
        ' all versions: both generations, the first no longer current
        Dim all As XmlDocument = Ok(TestServer.Serve("GetItemAllVersions", "<Item type='C2 Doc' id='" & d2 & "'/>"))
        ' Both generations come back: d and d2.
        Assert.Equal(2, all.SelectNodes("//Result/Item").Count)
        Assert.Equal("0", all.SelectSingleNode("//Result/Item[@id='" & d & "']/is_current").InnerText)
        ' A typeId given in place of the type name must find the same two generations.
        Assert.Equal(2, Ok(TestServer.Serve("GetItemAllVersions", "<Item typeId='C2000000000000000000000000000001' id='" & d2 & "'/>")).SelectNodes("//Result/Item").Count)
        ' Asked from the old id, GetItemLastVersion resolves to the newest generation, d2.
        Assert.Equal(d2, Id(TestServer.Serve("GetItemLastVersion", "<Item type='C2 Doc' id='" & d & "'/>")))
        ' float item property and float relationship now point at the new generation
        Dim pr As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc' action='get' id='" & p & "' select='ref_id'/>"))
        ' ref_id on p now holds d2 instead of d.
        Assert.Equal(d2, Prop(pr, "ref_id"))
        Dim rels As XmlDocument = Ok(TestServer.Serve("GetItemRelationships", "<Item id='" & p & "' relName='C2 Doc Part' select='related_id'/>"))
        ' The relationship's related item likewise moved from d to d2.
        Assert.Equal(d2, rels.SelectSingleNode("//Result/Item/related_id/Item/@id").Value)
    End Sub

    <Fact>
    Public Sub Making_a_type_versionable_starts_its_items_at_generation_1()
        Dim t As String = "V" & Uniq()
        ' The new type is added with one default Allowed Permission relationship; tid is used
        ' below to edit the type.
        Dim tid As String = Id(TestServer.Aml("<Item type='ItemType' action='add'><name>" & t & "</name><Relationships>" &
            "<Item type='Allowed Permission' action='add'><related_id>A8000000000000000000000000000001</related_id><is_default>1</is_default></Item></Relationships></Item>"))
        Dim i As String = Id(TestServer.Aml("<Item type='" & t & "' action='add'/>"))
        ' Generation is set to NULL through SQL so the item has no generation. Turning on
        ' is_versionable must then fill it with 1.
        Ok(TestServer.Serve("ApplySQL", "<sql>UPDATE [" & t & "] SET generation=NULL WHERE id='" & i & "'</sql>"))
        Ok(TestServer.Aml("<Item type='ItemType' action='edit' id='" & tid & "'><is_versionable>1</is_versionable></Item>"))
        Assert.Equal("1", Prop(Ok(TestServer.Aml("<Item type='" & t & "' action='get' id='" & i & "' select='generation'/>")), "generation"))
    End Sub

    <Fact>
    Public Sub Version_refuses_missing_items_other_types_and_users_without_update()
        Dim d As String = AddDoc("r" & Uniq())
        ' A version of an id that does not exist must fault.
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='C2 Doc' action='version' id='C2000000000000000000000000009999'/>")))
        ' An unknown type name must fault even though the id is real.
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='No Such Type' action='version' id='" & d & "'/>")))
        Dim form As String = Id(TestServer.Aml("<Item type='Form' action='add'><name>vf" & Uniq() & "</name></Item>"))
        ' Versioning a Form item must fault here.
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='Form' action='version' id='" & form & "'/>")))
        Dim user As String = PlainUser()
        ' The plain user only has World's rights, so the version request must be refused.
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='C2 Doc' action='version' id='" & d & "'/>", user)))
        ' the refused version left the item as it was
        Assert.Equal(d, Id(TestServer.Serve("GetItemLastVersion", "<Item type='C2 Doc' id='" & d & "'/>")))
    End Sub

    <Fact>
    Public Sub Editing_a_versionable_item_versions_it_and_a_released_one_gets_the_next_revision()
        Dim d As String = AddDoc("e" & Uniq())
        ' An edit on a versionable type produces a new generation carrying the edited status, not
        ' an in-place update.
        Dim e As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc' action='edit' id='" & d & "'><status>Done</status></Item>"))
        Dim d2 As String = e.SelectSingleNode("//Result/Item/@id").Value
        Assert.NotEqual(d, d2)
        Assert.Equal("Done", Prop(e, "status"))
        Assert.Equal("2", Prop(e, "generation"))
        ' an unknown id, here with an apostrophe, finds nothing to edit
        Assert.Empty(Ok(TestServer.Aml("<Item type='C2 Doc' action='edit' id=""O'Brien""><status>Done</status></Item>")).SelectNodes("//Result/Item"))
        ' released state: the new version takes the next revision of the 'Default' Revision
        Ok(TestServer.Serve("ApplySQL", "<sql>UPDATE [C2_DOC] SET current_state='C2F00000000000000000000000000001' WHERE id='" & d2 & "'</sql>"))
        Dim v As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc' action='version' id='" & d2 & "'/>"))
        ' Versioning from that state moves the revision from A to B. The generation counts on: d
        ' is 1, d2 is 2, and this version is 3.
        Assert.Equal("B", Prop(v, "major_rev"))
        Assert.Equal("3", Prop(v, "generation"))
    End Sub

    <Fact>
    Public Sub Queries_over_relations_history_and_lists()
        Dim s As String = Uniq()
        Dim d As String = AddDoc("q" & s)
        ' As in the version test, p points at d both through ref_id and through a C2 Doc Part
        ' relationship.
        Dim p As String = AddDoc("qp" & s, "<ref_id>" & d & "</ref_id><Relationships><Item type='C2 Doc Part' action='add'><related_id>" & d & "</related_id></Item></Relationships>")
        Dim wu As XmlDocument = Ok(TestServer.Serve("GetItemWhereUsed", "<Item type='C2 Doc' id='" & d & "'/>"))
        ' Where-used on d must list p, which refers to it.
        Assert.NotNull(wu.SelectSingleNode("//Result/Item[@id='" & p & "']"))
        Dim af As XmlDocument = Ok(TestServer.Serve("GetAffectedItems", "<Item type='C2 Doc' id='" & d & "'/>"))
        Assert.NotNull(af.SelectSingleNode("//Result/Item[@id='" & d & "']"))
        ' An apostrophe id returns an empty result, not a fault.
        Assert.Empty(Ok(TestServer.Serve("GetAffectedItems", "<Item type='C2 Doc' id=""O'Brien""/>")).SelectNodes("//Result/Item"))
        Dim rel As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc Part' action='getRelatedItem'><related_id>" & d & "</related_id></Item>"))
        Assert.Equal(d, rel.SelectSingleNode("//Result/Item/@id").Value)
        ' The structure browser answer nests d under p's relatedItems.
        Dim sb As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc' action='GetItemsForStructureBrowser' id='" & p & "'/>"))
        Assert.NotNull(sb.SelectSingleNode("//Result/Item[@id='" & p & "']/relatedItems/Item[@id='" & d & "']"))
        Dim h As XmlDocument = Ok(TestServer.Serve("GetHistoryItems", "<Item type='C2 Doc' id='" & d & "'/>"))
        ' Adding d recorded a History item with action add.
        Assert.NotNull(h.SelectSingleNode("//Result/Item[@type='History' and action='add']"))
        Dim lv As XmlDocument = Ok(TestServer.Serve("GetListValues", "<Item listName='C2 Status'/>"))
        ' The C2 Status list has exactly two values in the loaded data.
        Assert.Equal(2, lv.SelectNodes("//Result/Values/Value").Count)
        ' error paths: no relName, no list name or id, no id, unknown id
        Assert.NotNull(TestServer.Fault(TestServer.Serve("GetItemRelationships", "<Item id='" & p & "'/>")))
        Assert.NotNull(TestServer.Fault(TestServer.Serve("GetListValues", "<Item/>")))
        Assert.NotNull(TestServer.Fault(TestServer.Serve("GetItemWhereUsed", "<Item type='C2 Doc'/>")))
        ' History and last-version lookups on an id that does not exist must both fault.
        Assert.NotNull(TestServer.Fault(TestServer.Serve("GetHistoryItems", "<Item type='C2 Doc' id='C2000000000000000000000000009999'/>")))
        Assert.NotNull(TestServer.Fault(TestServer.Serve("GetItemLastVersion", "<Item type='C2 Doc' id='C2000000000000000000000000009999'/>")))
    End Sub

    <Fact>
    Public Sub Item_config_queries_go_through_the_xslt()
        Dim s As String = Uniq()
        Dim g As String = AddDoc("cg" & s)
        ' The chain is p → d → g, three levels linked through C2 Doc Part relationships.
        Dim d As String = AddDoc("c" & s, "<Relationships><Item type='C2 Doc Part' action='add'><related_id>" & g & "</related_id></Item></Relationships>")
        Dim p As String = AddDoc("cp" & s, "<Relationships><Item type='C2 Doc Part' action='add'><related_id>" & d & "</related_id></Item></Relationships>")
        Dim c As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc' action='getItemConfig' id='" & p & "' select='name'><Relationships><Item type='C2 Doc Part' select='related_id'/></Relationships></Item>"))
        Assert.Equal("cp" & s, c.SelectSingleNode("//Result/Item[@id='" & p & "']/name").InnerText)
        ' an item property answers as the plain get does: the id as text, keyed_name and type as attributes
        Dim rel As XmlElement = c.SelectSingleNode("//Result/Item/Relationships/Item[@type='C2 Doc Part']/related_id")
        Assert.Equal(d, rel.InnerText)
        Assert.Equal("c" & s, rel.GetAttribute("keyed_name"))
        ' repeatProp and repeatTimes follow related_id repeatedly. The three-level nesting is
        ' asserted at the end of the test.
        Dim r As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc' action='getItemRepeatConfig' id='" & p & "' select='name'><Relationships><Item type='C2 Doc Part' repeatProp='related_id' repeatTimes='3' select='related_id'/></Relationships></Item>"))
        ' a get along config paths, one select per path
        Dim cp As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc' action='get' id='" & p & "' levels='2' config_path='C2 Doc Part|C2 Doc Part/related_id' select='name|related_id'/>"))
        Assert.NotNull(cp.SelectSingleNode("//Result/Item[@id='" & p & "']/Relationships/Item[@type='C2 Doc Part']/related_id/Item[@id='" & d & "']"))
        ' three levels nest: parent, child, grandchild
        Assert.NotNull(r.SelectSingleNode("//Result/Item[@id='" & p & "']/Relationships/Item/related_id/Item[@id='" & d & "']/Relationships/Item/related_id/Item[@id='" & g & "']"))
    End Sub

    <Fact>
    Public Sub Copies_take_new_ids_and_sequence_values()
        Dim s As String = Uniq()
        Dim d As String = AddDoc("k" & s)
        Dim src As XmlDocument = Ok(TestServer.Aml("<Item type='C2 Doc' action='get' id='" & d & "' select='doc_no'/>"))
        ' CopyItem must give a new id and draw a new doc_no from the sequence, while the name is
        ' copied unchanged.
        Dim c1 As XmlDocument = Ok(TestServer.Serve("CopyItem", "<Item type='C2 Doc' id='" & d & "'/>"))
        Assert.NotEqual(d, c1.SelectSingleNode("//Result/Item/@id").Value)
        Assert.NotEqual(Prop(src, "doc_no"), Prop(c1, "doc_no"))
        Assert.Equal("k" & s, Prop(c1, "name"))
        Dim c2 As XmlDocument = Ok(TestServer.Serve("CopyItem2", "<Item type='C2 Doc' id='" & d & "'/>"))
        ' The copy's config_id equals its own id, so it starts a new configuration rather than
        ' joining the source's.
        Assert.Equal(c2.SelectSingleNode("//Result/Item/@id").Value, Prop(c2, "config_id"))
        Assert.NotEqual(d, Id(TestServer.Aml("<Item type='C2 Doc' action='copyAsNew' id='" & d & "'/>")))
        Assert.NotEqual(d, Id(TestServer.Aml("<Item type='C2 Doc' action='copy' id='" & d & "'/>")))
        Dim form As String = Id(TestServer.Aml("<Item type='Form' action='add'><name>f" & s & "</name></Item>"))
        ' CloneForm names the copy after newFormName; the next call shows that omitting it faults.
        Dim cf As XmlDocument = Ok(TestServer.Serve("CloneForm", "<Item type='Form' id='" & form & "' newFormName='g" & s & "'/>"))
        Assert.Equal("g" & s, Prop(cf, "name"))
        Assert.NotNull(TestServer.Fault(TestServer.Serve("CloneForm", "<Item type='Form' id='" & form & "'/>")))
        ' the copy of an ItemType leaves out all its Views
        Dim it As String = Id(TestServer.Aml("<Item type='ItemType' action='add'><name>kt" & s & "</name><Relationships><Item type='View' action='add'><related_id>" & form & "</related_id></Item><Item type='View' action='add'><related_id>" & form & "</related_id></Item></Relationships></Item>"))
        ' Even with do_add='0', the copied ItemType answer must contain no View items.
        Assert.Empty(Ok(TestServer.Serve("CopyItem", "<Item type='ItemType' id='" & it & "' do_add='0'/>")).SelectNodes("//Item[@type='View']"))
        ' a user without Can Add on the type may not copy it
        Assert.NotNull(TestServer.Fault(TestServer.Serve("CopyItem", "<Item type='C2 Doc' id='" & d & "'/>", PlainUser())))
    End Sub

    <Fact>
    Public Sub New_item_templates()
        ' NewItem returns an unsaved template whose action is add.
        Dim n As XmlDocument = Ok(TestServer.Serve("NewItem", "<Item type='C2 Doc'/>"))
        Assert.Equal("add", n.SelectSingleNode("//Result/Item[@type='C2 Doc']/@action").Value)
        Assert.NotNull(TestServer.Fault(TestServer.Serve("NewItem", "<Item type='No Such Type'/>")))
        Dim d As String = AddDoc("n" & Uniq())
        ' The template relationship's related_id is taken from relatedID; without relName the next
        ' call faults.
        Dim r As XmlDocument = Ok(TestServer.Serve("NewRelationship", "<Item type='C2 Doc' id='" & d & "' relName='C2 Doc Part' relatedID='" & d & "'/>"))
        Assert.Equal(d, r.SelectSingleNode("//Result/Item/Relationships/Item[@type='C2 Doc Part']/related_id").InnerText)
        Assert.NotNull(TestServer.Fault(TestServer.Serve("NewRelationship", "<Item type='C2 Doc' id='" & d & "'/>")))
        ' The inner Aml call looks up the C2 Doc ItemType id inline. The RelationshipType template
        ' then nests an ItemType flagged as a relationship.
        r = Ok(TestServer.Serve("NewRelationship", "<Item type='ItemType' id='" & TestServer.Aml("<Item type='ItemType' action='get' select='id'><name>C2 Doc</name></Item>").SelectSingleNode("//Item/@id").Value & "' relName='RelationshipType'/>"))
        Assert.Equal("1", r.SelectSingleNode("//Item[@type='RelationshipType']/relationship_id/Item[@type='ItemType']/is_relationship").InnerText)
        Dim w As XmlDocument = Ok(TestServer.Aml("<Item type='Workflow Map' action='New Workflow Map'/>"))
        ' The new Workflow Map template must contain a path linking the Start activity template to
        ' the End one.
        Dim path As XmlElement = w.SelectSingleNode("//Result/Item[@type='Workflow Map']//Item[@type='Workflow Map Path']")
        Dim start As String = w.SelectSingleNode("//Item[@type='Activity Template' and name='Start']/@id").Value
        Dim finish As String = w.SelectSingleNode("//Item[@type='Activity Template' and name='End']/@id").Value
        Assert.Matches("^[0-9A-F]{32}$", start)
        Assert.Equal(start, path.SelectSingleNode("source_id").InnerText)
        Assert.Equal(finish, path.SelectSingleNode("related_id").InnerText)
    End Sub

    <Fact>
    Public Sub Ids_and_sequences()
        Assert.Matches("^[0-9A-F]{32}$", Ok(TestServer.Serve("GenerateNewGUID", "<Item/>")).SelectSingleNode("//Result/id").InnerText)
        Dim ids As String = Ok(TestServer.Serve("GenerateNewGUIDEx", "<Item quantity='3'/>")).SelectSingleNode("//Result/ids").InnerText
        Assert.Equal(3, ids.Split(";"c).Length)
        ' GenerateNewGUIDEx faults when quantity is missing and when it is not a number.
        Assert.NotNull(TestServer.Fault(TestServer.Serve("GenerateNewGUIDEx", "<Item/>")))
        Assert.NotNull(TestServer.Fault(TestServer.Serve("GenerateNewGUIDEx", "<Item quantity='x'/>")))
        Dim a As String = Ok(TestServer.Serve("GetNextSequence", "<Item><name>C2 Doc Number</name></Item>")).SelectSingleNode("//Result").InnerText
        Dim b As String = Ok(TestServer.Serve("GetNextSequence", "<Item id='C2E00000000000000000000000000001'/>")).SelectSingleNode("//Result").InnerText
        ' The value is D- followed by at least four digits; Substring(2) strips that prefix.
        Assert.Matches("^D-\d{4,}$", a)
        ' The id lookup must draw from the same sequence as the name lookup, with nothing drawn in
        ' between. For example, D-0041 must be followed by D-0042.
        Assert.Equal(CInt(a.Substring(2)) + 1, CInt(b.Substring(2)))
        Assert.NotNull(TestServer.Fault(TestServer.Serve("GetNextSequence", "<Item><name>No Such Sequence</name></Item>")))
        ' An unknown sequence name and an Item with neither name nor id both fault.
        Assert.NotNull(TestServer.Fault(TestServer.Serve("GetNextSequence", "<Item/>")))
    End Sub
End Class
