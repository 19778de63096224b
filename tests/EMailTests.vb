Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' E-mail: the EmailItem action and the promote e-mails, with email_debug_option=file (the message is written to
''' temp_folder) and supress. email_debug_option=send reads the SMTP server from the server config, which behind the
''' licence check answers "License Key is invalid.", so no message reaches an SMTP server here.
''' The State/Transition EMail rows made here act on every promotion, so the test deletes them again.
''' </summary>
Public Class EMailTests
    ''' <summary>
    ''' Every item these tests add, e-mail or promote is of this item type, through AddItem,
    ''' EmailItem and the PromoteItem request.
    ''' </summary>
    Private Const T As String = "LifeCycle Test"
    ''' <summary>
    ''' NewUser stores this value as the password, and later logins as those users send the same
    ''' value, so both uses must stay equal.
    ''' </summary>
    Private Const UserPassword As String = "5F9706BFAF87B74CDA08AE7B830DC6D0"

    ''' <summary>TestServer.Serve with the session's email_debug_option set.</summary>
    Private Shared Function Serve(ByVal emailOption As String, ByVal action As String, ByVal body As String, Optional ByVal login As String = TestServer.Admin, Optional ByVal password As String = Nothing) As XmlDocument
        ' Each call builds a fresh CallContext, so the email_debug_option set on its Session
        ' affects only this one request.
        Dim CCO As CallContext = TestServer.NewCallContext(action)
        CCO.Session("email_debug_option") = emailOption
        ' In file mode the messages are written to the session's temp_folder, so it has to exist
        ' before the action runs; CreateDirectory does nothing if it already exists.
        Directory.CreateDirectory(CStr(CCO.Session("temp_folder")))
        Dim inDom As New XmlDocument()
        ' ServeAction receives the AML body wrapped in a SOAP envelope and Body element.
        inDom.LoadXml("<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>" & body & "</SOAP-ENV:Body></SOAP-ENV:Envelope>")
        Dim outDom As XmlDocument = CCO.XML.CreateXMLDocument()
        ' The connection is opened only after both documents are built, and the Finally block
        ' closes it even if ServeAction throws; the tests read faults from the returned outDom.
        TestServer.OpenDatabase(CCO)
        Try
            ' A password of Nothing falls back to the admin password, so with the default login
            ' admin no password needs to be passed.
            InnovatorServer.ServeAction(CCO, action, login, If(password, TestServer.AdminPassword), inDom, outDom, New StringWriter())
        Finally
            CCO.DB.CloseDBConnections()
        End Try
        Return outDom
    End Function

    ''' <summary>The messages written to temp_folder that contain text.</summary>
    Private Shared Function Mails(ByVal text As String) As String()
        ' Mails reads BaseDirectory\temp, not the session's temp_folder, so the two must be the
        ' same folder. Files are never deleted, which is why every test filters on text made
        ' unique with Uniq.
        Dim dir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "temp")
        ' Each .txt file is read whole and kept if it contains the text; for example, after the
        ' supress call Mails("Quiet " & name) returns an empty array.
        Return Directory.GetFiles(dir, "*.txt").Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains(text)).ToArray()
    End Function

    ''' <summary>A user with an e-mail address and its alias identity: {login, user id, identity id}.</summary>
    Private Shared Function NewUser(Optional ByVal email As Boolean = True) As String()
        Dim login As String = "m_" & Uniq()
        ' With email=False the email element is empty, which sets up the missing-address fault.
        ' First name "F" plus login and last name "L" give the display name "F<login> L" that the
        ' TO and FROM checks expect.
        Dim r As XmlDocument = TestServer.Aml("<Item type='User' action='add'><login_name>" & login & "</login_name><password>" & UserPassword &
            "</password><logon_enabled>1</logon_enabled><first_name>F" & login & "</first_name><last_name>L</last_name><email>" & If(email, login & "@example.org", "") & "</email>" &
            "<Relationships><Item type='Alias' action='add'><related_id><Item type='Identity' action='add'><name>" & login & "</name><is_alias>1</is_alias></Item></related_id></Item></Relationships></Item>")
        ' The identity id is read with a separate get by name. In the returned array, index 0 is
        ' the login (used as the identity name), 1 is the user id (used as from_user) and 2 is the
        ' identity id (used for Member, Distribution and alternate_identity).
        Dim identity As XmlDocument = TestServer.Aml("<Item type='Identity' action='get' select='id'><name>" & login & "</name></Item>")
        Return {login, r.SelectSingleNode("//Result/Item[@type='User']/@id").Value, identity.SelectSingleNode("//Result/Item/@id").Value}
    End Function

    Private Shared Function AddItem(ByVal name As String, Optional ByVal login As String = TestServer.Admin, Optional ByVal password As String = Nothing) As String
        ' The id comes from the add result; if the add faults there is no @id, and reading .Value
        ' on Nothing throws, so the test fails at this point.
        Return TestServer.Aml("<Item type='" & T & "' action='add'><name>" & name & "</name></Item>", login, password).SelectSingleNode("//Result/Item/@id").Value
    End Function

    Private Shared Function EmailItem(ByVal id As String, ByVal identity As String, ByVal message As String) As String
        ' The id, the identity name and the message are pasted in unescaped; the message is nested
        ' as raw XML inside the item element.
        Return "<AML><Item type='" & T & "' id='" & id & "' action='EmailItem'><___aras_email_identity_name___>" & identity & "</___aras_email_identity_name___>" &
            "<___aras_email_item___>" & message & "</___aras_email_item___></Item></AML>"
    End Function

    <Fact>
    Public Sub EmailItem_writes_the_message_with_its_templates_filled()
        ' The sender's user id becomes from_user, and the recipient's login is used as the
        ' identity name because the alias identity has the same name.
        Dim sender As String() = NewUser(), recipient As String() = NewUser()
        Dim name As String = "lc" & Uniq()
        Dim id As String = AddItem(name)
        ' ${Item/...} paths are filled from the item and $[USER] from the requesting login, which
        ' here is admin through Serve's default. query_string is AML escaped inside the element
        ' and refers to the item by ${Item/@id}.
        Dim message As String = "<Item type='EMail Message'><subject>About ${Item/name} from $[USER]</subject><body_plain>State ${Item/state}</body_plain>" &
            "<from_user>" & sender(1) & "</from_user><query_string>&lt;Item type='" & T & "' action='get' id='${Item/@id}'/&gt;</query_string></Item>"
        Dim r As XmlDocument = Serve("file", "ApplyAML", EmailItem(id, recipient(0), message))
        Assert.Null(TestServer.Fault(r))
        ' Assert.Single checks that exactly one written file matches and returns it; the unique
        ' item name keeps earlier runs' files out.
        Dim mail As String = Assert.Single(Mails("About " & name & " from admin"))
        Assert.Contains("TO: ""F" & recipient(0) & " L"" <" & recipient(0) & "@example.org>", mail)
        Assert.Contains("FROM: ""F" & sender(0) & " L"" <" & sender(0) & "@example.org>", mail)
        ' The body is expected at the end of the file, and ${Item/state} is expected to give the
        ' new item's state, Preliminary.
        Assert.EndsWith("State Preliminary", mail)
        ' the space between two values stays; a Variable's & comes through $[name]
        Dim tag As String = Uniq()
        ' The value is entity-escaped in the AML, so the stored Variable value is A & B; the tag
        ' makes the variable name unique.
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Variable' action='add'><name>v" & tag & "</name><value>A &amp; B</value></Item>")))
        message = "<Item type='EMail Message'><subject>S" & tag & " ${Item/name} ${Item/state}</subject><body_plain>V $[v" & tag & "] end</body_plain>" &
            "<from_user>" & sender(1) & "</from_user><query_string>&lt;Item type='" & T & "' action='get' id='${Item/@id}'/&gt;</query_string></Item>"
        Assert.Null(TestServer.Fault(Serve("file", "ApplyAML", EmailItem(id, recipient(0), message))))
        mail = Assert.Single(Mails("S" & tag))
        ' Two template values separated by one space must keep that space, giving "S<tag> <name>
        ' Preliminary".
        Assert.Contains("S" & tag & " " & name & " Preliminary", mail)
        ' $[v<tag>] must give the Variable's value with a literal &, not &amp;.
        Assert.EndsWith("V A & B end", mail)

        ' supress: nothing written; send: the SMTP server comes from the server config (licence check)
        message = "<Item type='EMail Message'><subject>Quiet " & name & "</subject><from_user>" & sender(1) & "</from_user></Item>"
        Assert.Null(TestServer.Fault(Serve("supress", "ApplyAML", EmailItem(id, recipient(0), message))))
        ' The subject contains this item's unique name, so any matching file could only come from
        ' the supress call.
        Assert.Empty(Mails("Quiet " & name))
        Assert.Equal("License Key is invalid.", TestServer.Fault(Serve("send", "ApplyAML", EmailItem(id, recipient(0), message))))
    End Sub

    <Fact>
    Public Sub EmailItem_to_a_group_reaches_every_member_and_refuses_bad_requests()
        ' Members a and b join the group through their identity ids (index 2); the sender is not a
        ' member.
        Dim sender As String() = NewUser(), a As String() = NewUser(), b As String() = NewUser()
        Dim group As String = "g_" & Uniq()
        ' The group is a non-alias Identity with two Member relationships, and EmailItem is sent
        ' to its name.
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Identity' action='add'><name>" & group & "</name><is_alias>0</is_alias><Relationships>" &
            "<Item type='Member' action='add'><related_id>" & a(2) & "</related_id></Item><Item type='Member' action='add'><related_id>" & b(2) & "</related_id></Item></Relationships></Item>")))
        Dim id As String = AddItem("lc" & Uniq())
        Dim subject As String = "Group " & Uniq()
        Dim message As String = "<Item type='EMail Message'><subject>" & subject & "</subject><body_plain>x</body_plain><from_user>" & sender(1) & "</from_user></Item>"
        Dim r As XmlDocument = Serve("file", "ApplyAML", EmailItem(id, group, message))
        Assert.Null(TestServer.Fault(r))
        Dim sent As String() = Mails(subject)
        ' Two files are expected, one for each member, rather than one message listing both.
        Assert.Equal(2, sent.Length)
        ' Each predicate must match exactly one of the two files, so each member gets their own
        ' message.
        Assert.Single(sent, Function(m) m.Contains("<" & a(0) & "@example.org>"))
        Assert.Single(sent, Function(m) m.Contains("<" & b(0) & "@example.org>"))

        ' a recipient without an address stops the request
        Dim noMail As String() = NewUser(False)
        r = Serve("file", "ApplyAML", EmailItem(id, noMail(0), message))
        ' Here TestServer.Fault gives the fault's name, and the message text is checked separately
        ' in the detail.
        Assert.Equal("InnovatorException", TestServer.Fault(r))
        Assert.Equal("Email address for to_identity not found or invalid", r.SelectSingleNode("//Fault/detail").InnerText)
        ' an unknown sender, no identity name, no EMail Message
        Dim unknownSender As String = "<Item type='EMail Message'><subject>s</subject><from_user>" & Guid.NewGuid().ToString("N").ToUpper() & "</from_user></Item>"
        ' An unknown from_user is a random GUID in N format, 32 upper-case hex digits like the ids
        ' used here, and must give faultcode 1.
        Assert.Equal("1", Serve("file", "ApplyAML", EmailItem(id, a(0), unknownSender)).SelectSingleNode("//faultcode").InnerText)
        ' This body is built by hand because EmailItem always writes the identity element; leaving
        ' it out must give faultcode 2.
        Dim noIdentity As String = "<AML><Item type='" & T & "' id='" & id & "' action='EmailItem'><___aras_email_item___>" & message & "</___aras_email_item___></Item></AML>"
        Assert.Equal("2", Serve("file", "ApplyAML", noIdentity).SelectSingleNode("//faultcode").InnerText)
        ' An empty message string gives an empty message element, which must give faultcode 3.
        Assert.Equal("3", Serve("file", "ApplyAML", EmailItem(id, a(0), "")).SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub Promote_sends_the_state_and_transition_emails_after_commit()
        ' The creator adds and promotes the item, so both $[USER] and the creator-based recipient
        ' resolve to that user rather than to admin.
        Dim sender As String() = NewUser(), watcher As String() = NewUser(), creator As String() = NewUser()
        Dim tag As String = Uniq()
        ' Both messages are added in one request; the result items are read by position, so [1] is
        ' the state message and [2] the transition message.
        Dim r As XmlDocument = TestServer.Aml(
            "<Item type='EMail Message' action='add'><name>s" & tag & "</name><subject>State ${name} is ${state} " & tag & "</subject><body_plain>by $[USER]</body_plain><from_user>" & sender(1) & "</from_user></Item>" &
            "<Item type='EMail Message' action='add'><name>t" & tag & "</name><subject>Transition ${name} " & tag & "</subject><body_plain>t</body_plain><from_user>" & sender(1) & "</from_user></Item>")
        Dim stateMsg As String = r.SelectSingleNode("//Result/Item[1]/@id").Value, transMsg As String = r.SelectSingleNode("//Result/Item[2]/@id").Value
        ' The State EMail and Transition EMail rows attach the two messages to fixed source ids;
        ' their ids are kept for the delete in the Finally block.
        r = TestServer.Aml("<Item type='State EMail' action='add'><source_id>C3000000000000000000000000000012</source_id><related_id>" & stateMsg & "</related_id></Item>" &
            "<Item type='Transition EMail' action='add'><source_id>C3000000000000000000000000000021</source_id><related_id>" & transMsg & "</related_id></Item>")
        Assert.Null(TestServer.Fault(r))
        Dim stateEmail As String = r.SelectSingleNode("//Result/Item[1]/@id").Value, transEmail As String = r.SelectSingleNode("//Result/Item[2]/@id").Value
        Try
            ' The state mail goes to the watcher's identity; the transition mail goes to a fixed
            ' identity id whose result is checked against the creator's address.
            Assert.Null(TestServer.Fault(TestServer.Aml(
                "<Item type='State Distribution' action='add'><source_id>" & stateEmail & "</source_id><related_id>" & watcher(2) & "</related_id></Item>" &
                "<Item type='Transition Distribution' action='add'><source_id>" & transEmail & "</source_id><related_id>A4000000000000000000000000000004</related_id></Item>")))
            Dim name As String = "lc" & tag
            ' The item is added while logged in as the creator, so that user is recorded as its
            ' creator.
            Dim id As String = AddItem(name, creator(0), UserPassword)
            ' The promote also runs as the creator, and the session uses file mode so the mails
            ' can be read from disk.
            r = Serve("file", "PromoteItem", "<PromoteItem><Item type='" & T & "' id='" & id & "'><state>Review</state></Item></PromoteItem>", creator(0), UserPassword)
            Assert.Null(TestServer.Fault(r))
            ' ${name} and ${state}, written without the Item/ prefix, are expected to give the
            ' item's name and its new state, Review.
            Dim mail As String = Assert.Single(Mails("State " & name & " is Review " & tag))
            Assert.Contains("<" & watcher(0) & "@example.org>", mail)
            ' $[USER] gives the login that ran the promote, which is the creator.
            Assert.EndsWith("by " & creator(0), mail)
            ' the Creator distribution goes to the item's creator
            Assert.Contains("<" & creator(0) & "@example.org>", Assert.Single(Mails("Transition " & name & " " & tag)))
        Finally
            ' The delete runs whether or not the assertions pass, so later promotions in other
            ' tests do not pick up these rows.
            TestServer.Aml("<Item type='State EMail' action='delete' id='" & stateEmail & "'/><Item type='Transition EMail' action='delete' id='" & transEmail & "'/>")
        End Try
    End Sub

    <Fact>
    Public Sub Workflow_activity_emails_are_sent_on_activate_and_close()
        ' Activity Template EMail rows on the Review template of 'WF Simple' (db/3-workflow.sql), copied to each new
        ' process; they act on every process of the map, so the test deletes them again.
        Dim sender As String() = NewUser(), watcher As String() = NewUser()
        Dim tag As String = Uniq()
        Dim r As XmlDocument = TestServer.Aml(
            "<Item type='EMail Message' action='add'><name>a" & tag & "</name><subject>Act ${Item/name} in ${Item/Activity/Item/name} " & tag & "</subject><body_plain>event ${Item/WorkflowEvent}</body_plain><from_user>" & sender(1) & "</from_user></Item>" &
            "<Item type='EMail Message' action='add'><name>c" & tag & "</name><subject>Closed ${Item/name} " & tag & "</subject><body_plain>was ${Item/state}</body_plain><from_user>" & sender(1) & "</from_user>" &
            "<query_string>&lt;Item type='Activity' action='get' id='${Item/ActivityId}' select='name,state'/&gt;</query_string></Item>" &
            "<Item type='EMail Message' action='add'><name>p" & tag & "</name><subject>Plain ${Item/name} " & tag & "</subject><from_user>" & sender(1) & "</from_user></Item>" &
            "<Item type='EMail Message' action='add'><name>e" & tag & "</name><subject>Esc ${Item/name} " & tag & "</subject><from_user>" & sender(1) & "</from_user></Item>")
        Dim actMsg As String = r.SelectSingleNode("//Result/Item[1]/@id").Value, closeMsg As String = r.SelectSingleNode("//Result/Item[2]/@id").Value
        Dim plainMsg As String = r.SelectSingleNode("//Result/Item[3]/@id").Value, escMsg As String = r.SelectSingleNode("//Result/Item[4]/@id").Value
        Const Review As String = "C4000000000000000000000000000032"
        ' All four rows target the alternate identity, the watcher, with the events on_activate,
        ' on_close twice, and on_escalate.
        r = TestServer.Aml("<Item type='Activity Template EMail' action='add'><source_id>" & Review & "</source_id><related_id>" & actMsg & "</related_id><event>on_activate</event><target>alternate</target><alternate_identity>" & watcher(2) & "</alternate_identity></Item>" &
            "<Item type='Activity Template EMail' action='add'><source_id>" & Review & "</source_id><related_id>" & closeMsg & "</related_id><event>on_close</event><target>alternate</target><alternate_identity>" & watcher(2) & "</alternate_identity></Item>" &
            "<Item type='Activity Template EMail' action='add'><source_id>" & Review & "</source_id><related_id>" & plainMsg & "</related_id><event>on_close</event><target>alternate</target><alternate_identity>" & watcher(2) & "</alternate_identity></Item>" &
            "<Item type='Activity Template EMail' action='add'><source_id>" & Review & "</source_id><related_id>" & escMsg & "</related_id><event>on_escalate</event><target>alternate</target><alternate_identity>" & watcher(2) & "</alternate_identity></Item>")
        Assert.Null(TestServer.Fault(r))
        ' All four row ids are collected so the Finally block can delete them in one request.
        Dim rows As String() = r.SelectNodes("//Result/Item/@id").Cast(Of XmlNode).Select(Function(x) x.Value).ToArray()
        Try
            ' adding a WF Doc starts its default workflow: Review activates
            Dim name As String = "d" & tag
            r = Serve("file", "ApplyAML", "<AML><Item type='WF Doc' action='add'><name>" & name & "</name></Item></AML>")
            Assert.Null(TestServer.Fault(r))
            ' The subject expects ${Item/name} to give the document's name and
            ' ${Item/Activity/Item/name} to give the activity's name, Review.
            Dim mail As String = Assert.Single(Mails("Act " & name & " in Review " & tag))
            Assert.Contains("TO: ""F" & watcher(0) & " L"" <" & watcher(0) & "@example.org>", mail)
            ' ${Item/WorkflowEvent} is expected to give the name of the event that fired,
            ' on_activate.
            Assert.EndsWith("event on_activate", mail)
            ' The helper runs ApplySQL through TestServer.Serve and returns the id column of the
            ' first row; if there is no row, InnerText on Nothing throws.
            Dim sql As Func(Of String, String) = Function(q) TestServer.Serve("ApplySQL", "<sql>" & q & "</sql>").SelectSingleNode("//row/id").InnerText
            ' The join goes from the document through WORKFLOW to its process, then through
            ' WORKFLOW_PROCESS_ACTIVITY to the activity named Review that has no cloned_as, so
            ' exactly one row is expected.
            Dim activity As String = sql("SELECT a.id FROM ACTIVITY a, WORKFLOW_PROCESS_ACTIVITY w, WORKFLOW f, WF_DOC d WHERE d.name='" & name & "' AND f.source_id=d.id AND w.source_id=f.related_id AND w.related_id=a.id AND a.name='Review' AND a.cloned_as IS NULL")

            ' overdue, Review escalates: the escalate message is filled from the process's item
            TestServer.Serve("ApplySQL", "<sql>UPDATE ACTIVITY SET active_date='2020-01-01T00:00:00' WHERE id='" & activity & "'</sql>")
            ' After active_date has been moved into the past, running escalations in file mode
            ' must send the on_escalate message.
            Assert.Null(TestServer.Fault(Serve("file", "ExecuteEscalations", "<Item/>")))
            ' The escalate subject carries the document's name, so ${Item/name} refers to the
            ' process's item.
            Assert.Contains("<" & watcher(0) & "@example.org>", Assert.Single(Mails("Esc " & name & " " & tag)))

            ' the vote closes Review: the close message is filled from its query (the activity, still Active)
            Dim path As String = sql("SELECT id FROM WORKFLOW_PROCESS_PATH WHERE source_id='" & activity & "'")
            ' The Approve vote on the activity's one path, with Complete set to 1, closes Review
            ' and fires both on_close rows.
            r = Serve("file", "EvaluateActivity", "<Item><Activity>" & activity & "</Activity><Paths><Path id='" & path & "'>Approve</Path></Paths><Complete>1</Complete></Item>")
            Assert.Null(TestServer.Fault(r))
            ' The close subject says "Review" instead of the document name, because the
            ' query_string item, the activity, fills ${Item/...}; the activity's state still reads
            ' Active.
            mail = Assert.Single(Mails("Closed Review " & tag))
            Assert.Contains("<" & watcher(0) & "@example.org>", mail)
            Assert.EndsWith("was Active", mail)
            ' the next message, without a query, is filled from the process's item, not from that query
            Assert.Single(Mails("Plain " & name & " " & tag))
        Finally
            ' All four template rows are deleted in one request, even if an assertion above
            ' failed.
            TestServer.Aml(String.Join("", rows.Select(Function(x) "<Item type='Activity Template EMail' action='delete' id='" & x & "'/>")))
        End Try
    End Sub
End Class
