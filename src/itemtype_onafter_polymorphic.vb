Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' Main reacts to a saved ItemType, but only if the database row has implementation_type
''' 'polymorphic'. For such a row it runs three steps in order: list, then view, then events. Each
''' step after the first runs only if outDom carries no fault.
''' </summary>
Friend Class itemtype_onafter_polymorphic
	Inherits Aras.Server.Core.CCProxy

	''' <summary>
	''' checkprop returns one of these values as an Integer. OK means the property row exists and
	''' its data type is not federated or foreign.
	''' </summary>
	Private Enum CheckPropResult
		OK
		DoesNotExist
		WrongDataType
	End Enum
	Sub New(ByRef callContext As Aras.Server.Core.CallContext)
		MyBase.New(callContext)
	End Sub
	''' <summary>
	''' Anchored and case-insensitive, so it matches only the whole values "federated" and
	''' "foreign", in any case. checkprop reports these types as WrongDataType, because the view
	''' builder cannot select them as table columns.
	''' </summary>
	Private fantomDataTypes As Regex = New Regex("^federated$|^foreign$", RegexOptions.IgnoreCase)
	
	Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim itmNode As XmlElement = CCO.XML.GetRequestItem(inDom)
		Dim itmtypeid As String = itmNode.GetAttribute("id")
		' FIRST CHECK IF IT IS POLYMORPHIC ITEM
		
		Dim strSql As String = " SELECT id " & _
		                       " FROM " & InnDatabase.GetTableName("ItemType") & _
							   " WHERE id='" & DB.EscapeString(itmtypeid) & "' AND implementation_type='polymorphic'"
		' The query is run against the ItemType table directly. Eof then means the id is not a
		' polymorphic ItemType, and ordinary ItemTypes leave Main untouched at the next lines.
		Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelect(strSql)
		Dim result As Boolean = Not rs.Eof
		rs.Close()
		If Not result Then Exit Sub
		
		'' now create list for polymorphic itemtype
		Create_PolyItem_List(inDom, outDom)
		If CCO.XML.HasFault(outDom) Then Exit Sub

		'' create view 
		Create_PolyItem_View(inDom, outDom)
		If CCO.XML.HasFault(outDom) Then Exit Sub
		
		'' create events
		Create_PolyItem_Events(inDom, outDom)
	End Sub

	''' <summary>
	''' Keeps a List named after the ItemType in step with its Morphae. Each morphae becomes one
	''' Value whose value is the morphae id and whose label is its label, or its name when the label
	''' is empty. Values are edited in place, added or deleted, and all changes go out in a single
	''' ApplyItem.
	''' </summary>
	Private Sub Create_PolyItem_List(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim itmtypeNode, listNode, newNode, morphaeNode As XmlElement
		Dim itmNode As XmlElement = CCO.XML.GetRequestItem(inDom)
		Dim itmtypeId As String = itmNode.GetAttribute("id")
		Dim listDom, itmtypeDom As XmlDocument
		
		Dim srcDom As XmlDocument = CCO.XML.CreateXMLDocument()
		'' load source itemtype
		itmtypeDom = CCO.XML.CreateXMLDocument()
		' levels='1' brings back the Relationships, both Property and Morphae, which this method
		' and the view builder read.
		srcDom.LoadXml("<Item type='ItemType' action='get' levels='1'><id>" + itmtypeId + "</id></Item>")
		CCO.ApplyItem.ApplyItem(srcDom, itmtypeDom)
		itmNode = CCO.XML.GetRequestItem(itmtypeDom)

		'' this itemtype currently has a lookup 
		'' of a list name that mirrors the item name
		Dim curlist As XmlElement = CCO.Cache.GetItemTypeFromCache(itmtypeId, "id")
		' The list is keyed by the ItemType's current cached name.
		Dim curlistname As String = curlist.GetAttribute("name")
		
		' BEGIN MOD to check if name was changed. If name was changed
		'   then fix existing list, and do NOT create a new list
		' 	as the same polymorphic list same will have the new name
		Dim oldnamenode As XmlElement
		Dim oldnamenodes As XmlNodeList
		' Rename detection. The data_source keyed_name of the 'itemtype' property names the list
		' it points to. If that differs from the current name, the ItemType was renamed, so the
		' old list is renamed in place and its Values and selections are kept.
		oldnamenodes = itmNode.SelectNodes("Relationships/Item[@type='Property']")
		For Each oldnamenode In oldnamenodes
			Dim propname As String = oldnamenode.SelectSingleNode("name").InnerText
			If propname = "itemtype" Then
				Dim itemtypename As String = oldnamenode.SelectSingleNode("data_source").Attributes("keyed_name").InnerText
				If itemtypename <> curlistname Then
					'rename list

					Dim tmpListDom As XmlDocument = Me.CCO.XML.CreateXMLDocument
					Dim tmpResultDom As XmlDocument = Me.CCO.XML.CreateXMLDocument

					tmpListDom.LoadXml("<Item type='List' levels='1'><name>" & itemtypename & "</name><Relationships/></Item>")

					Me.CCO.GetItem.GetItem(tmpListDom, tmpResultDom)
					Dim existingtmplistnode As XmlElement = Me.CCO.XML.GetResponseItem(tmpResultDom)

					' The fetched list itself becomes the update request, carrying the new name.
					existingtmplistnode.SetAttribute("action", "update")
					existingtmplistnode.SelectSingleNode("name").InnerText = curlistname

					' Any existing lock is released first, then the list is locked, so that the
					' update below is applied under a fresh lock.
					If CCO.XML.GetItemProperty(existingtmplistnode, "locked_by_id") <> "" Then
						Me.CCO.ItemMethods.UnlockItem(tmpResultDom, outDom)
						If Me.CCO.XML.HasFault(outDom) Then Exit Sub
					End If
					Me.CCO.ItemMethods.LockItem(tmpResultDom, outDom)
					If Me.CCO.XML.HasFault(outDom) Then Exit Sub

					Me.CCO.ApplyItem.ApplyItem(tmpResultDom, outDom)
					If Me.CCO.XML.HasFault(outDom) Then Exit Sub

					' The property is repointed to the renamed list, and the whole loaded ItemType
					' is applied as an update.
					Dim datasourcenode As XmlElement = CType(oldnamenode.SelectSingleNode("data_source"), XmlElement)
					datasourcenode.SetAttribute("keyed_name", curlistname)

					'update it to point to the new list name

					itmNode.SetAttribute("action", "update")
					Me.CCO.ApplyItem.ApplyItem(itmtypeDom, outDom)

					If Me.CCO.XML.HasFault(outDom) Then Exit Sub

					'drop view with old name
					Me.drop_view(itemtypename)
				End If
			End If
		Next
		' END MOD if name was changed, then just rename the list and update the itemtype
		'   to point to the new list name, so we can preserve the selections
		' 	on the itemtype
		
		Dim morphaeNodes As XmlNodeList = itmNode.SelectNodes("Relationships/Item[@type='Morphae']/related_id/Item")
		'' chreate or get list 
		listDom = CCO.XML.CreateXMLDocument()
		itmtypeDom = CCO.XML.CreateXMLDocument()
		' The list is looked up by the current name, so after a rename this finds the list just
		' renamed. itmtypeNode here holds that existing List, or Nothing when there is none.
		listDom.LoadXml("<Item type='List' levels='1'><name>" + curlistname + "</name><Relationships/></Item>")
		CCO.GetItem.GetItem(listDom, itmtypeDom)
		listNode = CCO.XML.GetRequestItem(listDom)
		itmtypeNode = CCO.XML.GetResponseItem(itmtypeDom)
		
		If IsNothing(itmtypeNode) Then
			listNode.SetAttribute("action", "create")
		Else
			'' list item exists; check if it is not locked 
			listNode.SetAttribute("id", itmtypeNode.GetAttribute("id"))
			' An edit must carry the existing list id. A locked list is unlocked before the apply.
			listNode.SetAttribute("action", "edit")
			If CCO.XML.GetItemProperty(itmtypeNode, "locked_by_id") <> "" Then
				'' list item is locked; try to unlock
				CCO.ItemMethods.UnlockItem(listDom, outDom)
				If CCO.XML.HasFault(outDom) Then Exit Sub
			End If
		End If
		
		' The empty Relationships element of the request template; one Value is appended per
		' morphae.
		Dim relnode As XmlElement = CType(listNode.SelectSingleNode("Relationships"), XmlElement)
		For Each morphaeNode In morphaeNodes
			Dim id As String = morphaeNode.GetAttribute("id")
			
			'begin mod as the itemtype could have been morphed to take a label

			
			Dim curitemtype As XmlElement = CCO.Cache.GetItemTypeFromCache(id, "id")
			
			newNode = listDom.CreateElement("Item")
			relnode.AppendChild(newNode)
			newNode.SetAttribute("type", "Value")
			CCO.XML.SetItemProperty(newNode, "value", id)
			Dim label As String = curitemtype.GetAttribute("label")
			' For example, a morphae with an empty label and the name "Part" gives a Value with
			' label "Part".
			If label = "" Then
				label = curitemtype.GetAttribute("name")
			End If
			CCO.XML.SetItemProperty(newNode, "label", label)
			
			'end mod
			
			Dim morphae_xpath As String = "Relationships/Item[@type='Value'][value='" + id + "']"

			Dim oldmorphae As XmlElement = Nothing
			If Not IsNothing(itmtypeNode) Then
				'find the has been the already been morphed in the
				' already existing list
				oldmorphae = CType(itmtypeNode.SelectSingleNode(morphae_xpath), XmlElement)


			End If
			' A Value already in the list keeps its row through an edit by id; otherwise a new
			' Value is added.
			If IsNothing(oldmorphae) Then
				newNode.SetAttribute("action", "add")
			Else
				newNode.SetAttribute("action", "edit")
				newNode.SetAttribute("id", oldmorphae.GetAttribute("id"))
			End If
		Next
		
		''  remove relations that now should be removed
		Dim node As XmlElement
		' Example: the list holds values A and B, and the morphae are now A and C. A is edited, C
		' is added, and B is deleted. The shallow ImportNode copies only the Value element and its
		' attributes (including id), without its child properties, which is enough for a delete.
		If Not IsNothing(itmtypeNode) Then
			For Each node In itmtypeNode.SelectNodes("Relationships/Item[@type='Value']/value")
				Dim id As String = node.InnerText
				Dim morphae_xpath As String = "Relationships/Item[@type='Value'][value='" + id + "']"
				If IsNothing(listNode.SelectSingleNode(morphae_xpath)) Then
					'the morphae no longer exists, delete it!
					newNode = CType(listDom.ImportNode(node.ParentNode, False), XmlElement)
					newNode.SetAttribute("action", "delete")
					relnode.AppendChild(newNode)
				End If
			Next
		End If
		' A fault here is copied into outDom as error 9999, so Main stops before building the
		' view.
		CCO.ApplyItem.ApplyItem(listDom, itmtypeDom)
		If CCO.XML.HasFault(itmtypeDom) Then
			CCO.XML.SetErrorMessage(outDom, 9999, CCO.XML.GetFaultDetails(itmtypeDom))
			Exit Sub
		End If
	End Sub

	''' <summary>
	''' Wraps the statement in a CDATA sql element with transform='true'. It runs the statement
	''' through ApplySQL, logs both the request and the result, and returns the result document.
	''' </summary>
	Private Function sql1(ByVal Str As String) As XmlDocument
		Dim srcDom As XmlDocument = CCO.XML.CreateXMLDocument()
		Dim outDom As XmlDocument = CCO.XML.CreateXMLDocument()
		srcDom.LoadXml("<sql transform='true'><![CDATA[" + Str + "]]></sql>")
		CCO.Startup.debuglog("sql in", srcDom)
		CCO.ApplyItem.ApplySQL(srcDom, outDom)
		CCO.Startup.debuglog("sql out", outDom)
		Return outDom
	End Function

	''' <summary>
	''' Drops the object only if sysobjects lists a user table ('U') of that name. Quotes are
	''' doubled for the string literal and ] is doubled inside the brackets, so a]b becomes [a]]b].
	''' </summary>
	Private Sub drop_table(ByVal name As String)
		Me.sql1("IF EXISTS (SELECT name FROM sysobjects WHERE name = '" + Replace(name, "'", "''") + "' AND type = 'U') DROP TABLE [" + Replace(name, "]", "]]") + "]")
	End Sub

	''' <summary>
	''' Example: "my]col" becomes "[my]]col]".
	''' </summary>
	Private Function quote_name(ByVal name As String) As String
		Return "[" + Replace(name, "]", "]]") + "]"
	End Function

	''' <summary>
	''' Same pattern as drop_table, for views ('V'). It is Friend so that
	''' itemtype_onafterdelete_polymorphic can call it.
	''' </summary>
	Friend Sub drop_view(ByVal name As String)
		Me.sql1("IF EXISTS (SELECT name FROM sysobjects WHERE name = '" + Replace(name, "'", "''") + "' AND type = 'V') DROP VIEW [" + Replace(name, "]", "]]") + "]")
	End Sub
	
	''' <summary>
	''' Reads the property rows for this source ItemType and name. No id node means DoesNotExist. A
	''' federated or foreign data_type means WrongDataType. A row with no data_type node counts as
	''' OK.
	''' </summary>
	Private Function checkprop(ByVal itmid As String, ByVal propname As String) As Integer
		Dim dom As XmlDocument = Me.sql1("select id,data_type from $[PROPERTY] where source_id = '" & Replace(itmid, "'", "''") & "' and name = '" & Replace(propname, "'", "''") & "'")
		Dim node As XmlNode = dom.SelectSingleNode("//id")
		If IsNothing(node) Then
			'property missing
			Return CheckPropResult.DoesNotExist
		End If
		Dim dataTypeNode As XmlNode = dom.SelectSingleNode("//data_type")
		If Not IsNothing(dataTypeNode) AndAlso fantomDataTypes.IsMatch(dataTypeNode.InnerText) Then
			Return CheckPropResult.WrongDataType
		End If
		Return CheckPropResult.OK
	End Function

	''' <summary>
	''' Builds the view named by instance_data as a UNION ALL with one SELECT per morphae table.
	''' Each branch first selects the morphae id as itemtype, then the polymorphic type's own
	''' properties. Example, for a non-versionable morphae M1 with table T1: SELECT 'M1' as
	''' itemtype,$[T1].[name] as [name],NULL as [effective_date] FROM $[T1].
	''' </summary>
	Private Sub Create_PolyItem_View(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim itmNode As XmlElement
		Dim morphaeNodes As XmlNodeList
		Dim propName As String
		Dim itmtypeId As String = CCO.XML.GetRequestItem(inDom).GetAttribute("id")
		Dim srcDom As XmlDocument = CCO.XML.CreateXMLDocument()
		'' load source itemtype
		Dim itmtypeDom As XmlDocument = CCO.XML.CreateXMLDocument()
		srcDom.LoadXml("<Item type='ItemType' action='get' levels='1' ><id>" + itmtypeId + "</id></Item>")
		CCO.ApplyItem.ApplyItem(srcDom, itmtypeDom)
		itmNode = CCO.XML.GetRequestItem(itmtypeDom)

		''
		Dim it As XmlElement = CCO.Cache.GetItemTypeFromCache(itmtypeId, "id")
		CCO.Startup.debuglog("itemtype", itmNode)
		CCO.Startup.debuglog("itmtype", it)
		Dim viewname As String = it.GetAttribute("instance_data")
		
		
		
		Dim viewSelectSql As String = ""

		morphaeNodes = itmNode.SelectNodes("Relationships/Item[@type='Morphae']/related_id/Item")
		viewSelectSql = ""
		' With no morphae the loop adds nothing, so this gives the view a valid body.
		If morphaeNodes.Count = 0 Then
			viewSelectSql = " SELECT 1 AS GCFM"
		End If

		Dim propNames As ArrayList = New ArrayList()
		
		For Each propNode As XmlElement In itmNode.SelectNodes("Relationships/Item[@type='Property']/name")
			propName = propNode.InnerText
			' itemtype is left out because each branch supplies it as the literal morphae id.
			If propName = "itemtype" Then Continue For
			propNames.Add(propName)
		Next
		
		For Each morphaeNode As XmlElement In morphaeNodes
			Dim itemtypeid As String = morphaeNode.GetAttribute("id")
			Dim item As XmlElement = CCO.Cache.GetItemTypeFromCache(itemtypeid, "id")
			Dim itypeview As String = item.GetAttribute("instance_data")
			Dim versionable As String = item.GetAttribute("is_versionable")
			Dim sql As String = "'" + Replace(itemtypeid, "'", "''") + "' as itemtype"
			Dim theCheckPropResult As Integer
			Dim theErrorString As String
			For Each propName In propNames
				theCheckPropResult = Me.checkprop(itemtypeid, propName)
				' The three date properties skip the check. Any other missing or federated/foreign
				' property stops the whole view with error 999 before any table or view is
				' dropped.
				If Not (propName = "effective_date" Or propName = "release_date" Or propName = "superseded_date") AndAlso theCheckPropResult <> CheckPropResult.OK Then
					If theCheckPropResult = CheckPropResult.DoesNotExist Then
						theErrorString = String.Format("undefined property {0}.{1}", itypeview, propName)
					ElseIf theCheckPropResult = CheckPropResult.WrongDataType Then
						theErrorString = String.Format("{0}.{1} table column does not exist for {1} property", itypeview, propName)
					End If
					CCO.XML.SetErrorMessage(outDom, 999, CCO.ErrorLookup.Lookup("create_polyitem_view_bad_property", viewname, itypeview, propName), theErrorString)
					Exit Sub
				End If
				' A non-versionable morphae gets NULL for the date columns, so every UNION ALL
				' branch keeps the same columns.
				If versionable <> "1" And (propName = "effective_date" Or propName = "release_date" Or propName = "superseded_date") Then
					sql = sql + ",NULL as " + quote_name(propName)
				Else
					sql = sql + ",$[" + itypeview + "]." + quote_name(propName) + " as " + quote_name(propName)
				End If
			Next
			If viewSelectSql <> "" Then viewSelectSql = viewSelectSql + " UNION ALL "
			viewSelectSql = viewSelectSql + "SELECT " + sql + " FROM $[" + itypeview + "]"
		Next
        Dim sqlCreateView As String = "CREATE VIEW " + InnDatabase.GetDBObjectOwnerPrefix() + "$[" + viewname + "] AS " + viewSelectSql

		
		' Any table or view already holding the name is removed first, because CREATE VIEW fails
		' on an existing object.
		drop_table(viewname)
		drop_view(viewname)
		sql1(sqlCreateView)
	End Sub

	''' <summary>
	''' Makes sure that each of the seven events links this ItemType to the method
	''' polymorphic_item_&lt;event&gt;. Those methods refuse the matching action.
	''' </summary>
	Private Sub Create_PolyItem_Events(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim event_name As String
		For Each event_name In New String() {"onBeforeDelete", "onBeforeLock", "onBeforeUnlock", "onBeforeVersion", "onBeforeUpdate", "onBeforeAdd", "onBeforeCopy"}
			Create_PolyItem_Event(inDom, outDom, event_name)
		Next
		If Me.CCO.XML.HasFault(outDom, True) Then Exit Sub ''polymorphic_item_onBeforeUpdate can crete dependency error and we do not need it
	End Sub

	''' <summary>
	''' outDom is reused to hold each lookup response. The method id comes from the first lookup and
	''' feeds the Server Event query.
	''' </summary>
	Private Sub Create_PolyItem_Event(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument, ByVal event_name As String)
		Dim itmNode As XmlElement = CCO.XML.GetRequestItem(inDom)
		Dim itmTypeId As String = itmNode.GetAttribute("id")
		Dim methodDom As XmlDocument = CCO.XML.CreateXMLDocument()
		' get the newly created method id 
		methodDom.LoadXml("<Item type='Method' select='id'><name>polymorphic_item_" + event_name + "</name></Item>")
		CCO.GetItem.GetItem(methodDom, outDom)
		If Me.CCO.XML.HasFault(outDom) Then Exit Sub
		Dim methodId As String = CCO.XML.GetResponseItem(outDom).GetAttribute("id")
		
		methodDom.LoadXml("<Item type='Server Event' select='id'><source_id>" + itmTypeId + "</source_id>" + _
			"<related_id>" + methodId + "</related_id>" + _
			"<server_event>" + event_name + "</server_event></Item>")
		CCO.GetItem.GetItem(methodDom, outDom)
		If CCO.XML.HasFault(outDom, True) Then Exit Sub
		' If the lookup returns no fault, the event record exists and nothing is added. Otherwise
		' methodDom, still holding source_id, related_id and server_event, is passed to AddItem as
		' the new record.
		If Not Me.CCO.XML.HasFault(outDom) Then Exit Sub ''event record already exists
		
		CCO.Startup.debuglog("create_polyitem_events", methodDom)
		''create missing event
		CCO.AddItem.Main(methodDom, outDom)
	End Sub
End Class
