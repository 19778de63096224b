Imports System.Xml
Imports Xunit

' APQPBaselineInternal: an Internal Method row run by ApplyMethod (action='APQPBaselineInternal'), on the types of
' db/5-apqp.sql: Process Planner -> Operation -> Characteristic, and Part (Family) with their Characteristics.
Public Class APQPTests
    ''' <summary>
    ''' Add sends the AML and returns the id attribute of the first Result/Item in the answer. If
    ''' the answer has no such Item, reading Value on Nothing throws, so a failed add stops the test
    ''' at once.
    ''' </summary>
    Private Shared Function Add(ByVal aml As String) As String
        Return Ok(TestServer.Aml(aml)).SelectSingleNode("//Result/Item/@id").Value
    End Function

    ''' <summary>
    ''' The body is wrapped in an ApplyMethod request for the Method action APQPBaselineInternal.
    ''' The raw answer is returned unchecked, so tests that expect a fault can read faultcode from
    ''' it directly.
    ''' </summary>
    Private Shared Function Run(ByVal body As String) As XmlDocument
        Return TestServer.Serve("ApplyMethod", "<Item type='Method' action='APQPBaselineInternal'><body>" & body & "</body></Item>")
    End Function

    ''' <summary>
    ''' Only prop is selected, and the text of Result/Item/prop is returned. When the answer holds
    ''' no such element, the result is Nothing rather than an empty string.
    ''' </summary>
    Private Shared Function Val(ByVal type As String, ByVal id As String, ByVal prop As String) As String
        Dim n As XmlNode = Ok(TestServer.Aml("<Item type='" & type & "' action='get' id='" & id & "' select='" & prop & "'/>")).SelectSingleNode("//Result/Item/" & prop)
        Return If(n Is Nothing, Nothing, n.InnerText)
    End Function

    ' the related ids of the relationships of a type from a source
    Private Shared Function Rel(ByVal type As String, ByVal source As String) As String()
        ' source_id is the only criterion, so every relationship of that type from the source is
        ' returned, in the order the server answers. Callers that take element (0) therefore
        ' assume there is exactly one.
        Dim r As XmlDocument = TestServer.Aml("<Item type='" & type & "' action='get' select='related_id'><source_id>" & source & "</source_id></Item>")
        Dim ids As New List(Of String)
        For Each n As XmlElement In r.SelectNodes("//Result/Item/related_id")
            ' related_id may come back expanded as an Item, whose id attribute is used, or as
            ' plain text, which is used as it is.
            ids.Add(If(n.SelectSingleNode("Item/@id") Is Nothing, n.InnerText, n.SelectSingleNode("Item/@id").Value))
        Next
        Return ids.ToArray()
    End Function

    ' A Process Planner with one Operation holding one Characteristic (characteristic_id k), the dependent items added
    ' through their relationships; returns {planner, operation, characteristic}
    Private Shared Function Planner(ByVal k As String) As String()
        ' One add builds the whole chain: each related_id holds a nested add, so the planner,
        ' operation and characteristic are created in one request. For k "ab", the names are pab,
        ' oab and cab, and characteristic_id is ab.
        Dim pp As String = Add("<Item type='Process Planner' action='add'><name>p" & k & "</name><Relationships><Item type='Process Planner Operation' action='add'><related_id>" &
            "<Item type='Operation' action='add'><name>o" & k & "</name><Relationships><Item type='Operation Characteristic' action='add'><related_id>" &
            "<Item type='Characteristic' action='add'><name>c" & k & "</name><characteristic_id>" & k & "</characteristic_id></Item></related_id></Item></Relationships></Item></related_id></Item></Relationships></Item>")
        ' Add returns only the planner's id, so the operation and the characteristic are found
        ' through their relationships.
        Dim op As String = Rel("Process Planner Operation", pp)(0)
        Dim ch As String = Rel("Operation Characteristic", op)(0)
        Return New String() {pp, op, ch}
    End Function

    <Fact>
    Public Sub Version_copies_the_dependent_items_and_repoints_the_links()
        Dim k As String = Uniq()
        Dim p() As String = Planner(k)
        ' p(2) is a 32-character id, so Part links the existing characteristic instead of adding a
        ' new one. This gives the versioning something to repoint.
        Dim pt As String = Part(k, p(2))
        Dim r As XmlDocument = Run("<Item type='Process Planner' id='" & p(0) & "' mode='version'/>")
        Ok(r)
        Assert.Equal("ok", r.SelectSingleNode("//Result/Item").InnerText)
        ' After versioning, the planner's relationship leads to a new operation of generation 2.
        ' The old operation is no longer current.
        Dim newOp As String = Rel("Process Planner Operation", p(0))(0)
        Assert.NotEqual(p(1), newOp)
        Assert.Equal("2", Val("Operation", newOp, "generation"))
        Assert.Equal("0", Val("Operation", p(1), "is_current"))
        Dim newCh As String = Rel("Operation Characteristic", newOp)(0)
        Assert.NotEqual(p(2), newCh)
        Assert.Equal("0", Val("Characteristic", p(2), "is_current"))
        ' The part's link, which was made to the old characteristic, must now point at its new
        ' copy.
        Assert.Equal(newCh, Rel("Part Characteristic", pt)(0))
        ' a DFMEA (no relationship views here) is taken as it is
        Dim d As String = Add("<Item type='DFMEA' action='add'><name>d" & k & "</name></Item>")
        Assert.Equal("ok", Ok(Run("<Item type='DFMEA' id='" & d & "' mode='version'/>")).SelectSingleNode("//Result/Item").InnerText)
    End Sub

    ''' <summary>
    ''' The result is the tail of an Item opening tag: it closes the mode attribute and the tag,
    ''' then adds the copy_clone_attrs child, and the caller appends &lt;/Item&gt;.
    ''' Attrs("copy","X","1","") gives mode='copy'&gt;&lt;copy_clone_attrs to_type_name='Part'
    ''' to_id='X' do_copy_chars='1' old_part_or_part_family=''/&gt;.
    ''' </summary>
    Private Shared Function Attrs(ByVal mode As String, ByVal toId As String, ByVal copyChars As String, ByVal oldPart As String, Optional ByVal toType As String = "Part") As String
        Return "mode='" & mode & "'><copy_clone_attrs to_type_name='" & toType & "' to_id='" & toId & "' do_copy_chars='" & copyChars & "' old_part_or_part_family='" & oldPart & "'/>"
    End Function

    ' a Part with Characteristics (characteristic_id, target) added through Part Characteristic; returns the part id
    Private Shared Function Part(ByVal k As String, ParamArray chars() As String) As String
        Dim rels As String = ""
        For Each c As String In chars
            ' A 32-character argument is taken as the id of an existing Characteristic. Any other
            ' argument becomes a new Characteristic with that characteristic_id. Every link gets
            ' target 5, and with no arguments the Relationships element is empty.
            rels &= "<Item type='Part Characteristic' action='add'><target>5</target><related_id>" & If(c.Length = 32, c, "<Item type='Characteristic' action='add'><characteristic_id>" & c & "</characteristic_id></Item>") & "</related_id></Item>"
        Next
        Return Add("<Item type='Part' action='add'><name>t" & k & "</name><Relationships>" & rels & "</Relationships></Item>")
    End Function

    <Fact>
    Public Sub Copy_copies_the_operations_and_keeps_the_characteristics()
        Dim k As String = Uniq()
        Dim p() As String = Planner(k)
        Ok(Run("<Item type='Process Planner' id='" & p(0) & "' " & Attrs("copy", Part(k), "1", "") & "</Item>"))
        Dim newOp As String = Rel("Process Planner Operation", p(0))(0)
        Assert.NotEqual(p(1), newOp)
        ' A copy gets its own config_id, equal to its new id, while the source operation stays
        ' current. The characteristic is shared, not duplicated.
        Assert.Equal(newOp, Val("Operation", newOp, "config_id"))
        Assert.Equal("1", Val("Operation", p(1), "is_current"))
        Assert.Equal(p(2), Rel("Operation Characteristic", newOp)(0))
    End Sub

    <Fact>
    Public Sub Clone_links_the_characteristics_of_the_target_part_family()
        Dim k As String = Uniq()
        Dim p() As String = Planner(k)
        ' The target part gets two new characteristics, "x"&k and k. The one with
        ' characteristic_id k matches the planner's characteristic by that value, and the clone
        ' must link it instead of p(2).
        Dim target As String = Part(k, "x" & k, k)
        Dim mine As String = Rel("Part Characteristic", target).First(Function(c) Val("Characteristic", c, "characteristic_id") = k)
        Dim family As String = Add("<Item type='Part Family' action='add'><name>f" & k & "</name><Relationships><Item type='Part Family Part' action='add'><related_id>" & target & "</related_id></Item></Relationships></Item>")
        Ok(Run("<Item type='Process Planner' id='" & p(0) & "' " & Attrs("clone", family, "0", "", "Part Family") & "</Item>"))
        Dim newOp As String = Rel("Process Planner Operation", p(0))(0)
        Assert.NotEqual(p(1), newOp)
        Assert.Equal(mine, Rel("Operation Characteristic", newOp)(0))
    End Sub

    <Fact>
    Public Sub Clone_with_characteristics_copies_them_to_the_target_part()
        Dim k As String = Uniq()
        Dim p() As String = Planner(k)
        ' The old part links the planner's characteristic and a second one, "y"&k. own is that
        ' second one.
        Dim old As String = Part(k, p(2), "y" & k)
        Dim own As String = Rel("Part Characteristic", old).First(Function(c) c <> p(2))
        Dim target As String = Part("n" & k)
        Ok(Run("<Item type='Process Planner' id='" & p(0) & "' " & Attrs("clone", target, "1", old) & "</Item>"))
        Dim newCh As String = Rel("Operation Characteristic", Rel("Process Planner Operation", p(0))(0))(0)
        Assert.NotEqual(p(2), newCh)
        Dim copied() As String = Rel("Part Characteristic", target)
        ' With do_copy_chars 1, the target gets copies of both of the old part's characteristics.
        ' The copy of the planner's one is linked to the new operation, and the other is a new
        ' item with the same characteristic_id.
        Assert.Equal(2, copied.Length)
        Assert.Contains(newCh, copied)
        Dim other As String = copied.First(Function(c) c <> newCh)
        Assert.NotEqual(own, other)
        Assert.Equal("y" & k, Val("Characteristic", other, "characteristic_id"))
        ' The copied links carry no target, so the value 5 set on the old part's links does not
        ' come along.
        Assert.Null(Ok(TestServer.Aml("<Item type='Part Characteristic' action='get' select='target'><source_id>" & target & "</source_id></Item>")).SelectSingleNode("//Result/Item/target"))
    End Sub

    <Fact>
    Public Sub Errors_of_the_input_and_of_the_structure()
        Dim p() As String = Planner(Uniq())
        ' Without an id the job answers faultcode 124. A clone without copy_clone_attrs answers
        ' 125.
        Dim r As XmlDocument = Run("<Item type='Process Planner' mode='version'/>")
        Assert.Equal("124", r.SelectSingleNode("//faultcode").InnerText)
        r = Run("<Item type='Process Planner' id='" & p(0) & "' mode='clone'/>")
        Assert.Equal("125", r.SelectSingleNode("//faultcode").InnerText)
        ' an unknown id: the get answers no item (a fault with code 0, which the check lets pass), so the job fails on it
        Assert.NotNull(TestServer.Fault(Run("<Item type='Process Planner' id='D1000000000000000000000000009999' mode='version'/>")))
    End Sub
End Class
