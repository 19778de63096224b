Imports System.Xml
Imports Xunit

''' <summary>
''' Life cycles on the type 'LifeCycle Test' of db/3-lifecycle.sql: states Preliminary (start), Review, Released;
''' transitions Preliminary->Review (World), Review->Released (Administrators), Review->Preliminary (Creator),
''' Released->Preliminary (Administrators, with a pre- and a post-method).
''' </summary>
Public Class LifeCycleTests
    ''' <summary>
    ''' Type name used in every request here; it contains a space and is put into type attributes as
    ''' it stands.
    ''' </summary>
    Private Const T As String = "LifeCycle Test"
    ''' <summary>
    ''' Sent as the stored password of every user NewUser adds, and passed again as the login
    ''' password for requests made as that user.
    ''' </summary>
    Private Const UserPassword As String = "5F9706BFAF87B74CDA08AE7B830DC6D0" ' md5('password')

    ''' <summary>A plain user (not an administrator) with its alias identity; returns the login.</summary>
    Friend Shared Function NewUser(Optional ByVal email As String = "") As String
        ' The same string serves as login_name and as the Identity name, so the identity can be
        ' found by the login.
        Dim login As String = "u_" & Uniq()
        ' User and Identity are added in one request; the Alias that links them needs both ids, so
        ' it comes in a second request.
        Dim r As XmlDocument = TestServer.Aml("<Item type='User' action='add'><login_name>" & login & "</login_name><password>" & UserPassword &
            "</password><logon_enabled>1</logon_enabled><first_name>F" & login & "</first_name><last_name>L</last_name><email>" & email & "</email></Item>" &
            "<Item type='Identity' action='add'><name>" & login & "</name><is_alias>1</is_alias></Item>")
        Assert.Null(TestServer.Fault(r))
        ' The ids are picked from the answer by item type, so the order of the two Result items
        ' does not matter.
        Dim userId As String = r.SelectSingleNode("//Result/Item[@type='User']/@id").Value
        Dim identityId As String = r.SelectSingleNode("//Result/Item[@type='Identity']/@id").Value
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Alias' action='add'><source_id>" & userId & "</source_id><related_id>" & identityId & "</related_id></Item>")))
        Return login
    End Function

    ''' <summary>
    ''' By default the item is added as TestServer.Admin. Passing a login makes that user its
    ''' creator, which the Creator transition depends on.
    ''' </summary>
    Private Shared Function AddItem(ByVal name As String, Optional ByVal login As String = TestServer.Admin, Optional ByVal password As String = Nothing) As XmlElement
        Dim r As XmlDocument = TestServer.Aml("<Item type='" & T & "' action='add'><name>" & name & "</name></Item>", login, password)
        Assert.Null(TestServer.Fault(r))
        ' The answer's first Result item carries the stored properties, such as current_state and
        ' state.
        Return r.SelectSingleNode("//Result/Item")
    End Function

    Private Shared Function GetItem(ByVal id As String) As XmlElement
        Return TestServer.Aml("<Item type='" & T & "' action='get' id='" & id & "'/>").SelectSingleNode("//Result/Item")
    End Function

    ''' <summary>
    ''' Uses the PromoteItem SOAP action rather than the AML promoteItem action. The raw answer is
    ''' returned so that callers can check Result, fault text or fault code.
    ''' </summary>
    Private Shared Function Promote(ByVal id As String, ByVal state As String, Optional ByVal login As String = TestServer.Admin, Optional ByVal password As String = Nothing) As XmlDocument
        Return TestServer.Serve("PromoteItem", "<PromoteItem><Item type='" & T & "' id='" & id & "'><state>" & state & "</state></Item></PromoteItem>", login, password)
    End Function

    Private Shared Function FaultCode(ByVal dom As XmlDocument) As String
        ' Gives Nothing when the answer has no fault, so a successful call can also be compared
        ' against a code.
        Return dom.SelectSingleNode("//Fault/faultcode")?.InnerText
    End Function

    <Fact>
    Public Sub Add_sets_the_default_life_cycle_start_state()
        Dim item As XmlElement = AddItem("lc" & Uniq())
        ' current_state holds the start state's id, while state holds its name.
        Assert.Equal("C3000000000000000000000000000011", item.SelectSingleNode("current_state").InnerText)
        Assert.Equal("Preliminary", item.SelectSingleNode("state").InnerText)
        Assert.Equal("0", item.SelectSingleNode("is_released").InnerText)
    End Sub

    <Fact>
    Public Sub PromoteItem_moves_through_the_states_and_sets_the_state_flags()
        Dim id As String = AddItem("lc" & Uniq()).GetAttribute("id")
        Dim r As XmlDocument = Promote(id, "Review")
        ' A successful PromoteItem answers the plain Result text "Ok.".
        Assert.Equal("Ok.", r.SelectSingleNode("//Result").InnerText)
        Assert.Equal("Review", GetItem(id).SelectSingleNode("state").InnerText)

        ' the AML action promoteItem
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='" & T & "' id='" & id & "' action='promoteItem'><state>Released</state></Item>")))
        Dim item As XmlElement = GetItem(id)
        Assert.Equal("C3000000000000000000000000000013", item.SelectSingleNode("current_state").InnerText)
        ' Reaching Released sets both is_released and not_lockable to 1.
        Assert.Equal("1", item.SelectSingleNode("is_released").InnerText)
        Assert.Equal("1", item.SelectSingleNode("not_lockable").InnerText)
        Assert.Equal("A8000000000000000000000000000002", item.SelectSingleNode("permission_id").InnerText) ' the state permission
    End Sub

    <Fact>
    Public Sub PromoteItem_runs_the_pre_method_before_and_the_post_method_after_commit()
        Dim name As String = "lc" & Uniq()
        Dim id As String = AddItem(name).GetAttribute("id")
        ' These two promotions lead to Released; their answers are not checked.
        Promote(id, "Review") : Promote(id, "Released")
        ' The promotion is committed; the post-method step then opens a second database from the server
        ' config (DB.GetDatabase), which behind the licence check answers "License Key is invalid.".
        Assert.Equal("License Key is invalid.", TestServer.Fault(Promote(id, "Preliminary")))
        Dim item As XmlElement = GetItem(id)
        ' The state is Preliminary despite the fault, because the promotion was committed before
        ' the post-method step failed.
        Assert.Equal("Preliminary", item.SelectSingleNode("state").InnerText)
        Assert.Equal(name, item.SelectSingleNode("name").InnerText)

        ' a pre-method that fails stops the promotion: error 11, nothing changed
        Dim failId As String = AddItem("fail" & Uniq()).GetAttribute("id")
        Promote(failId, "Review") : Promote(failId, "Released")
        Dim r As XmlDocument = Promote(failId, "Preliminary")
        ' Fault code 11 reports the refusing pre-method, and the item stays in Released.
        Assert.Equal("11", FaultCode(r))
        Assert.Equal("Released", GetItem(failId).SelectSingleNode("state").InnerText)
    End Sub

    <Fact>
    Public Sub PromoteItem_and_GetItemNextStates_follow_the_transition_roles()
        Dim login As String = NewUser()
        ' The plain user adds the item, so it is this user, not the admin, who counts as the
        ' creator.
        Dim id As String = AddItem("lc" & Uniq(), login, UserPassword).GetAttribute("id")
        Assert.Equal("Preliminary", GetItem(id).SelectSingleNode("state").InnerText)
        ' World may go to Review; the creator may go back; only Administrators may release
        Assert.Null(TestServer.Fault(Promote(id, "Review", login, UserPassword)))
        Dim nextStates As XmlDocument = TestServer.Serve("GetItemNextStates", "<GetItemNextStates><Item type='" & T & "' id='" & id & "'/></GetItemNextStates>", login, UserPassword)
        Dim names As String() = nextStates.SelectNodes("//Result/Item/to_state/Item/name").Cast(Of XmlNode).Select(Function(x) x.InnerText).ToArray()
        ' From Review the creator is offered only Preliminary (Review->Preliminary, Creator);
        ' Released needs Administrators.
        Assert.Equal(New String() {"Preliminary"}, names)
        ' Fault code 10 is answered for a transition the user may not take, and the state stays
        ' Review.
        Assert.Equal("10", FaultCode(Promote(id, "Released", login, UserPassword)))
        Assert.Equal("Review", GetItem(id).SelectSingleNode("state").InnerText)

        ' the admin is not the creator here: only Released is offered
        nextStates = TestServer.Serve("GetItemNextStates", "<GetItemNextStates><Item type='" & T & "' id='" & id & "'/></GetItemNextStates>")
        names = nextStates.SelectNodes("//Result/Item/to_state/Item/name").Cast(Of XmlNode).Select(Function(x) x.InnerText).ToArray()
        ' The admin is in Administrators but is not the creator, so the offer flips to Released
        ' only.
        Assert.Equal(New String() {"Released"}, names)
        Assert.Null(TestServer.Fault(Promote(id, "Released")))
    End Sub

    <Fact>
    Public Sub PromoteItem_refuses_bad_requests_and_locked_items()
        Dim id As String = AddItem("lc" & Uniq()).GetAttribute("id")
        ' The codes checked here are: no id 2, unknown type 3, no state 6, unknown id 5.
        Assert.Equal("2", FaultCode(TestServer.Serve("PromoteItem", "<PromoteItem><Item type='" & T & "'><state>Review</state></Item></PromoteItem>")))
        Assert.Equal("3", FaultCode(TestServer.Serve("PromoteItem", "<PromoteItem><Item type='No Such Type' id='" & id & "'><state>Review</state></Item></PromoteItem>")))
        Assert.Equal("6", FaultCode(TestServer.Serve("PromoteItem", "<PromoteItem><Item type='" & T & "' id='" & id & "'/></PromoteItem>")))
        ' A fresh GUID in upper-case hex without dashes has the form of an item id but matches no
        ' item.
        Assert.Equal("5", FaultCode(Promote(Guid.NewGuid().ToString("N").ToUpper(), "Review")))
        Assert.Equal("10", FaultCode(Promote(id, "Released"))) ' no transition Preliminary->Released

        ' An admin lock makes the item locked; a promotion of it is then refused with 8, and the
        ' state is unchanged.
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='" & T & "' id='" & id & "' action='lock'/>")))
        Assert.Equal("8", FaultCode(Promote(id, "Review")))
        Assert.Equal("Preliminary", GetItem(id).SelectSingleNode("state").InnerText)
    End Sub

    <Fact>
    Public Sub ResetLifeCycle_goes_back_to_the_start_state()
        Dim id As String = AddItem("lc" & Uniq()).GetAttribute("id")
        Promote(id, "Review")
        ' ResetLifeCycle answers the item already back in the start state, and the stored row
        ' agrees.
        Dim r As XmlDocument = TestServer.Serve("ResetLifeCycle", "<ResetLifeCycle><Item type='" & T & "' id='" & id & "'/></ResetLifeCycle>")
        Assert.Equal("Preliminary", r.SelectSingleNode("//Result/Item/state").InnerText)
        Assert.Equal("Preliminary", GetItem(id).SelectSingleNode("state").InnerText)

        ' Without an id the request faults with 2; with an unknown id it faults with 5, the same
        ' codes as PromoteItem.
        Assert.Equal("2", FaultCode(TestServer.Serve("ResetLifeCycle", "<ResetLifeCycle><Item type='" & T & "'/></ResetLifeCycle>")))
        Assert.Equal("5", FaultCode(TestServer.Serve("ResetLifeCycle", "<ResetLifeCycle><Item type='" & T & "' id='" & Guid.NewGuid().ToString("N").ToUpper() & "'/></ResetLifeCycle>")))
    End Sub

    <Fact>
    Public Sub SetDefaultLifeCycle_is_for_administrators()
        Dim id As String = AddItem("lc" & Uniq()).GetAttribute("id")
        Promote(id, "Review")
        ' As admin, SetDefaultLifeCycle takes the item from Review back to Preliminary.
        Assert.Null(TestServer.Fault(TestServer.Serve("SetDefaultLifeCycle", "<SetDefaultLifeCycle><Item type='" & T & "' id='" & id & "'/></SetDefaultLifeCycle>")))
        Assert.Equal("Preliminary", GetItem(id).SelectSingleNode("state").InnerText)

        Promote(id, "Review")
        Dim login As String = NewUser()
        ' A plain user gets fault code 1, and the item stays in Review.
        Assert.Equal("1", FaultCode(TestServer.Serve("SetDefaultLifeCycle", "<SetDefaultLifeCycle><Item type='" & T & "' id='" & id & "'/></SetDefaultLifeCycle>", login, UserPassword)))
        Assert.Equal("Review", GetItem(id).SelectSingleNode("state").InnerText)
        ' a type without a default life cycle
        Assert.Equal("0", FaultCode(TestServer.Serve("SetDefaultLifeCycle", "<SetDefaultLifeCycle><Item type='Method' id='" & id & "'/></SetDefaultLifeCycle>")))
    End Sub

    <Fact>
    Public Sub PromoteItem_writes_history_and_sets_the_relationship_behavior_of_the_state()
        ' a 'C2 Doc' (versionable, save_history) put into Draft of the map 'D2 Behavior' (db/3-mails.sql)
        Dim s As String = Uniq()
        Dim child As String = TestServer.Aml("<Item type='C2 Doc' action='add'><name>c" & s & "</name></Item>").SelectSingleNode("//Result/Item/@id").Value
        Dim parent As String = TestServer.Aml("<Item type='C2 Doc' action='add'><name>p" & s & "</name><Relationships><Item type='C2 Doc Part' action='add'><related_id>" & child & "</related_id></Item></Relationships></Item>").SelectSingleNode("//Result/Item/@id").Value
        ' Runs a SQL statement through ApplySQL and returns the first row element, or Nothing for
        ' a statement that gives no rows.
        Dim sql As Func(Of String, XmlElement) = Function(q) CType(TestServer.Serve("ApplySQL", "<sql>" & q & "</sql>").SelectSingleNode("//row"), XmlElement)
        ' Writes the Draft state into the table directly, without a promotion, so that the next
        ' promotions start from Draft.
        sql("UPDATE [C2_DOC] SET current_state='D2000000000000000000000000000011', state='Draft' WHERE id='" & parent & "'")
        ' Each promotion carries a comment "to <state>", which the History row must then hold.
        Dim promote As Func(Of String, XmlDocument) = Function(state) TestServer.Serve("PromoteItem", "<PromoteItem><Item type='C2 Doc' id='" & parent & "'><state>" & state & "</state><comments>to " & state & "</comments></Item></PromoteItem>")

        ' Frozen (item_behavior fixed): the relationship is fixed, a History row records the promotion
        Assert.Null(TestServer.Fault(promote("Frozen")))
        Dim part As XmlElement = sql("SELECT related_id, behavior FROM [C2_DOC_PART] WHERE source_id='" & parent & "'")
        Assert.Equal("fixed", part("behavior").InnerText)
        ' The History row is found through the parent's history_id and the action 'Promote'.
        Dim h As XmlElement = sql("SELECT h.item_state, h.comments FROM [HISTORY] h, [C2_DOC] d WHERE d.id='" & parent & "' AND h.source_id=d.history_id AND h.action='Promote'")
        Assert.Equal("Frozen", h("item_state").InnerText)
        Assert.Equal("to Frozen", h("comments").InnerText)

        ' a new generation of the child leaves the fixed relationship where it was
        Dim child2 As String = TestServer.Aml("<Item type='C2 Doc' action='version' id='" & child & "'/>").SelectSingleNode("//Result/Item/@id").Value
        ' While the relationship is fixed, related_id still points at the old child.
        Assert.Equal(child, sql("SELECT related_id FROM [C2_DOC_PART] WHERE source_id='" & parent & "'")("related_id").InnerText)
        ' Floating (item_behavior float): the relationship floats to the current generation
        Assert.Null(TestServer.Fault(promote("Floating")))
        part = sql("SELECT related_id, behavior FROM [C2_DOC_PART] WHERE source_id='" & parent & "'")
        ' After the promotion to Floating, related_id has moved to child2 and behavior reads
        ' float.
        Assert.Equal(child2, part("related_id").InnerText)
        Assert.Equal("float", part("behavior").InnerText)
    End Sub
End Class
