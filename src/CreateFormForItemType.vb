' Makes sure an item type has a form. It reads the requested ItemType, and when that item type is
' a relationship it first checks its Property names to decide whether a form is needed at all. It
' then looks for a View of the item type whose related Form carries the item type's own name. Only
' when none is found does it build a FormFromItemType request that creates a form under that name
' with the default view type. One XmlDocument is reloaded for each request, and outDom carries
' every intermediate answer, so each step's result replaces the last.
Option Strict On
Option Explicit On

#Region " Imports "
Imports System.Xml
Imports System.Security
#End Region
Friend Class CreateFormForItemType
    Inherits CCProxy

    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

#Region " Program "
    Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        'get ItemType element
        Dim ItemTypeElem As XmlElement = CCO.XML.GetRequestItem(inDom)
        Dim is_relationship As String
        Dim itemtype_id As String
        Dim ItemToConnect As XmlDocument
        Dim ErrorMessage As String

        If ItemTypeElem Is Nothing Then
            ErrorMessage = CCO.ErrorLookup.Lookup("Main_FailedGetItemType")
            CCO.XML.SetErrorMessage(outDom, 1, ErrorMessage, _
                                 "ServerMethods: Main: ItemType node not found")
            Exit Sub
        End If

        Dim ItemTypeName As String
        ItemTypeName = CCO.XML.GetItemProperty(ItemTypeElem, "name")
        If ItemTypeName = "" Then
            ErrorMessage = CCO.ErrorLookup.Lookup("Main_ItemTypeNameRequired")
            CCO.XML.SetErrorMessage(outDom, 2, ErrorMessage, _
                                "ServerMethods: Main: Empty name for ItemType is not allowed")
            Exit Sub
        End If

        'create XMLDom for item reffered from relationship
        ItemToConnect = CCO.XML.CreateXMLDocument
        itemtype_id = ItemTypeElem.GetAttribute("id")

        is_relationship = CCO.XML.GetItemProperty(ItemTypeElem, "is_relationship")
        ' For relationship types, a form is made only when at least one Property name is not
        ' matched by systemProperties, or when has_related_id is empty. Example: only system
        ' property names and has_related_id "1" leave result False, so the reply is "Ok." and no
        ' form is created.
        If is_relationship.Equals("1") Then
            ' Escape keeps quotes and angle brackets in the id or name from breaking the built
            ' AML.
            ItemToConnect.LoadXml("<Item type='Property' action='get' select='name'>" & _
                                  "<source_id>" & SecurityElement.Escape(itemtype_id) & "</source_id>" & _
                                  "</Item>")
            CCO.GetItem.ProcessGetItem(ItemToConnect, outDom)
            If CCO.XML.HasFault(outDom, True) Then Exit Sub
            If Not CCO.XML.HasFault(outDom, False) Then
                Dim nlProperty As XmlNodeList
                Dim nodeProperty As XmlNode
                nlProperty = outDom.SelectNodes("//Item[@type='Property']/name")
                Dim result As Boolean = False
                For Each nodeProperty In nlProperty
                    If Not Constants.systemProperties.IsMatch(nodeProperty.InnerText) Then
                        result = True
                        Exit For
                    End If
                Next
                If Not result Then
                    result = (ItemTypeElem.GetAttribute("has_related_id") = "")
                End If
                If Not result Then
                    CCO.XML.MakeResponseMessage(outDom, "Ok.")
                    Exit Sub
                End If
            Else
                CCO.XML.SetErrorMessage(outDom, 2, "No items of type Property were found")
                Exit Sub
            End If
        End If

        ' Looks for an existing View that links this item type to a Form of the same name; if one
        ' is found, that View result stays in outDom as the reply.
        ItemToConnect.LoadXml("<Item type='View' action='get' select='id'>" & _
                              "<source_id>" & SecurityElement.Escape(itemtype_id) & "</source_id>" & _
                              "<related_id>" & _
                              "<Item type='Form'>" & _
                              "<name>" & SecurityElement.Escape(ItemTypeName) & "</name>" & _
                              "</Item>" & _
                              "</related_id>" & _
                              "</Item>")

        CCO.GetItem.ProcessGetItem(ItemToConnect, outDom)
        If CCO.XML.HasFault(outDom, True) Then Exit Sub
        'the item not found
        If CCO.XML.HasFault(outDom, False) Then
            ' FormName and ItemTypeName both get the item type's name, so the new form matches
            ' what the View lookup above searches for next time.
            ItemToConnect.LoadXml("<FormFromItemType>" & _
                                            "<FormName>" & SecurityElement.Escape(ItemTypeName) & "</FormName>" & _
                                            "<ItemTypeName>" & SecurityElement.Escape(ItemTypeName) & "</ItemTypeName>" & _
                                            "<ViewType>default</ViewType>" & _
                                            "</FormFromItemType>")

            CCO.Utilities.FormFromItemType(ItemToConnect, outDom)

        End If
    End Sub
#End Region
End Class
