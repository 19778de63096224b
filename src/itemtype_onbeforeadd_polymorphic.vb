Imports System.Xml

Public Class itemtype_onbeforeadd_polymorphic
	Inherits Aras.Server.Core.CCProxy

	Sub New(ByRef callContext As Aras.Server.Core.CallContext)
		MyBase.New(callContext)
	End Sub
	''' <summary>
	''' Takes the first Item anywhere in the request. For a polymorphic type, when GetItemProperty
	''' returns Nothing for is_versionable, that property is set to "1".
	''' </summary>
	Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim itmNode As XmlElement = CType(inDom.SelectSingleNode("//Item"), XmlElement)
		If IsNothing(itmNode) Then Exit Sub
		If CCO.XML.GetItemProperty(itmNode, "implementation_type") <> "polymorphic" Then Exit Sub
		If IsNothing(CCO.XML.GetItemProperty(itmNode, "is_versionable")) Then
			CCO.XML.SetItemProperty(itmNode, "is_versionable", "1")
		End If
		CCO.Startup.debuglog("itemtype_onbeforeadd_polymorphic", inDom)
	End Sub

End Class
