Option Strict Off
Option Explicit On

Imports Aras.IOM
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Collections
Imports System.Text.RegularExpressions
Imports System.Web.HttpUtility

''' <summary>
''' Produces the markup behind item grids, relationship tables, the main tree, parameter grids and
''' relationship tabbars. Each public method reads its parameters from inDom and looks up metadata
''' in the cache and database. It then writes its result into outDom, or calls SetErrorMessage with
''' a numbered code and returns early.
''' </summary>
Public Class GetItemGrid
    Inherits CCProxy

    ''' <summary>
    ''' Background colour added to the per-column row background list in GenerateRelationshipsTable
    ''' for columns that come from the related item type (is_related = '1').
    ''' </summary>
    Private Const RELATEDBG As String = "#ffffff"
    ''' <summary>
    ''' Background colour added to the same list for columns that belong to the relationship type
    ''' itself (is_related = '0').
    ''' </summary>
    Private Const DESCBY_BG As String = "#f3f3f3"
    Private Const DEFAULT_FONT_FAMILY As String = "Dialog"
    Private Const DEFAULT_FONT_STYLE As String = "normal"
    Private Const DEFAULT_FONT_SIZE As String = "12"
    ''' <summary>
    ''' Joins family, style and size with hyphens, giving "Dialog-normal-12". This is the same
    ''' hyphenated form the configurable-grid XSLT builds for its font attribute.
    ''' </summary>
    Private Const DEFAULT_FONT As String = DEFAULT_FONT_FAMILY & "-" & DEFAULT_FONT_STYLE & "-" & DEFAULT_FONT_SIZE

    ''' <summary>
    ''' Hands the call context to CCProxy. The cache, database, error lookup and XML helpers used
    ''' below are reached through the base class.
    ''' </summary>
    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

    ''' <summary>
    ''' Fetches one page of relationship items of one relationship type for a source item, filtered
    ''' by optional criteria, and returns the raw result envelope. When the relationship type has a
    ''' related item type, a second request fetches the related items. Each related item is then
    ''' nested inside its row's related_id element, so the client receives full related items
    ''' instead of bare ids.
    ''' </summary>
    Public Sub PopulateRelationshipsGrid(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim propNodeList As XmlNodeList

        Dim strTableID As String
        Dim strTableType As String

        Dim lPageSize As Long
        Dim lPage As Long

        Dim requestDOM As XmlDocument
        Dim strSrcRelTypeID As String
        Dim strTypeRowID As String
        Dim strTypeRowType As String
        Dim strTypeName As String
        Dim strRelTypeID As String
        Dim strRelTypeTable As String
        Dim strRelTypeName As String

        Dim relationshipTypeRow As XmlElement
        Dim bOnlyDefaultCriteria As Boolean

        Dim mainItemRequestDOM As XmlDocument
        Dim mainItemResponseDOM As XmlDocument

        Dim XMLCurrentPath As XmlElement
        Dim relatedItemElement As XmlElement
        Dim criteriaNode As XmlElement

        Dim errorMessage As String
        Dim detailedErrorMessage As String

        Dim tableElement As XmlElement
        ' The request must contain a table element. Its itemID, type and relTypeID children supply
        ' the source item id, the source item type and the relationship type id. Each value is an
        ' empty string when the child is absent.
        tableElement = CType(inDom.SelectSingleNode("//table"), XmlElement)
        Dim itemIDElement As XmlElement = CType(tableElement.SelectSingleNode("itemID"), XmlElement)
        If IsNothing(itemIDElement) Then
            strTableID = ""
        Else
            strTableID = itemIDElement.InnerText
        End If
        itemIDElement = CType(tableElement.SelectSingleNode("type"), XmlElement)
        If IsNothing(itemIDElement) Then
            strTableType = ""
        Else
            strTableType = itemIDElement.InnerText
        End If
        itemIDElement = CType(tableElement.SelectSingleNode("relTypeID"), XmlElement)
        If IsNothing(itemIDElement) Then
            strSrcRelTypeID = ""
        Else
            strSrcRelTypeID = itemIDElement.InnerText
        End If
        ' All three values are required, and any empty one ends the call with error code 1 before
        ' the cache or the server is touched.
        If strTableType = "" Or strTableID = "" Or strSrcRelTypeID = "" Then
            errorMessage = CCO.ErrorLookup.Lookup("PopulateRelationshipsGrid_WrongParameters")
            SetErrorMessage(outDom, 1, errorMessage, "Wrong parameters")
            Return
        End If

        ' The cached row describes the relationship type. relationship_id is the relationship item
        ' type, used as the grid's own row type. related_id is the related item type, and it is
        ' empty when the relationship has no related item. The two instance_data values are mapped
        ' to physical table names.
        relationshipTypeRow = CCO.Cache.GetRelTypeFromCache(strSrcRelTypeID, "id")
        If relationshipTypeRow Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("PopulateRelationshipsGrid_InternalError")
            SetErrorMessage(outDom, 2, errorMessage, "Cache does not contain RelationshipType " + strSrcRelTypeID)
            Return
        End If
        strRelTypeID = relationshipTypeRow.GetAttribute("relationship_id")
        strRelTypeName = relationshipTypeRow.GetAttribute("name")
        strRelTypeTable = InnDatabase.GetTableName(relationshipTypeRow.GetAttribute("instance_data"))
        strTypeRowID = relationshipTypeRow.GetAttribute("related_id")
        strTypeRowType = InnDatabase.GetTableName(relationshipTypeRow.GetAttribute("related_instance_data"))
        strTypeName = relationshipTypeRow.GetAttribute("related_itemtype_name")

        ' Paging defaults to -1 for both values when pagesize or page is absent. Otherwise CLng
        ' converts the text, so pagesize 25 and page 2 request the second block of 25 rows.
        ' Non-numeric text makes CLng throw.
        lPageSize = -1
        lPage = -1
        itemIDElement = CType(tableElement.SelectSingleNode("pagesize"), XmlElement)
        If Not IsNothing(itemIDElement) Then
            lPageSize = CLng(itemIDElement.InnerText)
        End If
        itemIDElement = CType(tableElement.SelectSingleNode("page"), XmlElement)
        If Not IsNothing(itemIDElement) Then
            lPage = CLng(itemIDElement.InnerText)
        End If

        mainItemRequestDOM = CreateXMLDocument()
        mainItemResponseDOM = CreateXMLDocument()
        requestDOM = CreateXMLDocument()

        ' relas_only='1' asks the server for the relationships of the source item, and
        ' related_expand='0' keeps related items unexpanded. Type and id are set afterwards with
        ' SetAttribute, so characters such as quotes in them are escaped by the DOM instead of
        ' breaking the literal markup.
        mainItemRequestDOM.LoadXml("<Item type='' id='' " & _
                                    "action='get' relas_only='1'> <Relationships> " & _
                                    " <Item type='" & strRelTypeName & "' related_expand='0' " & _
                                    "        pagesize='" & lPageSize & "' page='" & lPage & "' /> </Relationships></Item>")
        mainItemRequestDOM.DocumentElement.SetAttribute("type", strTableType)
        mainItemRequestDOM.DocumentElement.SetAttribute("id", strTableID)
        mainItemResponseDOM.LoadXml("<Empty />")
        ' The nested relationship Item is the element that receives criteria meant for the
        ' relationship row itself.
        XMLCurrentPath = CType(mainItemRequestDOM.SelectSingleNode("/Item/Relationships/Item"), XmlElement)
        relatedItemElement = Nothing

        ' With a related item type present, an empty related_id/Item pair is added so that
        ' criteria on the related item's properties have somewhere to go. It is removed again
        ' below if no such criteria arrive.
        If strTypeRowID <> "" Then
            criteriaNode = CType(XMLCurrentPath.AppendChild(mainItemRequestDOM.CreateElement("related_id")), XmlElement)
            relatedItemElement = CType(criteriaNode.AppendChild(mainItemRequestDOM.CreateElement("Item")), XmlElement)
        End If

        Dim criteriaNodes As XmlNodeList
        criteriaNodes = tableElement.SelectNodes("criteria/*")
        bOnlyDefaultCriteria = True
        ' Each criteria child is named as a property name plus a two-character suffix whose last
        ' letter picks the target. For example, "name_R": the last letter R sends the value to the
        ' related Item, and Left(name, Len - 2) yields "name". A "D" suffix targets the
        ' relationship row. A name ending in neither letter reuses whatever criteriaNode last
        ' pointed to.
        For Each criteriaItemNode As XmlElement In criteriaNodes
            Dim propName As String
            Dim suffix As String
            Dim criteriaPropName As String
            Dim condition As String

            criteriaPropName = criteriaItemNode.LocalName
            suffix = Right(criteriaPropName, 1)
            propName = Left(criteriaPropName, Len(criteriaPropName) - 2)
            If suffix = "D" Then
                criteriaNode = XMLCurrentPath
            ElseIf suffix = "R" Then
                criteriaNode = relatedItemElement
                bOnlyDefaultCriteria = False
            End If
            SetItemProperty(criteriaNode, propName, criteriaItemNode.InnerText)

            ' A condition attribute on the criteria element, for example condition='like', is
            ' copied onto the property element just written so that the server applies that
            ' comparison.
            condition = criteriaItemNode.GetAttribute("condition")
            If condition <> "" Then
                CType(criteriaNode.SelectSingleNode(propName), XmlElement).SetAttribute("condition", condition)
            End If
        Next criteriaItemNode
        ' When every criterion targeted the relationship row, the whole related_id wrapper (the
        ' parent of the empty Item) is removed. This keeps an empty related-item criterion out of
        ' the query.
        If bOnlyDefaultCriteria And (Not IsNothing(relatedItemElement)) Then
            XMLCurrentPath.RemoveChild(relatedItemElement.ParentNode)
        End If
        GetItem(mainItemRequestDOM, mainItemResponseDOM)
        ' A fault from the relationship query ends the call with error code 4. The message
        ' includes the relationship type name and the fault details.
        If HasFault(mainItemResponseDOM, True) Then
            detailedErrorMessage = CCO.ErrorLookup.Lookup("PopulateRelationshipsGrid_GetItemFailed", strRelTypeName, GetFaultDetails(mainItemResponseDOM))
            SetErrorMessage(outDom, 4, detailedErrorMessage, GetFaultString(mainItemResponseDOM))
            Return
        End If
        ' Only Items of the relationship type directly under the SOAP Result are kept. These are
        ' the rows that may receive inlined related items below.
        propNodeList = mainItemResponseDOM.SelectNodes("/Envelope/Body/Result/Item[@type='" & strRelTypeName & "']")
        ' Instead of one request per row, a single request fetches every item of the related type
        ' linked to the source item through the relationship table. Each row then looks up its own
        ' match by id.
        If Not (strTypeRowID = "") And propNodeList.Count > 0 Then
            mainItemRequestDOM.LoadXml("<Item type='" & strTypeName & _
                               "' action='get' source_id='' " & _
                               "relationship_type='" & strRelTypeTable & "' />")
            mainItemRequestDOM.DocumentElement.SetAttribute("source_id", strTableID)
            requestDOM.LoadXml("<Empty />")

            ' A fault in this second response is not checked here. If it faults, the id lookups
            ' below find nothing and the rows keep their plain related_id values.
            GetItem(mainItemRequestDOM, requestDOM)

            For Each relationshipItemRow As XmlElement In propNodeList
                Dim relatedID As String
                relatedID = GetItemProperty(relationshipItemRow, "related_id")
                If relatedID <> "" Then
                    ' For a row whose related_id holds the id "X", the matching related Item with
                    ' @id='X' is looked up in the second response.
                    itemIDElement = CType(relationshipItemRow.SelectSingleNode("related_id"), XmlElement)
                    If Not IsNothing(itemIDElement) Then
                        Dim relatedItemElm As XmlElement
                        relatedItemElm = CType(requestDOM.SelectSingleNode("//Result/Item[@type='" + strTypeName + "' and @id='" + relatedID + "']"), XmlElement)

                        If Not IsNothing(relatedItemElm) Then
                            ' The text value is blanked and the full related Item is appended in
                            ' its place, turning <related_id>X</related_id> into <related_id><Item
                            ' id='X' ...>...</Item></related_id>. ImportNode is required because
                            ' the Item belongs to requestDOM, not to the response document.
                            SetItemProperty(relationshipItemRow, "related_id", "")
                            itemIDElement.AppendChild(itemIDElement.OwnerDocument.ImportNode(relatedItemElm, True))
                        End If
                    End If
                End If
            Next relationshipItemRow

        End If
        ' outDom takes the whole response envelope, including the inlined related items and
        ' whatever paging attributes the server returned.
        outDom.LoadXml(mainItemResponseDOM.OuterXml)
    End Sub

    ''' <summary>
    ''' Renders one HTML table per relationship type of an item type. For each cached relationship
    ''' type it calls PopulateRelationshipsTable with a request copy that names that type. It
    ''' collects the resulting HTML text as CDATA sections under a tables element.
    ''' </summary>
    Public Sub PopulateRelationshipsTables(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim strTypeID As String
        Dim tempDOM As XmlDocument
        Dim newInDomXML As String
        Dim relationshipTypeItem As XmlElement
        Dim newResultDOM As XmlDocument
        Dim relTypeRows As IEnumerable
        Dim resultsNode As XmlNode
        Dim tableNode As XmlNode
        Dim XMLCurrentPath As XmlNode
        Dim errorMessage As String
        Dim tablesElement As XmlElement

        ' The tables container is created in outDom before any validation, so an error written
        ' later sits beside an empty container.
        Dim resultBorders As XmlElement = MakeBorders(outDom)
        tablesElement = CType(resultBorders.AppendChild(outDom.CreateElement("tables")), XmlElement)
        tempDOM = CreateXMLDocument()
        newResultDOM = CreateXMLDocument()
        ' The original request is serialised once, and each iteration reloads it into tempDOM.
        ' Without this, relTypeID elements would pile up in one document, and SelectSingleNode in
        ' PopulateRelationshipsTable would keep reading the first of them.
        newInDomXML = inDom.OuterXml
        tableNode = inDom.SelectSingleNode("//table")
        resultsNode = MakeBorders(newResultDOM)
        resultsNode = resultsNode.AppendChild(newResultDOM.CreateElement("tables"))
        ' The table's type text is an item type name, which is why the cache is searched by "name"
        ' rather than by id.
        strTypeID = tableNode.SelectSingleNode("type").InnerText

        relationshipTypeItem = GetItemTypeFromCache(strTypeID, "name")
        If relationshipTypeItem Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("PopulateRelationshipsTables_InternalError")
            SetErrorMessage(outDom, 1, errorMessage, "Cache does not contain ItemType " + strTypeID + ".")
            Return
        End If
        ' Yields the cached relationship type elements of the item type. Their id attributes
        ' become the relTypeID values passed down.
        relTypeRows = CCO.Cache.GetRelListFromCache(relationshipTypeItem.GetAttribute("id"), False)
        For Each relTypeElm As XmlElement In relTypeRows
            tempDOM.LoadXml(newInDomXML)
            tableNode = tempDOM.SelectSingleNode("//table")
            XMLCurrentPath = tableNode.AppendChild(tempDOM.CreateElement("relTypeID"))
            XMLCurrentPath.InnerText = relTypeElm.GetAttribute("id")
            ' newResultDOM is shared by all iterations. The first relationship type that produces
            ' a fault stops the loop and copies its fault details and fault string into outDom's
            ' error.
            PopulateRelationshipsTable(tempDOM, newResultDOM)
            If HasFault(newResultDOM, False) Then
                SetErrorMessage(outDom, 1, GetFaultDetails(newResultDOM), GetFaultString(newResultDOM))
                Return
            End If
            ' PopulateRelationshipsTable emits its HTML as several CDATA sections under Result.
            ' InnerText concatenates them into one table string, which is stored here as a single
            ' CDATA section.
            tableNode = newResultDOM.SelectSingleNode("//Result")
            tablesElement.AppendChild(outDom.CreateCDataSection(tableNode.InnerText))
        Next
    End Sub

    ''' <summary>
    ''' Builds a read-only HTML table for one relationship type as a sequence of CDATA text
    ''' sections. The header comes from an SQL query over property definitions. The rows come from a
    ''' GetItem of the relationships with related items nested in. Each cell is formatted by the
    ''' property's data type: item keyed names, list labels, checkboxes, rounded floats, images.
    ''' </summary>
    Public Sub PopulateRelationshipsTable(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Every GridApplet branch in this method depends on this value. With "HtmlTable", only the
        ' HTML branches produce output.
        Dim method As String = "HtmlTable"

        Dim srcRelationshipTypeID As String
        Dim srcItemID As String
        Dim srcItemType As String

        Dim relationshipTypeElement As XmlElement

        Dim idx As Integer

        Dim errorMessage As String
        Dim detailedErrorMessage As String

        Dim lPageSize As Long
        Dim lPage As Long
        Dim lockedByPattern As String
        Dim discoveredProps As Hashtable
        Dim fieldInfoRow() As String

        Dim relTableList As String
        Dim pattern As Regex
        Dim resultTypeName As String

        Dim gridBorders As XmlNode
        Dim tableNode As XmlNode

        Dim strRelTypeID As String
        Dim strRelTypeName As String
        Dim strRelTypeTable As String
        Dim strRelatedTypeID As String
        Dim strRelatedTypeTable As String
        Dim strRelatedTypeName As String
        Dim grid_view As String
        Dim itemTypeElement As XmlElement

        Dim relItemTypes As XmlDocument

        Dim strRowID As String

        Dim itemIDElement As XmlNode
        Dim relatedItemElm As XmlElement
        Dim relRowID As String
        Dim relTypeItem As XmlElement
        Dim valuesContainer As XmlElement
        Dim listContainer As XmlElement
        Dim guid As String
        Dim fieldName As String
        Dim label As String
        Dim type As String
        Dim typeSource As String

        Dim fieldIsRelationship As String
        Dim relativePropsTable As String
        Dim colProps As StringBuilder
        Dim tableLevels As String
        Dim cmd1 As String
        Dim ds As InnovatorDataSet
        Dim j As Integer
        Dim columnWidth As String
        Dim CurrentFieldName As String

        ' The same three table parameters as in PopulateRelationshipsGrid are read here. An empty
        ' value gives error code 1, and a relationship type missing from the cache gives error
        ' code 2.
        tableNode = inDom.SelectSingleNode("//table")
        itemIDElement = tableNode.SelectSingleNode("itemID")
        If IsNothing(itemIDElement) Then
            srcItemID = ""
        Else
            srcItemID = itemIDElement.InnerText
        End If
        itemIDElement = tableNode.SelectSingleNode("type")
        If IsNothing(itemIDElement) Then
            srcItemType = ""
        Else
            srcItemType = itemIDElement.InnerText
        End If
        itemIDElement = tableNode.SelectSingleNode("relTypeID")
        If IsNothing(itemIDElement) Then
            srcRelationshipTypeID = ""
        Else
            srcRelationshipTypeID = itemIDElement.InnerText
        End If

        If srcItemType = "" Or srcItemID = "" Or srcRelationshipTypeID = "" Then
            errorMessage = CCO.ErrorLookup.Lookup("PopulateRelationshipsTables_WrongParameters")
            SetErrorMessage(outDom, 1, errorMessage, "Wrong parameters")
            Return
        End If
        relationshipTypeElement = CCO.Cache.GetRelTypeFromCache(srcRelationshipTypeID, "id")
        If relationshipTypeElement Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("PopulateRelationshipsTables_InternalError")
            SetErrorMessage(outDom, 2, errorMessage, "Cache does not contain RelationshipType " + srcRelationshipTypeID)
            Return
        End If
        strRelTypeID = relationshipTypeElement.GetAttribute("relationship_id")
        strRelTypeName = relationshipTypeElement.GetAttribute("name")
        strRelTypeTable = InnDatabase.GetTableName(relationshipTypeElement.GetAttribute("instance_data"))
        strRelatedTypeID = relationshipTypeElement.GetAttribute("related_id")
        strRelatedTypeTable = InnDatabase.GetTableName(relationshipTypeElement.GetAttribute("related_instance_data"))
        strRelatedTypeName = relationshipTypeElement.GetAttribute("related_itemtype_name")
        ' grid_view decides where the relationship's own columns sort relative to the related
        ' item's columns, whose priority is fixed at 2. "intermix" gives 2, so both sets
        ' interleave by sort_order. "left" gives 3, so own columns follow the related ones. Any
        ' other value gives 1, so own columns come first.
        grid_view = relationshipTypeElement.GetAttribute("grid_view")
        If grid_view = "" Then
            grid_view = "left"
        End If
        gridBorders = MakeBorders(outDom)
        If method = "GridApplet" Then
            gridBorders = gridBorders.AppendChild(outDom.CreateElement("SCRIPT"))
        Else
            ' The table opening is emitted as its own CDATA section. Header and data rows follow
            ' as further sections, and the closing tag is emitted at the end of the method.
            gridBorders.AppendChild(outDom.CreateCDataSection("<table border='1' cellspacing='0' fwidth='800px'>"))
        End If
        ' The two-character pairs are listed before the single characters, so "a\r\nb" is treated
        ' as one break, not two. In the replacement "\n" is literal text, because the regex
        ' replacement syntax only interprets $, so each break becomes a backslash followed by n.
        pattern = New Regex("\r\n|\n\r|\n|\r", RegexOptions.IgnoreCase Or RegexOptions.ECMAScript)

        If grid_view = "intermix" Then
            tableLevels = "2"
        ElseIf grid_view = "left" Then
            tableLevels = "3"
        Else
            tableLevels = "1"
        End If

        idx = 0

        Dim cn As InnovatorDatabase = Me.InnDatabase

        colProps = New StringBuilder
        ' With a related item type, index 0 is reserved for the lock-icon column. Property columns
        ' therefore start at idx 1, both in discoveredProps and in the row loop.
        If strRelatedTypeID <> "" Then
            idx = idx + 1
            If method = "GridApplet" Then
                colProps.Append("propsArr[0]=new Object();")
                colProps.Append("propsArr[0].name='L';propsArr[0].DRL='L';")
                colProps.Append("propsArr[0].data_type='';propsArr[0].data_source='';")
                colProps.Append(vbCrLf)
            End If

            ' The union returns visible properties of the relationship type (is_related '0',
            ' priority tableLevels) and of the related item type (is_related '1', priority 2).
            ' Missing labels fall back to the name, widths to 120, and sort orders to 1000000 so
            ' that unordered properties sort last. sqlNull() supplies the database's
            ' null-coalescing function, and ids have their quotes doubled.
            cmd1 = " SELECT * FROM (   SELECT name, id, " & sqlNull() & "(label,name) label, " & _
                   "    '0' is_related, " & sqlNull() & "(column_width,'120') column_width, " & _
                   "    " & sqlNull() & "(data_type,' ') d_type, " & sqlNull() & "(data_source,' ') d_source, is_hidden2, " & _
                   "    " & sqlNull() & "(sort_order,1000000) s_order, " & tableLevels & " priority" & _
                   "    FROM " & InnDatabase.GetTableName("PROPERTY") & _
                   "   WHERE source_id='" & Replace(strRelTypeID, "'", "''") & "'" & _
                   "    UNION" & _
                   "    SELECT name, id, " & sqlNull() & "(label,name) label, " & _
                   "    '1' is_related, " & sqlNull() & "(column_width,'120') column_width, " & _
                   "    " & sqlNull() & "(data_type,' ') d_type, " & sqlNull() & "(data_source,' ') d_source, is_hidden2, " & _
                   "    " & sqlNull() & "(sort_order,1000000) s_order, 2 priority" & _
                   "    FROM " & InnDatabase.GetTableName("PROPERTY") & _
                   "   WHERE source_id='" & Replace(strRelatedTypeID, "'", "''") & "'" & _
                   ") tmp " & _
                   " WHERE " & sqlNull() & "(is_hidden2,'0')='0' " & _
                   " ORDER BY priority, s_order, name"
        Else
            ' Without a related item type only the relationship type's own properties are listed,
            ' ordered by sort_order and name. This branch names the table PROPERTY directly.
            cmd1 = " SELECT * FROM (   SELECT name, id, " & sqlNull() & "(label,name) label, " & _
                   "    '0' is_related, " & sqlNull() & "(column_width,'120') column_width, " & _
                   "    " & sqlNull() & "(data_type,' ') d_type, " & sqlNull() & "(data_source,' ') d_source, is_hidden2, " & _
                   "    " & sqlNull() & "(sort_order,1000000) s_order" & _
                   "   from PROPERTY" & _
                   "    WHERE source_id='" & Replace(strRelTypeID, "'", "''") & "'" & _
                   ") tmp " & _
                   " WHERE " & sqlNull() & "(is_hidden2,'0')='0' " & _
                   " ORDER BY s_order, name"
        End If
        ds = cn.ExecuteSelect(cmd1)
        If method = "HtmlTable" Then
            ' In HTML mode the builder is cleared, and the header row starts with a blank cell
            ' above the lock column only when that column exists.
            colProps.Remove(0, colProps.Length)
            If strRelatedTypeID <> "" Then
                colProps.Append("<tr><th>&nbsp;</th>")
            Else
                colProps.Append("<tr>")
            End If
        End If
        ' discoveredProps maps each column index to an array of name, property id, "R"/"D", data
        ' type, data source, target item type name and target table. The row loop reads it back by
        ' the same index, so the two must stay aligned.
        discoveredProps = New Hashtable
        While Not ds.Eof
            fieldName = ds("name")
            guid = ds("id")
            ' The query returns a single space for a missing data type or source, so Trim turns
            ' both into empty strings.
            type = Trim(CStr(ds("d_type")))
            typeSource = Trim(CStr(ds("d_source")))
            resultTypeName = ""
            relTableList = ""
            label = ds("label")
            columnWidth = ds("column_width")
            fieldIsRelationship = IIf(CStr(ds("is_related")) = "1", "R", "D")
            ' For item-typed properties with a source, the target item type's name and table are
            ' resolved now. A source missing from the cache aborts with error code 3, and the open
            ' dataset is closed before returning.
            If type = "item" And Not typeSource = "" Then
                itemTypeElement = Me.GetItemTypeFromCache(typeSource, "id")
                If itemTypeElement Is Nothing Then
                    detailedErrorMessage = CCO.ErrorLookup.Lookup("PopulateRelationshipsTable_ItemTypeWithIDNotFound", typeSource)
                    SetErrorMessage(outDom, 3, detailedErrorMessage, "GetItemTypeFromCache of " & typeSource & " returned Nothing")
                    ds.Close()
                    Return
                End If
                resultTypeName = itemTypeElement.GetAttribute("name")
                relTableList = InnDatabase.GetTableName(itemTypeElement.GetAttribute("instance_data"))
            End If
            ' Hashtable.Add throws on a duplicate key. idx rises by one per row, so each key is
            ' new.
            discoveredProps.Add(idx, New String() {fieldName, guid, fieldIsRelationship, type, typeSource, resultTypeName, relTableList})
            If method = "GridApplet" Then
                colProps.Append("propsArr[")
                colProps.Append(CStr(idx))
                colProps.Append("]=new Object();")
                colProps.Append("propsArr[")
                colProps.Append(CStr(idx))
                colProps.Append("].name='")
                colProps.Append(fieldName)
                colProps.Append("';")
                colProps.Append("propsArr[")
                colProps.Append(CStr(idx))
                colProps.Append("].DRL='")
                colProps.Append(fieldIsRelationship)
                colProps.Append("';")
                colProps.Append("propsArr[")
                colProps.Append(CStr(idx))
                colProps.Append("].data_type='")
                colProps.Append(type)
                colProps.Append("';")
                colProps.Append("propsArr[")
                colProps.Append(CStr(idx))
                colProps.Append("].data_source='")
                colProps.Append(typeSource)
                colProps.Append("';")
                colProps.Append(vbCrLf)
            Else
                ' Each header cell takes its width from column_width, which defaults to 120 in the
                ' query, and shows the property label.
                colProps.Append("<th width='")
                colProps.Append(columnWidth)
                colProps.Append("'>")
                colProps.Append(label)
                colProps.Append("</th>")
            End If
            idx = idx + 1
            ds.MoveNext()
        End While

        ds.Close()
        If method = "GridApplet" Then
            If strRelatedTypeID <> "" Then
                colProps.Append("hasRelated=true;")
                colProps.Append(vbCrLf)
            End If

            colProps.Append("for(var r in rowsTxt) delete rowsTxt[r];")
            colProps.Append("for(var r in rowsBgs) delete rowsBgs[r];")
            colProps.Append("for(var r in rowsData) delete rowsData[r];")
            colProps.Append("for(var r in rowsFonts) delete rowsFonts[r];")
            colProps.Append("for(var r in rowsVals) delete rowsVals[r];")
            colProps.Append("for(var r in rowsLinks) delete rowsLinks[r];")
            colProps.Append("for(var r in rowsColors) delete rowsColors[r];")
            colProps.Append(vbCrLf)
        Else
            colProps.Append("</tr>")
        End If
        ' The header row goes out as its own CDATA section. The builder is then emptied so that
        ' each data row can be assembled and emitted the same way.
        gridBorders.AppendChild(outDom.CreateCDataSection(colProps.ToString))
        colProps.Remove(0, colProps.Length)

        ' Paging is read exactly as in PopulateRelationshipsGrid, with -1 meaning not supplied.
        lPageSize = -1
        lPage = -1
        itemIDElement = tableNode.SelectSingleNode("pagesize")
        If Not IsNothing(itemIDElement) Then
            lPageSize = CLng(itemIDElement.InnerText)
        End If
        itemIDElement = tableNode.SelectSingleNode("page")
        If Not IsNothing(itemIDElement) Then
            lPage = CLng(itemIDElement.InnerText)
        End If

        Dim relationshipItemDOM As XmlDocument
        Dim relationshipsDOM As XmlDocument
        Dim relItemNodes As XmlNodeList

        relationshipItemDOM = CreateXMLDocument()
        relationshipsDOM = CreateXMLDocument()
        relItemTypes = CreateXMLDocument()

        ' The same relationship query as PopulateRelationshipsGrid, without criteria. Its fault
        ' ends the call with error code 4.
        relationshipItemDOM.LoadXml("<Item type='' id='' " & _
                                    "action='get' relas_only='1'> <Relationships> " & _
                                    " <Item type='" & strRelTypeName & "' related_expand='0' " & _
                                    "        pagesize='" & lPageSize & "' page='" & lPage & "' /> </Relationships></Item>")
        relationshipItemDOM.DocumentElement.SetAttribute("type", srcItemType)
        relationshipItemDOM.DocumentElement.SetAttribute("id", srcItemID)
        relationshipsDOM.LoadXml("<Empty />")

        GetItem(relationshipItemDOM, relationshipsDOM)
        If HasFault(relationshipsDOM, True) Then
            detailedErrorMessage = CCO.ErrorLookup.Lookup("PopulateRelationshipsTable_GetOfSpecificItemTypeFailed", strRelTypeName, GetFaultDetails(relationshipsDOM))
            SetErrorMessage(outDom, 4, detailedErrorMessage, GetFaultString(relationshipsDOM))
            Return
        End If
        relItemNodes = relationshipsDOM.SelectNodes("/Envelope/Body/Result/Item[@type='" & strRelTypeName & "']")
        ' Related items are fetched in one request and nested into each row's related_id, as in
        ' PopulateRelationshipsGrid. Here a missing related item means the row's "R" columns
        ' render empty.
        If Not (strRelatedTypeID = "") And relItemNodes.Count > 0 Then
            relationshipItemDOM.LoadXml("<Item type='" & strRelatedTypeName & _
                               "' action='get' source_id='' " & _
                               "relationship_type='" & strRelTypeTable & "' />")
            relationshipItemDOM.DocumentElement.SetAttribute("source_id", srcItemID)
            relItemTypes.LoadXml("<Empty />")

            GetItem(relationshipItemDOM, relItemTypes)

            For Each relationshipItemRow As XmlElement In relItemNodes
                relRowID = GetItemProperty(relationshipItemRow, "related_id")
                If relRowID <> "" Then
                    itemIDElement = relationshipItemRow.SelectSingleNode("related_id")
                    If Not IsNothing(itemIDElement) Then
                        relTypeItem = CType(relItemTypes.SelectSingleNode("//Result/Item[@type='" + strRelatedTypeName + "' and @id='" + relRowID + "']"), XmlElement)

                        If Not IsNothing(relTypeItem) Then
                            SetItemProperty(relationshipItemRow, "related_id", "")
                            itemIDElement.AppendChild(itemIDElement.OwnerDocument.ImportNode(relTypeItem, True))
                        End If
                    End If
                End If
            Next relationshipItemRow
        End If

        ' j is the first discoveredProps index rendered for this row. It becomes 1 when the lock
        ' cell is written, matching the reserved index 0.
        For Each relationshipItemRow As XmlElement In relItemNodes
            j = 0
            strRowID = GetItemProperty(relationshipItemRow, "id")
            relatedItemElm = CType(relationshipItemRow.SelectSingleNode("related_id/Item"), XmlElement)
            ' When there is no related item type, related_instance_data is empty, so
            ' strRelatedTypeTable equals GetTableName("") and no lock cell is written. This
            ' matches the header, which has no blank first cell in that case.
            If strRelatedTypeTable <> InnDatabase.GetTableName("") Then
                lockedByPattern = ""
                If Not (relatedItemElm Is Nothing) Then
                    ' The related item's locked_by_id picks the lock cell. Empty gives a blank
                    ' cell. The current user's id gives locked.gif, and any other id gives
                    ' locked_else.gif.
                    lockedByPattern = Trim(GetItemProperty(relatedItemElm, "locked_by_id"))
                End If
                relRowID = GetItemProperty(relationshipItemRow, "related_id")
                colProps.Append("<tr>")
                colProps.Append(vbCrLf)
                If lockedByPattern = "" Then
                    lockedByPattern = "<img src='' />"
                    colProps.Append("<td>&nbsp;</td>")
                    colProps.Append(vbCrLf)
                Else
                    If lockedByPattern = GetUserID() Then
                        lockedByPattern = "<img src='../bin/icons/locked.gif' />"
                        colProps.Append("<td><img src='../bin/icons/locked.gif' /></td>")
                        colProps.Append(vbCrLf)
                    Else
                        lockedByPattern = "<img src='../bin/icons/locked_else.gif' />"
                        colProps.Append("<td><img src='../bin/icons/locked_else.gif' /></td>")
                        colProps.Append(vbCrLf)
                    End If
                End If
                j = j + 1
            End If
            If discoveredProps.Count > 0 Then
                ' For a table with a related item type and three properties, idx ends at 4, so k
                ' runs 1 to 3. Without a related item type and with three properties, j is 0 and k
                ' runs 0 to 2.
                For k As Integer = j To idx - 1
                    fieldInfoRow = CType(discoveredProps(k), String())
                    fieldName = fieldInfoRow(0)
                    guid = fieldInfoRow(1)
                    fieldIsRelationship = fieldInfoRow(2)
                    type = fieldInfoRow(3)
                    typeSource = fieldInfoRow(4)
                    resultTypeName = fieldInfoRow(5)
                    relTableList = fieldInfoRow(6)
                    ' "R" columns read from the nested related Item, or render empty when it was
                    ' not found. "D" columns read from the relationship row itself.
                    If fieldIsRelationship = "R" Then
                        If IsNothing(relatedItemElm) Then
                            CurrentFieldName = ""
                        Else
                            CurrentFieldName = GetItemProperty(relatedItemElm, fieldName)
                        End If
                    Else
                        CurrentFieldName = GetItemProperty(relationshipItemRow, fieldName)
                    End If
                    relativePropsTable = "-"
                    label = CurrentFieldName
                    ' For item-typed values the cell shows the keyed_name attribute of the
                    ' property element and falls back to the raw id. Nothing is shown for an empty
                    ' value or an unresolved target table.
                    If type = "item" Then
                        valuesContainer = CType(relationshipItemRow.SelectSingleNode(fieldName), XmlElement)
                        If Not (CurrentFieldName = "") And Not (relTableList = "") Then
                            If Not IsNothing(valuesContainer) Then
                                label = valuesContainer.GetAttribute("keyed_name")
                            End If
                            If label = "" Then
                                label = CurrentFieldName
                            End If
                            relativePropsTable = "'" & resultTypeName & "','" & CurrentFieldName & "'"

                            'Handle specific sorting for property table.
                            If strRelTypeName = "Property" Then
                                Dim dataType As String
                                ' When the relationship rows are Property items, a list, sequence
                                ' or foreign property stores an id in this field. The label is
                                ' then read by SQL as the keyed_name of the matching List,
                                ' Sequence or Property row.
                                dataType = GetItemProperty(relationshipItemRow, "data_type")
                                If dataType = "list" Or dataType = "color list" Or dataType = "filter list" Or dataType = "sequence" Or dataType = "foreign" Then
                                    If dataType = "list" Or dataType = "color list" Or dataType = "filter list" Then
                                        cmd1 = " SELECT keyed_name FROM " & InnDatabase.GetTableName("LIST") & " WHERE id='" & Replace(CurrentFieldName, "'", "''") & "'"
                                        relativePropsTable = "'List','" & CurrentFieldName & "'"
                                    ElseIf dataType = "sequence" Then
                                        cmd1 = " SELECT keyed_name FROM " & InnDatabase.GetTableName("SEQUENCE") & " WHERE id='" & Replace(CurrentFieldName, "'", "''") & "'"
                                        relativePropsTable = "'Sequence','" & CurrentFieldName & "'"
                                    ElseIf dataType = "foreign" Then
                                        cmd1 = " SELECT keyed_name FROM " & InnDatabase.GetTableName("PROPERTY") & " WHERE id='" & Replace(CurrentFieldName, "'", "''") & "'"
                                        relativePropsTable = "'Property','" & CurrentFieldName & "'"
                                    End If
                                    Dim ds2 As InnovatorDataSet
                                    ' When the lookup finds no row, the keyed_name or id chosen
                                    ' above stays. A NULL or empty keyed_name falls back to the
                                    ' id.
                                    ds2 = cn.ExecuteSelect(cmd1)
                                    If Not ds2.Eof Then
                                        label = ""
                                        If Not ds2.IsNull(0) Then
                                            label = CType(ds2.Item(0), String)
                                        End If
                                        If label = "" Then
                                            label = CurrentFieldName
                                        End If
                                    End If
                                    ds2.Close()
                                End If
                            End If
                        End If
                    ElseIf type = "list" Then
                        ' For list columns the cached list is searched for a Value whose value
                        ' attribute equals the stored value and that has a label. The first such
                        ' label is shown, and a value without a match is shown raw.
                        listContainer = CCO.Cache.GetListFromCache(typeSource, "id")
                        Dim listItem As XmlNode = Nothing
                        If Not IsNothing(listContainer) Then
                            For Each listValue As XmlElement In listContainer.SelectNodes("Value")
                                If listValue.GetAttribute("value") = CurrentFieldName AndAlso listValue.HasAttribute("label") Then
                                    listItem = listValue.GetAttributeNode("label")
                                    Exit For
                                End If
                            Next
                        End If
                        If Not IsNothing(listItem) Then
                            label = listItem.Value
                        End If
                    ElseIf type = "boolean" Then
                        ' Only the stored value "1" renders as checked. Any other value, including
                        ' an empty one, renders an unchecked disabled checkbox.
                        label = IIf(CurrentFieldName = "1", "<input type='checkbox' disabled checked />", "<input type='checkbox' disabled />")
                    ElseIf type = "float" Then
                        'handle precision
                        Dim p As XmlElement
                        ' Precision comes from the cached property definition on the relationship
                        ' type. Without a prec attribute the float is shown as stored.
                        p = GetPropertyFromCache(strRelTypeID, fieldName)
                        Dim prec As String = ""
                        If Not IsNothing(p) Then
                            prec = p.GetAttribute("prec")
                        End If
                        If prec <> "" Then
                            Dim iPrec As Integer
                            Dim v As Double
                            iPrec = CInt(prec)
                            v = 0
                            ' The value is first parsed with a dot as the decimal mark. If CDbl
                            ' rejects that, dots are turned back into commas and parsed again.
                            ' With prec 2 and "3,14159" under a dot-decimal culture: "3.14159"
                            ' parses, rounds to 3.14, and prints as "3.14". An empty value prints
                            ' as "0".
                            If CurrentFieldName <> "" Then
                                Try
                                    CurrentFieldName = Replace(CurrentFieldName, ",", ".")
                                    v = CDbl(CurrentFieldName)
                                Catch ex As Exception
                                    CurrentFieldName = Replace(CurrentFieldName, ".", ",")
                                    v = CDbl(CurrentFieldName)
                                End Try
                            End If
                            ' Any comma the current culture puts in the rounded number is turned
                            ' into a dot, so the cell always shows a dot as decimal mark.
                            label = Replace(CStr(Math.Round(v, iPrec)), ",", ".")
                        End If
                    ElseIf type = "image" Then
                        If label <> "" Then
                            ' The image URL is HTML-encoded and single quotes are written as
                            ' &#39;, because the src attribute is delimited with single quotes.
                            label = "<img src='" + Replace(HtmlEncode(label), "'", "&#39;") + "' />"
                        End If
                    End If

                    ' These guards make sure both strings are non-null before the regex
                    ' replacements below.
                    If IsNothing(CurrentFieldName) Then
                        CurrentFieldName = ""
                    End If
                    If IsNothing(label) Then
                        label = ""
                    End If
                    'Line breaks are replaced, as they are not interpreted correctly in a table cell.
                    CurrentFieldName = pattern.Replace(CurrentFieldName, "\n")
                    ' Line breaks are replaced before HTML encoding. The resulting backslash-n
                    ' pairs pass through the encoding unchanged.
                    label = pattern.Replace(label, "\n")

                    ' An empty cell gets a non-breaking space so it still renders. Checkbox and
                    ' image labels are already markup and are left unencoded, while every other
                    ' label is HTML-encoded.
                    If label = "" Then
                        label = "&nbsp;"
                    ElseIf type <> "boolean" And type <> "image" Then
                        label = HtmlEncode(label)
                    End If
                    colProps.Append("<td>")
                    colProps.Append(label)
                    colProps.Append("</td>")
                Next k
            End If
            ' Each data row is closed and emitted as its own CDATA section, and the builder is
            ' reset for the next row.
            colProps.Append("</tr>")
            gridBorders.AppendChild(outDom.CreateCDataSection(colProps.ToString))
            colProps.Remove(0, colProps.Length)
        Next relationshipItemRow
        ' The closing tag ends the table. PopulateRelationshipsTables concatenates all sections
        ' back into one HTML string.
        gridBorders.AppendChild(outDom.CreateCDataSection("</table><br />"))
    End Sub

    ''' <summary>
    ''' Builds the main navigation tree. Item types granted to the user through TOC_ACCESS are
    ''' grouped under Category elements, each holding one Item element with id, name, label and
    ''' icons.
    ''' </summary>
    Public Sub GetMainTreeItems(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim cmd As String
        Dim tbTOCAccess As String
        Dim tbIdentity As String
        Dim tbAlias As String
        Dim curCat As String
        Dim ds As InnovatorDataSet
        Dim cn As InnovatorDatabase
        Dim txtLabel As String
        Dim iconDefOpen As String
        Dim iconDefClose As String
        Dim bEndFlag As Boolean
        Dim parentIdentityList As String
        Dim userIDList As String
        Dim categoryElm As XmlElement = Nothing

        Dim gridBorder As XmlElement = MakeBorders(outDom)
        Dim mainTreeElement As XmlElement = CType(gridBorder.AppendChild(outDom.CreateElement("MainTree")), XmlElement)

        cn = Me.InnDatabase
        tbTOCAccess = InnDatabase.GetTableName("TOC_ACCESS")
        tbIdentity = InnDatabase.GetTableName("IDENTITY")
        tbAlias = InnDatabase.GetTableName("ALIAS")
        ' A user with the root identity sees every TOC entry with a non-null identity. Any other
        ' user is limited to their identity list. An empty list becomes '', which keeps the IN
        ' clause valid SQL.
        If CCO.Permissions.UserHasRootIdentity() Then
            userIDList = " (related_id IS NOT NULL) "
        Else
            parentIdentityList = Me.GetIdentityListForUser(Me.GetUserID())
            If parentIdentityList = "" Then parentIdentityList = "''"
            userIDList = " (related_id in (" & parentIdentityList & ")) "
        End If
        ' mysort replaces a NULL category with 'ZZZZZZ', so uncategorised item types sort after
        ' categories that sort below that text.
        cmd = " SELECT " & sqlNull() & "(mycategory,'ZZZZZZ') mysort, mycategory, " & _
                "        it_kn, name, it_id, it_open_icn, it_close_icn " & _
                " FROM ( "

        ' Each TOC_ACCESS row is joined to its ITEMTYPE by source_id. The label is label_plural,
        ' or the name when label_plural is empty or NULL, cut to 100 characters with the
        ' database's substring function.
        cmd = cmd + _
                "  SELECT category mycategory, it_kn, name, it_id, it_open_icn, it_close_icn " & _
                "   FROM " & _
                "    " + tbTOCAccess + ", " & _
                "    (SELECT id it_id, " & CCO.DB.sqlSubstring() & "(" & sqlNull() & "(nullif(label_plural,''), name), 1, 100) it_kn, " & _
                "            name, open_icon it_open_icn, close_icon it_close_icn " & _
                "      FROM ITEMTYPE) tmp1 " & _
                "   WHERE source_id=it_id and " + userIDList + "  ) tmp2 "
        ' Grouping on every selected column collapses duplicate rows that arise when several of
        ' the user's identities grant the same item type.
        cmd = cmd + "   GROUP BY mycategory, it_kn, name, it_id, it_open_icn, it_close_icn " & _
          "   ORDER BY mysort, it_kn"
        ds = cn.ExecuteSelect(cmd)
        bEndFlag = True
        curCat = ""
        ' Rows arrive sorted by category, so a new Category element is opened whenever the
        ' category text changes. bEndFlag makes sure at most one Category with an empty name is
        ' created, whether empty categories come first or after named ones.
        While Not ds.Eof
            txtLabel = CStr(ds("mycategory", ""))
            If curCat <> txtLabel Then
                curCat = txtLabel
                categoryElm = CType(mainTreeElement.AppendChild(outDom.CreateElement("Category")), XmlElement)
                categoryElm.SetAttribute("name", txtLabel)
                If txtLabel = "" Then bEndFlag = False
            ElseIf txtLabel = "" And bEndFlag Then
                bEndFlag = False
                categoryElm = CType(mainTreeElement.AppendChild(outDom.CreateElement("Category")), XmlElement)
                categoryElm.SetAttribute("name", "")
            End If
            ' A missing open icon becomes icons/def_itemtype.gif, and a missing close icon reuses
            ' the open icon.
            iconDefOpen = CStr(ds("it_open_icn", ""))
            iconDefClose = CStr(ds("it_close_icn", ""))
            If iconDefOpen = "" Then iconDefOpen = "icons/def_itemtype.gif"
            If iconDefClose = "" Then iconDefClose = iconDefOpen
            Dim itemTypeElm As XmlElement = CType(categoryElm.AppendChild(outDom.CreateElement("Item")), XmlElement)
            itemTypeElm.SetAttribute("id", CStr(ds("it_id")))
            itemTypeElm.SetAttribute("name", CStr(ds("name")))
            itemTypeElm.SetAttribute("label", CStr(ds("it_kn")))
            itemTypeElm.SetAttribute("open_icon", iconDefOpen)
            itemTypeElm.SetAttribute("close_icon", iconDefClose)
            ds.MoveNext()
        End While
        ds.Close()
        ds = Nothing
        cn = Nothing
    End Sub


    ''' <summary>
    ''' Builds an editable two-column Property/Value grid. Its rows are the item type's properties
    ''' whose class path the request item's classification starts with. List-typed properties also
    ''' get a list element and a listsInfo entry that binds the row id to the list number.
    ''' </summary>
    Public Sub GenerateParametersGrid(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim errorMessage As String, detailedErrorMessage As String
        Dim relatedItemElm As XmlElement
        Dim itemTypeName As String
        Dim relatedItemClassProperty As String
        Dim itemTypeID As String
        Dim gridPropRow As XmlElement
        Dim gridPropValRow As XmlElement
        Dim valueCell As XmlElement
        Dim itemTypeElm As XmlElement
        Dim gridNode As XmlNode
        Dim listContainer As XmlElement
        Dim listItemContainer As XmlElement
        Dim valueLabel As String
        Dim guid As String
        Dim label2 As String
        Dim labelField As String
        Dim type As String
        Dim typeSource As String
        Dim propElm As XmlElement
        Dim propClassPath As String
        Dim ListCount As Integer
        Dim Placeholder As Integer
        Dim Lists As Hashtable
        Dim ListData As Object()
        Dim ListsXML As XmlNode
        Dim tableBorders As XmlElement
        Dim outerTableElement As XmlElement
        Dim requestDOM As XmlDocument
        Dim tempDOM As XmlDocument
        Dim listXMLContainer As XmlElement
        Dim listNodeElm As XmlElement
        Dim listNodeValue As String
        Dim gridListInfo As XmlElement
        Dim generatedListXMLNodeElm As XmlElement
        Dim generatedListItem As String

        relatedItemElm = GetRequestItem(inDom)
        If relatedItemElm Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("GenerateParametersGrid_InternalError")
            SetErrorMessage(outDom, 1, errorMessage, "GetRequestItem out of inDom returned Nothing")
            Return
        End If
        itemTypeName = relatedItemElm.GetAttribute("type")
        relatedItemClassProperty = GetItemProperty(relatedItemElm, "classification")
        If itemTypeName = "" Then
            detailedErrorMessage = CCO.ErrorLookup.Lookup("GenerateParametersGrid_InternalError")
            SetErrorMessage(outDom, 2, detailedErrorMessage, "GetAttribute of type returned an empty string")
            Return
        End If
        itemTypeElm = GetItemTypeFromCache(itemTypeName, "name")
        If itemTypeElm Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("GenerateParametersGrid_FailedGetSpecificItemType", itemTypeName)
            SetErrorMessage(outDom, 3, errorMessage, "GetItemTypeFromCache of " & itemTypeName & " returned Nothing")
            Return
        End If
        itemTypeID = itemTypeElm.GetAttribute("id")
        ' The grid skeleton is loaded before the classification checks. A root or empty
        ' classification therefore returns an empty grid, not an error.
        outDom.LoadXml("<table delim='|' editable='true' font='Arial-8' " + _
                       "sel_bgColor='#ffff00'  " + _
                       "      sel_TextColor='#ffffff' draw_grid='true' enableHtml='false'  " + _
                       "      enterAsTab='false'  bgInvert='false'  " + _
                       "      onStart='onGridLoad' onEditCell='onParamsGridCellEdit' onXMLLoaded='onXmlLoaded'  " + _
                       "      onKeyPressed='onGridKeyPressed'>" + _
                       "<thead>" + _
                       vbTab + "<th align='center'>Property</th>" + _
                       vbTab + "<th align='center'>Value</th>" + _
                       "</thead>" + _
                       "<columns>" + _
                       vbTab + "<column width='20%' edit='NOEDIT' align='left' order='0'/>" + _
                       vbTab + "<column width='80%' edit='FIELD' align='left' order='1'/>" + _
                       "</columns>" + _
                       "<listsInfo>" + _
                       "</listsInfo>" + _
                       "</table>")
        If relatedItemClassProperty = "" Or relatedItemClassProperty = "/*" Or relatedItemClassProperty = "/" + itemTypeName Then
            Return
        End If
        If Microsoft.VisualBasic.Left(relatedItemClassProperty, 2) = "/*" Then
            'It can be either "/*<some_rest" or "/*/<some_rest>".
            If Microsoft.VisualBasic.Left(relatedItemClassProperty, 3) <> "/*/" Then
                ' Wrong input format.
                errorMessage = CCO.ErrorLookup.Lookup("GenerateParametersGrid_InternalError")
                SetErrorMessage(outDom, 4, errorMessage, "Wrong input parameters")
                Return
            Else
                relatedItemClassProperty = Replace(relatedItemClassProperty, "/*", "/" + itemTypeName, 1, 1)
            End If
        End If

        gridNode = outDom.SelectSingleNode("/table")
        ' The row, cells, list and listitem elements are templates. They are mutated per property
        ' and appended only as clones, so earlier rows are unaffected by later changes.
        gridPropRow = outDom.CreateElement("tr")
        gridPropValRow = outDom.CreateElement("td")
        gridPropValRow.SetAttribute("align", "right")
        valueCell = outDom.CreateElement("td")
        valueCell.SetAttribute("align", "left")
        gridPropRow.AppendChild(gridPropValRow)
        gridPropRow.AppendChild(valueCell)
        listContainer = outDom.CreateElement("list")
        listItemContainer = outDom.CreateElement("listitem")
        ListsXML = gridNode.SelectSingleNode("listsInfo")
        gridListInfo = outDom.CreateElement("list")
        ListCount = 0
        Lists = New Hashtable
        requestDOM = CreateXMLDocument()
        tempDOM = CreateXMLDocument()

        ' A property is kept when its class path is not the root and the request classification
        ' starts with it according to doesClassPath1StartWithClassPath2. Properties of ancestor
        ' classes therefore appear alongside those of the exact class.
        For Each propElm In GetPropertiesFromCache(itemTypeID)
            propClassPath = propElm.GetAttribute("class_path")
            If Not isClassPathRoot(propClassPath, itemTypeName) AndAlso doesClassPath1StartWithClassPath2(relatedItemClassProperty, propClassPath, itemTypeName, False) Then
                label2 = propElm.GetAttribute("label")
                labelField = propElm.GetAttribute("name")
                If label2 = "" Then
                    label2 = labelField
                End If
                type = propElm.GetAttribute("data_type")
                typeSource = propElm.GetAttribute("data_source")
                guid = propElm.GetAttribute("id")
                gridPropRow.SetAttribute("id", guid)
                ' The row id is the property id, and the action attribute holds the property name
                ' wrapped in single quotes, for example 'weight'.
                gridPropRow.SetAttribute("action", "'" + labelField + "'")
                gridPropValRow.InnerText = label2
                If Constants.listDataTypes.IsMatch(type) And Not typeSource = "" Then
                    generatedListItem = type + ":" + typeSource
                    ' When Lists already holds an entry under the key "type:source", its list
                    ' number and element are reused. Otherwise the list is built and numbered
                    ' here.
                    If Lists.Contains(generatedListItem) Then
                        ListData = CType(Lists(generatedListItem), Object())
                    Else
                        ' Setting InnerText to "" removes the previous property's listitems from
                        ' the reused container. The container then gets the next list number and a
                        ' leading empty option.
                        listContainer.InnerText = ""

                        listContainer.SetAttribute("id", ListCount.ToString)

                        listItemContainer.SetAttribute("value", "")

                        listItemContainer.SetAttribute("label", "")
                        listContainer.AppendChild(listItemContainer.CloneNode(True))
                        ' The List is requested one level deep with its Value relationships. For
                        ' filter lists the config_path and the selected relationship type switch
                        ' to Filter Value.
                        requestDOM.LoadXml("<Item type='List' id='" & typeSource & _
                                           "' select='id,label,value' levels='1' config_path='Value' />")
                        If type = "filter list" Then
                            requestDOM.DocumentElement.SetAttribute("config_path", "Filter Value")
                        End If
                        GetItem(requestDOM, tempDOM)
                        listXMLContainer = GetResponseItem(tempDOM)
                        If Not listXMLContainer Is Nothing Then
                            Dim listValueNodeList As XmlNodeList
                            If type = "filter list" Then
                                listValueNodeList = listXMLContainer.SelectNodes("Relationships/Item[@type='Filter Value']")
                            Else
                                listValueNodeList = listXMLContainer.SelectNodes("Relationships/Item[@type='Value']")
                            End If
                            For Each listNodeElm In listValueNodeList
                                listNodeValue = GetItemProperty(listNodeElm, "value")
                                valueLabel = GetItemProperty(listNodeElm, "label")
                                ' A value without a label shows its value as the label.
                                If valueLabel = "" Then valueLabel = listNodeValue
                                listItemContainer.SetAttribute("value", listNodeValue)
                                listItemContainer.SetAttribute("label", valueLabel)
                                listContainer.AppendChild(listItemContainer.CloneNode(True))
                            Next listNodeElm
                        End If

                        ' The list number and a snapshot of the container are kept together.
                        ' ListCount then advances, so the next new list gets the next number.
                        ListData = New Object() {ListCount, listContainer.CloneNode(True)}
                        ListCount = ListCount + 1
                    End If
                    ' listsInfo gains a list element mapping this row id to its list number, and a
                    ' copy of the list definition is appended to the table.
                    gridListInfo.SetAttribute("rowID", guid)
                    Placeholder = CInt(ListData(0))
                    gridListInfo.SetAttribute("listNumber", CStr(Placeholder))
                    ListsXML.AppendChild(gridListInfo.CloneNode(True))
                    generatedListXMLNodeElm = CType(ListData(1), XmlElement)
                    gridNode.AppendChild(generatedListXMLNodeElm.CloneNode(True))
                End If
                gridNode.AppendChild(gridPropRow.CloneNode(True))
            End If
        Next propElm
        ' The table built as the document element is captured first, then reattached inside the
        ' wrapper that MakeBorders creates in outDom.
        outerTableElement = outDom.DocumentElement
        tableBorders = MakeBorders(outDom)
        tableBorders.AppendChild(outerTableElement)

    End Sub

    Private Function isClassPathRoot(ByVal class_path As String, ByVal itemTypeName As String) As Boolean
        Return Not (Not IsNothing(class_path) AndAlso class_path <> "" AndAlso _
            class_path <> "/*" AndAlso _
            class_path <> "/" + itemTypeName)
    End Function

    Private Function getPossibleClassPaths(ByVal class_path As String, ByVal itemTypeName As String) As ArrayList
        Dim result As New ArrayList

        If (isClassPathRoot(class_path, itemTypeName)) Then
            result.Add("")
            result.Add("/*")
            result.Add("/" + itemTypeName)
        Else
            Dim path As String = class_path
            ' A path without a leading slash gets one, so "Part/Engine" splits the same way as
            ' "/Part/Engine".
            If (path.Substring(0, 1) <> "/") Then
                path = "/" + path
            End If

            Dim parts As String() = Split(path, "/")

            ' tmp has one slot more than the segments copied into it. The unset last slot joins as
            ' an empty string, which puts a trailing slash on part_path.
            Dim tmp(parts.Length - 2) As String
            For i As Integer = 2 To parts.Length - 1
                tmp(i - 2) = parts(i)
            Next
            Dim part_path As String = Join(tmp, "/")

            result.Add("/*/" + part_path)
            result.Add("/" + itemTypeName + "/" + part_path)

            If class_path <> CStr(result.Item(0)) AndAlso class_path <> CStr(result.Item(1)) Then
                result.Add(class_path)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns True as soon as any spelling of class_path1 equals (when equals is True) or passes
    ''' Utilities.starts_with against (when equals is False) any spelling of class_path2, trying
    ''' every pair. With no matching pair it returns False.
    ''' </summary>
    Private Function doesClassPath1StartWithClassPath2(ByVal class_path1 As String, ByVal class_path2 As String, ByVal itemTypeName As String, ByVal equals As Boolean) As Boolean
        Dim result As Boolean = False

        Dim cp1_possible_paths As ArrayList = getPossibleClassPaths(class_path1, itemTypeName)
        Dim cp2_possible_paths As ArrayList = getPossibleClassPaths(class_path2, itemTypeName)

        Dim cp1 As String
        Dim cp2 As String

        For i As Integer = 0 To cp1_possible_paths.Count - 1
            cp1 = CStr(cp1_possible_paths.Item(i))

            For j As Integer = 0 To cp2_possible_paths.Count - 1
                cp2 = CStr(cp2_possible_paths.Item(j))

                If equals Then
                    If cp1 = cp2 Then
                        Return True
                    End If
                ElseIf Utilities.starts_with(cp1, cp2) Then
                    Return True
                End If
            Next
        Next

        Return result
    End Function


    ''' <summary>
    ''' Builds the relationship tabbar for an item. It adds an optional Parameters tab when the item
    ''' type's class structure has nested classes, then one tab per visible relationship type with
    ''' its row count. Exclusions are recorded between tabs in both directions, and the tabs are
    ''' sorted numerically by sort_order with XSLT.
    ''' </summary>
    Public Sub GenerateRelationshipsTabbar(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim errorMessage As String
        Dim strClassStructure As String
        Dim cn As InnovatorDatabase
        Dim tbHideIn As String
        Dim hasParamsTab As Boolean
        Dim tbExclusions As String
        Dim RequestItem As XmlElement
        Dim TypeID As String
        Dim ItemTypeName As String
        Dim itemTypeElm As XmlElement
        Dim ItemTypeID As String
        Dim tabbarElm As XmlElement
        Dim tabElm As XmlElement
        Dim exclusionsElm As XmlElement
        Dim newTabElm As XmlElement
        Dim bDisplayFlag As Boolean
        Dim exclusionsList As String
        Dim source_id As String
        Dim ds As InnovatorDataSet
        Dim cmd As String
        Dim relItems As IEnumerable
        Dim itm_kn As String
        Dim resultItemTypeName As String
        Dim resultTableName As String
        Dim itmExcl As String
        Dim propsNode As XmlNode
        Dim tabName As String
        Dim sort_order As String
        Dim fakeXsl As String
        Dim sortTransform As Xsl.XslTransform
        Dim memStream As StringWriter
        Dim relationshipsInDb As Integer

        RequestItem = GetRequestItem(inDom)
        If RequestItem Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("GenerateRelationshipsTabbar_InternalError")
            SetErrorMessage(outDom, 1, errorMessage, "Request Item is missed")
            Return
        End If
        ItemTypeName = RequestItem.GetAttribute("type")
        TypeID = RequestItem.GetAttribute("id")
        If ItemTypeName = "" Or TypeID = "" Then
            errorMessage = CCO.ErrorLookup.Lookup("GenerateRelationshipsTabbar_InternalError")
            SetErrorMessage(outDom, 2, errorMessage, "Wrong input parameters (type)")
            Return
        End If
        itemTypeElm = Me.GetItemTypeFromCache(ItemTypeName, "name")
        If itemTypeElm Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("GenerateRelationshipsTabbar_FailedGetSpecificItemType", ItemTypeName)
            SetErrorMessage(outDom, 3, errorMessage, "GetItemTypeFromCache " + ItemTypeName + " returned Nothing")
            Return
        End If

        ItemTypeID = itemTypeElm.GetAttribute("id")
        strClassStructure = itemTypeElm.GetAttribute("class_structure")
        ' InStr starts searching at character 6, past the opening "<class" of the root element. It
        ' reports a position above 6 only when another "<class" follows. For
        ' "<class><class/></class>" it finds position 8, so the Parameters tab is added. A lone
        ' root class gives 0.
        hasParamsTab = InStr(6, strClassStructure, "<class") > 6

        'Create temp resulting XmlDocument for building tabbar xml-structure.
        Dim tempResultDOM As XmlDocument
        ' Tabs are built in a separate document and sorted there. Only the sorted result is copied
        ' into outDom.
        tempResultDOM = CreateXMLDocument()
        tempResultDOM.LoadXml("<tabbar/>")
        tabbarElm = tempResultDOM.DocumentElement
        tabElm = tempResultDOM.CreateElement("tab")
        exclusionsElm = tempResultDOM.CreateElement("exclusions")

        'Generate parameters tab.
        If hasParamsTab Then
            newTabElm = CType(tabElm.CloneNode(True), XmlElement)
            newTabElm.SetAttribute("label", "Parameters")
            newTabElm.SetAttribute("id", "Parameters")
            tabbarElm.AppendChild(newTabElm)
        End If

        'Generate relationships tabs.
        tbHideIn = InnDatabase.GetTableName("HIDE_IN")
        tbExclusions = InnDatabase.GetTableName("EXCLUSION")
        cn = InnDatabase
        ' Each cached relationship type of the item type is a tab candidate.
        relItems = CCO.Cache.GetRelListFromCache(ItemTypeID, True)
        bDisplayFlag = True
        exclusionsList = ""
        For Each relTypeElm As XmlElement In relItems
            'Relationship will be displayed in tab bar if it satisfies all following criterias.
            bDisplayFlag = True
            source_id = relTypeElm.GetAttribute("id")
            itm_kn = relTypeElm.GetAttribute("label")
            sort_order = relTypeElm.GetAttribute("sort_order")
            resultItemTypeName = relTypeElm.GetAttribute("itemtype_name")
            resultTableName = InnDatabase.GetTableName(relTypeElm.GetAttribute("instance_data"))
            If sort_order = "" Then
                sort_order = "0"
            End If
            If itm_kn = "" Then
                itm_kn = relTypeElm.GetAttribute("name")
            End If
            ' A relationship type flagged hide_in_all, or named Workflow, never gets a tab.
            If relTypeElm.GetAttribute("hide_in_all") = "1" Or relTypeElm.GetAttribute("name") = "Workflow" Then
                bDisplayFlag = False
            End If
            ' Relationship types with a source_id are also hidden when the HIDE_IN table holds a
            ' 'tab view' row for them.
            If bDisplayFlag AndAlso relTypeElm.GetAttribute("source_id") <> "" Then
                cmd = " SELECT count(*)  FROM " + tbHideIn + " WHERE source_id='" + Replace(source_id, "'", "''") + "' AND hide_in='tab view'"
                ds = cn.ExecuteSelect(cmd)
                If CInt(ds(0)) > 0 Then
                    bDisplayFlag = False
                End If
                ds.Close()
            End If

            If bDisplayFlag Then
                ' relationships_in_db is the number of rows in the relationship's own table whose
                ' source_id is this item.
                cmd = " SELECT count(*) count " + " FROM " + resultTableName + " WHERE source_id='" + _
                      Replace(TypeID, "'", "''") + "'"
                ds = cn.ExecuteSelect(cmd)
                relationshipsInDb = CInt(ds(0))
                ds.Close()
                newTabElm = CType(tabElm.CloneNode(True), XmlElement)
                newTabElm.SetAttribute("id", source_id)
                newTabElm.SetAttribute("label", itm_kn)
                newTabElm.SetAttribute("relationships_in_db", relationshipsInDb.ToString)
                newTabElm.SetAttribute("sort_order", sort_order)
                newTabElm.SetAttribute("type_name", resultItemTypeName)
                tabbarElm.AppendChild(newTabElm)

                ' The ids of shown tabs are gathered as a quoted, comma-separated list, for
                ' example 'A', 'B', so the exclusion query only returns tabs that are actually
                ' shown.
                If exclusionsList <> "" Then
                    exclusionsList = exclusionsList + ", '" + Replace(source_id, "'", "''") + "'"
                Else
                    exclusionsList = "'" + Replace(source_id, "'", "''") + "'"
                End If
            End If
        Next relTypeElm
        'Generate exclusions items.
        Dim tabElms As XmlNodeList
        ' The Parameters tab is skipped. When no relationship tab was added, exclusionsList is
        ' empty and this selection is empty too, so the IN clause below is never built from an
        ' empty list.
        tabElms = tabbarElm.SelectNodes("tab[@id!='Parameters']")
        For Each newTabElm In tabElms
            tabName = newTabElm.GetAttribute("id")
            ' EXCLUSION rows whose source is this tab and whose related tab is also shown are the
            ' exclusions recorded for the pair.
            cmd = " SELECT related_id " + " FROM " + tbExclusions + " WHERE source_id='" + Replace(tabName, "'", "''") + "' AND related_id in (" + exclusionsList + ")"
            ds = cn.ExecuteSelect(cmd)
            If Not ds.Eof Then
                ' A shallow clone gives a fresh, empty exclusions element for this tab without
                ' carrying over the previous tab's exclude_tab children.
                exclusionsElm = CType(exclusionsElm.CloneNode(False), XmlElement)
                While Not ds.Eof
                    Dim othTab As XmlElement
                    Dim excltab As XmlElement
                    itmExcl = CStr(ds("related_id"))

                    'in reverse mode
                    othTab = tempResultDOM.CreateElement("exclude_tab")
                    othTab.SetAttribute("id", itmExcl)
                    exclusionsElm.AppendChild(othTab)

                    'in direct mode
                    excltab = tempResultDOM.CreateElement("exclude_tab")
                    excltab.SetAttribute("id", tabName)
                    propsNode = tabbarElm.SelectSingleNode("tab[@id='" + itmExcl + "']/exclusions")
                    If propsNode Is Nothing Then
                        propsNode = tabbarElm.SelectSingleNode("tab[@id='" + itmExcl + "']").AppendChild(exclusionsElm.CloneNode(False))
                    End If
                    propsNode.AppendChild(excltab)
                    ds.MoveNext()
                End While
                ds.Close()
                newTabElm.AppendChild(exclusionsElm)
            Else
                ds.Close()
            End If
        Next newTabElm

        ' Transform to get proper order of tabs.
        fakeXsl = "<xsl:stylesheet version='1.0' " & _
                    "xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>" & _
                    "<xsl:template match='/tabbar'> " & _
                    "<tabbar> <xsl:apply-templates select='tab'>  " & _
                    " <xsl:sort data-type='number' select='@sort_order'/> </xsl:apply-templates> </tabbar>" & _
                    "</xsl:template>" & _
                    "<xsl:template match='tab'> <xsl:copy-of select='.'/></xsl:template>" & _
                    "</xsl:stylesheet>"
        ' The stylesheet copies each tab with its children, ordered by numeric sort_order. The
        ' Parameters tab has no sort_order, and XSLT 1.0 sorts non-numbers before all numbers, so
        ' it stays first.
        Try
            ' Load style sheet.
            sortTransform = New Xsl.XslTransform()
            sortTransform.Load(New XmlTextReader(New StringReader(fakeXsl)), Nothing, Nothing)

            ' Transform.
            memStream = New StringWriter
            ' The sorted tabbar is written as text and reloaded into tempResultDOM. Any failure in
            ' loading or applying the stylesheet is reported as error code 5.
            sortTransform.Transform(tabbarElm.OwnerDocument.CreateNavigator(), Nothing, CType(memStream, TextWriter), Nothing)
            tempResultDOM.LoadXml(memStream.ToString)
            memStream = Nothing
            ' Load transform result to the current dom.
            Dim tableBorders As XmlElement
            tableBorders = MakeBorders(outDom)
            ' ImportNode is needed because the sorted tree belongs to tempResultDOM, not to
            ' outDom.
            tableBorders.AppendChild(outDom.ImportNode(tempResultDOM.DocumentElement, True))
        Catch ex As Exception
            errorMessage = CCO.ErrorLookup.Lookup("GenerateRelationshipsTabbar_InternalError")
            SetErrorMessage(outDom, 5, errorMessage, "Xsl transformation failed: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the editable grid definition for one relationship type: header cells, column specs,
    ''' combo lists and a context menu. A Script element follows with JavaScript globals describing
    ''' each column (propsArr), the related type, the empty row template and the per-column
    ''' background colours.
    ''' </summary>
    Public Sub GenerateRelationshipsTable(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim errorMessage, detailedErrorMessage As String
        Dim srcRelationshipTypeID As String
        Dim srcItmType As String
        Dim srcItemID As String
        Dim strRelTypeName As String
        Dim strRelatedTypeID As String
        Dim strRelatedTypeName As String
        Dim grid_view As String
        Dim tableLevels As String
        Dim cmd As String
        Dim ds As InnovatorDataSet
        Dim idx As Integer
        Dim listIndex As Integer
        Dim fieldIsRelationship As String
        Dim strFieldName As String
        Dim strFieldGUID As String
        Dim strDateFormat As String
        Dim elemColumn As XmlElement
        Dim strTypeSource As String
        Dim strType As String
        Dim elemListItem As XmlElement
        Dim xrfNodes As XmlNodeList
        Dim xrf_value As String
        Dim xrf_label As String
        Dim rowbg As String

        Dim elemScript As XmlElement
        Dim RequestItem As XmlElement
        Dim elemHead As XmlElement
        Dim elemTmp As XmlElement
        Dim elemCaptured As XmlElement

        RequestItem = GetRequestItem(inDom)
        If RequestItem Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("GenerateRelationshipsTabbar_InternalError")
            SetErrorMessage(outDom, 1, errorMessage, "GetItemGrid: GenerateRelationshipsTable: GetRequestItem from inDom returned Nothing")
            Return
        End If
        srcItemID = RequestItem.GetAttribute("id")
        srcItmType = RequestItem.GetAttribute("type")
        srcRelationshipTypeID = RequestItem.GetAttribute("relationshiptype")
        ' The request Item must carry the source item id, its type and a relationshiptype
        ' attribute holding the relationship type id.
        If srcItemID = "" Or srcItmType = "" Or srcRelationshipTypeID = "" Then
            errorMessage = CCO.ErrorLookup.Lookup("GenerateRelationshipsTabbar_InternalError")
            SetErrorMessage(outDom, 2, errorMessage, "GetItemGrid: GenerateRelationshipsTable: Wrong input parameters")
            Return
        End If

        Dim borders As XmlElement
        borders = MakeBorders(outDom)

        Dim tableDOM As XmlDocument
        tableDOM = CreateXMLDocument()

        Dim hd As XmlNode
        Dim cols As XmlNode
        Dim elemCol As XmlElement
        Dim thelement As XmlElement
        Dim srcRelationshipType As XmlElement

        Dim resultTableName As String
        Dim extraCols As StringBuilder

        Dim strRelTypeID As String
        Dim relationshipTableName As String
        ' Lists 0 and 1 are built in with only an empty option. Generated lists therefore start at
        ' 2 (listIndex), and COMBO:0 is the fallback for list columns whose values cannot be
        ' found.
        tableDOM.LoadXml("<table delim='|' editable='true' font='Dialog-9' " & _
                         "sel_bgColor='#ffff00' sel_TextColor='#ffff00' link_func='onLink' " & _
                         "draw_grid='true' column_draggable='true' enableHtml='false' " & _
                         "bgInvert='true' onXMLLoaded='onXmlLoaded'  " & _
                         "enterAsTab='false' thinBorder='true' onDoubleClick='onGridDoubleClick' " & _
                         "onStart='onGridLoad' onEditCell='onGridCellEdit'  " & _
                         "onMenuInit='onPopupMenuInit' onMenuClick='onPopupMenuClick' " & _
                         "onKeyPressed='onGridKeyPressed' " & _
                         "multiselect='true' onClick='onGridRowSelect'> <thead /><columns/>" & _
                         "<list id='0'><listitem value='' label=''/></list>" & _
                         "<list id='1'><listitem value='' label=''/></list>" & _
                         "<menu><menuitem label='View item'/><menuitem label='View relationship'/><menuitem label='View file'/><menuitem label='-'/>" & _
                         "<menuitem label='Add new'/><menuitem label='Add existing'/>" & _
                         "<menuitem label='Delete'/><menuitem label='-'/><menuitem label='Lock'/>" & _
                         "<menuitem label='Unlock'/><menuitem label='-'/><menuitem label='Check Out'/>" & _
                         "<menuitem label='Check In'/></menu>" & _
                         "</table>")


        Dim RowElement As XmlElement
        RowElement = tableDOM.DocumentElement
        hd = tableDOM.SelectSingleNode("/table/thead")
        cols = tableDOM.SelectSingleNode("/table/columns")
        ' The th and column elements are templates that are cloned for each column.
        elemHead = tableDOM.CreateElement("th")
        elemCol = tableDOM.CreateElement("column")
        elemHead.SetAttribute("align", "c")

        srcRelationshipType = CCO.Cache.GetRelTypeFromCache(srcRelationshipTypeID, "id")
        If srcRelationshipType Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("GenerateRelationshipsTable_FailedGetRelTypeWithID", srcRelationshipTypeID)
            SetErrorMessage(outDom, 3, errorMessage, "GetRelTypeFromCache of '" + srcRelationshipTypeID + "' returned Nothing")
            Return
        End If
        strRelTypeID = srcRelationshipType.GetAttribute("relationship_id")
        strRelTypeName = srcRelationshipType.GetAttribute("itemtype_name")
        strRelatedTypeID = srcRelationshipType.GetAttribute("related_id")
        resultTableName = srcRelationshipType.GetAttribute("related_instance_data")
        strRelatedTypeName = srcRelationshipType.GetAttribute("related_itemtype_name")
        ' Despite its name, strDateFormat carries the related item type's is_dependent flag as
        ' "true" or "false" into RELATED_IS_DEPENDENT.
        strDateFormat = "false"

        If strRelatedTypeID <> "" Then
            thelement = Me.GetItemTypeFromCache(strRelatedTypeName, "name")
            If thelement Is Nothing Then
                detailedErrorMessage = CCO.ErrorLookup.Lookup("GenerateRelationshipsTable_FailedGetSpecificItemType", strRelatedTypeName)
                SetErrorMessage(outDom, 4, detailedErrorMessage, "GetItemTypeFromCache of '" + strRelatedTypeName + "' returned Nothing")
                Return
            End If
            strDateFormat = IIf(thelement.GetAttribute("is_dependent") = "1", "true", "false")
            resultTableName = InnDatabase.GetTableName(resultTableName)
        Else
            ' Without a related item type, RELATED_IT_NAME becomes an empty JavaScript string.
            strRelatedTypeID = ""

            resultTableName = ""
            strRelatedTypeName = ""
        End If

        grid_view = srcRelationshipType.GetAttribute("grid_view")
        If grid_view = "" Then grid_view = "left"
        extraCols = New StringBuilder

        ' This writes, for example, var RELATED_IT_NAME = 'Part'; and var RELATED_IS_DEPENDENT =
        ' false; ahead of the propsArr entries.
        extraCols.Append("var RELATED_IT_NAME = '" + strRelatedTypeName + "';" & vbCrLf & "var RELATED_IS_DEPENDENT = " + strDateFormat + ";" & vbCrLf)
        idx = 0

        listIndex = 2
        If grid_view = "intermix" Then
            tableLevels = "2"
        ElseIf grid_view = "left" Then
            tableLevels = "3"
        Else
            tableLevels = "1"
        End If

        Dim cn As InnovatorDatabase = Me.InnDatabase
        ' iData becomes the empty-row template: it starts as "|" and gains " |" per column. rowbg
        ' collects one background colour per column, each followed by "|".
        Dim iData As String = "|"
        rowbg = ""
        relationshipTableName = InnDatabase.GetTableName("Property")
        ' A related item type adds the 24-pixel, non-editable expander column first, with
        ' propsArr[0] marked 'L'. It also seeds "| |" and "#ffffff|" into the row template and
        ' colours.
        If strRelatedTypeID <> "" Then
            'Set "expanded" column label.
            elemHead.InnerText = ""
            elemColumn = CType(elemCol.CloneNode(True), XmlElement)
            elemColumn.SetAttribute("width", "24")
            elemColumn.SetAttribute("edit", "NOEDIT")
            elemColumn.SetAttribute("align", "center")
            elemColumn.SetAttribute("order", CStr(idx))
            hd.AppendChild(elemHead.CloneNode(True))
            cols.AppendChild(elemColumn)
            elemColumn = Nothing
            rowbg = "#ffffff|"
            iData = "| |"
            idx = idx + 1
            extraCols.Append("propsArr[0]=new Object();" & _
                             "propsArr[0].name='L';propsArr[0].DRL='L';" & _
                             "propsArr[0].data_type='';propsArr[0].data_source='';propsArr[0].propID='';" & vbCrLf)

            Dim cmd1 As String
            ' The query matches the one in PopulateRelationshipsTable and adds column alignment
            ' (default 'left') and the date pattern (default 'MM/dd/yyyy'). Ordering by prior1
            ' applies the same grid_view placement of own versus related columns.
            cmd1 = " SELECT * FROM (" & _
                   "   SELECT " & sqlNull() & "(label,name) header, name, id, " & _
                   "    " & sqlNull() & "(column_width,120) col_width, " & _
                   sqlNull() & "(column_alignment,'left') col_alignment, '0' is_related, " & _
                   "    " & sqlNull() & "(data_type,' ') d_type, " & sqlNull() & "(data_source,' ') d_source, is_hidden2, " & _
                   "    " & sqlNull() & "(sort_order,1000000) s_order, " & tableLevels & " prior1, " & _
                   "    " & sqlNull() & "(pattern,'MM/dd/yyyy') date_pattern" & _
                   "    FROM " & relationshipTableName & _
                   "   WHERE source_id='" & Replace(strRelTypeID, "'", "''") & "'" & _
                   "    UNION" & _
                   "    SELECT " & sqlNull() & "(label,name) header, name, id, " & _
                   "    " & sqlNull() & "(column_width,120) col_width, " & _
                   sqlNull() & "(column_alignment,'left') col_alignment, '1' is_related, " & _
                   "    " & sqlNull() & "(data_type,' ') d_type, " & sqlNull() & "(data_source,' ') d_source, is_hidden2, " & _
                   "    " & sqlNull() & "(sort_order,1000000) s_order, 2 prior1, " & _
                   "    " & sqlNull() & "(pattern,'MM/dd/yyyy') date_pattern" & _
                   "    FROM " & relationshipTableName & _
                   "   WHERE source_id='" & Replace(strRelatedTypeID, "'", "''") & "'" & _
                   ") tmp " & _
                   " WHERE " & sqlNull() & "(is_hidden2,'0')='0' " & _
                   " ORDER BY prior1, s_order, name"
            cmd = cmd1
        Else
            Dim cmd1 As String
            cmd1 = " SELECT * FROM (" & _
                   "   SELECT " & sqlNull() & "(label,name) header, name, id, " & _
                   "    " & sqlNull() & "(column_width,120) col_width, " & _
                   sqlNull() & "(column_alignment,'left') col_alignment, '0' is_related, " & _
                   "    " & sqlNull() & "(data_type,' ') d_type, " & sqlNull() & "(data_source,' ') d_source, is_hidden2, " & _
                   "    " & sqlNull() & "(sort_order,1000000) s_order, " & _
                   "    " & sqlNull() & "(pattern,'MM/dd/yyyy') date_pattern" & _
                   "    FROM " & relationshipTableName & _
                   "   WHERE source_id='" & Replace(strRelTypeID, "'", "''") & "'" & _
                   ")  tmp " & _
                   " WHERE " & sqlNull() & "(is_hidden2,'0')='0' " & _
                   " ORDER BY s_order, name"
            cmd = cmd1
        End If
        ds = cn.ExecuteSelect(cmd)
        While Not ds.Eof
            strFieldGUID = ds("id")
            strFieldName = ds("name")
            strType = CStr(ds("d_type"))
            strTypeSource = Trim(CStr(ds("d_source")))

            fieldIsRelationship = IIf(CStr(ds("is_related")) = "1", "R", "D")
            ' Columns from the related item type get RELATEDBG, and the relationship's own columns
            ' get DESCBY_BG.
            rowbg = rowbg + IIf(CStr(ds("is_related")) = "1", RELATEDBG, DESCBY_BG) + "|"


            ' propsArr entries are indexed by idx, the same number written into the column's order
            ' attribute. The client can therefore map a column back to its property by position.
            extraCols.Append("propsArr[" + idx.ToString + "]=new Object();propsArr[" + idx.ToString + "].name='" + strFieldName)
            extraCols.Append("';propsArr[" + idx.ToString + "].DRL='" + fieldIsRelationship)
            extraCols.Append("';propsArr[" + idx.ToString + "].data_type='" + strType)
            extraCols.Append("';propsArr[" + idx.ToString + "].data_source='" + strTypeSource)
            extraCols.Append("';propsArr[" + idx.ToString + "].propID='" + strFieldGUID)
            extraCols.Append("';" + vbCrLf)

            elemHead.InnerText = CStr(ds("header"))
            elemColumn = CType(elemCol.CloneNode(True), XmlElement)
            elemColumn.SetAttribute("edit", "FIELD")
            elemColumn.SetAttribute("order", CStr(idx))
            elemColumn.SetAttribute("width", CStr(ds("col_width")))
            elemColumn.SetAttribute("align", CStr(ds("col_alignment")))

            iData = iData & " |"
            ' Numeric and date columns get a sort mode, an input format and the enUS locale. A
            ' date column's format is the property's pattern. Colour columns turn off background
            ' inversion so the colour itself is visible.
            Select Case strType
                Case "integer", "decimal"
                    elemColumn.SetAttribute("sort", "NUMERIC")
                    elemColumn.SetAttribute("inputformat", "#####")
                    elemColumn.SetAttribute("locale", "enUS")
                Case "float"
                    elemColumn.SetAttribute("sort", "NUMERIC")
                    elemColumn.SetAttribute("inputformat", "###.##")
                    elemColumn.SetAttribute("locale", "enUS")
                Case "date"
                    elemColumn.SetAttribute("sort", "DATE")
                    elemColumn.SetAttribute("inputformat", CStr(ds("date_pattern")))
                    elemColumn.SetAttribute("locale", "enUS")
                Case "color"
                    elemColumn.SetAttribute("bgInvert", "false")
                ' Each list column with a cached list gets its own list element numbered from
                ' listIndex, with an empty option first and labels falling back to values. A
                ' missing source or an uncached list uses the empty list 0.
                Case "list", "color list", "filter list"
                    If strType = "color list" Then elemColumn.SetAttribute("bgInvert", "false")
                    If strTypeSource = "" Then
                        elemColumn.SetAttribute("edit", "COMBO:0")
                    Else
                        elemTmp = CCO.Cache.GetListFromCache(strTypeSource, "id")

                        If elemTmp Is Nothing Then
                            elemColumn.SetAttribute("edit", "COMBO:0")
                        Else
                            elemColumn.SetAttribute("edit", "COMBO:" + CStr(listIndex))
                            xrfNodes = elemTmp.SelectNodes("Value")
                            elemTmp = tableDOM.CreateElement("list")
                            elemTmp.SetAttribute("id", CStr(listIndex))
                            elemListItem = tableDOM.CreateElement("listitem")
                            elemListItem.SetAttribute("value", "")
                            elemListItem.SetAttribute("label", "")
                            elemTmp.AppendChild(elemListItem.CloneNode(True))

                            For Each elemCaptured In xrfNodes
                                xrf_value = elemCaptured.GetAttribute("value")
                                xrf_label = elemCaptured.GetAttribute("label")
                                If xrf_label = "" Then
                                    xrf_label = xrf_value
                                End If
                                elemListItem.SetAttribute("value", xrf_value)
                                elemListItem.SetAttribute("label", xrf_label)
                                elemTmp.AppendChild(elemListItem.CloneNode(True))
                            Next elemCaptured
                            RowElement.AppendChild(elemTmp)
                            listIndex = listIndex + 1
                        End If
                    End If
            End Select
            hd.AppendChild(elemHead.CloneNode(True))
            cols.AppendChild(elemColumn)
            idx = idx + 1
            ds.MoveNext()
        End While
        ds.Close()
        'workaround to fix TreeGrid bug with empty bgcolor that doesn't accept empty attribute value
        If rowbg = "" Then rowbg = " "
        ' A related type with one related column and one own column gives rowbg "#ffffff|" +
        ' RELATEDBG + "|" + DESCBY_BG + "|". Dropping the last "|" gives three colours after
        ' split. With no columns and no related type, rowbg is " ", which Left trims to an empty
        ' string.
        extraCols.Append("EMPTYROW_const='" + iData + "';" + vbCrLf + "BGCOLOR_const='" + Microsoft.VisualBasic.Left(rowbg, Microsoft.VisualBasic.Len(rowbg) - 1) + "'.split('|');")

        ' The Script element follows the imported table inside the wrapper, so both reach the
        ' client together.
        elemScript = outDom.CreateElement("Script")
        elemScript.InnerText = extraCols.ToString
        borders.AppendChild(outDom.ImportNode(tableDOM.DocumentElement, True))
        borders.AppendChild(elemScript)
    End Sub

    ''' <summary>
    ''' Loads a Grid item with its columns, column events and grid events. It returns metadata made
    ''' of the grid XML, a generated XSLT that turns a result item tree into grid rows, per-column
    ''' property details, and the List items behind combo columns.
    ''' </summary>
    Friend Sub GetConfigurableGridMetadata(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim grid As XmlElement = CType(inDom.SelectSingleNode("//Item[@type='Grid']"), XmlElement)
        Dim gridItemID As String = Nothing
        If Not grid Is Nothing Then gridItemID = grid.GetAttribute("id")

        ' GetAttribute returns an empty string for a missing id. In Visual Basic, Nothing = "" is
        ' also True, so a missing Grid element ends here too.
        If gridItemID = "" Then
            CCO.XML.SetErrorMessage(outDom, 1, "Criteria is not specified")
            Return
        End If

        Dim requestDoc, responseDoc As XmlDocument
        requestDoc = CCO.XML.CreateXMLDocument()
        responseDoc = CCO.XML.CreateXMLDocument()

        ' The query fetches the grid's query, method and merge path, the method's type, each Grid
        ' Column with its Column Events and their method code, and the Configurable Grid Events.
        ' The {0} placeholder takes the escaped grid id.
        Dim qry As String = "<Item type='Grid' action='get' select='name,query,method,merge_path'>" & _
                "<id>{0}</id>" & _
                "<method>" & _
                    "<Item type='Method' action='get' select='method_type' isCriteria='0'/>" & _
                "</method>" & _
                "<Relationships>" & _
                    "<Item type='Grid Column' action='get' select='visible,label,width,align,xpath,property,starts_nested_row,datatype,sort,select_query,select_method,source_form,sort_order' isCriteria='0'>" & _
                        "<Relationships>" & _
                            "<Item type='Column Event' action='get' select='grid_event,related_id,sort_order' isCriteria='0'>" & _
                                "<related_id>" & _
                                    "<Item type='Method' select='method_code' isCriteria='0'/>" & _
                                "</related_id>" & _
                            "</Item>" & _
                        "</Relationships>" & _
                    "</Item>" & _
                    "<Item type='Configurable Grid Event' action='get' select='grid_event,related_id,sort_order' isCriteria='0'>" & _
                        "<related_id>" & _
                            "<Item type='Method' select='method_code' isCriteria='0'/>" & _
                        "</related_id>" & _
                    "</Item>" & _
                "</Relationships>" & _
                "</Item>"

        qry = String.Format(qry, CCO.XML.EscapeXMLAttribute(gridItemID))
        requestDoc.LoadXml(qry)
        CCO.GetItem.ProcessGetItem(requestDoc, responseDoc)

        If CCO.XML.HasFault(responseDoc, False) Then
            CCO.XML.SetErrorMessage(outDom, 1, CCO.XML.GetFaultDetails(responseDoc))
            Return
        End If

        grid = CCO.XML.GetResponseItem(responseDoc)
        Dim gridMethod As String = CCO.XML.GetItemProperty(grid, "method")
        Dim gridQuery As String = CCO.XML.GetItemProperty(grid, "query")

        ' A grid needs either a method or a query. With neither, error code 2 is returned.
        If gridMethod Is Nothing OrElse gridMethod.Length = 0 Then
            If gridQuery Is Nothing OrElse gridQuery.Length = 0 Then
                CCO.XML.SetErrorMessage(outDom, 2, "Neither query nor method is specified for the Grid")
                Return
            End If
        End If

        Dim sbMetadata As New StringBuilder()
        sbMetadata.Append("<grid>")
        sbMetadata.Append(grid.OuterXml)
        sbMetadata.Append("</grid>")

        Dim gridColumns As XmlNodeList = grid.SelectNodes("Relationships/Item[@type='Grid Column']")

        Dim sbLevels As New StringBuilder(), sb_lists As New StringBuilder(), sb1_lists As New StringBuilder(), sbHeads As New StringBuilder(), sbCols As New StringBuilder
        Dim n As Integer = gridColumns.Count
        ' properties(i) holds the property definition resolved for column i, filled only for
        ' "default" columns. pnum(i) holds the column's full path. For zero columns both arrays
        ' are empty.
        Dim properties(n - 1) As XmlElement
        Dim pnum(n - 1) As String
        Dim prevPath As String = ""
        Dim nestedElemsNumber As Integer = 0
        ' Matches a whole predicate such as @type='Part' or @type="Part Document", capturing the
        ' type name of word characters and spaces.
        Dim vals_reg As New Regex("^@type=['""]([\w ]+)['""]$")

        For i As Integer = 0 To n - 1
            Dim col As XmlElement = CType(gridColumns.Item(i), XmlElement)

            Dim xpath As String = CCO.XML.GetItemProperty(col, "xpath")
            Dim prop_name As String = CCO.XML.GetItemProperty(col, "property")
            Dim starts_nested_row As String = CCO.XML.GetItemProperty(col, "starts_nested_row")

            ' A column that starts a nested row appends its xpath to prevPath, so it and later
            ' columns resolve from there. For four columns where the third starts a row, sbLevels
            ' becomes "2|" here and "2|2|" after the loop, and is trimmed to "2|2". A first column
            ' that starts a row records "0|".
            If starts_nested_row = "1" Then
                prevPath += xpath + "/"
                xpath = "."
                sbLevels.Append(nestedElemsNumber)
                sbLevels.Append("|")
                nestedElemsNumber = 0
            End If
            nestedElemsNumber += 1

            ' With prevPath "Relationships/Item[@type='BOM']/" and xpath ".", the path ends in
            ' "/." and is cut to "Relationships/Item[@type='BOM']". Inner "/./" steps collapse,
            ' and double quotes become single quotes.
            Dim full_path As String = prevPath + xpath
            If full_path.EndsWith("/.") Then
                full_path = full_path.Substring(0, full_path.Length - 2)
            End If

            full_path = full_path.Replace("/./", "/").Replace("""", "'")
            pnum(i) = full_path
            Dim is_list_created As Boolean = False
            Dim edit_format As String
            ' Properties matched by Constants.notUpdatableProps are never editable, whatever their
            ' datatype.
            If Constants.notUpdatableProps.IsMatch(prop_name) Then
                edit_format = "NOEDIT"
            Else
                Dim datatype As String = CCO.XML.GetItemProperty(col, "datatype")
                If datatype = "default" Then
                    'Even though property path ("full_path") may be complex
                    'only last element ("target_itemtype_name[/nested_elem_name]") of such path is used
                    'as name of the property which data type should be taken as basis
                    Dim isRef As Boolean = False
                    ' For "default" columns the property definition is found from the last @type
                    ' predicate chain at the end of full_path. For
                    ' "related_id/Item[@type='Part'][@id='1']", the loop reads "@id='1'", sees the
                    ' ']' before its '[', then reads "@type='Part'" and takes Part as the item
                    ' type.
                    Dim foundMatch As Boolean = full_path.EndsWith("]")
                    Dim target_itemtype_name As String, prop_item_type As XmlElement, prop As XmlElement
                    If foundMatch Then
                        Dim closeBracketIndex As Integer = full_path.Length
                        Dim positionIndex As Integer, openBracketIndex As Integer, tmpIndex As Integer, searchIndex As Integer, predicate As String
                        Dim regexMatches As MatchCollection
                        Dim regexMatch As Match
                        While foundMatch AndAlso Not isRef
                            tmpIndex = closeBracketIndex - 1
                            searchIndex = tmpIndex - 1
                            openBracketIndex = tmpIndex
                            ' This walks left from the closing bracket to its opening bracket,
                            ' skipping any complete bracket pair found in between, so a nested
                            ' predicate does not end the search early.
                            Do
                                searchIndex = openBracketIndex - 1
                                openBracketIndex = full_path.LastIndexOf("[", searchIndex)
                                positionIndex = full_path.LastIndexOf("]", searchIndex)
                            Loop While positionIndex > openBracketIndex
                            closeBracketIndex = openBracketIndex
                            If closeBracketIndex < 1 Then
                                foundMatch = False
                            Else
                                predicate = full_path.Substring(closeBracketIndex + 1, tmpIndex - 1 - closeBracketIndex)
                                regexMatches = vals_reg.Matches(predicate)
                                isRef = regexMatches.Count = 1
                                If isRef Then
                                    regexMatch = regexMatches(0)
                                    target_itemtype_name = regexMatch.Groups(1).Value
                                Else
                                    ' The search continues only while the predicate just read is
                                    ' directly preceded by another ']', that is, within one chain
                                    ' of adjacent predicates.
                                    foundMatch = (full_path.Chars(closeBracketIndex - 1) = "]")
                                End If
                            End If
                        End While
                    End If
                    ' The named item type must be cached and must define a property named like the
                    ' column's property. Otherwise the column is not editable.
                    If isRef Then
                        prop_item_type = CCO.Cache.GetItemTypeFromCache(target_itemtype_name, "name")
                        isRef = Not prop_item_type Is Nothing
                        If isRef Then
                            prop = CCO.Cache.GetPropertyFromCache(prop_item_type.GetAttribute("id"), prop_name)
                            isRef = Not prop Is Nothing
                        End If
                    End If
                    If isRef Then
                        Dim dt As String = prop.GetAttribute("data_type")
                        properties(i) = prop
                        ' Federated, foreign and sequence properties are read-only. List types get
                        ' a list element with the column's index as id, filled by
                        ' AppendListValues, and a COMBO edit pointing to it. Everything else is a
                        ' plain field.
                        If dt = "federated" OrElse dt = "foreign" OrElse dt = "sequence" Then
                            edit_format = "NOEDIT"
                        ElseIf dt = "color list" OrElse dt = "list" OrElse dt = "filter list" Then
                            sb_lists.Append("<list id='")
                            sb_lists.Append(i)
                            sb_lists.Append("'>")
                            AppendListValues(sb_lists, sb1_lists, prop)
                            sb_lists.Append("</list>")
                            edit_format = "COMBO:" + i.ToString()
                            is_list_created = True
                        Else
                            edit_format = "FIELD"
                        End If
                    Else
                        edit_format = "NOEDIT"
                    End If
                ElseIf datatype = "federated" Then
                    edit_format = "NOEDIT"
                Else
                    edit_format = "FIELD"
                End If
            End If
            ' A FIELD column without its own list gets an empty list element with its index, so
            ' every editable column has a list with its position as id.
            If Not is_list_created AndAlso edit_format = "FIELD" Then
                ' It must be some list value (not necessarily column list one)
                sb_lists.Append("<list id='")
                sb_lists.Append(i)
                sb_lists.Append("'/>")
            End If

            Dim head_text As String = CCO.XML.GetItemProperty(col, "label")
            sbHeads.Append("<th align='c'>")
            sbHeads.Append(CCO.XML.EscapeXMLAttribute(head_text))
            sbHeads.Append("</th>")


            Dim align As String = CCO.XML.GetItemProperty(col, "align")
            Dim visible As String = CCO.XML.GetItemProperty(col, "visible")
            Dim width As String = CCO.XML.GetItemProperty(col, "width")
            ' A hidden column is kept in place with zero width and cannot be resized, so column
            ' positions stay aligned with the heads, lists and propsArr-style indexes.
            If visible = "0" Then
                width = "0"
            End If
            sbCols.Append("<column order='")
            sbCols.Append(i)
            sbCols.Append("' width='")
            sbCols.Append(width)
            sbCols.Append("' ")
            If visible = "0" Then
                sbCols.Append("resizable='false' ")
            End If
            sbCols.Append("align='")
            sbCols.Append(align)
            sbCols.Append("' edit='")
            sbCols.Append(edit_format)
            sbCols.Append("'/>")
        Next

        ' This records the column count of the last level. With no columns, nothing is recorded
        ' and the levels attribute stays empty.
        If nestedElemsNumber > 0 Then
            sbLevels.Append(nestedElemsNumber)
            sbLevels.Append("|")
        End If
        If sbLevels.Length > 0 Then
            sbLevels.Remove(sbLevels.Length - 1, 1)
        End If

        ' The filter skips any Item that is marked for delete or purge, or that sits inside one.
        Dim curIDRestriction As String = "[not(ancestor-or-self::Item[@action='delete' or @action='purge'])]"

        sbMetadata.Append("<xslt>")

        sbMetadata.Append("<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform' xmlns:msxsl='urn:schemas-microsoft-com:xslt' xmlns:aras='http://www.aras-corp.com' xmlns:usr='urn:the-xml-files:xslt'>")

        ' These script functions are called from the generated templates. initItemCSS normalises
        ' spacing in a single css node. getPropertyStyle pulls one style value out of a
        ' ".property{...}" block. getPropertyStyleEx falls back from css to fed_css.
        sbMetadata.Append("<msxsl:script language='JScript' implements-prefix='usr'><![CDATA[function initItemCSS(css) { " & _
            " if (css.length != 1) return ''; " & _
            " css = css[0].text.replace(/[ \\t]*\\{[ \\t]*/g, '{'); " & _
            " css = css.replace(/[ \\t]*\\}[ \\t]*/g, '}'); " & _
            " css = css.replace(/[ \\t]*:[ \\t]*/g, ':'); " & _
            " css = css.replace(/[ \\t]*;[ \\t]*/g, ';'); " & _
            " css = css.replace(/[ \\t]*-[ \\t]*/g, '-'); " & _
            " return css;" & _
            "}" & _
            "var styleTmplt = new RegExp();" & _
            "function getPropertyStyle(css, propName, styleName) { " & _
            " styleTmplt.compile('.' + propName + '(\\{.*?\\})'); " & _
            " if (css.search(styleTmplt) == -1) return ''; " & _
            " var styles = RegExp.$1; " & _
            " styleTmplt.compile('[\\{;]' + styleName + ':(.*?)[;\\}]'); " & _
            " if (styles.search(styleTmplt) == -1) return ''; " & _
            " return RegExp.$1;" & _
            "}" & _
            "function getPropertyStyleEx(css, fed_css, propName, styleName) { " & _
            " var style = getPropertyStyle(css, propName, styleName); " & _
            " if (!style) style = getPropertyStyle(fed_css, propName, styleName); " & _
            " return style;" & _
            "}" & _
            "var colorTmplt = /#[a-fA-F0-9]{6}/;" & _
            "function isGoodColor(color) { " & _
            " if (color.length != 1) return false; " & _
            " var colorVal = color[0].text; " & _
            " return colorTmplt.test(colorVal);" & _
            "}]]></msxsl:script>")

        sbMetadata.Append("<xsl:output method='xml' version='1.0' omit-xml-declaration='yes' encoding='UTF-8'/>")

        ' calcXPath climbs from currentNd until it reaches a node with at least as many
        ' descendants as targetNd, then emits each step on the way back down. From a BOM Item
        ' under A/Relationships it yields "/Relationships/Item[@type='BOM'][@id='2']", with Item
        ' steps carrying their type and id.
        sbMetadata.Append("<xsl:template name='calcXPath'>")
        sbMetadata.Append("<xsl:param name='targetNd'/>")
        sbMetadata.Append("<xsl:param name='currentNd'/>")
        sbMetadata.Append("<xsl:call-template name='calcXPath_step2'>")
        sbMetadata.Append("<xsl:with-param name='targetCount' select='count($targetNd//*)' />")
        sbMetadata.Append("<xsl:with-param name='currentNd' select='$currentNd' />")
        sbMetadata.Append("</xsl:call-template>")
        sbMetadata.Append("</xsl:template>")

        sbMetadata.Append("<xsl:template name='calcXPath_step2'>")
        sbMetadata.Append("<xsl:param name='targetCount'/>")
        sbMetadata.Append("<xsl:param name='currentNd'/>")
        sbMetadata.Append("<xsl:if test='$targetCount &gt; count($currentNd//*)'>")
        sbMetadata.Append("<xsl:call-template name='calcXPath_step2'>")
        sbMetadata.Append("<xsl:with-param name='targetCount' select='$targetCount'/>")
        sbMetadata.Append("<xsl:with-param name='currentNd' select='$currentNd/..'/>")
        sbMetadata.Append("</xsl:call-template>")
        sbMetadata.Append("/<xsl:value-of select='local-name($currentNd)'/>")
        sbMetadata.Append("<xsl:if test=""local-name($currentNd)='Item'"">")
        sbMetadata.Append("<xsl:if test='$currentNd/@type'>[@type='<xsl:value-of select='$currentNd/@type'/>']</xsl:if>")
        sbMetadata.Append("[@id='<xsl:value-of select='$currentNd/@id'/>']")
        sbMetadata.Append("</xsl:if>")
        sbMetadata.Append("</xsl:if>")
        sbMetadata.Append("</xsl:template>")

        ' The root template writes the grid table with its levels, headers, column specs and combo
        ' lists, then fills the rows from the same context node in TableContent mode.
        sbMetadata.Append("<xsl:template match='*'>")
        sbMetadata.Append("<table delim='|' editable='true' levels='")
        sbMetadata.Append(sbLevels.ToString)
        sbMetadata.Append("' font='Dialog-9' enableHTML='false' sel_bgColor='#ffffff' sel_TextColor='#ffffff' draw_grid='true' multiselect='true' column_draggable='false' enterAsTab='false' bgInvert='true'>")
        sbMetadata.Append("<thead>")
        sbMetadata.Append(sbHeads.ToString)
        sbMetadata.Append("</thead>")
        sbMetadata.Append("<columns>")
        sbMetadata.Append(sbCols.ToString)
        sbMetadata.Append("</columns>")
        sbMetadata.Append(sb_lists.ToString)
        sbMetadata.Append("<xsl:apply-templates select='self::*' mode='TableContent'/>")
        sbMetadata.Append("</table>")
        sbMetadata.Append("</xsl:template>")

        ' Each top-level Item becomes a row. Its id is the text "Item[@type='T'][@id='I']", and
        ' pNd0 keeps the node so nested rows can compute their paths from it. The type test is
        ' written with the text {$RootItemTypeName}.
        sbMetadata.Append("<xsl:template match='*' mode='TableContent'><xsl:for-each select=""Item")
        sbMetadata.Append("[@type='{$RootItemTypeName}']")
        sbMetadata.Append(curIDRestriction)
        sbMetadata.Append("""><xsl:variable name='id0'>Item[@type='<xsl:value-of select='@type'/>'][@id='<xsl:value-of select='@id'/>']</xsl:variable><xsl:variable name='pNd0' select='.'/><Item><xsl:attribute name='id'><xsl:value-of select='$id0'/></xsl:attribute>")
        Dim nestedRowNumber As Integer = 0
        For i As Integer = 0 To n - 1
            Dim col As XmlElement = CType(gridColumns.Item(i), XmlElement)

            Dim xpath As String = CCO.XML.GetItemProperty(col, "xpath")
            Dim prop_name As String = CCO.XML.GetItemProperty(col, "property")
            Dim datatype As String = CCO.XML.GetItemProperty(col, "datatype")
            Dim starts_nested_row As String = CCO.XML.GetItemProperty(col, "starts_nested_row")
            Dim temp_var As String = "tt" + i.ToString()
            ' A nested-row column closes the current row Item and opens a for-each over its xpath.
            ' The row id is the parent row id followed by calcXPath from the parent node, so ids
            ' read as paths from the root item, and pid holds the parent id. These for-each
            ' elements stay open until the end of the template.
            If starts_nested_row = "1" Then
                nestedRowNumber += 1
                Dim rowNumStr As String = nestedRowNumber.ToString, varId As String = "id" + rowNumStr, varPNd As String = "pNd" + rowNumStr

                Dim varPrevId As String = "id" + (nestedRowNumber - 1).ToString()
                Dim varPrevPNd As String = "pNd" + (nestedRowNumber - 1).ToString()
                Dim varT As String = "t" + rowNumStr

                sbMetadata.Append("</Item>")
                sbMetadata.Append("<xsl:for-each select=""")
                sbMetadata.Append(CCO.XML.EscapeXMLAttribute(xpath))
                sbMetadata.Append(curIDRestriction)
                sbMetadata.Append(""">")
                sbMetadata.Append("<xsl:variable name='")
                sbMetadata.Append(varT)
                sbMetadata.Append("'><xsl:call-template name='calcXPath'>")
                sbMetadata.Append("<xsl:with-param name='targetNd' select='$")
                sbMetadata.Append(varPrevPNd)
                sbMetadata.Append("'/>")
                sbMetadata.Append("<xsl:with-param name='currentNd' select='.'/>")
                sbMetadata.Append("</xsl:call-template>")
                sbMetadata.Append("</xsl:variable>")
                sbMetadata.Append("<xsl:variable name='")
                sbMetadata.Append(varPNd)
                sbMetadata.Append("' select='.'/>")
                sbMetadata.Append("<xsl:variable name='")
                sbMetadata.Append(varId)
                sbMetadata.Append("'><xsl:value-of select='$")
                sbMetadata.Append(varPrevId)
                sbMetadata.Append("'/><xsl:value-of select='$")
                sbMetadata.Append(varT)
                sbMetadata.Append("'/>")
                sbMetadata.Append("</xsl:variable>")
                sbMetadata.Append("<Item><xsl:attribute name='id'><xsl:value-of select='$")
                sbMetadata.Append(varId)
                sbMetadata.Append("'/></xsl:attribute>")
                sbMetadata.Append("<xsl:attribute name='pid'><xsl:value-of select='$")
                sbMetadata.Append(varPrevId)
                sbMetadata.Append("'/></xsl:attribute>")
                'current xpath in such format : .
                xpath = "."
            End If
            ' temp_var_xpath is the item context used to find css and fed_css. tt{i} selects the
            ' column's property under that context, and multi-value columns also filter out
            ' deleted items.
            Dim temp_var_xpath As String = CCO.XML.EscapeXMLAttribute(xpath)
            xpath = xpath + "/" + prop_name
            Dim prop_type As String = ""
            Dim pr As XmlElement = Nothing
            Dim prName As String
            If datatype = "default" Then
                pr = properties(i)
                If Not pr Is Nothing Then
                    prop_type = pr.GetAttribute("data_type")
                    prName = pr.GetAttribute("name")
                End If
            End If

            sbMetadata.Append("<xsl:variable name='")
            sbMetadata.Append(temp_var)
            sbMetadata.Append("' select=""")
            sbMetadata.Append(CCO.XML.EscapeXMLAttribute(xpath))
            If datatype = "bound_multi" OrElse datatype = "unbound_multi" Then
                sbMetadata.Append(curIDRestriction)
            End If
            sbMetadata.Append("""/>")
            sbMetadata.Append("<prop>")

            ' Only "default" columns with a resolved property get styling. The property's css or
            ' fed_css entries may set textColor, bgColor and a font written as family-style-size,
            ' for example "Arial-italic-10".
            If datatype = "default" And Not pr Is Nothing Then
                sbMetadata.Append("<xsl:variable name='itemCssVar' select='usr:initItemCSS(")
                sbMetadata.Append(temp_var_xpath)
                sbMetadata.Append("/css)' />")
                sbMetadata.Append("<xsl:variable name='itemFedCssVar' select='usr:initItemCSS(")
                sbMetadata.Append(temp_var_xpath)
                sbMetadata.Append("/fed_css)' />")
                sbMetadata.Append("<xsl:if test=""$itemCssVar!='' or $itemFedCssVar!=''"">")
                sbMetadata.Append("<xsl:variable name='font_color' select='usr:getPropertyStyleEx($itemCssVar,$itemFedCssVar,""")
                sbMetadata.Append(prName)
                sbMetadata.Append(""",""color"")' />")
                sbMetadata.Append("<xsl:if test=""$font_color!=''"">")
                sbMetadata.Append("<xsl:attribute name='textColor'><xsl:value-of select='$font_color' /></xsl:attribute>")
                sbMetadata.Append("</xsl:if>")
                sbMetadata.Append("<xsl:variable name='background_color' select='usr:getPropertyStyleEx($itemCssVar,$itemFedCssVar,""")
                sbMetadata.Append(prName)
                sbMetadata.Append(""",""background-color"")' />")
                sbMetadata.Append("<xsl:if test=""$background_color!=''"">")
                sbMetadata.Append("<xsl:attribute name='bgColor'><xsl:value-of select='$background_color' /></xsl:attribute>")
                sbMetadata.Append("</xsl:if>")
                sbMetadata.Append("<xsl:variable name='font_family' select='usr:getPropertyStyleEx($itemCssVar,$itemFedCssVar,""")
                sbMetadata.Append(prName)
                sbMetadata.Append(""",""font-family"")' />")
                sbMetadata.Append("<xsl:if test=""$font_family!=''"">")
                sbMetadata.Append("<xsl:attribute name='font'><xsl:value-of select='$font_family' />")
                sbMetadata.Append("<xsl:variable name='font_style' select='usr:getPropertyStyleEx($itemCssVar,$itemFedCssVar,""")
                sbMetadata.Append(prName)
                sbMetadata.Append(""",""font-style"")' />")
                sbMetadata.Append("<xsl:if test=""$font_style!=''"">-<xsl:value-of select='$font_style' /></xsl:if>")
                sbMetadata.Append("<xsl:variable name='font_size' select='usr:getPropertyStyleEx($itemCssVar,$itemFedCssVar,""")
                sbMetadata.Append(prName)
                sbMetadata.Append(""",""font-size"") ' />")
                sbMetadata.Append("<xsl:if test=""$font_size!=''"">-<xsl:value-of select='$font_size' /></xsl:if>")
                sbMetadata.Append("</xsl:attribute>")
                sbMetadata.Append("</xsl:if>")
                sbMetadata.Append("</xsl:if>")
            End If
            'End of CSS Processing
            sbMetadata.Append("<xsl:choose>")
            ' A missing value is flagged with is_null. Several values are joined with line breaks
            ' for multi-value columns; for any other column the cell shows a fixed message. A
            ' single value is rendered by data type.
            sbMetadata.Append("<xsl:when test='not($")
            sbMetadata.Append(temp_var)
            sbMetadata.Append(")'><xsl:attribute name='is_null'>true</xsl:attribute></xsl:when>")
            sbMetadata.Append("<xsl:when test='count($")
            sbMetadata.Append(temp_var)
            sbMetadata.Append(") &gt; 1'>")
            If datatype = "bound_multi" OrElse datatype = "unbound_multi" Then
                sbMetadata.Append("<xsl:for-each select='$")
                sbMetadata.Append(temp_var)

                ' Add new line as separator between values
                sbMetadata.Append("'><xsl:if test='position() != 1'><xsl:text disable-output-escaping='yes'>&amp;</xsl:text>#xA;</xsl:if><xsl:value-of select='.' /></xsl:for-each>")
            Else
                ' Handle case when more than one node has been found
                sbMetadata.Append("More than one node found-definition invalid")
            End If
            sbMetadata.Append("</xsl:when>")
            sbMetadata.Append("<xsl:otherwise>")
            ' A boolean is written as an escaped checkbox tag carrying the value as its state, and
            ' an image as an escaped img tag. An item shows its keyed_name attribute, md5 shows a
            ' fixed mask, and colours set the cell background as well as showing the value.
            If datatype = "default" Then
                If prop_type = "boolean" Then
                    sbMetadata.Append("&lt;checkbox state=""<xsl:value-of select='$")
                    sbMetadata.Append(temp_var)
                    sbMetadata.Append("'/>""/&gt;")
                ElseIf prop_type = "image" Then
                    sbMetadata.Append("&lt;img src=""<xsl:value-of select='$")
                    sbMetadata.Append(temp_var)
                    sbMetadata.Append("'/>""/&gt;")
                ElseIf prop_type = "item" Then
                    sbMetadata.Append("<xsl:value-of select='$")
                    sbMetadata.Append(temp_var)
                    sbMetadata.Append("/@keyed_name'/>")
                ElseIf prop_type = "md5" Then
                    sbMetadata.Append("***")
                ElseIf prop_type = "color list" Or prop_type = "color" Then
                    sbMetadata.Append("<xsl:attribute name='bgColor'><xsl:value-of select='$")
                    sbMetadata.Append(temp_var)
                    sbMetadata.Append("'/></xsl:attribute>")
                    sbMetadata.Append("<xsl:value-of select='$")
                    sbMetadata.Append(temp_var)
                    sbMetadata.Append("'/>")
                Else
                    sbMetadata.Append("<xsl:value-of select='$")
                    sbMetadata.Append(temp_var)
                    sbMetadata.Append("'/>")
                End If
            Else
                sbMetadata.Append("<xsl:value-of select='$")
                sbMetadata.Append(temp_var)
                sbMetadata.Append("'/>")
            End If
            sbMetadata.Append("</xsl:otherwise>")
            sbMetadata.Append("</xsl:choose>")
            sbMetadata.Append("</prop>")

        Next
        sbMetadata.Append("</Item>")
        ' One for-each is closed per nested row level, and then the outer for-each and the
        ' template are closed.
        For i As Integer = 0 To nestedRowNumber - 1
            sbMetadata.Append("</xsl:for-each>")
        Next
        sbMetadata.Append("</xsl:for-each></xsl:template>")


        sbMetadata.Append("</xsl:stylesheet>")
        sbMetadata.Append("</xslt>")

        ' Each column entry carries its full path. For a resolved property it also carries
        ' data_type, data_source, the target item type name for item properties, pattern,
        ' is_required and stored_length, each only when non-empty.
        sbMetadata.Append("<columns>")
        For i As Integer = 0 To n - 1
            Dim prop As XmlElement = properties(i)
            sbMetadata.Append("<column xpath='")
            sbMetadata.Append(CCO.XML.EscapeXMLAttribute(pnum(i)))
            sbMetadata.Append("' ")
            If Not prop Is Nothing Then
                Dim dt As String = prop.GetAttribute("data_type")
                If dt.Length > 0 Then
                    sbMetadata.Append("data_type='")
                    sbMetadata.Append(dt)
                    sbMetadata.Append("' ")
                End If
                Dim ds As String = prop.GetAttribute("data_source")
                If ds.Length > 0 Then
                    sbMetadata.Append("data_source='")
                    sbMetadata.Append(ds)
                    sbMetadata.Append("' ")

                    If dt = "item" Then
                        Dim prop_item_type As XmlElement = CCO.Cache.GetItemTypeFromCache(ds, "id")
                        If Not prop_item_type Is Nothing Then
                            sbMetadata.Append("type='")
                            sbMetadata.Append(prop_item_type.GetAttribute("name"))
                            sbMetadata.Append("' ")
                        End If
                    End If

                End If
                ds = prop.GetAttribute("pattern")
                If ds.Length > 0 Then
                    sbMetadata.Append("pattern='")
                    sbMetadata.Append(ds)
                    sbMetadata.Append("' ")
                End If

                ds = prop.GetAttribute("is_required")
                If ds.Length > 0 Then
                    sbMetadata.Append("is_required='")
                    sbMetadata.Append(ds)
                    sbMetadata.Append("' ")
                End If

                ds = prop.GetAttribute("stored_length")
                If ds.Length > 0 Then
                    sbMetadata.Append("stored_length='")
                    sbMetadata.Append(ds)
                    sbMetadata.Append("' ")
                End If


            End If
            sbMetadata.Append("/>")
        Next
        sbMetadata.Append("</columns>")

        ' The raw List items that AppendListValues collected are passed through so the client can
        ' use values, sort orders and filters.
        sbMetadata.Append("<lists>")
        sbMetadata.Append(sb1_lists.ToString)
        sbMetadata.Append("</lists>")

        ' Assigning InnerXml parses the whole assembled string at once. Any malformed fragment
        ' makes it throw instead of producing partial output.
        Dim borders As XmlElement = CCO.XML.MakeBorders(outDom)
        borders.InnerXml = sbMetadata.ToString()
    End Sub

    ''' <summary>
    ''' Fetches the List named by the property's data_source with its Value or Filter Value
    ''' children. It appends escaped listitem elements to Lists and the raw List item XML to
    ''' ListsXML. On a fault nothing is appended, so the caller's list element stays empty.
    ''' </summary>
    Private Sub AppendListValues(ByVal Lists As StringBuilder, ByVal ListsXML As StringBuilder, ByVal prop As XmlElement)
        Dim listID As String = prop.GetAttribute("data_source")
        Dim listDataType As String = prop.GetAttribute("data_type")

        Dim req_item As XmlDocument
        Dim req_list As XmlElement
        Dim req_query As New StringBuilder

        req_query.Append("<Item type='List' id='")
        req_query.Append(listID)
        req_query.Append("' action='get' select='id'>")
        req_query.Append("<Relationships>")
        req_query.Append("<Item type='")
        If listDataType = "filter list" Then
            req_query.Append("Filter Value")
        Else
            req_query.Append("Value")
        End If
        ' Filter lists also select the filter field, so the raw list passed to the client can be
        ' used for filtering.
        req_query.Append("' action='get' select='sort_order,value,label")
        If listDataType = "filter list" Then
            req_query.Append(",filter")
        End If
        req_query.Append("'/>")
        req_query.Append("</Relationships>")
        req_query.Append("</Item>")
        req_item = CCO.XML.CreateXMLDocument(req_query.ToString)
        Dim res As XmlDocument = CCO.XML.CreateXMLDocument()
        CCO.GetItem.ProcessGetItem(req_item, res)
        If CCO.XML.HasFault(res, False) Then Exit Sub
        req_list = CCO.XML.GetResponseItem(res)
        Dim valueNodes As XmlNodeList = req_list.SelectNodes("Relationships/Item")
        Dim item As XmlElement
        Dim value, label As String

        ListsXML.Append(req_list.OuterXml)
        ' The grid list always starts with an empty option. Each value follows, and a value
        ' without a label, for example value 'a', shows as label 'a'.
        Lists.Append("<listitem value='' label=''/>")
        For Each item In valueNodes
            value = CCO.XML.GetItemProperty(item, "value")
            label = CCO.XML.GetItemProperty(item, "label")
            If label Is Nothing OrElse label.Length = 0 Then
                label = value
            End If
            Lists.Append("<listitem value=""")
            Lists.Append(CCO.XML.EscapeXMLAttribute(value))
            Lists.Append(""" label=""")
            Lists.Append(CCO.XML.EscapeXMLAttribute(label))
            Lists.Append("""/>")
        Next
    End Sub
End Class
