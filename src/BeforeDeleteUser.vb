' When the request holds a User item, this handler looks up that user's native identities and
' clears related_id on the user's alias rows that point at them. It then unlocks and deletes the
' Member items, the Access items on private permissions, and the Identity items tied to those
' identities. The first fault reported by a deletion is copied into outDom and ends the handler.
Option Explicit On

Imports CoreCS

Imports System.Xml

'Event handler before item deleting
Friend Class BeforeDeleteUser
	Inherits CCProxy
	
#Region "Public Methods"
	Public Sub New(ByRef callContext As CallContext)
		MyBase.New(callContext)
	End Sub
	
	Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)

		Dim userElm As XmlElement

		userElm = CType(inDom.SelectSingleNode("//Item[@type='User']"), XmlElement)

		' Only a request that contains a User item is handled; any other request returns without
		' running SQL or writing to outDom.
		If userElm Is Nothing Then Exit Sub

		Dim userId As String = userElm.GetAttribute("id")
		Dim idents As String = CCO.Permissions.GetUserNativeIdentities(userId)

		' idents is placed as-is inside each IN (...) clause below, so an empty result stops the
		' handler before any SQL is built.
		If idents = "" Then Exit Sub

		Dim database As InnovatorDatabase = Me.InnDatabase

		Dim sql As String = " UPDATE " &
							CCO.DB.tblAlias &
							" SET related_id=NULL WHERE source_id='" &
							userId.Replace("'", "''") &
							"' AND related_id IN (" &
							idents &
							")"

		database.ExecuteSQL(sql)

		Dim del As New XmlDocument
		Dim delresult As New XmlDocument
		Dim rows As InnovatorDataSet = Nothing
		Dim i As Byte
		Dim itemId As String
		Dim itemType As String

		' Three passes run in a fixed order: Member rows, then Access rows whose permission is
		' private, then the Identity items themselves. Items that reference an identity are
		' therefore removed before the identity.
		For i = 1 To 3

			If i = 1 Then
				sql = "SELECT id FROM " _
							  & Me.InnDatabase.GetTableName("MEMBER") _
							  & " WHERE " _
							  & CCO.DB.tblMember _
							  & ".related_id IN (" & idents & ")"

				rows = database.ExecuteSelect(sql)

				itemType = "Member"
			ElseIf i = 2 Then
				sql = "SELECT id,related_id FROM " _
							  & Me.InnDatabase.GetTableName("ACCESS") _
							  & " WHERE " _
							  & CCO.DB.tblAccess _
							  & ".related_id IN (" & idents _
							  & ") AND " _
							  & CCO.DB.tblAccess _
							  & ".source_id IN (SELECT id FROM " _
							  & CCO.DB.tblPermission _
							  & " WHERE is_private='1')"

				rows = database.ExecuteSelect(sql)

				itemType = "Access"
			ElseIf i = 3 Then
				sql = "SELECT id FROM " _
							  & Me.InnDatabase.GetTableName("IDENTITY") _
							  & " WHERE " _
							  & CCO.DB.tblIdentity _
							  & ".id IN (" & idents & ")"
				rows = database.ExecuteSelect(sql)

				itemType = "Identity"
			End If

			Try
				If Not rows.Eof Then
					While Not rows.Eof
						itemId = CStr(rows("id"))
						Dim itemDefinition As String = "<Item type='" & itemType & "' id='" & itemId & "'></Item>"

						' del is reloaded for every row, while delresult is reused. HasFault
						' checks delresult after DeleteItem. The first fault ends the whole
						' handler, so later rows and passes are not processed.
						del.LoadXml(itemDefinition)

						CCO.ItemMethods.UnlockItem(del, delresult)
						CCO.ItemMethods.DeleteItem(del, delresult)

						If Me.HasFault(delresult, False) Then
							outDom.LoadXml(delresult.OuterXml)
							Exit Sub
						End If
						rows.MoveNext()
					End While
				End If
			Catch EX As Exception
			End Try
		Next

	End Sub

#End Region
	
End Class
