Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports InnovatorAdmin


Partial Public Class Workflow
	Inherits Aras.Server.Core.CCProxy


	
	''' <summary>
	''' Moves every assignment of one activity to a new identity. The request must carry activityId
	''' and identityId attributes. Each failure writes a different error code: 1 means there is no
	''' Item, 2 no activity id, 3 no identity id, 4 the activity is not in the table, and 5 the
	''' activity is Closed. Success writes the Ok message.
	''' </summary>
	Public Sub ReAssignActivity(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)

		Dim strActivityID As String
		Dim strIdentityID As String

		Dim inDb As InnovatorDatabase = InnDatabase

		Dim Item As System.Xml.XmlElement
		' The expression //Item picks only the first Item element anywhere in the request, so any
		' further Item elements are ignored.
		Item = itemDom.SelectSingleNode("//Item")

        If Item Is Nothing Then
            Dim errMsg As String
            errMsg = CCO.ErrorLookup.Lookup("ReAssignActivity_itemNotInDom")
            SetErrorMessage(responseDom, 1, errMsg, "Workflow: ReAssignActivity: SelectSingleNode of Item returned Nothing.")
            Return
        End If
		strActivityID = Item.GetAttribute("activityId")
		
		' GetAttribute returns an empty string when the attribute is absent, so a missing
		' activityId and an empty one both land here.
		If strActivityID = "" Then
            Dim errMsg As String
            errMsg = CCO.ErrorLookup.Lookup("ReAssignActivity_FailGetActivity")
            SetErrorMessage(responseDom, 2, errMsg, "Workflow: ReAssignActivity: Activity Id expected")
			Exit Sub
		End If
		strIdentityID = Item.GetAttribute("identityId")
		
		If strIdentityID = "" Then
            Dim errMsg As String
            ' This reuses the activity lookup key, so only code 3 and the detail text tell this
            ' failure apart from the activity-id failure.
            errMsg = CCO.ErrorLookup.Lookup("ReAssignActivity_FailGetActivity")
            SetErrorMessage(responseDom, 3, errMsg, "Workflow: ReAssignActivity: Identity Id expected")
            Exit Sub
		End If

		
		Dim Res As InnovatorDataSet
        Dim activityState As String
		Dim Sql As String
		
		Sql = " SELECT state " & _
		      " FROM " & InnDatabase.GetTableName("ACTIVITY") & _
		      " WHERE id='" & strActivityID.Replace("'", "''") & "'"
		
		Res = inDb.ExecuteSelect(Sql)
		
		' Eof right after the select means no ACTIVITY row has this id.
		If Res.Eof Then
            Dim errMsg As String
            errMsg = CCO.ErrorLookup.Lookup("ReAssignActivity_FailGetActivity")
            SetErrorMessage(responseDom, 4, errMsg, "Workflow: ReAssignActivity: Activity not found")
			Exit Sub
		End If

        ' Only the state of the first returned row is read.
        activityState = Res.Item("state")

        ' The comparison is exact, so only the literal value Closed blocks the change. Active,
        ' Pending or any other state goes on to the update.
        If activityState = "Closed" Then
            Dim errMsg As String
            errMsg = CCO.ErrorLookup.Lookup("ReAssignActivity_CantReAssignClosedActivity")
            SetErrorMessage(responseDom, 5, errMsg, "Workflow: ReAssignActivity: " & errMsg)
            Exit Sub
        End If
		
        Sql = " SELECT * " & _
              " FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & _
              " WHERE source_id='" & strActivityID.Replace("'", "''") & "'"
				
		' This result only decides whether the UPDATE runs; none of its columns are read.
		Res = inDb.ExecuteSelect(Sql)

		If (Not Res.Eof) Then
            'reassign
			
            Sql = " UPDATE " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & _
		          " SET related_id ='" & strIdentityID.Replace("'", "''") & "' " & _
		          " WHERE source_id='" & strActivityID.Replace("'", "''") & "'"
		
			' The UPDATE targets every row with this source_id. An activity with three assignments
			' ends with all three pointing at the same identity.
			inDb.ExecuteSQL(Sql)
			
		End If
		
		' Ok is written even when the activity had no assignment rows and nothing was changed.
		CCO.XML.MakeResponseMessage(responseDom, "Ok")
		
	End Sub
	
	''' <summary>
	''' Builds the in-basket for a user. One query finds open, enabled, non-automatic assignments
	''' held by the user's identities in Active, unlocked workflow processes. Rows whose attached
	''' versionable item is not the current generation are dropped. One Get then fetches
	''' configuration for all remaining activities. A second pass over the same rows appends each
	''' activity with its workflow, attached item, assignee, lock data and paths.
	''' </summary>
	Public Sub GetAssignedActivities(ByVal inDom As System.Xml.XmlDocument, ByVal outDom As System.Xml.XmlDocument)
		Dim OuterActivityNode As System.Xml.XmlElement
		Dim activityNode As System.Xml.XmlElement
		Dim activityID As String

        Dim strUserID As String

		Dim wflNameNode As System.Xml.XmlElement
		Dim wflAttachedIDNode As System.Xml.XmlElement
		Dim wflAttachedTypeNameNode As System.Xml.XmlElement
		Dim wflAttachedTypeIDNode As System.Xml.XmlElement
		Dim iconNode As System.Xml.XmlElement
		Dim assigneeNode As System.Xml.XmlElement
		Dim assignmentIdNode As System.Xml.XmlElement
		Dim innovatorDS As InnovatorDataSet
		Dim pathsDS As InnovatorDataSet
		Dim strSql As String
		Dim inDb As InnovatorDatabase = InnDatabase
        Dim identityList As String
		Dim bAccessibleActivity As Boolean
		Dim userIDNode As System.Xml.XmlNode
		Dim itemtypeNode As System.Xml.XmlElement
		Dim i As Integer
		Dim activityStatuses As ArrayList
		Dim activityIDs As String

		Dim activitiesExpression As String
		Dim configNode As System.Xml.XmlElement
		
		Dim AdlDom As System.Xml.XmlDocument
		Dim AdlResDom As System.Xml.XmlDocument
		
		Dim pathsSql As String
        Dim workflowID As String
		Dim wflPathItem As System.Xml.XmlElement
		Dim pathRelationship As System.Xml.XmlElement
		Dim tagNode As System.Xml.XmlElement
        Dim lockedByIDValue As String
        Dim lockedByKNValue As String
		
		Dim isAutoNode As System.Xml.XmlNode = inDom.SelectSingleNode("//inBasketViewMode")
        Dim viewMode As String

		' The view-mode tag is required; its text picks the state filter added to the SQL below.
		If isAutoNode Is Nothing Then
		    Dim errMsg As String
            errMsg = CCO.ErrorLookup.Lookup("GetAssignedActivities_InternalError")
            CCO.XML.SetErrorMessage(outDom, 1, errMsg, "Workflow: GetAssignedActivities: inBasketViewMode Tag expected")
			Exit Sub
		End If
		
		viewMode = isAutoNode.InnerText

		' A missing, empty or whitespace-only userID falls back to the id that
		' CCO.Utilities.GetUserID returns.
		userIDNode = inDom.SelectSingleNode("//userID")

		If userIDNode Is Nothing OrElse userIDNode.InnerText.Trim().Length = 0 Then
		    strUserID = CCO.Utilities.GetUserID()
		Else
		    strUserID = userIDNode.InnerText
		End If
		
		' Every activity is appended under the element returned here. The early exits below leave
		' outDom as this call made it.
		OuterActivityNode = CCO.XML.MakeBorders(outDom)
		
		' The result is pasted straight into the IN (...) clause, so it must already be in the
		' form that clause accepts.
		identityList = CCO.Utilities.GetIdentityListForUser(strUserID)
		

		
        ' The joins run from process to activity through WORKFLOW_PROCESS_ACTIVITY, and from
        ' process to attached item through WORKFLOW, whose source_id is the item and source_type
        ' its item type. ITEMTYPE supplies the type name and icon. DISTINCT still keeps one row
        ' per assignment because aa.id is selected, so an activity held through two of the user's
        ' identities gives two rows.
        strSql = " SELECT distinct act.id actid, aa.related_id assignee, itemwfl.source_id itemid," & _
                 "         itemwfl.source_type itemtypeid, item.name itemname," & _
                 "         item.open_icon icon, wfl.id wflid, wfl.name wflname," & _
                 "         aa.id assignmentID, aa.locked_by_id aa_locked_by_id," & _
                 "         (select keyed_name from " & CCO.DB.tblUser & " where id = aa.locked_by_id) aa_locked_by_kn " & _
                 " FROM " & InnDatabase.GetTableName("ITEMTYPE") & " item, " & InnDatabase.GetTableName("WORKFLOW") & _
                 " itemwfl," & InnDatabase.GetTableName("WORKFLOW_PROCESS") & " wfl, " & _
                 InnDatabase.GetTableName("ACTIVITY") & " act, " & InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " wflact, " & _
                 InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " aa " & _
                 " WHERE (wfl.state='Active' AND wfl.locked_by_id is null) " & _
                 "   AND (wfl.id = wflact.source_id AND wflact.related_id=act.id) " & _
                 "   AND (itemwfl.related_id = wfl.id AND item.id = itemwfl.source_type) " & _
                 "   AND aa.is_disabled ='0' AND aa.closed_on is null " & _
                 "   AND aa.source_id=act.id AND aa.related_id in (" & identityList & ")" & _
                 "   AND act.is_auto='0'"
		
		' A viewMode other than Active, Pending or Both adds no state filter, so activities in any
		' state are returned.
		If viewMode = "Active" Then
			strSql = strSql & " AND act.state='Active' "
		End If
		
		If viewMode = "Pending" Then
			strSql = strSql & " AND act.state='Pending' "
		End If
		
		If viewMode = "Both" Then
			strSql = strSql & " AND (act.state='Pending' OR act.state='Active')"
		End If
		
		innovatorDS = inDb.ExecuteSelect(strSql)

		
		' One Boolean is stored per row, in row order. The second pass reads it by index instead
		' of repeating the versioning check.
		activityStatuses = New ArrayList
		activityIDs = ""
		
        Do While Not innovatorDS.Eof
			
			bAccessibleActivity = True
			' If the item type is not found in the cache, the check is skipped and the row counts
			' as accessible.
			itemtypeNode = GetItemTypeFromCache(innovatorDS.Item("itemtypeid"), "id")

            If Not itemtypeNode Is Nothing Then
				
                If itemtypeNode.GetAttribute("is_versionable") = "1" Then
					
                    Dim instanceData As String = InnDatabase.GetTableName(itemtypeNode.GetAttribute("instance_data"))
                    Dim itemID As String = innovatorDS.Item("itemid")

					' The query looks for the attached item's id in the type's instance table with
					' is_current='1'. No row means the activity hangs on an older generation, so
					' it is hidden.
					strSql = " SELECT id " & _
                             " FROM " & instanceData & _
                             " WHERE is_current='1' AND id='" & itemID & "'"
					
                    Dim innovatorDS2 As InnovatorDataSet = inDb.ExecuteSelect(strSql)

					If innovatorDS2.Eof Then
						bAccessibleActivity = False
					End If
					innovatorDS2.Close()
				End If
			End If

			
            If bAccessibleActivity = True Then
				' The ids are joined with ',' and the outer quotes are added in the Get request.
				' For example, ids A and B give A','B, which becomes idlist="'A','B'".
				If activityIDs.Length > 0 Then
					activityIDs = activityIDs & "','"
				End If
				activityIDs = activityIDs & innovatorDS.Item("actid").ToString
				activityStatuses.Add(True)
			Else
				activityStatuses.Add(False)
			End If
			innovatorDS.MoveNext()
		Loop
		
        'if there are no accessible activities then do nothing and just return empty dom
        If activityIDs.Length = 0 Then
            Exit Sub
        End If

		' A single Get covers every accessible activity, with its assignment comments, task and
		' variable values, tasks, variables and paths. The select lists limit the properties
		' returned.
		activitiesExpression = "<Item type='Activity' action='get' select='name,can_delegate,can_refuse,state,message,active_date' idlist=" & """'" & activityIDs & "'" & """>" & "  <Relationships><Item type='Activity Assignment' select='comments' >" & "    <Relationships><Item type='Activity Task Value' select='task,completed_on' />" & "      <Item type='Activity Variable Value' select='variable,value' />" & "    </Relationships></Item>" & "    <Item type='Activity Task' select='sequence,is_required,description' />" & "    <Item type='Activity Variable' select='is_hidden,sequence,name,datatype,source,is_required' />" & "    <Item type='Workflow Process Path' select='name,authentication' />" & "  </Relationships></Item>"
		
		AdlDom = CCO.XML.CreateXMLDocument()
		AdlResDom = CCO.XML.CreateXMLDocument()
		AdlDom.LoadXml(activitiesExpression)

		CCO.GetItem.GetItemConfig(AdlDom, AdlResDom)
		
		' If the Get fails, the whole output is replaced by the fault document and no activity is
		' returned.
		If (HasFault(AdlResDom, True)) Then
			outDom.LoadXml(AdlResDom.OuterXml)
			Exit Sub
		End If
		
		i = 0
		
        Dim assigneeName As String

        ' The dataset is rewound for a second pass. Index i must advance once per row so that it
        ' stays aligned with activityStatuses.
        innovatorDS.MoveFirst()
		Do While Not innovatorDS.Eof
			
			If CBool(activityStatuses.Item(i)) Then
				
				' The configuration is matched by activity id. Rows whose activity is missing from
				' the Get result are skipped silently.
				configNode = AdlResDom.SelectSingleNode("//Result/Item[@id='" & innovatorDS.Item("actid").ToString & "']")
				
				
				If Not IsNothing(configNode) Then
					
					' The node belongs to AdlResDom, so it is deep-imported first. Appending a
					' node from another XmlDocument directly throws.
					activityNode = OuterActivityNode.AppendChild(OuterActivityNode.OwnerDocument.ImportNode(configNode, True))
					
                    activityID = activityNode.GetAttribute("id")
					
					' wflPathItem first holds the WorkflowProcess wrapper and then the inner
					' Workflow Process Item. The Relationships element for paths is attached to
					' that inner Item before the variable is reused for each path.
					wflPathItem = activityNode.AppendChild(outDom.CreateElement("WorkflowProcess"))
					wflPathItem = wflPathItem.AppendChild(outDom.CreateElement("Item"))
					wflPathItem.SetAttribute("type", "Workflow Process")
					workflowID = CStr(innovatorDS.Item("wflid"))
					wflPathItem.SetAttribute("id", workflowID)
					wflNameNode = wflPathItem.AppendChild(outDom.CreateElement("name"))
					wflNameNode.InnerText = CStr(innovatorDS.Item("wflname"))
					wflAttachedIDNode = wflPathItem.AppendChild(outDom.CreateElement("attached_id"))
					wflAttachedTypeIDNode = wflPathItem.AppendChild(outDom.CreateElement("attached_type_id"))
					wflAttachedTypeNameNode = wflPathItem.AppendChild(outDom.CreateElement("attached_type_name"))
					iconNode = wflPathItem.AppendChild(outDom.CreateElement("attached_type_icon"))
					assigneeNode = activityNode.AppendChild(outDom.CreateElement("assignee"))
					
					assignmentIdNode = activityNode.AppendChild(outDom.CreateElement("assignmentID"))
					
					wflAttachedIDNode.InnerText = CStr(innovatorDS.Item("itemid"))
					wflAttachedTypeIDNode.InnerText = CStr(innovatorDS.Item("itemtypeid"))
					wflAttachedTypeNameNode.InnerText = CStr(innovatorDS.Item("itemname"))
                    assigneeName = GetKeyedName("Identity", CStr(innovatorDS.Item("assignee")), True)
                    ' Keyed names longer than 32 characters are cut to 32. Shorter ones pass
                    ' unchanged.
                    assigneeNode.InnerText = Left(assigneeName, 32)

					assignmentIdNode.InnerText = CStr(innovatorDS.Item("assignmentID"))

                    ' A null lock becomes an empty attribute, so locked_by_id and locked_by_kn are
                    ' present on every assignmentID element.
                    If innovatorDS.IsNull("aa_locked_by_id") Then
                        lockedByIDValue = ""
                    Else
                        lockedByIDValue = CStr(innovatorDS.Item("aa_locked_by_id"))
                    End If
                    assignmentIdNode.SetAttribute("locked_by_id", lockedByIDValue)

                    If innovatorDS.IsNull("aa_locked_by_kn") Then
                        lockedByKNValue = ""
                    Else
                        lockedByKNValue = CStr(innovatorDS.Item("aa_locked_by_kn"))
                    End If
                    assignmentIdNode.SetAttribute("locked_by_kn", lockedByKNValue)

                    If innovatorDS.IsNull("icon") Then
                        ' This default icon path is used when the item type has no open_icon.
                        iconNode.InnerText = "../images/Icons/16x16/16x16_file.gif"
                    Else
                        iconNode.InnerText = CStr(innovatorDS.Item("icon"))
                    End If
					
					' Paths are read by the id of the imported activity node, which is the same id
					' as this row's actid.
					pathsSql = " SELECT id, name, authentication " & _
					" FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & _
					" WHERE source_id='" & activityID & "' "
					
					pathsDS = inDb.ExecuteSelect(pathsSql)
					
					If Not pathsDS.Eof Then
						pathRelationship = wflPathItem.AppendChild(outDom.CreateElement("Relationships"))
						While Not pathsDS.Eof
							wflPathItem = pathRelationship.AppendChild(outDom.CreateElement("Item"))
							wflPathItem.SetAttribute("type", "Workflow Process Path")
							' The indexes follow the SELECT order: 0 is id, 1 is name and 2 is
							' authentication.
							wflPathItem.SetAttribute("id", CStr(pathsDS.Item(0)))
							tagNode = wflPathItem.AppendChild(outDom.CreateElement("name"))
							If Not pathsDS.IsNull(1) Then
								tagNode.InnerText = CStr(pathsDS.Item(1))
							Else
								tagNode.InnerText = ""
							End If
							tagNode = wflPathItem.AppendChild(outDom.CreateElement("authentication"))
							If Not pathsDS.IsNull(2) Then
								tagNode.InnerText = CStr(pathsDS.Item(2))
							Else
								tagNode.InnerText = ""
							End If
							pathsDS.MoveNext()
						End While
					End If
					
				End If

			End If
			' i advances for accessible and hidden rows alike. Skipping this for hidden rows would
			' misalign the statuses.
			i = i + 1
			innovatorDS.MoveNext()
		Loop
		
		innovatorDS.Close()
						
	End Sub

    'escalate activity assignments
	
	Public Sub ExecuteEscalations(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
		
		' Finds open, enabled assignments of Active activities that are not yet escalated and
		' whose deadline has passed. For each, it adds a new required assignment to an escalation
		' identity, copying variable defaults and tasks, and runs the on_escalate events, methods
		' and email. It then flags the activity as escalated and disables the old assignment.
		Dim innovatorDS As InnovatorDataSet
        Dim activityId As String
        Dim assignmentId As String
        Dim workflowId As String
        Dim activityItemtypeId As String
        Dim adl As String
        Dim adlDom As System.Xml.XmlDocument
        Dim relatedId As String
        Dim now As Date
        Dim inDb As InnovatorDatabase = InnDatabase
        Dim iVotingWeight As String
        Dim itemtype As System.Xml.XmlElement
        Dim assignmentName As String
        Dim creatorUserID As String
        Dim assignmentRelationship As System.Xml.XmlElement
        Dim workflowInnDS As InnovatorDataSet

		Dim sqlExec As String
		
		' The Activity item type id is needed later by ExecuteServerEvent. Without it the routine
		' stops with code 1.
		itemtype = GetItemTypeFromCache("Activity", "name")

		If itemtype Is Nothing Then
		    Dim errMsg As String
            errMsg = CCO.ErrorLookup.Lookup("ExecuteEscalations_FailGetActivityItemType")
            SetErrorMessage(responseDom, 1, errMsg, "Workflow: ExecuteEscalations: " & errMsg)
			Exit Sub
		End If
		
		activityItemtypeId = itemtype.GetAttribute("id")
		
		'find assignments which need to escalate
		
		adlDom = CCO.XML.CreateXMLDocument()
		
		' The value of sqlNull is used as a function wrapping each duration with a default of 0,
		' so a null duration counts as zero days.
		sqlExec = " SELECT a.id aid, aa.id aaid, a.active_date, aa.voting_weight, a.escalate_to ActivityEscalate, aa.escalate_to AssignmentEscalate, " & inDb.sqlNull() & "(a.expected_duration,0) expected_duration, " & inDb.sqlNull() & "(a.timeout_duration,0) timeout_duration " & _
			      " FROM " & inDb.GetTableName("ACTIVITY_ASSIGNMENT") & " aa, " & inDb.GetTableName("ACTIVITY") & " a, " & inDb.GetTableName("WORKFLOW") & " w, " & inDb.GetTableName("WORKFLOW_PROCESS") & " wp, " & inDb.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " wpa " & " WHERE aa.source_id=a.id AND aa.closed_on IS NULL " & "   AND a.is_escalated='0' " & "   AND (wpa.related_id=a.id AND wpa.source_id=wp.id AND w.related_id=wp.id) " & "   AND a.active_date IS NOT NULL AND aa.is_disabled='0' AND a.state='Active'"
		
        innovatorDS = inDb.ExecuteSelect(sqlExec)
		
		Do While Not innovatorDS.Eof
			
			' The deadline is active_date plus expected_duration plus timeout_duration days. For
			' example, active on day 10 with 3 and 2 gives day 15. DateDiff is 0 on day 15, so
			' escalation starts on day 16.
			now = DateAndTime.DateAdd(DateInterval.Day, CDbl(CInt(innovatorDS.Item("expected_duration")) + CInt(innovatorDS.Item("timeout_duration"))), CDate(innovatorDS.Item("active_date")))

            If DateAndTime.DateDiff(DateInterval.Day, Today, now) < 0 Then

                activityId = CStr(innovatorDS.Item("aid"))
                assignmentId = CStr(innovatorDS.Item("aaid"))
                iVotingWeight = CStr(innovatorDS.Item("voting_weight", ""))

                'create assignment
                adl = "<Item type='Activity Assignment' action='add'>" & _
                       "<source_id>" & activityId & "</source_id>" & _
                       "<for_all_members>0</for_all_members>" & _
                       "<voting_weight>" & iVotingWeight & "</voting_weight>" & _
                       "<is_required>1</is_required>" & _
                       "<is_disabled>0</is_disabled>"

                ' The owning process is found through the WORKFLOW_PROCESS_ACTIVITY row whose
                ' related_id is this activity. Its first row is read directly.
                workflowInnDS = inDb.ExecuteSelect(" SELECT id, process_owner, created_by_id, locked_by_id " & _
                                                " FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & _
                                                " WHERE id=(   SELECT source_id" & _
                                                                "    FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & _
                                                                "   WHERE related_id='" & activityId & "')")

                workflowId = CStr(workflowInnDS.Item("id"))
                creatorUserID = CStr(workflowInnDS.Item("created_by_id"))

                ' A locked process is passed over. Its activity keeps is_escalated='0', so the
                ' same assignment is selected again on a later run.
                If workflowInnDS.IsNull("locked_by_id") Then
                    'escalate to
                    'if source assgnment has escalate to then use it
                    'if activiyt escalatio has escalate to then use it
                    'user from process owner
                    'user from who init workflow

                    If Not innovatorDS.IsNull("AssignmentEscalate") Then
                        relatedId = CStr(innovatorDS.Item("AssignmentEscalate"))
                    ElseIf Not innovatorDS.IsNull("ActivityEscalate") Then
                        relatedId = CStr(innovatorDS.Item("ActivityEscalate"))
                    ElseIf Not workflowInnDS.IsNull("process_owner") Then
                        relatedId = CStr(workflowInnDS.Item("process_owner"))
                    Else
                        workflowInnDS.Close()
                        workflowInnDS = Nothing
                        workflowInnDS = inDb.ExecuteSelect(" SELECT related_id " & _
                                                         " FROM " & InnDatabase.GetTableName("ALIAS") & _
                                                         " WHERE source_id='" & creatorUserID & "'")
                        relatedId = workflowInnDS.Item("related_id")
                    End If

                    workflowInnDS.Close()
                    workflowInnDS = Nothing

                    ' related_id completes the add request for the new assignment.
                    adl = adl & "<related_id>" & relatedId & "</related_id>" & _
                                "</Item>"

                    adlDom.LoadXml(adl)


                    assignmentRelationship = adlDom.DocumentElement

                    workflowInnDS = inDb.ExecuteSelect(" SELECT id, default_value " & " FROM " & inDb.GetTableName("ACTIVITY_VARIABLE") & " WHERE source_id='" & activityId & "'")
                    ' One Activity Variable Value is added per activity variable, seeded with its
                    ' default value. A fault exits the whole routine, so later rows are left
                    ' unprocessed and this activity is not flagged.
                    Do While Not workflowInnDS.Eof
                        CreateNewRelationship("Activity Variable Value", assignmentRelationship, "", responseDom)
                        If HasFault(responseDom, True) Then
                            Exit Sub
                        End If

                        Dim aasnVariable As System.Xml.XmlElement
                        ' The new child is located inside the assignment by the id that
                        ' CreateNewRelationship reported in responseDom.
                        aasnVariable = assignmentRelationship.SelectSingleNode("Relationships/Item[@type='Activity Variable Value' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Activity Variable Value']"), System.Xml.XmlElement).GetAttribute("id") & "']")

                        SetItemProperty(aasnVariable, "variable", CStr(workflowInnDS.Item("id")))

                        SetItemProperty(aasnVariable, "value", CStr(workflowInnDS.Item("default_value")))
                        workflowInnDS.MoveNext()
                    Loop
                    workflowInnDS.Close()

                    ' One Activity Task Value is added per activity task. The new relationship is
                    ' located the same way as the variable values.
                    workflowInnDS = inDb.ExecuteSelect(" SELECT id " & " FROM " & InnDatabase.GetTableName("ACTIVITY_TASK") & " WHERE source_id='" & activityId & "'")
                    Do While Not workflowInnDS.Eof
                        CreateNewRelationship("Activity Task Value", assignmentRelationship, "", responseDom)
                        If HasFault(responseDom, True) Then
                            Exit Sub
                        End If

                        Dim aasnTask As System.Xml.XmlElement

                        aasnTask = assignmentRelationship.SelectSingleNode("Relationships/Item[@type='Activity Task Value' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Activity Task Value']"), System.Xml.XmlElement).GetAttribute("id") & "']")

                        SetItemProperty(aasnTask, "task", CStr(workflowInnDS.Item("id")))
                        workflowInnDS.MoveNext()
                    Loop
                    workflowInnDS.Close()

                    ' ApplyItem sends the assembled add. The id of the new assignment is then read
                    ' back from responseDom.
                    ApplyItem(adlDom, responseDom)

                    ' assignmentName holds the new assignment's id, and that id is passed on as
                    ' the assignment-name argument below.
                    assignmentName = CType(responseDom.SelectSingleNode("//Item[@type='Activity Assignment']"), System.Xml.XmlElement).GetAttribute("id")

                    'execute server events

                    adl = "<Item type='Activity' id='" & activityId & "' />"
                    ' adlDom is reused as a bare Activity item that serves as input to the server
                    ' event.
                    adlDom.LoadXml(adl)

                    ExecuteServerEvent(adlDom, responseDom, activityItemtypeId, "on_escalate", False)

                    ExecuteActivityMethods(activityId, "on_escalate", assignmentId, assignmentName, responseDom)

                    'update assignment

                    responseDom.LoadXml("<empty />")
                    ' responseDom was reset just before this call. The old assignment id and the
                    ' new assignment's id are both passed on.
                    WorkflowEmail("on_escalate", inDb, activityId, workflowId, assignmentId, assignmentName, "")

                    ' is_escalated='1' takes the activity out of the main SELECT on later runs.
                    ' Other expired assignments of the same activity that are already in this
                    ' result are still processed in this run.
                    sqlExec = " UPDATE " & inDb.GetTableName("ACTIVITY") & _
                          " SET is_escalated='1' " & _
                          " WHERE id='" & activityId & "'"

                    inDb.ExecuteSQL(sqlExec)

                    ' Disabling the old assignment also removes it from the aa.is_disabled='0'
                    ' filter.
                    sqlExec = " UPDATE " & inDb.GetTableName("ACTIVITY_ASSIGNMENT") & _
                              " SET is_disabled='1' " & _
                              " WHERE id='" & assignmentId & "'"

                    inDb.ExecuteSQL(sqlExec)
                End If
            End If
			
			innovatorDS.MoveNext()
			
		Loop
		
		innovatorDS.Close()
		
		' Ok overwrites whatever the last event or method left in responseDom.
		CCO.XML.MakeResponseMessage(responseDom, "Ok")
		
	End Sub
	

End Class
