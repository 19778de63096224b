Imports System.Xml
Imports Xunit

' Server methods through the request flow: ApplyMethod, item actions naming a method, CompileMethod,
' run-as, and the method classes hooked to User, ItemType and Permission events (db/3-methods.sql).
Public Class MethodTests
    ''' <summary>
    ''' The password stored for every user NewUser adds; it is also sent at login and given as
    ''' runas_pwd and in runAs.
    ''' </summary>
    Private Const Pwd As String = "0123456789abcdef0123456789abcdef"

    Private Shared Function IdOf(ByVal r As XmlDocument) As String
        ' Fails the test on a fault, so callers can rely on the returned id.
        Assert.Null(TestServer.Fault(r))
        Return CType(r.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
    End Function

    Private Shared Function Text(ByVal r As XmlDocument, ByVal xpath As String) As String
        Dim n As XmlNode = r.SelectSingleNode(xpath)
        ' Gives Nothing when the xpath matches nothing, so a missing node fails the comparison
        ' instead of throwing.
        Return If(n Is Nothing, Nothing, n.InnerText)
    End Function

    Private Shared Function NewMethod(ByVal name As String, ByVal code As String, Optional ByVal extra As String = "") As String
        ' The code sits in CDATA so that its quotes and '<' do not break the AML. extra is placed
        ' inside the Item, for runas_user and runas_pwd.
        Return IdOf(TestServer.Aml("<Item type='Method' action='add'><name>" & name & "</name><method_type>C#</method_type><method_code><![CDATA[" & code & "]]></method_code>" & extra & "</Item>"))
    End Function

    Private Shared Function NewUser(ByVal login As String) As String
        ' Only the User is added here; the test of User add shows that the alias identity and the
        ' private permission come from the add itself.
        Return IdOf(TestServer.Aml("<Item type='User' action='add'><login_name>" & login & "</login_name><first_name>F</first_name><last_name>" & login & "</last_name><password>" & Pwd & "</password><logon_enabled>1</logon_enabled></Item>"))
    End Function

    ' A new ItemType that World may add to, for custom actions and polymorphic morphae.
    Private Shared Function NewType(ByVal name As String, Optional ByVal rels As String = "", Optional ByVal props As String = "") As String
        ' The new type gets a default Allowed Permission and a Can Add row with can_add set;
        ' callers' Properties, Server Events or Morphae go into the same Relationships, and props
        ' go before it.
        Return IdOf(TestServer.Aml("<Item type='ItemType' action='add'><name>" & name & "</name>" & props & "<Relationships>" &
            "<Item type='Allowed Permission' action='add'><related_id>A8000000000000000000000000000002</related_id><is_default>1</is_default></Item>" &
            "<Item type='Can Add' action='add'><related_id>A4000000000000000000000000000003</related_id><can_add>1</can_add></Item>" & rels & "</Relationships></Item>"))
    End Function

    <Fact>
    Public Sub ApplyMethod_runs_method_code_and_refuses_bad_requests()
        Dim u As String = Uniq()
        ' The method copies "who" from the request item into "greeting"; with who=you, greeting
        ' reads "hi you".
        NewMethod("m" & u, "this.setProperty(""greeting"", ""hi "" + this.getProperty(""who"")); return this;")
        Dim r As XmlDocument = TestServer.Serve("ApplyMethod", "<Item type='Method' action='m" & u & "'><who>you</who></Item>")
        Assert.Equal("hi you", Text(r, "//Result/Item/greeting"))
        ' a plain user may run it too
        Dim login As String = "u" & u
        NewUser(login)
        r = TestServer.Serve("ApplyMethod", "<Item type='Method' action='m" & u & "'><who>me</who></Item>", login, Pwd)
        Assert.Equal("hi me", Text(r, "//Result/Item/greeting"))
        ' no Item, no action, a reserved action name, an unknown method
        Assert.NotNull(TestServer.Fault(TestServer.Serve("ApplyMethod", "<x/>")))
        ' The codes are: no action 2, a reserved action name such as add 3, a name with no method
        ' behind it 1.
        Assert.Equal("2", Text(TestServer.Serve("ApplyMethod", "<Item type='Method'/>"), "//faultcode"))
        Assert.Equal("3", Text(TestServer.Serve("ApplyMethod", "<Item type='Method' action='add'/>"), "//faultcode"))
        Assert.Equal("1", Text(TestServer.Serve("ApplyMethod", "<Item type='Method' action='none" & u & "'/>"), "//faultcode"))
        ' code that does not compile, code that throws, code that returns an error item
        NewMethod("bad" & u, "return nothing_here;")
        r = TestServer.Serve("ApplyMethod", "<Item type='Method' action='bad" & u & "'/>")
        ' Code that does not compile faults with 6, and the message says so.
        Assert.Equal("6", Text(r, "//faultcode"))
        Assert.Contains("does not compile", TestServer.Fault(r))
        NewMethod("thr" & u, "throw new Exception(""boom" & u & """);")
        ' An exception thrown by the method code comes back with its message in the fault text.
        Assert.Contains("boom" & u, TestServer.Fault(TestServer.Serve("ApplyMethod", "<Item type='Method' action='thr" & u & "'/>")))
    End Sub

    <Fact>
    Public Sub Custom_action_runs_events_method_and_preMethodAction_doGet()
        Dim u As String = Uniq()
        Dim t As String = "T" & u
        NewMethod("act" & u, "this.setProperty(""seen"", this.getProperty(""name"", ""none"")); return this;")
        NewMethod("ev" & u, "this.setProperty(""by_event"", ""1""); return this;")
        ' When block=1, the method returns the result of applying an item with empty type and
        ' action, which reaches the caller as a fault.
        NewMethod("before" & u, "if (this.getProperty(""block"") == ""1"") return this.getInnovator().newItem("""", """").apply(); return this;")
        ' The ids of methods already added are looked up by name for the Server Event rows.
        Dim beforeId As String = IdOf(TestServer.Aml("<Item type='Method' action='get' select='id'><name>before" & u & "</name></Item>"))
        Dim evId As String = IdOf(TestServer.Aml("<Item type='Method' action='get' select='id'><name>ev" & u & "</name></Item>"))
        Dim afterId As String = NewMethod("after" & u, "if (this.getProperty(""after_fail"") == ""1"") return this.getInnovator().newItem("""", """").apply(); return this;")
        ' The type carries a name property and three events: onBeforeMethod, a custom event named
        ' evact<u>, and onAfterMethod.
        Dim tid As String = NewType(t, "<Item type='Property' action='add'><name>name</name><data_type>string</data_type><stored_length>32</stored_length></Item>" &
            "<Item type='Server Event' action='add'><server_event>onBeforeMethod</server_event><related_id>" & beforeId & "</related_id></Item>" &
            "<Item type='Server Event' action='add'><server_event>evact" & u & "</server_event><related_id>" & evId & "</related_id></Item>" &
            "<Item type='Server Event' action='add'><server_event>onAfterMethod</server_event><related_id>" & afterId & "</related_id></Item>")
        Dim itemId As String = IdOf(TestServer.Aml("<Item type='" & t & "' action='add'><name>n1</name></Item>"))
        ' the method named by the action gets the request item
        Dim r As XmlDocument = TestServer.Aml("<Item type='" & t & "' action='act" & u & "' id='" & itemId & "'/>")
        ' Without doGet the method sees only the request item, which has no name, so getProperty
        ' falls back to "none".
        Assert.Equal("none", Text(r, "//Result/Item/seen"))
        ' preMethodAction doGet: the method gets the stored item
        r = TestServer.Aml("<Item type='" & t & "' action='act" & u & "' id='" & itemId & "' preMethodAction='doGet'/>")
        ' With doGet the stored item is fetched first, so the method sees its name n1.
        Assert.Equal("n1", Text(r, "//Result/Item/seen"))
        ' a server event named like the action runs instead of a method
        r = TestServer.Aml("<Item type='" & t & "' action='evact" & u & "' id='" & itemId & "'><x>1</x></Item>")
        ' The action evact<u> names the server event rather than a method, and its method sets
        ' by_event.
        Assert.Equal("1", Text(r, "//Result/Item/by_event"))
        ' onBeforeMethod and onAfterMethod can refuse; an unknown action names no method
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='" & t & "' action='act" & u & "' id='" & itemId & "'><block>1</block></Item>")))
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='" & t & "' action='act" & u & "' id='" & itemId & "'><after_fail>1</after_fail></Item>")))
        ' An action with neither a method nor an event behind it, and a type that does not exist,
        ' both answer code 1.
        Assert.Equal("1", Text(TestServer.Aml("<Item type='" & t & "' action='none" & u & "' id='" & itemId & "'/>"), "//faultcode"))
        ' a type that does not exist
        Assert.Equal("1", Text(TestServer.Aml("<Item type='NoType" & u & "' action='act" & u & "'/>"), "//faultcode"))
    End Sub

    <Fact>
    Public Sub CompileMethod_reports_each_method()
        Dim u As String = Uniq()
        Dim ok As String = NewMethod("c" & u, "return this;")
        ' Three items go in one request: good code with an id, broken code with the same id, and
        ' good code with no id.
        Dim r As XmlDocument = TestServer.Serve("CompileMethod",
            "<Item type='Method' id='" & ok & "'><name>c" & u & "</name><method_type>C#</method_type><method_code>return this;</method_code></Item>" &
            "<Item type='Method' id='" & ok & "'><name>c" & u & "</name><method_type>C#</method_type><method_code>return x;</method_code></Item>" &
            "<Item type='Method'><name>c" & u & "</name><method_type>C#</method_type><method_code>return this;</method_code></Item>")
        Dim status As XmlNodeList = r.SelectNodes("//Result/status")
        ' One status is returned per item, in the order the items were sent.
        Assert.Equal(3, status.Count)
        Assert.Equal("OK: " & ok & ".", status(0).InnerText)
        Assert.Contains("does not compile", status(1).InnerText)
        Assert.Equal("ERROR: method id was not provided.", status(2).InnerText)
        ' A request with no Method item answers "no methods provided".
        Assert.Contains("no methods provided", TestServer.Serve("CompileMethod", "<Item type='User'/>").OuterXml)
    End Sub

    <Fact>
    Public Sub Method_runs_as_its_runas_user_or_the_items_runAs()
        Dim u As String = Uniq()
        Dim login As String = "r" & u
        Dim uid As String = NewUser(login)
        ' The method adds a LogMessage and returns the applied result, so its created_by_id shows
        ' whose login the code ran under.
        Dim code As String = "Item m = this.getInnovator().newItem(""LogMessage"", ""add""); m.setProperty(""method_name"", ""x""); return m.apply();"
        ' With runas_user and the right runas_pwd, the LogMessage is created by the new user.
        NewMethod("ra" & u, code, "<runas_user>" & uid & "</runas_user><runas_pwd>" & Pwd & "</runas_pwd>")
        Dim r As XmlDocument = TestServer.Serve("ApplyMethod", "<Item type='Method' action='ra" & u & "'/>")
        Assert.Equal(uid, Text(r, "//Result/Item/created_by_id"))
        NewMethod("rb" & u, code, "<runas_user>" & uid & "</runas_user><runas_pwd>wrong</runas_pwd>")
        ' A wrong runas_pwd makes the call fault with code 3.
        Assert.Equal("3", Text(TestServer.Serve("ApplyMethod", "<Item type='Method' action='rb" & u & "'/>"), "//faultcode"))
        NewMethod("rc" & u, code)
        ' runAs takes "login:password" on the request item and has the same effect as runas_user.
        r = TestServer.Serve("ApplyMethod", "<Item type='Method' action='rc" & u & "' runAs='" & login & ":" & Pwd & "'/>")
        Assert.Equal(uid, Text(r, "//Result/Item/created_by_id"))
        ' With neither runas_user nor runAs, created_by_id is this fixed id and not uid.
        Assert.Equal("A5000000000000000000000000000001", Text(TestServer.Serve("ApplyMethod", "<Item type='Method' action='rc" & u & "'/>"), "//Result/Item/created_by_id"))
        ' A bad password in runAs faults with 5, a different code from a bad runas_pwd.
        Assert.Equal("5", Text(TestServer.Serve("ApplyMethod", "<Item type='Method' action='rc" & u & "' runAs='" & login & ":bad'/>"), "//faultcode"))
    End Sub

    <Fact>
    Public Sub User_add_gets_alias_identity_and_self_access_and_delete_cleans_up()
        Dim u As String = Uniq()
        Dim login As String = "a" & u
        Dim uid As String = NewUser(login)
        ' levels='1' brings the Alias relationships along with their related Identity items.
        Dim r As XmlDocument = TestServer.Aml("<Item type='User' action='get' id='" & uid & "' levels='1'/>")
        Dim identId As String = Text(r, "//Item[@type='Alias']/related_id/Item/@id")
        ' The identity is named from first_name and last_name: for login "a7", NewUser's "F" and
        ' "a7" give "F a7".
        Assert.Equal("F " & login, TestServer.Aml("<Item type='Identity' action='get' id='" & identId & "'/>").SelectSingleNode("//Result/Item/name").InnerText)
        ' the user's permission is a private copy with access for its alias identity
        Dim permId As String = Text(r, "//Result/Item/permission_id")
        r = TestServer.Aml("<Item type='Permission' action='get' id='" & permId & "' levels='1'/>")
        Assert.Equal("1", Text(r, "//Result/Item/is_private"))
        ' The Access row may hold the identity either as related_id text or as a nested Item, so
        ' the xpath accepts both forms.
        Assert.NotNull(r.SelectSingleNode("//Item[@type='Access'][can_update='1']/related_id[.='" & identId & "' or Item/@id='" & identId & "']"))
        ' private permissions are left out of Permission queries
        Assert.NotNull(TestServer.Fault(TestServer.Aml("<Item type='Permission' action='get'><name>" & permId & "</name></Item>")))
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Permission' action='get'><name>" & permId & "</name><is_private>1</is_private></Item>")))
        ' the new user logs in through its alias identity
        Assert.Null(TestServer.Fault(TestServer.Serve("ValidateUser", "<Item/>", login, Pwd)))
        ' password confirmation
        r = TestServer.Aml("<Item type='User' action='add'><login_name>b" & u & "</login_name><password>x</password><confirm_password>y</confirm_password></Item>")
        Assert.Equal("1", Text(r, "//faultcode"))
        ' deleting the user deletes its alias identity
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='User' action='delete' id='" & uid & "'/>")))
        ' Code 0 is what these tests get from a get that finds nothing, so the identity is gone.
        Assert.Equal("0", Text(TestServer.Aml("<Item type='Identity' action='get' id='" & identId & "'/>"), "//faultcode"))
    End Sub

    <Fact>
    Public Sub Deleting_a_user_deletes_all_memberships_of_its_identity()
        Dim login As String = "m" & Uniq()
        Dim uid As String = NewUser(login)
        Dim identId As String = Text(TestServer.Aml("<Item type='User' action='get' id='" & uid & "' levels='1'/>"), "//Item[@type='Alias']/related_id/Item/@id")
        ' Two group identities, each with a Member row pointing at the user's alias identity.
        For Each group As String In {"g1", "g2"}
            TestServer.Ok(TestServer.Aml("<Item type='Identity' action='add'><name>" & group & login & "</name><is_alias>0</is_alias><Relationships>" &
                "<Item type='Member' action='add'><related_id>" & identId & "</related_id></Item></Relationships></Item>"))
        Next
        TestServer.Ok(TestServer.Aml("<Item type='User' action='delete' id='" & uid & "'/>"))
        ' After the user is deleted, no Member row refers to that identity any more.
        Assert.Equal("0", Text(TestServer.Aml("<Item type='Member' action='get'><related_id>" & identId & "</related_id></Item>"), "//faultcode"))
    End Sub

    <Fact>
    Public Sub ItemType_add_builds_form_and_polymorphic_list_view_events()
        Dim u As String = Uniq()
        ' The label is XML-escaped in the AML, so it is stored as "R & D" and found again by the
        ' same escaped text.
        Dim t1 As String = NewType("A" & u, "<Item type='Property' action='add'><name>rd</name><label>R &amp; D</label><data_type>string</data_type><stored_length>32</stored_length></Item>")
        Dim t2 As String = NewType("B" & u)
        ' The View of the new type links to a Form named after the type.
        Dim formXml As XmlDocument = TestServer.Aml("<Item type='View' action='get' levels='1'><source_id>" & t1 & "</source_id></Item>")
        Assert.Equal("A" & u, Text(formXml, "//related_id/Item[@type='Form']/name"))
        ' The Field is searched within the form's Body, by its label, and must carry the property
        ' name rd.
        Assert.Equal("rd", Text(TestServer.Aml("<Item type='Field' action='get' select='name'><label>R &amp; D</label><source_id>" & Text(formXml, "//related_id/Item/Relationships/Item[@type='Body']/@id") & "</source_id></Item>"), "//Result/Item/name"))
        Dim a1 As String = IdOf(TestServer.Aml("<Item type='A" & u & "' action='add'/>"))
        Dim p As String = "P" & u
        ' A polymorphic type over both new types; the list named after it must hold one Value per
        ' morpha, 2 in all.
        Dim pid As String = NewType(p, "<Item type='Morphae' action='add'><related_id>" & t1 & "</related_id></Item><Item type='Morphae' action='add'><related_id>" & t2 & "</related_id></Item>", "<implementation_type>polymorphic</implementation_type>")
        Dim r As XmlDocument = TestServer.Aml("<Item type='List' action='get' levels='1'><name>" & p & "</name></Item>")
        Assert.Equal(2, r.SelectNodes("//Item[@type='Value']").Count)
        r = TestServer.Aml("<Item type='" & p & "' action='get'/>")
        ' Getting the polymorphic type returns the item added to type A.
        Assert.Equal(a1, Text(r, "//Result/Item/id"))
        ' GetItem by typeId of the polymorphic type also finds it.
        r = TestServer.Serve("GetItem", "<Item typeId='" & pid & "' action='get' id='" & a1 & "' select='id'/>")
        Assert.Equal(a1, Text(r, "//Result/Item/@id"))
        ' The polymorphic type gets 7 server events.
        Assert.Equal(7, TestServer.Aml("<Item type='Server Event' action='get'><source_id>" & pid & "</source_id></Item>").SelectNodes("//Result/Item").Count)
        r = TestServer.Aml("<Item type='" & p & "' action='add'/>")
        ' Adding directly to the polymorphic type faults with 999.
        Assert.Equal("999", Text(r, "//faultcode"))
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='ItemType' action='delete' id='" & pid & "'/>")))
        ' Deleting the polymorphic type removes its list as well.
        Assert.Equal("0", Text(TestServer.Aml("<Item type='List' action='get'><name>" & p & "</name></Item>"), "//faultcode"))
    End Sub

    <Fact>
    Public Sub AddToDesktop_adds_a_desktop_item_for_the_user()
        Dim u As String = Uniq()
        Dim login As String = "d" & u
        Dim uid As String = NewUser(login)
        ' The id of the stored AddToDesktop method.
        Dim mid As String = IdOf(TestServer.Aml("<Item type='Method' action='get' select='id'><name>AddToDesktop</name></Item>"))
        ' The method runs under the new user's login.
        Dim r As XmlDocument = TestServer.Serve("ApplyMethod", "<Item type='Method' id='" & mid & "' action='AddToDesktop'/>", login, Pwd)
        Assert.Null(TestServer.Fault(r))
        r = TestServer.Aml("<Item type='Desktop' action='get'><related_id>" & uid & "</related_id></Item>")
        ' The Desktop row links the user as related_id to the method as source_id.
        Assert.Equal(mid, Text(r, "//Result/Item/source_id"))
    End Sub
End Class
