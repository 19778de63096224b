Option Explicit On
Imports System.Xml

Public Class AddSelfAccessForUser
	Inherits [CCProxy]
	Public Sub New(ByRef callContext As [CallContext])
		MyBase.New(callContext)
	End Sub
	''' <summary>
	''' For a user item: finds the user's Alias, copies the user's Permission into a private copy,
	''' adds an Access row for the alias identity, applies that copy, then repoints the user at it.
	''' Each failure writes its own error code from 1 to 5 into outDom and stops, so no later step
	''' runs on a partial result.
	''' </summary>
	Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim permissionID, lockedByID, identityID, id As String
		Dim relationshipsNode, lockedByNode As XmlNode
		Dim doc, queryDom As XmlDocument
		Dim requestItem As XmlElement
		Dim aliasItem As XmlElement
		Dim strError As String
		requestItem = CCO.XML.GetRequestItem(inDom)
		' The search "//locked_by_id" covers all of inDom, not only the request item; whether it
		' has text later decides between an edit and an update.
		lockedByNode = requestItem.SelectSingleNode("//locked_by_id")
		doc = CCO.XML.CreateXMLDocument
		queryDom = CCO.XML.CreateXMLDocument

		' The user id is saved now because requestItem is reassigned to the copied permission
		' further down.
		id = requestItem.GetAttribute("id")

           If lockedByNode Is Nothing Then
               lockedByID = ""
           Else
               lockedByID = lockedByNode.InnerText
           End If

		' This queries the Alias whose source_id is this user; its related_id is the identity that
		' receives access below.
		doc.LoadXml("<Item type='Alias'><source_id>" & System.Security.SecurityElement.Escape(id) & "</source_id></Item>")
           CCO.XML.GetItem(doc, queryDom)
           If CCO.XML.HasFault(queryDom, False) Then
			strError = CCO.ErrorLookup.Lookup("Main_FailedGetItem", "Add self access for user", CCO.XML.GetFaultDetails(queryDom))
			CCO.XML.SetErrorMessage(outDom, 1, strError, "ServerMethods: Main: InnovatorObject.GetItem failed in 'Add self access for user' method (" & CCO.XML.GetFaultString(queryDom) & ")")
			Return
		Else
			aliasItem = CCO.XML.GetRequestItem(queryDom)
			identityID = CCO.XML.GetItemProperty(aliasItem, "related_id")
           End If

           permissionID = CCO.XML.GetItemProperty(requestItem, "permission_id")
           ' The permission named in the user's permission_id is sent to CopyItem with do_add="0".
           doc.LoadXml("<Item type=""Permission"" id=""" & System.Security.SecurityElement.Escape(permissionID) & """ do_add=""0"" />")
           CCO.ExportImport.CopyItem(doc, queryDom)
           If CCO.XML.HasFault(queryDom, False) Then
			strError = CCO.ErrorLookup.Lookup("Main_FailedCopyItem", "Add self access for user", CCO.XML.GetFaultDetails(queryDom))
			CCO.XML.SetErrorMessage(outDom, 2, strError, "ServerMethods: Main: CopyItem failed in 'Add self access for user' method (" & CCO.XML.GetFaultString(queryDom) & ")")
			Return
		Else
			' From here requestItem is the copy, not the user; the copy's own id is used as its
			' name, and it is marked private.
			requestItem = CCO.XML.GetRequestItem(queryDom)
			If Not IsNothing(requestItem) Then
				permissionID = requestItem.GetAttribute("id")
				CCO.XML.SetItemProperty(requestItem, "name", permissionID)
				CCO.XML.SetItemProperty(requestItem, "is_private", "1")
			End If
		End If


		' A CopyItem reply that has no item gives error code 3.
		If IsNothing(requestItem) Then
			strError = CCO.ErrorLookup.Lookup("Main_CopyItemDidntReturnItem", "Add self access for user")
			CCO.XML.SetErrorMessage(outDom, 3, strError, "ServerMethods: Main: InnovatorObject.CopyItem didn't return Item in 'Add self access for user' method")
			Return
		Else
			relationshipsNode = requestItem.SelectSingleNode("Relationships")
			If IsNothing(relationshipsNode) Then
				relationshipsNode = requestItem.AppendChild(queryDom.CreateElement("Relationships"))
			End If
		End If
           ' The Access row lets the alias identity get and update, but not change access. It is
           ' added under the copy's Relationships, so it is applied in the same request as the
           ' permission.
           doc.LoadXml("<Item type='Access' action='add'><can_update>1</can_update><can_get>1</can_get><can_change_access>0</can_change_access><related_id>" & System.Security.SecurityElement.Escape(identityID) & "</related_id></Item>")

		relationshipsNode.AppendChild(relationshipsNode.OwnerDocument.ImportNode(doc.DocumentElement, True))

		' requestItem belongs to queryDom, so it is cloned and imported before it replaces doc's
		' root element.
		doc.ReplaceChild(doc.ImportNode(requestItem.CloneNode(True), True), doc.DocumentElement)
		CCO.XML.ApplyItem(doc, outDom)
		If CCO.XML.HasFault(outDom, False) Then
			strError = CCO.ErrorLookup.Lookup("Main_FailedApplyItem", "Add self access for user", CCO.XML.GetFaultDetails(outDom))
			CCO.XML.SetErrorMessage(outDom, 4, strError, "ServerMethods: Main: ApplyItem failed in the 'Add self access for user' method (" & CCO.XML.GetFaultString(outDom) & ")")
			Return
		End If

		' permissionID now holds the id of the copy, so the user ends up pointing at the new
		' private permission rather than the one it had.
		doc.LoadXml("<Item type='User' action='edit' id='" & System.Security.SecurityElement.Escape(id) & "'><permission_id>" & System.Security.SecurityElement.Escape(permissionID) & "</permission_id></Item>")

		' A user with no locked_by_id text goes through EditItem; otherwise UpdateItem is used.
		If lockedByID = "" Then
			CCO.ApplyItem.EditItem(doc, outDom)
		Else
               CCO.UpdateItem.UpdateItem(doc, outDom)
           End If

		If CCO.XML.HasFault(outDom, False) Then
			strError = CCO.ErrorLookup.Lookup("Main_FailedUpdateItem", "Add self access for user", CCO.XML.GetFaultDetails(outDom))
			CCO.XML.SetErrorMessage(outDom, 5, strError, "ServerMethods: Main: UpdateItem failed in 'Add self access for user' method (" & CCO.XML.GetFaultString(outDom) & ")")
			Return
		End If
	End Sub
End Class
