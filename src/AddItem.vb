' Adds one new item, described by an XML request, to the database and reports the outcome in a
' response DOM. Main, AddItem and AddItemEx all reach AddItem_Implementation. That method resolves
' the item type from cache and passes relationship items to AddRelationshipEx. For other items it
' checks permissions, runs the onAdd and onBeforeAdd events, builds a column-to-value hashtable
' from the cached property definitions and inserts one row. After the insert it runs type-specific
' hooks for ItemType, RelationshipType and Property items, adds nested relationships, creates
' foreign keys for a new RelationshipType, fires onAfterAdd, starts a default workflow and
' lifecycle, and returns either a fresh GetItem result or a bare Item element. Failures are
' written as faults into outDom before the method returns, so callers must inspect outDom instead
' of catching exceptions.
Imports System.Xml
Imports System.Management
Imports Aras.IOM
Imports System.Text.RegularExpressions

''' <summary>
''' One instance keeps NewIsRelationshipItemTypes across the nested Main call that AfterItemTypeAdd
''' makes on the same object, so that call shares what the outer add registered.
''' </summary>
Public Class AddItem
    Inherits CCProxy

    ''' <summary>
    ''' Marker value for date properties meaning "now". The date branch of the property loop turns
    ''' it into DateTime.Now before the insert, so the marker text is never stored.
    ''' </summary>
    Const Const_SetCurrentDateTime As String = "__now()"

    'Array of newly created IsRelationship ItemTypes to ensure RelationshipType for it is not created
    Private NewIsRelationshipItemTypes As New Collections.Hashtable

    'Regular expression used for checking Ids
    Private ValidIdRe As New Regex("^[0-9A-F]{32}$", RegexOptions.Compiled)

    ''' <summary>
    ''' Only passes the call context to the base class; all state used later comes from the base or
    ''' from the two fields above.
    ''' </summary>
    Friend Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

    ''' <summary>
    ''' Plain add with no extra information: type_of_parent_item stays "" and safe_add_dependent
    ''' stays False. AfterItemTypeAdd uses it for its nested RelationshipType add.
    ''' </summary>
    Friend Sub Main(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        AddItem(itemDom, Nothing, responseDom)
    End Sub

    ''' <summary>
    ''' AdditionalItemInfo may be Nothing. Only two keys are read from it: "type_of_parent_item",
    ''' read as a string, and "safe_add_dependent", read with CBool.
    ''' </summary>
    Friend Sub AddItem(ByRef inDom As XmlDocument, ByRef AdditionalItemInfo As Collections.Hashtable, ByRef outDom As XmlDocument)
        AddItem_Implementation(inDom, AdditionalItemInfo, outDom)
    End Sub

    ''' <summary>
    ''' Wraps the parent type name into the hashtable form that AddItem_Implementation expects.
    ''' relatedItemDom is passed through unchanged for the relationship branch.
    ''' </summary>
    Friend Sub AddItemEx(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, ByVal parentTypeName As String, Optional ByRef relatedItemDom As XmlDocument = Nothing)
        Dim addHash As Collections.Hashtable
        addHash = Nothing
        ' For Nothing or "" no hashtable is built, so the implementation starts with
        ' type_of_parent_item = "" and has to work out the parent itself.
        If Not IsNothing(parentTypeName) Then
            If parentTypeName <> "" Then
                addHash = New Collections.Hashtable
                addHash.Add("type_of_parent_item", parentTypeName)
            End If
        End If
        AddItem_Implementation(inDom, addHash, outDom, relatedItemDom)
    End Sub

    'Pass relatedItemDom only for AddRelationshipEx when related_id is specified. It is an Item dom on related_id.
    Private Sub AddItem_Implementation(ByRef inDom As XmlDocument, ByRef AdditionalItemInfo As Collections.Hashtable, ByRef outDom As XmlDocument, Optional ByRef relatedItemDom As XmlDocument = Nothing)
        Dim i As Integer
        Dim item As XmlElement
        Dim itemtype_name As String
        Dim errorString As String
        Dim itemType As XmlElement
        Dim it_id As String
        Dim item_id As String
        Dim msSqlTable As String
        Dim relTableName As String
        Dim parentTable As String
        Dim relatedTable As String
        Dim temprels As XmlNode
        Dim actionAdd As XmlElement
        Dim parentItemType As XmlElement
        Dim orgObjectID As String
        Dim sourceItemType As XmlElement
        Dim allProps As Collections.IList
        Dim defaultWorkflowID As String
        Dim permissionId As String
        Dim conn As InnovatorDatabase
        Dim rs As InnovatorDataSet
        Dim strSQL As String
        Dim data As Collections.Hashtable
        Dim sourceID As String
        Dim relatedId As String
        Dim relatedItemType As XmlElement
        Dim propName As String
        Dim propVal As String
        Dim isDate As Boolean
        Dim isNull As Boolean
        Dim isInt As Boolean
        Dim newDateVal As Date
        Dim intVal As Integer
        Dim exTxt As String
        Dim sourceItemID As String
        Dim data_type As String
        Dim data_source As String
        Dim item_behavior As String
        Dim item_type_data_source As XmlElement
        Dim dataSourceItemType As XmlElement
        Dim dataSourceType As XmlElement
        Dim dataSourceTable As String
        Dim prop_attrib_data As XmlElement
        Dim re_StringPattern As Regex
        Dim relTypeItemTypeId As String
        Dim relTypeItemTypeName As String

        Dim tempXml As XmlDocument             'needed for applyItem calls during AddItem

        Dim initWF As XmlDocument             'needed for InstantiateWorkflow & startWorkflow calls during AddItem
        Dim wfItem As XmlElement                 'needed for InstantiateWorkflow & startWorkflow calls during AddItem
        Dim wfIsDefault As String
        Dim wfID As String                     'needed for startWorkflow calls during AddItem
        Dim newItem As XmlDocument             'needed for GetItem call of the workflow during AddItem
        Dim borders As XmlElement
        Dim stateChange As Collections.Hashtable 'needed for SetDefaultLifecycle_internal calls during AddItem
        Dim dom As XmlDocument                 'needed for AddItem calls of LockedItems
        Dim attrib As XmlElement
        Dim has_ct_permissions As Boolean        'needed for LockItem
        ' The flags below are read from request attributes once, before any processing, so later
        ' nested requests built from tempXml cannot change them.
        Dim FireOnAfterAdd As Boolean
        Dim LockItPlease As Boolean
        Dim DoGetItem As Boolean
        Dim DoEvents As Boolean
        Dim type_of_parent_item As String             'Normally is ""
        Dim safeAddDependent As Boolean             'Normally is False
        Dim HasRelatedId As String
        Dim sourceTypeIsRelationship As Boolean
        Dim bIsDependent As Boolean
        Dim unlockOnLogout As Boolean
        Dim HasDefaultLifecycle As Boolean

        'Some internal calls may ignore permissions by Add Dependent On Save
        Dim allowWithoutSourceAccess As Boolean

        'Get XmlElement for the Item element in Item DOM
        item = CType(inDom.SelectSingleNode("//Item"), XmlElement)
        ' "//Item" returns the first Item element in document order, so in a request with nested
        ' items the outer item is the one added.
        If item Is Nothing Then
            SetErrorMessage(outDom, 1, CCO.ErrorLookup.Lookup("AddItem_Implementation_itemNotInDom"), "inDom.SelectSingleNode('//Item') returned Nothing")
            Exit Sub
        End If
        'Get itemtype
        itemtype_name = item.GetAttribute("type")
        If itemtype_name = "" Then
            SetErrorMessage(outDom, 2, CCO.ErrorLookup.Lookup("AddItem_Implementation_typeNotFound"), "item.GetAttribute('type') returned empty string")
            Exit Sub
        End If
        ' The cached ItemType element supplies every type-level attribute used below (id,
        ' is_relationship, is_dependent, use_src_access, default_permission_id, instance_data and
        ' others).
        itemType = GetItemTypeFromCache(itemtype_name, "name")
        If itemType Is Nothing Then
            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_itemWithTypeNotFound", itemtype_name)
            SetErrorMessage(outDom, 3, errorString, "GetItemTypeFromCache on the item with this type returned nothing")
            Exit Sub
        End If
        it_id = itemType.GetAttribute("id")
        'If there's a server event for the item type then it's run here 
        'and the function exits so no other processing will be performed.
        If CCO.ApplyItem.ExecuteServerEvent(inDom, it_id, "onAdd", outDom) Then
            ' An onAdd server event replaces the whole built-in add. outDom then holds whatever
            ' the event produced, and nothing below runs.
            Exit Sub
        End If

        item_id = item.GetAttribute("id")
        ' A missing id is generated and written back into the request, so later steps such as
        ' nested source_id values and GetItem calls see the same id. A supplied id must be exactly
        ' 32 upper-case hex characters: a lower-case id or a GUID with dashes is rejected here.
        If item_id = "" Then
            'New ID is generated
            item_id = CCO.Utilities.NewID()
            item.SetAttribute("id", item_id)
        ElseIf Not IsIdValid(item_id) Then
            ' This path reuses error code 3, which is also used for an unknown item type.
            CCO.XML.SetErrorMessage(outDom, 3, """" & item_id & """ is not a valid id for """ & itemtype_name & """")
            Exit Sub
        End If

        ' Runs before the doGetItem attribute is read below, so anything this call sets on the
        ' item is already visible to DoGetItem.
        CCO.Utilities.SetDoGetItemAttribute(item)

        'Analyze xml to determine possible attributes for calling AddItem internally
        'If 'rel_rules_checked' attribute is set to '1' then no need to validate relationship 
        Dim relRulesChecked As Boolean = (item.GetAttribute("rel_rules_checked") = "1")

        'If 'source_item_id' attribute is set then  we are adding a related file to a related item
        sourceItemID = item.GetAttribute("source_item_id")
        'If 'has_related_id' attribute is set to '1' then we've relationship with related_id specified
        HasRelatedId = item.GetAttribute("has_related_id")

        'If 'do_skipOnAfterAdd' attribute is set to '1' then triggering of onAfterAdd server event is skipped
        FireOnAfterAdd = (item.GetAttribute("do_skipOnAfterAdd") <> "1")

        'If 'doGetItem' attribute is set to '0' then no need to do a normal GetItem.
        'Otherwise GetItem will be made inside AddItem function. The GetItem result will be appended to final result
        DoGetItem = (item.GetAttribute("doGetItem") <> "0")
        ' serverEvents="0" turns events off. The flag is passed on as serverEvents='0' or '1' in
        ' every GetItem, workflow and lifecycle request built later.
        DoEvents = (item.GetAttribute("serverEvents") <> "0")

        ' These defaults hold whenever AdditionalItemInfo is Nothing or lacks the key.
        type_of_parent_item = ""
        safeAddDependent = False
        If Not IsNothing(AdditionalItemInfo) Then
            'type_of_parent_item
            If AdditionalItemInfo.Contains("type_of_parent_item") Then
                ' The parent type name from the caller means the parent has already been worked
                ' out, so the relationship branch below skips resolving it from source_id.
                type_of_parent_item = CStr(AdditionalItemInfo("type_of_parent_item"))
            End If

            'safe_add_dependent
            If AdditionalItemInfo.Contains("safe_add_dependent") Then
                ' When True, the dependent-item source check below is skipped entirely.
                safeAddDependent = CBool(AdditionalItemInfo("safe_add_dependent"))
            End If
        End If

        'Analyze itemtype to determine special attributes for AddItem processing
        orgObjectID = vbNullString

        'Put in is included for cases where related item is upgrade and related item should keep same permissions as original related item.
        allowWithoutSourceAccess = (itemType.GetAttribute("use_src_access") = "1")
        sourceTypeIsRelationship = (itemType.GetAttribute("is_relationship") = "1")
        bIsDependent = (itemType.GetAttribute("is_dependent") = "1")
        unlockOnLogout = (itemType.GetAttribute("unlock_on_logout") = "1")
        HasDefaultLifecycle = (itemType.GetAttribute("default_lifecycle") <> "") ' '1' xor 'True' is generally used for attributive ItemTypeProperties; another values '0','False','2','empty string' are used commonly. HasAttribute() doesn't cover this variations.
        ' msSqlTable holds the table name already passed through GetTableName. The insert passes
        ' it through GetTableName again, while the lock query near the end uses it as is.
        msSqlTable = InnDatabase.GetTableName(itemType.GetAttribute("instance_data"))

        'This block of code against smart and simple upgrade problem. 
        'Due to this block of code Simple upgrade is also working.
        'In this version of code backend regarding to the source_id of relationship,
        'is set automatically if it exists in transaction.
        If sourceTypeIsRelationship And Not relRulesChecked Then
            ' Reached only when rel_rules_checked is not "1". With that attribute set, a
            ' relationship item falls through to the generic insert path below. In that case
            ' type_of_parent_item can only come from AdditionalItemInfo, and an empty value fails
            ' the parent lookup with error 7.
            If type_of_parent_item = "" Then
                ' Read before GetRelId because the RelationshipType case below needs to tell an
                ' explicit null source_id apart from a real one.
                Dim sourceIDIsNull As Boolean = IsItemPropertyNull(item, "source_id")
                ' GetRelId reads the id from source_id whether it is given as plain text or as a
                ' nested Item. If it fails, the fault it wrote into outDom is folded into error 4.
                If Not CCO.XML.GetRelId(item, "source_id", orgObjectID, outDom, True) Then
                    errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_CantFindRel")
                    SetErrorMessage(outDom, 4, errorString, GetFaultDetails(outDom) & GetFaultString(outDom))
                    Exit Sub
                End If
                ' If objectType is relationship type then append objectId.
                If itemtype_name = "RelationshipType" Then
                    ' For a RelationshipType the source_id is an ItemType id, so the parent type
                    ' name is that ItemType's name.
                    If Not IsNothing(orgObjectID) And Not sourceIDIsNull Then
                        sourceItemType = GetItemTypeFromCache(orgObjectID, "id")
                        If Not IsNothing(sourceItemType) Then
                            type_of_parent_item = sourceItemType.GetAttribute("name")
                        End If
                        sourceItemType = Nothing
                    End If
                    'Else (Not relationship type) then proceed with other relationships.
                Else
                    'Get the relationship type
                    Dim relType As XmlElement

                    ' For any other relationship item, the relationship type is found by matching
                    ' its relationship_id to this item type's id. That type's parent_itemtype_name
                    ' gives the parent type.
                    relType = CCO.Cache.GetRelTypeFromCache(it_id, "relationship_id")

                    'Determine source type of the relationship
                    type_of_parent_item = relType.GetAttribute("parent_itemtype_name")

                    'Release memory taken by RelType XMLElement
                    relType = Nothing
                End If
            End If
            ' The relationship add is fully delegated, and this method returns right after. Any
            ' fault or result is whatever AddRelationshipEx left in outDom.
            CCO.ItemMethods.AddRelationshipEx(inDom, outDom, False, type_of_parent_item)
            Exit Sub
        End If

        'access permission checks for dependent items
        conn = InnDatabase

        ' Read as property text. It feeds the parent permission lookup, the can_add check, the
        ' behavior query and the cache clear for Allowed Permission.
        sourceID = GetItemProperty(item, "source_id")

        permissionId = itemType.GetAttribute("default_permission_id")
        ' An item type with no default permission is accepted only when use_src_access is "1". In
        ' that case the permission can be copied from the parent row further down.
        If permissionId = "" And Not allowWithoutSourceAccess Then
            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_noDefaultPermission", itemtype_name)
            SetErrorMessage(outDom, 5, errorString, "default_permission_id is empty")
            Exit Sub
        End If

        ' Dependent, non-relationship items must either already sit in one of the relationship
        ' tables that use this type, or arrive with a source_item_id attribute.
        If Not sourceTypeIsRelationship And bIsDependent And Not safeAddDependent Then
            'dependent item: need a) source_id
            '                b) source_id must belong to item's current config
            Dim items As Collections.IEnumerable
            Dim fields As String
            Dim where As String
            Dim needsource As Boolean

            ' GetUsedasRelFromCache lists the relationship types that use this item type.
            ' BuildSelect1 builds one select over their tables for the new id. If it returns ""
            ' (no such relationship types), a source is required. For example, a dependent type
            ' used by no relationship always needs source_item_id.
            items = CCO.Cache.GetUsedasRelFromCache(it_id)

            fields = "id"
            where = "id = '" & item_id & "'"
            needsource = False

            strSQL = CCO.DB.BuildSelect1(fields, items, where)

            If strSQL <> "" Then

                rs = conn.ExecuteSelect(strSQL)

                ' No existing row with this id in any using table means the item has no parent
                ' yet.
                If rs.Eof Then
                    needsource = True
                End If

            Else
                needsource = True
            End If

            ' Error 6 is raised only when a source is needed and the source_item_id attribute is
            ' empty.
            If needsource And sourceItemID = "" Then
                errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_cantCreateDependent", itemtype_name)
                SetErrorMessage(outDom, 6, errorString, "source_item_id is empty")
                Exit Sub
            End If
        End If

        'Initial calls for processing of itemtype

        'Clear the server cache whenever the server event is created or changed
        If itemtype_name = "Server Event" Then
            ' Cached server events for the source item type are cleared before the insert, so a
            ' new event is picked up on the next lookup.
            CCO.Cache.ClearServerEventsCache(GetItemProperty(item, "source_id"), GetItemProperty(item, "server_event"))
        End If

        'If it's a rel_type the security check if done based on the permissions of parent id
        'Get the default_permission_id of the relationship's parent
        If sourceTypeIsRelationship And itemtype_name <> "RelationshipType" Then
            'Get the relationship's parent ID
            sourceID = GetItemProperty(item, "source_id")

            'Get the relationship's current object from the cache
            parentItemType = GetItemTypeFromCache(type_of_parent_item, "name")

            ' type_of_parent_item is "" here unless the caller supplied it, because this block is
            ' reached only on the rel_rules_checked path. A missing parent type therefore ends the
            ' add with error 7.
            If IsNothing(parentItemType) Then
                errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_parentItemTypeNotFoundFor", type_of_parent_item, itemtype_name)
                SetErrorMessage(outDom, 7, errorString, "parentItemType is Nothing")
                Exit Sub
            End If

            ' When the relationship type has no default permission but uses source access, the new
            ' row takes the parent row's permission_id. A parent id that is not found gives error
            ' 8.
            If permissionId = "" And allowWithoutSourceAccess Then
                strSQL = " SELECT permission_id " &
                " FROM " & conn.GetTableName(parentItemType.GetAttribute("instance_data")) &
                " WHERE id='" & Replace(sourceID, "'", "''") & "'"
                rs = conn.ExecuteSelect(strSQL)

                If rs.Eof Then
                    errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_parentItemIDNotFound", type_of_parent_item, sourceID)
                    SetErrorMessage(outDom, 8, errorString, "rs.Eof on select permission_id")
                    Exit Sub
                End If
                ' rs(0) is the single selected column, permission_id.
                permissionId = CStr(rs(0))
            End If
            ' The parent's cache entry is cleared because it is about to gain a relationship row.
            CCO.Cache.ClearCacheByID("ClearCacheofParent", sourceID)
        End If

        'check innovators' permissions object for add access on item
        If sourceTypeIsRelationship And allowWithoutSourceAccess Then
            ' A relationship with source access is checked for can_add against its parent item.
            ' Every other item is checked at type level, with Nothing as the item id. Both
            ' failures give the same message, with codes 9 and 10.
            If Not CCO.Permissions.GetPermissions(it_id, sourceID, "can_add", outDom) Then
                errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_AddAccessDenied", itemtype_name)
                SetErrorMessage(outDom, 9, errorString, "No Can Add permission found")
                Exit Sub
            End If
        Else
            If Not CCO.Permissions.GetPermissions(it_id, Nothing, "can_add", outDom) Then
                errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_AddAccessDenied", itemtype_name)
                SetErrorMessage(outDom, 10, errorString, "No Can Add permission found")
                Exit Sub
            End If
        End If

        ' add in related_id
        relatedId = item.GetAttribute("related_id")
        ' A related_id attribute is copied into a related_id property so onBeforeAdd handlers can
        ' see it. The property is removed again after those events, before the column values are
        ' collected.
        If sourceTypeIsRelationship And relatedId <> "" Then
            SetItemProperty(item, "related_id", relatedId)
        End If

        ' With no related_id attribute but a relatedItemDom, a deep copy of that item is imported
        ' and nested under a new related_id property, again only for the onBeforeAdd handlers.
        If sourceTypeIsRelationship And relatedId = "" And Not IsNothing(relatedItemDom) Then
            'In case of wo doGetItem=0 in relationship (e.g. in EventsTypes tab), we need to have the related_id as item
            CCO.XML.CreateItemProperty(item, "related_id").AppendChild(inDom.ImportNode(relatedItemDom.DocumentElement.CloneNode(True), True))
        End If

        ' apply any onBeforeAdd server events
        If Not ExecuteServerEvent(inDom, outDom, it_id, "onBeforeAdd", False) Then
            ' A failing onBeforeAdd event stops the add before anything is written. The fault is
            ' whatever ExecuteServerEvent left in outDom.
            Exit Sub
        End If

        'related_id property has to be removed
        If sourceTypeIsRelationship Then
            ' Removal happens regardless of which branch above added the property.
            RemoveItemProperty(item, "related_id")
        End If

        'ok, start to add the item from here !!
        tempXml = CreateXMLDocument()
        'handle initial errors that must be prevented and trapped if they occur

        If itemtype_name = "ItemType" Then
            ' Each Before* hook may rewrite the request item and writes any fault into tempXml.
            ' The single HasFault check below turns that fault into error 12.
            BeforeItemTypeAdd(item, tempXml)
        ElseIf itemtype_name = "RelationshipType" Then
            BeforeRelationshipTypeAdd(item, tempXml)
        ElseIf itemtype_name = "Property" Then
            BeforePropertyAdd(item, tempXml)
        ElseIf itemtype_name = "Allowed Permission" Then
            BeforeAllowedPermissionAdd(item, tempXml)
        End If

        If HasFault(tempXml, False) Then
            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_FailedToAddSomething", itemtype_name)
            SetErrorMessage(outDom, 12, errorString, GetFaultDetails(tempXml) & GetFaultString(tempXml))
            Exit Sub
        End If

        data = New Collections.Hashtable

        ' The cached property definitions drive the insert: only properties defined for the type
        ' become columns, and properties in the request that have no definition are never read.
        allProps = GetPropertiesFromCache(it_id)

        ' Runs on the request item before any property value is read.
        CCO.AddUpdateUtilities.ClearPropsWithWrongClassPath(item, allProps)
        ' Each iteration either adds one entry to data or adds nothing. The value type decides the
        ' column binding: DBNull for null, Date for dates, Integer for integers, and the string
        ' otherwise.
        For Each prop_attrib_data In allProps

            data_type = prop_attrib_data.GetAttribute("data_type")
            propName = prop_attrib_data.GetAttribute("name")

            'Don't add properties of virtual types
            If data_type <> "federated" And data_type <> "foreign" Then

                propVal = vbNullString
                ' There are three states. An explicit null gives isNull True and no default. An
                ' absent property gives propVal Nothing and a default may apply. A present
                ' property gives a value.
                isNull = CCO.XML.IsItemPropertyNull(item, propName)
                isDate = False
                isInt = False
                newDateVal = Nothing

                'Get the property value into propVal and see if property is present in the item
                If Not isNull And Not IsNothing(item.SelectSingleNode(propName)) Then
                    If data_type = "item" Then
                        If Not CCO.XML.GetRelId(item, propName, propVal, outDom, True) Then
                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_CantFindRel")
                            SetErrorMessage(outDom, 13, errorString, GetFaultDetails(outDom) & GetFaultString(outDom))
                            Exit Sub
                        End If
                    Else
                        propVal = GetItemProperty(item, propName)
                    End If
                End If

                'If no property value is explicitly defined, set a default if available
                If IsNothing(propVal) And Not isNull Then
                    'hard default property
                    If prop_attrib_data.HasAttribute("default_value") Then
                        propVal = prop_attrib_data.GetAttribute("default_value")
                    ElseIf data_type = "boolean" Then
                        If propName = "new_version" Then
                            propVal = "1"
                        Else
                            propVal = "0"
                        End If
                    ElseIf data_type = "list" Then
                        propVal = ""
                    ElseIf data_type = "sequence" Then
                        propVal = "Server Assigned"
                    End If
                End If

                'Validate old relationships and check for missing item behavior
                If data_type = "list" Then
                    ' For a relationship item with an empty behavior, error 14 is raised only when
                    ' the cached relationship type is found and has no behavior attribute of its
                    ' own.
                    If propName = "behavior" Then
                        If sourceTypeIsRelationship Then
                            If propVal = "" Then
                                'Behavior list property cannot be empty for relationship types with a 
                                'related item type whose is_versionable=1.
                                Dim relTypeItem As XmlElement = CCO.Cache.GetRelTypeFromCache(itemtype_name, "name") 'itemtype_name is relationship type name in these case
                                If Not relTypeItem Is Nothing Then
                                    If Not relTypeItem.HasAttribute("behavior") Then
                                        errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_BehaviorRequiredForRelType", itemtype_name)
                                        SetErrorMessage(outDom, 14, errorString, "Empty behavior of RelationshipType")
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                'now make checks depending on property name
                If propName = "id" Then
                    propVal = item_id

                ElseIf propName = "permission_id" Then

                    ' An empty or absent permission_id falls back to the permission chosen above,
                    ' which is either the type default or the copy from the parent row.
                    If propVal = "" Then
                        propVal = permissionId

                        If propVal = "" Then
                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_noDefaultPermission", itemtype_name)
                            SetErrorMessage(outDom, 15, errorString, "default_permission_id is empty")
                            Exit Sub
                        End If
                    End If

                ElseIf propName = "created_by_id" Then
                    propVal = CCO.Variables.GetRunAsUserID()

                ElseIf propName = "created_on" Then
                    propVal = Const_SetCurrentDateTime

                ElseIf propName = "locked_by_id" And Not IsNothing(propVal) And Not CCO.Variables.IsImpersonate() Then
                    ' locked_by_id is replaced only when some value was supplied and the call is
                    ' not impersonating. Any supplied value, even another user's id, then becomes
                    ' the run-as user. An absent value stays Nothing and is stored as null.
                    propVal = CCO.Variables.GetRunAsUserID()

                ElseIf propName = "modified_by_id" Then
                    propVal = CCO.Variables.GetRunAsUserID()

                ElseIf propName = "modified_on" Then
                    propVal = Const_SetCurrentDateTime

                ElseIf propName = "pending_date" Then

                    ' pending_date is set only for these two types. For others it keeps the
                    ' request value.
                    If itemtype_name = "Workflow Process" Or itemtype_name = "Activity" Then
                        propVal = Const_SetCurrentDateTime
                    End If

                ElseIf propName = "current_state" Then
                    ' current_state and state are always stored as null. The lifecycle step after
                    ' the insert fills them in when the type has a default lifecycle.
                    propVal = vbNullString
                    isNull = True

                ElseIf propName = "state" Then
                    propVal = vbNullString
                    isNull = True

                ElseIf propName = "config_id" Then
                    propVal = item_id

                ElseIf propName = "generation" Then
                    propVal = "1"

                ElseIf propName = "sort_order" Then
                    ' In VB, Nothing = "" is True, so both an absent and an empty sort_order are
                    ' stored as "128".
                    If propVal = "" Then

                        propVal = "128"

                    End If

                ElseIf propName = "major_rev" Then
                    'We should do this check on client and not server
                    '-- have a val routine that will verify revisions
                    '--this val routine will handle any alpha, alphanumberic
                    '....    and numberic versioning
                    propVal = CCO.Utilities.ValidateRevision(itemtype_name, propVal, outDom)
                    ' ValidateRevision reports an invalid major_rev by writing a fault into
                    ' outDom, which ends the add here.
                    If HasFault(outDom, False) Then
                        Exit Sub
                    End If

                ElseIf propName = "is_current" Then
                    ' Every newly added item is stored as the current generation.
                    propVal = "1"

                ElseIf propName = "keyed_name" Then
                    'keyed_name is server calculated property
                    propVal = item_id

                End If

                'now make data type specific checks
                If IsNothing(propVal) Then
                    ' Any property still Nothing at this point is stored as null, whatever its
                    ' data type.
                    isNull = True
                ElseIf data_type = "boolean" Then ' boolean property
                    ' new_version ignores its earlier default: it is "1" when the request carries
                    ' a non-empty locked_by_id and "0" otherwise.
                    If propName = "new_version" Then
                        Dim strLockedBy As String = ""
                        If CCO.XML.GetRelId(item, "locked_by_id", strLockedBy, outDom, True) Then
                            If strLockedBy <> "" Then
                                propVal = "1"
                            Else
                                propVal = "0"
                            End If
                        Else
                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_CantFindRel")
                            SetErrorMessage(outDom, 13, errorString, GetFaultDetails(outDom) & GetFaultString(outDom))
                            Exit Sub
                        End If
                    Else
                        ' Booleans are normalised: "" becomes "0", "0" stays, and any other text,
                        ' such as "2" or "True", becomes "1".
                        If propVal = "" Then
                            propVal = "0"
                        Else
                            If propVal <> "0" Then
                                propVal = "1" 'all positive values must be changed to 1
                            End If
                        End If
                    End If
                ElseIf data_type = "color list" Then ' color list property
                    ' Like the other list-style types below, an empty string is stored as null
                    ' rather than as an empty value.
                    If propVal = "" Then
                        propVal = Nothing ' to avoid having bogus color in the column
                        isNull = True
                    End If
                ElseIf data_type = "date" Then ' date property
                    isDate = True

                    ' "" is stored as null, the "now" marker becomes DateTime.Now, and anything
                    ' else must parse with the property's pattern attribute or the add fails with
                    ' error 16.
                    If propVal = "" Then
                        propVal = Nothing
                        isNull = True
                    ElseIf propVal = Const_SetCurrentDateTime Then
                        newDateVal = DateTime.Now
                    Else
                        Try
                            newDateVal = parseToDate(propVal, prop_attrib_data.GetAttribute("pattern"))
                        Catch e As System.Exception
                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_PropertyDatePatternMismatch", propName, prop_attrib_data.GetAttribute("pattern"))
                            SetErrorMessage(outDom, 16, errorString, e.Message)
                            Exit Sub
                        End Try
                    End If

                ElseIf data_type = "decimal" Then
                    If propVal = "" Then
                        propVal = Nothing
                        isNull = True
                    Else
                        Try
                            ' Convert.ToSingle is used only to validate the text, using
                            ' current-culture parsing. The original string, not the Single, is
                            ' what gets stored.
                            Dim decimalValue As Single = Convert.ToSingle(propVal)
                        Catch
                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_PropertyDecimalMismatch", propName)
                            SetErrorMessage(outDom, 55, errorString, "AddItem_Implementation: Value of " & propName & " property is not decimal.")
                            Exit Sub
                        End Try
                    End If
                ElseIf data_type = "filter list" Then ' filter list property
                    If propVal = "" Then
                        propVal = Nothing
                        isNull = True
                    End If
                ElseIf data_type = "float" Then ' float property
                    If propVal = "" Then
                        propVal = Nothing
                        isNull = True
                    Else
                        Try
                            ' Same check as decimal, with a separate message and code 56.
                            Dim floatValue As Single = Convert.ToSingle(propVal)
                        Catch ex As Exception
                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_PropertyFloatMismatch", propName)
                            SetErrorMessage(outDom, 56, errorString, "pattern check for float failed")
                            Exit Sub
                        End Try
                    End If
                ElseIf data_type = "image" Then
                    If propVal = "" Then
                        propVal = Nothing
                        isNull = True
                    End If
                ElseIf data_type = "integer" Then ' integer property
                    If propVal = "" Then
                        propVal = Nothing
                        isNull = True
                    Else
                        ' Integers are stored as Int32. Text outside the Int32 range, such as
                        ' "3000000000", throws and gives error 57.
                        isInt = True
                        Try
                            intVal = Convert.ToInt32(propVal)
                        Catch ex As Exception
                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_PropertyIntegerMismatch", propName)
                            SetErrorMessage(outDom, 57, errorString, "pattern check for integer failed")
                            Exit Sub
                        End Try
                    End If
                ElseIf data_type = "item" Then ' item property
                    If propVal = "" Then
                        propVal = Nothing
                        isNull = True
                    Else
                        'A fixed item is selected for this property
                        If propVal <> "" And Not Constants.sysPropsOfTypeItem.IsMatch(propName) Then
                            ' Only user-defined item properties are checked. Properties matching
                            ' sysPropsOfTypeItem skip the data source checks and the float
                            ' resolution.
                            item_type_data_source = prop_attrib_data

                            dataSourceItemType = GetItemTypeFromCache(item_type_data_source.GetAttribute("data_source"), "id")

                            If IsNothing(dataSourceItemType) Then
                                errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_CorruptedDataSource", propName, itemtype_name)
                                SetErrorMessage(outDom, 17, errorString, "Could not get the data_source attribute from the Cache")
                                Exit Sub
                            End If

                            ' The data source type must have both a name and an instance_data
                            ' attribute, otherwise error 18 is raised.
                            If Not dataSourceItemType.HasAttribute("name") Or Not dataSourceItemType.HasAttribute("instance_data") Then
                                errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_DamagedDataSource", propName, itemtype_name)
                                SetErrorMessage(outDom, 18, errorString, "Does not have name or instance data attributes")
                                Exit Sub
                            End If

                            data_source = prop_attrib_data.GetAttribute("data_source")
                            item_behavior = prop_attrib_data.GetAttribute("item_behavior")

                            'Handle referred property by getting current version of the referred property
                            If item_behavior = "float" Then
                                ' With item_behavior "float" on a versionable target, a reference
                                ' to an old generation is moved to the current one with the same
                                ' config_id. For example, a reference to generation 2 while
                                ' generation 3 is current stores generation 3's id. If no current
                                ' row exists, propVal becomes Nothing and the column is left out
                                ' of the insert.
                                dataSourceType = GetItemTypeFromCache(data_source, "id")
                                If Not (IsNothing(dataSourceType)) AndAlso dataSourceType.GetAttribute("is_versionable") = "1" Then
                                    dataSourceTable = conn.GetTableName(dataSourceType.GetAttribute("instance_data"))
                                    strSQL = "SELECT is_current,config_id FROM " & dataSourceTable & " WHERE id='" & Replace(propVal, "'", "''") & "'"
                                    rs = conn.ExecuteSelect(strSQL)

                                    If Not rs.Eof Then
                                        ' rs(0) is is_current and rs(1) is config_id from the
                                        ' first select.
                                        If rs(0).ToString() <> "1" Then
                                            strSQL = "SELECT id FROM " & dataSourceTable & " WHERE is_current='1' and config_id='" & rs(1).ToString() & "'"

                                            ' The first result set is closed before rs is reused
                                            ' for the second query.
                                            rs.Close()

                                            rs = conn.ExecuteSelect(strSQL)
                                            If Not rs.Eof Then
                                                propVal = rs(0).ToString()
                                            Else
                                                propVal = vbNullString
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        'If the source_id property of a Property relationship is changed, 
                        'then the cache entry of the item type whose ID is the current 
                        'value of the source_id property is removed.
                        If itemtype_name = "Property" And propName = "source_id" Then
                            ' A Property's source_id is its owning ItemType. Both caches for that
                            ' type are dropped so the new property shows up on the next lookup.
                            CCO.Cache.ClearPropertiesInCache(propVal)
                            CCO.Cache.ClearServerCache("ItemType", propVal)
                        End If
                    End If
                ElseIf data_type = "list" Then 'list property
                    'handle behaviors of relationship types
                    If propName = "behavior" And sourceTypeIsRelationship And itemtype_name <> "RelationshipType" Then
                        ' For relationship items the client's behavior value is discarded. It
                        ' comes from the relationship type, and when that is missing, "fixed" or
                        ' "float" and the related type is versionable, the parent's current
                        ' lifecycle state may supply it instead.
                        Dim behaviorRelType As XmlElement

                        'rel types with fixed related item types?
                        behaviorRelType = CCO.Cache.GetRelTypeFromCache(it_id, "relationship_id")

                        If behaviorRelType Is Nothing Then
                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_RelTypeNotFound", itemtype_name)
                            SetErrorMessage(outDom, 19, errorString, "Could not get relationship from Cache")
                            Exit Sub
                        End If

                        If behaviorRelType.HasAttribute("behavior") Then
                            propVal = behaviorRelType.GetAttribute("behavior")
                        Else
                            propVal = Nothing
                        End If

                        'only if relationship type behavior is not fixed or float then we evaluate
                        'if item behavior should be inherited from the related item
                        If IsNothing(propVal) Or propVal = "fixed" Or propVal = "float" Then
                            Dim relTypeRelatedId As String

                            relTypeRelatedId = behaviorRelType.GetAttribute("related_id")

                            If relTypeRelatedId.Equals("") = False Then
                                relatedItemType = GetItemTypeFromCache(relTypeRelatedId, "id")

                                'rel to a versionable?
                                If Not IsNothing(relatedItemType) Then
                                    If relatedItemType.GetAttribute("is_versionable") = "1" Then
                                        'handle fixed to float inheritence in the relationship
                                        'grab the type of the parent of this rel...
                                        If parentItemType Is Nothing Then
                                            ' parentItemType is reused from the permission step
                                            ' when that step ran. Otherwise it is looked up here
                                            ' by the parent type name.
                                            parentItemType = GetItemTypeFromCache(type_of_parent_item, "name")
                                        End If

                                        If parentItemType Is Nothing Then
                                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_parentItemTypeNotFound", type_of_parent_item)
                                            SetErrorMessage(outDom, 20, errorString, "Failed to get the parentItemType from Cache")
                                            Exit Sub
                                        End If

                                        'NOTE:
                                        'though using LCState table is faster and more reliable, using the xml file
                                        'limits the required queries to the database to the item behavior table.
                                        'you can optimize this with the LCState table
                                        strSQL = " SELECT item_behavior " _
                                        & " FROM " _
                                        & InnDatabase.GetTableName("Life_Cycle_State") _
                                        & " WHERE id=(SELECT current_state " _
                                        & "           FROM " & conn.GetTableName(parentItemType.GetAttribute("instance_data")) _
                                        & "           WHERE id='" & Replace(sourceID, "'", "''") & "')" _
                                        & "  AND NULLIF(item_behavior,'') IS NOT NULL"

                                        ' The query returns the item_behavior of the parent row's
                                        ' current lifecycle state and ignores empty values. With
                                        ' no row, propVal keeps the relationship type's value.
                                        rs = conn.ExecuteSelect(strSQL)

                                        If (Not rs.Eof) AndAlso (Not rs.IsNull("item_behavior")) Then
                                            propVal = CStr(rs("item_behavior"))
                                        End If

                                        rs.Close()
                                        rs = Nothing

                                    End If
                                End If
                            End If
                        End If


                    ElseIf propName <> "behavior" And propVal = "" Then
                        ' Other list properties store "" as null, while behavior keeps its ""
                        ' value.
                        propVal = Nothing
                        isNull = True
                    End If
                ElseIf data_type = "md5" Then 'md5 property
                    If propVal = "" Then
                        propVal = Nothing
                        isNull = True
                    End If
                ElseIf data_type = "sequence" Then
                    ' The sequence value always comes from the database, overriding both client
                    ' input and the "Server Assigned" default. A missing data_source gives error
                    ' 21 and an empty next value gives error 22.
                    data_source = prop_attrib_data.GetAttribute("data_source")
                    'Get the next value for the sequence from the database
                    If data_source = "" Then
                        errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_CantFindSourceSequence", propName, itemtype_name)
                        SetErrorMessage(outDom, 21, errorString, "sequenceID is empty")
                        Exit Sub
                    End If
                    propVal = conn.GetNextSequenceValue(data_source, "id")
                    If propVal = "" Then
                        errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_CantGetNextSeqValue", propName, itemtype_name)
                        SetErrorMessage(outDom, 22, errorString, "conn.GetNextSequenceValue returned empty string")
                        Exit Sub
                    End If
                ElseIf data_type = "string" Then ' string property
                    ' the label gets '_' replaced by ' ' and every word upper cased
                    If propName = "label" Then
                        If propVal = "" Then
                            propVal = Nothing
                            isNull = True
                        Else
                            ' convert the '_' into ' ' and put a leading ' ' so that the first word is handled too
                            propVal = " " & Replace(propVal, "_", " ")
                            ' instring is base 1, so in order for first cycle to get first ' '
                            i = InStr(propVal, " ")
                            While i <> 0
                                ' if no space found or last character is a ' '
                                If (i = Len(propVal)) Then
                                    Exit While
                                End If
                                propVal = Left(propVal, i) & UCase(Mid(propVal, (i + 1), 1)) & Right(propVal, (Len(propVal) - i - 1))
                                ' instring is base 1, so add 1 to the starting position
                                i = InStr(i + 1, propVal, " ")
                            End While
                            propVal = Right(propVal, Len(propVal) - 1)
                        End If
                    End If
                    ' Other string properties are tested by TestStringWithRegExp for this type and
                    ' property. On a mismatch the message includes the pattern text from
                    ' re_StringPattern, and the add ends with error 23.
                    If propName <> "label" And propName <> "major_rev" And propName <> "keyed_name" Then 'do not try to validated the label and major_rev properties
                        If Not CCO.Utilities.TestStringWithRegExp(it_id, propName, propVal, re_StringPattern) Then
                            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_PropertyPatternMismatch", propVal, propName, re_StringPattern.ToString())
                            SetErrorMessage(outDom, 23, errorString, "TestStringWithRegExp(ctId, propName, propValue, re_StringPattern) has failed")
                            Exit Sub
                        End If
                    End If
                End If

                ' The checks run in this order: null first, then date, integer and string. A
                ' non-null propVal that is still Nothing, such as an unresolved float reference,
                ' adds no entry, so that column is simply not part of the insert.
                If isNull Then
                    data.Add(propName, DBNull.Value)
                ElseIf isDate Then
                    data.Add(propName, newDateVal)
                ElseIf isInt Then
                    data.Add(propName, intVal)
                ElseIf Not propVal Is Nothing Then
                    data.Add(propName, propVal)
                End If

            End If

        Next

        'insert the new item into database.
        Try
            ' Exactly one row is written. Exception text is matched against the "Violation of
            ' UNIQUE KEY constraint" and "Violation of PRIMARY KEY constraint" messages and mapped
            ' to code 130 with three different messages.
            conn.InsertOneRow(InnDatabase.GetTableName(msSqlTable), data)
        Catch ex As System.Exception
            Dim exp_regexp As New Regex(".*Violation of UNIQUE KEY constraint.*", RegexOptions.IgnoreCase)
            Dim m As Match

            exTxt = ex.Message

            m = exp_regexp.Match(exTxt)

            If (m.Success) Then
                Dim prop_unique As String = ""
                ' For a unique-key violation, the keyed properties of this type are listed with
                ' their labels (falling back to the name) and the submitted values, for example
                ' "Name (ABC), Revision (A)".
                strSQL = "select name, " & sqlNull() & "(label, name) visibleName from " & InnDatabase.GetTableName("PROPERTY") & " where source_id='" & Replace(it_id, "'", "''") & "' AND " & sqlNull() & "(is_keyed,'0')='1'"
                rs = conn.ExecuteSelect(strSQL)
                Do While Not rs.Eof
                    If prop_unique <> "" Then prop_unique &= ", "
                    prop_unique &= CStr(rs("visibleName")) & " (" & GetItemProperty(item, CStr(rs("name"))) & ")"
                    rs.MoveNext()
                Loop

                SetErrorMessage(outDom, 130, CCO.ErrorLookup.Lookup("AddItem_Implementation_propNotUnique", itemtype_name, prop_unique), exTxt)
            Else
                exp_regexp = New Regex(".*Violation of PRIMARY KEY constraint.*", RegexOptions.IgnoreCase)

                m = exp_regexp.Match(exTxt)

                If (m.Success) Then
                    SetErrorMessage(outDom, 130, CCO.ErrorLookup.Lookup("AddItem_Implementation_primaryKeyViolation", itemtype_name), exTxt)
                Else
                    SetErrorMessage(outDom, 130, CCO.ErrorLookup.Lookup("AddItem_Implementation_InternalErrorInAdd", itemtype_name), exTxt)
                End If
            End If

            ' Every insert failure ends the add. Nothing after the insert runs.
            Exit Sub
        End Try

        ' keyed_name was stored as the id. It is recalculated here from the inserted row when
        ' needed, and faults land in outDom.
        CCO.Utilities.UpdateKeyedNameIfNeed(itemType, item_id, outDom)

        If CCO.XML.HasFault(outDom, True) Then
            Exit Sub
        End If


        ' The After* hooks run after the row exists and before the nested Relationships loop. This
        ' lets AfterItemTypeAdd add Property items to the request's Relationships, and the loop
        ' below then inserts them.
        If itemtype_name = "ItemType" Then
            AfterItemTypeAdd(item, tempXml)

        ElseIf itemtype_name = "RelationshipType" Then
            AfterRelationshipTypeAdd(item_id, tempXml)

        ElseIf itemtype_name = "Property" Then
            ' Federated and foreign properties get no column, so the column-creating hook is
            ' skipped for them.
            If Not (GetItemProperty(item, "data_type") = "federated") And Not (GetItemProperty(item, "data_type") = "foreign") Then
                AfterPropertyAdd(item, tempXml)
            End If

        End If

        If HasFault(tempXml, False) Then

            errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_InternalErrorInAdd")
            SetErrorMessage(outDom, 25, errorString, GetFaultDetails(tempXml) & GetFaultString(tempXml))
            Exit Sub

        End If


        'Add needed relationship
        Dim relation As XmlElement

        ' Relationship types that declare min_occurs or max_occurs are registered with the
        ' transaction for a later cardinality check against this item.
        For Each relation In CCO.Cache.GetRelListFromCache(it_id, True)
            If has_occurs(relation) Then
                CCO.Transaction.TransactionAddRelToCheck(item_id, itemtype_name, relation.GetAttribute("name"))
            End If
        Next

        ' handle possible sub relationships

        ' implicit relationships
        temprels = item.SelectSingleNode("Relationships")
        ' Only nested relationships whose action is add, create or merge are handled. Other
        ' actions under Relationships are ignored by this method.
        If Not temprels Is Nothing Then

            ' handle items with actions 'add' specified. e.g. assigning a permission to a newly added identity
            For Each actionAdd In temprels.SelectNodes("./*[@action='add' or @action='create' or @action='merge']")

                Dim CheckForRelation As Boolean = False
                Dim actionValue As String = actionAdd.GetAttribute("action")

                ' For create or merge, the nested item is added only when no row with its id
                ' exists yet in its type's table. Plain add always proceeds.
                If actionValue = "create" Or actionValue = "merge" Then

                    Dim checkType As XmlElement = GetItemTypeFromCache(actionAdd.GetAttribute("type"), "name")

                    If checkType Is Nothing Then
                        SetErrorMessage(outDom, 26, CCO.ErrorLookup.Lookup("AddItem_Implementation_InternalErrorInAdd"), "Could not get the ItemType of type " & actionAdd.GetAttribute("type") & " from the Cache")
                        Exit Sub
                    End If

                    strSQL = "SELECT id FROM " &
                    InnDatabase.GetTableName(checkType.GetAttribute("instance_data")) &
                    "WHERE id='" & Replace(actionAdd.GetAttribute("id"), "'", "''") & "'"
                    rs = conn.ExecuteSelect(strSQL)

                    If rs.Eof Then
                        CheckForRelation = True
                    End If

                Else
                    CheckForRelation = True
                End If

                If CheckForRelation Then
                    ' source_id is always set to the new item's id, replacing any supplied value,
                    ' so the relationship points at the item just inserted.
                    Dim sourceNode As XmlNode = actionAdd.SelectSingleNode("source_id")
                    If sourceNode Is Nothing Then
                        sourceNode = tempXml.CreateElement("source_id")
                        sourceNode = actionAdd.AppendChild(actionAdd.OwnerDocument.ImportNode(sourceNode, True))
                    End If
                    sourceNode.InnerText = item_id

                    ' tempXml is reused as a one-item request holding a copy of the nested
                    ' relationship.
                    tempXml.LoadXml(actionAdd.OuterXml)
                    ' A nested item without its own doGetItem inherits doGetItem="0" from the
                    ' parent request.
                    If Not actionAdd.HasAttribute("doGetItem") And Not DoGetItem Then
                        tempXml.DocumentElement.SetAttribute("doGetItem", "0")
                    End If

                    ' The relationship is added with this item type's name as its parent type. A
                    ' fault from any nested add stops the loop and the method.
                    CCO.ItemMethods.AddRelationshipEx(tempXml, outDom, False, itemtype_name)
                    If HasFault(outDom, True) Then
                        Exit Sub
                    End If
                End If
            Next

        End If

        'create the foreign keys of the relationship table
        If itemtype_name = "RelationshipType" Then
            ' For a new RelationshipType, foreign keys are added on its relationship table.
            ' relationship_id may be a nested Item, looked up by name, or plain id text.
            Dim relationshipID As XmlNode = item.SelectSingleNode("relationship_id/Item")

            If IsNothing(relationshipID) Then
                Dim relationshipIDref As XmlNode = item.SelectSingleNode("relationship_id")
                If IsNothing(relationshipIDref) Then
                    SetErrorMessage(outDom, 27, CCO.ErrorLookup.Lookup("AddItem_Implementation_RelNotFound"), "relationship_id could not be found")
                    Exit Sub
                End If

                ' Single quotes are doubled in the id or name before the cache lookup.
                relTypeItemTypeId = Replace(relationshipIDref.InnerText, "'", "''")
                itemType = GetItemTypeFromCache(relTypeItemTypeId, "id")
            Else
                Dim nameNode As XmlNode = relationshipID.SelectSingleNode("name")
                If IsNothing(nameNode) Then
                    SetErrorMessage(outDom, 28, CCO.ErrorLookup.Lookup("AddItem_Implementation_ItemTypeNameNotFound"), "SelectSingleNode of name returned Nothing")
                    Exit Sub
                End If

                relTypeItemTypeName = Replace(nameNode.InnerText, "'", "''")
                itemType = GetItemTypeFromCache(relTypeItemTypeName, "name")
            End If

            If itemType Is Nothing Then
                SetErrorMessage(outDom, 29, CCO.ErrorLookup.Lookup("AddItem_Implementation_InternalErrorInAdd"), "Incorrect base ItemType: GetItemTypeFromCache returned Nothing")
                Exit Sub
            End If

            ' relTableName is the raw instance_data value. GetTableName is applied when the ALTER
            ' statement is built.
            relTableName = itemType.GetAttribute("instance_data")
            Dim parentType As String = GetItemProperty(item, "source_id")

            ' A source_id adds a key from source_id to the parent table's id. An empty
            ' instance_data on the parent type gives error 31.
            If parentType <> "" Then
                ' Add Parent column
                Dim sourceIDref As XmlNode = item.SelectSingleNode("source_id/Item")
                If IsNothing(sourceIDref) Then
                    itemType = GetItemTypeFromCache(GetItemProperty(item, "source_id"), "id")
                Else
                    itemType = GetItemTypeFromCache(GetItemProperty(sourceIDref, "name"), "name")
                End If

                If IsNothing(itemType) Then
                    SetErrorMessage(outDom, 30, CCO.ErrorLookup.Lookup("AddItem_Implementation_SourceItemTypeNotFound"), "Incorrect source ItemType")
                    Exit Sub
                End If

                parentTable = itemType.GetAttribute("instance_data")
                If parentTable = "" Then
                    'itemtype is unsaved error
                    SetErrorMessage(outDom, 31, CCO.ErrorLookup.Lookup("AddItem_Implementation_RelTypeSourceUnsaved"), "ItemType is unsaved because the instance_data property is empty.")
                    Exit Sub
                End If
                parentTable = InnDatabase.GetTableName(parentTable)

                ' A new constraint name is requested for each key, so the source and related keys
                ' never share a name.
                Dim fkName As String = conn.GetNewFKName()
                strSQL = " ALTER TABLE " & InnDatabase.GetTableName(relTableName) &
                " ADD CONSTRAINT " & fkName &
                " FOREIGN KEY (source_id) REFERENCES " & parentTable & " (id)"
                conn.ExecuteSQL(strSQL)
            End If

            ' The related key is added only for a non-empty related_id, resolved the same way as
            ' source_id.
            If Not IsNothing(GetItemProperty(item, "related_id")) And GetItemProperty(item, "related_id") <> "" Then
                ' Add Related column
                Dim relatedIDref As XmlNode = item.SelectSingleNode("related_id/Item")
                If IsNothing(relatedIDref) Then
                    itemType = GetItemTypeFromCache(GetItemProperty(item, "related_id"), "id")
                Else
                    itemType = GetItemTypeFromCache(GetItemProperty(relatedIDref, "name"), "name")
                End If

                If IsNothing(itemType) Then
                    SetErrorMessage(outDom, 32, CCO.ErrorLookup.Lookup("AddItem_Implementation_RelatedNotFound"), "Could not get the specified related type from the database")
                    Exit Sub
                End If

                relatedTable = itemType.GetAttribute("instance_data")
                If relatedTable = "" Then
                    'itemtype is unsaved error
                    SetErrorMessage(outDom, 33, CCO.ErrorLookup.Lookup("AddItem_Implementation_RelTypeRelatedUnsaved"), "Related ItemType is unsaved because the instance_data property is empty.")
                    Exit Sub
                End If
                relatedTable = InnDatabase.GetTableName(relatedTable)

                Dim fkName As String = conn.GetNewFKName()
                strSQL = " ALTER TABLE " & InnDatabase.GetTableName(relTableName) &
                " ADD CONSTRAINT " & fkName &
                " FOREIGN KEY (related_id) REFERENCES " & relatedTable & " (id)"
                conn.ExecuteSQL(strSQL)
            End If

        End If


        'apply the server events
        If FireOnAfterAdd Then     'onAfterAdd server event is applied unless it is explicitly skipped
            ' onAfterAdd runs only when events exist. The new item is fetched into outDom,
            ' related_id and has_related_id are restored on it for the handlers, and the event
            ' then runs against outDom with tempXml receiving its result.
            Dim afterAddEvents As Collections.IList = CCO.Cache.GetEventFromCache(it_id, "onAfterAdd")
            If afterAddEvents.Count > 0 Then
                tempXml.LoadXml("<Item type='" & itemtype_name & "' serverEvents='" & CStr(IIf(DoEvents, "1", "0")) & "'>" &
                "<id>" & item_id & "</id>" &
                "</Item>")
                CCO.GetItem.ProcessGetItem(tempXml, outDom)

                If HasFault(outDom, False) Then
                    errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_itemWithTypeNotFound")
                    SetErrorMessage(outDom, 34, errorString, GetFaultDetails(outDom) & GetFaultString(outDom))
                    Exit Sub
                End If

                ' From here on item refers to the fetched item in outDom, not the request element.
                item = CType(outDom.SelectSingleNode("//Item"), XmlElement)

                If sourceTypeIsRelationship And relatedId <> "" Then
                    SetItemProperty(item, "related_id", relatedId)
                End If

                If HasRelatedId = "1" Then
                    'This attribute should be set to current item in order to update related_id during fire action
                    item.SetAttribute("has_related_id", "1")
                End If

                ' On event failure, outDom's root is replaced with the event's result before
                ' returning.
                If Not ExecuteServerEvent(outDom, tempXml, it_id, "onAfterAdd", False) Then
                    outDom.ReplaceChild(outDom.ImportNode(tempXml.DocumentElement, True), outDom.DocumentElement)
                    Exit Sub
                End If

                'related_id property has to be removed
                If sourceTypeIsRelationship Then
                    RemoveItemProperty(item, "related_id")
                End If
            End If
        End If

        'Initialize the workflow if neccessary
        defaultWorkflowID = CCO.Cache.GetDefaultWorkflowFromCache(it_id)

        ' An empty default workflow id means the type has no workflow and the block is skipped.
        If defaultWorkflowID <> "" Then
            initWF = CreateXMLDocument()
            ' tempXml is reused as the InstantiateWorkflow request, holding the workflow map id
            ' and a reference to the new item.
            tempXml.LoadXml("<initWF><WorkflowMap>" & defaultWorkflowID & "</WorkflowMap><Item type='" & itemtype_name & "' id='" & item_id & "' /></initWF>")
            CCO.Workflow.InstantiateWorkflow(tempXml, initWF)

            If HasFault(initWF, True) Then
                ' outDom is passed ByRef, so on a fault the caller receives the workflow DOM
                ' itself.
                outDom = initWF
                Exit Sub
            End If

            wfItem = CType(initWF.SelectSingleNode("//Item"), XmlElement)

            If wfItem Is Nothing Then
                'Error: wfItem must not be nothing
                SetErrorMessage(outDom, 36, CCO.ErrorLookup.Lookup("AddItem_Implementation_InstantiateWorkflowFailed"), "SelectSingleNode of item from Workflow DOM returned Nothing")
                Exit Sub
            End If

            'start the workflow if necessary
            wfIsDefault = wfItem.GetAttribute("wf_is_default")

            wfID = wfItem.GetAttribute("id")

            newItem = CreateXMLDocument()
            newItem.LoadXml("<Item type='" & itemtype_name & "' id='" & item_id & "'" &
                            "  serverEvents='" & CStr(IIf(DoEvents, "1", "0")) & "'/>")
            ' The item is fetched again so the Workflow relationship can be attached to a full
            ' item.
            CCO.GetItem.ProcessGetItem(newItem, outDom)

            If HasFault(outDom, False) Then
                Exit Sub
            End If

            newItem = Nothing

            item = CType(outDom.SelectSingleNode("//Item"), XmlElement)


            'This call adds Item and Workflow to outDom.
            CreateNewRelationship("Workflow", item, wfID, outDom)

            If HasFault(outDom, True) Then
                Exit Sub
            End If

            'Set source_type property of the relationship
            Dim relationship As XmlElement = CType(item.SelectSingleNode("Relationships/Item[@type='Workflow']"), XmlElement)

            ' The relationship's source_type is set to this item type's id. The step is skipped
            ' silently if no Workflow relationship was created.
            If Not relationship Is Nothing Then
                SetItemProperty(relationship, "source_type", it_id)
            End If

            ' The item with its new Workflow relationship is saved through ApplyItem, and its
            ' result goes into outDom.
            tempXml.ReplaceChild(tempXml.ImportNode(item, True), tempXml.DocumentElement)
            Me.ApplyItem(tempXml, outDom)

            If HasFault(outDom, True) Then
                Exit Sub
            End If

            ' The workflow process is started only when the instantiated workflow is marked
            ' wf_is_default "1".
            If wfIsDefault = "1" Then
                'Workflow becomes default workflow for current type, and applied
                initWF.LoadXml("<Item type='Workflow Process' id='" & wfID & "' />")
                CCO.Workflow.startWorkflow(initWF, outDom)
            End If

            If HasFault(outDom, True) Then
                Exit Sub
            End If

            initWF = Nothing
        End If                 'DefaultWorkflowId

        'Set Default Lifecycle for the item if possible
        If HasDefaultLifecycle Then
            ' The lifecycle request asks for no audit entry. The add's own audit entry is written
            ' at the end instead.
            tempXml.LoadXml("<Item type='" & itemtype_name & "' id='" & item_id & "'" &
                " addAuditLogEntry='no' " &
                " serverEvents='" & CStr(IIf(DoEvents, "1", "0")) & "'/>")

            stateChange = New Collections.Hashtable
            CCO.LifeCycle.SetDefaultLifecycle_internal(tempXml, outDom, True)

            If HasFault(outDom, False) Then
                ' Lifecycle faults are rewrapped as code 37 with the original detail and fault
                ' text.
                SetErrorMessage(outDom, 37, GetFaultDetails(outDom), GetFaultString(outDom))
                Exit Sub
            End If
        End If

        ' The response is either a full GetItem result or, with doGetItem="0", a bare Item element
        ' holding only type and id inside the envelope returned by MakeBorders.
        If DoGetItem Then
            tempXml.LoadXml("<Item type='" & itemtype_name & "' id='" & item_id & "'" &
                "  serverEvents='" & CStr(IIf(DoEvents, "1", "0")) & "'/>")
            CCO.GetItem.ProcessGetItem(tempXml, outDom)

            If HasFault(outDom, False) Then
                SetErrorMessage(outDom, 38, GetFaultDetails(outDom), GetFaultString(outDom))
                Exit Sub
            End If
        Else
            borders = MakeBorders(outDom)
            attrib = outDom.CreateElement("Item")
            attrib.SetAttribute("type", itemtype_name)
            attrib.SetAttribute("id", item_id)
            borders.AppendChild(attrib)
            attrib = Nothing
            borders = Nothing
        End If

        ' Locks are recorded only for types with unlock_on_logout "1", and only when the stored
        ' row is locked by the run-as user.
        LockItPlease = unlockOnLogout
        If LockItPlease Then
            strSQL = " SELECT locked_by_id " _
                & " FROM " & msSqlTable _
                & " WHERE id='" & item_id & "'"

            rs = conn.ExecuteSelect(strSQL)

            If rs.Eof Then
                SetErrorMessage(outDom, 39, CCO.ErrorLookup.Lookup("AddItem_Implementation_GetFailed", itemtype_name), "Failed to find just added " & itemtype_name)
                Exit Sub
            End If

            ' Any other locked_by_id value makes the comparison False, and no LockedItems row is
            ' added.
            has_ct_permissions = CCO.Variables.GetRunAsUserID() = CStr(rs("locked_by_id", Nothing))
            rs.Close()
            rs = Nothing

            If has_ct_permissions Then
                dom = CreateXMLDocument()
                tempXml.LoadXml("<Item type='LockedItems' action='add'>" &
                                                "<source_id>" & item_id & "</source_id>" &
                                                "<source_type>" & it_id & "</source_type>" &
                                                "<related_id>" & GetUserID() & "</related_id>" &
                                                "</Item>")
                ' This is a recursive add with this type name as the parent type. Its response
                ' goes to a separate dom, so outDom keeps the main result.
                AddItemEx(tempXml, dom, itemtype_name)

                If HasFault(dom, False) Then
                    SetErrorMessage(outDom, 40, CCO.ErrorLookup.Lookup("AddItem_Implementation_lockItemFailed"),
                    "LockedItem add failed (" & GetFaultDetails(dom) & ")" & GetFaultString(dom))
                    Exit Sub
                End If

                dom = Nothing

            End If

        End If

        tempXml = Nothing

        'Add Modification information to audit log
        data = New Collections.Hashtable()
        ' The audit entry records only the new id.
        data.Add("id", item_id)

        ' After an Allowed Permission is added, the cached owning ItemType is dropped so its
        ' permission list is reread.
        If itemtype_name = "Allowed Permission" Then
            CCO.Cache.ClearCachedItem("ItemType", sourceID)
        End If

        CCO.ApplyItem.AddAuditLogEntry(itemtype_name, "add", data)

    End Sub

    ''' <summary>
    ''' True only for exactly 32 characters from 0-9 and A-F, because the pattern is anchored at
    ''' both ends.
    ''' </summary>
    Private Function IsIdValid(ByVal ItemId As String) As Boolean
        Return ValidIdRe.IsMatch(ItemId)
    End Function

    ''' <summary>
    ''' Tests only whether the attribute exists, not its value, so min_occurs="0" still counts.
    ''' </summary>
    Private Function has_occurs(ByVal reltype As XmlElement) As Boolean
        If reltype.HasAttribute("min_occurs") Then
            Return True
        End If
        If reltype.HasAttribute("max_occurs") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Safe to call repeatedly for the same id: a second call leaves the table unchanged.
    ''' </summary>
    Private Sub RegisterNewIsRelationshipItemType(ByVal ItemTypeID As String)
        If Not NewIsRelationshipItemTypes.Contains(ItemTypeID) Then
            NewIsRelationshipItemTypes.Add(ItemTypeID, True)
        End If
    End Sub

    'before add ItemType
    Private Sub BeforeItemTypeAdd(ByVal ItemType As XmlElement, ByVal errorDom As XmlDocument)
        ' Relationship types get use_src_access "1" and dependent types "0". is_dependent is
        ' checked second, so a type that is both ends up with "0".
        If CCO.XML.GetItemProperty(ItemType, "is_relationship") = "1" Then
            CCO.XML.SetItemProperty(ItemType, "use_src_access", "1")
        End If
        If CCO.XML.GetItemProperty(ItemType, "is_dependent") = "1" Then
            CCO.XML.SetItemProperty(ItemType, "use_src_access", "0")
        End If
    End Sub

    ''' <summary>
    ''' Before a RelationshipType is added, either validates the nested ItemType in relationship_id
    ''' or builds a new one, and registers that ItemType's id in NewIsRelationshipItemTypes.
    ''' AfterItemTypeAdd checks that table so it does not add a second RelationshipType for an
    ''' ItemType already created this way.
    ''' </summary>
    Private Sub BeforeRelationshipTypeAdd(ByRef RelationshipType As XmlElement, ByRef errorDom As XmlDocument)
        Dim errorMessage As String = ""
        Dim itemTypeID As String
        ' errorDom is reset so the HasFault check after the Before* hooks sees only this call's
        ' faults.
        errorDom.LoadXml("<empty />")
        Dim relationshipIDElement As XmlElement = CType(RelationshipType.SelectSingleNode("relationship_id/Item"), XmlElement)
        If Not IsNothing(relationshipIDElement) Then
            Dim itemTypeIDref As String = relationshipIDElement.GetAttribute("type")
            Dim relationshipIDAction As String = relationshipIDElement.GetAttribute("action")
            ' A nested relationship_id item must be an ItemType with an add-like action, as
            ' matched by sysAddLikeActions. Anything else gives the corrupted-type error.
            Dim isAddAction As Boolean = (itemTypeIDref = "ItemType" And Constants.sysAddLikeActions.IsMatch(relationshipIDAction))

            If Not isAddAction Then
                errorMessage = CCO.ErrorLookup.Lookup("BeforeRelationshipTypeAdd_RelTypeCorrupted")
                SetErrorMessage(errorDom, 1, errorMessage, "ItemType inside relationship_id tag is corrupted")
                Exit Sub
            End If
            itemTypeID = relationshipIDElement.GetAttribute("id")
            ' An id is assigned here when missing, so the ItemType can be registered before it is
            ' actually added.
            If itemTypeID = "" Then
                'New ID is generated
                itemTypeID = CCO.Utilities.NewID()
                relationshipIDElement.SetAttribute("id", itemTypeID)
            End If
            'If it's new type (have id) then register it in NewIsRelationshipItemTypes
            RegisterNewIsRelationshipItemType(itemTypeID)
        Else
            'Related entity is not provided, so we need to simulate relationship auto creating by adding this relationship item
            'But here we cannot use CreateNewRelationship, since it triggers the Apply Item. In this case, the relatedEntity will
            'be added, but no (or several the same) Relationship Items created

            If GetItemProperty(RelationshipType, "relationship_id") = "" Then
                If IsNothing(relationshipIDElement) Then
                    ' CreateNewItem writes a new ItemType item into errorDom, and GetResponseItem
                    ' takes it from there. relationship_id is then emptied and the new element is
                    ' imported under it as a nested Item.
                    CCO.XML.CreateNewItem("ItemType", errorDom)

                    If HasFault(errorDom, False) Then
                        SetErrorMessage(errorDom, 2, GetFaultDetails(errorDom), GetFaultString(errorDom))
                        Exit Sub
                    End If

                    relationshipIDElement = GetResponseItem(errorDom)

                    itemTypeID = relationshipIDElement.GetAttribute("id")

                    'register new Rel Type in hash
                    RegisterNewIsRelationshipItemType(itemTypeID)

                    'Restore relationship_id in relationshipType item
                    SetItemProperty(RelationshipType, "relationship_id", "")

                    Dim relIDSource As XmlNode = RelationshipType.SelectSingleNode("relationship_id")

                    relationshipIDElement = CType(relIDSource.AppendChild(relIDSource.OwnerDocument.ImportNode(relationshipIDElement, True)), XmlElement)
                End If

                ' The new ItemType takes the RelationshipType's name and is marked as a
                ' relationship that uses source access.
                SetItemProperty(relationshipIDElement, "name", GetItemProperty(RelationshipType, "name"))
                SetItemProperty(relationshipIDElement, "is_relationship", "1")
                SetItemProperty(relationshipIDElement, "use_src_access", "1")
            End If

        End If

        'delete item type from cache with id = SourceId
        Dim itemTypeSrcID As String

        ' The cached source ItemType is dropped so its relationship list is reread after this add.
        itemTypeSrcID = GetItemProperty(RelationshipType, "source_id")

        Call CCO.Cache.ClearCachedItem("ItemType", itemTypeSrcID)

    End Sub

    ''' <summary>
    ''' Property names are lower-cased before validation and written back in lower case. For
    ''' example, "Part_Number" is checked and stored as "part_number".
    ''' </summary>
    Private Sub BeforePropertyAdd(ByRef PropertyType As XmlElement, ByRef errorDom As XmlDocument)
        errorDom.LoadXml("<empty />")
        Dim propName As String
        Dim errorString As String
        propName = GetItemProperty(PropertyType, "name")

        propName = LCase(propName)

        If Not CCO.Utilities.IsPropertyNameValid(propName) Then
            errorString = CCO.ErrorLookup.Lookup("BeforePropertyAdd_PropNameInvalid", propName)
            SetErrorMessage(errorDom, 1, errorString, "Utilities.IsPropertyNameValid returned false")
            Exit Sub
        End If
        SetItemProperty(PropertyType, "name", propName)
    End Sub

    ''' <summary>
    ''' A default Allowed Permission is registered with the transaction for a later check against
    ''' its owning ItemType.
    ''' </summary>
    Private Sub BeforeAllowedPermissionAdd(ByRef AllowedPermission As XmlElement, ByRef errorDom As XmlDocument)
        errorDom.LoadXml("<empty />")

        Dim isDefaultAP As String = GetItemProperty(AllowedPermission, "is_default")
        Dim sourceId As String = GetItemProperty(AllowedPermission, "source_id")

        'Register property in Transaction object
        If Not IsNothing(isDefaultAP) Then
            If isDefaultAP = "1" Then
                CCO.Transaction.TransactionAddPermissionToCheck(sourceId, isDefaultAP)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Completes a newly inserted ItemType. Standard system properties are merged into its
    ''' Relationships, along with extra sets for relationship and versionable types. The table name
    ''' is stored in instance_data, the table is created unless the type is polymorphic, and
    ''' relationship item types get a same-named RelationshipType once. The merged Property items
    ''' are added by the Relationships loop in AddItem_Implementation, which runs after this method.
    ''' </summary>
    Private Sub AfterItemTypeAdd(ByVal ItemType As XmlElement, ByVal errorDom As XmlDocument)
        Dim itemTypeID As String
        Dim itemTypeName As String
        Dim userType As String
        Dim identityType As String
        Dim lifecycleStateType As String
        Dim historyContainerType As String
        Dim permissionType As String
        Dim insertString As String
        Dim outString As String
        Dim instanceData As String
        Dim MyXmlDoc As XmlDocument
        Dim addItemXml As String
        Dim errStr As String
        Dim behResID As String
        Dim txtimplementation_type As String
        Dim conn As InnovatorDatabase
        Dim itemTypeRels As XmlNode
        Dim do_polymorphic As Boolean
        ' errorDom is cleared so that later HasFault checks see only faults from this method.
        errorDom.RemoveAll()

        itemTypeID = ItemType.GetAttribute("id")
        itemTypeName = GetItemProperty(ItemType, "name")

        If itemTypeName = "" Then
            outString = CCO.ErrorLookup.Lookup("AddItem_Implementation_ItemTypeNameNotFound")
            CCO.XML.SetErrorMessage(errorDom, 1, outString, "GetItemProperty of name returned Nothing")
            Exit Sub
        End If

        itemTypeRels = ItemType.SelectSingleNode("Relationships")
        If IsNothing(itemTypeRels) Then
            itemTypeRels = ItemType.AppendChild(ItemType.OwnerDocument.CreateElement("Relationships"))
        End If

        'throw in standard properties
        userType = GetItemTypeFromCache("User", "name").GetAttribute("id")
        ' These system types' ids become the data_source of the standard item properties. The code
        ' assumes each type exists in the cache.
        identityType = GetItemTypeFromCache("Identity", "name").GetAttribute("id")
        lifecycleStateType = GetItemTypeFromCache("Life Cycle State", "name").GetAttribute("id")
        historyContainerType = GetItemTypeFromCache("History Container", "name").GetAttribute("id")
        permissionType = GetItemTypeFromCache("Permission", "name").GetAttribute("id")
        txtimplementation_type = CCO.XML.GetItemProperty(ItemType, "implementation_type")

        ' A missing or empty implementation_type is treated as "table".
        If txtimplementation_type Is Nothing OrElse txtimplementation_type = "" Then
            txtimplementation_type = "table"
        End If



        Dim polymorph_prop As String = ""
        ' A polymorphic type gets an extra read-only itemtype list property whose data source is a
        ' new List named after the type.
        If txtimplementation_type = "polymorphic" Then
            polymorph_prop = "<Item type='Property' action='add' doGetItem='0'>" &
            "<is_required>0</is_required>" &
            "<is_indexed>0</is_indexed>" &
            "<is_keyed>0</is_keyed>" &
            "<is_hidden>0</is_hidden>" &
            "<is_hidden2>0</is_hidden2>" &
            "<name>itemtype</name>" &
            "<label>ItemType</label>" &
            "<data_type>list</data_type>" &
            "<readonly>1</readonly>" &
            "<data_source><Item type='List' action='add'>" &
            "<name>" & itemTypeName & "</name>" &
            "</Item></data_source></Item>"
        End If

        ' In the standard set, id and config_id point at the new type itself, and created_by_id,
        ' modified_by_id and locked_by_id point at User.
        insertString = "<?xml version='1.0'?><augment>" & polymorph_prop &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>classification</name>" &
        "<label>Classification</label>" &
        "<data_type>string</data_type>" &
        "<stored_length>512</stored_length>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>keyed_name</name>" &
        "<data_type>string</data_type>" &
        "<stored_length>128</stored_length>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>1</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>id</name>" &
        "<data_type>item</data_type>" &
        "<data_source>" & itemTypeID & "</data_source>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>1</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>created_on</name>" &
        "<data_type>date</data_type>" &
        "<pattern>MM/dd/yyyy hh:mm:ss a</pattern>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>1</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>created_by_id</name>" &
        "<data_type>item</data_type>" &
        "<data_source>" & userType & "</data_source>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>owned_by_id</name>" &
        "<data_type>item</data_type>" &
        "<data_source>" & identityType & "</data_source>" &
        "<readonly>0</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>managed_by_id</name>" &
        "<data_type>item</data_type>" &
        "<data_source>" & identityType & "</data_source>" &
        "<readonly>0</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>modified_on</name>" &
        "<data_type>date</data_type>" &
        "<pattern>MM/dd/yyyy hh:mm:ss a</pattern>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>modified_by_id</name>" &
        "<data_type>item</data_type>" &
        "<data_source>" & userType & "</data_source>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>current_state</name>" &
        "<data_type>item</data_type>" &
        "<data_source>" & lifecycleStateType & "</data_source>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>state</name>" &
        "<data_type>string</data_type>" &
        "<stored_length>32</stored_length>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>locked_by_id</name>" &
        "<data_type>item</data_type>" &
        "<data_source>" & userType & "</data_source>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>is_current</name>" &
        "<data_type>boolean</data_type>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>major_rev</name>" &
        "<data_type>string</data_type>" &
        "<stored_length>8</stored_length>" &
        "<readonly>0</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>minor_rev</name>" &
        "<data_type>string</data_type>" &
        "<stored_length>8</stored_length>" &
        "<readonly>0</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>is_released</name>" &
        "<label>Released</label>" &
        "<data_type>boolean</data_type>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>not_lockable</name>" &
        "<label>Not Lockable</label>" &
        "<data_type>boolean</data_type>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>css</name>" &
        "<data_type>text</data_type>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>1</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>generation</name>" &
        "<data_type>integer</data_type>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>new_version</name>" &
        "<data_type>boolean</data_type>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>1</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>config_id</name>" &
        "<data_type>item</data_type>" &
        "<data_source>" & itemTypeID & "</data_source>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>0</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>history_id</name>" &
        "<label>History_id</label>" &
        "<data_type>item</data_type>" &
        "<data_source>" & historyContainerType & "</data_source>" &
        "</Item>" &
        "<Item type='Property' action='add' doGetItem='0'>" &
        "<is_required>1</is_required>" &
        "<is_indexed>0</is_indexed>" &
        "<is_keyed>0</is_keyed>" &
        "<is_hidden>1</is_hidden>" &
        "<is_hidden2>1</is_hidden2>" &
        "<name>permission_id</name>" &
        "<data_type>item</data_type>" &
        "<data_source>" & permissionType & "</data_source>" &
        "<readonly>1</readonly>" &
        "</Item>" &
        "</augment>"

        MyXmlDoc = CreateXMLDocument()
        MyXmlDoc.LoadXml(insertString)

        ' With replace_old True, these standard definitions replace any same-named Property the
        ' client supplied.
        merge_properties(itemTypeRels, MyXmlDoc.SelectNodes("/augment/Item"), True)

        ' Relationship item types also get source_id, related_id, behavior and sort_order.
        ' source_id has no data_source here, and AfterRelationshipTypeAdd fills it in later.
        If GetItemProperty(ItemType, "is_relationship") = "1" Then
            'add props for relationship type
            'item behavior
            behResID = CCO.Cache.GetListFromCache("Item Behavior", "name").GetAttribute("id")

            ' behResID, the id of the Item Behavior list, is the data_source of behavior.
            insertString = "<?xml version='1.0'?><augment>" &
            "<Item type='Property' action='add' doGetItem='0'>" &
            "<is_required>0</is_required>" &
            "<is_indexed>1</is_indexed>" &
            "<is_keyed>0</is_keyed>" &
            "<is_hidden>1</is_hidden>" &
            "<is_hidden2>1</is_hidden2>" &
            "<name>source_id</name>" &
            "<data_type>item</data_type>" &
            "<readonly>0</readonly>" &
            "</Item>" &
            "<Item type='Property' action='add' doGetItem='0'>" &
            "<is_required>0</is_required>" &
            "<is_indexed>1</is_indexed>" &
            "<is_keyed>0</is_keyed>" &
            "<is_hidden2>1</is_hidden2>" &
            "<name>related_id</name>" &
            "<data_type>item</data_type>" &
            "<readonly>0</readonly>" &
            "</Item>" &
            "<Item type='Property' action='add' doGetItem='0'>" &
            "<is_required>0</is_required>" &
            "<is_indexed>0</is_indexed>" &
            "<is_keyed>0</is_keyed>" &
            "<is_hidden>1</is_hidden>" &
            "<is_hidden2>1</is_hidden2>" &
            "<name>behavior</name>" &
            "<data_type>list</data_type>" &
            "<data_source>" & behResID & "</data_source>" &
            "<readonly>0</readonly>" &
            "</Item>" &
            "<Item type='Property' action='add' doGetItem='0'>" &
            "<is_required>0</is_required>" &
            "<is_indexed>0</is_indexed>" &
            "<is_keyed>0</is_keyed>" &
            "<is_hidden>1</is_hidden>" &
            "<is_hidden2>1</is_hidden2>" &
            "<name>sort_order</name>" &
            "<data_type>integer</data_type>" &
            "<readonly>0</readonly>" &
            "</Item>" &
            "</augment>"
            MyXmlDoc.LoadXml(insertString)

            merge_properties(itemTypeRels, MyXmlDoc.SelectNodes("/augment/Item"), True)

        End If

        ' Versionable types also get the release, effective and superseded date properties.
        If GetItemProperty(ItemType, "is_versionable") = "1" Then
            'add properties for versioned item types
            insertString = "<?xml version='1.0'?><augment>" &
            "<Item type='Property' action='add' doGetItem='0'>" &
            "<is_required>0</is_required>" &
            "<is_indexed>0</is_indexed>" &
            "<is_keyed>0</is_keyed>" &
            "<is_hidden>1</is_hidden>" &
            "<is_hidden2>1</is_hidden2>" &
            "<name>release_date</name>" &
            "<label>Release Date</label>" &
            "<data_type>date</data_type>" &
            "<pattern>MM/dd/yyyy hh:mm:ss a</pattern>" &
            "<readonly>1</readonly>" &
            "</Item>" &
            "<Item type='Property' action='add' doGetItem='0'>" &
            "<is_required>0</is_required>" &
            "<is_indexed>0</is_indexed>" &
            "<is_keyed>0</is_keyed>" &
            "<is_hidden>1</is_hidden>" &
            "<is_hidden2>1</is_hidden2>" &
            "<name>effective_date</name>" &
            "<label>Effective Date</label>" &
            "<data_type>date</data_type>" &
            "<pattern>MM/dd/yyyy hh:mm:ss a</pattern>" &
            "<readonly>0</readonly>" &
            "</Item>" &
            "<Item type='Property' action='add' doGetItem='0'>" &
            "<is_required>0</is_required>" &
            "<is_indexed>0</is_indexed>" &
            "<is_keyed>0</is_keyed>" &
            "<is_hidden>1</is_hidden>" &
            "<is_hidden2>1</is_hidden2>" &
            "<name>superseded_date</name>" &
            "<label>Superseded Date</label>" &
            "<data_type>date</data_type>" &
            "<pattern>MM/dd/yyyy hh:mm:ss a</pattern>" &
            "<readonly>0</readonly>" &
            "</Item>" &
            "</augment>"

            MyXmlDoc.LoadXml(insertString)

            merge_properties(itemTypeRels, MyXmlDoc.SelectNodes("/augment/Item"), True)

        End If

        ' The table name comes from the type name. It is written to ITEMTYPE and the table is
        ' created before the Property items are added, so those adds have a table to add columns
        ' to.
        instanceData = CCO.DB.GenerateTableName(GetItemProperty(ItemType, "name"))

        conn = InnDatabase

        conn.ExecuteSQL("update ITEMTYPE set instance_data='" & instanceData & "' where id='" & itemTypeID & "'")

        ' Polymorphic types get no table of their own.
        If txtimplementation_type <> "polymorphic" Then
            conn.CreateTable(instanceData)
        End If
        ' do_polymorphic is True exactly when the type has is_relationship "1".
        If GetItemProperty(ItemType, "is_relationship") = "1" Then
            do_polymorphic = True
        Else
            do_polymorphic = False
        End If

        'create new relationship type with same name, yet with a new id
        '(this relationship type and corresponding relationship table is used to express a
        'a hierarchical relationship between the item type and itself)
        'only do this once, for the first click of the 'Save' button on the ItemType page.

        If (do_polymorphic And Not NewIsRelationshipItemTypes.Contains(itemTypeID)) Then
            ' The id is registered before the nested add, so this ItemType never gets a second
            ' RelationshipType within the same instance.
            RegisterNewIsRelationshipItemType(itemTypeID)

            MyXmlDoc = CreateXMLDocument()
            addItemXml = "<Item type='RelationshipType' action='add' doGetItem='0'>" &
            "<name>" & itemTypeName & "</name>" &
            "<relationship_id>" & itemTypeID & "</relationship_id>" &
            "</Item>"

            MyXmlDoc.LoadXml(addItemXml)

            ' The nested RelationshipType carries relationship_id as plain id text, so
            ' BeforeRelationshipTypeAdd creates no further ItemType. Its faults go into errorDom,
            ' which the caller turns into error 25.
            Main(MyXmlDoc, errorDom)

            If HasFault(errorDom, False) Then
                errStr = CCO.ErrorLookup.Lookup("AfterItemTypeAdd_RelTypeAddFailed", GetFaultDetails(errorDom))
                SetErrorMessage(errorDom, 2, errStr, GetFaultString(errorDom))
                Exit Sub
            End If

        End If

    End Sub

    'merge new props into the def list
    'parameters:
    '   itemRels - node that contains items rows.
    Private Sub merge_properties(ByVal itemRels As XmlNode, ByVal newprops As XmlNodeList, ByVal replace_old As Boolean)
        ' Matches Property items under itemRels by their name element. A new name is appended, and
        ' an existing one is replaced only when replace_old is True. For example, a
        ' client-supplied "state" property is replaced by the standard definition.
        Dim newprop As XmlElement
        Dim oldprop As XmlNode
        Dim query As String
        For Each newprop In newprops
            query = "Item[@type='Property'][name='" & GetItemProperty(newprop, "name") & "']"
            oldprop = itemRels.SelectSingleNode(query)
            If oldprop Is Nothing Then
                itemRels.AppendChild(itemRels.OwnerDocument.ImportNode(newprop, True))
            Else
                If replace_old Then
                    itemRels.ReplaceChild(itemRels.OwnerDocument.ImportNode(newprop, True), oldprop)
                End If
            End If
        Next newprop
    End Sub

    ''' <summary>
    ''' Sets the data_source of the source_id Property on the relationship ItemType to the
    ''' RelationshipType's source type, in one UPDATE with nested subselects, then clears the cached
    ''' relationship types.
    ''' </summary>
    Private Sub AfterRelationshipTypeAdd(ByRef relationshipTypeID As String, ByRef errorDom As XmlDocument)
        Dim strSQL As String
        Dim itemTypeTableName As String
        Dim relationshipTypeTableName As String
        Dim propertyTypeTableName As String
        Dim conn As InnovatorDatabase
        Dim relationshipIDFromRelationshipType As String

        errorDom.LoadXml("<empty />")


        conn = InnDatabase
        itemTypeTableName = InnDatabase.GetTableName("ITEMTYPE")
        relationshipTypeTableName = InnDatabase.GetTableName("RELATIONSHIPTYPE")
        propertyTypeTableName = InnDatabase.GetTableName("PROPERTY")

        'find the related rel type
        strSQL = " SELECT relationship_id " &
        " FROM " & relationshipTypeTableName &
        " WHERE id='" & relationshipTypeID & "'"

        ' The SELECT text is not run on its own. It is embedded as a subquery that finds the
        ' relationship ItemType's id.
        relationshipIDFromRelationshipType = strSQL

        'compare the related rel type with the rel types that are in the property type table
        strSQL = " UPDATE " & propertyTypeTableName &
        " SET data_source=(SELECT source_id " &
        "                  FROM " & relationshipTypeTableName &
        "                  WHERE id='" & relationshipTypeID & "')" &
        "  WHERE name='source_id' AND source_id=(" & relationshipIDFromRelationshipType & ")"

        conn.ExecuteSQL(strSQL)

        ' The cached relationship types are cleared after the update so the changed data_source is
        ' reread.
        CCO.Cache.ClearRelTypes(relationshipTypeID)
    End Sub

    ''' <summary>
    ''' Adds the database column for a new Property to its owning type's table, then resets its
    ''' constraints, sets a default, and adds an index and a unique-key entry when requested.
    ''' </summary>
    Private Sub AfterPropertyAdd(ByRef aProperty As XmlElement, ByRef errorDom As XmlDocument)
        Dim data_type, data_source As String
        Dim idf_instance_data As String
        Dim column_defn As String
        Dim default_value, length, prop_is_required, prop_is_keyed, prop_is_indexed, prec, scale As String
        Dim prop_name As String
        Dim prop_id As String
        Dim allow_nulls As Boolean
        Dim item_type As XmlElement

        'add column to the sql table - type 'property' ------------------------------
        prop_name = GetItemProperty(aProperty, "name")

        If Constants.AutoGeneratedColumns.IsMatch(prop_name) Then
            Exit Sub
        End If

        prop_id = aProperty.GetAttribute("id")
        data_type = GetItemProperty(aProperty, "data_type")
        length = GetItemProperty(aProperty, "stored_length")
        prec = GetItemProperty(aProperty, "prec")
        scale = GetItemProperty(aProperty, "scale")
        default_value = GetItemProperty(aProperty, "default_value")
        prop_is_required = GetItemProperty(aProperty, "is_required")
        prop_is_keyed = GetItemProperty(aProperty, "is_keyed")
        prop_is_indexed = GetItemProperty(aProperty, "is_indexed")
        ' data_source here holds the Property's source_id, which is the owning ItemType's id, not
        ' the property's own data_source.
        data_source = GetItemProperty(aProperty, "source_id")

        ' An absent is_indexed is treated as "0", so no index is created.
        If IsNothing(prop_is_indexed) Then
            prop_is_indexed = "0"
        End If

        ' Columns allow nulls unless is_required is exactly "1", so an empty or absent value gives
        ' a nullable column.
        allow_nulls = (prop_is_required <> "1")
        item_type = GetItemTypeFromCache(data_source, "id")

        idf_instance_data = item_type.GetAttribute("instance_data")

        ' The column definition is built in "add" mode from the type, length, precision, scale and
        ' default.
        column_defn = CCO.DB.GetColumnDefinition(idf_instance_data, prop_name, data_type, length, prec, scale, default_value, allow_nulls, "add")

        ' create column in database...
        InnDatabase.AddColumn(idf_instance_data, prop_name, column_defn)

        ' Existing constraints on the column are dropped first, then a default is added back only
        ' for a non-empty default_value. The value has its quotes doubled before casting, so
        ' O'Neil becomes 'O''Neil'.
        InnDatabase.DropColumnConstraints(idf_instance_data, prop_name)
        If (Not IsNothing(default_value)) And default_value <> "" Then
            Dim defaultClause As String
            defaultClause = "'" & Replace(default_value, "'", "''") & "'"
            defaultClause = CCO.DB.sqlCastEx(defaultClause, data_type, length, prec, scale)
            InnDatabase.AddColumnConstraints(idf_instance_data, prop_name, defaultClause)
        End If
        If prop_is_indexed = "1" Then
            InnDatabase.AddIndex(idf_instance_data, prop_name)
        End If

        ' A keyed property joins the type's unique constraint. That constraint is what raises the
        ' UNIQUE KEY violation reported with error 130 during later inserts.
        If prop_is_keyed = "1" Then
            CCO.DB.AddToUniqueConstraint(InnDatabase, data_source, idf_instance_data, prop_id, prop_name)
        End If

    End Sub

End Class
