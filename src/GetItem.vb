Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class GetItem
	Inherits CCProxy

    ''' <summary>
    ''' Built once per instance. The four alternatives match "id" as a whole word,
    ''' case-insensitively: in the middle, at the start, at the end, or alone. For example, "name,
    ''' id desc" matches through \W+id\W+. "source_id" does not match, because "_" is a word
    ''' character and so never satisfies \W.
    ''' </summary>
    Private idPropInOrderBy As Regex

    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
        idPropInOrderBy = New Regex("\W+id\W+|^id\W+|\W+id$|^id$", RegexOptions.IgnoreCase)
    End Sub

	''' <summary>
	''' Public entry point. It only forwards to ProcessGetItem, which treats the call as not
	''' internal.
	''' </summary>
	Public Sub Invoke_GetItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
		ProcessGetItem(itemDom, responseDom)
	End Sub

	''' <summary>
	''' Public overload that fixes IsInternal to False. Internal callers use the Friend overload
	''' below to pass True.
	''' </summary>
	Public Sub ProcessGetItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        ProcessGetItem(itemDom, responseDom, False)
    End Sub

    ''' <summary>
    ''' Reads the first Item in the request and turns relationship-based criteria into concrete ids.
    ''' It then runs GetItemEx, which writes its results into responseDom. When the request asks for
    ''' an export, it can also save that response to a file under the export folder.
    ''' </summary>
    Friend Sub ProcessGetItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument, ByVal IsInternal As Boolean)
        Dim InnDatabase As InnovatorDatabase
        Dim export As String
        Dim itemID As String
        Dim itemIDs As String
        ' "//Item" searches the whole document, so a nested Item is found when no outer one
        ' exists. The first Item in document order is the one used.
        Dim criteria_item As XmlElement = itemDom.SelectSingleNode("//Item")
		Dim levels As String
		Dim maxLevel As Integer
		Dim skipLateBinding As Boolean
        Dim UnspecifiedError As String
        Dim errMsg As String
        Dim text As String
        Dim typeName As String
        Dim file As String
        Dim exDir As String
        Dim exRoot As String
        Dim exPath As String

		' With no Item there is nothing to query. The response gets error code 1 and GetItemEx is
		' never called.
		If IsNothing(criteria_item) Then
            UnspecifiedError = CCO.ErrorLookup.Lookup("GetItem_itemNotInDom")
            SetErrorMessage(responseDom, 1, UnspecifiedError, "SelectSingleNode of Item returned Nothing")
			Exit Sub
		End If
        skipLateBinding = False
        InnDatabase = Me.InnDatabase
		' GetAttribute returns an empty string for a missing attribute. The Length tests below
		' therefore treat absent and empty attributes the same way.
		itemID = criteria_item.GetAttribute("id")
		itemIDs = criteria_item.GetAttribute("idlist")
        levels = criteria_item.GetAttribute("levels")

        ' A missing levels attribute means depth 0. A non-numeric value makes Convert.ToInt32
        ' throw a FormatException, which leaves this method.
        If levels.Length = 0 Then
            maxLevel = 0
        Else
            maxLevel = Convert.ToInt32(levels)
        End If

        If itemIDs.Length = 0 AndAlso itemID.Length = 0 Then
            If Not IsNothing(criteria_item.SelectSingleNode("Relationships")) OrElse Not IsNothing(criteria_item.SelectSingleNode("*/Item/Relationships")) Then
                ' The matching ids come back as one string. The criteria item is then marked with
                ' action "recache" before being reused as the query below.
                itemIDs = GetItemByCriteria(itemDom, responseDom)
                criteria_item.SetAttribute("action", "recache")
                ' The id string is stored by length. A result of 33 characters or fewer becomes
                ' the id attribute, and anything longer becomes idlist. For example, a
                ' 20-character result sets id, while a 70-character one sets idlist.
                If itemIDs.Length > 33 Then
                    criteria_item.SetAttribute("idlist", itemIDs)
                    skipLateBinding = False
                ElseIf itemIDs.Length > 0 Then
                    criteria_item.SetAttribute("id", itemIDs)
                    skipLateBinding = False
                Else
                    ' No matches is reported as error level 0, and the method returns before
                    ' GetItemEx runs. UserMessage gets a fixed text and other types get looked-up
                    ' text. The detail message embeds the full criteria XML.
                    typeName = criteria_item.GetAttribute("type")
                    text = ""
                    If typeName = "UserMessage" Then
                        text = "Failed to get the items of type User Message"
                    Else
                        text = CCO.ErrorLookup.Lookup("GetItem_NoItemsFound", typeName)
                    End If
                    errMsg = "GetItemEx: No items of type '" + typeName + "' found using the criteria: " + vbCrLf + criteria_item.OuterXml + vbCrLf
                    SetErrorMessage(responseDom, 0, text, errMsg)
                    Exit Sub
                End If
            End If
        End If
        ' Uses itemID and itemIDs as read at the top; itemIDs may have been filled by the
        ' relationship lookup. The flag becomes True only when the criteria identify no item at
        ' all: no id, no idlist and no <id> child. A criteria item with just a <name> child gives
        ' True. The flag is forwarded to GetItemEx as its maxGeneration argument.
        If itemID.Length = 0 AndAlso itemIDs.Length = 0 AndAlso criteria_item.SelectSingleNode("./id") Is Nothing Then
            skipLateBinding = True
        End If
        export = criteria_item.GetAttribute("export")
        ' Without an export attribute this is an ordinary query. With one, GetItemEx runs in
        ' export mode, and the response is saved only if a file name is also given.
        If export.Length = 0 Then
            GetItemEx(criteria_item, responseDom, -1, maxLevel, False, IsInternal, skipLateBinding)
        Else
            file = criteria_item.GetAttribute("file")
            GetItemEx(criteria_item, responseDom, -1, maxLevel, True, IsInternal, skipLateBinding)
            If file.Length > 0 Then
                ' The export folder is resolved from the path "../export" relative to the server's
                ' mapping, and is created on first use.
                exDir = CCO.Server.MapPath("../export")
                If Not Directory.Exists(exDir) Then Directory.CreateDirectory(exDir)
                ' Normalising exRoot to exactly one trailing separator keeps the prefix check from
                ' matching a sibling folder such as "export2".
                exRoot = Path.GetFullPath(exDir).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar
                ' GetFullPath collapses ".." segments, so the check below tests the real
                ' destination. File "a" saves to exRoot + "a.xml". A name that climbs out of the
                ' folder fails StartsWith, and nothing is saved, with no error reported.
                exPath = Path.GetFullPath(exRoot + file + ".xml")
                If exPath.StartsWith(exRoot, StringComparison.OrdinalIgnoreCase) Then
                    responseDom.Save(exPath)
                End If
            End If
        End If
    End Sub

#Region "Code for generating RelationshipPermCondition for specific relationship type and relationship item"
    ''' <summary>
    ''' Builds a SELECT statement from three buffers: the column list (selectSQL), the FROM clause
    ''' with its LEFT JOINs (Tables) and the filter (Where). These are joined only at the end. It
    ''' also edits propsForSelectDom: each fetched property is tagged with its column number and
    ''' name, and extra Items are appended for the keyed_name/keyed_type columns. This lets a caller
    ''' map result columns back to properties by number.
    ''' </summary>
    Private Function GetSelectSql(ByVal InItemType As XmlElement, ByVal IDList As String, ByVal itemID As String, ByVal itemCond As String, ByVal whereAttr As String, ByVal maxGeneration As Boolean, ByVal queryType As String, ByVal queryDate As String, ByVal IgnorePermissions As Boolean, ByVal source_id As String, ByVal relationship_type As String, ByVal maxRecords As Integer, ByRef propsForSelectDom As XmlDocument) As String
        Dim dtCriteria As DateTime
        Dim dts As String

		' With no item type there is nothing to query, and an empty string is returned.
		If InItemType Is Nothing Then Return ""

		Dim InnDatabase As InnovatorDatabase
		Dim cnt As Integer
		Dim i As Integer
		Dim tblnames As Hashtable
        Dim Tables As StringBuilder
		Dim is_versionable As Boolean
        Dim fetchedProp As XmlElement
        Dim InnAddedItem As XmlElement
		Dim props As XmlNodeList
        Dim selectSQL As StringBuilder
		Dim select_fields As String
		Dim tblName As String
		Dim userID, identity_list As String
        Dim RelationshipPermCondition As String = ""

        ' i numbers the join aliases fk1, fk2 and so on. tblnames maps a join key to the alias
        ' number already used, so the same table join is not repeated. cnt numbers the result
        ' columns starting at 0.
        i = 1
		tblnames = New Hashtable
		cnt = 0
		InnDatabase = Me.InnDatabase
        selectSQL = New StringBuilder
        Dim Where As New StringBuilder
        Tables = New StringBuilder
		Tables.Append(" FROM ")
		If IsNothing(itemCond) Then itemCond = ""
		' -1 means no row limit. For example, maxRecords 10 produces " SELECT TOP 10 ".
		If maxRecords <> -1 Then
			selectSQL.Append(" SELECT TOP ")
			selectSQL.Append(maxRecords.ToString)
			selectSQL.Append(" ")
		Else
			selectSQL.Append("SELECT ")
		End If

		is_versionable = InItemType.GetAttribute("is_versionable") = "1"

		tblName = InnDatabase.GetTableName(InItemType.GetAttribute("instance_data"))
		Tables.Append(tblName)

        Dim sql_date As String
        Dim dts_array As String
        Dim data_type As String
        Dim propName As String
        Dim foreign_prop As XmlElement
        Dim fc_pdatasrcid As String
        Dim fc_data_type As String
        Dim fp_name As String
        Dim fc_tyid As String
        Dim fc_tbname As String
        Dim fc_tbid As String
        Dim ftnode As XmlElement
        Dim foreign_class As XmlElement
        Dim prop_pdata_source As String
        Dim prop_pdatasrcid As String
        Dim prop_pid As String
        Dim ftiName As String
        Dim f_fc_tbname As String
        Dim fc_itemtype As XmlElement
        Dim dataSource As String
        Dim fkname As String
        Dim it_tbname As String
        Dim itName As String
        Dim itemtype As XmlElement
        Dim ip1, il1 As Integer
        Dim manager_id_col_name As String
        Dim owner_id_col_name As String
        Dim useNeutralUDP As Boolean
        Dim p As String
        Dim permCondition As String
        Dim regExpPattern As StringBuilder
        Dim escapedTableName As String
        Dim exp As Regex
        Dim relType As XmlElement
        Dim parentReltypeTableName As String
        Dim keyedProperties As ArrayList
        Dim properties As IList
        Dim fmt As String
        Dim s As String

        ' A source_id limits results to items related to that source through relationship_type.
        ' The source id has its quotes doubled. It also turns off maxGeneration, so the generation
        ' filters below are skipped.
        If source_id.Length > 0 Then
            maxGeneration = False
            RelationshipPermCondition = tblName + ".id IN (SELECT related_id FROM " + relationship_type + " WHERE source_id='" + source_id.Replace("'", "''") + "')"
        End If

        If maxGeneration Then
            ' Date-driven version selection applies to versionable types in three cases: queryType
            ' "Released", "Effective", or "Latest" with a date. Each case filters on a different
            ' date column: modified_on, release_date or effective_date.
            If is_versionable AndAlso queryType.Length > 0 Then
                If queryType = "Released" Or queryType = "Effective" Or (queryType = "Latest" AndAlso queryDate.Length > 0) Then
                    maxGeneration = False
                    Select Case queryType
                        Case "Latest"
                            dts = "modified_on"
                        Case "Released"
                            dts = "release_date"
                        Case "Effective"
                            dts = "effective_date"
                    End Select
                    ' A supplied date must match "MM/dd/yyyy hh:mm a", otherwise SendErrorAndStop
                    ' is raised. "Effective" without a date uses the current time. "Released"
                    ' without a date leaves dtCriteria at its default, which selects the
                    ' is_released-only branch below.
                    If queryDate.Length > 0 Then
                        Try
                            dtCriteria = parseToDate(queryDate, "MM/dd/yyyy hh:mm a")
                        Catch ex As Exception
                            SendErrorAndStop("Alert", 3, "GetSelectSql: Invalid date format for queryDate (" + ex.Message + ")")
                        End Try
                    ElseIf queryType = "Effective" Then
                        dtCriteria = DateTime.Now
                    End If
                    ' __table__ is a placeholder. It is replaced with "eff" inside the subquery
                    ' and with the real table name in the outer condition. "Latest" combines
                    ' modified_on with created_on through sqlNull(), so rows that were never
                    ' modified still have a date to compare.
                    If dts = "modified_on" Then
                        dts = CCO.DB.sqlNull() + "(__table__.modified_on, __table__.created_on)"
                    Else
                        dts = "__table__." + dts
                    End If
                    sql_date = InnDatabase.ConvertDotNetDateToSqlDate(dtCriteria)
                    If dtCriteria = Nothing AndAlso queryType = "Released" Then
                        dts_array = "__table__.is_released='1'"
                    ElseIf queryType = "Effective" Then
                        dts_array = dts + " <= " + sql_date + " AND __table__.is_released='1' AND (__table__.superseded_date IS NULL OR __table__.superseded_date > " + sql_date + ")"
                    Else
                        dts_array = dts + " <= " + sql_date
                    End If
                    ' Chooses, for each config_id, the highest generation whose row meets the date
                    ' condition (and itemCond, rewritten to refer to eff). The outer row must meet
                    ' the date condition as well. For example, with generations 1–3 where only 1
                    ' and 2 were released before the date, generation 2 is returned.
                    Where.Append(" WHERE ")
                    Where.Append(tblName)
                    Where.Append(".generation=(SELECT MAX(eff.generation) FROM ")
                    Where.Append(tblName)
                    Where.Append(" AS eff WHERE ")
                    Where.Append(tblName)
                    Where.Append(".config_id=eff.config_id AND ")
                    Where.Append(dts_array.Replace("__table__", "eff"))
                    If itemCond.Length > 0 Then
                        Where.Append(" AND ")
                        Where.Append(itemCond.Replace(tblName, "eff"))
                    End If
                    Where.Append(") AND ")
                    Where.Append(dts_array.Replace("__table__", tblName))
                End If
            End If
        End If

        ' This only happens when maxGeneration survived the steps above, meaning no source_id and
        ' no date query. In that case a versionable type returns only its current generation.
        If maxGeneration Then
            If is_versionable Then
                Where.Append(" WHERE ")
                Where.Append(tblName)
                Where.Append(".is_current='1'")
            End If
        End If

		props = propsForSelectDom.SelectNodes("/props/Item")

		If props.Count > 0 Then
			For Each fetchedProp In props
				data_type = fetchedProp.GetAttribute("data_type").Trim
				propName = fetchedProp.GetAttribute("name")
				If data_type <> "federated" Then
					If data_type <> "foreign" Then
                        ' Booleans are wrapped in sqlNull() with '0' so that a NULL reads as '0'.
                        ' Every column ends with "," plus CR/LF, which is why three characters are
                        ' trimmed before assembly. Foreign and federated properties get no plain
                        ' column here.
                        If data_type = "boolean" Then
                            selectSQL.Append(sqlNull())
                            selectSQL.Append("(")
                            selectSQL.Append(tblName)
                            selectSQL.Append(".")
                            selectSQL.Append(propName)
                            selectSQL.Append(",'0') ")
                            selectSQL.Append(propName)
                            selectSQL.Append(",")
                            selectSQL.Append(vbCrLf)
                        Else
                            selectSQL.Append(tblName)
                            selectSQL.Append(".")
                            selectSQL.Append(propName)
                            selectSQL.Append(" ")
                            selectSQL.Append(propName)
                            selectSQL.Append(",")
                            selectSQL.Append(vbCrLf)
                        End If
					End If

					' The number records the property's position in the result columns. The prop's
					' own column comes first, and any keyed_name/keyed_type columns take the next
					' two numbers.
					fetchedProp.SetAttribute("___aras_insql_number___", cnt.ToString)
					fetchedProp.SetAttribute("___aras_insql_name___", propName)

					If data_type = "foreign" Then
						fc_pdatasrcid = fetchedProp.GetAttribute("data_source")
						prop_pid = fetchedProp.GetAttribute("source_id")
						fp_name = fetchedProp.GetAttribute("foreign_property")
                        ' Resolves the foreign property in steps. First the local property that
                        ' holds the link, whose name is the join column on the main table. Then
                        ' the property it points to, then that property's item type, and finally
                        ' the type's table. A missing link property stops with an alert.
                        foreign_class = CCO.Cache.GetPropertyByIdFromCache(prop_pid, fc_pdatasrcid)
                        If IsNothing(foreign_class) Then
                            SendErrorAndStop("Alert", 2, "GetSelectSql: Data_source for foreign property '" & propName & "' is not set or incorrect")
                            Return ""
                        End If
						prop_pdata_source = foreign_class.GetAttribute("data_source")
						prop_pdatasrcid = foreign_class.GetAttribute("name")
						foreign_prop = CCO.Cache.GetPropertyByIdFromCache(prop_pdata_source, fp_name)
						fp_name = foreign_prop.GetAttribute("name")
						fc_tyid = foreign_prop.GetAttribute("source_id")
						fc_data_type = foreign_prop.GetAttribute("data_type")
						fc_pdatasrcid = foreign_prop.GetAttribute("data_source")
						ftnode = Me.GetItemTypeFromCache(fc_tyid, "id")
						fc_tbname = If(ftnode Is Nothing, "", InnDatabase.GetTableName(ftnode.GetAttribute("instance_data")))
						fc_tbid = i.ToString
						' Foreign properties reached through the same table and link property
						' share one join alias instead of adding another join.
						If tblnames.Contains(fc_tbname & "_" & prop_pdatasrcid) Then fc_tbid = tblnames.Item(fc_tbname & "_" & prop_pdatasrcid).ToString
						If Not (ftnode Is Nothing) Then
							selectSQL.Append(" fk")
							selectSQL.Append(fc_tbid)
							selectSQL.Append(".")
							selectSQL.Append(fp_name)
							selectSQL.Append(" ")
							selectSQL.Append(propName)
							selectSQL.Append(",")
							selectSQL.Append(vbCrLf)

							' A LEFT JOIN keeps main rows whose link column is NULL; their foreign
							' column comes back NULL. The key is recorded and i is advanced so
							' that later properties can reuse the join.
							If Not tblnames.Contains(fc_tbname & "_" & prop_pdatasrcid) Then
								Tables.Append(" LEFT JOIN ")
								Tables.Append(fc_tbname)
								Tables.Append(" fk")
								Tables.Append(i.ToString)
								Tables.Append(" ON ")
								Tables.Append("(")
								Tables.Append(tblName)
								Tables.Append(".")
								Tables.Append(foreign_class.GetAttribute("name"))
								Tables.Append("=fk")
								Tables.Append(i.ToString)
								Tables.Append(".id")
								Tables.Append(")")
								tblnames.Add(fc_tbname & "_" & prop_pdatasrcid, i)
								i = i + 1
							End If
						End If

						' When the foreign property is itself an item reference, a second join
						' goes from the foreign alias to the referenced type's table. This join is
						' not deduplicated. Its alias number is captured in f_fc_tbname before i
						' is incremented.
						If fc_data_type = "item" Then
							fc_itemtype = Me.GetItemTypeFromCache(fc_pdatasrcid, "id")
							f_fc_tbname = i.ToString
							ftiName = InnDatabase.GetTableName(fc_itemtype.GetAttribute("instance_data"))

							Tables.Append(" LEFT JOIN ")
							Tables.Append(ftiName)
							Tables.Append(" fk")
							Tables.Append(i.ToString)
							Tables.Append(" ON ")
							Tables.Append("(")
							Tables.Append("fk")
							Tables.Append(fc_tbid)
							Tables.Append(".")
							Tables.Append(foreign_prop.GetAttribute("name"))
							Tables.Append("=fk")
							Tables.Append(i.ToString)
							Tables.Append(".id")
							Tables.Append(")")
							i = i + 1

							selectSQL.Append(" fk")
							selectSQL.Append(f_fc_tbname)
							selectSQL.Append(".keyed_name ")
							selectSQL.Append("keyed_name_")
							selectSQL.Append(cnt.ToString)
							selectSQL.Append(",")
							selectSQL.Append(vbCrLf)

							selectSQL.Append(" '")
							selectSQL.Append(fc_itemtype.GetAttribute("name"))
							selectSQL.Append("' ")
							selectSQL.Append("keyed_type_")
							selectSQL.Append(cnt.ToString)
							selectSQL.Append(",")
							selectSQL.Append(vbCrLf)

                            ' Two Items are appended for the keyed_name and keyed_type columns
                            ' just added, numbered cnt+1 and cnt+2. The increment at the end of
                            ' the loop then moves cnt past all three columns.
                            InnAddedItem = propsForSelectDom.FirstChild.AppendChild(propsForSelectDom.CreateElement("Item"))
                            cnt = cnt + 1
                            InnAddedItem.SetAttribute("___aras_insql_name___", propName + "_keyed_name")
                            InnAddedItem.SetAttribute("___aras_insql_select___", "")
                            InnAddedItem.SetAttribute("___aras_insql_number___", cnt.ToString)

                            InnAddedItem = propsForSelectDom.FirstChild.AppendChild(propsForSelectDom.CreateElement("Item"))
                            cnt = cnt + 1
                            InnAddedItem.SetAttribute("___aras_insql_name___", propName + "_keyed_type")
                            InnAddedItem.SetAttribute("___aras_insql_select___", "")
                            InnAddedItem.SetAttribute("___aras_insql_number___", cnt.ToString)
                        End If
                    End If
					' An item property adds the referenced item's keyed_name and the type name as
					' a constant. Example: owned_by_id as the first property at cnt 0 gives column
					' 0, then fkN.keyed_name keyed_name_0 as column 1, then 'TypeName'
					' keyed_type_0 as column 2. The next property gets number 3.
					If data_type = "item" Then
						dataSource = fetchedProp.GetAttribute("data_source")
						If dataSource.Length > 0 Then
							itemtype = Me.GetItemTypeFromCache(dataSource, "id")
							it_tbname = If(itemtype Is Nothing, "", InnDatabase.GetTableName(itemtype.GetAttribute("instance_data")))

							itName = i.ToString

							' The join key is table plus property name. Two properties pointing to
							' the same type therefore still get separate joins, while the same
							' property listed twice reuses one.
							fkname = it_tbname & "_" & propName
							If tblnames.Contains(fkname) Then
								itName = tblnames.Item(fkname).ToString
							End If

		                    If Not (itemtype Is Nothing) Then
		                        selectSQL.Append(" fk")
		                        selectSQL.Append(itName)
		                        selectSQL.Append(".keyed_name ")
		                        selectSQL.Append("keyed_name_")
		                        selectSQL.Append(cnt.ToString)
		                        selectSQL.Append(",")
		                        selectSQL.Append(vbCrLf)

		                        selectSQL.Append(" '")
		                        selectSQL.Append(itemtype.GetAttribute("name"))
		                        selectSQL.Append("' ")
		                        selectSQL.Append("keyed_type_")
		                        selectSQL.Append(cnt.ToString)
		                        selectSQL.Append(",")
		                        selectSQL.Append(vbCrLf)

                                InnAddedItem = propsForSelectDom.FirstChild.AppendChild(propsForSelectDom.CreateElement("Item"))
                                cnt = cnt + 1
                                InnAddedItem.SetAttribute("___aras_insql_name___", propName + "_keyed_name")
				                InnAddedItem.SetAttribute("___aras_insql_select___", "")
                                InnAddedItem.SetAttribute("___aras_insql_number___", cnt.ToString)

                                InnAddedItem = propsForSelectDom.FirstChild.AppendChild(propsForSelectDom.CreateElement("Item"))
                                cnt = cnt + 1
                                InnAddedItem.SetAttribute("___aras_insql_name___", propName + "_keyed_type")
				                InnAddedItem.SetAttribute("___aras_insql_select___", "")
                                InnAddedItem.SetAttribute("___aras_insql_number___", cnt.ToString)
		                        If Not tblnames.Contains(fkname) Then
		                            Tables.Append(" LEFT JOIN ")
		                            Tables.Append(it_tbname)
		                            Tables.Append(" fk")
		                            Tables.Append(i.ToString)
		                            Tables.Append(" ON ")
		                            Tables.Append("(")
		                            Tables.Append(tblName)
		                            Tables.Append(".")
		                            Tables.Append(fetchedProp.GetAttribute("name"))
		                            Tables.Append("=fk")
		                            Tables.Append(i.ToString)
		                            Tables.Append(".id")
		                            Tables.Append(")")
		                            tblnames.Add(fkname, i.ToString)
		                            i = i + 1
		                        End If
		                    End If
		                Else
							' Without a data_source the keyed columns are still emitted as empty
							' strings. The column count and numbering then stay the same as for a
							' resolved item property.
							selectSQL.Append("'' keyed_name_")
							selectSQL.Append(cnt.ToString)
							selectSQL.Append(",")
							selectSQL.Append(vbCrLf)

							selectSQL.Append("'' keyed_type_")
							selectSQL.Append(cnt.ToString)
							selectSQL.Append(",")
							selectSQL.Append(vbCrLf)

                            InnAddedItem = propsForSelectDom.FirstChild.AppendChild(propsForSelectDom.CreateElement("Item"))
                            cnt = cnt + 1
                            InnAddedItem.SetAttribute("___aras_insql_name___", propName + "_keyed_name")
							InnAddedItem.SetAttribute("___aras_insql_select___", "")
                            InnAddedItem.SetAttribute("___aras_insql_number___", cnt.ToString)

                            InnAddedItem = propsForSelectDom.FirstChild.AppendChild(propsForSelectDom.CreateElement("Item"))
                            cnt = cnt + 1
                            InnAddedItem.SetAttribute("___aras_insql_name___", propName + "_keyed_type")
							InnAddedItem.SetAttribute("___aras_insql_select___", "")
                            InnAddedItem.SetAttribute("___aras_insql_number___", cnt.ToString)
                        End If
					End If
	                ' Moves past the property's own column number. Federated properties never
	                ' reach this point, so they take no number.
	                cnt = cnt + 1
                End If
			Next
		End If

		' Id filters are added only when the query is not a plain current-generation query on a
		' versionable type. IDList is inserted as given. A single itemID has its quotes doubled,
		' so A'B becomes id='A''B'.
		If Not maxGeneration OrElse Not is_versionable Then
			If Where.Length > 0 Then
				If IDList.Length > 0 Then
					Where.Append(" AND ")
					Where.Append(tblName)
					Where.Append(".id IN (")
					Where.Append(IDList)
					Where.Append(") ")
				ElseIf itemID.Length > 0 Then
					Where.Append(" AND ")
					Where.Append(tblName)
					Where.Append(".id='")
					Where.Append(itemID.Replace("'", "''"))
					Where.Append("'")
				End If
			ElseIf IDList.Length > 0 Then
				Where.Append(" WHERE ")
				Where.Append(tblName)
				Where.Append(".id IN (")
				Where.Append(IDList)
				Where.Append(") ")
			ElseIf itemID.Length > 0 Then
				Where.Append(" WHERE ")
				Where.Append(tblName)
				Where.Append(".id='")
				Where.Append(itemID.Replace("'", "''"))
				Where.Append("'")
			End If
		End If

		' itemCond is used as-is, either starting the WHERE clause or extending it with AND.
		If itemCond.Length > 0 AndAlso Where.Length > 0 Then
			Where.Append(" AND ")
			Where.Append(itemCond)
		ElseIf itemCond.Length > 0 AndAlso Where.Length = 0 Then
			Where.Append(" WHERE ")
			Where.Append(itemCond)
		End If

		' Rejects the filter when the first ")" comes before the first "(". "a=1) OR (b=2" fails
		' that test. "(a" also fails, since IndexOf returns -1 for the missing ")". "x=1" and
		' "f(x)=1" pass. A valid filter is wrapped in parentheses.
		If whereAttr.Length > 0 Then
			ip1 = whereAttr.IndexOf(")")
			il1 = whereAttr.IndexOf("(")
			If ip1 < il1 Then
				SendErrorAndStop("Alert", 2, "GetSelectSql: where condition is incorrect - '" & whereAttr & "'")
				Return ""
			End If

			If Where.Length > 0 Then
				Where.Append(" AND (")
				Where.Append(whereAttr)
				Where.Append(")")
			Else
				Where.Append(" WHERE (")
				Where.Append(whereAttr)
				Where.Append(")")
			End If
		End If

		userID = GetUserID()
		identity_list = GetIdentityListForUser(userID)

		' The permission filter is skipped when the caller asks to ignore permissions. It is also
		' skipped when the user's identity list contains the root identity.
		If Not IgnorePermissions AndAlso Not CCO.Permissions.IdentityListHasId(identity_list, CCO.Permissions.GetIdentityIDbyName(Aras.Server.Core.Constants.root_identity_name)) Then
			If Where.Length = 0 Then
				Where.Append(" WHERE ")
			Else
				Where.Append(" AND ")
			End If
			' Relationships that use source access check the parent item's owner and manager
			' instead of their own. Those are read through subqueries on the parent table, matched
			' by source_id. If the relationship type cannot be found, the method returns an empty
			' string.
			If InItemType.GetAttribute("is_relationship") = "1" AndAlso InItemType.GetAttribute("use_src_access") = "1" Then
				relType = CCO.Cache.GetRelTypeFromCache(InItemType.GetAttribute("id"), "relationship_id")
				If relType Is Nothing Then Return ""
				If relType.GetAttribute("parent_instance_data").Length > 0 Then
					parentReltypeTableName = InnDatabase.GetTableName(relType.GetAttribute("parent_instance_data"))
					owner_id_col_name = "(SELECT owned_by_id FROM " + parentReltypeTableName + " WHERE id=" + tblName + ".source_id)"
					manager_id_col_name = "(SELECT managed_by_id FROM " + parentReltypeTableName + " WHERE id=" + tblName + ".source_id)"
				Else
					owner_id_col_name = tblName + ".owned_by_id"
		            manager_id_col_name = tblName + ".managed_by_id"
				End If
			Else
				owner_id_col_name = tblName + ".owned_by_id"
	            manager_id_col_name = tblName + ".managed_by_id"
			End If
            ' Builds a case-insensitive pattern that detects an equality test on the table's id or
            ' keyed_name column in the WHERE text. For table [PART] the pattern is "(\[PART\].id)[
            ' ]*[=]|(\[PART\].keyed_name)[ ]*[=]". The brackets are escaped so they match
            ' literally.
            regExpPattern = New StringBuilder
            escapedTableName = tblName.Replace("[", "\[").Replace("]", "\]")
            p = String.Format("({0}{1}", escapedTableName, ".{0})[ ]*[=]")
            regExpPattern.Append(String.Format(p, "id"))
            p = String.Format("|{0}", p)
            regExpPattern.Append(String.Format(p, "keyed_name"))
            exp = New Regex(regExpPattern.ToString(), RegexOptions.IgnoreCase)

            useNeutralUDP = exp.IsMatch(Where.ToString)
            ' Without such a match, the item type's keyed properties are collected. A type whose
            ' only keyed property is generation is left out of the extra test.
            If Not useNeutralUDP Then
                properties = Me.GetPropertiesFromCache(InItemType.GetAttribute("id"))
                keyedProperties = New ArrayList
                For Each prop As XmlElement In properties
                    If prop.GetAttribute("is_keyed") = "1" Then
                        keyedProperties.Add(prop.GetAttribute("name"))
                    End If
                Next
                If keyedProperties.Count > 0 And Not (keyedProperties.Count = 1 AndAlso CStr(keyedProperties(0)) = "generation") Then
                    useNeutralUDP = True
                    For Each prph As String In keyedProperties
                        exp = New Regex(String.Format(p, prph), RegexOptions.IgnoreCase)
                        If Not exp.IsMatch(Where.ToString) Then
                            useNeutralUDP = False
                            Exit For
                        End If
                    Next
                End If
            End If

            ' The function form passes the table's id, permission and creator columns and the
            ' owner/manager expressions. It also passes the identity list with quotes removed, cut
            ' to MAX_IDENTITY_LIST_LENGTH, plus the client IP and user id. A row passes when the
            ' function returns more than 0. Otherwise the fragment from getExistsPermissionSQL is
            ' used.
            If useNeutralUDP Then
                fmt = "{0}('{1}',{2}.id,{2}.permission_id,{2}.created_by_id,{3},{4},'{5}','{6}','{7}')>0"
                s = identity_list.Replace("'", "")
                If s.Length > InnovatorDatabase.PermissionsFunction.MAX_IDENTITY_LIST_LENGTH Then
                    s = s.Substring(0, InnovatorDatabase.PermissionsFunction.MAX_IDENTITY_LIST_LENGTH)
                End If
                permCondition = String.Format(fmt, InnovatorDatabase.PermissionsFunction.FullName, "can_get", tblName, manager_id_col_name, owner_id_col_name, s, CCO.Variables.GetUserIPAddr(), GetUserID())
            Else
                permCondition = CCO.Permissions.getExistsPermissionSQL(tblName, "can_get", identity_list, owner_id_col_name, manager_id_col_name)
            End If

            Where.Append(permCondition)

        End If
		' The related-item restriction built from source_id is always added last.
		If RelationshipPermCondition.Length > 0 Then
			If Where.Length = 0 Then
				Where.Append(" WHERE ")
			Else
				Where.Append(" AND ")
			End If
			Where.Append(RelationshipPermCondition)
		End If
		select_fields = selectSQL.ToString
		' Removes the final "," and CR/LF from the last column. This assumes at least one column
		' was written.
		select_fields = select_fields.Substring(0, select_fields.Length - 3)
		' Final layout: the column list, CR/LF, FROM with its joins, CR/LF, then the WHERE text,
		' which starts with its own space.
		Tables.Insert(0, vbCrLf)
		Tables.Insert(0, select_fields)
		Tables.Append(vbCrLf)
		Tables.Append(Where.ToString)

		GetSelectSql = Tables.ToString
    End Function
#End Region

#Region "Private functions"

    ''' <summary>
    ''' Builds a one-item criteria from type and id, adding config_path and select only when given,
    ''' and runs it with maxGeneration False. The returned document is the output target for
    ''' GetItemEx. An empty id or type instead returns a document holding error -1.
    ''' </summary>
    Public Function GetItemById(ByVal ctName As String, ByVal id As String, ByVal levels As Integer, ByVal configPath As String, ByVal selectAttr As String) As XmlDocument
        Dim unspecifiedError As String

        Dim request As XmlDocument = CreateXMLDocument()

        Dim InnDatabase As InnovatorDatabase
        InnDatabase = Me.InnDatabase

        If (id.Length = 0) Then
            unspecifiedError = CCO.ErrorLookup.Lookup("GetItemById_IDNotSpecified")
            SetErrorMessage(request, -1, unspecifiedError, "GetItemById: ID was not specified")
            Return request
        ElseIf (ctName.Length = 0) Then
            unspecifiedError = CCO.ErrorLookup.Lookup("GetItemById_ItemTypeNameNotSpecified")
            SetErrorMessage(request, -1, unspecifiedError, "GetItemById: ItemType name was not specified")
            Return request
        End If

        ' "<Empty />" gives the output document a root element before GetItemEx writes into it.
        ' The criteria element is created by this document but never appended to it.
        request.LoadXml("<Empty />")
        Dim InnAddedItem As XmlElement = request.CreateElement("Item")
        InnAddedItem.SetAttribute("type", ctName)
        InnAddedItem.SetAttribute("id", id)
        If configPath.Length > 0 Then
            InnAddedItem.SetAttribute("config_path", configPath)
        End If
        If selectAttr.Length > 0 Then
            InnAddedItem.SetAttribute("select", selectAttr)
        End If
        GetItemEx(InnAddedItem, request, -1, levels, False, False, False)
        Return request
    End Function

    ''' <summary>
    ''' Works like GetItemById, but matches on a &lt;name&gt; child element and passes True for
    ''' maxGeneration. The name is checked before the type name.
    ''' </summary>
    Public Function GetItemByName(ByVal ctName As String, ByVal name As String, ByVal levels As Integer, ByVal configPath As String, ByVal selectAttr As String) As XmlDocument
        Dim unspecifiedError As String
        Dim identNode As XmlNode
        Dim InnAddedItem As XmlElement
        Dim request As XmlDocument
        Dim InnDatabase As InnovatorDatabase

        request = CreateXMLDocument()

        InnDatabase = Me.InnDatabase

        If name.Length = 0 Then
            unspecifiedError = CCO.ErrorLookup.Lookup("GetItemByName_NameNotSpecified")
            SetErrorMessage(request, -1, unspecifiedError, "GetItemByName: name was not specified")
            Return request
        ElseIf ctName.Length = 0 Then
            unspecifiedError = CCO.ErrorLookup.Lookup("GetItemById_ItemTypeNameNotSpecified")
            SetErrorMessage(request, -1, unspecifiedError, "GetItemByName: ItemType name was not specified")
            Return request
        End If

        request.LoadXml("<Empty />")
        InnAddedItem = request.CreateElement("Item")
        InnAddedItem.SetAttribute("type", ctName)
        identNode = InnAddedItem.AppendChild(request.CreateElement("name"))
        identNode.InnerText = name
        If configPath.Length > 0 Then
            InnAddedItem.SetAttribute("config_path", configPath)
        End If
        If selectAttr.Length > 0 Then
            InnAddedItem.SetAttribute("select", selectAttr)
        End If
        GetItemEx(InnAddedItem, request, -1, levels, False, False, True)
        Return request
    End Function

    ''' <summary>
    ''' Adapter to the other GetItemEx overload. It reorders the arguments, passes False for that
    ''' overload's extra flag, and moves outDom to the end.
    ''' </summary>
    Private Sub GetItemEx(ByRef criteria_item As XmlElement, ByRef outDom As XmlDocument, ByVal curLevel As Integer, ByVal maxLevel As Integer, ByVal is_export As Boolean, ByVal IsInternal As Boolean, ByVal maxGeneration As Boolean)
        GetItemEx(criteria_item, maxGeneration, curLevel, maxLevel, IsInternal, False, is_export, outDom)
    End Sub
#End Region

End Class
