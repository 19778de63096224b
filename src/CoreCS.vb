Imports Aras.Server.Core
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.SessionState
Imports System.Xml

Namespace Global.Aras.Server.CoreCS

    ''' <summary>What CoreCS calls back into the server for: the item types' server events.</summary>
    Public Interface IArasCoreCallback
        ''' <summary>
        ''' Process calls this with onAfterGet and the finished answer's root element, and keeps
        ''' what comes back only if it holds a Fault or a Result Item.
        ''' </summary>
        Function ExecuteServerEventForValue(ByVal inDom As XmlElement, ByVal typeID As String, ByVal eventName As String) As XmlDocument
        ''' <summary>
        ''' Process calls this with onBeforeGet on the request Item and expects a refusal to arrive
        ''' as a thrown Fault, which it answers with faultcode 3.
        ''' </summary>
        Sub ExecuteServerEventForEffect(ByRef inDom As XmlElement, ByVal typeID As String, ByVal eventType As String)
    End Interface

    ''' <summary>A server event answered with a Fault; FaultDom holds the answer.</summary>
    Public Class Fault
        Inherits Exception
        Public ReadOnly FaultDom As XmlDocument
        Public Sub New(ByVal faultDom As XmlDocument)
            ' The message is the faultstring text, so faultDom must contain a faultstring element;
            ' Process also reads its detail element.
            MyBase.New(faultDom.SelectSingleNode("//faultstring").InnerText)
            Me.FaultDom = faultDom
        End Sub
    End Class

    Public Class SQLServerDatabase
        ''' <summary>
        ''' Shared, so one setting serves every request in the process. InitDatabase must run before
        ''' Process, which opens each connection from it.
        ''' </summary>
        Friend Shared Connection As XmlElement

        ''' <summary>Keeps the DB-Connection settings the experimental get reads from.</summary>
        Public Shared Sub InitDatabase(ByVal dbConnection As XmlElement)
            Connection = dbConnection
        End Sub
    End Class

    ''' <summary>
    ''' The experimental get: answers one AML get (type, id, where, property criteria, select, orderBy) from the
    ''' item's table as ITEMTYPE/PROPERTY describe it, on its own connection from the kept DB-Connection settings,
    ''' keeps the rows the session's user and identities may get (the permission function, can_get; Super User
    ''' sees all), fires onBeforeGet/onAfterGet through the callback and writes the SOAP envelope to the writer.
    ''' A get holding more than that (nested Item criteria, and/or/not, Relationships) the standard get answers.
    ''' </summary>
    Public Class Request
        ''' <summary>
        ''' Keys are AML condition names, matched without regard to case. Each maps to the SQL
        ''' operator placed before one parameter.
        ''' </summary>
        Private Shared ReadOnly Conditions As New Hashtable(StringComparer.OrdinalIgnoreCase) From {
            {"eq", "="}, {"ne", "<>"}, {"lt", "<"}, {"gt", ">"}, {"le", "<="}, {"ge", ">="}, {"like", "LIKE"}, {"not like", "NOT LIKE"}}

        Public Shared Sub Process(ByVal aml As XmlNode, ByVal writer As TextWriter, ByVal callback As IArasCoreCallback)
            Dim item As XmlElement = TryCast(aml, XmlElement)
            ' When aml is not itself an Item element, the first Item anywhere in its document is
            ' used.
            If item Is Nothing OrElse item.LocalName <> "Item" Then item = CType(aml.SelectSingleNode("//Item"), XmlElement)
            ' Any grandchild element, such as an Item inside a property or under Relationships,
            ' hands the whole owner document to the standard get, whose answer is written as is.
            If item.SelectSingleNode("*/*") IsNot Nothing Then
                Dim CCO As CallContext = callback, plain As XmlDocument = CCO.XML.CreateXMLDocument()
                CCO.GetItem.ProcessGetItem(item.OwnerDocument, plain)
                plain.Save(writer)
                Return
            End If
            Dim typeName As String = item.GetAttribute("type")
            Dim answer As New XmlDocument()
            Dim conn As New InnovatorSQLServerDatabase(SQLServerDatabase.Connection)
            ' Opened before Try, so the Finally closes it on every later return, on each fault
            ' path and when an exception other than Fault escapes.
            conn.OpenConnection()
            Try
                Dim typeRow As Hashtable = Rows(conn, "SELECT id, instance_data FROM [ITEMTYPE] WHERE name=@p0", typeName).FirstOrDefault()
                If typeRow Is Nothing Then
                    ' For an unknown type the answer is faultcode 1, and onBeforeGet is never
                    ' fired.
                    WriteFault(answer, "1", "ItemType " & typeName & " not found", "ItemType " & typeName & " not found", writer)
                    Return
                End If
                Dim typeId As String = CStr(typeRow("id"))
                Try
                    callback.ExecuteServerEventForEffect(item, typeId, "onBeforeGet")
                Catch f As Fault
                    WriteFault(answer, "3", f.Message, f.FaultDom.SelectSingleNode("//detail").InnerText, writer)
                    Return
                End Try

                Dim props As New Dictionary(Of String, Hashtable)(StringComparer.OrdinalIgnoreCase)
                ' Properties are keyed by name without regard to case; a later row with the same
                ' name replaces an earlier one.
                For Each prop As Hashtable In Rows(conn, "SELECT name, data_type, data_source, pattern FROM [PROPERTY] WHERE source_id=@p0", typeId)
                    props(CStr(prop("name"))) = prop
                Next
                Dim table As String = "[" & CStr(typeRow("instance_data")) & "]"
                Dim columns As New List(Of String)
                ' Parenthesized sub-selects are removed before splitting. For example,
                ' select="name, created_by_id(keyed_name), foo" yields name and created_by_id,
                ' lowercased; foo is dropped unless it is a property, and repeats are kept once.
                For Each name As String In Regex.Replace(item.GetAttribute("select"), "\([^)]*\)", "").Split(","c)
                    If props.ContainsKey(Trim(name)) AndAlso Not columns.Contains(LCase(Trim(name))) Then columns.Add(LCase(Trim(name)))
                Next
                ' An empty select, or one naming no known property, returns every property of the
                ' type.
                If columns.Count = 0 Then columns.AddRange(props.Keys.Select(Function(n) LCase(n)))
                ' id is always selected and placed first, since each answer Item takes its id
                ' attribute from it.
                If Not columns.Contains("id") Then columns.Insert(0, "id")

                ' A value's index in this list is its parameter number: each Add is followed by
                ' @p(values.Count - 1).
                Dim values As New List(Of Object)
                Dim where As New List(Of String)
                If item.GetAttribute("id") <> "" Then
                    values.Add(item.GetAttribute("id"))
                    where.Add(table & ".id=@p" & (values.Count - 1))
                End If
                ' The where attribute is added as given, inside parentheses, and ANDed with the
                ' other criteria.
                If item.GetAttribute("where") <> "" Then where.Add("(" & item.GetAttribute("where") & ")")
                For Each criteria As XmlElement In item.SelectNodes("*")
                    ' A child element that does not name a property of the type adds no criterion.
                    If Not props.ContainsKey(criteria.LocalName) Then Continue For
                    Dim condition As String = LCase(criteria.GetAttribute("condition"))
                    If condition = "" Then condition = "eq"
                    ' condition="is" with text null or NOT NULL becomes "is null" or "is not
                    ' null". Any other "is" text adds 1=0, so nothing matches.
                    If condition = "is" AndAlso Regex.IsMatch(criteria.InnerText, "^(not )?null$", RegexOptions.IgnoreCase) Then condition = "is " & LCase(criteria.InnerText)
                    If condition = "is null" OrElse condition = "is not null" Then
                        where.Add(table & "." & criteria.LocalName & " " & condition)
                    ElseIf condition = "is" Then
                        where.Add("1=0")
                    ElseIf Conditions.ContainsKey(condition) Then
                        ' Only like and not like turn * wildcards into %, so "AB*" becomes "AB%".
                        values.Add(If(condition.EndsWith("like"), criteria.InnerText.Replace("*", "%"), criteria.InnerText))
                        where.Add(table & "." & criteria.LocalName & " " & CStr(Conditions(condition)) & " @p" & (values.Count - 1))
                    ElseIf condition.EndsWith("in") OrElse condition.EndsWith("between") Then
                        ' the list 'a','b' or the range a and b, each value a parameter
                        Dim list As New List(Of String)
                        ' The text is split on commas for in and not in, or on "and" for between
                        ' and not between. A split happens only where the lookahead sees an even
                        ' number of quotes to the end, that is, outside quoted text, so 'a','b,c'
                        ' gives 'a' and 'b,c'.
                        For Each text As String In Regex.Split(criteria.InnerText, If(condition.EndsWith("in"), ",", "\s+and\s+") & "(?=(?:[^']*'[^']*')*[^']*$)", RegexOptions.IgnoreCase)
                            ' Surrounding quotes are stripped and doubled quotes become one, so
                            ' 'it''s' becomes the parameter it's.
                            values.Add(Regex.Replace(Trim(text), "^'(.*)'$", "$1").Replace("''", "'"))
                            list.Add("@p" & (values.Count - 1))
                        Next
                        ' For example, between with "1 and 5" gives "col BETWEEN @p0 AND @p1", and
                        ' in with two values gives "col IN (@p0,@p1)". A condition matching no
                        ' branch adds nothing.
                        where.Add(table & "." & criteria.LocalName & " " & UCase(condition) & If(condition.EndsWith("in"), " (" & String.Join(",", list) & ")", " " & String.Join(" AND ", list)))
                    End If
                Next
                Dim session As HttpSessionState = HttpContext.Current.Session
                ' Quotes are removed from the session's identity list so it can be compared ID by
                ' ID and passed as one parameter.
                Dim identities As String = CStr(session("identityList")).Replace("'", "")
                Dim root As Hashtable = Rows(conn, "SELECT id FROM [IDENTITY] WHERE name=@p0", "Super User").FirstOrDefault()
                ' Wrapping both sides in commas matches whole IDs only. A list holding the Super
                ' User identity skips the permission filter; if that identity row is missing,
                ' every user gets the filter.
                If root Is Nothing OrElse Not ("," & identities & ",").Contains("," & CStr(root("id")) & ",") Then
                    values.Add(identities)
                    values.Add(CStr(session("arasIP")))
                    values.Add(CStr(session("arasUSERID")))
                    ' The three values just added are the last three parameters, numbered Count-3,
                    ' Count-2 and Count-1. A row is kept when the permission function returns more
                    ' than 0 for can_get.
                    where.Add(String.Format("{0}('can_get',{1}.id,{1}.permission_id,{1}.created_by_id,{1}.managed_by_id,{1}.owned_by_id,@p{2},@p{3},@p{4})>0",
                                            InnovatorDatabase.PermissionsFunction.FullName, table, values.Count - 3, values.Count - 2, values.Count - 1))
                End If
                Dim sql As String = "SELECT " & String.Join(",", columns.Select(Function(n) table & "." & n)) & " FROM " & table
                If where.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", where)
                ' orderBy wins over order_by. Only entries that are exact property names are kept,
                ' so "name DESC" is dropped while "name" is used.
                Dim order As String() = If(item.GetAttribute("orderBy") <> "", item.GetAttribute("orderBy"), item.GetAttribute("order_by")).Split(","c).Select(Function(n) Trim(n)).Where(Function(n) props.ContainsKey(n)).ToArray()
                If order.Length > 0 Then sql &= " ORDER BY " & String.Join(",", order)
                Dim found As List(Of Hashtable) = Rows(conn, sql, values.ToArray())
                If found.Count = 0 Then
                    ' A query with no rows is answered as faultcode 0, with the request Item
                    ' quoted in faultstring.
                    WriteFault(answer, "0", "GetItemEx: No items of type '" & typeName & "' found using the criteria: " & vbCrLf & item.OuterXml & vbCrLf, "No items of type " & typeName & " found.", writer)
                    Return
                End If

                ' the ItemType (name, instance_data) of each item property's data_source, for its keyed_name
                Dim sources As New Dictionary(Of String, Hashtable)
                ' One ITEMTYPE lookup is made per selected item-typed property and shared by all
                ' rows. An unknown data_source stores Nothing, which the row loop checks.
                For Each name As String In columns
                    If CStr(props(name)("data_type")) = "item" AndAlso Not IsDBNull(props(name)("data_source")) Then
                        sources(name) = Rows(conn, "SELECT name, instance_data FROM [ITEMTYPE] WHERE id=@p0", CStr(props(name)("data_source"))).FirstOrDefault()
                    End If
                Next
                Dim result As XmlElement = Body(answer).AppendChild(answer.CreateElement("Result"))
                For Each row As Hashtable In found
                    Dim node As XmlElement = result.AppendChild(answer.CreateElement("Item"))
                    node.SetAttribute("type", typeName)
                    node.SetAttribute("typeId", typeId)
                    node.SetAttribute("id", CStr(row("id")))
                    node.SetAttribute("page", "1")
                    node.SetAttribute("pagemax", "1")
                    ' All rows go out as one page, and itemmax is the row count.
                    node.SetAttribute("itemmax", found.Count.ToString())
                    For Each name As String In columns
                        ' A NULL column gets no element at all.
                        If IsDBNull(row(name)) Then Continue For
                        Dim prop As Hashtable = props(name)
                        Dim value As XmlElement = node.AppendChild(answer.CreateElement(name))
                        Select Case CStr(prop("data_type"))
                            ' Dates are formatted with the property's pattern, or with an empty
                            ' pattern when it has none. Float and decimal use round-trip format,
                            ' so no digits are lost.
                            Case "date" : value.InnerText = ModuleParseToDate.parseFromDate(CDate(row(name)), If(IsDBNull(prop("pattern")), "", CStr(prop("pattern"))))
                            Case "float", "decimal" : value.InnerText = CType(row(name), Double).ToString("R")
                            Case Else : value.InnerText = CStr(row(name))
                        End Select
                        If sources.ContainsKey(name) Then
                            Dim source As Hashtable = sources(name)
                            If source IsNot Nothing Then
                                ' One keyed_name query is made per item-typed value per row; when
                                ' it finds nothing, the type attribute is still set.
                                Dim keyed As Hashtable = Rows(conn, "SELECT keyed_name FROM [" & CStr(source("instance_data")) & "] WHERE id=@p0", value.InnerText).FirstOrDefault()
                                If keyed IsNot Nothing AndAlso Not IsDBNull(keyed("keyed_name")) Then value.SetAttribute("keyed_name", CStr(keyed("keyed_name")))
                                value.SetAttribute("type", CStr(source("name")))
                            End If
                        End If
                    Next
                Next
                Dim after As XmlDocument = callback.ExecuteServerEventForValue(answer.DocumentElement, typeId, "onAfterGet")
                ' An onAfterGet answer without a Fault or Result Item leaves the built answer in
                ' place.
                If after.SelectSingleNode("//Fault|/Envelope/Body/Result/Item") IsNot Nothing Then answer = after
                answer.Save(writer)
            Finally
                conn.CloseConnection()
            End Try
        End Sub

        Private Shared Function Body(ByVal answer As XmlDocument) As XmlElement
            ' This appends to the document itself, so answer must still be empty; a second call
            ' would add a second root element and throw. Each path in Process calls Body or
            ' WriteFault once.
            Dim envelope As XmlElement = answer.AppendChild(answer.CreateElement("Envelope"))
            envelope.SetAttribute("xmlns:xsd", "http://www.w3.org/2001/XMLSchema")
            Return envelope.AppendChild(answer.CreateElement("Body"))
        End Function

        Private Shared Sub WriteFault(ByVal answer As XmlDocument, ByVal code As String, ByVal faultstring As String, ByVal detail As String, ByVal writer As TextWriter)
            Dim fault As XmlElement = Body(answer).AppendChild(answer.CreateElement("Fault"))
            fault.AppendChild(answer.CreateElement("faultcode")).InnerText = code
            fault.AppendChild(answer.CreateElement("faultstring")).InnerText = faultstring
            fault.AppendChild(answer.CreateElement("detail")).InnerText = detail
            ' Each fault carries faultcode, faultstring, detail and an empty faultactor, in that
            ' order, and is written to the writer at once.
            fault.AppendChild(answer.CreateElement("faultactor"))
            answer.Save(writer)
        End Sub

        ''' <summary>The rows of a query whose values are the parameters @p0, @p1, ...; columns by name.</summary>
        Private Shared Function Rows(ByVal conn As InnovatorDatabase, ByVal sql As String, ByVal ParamArray values As Object()) As List(Of Hashtable)
            Dim params As New Hashtable
            For i As Integer = 0 To values.Length - 1
                ' Parameters are named by position: Rows(conn, sql, "Part", "x") binds @p0 to
                ' "Part" and @p1 to "x".
                params("@p" & i) = values(i)
            Next
            Dim rs As InnovatorDataSet = conn.ExecuteSelect(sql, params)
            Dim list As New List(Of Hashtable)
            While Not rs.Eof
                ' Case-insensitive keys let callers read row("ID") and row("id") alike.
                Dim row As New Hashtable(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To rs.FieldCount - 1
                    row(rs.GetName(i)) = rs(i)
                Next
                list.Add(row)
                rs.MoveNext()
            End While
            ' All rows are copied out before the data set is closed, so the returned list stays
            ' usable.
            rs.Close()
            Return list
        End Function
    End Class

End Namespace
