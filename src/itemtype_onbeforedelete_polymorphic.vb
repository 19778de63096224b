Imports System.Xml

Public Class itemtype_onbeforedelete_polymorphic
	Inherits Aras.Server.Core.CCProxy
	Sub New(ByRef callContext As Aras.Server.Core.CallContext)
		MyBase.New(callContext)
	End Sub
	''' <summary>
	''' Acts only on ItemType requests. It fetches the stored item by id and copies
	''' implementation_type, name and instance_data onto the request item, where
	''' itemtype_onafterdelete_polymorphic reads them. On a lookup fault it only logs, and the fault
	''' stays in outDom.
	''' </summary>
	Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim itmNode As XmlElement = CCO.XML.GetRequestItem(inDom)
		Dim queryDom As XmlDocument = CCO.XML.CreateXMLDocument("<Item/>")
		Dim queryNode As XmlElement = CType(queryDom.SelectSingleNode("/Item"), XmlElement)
		Dim type As String = itmNode.GetAttribute("type")
		If type <> "ItemType" Then
			CCO.Startup.debuglog("itemtype_onbeforedelete_polymorphic:inDom:ERROR", inDom)
			Exit Sub
		End If
		queryNode.SetAttribute("type", type)
		queryNode.SetAttribute("id", itmNode.GetAttribute("id"))
		CCO.GetItem.GetItem(queryDom, outDom)
		If CCO.XML.HasFault(outDom) Then
			CCO.Startup.debuglog("itemtype_onbeforedelete_polymorphic:error", outDom)
			Exit Sub
		End If
		Dim resultNode As XmlElement = CCO.XML.GetResponseItem(outDom)
		CCO.Startup.debuglog("itemtype_onbeforedelete_polymorphic", resultNode)
		For Each propName As String In New String() {"implementation_type", "name", "instance_data"}
			CCO.XML.SetItemProperty(itmNode, propName, CCO.XML.GetItemProperty(resultNode, propName))
		Next
	End Sub
End Class
