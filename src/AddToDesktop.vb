Option Explicit On
Imports System.Xml

Public Class AddToDesktop
	Inherits [CCProxy]
	Public Sub New(ByRef callContext As [CallContext])
		MyBase.New(callContext)
	End Sub
	''' <summary>
	''' Adds a Desktop entry that links the first Item in inDom to the current user at position 0,0,
	''' and returns the server's reply.
	''' </summary>
	Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim doc As XmlDocument
           ' The first Item anywhere in inDom supplies src_type and source_id; its type is also
           ' passed to AddItemEx below.
           Dim oldIDR As XmlElement = CType(inDom.SelectSingleNode("//Item"), XmlElement)

           Dim body As String = ("<Item type='Desktop' action='add'>") & _
                   ("<src_type>" & System.Security.SecurityElement.Escape(oldIDR.GetAttribute("type")) & "</src_type>") & _
                   ("<source_id>" & System.Security.SecurityElement.Escape(oldIDR.GetAttribute("id")) & "</source_id>") & _
                   ("<related_id>" & System.Security.SecurityElement.Escape(CCO.Variables.GetUserID()) & "</related_id>") & _
                   ("<x_pos>0</x_pos>") & _
                   ("<y_pos>0</y_pos>") & _
                   ("</Item>")

           doc = CCO.XML.CreateXMLDocument
           doc.LoadXml(body)

           Dim queryDom As XmlDocument = CCO.XML.CreateXMLDocument
           CCO.AddItem.AddItemEx(doc, queryDom, oldIDR.GetAttribute("type"), Nothing)

           ' outDom becomes the whole reply from AddItemEx, including any fault it carries.
           outDom.LoadXml(queryDom.DocumentElement.OuterXml)
       End Sub
   End Class
