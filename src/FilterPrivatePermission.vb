#Region " Imports "
Imports System.Xml
#End Region
''' <summary>
''' Appends is_private ne 1 to the root Item of a query. It is skipped when the query has a root id,
''' is a relationship query, or already constrains a Permission item by id or by is_private=1.
''' </summary>
Public Class FilterPrivatePermission
    Inherits CCProxy

    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

    ' This method is reasponse to add additional condition to 'where' part of AML-query.
    'The additional part will filter item with is_private=1.
    Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)

        ' The root must be an Item element. Otherwise elmItem is Nothing and the HasAttribute call
        ' below throws.
        Dim xpath_Item As String = "/Item"
        Dim elmItem As XmlElement = inDom.SelectSingleNode(xpath_Item)
        Dim blnAddedCondition As Boolean
        Dim intCounter As Integer
        Dim nodeAMLitem As XmlNode
        Dim nodeLayer As XmlNode
        Dim nodeListAMLitems As XmlNodeList
        Dim elmCustomIspivate As XmlElement

        ' Starts True, and each check can only clear it, so any one match keeps the query
        ' unchanged.
        blnAddedCondition = True
        '1. Check if current condition based on primary key - do nothing
        If elmItem.HasAttribute("id") Then
            blnAddedCondition = False
        End If

        '2. Check if current condition includes ID-property.
        If blnAddedCondition Then
            ' Finds id elements at any depth, including inside nested related items.
            nodeListAMLitems = elmItem.SelectNodes("self::Item//id")
            For intCounter = 0 To nodeListAMLitems.Count - 1
                nodeAMLitem = nodeListAMLitems.Item(intCounter)
                'Check it this property is comparead directly always it has to be here by default or its is placed in or/and? 
                nodeLayer = nodeAMLitem.ParentNode
                ' Climbs out of AND/OR wrappers to the Item that owns the condition. For example,
                ' Item/OR/AND/id ends with nodeAMLitem as the OR, whose parent is that Item.
                Do While nodeLayer.LocalName = "AND" Or nodeLayer.LocalName = "OR"
                    nodeAMLitem = nodeAMLitem.ParentNode
                    nodeLayer = nodeAMLitem.ParentNode
                Loop
                ' Only an id owned by an Item of type Permission counts. An id on a nested item of
                ' another type does not.
                If Not IsNothing(nodeAMLitem.ParentNode.SelectSingleNode("self::Item[@type='Permission']")) Then
                    blnAddedCondition = False
                End If
            Next
        End If

        '3. Check if current condition includes is_private=1
        If blnAddedCondition Then
            ' Any relationship_type attribute on the root leaves the query unfiltered.
            nodeListAMLitems = elmItem.SelectNodes("self::Item[@relationship_type]")
            If nodeListAMLitems.Count > 0 Then
                blnAddedCondition = False
            End If

            'In QueryFilter AML use default condition="eq" instad of condition="like" as long as this is primary field 
            nodeListAMLitems = elmItem.SelectNodes("self::Item//is_private[.='1' and (@condition='eq' or @condition='like' or not(@condition))]")
            ' Only is_private equal to 1 with condition eq, like or none counts. Other comparisons
            ' still get the filter.
            For intCounter = 0 To nodeListAMLitems.Count - 1
                nodeAMLitem = nodeListAMLitems.Item(intCounter)
                'Check it this property is comparead directly always it has to be here by default or its is placed in or/and? 
                nodeLayer = nodeAMLitem.ParentNode
                Do While nodeLayer.LocalName = "AND" Or nodeLayer.LocalName = "OR"
                    nodeAMLitem = nodeAMLitem.ParentNode
                    nodeLayer = nodeAMLitem.ParentNode
                Loop
                If Not IsNothing(nodeAMLitem.ParentNode.SelectSingleNode("self::Item[@type='Permission']")) Then
                    blnAddedCondition = False
                End If
            Next
        End If

        '4. Add condition if all previus are negative 
        If blnAddedCondition Then
            ' Added as the last child of the root Item, next to the query's own properties.
            elmCustomIspivate = inDom.CreateElement("is_private")
            elmCustomIspivate.SetAttribute("condition", "ne")
            elmCustomIspivate.InnerText = "1"
            inDom.SelectSingleNode("/Item").AppendChild(elmCustomIspivate)
        End If
    End Sub
End Class
