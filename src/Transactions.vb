' Queues deferred transaction work and runs it later: post-methods, promote-email candidates,
' workflow emails, relationship-count checks and default-permission checks. Each queue is a
' per-instance Hashtable or ArrayList that stays Nothing until its Add method first runs. The
' execute, send and check methods drain these queues, and the two send methods set their queue
' back to Nothing when done. TransactionExecutePostMethods calls TransactionAddPromoteEmail after
' each successful method, so it has to run before TransactionSendPromoteEmails if those emails are
' to go out. TransactionCheckItemsRelationships reports the first failed rule into outDom and
' returns False.
Imports System.Xml

Partial Public Class Transaction
  Inherits CCProxy

  ''' <summary>
  ''' Keyed by transactionPostMethodsCount; each value is a four-element array {xml, action,
  ''' newStateID, transitionID}, read by index in TransactionExecutePostMethods.
  ''' </summary>
  Private transactionPostMethodsDict As Hashtable = Nothing
  ''' <summary>
  ''' Keyed "stateID:transID:itemId"; each value is the OuterXml of the item as fetched when it was
  ''' queued.
  ''' </summary>
  Private transactionPromoteEmailsDict As Hashtable = Nothing
  ''' <summary>
  ''' Keyed "source_id:relationshipTypeName"; each value is the source item type name, used only in
  ''' error messages.
  ''' </summary>
  Private transactionRelsToCheckDict As Hashtable = Nothing
  ''' <summary>
  ''' Keyed "source_id:ItemtypeName"; each value is a running tally, stored as a string, of the
  ''' is_default flags reported for that key.
  ''' </summary>
  Private transactionPermissionsToCheckDict As Hashtable = Nothing
  Private WorkflowEmailsList As ArrayList = Nothing
  ''' <summary>
  ''' This counter is never reset, even after the post-method table is cleared, so keys keep
  ''' increasing across batches and sorting them restores insertion order.
  ''' </summary>
  Private transactionPostMethodsCount As Long = 0

#Region " Constructors "
  Public Sub New(ByRef callContext As CallContext)
    MyBase.New(callContext)
  End Sub
#End Region

#Region " TransactionAddPostMethod "
  ''' <summary>
  ''' Queues a method for TransactionExecutePostMethods, which replays the queued methods in the
  ''' order they were added.
  ''' </summary>
  Public Sub TransactionAddPostMethod(ByRef xml As String, ByRef action As String, ByRef newStateID As String, ByRef transitionID As String)

    If IsNothing(transactionPostMethodsDict) Then
      transactionPostMethodsDict = New Hashtable
    End If
    ' assign artificial key to insure uniquness in order to be able to detect 
    ' methods sequence order and build hash correctly
    transactionPostMethodsCount += 1
    ' New String(3) creates four elements, indices 0 to 3. The Long key gives each call its own
    ' entry, so the same xml can be queued twice.
    transactionPostMethodsDict.Add(transactionPostMethodsCount, New String(3) {xml, action, newStateID, transitionID})

  End Sub
#End Region

#Region " TransactionAddPromoteEmail "
  ''' <summary>
  ''' Queues an item for promote emails only when its transition or state has at least one email
  ''' row. It returns False only when an email item type is missing from the cache or the item fetch
  ''' faults; otherwise it returns True, even when nothing was queued.
  ''' </summary>
  Public Function TransactionAddPromoteEmail(ByRef stateID As String, ByRef transID As String, ByRef reqXML As String) As Boolean
    Dim relSql As String
    Dim relRS As InnovatorDataSet
    Dim stateSql As String
    Dim stateRS As InnovatorDataSet
    Dim hasEmails As Boolean = False

    If IsNothing(transactionPromoteEmailsDict) Then
      transactionPromoteEmailsDict = New Hashtable
    End If
    ' First check if the state of transition have email defined and continue only if there is at least one of them
    '	and add postMethodsList only if state of transitions have emails defined
    If transID.Length > 0 Then
      ' The email table name comes from the item type's instance_data attribute, so a missing
      ' cache entry means the check cannot run at all.
      Dim EmailItemType As XmlElement = GetItemTypeFromCache("Transition EMail", "name")
      If IsNothing(EmailItemType) Then
        Return False
      End If
      Dim EmailsTableName As String = InnDatabase.GetTableName(EmailItemType.GetAttribute("instance_data"))
      ' Only the existence of a row matters; the id values are never read.
      relSql = "SELECT id FROM " & EmailsTableName & " WHERE source_id='" & Replace(transID, "'", "''") & "'"
      relRS = InnDatabase.ExecuteSelect(relSql)
      If Not relRS.Eof Then
        hasEmails = True
      End If
      relRS.Close()
    End If
    ' State emails are looked up only when the transition had none, so one email row is enough to
    ' queue the item.
    If stateID.Length > 0 And Not hasEmails Then
      Dim EmailItemType As XmlElement = GetItemTypeFromCache("State EMail", "name")
      If IsNothing(EmailItemType) Then
        Return False
      End If
      Dim EmailsTableName As String = InnDatabase.GetTableName(EmailItemType.GetAttribute("instance_data"))
      stateSql = "SELECT id FROM " & EmailsTableName & " WHERE source_id='" & Replace(stateID, "'", "''") & "'"
      stateRS = InnDatabase.ExecuteSelect(stateSql)
      If Not stateRS.Eof Then
        hasEmails = True
      End If
      stateRS.Close()
    End If
    If hasEmails Then
      Dim inDom As XmlDocument = CreateXMLDocument
      Dim outDom As XmlDocument = CreateXMLDocument
      Dim keyName As String
      Dim responceXML As XmlElement
      ' reqXML must be a get request that ProcessGetItem can run; the fetched item, not the
      ' request, is what gets queued.
      inDom.LoadXml(reqXML)
      CCO.GetItem.ProcessGetItem(inDom, outDom)
      If HasFault(outDom, False) Then
        Return False
      End If
      responceXML = CCO.XML.GetResponseItem(outDom)
      ' With state "S1", transition "T1" and item "I1" the key is "S1:T1:I1"; with no transition
      ' it is "S1::I1".
      keyName = stateID & ":" & transID & ":" & responceXML.GetAttribute("id")
      ' Queuing the same key again replaces the stored XML, so the most recently fetched copy of
      ' the item is the one used.
      If transactionPromoteEmailsDict.Contains(keyName) Then
        transactionPromoteEmailsDict.Remove(keyName)
      End If
      transactionPromoteEmailsDict.Add(keyName, responceXML.OuterXml)
    End If

    Return True
  End Function
#End Region

#Region " AddWorkflowEmail "
  ''' <summary>
  ''' Stores the Hashtable itself, so TransactionSendWorkflowEmails reads its values as they are at
  ''' send time. It expects the keys identityName, subject, PlainBody, HtmlBody and FromUser.
  ''' </summary>
  Friend Sub AddWorkflowEmail(ByVal emailPropsDict As Hashtable)
    If IsNothing(WorkflowEmailsList) Then
      WorkflowEmailsList = New ArrayList
    End If
    WorkflowEmailsList.Add(emailPropsDict)
  End Sub
#End Region

#Region " TransactionAddRelToCheck "
  ''' <summary>
  ''' Records a relationship type to be counted on a source item at check time. The key is
  ''' "source_id:relationshipTypeName", and the check later splits it on ":".
  ''' </summary>
  Public Sub TransactionAddRelToCheck(ByRef source_id As String, ByRef sourceItemTypeName As String, ByRef relationshipTypeName As String)

    If IsNothing(transactionRelsToCheckDict) Then
      transactionRelsToCheckDict = New Hashtable
    End If
    Dim Id As String = source_id & ":" & relationshipTypeName
    ' For a duplicate pair the first sourceItemTypeName is kept and later ones are ignored.
    If Not transactionRelsToCheckDict.Contains(Id) Then
      transactionRelsToCheckDict.Add(Id, sourceItemTypeName)
    End If

  End Sub
#End Region

#Region " TransactionAddPermissionToCheck "
  ''' <summary>
  ''' Keeps a per-item-type tally of is_default flags: "1" adds one and any other value subtracts
  ''' one, so added and removed defaults can cancel out within one transaction.
  ''' </summary>
  Public Sub TransactionAddPermissionToCheck(ByRef source_id As String, ByRef is_default As String)
    If IsNothing(transactionPermissionsToCheckDict) Then
      transactionPermissionsToCheckDict = New Hashtable
    End If
    'name should look like: "509E892B854211D69EFE000629ECAC18:Action"
    Dim Id As String

    Dim rs As InnovatorDataSet
    Dim sql As String
    Dim ItemtypeName As String
    ' Looks up the item type name for the key; when no ItemType row matches, the id itself is used
    ' as the name.
    sql = " SELECT name " & " FROM " & InnDatabase.GetTableName("ITEMTYPE") & " WHERE id='" & Replace(source_id, "'", "''") & "'"
    rs = InnDatabase.ExecuteSelect(sql)
    If rs.Eof() Then
      ItemtypeName = source_id
    Else
      ItemtypeName = rs("name")
    End If
    rs.Close()
    rs = Nothing
    Id = source_id & ":" & ItemtypeName
    ' The first call stores is_default as given. For example, calls with "1", "1" and then "0"
    ' leave the tally at "1", then "2", then "1".
    If Not transactionPermissionsToCheckDict.Contains(Id) Then
      transactionPermissionsToCheckDict.Add(Id, is_default)
    Else
      Dim is_default_value As Short = transactionPermissionsToCheckDict(Id)
      If (is_default = "1") Then
        transactionPermissionsToCheckDict(Id) = CStr(is_default_value + 1)
      Else
        transactionPermissionsToCheckDict(Id) = CStr(is_default_value - 1)
      End If
    End If

  End Sub
#End Region

#Region " TransactionExecutePostMethods "
  ''' <summary>
  ''' Replays the queued post-methods in the order they were added, each in its own nested
  ''' transaction. Successful methods have their item refetched and queued for promote emails;
  ''' failed methods are rolled back, and the loop carries on to the remaining methods.
  ''' </summary>
  Public Sub TransactionExecutePostMethods()
    If IsNothing(transactionPostMethodsDict) Then
      ' we don't have post methods at all
      Exit Sub
    End If
    ' we have post methods list
    Dim inDom As XmlDocument = CreateXMLDocument
    Dim outDom As XmlDocument = CreateXMLDocument
    Dim hasErrors As Boolean = False
    Dim tmpItemToApply As XmlElement
    Dim curKey As Long
    Dim newState As String
    Dim TransitionId As String
    Dim faultDetails As String = ""

    outDom.LoadXml("<Item />")

    CCO.DB.InnDatabase = CCO.DB.GetDatabase
    ' Hashtable key order is unspecified; sorting the Long counter keys restores the order in
    ' which TransactionAddPostMethod was called.
    Dim sortedKeys As New ArrayList(transactionPostMethodsDict.Keys)
    sortedKeys.Sort()
    For Each curKey In sortedKeys
      ' execute all methods and add produced E-Mails' info to common list
      inDom.LoadXml(CType(transactionPostMethodsDict.Item(curKey), String())(0))
      tmpItemToApply = inDom.SelectSingleNode("//Item")
      If Not IsNothing(tmpItemToApply) Then
        ' The queued action overrides whatever action the stored xml carried.
        tmpItemToApply.SetAttribute("action", CType(transactionPostMethodsDict.Item(curKey), String())(1))
      End If
      ' before applying method we should start one more transaction ( nested one ),
      ' in order to provide getting information about promote emails etc.
      InnDatabase.BeginTransaction()
      CCO.ApplyItem.ApplyMethod(inDom, outDom)
      If Not IsNothing(outDom.SelectSingleNode("/Envelope/Body/Fault")) Then
        InnDatabase.RollbackTransaction()
        hasErrors = True
        ' Only the most recent fault's details are kept, so with several failures only the last
        ' one is reported.
        faultDetails = GetFaultDetails(outDom)
      Else
        InnDatabase.CommitTransaction()
        ' Index 2 is the new state and index 3 is the transition, matching the array built in
        ' TransactionAddPostMethod.
        newState = CType(transactionPostMethodsDict.Item(curKey), String())(2)
        TransitionId = CType(transactionPostMethodsDict.Item(curKey), String())(3)
        ' we should refetch promoted item in order to reflect changes done by method
        GetSingleItem(tmpItemToApply.GetAttribute("type"), tmpItemToApply.GetAttribute("id"), inDom)

        ' A failed refetch stops processing right away, unlike a method fault, which only marks
        ' hasErrors.
        If Me.HasFault(inDom, False) Then
          SendErrorAndStop("Alert", 1, "GetItem(" & tmpItemToApply.GetAttribute("type") & "(" & tmpItemToApply.GetAttribute("id") & ") failed (" & GetFaultDetails(inDom) & ")")
          Exit Sub
        End If
        tmpItemToApply = GetResponseItem(inDom)
        ' Queues the item's current state for promote emails; the Boolean result is ignored here.
        TransactionAddPromoteEmail(newState, TransitionId, tmpItemToApply.OuterXml)
      End If

    Next
    If hasErrors Then
      ' The error is raised after all methods have run, so successful ones have already been
      ' committed and queued for emails.
      SendErrorAndStop("Alert", 1, faultDetails)
    End If
    ' Clearing the table means a repeated call does nothing until new methods are queued.
    transactionPostMethodsDict = Nothing
  End Sub
#End Region

#Region " TransactionSendPromoteEmails "
  ''' <summary>
  ''' Sends email for every queued promote entry, first to the transition's distributions and then
  ''' to the state's distributions, then clears the queue.
  ''' </summary>
  Public Sub TransactionSendPromoteEmails()
    If IsNothing(transactionPromoteEmailsDict) Then
      Exit Sub
    End If
    ' The pattern is greedy, so it splits correctly only when the item ids contain no colons.
    ' Group 3, the item id, is not used, because the item XML is taken from the table value.
    Dim regex As New System.Text.RegularExpressions.Regex("(.*):(.*):(.*)")
    Dim matches As System.Text.RegularExpressions.MatchCollection
    Dim match As System.Text.RegularExpressions.Match
    Dim stateId As String
    Dim transitionId As String
    Dim keyName As String
    Dim Body As String
    Dim HtmlBody As String
    Dim fromUser As String
    Dim newItemDom As String
    Dim inDom As XmlDocument = CreateXMLDocument
    Dim outDom As XmlDocument = CreateXMLDocument
    Dim outDomUser As XmlDocument = CreateXMLDocument
    Dim inDomUser As XmlDocument = CreateXMLDocument
    Dim ResultElem As XmlElement
    Dim DistributionElem As XmlElement
    Dim ResultNodes As XmlNodeList
    Dim DistributionNodes As XmlNodeList
    Dim IdentityName As String
    Dim IdentityId As String
    Dim itemtypename As String
    Dim subjectValue As String

    For Each keyName In transactionPromoteEmailsDict.Keys()
      ' For the key "S1::I1", group 1 is "S1" and group 2 is empty, so transition emails are
      ' skipped and only state emails are looked up.
      matches = regex.Matches(keyName)
      match = matches.Item(0)
      stateId = match.Groups(1).Value
      transitionId = match.Groups(2).Value

      ' if transition has emails - get them
      '	there may be many records on output
      If transitionId.Length > 0 Then
        ' The id is placed into the XML unescaped, and the select asks for the related email item
        ' along with of_itemtype.
        inDom.LoadXml("<Item type='Transition EMail' select='related_id, of_itemtype'>" & "<source_id>" & transitionId & "</source_id></Item>")
        GetItem(inDom, outDom)
        If Not HasFault(outDom, False) Then
          ResultNodes = outDom.SelectNodes("/Envelope/Body/Result/Item[@type='Transition EMail']")
          If ResultNodes.Count > 0 Then
            newItemDom = CType(transactionPromoteEmailsDict.Item(keyName), String)
            ' inDom now holds the queued item rather than the query. The item's typeId filters
            ' emails, feeds text substitution and resolves system identities.
            inDom.LoadXml(newItemDom)
            ' loop thru all emails
            For Each ResultElem In ResultNodes
              If Not IsNothing(ResultElem.SelectSingleNode("related_id/Item")) Then
                IdentityName = "" ' Identity name
                itemtypename = GetItemProperty(ResultElem, "of_itemtype")
                ' An email with no of_itemtype applies to any item type; otherwise it must match
                ' the item's typeId attribute.
                If itemtypename = "" Or itemtypename = inDom.DocumentElement.GetAttribute("typeId") Then
                  subjectValue = GetItemProperty(ResultElem, "related_id/Item/subject")
                  Body = GetItemProperty(ResultElem, "related_id/Item/body_plain")
                  HtmlBody = GetItemProperty(ResultElem, "related_id/Item/body_html")
                  fromUser = GetItemProperty(ResultElem, "related_id/Item/from_user")
                  ' from_user holds a user id, which is swapped for that user's login_name. If the
                  ' lookup faults, the raw id is passed on as the sender.
                  inDomUser.LoadXml("<AML><Item type='User' action='get' select='login_name'>" & "<id>" & fromUser & "</id></Item></AML>")
                  GetItem(inDomUser, outDomUser)
                  If Not HasFault(outDomUser, False) Then
                    fromUser = outDomUser.SelectSingleNode("Envelope/Body/Result/Item/login_name").InnerText
                  End If


                  'actual parsing;
                  If subjectValue <> "" Then subjectValue = CCO.Transformation.Substitution1(subjectValue, True, "Item", inDom.DocumentElement)
                  If Body <> "" Then Body = CCO.Transformation.Substitution1(Body, True, "Item", inDom.DocumentElement)
                  If HtmlBody <> "" Then HtmlBody = CCO.Transformation.Substitution1(HtmlBody, True, "Item", inDom.DocumentElement)

                  ' distributions are used to get list of email recipients
                  ' only here we can find out who will receive this e-mails
                  IdentityId = GetItemProperty(ResultElem, "id")
                  ' outDomUser is reused as the request document here. Distributions hang off the
                  ' email row's id, not off the transition.
                  outDomUser.LoadXml("<Item type='Transition Distribution' select='related_id'>" & "<source_id>" & IdentityId & "</source_id></Item>")
                  GetItem(outDomUser, outDom)
                  If Not HasFault(outDom, False) Then
                    DistributionNodes = outDom.SelectNodes("/Envelope/Body/Result/Item[@type='Transition Distribution']")
                    For Each DistributionElem In DistributionNodes
                      IdentityName = GetItemProperty(DistributionElem, "related_id/Item/name")
                      ' These three names are roles, and GetSystemIdentity turns each into the
                      ' actual identity for this item.
                      If IdentityName = "Creator" Or IdentityName = "Owner" Or IdentityName = "Manager" Then
                        IdentityName = CCO.Utilities.GetSystemIdentity(IdentityName, inDom.DocumentElement)
                      End If
                      ' One email is sent per distribution row, so a role listed twice sends the
                      ' same message twice.
                      CCO.Email.SendEmailToIdentityEx(IdentityName, subjectValue, Body, HtmlBody, fromUser)
                    Next
                  End If
                End If
              End If
            Next
          End If
        End If
      End If

      ' if state has emails - get them
      '	there may be many records on output
      inDom.LoadXml("<Item type='State EMail' select='related_id, of_itemtype'>" & "<source_id>" & stateId & "</source_id></Item>")
      GetItem(inDom, outDom)
      If Not HasFault(outDom, False) Then
        ResultNodes = outDom.SelectNodes("/Envelope/Body/Result/Item[@type='State EMail']")
        If ResultNodes.Count > 0 Then
          newItemDom = CType(transactionPromoteEmailsDict.Item(keyName), String)
          inDom.LoadXml(newItemDom)
          ' loop thru all emails
          For Each ResultElem In ResultNodes
            If Not IsNothing(ResultElem.SelectSingleNode("related_id/Item")) Then
              IdentityName = "" ' Identity name
              itemtypename = GetItemProperty(ResultElem, "of_itemtype")
              If itemtypename = "" Or itemtypename = inDom.DocumentElement.GetAttribute("typeId") Then
                subjectValue = GetItemProperty(ResultElem, "related_id/Item/subject")
                Body = GetItemProperty(ResultElem, "related_id/Item/body_plain")
                HtmlBody = GetItemProperty(ResultElem, "related_id/Item/body_html")
                fromUser = GetItemProperty(ResultElem, "related_id/Item/from_user")
                inDomUser.LoadXml("<AML><Item type='User' action='get' select='login_name'>" & "<id>" & fromUser & "</id></Item></AML>")
                GetItem(inDomUser, outDomUser)
                If Not HasFault(outDomUser, False) Then
                  fromUser = outDomUser.SelectSingleNode("Envelope/Body/Result/Item/login_name").InnerText
                End If
                'actual parsing;
                If subjectValue <> "" Then subjectValue = CCO.Transformation.Substitution1(subjectValue, True, "Item", inDom.DocumentElement)
                If Body <> "" Then Body = CCO.Transformation.Substitution1(Body, True, "Item", inDom.DocumentElement)
                If HtmlBody <> "" Then HtmlBody = CCO.Transformation.Substitution1(HtmlBody, True, "Item", inDom.DocumentElement)
                ' distributions are used to get list of email recipients
                ' only here we can find out who will receive this e-mails
                IdentityId = GetItemProperty(ResultElem, "id")
                ' This mirrors the transition branch, but uses State Distribution rows tied to the
                ' State EMail row's id.
                outDomUser.LoadXml("<Item type='State Distribution' select='related_id'>" & "<source_id>" & IdentityId & "</source_id></Item>")
                GetItem(outDomUser, outDom)
                If Not HasFault(outDom, False) Then
                  DistributionNodes = outDom.SelectNodes("/Envelope/Body/Result/Item[@type='State Distribution']")
                  For Each DistributionElem In DistributionNodes
                    IdentityName = GetItemProperty(DistributionElem, "related_id/Item/name")
                    If IdentityName = "Creator" Or IdentityName = "Owner" Or IdentityName = "Manager" Then
                      IdentityName = CCO.Utilities.GetSystemIdentity(IdentityName, inDom.DocumentElement)
                    End If
                    CCO.Email.SendEmailToIdentityEx(IdentityName, subjectValue, Body, HtmlBody, fromUser)
                  Next
                End If


              End If
            End If
          Next
        End If
      End If
    Next
    ' Reset only after every key has been processed, so a repeated call sends nothing until new
    ' entries are queued.
    transactionPromoteEmailsDict = Nothing
  End Sub
#End Region

#Region " TransactionSendWorkflowEmails "
  ''' <summary>
  ''' Sends each queued workflow email as stored, with no substitution or lookups, then clears the
  ''' list.
  ''' </summary>
  Public Sub TransactionSendWorkflowEmails()
    If IsNothing(WorkflowEmailsList) Then
      ' we don't have workflow methods at all
      Exit Sub
    End If
    Dim emailPropsDict As Hashtable
    Dim fromUser As String
    Dim htmlBody As String
    Dim body As String
    Dim subject As String
    Dim identityName As String

    For Each emailPropsDict In WorkflowEmailsList
      identityName = CType(emailPropsDict("identityName"), String)
      subject = CType(emailPropsDict("subject"), String)
      body = CType(emailPropsDict("PlainBody"), String)
      htmlBody = CType(emailPropsDict("HtmlBody"), String)
      fromUser = CType(emailPropsDict("FromUser"), String)

      CCO.Email.SendEmailToIdentityEx(identityName, subject, body, htmlBody, fromUser)
    Next

    ' Clearing the list prevents the same emails from being sent again on a repeated call.
    WorkflowEmailsList = Nothing
  End Sub
#End Region

#Region " TransactionCheckItemsRelationships "
  ''' <summary>
  ''' Validates the queued relationship counts against exclusion rules and the min_occurs and
  ''' max_occurs limits, then checks that at most one default allowed permission exists. On the
  ''' first violation it writes an error with code 2 to 5 into outDom and returns False; it returns
  ''' True only when every check passes.
  ''' </summary>
  Public Function TransactionCheckItemsRelationships(ByRef outDom As XmlDocument) As Boolean
    Dim Db As InnovatorDatabase = InnDatabase
    If Not IsNothing(transactionRelsToCheckDict) Then
      Dim IdKeyArray() As String
      Dim IdKey As String
      Dim sql As String
      Dim rs As InnovatorDataSet
      Dim relationshipTypeName As String
      Dim sourceId As String
      Dim relationshipsDict As New Hashtable
      Dim relationshipArraysDict As New Hashtable
      Dim relationShipArray()() As String
      Dim relationshipCount As Int32
      Dim relationshipTypesTableName As String
      Dim itemtypesTableName As String
      Dim RelationshipsTableName As String
      Dim ExclusionsTableName As String
      Dim currentRelationshipArray()() As String
      Dim currentRelationshipName As String
      Dim errorMessage As String
      Dim is_okay As Boolean
      Dim relCountSql As String
      Dim exclusiveCountSql As String
      Dim relCount As Int64
      Dim exclusiveRelCount As Int64
      Dim relatedItemtypeName As String
      Dim relationshipTypeID As String
      Dim relTypeNode As XmlElement
      Dim min_occurs As String
      Dim max_occurs As String
      Dim i As Int32
      Dim currentRelationshipArrayElement() As String
      Dim errorBrief As String

      relationshipTypesTableName = InnDatabase.GetTableName("RelationshipType")
      itemtypesTableName = InnDatabase.GetTableName("ItemType")
      ExclusionsTableName = InnDatabase.GetTableName("Exclusion")

      For Each IdKey In transactionRelsToCheckDict.Keys()
        IdKeyArray = Split(IdKey, ":")
        sourceId = IdKeyArray(0)
        relationshipTypeName = IdKeyArray(1)

        'if Item itsef is been deleting - do not check it's relationships
        If CCO.ItemMethods.allDeletedIds.Contains(sourceId) Then
          Continue For
        End If
        ' The fallback "Item" appears only in error messages and has no effect on the counts.
        relatedItemtypeName = transactionRelsToCheckDict.Item(IdKey)
        If relatedItemtypeName = "" Then
          relatedItemtypeName = "Item"
        End If
        relTypeNode = CCO.Cache.GetRelTypeFromCache(relationshipTypeName, "name")
        If IsNothing(relTypeNode) Then
          ' A missing relationship type is treated as a damaged cache and raised through
          ' SendErrorAndStop.
          SendErrorAndStop("Alert", 1, "Either RelationshipTypes cache or ItemType " & relationshipTypeName & " is damaged")
        End If
        relationshipTypeID = relTypeNode.GetAttribute("id")
        currentRelationshipName = ""
        If relTypeNode.HasAttribute("parent_itemtype_name") Then
          currentRelationshipName = relTypeNode.GetAttribute("parent_itemtype_name")
        End If

        min_occurs = ""
        If relTypeNode.HasAttribute("min_occurs") Then min_occurs = relTypeNode.GetAttribute("min_occurs")
        max_occurs = ""
        If relTypeNode.HasAttribute("max_occurs") Then max_occurs = relTypeNode.GetAttribute("max_occurs")
        RelationshipsTableName = InnDatabase.GetTableName(relTypeNode.GetAttribute("instance_data"))
        ' The array always keeps one unused slot at the end; with no exclusions it is a single
        ' empty slot and relationshipCount stays 0.
        ReDim relationShipArray(0)
        relationshipCount = 0

        'before processing each item check if we have computed array of it's exclusive relationships
        If Not relationshipArraysDict.Contains(relationshipTypeName) Then
          ' we don't have such an array so we have to compute it
          sql = " SELECT DISTINCT rt.name name, it.instance_data instance_data " & " FROM " & relationshipTypesTableName & " rt, " & itemtypesTableName & " it " & " WHERE rt.relationship_id = it.id " &
                "   AND rt.id IN (SELECT related_id id " & "                 FROM " & ExclusionsTableName & "                 WHERE source_id = '" & Replace(relationshipTypeID, "'", "''") & "'" &
                " AND related_id != source_id " & "                 UNION " & "                 SELECT source_id id " & "                 FROM " & ExclusionsTableName & "                 WHERE related_id = '" & Replace(relationshipTypeID, "'", "''") & "'" &
                " AND related_id != source_id                 )" & " ORDER BY rt.name"
          ' Finds the relationship types paired with this one in the Exclusion table in either
          ' direction, ignoring self-pairs, along with each type's instance table.
          rs = Db.ExecuteSelect(sql)
          'build array of Tables related to just requested one if any
          While Not rs.Eof
            relationshipCount = relationshipCount + 1
            ' Growing to relationshipCount leaves the trailing slot empty. With two exclusions,
            ' slots 0 and 1 are filled, slot 2 is Nothing, and UBound is 2.
            ReDim Preserve relationShipArray(relationshipCount)
            relationShipArray(relationshipCount - 1) = New String() {rs("name"), InnDatabase.GetTableName(rs("instance_data"))}
            rs.MoveNext()
          End While
          rs.Close()
          rs = Nothing
          ' The exclusion list is cached per relationship type name only for this call, so several
          ' source items sharing a type query it once.
          relationshipArraysDict.Add(relationshipTypeName, relationShipArray)
          currentRelationshipArray = relationShipArray
        Else
          currentRelationshipArray = CType(relationshipArraysDict.Item(relationshipTypeName), String()())
          ' Because of the trailing empty slot, UBound equals the number of filled entries, which
          ' matches what the compute branch counted.
          relationshipCount = UBound(currentRelationshipArray, 1)
        End If
        'check if we have relationships deeper then one level
        'count relationships on level 1
        relCountSql = " SELECT count(*) " & " FROM " & RelationshipsTableName & " WHERE source_id='" & Replace(sourceId, "'", "''") & "'"
        ' relCount is the number of rows of the checked relationship type whose source is this
        ' item.
        rs = Db.ExecuteSelect(relCountSql)
        relCount = CType(rs(0), Int64)
        rs.Close()
        rs = Nothing

        is_okay = True
        If relationshipCount = 0 Then
          is_okay = True
        Else
          'count subsequent level relationstips
          For i = 0 To relationshipCount - 1
            currentRelationshipArrayElement = currentRelationshipArray(i)
            exclusiveCountSql = " SELECT count(*) " & " FROM " & currentRelationshipArrayElement(1) & " WHERE source_id = '" & Replace(sourceId, "'", "''") & "'"
            rs = Db.ExecuteSelect(exclusiveCountSql)
            ' exclusiveRelCount counts rows of the excluded relationship type on the same source
            ' item.
            exclusiveRelCount = CType(rs(0), Int64)
            rs.Close()
            rs = Nothing
            If exclusiveRelCount > 0 Then
              'check that both levels starting countiing from parent relationship are NOT disjointed, otherwise throw error
              If relCount > 0 Then
                ' Rows of both mutually exclusive types on one item are a hard error, code 2,
                ' regardless of min_occurs or max_occurs.
                errorMessage = CCO.ErrorLookup.Lookup("TransactionCheckItemsRelationships_InternalError")

                SetErrorMessage(outDom, 2, errorMessage, _
                "Transaction: TransactionCheckItemsRelationships: Both " & relationshipTypeName & " (count:" & CType(relCount, String) & ") and " & currentRelationshipArrayElement(0) & " (count:" & CType(exclusiveRelCount, String) & ") relationships present on " & _
                relatedItemtypeName & " (" & sourceId & "), but this is not allowed.")

                Exit Function
              Else
                ' An excluded type is in use while this one has no rows, so this type's min and
                ' max limits are not applied to the item.
                is_okay = False
              End If
            End If
          Next
        End If
        If is_okay Then
          'check min_occurs
          If min_occurs <> "" Then
            ' For example, with min_occurs "2" and relCount 1, the check fails with code 3.
            If CType(min_occurs, Int64) > relCount Then
              errorBrief = CCO.ErrorLookup.Lookup("TransactionCheckItemsRelationships_TooFewRels", relCount, relationshipTypeName, min_occurs)

              SetErrorMessage(outDom, 3, errorBrief, _
              "Transaction: TransactionCheckItemsRelationships: Too few relationships of type " & relationshipTypeName & " on " & relatedItemtypeName & " (" & sourceId & "). At least " & min_occurs & " needed, but only " & CType(relCount, String) & " present.")

              Exit Function
            End If
          End If


          'check max_occurs
          If max_occurs <> "" Then
            ' For example, with max_occurs "3" and relCount 4, the check fails with code 4.
            If CType(max_occurs, Int64) < relCount Then
              errorBrief = CCO.ErrorLookup.Lookup("TransactionCheckItemsRelationships_TooManyRels", relationshipTypeName, max_occurs)

              SetErrorMessage(outDom, 4, errorBrief, _
              "Transaction: TransactionCheckItemsRelationships: Too many relationships of type " & relationshipTypeName & " on " & relatedItemtypeName & " (" & sourceId & "). Maximum " & max_occurs & " allowed, but " & CType(relCount, String) & " present.")

              Exit Function
            End If
          End If
        End If
      Next
      relationshipsDict = Nothing
      relationshipArraysDict = Nothing
    End If
    If Not IsNothing(transactionPermissionsToCheckDict) Then
      Dim IdKey As String
      Dim is_default As Long
      For Each IdKey In transactionPermissionsToCheckDict.Keys()
        is_default = transactionPermissionsToCheckDict.Item(IdKey)
        ' Only keys whose running tally is above zero are checked; a net tally of zero or less
        ' skips the database query.
        If is_default > 0 Then
          Dim IdKeyArray() As String = Split(IdKey, ":")
          Dim sourceId As String = IdKeyArray(0)
          ' This part of the key is the resolved item type name, or the raw id when no ItemType
          ' row was found, and it appears only in the message.
          Dim itemTypeId As String = IdKeyArray(1)
          ' Counts the allowed permissions for this source that are marked is_default='1'.
          Dim sql As String = " SELECT count(*) " & " FROM " & InnDatabase.GetTableName("ALLOWED_PERMISSION") & " WHERE source_id='" & Replace(sourceId, "'", "''") & "' AND is_default='1'"
          Dim rs As InnovatorDataSet = Db.ExecuteSelect(sql)
          Dim exist_count As Int64 = CType(rs(0), Int64)
          rs.Close()
          ' Exactly one default is accepted; two or more produce error code 5.
          If exist_count > 1 Then
            Dim messageErrorBrief As String
            messageErrorBrief = CCO.ErrorLookup.Lookup("TransactionCheckItemsRelationships_MoreDefPerm")

            SetErrorMessage(outDom, 5, messageErrorBrief, "Transaction: TransactionCheckItemsRelationships: More then one default allowed Permission specified for '" & itemTypeId & "' ItemType.")
            Exit Function
          End If
        End If
      Next
    End If

    Db = Nothing

    Return True
  End Function
#End Region


End Class
