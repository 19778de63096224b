Option Strict Off
Option Explicit On

Imports System.Text

Partial Public Class ItemMethods : Inherits CCProxy

    'copy of files to Delete on Vault Server
    'Key = VaultURL
    'Value = Hashtable (Key = FileId, Value = FilePath )
    Private files2DeleteDict As New System.Collections.Hashtable

    ''' <summary>
    ''' Holds one entry per vault URL: the RestoreFile request envelope that DeletePhysicalFiles
    ''' builds just before it sends that vault's PrepareDeleteFile request. RestoreDeletedFiles
    ''' replays exactly these envelopes, so only vaults that reached the prepare step are restored.
    ''' Entries are added with Hashtable.Add, so adding the same vault URL a second time on one
    ''' instance raises an exception.
    ''' </summary>
    Private preDeleteFilesDict As New System.Collections.Hashtable

    ''' <summary>
    ''' The Delete pass of PurgeItem_Implementation adds each id whose row it removed, once, with
    ''' the value 1. The Contains guard stops a repeated id from raising on Add. The field is
    ''' Friend, so code elsewhere in the assembly can read the ids after a purge.
    ''' </summary>
    Friend allDeletedIds As New System.Collections.Hashtable

    ''' <summary>
    ''' Only forwards the call context to the base constructor; no field of this class is set here.
    ''' </summary>
    Sub New(ByRef callContext As Aras.Server.Core.CallContext)
        MyBase.New(callContext)
    End Sub

    ''' <summary>
    ''' Returns the right-hand side of a type-id comparison, to be appended after a column name.
    ''' Example: for ctid A with poly types B and C the result is " in ('A','B','C')". When
    ''' getPolyTypeIds returns Nothing it is " = 'A'", and an empty list gives " in ('A')".
    ''' </summary>
    Private Function polytype_ids_sql_predicate(ByVal ctid As String) As String
        'builds an sql predicate that matches the type and all its poly types
        Dim ctids As ArrayList = CCO.Cache.getPolyTypeIds(ctid)
        Dim DBType As String
        If IsNothing(ctids) Then 'backwards compatibility to types without poly types
            DBType = " = '" & ctid & "'"
        Else
            DBType = " in ('" & ctid & "'"
            Dim ptid As String
            For Each ptid In ctids
                DBType = DBType & ",'" & ptid & "'"
            Next
            DBType = DBType & ")"
        End If
        Return DBType
    End Function

    ''' <summary>
    ''' Public entry that forwards to PurgeItem. PurgeItem takes its documents ByVal, but
    ''' XmlDocument is a reference type, so the response is still written into the caller's
    ''' responseDom.
    ''' </summary>
    Public Sub Invoke_PurgeItem(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        PurgeItem(itemDom, responseDom)
    End Sub

    ''' <summary>
    ''' Forwards to DeleteItem, which already takes ByRef documents, so this wrapper adds no
    ''' behavior of its own.
    ''' </summary>
    Public Sub Invoke_DeleteItem(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        DeleteItem(itemDom, responseDom)
    End Sub

    ''' <summary>
    ''' Purges every row of the given type that the request's id or where attribute selects. Each
    ''' row goes through a lock check, then, for a User, the removal of its identities' preferences,
    ''' then PurgeItem_Implementation in Validate mode. Only if Validate reports no error does the
    ''' row get a Delete pass, using the same ItemsToDeleteIDs table. Rows are handled one at a
    ''' time, so an error on a later row leaves earlier rows already purged. Error codes 1 to 6
    ''' identify the stage that stopped.
    ''' </summary>
    Public Sub PurgeItem(ByVal inDom As System.Xml.XmlDocument, ByVal outDom As System.Xml.XmlDocument)
        Dim sql As String
        Dim tableName As String = Nothing
        ' "//Item" takes the first Item element anywhere in the document, so a bare Item and an
        ' Item wrapped in an envelope are both accepted; Items nested further down are ignored.
        Dim iNode As System.Xml.XmlElement = inDom.SelectSingleNode("//Item")
        Dim id As String
        If (iNode Is Nothing) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx_PurgeFailed")
            CCO.XML.SetErrorMessage(outDom, 1, error_message, "ItemMethods: PurgeItem: SelectSingleNode of item failed")
            Exit Sub
        End If
        id = iNode.GetAttribute("id")
        Dim where As String
        ' A non-empty id attribute wins over where. The where attribute is read only when id is
        ' empty, and it is then inserted into the SQL exactly as given.
        If id = "" Then
            where = iNode.GetAttribute("where")
            If where = "" Then
                Dim error3_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx_PurgeFailed")
                CCO.XML.SetErrorMessage(outDom, 2, error3_message, "ItemMethods: PurgeItem: GetAttribute of both id and where returned an empty string")
                Exit Sub
            End If
        Else
            ' The escaped id is shaped like a where clause, so the row selection below needs only
            ' one code path.
            where = " id='" & DB.EscapeString(id) & "'"
        End If
        Dim type As String = iNode.GetAttribute("type")
        ' The type name must match a cached ItemType. An unknown type stops with code 3 before any
        ' server event runs.
        Dim typeNode As System.Xml.XmlElement = CCO.Cache.GetItemTypeFromCache(type, "name")
        If IsNothing(typeNode) Then
            Dim error2_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx_PurgeFailed")
            CCO.XML.SetErrorMessage(outDom, 3, error2_message, "ItemMethods: PurgeItem: GetItemTypeFromCache of " & type & " returned Nothing")
            Exit Sub
        End If
        tableName = InnDatabase.GetTableName(typeNode.GetAttribute("instance_data"))
        Dim typeID As String = typeNode.GetAttribute("id")

        ' The onDelete event runs once for the whole request, before any row is read. When
        ' ExecuteServerEvent returns True the method ends here, and outDom keeps whatever that
        ' call wrote.
        If CCO.ApplyItem.ExecuteServerEvent(inDom, typeID, "onDelete", outDom) Then Exit Sub

        ' Each selected row is one item to purge; its locked_by_id decides whether the purge may
        ' go on.
        sql = " SELECT id,locked_by_id, " & sqlNull() & "(is_released, '0') released " & " FROM " & tableName & " WHERE " & where
        Dim Rows As InnovatorDataSet = InnDatabase.ExecuteSelect(sql)

        ' "Ok" is written before the loop, so a where clause that matches no rows still answers
        ' Ok. Any error raised later replaces this message.
        CCO.XML.MakeResponseMessage(outDom, "Ok")
        Do While (Not Rows.Eof)

            id = Rows.Item("id")
            Dim locked_by_id As String = Rows.Item("locked_by_id", "")
            ' An item that is unlocked, or locked by the run-as user, may be purged. A lock held
            ' by anyone else stops the whole request with code 4 and leaves the rows purged so far
            ' as they are.
            If locked_by_id.Length > 0 AndAlso locked_by_id <> CCO.Variables.GetRunAsUserID() Then
                Dim keyed_name As String = CCO.Utilities.GetKeyedName(type, id, True)

                Dim error4_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx_LockedByAnotherUser", type, keyed_name)
                CCO.XML.SetErrorMessage(outDom, 4, error4_message, "ItemMethods: PurgeItem: " & type & " """ & keyed_name & """ is locked by another user")
                Exit Sub
            End If

            ' A fresh table for each row. The Validate pass fills it and the Delete pass for that
            ' same row reads it, so it must not carry over between rows.
            Dim ItemsToDeleteIDs As New System.Collections.Hashtable
            If type = "User" Then
                'purging a user removes the preferences of his identities
                Dim LockedIdentities As String = CCO.Permissions.GetUserNativeIdentities(id)
                ' The identity list from GetUserNativeIdentities is pasted straight into the IN
                ' (...) clause, so it must already be a comma-separated list of quoted ids. The
                ' query returns the ids of the Preference items owned by those identities.
                sql = " SELECT " & InnDatabase.GetTableName("PREFERENCE") & ".id " & _
                    " FROM " & InnDatabase.GetTableName("PREFERENCE") & _
                    " WHERE identity_id IN (" & _
                        " SELECT " & CCO.DB.tblIdentity & ".id " & _
                        " FROM " & InnDatabase.GetTableName("IDENTITY") & _
                        " WHERE " & CCO.DB.tblIdentity & ".id IN (" & LockedIdentities & "))"

                Dim prefRows As InnovatorDataSet = InnDatabase.ExecuteSelect(sql)
                Dim value As String
                Dim ID_DOM As System.Xml.XmlDocument
                Dim Response_DOM As System.Xml.XmlDocument
                Do While Not prefRows.Eof
                    ' Each value in the current row's Fields collection is treated as a Preference
                    ' id. It is purged through a recursive PurgeItem call that has its own request
                    ' and response documents.
                    For Each value In prefRows.Fields
                        ID_DOM = New System.Xml.XmlDocument
                        Response_DOM = New System.Xml.XmlDocument
                        ' The sql variable is reused here to hold the XML request for the nested
                        ' purge, not a query.
                        sql = "<Item type='Preference' action='delete' id='" & value & "'></Item>"
                        ID_DOM.LoadXml(sql)
                        Me.PurgeItem(ID_DOM, Response_DOM)
                        ' The first preference that fails aborts the user purge. Its response is
                        ' copied over outDom, so the caller sees the nested error unchanged.
                        If HasFault(Response_DOM, False) Then
                            outDom.LoadXml(Response_DOM.OuterXml)
                            Exit Sub
                        End If
                    Next
                    prefRows.MoveNext()
                Loop
                prefRows.Close()
            End If

            'Recursively delete all including history and itemtypes
            PurgeItem_Implementation(type, typeID, id, inDom, outDom, "", ItemsToDeleteIDs, "", ItemMethods.PurgeItemMode.Validate)
            ' The Validate pass checks permissions, walks the dependency tree and fills
            ' ItemsToDeleteIDs. The item rows are still in place at this point; any error is
            ' rewrapped with code 5.
            If CCO.XML.HasFault(outDom, False) Then
                CCO.XML.SetErrorMessage(outDom, 5, CCO.XML.GetFaultDetails(outDom), CCO.XML.GetFaultString(outDom))
                Exit Sub
            End If

            ' The Delete pass walks the same tree again and relies on the ids and referrer lists
            ' collected by the Validate pass. An error here is rewrapped with code 6.
            PurgeItem_Implementation(type, typeID, id, inDom, outDom, "", ItemsToDeleteIDs, "", ItemMethods.PurgeItemMode.Delete)
            If CCO.XML.HasFault(outDom, False) Then
                CCO.XML.SetErrorMessage(outDom, 6, CCO.XML.GetFaultDetails(outDom), CCO.XML.GetFaultString(outDom))
                Exit Sub
            End If

            ItemsToDeleteIDs = Nothing

            Rows.MoveNext()
        Loop

        Rows.Close()

    End Sub

    ''' <summary>
    ''' Selects the pass of PurgeItem_Implementation. Validate registers ids, checks the delete
    ''' permission of the top item and walks the whole tree. Delete runs the reference checks,
    ''' server events and row deletions. Validate still has side effects: it registers Allowed
    ''' Permission sources with the transaction and removes the history of ItemTypes.
    ''' </summary>
    Private Enum PurgeItemMode As Byte
        Validate = 0
        Delete = 1
    End Enum

    ''' <summary>
    ''' Recursively purges one item together with: dependent items its item properties reference,
    ''' File items its file properties reference, child relationships, a dependent related item once
    ''' its last relationship goes, forms only this ItemType uses, a RelationshipType's ItemType,
    ''' and a Property's column. It runs first in Validate mode, then in Delete mode, with one
    ''' shared ItemsToDeleteIDs table. In that table, "" marks an item to purge; a comma-terminated
    ''' list of relationship ids marks a dependent related item with its referring relationships.
    ''' </summary>
    Private Sub PurgeItem_Implementation(ByVal ctName As String, _
                                         ByVal typeID As String, _
                                         ByVal id As String, _
                                         ByVal inDom As System.Xml.XmlDocument, _
                                         ByVal outDom As System.Xml.XmlDocument, _
                                         ByVal parentID As String, _
                                         ByRef ItemsToDeleteIDs As System.Collections.Hashtable, _
                                         ByVal relatedID As String, _
                                         ByVal mode As PurgeItemMode)
        'ItemsToDeleteIDs holds the items to be deleted; for related items it holds the list of referring items
        Dim relatedItemID As String = Nothing
        Dim relatedTypeToPurge As String = Nothing
        Dim Conn As InnovatorDatabase
        ' usedCount starts as the number of relationship rows that point at a dependent related
        ' item. It is then collapsed to 1 (purge the related item) or 2 (keep it). It stays 0 when
        ' no such item is involved.
        Dim usedCount As Integer = 0
        Dim typeTableName As String
        Dim table_name As String = Nothing
        Dim relationship_type_id As String = Nothing
        Dim sourceId As String = Nothing
        Dim relatedIsDependent As Boolean = False
        Dim relatedTypeID As String = Nothing
        Dim rows2 As InnovatorDataSet
        Dim sql As String

        ' A blank id ends the call with Ok. This lets callers pass empty property values, and the
        ' single empty entry that Split produces from an empty form list, without extra checks.
        If id = "" Then
            MakeResponseMessage(outDom, "Ok")
            Exit Sub
        End If

        ' VB compares a Nothing string as equal to "", so callers may pass Nothing for either
        ' identifier. This error is returned only when both are missing.
        If ctName = "" And typeID = "" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_InternalError")
            SetErrorMessage(outDom, 1, error_message, "ItemMethods: PurgeItemEx2: Identifier of type expected")
            Exit Sub
        End If

        Dim itemTypeNode As System.Xml.XmlElement
        ' The name is used when both identifiers are given. After the lookup both are taken from
        ' the cached ItemType, so recursive calls may pass only a name (child relationships) or
        ' only an id (dependent related items).
        If ctName <> "" Then
            itemTypeNode = GetItemTypeFromCache(ctName, "name")
        Else
            itemTypeNode = GetItemTypeFromCache(typeID, "id")
        End If
        If IsNothing(itemTypeNode) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_InternalError")
            SetErrorMessage(outDom, 2, error_message, "ItemMethods: PurgeItemEx2: ItemType not found")
            Exit Sub
        End If

        typeID = itemTypeNode.GetAttribute("id")
        ctName = itemTypeNode.GetAttribute("name")

        ' The rows of this type live in the table named by instance_data. That table is used for
        ' every per-item select and for the final DELETE.
        typeTableName = InnDatabase.GetTableName(itemTypeNode.GetAttribute("instance_data"))

        Dim is_dependent As Boolean = itemTypeNode.GetAttribute("is_dependent") = "1"
        Dim is_versionable As Boolean = itemTypeNode.GetAttribute("is_versionable") = "1"
        Dim is_relationship As Boolean = itemTypeNode.GetAttribute("is_relationship") = "1"
        Conn = InnDatabase

        If mode = ItemMethods.PurgeItemMode.Validate Then
            ' Registers the item as one to purge. The ContainsKey guard matters because the walk
            ' can reach the same item twice. It also keeps an existing referrer list when the id
            ' was first registered as a dependent related item.
            If Not ItemsToDeleteIDs.ContainsKey(id) Then ItemsToDeleteIDs.Add(id, "")

            'only the top item is checked for the delete permission
            If parentID = "" AndAlso Not CCO.Permissions.GetPermissions(id, typeID, "can_delete", outDom) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_InsufficientPermissions") '"Access denied.  This user does not have can_delete permission for this ItemType.")
                SetErrorMessage(outDom, 3, error_message, "ItemMethods: PurgeItemEx2: Access denied (delete) For this type (" & ctName & ")")
                Exit Sub
            End If

            ' For an Allowed Permission row, the owning permission (read through source_id) is
            ' registered with the transaction for a later check. This happens only in the Validate
            ' pass.
            If ctName = "Allowed Permission" Then
                Dim sqlForSourceId = " SELECT source_id " & _
                                     " FROM " & InnDatabase.GetTableName("ALLOWED_PERMISSION") & _
                                     " WHERE id='" & id & "'"
                Dim rowsSourceId = Conn.ExecuteSelect(sqlForSourceId)
                Dim sourceIdOfPermission As String = rowsSourceId.Item("source_id")
                rowsSourceId.Close()
                rowsSourceId = Nothing

                CCO.Transaction.TransactionAddPermissionToCheck(sourceIdOfPermission, "0")
            End If
        End If
        ' Comma-separated ids of the forms used only by this ItemType. The list is built in both
        ' passes, so each pass recurses into the same forms at the end of this call.
        Dim An_Item_Form_ids As String = ""
        If ctName = "ItemType" Then
            'forms used only by this ItemType are purged with it
            Dim FORMTable = InnDatabase.GetTableName("Form")
            Dim ViewTable = InnDatabase.GetTableName("View")
            Dim itemViewsSql As String = " SELECT related_id " & " FROM " & ViewTable & " WHERE source_id='" & id & "'"
            Dim sharedFormsSql As String = " SELECT related_id " & " FROM " & ViewTable & " WHERE source_id!='" & id & "' AND related_id IN (" & itemViewsSql & ")"
            ' Own forms are the forms of this ItemType's views minus any form that another
            ' ItemType's view also reaches. Example: ItemType A shows forms F1 and F2 and ItemType
            ' B also shows F2, so the list becomes "F1".
            Dim ownFormsSql = "SELECT id from " & FORMTable & " where id in (" & itemViewsSql & ") and id not in (" & sharedFormsSql & ")"
            Dim formRows = Conn.ExecuteSelect(ownFormsSql)
            Do While Not formRows.Eof
                If An_Item_Form_ids <> "" Then An_Item_Form_ids = An_Item_Form_ids & ","
                An_Item_Form_ids = An_Item_Form_ids & formRows.Item(0)
                formRows.MoveNext()
            Loop
        End If


        ' The reference checks and server events run only in the Delete pass. By then the Validate
        ' pass has registered every id of the tree, so references from items that are themselves
        ' being purged can be recognized and accepted.
        If mode = ItemMethods.PurgeItemMode.Delete Then
            Dim id_Types_nOde As System.Xml.XmlElement
            If ctName = "ItemType" Then
                ' When the purged item is itself an ItemType, its own cached definition gives the
                ' instance_data of the table dropped later in this pass. Without that definition
                ' the call stops with code -1.
                id_Types_nOde = GetItemTypeFromCache(id, "id")
                If IsNothing(id_Types_nOde) Then
                    Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_FailedGetItemTypeWithID", id)
                    SetErrorMessage(outDom, -1, error_message, "ItemMethods: PrugeItemEx2: GetItemTypeFromCache of ItemType with id " & id & " returned Nothing")
                    Exit Sub
                End If
                table_name = id_Types_nOde.GetAttribute("instance_data")
            End If

            ' Both caches are cleared before the checks below, so even a purge that then fails on
            ' a reference leaves the item's cache entries cleared.
            CCO.Cache.ClearServerCache(ctName, id)
            CCO.Cache.ClearCachedItem(ctName, id)

            ' клиенты IOM вынуждены использовать этот механизм для работы с файлами
            Dim pfilePathDict As System.Collections.Hashtable = Nothing
            ' For a File, the per-vault table of files to delete is fetched now, so the file name
            ' can be added once the reference checks pass. Other types reset outDom so the error
            ' test below does not pick up an earlier message.
            If ctName = "File" Then
                pfilePathDict = BeforeFileDelete(id, outDom)
            Else
                outDom.LoadXml("<empty />")
            End If

            If HasFault(outDom, False) Then
                SetErrorMessage(outDom, 5, GetFaultDetails(outDom), GetFaultString(outDom))
                Exit Sub
            End If

            'check whether the item is referenced by properties of other items
            Dim typesOfTypes As String = polytype_ids_sql_predicate(typeID)

            ' Lists every property, of any ItemType, whose data_source is this type or one of its
            ' poly types; each such column can hold the id being purged. Structural names such as
            ' source_id and related_id are left out here; relationships are checked separately
            ' below.
            sql = " SELECT p.name prop_name, i.name itemTypeName, i.instance_data, p.data_type " & _
                  " FROM " & Conn.GetTableName("Property") & " p, " & Conn.GetTableName("ItemType") & " i " & _
                  " WHERE p.data_source " & typesOfTypes & _
                  "   AND i.id = p.source_id  " & _
                  "  AND p.name NOT IN('source_id','related_id','propertytype_id','id','config_id')"

            rows2 = Conn.ExecuteSelect(sql)
            Dim sqlSelectItemId As String = ""
            Dim FieldName As String
            Dim tableName2 As String
            Dim instance_data As String
            Dim Data_Type As String
            Dim counter As Integer = 0
            Do Until rows2.Eof
                FieldName = rows2.Item("prop_name")
                Data_Type = rows2.Item("data_type")
                tableName2 = rows2.Item("itemTypeName")
                instance_data = rows2.Item("instance_data")
                ' When the purged type is versionable, properties named data_source are skipped in
                ' this check.
                If Not (FieldName = "data_source" And is_versionable) Then
                    ' Each fragment returns the id, the owning type name, the property name and a
                    ' keyed name for rows whose column holds the purged id. It ends in " UNION
                    ' ALL", which is ten characters long; that is why a batch is cut with
                    ' Left(..., counter - 10) before it runs.
                    Dim itemQuery As String = " SELECT id,'" & tableName2 & "','" & FieldName & "'," & sqlNull() & "(keyed_name,id)" & " FROM " & InnDatabase.GetTableName(instance_data) & " WHERE " & FieldName & "='" & id & "' UNION ALL"
                    counter = counter + Len(itemQuery)
                    sqlSelectItemId = sqlSelectItemId & itemQuery
                    ' Fragments are collected until their total length passes 60000 characters.
                    ' That batch then runs on its own and counter is reset. Example: 400 fragments
                    ' of 160 characters reach 64000 and are sent as one query.
                    If counter > 60000 Then 'too long sql
                        sqlSelectItemId = Left(sqlSelectItemId, counter - 10)
                        Dim rowsUnio As InnovatorDataSet = Conn.ExecuteSelect(sqlSelectItemId)
                        Do While (Not rowsUnio.Eof)
                            ' A referring row whose id is in ItemsToDeleteIDs is being purged in
                            ' the same request and is accepted. Any other row stops the purge with
                            ' code 7, naming the purged type, the referring type, the property and
                            ' the keyed name.
                            If Not ItemsToDeleteIDs.Contains(CStr(rowsUnio.Item("id"))) Then
                                Dim error_message2(3) As String
                                error_message2(0) = ctName
                                error_message2(1) = rowsUnio.Item(1)
                                error_message2(2) = rowsUnio.Item(2)
                                error_message2(3) = rowsUnio.Item(3)
                                Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_FailedDeleteIsUsed4params", error_message2)
                                SetErrorMessage(outDom, 7, error_message, "ItemMethods: PurgeItemEx2: " & ctName & " cannot be deleted. It is used in " & rowsUnio.Item(1) & "." & rowsUnio.Item(2) & " " & rowsUnio.Item(3))
                                Exit Sub
                            End If
                            rowsUnio.MoveNext()
                        Loop
                        rowsUnio.Close()
                        rowsUnio = Nothing
                        sqlSelectItemId = ""
                        counter = 0
                    End If
                End If
                rows2.MoveNext()
            Loop
            rows2.Close()
            rows2 = Nothing

            ' The last batch, shorter than the limit, runs here under the same rules. counter is 0
            ' only when no fragment was collected since the previous run.
            If counter > 0 Then
                sqlSelectItemId = Left(sqlSelectItemId, counter - 10)
                Dim rowsUnio As InnovatorDataSet = Conn.ExecuteSelect(sqlSelectItemId)
                Do While (Not rowsUnio.Eof)
                    If Not ItemsToDeleteIDs.Contains(CStr(rowsUnio.Item("id"))) Then
                        Dim error_message2(3) As String
                        error_message2(0) = ctName
                        error_message2(1) = rowsUnio.Item(1)
                        error_message2(2) = rowsUnio.Item(2)
                        error_message2(3) = rowsUnio.Item(3)
                        Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_FailedDeleteIsUsed4params", error_message2)
                        SetErrorMessage(outDom, 7, error_message, "ItemMethods: PurgeItemEx2: " & ctName & " cannot be deleted. It is used in " & rowsUnio.Item(1) & "." & rowsUnio.Item(2) & " " & rowsUnio.Item(3))
                        Exit Sub
                    End If
                    rowsUnio.MoveNext()
                Loop
                rowsUnio.Close()
                rowsUnio = Nothing
            End If

            'remember the physical file to delete from the vault
            If ctName = "File" Then
                ' The file row is read again to get its file name. The vault table is not Nothing
                ' here: BeforeFileDelete returns Nothing only together with an error, and that
                ' error already ended the call above.
                sql = " SELECT filename " & _
                      " FROM " & InnDatabase.GetTableName("File") & _
                      " WHERE id='" & id & "'"
                rows2 = Conn.ExecuteSelect(sql)
                Dim filename As String = rows2.Item("filename")
                rows2.Close()

                ' The file name is recorded under the file id; DeletePhysicalFiles later turns
                ' these entries into vault requests. Hashtable.Add raises an exception if this
                ' file id was already recorded for the same vault.
                pfilePathDict.Add(id, filename)
            End If

            If (ctName = "Sequence") Or (ctName = "List") Then
                'a Sequence or List cannot be deleted while a property uses it as data source
                sql = " SELECT p.NAME prop_name, i.name itemTypeName, i.instance_data, p.data_type, i.id it_id " & _
                      " FROM   property p, itemtype i " & _
                      " WHERE  p.data_source = '" & id & "'" & _
                      "  AND    i.id = p.source_id" & _
                      "  AND    p.name NOT IN('source_id','related_id','propertytype_id','id','config_id')"

                rows2 = Conn.ExecuteSelect(sql)

                Do Until rows2.Eof
                    ' Only the ItemType that owns the property (it_id) is looked up in
                    ' ItemsToDeleteIDs. A Sequence or List used only by ItemTypes purged in the
                    ' same request can therefore go; otherwise the purge stops with code 8.
                    If Not ItemsToDeleteIDs.Contains(CStr(rows2.Item("it_id"))) Then
                        Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_FailedDeleteIsUsed3Params", ctName, CStr(rows2.Item(1)), CStr(rows2.Item(0)))
                        SetErrorMessage(outDom, 8, error_message, "ItemMethods: PurgeItemEx2: " & ctName & " cannot be deleted. It is used in " & rows2.Item(1) & "." & rows2.Item(0))
                        Exit Sub
                    End If
                    rows2.MoveNext()
                Loop
                rows2.Close()
            End If

            'check relationships that use the item as related item
            Dim allTypeIDs As ArrayList = CCO.GetItem.get_all_type_ids(typeID)
            ' For every type id from get_all_type_ids, each relationship table from
            ' GetUsedasRelFromCache is searched, in one UNION ALL statement, for rows whose
            ' related_id is this item.
            For Each oneTypeID As String In allTypeIDs
                Dim usedAsRelList As System.Collections.IList = CCO.Cache.GetUsedasRelFromCache(oneTypeID)
                If usedAsRelList.Count > 0 Then
                    sql = " "
                    For Each usedRelNode As System.Xml.XmlElement In usedAsRelList
                        sql = sql & " SELECT '" & usedRelNode.GetAttribute("name") & "' reltypename,id,keyed_name,'" & usedRelNode.GetAttribute("instance_data") & _
                              "' reltablename  FROM " & InnDatabase.GetTableName(usedRelNode.GetAttribute("instance_data")) & _
                              " WHERE related_id ='" & id & "'  UNION ALL "
                    Next
                    ' Removes the trailing " UNION ALL " (eleven characters, both spaces included)
                    ' left by the last fragment.
                    sql = Left(sql, Len(sql) - 11)
                    rows2 = Conn.ExecuteSelect(sql)
                    If Not rows2.Eof Then
                        Do While Not rows2.Eof
                            Dim relId As String = rows2.Item("id")
                            Dim relTypeName As String = rows2.Item("reltypename")
                            Dim relTableName As String = rows2.Item("reltablename")
                            ' A relationship that is itself being purged only gets its related_id
                            ' cleared, so it no longer points at the row deleted below. Any other
                            ' relationship blocks the purge with code 1 and names its type and
                            ' keyed name.
                            If ItemsToDeleteIDs.ContainsKey(relId) Then
                                sql = "UPDATE " & InnDatabase.GetTableName(relTableName) & " SET related_id=NULL WHERE id='" & relId & "'"
                                Conn.ExecuteSQL(sql)
                            Else
                                Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_ReferencedItemFound", relTypeName, CStr(rows2.Item("keyed_name")))
                                SetErrorMessage(outDom, 1, error_message, "ItemMethods: PurgeItemEx2: Referenced items found (type=" & relTypeName & ":" & CStr(rows2.Item("keyed_name")) & ")")
                                Exit Sub
                            End If
                            rows2.MoveNext()
                        Loop
                    End If
                End If
            Next

            ' onBeforeDelete runs only after every check has passed. A False result ends the call
            ' with the event's output in outDom, and nothing is deleted for this item.
            If Not ExecuteServerEvent(inDom, outDom, typeID, "onBeforeDelete", False) Then Exit Sub
        ElseIf mode = ItemMethods.PurgeItemMode.Validate AndAlso ctName = "ItemType" Then
            ' In the Validate pass an ItemType's history rows are removed here, before the Delete
            ' pass has run.
            OnBeforeItemTypeValidate(id)
        End If

        ' Set when this item is a relationship whose relationship type has no source type; in that
        ' case child relationships are not purged.
        Dim deleteForRelname As Boolean = False

        If is_relationship Then
            Dim relationship_type As System.Xml.XmlElement = CCO.Cache.GetRelTypeFromCache(typeID, "relationship_id")

            If Not IsNothing(relationship_type) Then
                relatedTypeID = relationship_type.GetAttribute("related_id")
                relatedIsDependent = relationship_type.GetAttribute("related_is_dependent") = "1"
                deleteForRelname = (relationship_type.GetAttribute("source_id") = "")
            End If

            If Not (relatedTypeID = "") And relatedIsDependent Then
                'a dependent related item is purged with its last relationship
                relatedItemID = ""
                relatedTypeToPurge = relatedTypeID
                ' A related id handed down by a child-relationship purge saves a query; otherwise
                ' it is read from this relationship's own row.
                If relatedID <> "" Then
                    relatedItemID = relatedID
                Else
                    sql = " SELECT  related_id  FROM " & typeTableName & " WHERE id='" & id & "'"
                    Dim relatedRows As InnovatorDataSet = Conn.ExecuteSelect(sql)
                    If Not relatedRows.Eof Then
                        relatedItemID = relatedRows.Item("related_id", "")
                    End If
                End If

                ' Counts how many relationship rows point at the related item, across every
                ' relationship table that can use the related type. The per-table counts are
                ' joined with UNION ALL and added up with sum().
                If relatedItemID <> "" Then
                    Dim usedAsRelList As System.Collections.IList = CCO.Cache.GetUsedasRelFromCache(relatedTypeToPurge)
                    If usedAsRelList.Count > 0 Then
                        sql = " "
                        For Each usedRelNode As System.Xml.XmlElement In usedAsRelList
                            sql = sql & " SELECT count(*) counter  FROM " & InnDatabase.GetTableName(usedRelNode.GetAttribute("instance_data")) & _
                                  " WHERE related_id = '" & relatedItemID & "'  UNION ALL "
                        Next
                        sql = Left(sql, Len(sql) - 11)
                        sql = " SELECT sum(counter) FROM (" & sql & ") a "
                        rows2 = Conn.ExecuteSelect(sql)
                        usedCount = CInt(rows2.Item(0))

                        Dim referrers() As String
                        Dim idx As Integer
                        ' Delete pass. referrers is the related item's list of purged
                        ' relationships, recorded during Validate. The related item is released
                        ' only when the list's upper bound equals the remaining row count and
                        ' every referrer except the last is registered. Example: list "r1,r2,".
                        ' Purging r1 finds 2 rows against UBound 1, so the item is kept. Purging
                        ' r2 finds 1 row against UBound 1 and r1 is registered, so usedCount
                        ' becomes 1.
                        If mode = ItemMethods.PurgeItemMode.Delete Then
                            referrers = CStr(ItemsToDeleteIDs(relatedItemID)).TrimEnd(","c).Split(","c)
                            If UBound(referrers) = usedCount Then
                                usedCount = 1
                                For idx = 0 To UBound(referrers) - 1
                                    If Not ItemsToDeleteIDs.Contains(referrers(idx)) Then usedCount = 2
                                Next
                                If usedCount = 1 Then
                                    For Each usedRelNode As System.Xml.XmlElement In usedAsRelList
                                        sql = " UPDATE " & InnDatabase.GetTableName(usedRelNode.GetAttribute("instance_data")) & _
                                              " SET related_id = NULL  WHERE related_id = '" & relatedItemID & "' "
                                        ' Clears related_id on every relationship row that still
                                        ' points at the related item. This happens before this
                                        ' relationship row is deleted and before the related item
                                        ' is purged at the end of this call.
                                        Conn.ExecuteSQL(sql)
                                    Next
                                End If
                            End If
                        Else
                            ' Validate pass. This relationship's id is appended to the related
                            ' item's referrer list once. Example: a first referrer r1 creates the
                            ' entry "r1,", and newlyAdded forces usedCount to 1, so the related
                            ' item is validated.
                            Dim alreadyListed As Boolean = False
                            Dim newlyAdded As Boolean = False
                            If Not ItemsToDeleteIDs.Contains(relatedItemID) Then
                                ItemsToDeleteIDs.Add(relatedItemID, id & ",")
                                newlyAdded = True
                            ElseIf CStr(ItemsToDeleteIDs(relatedItemID)).IndexOf(id) < 0 Then
                                ItemsToDeleteIDs(relatedItemID) = CStr(ItemsToDeleteIDs(relatedItemID)) & id & ","
                            Else
                                alreadyListed = True
                            End If
                            referrers = CStr(ItemsToDeleteIDs(relatedItemID)).TrimEnd(","c).Split(","c)
                            ' And binds tighter than Or, so the test reads (UBound(referrers) =
                            ' usedCount And Not alreadyListed) Or newlyAdded. Whenever the loop
                            ' runs, the current relationship was just appended last, and the loop
                            ' leaves it out.
                            If UBound(referrers) = usedCount And Not alreadyListed Or newlyAdded Then
                                usedCount = 1
                                For idx = 0 To UBound(referrers) - 1
                                    If Not ItemsToDeleteIDs.Contains(referrers(idx)) Then usedCount = 2
                                Next
                            Else
                                usedCount = 2
                            End If
                        End If

                        'the related item is still used by other relationships
                        If Not rows2.Eof And usedCount > 1 Then
                            ' rows2 holds the single sum row. Clearing both variables makes the
                            ' dependent-purge step at the end of this call skip the related item.
                            relatedTypeToPurge = Nothing
                            relatedItemID = Nothing
                        End If
                    End If
                End If
            End If
        End If

        ' Runs in both passes. For each item property that is not a system name and whose data
        ' source is a dependent ItemType, the referenced item is purged recursively when no other
        ' row of any type points at it.
        For Each id_Type_Node As System.Xml.XmlElement In CCO.Cache.GetPropertiesFromCache(typeID)
            Dim propertyName As String = id_Type_Node.GetAttribute("name")
            If (id_Type_Node.GetAttribute("data_type") = "item") And Not name_is_SysPropsOfTypeItem(propertyName) Then
                'dependent items referenced by item properties are purged first
                Dim item_type_id As String = id_Type_Node.GetAttribute("data_source")
                Dim dataSourceTypeNode As System.Xml.XmlElement = GetItemTypeFromCache(item_type_id, "id")
                Dim FieldTypeName As String = dataSourceTypeNode.GetAttribute("name")
                If (dataSourceTypeNode.GetAttribute("is_dependent") = "1") Then
                    ' Reads this item's value of the property. A null or missing value gives "",
                    ' and the recursive call then returns Ok at once.
                    sql = "SELECT " & propertyName & " FROM " & typeTableName & " WHERE id='" & id & "'"
                    rows2 = Conn.ExecuteSelect(sql)
                    If Not rows2.Eof Then
                        Dim linkedPurgePropertyValue As String = rows2.Item(propertyName, "")
                        rows2.Close()

                        'count other references to the dependent item
                        Dim SqlIsUsed As String = " SELECT pr.name, it.instance_data " & _
                         " FROM " & InnDatabase.GetTableName("PROPERTY") & " pr INNER JOIN " & InnDatabase.GetTableName("ITEMTYPE") & " it " & _
                         " ON pr.source_id = it.id " & _
                         " WHERE pr.data_source = '" & item_type_id & "'" & _
                         "  AND pr.name != 'id'"
                        rows2 = Conn.ExecuteSelect(SqlIsUsed)
                        SqlIsUsed = ""
                        Do While Not rows2.Eof
                            Dim propName As String = rows2.Item("name")
                            ' Fragments are built only for property names that
                            ' Constants.systemProperties does not match. The id != clause leaves
                            ' out this item's own row, so only other references are counted.
                            If Not Constants.systemProperties.IsMatch(propName) Then
                                SqlIsUsed = SqlIsUsed & " SELECT count(*) counter " & _
                                " FROM " & InnDatabase.GetTableName(CStr(rows2.Item("instance_data"))) & " WHERE " & propName & " = '" & linkedPurgePropertyValue & "'" & _
                                "  AND id != '" & id & "' UNION ALL "
                            End If
                            rows2.MoveNext()
                        Loop
                        If SqlIsUsed <> "" Then
                            SqlIsUsed = Left(SqlIsUsed, Len(SqlIsUsed) - 11)
                            SqlIsUsed = " SELECT sum(counter) AS cnt FROM (" & SqlIsUsed & ") a "
                        End If
                        rows2.Close()

                        rows2 = Conn.ExecuteSelect(SqlIsUsed)
                        ' A count of 0, or no result row, means nothing else uses the dependent
                        ' item, so it is purged with this item as its parent.
                        If rows2.Eof Or CInt(rows2.Item("cnt")) = 0 Then
                            ' inDom and outDom are the caller's documents. From here on, later
                            ' steps of this call that read inDom, such as onAfterDelete and the
                            ' preserveItemType test, see this stub instead of the original
                            ' request.
                            inDom.LoadXml("<Item type='" & FieldTypeName & "' id='" & linkedPurgePropertyValue & "' />")
                            outDom.LoadXml("<Empty />")
                            ' And binds tighter than Or. Validate always recurses. Delete recurses
                            ' only when the item was registered with "" as an item to purge, not
                            ' when it carries a referrer list as a dependent related item.
                            If mode = ItemMethods.PurgeItemMode.Validate Or ItemsToDeleteIDs.Contains(linkedPurgePropertyValue) And CStr(ItemsToDeleteIDs.Item(linkedPurgePropertyValue)) = "" Then
                                PurgeItem_Implementation(FieldTypeName, item_type_id, linkedPurgePropertyValue, inDom, outDom, id, ItemsToDeleteIDs, "", mode)
                                If HasFault(outDom, False) Then
                                    SetErrorMessage(outDom, 8, GetFaultDetails(outDom), GetFaultString(outDom))
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                    rows2.Close()
                End If
            End If
        Next

        ' File and Located items do not follow file properties. Every other type purges the File
        ' items its file properties point to, except the related_id property.
        If ctName <> "File" AndAlso ctName <> "Located" Then

            Dim FileId As String = GetItemTypeFromCache("File", "name").GetAttribute("id")
            For Each id_Type_Node As System.Xml.XmlElement In CCO.Cache.GetPropertiesFromCache(typeID)

                Dim propertyName As String = id_Type_Node.GetAttribute("name")
                If id_Type_Node.GetAttribute("data_type") = "item" And (id_Type_Node.GetAttribute("data_source") = FileId) And Not (propertyName = "related_id") Then
                    'files referenced by the item are purged with it
                    sql = " SELECT " & propertyName & " FROM " & typeTableName & " WHERE id='" & id & "'"

                    rows2 = Conn.ExecuteSelect(sql)
                    Dim value As String = ""
                    If Not rows2.IsNull(propertyName) Then
                        value = rows2.Item(propertyName)
                    End If
                    rows2.Close()
                    rows2 = Nothing

                    If value <> "" Then
                        inDom.LoadXml("<Item type='File' id='" & value & "' />")
                        outDom.LoadXml("<Empty />")
                        ' The File is purged in the current mode with this item as its parent, so
                        ' in the Delete pass its physical file is also queued for removal from the
                        ' vault.
                        PurgeItem_Implementation("File", FileId, value, inDom, outDom, id, ItemsToDeleteIDs, "", mode)
                        If HasFault(outDom, False) AndAlso (CCO.XML.GetFaultCode(outDom) <> 7) Then
                            'Error 7 means there is no such File item
                            SetErrorMessage(outDom, 8, GetFaultDetails(outDom), GetFaultString(outDom))
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If

        If mode = ItemMethods.PurgeItemMode.Delete AndAlso ctName = "Property" Then
            'the column is not dropped when the owning ItemType is deleted as well
            Dim NeedToDeletePrperty As Boolean = Not ("" = parentID) And ItemsToDeleteIDs.Contains(parentID)

            If Not NeedToDeletePrperty Then
                ' Reads the property's column name, data type, key and index flags, and the owning
                ' ItemType's table. A sub-select also reads the table of the ItemType named by
                ' data_source, which is used to rebuild a foreign key below.
                sql = " SELECT pt.name name, pt.source_id source_id, pt.data_type data_type, " & sqlNull() & "(pt.is_keyed,'0') is_keyed, " & sqlNull() & "(pt.is_indexed,'0') is_indexed, it.instance_data instance_data, (select instance_data from " & InnDatabase.GetTableName("ITEMTYPE") & " where id = pt.data_source) fkTable " & " FROM " & InnDatabase.GetTableName("PROPERTY") & " pt, " & InnDatabase.GetTableName("ITEMTYPE") & " it " & " WHERE pt.id = '" & id & "'" & " AND it.id=pt.source_id"

                rows2 = Conn.ExecuteSelect(sql)

                Dim Data_Type As String = CStr(rows2.Item("data_type"))
                Dim FieldName As String = CStr(rows2.Item("name"))
                sourceId = CStr(rows2.Item("source_id"))

                Dim is_keyed As Boolean = (CStr(rows2.Item("is_keyed")) = "1")
                Dim is_indexed As Boolean = (CStr(rows2.Item("is_indexed")) = "1")

                table_name = rows2.Item("instance_data")
                Dim fkTable As String = rows2.Item("fkTable", "")

                rows2.Close()
                rows2 = Nothing
                If FieldName = "id" Then
                    Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_FailedDeleteProperty")
                    SetErrorMessage(outDom, 1, error_message, "Property with name ""id"" cannot be deleted")
                    Exit Sub
                Else
                    ' federated and foreign properties are left out of every column operation,
                    ' just as they are left out of VersionItem's column list.
                    If Not (Data_Type = "federated" Or Data_Type = "foreign") Then
                        ' The schema is taken apart in a fixed order: the column leaves the unique
                        ' constraint, its index and column constraints are dropped, a source_id or
                        ' related_id foreign key is dropped, and only then is the column dropped.
                        If is_keyed Then
                            DB.RemoveFromUniqueConstraint(Conn, sourceId, table_name, id, FieldName)
                        End If

                        If is_indexed Then
                            Conn.RemoveIndex(table_name, FieldName)
                        End If
                        Conn.DropColumnConstraints(table_name, FieldName)

                        Dim foreign_key_name As String
                        If FieldName = "source_id" Or FieldName = "related_id" Then
                            ' ExecuteDDL receives the DROP CONSTRAINT statement and, when the
                            ' referenced table is known, a second statement that adds the same
                            ' foreign key back; with no fkTable the second statement is empty.
                            ' AddRelationshipEx uses the same two-statement call.
                            foreign_key_name = Conn.GetExistentFKName(table_name, FieldName)
                            If foreign_key_name <> "" Then
                                sql = "ALTER TABLE " & InnDatabase.GetTableName(table_name) & " " & _
                                      "DROP CONSTRAINT " & foreign_key_name

                                Dim sql2 As String
                                If fkTable = "" Then
                                    sql2 = ""
                                Else
                                    sql2 = " ALTER TABLE " & InnDatabase.GetTableName(table_name) & " ADD CONSTRAINT " & foreign_key_name & _
                                           " FOREIGN KEY (" & FieldName & ") " & _
                                           "REFERENCES " & InnDatabase.GetTableName(fkTable) & "(id)"
                                End If
                                Conn.ExecuteDDL(sql, sql2)
                            End If
                        End If

                        Conn.DropColumn(table_name, FieldName)
                    End If
                End If
                ' The owning ItemType's cached property list is cleared, so later calls do not see
                ' the removed property.
                CCO.Cache.ClearPropertiesInCache(sourceId)
            End If
        End If

        'purge the child relationships
        If Not deleteForRelname Then
            Dim RelType As System.Xml.XmlElement
            Dim Rel_id As String

            ' Each relationship table from GetRelListFromCache is searched for rows whose
            ' source_id is this item. Each row found is purged recursively. The whole step is
            ' skipped when deleteForRelname is set.
            Dim relArray As System.Collections.IList = CCO.Cache.GetRelListFromCache(typeID, True)

            If relArray.Count > 0 Then
                sql = ""
                For Each RelType In relArray
                    ' Column 0 holds the relationship type name, which becomes ctName in the
                    ' recursive call. related_id is passed down so the child's dependent-related
                    ' logic does not have to query it again.
                    sql = sql & " SELECT '" & RelType.GetAttribute("name") & "',id,related_id FROM " & InnDatabase.GetTableName(RelType.GetAttribute("instance_data")) & " WHERE source_id = '" & id & "' " & " UNION ALL "
                Next
                ' Trims the trailing " UNION ALL " (eleven characters, both spaces included).
                sql = Left(sql, Len(sql) - 11)
                rows2 = Conn.ExecuteSelect(sql)

                Do Until rows2.Eof
                    Rel_id = Nothing
                    If Not rows2.IsNull("related_id") Then Rel_id = rows2.Item("related_id")
                    ' Passing this id as parentID makes the child skip the top-level
                    ' delete-permission check. The first child error ends the walk and stays in
                    ' outDom.
                    PurgeItem_Implementation(CStr(rows2.Item(0)), Nothing, CStr(rows2.Item("id")), inDom, outDom, id, ItemsToDeleteIDs, Rel_id, mode)
                    If HasFault(outDom, False) Then
                        Exit Sub
                    End If
                    rows2.MoveNext()
                Loop

                rows2.Close()
                rows2 = Nothing
            End If
        End If

        If ctName = "RelationshipType" Then
            ' A RelationshipType row stores in relationship_id the id of the ItemType that
            ' implements it. That ItemType is purged after this row unless the root of inDom has
            ' preserveItemType="1". A missing row gives code 2.
            sql = " SELECT relationship_id " & " FROM " & InnDatabase.GetTableName("RELATIONSHIPTYPE") & " WHERE id='" & id & "'"

            rows2 = Conn.ExecuteSelect(sql)

            If rows2.Eof Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("PurgeItemEx2_FailedGetItemTypeWithID", id)
                SetErrorMessage(outDom, 2, error_message, "ItemType for RelationshipType " & id & " not found")
                Exit Sub
            End If

            relationship_type_id = rows2.Item("relationship_id")

            rows2.Close()
        End If

        ' Only the Delete pass changes the item's own row. In order, it: makes the previous
        ' generation current, drops an ItemType's table, deletes the row, registers the
        ' relationship check and writes the audit entry.
        If mode = ItemMethods.PurgeItemMode.Delete Then

            Dim AuditLog As Hashtable = Nothing
            Dim save_history As Boolean = (itemTypeNode.GetAttribute("save_history") = "1")

            ' The row is read only when one of these flags needs its data: history for the audit
            ' entry, versioning for the generation fix, relationship for source_id.
            If save_history Or is_versionable Or is_relationship Then
                sql = " SELECT minor_rev, major_rev, " & sqlNull() & "(generation,1) generation, state, " & sqlNull() & "(is_current,'0') is_current, history_id, config_id, permission_id "
                ' source_id is read only for relationships, for the transaction check that follows
                ' the delete.
                If is_relationship Then sql = sql & ", source_id "

                sql = sql & " FROM " & typeTableName & " WHERE id='" & id & "'"

                rows2 = Conn.ExecuteSelect(sql)
                If Not rows2.Eof Then
                    Dim config_id As String
                    Dim generation As String
                    generation = rows2.Item("generation")
                    config_id = rows2.Item("config_id")

                    If is_relationship Then sourceId = rows2.Item("source_id", "")

                    ' The audit entry records the row's revisions, generation, state, history id
                    ' and config id before the row is deleted. AddAuditLogEntry writes it after
                    ' the DELETE.
                    If save_history Then
                        AuditLog = New Hashtable
                        AuditLog.Add("id", id)
                        AuditLog.Add("minorRev", rows2.Item("minor_rev"))
                        AuditLog.Add("majorRev", rows2.Item("major_rev"))
                        AuditLog.Add("generation", generation)
                        AuditLog.Add("item_state", rows2.Item("state"))
                        AuditLog.Add("history_id", rows2.Item("history_id"))
                        AuditLog.Add("config_id", config_id)
                    End If

                    If is_versionable Then
                        Dim is_current As Boolean = CStr(rows2.Item("is_current")) = "1"

                        ' Makes the highest lower generation of the same config current again.
                        ' Example: generations 1, 2 and 3 exist with 3 current; purging 3 marks 2
                        ' current. When no lower generation exists, no row matches and none
                        ' becomes current.
                        If is_current Then
                            'the previous generation becomes the current one
                            sql = " UPDATE " & typeTableName & " SET is_current='1' " & " WHERE config_id='" & config_id & "'" & _
                                  "    AND " & sqlNull() & "(generation,1)=" & _
                                  "(SELECT MAX(" & sqlNull() & "(generation,1))" & _
                                  "                                         FROM " & typeTableName & _
                                  "                                        WHERE config_id='" & config_id & "'" & _
                                  "                                           AND " & sqlNull() & "(generation,1)<" & generation & ")"

                            Conn.ExecuteSQL(sql)
                        End If
                    End If
                End If

                rows2.Close()
            End If

            ' table_name is set only for ItemType items, from the purged ItemType's own
            ' definition, so only then is its instance table dropped.
            If ctName = "ItemType" AndAlso table_name <> "" Then
                'if we delete an item type then we need to drop the corresponding table
                Conn.DropTable(table_name)
            End If

            sql = " DELETE FROM " & typeTableName & _
                  " WHERE id='" & id & "'"
            ' The item row is deleted only now, after references have been cleared and the
            ' dependent and File items of its properties have been purged.
            Conn.ExecuteSQL(sql)

            CCO.Cache.ClearCachedItem(ctName, id)

            ' After a relationship row is removed, its source item is registered with the
            ' transaction for a relationship check under the parent type name. A relationship
            ' without a source_id is not registered.
            If is_relationship Then
                Dim relationship_type As System.Xml.XmlElement = CCO.Cache.GetRelTypeFromCache(typeID, "relationship_id")
                Dim parent_itemtype_name As String = relationship_type.GetAttribute("parent_itemtype_name")
                If sourceId <> "" Then CCO.Transaction.TransactionAddRelToCheck(sourceId, parent_itemtype_name, ctName)
            End If

            If Not IsNothing(AuditLog) Then
                CCO.ApplyItem.AddAuditLogEntry(ctName, "delete", AuditLog)
                AuditLog = Nothing
            End If

            If Not allDeletedIds.Contains(id) Then allDeletedIds.Add(id, 1)

        End If

        If ctName = "RelationshipType" Then
            Dim preserveTable As Boolean = inDom.DocumentElement.GetAttribute("preserveItemType") = "1"
            If Not preserveTable Then
                'the ItemType of the relationship is purged as well
                Dim theItemtypeItemDOm As System.Xml.XmlDocument = CreateXMLDocument()
                theItemtypeItemDOm.LoadXml("<Item type='ItemType' id='" & relationship_type_id & "' />")
                outDom.LoadXml("<Empty />")

                ' The relationship's ItemType is purged with an empty parentID, so in the Validate
                ' pass it goes through the delete-permission check like a top item. Errors are
                ' rewrapped with code -1.
                PurgeItem_Implementation("ItemType", Nothing, relationship_type_id, theItemtypeItemDOm, outDom, "", ItemsToDeleteIDs, "", mode)
                If HasFault(outDom, False) Then
                    SetErrorMessage(outDom, -1, GetFaultDetails(outDom), GetFaultString(outDom))
                    Exit Sub
                End If
            End If
        End If

        'purge the dependent related item if it is not used anymore
        If relatedTypeToPurge <> "" AndAlso (mode = ItemMethods.PurgeItemMode.Delete And usedCount <= 1 Or mode = ItemMethods.PurgeItemMode.Validate) Then
            PurgeItem_Implementation(Nothing, relatedTypeToPurge, relatedItemID, inDom, outDom, id, ItemsToDeleteIDs, "", mode)
            If HasFault(outDom, False) Then
                Exit Sub
            End If
        End If

        If ctName = "ItemType" Then
            ' Split of an empty string gives one empty entry, which the recursive call turns into
            ' an immediate Ok. Each form is purged with an empty parentID, so its delete
            ' permission is checked in the Validate pass.
            Dim FormArray() As String = Split(An_Item_Form_ids, ",")
            For Each Form_id As String In FormArray
                PurgeItem_Implementation("Form", Nothing, Form_id, inDom, outDom, "", ItemsToDeleteIDs, "", mode)
                If HasFault(outDom, False) Then
                    Exit Sub
                End If
            Next
        End If

        ' Delete answers Ok after onAfterDelete. Validate answers with every registered id
        ' followed by a comma, in hashtable order, for example "A,B,". PurgeItem only tests this
        ' response for an error.
        If mode = PurgeItemMode.Delete Then
            If Not ExecuteServerEvent(inDom, outDom, typeID, "onAfterDelete", False) Then Exit Sub
            MakeResponseMessage(outDom, "Ok")
        Else
            If ItemsToDeleteIDs.Count = 0 Then
                MakeResponseMessage(outDom, "Ok")
            Else
                Dim itemsToDeleteInString As StringBuilder = New StringBuilder
                For Each strDepId As String In ItemsToDeleteIDs.Keys
                    itemsToDeleteInString.Append(strDepId)
                    itemsToDeleteInString.Append(",")
                Next
                MakeResponseMessage(outDom, itemsToDeleteInString.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Before anything is removed, every active Workflow Process linked to the item is promoted to
    ''' Cancelled. For a versionable type, each matched row then loses all its generations through
    ''' DeleteItemEx; other types go straight to PurgeItem. Unlike PurgeItem, a non-empty where
    ''' attribute wins over id here.
    ''' </summary>
    Public Sub DeleteItem(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)

        Dim Conn As InnovatorDatabase = InnDatabase
        Dim ctName As String
        Dim table_name As String
        Dim id As String

        ' Takes the first Item element anywhere in the document.
        Dim iNode As System.Xml.XmlElement = itemDom.SelectSingleNode("//Item")
        If (iNode Is Nothing) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("DeleteItem_InternalErrorDeleteFailed")
            SetErrorMessage(responseDom, 1, error_message, "ItemMethods: DeleteItem: SelectSingleNode of Item returned Nothing")
            Exit Sub
        End If

        Dim where As String = iNode.GetAttribute("where")

        id = iNode.GetAttribute("id")
        ' At least one of id or where must be given. The type is also required and must be a
        ' cached ItemType.
        If id = "" And where = "" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("DeleteItem_InternalErrorDeleteFailed")
            SetErrorMessage(responseDom, 2, error_message, "ItemMethods: DeleteItem: GetAttribute of id and where both returned an empty string")
            Exit Sub
        End If

        If where = "" Then
            where = "id='" & DB.EscapeString(id) & "'"
        End If

        ctName = iNode.GetAttribute("type")
        If ctName = "" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("DeleteItem_InternalErrorDeleteFailed")
            SetErrorMessage(responseDom, 3, error_message, "ItemMethods: DeleteItem: GetAttribute of type returned an empty string")
            Exit Sub
        End If

        Dim typeNode As System.Xml.XmlElement = GetItemTypeFromCache(ctName, "name")

        If IsNothing(typeNode) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("DeleteItem_InternalErrorDeleteFailed")
            SetErrorMessage(responseDom, 1, error_message, "ItemMethods: DeleteItem: GetItemTypeFromCache returned Nothing")
            Exit Sub
        End If

        table_name = InnDatabase.GetTableName(typeNode.GetAttribute("instance_data"))

        Dim sql As String

        'cancel all dependent workflows
        sql = " SELECT related_id FROM " & InnDatabase.GetTableName("WORKFLOW") & " WHERE source_id='" & DB.EscapeString(id) & "'"
        Dim rows As InnovatorDataSet

        rows = Conn.ExecuteSelect(sql)
        ' Workflow rows link the item (source_id) to a Workflow Process (related_id). Each process
        ' that is not yet Closed or Cancelled is promoted to Cancelled through the life cycle. The
        ' first error stops the delete with code 5.
        Do While Not rows.Eof
            sql = " SELECT state FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & " WHERE id='" & rows.Item("related_id") & "'" & _
                  " AND state != 'Closed'" & _
                  " AND state != 'Cancelled'"
            Dim rows2 As InnovatorDataSet
            rows2 = Conn.ExecuteSelect(sql)

            If Not rows2.Eof Then
                Dim body As System.Xml.XmlDocument

                body = CCO.XML.CreateXMLDocument()
                body.LoadXml("<Item type='Workflow Process' id='" & rows.Item("related_id") & "'><state>Cancelled</state></Item>")
                CCO.LifeCycle.PromoteItem(body, responseDom)
                If HasFault(responseDom, False) Then
                    SetErrorMessage(responseDom, 5, GetFaultDetails(responseDom), "Workflow: startWorkflow: " & GetFaultString(responseDom))
                    Exit Sub
                End If
            End If
            rows.MoveNext()
        Loop

        rows.Close()
        rows = Nothing

        ' For a versionable type, every row the where clause matches is expanded to its whole
        ' config in DeleteItemEx. The where attribute is removed first. Ok is written before the
        ' loop, so a where clause that matches nothing still succeeds.
        If typeNode.GetAttribute("is_versionable") = "1" Then
            sql = " SELECT id FROM " & InnDatabase.GetTableName(table_name) & " WHERE " & where
            rows = InnDatabase.ExecuteSelect(sql)

            iNode.RemoveAttribute("where")
            MakeResponseMessage(responseDom, "Ok")
            Do While (Not rows.Eof)

                DeleteItemEx(itemDom, responseDom, rows.Item("id"), ctName, Conn)
                If HasFault(responseDom, False) Then Exit Sub
                rows.MoveNext()
            Loop
            rows.Close()
            rows = Nothing
        Else
            ' Non-versionable items are purged directly with the original request, where attribute
            ' included.
            PurgeItem(itemDom, responseDom)
        End If

    End Sub

    ''' <summary>
    ''' Looks up the config_id of one item and purges every row that shares it, one PurgeItem call
    ''' per generation, stopping at the first error. The caller's itemDom is reloaded for each
    ''' generation, so afterwards it holds the last purge request. Error 5 means the id was not
    ''' found.
    ''' </summary>
    Private Sub DeleteItemEx(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument, ByVal id As String, ByVal ctName As String, ByRef conn As InnovatorDatabase)
        Dim sql As String
        Dim table_name As String
        Dim current_type_node As System.Xml.XmlElement = GetItemTypeFromCache(ctName, "name")

        If IsNothing(current_type_node) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("DeleteItem_InternalErrorDeleteFailed")
            SetErrorMessage(responseDom, 1, error_message, "ItemMethods: DeleteItem: GetItemTypeFromCache returned Nothing.")
            Exit Sub
        End If

        table_name = InnDatabase.GetTableName(current_type_node.GetAttribute("instance_data"))

        sql = "SELECT config_id FROM " & table_name & " WHERE id='" & id & "'"
        Dim rows As InnovatorDataSet

        rows = conn.ExecuteSelect(sql)

        If rows.Eof Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("DeleteItemEx_ItemNotVersionable")
            SetErrorMessage(responseDom, 5, error_message, "ItemMethods: DeleteItem: item is not versionable")
            Exit Sub
        End If

        'purge all generations of the item
        sql = "SELECT id FROM " & table_name & " WHERE config_id='" & rows.Item("config_id") & "'"
        rows = conn.ExecuteSelect(sql)

        Do While (Not rows.Eof)
            ' PurgeItem uses the id and type attributes of this request, so each generation is
            ' purged on its own.
            itemDom.LoadXml("<Item id='" & rows.Item(0) & "' type='" & ctName & "' action='purge' />")
            PurgeItem(itemDom, responseDom)
            If HasFault(responseDom, False) Then Exit Sub

            rows.MoveNext()
        Loop
    End Sub

    ''' <summary>
    ''' Finds the vault that holds a File through its Located relationship and returns that vault's
    ''' entry in files2DeleteDict, creating an empty table the first time a vault is seen. When the
    ''' file or a vault URL is missing, it writes an error into errorDom and returns Nothing.
    ''' errorDom is reset first so callers can test it for errors.
    ''' </summary>
    Private Function BeforeFileDelete(ByVal fileID As String, ByRef errorDom As System.Xml.XmlDocument) As System.Collections.Hashtable
        errorDom.LoadXml("<empty />")
        Dim Conn As InnovatorDatabase = InnDatabase
        Dim Rows As InnovatorDataSet
        Dim sql As String
        sql = " SELECT filename " & _
              " FROM " & InnDatabase.GetTableName("File") & _
              " WHERE id='" & fileID & "'"

        Rows = Conn.ExecuteSelect(sql)
        If Rows.Eof Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("BeforeFileDelete_FailedGetFileName", fileID)
            SetErrorMessage(errorDom, 1, error_message, "ItemMethods: BeforeFileDelete: File name for ID = " & fileID & " not found")

        Else
            Dim filename As String = Rows.Item("filename")

            Rows.Close()

            ' With id = (sub-select), the Located query must return at most one row. Only vaults
            ' with a non-null URL count.
            sql = " SELECT vault_url " & _
                  " FROM " & InnDatabase.GetTableName("Vault") & _
                  " WHERE id=" & "(" & _
                  "       SELECT related_id " & _
                  "       FROM " & InnDatabase.GetTableName("Located") & _
                  "       WHERE source_id='" & fileID & "'" & _
                  "       )" & _
                  "   AND vault_url IS NOT NULL"
            Rows = Conn.ExecuteSelect(sql)
            If Rows.Eof Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("BeforeFileDelete_FailedGetVault", filename)
                SetErrorMessage(errorDom, 1, error_message, "ItemMethods: BeforeFileDelete: Vault for the File " & filename & " not found")
            Else
                Dim vaultURL As String = Rows.Item("vault_url")
                Rows.Close()
                ' The per-vault table is shared by reference. PurgeItem_Implementation adds file
                ' ids to the returned object, and DeletePhysicalFiles later reads that same
                ' object.
                If Not files2DeleteDict.Contains(vaultURL) Then
                    files2DeleteDict.Add(vaultURL, New System.Collections.Hashtable)
                End If
                Dim pfilesPathHash As System.Collections.Hashtable =
                    files2DeleteDict.Item(vaultURL)
                Return pfilesPathHash
            End If

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Called from the Validate pass of PurgeItem_Implementation. Deletes the History rows whose
    ''' container belongs to the given ItemType, then the containers. The History rows go first
    ''' because they are selected through their containers.
    ''' </summary>
    Private Sub OnBeforeItemTypeValidate(ByVal ItemTypeID As String)
        Dim Conn As InnovatorDatabase

        Conn = InnDatabase
        Dim sql As String
        sql = "DELETE FROM " & InnDatabase.GetTableName("History") & _
              " WHERE source_id IN (" & _
                        "    SELECT id" & _
                        " FROM History_Container  " & _
                        "    WHERE itemtype_id = '" & ItemTypeID & "'" & _
                        "  )"
        Conn.ExecuteSQL(sql)

        sql = " DELETE FROM History_Container  " & _
            " WHERE itemtype_id = '" & ItemTypeID & "' "

        Conn.ExecuteSQL(sql)
    End Sub

    'system properties of data type item that are not followed when purging
    Private Shared Function name_is_SysPropsOfTypeItem(ByVal name As String) As Boolean
        ' Twelve names, compared case-sensitively, so for example "Source_Id" is not matched.
        Return (name = "id") OrElse
          (name = "source_id") OrElse
          (name = "related_id") OrElse
          (name = "config_id") OrElse
          (name = "locked_by_id") OrElse
          (name = "current_state") OrElse
          (name = "modified_by_id") OrElse
          (name = "created_by_id") OrElse
          (name = "permission_id") OrElse
          (name = "managed_by_id") OrElse
          (name = "owned_by_id") OrElse
          (name = "history_id")
    End Function

    ''' <summary>
    ''' Removes the physical files queued by BeforeFileDelete in two rounds over all vaults. First,
    ''' each vault gets a PrepareDeleteFile request listing its file ids; only when every vault has
    ''' accepted does a second round send ConfirmDeleteFile. Before each prepare request, a
    ''' RestoreFile envelope is stored for RestoreDeletedFiles. The first vault error stops with
    ''' code 1. The queue itself is not cleared here.
    ''' </summary>
    Friend Sub DeletePhysicalFiles(ByRef outDom As System.Xml.XmlDocument)

        outDom.LoadXml("<empty />")
        If files2DeleteDict.Count = 0 Then
            Exit Sub
        End If

        'two arrays for parallel access by index:
        'one for the vault urls and one for the file hashtables
        Dim pfilesPathHashArray() As System.Collections.Hashtable = New System.Collections.Hashtable(files2DeleteDict.Keys.Count - 1) {}
        Dim vaultUrlArray() As String = New String(files2DeleteDict.Keys.Count - 1) {}

        ' Hashtable enumerates Keys and Values in the same order, so index i of the two arrays
        ' always pairs a vault URL with its own file table.
        files2DeleteDict.Keys.CopyTo(vaultUrlArray, 0)
        files2DeleteDict.Values.CopyTo(pfilesPathHashArray, 0)

        Dim i, j As Integer
        Dim fileID, filePath As String
        Dim fileIdArray() As String = Nothing
        Dim filePathArray() As String = Nothing

        For i = 0 To files2DeleteDict.Count - 1
            Dim vaultURL As String = vaultUrlArray(i)
            Dim pfilesPathHash As System.Collections.Hashtable = pfilesPathHashArray(i)
            fileIdArray = New String(pfilesPathHash.Keys.Count - 1) {}
            filePathArray = New String(pfilesPathHash.Values.Count - 1) {}
            ' The same pairing applies to file ids and names; only the ids go into the requests.
            pfilesPathHash.Keys.CopyTo(fileIdArray, 0)
            pfilesPathHash.Values.CopyTo(filePathArray, 0)

            Dim requestFilesForVaultServer As String = ""
            Dim RestorePhysicalFiles As String = ""
            For j = 0 To pfilesPathHash.Count - 1
                fileID = fileIdArray(j)
                filePath = filePathArray(j)

                requestFilesForVaultServer = requestFilesForVaultServer & "<Item type='File' action='PrepareDeleteFile' id='" & fileID & "' />"
                RestorePhysicalFiles = RestorePhysicalFiles & "<Item type='File' action='RestoreFile' id='" & fileID & "' />"

            Next
            If requestFilesForVaultServer <> "" Then

                requestFilesForVaultServer = CCO.XML.WrapInEnvelope("<PrepareDeleteFile>" & requestFilesForVaultServer & "</PrepareDeleteFile>")
                RestorePhysicalFiles = CCO.XML.WrapInEnvelope("<RestoreFile>" & RestorePhysicalFiles & "</RestoreFile>")

                ' The restore envelope is stored before the prepare request is sent. A vault whose
                ' prepare fails still gets a RestoreFile request from RestoreDeletedFiles; vaults
                ' after it were never contacted and have no entry.
                preDeleteFilesDict.Add(vaultURL,
                                       RestorePhysicalFiles)
                CCO.Utilities.SendRequestToVaultServer(vaultURL, requestFilesForVaultServer, "PrepareDeleteFile", outDom)
                If HasFault(outDom, False) Then
                    Dim error_message As String = CCO.ErrorLookup.Lookup("DeletePhysicalFiles_FailedGetFiles", vaultURL, GetFaultDetails(outDom))
                    SetErrorMessage(outDom, 1, error_message, "ItemMethods: DeletePhysicalFiles: " & GetFaultString(outDom))
                    Exit Sub
                End If
            End If
        Next

        ' The confirm round runs only after every vault's prepare request succeeded.
        For i = 0 To files2DeleteDict.Count - 1
            Dim vaultURL As String = vaultUrlArray(i)
            Dim pfilesPathHash As System.Collections.Hashtable = pfilesPathHashArray(i)
            fileIdArray = New String(pfilesPathHash.Keys.Count - 1) {}
            filePathArray = New String(pfilesPathHash.Values.Count - 1) {}
            pfilesPathHash.Keys.CopyTo(fileIdArray, 0)
            pfilesPathHash.Values.CopyTo(filePathArray, 0)

            Dim requestFilesForVaultServer As String = ""
            For j = 0 To pfilesPathHash.Count - 1

                fileID = fileIdArray(j)
                filePath = filePathArray(j)

                requestFilesForVaultServer = requestFilesForVaultServer & "<Item type='File' action='ConfirmDeleteFile' id='" & fileID & "' />"
            Next

            If requestFilesForVaultServer <> "" Then

                requestFilesForVaultServer = CCO.XML.WrapInEnvelope("<ConfirmDeleteFile>" & requestFilesForVaultServer & "</ConfirmDeleteFile>")
                CCO.Utilities.SendRequestToVaultServer(vaultURL, requestFilesForVaultServer, "ConfirmDeleteFile", outDom)

                If HasFault(outDom, False) Then
                    Dim error_message As String = CCO.ErrorLookup.Lookup("DeletePhysicalFiles_FailedDeleteFiles", vaultURL, GetFaultDetails(outDom))

                    SetErrorMessage(outDom, 1, error_message, "ItemMethods: DeletePhysicalFiles: " & GetFaultString(outDom))
                    Exit Sub
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Sends each stored RestoreFile envelope to its vault in preDeleteFilesDict, stopping at the
    ''' first error with code 1. Nothing is sent when no file was queued or no prepare request was
    ''' built.
    ''' </summary>
    Friend Sub RestoreDeletedFiles(ByRef outDom As System.Xml.XmlDocument)

        outDom.LoadXml("<empty />")
        If files2DeleteDict.Count = 0 Or preDeleteFilesDict.Count = 0 Then
            Exit Sub
        End If

        ' The arrays are sized from files2DeleteDict, which has at least as many vaults as
        ' preDeleteFilesDict, because a restore entry is only made for a queued vault. The loop
        ' runs over preDeleteFilesDict.Count only.
        Dim vaultUrlArray() As String = New String(files2DeleteDict.Keys.Count - 1) {}
        Dim _RestorePhysicalFiles() As String = New String(files2DeleteDict.Keys.Count - 1) {}

        preDeleteFilesDict.Keys.CopyTo(vaultUrlArray, 0)
        preDeleteFilesDict.Values.CopyTo(_RestorePhysicalFiles, 0)

        Dim i As Integer

        For i = 0 To preDeleteFilesDict.Count - 1
            Dim vaultURL As String = vaultUrlArray(i)
            Dim RestorePhysicalFiles As String = _RestorePhysicalFiles(i)
            CCO.Utilities.SendRequestToVaultServer(vaultURL, RestorePhysicalFiles, "RestoreFile", outDom)
            If HasFault(outDom, False) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("DeletePhysicalFiles_FailedRestoreFiles", vaultURL, GetFaultDetails(outDom))
                SetErrorMessage(outDom, 1, error_message, "ItemMethods: DeletePhysicalFiles: " & GetFaultString(outDom))
                Exit Sub
            End If

        Next


    End Sub

    Friend Sub CreateItem(ByRef itemDom As System.Xml.XmlDocument, _
                          ByRef responseDom As System.Xml.XmlDocument)
        ' The short overload passes no additional item information.
        CreateItem(itemDom, Nothing, responseDom)
    End Sub


    Friend Sub CreateItem(ByRef itemDom As System.Xml.XmlDocument, _
                          ByRef AdditionalItemInfo As System.Collections.Hashtable, _
                          ByRef responseDom As System.Xml.XmlDocument)
        CreateItem_Implementaion(itemDom, AdditionalItemInfo, responseDom)
    End Sub

    ''' <summary>
    ''' Creates an item only if it does not exist yet. The request, optionally loaded from an export
    ''' file, first goes through GetItem. AddItem is called only when GetItem returns an error or an
    ''' empty document, so for an existing item the GetItem result stays as the response.
    ''' </summary>
    Private Sub CreateItem_Implementaion(ByRef itemDom As System.Xml.XmlDocument, _
                                         ByRef AdditionalItemInfo As System.Collections.Hashtable, _
                                         ByRef responseDom As System.Xml.XmlDocument)
        Dim Conn As InnovatorDatabase = InnDatabase
        Dim requestItemNode As System.Xml.XmlElement = GetRequestItem(itemDom)

        If IsNothing(requestItemNode) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("CreateItem_Implementation_InternalError")
            SetErrorMessage(responseDom, 1, error_message, "ItemMethods: CreateItem_Implementation: GetRequestItem out of itemDom returned Nothing")
            Exit Sub
        End If

        If requestItemNode.GetAttribute("file") <> "" Then
            itemDom = CreateXMLDocument()
            itemDom.Load(System.IO.Path.Combine(CCO.Server.MapPath("../export"), requestItemNode.GetAttribute("file") & ".xml"))

            requestItemNode = GetRequestItem(itemDom)

            If requestItemNode Is Nothing Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("CreateItem_Implementation_InternalError")
                SetErrorMessage(responseDom, 2, error_message, "ItemMethods: CreateItem_Implementation: File contains no Item")
                Exit Sub
            End If
        End If

        Me.GetItem(itemDom, responseDom)

        If HasFault(responseDom, False) Or responseDom.InnerXml = "" Then 'Empty Result = not found
            CCO.AddItem.AddItem(itemDom, AdditionalItemInfo, responseDom)

            ' AddItem errors are rewrapped with code 3.
            If HasFault(responseDom, False) Then
                SetErrorMessage(responseDom, 3, GetFaultDetails(responseDom), "ItemMethods: CreateItem_Implementation" & GetFaultString(responseDom))
                Exit Sub
            End If
        End If
    End Sub

    Public Sub Invoke_LockItem(ByRef itemDom As System.Xml.XmlDocument, _
                               ByRef responseDom As System.Xml.XmlDocument)
        LockItem(itemDom, responseDom)
    End Sub

    Public Sub Invoke_UnlockItem(ByRef itemDom As System.Xml.XmlDocument, _
                                 ByRef responseDom As System.Xml.XmlDocument)
        UnlockItem(itemDom, responseDom)
    End Sub

    ''' <summary>
    ''' Goes through the Public isLocked overload, which reads locked_by_id from the database.
    ''' </summary>
    Public Function Invoke_IsLocked(ByVal ItemTypeID As String, ByVal itemID As String, ByRef outDom As System.Xml.XmlDocument) As Boolean
        Return isLocked(ItemTypeID, itemID, outDom)
    End Function

    'LockItem locks the item and registers it in LockedItems if it is unlocked on logout
    Public Sub LockItem(ByRef itemDom As System.Xml.XmlDocument, _
                        ByRef responseDom As System.Xml.XmlDocument)

        ' Checks, in this order: type, id, ItemType, can_update permission and onBeforeLock. It
        ' then reads the row: any existing lock, even the caller's own, or a not_lockable item
        ' gives code 7. After writing the lock it clears the cache, runs onAfterLock and returns
        ' the item or "Ok.". For unlock_on_logout types it then adds a LockedItems row.
        Dim sql As String
        Dim Rows As InnovatorDataSet

        Dim iNode As System.Xml.XmlElement = itemDom.SelectSingleNode("//Item")
        If (iNode Is Nothing) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_InternalError")
            SetErrorMessage(responseDom, 1, error_message, "ItemMethods: LockItem: SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If

        ' Runs before the doGetItem attribute is read below, so the value this call leaves on the
        ' node is the one used.
        CCO.Utilities.SetDoGetItemAttribute(iNode)

        Dim type As String = iNode.GetAttribute("type")
        If type = "" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_InternalError")
            SetErrorMessage(responseDom, 2, error_message, "ItemMethods: LockItem: GetAttribute of type returned an empty string.")
            Exit Sub
        End If

        Dim id As String = iNode.GetAttribute("id")

        If id = "" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_InternalError")
            SetErrorMessage(responseDom, 3, error_message, "ItemMethods: LockItem: GetAttribute of id returned an empty string.")
            Exit Sub
        End If

        ' A missing doGetItem attribute reads as "", which means true; only "0" suppresses
        ' returning the item.
        Dim doGetItem As Boolean = (iNode.GetAttribute("doGetItem") <> "0")

        ' fill checkedout_path for Files
        Dim checkedout_path_update As String = ""
        Dim checkedout_path As String
        If type = "File" Then
            checkedout_path = GetItemProperty(iNode, "checkedout_path")
            ' Apostrophes are doubled so the path stays a valid SQL literal. The trailing ", "
            ' lets the assignment sit in front of locked_by_id in the SET list.
            checkedout_path_update = " checkedout_path='" & Replace(checkedout_path, "'", "''") & "', "
        End If
        Dim itemTypeNode As System.Xml.XmlElement = GetItemTypeFromCache(type, "name")
        Dim table_name As String
        Dim itemTypeID As String
        Dim UnlockOnLogout As Boolean
        Dim ctName As String
        If Not IsNothing(itemTypeNode) Then
            table_name = InnDatabase.GetTableName(itemTypeNode.GetAttribute("instance_data"))
            itemTypeID = itemTypeNode.GetAttribute("id")

            UnlockOnLogout = (itemTypeNode.GetAttribute("unlock_on_logout") = "1")
            ctName = itemTypeNode.GetAttribute("name")
        Else
            Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_SpecificItemTypeGetFailed", type)
            SetErrorMessage(responseDom, 4, error_message, "ItemMethods: LockItem: GetItemTypeFromCache of " & type & " returned Nothing.")
            Exit Sub
        End If

        If Not CCO.Permissions.GetPermissions(id, itemTypeID, "can_update", responseDom) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_InsufficientPermissions")
            SetErrorMessage(responseDom, 5, error_message, "ItemMethods: LockItem: You don't have permission to lock item.")
            Exit Sub
        End If

        If Not ExecuteServerEvent(itemDom, responseDom, itemTypeID, "onBeforeLock", False) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_onBeforeLockServerEventFailed", ctName, GetFaultDetails(responseDom))
            SetErrorMessage(responseDom, 10, error_message, "ItemMethods: LockItem " & GetFaultString(responseDom))
            Exit Sub
        End If

        Dim Conn As InnovatorDatabase = InnDatabase
        sql = " SELECT locked_by_id, " & _
              sqlNull() & "(not_lockable,'0') cannot_lock " & _
              " FROM " & table_name & _
              " WHERE id=@id"

        ' The id is sent as the parameter @id; the table name comes from the type and is
        ' concatenated.
        Rows = Conn.ExecuteSelect(sql, New Hashtable From {{"@id", id}})

        If Rows.Eof Then
            Dim Error_Message As String = CCO.ErrorLookup.Lookup("LockItem_SpecificItemNotFound", type, id)
            SetErrorMessage(responseDom, 6, Error_Message, "ItemMethods: LockItem: " & type & " with id '" & id & "' doesn't exist.")
            Exit Sub
        End If
        ' Any existing lock is refused with code 7, including one held by the caller, who gets the
        ' "already locked" message.
        If Not Rows.IsNull("locked_by_id") Then
            If CStr(Rows.Item("locked_by_id")) <> CCO.Variables.GetRunAsUserID Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_ItemIsLockedBySomeoneElse") '"Item is locked by someone else")
                SetErrorMessage(responseDom, 7, error_message, "ItemMethods: LockItem: " & type & " with id '" & id & "' is locked by another user.")
                Exit Sub
            Else
                Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_SpecificItemAlreadyLocked", type, id)
                SetErrorMessage(responseDom, 7, error_message, "ItemMethods: LockItem: " & type & " with id '" & id & "' is already locked.")
                Exit Sub
            End If
        End If

        ' The not_lockable flag, read as cannot_lock, blocks locking with code 7 when it is "1".
        If CStr(Rows.Item("cannot_lock")) = "1" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_SpecificItemCantBeLocked", type, id)
            SetErrorMessage(responseDom, 7, error_message, "ItemMethods: LockItem: " & type & " with id '" & id & "' cannot be locked.")
            Exit Sub
        End If

        ' The lock owner is the run-as user. For Files, the checkedout_path from the request is
        ' written in the same UPDATE.
        sql = " UPDATE " & table_name & _
              " SET " & checkedout_path_update & _
              "     locked_by_id='" & CCO.Variables.GetRunAsUserID & "' " & _
              " WHERE id='" & id & "'"
        Conn.ExecuteSQL(sql)

        CCO.Cache.ClearCachedItem(type, id)

        ' responseDom is reset so onAfterLock starts from an empty document rather than earlier
        ' permission or event output.
        responseDom.LoadXml("<empty />")

        If Not ExecuteServerEvent(itemDom, responseDom, itemTypeID, "onAfterLock", False) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("LockItem_onAfterLockServerEventFailed", ctName, GetFaultDetails(responseDom))
            SetErrorMessage(responseDom, 20, error_message, "ItemMethods: LockItem " & GetFaultString(responseDom))
            Exit Sub
        End If

        ' With doGetItem the freshly read item is returned; otherwise a plain "Ok." message.
        If doGetItem Then
            Dim copyOfDom As System.Xml.XmlDocument = CreateXMLDocument()
            copyOfDom.LoadXml("<Item type='" & type & "' id='" & id & "' />")
            CCO.GetItem.GetItem(copyOfDom, responseDom)
        Else
            MakeResponseMessage(responseDom, "Ok.")
        End If

        'LockedItems
        If Not HasFault(responseDom, False) And UnlockOnLogout Then

            ' For unlock_on_logout types the lock is recorded as a LockedItems row linking the
            ' item id, the ItemType id and the user. An error here returns code 11, and the item
            ' stays locked.
            Dim copyOfDom As System.Xml.XmlDocument = CreateXMLDocument()
            Dim responseDom2 As System.Xml.XmlDocument = CreateXMLDocument()

            copyOfDom.LoadXml("<Item type='LockedItems' action='add'>" & _
                              "<source_id>" & id & "</source_id>" & _
                              "<source_type>" & itemTypeID & "</source_type>" & _
                              "<related_id>" & GetUserID() & "</related_id></Item>")

            CCO.AddItem.AddItemEx(copyOfDom, responseDom2, type, Nothing)

            If HasFault(responseDom2, False) Then
                SetErrorMessage(responseDom, 11, GetFaultDetails(responseDom2), "ItemMethods: LockItem: " & GetFaultString(responseDom2))
                Exit Sub
            End If
            responseDom2 = Nothing
        End If

    End Sub

    ' Unlocks a locked item
    Public Sub UnlockItem(ByVal itemDom As System.Xml.XmlDocument, _
                          ByVal responseDom As System.Xml.XmlDocument)

        ' Works outside-in. First, Files referenced by file properties are unlocked through
        ' recursive calls. Then the item's own lock is checked and cleared. Then dependent related
        ' items under child relationships are unlocked recursively. Root or admin identities may
        ' clear locks held by others; everyone else only their own. After onAfterUnlock, the item
        ' or "Ok." is returned, and for unlock_on_logout types its LockedItems rows are deleted.
        Dim Conn As InnovatorDatabase = InnDatabase
        Dim sql As String
        Dim rows As InnovatorDataSet
        Dim UnlockOnLogout As Boolean
        Dim is_versionable As Boolean
        Dim rowCount As Integer
        Dim doGetItem As Boolean
        Dim itemTypeID As String

        Dim iNode As System.Xml.XmlElement = itemDom.SelectSingleNode("//Item")
        If (iNode Is Nothing) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("UnlockItem_InternalError")
            SetErrorMessage(responseDom, 1, error_message, "ItemMethods: UnlockItem: SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If

        CCO.Utilities.SetDoGetItemAttribute(iNode)

        Dim type As String = iNode.GetAttribute("type")
        If type = "" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("UnlockItem_InternalError")
            SetErrorMessage(responseDom, 2, error_message, "ItemMethods: UnlockItem: GetAttribute of type returned an empty string.")
            Exit Sub
        End If

        Dim id As String = iNode.GetAttribute("id")

        If id = "" Then
            Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_InternalError")
            SetErrorMessage(responseDom, 3, ErrorMessage, "ItemMethods: UnlockItem:  GetAttribute of id returned an empty string.")
            Exit Sub
        End If

        ' As in LockItem, a missing attribute means true.
        doGetItem = (iNode.GetAttribute("doGetItem") <> "0")

        ' fill checkedout_path for Files
        Dim checkedout_path_update As String = ""
        Dim checkedout_path As String
        If type = "File" Then
            checkedout_path = GetItemProperty(iNode, "checkedout_path")
            checkedout_path_update = " checkedout_path='" & Replace(checkedout_path, "'", "''") & "', "
        End If

        Dim itemTypeNode As System.Xml.XmlElement = GetItemTypeFromCache(type, "name")
        Dim table_name As String

        If Not IsNothing(itemTypeNode) Then
            table_name = InnDatabase.GetTableName(itemTypeNode.GetAttribute("instance_data"))
            itemTypeID = itemTypeNode.GetAttribute("id")

            is_versionable = (itemTypeNode.GetAttribute("is_versionable") = "1")
            UnlockOnLogout = (itemTypeNode.GetAttribute("unlock_on_logout") = "1")
        Else
            Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_SpecificItemTypeGetFailed", type)
            SetErrorMessage(responseDom, 4, ErrorMessage, "ItemMethods: UnlockItem: GetItemTypeFromCache of" & type & " returned Nothing")
            Exit Sub
        End If

        If Not ExecuteServerEvent(itemDom, responseDom, itemTypeID, "onBeforeUnlock", False) Then
            Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_onBeforeUnlockServerEventFailed", type, GetFaultDetails(responseDom))
            SetErrorMessage(responseDom, 10, ErrorMessage, "ItemMethods: UnlockItem: " & GetFaultString(responseDom))
            Exit Sub
        End If

        'unlock the files referenced by file properties
        Dim outDom As System.Xml.XmlDocument
        outDom = CreateXMLDocument()
        Dim fileItemTypeNode As System.Xml.XmlElement
        Dim fileId As String
        Dim propName As String
        ' Skipped for File items themselves. This also ends the recursion, since the nested
        ' UnlockItem calls below are for File items.
        If type <> "File" Then
            fileItemTypeNode = GetItemTypeFromCache("File", "name")

            If Not IsNothing(fileItemTypeNode) Then

                Dim fileTypeID As String = fileItemTypeNode.GetAttribute("id")
                Dim propertiesNodeList As System.Collections.IEnumerable = GetPropertiesFromCache(itemTypeID)
                Dim propNode As System.Xml.XmlElement
                Dim propDataType As String
                Dim propDataSource As String
                For Each propNode In propertiesNodeList
                    propDataType = propNode.GetAttribute("data_type")
                    propDataSource = propNode.GetAttribute("data_source")
                    If propDataType.ToLower = "item" AndAlso propDataSource = fileTypeID Then
                        propName = propNode.GetAttribute("name")

                        sql = " SELECT  id, locked_by_id" & _
                            " FROM {0}" & _
                            " WHERE id=(SELECT {1} FROM {2} WHERE id='{3}') "
                        Dim formatStr As String = sql
                        Dim mas As Object() = New Object(3) {}
                        mas(0) = InnDatabase.GetTableName("File")
                        mas(1) = propName
                        mas(2) = table_name
                        mas(3) = Replace(id, "'", "''")
                        ' The placeholders take the File table, the property column, this type's
                        ' table and the id with apostrophes doubled. The query selects the File
                        ' item that the property points to.
                        sql = String.Format(formatStr, mas)
                        ' Root or admin identities unlock the file no matter who holds it. Other
                        ' users unlock only files they locked themselves; a file locked by someone
                        ' else is left as it is.
                        If CCO.Permissions.UserHasRootOrAdminIdentity() Then
                            sql = sql & "  AND locked_by_id is not null"
                        Else
                            sql = sql & "  AND locked_by_id='" & CCO.Variables.GetRunAsUserID & "'"
                        End If

                        Dim propRows As InnovatorDataSet = Conn.ExecuteSelect(sql)

                        If Not propRows.Eof Then
                            fileId = propRows.Item("id")
                            outDom.LoadXml("<Item type='File' id='" & fileId & "' locked_by_id='" & propRows.Item("locked_by_id") & "' />")
                            ' The nested call runs the whole unlock sequence for the File and
                            ' writes into responseDom. An error is rewrapped with code 5, naming
                            ' the type and the property.
                            Me.UnlockItem(outDom, responseDom)
                            If HasFault(responseDom, False) Then

                                Dim msg As String = CCO.ErrorLookup.Lookup("UnlockItem_FilePropProcessingFailed", type, propName, GetFaultDetails(responseDom))
                                SetErrorMessage(responseDom, 5, msg, "ItemMethods: UnlockItem: " & GetFaultString(responseDom))
                                Exit Sub
                            End If
                        End If
                    End If
                Next
            End If
        End If

        'Now, when File items are unlocked, we can process main item
        responseDom.LoadXml("<empty />")

        'We need to get the current value of locked_by_id
        Dim locked_by_id As String

        ' The lock is read again after the file step, with the id as a parameter.
        sql = "SELECT locked_by_id FROM " & table_name & _
            " WHERE id=@id"

        rows = Conn.ExecuteSelect(sql, New Hashtable From {{"@id", id}})
        If rows.Eof Then
            Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_SpecificItemNotFound", type, id)
            SetErrorMessage(responseDom, 6, ErrorMessage, "ItemMethods: UnlockItem: " & type & " with id '" & id & "' doesn't exist.")
            Exit Sub
        End If

        ' An item that is not locked is answered with code 7 and a plain text message.
        If rows.IsNull("locked_by_id") Then
            SetErrorMessage(responseDom, 7, "the item is not locked")
            Exit Sub
        End If
        locked_by_id = rows.Item("locked_by_id")

        Dim userName As String = CCO.Variables.GetLoginName()
        Dim userID As String = CCO.Variables.GetRunAsUserID()
        ' Either a root or admin identity, or holding the lock, lets the unlock go on. Otherwise
        ' code 7 names the lock owner and the caller.
        If Not CCO.Permissions.UserHasRootOrAdminIdentity() And Not (locked_by_id = userID) Then
            Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_ItemTypeLockedBySomeoneElse", type, id)
            SetErrorMessage(responseDom, 7, ErrorMessage, "ItemMethods: UnlockItem: " & type & " with id '" & id & "' is locked by (" & locked_by_id & ") not by you " & userName & " (" & userID & ")")
            Exit Sub
        End If

        ' For versionable types, new_version is reset to '0' on unlock. A database exception is
        ' caught through On Error Resume Next and returned with Err.Number as the error code.
        If is_versionable Then
            'the unlock permission is already checked, so the update permission is not checked here
            On Error Resume Next
            rowCount = Conn.ExecuteSQL("update " & table_name & " set " & _
                                       "new_version='0' where id='" & id & "'")
            If Err.Number <> 0 Then
                Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_InternalError")
                SetErrorMessage(responseDom, Err.Number, ErrorMessage, "ItemMethods: UnlockItem: " & Err.Description)
                Exit Sub
            End If
            ' Restores normal exception handling right after the guarded statement.
            On Error GoTo 0
        End If

        sql = "update " & table_name & " set " & _
              checkedout_path_update & _
              " locked_by_id=NULL where id='" & id & "'"

        ' The same guarded pattern for the UPDATE that clears the lock; checkedout_path_update
        ' again comes before locked_by_id.
        On Error Resume Next
        rowCount = Conn.ExecuteSQL(sql)
        If Err.Number <> 0 Then
            Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_InternalError")
            SetErrorMessage(responseDom, Err.Number, ErrorMessage, "ItemMethods: UnlockItem: " & Err.Description)
            Exit Sub
        End If
        On Error GoTo 0

        ' Zero affected rows is reported as code 8, with the statement in the error text.
        If rowCount = 0 Then
            Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_InternalError")
            SetErrorMessage(responseDom, 8, ErrorMessage, "ItemMethods: UnlockItem: rowCount = 0: " & sql)
            Exit Sub
        End If

        Dim ItemTypeTable As String = InnDatabase.GetTableName("ItemType")
        Dim ActualItemTypeID As String = itemTypeID

        'unlock the dependent related items
        Dim childRel As System.Xml.XmlElement
        ' For each relationship type from GetRelListFromCache whose related ItemType is dependent,
        ' the related items of this item's relationships are unlocked recursively. Only items
        ' locked by the caller are included, or items locked by anyone for root or admin
        ' identities.
        Dim childRels As System.Collections.IList = CCO.Cache.GetRelListFromCache(ActualItemTypeID, False)
        For Each childRel In childRels

            Dim relTypeNode As System.Xml.XmlElement
            relTypeNode = GetItemTypeFromCache(childRel.GetAttribute("related_id"), "id")
            If Not IsNothing(relTypeNode) Then
                If relTypeNode.GetAttribute("is_dependent") = "1" Then
                    Dim currentReltype As System.Xml.XmlElement = GetItemTypeFromCache(childRel.GetAttribute("relationship_id"), "id")
                    If Not IsNothing(currentReltype) Then
                        Dim relatedItemTable = InnDatabase.GetTableName(relTypeNode.GetAttribute("instance_data"))
                        Dim relationshipTable = InnDatabase.GetTableName(currentReltype.GetAttribute("instance_data"))


                        Dim formatStr As String = " SELECT id,locked_by_id FROM {0} WHERE id in (select related_id from {1} where source_id ='{2}')"
                        sql = String.Format(formatStr, relatedItemTable, relationshipTable, id)


                        If Not CCO.Permissions.UserHasRootOrAdminIdentity() Then
                            sql = sql & " and locked_by_id = '" & CCO.Variables.GetRunAsUserID & "'"
                        Else
                            sql = sql & " and locked_by_id is not null "
                        End If

                        Dim notLockedRows As InnovatorDataSet = Conn.ExecuteSelect(sql)
                        Do While Not notLockedRows.Eof
                            Dim template As String = "<Item locked_by_id='{0}' type='{1}' id='{2}'/>"
                            outDom.LoadXml(String.Format(template, CStr(notLockedRows.Item("locked_by_id")), relTypeNode.GetAttribute("name"), CStr(notLockedRows.Item("id"))))
                            Me.UnlockItem(outDom, responseDom)
                            ' The first error closes the reader and returns, leaving responseDom
                            ' as the nested call wrote it.
                            If HasFault(responseDom, True) Then
                                notLockedRows.Close()
                                Exit Sub

                            End If
                            notLockedRows.MoveNext()
                        Loop
                        notLockedRows.Close()

                    End If
                End If
            End If
        Next
        CCO.Cache.ClearCachedItem(type, id)

        ' Reset so that onAfterUnlock starts from an empty document.
        responseDom.LoadXml("<empty />")

        If Not ExecuteServerEvent(itemDom, responseDom, itemTypeID, "onAfterUnlock", False) Then
            Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_onAfterUnlockServerEventFailed", type, GetFaultDetails(responseDom))
            SetErrorMessage(responseDom, 20, ErrorMessage, "ItemMethods: UnlockItem: " & GetFaultString(responseDom))
            Exit Sub
        End If

        If doGetItem Then
            ' Here the id is sent as a child element, whereas LockItem sends it as an id
            ' attribute.
            outDom.LoadXml("<Item type='" & type & "'><id>" & id & "</id></Item>")
            CCO.GetItem.GetItem(outDom, responseDom)
        Else
            MakeResponseMessage(responseDom, "Ok.")
        End If

        If Not HasFault(responseDom, False) And UnlockOnLogout Then 'LockedItems
            Dim copyOfDom2 As System.Xml.XmlDocument = CreateXMLDocument()
            ' Every LockedItems row for this item and type is removed through DeleteItem. The
            ' first error returns code 11.
            sql = "SELECT id FROM LockedItems WHERE source_id='" & id & "' AND source_type='" & itemTypeID & "'"
            Dim rows3 As InnovatorDataSet = Conn.ExecuteSelect(sql)
            Do While Not rows3.Eof
                outDom.LoadXml("<Item type='LockedItems' id='" & rows3.Item("id") & "' action='delete' />")
                DeleteItem(outDom, copyOfDom2)
                If HasFault(copyOfDom2, False) Then
                    Dim ErrorMessage As String = CCO.ErrorLookup.Lookup("UnlockItem_DeleteFailed", GetFaultDetails(copyOfDom2))
                    SetErrorMessage(responseDom, 11, ErrorMessage, "ItemMethods: UnlockItem: LockedItem delete failed (" & GetFaultString(copyOfDom2) & ")")
                    Exit Sub
                End If
                rows3.MoveNext()
            Loop
            copyOfDom2 = Nothing
        End If
        outDom = Nothing
    End Sub

    ''' <summary>
    ''' Wraps the lock check for a request Item. It validates type and id, resolves the ItemType,
    ''' and writes "true" or "false" as the result in responseDom. On a validation error it returns
    ''' False and leaves the error in responseDom.
    ''' </summary>
    Public Function Call_IsLocked(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument) As Boolean

        Dim type As String
        Dim iNode As System.Xml.XmlElement = itemDom.SelectSingleNode("//Item")
        If iNode Is Nothing Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("Call_IsLocked_InternalError")
            SetErrorMessage(responseDom, 1, error_message, "ItemMethods: Call_IsLocked: SelectSingleNode of Item returned Nothing.")
            Exit Function
        End If

        type = iNode.GetAttribute("type")
        If type = "" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("Call_IsLocked_InternalError")
            SetErrorMessage(responseDom, 2, error_message, "ItemMethods: Call_IsLocked: GetAttribute of type returned an empty string.")
            Exit Function
        End If

        Dim id As String = iNode.GetAttribute("id")
        If id = "" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("Call_IsLocked_InternalError")
            SetErrorMessage(responseDom, 3, error_message, "ItemMethods: Call_IsLocked: GetAttribute of id returned an empty string.")
            Exit Function
        End If

        Dim result As Boolean
        Dim itemTypeNode As System.Xml.XmlElement = GetItemTypeFromCache(type, "name")
        If Not IsNothing(itemTypeNode) Then
            Dim typeID As String = itemTypeNode.GetAttribute("id")
            ' responseDom is reset before the check. isLocked may write an error into it, and
            ' MakeBorders and SetResult are then applied to that same document.
            responseDom.LoadXml("<Empty />")
            result = Invoke_IsLocked(typeID, id, responseDom)
        Else
            Dim error_message As String = CCO.ErrorLookup.Lookup("Call_IsLocked_SpecificItemTypeGetFailed", type)
            SetErrorMessage(responseDom, 4, error_message, "ItemMethods: Call_IsLocked: GetItemTypeFromCache of " & type & " returned Nothing")
            Exit Function
        End If

        MakeBorders(responseDom)

        If result Then
            CCO.XML.SetResult(responseDom, "true")
        Else
            CCO.XML.SetResult(responseDom, "false")
        End If
        Return result
    End Function

    'isLocked returns True if the item is locked
    Friend Function isLocked(ByRef ItemTypeID As String, ByRef itemID As String, ByRef lockedById As String, ByRef outDom As System.Xml.XmlDocument) As Boolean
        Return isLocked_implementation(ItemTypeID, itemID, lockedById, False, outDom)
    End Function

    'isLocked returns True if the item is locked
    Public Function isLocked(ByRef ItemTypeID As String, ByRef itemID As String, ByRef outDom As System.Xml.XmlDocument) As Boolean
        ' Public overload: locked_by_id is read from the item's own row.
        Return isLocked_implementation(ItemTypeID, itemID, "", True, outDom)
    End Function

    ''' <summary>
    ''' Returns True when the run-as user holds the lock on the item, or, for a relationship or
    ''' dependent item, on the item above it. The parent item and its type are found and isLocked is
    ''' called again. The climb ends at a lock held by the caller, at an item that is neither a
    ''' relationship nor dependent (False), or at a relationship whose type names no parent (True).
    ''' Errors return False with a message in outDom.
    ''' </summary>
    Private Function isLocked_implementation(ByRef ItemTypeID As String, ByRef itemID As String, ByRef lockedById As String, ByRef isDBSelectRequired4LockedByID As Boolean, ByRef outDom As System.Xml.XmlDocument) As Boolean
        Dim sourceItemID As String = Nothing

        ' Shortcut: when the passed value already shows the run-as user as owner, no lookup is
        ' needed.
        If lockedById <> "" AndAlso lockedById = CCO.Variables.GetRunAsUserID Then Return True

        Dim Conn As InnovatorDatabase
        Dim sql As String
        Dim Rows As InnovatorDataSet
        Dim parentName As String = Nothing
        Dim relTypeNode As System.Xml.XmlElement = Nothing
        isLocked_implementation = False
        outDom.LoadXml("<empty />")

        Dim itemTypeNode As System.Xml.XmlElement = GetItemTypeFromCache(ItemTypeID, "id")
        If IsNothing(itemTypeNode) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("isLocked_FailedGetItemTypeWithID", ItemTypeID)
            SetErrorMessage(outDom, 1, error_message, "ItemMethods: isLocked: GetItemTypeFromCache of " & ItemTypeID & " returned Nothing")
            Exit Function
        End If

        Dim table_instance_data As String = InnDatabase.GetTableName(itemTypeNode.GetAttribute("instance_data"))
        Dim ItemTypeName As String = itemTypeNode.GetAttribute("name")
        Dim table_name As String = InnDatabase.GetTableName(itemTypeNode.GetAttribute("instance_data"))

        Dim is_dependent As Boolean = (itemTypeNode.GetAttribute("is_dependent") = "1")
        Dim is_relationship As Boolean = (itemTypeNode.GetAttribute("is_relationship") = "1")

        Conn = InnDatabase

        If lockedById = "" Then
            If isDBSelectRequired4LockedByID Then
                sql = " SELECT locked_by_id " & _
                      " FROM " & table_name & _
                      " WHERE id='" & itemID & "'"

                Rows = Conn.ExecuteSelect(sql)

                If Rows.Eof Then

                    Dim error_message As String = CCO.ErrorLookup.Lookup("isLocked_SpecificItemNotFound", ItemTypeName, itemID)
                    SetErrorMessage(outDom, 2, error_message, "ItemMethods: isLocked: Invalid " & ItemTypeName & " identifier (" & itemID & ")")
                    Exit Function
                End If

                lockedById = Rows.Item("locked_by_id", "")
                Rows.Close()
            End If
        End If

        ' A lock by the run-as user ends the check. A lock by another user does not; the parent
        ' chain is still examined.
        If lockedById = CCO.Variables.GetRunAsUserID Then
            Return True
        End If

        If is_relationship Then
            'a relationship is locked when its source item is locked
            If ItemTypeName = "RelationshipType" Then
                ' For a RelationshipType item, the parent comes from its cached relationship type;
                ' one without a source type counts as locked.
                relTypeNode = CCO.Cache.GetRelTypeFromCache(itemID, "id")
                If IsNothing(relTypeNode) Then
                    Dim error_message As String = CCO.ErrorLookup.Lookup("isLocked_FailedGetRelTypeWithID", itemID)
                    SetErrorMessage(outDom, 3, error_message, "ItemMethods: isLocked: RelationshipType not found")
                    Exit Function
                End If
                sourceItemID = relTypeNode.GetAttribute("source_id")
                If sourceItemID = "" Then Return True
            Else
                ' Other relationships read source_id from their own row.
                sql = " SELECT source_id " & _
                      " FROM " & table_name & _
                      " WHERE id='" & itemID & "'"

                Rows = Conn.ExecuteSelect(sql)
                sourceItemID = Rows.Item("source_id")
                Rows.Close()
            End If

            ' A relationship row without a source_id is never locked.
            If sourceItemID = "" Then Return False

            ' The relationship type supplies the parent's ItemType name; an empty name counts as
            ' locked.
            relTypeNode = CCO.Cache.GetRelTypeFromCache(ItemTypeID, "relationship_id")

            If IsNothing(relTypeNode) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("isLocked_FailedGetRelTypeWithID", ItemTypeID)
                SetErrorMessage(outDom, 4, error_message, "ItemMethods: isLocked: RelationshipType not found")

                Exit Function
            End If
            parentName = relTypeNode.GetAttribute("parent_itemtype_name")
            If parentName = "" Then
                Return True
            End If
        Else
            If is_dependent Then
                'a dependent item is locked when the source item of its relationship is locked
                sql = " SELECT i.name source_type, i.instance_data instance_data, i.id id " & _
                      " FROM   " & InnDatabase.GetTableName("ITEMTYPE") & " i, " & InnDatabase.GetTableName("RELATIONSHIPTYPE") & " rt " & _
                      " WHERE  rt.related_id = '" & ItemTypeID & "'" & _
                      "  AND    rt.relationship_id = i.id "

                ' Lists every relationship type whose related type is this dependent type, along
                ' with the table of the relationship ItemType.
                Rows = Conn.ExecuteSelect(sql)

                Dim relTypeId As String
                Dim instance_data As String
                Dim rel_id As String
                ' Scans those relationship tables for the first row whose related_id is this item.
                ' Exit While leaves Rows on the matching relationship type, which supplies the
                ' parent type below.
                While Not Rows.Eof
                    instance_data = Rows.Item("instance_data")
                    sql = " SELECT source_id, id " & _
                          " FROM " & InnDatabase.GetTableName(instance_data) & _
                          " WHERE  related_id='" & itemID & "'"

                    Dim Rows2 As InnovatorDataSet = Conn.ExecuteSelect(sql)

                    If Not Rows2.Eof Then
                        rel_id = Rows2.Item("id")
                        sourceItemID = Rows2.Item("source_id")
                        Rows2.Close()
                        Exit While
                    End If
                    Rows.MoveNext()
                End While

                ' Rows at Eof means no relationship points at the dependent item, so it is not
                ' locked.
                If Rows.Eof Then
                    Rows.Close()
                    Return False
                End If
                relTypeId = Rows.Item("id")

                Dim type As String = Rows.Item("source_type")
                Rows.Close()

                relTypeNode = CCO.Cache.GetRelTypeFromCache(relTypeId, "relationship_id")

                If IsNothing(relTypeNode) Then
                    Dim error_message As String = CCO.ErrorLookup.Lookup("isLocked_FailedGetRelTypeWithID", relTypeId)
                    SetErrorMessage(outDom, 5, error_message, "ItemMethods: isLocked: RelationshipType not found")

                    Exit Function
                End If
                parentName = relTypeNode.GetAttribute("parent_itemtype_name")

                ' Unlike the relationship branch above, a missing parent name here is an error,
                ' code 6.
                If parentName = "" Then
                    Dim error_message As String = CCO.ErrorLookup.Lookup("IsLocked_InternalError")
                    SetErrorMessage(outDom, 6, error_message, "ItemMethods: isLocked: parent ItemType not found")
                    Exit Function
                End If
            Else
                Return False
            End If
        End If

        itemTypeNode = GetItemTypeFromCache(parentName, "name")

        If IsNothing(itemTypeNode) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("IsLocked_InternalError")

            SetErrorMessage(outDom, 7, error_message, "ItemMethods: isLocked: GetItemTypeFromCache with source_type " & parentName & " returned Nothing")

            Exit Function
        End If
        Dim ParentID As String = itemTypeNode.GetAttribute("id")

        ' Climbs one level: the parent item's lock is checked with the Public overload, which
        ' reads it from the database.
        Return isLocked(ParentID, sourceItemID, outDom)
    End Function

    ''' <summary>
    ''' Walks up from the item and returns True as soon as a row in the chain has any non-null
    ''' locked_by_id, whoever holds it. A non-relationship item without a lock gives False. Errors
    ''' return True with a message in outDom, and so does reaching a relationship type with no
    ''' source type.
    ''' </summary>
    Public Function isLockedByAny(ByVal ItemTypeID As String, ByVal itemID As String, ByRef outDom As System.Xml.XmlDocument) As Boolean
        outDom.LoadXml("<empty />")

        Dim Conn As InnovatorDatabase
        Dim returnValue As Boolean = True
        Conn = InnDatabase
        Dim is_relationship As Boolean
        Dim itemTypeNode As System.Xml.XmlElement
        Dim typeName As String
        Dim result As String = Nothing

        Do
            Dim relTypeNode As System.Xml.XmlElement
            itemTypeNode = GetItemTypeFromCache(ItemTypeID, "id")
            If IsNothing(itemTypeNode) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("isLockedByAny_FailedGetItemTypeWithID", ItemTypeID)
                SetErrorMessage(outDom, Err.Number, error_message, "ItemMethods: isLockedByAny: GetItemTypeFromCache of id" & ItemTypeID & " returned Nothing")
                Exit Do
            End If

            Dim table_name As String = InnDatabase.GetTableName(itemTypeNode.GetAttribute("instance_data"))
            is_relationship = (itemTypeNode.GetAttribute("is_relationship") = "1")
            typeName = itemTypeNode.GetAttribute("name")
            Dim sql As String = "select locked_by_id from " & table_name & " where id='" & itemID & "'"
            Dim rows As InnovatorDataSet = Conn.ExecuteSelect(sql)
            If rows.Eof Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("isLockedByAny_FailedGetItemWithID", typeName, itemID)
                SetErrorMessage(outDom, Err.Number, error_message, "ItemMethods: isLockedByAny: " & Err.Description)
                Exit Do
            End If

            If Not rows.IsNull(0) Then
                result = rows.Item(0)
                returnValue = True
                Exit Do
            End If

            If Not is_relationship Then
                returnValue = False
                Exit Do
            End If

            'go up to the source of the relationship
            relTypeNode = CCO.Cache.GetRelTypeFromCache(typeName, "name")
            If IsNothing(relTypeNode) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("IsLockedByAny_SpecificRelTypeGetFailed", typeName)
                SetErrorMessage(outDom, Err.Number, error_message, "ItemMethods: isLockedbyAny: GetRelTypeFromCache of " & typeName & " returned Nothing")
                Exit Do
            End If
            ' The next round uses the cached relationship type's id attribute as the item id and
            ' its source_id as the ItemType id.
            itemID = relTypeNode.GetAttribute("id")
            ItemTypeID = relTypeNode.GetAttribute("source_id")

            If ItemTypeID = "" Then
                'the top level item has been reached
                If Not (result = Nothing Or result = "") Then Exit Do
                returnValue = True
                Exit Do
            End If
        Loop

        Return returnValue
    End Function

    ''' <summary>
    ''' Creates a new generation of a versionable item by copying its row with INSERT ... SELECT
    ''' under a new id. Floating references and relationships then move to the copy, and child
    ''' relationships are duplicated. The old version is unlocked when the caller holds its lock,
    ''' unless version_do_unlock="0". dictIDs receives each old relationship id mapped to its copy.
    ''' The response is the new version, read through GetItem. Error codes 1 to 11 mark the step.
    ''' </summary>
    Public Sub VersionItem(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument, ByRef dictIDs As System.Collections.Hashtable)
        Dim Conn As InnovatorDatabase
        Dim tableName As String
        Dim uniqName As String
        Dim newID As String
        Dim newMajorVer As String
        Dim id As String
        Dim typeID As String
        Dim typeName As String
        Dim config_id As String
        Dim instance_data As String
        Dim table_name As String
        Dim current_state As String
        Dim Value As String
        Dim id_Type_Node As System.Xml.XmlElement

        Conn = InnDatabase
        Dim iNode As System.Xml.XmlElement = itemDom.SelectSingleNode("//Item")
        If (iNode Is Nothing) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("VersionItem_InternalError")
            SetErrorMessage(responseDom, 1, error_message, "ItemMethods: VersionItem: SelectSingleNode of Item returned Nothing")
            Exit Sub
        End If

        ' Only the presence of the id attribute is checked, not its value.
        If iNode.HasAttribute("id") Then
            id = iNode.GetAttribute("id")
        Else
            Dim error_message As String = CCO.ErrorLookup.Lookup("VersionItem_InternalError")
            SetErrorMessage(responseDom, 2, error_message, "ItemMethods: VersionItem: GetAttribute of id returned an empty string")
            Exit Sub
        End If

        'Get item type definition.
        If iNode.HasAttribute("type") Then
            typeName = iNode.GetAttribute("type")
            id_Type_Node = GetItemTypeFromCache(typeName, "name")
        ElseIf iNode.HasAttribute("typeId") Then
            typeID = iNode.GetAttribute("typeId")
            id_Type_Node = GetItemTypeFromCache(typeID, "id")
        Else
            Dim error_message As String = CCO.ErrorLookup.Lookup("VersionItem_InternalError")
            SetErrorMessage(responseDom, 3, error_message, "ItemMethods: VersionItem: HasAttribute of typeId returned false")
            Exit Sub
        End If

        ' Whichever attribute was used, both the id and the name are taken from the cached
        ' ItemType.
        typeID = id_Type_Node.GetAttribute("id")
        typeName = id_Type_Node.GetAttribute("name")
        instance_data = id_Type_Node.GetAttribute("instance_data")

        Dim is_versionable As String = id_Type_Node.GetAttribute("is_versionable")
        ' The type must have is_versionable="1"; otherwise code 4.
        If Not id_Type_Node.HasAttribute("is_versionable") Or Not is_versionable = "1" Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("VersionItem_ItemTypeNotVersionable")
            SetErrorMessage(responseDom, 4, error_message, "ItemMethods: VersionItem: ItemType is not versionable")
            Exit Sub
        End If

        If iNode.HasAttribute("version_do_unlock") Then
            ' version_do_unlock defaults to "1"; any other value leaves the old version locked
            ' after versioning.
            Value = iNode.GetAttribute("version_do_unlock")
        Else
            Value = "1"
        End If

        'Execute Version.

        newID = CCO.Utilities.NewID

        table_name = InnDatabase.GetTableName(instance_data)
        ' The item row supplies the config_id shared by all generations, the current state and the
        ' major revision. The id is passed as a parameter.
        Dim sql As String = " SELECT config_id, permission_id, current_state, major_rev " & _
                            " FROM " & table_name & _
                            " WHERE ID=@id"

        Dim Rows As InnovatorDataSet = Conn.ExecuteSelect(sql, New Hashtable From {{"@id", id}})

        If Rows.Eof Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("VersionItem_SpecificItemNotFound", typeName, id)
            SetErrorMessage(responseDom, 5, error_message, "ItemMethods: VersionItem: " & typeName & " with id """ & id & """ not found")
            Exit Sub
        End If

        config_id = Rows.Item("config_id", "")
        current_state = Rows.Item("current_state", "")
        newMajorVer = Rows.Item("major_rev", Nothing)

        Rows.Close()
        Rows = Nothing
        ' Every generation of the config loses is_current; the copy inserted below gets is_current
        ' '1'. clearcachewhere runs first because it selects the affected rows with this same
        ' clause.
        Dim clause As String = " WHERE config_id = '" & config_id & "'"
        sql = " UPDATE " & table_name & _
              " SET is_current='0'" & clause

        clearcachewhere(table_name, clause)

        Conn.ExecuteSQL(sql)

        ' check permission to version
        If Not CCO.Permissions.GetPermissions(id, typeID, "can_update", responseDom) Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("VersionItem_FailedInsufficientPermissions", typeName)
            SetErrorMessage(responseDom, 6, error_message, "ItemMethods: VersionItem: GetPermissions for " & typeName & " returned false")
            Exit Sub
        End If

        If Not ExecuteServerEvent(itemDom, responseDom, typeID, "onBeforeVersion", False) Then Exit Sub

        Dim is_released As Boolean = False
        'the new version gets a new revision if the old one is released
        If current_state.Length > 0 Then
            sql = " SELECT " & sqlNull() & "(set_is_released,'0') set_is_released " & _
                  " FROM " & InnDatabase.GetTableName("LIFE_CYCLE_STATE") & _
                  " WHERE id='" & current_state & "'"

            Rows = Conn.ExecuteSelect(sql)

            If Not Rows.Eof Then
                Dim revisions As String
                If id_Type_Node.HasAttribute("revisions") Then
                    revisions = id_Type_Node.GetAttribute("revisions")

                Else
                    revisions = Nothing
                End If
                ' The old version counts as released only when its state has set_is_released and
                ' the ItemType has a revisions attribute. For a released source, the copy gets a
                ' new major revision and a null effective_date.
                is_released = (CStr(Rows.Item("set_is_released")) = "1") And Not IsNothing(revisions)
            End If
            Rows.Close()
            Rows = Nothing
        End If
        ' copy the top object
        Dim itemProperty As System.Xml.XmlElement
        Dim sqlFields As New System.Text.StringBuilder
        Dim sqlValues As New System.Text.StringBuilder
        Dim nextRevision As String


        ' Builds matching column and value lists for the INSERT ... SELECT below. Most values are
        ' just the column name, so the copy takes the old row's value; the names handled here get
        ' fixed values instead. federated and foreign properties are left out of both lists.
        For Each itemProperty In GetPropertiesFromCache(typeID)
            uniqName = itemProperty.GetAttribute("name")
            Dim dataType As String = itemProperty.GetAttribute("data_type")
            If Not (dataType = "federated" Or dataType = "foreign") Then
                If sqlFields.Length <> 0 Then
                    sqlFields.Append(",")
                    sqlValues.Append(",")
                End If

                sqlFields.Append(uniqName)

                If uniqName = "id" Then
                    sqlValues.Append("'")
                    sqlValues.Append(newID)
                    sqlValues.Append("'")
                ElseIf uniqName = "config_id" Then
                    sqlValues.Append("'")
                    sqlValues.Append(config_id)
                    sqlValues.Append("'")
                ElseIf uniqName = "is_current" Then
                    sqlValues.Append("'1'")
                ElseIf uniqName = "new_version" Then
                    sqlValues.Append("'1'")
                ElseIf uniqName = "release_date" Then
                    sqlValues.Append("NULL")
                ElseIf uniqName = "effective_date" And is_released Then
                    sqlValues.Append("NULL")
                ElseIf uniqName = "generation" Then
                    ' generation becomes one more than the highest generation in the config.
                    ' Example: with generations 1 to 3 present, the copy gets 4.
                    sqlValues.Append("(SELECT max(generation) ")
                    sqlValues.Append(" FROM ")
                    sqlValues.Append(InnDatabase.GetTableName(instance_data))
                    sqlValues.Append(" WHERE config_id='")
                    sqlValues.Append(config_id)
                    sqlValues.Append("')+1")
                ElseIf uniqName = "locked_by_id" Then
                    'set the new version locked by current user always
                    sqlValues.Append("'")
                    sqlValues.Append(CCO.Variables.GetRunAsUserID)
                    sqlValues.Append("'")
                ElseIf uniqName = "major_rev" Then
                    ' For a released source, the next revision comes from GetNextRevision on the
                    ' old major_rev. An error there stops the versioning before any row is
                    ' inserted.
                    If is_released Then
                        nextRevision = CCO.Utilities.GetNextRevision(typeName, newMajorVer, responseDom)
                        If CCO.XML.HasFault(responseDom, False) Then
                            'Version failed
                            Exit Sub
                        End If
                        sqlValues.Append("'")
                        sqlValues.Append(nextRevision)
                        sqlValues.Append("'")
                    Else
                        sqlValues.Append(uniqName)
                    End If
                Else
                    sqlValues.Append(uniqName)
                End If
            End If
        Next

        ' One statement copies the old row: each listed column gets either the old value or the
        ' override built above, selected from the row with the old id.
        sql = "INSERT INTO " & table_name & "(" & sqlFields.ToString & ")" & _
              " (SELECT " & sqlValues.ToString & _
              " FROM " & table_name & _
              " WHERE id='" & id & "')"

        Conn.ExecuteSQL(sql)

        Dim outDom As System.Xml.XmlDocument
        outDom = CreateXMLDocument()

        ' When the caller holds the lock on the old version, that version is unlocked here if
        ' version_do_unlock is "1".
        If CCO.ItemMethods.isLocked(typeID, id, responseDom) Then
            'unlock the previous version
            If Value = "1" Then
                responseDom.LoadXml("<empty />")

                outDom.LoadXml("<Item type='" & typeName & "' id='" & id & "' />")

                responseDom.LoadXml("<empty />")
                Me.UnlockItem(outDom, responseDom)
                If HasFault(responseDom, False) Then
                    Dim error_message As String = CCO.ErrorLookup.Lookup("VersionItem_FailedUnlockOldVersion", GetFaultDetails(responseDom))
                    SetErrorMessage(responseDom, 8, error_message, "ItemMethods: VersionItem: " & GetFaultString(responseDom))
                    Exit Sub
                End If
            End If
        Else
            ' Otherwise, when isLockedByAny reports a lock and no error, code 9 is returned with a
            ' plain text message.
            If CCO.ItemMethods.isLockedByAny(typeID, id, responseDom) And Not HasFault(responseDom, False) Then
                Dim errorMessage As String = "Item is not locked by you"
                SetErrorMessage(responseDom, 9, errorMessage)
                Exit Sub
            End If
        End If

        'floating item properties are moved to the new version
        Dim typesOfTypes As String = polytype_ids_sql_predicate(typeID)
        ' Finds every item property, of any ItemType, whose data source is this type or a poly
        ' type and whose item_behavior is float or hard_float. Each such column is then moved to
        ' the new id.
        sql = " SELECT source_id, name " & _
              " FROM " & InnDatabase.GetTableName("Property") & _
              " WHERE data_type='item' " & _
              "   AND data_source " & typesOfTypes & _
              "   AND (item_behavior = 'float' OR item_behavior = 'hard_float') " & _
              "  AND name != 'source_id' " & _
              "   AND name != 'related_id'" & _
              "   AND name != 'config_id' " & _
              "   AND name != 'id' "
        Rows = Conn.ExecuteSelect(sql)

        Dim sourceTypeID As String
        Dim sourceType As String
        Dim itemTypeNode As System.Xml.XmlElement
        Do While Not Rows.Eof
            sourceTypeID = ""
            sourceType = CType(Rows.Item("name"), String) 'property name
            itemTypeNode = Nothing

            If Not Rows.IsNull("source_id") Then
                sourceTypeID = CType(Rows.Item("source_id"), String)
                itemTypeNode = GetItemTypeFromCache(sourceTypeID, "id")
            End If

            If IsNothing(itemTypeNode) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("VersionItem_FailedGetItemWithID", sourceTypeID)
                SetErrorMessage(responseDom, 9, error_message, "ItemMethods: VersionItem: ItemType with id " & sourceTypeID & " not found")
                Exit Sub
            End If

            table_name = InnDatabase.GetTableName(itemTypeNode.GetAttribute("instance_data"))
            ' The sub-select joins the versioned table with itself on config_id to list every
            ' generation id of this item, the new copy included, so references to any generation
            ' move to newID. Example: a column that holds generation 2 of a config whose newest
            ' copy is 4 is set to 4.
            clause = " WHERE " & sourceType & " IN " & _
                          "(SELECT t2.id FROM " & Conn.GetTableName(instance_data) & " t1 INNER JOIN " & Conn.GetTableName(instance_data) & " t2 " & _
                          "ON t1.config_id=t2.config_id WHERE t1.id='" & id & "')"
            sql = " UPDATE " & table_name & _
                  " SET " & sourceType & "='" & newID & "'" & _
                       clause

            ' clearcachewhere runs before the UPDATE so it still finds the rows that hold an old
            ' generation id.
            clearcachewhere(table_name, clause)

            Conn.ExecuteSQL(sql)
            Rows.MoveNext()
        Loop
        Rows.Close()
        Rows = Nothing

        ' For a File, BeforeVersionFile registers the new file id as a clone of the old one. Other
        ' types reset outDom for the error test below.
        If typeName = "File" Then 'create a physical copy of the file
            BeforeVersionFile(id, newID, outDom)
        Else
            outDom.LoadXml("<empty />")
        End If

        If HasFault(outDom, False) Then
            SetErrorMessage(responseDom, 10, GetFaultDetails(outDom), GetFaultString(outDom))
            Exit Sub
        End If

        Dim Life_Cycle_Map_Table_Name As String = InnDatabase.GetTableName("Life_Cycle_Map")
        Dim Life_Cycle_State_Table_Name As String = InnDatabase.GetTableName("Life_Cycle_State")

        ' Returns the life cycle map's start_state only when the new version's current_state is a
        ' state with set_is_released = '1'. In that case the new version's life cycle is reset.
        sql = " SELECT " & sqlNull() & "(start_state,'') start_state " & _
                " FROM " & Life_Cycle_Map_Table_Name & " WHERE id=( SELECT source_id " & _
                " FROM " & Life_Cycle_State_Table_Name & " WHERE id =( SELECT current_state " & _
                " FROM " & InnDatabase.GetTableName(instance_data) & " WHERE id='" & newID & "' and current_state IS NOT NULL)AND set_is_released = '1')"

        Rows = Conn.ExecuteSelect(sql)

        If Not Rows.Eof AndAlso Not Rows.IsNull("start_state") Then
            'a new version of a released item starts its lifecycle again
            outDom.LoadXml("<Item type='" & typeName & "' id='" & newID & "' />")
            CCO.LifeCycle.ResetLifecycle(outDom, responseDom)

            If HasFault(responseDom, False) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("VersionItem_ResetLifeCycleFailed", GetFaultDetails(responseDom))
                SetErrorMessage(responseDom, 10, error_message, "ItemMethods: VersionItem: " & GetFaultString(responseDom))
                Exit Sub
            End If
        End If

        Rows.Close()
        Rows = Nothing

        'floating relationships point to the new version
        sql = " SELECT c.instance_data " & _
              " FROM   itemtype c, relationshiptype r " & _
              " WHERE  c.id=r.relationship_id " & _
              " AND    r.related_id " & typesOfTypes
        ' Lists the tables of every relationship type whose related type is this type or a poly
        ' type. In each table, float and hard_float relationships that point at any generation of
        ' this item are moved to newID.
        Rows = Conn.ExecuteSelect(sql)
        While Not Rows.Eof
            tableName = InnDatabase.GetTableName(Rows.Item("instance_data"))
            table_name = tableName
            clause = " WHERE (related_id IN (SELECT t2.id FROM " & Conn.GetTableName(instance_data) & " t1 INNER JOIN " & Conn.GetTableName(instance_data) & " t2 " & _
                          "ON t1.config_id=t2.config_id WHERE t1.id='" & id & "'))" & _
                          "   AND (behavior='float' OR behavior='hard_float')"
            sql = " UPDATE " & tableName & _
                  " SET related_id='" & newID & "'" & _
                  clause

            clearcachewhere(table_name, clause)
            Conn.ExecuteSQL(sql)
            Rows.MoveNext()
        End While
        Rows.Close()
        Rows = Nothing

        ' rebuild child items

        Dim childRelTypeArray As System.Collections.IList

        ' For each relationship type from GetRelListFromCache, every relationship of the old
        ' version is copied with CopyItem2. The copy is attached to newID with the relationship
        ' type's behavior, and the old relationship is frozen as hard_fixed.
        childRelTypeArray = CCO.Cache.GetRelListFromCache(typeID, True)
        If childRelTypeArray.Count > 0 Then
            Dim relTypeID As String
            Dim relTypeIDTable As String
            Dim relatedName As String
            Dim relationshipID As String
            Dim relID As String
            Dim childRelTypeNode As System.Xml.XmlElement
            For Each childRelTypeNode In childRelTypeArray

                relTypeIDTable = InnDatabase.GetTableName(childRelTypeNode.GetAttribute("instance_data"))
                relID = childRelTypeNode.GetAttribute("related_id")
                relatedName = childRelTypeNode.GetAttribute("name")

                sql = " SELECT id  FROM " & relTypeIDTable & " WHERE source_id='" & id & "'"
                Dim Rows2 As InnovatorDataSet = Conn.ExecuteSelect(sql)
                Do Until Rows2.Eof
                    relationshipID = Rows2.Item("id")
                    ' The caller's itemDom is reused as the copy request for each relationship, so
                    ' after this loop it no longer holds the original request.
                    itemDom.LoadXml("<Item type='" & relatedName & "' id='" & relationshipID & "' copy_config_id='0' do_lock='0' parent_type_name='" & typeName & "' do_related_copy='0' />")
                    SetItemProperty(itemDom.DocumentElement, "source_id", id)
                    CCO.ExportImport.CopyItem2(itemDom, responseDom)

                    If HasFault(responseDom, False) Then
                        SetErrorMessage(responseDom, 11, GetFaultDetails(responseDom), GetFaultString(responseDom))
                        Exit Sub
                    End If
                    ' The copied relationship is read from Envelope/Body/Result/Item of the
                    ' response.
                    iNode = responseDom.SelectSingleNode("Envelope/Body/Result/Item")
                    relTypeID = iNode.GetAttribute("id")
                    Dim copyRelatedID As String = CCO.XML.GetItemProperty(iNode, "related_id")
                    'the old relationship stays with the old version
                    table_name = relTypeIDTable
                    clause = " WHERE id='" & relationshipID & "'"
                    sql = " UPDATE " & relTypeIDTable & _
                          " SET behavior='hard_fixed'" & _
                          clause
                    clearcachewhere(table_name, clause)
                    Conn.ExecuteSQL(sql)

                    Dim relatedClause As String = ""
                    ' When the related ItemType is versionable and the copy has a related item,
                    ' the copy's related_id moves to the current generation of that item's config.
                    ' Otherwise it keeps the copied value.
                    If Not IsNothing(relID) AndAlso relID.Length > 0 AndAlso Not IsNothing(copyRelatedID) AndAlso copyRelatedID.Length > 0 Then
                        Dim relatedTypeNode As System.Xml.XmlElement = GetItemTypeFromCache(relID, "id")
                        If relatedTypeNode.GetAttribute("is_versionable") = "1" Then
                            table_name = InnDatabase.GetTableName(relatedTypeNode.GetAttribute("instance_data"))
                            sql = " SELECT id FROM " & table_name & " WHERE config_id=(" & _
                                     "   SELECT config_id FROM " & table_name & " WHERE id='" & copyRelatedID & "')" & _
                                     "  AND is_current='1'"

                            Rows = Conn.ExecuteSelect(sql)
                            If Rows.Eof = False Then
                                Dim relVersionID As String = Rows.Item("id")
                                relatedClause = ", related_id = '" & relVersionID & "'"
                            End If
                            Rows.Close()
                        End If
                    End If

                    'relationship behavior of the relationship type
                    Dim behaviorSelect As String = " (SELECT behavior" & _
                         " FROM " & InnDatabase.GetTableName("relationshiptype") & _
                         " WHERE name='" & relatedName & "')"

                    ' The copy takes the behavior defined on the relationship type, looked up by
                    ' name in a sub-select. relatedClause is appended only when a current
                    ' generation was found.
                    table_name = relTypeIDTable
                    sql = " UPDATE " & relTypeIDTable & _
                          " SET source_id='" & newID & "', behavior=" & behaviorSelect

                    If relatedClause.Length > 0 Then sql = sql & relatedClause

                    sql = sql & " WHERE  id='" & relTypeID & "'"

                    ' dictIDs is filled with Hashtable.Add, which raises an exception if the old
                    ' relationship id is already present.
                    Conn.ExecuteSQL(sql)
                    'map the old relationship id to the new one
                    dictIDs.Add(relationshipID, relTypeID)
                    Rows2.MoveNext()
                Loop
                Rows2.Close()
                Rows2 = Nothing

            Next
        End If

        ' execute OnAfterVersion server event of the original item

        Dim eventArray As System.Collections.IList
        ' onAfterVersion runs only when such events exist. The old item is read through GetItem
        ' into itemDom, and that document is passed to the event.
        eventArray = CCO.Cache.GetEventFromCache(typeID, "onAfterVersion")
        If eventArray.Count > 0 Then
            outDom.LoadXml("<Item type='" & typeName & "' id='" & id & "' />")

            Me.GetItem(outDom, itemDom)
            outDom.ReplaceChild(outDom.ImportNode(itemDom.DocumentElement, True), outDom.DocumentElement)
            If Not ExecuteServerEvent(itemDom, responseDom, typeID, "onAfterVersion", False) Then Exit Sub
        End If

        ' The response is the new version, read through GetItem.
        outDom.LoadXml("<Item type='" & typeName & "' id='" & newID & "' />")
        Me.GetItem(outDom, responseDom)

    End Sub

    ''' <summary>
    ''' Selects the ids of the table_name rows that match where_clause, which must begin with WHERE,
    ''' and clears each one from the cache by table and id. Callers run it before their UPDATE with
    ''' the same clause, while the rows still match.
    ''' </summary>
    Public Sub clearcachewhere(ByVal table_name As String, ByVal where_clause As String)
        CCO.Startup.debuglog("clearcachewhere", table_name)
        Dim Conn As InnovatorDatabase
        Dim Rows As InnovatorDataSet
        Dim sql As String
        Dim typeID As String
        Conn = InnDatabase
        sql = "SELECT id FROM " & table_name & " " & where_clause
        Rows = Conn.ExecuteSelect(sql)
        Do Until Rows.Eof
            typeID = Rows.Item("id")
            CCO.Cache.ClearCacheByID(table_name, typeID)
            Rows.MoveNext()
        Loop
        Rows.Close()
    End Sub

    ''' <summary>
    ''' Lists the items that refer to the given item. For each property whose data_source is the
    ''' item's ItemType, the owning type's table is searched for rows whose column holds the id.
    ''' Each distinct id is added once, as an Item with its type, under the Result element built by
    ''' MakeBorders.
    ''' </summary>
    Public Sub GetAffectedItems(ByRef inDom As System.Xml.XmlDocument, ByRef outDom As System.Xml.XmlDocument)

        Dim Conn As InnovatorDatabase
        Dim Rows As InnovatorDataSet
        Dim Rows2 As InnovatorDataSet
        Dim sql As String
        Dim source_id As String
        Dim tableName As String
        Dim ItemTypeID As String
        Dim id As String
        Dim iNode As System.Xml.XmlElement = inDom.SelectSingleNode("//Item")
        If iNode Is Nothing Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("GetAffectedItems_InternalError")
            SetErrorMessage(outDom, 1, error_message, "ItemMethods: GetAffectedItems: SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If
        id = iNode.GetAttribute("id")
        Dim type As String = iNode.GetAttribute("type")
        Dim typeNode As System.Xml.XmlElement = GetItemTypeFromCache(type, "name")
        If Not IsNothing(typeNode) Then
            ItemTypeID = typeNode.GetAttribute("id")
        Else
            Dim error_message As String = CCO.ErrorLookup.Lookup("GetAffectedItems_SpecificItemTypeNotVersionable", type)
            SetErrorMessage(outDom, 2, error_message, "ItemMethods: GetAffectedItems: ItemType """ & type & """ is not versionable.")
            Exit Sub
        End If

        Conn = InnDatabase
        ' name2 is the property name; name and instance_data describe the ItemType that owns it.
        ' The join refers to the ItemType table by the literal name itemtype.
        sql = "SELECT name, instance_data, name2 " & _
              " FROM " & InnDatabase.GetTableName("ITEMTYPE") & _
              ",      " & "(SELECT source_id id2, name name2 " & _
              " FROM " & InnDatabase.GetTableName("PROPERTY") & _
              " WHERE data_source='" & ItemTypeID & "') a1 " & _
              " WHERE itemtype.id = a1.id2"

        Rows = Conn.ExecuteSelect(sql)

        Dim ResultElement As System.Xml.XmlElement = MakeBorders(outDom)

        Dim Item2 As System.Xml.XmlElement

        Dim currentType As String
        Dim AlreadyWrittenHash As System.Collections.Hashtable = New System.Collections.Hashtable
        Dim fieldName As String
        Do Until Rows.Eof
            currentType = Rows.Item("name")
            typeNode = GetItemTypeFromCache(currentType, "name")

            If IsNothing(typeNode) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("GetAffectedItems_InternalError")
                SetErrorMessage(outDom, 1, error_message, "ItemMethods: GetAffectedItems: specified type not found")
                Exit Sub
            End If

            tableName = InnDatabase.GetTableName(typeNode.GetAttribute("instance_data"))
            fieldName = Rows.Item("name2") ' used in where clause
            sql = " SELECT id " & _
                  " FROM " & tableName & _
                  " WHERE " & fieldName & "=@id"

            Rows2 = Conn.ExecuteSelect(sql, New Hashtable From {{"@id", id}})
            Do While Not Rows2.Eof
                source_id = Rows2.Item(0)

                If Not AlreadyWrittenHash.Contains(source_id) Then 'each item is written once
                    ' Ids are tracked across all types, so an id found under two types is listed
                    ' only with the first.
                    AlreadyWrittenHash.Add(source_id, 1)
                    Item2 = outDom.CreateElement("Item")
                    Item2.SetAttribute("id", source_id)
                    Item2.SetAttribute("type", currentType)
                    ResultElement.AppendChild(Item2)
                End If
                Rows2.MoveNext()
            Loop
            Rows.MoveNext()
        Loop
    End Sub

    ''' <summary>
    ''' Resets errorDom, then asks AddFileToClone to register the new file id as a copy of the old
    ''' one.
    ''' </summary>
    Public Sub BeforeVersionFile(ByRef oldFileID As String, ByRef newFileID As String, _
                                        ByRef errorDom As System.Xml.XmlDocument)
        errorDom.LoadXml("<empty />")
        CCO.ExportImport.AddFileToClone(oldFileID, newFileID, errorDom)
    End Sub

    ''' <summary>
    ''' Uses the defaults: the permission check is on, and the parent type name is looked up from
    ''' the source item.
    ''' </summary>
    Public Sub AddRelationship(ByRef relationshipDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        AddRelationshipEx(relationshipDom, responseDom)
    End Sub

    ''' <summary>
    ''' Adds a relationship. The request Item is rebuilt as an "add" of the relationship type, with
    ''' sort_order and behavior filled in, and passed to AddItemEx with onAfterAdd suppressed. A
    ''' nested related Item is then applied separately and embedded in the response. For
    ''' RelationshipType relationships, the related_id property's data_source and a foreign key are
    ''' updated. Last, onAfterAdd runs unless the type also has onAdd events.
    ''' </summary>
    Public Sub AddRelationshipEx(ByRef inDom As System.Xml.XmlDocument, _
                                 ByRef outDom As System.Xml.XmlDocument, _
                                Optional ByRef permissionCheck As Boolean = True,
                                Optional ByRef parentTypeName As String = "")
        Dim behavior As String
        Dim conn As InnovatorDatabase
        Dim typeID As String
        Dim type As String
        Dim id As String
        Dim typeNode As System.Xml.XmlElement
        Dim maxOrderNumeric As Integer
        Dim newRelTypeNode As System.Xml.XmlElement
        Dim inItem As System.Xml.XmlNode
        Dim orderSteping As System.Byte
        Dim parentItemTypeName As String
        Dim sql As String

        ' Accepts an Item inside Envelope/Body/<any element>, or a root Item; local-name() ignores
        ' namespace prefixes.
        Dim iNode As System.Xml.XmlElement = inDom.SelectSingleNode("/*[local-name(.)='Envelope']/*[local-name(.)='Body']/*/Item | /Item")
        If iNode Is Nothing Then
            Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_InternalError")
            SetErrorMessage(outDom, 1, error_message, "ItemMethods: AddRelationshipEx: Tag Item is absent")
            Exit Sub
        End If

        id = iNode.GetAttribute("id")

        Dim relTypeNode As System.Xml.XmlElement
        type = iNode.GetAttribute("type")
        ' The relationship type can be named by type or given by typeId. Both paths require a
        ' cached relationship type; codes 2 and 3.
        If type <> "" Then
            typeNode = CCO.Cache.GetItemTypeFromCache(type, "name")
            relTypeNode = CCO.Cache.GetRelTypeFromCache(type, "name")
            If IsNothing(relTypeNode) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_SpecificRelTypeNotFound", type)
                SetErrorMessage(outDom, 2, error_message, "ItemMethods: AddRelationshipEx: GetRelTypeFromCache of " & type & " returned Nothing")
                Exit Sub
            End If
        Else
            typeID = iNode.GetAttribute("typeId")
            typeNode = CCO.Cache.GetItemTypeFromCache(typeID, "id")
            relTypeNode = CCO.Cache.GetRelTypeFromCache(typeID, "relationship_id")
            If IsNothing(relTypeNode) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_SpecificRelTypeNotFoundID", typeID)
                SetErrorMessage(outDom, 3, error_message, "ItemMethods: AddRelationshipEx: GetRelTypeFromCache of " & typeID & " returned Nothing")
                Exit Sub
            End If
        End If

        typeID = typeNode.GetAttribute("id")
        type = typeNode.GetAttribute("name")

        Dim relTypeID As String = relTypeNode.GetAttribute("id")
        Dim relTypeName As String = relTypeNode.GetAttribute("name")
        Dim relatedID As String = relTypeNode.GetAttribute("related_id")
        Dim relTypeIDSourceID As String = relTypeNode.GetAttribute("source_id")
        parentItemTypeName = relTypeNode.GetAttribute("parent_itemtype_name")
        Dim table_name As String = CCO.DB.InnDatabase.GetTableName(relTypeNode.GetAttribute("instance_data"))

        'behavior of the request or of the relationship type
        behavior = GetItemProperty(iNode, "behavior")
        If IsNothing(behavior) Then behavior = relTypeNode.GetAttribute("behavior")

        Dim sourceItemID As String = GetItemProperty(iNode, "source_id")

        ' A relationship type with a source type needs a source item, except for RelationshipType
        ' relationships; otherwise code 4.
        If Not (relTypeIDSourceID = "") And sourceItemID = "" Then
            If relTypeName <> "RelationshipType" Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_NoSourceItem")
                SetErrorMessage(outDom, 4, error_message, "ItemMethods: AddRelationshipEx: Source item for " & relTypeName & " is not specified")
                Exit Sub
            End If
        End If
        ' When enabled, the caller must have can_update on the source item, checked against the
        ' relationship type's source ItemType id; otherwise code 6.
        If permissionCheck Then
            ' check permissions for the container
            If Not CCO.Permissions.GetPermissions(sourceItemID, relTypeIDSourceID, "can_update", outDom) Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_InsufficientPermissions") '"Access denied.  This user does not have can_update permission for the container item.")
                SetErrorMessage(outDom, 6, error_message, "ItemMethods: AddRelationshipEx: Access denied to add " & relTypeName & " can_update is not allowed.")
                Exit Sub
            End If
        End If

        Dim isRelatedItemNullorNothing As Boolean = IsItemPropertyNull(iNode, "related_id")

        'related item may be sent as an Item in the <related_id> element or as the id in the related_id property
        Dim newIDNode1 As System.Xml.XmlElement = iNode.SelectSingleNode("related_id/Item")
        Dim relIdDependenticiesHash As New System.Collections.Hashtable
        Dim newRelatedID As String
        Dim relatedItemDom As System.Xml.XmlDocument = Nothing

        ' Three cases. Without a nested Item and without a related_id value, newRelatedID stays
        ' Nothing. A plain related_id value is used as is, with "" treated like null. A nested
        ' Item is removed from the request, copied into relatedItemDom and applied after the
        ' relationship exists; its id attribute is used when present.
        If IsNothing(newIDNode1) Then
            If isRelatedItemNullorNothing Then
                newRelatedID = Nothing
            Else
                newRelatedID = GetItemProperty(iNode, "related_id")
                If newRelatedID = "" Then
                    newRelatedID = Nothing
                    isRelatedItemNullorNothing = True
                End If
            End If
        Else
            iNode.RemoveChild(newIDNode1.ParentNode)

            ' safe_add_dependent is passed to InvokeAction when the nested related Item is
            ' applied.
            relIdDependenticiesHash.Add("safe_add_dependent", True)
            If newIDNode1.HasAttribute("id") Then
                newRelatedID = newIDNode1.GetAttribute("id")
            Else
                newRelatedID = Nothing
            End If
            relatedItemDom = CreateXMLDocument()
            relatedItemDom.LoadXml(newIDNode1.OuterXml)
        End If

        conn = InnDatabase
        Dim maxOrder As String = GetItemProperty(iNode, "sort_order")
        ' Without a sort_order, the relationship is placed 128 after the highest sort_order among
        ' the source item's rows in this relationship table, with 0 as the fallback. Example: a
        ' highest value of 256 gives 384; no rows gives 128.
        If IsNothing(maxOrder) Then
            Dim Rows As InnovatorDataSet
            orderSteping = 128
            sql = " SELECT MAX(sort_order) max_sort_order " & _
                  " FROM " & table_name & _
                  " WHERE source_id=@source_id"

            Rows = conn.ExecuteSelect(sql, New Hashtable From {{"@source_id", sourceItemID}})
            maxOrderNumeric = CInt(Rows.Item("max_sort_order", 0))
            Rows.Close()
            Rows = Nothing
            ' An overflow in the addition is caught through On Error Resume Next and reported as
            ' code 7.
            On Error Resume Next

            maxOrder = CStr(maxOrderNumeric + orderSteping)

            If Err.Number <> 0 Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_InternalErrorSortOrderLimitOver")
                SetErrorMessage(outDom, 7, error_message, "ItemMethods: AddRelationshipEx: sort_order limit exceeded")
                Exit Sub
            End If
            On Error GoTo 0

        End If

        'build the relationship item to add
        Dim inDom2 As System.Xml.XmlDocument = CreateXMLDocument()
        inDom2.LoadXml("<Item />")
        Dim newItem As System.Xml.XmlElement = inDom2.DocumentElement

        ' Every attribute of the request is copied, then type, action, id and rel_rules_checked
        ' are forced. Child elements other than related_id are copied, and the related id is set
        ' as an attribute.
        For Each inItem In iNode.SelectNodes("@*")
            newItem.SetAttribute(inItem.Name, inItem.Value)
        Next

        newItem.SetAttribute("type", relTypeName)
        newItem.SetAttribute("action", "add")
        If id <> "" Then newItem.SetAttribute("id", id)
        newItem.SetAttribute("rel_rules_checked", "1")

        For Each inItem In iNode.SelectNodes("*[local-name(.)!='related_id']")
            newItem.AppendChild(newItem.OwnerDocument.ImportNode(inItem, True))
        Next

        If Not IsNothing(newRelatedID) Then newItem.SetAttribute("related_id", newRelatedID)
        SetItemProperty(newItem, "source_id", sourceItemID)
        SetItemProperty(newItem, "behavior", behavior)
        SetItemProperty(newItem, "sort_order", maxOrder)

        ' Without a given parent type name, the source item's type is found by scanning every
        ' ItemType table.
        If IsNothing(parentTypeName) Or parentTypeName = "" Then
            parentTypeName = FindParentInstanceTypeName(sourceItemID)
        End If

        ' do_skipOnAfterAdd suppresses onAfterAdd inside AddItemEx. The event runs explicitly at
        ' the end, after the related item and related_id are in place.
        newItem.SetAttribute("do_skipOnAfterAdd", "1")

        CCO.AddItem.AddItemEx(inDom2, outDom, parentTypeName, relatedItemDom)
        If HasFault(outDom, False) Then
            SetErrorMessage(outDom, 8, GetFaultDetails(outDom), GetFaultString(outDom))
            Exit Sub
        End If
        inDom2 = Nothing

        ' From here on iNode is the Item of the response, so the related-item edits below change
        ' the response.
        iNode = GetResponseItem(outDom)
        If IsNothing(iNode) Then
            Dim error_message As String = "ItemMethods: AddRelationshipEx: No items found after AddItemEx."
            SetErrorMessage(outDom, 13, error_message)
            Exit Sub
        End If
        id = iNode.GetAttribute("id")
        ' The source item is registered with the transaction for a relationship check under the
        ' relationship type's parent type name.
        If sourceItemID <> "" Then
            CCO.Transaction.TransactionAddRelToCheck(sourceItemID, parentItemTypeName, relTypeName)
        End If

        If Not IsNothing(newIDNode1) Then
            'apply the related item and put it into the response
            Dim outItemDom As System.Xml.XmlDocument = CreateXMLDocument()
            ' The nested related Item is applied with InvokeAction and must yield exactly one
            ' Item, otherwise code 9. That Item is then embedded under related_id of the response
            ' Item.
            CCO.ApplyItem.InvokeAction(relatedItemDom, relIdDependenticiesHash, outItemDom)
            If HasFault(outItemDom, False) Then
                SetErrorMessage(outDom, 9, GetFaultDetails(outItemDom), GetFaultString(outItemDom))
                Exit Sub
            End If

            Dim relatedResponceItem As System.Xml.XmlNodeList
            relatedResponceItem = outItemDom.SelectNodes("/Envelope/Body/Result/Item")
            If relatedResponceItem.Count <> 1 Then
                Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_RelatedShouldBeOnlyOne")
                SetErrorMessage(outDom, 9, error_message, "ItemMethods: AddRelationshipEx: " & CStr(relatedResponceItem.Count) & " related items found. Must be one and only one.")
                Exit Sub
            End If

            SetItemProperty(iNode, "related_id", "")
            newIDNode1 = relatedResponceItem.Item(0)
            iNode.SelectSingleNode("related_id").AppendChild(outDom.ImportNode(newIDNode1, True))
            newRelatedID = newIDNode1.GetAttribute("id")
            relatedResponceItem = Nothing
            outItemDom = Nothing
        ElseIf Not IsNothing(newRelatedID) Then
            If isRelatedItemNullorNothing Then
                RemoveItemProperty(iNode, "related_id")
            Else
                SetItemProperty(iNode, "related_id", newRelatedID)
            End If
        End If
        relatedItemDom = Nothing

        If Not IsNothing(newRelatedID) Or isRelatedItemNullorNothing Then
            If Not IsNothing(newRelatedID) Then
                ' related_id is written directly into the new relationship row.
                sql = " UPDATE " & table_name & " SET related_id='" & newRelatedID & "' WHERE id='" & id & "'"
                conn.ExecuteSQL(sql)
            End If
            If relTypeName = "RelationshipType" Then
                'cached relationship types are cleared
                CCO.Cache.ClearRelTypes(id)

                newRelTypeNode = CCO.Cache.GetRelTypeFromCache(id, "id")
                If IsNothing(newRelTypeNode) Then
                    Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_FailedGetRelTypeWithID", id)
                    SetErrorMessage(outDom, 10, error_message, "ItemMethods: AddRelationshipEx: GetRelTypeFromCache of item with id " & id & " returned Nothing")
                    Exit Sub
                End If
                Dim relshipID As String
                ' The relationship_id of the new RelationshipType names the ItemType whose
                ' related_id property is updated below; without it, code 11.
                If newRelTypeNode.HasAttribute("relationship_id") Then
                    relshipID = newRelTypeNode.GetAttribute("relationship_id")
                Else
                    Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_RelTypeDamaged")
                    SetErrorMessage(outDom, 11, error_message, "ItemMethods: AddRelationshipEx: the relationship does not have a relationship id")
                    Exit Sub
                End If

                'the related_id property of the relationship ItemType points to the related ItemType
                sql = " UPDATE " & InnDatabase.GetTableName("PROPERTY") & _
                      " SET data_source="
                ' A null related item sets data_source to NULL; otherwise it is set to the related
                ' ItemType id.
                If isRelatedItemNullorNothing Then
                    sql = sql & "NULL"
                Else
                    sql = sql & "'" & newRelatedID & "'"
                End If
                sql = sql & " WHERE name='related_id'" & _
                      " AND source_id='" & relshipID & "'"
                conn.ExecuteSQL(sql)
                If Not IsNothing(newRelatedID) Then
                    Dim relatedNode As System.Xml.XmlElement = GetItemTypeFromCache(newRelatedID, "id")

                    If IsNothing(relatedNode) Then
                        Dim error_message As String = CCO.ErrorLookup.Lookup("AddRelationshipEx_FailedGetRelatedWithID", newRelatedID)
                        SetErrorMessage(outDom, 12, error_message, "ItemMethods: AddRelationshipEx: GetItemTypeFromCache of " & newRelatedID & " returned Nothing")
                        Exit Sub
                    End If

                    Dim relatedTypeIDTable As String = InnDatabase.GetTableName(relatedNode.GetAttribute("instance_data"))
                    Dim relTypeIDTable As String = InnDatabase.GetTableName(newRelTypeNode.GetAttribute("instance_data"))

                    ' The foreign key from the relationship table's related_id to the related
                    ' table is added only when both tables exist. ExecuteDDL also receives a
                    ' statement that drops it again.
                    If conn.TableExists(relTypeIDTable) And conn.TableExists(relatedTypeIDTable) Then
                        Dim fkName As String = conn.GetNewFKName()
                        sql = " ALTER TABLE " & relTypeIDTable & " ADD CONSTRAINT " & fkName & _
                           " FOREIGN KEY (related_id) REFERENCES " & relatedTypeIDTable & " (id)"
                        Dim cleanUpSql As String = " ALTER TABLE " & relTypeIDTable & " DROP CONSTRAINT " & fkName
                        conn.ExecuteDDL(sql, cleanUpSql)
                    End If
                End If
                ' Both the property list and the cached ItemType of the relationship ItemType are
                ' cleared after the property change.
                CCO.Cache.ClearPropertiesInCache(relshipID)
                CCO.Cache.ClearCachedItem("ItemType", relshipID)
            End If
        End If

        'run onAfterAdd unless onAdd handled the item
        Dim afterAddEvents As System.Collections.IList = CCO.Cache.GetEventFromCache(typeID, "onAfterAdd")
        Dim addEvents As System.Collections.IList = CCO.Cache.GetEventFromCache(typeID, "onAdd")

        Dim NewOutDom = CreateXMLDocument()
        NewOutDom.LoadXml("<Empty />")

        Dim MSGVariable = CreateXMLDocument()
        MSGVariable.LoadXml("<Empty />")

        ' The event works on a copy of the response. Only when the event fails is the response
        ' replaced by what it wrote into MSGVariable.
        NewOutDom.ReplaceChild(NewOutDom.ImportNode(outDom.DocumentElement.CloneNode(True), True), NewOutDom.DocumentElement)

        ' onAfterAdd runs only when the type has onAfterAdd events and no onAdd events.
        If afterAddEvents.Count > 0 And addEvents.Count < 1 Then
            If Not ExecuteServerEvent(NewOutDom, MSGVariable, typeID, "onAfterAdd", False) Then
                outDom.ReplaceChild(outDom.ImportNode(MSGVariable.DocumentElement, True), outDom.DocumentElement)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Finds the ItemType of the item with the given id by querying every ItemType's table in UNION
    ''' ALL batches, each closed once it passes 60000 characters. The first batch with a hit
    ''' decides, and the name in its first row is returned; the result is "" when no table holds the
    ''' id.
    ''' </summary>
    Private Function FindParentInstanceTypeName(ByVal source_id As String) As String
        Dim Conn As InnovatorDatabase
        Dim sourceTypeName As String
        Dim Rows As InnovatorDataSet
        Dim Rows2 As InnovatorDataSet

        Dim instance_data As String
        Dim rowName As String

        sourceTypeName = ""

        Conn = InnDatabase

        Dim sqlQuery As System.Text.StringBuilder = New System.Text.StringBuilder()

        sqlQuery.Append(" SELECT name, instance_data" & _
              " FROM ")
        sqlQuery.Append(Conn.GetTableName("ItemType"))
        Rows = Conn.ExecuteSelect(sqlQuery.ToString)
        sqlQuery.Remove(0, sqlQuery.Length)
        'Loop through all item types
        Dim queryLen As Integer
        queryLen = 0

        Do Until Rows.Eof
            rowName = CType(Rows.Item("name"), String)
            instance_data = CType(Rows.Item("instance_data"), String)
            Dim itemQuery As System.Text.StringBuilder = New System.Text.StringBuilder
            itemQuery.Append(" SELECT '")
            itemQuery.Append(rowName)
            itemQuery.Append("' FROM ")
            itemQuery.Append(Conn.GetTableName(instance_data))
            itemQuery.Append(" WHERE id='")
            itemQuery.Append(Replace(source_id, "'", "''"))
            itemQuery.Append("' UNION ALL")
            queryLen = queryLen + itemQuery.Length 'the query is executed in parts to stay below the sql length limit
            sqlQuery.Append(itemQuery.ToString)

            If queryLen > 60000 Then
                ' sqlQuery always holds queryLen characters, so removing the last ten drops the
                ' trailing " UNION ALL". Example: a 60012-character batch is sent as 60002
                ' characters.
                sqlQuery.Remove(queryLen - 10, 10)

                Rows2 = Conn.ExecuteSelect(sqlQuery.ToString)

                If Not Rows2.Eof Then
                    sourceTypeName = CType(Rows2.Item(0), String)
                    Rows2.Close()
                    Rows.Close()
                    Return sourceTypeName
                End If
                Rows2.Close()
                Rows2 = Nothing
                sqlQuery.Remove(0, sqlQuery.Length)
                queryLen = 0

            End If

            Rows.MoveNext()
        Loop

        Rows.Close()
        Rows = Nothing
        ' The remainder below the limit is sent once more, trimmed the same way.
        If queryLen > 0 Then
            sqlQuery.Remove(queryLen - 10, 10)
            Rows2 = Conn.ExecuteSelect(sqlQuery.ToString)

            If Not Rows2.Eof Then
                sourceTypeName = CType(Rows2.Item(0), String)
            End If

            Rows2.Close()
            Rows2 = Nothing

        End If

        Conn = Nothing

        Return sourceTypeName

    End Function

End Class
