' Builds and reads the XML used by server requests: item documents whose properties are child
' elements of an Item, and an Envelope/Body wrapper that holds a Result, a Message or a Fault. The
' writers (MakeBody, MakeBorders, SetErrorMessage, MakeResponseMessage) clear the target document
' first, so a document carries one outcome at a time, and callers test it with HasFault after each
' step. CreateNewItem and CreateNewRelationship chain on one response document, and GetRelId and
' GetRelIds pass nested items to ApplyItem to get their ids. Templates are read from files through
' the web cache, copied into the caller's document, then filled in by a recursive substitution
' walk.
Imports System.Xml

Public Class XML
    Inherits CCProxy

    ''' <summary>
    ''' Working document created by the constructor with whitespace preservation on, like every
    ''' document made by CreateXMLDocument.
    ''' </summary>
    Public theDom As XmlDocument

    Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
        theDom = CreateXMLDocument()
    End Sub

    ''' <summary>
    ''' PreserveWhitespace keeps whitespace-only text nodes when the document is loaded and saved,
    ''' so formatting in loaded XML survives a round trip.
    ''' </summary>
    Public Function CreateXMLDocument() As XmlDocument
        Dim outdom As New XmlDocument
        outdom.PreserveWhitespace = True
        Return outdom
    End Function

    ''' <summary>
    ''' LoadXml replaces any content and throws an XmlException if the string is not well-formed, so
    ''' the caller sees the parse error rather than an empty document.
    ''' </summary>
    Public Function CreateXMLDocument(ByVal xml As String) As XmlDocument
        Dim outdom As New XmlDocument
        outdom.PreserveWhitespace = True
        outdom.LoadXml(xml)
        Return outdom
    End Function

    ''' <summary>
    ''' Whatever itemDom held before is discarded. On success it holds a single temporary Item
    ''' marked for adding, with the type's default values as property elements. On an unknown type
    ''' it holds a fault envelope, so callers must check HasFault rather than assume an Item is
    ''' present.
    ''' </summary>
    Public Sub CreateNewItem(ByVal itemTypeName As String, ByRef itemDom As XmlDocument)
        itemDom.LoadXml("<Item/>")
        Dim newItem As XmlElement = itemDom.DocumentElement
        newItem.SetAttribute("id", CCO.Utilities.NewID)
        newItem.SetAttribute("type", itemTypeName)
        newItem.SetAttribute("action", "add")
        newItem.SetAttribute("levels", "0")
        newItem.SetAttribute("isTemp", "1")
        newItem.SetAttribute("doGetItem", "0")

        '- set default_value for new item
        Dim itemtype As XmlElement = GetItemTypeFromCache(itemTypeName, "name")
        If IsNothing(itemtype) Then
            Dim errorMessage As String = CCO.ErrorLookup.Lookup("CreateNewItem_FailedGetSpecificItemType", itemTypeName)
            ' SetErrorMessage rebuilds itemDom as an Envelope, so the half-built Item is dropped
            ' and only the fault remains.
            SetErrorMessage(itemDom, 1, errorMessage, "xml: CreateNewItem: GetItemTypeFromCache of " + itemTypeName + " returned Nothing.")
            Exit Sub
        End If
        Dim itemtypeID As String = itemtype.GetAttribute("id")

        Dim properties As IEnumerable = GetPropertiesFromCache(itemtypeID)
        For Each property_elem As XmlElement In properties
            ' Only non-empty defaults are copied. A property whose default_value is "" gets no
            ' element at all, rather than an empty one.
            If property_elem.GetAttribute("default_value") <> "" Then
                Dim nm As String = property_elem.GetAttribute("name")
                SetItemProperty(newItem, nm, property_elem.GetAttribute("default_value"))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds a relationship item of the given relationship type and leaves only its XML in
    ''' responseDom. The related side is either the id in relatedItemID or, when that is empty and
    ''' the type names a related item type, a new nested Item of that type. When sourceItem is
    ''' given, a copy is also attached under its Relationships element. Any failing step leaves a
    ''' fault in responseDom, with faultcodes 1 to 4 marking the step.
    ''' </summary>
    Public Sub CreateNewRelationship(ByRef itemTypeName As String, ByRef sourceItem As XmlElement, ByRef relatedItemID As String, ByRef responseDom As XmlDocument)
        Dim reltype As XmlElement = CCO.Cache.GetRelTypeFromCache(itemTypeName, "name")
        If IsNothing(reltype) Then
            Dim errorMessage As String = CCO.ErrorLookup.Lookup("CreateNewRelationship_FailedGetSpecificRelType", itemTypeName)
            SetErrorMessage(responseDom, 1, errorMessage, "xml: CreateNewRelationship: GetRelTypeFromCache of " + itemTypeName + " returned Nothing.")
            Exit Sub
        End If
        Dim relTypeRelatedId As String = reltype.GetAttribute("related_id")
        Dim relationshpTypeId As String = reltype.GetAttribute("relationship_id")

        Dim relatedItemItemTypeName As String = ""
        If reltype.HasAttribute("related_itemtype_name") = True Then
            relatedItemItemTypeName = reltype.GetAttribute("related_itemtype_name")
        End If

        ' responseDom is reused as scratch space: each CreateNewItem call reloads it, so the
        ' result of each step must be taken out before the next call.
        CreateNewItem(itemTypeName, responseDom)
        If HasFault(responseDom, False) Then
            Dim errorMessage As String = CCO.ErrorLookup.Lookup("CreateNewRelationship_FailedCreateItemType", itemTypeName, GetFaultDetails(responseDom))
            SetErrorMessage(responseDom, 2, errorMessage, "xml: CreateNewrelationship: " + GetFaultString(responseDom))
            Exit Sub
        End If
        ' A deep clone is kept because the next CreateNewItem reloads responseDom and discards the
        ' original node. The clone still belongs to responseDom, so the later AppendChild calls
        ' accept nodes from that document without ImportNode.
        Dim relationshipItem As XmlElement = GetResponseItem(responseDom).CloneNode(True)
        If relatedItemID <> "" Then
            SetItemProperty(relationshipItem, "related_id", relatedItemID)
        ElseIf relatedItemItemTypeName <> "" Then
            CreateNewItem(relatedItemItemTypeName, responseDom)
            If HasFault(responseDom, False) Then
                Dim errorMessage As String = CCO.ErrorLookup.Lookup("CreateNewRelationship_FailedCreateItemType", relatedItemItemTypeName, GetFaultDetails(responseDom))
                SetErrorMessage(responseDom, 3, errorMessage, "xml: CreateNewRelationship: " + GetFaultString(responseDom))
                Exit Sub
            End If
            ' SetItemProperty writes InnerText, which would wipe any child element. The property
            ' is therefore emptied first, and the nested Item is appended afterwards.
            SetItemProperty(relationshipItem, "related_id", "")
            relationshipItem.SelectSingleNode("related_id").AppendChild(GetResponseItem(responseDom))
        End If

        ' A new RelationshipType also gets a new ItemType nested in its relationship_id, flagged
        ' as a relationship type. When a source is known, that source's id is recorded as
        ' source_id.
        If itemTypeName = "RelationshipType" Then
            CreateNewItem("ItemType", responseDom)
            If HasFault(responseDom, False) Then
                Dim errorMessage As String = CCO.ErrorLookup.Lookup("CreateNewRelationship_FailedCreateItemType", "ItemType", GetFaultDetails(responseDom))
                SetErrorMessage(responseDom, 4, errorMessage, "xml: CreateNewRelationship: " + GetFaultString(responseDom))
                Exit Sub
            End If
            Dim relationshipItemType As XmlElement = GetResponseItem(responseDom)
            SetItemProperty(relationshipItemType, "is_relationship", "1")
            SetItemProperty(relationshipItem, "relationship_id", "")
            relationshipItem.SelectSingleNode("relationship_id").AppendChild(relationshipItemType)
            If Not IsNothing(sourceItem) Then
                SetItemProperty(relationshipItem, "source_id", sourceItem.GetAttribute("id"))
            End If
        End If
        Dim resultNode As XmlElement = Nothing
        If Not IsNothing(sourceItem) Then
            ' Only the first Relationships child is reused. One is created when none exists, so
            ' repeated calls collect under a single container.
            resultNode = sourceItem.SelectSingleNode("Relationships")
            If IsNothing(resultNode) Then
                resultNode = sourceItem.AppendChild(sourceItem.OwnerDocument.CreateElement("Relationships"))
            End If
            ' ImportNode makes a copy owned by the source item's document. relationshipItem then
            ' points at that attached copy, so the serialized result matches what was added to the
            ' source.
            relationshipItem = resultNode.AppendChild(resultNode.OwnerDocument.ImportNode(relationshipItem, True))
        End If
        ' Replacing responseDom with the item's outer XML leaves the relationship Item as the
        ' document root, with no Envelope around it.
        responseDom.LoadXml(relationshipItem.OuterXml)
    End Sub

    ''' <summary>
    ''' Short form that uses the same text for the user-facing detail and the faultstring.
    ''' </summary>
    Public Sub SetErrorMessage(ByRef xmlDom As XmlDocument, ByVal faultcode As Long, ByRef errorMessage As String)
        SetErrorMessage(xmlDom, faultcode, errorMessage, errorMessage)
    End Sub

    ''' <summary>
    ''' Overwrites the whole document with Envelope/Body/Fault. faultstring gets dbMessage and
    ''' detail gets errorMessage. faultactor is always created but is only filled when the
    ''' stack-trace parameter is enabled. A Nothing document is ignored.
    ''' </summary>
    Public Sub SetErrorMessage(ByRef xmlDom As XmlDocument, ByVal faultCode As Long, ByRef errorMessage As String, ByRef dbMessage As String)
        If IsNothing(xmlDom) Then
            Return
        End If
        Dim node1 As XmlElement = MakeBody(xmlDom)
        Dim node2 As XmlElement = node1.AppendChild(xmlDom.CreateElement("Fault"))
        Dim FaultcodeElem As XmlElement = CType(node2.AppendChild(xmlDom.CreateElement("faultcode")), XmlElement)
        Dim FaultstringElem As XmlElement = CType(node2.AppendChild(xmlDom.CreateElement("faultstring")), XmlElement)
        Dim DetailElem As XmlElement = CType(node2.AppendChild(xmlDom.CreateElement("detail")), XmlElement)
        Dim FaultactorElem As XmlElement = CType(node2.AppendChild(xmlDom.CreateElement("faultactor")), XmlElement)

        FaultcodeElem.InnerText = faultCode.ToString
        FaultstringElem.InnerText = dbMessage
        ' Defaults to False, so a ServerConfigException while reading the parameter leaves the
        ' stack trace out. Only the exact lowercase string "true" turns it on.
        Dim bStackTrace As Boolean
        Try
            bStackTrace = ("true" = CStr(InnovatorApplication.GetOperatingParameter("SetErrorMessageStackTrace", "false")))
        Catch ex As ServerConfigException
        End Try
        If (bStackTrace) Then
            FaultactorElem.InnerText = Environment.StackTrace
        End If

        DetailElem.InnerText = errorMessage
    End Sub

    ''' <summary>
    ''' Replaces the document with a body whose single child is named after the current soap_action
    ''' plus "Response", with the message in a Result element. For example, an action "GetItem"
    ''' gives GetItemResponse/Result.
    ''' </summary>
    Public Sub MakeResponseMessage(ByRef xmlDom As XmlDocument, ByRef msg As String)
        If IsNothing(xmlDom) Then Return
        Dim node1 As XmlElement = MakeBody(xmlDom)
        Dim node2 As XmlElement = node1.AppendChild(xmlDom.CreateElement(CCO.Startup.soap_action & "Response"))
        Dim node3 As XmlElement = node2.AppendChild(xmlDom.CreateElement("Result"))
        node3.InnerText = msg
        node1 = Nothing
        node2 = Nothing
        node3 = Nothing
    End Sub

    ''' <summary>
    ''' Replaces the document with Envelope/Body/Result/id holding the given id.
    ''' </summary>
    Public Sub MakeResponseId(ByRef xml As XmlDocument, ByRef id As String)
        Dim node As XmlElement = MakeBorders(xml)
        Dim node_id As XmlElement = CType(node.AppendChild(xml.CreateElement("id")), XmlElement)
        node_id.InnerText = id
        node = Nothing
        node_id = Nothing
    End Sub

    ''' <summary>
    ''' RemoveAll clears every child of the document, including any prolog nodes. The new Envelope
    ''' is in no namespace and only declares the xsd prefix, and the Body element returned is where
    ''' callers append their content.
    ''' </summary>
    Public Function MakeBody(ByRef xmlDom As XmlDocument) As XmlElement
        Dim envelope As XmlElement
        xmlDom.RemoveAll()
        envelope = CType(xmlDom.AppendChild(xmlDom.CreateElement("Envelope")), XmlElement)
        envelope.SetAttribute("xmlns:xsd", "http://www.w3.org/2001/XMLSchema")
        Return CType(envelope.AppendChild(xmlDom.CreateElement("Body")), XmlElement)
    End Function

    ''' <summary>
    ''' Unlike MakeBody, this keeps the existing document. It returns Nothing when there is no
    ''' /Envelope/Body, and otherwise returns the first Message element there, adding one if needed,
    ''' so repeated calls share one Message.
    ''' </summary>
    Public Function SelectOrAppendMessage(ByVal xmlDom As XmlDocument) As XmlElement
        Dim body As XmlElement = CType(xmlDom.SelectSingleNode("/Envelope/Body"), XmlElement)
        Dim messageNode As XmlElement = Nothing
        If IsNothing(body) Then
            Return Nothing
        End If
        messageNode = CType(body.SelectSingleNode("Message"), XmlElement)
        If messageNode Is Nothing Then
            messageNode = xmlDom.CreateElement("Message")
            body.AppendChild(messageNode)
        End If
        Return messageNode
    End Function

    ''' <summary>
    ''' Gives an empty Result element in a fresh envelope, ready for MakeResponseId or SetResult.
    ''' </summary>
    Public Function MakeBorders(ByRef xmlDom As XmlDocument) As XmlElement
        Dim node As XmlElement
        node = MakeBody(xmlDom)
        Return CType(node.AppendChild(xmlDom.CreateElement("Result")), XmlElement)
    End Function

    ''' <summary>
    ''' Only fills an existing /Envelope/Body/Result and silently does nothing when none exists, so
    ''' MakeBorders must have run first.
    ''' </summary>
    Public Sub SetResult(ByRef xmlDom As XmlDocument, ByRef resultText As String)
        Dim result As XmlElement = CType(xmlDom.SelectSingleNode("/Envelope/Body/Result"), XmlElement)
        If Not IsNothing(result) Then result.InnerText = resultText
        result = Nothing
    End Sub

    ''' <summary>
    ''' Removes only the first node matched by the XPath in element, and reports whether anything
    ''' was removed.
    ''' </summary>
    Public Function RemoveItemProperty(ByRef node As XmlElement, ByRef element As String) As Boolean
        Dim funcresult As Boolean = True
        Dim elem As XmlElement = CType(node.SelectSingleNode(element), XmlElement)
        If IsNothing(elem) Then
            funcresult = False
        Else
            elem.ParentNode.RemoveChild(elem)
            funcresult = True
        End If
        elem = Nothing
        Return funcresult
    End Function

    ''' <summary>
    ''' Find-or-create. The first matching child is returned when present. Otherwise a child element
    ''' named by element is appended, so element is used both as an XPath and as an element name and
    ''' must be a plain name for the create path to work.
    ''' </summary>
    Public Function CreateItemProperty(ByRef node As XmlElement, ByRef element As String) As XmlElement
        Dim result As XmlElement = CType(node.SelectSingleNode(element), XmlElement)
        If IsNothing(result) Then
            result = node.OwnerDocument.CreateElement(element)
            node.AppendChild(result)
        End If
        CreateItemProperty = result
        result = Nothing
    End Function

    ''' <summary>
    ''' True only when the property element carries is_null='1'. A missing property or is_null='0'
    ''' both give False.
    ''' </summary>
    Public Function IsItemPropertyNull(ByRef node As XmlElement, ByRef elementName As String) As Boolean
        Return Not IsNothing(node.SelectSingleNode(elementName & "[@is_null='1']"))
    End Function

    Public Function IsItemPropertyExist(ByRef node As XmlElement, ByRef elementName As String) As Boolean
        Return Not IsNothing(node.SelectSingleNode(elementName))
    End Function

    ''' <summary>
    ''' Clears the property's content, including any nested Item, and always writes is_null
    ''' explicitly as "1" or "0".
    ''' </summary>
    Public Sub SetItemPropertyNull(ByRef node As XmlElement, ByRef element As String, ByVal setNullFlg As Boolean)
        Dim item_property As XmlElement
        item_property = CreateItemProperty(node, element)
        item_property.InnerText = ""
        If setNullFlg Then
            item_property.SetAttribute("is_null", "1")
        Else
            item_property.SetAttribute("is_null", "0")
        End If
    End Sub

    Public Function GetItemProperty(ByVal node As XmlNode, ByVal element As String) As String
        Return GetNodeElement(node, element)
    End Function

    ''' <summary>
    ''' Accepts either a document, using its root, or an element. For an Item asked for "id", the id
    ''' attribute wins when present. Otherwise the first matching child decides the result: missing
    ''' gives Nothing, is_null='1' gives "", a nested Item gives that Item's id attribute, and
    ''' anything else gives its text. For example, &lt;related_id&gt;&lt;Item
    ''' id="X"/&gt;&lt;/related_id&gt; yields "X".
    ''' </summary>
    Public Function GetNodeElement(ByRef anode As XmlNode, ByRef element As String) As String
        Dim funcresult As String
        Dim enode As XmlElement
        If TypeOf anode Is XmlDocument Then
            enode = CType(CType(anode, XmlDocument).DocumentElement, XmlElement)
        Else
            enode = CType(anode, XmlElement)
        End If

        If enode.LocalName = "Item" And element = "id" AndAlso enode.HasAttribute("id") Then
            funcresult = enode.GetAttribute("id")
        Else
            Dim anode_property As XmlNode = enode.SelectSingleNode(element)
            If IsNothing(anode_property) Then
                funcresult = Nothing
            ElseIf anode_property.NodeType = XmlNodeType.Element Then
                Dim elem_property As XmlElement = CType(anode_property, XmlElement)
                If elem_property.HasAttribute("is_null") AndAlso elem_property.GetAttribute("is_null") = "1" Then
                    funcresult = ""
                Else
                    Dim itemNode As XmlElement = CType(elem_property.SelectSingleNode("./Item"), XmlElement)
                    If IsNothing(itemNode) Then
                        funcresult = elem_property.InnerText
                    Else
                        funcresult = itemNode.GetAttribute("id")
                    End If
                End If
            Else
                ' Covers XPath matches that are not elements, such as attributes or text nodes,
                ' for which the node's text is returned.
                funcresult = anode_property.InnerText
            End If
        End If
        Return funcresult
    End Function

    Public Sub Invoke_SetItemProperty(ByRef node As XmlElement, ByRef element As String, ByRef value As String)
        SetItemProperty(node, element, value)
    End Sub

    Public Sub SetItemProperty(ByRef node As XmlElement, ByRef element As String, ByRef value As String)
        SetNodeElement(node, element, value)
    End Sub

    ''' <summary>
    ''' Setting InnerText replaces all existing children of the property, including any nested Item.
    ''' An is_null attribute already on the property is left as it is.
    ''' </summary>
    Public Sub SetNodeElement(ByRef node As XmlElement, ByRef element As String, ByRef value As String)
        Dim item_property As XmlElement
        item_property = CreateItemProperty(node, element)
        item_property.InnerText = value
        item_property = Nothing
    End Sub

    Public Sub SetItemPropertyAttribute(ByRef item As XmlElement, ByRef propertyName As String, ByRef attribute As String, ByRef value As String)
        SetNodeElementAttribute(item, propertyName, attribute, value)
    End Sub


    ''' <summary>
    ''' The property element is created when missing, so setting an attribute can add an empty
    ''' property as a side effect.
    ''' </summary>
    Public Sub SetNodeElementAttribute(ByRef node As XmlElement, ByRef element As String, ByRef attribute As String, ByRef value As String)
        Dim nodeAttribute As XmlElement
        nodeAttribute = CreateItemProperty(node, element)
        nodeAttribute.SetAttribute(attribute, value)
    End Sub

    ''' <summary>
    ''' Returns the text of the first element the XPath selects, or Nothing when nothing matches. A
    ''' match that is not an element fails the CType conversion.
    ''' </summary>
    Public Function GetItemDataByXPath(ByRef item As XmlElement, ByRef xPath As String) As String
        Dim itemProperty As XmlElement = CType(item.SelectSingleNode(xPath), XmlElement)
        GetItemDataByXPath = Nothing
        If Not IsNothing(itemProperty) Then
            GetItemDataByXPath = itemProperty.InnerText
        Else
            GetItemDataByXPath = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns "" when the property is missing or the attribute is absent or empty, never Nothing.
    ''' </summary>
    Public Function GetItemPropertyAttribute(ByRef item As XmlElement, ByRef propName As String, ByRef attrName As String) As String
        GetItemPropertyAttribute = ""
        Dim itemProperty As XmlElement = CType(item.SelectSingleNode(propName), XmlElement)
        If Not IsNothing(itemProperty) Then
            If Not itemProperty.GetAttribute(attrName) = "" Then
                GetItemPropertyAttribute = itemProperty.GetAttribute(attrName)
            End If
        End If
        itemProperty = Nothing
    End Function

    ''' <summary>
    ''' Resolves the id referred to by the property tagName of parentItem into id, and returns False
    ''' only when applying a nested item faults. A plain value is read directly. A nested Item that
    ''' is also being added, created or merged under some Relationships element keeps its own id.
    ''' Otherwise, with doApply, the nested Item is applied on its own and the new id is written
    ''' back onto it.
    ''' </summary>
    Public Function GetRelId(ByRef parentItem As XmlElement, ByRef tagName As String, ByRef id As String, ByRef outDom As XmlDocument, ByVal doApply As Boolean) As Boolean
        GetRelId = True
        Dim relItem As XmlElement = CType(parentItem.SelectSingleNode(tagName & "/Item"), XmlElement)
        If IsNothing(relItem) Then
            id = GetItemProperty(parentItem, tagName)
            Exit Function
        End If
        ' The leading // searches the whole owner document, not only parentItem. So a matching
        ' Item under any Relationships element counts as already being handled.
        Dim searchnode As XmlElement = CType(parentItem.SelectSingleNode("//Relationships/Item[@id='" & relItem.GetAttribute("id") &
                                                                         "' and  (@action and (@action='add' or @action='create' or @action='merge'))]"), XmlElement)
        Dim inRelationships As Boolean = Not IsNothing(searchnode)
        searchnode = Nothing
        If inRelationships AndAlso relItem.HasAttribute("id") Then
            id = relItem.GetAttribute("id")
            Exit Function
        End If
        If doApply Then

            If parentItem.HasAttribute("id") Then
                relItem.SetAttribute("source_item_id", parentItem.GetAttribute("id"))
            End If

            ' GetAttribute returns "" for a missing attribute, and VB compares Nothing as "", so
            ' this is true only for a RelationshipType whose related_id attribute is non-empty.
            If parentItem.GetAttribute("type") = "RelationshipType" And parentItem.GetAttribute("related_id") <> Nothing Then
                relItem.SetAttribute("has_related_id", "1")
            End If

            ' The nested Item is copied into its own document so ApplyItem sees it as a standalone
            ' request, without its parent.
            Dim tempDom As XmlDocument = CreateXMLDocument()
            tempDom.AppendChild(tempDom.ImportNode(relItem, True))
            outDom.RemoveAll()
            ApplyItem(tempDom, outDom)
            If HasFault(outDom, False) Then
                GetRelId = False
                ' The arguments are evaluated before SetErrorMessage clears outDom, so the
                ' original detail and faultstring are carried into the rebuilt fault, with the
                ' faultstring prefixed by this method's name.
                SetErrorMessage(outDom, 1, GetFaultDetails(outDom), "xml: GetRelId: " & GetFaultString(outDom))
                Exit Function
            End If
            tempDom = Nothing
            Dim outputItem As XmlElement = GetResponseItem(outDom)
            If IsNothing(outputItem) Then
                ' When the response has no Item, the first id element anywhere in it is used, as
                ' written by MakeResponseId. If neither exists, id becomes "".
                id = GetItemProperty(outDom.DocumentElement, "//id")
                If IsNothing(id) Then
                    id = ""
                End If
            Else
                id = outputItem.GetAttribute("id")
            End If

            ' The nested Item now carries its real id and action "skip", recording in the request
            ' tree that it has already been applied.
            relItem.SetAttribute("id", id)
            relItem.SetAttribute("action", "skip")

        Else
            id = relItem.GetAttribute("id")
        End If
        relItem = Nothing
    End Function

    ''' <summary>
    ''' Collects one id per element matched by tagName. Plain elements give their text, and elements
    ''' holding an Item are applied through ApplyItem, with the id read from the response. The ids
    ''' are joined with commas and split back into ids, and the method returns True in every case.
    ''' </summary>
    Public Function GetRelIds(ByRef inDom As XmlElement, ByRef tagName As String, ByRef ids() As String, ByRef outDom As XmlDocument) As Boolean
        Dim funcresult As Boolean = True
        Dim id As String
        Dim itemIDs As String = ""
        Dim relItems As XmlElement
        Dim relItem As XmlElement
        Dim itemlist As XmlNodeList = inDom.SelectNodes(tagName)
        For Each relItems In itemlist
            relItem = CType(relItems.SelectSingleNode("Item"), XmlElement)
            If IsNothing(relItem) Then
                id = relItems.InnerText
            Else
                Dim tempDom As XmlDocument = CreateXMLDocument()
                tempDom.LoadXml(relItem.OuterXml)
                outDom.RemoveAll()
                ApplyItem(tempDom, outDom)
                relItem = GetResponseItem(outDom)
                If Not IsNothing(relItem) Then
                    id = relItem.GetAttribute("id")
                Else
                    id = GetItemProperty(outDom.DocumentElement, "//id")
                End If
            End If
            ' A comma is added only once the list is non-empty, so an empty first id leaves no
            ' entry. For example, ids "", "B", "" join to "B," and split to {"B", ""}. With no
            ' matches at all, Split("") gives one empty string.
            If Not (itemIDs = "") Then
                itemIDs = itemIDs & ","
            End If
            itemIDs = itemIDs & id
        Next
        ids = Split(itemIDs, ",")
        Return funcresult
    End Function

    ''' <summary>
    ''' With ignoreZeroFaultcode, a Fault whose faultcode is "0" is not counted. Without it, any
    ''' Fault element at /Envelope/Body counts.
    ''' </summary>
    Public Function HasFault(ByRef dom As XmlDocument, Optional ByRef ignoreZeroFaultcode As Boolean = False) As Boolean
        If ignoreZeroFaultcode Then
            HasFault = Not IsNothing(dom.SelectSingleNode("/Envelope/Body/Fault[faultcode!='0']"))
        Else
            HasFault = Not IsNothing(dom.SelectSingleNode("/Envelope/Body/Fault"))
        End If
    End Function

    ''' <summary>
    ''' A missing faultcode gives 0. A non-numeric faultcode makes CLng throw an
    ''' InvalidCastException.
    ''' </summary>
    Public Function GetFaultCode(ByRef dom As XmlDocument) As Long
        Dim codeElem As XmlElement = CType(dom.SelectSingleNode("/Envelope/Body/Fault/faultcode"), XmlElement)
        If IsNothing(codeElem) Then
            GetFaultCode = 0
        Else
            GetFaultCode = CLng(codeElem.InnerText)
        End If
    End Function

    Public Function GetFaultDetails(ByRef dom As XmlDocument) As String
        Dim detailElem As XmlElement = CType(dom.SelectSingleNode("/Envelope/Body/Fault/detail"), XmlElement)
        If IsNothing(detailElem) Then
            GetFaultDetails = ""
        Else
            GetFaultDetails = detailElem.InnerText
        End If
        detailElem = Nothing
    End Function

    Public Function GetFaultString(ByRef dom As XmlDocument) As String
        Dim stringElem As XmlElement = CType(dom.SelectSingleNode("/Envelope/Body/Fault/faultstring"), XmlElement)
        If IsNothing(stringElem) Then
            GetFaultString = ""
        Else
            GetFaultString = stringElem.InnerText
        End If
        stringElem = Nothing
    End Function

    Public Function GetFaultActor(ByRef dom As XmlDocument) As String
        Dim actorElem As XmlElement = CType(dom.SelectSingleNode("/Envelope/Body/Fault/faultactor"), XmlElement)
        If IsNothing(actorElem) Then
            GetFaultActor = ""
        Else
            GetFaultActor = actorElem.InnerText
        End If
        actorElem = Nothing
    End Function

    ''' <summary>
    ''' //Item returns the first Item in document order anywhere in the document, so for nested
    ''' items this is the outermost one.
    ''' </summary>
    Public Function GetResponseItem(ByVal responseDom As XmlDocument) As XmlElement
        Return CType(responseDom.SelectSingleNode("//Item"), XmlElement)
    End Function

    Public Function GetRequestItem(ByRef dom As XmlDocument) As XmlElement
        Return CType(dom.SelectSingleNode("//Item"), XmlElement)
    End Function

    ''' <summary>
    ''' The ampersand must be replaced first. Otherwise the &amp; of the entities added afterwards
    ''' would be escaped again. For example, "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c". Nothing
    ''' passes through as Nothing.
    ''' </summary>
    Public Function Escape4XML(ByVal str2process As String) As String
        If str2process Is Nothing Then
            Return Nothing
        Else
            Return str2process.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        End If
    End Function

    ''' <summary>
    ''' Adds quote and apostrophe escaping on top of Escape4XML, so the result can sit inside either
    ''' kind of attribute quote.
    ''' </summary>
    Friend Function EscapeXMLAttribute(ByVal attrVal As String) As String
        If attrVal Is Nothing Then
            Return Nothing
        Else
            Return Escape4XML(attrVal).Replace("""", "&quot;").Replace("'", "&apos;")
        End If
    End Function

    Public Function Escape4Html(ByVal str As String) As String
        Return CCO.Context.Server.HtmlEncode(str)
    End Function

    ''' <summary>
    ''' Plain string concatenation, so the fragment is not escaped or checked. It must already be
    ''' well-formed XML to give the same Envelope/Body shape MakeBody builds.
    ''' </summary>
    Public Function WrapInEnvelope(ByRef xml As String) As String
        WrapInEnvelope = "<Envelope xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><Body>" & xml & "</Body></Envelope>"
    End Function

    ''' <summary>
    ''' The cached template document is shared between requests, so its root is imported as a deep
    ''' copy. Edits such as substitution then change only outDom. The copy becomes outDom's root,
    ''' replacing any existing root.
    ''' </summary>
    Public Sub LoadTemplate(ByVal outDom As XmlDocument, ByVal template As String)
        Dim theXml As XmlDocument = GetTemplate(template)
        Dim tmp As XmlNode = outDom.ImportNode(theXml.DocumentElement, True)
        If IsNothing(outDom.DocumentElement) Then
            outDom.AppendChild(tmp)
        Else
            outDom.ReplaceChild(tmp, outDom.DocumentElement)
        End If
    End Sub

    ''' <summary>
    ''' ListDictionary.Add throws on a duplicate key, so in the multi-key overloads the keys must
    ''' differ.
    ''' </summary>
    Public Sub LoadTemplate(ByVal outDom As XmlDocument, ByVal template As String, ByVal key1 As String, ByVal val1 As String)
        Dim lstSubstitution As New System.Collections.Specialized.ListDictionary
        Me.LoadTemplate(outDom, template)
        lstSubstitution.Add(key1, val1)
        Me.substitution(outDom, lstSubstitution)
    End Sub

    Public Sub LoadTemplate(ByVal outDom As XmlDocument, ByVal template As String, ByVal key1 As String, ByVal val1 As String, ByVal key2 As String, ByVal val2 As String)
        Dim lstSubstitution As New System.Collections.Specialized.ListDictionary
        Me.LoadTemplate(outDom, template)
        lstSubstitution.Add(key1, val1)
        lstSubstitution.Add(key2, val2)
        Me.substitution(outDom, lstSubstitution)
    End Sub

    Public Sub LoadTemplate(ByVal outDom As XmlDocument, ByVal template As String, ByVal key1 As String, ByVal val1 As String, ByVal key2 As String, ByVal val2 As String, ByVal key3 As String, ByVal val3 As String)
        Dim lstSubstitution As New System.Collections.Specialized.ListDictionary
        Me.LoadTemplate(outDom, template)
        lstSubstitution.Add(key1, val1)
        lstSubstitution.Add(key2, val2)
        lstSubstitution.Add(key3, val3)
        Me.substitution(outDom, lstSubstitution)
    End Sub

    ''' <summary>
    ''' Cache entries are keyed by the mapped physical path and dropped when the file changes. The
    ''' absolute expiry of 86,400,000 seconds is 1000 days, with no sliding expiry. The returned
    ''' document is the cached instance itself, so callers must copy it before changing it, as
    ''' LoadTemplate does.
    ''' </summary>
    Public Function GetTemplate(ByVal template As String) As XmlDocument
        Dim apath As String = CCO.Server.MapPath(template)
        Dim h As System.Web.HttpContext = CCO.Context
        Dim x As XmlDocument = h.Cache.Item(apath)
        If Not IsNothing(x) Then Return x
        x = CreateXMLDocument()
        x.Load(apath)
        h.Cache.Insert(apath, x, New System.Web.Caching.CacheDependency(apath), System.DateTime.Now.AddSeconds(86400000), System.TimeSpan.Zero, System.Web.Caching.CacheItemPriority.High, Nothing)
        CCO.Startup.Debuglog(apath, x)
        Return x
    End Function

    Public Overloads Sub substitution(ByVal document As XmlDocument, ByVal fcn As substvaluefcn2, ByVal cb As Object)
        Me.substitution(document.DocumentElement, fcn, cb)
    End Sub
    ''' <summary>
    ''' Replaces a whole value only when it matches a key exactly, and otherwise returns it
    ''' unchanged. For example, with {"$n": "Part"}, "$n" becomes "Part", but "x $n" stays as it is.
    ''' </summary>
    Public Function substviadictionary(ByVal key As String, ByVal cb As Object) As String
        Dim dictionary As System.Collections.IDictionary = cb
        If dictionary.Contains(key) Then
            Return CStr(dictionary.Item(key))
        Else
            Return key
        End If
    End Function
    Public Overloads Sub substitution(ByVal document As XmlDocument, ByVal table As System.Collections.IDictionary)
        Me.substitution(document.DocumentElement, AddressOf substviadictionary, table)
    End Sub
    ''' <summary>
    ''' Substitution callback: receives the current text and the caller's state object and returns
    ''' the replacement text.
    ''' </summary>
    Public Delegate Function substvaluefcn2(ByVal key As String, ByVal cb As Object) As String
    ''' <summary>
    ''' Depth-first walk over the element tree. Every attribute value is passed through fcn. Text is
    ''' rewritten only on elements that have children but no element children, so an empty element
    ''' is left untouched, and text mixed with child elements is never substituted.
    ''' </summary>
    Public Overloads Sub substitution(ByVal node As XmlElement, ByVal fcn As substvaluefcn2, ByVal cb As Object)
        Dim attrib As XmlAttribute
        Dim attribs As XmlAttributeCollection
        Dim children As XmlNode
        Dim ichild As Integer = 0
        If node.HasAttributes Then
            attribs = node.Attributes
            For Each attrib In attribs
                attrib.Value = fcn(attrib.Value, cb)
            Next
        End If
        If node.HasChildNodes Then
            Dim child As XmlElement
            ichild = 0
            For Each children In node.ChildNodes
                If TypeOf children Is XmlElement Then
                    ichild += 1
                    child = CType(children, XmlElement)
                    Me.substitution(child, fcn, cb)
                End If
            Next
            If ichild = 0 Then
                ' Assigning InnerText merges all the element's text, CDATA and comment children
                ' into one text node holding the substituted value.
                node.InnerText = fcn(node.InnerText, cb)
            End If
        End If
    End Sub

End Class
