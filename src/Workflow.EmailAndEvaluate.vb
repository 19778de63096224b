' Queues workflow notification e-mails and carries out voting on, delegation of and completion of
' workflow activities. WorkflowEmail reads the e-mail messages linked to an activity for one
' event. It builds an XML descriptor of the controlled item with Activity and Workflow child
' nodes, fills the subject and bodies from it, finds the recipients from the message target, and
' queues one e-mail per recipient. EvaluateActivity checks that the activity and its process are
' Active, saves the user's variables, tasks and comments, delegates through
' CreateSimilarActivityAssignment, or records a vote. Once the vote rule is met, it closes the
' activity and follows each chosen path through RunThroughPathAndActivateActivity, which runs pre
' methods, marks the path complete, runs post methods and activates the target activity. Faults
' are written to outDom, and each caller returns as soon as it sees one.
Option Strict Off
Option Explicit On

Imports System
Imports Aras.IOM
Imports System.Xml

Partial Public Class Workflow
	Inherits Aras.Server.Core.CCProxy
	
    ''' <summary>
    ''' Adds a child element named newTagName under emailItem, runs the AML in query, and copies the
    ''' returned item into that child. The child is appended before the query runs, so it stays
    ''' empty when the result is neither a fault under the True check nor free of faults under the
    ''' False check. A fault under the True check goes to SendErrorAndStop instead.
    ''' </summary>
    Public Sub WorkflowEmail_PopulateEmailItem_1(ByRef query As String, ByRef newTagName As String, ByRef emailItem As XmlElement)
		Dim localEmailQueryDom As XmlDocument = CCO.XML.CreateXMLDocument
		Dim localQueryResultDom As XmlDocument = CCO.XML.CreateXMLDocument
		Dim localXmlElement As XmlElement 'holds the email item node this code creates
		localXmlElement = emailItem.OwnerDocument.CreateElement(newTagName)
		' AppendChild returns the node now in the tree, so the later import lands under the
		' element that is actually attached to emailItem.
		localXmlElement = emailItem.AppendChild(localXmlElement)
		localEmailQueryDom.LoadXml(query)
		CCO.GetItem.GetItem(localEmailQueryDom, localQueryResultDom)
		If CCO.XML.HasFault(localQueryResultDom, True) Then
			CCO.Utilities.SendErrorAndStop("Alert", 1, CCO.XML.GetFaultDetails(localQueryResultDom))
		ElseIf Not CCO.XML.HasFault(localQueryResultDom, False) Then
			' The response item belongs to another XmlDocument, so it must be imported with its
			' whole subtree (deep = True) before it can be appended here.
			localXmlElement.AppendChild(localXmlElement.OwnerDocument.ImportNode(CCO.Utilities.GetResponseItem(localQueryResultDom), True))
		End If
		localXmlElement = Nothing
		localQueryResultDom = Nothing
		localEmailQueryDom = Nothing
	End Sub
	''' <summary>
	''' Finds the e-mail messages linked to ActivityId for eventName by joining ACTIVITY_EMAIL to
	''' EMAIL_MESSAGE. When no row matches, nothing is built or queued. Only the opening query uses
	''' conn; the identity and alias lookups go through InnDatabase and CCO.DB.
	''' </summary>
	Public Sub WorkflowEmail(ByRef eventName As String, ByRef conn As InnovatorDatabase, ByRef ActivityId As String, ByRef processID As String, ByRef assignmentID As String, ByRef toAssignmentID As String, ByRef DelegateTo As String)
		Dim sql As String
		' Each value is placed in the SQL text with single quotes doubled, so a quote inside an id
		' or event name stays part of the literal.
		sql = " SELECT body_plain, body_html, query_string, from_user, subject, alternate_identity, event, target " & " FROM " & InnDatabase.GetTableName("ACTIVITY_EMAIL") & " act, " & InnDatabase.GetTableName("EMAIL_MESSAGE") & " email " & " WHERE act.source_id='" & Replace(ActivityId, "'", "''") & "'" & "    AND act.related_id = email.id AND event='" & Replace(eventName, "'", "''") & "'"
		
		Dim rsEmailMessage As InnovatorDataSet
		rsEmailMessage = conn.ExecuteSelect(sql)
		
		Dim EmailDescriptor As XmlDocument
		If Not rsEmailMessage.Eof Then
			Dim assignedTo As String
			assignedTo = ""
			EmailDescriptor = CreateXMLDocument
			
			Dim abstractItem As XmlElement
			Dim filteredAssignments As XmlDocument
			filteredAssignments = CreateXMLDocument
			
			Dim queryString As String
			Dim target As String
			
			Dim PlainBody As String
			Dim HtmlBody As String
			Dim FromUser As String
			Dim subject As String
			
			Dim rs As InnovatorDataSet
			Dim rsAssignments As InnovatorDataSet
			
            ' Finds the item that the workflow process is attached to: the source of the WORKFLOW
            ' row whose related_id is the process, with its ItemType name. GetSingleItem loads
            ' that item into EmailDescriptor; without a match an empty <Item/> becomes the root,
            ' so the properties below always have a node to go on.
            sql = " SELECT work.source_id ItemId, it.name ItemTypeName " & " FROM " & InnDatabase.GetTableName("WORKFLOW") & " work, " & InnDatabase.GetTableName("ITEMTYPE") & " it " & " WHERE work.related_id='" & Replace(processID, "'", "''") & "' AND work.source_type=it.id"
            rsAssignments = conn.ExecuteSelect(sql)
            If Not rsAssignments.Eof Then
                GetSingleItem(rsAssignments("ItemTypeName"), rsAssignments("ItemId"), EmailDescriptor)
            Else
                EmailDescriptor.LoadXml("<Item/>")
            End If
            rsAssignments.Close()
            ' Later LoadXml calls replace EmailDescriptor's content, but abstractItem keeps its
            ' node and subtree, so each message copies it back in with ImportNode.
            abstractItem = EmailDescriptor.SelectSingleNode("//Item")
            SetItemProperty(abstractItem, "ActivityId", ActivityId)
            SetItemProperty(abstractItem, "WorkflowEvent", eventName)
            ' AssignmentId is set for every event except on_assign and on_activate; ToAssignmentId
            ' is set only for on_refuse, on_delegate and on_escalate. For example, on_close gets
            ' AssignmentId but no ToAssignmentId.
            If Not (eventName = "on_assign" Or eventName = "on_activate") Then
                SetItemProperty(abstractItem, "AssignmentId", assignmentID)
            End If
            If eventName = "on_refuse" Or eventName = "on_delegate" Or eventName = "on_escalate" Then
                SetItemProperty(abstractItem, "ToAssignmentId", toAssignmentID)
            End If

            ' The Activity goes into an Activity child of abstractItem, and the Workflow Process
            ' whose activity relationship points at ActivityId goes into a Workflow child, so
            ' message templates can reach both.
            Dim query As String = "<Item type='Activity' id='" & ActivityId & "' levels='0' />"
            WorkflowEmail_PopulateEmailItem_1(query, "Activity", abstractItem)

            'add the workflow process in a node called Workflow.
            query = "<Item type='Workflow Process' levels='0'><Relationships><Item type='Workflow Process Activity' action='get' select='id'><related_id condition='eq'>" & ActivityId & "</related_id></Item></Relationships></Item>"
            WorkflowEmail_PopulateEmailItem_1(query, "Workflow", abstractItem)
			
			' Each message row gets its own sender, subject, bodies and recipients, but all rows
			' share abstractItem, which is built once above.
			Do While Not rsEmailMessage.Eof
				' Each message row starts empty, so a null column leaves its value empty.
				queryString = ""
				PlainBody = ""
				HtmlBody = ""
				FromUser = ""
				subject = ""
				If Not rsEmailMessage.IsNull("subject") Then
					subject = rsEmailMessage("subject")
				End If
				
				If Not rsEmailMessage.IsNull("body_plain") Then
					PlainBody = rsEmailMessage("body_plain")
				End If
				
				If Not rsEmailMessage.IsNull("body_html") Then
					HtmlBody = rsEmailMessage("body_html")
				End If
				
				If Not rsEmailMessage.IsNull("from_user") Then
					FromUser = rsEmailMessage("from_user")
				End If
				
				If Not rsEmailMessage.IsNull("query_string") Then
					queryString = rsEmailMessage("query_string")
				End If
				
				' from_user holds a user id. The login name replaces it when one is found;
				' otherwise FromUser keeps the id, or stays empty.
				sql = "SELECT login_name FROM " & InnDatabase.GetTableName("USER") & " WHERE id='" & Replace(FromUser, "'", "''") & "'"
				rs = conn.ExecuteSelect(sql)
				
				If Not rs.Eof Then
					If Not rs.IsNull("login_name") Then
						FromUser = rs("login_name")
					End If
				End If
				rs.Close()
				
				
				' The stored query is first filled in against an <AML> root holding a copy of
				' abstractItem, so it can use properties of the item, its activity or its
				' workflow.
				If queryString <> "" Then
					EmailDescriptor.LoadXml("<AML />")
					EmailDescriptor.DocumentElement.AppendChild(EmailDescriptor.ImportNode(abstractItem, True))
					queryString = CCO.Transformation.Substitution1(queryString, True, "AML", EmailDescriptor.DocumentElement)
				End If
				
				' The context is rebuilt from scratch. With a query, every Result/Item that the
				' query returns becomes the substitution context; without one, the copy of
				' abstractItem does. The subject and both bodies are then filled in against the
				' same context.
				EmailDescriptor.LoadXml("<AML />")
				If queryString <> "" Then
					ApplyQueryString(queryString, filteredAssignments, rsEmailMessage("query_string"))
					Dim curElem As XmlElement
					For	Each curElem In filteredAssignments.SelectNodes("//Result/Item")
						EmailDescriptor.DocumentElement.AppendChild(EmailDescriptor.ImportNode(curElem, True))
					Next
				Else
					EmailDescriptor.DocumentElement.AppendChild(EmailDescriptor.ImportNode(abstractItem, True))
				End If
				
				If HtmlBody <> "" Then
					HtmlBody = CCO.Transformation.Substitution1(HtmlBody, True, "AML", EmailDescriptor.DocumentElement)
				End If
				
				If PlainBody <> "" Then
					PlainBody = CCO.Transformation.Substitution1(PlainBody, True, "AML", EmailDescriptor.DocumentElement)
				End If
				
				If subject <> "" Then
					subject = CCO.Transformation.Substitution1(subject, True, "AML", EmailDescriptor.DocumentElement)
				End If
				
				' Recipients depend on the event and the message target. on_remind always goes to
				' the identity of assignmentID, whatever the target. all_assignments takes the
				' enabled assignments; open_assignments also needs closed_on to be null, and
				' closed_assignments needs it to be set. from_identity and to_identity apply only
				' to delegate, refuse and escalate; for other events they leave sql empty.
				Select Case (eventName)
					Case "on_remind"
						sql = " SELECT DISTINCT i.name " & " FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " a, " & CCO.DB.tblIdentity & " i " & " WHERE a.id='" & Replace(assignmentID, "'", "''") & "' AND a.related_id=i.id"
					Case Else
						target = rsEmailMessage("target")
						Select Case target
							Case "alternate"
								sql = " SELECT name " & " FROM " & CCO.DB.tblIdentity & " WHERE id='" & Replace(rsEmailMessage("alternate_identity"), "'", "''") & "'"
							Case "all_assignments"
								sql = " SELECT DISTINCT i.name " & " FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " a, " & CCO.DB.tblIdentity & " i " & " WHERE a.source_id='" & Replace(ActivityId, "'", "''") & "' AND a.related_id=i.id " & " AND a.is_disabled='0'"
							Case "open_assignments"
								sql = " SELECT DISTINCT i.name " & " FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " a, " & CCO.DB.tblIdentity & " i " & " WHERE a.source_id='" & Replace(ActivityId, "'", "''") & "' AND a.related_id=i.id " & "   AND a.is_disabled='0' AND a.closed_on IS NULL"
							Case "closed_assignments"
								sql = " SELECT DISTINCT i.name " & " FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " a, " & CCO.DB.tblIdentity & " i " & " WHERE a.source_id='" & Replace(ActivityId, "'", "''") & "' AND a.related_id=i.id " & "   AND a.is_disabled='0' AND a.closed_on IS NOT NULL"
							Case "from_identity"
								If (eventName = "on_delegate") Or (eventName = "on_refuse") Or (eventName = "on_escalate") Then
									' from_identity is the identity of the assignment that acted,
									' found through the subquery on assignmentID.
									sql = " SELECT name " & " FROM " & CCO.DB.tblIdentity & " WHERE id=(   SELECT related_id " & "   FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & "   WHERE id='" & Replace(assignmentID, "'", "''") & "')"
								Else
									sql = ""
								End If
							Case "to_identity"
								If eventName = "on_delegate" Then
									' For on_delegate the recipient is the DelegateTo identity
									' itself. For escalate and refuse it is the identity of the
									' new assignment, toAssignmentID.
									sql = " SELECT name " & " FROM " & CCO.DB.tblIdentity & " WHERE id='" & Replace(DelegateTo, "'", "''") & "'"
								ElseIf (eventName = "on_escalate") OrElse (eventName = "on_refuse") Then
									sql = " SELECT name " & " FROM " & CCO.DB.tblIdentity & " WHERE id=(   SELECT related_id " & "   FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & "   WHERE id='" & Replace(toAssignmentID, "'", "''") & "')"
								Else
									sql = ""
								End If
						End Select
				End Select
				
				' An empty sql means this message has no recipients for this event, so nothing is
				' queued for it.
				If sql.Length > 0 Then
					rsAssignments = conn.ExecuteSelect(sql)
					Do While Not rsAssignments.Eof
						assignedTo = rsAssignments("name")
						
						' Each identity name is passed through GetSystemIdentity, with
						' abstractItem as context, before use. A new Hashtable carrying the
						' recipient, subject, both bodies and sender is built per recipient and
						' handed to AddWorkflowEmail, so every recipient gets its own queued
						' e-mail.
						assignedTo = CCO.Utilities.GetSystemIdentity(assignedTo, abstractItem)
						Dim emailArguments As Hashtable
						emailArguments = New Hashtable
						emailArguments.Add("identityName", assignedTo)
						emailArguments.Add("subject", subject)
						emailArguments.Add("PlainBody", PlainBody)
						emailArguments.Add("HtmlBody", HtmlBody)
						emailArguments.Add("FromUser", FromUser)
						CCO.Transaction.AddWorkflowEmail(emailArguments)
						rsAssignments.MoveNext()
					Loop
					rsAssignments.Close()
				End If
				
				rsEmailMessage.MoveNext()
			Loop
		End If
		' The message recordset is closed whether or not it held any rows.
		rsEmailMessage.Close()
		
	End Sub
	
	''' <summary>
	''' Picks the Pre or Post method list of the path; any other MethodType writes an error and
	''' returns False. A path without methods returns True. Each method runs by name against an
	''' Activity item for TargetActivityId. With MustSucceed, the first failure is rewrapped as
	''' error 32, naming the method and path, and the remaining methods are skipped. Without it,
	''' failures are ignored and the loop goes on.
	''' </summary>
	Private Function RunPathMethods(ByRef PathID As String, ByRef PathName As String, ByRef TargetActivityId As String, ByRef MethodType As String, ByVal MustSucceed As Boolean, ByRef outDom As XmlDocument) As Boolean
		
		' Change SQL to use a path's Pre Method from separate Relational table.
		' Change SQL to use a path's Post Method from separate Relational table.
		
		Dim rs As InnovatorDataSet
		If MethodType = "Pre" Then
			rs = Get_WORKFLOW_PROCESS_PATH_PRE_Methods(PathID)
		ElseIf MethodType = "Post" Then 
			rs = Get_WORKFLOW_PROCESS_PATH_POST_Methods(PathID)
		Else
			
			'ERROR: This should never happen in the code!
			
			CCO.XML.SetErrorMessage(outDom, 1, CCO.ErrorLookup.Lookup("RunPathMethods_InvalidMethodType", MethodType), "Workflow: RunPathMethods: " & MethodType & " MethodType is not supported: has to be Pre or Post.")
			Return False
		End If
		
		If rs.Eof Then
			rs.Close()
			Return True
		End If
		
		Dim requestDom As XmlDocument
		
		requestDom = CCO.XML.CreateXMLDocument
		Dim methodName As String
		Dim MethodSucceeded As Boolean
		
		Do While Not rs.Eof
			methodName = rs("name")
			' The request is reloaded before each method, so every method receives the same plain
			' Activity item rather than one a previous method may have changed.
			requestDom.LoadXml("<Item type='Activity' id='" & TargetActivityId & "'/>")
			MethodSucceeded = ExecuteMethodByName(requestDom, outDom, methodName, MustSucceed)
			If MustSucceed And ((Not MethodSucceeded)) Then
				CCO.XML.SetErrorMessage(outDom, 32, CCO.XML.GetFaultDetails(outDom), "Workflow: RunPathMethods: " & MethodType & " Method '" & methodName & "' for '" & PathName & "' Path failed: (" & CCO.XML.GetFaultString(outDom) & ")")
				rs.Close()
				Return False
			End If
			rs.MoveNext()
		Loop
		rs.Close()
		Return True
	End Function
	
	''' <summary>
	''' Order matters: pre methods (which must succeed), then is_complete='1' on the path, then post
	''' methods. A failing pre method leaves the path unmarked. A failing post method returns False
	''' after the path is already marked complete.
	''' </summary>
	Private Function RunThroughPath(ByVal PathID As String, ByVal PathName As String, ByVal TargetActivityId As String, ByVal PostMethodsMustSucceed As Boolean, ByRef outDom As XmlDocument) As Boolean
		If Not RunPathMethods(PathID, PathName, TargetActivityId, "Pre", True, outDom) Then
			Return False
		End If
		
		Dim sql As String
		sql = " UPDATE " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & " SET is_complete='1' " & " WHERE id='" & Replace(PathID, "'", "''") & "'"
		InnDatabase.ExecuteSQL(sql)
		
		If Not RunPathMethods(PathID, PathName, TargetActivityId, "Post", PostMethodsMustSucceed, outDom) Then
			Return False
		End If
		
		Return True
	End Function
	
	''' <summary>
	''' After the path succeeds, the target activity is activated. A fault from activation is
	''' rewrapped with this method's name. On success outDom is reset to &lt;empty /&gt;, so callers
	''' find no leftover method or activation output in it.
	''' </summary>
	Private Function RunThroughPathAndActivateActivity(ByVal PathID As String, ByVal PathName As String, ByVal TargetActivityId As String, ByVal PostMethodsMustSucceed As Boolean, ByRef outDom As XmlDocument) As Boolean
		If Not RunThroughPath(PathID, PathName, TargetActivityId, PostMethodsMustSucceed, outDom) Then
			Return False
		End If
		
		'Activate the non-resetable target activiy if there is not a fault.
		Dim activityDom As XmlDocument
		
		activityDom = CCO.XML.CreateXMLDocument
		activityDom.LoadXml("<Item type='Activity' id='" & TargetActivityId & "' action='ActivateActivity' />")
		ActivateActivity(activityDom, outDom)
		If CCO.XML.HasFault(outDom, True) Then
			CCO.XML.SetErrorMessage(outDom, 1, CCO.XML.GetFaultDetails(outDom), "Workflow: RunThroughPathAndActivateActivity: " & CCO.XML.GetFaultString(outDom))
			Return False
		End If
		
		activityDom = Nothing
		
		outDom.LoadXml("<empty />")
		
		Return True
	End Function
	
	''' <summary>
	''' Builds, but does not apply, an add request for a new Activity Assignment on ActivityId. The
	''' request marks the assignment required and enabled and copies the voting weight of
	''' CurrentAssignmentId. It carries one Activity Variable Value per activity variable, holding
	''' its default value, and one Activity Task Value per activity task. Returns Nothing when a
	''' relationship cannot be created; the caller applies the returned document.
	''' </summary>
	Private Function CreateSimilarActivityAssignment(ByVal ActivityId As String, ByVal CurrentAssignmentId As String, ByVal Assign2Identity As String, ByVal ProcessOwner As String, ByVal ProcessCreator As String, ByRef outDom As XmlDocument) As XmlDocument
		If Assign2Identity = "" Then
			Assign2Identity = ProcessOwner
		End If
		
		Dim rs As InnovatorDataSet
		Dim sql As String
		' The identity falls back in turn: the given one, then ProcessOwner, then the alias
		' identity of ProcessCreator.
		If Assign2Identity = "" Then
			sql = " SELECT related_id " & " FROM " & CCO.DB.tblAlias & " WHERE source_id='" & Replace(ProcessCreator, "'", "''") & "'"
			rs = InnDatabase.ExecuteSelect(sql)
			
			Assign2Identity = rs("related_id")
			rs.Close()
		End If
		
		'Create query identical to related activity. just change the identity_id
		
		Dim votingWeight As String
		' sqlNull turns a null weight into 0. For example, delegating an assignment weighted 50
		' gives the new one 50, and an unweighted one gives 0.
		sql = " SELECT " & InnDatabase.sqlNull() & "(voting_weight,0) voting_weight " & " FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " WHERE id='" & Replace(CurrentAssignmentId, "'", "''") & "'"
		
		rs = InnDatabase.ExecuteSelect(sql)
		votingWeight = rs("voting_weight")
		rs.Close()
		Dim addLocationQuery As String
		addLocationQuery = "<Item type='Activity Assignment' action='add'>" & "<source_id>" & ActivityId & "</source_id>" & "<is_required>1</is_required>" & "<is_disabled>0</is_disabled>" & "<voting_weight>" & votingWeight & "</voting_weight>" & "<related_id>" & Assign2Identity & "</related_id>" & "</Item>"
		Dim addLocationQueryDom As XmlDocument
		addLocationQueryDom = CCO.XML.CreateXMLDocument
		addLocationQueryDom.LoadXml(addLocationQuery)
		Dim activityAssignment As XmlElement
		activityAssignment = addLocationQueryDom.DocumentElement
		
		'Create and add Activity Variable Values
		
		Dim OneVvNode As XmlElement
		sql = " SELECT id, default_value " & " FROM " & InnDatabase.GetTableName("ACTIVITY_VARIABLE") & " WHERE source_id='" & Replace(ActivityId, "'", "''") & "'"
		rs = InnDatabase.ExecuteSelect(sql)
		
		Do While Not rs.Eof
			' CreateNewRelationship adds a new relationship under activityAssignment. The new
			' item's id is read from outDom and used to find that same node inside
			' activityAssignment, so the properties go on the copy that is part of the add
			' request.
			CCO.XML.CreateNewRelationship("Activity Variable Value", activityAssignment, "", outDom)
			If CCO.XML.HasFault(outDom, True) Then
				CCO.XML.SetErrorMessage(outDom, 1, CCO.XML.GetFaultDetails(outDom))
				rs.Close()
				Return Nothing
			End If
			OneVvNode = outDom.SelectSingleNode("//Item[@type='Activity Variable Value']")
			OneVvNode = activityAssignment.SelectSingleNode("Relationships/Item[@type='Activity Variable Value' and @id='" & OneVvNode.GetAttribute("id") & "']")
			CCO.XML.SetItemProperty(OneVvNode, "variable", rs("id"))
			If Not rs.IsNull("default_value") Then
				CCO.XML.SetItemProperty(OneVvNode, "value", rs("default_value"))
			Else
				' A null default value is still written, as an empty value property, so every
				' variable value has both variable and value.
				CCO.XML.SetItemProperty(OneVvNode, "value", Nothing)
			End If
			rs.MoveNext()
		Loop
		rs.Close()
		
		'Create all Activity Task Values
		
		sql = " SELECT id " & " FROM " & InnDatabase.GetTableName("ACTIVITY_TASK") & " WHERE source_id='" & Replace(ActivityId, "'", "''") & "'"
		rs = InnDatabase.ExecuteSelect(sql)
		
		Dim OneTvNode As XmlElement
		Do While Not rs.Eof
			CCO.XML.CreateNewRelationship("Activity Task Value", activityAssignment, "", outDom)
			If CCO.XML.HasFault(outDom, True) Then
				CCO.XML.SetErrorMessage(outDom, 2, CCO.XML.GetFaultDetails(outDom))
				rs.Close()
				Return Nothing
			End If
			' Same lookup as for variable values: the id from outDom selects the matching task
			' value inside the request.
			OneTvNode = outDom.SelectSingleNode("//Item[@type='Activity Task Value']")
			OneTvNode = activityAssignment.SelectSingleNode("Relationships/Item[@type='Activity Task Value' and @id='" & OneTvNode.GetAttribute("id") & "']")
			
			CCO.XML.SetItemProperty(OneTvNode, "task", rs("id"))
			
			rs.MoveNext()
		Loop
		rs.Close()
		Return addLocationQueryDom
	End Function
	
	' Runs the filled-in e-mail query as AML into resultDom (Result/Item...); the raw column value is not needed.
	Private Sub ApplyQueryString(ByVal queryString As String, ByVal resultDom As XmlDocument, ByVal rawQueryString As Object)
		Dim amlDom As XmlDocument = CCO.XML.CreateXMLDocument()
		amlDom.LoadXml("<AML>" & queryString & "</AML>")
		CCO.Utilities.ApplyAML(amlDom, resultDom)
	End Sub

	' Votes on (or completes) an Active activity. Input: <Item><Activity>id</Activity>
	' <Variables><Variable id='variable id'>value</Variable></Variables><Tasks><Task id='task id' completed='1'/></Tasks>
	' <Paths><Path id='path id'>name</Path></Paths><DelegateTo/><Comments/><Authentication/><Complete>1</Complete></Item>.
	' A user votes through his open assignment (ActivityAssignment may name it); an automatic or subflow
	' activity is completed by the system along every path given. Once the votes on a path weigh 100
	' (or no open assignment is left) the activity is closed and the chosen path(s) are followed.
	Public Sub EvaluateActivity(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
		Dim item As XmlElement = inDom.SelectSingleNode("//Item")
		If item Is Nothing Then
			SetErrorMessage(outDom, 1, CCO.ErrorLookup.Lookup("EvaluateActivity_itemNotInDom"), "Workflow: EvaluateActivity: SelectSingleNode of Item returned Nothing.")
			Exit Sub
		End If
		' The activity id comes from the Activity property, or else from the item's own id
		' attribute.
		Dim activityID As String = GetItemProperty(item, "Activity")
		If activityID = "" Then activityID = item.GetAttribute("id")
		Dim params As New Hashtable
		params("@activity") = activityID
		' A single query reads the activity's flags together with its process, through
		' WORKFLOW_PROCESS_ACTIVITY. No row means the activity is missing or belongs to no
		' process.
		Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelect(" SELECT a.state, a.is_auto, a.subflow, a.can_delegate, a.wait_for_all_votes, wp.id wp_id, wp.state wp_state " & _
			" FROM " & InnDatabase.GetTableName("ACTIVITY") & " a, " & InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " wpa, " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & " wp " & _
			" WHERE a.id=@activity AND wpa.related_id=a.id AND wp.id=wpa.source_id", params)
		If rs.Eof Then
			SetErrorMessage(outDom, 2, CCO.ErrorLookup.Lookup("EvaluateActivity_FailGetActivity"), "Workflow: EvaluateActivity: Activity not found")
			Exit Sub
		End If
		If CStr(rs("state")) <> "Active" OrElse CStr(rs("wp_state")) <> "Active" Then
			SetErrorMessage(outDom, 3, CCO.ErrorLookup.Lookup("EvaluateActivity_ActivityNotActive"), "Workflow: EvaluateActivity: the activity or its process is not Active")
			Exit Sub
		End If
		Dim processID As String = rs("wp_id")
		' A system activity is one flagged is_auto = '1' or one with a subflow. It may be
		' completed without any user assignment.
		Dim isSystem As Boolean = (CStr(rs("is_auto", "0")) = "1" Or CStr(rs("subflow", "")) <> "")
		Dim canDelegate As String = rs("can_delegate", "0")
		Dim waitAll As String = rs("wait_for_all_votes", "0")
		rs.Close()

		' The user's open assignment on the activity (the given one when ActivityAssignment names it).
		Dim userID As String = GetUserID()
		Dim assignmentID As String = GetItemProperty(item, "ActivityAssignment")
		' An open assignment is on this activity, not disabled (a null is_disabled counts as '0'),
		' not closed, and held by one of the user's identities. When ActivityAssignment is given,
		' its id must also match; with several matches, the first row is used.
		Dim sql As String = " SELECT id FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " WHERE source_id=@activity" & _
			" AND " & sqlNull() & "(is_disabled,'0')='0' AND closed_on IS NULL AND related_id IN (" & GetIdentityListForUser(userID) & ")"
		params("@assignment") = assignmentID
		params("@user") = userID
		If assignmentID <> "" Then sql = sql & " AND id=@assignment"
		rs = InnDatabase.ExecuteSelect(sql, params)
		If rs.Eof Then
			assignmentID = ""
		Else
			assignmentID = rs("id")
		End If
		rs.Close()
		' A system activity goes on with an empty assignmentID, which skips saving variables,
		' tasks and comments, delegation, and voting.
		If assignmentID = "" And Not isSystem Then
			SetErrorMessage(outDom, 4, CCO.ErrorLookup.Lookup("EvaluateActivity_NotAssigned"), "Workflow: EvaluateActivity: no open assignment of the user on the activity")
			Exit Sub
		End If

		Dim comments As String = GetItemProperty(item, "Comments")
		params("@assignment") = assignmentID
		params("@comments") = comments
		If assignmentID <> "" Then
			Dim node As XmlElement
			' Only existing Activity Variable Value rows of this assignment are updated; a
			' variable id without a row changes nothing. Tasks not marked completed='1' keep any
			' earlier completion.
			For Each node In item.SelectNodes("Variables/Variable")
				params("@value") = node.InnerText
				params("@variable") = node.GetAttribute("id")
				InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY_VARIABLE_VALUE") & " SET value=@value WHERE source_id=@assignment AND variable=@variable", params)
			Next
			For Each node In item.SelectNodes("Tasks/Task[@completed='1']")
				params("@task") = node.GetAttribute("id")
				InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY_TASK_VALUE") & " SET completed_on=" & sqlNow() & ", completed_by=@user WHERE source_id=@assignment AND task=@task", params)
			Next
			InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " SET comments=@comments WHERE id=@assignment", params)
		End If

		' Delegation: a like assignment goes to the DelegateTo identity and this one is closed.
		Dim delegateTo As String = GetItemProperty(item, "DelegateTo")
		' Delegation needs an assignment and can_delegate = '1'. The new assignment is applied
		' first and its id is read from the first Item in outDom. Only then is the old assignment
		' disabled and closed with path 'Delegate', so its weight no longer counts. The request
		' ends here even when Complete is 1.
		If delegateTo <> "" And assignmentID <> "" Then
			If canDelegate <> "1" Then
				SetErrorMessage(outDom, 5, CCO.ErrorLookup.Lookup("EvaluateActivity_CannotDelegate"), "Workflow: EvaluateActivity: the activity cannot be delegated")
				Exit Sub
			End If
			Dim addDom As XmlDocument = CreateSimilarActivityAssignment(activityID, assignmentID, delegateTo, "", "", outDom)
			If addDom Is Nothing Then Exit Sub
			ApplyItem(addDom, outDom)
			If HasFault(outDom, True) Then Exit Sub
			Dim newAssignmentID As String = CType(outDom.SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
			InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " SET is_disabled='1', closed_on=" & sqlNow() & ", closed_by=@user, path='Delegate' WHERE id=@assignment", params)
			ExecuteActivityMethods(activityID, "on_delegate", assignmentID, newAssignmentID, outDom)
			If HasFault(outDom, True) Then Exit Sub
			WorkflowEmail("on_delegate", InnDatabase, activityID, processID, assignmentID, newAssignmentID, delegateTo)
			CCO.XML.MakeResponseMessage(outDom, "Ok")
			Exit Sub
		End If

		' Without Complete = 1 the call only saves the variables, tasks and comments above.
		If GetItemProperty(item, "Complete") <> "1" Then
			CCO.XML.MakeResponseMessage(outDom, "Ok")
			Exit Sub
		End If

		' The given paths must leave this activity; a user's vote takes the first one.
		Dim paths As New ArrayList
		Dim pathNode As XmlElement
		' Every path must leave this activity. A user's vote stops after the first valid path; a
		' system completion collects all of them. For a user, a password or esignature path needs
		' a non-empty stored value on the user row equal to the Authentication property; the
		' column name is only ever one of those two words.
		For Each pathNode In item.SelectNodes("Paths/Path")
			params("@path") = pathNode.GetAttribute("id")
			rs = InnDatabase.ExecuteSelect(" SELECT id, name, related_id, authentication FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & _
				" WHERE id=@path AND source_id=@activity", params)
			If rs.Eof Then
				SetErrorMessage(outDom, 6, CCO.ErrorLookup.Lookup("EvaluateActivity_WrongPath"), "Workflow: EvaluateActivity: the path does not leave the activity")
				Exit Sub
			End If
			Dim auth As String = rs("authentication", "")
			If assignmentID <> "" And (auth = "password" Or auth = "esignature") Then
				Dim rsUser As InnovatorDataSet = InnDatabase.ExecuteSelect("SELECT " & auth & " FROM " & InnDatabase.GetTableName("USER") & " WHERE id=@user", params)
				If rsUser.Eof OrElse CStr(rsUser(auth, "")) = "" OrElse CStr(rsUser(auth, "")) <> GetItemProperty(item, "Authentication") Then
					SetErrorMessage(outDom, 7, CCO.ErrorLookup.Lookup("EvaluateActivity_AuthenticationFailed"), "Workflow: EvaluateActivity: the " & auth & " does not match")
					Exit Sub
				End If
			End If
			' Each entry holds the path id, the path name and the target activity id, in that
			' order, for RunThroughPathAndActivateActivity.
			paths.Add(New String() {CStr(rs("id")), CStr(rs("name", "")), CStr(rs("related_id"))})
			rs.Close()
			If assignmentID <> "" Then Exit For
		Next
		If paths.Count = 0 Then
			SetErrorMessage(outDom, 6, CCO.ErrorLookup.Lookup("EvaluateActivity_WrongPath"), "Workflow: EvaluateActivity: no path given")
			Exit Sub
		End If

		' The vote closes the assignment with the path name, so the weight sum below counts it. A
		' system activity that also had an assignment skips the threshold and closes at once.
		If assignmentID <> "" Then
			Dim votePath As String() = paths(0)
			params("@pathname") = votePath(1)
			InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " SET closed_on=" & sqlNow() & ", closed_by=@user, path=@pathname WHERE id=@assignment", params)
			ExecuteActivityMethods(activityID, "on_vote", assignmentID, "", votePath(1), outDom)
			If HasFault(outDom, True) Then Exit Sub
			If Not isSystem Then
				' The activity completes when the votes on this path weigh 100, or when no open
				' assignment is left (with wait_for_all_votes, only then).
				rs = InnDatabase.ExecuteSelect(" SELECT COUNT(*) open_count FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & _
					" WHERE source_id=@activity AND " & sqlNull() & "(is_disabled,'0')='0' AND closed_on IS NULL", params)
				Dim openCount As Integer = CInt(rs("open_count"))
				rs.Close()
				rs = InnDatabase.ExecuteSelect(" SELECT SUM(" & sqlNull() & "(voting_weight,0)) weight FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & _
					" WHERE source_id=@activity AND " & sqlNull() & "(is_disabled,'0')='0' AND path=@pathname", params)
				Dim weight As Integer = CInt(rs("weight", 0))
				rs.Close()
				If openCount > 0 And (waitAll = "1" Or weight < 100) Then
					CCO.XML.MakeResponseMessage(outDom, "Ok")
					Exit Sub
				End If
			End If
		End If

		' Close the activity, then follow the path(s); activating the end activity closes the process.
		ExecuteActivityMethods(activityID, "on_close", assignmentID, "", outDom)
		If HasFault(outDom, True) Then Exit Sub
		WorkflowEmail("on_close", InnDatabase, activityID, processID, assignmentID, "", "")
		InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY") & " SET closed_date=" & sqlNow() & " WHERE id=@activity", params)
		Dim promoteDom As XmlDocument = CreateXMLDocument()
		promoteDom.LoadXml("<Item type='Activity' id='" & activityID & "'><state>Closed</state></Item>")
		PromoteItem(promoteDom, outDom)
		If HasFault(outDom, False) Then
			SetErrorMessage(outDom, 8, GetFaultDetails(outDom), "Workflow: EvaluateActivity: " & GetFaultString(outDom))
			Exit Sub
		End If
		Dim path As String()
		For Each path In paths
			' Post methods must succeed here, and each path activates its own target activity.
			If Not RunThroughPathAndActivateActivity(path(0), path(1), path(2), True, outDom) Then Exit Sub
		Next
		CCO.XML.MakeResponseMessage(outDom, "Ok")
	End Sub

End Class
