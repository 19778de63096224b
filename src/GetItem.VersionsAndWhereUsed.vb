Option Strict Off
Option Explicit On

Imports System.Xml
Partial Public Class GetItem
    Inherits CCProxy

#Region "Poly"

    ''' <summary>
    ''' Resolves the given item to the current version of its generation and returns that version
    ''' through GetItem. It looks up the item type's instance_data, reads the item's config_id from
    ''' that table, finds the row sharing that config_id with is_current='1', then rewrites itemDom
    ''' and delegates. Each failed step writes a distinct error code (1 to 5) into responseDom and
    ''' stops, so GetItem runs only when every lookup succeeded.
    ''' </summary>
    Public Sub GetItemLastVersion(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        Dim Cnn As InnovatorDatabase = InnDatabase
        Dim sSQLW As String
        Dim sItemName As String
        Dim sItemID As String
        Dim sGenerationID As String
        Dim irs As InnovatorDataSet
        Dim iTableName As String
        Dim sCanonicalPath As String
        Dim sErrorDetail As String
        Dim sErrorMessage As String
        Dim sMessage As String


        Dim itemNode As XmlElement = itemDom.SelectSingleNode("//Item")
        If itemNode Is Nothing Then
            sMessage = CCO.ErrorLookup.Lookup("GetItemLastVersion_itemNotInDom")
            SetErrorMessage(responseDom, 1, sMessage, "GetItemLastVersion: SelectSingleNode of Item returned Nothing")
            Exit Sub
        End If

        sItemName = itemNode.GetAttribute("type")
        If sItemName.Length = 0 Then
            sErrorMessage = CCO.ErrorLookup.Lookup("GetItemLastVersion_TypeNotSpecified")
            SetErrorMessage(responseDom, 1, sErrorMessage, "GetItemLastVersion: GetAttribute of type returned an empty string")
            Exit Sub
        End If

        ' The id may name any version of the item; the config_id read below ties it to the rest of
        ' its generation.
        sItemID = itemNode.GetAttribute("id")
        If sItemID.Length = 0 Then
            sErrorMessage = CCO.ErrorLookup.Lookup("GetItemLastVersion_IDNotSpecified")
            SetErrorMessage(responseDom, 2, sErrorMessage, "GetItemLastVersion: GetAttribute of id returned an empty string")
            Exit Sub
        End If

        ' find the itemtype table
        sSQLW = "SELECT instance_data FROM " & InnDatabase.GetTableName("ITEMTYPE") & " WHERE name='" & sItemName.Replace("'", "''") & "'"

        irs = Cnn.ExecuteSelect(sSQLW)
        If (irs.Eof) Then
            sErrorDetail = CCO.ErrorLookup.Lookup("GetItemLastVersion_SpecificItemTypeNotFound", sItemName)
            SetErrorMessage(responseDom, 3, sErrorDetail, "GetItemLastVersion: failed to find instanc_data on itemtype " & sItemName)
            Exit Sub
        End If

        ' The ItemType row stores the instance_data name; GetTableName maps it to the physical
        ' table that the next two queries read.
        iTableName = InnDatabase.GetTableName(CType(irs(0), String))

        'Get the generation ID
        sSQLW = "SELECT config_id FROM " & iTableName & " WHERE id='" & sItemID.Replace("'", "''") & "'"
        irs = Cnn.ExecuteSelect(sSQLW)

        If (irs.Eof) Then
            sErrorDetail = CCO.ErrorLookup.Lookup("GetItemLastVersion_itemNotInDom")
            SetErrorMessage(responseDom, 4, sErrorDetail, "GetItemLastVersion: item not found")
            Exit Sub
        End If

        ' config_id is shared by every version of one item, so it is the key for locating the
        ' current version.
        sGenerationID = irs(0).ToString()

        ' Now get the root ID.
        sSQLW = "SELECT id FROM " & iTableName & " WHERE is_current='1' AND config_id = '" & sGenerationID & "'"
        ' If several rows of this generation carry is_current='1', only the first one returned is
        ' used.
        irs = Cnn.ExecuteSelect(sSQLW)

        If (irs.Eof) Then
            sErrorDetail = CCO.ErrorLookup.Lookup("GetItemLastVersion_itemNotInDom")
            SetErrorMessage(responseDom, 5, sErrorDetail, "GetItemLastVersion: root item not found")
            Exit Sub
        End If

        sCanonicalPath = irs(0).ToString()

        ' itemDom is replaced in place, so the caller's request document ends up holding only type
        ' and id; any other attributes of the original request, such as a select list, are dropped
        ' before GetItem runs.
        itemDom.LoadXml("<Item type='" & sItemName & "' id='" & sCanonicalPath & "' />")
        GetItem(itemDom, responseDom)
    End Sub

    ''' <summary>
    ''' Entry point that forwards both documents unchanged to GetListValues.
    ''' </summary>
    Public Sub Invoke_GetListValues(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        GetListValues(itemDom, responseDom)
    End Sub

    ''' <summary>
    ''' Returns the Value elements of a cached list, optionally narrowed by a filter, as children of
    ''' a new Values element in responseDom. listID takes priority over listName; if neither is
    ''' given, error 1 is written.
    ''' </summary>
    Public Sub GetListValues(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        Dim bodyElem As XmlElement
        Dim sFilterValue As String
        Dim i As Int16
        Dim sMessage As String
        Dim itemNode As XmlElement = itemDom.SelectSingleNode("//Item")
        If itemNode Is Nothing Then
            sMessage = CCO.ErrorLookup.Lookup("GetListValues_itemNotInDom")
            SetErrorMessage(responseDom, 1, sMessage, "SelectSingleNode of Item returned Nothing")
            Exit Sub
        End If
        Dim sListID As String = itemNode.GetAttribute("listID")
        Dim sListName As String = itemNode.GetAttribute("listName")
        Dim list As XmlElement

        If sListID.Length > 0 Then
            list = CCO.Cache.GetListFromCache(sListID, "id")
        ElseIf sListName.Length > 0 Then
            list = CCO.Cache.GetListFromCache(sListName, "name")
        Else
            sMessage = CCO.ErrorLookup.Lookup("GetListValues_NoNameNoID")
            SetErrorMessage(responseDom, 1, sMessage, "Neither listID nor lisName specified")
            Exit Sub
        End If
        ' When the cache yields no list, the method returns without writing an error or a body,
        ' leaving responseDom as it was.
        If IsNothing(list) Then
            Exit Sub
        End If
        bodyElem = MakeBorders(responseDom)

        Dim resultNode As XmlNode

        ' The Values element is appended before any checks on the list's contents, so a list with
        ' no Value children still produces an empty Values element.
        resultNode = bodyElem.AppendChild(responseDom.CreateElement("Values"))

        sFilterValue = itemNode.GetAttribute("filterValue")

        Dim valueNodes As XmlNodeList
        valueNodes = list.SelectNodes("Value")

        If valueNodes.Count = 0 Then
            Exit Sub
        End If

        ' The counter is Int16, so the loop can only address lists of up to 32,768 values; larger
        ' counts overflow the conversion of the bound.
        For i = 0 To valueNodes.Count - 1
            Dim valueElem As XmlElement = CType(valueNodes.Item(i), XmlElement)
            ' An empty filterValue keeps every value. Otherwise only exact, case-sensitive matches
            ' on the filter attribute are kept; for example, filterValue "A" keeps filter="A" but
            ' not filter="a" or a value with no filter attribute.
            If sFilterValue.Length = 0 OrElse valueElem.GetAttribute("filter") = sFilterValue Then
                ' ImportNode with deep=True copies each value into responseDom, so the cached list
                ' element itself is not modified or moved.
                resultNode.AppendChild(resultNode.OwnerDocument.ImportNode(valueElem, True))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fetches one item by type name and id into outDom. The Item element is created by outDom but
    ''' never appended to it; it is passed detached to GetItemEx together with outDom.
    ''' </summary>
    Public Sub GetSingleItem(ByVal itemTypeName As String, ByVal itemID As String, ByRef outDom As XmlDocument)

        Dim itemNode As XmlElement = outDom.CreateElement("Item")
        itemNode.SetAttribute("type", itemTypeName)
        itemNode.SetAttribute("id", itemID)

        GetItemEx(itemNode, False, -1, 0, False, True, False, outDom)
    End Sub

    ''' <summary>
    ''' Turns a request on a source item into a query for its relationships of type relName. The
    ''' request is copied into a new document, its id and relName attributes are removed, type is
    ''' set to relName, and a source_id property is set to the original id. Any other attributes or
    ''' child elements of the request carry over into the GetItem query.
    ''' </summary>
    Public Sub GetItemRelationships(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim itemNode As XmlElement = GetRequestItem(inDom)
        Dim sSourceID As String
        Dim sType As String
        Dim sErrorDetail As String
        Dim newDom As XmlDocument
        If IsNothing(itemNode) Then
            sErrorDetail = CCO.ErrorLookup.Lookup("GetItemRelationships_itemNotInDom")
            SetErrorMessage(outDom, 1, sErrorDetail, "GetRequestItem returned Nothing")
            Exit Sub
        End If

        sSourceID = itemNode.GetAttribute("id")
        If sSourceID.Length = 0 Then
            sErrorDetail = CCO.ErrorLookup.Lookup("GetItemRelationships_SourceIDNotSpecified")
            SetErrorMessage(outDom, 2, sErrorDetail, "item.GetAttribute of id returned an empty string")
            Exit Sub
        End If

        sType = itemNode.GetAttribute("relName")
        If sType.Length = 0 Then
            sErrorDetail = CCO.ErrorLookup.Lookup("GetItemRelationships_TypeNotSpecified")
            SetErrorMessage(outDom, 3, sErrorDetail, "item.GetAttribute of relName returned an empty string")
            Exit Sub
        End If

        newDom = CreateXMLDocument()
        ' Working on an imported copy leaves inDom untouched by the attribute changes below.
        newDom.AppendChild(newDom.ImportNode(itemNode, True))
        itemNode = newDom.DocumentElement

        itemNode.RemoveAttribute("id")
        itemNode.RemoveAttribute("relName")
        itemNode.SetAttribute("type", sType)
        SetItemProperty(itemNode, "source_id", sSourceID)
        GetItem(newDom, outDom)
    End Sub

    ''' <summary>
    ''' Splits configPathList on top-level '|' characters into configPathDict under keys 0, 1, 2,
    ''' and so on. One level of enclosing parentheses is dropped from a segment, while nested
    ''' parentheses and '|' inside them are kept. Example: "a|(b|c)|d" gives 0="a", 1="b|c", 2="d",
    ''' and "((a))" gives "(a)". An empty string adds nothing. Hashtable.Add throws if a key already
    ''' exists, so the table must not already hold these keys.
    ''' </summary>
    Public Sub buildConfigPathDict(ByRef configPathDict As Hashtable, ByVal configPathList As String)
        Dim bracketLevel As Integer = 0
        Dim i As Integer
        Dim aKey As Int16 = 0
        Dim aChar As Char
        Dim aString As String

        If configPathList.Length > 0 Then
            For i = 0 To configPathList.Length - 1
                aChar = configPathList.Chars(i)
                If aChar = "(" Then
                    If bracketLevel <> 0 Then
                        aString = aString + aChar
                    End If
                    bracketLevel = bracketLevel + 1
                ElseIf aChar = ")" Then
                    bracketLevel = bracketLevel - 1
                    If bracketLevel <> 0 Then
                        aString = aString + aChar
                    End If
                ElseIf aChar = "|" Then
                    If bracketLevel = 0 Then
                        configPathDict.Add(aKey, aString)
                        aString = ""
                        aKey = aKey + 1
                    Else
                        aString = aString + aChar
                    End If
                Else
                    aString = aString + aChar
                End If
            Next
            ' If parentheses are unbalanced at the end, the last segment is not added, although
            ' earlier segments already are.
            If bracketLevel = 0 Then
                configPathDict.Add(aKey, aString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits a select list on commas that are outside parentheses, dropping every space, including
    ''' spaces inside parentheses. Commas inside parentheses stay in the field: "id, max(a,b)"
    ''' yields "id" and "max(a,b)". If parentheses are unbalanced, or the input is empty, the result
    ''' is the default array whose first element is "*".
    ''' </summary>
    Public Function MakeFieldListArray(ByVal selectList As String) As String()
        Dim f As String()
        ' defaultFields(1) declares two elements, so the default is {"*", Nothing}.
        Dim defaultFields(1) As String
        defaultFields(0) = "*"
        Dim defaultF() As String = CType(defaultFields.Clone(), String())
        Dim filed As String = ""
        Dim levelSql As Integer = 0
        Dim count As Integer = 0
        For i As Integer = 0 To selectList.Length - 1
            Dim strChar As Char = selectList.Chars(i)
            If strChar = "," AndAlso levelSql = 0 Then
                count += 1
                ' ReDim Preserve f(count) makes count+1 slots, one more than the fields stored so
                ' far. For example, after "id," f holds {"id", Nothing}.
                ReDim Preserve f(count)
                f(count - 1) = filed
                filed = ""
            ElseIf strChar = "," AndAlso levelSql < 0 Then
                ' A comma after more ')' than '(' ends the scan. levelSql then stays negative, so
                ' the default is returned.
                Exit For
            ElseIf strChar = "(" Then
                levelSql = levelSql + 1
                filed += strChar
            ElseIf strChar = ")" Then
                levelSql = levelSql - 1
                filed += strChar
            ElseIf strChar <> " " Then
                filed += strChar
            End If
        Next
        If filed.Length > 0 Then
            ' The final field goes into slot count, and the array grows to count+2 slots. "id,
            ' name" therefore returns {"id", "name", Nothing}, and a single "id" returns {"id",
            ' Nothing}.
            ReDim Preserve f(count + 1)
            f(count) = filed
        End If
        If levelSql = 0 AndAlso Not f Is Nothing Then
            defaultF = CType(f.Clone(), String())
        End If
        Return defaultF
    End Function

    ''' <summary>
    ''' Entry point that forwards both documents unchanged to GetItemWhereUsed.
    ''' </summary>
    Public Sub Invoke_GetItemWhereUsed(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        GetItemWhereUsed(itemDom, responseDom)
    End Sub

    ''' <summary>
    ''' Finds the items that reference the given item, either through relationships or through
    ''' item-typed properties, and appends them to responseDom. The item's type and all type ids
    ''' returned by get_all_type_ids are scanned. For each one, the sources of matching relationship
    ''' rows and the owners of properties whose data_source is that type are collected in
    ''' dictSourceNames, which maps a source type name to a list of ids without duplicates. Each
    ''' type group is then fetched with one GetItem call.
    ''' </summary>
    Public Sub GetItemWhereUsed(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        Dim Cnn As InnovatorDatabase = InnDatabase
        Dim sItemTypeName As String
        Dim sItemTypeID As String
        Dim sCanonicalItemID As String
        Dim itemTypeNode As XmlElement
        Dim newOutDom As XmlDocument
        Dim wuResultsDom As XmlDocument
        Dim resultNode As XmlElement
        Dim sSQL As String
        Dim rsInnovatorDataSet As InnovatorDataSet
        Dim rsItemTypes As InnovatorDataSet
        Dim sSourceID As String
        Dim sMessage As String
        Dim tempSourceID As String
        Dim tempSourceType As String
        Dim itemNode As XmlElement = itemDom.SelectSingleNode("//Item")
        Dim sbTemp As Text.StringBuilder
        If itemNode Is Nothing Then
            sMessage = CCO.ErrorLookup.Lookup("GetItemWhereUsed_itemNotInDom")
            SetErrorMessage(responseDom, 1, sMessage, "SelectSingleNode of item returned Nothing")
            Exit Sub
        End If
        sCanonicalItemID = itemNode.GetAttribute("id")
        If sCanonicalItemID.Length = 0 Then
            sMessage = CCO.ErrorLookup.Lookup("GetItemWhereUsed_IDNotSpecified")
            SetErrorMessage(responseDom, 2, sMessage, "GetAttribute of id returned an empty string")
            Exit Sub
        End If
        ' First find the type of the item being checked where. If A and B are 2 items of the same type, both
        ' may be used in the same relationship.

        sItemTypeName = itemNode.GetAttribute("type")
        ' A type name takes priority over typeId. Either way, the cached ItemType supplies both
        ' the id and the name used below.
        If sItemTypeName.Length > 0 Then
            itemTypeNode = GetItemTypeFromCache(sItemTypeName, "name")
        Else
            sItemTypeID = itemNode.GetAttribute("typeId")
            If sItemTypeID.Length > 0 Then
                itemTypeNode = GetItemTypeFromCache(sItemTypeID, "id")
            Else
                sMessage = CCO.ErrorLookup.Lookup("GetItemWhereUsed_TypeNotSpecified")
                SetErrorMessage(responseDom, 3, sMessage, "GetAttribute of typeId returned an empty string")
                Exit Sub
            End If
        End If

        sItemTypeID = itemTypeNode.GetAttribute("id")
        sItemTypeName = itemTypeNode.GetAttribute("name")
        newOutDom = CreateXMLDocument()
        wuResultsDom = CreateXMLDocument()
        resultNode = MakeBorders(responseDom)

        Dim dictAllTypeIds As ArrayList = get_all_type_ids(sItemTypeID)
        Dim dictSourceNames As New Hashtable

        Dim item As String
        For Each item In dictAllTypeIds
            ' The cached rows describe the relationship types in which this item type is the
            ' related side. Each row carries source_id, parent_instance_data,
            ' parent_itemtype_name, instance_data, name and relationship_id attributes.
            Dim relRows As IList = CCO.Cache.GetUsedasRelFromCache(item)
            Dim sbSQL As New System.Text.StringBuilder
            If relRows.Count > 0 Then
                Dim row As XmlElement
                For Each row In relRows
                    sSourceID = row.GetAttribute("source_id")
                    tempSourceID = row.GetAttribute("parent_instance_data")
                    tempSourceType = row.GetAttribute("parent_itemtype_name")
                    ' An empty source_id on the cached row means the relationship's source type is
                    ' not fixed. The source id is read from the relationship table itself, and its
                    ' type is then found by probing item type tables.
                    If sSourceID.Length = 0 Then
                        ' For the special case of where-used in a now polyitem relationship.
                        ' Get RelationshipItem type
                        ' Get RelationshipItem record with instance_data of source and related_id
                        ' Get the source item for the source_id above.

                        If IsNothing(rsItemTypes) Then
                            ' The ItemType list is loaded lazily and reused until a probe consumes
                            ' it below.
                            rsItemTypes = Cnn.ExecuteSelect("SELECT id, instance_data FROM ItemType")
                        End If

                        ' Only the first relationship row whose related_id matches is used to
                        ' determine the source.
                        sSQL = " SELECT source_id FROM " & InnDatabase.GetTableName(row.GetAttribute("instance_data")) & " WHERE related_id = '" & sCanonicalItemID.Replace("'", "''") & "'"
                        Dim r As InnovatorDataSet = Cnn.ExecuteSelect(sSQL)
                        If Not (r.Eof) Then
                            sSourceID = CType(r("source_id"), String)

                            ' locate the source type by going through the meta-type 
                            ' info for polymorphic items
                            While Not rsItemTypes.Eof
                                ' Each ItemType's table is checked for a row with this id. The
                                ' first table that has one decides the source's instance_data and
                                ' type name, which replace the values taken from the cached row.
                                Dim s As String = " SELECT id FROM " & InnDatabase.GetTableName(CType(rsItemTypes("instance_data"), String)) & _
                                                  "  WHERE id = '" & sSourceID & "'"

                                Dim sr2 As InnovatorDataSet = Cnn.ExecuteSelect(s)
                                If Not (sr2.Eof) Then
                                    Dim typeNode As XmlElement = GetItemTypeFromCache(CType(rsItemTypes("id"), String), "id")
                                    tempSourceID = typeNode.GetAttribute("instance_data")
                                    tempSourceType = typeNode.GetAttribute("name")
                                    sr2.Close()
                                    Exit While
                                Else
                                    sr2.Close()
                                End If
                                rsItemTypes.MoveNext()
                            End While
                            ' The cursor has been advanced by the probe, so the dataset is closed
                            ' and cleared, and the next row that needs it reloads it from the
                            ' start.
                            rsItemTypes.Close()
                            rsItemTypes = Nothing
                            r.Close()
                        End If
                    End If
                    If sSourceID.Length > 0 Then

                        ' Builds one SELECT per relationship row, combined with UNION ALL. Each
                        ' SELECT returns, by position, 0 source id, 1 source instance_data, 2
                        ' parent_name, 3 relationship_id, 4 relationship instance_data, 5
                        ' source_type and 6 the relationship row's own id aliased as source_id,
                        ' for rows whose related_id is the item.
                        sbTemp = New Text.StringBuilder
                        sbTemp.Append(" SELECT '")
                        sbTemp.Append(sSourceID)
                        sbTemp.Append("',")
                        sbTemp.Append("'")
                        sbTemp.Append(tempSourceID)
                        sbTemp.Append("',")
                        sbTemp.Append("'")
                        sbTemp.Append(tempSourceType)
                        sbTemp.Append("'parent_name,")
                        sbTemp.Append("'")
                        sbTemp.Append(row.GetAttribute("relationship_id"))
                        sbTemp.Append("',")
                        sbTemp.Append("'")
                        sbTemp.Append(row.GetAttribute("instance_data"))
                        sbTemp.Append("',")
                        sbTemp.Append("'")
                        sbTemp.Append(row.GetAttribute("name"))
                        sbTemp.Append("' source_type,")
                        sbTemp.Append(" id source_id ")
                        sbTemp.Append(" FROM ")
                        sbTemp.Append(InnDatabase.GetTableName(row.GetAttribute("instance_data")))
                        sbTemp.Append(" WHERE related_id ='")
                        sbTemp.Append(sCanonicalItemID.Replace("'", "''"))
                        sbTemp.Append("' ")
                        sbTemp.Append(" UNION ALL ")
                        sbSQL.Append(sbTemp.ToString)
                    End If
                Next
                ' Eleven characters are exactly the trailing " UNION ALL ", which is cut off
                ' before executing. Anything shorter means no SELECT was appended.
                If sbSQL.Length >= 11 Then
                    Dim queryString As String = sbSQL.ToString()
                    queryString = queryString.Substring(0, queryString.Length - 11)
                    rsInnovatorDataSet = Cnn.ExecuteSelect(queryString)
                    While Not rsInnovatorDataSet.Eof
                        ' The builder is reused for a per-row query that finds the parent row
                        ' owning this relationship row. Column 1 names the parent's table, column
                        ' 4 the relationship table, and source_id is the relationship row id.
                        sbSQL.Remove(0, sbSQL.Length)

                        'Disassemble Concrete Type Query
                        sbSQL.Append(" SELECT id source_id, '")
                        sbSQL.Append(CType(rsInnovatorDataSet("parent_name"), String))
                        sbSQL.Append("' source_type")
                        sbSQL.Append(" FROM ")
                        sbSQL.Append(InnDatabase.GetTableName(CType(rsInnovatorDataSet(1), String)))
                        sbSQL.Append(" WHERE id IN (")
                        sbSQL.Append(" SELECT source_id ")
                        sbSQL.Append(" FROM ")
                        sbSQL.Append(InnDatabase.GetTableName(CType(rsInnovatorDataSet(4), String)))
                        sbSQL.Append(" WHERE id = '")
                        sbSQL.Append(CType(rsInnovatorDataSet("source_id"), String))
                        sbSQL.Append("')")

                        Dim r As InnovatorDataSet = Cnn.ExecuteSelect(sbSQL.ToString)
                        Dim strSrcID As String
                        Dim strSrcType As String

                        If Not r.Eof Then
                            strSrcID = r("source_id").ToString()
                            strSrcType = r("source_type").ToString()
                        End If

                        ' AddToDictionary ignores empty ids, so a relationship row whose parent
                        ' query returns nothing contributes no id.
                        AddToDictionary(dictSourceNames, strSrcType, strSrcID)

                        rsInnovatorDataSet.MoveNext()
                    End While
                End If
            End If

            sbSQL.Remove(0, sbSQL.Length)
            ' Finds the properties of any item type whose data_source is this type id, excluding
            ' structural names such as source_id, related_id and id. These are the item-typed
            ' properties that can point at the item.
            sbSQL.Append(" SELECT p.NAME prop_name,i.name itemTypeName, i.instance_data ")
            sbSQL.Append(" FROM   property p, itemtype i ")
            sbSQL.Append(" WHERE  p.data_source = '")
            sbSQL.Append(item)
            sbSQL.Append("' ")
            sbSQL.Append(" AND i.id = p.source_id ")
            sbSQL.Append(" AND p.name NOT IN('source_id','related_id','propertytype_id','id','config_id') ")

            rsInnovatorDataSet = Cnn.ExecuteSelect(sbSQL.ToString)

            sbSQL.Remove(0, sbSQL.Length)
            While Not rsInnovatorDataSet.Eof
                ' One SELECT per such property, combined with UNION ALL, returns the current
                ' versions (is_current=1) of items whose property equals the item id, tagged with
                ' the owning type's name.
                sbSQL.Append(" SELECT '")
                sbSQL.Append(CType(rsInnovatorDataSet("itemTypeName"), String))
                sbSQL.Append("' source_type,id source_id")
                sbSQL.Append(" FROM ")
                sbSQL.Append(InnDatabase.GetTableName(CType(rsInnovatorDataSet("instance_data"), String)))
                sbSQL.Append(" WHERE ")
                sbSQL.Append(CType(rsInnovatorDataSet("prop_name"), String))
                sbSQL.Append("='")
                sbSQL.Append(sCanonicalItemID.Replace("'", "''"))
                sbSQL.Append("' ")
                sbSQL.Append(" AND ")
                sbSQL.Append(" is_current=1 ")
                sbSQL.Append(" UNION ALL ")
                rsInnovatorDataSet.MoveNext()
            End While

            ' Only ten characters are removed here, so the trailing " UNION ALL " is cut down to a
            ' single trailing space.
            If sbSQL.Length >= 10 Then
                Dim queryString As String = sbSQL.ToString()
                queryString = queryString.Substring(0, queryString.Length - 10)
                rsInnovatorDataSet = Cnn.ExecuteSelect(queryString)
                While Not rsInnovatorDataSet.Eof
                    Dim pSourceID As String = rsInnovatorDataSet("source_id").ToString()
                    Dim pSourceTypeName As String = rsInnovatorDataSet("source_type").ToString()
                    AddToDictionary(dictSourceNames, pSourceTypeName, pSourceID)
                    rsInnovatorDataSet.MoveNext()
                End While
            End If

        Next


        ' One GetItem call is made per source type. The ids are comma-joined, so {"Part":
        ' ["A","B"]} becomes idlist='A,B', and only id, name, generation, major_rev and keyed_name
        ' are selected.
        For Each dic As DictionaryEntry In dictSourceNames
            Dim dicTemp As ArrayList = CType(dic.Value, ArrayList)
            Dim strTemp As String = String.Empty
            For inx As Int32 = 0 To dicTemp.Count - 1
                strTemp += CStr(dicTemp(inx)) + ","
            Next
            ' Substring drops the final comma. Every entry holds at least one id, because
            ' AddToDictionary creates entries only when it adds an id, so strTemp is never empty
            ' here.
            wuResultsDom.LoadXml("<Item type='" & CType(dic.Key, String) & "' idlist='" & strTemp.Substring(0, strTemp.Length - 1) & "' select='id, name, generation, major_rev, keyed_name' />")
            GetItem(wuResultsDom, newOutDom)
            Dim furtherItemsNodeList As XmlNodeList = newOutDom.SelectNodes("//Item")
            Dim itemElem As XmlNode
            ' Every Item element found anywhere in the GetItem result is copied into the element
            ' returned by MakeBorders on responseDom.
            For Each itemElem In furtherItemsNodeList
                resultNode.AppendChild(resultNode.OwnerDocument.ImportNode(itemElem, True))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns a new list holding the ids that the cache's getPolyTypeIds gives for typeID,
    ''' followed by typeID itself. With no cached ids, the result is just {typeID}.
    ''' </summary>
    Public Function get_all_type_ids(ByVal typeID As String) As ArrayList

        Dim allTypeIDs As ArrayList = CCO.Cache.getPolyTypeIds(typeID)
        Dim polyAllTypeIDs As ArrayList

        If IsNothing(allTypeIDs) Then
            polyAllTypeIDs = New ArrayList(1)
        Else
            ' The cached ids are copied into a new ArrayList, so adding typeID below leaves the
            ' cache's own list unchanged.
            polyAllTypeIDs = New ArrayList(allTypeIDs)
        End If

        polyAllTypeIDs.Add(typeID)

        Return polyAllTypeIDs

    End Function


    ''' <summary>
    ''' Groups sourceID under sourceTypeName in dict, ignoring null or empty ids and ids already
    ''' present for that type. Keys are compared with Hashtable's default case-sensitive string
    ''' equality, so adding ("Part","A") twice stores "A" once.
    ''' </summary>
    Private Sub AddToDictionary(ByVal dict As Hashtable, ByVal sourceTypeName As String, ByVal sourceID As String)
        If String.IsNullOrEmpty(sourceID) Then
            Return
        End If

        Dim idList As ArrayList

        If dict.Contains(sourceTypeName) Then
            idList = CType(dict(sourceTypeName), ArrayList)

            If Not idList.Contains(sourceID) Then
                idList.Add(sourceID)
            End If
        Else
            idList = New ArrayList(10)
            idList.Add(sourceID)
            dict.Add(sourceTypeName, idList)
        End If
    End Sub

    ''' <summary>
    ''' Entry point that forwards both documents unchanged to GetItemAllVersions.
    ''' </summary>
    Public Sub Invoke_GetItemAllVersions(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        GetItemAllVersions(itemDom, responseDom)
    End Sub

    ''' <summary>
    ''' Returns every version of the given item, that is, every row sharing its config_id, in the
    ''' type's order_by order when one is set. The type is found by name or typeId, and it must have
    ''' is_versionable = "1". Each version is fetched separately with GetItemEx, and its Item
    ''' element is copied into responseDom. Errors 1 to 6 stop the method before any body is
    ''' written.
    ''' </summary>
    Public Sub GetItemAllVersions(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        Dim Cnn As InnovatorDatabase = InnDatabase
        Dim sSQLW As New System.Text.StringBuilder
        Dim sItemID As String
        Dim sItemTypeName As String
        Dim sItemTypeID As String
        Dim iTableName As String
        Dim sGenerationID As String
        Dim irs As InnovatorDataSet
        Dim bIsVersionable As Boolean
        Dim itemTypeNode As XmlElement
        Dim sOrderBy As String
        Dim bodyElem As XmlElement
        Dim newOutDom As XmlDocument
        Dim wvResultsDom As XmlDocument
        Dim sErrorDetail As String
        Dim sErrorMessage As String
        Dim sMessage As String


        Dim itemNode As XmlElement = itemDom.SelectSingleNode("//Item")
        If itemNode Is Nothing Then
            sMessage = CCO.ErrorLookup.Lookup("GetItemAllVersions_itemNotInDom")
            SetErrorMessage(responseDom, 1, sMessage, "SelectSingleNode of Item returned Nothing")
            Exit Sub
        End If

        sItemID = itemNode.GetAttribute("id")
        If sItemID.Length = 0 Then
            sMessage = CCO.ErrorLookup.Lookup("GetItemAllVersions_IDNotSpecified")
            SetErrorMessage(responseDom, 2, sMessage, "GetAttribute of id returned an empty string")
            Exit Sub
        End If

        '
        ' Get the id for the type
        ' 
        ' find the itemtype table
        sSQLW.Append("SELECT instance_data, id, is_versionable FROM ")
        sSQLW.Append(InnDatabase.GetTableName("ITEMTYPE"))
        sItemTypeName = itemNode.GetAttribute("type")

        If sItemTypeName.Length > 0 Then
            sSQLW.Append(" where NAME='")
            sSQLW.Append(sItemTypeName.Replace("'", "''"))
            sSQLW.Append("'")
        Else
            ' sItemTypeName temporarily holds the typeId here, so the "type not found" message
            ' shows the id when the request used typeId.
            sItemTypeName = itemNode.GetAttribute("typeId")
            If sItemTypeName.Length > 0 Then
                sSQLW.Append(" where ID='")
                sSQLW.Append(sItemTypeName.Replace("'", "''"))
                sSQLW.Append("'")
            Else
                sErrorMessage = CCO.ErrorLookup.Lookup("GetItemAllVersions_TypeNotSpecified")
                SetErrorMessage(responseDom, 3, sErrorMessage, ": Identifier of type expected")
                Exit Sub
            End If
        End If

        irs = Cnn.ExecuteSelect(sSQLW.ToString)

        If irs.Eof Then
            sErrorDetail = CCO.ErrorLookup.Lookup("GetItemAllVersions_TypeNotFound", sItemTypeName)
            SetErrorMessage(responseDom, 4, sErrorDetail, ": Type not found: " & sItemTypeName)
            Exit Sub
        End If

        sItemTypeID = irs(1).ToString
        iTableName = InnDatabase.GetTableName(CType(irs(0), String))
        ' A NULL is_versionable counts as not versionable, and so does any value other than "1".
        If irs.IsNull(2) Then
            bIsVersionable = False
        Else
            bIsVersionable = (CType(irs(2), String) = "1")
        End If
        If Not (bIsVersionable) Then
            sErrorDetail = CCO.ErrorLookup.Lookup("GetItemAllVersions_ItemNotVersionable")
            SetErrorMessage(responseDom, 5, sErrorDetail, ": item is not versionable")
            Exit Sub
        End If

        irs = Cnn.ExecuteSelect("SELECT config_id FROM " & iTableName & " WHERE ID='" & sItemID.Replace("'", "''") & "'")

        If irs.Eof Then
            sErrorDetail = CCO.ErrorLookup.Lookup("GetItemAllVersions_ItemWithIDNotFound")
            SetErrorMessage(responseDom, 6, sErrorDetail, "Item not found: " & sItemID)
            Exit Sub
        End If

        sGenerationID = irs(0, "").ToString
        ' The name is re-read from the cached ItemType, so each per-version request uses the real
        ' type name even when the request gave only typeId.
        itemTypeNode = GetItemTypeFromCache(sItemTypeID, "id")
        sItemTypeName = itemTypeNode.GetAttribute("name")
        sOrderBy = itemTypeNode.GetAttribute("order_by")

        sSQLW.Remove(0, sSQLW.Length)
        sSQLW.Append(" SELECT id FROM ")
        sSQLW.Append(iTableName)
        sSQLW.Append(" WHERE config_id='")
        sSQLW.Append(sGenerationID)
        sSQLW.Append("'")

        ' order_by is appended as it is, so its text becomes part of the ORDER BY clause. An empty
        ' value leaves the database's own row order.
        If sOrderBy.Length > 0 Then
            sSQLW.Append(" ORDER BY ")
            sSQLW.Append(sOrderBy)
        End If

        irs = Cnn.ExecuteSelect(sSQLW.ToString)

        newOutDom = CreateXMLDocument()
        wvResultsDom = CreateXMLDocument()
        bodyElem = MakeBorders(responseDom)

        While Not irs.Eof
            newOutDom.LoadXml("<Item type='" & sItemTypeName & "' id='" & irs(0).ToString & "'/>")
            Dim newItemNode As XmlElement = newOutDom.SelectSingleNode("/Item")
            ' wvResultsDom is reset on every pass, so the Item selected below belongs only to the
            ' current version.
            wvResultsDom.LoadXml("<Empty/>")
            GetItemEx(newItemNode, wvResultsDom, -1, 0, False, False, False)

            ' A version for which GetItemEx produces no /Envelope/Body/Result/Item is skipped
            ' without an error.
            Dim itemNode2 As XmlNode = wvResultsDom.SelectSingleNode("/Envelope/Body/Result/Item")
            If Not IsNothing(itemNode2) Then
                bodyElem.AppendChild(responseDom.ImportNode(itemNode2, True))
            End If
            irs.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Entry point that forwards both documents unchanged to GetHistoryItems.
    ''' </summary>
    Public Sub Invoke_GetHistoryItems(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        GetHistoryItems(itemDom, responseDom)
    End Sub

#End Region 'Poly
End Class
