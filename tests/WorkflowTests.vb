Imports System.Xml
Imports Xunit

Public Class WorkflowTests
    ''' <summary>
    ''' Workflow map id shared by the instantiate, start, named-start and map-validation tests. The
    ''' instantiate test expects it to be allowed for 'WF Doc' items and not for 'User' items.
    ''' </summary>
    Private Const MapId As String = "C4000000000000000000000000000030"
    ''' <summary>
    ''' Item type id of 'WF Doc'. It is sent as source_type or typeId wherever a request has to name
    ''' the type of the document, and the count query in Start_default_and_named_workflow filters
    ''' WORKFLOW rows by it.
    ''' </summary>
    Private Const DocTypeId As String = "C4000000000000000000000000000001"

    ''' <summary>Adds a WF Doc (its default workflow starts on add); returns the doc id.</summary>
    Private Shared Function AddDoc(Optional ByVal login As String = TestServer.Admin) As String
        ' The login given here becomes the creator of the doc. Start_default_and_named_workflow
        ' relies on this when an activity with no assignments falls back to the item's creator.
        Dim r As XmlDocument = Ok(TestServer.Aml("<Item type='WF Doc' action='add'><name>d" & Uniq() & "</name></Item>", login))
        Return CType(r.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
    End Function

    Private Shared Function ProcessOf(ByVal docId As String) As String
        ' Reads the related process from the doc's Workflow relationship. If the doc has several
        ' Workflow rows, SelectSingleNode returns the first in document order. If it has none, the
        ' CType result is Nothing and GetAttribute throws.
        Dim r As XmlDocument = Ok(TestServer.Aml("<Item type='Workflow' action='get' select='related_id'><source_id>" & docId & "</source_id></Item>"))
        Return CType(r.SelectSingleNode("//Result/Item/related_id/Item"), XmlElement).GetAttribute("id")
    End Function

    ''' <summary>
    ''' The text is spliced into an XML element unescaped. Callers therefore write XML entities
    ''' themselves, as in the &amp;amp; and &amp;lt; updates further down.
    ''' </summary>
    Private Shared Function Sql(ByVal text As String) As XmlDocument
        Return TestServer.Serve("ApplySQL", "<sql>" & text & "</sql>")
    End Function

    ''' <summary>The (not cloned) activity of the process by name, as a row with id and state.</summary>
    Private Shared Function Activity(ByVal processId As String, ByVal name As String) As XmlElement
        ' Joins the process's activities by name and drops rows with cloned_as set. The result is
        ' the first matching row, or Nothing. Callers index .Item("state") or .Item("id")
        ' directly, so a missing activity surfaces as a NullReferenceException rather than an
        ' assertion failure.
        Dim r As XmlDocument = Ok(Sql("SELECT a.id, a.state FROM ACTIVITY a, WORKFLOW_PROCESS_ACTIVITY w WHERE w.source_id='" & processId & "' AND w.related_id=a.id AND a.name='" & name & "' AND a.cloned_as IS NULL"))
        Return r.SelectSingleNode("//row")
    End Function

    Private Shared Function Vote(ByVal activityId As String, ByVal pathId As String, Optional ByVal login As String = TestServer.Admin, Optional ByVal extra As String = "") As XmlDocument
        ' Sends one chosen path, the comment "fine" (checked later against
        ' ACTIVITY_ASSIGNMENT.comments) and Complete=1. The extra XML is inserted inside the Item
        ' after Complete, which lets a caller also submit Variables and Tasks.
        Return TestServer.Serve("EvaluateActivity", "<Item><Activity>" & activityId & "</Activity><Paths><Path id='" & pathId & "'>x</Path></Paths><Comments>fine</Comments><Complete>1</Complete>" & extra & "</Item>", login)
    End Function

    Private Shared Function PathOut(ByVal activityId As String) As String
        ' Takes the first path leaving the given activity. For Review, the vote test later expects
        ' the recorded path name to be "Approve".
        Return Ok(Sql("SELECT id FROM WORKFLOW_PROCESS_PATH WHERE source_id='" & activityId & "'")).SelectSingleNode("//row/id").InnerText
    End Function

    Private Shared Function Field(ByVal sqlText As String) As String
        ' Returns the first column of the first row, or Nothing when the query returns no rows.
        ' This is what lets Assert.NotNull test whether a row or value exists.
        Dim n As XmlNode = Ok(Sql(sqlText)).SelectSingleNode("//row/*")
        Return If(n Is Nothing, Nothing, n.InnerText)
    End Function

    <Fact>
    Public Sub Add_starts_default_workflow_and_vote_closes_it()
        ' The process exists right after the add, without any explicit start call.
        Dim p As String = ProcessOf(AddDoc())
        Assert.Equal("Active", Field("SELECT state FROM WORKFLOW_PROCESS WHERE id='" & p & "'"))
        ' Start is already Closed and Review Active, so the add both started the process and moved
        ' it past Start.
        Assert.Equal("Closed", Activity(p, "Start").Item("state").InnerText)
        Dim review As String = Activity(p, "Review").Item("id").InnerText
        Assert.Equal("Active", Activity(p, "Review").Item("state").InnerText)
        ' The variable and task of Review are fetched first so the vote can fill them in. The last
        ' assertions read their stored values back.
        Dim variable As String = Field("SELECT id FROM ACTIVITY_VARIABLE WHERE source_id='" & review & "'")
        Dim task As String = Field("SELECT id FROM ACTIVITY_TASK WHERE source_id='" & review & "'")
        ' One completing vote is enough here to close Review, reach End and close the whole
        ' process, as the next assertions show.
        Ok(Vote(review, PathOut(review), extra:="<Variables><Variable id='" & variable & "'>v1</Variable></Variables><Tasks><Task id='" & task & "' completed='1'/></Tasks>"))
        Assert.Equal("Closed", Field("SELECT state FROM WORKFLOW_PROCESS WHERE id='" & p & "'"))
        Assert.Equal("Closed", Activity(p, "End").Item("state").InnerText)
        Assert.Equal("Approve", Field("SELECT path FROM ACTIVITY_ASSIGNMENT WHERE source_id='" & review & "'"))
        Assert.Equal("fine", Field("SELECT comments FROM ACTIVITY_ASSIGNMENT WHERE source_id='" & review & "'"))
        Assert.Equal("v1", Field("SELECT value FROM ACTIVITY_VARIABLE_VALUE WHERE variable='" & variable & "'"))
        Assert.NotNull(Field("SELECT completed_on FROM ACTIVITY_TASK_VALUE WHERE task='" & task & "'"))
        ' the report and the graph of the closed process
        Assert.Contains("Approve", Ok(TestServer.Serve("BuildProcessReport", "<Item id='" & p & "'/>")).OuterXml)
        ' Three Node elements, matching the Start, Review and End activities seen above.
        Assert.Equal(3, Ok(TestServer.Serve("LoadProcessInstance", "<Item pid='" & p & "'/>")).SelectNodes("//Node").Count)
        ' a closed activity takes no vote
        Assert.Contains("not Active", TestServer.Fault(Vote(review, PathOut(review))))
    End Sub

    <Fact>
    Public Sub EvaluateActivity_refuses_wrong_user_path_and_activity()
        ' The doc is created by a plain user, who holds no assignment on Review yet. That is why
        ' the user's first vote below is refused.
        Dim user As String = PlainUser()
        Dim p As String = ProcessOf(AddDoc(user))
        Dim review As String = Activity(p, "Review").Item("id").InnerText
        Assert.Contains("no open assignment", TestServer.Fault(Vote(review, PathOut(review), user)))
        Dim start As String = Activity(p, "Start").Item("id").InnerText
        ' The path leaving Start is valid but belongs to another activity, so the vote on Review
        ' is refused.
        Assert.Contains("does not leave", TestServer.Fault(Vote(review, PathOut(start))))
        ' An id with no matching activity.
        Assert.Contains("not found", TestServer.Fault(Vote("C4FFFFFFFFFFFFFFFFFFFFFFFFFFFFFF", PathOut(review))))
        ' a save without Complete keeps the activity open; delegation hands the vote to the user
        Ok(TestServer.Serve("EvaluateActivity", "<Item><Activity>" & review & "</Activity><Comments>later</Comments></Item>"))
        Assert.Equal("Active", Activity(p, "Review").Item("state").InnerText)
        Dim userIdentity As String = Field("SELECT id FROM [IDENTITY] WHERE name='" & user & "'")
        ' Delegating to the user's identity gives the user an open assignment. That is what lets
        ' the same user's vote succeed later, after the earlier "no open assignment" refusal.
        Ok(TestServer.Serve("EvaluateActivity", "<Item><Activity>" & review & "</Activity><DelegateTo>" & userIdentity & "</DelegateTo></Item>"))
        ' a path asking for an e-signature refuses a voter who has none stored
        Ok(Sql("UPDATE WORKFLOW_PROCESS_PATH SET authentication='esignature' WHERE id='" & PathOut(review) & "'"))
        ' The fault document is inspected directly here instead of through TestServer.Fault,
        ' because the assertion is on the faultcode element.
        Assert.Equal("7", Vote(review, PathOut(review), user).SelectSingleNode("//faultcode").InnerText)
        Ok(Sql("UPDATE WORKFLOW_PROCESS_PATH SET authentication=NULL WHERE id='" & PathOut(review) & "'"))
        Ok(Vote(review, PathOut(review), user))
        Assert.Equal("Closed", Field("SELECT state FROM WORKFLOW_PROCESS WHERE id='" & p & "'"))
    End Sub

    <Fact>
    Public Sub Instantiate_and_start_workflow()
        Dim doc As String = AddDoc()
        ' InstantiateWorkflow creates the process with wf_is_default="1" and leaves it Pending. It
        ' does not link the process to the item.
        Dim r As XmlDocument = Ok(TestServer.Serve("InstantiateWorkflow", "<initWF><WorkflowMap>" & MapId & "</WorkflowMap><Item type='WF Doc' id='" & doc & "'/></initWF>"))
        Dim p As String = CType(r.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
        Assert.Equal("1", CType(r.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("wf_is_default"))
        Assert.Equal("Pending", Field("SELECT state FROM WORKFLOW_PROCESS WHERE id='" & p & "'"))
        ' without the Workflow link to its item the process cannot activate its activities
        Assert.Contains("Source item for Workflow Process not found", TestServer.Fault(TestServer.Serve("StartWorkflow", "<Item type='Workflow Process' id='" & p & "'/>")))
        ' Adding the Workflow row (doc, process, type) is what lets the retried StartWorkflow find
        ' the source item.
        Ok(TestServer.Aml("<Item type='Workflow' action='add'><source_id>" & doc & "</source_id><related_id>" & p & "</related_id><source_type>" & DocTypeId & "</source_type></Item>"))
        Ok(TestServer.Serve("StartWorkflow", "<Item type='Workflow Process' id='" & p & "'/>"))
        Assert.Equal("Active", Activity(p, "Review").Item("state").InnerText)
        ' A second start on the now Active process is refused with a fault mentioning "pending".
        Assert.Contains("pending", TestServer.Fault(TestServer.Serve("StartWorkflow", "<Item type='Workflow Process' id='" & p & "'/>")))
        ' A request without an id must fault.
        Assert.NotNull(TestServer.Fault(TestServer.Serve("StartWorkflow", "<Item type='Workflow Process'/>")))
        ' a map not allowed for the type, and an unknown item
        Assert.Contains("isn't allowed", TestServer.Fault(TestServer.Serve("InstantiateWorkflow", "<initWF><WorkflowMap>" & MapId & "</WorkflowMap><Item type='User' id='A5000000000000000000000000000001'/></initWF>")))
        ' An item id with no matching WF Doc.
        Assert.Contains("does not exist", TestServer.Fault(TestServer.Serve("InstantiateWorkflow", "<initWF><WorkflowMap>" & MapId & "</WorkflowMap><Item type='WF Doc' id='C4FFFFFFFFFFFFFFFFFFFFFFFFFFFFFF'/></initWF>")))
    End Sub

    <Fact>
    Public Sub Start_default_and_named_workflow()
        Dim doc As String = AddDoc()
        ' The add already created one Workflow row. The default and named starts each add another,
        ' which gives the count of 3 below.
        Dim r As XmlDocument = Ok(TestServer.Serve("StartDefaultWorkflow", "<Item type='WF Doc' id='" & doc & "' typeId='" & DocTypeId & "'/>"))
        Ok(TestServer.Serve("StartNamedWorkflow", "<Item type='WF Doc' id='" & doc & "' typeId='" & DocTypeId & "' WorkflowMapId='" & MapId & "'/>"))
        Assert.Equal("3", Field("SELECT COUNT(*) FROM WORKFLOW WHERE source_id='" & doc & "' AND source_type='" & DocTypeId & "'"))
        ' The Preference type has no default workflow, so the default start faults.
        Assert.Contains("No Default Workflow", TestServer.Fault(TestServer.Serve("StartDefaultWorkflow", "<Item type='Preference' id='" & doc & "' typeId='A1000000000000000000000000000034'/>")))
        ' The named start requires the WorkflowMapId attribute.
        Assert.Contains("WorkflowMapId expected", TestServer.Fault(TestServer.Serve("StartNamedWorkflow", "<Item type='WF Doc' id='" & doc & "' typeId='" & DocTypeId & "'/>")))
        ' an activity left without assignments (and no escalate_to) is assigned to the item's creator
        Dim user As String = PlainUser()
        ' A new doc is created by the plain user, so that user is the creator the fallback
        ' assignment should pick.
        doc = AddDoc(user)
        Ok(TestServer.Serve("StartNamedWorkflow", "<Item type='WF Doc' id='" & doc & "' typeId='" & DocTypeId & "' WorkflowMapId='" & MapId & "'/>"))
        ' Review is filtered to Pending because the named start leaves its process unstarted. The
        ' row gives both the process id (pid) and the Review id.
        Dim row As XmlElement = CType(Ok(Sql("SELECT w.source_id pid, a.id FROM WORKFLOW f, WORKFLOW_PROCESS_ACTIVITY w, ACTIVITY a WHERE f.source_id='" & doc & "' AND w.source_id=f.related_id AND w.related_id=a.id AND a.name='Review' AND a.state='Pending'")).SelectSingleNode("//row"), XmlElement)
        ' Removing every assignment of Review before the start leaves it with none to activate.
        Ok(Sql("DELETE FROM ACTIVITY_ASSIGNMENT WHERE source_id='" & row("id").InnerText & "'"))
        Ok(TestServer.Serve("StartWorkflow", "<Item type='Workflow Process' id='" & row("pid").InnerText & "'/>"))
        ' After the start, Review's single expected assignment points at the creator's identity.
        Assert.Equal(Field("SELECT id FROM [IDENTITY] WHERE name='" & user & "'"), Field("SELECT related_id FROM ACTIVITY_ASSIGNMENT WHERE source_id='" & row("id").InnerText & "'"))
    End Sub

    <Fact>
    Public Sub ActivateActivity_and_reassign()
        Dim user As String = PlainUser()
        Dim p As String = ProcessOf(AddDoc())
        Dim review As String = Activity(p, "Review").Item("id").InnerText
        ' ActivateActivity answers "ok" even though Review is already Active.
        Assert.Equal("ok", Ok(TestServer.Serve("ActivateActivity", "<Item type='Activity' id='" & review & "'/>")).SelectSingleNode("//Result").InnerText)
        ' A missing id faults with a message about an empty ID result.
        Assert.Contains("ID returned an empty", TestServer.Fault(TestServer.Serve("ActivateActivity", "<Item type='Activity'/>")))
        Assert.Contains("not found", TestServer.Fault(TestServer.Serve("ActivateActivity", "<Item type='Activity' id='C4FFFFFFFFFFFFFFFFFFFFFFFFFFFFFF'/>")))
        Dim userIdentity As String = Field("SELECT id FROM [IDENTITY] WHERE name='" & user & "'")
        ' Reassigning moves Review to the plain user. The user's inbox then lists it.
        Ok(TestServer.Serve("ReassignActivity", "<Item activityId='" & review & "' identityId='" & userIdentity & "'/>"))
        Dim inbox As XmlDocument = Ok(TestServer.Serve("GetAssignedActivities", "<Item><inBasketViewMode>Active</inBasketViewMode></Item>", user))
        Assert.NotNull(inbox.SelectSingleNode("//Result/Item[@type='Activity'][@id='" & review & "']"))
        ' The inbox entry carries the process with its paths, which is what a voter picks from.
        Assert.NotNull(inbox.SelectSingleNode("//Item[@id='" & review & "']/WorkflowProcess/Item/Relationships/Item[@type='Workflow Process Path']"))
        Ok(Vote(review, PathOut(review), user))
        ' Once the user's vote closes Review, reassigning it is refused. ToLower makes the
        ' "closed" match independent of case.
        Assert.Contains("closed", TestServer.Fault(TestServer.Serve("ReassignActivity", "<Item activityId='" & review & "' identityId='" & userIdentity & "'/>")).ToLower())
        ' Without inBasketViewMode the call faults and names the missing parameter.
        Assert.Contains("inBasketViewMode", TestServer.Fault(TestServer.Serve("GetAssignedActivities", "<Item/>")))
    End Sub

    <Fact>
    Public Sub Cancel_and_close_workflow()
        Dim p As String = ProcessOf(AddDoc())
        ' Cancelling marks both the process and its Active Review as Cancelled.
        Ok(TestServer.Serve("CancelWorkflow", "<Item type='Workflow Process' id='" & p & "'/>"))
        Assert.Equal("Cancelled", Field("SELECT state FROM WORKFLOW_PROCESS WHERE id='" & p & "'"))
        Assert.Equal("Cancelled", Activity(p, "Review").Item("state").InnerText)
        ' Neither a second cancel nor a close is accepted on a cancelled process.
        Assert.NotNull(TestServer.Fault(TestServer.Serve("CancelWorkflow", "<Item type='Workflow Process' id='" & p & "'/>")))
        Assert.NotNull(TestServer.Fault(TestServer.Serve("CloseWorkflow", "<Item type='Workflow Process' id='" & p & "'/>")))
        ' A fresh process is used so that closing is tested from the Active state.
        Dim p2 As String = ProcessOf(AddDoc())
        Ok(TestServer.Serve("CloseWorkflow", "<Item type='Workflow Process' id='" & p2 & "'/>"))
        Assert.Equal("Closed", Field("SELECT state FROM WORKFLOW_PROCESS WHERE id='" & p2 & "'"))
        Assert.NotNull(TestServer.Fault(TestServer.Serve("CloseWorkflow", "<Item type='Workflow Process' id='C4FFFFFFFFFFFFFFFFFFFFFFFFFFFFFF'/>")))
    End Sub

    <Fact>
    Public Sub Escalations_and_reminders_of_an_overdue_activity()
        Dim p As String = ProcessOf(AddDoc())
        Dim review As String = Activity(p, "Review").Item("id").InnerText
        ' Moving active_date into the past makes Review overdue, and reminder_count=1 allows one
        ' reminder.
        Ok(Sql("UPDATE ACTIVITY SET active_date='2020-01-01T00:00:00', reminder_count=1 WHERE id='" & review & "'"))
        Ok(TestServer.Serve("ExecuteReminders", "<Item/>"))
        ' The second run sends nothing more: reminders_sent stays at 1, matching reminder_count.
        Ok(TestServer.Serve("ExecuteReminders", "<Item/>"))
        Assert.Equal("1", Field("SELECT is_overdue FROM ACTIVITY_ASSIGNMENT WHERE source_id='" & review & "'"))
        Assert.Equal("1", Field("SELECT reminders_sent FROM ACTIVITY_ASSIGNMENT WHERE source_id='" & review & "'"))
        ' Escalation flags the activity and adds a second assignment, hence the count of 2.
        Ok(TestServer.Serve("ExecuteEscalations", "<Item/>"))
        Assert.Equal("1", Field("SELECT is_escalated FROM ACTIVITY WHERE id='" & review & "'"))
        Assert.Equal("2", Field("SELECT COUNT(*) FROM ACTIVITY_ASSIGNMENT WHERE source_id='" & review & "'"))
    End Sub

    <Fact>
    Public Sub ValidateVote_checks_the_session_user()
        ' In password mode the incoming value is compared for the session user. This value passes
        ' and "x" does not.
        Assert.Equal("pass", Ok(TestServer.Serve("ValidateVote", "<Item incoming='607920b64fe136f9ab2389e371852af2' mode='password'/>")).SelectSingleNode("//Result").InnerText)
        Assert.Equal("fail", Ok(TestServer.Serve("ValidateVote", "<Item incoming='x' mode='password'/>")).SelectSingleNode("//Result").InnerText)
        ' Only known modes are accepted; "pin" faults.
        Assert.Contains("invalid mode", TestServer.Fault(TestServer.Serve("ValidateVote", "<Item incoming='x' mode='pin'/>")))
        ' The session user has no stored e-signature, so esignature mode faults instead of
        ' failing.
        Assert.Contains("does not have a esignature", TestServer.Fault(TestServer.Serve("ValidateVote", "<Item incoming='x' mode='esignature'/>")))
    End Sub

    <Fact>
    Public Sub Map_and_template_checks()
        ' A valid map answers with the literal text "Ok.".
        Assert.Equal("Ok.", Ok(TestServer.Serve("ValidateWorkflowMap", "<Item type='Workflow Map' id='" & MapId & "'/>")).SelectSingleNode("//Result").InnerText)
        Assert.NotNull(TestServer.Fault(TestServer.Serve("ValidateWorkflowMap", "<Item type='Workflow Map' id='C4FFFFFFFFFFFFFFFFFFFFFFFFFFFFFF'/>")))
        Assert.Equal("Ok.", Ok(TestServer.Serve("ApplyItem", "<Item type='Activity Template' action='ValidateActivityTemplate' id='C4000000000000000000000000000032'/>")).SelectSingleNode("//Result").InnerText)
        ' A reminder_count of 5 with a reminder_interval of 2 makes this template fail validation.
        ' The values are set back to 0 afterwards, but only if the assertion in between passes.
        Ok(Sql("UPDATE ACTIVITY_TEMPLATE SET reminder_count=5, reminder_interval=2 WHERE id='C4000000000000000000000000000033'"))
        Assert.NotNull(TestServer.Fault(TestServer.Serve("ApplyItem", "<Item type='Activity Template' action='ValidateActivityTemplate' id='C4000000000000000000000000000033'/>")))
        Ok(Sql("UPDATE ACTIVITY_TEMPLATE SET reminder_count=0, reminder_interval=0 WHERE id='C4000000000000000000000000000033'"))
    End Sub

    <Fact>
    Public Sub Subflow_activity_runs_a_sub_process_and_closes_with_it()
        ' 'WF Sub' (db/3-mails.sql): Start -> Sub (subflow 'WF Simple') -> End
        Dim doc As String = AddDoc()
        ' The named start on this map leaves its process Pending. The next query finds its Sub
        ' activity and process.
        Ok(TestServer.Serve("StartNamedWorkflow", "<Item type='WF Doc' id='" & doc & "' typeId='" & DocTypeId & "' WorkflowMapId='D2000000000000000000000000000030'/>"))
        Dim row As XmlElement = CType(Ok(Sql("SELECT w.source_id pid, a.id FROM WORKFLOW f, WORKFLOW_PROCESS_ACTIVITY w, ACTIVITY a WHERE f.source_id='" & doc & "' AND w.source_id=f.related_id AND w.related_id=a.id AND a.name='Sub'")).SelectSingleNode("//row"), XmlElement)
        Dim p As String = row("pid").InnerText, subAct As String = row("id").InnerText
        ' Starting the parent makes Sub Active and starts a sub-process. The sub-process is linked
        ' back to Sub through WORKFLOW_PROCESS.sub_of.
        Ok(TestServer.Serve("StartWorkflow", "<Item type='Workflow Process' id='" & p & "'/>"))
        Assert.Equal("Active", Activity(p, "Sub").Item("state").InnerText)
        ' the sub-process of the map 'WF Simple', started on the same item
        Dim sp As String = Field("SELECT id FROM WORKFLOW_PROCESS WHERE sub_of='" & subAct & "'")
        Assert.Equal("Active", Field("SELECT state FROM WORKFLOW_PROCESS WHERE id='" & sp & "'"))
        ' The sub-process has its own Workflow row on the same doc.
        Assert.Equal(doc, Field("SELECT source_id FROM WORKFLOW WHERE related_id='" & sp & "'"))
        ' the vote on its Review closes the sub-process, which completes Sub and so the parent process
        ' (Sub's path out named with an &)
        Ok(Sql("UPDATE WORKFLOW_PROCESS_PATH SET name='Done &amp; go' WHERE source_id='" & subAct & "'"))
        ' The sub-process's own Review activity is voted on, not the parent's.
        Dim review As String = Activity(sp, "Review").Item("id").InnerText
        Ok(Vote(review, PathOut(review)))
        Assert.Equal("Closed", Field("SELECT state FROM WORKFLOW_PROCESS WHERE id='" & sp & "'"))
        Assert.Equal("Closed", Activity(p, "Sub").Item("state").InnerText)
        Assert.Equal("Closed", Field("SELECT state FROM WORKFLOW_PROCESS WHERE id='" & p & "'"))
        ' cancelling a sub-process completes Sub too
        Ok(TestServer.Serve("StartNamedWorkflow", "<Item type='WF Doc' id='" & doc & "' typeId='" & DocTypeId & "' WorkflowMapId='D2000000000000000000000000000030'/>"))
        ' The Pending filter picks the new run's Sub, not the Sub already closed above.
        row = CType(Ok(Sql("SELECT w.source_id pid, a.id FROM WORKFLOW f, WORKFLOW_PROCESS_ACTIVITY w, ACTIVITY a WHERE f.source_id='" & doc & "' AND w.source_id=f.related_id AND w.related_id=a.id AND a.name='Sub' AND a.state='Pending'")).SelectSingleNode("//row"), XmlElement)
        p = row("pid").InnerText : subAct = row("id").InnerText
        Ok(TestServer.Serve("StartWorkflow", "<Item type='Workflow Process' id='" & p & "'/>"))
        Ok(Sql("UPDATE WORKFLOW_PROCESS_PATH SET name='Done &amp; go' WHERE source_id='" & subAct & "'"))
        ' Cancelling the sub-process, found through sub_of, still ends Sub as Closed rather than
        ' Cancelled.
        Ok(TestServer.Serve("CancelWorkflow", "<Item type='Workflow Process' id='" & Field("SELECT id FROM WORKFLOW_PROCESS WHERE sub_of='" & subAct & "'") & "'/>"))
        Assert.Equal("Closed", Activity(p, "Sub").Item("state").InnerText)
    End Sub

    <Fact>
    Public Sub GetAssignedTasks_lists_project_activities_and_actions()
        ' db/5-tasks.sql: an Active Project with an Activity2 assigned to the user, and an FMEA Action the user owns, reached from a DFMEA
        Dim user As String = PlainUser()
        ' The fresh user's identity is used both as the Activity2 assignee and as the FMEA Action
        ' owner.
        Dim identity As String = Field("SELECT id FROM [IDENTITY] WHERE name='" & user & "'")
        Dim num As String = "p" & Uniq()
        Dim project As String = CType(Ok(TestServer.Aml("<Item type='Project' action='add'><project_number>" & num & "</project_number></Item>")).SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
        ' Promotes the new project to Active.
        Ok(TestServer.Aml("<Item type='Project' id='" & project & "' action='promoteItem'><state>Active</state></Item>"))
        ' proj_num ties the Activity2 to the project. Its assignment to the identity puts it in
        ' the user's task list, and its message is shown as the eighth cell of its row.
        Dim activity As String = CType(Ok(TestServer.Aml("<Item type='Activity2' action='add'><proj_num>" & num & "</proj_num><message>plan it</message>" &
            "<Relationships><Item type='Activity2 Assignment' action='add'><related_id>" & identity & "</related_id></Item></Relationships></Item>")).SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
        ' A single nested add builds the chain from DFMEA down through item, function,
        ' characteristic, failure mode, cause and control to an FMEA Action owned by the identity.
        ' The id kept is the top DFMEA, which the grid reports as the action's source.
        Dim dfmea As String = CType(Ok(TestServer.Aml("<Item type='DFMEA' action='add'><name>f" & Uniq() & "</name><Relationships><Item type='DFMEA DFMEA Item' action='add'><related_id>" &
            "<Item type='DFMEA Item' action='add'><Relationships><Item type='DFMEA Item DFMEA Function' action='add'><related_id><Item type='DFMEA Function' action='add'><Relationships>" &
            "<Item type='DFMEA Function Characteristic' action='add'><related_id><Item type='Characteristic' action='add'/></related_id><Relationships><Item type='Char FMEA Failure Mode' action='add'><related_id>" &
            "<Item type='FMEA Failure Mode' action='add'><Relationships><Item type='FMEA Failure Mode FMEA Cause' action='add'><related_id><Item type='FMEA Cause' action='add'><Relationships>" &
            "<Item type='FMEA Cause FMEA Control' action='add'><related_id><Item type='FMEA Control' action='add'><Relationships><Item type='FMEA Control FMEA Action' action='add'><related_id>" &
            "<Item type='FMEA Action' action='add'><owned_by_id>" & identity & "</owned_by_id><milestone_name>fix it</milestone_name></Item>" &
            "</related_id></Item></Relationships></Item></related_id></Item></Relationships></Item></related_id></Item></Relationships></Item></related_id></Item></Relationships></Item>" &
            "</Relationships></Item></related_id></Item></Relationships></Item></related_id></Item></Relationships></Item>")).SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
        Dim action As String = Field("SELECT id FROM FMEA_ACTION WHERE owned_by_id='" & identity & "'")
        ' Asks for project and action tasks only, with no workflow tasks, in Both view mode.
        Dim body As String = "<params><workflowTasks>0</workflowTasks><projectTasks>1</projectTasks><actionTasks>1</actionTasks><inBasketViewMode>Both</inBasketViewMode></params>"
        Dim grid As New XmlDocument()
        ' The grid comes back as XML text inside the Result Item. It is parsed into its own
        ' document before it is queried.
        grid.LoadXml(Ok(TestServer.Serve("GetAssignedTasks", body, user)).SelectSingleNode("//Result/Item").InnerText)
        ' One row for the Activity2 and one for the FMEA Action.
        Assert.Equal(2, grid.SelectNodes("//tr").Count)
        Assert.Equal(project, grid.SelectSingleNode("//tr[@id='" & activity & "']/userdata[@key='projectID']/@value").Value)
        ' td indexes in XPath start at 1, so td[8] is the eighth cell.
        Assert.Equal("plan it", grid.SelectSingleNode("//tr[@id='" & activity & "']/td[8]").InnerText)
        Assert.Equal(dfmea, grid.SelectSingleNode("//tr[@id='" & action & "']/userdata[@key='actionSourceID']/@value").Value)
        Assert.Equal("fix it", grid.SelectSingleNode("//tr[@id='" & action & "']/userdata[@key='itemName']/@value").Value)
        ' a name with quotes and tags, and a keyed_name of 32 characters that is not the id
        Dim keyed As String = ("k" & Uniq()).PadRight(32, "k"c)
        ' The doubled quotes are VB escapes for literal quote characters. &lt; and &gt; reach the
        ' SQL as < and > through the XML body, so the stored name holds quotes and a tag.
        Ok(Sql("UPDATE FMEA_ACTION SET milestone_name='fix ""it"" &lt;now&gt;', keyed_name='" & keyed & "' WHERE id='" & action & "'"))
        grid.LoadXml(Ok(TestServer.Serve("GetAssignedTasks", body, user)).SelectSingleNode("//Result/Item").InnerText)
        ' The grid must return the name exactly as stored, with its quotes and angle brackets.
        Assert.Equal("fix ""it"" <now>", grid.SelectSingleNode("//tr[@id='" & action & "']/userdata[@key='itemName']/@value").Value)
        ' The fourth cell shows the 32-character keyed_name, which has the same length as an id
        ' but is not the action's id.
        Assert.Equal(keyed, grid.SelectSingleNode("//tr[@id='" & action & "']/td[4]").InnerText)
        ' another user's inbox shows neither
        grid.LoadXml(Ok(TestServer.Serve("GetAssignedTasks", body, PlainUser())).SelectSingleNode("//Result/Item").InnerText)
        Assert.Equal(0, grid.SelectNodes("//tr").Count)
    End Sub
End Class
