' Builds one flat SQL query for an item request by walking the request XML and its nested property
' items recursively. Each level adds its table to a shared FROM clause, its columns to a shared
' select list and its filters to a shared WHERE clause, and records the aliases it chose in an
' info document. A repeat query follows one relationship property level by level, collects the ids
' it finds into an "idlist", runs the ordinary item query and then nests the flat results under
' the relationship properties. A separate routine returns an ItemType definition for the client
' and reduces Action and Report items the user cannot get to their bare ids.
#Region " Imports "

Imports System.Web
Imports System.Xml
Imports System.Text
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Imports Aras.IOM
Imports Aras.Server.Core.CallContext
Imports Aras.Server.Core.InternalServerMethods
#End Region


Partial Public Class GetItem
	Inherits Aras.Server.Core.CCProxy

    ''' <summary>
    ''' Returns the table alias given to itemNode, or Nothing after SendErrorAndStop when the
    ''' ItemType is unknown. The ByRef builders, the fkTables map and the fkCount and fieldsCount
    ''' counters are shared with every recursive call. Nested items therefore add their joins,
    ''' columns, conditions and ORDER BY terms to the same statement, and each alias number is used
    ''' only once.
    ''' </summary>
    Private Function processQueryItem(ByRef resultSql As String, ByRef fromTables As System.Text.StringBuilder, ByRef whereClause As System.Text.StringBuilder, ByRef orderByClause As String, ByRef itemNode As XmlElement, ByRef fkTables As Hashtable, ByRef fkCount As Integer, ByRef fieldsCount As Integer, ByVal checkPerms As Boolean, ByVal keyedNameMode As Boolean, ByVal infoDom As XmlDocument) As String

        Dim currSQL As String
        Dim permsSQL As String
        Dim selectList As String
        Dim propNode As XmlElement
        Dim property_Currentselect As String
        Dim isMatch As Boolean
        Dim i As Integer
        Dim tableName As String
        Dim tableAlias As String
        Dim itemId As String
        Dim itemIdList As String

        Dim itemtypeId As String
        Dim itemtypeName As String
        Dim itemtypeNode As XmlElement
        Dim itemPropName As String
        Dim propQueryNode As XmlElement
        Dim dataType As String
        Dim is_keyed As Boolean
        Dim dependedOn As Boolean
        Dim propAlias As String
        Dim subselect As String
        Dim parentPropNameAttr As String
        Dim parentPropNameNode As XmlElement
        Dim itPropNameNode As XmlElement
        Dim itPropQNameNode As XmlElement
        Dim subSelectArray() As String
        Dim subitemDataSource As String
        Dim subitemTableName As String
        Dim subitemAML As String
        Dim subitemDom As XmlDocument

        Dim properties As IList
        Dim selectProperties() As String
        Dim InfoDom_ITs As XmlNode
        Dim syn_tn As XmlElement
        Dim addedPropNode As XmlElement
        Dim PropPath As XmlElement
        Dim parentNode As XmlNode
        Dim runtimeIdNode As XmlElement
        Dim runtimeKNNode As XmlElement
        Dim itemOrderBy As String

        Dim propDom As XmlDocument

        'these are for the "is_related" code
        Dim elem_itt As XmlElement
        Dim parent_syn_name As String
        Dim entering As Boolean = False ' entering <Relationships>

        'these are for the new cross-table join code
        Dim parentPropName As String
        Dim parentsynName As String
        Dim hasParentJoin As Boolean = False ' has parent join

        Dim item_fk_table As String
        Dim itemtypeNodeNST As XmlElement

        ' An explicit select list is extended with id and keyed_name so each row can be identified
        ' and labelled. For example, select="name,state" becomes "name,state,id,keyed_name". In
        ' keyedNameMode the list is kept exactly as the caller built it.
        selectList = itemNode.GetAttribute("select")
        If Not keyedNameMode Then
            If selectList.Length = 0 Then
                selectList = "*"
            End If
            If Not selectList = "*" Then selectList &= ",id,keyed_name"
        End If

        itemtypeName = itemNode.GetAttribute("type")
        itemtypeNode = GetItemTypeFromCache(itemtypeName, "name")
        ' The id and idlist attributes are turned into property elements so that GetCondition
        ' below turns them into WHERE terms. idlist is applied after id and is marked with
        ' condition "in".
        itemId = itemNode.GetAttribute("id")
        If itemId.Length > 0 Then
            SetItemProperty(itemNode, "id", itemId)
        End If
        itemIdList = itemNode.GetAttribute("idlist")
        If itemIdList.Length > 0 Then
            SetItemProperty(itemNode, "id", itemIdList)
            DirectCast(itemNode.SelectSingleNode("id"), XmlElement).SetAttribute("condition", "in")
        End If
        ' The table name comes from the ItemType's instance_data. An unknown type stops the
        ' request and this level contributes nothing.
        If Not itemtypeNode Is Nothing Then
            tableName = InnDatabase.GetTableName(itemtypeNode.GetAttribute("instance_data"))
            itemtypeId = itemtypeNode.GetAttribute("id")
        Else
            SendErrorAndStop("Alert", 1, "GetItemConfig: ItemType with '" & itemtypeName & "' not found")
            Return Nothing
        End If

        itPropQNameNode = DirectCast(infoDom.SelectSingleNode("/Info/Props"), XmlElement)
        InfoDom_ITs = infoDom.SelectSingleNode("/Info/ITs")

        ' Aliases are T followed by the shared counter, so the root query gets T0 and nested items
        ' get T1, T2 and so on. The alias is stamped on itemNode so that a child under its
        ' Relationships can join back to it.
        tableAlias = "T" & fkCount.ToString
        fkCount += 1
        fkTables.Add(tableAlias, tableName)
        itemNode.SetAttribute("___aras_syn_name___", tableAlias)

        'build the ITs section...
        syn_tn = DirectCast(InfoDom_ITs.AppendChild(infoDom.CreateElement(tableAlias)), XmlElement)
        syn_tn.SetAttribute("name", itemtypeName)
        syn_tn.SetAttribute("typeId", itemtypeId)
        syn_tn.SetAttribute("syn", tableAlias)
		syn_tn.SetAttribute("rf", "")
        If keyedNameMode Then
            syn_tn.SetAttribute("kno", "1")
        Else
            syn_tn.SetAttribute("kno", "0")
        End If

        ' propDom collects the subset of the ItemType's properties that this level will read. Each
        ' entry is tagged with the text it was selected by.
        propDom = CreateXMLDocument()
        properties = GetPropertiesFromCache(itemtypeId)

        propDom.PreserveWhitespace = True
        propDom.LoadXml("<props/>")

        ' A select entry matches a property by the text before any "(". For example,
        ' "owned_by_id(keyed_name,name)" matches owned_by_id and stores "keyed_name,name" as its
        ' sub-select.
        If Not selectList = "*" Then
            selectProperties = CCO.GetItem.MakeFieldListArray(selectList)

            'Build the props section...
            'Loop thru the selected properties and determine which one match
            'with an Item property...
            For Each propNode In properties
                property_Currentselect = propNode.GetAttribute("name")
                isMatch = False
                For i = 0 To selectProperties.Length - 1
                    If Split(selectProperties(i), "(")(0) = property_Currentselect Then
                        isMatch = True
                        Exit For
                    End If
                Next
                If isMatch Then
                    addedPropNode = DirectCast(propDom.FirstChild.AppendChild(propDom.ImportNode(propNode, True)), XmlElement)
                    addedPropNode.SetAttribute("___aras_insql_select___", selectProperties(i))

                    subSelectArray = Split(selectProperties(i), "(")

                    If subSelectArray.Length = 2 Then
                        addedPropNode.SetAttribute("___aras_sub_select___", Replace(subSelectArray(1), ")", ""))
                    End If
                Else
                    'If the requested prop was already added (because it was a repeat prop) then we 
                    'no longer need it here...
                    If Not IsNothing(itemNode.SelectSingleNode(property_Currentselect)) Then
                        addedPropNode = DirectCast(propDom.FirstChild.AppendChild(propDom.ImportNode(propNode, True)), XmlElement)
                        addedPropNode.SetAttribute("___aras_insql_select___", property_Currentselect)
                    End If
                End If
            Next
        Else
            'If * is selected then add all the props...
            For Each propNode In properties
                itemPropName = propNode.GetAttribute("name")
                addedPropNode = DirectCast(propDom.FirstChild.AppendChild(propDom.ImportNode(propNode, True)), XmlElement)
                addedPropNode.SetAttribute("___aras_insql_select___", itemPropName)
            Next
        End If

        'now, fill-in the FROM and get the ROW structure started...
        entering = False

        ' An item sitting under a parent's Relationships element is joined to that parent through
        ' source_id. The LEFT OUTER join keeps parent rows that have no relationship rows.
        If itemNode.ParentNode.NodeType <> XmlNodeType.Document Then
            parentNode = itemNode.ParentNode
            'This statement is for handling "is_related" in Relationships.
            '***If the thing we're getting is or has related items, then do a
            'left outer join with the table...
            If parentNode.LocalName = "Relationships" Then
                elem_itt = DirectCast(parentNode.ParentNode, XmlElement)
                parent_syn_name = elem_itt.GetAttribute("___aras_syn_name___")
                fromTables.Append("LEFT OUTER JOIN ")
                fromTables.Append(tableName)
                fromTables.Append(" ")
                fromTables.Append(tableAlias)
                fromTables.Append(" ON ")
                fromTables.Append(parent_syn_name)
                fromTables.Append(".id = ")
                fromTables.Append(tableAlias)
                fromTables.Append(".source_id ")

                syn_tn.SetAttribute("rf", parent_syn_name)
                entering = True
            End If
        End If
        'New code for cross-table joins here...
        hasParentJoin = False
        If (itemNode.ParentNode.NodeType = XmlNodeType.Document) OrElse itemNode.ParentNode.NodeType <> XmlNodeType.Document AndAlso Not itemNode.ParentNode.LocalName = "Relationships" Then
            parentPropName = itemNode.GetAttribute("___aras_parent_prop_name___")
            If parentPropName.Length > 0 Then
                parentsynName = itemNode.GetAttribute("___aras_parent_syn_name___")
                'generate cross-table join...
                fromTables.Append("LEFT OUTER JOIN ")
                fromTables.Append(tableName)
                fromTables.Append(" ")
                fromTables.Append(tableAlias)
                fromTables.Append(" ON ")
                fromTables.Append(parentsynName)
                fromTables.Append(".")
                fromTables.Append(parentPropName)
                fromTables.Append(" = ")
                fromTables.Append(tableAlias)
                fromTables.Append(".id ")
                hasParentJoin = True
            End If
        End If
        ' Only a level that joined to nothing starts the FROM text. Joins appended later attach to
        ' it with no separating comma.
        If Not hasParentJoin AndAlso Not entering Then
            fromTables.Append(tableName)
            fromTables.Append(" ")
            fromTables.Append(tableAlias)
            fromTables.Append(" ")
        End If

        itemOrderBy = ""

        ' Keyed properties give the ORDER BY terms in property order. Federated and foreign
        ' properties are skipped here and in the select loop, so they never become columns.
        For Each propNode In propDom.SelectNodes("/props/Item")
            dataType = propNode.GetAttribute("data_type").Trim
            If dataType = "federated" Or dataType = "foreign" Then Continue For

            is_keyed = propNode.GetAttribute("is_keyed") = "1"
            If is_keyed Then
                If itemOrderBy.Length > 0 Then itemOrderBy &= ","
                itemOrderBy &= tableAlias & "." & propNode.GetAttribute("name")
            End If
        Next
        ' When no property is keyed, or only generation is keyed, sort_order replaces the list if
        ' the ItemType has it and it was selected. Otherwise "T0.generation" stays. Either way,
        ' ",T0.id" is then appended as the final tiebreaker.
        If itemOrderBy.Length = 0 OrElse itemOrderBy = tableAlias & ".generation" Then
            If Not IsNothing(GetPropertyFromCache(itemtypeId, "sort_order")) AndAlso Not IsNothing(propDom.SelectSingleNode("/props/Item[@name='sort_order']")) Then
                itemOrderBy = tableAlias & ".sort_order"
            End If
        End If
        If itemOrderBy.Length > 0 Then itemOrderBy &= ","

        itemOrderBy &= tableAlias & ".id" 'Hack to maintain full consistency since ORDER BY config_id is not enough to have consistent order in some cases
        ' A comma is added only when orderByClause is longer than 10 characters. Any prefix of 10
        ' characters or less counts as empty. resultSql uses the same rule with a threshold of 7
        ' characters.
        If orderByClause.Length > 10 Then orderByClause &= ","
        orderByClause &= itemOrderBy

        'This handles parent props and the parent clause...
        For Each propNode In propDom.SelectNodes("/props/Item")
            dataType = propNode.GetAttribute("data_type").Trim
            If dataType = "federated" Or dataType = "foreign" Then Continue For
            itemPropName = propNode.GetAttribute("name")
            propAlias = "F" & fieldsCount.ToString
            If resultSql.Length > 7 Then resultSql &= ", "
            resultSql &= tableAlias & "." & itemPropName & " as " & propAlias

            'Build the ITp Node...
            PropPath = DirectCast(itPropQNameNode.AppendChild(infoDom.CreateElement(propAlias)), XmlElement)
            PropPath.SetAttribute("name", itemPropName)
            PropPath.SetAttribute("type", tableAlias)
            PropPath.SetAttribute("syn", propAlias)
            fieldsCount = fieldsCount + 1
            If dataType = "date" Then
                PropPath.SetAttribute("pattern", propNode.GetAttribute("pattern"))
            End If
            'Tap into the itemNode and add some stuff so we can contextually know
            'when and how to call subitems when needed...
            itPropNameNode = DirectCast(itemNode.SelectSingleNode(itemPropName), XmlElement)
            If Not IsNothing(itPropNameNode) Then
                itPropNameNode.SetAttribute("___aras_syn___", propAlias)
            End If

            parentPropNameAttr = itemNode.GetAttribute("___aras_parent_prop_num___")
            If itemPropName = "keyed_name" AndAlso parentPropNameAttr.Length > 0 Then
                'If it's keyed_name that's being selected then the Parent Prop
                'number has to be updated...
                parentPropNameNode = DirectCast(itPropQNameNode.SelectSingleNode(parentPropNameAttr), XmlElement)
                parentPropNameNode.SetAttribute("knp", propAlias)
            End If
            'Handle Keyed name for get_item...
            If itemPropName = "keyed_name" AndAlso Not keyedNameMode Then
                ' If it's the home itemtype and keyed_name is selected the add
                ' the parent prop name to the keyed_name node so inner_render.xsl
                ' can process things correctly...
                runtimeIdNode = DirectCast(itPropQNameNode.SelectSingleNode("./*[@type='" & tableAlias & "' and @name='id']"), XmlElement)
                If Not IsNothing(runtimeIdNode) Then
                    runtimeIdNode.SetAttribute("knp", propAlias)
                End If
            End If
            'Handle Keyed name for get_item...
            If itemPropName = "id" AndAlso Not keyedNameMode Then
                ' If it's the home itemtype and id is selected the add
                ' the parent prop name to the keyed_name node so inner_render.xsl
                ' can process things correctly...
                runtimeKNNode = DirectCast(itPropQNameNode.SelectSingleNode("./*[@type='" & tableAlias & "' and @name='keyed_name']"), XmlElement)
                If Not IsNothing(runtimeKNNode) Then
                    PropPath.SetAttribute("knp", runtimeKNNode.LocalName)
                End If
            End If

            'Test for items now are not based on value from dom "Item/Relationships/Item[@action='get']", they are based on IT definition
            'of property
            subselect = propNode.GetAttribute("___aras_sub_select___")
            ' Every property except a plain id without a sub-select is checked for an automatic
            ' join.
            If (subselect.Length <> 0) OrElse itemPropName <> "id" Then
                'Handle subitems here...
                If dataType = "item" AndAlso IsNothing(itemNode.SelectSingleNode(itemPropName & "/Item[@action='get']")) Then
                    dependedOn = False  'means the keyed_name is not explicitly and thus to be added
                    Dim childKeyedNameMode As Boolean = False
                    If subselect.Length > 0 Then
                        Dim subs As String() = subselect.Split(CChar(","))
                        For j As Integer = 0 To subs.Length - 1
                            If subs(j) = "keyed_name" Then
                                dependedOn = True
                                Exit For
                            End If
                        Next
                    Else
                        childKeyedNameMode = True
                    End If
                    If Not dependedOn Then
                        If subselect.Length > 0 Then subselect &= ","
                        subselect &= "keyed_name"
                    End If
                    If subselect.Length > 0 Then
                        subitemDataSource = propNode.GetAttribute("data_source")
                        'Create subitem dom here 
                        subitemDom = CreateXMLDocument()
                        ' data_source is looked up as an ItemType id. If no ItemType is found, the
                        ' property gets no join.
                        itemtypeNodeNST = GetItemTypeFromCache(subitemDataSource, "id")
                        'Here the subitem at a 1 level down is for the notion of
                        'a subitem being at 1 level for controlling fetch depth...
                        If Not IsNothing(itemtypeNodeNST) Then
                            subitemAML = "<Item type='" & itemtypeNodeNST.GetAttribute("name") & "' select='" & subselect & "' ___aras_parent_prop_name___='" & itemPropName & "' ___aras_parent_prop_num___='" & propAlias & "' ___aras_parent_syn_name___='" & tableAlias & "' />"
                            subitemTableName = InnDatabase.GetTableName(itemtypeNodeNST.GetAttribute("instance_data"))
                            subitemDom.LoadXml(subitemAML)
                            propQueryNode = DirectCast(subitemDom.SelectSingleNode("//Item"), XmlElement)

                            propNode.RemoveAttribute("___aras_sub_select___")
                            ' The recursive call appends its parts into the same builders. The
                            ' returned child alias is stored as "nts" on the parent property's
                            ' info entry.
                            item_fk_table = processQueryItem(resultSql, fromTables, whereClause, orderByClause, propQueryNode, fkTables, fkCount, fieldsCount, checkPerms, childKeyedNameMode, infoDom)
                            PropPath.SetAttribute("nts", item_fk_table)
                        End If
                    End If
                End If
            End If
        Next

        ' Conditions from the criteria child elements of this item, including the id or idlist
        ' terms set earlier, are ANDed to the shared WHERE clause.
        currSQL = CCO.GetItem.GetCondition(itemNode, properties, "and", tableAlias)
        If currSQL.Length > 0 Then
            If whereClause.ToString.Length > 0 Then whereClause.Append(" and ")
            whereClause.Append(currSQL)
        End If

        'Checking permissions...
        'First check if permissions have to be checked for given query type. Then
        'check if a user has Root identity. If he has that's it, else go
        'get the identities the user belongs to and build the SQL statement
        If checkPerms Then
            If Not CCO.Permissions.UserHasRootIdentity() Then
                Dim userId As String = GetUserID()
                permsSQL = GetIdentityListForUser(userId)
                If whereClause.ToString.Length > 0 Then whereClause.Append(" AND ")
                whereClause.Append(" EXISTS (")
                whereClause.Append(" SELECT id ")
                whereClause.Append(" FROM ")
                whereClause.Append(CCO.DB.tblAccess)
                whereClause.Append(" a ")

                whereClause.Append(" WHERE a.source_id=")
                whereClause.Append(tableAlias)
                whereClause.Append(".permission_id ")
                whereClause.Append(" AND a.can_get='1' ")
                whereClause.Append(" AND (a.zone = ")
                whereClause.Append(CCO.DB.sqlSubstring())
                whereClause.Append("('")
                whereClause.Append(CCO.Variables.GetUserIPAddr())
                whereClause.Append("',1,")
                whereClause.Append(CCO.DB.sqlLength())
                whereClause.Append("(a.zone)) ")
                whereClause.Append(" OR a.zone IS NULL)")

                ' The identity test passes on a direct identity match. It also passes on the
                ' Creator, Owner or Manager identity when the row's created_by_id equals the user,
                ' or its owned_by_id or managed_by_id is in the user's identities.
                whereClause.Append(" AND (a.related_id IN (")
                whereClause.Append(permsSQL)
                whereClause.Append(") ")
                whereClause.Append(" OR (")
                whereClause.Append(tableAlias)
                whereClause.Append(".created_by_id='")
                whereClause.Append(userId)
                whereClause.Append("' ")
                whereClause.Append(" AND a.related_id=(")
                whereClause.Append(" SELECT id ")
                whereClause.Append(" FROM ")
                whereClause.Append(CCO.DB.tblIdentity)
                whereClause.Append(" WHERE name='Creator')) ")

                whereClause.Append(" OR (")
                whereClause.Append(tableAlias)
                whereClause.Append(".owned_by_id IN (")
                whereClause.Append(permsSQL)
                whereClause.Append(") ")
                whereClause.Append(" AND a.related_id=(")
                whereClause.Append(" SELECT id ")
                whereClause.Append(" FROM ")
                whereClause.Append(CCO.DB.tblIdentity)
                whereClause.Append(" WHERE name='Owner')) ")

                whereClause.Append(" OR (")
                whereClause.Append(tableAlias)
                whereClause.Append(".managed_by_id IN (")
                whereClause.Append(permsSQL)
                whereClause.Append(") ")
                whereClause.Append(" AND a.related_id=(")
                whereClause.Append(" SELECT id ")
                whereClause.Append(" FROM ")
                whereClause.Append(CCO.DB.tblIdentity)
                whereClause.Append(" WHERE name='Manager')))")
                whereClause.Append(" )")

            End If
        End If
        Return tableAlias
    End Function

    'Executes "repeat" query for the given item and its children recursively
    Public Sub GetItemRepeatConfig(ByVal itemDom As XmlDocument, ByVal responseDom As XmlDocument)
        Dim userDB As InnovatorDatabase
        Dim itemTypeId As String
        Dim itemId As String
        Dim itemType As String
        Dim itemTypeElement As XmlElement
        Dim relTypeElement As XmlElement
        Dim all_items As Hashtable
        Dim id As String
        Dim ids As String()
        Dim currLevel As Integer
        Dim step_ As Integer
        Dim curr_id As String
        Dim selectSQL As String
        Dim resultSet As InnovatorDataSet
        Dim ar As String()
        Dim currCount As Integer
        Dim lastIndex As Integer
        Dim concat As String
        Dim tempArray As String()
        Dim my_xml_string As String
        Dim item As XmlElement
        Dim repeatPropName As String
        Dim is_repeat_xml As XmlElement
        Dim repeatTimes As Integer
        Dim fromTableName As String
        Dim resElem As XmlElement
        Dim itemResponse As XmlElement
        Dim nodeToAdd As XmlNode
        Dim tmpDom As XmlDocument
        Dim returnValue As String

        ' Only the first Item anywhere in the request is used. Without a relationship Item
        ' carrying repeatProp, the method returns and leaves responseDom untouched.
        item = DirectCast(itemDom.SelectSingleNode("//Item"), XmlElement)
        If IsNothing(item) Then
            returnValue = CCO.ErrorLookup.Lookup("GetItem_itemNotInDom")
            MyClass.SetErrorMessage(responseDom, 1, returnValue, "SelectSingleNode of Item returned Nothing")
            Exit Sub
        End If
        is_repeat_xml = DirectCast(item.SelectSingleNode(".//Relationships/Item[@repeatProp]"), XmlElement)
        If IsNothing(is_repeat_xml) Then
            Exit Sub
        End If
        repeatPropName = is_repeat_xml.GetAttribute("repeatProp")
        ' Convert.ToInt32 throws on a missing or non-numeric repeatTimes.
        repeatTimes = Convert.ToInt32(is_repeat_xml.GetAttribute("repeatTimes"))
        itemId = item.GetAttribute("id")
        itemType = item.GetAttribute("type")
        itemTypeElement = GetItemTypeFromCache(itemType, "name")
        itemTypeId = itemTypeElement.GetAttribute("id")
        userDB = InnDatabase

        'this does not check includes for now....

        all_items = New Hashtable
        ids = New String() {itemId}
        relTypeElement = GetItemTypeFromCache(DirectCast(is_repeat_xml.ParentNode.ParentNode, XmlElement).GetAttribute("type"), "name")
        fromTableName = InnDatabase.GetTableName(relTypeElement.GetAttribute("instance_data"))
        Dim relTypeNode As XmlElement = GetItemTypeFromCache(is_repeat_xml.GetAttribute("type"), "name")
        Dim relTableName As String = InnDatabase.GetTableName(relTypeNode.GetAttribute("instance_data"))
        ' The repeat property must be a property of the relationship ItemType. Its values are read
        ' as the child ids for the next level.
        If repeatPropName.Length = 0 OrElse IsNothing(GetPropertyFromCache(relTypeNode.GetAttribute("id"), repeatPropName)) Then
            MyClass.SetErrorMessage(responseDom, 1, "Property '" & repeatPropName & "' not found", "repeatProp is not a property of the related ItemType")
            Exit Sub
        End If

        ' Passes run while currLevel is not zero. repeatTimes=3 gives two passes and repeatTimes=1
        ' gives none. A value of 0 or below runs until some level finds no rows.
        currLevel = repeatTimes - 1
        While Not (ids.Length() = 0) And (Not currLevel = 0)
            If ids.Length() = 1 And IsNothing(ids(0)) Then
                Exit While 'No more repeats...
            End If
            ReDim ar(0)
            currCount = 0
            For step_ = 0 To ids.Length() - 1
                curr_id = ids(step_)
                selectSQL = "SELECT " & repeatPropName & " FROM " & relTableName & " WHERE source_id='" & Replace(curr_id, "'", "''") & "'"
                resultSet = userDB.ExecuteSelect(selectSQL)
                ' The arrays are sized with one spare trailing slot. For example, two rows for the
                ' first parent give ar(2), holding three slots with two filled. Three rows for the
                ' next parent give ar(5), with five slots filled. This relies on RowsNumber
                ' matching the rows read.
                lastIndex = UBound(ar)
                If resultSet.Eof Then GoTo TheEndL
                If Not lastIndex = 0 Then
                    ReDim tempArray(lastIndex)
                    ar.CopyTo(tempArray, 0)
                    ReDim ar(lastIndex + resultSet.RowsNumber)
                    tempArray.CopyTo(ar, 0)
                Else
                    ReDim ar(resultSet.RowsNumber)
                    currCount = 0
                End If
                ' all_items maps each parent id to a comma-joined list of its child values, and ar
                ' collects those values as the next level's ids.
                Do While Not resultSet.Eof
                    concat = resultSet(0).ToString()
                    If all_items.ContainsKey(curr_id) Then
                        all_items(curr_id) = CStr(all_items(curr_id)) & "," & concat
                    Else
                        all_items.Add(curr_id, concat)
                    End If
                    ar(currCount) = concat
                    currCount += 1
                    resultSet.MoveNext()
                Loop
TheEndL:
            Next
            ReDim ids(ar.Length - 1)
            ar.CopyTo(ids, 0)
            currLevel -= 1
        End While
        'Compose "idlist" attribute
        my_xml_string = "'" & itemId & "'"
        'Working on the "idlist" attribute for the original top level get_item...
        For Each id In all_items.Keys
            my_xml_string = my_xml_string & ",'" & all_items(id).ToString().Replace(",", "','") & "'"
        Next
        item.SetAttribute("idlist", my_xml_string)
        item.RemoveAttribute("id") 'not needed anymore...

        'Code for getitem here....
        GetItemConfig(itemDom, responseDom)
        If HasFault(responseDom, True) Then
            MyClass.SetErrorMessage(responseDom, 1, GetFaultString(responseDom), GetFaultString(responseDom))
            Exit Sub
        End If
        resElem = DirectCast(responseDom.SelectSingleNode("/Envelope/Body/Result"), XmlElement)
        ' Nesting starts at the top item. Without it in the result, the flat list is returned as
        ' is.
        itemResponse = DirectCast(resElem.SelectSingleNode("Item[@id='" & itemId & "']"), XmlElement)
        If Not IsNothing(itemResponse) Then
            GetItemConfig2_composeAML(resElem, itemResponse, all_items, repeatPropName, 1, itemId)
        End If

        'Do onAfterMethod event
        tmpDom = CreateXMLDocument()
        ' After the onAfterMethod event, a false result replaces the response with tmpDom.
        ' Otherwise, a response that is no longer an Envelope is wrapped back into one.
        If Not ExecuteServerEvent(responseDom, tmpDom, itemTypeId, "onAfterMethod", False) Then
            responseDom.LoadXml(tmpDom.OuterXml)
        ElseIf Not responseDom.DocumentElement.LocalName = "Envelope" Then
            MakeBorders(tmpDom)
            nodeToAdd = responseDom.ImportNode(tmpDom.DocumentElement, True)
            nodeToAdd.SelectSingleNode("Body/Result").AppendChild(responseDom.DocumentElement)
            responseDom.AppendChild(nodeToAdd)
        End If
    End Sub

    'Parses the "all_items" table and retrieves all child item from the 
    'GetItem Response "Result" Element
    Private Sub GetItemConfig2_composeAML(ByRef res As XmlElement, ByVal item As XmlElement, ByRef dict As Hashtable, ByRef parentPropName As String, ByVal level As Integer, ByVal id As String)
        Dim step_ As Integer
        Dim key_list As String
        Dim split_list As String()
        Dim temp_item As XmlElement
        Dim tmp_node As XmlNode

        ' For each child id of the given parent, the flat Result Item with that id is moved into
        ' the relationship property whose text equals that id, and the method recurses into it. An
        ' id already moved is no longer a child of res, so a second reference to it is skipped.
        If Not dict.ContainsKey(id) Then Exit Sub
        key_list = dict(id).ToString()
        split_list = key_list.Split(CChar(","))
        For step_ = 0 To split_list.Length() - 1
            temp_item = DirectCast(res.SelectSingleNode("Item[@id='" & split_list(step_) & "']"), XmlElement)
            If IsNothing(temp_item) Then Continue For
            tmp_node = item.SelectSingleNode("Relationships/Item[" & parentPropName & "='" & split_list(step_) & "']/" & parentPropName)
            If IsNothing(tmp_node) Then Continue For
            ' The property's text, which held the id, is cleared before the Item element is
            ' appended in its place.
            tmp_node.InnerText = ""
            temp_item = DirectCast(tmp_node.AppendChild(temp_item), XmlElement)
            GetItemConfig2_composeAML(res, temp_item, dict, parentPropName, level + 1, split_list(step_))
        Next
    End Sub

    Friend Sub GetItemTypeForClient(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim ITAction As XmlElement
        Dim ITActionId As String
        Dim ITActions As XmlElement
        Dim ReadRestrictions As XmlDocument
        Dim qryItem As XmlElement = DirectCast(inDom.SelectSingleNode("//Item[@type='ItemType']"), XmlElement)
        Dim innovatorItem As XmlElement
        Dim itemTypeDom As XmlElement
        Dim itemTypeName As String
        Dim itemTypeId As String
        Const MethodName As String = "GetItemTypeForClient"

        If qryItem Is Nothing Then
            CCO.XML.SetErrorMessage(outDom, 1, "Criteria is not specified")
            Return
        End If

        ' A given id takes precedence over the name. Errors 1 to 4 report missing criteria, a
        ' missing id and name, an unknown ItemType, and a failed build.
        itemTypeId = CCO.XML.GetItemProperty(qryItem, "id")
        If itemTypeId Is Nothing Then
            itemTypeName = CCO.XML.GetItemProperty(qryItem, "name")

            If itemTypeName Is Nothing Then
                CCO.XML.SetErrorMessage(outDom, 2, "Criteria is not specified")
                Return
            Else
                innovatorItem = CCO.Cache.GetItemTypeFromCache(itemTypeName, "name")
                If Not innovatorItem Is Nothing Then
                    itemTypeId = innovatorItem.GetAttribute("id")
                End If
            End If
        Else
            innovatorItem = CCO.Cache.GetItemTypeFromCache(itemTypeId, "id")
            If Not innovatorItem Is Nothing Then
                itemTypeName = innovatorItem.GetAttribute("name")
            End If
        End If

        If innovatorItem Is Nothing Then
            CCO.XML.SetErrorMessage(outDom, 3, "The requested ItemType was not found")
            Return
        End If
        ' The definition is obtained through cachedriver1, keyed by the method name and ItemType
        ' id, with GetItemTypeForClient_Implementation as the builder.
        itemTypeDom = DirectCast(CCO.Cache.cachedriver1(MethodName, AddressOf GetItemTypeForClient_Implementation, itemTypeId), XmlElement)
        If itemTypeDom Is Nothing Then
            CCO.XML.SetErrorMessage(outDom, 4, "There was an error while getting ItemType " & itemTypeName)
            Return
        End If
        Dim ResultElement As XmlElement = MakeBorders(outDom)
        ' Edits are made on an imported copy, so the result returned by cachedriver1 is never
        ' modified here.
        Dim itemTypeDomImported As XmlElement = DirectCast(outDom.ImportNode(itemTypeDom, True), XmlElement)
        ReadRestrictions = CCO.XML.CreateXMLDocument()
        ' Each related Action or Report that the user cannot get is replaced in its related_id
        ' element by its bare id text.
        For Each ITAction In itemTypeDomImported.SelectNodes("Relationships/Item/related_id/Item[@type='Action' or @type='Report']")
            ITActionId = ITAction.GetAttribute("id")
            ITActions = CCO.Cache.GetItemTypeFromCache(ITAction.GetAttribute("type"), "name")
            If Not CCO.Permissions.GetPermissions(ITActionId, ITActions.GetAttribute("id"), "can_get", ReadRestrictions) Then
                ITAction.ParentNode.InnerText = ITActionId
            End If
        Next

        ResultElement.AppendChild(itemTypeDomImported)
    End Sub

End Class
