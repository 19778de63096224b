#Region " Options "

Option Explicit On
Option Strict On

#End Region

#Region " Imports "

Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Xml
Imports Aras.IOM
Imports Aras.Server.Core.CallContext

#End Region

''' <summary>
''' Runs life cycle operations on items: listing the states a user may move an item to, promoting
''' items, resetting items to their map's start state, and assigning the item type's default life
''' cycle. Each public entry reads the request Item from either an Envelope/Body wrapper or a bare
''' /Item root. It resolves the item type by name or by typeId, then writes either a fault or a
''' result into outDom. All state changes go through SetItemState.
''' </summary>
Public Class LifeCycle
	Inherits Aras.Server.Core.CCProxy

	''' <summary>
	''' Counter used by SetItemState to build a generated transition id when none is supplied. It
	''' grows by one per such call, so successive calls on one instance get "Aras_0", "Aras_1" and
	''' so on, each followed by 32 underscores.
	''' </summary>
	Private Aras_UnexistingTransition_Counter As Integer = 0

	''' <summary>
	''' Passes the call context to the base proxy, which supplies CCO, InnDatabase and the helper
	''' methods used below.
	''' </summary>
	Public Sub New(ByRef callContext As Aras.Server.Core.CallContext)
		MyBase.New(callContext)
	End Sub

	''' <summary>
	''' Forwards to GetItemNextStates with the same documents.
	''' </summary>
	Public Sub Invoke_GetItemNextStates(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
		GetItemNextStates(inDom, outDom)
	End Sub

	''' <summary>
	''' Answers which states the current user may promote an item to. One SQL query finds the
	''' transitions that leave the item's current state and that the user's identities allow. Their
	''' ids drive an AML get of Life Cycle Transition items, which are copied into the response in
	''' the query's state-name order. An item with no current state or no allowed transition yields
	''' an empty result.
	''' </summary>
	Public Sub GetItemNextStates(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
		Dim resultSet As InnovatorDataSet
		Dim selectQuery As String
		Dim userID, userIDList, tableName_State, tableName_Transition As String
		Dim inItem As XmlElement
		Dim requestItemID, itemTypeID, itemTypeName, itemType_InstanceTable As String
		Dim itemType As XmlElement
		Dim outBorderItems As XmlElement
		Dim errorMessage As String
		Dim database As InnovatorDatabase
		Dim transitionItem As XmlDocument
		Dim transitionBorders As XmlDocument
		Dim errMessage As String
		Dim ltItemNode As XmlElement
		Dim i As Integer
		Dim alTransitions As ArrayList
		Dim transitionID As String
		Dim importedElem As XmlNode
		Dim transitionNextStatesStr As String

		' The union XPath accepts a wrapped request (Envelope/Body/<action>/Item) as well as a
		' bare Item document. local-name() makes the envelope match work whatever namespace it
		' uses.
		inItem = CType(inDom.SelectSingleNode("/*[local-name(.)='Envelope']/*[local-name(.)='Body']/*/Item | /Item"), XmlElement)
		If (inItem Is Nothing) Then
			errorMessage = CCO.ErrorLookup.Lookup("GetItemNextStates_InternalErrorMalformedXML")
			Me.SetErrorMessage(outDom, 1, errorMessage, "LifeCycle: GetItemNextStates: Neither /Envelope/Body/GetItemNextStates/Item nor /Item was found" & inDom.OuterXml)
			Exit Sub
		End If

		requestItemID = inItem.GetAttribute("id")
		' There is no where-clause fallback here, so the id is mandatory.
		If (requestItemID = "") Then
			errorMessage = CCO.ErrorLookup.Lookup("GetItemNextStates_IDAttributeMissing")
			CCO.XML.SetErrorMessage(outDom, 5, errorMessage, "LifeCycle: GetItemNextStates: ID attribute must be specified")
			Exit Sub
		End If
		' A type name takes precedence over typeId. Either way, both itemTypeName and itemTypeID
		' end up filled from the cached ItemType.
		itemTypeName = inItem.GetAttribute("type")
		If (itemTypeName <> "") Then
			itemType = Me.GetItemTypeFromCache(itemTypeName, "name")
			If (itemType Is Nothing) Then
				errorMessage = CCO.ErrorLookup.Lookup("GetItemNextStates_FailedGetItemType", itemTypeName)
				Me.SetErrorMessage(outDom, 3, errorMessage, "LifeCycle: GetItemNextStates: GetItemTypeFromCache of " & itemTypeName & " returned Nothing")
				Exit Sub
			End If
			itemTypeID = itemType.GetAttribute("id")
		Else
			itemTypeID = inItem.GetAttribute("typeId")
			itemType = Me.GetItemTypeFromCache(itemTypeID, "id")
			If (itemType Is Nothing) Then
				errorMessage = CCO.ErrorLookup.Lookup("GetItemNextStates_FailedGetItemTypeWithID", itemTypeID)
				Me.SetErrorMessage(outDom, 4, errorMessage, "LifeCycle: GetItemNextStates: GetItemTypeFromCache of id " & itemTypeID & " returned Nothing")
				Exit Sub
			End If
			itemTypeName = itemType.GetAttribute("name")
		End If

		' The output document is reset only after validation passes, so earlier faults are written
		' into the outDom the caller supplied.
		outDom.LoadXml("<AML/>")

		' The ItemType's instance_data attribute names the table holding its items. GetTableName
		' maps that name to the physical table.
		itemType_InstanceTable = Me.InnDatabase.GetTableName(itemType.GetAttribute("instance_data"))

		database = Me.InnDatabase
		userID = Me.GetUserID()
		' The identity list is spliced directly into the IN (...) clauses below, so it must
		' already be a comma-separated list of quoted ids.
		userIDList = Me.GetIdentityListForUser(userID)
		tableName_State = Me.InnDatabase.GetTableName("Life_Cycle_State")
		tableName_Transition = Me.InnDatabase.GetTableName("Life_Cycle_Transition")
		' A transition qualifies when it starts at the item's current state and has a to_state.
		' Its role must also be one of the user's identities, or the Creator identity when the
		' user created the item, or the Owner or Manager identity when the item's owner or manager
		' is among the user's identities. Rows are sorted by target state name.
		selectQuery = " SELECT t1.id state_id, t1.name state_name, t2.id transition_id " & _
			" FROM " & tableName_State & " t1, " & _
			"      (" & _
			"       SELECT to_state, id" & _
			"        FROM " & tableName_Transition & " t," & _
			"             (" & _
			"             SELECT current_state, created_by_id, owned_by_id, managed_by_id" & _
			"              FROM " & itemType_InstanceTable & _
			"             WHERE  id='" & DB.EscapeString(requestItemID) & "' AND current_state IS NOT NULL" & _
			"            ) i" & _
			"        WHERE t.to_state IS NOT NULL AND t.from_state=i.current_state " & _
			"         AND (" & _
			"                 (t.role IN (" & userIDList & "))" & _
			"             OR" & _
			"                 (i.created_by_id='" & userID & "' AND t.role=(SELECT id FROM " & CCO.DB.tblIdentity & " WHERE name='Creator'))" & _
			"             OR" & _
			"                 (i.owned_by_id IN (" & userIDList & ") AND t.role=(SELECT id FROM " & CCO.DB.tblIdentity & " WHERE name='Owner'))" & _
			"             OR" & _
			"                 (i.managed_by_id IN (" & userIDList & ") AND t.role=(SELECT id FROM " & CCO.DB.tblIdentity & " WHERE name='Manager'))" & _
			"             )" & _
			"      ) t2" & _
			" WHERE t1.id=t2.to_state " & _
			" ORDER BY state_name "

		' MakeBorders runs before the results are inspected, so an item with no allowed
		' transitions still returns a response shell that holds no items.
		resultSet = database.ExecuteSelect(selectQuery)
		'check
		outBorderItems = Me.MakeBorders(outDom)
		If resultSet.Eof Then
			resultSet.Close()
		End If

		If Not resultSet.Eof Then
			transitionItem = CreateXMLDocument()
			transitionItem.LoadXml("<Item type='Life Cycle Transition' action='get' " & _
									" select='id,get_comment,to_state(id,name,keyed_name)' />")
			transitionBorders = CreateXMLDocument()
			alTransitions = New ArrayList()
			' Transition ids are collected first so the result set is closed before the AML get
			' below is issued.
			While (Not resultSet.Eof)
				alTransitions.Add(CStr((resultSet.Item("transition_id", ""))))
				resultSet.MoveNext()
			End While
			resultSet.Close()
			ltItemNode = transitionItem.DocumentElement
			' One id goes into the id attribute, while several become an id property with
			' condition="in". For ids A and B the loop builds "'A','B',", and the Substring drops
			' the trailing comma, giving "'A','B'".
			If (alTransitions.Count = 1) Then
				ltItemNode.SetAttribute("id", CStr(alTransitions(0)))
			Else
				transitionNextStatesStr = String.Empty
				For i = 0 To alTransitions.Count - 1
					transitionNextStatesStr = transitionNextStatesStr & String.Format("'{0}',", CStr(alTransitions.Item(i)))
				Next
				transitionNextStatesStr = transitionNextStatesStr.Substring(0, transitionNextStatesStr.Length - 1)
				CCO.XML.SetItemProperty(ltItemNode, "id", transitionNextStatesStr)
				CCO.XML.SetItemPropertyAttribute(ltItemNode, "id", "condition", "in")
			End If

			' A failed lookup overwrites outDom with fault 7, discarding the shell built earlier.
			Me.GetItem(transitionItem, transitionBorders)
			If (Me.HasFault(transitionBorders, False)) Then
				errMessage = CCO.ErrorLookup.Lookup("GetItemNextStates_FailedGetLFCLTransition", Me.GetFaultDetails(transitionBorders))
				Me.SetErrorMessage(outDom, 7, errMessage, "LifeCycle: GetItemNextStates: " & Me.GetFaultString(transitionBorders))
				Exit Sub
			End If
			' Walking alTransitions rather than the get result keeps the response in state-name
			' order. Ids absent from the get result are skipped.
			For i = 0 To alTransitions.Count - 1
				transitionID = CStr(alTransitions.Item(i))
				importedElem = transitionBorders.SelectSingleNode(String.Format("//Item[@id='{0}']", transitionID))
				If Not importedElem Is Nothing Then
					outBorderItems.AppendChild(outBorderItems.OwnerDocument.ImportNode(importedElem, True))
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Forwards to PromoteItem with the same documents.
	''' </summary>
	Public Sub Invoke_PromoteItem(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
		PromoteItem(inDom, outDom)
	End Sub

	''' <summary>
	''' Moves each item matched by id or by a where clause to the state named in the request's state
	''' property. For each item it checks the lock and current state, finds an allowed transition
	''' into the named state within the same life cycle map, and runs the pre-method at once. It
	''' then updates the state via SetItemState, writes an audit entry, and queues the post-method
	''' and promotion email on the transaction. The first failure stops the loop and leaves a fault
	''' in outDom.
	''' </summary>
	Public Sub PromoteItem(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim resultSet, pdataSet As InnovatorDataSet
		Dim commentString As String
		Dim dataGetQuery, constraintString As String
		Dim inItem As XmlElement
		Dim requestItemID, targetState, itemTypeName, itemTypeID, itemType_InstanceTable, tableName_Method, tableName_State, tableName_Transition As String
		Dim itemType As XmlElement
		Dim transitionItem As XmlDocument
		Dim errorMessage, detailMessage As String
		Dim database As InnovatorDatabase
		Dim auditProperties As Hashtable
		Dim isLocked As Boolean
		Dim itemID, itemState, promoteTransitionId, state_id As String
		Dim userID, userIDList As String
		Dim saveHistoryFlag As String
		Dim pretransitionMethod, posttransitionMethod, toState, pretransitionMethodExecRes, EmailMsg As String
		Dim promoteTransitionId_ActionArr As String()

		' outDom starts empty so that faults and results written below do not mix with content
		' from the caller.
		outDom.RemoveAll()

		inItem = CType(inDom.SelectSingleNode("/*[local-name(.)='Envelope']/*[local-name(.)='Body']/*/Item | /Item"), XmlElement)
		'check

		If (inItem Is Nothing) Then
			errorMessage = CCO.ErrorLookup.Lookup("PromoteItem_InternalErrorMalformedXML")
			Me.SetErrorMessage(outDom, 1, errorMessage, "LifeCycle: PromoteItem: Neither /Envelope/Body/PromoteItem/Item nor /Item was found" & inDom.OuterXml)
			Exit Sub
		End If

		requestItemID = inItem.GetAttribute("id")
		' A non-empty id becomes an escaped id='...' filter. Otherwise the where attribute is used
		' as the SQL filter exactly as written, so it may match many items.
		If (Not (requestItemID.Length <= 0)) Then
			constraintString = "id='" & DB.EscapeString(requestItemID) & "'"
		Else
			constraintString = inItem.GetAttribute("where")
		End If

		If (constraintString.Length = 0) Then
			errorMessage = CCO.ErrorLookup.Lookup("PromoteItem_NoIdentifierNoWhereClause")
			Me.SetErrorMessage(outDom, 2, errorMessage, "LifeCycle: PromoteItem: Neither id nor where attribute of Item is specified")
			Exit Sub
		End If

		itemTypeName = inItem.GetAttribute("type")
		If itemTypeName.Length > 0 Then
			itemType = Me.GetItemTypeFromCache(itemTypeName, "name")
			If (itemType Is Nothing) Then
				errorMessage = CCO.ErrorLookup.Lookup("PromoteItem_FailedGetItemType", itemTypeName)
				Me.SetErrorMessage(outDom, 3, errorMessage, "LifeCycle: PromoteItem: GetItemTypeFromCache of " & itemTypeName & " returned Nothing.")
				Exit Sub
			End If
			itemTypeID = itemType.GetAttribute("id")
		Else
			itemTypeID = inItem.GetAttribute("typeId")
			itemType = Me.GetItemTypeFromCache(itemTypeID, "id")
			If (itemType Is Nothing) Then
				errorMessage = CCO.ErrorLookup.Lookup("PromoteItem_FailedGetItemTypeWithID", itemTypeID)
				Me.SetErrorMessage(outDom, 4, errorMessage, "LifeCycle: PromoteItem: GetItemTypeFromCache of id " & itemTypeID & " returned Nothing.")
				Exit Sub
			End If
			itemTypeName = itemType.GetAttribute("name")
		End If

		' The target is a state name, not an id. It is resolved to an id later, within the item's
		' own life cycle map.
		targetState = CCO.XML.GetItemProperty(inItem, "state")
		If (targetState Is Nothing OrElse targetState.Length = 0) Then
			errorMessage = CCO.ErrorLookup.Lookup("PromoteItem_TargetStateNameNotFound")
			Me.SetErrorMessage(outDom, 6, errorMessage, "LifeCycle: PromoteItem: GetItemProperty of state returned an empty String.")
			Exit Sub
		End If

		database = Me.InnDatabase
		itemType_InstanceTable = database.GetTableName(itemType.GetAttribute("instance_data"))

		' locked_by_id and current_state drive the checks in the loop. The state column is read
		' only for the text of fault 10.
		dataGetQuery = " SELECT id, current_state, locked_by_id, state FROM " & itemType_InstanceTable & " WHERE " & constraintString

		resultSet = database.ExecuteSelect(dataGetQuery)

		If (resultSet.Eof) Then
			errorMessage = CCO.ErrorLookup.Lookup("PromoteItem_NoItemsOfTypeFound", itemTypeName)
			Me.SetErrorMessage(outDom, 5, errorMessage, "LifeCycle: PromoteItem: No items of type " & itemTypeName & " found")
			Exit Sub
		End If

		commentString = CCO.XML.GetItemProperty(inItem, "comments")
		' When the type does not save history and the comments property comes back as Nothing, the
		' audit comment defaults to the target state name. An empty but present comments value is
		' kept as it is.
		saveHistoryFlag = itemType.GetAttribute("save_history")
		If (saveHistoryFlag <> "1") Then
			If (IsNothing(commentString)) Then
				commentString = targetState
			End If
		End If

		'check parameterres
		userID = CCO.Variables.GetUserID()
		userIDList = CCO.Permissions.GetIdentityListForUser(userID)
		tableName_Method = Me.InnDatabase.GetTableName("Method")
		tableName_State = Me.InnDatabase.GetTableName("Life_Cycle_State")
		tableName_Transition = Me.InnDatabase.GetTableName("Life_Cycle_Transition")

		' One document is reused for every item. It first holds the fetched item, then the
		' pre-method request, then the updated item given to the audit log and the post-method.
		transitionItem = CCO.XML.CreateXMLDocument()

		'While Promote-query not eof
		While (Not resultSet.Eof)
			itemID = CStr(resultSet.Item("id"))

			' The full item is fetched before any checks. Reassigning inItem below is harmless
			' because targetState and commentString were already read from the request.
			CCO.GetItem.GetSingleItem(itemTypeName, itemID, transitionItem)
			If CCO.XML.HasFault(transitionItem, False) Then
				errorMessage = CCO.ErrorLookup.Lookup("PromoteItem_FailedGetItemWithIDDetail", itemTypeName, itemID, Me.GetFaultDetails(transitionItem))
				CCO.XML.SetErrorMessage(outDom, 11, errorMessage, "LifeCycle: PromoteItem: " & Me.GetFaultString(transitionItem))
				resultSet.Close()
				Exit Sub
			End If
			inItem = CCO.XML.GetResponseItem(transitionItem)
			' Do not promote the item if it's locked
			isLocked = Not resultSet.IsNull("locked_by_id")

			' The lock test uses the SELECT row (locked_by_id not null), not the fetched item, and
			' a locked item aborts the whole request with code 8.
			If isLocked Then
				errorMessage = CCO.ErrorLookup.Lookup("PromoteItem_PromoteFailedItemLocked", itemTypeName, itemID)
				CCO.XML.SetErrorMessage(outDom, 8, errorMessage, "LifeCycle: PromoteItem: " & itemTypeName & "(" & itemID & ") is locked")
				resultSet.Close()
				Exit Sub
			End If

			' Get the item's current state
			If (resultSet.IsNull("current_state")) Then
				detailMessage = CCO.ErrorLookup.Lookup("PromoteItem_InternalErrorCurrentStateNull")
				Me.SetErrorMessage(outDom, 9, detailMessage, "LifeCycle: PromoteItem: " & itemTypeName & "(" & itemID & ") has null current_state")
				resultSet.Close()
				Exit Sub
			End If
			itemState = CStr(resultSet.Item("current_state"))
			state_id = CStr(resultSet.Item("state"))

			'Get next promote state transition
			dataGetQuery = " SELECT t.id, t.pre_action, t.post_action, t.to_state " & _
				" FROM " & tableName_Transition & " t, " & _
				"       (" & _
				"       SELECT current_state, created_by_id, owned_by_id, managed_by_id" & _
				"        FROM " & itemType_InstanceTable & _
				"       WHERE id='" & itemID & "'" & _
				"      ) i " & _
				" WHERE t.from_state=i.current_state " & _
				"   AND t.to_state = (" & _
				"                      SELECT id " & _
				"                      FROM " & tableName_State & _
				"                      WHERE name='" & DB.EscapeString(targetState) & _
				"'                        AND source_id=(SELECT source_id FROM " & tableName_State & " WHERE id='" & itemState & "')" & _
				"                     ) " & _
				"  AND (" & _
				"           (t.role IN (" & userIDList & "))" & _
				"       OR" & _
				"           (i.created_by_id='" & userID & "' AND t.role=(SELECT id FROM " & CCO.DB.tblIdentity & " WHERE name='Creator'))" & _
				"       OR" & _
				"           (i.owned_by_id IN (" & userIDList & ") AND t.role=(SELECT id FROM " & CCO.DB.tblIdentity & " WHERE name='Owner'))" & _
				"       OR" & _
				"           (i.managed_by_id IN (" & userIDList & ") AND t.role=(SELECT id FROM " & CCO.DB.tblIdentity & " WHERE name='Manager'))" & _
				"       )"
			' The target state is looked up by name only among states whose source_id (their life
			' cycle map) equals that of the item's current state, so the same name in another map
			' is never chosen. The role rules match those of GetItemNextStates.
			pdataSet = database.ExecuteSelect(dataGetQuery)
			' No row means one of three things: the name is unknown in this map, no transition
			' leads there from the current state, or the user's identities do not allow it.
			If (pdataSet.Eof) Then
				detailMessage = CCO.ErrorLookup.Lookup("PromoteItem_InternalErrorTransitionNotFound", itemTypeName, state_id, targetState)
				Me.SetErrorMessage(outDom, 10, detailMessage, "LifeCycle: PromoteItem: Transition to promote " & itemTypeName & " from " & state_id & " to " & targetState & " not found")
				Exit Sub
			End If

			'Get promote transition attributes
			pretransitionMethod = CStr(pdataSet.Item("pre_action", ""))
			' pre_action and post_action hold Method ids. The "" default covers null columns, and
			' an empty value means there is no method to run.
			posttransitionMethod = CStr(pdataSet.Item("post_action", ""))
			toState = CStr(pdataSet.Item("to_state"))
			promoteTransitionId = CStr(pdataSet.Item("id"))
			pdataSet.Close()

			'execute pretransitionMethod
			If (pretransitionMethod.Length > 0) Then
				'find method
				dataGetQuery = " SELECT name FROM " & tableName_Method & " WHERE id='" & pretransitionMethod & "'"
				' The pre-method id is resolved to a method name and run synchronously before the
				' state changes. Its result lands in outDom, and any fault there aborts this item
				' and all later ones.
				pdataSet = database.ExecuteSelect(dataGetQuery)
				'check
				If pdataSet.Eof Then
					detailMessage = CCO.ErrorLookup.Lookup("PromoteItem_FailedGetPreMethod", pretransitionMethod)
					Me.SetErrorMessage(outDom, 11, detailMessage, "LifeCycle: PromoteItem: Transition Pre-Method " & pretransitionMethod & " not found")
					Exit Sub
				End If
				pretransitionMethod = CStr(pdataSet.Item("name"))
				pdataSet.Close()

				' The fetched item is copied into a fresh request whose action is the method name,
				' and that request is applied through ApplyMethod.
				inItem.SetAttribute("action", pretransitionMethod)
				transitionItem.RemoveAll()
				transitionItem.AppendChild(transitionItem.ImportNode(inItem, True))
				CCO.ApplyItem.ApplyMethod(transitionItem, outDom)
				If (CCO.XML.HasFault(outDom, False)) Then
					promoteTransitionId_ActionArr = New String(2) {pretransitionMethod, itemTypeName, Me.GetFaultDetails(outDom)}
					pretransitionMethodExecRes = CCO.ErrorLookup.Lookup("PromoteItem_ApplyMethodFailed", promoteTransitionId_ActionArr)
					CCO.XML.SetErrorMessage(outDom, 11, pretransitionMethodExecRes, "LifeCycle: PromoteItem: " & Me.GetFaultString(outDom))
					Exit Sub
				End If
			End If

			'SETTING NEW STATE
			If (Not Me.SetItemState(itemType_InstanceTable, itemTypeName, itemID, promoteTransitionId, toState, outDom, False, False)) Then
				' SetItemState gets the found transition id, so it queues no email of its own; the
				' promotion email is queued further down instead. A failure is reported as code 12
				' using the fault SetItemState left in outDom.
				detailMessage = CCO.ErrorLookup.Lookup("PromoteItem_SetItemStateFailed", Me.GetFaultDetails(outDom))
				CCO.XML.SetErrorMessage(outDom, 12, detailMessage, "LifeCycle: PromoteItem: " & Me.GetFaultString(outDom))
				Exit Sub
			End If

			' Get the item and send its details in the response
			CCO.GetItem.GetSingleItem(itemTypeName, itemID, outDom)
			' SetItemState left "Ok." in outDom, and the fetch above replaces it with the promoted
			' item. That item is then copied into transitionItem so the audit entry and
			' post-method see post-promotion values.
			If CCO.XML.HasFault(outDom, False) Then
				errorMessage = CCO.ErrorLookup.Lookup("PromoteItem_FailedGetItemWithIDDetail", itemTypeName, itemID, Me.GetFaultDetails(outDom))
				CCO.XML.SetErrorMessage(outDom, 13, errorMessage, "LifeCycle: PromoteItem: " & Me.GetFaultString(outDom))
				Exit Sub
			End If
			transitionItem.ReplaceChild( _
				transitionItem.ImportNode(CCO.XML.GetResponseItem(outDom), True), _
				transitionItem.DocumentElement)

			'AUDIT LOG ADDED
			auditProperties = New Hashtable()
			' Every item in one request is audited with the same comment chosen before the loop.
			auditProperties.Add("comments", commentString)
			auditProperties.Add("id", transitionItem.DocumentElement.GetAttribute("id"))
			CCO.ApplyItem.AddAuditLogEntry(transitionItem.DocumentElement.GetAttribute("type"), "Promote", auditProperties)
			auditProperties = Nothing

			'TRANSACTION ADDED
			'execute posttransitionMethod
			If (posttransitionMethod.Length > 0) Then
				'find method
				dataGetQuery = " SELECT name FROM  " & tableName_Method & " WHERE id='" & posttransitionMethod & "'"
				pdataSet = database.ExecuteSelect(dataGetQuery)
				'check
				If pdataSet.Eof Then
					detailMessage = CCO.ErrorLookup.Lookup("PromoteItem_FailedGetPostMethod", posttransitionMethod)
					Me.SetErrorMessage(outDom, 13, detailMessage, "LifeCycle: PromoteItem: Transition Post-Method " & posttransitionMethod & " not found")
					Exit Sub
				End If
				posttransitionMethod = CStr(pdataSet.Item("name"))
				pdataSet.Close()

				' The post-method is not run here. It is registered on the transaction together
				' with the updated item XML, the target state and the transition id.
				CCO.Transaction.TransactionAddPostMethod(transitionItem.OuterXml, posttransitionMethod, toState, promoteTransitionId)
			End If
			' The promotion email is queued for every promoted item, whether or not a post-method
			' exists.
			EmailMsg = "<Item type='" & itemTypeName & "' id='" & itemID & "' />"
			CCO.Transaction.TransactionAddPromoteEmail(toState, promoteTransitionId, EmailMsg)
			resultSet.MoveNext()
		End While
		resultSet.Close()

		' Reached only if every matched item was promoted without a fault.
		CCO.XML.MakeResponseMessage(outDom, "Ok.")

	End Sub

	''' <summary>
	''' Sends each matched item back to the start state of its current life cycle map. Items with no
	''' current state, or whose map yields no start state, get the type's default life cycle through
	''' SetDefaultLifecycle_internal. The rest are set directly, audited and recached, and each
	''' updated item, re-read from the database, is appended to the response.
	''' </summary>
	Public Sub ResetLifecycle(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
		Dim resultSet, pdataSet As InnovatorDataSet
		Dim selectQuery, itemTypeName, itemTypeID As String
		Dim itemBorders As XmlElement
		Dim detailMessage, itemID As String
		Dim auditProperties As Hashtable
		Dim constraintString As String
		Dim itemType As XmlElement
		Dim itemType_InstanceTable, requestItemID As String
		Dim inItem As XmlElement
		Dim itemCurrentState As String
		Dim database As InnovatorDatabase
		Dim transitionItem As XmlDocument
		Dim fetchCurrentItem As XmlDocument
		Dim tableName_State As String
		Dim errMessage As String
		Dim currentItem As XmlElement
		Dim errorMessage As String
		Dim tableName_Map As String


		'decode a ResetLifeCycle request
		inItem = CType(inDom.SelectSingleNode("/*[local-name(.)='Envelope']/*[local-name(.)='Body']/*/Item | /Item"), XmlElement)

		If (inItem Is Nothing) Then
			errorMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_InternalErrorMalformedXML")
			Me.SetErrorMessage(outDom, 1, errorMessage, "LifeCycle: ResetLifecycle: Neither /Envelope/Body/ResetLifecycle/Item nor /Item was found" & inDom.OuterXml)
			Exit Sub
		End If
		requestItemID = inItem.GetAttribute("id")

		If (requestItemID <> "") Then
			constraintString = "id='" & DB.EscapeString(requestItemID) & "'"
		Else
			constraintString = inItem.GetAttribute("where")
		End If

		If (constraintString = "") Then
			errorMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_NoIdentifierNoWhereClause")
			Me.SetErrorMessage(outDom, 2, errorMessage, "LifeCycle: ResetLifecycle: Neither id nor where attribute of Item is specified")
			Exit Sub
		End If
		itemTypeName = inItem.GetAttribute("type")

		If (itemTypeName <> "") Then
			itemType = Me.GetItemTypeFromCache(itemTypeName, "name")
			If (itemType Is Nothing) Then
				errorMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_FailedGetItemType", itemTypeName)
				Me.SetErrorMessage(outDom, 3, errorMessage, "LifeCycle: ResetLifecycle: GetItemTypeFromCache of " & itemTypeName & " returned Nothing.")
				Exit Sub
			End If
			itemTypeID = itemType.GetAttribute("id")
		Else
			itemTypeID = inItem.GetAttribute("typeId")
			itemType = Me.GetItemTypeFromCache(itemTypeID, "id")
			If (itemType Is Nothing) Then
				detailMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_FailedGetItemTypeWithID", itemTypeID)
				Me.SetErrorMessage(outDom, 4, detailMessage, "LifeCycle: ResetLifecycle: GetItemTypeFromCache of ID " & itemTypeID & " returned Nothing.")
				Exit Sub
			End If
			itemTypeName = itemType.GetAttribute("name")
		End If

		' Reset only after validation, as in GetItemNextStates.
		outDom.LoadXml("<AML/>")

		database = Me.InnDatabase
		itemType_InstanceTable = Me.InnDatabase.GetTableName(itemType.GetAttribute("instance_data"))

		selectQuery = " SELECT id, current_state " & _
			" FROM " & itemType_InstanceTable & _
			" WHERE " & constraintString
		resultSet = database.ExecuteSelect(selectQuery)

		' An empty match is reported as fault 5 rather than returned as an empty response.
		If (resultSet.Eof) Then
			errorMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_FailedGetItemType", itemTypeName)
			Me.SetErrorMessage(outDom, 5, errorMessage, "LifeCycle: ResetLifecycle: " & itemTypeName & " not found")
			Exit Sub
		End If

		' transitionItem is a single Item element whose id and action are rewritten for each row.
		' It serves both as the request to SetDefaultLifecycle_internal and as the recache
		' request.
		transitionItem = CreateXMLDocument()
		fetchCurrentItem = CreateXMLDocument()

		transitionItem.LoadXml("<Item type='" & itemTypeName & "' id='' />")
		currentItem = transitionItem.DocumentElement
		itemBorders = MakeBorders(outDom)
		tableName_State = Me.InnDatabase.GetTableName("Life_Cycle_State")
		tableName_Map = Me.InnDatabase.GetTableName("Life_Cycle_Map")

		While (Not resultSet.Eof)
			itemID = CStr(resultSet.Item("id"))
			currentItem.SetAttribute("id", itemID)
			' Clearing the action on each pass matters because a previous row may have set it to
			' "recache".
			currentItem.SetAttribute("action", "")

			If (resultSet.IsNull("current_state")) Then
				' With its id set, the internal routine handles just this one item and writes its
				' result or fault into fetchCurrentItem.
				Me.SetDefaultLifecycle_internal(transitionItem, fetchCurrentItem, False)
				If Me.HasFault(fetchCurrentItem, True) Then
					errMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_SetDefaultLifeCycleFailed", itemTypeName, itemID, Me.GetFaultDetails(fetchCurrentItem))
					Me.SetErrorMessage(outDom, 6, errMessage, "LifeCycle: ResetLifecycle: " & Me.GetFaultString(fetchCurrentItem))
					Exit Sub
				End If
				' The result is tested twice, with HasFault's second argument True and then False.
				' Only when the second test also passes is the item re-read and appended;
				' otherwise the row is skipped without a fault.
				If Not Me.HasFault(fetchCurrentItem, False) Then

					'Now get the current item from DB
					Me.GetSingleItem(itemTypeName, itemID, fetchCurrentItem)
					If Me.HasFault(fetchCurrentItem, False) Then
						errMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_FailedGetItemDetail", itemTypeName, Me.GetFaultDetails(fetchCurrentItem))
						Me.SetErrorMessage(outDom, 9, errMessage, "LifeCycle: ResetLifecycle: " & Me.GetFaultString(fetchCurrentItem))
						Exit Sub
					End If

					'Now insert this item in the outdom borders
					itemBorders.AppendChild(itemBorders.OwnerDocument.ImportNode(Me.GetResponseItem(fetchCurrentItem), True))
				End If
			Else
				itemCurrentState = CStr(resultSet.Item("current_state"))

				'Find a start state for the current item
				selectQuery = " SELECT  id " & _
				" FROM " & tableName_State & _
				" WHERE id=(" & _
				"      SELECT start_state " & _
				"       FROM " & tableName_Map & _
				"      WHERE  id=( SELECT source_id  FROM " & tableName_State & " WHERE id='" & itemCurrentState & "') " & _
				")"

				' The chain runs from the current state to its source_id (the map), then to that
				' map's start_state, then to the state row itself, which confirms the start state
				' exists.
				pdataSet = database.ExecuteSelect(selectQuery)
				' Didn't find a start state for the current item? Then set a default lifecycle, if exists
				If (pdataSet.Eof) Then
					' With no start state, this falls back to the default life cycle, exactly as
					' for an item with no current state.
					pdataSet.Close()
					Me.SetDefaultLifecycle_internal(transitionItem, fetchCurrentItem, False)
					If Me.HasFault(fetchCurrentItem, True) Then
						errMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_SetDefaultLifeCycleFailed", itemTypeName, itemID, Me.GetFaultDetails(fetchCurrentItem))
						Me.SetErrorMessage(outDom, 6, errMessage, "LifeCycle: ResetLifecycle: " & Me.GetFaultString(fetchCurrentItem))
						Exit Sub
					End If
					If Not Me.HasFault(fetchCurrentItem, False) Then

						'Now get the current item from DB
						Me.GetSingleItem(itemTypeName, itemID, fetchCurrentItem)
						If Me.HasFault(fetchCurrentItem, False) Then
							errMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_FailedGetItemDetail", itemTypeName, Me.GetFaultDetails(fetchCurrentItem))
							Me.SetErrorMessage(outDom, 9, errMessage, "LifeCycle: ResetLifecycle: " & Me.GetFaultString(fetchCurrentItem))
							Exit Sub
						End If

						'Now insert this item in the outdom borders
						itemBorders.AppendChild(itemBorders.OwnerDocument.ImportNode(Me.GetResponseItem(fetchCurrentItem), True))
					End If
				Else
					'Got a start_state now set it for the current ItemID
					If (Not Me.SetItemState(itemType_InstanceTable, itemTypeName, itemID, "", CStr(pdataSet.Item("id")), fetchCurrentItem, False, False)) Then
						' The empty transition id passed above makes SetItemState queue an
						' initial-state email for this item. A failure aborts with code 6.
						errMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_SetItemStateFailed", itemTypeName, itemID, Me.GetFaultDetails(fetchCurrentItem))
						Me.SetErrorMessage(outDom, 6, errMessage, "LifeCycle: ResetLifecycle: " & Me.GetFaultString(fetchCurrentItem))
						pdataSet.Close()
						Exit Sub
					End If
					pdataSet.Close()

					'Now get the current item from DB
					Me.GetSingleItem(itemTypeName, itemID, fetchCurrentItem)
					If Me.HasFault(fetchCurrentItem, False) Then
						errMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_FailedGetItemDetail", itemTypeName, Me.GetFaultDetails(fetchCurrentItem))
						Me.SetErrorMessage(outDom, 9, errMessage, "LifeCycle: ResetLifecycle: " & Me.GetFaultString(fetchCurrentItem))
						Exit Sub
					End If
					' The re-read item supplies the id and type recorded in the audit entry.
					inItem = Me.GetResponseItem(fetchCurrentItem)
					auditProperties = New Hashtable()
					auditProperties.Add("id", inItem.GetAttribute("id"))
					CCO.ApplyItem.AddAuditLogEntry(inItem.GetAttribute("type"), "Reset Life Cycle State", auditProperties)
					auditProperties = Nothing

					' The same Item element is re-sent with action="recache", and a fault aborts
					' with code 10.
					currentItem.SetAttribute("action", "recache")
					Me.ApplyItem(transitionItem, fetchCurrentItem)
					'check
					If Me.HasFault(fetchCurrentItem, True) Then
						errMessage = CCO.ErrorLookup.Lookup("ResetLifecycle_RecacheFailed", itemTypeName, Me.GetFaultDetails(fetchCurrentItem))
						Me.SetErrorMessage(outDom, 10, errMessage, "LifeCycle: ResetLifecycle: " & Me.GetFaultString(fetchCurrentItem))
						Exit Sub
					End If

					'Now insert this item in the outdom borders
					If Not Me.HasFault(fetchCurrentItem, False) Then
						itemBorders.AppendChild(itemBorders.OwnerDocument.ImportNode(Me.GetResponseItem(fetchCurrentItem), True))
					End If
				End If
			End If
			resultSet.MoveNext()
		End While
		resultSet.Close()
	End Sub

	'/*<function name="SetDefaultLifecycle">*/
	Friend Sub SetDefaultLifecycle_internal(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, _
									Optional ByVal skipBehaviorCheckOnRelships As Boolean = False)
		' Assigns the item type's default life cycle to one item (by id) or to every item matched
		' by a where clause, putting each into the map's start state. It has no permission check,
		' so internal callers such as ResetLifecycle bypass the root/admin test done in
		' SetDefaultLifecycle. The request's serverEvents and addAuditLogEntry attributes control
		' event suppression and auditing, and skipBehaviorCheckOnRelships is passed through to
		' SetItemState.
		Dim resultSet As InnovatorDataSet
		Dim itemID_constraint, itemType_name, itemType_id As String
		Dim Definition As String
		Dim itemBorders As XmlElement
		Dim addAuditLogEntry_Flag As Boolean
		Dim auditProperties As Hashtable
		Dim constraintString As String
		Dim itemType As XmlElement
		Dim itemType_InstanceTable As String
		Dim inItem As XmlElement
		Dim database As InnovatorDatabase
		Dim transitionItem As XmlDocument
		Dim fetchCurrentItem As XmlDocument
		Dim tableName_State, myStateID, tableName_Map, getItemType_query As String
		Dim errMessage, stateName As String
		Dim currentItem As XmlElement
		Dim errorMessage, defaultLifecycle As String
		Dim i As Integer
		Dim serverEvents_Flag As Boolean

		inItem = CType(inDom.SelectSingleNode("/*[local-name(.)='Envelope']/*[local-name(.)='Body']/*/Item | /Item"), XmlElement)
		If (inItem Is Nothing) Then
			errorMessage = CCO.ErrorLookup.Lookup("SetDefaultLifecycle_internal_InternalErrorMalformedXML")
			Me.SetErrorMessage(outDom, 1, errorMessage, "LifeCycle: SetDefaultLifecycle_internal: Neither /Envelope/Body/SetDefaultLifecycle/Item nor /Item was found" & inDom.OuterXml)
			Exit Sub
		End If
		itemID_constraint = inItem.GetAttribute("id")

		If (itemID_constraint <> "") Then
			constraintString = "id='" & DB.EscapeString(itemID_constraint) & "'"
		Else
			constraintString = inItem.GetAttribute("where")
		End If

		If (constraintString = "") Then
			errorMessage = CCO.ErrorLookup.Lookup("SetDefaultLifecycle_internal_NoIdentifierNoWhereClause")
			Me.SetErrorMessage(outDom, 2, errorMessage, "LifeCycle: SetDefaultLifecycle_internal: Neither id nor where attribute of Item is specified")
			Exit Sub
		End If
		itemType_name = inItem.GetAttribute("type")

		If (itemType_name <> "") Then
			itemType = Me.GetItemTypeFromCache(itemType_name, "name")
			If (itemType Is Nothing) Then
				errorMessage = CCO.ErrorLookup.Lookup("SetDefaultLifecycle_internal_FailedGetItemType", itemType_name)
				Me.SetErrorMessage(outDom, 3, errorMessage, "LifeCycle: SetdefaultLifecycle_internal: GetItemTypeFromCache of " & itemType_name & " returned Nothing.")
				Exit Sub
			End If
			itemType_id = itemType.GetAttribute("id")
		Else
			itemType_id = inItem.GetAttribute("typeId")
			itemType = Me.GetItemTypeFromCache(itemType_id, "id")
			If (itemType Is Nothing) Then
				errorMessage = CCO.ErrorLookup.Lookup("SetDefaultLifecycle_internal_FailedGetItemTypeWithID", itemType_id)
				Me.SetErrorMessage(outDom, 4, errorMessage, "LifeCycle: SetDefaultLifecycle_internal: GetItemTypeFromCache of ID " & itemType_id & " returned Nothing.")
				Exit Sub
			End If
			itemType_name = itemType.GetAttribute("name")
		End If

		' After the reset, an item type with no default_lifecycle produces fault code 0.
		outDom.LoadXml("<AML/>")

		'Getting the default Lifecycle of the item type
		If (itemType.GetAttribute("default_lifecycle") = "") Then
			errorMessage = CCO.ErrorLookup.Lookup("SetDefaultLifecycle_internal_NoDefaultLifecycle", itemType_name)
			Me.SetErrorMessage(outDom, 0, errorMessage, "LifeCycle: SetDefaultLifecycle_internal: GetAttribute default_lifecycle returned Nothing.")
			Exit Sub
		End If

		' Only the exact value "0" turns server events off. An absent attribute or any other value
		' leaves them on.
		If (inItem.GetAttribute("serverEvents") = "0") Then
			serverEvents_Flag = False
		Else
			serverEvents_Flag = True
		End If

		' Auditing is on when the attribute is absent. Otherwise only "yes" enables it, so "no",
		' "1" or "true" all disable it.
		If (inItem.GetAttribute("addAuditLogEntry") = "") Then
			addAuditLogEntry_Flag = True
		Else
			addAuditLogEntry_Flag = (inItem.GetAttribute("addAuditLogEntry") = "yes")
		End If

		itemType_InstanceTable = Me.InnDatabase.GetTableName(itemType.GetAttribute("instance_data"))

		defaultLifecycle = itemType.GetAttribute("default_lifecycle")
		tableName_State = Me.InnDatabase.GetTableName("Life_Cycle_State")
		tableName_Map = Me.InnDatabase.GetTableName("Life_Cycle_Map")
		database = Me.InnDatabase

		' Resolves the default map's start_state to a state row. The state's name becomes the
		' audit comment when no comments property was sent.
		getItemType_query = " SELECT id, name " & _
		 " FROM " & tableName_State & _
		" WHERE  id=(SELECT start_state " & _
		"                  FROM " & tableName_Map & _
		"                  WHERE id='" & defaultLifecycle & "')"


		resultSet = database.ExecuteSelect(getItemType_query)

		If (resultSet.Eof) Then
			errorMessage = CCO.ErrorLookup.Lookup("SetDefaultLifecycle_internal_startStatenotFound", itemType_name)
			Me.SetErrorMessage(outDom, 6, errorMessage, "LifeCycle: SetDefaultLifecycle_internal: Start State for Life Cycle of """ & itemType_name & """ not found")
			resultSet.Close()
			Exit Sub
		End If

		myStateID = CStr(resultSet.Item("id"))
		stateName = CStr(resultSet.Item("name"))
		resultSet.Close()
		resultSet = Nothing

		'AUDIT LOG ADDED
		Definition = Me.GetItemProperty(inItem, "comments")

		' A comments property that comes back as Nothing falls back to the start state's name.
		If IsNothing(Definition) Then
			Definition = stateName
		End If

		transitionItem = CreateXMLDocument()
		fetchCurrentItem = CreateXMLDocument()

		transitionItem.LoadXml("<Item type='" & itemType_name & "' id='' action='recache' />")
		currentItem = transitionItem.DocumentElement
		itemBorders = MakeBorders(outDom)

		Dim alFakeArgument As New ArrayList()

		' For a where clause, every matching id is read and the result set closed before any state
		' changes. The loop therefore works on a fixed list even if the filter depends on columns
		' the loop changes.
		If itemID_constraint = "" Then
			resultSet = database.ExecuteSelect(String.Concat("SELECT id FROM ", _
			itemType_InstanceTable, _
			" WHERE ", _
			constraintString))

			While Not resultSet.Eof
				alFakeArgument.Add(CStr(resultSet.Item("id")))
				resultSet.MoveNext()
			End While

			resultSet.Close()
		Else
			' With an id, no query is run and the id is used without checking that a matching row
			' exists.
			alFakeArgument.Add(itemID_constraint)
		End If

		For i = 0 To (alFakeArgument.Count - 1)

			itemID_constraint = CStr(alFakeArgument(i))

			currentItem.SetAttribute("id", itemID_constraint)
			If (serverEvents_Flag = False) Then
				currentItem.SetAttribute("serverEvents", "0")
			End If

			' Passing Nothing as transitionID makes SetItemState queue an initial-state email for
			' each item. Not serverEvents_Flag becomes its skipServerEvents, which marks that
			' email's Item with serverEvents='0'.
			If (Not Me.SetItemState(itemType_InstanceTable, _
			itemType_name, _
			itemID_constraint, _
			Nothing, _
			myStateID, _
			fetchCurrentItem, _
			Not serverEvents_Flag, _
			skipBehaviorCheckOnRelships)) Then

				' The first failing item stops the loop with code 7.
				errMessage = CCO.ErrorLookup.Lookup("SetDefaultLifecycle_internal_SetItemStateFailed", itemType_name, itemID_constraint, Me.GetFaultDetails(fetchCurrentItem))
				Me.SetErrorMessage(outDom, 7, errMessage, "LifeCycle: SetDefaultLifecycle_internal: " & Me.GetFaultString(fetchCurrentItem))
				Exit Sub
			End If

			'AUDIT LOG ADDED
			If (addAuditLogEntry_Flag) Then
				' One audit entry is written per item, all sharing the same comment.
				auditProperties = New Hashtable()
				auditProperties.Add("comments", Definition)
				auditProperties.Add("id", itemID_constraint)
				CCO.ApplyItem.AddAuditLogEntry(itemType_name, "SetDefaultLifecycle", auditProperties)
				auditProperties = Nothing
			End If
		Next

		resultSet = Nothing
		database = Nothing
	End Sub

	''' <summary>
	''' Public entry that requires the caller to hold the root or admin identity before running
	''' SetDefaultLifecycle_internal.
	''' </summary>
	Public Sub SetDefaultLifecycle(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)

		If Not (CCO.Permissions.UserHasRootOrAdminIdentity()) Then
			Dim errorMessage As String = CCO.ErrorLookup.Lookup("SetDefaultLifecycle_NoPermissionForOperation")
			SetErrorMessage(outDom, 1, errorMessage, "LifeCycle: SetDefaultLifecycle: You have no permission to perform this operation")
			Exit Sub
		End If

		SetDefaultLifecycle_internal(inDom, outDom, False)

	End Sub

	''' <summary>
	''' Writes a new state onto one item row: state id and name, is_released, not_lockable, the
	''' modification stamp and, when the state defines one, its permission. For versionable types
	''' entering a released state it first validates and then fills the release and effective dates.
	''' It can also push the state's item_behavior onto relationship rows, and it queues an
	''' initial-state email when no transition id was given. It returns False with a fault in outDom
	''' on failure, otherwise True with "Ok." in outDom.
	''' </summary>
	Private Function SetItemState(ByRef tableName As String, ByRef itemTypeName As String, ByRef itemID As String, _
									ByRef transitionID As String, _
									ByRef newStateID As String, ByRef outDom As XmlDocument, _
									Optional ByVal skipServerEvents As Boolean = False, _
									Optional ByVal skipBehaviorCheckOnRelships As Boolean = False) As Boolean
		Dim selectQuery, dateQuery As String
		Dim database As InnovatorDatabase
		Dim stateItem, itemType As XmlElement
		Dim detailMessage, errMessage, stateName, isReleased As String
		Dim setNotLockableValue, setItemBehaviorValue, newStatePermissionId As String
		Dim userId, modifiedOn As String
		Dim isEmailSent As Boolean
		Dim realtedItemType_instanceTable As String
		Dim relatedItemType As XmlElement
		Dim tableName_relationship As String
		Dim subSelectQuery As String
		Dim relatedItemType_ID, state_TableName As String
		Dim status As Boolean
		Dim itemsColl As IList
		Dim relships_instanceTable As String
		Dim updateQuery As String
		Dim dSet As InnovatorDataSet
		Dim TodayString As String
		Dim escapedItemID As String

		status = True
		isEmailSent = False

		' A missing or empty transition id marks a state set that is not a promotion. A generated
		' id such as "Aras_0" plus 32 underscores is written back through the ByRef argument, and
		' the email flag is raised.
		If (transitionID = "" Or IsNothing(transitionID)) Then
			transitionID = "Aras_" & Aras_UnexistingTransition_Counter
			Aras_UnexistingTransition_Counter = Aras_UnexistingTransition_Counter + 1
			transitionID = transitionID & New String("_"c, 32) 'Length of guid =32
			isEmailSent = True 'in case of setting init state in promoting, we need this email below
		End If

		database = Me.InnDatabase
		state_TableName = Me.InnDatabase.GetTableName("Life_Cycle_State")
		tableName_relationship = Me.InnDatabase.GetTableName("Life_Cycle_Map")

		'Getting a state item
		stateItem = CCO.Cache.GetLCSFromCache(newStateID)

		' State settings come from the life cycle state cache. An unknown state id fails with code
		' 1 before anything is written.
		If (stateItem Is Nothing) Then
			status = False
			detailMessage = CCO.ErrorLookup.Lookup("SetItemState_FailedGetStateWithID", newStateID)
			Me.SetErrorMessage(outDom, 1, detailMessage, "LifeCycle: SetItemState: GetLCSFromCache of " & newStateID & " returned Nothing.")
			Return status
		End If

		stateName = stateItem.GetAttribute("name")
		isReleased = stateItem.GetAttribute("set_is_released")
		setNotLockableValue = stateItem.GetAttribute("set_not_lockable")
		setItemBehaviorValue = stateItem.GetAttribute("item_behavior")
		newStatePermissionId = stateItem.GetAttribute("state_permission_id")

		'Set the user details
		userId = CCO.Variables.GetRunAsUserID()
		' The run-as user is stamped as modifier. modifiedOn is already an SQL date expression,
		' which is why it is left unquoted in the UPDATE.
		modifiedOn = Me.InnDatabase.ConvertDotNetDateToSqlDate(DateTime.Now)

		itemType = Me.GetItemTypeFromCache(itemTypeName, "name")

		escapedItemID = DB.EscapeString(itemID)

		' Flags are copied verbatim from the state. For example, a state with set_is_released="1"
		' and set_not_lockable="0" writes is_released='1' and not_lockable='0'.
		selectQuery = String.Format("UPDATE {0} SET current_state='{1}', state='{2}',is_released='{3}', not_lockable='{4}', modified_on={5}, modified_by_id='{6}' ", _
		tableName, newStateID, DB.EscapeString(stateName), isReleased, setNotLockableValue, modifiedOn, userId)

		If newStatePermissionId <> "" Then
			selectQuery = selectQuery & String.Format(", permission_id='{0}'", newStatePermissionId)
		End If

		' Date handling applies only when the type is versionable and the new state sets
		' is_released to "1".
		If itemType.GetAttribute("is_versionable") = "1" AndAlso isReleased = "1" Then
			'If item is versionable need to check effective_date if its last version with is_released=0 and set current date to release_date, if necessary
			dateQuery = String.Format("SELECT release_date, effective_date, is_released from {0} WHERE id='{1}'", _
				tableName, escapedItemID)
			dSet = database.ExecuteSelect(dateQuery)
			' The check runs only when the row exists, has an effective_date and is not already
			' released. It fails if effective_date is before release_date, or, when there is no
			' release_date, if effective_date is before today. For example, an unreleased item
			' with effective_date yesterday and no release_date is rejected with code 6, and the
			' UPDATE never runs.
			If Not dSet.Eof AndAlso Not dSet.IsNull("effective_date") AndAlso _
			   CStr(dSet.Item("is_released")) <> "1" Then
				'if effective_date exist and is_released <> 1 check effective_date
				If Not dSet.IsNull("release_date") AndAlso _
					CDate(dSet.Item("effective_date")) < CDate(dSet.Item("release_date")) _
					OrElse _
					dSet.IsNull("release_date") AndAlso CDate(dSet.Item("effective_date")) < Date.Today() Then
					dSet.Close()
					status = False
					detailMessage = CCO.ErrorLookup.Lookup("SetItemState_EffectiveDatePropInvalid", itemTypeName)
					Me.SetErrorMessage(outDom, 6, detailMessage, "LifeCycle: SetItemState: Effective date is less than today")
					Return status
				End If
			End If
			dSet.Close()
			TodayString = InnDatabase.ConvertDotNetDateToSqlDate(System.DateTime.Now)
			' release_date is set to now only if it is empty. In the effective_date CASE,
			' release_date refers to the value before this UPDATE, so effective_date is filled
			' only when both dates were empty.
			selectQuery = selectQuery & _
				String.Format(", release_date=CASE WHEN release_date IS NULL THEN {0} ELSE release_date END", _
					TodayString)
			selectQuery = selectQuery & _
				String.Format(", effective_date=CASE WHEN release_date IS NULL AND effective_date IS NULL THEN {0} ELSE effective_date END", _
					TodayString)
		End If

		' The WHERE goes last so that the optional SET clauses above land before it.
		selectQuery = selectQuery & String.Format(" WHERE id='{0}'", escapedItemID)

		database.ExecuteSQL(selectQuery)
		'Clear the cache for selected IR
		CCO.Cache.ClearCachedItem(itemTypeName, itemID)

		' Cached copies of the item were dropped above so later reads see the new state. Behavior
		' propagation then runs only when the new state defines item_behavior and the caller did
		' not ask to skip it. For each relationship type whose related item type is versionable,
		' it acts only if some row from this item has a related item and non-hard behavior.
		If Not (setItemBehaviorValue = "") AndAlso Not skipBehaviorCheckOnRelships Then
			Dim rel_type As XmlElement

			'#Step 1 - Check behavior of actualy updated IR item
			'#Step 2 - Check if there exists any relationship to that IR has behavior = "hard_fixed" or "hard_float"
			'#Step 3 - If not then we can change behavior for related item
			itemsColl = Me.CCO.Cache.GetRelListFromCache(itemType.GetAttribute("id"), True)
			For Each rel_type In itemsColl
				'Also check below in each if the behavior being set is still allowed. For e.g. if rel_type is 
				'versionable and rel_type is set with behavior "Float", then it is not allowed. So fix up 
				'the behavior to its proper value

				'The above problem is seen not just when we have a relationship with
				'itemType versionable and rel_type is set with behavior "Float", but also -
				'1) if itemType is NOT versionable/ itermediate versionable and
				'   rel_type is set with behavior "hard_fisxed/hard_float" as when the current_state is set to 'alpha/beta/preliminary/released', 
				'   those currentstate, behaviors are set for those rel_types
				'2) if itemTpe is Generally versionable and 
				'   rel_types is set with behavior "Float", then it is not allowed.
				Dim rItemType As XmlElement = CCO.Cache.GetItemTypeFromCache(rel_type.GetAttribute("related_id"), "id")

				If Not rItemType Is Nothing AndAlso rItemType.GetAttribute("is_versionable").Equals("1") Then
					relships_instanceTable = database.GetTableName(rel_type.GetAttribute("instance_data")) 'select instance_data field from the selected Item type(for ex Document)
					selectQuery = "SELECT 1 WHERE EXISTS(SELECT * FROM " & relships_instanceTable & " WHERE source_id='" & escapedItemID & "' " & _
						" AND related_id IS NOT NULL AND behavior!='hard_fixed' AND behavior!='hard_float')"
					dSet = database.ExecuteSelect(selectQuery)
					If Not dSet.Eof Then
						dSet.Close()
						' For float behaviors, rows pointing at a versionable, non-relationship
						' related type are re-pointed to the current generation: the related
						' item's config_id finds the row with is_current='1'. Rows already float,
						' hard_fixed or hard_float are not re-pointed.
						If setItemBehaviorValue = "float" Or setItemBehaviorValue = "hard_float" Then
							relatedItemType_ID = rel_type.GetAttribute("related_itemtype_name")
							If (relatedItemType_ID <> "") Then
								relatedItemType = Me.GetItemTypeFromCache(relatedItemType_ID, "name")
								' This related type is looked up by related_itemtype_name,
								' separately from rItemType, which came from related_id. A missing
								' type returns code 2 after the state row has already been
								' updated.
								If (relatedItemType Is Nothing) Then
									errMessage = CCO.ErrorLookup.Lookup("SetItemState_FailedGetRelatedItemType", relatedItemType_ID, itemTypeName)
									Me.SetErrorMessage(outDom, 2, errMessage, "LifeCycle: SetItemState: GetItemTypeFromCache of " & relatedItemType_ID & " returned Nothing.")
									status = False
									Return status
								Else
									If relatedItemType.GetAttribute("is_relationship") = "0" And relatedItemType.GetAttribute("is_versionable") = "1" Then
										realtedItemType_instanceTable = database.GetTableName(relatedItemType.GetAttribute("instance_data")) 'select instance_data field from the selected Item type(for ex Document)
										relships_instanceTable = database.GetTableName(rel_type.GetAttribute("instance_data")) 'select instance_data field from the selected Item type(for ex Document)

										'Check if there are any children who are not current and also have behavior == "hard_fixed" / "hard_float".
										'Update such children's behavior
										subSelectQuery = " WHERE source_id='" & escapedItemID & "' AND related_id IS NOT NULL " & _
											"   AND behavior!='float' AND behavior!='hard_fixed' AND behavior!='hard_float' " & _
											"   AND EXISTS(SELECT id FROM " & realtedItemType_instanceTable & _
											" WHERE id=" & relships_instanceTable & ".related_id)"

										updateQuery = " UPDATE " & relships_instanceTable & " SET related_id=(" & _
											"     SELECT id " & _
											"     FROM " & realtedItemType_instanceTable & _
											"     WHERE config_id=(SELECT config_id FROM " & _
											realtedItemType_instanceTable & " WHERE id=" & relships_instanceTable & ".related_id) " & _
											"     AND is_current='1') " & subSelectQuery
										database.ExecuteSQL(updateQuery)
									End If
								End If
							End If
						End If

						'Make the related item behavior = current_item.item_behavior i.e. = float/hard_fixed/hard_float
						' since we are setting currentstate for the current item
						selectQuery = " UPDATE " & relships_instanceTable & " SET behavior='" & setItemBehaviorValue & "' " & _
													" WHERE source_id='" & escapedItemID & "' " & _
													"   AND behavior!='hard_fixed' AND behavior!='hard_float'"
						' Every non-hard row from this item takes the new behavior. For example, a
						' state with item_behavior "float" turns such rows to "float", while
						' "hard_fixed" and "hard_float" rows stay as they are.
						' relships_instanceTable is the table set for this relationship type
						' above.
						database.ExecuteSQL(selectQuery)
					Else
						dSet.Close()
					End If
				End If
			Next
		End If


		'Now send email if its promote method 
		If isEmailSent Then
			' Only calls without a transition id reach this branch, since PromoteItem queues its
			' own email. The serverEvents value in the message is "0" when skipServerEvents is
			' True and "1" otherwise.
			Dim emailMsg As String
			emailMsg = "<Item type='" & itemTypeName & "' id='" & itemID & "'  serverEvents='" & CStr(IIf(skipServerEvents, "0", "1")) & "'/>"
			' A False result from the transaction turns the whole call into fault 5 and a False
			' return.
			If Not CCO.Transaction.TransactionAddPromoteEmail(newStateID, "", emailMsg) Then
				detailMessage = CCO.ErrorLookup.Lookup("SetItemState_FailedGetItemTypeDetail", itemTypeName, Me.GetFaultDetails(outDom))
				Me.SetErrorMessage(outDom, 5, detailMessage, "LifeCycle: SetItemState: " & Me.GetFaultDetails(outDom))
				Return False
			End If
		End If

		'sending positive response
		Me.MakeResponseMessage(outDom, "Ok.")
		' Success leaves "Ok." in outDom. Callers such as PromoteItem then overwrite it by
		' re-reading the item.
		Return status
	End Function
End Class
