' Updates stored items from an XML request, one database row per item id. The public UpdateItem
' supplies default instructions. The Friend UpdateItem resolves the item type and the list of ids,
' then calls UpdateItem_Implementation once per id and collects each result under one response
' element. UpdateItem_Implementation reads the row's lock, permission, version and lifecycle
' state, then either replays the request as a new version or builds a column/value table from the
' cached property definitions and writes the row. Around that row write it runs server events and
' the Before/After hooks for ItemType, RelationshipType, Property and Allowed Permission, which
' can change table schemas. Every failure writes a numbered error into the response document and
' returns at once, so later steps only run after all earlier ones succeed.
#Region "Imports"

Imports System.Text.RegularExpressions

Imports Aras.Server.Core.CallContext
Imports System.Xml

#End Region '"Imports"

Partial Public Class UpdateItem
  Inherits CCProxy

#Region "Public"

  ''' <summary>
  ''' The call context is received ByRef but is only forwarded to the CCProxy base constructor; the
  ''' inherited members used throughout the class come from that base.
  ''' </summary>
  Public Sub New(ByRef callContext As CallContext)
    MyBase.New(callContext)
  End Sub

  '%Create Method
  ' helper function to simplify usage of the full Update Method
  ' should be used when the rest of the parameters are not required
  ' it also forces where clause to be the primary ID (due to requirements)
  Public Sub UpdateItem(ByVal itemDom As XmlDocument _
                        , ByVal responseDom As XmlDocument)
    ' A fresh UpdateItemInstructions object is supplied. Its defaults decide, in
    ' HandleUniqueConstraintChange, whether unique-constraint changes made while updating a
    ' Property run immediately or only raise the rebuild flag.
    UpdateItem(itemDom, New UpdateItemInstructions(), responseDom)
  End Sub


#Region "internal"

  '% Create Method implementation
  Friend Sub UpdateItem(ByVal itemDom As XmlDocument _
                        , ByVal instructions As UpdateItemInstructions _
                        , ByVal responseDom As XmlDocument)

    ' Holds the message text returned by the ErrorLookup call for whichever failure branch runs.
    ' Each branch passes it on to SetErrorMessage together with its own numeric code.
    Dim errorResult As String

    ' Every later step reads this element: its type, typeId, id and where attributes and its child
    ' property elements.
    Dim requestItem As XmlElement = GetRequestItem(itemDom)
    If IsNothing(requestItem) Then
      errorResult = CCO.ErrorLookup.Lookup("UpdateItem_itemNotInDom")
      ' Error code 1 is written into responseDom and the method returns. The same pattern, with a
      ' different code per branch, ends every failure below.
      SetErrorMessage(responseDom, _
                      1, _
                      errorResult, _
                      "UpdateItem: UpdateItem: " & _
                      "GetRequestItem of itemDom returned Nothing.")
      Return
    End If

    Dim itemType As XmlElement = Nothing
    Dim itemTypeID As String = Nothing
    Dim itemTypeName As String = requestItem.GetAttribute("type")
    ' The item type is looked up by name when the type attribute is non-empty. Only when type is
    ' empty is typeId used, and a request with neither attribute fails with code 2.
    If itemTypeName <> "" Then
      itemType = GetItemTypeFromCache(itemTypeName, "name")
    Else
      itemTypeID = requestItem.GetAttribute("typeId")
      If itemTypeID = "" Then
        errorResult = CCO.ErrorLookup.Lookup("UpdateItem_itemNotInDom")
        SetErrorMessage(responseDom, _
                        2, _
                        errorResult, _
                        "UpdateItem: UpdateItem: " & _
                      "GetAttribute of typeId returned an empty string")
        Return
      End If
      itemType = GetItemTypeFromCache(itemTypeID, "id")
    End If

    ' A name or id that matches no cached item type stops the request with code 3, before any id
    ' list is built.
    If itemType Is Nothing Then
      errorResult = CCO.ErrorLookup.Lookup("UpdateItem_ItemTypeWithIDNotFound", itemTypeID)
      SetErrorMessage(responseDom, _
                      3, _
                      errorResult, _
                      "UpdateItem: UpdateItem: GetItemTypeFromCache of id " & itemTypeID & " returned Nothing.")
      Return
    End If

    ' The name is re-read from the item type element. The "ItemType" comparison below and the
    ' per-id call therefore get the type's own name even when the request gave only typeId.
    itemTypeName = itemType.GetAttribute("name")

    Dim requestItemIDs As New ArrayList
    ' GetIdsListToProcess turns the request's id or where clause into the list of row ids. Its two
    ' named exceptions become codes 4 and 5, with the where criteria quoted in code 5. Any other
    ' exception propagates to the caller.
    Try
      requestItemIDs = CCO.Utilities.GetIdsListToProcess(requestItem _
                                                            , itemType)
    Catch ex As NeitherIdNorWhereIsSpecifiedException
      errorResult = CCO.ErrorLookup.Lookup("UpdateItem_NoIdentifierNoWhereClause")
      CCO.XML.SetErrorMessage(responseDom, _
                              4, _
                              errorResult, _
                              "UpdateItem: Neither identifier nor where clause specified")
      Return
    Catch ex As NoItemsFoundUsingWhereCriteriaException
      Dim criteria As String = ex.Criteria
      errorResult = CCO.ErrorLookup.Lookup("UpdateItem_NoItemsFoundWhereClause", _
                                                        itemTypeName, criteria)
      CCO.XML.SetErrorMessage(responseDom, _
                              5, _
                              errorResult, _
                              "UpdateItem: No items of type " & itemTypeName & _
                              " with (" & criteria & ") found")
      Return
    End Try

    ' One scratch document serves as the response document of every per-id call. A fault in it can
    ' then be rewrapped with the failing id before it reaches responseDom.
    Dim updatedItem As XmlDocument = CreateXMLDocument()

    ' MakeBorders returns the element under which each per-id result is appended. The results are
    ' gathered there, not written straight into responseDom.
    Dim responseItems As XmlElement = MakeBorders(responseDom)

    ' Ids are processed in list order and the loop returns at the first failure. Items earlier in
    ' the list stay updated, and later ones are not attempted.
    For i As Integer = 0 To requestItemIDs.Count - 1
      Dim currentId As String = CType(requestItemIDs.Item(i), String)
      ' This is an extra guard for ItemType updates whose request sets implementation_type to
      ' polymorphic. It applies when the stored type is not yet polymorphic, or when it is
      ' polymorphic but the request gives a different name. In both cases no List with the
      ' requested name may already exist.
      If itemTypeName = "ItemType" Then
        Dim implementationType As String = GetItemProperty(requestItem, "implementation_type")
        If implementationType = "polymorphic" Then
          Dim listname As String = GetItemProperty(requestItem, "name")
          ' Reads only the stored name and implementation_type of the ItemType being updated, so
          ' they can be compared with the request values.
          Dim itDOM As XmlDocument = CCO.GetItem.GetItemById("ItemType", currentId, 0, "", "name,implementation_type")
          Dim itItem As XmlElement = GetRequestItem(itDOM)

          If Not IsNothing(itItem) Then
            Dim oldName As String = GetItemProperty(itItem, "name")
            Dim oldImpType As String = GetItemProperty(itItem, "implementation_type")

            'If ImplType has changed from Poly to Enum or from Enum to Poly then
            'List=NewItmType.Name this.new List must be checked for existence.
            If (Not oldImpType = "polymorphic") Or (oldImpType = "polymorphic" And Not oldName = listname) Then
              ' Example: stored implementation_type 'single', request 'polymorphic' with name
              ' 'Part'. A List named 'Part' is looked up, and if that lookup returns no fault the
              ' list exists and the update stops.
              Dim domEnum As XmlDocument = CCO.GetItem.GetItemByName("List", listname, 0, "", "id,name")
              If Not HasFault(domEnum, False) Then
                Dim errStr As String = "List with name " & listname & " already exists."
                ' This message is built inline rather than through ErrorLookup. It reuses code 4,
                ' which the missing id/where branch above also uses.
                SetErrorMessage(responseDom, _
                                4, _
                                errStr, _
                                "UpdateItem: List with name " & listname & _
                                " already exists. Can not overwrite the list.")
                Return
              End If
            End If
          End If
        End If
      End If

      ' The per-id update writes into updatedItem. A fault can then be reported with the id under
      ' code 6, while successful results are copied into the shared response.
      UpdateItem_Implementation(itemDom, updatedItem, instructions, currentId, itemTypeName)
      If HasFault(updatedItem, False) Then
        Dim faultDetailMsg As String = CCO.ErrorLookup.Lookup("UpdateItem_FailedUpdateItemWithID", _
                                                              itemTypeName, _
                                                              currentId, _
                                                              GetFaultDetails(updatedItem))
        SetErrorMessage(responseDom, 6, faultDetailMsg, "UpdateItem: UpdateItem: " & _
                                          GetFaultString(updatedItem))
        Return
      End If
      ' GetResponseItem takes the item out of the per-id result. When the request had
      ' doGetItem='0', that item is only the type/id stub built at the end of
      ' UpdateItem_Implementation.
      Dim refreshedItem As XmlElement = GetResponseItem(updatedItem)
      If Not IsNothing(refreshedItem) Then
        ' refreshedItem belongs to updatedItem, so it must be imported into responseDom's document
        ' before it can be appended there. Appending a node from another document throws.
        responseItems.AppendChild(responseItems.OwnerDocument.ImportNode(refreshedItem, True))
      End If

    Next

    updatedItem = Nothing
  End Sub

  '% Create Method implementation
  Friend Sub UpdateItem(ByVal itemDom As XmlDocument _
                        , ByVal instructions As UpdateItemInstructions _
                        , ByVal responseDom As XmlDocument _
                        , ByVal itemID As String _
                        , ByVal itemTypeName As String)
    ' This overload is for callers that already hold a single id and type name. It skips id
    ' resolution, the polymorphic List check and the response border element, and writes directly
    ' into responseDom.
    UpdateItem_Implementation(itemDom, responseDom, instructions, itemID, itemTypeName)
  End Sub

#End Region '"internal"

#End Region '"Public"

#Region "Private"

  '%Implementation of UpdateItem function for the case where the ID is specified
  Private Sub UpdateItem_Implementation(ByVal itemDom As XmlDocument _
                                        , ByVal responseDom As XmlDocument _
                                        , ByVal instructions As UpdateItemInstructions _
                                        , ByVal itemID As String _
                                        , ByVal itemTypeName As String)

    ' instructions is dereferenced only on the Property path, but the check runs for every type,
    ' so a missing argument fails before anything else happens.
    If instructions Is Nothing Then
      Throw New ArgumentNullException("instructions")
    End If

    Dim errorResult As String
    ' The request item is read again because this method can also be entered directly through the
    ' five-argument overload.
    Dim requestItem As XmlElement = GetRequestItem(itemDom)

    If IsNothing(requestItem) Then
      errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_itemNotInDom")
      SetErrorMessage(responseDom, _
                      1, _
                      errorResult, _
                      "UpdateItem: UpdateItemEx: " & _
                      "GetRequestItem out of itemDom returned Nothing.")
      Return
    End If
    ' Here the type is resolved by name only. A name that isn't cached gives code 2.
    Dim itemType = GetItemTypeFromCache(itemTypeName, "name")

    If itemType Is Nothing Then
      errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", itemTypeName)
      SetErrorMessage(responseDom, 2, _
                      errorResult, _
                      "UpdateItem: UpdateItemEx: GetItemTypeFromCache of " & _
                      itemTypeName & " returned Nothing.")
      Return
    End If

    ' instance_data is the name of the table that holds this type's rows. id is the ItemType id
    ' that the event, lock, permission and property lookups below are keyed on.
    Dim itInstName As String = itemType.GetAttribute("instance_data")
    Dim itID As String = itemType.GetAttribute("id")

    ' When the onUpdate call returns True, the method returns at once with whatever that call left
    ' in responseDom, and every step below is skipped.
    If CCO.ApplyItem.ExecuteServerEvent(itemDom, itID, "onUpdate", responseDom) Then
      Return
    End If

    ' The doGetItem attribute set by this call on the request item is read further down, so this
    ' call must come first.
    CCO.Utilities.SetDoGetItemAttribute(requestItem)
    ' Only relationship item types have a behavior column. It is selected, and later compared,
    ' only when is_relationship is '1'.
    Dim implTypeIsRelation As Boolean = (itemType.GetAttribute("is_relationship") = "1")
    Dim innDB As InnovatorDatabase = InnDatabase
    Dim lockedByID As String
    Dim permId As String
    ' One query collects the row's permission, version flag, lock owner and lifecycle facts. {0}
    ' is the function name from sqlNull, applied as func(column,'0'); {1} is this type's table;
    ' {2} is Life_Cycle_State; {3} is Life_Cycle_Map; {4} is the quoted id; {5} is the optional
    ' behavior column. The LEFT JOINs keep the row even when current_state is empty, and then
    ' set_is_released reads '0' and start_state is null.
    Dim sql As String = String.Format(" SELECT i.permission_id permission_id, {0}(i.new_version,'0') new_version, i.locked_by_id locked_by_id, " & _
                                      "i.current_state current_state, {0}(lcs.set_is_released,'0') set_is_released, " & _
                                      "lcm.start_state start_state{5} " & _
                                      "FROM {1} i  " & _
                                      " LEFT JOIN {2} lcs ON i.current_state=lcs.id  " & _
                                      " LEFT JOIN {3} lcm ON lcm.id=(select source_id from {2} where id=i.current_state) " & _
                                      " WHERE i.id='{4}'", _
                                  innDB.sqlNull(), _
                                  innDB.GetTableName(itInstName), _
                                  innDB.GetTableName("Life_Cycle_State"), _
                                  innDB.GetTableName("Life_Cycle_Map"), _
                                  SqlQuote(itemID), _
                                  IIf(implTypeIsRelation, ", i.behavior behavior", ""))
    Dim ids As InnovatorDataSet = innDB.ExecuteSelect(sql)

    ' No row means the id doesn't exist in this type's table, and the update stops with code 3.
    If ids.Eof Then
      errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", itemTypeName)
      SetErrorMessage(responseDom, 3, _
                      errorResult, _
                      "UpdateItem: UpdateItemEx: " & itemTypeName & " not found")
      Return
    End If

    Dim PreviousBehavior As String
    Dim reqItemPermID As String
    Dim reqItemBehavior As String
    Dim lcStartState As String
    Dim searchLCChange As Boolean
    Dim unlockAfterUpdate As Boolean
    Dim reqItemOldVersion As String
    Dim currentState As String

    permId = CType(ids("permission_id", ""), String)
    reqItemOldVersion = CType(ids("new_version", ""), String)
    currentState = CType(ids("current_state", ""), String)
    lcStartState = CType(ids("start_state", ""), String)
    ' set_is_released was coalesced to '0' in the SQL, so searchLCChange is True only for a stored
    ' '1'.
    searchLCChange = CType(ids("set_is_released"), String) = "1"
    lockedByID = CType(ids("locked_by_id", ""), String)
    ' PreviousBehavior and reqItemBehavior are assigned only for relationship types. The
    ' relationship block after the row update is the only place they are compared.
    If implTypeIsRelation Then
      PreviousBehavior = CType(ids("behavior", ""), String)
      reqItemBehavior = GetItemProperty(requestItem, "behavior")
    End If
    ids.Close()
    ids = Nothing

    'get permission id from the request item and check permission
    reqItemPermID = GetItemProperty(requestItem, "permission_id")
    If IsItemPropertyNull(requestItem, "permission_id") Or _
      IsNothing(reqItemPermID) Then
      reqItemPermID = permId
    ElseIf reqItemPermID = "" Then
      reqItemPermID = permId
    End If

    ' doVersion ends True only when all four hold: the type is versionable, the request's version
    ' attribute is absent or '1', the stored new_version is '0', and manual_versioning is '0'.
    ' Example: a versionable type, no version attribute, new_version '0' and manual_versioning '0'
    ' make a new version instead of an in-place update.
    Dim doVersion As Boolean = (itemType.GetAttribute("is_versionable") = "1")

    If doVersion Then ' check input item version
      If requestItem.GetAttribute("version") <> "" Then
        doVersion = requestItem.GetAttribute("version") = "1"
      Else
        doVersion = True
      End If
      If doVersion Then
        doVersion = reqItemOldVersion = "0"
        If doVersion Then
          doVersion = itemType.GetAttribute("manual_versioning") = "0"
        End If
      End If
    Else
      doVersion = False
    End If

    ' Both flags are on by default, and only an explicit '0' turns off the final reload or the
    ' server events.
    Dim doGetItem As Boolean = requestItem.GetAttribute("doGetItem") <> "0"
    Dim serverEvents As Boolean = requestItem.GetAttribute("serverEvents") <> "0"
    ' The lock check runs before the permission check. Both failures take their detail text from
    ' the fault the call left in responseDom, then replace it with codes 4 and 5.
    If Not (CCO.ItemMethods.isLocked(itID, itemID, lockedByID, responseDom)) Then
      errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_ItemTypeNotLockedByYou", itemTypeName)
      SetErrorMessage(responseDom, 4, errorResult, _
                        "UpdateItem: UpdateItemEx: " & GetFaultDetails(responseDom) & _
                        " - " & GetFaultString(responseDom))
      Return
    End If

    If Not (CCO.Permissions.GetPermissions(itemID, itID, "can_update", responseDom)) Then
      errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_UpdateAccessDenied", itemTypeName)
      SetErrorMessage(responseDom, 5, errorResult, _
                        "UpdateItem: UpdateItemEx: " & GetFaultDetails(responseDom) & _
                        " - " & GetFaultString(responseDom))
      Return
    End If

    Dim reqUnlockAfterUpdate As String
    ' Unlocking after the update happens only when the request sends unlock='1'. An absent value,
    ' or any other value, leaves the item locked.
    reqUnlockAfterUpdate = requestItem.GetAttribute("unlock")
    If reqUnlockAfterUpdate = "" Then
      unlockAfterUpdate = False
    Else
      unlockAfterUpdate = reqUnlockAfterUpdate = "1"
    End If
    ' ChangeItVersionState requests a lifecycle reset after the row update. It is set only for an
    ' in-place update of an item whose current state has set_is_released '1' and differs from its
    ' map's start state. Example: current state 'Released' with set_is_released 1 and start state
    ' 'Preliminary' gives True.
    Dim ChangeItVersionState As Boolean = False
    If Not doVersion Then ' check input item version
      If currentState <> "" AndAlso _
        searchLCChange Then ' don't change lifecycle_state explicitly if we should create a new version

        ' A released state whose lifecycle map has no start_state cannot be compared, so the
        ' update stops with code 6.
        If lcStartState = "" Then
          errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_LifeCycleMapCorrupted", itemTypeName)
          SetErrorMessage(responseDom, 6, errorResult, _
                "UpdateItem: UpdateItemEx: " & "Life Cycle Map for " & itemTypeName & _
                " is corrupted (start_state)")
          Return
        End If

        ChangeItVersionState = (lcStartState <> currentState)
      End If
    End If

    ' tempDom is shared scratch space. It carries the version, unlock and get sub-requests,
    ' receives faults from the Before/After hooks and the onAfterUpdate event, and is reloaded
    ' with LoadXml before each reuse.
    Dim tempDom As XmlDocument = CreateXMLDocument() ' temp Document for operations which should not change ResponseDom

    ' On the versioning path the whole request is replayed as a 'version' action, and the method
    ' returns without writing the original row's columns itself.
    If doVersion Then
      tempDom.LoadXml(requestItem.OuterXml)
      ' make new version operation
      tempDom.DocumentElement.SetAttribute("action", "version")
      ' The replayed request carries version_do_unlock='0'. The original item is then unlocked by
      ' an explicit call below.
      tempDom.DocumentElement.SetAttribute("version_do_unlock", "0")
      ApplyItem(tempDom, responseDom)
      If HasFault(responseDom, False) Then
        errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_ItemTypeVersionFailedDetail", _
                                                   itemTypeName, GetFaultDetails(responseDom))
        SetErrorMessage(responseDom, 6, errorResult, _
                        "UpdateItem: UpdateItemEx: " & GetFaultString(responseDom))
        Return
      End If

      ' newItem is read from the version call's result in responseDom. Its id is the id of the new
      ' version and is used for the final reload.
      Dim newItem As XmlElement = GetResponseItem(responseDom)
      Dim newItemID As String = newItem.GetAttribute("id")
      ' A minimal item element carrying only type and id is enough to address the original item
      ' for the unlock call.
      tempDom.LoadXml("<Item type='" & itemTypeName & "' id='" & itemID & "' />")
      ' unlock the original item
      CCO.ItemMethods.UnlockItem(tempDom, responseDom)

      If HasFault(responseDom, False) Then
        errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_ItemTypeVersionFailedDetail", _
                                                   itemTypeName, GetFaultDetails(responseDom))

        SetErrorMessage(responseDom, 7, errorResult, _
                   "UpdateItem: UpdateItemEx: " & GetFaultString(responseDom))
        Return
      End If

      ' With doGetItem on, the response becomes the freshly read new version. Otherwise it is only
      ' a type/id stub pointing at the new version.
      If doGetItem Then
        tempDom.LoadXml("<Item type='" & itemTypeName & _
                       "' id='" & newItemID & _
                       "'  serverEvents='" & CStr(IIf(serverEvents, "1", "0")) & _
                       "' />")
        CCO.GetItem.GetItem(tempDom, responseDom)
        If HasFault(responseDom, False) Then
          errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_ItemTypeVersionFailedDetail", _
                                                     itemTypeName, GetFaultDetails(responseDom))

          SetErrorMessage(responseDom, 8, errorResult, _
                     "UpdateItem: UpdateItemEx: " & GetFaultString(responseDom))
          Return
        End If
      Else
        responseDom.LoadXml("<Item type='" & itemTypeName & _
                           "' id='" & newItemID & "' />")
      End If
      Return
    End If 'doVersion

    ' onBeforeUpdate runs after the lock, permission and versioning decisions but before any hook
    ' or row write on this path. A failing event therefore stops the update with code 10 before
    ' this method changes anything in the database.
    If serverEvents Then
      If Not ExecuteServerEvent(itemDom _
                                , responseDom _
                                , itID _
                                , "onBeforeUpdate" _
                                , False) Then
        errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_onBeforeUpdateServerEventFailed", _
                                                   itemTypeName, GetFaultDetails(responseDom))

        SetErrorMessage(responseDom, 10, errorResult, _
                   "UpdateItem: UpdateItemEx: " & GetFaultString(responseDom))
        Return
      End If
    End If

    Dim requestedRelationships As XmlElement = CType(requestItem.SelectSingleNode("Relationships"), XmlElement)
    ' afterUpdateKeys passes flags from BeforePropertyUpdate to AfterPropertyUpdate. The only key
    ' set in this code is rebuild_keyed_name.
    Dim afterUpdateKeys As New Hashtable

    ' Type-specific preparation runs before the row is written. The ItemType, RelationshipType,
    ' Property and Allowed Permission hooks reset tempDom to <empty /> and put any fault there.
    ' doVersion is passed ByRef, and BeforeItemTypeUpdate sets it to True only when the type
    ' becomes versionable, which AfterItemTypeUpdate relies on.
    If itemTypeName = "ItemType" Then
      BeforeItemTypeUpdate(requestItem, itemID, doVersion, tempDom)
    ElseIf itemTypeName = "RelationshipType" Then
      BeforeRelationshipTypeUpdate(requestItem, itemID, tempDom)
    ElseIf itemTypeName = "Property" Then
      BeforePropertyUpdate(requestItem, itemID, instructions, afterUpdateKeys, tempDom)
    ElseIf itemTypeName = "Allowed Permission" Then
      BeforeAllowedPermissionUpdate(requestItem, tempDom)
    ElseIf itemTypeName = "File" AndAlso CCO.XML.IsItemPropertyExist(requestItem, "filename") Then
      ' a new filename renames the physical file in its vault at the end of the request (ExportImport.RenamePhysicalFiles)
      Dim oldFile As XmlElement = CType(CCO.GetItem.GetItemById(itemTypeName, itemID, 0, "", "filename").SelectSingleNode("//Item"), XmlElement)
      ' A rename is scheduled only when the stored filename can be read and differs from the
      ' requested one.
      If Not IsNothing(oldFile) AndAlso GetItemProperty(oldFile, "filename") <> GetItemProperty(requestItem, "filename") Then CCO.ExportImport.AddFileToRename(itemID, GetItemProperty(requestItem, "filename"), tempDom)
    End If

    ' Any fault a hook left in tempDom is wrapped as code 11, and the row is not written.
    If HasFault(tempDom, False) Then
      errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_UpdateFailedDetails", itemTypeName, GetFaultDetails(tempDom))

      SetErrorMessage(responseDom, 11, errorResult, _
                      "UpdateItem: UpdateItemEx: " & GetFaultString(tempDom))
      Return
    End If

    ' columnValues maps column name to value for the single row UPDATE, and DBNull.Value clears a
    ' column. A property the request doesn't mention is never added, so its column keeps its
    ' value.
    Dim columnValues As New Hashtable
    ' The cached property definitions are keyed by the ItemType id. ClearPropsWithWrongClassPath
    ' is given the request first, so the loop below reads the request as that call leaves it.
    Dim properties As IEnumerable = GetPropertiesFromCache(itID)
    CCO.AddUpdateUtilities.ClearPropsWithWrongClassPath(requestItem, properties)

    For Each [property] As XmlElement In properties
      Dim PropType As String = [property].GetAttribute("data_type")
      Dim PropName As String = [property].GetAttribute("name")

      'do not update "data-source" based (non federated) props
      'update id-prop if relationship type is updated and relationship_id prop is present
      If ((PropType <> "federated" And PropType <> "foreign") = True And _
          (Not Constants.notUpdatableProps.IsMatch(PropName) OrElse PropName = "relationship_id") = True) Then
        Dim PropVal As String = Nothing
        ' PropNull is True when the request marks the property null. Several type branches below
        ' also turn an empty string into null.
        Dim PropNull As Boolean = IsItemPropertyNull(requestItem, PropName)
        Dim propIsDate As Boolean = False
        Dim propDateVal As Date = Nothing

        If PropNull = False Then
          If PropType = "item" Then
            ' Item-typed values go through GetRelId, which fills PropVal by reference. A False
            ' return stops the update with code 12, using the fault left in responseDom.
            If Not CCO.XML.GetRelId(requestItem, PropName, PropVal, responseDom, True) Then
              errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_PropertyUpdateFailedDetails", PropName, GetFaultDetails(responseDom))

              SetErrorMessage(responseDom, 12, errorResult, _
                              "UpdateItem: UpdateItemEx: " & GetFaultString(responseDom))
              Return
            End If

            ' Checking relationship_id in relationshiptype
            ' unused updating of item prop is prevented
            If itemTypeName = "RelationshipType" AndAlso PropName = "relationship_id" Then
              Dim checkit As XmlDocument = CCO.GetItem.GetItemById(itemTypeName, itemID, 0, "", PropName)
              Dim rcheckit As XmlElement = CType(checkit.SelectSingleNode("//Item"), XmlElement)
              If Not IsNothing(rcheckit) Then
                Dim curRID As String = GetItemProperty(rcheckit, PropName)
                ' A relationship_id that differs from the stored one is refused with code 14.
                ' Sending the same value passes, and so does a PropVal of Nothing.
                If Not IsNothing(PropVal) Then
                  If curRID <> PropVal Then
                    Dim errStr As String = "relationship_id property cannot be modified"
                    SetErrorMessage(responseDom, _
                                    14, _
                                    errStr, _
                                    "UpdateItem: UpdateItemEx: " & errStr)
                    Return
                  End If
                End If

              End If
            End If
          Else
            PropVal = GetItemProperty(requestItem, PropName)
          End If 'the property is "item"
        End If 'PropNull=False

        ' Per-type normalization of the value. Absent values fall into the empty IsNothing branch.
        ' Types with empty branches (color, formatted text, language, text) keep the string
        ' exactly as sent.
        If IsNothing(PropVal) Then
        ElseIf (PropType = "boolean") Then
          ' Booleans are stored as '1' or '0'. Any value other than '1', including 'true' or '',
          ' becomes '0'.
          If PropVal <> "1" Then
            PropVal = "0"
          End If
        ElseIf (PropType = "color") Then
        ElseIf (PropType = "color list") Then
          If PropVal = "" Then
            PropVal = Nothing
            PropNull = True
          End If
        ElseIf (PropType = "date") Then
          ' An empty date becomes null, '__now()' becomes the server's local current time, and
          ' anything else is parsed with the property's pattern. propIsDate makes the parsed Date,
          ' not the string, go into columnValues.
          propIsDate = True
          If PropVal = "" Then
            PropVal = Nothing
            propDateVal = Nothing
            PropNull = True
          ElseIf PropVal = "__now()" Then
            propDateVal = DateTime.Now
          ElseIf Not PropNull Then
            ' On Error Resume Next lets a parse failure be tested through Err.Number, which gives
            ' code 13 with the error description. On Error GoTo 0 restores normal exception flow
            ' after a successful parse.
            On Error Resume Next
            propDateVal = ModuleParseToDate.parseToDate(PropVal, [property].GetAttribute("pattern"))
            If Err.Number <> 0 Then
              errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_InvalidDateValue", PropName, itemTypeName)
              SetErrorMessage(responseDom, 13, errorResult, _
                              "UpdateItem: UpdateItemEx: Wrong Date specified for " & itemTypeName & _
                              "." & PropName & " (" & PropVal & "). " & Err.Description)
              Return
            End If
            On Error GoTo 0
          End If
        ElseIf (PropType = "decimal") Then
          If PropVal = "" Then
            PropVal = Nothing
            PropNull = True
          Else
            On Error Resume Next
            ' A decimal only has to convert to Single under the current culture, and the original
            ' string, not the converted number, is what gets stored. Example: '12.5' passes and is
            ' stored as '12.5', while 'abc' fails with code 55.
            Dim tv As Single = Convert.ToSingle(PropVal)
            If Err.Number <> 0 Then
              errorResult = CCO.ErrorLookup.Lookup("UpdateItem_PropertyDecimalMismatch", PropName)
              SetErrorMessage(responseDom, 55, errorResult, _
                              "UpdateItem: UpdateItemEx: Value of " & PropName & " property is not decimal.")
              Return
            End If
            On Error GoTo 0
          End If
        ElseIf (PropType = "filter list") Then
          If PropVal = "" Then
            PropVal = Nothing
            PropNull = True
          End If
        ElseIf (PropType = "float") Then
          If PropVal = "" Then
            PropVal = Nothing
            PropNull = True
          Else
            On Error Resume Next
            ' This is the same Single conversion test as for decimal, failing with code 56.
            Dim tv As Single = Convert.ToSingle(PropVal)
            If Err.Number <> 0 Then
              errorResult = CCO.ErrorLookup.Lookup("UpdateItem_PropertyFloatMismatch", PropName)
              SetErrorMessage(responseDom, 56, errorResult, _
                              "UpdateItem: UpdateItemEx: Property " & PropName & " is not of an float type.")
              Return
            End If
            On Error GoTo 0
          End If
        ElseIf (PropType = "formatted text") Then
        ElseIf (PropType = "image") Then
          If PropVal = "" Then
            PropVal = Nothing
            PropNull = True
          End If
        ElseIf (PropType = "integer") Then
          If PropVal = "" Then
            PropVal = Nothing
            PropNull = True
          Else
            On Error Resume Next
            ' Example of the Int32 test: '42' passes, while '4.2' (format) and '3000000000'
            ' (overflow) both fail with code 57. The string is stored unchanged.
            Dim tv As Int32 = Convert.ToInt32(PropVal)
            If Err.Number <> 0 Then
              errorResult = CCO.ErrorLookup.Lookup("UpdateItem_PropertyIntegerMismatch", PropName)
              SetErrorMessage(responseDom, 57, errorResult, _
                              "UpdateItem: UpdateItemEx: Property " & PropName & " is not of an integer type.")
              Return
            End If
            On Error GoTo 0
          End If
        ElseIf (PropType = "item") Then
          ' This branch is reached only with a non-Nothing value. An empty permission_id is
          ' replaced by the stored permId rather than being cleared.
          If PropName = "permission_id" Then
            If (PropNull = True Or IsNothing(PropVal) Or PropVal = "") Then
              PropVal = permId
            End If
            reqItemPermID = PropVal
          Else
            If PropVal = "" Then
              PropVal = Nothing
              PropNull = True
            End If
          End If
          Dim PropDataSource As String = [property].GetAttribute("data_source")
          Dim PropItemBehavior As String = [property].GetAttribute("item_behavior")
          ' This applies to item properties with item_behavior 'float' whose data_source type is
          ' versionable. A referenced row whose is_current is not '1' has its value dropped, so
          ' the column keeps its stored id. An id with no row at all is kept.
          If PropItemBehavior = "float" Then
            Dim tempITDOM As XmlElement = GetItemTypeFromCache(PropDataSource, "id")
            If Not IsNothing(tempITDOM) Then
              'Check is relation is current
              If tempITDOM.GetAttribute("is_versionable") = "1" Then
                Dim tempInstData As String = innDB.GetTableName(tempITDOM.GetAttribute("instance_data"))
                sql = "SELECT is_current FROM " & tempInstData & _
                " WHERE id='" & SqlQuote(PropVal) & "'"
                ids = innDB.ExecuteSelect(sql)
                If Not ids.Eof Then
                  If Not ids.Item(0).ToString = "1" Then
                    PropVal = Nothing
                  End If
                End If
                ids.Close()
              End If
            End If
          End If
        ElseIf (PropType = "language") Then
        ElseIf (PropType = "list") Then
          ' behavior is checked against PossibleRelationshipBehaviors, with code 14 on a mismatch.
          ' An empty behavior stays '' instead of becoming null, unlike other list properties.
          If PropName = "behavior" And PropVal <> "" Then
            If Not Constants.PossibleRelationshipBehaviors.IsMatch(PropVal) Then
              errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_BehaviorPropInvalid", itemTypeName)
              SetErrorMessage(responseDom, 14, errorResult, _
                              "UpdateItem: UpdateItemEx: Wrong behavior is specified for " & itemTypeName & _
                              ".behavior : """ & PropVal & """")
              Return
            End If
          ElseIf PropName <> "behavior" Then
            If PropVal = "" Then
              PropVal = Nothing
              PropNull = True
            End If
          End If
        ElseIf (PropType = "md5") Then
          If PropVal = "" Then
            PropVal = Nothing
            PropNull = True
          End If
        ElseIf (PropType = "sequence") Then
          ' A sequence value sent in the request is discarded. Only an explicit null still reaches
          ' columnValues, through PropNull.
          PropVal = Nothing
        ElseIf (PropType = "string") Then
          Dim tempRegExp As Regex
          ' Strings are tested against the property's pattern for this ItemType. On failure
          ' tempRegExp, filled by reference, supplies the pattern text for code 15.
          If Not (CCO.Utilities.TestStringWithRegExp(itID, PropName, PropVal, tempRegExp)) Then
            errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_PropertyPatternMismatch", PropVal, PropName, _
                                                       tempRegExp.ToString)
            SetErrorMessage(responseDom, 15, errorResult, _
                            "UpdateItem: UpdateItemEx: Property " & PropName & _
                            " (value=" & PropVal & ") has not passed the test by pattern='" & _
                            tempRegExp.ToString & "'")
            Return
          End If
        ElseIf (PropType = "text") Then
        End If

        ' A null wins over a date, and any other value is written only if it survived
        ' normalization as non-Nothing. Hashtable.Add throws on a duplicate key, so each property
        ' name may occur only once in the cached list.
        If PropNull Then
          columnValues.Add(PropName, DBNull.Value)
        ElseIf propIsDate Then
          columnValues.Add(PropName, propDateVal)
        Else
          If Not IsNothing(PropVal) Then
            'Here we change values in the DB
            columnValues.Add(PropName, PropVal)
          End If
        End If
      End If 'Not (NonUpdatableProps)
    Next

    ' Removing instance_data keeps the request from replacing the table name already in the row,
    ' for example the one BeforeItemTypeUpdate wrote during a rename.
    If columnValues.Contains("instance_data") Then
      columnValues.Remove("instance_data")
    End If

    ' Both entries are added with Add after the loop, so neither name may already be in
    ' columnValues from the properties above.
    columnValues.Add("modified_on", Now)
    columnValues.Add("modified_by_id", CCO.Variables.GetRunAsUserID)
    ' A non-empty oldId drops release_date from the update and selects the first effective_date
    ' branch below.
    Dim oldID As String = requestItem.GetAttribute("oldId")
    ' Deleting release_date to prevent verError in delta.
    If oldID <> "" Then
      If (columnValues.Contains("release_date") = True) Then
        columnValues.Remove("release_date")
      End If
    End If

    ' effective_date rules apply only when it is being written. With oldId, the old version's
    ' major_rev and effective date are compared first. The released check that follows reads the
    ' current item's is_released.
    If (columnValues.Contains("effective_date")) Then
      If oldID <> "" Then
        sql = " SELECT major_rev, effective_date FROM " & _
                innDB.GetTableName(itInstName) & _
                " WHERE id='" & _
                          SqlQuote(oldID) & "'"

        ids = innDB.ExecuteSelect(sql)
        If ids.Eof Then
          ids.Close()
          errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", itemTypeName)
          SetErrorMessage(responseDom, _
                          3, _
                          errorResult, _
                          "UpdateItem: UpdateItemEx: " & itemTypeName & " not found")
          Return
        End If

        Dim oldMajorRev As String = CType(ids("major_rev", ""), String)
        Dim oldEffDate As Date
        If Not (ids.IsNull("effective_date")) Then
          oldEffDate = CDate(ids("effective_date", ""))
        End If
        ' This needs major_rev in columnValues whenever effective_date is sent with oldId, because
        ' a missing key returns Nothing from Item.
        Dim newMajorRev As String = columnValues.Item("major_rev").ToString()
        Dim newEffDate As Date
        ' The stored value may be a Date or DBNull. DBNull.ToString gives '', which leaves
        ' newEffDate at Date's default value.
        If columnValues.Item("effective_date").ToString() <> "" Then
          newEffDate = CDate(columnValues.Item("effective_date").ToString())
        End If

        ' Example: old rev 'A', new rev 'B' and equal dates remove effective_date, so the stored
        ' date stays. Two null dates also compare equal as default dates.
        If (newMajorRev <> oldMajorRev AndAlso oldEffDate = newEffDate) Then
          columnValues.Remove("effective_date")
        End If

        ids.Close()
        sql = String.Format("SELECT is_released FROM {0} where id='{1}'", innDB.GetTableName(itInstName), SqlQuote(itemID))
        ids = innDB.ExecuteSelect(sql)
        If ids.Eof Then
          ids.Close()
          errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", itemTypeName)
          SetErrorMessage(responseDom, _
                          3, _
                          errorResult, _
                          "UpdateItem: UpdateItemEx: " & itemTypeName & " not found")
          Return
        End If

        ' The released check reads is_released of itemID, not of oldId. It runs only if
        ' effective_date survived the removal above.
        If (ids.Item("is_released").ToString() = "1" AndAlso columnValues.Contains("effective_date")) Then
          ' A value reading '' here came from DBNull, meaning the request sent null. On a released
          ' item it is replaced by the current time, while a date before today is refused with
          ' code 27.
          If (columnValues.Item("effective_date").ToString = "") Then
            columnValues.Item("effective_date") = DateTime.Now()
          ElseIf (newEffDate < DateTime.Today) Then
            ids.Close()
            errorResult = CCO.ErrorLookup.Lookup("SetItemState_EffectiveDatePropInvalid", itemTypeName)
            SetErrorMessage(responseDom, _
                            27, _
                            errorResult, _
                            "UpdateItem: Invalid Effective Date")
            Return
          End If
        End If
        ids.Close()
        ids = Nothing

      ElseIf searchLCChange Then
        sql = " SELECT release_date,effective_date FROM " & _
          innDB.GetTableName(itInstName) & _
          " WHERE id='" & _
          SqlQuote(itemID) & "'"

        ids = innDB.ExecuteSelect(sql)
        If ids.Eof Then
          ids.Close()
          errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", itemTypeName)
          SetErrorMessage(responseDom, _
                          3, _
                          errorResult, _
                          "UpdateItem: UpdateItemEx: " & itemTypeName & " not found")
          Return
        End If

        Dim oldEffDate As Date
        If Not (ids.IsNull("effective_date")) Then
          oldEffDate = CDate(ids("effective_date", ""))
        End If
        Dim newEffDate As Date
        If columnValues.Item("effective_date").ToString() <> "" Then
          newEffDate = CDate(columnValues.Item("effective_date").ToString())
        End If

        ' AndAlso binds tighter than OrElse, so this reads: the date changed, release_date is set
        ' and the new date is before it; or release_date is null and the new date is before today.
        ' Example: release on the 10th, old date the 12th, new date the 8th is refused. A null new
        ' date counts as Date.MinValue and so falls before any release or today.
        If newEffDate <> oldEffDate AndAlso _
            Not ids.IsNull("release_date") AndAlso newEffDate < CDate(ids("release_date")) _
            OrElse ids.IsNull("release_date") AndAlso newEffDate < DateTime.Today Then

          ids.Close()
          errorResult = CCO.ErrorLookup.Lookup("SetItemState_EffectiveDatePropInvalid", itemTypeName)
          SetErrorMessage(responseDom, _
                          27, _
                          errorResult, _
                          "UpdateItem: Invalid Effective Date")
          Return
        End If
        ids.Close()
        ids = Nothing
      End If
    End If

    ' A single UPDATE writes all collected columns for this id. The relationship fix-up, keyed
    ' name, lifecycle reset, nested relationships and After hooks all run after it.
    innDB.UpdateOneRow(InnDatabase.GetTableName(itInstName), _
                     " WHERE id='" & SqlQuote(itemID) & "'", columnValues)

    If implTypeIsRelation Then

      'This block of code was taken from UpdateRelationships (4.1)
      If (IsNothing(reqItemBehavior) OrElse _
        PreviousBehavior = reqItemBehavior OrElse _
        Not (reqItemBehavior = "float" OrElse _
              reqItemBehavior = "hard_float")) = False Then

        For Each Prop As XmlElement In properties
          Dim DatSource As String
          Dim PropName As String = Prop.GetAttribute("name")
          If (PropName = "related_id") Then
            DatSource = Prop.GetAttribute("data_source")
            If Not (IsNothing(DatSource) OrElse DatSource = "") Then
              Dim RelatedITDom As XmlElement = GetItemTypeFromCache(DatSource, "id")
              If (IsNothing(RelatedITDom)) Then
                errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", DatSource)

                SetErrorMessage(responseDom, _
                                2, _
                                errorResult, _
                                "UpdateItem: UpdateItemEx: GetItemTypeFromCache by ID=" & _
                                DatSource & " returned Nothing.")
                Return
              End If
              ' related_id is moved to the row of the same config_id whose is_current is '1'. TOP
              ' 1 and UPDATE ... FROM are SQL Server syntax, unlike the sqlNull-based queries
              ' above.
              sql = String.Format( _
               "UPDATE {0} SET related_id = ttt.id FROM " & _
                "(SELECT TOP 1 t2.id FROM {1} t1 INNER JOIN {1} t2 " & _
                  "ON t1.config_id=t2.config_id " & _
                    "WHERE t1.id=(SELECT related_id FROM {0} WHERE id='{2}') AND t2.is_current='1') AS ttt " & _
                      "WHERE {0}.id = '{2}'", _
                      innDB.GetTableName(itemType.GetAttribute("instance_data")), _
                      innDB.GetTableName(RelatedITDom.GetAttribute("instance_data")), SqlQuote(itemID))

              innDB.ExecuteSQL(sql)
            End If
          End If
        Next
      End If

    End If
    ' This runs after the row update, so it sees the new values. On a fault the check returns
    ' without adding an error code of its own.
    CCO.Utilities.UpdateKeyedNameIfNeed(itemType, itemID, responseDom)
    If CCO.XML.HasFault(responseDom, True) Then Return
    If ChangeItVersionState Then
      ' The reset decided earlier through ChangeItVersionState runs only now that the row is
      ' written. A failure is wrapped as code 16.
      tempDom.LoadXml("<Item type='" & itemTypeName & "' id='" & itemID & "' />")
      'don't update lifecycles history
      CCO.LifeCycle.ResetLifecycle(tempDom, responseDom)
      If HasFault(responseDom, False) Then
        errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_ResetLifeCycleFailed", GetFaultDetails(responseDom))

        SetErrorMessage(responseDom, 16, errorResult, _
                        "UpdateItem: UpdateItemEx: ResetLifecycle for " & itemTypeName & " failed " & _
                        "- " & GetFaultString(responseDom))
        Return
      End If
    End If

    ' The cached copy of this item is dropped. For Allowed Permission the cached ItemType named by
    ' the request's source_id is dropped too.
    CCO.Cache.ClearCachedItem(itemTypeName, itemID)
    If itemTypeName = "Allowed Permission" Then
      CCO.Cache.ClearCachedItem("ItemType", GetItemProperty(requestItem, "source_id"))
    End If

    ' Relationships are applied from a deep clone, so stamping doGetItem='0' on child items leaves
    ' the caller's request unchanged. Child items that already carry doGetItem keep their own
    ' value.
    Dim tempRequestItem As XmlElement = CType(requestItem.CloneNode(True), XmlElement)
    If Not doGetItem Then ' adopt request item relationships doGetItem attributes if our doGetItem=0
      For Each reqRel As XmlElement In _
          tempRequestItem.SelectNodes("Relationships/Item[not(@doGetItem)]")
        reqRel.SetAttribute("doGetItem", "0")
      Next
    End If
    ' Nested relationship items are processed after the parent row is written. A fault is re-set
    ' as code 17 using its own details and fault string.
    CCO.ApplyItem.ApplyItemRelationships(tempRequestItem, responseDom)
    If HasFault(responseDom, False) Then
      SetErrorMessage(responseDom, _
                      17, _
                      GetFaultDetails(responseDom), _
                      GetFaultString(responseDom))
      Return
    End If

    ' The After hooks get doVersion as BeforeItemTypeUpdate left it, and the afterUpdateKeys
    ' filled by BeforePropertyUpdate. AfterRelationshipTypeUpdate only resets tempDom.
    If itemTypeName = "ItemType" Then
      AfterItemTypeUpdate(itemID, doVersion, tempDom)
    ElseIf itemTypeName = "RelationshipType" Then
      AfterRelationshipTypeUpdate(itemID, tempDom)
    ElseIf itemTypeName = "Property" Then
      AfterPropertyUpdate(itemID, afterUpdateKeys, tempDom)
    End If
    If HasFault(tempDom, False) Then
      errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_UpdateFailedDetails", itemTypeName, GetFaultDetails(tempDom))

      SetErrorMessage(responseDom, 18, errorResult, _
                      "UpdateItem: UpdateItemEx: " & GetFaultString(tempDom))
      Return
    End If

    If doGetItem Then ' fill responseDom by the updated item
      ' The reload request carries this request's serverEvents flag as '1' or '0'.
      tempDom.LoadXml("<Item type='" & itemTypeName & "' id='" & itemID & "'  serverEvents='" & CStr(IIf(serverEvents, "1", "0")) & "'/>")
      CCO.GetItem.GetItem(tempDom, responseDom)
      If HasFault(responseDom, False) Then
        errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_GetFailedDetails", itemTypeName, GetFaultDetails(responseDom))

        SetErrorMessage(responseDom, _
                        19, _
                        errorResult, _
                        "UpdateItem: UpdateItemEx: " & GetFaultString(responseDom))
        Return
      End If
    Else
      ' Without doGetItem the caller receives only a type/id stub for the updated item.
      responseDom.LoadXml("<Item type='" & itemTypeName & "' id='" & itemID & "' />")
    End If

    If serverEvents Then
      ' onAfterUpdate takes the item now in responseDom as input and returns faults in tempDom. A
      ' failure then replaces responseDom with code 20.
      If Not ExecuteServerEvent(responseDom, tempDom, itID, "onAfterUpdate", False) Then
        errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_onAfterUpdateServerEventFailed", itemTypeName, GetFaultDetails(tempDom))

        SetErrorMessage(responseDom, 20, errorResult, _
                        "UpdateItem: UpdateItemEx: " & GetFaultString(tempDom))
        Return
      End If
    End If

    ' The unlock runs after onAfterUpdate, so a failing after-event leaves the item locked.
    If unlockAfterUpdate Then
      tempDom.LoadXml("<Item type='" & itemTypeName & "' id='" & itemID & "'/>")
      CCO.ItemMethods.UnlockItem(tempDom, responseDom)
      If HasFault(responseDom, False) Then
        errorResult = CCO.ErrorLookup.Lookup("UpdateItemEx_UnlockAfterUpdateFailed", _
                                                   itemTypeName, _
                                                   GetFaultDetails(responseDom))

        SetErrorMessage(responseDom, _
                        21, _
                        errorResult, _
                        "UpdateItem: UpdateItemEx: " & _
                        GetFaultString(responseDom))
        Return
      End If
    End If

    ' The audit entry is added last, only when every earlier step succeeded, and records just the
    ' id with the action 'update'.
    Dim auditValues As New Hashtable
    auditValues.Add("id", itemID)
    CCO.ApplyItem.AddAuditLogEntry(itemTypeName, "update", auditValues)
  End Sub

  ''' <summary>
  ''' Applies the schema side effects of an ItemType edit before its row is written. A name change
  ''' renames the table and updates the ItemType row. An is_relationship change deletes or creates
  ''' the RelationshipType record and merges four relationship properties into the request. An
  ''' is_versionable change deletes or merges three date properties. Properties to create are
  ''' appended to the request's Relationships with action 'merge', so the caller's relationship step
  ''' creates them.
  ''' </summary>
  Private Sub BeforeItemTypeUpdate(ByRef ItemType As XmlElement, _
                                   ByVal itemID As String, _
                                   ByRef makeVersionable As Boolean, _
                                   ByRef errorDom As XmlDocument)
    ' errorDom starts as <empty />, so the caller's fault check sees only faults from this call.
    ' makeVersionable is reset, so the caller's doVersion is True afterwards only if the type
    ' becomes versionable.
    errorDom.LoadXml("<empty />")
    makeVersionable = False

    Dim childItem As XmlElement
    Dim sql As String
    Dim iID As String
    Dim innDB As InnovatorDatabase = InnDatabase
    Dim itInstName As String = InnDatabase.GetTableName("ITEMTYPE")
    Dim newName As String
    Dim newInstDataName As String
    Dim newIsRelationship As String
    Dim newIsVersionable As String
    Dim oldName As String
    Dim oldInstDataName As String
    Dim oldIsRelationship As String
    Dim oldIsVersionable As String
    'Importing Data
    Dim ImportingDataInstName As String = InnDatabase.GetTableName("RELATIONSHIPTYPE")

    Dim ids As InnovatorDataSet
    Dim tempDom As XmlDocument = CreateXMLDocument()

    ' The row is read without an Eof check. UpdateItem_Implementation has already found this id in
    ' its type's table.
    sql = " SELECT name, instance_data, " & sqlNull() & _
          "(is_relationship,'0') is_relationship,    " & sqlNull() & _
          "(is_versionable, '0') is_versionable  FROM " & _
          itInstName & _
          " WHERE id='" & _
          SqlQuote(itemID) & _
          "'"
    ids = innDB.ExecuteSelect(sql)
    oldName = CType(ids("name"), String)
    oldInstDataName = CType(ids("instance_data"), String)
    oldIsRelationship = CType(ids("is_relationship"), String)
    oldIsVersionable = CType(ids("is_versionable"), String)
    ids.Close()

    newName = GetItemProperty(ItemType, "name")
    newIsRelationship = GetItemProperty(ItemType, "is_relationship")
    newIsVersionable = GetItemProperty(ItemType, "is_versionable")
    ' A setting left out of the request keeps its stored value, so only values actually sent can
    ' trigger the changes below.
    If IsNothing(newName) Then newName = oldName
    If IsNothing(newIsRelationship) Then newIsRelationship = oldIsRelationship
    If IsNothing(newIsVersionable) Then newIsVersionable = oldIsVersionable

    ' A new name gets a table name from GenerateTableName. The table is renamed first, and the
    ' ItemType row is updated only if the rename didn't throw; otherwise error code 3 is set.
    If newName <> oldName Then
      newInstDataName = CCO.DB.GenerateTableName(newName)
      'Renames table
      Try
        innDB.RenameTable(oldInstDataName, newInstDataName)
      Catch ex As Exception
        Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeItemTypeUpdate_InternalErrorRenameFailed")
        SetErrorMessage(errorDom, _
                        3, _
                        errorResult, _
                      "UpdateItem: BeforeItemTypeUpdate: Renaming failed" & _
                      " (" & ex.Message & ")")
        Return
      End Try
      'Updates ItemType
      sql = " UPDATE " & _
            itInstName & _
            " SET instance_data='" & SqlQuote(newInstDataName) & _
            "', name='" & SqlQuote(newName) & _
            "'  WHERE id='" & _
            SqlQuote(itemID) & "'"
      innDB.ExecuteSQL(sql)
      ' For a relationship type the linked RelationshipType record is renamed and its cache entry
      ' cleared. The SELECT assumes that record exists.
      If oldIsRelationship = "1" Then 'Relationship Type
        'Updates RelationshipType name
        sql = " UPDATE " & ImportingDataInstName & " SET name='" & SqlQuote(newName) & "'" & _
                "  WHERE relationship_id='" & _
                SqlQuote(itemID) & "'"
        innDB.ExecuteSQL(sql)

        sql = " SELECT id " & _
         " FROM " & ImportingDataInstName & _
         " WHERE relationship_id='" & SqlQuote(itemID) & "'"
        ids = innDB.ExecuteSelect(sql)
        iID = CType(ids("id"), String)
        ids.Close()
        CCO.Cache.ClearCachedItem("RelationshipType", iID)
      End If
    End If

    ' childItem is the request's Relationships element. It is created on demand when properties
    ' have to be merged into it.
    childItem = CType(ItemType.SelectSingleNode("Relationships"), XmlElement)
    ' Four relationship properties are described once: source_id, related_id, behavior and
    ' sort_order. Each targets its Property through a where clause on source_id and name.
    If newIsRelationship <> oldIsRelationship Then
      Dim augment As String
      augment = "<augment><Item type=""Property"" where=" & Chr(34) & _
                            "source_id='" & itemID & _
                            "' AND name='source_id'" & _
                            Chr(34) & "><is_required>0</is_required>" & _
                                    "<is_indexed>1</is_indexed>" & _
                                    "<is_keyed>0</is_keyed>" & _
                                    "<is_hidden>1</is_hidden>" & _
                                    "<is_hidden2>1</is_hidden2>" & _
                                    "<name>source_id</name>" & _
                                    "<data_type>item</data_type>" & _
                                    "<readonly>1</readonly></Item>" & _
            "<Item type=""Property"" where=" & Chr(34) & _
                                "source_id='" & itemID & _
                                "' AND name='related_id'" & _
                                Chr(34) & "><is_required>0</is_required>" & _
                                          "<is_indexed>1</is_indexed>" & _
                                          "<is_keyed>0</is_keyed>" & _
                                          "<name>related_id</name>" & _
                                          "<data_type>item</data_type>" & _
                                          "<readonly>0</readonly></Item>" & _
            "<Item type=""Property"" where=" & Chr(34) & _
                                "source_id='" & itemID & _
                                "' AND name='behavior'" & _
                                Chr(34) & "><is_required>0</is_required>" & _
                                          "<is_indexed>0</is_indexed>" & _
                                          "<is_keyed>0</is_keyed>" & _
                                          "<is_hidden>1</is_hidden>" & _
                                          "<is_hidden2>1</is_hidden2>" & _
                                          "<name>behavior</name>" & _
                                          "<data_type>list</data_type>" & _
                                          "<data_source>" & _
                                                "  <Item type='List' action='get' levels='0' select='id'>" & _
                                                "<name>Item Behavior</name>" & _
                                          "</Item>" & _
                                          "</data_source>" & _
                                          "<readonly>0</readonly></Item>" & _
            "<Item type=""Property"" where=" & Chr(34) & _
                                "source_id='" & itemID & _
                                "' AND name='sort_order'" & _
                                Chr(34) & "><is_required>0</is_required>" & _
                                          "<is_indexed>0</is_indexed>" & _
                                          "<is_keyed>0</is_keyed>" & _
                                          "<is_hidden>1</is_hidden>" & _
                                          "<is_hidden2>1</is_hidden2>" & _
                                          "<name>sort_order</name>" & _
                                          "<data_type>integer</data_type>" & _
                                          "<readonly>0</readonly></Item>" & _
            "</augment>"

      tempDom.LoadXml(augment)
      Dim resItem As XmlNodeList
      ' Turning is_relationship off deletes the RelationshipType record with preserveItemType='1'.
      ' A failed delete returns code 1, and the augment items are not used on this path.
      If oldIsRelationship = "1" And _
          newIsRelationship = "0" Then

        'here we check whether relationship defined on this itemtype 
        'already exists in the relationshiptype table. If exists, it will be deleted

        'get relationship id using item id

        sql = " SELECT id " & _
             " FROM " & ImportingDataInstName & _
             " WHERE relationship_id='" & SqlQuote(itemID) & "'"
        ids = innDB.ExecuteSelect(sql)

        If Not ids.Eof Then

          iID = CType(ids("id"), String)
          ids.Close()
          tempDom.LoadXml("<Item type='RelationshipType' action='delete' " & _
                            "id='" & iID & "' " & _
                            "preserveItemType='1' />")
          CCO.ItemMethods.DeleteItem(tempDom, errorDom)
          If HasFault(errorDom, False) Then
            Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeItemTypeUpdate_InternalErrorDetail", _
                                                              GetFaultDetails(errorDom))
            SetErrorMessage(errorDom, _
                            1, _
                            errorResult, _
                            "UpdateItem: BeforeItemTypeUpdate: " & _
                            GetFaultString(errorDom))
            Return
          End If

        End If

      ElseIf oldIsRelationship = "0" And _
         newIsRelationship = "1" Then
        ' Takes the four augment Property items before tempDom is reused for the RelationshipType
        ' request.
        resItem = tempDom.DocumentElement.SelectNodes("Item")

        ' Turning is_relationship on merges a RelationshipType named after the type, with
        ' relationship_id pointing at it. On success the four properties join the request's
        ' Relationships with action 'merge'; a failure gives code 2.
        tempDom.LoadXml("<Item type='RelationshipType' action='merge'>" & _
                                     "  <name>" & newName & "</name>" & _
                                     "  <relationship_id>" & itemID & _
                                     "</relationship_id></Item>")
        AddItem(tempDom, errorDom)
        If HasFault(errorDom, False) Then
          Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeItemTypeUpdate_InternalErrorDetail", _
                                                            GetFaultDetails(errorDom))
          SetErrorMessage(errorDom, _
                          2, _
                          errorResult, _
                        "UpdateItem: BeforeItemTypeUpdate: Converting to RelationshipType failed - " & _
                        GetFaultString(errorDom))
          Return
        Else
          If IsNothing(childItem) Then
            childItem = CType(ItemType.AppendChild(ItemType.OwnerDocument.ImportNode( _
                                          tempDom.CreateElement("Relationships"), True)), XmlElement)
          End If
          For Each newChild As XmlElement In resItem
            newChild.SetAttribute("action", "merge")
            childItem.AppendChild(childItem.OwnerDocument.ImportNode(newChild, True))
          Next
        End If
      End If
    End If

    ' release_date, effective_date and superseded_date are handled together. They are deleted when
    ' versioning is turned off, and merged through the request with makeVersionable=True when it
    ' is turned on.
    If Not newIsVersionable = oldIsVersionable Then
      Dim augment As String
      augment = "<augment><Item type=""Property"" where=" & Chr(34) & _
                            "source_id='" & itemID & _
                            "' AND name='release_date'" & _
                            Chr(34) & "><is_required>0</is_required>" & _
                                    "<is_indexed>0</is_indexed>" & _
                                    "<is_keyed>0</is_keyed>" & _
                                    "<is_hidden>1</is_hidden>" & _
                                    "<is_hidden2>1</is_hidden2>" & _
                                    "<name>release_date</name>" & _
                                    "<label>Release Date</label>" & _
                                    "<data_type>date</data_type>" & _
                                    "<pattern>MM/dd/yyyy hh:mm:ss a</pattern>" & _
                                    "<readonly>1</readonly></Item>" & _
            "<Item type=""Property"" where=" & Chr(34) & _
                                "source_id='" & itemID & _
                                "' AND name='effective_date'" & _
                                Chr(34) & "><is_required>0</is_required>" & _
                                          "<is_indexed>0</is_indexed>" & _
                                          "<is_keyed>0</is_keyed>" & _
                                          "<is_hidden>1</is_hidden>" & _
                                          "<is_hidden2>1</is_hidden2>" & _
                                          "<name>effective_date</name>" & _
                                          "<label>Effective Date</label>" & _
                                          "<data_type>date</data_type>" & _
                                          "<pattern>MM/dd/yyyy hh:mm:ss a</pattern>" & _
                                          "<readonly>0</readonly></Item>" & _
            "<Item type=""Property"" where=" & Chr(34) & _
                                "source_id='" & itemID & _
                                "' AND name='superseded_date'" & _
                                Chr(34) & "><is_required>0</is_required>" & _
                                          "<is_indexed>0</is_indexed>" & _
                                          "<is_keyed>0</is_keyed>" & _
                                          "<is_hidden>1</is_hidden>" & _
                                          "<is_hidden2>1</is_hidden2>" & _
                                          "<name>superseded_date</name>" & _
                                          "<label>Superseded Date</label>" & _
                                          "<data_type>date</data_type>" & _
                                          "<pattern>MM/dd/yyyy hh:mm:ss a</pattern>" & _
                                          "<readonly>0</readonly></Item>" & _
            "</augment>"

      tempDom.LoadXml(augment)
      Dim resItem As XmlNodeList = tempDom.DocumentElement.SelectNodes("Item")
      If oldIsVersionable = "1" And _
          newIsVersionable = "0" Then
        Dim dom As XmlDocument = CreateXMLDocument()

        ' Each date property is deleted through its own request document. The loop stops at the
        ' first fault with code 1.
        For Each delItem As XmlElement In resItem
          dom.LoadXml(delItem.OuterXml)
          CCO.ItemMethods.DeleteItem(dom, errorDom)
          If HasFault(errorDom, False) Then
            Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeItemTypeUpdate_InternalErrorDetail", _
                                                              GetFaultDetails(errorDom))
            SetErrorMessage(errorDom, _
                            1, _
                            errorResult, _
                          "UpdateItem: BeforeItemTypeUpdate: " & _
                          GetFaultString(errorDom))
            Return
          End If
        Next
      ElseIf oldIsVersionable = "0" And _
        newIsVersionable = "1" Then
        makeVersionable = True
        If IsNothing(childItem) Then
          childItem = CType(ItemType.AppendChild(ItemType.OwnerDocument.ImportNode( _
                                        tempDom.CreateElement("Relationships"), True)), XmlElement)
        End If
        For Each newChild As XmlElement In resItem
          newChild.SetAttribute("action", "merge")
          childItem.AppendChild(childItem.OwnerDocument.ImportNode(newChild, True))
        Next
      End If
    End If

  End Sub

  ''' <summary>
  ''' Applies a RelationshipType's source_id, related_id and name changes to the relationship table.
  ''' For each changed end it drops the old foreign key, checks that existing rows match the new
  ''' target table, updates the Property data_source and the RelationshipType row, and adds a new
  ''' foreign key. A name change renames the table and updates the relationship's ItemType row.
  ''' Resolved ids are written back into the request, and the ItemType cache is cleared if anything
  ''' changed.
  ''' </summary>
  Private Sub BeforeRelationshipTypeUpdate(ByRef RelationshipType As XmlElement, _
                                           ByVal itemID As String, _
                                           ByRef errorDom As XmlDocument)

    ' errorDom is reset so that callers, including BeforePropertyUpdate, see only faults from this
    ' call.
    errorDom.LoadXml("<empty />")
    Dim sql As String, SqlStmt As String
    Dim ItInstName As String = InnDatabase.GetTableName("ITEMTYPE")
    Dim ImportingDataInstName As String = InnDatabase.GetTableName("RELATIONSHIPTYPE")
    Dim PropInstName As String = InnDatabase.GetTableName("PROPERTY")

    Dim innDB As InnovatorDatabase = InnDatabase
    Dim oldRelName As String
    Dim ItID As String, oldFk As String, newFK As String, OldTableName As String
    Dim refTableName As String

    Dim ids As InnovatorDataSet
    ' Joins the RelationshipType to its ItemType to get the current name, table and both ends.
    ' There is no Eof check, so itemID must exist.
    sql = " SELECT it.name name, it.instance_data instance_data, it.id itID, " & _
            "        rt.source_id source_id, rt.related_id related_id  FROM " & _
            ItInstName & " it, " & _
                ImportingDataInstName & " rt " & _
            " WHERE rt.id='" & _
            SqlQuote(itemID) & _
            "' AND it.id=rt.relationship_id"

    ids = innDB.ExecuteSelect(sql)
    oldRelName = CType(ids("name"), String)
    OldTableName = CType(ids("instance_data"), String)
    ItID = CType(ids("itID"), String)
    Dim oldSourceId As String = CType(ids("source_id", ""), String)
    Dim oldRelatedId As String = CType(ids("related_id", ""), String)
    ids.Close()
    ids = Nothing

    ' check source_id
    Dim newSourceItName As String

    ' A null source_id in the request means no source (''). A value that doesn't resolve keeps the
    ' stored id. The result is written back with SetItemProperty, so the main property loop writes
    ' the resolved id.
    If CCO.Utilities.IsItemPropertyNull(RelationshipType, "source_id") Then
      newSourceItName = ""
    Else
      Dim returned As Boolean = _
          CCO.XML.GetRelId(RelationshipType, "source_id", newSourceItName, errorDom, True)
      If Not returned Then
        Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeItemTypeUpdate_InternalErrorDetail", _
                                                 GetFaultDetails(errorDom))
        SetErrorMessage(errorDom, _
                        1, _
                        errorResult, _
                        "UpdateItem: BeforeRelationshipTypeUpdate: " & _
                              "Failed because of source_id - " & _
                              GetFaultString(errorDom))
        Return
      End If
      If IsNothing(newSourceItName) Then
        newSourceItName = oldSourceId
      End If

    End If
    SetItemProperty(RelationshipType, "source_id", newSourceItName)

    ' check related_id
    Dim newRelatedItName As String
    If CCO.Utilities.IsItemPropertyNull(RelationshipType, "related_id") Then
      newRelatedItName = ""
    Else
      Dim returned As Boolean = _
          CCO.XML.GetRelId(RelationshipType, "related_id", newRelatedItName, errorDom, True)
      If Not returned Then
        Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeItemTypeUpdate_InternalErrorDetail", _
                                                   GetFaultDetails(errorDom))
        SetErrorMessage(errorDom, 2, errorResult, _
                            "UpdateItem: BeforeRelationshipTypeUpdate: " & _
                                  "Failed because of related_id - " & _
                                  GetFaultString(errorDom))
        Return
      End If
      If IsNothing(newRelatedItName) Then
        newRelatedItName = oldRelatedId
      End If

    End If
    SetItemProperty(RelationshipType, "related_id", newRelatedItName)

    Dim FlagUpdate As Boolean = False 'This flag will be used if both ID changed they Both should be updated in Propery table,and only once will be updated on Realtionship table.

    If (newSourceItName <> oldSourceId) Then

      If oldSourceId <> "" Then
        'drops constraint
        oldFk = innDB.GetExistentFKName(OldTableName, "source_id")
        If (oldFk <> "") Then
          'Gets instance data table name
          sql = " SELECT instance_data " & _
              " FROM " & ItInstName & _
              " WHERE id='" & SqlQuote(oldSourceId) & "'"
          ids = innDB.ExecuteSelect(sql)
          refTableName = InnDatabase.GetTableName(CType(ids("instance_data"), String))
          ids.Close()
          ' drops CONSTRAINT
          sql = "ALTER TABLE " & InnDatabase.GetTableName(OldTableName) & " DROP CONSTRAINT " & oldFk

          SqlStmt = _
            " ALTER TABLE " & InnDatabase.GetTableName(OldTableName) & _
            " ADD CONSTRAINT " & oldFk & _
            " FOREIGN KEY (source_id) REFERENCES " & refTableName & "(id)"
          ' ExecuteDDL receives the drop statement first and, as its second argument, the
          ' statement that re-adds the same key.
          innDB.ExecuteDDL(sql, SqlStmt)
        End If
      End If

      If newSourceItName <> "" Then
        'Gets instance data table name
        sql = " SELECT instance_data " & _
          " FROM " & ItInstName & _
          " WHERE id='" & SqlQuote(newSourceItName) & "'"
        ids = innDB.ExecuteSelect(sql)
        ' A new source ItemType id with no ItemType row fails with code 2.
        If ids.Eof Then
          Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_WrongSourceID", _
                                                            newSourceItName, oldRelName)
          SetErrorMessage(errorDom, _
                          2, _
                          errorResult, _
                        "UpdateItem: BeforeRelationshipTypeUpdate: source_id for " & oldRelName & _
                                " is wrong (" & newSourceItName & ")")
          Return
        End If
        ' creates constraint
        refTableName = InnDatabase.GetTableName(CType(ids("instance_data"), String))
        ids.Close()
        ' Counts relationship rows whose source_id has no match in the new source table, null
        ' source_id included, since the join then finds nothing. Example: three rows, one pointing
        ' at an item that is not in the new table, give a count of 1 and the change is refused
        ' with code 1.
        sql = " SELECT COUNT(*) FROM " & _
          "(SELECT s.id FROM " & _
            InnDatabase.GetTableName(OldTableName) & " f " & _
            "   LEFT OUTER JOIN " & refTableName & " s ON f.source_id = s.id" & _
          ") o WHERE id IS NULL "
        ids = innDB.ExecuteSelect(sql)
        Dim i As Int32 = CInt(ids(0))
        ids.Close()
        If i > 0 Then
          Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_OldDataSourceUsed", _
                                                            oldRelName)
          SetErrorMessage(errorDom, _
                          1, _
                          errorResult, _
                        "UpdateItem: BeforeRelationshipTypeUpdate: There are items of type " & oldRelName & _
                          " which use old source_id data_source")
          Return
        End If

      End If
      ' updates Property table row for source_id
      sql = "UPDATE " & PropInstName & " SET data_source="
      ' The Property row for source_id gets the new data_source, or null when the source is
      ' removed.
      If newSourceItName = "" Then
        sql &= "null"
      Else
        sql = sql & "'" & SqlQuote(newSourceItName) & "'"
      End If
      sql = sql & " WHERE source_id='" & SqlQuote(ItID) & "' AND name='source_id'"

      innDB.ExecuteSQL(sql)
      ' creates constraint
      If newSourceItName <> "" Then
        ' A fresh key name is generated rather than reusing oldFk.
        newFK = innDB.GetNewFKName
        SqlStmt = _
          " ALTER TABLE " & InnDatabase.GetTableName(OldTableName) & _
          " ADD CONSTRAINT " & newFK & _
          " FOREIGN KEY (source_id) REFERENCES " & refTableName & "(id)"
        sql = "ALTER TABLE " & InnDatabase.GetTableName(OldTableName) & " DROP CONSTRAINT " & newFK

        ' The argument order is reversed compared with the drop above: the add statement comes
        ' first and the drop statement second.
        innDB.ExecuteDDL(SqlStmt, sql)
      End If
      ' updates Realtionship table
      sql = "UPDATE " & ImportingDataInstName & " SET source_id="
      ' The RelationshipType row stores the new source, and FlagUpdate marks the ItemType cache
      ' for clearing.
      If newSourceItName = "" Then
        sql &= "null"
      Else
        sql = sql & "'" & SqlQuote(newSourceItName) & "'"
      End If
      sql = sql & " WHERE id='" & SqlQuote(itemID) & "'"
      innDB.ExecuteSQL(sql)
      FlagUpdate = True
    End If

    ' related_id follows the same steps as source_id, with codes 3 and 4.
    If (newRelatedItName <> oldRelatedId) Then

      If oldRelatedId <> "" Then

        ' drops constraint
        oldFk = innDB.GetExistentFKName(OldTableName, "related_id")
        If oldFk <> "" Then

          'Gets instance data table name
          sql = " SELECT instance_data " & _
              " FROM " & ItInstName & _
              " WHERE id='" & SqlQuote(oldRelatedId) & "'"
          ids = innDB.ExecuteSelect(sql)
          refTableName = InnDatabase.GetTableName(CType(ids("instance_data"), String))
          ids.Close()
          ' drops CONSTRAINT
          sql = "ALTER TABLE " & InnDatabase.GetTableName(OldTableName) & _
            " DROP CONSTRAINT " & oldFk

          SqlStmt = _
            " ALTER TABLE " & InnDatabase.GetTableName(OldTableName) & _
            " ADD CONSTRAINT " & oldFk & _
            " FOREIGN KEY (related_id) REFERENCES " & refTableName & "(id)"
          innDB.ExecuteDDL(sql, SqlStmt)
        End If
      End If


      If newRelatedItName <> "" Then
        'Gets instance data table name
        sql = " SELECT instance_data " & _
          " FROM " & ItInstName & _
          " WHERE id='" & SqlQuote(newRelatedItName) & "'"
        ids = innDB.ExecuteSelect(sql)
        If ids.Eof Then
          Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_WrongRelatedID", newRelatedItName, oldRelName)
          SetErrorMessage(errorDom, _
                          4, _
                          errorResult, _
                          "UpdateItem: BeforeRelationshipTypeUpdate: related_id for " & oldRelName & _
                          " is wrong (" & newRelatedItName & ")")
          Return
        End If

        ' creates constraint
        refTableName = InnDatabase.GetTableName(CType(ids("instance_data"), String))
        ids.Close()
        ' Counts related_id values, nulls included, that have no row in the new related table. Any
        ' such row blocks the change with code 3.
        sql = " SELECT COUNT(*) FROM " &
          "(SELECT s.id FROM " &
            InnDatabase.GetTableName(OldTableName) & " f " &
            "   LEFT OUTER JOIN " & refTableName & " s ON f.related_id = s.id" &
          ") o WHERE id IS NULL "
        ids = innDB.ExecuteSelect(sql)
        Dim i As Int32 = CInt(ids(0))
        ids.Close()
        If i > 0 Then
          Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_OldRelDataSourceUsed", oldRelName)
          SetErrorMessage(errorDom, _
                          3, _
                          errorResult, _
                          "UpdateItem: BeforeRelationshipTypeUpdate: There are items of type " & oldRelName & _
                          " which use old related_id data_source")
          Return
        End If
      End If
      ' updates Property table row for related_id and relationship_id
      sql = "UPDATE " & PropInstName & " SET data_source="
      If newRelatedItName = "" Then
        sql &= "null"
      Else
        sql = sql & "'" & SqlQuote(newRelatedItName) & "'"
      End If
      sql = sql & " WHERE source_id='" & SqlQuote(ItID) & "' AND name='related_id'"

      innDB.ExecuteSQL(sql)

      If newRelatedItName <> "" Then
        ' creates constraint
        newFK = innDB.GetNewFKName
        SqlStmt = _
          " ALTER TABLE " & InnDatabase.GetTableName(OldTableName) & _
          " ADD CONSTRAINT " & newFK & _
          " FOREIGN KEY (related_id) REFERENCES " & refTableName & "(id)"
        sql = "ALTER TABLE " & InnDatabase.GetTableName(OldTableName) & _
          " DROP CONSTRAINT " & newFK

        innDB.ExecuteDDL(SqlStmt, sql)
      End If
      ' updates Realtionship table
      sql = "UPDATE " & ImportingDataInstName & " SET related_id="
      If newRelatedItName = "" Then
        sql &= "null"
      Else
        sql = sql & "'" & SqlQuote(newRelatedItName) & "'"
      End If
      sql = sql & " WHERE id='" & SqlQuote(itemID) & "'"
      innDB.ExecuteSQL(sql)
      FlagUpdate = True
    End If

    Dim newRelName As String = GetItemProperty(RelationshipType, "name")
    If IsNothing(newRelName) Then newRelName = oldRelName
    If newRelName <> oldRelName Then
      ' A new name renames the relationship table through GenerateTableName and updates the
      ' relationship's ItemType row.
      Dim NewInstDataName As String = CCO.DB.GenerateTableName(newRelName)
      ' renames Realtionship table
      innDB.RenameTable(OldTableName, NewInstDataName)

      ' updates ItemType table record
      sql = " UPDATE " & ItInstName & _
            " SET instance_data='" & SqlQuote(NewInstDataName) & _
            "', name='" & SqlQuote(newRelName) & _
            "'  WHERE id='" & _
            SqlQuote(ItID) & "'"
      innDB.ExecuteSQL(sql)
      FlagUpdate = True
    End If

    ' One cache clear covers any combination of source, related and name changes.
    If FlagUpdate Then
      CCO.Cache.ClearCachedItem("ItemType", ItID)
    End If
  End Sub

  ''' <summary>
  ''' When PostponeUniqueConstraintModification is set, the change is not applied. Instead
  ''' RebuildUniqueConstraint is raised on the shared instructions object, leaving one rebuild to
  ''' whoever reads that flag. Otherwise the column is added to or removed from the type's unique
  ''' constraint at once.
  ''' </summary>
  Private Sub HandleUniqueConstraintChange(ByVal instructions As UpdateItemInstructions, ByVal doAdd As Boolean, ByVal ItemTypeID As String, ByVal tableName As String, ByVal propID As String, ByVal columnName As String)
    If instructions.PostponeUniqueConstraintModification Then
      instructions.RebuildUniqueConstraint = True
    Else
      If doAdd Then
        DB.AddToUniqueConstraint(InnDatabase, ItemTypeID, tableName, propID, columnName)
      Else
        DB.RemoveFromUniqueConstraint(InnDatabase, ItemTypeID, tableName, propID, columnName)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Applies a Property edit to its column before the Property row is written. It reads the stored
  ''' definition and fills values missing from the request from it. Depending on the old and new
  ''' data types it then adds, drops, renames or alters the column, its default constraint, index
  ''' and unique-key membership. Edits to a relationship's source_id or related_id are routed
  ''' through BeforeRelationshipTypeUpdate. A changed keyed_name_order is reported to
  ''' AfterPropertyUpdate through AfterUpdateKeys.
  ''' </summary>
  Private Sub BeforePropertyUpdate(ByVal propItem As XmlElement _
                                   , ByVal propID As String _
                                   , ByVal instructions As UpdateItemInstructions _
                                   , ByVal AfterUpdateKeys As Hashtable _
                                   , ByRef errorDom As XmlDocument)

    errorDom.LoadXml("<empty />")
    Dim sql As String, propName As String
    Dim instData As String, itName As String, itID As String
    Dim innDB As InnovatorDatabase = InnDatabase
    Dim ItInstName As String = innDB.GetTableName("ITEMTYPE")
    Dim PropInstName As String = innDB.GetTableName("PROPERTY")

    ' Joins the Property to its owning ItemType, with flag columns coalesced to '0'. There is no
    ' Eof check, since the Property row was already found by the caller.
    sql = " SELECT it.name itName, it.instance_data tableName, it.id itID, " & _
          "   pt.name propName, " & sqlNull() & "(pt.is_indexed,'0') is_indexed,    " & _
          sqlNull() & "(pt.is_keyed,'0') is_keyed, pt.data_type data_type, pt.data_source data_source,    " & _
          "pt.stored_length stored_length, pt.prec prec, pt.scale scale,    " & _
          "pt.default_value default_value, " & sqlNull() & "(pt.is_required,'0') is_required,    " & _
          "pt.keyed_name_order keyed_name_order  FROM " & _
        PropInstName & " pt," & ItInstName & " it  WHERE pt.id='" & _
        SqlQuote(propID) & _
        "' AND it.id=pt.source_id"

    Dim ids As InnovatorDataSet = innDB.ExecuteSelect(sql)

    itName = CType(ids("itName"), String)
    itID = CType(ids("itID"), String)
    instData = CType(ids("tableName"), String)
    Dim oldPropName As String

    oldPropName = CType(ids("propName"), String)
    Dim oldIsIndexed As String = CType(ids("is_indexed", ""), String)
    Dim oldIsKeyed As String = CType(ids("is_keyed", ""), String)
    Dim oldDataType As String = CType(ids("data_type", ""), String)
    Dim oldDataSource As String = CType(ids("data_source", ""), String)
    Dim oldStoredLength As String = CType(ids("stored_length", ""), String)
    Dim oldPrec As String = CType(ids("prec", ""), String)
    Dim oldScale As String = CType(ids("scale", ""), String)
    Dim oldDefaultValue As String = CType(ids("default_value", ""), String)
    Dim oldKeyedNameOrder As String = CType(ids("keyed_name_order", ""), String)
    ' oldIsRequired is True when the stored is_required is '0'. isRequired below is computed the
    ' same way, so the two compare consistently and are passed in that form to
    ' GetColumnDefinition.
    Dim oldIsRequired As Boolean = (CType(ids("is_required", "0"), String) = "0")
    ids.Close()
    ids = Nothing

    '*******************************************************************************************
    ' This code checks if the property belongs to relationships table (source_id, related_id )
    ' then we do run through updating all relationships in relationshiptype table. 
    '*******************************************************************************************

    Dim oldName As String = oldPropName ' keep the old prop name

    '*******************************************************************************************

    Dim tempDom As XmlDocument = CreateXMLDocument()

    ' For a relationship's source_id or related_id property, the new data_source becomes a
    ' RelationshipType request that repeats the other end unchanged. Example: editing related_id
    ' to X builds <Item type='RelationshipType'
    ' id=...><related_id>X</related_id><source_id>S</source_id></Item>.
    If oldPropName = "source_id" Or oldPropName = "related_id" Then

      sql = " SELECT id, source_id, related_id  FROM " & InnDatabase.GetTableName("RELATIONSHIPTYPE") & _
           " WHERE relationship_id='" & SqlQuote(itID) & "'"
      ' Reads the single RelationshipType row for this ItemType, with no Eof check.
      ids = innDB.ExecuteSelect(sql)

      Dim relnshipTypeID As String = CType(ids("id"), String)
      Dim sourceItName As String = CType(ids("source_id", ""), String)
      Dim relatedItName As String = CType(ids("related_id", ""), String)

      ids.Close()
      ids = Nothing

      Dim RelChildStrXML As String = "<Item type='RelationshipType' id='" & relnshipTypeID & "'>"
      If CCO.Utilities.IsItemPropertyNull(propItem, "data_source") Then
        RelChildStrXML += "<" & oldPropName & " is_null='1' />"
      Else
        Dim propVal As String = Nothing
        If Not CCO.XML.GetRelId(propItem, "data_source", propVal, errorDom, True) Then

          Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_UpdateFailedDetails", oldPropName, GetFaultDetails(errorDom))

          CCO.XML.SetErrorMessage(errorDom, 1, errorResult, CCO.XML.GetFaultString(errorDom))
          Return
        End If
        ' An unresolved data_source adds no element for that end of the relationship.
        If Not IsNothing(propVal) Then
          If propVal = "" Then
            RelChildStrXML = RelChildStrXML & "<" & oldPropName & " is_null='1' />"
          Else
            RelChildStrXML = RelChildStrXML & "<" & oldPropName & ">" & propVal & "</" & oldPropName & ">"
          End If
        End If
      End If
      If oldPropName = "source_id" Then
        If relatedItName = "" Then
          RelChildStrXML = RelChildStrXML & "<related_id is_null='1' />"
        Else
          RelChildStrXML = RelChildStrXML & "<related_id>" & relatedItName & "</related_id>"
        End If
      Else
        If sourceItName = "" Then
          RelChildStrXML = RelChildStrXML & "<source_id is_null='1' />"
        Else
          RelChildStrXML = RelChildStrXML & "<source_id>" & sourceItName & "</source_id>"
        End If
      End If
      RelChildStrXML = RelChildStrXML & "</Item>"
      tempDom.LoadXml(RelChildStrXML)

      BeforeRelationshipTypeUpdate(tempDom.DocumentElement, relnshipTypeID, errorDom)
      If HasFault(errorDom, False) Then
        CCO.XML.SetErrorMessage(errorDom, 2, CCO.XML.GetFaultDetails(errorDom), _
                               CCO.XML.GetFaultString(errorDom))
        Return
      End If
    End If

    Dim PropTableName As String

    propName = GetItemProperty(propItem, "name")
    Dim isIndexed As String = GetItemProperty(propItem, "is_indexed")
    Dim isKeyed As String = GetItemProperty(propItem, "is_keyed")
    Dim dataType As String = GetItemProperty(propItem, "data_type")
    Dim storedLength As String = GetItemProperty(propItem, "stored_length")
    Dim prec As String = GetItemProperty(propItem, "prec")
    Dim scale As String = GetItemProperty(propItem, "scale")
    Dim defaultValue As String = GetItemProperty(propItem, "default_value")
    Dim keyedNameOrder As String = GetItemProperty(propItem, "keyed_name_order")
    ' Values missing from the request fall back to the stored ones just below. is_required is
    ' tested on the raw property, because isRequired is already a Boolean.
    Dim isRequired As Boolean = (GetItemProperty(propItem, "is_required") = "0")

    If CCO.XML.IsItemPropertyNull(propItem, "data_source") Then
      PropTableName = ""
    Else
      Dim propVal As String = Nothing
      If Not CCO.XML.GetRelId(propItem, "data_source", propVal, errorDom, True) Then

        Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_UpdateFailedDetails", oldPropName, CCO.XML.GetFaultDetails(errorDom))

        CCO.XML.SetErrorMessage(errorDom, 3, errorResult, CCO.XML.GetFaultString(errorDom))
        Return
      End If
      PropTableName = propVal
    End If

    If (IsNothing(propName)) Then propName = oldPropName
    If (IsNothing(isIndexed)) Then isIndexed = oldIsIndexed
    If (IsNothing(isKeyed)) Then isKeyed = oldIsKeyed
    If (IsNothing(dataType)) Then dataType = oldDataType
    ' An explicit null data_source gives ''. A value that doesn't resolve falls back to the stored
    ' data source.
    If (IsNothing(PropTableName)) Then PropTableName = oldDataSource
    If (IsNothing(storedLength)) Then storedLength = oldStoredLength
    If (IsNothing(prec)) Then prec = oldPrec
    If (IsNothing(scale)) Then scale = oldScale
    If (IsNothing(defaultValue)) Then defaultValue = oldDefaultValue
    If (IsNothing(keyedNameOrder)) Then keyedNameOrder = oldKeyedNameOrder
    If (IsNothing(GetItemProperty(propItem, "is_required"))) Then isRequired = oldIsRequired

    ' A renamed property must pass IsPropertyNameValid, or the update stops with code 3.
    If (oldPropName <> propName) Then
      If (Not CCO.Utilities.IsPropertyNameValid(propName)) Then
        Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_PropNameInvalid", propName)
        CCO.XML.SetErrorMessage(errorDom, _
                        3, _
                      errorResult, _
                      "Property Name """ & propName & """ is not valid")
        Return
      End If
    End If

    ' There are three paths. Federated/foreign to a stored type adds the column with its default,
    ' index and key. Stored to federated/foreign drops constraints, index, key and the column.
    ' Stored to stored renames and alters in place.
    If oldDataType = "federated" OrElse _
        oldDataType = "foreign" Then
      If dataType <> "federated" AndAlso _
        dataType <> "foreign" Then
        Dim newColDefinition As String
        newColDefinition = CCO.DB.GetColumnDefinition(instData, propName, dataType, storedLength, _
                                                  prec, scale, defaultValue, isRequired, "alter")
        innDB.AddColumn(instData, propName, newColDefinition)
        innDB.DropColumnConstraints(instData, propName)
        ' VB compares a Nothing string as equal to '', so the second test is False for Nothing as
        ' well.
        If Not IsNothing(defaultValue) And defaultValue <> "" Then
          ' The default becomes a quoted SQL literal with its inner quotes doubled, then passes
          ' through sqlCastEx with the type, length, precision and scale. Example: O'Brien becomes
          ' 'O''Brien'.
          defaultValue = "'" & Replace(defaultValue, "'", "''") & "'"
          defaultValue = CCO.DB.sqlCastEx(defaultValue, dataType, storedLength, prec, scale)
          innDB.AddColumnConstraints(instData, propName, defaultValue)
        End If

        If isIndexed = "1" Then
          InnDatabase.AddIndex(instData, propName)
        End If
        If (isKeyed = "1") Then
          DB.AddToUniqueConstraint(innDB, itID, instData, propID, propName)
        End If
      End If
    Else
      If dataType = "federated" OrElse _
        dataType = "foreign" Then
        If oldDataType <> "federated" AndAlso _
          oldDataType <> "foreign" Then
          innDB.DropColumnConstraints(instData, oldPropName)
          If oldIsIndexed = "1" Then
            InnDatabase.RemoveIndex(instData, oldPropName)
          End If
          If oldIsKeyed = "1" Then
            DB.RemoveFromUniqueConstraint(innDB, itID, instData, propID, oldPropName)
          End If
          innDB.DropColumn(instData, oldPropName)
        End If
      Else
        ' A rename is refused for names matching systemProperties, with code 4. After the rename,
        ' oldName holds the new column name for all later statements, while oldPropName keeps the
        ' stored name for the system checks.
        If (oldPropName <> propName) Then
          If Constants.systemProperties.IsMatch(oldPropName) Then
            Dim errorMessage As String = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", _
                                                                oldPropName)
            CCO.XML.SetErrorMessage(errorDom, _
                            4, _
                            errorMessage, _
                            "You cannot modify system properties (" & _
                              oldPropName & ")")
            Return
          End If
          innDB.RenameColumn(instData, oldPropName, propName)
          oldName = propName
        End If

        ' chChangeType is True when the type becomes item, or when an item property moves to a
        ' different non-empty data_source. Example: data_source A to B checks for rows with a
        ' value, and any non-null value blocks the change with code 5. source_id and related_id
        ' are exempt here.
        Dim chChangeType As Boolean = dataType = "item" And oldDataType <> "item"
        If Not chChangeType And dataType = "item" Then
          chChangeType = PropTableName <> "" And oldDataSource <> PropTableName
        End If
        If chChangeType And oldPropName <> "related_id" And oldPropName <> "source_id" Then
          'here we check if property used only for old data_source
          'Gets instance data table name
          sql = " SELECT count(" & oldName & ") " & _
              " FROM " & InnDatabase.GetTableName(instData) & _
              " WHERE " & oldName & " IS NOT NULL"
          ids = innDB.ExecuteSelect(sql)
          Dim i As Int32 = CInt(ids(0))
          ids.Close()
          ids = Nothing
          If i > 0 Then
            Dim errorResult As String = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_OldDataSourceUsed", _
                                                              itName, oldPropName)
            CCO.XML.SetErrorMessage(errorDom, _
                            5, _
                            errorResult, _
                          "There are items of type " & itName & _
                          " which use old data_source for " & oldPropName)
            Return
          End If
        End If

        Dim newColDefinition As String
        Dim newColDefinitionWithoutDefault As String
        Dim cnameWithoutDefault As Boolean
        ' Builds two definitions of the same column: the current one from the stored values and
        ' the target one from the merged values. An ALTER happens when they differ or when the
        ' default changed.
        newColDefinitionWithoutDefault = _
            CCO.DB.GetColumnDefinition(instData, oldName, oldDataType, oldStoredLength, _
                                                      oldPrec, oldScale, oldDefaultValue, oldIsRequired, "alter")
        newColDefinition = _
            CCO.DB.GetColumnDefinition(instData, oldName, dataType, storedLength, prec, scale, defaultValue, isRequired, "alter")
        ' cnameWithoutDefault ends True whenever the default changes, since the first test is a
        ' special case of the second. Example: '' to '5' gives True, and '5' to '5' gives False.
        cnameWithoutDefault = oldDefaultValue = "" And defaultValue <> ""
        If Not cnameWithoutDefault Then
          cnameWithoutDefault = oldDefaultValue <> defaultValue
        End If

        If newColDefinition <> newColDefinitionWithoutDefault Or cnameWithoutDefault Then
          ' System properties may not be altered here, with one exception: classification,
          ' managed_by_id and owned_by_id pass when their is_required setting changes.
          If Constants.systemProperties.IsMatch(oldPropName) AndAlso _
            Not (oldIsRequired <> isRequired And _
            (oldPropName = "classification" Or oldPropName = "managed_by_id" Or oldPropName = "owned_by_id")) _
          Then
            Dim errorMessage As String = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", _
                                                                oldPropName)
            SetErrorMessage(errorDom, _
                            4, _
                            errorMessage, _
                            "UpdateItem: BeforePropertyUpdate: You cannot modify system properties (" & _
                              oldPropName & ")")
            Return
          End If

          ' Columns of these types are refused with code 5, whose message tells the user to create
          ' a new property instead.
          If oldDataType = "text" Or oldDataType = "formatted text" Or _
            oldDataType = "language" Or oldDataType = "HTML" Then
            Dim errorMessage As String = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_CantModifyProp", _
                                                                oldPropName)
            SetErrorMessage(errorDom, _
                            5, _
                            errorMessage, _
                            "UpdateItem: BeforePropertyUpdate: " & vbCrLf & " You can not change '" & _
                              oldPropName & "' property (" & oldDataType & _
                              "). " & vbCrLf & " The DBMS doesn't allow to do this!" & vbCrLf & _
                              " You may create new property and delete old.")
            Return
          End If

          'The following checks are copied from original 4.1 code
          If oldIsKeyed = "1" Then
            ' The alter order is: remove key and index, drop constraints, alter the column, then
            ' add the default, index and key from the new values. Only the re-added key goes
            ' through HandleUniqueConstraintChange and can be postponed, while the removal is
            ' immediate.
            DB.RemoveFromUniqueConstraint(innDB, itID, instData, propID, oldName)
          End If
          If oldIsIndexed = "1" Then
            innDB.RemoveIndex(instData, oldName)
          End If
          innDB.DropColumnConstraints(instData, oldName)
          innDB.AlterColumn(instData, oldName, newColDefinitionWithoutDefault, newColDefinition)
          If defaultValue <> "" Then
            defaultValue = "'" & Replace(defaultValue, "'", "''") & "'"
            defaultValue = CCO.DB.sqlCastEx(defaultValue, dataType, storedLength, prec, scale)
            innDB.AddColumnConstraints(instData, oldName, defaultValue)
          End If
          If isIndexed = "1" Then
            innDB.AddIndex(instData, oldName)
          End If
          If isKeyed = "1" Then
            HandleUniqueConstraintChange(instructions, True, itID, instData, propID, oldName)
          End If

        Else
          ' With no column change, only index or key flips are applied. An index change is refused
          ' for system properties with code 5. A key change is refused for system properties with
          ' code 6, except source_id and related_id.
          If isIndexed <> oldIsIndexed Then
            ' updating index
            If Constants.systemProperties.IsMatch(oldPropName) Then
              Dim errorMessage As String = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", _
                                                                  oldPropName)
              SetErrorMessage(errorDom, _
                              5, _
                              errorMessage, _
                              "UpdateItem: BeforePropertyUpdate: You cannot modify system properties (" & _
                                oldPropName & ")")
              Return
            End If
            If isIndexed = "1" And oldIsIndexed = "0" Then
              innDB.AddIndex(instData, oldName)
            ElseIf isIndexed = "0" And oldIsIndexed = "1" Then
              innDB.RemoveIndex(instData, oldName)
            End If
          End If
          If isKeyed = "1" AndAlso oldIsKeyed = "0" _
            OrElse isKeyed = "0" AndAlso oldIsKeyed = "1" Then
            If Constants.systemProperties.IsMatch(oldPropName) AndAlso _
                oldPropName <> "related_id" AndAlso oldPropName <> "source_id" Then
              Dim errorMessage As String = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", _
                                                                  oldPropName)
              SetErrorMessage(errorDom, _
                              6, _
                              errorMessage, _
                              "UpdateItem: BeforePropertyUpdate: You cannot modify system properties (" & _
                                oldPropName & ")")
              Return
            Else
              HandleUniqueConstraintChange(instructions, isKeyed = "1" AndAlso oldIsKeyed = "0", itID, instData, propID, oldName)
            End If
          End If
        End If
        ' AfterUpdateKeys is a new Hashtable for each item update and this is its only Add, so no
        ' duplicate key can occur.
        If keyedNameOrder <> oldKeyedNameOrder Then
          AfterUpdateKeys.Add("rebuild_keyed_name", True)
        End If
      End If
    End If

  End Sub

  ''' <summary>
  ''' Compares the stored is_default with the requested one, where a missing or empty request value
  ''' counts as '0'. A change from 0 to 1 or from 1 to 0 registers the request's source_id and the
  ''' new value with TransactionAddPermissionToCheck. Example: stored '1' and a request without
  ''' is_default register '0'. A missing row gives code 1.
  ''' </summary>
  Private Sub BeforeAllowedPermissionUpdate(ByRef AllowedPermission As XmlElement, _
                                            ByRef errorDom As XmlDocument)
    errorDom.LoadXml("<empty />")

    Dim newIsDefaultVal As String = GetItemProperty(AllowedPermission, "is_default")
    If (newIsDefaultVal = "") Then
      newIsDefaultVal = "0"
    End If

    Dim sourceId As String = GetItemProperty(AllowedPermission, "source_id")
    Dim APid As String = AllowedPermission.GetAttribute("id")
    Dim oldIsDefaultVal As String = ""

    Dim innDB As InnovatorDatabase = InnDatabase
    Dim sql As String = " SELECT is_default FROM " & _
                         InnDatabase.GetTableName("ALLOWED_PERMISSION") & _
                         " WHERE id='" & SqlQuote(APid) & _
                         "'"

    Dim ids As InnovatorDataSet = innDB.ExecuteSelect(sql)
    If ids.Eof Then
      ids.Close()
      Dim errs As String = CCO.ErrorLookup.Lookup("BeforeAllowedPermissionUpdate_PermWithIDNotFound", APid)
      SetErrorMessage(errorDom, _
                      1, _
                      errs, _
                      "UpdateItem: BeforeAllowedPermissionUpdate: " & _
                      "Allowed Permission with id '" & APid & _
                      "' is not found in the DB.")
      Return
    End If

    oldIsDefaultVal = CType(ids(0), String)
    ids.Close()
    innDB = Nothing

    ' updating lists if "is_default" field been changed
    If (newIsDefaultVal = "1" And oldIsDefaultVal = "0") Then
      CCO.Transaction.TransactionAddPermissionToCheck(sourceId, "1")
    End If
    If (newIsDefaultVal = "0" And oldIsDefaultVal = "1") Then
      CCO.Transaction.TransactionAddPermissionToCheck(sourceId, "0")
    End If

  End Sub

  ''' <summary>
  ''' Runs after the row and its relationships are written. When the type was just made versionable,
  ''' every existing row becomes generation 1 of its own config. Grid layouts stored for this type,
  ''' and for relationship types whose related_id is this type, are then cleared if the layout item
  ''' types exist. Finally, cached RelationshipTypes that this type defines or is used in are
  ''' dropped.
  ''' </summary>
  Private Sub AfterItemTypeUpdate(ByVal ItemTypeID As String, _
                                 ByVal makeVersionable As Boolean, _
                                 ByRef errorDom As XmlDocument)

    errorDom.LoadXml("<empty />")
    Dim innDB As InnovatorDatabase = InnDatabase

    If makeVersionable Then
      Dim sql As String = " SELECT instance_data  FROM " & _
                          InnDatabase.GetTableName("ITEMTYPE") & _
                          " WHERE id='" & _
                          SqlQuote(ItemTypeID) & "'"
      Dim ids As InnovatorDataSet = innDB.ExecuteSelect(sql)
      Dim InstDataName As String = InnDatabase.GetTableName(CType(ids("instance_data"), String))
      ids.Close()
      ' There is no WHERE clause, so every row of the table gets config_id=id and generation '1'.
      sql = "UPDATE " & InstDataName & " SET config_id=id, generation='1'"
      innDB.ExecuteSQL(sql)
    End If

    'Clear grid layouts for the changed item type
    Dim sql_clearGrid = ""

    ' clear Core_ItemGridLayout table
    If (Not CCO.Cache.GetItemTypeFromCache("Core_ItemGridLayout", "name") Is Nothing) Then
      sql_clearGrid = " UPDATE " & _
        InnDatabase.GetTableName("core_itemgridlayout") & _
        " SET search_vis = NULL, col_order = NULL, col_widths = NULL " & _
        " WHERE item_type_id = '" & SqlQuote(ItemTypeID) & "'"
    End If
    ' clear Core_RelGridLayout table
    If (Not CCO.Cache.GetItemTypeFromCache("Core_RelGridLayout", "name") Is Nothing) Then
      ' Both layout updates are joined with ';' and sent as one batch. Nothing is sent when
      ' neither layout item type exists.
      If sql_clearGrid.Length > 0 Then
        sql_clearGrid += ";"
      End If
      sql_clearGrid = sql_clearGrid & " UPDATE " & _
        InnDatabase.GetTableName("core_relgridlayout") & _
        " SET col_order = NULL, col_widths = NULL, search_vis = NULL " & _
        " WHERE rel_type_id IN (SELECT id FROM " & _
        InnDatabase.GetTableName("RELATIONSHIPTYPE") & _
        " WHERE related_id = (SELECT id FROM " & _
        InnDatabase.GetTableName("ITEMTYPE") & _
        " WHERE id = '" & SqlQuote(ItemTypeID) & "'))"
    End If
    If sql_clearGrid.Length > 0 Then
      innDB.ExecuteSQL(sql_clearGrid)
    End If

    ' Ids are gathered from both cache lists first and cleared afterwards, so no entry is removed
    ' while those lists are still being enumerated.
    Dim RelationshipTypes As Stack = New Stack
    Dim relTypes As IEnumerable = CCO.Cache.GetRelListFromCache(ItemTypeID, True)
    For Each reltype As XmlElement In relTypes
      RelationshipTypes.Push(reltype.GetAttribute("id"))
    Next
    For Each reltype As XmlElement In CCO.Cache.GetUsedasRelFromCache(ItemTypeID)
      RelationshipTypes.Push(reltype.GetAttribute("id"))
    Next
    Do While RelationshipTypes.Count > 0
      CCO.Cache.ClearCachedItem("RelationshipType", CType(RelationshipTypes.Pop(), String))
    Loop

  End Sub

  ''' <summary>
  ''' Only resets errorDom, so the caller's fault check after the After hooks passes for
  ''' RelationshipType.
  ''' </summary>
  Private Sub AfterRelationshipTypeUpdate(ByVal id As String, _
                                          ByRef errorDom As XmlDocument)
    errorDom.LoadXml("<empty />")
  End Sub

  ''' <summary>
  ''' Finds the owning ItemType through the property's source_id and drops its cached property list.
  ''' When BeforePropertyUpdate flagged rebuild_keyed_name, it rebuilds keyed names for that type; a
  ''' type not in the cache gives code 1.
  ''' </summary>
  Private Sub AfterPropertyUpdate(ByRef propertyID As String, _
                                  ByVal AfterUpdateKeys As Hashtable, _
                                  ByRef errorDom As XmlDocument)
    errorDom.LoadXml("<empty />")
    Dim innDB As InnovatorDatabase = InnDatabase

    ' get newID
    Dim sql As String = " SELECT source_id  FROM " & _
                       InnDatabase.GetTableName("PROPERTY") & _
                       " WHERE id='" & _
                       SqlQuote(propertyID) & _
                       "'"
    Dim ids As InnovatorDataSet = innDB.ExecuteSelect(sql)

    Dim newID As String = CType(ids("source_id"), String)
    ids.Close()
    ids = Nothing
    CCO.Cache.ClearPropertiesInCache(newID)
    If Not IsNothing(AfterUpdateKeys) AndAlso AfterUpdateKeys.Contains("rebuild_keyed_name") AndAlso AfterUpdateKeys.Contains("rebuild_keyed_name") Then
      Dim it As XmlElement = CCO.Cache.GetItemTypeFromCache(newID, "id")
      If (IsNothing(it)) Then
        Dim errorResult As String = CCO.ErrorLookup.Lookup("UpdateItem_ItemTypeWithIDNotFound", newID)
        SetErrorMessage(errorDom, _
                        1, _
                        errorResult, _
                        "GetItemTypeFromCache of id " & newID & " returned Nothing")
        Return
      End If
      Dim tempDom As XmlDocument = CCO.XML.CreateXMLDocument()
      ' RebuildKeyedName receives the type name as the text of an <ItemTypes> element. A fault
      ' from it is re-set as code 1.
      tempDom.LoadXml("<ItemTypes>" & it.GetAttribute("name") & "</ItemTypes>")
      CCO.DB.RebuildKeyedName(tempDom, errorDom)
      If CCO.XML.HasFault(errorDom, False) Then
        CCO.XML.SetErrorMessage(errorDom, 1, CCO.XML.GetFaultDetails(errorDom), CCO.XML.GetFaultString(errorDom))
        Return
      End If
    End If

  End Sub

  ' doubles single quotes so that a value can be placed inside a SQL string literal
  Private Shared Function SqlQuote(ByVal value As String) As String
    ' Example: O'Neil becomes O''Neil, which the single-quoted SQL literals above read back as
    ' O'Neil.
    Return Replace(value, "'", "''")
  End Function

#End Region

End Class
