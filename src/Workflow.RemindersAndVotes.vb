' Runs the time-driven and vote-related steps of a workflow engine directly against the database.
' The steps are a reminder/due pass over open activity assignments, dispatch of methods bound to
' activity events, a password or e-signature check for votes, and starting an item's default
' workflow. The entry points take a request DOM and write their outcome into a shared responseDom.
' Nested calls such as ExecuteActivityMethods, WorkflowEmail, InstantiateWorkflow, GetItem and
' ApplyItem write into that same document. Values needed later are read out or cloned before the
' next call overwrites it, and several calls are followed by a fault check before the code
' continues. Small helpers turn type names into table names, count dataset rows and copy
' non-system columns into item XML.
Imports System.Text.RegularExpressions
Imports Aras.IOM

Partial Public Class Workflow
    Inherits Aras.Server.Core.CCProxy

#Region "Reminder methods"

    ''' <summary>
    ''' Scans open, enabled assignments of Active activities that have an active_date and belong to
    ''' a workflow process. Each row may get one on_remind round and one on_due round. itemDom is
    ''' not read. The pass ends with an "Ok" response unless an on_due step faults. That stops the
    ''' scan mid-way with the error left in responseDom, and updates already written for earlier
    ''' rows stay.
    ''' </summary>
    Public Sub ExecuteReminders(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        Dim activityItem As System.Xml.XmlElement
        Dim itemTypeID As String
        Dim workflowsID As String
        Dim activityID As String
        Dim expectedDuration As Double
        Dim activityAssignmentsID As String
        Dim queryString As String
        Dim conn As InnovatorDatabase
        Dim rs As InnovatorDataSet
        Dim rs_reminders As InnovatorDataSet
        Dim eventDom As System.Xml.XmlDocument
        Dim remindTime As DateTime
        Dim vMsg As String
        Dim errorDescription As String
        Dim remindItemString As String
        Dim dueItemString As String
        Dim reminders_sent As Int32
        Dim is_overdue As String
        Dim dueTime As DateTime
        Dim errorDetail As String

        ' The Activity item type is looked up by name from cache, and its id is passed to
        ' ExecuteServerEvent as the item type for both events. If it is missing, the pass ends
        ' with error 1 before any query runs.
        activityItem = GetItemTypeFromCache("Activity", "name")

        If activityItem Is Nothing Then
            errorDescription = CCO.ErrorLookup.Lookup("ExecuteEscalations_FailGetActivityItemType")
            vMsg = "Workflow: ExecuteReminders: " & errorDescription
            SetErrorMessage(responseDom, 1, errorDescription, vMsg)
            Exit Sub
        End If

        itemTypeID = activityItem.GetAttribute("id")
        conn = Me.InnDatabase

        ' One scratch DOM is reused for every event, and each LoadXml replaces its whole content.
        eventDom = CCO.XML.CreateXMLDocument

        ' sqlNull wraps the nullable numeric columns, so NULL durations, intervals and counts read
        ' as 0. With reminder_count 0 the check reminders_sent < 0 never holds, so only the due
        ' check can fire. The joins keep only activities linked through WORKFLOW_PROCESS_ACTIVITY
        ' to a process that a WORKFLOW row points at.
        queryString = " SELECT a.id aid, aa.id aaid, a.active_date, aa.is_overdue, " & conn.sqlNull & "(a.expected_duration,0) expected_duration, " & conn.sqlNull & "(a.reminder_interval,0) reminder_interval, " & conn.sqlNull & "(a.reminder_count,0) reminder_count, " & conn.sqlNull & "(aa.reminders_sent,0) reminders_sent " & _
            " FROM " & Me.InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " aa, " _
                                & Me.InnDatabase.GetTableName("ACTIVITY") & " a, " _
                                & Me.InnDatabase.GetTableName("WORKFLOW") & " w," _
                                & Me.InnDatabase.GetTableName("WORKFLOW_PROCESS") & " wp, " _
                                & Me.InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " wpa " _
                & " WHERE aa.source_id=a.id AND aa.closed_on IS NULL " _
                & "   AND (wpa.related_id=a.id AND wpa.source_id=wp.id AND w.related_id=wp.id) " _
                & "   AND a.active_date IS NOT NULL AND aa.is_disabled='0' AND a.state='Active'"

        rs = conn.ExecuteSelect(queryString)
        While Not rs.Eof
            reminders_sent = CInt(rs("reminders_sent"))
            ' Reminders are spaced reminder_interval days apart and end at the due date. With
            ' expected_duration 10, reminder_count 3 and reminder_interval 2, the first
            ' reminder falls on day 4 (10 - 3*2), then day 6 and day 8 as reminders_sent
            ' rises. Once reminders_sent equals reminder_count, no more reminders fire. CInt
            ' truncates the fractional days.
            expectedDuration = CInt(rs("expected_duration")) - (CInt(rs("reminder_count")) - reminders_sent) * CInt(rs("reminder_interval"))
            ' Worked number: with the values in the comment above and reminders_sent 0, the offset
            ' is 4 days, so remindTime is active_date plus 4. If reminder_count times interval
            ' exceeds the duration, the offset is negative and the remind date falls before
            ' activation.
            remindTime = DateAdd(DateInterval.Day, expectedDuration, CDate(rs("active_date")))
            activityID = CStr(rs("aid"))
            activityAssignmentsID = CStr(rs("aaid"))

            ' get workflows, which is current for activity
            queryString = " SELECT id " _
                & " FROM " & Me.InnDatabase.GetTableName("WORKFLOW_PROCESS") _
                & " WHERE id=(" _
                & "   SELECT source_id " _
                & "   FROM " & Me.InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & "" _
                & "   WHERE related_id='" & Replace(activityID, "'", "''") & "')"

            rs_reminders = conn.ExecuteSelect(queryString)

            If Not rs_reminders.Eof Then
                workflowsID = CStr(rs_reminders("id"))

                ' A negative day difference means the remind date is strictly before today, so a
                ' reminder dated today fires on a later run. reminders_sent is read once per row,
                ' so at most one reminder goes out per assignment per run, and a backlog catches
                ' up one per pass.
                If DateDiff(DateInterval.Day, DateAndTime.Today, remindTime) < 0 And reminders_sent < CInt(rs("reminder_count")) Then
                    'fire on remind event, resend reminder email
                    remindItemString = "<Item type='Activity' id='" & System.Security.SecurityElement.Escape(activityID) & "' />"
                    eventDom.LoadXml(remindItemString)

                    ' Results of the on_remind server event and activity methods are not checked.
                    ' responseDom is reset next, so any fault they left is discarded, and the
                    ' email and counter update still happen.
                    Me.ExecuteServerEvent(eventDom, responseDom, itemTypeID, "on_remind", False)
                    Me.ExecuteActivityMethods(activityID, "on_remind", activityAssignmentsID, "", responseDom)

                    responseDom.LoadXml("<empty />")
                    Me.WorkflowEmail("on_remind", conn, activityID, workflowsID, activityAssignmentsID, "", "")

                    ' The increment reads the row's own reminders_sent in a subquery. Each sent
                    ' reminder therefore moves the next computed remindTime later by one
                    ' reminder_interval, as the schedule above describes.
                    queryString = " UPDATE " & Me.InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " SET reminders_sent=(" _
                        & "   SELECT reminders_sent+1 " _
                        & "   FROM " & Me.InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & "   WHERE id='" & Replace(activityAssignmentsID, "'", "''") & "') WHERE id='" & Replace(activityAssignmentsID, "'", "''") & "'"

                    conn.ExecuteSQL(queryString)
                End If

                ' is_overdue '0' means the due round has not run for this assignment. It is set to
                ' '1' below, so on_due fires once per assignment.
                is_overdue = CStr(rs("is_overdue"))

                ' Due date is active_date plus expected_duration days. With duration 10 the due
                ' date is day 10, and the strict "< 0" test first passes on a run made on day 11.
                dueTime = DateAdd(DateInterval.Day, CInt(rs("expected_duration")), CDate(rs("active_date")))

                If DateDiff(DateInterval.Day, DateAndTime.Today, dueTime) < 0 And is_overdue = "0" Then
                    'Fire due event
                    dueItemString = "<Item type='Activity' id='" & System.Security.SecurityElement.Escape(activityID) & "' />"
                    eventDom.LoadXml(dueItemString)

                    ' Unlike on_remind, a failed on_due server event aborts the whole scan with
                    ' error 6 wrapping the event's own fault detail. Both datasets are closed
                    ' before leaving.
                    If Not Me.ExecuteServerEvent(eventDom, responseDom, itemTypeID, "on_due", False) Then
                        errorDetail = CCO.ErrorLookup.Lookup("ExecuteReminders_OnDueServerEventFailedDetail", Me.GetFaultDetails(responseDom))
                        Me.SetErrorMessage(responseDom, 6, errorDetail, "Workflow: ExecuteReminders: " & Me.GetFaultString(responseDom))
                        rs_reminders.Close()
                        rs.Close()
                        Exit Sub
                    End If

                    Me.ExecuteActivityMethods(activityID, "on_due", activityAssignmentsID, "", responseDom)

                    ' A fault from the on_due activity methods also aborts. The email is not sent
                    ' and is_overdue stays '0', so the same assignment is tried again on the next
                    ' run.
                    If Me.HasFault(responseDom, True) Then
                        rs_reminders.Close()
                        rs.Close()
                        Exit Sub
                    End If

                    Me.WorkflowEmail("on_due", conn, activityID, workflowsID, activityAssignmentsID, "", "")

                    queryString = " UPDATE " & Me.InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " SET is_overdue='1' " _
                        & " WHERE id='" & Replace(activityAssignmentsID, "'", "''") & "'"

                    conn.ExecuteSQL(queryString)
                End If

            End If
            ' The inner dataset is opened and closed once per outer row.
            rs_reminders.Close()

            rs.MoveNext()
        End While
        rs.Close()

        ' Replaces whatever the last event or email call left in responseDom.
        CCO.XML.MakeResponseMessage(responseDom, "Ok")
    End Sub

#End Region

    ''' <summary>
    ''' Public entry that passes an empty Path. Path only reaches the item when eventName is
    ''' "on_vote".
    ''' </summary>
    Public Sub ExecuteActivityMethods(ByRef ActivityId As String, ByRef eventName As String, ByRef assignmentID As String, ByRef toAssignmentID As String, ByRef responseDom As System.Xml.XmlDocument)
        ' Redirect to the internal overload without a vote path
        ExecuteActivityMethods(ActivityId, eventName, assignmentID, toAssignmentID, "", responseDom)
    End Sub

    ''' <summary>
    ''' Loads the activity and checks several gates, each with its own error code 1 to 7. It then
    ''' copies the activity item into a fresh DOM tagged with the event details. Finally it runs
    ''' each Method linked through ACTIVITY_METHOD for this event in query order, stopping at the
    ''' first one that fails. On success, responseDom holds whatever the last method left there.
    ''' </summary>
    Friend Sub ExecuteActivityMethods(ByRef ActivityId As String, ByRef eventName As String, ByRef assignmentID As String, ByRef toAssignmentID As String, ByRef Path As String, ByRef responseDom As System.Xml.XmlDocument)
        Dim conn As InnovatorDatabase
        Dim workflowID As String
        Dim errorDescription As String
        Dim vMsg As String
        Dim queryString As String
        Dim errorDetail As String
        Dim scopedFaultMessage As String
        Dim rs As InnovatorDataSet
        Dim docNode As System.Xml.XmlElement
        Dim itemDom As System.Xml.XmlDocument

        conn = Me.InnDatabase
        queryString = "SELECT state FROM ACTIVITY WHERE id='" & Replace(ActivityId, "'", "''") & "'"
        rs = conn.ExecuteSelect(queryString)

        If rs.Eof Then
            errorDescription = CCO.ErrorLookup.Lookup("ExecuteActivityMethods_FailGetActivity")
            vMsg = "Workflow: ExecuteActivityMethods: No Activity found"
            rs.Close()
            Me.SetErrorMessage(responseDom, 1, errorDescription, vMsg)
            Exit Sub
        End If

        ' on_assign and on_activate are allowed whatever the activity's state; every other event
        ' requires state Active, else error 2.
        If CStr(rs("state")) <> "Active" And eventName <> "on_assign" And eventName <> "on_activate" Then
            errorDescription = CCO.ErrorLookup.Lookup("ExecuteActivityMethods_ActivityNotActive")
            vMsg = "Workflow: ExecuteActivityMethods: " & errorDescription
            Me.SetErrorMessage(responseDom, 2, errorDescription, vMsg)
            rs.Close()
            Exit Sub
        End If

        rs.Close()

        'check WorkflowProcess state, not to execute expression on a workflow that is finished
        queryString = " SELECT id, locked_by_id, state " _
            & " FROM " & Me.InnDatabase.GetTableName("WORKFLOW_PROCESS") & "" _
            & " WHERE id=(" _
            & "   SELECT source_id " _
            & "   FROM " & Me.InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & "" _
            & "   WHERE related_id='" & Replace(ActivityId, "'", "''") & "')"

        rs = conn.ExecuteSelect(queryString)

        If rs.Eof Then
            errorDescription = CCO.ErrorLookup.Lookup("ExecuteActivityMethods_FailGetWorkflowProcess")
            vMsg = "Workflow: ExecuteActivityMethods: " & errorDescription
            Me.SetErrorMessage(responseDom, 3, errorDescription, vMsg)
            rs.Close()
            Exit Sub
        Else
            workflowID = CStr(rs("id"))
        End If

        If CStr(rs("state")) <> "Active" Then
            errorDescription = CCO.ErrorLookup.Lookup("ExecuteActivityMethods_WorkflowProcessNotActive")
            vMsg = "Workflow: ExecuteActivityMethods: " & errorDescription
            Me.SetErrorMessage(responseDom, 4, errorDescription, vMsg)
            rs.Close()
            Exit Sub
        End If

        If Not rs.IsNull("locked_by_id") Then
            errorDescription = CCO.ErrorLookup.Lookup("ExecuteActivityMethods_WorkflowProcessLocked")
            vMsg = "Workflow: ExecuteActivityMethods: " & errorDescription
            Me.SetErrorMessage(responseDom, 5, errorDescription, vMsg)
            rs.Close()
            Exit Sub
        End If

        rs.Close()

        ' Fetches the full Activity into responseDom. Its Item is copied into a separate document
        ' at the next steps, so methods writing to responseDom do not alter the item they receive.
        CCO.GetItem.GetSingleItem("Activity", ActivityId, responseDom)

        If Me.HasFault(responseDom, False) Then
            errorDetail = CCO.ErrorLookup.Lookup("ExecuteActivityMethods_FailGetActivity")
            Me.SetErrorMessage(responseDom, 6, errorDetail, "Workflow: ExecuteActivityMethods: " & errorDetail)
            Exit Sub
        End If

        itemDom = CreateXMLDocument()
        itemDom.LoadXml(responseDom.SelectSingleNode("//Item").OuterXml)

        docNode = itemDom.SelectSingleNode("//Item")

        ' set the requested event in the item DOM
        SetItemProperty(docNode, "WorkflowEvent", eventName)

        ' Event-specific properties: AssignmentId for all events except on_assign and on_activate,
        ' ToAssignmentId only for refuse, delegate and escalate, and Path only for on_vote.
        ' Methods therefore see only the fields relevant to the event.
        If Not (eventName = "on_assign" Or eventName = "on_activate") Then
            SetItemProperty(docNode, "AssignmentId", assignmentID)
        End If

        If (eventName = "on_refuse" Or eventName = "on_delegate" Or eventName = "on_escalate") Then
            SetItemProperty(docNode, "ToAssignmentId", toAssignmentID)
        End If

        If eventName = "on_vote" Then
            SetItemProperty(docNode, "Path", Path)
        End If

        ' execute the associated methods (if any)
        queryString = " SELECT met.name, met.id, am.event " _
            & " FROM " & Me.InnDatabase.GetTableName("METHOD") & " met, " & Me.InnDatabase.GetTableName("ACTIVITY_METHOD") _
            & " am  WHERE am.source_id='" & Replace(ActivityId, "'", "''") & "' " _
            & " AND am.related_id=met.id AND am.event='" & Replace(eventName, "'", "''") & "'"


        rs = conn.ExecuteSelect(queryString)

        While Not rs.Eof
            ' Each method gets the same prepared item and the shared responseDom. A False return
            ' becomes error 7 wrapping the method's fault, and later methods do not run.
            If Not Me.ExecuteMethodByName(itemDom, responseDom, CStr(rs("name")), True) Then
                scopedFaultMessage = "Workflow: ExecuteActivityMethods: " & Me.GetFaultString(responseDom)
                Me.SetErrorMessage(responseDom, 7, Me.GetFaultDetails(responseDom), scopedFaultMessage)
                rs.Close()
                Exit Sub
            End If
            rs.MoveNext()
        End While

        rs.Close()

        itemDom = Nothing
    End Sub

    ''' <summary>
    ''' Copies each non-NULL column of the dataset's current row into node as a lowercase-named
    ''' property. Columns matching Constants.systemProperties are skipped, except managed_by_id,
    ''' which is kept. An empty dataset is a no-op, and the current row is not moved.
    ''' </summary>
    Public Sub FillNodeWithNonSystemProps(ByRef rs As InnovatorDataSet, ByRef node As System.Xml.XmlElement)
        Dim propName As String
        Dim i As Integer
        Dim managedByCheck As New Regex("^managed_by_id$", RegexOptions.IgnoreCase)

        If rs.Eof Then Return

        For i = 0 To rs.FieldCount - 1
            propName = LCase(rs.GetName(i))
            If Not Constants.systemProperties.IsMatch(propName) Or managedByCheck.IsMatch(propName) Then
                If Not rs.IsNull(i) Then
                    Me.SetItemProperty(node, propName, CStr(rs.Item(i)))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uppercases the name and turns spaces into underscores, so "Workflow Process" becomes
    ''' "WORKFLOW_PROCESS". Other characters pass through unchanged.
    ''' </summary>
    Public Function MakeTblNameFromTypeName(ByRef tbl_name As String) As String
        Dim rc As String

        rc = UCase(tbl_name)
        rc = Replace(rc, " ", "_")

        MakeTblNameFromTypeName = rc
    End Function

    ''' <summary>
    ''' Counts rows by walking from the first row to the end, then rewinds to the first row so the
    ''' caller can read it. An empty dataset returns 0 without moving. Int16 caps the count at
    ''' 32767.
    ''' </summary>
    Public Function GetRecordsCount(ByRef rs As InnovatorDataSet) As Int16
        Dim cnt As Int16 = 0

        Dim rc As Int16 = 0
        If (Not rs.Eof) Then
            rs.MoveFirst()
            While Not rs.Eof
                rc += 1
                rs.MoveNext()
            End While
            rs.MoveFirst()
        End If
        cnt = rc
        Return cnt
    End Function

    ''' <summary>
    ''' Returns the id of the single WORKFLOW_MAP marked is_default='1' in ALLOWED_WORKFLOW for the
    ''' item type, or "" if none exists. If more than one is marked, it sets error 1 and also
    ''' returns "". Callers must therefore inspect responseDom to tell "no default" from
    ''' "ambiguous".
    ''' </summary>
    Public Function GetDefaultWorkflow(ByRef conn As InnovatorDatabase, ByRef ItemTypeID As String, ByRef responseDom As System.Xml.XmlDocument) As String
        Dim rs_workflows As InnovatorDataSet
        Dim queryString As String
        Dim scopeErrorDescription As String
        Dim scopedFaultMessage As String

        Dim result As String = ""

        ' get default workflowID for the item type
        queryString = " SELECT id " _
                             & " FROM " & Me.InnDatabase.GetTableName("WORKFLOW_MAP") & "" _
                             & " WHERE id IN (" _
                             & "   SELECT related_id " _
                             & "   FROM " & Me.InnDatabase.GetTableName("ALLOWED_WORKFLOW") & "" _
                             & "   WHERE source_id='" & Replace(ItemTypeID, "'", "''") & "' AND is_default='1')"

        rs_workflows = conn.ExecuteSelect(queryString)

        If Not rs_workflows.Eof Then
            If Me.GetRecordsCount(rs_workflows) > 1 Then
                scopeErrorDescription = CCO.ErrorLookup.Lookup("GetDefaultWorkflow_MoreThenOneDefaultWorkflow")
                scopedFaultMessage = "Workflow: GetDefaultWorkflow: " & scopeErrorDescription
                Me.SetErrorMessage(responseDom, 1, scopeErrorDescription, scopedFaultMessage)
                Return result
            End If
            ' GetRecordsCount rewound the dataset, so this reads the first and only row.
            result = CStr(rs_workflows("id"))
        End If
        rs_workflows.Close()
        rs_workflows = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Compares the Item's incoming attribute with the current user's stored password or esignature
    ''' column, chosen by mode. A match answers "pass", anything else "fail". A missing Item,
    ''' attribute, user row or stored value gives error codes 1 to 6 instead of a verdict.
    ''' </summary>
    Public Sub ValidateVote(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        Dim itemNode As System.Xml.XmlElement
        Dim incoming As String
        Dim mode As String
        Dim scopedFaultMessage As String
        Dim scopeErrorDescription As String
        Dim sql As String
        Dim rs As InnovatorDataSet
        Dim conn As InnovatorDatabase
        Dim errorDescription As String
        Dim errorDescCantDo As String
        Dim errorDetail As String

        conn = Me.InnDatabase
        itemNode = itemDom.SelectSingleNode("//Item")
        If itemNode Is Nothing Then
            errorDescCantDo = CCO.ErrorLookup.Lookup("ValidateVote_itemNotInDom")
            scopedFaultMessage = "Workflow: ValidateVote: SelectSingleNode of Item returned Nothing."
            Me.SetErrorMessage(responseDom, 1, errorDescCantDo, scopedFaultMessage)
            Exit Sub
        End If

        incoming = itemNode.GetAttribute("incoming")
        If incoming = "" Then
            errorDescription = CCO.ErrorLookup.Lookup("ValidateVote_InternalError")
            scopeErrorDescription = "Workflow: ValidateVote: 'incoming' attribute expected"
            Me.SetErrorMessage(responseDom, 2, errorDescription, scopeErrorDescription)
            Exit Sub
        End If

        mode = itemNode.GetAttribute("mode")
        If mode = "" Then
            errorDescription = CCO.ErrorLookup.Lookup("ValidateVote_InternalError")
            scopeErrorDescription = "Workflow: ValidateVote: 'mode' attribute expected"
            Me.SetErrorMessage(responseDom, 3, errorDescription, scopeErrorDescription)
            Exit Sub
        End If

        sql = "SELECT "

        ' Only the two fixed column names can enter the SQL; any other mode is rejected with error
        ' 4. The select thus has exactly one column, read by index 0 below.
        If mode = "password" Then
            sql = sql + " password "
        ElseIf mode = "esignature" Then
            sql = sql + " esignature "
        Else
            errorDescription = CCO.ErrorLookup.Lookup("ValidateVote_InternalError")
            scopeErrorDescription = "Workflow: ValidateVote: invalid mode: " & mode
            Me.SetErrorMessage(responseDom, 4, errorDescription, scopeErrorDescription)
            Exit Sub
        End If

        sql = sql + " FROM " & Me.InnDatabase.GetTableName("USER") & " WHERE id ='" & Replace(Me.GetUserID, "'", "''") & "'"

        rs = conn.ExecuteSelect(sql)
        If rs.Eof Then
            errorDescCantDo = CCO.ErrorLookup.Lookup("ValidateVote_InternalError")
            scopedFaultMessage = "Workflow: ValidateVote: User does not exist in database"
            Me.SetErrorMessage(responseDom, 5, errorDescCantDo, scopedFaultMessage)
            Exit Sub
        End If

        ' A NULL stored value is reported as error 6 rather than "fail", so a user who has no
        ' password or signature is told apart from a wrong entry.
        If rs.IsNull(0) Then
            errorDetail = CCO.ErrorLookup.Lookup("ValidateVote_InternalError")
            scopedFaultMessage = "Workflow: ValidateVote: User does not have a " & mode & " in the database"
            Me.SetErrorMessage(responseDom, 6, errorDetail, scopedFaultMessage)
            Exit Sub
        Else
            If CStr(rs.Item(0)) = incoming Then
                CCO.XML.MakeResponseMessage(responseDom, "pass")
            Else
                CCO.XML.MakeResponseMessage(responseDom, "fail")
            End If
        End If
        rs.Close()
    End Sub

    ''' <summary>
    ''' The request needs id, type (the item type name) and typeId (the item type id). typeId
    ''' selects the default map and becomes source_type of the new Workflow relationship.
    ''' </summary>
    Public Sub StartDefaultWorkflow(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        '<Item type='itemtype' id='itemid' />
        Dim conn As InnovatorDatabase = Me.InnDatabase
        Dim itemNode As System.Xml.XmlElement
        Dim itemID, itemTypeID As System.Xml.XmlAttribute
        Dim leveledResponseNode As System.Xml.XmlElement
        Dim leveledResponseDom As System.Xml.XmlElement
        Dim itemWorkflowMapID As String
        Dim strResponse As String
        Dim vMsg As String
        Dim errorDescCantDo As String
        Dim targetItemTypeID As System.Xml.XmlAttribute
        Dim errorDesc As String

        ' DirectCast of Nothing stays Nothing, so a missing Item is caught by the next check.
        ' Every input error in this method uses code -1.
        itemNode = DirectCast(itemDom.SelectSingleNode("//Item"), System.Xml.XmlElement)

        If itemNode Is Nothing Then
            errorDescCantDo = CCO.ErrorLookup.Lookup("StartDefaultWorkflow_itemNotInDom")
            vMsg = "Workflow: StartDefaultWorkflow: Tag Item expected"
            Me.SetErrorMessage(responseDom, -1, errorDescCantDo, vMsg)
            Exit Sub
        End If

        itemID = itemNode.Attributes.GetNamedItem("id")
        If itemID Is Nothing Then
            errorDesc = CCO.ErrorLookup.Lookup("StartDefaultWorkflow_InternalError")
            vMsg = "Workflow: StartDefaultWorkflow: Tag Item Id expected"
            Me.SetErrorMessage(responseDom, -1, errorDesc, vMsg)
            Exit Sub
        End If

        itemTypeID = itemNode.Attributes.GetNamedItem("type")
        If itemTypeID Is Nothing Then
            errorDesc = CCO.ErrorLookup.Lookup("StartDefaultWorkflow_InternalError")
            vMsg = "Workflow: StartDefaultWorkflow: Tag Item Type expected"
            Me.SetErrorMessage(responseDom, -1, errorDesc, vMsg)
            Exit Sub
        End If

        targetItemTypeID = itemNode.Attributes.GetNamedItem("typeId")
        If targetItemTypeID Is Nothing Then
            errorDesc = CCO.ErrorLookup.Lookup("StartDefaultWorkflow_InternalError")
            vMsg = "Workflow: StartDefaultWorkflow: Tag Item Type ID expected"
            Me.SetErrorMessage(responseDom, -1, errorDesc, vMsg)
            Exit Sub
        End If

        ' The default map for the item type comes from cache; "" means none is configured.
        itemWorkflowMapID = CCO.Cache.GetDefaultWorkflowFromCache(targetItemTypeID.InnerText)
        If itemWorkflowMapID = "" Then
            errorDesc = CCO.ErrorLookup.Lookup("StartDefaultWorkflow_FailGetWorkflowMap")
            vMsg = "Workflow: StartDefaultWorkflow: No Default Workflow Map"
            Me.SetErrorMessage(responseDom, -1, errorDesc, vMsg)
            Exit Sub
        End If

        ' The caller's itemDom is overwritten with the envelope InstantiateWorkflow reads: the map
        ' id and the target Item. Attribute values are escaped so quotes or ampersands in ids
        ' cannot break the XML.
        itemDom.LoadXml("<initWF><WorkflowMap>" & System.Security.SecurityElement.Escape(itemWorkflowMapID) & "</WorkflowMap><Item type='" & System.Security.SecurityElement.Escape(itemTypeID.InnerText) & "' id='" & System.Security.SecurityElement.Escape(itemID.InnerText) & "' /></initWF>")
        Call Me.InstantiateWorkflow(itemDom, responseDom)

        ' Detach response from parsed DOM
        If Not Me.HasFault(responseDom, False) Then
            ' InstantiateWorkflow's response is cloned before responseDom is reused. The id of its
            ' Item replaces the map id in itemWorkflowMapID and becomes related_id of the
            ' relationship added below.
            leveledResponseDom = DirectCast(responseDom.DocumentElement.CloneNode(True), System.Xml.XmlElement)
        Else
            Me.SetErrorMessage(responseDom, 1, Me.GetFaultDetails(responseDom), "Workflow: StartDefaultWorkflow: " & Me.GetFaultString(responseDom))
            Exit Sub
        End If
        leveledResponseNode = DirectCast(leveledResponseDom.SelectSingleNode("//Item"), System.Xml.XmlElement)
        itemWorkflowMapID = leveledResponseNode.GetAttribute("id")

        ' A levels='0' fetch of the target item. A fault here ends the method with GetItem's fault
        ' left in responseDom. The cloned result is only tested for Nothing.
        itemDom.LoadXml("<Item type='" & System.Security.SecurityElement.Escape(itemTypeID.InnerText) & "' id='" & System.Security.SecurityElement.Escape(itemID.InnerText) & "' levels='0' />")
        Me.GetItem(itemDom, responseDom)

        If Me.HasFault(responseDom, False) Then
            Exit Sub
        End If

        leveledResponseDom = DirectCast(responseDom.DocumentElement.CloneNode(True), System.Xml.XmlElement)
        If leveledResponseDom Is Nothing Then
            errorDescCantDo = CCO.ErrorLookup.Lookup("StartDefaultWorkflow_itemNotInDom")
            vMsg = "Workflow: StartDefaultWorkflow: Item not found"
            Me.SetErrorMessage(responseDom, 1, errorDescCantDo, vMsg)
            Exit Sub
        End If

        ' Adds the Workflow relationship with the item as source, the id returned by
        ' InstantiateWorkflow as related, and typeId as source_type. ApplyItem's response is the
        ' method's final outcome.
        strResponse = "<Item type='Workflow' action='add'><source_id>" & System.Security.SecurityElement.Escape(itemID.InnerText) & "</source_id><related_id>" & System.Security.SecurityElement.Escape(itemWorkflowMapID) & "</related_id><source_type>" & System.Security.SecurityElement.Escape(targetItemTypeID.InnerText) & "</source_type></Item>"
        itemDom.LoadXml(strResponse)
        Me.ApplyItem(itemDom, responseDom)
    End Sub

End Class
