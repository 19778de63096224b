Option Explicit On
Imports System.Xml

Friend Class CheckUser
	Inherits [CCProxy]
	Public Sub New(ByRef callContext As [CallContext])
		MyBase.New(callContext)
	End Sub
	''' <summary>
	''' Enforces Named licensing when a user is enabled for logon: it counts the other logon-enabled
	''' users and fails with code 2 when that count exceeds lic_count.
	''' </summary>
	Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim LicType As String
		Dim doc, queryDom As XmlDocument
		Dim titem As XmlNode
		Dim count As Integer
           Dim requestItem As XmlElement = CCO.XML.GetRequestItem(inDom)
		' Only logon_enabled equal to "1" triggers the check, so disabling logon or leaving it
		' unset always passes.
		Dim logonEnabled As String = CCO.XML.GetItemProperty(requestItem, "logon_enabled")
		Dim strError As String
		Dim actionAttr As XmlAttribute = requestItem.Attributes("action")
		Dim strAction As String
		If (Not actionAttr Is Nothing) Then
			strAction = actionAttr.Value
		End If
		If (logonEnabled = "1") Then
			LicType = CStr(CCO.Application.Item("lic_type"))

			If (LicType = "Named") Then
				doc = CCO.XML.CreateXMLDocument
                   Dim sql As String

                   ' Counts logon-enabled users but leaves out three built-in login names;
                   ' select='id' keeps the reply small.
                   sql = "<Item type='User' action='get' select='id'>" & _
                         "<logon_enabled>1</logon_enabled>" & _
                         "<and><login_name condition='ne'>vadmin</login_name>" & _
                         "<login_name condition='ne'>root</login_name>" & _
                         "<login_name condition='ne'>admin</login_name>"

                   ' On any action other than add, the item's own id is excluded, so the count
                   ' covers only other users.
                   If (strAction <> "add") Then
                       sql = sql + "<id condition='ne'>" + System.Security.SecurityElement.Escape(requestItem.Attributes("id").Value) + "</id>"
				End If

                   sql += "</and></Item>"

                   doc.LoadXml(sql)

                   queryDom = CCO.XML.CreateXMLDocument
                   CCO.GetItem.ProcessGetItem(doc, queryDom)
                   count = 0
                   ' A fault found by HasFault(queryDom, True) stops with code 1. A reply that
                   ' still faults under HasFault(queryDom, False) leaves count at 0, so the limit
                   ' passes.
                   If CCO.XML.HasFault(queryDom, True) Then
					strError = "Getting enabled users failed:" & GetFaultDetails(queryDom) & GetFaultString(queryDom)
                       CCO.XML.SetErrorMessage(outDom, 1, strError)
                       Return
                   Else
                       If Not CCO.XML.HasFault(queryDom, False) Then
                           titem = queryDom.SelectSingleNode("//Item[@type='User']")
                           ' The itemmax attribute of the first returned User gives the total
                           ' number of matches.
                           count = CInt(titem.Attributes("itemmax").Value)
                       End If
                   End If

				' With lic_count 10, a count of 11 gives error 2, while a count of 10 passes.
				If (count > CInt(CCO.Application.Item("lic_count"))) Then
					strError = "Named Licensing limit the number of User Items that can have the login_enabled=1 to the number of licenses purchased!"
                       CCO.XML.SetErrorMessage(outDom, 2, strError)
                       Return
				End If
			End If
		End If
	End Sub
End Class
