' Fetches the item that a related_id element points to through CCO.GetItem.ProcessGetItem, writing
' the result or an error into responseDom. When related_id has no type, the type comes from the
' cached relationship type of the first Item element. LoadGetRequest builds each request as a
' single get Item.
Imports System.Xml
Imports CoreCS

Partial Public Class GetItem
	Inherits CCProxy
    Public Sub GetRelatedItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        Dim tmpDom As XmlDocument = CreateXMLDocument()
        Dim relatedEl As XmlElement = itemDom.SelectSingleNode("//related_id")
        Dim related_type As String = relatedEl.GetAttribute("type")
        Dim relatedID As String = relatedEl.InnerText
        ' An empty type attribute means the related item type must be inferred from the
        ' relationship type instead.
        If Not related_type.Equals("") Then
            LoadGetRequest(tmpDom, related_type, relatedID)
            CCO.GetItem.ProcessGetItem(tmpDom, responseDom)
        Else
            Dim relatedItemEl As XmlElement = itemDom.SelectSingleNode("//Item")
            Dim relatedParentItemtype As String = relatedItemEl.GetAttribute("type")
            Dim relatedParentItemtypeKey As String = "name"
            ' With no type name, typeId is used and the cache is searched by id rather than by
            ' name.
            If relatedParentItemtype.Equals("") Then
                relatedParentItemtype = relatedItemEl.GetAttribute("typeId")
                relatedParentItemtypeKey = "id"
            End If
            relatedItemEl = CCO.Cache.GetRelTypeFromCache(relatedParentItemtype, relatedParentItemtypeKey)
            ' A missing cache entry, or one without related_itemtype_name, ends in an error and no
            ' get request.
            If relatedItemEl Is Nothing OrElse relatedItemEl.GetAttribute("related_itemtype_name").Equals("") Then
                SetErrorMessage(responseDom, 0, CCO.ErrorLookup.Lookup("GetItem_NoItemsFound", relatedParentItemtype), "")
            Else
                relatedParentItemtype = relatedItemEl.GetAttribute("related_itemtype_name")
                If Not relatedParentItemtype.Equals("") Then
                    LoadGetRequest(tmpDom, relatedParentItemtype, relatedID)
                    CCO.GetItem.ProcessGetItem(tmpDom, responseDom)
                End If
            End If
        End If
	End Sub

    Private Shared Sub LoadGetRequest(ByVal dom As XmlDocument, ByVal itemType As String, ByVal itemId As String)
        ' LoadXml discards whatever the document held, leaving one root Item carrying type, action
        ' and id.
        dom.LoadXml("<Item></Item>")
        dom.DocumentElement.SetAttribute("type", itemType)
        dom.DocumentElement.SetAttribute("action", "get")
        dom.DocumentElement.SetAttribute("id", itemId)
    End Sub

    Friend Sub GetItemEx(ByRef criteria_item As XmlElement, ByVal maxGeneration As Boolean, ByVal curLevel As Integer, ByVal maxLevel As Integer, ByVal ForceIgnorePermissions As Boolean, ByVal is_export As Boolean, ByRef outDom As XmlDocument)
        ' Forwards to the longer overload, passing False ahead of ForceIgnorePermissions.
        GetItemEx(criteria_item, maxGeneration, curLevel, maxLevel, False, ForceIgnorePermissions, is_export, outDom)
    End Sub
End Class
