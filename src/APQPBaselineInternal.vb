Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Security

''' <summary>
''' Copies a DFMEA or Process Planner structure into new rows, either as a new version ("version"
''' mode) or as a clone or copy, by generating one batch of SQL and running it in a single call.
''' Main checks the input and sets the mode fields, then calls fastGetItem, prepare4version and
''' getSqls in that order. Each step relies on what the step before it left behind: the fetched
''' structure in outDom, the new_id and new_source_id values on its nodes, and the per-type metadata
''' cached by getItemType.
''' </summary>
Class APQPBaselineInternal
    Inherits CCProxy

    ''' <summary>
    ''' Per-instance cache of type metadata built by getItemType, keyed by type name. A type missing
    ''' from the item type cache is stored as Nothing, so later lookups return Nothing at once
    ''' instead of querying again.
    ''' </summary>
    Private ItemTypesDict As New Hashtable
    ''' <summary>
    ''' Marker placed around "id" in the propVals templates, giving "$id$". getSqls and
    ''' getSqls4Characteristics replace it with the quoted new id of each row.
    ''' </summary>
    Private sysDelim As String = "$"
    ''' <summary>
    ''' Number of rows grouped into one INSERT ... SELECT built from UNION ALL parts. For example,
    ''' 65 items of one type produce flushes after the 30th and 60th item, and the last 5 are
    ''' written after the loop.
    ''' </summary>
    Private MAX_UNION_ALL_NUMBER As Integer = 30
    ''' <summary>
    ''' Main sets this from mode. getItemType reads it for its do_copy rule and for the generation
    ''' and config_id expressions, so it must be set before the first getItemType call.
    ''' </summary>
    Private createNewVersion As Boolean = True 'true - create new versions; false - Clone, Save As or Copy is performed
    Private characteristicsTypeName As String = "Characteristic"
    Private partCharTypeName As String = "Part Characteristic"
    Private dfmeaTypeName As String = "DFMEA"
    ''' <summary>
    ''' Quoted SQL name list inserted into a NOT IN clause in getItemType. Relationship types named
    ''' here are left out of the Characteristic where-used tables, so their related_id is not
    ''' repointed in version mode.
    ''' </summary>
    Private notUpdatedItemTypesByChars4dfmea As String = "'DFMEA Function Characteristic'"
    Private procPlannerTypeName As String = "Process Planner"
    Private notUpdatedItemTypesByChars4ProcPlanner As String = "'Operation Characteristic'"
    ''' <summary>
    ''' fastGetItem fills this from one of the two per-type lists before getItemType builds the
    ''' Characteristic metadata that reads it.
    ''' </summary>
    Private notUpdatedItemTypesByChars As String = ""
    ''' <summary>
    ''' fastGetItem sets this to one of the two paths below. prepare4version and
    ''' getSqls4Characteristics use it to find Characteristic nodes under the base item.
    ''' </summary>
    Private XPath2Chars As String = "" 'XPath to Characteristics
    Private XPathResult As String = "/Envelope/Body/Result"
    ''' <summary>
    ''' For a DFMEA, Characteristic items sit three relationship hops below the base item; for a
    ''' Process Planner (next field) they sit two hops below.
    ''' </summary>
    Private dfmeaXPath2Chars As String = "Relationships/Item/related_id/Item/Relationships/Item/related_id/Item/Relationships/Item/related_id/Item[@type='" & characteristicsTypeName & "']"
    Private procPlannerXPath2Chars As String = "Relationships/Item/related_id/Item/Relationships/Item/related_id/Item[@type='" & characteristicsTypeName & "']"
    Private errorMessagePrefix As String = "APQPBaselineInternal: "
    ''' <summary>
    ''' Holds "version", "clone" or "copy"; Main rejects any other value before the work starts.
    ''' </summary>
    Private mode As String
    ''' <summary>
    ''' True only in clone mode with do_copy_chars="1". While it is false outside version mode,
    ''' Characteristic items keep their ids and are not inserted again.
    ''' </summary>
    Private doCopyChars As Boolean = False
    Private partTypeName As String = "Part"
    Private partFamilyTypeName As String = "Part Family"
    ''' <summary>
    ''' Target Part or Part Family. Main accepts only these two type names.
    ''' </summary>
    Private copyCharsToTypeName As String
    Private copyCharsToID As String
    ''' <summary>
    ''' Previous Part or Part Family id, with single quotes doubled because it is pasted into SQL
    ''' string literals.
    ''' </summary>
    Private oldPartOrPFID As String

    Public Sub New(ByRef callContext As CallContext)
        ' Passes the call context to CCProxy, which supplies the CCO services used throughout.
        MyBase.New(callContext)
    End Sub

    ''' <summary>
    ''' Writes either an error, with codes 122 to 125 and a prefixed message, or the fetched
    ''' structure with its base item content replaced by "ok" into outDom. Each Exit Sub stops
    ''' before any SQL runs, so a rejected input changes nothing in the database.
    ''' </summary>
    Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim basicID As String
        ' The item to process is expected as the Item element inside the body of the Method item.
        Dim basicIT As XmlElement = inDom.SelectSingleNode("//Item[@type='Method']/body/Item")
        Dim basicTypeName As String
        Dim doc As XmlDocument = CCO.XML.CreateXMLDocument()

        Dim inn As InnovatorDatabase = CCO.DB.InnDatabase
        Dim sqls As String = ""

        If IsNothing(basicIT) Then
            SetErrorMessage(outDom, 122, errorMessagePrefix & "The input item is not specified")
            Exit Sub
        Else
            basicTypeName = basicIT.GetAttribute("type")
            If (basicTypeName = "") Or ((basicTypeName <> dfmeaTypeName) And (basicTypeName <> procPlannerTypeName)) Then
                SetErrorMessage(outDom, 123, errorMessagePrefix & "The type of input item is not specified or does not belong to QP Documents Types")
                Exit Sub
            Else
                basicID = basicIT.GetAttribute("id")
                If basicID = "" Then
                    SetErrorMessage(outDom, 124, errorMessagePrefix & "The id of input item is not specified")
                    Exit Sub
                Else
                    'read operation mode attribute
                    mode = basicIT.GetAttribute("mode")
                    ' "version" copies versionable dependent items. "clone" and "copy"
                    ' additionally require a copy_clone_attrs child that describes the target.
                    If mode = "version" Then
                        createNewVersion = True
                    ElseIf mode = "clone" Or mode = "copy" Then
                        createNewVersion = False
                        Dim copy_clone_attrs As XmlElement = basicIT.SelectSingleNode("copy_clone_attrs")
                        If IsNothing(copy_clone_attrs) Then
                            SetErrorMessage(outDom, 125, errorMessagePrefix & "The input copy_clone_attrs node is not specified.")
                            Exit Sub
                        Else
                            copyCharsToTypeName = copy_clone_attrs.GetAttribute("to_type_name")
                            If copyCharsToTypeName <> partTypeName And copyCharsToTypeName <> partFamilyTypeName Then
                                SetErrorMessage(outDom, 125, errorMessagePrefix & copyCharsToTypeName & " has to be " & partTypeName & " or " & partFamilyTypeName)
                                Exit Sub
                            End If
                            ' Single quotes are doubled because copyCharsToID is concatenated into
                            ' SQL literals in getSqls4Characteristics.
                            copyCharsToID = copy_clone_attrs.GetAttribute("to_id").Replace("'", "''")
                            If copy_clone_attrs.GetAttribute("do_copy_chars") = "1" Then
                                doCopyChars = True
                            Else
                                doCopyChars = False
                            End If
                            ' Copy mode never duplicates characteristics, whatever the
                            ' do_copy_chars attribute says.
                            If mode = "copy" Then
                                doCopyChars = False
                            End If
                            oldPartOrPFID = copy_clone_attrs.GetAttribute("old_part_or_part_family").Replace("'", "''")
                        End If
                    Else
                        SetErrorMessage(outDom, 125, errorMessagePrefix & "The mode '" & basicIT.GetAttribute("mode") & "' is unknown mode.")
                        Exit Sub
                    End If

                    ' fastGetItem writes either the fetched structure or a fault into outDom; the
                    ' fault check below depends on that.
                    fastGetItem(basicIT, outDom)

                    If HasFault(outDom, True) Then
                        SetErrorMessage(outDom, 123, errorMessagePrefix & "Get of basic structure is failed", errorMessagePrefix & "Get of basic structure is failed: " & CCO.XML.GetFaultString(outDom))
                        Exit Sub
                    Else
                        'prepare Item skelet for version
                        basicIT = outDom.SelectSingleNode("//Item[@type='" & basicTypeName & "' and @id='" & basicID & "']")
                        ' Must run before getSqls, whose INSERT and UPDATE statements take every
                        ' new id from the attributes set here.
                        prepare4version(basicIT)

                        'update new items created as Copy or Save As
                        sqls &= getSqls(basicIT)

                        If sqls <> "" Then
                            'execute sqls
                            inn.ExecuteSQL(sqls)
                        End If
                        ' After the SQL has run, the base item content is replaced with "ok", so
                        ' the caller gets a marker instead of the full structure.
                        basicIT.InnerXml = "ok"
                    End If
                End If
            End If
        End If
    End Sub

    'get structure for version

    Private Sub fastGetItem(ByRef basicItem As XmlElement, ByRef outDom As XmlDocument)
        ' Builds one GetItemConfig request for the base item. It merges the saved query XML of
        ' every grid shown by a Relationship View on the base type's relationship types, drops
        ' items that will not be copied, narrows every select, and applies the request into
        ' outDom.
        Dim doc As XmlDocument
        Dim obj As XmlElement
        Dim sqlQuery As String
        Dim keepItem As Boolean

        Dim basicTypeName As String = basicItem.GetAttribute("type")
        Dim basicID As String = basicItem.GetAttribute("id")
        Try
            ' SecurityElement.Escape escapes XML special characters so the type and id form valid
            ' attributes; a parse failure is reported with code 2.
            doc = CCO.XML.CreateXMLDocument("<Item type='" + SecurityElement.Escape(basicTypeName) + "' id='" + SecurityElement.Escape(basicID) + "' action='GetItemConfig'>" +
                "<Relationships/>" +
            "</Item>")
        Catch ex As Exception
            SetErrorMessage(outDom, 2, "Type = " & basicTypeName & " or id = " & basicID & " is invalid")
            Exit Sub
        End Try

        Dim inn As InnovatorDatabase = CCO.DB.InnDatabase

        Dim gridTableName As String = ""
        Dim rTableName As String = ""
        Dim rtTableName As String = ""
        Dim itTableName As String = ""

        Dim upObj As XmlElement
        Dim processedRelationships As New ArrayList()
        Dim isProcessingPass As Boolean = True

        Dim itemType As XmlElement
        Dim tableName As String = ""
        Dim fieldName As String = ""

        ' Sets the instance fields that later steps read: the exclusion list used by getItemType
        ' and the characteristic XPath used by prepare4version and getSqls4Characteristics.
        Select Case basicTypeName
            Case dfmeaTypeName
                notUpdatedItemTypesByChars = notUpdatedItemTypesByChars4dfmea
                XPath2Chars = dfmeaXPath2Chars
            Case procPlannerTypeName
                notUpdatedItemTypesByChars = notUpdatedItemTypesByChars4ProcPlanner
                XPath2Chars = procPlannerXPath2Chars
            Case Else
                SetErrorMessage(outDom, 125, errorMessagePrefix & "The type basicTypeName is not " & dfmeaTypeName & " and is not " & procPlannerTypeName)
                Exit Sub
        End Select


        'get GridTableName
        itemType = CCO.Cache.GetItemTypeFromCache("Grid", "name")
        If Not IsNothing(itemType) Then
            gridTableName = inn.GetTableName(itemType.GetAttribute("instance_data"))
        End If
        'get RelationshipViewTableName
        itemType = CCO.Cache.GetItemTypeFromCache("Relationship View", "name")
        If Not IsNothing(itemType) Then
            rTableName = inn.GetTableName(itemType.GetAttribute("instance_data"))
        End If
        'get RelationshipTypeTableName
        itemType = CCO.Cache.GetItemTypeFromCache("RelationshipType", "name")
        If Not IsNothing(itemType) Then
            rtTableName = inn.GetTableName(itemType.GetAttribute("instance_data"))
        End If

        'get ItemTypeTableName
        itemType = CCO.Cache.GetItemTypeFromCache("ItemType", "name")
        If Not IsNothing(itemType) Then
            itTableName = inn.GetTableName(itemType.GetAttribute("instance_data"))
        End If

        ' Walks ItemType by name, then RelationshipType with that source, then Relationship View,
        ' then Grid, and returns the stored query text of each grid. There is one row per
        ' relationship view of the base type.
        sqlQuery = "SELECT query FROM " & gridTableName & " WHERE id IN (SELECT grid FROM " & rTableName
        sqlQuery &= " WHERE source_id IN (SELECT id FROM " & rtTableName & " WHERE source_id IN " _
         & " (SELECT id FROM " & itTableName & " WHERE name='" & basicTypeName & "')))"

        Dim Result As InnovatorDataSet = inn.ExecuteSelect(sqlQuery)
        While Not Result.Eof()
            fieldName = Result("query")
            ' The stored query uses {id} and {type} placeholders, which are filled with the
            ' escaped base id and type so the text still parses as XML.
            fieldName = fieldName.Replace("{id}", SecurityElement.Escape(basicID))
            fieldName = fieldName.Replace("{type}", SecurityElement.Escape(basicTypeName))
            Try

                Dim doc0 As XmlDocument = CCO.XML.CreateXMLDocument(fieldName)
                ' The wrapper element is created by doc, so the imported nodes belong to doc and
                ' can later be appended into its tree without importing them again.
                Dim rt As XmlElement = doc.CreateElement("root")
                rt.InnerXml = doc0.DocumentElement().OuterXml
                Dim itm As XmlElement

                'detach not Created Versions
                For Each itm In rt.SelectNodes("//Item")
                    itemType = CCO.Cache.GetItemTypeFromCache(itm.GetAttribute("type"), "name")
                    If Not IsNothing(itemType) Then
                        ' VB's And binds tighter than Or, so an item is kept if its type is a
                        ' relationship, or it is versionable and dependent in version mode, or it
                        ' is dependent in clone or copy mode. getItemType uses the same rule for
                        ' do_copy, so only items that will be duplicated stay in the request.
                        keepItem = itemType.GetAttribute("is_relationship") = "1" Or Me.createNewVersion And itemType.GetAttribute("is_versionable") = "1" And itemType.GetAttribute("is_dependent") = "1" Or Not Me.createNewVersion And itemType.GetAttribute("is_dependent") = "1"
                        If Not keepItem Then
                            ' When a dropped item is wrapped in related_id, the whole related_id
                            ' element is removed, so the relationship stays in the request without
                            ' its related item.
                            Dim relObj As XmlElement = itm.ParentNode
                            If Not IsNothing(relObj) Then
                                If relObj.Name = "related_id" Then
                                    Dim relRelObj As XmlElement = relObj.ParentNode
                                    If Not IsNothing(relRelObj) Then
                                        relRelObj.RemoveChild(relObj)
                                    Else
                                        relObj.RemoveChild(itm)
                                    End If
                                Else
                                    relObj.RemoveChild(itm)
                                End If
                            End If
                        End If
                    End If
                Next

                processedRelationships.Add(rt.SelectSingleNode("Item"))
            Catch ex As Exception
                ' A failure in any single grid query aborts the whole fetch with code 2, before
                ' anything is applied.
                SetErrorMessage(outDom, 2, errorMessagePrefix & "Relationship view query processing failed: " & ex.Message)
                Exit Sub
            End Try
            Result.MoveNext()
        End While

        Dim upElem As XmlElement
        Dim rootItem As XmlElement = doc.DocumentElement()

        'процедура слияния отдельных веток
        If processedRelationships.Count > 0 Then
            rootItem.SelectSingleNode("Relationships").AppendChild(processedRelationships(0))
        End If

        ' For each further branch, fieldName collects [@type != ...] exclusions, so each type in
        ' the branch is visited once, at its first occurrence. A type already present in the
        ' merged tree is skipped. Otherwise the loop climbs to the grandparent Item until it finds
        ' an ancestor type that is present, then moves the climbed node under the matching
        ' container of that ancestor. For example, a new Y held in X's Relationships, with X
        ' already merged, is moved into the merged X's Relationships.
        For pos As Integer = 1 To processedRelationships.Count - 1
            upObj = processedRelationships(pos)
            fieldName = "//Item"
            obj = upObj.SelectSingleNode(fieldName)
            While Not IsNothing(obj)
                fieldName &= "[@type != '" & obj.GetAttribute("type") & "']"
                isProcessingPass = False
                While Not isProcessingPass
                    If IsNothing(rootItem.SelectSingleNode("//Item[@type='" & obj.GetAttribute("type") & "']")) Then
                        upElem = Nothing
                        Try
                            ' Reading the grandparent of a node that has no parent throws; the
                            ' catch treats that as a top-level node and appends it to the root
                            ' Relationships.
                            upElem = obj.ParentNode.ParentNode
                        Catch ex As Exception
                            upElem = Nothing
                            rootItem.SelectSingleNode("Relationships").AppendChild(obj)
                            isProcessingPass = True
                        End Try

                        If Not isProcessingPass And IsNothing(upElem) Then
                            rootItem.SelectSingleNode("Relationships").AppendChild(obj)
                            isProcessingPass = True
                        End If

                        If Not IsNothing(upElem) Then
                            ' A grandparent that is not an Item means there is nothing higher to
                            ' climb to, so this is the last attempt for this node.
                            If upElem.Name <> "Item" Then
                                isProcessingPass = True
                            End If

                            Dim findObj As XmlElement = rootItem.SelectSingleNode("//Item[@type='" & upElem.GetAttribute("type") & "']")
                            If Not IsNothing(findObj) Then
                                If IsNothing(findObj.SelectSingleNode(obj.ParentNode.Name)) Then
                                    findObj.AppendChild(doc.CreateElement(obj.ParentNode.Name))
                                End If
                                findObj.SelectSingleNode(obj.ParentNode.Name).AppendChild(obj)
                                isProcessingPass = True
                            Else

                                ' Climbing one level means that once an ancestor match is found,
                                ' the whole unmatched chain is moved with it.
                                obj = upElem

                            End If
                        End If
                    Else
                        isProcessingPass = True
                    End If
                End While
                obj = upObj.SelectSingleNode(fieldName)

            End While
        Next

        'delete source_ids
        For Each obj In rootItem.SelectNodes("//source_id")
            If Not IsNothing(obj.ParentNode) Then
                obj.ParentNode.RemoveChild(obj)
            End If
        Next

        ' Every item now asks only for id. Items directly under Relationships, or whose select
        ' named related_id, also ask for related_id(id), which getSqls and
        ' getUdates4FirstLevelRelships need to resolve references. Actions are removed so that
        ' only the root's GetItemConfig drives the request.
        For Each obj In rootItem.SelectNodes("//Item")
            fieldName = "id"
            If obj.ParentNode.Name = "Relationships" Or obj.GetAttribute("select").IndexOf("related_id") <> -1 Then
                fieldName &= ",related_id(id)"
            End If

            If Not createNewVersion Then
                If obj.GetAttribute("select").IndexOf("characteristic_id") <> -1 Then
                    ' Outside version mode, getSqls4Characteristics matches characteristics by
                    ' characteristic_id, so that property is fetched on related items.
                    fieldName = "id,related_id(id,characteristic_id)"
                End If
            End If

            obj.RemoveAttribute("action")
            obj.SetAttribute("select", fieldName)

        Next
        rootItem.SetAttribute("action", "GetItemConfig")
        CCO.GetItem.ApplyItem(doc, outDom)
    End Sub

    ''' <summary>
    ''' Gives every item below the first-level relationships a new_id, and stamps each of its
    ''' relationship children with new_source_id. getSqls later writes each copied row with these
    ''' ids as its key and parent reference.
    ''' </summary>
    Private Sub prepare4version(ByRef basicItem As XmlElement)

        ' Relationships/Item//Item skips the base item and its first-level relationships;
        ' getUdates4FirstLevelRelships updates those rows in place instead.
        Dim relItems As XmlNodeList = basicItem.SelectNodes("Relationships/Item//Item")
        Dim rObj As XmlElement
        Dim itID As String
        Dim itemType As Hashtable
        Dim newID As String
        Dim chNewSourceID As String

        For Each rObj In relItems
            itemType = getItemType(rObj.GetAttribute("type"), rObj)
            If Not IsNothing(itemType) Then
                itID = rObj.GetAttribute("id")
                ' Types whose do_copy is false keep their own id, so references written later
                ' still point at the existing row.
                If Not CType(itemType("do_copy"), Boolean) Then
                    newID = itID
                Else
                    newID = CCO.Utilities.NewID()
                End If

                ' In clone or copy mode without doCopyChars, characteristics keep their ids. This
                ' matches getSqls, which generates no insert for them.
                If mode <> "version" And Not doCopyChars AndAlso rObj.GetAttribute("type") = characteristicsTypeName Then
                    newID = itID
                End If
                Dim chObj As XmlElement

                chNewSourceID = rObj.GetAttribute("new_id")

                ' An existing new_id is not overwritten, for example one already set by the
                ' characteristic pass below for an earlier node.
                If chNewSourceID = "" Then
                    rObj.SetAttribute("new_id", newID)
                End If
                For Each chObj In rObj.SelectNodes("Relationships/Item")
                    CCO.XML.SetItemProperty(chObj, "new_source_id", newID)
                Next


                ' Every Characteristic node with this id on the characteristic path gets the same
                ' new_id. For example, characteristic C reached through two functions gets one new
                ' id N on both nodes, so it maps to a single new row.
                Dim xPath4Chars = XPath2Chars & "[@id='" & itID & "']"
                Dim charNewID As String
                For Each chObj In basicItem.SelectNodes(xPath4Chars)
                    charNewID = chObj.GetAttribute("new_id")
                    If charNewID = "" Then
                        chObj.SetAttribute("new_id", newID)
                        For Each [cObj] As XmlElement In chObj.SelectNodes("Relationships/Item")
                            CCO.XML.SetItemProperty([cObj], "new_source_id", newID)
                        Next
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Produces the full SQL batch. For each distinct item type below the first-level relationships
    ''' it copies rows through a temporary table, then appends updates for old versions, for
    ''' first-level relationships and for characteristics.
    ''' </summary>
    Private Function getSqls(ByVal basicItem As XmlElement) As String

        Dim sqls As String = ""
        Dim xPath As String = "Relationships/Item//Item"
        Dim itemType As Hashtable
        Dim rObj As XmlElement
        Dim objType As String
        Dim newObj As XmlElement
        Dim tTableName As String
        Dim do_copy As Boolean
        Dim is_relationship As Boolean
        Dim is_versionable As Boolean
        Dim oSqls As New Text.StringBuilder
        Dim tSqls As New Text.StringBuilder
        Dim sourceIDs As New Text.StringBuilder
        Dim sqlBlock As Text.StringBuilder
        Dim sql As String
        Dim propsValuesBuilder As Text.StringBuilder

        Dim addSourceID As Boolean
        Dim propSQL As String
        Dim sqlsQty As Integer
        Dim insUnionAll As Text.StringBuilder
        Dim insInto As String
        Dim charsBlocks As String = ""
        Dim upSQLs As String = ""

        sqls = ""
        tSqls = New Text.StringBuilder()
        oSqls = New Text.StringBuilder()
        sourceIDs = New Text.StringBuilder()
        propsValuesBuilder = New Text.StringBuilder()

        ' Each pass adds [@type!='T'] to xPath, so every type is handled once, at its first
        ' occurrence, until no unvisited type remains.
        rObj = basicItem.SelectSingleNode(xPath)

        Dim inn As InnovatorDatabase = CCO.DB.InnDatabase

        While Not IsNothing(rObj)
            objType = rObj.GetAttribute("type")
            itemType = getItemType(objType, rObj)
            If Not IsNothing(itemType) Then
                tTableName = CType(itemType("tmp_table_name"), String)

                propsValuesBuilder = New Text.StringBuilder()
                insUnionAll = New Text.StringBuilder()
                sourceIDs = New Text.StringBuilder()
                is_relationship = CType(itemType("is_relationship"), Boolean)
                is_versionable = CType(itemType("is_versionable"), Boolean)
                do_copy = CType(itemType("do_copy"), Boolean)
                ' Characteristics that keep their ids outside version mode are not copied,
                ' matching prepare4version.
                addSourceID = (objType = characteristicsTypeName) And mode <> "version" And Not doCopyChars
                If do_copy And Not addSourceID Then
                    sqlBlock = New Text.StringBuilder

                    ' SELECT ... INTO with WHERE 1=0 creates an empty table with the source
                    ' table's columns; rows are staged there and then copied into the real table.
                    sql = "select * into " & tTableName & " from " & CType(itemType("table_name"), String) & " where 1=0"
                    ' Relationship tables go to oSqls and other tables to tSqls. The final join
                    ' puts tSqls first, so plain rows are inserted before the relationship rows
                    ' that refer to them.
                    If is_relationship Then
                        insInto = ",source_id,related_id"
                        oSqls.Append(sql)
                    Else
                        insInto = ""
                        tSqls.Append(sql)
                    End If
                    propSQL = ""
                    sqlsQty = 0
                    ' An XPath beginning with // searches from the document root, so this collects
                    ' every item of the type in the response, not only those under basicItem.
                    For Each newObj In basicItem.SelectNodes("//Item[@type='" & objType & "']")
                        sqlsQty = sqlsQty + 1
                        propSQL = ""
                        If is_relationship Then
                            ' source_id comes from the new_source_id set by prepare4version.
                            ' related_id is taken from the nested item's new_id, or from the plain
                            ' text when related_id holds no Item, and is NULL when there is no
                            ' related_id element.
                            propSQL = ",'" & CCO.XML.GetItemProperty(newObj, "new_source_id") & "' source_id"
                            Dim relatedObj As XmlElement = newObj.SelectSingleNode("related_id")

                            If Not IsNothing(relatedObj) Then
                                Dim relItemObj As XmlElement = relatedObj.SelectSingleNode("Item")
                                If Not IsNothing(relItemObj) Then
                                    propSQL &= ",'" & relItemObj.GetAttribute("new_id") & "' related_id"
                                Else
                                    propSQL &= ",'" & relatedObj.InnerText & "' related_id"
                                End If
                            Else
                                propSQL &= ",NULL related_id"
                            End If
                        End If

                        sqlBlock = New Text.StringBuilder()
                        ' The template lists one expression per column, with $id$ replaced by the
                        ' quoted new id. The other columns are read from the original row selected
                        ' by its old id.
                        sqlBlock.Append(CType(itemType("propVals"), String).Replace(sysDelim & "id" & sysDelim, "'" & newObj.GetAttribute("new_id") & "'"))
                        sqlBlock.Append(propSQL)

                        ' sourceIDs is a comma list of new ids already selected, so an item
                        ' reached twice in the tree is inserted only once. sqlsQty still counts
                        ' skipped items, so a batch can hold fewer than 30 rows.
                        If sourceIDs.ToString().IndexOf(newObj.GetAttribute("new_id")) = -1 Then

                            insUnionAll.Append(" UNION ALL " _
                            & " SELECT " & sqlBlock.ToString() _
                            & " FROM " & CType(itemType("table_name"), String) _
                            & " WHERE id='" & newObj.GetAttribute("id") & "'" & vbNewLine)

                            sourceIDs.Append("," & newObj.GetAttribute("new_id"))
                        End If

                        ' Substring(11) removes the leading " UNION ALL ", which is 11 characters.
                        ' The derived table alias uses 10 characters of the temp table name,
                        ' starting at its second character.
                        If sqlsQty Mod MAX_UNION_ALL_NUMBER = 0 Then
                            propSQL = insUnionAll.ToString().Substring(11)
                            sql = vbNewLine & "INSERT INTO " & tTableName & " (" & CType(itemType("propNames"), String) & insInto & ") SELECT * FROM (" & vbNewLine & propSQL & ") #" & tTableName.Substring(1, 10) & vbNewLine
                            insUnionAll = New Text.StringBuilder()
                            If is_relationship Then
                                oSqls.Append(sql)
                            Else
                                tSqls.Append(sql)
                            End If
                        End If
                    Next

                    ' Flushes the remainder; with 65 items this holds the last 5.
                    If insUnionAll.ToString() <> "" Then
                        propSQL = insUnionAll.ToString().Substring(11)
                        sql = vbNewLine & "INSERT INTO " & tTableName & " (" & CType(itemType("propNames"), String) & insInto & ") SELECT * FROM (" & vbNewLine & propSQL & ") #" & tTableName.Substring(1, 10) & vbNewLine
                        insUnionAll = New Text.StringBuilder()
                        If is_relationship Then
                            oSqls.Append(sql)
                        Else
                            tSqls.Append(sql)
                        End If
                    End If

                    ' Staged rows are copied into the real table and the temp table is dropped in
                    ' the same batch.
                    sql = "insert into " & CType(itemType("table_name"), String) & " select * from " & tTableName
                    sql &= vbNewLine & "drop table " & tTableName & vbNewLine
                    If is_relationship Then
                        oSqls.Append(sql)
                    Else
                        tSqls.Append(sql)
                    End If
                End If
                ' Runs for every known type, whether or not it was copied; getUdates4OldItems
                ' itself decides whether an update applies.
                upSQLs &= vbNewLine & getUdates4OldItems(objType, basicItem)

            End If
            xPath &= "[@type!='" & objType & "']"
            rObj = basicItem.SelectSingleNode(xPath)
        End While

        sqls = tSqls.ToString() & vbNewLine & oSqls.ToString()

        sqls &= upSQLs
        sqls &= getUdates4FirstLevelRelships(basicItem)

        sqls &= getSqls4Characteristics(basicItem)
        Return sqls
    End Function

    ''' <summary>
    ''' Only in version mode, and only for versionable dependent types, marks every existing item of
    ''' the type as not current and unlocked. For example, ids A and B give ",'A','B'", which
    ''' becomes 'A','B' after the leading comma is removed.
    ''' </summary>
    Private Function getUdates4OldItems(ByVal type As String, ByVal basicItem As XmlElement) As String
        Dim id As String
        Dim sql As String = ""
        Dim sqls As Text.StringBuilder
        Dim nList As String
        Dim itemType As Hashtable = getItemType(type, basicItem)
        If IsNothing(itemType) Then
            Return sql
        End If
        If CType(itemType("is_versionable"), Boolean) And CType(itemType("is_dependent"), Boolean) And createNewVersion Then
            sqls = New Text.StringBuilder()
            Dim obj As XmlElement
            For Each obj In basicItem.SelectNodes(".//Item[@type='" & type & "']")
                id = obj.GetAttribute("id")
                If id <> "" Then
                    sqls = sqls.Append(",'" & id & "'")
                End If
            Next
            nList = sqls.ToString()
            If nList <> "" Then
                nList = nList.Substring(1)
            End If
            sql = vbNewLine & "UPDATE " & CType(itemType("table_name"), String) & " SET is_current='0', locked_by_id=NULL WHERE id IN (" & nList & ")"
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Returns an empty string unless the Characteristic type is known, is versionable and has
    ''' where-used tables.
    ''' </summary>
    Private Function getSqls4Characteristics(ByVal basicItem As XmlElement) As String
        Dim sqls As String = ""
        Dim itemType As Hashtable

        itemType = getItemType(characteristicsTypeName, basicItem)
        If IsNothing(itemType) Then
            Return sqls
        End If

        Dim where_used_tables As ArrayList = CType(itemType("where_used_tables"), ArrayList)

        If where_used_tables.Count < 1 Then
            Return sqls
        End If

        If Not CType(itemType("is_versionable"), Boolean) Then
            Return sqls
        End If

        Dim inn As InnovatorDatabase = CCO.DB.InnDatabase
        Dim sqlsBuilder As New Text.StringBuilder
        Dim rsBuilder As New Text.StringBuilder
        rsBuilder.Append(".//Item[@type='" & characteristicsTypeName & "']")
        Dim rObj As XmlElement
        Dim tTypeObj As XmlElement
        Dim ptTypeObj As Hashtable
        Dim tmpVals As String
        Dim objId As String
        Dim newId As String
        Dim selectSql As String
        Dim rSet As InnovatorDataSet
        Dim doc As XmlDocument
        Dim doc1 As XmlDocument
        Dim characteristic_id As String
        Dim charTypeObj As Hashtable
        Dim chObj As XmlElement

        ' In version mode, every relationship table that can point to a Characteristic is
        ' repointed from the old id to new_id. The id exclusion list ensures each distinct
        ' characteristic is handled once.
        If Me.createNewVersion Then

            rObj = basicItem.SelectSingleNode(rsBuilder.ToString())

            While Not IsNothing(rObj)
                objId = rObj.GetAttribute("id")
                newId = rObj.GetAttribute("new_id")
                Dim i As Integer

                For i = 0 To where_used_tables.Count - 1
                    sqlsBuilder.Append(vbNewLine & "UPDATE " & inn.GetTableName(CType(where_used_tables(i), String)) & " SET related_id='" & newId & "' where related_id='" & objId & "'")
                Next
                rsBuilder.Append("[@id!='" & objId & "']")
                rObj = basicItem.SelectSingleNode(rsBuilder.ToString())
            End While
        Else
            doc1 = CCO.XML.CreateXMLDocument
            If mode = "clone" Then
                ' ptTypeObj is Nothing when Part Characteristic is not in the item type cache,
                ' which skips every Part Characteristic insert below.
                ptTypeObj = getItemType(partCharTypeName, rObj)
                If doCopyChars Then
                    ' Selects the Part Characteristic rows of the old Part, plus those of every
                    ' Part in the old Part Family.
                    selectSql = "[PART_CHARACTERISTIC].source_id='" & oldPartOrPFID & "' OR [PART_CHARACTERISTIC].source_id IN (SELECT related_id FROM [PART_FAMILY_PART] WHERE source_id='" & oldPartOrPFID & "')"

                    doc = CCO.XML.CreateXMLDocument("<Item type='" & partCharTypeName & "' action='get' select='id,related_id(id)' />")
                    doc.DocumentElement.SetAttribute("where", selectSql)
                    CCO.GetItem.ProcessGetItem(doc, doc1, True)

                    rObj = doc1.SelectSingleNode(rsBuilder.ToString())

                    ' The result nests each Characteristic as Item/related_id/Item, so its
                    ' grandparent is the Part Characteristic row, which serves as the source row
                    ' for the copies.
                    While Not IsNothing(rObj)
                        Dim partObj As XmlElement = rObj.ParentNode
                        If Not IsNothing(partObj) Then
                            partObj = partObj.ParentNode
                        End If

                        If IsNothing(partObj) Then
                            Exit While
                        End If

                        objId = partObj.GetAttribute("id")
                        ' A characteristic already in the base structure reuses its new_id.
                        ' Otherwise a fresh copy of its row is inserted under a new id.
                        chObj = basicItem.SelectSingleNode(XPath2Chars & "[@id='" & rObj.GetAttribute("id") & "']")
                        If IsNothing(chObj) Then

                            newId = CCO.Utilities.NewID()
                            tmpVals = CType(itemType("propVals"), String).Replace(sysDelim & "id" & sysDelim, "'" & newId & "'")
                            sqlsBuilder.Append(vbNewLine & "INSERT INTO " & CType(itemType("table_name"), String) & "(" & CType(itemType("propNames"), String) & ") SELECT " & tmpVals & " FROM " & CType(itemType("table_name"), String) & " WHERE id='" & rObj.GetAttribute("id") & "'")

                        Else
                            newId = chObj.GetAttribute("new_id")
                        End If

                        If Not IsNothing(ptTypeObj) Then

                            ' One Part Characteristic row is added for the target Part, or for
                            ' each member Part of the target Part Family.
                            selectSql = "SELECT id FROM " & inn.GetTableName(partTypeName) & " WHERE id='" & copyCharsToID & "' OR id IN (SELECT related_id FROM " & inn.GetTableName("PART_FAMILY_PART") & " WHERE source_id='" & copyCharsToID & "')"
                            rSet = inn.ExecuteSelect(selectSql)
                            While Not rSet.Eof
                                tmpVals = CType(ptTypeObj("propVals"), String).Replace(sysDelim & "id" & sysDelim, "'" & CCO.Utilities.NewID() & "'")
                                ' The target and tolerance columns are written as NULL. The two
                                ' appended values fill the ",source_id,related_id" columns named
                                ' in the INSERT.
                                tmpVals = tmpVals.Replace("target", "NULL target").Replace("tolerance", "NULL tolerance")
                                tmpVals = tmpVals & ",'" & CType(rSet("id"), String) & "','" & newId & "'"
                                sqlsBuilder.Append(vbNewLine & "INSERT INTO " & CType(ptTypeObj("table_name"), String) & " (" & CType(ptTypeObj("propNames"), String) _
                                 & ",source_id,related_id) SELECT " & tmpVals & " FROM " & CType(ptTypeObj("table_name"), String) & " WHERE id='" & objId & "'")
                                rSet.MoveNext()
                            End While
                        End If
                        rsBuilder.Append("[@id!='" & rObj.GetAttribute("id") & "']")
                        rObj = doc1.SelectSingleNode(rsBuilder.ToString())
                    End While
                Else
                    If Not IsNothing(ptTypeObj) Then
                        ' Without copied characteristics, this fetches the characteristics already
                        ' attached to the target parts, together with their characteristic_id
                        ' values.
                        selectSql = CType(ptTypeObj("table_name"), String) & ".source_id IN (SELECT id FROM [PART] WHERE id='" & copyCharsToID & "' OR id IN (SELECT related_id FROM [PART_FAMILY_PART] WHERE source_id='" & copyCharsToID & "'))"

                        doc = CCO.XML.CreateXMLDocument("<Item type='" & partCharTypeName & "' action='get' select='id,related_id(id,characteristic_id)' />")
                        doc.DocumentElement.SetAttribute("where", selectSql)
                        CCO.GetItem.ProcessGetItem(doc, doc1, True)

                        rObj = doc1.SelectSingleNode(rsBuilder.ToString())
                        While Not IsNothing(rObj)
                            objId = rObj.GetAttribute("id")
                            characteristic_id = CCO.XML.GetItemProperty(rObj, "characteristic_id")
                            For Each chObj In basicItem.SelectNodes(XPath2Chars)
                                ' Each base characteristic with the same characteristic_id has its
                                ' holding relationship's new copy, found through the grandparent's
                                ' new_id, repointed to the target part's characteristic.
                                If characteristic_id = CCO.XML.GetItemProperty(chObj, "characteristic_id") Then
                                    tTypeObj = chObj.ParentNode
                                    If Not IsNothing(tTypeObj) Then
                                        tTypeObj = tTypeObj.ParentNode
                                    End If
                                    If Not IsNothing(tTypeObj) Then
                                        charTypeObj = getItemType(tTypeObj.GetAttribute("type"), tTypeObj)
                                        If Not IsNothing(charTypeObj) Then
                                            sqlsBuilder.Append(vbNewLine & "UPDATE " & CType(charTypeObj("table_name"), String) & " SET related_id='" & objId & "' WHERE id='" & tTypeObj.GetAttribute("new_id") & "'")
                                        End If
                                    End If
                                End If
                            Next
                            rsBuilder.Append("[@id!='" & objId & "']")
                            rObj = doc1.SelectSingleNode(rsBuilder.ToString())
                        End While
                    End If
                End If

            ElseIf mode = "copy" Then

            End If
        End If
        sqls = sqlsBuilder.ToString()

        Return sqls
    End Function

    ''' <summary>
    ''' First-level relationship rows are not copied by getSqls; they are updated in place so
    ''' related_id points to the related item's new_id. When related_id holds plain text rather than
    ''' an Item, that text is written back.
    ''' </summary>
    Private Function getUdates4FirstLevelRelships(ByVal basicItem As XmlElement) As String
        Dim sqls As String = ""

        Dim sqlBuilder As New Text.StringBuilder
        Dim itemType As Hashtable
        Dim relObj As XmlElement
        Dim relID As String
        Dim objType As String
        Dim relatedObj As XmlElement
        Dim newRelID As String

        For Each relObj In basicItem.SelectNodes("Relationships/Item")
            objType = relObj.GetAttribute("type")
            relID = relObj.GetAttribute("id")
            itemType = Me.getItemType(objType, relObj)
            If Not IsNothing(itemType) Then
                relatedObj = relObj.SelectSingleNode("related_id")
                If Not IsNothing(relatedObj) Then
                    Dim relItemObj As XmlElement = relatedObj.SelectSingleNode("Item")
                    If Not IsNothing(relItemObj) Then
                        newRelID = relItemObj.GetAttribute("new_id")
                    Else
                        newRelID = relatedObj.InnerText
                    End If
                    sqlBuilder.Append(vbNewLine & "UPDATE " & CType(itemType("table_name"), String) & " SET related_id = '" & newRelID & "' WHERE id = '" & relID & "'")
                End If
            End If
        Next

        sqls = sqlBuilder.ToString()

        Return sqls
    End Function

    ''' <summary>
    ''' Builds the cached metadata for a type: the is_versionable, is_relationship and is_dependent
    ''' flags, table_name, a unique tmp_table_name, do_copy, the propNames and propVals column
    ''' lists, and where_used_tables for Characteristic only.
    ''' </summary>
    Private Function getItemType(ByVal typeName As String, ByVal contextItem As XmlElement) As Hashtable
        If Me.ItemTypesDict.Contains(typeName) Then
            Return Me.ItemTypesDict(typeName)
        End If


        Dim itemType As XmlElement = CCO.Cache.GetItemTypeFromCache(typeName, "name")
        Dim inn As InnovatorDatabase = CCO.DB.InnDatabase
        Dim result As Hashtable
        Dim pDefs As IList
        Dim propDef As XmlElement
        Dim propName As String
        Dim oProps As Text.StringBuilder
        Dim oPropNames As String
        Dim tProps As Text.StringBuilder
        Dim tPropVals As String
        Dim typeSpec As Regex
        Dim isVersionable As Boolean
        Dim propVal As String
        Dim addID As Boolean
        Dim whereUsedSql As String
        Dim result2 As InnovatorDataSet
        Dim whereUsed As ArrayList

        If IsNothing(itemType) Then
            Me.ItemTypesDict.Add(typeName, Nothing)
            Return Me.ItemTypesDict(typeName)
        End If

        result = New Hashtable
        pDefs = CCO.Cache.GetPropertiesFromCache(CCO.Cache.GetItemTypeFromCache(typeName, "name").GetAttribute("id"))
        oProps = New Text.StringBuilder()
        oPropNames = ""
        tProps = New Text.StringBuilder
        tPropVals = ""

        typeSpec = New Regex("^federated$|^foreign$", RegexOptions.IgnoreCase)

        propName = "is_versionable"
        result.Add(propName, (itemType.GetAttribute(propName) = "1"))

        isVersionable = result(propName)

        propName = "is_relationship"
        result.Add(propName, (itemType.GetAttribute(propName) = "1"))

        propName = "is_dependent"
        result.Add(propName, (itemType.GetAttribute(propName) = "1"))

        result.Add("table_name", inn.GetTableName(itemType.GetAttribute("instance_data")))
        ' The temporary name comes from a fresh id, so each type in an instance gets its own
        ' staging table.
        result.Add("tmp_table_name", inn.GetTableName("TMP_" & CCO.Utilities.NewID()))

        ' The same rule as keepItem in fastGetItem, so only the items kept in the request are
        ' duplicated.
        addID = itemType.GetAttribute("is_relationship") = "1" Or createNewVersion And itemType.GetAttribute("is_versionable") = "1" And itemType.GetAttribute("is_dependent") = "1" Or Not createNewVersion And itemType.GetAttribute("is_dependent") = "1"
        result.Add("do_copy", addID)

        For Each propDef In pDefs
            propName = propDef.GetAttribute("name")
            Dim propType As String = propDef.GetAttribute("data_type")
            propVal = propName
            ' Column expressions: id becomes the $id$ marker. keyed_name is set to the new id when
            ' it equalled the old id. created_on becomes the current time and locked_by_id becomes
            ' NULL. In version mode, versionable types get generation+1.
            If propName = "id" Then
                propVal = Me.sysDelim & propName & Me.sysDelim & " " & propName
            End If
            If propName = "keyed_name" Then
                propVal = propName & " = CASE id WHEN keyed_name THEN " & Me.sysDelim & "id" & Me.sysDelim & " ELSE keyed_name END"
            End If
            If propName = "created_on" Then
                propVal = "GETDATE() " & propName
            End If
            If propName = "locked_by_id" Then
                propVal = "NULL " & propName
            End If

            If propName = "generation" And CType(result("is_versionable"), Boolean) And Me.createNewVersion = True Then
                propVal = propName & "+1 " & propName
            End If
            ' Properties with a federated or foreign data type are skipped, so they appear in
            ' neither list.
            If typeSpec.IsMatch(propType) Then
                propVal = ""
                propName = ""
            End If
            ' For relationships, source_id and related_id are dropped here because getSqls appends
            ' them with new values.
            If (CType(result("is_relationship"), Boolean) AndAlso (propName = "source_id" Or propName = "related_id")) Then
                propVal = ""
                propName = ""
            End If

            ' For clones, copies and non-versionable types, generation restarts at 1 and config_id
            ' is the new id, so the copy starts its own version chain.
            If Not Me.createNewVersion Or Not (CType(result("is_versionable"), Boolean)) Then
                If propName = "generation" Then
                    propVal = "1 " & propName
                End If
                If propName = "config_id" Then
                    propVal = Me.sysDelim & "id" & Me.sysDelim & " " & propName
                End If
            End If

            ' For example, properties id, name and locked_by_id give propNames
            ' "id,name,locked_by_id" and propVals "$id$ id,name,NULL locked_by_id"; Substring(1)
            ' later removes the leading comma.
            If propVal <> "" And propName <> "" Then
                oProps.Append("," & propName)
                tProps.Append("," & propVal)
            End If
        Next

        oPropNames = oProps.ToString().Substring(1)
        tPropVals = tProps.ToString().Substring(1)

        result.Add("propNames", oPropNames)
        result.Add("propVals", tPropVals)


        ' Lists the instance_data of every relationship type whose related type is Characteristic,
        ' minus the names in notUpdatedItemTypesByChars. getSqls4Characteristics resolves each
        ' entry to a table name.
        If typeName = characteristicsTypeName Then
            whereUsedSql = "SELECT instance_data from " + inn.GetTableName("ItemType") + " WHERE name NOT IN (" & notUpdatedItemTypesByChars & ") AND id IN (SELECT relationship_id FROM " + inn.GetTableName("RelationshipType") + " WHERE related_id IN (SELECT id FROM " + inn.GetTableName("ItemType") + " WHERE name='" & characteristicsTypeName & "'))"
            result2 = inn.ExecuteSelect(whereUsedSql)
            whereUsed = New ArrayList(result2.FieldCount)
            While Not result2.Eof
                whereUsed.Add(CType(result2("instance_data"), String))
                result2.MoveNext()
            End While
            result.Add("where_used_tables", whereUsed)
        End If
        Me.ItemTypesDict.Add(typeName, result)

        Return Me.ItemTypesDict(typeName)
    End Function

End Class
