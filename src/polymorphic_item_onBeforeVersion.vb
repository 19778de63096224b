Imports System.Xml
Imports System.Security.Cryptography

Public Class polymorphic_item_onBeforeVersion
	Inherits Aras.Server.Core.CCProxy

	Sub New(ByRef callContext As Aras.Server.Core.CallContext)
		MyBase.New(callContext)
	End Sub
	''' <summary>
	''' Always writes error 999 with the looked-up message, so versioning is refused.
	''' Create_PolyItem_Events links this method to onBeforeVersion.
	''' </summary>
	Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		CCO.XML.SetErrorMessage(outDom, 999, CCO.ErrorLookup.Lookup("polymorphic_item_onBeforeVersion"), "polymorphic_item_onBeforeVersion")
	End Sub
End Class
