' Runs an AML query template, edits each returned item as an action template directs, saves every
' root item back and logs an HTML summary. Before the query runs, keyed_name is added to every
' select list so the summary can name items. Each /AML/Item node in the action template picks its
' targets through its xpath attribute: the item itself, a sub-path, or a new relationship for
' "add". It copies its child elements' text into those targets. Root items are then applied one at
' a time, stopping at the first fault, and the summary is saved to a log file and returned.
Option Explicit On
Imports System
Imports System.Net
Imports System.Xml
Imports CoreCS

Public Class RunMassChange
	Inherits CCProxy
#Region "Public Methods"
	Public Sub New(ByRef callContext As CallContext)
		MyBase.New(callContext)
	End Sub
	Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)

		Dim addCount As Integer, itemCount As Integer
		Dim actionDom As XmlDocument, itemsToEdit As XmlNodeList, srcItem As XmlElement, actionTemplate As String
		Dim selectQueryNodes As XmlNodeList, selectQueryNode As XmlNode, actionNodes As XmlNodeList, actionNode As XmlElement, xpath As String, actionName As String
		Dim actionNodesAsArray As XmlNodeList, xpathAsArray As String(), xpathRootName As String
		Dim relNode As XmlNode, relItemType As String, relItem As XmlElement, targetItemsXPath As XmlNodeList, replaceAttr As String
		Dim targetProperty As XmlNode, propertyElement As XmlElement, itemsChangedMsg As String, isItem As XmlNode, indentation As String, targetCount As Integer, itemDescription As String, keyedName As XmlNode, instring As String
		Dim ErrDetail As String, newSummary As DateTime, logFilePath As String

		Dim root As XmlElement = CCO.XML.GetRequestItem(inDom)
		Dim qry_template As String = CCO.XML.GetItemProperty(root, "qry_template")
		actionTemplate = CCO.XML.GetItemProperty(root, "action_template")

		' An empty template becomes a bare element so LoadXml does not fail. An empty action
		' template has no /AML/Item nodes, so nothing is edited.
		If (qry_template = "") Then qry_template = "<Empty />"
		If (actionTemplate = "") Then actionTemplate = "<Empty />"

		' http://www.CodeProject.com/Articles/23458/XPath-A-Tutorial-of-Sorts?Msg=4512834 ' More XPath examples

		Dim qryDom As XmlDocument = Me.CreateXMLDocument
		Dim qryResults As XmlDocument = Me.CreateXMLDocument
		itemsChangedMsg = "<b><u>Items changed: </u></b><br />"

		qryDom.LoadXml(qry_template)
		qryResults.LoadXml("<Empty />")

		selectQueryNodes = qryDom.SelectNodes("//Item/@select")

		' add keyed_name property for any specified item_type
		For Each selectQueryNode In selectQueryNodes
			instring = selectQueryNode.InnerText()
			' Tokens are compared exactly after splitting on commas. For example, "name,state"
			' becomes "name,state,keyed_name".
			Dim temp As String() = instring.Split(","c)
			Dim isAllNamedAttributeFound As Boolean = False
			For tempIndex As Integer = 0 To temp.Length - 1
				If temp(tempIndex) = "keyed_name" Then isAllNamedAttributeFound = True
			Next
			If (isAllNamedAttributeFound = False) Then selectQueryNode.InnerText &= ",keyed_name"
		Next

		GetItem(qryDom, qryResults)

		If (HasFault(qryResults, True)) Then
			outDom.LoadXml(qryResults.OuterXml)
			Exit Sub
		End If

		itemsToEdit = qryResults.SelectNodes("//Result/Item")
		For Each srcItem In itemsToEdit
			' Root results stay at skip during editing and are switched to edit only just before
			' each is applied.
			srcItem.SetAttribute("action", "skip")
		Next

		actionDom = Me.CreateXMLDocument
		actionDom.LoadXml(actionTemplate)
		itemCount = 0
		addCount = 0

		For Each srcItem In itemsToEdit

			actionNodes = actionDom.SelectNodes("/AML/Item")

			For Each actionNode In actionNodes

				xpath = actionNode.GetAttribute("xpath")
				actionName = actionNode.GetAttribute("action")

				If (actionName = "add") Then
					' Without a slash, the add target is the source item itself, and nothing is
					' created or counted.
					If (xpath.IndexOf("/") = -1) Then
						targetItemsXPath = srcItem.SelectNodes(".")
					Else
						' Example xpath "Item/prop/Item/Relationships/Item[@type='X']": the last
						' segment splits on apostrophes into three parts, giving type X.
						' "Relationships" is dropped, and "prop/Item" becomes the path to the
						' target under the source item.
						xpathRootName = Microsoft.VisualBasic.Right(xpath, xpath.Length - xpath.LastIndexOf("/") - 1)
						xpathAsArray = xpathRootName.Split(Chr(39))
						If xpathAsArray.Length = 3 Then
							relItemType = xpathAsArray(1)
						Else
							CCO.XML.MakeBorders(outDom)
							ErrDetail = CCO.ErrorLookup.Lookup("Main_InternalErrorXPathInvalid")
							CCO.XML.SetErrorMessage(outDom, 1, ErrDetail, "ServerMethods: Main: invalid xpath")
							Exit Sub
						End If
						xpath = Microsoft.VisualBasic.Left(xpath, xpath.LastIndexOf("/"))
						If (xpath.IndexOf("/") = -1) Then
							xpathRootName = xpath
						Else
							xpathRootName = Microsoft.VisualBasic.Right(xpath, xpath.Length - xpath.LastIndexOf("/") - 1)
						End If
						' A path such as "Item/Item[@type='X']" leaves "Item" here and is rejected
						' with error code 2.
						If (xpathRootName = "Item") Then
							CCO.XML.MakeBorders(outDom)
							ErrDetail = CCO.ErrorLookup.Lookup("Main_InternalErrorItemInPropertyNew")
							CCO.XML.SetErrorMessage(outDom, 2, ErrDetail, "ServerMethods: Main: Cannot add item inside the Property")
							Exit Sub
						End If

						xpath = Microsoft.VisualBasic.Left(xpath, xpath.LastIndexOf("/"))
						If (xpath.IndexOf("/") = -1) Then
							' For "Item/Relationships/Item[@type='X']", only "Item" remains, so
							' the relationship goes under the source item itself.
							xpath = "."
						Else
							xpath = Microsoft.VisualBasic.Right(xpath, xpath.Length - xpath.IndexOf("/") - 1)
						End If
						targetProperty = srcItem.SelectSingleNode(xpath)
						relNode = targetProperty.SelectSingleNode("Relationships")

						If (IsNothing(relNode)) Then
							' The Relationships element is found or created under the target
							' whatever the dropped segment was named.
							relNode = targetProperty.AppendChild(targetProperty.OwnerDocument.CreateElement("Relationships"))
						End If

						relItem = relNode.AppendChild(relNode.OwnerDocument.CreateElement("Item"))
						relItem.SetAttribute("type", relItemType)
						relItem.SetAttribute("id", CCO.Utilities.NewID)
						relItem.SetAttribute("action", "add")
						' Selects only the relationship just created, not others of that type
						' under the target.
						targetItemsXPath = relItem.SelectNodes(".")
						addCount += 1
					End If
				Else
					If (xpath.IndexOf("/") = -1) Then
						targetItemsXPath = srcItem.SelectNodes(".")
					Else
						' The first segment stands for the source item. For example,
						' "Item/Relationships/Item" selects every "Relationships/Item" under it.
						xpath = Microsoft.VisualBasic.Right(xpath, xpath.Length - xpath.IndexOf("/") - 1)
						targetItemsXPath = srcItem.SelectNodes(xpath)
					End If
				End If

				For Each relItem In targetItemsXPath

					' Only action nodes with no action attribute mark their targets edit; targets
					' of other actions keep their existing attribute.
					If (actionName = "") Then
						relItem.SetAttribute("action", "edit")
					End If

					For Each propertyElement In actionNode.SelectNodes("*")

						replaceAttr = propertyElement.GetAttribute("replace")
						' For actions other than add, a missing property is not created, so it is
						' neither changed nor logged.
						isItem = relItem.SelectSingleNode(propertyElement.LocalName)

						If (IsNothing(isItem)) And actionName = "add" Then
							isItem = relItem.AppendChild(relItem.OwnerDocument.CreateElement(propertyElement.LocalName))
						End If

						If Not (IsNothing(isItem)) Then

							' With replace, only that substring changes: value "Rev A", replace
							' "A", text "B" gives "Rev B". Without replace, the whole value is
							' overwritten.
							If Not (replaceAttr = "") Then
								isItem.InnerText = isItem.InnerText.Replace(replaceAttr, propertyElement.InnerText)
							Else
								isItem.InnerText = propertyElement.InnerText
							End If

							' Three non-breaking spaces are added per Item ancestor. A root result
							' has none; a relationship under it gets one set.
							actionNodesAsArray = relItem.SelectNodes("ancestor::node()[local-name()='Item']")
							indentation = ""
							targetCount = 0
							While (targetCount <= actionNodesAsArray.Count - 1)
								indentation &= "&nbsp;&nbsp;&nbsp;"
								targetCount += 1
							End While
							keyedName = relItem.SelectSingleNode("keyed_name")

							If Not (IsNothing(keyedName)) Then
								itemDescription = keyedName.InnerText
							Else
								itemDescription = relItem.GetAttribute("id")
							End If

							' itemCount counts property changes on non-add targets, not items.
							If (actionName <> "add") Then
								itemCount += 1
							End If

							' Values are HTML-encoded because the message is saved as an .html log
							' and returned as the result.
							itemsChangedMsg &= indentation & "<b>" & WebUtility.HtmlEncode(relItem.GetAttribute("type")) & "</b> " & Chr(34) & WebUtility.HtmlEncode(itemDescription) & Chr(34) & ": " & "<i>" & WebUtility.HtmlEncode(propertyElement.LocalName) & "</i> "

							If (actionName = "add") Then
								itemsChangedMsg &= "set"
							Else
								itemsChangedMsg &= "changed"
							End If

							itemsChangedMsg &= " to " & WebUtility.HtmlEncode(isItem.InnerText) & "<br />"

						End If
					Next
				Next
			Next
			itemsChangedMsg &= "<br/>"
		Next
		itemsChangedMsg &= "<b><u>Updated total: " & itemsToEdit.Count & " root item(s), " & itemCount & " properties, " & addCount & " item(s) added. </u></b><br />"
		' Each root item is applied separately through a reloaded qryDom. On the first fault,
		' outDom keeps that response and the method returns, leaving later items unapplied and no
		' log written.
		For Each srcItem In itemsToEdit
			srcItem.SetAttribute("action", "edit")
			qryDom.LoadXml(srcItem.OuterXml)
			outDom.LoadXml("<Empty />")
			Me.ApplyItem(qryDom, outDom)
			If (Me.HasFault(outDom, True)) Then Exit Sub
		Next

		newSummary = Now

		' The date and time parts are not zero-padded. Milliseconds keep names apart for runs
		' within the same second.
		logFilePath = IO.Path.Combine(GetLogsFolderPath(), "MassChange " &
		  newSummary.Month & "-" &
		  newSummary.Day & "-" &
		  newSummary.Year & " " &
		  newSummary.Hour & "." &
		  newSummary.Minute & "." &
		  newSummary.Second & "." &
		  newSummary.Millisecond & ".log.html")

		SaveTextData(logFilePath, itemsChangedMsg, True)

		CCO.XML.MakeBorders(outDom)
		' The summary is returned as the method result.
		CCO.XML.SetResult(outDom, itemsChangedMsg)

	End Sub

#End Region

End Class
