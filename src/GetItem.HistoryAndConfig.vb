' Implements two GetItem request handlers that write their result or a numbered error into outDom.
' GetHistoryItems finds the item type through the item-type cache and reads the item's history_id
' from its instance table. It then runs a nested History get through GetItem itself. GetItemConfig
' passes each Item of a nested query to processQueryItem, which builds one SQL statement and an
' Info document describing props and types. The FOR XML result is then regrouped by its T1..Tn
' element paths, date values are reformatted, and the result goes through an XSLT that
' GetXSLTemplate caches in the web cache.
Option Explicit On

#Region "Imports"
Imports Aras.Server.Core.Constants
Imports Aras.Server.Security
Imports Cache = System.Web.Caching.Cache
Imports CacheDependency = System.Web.Caching.CacheDependency
Imports CacheItemPriority = System.Web.Caching.CacheItemPriority
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
#End Region

Partial Public Class GetItem
	Inherits CCProxy

#Region "GetHistoryItems"
	''' <summary>
	''' Validation runs in a fixed order and stops at the first failure with codes 1 to 5: no Item,
	''' no id, no type, unknown type, no instance row. Code 6 covers a fault in the nested History
	''' get.
	''' </summary>
	Public Sub GetHistoryItems(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
		Dim itemNode As XmlElement = inDom.SelectSingleNode("//Item")
		If itemNode Is Nothing Then
			Dim msg1 As String = CCO.ErrorLookup.Lookup("GetHistoryItems_itemNotInDom")
			SetErrorMessage(outDom, 1, msg1, "SelectSingleNode of Item returned Nothing")
			Return
		End If

		Dim id As String = itemNode.GetAttribute("id")
		If id.Length = 0 Then
			Dim msg2 As String = CCO.ErrorLookup.Lookup("GetHistoryItems_IDNotSpecified")
			SetErrorMessage(outDom, 2, msg2, "GetAttribute of id returned an empty string")
			Return
		End If

		Dim itemTypeId As String
		Dim itemTypeNode As XmlElement
		Dim itemType As String = itemNode.GetAttribute("type")
		' The "type" attribute takes precedence, so typeId is read only when type is empty.
		' itemType keeps whichever string was used, which is what error 4 reports.
		If itemType.Length > 0 Then
			itemTypeNode = GetItemTypeFromCache(itemType, "name")
		Else
			itemType = itemNode.GetAttribute("typeId")
			If itemType.Length > 0 Then
				itemTypeNode = GetItemTypeFromCache(itemType, "id")
			Else
				Dim msg3 As String = CCO.ErrorLookup.Lookup("GetHistoryItems_TypeNotSpecified")
				SetErrorMessage(outDom, 3, msg3, "GetAttribute of typeId returned an empty string")
				Return
			End If
		End If

		If itemTypeNode Is Nothing Then
			Dim msg4 As String = CCO.ErrorLookup.Lookup("GetHistoryItems_SpecificItemTypeNotFound", itemType)
			SetErrorMessage(outDom, 4, msg4, "ItemType " & itemType & " not found")
			Return
		End If

		itemTypeId = itemTypeNode.GetAttribute("id")
		' The table comes from the item type's instance_data attribute, not from the type name the
		' caller sent.
		Dim tn As String = InnDatabase.GetTableName(itemTypeNode.GetAttribute("instance_data"))
		Dim db As InnovatorDatabase = InnDatabase
		Dim sql As New StringBuilder
		Dim rsData As InnovatorDataSet
		Dim history_id As String
		sql.Append(" SELECT history_id FROM")
		sql.Append(tn)
		sql.Append(" WHERE id='")
		' Single quotes in the id are doubled so it stays inside the SQL literal; for example a'b
		' becomes 'a''b'.
		sql.Append(Replace(id, "'", "''"))
		sql.Append("'")
		rsData = db.ExecuteSelect(sql.ToString)
		If rsData.Eof Then
			Dim msg5 As String = CCO.ErrorLookup.Lookup("GetHistoryItems_InternalError")
			SetErrorMessage(outDom, 5, msg5, "No instance found")
			Return
		End If
		' A NULL history_id is treated like an empty one. The caller then gets an empty result
		' from MakeBorders and no History query is run.
		history_id = ""
		If rsData.IsNull(0) = False Then
			history_id = rsData(0).ToString
		End If
		rsData.Close()
		rsData = Nothing
		If history_id.Length = 0 Then
			MakeBorders(outDom)
			db = Nothing
			Return
		End If
		' The nested query selects History items whose source_id equals the history_id, and
		' GetItem writes its result straight into outDom.
		Dim queryDom As XmlDocument = Me.CreateXMLDocument()
		queryDom.LoadXml("<Item type='History' action='get'/>")
		SetItemProperty(queryDom.DocumentElement, "source_id", history_id)
		GetItem(queryDom, outDom)
		' A fault from the nested get is rewritten as error 6, keeping the original fault details
		' inside the looked-up message.
		If HasFault(outDom, True) Then
			Dim msgA1 As String = CCO.ErrorLookup.Lookup("GetHistoryItems_FailedToGetHistory", GetFaultDetails(outDom))
			Me.SetErrorMessage(outDom, 6, msgA1, GetFaultString(outDom))
			Return
		End If

		db = Nothing
	End Sub

	''' <summary>
	''' The cache key is the physical path from MapPath. On a miss, the template is compiled and
	''' stored with a CacheDependency on the file, so editing the .xslt evicts it and the next call
	''' reloads it. TimeSpan.Zero means no sliding expiration.
	''' </summary>
	Private Function GetXSLTemplate(ByVal templatePath As String) As XslTransform
		Dim templateFullPath As String = CCO.Server.MapPath(templatePath)
		Dim webCache As System.Web.Caching.Cache = CCO.Context.Cache
		Dim template As XslTransform = CType(webCache(templateFullPath), XslTransform)
		If Not IsNothing(template) Then Return template
		template = New XslTransform
		template.Load(templateFullPath)
		webCache.Insert( _
			templateFullPath, template, _
			New CacheDependency(templateFullPath), _
			DateTime.Now.AddSeconds(86400000), _
			TimeSpan.Zero, _
			CacheItemPriority.High, CType(Nothing, System.Web.Caching.CacheItemRemovedCallback) _
		)
		Return template
	End Function

	''' <summary>
	''' Request attributes: checkPerms="1" is passed through to processQueryItem. showsql="1"
	''' returns only the SQL inside a CDATA sql element. returnResults="0" runs everything but
	''' returns only borders. The Item element is read without a Nothing check, so inDom must
	''' contain one.
	''' </summary>
	Public Sub GetItemConfig(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim itemNode As XmlElement = inDom.SelectSingleNode("//Item")

		Dim sql As String = "SELECT "
		Dim sqlFrom As New System.Text.StringBuilder
		sqlFrom.Append(" FROM ")
		Dim sqlWhere As New System.Text.StringBuilder
		' These builders and counters are handed to processQueryItem on every pass, so one call
		' per Item adds up to a single statement.
		Dim fkCount As Integer = 1
		Dim fkTables As New Hashtable
		Dim idx As Integer = 1

		Dim db As InnovatorDatabase = InnDatabase

		Dim checkPerms As Boolean = itemNode.GetAttribute("checkPerms") = "1"

		Dim propsNode As XmlNode
		Dim typesNode As XmlNode
		Dim infoDom As XmlDocument = CreateXMLDocument
		infoDom.LoadXml("<Info><Props/><ITs/></Info>")
		propsNode = infoDom.SelectSingleNode("/Info/Props")
		typesNode = infoDom.SelectSingleNode("/Info/ITs")

		Dim queryDom As XmlDocument = CreateXMLDocument
		' A copy of the Item subtree is used, so the marker attributes set below never reach
		' inDom.
		queryDom.LoadXml(itemNode.OuterXml)

		Dim itemsNode As XmlNodeList = queryDom.SelectNodes("//Item")
		Dim i As Integer

		Dim synName As String = ""

		Dim orderBy As String = " ORDER BY "


		' "//Item" yields document order, so outer Items are processed before their nested ones.
		' synName therefore holds the synonym returned for the Item processed just before. A
		' nested Item under a property element (not Relationships) gets the property name, that
		' property's ___aras_syn___ number and that previous synonym.
		For i = 0 To itemsNode.Count - 1
			Dim isChildNode As Boolean = False
			Dim currentItemNode As XmlElement = CType(itemsNode(i), XmlElement)
			If currentItemNode.ParentNode.NodeType <> XmlNodeType.Document Then
				Dim parentNode As XmlElement = CType(currentItemNode.ParentNode, XmlElement)
				If parentNode.LocalName <> "Relationships" Then
					currentItemNode.SetAttribute("___aras_parent_prop_name___", parentNode.LocalName)
					currentItemNode.SetAttribute("___aras_parent_prop_num___", parentNode.GetAttribute("___aras_syn___"))
					currentItemNode.SetAttribute("___aras_parent_syn_name___", synName)
					isChildNode = True
				End If
			End If

			synName = processQueryItem(sql, sqlFrom, sqlWhere, orderBy, currentItemNode, fkTables, fkCount, idx, checkPerms, False, infoDom)
			If isChildNode Then
				' The Props entry whose element name equals the parent's ___aras_syn___ value gets
				' nts set to this Item's synonym. The nts pass below uses it to move these rows
				' under their owning type.
				Dim childNode As XmlElement = CType(propsNode.SelectSingleNode("./*[local-name(.)='" & currentItemNode.GetAttribute("___aras_parent_prop_num___") & "']"), XmlElement)
				childNode.SetAttribute("nts", synName)
			End If
		Next

		sql += sqlFrom.ToString
		If sqlWhere.ToString.Length > 0 Then sql += " WHERE " & sqlWhere.ToString
		' SQL Server's FOR XML AUTO, ELEMENTS returns nested XML. The XPath expressions below
		' expect elements named T1, T2, ... nested in synonym order.
		sql += orderBy + " FOR XML AUTO, ELEMENTS"

		If (itemNode.GetAttribute("showsql") = "1") Then
			Dim sqlStringOnly As String = "<sql><![CDATA[" & sql & "]]></sql>"
			outDom.LoadXml(sqlStringOnly)
		Else

			Dim rsData As InnovatorDataSet = db.ExecuteSelect(sql)
			Dim resultDom As XmlDocument = CreateXMLDocument
			Dim resultSb As StringBuilder = New StringBuilder
			resultSb.Append("<root>")
			resultSb.Append(infoDom.OuterXml)
			resultSb.Append("<AML>")
			' The XML can come back split across several rows, so column 0 of every row is
			' concatenated. It is wrapped together with the Info document so one XmlDocument holds
			' metadata and data.
			While Not rsData.Eof
				resultSb.Append(rsData(0))
				rsData.MoveNext()
			End While
			resultSb.Append("</AML></root>")
			Dim strReader As StringReader = New StringReader(resultSb.ToString)
			resultDom.Load(strReader)

			Dim resultNode As XmlNode = resultDom.SelectSingleNode("/root/AML")

			Dim itemTypeNode As XmlNodeList
			Dim selectedTypeNode As XmlElement

			'Parse synonym for creating types-path
			itemTypeNode = resultDom.SelectNodes("/root/Info/ITs/*[string-length(@rf)>0]")
			' rf and syn hold values like "T5", and Substring(1) keeps the number. Example: rf=T2,
			' syn=T5 gives refList "T1/T2", synList "T3/T4" and strSyn "T5". Under each T1/T2
			' node, T5 children are removed from every T3/T4 entry from index 1 on. When refList
			' is empty, "../AML" selects resultNode itself.
			For Each selectedTypeNode In itemTypeNode
				Dim iSynRef As Integer = CInt(selectedTypeNode.GetAttribute("rf").Substring(1))
				Dim iSyn As Integer = CInt(selectedTypeNode.GetAttribute("syn").Substring(1))
				If iSyn - iSynRef > 1 Then
					Dim refList As String = ""
					Dim synList As String = ""

					Dim strSyn As String = "T" & iSyn.ToString
					For i = 1 To iSynRef
						refList = refList & "/T" & i.ToString
					Next
					If refList.Length > 0 Then
						refList = refList.Substring(1)
					End If

					For i = iSynRef + 1 To iSyn - 1
						synList = synList & "/T" & i.ToString
					Next
					If synList.Length > 0 Then
						synList = synList.Substring(1)
					End If

					'Supplement XML entries
					Dim itemTypeNodes As XmlNodeList
					Dim entryNodes As XmlNodeList
					Dim parentNodes As XmlNodeList
					Dim parentTypeNode As XmlNode

					If refList.Length > 0 Then
						itemTypeNodes = resultNode.SelectNodes(refList)
					Else
						itemTypeNodes = resultNode.SelectNodes("../AML")
					End If
					For i = 0 To itemTypeNodes.Count - 1
						entryNodes = itemTypeNodes(i).SelectNodes(synList)
						For k As Integer = 1 To entryNodes.Count - 1
							parentNodes = entryNodes(k).SelectNodes(strSyn)
							For l As Integer = parentNodes.Count - 1 To 0 Step -1
								parentTypeNode = parentNodes(l).ParentNode
								parentTypeNode.RemoveChild(parentNodes(l))
							Next
						Next
					Next
				End If
			Next

			'Parse types for building XML tree
			itemTypeNode = resultDom.SelectNodes("/root/Info/ITs/*")
			' Types are walked from the last to the first. kno="1" marks every node on path
			' T1/../T<syn> with k="1". With rf set and a gap over one, for example rf=T1 and
			' syn=T3, each T3 under T1/T2 is moved by AppendChild to be a direct child of its T1
			' and marked r="1". Otherwise the nodes at depth rf+1 are marked r="1".
			For iSel As Integer = itemTypeNode.Count - 1 To 0 Step -1
				Dim selectedType As XmlElement = CType(itemTypeNode(iSel), XmlElement)
				Dim atrRef As String = selectedType.GetAttribute("rf")
				Dim atrKno As String = selectedType.GetAttribute("kno")
				Dim iSyn As Integer = CInt(selectedType.GetAttribute("syn").Substring(1))

				If atrKno = "1" Then
					'Known at top level
					Dim strX1 As String = ""

					For i = 1 To iSyn
						strX1 = strX1 + "/T" + i.ToString
					Next
					If strX1.Length > 0 Then
						strX1 = strX1.Substring(1)
					End If

					Dim itemNodes As XmlNodeList
					itemNodes = resultNode.SelectNodes(strX1)
					Dim item As XmlElement
					For Each item In itemNodes
						item.SetAttribute("k", "1")
					Next
				ElseIf atrRef.Length > 0 Then
					'Known a level deeper (e.i. reference)
					Dim iRef As Integer = CInt(atrRef.Substring(1))

					If iSyn - iRef > 1 Then
						Dim refList As String = ""
						Dim synList As String = ""

						For i = 1 To iRef
							refList = refList & "/T" & i.ToString
						Next
						If refList.Length > 0 Then
							refList = refList.Substring(1)
						End If

						For i = iRef + 1 To iSyn
							synList = synList & "/T" & i.ToString
						Next
						If synList.Length > 0 Then
							synList = synList.Substring(1)
						End If

						'Supplement XML entries
						Dim itemNodes As XmlNodeList
						Dim entryNodes As XmlNodeList
						Dim entryNode As XmlElement
						Dim parentNode As XmlNode

						itemNodes = resultNode.SelectNodes(refList)
						For i = 0 To itemNodes.Count - 1
							entryNodes = itemNodes.Item(i).SelectNodes(synList)
							For Each entryNode In entryNodes
								parentNode = itemNodes(i).AppendChild(entryNode)
								CType(parentNode, XmlElement).SetAttribute("r", "1")
							Next
						Next
					Else
						Dim strX1 As String = ""

						For i = 1 To iRef + 1
							strX1 = strX1 + "/T" + i.ToString
						Next
						If strX1.Length > 0 Then
							strX1 = strX1.Substring(1)
						End If

						Dim itemNodes As XmlNodeList
						itemNodes = resultNode.SelectNodes(strX1)
						Dim item As XmlElement
						For Each item In itemNodes
							item.SetAttribute("r", "1")
						Next
					End If
				End If
			Next

			'Explicitly load all props with "nts"
			itemsNode = resultDom.SelectNodes("/root/Info/Props/*/@nts")
			' nts numbers are sorted and handled from the highest down. For a prop with type=T2
			' and nts=T4, strRef is "T3/T4", and every T4 under a T2/T3 path is moved up to be a
			' direct child of that T2. A gap of one needs no move.
			If itemsNode.Count > 0 Then
				Dim ord(itemsNode.Count - 1) As Integer
				For i = 0 To itemsNode.Count - 1
					ord(i) = CInt(itemsNode(i).InnerText.Substring(1))
				Next
				Array.Sort(ord)
				For i = ord.Length - 1 To 0 Step -1
					Dim itemProp As XmlElement
					itemProp = CType(resultDom.SelectSingleNode("/root/Info/Props/*[@nts='T" & Convert.ToString(ord(i)) & "']"), XmlElement)
					Dim iNts As Integer = CInt(itemProp.GetAttribute("nts").Substring(1))
					Dim iSyn As Integer = CInt(itemProp.GetAttribute("type").Substring(1))

					If iNts - iSyn > 1 Then
						'Supplement XML entries
						Dim strRef As String = ""
						For n As Integer = iSyn + 1 To iNts
							strRef = strRef + "/T" + n.ToString
						Next
						If strRef.Length > 0 Then
							strRef = strRef.Substring(1)
						End If

						Dim typeNodes As XmlNodeList
						Dim propNodes As XmlNodeList
						Dim propNode As XmlNode

						typeNodes = resultNode.SelectNodes(".//T" + iSyn.ToString)
						For n As Integer = 0 To typeNodes.Count - 1
							propNodes = typeNodes(n).SelectNodes(strRef)
							For Each propNode In propNodes
								typeNodes(n).AppendChild(propNode)
							Next
						Next
					End If
				Next
			End If

			Dim itemProp2 As XmlElement

			'Process the date attributes
			Dim dateProps As XmlNodeList = resultDom.SelectNodes("/root/Info/Props/*[@pattern]")
			' Every element named after a prop with a pattern, under any element named by its
			' type, is parsed with DateTime.Parse and rewritten by parseFromDate. Text that does
			' not parse raises an exception.
			For Each itemProp2 In dateProps
				Dim pattern As String = itemProp2.GetAttribute("pattern")
				Dim typeName As String = itemProp2.GetAttribute("type")
				Dim nodes As XmlNodeList = resultNode.SelectNodes(".//" + typeName + "/" + itemProp2.LocalName)
				For Each node As XmlElement In nodes
					node.InnerText = ModuleParseToDate.parseFromDate(DateTime.Parse(node.InnerText), pattern)
				Next
			Next

			' The transform runs even when returnResults="0", and in that case its output is
			' discarded.
			Dim xslTemplate As XslTransform = GetXSLTemplate("bin\GetItemConfig.xslt")
			Dim stWriter As StringWriter = New StringWriter
			xslTemplate.Transform(resultDom.CreateNavigator, Nothing, CType(stWriter, TextWriter), Nothing)
			Dim stReader As StringReader = New StringReader(stWriter.GetStringBuilder.ToString)

			If itemNode.GetAttribute("returnResults") = "0" Then
				CCO.XML.MakeBorders(outDom)
			Else
				outDom.Load(stReader)
			End If

		End If
	End Sub
#End Region


End Class
