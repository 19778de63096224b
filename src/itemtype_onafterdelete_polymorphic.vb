Imports System.Xml

''' <summary>
''' Reads implementation_type, name and instance_data from the request item. These are the three
''' properties itemtype_onbeforedelete_polymorphic copies onto it. For a polymorphic type it deletes
''' the List named after it and drops its view.
''' </summary>
Public Class itemtype_onafterdelete_polymorphic
	Inherits Aras.Server.Core.CCProxy

	Sub New(ByRef callContext As Aras.Server.Core.CallContext)
		MyBase.New(callContext)
	End Sub
	Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim itmNode As XmlElement = CCO.XML.GetRequestItem(inDom)
		If CCO.XML.GetItemProperty(itmNode, "implementation_type") <> "polymorphic" Then Exit Sub
		CCO.Startup.debuglog("itemtype_onafterdelete_polymorphic", inDom)
		Dim listDom As XmlDocument, listNode As XmlElement
		Dim listName As String = CCO.XML.GetItemProperty(itmNode, "name")
		Dim viewname As String = CCO.XML.GetItemProperty(itmNode, "instance_data")
		
		' load list for itemtype
		listDom = CCO.XML.CreateXMLDocument()
		Dim resultDom As XmlDocument = CCO.XML.CreateXMLDocument()
		listDom.LoadXml("<Item type='List' levels='1'><name>" + listName + "</name><Relationships/></Item>")
		CCO.GetItem.GetItem(listDom, resultDom)
		listNode = CCO.XML.GetRequestItem(listDom)
		Dim itmTypeNode As XmlElement = CCO.XML.GetResponseItem(resultDom)
		
		'' remove list if exists
		If Not IsNothing(itmTypeNode) Then
			' The lookup template is turned into the delete request. A locked list is unlocked
			' first.
			listNode.SetAttribute("action", "delete")
			If CCO.XML.GetItemProperty(itmTypeNode, "locked_by_id") <> "" Then
				'' list item is locked; try to unlock
				CCO.ItemMethods.UnlockItem(listDom, outDom)
			End If
			CCO.ApplyItem.ApplyItem(listDom, resultDom)
			If CCO.XML.HasFault(resultDom) Then
				CCO.XML.SetErrorMessage(outDom, 9999, CCO.XML.GetFaultDetails(resultDom))
				Exit Sub
			End If
		End If
		' An itemtype_onafter_polymorphic instance is used only for drop_view. The view is dropped
		' after the list delete succeeded, or when no list was found.
		Dim cdb As itemtype_onafter_polymorphic = New itemtype_onafter_polymorphic(CCO)
		cdb.drop_view(viewname)
	End Sub
End Class
