' Builds a new Workflow Process item from a workflow map template and the item it is attached to,
' plus query helpers for the methods on a process path. InstantiateWorkflow_implementation reads
' the template rows from the database and assembles an in-memory XML tree with repeated
' CreateNewRelationship calls. After each call, the id of the new item is read from responseDom
' and used to find the matching node inside the tree being built. responseDom is therefore shared
' scratch space that every create call overwrites. Activities are created in a first pass that
' records template id to new id, so a second pass can point every path at the new activities. The
' finished tree is then sent to ApplyItem.
Option Strict Off
Option Explicit On

#Region "Imports"
Imports System
Imports System.Collections
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml
Imports Aras.Server.Security
Imports System.Runtime.InteropServices
Imports System.Threading

#End Region


Partial Public Class Workflow
	Inherits Aras.Server.Core.CCProxy

	Public Sub New(ByRef callContext As CallContext)
		MyBase.New(callContext)
	End Sub


#Region "Instantiate Workflow process"

	''' <summary>
	''' methodsType picks the table suffix, so "PRE" reads WORKFLOW_PROCESS_PATH_PRE and "POST"
	''' reads WORKFLOW_PROCESS_PATH_POST. In pathID, single quotes are doubled before it is put into
	''' the literal, so a'b becomes a''b.
	''' </summary>
	Public Function BuildSQL2Get_WORKFLOW_PROCESS_PATH_XXX_Methods(ByVal pathID As String, ByVal methodsType As String) As String
		'				SELECT mt.name AS name 
		'---------------------------------------------------------
		'		FROM WORKFLOW_PROCESS_PATH_PRE pmp, METHOD mt
		'		WHERE pmp.source_id='<pathID>' 
		'		AND mt.id=pmp.related_id
		'		ORDER BY pmp.sequence
		' or  WORKFLOW_PROCESS_PATH_POST pmp
		Return " SELECT mt.name name " & _
				" FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH_" & methodsType) & _
						" pt, " & InnDatabase.GetTableName("METHOD") & " mt " & _
				" WHERE pt.source_id='" & Replace(pathID, "'", "''") & "' " & _
				" AND mt.id=pt.related_id " & _
				" ORDER BY pt.sequence"
	End Function

	''' <summary>
	''' Each row has a single name column, ordered by the path relationship's sequence.
	''' </summary>
	Public Function Get_WORKFLOW_PROCESS_PATH_PRE_Methods(ByVal pathID As String) As InnovatorDataSet
		Dim strSQL As String = BuildSQL2Get_WORKFLOW_PROCESS_PATH_XXX_Methods(pathID, "PRE")
		Return InnDatabase.ExecuteSelect(strSQL)
	End Function

	''' <summary>
	''' Same as the PRE variant, but it reads the POST table.
	''' </summary>
	Public Function Get_WORKFLOW_PROCESS_PATH_POST_Methods(ByVal pathID As String) As InnovatorDataSet
		Dim strSQL As String = BuildSQL2Get_WORKFLOW_PROCESS_PATH_XXX_Methods(pathID, "POST")
		Return InnDatabase.ExecuteSelect(strSQL)
	End Function

	' the function copies relationships from sub-template to item
	' parameters: sourceItem - item that receives the relationships 
	' TemplateID - template ID 
	' tableName,-  template subtable (WORKFLOW_MAP_ACTIVITY,etc..)
	' RelationshipName - item relationship to be filled
	' selectColumns - columns to be selected
	' hasRelated - true when needed that the related_id is not null
	' itemPropertyMode - properties of the item will be set with correspondent fields
	' responseDom - for output errors
	'
	' return - True if success, False if error occured
	Private Function CopyRelationshipsFromTemplate(ByVal sourceItem As System.Xml.XmlElement, _
													ByVal TemplateID As String, _
													ByVal tableName As String, _
													ByVal RelationshipName As String, _
													ByVal selectColumns As String, _
													ByVal hasRelated As Boolean, _
													ByVal itemPropertyMode As String, _
													ByVal sortOrder As Hashtable, _
													ByRef responseDom As XmlDocument) As Boolean
		' selectColumns is inserted verbatim, so the list must include every column that a later
		' branch reads, such as id and default_value in "variable" mode.
		Dim strSQL As String = " SELECT " & selectColumns & " FROM " & "" & _
							InnDatabase.GetTableName(tableName) & _
							" WHERE source_id='" & Replace(TemplateID, "'", "''") & "'"
		' With hasRelated, template rows whose related_id is null are skipped entirely instead of
		' being copied as unrelated relationships.
		If hasRelated = True Then
			strSQL = strSQL + " AND related_id is not null"
		End If
		Dim rs2 As InnovatorDataSet = InnDatabase.ExecuteSelect(strSQL)
		While Not rs2.Eof
			Dim newItem As XmlElement
			Dim newItem_id As String
			Dim relatedID As String = Nothing

			If hasRelated = True Then
				relatedID = rs2("related_id")
			End If
			' relatedID stays Nothing when hasRelated is False, so the relationship is created
			' with no related item.
			CreateNewRelationship(RelationshipName, sourceItem, relatedID, responseDom)
			' Relationships added on earlier loop passes stay on sourceItem; only the recordset is
			' closed before the fault is reported.
			If HasFault(responseDom, False) Then
				Call SetErrorMessage(responseDom, 1, GetFaultDetails(responseDom), "Workflow: CopyRelationshipsFromTemplate: " & GetFaultString(responseDom))
				rs2.Close()
				Return False
			End If
			' The new id comes from responseDom, which holds the item just created. The node with
			' that id is then found under sourceItem, so properties go onto the tree that is later
			' applied and not onto the response copy.
			newItem = responseDom.SelectSingleNode("//Item[@type='" & RelationshipName & "']")
			newItem_id = newItem.GetAttribute("id")
			newItem = sourceItem.SelectSingleNode("Relationships/Item[@type='" & RelationshipName & "' and @id='" & newItem_id & "']")
			' Every call shown in this file passes an empty mode, so rows are copied through
			' FillNodeWithNonSystemProps.
			Select Case itemPropertyMode
				Case "variable"
					SetItemProperty(newItem, "variable", rs2("id"))
					SetItemProperty(newItem, "value", rs2("default_value", ""))
				Case "task"
					SetItemProperty(newItem, "task", rs2("id"))
				Case Else
					Call FillNodeWithNonSystemProps(rs2, newItem)
			End Select
			' sortOrder is the caller's shared counter table, so numbering continues across every
			' call that passes the same table.
			SetSortOrderPropery(newItem, sortOrder)
			rs2.MoveNext()
		End While
		rs2.Close()
		rs2 = Nothing
		Return True
	End Function

	''' <summary>
	''' isStart_End is a column name inserted into the SQL, such as is_start. The check succeeds
	''' when at least one template linked to the map has that flag set to '1'. The recordset is
	''' handed back through rs2.
	''' </summary>
	Private Function StartEndActivityPresense(ByVal id As String, ByVal isStart_End As String, ByRef rs2 As InnovatorDataSet, ByVal responseDom As XmlDocument) As Boolean
		Dim strSQL As String = "SELECT id " & _
			" FROM " & InnDatabase.GetTableName("ACTIVITY_TEMPLATE") & _
			" WHERE " & isStart_End & "='1' AND id IN " & _
			"  (SELECT related_id " & _
			"   FROM " & InnDatabase.GetTableName("WORKFLOW_MAP_ACTIVITY") & _
			"   WHERE source_id='" & Replace(id, "'", "''") & "')"
		rs2 = InnDatabase.ExecuteSelect(strSQL)
		If rs2.Eof Then
			' On an empty result, error code 4 is written to responseDom and False is returned.
			Dim errorDetail As String = CCO.ErrorLookup.Lookup("StartEndActivityPresence_StartEndNotExist")
			Call SetErrorMessage(responseDom, 4, errorDetail, "Workflow: StartEndActivityPresence: START(END) activity does not exists")
			Return False
		End If
		Return True
	End Function

	Private Function CheckEntryExitPath(ByVal id As String, ByRef responseDom As XmlDocument) As Boolean
		'Get Counts of activites and paths entry and exit paths. Must be at least one for each type
        Dim strSQL As String = " SELECT * FROM (SELECT act.id activity_id," & "act.name," & _
              " COUNT(wmp_exit.id) exit_path_count," & _
              " COUNT(wmp_entry.id) entry_path_count" & _
              " FROM " & InnDatabase.GetTableName("ACTIVITY_TEMPLATE") & " act" & _
              " INNER JOIN " & InnDatabase.GetTableName("WORKFLOW_MAP_ACTIVITY") & " wma" & _
                " ON act.id = wma.related_id" & _
              " LEFT OUTER JOIN " & InnDatabase.GetTableName("WORKFLOW_MAP_PATH") & " wmp_exit" & _
                " ON act.id = wmp_exit.source_id" & _
              " LEFT OUTER JOIN " & InnDatabase.GetTableName("WORKFLOW_MAP_PATH") & " wmp_entry" & _
                " ON act.id =wmp_entry.related_id" & _
              " WHERE wma.source_id='" & Replace(id, "'", "''") & "'" & _
                " AND act.is_start<>1" & _
                " AND act.is_end<>1" & _
              " GROUP BY act.id,act.name) t"
        Dim rs2 As InnovatorDataSet = InnDatabase.ExecuteSelect(strSQL)
		' Columns 2 and 3 are exit_path_count and entry_path_count by position, so the order of
		' the select list matters. Start and end activities are left out, and every row returned
		' is tested.
		While Not rs2.Eof
			' COUNT counts joined rows. An activity with 2 exit paths and 3 entry paths gives 6
			' for both counts, while 0 exits gives 0 whatever the entry count is, so only zero
			' against non-zero is reliable here. Either count of 0 fails with code 7.
			If CLng(rs2.Item(2)) < 1 Or CLng(rs2.Item(3)) < 1 Then
				'some activity got one or none entry/exit path
				Dim strErrorDetail As String = CCO.ErrorLookup.Lookup("CheckEntryExitPath_InternalError")
				Call SetErrorMessage(responseDom, 7, strErrorDetail, "Workflow: CheckEntryExitPath: " & strErrorDetail)
				Return False
			End If
			rs2.MoveNext()
		End While

        Return True
    End Function

	''' <summary>
	''' The counter is kept per item type, in steps of 128. The first "Activity Task" gets 128, the
	''' second 128+128=256 and the third 128+256=384. A Nothing item leaves the counter unchanged.
	''' </summary>
	Private Sub SetSortOrderPropery(ByVal item As XmlElement, ByVal values As Hashtable)
		If Not IsNothing(item) Then
			Dim sortOrder As Integer = 128
			Dim type As String = item.GetAttribute("type")
			If values.ContainsKey(type) Then
				sortOrder = sortOrder + CInt(values(type))
				values(type) = sortOrder
			Else
				values(type) = sortOrder
			End If
			SetItemProperty(item, "sort_order", CStr(sortOrder))
		End If
	End Sub

	''' <summary>
	''' With no extra parameters, the process name falls back to the item's keyed_name and sub_of is
	''' set to an empty string.
	''' </summary>
	Public Sub InstantiateWorkflow(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
		InstantiateWorkflow_implementation(inDom, Nothing, outDom)
	End Sub

	''' <summary>
	''' AdditionalParams may carry "NewProcessName" and "ParentActivity". Other keys are ignored.
	''' </summary>
	Private Sub InstantiateWorkflow(ByRef inDom As XmlDocument, ByRef AdditionalParams As Hashtable, ByRef outDom As XmlDocument)
		InstantiateWorkflow_implementation(inDom, AdditionalParams, outDom)
	End Sub

	''' <summary>
	''' Each failure returns early with a distinct numeric code in responseDom. Nothing is applied
	''' to the database until the last step, so an early return leaves only the error.
	''' </summary>
	Private Sub InstantiateWorkflow_implementation(ByRef itemDom As XmlDocument, ByRef AdditionalParams As Hashtable, ByRef responseDom As XmlDocument)

		Dim newProcessName As String = ""
		Dim ParentActivity As String = ""
		' A Nothing table is allowed and leaves both values empty.
		If Not IsNothing(AdditionalParams) Then
			If AdditionalParams.Contains("NewProcessName") Then
				newProcessName = AdditionalParams("NewProcessName")
			End If
			If AdditionalParams.Contains("ParentActivity") Then
				ParentActivity = AdditionalParams("ParentActivity")
			End If
		End If

		' The first WorkflowMap element anywhere in itemDom gives the map id as its text. The
		' first Item element gives the target item's type and id.
		Dim wf_map_node As XmlElement = itemDom.SelectSingleNode("//WorkflowMap")
		Dim wf_map_id As String
		Dim strErrorDetail As String
		Dim strErrorMessage As String
		Dim itemtypeName As String
		Dim itemID As String
		Dim itemtypeNode As XmlElement
		Dim itemtypeID As String
		Dim strSQL As String
		Dim rs2 As InnovatorDataSet
		Dim rs3 As InnovatorDataSet
		Dim is_default As String
		If IsNothing(wf_map_node) Then
			strErrorMessage = CCO.ErrorLookup.Lookup("InstantiateWorkflow_implementation_FailedGetWFMap")
			Call SetErrorMessage(responseDom, 1, strErrorMessage, "Workflow: InstantiateWorkflow_implementation: SelectSingleNode of WorkflowMap returned Nothing.")
			Return
		End If

		wf_map_id = wf_map_node.InnerText
		Dim itemNode As XmlElement = itemDom.SelectSingleNode("//Item")
		If IsNothing(itemNode) Then
			strErrorMessage = CCO.ErrorLookup.Lookup("InstantiateWorkflow_implementation_itemNotInDom")
			Call SetErrorMessage(responseDom, 2, strErrorMessage, "Workflow: InstantiateWorkflow_implementation: SelectSingleNode of Item returned Nothing.")
			Return
		End If
		itemtypeName = itemNode.GetAttribute("type")
		itemID = itemNode.GetAttribute("id")
		Dim cn As InnovatorDatabase = InnDatabase

		'Check to see whether name has been passed in. If not, copy the name from the item with which the workflow is associated

		If IsNothing(newProcessName) OrElse newProcessName = "" Then
			itemtypeNode = GetItemTypeFromCache(itemtypeName, "name")
			If (IsNothing(itemtypeNode)) Then
				strErrorDetail = CCO.ErrorLookup.Lookup("InstantiateWorkflow_implementation_FailedGetSpecificItemType", itemtypeName)
				Call SetErrorMessage(responseDom, 3, strErrorDetail, "Workflow: InstantiateWorkflow_implementation: GetItemTypeFromCache of " & itemtypeName & " returned Nothing.")
				Return
			End If

			strSQL = " SELECT keyed_name " & _
					" FROM " & InnDatabase.GetTableName(itemtypeNode.GetAttribute("instance_data")) & _
					" WHERE id='" & Replace(itemID, "'", "''") & "'"
			rs2 = cn.ExecuteSelect(strSQL)
			If rs2.Eof Then
				strErrorDetail = CCO.ErrorLookup.Lookup("InstantiateWorkflow_implementation_ItemNotFound")
				Call SetErrorMessage(responseDom, 4, strErrorDetail, "Workflow: InstantiateWorkflow_implementation: specified item does not exist")
				rs2.Close()
				Return
			End If
			' A null keyed_name becomes "", which later makes the process take its own id as its
			' name.
			newProcessName = rs2("keyed_name", "")
			rs2.Close()
			rs2 = Nothing
		End If

		' this query takes into account workflow map hairarchy
		strSQL = " SELECT aw.id awid, it.id itid, " & sqlNull() & "(aw.is_default,'0') is_default " & _
				" FROM " & InnDatabase.GetTableName("ALLOWED_WORKFLOW") & " aw, " & InnDatabase.GetTableName("ITEMTYPE") & "" & _
				" it  WHERE aw.source_id=it.id " & _
				" AND it.name='" & Replace(itemtypeName, "'", "''") & "'" & _
				"    AND aw.related_id='" & Replace(wf_map_id, "'", "''") & "'"
		' The map must be listed in ALLOWED_WORKFLOW for this itemtype, or the method stops with
		' code 5. Only the first matching row supplies itid and is_default, and a null is_default
		' reads as '0'.
		rs2 = cn.ExecuteSelect(strSQL)
		If rs2.Eof Then
			strErrorMessage = CCO.ErrorLookup.Lookup("InstantiateWorkflow_implementation_WFNotAllowed")
			Call SetErrorMessage(responseDom, 5, strErrorMessage, "Workflow: InstantiateWorkflow_implementation: specified workflow isn't allowed for this item")
			Return
		End If
		itemtypeID = rs2("itid")
		is_default = rs2("is_default")
		rs2.Close()
		rs2 = Nothing
		' CreateNewItem leaves the new Workflow Process in responseDom.
		CCO.XML.CreateNewItem("Workflow Process", responseDom)

		If HasFault(responseDom, False) Then
			Call SetErrorMessage(responseDom, 6, GetFaultDetails(responseDom), "Workflow: InstantiateWorkflow_implementation: " & GetFaultString(responseDom))
			Return
		End If
		Dim workflowProcessItemNode As XmlElement
		Dim workflowProcessItemID As String
		Dim main_act_sort_order As Hashtable

		' The process is cloned so that the tree survives the following create calls, which
		' overwrite responseDom.
		workflowProcessItemNode = responseDom.DocumentElement.CloneNode(True)
		workflowProcessItemID = workflowProcessItemNode.GetAttribute("id")
		strSQL = " SELECT * " & _
					" FROM " & InnDatabase.GetTableName("WORKFLOW_MAP") & _
					" WHERE id='" & Replace(wf_map_id, "'", "''") & "'"
		rs2 = cn.ExecuteSelect(strSQL)
		' The map row's non-system columns become the process's initial properties.
		FillNodeWithNonSystemProps(rs2, workflowProcessItemNode)
		rs2.Close()
		rs2 = Nothing

		' Names longer than 128 characters are cut to 128. An empty name is replaced by the new
		' process id.
		If newProcessName <> "" Then
			newProcessName = Left(newProcessName, 128)
		Else
			newProcessName = workflowProcessItemID
		End If
		Call CCO.XML.SetItemProperty(workflowProcessItemNode, "name", newProcessName)

		' ParentActivity is an empty string unless the caller supplied it.
		Call CCO.XML.SetItemProperty(workflowProcessItemNode, "sub_of", ParentActivity)

		' Keys are activity template ids and values are the new Activity ids. The path pass below
		' depends on this map.
		Dim activityTemplateToActivityDomIDMap As New Hashtable
		main_act_sort_order = New Hashtable

		strSQL = " SELECT * " & _
				" FROM " & InnDatabase.GetTableName("ACTIVITY_TEMPLATE") & _
				" WHERE id IN " & _
					" (SELECT related_id " & _
					"   FROM " & InnDatabase.GetTableName("WORKFLOW_MAP_ACTIVITY") & _
					"   WHERE source_id='" & Replace(wf_map_id, "'", "''") & "')"
		' First pass, over each activity template linked to the map. Because it is an IN subquery,
		' each template row appears once even if the map links it twice, which keeps the
		' Hashtable.Add call below from receiving a duplicate key.
		rs2 = cn.ExecuteSelect(strSQL)
		While (Not rs2.Eof)
			CreateNewRelationship("Workflow Process Activity", workflowProcessItemNode, Nothing, responseDom)
			If HasFault(responseDom, False) Then
				Call SetErrorMessage(responseDom, 7, GetFaultDetails(responseDom), "Workflow: InstantiateWorkflow_implementation: " & GetFaultString(responseDom))
				rs2.Close()
				Return
			End If

			Dim wpaNode As XmlElement
			' The id of the new Workflow Process Activity is taken from responseDom, and its copy
			' inside the process tree is then located.
			wpaNode = workflowProcessItemNode.SelectSingleNode("Relationships/Item[@type='Workflow Process Activity' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Workflow Process Activity']"), XmlElement).GetAttribute("id") & "']")
			SetSortOrderPropery(wpaNode, main_act_sort_order)

			Dim activityNode As XmlElement
			' The same create call also yields an Activity item in responseDom. Its id picks out
			' the related_id/Item under the process tree, and that node is the one filled from the
			' template.
			activityNode = workflowProcessItemNode.SelectSingleNode("Relationships/Item[@type='Workflow Process Activity']/related_id/Item[@id='" & CType(responseDom.SelectSingleNode("//Item[@type='Activity']"), XmlElement).GetAttribute("id") & "']")
			Dim activityTemplateID As String = rs2.Item("id")
			activityTemplateToActivityDomIDMap.Add(activityTemplateID, activityNode.GetAttribute("id"))
			FillNodeWithNonSystemProps(rs2, activityNode)
            SetSortOrderPropery(activityNode, main_act_sort_order)
            'copy methods
            If Not CopyRelationshipsFromTemplate(activityNode, activityTemplateID, "ACTIVITY_TEMPLATE_METHOD", "Activity Method", "*", True, "", main_act_sort_order, responseDom) Then
                rs2.Close()
                Return
            End If

            'copy tasks
            If Not CopyRelationshipsFromTemplate(activityNode, activityTemplateID, "ACTIVITY_TEMPLATE_TASK", "Activity Task", "*", False, "", main_act_sort_order, responseDom) Then
                rs2.Close()
                Return
            End If

            'copy variables
            If Not CopyRelationshipsFromTemplate(activityNode, activityTemplateID, "ACTIVITY_TEMPLATE_VARIABLE", "Activity Variable", "SEQUENCE, NAME, DATATYPE,SOURCE, DEFAULT_VALUE, IS_REQUIRED, IS_HIDDEN", False, "", main_act_sort_order, responseDom) Then
                rs2.Close()
                Return
            End If

            'copy activity assignments
            strSQL = " SELECT * " & _
                 " FROM " & InnDatabase.GetTableName("ACTIVITY_TEMPLATE_ASSIGNMENT") & _
                 " WHERE source_id='" & Replace(activityTemplateID, "'", "''") & "' AND related_id is not null"
            ' Template assignments with a null related_id are skipped.
            rs3 = cn.ExecuteSelect(strSQL)
            While (Not rs3.Eof)
                CreateNewRelationship("Activity Assignment", activityNode, rs3.Item("related_id"), responseDom)
                If HasFault(responseDom, False) Then
                    Call SetErrorMessage(responseDom, 11, GetFaultDetails(responseDom), "Workflow: InstantiateWorkflow_implementation: " & GetFaultString(responseDom))
                    rs3.Close()
                    rs2.Close()
                    Return
                Else
                    Dim assignmentNode As XmlElement
                    Dim taskNode As XmlElement

                    'set is_disabled
                    assignmentNode = activityNode.SelectSingleNode("Relationships/Item[@type='Activity Assignment' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Activity Assignment']"), XmlElement).GetAttribute("id") & "']")
                    ' Each copied assignment starts with is_disabled set to "0".
                    SetItemProperty(assignmentNode, "is_disabled", "0")
                    FillNodeWithNonSystemProps(rs3, assignmentNode)
                    Call SetSortOrderPropery(assignmentNode, main_act_sort_order)

                    'copy Variables values
                    Dim list As XmlNodeList = activityNode.SelectNodes("Relationships/Item[@type='Activity Variable']")
                    Dim variableNode As XmlElement
                    For Each variableNode In list
                        CreateNewRelationship("Activity Variable Value", assignmentNode, Nothing, responseDom)
                        If HasFault(responseDom, False) Then
                            Call SetErrorMessage(responseDom, 12, GetFaultDetails(responseDom), "Workflow: InstantiateWorkflow_implementation: " & GetFaultString(responseDom))
                            rs3.Close()
                            rs2.Close()
                            Return
                        End If
                        Dim variableValue As XmlElement
                        variableValue = assignmentNode.SelectSingleNode("Relationships/Item[@type='Activity Variable Value' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Activity Variable Value']"), XmlElement).GetAttribute("id") & "']")
                        SetItemProperty(variableValue, "variable", variableNode.GetAttribute("id"))
                        SetItemProperty(variableValue, "value", GetItemProperty(variableNode, "default_value"))
                        Call SetSortOrderPropery(variableValue, main_act_sort_order)
                    Next

                    'copy Task values
                    list = activityNode.SelectNodes("Relationships/Item[@type='Activity Task']")
                    Dim taskAct As XmlElement
                    For Each taskAct In list
                        CreateNewRelationship("Activity Task Value", assignmentNode, Nothing, responseDom)
                        If HasFault(responseDom, False) Then
                            Call SetErrorMessage(responseDom, 13, GetFaultDetails(responseDom), "Workflow: InstantiateWorkflow_implementation: " & GetFaultString(responseDom))
                            rs3.Close()
                            rs2.Close()
                            Return
                        End If

                        taskNode = assignmentNode.SelectSingleNode("Relationships/Item[@type='Activity Task Value' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Activity Task Value']"), XmlElement).GetAttribute("id") & "']")
                        SetItemProperty(taskNode, "task", taskAct.GetAttribute("id"))
                        Call SetSortOrderPropery(taskNode, main_act_sort_order)
                    Next
                End If
                rs3.MoveNext()
            End While
            rs3.Close()
            'copy Emails
            If Not CopyRelationshipsFromTemplate(activityNode, activityTemplateID, "ACTIVITY_TEMPLATE_EMAIL", "Activity EMail", "RELATED_ID, EVENT, TARGET, ALTERNATE_IDENTITY", True, "", main_act_sort_order, responseDom) Then
                rs2.Close()
                Return
            End If
            rs2.MoveNext()
        End While
        ' The same activity recordset is rewound for the second pass. By now every activity node
        ' and its map entry exist, so both ends of any path between map activities can be mapped.
        rs2.MoveFirst()
        'copy paths
        While (Not rs2.Eof)
            Dim activityTemplateID As String = rs2.Item("id")
            Dim itm_id As String = activityTemplateID
            Dim activityNode As XmlElement
            ' The new Activity is found by its mapped id anywhere in the tree.
            activityNode = workflowProcessItemNode.SelectSingleNode("//Item[@id='" & CStr(activityTemplateToActivityDomIDMap.Item(itm_id)) & "']")

            strSQL = " SELECT * " & _
                 " FROM " & InnDatabase.GetTableName("WORKFLOW_MAP_PATH") & _
                 " WHERE source_id='" & Replace(itm_id, "'", "''") & "'"
            rs3 = cn.ExecuteSelect(strSQL)
            While (Not rs3.Eof)
                ' The path is first created with the template's related_id. Its source_id and
                ' related_id are then replaced below with the new activity ids. For example, a
                ' template path from A to B becomes a path from the new id of A to the new id of
                ' B.
                CreateNewRelationship("Workflow Process Path", activityNode, rs3.Item("related_id"), responseDom)
                If HasFault(responseDom, False) Then
                    Call SetErrorMessage(responseDom, 15, GetFaultDetails(responseDom), "Workflow: InstantiateWorkflow_implementation: " & GetFaultString(responseDom))
                    rs3.Close()
                    rs2.Close()
                    Return
                End If
                Dim pathNode As XmlElement
                pathNode = activityNode.SelectSingleNode("Relationships/Item[@type='Workflow Process Path' and @id='" & CType(responseDom.SelectSingleNode("//Item[@type='Workflow Process Path']"), XmlElement).GetAttribute("id") & "']")
                FillNodeWithNonSystemProps(rs3, pathNode)
                Call SetSortOrderPropery(pathNode, main_act_sort_order)
                'set SOURCE_ID in pathNode, take dom id from activityTemplateToActivityDomIDMap
                'in current db schema it can't be now
                If Not rs3.IsNull("SOURCE_ID") Then
                    SetItemProperty(pathNode, "source_id", activityTemplateToActivityDomIDMap.Item(rs3.Item("SOURCE_ID")))
                End If

                If Not rs3.IsNull("RELATED_ID") Then
                    SetItemProperty(pathNode, "related_id", activityTemplateToActivityDomIDMap.Item(rs3.Item("RELATED_ID")))
                End If
                ' Every copied path starts incomplete and enabled.
                SetItemProperty(pathNode, "is_complete", "0")
                SetItemProperty(pathNode, "is_disabled", "0")

                ' The path template's id is the source of its pre and post method rows.
                Dim path_id As String = rs3.Item("id")
                'copy pre methods
                If Not CopyRelationshipsFromTemplate(pathNode, path_id, "WORKFLOW_MAP_PATH_PRE", "Workflow Process Path Pre", "RELATED_ID, SEQUENCE, ID", True, "", main_act_sort_order, responseDom) Then
                    rs3.Close()
                    rs2.Close()
                    Return
                End If

                If Not CopyRelationshipsFromTemplate(pathNode, path_id, "WORKFLOW_MAP_PATH_POST", "Workflow Process Path Post", "RELATED_ID, SEQUENCE, ID", True, "", main_act_sort_order, responseDom) Then
                    rs3.Close()
                    rs2.Close()
                    Return
                End If
                rs3.MoveNext()
            End While
            rs3.Close()
            rs2.MoveNext()
        End While
        rs2.Close()
        rs2 = Nothing

        'copy variables
        If Not CopyRelationshipsFromTemplate(workflowProcessItemNode, wf_map_id, "WORKFLOW_MAP_VARIABLE", "Workflow Process Variable", "*", False, "", main_act_sort_order, responseDom) Then
            Return
        End If

        Dim doc As XmlDocument
        ' The finished tree is serialized into a fresh document and applied. ApplyItem writes its
        ' result or fault into responseDom.
        doc = CreateXMLDocument()
        doc.LoadXml(workflowProcessItemNode.OuterXml)
        CCO.ApplyItem.ApplyItem(doc, responseDom)
        doc = Nothing
        If HasFault(responseDom, False) Then
            Call SetErrorMessage(responseDom, 19, GetFaultDetails(responseDom), "Workflow: InstantiateWorkflow_implementation: " & GetFaultString(responseDom))
            Return
        End If
        ' The first Item in the applied response is tagged with the is_default value that was read
        ' from ALLOWED_WORKFLOW.
        CType(responseDom.SelectSingleNode("//Item"), XmlElement).SetAttribute("wf_is_default", is_default)
    End Sub

#End Region

End Class
