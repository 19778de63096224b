#Region "Imports"

Imports System
Imports System.Xml
Imports System.Data
Imports System.Web
Imports System.Text
Imports System.Collections
Imports System.Globalization
Imports System.Security
Imports System.Text.RegularExpressions

#End Region

Partial Public Class GetItem
 Inherits CCProxy


 ''' <summary>
 ''' Builds a parenthesised SQL boolean expression from the child elements of item, with column
 ''' names qualified by tableName, and joins the pieces with sep. It calls itself for and/or/not
 ''' groups, for nested criteria Items and for foreign properties, and returns an empty string when
 ''' no child yields a condition.
 ''' </summary>
 Private Function GetCondition(ByRef item As XmlElement, ByRef props As IList, ByVal sep As String, ByVal tableName As String) As String
  Dim condition As String = ""

  Dim itemelem As XmlElement
  Dim props_list As XmlNodeList
  ' props must hold at least one entry. The source_id of its first entry identifies the item type
  ' used for every property lookup below, and nested and/or/not groups receive the same props, so
  ' they look up properties in the same type.
  Dim propertyElement As XmlElement = CType(props.Item(0), XmlElement)
  Dim source_id As String = propertyElement.GetAttribute("source_id")
  Dim the_prop_regex As New Regex("^boolean$|^color$|^color list$|^filter list$|^image$|^list$|^sequence$|^string$")
  ' Types matched here are compared as quoted string literals.
  Dim the_Item_regex As New Regex("^boolean$|^color$|^color list$|^filter list$|^image$|^list$|^sequence$|^string$|^item$")
  ' Types matched here use like for equality and not like for inequality.
  Dim specialchar_prop_regex As New Regex("^formatted text$|^language$|^text$")
  ' Numeric types are normalised to invariant-culture text before they are placed into the SQL.
  Dim num_prop_regex As New Regex("^(float|integer|decimal)$")
  Dim propDataType As String

  'Handle Item elements first
  props_list = item.SelectNodes("./*[local-name()!='Relationships' and not(Item/Relationships)]")
  ' Only children that are not named Relationships and have no Item/Relationships below them are
  ' visited, so relationship criteria never reach this method.
  For Each itemelem In props_list
   Dim strItemName As String
   Dim propName As String = itemelem.LocalName
   Dim subcondition As String = ""
   strItemName = LCase(propName)

   ' Logical group elements recurse on the same item type and table. Only the separator changes.
   If (strItemName = "and") Then
    subcondition = GetCondition(itemelem, props, "and", tableName)
   ElseIf (strItemName = "or") Then
    subcondition = GetCondition(itemelem, props, "or", tableName)
   ElseIf (strItemName = "not") Then
    ' not joins its children with and, then negates the whole group. An empty group produces
    ' nothing rather than not().
    subcondition = GetCondition(itemelem, props, "and", tableName)
    If (subcondition.Length > 0) Then
     subcondition = "not(" + subcondition + ")"
    End If
   Else
    ' Any element that is not a known property of the type is silently ignored.
    propertyElement = Me.GetPropertyFromCache(source_id, propName)
    If (Not (IsNothing(propertyElement))) Then
     Dim itemTypeName As String
     Dim pattern As String
     propDataType = propertyElement.GetAttribute("data_type")
     pattern = propertyElement.GetAttribute("pattern")
     ' Federated properties produce no condition. md5 properties are handled in the last branch.
     If (propDataType <> "federated" AndAlso propDataType <> "md5") Then
      Dim proper_oper As String
      Dim newPropertyValue As String
      Dim isSubquery As Boolean = False
      newPropertyValue = Me.GetItemProperty(item, propName)
      If itemelem.NodeType = XmlNodeType.Element Then
       'get operator
       Dim childItem As XmlElement = CType(itemelem.SelectSingleNode("./Item"), XmlElement)
       ' A plain property element supplies its value as text.
       If childItem Is Nothing Then
        newPropertyValue = itemelem.InnerText
       Else
        ' A nested Item with isCriteria="0" marks the property as skip. No operator branch below
        ' matches skip, so such a property adds no condition.
        If (childItem.GetAttribute("isCriteria") <> "0") Then
         newPropertyValue = childItem.GetAttribute("id")
         ' A nested Item without an id becomes a subquery over the data_source type's table,
         ' filtered by that Item's own criteria. The property is then tested with in against that
         ' subquery.
         If newPropertyValue.Length = 0 Then
          itemTypeName = propertyElement.GetAttribute("data_source")
          If itemTypeName.Length = 0 Then
           Me.SendErrorAndStop("getCondition", 1, "inner ItemType name for " & propName & " is not set")
           Return condition
          End If
          Dim itemTypeElem As XmlElement = Me.GetItemTypeFromCache(itemTypeName, "id")
          If itemTypeElem Is Nothing Then
           Me.SendErrorAndStop("getCondition", 2, "inner ItemType for " & propName & " is invalid or not found")
           Return condition
          End If
          Dim xPath As String = itemTypeElem.GetAttribute("type")
          Dim tbl_name As String = InnDatabase.GetTableName(itemTypeElem.GetAttribute("instance_data"))
          Dim innerProps As IList = Me.GetPropertiesFromCache(itemTypeName)
          Dim subcond As String = Me.GetCondition(childItem, innerProps, "and", tbl_name)
          newPropertyValue = "SELECT id FROM " & tbl_name
          If subcond.Length > 0 Then newPropertyValue &= " WHERE " & subcond
          itemelem.SetAttribute("condition", "in")
          isSubquery = True
         End If
        Else
         itemelem.SetAttribute("condition", "skip")
        End If
       End If
      Else
       newPropertyValue = itemelem.InnerText
      End If
      ' Operators are compared in lower case, and a missing condition attribute means eq.
      proper_oper = LCase(itemelem.GetAttribute("condition"))
      If proper_oper.Length = 0 Then proper_oper = "eq"

      ' A foreign property is rewritten as a test on the type that owns the foreign property. A
      ' one-property Item query is built for that type, the method recurses on it, and the result
      ' becomes an in-subquery on the local alias column.
      If (propDataType = "foreign") Then
       Dim propByIdElement As XmlElement
       itemTypeName = propertyElement.GetAttribute("data_source")
       Dim propertyElement_source_id As String = propertyElement.GetAttribute("source_id")
       Dim foreignPropertyElement As XmlElement
       Dim foreignTypeElement As XmlElement
       Dim forTypeXpath As String
       Dim foreignAlias As String
       Dim forPropName As String
       Dim foreignPropName As String
       Dim forItemTypeName As String
       Dim forTypeName As String
       Dim forTypeTableName As String
       Dim forProp As IList
       Dim forDom As XmlDocument
       Dim sb As StringBuilder
       Dim forcondition As String

       forPropName = propertyElement.GetAttribute("foreign_property")
       ' The property is resolved by id through the cache and gives the alias name plus the source
       ' type. Its foreign_property id is then resolved on that type.
       propByIdElement = CCO.Cache.GetPropertyByIdFromCache(propertyElement_source_id, itemTypeName)
       foreignAlias = propByIdElement.GetAttribute("name")
       forItemTypeName = propByIdElement.GetAttribute("data_source")
       foreignPropertyElement = CCO.Cache.GetPropertyByIdFromCache(forItemTypeName, forPropName)
       foreignPropName = foreignPropertyElement.GetAttribute("name")
       forTypeName = foreignPropertyElement.GetAttribute("source_id")
       foreignTypeElement = Me.GetItemTypeFromCache(forTypeName, "id")
       forTypeTableName = InnDatabase.GetTableName(foreignTypeElement.GetAttribute("instance_data"))
       forTypeXpath = foreignTypeElement.GetAttribute("type")
       forProp = Me.GetPropertiesFromCache(forTypeName)
       forDom = CreateXMLDocument()
       sb = New StringBuilder
       sb.Append("<Item type='")
       sb.Append(forTypeXpath)
       sb.Append("'><")
       sb.Append(foreignPropName)
       sb.Append(" condition='")
       ' Both the operator and the value are XML-escaped, so quotes or angle brackets in them do
       ' not break the document loaded below.
       sb.Append(SecurityElement.Escape(proper_oper))
       sb.Append("'>")
       sb.Append(SecurityElement.Escape(newPropertyValue))
       sb.Append("</")
       sb.Append(foreignPropName)
       sb.Append(">")
       sb.Append("</Item>")
       forDom.LoadXml(sb.ToString)
       Dim itemnode As XmlElement = CType(forDom.SelectSingleNode("//Item"), XmlElement)
       forcondition = GetCondition(itemnode, forProp, "and", forTypeTableName)
       newPropertyValue = "SELECT id FROM " & forTypeTableName
       If forcondition.Length > 0 Then newPropertyValue &= " WHERE " & forcondition
       itemelem.SetAttribute("condition", "in")
       isSubquery = True
       proper_oper = "in"
       ' The column compared is the alias property, not the foreign property itself.
       propName = foreignAlias
      End If

      ' Dates are converted here for every operator except like, is and between, which handle
      ' dates themselves further down.
      If newPropertyValue.Length > 0 AndAlso propDataType = "date" AndAlso proper_oper <> "like" AndAlso _
      proper_oper <> "not like" AndAlso
      proper_oper <> "is" AndAlso
      proper_oper <> "is not" AndAlso
      proper_oper <> "between" AndAlso
      proper_oper <> "not between" Then 'parseToDate
       If (proper_oper = "in" OrElse proper_oper = "not in") Then
        Dim list() As String
        Dim i As Integer
        Dim data As Integer
        Dim val As String
        Dim upVal As String
        Dim sToDateExc As Exception
        ' For in and not in, each comma-separated entry is converted on its own. Entries
        ' containing CONVERT( or CAST(, checked case-insensitively, are kept verbatim as SQL
        ' expressions.
        list = newPropertyValue.Split(CChar(","))
        For i = 0 To list.Length - 1
         val = CStr(list.GetValue(i))
         upVal = val.ToUpper()
         data = upVal.IndexOf("CONVERT(")
         If data = -1 Then
          data = upVal.IndexOf("CAST(")
         End If
         If data = -1 Then
          Try
           list.SetValue(InnDatabase.ConvertDotNetDateToSqlDate(parseToDate(val, pattern)), i)
          Catch sToDateExc
           ' A value that cannot be parsed stops the request with alert code 3 and names both the
           ' value and the property.
           Me.SendErrorAndStop("Alert", 3, "Value " + val + " for " + propName + " is invalid (" + sToDateExc.Message + ")")
          End Try
         End If
        Next
        ' The capacity is only a starting size; the builder grows as needed.
        Dim resultStrBld As StringBuilder = New StringBuilder(list.Length * 42)
        resultStrBld.Append(list.GetValue(0))
        For i = 1 To list.Length - 1
         resultStrBld.Append(",")
         resultStrBld.Append(CStr(list.GetValue(i)))
        Next
        newPropertyValue = resultStrBld.ToString()
       Else
        Dim sToDateExc As Exception
        Try
         ' Single values are rewritten into the fixed text form dd MMM yyyy HH:mm:ss before the
         ' operator branches parse them again with the property pattern.
         newPropertyValue = parseFromDate(parseToDate(newPropertyValue, propertyElement.GetAttribute("pattern")), "dd MMM yyyy HH:mm:ss")
        Catch sToDateExc
         Me.SendErrorAndStop("Alert", 3, "Value " + newPropertyValue + " for " + propName + " is invalid (" + sToDateExc.Message + ")")
        End Try
       End If
      End If
      ' From this point propName is the qualified column, so every condition reads like
      ' a1.name='x'.
      propName = tableName + "." + propName
      If (proper_oper = "eq") Then
       If (the_Item_regex.IsMatch(propDataType)) Then
        newPropertyValue = Replace(newPropertyValue, "'", "''")
        subcondition = propName + "='" + newPropertyValue + "'"
       ElseIf (specialchar_prop_regex.IsMatch(propDataType)) Then
        newPropertyValue = Replace(newPropertyValue, "'", "''")
        subcondition = propName + " like '" + newPropertyValue + "'"
       ElseIf (num_prop_regex.IsMatch(propDataType)) Then
        Try
         If (propDataType = "integer") Then
          ' Convert.ToInt64 uses the current culture. Re-emitting the number with the invariant
          ' culture keeps a period as the decimal point in the SQL.
          Dim tmp As Long = Convert.ToInt64(newPropertyValue)
          newPropertyValue = tmp.ToString(CultureInfo.InvariantCulture)
         ElseIf (propDataType = "float") Then
          Dim tmp As Double = Convert.ToDouble(newPropertyValue)
          newPropertyValue = tmp.ToString(CultureInfo.InvariantCulture)
         ElseIf (propDataType = "decimal") Then
          Dim tmp As Decimal = Convert.ToDecimal(newPropertyValue)
          newPropertyValue = tmp.ToString(CultureInfo.InvariantCulture)
         End If
        Catch exep As Exception
         ' Unparseable numbers stop the request with alert code 44.
         Me.SendErrorAndStop("Alert", 44, "Value " + newPropertyValue + " for " + propName + " is invalid (" + exep.Message + ")")
        End Try
        subcondition = propName + "=" + newPropertyValue
       ElseIf (propDataType = "date") Then
        subcondition = String.Format("{0}={1}", propName, InnDatabase.ConvertDotNetDateToSqlDate(parseToDate(newPropertyValue, pattern)))
       Else
        ' Any other type, such as a date-less or unknown type, is inserted without quotes or
        ' escaping.
        subcondition = propName + "=" + newPropertyValue
       End If
      ElseIf (proper_oper = "between" OrElse proper_oper = "not between") Then
       If propDataType = "date" Then
        ' The first group takes the text before the last "and" and the second the text after the
        ' first. For example, "01/01/2020 and 02/01/2020" gives the two bounds, possibly with
        ' surrounding spaces.
        Dim sValueFrom As String = Regex.Match(newPropertyValue, "(.*) *and").Groups(1).ToString
        Dim sValueTo As String = Regex.Match(newPropertyValue, "and *(.*)").Groups(1).ToString
        subcondition = String.Format("{0} {1} {2} AND {3}",
           propName, proper_oper, InnDatabase.ConvertDotNetDateToSqlDate(parseToDate(sValueFrom, pattern)),
           InnDatabase.ConvertDotNetDateToSqlDate(parseToDate(sValueTo, pattern)))
       Else
        ' This splits on "and" surrounded by whitespace only where an even number of quotes
        ' follows, which means outside quoted literals. For example, "'x and y' and 'z'" gives "'x
        ' and y'" and "'z'". Exactly two parts are expected.
        Dim bParts As String() = Regex.Split(newPropertyValue, "\s+and\s+(?=(?:[^']*'[^']*')*[^']*$)", RegexOptions.IgnoreCase)
        subcondition = propName + " " + proper_oper + " " + FormatSqlValue(bParts(0), propDataType) + " AND " + FormatSqlValue(bParts(1), propDataType)
       End If
      ElseIf (proper_oper = "like" OrElse proper_oper = "not like") Then
       If (propDataType = "date") Then
        ' CONVERT styles 101 and 8 render the date as mm/dd/yyyy hh:mi:ss, so like patterns are
        ' matched against text such as 03/15/2021 14:05:00.
        propName = "convert(varchar(10)," + propName + ",101) + ' ' + convert(varchar(8)," + propName + ",8)"
       ElseIf (num_prop_regex.IsMatch(propDataType)) Then
        ' The culture's decimal separator is replaced with a period, so "1,5*" under a comma
        ' culture becomes "1.5%".
        newPropertyValue = newPropertyValue.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator)
       End If
       newPropertyValue = Replace(newPropertyValue, "*", "%")
       newPropertyValue = Replace(newPropertyValue, "'", "''")
       ' An underscore is escaped with the ESCAPE character declared below, so it matches
       ' literally. A star becomes the % wildcard, so "ab_*" gives like 'ab\_%'.
       newPropertyValue = Replace(newPropertyValue, "_", "\_")
       subcondition = propName + " " + proper_oper + " '" + newPropertyValue + "' ESCAPE '\'"
      ElseIf (proper_oper = "is") Then
       newPropertyValue = LCase(newPropertyValue)
       ' Only null and not null are accepted, in any case. Anything else becomes the always-false
       ' 1=0.
       If (newPropertyValue = "null" OrElse newPropertyValue = "not null") Then
        subcondition = propName + " is " + newPropertyValue
       Else
        subcondition = "1=0"
       End If
      ElseIf (proper_oper = "is null") Then
       subcondition = propName + " is null"
      ElseIf (proper_oper = "is not null") Then
       subcondition = propName + " is not null"
      ElseIf (proper_oper = "ne") Then
       If (the_Item_regex.IsMatch(propDataType)) Then
        newPropertyValue = Replace(newPropertyValue, "'", "''")
        subcondition = propName + "!='" + newPropertyValue + "'"
       ElseIf (specialchar_prop_regex.IsMatch(propDataType)) Then
        newPropertyValue = Replace(newPropertyValue, "'", "''")
        subcondition = propName + " not like '" + newPropertyValue + "'"
       ElseIf (propDataType = "date") Then
        subcondition = String.Format("{0}!={1}", propName, InnDatabase.ConvertDotNetDateToSqlDate(parseToDate(newPropertyValue, pattern)))
       Else
        subcondition = propName + "!=" + FormatSqlValue(newPropertyValue, propDataType)
       End If
      ElseIf (proper_oper = "lt" OrElse proper_oper = "le" OrElse proper_oper = "gt" OrElse proper_oper = "ge") Then
       Dim lcase_prop_oper As String
       ' lt, le, gt and ge map to <, <=, > and >=.
       If (proper_oper = "lt") Then
        lcase_prop_oper = "<"
       ElseIf (proper_oper = "le") Then
        lcase_prop_oper = "<="
       ElseIf (proper_oper = "gt") Then
        lcase_prop_oper = ">"
       ElseIf (proper_oper = "ge") Then
        lcase_prop_oper = ">="
       End If
       If (the_Item_regex.IsMatch(propDataType)) Then
        newPropertyValue = Replace(newPropertyValue, "'", "''")
        subcondition = propName + lcase_prop_oper + "'" + newPropertyValue + "'"
       ElseIf (specialchar_prop_regex.IsMatch(propDataType)) Then
        ' Text types compare a prefix of the column one character longer than the value. For the
        ' value abc, this gives SUBSTRING-style(col,1,4) < 'abc', using the function name supplied
        ' by sqlSubstring.
        subcondition = CCO.DB.sqlSubstring() + "(" + propName + ",1," + (newPropertyValue.Length + 1).ToString() + ")" + lcase_prop_oper + "'" + newPropertyValue.Replace("'", "''") + "'"
       ElseIf (propDataType = "date") Then
        subcondition = String.Format("{0} {1} {2}",
           propName, lcase_prop_oper, InnDatabase.ConvertDotNetDateToSqlDate(parseToDate(newPropertyValue, pattern)))
       Else
        subcondition = propName + lcase_prop_oper + FormatSqlValue(newPropertyValue, propDataType)
       End If
      ElseIf (proper_oper = "in" OrElse proper_oper = "not in") Then
       ' Literal lists are split on commas outside quotes, and each entry is formatted by type.
       ' For a string property, a,'b,c' becomes 'a','b,c'. Subqueries and already-converted dates
       ' are used as they are.
       If Not isSubquery AndAlso propDataType <> "date" Then newPropertyValue = String.Join(",", Array.ConvertAll(Regex.Split(newPropertyValue, ",(?=(?:[^']*'[^']*')*[^']*$)"), Function(v As String) FormatSqlValue(v, propDataType)))
       subcondition = propName + " " + proper_oper + " (" + newPropertyValue + ")"
      End If
     ElseIf (propDataType = "md5") Then
      ' md5 properties never match.
      subcondition = "1=0"
     End If
    End If
   End If

   ' Empty subconditions are skipped, so the separator never dangles. Two parts give "p1 and p2".
   If subcondition.Length > 0 Then
    If (condition.Length > 0) Then
     condition = condition + " " + sep
     condition = condition + " " + subcondition
    Else
     condition = subcondition
    End If
   End If
  Next
  ' The combined expression is parenthesised so that callers can embed it under not or and safely.
  If (condition.Length > 0) Then
   condition = "(" & condition & ")"
  End If
  Return condition
 End Function

 ''' <summary>
 ''' Turns one literal into SQL text. It trims the literal, strips one pair of enclosing quotes and
 ''' undoes doubled quotes, then emits a number for numeric types. For any other type it emits a
 ''' re-quoted string, so 'O''Brien' round-trips to 'O''Brien'. Non-numeric text for a numeric type
 ''' throws from Convert.
 ''' </summary>
 Private Function FormatSqlValue(ByVal value As String, ByVal propDataType As String) As String
  value = Trim(value)
  If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then value = value.Substring(1, value.Length - 2).Replace("''", "'")
  If (propDataType = "integer") Then Return Convert.ToInt64(value).ToString(CultureInfo.InvariantCulture)
  If (propDataType = "float") Then Return Convert.ToDouble(value).ToString(CultureInfo.InvariantCulture)
  If (propDataType = "decimal") Then Return Convert.ToDecimal(value).ToString(CultureInfo.InvariantCulture)
  Return "'" + Replace(value, "'", "''") + "'"
 End Function


 ''' <summary>
 ''' Runs a criteria search and returns the matching ids as a comma-separated list. It returns an
 ''' empty string when HasFault reports an error on responseDom.
 ''' </summary>
 Public Function GetItemByCriteria(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument) As String
  Dim result As String = ""
  Dim inDom, outDom As XmlDocument
  Dim counter As Short
  Dim select_result As String = ""

  inDom = CreateXMLDocument()
  outDom = CreateXMLDocument()
  counter = 0

  Dim sql As New StringBuilder
  Dim where As String = ""
  ' Only the first Item in itemDom is searched, and it is copied into a private document because
  ' GetItemByCriteriaEx reloads inDom as it recurses.
  inDom.AppendChild(inDom.ImportNode(itemDom.SelectSingleNode("//Item"), True))

  ' counter starts at 0, so this call is the top level and the one that runs the final select.
  GetItemByCriteriaEx(inDom, outDom, sql, where, counter, Nothing, select_result, "", "")

  If (Not Me.HasFault(responseDom, True)) Then
   result = select_result
  End If
  Return result
 End Function


 ' this proc handles recursive calls from "GetItemByCriteria" proc
 Public Function GetItemByCriteriaEx(ByRef inDom As XmlDocument, _
     ByRef outDom As XmlDocument, _
     ByRef sql As StringBuilder, _
     ByRef where As String, _
     ByRef counter As Short, _
     ByVal parent_num As Short, _
     ByRef result As String, _
     ByVal node_name1 As String, _
     ByVal node_name2 As String) As Boolean

  ' hasError is never set to True, so this function returns False even after it writes an error to
  ' outDom.
  Dim hasError As Boolean = False

  Dim new_num As Short
  ' new_num is the alias number of this level, for example 1 for a1 at the top. It is passed as
  ' parent_num to the nested calls.
  new_num = counter + 1

  Dim db As InnovatorDatabase
  db = InnDatabase

  'fetch item
  Dim itemElement As XmlElement = CType(inDom.SelectSingleNode("//Item"), XmlElement)

  Dim tableName As String
  Dim itemTypeName As String = itemElement.GetAttribute("type")
  Dim typeID As String = itemElement.GetAttribute("typeId")
  Dim sqlCondition As String

  'add item's id if any to the criteria
  Dim id As String = itemElement.GetAttribute("id")
  ' An id attribute becomes an ordinary id criterion, so GetCondition filters on it.
  If (id.Length > 0) Then
   Me.SetItemProperty(itemElement, "id", id)
  End If

  'fetch item type name
  If itemTypeName.Length > 0 Then
   ' The type name takes precedence over typeId. Both branches normalise typeID and itemTypeName
   ' from the cached ItemType.
   Dim itemTypeElement As XmlElement = Me.GetItemTypeFromCache(itemTypeName, "name")
   If (itemTypeElement Is Nothing) Then
    Dim errText As String = CCO.ErrorLookup.Lookup("GetItemByCriteriaEx_SpecificItemTypeNotFound", itemTypeName)
    Me.SetErrorMessage(outDom, 1, errText, "GetItemTypeFromCache of " & itemTypeName & " returned Nothing")
    Return hasError
   Else
    tableName = InnDatabase.GetTableName(itemTypeElement.GetAttribute("instance_data"))
    typeID = itemTypeElement.GetAttribute("id")
    itemTypeName = itemTypeElement.GetAttribute("name")
   End If
  ElseIf typeID.Length > 0 Then
   Dim errText As String
   Dim itemTypeElement As XmlElement = Me.GetItemTypeFromCache(typeID, "id")
   If (itemTypeElement Is Nothing) Then
    errText = CCO.ErrorLookup.Lookup("GetItemByCriteriaEx_ItemTypeWithIDNotFound", typeID)
    Me.SetErrorMessage(outDom, 2, errText, "GetItemTypeFromCache of " & typeID & " returned Nothing")
    Return hasError
   Else
    tableName = InnDatabase.GetTableName(itemTypeElement.GetAttribute("instance_data"))
    typeID = itemTypeElement.GetAttribute("id")
    itemTypeName = itemTypeElement.GetAttribute("name")
   End If
  Else
   ' With neither a type nor a typeId there is nothing to query, so error 3 is written.
   Dim errText As String = CCO.ErrorLookup.Lookup("GetItemByCriteriaEx_TypeNotSpecified")
   Me.SetErrorMessage(outDom, 3, errText, "Type of item expected")
   Return hasError
  End If

  Dim props As IList = Me.GetPropertiesFromCache(typeID)
  ' The alias a(counter+1) matches the alias given to this table in the FROM clause below.
  sqlCondition = Me.GetCondition(itemElement, props, "and", "a" + (counter + 1).ToString())
  If (sqlCondition.Length > 0) Then
   ' Conditions from every level are ANDed into the shared where string, so all nested criteria
   ' must hold together.
   If where.Length = 0 Then
    where = " where (" & sqlCondition & ") "
   Else
    where = where & " and (" & sqlCondition & ") "
   End If
  End If

  ' The first table starts the FROM list. Every later one is joined to its parent alias. For
  ' example, a property join gives a1.owner=a2.id and a relationship join gives
  ' a1.id=a3.source_id.
  If counter = 0 Then
   sql.Append(tableName)
   sql.Append(" a")
   sql.Append((counter + 1).ToString())
  Else
   sql.Append(" FULL OUTER JOIN ")
   sql.Append(tableName)
   sql.Append(" a")
   sql.Append((counter + 1).ToString())
   sql.Append(" ON a")
   sql.Append(parent_num.ToString())
   sql.Append(".")
   sql.Append(node_name1)
   sql.Append("=a")
   sql.Append((counter + 1).ToString())
   sql.Append(".")
   sql.Append(node_name2)
  End If

  ' counter is shared by reference across the recursion, so each table gets a distinct alias
  ' number in visit order.
  counter = counter + 1
  Dim mainProps As XmlNodeList = itemElement.SelectNodes("./*")
  Dim fetchedProperty As XmlElement
  Dim property0 As XmlElement
  Dim where_item_subquery As String
  For Each property0 In mainProps
   'determine proper name
   If property0.NodeType = XmlNodeType.Element Then
    fetchedProperty = Me.GetPropertyFromCache(typeID, property0.LocalName)
    If Not IsNothing(fetchedProperty) Then
     If fetchedProperty.GetAttribute("data_type") = "item" Then
      ' Only a nested Item that is not marked isCriteria="0" turns an item property into a join.
      Dim newItemElement As XmlElement = CType(property0.SelectSingleNode("Item[(not(@isCriteria) or @isCriteria!='0')]"), XmlElement)
      If (Not (IsNothing(newItemElement))) Then
       ' This looks up the name of the type the property points to, through PROPERTY.data_source,
       ' so that the nested Item can be resolved by name in the recursive call.
       where_item_subquery = " SELECT name FROM " & InnDatabase.GetTableName("ITEMTYPE") & " WHERE " & _
          "id=(" & _
          "   SELECT data_source FROM " & InnDatabase.GetTableName("PROPERTY") & "   WHERE name='" & property0.LocalName & "' AND source_id='" & typeID & "')"
       Dim itemTypeDataSet As InnovatorDataSet = db.ExecuteSelect(where_item_subquery)
       If Not itemTypeDataSet.Eof Then
        newItemElement.SetAttribute("type", CStr(itemTypeDataSet(0)))
        ' inDom is replaced by the nested Item so that the recursive call's //Item lookup finds
        ' it. The parent element is still used for the rest of this loop.
        inDom.LoadXml(newItemElement.OuterXml)
        ' The join compares this level's column named after the property with the child's id.
        GetItemByCriteriaEx(inDom, outDom, sql, where, counter, new_num, result, property0.LocalName, "id")
       Else
        Dim errText As String = CCO.ErrorLookup.Lookup("GetItemByCriteriaEx_InternalError")
        Me.SetErrorMessage(outDom, 4, errText, "Node " & property0.LocalName & " contains incorrect item to search for")
        Return hasError
       End If
      End If
     End If
    End If
   End If
  Next

  ' Only relationship Items with action get that are not marked isCriteria="0" add joins. Each is
  ' joined by the parent id to its source_id.
  Dim itemsWithConditions As XmlNodeList = itemElement.SelectNodes("Relationships/Item[@action='get' and (not(@isCriteria) or @isCriteria!='0')]")
  Dim item2 As XmlElement
  If (itemsWithConditions.Count > 0) Then
   For Each item2 In itemsWithConditions
    inDom.LoadXml(item2.OuterXml)
    GetItemByCriteriaEx(inDom, outDom, sql, where, counter, new_num, result, "id", "source_id")
   Next
  End If

  ' Only the top-level call composes and runs the query, after every nested call has added its
  ' tables and conditions.
  If (new_num = 1) Then
   ' we are done
   'compose sql statement
   Dim sql_statement As String
   ' distinct collapses the duplicate a1 rows that the joins to several related rows produce.
   sql_statement = "select distinct a1.id from " & sql.ToString & " "
   If (where.Length > 0) Then
    sql_statement += where
   End If

   Dim rowDs As InnovatorDataSet
   rowDs = db.ExecuteSelect(sql_statement)
   ' A non-empty result on entry acts as a filter. Only returned ids that occur as text inside it
   ' are kept.
   If (result.Length > 0) Then
    Dim selectedList As String = ""
    Do While (Not rowDs.Eof)
     Dim idStr As String
     If (rowDs.IsNull(0)) Then
      idStr = ""
     Else
      idStr = rowDs(0).ToString
     End If
     ' The check is a substring search on the incoming list, not an exact match on list entries.
     If ((idStr.Length > 0) AndAlso (Not result.IndexOf(idStr) = -1)) Then
      selectedList = selectedList & idStr & ","
     End If
     rowDs.MoveNext()
    Loop
    ' The trailing comma is removed, so rows X and Y give "X,Y". No match gives an empty string.
    result = selectedList
    If (result.Length > 0) Then
     result = result.Substring(0, result.Length - 1)
    End If
   Else
    ' Without a prior list, every non-null id is returned, again comma-separated.
    Do While (Not rowDs.Eof)
     If (Not rowDs.IsNull(0)) Then
      result &= rowDs(0).ToString & ","
     End If
     rowDs.MoveNext()
    Loop
    If result.Length > 0 Then
     result = result.Substring(0, result.Length - 1)
    End If
   End If
  End If
  Return hasError
 End Function

 ''' <summary>
 ''' Public entry point that passes both documents to GetItemLastVersion unchanged.
 ''' </summary>
 Public Sub Invoke_GetItemLastVersion(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
  Me.GetItemLastVersion(itemDom, responseDom)
 End Sub
End Class
