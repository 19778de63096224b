' Validates an activity template chosen by the request's id attribute or name element, writing a
' fault or an "Ok." message into responseDom. A name is looked up in the activity template table,
' and each matching id is validated in turn, stopping at the first fault.
Imports System.Xml

Partial Public Class Workflow
    Inherits CCProxy

    Public Sub ValidateActivityTemplate(ByRef inDom As XmlDocument, ByRef responseDom As XmlDocument)
	' <Item type=""Activity Template"" action=""ValidateActivityTemplate"">
	'	<id></id> Or <name></name>
	' </Item>
	Dim templateID As String = CType(inDom.SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
	Dim templateName As String
	Dim xElm As XmlElement = CType(inDom.SelectSingleNode("//Item/name"), XmlElement)
	' Without a name element, templateName stays Nothing, which VB compares equal to "".
	If Not xElm Is Nothing Then templateName = xElm.InnerText
	If templateID = "" And templateName = "" Then
		Exit Sub
	End If
	Dim mode As Int16
	If templateID <> "" Then mode = 1
	' If both are given, the name wins because this assignment comes last.
	If templateName <> "" Then mode = 2

	Select Case mode
			Case 1
				ValidateActivityTemplateByID(templateID, responseDom)
				If HasFault(responseDom, False) Then
					Exit Sub
				End If
			Case 2

				' Single quotes are doubled so the name stays inside the SQL string literal.
				Dim sqlQuery As String = " SELECT id " _
									& " FROM " & InnDatabase.GetTableName("ACTIVITY_TEMPLATE") _
									& " WHERE name='" & templateName.Replace("'", "''") & "'"
				Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelect(sqlQuery)

				If rs.Eof Then
					Dim errorMess As String = CCO.ErrorLookup.Lookup("ValidateActivityTemplate_FailGetActivityTemplate")
					SetErrorMessage(responseDom, 1, errorMess, "Workflow: ValidateActivityTemplate: " & errorMess)
					Exit Sub
				End If

				' Several templates may share a name, so each one is validated.
				While Not rs.Eof
					templateID = CStr(rs("id"))
					ValidateActivityTemplateByID(templateID, responseDom)
					If HasFault(responseDom, False) Then
						Exit Sub
					End If
					rs.MoveNext()
				End While
			End Select

	CCO.XML.MakeResponseMessage(responseDom, "Ok.")

End Sub

End Class
