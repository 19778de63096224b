Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Xml
Imports Aras.IOM

Partial Public Class GetItem
    Inherits CCProxy

    ''' <summary>
    '''  Get an Item. Return Item in the XMLDocument.
    ''' </summary>
    Private Sub GetItemEx(ByRef criteria_item As System.Xml.XmlElement, ByVal maxGeneration As Boolean, ByVal curLevel As Integer, ByVal maxLevel As Integer, ByVal is_internal As Boolean, ByVal ForceIgnorePermissions As Boolean, ByVal is_export As Boolean, ByRef outDom As System.Xml.XmlDocument)
        ' Builds the result for one criteria Item and writes it into outDom. It checks the
        ' recursion depth and resolves the ItemType. A polymorphic request by id is sent on again;
        ' any other request gets a SELECT that is built and run, and each row becomes an Item
        ' element. Item-valued properties and relationships recurse into GetItemEx. Top-level
        ' calls are recognised by curLevel = -1. Nested results from the row loop come back
        ' through itemXml, whose first /Envelope/Body/Result/Item is copied into the parent. A
        ' fault from a nested call replaces outDom wholesale and ends the call.
        Dim cur_itemtype, fail, result As String
        Dim i As Integer
        Dim dbnames_or_ids As String
        Dim itemtype_node As System.Xml.XmlElement
        Dim resultList As XmlNodeList
        Dim inndb As InnovatorDatabase = InnDatabase
        ' query_node is a deep copy of criteria_item inside its own document. The attributes set
        ' and the source_id children rewritten further down touch only this copy and never the
        ' caller's element.
        Dim query_doc As XmlDocument = CreateXMLDocument()
        Dim query_node As XmlElement = query_doc.AppendChild(query_doc.ImportNode(criteria_item, True))
        Dim criteria_doc As XmlDocument
        ' itemXml is the scratch document shared by the nested calls, server events and permission
        ' checks in this method. It is reloaded with <Empty /> before most reuses, so its content
        ' holds only until the next nested step.
        Dim itemXml As XmlDocument = CreateXMLDocument()
        criteria_doc = CreateXMLDocument()

        '
        ' We must produce a query that produce a rowset with following properties:
        '   1. Each column like col_id contain column of correspond property.
        '   2. Each row contain a set of property for one item. It will be one item_id for every row.
        '

        ' Attempt to getitem in an infinite loop.
        If curLevel >= maxLevel Then
            ' The depth guard ends the recursion before any work is done. With curLevel -1 it
            ' fires only when maxLevel is -1 or lower; with curLevel 3 and maxLevel 3 the request
            ' is rejected with an internal error.
            fail = CCO.ErrorLookup.Lookup("GetItemEx_InternalError")
            SetErrorMessage(outDom, 0, fail, "curLevel >= maxLevel")
            Exit Sub
        End If

        ' Initialize variables
        dbnames_or_ids = "id"
        ' The type name wins over typeId, and dbnames_or_ids records which one was used so the
        ' cache lookup keys on 'name' or 'id'. A request carrying only typeId keeps 'id'. A
        ' request with neither attribute is rejected with error code 1.
        cur_itemtype = query_node.GetAttribute("type")
        If cur_itemtype.Length = 0 Then
            cur_itemtype = query_node.GetAttribute("typeId")
            If cur_itemtype.Length = 0 Then
                fail = CCO.ErrorLookup.Lookup("GetItemEx_TypeNotSpecified")
                SetErrorMessage(outDom, 1, fail, "Attribute type for Item expected.")
                Exit Sub
            Else
                dbnames_or_ids = "id"
            End If
        Else
            dbnames_or_ids = "name"
        End If

        ' A miss in the ItemType cache is reported as error code 2. The detail names both the key
        ' kind and the value, for example '(name Foo)'.
        itemtype_node = CCO.Cache.GetItemTypeFromCache(cur_itemtype, dbnames_or_ids)
        If itemtype_node Is Nothing Then
            If cur_itemtype = "UserMessage" Then
                result = "There is no UserMessage ItemType. Your database is not correctly updated."
            Else
                result = CCO.ErrorLookup.Lookup("GetItemEx_IncorrectItemType", dbnames_or_ids, cur_itemtype)
            End If

            CCO.XML.SetErrorMessage(outDom, 2, result, "GetItemEx: Incorrect ItemType (" & dbnames_or_ids & " " & cur_itemtype & ")")
            Exit Sub
        End If

        ' criteria_doc receives a second copy of the request item, as chosen by GetRequestItem
        ' from query_doc. The polymorphic branch rewrites the type on this copy and hands the
        ' whole document to ProcessGetItem, while query_node stays as it was.
        criteria_doc.AppendChild(criteria_doc.ImportNode(CCO.XML.GetRequestItem(query_doc), True))

        Dim poly_query_node As XmlElement = CCO.XML.GetRequestItem(criteria_doc)

        ' For a polymorphic ItemType queried by id, the concrete type is looked up first. The
        ' branch reads the itemtype column of that id's row in the polymorphic type's instance
        ' table and resolves that ItemType id through the cache. It then rewrites the criteria
        ' type to its name, stamps is_polymorphic and reruns the whole request through
        ' ProcessGetItem. A polymorphic request without an id takes the normal query path below.
        If itemtype_node.GetAttribute("implementation_type") = "polymorphic" AndAlso poly_query_node.GetAttribute("id") <> "" Then
            Dim poly_itemtype As String = poly_query_node.GetAttribute("type")
            If poly_itemtype.Length = 0 Then
                ' When the request named its type only by typeId, the type attribute is empty, so
                ' the ItemType's own name from the cache is used instead.
                poly_itemtype = itemtype_node.GetAttribute("name")
            End If
            Dim poly_id As String = poly_query_node.GetAttribute("id")
            Dim poly_itemtype_node As XmlElement = CCO.Cache.GetItemTypeFromCache(poly_itemtype, "name")
            If IsNothing(poly_itemtype_node) Then
                CCO.XML.SetErrorMessage(outDom, 999, "internal server event inconsistency")
                Exit Sub
            End If
            Dim instancedata As String = poly_itemtype_node.GetAttribute("instance_data")
            ' Single quotes in the id are doubled before it goes into the SQL literal, so an id
            ' written as ab'c becomes 'ab''c' in the WHERE clause.
            Dim info_rs As InnovatorDataSet = inndb.ExecuteSelect("SELECT itemtype FROM " & _
                                    inndb.GetTableName(instancedata) & _
                                    " WHERE id = '" & Replace(poly_id, "'", "''") & "'")
            ' Each failure in this chain ends the call with the same error code 999. The failures
            ' are: an unknown type name, no row for the id, an empty itemtype column, or an
            ' itemtype id missing from the cache. The recordset is closed before leaving.
            If info_rs.Eof Then
                info_rs.Close()
                CCO.XML.SetErrorMessage(outDom, 999, "internal server event inconsistency")
                Exit Sub
            End If
            Dim subitemtype_id As String = CStr(info_rs("itemtype", ""))
            info_rs.Close()
            If Not subitemtype_id.Length = 0 Then
                Dim subitemtype_node As XmlElement = CCO.Cache.GetItemTypeFromCache(subitemtype_id, "id")
                If IsNothing(subitemtype_node) Then
                    CCO.XML.SetErrorMessage(outDom, 999, "internal server event inconsistency")
                    Exit Sub
                End If
                poly_query_node.SetAttribute("type", subitemtype_node.GetAttribute("name"))
                poly_query_node.SetAttribute("is_polymorphic", "1")
            Else
                CCO.XML.SetErrorMessage(outDom, 999, "internal server event inconsistency")
                Exit Sub
            End If

            ' ProcessGetItem writes the rerun's result straight into outDom. When that result has
            ' no fault, its first Item gets an itemtype child holding its typeId text, so the
            ' output shows the concrete ItemType the polymorphic id resolved to.
            CCO.GetItem.ProcessGetItem(criteria_doc, outDom)
            Dim polyResultItem As System.Xml.XmlNode
            If Not HasFault(outDom, False) Then 'if no error log implementation itemtype name also
                polyResultItem = outDom.SelectSingleNode("/Envelope/Body/Result/Item")
                If Not polyResultItem Is Nothing Then
                    polyResultItem.AppendChild(outDom.CreateElement("itemtype")).InnerText = polyResultItem.Attributes("typeId").InnerText
                End If
            End If
        Else
            ' Obtain basic information from ItemType
            cur_itemtype = itemtype_node.GetAttribute("name")
            ' From here on cur_itemtype is the canonical name even when the request used typeId.
            ' table_to_query is the database table for the ItemType's instance_data and qualifies
            ' the ORDER BY columns built below.
            Dim table_to_query As String = InnDatabase.GetTableName(itemtype_node.GetAttribute("instance_data"))
            Dim cur_itemtype_id As String = itemtype_node.GetAttribute("id")
            Dim isRelationshipItem As Boolean = itemtype_node.GetAttribute("is_relationship") = "1"
            ' test for Dependent attribute on ItemType and not for AML Property.
            ' In this way, it is the only way to mark Item as dependent.
            ' Again, it means that ItemType can not include property with name 'is_dependent'
            Dim isDependentItem As Boolean = itemtype_node.GetAttribute("is_dependent") = "1"
            ' isPermissionUsed (use_src_access) feeds two things. It feeds ignorePermissions for
            ' GetSelectSql. It also feeds the per-row rule that lets relationship and dependent
            ' rows through at nested levels without a can_get check.
            Dim isPermissionUsed As Boolean = itemtype_node.GetAttribute("use_src_access") = "1"

            ' Execute onGet server event
            If CCO.ApplyItem.ExecuteServerEvent(query_doc, cur_itemtype_id, "onGet", outDom) Then
                ' A True result from the onGet event means the event answered the request. The
                ' method returns with outDom as the event left it, and no query is built.
                Exit Sub
            End If

            ' Obtain criteria information
            Dim idlist, action, order_by, maxRecords, config_path, export_Renamed, where_Renamed, select_Renamed, source_id, relationship_type As String
            Dim expand, filterCore, related_expand, serverEvents, stdProps As Boolean
            Dim is_polymorphic As Boolean
            Dim relas_only As Boolean    ' If this flag is true, the current item is relationship going to be returned outside relationships of owning item.

            ' idlist becomes a quoted SQL IN list. Quotes are doubled first, then each comma
            ' becomes quote-comma-quote and the whole is wrapped in quotes. For example a,b'c
            ' gives 'a','b''c'. Spaces are kept, so a, b gives 'a',' b'.
            idlist = query_node.GetAttribute("idlist")
            If idlist.Length > 0 Then
                idlist = "'" & Replace(Replace(idlist, "'", "''"), ",", "','") & "'"
            End If

            ' Of all action values, only recache is tested later; it bypasses the item cache
            ' lookup for single-item requests.
            action = query_node.GetAttribute("action")
            If action.Length = 0 Then
                action = "get"
            End If

            ' serverEvents is on unless explicitly '0', while relas_only is on only for '1'.
            ' relas_only makes the call return just the relationships of one item, placed directly
            ' under the result element instead of inside the item.
            serverEvents = Not query_node.GetAttribute("serverEvents") = "0"
            relas_only = query_node.GetAttribute("relas_only") = "1"

            ' Execute onBeforeGet server event
            If Not relas_only AndAlso Not is_export Then
                ' onBeforeGet runs only for non-relas_only, non-export requests with server events
                ' on. When ExecuteServerEvent returns False, the call ends with outDom replaced by
                ' itemXml, so whatever the event left there becomes the output.
                If serverEvents AndAlso Not ExecuteServerEvent(query_doc, itemXml, cur_itemtype_id, "onBeforeGet", False) Then
                    If HasFault(itemXml, False) Then
                        SetErrorMessage(outDom, 3, GetFaultDetails(itemXml), GetFaultString(itemXml))
                    End If
                    outDom = itemXml
                    Exit Sub
                End If
            End If

            ' The flag defaults differ. expand, filterCore and is_polymorphic need '1', and
            ' related_expand is on unless '0'. stdProps is True only when the request sends
            ' stdProps='0'; then system Item-typed properties other than id are left out of a
            ' select '*'.
            expand = query_node.GetAttribute("expand") = "1"
            filterCore = query_node.GetAttribute("filterCore") = "1"
            related_expand = Not query_node.GetAttribute("related_expand") = "0"
            stdProps = query_node.GetAttribute("stdProps") = "0"
            is_polymorphic = query_node.GetAttribute("is_polymorphic") = "1"

            ' orderBy takes precedence over order_by. asc_order_by starts as the same text and is
            ' what is appended after ORDER BY. order_by is used below mainly to test whether any
            ' order was requested.
            order_by = query_node.GetAttribute("orderBy")
            If order_by.Length = 0 Then
                order_by = query_node.GetAttribute("order_by")
            End If
            where_Renamed = query_node.GetAttribute("where")
            Dim asc_order_by As String = order_by

            ' export becomes the action attribute written on each returned item in export mode and
            ' is passed on to nested exports; it defaults to create.
            export_Renamed = query_node.GetAttribute("export")
            If export_Renamed.Length = 0 Then
                export_Renamed = "create"
            End If
            ' -1 stands for no record limit. A non-numeric maxRecords makes CInt throw.
            maxRecords = query_node.GetAttribute("maxRecords")
            Dim MaxRecordsInt As Integer
            If maxRecords.Length = 0 Then
                MaxRecordsInt = -1
            Else
                MaxRecordsInt = CInt(maxRecords)
            End If

            config_path = query_node.GetAttribute("config_path")
            select_Renamed = query_node.GetAttribute("select")
            source_id = query_node.GetAttribute("source_id")
            relationship_type = query_node.GetAttribute("relationship_type")

            ' relaShipSubscribedPropsByConfigPath maps a config path value to the select string
            ' meant for that relationship. IndexSelectByPropId is filled from config_path by
            ' buildConfigPathDict. It is read below by Short position, and its values are paths
            ' whose first '/' segment is used as a relationship type name.
            Dim relaShipSubscribedPropsByConfigPath As New Collections.Hashtable(), IndexSelectByPropId As New Collections.Hashtable()

            buildConfigPathDict(IndexSelectByPropId, config_path)
            If IndexSelectByPropId.Count > 0 Then
                ' With config paths, select is column-oriented: one '|'-separated entry per config
                ' path, in the same order. A count mismatch falls back to all columns. Otherwise
                ' each entry is paired with the path at the same position.
                If select_Renamed.Length = 0 OrElse select_Renamed = "*" Then
                    select_Renamed = "*"
                Else
                    Dim selectByConfigPath() As String = Split(select_Renamed, "|") 'column- oriented 
                    If selectByConfigPath.Length <> IndexSelectByPropId.Count Then
                        select_Renamed = "*"
                    Else
                        If selectByConfigPath.Length = 0 Then
                            Dim selectByProp() As String = Split(selectByConfigPath(0), "/", 2)
                            If selectByProp.Length > 0 Then
                                relaShipSubscribedPropsByConfigPath.Add(IndexSelectByPropId(CShort(0)), selectByProp(1))
                            End If
                            select_Renamed = selectByProp(0) & ", " & "id"
                        Else
                            ' At nested levels only the part after the first '/' of each entry is
                            ' stored as the select for the matching path; the top level stores the
                            ' whole entry. The loop stops at the first path already recorded.
                            ' Example at curLevel 0 with two paths and select
                            ' name,state/quantity|x: path 0 gets quantity, entry x has no '/' and
                            ' adds nothing, and this item's own select becomes name,state, id.
                            For i = 0 To selectByConfigPath.Length - 1
                                If relaShipSubscribedPropsByConfigPath.Contains(IndexSelectByPropId(CType(i, Short))) Then
                                    Exit For
                                End If
                                If curLevel <> -1 Then 'handle related items
                                    Dim selectByProp() As String = Split(selectByConfigPath(i), "/", 2)
                                    If selectByProp.Length > 1 Then
                                        relaShipSubscribedPropsByConfigPath.Add(IndexSelectByPropId(CType(i, Short)), selectByProp(1))
                                    End If
                                Else    'relationships 
                                    relaShipSubscribedPropsByConfigPath.Add(IndexSelectByPropId(CType(i, Short)), selectByConfigPath(i))
                                End If
                            Next

                            If curLevel <> -1 Then
                                Dim selectByProp() As String = Split(selectByConfigPath(0), "/", 2)
                                If selectByProp.Length > 0 Then
                                    select_Renamed = selectByProp(0) & ", " & "id"
                                Else
                                    select_Renamed = "*"
                                End If
                            Else
                                select_Renamed = "*"
                            End If
                        End If
                    End If
                End If
            Else ' configpath not used
                ' Without config paths the attribute is cleared, so later checks treat the request
                ' as plain. A select that still contains '|' or '/' becomes '*'. Any other
                ' explicit list gets id appended so every row carries its id; for example
                ' name,state becomes name,state, id.
                config_path = ""
                If select_Renamed.Length = 0 OrElse select_Renamed = "*" Then
                    select_Renamed = "*"
                ElseIf select_Renamed.IndexOf("|") > -1 OrElse select_Renamed.IndexOf("/") > -1 Then
                    select_Renamed = "*"
                Else
                    select_Renamed = select_Renamed & ", " & "id"
                End If
            End If

            ' For Property items, the row loop reads the data_type column whenever data_source is
            ' returned, to decide whether to fetch a keyed_name for it. So data_type is added to a
            ' select that names data_source without it.
            If cur_itemtype = "Property" AndAlso select_Renamed.IndexOf("data_source") > -1 AndAlso select_Renamed.IndexOf("data_type") = -1 Then
                select_Renamed = select_Renamed & ",data_type"
            End If


            ' Check for overwritting generation if specified in the criteria
            Dim generationNode As System.Xml.XmlNode = _
                query_node.SelectSingleNode("generation")

            ' maxGeneration is passed on to GetSelectSql. Any non-empty generation element in the
            ' criteria forces it to False.
            If Not generationNode Is Nothing AndAlso _
                generationNode.InnerText.Length > 0 Then
                maxGeneration = False
            End If

            ' Find relationship access control variables. Positive result stipulate obtaining PropertyProperties values for relation.
            Dim relationshipLevelAccessControl As Boolean = False
            ' The session item caches the 'Relationship Access Control' setting. When it exists
            ' but is empty, a top-level call reads the cached variable and stores 'on' or 'off';
            ' later calls compare the stored text with 'on'. If the session item is absent, or the
            ' variable is missing, the flag stays False and the session value is unchanged, so the
            ' lookup repeats on the next call. When True, each returned property is checked with
            ' getPermissionForProperty.
            If Not IsNothing(CCO.Session.Item("relationshipLevelAccessControl")) Then
                If CStr(CCO.Session.Item("relationshipLevelAccessControl")).Length = 0 Then
                    If curLevel = -1 Then
                        Dim ac_var_node As XmlElement = CCO.Cache.GetVarFromCache("Relationship Access Control")
                        If Not ac_var_node Is Nothing Then
                            If (ac_var_node.GetAttribute("value") = "on") Then
                                relationshipLevelAccessControl = True
                                CCO.Session.Item("relationshipLevelAccessControl") = "on"
                            Else
                                relationshipLevelAccessControl = False
                                CCO.Session.Item("relationshipLevelAccessControl") = "off"
                            End If
                        End If
                    End If
                Else
                    relationshipLevelAccessControl = CCO.Session.Item("relationshipLevelAccessControl").ToString = "on"
                End If
            End If

            ' props is the list of Property definitions of the ItemType. It drives the column
            ' list, the default keyed ordering and the list-styling pass at the end.
            Dim props As System.Collections.IList = GetPropertiesFromCache(cur_itemtype_id)

            Dim sql As New System.Text.StringBuilder()
            Dim item_id As String = query_node.GetAttribute("id")

            ' relas_only is accepted only at the top level; at any nested level it is an internal
            ' error with code 3.
            If relas_only AndAlso curLevel <> -1 Then
                fail = CCO.ErrorLookup.Lookup("GetItemEx_InternalError")
                SetErrorMessage(outDom, 3, fail, "GetItem: relas_only specified for more than one item")
                Exit Sub
            End If

            ' If a single item is requested at the top level and its ItemType is cached,
            ' return the cached item if it exists. Otherwise select all properties so
            ' that the result can be cached.
            If item_id.Length > 0 AndAlso curLevel = -1 AndAlso action <> "recache" AndAlso config_path.Length = 0 AndAlso Not relas_only _
                AndAlso item_id.Length > 0 AndAlso CCO.Cache.itemtype_is_cached(cur_itemtype) AndAlso Not is_export Then
                ' The cache shortcut needs all of these: a single id, top level, no recache, no
                ' config path, no relas_only, a cached ItemType and no export. A hit returns a
                ' copy of the cached item inside fresh borders and skips the query and the
                ' onAfterGet event. A miss forces select '*', an empty config path and the cache's
                ' level count as maxLevel. These match the conditions checked before
                ' storeitem_cached at the end.
                Dim item_node As XmlElement = CCO.Cache.getitem_cached(cur_itemtype, item_id)

                If Not IsNothing(item_node) Then
                    Dim clone_doc As XmlElement = MakeBorders(outDom)
                    clone_doc.AppendChild(outDom.ImportNode(item_node, True))
                    Exit Sub
                Else
                    select_Renamed = "*"
                    config_path = ""
                    maxLevel = CCO.Cache.itemtype_cache_levels(cur_itemtype)
                End If
            End If

            ' If item ID and ID list is not provided in the request then add condition
            Dim condition As String
            ' Criteria-based conditions are built only when neither id nor idlist is given. For
            ' non-root users, a filterCore request on Form or List gets an extra clause, joined
            ' with ' and ' when a condition already exists. The clause keeps rows whose core,
            ' defaulted to '0' through the function sqlNull names, equals '0'.
            If item_id.Length = 0 AndAlso idlist.Length = 0 Then
                condition = GetCondition(query_node, props, "and", table_to_query)
                If Not CCO.Permissions.UserHasRootIdentity() Then
                    If (cur_itemtype = "Form" OrElse cur_itemtype = "List") AndAlso (filterCore) Then
                        If Not condition.Length = 0 Then
                            condition = condition & " and "
                        End If

                        condition = condition & " (" & sqlNull() & "(core,'0')='0') "
                    End If
                End If
            End If

            ' Without a requested order, the ItemType's own order_by is used, and asc_order_by
            ' keeps only the part after the last dot, so x.sort_order gives sort_order. The
            ' itemtype_node test is always met here, because a missing ItemType ended the call
            ' earlier.
            If Not order_by.Length > 0 AndAlso Not itemtype_node Is Nothing Then
                order_by = itemtype_node.GetAttribute("order_by")
                If order_by.LastIndexOf(".") > -1 Then
                    asc_order_by = order_by.Substring(order_by.LastIndexOf(".") + 1)
                Else
                    asc_order_by = order_by
                End If
            End If

            ' modInfoDoc gathers copies of the Property definitions to be selected, each tagged
            ' ___aras_insql_select___ with its select expression. GetSelectSql receives this
            ' document. The row loop later reads ___aras_insql_number___ from the same nodes as
            ' the column index into rs, so these nodes tie SQL columns to XML output.
            Dim modInfoDoc As XmlDocument = CreateXMLDocument()
            modInfoDoc.PreserveWhitespace = True
            modInfoDoc.LoadXml("<props/>")
            If select_Renamed <> "*" Then
                Dim colArray() As String
                colArray = MakeFieldListArray(select_Renamed)

                For Each prop As XmlElement In props
                    Dim itemPropName As String = prop.GetAttribute("name")
                    Dim contains As Boolean = False
                    Dim i2 As Integer
                    For i2 = 0 To colArray.Length - 1

                        ' A select entry matches a property by the text before any '('. So
                        ' created_by_id(login_name) selects created_by_id and keeps the full
                        ' expression as the tag; the part in parentheses later becomes the select
                        ' for the related item. Properties not named in the list are dropped, and
                        ' names that are not properties add nothing.
                        If Split(colArray(i2), "(")(0) = itemPropName Then
                            contains = True
                            Exit For
                        End If
                    Next
                    If contains Then
                        ' -- Append the existing node to the final set
                        Dim pp_node As XmlElement = modInfoDoc.FirstChild.AppendChild(modInfoDoc.ImportNode(prop, True))
                        pp_node.SetAttribute("___aras_insql_select___", colArray(i2))
                    End If
                Next
            Else
                For Each prop As XmlElement In props
                    Dim itemPropName As String = prop.GetAttribute("name")
                    ' Exclude system properties of type Item (except id) when stdProps is 0

                    Dim append As Boolean = True
                    ' stdProps here means the request sent stdProps='0'. System properties of type
                    ' Item matched by Constants.sysPropsOfTypeItem are then skipped, except id,
                    ' which every row needs.
                    If stdProps Then
                        If Not itemPropName = "id" AndAlso Constants.sysPropsOfTypeItem.IsMatch(itemPropName) Then
                            append = False
                        End If
                    End If
                    If append Then
                        ' -- Append the existing node to the final set
                        Dim pp_node As XmlElement = modInfoDoc.FirstChild.AppendChild(modInfoDoc.ImportNode(prop, True))
                        pp_node.SetAttribute("___aras_insql_select___", itemPropName)
                    End If
                Next
            End If

            ' Get page number.
            Dim pageSizeAttr As String = query_node.GetAttribute("pagesize")
            Dim totalItems, numOfPages As Integer
            Dim pageNum, pageSize As Integer
            Dim usePaging As Boolean


            totalItems = 0
            numOfPages = 1

            ' Paging is used only when both pagesize and page are positive; pagesize=10 with page
            ' 0 or missing returns all rows. Non-numeric values make the conversions throw.
            If pageSizeAttr.Length = 0 Then
                pageSize = 0
            Else
                pageSize = CInt(pageSizeAttr)
            End If

            Dim pageAttr As String = query_node.GetAttribute("page")

            If pageAttr.Length = 0 Then
                pageNum = 0
            Else
                pageNum = Convert.ToInt32(pageAttr)
            End If

            usePaging = (pageSize > 0 AndAlso pageNum > 0)

            ' ignorePermissions goes to GetSelectSql. It holds when the caller forces it, or when
            ' use_src_access is set and the item is either dependent or fetched internally.
            Dim ignorePermissions As Boolean = ForceIgnorePermissions OrElse (isDependentItem AndAlso isPermissionUsed) OrElse (is_internal AndAlso isPermissionUsed)
            Dim queryType As String
            Dim queryDate As String

            queryType = query_node.GetAttribute("queryType")
            queryDate = query_node.GetAttribute("queryDate")

            ' GetSelectSql produces the SELECT without an ORDER BY. That text is kept separately
            ' below because the paged query takes the statement and its ordering apart.
            sql.Append(GetSelectSql(itemtype_node, idlist, item_id, condition, where_Renamed, maxGeneration, queryType, queryDate, ignorePermissions, source_id, relationship_type, MaxRecordsInt, modInfoDoc))

            Dim select_result_Nodes As XmlNodeList = modInfoDoc.SelectNodes("/props/Item")

            ' With no order at all, the order is built from keyed properties that are also
            ' selected, in property order. For keyed props item_number and name, order_by becomes
            ' <table>.item_number,<table>.name and asc_order_by becomes item_number,name. When
            ' nothing keyed is selected, or the order is only generation, a selected sort_order
            ' property is used instead.
            If order_by.Length = 0 Then
                Dim pair As System.Collections.IEnumerable
                If select_Renamed = "*" Then
                    pair = props
                Else
                    pair = select_result_Nodes
                End If

                For Each prop As XmlElement In pair
                    Dim is_keyed As Boolean = prop.GetAttribute("is_keyed") = "1"
                    If is_keyed AndAlso _
                        Not IsNothing(modInfoDoc.SelectSingleNode("/props/Item[@name='" & prop.GetAttribute("name") & "']")) Then
                        If order_by.Length > 0 Then
                            order_by = order_by & ","
                            asc_order_by = asc_order_by & ","
                        End If
                        order_by = order_by & table_to_query & "." & prop.GetAttribute("name")
                        Dim sortField As String = prop.GetAttribute("name")
                        If sortField.LastIndexOf(".") > -1 Then
                            sortField = sortField.Substring(sortField.LastIndexOf(".") + 1)
                        End If

                        asc_order_by = asc_order_by & sortField
                    End If
                Next
                If order_by.Length = 0 OrElse order_by = "generation" OrElse order_by = table_to_query & ".generation" Then
                    If Not IsNothing(GetPropertyFromCache(cur_itemtype_id, "sort_order")) AndAlso _
                        Not IsNothing(modInfoDoc.SelectSingleNode("/props/Item[@name='sort_order']")) Then
                        order_by = table_to_query & ".sort_order"
                        asc_order_by = "sort_order"

                    End If

                End If
            Else
                ' A requested order is cleaned entry by entry. Each comma part is trimmed and
                ' split on spaces, and any 'alias.' prefix is dropped. The column is kept only if
                ' it is an ItemType property whose data_type is neither federated nor foreign; the
                ' direction survives only as ASC or DESC, in any case. For name desc, bogus,
                ' t.state the result is ' <table>.name DESC, <table>.state ', and bogus vanishes.
                Dim it As Integer
                Dim sortFieldsArray As New ArrayList()
                Dim sortedDirection As New ArrayList()
                Dim sortColArray() As String = order_by.Split(","c)
                Dim orderByFieldNode As XmlElement
                Dim rgFalseURI As New System.Text.RegularExpressions.Regex("^federated$|^foreign$", RegexOptions.IgnoreCase)
                order_by = ""
                asc_order_by = ""

                ' Let's check what kind of columns we have in ORDER BY.
                ' If it is calculated properties, possibly not existing properties, ...
                For it = 0 To sortColArray.Length - 1
                    Dim sortFld As String = sortColArray(it).Trim()
                    Dim sortFieldArray() As String = sortFld.Split(" "c)
                    Dim sortFieldsColName As String = String.Empty
                    Dim sortDir As String = String.Empty
                    If sortFieldArray.Length > 0 Then
                        If sortFieldArray(0).LastIndexOf(".") > -1 Then
                            sortFieldsColName = sortFieldArray(0).Split("."c)(1)
                        Else
                            sortFieldsColName = sortFieldArray(0)
                        End If
                        If sortFieldArray.Length > 1 Then
                            sortDir = sortFieldArray(1).ToUpper()
                        End If
                    End If
                    orderByFieldNode = GetPropertyFromCache(cur_itemtype_id, sortFieldsColName)
                    If Not IsNothing(orderByFieldNode) AndAlso Not rgFalseURI.IsMatch(orderByFieldNode.GetAttribute("data_type")) Then
                        sortFieldsArray.Add(table_to_query & "." & sortFieldsColName)
                        If sortDir.Equals("DESC") Or sortDir.Equals("ASC") Then
                            sortedDirection.Add(sortDir)
                        Else
                            sortedDirection.Add("")
                        End If
                    End If
                Next

                For it = 0 To sortFieldsArray.Count - 1
                    If asc_order_by.Length > 0 Then
                        asc_order_by = asc_order_by & ","
                    End If
                    ' Each kept column is written qualified by table_to_query with its direction
                    ' or an empty one. If every entry was dropped, order_by ends up empty and the
                    ' default id ordering below applies.
                    asc_order_by = asc_order_by & " " & CType(sortFieldsArray(it), String) & " " & CType(sortedDirection(it), String)
                Next
                order_by = asc_order_by
            End If

            ' Save "SELECT ..." sql to get select_Renamed attributes
            Dim sqlNoOrderBy As String = sql.ToString
            ' Add order by clause
            If order_by.Length <> 0 Then
                ' ORDER BY uses asc_order_by. Unless idPropInOrderBy already matches it, the
                ' table's id is appended as a final key, so rows that tie on the requested columns
                ' are still ordered the same way on every call.
                sql.Append(" ORDER BY ")
                sql.Append(asc_order_by)
                ' check identifier property(Id/KeyedName/etc) in the ORDER BY clause and add
                ' if property does not present.
                If Not idPropInOrderBy.IsMatch(asc_order_by) Then
                    Dim addOrderBy As String = String.Format(", {0}.id", table_to_query)
                    sql.Append(addOrderBy)
                    asc_order_by += addOrderBy
                End If
            Else
                ' Add default ORDER BY clause when caller does not specify ORDER BY.
                sql.Append(" ORDER BY ")
                sql.Append(table_to_query)
                sql.Append(".id")
                ' With no usable order, the rows are sorted by id alone.
                asc_order_by = "id"
            End If

            ' When maxRecords is set, the text handed to ExecutePageSelect is the full statement
            ' including ORDER BY, rather than the bare SELECT.
            If MaxRecordsInt <> -1 Then
                sqlNoOrderBy = sql.ToString
            End If

            ' Prepare for paging, if specified
            Dim rs As InnovatorDataSet

            If usePaging Then
                ' ExecutePageSelect gets the page number, page size, ordering and record limit,
                ' and totalItems is then used for the page arithmetic. Example: 25 items with
                ' pagesize 10 give 25 \ 10 = 2, plus 1 for the remainder 5, so 3 pages; with
                ' maxRecords 20 the total is capped to 20, giving exactly 2. A page past the end
                ' is clamped, so page 5 is reported as 3; this affects only the page attribute
                ' written later.
                rs = inndb.ExecutePageSelect(sqlNoOrderBy, pageNum, pageSize, asc_order_by, totalItems, MaxRecordsInt)
                If pageSize > 0 Then
                    If MaxRecordsInt <> -1 Then
                        If totalItems > MaxRecordsInt Then
                            totalItems = MaxRecordsInt
                        End If
                    End If

                    numOfPages = totalItems \ pageSize
                    If (totalItems Mod pageSize) > 0 Then numOfPages = numOfPages + 1
                End If


                If pageNum > numOfPages Then pageNum = numOfPages
                If pageNum < 1 Then pageNum = 1

            Else
                rs = inndb.ExecuteSelect(sql.ToString)
            End If

            ' This methods returns "No items found." if no items found when running at the
            ' top-level (not recursion)
            If rs.Eof AndAlso curLevel = -1 Then
                ' An empty rowset is an immediate error only at the top level. Nested calls go on
                ' to build an empty result, and the final check further down decides whether that
                ' is reported too.
                Dim failmsg As String
                Dim faildetail As String
                failmsg = ""
                If cur_itemtype = "UserMessage" Then
                    failmsg = "Failed to get the items of type User Message"
                Else
                    failmsg = CCO.ErrorLookup.Lookup("GetItem_NoItemsFound", cur_itemtype)
                End If
                faildetail = "GetItemEx: No items of type '" & cur_itemtype & "' found (2) using the criteria: " & vbNewLine & query_node.OuterXml & vbNewLine
                SetErrorMessage(outDom, 0, failmsg, faildetail)
                rs.Close()
                Exit Sub
            End If

            ' Create and add the borders.
            Dim cur_result_item As XmlElement
            ' MakeBorders returns the element under which each row's Item is appended; later reads
            ' find these at /Envelope/Body/Result/Item.
            cur_result_item = MakeBorders(outDom)
            Dim cur_item As XmlElement
            Dim is_internal_Renamed As Boolean
            Dim cur_item_id As String


            '
            ' Enumerate rows in Rowset
            '
            Try
            ' The loop sits inside Try/Finally, so the main recordset is closed on every Exit Sub
            ' taken from inside it, including the fault returns after nested calls.
            Do Until rs.Eof

                ' A row with a null id still yields an Item, with an empty id.
                cur_item_id = ""
                If Not rs.IsNull("id") Then
                    cur_item_id = rs("id").ToString
                End If

                ' is_internal_Renamed is the per-row decision to emit the row. Internal calls emit
                ' every row without checks. Otherwise relationship and dependent rows are checked
                ' with can_get. At nested levels, use_src_access or a given relationship_type
                ' makes the GoTo skip that check. All other ItemTypes are emitted without a check.
                is_internal_Renamed = is_internal
                ' if is_internal flag is set then skip access check to avoid drastic decrease of performance.
                If Not is_internal Then
                    If isRelationshipItem OrElse isDependentItem Then ' check access if relationship or dependent.
                        If curLevel >= 0 Then
                            If isPermissionUsed OrElse relationship_type.Length > 0 Then
                                'relationship and dependent  items are always permitted at subitem level
                                is_internal_Renamed = True
                                GoTo exitCalculation
                            End If
                        End If
                        is_internal_Renamed = CCO.Permissions.GetPermissions(cur_item_id, cur_itemtype_id, "can_get", itemXml)
                    Else
                        ' if item is not dependent or relationship then it is public item, so ...
                        is_internal_Renamed = True
                    End If
                End If
exitCalculation:
                ' Rows refused by the check produce nothing at all, neither the item nor its
                ' relationships, but the loop still advances at the bottom.
                If is_internal_Renamed = True Then

                    cur_item = outDom.CreateElement("Item")
                    cur_item.SetAttribute("type", cur_itemtype)
                    ' requirement to stamp polymorphic items when converting to xml
                    If is_polymorphic Then
                        cur_item.SetAttribute("is_polymorphic", "1")
                    End If

                    ' Normal output carries typeId and id. Export output carries the export action
                    ' and id, and no typeId.
                    If Not is_export Then
                        cur_item.SetAttribute("typeId", cur_itemtype_id)
                        cur_item.SetAttribute("id", cur_item_id)
                    Else
                        cur_item.SetAttribute("action", export_Renamed)
                        cur_item.SetAttribute("id", cur_item_id)
                    End If

                    ' Create relations if not ReturnRelationshipsFirst
                    If Not relas_only Then
                        ' With relas_only the item itself is not appended and no columns are read.
                        ' Only the relationship step below runs, and it places its results
                        ' directly under the result element.
                        cur_result_item.AppendChild(cur_item)

                        ' Process selected columns and set attributes for each column
                        For Each column As XmlElement In select_result_Nodes
                            Dim col_name, data_type As String
                            col_name = column.GetAttribute("name")
                            data_type = column.GetAttribute("data_type")

                            ' For a foreign property, the value still comes from this row's
                            ' column, but formatting follows the property it points to. The
                            ' column's source_id and data_source locate a source property in the
                            ' cache. That property's data_source, together with foreign_property,
                            ' locates the target property. The target receives the same select and
                            ' column-number tags and replaces column. col_name and data_type keep
                            ' the values read before the swap, so the element name stays the
                            ' foreign property's name.
                            If data_type = "foreign" Then
                                ' Here's where the switch occurs: col_name = foreign_property name,
                                ' column = the original property node

                                Dim data_src As String = column.GetAttribute("data_source")
                                Dim src_id As String = column.GetAttribute("source_id")

                                ' Now we need to get the original property node (the one
                                ' that holds the foreign property name (foreign_property attribute)),
                                ' but there is a catch is the property node
                                ' 1) we first need to get the latest version of the data_source node
                                Dim foreign_property_name As String = column.GetAttribute("foreign_property")

                                Dim src_node As XmlElement = CCO.Cache.GetPropertyByIdFromCache(src_id, data_src)
                                Dim dsrc_id As String = src_node.GetAttribute("data_source")

                                ' we have the original (source) property node...
                                Dim ds_prop_node As System.Xml.XmlElement = CCO.Cache.GetPropertyByIdFromCache(dsrc_id, foreign_property_name)
                                If Not IsNothing(ds_prop_node) Then
                                    ds_prop_node.SetAttribute("___aras_insql_select___", column.GetAttribute("___aras_insql_select___"))
                                    ds_prop_node.SetAttribute("___aras_insql_number___", column.GetAttribute("___aras_insql_number___"))

                                    ' and call the following code using it
                                    column = ds_prop_node
                                End If
                            End If

                            ' Federated columns and columns without a name produce no element. For
                            ' the others, the value is read from the column number attached to the
                            ' node.
                            If col_name.Length > 0 AndAlso data_type <> "federated" Then
                                Dim insql_select As String = column.GetAttribute("___aras_insql_select___")
                                Dim index As Integer = CInt(column.GetAttribute("___aras_insql_number___"))
                                Dim data As Object = rs(index)
                                Dim allow_get As Boolean = True

                                ' With relationship-level access control on, each property is
                                ' checked for can_get separately. A refused property is omitted
                                ' while the rest of the item is still returned.
                                If relationshipLevelAccessControl Then
                                    If Not CCO.Permissions.getPermissionForProperty(col_name, cur_itemtype_id, "can_get", itemXml) Then
                                        allow_get = False
                                    End If
                                End If

                                ' Database nulls produce no element for the property, so absent
                                ' and null look the same in the output.
                                If Not IsDBNull(data) Then
                                    If allow_get Then
                                        ' In export mode, properties matched by
                                        ' Constants.notExportableProps are skipped, and source_id
                                        ' is written only when the ItemType is RelationshipType.
                                        If Not is_export OrElse (Not Constants.notExportableProps.IsMatch(col_name) AndAlso (Not col_name = "source_id" OrElse cur_itemtype = "RelationshipType")) Then
                                            Dim col_Elem As XmlElement = outDom.CreateElement(col_name)
                                            Dim dt As String = column.GetAttribute("data_type")
                                            ' A Property's data_source holds an id. For the list,
                                            ' color list, filter list, sequence and foreign data
                                            ' types, the keyed_name of that id is read from the
                                            ' LIST, SEQUENCE or PROPERTY table and added as an
                                            ' attribute. The shared sql builder can be cleared
                                            ' here because the main query has already run and rs
                                            ' holds its rows.
                                            If cur_itemtype = "Property" AndAlso col_name = "data_source" AndAlso data.ToString.Length > 0 Then

                                                Dim prop_data_type As String = rs("data_type").ToString()

                                                ' Obtain the keyed_name from data_source for these items
                                                '   (list, filter list, color list, sequence, property)
                                                If prop_data_type = "list" OrElse prop_data_type = "color list" OrElse prop_data_type = "filter list" OrElse prop_data_type = "sequence" OrElse prop_data_type = "foreign" Then
                                                    ' We cannot call 'GetItemEx' recursively, because we dont have
                                                    ' resolution of itemtype_id from keyed_name for foreign and property types

                                                    ' Create the query
                                                    sql.Remove(0, sql.Length)
                                                    sql.Append(" SELECT keyed_name FROM ")
                                                    If prop_data_type = "list" OrElse prop_data_type = "color list" OrElse prop_data_type = "filter list" Then
                                                        sql.Append(InnDatabase.GetTableName("LIST"))
                                                    ElseIf prop_data_type = "sequence" Then
                                                        sql.Append(InnDatabase.GetTableName("SEQUENCE"))
                                                    ElseIf prop_data_type = "foreign" Then
                                                        sql.Append(InnDatabase.GetTableName("PROPERTY"))
                                                    Else
                                                        sql.Append(prop_data_type)
                                                    End If
                                                    sql.Append(" WHERE id='")
                                                    sql.Append(data.ToString)
                                                    sql.Append("'")

                                                    Dim res As InnovatorDataSet = inndb.ExecuteSelect(sql.ToString)

                                                    If Not res.Eof Then
                                                        col_Elem.SetAttribute("keyed_name", CStr(res(0)))
                                                    End If
                                                    res.Close()

                                                End If
                                            End If

                                            ' Parse values
                                            If dt = "date" Then
                                                ' Values are formatted by the data_type of the
                                                ' column node, after any foreign swap. Dates go
                                                ' through parseFromDate with the property's pattern.
                                                ' float and decimal become a Double with the
                                                ' round-trip format 'R', so 0.1 is written as 0.1
                                                ' and parses back to the same Double. Every other
                                                ' type is written as plain text.
                                                col_Elem.InnerText = ModuleParseToDate.parseFromDate(CDate(data), column.GetAttribute("pattern"))
                                            ElseIf dt = "text" OrElse dt = "HTML" OrElse dt = "string" OrElse dt = "list" OrElse dt = "color list" OrElse dt = "filter list" _
                                             OrElse dt = "formatted text" Then 'formatted text is string (eg. <b>string</b>)
                                                col_Elem.InnerText = CType(data, String)
                                            ElseIf dt = "float" OrElse dt = "decimal" Then 'decimal - double
                                                col_Elem.InnerText = CType(data, Double).ToString("R")
                                            Else
                                                col_Elem.InnerText = CType(data, String)
                                            End If
                                            If col_Elem.InnerText.Length > 0 Then
                                                ' A non-empty current_state gets a name attribute
                                                ' taken from the node GetLCSFromCache returns for
                                                ' that id; an unknown id leaves just the id text.
                                                If col_name = "current_state" Then
                                                    Dim lcs_item_node As System.Xml.XmlElement
                                                    Dim col_ElemLcs As XmlElement = col_Elem
                                                    lcs_item_node = CCO.Cache.GetLCSFromCache(col_ElemLcs.InnerText)
                                                    If Not lcs_item_node Is Nothing Then col_ElemLcs.SetAttribute("name", lcs_item_node.GetAttribute("name"))
                                                End If
                                            End If


                                            ' md5 values are copied as text and never expanded.
                                            ' For item values the element was just created and has
                                            ' no children yet, so the test reduces to a non-empty
                                            ' id.
                                            If dt <> "md5" Then
                                                If dt = "item" Then
                                                    If Not IsNothing(col_Elem.SelectSingleNode("Item")) OrElse _
                                                        col_Elem.InnerText.Length > 0 Then
                                                        ' This piece of code reworks the original data_source column.
                                                        If Not is_export Then
                                                            ' bReturnProperty asks for the referenced item to be
                                                            ' embedded. One trigger is a select tag with a
                                                            ' sub-select such as created_by_id(login_name),
                                                            ' which yields login_name by dropping the last
                                                            ' character of the text after '('. The other is a
                                                            ' request that has an Item with action='get' under
                                                            ' this property.
                                                            Dim bReturnProperty As Boolean = False
                                                            Dim select_property As String = ""
                                                            Dim param() As String = Split(insql_select, "(")
                                                            If param.Length > 1 Then
                                                                select_property = param(1).Substring(0, param(1).Length - 1)
                                                                bReturnProperty = True
                                                            End If
                                                            Dim requestPropertyNode As XmlElement = _
                                                                query_node.SelectSingleNode(col_name & "/Item")
                                                            If Not IsNothing(requestPropertyNode) AndAlso _
                                                                requestPropertyNode.GetAttribute("action") = "get" Then
                                                                'if ItemProperty is recognized using keyed name or criteria attributes, set get for this property
                                                                bReturnProperty = True
                                                            End If

                                                            Dim related_type_from_criteria As String = ""

                                                            ' If this is a data_source column and it should be returned, then ... -or- 
                                                            ' if related_id must be returned, then ...
                                                            If col_name = "related_id" OrElse bReturnProperty Then
                                                                ' If this is related_id column and relation is expanded then ...
                                                                If related_expand AndAlso Not is_export Then
                                                                    ' related_id is embedded whenever related_expand is
                                                                    ' on; other item properties are embedded only when
                                                                    ' bReturnProperty holds. Export mode never embeds
                                                                    ' here. The nested criteria is the request's own
                                                                    ' sub-Item for this property when present, otherwise
                                                                    ' a new Item. In both cases its type comes from the
                                                                    ' row's type column (index + 2) and its id from the
                                                                    ' value.
                                                                    If curLevel <= maxLevel Then
                                                                        Dim criteria_Renamed As System.Xml.XmlElement
                                                                        itemXml.LoadXml("<Empty />")
                                                                        criteria_Renamed = query_node.SelectSingleNode(col_name & "/Item")

                                                                        If criteria_Renamed Is Nothing Then
                                                                            criteria_Renamed = itemXml.CreateElement("Item")
                                                                        End If

                                                                        Dim related_type As String = CStr(rs(index + 2, ""))
                                                                        criteria_Renamed.SetAttribute("type", related_type)
                                                                        criteria_Renamed.SetAttribute("id", CStr(data))
                                                                        Dim related_is_internal_Renamed As Boolean = is_internal
                                                                        ' related_is_internal_Renamed starts as is_internal
                                                                        ' and is set True for a dependent related ItemType
                                                                        ' before being passed to the nested GetItemEx.
                                                                        If related_type.Length > 0 Then
                                                                            Dim itemTypeNode As XmlElement = GetItemTypeFromCache(related_type, "name")
                                                                            If itemTypeNode.GetAttribute("is_dependent") = "1" Then
                                                                                related_is_internal_Renamed = True
                                                                            End If

                                                                        End If

                                                                        ' All non-empty config path values are forwarded to
                                                                        ' the related item as one config_path, each wrapped
                                                                        ' in parentheses and joined by '|'. For example,
                                                                        ' values A/B and C give (A/B)|(C).
                                                                        Dim relaSubscribedProps As String = ""
                                                                        If IndexSelectByPropId.Count > 0 Then
                                                                            For Each configPath As String In IndexSelectByPropId.Keys
                                                                                Dim selectPropsCollection As String = CStr(IndexSelectByPropId(CShort(configPath)))

                                                                                If selectPropsCollection.Length > 0 Then
                                                                                    If relaSubscribedProps.Length > 0 Then relaSubscribedProps &= "|"
                                                                                    relaSubscribedProps &= "(" & selectPropsCollection & ")"
                                                                                End If
                                                                            Next

                                                                            If relaSubscribedProps.Length > 0 Then
                                                                                criteria_Renamed.SetAttribute("config_path", relaSubscribedProps)

                                                                            End If
                                                                        End If

                                                                        ' An explicit select on the request's sub-Item wins;
                                                                        ' otherwise the sub-select from the parentheses,
                                                                        ' possibly empty, is used.
                                                                        Dim select_property_criteria As String = criteria_Renamed.GetAttribute("select")
                                                                        If select_property_criteria.Length = 0 Then
                                                                            criteria_Renamed.SetAttribute("select", select_property)
                                                                        End If

                                                                        ' The nested call receives curLevel + 1 when config
                                                                        ' paths are forwarded, and the current curLevel
                                                                        ' otherwise, with the same maxLevel. It is skipped
                                                                        ' when the row's type column was empty, leaving
                                                                        ' itemXml as <Empty />.
                                                                        If criteria_Renamed.GetAttribute("type").Length > 0 Then
                                                                            If relaSubscribedProps.Length > 0 Then
                                                                                GetItemEx(criteria_Renamed, itemXml, curLevel + 1, maxLevel, is_export, related_is_internal_Renamed, False)
                                                                            Else
                                                                                GetItemEx(criteria_Renamed, itemXml, curLevel, maxLevel, is_export, related_is_internal_Renamed, False)
                                                                            End If

                                                                        End If

                                                                        ' A fault in the nested result becomes this call's
                                                                        ' whole output; the Finally block still closes rs.
                                                                        If HasFault(itemXml, True) Then
                                                                            ' Copy fault message to the output XML
                                                                            outDom = itemXml
                                                                            Exit Sub
                                                                        End If

                                                                        Dim newItemNode As XmlElement
                                                                        ' Only the first Item of the nested result is
                                                                        ' embedded, replacing the id text inside the
                                                                        ' property element.
                                                                        newItemNode = itemXml.SelectSingleNode("/Envelope/Body/Result/Item")
                                                                        If Not newItemNode Is Nothing Then
                                                                            col_Elem.InnerText = ""
                                                                            col_Elem.AppendChild(col_Elem.OwnerDocument.ImportNode(newItemNode, True))
                                                                        End If
                                                                    Else
                                                                        ' Beyond maxLevel the raw id is kept as text.
                                                                        col_Elem.InnerText = CStr(data)
                                                                    End If 'curLevel
                                                                End If
                                                            End If

                                                            If Not IsNothing(col_Elem.SelectSingleNode("Item")) Then
                                                                related_type_from_criteria = CType(col_Elem.SelectSingleNode("Item"), XmlElement).GetAttribute("type")
                                                            End If

                                                            ' Item-valued columns come as three consecutive
                                                            ' columns: the id at index, then keyed_name and
                                                            ' type. When keyed_name is non-empty, both become
                                                            ' attributes. For references to ItemType items, a
                                                            ' name attribute is added from the cache: keyed by
                                                            ' the embedded item's type when one was embedded,
                                                            ' and by the element's text as an id otherwise.
                                                            Dim keyed_name As String = CStr(rs(index + 1, ""))
                                                            Dim type As String = CStr(rs(index + 2, ""))
                                                            ' Add to these attibutes keyed_name value
                                                            If keyed_name.Length > 0 Then
                                                                col_Elem.SetAttribute("keyed_name", keyed_name)
                                                                col_Elem.SetAttribute("type", type)
                                                                Dim RelatedItemtypeNode As XmlElement
                                                                If type = "ItemType" Then
                                                                    If related_type_from_criteria.Length > 0 Then
                                                                        RelatedItemtypeNode = GetItemTypeFromCache(related_type_from_criteria, "name")
                                                                    Else
                                                                        RelatedItemtypeNode = GetItemTypeFromCache(col_Elem.InnerText, "id")
                                                                    End If

                                                                    If Not RelatedItemtypeNode Is Nothing Then
                                                                        col_Elem.SetAttribute("name", RelatedItemtypeNode.GetAttribute("name"))
                                                                    End If
                                                                End If

                                                            End If
                                                        End If

                                                        'expand all related Items
                                                        If expand AndAlso CStr(data) <> item_id Then
                                                            ' With expand on, every item-valued property is
                                                            ' embedded unless its value equals the requested id.
                                                            ' The target ItemType name is found through the
                                                            ' property's data_source. source_id and
                                                            ' permission_id are never expanded this way, and the
                                                            ' recordset is closed on both paths.
                                                            itemXml.LoadXml("<Empty />")
                                                            sql.Remove(0, sql.Length)
                                                            sql.Append(" SELECT name ")
                                                            sql.Append(" FROM ")
                                                            sql.Append(InnDatabase.GetTableName("ITEMTYPE"))

                                                            sql.Append(" WHERE id=")
                                                            sql.Append("(")
                                                            sql.Append(" SELECT data_source ")
                                                            sql.Append(" FROM ")
                                                            sql.Append(InnDatabase.GetTableName("property"))
                                                            sql.Append(" WHERE name = '")
                                                            sql.Append(col_name)
                                                            sql.Append("' AND source_id = '")
                                                            sql.Append(cur_itemtype_id)
                                                            sql.Append("')")

                                                            Dim type_rs As InnovatorDataSet = inndb.ExecuteSelect(sql.ToString)
                                                            If Not type_rs.Eof AndAlso col_name <> "source_id" AndAlso col_name <> "permission_id" Then
                                                                Dim relItemtype As String = type_rs(0).ToString()
                                                                type_rs.Close()
                                                                ' relcurLevel starts at curLevel + 1 but drops to
                                                                ' curLevel for non-export nested calls. ItemType
                                                                ' sets it to curLevel + 1 with export create and
                                                                ' expand off; List sets curLevel + 2 with
                                                                ' config_path Value; Form sets curLevel + 4. The
                                                                ' call then gets curLevel + 1 and relcurLevel + 1,
                                                                ' so a Form reached at curLevel 0 is fetched with 1
                                                                ' and 5.
                                                                Dim relcurLevel As Integer = curLevel + 1
                                                                If Not is_export AndAlso curLevel > -1 Then ' For the root and related items, we need to set rellelvl to actual curLevel.
                                                                    relcurLevel = curLevel
                                                                End If

                                                                itemXml.LoadXml("<Empty />")

                                                                Dim criteria_Renamed As System.Xml.XmlElement
                                                                criteria_Renamed = itemXml.CreateElement("Item")
                                                                criteria_Renamed.SetAttribute("type", relItemtype)
                                                                criteria_Renamed.SetAttribute("id", CStr(data))
                                                                criteria_Renamed.SetAttribute("export", export_Renamed)
                                                                criteria_Renamed.SetAttribute("expand", "1")
                                                                If relItemtype = "ItemType" Then
                                                                    relcurLevel = curLevel + 1
                                                                    criteria_Renamed.SetAttribute("export", "create")
                                                                    criteria_Renamed.SetAttribute("expand", "0")
                                                                End If
                                                                If relItemtype = "List" Then
                                                                    relcurLevel = curLevel + 2
                                                                    criteria_Renamed.SetAttribute("config_path", "Value")
                                                                End If
                                                                If relItemtype = "Form" Then
                                                                    relcurLevel = curLevel + 4
                                                                End If
                                                                ' If itemtype is dependent then is_internal flag should be set to True.

                                                                Dim next_is_internal As Boolean = True
                                                                If relItemtype = "ItemType" Then
                                                                    ' A reference whose value is an ItemType id is
                                                                    ' expanded only if that id is in the ItemType cache;
                                                                    ' references to other types are always passed to the
                                                                    ' nested call.
                                                                    next_is_internal = Not GetItemTypeFromCache(CType(data, String), "id") Is Nothing
                                                                End If
                                                                If next_is_internal Then GetItemEx(criteria_Renamed, itemXml, curLevel + 1, relcurLevel + 1, is_export, True, False)

                                                                If HasFault(itemXml, True) Then
                                                                    'Copy fault message to the output XML
                                                                    outDom = itemXml
                                                                    Exit Sub
                                                                End If

                                                                Dim newItemNode As XmlElement
                                                                newItemNode = itemXml.SelectSingleNode("/Envelope/Body/Result/Item")
                                                                ' When the nested call returns no item, a fallback
                                                                ' runs. related_id retries with the related ItemType
                                                                ' of the RelationshipType named like the current
                                                                ' ItemType, and keeps the raw id as text if there is
                                                                ' no such row. Other properties are retried as a
                                                                ' List with config_path Value, then as a Sequence.
                                                                ' When all attempts return nothing, the id text
                                                                ' stays.
                                                                If Not newItemNode Is Nothing Then
                                                                    col_Elem.InnerText = ""
                                                                    col_Elem.AppendChild(col_Elem.OwnerDocument.ImportNode(newItemNode, True))
                                                                Else
                                                                    If col_name = "related_id" Then
                                                                        ' If related_id is missing related item or has invalid permissions for related item then return it's raw value
                                                                        sql.Remove(0, sql.Length)
                                                                        sql.Append(" SELECT name ")
                                                                        sql.Append(" FROM ")
                                                                        sql.Append(InnDatabase.GetTableName("ITEMTYPE"))
                                                                        sql.Append(" WHERE id = ")
                                                                        sql.Append("(")
                                                                        sql.Append(" SELECT related_id ")
                                                                        sql.Append(" FROM ")
                                                                        sql.Append(InnDatabase.GetTableName("relationshiptype"))
                                                                        sql.Append(" WHERE name = '")
                                                                        sql.Append(cur_itemtype)
                                                                        sql.Append("')")

                                                                        type_rs = inndb.ExecuteSelect(sql.ToString)
                                                                        If Not type_rs.Eof Then
                                                                            itemXml.LoadXml("<Empty />")
                                                                            criteria_Renamed = itemXml.CreateElement("Item")
                                                                            criteria_Renamed.SetAttribute("type", type_rs(0).ToString)
                                                                            type_rs.Close()
                                                                            criteria_Renamed.SetAttribute("id", CStr(data))
                                                                            criteria_Renamed.SetAttribute("export", export_Renamed)

                                                                            GetItemEx(criteria_Renamed, itemXml, curLevel + 1, maxLevel, is_export, is_internal, False)


                                                                            If HasFault(itemXml, True) Then
                                                                                'Copy fault message to the output XML
                                                                                outDom = itemXml
                                                                                Exit Sub
                                                                            End If

                                                                            Dim newItemNode2 As XmlElement
                                                                            newItemNode2 = itemXml.SelectSingleNode("/Envelope/Body/Result/Item")
                                                                            If Not newItemNode2 Is Nothing Then
                                                                                col_Elem.InnerText = ""
                                                                                col_Elem.AppendChild(col_Elem.OwnerDocument.ImportNode(newItemNode2, True))
                                                                            End If
                                                                        Else
                                                                            type_rs.Close()
                                                                            col_Elem.InnerText = CStr(data)
                                                                        End If
                                                                    Else
                                                                        itemXml.LoadXml("<Empty />")
                                                                        criteria_Renamed = itemXml.CreateElement("Item")
                                                                        criteria_Renamed.SetAttribute("type", "List")
                                                                        criteria_Renamed.SetAttribute("id", CStr(data))
                                                                        criteria_Renamed.SetAttribute("export", export_Renamed)
                                                                        criteria_Renamed.SetAttribute("config_path", "Value")

                                                                        GetItemEx(criteria_Renamed, itemXml, curLevel, curLevel + 2, is_export, is_internal, False)

                                                                        If HasFault(itemXml, True) Then
                                                                            'Copy fault message to the output XML
                                                                            outDom = itemXml
                                                                            Exit Sub
                                                                        End If

                                                                        Dim newItemNode3 As XmlElement
                                                                        newItemNode3 = itemXml.SelectSingleNode("/Envelope/Body/Result/Item")
                                                                        If Not newItemNode3 Is Nothing Then
                                                                            col_Elem.InnerText = ""
                                                                            col_Elem.AppendChild(col_Elem.OwnerDocument.ImportNode(newItemNode3, True))
                                                                        Else
                                                                            itemXml.LoadXml("<Empty />")
                                                                            criteria_Renamed = itemXml.CreateElement("Item")
                                                                            criteria_Renamed.SetAttribute("type", "Sequence")
                                                                            criteria_Renamed.SetAttribute("id", CStr(data))
                                                                            criteria_Renamed.SetAttribute("export", export_Renamed)

                                                                            GetItemEx(criteria_Renamed, itemXml, curLevel, curLevel + 1, is_export, is_internal, False)


                                                                            If HasFault(itemXml, True) Then
                                                                                'Copy fault message to the output XML
                                                                                outDom = itemXml
                                                                                Exit Sub
                                                                            End If
                                                                            Dim newItemNode4 As XmlElement
                                                                            newItemNode4 = itemXml.SelectSingleNode("/Envelope/Body/Result/Item")
                                                                            If Not newItemNode4 Is Nothing Then
                                                                                col_Elem.InnerText = ""
                                                                                col_Elem.AppendChild(col_Elem.OwnerDocument.ImportNode(newItemNode4, True))
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            Else
                                                                type_rs.Close()
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            cur_item.AppendChild(col_Elem)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If   ' relas_only

                    ' Extract relationships from the request
                    Dim relationships_specified As XmlNode
                    ' relationships_specified finds the first relationship in the request that is
                    ' neither excluded nor search_only='yes'. Its presence decides between
                    ' fetching the relationships the request names and discovering relationship
                    ' types from the database.
                    relationships_specified = _
                        query_node.SelectSingleNode("Relationships/Item[(not(@action) or (@action and @action != 'exclude')) and (not(@search_only) or (@search_only and @search_only != 'yes'))]")
                    ' If related items are not provided in the Request then loop for RelationshipTypes
                    Dim relsnode As XmlNode
                    relsnode = query_node.SelectSingleNode("Relationships")

                    ' Discovery always runs in export mode. Otherwise it runs only when no
                    ' relationship is specified and curLevel is below maxLevel - 1: curLevel 0
                    ' with maxLevel 2 discovers, curLevel 1 does not.
                    If ((curLevel < maxLevel - 1) AndAlso (IsNothing(relationships_specified))) OrElse is_export Then
                        ' Get relationtypes
                        sql.Remove(0, sql.Length)
                        ' If config_path attribure specefied render relationships and relationshiptypes sorted by config_path attriute
                        sql.Append(" SELECT it.name name FROM ")
                        ' The base query lists the relationship ItemType names whose
                        ' RelationshipType has this ItemType as source. With config paths, the
                        ' names are restricted to the first '/' segment of each path, and a UNION
                        ' adds source-less RelationshipTypes of those names. For the ItemType
                        ' ItemType, all source-less relationship types are added instead. ORDER BY
                        ' 1 sorts by the single name column.
                        sql.Append(InnDatabase.GetTableName("RELATIONSHIPTYPE"))
                        sql.Append(" rt, ")
                        sql.Append(InnDatabase.GetTableName("ITEMTYPE"))
                        sql.Append(" it ")
                        sql.Append(" WHERE rt.source_id='")
                        sql.Append(cur_itemtype_id)
                        sql.Append("' ")
                        sql.Append(" AND rt.relationship_id=it.id ")
                        If IndexSelectByPropId.Count > 0 Then
                            sql.Append(" AND it.name IN (")
                            For Each Ipropname As String In IndexSelectByPropId.Keys
                                Dim relaSelect As String = CStr(IndexSelectByPropId(CShort(Ipropname)))
                                If relaSelect.Length > 0 Then
                                    sql.Append("'")
                                    sql.Append(Replace(Split(relaSelect, "/")(0), "'", "''"))
                                    sql.Append("',")
                                End If
                            Next
                            ' dbnames_or_ids is reused as scratch text. The IN list is built with
                            ' a trailing comma, which Substring removes before the closing
                            ' parenthesis, so ('A','B', becomes ('A','B').
                            dbnames_or_ids = sql.ToString
                            dbnames_or_ids = dbnames_or_ids.Substring(0, dbnames_or_ids.Length - 1) & ") "
                            sql.Remove(0, sql.Length)
                            sql.Append(dbnames_or_ids)
                            'Add not configPathMatched relationshiptypes
                            sql.Append(" UNION SELECT rt.name name ")
                            sql.Append(" FROM ")
                            sql.Append(InnDatabase.GetTableName("RELATIONSHIPTYPE"))
                            sql.Append(" rt ")
                            sql.Append(" WHERE rt.name IN (")
                            For Each Ipropname As String In IndexSelectByPropId.Keys
                                Dim relaSelect As String = CStr(IndexSelectByPropId(CShort(Ipropname)))
                                If relaSelect.Length > 0 Then
                                    sql.Append("'")
                                    sql.Append(Replace(Split(relaSelect, "/")(0), "'", "''"))
                                    sql.Append("',")
                                End If
                            Next
                            dbnames_or_ids = sql.ToString
                            dbnames_or_ids = dbnames_or_ids.Substring(0, dbnames_or_ids.Length - 1) & ") "
                            sql.Remove(0, sql.Length)
                            sql.Append(dbnames_or_ids)
                            sql.Append("  AND rt.source_id IS NULL ")
                        ElseIf cur_itemtype = "ItemType" Then
                            sql.Append(" UNION ALL SELECT it.name name  FROM ")
                            sql.Append(InnDatabase.GetTableName("RELATIONSHIPTYPE"))
                            sql.Append(" rt, ")
                            sql.Append(InnDatabase.GetTableName("ITEMTYPE"))
                            sql.Append(" it ")
                            sql.Append(" WHERE rt.relationship_id=it.id AND rt.source_id IS NULL ")
                        End If
                        sql.Append(" ORDER BY 1")

                        ' relsnode is cleared so that the Relationships element under this item is
                        ' created only when the first relationship result is added.
                        relsnode = Nothing


                        Dim rels_rs As InnovatorDataSet = inndb.ExecuteSelect(sql.ToString)
                        Dim relative_itemtype As String
                        Do While Not rels_rs.Eof
                            relative_itemtype = rels_rs(0).ToString
                            Dim ioResult As Boolean
                            sql.Remove(0, sql.Length)
                            ' A relationship type is followed only if its ItemType has a source_id
                            ' property, which the nested criteria below filters on.
                            sql.Append("SELECT name FROM ")
                            sql.Append(InnDatabase.GetTableName("PROPERTY"))
                            sql.Append(" WHERE source_id=")
                            sql.Append(" (SELECT id FROM ")
                            sql.Append(InnDatabase.GetTableName("ITEMTYPE"))
                            sql.Append(" WHERE name='")
                            sql.Append(relative_itemtype)
                            sql.Append("')")
                            sql.Append(" AND name='source_id'")
                            Dim io_rs As InnovatorDataSet = inndb.ExecuteSelect(sql.ToString)
                            ioResult = Not io_rs.Eof
                            io_rs.Close()
                            ' Do not serialize relationship item if it points on Item
                            If IsNothing(query_node.SelectSingleNode("Relationships/Item[@action = 'exclude' and @type='" & relative_itemtype & "']")) Then
                                ' Types the request excludes were skipped just above. With
                                ' relas_only, results go straight under the result element instead
                                ' of a Relationships child.
                                If ioResult Then
                                    If IsNothing(relsnode) Then
                                        'this relationship is for single item request and relas_only must be specified for result item counting
                                        If relas_only Then
                                            relsnode = cur_result_item
                                        End If
                                    End If
                                    ' At the last level, which is reached here only in export
                                    ' mode, relationships are not fetched.
                                    If curLevel <> maxLevel - 1 Then
                                        ' Need to add all relationships of the current level. GetItemEx automatically
                                        ' continues expanding only those relationships from the query.
                                        Dim subpath As String = ""
                                        Dim select_str As String = ""
                                        Dim select_props As String = ""
                                        ' A config path that starts with this relationship type
                                        ' passes its remainder on as the nested config_path, along
                                        ' with the matching subscribed select. Path R/P/Q for type
                                        ' R gives subpath P/Q, and several matches are joined with
                                        ' '|'. If no path-based select was found, a select stored
                                        ' under the type name itself is used.
                                        If IndexSelectByPropId.Count > 0 Then
                                            For Each iPropName As String In IndexSelectByPropId.Keys
                                                Dim relaSelect As String = CStr(IndexSelectByPropId(CShort(iPropName)))
                                                If relaShipSubscribedPropsByConfigPath.Contains(relaSelect) Then
                                                    select_props = CStr(relaShipSubscribedPropsByConfigPath(relaSelect))
                                                End If
                                                If relaSelect.Length > 0 AndAlso relaSelect.IndexOf("/") > -1 AndAlso Split(relaSelect, "/")(0) = relative_itemtype Then
                                                    If subpath.Length > 0 Then
                                                        subpath = subpath & "|"
                                                        select_str = select_str & "|"
                                                    End If
                                                    subpath = subpath & relaSelect.Substring(relaSelect.IndexOf("/") + 1)
                                                    select_str = select_str & select_props
                                                End If
                                            Next
                                            If select_str.Length = 0 AndAlso relaShipSubscribedPropsByConfigPath.Contains(relative_itemtype) Then
                                                select_str = CStr(relaShipSubscribedPropsByConfigPath(relative_itemtype))
                                            End If
                                        End If

                                        itemXml.LoadXml("<Empty />")
                                        ' The nested criteria asks for rows of the relationship
                                        ' type whose source_id is the current row's id, passing on
                                        ' export, expand and related_expand. The nested call gets
                                        ' curLevel + 1 and the same maxLevel.
                                        Dim relItm As XmlElement = itemXml.CreateElement("Item")

                                        relItm.AppendChild(itemXml.CreateElement("source_id"))
                                        CType(relItm.SelectSingleNode("source_id"), XmlElement).InnerText = cur_item_id
                                        relItm.SetAttribute("type", relative_itemtype)
                                        relItm.SetAttribute("config_path", subpath)
                                        relItm.SetAttribute("select", select_str)
                                        relItm.SetAttribute("export", export_Renamed)
                                        relItm.SetAttribute("expand", CStr(IIf(expand, "1", "0")))
                                        relItm.SetAttribute("related_expand", CStr(IIf(related_expand, "1", "0")))
                                        GetItemEx(relItm, itemXml, curLevel + 1, maxLevel, is_export, is_internal, True)
                                        If HasFault(itemXml, True) Then
                                            'Copy fault message to the output XML
                                            outDom = itemXml
                                            Exit Sub
                                        End If
                                        Dim resRelNodes As System.Xml.XmlNodeList
                                        resRelNodes = itemXml.SelectNodes("/Envelope/Body/Result/Item")
                                        Dim relPropNode As XmlElement
                                        ' Every returned relationship Item is copied under this
                                        ' item's Relationships element, or under the result
                                        ' element with relas_only.
                                        For Each relPropNode In resRelNodes
                                            Dim rname As String = GetItemProperty(relPropNode, "name")
                                            Dim relationship_name As String = CStr(IIf(IsNothing(rname), "", rname))
                                            ' In export content, properties item of ItemTypes using System property belongs to ItemType ItemType
                                            ' Such items should not be exported, so do not serialize them
                                            If Not is_export OrElse _
                                               (is_export AndAlso (Not cur_itemtype = "ItemType" OrElse Not relative_itemtype = "Property")) OrElse _
                                               (is_export AndAlso cur_itemtype = "ItemType" AndAlso relative_itemtype = "Property" AndAlso Not Constants.systemProperties.IsMatch(relationship_name)) Then
                                                If IsNothing(relsnode) Then relsnode = cur_item.AppendChild(outDom.CreateElement("Relationships"))
                                                relsnode.AppendChild(relsnode.OwnerDocument.ImportNode(relPropNode, True))
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            rels_rs.MoveNext()
                        Loop

                        rels_rs.Close()
                    ElseIf Not IsNothing(relationships_specified) Then

                        ' Specified relationships are fetched for each row. The request's own
                        ' source_id child is removed and replaced by the current row id, so each
                        ' row gets its own relationships even though the same request node is
                        ' rewritten row after row.
                        For Each relationship_item As XmlElement In relsnode.SelectNodes("Item[not(@action) or (@action and @action != 'exclude')]")

                            ' Reset the 'itemXml' document
                            itemXml.LoadXml("<Empty />")

                            Dim relSourceIdNode As XmlNode

                            relSourceIdNode = relationship_item.SelectSingleNode("source_id")
                            If Not relSourceIdNode Is Nothing Then
                                relationship_item.RemoveChild(relSourceIdNode)
                            End If

                            relSourceIdNode = relationship_item.AppendChild(relationship_item.OwnerDocument.CreateElement("source_id"))
                            relSourceIdNode.InnerText = cur_item_id

                            If is_export Then
                                relationship_item.SetAttribute("export", export_Renamed)
                            End If

                            ' criteria_doc is reused as the request document and holds only this
                            ' one relationship item.
                            criteria_doc.LoadXml(relationship_item.OuterXml)

                            ' ProcessGetItem writes the relationship rows into itemXml, which was
                            ' reset to <Empty /> at the start of this iteration.
                            ProcessGetItem(criteria_doc, itemXml, True)

                            If HasFault(itemXml, True) Then
                                'Copy fault message to the output XML
                                outDom = itemXml
                                Exit Sub
                            End If

                            Dim resRelNodes As System.Xml.XmlNodeList
                            resRelNodes = itemXml.SelectNodes("/Envelope/Body/Result/Item")
                            For Each resRelNode As XmlElement In resRelNodes
                                Dim relsnode2 As XmlNode

                                ' relas_only places results directly under the result element.
                                ' Otherwise a Relationships child is created on first use and
                                ' shared by all results for this item.
                                If relas_only Then
                                    relsnode2 = cur_result_item
                                Else
                                    relsnode2 = cur_item.SelectSingleNode("Relationships")
                                    If IsNothing(relsnode2) Then
                                        relsnode2 = cur_item.AppendChild(cur_item.OwnerDocument.CreateElement("Relationships"))
                                    End If
                                End If

                                relsnode2.AppendChild(relsnode2.OwnerDocument.ImportNode(resRelNode, True))
                            Next
                        Next
                    End If
                End If
                rs.MoveNext()
            Loop
            Finally
                ' Closing in Finally also covers exceptions thrown while building items.
                rs.Close()
            End Try

            'Add generation and total info to the policy result
            If curLevel = -1 Then

                ' Top-level post-processing happens here. A single unfiltered item is stored in
                ' the item cache when the ItemType is cached for this maxLevel. Every returned
                ' item gets page, pagemax and itemmax attributes unless relas_only.
                Dim resultNode As XmlNode = outDom.SelectSingleNode("/Envelope/Body/Result")

                If Not resultNode Is Nothing Then
                    ' ChildNodes.Count counts every child of the result element, so caching
                    ' happens only when it holds exactly one node.
                    If resultNode.ChildNodes.Count = 1 AndAlso Not relas_only AndAlso _
                    IndexSelectByPropId.Count = 0 AndAlso select_Renamed = "*" Then
                        resultNode = resultNode.SelectSingleNode("Item")
                        ' Cache the returned item if exactly one was returned.
                        If Not resultNode Is Nothing AndAlso _
                        CCO.Cache.itemtype_is_cached_m(cur_itemtype, maxLevel) Then
                            CCO.Cache.storeitem_cached(resultNode)
                        End If
                    End If

                    Dim itemNodes As System.Xml.XmlNodeList

                    'get in info
                    resultNode = outDom.SelectSingleNode("/Envelope/Body/Result")
                    itemNodes = resultNode.SelectNodes("./Item")

                    Dim iLastPage As Integer
                    Dim totalItemCount As Integer

                    ' Without paging, the figures describe one page holding every item: 7 items
                    ' give page 1, pagemax 1 and itemmax 7. With paging they come from the clamped
                    ' page number, numOfPages and totalItems.
                    If Not (usePaging) Then
                        pageNum = 1
                        iLastPage = 1
                        totalItemCount = itemNodes.Count
                    Else
                        iLastPage = numOfPages
                        totalItemCount = totalItems
                    End If

                    If Not relas_only Then
                        ' setting attributes      
                        For Each selNode As XmlElement In itemNodes
                            selNode.SetAttribute("page", pageNum.ToString())
                            selNode.SetAttribute("pagemax", iLastPage.ToString())
                            selNode.SetAttribute("itemmax", totalItemCount.ToString())
                        Next
                    End If
                End If
            End If

            ' onAfterGet sees the whole built result in outDom. A False return or a fault in
            ' itemXml makes itemXml the output.
            If Not relas_only AndAlso Not is_export Then
                ' Execute onAfterGet server event
                If serverEvents Then
                    If Not ExecuteServerEvent(outDom, itemXml, cur_itemtype_id, "onAfterGet", False) Then
                        outDom = itemXml
                        Exit Sub
                    End If
                    If HasFault(itemXml, True) Then
                        outDom = itemXml
                        Exit Sub
                    End If
                End If
            End If

            ' Check if we have failed to obtain the data
            Dim business_logic As System.Xml.XmlNode
            ' If the event left a bare Item as the document root, it is moved inside fresh
            ' borders.
            business_logic = outDom.SelectSingleNode("/Item")
            If Not business_logic Is Nothing Then

                cur_result_item = MakeBorders(outDom)

                cur_result_item.AppendChild(business_logic)

            End If

            ' Sometimes, if we have transaction without action, no items are found.
            ' This methods returns the error message.

            If Not HasFault(outDom, False) Then
                ' The no-items error applies at every level. It also covers rows that were all
                ' refused by the access check, for example three rows found but none permitted.
                ' resultList is kept for the styling pass below.
                resultList = outDom.SelectNodes("Envelope/Body/Result/Item")
                If resultList.Count = 0 Then
                    Dim faildetail As String
                    result = ""
                    If cur_itemtype = "UserMessage" Then
                        result = "Failed to get the items of type User Message"
                    Else
                        result = CCO.ErrorLookup.Lookup("GetItem_NoItemsFound", cur_itemtype)
                    End If
                    faildetail = "GetItemEx: No items of type '" & cur_itemtype & "' found (3)." & "using the criteria: " & vbNewLine & query_node.OuterXml & vbNewLine
                    SetErrorMessage(outDom, 0, result, faildetail)
                End If
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Make KeyedName for related item of type list and filter list for cases:
            ' 1. item was returned by GetItem
            ' 2. item was returned by GetRelationships
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            props = GetPropertiesFromCache(cur_itemtype_id)
            ' List and filter list properties are checked against their List, except system ones
            ' and fed_css itself. A value absent from the List's Value entries gets gray italic
            ' Arial 12 styling in fed_css. A value present there has those styles removed. Empty
            ' values are left alone.
            For Each prop As XmlElement In props
                Dim cur_prop_name As String = prop.GetAttribute("name")
                If Not Constants.systemProperties.IsMatch(cur_prop_name) AndAlso Not cur_prop_name = "fed_css" Then
                    Dim expected_data_type As String = prop.GetAttribute("data_type")
                    If expected_data_type = "list" OrElse expected_data_type = "filter list" Then
                        Dim list_id As String = prop.GetAttribute("data_source")
                        Dim list_node As XmlElement = CCO.Cache.GetListFromCache(list_id, "id")

                        If Not list_node Is Nothing Then
                            Dim cur_value As String
                            For Each item As XmlElement In resultList
                                cur_value = GetItemProperty(item, cur_prop_name)
                                If IsNothing(cur_value) Then
                                    cur_value = ""
                                End If
                                If cur_value.Length > 0 Then
                                    Dim cur_style As String = GetItemProperty(item, "fed_css")

                                    ' Update the style attribute to change the background
                                    ' color to gray if the value of the condition attribute
                                    ' was not found as a Key in the List object
                                    Dim cur_value_mod As String = ToXPathLiteral(cur_value)

                                    ' The value is turned into an XPath literal by ToXPathLiteral,
                                    ' so quotes in it cannot break the predicate; O'Brien becomes
                                    ' "O'Brien".
                                    If list_node.SelectSingleNode("Value[@value=" & cur_value_mod & "]") Is Nothing Then
                                        'set color only if value not in list
                                        CCO.Utilities.SetPropertyStyle(cur_style, cur_prop_name, "color", "#b0b0b0")
                                        CCO.Utilities.SetPropertyStyle(cur_style, cur_prop_name, "font-family", "Arial")
                                        CCO.Utilities.SetPropertyStyle(cur_style, cur_prop_name, "font-size", "12")
                                        CCO.Utilities.SetPropertyStyle(cur_style, cur_prop_name, "font-style", "italic")
                                    Else
                                        CCO.Utilities.RemovePropertyStyle(cur_style, cur_prop_name, "color")
                                        CCO.Utilities.RemovePropertyStyle(cur_style, cur_prop_name, "font-family")
                                        CCO.Utilities.RemovePropertyStyle(cur_style, cur_prop_name, "font-size")
                                        CCO.Utilities.RemovePropertyStyle(cur_style, cur_prop_name, "font-style")
                                    End If

                                    ' fed_css is written back only when cur_style still holds
                                    ' non-blank text after the style calls.
                                    If Not IsNothing(cur_style) AndAlso cur_style.Trim().Length > 0 Then
                                        SetItemProperty(item, "fed_css", cur_style)
                                    End If
                                End If
                            Next
                        End If

                    End If
                End If
            Next
            ' The scratch documents are released once the result is final.
            itemXml = Nothing
            criteria_doc = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Builds an XPath string literal for any text. Text with no double quote gets double quotes,
    ''' and text with no single quote gets single quotes. Otherwise the result is a concat() of
    ''' double-quoted pieces, with each double quote inserted as '"'. For a"b'c the result is
    ''' concat("a",'"',"b'c").
    ''' </summary>
    Private Shared Function ToXPathLiteral(ByVal value As String) As String
        If value.IndexOf("""") = -1 Then Return """" & value & """"
        If value.IndexOf("'") = -1 Then Return "'" & value & "'"
        Return "concat(""" & Replace(value, """", """,'""',""") & """)"
    End Function

End Class
