Imports System.Web
Imports System.Xml
Imports System.Collections.Generic
Imports System.Text
Imports Aras.IOM

Partial Public Class ApplyItem
    Inherits CCProxy
    ''' <summary>
    ''' Evaluator shared by every compile and evaluation this instance performs. It stays Nothing
    ''' until CompileMethod or ExecuteMethodByCacheXML first needs it. Each of them then creates it
    ''' over a new IOMConnection built from CCO and reuses it on later calls.
    ''' </summary>
    Private iom_machine As IOME.Evaluator = Nothing
    ''' <summary>
    ''' Hands the call context to the CCProxy base. The CCO, InnDatabase and XML helpers used
    ''' throughout the class come from that base.
    ''' </summary>
    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub
    ' implementation of Item Action
    ' RENAMED from "ApplyItem". WSDL-generator-generated class will collide with this
    Public Sub Invoke_ApplyItem(ByRef itemDom As XmlDocument _
                                , ByRef responseDom As XmlDocument)
        ' Entry point for a full item request. It goes through the two-argument InvokeAction,
        ' which adds a Nothing AdditionalItemInfo before reaching ApplyItem_Implementaion.
        InvokeAction(itemDom, responseDom)
    End Sub
    '20101026 modified member access from public to internal
    Friend Sub InvokeAction(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' With no extra item info, the add, merge and create branches of the dispatcher receive
        ' Nothing for AdditionalItemInfo.
        InvokeAction(inDom, Nothing, outDom)
    End Sub
    '20101026 modified member access from public to internal
    Friend Sub InvokeAction(ByRef inDom As XmlDocument, ByRef AdditionalItemInfo As Hashtable, ByRef outDom As XmlDocument)
        ' All public and friend entry points for item actions meet here. The response is written
        ' into outDom by whichever handler the action selects.
        ApplyItem_Implementaion(inDom, AdditionalItemInfo, outDom)
    End Sub

    ''' <summary>
    ''' Asks the update to postpone unique-constraint changes only for Property relationships whose
    ''' parent item is of type ItemType. For example, ("Property", "ItemType") gives True and
    ''' ("Property", "Part") gives False. When UpdateItem sets RebuildUniqueConstraint on these
    ''' instructions, ApplyItemRelationships does one rebuild after the whole loop instead of one
    ''' per property.
    ''' </summary>
    Private Shared Function GetUpdateItemInstructions(ByVal relationshipType As String, ByVal sourceTypeName As String) As UpdateItemInstructions
        Dim instructions = New UpdateItemInstructions()
        instructions.PostponeUniqueConstraintModification = relationshipType = "Property" AndAlso sourceTypeName = "ItemType"
        Return instructions
    End Function

    ''' <summary>
    ''' Edit instructions wrap the same update instructions, so an edit of a Property under an
    ''' ItemType postpones the constraint change just as a direct update does.
    ''' </summary>
    Private Shared Function GetEditItemInstructions(ByVal relationshipType As String, ByVal sourceTypeName As String) As EditItemInstaructions
        Return New EditItemInstaructions(GetUpdateItemInstructions(relationshipType, sourceTypeName))
    End Function

    ' handle the related items which are specific from inDom, adding outDom as part of the process
    Friend Sub ApplyItemRelationships(ByVal itemNode As XmlElement, ByVal outDom As XmlDocument)
        ' outDom is cleared on entry. SkipItem reuses one document for every id, so this stops a
        ' fault from an earlier call from being read again. When there are no relationships, the
        ' method returns with this empty document.
        outDom.RemoveAll()
        ' The relative path only takes Item elements under the item's own direct Relationships
        ' child. Deeper nesting is left to the handler each relationship is dispatched to.
        Dim relationshipNodes As XmlNodeList = itemNode.SelectNodes("Relationships/Item")
        If relationshipNodes.Count = 0 Then
            Exit Sub
        End If
        ' The parent's id becomes every relationship's source_id. Its type attribute is handed on
        ' as the source type to AddItemEx and to the instruction builders. oldId is only present
        ' when the version branch has set it, and it drives the where-clause rewrite below.
        Dim sourceId As String = itemNode.GetAttribute("id")
        Dim sourceTypeOrAction As String = itemNode.GetAttribute("type")
        Dim prevSourceId As String = itemNode.GetAttribute("oldId")
        ' Set once any update or edit reports that a unique constraint must be rebuilt. It is
        ' checked only after every relationship has been processed.
        Dim requiresUniqueConstraintReconstruction As Boolean = False
        ' One scratch document is reused for all relationships. Each pass clears it and imports a
        ' deep copy of the relationship, so the source_id, where and action changes below never
        ' touch the caller's itemNode.
        Dim relationshipDoc As XmlDocument = CCO.XML.CreateXMLDocument()
        For Each relationship As XmlElement In relationshipNodes
            relationshipDoc.RemoveAll()
            relationshipDoc.AppendChild(relationshipDoc.ImportNode(relationship, True))
            ' From here on the loop variable refers to the copy in relationshipDoc, not to the
            ' node in the parent item.
            relationship = relationshipDoc.DocumentElement
            Dim command As String = ""
            ' impersonate defaults to "1". It is only read from the relationship's own impersonate
            ' attribute when runAs also carries a password part.
            Dim runAs As String = "", _
                runAsID As String, _
                runAsPwd As String, _
                impersonate As String = "1"
            ' runAs has the form login or login:password. With "jdoe" the password stays empty and
            ' impersonate stays "1". With "jdoe:pw" the password is "pw" and impersonate comes
            ' from the attribute, which may be empty.
            Dim runAsAttrib As String = relationship.GetAttribute("runAs")
            If runAsAttrib.Length > 0 Then
                Dim runAsSplit() As String = Split(runAsAttrib, ":")
                runAs = runAsSplit(0)
                runAsPwd = ""
                impersonate = "1"
                If UBound(runAsSplit) > 0 Then
                    runAsPwd = runAsSplit(1)
                    impersonate = relationship.GetAttribute("impersonate")
                End If
                ' loginInfo(0) is the user id and is Nothing when the login is not found. Its
                ' second entry, compared with "1", is passed on as StartRunAs' third argument.
                Dim loginInfo() As String = CCO.Permissions.GetLoginInfoByUserLoginName(runAs)
                If IsNothing(loginInfo(0)) Then
                    Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_UserNotFoundORDisabled")
                    SetErrorMessage(outDom, 1, err, "GetLoginInfoByUserLoginName returned Nothing")
                    Exit Sub
                End If
                runAsID = loginInfo(0)
                ' A refused StartRunAs ends the whole call with fault code 2. Relationships
                ' already applied in earlier iterations stay applied.
                If Not CCO.Permissions.StartRunAs(runAsID, runAsPwd, loginInfo(1) = "1", impersonate) Then
                    Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_UserDisabled")
                    SetErrorMessage(outDom, 2, err, "StartRunAs returned false")
                    Exit Sub
                End If
            End If
            ' Every relationship is forced to point at the parent, whatever source_id it carried.
            ' This is what lets relationships be sent under a new or renamed parent.
            SetItemProperty(relationship, "source_id", sourceId)
            ' An existing where clause is narrowed to the parent and adjusted for versioning. With
            ' sourceId "B", oldId "A" and where "related_id='A'", it becomes "source_id='B' AND
            ' (related_id='B')". Only quoted occurrences of the old id are replaced, and an empty
            ' where is left as it is.
            If relationship.HasAttribute("where") Then
                Dim where As String = relationship.GetAttribute("where")
                If (where <> "") Then
                    If (prevSourceId <> "") Then
                        where = Replace(where, "'" + prevSourceId + "'", "'" + sourceId + "'")
                    End If
                    where = "source_id='" + sourceId + "' AND (" + where + ")"
                    relationship.SetAttribute("where", where)
                End If
            End If
            ' A missing action becomes skip and is written back, so SkipItem and any nested
            ' handler see an explicit action.
            Dim action As String = relationship.GetAttribute("action")
            If action = "" Then
                action = "skip"
                relationship.SetAttribute("action", action)
            End If
            Dim relType As String = relationship.GetAttribute("type")
            ' Each relationship is dispatched by its action. get and skip both go to SkipItem, and
            ' exclude does nothing. An unknown action writes fault code 3, which the fault check
            ' after the Select then replaces with fault code 4 before leaving.
            Select Case action
                Case "add" : CCO.AddItem.AddItemEx(relationshipDoc, outDom, sourceTypeOrAction, Nothing)
                Case "delete" : CCO.ItemMethods.DeleteItem(relationshipDoc, outDom)
                Case "purge" : CCO.ItemMethods.PurgeItem(relationshipDoc, outDom)
                Case "update"
                    Dim instructions As UpdateItemInstructions = GetUpdateItemInstructions(relType, sourceTypeOrAction)
                    CCO.UpdateItem.UpdateItem(relationshipDoc, instructions, outDom)
                    ' OrElse keeps the flag set once any earlier update asked for a rebuild. A
                    ' later update that does not need one cannot clear it.
                    requiresUniqueConstraintReconstruction = requiresUniqueConstraintReconstruction OrElse instructions.RebuildUniqueConstraint
                Case "create" : CCO.ItemMethods.CreateItem(relationshipDoc, outDom)
                Case "edit"
                    Dim instructions As EditItemInstaructions = GetEditItemInstructions(relType, sourceTypeOrAction)
                    EditItem(relationshipDoc, instructions, outDom)
                    requiresUniqueConstraintReconstruction = requiresUniqueConstraintReconstruction OrElse instructions.updateInstructions.RebuildUniqueConstraint
                Case "merge" : MergeItem(relationshipDoc, outDom)
                Case "get" : SkipItem(relationshipDoc, outDom)
                Case "skip" : SkipItem(relationshipDoc, outDom)
                Case "exclude" ' Do nothing
                Case Else
                    Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_ActionNotSupported", action)
                    SetErrorMessage(outDom, 3, err, "Switch statement for action reached the default case")
            End Select
            ' The run-as started for this relationship ends before the fault check, so the early
            ' exit below does not leave it active.
            If runAs <> "" Then CCO.Permissions.StopRunAs()
            ' The first failing relationship stops the loop, and the remaining relationships are
            ' not processed. Its fault details are wrapped into a new message with fault code 4,
            ' and the original fault string is kept as the detail.
            If HasFault(outDom, False) Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_ActionFailed", action, GetFaultDetails(outDom))
                SetErrorMessage(outDom, 4, err, GetFaultString(outDom))
                Exit Sub
            End If
        Next relationship
        ' The rebuild happens once, for the ItemType found in the cache under the parent item's
        ' id. For an ItemType parent, the item's id is its ItemType id.
        If requiresUniqueConstraintReconstruction Then
            DB.RebuildUniqueConstraintOnTable(InnDatabase, CCO.Cache.GetItemTypeFromCache(sourceId, "id"))
        End If
        relationshipDoc = Nothing
    End Sub

    ' implementation of Item Action
    Private Sub ApplyItem_Implementaion(ByRef inDom_ As XmlDocument, ByRef AdditionalItemInfo As Hashtable, ByRef outDom As XmlDocument)
        ' Handlers receive a private copy of the request root. Changes they make to inDom, such as
        ' the version branch rewriting ids, do not reach the caller's document.
        Dim inDom As XmlDocument = CreateXMLDocument()
        inDom.AppendChild(inDom.ImportNode(inDom_.DocumentElement(), True))
        ' The first Item in document order is the one acted on, whether it is at the root or
        ' inside a SOAP envelope.
        Dim itemNode As XmlElement = inDom.SelectSingleNode("//Item")
        ' Both outcomes use the same lookup key. Fault code 1 marks an input that was itself a
        ' fault document, code 2 any other input without an Item, and the input's fault text is
        ' copied into the detail either way.
        If itemNode Is Nothing Then
            If HasFault(inDom, False) Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_itemNotInDom")
                SetErrorMessage(outDom, 1, err, GetFaultDetails(inDom) + GetFaultString(inDom))
            Else
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_itemNotInDom")
                SetErrorMessage(outDom, 2, err, GetFaultDetails(inDom) + GetFaultString(inDom))
            End If
            Exit Sub
        End If
        Dim sAction As String = itemNode.GetAttribute("action")
        ' An Item without an action is treated as skip, which rebuilds its relationships through
        ' SkipItem.
        If sAction = "" Then sAction = "skip"
        Dim sId As String = itemNode.GetAttribute("id")
        ' Unlike the relationship loop, impersonation always comes from the item's impersonate
        ' attribute, even when runAs has no password part.
        Dim sRunAs As String = "", _
            sRunAsID As String, _
            sRunAsPwd As String = "", _
            sImpersonation As String = itemNode.GetAttribute("impersonate")
        Dim runAsAttrib As String = itemNode.GetAttribute("runAs")
        ' The same login:password split and lookup as in ApplyItemRelationships. The fault codes
        ' here are 2 and 3, and every exit after a successful StartRunAs calls StopRunAs.
        If runAsAttrib.Length > 0 Then
            Dim runAsSplit() As String = Split(runAsAttrib, ":")
            sRunAs = runAsSplit(0)
            If UBound(runAsSplit) > 0 Then
                sRunAsPwd = runAsSplit(1)
            End If
            Dim loginInfo() As String = CCO.Permissions.GetLoginInfoByUserLoginName(sRunAs)
            If IsNothing(loginInfo(0)) Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_UserNotFoundORDisabled")
                SetErrorMessage(outDom, 2, err, "GetLoginInfoByUserLoginName returned Nothing")
                Exit Sub
            End If
            sRunAsID = loginInfo(0)
            If Not CCO.Permissions.StartRunAs(sRunAsID, sRunAsPwd, loginInfo(1) = "1", sImpersonation) Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_UserDisabled")
                SetErrorMessage(outDom, 3, err, "StartRunAs returned false")
                Exit Sub
            End If
        End If

        Dim t As InnovatorDatabase = InnDatabase
        ' Both spellings of several actions are listed, such as getItemConfig and GetItemConfig or
        ' PromoteItem and promoteItem, and each pair routes to the same call.
        Select Case sAction
            'For now, it is enough to just activate activities.
        Case "ActivateActivity" : CCO.Workflow.ActivateActivity(inDom, outDom)
        Case "AddItem", "add" : CCO.AddItem.AddItem(inDom, AdditionalItemInfo, outDom)
            'For now, it is enough to just cancel workflow.
        Case "CancelWorkflow" : CCO.Workflow.cancelWorkflow(inDom, outDom)
        Case "edit" : EditItem(inDom, outDom)
        Case "merge" : MergeItem(inDom, AdditionalItemInfo, outDom)
        Case "PromoteItem" : PromoteItem(inDom, outDom)
        Case "update" : CCO.UpdateItem.UpdateItem(inDom, outDom)
        ' version creates a new generation and then applies the request to it. The steps are: read
        ' the old permission, call VersionItem, rewrite the request as an update of the new id,
        ' copy the lifecycle fields the versioning produced, give File references their own
        ' copies, remap relationship ids, and run UpdateItem.
        Case "version"
            Dim itemName As String = itemNode.GetAttribute("type")
            ' The ItemType element gives both the instance table for the SQL below and the
            ' property list scanned for File references.
            Dim relElement As XmlElement = GetItemTypeFromCache(itemName, "name")
            If IsNothing(relElement) Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_ItemTypeNotFound")
                SetErrorMessage(outDom, 4, err, "GetItemTypeFromCache returned Nothing")
                If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                Exit Sub
            End If
            ' Despite its name, this holds the id of the item being versioned (the request's id
            ' attribute). It is the id the SQL below selects on.
            Dim itemTypeId As String = sId
            ' Single quotes in the id are doubled before it is placed in the literal. For example,
            ' the id X'1 becomes 'X''1'.
            Dim GetOldItemSql As String = " SELECT permission_id " & _
                " FROM " & InnDatabase.GetTableName(relElement.GetAttribute("instance_data")) & _
                " WHERE id='" & Replace(itemTypeId, "'", "''") & "'"
            Dim rs_GetOldItem As InnovatorDataSet = t.ExecuteSelect(GetOldItemSql)
            If rs_GetOldItem.Eof Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_specificItemTypeNotFound", itemName)
                SetErrorMessage(outDom, 5, err, "Empty result set when doing a select of the item")
                rs_GetOldItem.Close()
                If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                Exit Sub
            End If
            Dim oldItemPermId As String = rs_GetOldItem.Item("permission_id")
            rs_GetOldItem.Close()
            rs_GetOldItem = Nothing

            ' The request's permission_id is compared with the stored one later. A null, missing
            ' or empty value is replaced by the stored value first, so "not given" counts as
            ' "unchanged".
            Dim currentItemPermId As String = GetItemProperty(itemNode, "permission_id")
            If (IsItemPropertyNull(itemNode, "permission_id")) Or (IsNothing(currentItemPermId)) Then
                currentItemPermId = oldItemPermId
            ElseIf currentItemPermId = "" Then ' should not occur. If it does, it's a failure on the part of the person who generates the XML for permid et al.
                currentItemPermId = oldItemPermId
            End If

            ' requestItemDom first holds a bare version request. version_do_unlock defaults to "1"
            ' when the request does not set it. VersionItem fills outDom and fills oldItem2NewItem
            ' with old-to-new id pairs.
            Dim requestItemDom As XmlDocument = CreateXMLDocument()
            Dim oldItem2NewItem As Hashtable = New Hashtable()
            Dim versionDoUnlock As String = itemNode.GetAttribute("version_do_unlock")
            If versionDoUnlock = "" Then
                versionDoUnlock = "1"
            End If
            requestItemDom.LoadXml(("<Item type='" & itemName) & "' id='" & itemTypeId & "' version_do_unlock='" & versionDoUnlock & "' />")
            CCO.ItemMethods.VersionItem(requestItemDom, outDom, oldItem2NewItem)
            If HasFault(outDom, False) Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_versionFailed", itemName, GetFaultDetails(outDom))
                SetErrorMessage(outDom, 6, err, "VersionItem returned a Fault")
                If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                Exit Sub
            End If
            ' NOTICE: outDom should contain only the result. 
            Dim resultItemElement As XmlElement = GetResponseItem(outDom)
            ' The new generation's id comes from the response item. Every later step targets this
            ' id rather than the request's original id.
            Dim newItemId As String = resultItemElement.GetAttribute("id")
            ' The stub is replaced by a deep copy of the original request, so all of its
            ' properties and Relationships are applied to the new generation. oldId lets
            ' ApplyItemRelationships rewrite where clauses that still name the old id.
            requestItemDom.ReplaceChild(requestItemDom.ImportNode(itemNode, True), requestItemDom.DocumentElement())
            itemNode = requestItemDom.DocumentElement()
            itemNode.SetAttribute("id", newItemId)
            itemNode.SetAttribute("oldId", itemTypeId)
            SetItemProperty(itemNode, "new_version", "1")
            Dim NewItemState As String = GetItemProperty(resultItemElement, "state")
            Dim NewItemCurrentState As String = GetItemProperty(resultItemElement, "current_state")
            Dim NewItemMajorRev As String = GetItemProperty(resultItemElement, "major_rev")
            Dim NewItemNotLockable As String = GetItemProperty(resultItemElement, "not_lockable")
            Dim NewItemPermId As String = GetItemProperty(resultItemElement, "permission_id")
            ' Only values the versioning actually returned are copied. A Nothing from
            ' GetItemProperty leaves whatever the request carried for that property.
            If Not IsNothing(NewItemState) Then SetItemProperty(itemNode, "state", NewItemState)
            If Not IsNothing(NewItemCurrentState) Then SetItemProperty(itemNode, "current_state", NewItemCurrentState)
            If Not IsNothing(NewItemMajorRev) Then SetItemProperty(itemNode, "major_rev", NewItemMajorRev)
            If Not IsNothing(NewItemNotLockable) Then SetItemProperty(itemNode, "not_lockable", NewItemNotLockable)
            ' Example: the stored permission is P1 and the request gave none, so currentItemPermId
            ' is P1. The two match, and the new generation's own permission_id is applied. If the
            ' request gave P2, they differ and P2 from the request is kept.
            If currentItemPermId = oldItemPermId Then
                SetItemProperty(itemNode, "permission_id", NewItemPermId)
            End If

        ' Detecting file items referenced by itemNode and making copies of the file items.
            If (itemName <> "File") Then
                Dim fileItemTypeName As String = "File"
                Dim fileItemTypeId As String = GetItemTypeFromCache(fileItemTypeName, "name").GetAttribute("id")
                Dim typeTableName As String = relElement.GetAttribute("instance_data")
                Dim i_properties As IEnumerable = GetPropertiesFromCache(relElement.GetAttribute("id"))
                Dim i_name As String
                Dim i_val_table As String
                Dim i_val_id As String
                Dim i_element As XmlElement
                Dim oldItemSql As String
                For Each i_element In i_properties
                    i_val_table = i_element.GetAttribute("data_source")
                    If i_val_table = fileItemTypeId Then
                        i_name = i_element.GetAttribute("name")
                        ' Reads that File property's current value from the old row. A missing row
                        ' ends the call with fault code 7 after StopRunAs.
                        oldItemSql = "SELECT " & i_name & " FROM " & InnDatabase.GetTableName(typeTableName) & "where id='" & Replace(itemTypeId, "'", "''") & "'"
                        rs_GetOldItem = t.ExecuteSelect(oldItemSql)
                        If rs_GetOldItem.Eof Then
                            Dim err As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_itemNotInDom")
                            SetErrorMessage(outDom, 7, err, "Select failed to get the old item.")
                            If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                            Exit Sub
                        End If
                        ' A null column yields "" through the default argument.
                        ' needUpdateReferenceId below treats "" as "no file to copy".
                        i_val_id = rs_GetOldItem.Item(i_name, "")
                        rs_GetOldItem.Close()
                        rs_GetOldItem = Nothing
                        If Not (CCO.XML.IsItemPropertyNull(itemNode, i_name)) Then
                            Dim newRelId As String
                            ' GetRelId resolves the id given for the property in the request. A
                            ' False return leaves its fault in outDom, which is re-raised as code
                            ' 8.
                            Dim ok As Boolean = CCO.XML.GetRelId(itemNode, i_name, newRelId, outDom, True)
                            If Not ok Then
                                SetErrorMessage(outDom, 8, GetFaultDetails(outDom), GetFaultString(outDom))
                                If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                                Exit Sub
                            End If
                            Dim needUpdateReferenceId As Boolean = False
                            ' When the request resolves to no id but the old row referenced a file
                            ' F1, the property becomes a nested <Item type='File'
                            ' action='copyAsIs' id='F1' />. When the request resolves to an id,
                            ' that id is set directly and nothing is copied.
                            If IsNothing(newRelId) Then
                                needUpdateReferenceId = ((i_val_id <> ""))
                            Else
                                needUpdateReferenceId = False
                                SetItemProperty(itemNode, i_name, newRelId)
                            End If
                            If needUpdateReferenceId Then
                                SetItemProperty(itemNode, i_name, "")
                                Dim relNode As XmlNode = itemNode.SelectSingleNode(i_name)
                                relNode.InnerXml = "<Item type='File' action='copyAsIs' id='" & i_val_id & "' />"

                            End If
                        End If
                    End If
                Next i_element
            End If
            ' VersionItem may also produce new ids for relationships. Any relationship in the
            ' rewritten request still carrying an old id is switched to its new id, so the update
            ' touches the new generation's rows.
            For Each strOldItemId As String In oldItem2NewItem.Keys
                Dim curRelElement As XmlElement = itemNode.SelectSingleNode("Relationships/Item[@id='" & strOldItemId & "']")
                If Not (curRelElement Is Nothing) Then
                    curRelElement.SetAttribute("id", CStr(oldItem2NewItem(strOldItemId)))
                End If
            Next
            oldItem2NewItem = Nothing

            ' Runs as an update of the new id, with the merged request properties. Its result left
            ' in outDom is the response when it succeeds.
            CCO.UpdateItem.UpdateItem(requestItemDom, outDom)
            If HasFault(outDom, False) Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_versionFailed", itemName, GetFaultDetails(outDom))
                SetErrorMessage(outDom, 7, err, "UpdateItem returned a Fault")
                If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                Exit Sub
            End If
            oldItem2NewItem = Nothing : requestItemDom = Nothing
        Case "purge" : CCO.ItemMethods.PurgeItem(inDom, outDom)
        Case "delete" : CCO.ItemMethods.DeleteItem(inDom, outDom)
        Case "get" : GetItem(inDom, outDom)
        Case "getItemConfig" : CCO.GetItem.GetItemConfig(inDom, outDom)
        Case "getItemRepeatConfig" : CCO.GetItem.GetItemRepeatConfig(inDom, outDom)
        Case "GetItemConfig" : CCO.GetItem.GetItemConfig(inDom, outDom)
        Case "GetItemRepeatConfig" : CCO.GetItem.GetItemRepeatConfig(inDom, outDom)
        Case "getRelatedItem" : CCO.GetItem.GetRelatedItem(inDom, outDom)
        Case "lock" : CCO.ItemMethods.LockItem(inDom, outDom)
        Case "unlock" : CCO.ItemMethods.UnlockItem(inDom, outDom) ' calls from AXRT classes
        ' Dispatched as an ordinary get.
        Case "recache" ' the Cache object takes care of recaching. This item action is passed to the Cache object in item.vb
            GetItem(inDom, outDom)
        Case "create" ' NOTICE. For movement of relationships while persist, create action may not be enough. check function CreateItem.
            CCO.ItemMethods.CreateItem(inDom, AdditionalItemInfo, outDom)
        Case "skip" : SkipItem(inDom, outDom)
        Case "copy" : CCO.ExportImport.CopyItem(inDom, outDom)
        Case "copyAsIs" : CCO.ExportImport.CopyItem2(inDom, outDom)
        Case "copyAsNew" : CCO.ExportImport.CopyItem2(inDom, outDom)
        Case "getAffectedItems" : CCO.ItemMethods.GetAffectedItems(inDom, outDom)
        Case "getItemAllVersions" : CCO.GetItem.GetItemAllVersions(inDom, outDom)
        Case "getItemLastVersion" : CCO.GetItem.GetItemLastVersion(inDom, outDom)
        Case "getItemWhereUsed" : CCO.GetItem.GetItemWhereUsed(inDom, outDom)
        Case "getHistoryItems" : CCO.GetItem.GetHistoryItems(inDom, outDom)
        Case "getItemNextStates" ' list the valid next states for an item
            CCO.LifeCycle.GetItemNextStates(inDom, outDom)
        Case "getItemRelationships" : CCO.GetItem.GetItemRelationships(inDom, outDom)
        Case "getListValues" : CCO.GetItem.GetListValues(inDom, outDom)
        Case "promoteItem" : PromoteItem(inDom, outDom)
        Case "resetLifecycle" : CCO.LifeCycle.ResetLifecycle(inDom, outDom)
        Case "setDefaultLifecycle" : CCO.LifeCycle.SetDefaultLifecycle(inDom, outDom)
        Case "resetItemAccess" : CCO.Permissions.ResetItemAccess(inDom, outDom)
        Case "resetAllItemsAccess" : CCO.Permissions.ResetAllItemsAccess(inDom, outDom)
        Case "exportItemType" : CCO.ExportImport.ExportItemType(inDom, outDom)
        Case "checkImportedItemType" : CCO.ExportImport.CheckImportedItemType(inDom, outDom)
        Case "getPermissions" : CCO.Permissions.GetPermissionsForClient(inDom, outDom)
        ' Builds a fresh workflow map from the Workflow.xml template in outDom. Every Item in it
        ' gets a new id, and each Workflow Map Path whose source_id or related_id held that old id
        ' is redirected to the new one. For example, an activity X becoming Y changes paths "X to
        ' Z" into "Y to Z".
        Case "New Workflow Map" 'this is a totally phony action
            '======================================================================
            'Construct a special record which combines all the typical variable
            'values that an administrator might want to adjust for their own site
            'specific environment
            '======================================================================
            CCO.XML.LoadTemplate(outDom, "Workflow.xml")
            Dim i_items As XmlNodeList = outDom.SelectNodes("//Item")
            Dim i_item As XmlElement
            Dim newId As String
            Dim oldId As String
            Dim i_relationships As XmlNodeList
            Dim i_relationship As XmlElement
            For Each i_item In i_items
                newId = CCO.Utilities.NewID()
                oldId = i_item.GetAttribute("id")
                i_item.SetAttribute("id", newId)
                ' Paths are matched on the element text of related_id and source_id. Path items
                ' are themselves in i_items and receive new ids when their turn in the loop comes.
                i_relationships = outDom.SelectNodes("//Item[@type='Workflow Map Path' and related_id='" + oldId + "']")
                For Each i_relationship In i_relationships
                    i_relationship.SelectSingleNode("related_id").InnerText = newId
                Next i_relationship
                i_relationships = outDom.SelectNodes("//Item[@type='Workflow Map Path' and source_id='" + oldId + "']")
                For Each i_relationship In i_relationships
                    i_relationship.SelectSingleNode("source_id").InnerText = newId
                Next i_relationship
            Next i_item
            ' The renumbered root is cloned before MakeBorders is called on the same document.
            ' That clone is what is placed inside the element MakeBorders returns.
            Dim newItem As XmlNode = outDom.DocumentElement().CloneNode(True)
            Dim outBorders As XmlElement = MakeBorders(outDom)
            outBorders.AppendChild(outBorders.OwnerDocument.ImportNode(newItem, True))
        Case "instantiateWorkflow" : CCO.Workflow.InstantiateWorkflow(inDom, outDom)
        Case "startWorkflow" : CCO.Workflow.startWorkflow(inDom, outDom)
        Case "closeWorkflow" : CCO.Workflow.CloseWorkflow(inDom, outDom)
        Case "BuildProcessReport" : CCO.Workflow.BuildProcessReport(inDom, outDom)
        Case "EvaluateActivity" : CCO.Workflow.EvaluateActivity(inDom, outDom)
        Case "ValidateWorkflowMap" : CCO.Workflow.ValidateWorkflowMap(inDom, outDom)
        Case "ValidateActivityTemplate" : CCO.Workflow.ValidateActivityTemplate(inDom, outDom)
        Case "ApplyUpdate" : CCO.Utilities.ApplyUpdate(inDom, outDom)
        Case "GetMappedPath" : CCO.Utilities.GetMappedPath(inDom, outDom)
        Case "EmailItem" : CCO.Email.SendEmailExternal(inDom, outDom)
        Case "GetItemsForStructureBrowser"
            CCO.GetItem.getItemsForStructureBrowser(inDom, outDom)
        ' Any other action names a server method. The order is: onBeforeMethod (optional), then a
        ' server event named after the action, and when that event does not run, the method of
        ' that name. onAfterMethod is called last with the method's output as its input.
        Case Else
            'No SQL action defined for the item. Try to execute method with the same name as "action" attribute of the item
            Dim mySql = "select * from " + InnDatabase.GetTableName("ITEMTYPE")
            Dim iType As XmlElement
            Dim itemName As String
            Dim itemTypeId As String

            ' If itemNode has type attribute, search item type in cache by name
            ' Otherwise search by item type id
            If itemNode.HasAttribute("type") Then
                itemName = itemNode.GetAttribute("type")
                iType = GetItemTypeFromCache(itemName, "name")
            Else
                itemName = itemNode.GetAttribute("typeId")
                iType = GetItemTypeFromCache(itemName, "id")
            End If

            ' An unknown ItemType ends the call with fault code 1 after StopRunAs.
            If IsNothing(iType) Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_itemNotInDom")
                SetErrorMessage(outDom, 1, err, "GetItemTypeFromCache returned Nothing")
                If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                Exit Sub
            End If

            itemTypeId = iType.GetAttribute("id")
            ' onBeforeMethod is called with MustBeCalled False, so having no handler returns True.
            ' Only a handler that fails stops the action, and its fault stays in outDom.
            If Not ExecuteServerEvent(inDom, outDom, itemTypeId, "onBeforeMethod", False) Then
                If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                Exit Sub
            End If
            Dim getOfItemTypeDOM As XmlDocument = CreateXMLDocument()

            ' The action name is first looked up as a server event of the ItemType that must be
            ' called. When it does not run, a fault already in outDom ends the call; otherwise
            ' outDom is reset and the method with the same name is run.
            If Not ExecuteServerEvent(inDom, outDom, itemTypeId, sAction, True) Then
                If HasFault(outDom, True) Then
                    If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                    Exit Sub
                End If
                outDom.LoadXml("<empty />")
                Dim preMethodAction As String = itemNode.GetAttribute("preMethodAction")

                ' With preMethodAction="doGet", the item is fetched first, and the fetched result
                ' rather than the request becomes the method's input. A failed fetch reports fault
                ' code 16.
                If preMethodAction = "doGet" Then
                    GetItem(inDom, getOfItemTypeDOM)
                    If HasFault(getOfItemTypeDOM, False) Then
                        Dim err As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_getOfItemTypeFailed", itemName, GetFaultDetails(getOfItemTypeDOM))
                        SetErrorMessage(outDom, 16, err, "GetItem returned a fault")
                        If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                        Exit Sub
                    End If
                    If Not ExecuteMethodByName(getOfItemTypeDOM, outDom, sAction, True) Then
                        If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                        Exit Sub
                    End If
                Else
                    If Not ExecuteMethodByName(inDom, outDom, sAction, True) Then
                        If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                        Exit Sub
                    End If
                End If

            End If

            ' The method's output is the input of onAfterMethod, and getOfItemTypeDOM now receives
            ' its errors. When the event fails, that document replaces the response, so the caller
            ' sees the event's fault instead of the method's result.
            If Not ExecuteServerEvent(outDom, getOfItemTypeDOM, itemTypeId, "onAfterMethod", False) Then
                outDom.LoadXml(getOfItemTypeDOM.OuterXml)
                If sRunAs <> "" Then CCO.Permissions.StopRunAs()
                Exit Sub
            End If

            getOfItemTypeDOM = Nothing
    End Select
        ' Ends the item-level run-as for every branch that reached the end of the Select. Early
        ' exits inside the branches call StopRunAs themselves.
        If sRunAs <> "" Then CCO.Permissions.StopRunAs()
    End Sub

    ''' <summary>
    ''' Records one History entry for an item event. It returns silently when the type name or
    ''' dic_prop("id") is empty, or when the ItemType's save_history is absent or "0". Errors go
    ''' through SendErrorAndStop.
    ''' </summary>
    Public Sub AddAuditLogEntry(ByRef IT_Name As String, ByRef action As String, ByRef dic_prop As Hashtable)
        If IsNothing(IT_Name) Or IT_Name = "" Then
            Exit Sub
        End If
        Dim id As String = dic_prop("id")
        If IsNothing(id) Or id = "" Then
            Exit Sub
        End If
        Dim iType As XmlElement = GetItemTypeFromCache(IT_Name, "name")
        If iType Is Nothing Then
            SendErrorAndStop("Alert", 1, "ItemType " + IT_Name + " not found")
            Exit Sub
        End If
        ' Not applies before Or here, so the history is skipped when save_history is missing or
        ' equals "0".
        If Not iType.HasAttribute("save_history") Or iType.GetAttribute("save_history") = "0" Then
            ' Saving histroy is not required for the item
            Exit Sub
        End If
        Dim sql As String
        Dim rs As InnovatorDataSet
        Dim typeId As String = iType.GetAttribute("id")
        Dim tableName As String = InnDatabase.GetTableName(iType.GetAttribute("instance_data"))
        Dim isVersionable As Boolean = iType.GetAttribute("is_versionable") = "1"
        Dim isRel As Boolean = iType.GetAttribute("is_relationship") = "1"
        Dim tmpResults As XmlDocument = CreateXMLDocument()
        Dim results As XmlDocument = CreateXMLDocument()
        Dim sxml As String
        Dim Comments As String = dic_prop("comments")
        If IsNothing(Comments) Then Comments = ""

        ' Get item properties
        Dim config_id As String
        Dim history_id As String
        Dim state As String
        Dim generation As String
        Dim majorRev As String
        Dim minorRev As String
        ' For delete, the row may no longer exist, so revision, state and container values come
        ' from dic_prop. DBNull entries are skipped, and any value still Nothing afterwards
        ' becomes "".
        If action = "delete" Then
            ' Do not reget info if it is delete event
            If Not IsDBNull(dic_prop("minorRev")) Then minorRev = dic_prop("minorRev")
            If Not IsDBNull(dic_prop("majorRev")) Then majorRev = dic_prop("majorRev")
            If Not IsDBNull(dic_prop("generation")) Then generation = dic_prop("generation")
            If Not IsDBNull(dic_prop("item_state")) Then state = dic_prop("item_state")
            If Not IsDBNull(dic_prop("history_id")) Then history_id = dic_prop("history_id")
            If Not IsDBNull(dic_prop("config_id")) Then config_id = dic_prop("config_id")

            If IsNothing(minorRev) Then minorRev = ""
            If IsNothing(majorRev) Then majorRev = ""
            If IsNothing(generation) Then generation = ""
            If IsNothing(state) Then state = ""
            If IsNothing(history_id) Then history_id = ""
            If IsNothing(config_id) Then config_id = ""

            ' If it is delete action check if there are any items left with the same config id
            ' If no items left clear history containers for config id
            If config_id = "" Then
                SendErrorAndStop("Alert", 2, "config_id for " + IT_Name + " is null")
                Exit Sub
            End If
            ' Counts the rows still sharing the config_id. Zero means the last generation was
            ' deleted, so its History Container is deleted and no History entry is written. A
            ' non-zero count on a type that is not versionable is reported.
            Dim objCount As Integer = 0
            sql = " SELECT COUNT(*)  FROM " & tableName & _
                  " WHERE config_id='" & Replace(config_id, "'", "''") & "'"
            rs = InnDatabase.ExecuteSelect(sql)
            objCount = rs(0)
            rs.Close()
            rs = Nothing
            If objCount = 0 Then
                ' Delete all history container for config id
                If history_id <> "" Then
                    sxml = "<Item type='History Container' id='" & history_id & "'/>"
                    tmpResults.LoadXml(sxml)
                    results.LoadXml("<empty />")
                    CCO.ItemMethods.DeleteItem(tmpResults, results)
                    If HasFault(results, False) Then
                        SendErrorAndStop("Alert", 3, "Failed to delete History Container for " & IT_Name + " (" + GetFaultDetails(results) + ")")
                        Exit Sub
                    End If
                End If
                Exit Sub
            Else
                ' check versionable
                If Not isVersionable Then
                    SendErrorAndStop("Alert", 4, IT_Name + " is not versionable but contains several versions for " + config_id)
                    Exit Sub
                End If
            End If
        Else
            ' For every other action, revision, state and container values are read from the
            ' item's current row. Null columns come back as "" through the default argument.
            sql = " SELECT minor_rev, major_rev, generation, state, history_id, config_id " & _
                  " FROM " & tableName & _
                  " WHERE id='" & Replace(id, "'", "''") & "'"
            rs = InnDatabase.ExecuteSelect(sql)
            minorRev = rs("minor_rev", "")
            majorRev = rs("major_rev", "")
            generation = rs("generation", "")
            state = rs("state", "")
            history_id = rs("history_id", "")
            config_id = rs("config_id", "")
            rs.Close()
            rs = Nothing
            If config_id = "" Then
                SendErrorAndStop("Alert", 5, "config_id is null for " + IT_Name + " with id """ + id + """")
                Exit Sub
            End If
        End If

        ' The first recorded event for a config_id creates its History Container. The new
        ' container's id is then written to every row sharing that config_id, so later events on
        ' any generation find it.
        If history_id = "" Then
            ' Look for history Container means there are no history for config_id 
            sxml = "<Item type='History Container'>" & _
                         "<itemtype_id>" + typeId + "</itemtype_id>" & _
                     "</Item>"

            tmpResults.LoadXml(sxml)
            results.LoadXml("<empty />")
            Me.AddItem(tmpResults, results)
            If HasFault(results, False) Then
                SendErrorAndStop("Alert", 6, GetFaultDetails(results))
                Exit Sub
            End If
            'obtain the id of the new History Container item
            history_id = CType(results.SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
            ' link all records with the same config_id to this new history
            sql = " UPDATE " & tableName & " SET history_id='" & Replace(history_id, "'", "''") & "' " & _
                  " WHERE config_id='" & Replace(config_id, "'", "''") & "'"
            InnDatabase.ExecuteSQL(sql)
        End If

        ' The History entry is added as a child of the container through source_id. It records the
        ' action, state, generation, major revision and the comments from dic_prop (empty when
        ' absent).
        sxml = "<Item type='History' action='add' />"
        tmpResults.LoadXml(sxml)
        SetItemProperty(tmpResults.DocumentElement, "source_id", history_id)
        SetItemProperty(tmpResults.DocumentElement, "action", action)
        SetItemProperty(tmpResults.DocumentElement, "item_state", state)
        SetItemProperty(tmpResults.DocumentElement, "item_version", generation)
        SetItemProperty(tmpResults.DocumentElement, "item_major_rev", majorRev)
        SetItemProperty(tmpResults.DocumentElement, "comments", Comments)
        results.LoadXml("<Item />")
        CCO.AddItem.AddItemEx(tmpResults, results, "History Container", Nothing)
        If HasFault(results, False) Then
            SendErrorAndStop("Alert", 7, GetFaultDetails(results))
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Exposed entry point that only forwards to ApplyMethod.
    ''' </summary>
    Public Sub Invoke_ApplyMethod(ByRef itemDom As XmlDocument _
                                  , ByRef responseDom As XmlDocument)
        ApplyMethod(itemDom, responseDom)
    End Sub

    ''' <summary>
    ''' Runs the server method named by the request Item's action. A missing Item, an empty action
    ''' or an action matching the reserved-name pattern gives fault codes 1, 2 or 3. The Boolean
    ''' from ExecuteMethodByName is ignored; the outcome is whatever outDom holds.
    ''' </summary>
    Public Sub ApplyMethod(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        'Check whether itemNode defined
        Dim itemNode As XmlElement = inDom.SelectSingleNode( _
           "//Item")
        If itemNode Is Nothing Then
            Dim sError As String = CCO.ErrorLookup.Lookup("ApplyItem_Implementation_itemNotInDom")
            SetErrorMessage(outDom, 1, sError, "SelectSingleNode of Item returned Nothing")

            Exit Sub
        End If

        'Check whether action defined
        Dim sAction As String = itemNode.GetAttribute("action")
        If sAction = "" Then
            Dim sError As String = CCO.ErrorLookup.Lookup("ApplyMethod_actionNotFound")
            SetErrorMessage(outDom, 2, sError, "GetAttribute of action returned an empty string")

            Exit Sub
        End If

        ' Check whether action is a reserved name
        If Constants.sysReservedActions.IsMatch(sAction) Then
            Dim sError As String = CCO.ErrorLookup.Lookup("ApplyMethod_actionNameReserved")
            SetErrorMessage(outDom, 3, sError, "sysReservedActions.IsMatch returned TRUE")

            Exit Sub
        End If

        'Try execute method
        ExecuteMethodByName(inDom, outDom, sAction, True)
    End Sub
    'This function gets the ID of an item's method from the database based on
    'methodName
    Public Function GetMethodIDByNameFromDB(ByVal methodName As String) As String
        Dim ds As InnovatorDatabase = InnDatabase
        Dim tableName As String = InnDatabase.GetTableName("Method")
        Dim sql As String = " SELECT id " & _
                            " FROM " & tableName & _
                            " WHERE name='" & Replace(methodName, "'", "''") & "'" & _
                            "    AND is_current='1'"

        Dim rs As InnovatorDataSet = ds.ExecuteSelect(sql)

        If rs.Eof Then
            GetMethodIDByNameFromDB = ""
        Else
            GetMethodIDByNameFromDB = rs.Item("id")
        End If
        rs.Close()
        rs = Nothing
        ds = Nothing
    End Function
    'This function invokes the method specified by name in method.
    Public Function ExecuteMethodByName(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, ByRef methodName As String, ByRef MustBeCalled As Boolean) As Boolean
        ' An empty id from the cache means no method of that name. When MustBeCalled is set this
        ' writes fault code 1 and returns False; otherwise it returns True without touching
        ' outDom.
        Dim methodID As String = CCO.Cache.GetMethodIDByNameFromCache(methodName)
        If methodID = "" Then
            If MustBeCalled Then
                Dim sError As String = CCO.ErrorLookup.Lookup("ExecuteMethodByName_methodNotFound", methodName)
                SetErrorMessage(outDom, 1, sError, "GetMethodIDByNameFromCache returned an empty string")
                ExecuteMethodByName = False
            Else
                ExecuteMethodByName = True
            End If
        Else
            ExecuteMethodByName = ExecuteMethodByID(inDom, outDom, methodID, MustBeCalled, False)
        End If
    End Function
    'This function invokes the function specified in method by id
    Public Function ExecuteMethodByID(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, ByRef methodID As String, ByRef MustBeCalled As Boolean, ByRef UseErrorDom As Boolean) As Boolean
        ' The result starts as Not MustBeCalled, so a method missing from the cache counts as
        ' success only when it was optional. outDom is reset to <empty /> before anything runs,
        ' which discards whatever the caller's document held.
        ExecuteMethodByID = Not MustBeCalled
        outDom.LoadXml("<empty />")
        Dim methodXml As XmlElement = CCO.Cache.GetMethodFromCache(methodID)
        If IsNothing(methodXml) AndAlso MustBeCalled Then
            Dim sError As String = CCO.ErrorLookup.Lookup("ExecuteMethodByName_methodNotFound", "")
            SetErrorMessage(outDom, 1, sError, "GetMethodFromCache returned an empty string")
        ElseIf Not IsNothing(methodXml) Then
            ExecuteMethodByID = ExecuteMethodByCacheXML(inDom, outDom, methodXml, MustBeCalled, UseErrorDom)
        End If
    End Function
    ' Internal Procedure only
    Public Sub CompileMethod(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Compiles every Method item in the request and appends one status element per method
        ' under Result. A missing id, an incomplete definition or a compile exception is recorded
        ' as text for that method, and the loop moves on to the next one.
        MakeResponseMessage(outDom, "")
        If iom_machine Is Nothing Then
            iom_machine = New IOME.Evaluator(New IOMConnection(CCO))
        End If
        Dim outnode As XmlNode = outDom.SelectSingleNode("//Result")
        Dim cur_item As XmlElement
        Dim id As String
        Dim lastResultStatusNode As XmlNode
        Dim code As XmlElement
        Dim iom_type As String
        Dim counter As Integer = 0
        For Each cur_item In inDom.SelectNodes("//Item[@type='Method']")
            counter += 1
            lastResultStatusNode = outnode.AppendChild(outDom.CreateElement("status"))
            id = cur_item.GetAttribute("id")
            ' MethodAsIfFromCache gives the method element in its cached form. Its attributes
            ' supply the id, method type, timestamp and checksum for DoCompile.
            code = CCO.Cache.MethodAsIfFromCache(cur_item)
            If id = "" Then
                lastResultStatusNode.InnerText = "ERROR: method id was not provided."
            ElseIf IsNothing(code) Then
                lastResultStatusNode.InnerText = "ERROR: method not fully specified."
            Else
                iom_type = code.GetAttribute("method_type")
                Try
                    iom_machine.DoCompile(code.GetAttribute("id") _
                                            , code.InnerText _
                                            , ModuleParseToDate.parseToDate(code.GetAttribute("datetimestamp"), Constants.DateTimeFormat) _
                                            , iom_type _
                                            , code.GetAttribute("checksum"))
                    lastResultStatusNode.InnerText = "OK: " + id + "."
                Catch e As Exception
                    lastResultStatusNode.InnerText = format_iome_exception(e, code.GetAttribute("name"), iom_type, False)
                End Try
            End If
        Next
        ' With no Method items, the response is rebuilt to carry only the error message.
        If counter = 0 Then
            MakeResponseMessage(outDom, "ERROR: no methods provided.")
        End If
    End Sub
    ''' <summary>
    ''' The short form, preferring the inner exception's message, is inserted into the localized
    ''' text. The long form with source and stack traces becomes the detail, and the fault code is
    ''' 6.
    ''' </summary>
    Public Sub SetErrorMessageFor_iome_exception(ByVal outdom As XmlDocument, ByVal e As Exception, ByVal MethodName As String, ByVal MethodType As String)
        Dim shortMessage As String = format_iome_exception(e, MethodName, MethodType, True)
        Dim longMessage As String = format_iome_exception(e, MethodName, MethodType, False)

        Dim errorMessage As String = CCO.ErrorLookup.Lookup("error_thrown_inside_method", MethodName, shortMessage)
        SetErrorMessage(outdom, 6, errorMessage, longMessage)
    End Sub

    ''' <summary>
    ''' The short form returns only the inner exception's message when there is one, otherwise the
    ''' outer message. The long form names the method and its type, and lists message, source and
    ''' stack trace, followed by the same for the inner exception when present.
    ''' </summary>
    Public Function format_iome_exception(ByVal e As Exception, ByVal MethodName As String, ByVal MethodType As String, ByVal shortflag As Boolean) As String
        Dim detailedMessage As String
        If shortflag Then
            If Not e.InnerException Is Nothing Then
                detailedMessage = e.InnerException.Message
            Else
                detailedMessage = e.Message
            End If
        Else
            Dim innerPart As String = ""
            If Not e.InnerException Is Nothing Then
                innerPart = ("" + vbCrLf + vbCrLf + vbCrLf + "Inner Exception in server-side method " + MethodName + " (Type is " + MethodType + ") :" + vbCrLf + e.InnerException.Message + vbCrLf + vbCrLf + "Source :" + vbCrLf + vbCrLf + e.InnerException.Source + vbCrLf + vbCrLf + "Stack Trace :" + vbCrLf + vbCrLf + e.InnerException.StackTrace)
            End If
            detailedMessage = ("Exception in server-side method " + MethodName + " (Type is " + MethodType + ") :" + vbCrLf + e.Message + vbCrLf + vbCrLf + "Source :" + vbCrLf + vbCrLf + e.Source + vbCrLf + vbCrLf + "Stack Trace :" + vbCrLf + vbCrLf + e.StackTrace + innerPart)
        End If
        Return detailedMessage
    End Function

    ''' <summary>
    ''' Runs one cached method element and returns True when outDom holds no fault afterwards. Up to
    ''' two run-as layers are stacked: first the method's runas_user, looked up by user id with
    ''' impersonation "1", then the request item's runAs. They are ended in reverse order before
    ''' returning.
    ''' </summary>
    Public Function ExecuteMethodByCacheXML(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, ByRef Method As XmlElement, ByRef MustBeCalled As Boolean, ByRef UseErrorDom As Boolean) As Boolean
        Dim bret As Boolean = False

        Dim method_code As String = Method.InnerText
        Dim method_id As String = Method.GetAttribute("id")
        Dim method_name As String = Method.GetAttribute("name")
        Dim runas_user As String = Method.GetAttribute("runas_user")
        Dim ishasrunas As Boolean = Method.HasAttribute("runas_user")
        Dim runas_pwd As String = Method.GetAttribute("runas_pwd")
        Dim method_type As String = Method.GetAttribute("method_type")

        Dim dateTimeStamp = Method.GetAttribute("datetimestamp")
        Dim method_lastmod As DateTime = ModuleParseToDate.parseToDate(dateTimeStamp, Constants.DateTimeFormat)
        Dim method_checksum As String = Method.GetAttribute("checksum")
        Dim debug_flag As Boolean = CCO.Session("server_method_debug") = "1"
        If (ishasrunas) Then
            ' runas_user is a user id, not a login name, so it is looked up with
            ' GetLoginInfoByUserID. A missing user is reported as fault code 2 only when the
            ' method must be called.
            Dim loginInfo As String() = CCO.Permissions.GetLoginInfoByUserID(runas_user)
            If IsNothing(loginInfo(0)) Then
                If MustBeCalled = True Then
                    Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_UserNotFoundORDisabled")
                    SetErrorMessage(outDom, 2, err, "GetLoginInfoByUserID returned Nothing")
                    Exit Function
                End If
            End If
            If Not CCO.Permissions.StartRunAs(loginInfo(0), runas_pwd, loginInfo(1) = "1", "1") Then
                Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_UserDisabled")
                SetErrorMessage(outDom, 3, err, "StartRunAs returned false")
                Exit Function
            End If
        End If

        ' When inDom has no Item, nothing runs and the function returns its default False.
        Dim item As XmlElement = inDom.SelectSingleNode( _
           "//Item")

		If Not IsNothing(item) Then
			Dim sRunAs As String = ""
			Dim newsRunAs As String = ""
			Dim sRunAsPwd As String = ""
			Dim sImpersonation As String = item.GetAttribute("impersonate")

			' "../Item" counts the item together with its siblings, so the item's runAs is only
			' honoured when it is the sole Item under its parent. Batches of several items run
			' under the current identity or the method's runas_user.
			If item.SelectNodes("../Item").Count = 1 Then
				Dim runAsAttrib As String = item.GetAttribute("runAs")

				If Not (runAsAttrib = "") Then
					Dim runAsSplit() As String = Split(runAsAttrib, ":")
					sRunAs = runAsSplit(0)
					sRunAsPwd = ""
					If UBound(runAsSplit) > 0 Then
						sRunAsPwd = runAsSplit(1)
					End If
					Dim loginInfo As String() = CCO.Permissions.GetLoginInfoByUserLoginName(sRunAs)
					If IsNothing(loginInfo(0)) Then
						If MustBeCalled = True Then
							Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_UserNotFoundORDisabled")
							SetErrorMessage(outDom, 4, err, "GetLoginInfoByUserLoginName returned Nothing")
							If runas_user <> "" Then CCO.Permissions.StopRunAs()
							Exit Function
						End If
					End If
					newsRunAs = loginInfo(0)

					If Not CCO.Permissions.StartRunAs(newsRunAs, sRunAsPwd, loginInfo(1) = "1", sImpersonation) Then
						Dim err As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_UserDisabled")
						SetErrorMessage(outDom, 5, err, "StartRunAs returned false")
						If runas_user <> "" Then CCO.Permissions.StopRunAs()
						Exit Function
					End If
				End If
			End If

			If CCO.Startup.debuglogp() Then CCO.Startup.debuglog("ExecuteMethodByCacheXML", method_name)

			' outDom gets its envelope before the method runs. Methods write their result into
			' that structure.
			Dim outBorders As XmlElement = MakeBorders(outDom)

			'Methods using the IOM ...
            Try
                If (iom_machine Is Nothing) Then
                    iom_machine = New IOME.Evaluator(New IOMConnection(CCO))
                End If
                ' Types the evaluator supports are compiled and run by it, using the id, timestamp
                ' and checksum. Internal methods are found by reflection. Any other type writes
                ' fault code 6.
                If iom_machine.MethodTypeSupported(method_type) Then
                    iom_machine.DoEval(method_id, method_code, method_lastmod,
                    method_type, method_checksum, inDom, outDom)
                    'iom_machine.Eval can throw an exception
                    bret = Not HasFault(outDom, True)
                ElseIf (method_type = "Internal") Then
                    ' The Internal class must have a constructor taking the CCO object and a Main
                    ' method taking the input and output documents. A class or Main that cannot be
                    ' found leads to an exception, which the Catch turns into a fault.
                    Dim constructorParams(0) As Object : constructorParams(0) = CCO
                    Dim constructorParamsObjs() As Object = constructorParams
                    Dim mParams(1) As Object : mParams(0) = inDom
                    mParams(1) = outDom
                    Dim mParamsObjs() As Object = mParams

                    Dim MA As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                    Dim mNamespace As String = Me.GetType.Namespace
                    ' The class name is this class's namespace plus the method's code text. For a
                    ' code of Foo, the class looked up is <namespace>.Foo in the running assembly.
                    Dim mClassName As String = mNamespace + "." + method_code
                    Dim mType As Type = MA.GetType(mClassName)
                    Dim mInstance As Object = Activator.CreateInstance(mType, constructorParamsObjs)
                    Dim mInfo As System.Reflection.MethodInfo = mType.GetMethod("Main")
                    mInfo.Invoke(mInstance, mParamsObjs)
                    bret = Not HasFault(outDom, True)
                Else
                    Dim err As String = CCO.ErrorLookup.Lookup("ExecuteMethodByCacheXML_methodTypeNotSupported", method_type, method_name)
                    SetErrorMessage(outDom, 6, err, "MethodType not supported")
                End If
                ' The result is taken again from outDom after whichever branch ran. An unsupported
                ' type, which leaves a fault, therefore returns False.
                bret = Not HasFault(outDom, True)
            Catch e As Exception
                ' An exception from the method, or from finding it, becomes fault code 6 in
                ' outDom. bret keeps its value from before the exception, so the function returns
                ' False.
                SetErrorMessageFor_iome_exception(outDom, e, method_name, method_type)
                If CCO.Startup.debuglogp() Then CCO.Startup.debuglog("ExecuteMethodByCacheXML-Error", format_iome_exception(e, method_name, method_type, True))
            End Try
            ' The item-level run-as ends first, then the method-level one, mirroring the order in
            ' which they were started.
            If sRunAs <> "" Then CCO.Permissions.StopRunAs()
            If runas_user <> "" Then CCO.Permissions.StopRunAs()
            ExecuteMethodByCacheXML = bret
            If CCO.Startup.debuglogp() Then CCO.Startup.debuglog("ExecuteMethodByCacheXML_Exit", method_name)
            
        End If
        
	End Function

    ''' <summary>
    ''' Returns True whenever at least one handler is registered, whatever the outcome. With exactly
    ''' one handler it runs it through the five-argument overload as a required call. With more than
    ''' one it only writes an error into outDom. False means no handler exists.
    ''' </summary>
    Friend Function ExecuteServerEvent(inDom As XmlDocument, _
                                    itemTypeId As String, _
                                    eventType As String, _
                                    outDom As XmlDocument) As Boolean
        Dim serverEvents = CCO.Cache.GetEventFromCache(itemTypeId, eventType)
        If serverEvents.Count > 0 Then
            If serverEvents.Count = 1 Then
                CCO.ApplyItem.ExecuteServerEvent(inDom, outDom, itemTypeId, eventType, True)
            Else
                CCO.XML.SetErrorMessage(outDom, 1, "More than one " + eventType + " event handlers are defined for ItemType with id " + itemTypeId)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' With no handlers, the result is Not MustBeCalled, and a required event writes fault code 0.
    ''' Otherwise each handler runs in cache order on itemDom. The first fault stops the loop and is
    ''' rewrapped with the event name, keeping its fault code.
    ''' </summary>
    Friend Function ExecuteServerEvent(ByRef itemDom As XmlDocument, _
                                    ByRef errorDom As XmlDocument, _
                                    ByVal ItemTypeID As String, _
                                    ByVal eventName As String, _
                                    ByVal MustBeCalled As Boolean) As Boolean
        Dim serverEvents = CCO.Cache.GetEventFromCache(ItemTypeID, eventName)
        If serverEvents.Count = 0 Then
            ExecuteServerEvent = Not MustBeCalled
            If MustBeCalled Then
                Dim sError As String = CCO.ErrorLookup.Lookup("ExecuteServerEvent_ServerEventNotFound")
                SetErrorMessage(errorDom, 0, sError, "Server Event count is 0 but MustBeCalled is set to TRUE")
            End If
        Else
            ' prepare item dom
            ' received item can be relationship type and contain workflow
            ' events should be fired using predecessor, i.e. source of workflow
            Dim event_element As XmlNode = itemDom.SelectSingleNode("//Item")
            If eventName <> "onAfterGet" Then
                If IsNodeContainsOnlyTypeAndId(event_element) Then
                    Dim item As New System.Xml.XmlDocument
                    item.LoadXml("<Item type='" + DirectCast(event_element, XmlElement).GetAttribute("type") _
                        + "' id='" + DirectCast(event_element, XmlElement).GetAttribute("id") + "' action='get' />")
                    CCO.GetItem.ProcessGetItem(item, itemDom, True)
                    event_element = itemDom.SelectSingleNode("//Item")
                End If
                ' An Item that is still missing after the fetch ends the call with fault code 1 in
                ' errorDom.
                If IsNothing(event_element) Then ' item is still empty if it is relationship type or access is denied, throw error
                    ExecuteServerEvent = False
                    Dim sError As String = CCO.ErrorLookup.Lookup("ExecuteServerEvent_ItemNotFound")
                    SetErrorMessage(errorDom, 1, sError, "SelectSingleNode of item returned Nothing")
                    Exit Function
                Else
                    itemDom.ReplaceChild(event_element, itemDom.DocumentElement)
                End If
            End If
            ExecuteServerEvent = True
            For Each serverEvent As XmlElement In serverEvents
                Dim methodID As String = serverEvent.GetAttribute("related_id")
                ' ExecuteMethodByID resets errorDom on every call, so after a successful loop
                ' errorDom holds only the last handler's output. The return value is that
                ' handler's result.
                ExecuteServerEvent = ExecuteMethodByID(itemDom, errorDom, methodID, MustBeCalled, True)
                If HasFault(errorDom, False) Then ' Error has been generated by method, not system
                    ExecuteServerEvent = False
                    Dim sError As String = CCO.ErrorLookup.Lookup("ExecuteServerEvent_MethodFailed", eventName, GetFaultDetails(errorDom))
                    SetErrorMessage(errorDom, GetFaultCode(errorDom), sError, GetFaultString(errorDom))
                    Exit Function
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Checks only the counts: exactly two attributes and no child nodes, whichever attributes they
    ''' are. For example, &lt;Item type='Part' id='1' /&gt; and &lt;Item type='Part' action='get'
    ''' /&gt; both return True, while a null node returns False.
    ''' </summary>
    Private Function IsNodeContainsOnlyTypeAndId(ByVal node As XmlNode) As Boolean
        If Not IsNothing(node) AndAlso node.Attributes.Count = 2 AndAlso node.ChildNodes.Count = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Substitution callback for ApplySQL. The names ISNULL, SUBSTRING, LENGTH and STRINGPLUS, in
    ''' any letter case, become the database's own SQL fragments. "CAST a@b" calls sqlCast("a",
    ''' "b"). Any other name is treated as a table name and mapped through GetTableName.
    ''' </summary>
    Private Function tablenamesubstfcn(ByVal val As String) As String
        Const NULLNAME = "ISNULL"
        Const SUBSTRINGNAME = "SUBSTRING"
        Const LENGTHNAME = "LENGTH"
        Const TYPEPLUSNAME = "STRINGPLUS"
        Const TYPECASTNAME = "CAST "  'notice the space at the end so that the "@" back-reference must come after a name

        If String.Compare(val, NULLNAME, True) = 0 Then
            Return InnDatabase.sqlNull()
        ElseIf String.Compare(val, SUBSTRINGNAME, True) = 0 Then
            Return InnDatabase.sqlSubstring()
        ElseIf String.Compare(val, LENGTHNAME, True) = 0 Then
            Return InnDatabase.sqlLength()
        ElseIf String.Compare(val, TYPEPLUSNAME, True) = 0 Then
            Return InnDatabase.sqlStringPlus()
        ElseIf String.Compare(val, 0, TYPECASTNAME, 0, TYPECASTNAME.Length, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
            Dim rest As String() = Split(val.Substring(TYPECASTNAME.Length), "@")
            Return InnDatabase.sqlCast(rest(0), rest(1))
        Else
            Return InnDatabase.GetTableName(val)
        End If
    End Function

    ''' <summary>
    ''' Runs every SQL or sql element in the request and adds one sql element per statement under
    ''' Result. Statements beginning with SELECT return their rows inside a recordset element. All
    ''' other statements run without returning anything, leaving their sql element empty.
    ''' </summary>
    Public Sub ApplySQL(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)

        Dim rs As InnovatorDataSet
        Dim ds As InnovatorDatabase = InnDatabase
        Dim sqls As XmlNodeList

        sqls = inDom.SelectNodes("//SQL | //sql")

        Dim selectstring As String = "SELECT"

        MakeResponseMessage(outDom, "")

        Dim outnode As XmlNode = outDom.SelectSingleNode("//Result")
        Dim resultNode As XmlNode
        Dim rowNode As XmlNode
        Dim columncounter As Integer
        Dim colName As String
        Dim cellNode As XmlNode
        Dim scriptText As String
        Dim sql As XmlElement

        For Each sql In sqls
            resultNode = outnode.AppendChild(outDom.CreateElement("sql"))

            scriptText = sql.InnerText

            ' Applies substitution stage to scriptText

            If sql.GetAttribute("transform") = "true" Then
                scriptText = CCO.Transformation.SubstitutionStage(scriptText, AddressOf tablenamesubstfcn)
            End If
            '
            'build the recordset 
            'row by row and cell by cell ...
            '
            If scriptText.Length > selectstring.Length And String.Compare(scriptText, 0, selectstring, 0, selectstring.Length, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                rs = ds.ExecuteSelect(scriptText)
                resultNode = resultNode.AppendChild(outDom.CreateElement("recordset"))
                While Not rs.Eof
                    rowNode = resultNode.AppendChild(outDom.CreateElement("row"))
                    For columncounter = 0 To rs.FieldCount - 1
                        ' Column names become lower-case element names with spaces turned into
                        ' underscores. For example, "Item Name" becomes <item_name>. Null cells
                        ' produce no element at all.
                        colName = Replace(rs.GetName(columncounter), " ", "_")
                        If Not (rs.IsNull(columncounter)) Then
                            cellNode = rowNode.AppendChild(outDom.CreateElement(colName.ToLower()))
                            cellNode.InnerText = rs.Item(columncounter)
                        End If
                    Next
                    rs.MoveNext()
                End While
                rs.Close()
                rs = Nothing
            Else
                ds.ExecuteSQL(scriptText)
            End If
        Next

    End Sub

    'create(new) new item
    Public Sub newItem(ByRef itemDom As XmlDocument _
                       , ByRef responseDom As XmlDocument)
        ' Creates a new, unsaved item of the requested type. CreateNewItem writes into itemDom. A
        ' fault with a non-zero faultcode in that document becomes the whole response; otherwise
        ' the first Item is imported into the response envelope.
        Dim itemNode As XmlElement = itemDom.SelectSingleNode( _
                "//Item")
        If itemNode Is Nothing Then
            Dim sError As String = CCO.ErrorLookup.Lookup("newItem_InternalError")
            SetErrorMessage(responseDom, 1 _
                            , sError _
                            , "NewItem: SelectSingleNode of item returned Nothing")
            Exit Sub
        End If

        Dim sName As String = itemNode.GetAttribute("type")
        If sName = "" Then
            Dim sError As String = CCO.ErrorLookup.Lookup("newItem_InternalError")
            SetErrorMessage(responseDom, 1 _
                            , sError _
                            , "NewItem: GetAttribute of type returned Nothing")
            Exit Sub
        End If

        Dim outBorders As XmlElement = MakeBorders(responseDom)
        CCO.XML.CreateNewItem(sName, itemDom)

        If Not (itemDom.SelectSingleNode("/Envelope/Body/Fault[faultcode!='0']") Is Nothing) Then
            responseDom.LoadXml(itemDom.OuterXml)
        Else
            outBorders.AppendChild(responseDom.ImportNode(itemDom.SelectSingleNode( _
                        "//Item"), True))
        End If
    End Sub

    Public Sub NewRelationship(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        ' Creates a new relationship of type relName. relatedID may be empty. The request Item is
        ' copied into a separate document with whitespace preserved, and after
        ' CreateNewRelationship the response takes its Item from that copy, not from itemDom.
        Dim itemNode As XmlElement = itemDom.SelectSingleNode( _
                    "//Item")
        If itemNode Is Nothing Then
            Dim sError As String = CCO.ErrorLookup.Lookup("newRelationship_InternalError")
            SetErrorMessage(responseDom, 1 _
                            , sError _
                            , "NewRelationship: SelectSingleNode of item returned Nothing")
            Exit Sub
        End If

        Dim sName As String = itemNode.GetAttribute("relName")
        If sName = "" Then
            Dim sError As String = CCO.ErrorLookup.Lookup("newRelationship_InternalError")
            SetErrorMessage(responseDom, 1 _
                            , sError _
                            , "NewRelationship: GetAttribute of type returned an empty string")
            Exit Sub
        End If

        Dim sRelatedId As String = itemNode.GetAttribute("relatedID")
        Dim defaultItemNodeDOM As New XmlDocument
        defaultItemNodeDOM.PreserveWhitespace = True
        defaultItemNodeDOM.LoadXml(itemNode.OuterXml)
        Dim defaultItemNode As XmlNode = defaultItemNodeDOM.SelectSingleNode("//Item")
        Dim outBorders As XmlElement = MakeBorders(responseDom)
        Me.CreateNewRelationship(sName, DirectCast(defaultItemNode, XmlElement), sRelatedId, itemDom)

        ' Faults are detected in itemDom, and only a non-zero faultcode replaces the response with
        ' that document.
        If Not (itemDom.SelectSingleNode("/Envelope/Body/Fault[faultcode!='0']") Is Nothing) Then
            responseDom.LoadXml(itemDom.OuterXml)
        Else
            outBorders.AppendChild(responseDom.ImportNode(defaultItemNodeDOM.SelectSingleNode( _
                        "//Item"), True))
        End If
    End Sub

    ' skip an item (because it has been accounted for as an exception)
    ' To be used by many, but first for the import/export utility
    ' Make the skip action rebuild a shaped udp fragment
    ' so that it can be used to process what I like to call simple imports.
    Public Sub SkipItem(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' The path accepts an Item one level inside an envelope body or an Item at the document
        ' root. Local names are used, so namespace prefixes on Envelope and Body do not matter.
        Dim itemNode As XmlElement = inDom.SelectSingleNode( _
            "/*[local-name(.)='Envelope']/*[local-name(.)='Body']/*/Item | /Item")
        If IsNothing(itemNode) Then
            Dim sError As String = CCO.ErrorLookup.Lookup("SkipItem_InternalErrorMalformedXML")
            SetErrorMessage(outDom, 1, sError, "Neither /Envelope/Body/SkipItem/Item nor /Item was found" + inDom.DocumentElement.OuterXml)
            Exit Sub
        End If
        Dim sName As String = itemNode.GetAttribute("type")
        Dim sTypeId As String
        Dim typeNode As XmlElement
        ' The type is resolved by name when given, otherwise by typeId. Both paths end with sName
        ' and sTypeId filled, or with fault code 3.
        If sName.Length > 0 Then
            typeNode = GetItemTypeFromCache(sName, "name")
            If IsNothing(typeNode) Then
                Dim sError As String = CCO.ErrorLookup.Lookup("SkipItem_SpecificItemTypeNotFound", sName)
                SetErrorMessage(outDom, 3, sError, "GetItemTypeFromCache of the ItemType returned Nothing")
                Exit Sub
            Else
                sTypeId = typeNode.GetAttribute("id")
            End If
        Else
            sTypeId = itemNode.GetAttribute("typeId")
            typeNode = GetItemTypeFromCache(sTypeId, "id")
            If IsNothing(typeNode) Then
                Dim sError As String = CCO.ErrorLookup.Lookup("SkipItem_SpecificItemTypeNotFound", sTypeId)
                SetErrorMessage(outDom, 3, sError, "GetItemTypeFromCache of the ItemType returned Nothing")
                Exit Sub
            Else
                sName = typeNode.GetAttribute("name")
            End If
        End If

        ' outDom is emptied before the id list is built. When a where clause matches no items, the
        ' method returns with this empty document and no fault.
        outDom.RemoveAll()

        Dim idList As ArrayList
        Try
            ' The ids come from the request's id or where attribute. Having neither is reported as
            ' fault code 0 through the NeitherIdNorWhereIsSpecifiedException handler.
            idList = CCO.Utilities.GetIdsListToProcess(itemNode, typeNode)
        Catch skipItemNoItemsFound As NeitherIdNorWhereIsSpecifiedException
            Dim sError As String = CCO.ErrorLookup.Lookup("SkipItem_NoItemsFound", sName)
            CCO.XML.SetErrorMessage(outDom, 0, sError, "No items found")
            Exit Sub
        Catch skipItemNoItemsFoundForWhereConstraint As NoItemsFoundUsingWhereCriteriaException
            Exit Sub
        End Try
        Dim relElement As XmlElement
        ' Builds an XPath union of every item-valued property name of the type, for example
        ' "owned_by_id | created_by_id | ". The ToString call below drops the final three
        ' characters, " | ".
        Dim propertyList As IEnumerable = GetPropertiesFromCache(sTypeId)
        Dim originalItemRelationRows As StringBuilder = New StringBuilder
        For Each relElement In propertyList
            If relElement.GetAttribute("data_type") = "item" Then
                originalItemRelationRows.Append(relElement.GetAttribute("name"))
                originalItemRelationRows.Append(" | ")
            End If
        Next relElement
        ' find the relationships for this type of item
        ' for each, get it as a javascript object w/ java data
        ' only rebuild shaped udp fragments for first level relationships.
        Dim relationshipItemNode As XmlNodeList = itemNode.SelectNodes(originalItemRelationRows.ToString(0, originalItemRelationRows.Length - 3))

        ' change each of the javascript objects w/ java data into a shaped udp fragment
        ' build each of the inFragments and request it via sXml(idx) and sOutFragment(idx) ...
        Dim relationshipItemNodeDOM As XmlDocument
        Dim relationshipItemNodeBorders As XmlElement
        Dim relationshipItemElement As XmlElement
        ' The names of the item-valued properties present in the request are collected before
        ' GetRelId runs on them.
        Dim relationNames(relationshipItemNode.Count - 1) As String
        Dim idx As Integer
        For idx = 0 To relationNames.Length - 1
            relationNames(idx) = relationshipItemNode.Item(idx).LocalName
        Next
        For idx = 0 To relationNames.Length - 1 ' foreach relationship
            Dim relName As String = relationNames(idx)
            Dim relId As String
            ' Each nested item property is resolved through GetRelId. Only a failure matters here,
            ' giving fault code 5; the returned id itself is not kept.
            If Not CCO.XML.GetRelId(itemNode, relName, relId, outDom, True) Then
                Dim sError As String = CCO.ErrorLookup.Lookup("SkipItem_InternalError", GetFaultDetails(outDom))
                SetErrorMessage(outDom, 5, sError, GetFaultString(outDom))
                Exit Sub
            End If
        Next
        relationshipItemNodeDOM = CreateXMLDocument()
        relationshipItemNodeBorders = MakeBorders(outDom)
        relationshipItemElement = outDom.CreateElement("Item")
        relationshipItemElement.SetAttribute("type", sName)
        relationshipItemElement.SetAttribute("typeId", sTypeId)
        Dim sCurrentId As String
        ' For every id, the request's id is rewritten and its relationships applied through
        ' ApplyItemRelationships. The first fault stops with code 6; otherwise a shallow Item with
        ' type, typeId and that id is added to the response.
        For idx = 0 To idList.Count - 1
            sCurrentId = idList.Item(idx)
            itemNode.SetAttribute("id", sCurrentId)
            relationshipItemElement.SetAttribute("id", sCurrentId)
            CCO.ApplyItem.ApplyItemRelationships(itemNode, relationshipItemNodeDOM)
            If HasFault(relationshipItemNodeDOM, False) Then
                SetErrorMessage(outDom, 6, GetFaultDetails(relationshipItemNodeDOM), "ApplyItemRelationships for " + sName + " failed (" + GetFaultString(relationshipItemNodeDOM) + ")")
                Exit Sub
            Else
                relationshipItemNodeBorders.AppendChild(relationshipItemElement.CloneNode(False))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Public form that uses default edit instructions.
    ''' </summary>
    Public Sub EditItem(ByVal itemDom As XmlDocument, ByVal responseDom As XmlDocument)
        EditItem(itemDom, New EditItemInstaructions(), responseDom)
    End Sub

    Private Sub EditItem(ByVal itemDom As XmlDocument, ByVal instaructions As EditItemInstaructions, ByVal responseDom As XmlDocument)
        EditItem_Implementation(itemDom, instaructions, responseDom)
    End Sub

    ''' <summary>
    ''' Edits every item selected by id or where, one at a time: optionally unlock first, then lock,
    ''' update, unlock, and optionally re-get. Each result is appended under Result, and the first
    ''' failing step ends the loop with its own fault code.
    ''' </summary>
    Private Sub EditItem_Implementation(ByVal itemDom As XmlDocument, ByVal instructions As EditItemInstaructions, ByVal responseDom As XmlDocument)
        If instructions Is Nothing Then Throw New ArgumentNullException("instructions")
        ' Gets request item
        Dim requestItem As XmlElement = GetRequestItem(itemDom)
        If requestItem Is Nothing Then
            Dim sError As String = CCO.ErrorLookup.Lookup("EditItem_ItemNotFound")
            SetErrorMessage(responseDom, 1, sError, "GetRequestItem returned Nothing")
            Exit Sub
        End If
        ' Obtains type
        Dim typeName As String
        Dim typeNode As XmlElement
        If requestItem.GetAttribute("type") <> "" Then
            typeName = requestItem.GetAttribute("type")
            typeNode = GetItemTypeFromCache(typeName, "name")
        ElseIf requestItem.GetAttribute("typeId") <> "" Then
            typeName = requestItem.GetAttribute("typeId")
            typeNode = GetItemTypeFromCache(typeName, "id")
        Else
            Dim sError As String = CCO.ErrorLookup.Lookup("EditItem_InternalError")
            SetErrorMessage(responseDom, 3, sError, "Identifier of type expected")
            Exit Sub
        End If
        If IsNothing(typeNode) Then
            Dim sError As String = CCO.ErrorLookup.Lookup("EditItem_SpecificItemTypeNotFound", typeName)
            CCO.XML.SetErrorMessage(responseDom, 4, sError, "ItemType " + typeName + "not found")
            Exit Sub
        End If
        typeName = typeNode.GetAttribute("name")
        Dim typeId As String = typeNode.GetAttribute("id")
        Dim versionable As String = typeNode.GetAttribute("is_versionable")

        Dim doUnlock As Boolean = requestItem.GetAttribute("do_unlock") = "1"
        ' doGetItem is on unless the request says "0". When on, SetDoGetItemAttribute prepares the
        ' request; when off, the "0" is written back explicitly.
        Dim doGetItem As Boolean = requestItem.GetAttribute("doGetItem") <> "0"

        If doGetItem Then
            CCO.Utilities.SetDoGetItemAttribute(requestItem)
        Else
            requestItem.SetAttribute("doGetItem", "0")
        End If
          
        ' This fix resolves problems with current item versioning which happen when
        ' client tries to modify non-current versions of File items
        ' If client works with versionale item we should check "id" and "where" attribute.
        ' If "id" attribute exists and "where" attribute does not exists
        ' we need to find current version of required item and set where clause. 
        ' If "where" attribute exists we need to "AND" is_current constraint in clause.
        If versionable = "1" Then
            Dim requestItemId As String = requestItem.GetAttribute("id")
            Dim whereCondition As String = Nothing

            If requestItemId.Length > 0 Then
                whereCondition = String.Format("id='{0}' AND is_current='1'", Replace(requestItemId, "'", "''"))
            Else
                Dim itemWhere As String = requestItem.GetAttribute("where")

                If itemWhere.Length > 0 Then
                    whereCondition = String.Format("is_current='1' AND ({0})", itemWhere)
                End If
            End If

            If Not whereCondition Is Nothing Then ' We need to check 'where' attribute
                ' If list contains only 1 item property "ID" we set 
                ' 'where' clause which supports versioning.
                requestItem.SetAttribute("where", whereCondition)
                requestItem.RemoveAttribute("id")
            End If
        End If

		' The response gets its envelope before the id list is built. When a where clause matches
		' nothing, the method returns with this empty Result and no fault.
		CCO.XML.MakeBorders(responseDom)
		Dim idList As ArrayList
		Try
			idList = CCO.Utilities.GetIdsListToProcess(requestItem, typeNode)

		Catch noIdNoWhere As NeitherIdNorWhereIsSpecifiedException
			Dim sError As String = CCO.ErrorLookup.Lookup("EditItem_NoIdentifierNoWhereClause")
			CCO.XML.SetErrorMessage(responseDom, 2 _
									, sError _
									, "GetAttribute of id and of where both returned empty string")
			Exit Sub
		Catch noItemsFound As NoItemsFoundUsingWhereCriteriaException
			Exit Sub
		End Try
		'Adds a response message to the output DOM.
		Dim resultNode As XmlNode = responseDom.SelectSingleNode("//Result")

		'Loops through the list of ids in the "id" attribute of the requestItem
		Dim idx As Integer
        ' Two scratch documents are reused for every id and step, each reloaded from a clone of
        ' requestItem or reset to <empty /> before use.
        Dim stepInDom As XmlDocument = CreateXMLDocument()
        Dim stepOutDom As XmlDocument = CreateXMLDocument()
		For idx = 0 To idList.Count - 1
            Dim strID As String = CStr(idList(idx))
            ' do_unlock="1" releases any existing lock before the edit's own lock, and a failure
            ' there gives fault code 5. The unlock request always suppresses the get.
            If (doUnlock) Then
                stepInDom.LoadXml(requestItem.CloneNode(True).OuterXml)
                stepInDom.DocumentElement.SetAttribute("id", strID)
                stepInDom.DocumentElement.SetAttribute("doGetItem", "0")
                stepOutDom.LoadXml("<empty />")
                CCO.ItemMethods.UnlockItem(stepInDom, stepOutDom)
                If HasFault(stepOutDom, False) Then
                    Dim sError As String = CCO.ErrorLookup.Lookup("EditItem_UnlockFailed", GetFaultDetails(stepOutDom))
                    SetErrorMessage(responseDom, 5, sError, GetFaultString(stepOutDom)) : Exit Sub
                End If
            End If
            stepInDom.LoadXml(requestItem.CloneNode(True).OuterXml)
            stepInDom.DocumentElement.SetAttribute("id", strID)
            ' For non-versionable types the lock does not re-get the item. Versionable types keep
            ' the get so the lock result can report new_version.
            If (versionable <> "1") Then
                stepInDom.DocumentElement.SetAttribute("doGetItem", "0")
            End If
            CCO.ItemMethods.LockItem(stepInDom, stepOutDom)
            If HasFault(stepOutDom, False) Then
                ' If item is new version and is already locked by current user we should ignore error and process item
                ' Error: "User attempted to re-lock an item already locked by the same user."
                Dim errorCode = CCO.XML.GetFaultCode(stepOutDom)
                If errorCode <> 7 Then
                    Dim sError As String = CCO.ErrorLookup.Lookup("EditItem_LockFailed", GetFaultDetails(stepOutDom))
                    SetErrorMessage(responseDom, 6, sError, GetFaultString(stepOutDom)) : Exit Sub
                End If
            End If
            ' The new_version value reported by the lock, or "0" when absent, is stored as a
            ' property on requestItem. The copies cloned from it for later ids carry that value.
            If (versionable = "1") Then
                Dim newVersionNode As XmlNode = stepOutDom.SelectSingleNode("//Item/new_version")
                If (IsNothing(newVersionNode)) Then
                    SetItemProperty(requestItem, "new_version", "0")
                Else : SetItemProperty(requestItem, "new_version", newVersionNode.InnerText)
                End If
                newVersionNode = Nothing
            End If
            stepOutDom.LoadXml("<empty />")
            stepInDom.DocumentElement.SetAttribute("doGetItem", "0")
            ' The update runs with the edit instructions, the current id and the type name. Its
            ' response id replaces strID, since updating a versionable item can yield a different
            ' id than the one locked.
            CCO.UpdateItem.UpdateItem(stepInDom, instructions.updateInstructions, stepOutDom, strID, typeName)
            If HasFault(stepOutDom, False) Then
                Dim sError As String = CCO.ErrorLookup.Lookup("EditItem_UpdateFailed", GetFaultDetails(stepOutDom))
                SetErrorMessage(responseDom, 7, sError, GetFaultString(stepOutDom)) : Exit Sub
            End If
            strID = GetResponseItem(stepOutDom).GetAttribute("id")
            ' The update result becomes the next request, so the unlock and get act on the item
            ' the update returned.
            stepInDom.ReplaceChild(stepInDom.ImportNode(stepOutDom.DocumentElement, True), _
                                                      stepInDom.DocumentElement)
            stepInDom.DocumentElement.SetAttribute("doGetItem", "0")
            stepOutDom.LoadXml("<empty />")
            CCO.ItemMethods.UnlockItem(stepInDom, stepOutDom)
            If HasFault(stepOutDom, False) Then
                Dim sError As String = CCO.ErrorLookup.Lookup("EditItem_UnlockFailed", GetFaultDetails(stepOutDom))
                SetErrorMessage(responseDom, 8, sError, GetFaultString(stepOutDom)) : Exit Sub
            End If
            ' With doGetItem on, the full item is fetched, and a fault replaces the whole
            ' response. Otherwise a minimal Item with type and id stands in for the result.
            If doGetItem Then
                stepInDom.DocumentElement.RemoveAttribute("doGetItem")
                stepOutDom.LoadXml("<empty />")
                GetItem(stepInDom, stepOutDom)
                If HasFault(stepOutDom, False) Then
                    responseDom.LoadXml(stepOutDom.OuterXml) : Exit Sub
                End If
            Else
                stepOutDom.LoadXml(String.Format("<Item type='{0}' id='{1}' />", typeName, strID))
            End If
            ' The result is located by the refreshed id and copied into the Result of the
            ' response.
            Dim itemNode As XmlNode = stepOutDom.SelectSingleNode(String.Format("//Item[@id='{0}']", strID))
            resultNode.AppendChild(resultNode.OwnerDocument.ImportNode(itemNode, True))
		Next
        stepInDom = Nothing
        stepOutDom = Nothing
	End Sub

    'This function merges an item in the database with the item defined in
    '<Item> ... </Item> of inDom.
    Friend Sub MergeItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        ' Merge without extra item info. The add branch then receives Nothing for
        ' AdditionalItemInfo.
        MergeItem(itemDom, Nothing, responseDom)
    End Sub

    Friend Sub MergeItem(ByRef itemDom As XmlDocument, ByRef AdditionalItemInfo As Hashtable, ByRef responseDom As XmlDocument)
        MergeItem_Implementation(itemDom, AdditionalItemInfo, responseDom)
    End Sub

    ''' <summary>
    ''' Merge is an upsert. The id, or the raw where when no id is given, selects rows from the
    ''' type's table. No row leads to AddItem with the additional info; any row leads to EditItem
    ''' with default instructions on the same request.
    ''' </summary>
    Private Sub MergeItem_Implementation(ByRef itemDom As XmlDocument, ByRef AdditionalItemInfo As Hashtable, ByRef responseDom As XmlDocument)
        Dim requestItem As XmlElement = GetRequestItem(itemDom)
        If IsNothing(requestItem) Then
            Dim sError As String = CCO.ErrorLookup.Lookup("MergeItem_Implementation_itemNotInDom")
            SetErrorMessage(responseDom, 1, sError, "GetRequestItem returned Nothing")
            Exit Sub
        End If
        ' The doGetItem setting is prepared before branching, so both the add and the edit see it.
        CCO.Utilities.SetDoGetItemAttribute(requestItem)

        Dim where As String
        If requestItem.GetAttribute("id") = "" Then
            If requestItem.GetAttribute("where") = "" Then
                Dim sError As String = CCO.ErrorLookup.Lookup("MergeItem_Implementation_NoIdentifierNoWhereClause")
                SetErrorMessage(responseDom, 2, sError, "GetAttribute of id and where both returned empty string")
                Exit Sub
            Else
                where = requestItem.GetAttribute("where")
            End If
        Else
            ' An id takes precedence over where. Its quotes are doubled, so X'1 becomes id='X''1'.
            where = "id='" + Replace(requestItem.GetAttribute("id"), "'", "''") + "'"
        End If

        ' Only the type name is used here; a request carrying only typeId is not resolved and
        ' gives fault code 3.
        Dim typeName As String = requestItem.GetAttribute("type")
        Dim typeNode As XmlElement = GetItemTypeFromCache(typeName, "name")
        If IsNothing(typeNode) Then
            Dim sError As String = CCO.ErrorLookup.Lookup("MergeItem_Implementation_ItemTypeNotFound")
            SetErrorMessage(responseDom, 3, sError, "GetItemTypeFromCache of " + typeName + " returned Nothing")
            Exit Sub
        End If

        Dim tableName As String = InnDatabase.GetTableName(typeNode.GetAttribute("instance_data"))

        Dim t As InnovatorDatabase = InnDatabase
        Dim findItemSql As String = " SELECT id " + _
                                    " FROM " + tableName + _
                                    " WHERE " + where

        Dim rs As InnovatorDataSet = t.ExecuteSelect(findItemSql)
        If rs.Eof Then
            CCO.AddItem.AddItem(itemDom, AdditionalItemInfo, responseDom)
        Else
            EditItem(itemDom, responseDom)
        End If
        rs.Close()
        rs = Nothing
        t = Nothing
    End Sub

End Class
