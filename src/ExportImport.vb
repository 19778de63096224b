Option Explicit On

Imports System.XML
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class ExportImport
	Inherits Aras.Server.Core.CCProxy

	'set up some disctionaries to keep a list of the physical files to be cloned or renamed
	'May be files should be cloned/renamed in ApplyItem but these items also bypass ApplyItem
	Dim files2CloneDict As New Hashtable 'contains lists of oldid/newid hashtables by vault url: each entry holds a Hashtable of 'id'='oldname','newname'
	''' <summary>
	''' Filled by ClonePhysicalFiles with one entry per vault url, whose value is a ready-made
	''' DeleteClone envelope listing every file cloned on that vault; DeleteClonedFiles sends these
	''' envelopes back to the vaults. Entries are added with Hashtable.Add, so a given vault url can
	''' be stored only once per instance.
	''' </summary>
	Dim clonedFilesDict As New Hashtable 'backup Dict for physically cloned files, keyed by vault url; holds the data for delete

	''' <summary>
	''' Filled by AddFileToRename and read by RenamePhysicalFiles; each inner value is a two-element
	''' String array holding the old name first and the new name second.
	''' </summary>
	Dim files2renamedict As New Hashtable 'contains lists of hashtables by vault url: each entry holds a Hashtable of id:oldname,newname pairs
	''' <summary>
	''' Holds, per vault url, a RenameFile envelope with old and new names swapped;
	''' RenamePhysicalFiles stores it before sending the forward request, and RestoreRenamedFiles
	''' replays it.
	''' </summary>
	Dim renamedfilesdict As New Hashtable 'backup Dict for physically renamed files, keyed by vault url; holds the data for renaming back

	''' <summary>
	''' Passes the call context straight to the CCProxy base class; the per-instance dictionaries
	''' above start empty for every new instance.
	''' </summary>
	Public Sub New(ByRef callContext As CallContext)
		MyBase.New(callContext)
	End Sub

	''' <summary>
	''' Replaces whatever the document held with a bare &lt;Item type=... id=.../&gt; request.
	''' Because it always reloads the document, one XmlDocument can be reused as the request for
	''' successive and recursive lookups, as CopyItemEx does with aliasRetDoc.
	''' </summary>
	Private Shared Sub LoadItemRequest(ByVal doc As XmlDocument, ByVal itemType As String, ByVal itemId As String)
		doc.LoadXml("<Item />")
		doc.DocumentElement.SetAttribute("type", itemType)
		doc.DocumentElement.SetAttribute("id", itemId)
	End Sub

#Region "CheckImportedItemType"
	''' <summary>
	''' Resets outDom to &lt;Empty /&gt; and only confirms that an Item can be found; on success
	''' outDom stays &lt;Empty /&gt;. It does not walk the item tree; that is done by CheckNextItem.
	''' </summary>
	Public Sub CheckImportedItemType(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
		' Input: AML

		Call outDom.LoadXml("<Empty />")

		' The union matches an Item three levels under a SOAP Envelope/Body, whatever the method
		' element and namespace prefixes are, because of local-name(), or else an Item that is the
		' document root.
		Dim AML_Item As XmlNode = inDom.SelectSingleNode("/*[local-name(.)='Envelope']/*[local-name(.)='Body']/*/Item | /Item")

		If IsNothing(AML_Item) Then
			SetErrorMessage(outDom, 1, CCO.ErrorLookup.Lookup("CheckImportedItemType_InternalErrorMalformedXML"), "Neither /Envelope/Body/CheckImportedItemType/Item nor /Item was found" & inDom.DocumentElement.OuterXml)
			Exit Sub
		End If
	End Sub
	''' <summary>
	''' Recursively checks an import item and every nested item for clashes with the database. For
	''' each item not marked action='create' it searches by type and id, falling back to type and
	''' name. A match writes error 5 into outDom, but the walk still goes on into the children. All
	''' checks share the same outDom.
	''' </summary>
	Public Sub CheckNextItem(ByVal item As XmlElement, ByRef outDom As XmlDocument)

		Dim ID As String				' holds the Item's ID
		Dim item_type_name As String	' the name of the type of item that is to be deleted
		Dim tmpname As String			' Function "CheckItem_ItemAlreadyExists" needs name
		Dim newitem As XmlElement		' Child that is a newly added item


		ID = item.GetAttribute("id")

		' An item without an id stops the check for this branch with error 2; its children are not
		' visited.
		If ID = "" Then
			SetErrorMessage(outDom, 2, CCO.ErrorLookup.Lookup("CheckNextItem_IDNotSpecified"), "GetAttribute of id returned an empty string")
			Exit Sub
		End If

		' The function "CheckItem_ItemAlreadyExists" needs the name
		tmpname = ""
		' The name element is optional; when it is missing, tmpname stays empty and the fallback
		' search by name is skipped.
		If Not IsNothing(item.SelectSingleNode("name")) Then tmpname = item.SelectSingleNode("name").InnerText

		item_type_name = item.GetAttribute("type")
		' A missing type stops this branch with error 4, before any database lookup is made.
		If item_type_name = "" Then
			SetErrorMessage(outDom, 4, CCO.ErrorLookup.Lookup("CheckNextItem_TypeNotSpecified"), "GetAttribute for the type returned an empty string")
			Exit Sub
		End If

		Dim searchItem As New XmlDocument
		Dim addItem As String
		LoadItemRequest(searchItem, item_type_name, ID)

		' Items that will be created skip the existence lookup, but their nested items are still
		' checked below.
		If item.GetAttribute("action") <> "create" Then

			Dim respDom As New XmlDocument
			respDom.LoadXml("<Empty />")

			CCO.GetItem.getItem(searchItem, respDom)
			' A fault with code 0 is handled as a plain miss on the id search. Only then, and only
			' if a name is known, the request is rebuilt to search by type and name without an id.
			If HasFault(respDom, False) Then
				If CCO.XML.GetFaultCode(respDom) = 0 And tmpname <> "" Then
					' The rebuilt request has no id attribute, so the second getItem matches on
					' name alone within the type.
					searchItem.LoadXml("<Item><name /></Item>")
					searchItem.DocumentElement.SetAttribute("type", item_type_name)
					searchItem.DocumentElement.SelectSingleNode("name").InnerText = tmpname
					respDom.LoadXml("<Empty />")
					CCO.GetItem.getItem(searchItem, respDom)
				End If
			End If

			' After the optional second search, a fault with code 0 means the item is not in the
			' database and control falls through to the children. Any other fault code is copied
			' to outDom and ends the check without visiting children.
			If HasFault(respDom, False) Then
				' if this happens then something is terribly wrong
				If CCO.XML.GetFaultCode(respDom) <> 0 Then
					outDom.LoadXml(respDom.DocumentElement.OuterXml)
					Exit Sub
				End If
			Else
				' Builds the technical detail text, e.g. id A1, name Bolt and type Part give "Item
				' id='A1' name='Bolt' type='Part' exists".
				addItem = "Item " & _
				  "id='" & respDom.SelectSingleNode("//Result/Item/@id").InnerText & "' " & _
				  "name='" & respDom.SelectSingleNode("//Result/Item/name").InnerText & "' " & _
				  "type='" & respDom.SelectSingleNode("//Result/Item/@type").InnerText & "' " & _
				  "exists"
				' Error 5 is written but the sub does not exit, so nested items are still checked
				' and may write their own messages into the same outDom.
				SetErrorMessage(outDom, 5, CCO.ErrorLookup.Lookup("CheckNextItem_ItemAlreadyExists", respDom.SelectSingleNode("//Result/Item/@type").InnerText, respDom.SelectSingleNode("//Result/Item/name").InnerText, respDom.SelectSingleNode("//Result/Item/@id").InnerText), addItem)
			End If

		End If

		Dim itemChildren As XmlNodeList

		itemChildren = item.SelectNodes("*/Item")

		For Each newitem In itemChildren
			CheckNextItem(newitem, outDom)
		Next

	End Sub
#End Region

#Region "CopyItem"
	''' <summary>
	''' Thin entry point that forwards both documents unchanged to CopyItem.
	''' </summary>
	Public Sub Invoke_CopyItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
		CopyItem(itemDom, responseDom)
	End Sub

	''' <summary>
	''' Builds an in-memory copy with CopyItemEx, optionally locks it to the run-as user, then
	''' either saves it through applyItem or returns the AML unsaved. do_add missing or "1" saves;
	''' any other value, e.g. "0", returns the AML only. do_lock locks unless it is exactly "0".
	''' </summary>
	Public Sub CopyItem(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
		Dim iRetDoc As XmlDocument = CreateXMLDocument()

		Dim copyElm As XmlElement = inDom.SelectSingleNode("//Item")

		Dim doApplyItem As Boolean = (copyElm.GetAttribute("do_add") = "1")
		Dim doLock As Boolean = Not (copyElm.GetAttribute("do_lock") = "0")
		' A missing do_add overrides the comparison above, so both "" and "1" end up saving the
		' copy.
		If copyElm.GetAttribute("do_add") = "" Then doApplyItem = True

		CopyItemEx(inDom, iRetDoc)

		' Errors from CopyItemEx are wrapped as error 1 with their details in the lookup message;
		' nothing is saved.
		If (HasFault(iRetDoc, False)) Then
			SetErrorMessage(outDom, 1, CCO.ErrorLookup.Lookup("CopyItem_ItemCopyFailed", GetFaultDetails(iRetDoc)), GetFaultString(iRetDoc))
			Exit Sub
		End If

		' Live Type instances are always created locked by the current user. 
		' Create Item in the DB (requires that lockedbyid be consciously set)

		Dim retnode As XmlElement = iRetDoc.SelectSingleNode("//Item")

		' Sets locked_by_id only on the first Item of the result, which is the copied root.
		If doLock Then SetItemProperty(retnode, "locked_by_id", CCO.Variables.GetRunAsUserID())

		' applyItem receives the whole copy tree with action='add' on every node, as set by
		' CopyItemEx.
		If doApplyItem Then
			CCO.ApplyItem.applyItem(iRetDoc, outDom)
		Else
			outDom.LoadXml(iRetDoc.OuterXml)
		End If

	End Sub
	''' <summary>
	''' Fetches the item one level deep and rewrites it in memory as a new item. The root and each
	''' relationship get a new id, keep the old one in donor_id, become action='add' and lose system
	''' properties. Dependent related items, relationship ItemTypes and linked Files are copied
	''' recursively. Keyed string values get a "Copy of" prefix. responseDom is reused as scratch by
	''' each recursive call, so the root is held in resultItem and appended to responseDom only at
	''' the end.
	''' </summary>
	Public Sub CopyItemEx(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)

		Dim innDb As InnovatorDatabase = InnDatabase
		Dim aliasRetDoc As XmlDocument = CreateXMLDocument()
		Dim copyElm As XmlElement = itemDom.SelectSingleNode("//Item")
		Dim copyItemID As String = copyElm.GetAttribute("id")
		Dim itemType As String = copyElm.GetAttribute("type")

		LoadItemRequest(aliasRetDoc, itemType, copyItemID)
		aliasRetDoc.DocumentElement.SetAttribute("levels", "1")
		' levels=1 brings back the item with its relationships and their related items, which the
		' loops below rewrite.
		Call GetItem(aliasRetDoc, responseDom)

		If HasFault(responseDom, False) Then
			Exit Sub
		End If

		' Need to add back the copied item node

		Dim resultItem As XmlElement = responseDom.SelectSingleNode("//Item")


		' History relationships are dropped first, so they are neither renumbered nor copied.
		Dim relNodes As XmlNodeList = resultItem.SelectNodes("Relationships/Item[@type='History']")

		Dim i As Integer

		For i = 0 To relNodes.Count - 1
			relNodes.Item(i).ParentNode.RemoveChild(relNodes.Item(i))
		Next


		' Id of the ItemType named File; later compared with each item property's data_source to
		' find properties that point at files.
		Dim FileTypeID As String = CType(innDb.ExecuteSelect("select id from " & Me.InnDatabase.GetTableName("ITEMTYPE") & " where name='File'")(0), String)

		relNodes = resultItem.SelectNodes("Relationships/Item")
		' donor_id keeps the original id so later references to the old id can be mapped to the
		' copy's new id (see the donor_id lookup further down).
		resultItem.SetAttribute("donor_id", resultItem.GetAttribute("id"))
		resultItem.SetAttribute("id", CCO.Utilities.NewID)

		' Each relationship gets the same treatment: donor_id keeps its old id and a new id
		' replaces it.
		For i = 0 To relNodes.Count - 1
			CType(relNodes.Item(i), XmlElement).SetAttribute("donor_id", CType(relNodes.Item(i), XmlElement).GetAttribute("id"))
			CType(relNodes.Item(i), XmlElement).SetAttribute("id", CCO.Utilities.NewID)
		Next
		relNodes = resultItem.SelectNodes("Relationships/Item")
		Dim relNode As XmlElement

		' Index -1 stands for the root item, so the root goes through the same cleanup as each
		' relationship before the loop moves on to the relationships.
		For i = -1 To relNodes.Count - 1
			relNode = Nothing

			If (i = -1) Then
				relNode = resultItem
			Else
				relNode = CType(relNodes.Item(i), XmlElement)
			End If

			' When a User is copied, its Alias relationships are detached from the copy.
			If relNode.GetAttribute("type") = "Alias" And itemType = "User" Then
				relNode.ParentNode.RemoveChild(relNode)
			End If

			' Property relationships that describe system columns are detached, so a copied
			' ItemType does not carry duplicate definitions of properties the server supplies
			' itself.
			If relNode.GetAttribute("type") = "Property" Then
				Dim ColName As String = relNode.SelectSingleNode("name").InnerText
				If ColName = "label" Or _
				  ColName = "id" Or _
				  ColName = "created_on" Or _
				  ColName = "created_by_id" Or _
				  ColName = "modified_on" Or _
				  ColName = "current_state" Or _
				  ColName = "modified_by_id" Or _
				  ColName = "state" Or _
				  ColName = "locked_by_id" Or _
				  ColName = "is_current" Or _
				  ColName = "major_rev" Or _
				  ColName = "minor_rev" Or _
				  ColName = "is_released" Or _
				  ColName = "not_lockable" Or _
				  ColName = "css" Or _
				  ColName = "source_id" Or _
				  ColName = "related_id" Or _
				  ColName = "behavior" Or _
				  ColName = "sort_order" Or _
				  ColName = "generation" Or _
				  ColName = "new_version" Or _
				  ColName = "config_id" Or _
				  ColName = "keyed_name" Or _
				  ColName = "release_date" Or _
				  ColName = "effective_date" Or _
				  ColName = "superseded_date" Then 'skip system properties
					relNode.ParentNode.RemoveChild(relNode)
				End If
			End If

			' Every remaining node becomes a temporary add request, so applyItem creates it
			' instead of updating the donor.
			Call relNode.SetAttribute("action", "add")
			Call relNode.SetAttribute("loaded", "1")
			Call relNode.SetAttribute("levels", "1")
			'ID is temporary
			Call relNode.SetAttribute("isTemp", "1")

			' System-maintained values are removed so the new item gets fresh creation data,
			' state, lock and revision values on save.
			Call RemoveItemProperty(relNode, "created_on")
			Call RemoveItemProperty(relNode, "created_by_id")
			Call RemoveItemProperty(relNode, "modified_on")
			Call RemoveItemProperty(relNode, "modified_by_id")
			Call RemoveItemProperty(relNode, "current_state")
			Call RemoveItemProperty(relNode, "state")
			Call RemoveItemProperty(relNode, "locked_by_id")
			Call RemoveItemProperty(relNode, "is_current")
			Call RemoveItemProperty(relNode, "major_rev")
			Call RemoveItemProperty(relNode, "minor_rev")
			Call RemoveItemProperty(relNode, "is_released")
			Call RemoveItemProperty(relNode, "not_lockable")
			Call RemoveItemProperty(relNode, "css")
			Call RemoveItemProperty(relNode, "history_id")
			Call RemoveItemProperty(relNode, "release_date")
			Call RemoveItemProperty(relNode, "effective_date")
			Call RemoveItemProperty(relNode, "superseded_date")

			'Set some specific properties
			If Not relNode.SelectSingleNode("related_id/Item/@type") Is Nothing Then
				Dim relatedType As String = relNode.SelectSingleNode("related_id/Item/@type").InnerText
				Dim lookupItemTypeExRel As XmlElement = GetItemTypeFromCache(relatedType, "name")

				If lookupItemTypeExRel Is Nothing Then
					SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItemEx_RelatedTypeNotFound", relatedType), "GetItemTypeFromCache of related_id/Item/&type returnd Nothing")
					Exit Sub
				End If
				Dim isRelDependent As String = lookupItemTypeExRel.GetAttribute("is_dependent")

				If isRelDependent <> "" AndAlso isRelDependent = "1" Then
					Dim relatedItem As XmlElement = relNode.SelectSingleNode("related_id/Item")

					' Reloads the shared request document for the related item, then recurses; the
					' recursion rewrites responseDom with the copy.
					LoadItemRequest(aliasRetDoc, relatedItem.GetAttribute("type"), relatedItem.GetAttribute("id"))
					CopyItemEx(aliasRetDoc, responseDom)
					If HasFault(responseDom, False) Then
						Exit Sub
					End If

					' The copied related item is locked to the run-as user before it is inserted.
					SetItemProperty(CType(responseDom.SelectSingleNode("//Item"), XmlElement), "locked_by_id", CCO.Variables.GetRunAsUserID)

					' Swaps the original related item for a deep clone of its copy, so the
					' relationship points at the new item.
					relatedItem = CType(relatedItem.ParentNode.ReplaceChild(responseDom.SelectSingleNode("//Item").CloneNode(True), relatedItem), XmlElement)
				End If
			End If

			' A RelationshipType's relationship_id names its own ItemType; that ItemType is copied
			' too, and the copy is embedded inside relationship_id after the id text is cleared.
			If relNode.GetAttribute("type") = "RelationshipType" Then
				Dim Rel_ID As String = relNode.SelectSingleNode("relationship_id").InnerText
				Dim idNode As XmlElement = relNode.SelectSingleNode("relationship_id")

				relNode.SelectSingleNode("relationship_id").InnerText = ""
				LoadItemRequest(aliasRetDoc, "ItemType", Rel_ID)
				' responseDom is reset so the recursive call starts from a plain document.
				responseDom.LoadXml("<Item />")

				CopyItemEx(aliasRetDoc, responseDom)

				If HasFault(responseDom, False) Then
					Exit Sub
				End If

				CCO.XML.SetNodeElement(CType(responseDom.SelectSingleNode("//Item"), XmlElement), "locked_by_id", CCO.Variables.GetRunAsUserID)

				' The copied ItemType is imported into this document and appended under
				' relationship_id, which now holds an Item instead of an id.
				idNode = CType(idNode.AppendChild(idNode.OwnerDocument.ImportNode(responseDom.SelectSingleNode("//Item"), True)), XmlElement)
			End If

			' Then check to see if the relnode is actually a reference to a
			' physical item. If it is then make a call to CopyItemEx 
			' for that item - which in turn will carefully clean its relationships out

			Dim instancedata As String = relNode.GetAttribute("type")
			' Looks up the node's own ItemType by name; an unknown type aborts with error 1.
			Dim lookupItemType As XmlElement = GetItemTypeFromCache(instancedata, "name")

			If lookupItemType Is Nothing Then
				SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItemEx_SpecificItemTypeNotFound", instancedata), "GetItemTypeFromCache of name returned Nothing")
				Exit Sub
			End If

			Dim instancedataID As String = lookupItemType.GetAttribute("id")
			' Instance table of the node's type, used below to test candidate "Copy of" values for
			' uniqueness.
			Dim instancetable As String = InnDatabase.GetTableName(lookupItemType.GetAttribute("instance_data"))

			' For File nodes, server_id is set to donor_id, the id of the File being copied.
			If instancedata = "File" Then
				'set the server_id property to the original server's value
				SetItemProperty(relNode, "server_id", relNode.GetAttribute("donor_id"))
			End If

			' Reads the property definitions of the node's type, excluding id and config_id, to
			' decide per property whether to copy a linked file, remap a reference or make a keyed
			' value unique.
			Dim strSelectProd As String = " SELECT data_type, name, data_source, is_keyed " & _
			  " FROM " & InnDatabase.GetTableName("PROPERTY") & _
			  " WHERE source_id='" & instancedataID & "' AND name!='id' AND name!='config_id'"

			Dim rsProp As InnovatorDataSet = innDb.ExecuteSelect(strSelectProd)

			While Not rsProp.Eof
				Dim strDType As String = CType(rsProp.Item("data_type"), String)
				Dim strName As String = CType(rsProp.Item("name"), String)
				Dim strDSrc As String
				' replaced IsOK to !IsNull
				' returned results from ODBC are typed Object by definition -- VB forces
				' then into variants on your behalf
				If strDType = "item" Then

					' data_source can be null in the database, so it is read only when present.
					If Not rsProp.IsNull("data_source") Then
						strDSrc = CType(rsProp.Item("data_source"), String)
					Else
						strDSrc = Nothing
					End If

					'if a mapping between itemtype instance_data and irree_Files source_id
					'the node contains file id of the source file in case of File_Links
					Dim FileID As String = CCO.XML.GetNodeElement(relNode, strName)

					' if id matches itemtype instance_data source_id, 
					' and it can be resolved with no XML, its a text file...?
					If strDSrc = FileTypeID And Not IsNothing(FileID) And copyItemID <> FileID Then
						'=> this is file_link and we need to clone the file as well

						Dim file_aml As String = FileID
						LoadItemRequest(aliasRetDoc, "File", file_aml)
						CopyItemEx(aliasRetDoc, responseDom)
						If HasFault(responseDom, False) Then
							Exit Sub
						End If

						Dim relPropItem As XmlElement = relNode.SelectSingleNode(strName)

						relPropItem.InnerText = ""
						relPropItem.AppendChild(responseDom.SelectSingleNode("//Item").CloneNode(True))
					ElseIf Not IsNothing(FileID) Then
						'set xxxx_id to the donor's xxxx value
						'find item with donor_id == FileID
						Dim ItemWithDonorID_id As XmlElement = resultItem.SelectSingleNode("//Item[@donor_id='" & FileID & "']")
						If Not ItemWithDonorID_id Is Nothing Then
							SetItemProperty(relNode, strName, ItemWithDonorID_id.GetAttribute("id"))
						End If
					End If
				ElseIf Not (rsProp.IsNull("is_keyed")) Then

					' Only keyed properties reach this branch; non-item properties with a null
					' is_keyed are left unchanged.
					Dim Keyed As Short = CType(rsProp.Item("is_keyed"), Short)

					' And binds tighter than Or here, so the test is (keyed and not generation or
					' id) or the property is label; label is handled even when not keyed.
					If Keyed = 1 And (strName <> "generation") And (strName <> "id") Or strName = "label" Then
						Dim pastedInstance As XmlElement = relNode.SelectSingleNode(strName)

						If Not pastedInstance Is Nothing Then
							' Is this element branched (expanded)
							If pastedInstance.ChildNodes.Count <= 1 Then

								Dim dataType As String = CType(rsProp.Item("data_type"), String)
								Dim dataName As String = CType(rsProp.Item("name"), String)

								' String values are made unique by prefixing. It tries "Copy of
								' X", then "Copy (2) of X", "Copy (3) of X" and so on, until no
								' row in the instance table has that value. If "Copy of Bolt" and
								' "Copy (2) of Bolt" exist, the result is "Copy (3) of Bolt".
								If dataType = "string" Then
									Dim relname_val As String = CCO.XML.GetNodeElement(relNode, strName)
									Dim count As Integer = 1
									Dim searchCopyOf As String = "Copy of "

									' Single quotes in the value are doubled so it can sit inside
									' the SQL string literal.
									Dim strSelect As String = "SELECT id FROM " & instancetable & " WHERE " & strName & "='" & searchCopyOf & relname_val.Replace("'", "''") & "'"

									Dim rsRID As InnovatorDataSet = innDb.ExecuteSelect(strSelect)

									'If we got an int back, then try another Copy of.

									While Not rsRID.Eof
										count = count + 1
										searchCopyOf = "Copy (" & CType(count, String) & ") of "

										strSelect = "SELECT id FROM " & instancetable & " WHERE " & strName & "='" & searchCopyOf & relname_val.Replace("'", "''") & "'"

										rsRID = innDb.ExecuteSelect(strSelect)
									End While
									CCO.XML.SetNodeElement(relNode, strName, searchCopyOf & relname_val)
								Else
									' A keyed value that is not a string cannot be made unique by
									' prefixing, so the copy stops with error 4.
									Dim errorText As String = CCO.ErrorLookup.Lookup("CopyItemEx_CopyFailedPropertynotUnique", dataName)
									SetErrorMessage(responseDom, 4, errorText, "Cannot copy item because of unique non-string field '" & dataName & "'")
									Exit Sub
								End If
							End If
						End If
					End If
				End If

				rsProp.MoveNext()
			End While

			' View relationships are detached from the copy after their properties have been
			' handled.
			If relNode.GetAttribute("type") = "View" Then
				relNode.ParentNode.RemoveChild(relNode)
			End If
		Next

		' The cleaned root, with its rewritten relationships, is imported into responseDom under
		' the element returned by MakeBorders.
		Dim retItem As XmlElement = MakeBorders(responseDom)
		retItem.AppendChild(responseDom.ImportNode(resultItem, True))

	End Sub
	''' <summary>
	''' Copies an item directly in the database. It checks can_add permission and runs onBeforeCopy.
	''' CopyItemEx2 then builds INSERT templates and an old-to-new id map, which are executed here.
	''' Afterwards each new row gets its keyed_name and default life cycle, the result is fetched, a
	''' default workflow is started if the type has one, audit entries are written and onAfterCopy
	''' runs. Any fault stops the sequence, leaving earlier steps in place.
	''' </summary>
	Public Sub CopyItem2(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)

		Dim innDb As InnovatorDatabase = InnDatabase
		Dim doMakeIDFromConfigID As Boolean

		Dim copyElm As XmlElement = itemDom.SelectSingleNode("//Item")

		If copyElm Is Nothing Then
			SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItem2_ItemTypeNotFound"), "SelectSingleNode of item returned nothing")
			Exit Sub
		End If

		Dim copiedItemID As String = copyElm.GetAttribute("id")
		If copiedItemID = "" Then
			SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItem2_ItemTypeNotFound"), "GetAttribute of id returned an empty string")
			Exit Sub
		End If

		Dim lookupItemType As XmlElement
		Dim copiedItemType As String
		Dim itemTypeElmID As String

		copiedItemType = copyElm.GetAttribute("type")
		If copiedItemType = "" Then
			SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItem2_ItemTypeNotFound"), "GetAttribute of type returnd an empty string")
			Exit Sub
		End If

		lookupItemType = GetItemTypeFromCache(copiedItemType, "name")

		If lookupItemType Is Nothing Then
			SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItem2_ItemTypeNotFound"), "GetItemTypeFromCache of name " & copiedItemType & " returned Nothing")
			Exit Sub
		End If

		itemTypeElmID = lookupItemType.GetAttribute("id")
		' With copy_config_id="1" the new rows take config_id from their source rows instead of
		' their own new ids.
		doMakeIDFromConfigID = (copyElm.GetAttribute("copy_config_id") = "1")

		' 3. check permissiion
		Dim srcSource As String = GetItemProperty(copyElm, "source_id") ' be permissive
		' An empty source_id is passed as Nothing to the permission check.
		If srcSource = "" Then
			srcSource = Nothing
		End If

		' neither GetItem_GetItem or CopyItem_GetItem called GetPerm
		' with an ITEMTYPE returned from an InnovatorDataSet -- GetPerm ONLY asks for a type
		' in the future -- the rule should be GetPerm(itemTypeElement... or GetPerm(itemTypeID...

		If Not CCO.Permissions.GetPermissions(itemTypeElmID, srcSource, "can_add", responseDom) Then
			SetErrorMessage(responseDom, 4, CCO.ErrorLookup.Lookup("CopyItem2_InsufficientPermissions"), "Add access denied for this type (" & copiedItemType & "). Cannot copy the item.")
			Exit Sub
		End If

		If Not ExecuteServerEvent(itemDom, responseDom, itemTypeElmID, "onBeforeCopy", False) Then
			Exit Sub
		End If

		' Both flags default to True when the attribute is missing or "1"; any other value turns
		' them off.
		Dim doLock As Boolean = If(copyElm.GetAttribute("do_lock") = "1" OrElse copyElm.GetAttribute("do_lock") = "", True, False)
		Dim doRelatedCopy As Boolean = If(copyElm.GetAttribute("do_related_copy") = "1" OrElse copyElm.GetAttribute("do_related_copy") = "", True, False)

		Dim accessAction As String = copyElm.GetAttribute("action")
		' A missing action defaults to copyAsNew, which is passed down to CopyItemEx2.
		If accessAction = "" Then
			' Copy as New Version allowed
			accessAction = "copyAsNew"
		End If

		Dim copyLockedRelated As Boolean = copyElm.GetAttribute("lock_related") = "1"
		Dim parent_type_name As String = copyElm.GetAttribute("parent_type_name")

		' Passed as the SQLs argument of CopyItemEx2, so it receives the INSERT templates and
		' permission updates in the order they were built.
		Dim newIDs As Specialized.StringCollection = New Specialized.StringCollection()
		Dim SQLs As Specialized.StringCollection = New Specialized.StringCollection()

		' Maps each copied item's old id to "newid,typename", e.g. "OLD1" to "NEW1,Part"; filled
		' by CopyItemEx2 and read by every loop below.
		Dim dictIDs As Hashtable = New Hashtable()
		Dim resultId As String = Nothing

		' resultId comes back as the new id of the root item.
		CopyItemEx2(itemTypeElmID, copiedItemID, doMakeIDFromConfigID, dictIDs, newIDs, doRelatedCopy, copyLockedRelated, doLock, parent_type_name, accessAction, responseDom, resultId)

		If HasFault(responseDom, False) Then
			Exit Sub
		End If

		' Replace id in insert pseudo-SQLs with physic id value generated in copied items
		For Each s As String In newIDs

			' Each quoted old id in a template is replaced by its quoted new id. The row marker
			' "where id=%%OLD')" has no quote before OLD, so it survives that replacement and then
			' becomes "where id='OLD')". As a result, the SELECT still reads the source row while
			' references inside the value list point at the new rows.
			Dim snew As String = s
			For Each s1 As String In dictIDs.Keys
				snew = Replace(snew, "'" & s1 & "'", "'" & Split(CType(dictIDs.Item(s1), String), ",")(0) & "'")
			Next
			snew = Replace(snew, "where id=%%", "where id='")
			SQLs.Add(snew)

		Next

		' Statements run in build order. CopyItemEx2 queues a private permission, a dependent
		' related item and dependent item-property targets before the item's own INSERT, and its
		' relationships after it.
		For Each s As String In SQLs
			innDb.ExecuteSQL(s)
		Next

		' Makes sure the root is in the map; the value is checked rather than the key.
		If Not dictIDs.ContainsValue(resultId & "," & copiedItemType) Then
			dictIDs.Add(copiedItemID, resultId & "," & copiedItemType)
		End If

		' The INSERTs wrote null into keyed_name, so each copied row gets its keyed name computed
		' and stored here.
		For Each s1 As String In dictIDs.Keys

			Dim data() As String = Split(CType(dictIDs.Item(s1), String), ",")
			Dim itemIDChanged As String = data(0)
			Dim itemTypeIDel As String = data(1)
			' data(1) is the type name stored by CopyItemEx2; a missing keyed name becomes an
			' empty string.
			Dim itemKeyedName As String = GetKeyedName(itemTypeIDel, itemIDChanged, False)

			If IsNothing(itemKeyedName) Then
				itemKeyedName = ""
			End If

			Dim itemTypeChanged As XmlElement = GetItemTypeFromCache(itemTypeIDel, "name")

			'duplicate update keyed_name DB. Other changes will be processed in ApplyItem.
			Dim updateSql As String = " UPDATE " & InnDatabase.GetTableName(itemTypeChanged.GetAttribute("instance_data")) & " SET keyed_name='" & DB.EscapeString(itemKeyedName) & "'" & _
			  "  WHERE id='" & itemIDChanged & "'"

			innDb.ExecuteSQL(updateSql)

			' itemDom is reused as the request naming one copied item for the life cycle call.
			itemDom.LoadXml("<Item type='" & itemTypeIDel & "' id='" & itemIDChanged & "' />")
			responseDom.LoadXml("<Item />")

			'set default life cycle on the copied item
			CCO.LifeCycle.SetDefaultLifecycle_internal(itemDom, responseDom, False)

			If CCO.XML.HasFault(responseDom, True) Then
				'when the lifecycle failed to apply, we should not continue to run applyitem
				Exit Sub
			End If

		Next

		' Triggers will now be the responsibility of ApplyItem
		' In the future ApplyItem should determine whether the Triggers should be run
		' We still need to return the right thing to the client.

		itemDom.LoadXml("<Item type='" & copiedItemType & "' id='" & resultId & "' />")

		' Fetches the finished root copy so the caller, the workflow step and onAfterCopy see the
		' saved item.
		GetItem(itemDom, responseDom)

		If HasFault(responseDom, False) Then
			Exit Sub
		End If

		' itemDom now holds the fetched copy and is the item passed to the workflow step and to
		' onAfterCopy.
		itemDom.LoadXml(responseDom.InnerXml)

		Dim DefWorkflowID As String = CCO.Cache.GetDefaultWorkflowFromCache(itemTypeElmID)

		If HasFault(responseDom, True) Then
			'when getDefaultWorkflowIDFromCache failure, we stop the copy operation
			Exit Sub
		End If

		' An empty default workflow id skips this whole block.
		If DefWorkflowID <> "" Then
			Dim instWf As XmlDocument = CreateXMLDocument()
			Dim initwfDom As XmlDocument = CreateXMLDocument()
			' The request names the workflow map and the new item the process is attached to.
			initwfDom.LoadXml("<initWF><WorkflowMap>" & DefWorkflowID & "</WorkflowMap>" & "<Item type='" & copiedItemType & "' id='" & resultId & "' /></initWF>")

			'Call somewhere to instantiate the workflows
			'for AIS server, it may not be a good strategy to rely on the client to properly
			'initiate the default workflow...

			' In the future we can set defaultlifecyclemap & defaultworkflowmap
			' when copyAsNew

			CCO.Workflow.InstantiateWorkflow(initwfDom, instWf)

			If HasFault(instWf, True) Then
				'responseDom need to return the error generated when instantiate workflow
				responseDom = instWf
				Exit Sub
			End If

			Dim instWfItem As XmlElement = instWf.SelectSingleNode("//Item")

			If instWfItem Is Nothing Then
				SetErrorMessage(responseDom, 38, CCO.ErrorLookup.Lookup("CopyItem2_WorkflowInstantiationFailed"), "SelectSingleNode of item from workflow dom returned nothing")
				Exit Sub
			End If

			Dim wf_is_default As String = instWfItem.GetAttribute("wf_is_default")
			Dim wf_id As String = instWfItem.GetAttribute("id")

			Dim retItem As XmlElement = CType(itemDom.SelectSingleNode("//Item"), XmlElement)

			' Attaches the new process to the copied item as a Workflow relationship, which is
			' then saved with ApplyItem.
			CreateNewRelationship("Workflow", retItem, wf_id, responseDom)

			If HasFault(responseDom, True) Then
				Exit Sub
			End If

			Dim retWFElm As XmlElement = retItem.SelectSingleNode("Relationships/Item[@type='Workflow']")

			If retWFElm IsNot Nothing Then
				' The relationship records the copied item's ItemType id as its source_type.
				SetItemProperty(retWFElm, "source_type", itemTypeElmID)
			End If

			Dim getIfAmlDom As New XmlDocument
			getIfAmlDom.LoadXml(retItem.OuterXml)

			ApplyItem(getIfAmlDom, responseDom)
			If HasFault(responseDom, True) Then
				Exit Sub
			End If

			' The process is started only when the instantiation result marks it as the default
			' workflow.
			If wf_is_default = "1" Then
				instWf.LoadXml("<Item type='Workflow Process' id='" & wf_id & "' />")
				CCO.Workflow.startWorkflow(instWf, responseDom)
			End If
			If HasFault(responseDom, True) Then
				Exit Sub
			End If

			instWf = Nothing
			' Refreshes responseDom with the copy, now including its workflow relationship.
			GetItem(itemDom, responseDom)
		End If

		' Writes one "add" audit entry for every row in the id map, using the new id and type
		' name.
		For Each s1 As String In dictIDs.Keys

			Dim data() As String = Split(CType(dictIDs.Item(s1), String), ",")
			Dim itemIDChanged As String = data(0)
			Dim itemTypeIDel As String = data(1)

			Dim ht As New Hashtable
			ht.Add("id", itemIDChanged)
			CCO.ApplyItem.AddAuditLogEntry(itemTypeIDel, "add", ht)

		Next

		' onAfterCopy gets the fetched copy in itemDom; its result decides the final responseDom.
		If Not ExecuteServerEvent(itemDom, responseDom, itemTypeElmID, "onAfterCopy", False) Then
			Exit Sub
		End If
	End Sub
	''' <summary>
	''' Recursive worker that prepares the copy of one row. It maps itemID to a new id in dictIDs
	''' and appends an INSERT ... SELECT template to SQLs. It also recurses into a private
	''' permission, a dependent related item, dependent item-property targets and every relationship
	''' row whose source is this item. Rows are written later by CopyItem2; a History Container and
	''' sequence values are created here. On return, resultID holds this item's new id.
	''' </summary>
	Public Sub CopyItemEx2(ByRef typeID As String, ByRef itemID As String, ByVal copy_config_id As Boolean, ByRef dictIDs As Hashtable, ByRef SQLs As Specialized.StringCollection, ByRef doRelatedCopy As Boolean, ByRef lock_related As Boolean, ByRef doLock As Boolean, ByVal parentTypeName As String, ByRef accessAction As String, ByRef responseDom As XmlDocument, ByRef resultID As String)
		Dim innDb As InnovatorDatabase = InnDatabase
		Dim lookupItemType As XmlElement = GetItemTypeFromCache(typeID, "id")
		Dim itemTypeProps As IList = GetPropertiesFromCache(typeID)
		Dim isRelationship As Boolean
		Dim isDependent As Boolean
		Dim relatedTypeElm As XmlElement
		Dim relatedTypeID As String
		Dim isRelDependent As String
		Dim relTableStr As String
		Dim relatedType As String
		Dim relTypeElm As XmlElement
		Dim doRelatedLock As Boolean

		If lookupItemType Is Nothing Then
			SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItemEx2_ItemTypeWithIDNotFound", typeID), "GetItemTypeFromCache of ItemType with ID= " & typeID & " returned Nothing")
			Exit Sub
		End If

		Dim instanceTable As String = InnDatabase.GetTableName(lookupItemType.GetAttribute("instance_data"))
		isRelationship = lookupItemType.GetAttribute("is_relationship") = "1"
		isDependent = lookupItemType.GetAttribute("is_dependent") = "1"
		Dim copiedItemType As String = lookupItemType.GetAttribute("name")
		Dim srcPermission As String = lookupItemType.GetAttribute("default_permission_id")

		Dim propertyList As String = ""
		' select '",itemTypeProps' for SQL insert 
		For Each node As System.Xml.XmlElement In itemTypeProps
			' Only item-typed and keyed columns are read from the source row; the trailing comma
			' is cut off by the Substring below.
			If node.GetAttribute("data_type") = "item" OrElse node.GetAttribute("is_keyed") = "1" Then
				propertyList += node.GetAttribute("name") + ","
			End If
		Next

		Dim strSelectProd As String = " SELECT " + propertyList.Substring(0, propertyList.Length() - 1) + _
		                              "  FROM " & instanceTable & " WHERE id='" & DB.EscapeString(itemID) & "'"
		Dim rsProd As InnovatorDataSet = innDb.ExecuteSelect(strSelectProd)
		Dim permItem As XmlElement
		Dim PermDocID As String

		' A missing source row stops the copy with error 1.
		If rsProd.Eof Then
			SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItemEx2_SpecificItemTypeWithIDNotFound", typeID, itemID), "Item not found: typeid=" & typeID & " id=" & itemID)
			Exit Sub
		End If
		' A value of null or unset is ok.
		Dim isPrivatePermis As String
		Dim permission_id As String

		' A null permission_id leaves PermDocID empty, which later makes the new row's
		' permission_id null.
		If Not rsProd.IsNull("permission_id") Then

			permission_id = CType(rsProd.Item("permission_id"), String)
			PermDocID = permission_id

			' The reason for this logic is so that NOT found and not private
			' BOTH result in the standard readonly permission being applied
			' (as viewing / etc is not prevented by the is_private flag in code)
			Dim strSelectPerm As String = " SELECT is_private FROM " & InnDatabase.GetTableName("Permission") + _
			  " WHERE id='" & permission_id & "' "
			Dim rsPermission As InnovatorDataSet = innDb.ExecuteSelect(strSelectPerm)

			' A value of unset is ok (maybe an old permission template record)
			If rsPermission.IsNull("is_private") Then
				isPrivatePermis = "0"
			Else
				isPrivatePermis = CType(rsPermission.Item("is_private"), String)
			End If

			rsPermission.Close()

			' Does this permission exist and is it private ?
			' (to be private it must also exist)
			If isPrivatePermis = "1" Then
				permItem = GetItemTypeFromCache("Permission", "name")
				Dim permTypeID As String = permItem.GetAttribute("id")
				' Must have this first or a sub-type will
				' try to create it and error if it exists
				' (as it is correct)
				CopyItemEx2(permTypeID, permission_id, False, dictIDs, SQLs, doRelatedCopy, lock_related, doRelatedLock, "", accessAction, responseDom, resultID)

				If HasFault(responseDom, False) Then
					Exit Sub
				End If

				PermDocID = resultID

				' Queues an update that sets the copied permission's name to its new id; it runs
				' with the INSERTs in CopyItem2.
				Dim StrUpdatePermId As String = " UPDATE " & InnDatabase.GetTableName("Permission") + " SET name='" & PermDocID + "' WHERE id='" & PermDocID + "'"
				SQLs.Add(StrUpdatePermId)

			End If
		Else
			permission_id = ""
			PermDocID = permission_id

		End If
		' is permission a private - if so does it exist

		If isRelationship Then
			' For a relationship type, the RelationshipType entry gives the related ItemType;
			' without one, relatedTypeID stays empty and the related item is not copied.
			relatedTypeElm = CCO.Cache.GetRelTypeFromCache(typeID, "relationship_id")

			If relatedTypeElm IsNot Nothing Then
				relatedTypeID = relatedTypeElm.GetAttribute("related_id")
			Else
				relatedTypeID = ""
			End If

			If relatedTypeID <> "" Then
				relTypeElm = GetItemTypeFromCache(relatedTypeID, "id")

				If relTypeElm Is Nothing Then
					SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItemEx2_RelatedItemTypeNotFound", relatedTypeID), "GetItemTypeFromCache of ID " & relatedTypeID & " returned Nothing")
					Exit Sub
				End If

				relatedType = relTypeElm.GetAttribute("name")
				relTableStr = InnDatabase.GetTableName(relTypeElm.GetAttribute("instance_data"))
				isRelDependent = relTypeElm.GetAttribute("is_dependent")

				If isRelDependent = "" Then
					isRelDependent = "0"
				End If

				' A dependent related item is copied before this relationship row, so its mapping
				' already exists when this row is built.
				If isRelDependent = "1" And doRelatedCopy Then
					' Recursive copy of relationship type instance source or related item
					Dim relatedTypeItemID As String = CType(rsProd.Item("related_id", ""), String)

					If relatedTypeItemID <> "" Then
						If lock_related Then
							' When lock_related is set, the related copy is locked only if the
							' user has can_update on the related item.
							doRelatedLock = CCO.Permissions.GetPermissions(relatedTypeItemID, relatedTypeID, "can_update", responseDom)
						Else
							doRelatedLock = False
						End If
						' This overwrites resultID; it is set to this item's own new id at the end
						' of the sub.
						CopyItemEx2(relatedTypeID, relatedTypeItemID, False, dictIDs, SQLs, doRelatedCopy, lock_related, doRelatedLock, "", accessAction, responseDom, resultID)
						If HasFault(responseDom, False) Then
							Exit Sub
						End If
					End If
				End If
			End If
		End If

		Dim propList As String = ""
		Dim valList As String = ""

		Dim newID As String = CCO.Utilities.NewID()
		' The literal "null" is used in the INSERT value list when the type keeps no history.
		Dim newHistID As String = "null"

		' For types that save history, a History Container is added at once through AddItem; its
		' quoted id becomes the history_id value.
		If lookupItemType.GetAttribute("save_history") = "1" Then
			'create the history collection item
			Dim getIfAmlDom As XmlDocument = CreateXMLDocument()
			Dim getResultDom As XmlDocument = CreateXMLDocument()
			Dim relAdd As String = "<Item type='History Container' doGetItem='0'><itemtype_id>" & typeID & "</itemtype_id></Item>"
			Dim newHist As String
			getIfAmlDom.LoadXml(relAdd)
			getResultDom.LoadXml("<empty />")

			Call Me.AddItem(getIfAmlDom, getResultDom)
			If HasFault(getResultDom, False) Then
				SendErrorAndStop("Alert", 6, GetFaultDetails(getResultDom))
				Exit Sub
			End If

			newHist = CType(getResultDom.SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
			newHistID = "'" & newHist & "'"

			' Save the history id to Item
		End If
		Dim strName As String
		' Only the first visit to an itemID builds an INSERT. A repeat visit, such as a dependent
		' item reached twice, only reuses the mapping.
		If Not dictIDs.ContainsKey(itemID) Then
			dictIDs.Add(itemID, (newID & "," & copiedItemType))

			Dim whereStr As String = ""

			For Each node As System.Xml.XmlElement In itemTypeProps
				Dim strDType As String = node.GetAttribute("data_type")
				strName = node.GetAttribute("name")
				Dim strDSrc As String
				Dim aValue As String = "null"
				Dim invVal As String

				' Foreign and federated properties have no stored column, so they are left out of
				' both lists and of the comma handling.
				If strDType <> "foreign" And strDType <> "federated" Then
					If propList <> "" Then
						'  For SQL insert 
						propList = propList + ","
						valList = valList + ","
					End If
				End If
				' Each branch below gives one column's SQL expression; a bare column name means
				' the value is copied from the source row by the INSERT ... SELECT.
				If strName = "id" Then
					aValue = "'" & newID & "'"
				ElseIf strName = "permission_id" Then
					If PermDocID = "" Then
						aValue = "null"
					Else
						aValue = "'" & PermDocID & "'"
					End If
				ElseIf strName = "created_on" Or strName = "modified_on" Or strName = "pending_date" Then
					aValue = sqlNow()
				ElseIf strName = "release_date" Or strName = "effective_date" Or strName = "superseded_date" Then
					aValue = "null"
				ElseIf strName = "created_by_id" Or strName = "modified_by_id" Then
					aValue = "'" & CCO.Variables.GetRunAsUserID() & "'"
				ElseIf strName = "locked_by_id" Then
					If doLock Then
						aValue = "'" & CCO.Variables.GetRunAsUserID() & "'"
					Else
						aValue = "null"
					End If
				ElseIf strName = "new_version" Then
					' Without a lock, new_version stays the literal null.
					If doLock Then
						aValue = "'1'"
					End If
				ElseIf strName = "generation" Then
					aValue = "1"
				ElseIf strName = "config_id" Then
					' Unquoted, config_id refers to the source row's column, so the copy joins the
					' donor's config family; otherwise the new id starts a new one.
					If copy_config_id Then
						' same as the item we are copying
						aValue = "config_id"
					Else
						aValue = "'" & newID & "'"
					End If
				ElseIf strName = "major_rev" Then
					' The first revision of the type is used, so the copy starts from revision one
					' whatever the donor's revision was.
					Dim firstAlphaRev As String = CCO.Utilities.GetFirstRevision(copiedItemType, responseDom)
					If HasFault(responseDom, False) Then
						Exit Sub
					End If
					aValue = "'" & firstAlphaRev & "'"
				ElseIf strName = "keyed_name" Then
					aValue = "null"
				ElseIf strName = "history_id" Then
					aValue = newHistID
				ElseIf strDType = "item" Then
					' Item references keep the donor's target by default. If the target type is
					' dependent and related copying is on, the target is copied first, or its
					' existing mapping is reused, and the new id is written instead.
					If Not rsProd.IsNull(strName) Then
						aValue = "'" & CType(rsProd.Item(strName), String) & "'"
						strDSrc = node.GetAttribute("data_source")
						Dim pItem As XmlElement = CCO.Cache.GetItemTypeFromCache(strDSrc, "id")
						If Not IsNothing(pItem) Then

							If pItem.GetAttribute("is_dependent") = "1" And doRelatedCopy Then
								aValue = rsProd.Item(strName)
								If Not dictIDs.Contains(aValue) Then

									Call CopyItemEx2(strDSrc, aValue, False, dictIDs, SQLs, doRelatedCopy, lock_related, False, "", accessAction, responseDom, resultID)

									If HasFault(responseDom, False) Then
										Exit Sub
									End If

									aValue = "'" & resultID & "'"
								Else
									' The first 32 characters of the "newid,typename" value are
									' taken as the new id.
									aValue = "'" & dictIDs.Item(aValue).ToString.Substring(0, 32) & "'"
								End If
							End If
						End If
					Else
						' A null reference copies the column itself, which is null in the source
						' row.
						aValue = strName
					End If

					If Not rsProd.IsNull(strName) Then
						invVal = rsProd.Item(strName)
					Else
						invVal = ""
					End If

				ElseIf strDType = "sequence" Then

					' Sequence properties get a fresh sequence value; a missing property
					' definition or sequence value stops with error 2 or error 1.
					Dim propSearch As XmlElement = GetPropertyFromCache(typeID, strName)

					If propSearch Is Nothing Then
						SetErrorMessage(responseDom, 2, CCO.ErrorLookup.Lookup("CopyItemEx2_PropertyNotFound", strName), "GetPropertyFromCache of " & strName & " returned Nothing")
						Exit Sub
					End If

					Dim sequenceID As String = propSearch.GetAttribute("data_source")

					aValue = innDb.GetNextSequenceValue(sequenceID, "id")

					If IsNothing(aValue) Then
						SetErrorMessage(responseDom, 1, CCO.ErrorLookup.Lookup("CopyItemEx2_NewSequenceValueNotCreated"), "GetNextSequenceValue for sequence with id " & sequenceID & " returned Nothing")
						Exit Sub
					End If

					aValue = "'" & aValue & "'"

					' this is not working if property is not in the dest database 

				ElseIf node.GetAttribute("is_keyed") = "1" Then

					' Keyed string values get the "Copy of" / "Copy (n) of" prefix, searched the
					' same way as in CopyItemEx but with DB.EscapeString.
					If strDType = "string" Then

						invVal = rsProd.Item(strName)

						Dim count As Integer = 1
						Dim searchCopyOf As String = "Copy of "

						Dim strSelect As String = " SELECT id  FROM " & instanceTable & " WHERE " & strName & "='" & DB.EscapeString(searchCopyOf & invVal) & "'"
						Dim rsRID As InnovatorDataSet = innDb.ExecuteSelect(strSelect)

						'If we got an int back, then try another Copy of.

						While Not rsRID.Eof
							count = count + 1
							searchCopyOf = "Copy (" & CType(count, String) & ") of "

							strSelect = " SELECT id  FROM " & instanceTable & " WHERE " & strName & "='" & DB.EscapeString(searchCopyOf & invVal) & "'"
							rsRID = innDb.ExecuteSelect(strSelect)

						End While
						'If we fell through then we have a unique Copy (n) of string to use

						aValue = "'" & DB.EscapeString(searchCopyOf & invVal) & "'"

					Else

						' Keyed non-string values are copied unchanged.
						aValue = "'" & DB.EscapeString(rsProd.Item(strName)) & "'"
					End If

					' Every keyed value is added to an AND filter. Two keyed values build
					' "name='Copy of X' and code='7' and ", and the trailing "and " is cut off
					' before the uniqueness query.
					whereStr = whereStr & strName & "=" & aValue & " and "
				Else
					aValue = strName
				End If
				' so they are not included on insert

				If strDType <> "foreign" And strDType <> "federated" Then
					'  For formating the INSERT statement

					propList = propList + strName
					valList = valList + aValue
				End If
			Next
			' Now that all the fields are built execute the  INSERT statement here
			' and maintain the list of ReallyNewID's ->ItemTypeID's

			If whereStr.Length > 0 Then
				' If a row already has all the keyed values the copy would have, the copy stops
				' with error 4 instead of queuing a duplicate.
				strSelectProd = "SELECT id FROM " & instanceTable & " WHERE " & whereStr.Substring(0, whereStr.Length - 4)
				Dim rsSel As InnovatorDataSet = innDb.ExecuteSelect(strSelectProd)
				If Not rsSel.Eof Then
					Dim msg As String = CCO.ErrorLookup.Lookup("CopyItemEx_CopyFailedPropertynotUnique", strName)
					SetErrorMessage(responseDom, 4, msg, "Cannot copy " & copiedItemType & "item because of unique non-string field.")
					Exit Sub
				End If
			End If

			' The template ends in "where id=%%OLD')"; CopyItem2 turns the marker into a quoted id
			' after replacing the other old ids.
			Dim insertStr As String = "insert into " & instanceTable & "(" & propList & ")" & _
			  " (select " & valList & " from " & instanceTable & " where id=%%" & DB.EscapeString(itemID) & "')"
			SQLs.Add(insertStr)
		End If

		' A File row gets its physical file queued for cloning only when this call created the
		' mapping, so a File reached twice is cloned once.
		If copiedItemType = "File" AndAlso Split(CType(dictIDs.Item(itemID), String), ",")(0) = newID Then
			AddFileToClone(itemID, newID, responseDom)
			If HasFault(responseDom, False) Then
				SetErrorMessage(responseDom, -1, GetFaultDetails(responseDom), GetFaultString(responseDom))
				Exit Sub
			End If
		End If

		' One SELECT per relationship type that has a source_id is joined with UNION ALL; each row
		' gives the relationship ItemType id and the relationship row id for this item as source.
		Dim relList As IList = CCO.Cache.GetRelListFromCache(typeID, True)
		Dim relItemID As String
		Dim relSourceID As String

		Dim strSelectRel As String = " "

		If relList.Count > 0 Then
			For Each relElm As XmlElement In relList

				If relElm.GetAttribute("source_id") <> "" Then
					strSelectRel = strSelectRel & " SELECT '" & relElm.GetAttribute("relationship_id") & "' relatedtypeid,id,related_id " & _
					                              " FROM " & InnDatabase.GetTableName(relElm.GetAttribute("instance_data")) & " WHERE source_id = '" & DB.EscapeString(itemID) & "'" & "  UNION ALL "
				End If
			Next
		End If

		If Len(strSelectRel) > 1 Then
			' Strips the last UNION ALL separator; when nothing was appended, the string is a
			' single space and no query runs.
			strSelectRel = Left(strSelectRel, Len(strSelectRel) - 11)

			Dim rs As InnovatorDataSet = innDb.ExecuteSelect(strSelectRel)

			While Not rs.Eof

				relSourceID = CType(rs.Item("relatedtypeid"), String)
				relItemID = CType(rs.Item("id"), String)
				' Each relationship row is copied recursively without a lock, with this type as
				' parentTypeName and the same config_id rule.
				Call CopyItemEx2(relSourceID, relItemID, copy_config_id, dictIDs, SQLs, doRelatedCopy, lock_related, False, copiedItemType, accessAction, responseDom, resultID)
				If HasFault(responseDom, False) Then
					Exit Sub
				End If
				rs.MoveNext()

			End While
			rs.Close()
			rs = Nothing

		End If

		' Reads this item's new id back from the map, which also covers the case where the row was
		' already mapped.
		resultID = Split(CType(dictIDs.Item(itemID), String), ",")(0)

	End Sub
#End Region

#Region "Cloning physical files (Files and Server Files)"
	''' <summary>
	''' Looks up the file's name and the url of the vault it is located in, then records the old id
	''' with name and new id under that vault in files2CloneDict. A file with no vault url gives
	''' error 1 and is not queued. Hashtable.Add throws if the same old id is queued twice for one
	''' vault.
	''' </summary>
	Public Sub AddFileToClone(ByVal oldFileID As String, ByVal newFileID As String, ByRef errorDom As XmlDocument)
		errorDom.LoadXml("<empty />")
		Dim innDb As InnovatorDatabase = InnDatabase
		Dim sql As String = " SELECT filename " & _
								" FROM " & InnDatabase.GetTableName("File") & _
								" WHERE id='" & DB.EscapeString(oldFileID) & "'"
		Dim rs As InnovatorDataSet = innDb.ExecuteSelect(sql)
		Dim filename As String = CType(rs.Item("filename"), String)

		rs.Close()

		' The vault is found through the Located relationship whose source is the file; only
		' vaults with a url qualify.
		sql = " SELECT vault_url " & _
			 " FROM " & InnDatabase.GetTableName("Vault") & _
			 " WHERE    id=(" & _
			 "       SELECT related_id " & _
			 "       FROM " & InnDatabase.GetTableName("Located") & _
			 "       WHERE source_id='" & DB.EscapeString(oldFileID) & "'" & _
			 "      )  " & _
			 " AND vault_url IS NOT NULL"

		rs = innDb.ExecuteSelect(sql)
		Dim vaulturl As String
		Dim errorText As String
		If rs.Eof Then
			errorText = CCO.ErrorLookup.Lookup("AddFileToClone_FailedToFindVault", filename)
			SetErrorMessage(errorDom, 1, errorText, "Vault for the File " & filename & " not found")
			rs.Close()
			Exit Sub
		Else
			vaulturl = CType(rs.Item("vault_url"), String)
		End If
		rs.Close()


		If Not files2CloneDict.Contains(vaulturl) Then files2CloneDict.Add(vaulturl, New Hashtable)

		Dim ht As Hashtable = CType(files2CloneDict.Item(vaulturl), Hashtable)

		ht.Add(oldFileID, New String() {filename, newFileID})
	End Sub

	''' <summary>
	''' Sends one CloneFile request per vault, with one Item per queued file. Before each request,
	''' the matching DeleteClone undo request is stored in clonedFilesDict, so a vault whose request
	''' fails also has its undo recorded. The first vault that returns a fault ends the loop with
	''' error 1.
	''' </summary>
	Public Sub ClonePhysicalFiles(ByRef outDom As XmlDocument)
		outDom.LoadXml("<empty />")
		If files2CloneDict.Count = 0 Then Exit Sub

		Dim vaultEntry As DictionaryEntry
		Dim fileEntry As DictionaryEntry
		Dim items As New System.Text.StringBuilder
		Dim deletedItems As New Text.StringBuilder

		For Each vaultEntry In files2CloneDict
			Dim vaulturl As String = CType(vaultEntry.Key, String)
			Dim hTable As Hashtable = CType(vaultEntry.Value, Hashtable)
			Dim oldfile_filename As String
			Dim oldFileID As String
			Dim newFileID As String
			Dim vals() As String

			items.Clear()
			deletedItems.Clear()

			For Each fileEntry In hTable

				oldFileID = CType(fileEntry.Key, String)
				vals = CType(fileEntry.Value, String())
				oldfile_filename = vals(0)
				newFileID = vals(1)

				items.Append("<Item type='File' action='CloneFile' oldId='")
				items.Append(oldFileID)
				items.Append("' newId='")
				items.Append(newFileID)
				items.Append("' />")

				' prepare the delete request String
				deletedItems.Append("<Item type='File' action='DeleteClone' oldId='")
				deletedItems.Append(oldFileID)
				deletedItems.Append("' newId='")
				deletedItems.Append(newFileID)
				deletedItems.Append("' />")
			Next fileEntry

			' Skips vaults whose table is empty, so no request or undo entry is created for them.
			If items.ToString <> "" Then
				clonedFilesDict.Add(vaulturl, CCO.XML.WrapInEnvelope("<DeleteClone>" & deletedItems.ToString & "</DeleteClone>"))

				CCO.Utilities.SendRequestToVaultServer(vaulturl, CCO.XML.WrapInEnvelope("<CloneFile>" & items.ToString & "</CloneFile>"), "CloneFile", outDom)

				If HasFault(outDom, False) Then
					Dim errorText As String = CCO.ErrorLookup.Lookup("ClonePhysicalFiles_FailedToCloneFiles", vaulturl, GetFaultDetails(outDom))
					SetErrorMessage(outDom, 1, errorText, "SendRequestToVaultServer returned a fault: " & GetFaultString(outDom))
					Exit Sub
				End If
			End If

		Next vaultEntry

	End Sub

	''' <summary>
	''' Replays the stored DeleteClone requests, one per vault, and stops at the first fault with
	''' error 1. It does nothing unless files were queued and a clone request was recorded.
	''' </summary>
	Public Sub DeleteClonedFiles(ByRef outDom As XmlDocument)
		outDom.LoadXml("<empty />")

		If files2CloneDict.Count = 0 Or clonedFilesDict.Count = 0 Then Exit Sub

		Dim hashT As Collections.IDictionaryEnumerator = clonedFilesDict.GetEnumerator
		hashT.Reset()
		Dim arrInd As Integer

		' Walks the enumerator by count; each MoveNext advances to the next vault entry.
		For arrInd = 0 To clonedFilesDict.Count - 1 Step 1
			hashT.MoveNext()
			Dim url As String = CType(hashT.Key, String)
			Dim reqStr As String = CType(hashT.Value, String)
			CCO.Utilities.SendRequestToVaultServer(url, reqStr, "DeleteClone", outDom)
			If HasFault(outDom, False) Then
				Dim errorText As String = CCO.ErrorLookup.Lookup("ClonePhysicalFiles_FailedToCloneFiles", url, GetFaultDetails(outDom))
				SetErrorMessage(outDom, 1, errorText, "SendRequestToVaultServer returned a fault: " & GetFaultString(outDom))
				Exit Sub
			End If
		Next
	End Sub
#End Region

#Region "Rename Physical Files"

	''' <summary>
	''' Requires can_update on the File, then reads its current name and vault. It writes the new
	''' filename and keyed_name to the File row at once and clears that item's cache. The physical
	''' rename is only queued in files2renamedict for RenamePhysicalFiles. Each failure writes an
	''' error into errorDom and returns before any change.
	''' </summary>
	Public Sub AddFileToRename(ByVal FileID As String, ByVal new_filename As String, ByVal errorDom As XmlDocument)
		Dim fileTypeItem As XmlElement = CCO.Cache.GetItemTypeFromCache("File", "name")
		Dim fileTypeTable As String = CCO.DB.InnDatabase.GetTableName(fileTypeItem.GetAttribute("instance_data"))

		Dim tmpResults As XmlDocument
		tmpResults = CCO.XML.CreateXMLDocument
		If Not CCO.Permissions.GetPermissions(FileID, fileTypeItem.GetAttribute("id"), "can_update", tmpResults) Then
			Dim errorText As String = CCO.ErrorLookup.Lookup("UpdateItemEx_UpdateAccessDenied", fileTypeItem.GetAttribute("name"))
			SetErrorMessage(errorDom, 5, errorText, "RenameFile: " & FileID & " " & CCO.XML.GetFaultDetails(tmpResults) & " - " & CCO.XML.GetFaultString(tmpResults))
			Exit Sub
		End If

		Dim innDb As InnovatorDatabase = InnDatabase
		Dim sql As String = " SELECT filename " & _
			  " FROM " & InnDatabase.GetTableName("File") & _
			  " WHERE id='" & DB.EscapeString(FileID) & "'"
		Dim rs As InnovatorDataSet = innDb.ExecuteSelect(sql)
		Dim oldFilename As String
		If rs.Eof Then
			SetErrorMessage(errorDom, 1, "No such fileID")
			rs.Close()
			Exit Sub
		End If
		oldFilename = CType(rs.Item("filename"), String)
		rs.Close()

		sql = " SELECT vault_url " & _
		 " FROM " & InnDatabase.GetTableName("Vault") & _
		 " WHERE    id=(" & _
		 "       SELECT related_id " & _
		 "       FROM " & InnDatabase.GetTableName("Located") & _
		 "       WHERE source_id='" & DB.EscapeString(FileID) & "'" & _
		 "      )  " & _
		 " AND vault_url IS NOT NULL"

		rs = innDb.ExecuteSelect(sql)
		Dim vaulturl As String
		If rs.Eof Then
			SetErrorMessage(errorDom, 1, "vault for file not found")
			rs.Close()
			Exit Sub
		Else
			vaulturl = CType(rs.Item("vault_url"), String)
		End If
		rs.Close()

		Dim ht As New Hashtable
		ht.Add("filename", new_filename)
		ht.Add("keyed_name", new_filename)
		' The database row is renamed here, before the vault renames the physical file.
		CCO.DB.InnDatabase.UpdateOneRow(fileTypeTable, " WHERE id='" & DB.EscapeString(FileID) & "'", ht)
		CCO.Cache.ClearCacheByID("update_item", FileID)

		If Not files2renamedict.Contains(vaulturl) Then files2renamedict.Add(vaulturl, New Hashtable)

		Dim relnames As Hashtable = CType(files2renamedict.Item(vaulturl), Hashtable)
		relnames.Add(FileID, New String() {oldFilename, new_filename})

	End Sub
	''' <summary>
	''' Marks outDom OK first; it stays OK when nothing is queued or every vault succeeds. Per vault
	''' it builds one RenameFile request and its reverse, stores the reverse in renamedfilesdict,
	''' then sends the forward request. The first vault fault stops the loop.
	''' </summary>
	Public Sub RenamePhysicalFiles(outDom As XmlDocument)
		CCO.XML.SetResult(outDom, "OK")
		If files2renamedict.Count = 0 Then Exit Sub

		Dim renameForKey As DictionaryEntry

		CCO.Startup.debuglog("Vaults with files to rename", "count = " & files2renamedict.Count)

		For Each renameForKey In files2renamedict

			Dim vaulturl As String = CType(renameForKey.Key, String)
			Dim hTable As Hashtable = CType(renameForKey.Value, Hashtable)
			Dim items As String = ""
			Dim renameitems As String = ""

			For Each renameitem As DictionaryEntry In hTable
				Dim id As String = CType(renameitem.Key, String)
				Dim vals() As String = CType(renameitem.Value, String())
				Dim old_filename As String = vals(0)
				Dim new_filename As String = vals(1)

				' Names are HTML-encoded so quotes or angle brackets in a filename cannot break
				' the attribute values.
				items += "<Item type='File' action='RenameFile' id='" & id & _
						"' oldName='" & CCO.Server.HtmlEncode(old_filename) & _
						"' newName='" & CCO.Server.HtmlEncode(new_filename) & "' />"

				' The undo request swaps the names, so replaying it renames each file from the new
				' name back to the old one.
				renameitems += "<Item type='File' action='RenameFile' id='" & id & _
						"' newName='" & CCO.Server.HtmlEncode(old_filename) & _
						"' oldName='" & CCO.Server.HtmlEncode(new_filename) & "' />"
			Next renameitem

			If items <> "" Then
				items = CCO.XML.WrapInEnvelope("<RenameFile>" & items & "</RenameFile>")
				renameitems = CCO.XML.WrapInEnvelope("<RenameFile>" & renameitems & "</RenameFile>")
				renamedfilesdict.Add(vaulturl, renameitems)
				CCO.Utilities.SendRequestToVaultServer(vaulturl, items, "RenameFile", outDom)
				If HasFault(outDom, False) Then
					Exit Sub
				End If
			End If

		Next renameForKey

	End Sub
	''' <summary>
	''' Sends every stored reverse rename request, stopping at the first vault fault; with nothing
	''' stored it only sets the OK result.
	''' </summary>
	Public Sub RestoreRenamedFiles(outDom As XmlDocument)

		CCO.XML.SetResult(outDom, "OK")
		CCO.Startup.debuglog("Vaults with files to undo rename", "count = " & renamedfilesdict.Count)

		For Each renameForKey As DictionaryEntry In renamedfilesdict
			Dim vaulturl As String = CType(renameForKey.Key, String)
			Dim items As String = CType(renameForKey.Value, String)

			CCO.Utilities.SendRequestToVaultServer(vaulturl, items, "RenameFile", outDom)
			If HasFault(outDom, False) Then
				Exit Sub
			End If

		Next renameForKey

	End Sub
#End Region

#Region "Export ItemType"
	''' <summary>
	''' Resolves the item to export from an id or a where clause, and its type from a type name or a
	''' typeId. ExportNextItem then collects the item and everything it references into &lt;AML&gt;.
	''' With save_to_files, each top-level Item of that AML is also written as its own XML file
	''' under the server's Logs folder.
	''' </summary>
	Public Sub ExportItemType(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)

		Dim run_in_debug_mode As Boolean

		Dim exportItem As XmlElement = inDom.SelectSingleNode("/*[local-name(.)='Envelope']/*[local-name(.)='Body']/*/Item | /Item")

		If IsNothing(exportItem) Then
			SetErrorMessage(outDom, 1, CCO.ErrorLookup.Lookup("ExportItemType_InternalErrorMalformedXML"), "Neither /Envelope/Body/ExportItemType/Item nor /Item was found" & inDom.DocumentElement.OuterXml)
			Exit Sub
		End If

		Dim expandItemTypeID As String = exportItem.GetAttribute("id")
		Dim expandItemWhere As String = ""
		' An explicit id wins; the where clause is used only when id is empty, and neither given
		' stops with error 2.
		If expandItemTypeID <> "" Then
			expandItemWhere = "id='" + expandItemTypeID + "'"
		Else
			expandItemWhere = exportItem.GetAttribute("where")
		End If
		If (expandItemWhere = "") Then
			SetErrorMessage(outDom, 2, CCO.ErrorLookup.Lookup("ExportItemType_NoIdentifierNoWhereClause"), "Neither id nor where attribute of Item is specified")
			Exit Sub
		End If

		Dim item_TypeName As String
		Dim item_TypeElm As XmlElement

		item_TypeName = exportItem.GetAttribute("type")
		Dim typeID As String

		If item_TypeName <> "" Then
			item_TypeElm = GetItemTypeFromCache(item_TypeName, "name")
			If item_TypeElm Is Nothing Then
				SetErrorMessage(outDom, 3, CCO.ErrorLookup.Lookup("ExportItemType_SpecificItemTypeNotFound", item_TypeName), "GetItemTypeFromCache for " & item_TypeName & " returned Nothing")
				Exit Sub
			End If
			typeID = item_TypeElm.GetAttribute("id")
		Else
			typeID = exportItem.GetAttribute("typeId")
			item_TypeElm = GetItemTypeFromCache(typeID, "id")
			If item_TypeElm Is Nothing Then
				SetErrorMessage(outDom, 4, CCO.ErrorLookup.Lookup("ExportItemType_ItemTypeWithIDNotFound", typeID), "GetAttribute of id returned an empty string")
				Exit Sub
			End If
			item_TypeName = item_TypeElm.GetAttribute("name")
		End If

		' For a where clause, only ids are fetched, and the first Item returned becomes the item
		' to export.
		If expandItemTypeID = "" Then
			Dim whereDom As XmlDocument = CreateXMLDocument()
			whereDom.LoadXml("<Item select='id' />")
			whereDom.DocumentElement.SetAttribute("type", item_TypeName)
			whereDom.DocumentElement.SetAttribute("where", expandItemWhere)
			GetItem(whereDom, outDom)
			If HasFault(outDom, False) Then
				Exit Sub
			End If
			expandItemTypeID = CType(outDom.SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
		End If

		Call outDom.LoadXml("<AML/>")
		' Put all export items into AML
		Dim fileItem As XmlDocument = CreateXMLDocument()
		' save_to_files accepts "1" or "yes".
		run_in_debug_mode = exportItem.GetAttribute("save_to_files") = "1" Or exportItem.GetAttribute("save_to_files") = "yes"

		' Comma-joined list of every id already fetched, e.g. "A1,B2,"; shared through the
		' recursion so items are not exported twice.
		Dim IDsProcessed As String = ""
		' Expand recursive this item and store all items into AML 
		ExportNextItem(item_TypeName, expandItemTypeID, IDsProcessed, outDom)

		If HasFault(outDom, False) Then
			Exit Sub
		End If
		' Save item in separate file
		If run_in_debug_mode Then

			Dim id_item_filename As XmlElement = Nothing
			' Finds the requested item among the exported ones to name the folder after it.
			For Each candidate As XmlElement In outDom.SelectNodes("//AML/Item")
				If candidate.GetAttribute("id") = expandItemTypeID Then
					id_item_filename = candidate
					Exit For
				End If
			Next
			Dim idName As String = GetItemProperty(id_item_filename, "name")

			If idName <> "" Then
				' The folder is "Type_Name_id" or, without a name, "Type_id", e.g.
				' "ItemType_Part_A1".
				idName = item_TypeName & "_" & idName & "_" & expandItemTypeID
			Else
				idName = item_TypeName & "_" & expandItemTypeID
			End If

			Dim path As String = System.IO.Path.Combine(CCO.Server.MapPath("Logs"), idName)
			If Not System.IO.Directory.Exists(path) Then
				System.IO.Directory.CreateDirectory(path)
			End If

			Dim sonElements As XmlNodeList = outDom.SelectNodes("//AML/Item")
			Dim sonElement As XmlElement
			Dim fileName As String
			Dim keyedName As String
			For Each sonElement In sonElements

				keyedName = GetItemProperty(sonElement, "keyed_name")
				If (keyedName = "") Then
					keyedName = sonElement.GetAttribute("id")
				Else

					' Any character other than a letter, digit, underscore, hyphen, parenthesis or
					' whitespace becomes "_", e.g. "A/B:1" becomes "A_B_1".
					Dim regObj As Regex = New Regex("[^a-z_\-\(\)0-9\s]", RegexOptions.IgnoreCase)
					keyedName = regObj.Replace(keyedName, "_")

					keyedName = keyedName & "_" & sonElement.GetAttribute("id")

				End If

				' The file name is type, cleaned keyed name or id, and ".xml", e.g.
				' "ItemType_Part_A1.xml".
				fileName = sonElement.GetAttribute("type") & "_" & keyedName & ".xml"

				fileItem.LoadXml(sonElement.OuterXml)

				If (fileName <> "") Then
					fileItem.Save(System.IO.Path.Combine(path, fileName))
				End If
			Next sonElement
		End If
	End Sub

	''' <summary>
	''' Fetches one item with a depth chosen by its type and exports the Methods used by its Field
	''' Events. It records every fetched id in IDs and hands the item to ProcessNextItem and
	''' ProcessNextRelationships, which export what it references. Finally the item is inserted as
	''' the first child of &lt;AML&gt;. Since dependencies are inserted before it, each item ends up
	''' ahead of the items it pulled in.
	''' </summary>
	Public Sub ExportNextItem(ByVal item_TypeName As String, ByVal itemID As String, ByRef IDs As String, ByRef amlDom As XmlDocument)

		Dim relID As String
		Dim searchDom As XmlDocument
		Dim fetchDom As XmlDocument
		Dim node As XmlElement
		Dim methodNode As XmlElement
		Dim node_list As XmlNodeList
		Dim item_node As XmlElement
		Dim Levels As Byte
		Dim amlItem As XmlElement = amlDom.SelectSingleNode("//AML")

		searchDom = New XmlDocument
		fetchDom = New XmlDocument

		'Document item with default values will not be updated
		LoadItemRequest(searchDom, item_TypeName, itemID)
		searchDom.DocumentElement.SetAttribute("export", "add")
		' Types with deeper structure are fetched with more levels, e.g. Workflow Map and Form
		' with 5; Identity is also fetched expanded.
		Select Case item_TypeName
			Case "ItemType"
				Levels = 2
			Case "Permission"
				Levels = 2
			Case "Workflow Map"
				Levels = 5
			Case "Life Cycle Map"
				Levels = 2
			Case "Identity"
				Levels = 1
				Dim expNode As XmlElement = CType(searchDom.SelectSingleNode("//Item"), XmlElement)
				expNode.SetAttribute("expand", "1")
			Case "Form"
				Levels = 5
			Case Else
				Levels = 1
		End Select

		CCO.GetItem.GetItemEx(searchDom.DocumentElement, False, -1, Levels, True, True, fetchDom)
		' A fetch fault replaces the whole AML document with the fault.
		If (HasFault(fetchDom, False)) Then
			amlDom.LoadXml(fetchDom.DocumentElement.OuterXml)
			Exit Sub
		End If
		' Field Events are found on Fields nested under the item's relationships.
		node_list = fetchDom.SelectNodes("//Relationships/Item[@type='Field']/Relationships/Item[@type='Field Event']")

		Dim ExportDom As XmlDocument = New XmlDocument
		'Place methods associated with export items

		If Not IsNothing(node_list) Then

			For Each node In node_list

				relID = node.SelectSingleNode("related_id").InnerText
				ExportDom.LoadXml("<AML />")

				' Each Method is exported into its own scratch AML, and only the Method item is
				' copied into the main AML; anything else it pulls in stays in ExportDom.
				ExportNextItem("Method", relID, IDs, ExportDom)
				methodNode = CType(ExportDom.SelectSingleNode("//Item[@type='Method']"), XmlElement)

				If (Not IsNothing(methodNode)) Then
					amlItem.InsertBefore(amlItem.OwnerDocument.ImportNode(methodNode, True), amlItem.FirstChild)
				End If

			Next node
		End If
		item_node = CType(fetchDom.SelectSingleNode("//Item"), XmlElement)
		' The exported root is marked merge, so importing it updates an existing item or adds a
		' new one.
		item_node.SetAttribute("action", "merge")

		Dim nodes As XmlNodeList

		nodes = fetchDom.SelectNodes("//Item")

		For Each node In nodes
			' Every Item in the fetched tree, nested ones included, is recorded, so it is not
			' exported again as a separate item.
			IDs = IDs & node.GetAttribute("id") + ","
		Next

		' Alias identities and the World identity stop here, after their ids are recorded, so they
		' are never added to the AML.
		If item_TypeName = "Identity" Then
			If GetItemProperty(item_node, "is_alias") = "1" Then
				Exit Sub
			ElseIf GetItemProperty(item_node, "name") = "World" Then
				Exit Sub
			End If
		End If

		ProcessNextItem(item_TypeName, itemID, IDs, item_node, amlDom)
		If HasFault(amlDom, False) Then
			Exit Sub
		End If
		ProcessNextRelationships(item_TypeName, itemID, IDs, item_node, amlDom)
		If HasFault(amlDom, False) Then
			Exit Sub
		End If
		amlItem.InsertBefore(amlItem.OwnerDocument.ImportNode(item_node, True), amlItem.FirstChild)

	End Sub

	''' <summary>
	''' For each property of the type that references an item, sequence or list and is present on
	''' the node, it exports the target if its id is not yet in IDs. Item-reference properties also
	''' get their id text replaced by an embedded stub Item. The stub carries only the target's
	''' required and keyed properties, or just action='create' when there are none.
	''' </summary>
	Public Sub ProcessNextItem(ByVal item_TypeName As String, ByVal itemID As String, ByRef IDs As String, ByRef nextItem As XmlElement, ByRef amlDom As XmlDocument)

		Dim itemLookup As XmlElement
		Dim itemType As XmlElement = Me.GetItemTypeFromCache(item_TypeName, "name")
		Dim itemTypeID As String = itemType.GetAttribute("id")
		Dim itemTypeProps As IList = GetPropertiesFromCache(itemTypeID)
		Dim data_type As String
		Dim propName As String
		Dim item_type As String
		Dim AMLitemType As String
		Dim dataSource As String
		Dim searchDom As XmlDocument = New XmlDocument
		Dim item_properties As XmlElement
		Dim item_propertiesList As IList
		Dim item_Property As XmlElement
		Dim amlItem As XmlElement = amlDom.SelectSingleNode("//AML")
		Dim relDom As XmlDocument = New XmlDocument
		Dim RelDefaultType As String = ""

		For Each node As System.Xml.XmlElement In itemTypeProps
			data_type = node.GetAttribute("data_type")
			propName = node.GetAttribute("name")

			' Only reference-like data types are handled, and only when the node actually has the
			' property element.
			If (data_type = "item" Or data_type = "sequence" Or data_type = "list" Or data_type = "filter list" Or data_type = "color list") And (Not IsNothing(nextItem.SelectSingleNode(propName))) Then

				dataSource = GetItemProperty(nextItem, propName)

				' Sequence and list properties export the definition named in their data_source,
				' not the value on the node.
				Select Case data_type
					Case "sequence"
						AMLitemType = "Sequence"
						dataSource = node.GetAttribute("data_source")
					Case "list", "filter list", "color list"
						AMLitemType = "List"
						dataSource = node.GetAttribute("data_source")
					Case "item"
						item_type = node.GetAttribute("data_source")
						If item_type <> "" Then
							item_properties = GetItemTypeFromCache(item_type, "id")
							AMLitemType = item_properties.GetAttribute("name")
						Else
							dataSource = ""
						End If
				End Select

				' config_id, permission_id and history_id are never followed. data_source is
				' followed only on a Property whose data_type is a list kind or sequence, so those
				' definitions come along with the Property.
				If dataSource <> "" And propName <> "config_id" And propName <> "permission_id" And propName <> "history_id" And (propName <> "data_source" Or (item_TypeName = "Property" AndAlso Regex.IsMatch(GetItemProperty(nextItem, "data_type"), "^(list|filter list|color list|sequence)$"))) Then

					If item_TypeName = "Property" AndAlso propName = "data_source" Then

						Select Case GetItemProperty(nextItem, "data_type")
							Case "list", "filter list", "color list"
								AMLitemType = "List"
							Case "sequence"
								AMLitemType = "Sequence"
						End Select
					End If

					' InStr is a substring test on the comma-joined id list; a hit skips the
					' export.
					If (InStr(IDs, dataSource) <= 0) Then
						ExportNextItem(AMLitemType, dataSource, IDs, amlDom)
					End If

					If data_type = "item" Then
						itemLookup = Me.GetItemTypeFromCache(AMLitemType, "name")
						item_propertiesList = GetPropertiesFromCache(itemLookup.GetAttribute("id"))
						RelDefaultType = ""

						For Each item_Property In item_propertiesList
							If item_Property.GetAttribute("is_required") = "1" Or item_Property.GetAttribute("is_keyed") = "1" Then
								If RelDefaultType <> "" Then
									RelDefaultType = RelDefaultType + ","
								End If
								RelDefaultType = RelDefaultType + item_Property.GetAttribute("name")
							End If
						Next item_Property

						If RelDefaultType = "" Then
							' With no required or keyed properties, the stub is just type, id and
							' action='create'.
							relDom.LoadXml("<Item type='" & AMLitemType & "' id='" & dataSource & "' action='create' />")
						Else
							Dim default_count As Integer = -1
							Dim default_levels As Integer = 0
							' The stub is fetched at levels 0 with only the required and keyed
							' properties and export='create'.
							searchDom.LoadXml("<Item type='" & AMLitemType & "' id='" & dataSource & "' select='" & RelDefaultType & "' export='create' />")
							CCO.GetItem.GetItemEx(searchDom.DocumentElement, False, default_count, default_levels, True, True, relDom)
							If HasFault(relDom, False) Then
								Exit Sub
							End If
						End If

						' The id text is cleared and the stub is inserted as the property
						' element's first child.
						SetItemProperty(nextItem, propName, "")
						nextItem.SelectSingleNode(propName).InsertBefore(nextItem.OwnerDocument.ImportNode(relDom.SelectSingleNode("//Item"), True), nextItem.SelectSingleNode(propName).FirstChild)

					End If

				End If
			End If
		Next node
	End Sub
	''' <summary>
	''' For Identities, Member relationships to alias identities are removed unless the alias is one
	''' of the listed administrator names. Every remaining relationship is marked create and passed
	''' to ProcessNextItem under its own relationship type, so its references are exported and
	''' embedded as stubs.
	''' </summary>
	Public Sub ProcessNextRelationships(ByVal item_TypeName As String, ByVal itemID As String, ByRef IDs As String, ByRef nextItem As XmlElement, ByRef amlDom As XmlDocument)
		Dim relItem As XmlElement
		Dim node_list As XmlNodeList
		Dim node As XmlElement
		Dim AliasName As String
		Dim amlItem As XmlElement = amlDom.SelectSingleNode("//AML")

		If item_TypeName = "Identity" Then
			node_list = nextItem.SelectNodes("Relationships/Item[@type='Member' and related_id/Item/is_alias='1']")

			For Each node In node_list
				relItem = CType(node.SelectSingleNode("related_id/Item"), XmlElement)
				AliasName = GetItemProperty(relItem, "name")
				If Not (AliasName = "Innovator Admin" Or AliasName = "Vault Admin" Or AliasName = "Super User" Or AliasName = "Admin,Innovator" Or AliasName = "Admin,Vault" Or AliasName = "User,Super") Then
					' Removing works while looping because SelectNodes returned the Member list
					' before any removal.
					nextItem.SelectSingleNode("Relationships").RemoveChild(node)
				End If
			Next
		End If

		node_list = nextItem.SelectNodes("Relationships/Item")
		For Each node In node_list
			' Relationships are marked create, while the root itself is marked merge in
			' ExportNextItem.
			node.SetAttribute("action", "create")
			ProcessNextItem(node.GetAttribute("type"), node.GetAttribute("id"), IDs, node, amlDom)
		Next node


	End Sub

#End Region
End Class
