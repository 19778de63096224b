' Stand-in for the client library's Item and Innovator classes (namespace Aras.IOM), written from their callers
' in src/ (CCTasks.vb, Log.vb) and for the method evaluator (stubs/IOME).
' An Item holds an XML document: either one <Item> to send, or the server's answer. apply()/applySQL send
' the AML through IServerConnection.CallAction ("ApplyItem" / "ApplySQL") and wrap the answer, which the
' server writes as /Envelope/Body/Result/Item... or as /Envelope/Body/Fault (faultcode, faultstring, detail),
' in a new Item.
' setProperty's 3-argument overload: its callers pass a condition ("in" with a quoted id list, CCTasks.vb:515;
' "eq", Log.vb:33), so the third argument is the property's condition attribute.
' getInnovator is not called by src/: it is how evaluated method code (stubs/IOME) reaches an Innovator.
Imports System.Collections.Generic
Imports System.Xml

Namespace Aras.IOM

    Public Class Item
        Private ReadOnly serverConnection As IServerConnection
        Private itemDom As XmlDocument
        ' The one item this object stands for (in itemDom), or Nothing for a result of several items or a fault.
        Private itemNode As XmlElement

        Public Sub New(ByVal serverConnection As IServerConnection)
            Me.serverConnection = serverConnection
            itemDom = New XmlDocument()
        End Sub

        Public Sub New(ByVal serverConnection As IServerConnection, ByVal itemTypeName As String, ByVal action As String)
            Me.New(serverConnection)
            itemDom.LoadXml("<Item/>")
            itemNode = itemDom.DocumentElement
            If itemTypeName <> "" Then itemNode.SetAttribute("type", itemTypeName)
            If action <> "" Then itemNode.SetAttribute("action", action)
        End Sub

        Public ReadOnly Property dom() As XmlDocument
            Get
                Return itemDom
            End Get
        End Property

        Friend ReadOnly Property node() As XmlElement
            Get
                Return itemNode
            End Get
        End Property

        ' Makes this Item stand for element (Nothing: for the whole document) of doc, without copying.
        Friend Sub setDom(ByVal doc As XmlDocument, ByVal element As XmlElement)
            itemDom = doc
            itemNode = element
        End Sub

        ' Takes doc as this Item's document: a bare <Item>, or a server answer holding exactly one Item, is that item.
        Private Sub setFromDocument(ByVal doc As XmlDocument)
            itemDom = doc
            itemNode = Nothing
            Dim root As XmlElement = doc.DocumentElement
            If root Is Nothing Then Return
            If root.Name = "Item" Then
                itemNode = root
                Return
            End If
            Dim result As XmlNode = doc.SelectSingleNode("/Envelope/Body/Result")
            If result IsNot Nothing Then
                Dim items As XmlNodeList = result.SelectNodes("Item")
                If items.Count = 1 Then itemNode = CType(items(0), XmlElement)
            End If
        End Sub

        Public Sub loadAML(ByVal aml As String)
            Dim doc As New XmlDocument()
            doc.LoadXml(aml)
            setFromDocument(doc)
        End Sub

        Friend Shared Function callAction(ByVal serverConnection As IServerConnection, ByVal actionName As String, ByVal inDom As XmlDocument) As Item
            Dim outDom As New XmlDocument()
            serverConnection.CallAction(actionName, inDom, outDom)
            Dim result As New Item(serverConnection)
            result.setFromDocument(outDom)
            Return result
        End Function

        Public Function apply() As Item
            ' A copy is sent: the server works on the document it is given.
            Dim request As New XmlDocument()
            Dim source As XmlElement = itemNode
            If source Is Nothing Then source = itemDom.DocumentElement
            If source IsNot Nothing Then request.AppendChild(request.ImportNode(source, True))
            Return callAction(serverConnection, "ApplyItem", request)
        End Function

        Public Function getInnovator() As Innovator
            Return New Innovator(serverConnection)
        End Function

        Private Function fault() As XmlElement
            Return CType(itemDom.SelectSingleNode("/Envelope/Body/Fault"), XmlElement)
        End Function

        Private Function faultText(ByVal name As String) As String
            Dim f As XmlElement = fault()
            If f Is Nothing Then Return ""
            Dim e As XmlNode = f.SelectSingleNode(name)
            If e Is Nothing Then Return ""
            Return e.InnerText
        End Function

        Public Function isError() As Boolean
            Return fault() IsNot Nothing
        End Function

        ' No items, or the fault the server gives for "nothing found" (faultcode 0).
        Public Function isEmpty() As Boolean
            If isError() Then Return faultText("faultcode") = "0"
            Return getItemCount() = 0
        End Function

        Public Function getErrorDetail() As String
            Return faultText("detail")
        End Function

        Public Function getErrorString() As String
            Return faultText("faultstring")
        End Function

        ' The items: this one, the Items of a server Result, or the elements found by getItemsByXPath.
        Private Function itemElements() As List(Of XmlElement)
            Dim list As New List(Of XmlElement)
            If itemNode IsNot Nothing Then
                list.Add(itemNode)
                Return list
            End If
            If isError() Then Return list
            Dim root As XmlElement = itemDom.DocumentElement
            If root Is Nothing Then Return list
            Dim result As XmlNode = itemDom.SelectSingleNode("/Envelope/Body/Result")
            If result IsNot Nothing Then
                For Each e As XmlElement In result.SelectNodes("Item")
                    list.Add(e)
                Next
            ElseIf root.Name = "Result" Then
                For Each n As XmlNode In root.ChildNodes
                    If TypeOf n Is XmlElement Then list.Add(CType(n, XmlElement))
                Next
            End If
            Return list
        End Function

        Public Function getItemCount() As Integer
            Return itemElements().Count
        End Function

        ' A copy of the index-th item in a document of its own; Nothing when there is no such item.
        Public Function getItemByIndex(ByVal index As Integer) As Item
            Dim list As List(Of XmlElement) = itemElements()
            If index < 0 OrElse index >= list.Count Then Return Nothing
            Dim doc As New XmlDocument()
            Dim element As XmlElement = CType(doc.AppendChild(doc.ImportNode(list(index), True)), XmlElement)
            Dim result As New Item(serverConnection)
            result.setDom(doc, element)
            Return result
        End Function

        ' The elements xpath selects in this Item's document, copied as the items of a new Item.
        Public Function getItemsByXPath(ByVal xpath As String) As Item
            Dim doc As New XmlDocument()
            Dim root As XmlNode = doc.AppendChild(doc.CreateElement("Result"))
            For Each n As XmlNode In itemDom.SelectNodes(xpath)
                If TypeOf n Is XmlElement Then root.AppendChild(doc.ImportNode(n, True))
            Next
            Dim result As New Item(serverConnection)
            result.setDom(doc, Nothing)
            Return result
        End Function

        Public Function getID() As String
            If itemNode Is Nothing Then Return ""
            If itemNode.HasAttribute("id") Then Return itemNode.GetAttribute("id")
            Return getProperty("id", "")
        End Function

        Private Function propertyElement(ByVal name As String) As XmlElement
            If itemNode Is Nothing Then Return Nothing
            For Each n As XmlNode In itemNode.ChildNodes
                If TypeOf n Is XmlElement AndAlso n.Name = name Then Return CType(n, XmlElement)
            Next
            Return Nothing
        End Function

        ' The property's text (for a property holding an <Item>, that item's id); Nothing when absent.
        Public Function getProperty(ByVal name As String) As String
            Dim p As XmlElement = propertyElement(name)
            If p Is Nothing Then Return Nothing
            Dim inner As XmlElement = CType(p.SelectSingleNode("Item"), XmlElement)
            If inner IsNot Nothing Then Return inner.GetAttribute("id")
            Return p.InnerText
        End Function

        Public Function getProperty(ByVal name As String, ByVal defaultValue As String) As String
            Dim value As String = getProperty(name)
            If value Is Nothing Then Return defaultValue
            Return value
        End Function

        Private Function singleNode() As XmlElement
            If itemNode Is Nothing Then Throw New InvalidOperationException("The Item is not a single item.")
            Return itemNode
        End Function

        Private Function makeProperty(ByVal name As String) As XmlElement
            Dim p As XmlElement = propertyElement(name)
            If p Is Nothing Then p = CType(singleNode().AppendChild(itemDom.CreateElement(name)), XmlElement)
            Return p
        End Function

        Public Sub setProperty(ByVal name As String, ByVal value As String)
            Dim p As XmlElement = makeProperty(name)
            p.InnerText = If(value, "")
        End Sub

        Public Sub setProperty(ByVal name As String, ByVal value As String, ByVal condition As String)
            setProperty(name, value)
            setPropertyAttribute(name, "condition", condition)
        End Sub

        Public Sub setPropertyAttribute(ByVal propertyName As String, ByVal attributeName As String, ByVal value As String)
            makeProperty(propertyName).SetAttribute(attributeName, value)
        End Sub

        Public Function getAttribute(ByVal name As String) As String
            If itemNode Is Nothing OrElse Not itemNode.HasAttribute(name) Then Return Nothing
            Return itemNode.GetAttribute(name)
        End Function

        Public Sub setAttribute(ByVal name As String, ByVal value As String)
            singleNode().SetAttribute(name, value)
        End Sub
    End Class

    Public Class Innovator
        Private ReadOnly serverConnection As IServerConnection

        Public Sub New(ByVal serverConnection As IServerConnection)
            Me.serverConnection = serverConnection
        End Sub

        Public Function newItem(ByVal itemTypeName As String, ByVal action As String) As Item
            Return New Item(serverConnection, itemTypeName, action)
        End Function

        Public Function applySQL(ByVal sql As String) As Item
            Dim inDom As New XmlDocument()
            inDom.AppendChild(inDom.CreateElement("sql")).InnerText = sql
            Return Item.callAction(serverConnection, "ApplySQL", inDom)
        End Function
    End Class

End Namespace
