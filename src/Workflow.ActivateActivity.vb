#Region "Imports"

Imports System
Imports System.Xml
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.Mail
Imports System.Collections
Imports System.Security.Cryptography
Imports System.Text		'StringBuilder
Imports System.Text.RegularExpressions

Imports Aras.Server.Core.InnUtilities
Imports Aras.Server.Security

#End Region

Partial Public Class Workflow
	Inherits Aras.Server.Core.CCProxy

	''' <summary>
	''' itemDom must contain an Item whose id attribute is the Activity id; responseDom is both the
	''' scratch document that helper calls write into and the final answer. Each numbered
	''' SetErrorMessage call stops the method at once, so any database writes made before that point
	''' are left in place by this method.
	''' </summary>
	Public Sub ActivateActivity(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)

		' Let Activity Item determine Workflow Process
		Dim actState As String
		Dim isStart As String
		Dim isEnd As String
		Dim isAuto As String
		Dim canDeleg As String
		Dim canRef As String
		Dim waitAllIn As String
		Dim subflow As String
		Dim sqlStatement As String
		Dim qry As String
		Dim dataSet As InnovatorDataSet
		Dim msgOut As String
		Dim actNode As XmlElement
		Dim relItemNode As XmlElement
		Dim relNodes As XmlNodeList
		Dim relNode As XmlElement
		Dim respItemNodes As XmlNodeList
		Dim respItemNode As XmlElement
		Dim resultDom As XmlDocument

		' Despite its name, this holds the newly created Activity Variable Value or Activity Task
		' Value node inside the assignment being cloned.
		Dim actFailNode As XmlElement


		Dim workflowProcessID As String
		Dim tmpNode As XmlElement



		Dim preItemId As String
		Dim activityDS As InnovatorDataSet
		Dim mapName As String
		Dim appParams As Hashtable

		Dim itemTypeNd As XmlElement
		Dim itemTypeName As String
		Dim itemTypeID As String
		Dim itemID As String
		Dim processIdFromItem As String
		Dim processNameFromItem As String
		Dim actNameFromItem As String
		Dim actLocID As String

		' Helpers:
		'
		Dim elemHelper As XmlElement
		Dim msgResult As String
		Dim identRelId As String
		Dim createdByID As String
		Dim ownerID As String
		Dim managerID As String
		Dim actAssingnHlp As String
		Dim activityID As String
		Dim identName As String
		Dim relRowsNumb As Integer
		Dim valVotingW As Integer
		Dim valEscalate As String
		Dim votingW As Integer
		Dim relID As String

		' << - GET SOURCE DOM CONTENTS -->
		'
		itemTypeNd = itemDom.SelectSingleNode("//Item")
		' The "//Item" XPath takes the first Item element anywhere in the request, so nested Items
		' after it are ignored.
		If IsNothing(itemTypeNd) = True Then
			msgResult = CCO.ErrorLookup.Lookup("ActivateActivity_itemNotInDom")
			SetErrorMessage(responseDom, 1, msgResult, "Workflow: ActivateActivity: SelectSingleNode of Item returned Nothing.")
			Exit Sub
		End If

		' Check for an empty ID string
		activityID = itemTypeNd.GetAttribute("id")

		' A missing id attribute also gives an empty string from GetAttribute, so both cases end
		' with fault code 2.
		If activityID = "" Then
			msgResult = CCO.ErrorLookup.Lookup("ActivateActivity_FailGetItemID")
			SetErrorMessage(responseDom, 2, msgResult, "Workflow: ActivateActivity: GetAttribute of ID returned an empty string.")
			Exit Sub
		End If

		'Make sure the Activity Item is there
		sqlStatement = " SELECT state, is_start, is_end, is_auto, can_delegate, can_refuse, wait_for_all_inputs, subflow " & _
			" FROM " & InnDatabase.GetTableName("Activity") & " WHERE id='" & Replace(activityID, "'", "''") & "'"
		' Single quotes in the id are doubled by Replace so that the value stays inside the SQL
		' string literal.
		dataSet = InnDatabase.ExecuteSelect(sqlStatement)
		If dataSet.Eof Then
			msgResult = CCO.ErrorLookup.Lookup("ActivateActivity_FailGetActivity")
			SetErrorMessage(responseDom, 3, msgResult, "Workflow: ActivateActivity: Activity Item not found")
			Exit Sub
		End If
		' The flag columns are kept as strings and compared with "1" further down, so any other
		' value counts as false.
		actState = dataSet("state")
		isStart = dataSet("is_start")
		isEnd = dataSet("is_end")
		isAuto = dataSet("is_auto")
		canDeleg = dataSet("can_delegate")
		canRef = dataSet("can_refuse")
		waitAllIn = dataSet("wait_for_all_inputs")
		' A NULL subflow becomes an empty string, so the later test subflow <> "" alone chooses
		' the subflow branch.
		If dataSet.IsNull("subflow") Then
			subflow = ""
		Else
			subflow = dataSet("subflow")
		End If
		dataSet.Close()
		dataSet = Nothing  '' Let the GC handle this if it needs to

		'If Activity is already active then we are done
		If actState = "Active" Then
			' A repeated activation of an already Active activity returns ok without running
			' methods, emails or assignment changes again.
			CCO.XML.MakeResponseMessage(responseDom, "ok")
			Exit Sub
		End If

		'Look for a Process Activity relationship, which connects
		'  the process to the current activity, and obtain the process

		' Let's find the process, and a couple of things we need.
		qry = " SELECT wp.name process_name, wp.state state, wp.id id, " & _
			"   wp.created_by_id created_by_id, a.name activity_name " & _
			" FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & " wp, " & _
			InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " wpa, " & _
			InnDatabase.GetTableName("ACTIVITY") & " a " & _
			" WHERE wp.id=wpa.source_id AND wpa.related_id=a.id AND a.id='" & Replace(activityID, "'", "''") & "'"

		' This joins process, process-activity relationship and activity on the activity id, and
		' only the first returned row is read.
		dataSet = InnDatabase.ExecuteSelect(qry)
		If dataSet.Eof Then
			msgResult = CCO.ErrorLookup.Lookup("ActivateActivity_FailGetWorkflowProcess")
			SetErrorMessage(responseDom, 4, msgResult, "Workflow: ActivateActivity: No Workflow Process found")
			Exit Sub
		End If

		'If the process state is not Active then return an error
		'  Processs States: Created/Active/On Hold/Completed/Canceled
		If CStr(dataSet("state")) <> "Active" Then
			' Any state other than Active, such as On Hold or Completed, is reported as fault 5
			' with the looked-up text used for both message and detail.
			msgResult = CCO.ErrorLookup.Lookup("ActivateActivity_WorkflowProcessNotActive")
			SetErrorMessage(responseDom, 5, msgResult, "Workflow: ActivateActivity: " & msgResult)
			Exit Sub
		End If

		processIdFromItem = dataSet("id")
		processNameFromItem = dataSet("process_name")
		actNameFromItem = dataSet("activity_name")
		dataSet.Close()
		dataSet = Nothing  '' Let the GC handle this if it needs to

		' If waiting for all inputs, we are done while incoming paths are incomplete
		If waitAllIn = "1" Then
			' This query counts incoming paths (related_id is this activity) that are neither
			' complete nor disabled; sqlNull turns NULL flags into '0' so unset paths count as
			' open.
			qry = " SELECT id " & _
				" FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & " WHERE related_id='" & Replace(activityID, "'", "''") & "'" & _
				"    AND " & InnDatabase.sqlNull & "(is_complete,'0')='0'" & _
				"    AND " & InnDatabase.sqlNull & "(is_disabled,'0')='0'"

			dataSet = InnDatabase.ExecuteSelect(qry)
			' Any open row means activation is deferred: for example, with two incoming paths
			' where only one is complete, the call answers ok and the activity stays as it was
			' until a later activation finds none open.
			If dataSet.Eof = False Then
				CCO.XML.MakeResponseMessage(responseDom, "ok")
				Exit Sub
			End If
		End If

		' ========================================================
		' CLOSING THE ACTIVITY
		'
		'  Depending on the state of the Activity,
		'  the following must be done:
		'    Closed:  Create a new Workflow Process Activity relationship
		'  based on the template found in the activity
		' ========================================================
		resultDom = CreateXMLDocument() ' Used for adding, editing, or obtaining the lock on an activity assigment

		' The same map is passed to every SetSortOrderPropery and CopyRelationshipsFromTemplate
		' call below, so all of them share it for this one activation.
		Dim clonedIDs As New Hashtable

		' A Closed activity is not reopened; instead a fresh copy is built under the same process,
		' and the old row keeps its state.
		If actState = "Closed" Then

			' This is an edit request on the owning process, so that the new activity can be added
			' as a relationship under it in one ApplyItem call.
			resultDom.LoadXml("<Item type='Workflow Process' id='" & processIdFromItem & "' action='edit' />")

			'Create a new relationship
			relNode = resultDom.DocumentElement
			' CreateNewRelationship appends a Workflow Process Activity relationship with a new
			' related Activity Item to the process node inside resultDom.
			CreateNewRelationship("Workflow Process Activity", relNode, "", responseDom)
			If HasFault(responseDom, False) = True Then
				SetErrorMessage(responseDom, 7, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
				Exit Sub
			End If

			'Delete all values which are system-level
			actNode = resultDom.SelectSingleNode("//Item/related_id/Item[@type='Activity']")
			' The new activity's id is used for cloned_as, for the source and related ids of the
			' copied paths, and finally replaces activityID.
			Dim clonedActID As String = actNode.GetAttribute("id")
			' All columns of the template activity are read so that FillNodeWithNonSystemProps can
			' copy its non-system values onto the new node.
			activityDS = InnDatabase.ExecuteSelect(" SELECT *  FROM " & InnDatabase.GetTableName("ACTIVITY") & " WHERE id='" & Replace(activityID, "'", "''") & "'")
			FillNodeWithNonSystemProps(activityDS, actNode)
			SetSortOrderPropery(actNode, clonedIDs)
			activityDS.Close()
			activityDS = Nothing
			' Removing the dates after the copy lets the clone start without the old activation
			' and closing times.
			RemoveItemProperty(actNode, "active_date")
			RemoveItemProperty(actNode, "closed_date")

			' Setting cloned_as before the path queries below removes this activity from their
			' "cloned_as IS NULL" subqueries, so a path that loops back to itself is not copied.
			InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY") & " SET cloned_as='" & clonedActID & "' WHERE id='" & Replace(activityID, "'", "''") & "'")

			' Tasks and variables are copied before the assignments, because the assignment loop
			' reads the new Activity Variable and Activity Task nodes from actNode to build its
			' value rows.
			If CopyRelationshipsFromTemplate(actNode, activityID, "ACTIVITY_TASK", "Activity Task", "*", False, "", clonedIDs, responseDom) = False Then Exit Sub
			If CopyRelationshipsFromTemplate(actNode, activityID, "ACTIVITY_VARIABLE", "Activity Variable", "*", False, "", clonedIDs, responseDom) = False Then Exit Sub

			' Copy activity assignments templates.  We are cloning these from the source id
			'  to the new Relationship documents related id (activity).
			dataSet = InnDatabase.ExecuteSelect(" SELECT *  FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " WHERE source_id='" & Replace(activityID, "'", "''") & "'" & _
				"    AND " & InnDatabase.sqlNull & "(is_disabled,'0')='0'")

			' Only template assignments whose is_disabled is '0' or NULL are copied; each keeps
			' the same related identity.
			While dataSet.Eof = False
				CreateNewRelationship("Activity Assignment", actNode, dataSet("related_id"), responseDom)
				If HasFault(responseDom, True) = True Then
					SetErrorMessage(responseDom, 10, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If

				' Select newly created assignment
				elemHelper = responseDom.SelectSingleNode("//Item[@type='Activity Assignment']")
				actAssingnHlp = elemHelper.GetAttribute("id")
				elemHelper = resultDom.SelectSingleNode("//Item[@id='" & actAssingnHlp & "']")
				' After copying the template values, the answer fields closed_by, closed_on,
				' comments and path are dropped and is_disabled is set to 0, so the copied
				' assignment starts enabled.
				FillNodeWithNonSystemProps(dataSet, elemHelper)
				SetSortOrderPropery(elemHelper, clonedIDs)
				SetItemProperty(elemHelper, "is_disabled", "0")
				CCO.XML.RemoveItemProperty(elemHelper, "closed_by")
				CCO.XML.RemoveItemProperty(elemHelper, "closed_on")
				CCO.XML.RemoveItemProperty(elemHelper, "comments")
				CCO.XML.RemoveItemProperty(elemHelper, "path")

				' Propogate obtained params to Variables and Tasks
				relNodes = actNode.SelectNodes("Relationships/Item[@type='Activity Variable']")

				' Each copied assignment gets one value row per cloned variable: for example, 3
				' variables and 2 assignments give 6 Activity Variable Value rows.
				For Each relItemNode In relNodes
					CreateNewRelationship("Activity Variable Value", elemHelper, "", responseDom)
					If HasFault(responseDom, True) = True Then
						SetErrorMessage(responseDom, 11, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
						Exit Sub
					End If

					' Select newly created member
					actFailNode = elemHelper.SelectSingleNode("Relationships/Item[@type='Activity Variable Value' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Activity Variable Value']"), XmlElement).GetAttribute("id") & "']")
					' The variable property points at the cloned variable's id, not the
					' template's, and the value is seeded from that variable's default_value.
					SetItemProperty(actFailNode, "variable", relItemNode.GetAttribute("id"))
					SetItemProperty(actFailNode, "value", GetItemProperty(relItemNode, "default_value"))
					SetSortOrderPropery(actFailNode, clonedIDs)
				Next

				respItemNodes = actNode.SelectNodes("Relationships/Item[@type='Activity Task']")

				' Task value rows are built the same way, one per cloned task for each assignment.
				For Each respItemNode In respItemNodes
					CreateNewRelationship("Activity Task Value", elemHelper, "", responseDom)
					If HasFault(responseDom, True) = True Then
						SetErrorMessage(responseDom, 12, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
						Exit Sub
					End If

					' Select newly created member
					actFailNode = elemHelper.SelectSingleNode("Relationships/Item[@type='Activity Task Value' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Activity Task Value']"), XmlElement).GetAttribute("id") & "']")
					' The task property references the cloned Activity Task id.
					SetItemProperty(actFailNode, "task", respItemNode.GetAttribute("id"))
					SetSortOrderPropery(actFailNode, clonedIDs)
				Next

				dataSet.MoveNext()
			End While
			dataSet.Close()
			dataSet = Nothing
			' ========================================================
			' Copy Activity Emails
			' ========================================================
			dataSet = InnDatabase.ExecuteSelect(" SELECT *  FROM " & InnDatabase.GetTableName("ACTIVITY_EMAIL") & " WHERE source_id='" & Replace(activityID, "'", "''") & "'")
			' Each Activity EMail relationship is recreated under the new activity with the same
			' related item and its non-system values copied.
			While dataSet.Eof = False
				CreateNewRelationship("Activity EMail", actNode, dataSet("related_id"), responseDom)
				If HasFault(responseDom, True) = True Then
					SetErrorMessage(responseDom, 13, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If
				' Select newly created activity email
				tmpNode = responseDom.SelectSingleNode("//Item[@type='Activity EMail']")
				actLocID = tmpNode.GetAttribute("id")
				tmpNode = resultDom.SelectSingleNode("//Item[@id='" & actLocID & "']")
				FillNodeWithNonSystemProps(dataSet, tmpNode)
				SetSortOrderPropery(tmpNode, clonedIDs)
				dataSet.MoveNext()
			End While
			dataSet.Close()
			dataSet = Nothing

			' ========================================================
			' Copy Activity Methods
			' ========================================================
			If CopyRelationshipsFromTemplate(actNode, activityID, "ACTIVITY_METHOD", "Activity Method", "*", True, "", clonedIDs, responseDom) = False Then Exit Sub

			' ========================================================
			' Copy Activity Paths
			' ========================================================

			'Copy Paths templates.
			dataSet = InnDatabase.ExecuteSelect(" SELECT *  FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & " WHERE source_id='" & Replace(activityID, "'", "''") & "'" & _
				" AND  related_id in (SELECT id FROM " & InnDatabase.GetTableName("ACTIVITY") & " WHERE cloned_as IS NULL)")

			' Outgoing template paths are copied only when their target activity has no cloned_as
			' value.
			While dataSet.Eof = False
				' Each copied path hangs under the new activity and keeps the template's target as
				' its related item.
				CreateNewRelationship("Workflow Process Path", actNode, dataSet("related_id"), responseDom)
				If HasFault(responseDom, True) = True Then
					SetErrorMessage(responseDom, 15, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If

				' Select newly created path
				tmpNode = actNode.SelectSingleNode("Relationships/Item[@type='Workflow Process Path' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Workflow Process Path']"), XmlElement).GetAttribute("id") & "']")
				FillNodeWithNonSystemProps(dataSet, tmpNode)
				' is_complete is reset to 0 and source_id is set to the clone, so the copy starts
				' as an open path from the new activity.
				SetItemProperty(tmpNode, "is_complete", "0")
				SetItemProperty(tmpNode, "source_id", clonedActID)

				' The template path id is the source for its Pre and Post relationship copies.
				preItemId = dataSet("id")

				If CopyRelationshipsFromTemplate(tmpNode, preItemId, "WORKFLOW_PROCESS_PATH_PRE", "Workflow Process Path Pre", " RELATED_ID, SEQUENCE, ID ", True, "", clonedIDs, responseDom) = False Then Exit Sub
				If CopyRelationshipsFromTemplate(tmpNode, preItemId, "WORKFLOW_PROCESS_PATH_POST", "Workflow Process Path Post", "RELATED_ID, SEQUENCE, ID", True, "", clonedIDs, responseDom) = False Then Exit Sub
				dataSet.MoveNext()
			End While
			dataSet.Close()

			' One ApplyItem call saves the process edit, including the new activity and everything
			' nested under it.
			ApplyItem(resultDom, responseDom)
			If HasFault(responseDom, True) = True Then
				SetErrorMessage(responseDom, 18, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
				Exit Sub
			End If

			' The Activity ItemType from cache supplies the table that holds activity rows and the
			' default permission used in the swap below.
			Dim actItemType As XmlElement = CCO.XML.GetItemTypeFromCache("Activity", "name")

			' instance_data names the table of the Activity ItemType, and tblName is used both in
			' the path query and in the permission updates.
			Dim tblName As String = InnDatabase.GetTableName(actItemType.GetAttribute("instance_data"))
			Dim defPermID As String = actItemType.GetAttribute("default_permission_id")
			' This reads incoming paths of the old activity whose source activity has not been
			' cloned, together with that source activity's current permission_id.
			dataSet = InnDatabase.ExecuteSelect(" SELECT *, " & _
				"(SELECT permission_id " & _
				" FROM " & tblName & " WHERE id=path.source_id) act_permission_id " & _
				" FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & " path " & _
				" WHERE related_id='" & Replace(activityID, "'", "''") & "'  AND  source_id in (SELECT id FROM " & InnDatabase.GetTableName("ACTIVITY") & " WHERE cloned_as IS NULL)")

			' Each incoming path is added as a separate new Workflow Process Path item from its
			' source activity to the clone.
			While dataSet.Eof = False
				'Copy Paths.
				'  We are cloning these from the source id (activity) to the Related Id of the Relationship document (Process Path)
				CCO.XML.CreateNewItem("Workflow Process Path", resultDom)
				' The fault check here runs on resultDom, into which CreateNewItem wrote.
				If HasFault(resultDom, True) = True Then
					SetErrorMessage(responseDom, 19, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If

				' source_id is saved before FillNodeWithNonSystemProps so that it can be written
				' back explicitly after the copy.
				actLocID = dataSet("source_id")
				tmpNode = resultDom.SelectSingleNode("//Item[@type='Workflow Process Path']")
				FillNodeWithNonSystemProps(dataSet, tmpNode)

				' The copied incoming paths are marked complete, so the clone's
				' wait_for_all_inputs check does not count them as open.
				SetItemProperty(tmpNode, "is_complete", "1")
				SetItemProperty(tmpNode, "source_id", actLocID)
				SetItemProperty(tmpNode, "related_id", clonedActID)

				' act_permission_id is only a computed column from the query, so it is removed
				' before the item is sent.
				RemoveItemProperty(tmpNode, "act_permission_id")

				' Pre and Post relationships come from the template path row.
				preItemId = dataSet("id")

				If CopyRelationshipsFromTemplate(tmpNode, preItemId, "WORKFLOW_PROCESS_PATH_PRE", "Workflow Process Path Pre", " RELATED_ID, SEQUENCE, ID ", True, "", clonedIDs, responseDom) = False Then Exit Sub
				If CopyRelationshipsFromTemplate(tmpNode, preItemId, "WORKFLOW_PROCESS_PATH_POST", "Workflow Process Path Post", " RELATED_ID, SEQUENCE, ID ", True, "", clonedIDs, responseDom) = False Then Exit Sub

				'Browse Permissions
				Dim pathPrmn As String = dataSet("act_permission_id")
				' When the source activity's permission differs from the default, it is switched
				' to the default while AddItem runs and restored afterwards; for example, a source
				' with permission P1 and default D becomes D, the path is added, and then D is set
				' back to P1.
				Dim inDiffPrmInstns As Boolean = (pathPrmn <> defPermID)
				Dim sqlAct As String

				' The temporary switch only happens when the two permission ids differ.
				If inDiffPrmInstns Then
					sqlAct = " UPDATE " & tblName & " SET permission_id='" & defPermID & "' " & _
						" WHERE id='" & actLocID & "'"
					InnDatabase.ExecuteSQL(sqlAct)
				End If

				' AddItem is called directly for each path rather than through one batched apply.
				CCO.AddItem.Main(resultDom, responseDom)
				If HasFault(responseDom, True) = True Then
					SetErrorMessage(responseDom, 20, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If

				' The restore only updates the row if its permission is still the default, so a
				' permission changed in the meantime is left alone.
				If inDiffPrmInstns Then
					sqlAct = " UPDATE " & tblName & " SET permission_id='" & pathPrmn & "' " & _
						" WHERE id='" & actLocID & "' AND permission_id='" & defPermID & "'"
					InnDatabase.ExecuteSQL(sqlAct)
				End If

				dataSet.MoveNext()
			End While

			dataSet.Close()
			dataSet = Nothing
			' From here on every step, including methods, emails and promotion, works on the
			' cloned activity.
			activityID = clonedActID
		End If

		'==========================================================================
		'                   Execute the Activity Methods
		ExecuteActivityMethods(activityID, "on_activate", "", "", responseDom)
		' on_activate methods have run for every activation that reaches this point, before its
		' emails and before any branch below.
		If HasFault(responseDom, False) Then
			SetErrorMessage(responseDom, 21, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
			Exit Sub
		End If

		' The on_activate emails use the owning process id found above.
		WorkflowEmail("on_activate", InnDatabase, activityID, processIdFromItem, "", "", "")

		' << - ACTIVATION: CYCLE COUNT -->
		'
		If isEnd = "1" Then

			' An end activity gets active_date set, is promoted to Active, and then closes the
			' whole process; no assignments are made for it.
			InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY") & " SET active_date=" & sqlNow() & " WHERE id='" & Replace(activityID, "'", "''") & "'")
			resultDom.LoadXml("<Item type='Activity' id='" & activityID & "'><state>Active</state></Item>")
			PromoteItem(resultDom, responseDom)
			If HasFault(responseDom, False) = True Then
				SetErrorMessage(responseDom, 22, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
				Exit Sub
			End If

			' closeWorkflow is sent as an action on the owning process once the end activity is
			' Active.
			resultDom.LoadXml("<Item type='Workflow Process' id='" & processIdFromItem & "' action='closeWorkflow' />")
			ApplyItem(resultDom, responseDom)
			If HasFault(responseDom, False) = True Then
				SetErrorMessage(responseDom, 23, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
				Exit Sub
			End If

		Else

			'
			' In the case of a non-end activity, we need to create a sub process
			'  if we have a subflow set.  Otherwise, create a contained activity
			'  that will require something others kinds of actions.
			'
			'  Get the item on which the workflow process was
			'  instantiated (source_id).
			dataSet = InnDatabase.ExecuteSelect(" SELECT distinct wfl.source_type itemtypeid, wfl.source_id itemid" & _
				" FROM " & InnDatabase.GetTableName("WORKFLOW") & " wfl" & _
				" WHERE (wfl.related_id = '" & processIdFromItem & "' ) ")
			' The workflow's source item is located through the WORKFLOW row whose related_id is
			' this process, and only the first row is used.
			itemTypeName = ""
			itemTypeID = ""
			itemID = ""

			' A missing WORKFLOW row gives fault 25, and a source ItemType missing from the cache
			' gives fault 24.
			If dataSet.Eof = False Then
				'Get the source ItemType
				itemTypeNd = GetItemTypeFromCache(dataSet("itemtypeid"), "id")

				' itemTypeNd now holds the source item's ItemType, which the role and creator
				' lookups further down use for their table name.
				If Not itemTypeNd Is Nothing Then
					itemTypeName = itemTypeNd.GetAttribute("name")
					itemID = dataSet("itemid")
					itemTypeID = itemTypeNd.GetAttribute("id")
				Else
					SetErrorMessage(responseDom, 24, "Source ItemType for Workflow Process not found")
					Exit Sub
				End If

			Else

				SetErrorMessage(responseDom, 25, "Source item for Workflow Process not found")
				Exit Sub

			End If

			dataSet.Close()

			' A non-empty subflow starts a child process instead of assigning the activity.
			If (subflow <> "") Then

				' The subflow id must exist in WORKFLOW_MAP, or fault 26 is returned with the id
				' in the message.
				dataSet = InnDatabase.ExecuteSelect(" SELECT id " & _
					" FROM " & InnDatabase.GetTableName("WORKFLOW_MAP") & " WHERE id='" & subflow & "'")

				If dataSet.Eof = True Then

					mapName = CCO.ErrorLookup.Lookup("ActivateActivity_FailGetWFMapWithID", subflow)
					SetErrorMessage(responseDom, 26, mapName, "Wokrflow: ActivateActivity: Cannot find Workflow Map with id """ & subflow & """")
					Exit Sub
				End If

				' The instantiation request names the map and the source item, so the child
				' process is built on the same item as the parent.
				resultDom.LoadXml("<root><WorkflowMap>" & subflow & "</WorkflowMap>" & _
					"<Item type='" & itemTypeName & "' id='" & itemID & "' /></root>")

				' The child process is named "<process>: <activity>", for example "Release:
				' Review", and records this activity as ParentActivity.
				appParams = New Hashtable
				appParams.Add("NewProcessName", processNameFromItem & ": " & actNameFromItem)
				appParams.Add("ParentActivity", activityID)
				' InstantiateWorkflow puts the new Workflow Process into responseDom, and its id
				' is read from there.
				CCO.Workflow.InstantiateWorkflow(resultDom, appParams, responseDom)

				If HasFault(responseDom, False) = True Then
					SetErrorMessage(responseDom, 27, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If

				' If a subflow is specified, then we should create a new process (with activity item) with the specified Process Map.
				'
				'  Currently workflows relate themselves to the workflow process via the Workflow item "related_id"
				'  ... instantiateWorkflow uses the incoming Item DOM to create the Workflow relationship.
				tmpNode = responseDom.SelectSingleNode("//Item[@type='Workflow Process']")
				'ID of instantiated workflow process
				workflowProcessID = tmpNode.GetAttribute("id")
				' A detached Item element serves as a container; the Workflow relationship created
				' inside it is later lifted out to stand alone.
				relNode = resultDom.CreateElement("Item")
				'adds relationship
				CCO.XML.CreateNewRelationship("Workflow", relNode, workflowProcessID, responseDom)
				If CCO.XML.HasFault(responseDom, False) = True Then
					CCO.XML.SetErrorMessage(responseDom, 27, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If
				' The relationship links the source item (source_type and source_id) to the child
				' process (related_id).
				relNode = relNode.SelectSingleNode("Relationships/Item[@type='Workflow']")
				CCO.XML.SetItemProperty(relNode, "source_type", itemTypeID)
				CCO.XML.SetItemProperty(relNode, "source_id", itemID)
				'sets sort order property for new relationship
				SetSortOrderPropery(relNode, clonedIDs)
				'open relationships for new created workflow process
				resultDom.ReplaceChild(relNode, resultDom.DocumentElement)
				'apply changes (adds relationship)
				CCO.ApplyItem.Invoke_ApplyItem(resultDom, responseDom)
				' The relationship node replaced the document element before this apply, so it is
				' saved on its own.
				If CCO.XML.HasFault(responseDom, False) = True Then
					CCO.XML.SetErrorMessage(responseDom, 28, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If
				' The child process is started only after its Workflow link to the source item has
				' been saved.
				resultDom.LoadXml("<Item type='Workflow Process' action='startWorkflow' id='" & workflowProcessID & "'/>")
				' Once the child is started, the parent activity itself is marked active below and
				' promoted.
				startWorkflow(resultDom, responseDom)
				If HasFault(responseDom, False) = True Then
					SetErrorMessage(responseDom, 29, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If

				' << - CYCLE COUNT INTERIOR -->
				'
				'           ***   Contained Activity Condition   ***
				'
				InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY") & " SET active_date=" & sqlNow() & " WHERE id='" & Replace(activityID, "'", "''") & "'")

				' The parent is promoted to Active without making any assignments of its own.
				resultDom.LoadXml("<Item type='Activity' id='" & activityID & "'><state>Active</state></Item>")
				PromoteItem(resultDom, responseDom)
				If HasFault(responseDom, False) = True Then
					SetErrorMessage(responseDom, 30, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
					Exit Sub
				End If
			Else
				'
				'  See if any fields concerning Creator/Owner/Manager
				'  have been specified in place of a ID in the Assigned to: field.
				'  If this is true, we need to go grab the identities they are
				'  referring to as a hoop to jump through, before actions can
				'  be assigned.
				'

				' Before processing the Activity Assignments (items which activate or assign the activity)
				'  get the createdBy, owner and manager accounts info if necessary

				dataSet = InnDatabase.ExecuteSelect(" SELECT ass.id a_id, ident.name i_name, ident.id i_id " & _
					" FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " ass, " & InnDatabase.GetTableName("IDENTITY") & " ident " & _
					" WHERE ass.source_id='" & Replace(activityID, "'", "''") & "' AND ass.related_id=ident.id " & _
					"   AND (ident.name='Creator' OR ident.name='Owner' OR ident.name='Manager')")

				' These stay empty unless a Creator, Owner or Manager assignment exists; the empty
				' value is relied on by the no-assignment fallback below.
				createdByID = ""
				ownerID = ""
				managerID = ""

				' The item's creator, owner and manager are read here only when at least one Creator,
				' Owner or Manager assignment exists; an activity with no assignments at all reads
				' the creator below.
				If dataSet.Eof = False Then
					' The item's created, owned and managed ids are read with sqlNull so that
					' NULLs come back as empty strings.
					itemTypeNd = GetItemTypeFromCache(itemTypeID, "id")
					'gets access ids (created_by_id, owned_by_id, managed_by_id) from iten
					activityDS = InnDatabase.ExecuteSelect(" SELECT " & InnDatabase.sqlNull & "(created_by_id,'') created_by_id, " & InnDatabase.sqlNull & _
						"(owned_by_id,'') owned_by_id, " & InnDatabase.sqlNull & "(managed_by_id,'') managed_by_id" & _
						" FROM " & InnDatabase.GetTableName(itemTypeNd.GetAttribute("instance_data")) & " WHERE id='" & itemID & "'")
					' Trim removes padding so that the Length > 0 tests below treat blank values
					' as unset.
					createdByID = CStr(activityDS("created_by_id")).Trim
					ownerID = CStr(activityDS("owned_by_id")).Trim
					managerID = CStr(activityDS("managed_by_id")).Trim
					activityDS.Close()
					' creater is item creator
					If createdByID.Length > 0 Then
						' The creator is mapped through ALIAS to an identity; a creator with no
						' alias row gives fault 31.
						activityDS = InnDatabase.ExecuteSelect(" SELECT related_id FROM " & InnDatabase.GetTableName("ALIAS") & " WHERE source_id='" & createdByID & "'")
						If activityDS.Eof = True Then
							SetErrorMessage(responseDom, 31, "Identity for Creator alias not found")
							Exit Sub
						End If
						' Owner and manager ids are used as stored, while only the creator goes
						' through the alias lookup.
						createdByID = activityDS("related_id")
						activityDS.Close()
					Else
						createdByID = ""
					End If
					activityDS = Nothing
					'gets activity item assignments
					While dataSet.Eof = False
						' Each role assignment has its related_id rewritten in the database to the
						' concrete identity.
						actAssingnHlp = dataSet("a_id")
						identName = dataSet("i_name")
						sqlStatement = " UPDATE " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " SET related_id='"
						'Sets new identity assignments (replaces role with processitem id)
						'If Creator alias -> creator id
						'	Owner alias -> owner id OR created by id if owner id not specified AND
						'	Manager alias -> manager id OR created by id  id if manager id not specified
						Select Case identName
							' The query only returns the names Creator, Owner and Manager, so one
							' of these three cases always applies.
							Case "Creator"
								sqlStatement = sqlStatement & createdByID
							' An empty owner falls back to the creator's identity, and so does an
							' empty manager; if the creator is empty too, related_id is set to an
							' empty value.
							Case "Owner"
								If ownerID.Length > 0 Then
									sqlStatement = sqlStatement & ownerID
								Else
									sqlStatement = sqlStatement & createdByID
								End If
							' Manager follows the same fallback to the creator as Owner.
							Case "Manager"
								If managerID.Length > 0 Then
									sqlStatement = sqlStatement & managerID
								Else
									sqlStatement = sqlStatement & createdByID
								End If
						End Select
						' The statement updates only the one assignment row read in this pass of
						' the loop.
						sqlStatement = sqlStatement & "' WHERE id='" & actAssingnHlp & "'"
						InnDatabase.ExecuteSQL(sqlStatement)
						dataSet.MoveNext()
					End While
				End If
				dataSet.Close()
				dataSet = Nothing

				' An auto activity is promoted and evaluated right away instead of waiting for
				' assignees.
				If isAuto = "1" Then

					' << - CYCLE COUNT AUTO -->
					'
					'           ***   Auto Activity Condition   ***
					'

					InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY") & " SET active_date=" & sqlNow() & " WHERE id='" & Replace(activityID, "'", "''") & "'")
					' The activity is promoted to Active before its paths are evaluated.
					resultDom.LoadXml("<Item type='Activity' id='" & activityID & "'><state>Active</state></Item>")
					PromoteItem(resultDom, responseDom)
					If HasFault(responseDom, False) = True Then
						SetErrorMessage(responseDom, 28, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
						Exit Sub
					End If

					' We need to evaluate the automatic process activity path.
					dataSet = InnDatabase.ExecuteSelect(" SELECT id, name  FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & " WHERE source_id='" & Replace(activityID, "'", "''") & "'")

					' An auto activity with no outgoing paths is reported as fault 29.
					If dataSet.Eof = True Then
						msgOut = CCO.ErrorLookup.Lookup("ActivateActivity_InternalError")
						SetErrorMessage(responseDom, 29, msgOut, "Workflow: ActivateActivity: Executing the Auto - no Paths found")
						Exit Sub
					End If

					' All outgoing paths are listed, with names in CDATA so that special
					' characters in a name do not break the XML.
					msgOut = "<Paths>"

					While dataSet.Eof = False
						' Path ids go into single-quoted attributes and names into CDATA sections.
						msgOut = msgOut & "<Path id='" & CStr(dataSet("id")) & "'><![CDATA[" & CStr(dataSet("name")) & "]]></Path>"
						dataSet.MoveNext()
					End While
					dataSet.Close()
					dataSet = Nothing

					msgOut = msgOut & "</Paths>"

					' This request completes the activity with the comment "Auto", with empty
					' variables, tasks, delegate and authentication, and with every outgoing path
					' listed.
					resultDom.LoadXml("<Item>" & _
						"<Activity>" & activityID & "</Activity>" & _
						"<Variables />" & _
						"<Tasks />" & msgOut & _
						"<DelegateTo /><Comments>Auto</Comments><Authentication /><Complete>1</Complete>" & _
						"</Item>")

					' Which listed path is followed is left to EvaluateActivity.
					EvaluateActivity(resultDom, responseDom)
					If HasFault(responseDom, False) = True Then
						SetErrorMessage(responseDom, 30, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
						Exit Sub
					End If

				Else
					' This manual branch first makes sure at least one assignment exists.
					dataSet = InnDatabase.ExecuteSelect(" SELECT id  FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " WHERE source_id='" & Replace(activityID, "'", "''") & "'")

					' When there is no assignment at all, one with voting weight 100 is created
					' for escalate_to, or for the creator's identity when escalate_to is NULL.
					If dataSet.Eof = True Then
						'If no assignments are attached, the escalation identity or else the creator is assigned
						activityDS = InnDatabase.ExecuteSelect(" SELECT escalate_to  FROM " & InnDatabase.GetTableName("ACTIVITY") & " WHERE id='" & Replace(activityID, "'", "''") & "'")
						' A non-NULL escalate_to is used directly as the identity of the new
						' assignment.
						If activityDS.IsNull("escalate_to") = False Then
							actAssingnHlp = activityDS("escalate_to")
							resultDom.LoadXml("<Item type='Activity Assignment' action='add'>" & _
								"<source_id>" & activityID & "</source_id>" & _
								"<related_id>" & actAssingnHlp & "</related_id>" & _
								"<voting_weight>100</voting_weight>" & _
								"</Item>")
						Else
							' The creator fallback looks up the alias of the source item's
							' created_by_id with a bound @id parameter.
							actAssingnHlp = ""
							activityDS.Close()
							' itemTypeNd still holds the source ItemType found earlier, so the
							' query reads that item's table.
							activityDS = InnDatabase.ExecuteSelect(" SELECT a.related_id FROM " & InnDatabase.GetTableName("ALIAS") & " a, " & InnDatabase.GetTableName(itemTypeNd.GetAttribute("instance_data")) & " i " & _
								" WHERE i.id=@id AND a.source_id=i.created_by_id", New Hashtable From {{"@id", itemID}})
							' With no alias row, createdByID keeps the empty value set above,
							' because the role block did not run when no assignments existed.
							If Not activityDS.Eof Then createdByID = activityDS("related_id")

							' The fallback assignment is built the same way as the escalation one,
							' with the creator identity as related_id.
							resultDom.LoadXml("<Item type='Activity Assignment' action='add'>" & _
								"<source_id>" & activityID & "</source_id>" & _
								"<related_id>" & createdByID & "</related_id>" & _
								"<voting_weight>100</voting_weight>" & _
								"</Item>")
						End If
						activityDS.Close()
						activityDS = Nothing

						'Propogate obtained params to Variables and Tasks
						'
						actNode = resultDom.DocumentElement
						' Variable and Task Value rows are attached to the new assignment, with
						' their variable and task properties taken from the template ids.
						If CopyRelationshipsFromTemplate(actNode, activityID, "ACTIVITY_VARIABLE", "Activity Variable Value", "id, default_value", False, "variable", clonedIDs, responseDom) = False Then Exit Sub
						If CopyRelationshipsFromTemplate(actNode, activityID, "ACTIVITY_TASK", "Activity Task Value", "id", False, "task", clonedIDs, responseDom) = False Then Exit Sub

						' The new assignment and its value rows are saved together in one apply.
						ApplyItem(resultDom, responseDom)
						If HasFault(responseDom, True) = True Then
							SetErrorMessage(responseDom, 33, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
							Exit Sub
						End If

					End If

					' Assignments flagged for_all_members are expanded into one assignment per
					' member of their identity.
					dataSet = InnDatabase.ExecuteSelect(" SELECT id, related_id, voting_weight, escalate_to  FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " WHERE source_id='" & Replace(activityID, "'", "''") & "' AND for_all_members='1'")
					' Each group assignment row is expanded by itself and then disabled.
					While dataSet.Eof = False
						identRelId = dataSet("related_id")
						actAssingnHlp = dataSet("id")
						valVotingW = dataSet("voting_weight")
						' escalate_to falls back to an empty string, so it is only copied onto
						' member assignments when it is set.
						valEscalate = dataSet("escalate_to", "")

						' Members are the Member rows whose source is the group identity.
						activityDS = InnDatabase.ExecuteSelect(" SELECT member.related_id, ident.keyed_name " & _
							" FROM " & CCO.DB.tblMember & " member, " & CCO.DB.tblIdentity & " ident " & _
							" WHERE member.source_id='" & identRelId & "' AND ident.id=member.source_id")

						' An identity with no members is left as it is and stays enabled.
						If activityDS.Eof = False Then
							'Get the voting weight for each user
							relRowsNumb = activityDS.RowsNumber

							' The group's voting weight is split evenly and rounded up: 100 over 4
							' members gives 25 each, and 100 over 3 gives 100 \ 3 + 1 = 34 each.
							If valVotingW Mod relRowsNumb = 0 Then
								' The split is exact here, so the integer result loses nothing.
								votingW = valVotingW / relRowsNumb
							Else
								' Rounding up makes the members' weights add up to at least the
								' group's weight.
								votingW = valVotingW \ relRowsNumb + 1
							End If

							'Creates assignments for group members
							While (activityDS.Eof = False)
								' Each member gets its own assignment with the shared weight, the
								' group's escalate_to, and fresh variable and task value rows.
								relID = activityDS("related_id")
								' resultDom is reloaded for each member, so each apply sends only
								' that member's assignment.
								resultDom.LoadXml("<Item type='Activity Assignment' action='add'>" & _
									 "<source_id>" & activityID & "</source_id>" & _
									 "<related_id type='Identity'>" & relID & "</related_id>" & _
									 "<voting_weight>" & votingW & "</voting_weight></Item>")
								'Adds variable and task values for current assignment
								relNode = resultDom.DocumentElement
								' escalate_to is copied only when the group assignment had one
								' set.
								If valEscalate <> "" Then
									CCO.XML.SetItemProperty(relNode, "escalate_to", valEscalate)
								End If
								' The value rows come from the activity's templates, the same as
								' for the single fallback assignment.
								If CopyRelationshipsFromTemplate(relNode, activityID, "ACTIVITY_VARIABLE", "Activity Variable Value", "id, default_value ", False, "variable", clonedIDs, responseDom) = False Then Exit Sub
								If CopyRelationshipsFromTemplate(relNode, activityID, "ACTIVITY_TASK", "Activity Task Value", " id", False, "task", clonedIDs, responseDom) = False Then Exit Sub
								' A failure here stops the method after some members may already
								' have been saved, and the group assignment is then not disabled.
								ApplyItem(resultDom, responseDom)
								If HasFault(responseDom, True) = True Then
									SetErrorMessage(responseDom, 36, GetFaultDetails(responseDom), GetFaultString(responseDom))
									Exit Sub
								End If
								activityDS.MoveNext()
							End While

							'Disables the assignments to original group instance
							InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & " SET is_disabled='1' " & _
								" WHERE id='" & actAssingnHlp & "'")
						End If
						' The member dataset is closed whether or not the group had members.
						activityDS.Close()
						activityDS = Nothing

						' Moves on to the next for_all_members assignment.
						dataSet.MoveNext()
					End While
					dataSet.Close()
					dataSet = Nothing

					'==========================================================================
					'                On assign - Execute the Activity Methods
					ExecuteActivityMethods(activityID, "on_assign", "", "", responseDom)
					' on_assign methods run only after all assignments are final, and on_assign
					' emails follow them.
					If HasFault(responseDom, True) = True Then
						SetErrorMessage(responseDom, 37, GetFaultDetails(responseDom), "Workflow: ActivateActivity: " & GetFaultString(responseDom))
						Exit Sub
					End If

					' The on_assign emails go out after the on_assign methods have succeeded.
					WorkflowEmail("on_assign", InnDatabase, activityID, processIdFromItem, "", "", "")

					'==========================================================================

					'Sets new active date for the assignment
					InnDatabase.ExecuteSQL(" UPDATE " & InnDatabase.GetTableName("ACTIVITY") & " SET active_date=" & sqlNow() & " WHERE id='" & Replace(activityID, "'", "''") & "'")

					' active_date is set first; the activity is then promoted to Active as the
					' last step.
					resultDom.LoadXml("<Item type='Activity' id='" & activityID & "'><state>Active</state></Item>")
					' The promotion is the last server call before the success message.
					PromoteItem(resultDom, responseDom)
					'promotes the activity document
					If HasFault(responseDom, False) = True Then
						' A promotion fault is left in responseDom as PromoteItem wrote it,
						' without being wrapped by SetErrorMessage; on success the answer is
						' "Ok.".
						Exit Sub
					End If
					'success messege
					MakeResponseMessage(responseDom, "Ok.")
				End If
				'<- If Activity has subflow
			End If
			'<- End Activity Evaluation
		End If
	End Sub

End Class
