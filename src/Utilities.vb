Imports System.Xml
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net

''' <summary>
''' Utilities is a single class of server helpers on top of CCProxy. It covers GUID generation,
''' raising errors with a rollback first, keyed-name and revision computation, editing CSS blocks,
''' generating forms and views from item type properties, applying updates, logging to files, and
''' ApplySoapAction, which routes a SOAP action name to its handler. Many handlers take an input
''' XmlDocument and write either a result or a fault into an output XmlDocument. The
''' SendErrorAndStop family instead rolls back and throws.
''' </summary>
Public Class Utilities
    Inherits CCProxy

    ''' <summary>
    ''' Reserved-word regex that IsPropertyNameValid builds on first use and keeps for the life of
    ''' this instance, so reserved_words.txt is read at most once per instance.
    ''' </summary>
    Private sysNotValidPropertyNames As Regex

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub New(ByRef callContext As CallContext)
        ' Passes the call context to the CCProxy base; the lazily built fields of this class all
        ' start as Nothing.
        MyBase.New(callContext)
    End Sub


    '////////////////////////////////////////////////////////////////////////////////////////////////
    ' does not need or pass an xmlDocument
    Friend Function NewID() As String
        ' Format "N" gives the 32 hex digits with no hyphens or braces, and ToUpper makes the
        ' letters uppercase, so every id returned here has the same 32-character uppercase form.
        NewID = System.Guid.NewGuid.ToString("N").ToUpper()
        ' The function's own name holds the result, so the value logged here is exactly the value
        ' returned.
        CCO.Startup.debuglog("NewID", NewID)
    End Function
    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub GenerateNewGUID(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        ' inDom is not read; the reply is one <id> element holding a single NewID value, placed
        ' under the element that CCO.XML.MakeBorders returns for outDom.
        Dim idn As XmlElement
        idn = CCO.XML.MakeBorders(outDom)
        With idn
            .AppendChild(outDom.CreateElement("id")).InnerText = NewID()
        End With
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Friend Sub GenerateNewGUIDEx(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        ' The count comes from the quantity attribute of the first Item anywhere in the request;
        ' with no such attribute the call ends with error code 1 in outDom.
        Dim quantityAttr As XmlAttribute = inDom.SelectSingleNode("//Item/@quantity")
        If quantityAttr Is Nothing Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("GenerateNewGUIDEx_InternalError")
            SetErrorMessage(outDom, 1, errorDetail, "Utilities: GenerateNewGUIDEx: No quantity attribute specified")
            Return
        End If

        Dim quantityString As String = quantityAttr.InnerText
        Dim quantity As Long
        ' CLng throws on non-numeric text, and mapping that to -1 sends bad text into the same
        ' error branch as a negative number; CLng also rounds fractions, so "2.6" is taken as 3.
        Try
            quantity = CLng(quantityString)
        Catch ex As Exception
            quantity = -1
        End Try

        ' Zero passes this check and yields an empty <ids> element.
        If quantity < 0 Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("GenerateNewGUIDEx_InternalError")
            SetErrorMessage(outDom, 1, errorDetail, "Utilities: GenerateNewGUIDEx: Wrong quantity specified (" & quantityString & ")")
            Return
        End If

        Dim s As New System.Text.StringBuilder()

        ' Ids are joined with ";": the first is appended here and the loop from 2 adds each
        ' further id after a separator, so quantity 3 gives "A;B;C" with no leading or trailing
        ' ";", and quantity 1 skips the loop because 2 To 1 runs zero times.
        If quantity > 0 Then
            s.Append(NewID())
        End If

        Dim i As Long
        For i = 2 To quantity
            s.Append(";")
            s.Append(NewID())
        Next

        Dim idn As XmlElement
        ' Same response shape as GenerateNewGUID, but the element is named ids and holds the
        ' joined list.
        idn = CCO.XML.MakeBorders(outDom)
        With idn
            .AppendChild(outDom.CreateElement("ids")).InnerText = s.ToString()
        End With

    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub ServerErrorTest(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Chooses a failure mode from the error property of the request item; both sides pass
        ' through UCase, so the test names match in any letter case.
        Dim Item As XmlElement = GetRequestItem(inDom)
        Dim xError As String = GetItemProperty(Item, "error")
        Select Case UCase(xError)
            Case UCase("SendErrorAndStop")
                ' Rolls back and throws at once, so outDom is never written on this path.
                SendErrorAndStop("Alert", 999, "testing SendErrorAndStop")
            Case UCase("divide-by-zero")
                ' sin²(v)+cos²(v) is 1 for any v, and CInt rounds any floating error back to 1, so
                ' i is 1000 and i-1000 is 0; 1/0 with the / operator gives a Double infinity, and
                ' CInt of infinity throws OverflowException, so the message below is not reached.
                Dim v As Double: v = Rnd() / 0.007297351
                Dim sq As Double: sq = Math.Sin(v) * Math.Sin(v) + Math.Cos(v) * Math.Cos(v)
                Dim i As Integer: i = CInt(sq) * 1000
                Dim d As Integer: d = CInt(1 / (i - 1000))
                Dim ss As String: ss = CStr(d)
                SendErrorAndStop("Alert", 999, "You should never get here: " & ss)
            Case UCase("infinite-loop")
                Dim I As Long
                Dim J As Long
                Dim X As Long
                For I = 1 To 999999
                    For J = 1 To 999999
                        X = 1000000 * I - 999999 * J
                        If X = 0 Then
                            Call SendErrorAndStop("Alert", 999, "Diophantine " & I.ToString & " " & J.ToString)
                        End If
                    Next
                Next
                Dim errorDetail As String = CCO.ErrorLookup.Lookup("ServerErrorTest_InternalError")
                SetErrorMessage(outDom, 1, errorDetail, "Utilities: ServerErrorTest: That took a long time")
            Case Else
                ' An unrecognised test name becomes error code 1 with the name echoed in the
                ' message.
                Dim errorDetail As String = CCO.ErrorLookup.Lookup("ServerErrorTest_InternalError")
                SetErrorMessage(outDom, 1, errorDetail, "Utilities: ServerErrorTest: Unknown error test: " & xError)
        End Select
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub SendErrorAndStop(ByRef errorActor As String, ByVal errorNumber As Long, ByRef errorMessage As String)
        ' The actor, number and message are traced first, so the call leaves a record even though
        ' control then leaves by exception.
        CCO.Context.Trace.Write("SendErrorAndStop", errorActor & " " & CStr(errorNumber) & ":" & errorMessage)

        ' Before calling SendErrorAndStop_internal() we roll back Transactions...
        Me.RollbackTransactions()

        ' The rollback runs before the throw so cache and database work is undone first; if the
        ' rollback itself fails, RollbackTransactions throws through SendErrorAndStop2 with the
        ' rollback error text, and this call's own message is never thrown.
        SendErrorAndStop_internal(errorActor, errorNumber, errorMessage)

    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    ' An extra procedure is needed for calling from RollbackTransactions to avoid recursion
    Public Sub SendErrorAndStop2(ByRef errorActor As String, ByVal errorNumber As Long, ByRef errorMessage As String)
        ' Same trace-and-throw as SendErrorAndStop but with no rollback, so a failure reported
        ' from inside RollbackTransactions cannot start another rollback.
        CCO.Context.Trace.Write("SendErrorAndStop2", errorActor & " " & CStr(errorNumber) & ":" & errorMessage)

        SendErrorAndStop_internal(errorActor, errorNumber, errorMessage)

    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub SetErrorMessageFromInnovatorException(ByVal xmlDom As XmlDocument, ByVal ie As InnovatorException)

        ' With no document there is nowhere to write the fault, so the call does nothing.
        If IsNothing(xmlDom) Then
            Return
        End If

        ' Builds a Fault element with faultstring, faultcode, faultactor and detail children, in
        ' that order, under the element CCO.XML.MakeBody returns; each child gets the matching
        ' member of the exception, with faultcode converted by CStr.
        Dim root As XmlElement = CCO.XML.MakeBody(xmlDom)

        Dim errorXml As XmlNode = root.AppendChild(xmlDom.CreateElement("Fault"))

        Dim faultstringelem As XmlNode = errorXml.AppendChild(xmlDom.CreateElement("faultstring"))
        Dim faultcodeelem As XmlNode = errorXml.AppendChild(xmlDom.CreateElement("faultcode"))
        Dim faultactorelem As XmlNode = errorXml.AppendChild(xmlDom.CreateElement("faultactor"))
        Dim detailelem As XmlNode = errorXml.AppendChild(xmlDom.CreateElement("detail"))

        faultstringelem.InnerText = ie.faultstring
        faultcodeelem.InnerText = CStr(ie.faultcode)
        faultactorelem.InnerText = ie.faultactor
        detailelem.InnerText = ie.detail
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub SendErrorAndStop_internal(ByRef errorActor As String, ByVal errorNumber As Long, ByRef errorMessage As String)
        ' Always throws, so the Return statements that follow SendErrorAndStop calls in this class
        ' are not reached on that path.
        Throw New InnovatorException(errorActor, errorNumber, errorMessage)
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub RollbackTransactions()
        ' abort all transactions...
        Dim ErrorMessage As String = ""
        'roll back the server caches...
        Try
            ' The cache rollback is tried twice: after a first failure the message is cleared and
            ' the rollback retried once, and only the second attempt's error is kept.
            CCO.Cache.RollBackAllServerCaches()
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
        If ErrorMessage <> "" Then
            Try
                ErrorMessage = ""
                CCO.Cache.RollBackAllServerCaches()
            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End If

        'roll back the databases...
        Try
            ' The database rollback runs whether or not the cache rollback succeeded; its error is
            ' appended after two blank lines, so both failures can be reported in one message.
            CCO.DB.RollbackDBTransactions()
        Catch ex As Exception
            ErrorMessage = CStr(ErrorMessage + vbCrLf & vbCrLf + ex.Message)
        End Try

        ' now we finally send an error...
        If ErrorMessage <> "" Then
            ' An error is raised only if something failed, and SendErrorAndStop2 throws without
            ' calling back into this method.
            SendErrorAndStop2("Alert", 1, ErrorMessage)
        End If
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    '' Rollback and response 'Ok'.
    Public Sub RollbackTransactionsEx(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ''ignore inDom...
        Me.RollbackTransactions()
        ' The "Ok." reply is written only after the rollback returns; a rollback failure throws
        ' first, so no reply is written in that case.
        Me.MakeResponseMessage(outDom, "Ok.")
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function IsPropertyNameValid(ByRef propertyName As String) As Boolean
        ' Two stages: the name must first match Constants.sysValidPropNameRE, and only then is it
        ' checked against the reserved words, so a name that fails the format regex returns False
        ' without loading the file.
        Dim res As Boolean = Constants.sysValidPropNameRE.IsMatch(propertyName)
        If res Then
            If IsNothing(sysNotValidPropertyNames) Then
                ' The list comes from reserved_words.txt in the folder that Server.MapPath(".")
                ' resolves to. Each line becomes one ^line$ alternative joined by |, so lines
                ' "add" and "drop" give "^add$|^drop$". Lines are inserted unescaped and therefore
                ' act as patterns themselves.
                Dim addr As String = Path.Combine(CCO.Server.MapPath("."), "reserved_words.txt")
                Dim sr As StreamReader = New StreamReader(addr)

                Dim reg As String = ""
                Dim pn As String = ""
                Do
                    pn = sr.ReadLine()

                    ' ReadLine returns Nothing at end of file; leaving here keeps Nothing out of
                    ' the pattern, and the Loop Until condition repeats the same test.
                    If pn Is Nothing Then Exit Do

                    If reg <> "" Then
                        reg = reg & "|"
                    End If

                    reg = reg + "^" + pn + "$"
                Loop Until pn Is Nothing

                sr.Close()

                ' IgnoreCase makes every entry match in any letter case. An empty file gives an
                ' empty pattern, which matches every name.
                sysNotValidPropertyNames = New Regex(reg, RegexOptions.IgnoreCase)
            End If

            ' A name is valid only if it passes the format regex and matches none of the reserved
            ' entries.
            res = Not sysNotValidPropertyNames.IsMatch(propertyName)
        End If
        Return res
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////////////
    ''   Sents a XML http request to a vault server given by the url.
    ''   Tests if the response from the vault server is a valid xml and exits with a modified
    ''   error from the vault server if not. Also stops if the http status is not 200 (OK).
    ''   Owning function should return a response or handle an error condition for SendErrorAndStop statement
    ''       if outdom.DocumentElement.firstChiald.InnerXml = ""
    Private wReq As System.Net.HttpWebRequest
    ''' <summary>
    ''' wReq and internal_vadmin_p persist between calls. Both are set only while wReq is Nothing,
    ''' and wReq is cleared at the end of a completed call, so each completed call builds a new
    ''' request and reads the vadmin password column again.
    ''' </summary>
    Private internal_vadmin_p As String
    '
    Public Sub SendRequestToVaultServer(ByRef inVaultServerURL As String, ByRef inXml As String, ByRef SOAPAction As String, ByRef outDom As XmlDocument)
        ' Placeholders in the URL are resolved with the server-side rules of transform_url
        ' (for_server True), so operating parameters may override the derived host, port and path
        ' parts.
        Dim vaultServerURL As String = transform_url(inVaultServerURL, CCO.Request.ServerVariables, True)

        If wReq Is Nothing Then
            ' An HttpWebRequest cannot be sent twice, which is why wReq is cleared again after the
            ' response has been read.
            wReq = WebRequest.Create(vaultServerURL)
            '
            Dim db As InnovatorDatabase = InnDatabase
            Dim sql As String
            Dim rs As InnovatorDataSet

            ' Reads the stored password of the user whose login_name is vadmin; with no such row
            ' the call stops with error 1 naming the database.
            sql = " SELECT password " & _
                  " FROM " & CCO.DB.tblUser & _
                  " WHERE login_name='vadmin'"
            rs = db.ExecuteSelect(sql)
            If rs.Eof Then
                SendErrorAndStop("Alert", 1, "There is no Vault Admin user in """ & CCO.DB.DatabaseName & """ db")
                Return
            End If

            Me.internal_vadmin_p = CType(rs.Item("password"), String)
            rs.Close()
            rs = Nothing
            db = Nothing
        End If

        CCO.Startup.debuglog("SendRequestToVaultServer[" & SOAPAction & "]", vaultServerURL)

        With wReq
            ' The request is a POST of inXml as text/xml, with the SOAP action, the vadmin login
            ' and stored password, and the database name sent as headers.
            .Method = "POST"
            .ContentLength = CLng(inXml.Length)
            .ContentType = "text/xml"
            .Headers.Add("SOAPAction", SOAPAction)
            .Headers.Add("AUTHUSER", "vadmin")
            .Headers.Add("AUTHPASSWORD", internal_vadmin_p)
            .Headers.Add("DATABASE", CCO.DB.DatabaseName)
        End With

        Dim wStream As StreamWriter = Nothing
        Dim rStream As StreamReader = Nothing
        Dim sOutput As String = Nothing
        Dim webReq As System.Net.WebResponse = Nothing

        ' Stage one writes the body: any failure stops with error 2, and Finally closes the writer
        ' on both paths, which also ends the request body.
        Try
            wStream = New StreamWriter(wReq.GetRequestStream)
            wStream.Write(inXml)
        Catch ex As Exception
            SendErrorAndStop("Alert", 2, "SendRequestToVaultServer: " & ex.Message)
        Finally
            If Not IsNothing(wStream) Then
                wStream.Close()
            End If
        End Try


        ' Stage two reads the whole response text. Any failure stops with error 3, including a
        ' non-success HTTP status, which GetResponse raises as a WebException.
        Try
            webReq = wReq.GetResponse
            rStream = New StreamReader(webReq.GetResponseStream)
            sOutput = rStream.ReadToEnd
        Catch ex As Exception
            SendErrorAndStop("Alert", 3, "SendRequestToVaultServer: " & ex.Message)
        Finally
            If Not IsNothing(rStream) Then
                rStream.Close()
            End If
            If Not IsNothing(webReq) Then
                webReq.Close()
            End If
        End Try

        ' Stage three requires the text to parse as XML. Only XmlException is caught, and it
        ' becomes error 4; on success outDom holds the vault server's document.
        Try
            outDom.LoadXml(sOutput)
        Catch ex As XmlException
            SendErrorAndStop("Alert", 4, "SendRequestToVaultServer: Invalid response from Vault Server (" & ex.Message & ")")
        End Try

        ' Reached only when all three stages succeed, since every failure above throws.
        wReq = Nothing
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Private Function TestKeyedName(ByVal itemType As XmlElement, ByVal keyed_name As String, ByVal outDom As XmlDocument) As Boolean
        ' Checks keyed_name against the pattern attribute of the item type's keyed_name property.
        ' stringPattern stays Nothing when no pattern is defined, but TestStringWithRegExp then
        ' returns True, so the error branch that calls stringPattern.ToString() runs only when a
        ' pattern exists.
        Dim itemID As String = itemType.GetAttribute("id")
        Dim stringPattern As Regex = Nothing
        If (Not TestStringWithRegExp(itemID, "keyed_name", keyed_name, stringPattern)) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("UpdateItemEx_PropertyPatternMismatch", keyed_name, "'keyed_name'", stringPattern.ToString())
            ' A mismatch writes error 24 into outDom and returns False so the caller can skip the
            ' database write.
            CCO.XML.SetErrorMessage(outDom, 24, errorDetail, "TestStringWithRegExp returned false")
            Return False
        End If
        Return True
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Friend Sub UpdateKeyedNameIfNeed(ByVal itemType As XmlElement, ByVal itemID As String, ByVal outDom As XmlDocument)
        ' With no GetKeyedName event and no property carrying keyed_name_order, the keyed name is
        ' the id itself, so only the pattern test runs; otherwise the name is computed and stored.
        ' The test's Boolean is discarded here, and a failure shows only as the error in outDom.
        If UseIdAsKeyedName(itemType) Then
            TestKeyedName(itemType, itemID, outDom)
        Else
            UpdateKeyedName(itemType, itemID, outDom)
        End If
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Friend Sub UpdateKeyedName(ByVal itemType As XmlElement, ByVal itemID As String, ByVal outDom As XmlDocument)
        ' Computes the name with the item-type overload (useGeneralMethod False) and validates it.
        ' It then writes only the keyed_name column of the row with this id in the item type's
        ' instance_data table. A failed pattern test leaves the row unchanged.
        Dim keyed_name As String = GetKeyedName(itemType, itemID, False)
        If (Not TestKeyedName(itemType, keyed_name, outDom)) Then
            Return
        End If

        Dim props As New Hashtable()
        props.Add("keyed_name", keyed_name)
        Dim tableName As String = InnDatabase.GetTableName(itemType.GetAttribute("instance_data"))

        InnDatabase.UpdateOneRow(tableName, " WHERE id='" & itemID & "'", props)
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Friend Function ItemTypeHasGetKeyedNameEvent(ByVal itemType As XmlElement) As Boolean
        Dim itemID As String = itemType.GetAttribute("id")
        ' True when the event cache lists at least one GetKeyedName event for this item type id.
        Return (CCO.Cache.GetEventFromCache(itemID, "GetKeyedName").Count > 0)
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Private Function UseIdAsKeyedName(ByVal itemType As XmlElement) As Boolean
        ' False, meaning the name must be computed, if a GetKeyedName event exists or any cached
        ' property has a non-empty keyed_name_order; True only when neither holds.
        If ItemTypeHasGetKeyedNameEvent(itemType) Then
            Return False
        End If

        Dim itemID As String = itemType.GetAttribute("id")
        Dim properties As IEnumerable = CCO.Cache.GetPropertiesFromCache(itemID)
        Dim [property] As XmlElement
        For Each [property] In properties
            If ([property].GetAttribute("keyed_name_order") <> "") Then
                Return False
            End If
        Next

        Return True
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Friend Function GetKeyedName(ByVal itemTypeName As String, ByVal id As String, ByRef useGeneralMethod As Boolean) As String
        ' Looks the item type up by name, stops with error 1 through CCO.XML.SendErrorAndStop if
        ' it is unknown, and otherwise delegates to the XmlElement overload.
        Dim itemType As XmlElement = CCO.XML.GetItemTypeFromCache(itemTypeName, "name")
        If itemType Is Nothing Then
            Call CCO.XML.SendErrorAndStop("Alert", 1, "Wrong ItemType (" & itemTypeName & ") specified")
            Return ""
        End If
        Return GetKeyedName(itemType, id, useGeneralMethod)
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Private Function GetKeyedName(ByVal itemType As XmlElement, ByVal id As String, ByRef useGeneralMethod As Boolean) As String

        Dim keyed_name As String = ""
        Dim KNDefLength As Integer
        Dim tableName As String
        Dim properties As IEnumerable
        Dim sql As String
        Dim rs As InnovatorDataSet
        Dim db As InnovatorDatabase
        Dim itemTypeID As String
        Dim isEventExists As Integer

        ' One of three queries reads the item's row. useGeneralMethod reads only the stored
        ' keyed_name. An existing GetKeyedName event reads every column so the event can see all
        ' values. Otherwise the query reads keyed_name plus each property with a keyed_name_order,
        ' skipping foreign and federated properties and not listing keyed_name twice.
        tableName = InnDatabase.GetTableName(itemType.GetAttribute("instance_data"))
        itemTypeID = itemType.GetAttribute("id")
        properties = Me.GetPropertiesFromCache(itemTypeID)
        isEventExists = CCO.Cache.GetEventFromCache(itemTypeID, "GetKeyedName").Count

        ' The id is the fallback result; it is kept when no row is found, when the stored name is
        ' null or empty, or when the computed name ends up empty.
        keyed_name = id
        db = Me.InnDatabase

        If (useGeneralMethod) Then
            sql = " SELECT keyed_name "
        ElseIf isEventExists > 0 Then
            sql = " SELECT * "
        Else
            sql = " SELECT keyed_name"

            Dim [property] As XmlElement
            Dim data_type As String
            Dim property_name As String
            For Each [property] In properties
                data_type = [property].GetAttribute("data_type")
                property_name = [property].GetAttribute("name")
                If ([property].GetAttribute("keyed_name_order") <> "") AndAlso data_type <> "foreign" AndAlso data_type <> "federated" AndAlso property_name <> "keyed_name" Then
                    sql = sql & String.Format(",{0}", property_name)
                End If
            Next
        End If

        sql = sql & " FROM " & tableName & " WHERE id='" & id & "'"
        rs = db.ExecuteSelect(sql)

        If Not rs.Eof Then
            ' General method: the stored keyed_name is returned as it is, provided it is neither
            ' null nor empty.
            If useGeneralMethod Then
                If Not rs.IsNull("keyed_name") Then
                    Dim generalKeyedName As String = CType(rs.Item("keyed_name"), String)
                    If generalKeyedName <> "" Then
                        keyed_name = generalKeyedName
                    End If
                End If
            Else
                ' Need to update keyed_name row by specific algorithm
                Dim kn As String = ""
                Dim doc As XmlDocument = Nothing
                Dim outDoc As XmlDocument = Nothing
                Dim item As XmlElement = Nothing
                ' With an event, an in-memory <Item> carrying the id and type name is built to
                ' pass property values into the event; outDoc only receives the event's response.
                If (isEventExists > 0) Then
                    doc = CCO.XML.CreateXMLDocument("<Item/>")
                    item = doc.DocumentElement
                    item.SetAttribute("id", id)
                    item.SetAttribute("type", itemType.GetAttribute("name"))
                    outDoc = CCO.XML.CreateXMLDocument("<Empty/>")
                End If

                Dim [property] As XmlElement
                Dim data_type As String
                Dim keyed_name_order As String
                Dim property_name As String
                Dim value As String

                ' Walks the properties in the order the cache returns them, without sorting by
                ' keyed_name_order. Values of properties that have a keyed_name_order and a
                ' non-null column are joined with single spaces, so item_number "P-100" then name
                ' "Bolt" give "P-100 Bolt". Along the way, the stored_length of the keyed_name
                ' property is kept as the length limit.
                For Each [property] In properties
                    data_type = [property].GetAttribute("data_type")
                    keyed_name_order = [property].GetAttribute("keyed_name_order")
                    If (data_type <> "foreign" AndAlso data_type <> "federated") Then
                        property_name = [property].GetAttribute("name")
                        If (property_name = "keyed_name") Then
                            KNDefLength = CInt([property].GetAttribute("stored_length"))
                        End If
                        value = Nothing
                        ' In the event path, every non-null column of each non-foreign,
                        ' non-federated property is copied onto the item, not only the keyed-name
                        ' parts, because SELECT * fetched them all.
                        If (isEventExists > 0) Then
                            If ((Not rs.IsNull(property_name))) Then
                                value = CType(rs.Item(property_name), String)
                                CCO.XML.SetItemProperty(item, property_name, value)
                            End If
                        ElseIf (keyed_name_order <> "") AndAlso (Not rs.IsNull(property_name)) Then
                            value = CType(rs.Item(property_name), String)
                        End If

                        If (keyed_name_order <> "") AndAlso (Not IsNothing(value)) Then
                            If (kn <> "") Then
                                kn = kn & " "
                            End If
                            kn = kn & value
                        End If
                    End If
                Next

                ' Apply GetKeyedName event
                If (Not item Is Nothing) Then
                    ' The event receives the joined text as the item's keyed_name and may change
                    ' it on the item; the result is read back from the item, not from outDoc. An
                    ' event fault is only logged, and the name is still read back afterwards.
                    CCO.XML.SetItemProperty(item, "keyed_name", kn)
                    CCO.ApplyItem.ExecuteServerEvent(doc, outDoc, itemTypeID, "GetKeyedName", False)
                    If (CCO.XML.HasFault(outDoc, False)) Then
                        CCO.Startup.debuglog("GetKeyedName Error", outDoc)
                    End If
                    kn = CCO.XML.GetItemProperty(item, "keyed_name")
                End If

                ' Cuts the name to the keyed_name column length, so with stored_length 8, "P-100
                ' Bolt" becomes "P-100 Bo". If no keyed_name property appeared in the list,
                ' KNDefLength stays 0 and any non-empty name is cut to "", so the id is returned.
                If (kn.Length > KNDefLength) Then
                    kn = kn.Substring(0, KNDefLength)
                End If

                If (kn <> "") Then
                    keyed_name = kn
                End If
            End If
        End If

        ' Every path after the query reaches this point, so the recordset is always closed before
        ' returning.
        rs.Close()
        rs = Nothing
        GetKeyedName = keyed_name
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Friend Function TestStringWithRegExp(ByVal itemID As String, ByVal propName As String, ByVal propValue As String, ByRef stringPattern As Regex) As Boolean
        Dim pattern As String
        Dim prop As XmlElement
        Dim res As Boolean = True
        ' A Nothing value is tested as an empty string.
        If IsNothing(propValue) Then
            propValue = ""
        End If

        ' True by default: a property that is not cached, or one with an empty pattern, accepts
        ' any value. Otherwise the pattern runs case-insensitively with Singleline, and IsMatch
        ' succeeds if it matches anywhere in the value unless the pattern anchors itself with ^
        ' and $. The compiled Regex goes back through stringPattern for error messages.
        prop = GetPropertyFromCache(itemID, propName)
        If Not IsNothing(prop) Then
            pattern = prop.GetAttribute("pattern")
            If pattern <> "" Then
                stringPattern = New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                res = stringPattern.IsMatch(propValue)
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Tests the validity of CSS
    ''' </summary>
    ''' <param name="css">The CSS to be tested</param>
    ''' <returns>True if CSS is valid, false if it isn't valid.</returns>
    Public Function TestCSS(ByVal css As String) As Boolean
        ' Nothing is invalid, while an empty or blank string matches the grammar with zero blocks
        ' and is valid.
        If IsNothing(css) Then
            Return False
        End If

        Dim reststr As String, stylestr As String, propnamestr As String, stylenamestr As String
        Dim re As Regex

        ' Class names exclude blanks, braces, semicolons and dots, and style names and values also
        ' exclude colons. Values therefore cannot contain spaces or dots: "12px" passes, but
        ' "1.5em" or "12 px" makes the whole string invalid.
        propnamestr = "[^ \t\{\};\.]+"
        stylenamestr = "[^ \t\{\};:\.]+"
        reststr = "[^ \t\{\};:\.]+"
        stylestr = stylenamestr + "[ \t]*:[ \t]*" + reststr + "[ \t]*"

        ' The whole string must be zero or more blocks ".name { style:value; ... }". Every style
        ' except the last ends in ";", the last ";" is optional, and blanks may surround tokens.
        ' ".a {color:red; top:5} .b{}" is valid; "a {color:red}" without the dot is not.
        re = New Regex("^[ \t]*(\." + propnamestr + "[ \t]*\{[ \t]*(" + stylestr + ";[ \t]*)*(" + stylestr + ")?\}[ \t]*)*$")
        Return re.IsMatch(css)
    End Function

    ''' <summary>
    ''' Gets value of given style of given property from valid CSS.
    ''' Name and styles are lowercased. No value is trimmed.
    ''' top and color are styles of urp                                              
    ''' Example usage: BOO = GetPropertyStyle(css, "urp", "top") 
    ''' </summary>
    ''' <param name="css"></param>
    ''' <param name="propName">The name of property which is considered.</param>
    ''' <param name="styleName">The name of style which value is found in the pseudo block.</param>
    ''' <returns>Style value or empty string if no such style or inexisting property in CSS.</returns>
    ''' <remarks>
    ''' Use TestCSS on css before executing.
    ''' css = " .fgh {color: blue; top:red} .urp { lala: bar; top : 42 px; recolor: bululu  } .rtg {top: 772pt}" and
    ''' GetPropertyStyle(css, "urp", "top") gives "42 px" and GetPropertyStyle(css, "urp", "TOP") gives ""
    ''' Test on css is "top { color: red }" gives ""
    ''' </remarks>    
    Public Function GetPropertyStyle(ByRef css As String, ByVal propName As String, ByRef styleName As String) As String
        Dim re As Regex
        Dim matches As MatchCollection
        Dim restr As String
        Dim group As Group
        Dim pc As Capture

        GetPropertyStyle = ""

        ' Invalid CSS returns "" without searching.
        If TestCSS(css) Then
            ' The name must be followed by blanks or "{", so "urp" does not match ".urpx {". (.+?)
            ' needs at least one character, so an empty block ".urp{}" counts as absent, and only
            ' the first matching block is used.
            re = New Regex("(?:^| |\t|\})\." + propName + "[ \t]*\{(.+?)\}")
            matches = re.Matches(css)
            If matches.Count = 0 Then
                ' There is no property in css.
                Return ""
            End If

            group = matches(0).Groups(1)
            pc = group

            ' The style must open the body or follow a blank, tab or ";", so "color" does not
            ' match "recolor". The value is the shortest text before optional blanks and then ";"
            ' or the body end: for body " lala: bar; top : 42 px; recolor: x" and "top" it is "42
            ' px". Matching is case-sensitive.
            restr = "(?:^| |\t|;)" + styleName + "[ \t]*:[ \t]*(.+?)[ \t]*(?:;|$)"

            re = New Regex(restr)
            matches = re.Matches(pc.ToString())
            If matches.Count = 0 Then
                ' There is no style in css.
                Return ""
            End If


            pc = matches(0).Groups(1)
            GetPropertyStyle = pc.ToString()
        End If
        Return GetPropertyStyle
    End Function

    ''' <summary>
    ''' Sets value of given style of given property into valid CSS.
    ''' Name and styles are lowercased. No value is trimmed.
    ''' top and color are styles of urp
    ''' Example: SetPropertyStyle(css, "urp", "top", "42 px") 
    ''' </summary>
    ''' <param name="css"></param>
    ''' <param name="propName">The name of property which is considered.</param>
    ''' <param name="styleName">The name of style which value is found in the pseudo block.</param>
    ''' <param name="styleVal">Wanted value of CSS style.</param>
    ''' <returns>Modified CSS. If css is invalid, then it will be returned unchanged.</returns>
    ''' <remarks>
    ''' Use valid CSS else treats old value of CSS as invalid.
    ''' Assume css = " .fgh {color: blue; top:red} .urp { lala: bar; top : 42 px; recolor: bululu  } .rtg {top: 772pt}"
    ''' SetPropertyStyle(css, "urp", "lala", "102") gives " .fgh {color: blue; top:red} .urp { lala:102; top : 42 px; recolor: bululu  } .rtg {top: 772pt}"
    ''' SetPropertyStyle(css, "cp", "lala", "102") gives " .fgh {color: blue; top:red} .urp { lala: bar; top : 42 px; recolor: bululu  } .rtg {top: 772pt} .cp {lala:102}"
    ''' </remarks>
    Public Function SetPropertyStyle(ByRef css As String, ByRef propName As String, ByRef styleName As String, ByRef styleVal As String) As String
        Dim re As Regex
        Dim matches As MatchCollection
        Dim before As Group, after As Group, propBody As Group
        Dim beforeCapture As Capture, afterCapture As Capture, propBodyCapture As Capture
        Dim restr As String
        Dim newStyleBody As String, newStyle As String
        ' Invalid CSS comes back unchanged, and the ByRef css is left untouched.
        If Not TestCSS(css) Then
            Return css
        End If

        ' Splits the text into three groups: everything up to and including the first ".name {",
        ' the body up to the next "}", and the rest from that "}" on. Unlike GetPropertyStyle, the
        ' character before the dot is not checked.
        re = New Regex("(.*?\." + propName + "[ \t]*\{)(.*?)(\}.*)")
        matches = re.Matches(css)
        If matches.Count = 0 Then
            ' With no such block, " .name {style:value}" is appended, with no blanks around the
            ' colon.
            css &= " ." + propName + " {" + styleName + ":" + styleVal + "}"
            Return css
        End If

        before = matches(0).Groups(1)
        beforeCapture = before
        after = matches(0).Groups(3)
        afterCapture = after
        propBody = matches(0).Groups(2)
        propBodyCapture = propBody

        ' If the style exists, $1 keeps its name, colon and blanks, and $2 keeps the trailing
        ' blanks and ";". Only the value between them is replaced, in each occurrence within the
        ' body.
        restr = "((?:^| |\t|;)" + styleName + "[ \t]*:[ \t]*).+?([ \t]*(?:;|$))"

        re = New Regex(restr)
        If re.IsMatch(propBodyCapture.ToString()) Then
            newStyleBody = re.Replace(propBodyCapture.ToString(), "$1" + styleVal + "$2")
        Else
            ' Otherwise the style is added to the body: alone if the body is blank, else after ";
            ' ".
            If Trim(propBodyCapture.ToString()) = "" Then
                newStyleBody = styleName + ":" + styleVal
            Else
                newStyleBody = propBodyCapture.ToString() + "; " + styleName + ":" + styleVal
            End If
        End If
        ' css is ByRef, so the caller's variable is overwritten with the rebuilt text as well as
        ' receiving it as the result.
        newStyle = beforeCapture.ToString() + newStyleBody + afterCapture.ToString()

        css = newStyle
        Return css
    End Function


    ''' <summary>
    ''' Removes value of given style of given property from valid CSS.
    ''' Name and styles are lowercased. No value is trimmed.
    ''' top and color are styles of urp
    ''' Example: RemovePropertyStyle(css, "urp", "top") 
    ''' </summary>
    ''' <param name="css"></param>
    ''' <param name="propName">The name of property which is considered.</param>
    ''' <param name="styleName">The name of style which value is removed from the pseudo block.</param>
    ''' <returns>Modified CSS. If css is invalid, then it will be returned unchanged.</returns>
    ''' <remarks>
    ''' Use valid CSS else treats old value of CSS as invalid.
    ''' Assume css = " .fgh {color: blue; top:red} .urp { lala: bar; top : 42 px; recolor: bululu  } .rtg {top: 772pt}"
    ''' RemovePropertyStyle(css, "urp", "lala") gives " .fgh {color: blue; top:red} .urp { top : 42 px; recolor: bululu  } .rtg {top: 772pt}"
    ''' RemovePropertyStyle(css, "urp", "layla") gives " .fgh {color: blue; top:red} .urp { lala: bar; top : 42 px; recolor: bululu  } .rtg {top: 772pt}"
    ''' RemovePropertyStyle(css, "cp", "lala") gives " .fgh {color: blue; top:red} .urp { lala: bar; top : 42 px; recolor: bululu  } .rtg {top: 772pt}"
    ''' </remarks>
    Public Function RemovePropertyStyle(ByRef css As String, ByRef propName As String, ByRef styleName As String) As String
        Dim re As Regex
        Dim matches As MatchCollection
        Dim before As Group, after As Group, propBody As Group
        Dim beforeCapture As Capture, afterCapture As Capture, propBodyCapture As Capture
        Dim restr As String
        If Not TestCSS(css) Then
            Return css
        End If

        ' Same three-part block split as SetPropertyStyle; a block that is not found leaves css
        ' unchanged.
        re = New Regex("(.*?\." + propName + "[ \t]*\{)(.*?)(\}.*)")

        matches = re.Matches(css)
        If matches.Count = 0 Then
            Return css
        End If

        before = matches(0).Groups(1)
        beforeCapture = before
        after = matches(0).Groups(3)
        afterCapture = after
        propBody = matches(0).Groups(2)
        propBodyCapture = propBody

        ' Removes the first occurrence of the style, together with its leading separator and
        ' closing ";", keeping the text before ($1) and after ($2). For body " lala: bar; top : 42
        ' px; recolor: x" and "top", $1 is " lala: bar;" and $2 is " recolor: x". A style absent
        ' from the body leaves it unchanged.
        restr = "(.*?)(?:^| |\t|;)" + styleName + "[ \t]*:[ \t]*.+?[ \t]*(?:;|$)(.*)"

        re = New Regex(restr)
        restr = re.Replace(propBodyCapture.ToString(), "$1$2")

        ' The result is also written back through the ByRef css.
        css = beforeCapture.ToString() + restr + afterCapture.ToString()

        Return css
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Private ReadOnly Property RevisionRegEx() As Regex
        Get
            ' Created on first access and cached in RevisionRegEx_Var for this instance; the
            ' pattern matches runs of two or more spaces.
            If RevisionRegEx_Var Is Nothing Then
                RevisionRegEx_Var = New Regex(" {2,}") 'Regex for spliting revisionts line (NOTE: it must be at this point at least 2 spaces to split not more than revisions)
            End If
            Return RevisionRegEx_Var
        End Get
    End Property

    Private RevisionRegEx_Var As Regex = Nothing

    Private Function GetRevisionsStr(ByVal ctName As String) As String
        ' Three outcomes. An unknown item type throws ItemTypeNotFoundException. An empty
        ' revisions attribute returns Nothing. Otherwise the cached revision line for that
        ' reference is returned, and a missing cache entry throws RevisionValueNotFoundException.
        ' GetNextRevisionOrValidateCurrent maps these to error codes.
        Dim ct As XmlElement = CCO.XML.GetItemTypeFromCache(ctName, "name")

        If ct Is Nothing Then
            Throw New ItemTypeNotFoundException("name", ctName)
        End If

        'Gets on item type object 'revisions', refers to Revision object (if non empty), gets CurrentRevisionLine property.
        Dim revisionRefID As String = ct.GetAttribute("revisions")
        If revisionRefID.Length = 0 Then
            Return Nothing
        End If

        Dim crLine As String = CCO.Cache.GetRevisionValue(revisionRefID)
        If crLine Is Nothing Then
            Throw New RevisionValueNotFoundException
        End If

        Return crLine
    End Function

    ''' <summary>
    ''' Function that validates current revision
    ''' </summary>
    ''' <param name="itemTypeName">Name of ItemType, for which revisions will be taken.</param>
    ''' <param name="revision">Revision for searching.</param>
    ''' <param name="outDom">XmlDocument, in case of any Utilities error this parameter will be filled with error information</param>
    ''' <returns>Specified revision if it is valid.</returns>
    ''' <remarks>Returns Nothing if current revision does not exist.</remarks>
    Friend Function ValidateRevision(ByVal itemTypeName As String, ByVal revision As String, ByVal outDom As XmlDocument) As String
        ' Validation mode returns the revision if it is listed, Nothing with error 2 if not, and
        ' "" when the item type has no revision sequence; an empty revision is not validated and
        ' returns the first entry instead.
        Return GetNextRevisionOrValidateCurrent(itemTypeName, revision, True, outDom)
    End Function

    Friend Function GetFirstRevision(ByVal ItemTypeName As String, ByVal outDom As XmlDocument) As String
        ' Nothing as the current revision makes the shared routine return the first entry of the
        ' sequence.
        Return GetNextRevision(ItemTypeName, Nothing, outDom)
    End Function

    Friend Function GetNextRevision(ByVal itemTypeName As String, ByVal currentRevision As String, ByVal outDom As XmlDocument) As String
        ' Next-revision mode returns the entry after currentRevision in the item type's sequence.
        Return GetNextRevisionOrValidateCurrent(itemTypeName, currentRevision, False, outDom)
    End Function

    Friend Function GetNextRevisionOrValidateCurrent(ByVal itemTypeName As String, ByVal currentRevision As String, ByVal doValidateOnly As Boolean, ByVal outDom As XmlDocument) As String
        Dim revisions As String
        Try
            ' An item type without a revision sequence yields "" with no error.
            revisions = GetRevisionsStr(itemTypeName)
            If revisions Is Nothing OrElse revisions.Length = 0 Then
                Return ""
            End If
        Catch ex As ItemTypeNotFoundException
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("GetRevision_SpecificItemTypeGetFailed", itemTypeName)
            CCO.XML.SetErrorMessage(outDom, 1, errorDetail, "GetNextRevision: GetItemTypeFromCache of " & itemTypeName & " returned Nothing.")
            Return ""
        Catch ex As RevisionValueNotFoundException
            ' The item type is fetched again only to name the revisions reference in error 14; it
            ' exists at this point, because GetRevisionsStr already found it before throwing.
            Dim revisionRef As XmlElement = CCO.XML.GetItemTypeFromCache(itemTypeName, "name")
            Dim RevisionID As String = revisionRef.GetAttribute("revisions")
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("GetRevision_FailedGetRevision", RevisionID, itemTypeName)
            Me.SetErrorMessage(outDom, 14, errorDetail, "GetNextRevision: Revision """ & RevisionID & """ for ItemType " & itemTypeName & " not found")
            Return ""
        End Try

        ' The sequence is split on single spaces, so "A B C" gives A, B and C at indexes 0 to 2.
        Dim RevisionLines() As String = Split(revisions, " ")

        'If current revision is not specified, return first one from list.
        If currentRevision Is Nothing OrElse currentRevision.Length = 0 Then
            Return RevisionLines(0)
        End If

        'else if current revision is specified, get next after current or validate current.
        Dim rangeEnd As Long = UBound(RevisionLines)
        Dim curLineNumber As Integer = 0
        ' Linear search that ends at rangeEnd + 1 when currentRevision is not listed.
        While (curLineNumber <= rangeEnd) AndAlso RevisionLines(curLineNumber) <> currentRevision
            curLineNumber = curLineNumber + 1
        End While

        If doValidateOnly Then
            ' Not found in validation mode gives error 2 and Nothing; found returns the input
            ' unchanged.
            If curLineNumber = rangeEnd + 1 Then
                Dim errorDetail As String = CCO.ErrorLookup.Lookup("GetRevision_InternalErrorMajorRevInvalid", currentRevision, itemTypeName)
                CCO.XML.SetErrorMessage(outDom, 2, errorDetail, "Utilitites: GetRevision: Invalid major_rev for " & itemTypeName & " is specified (" & currentRevision & ")")
                Return Nothing
            End If
            Return currentRevision
        End If

        ' Only a match before the last entry has a successor: with "A B C", "A" gives "B" and "B"
        ' gives "C". Both "C", the last entry, and an unlisted value fall through to error 8
        ' (sequence exceeded) and return "".
        If curLineNumber < rangeEnd Then
            Return RevisionLines(curLineNumber + 1)
        End If

        Dim revSeqExceededErrCode As String = CCO.ErrorLookup.Lookup("VersionItem_RevisionsExceeded")
        CCO.XML.SetErrorMessage(outDom, 8, revSeqExceededErrCode, "GetNextRevision: revision sequence exceeded")
        Return ""
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function ServerMapPath(ByVal str As String) As String
        Return CCO.Server.MapPath(str)
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function GetLogsFolderPath() As String
        ' The temp_folder operating parameter wins, otherwise the mapped "temp" folder is used.
        ' The folder is created if absent, so callers can write files into it right away.
        Dim LogsFolderPath As String = CType(InnovatorApplication.GetOperatingParameter("temp_folder", CCO.Server.MapPath("temp")), String)

        If (Not Directory.Exists(LogsFolderPath)) Then
            Directory.CreateDirectory(LogsFolderPath)
        End If
        GetLogsFolderPath = LogsFolderPath
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub WriteDebug(ByVal sDebugFile As String, ByRef sText As String)
        ' Appends to <name>.log in the logs folder: a line break, the current date and time, " :",
        ' the text, and a closing line break.
        Dim sPath As String = GetLogsFolderPath() & Path.DirectorySeparatorChar
        sPath = sPath & sDebugFile & ".log"

        SaveTextData(sPath, vbCrLf & Now & " :" & vbCrLf & sText & vbCrLf, True)
    End Sub

    ''' <summary>
    ''' Start times in seconds, indexed by the slot number passed to StartTimer.
    ''' </summary>
    Private timerStart() As Double

    Public Sub StartTimer(ByRef x As Integer)
        ' Grows the array up to index x, keeping earlier slots; a smaller x reuses the existing
        ' array.
        If timerStart Is Nothing OrElse x > UBound(timerStart) Then ReDim Preserve timerStart(x)
        timerStart(x) = Timer
    End Sub

    Public Function StopTimer1(ByRef x As Integer) As Double
        ' Timer counts seconds since midnight, so a stop value below the start means midnight
        ' passed, and a day of 86400 seconds is added: start 86390 and stop 5 give 5 + 86400 -
        ' 86390 = 15.
        StopTimer1 = Timer
        If StopTimer1 < timerStart(x) Then StopTimer1 += 24 * 60 * 60
        StopTimer1 -= timerStart(x)
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub SetDebugVariables(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim Debug As String
        Dim DebugLevel As String
        ' A missing node leaves the variable Nothing, which VB compares equal to "", so that
        ' session value stays as it was; only non-empty values overwrite the session.
        Dim DebugNode As XmlNode = inDom.SelectSingleNode("//SetDebugVariables/Set/Debug")
        Dim DebugLevelNode As XmlNode = inDom.SelectSingleNode("//SetDebugVariables/Set/DebugLevel")
        If (Not DebugNode Is Nothing) Then Debug = DebugNode.InnerText
        If (Not DebugLevelNode Is Nothing) Then DebugLevel = DebugLevelNode.InnerText

        If (Debug <> "") Then CCO.Session("DEBUG") = Debug
        If (DebugLevel <> "") Then CCO.Session("DEBUG_LEVEL") = DebugLevel

        ' Traces the resulting session values, changed or not, before replying "ok".
        CCO.Context.Trace.Write("DEBUG_LEVEL", CStr(CCO.Session("DEBUG_LEVEL")))
        CCO.Context.Trace.Write("DEBUG", CStr(CCO.Session("DEBUG")))

        Me.MakeResponseMessage(outDom, "ok")
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function GetCodeVersion(ByVal method_code As String) As Short
        Dim CodeVersion As Short = -1   ' no version found
        Dim m As Match
        Dim mc As MatchCollection
        Dim re As Regex = New Regex("^'?\/\*version:(\d+)\*\/'?", RegexOptions.IgnoreCase)

        mc = re.Matches(method_code)
        ' Only the first match is used, and CShort throws for a number beyond the Short range.
        For Each m In mc
            CodeVersion = CShort(m.Groups(1).ToString())
            Exit For
        Next
        Return CodeVersion
    End Function
    '
    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function TestFunction(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument) As Object
        ' Replies "ok" without reading inDom; no return value is set, so the function returns
        ' Nothing.
        Me.MakeResponseMessage(outDom, "ok")
    End Function
    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function TestFunction2(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument) As Object
        ' Runs IsPropertyNameValid on the fixed mixed-case name "aDd" and reports the result as
        ' the text of the reply.
        Dim nn As String = "aDd"
        Dim tf As Boolean = Me.IsPropertyNameValid(nn)

        If tf Then
            Me.MakeResponseMessage(outDom, "*** true ***")
        Else
            Me.MakeResponseMessage(outDom, "*** false ***")
        End If
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Private Function GetFieldType4DataType(ByVal PropertyID As String, ByVal data_type As String, ByVal stored_length As Long) As String
        ' Maps a data type to a form field type. Numeric and string types give text up to a
        ' stored_length of 64 and textarea beyond, so a string of length 128 gives textarea. List
        ' types give dropdown, md5 gives password, and an unlisted type keeps text. Comparisons
        ' are case-sensitive, so "html" does not match "HTML".
        Dim Result As String = "text"         ' default

        If data_type = "string" Or data_type = "integer" Or data_type = "float" Or data_type = "decimal" Or data_type = "sequence" Then
            If stored_length > 64 Then
                Result = "textarea"
            Else
                Result = "text"
            End If
        ElseIf data_type = "list" Or data_type = "color list" Or data_type = "filter list" Then
            Result = "dropdown"
        ElseIf data_type = "formatted text" Then
            Result = "formatted text"
        ElseIf data_type = "boolean" Then
            Result = "checkbox"
        ElseIf data_type = "date" Then
            Result = "date"
        ElseIf data_type = "md5" Then
            Result = "password"
        ElseIf data_type = "text" Then
            Result = "textarea"
        ElseIf data_type = "HTML" Then
            Result = "html"
        ElseIf data_type = "item" Then
            Result = "item"
        ElseIf data_type = "color" Then
            Result = "color"
        ElseIf data_type = "image" Then
            Result = "image"
        ElseIf data_type = "federated" Then
            Result = "text"
        ElseIf data_type = "foreign" Then
            ' Find the source
            Dim db As InnovatorDatabase = CCO.DB.InnDatabase
            Dim pt As InnovatorDataSet
            Dim sql As String
            ' A foreign property takes the field type of the property it points to. This query
            ' follows b.foreign_property to that source's id, data_type and stored_length, and the
            ' call recurses with them, so chains resolve step by step. A source that is not found
            ' leaves text.
            sql = " SELECT a.id id, a.data_type data_type, a.stored_length stored_length " & _
                  " FROM " & db.GetTableName("Property") & " a, " & db.GetTableName("Property") & " b " & _
                  " WHERE a.id=b.foreign_property AND b.id='" & Replace(PropertyID, "'", "''") & "'"
            pt = db.ExecuteSelect(sql)
            If Not pt.Eof Then
                PropertyID = CType(pt.Item("id"), String)
                data_type = CType(pt.Item("data_type"), String)
                stored_length = CType(pt.Item("stored_length", 0), Long)
                Result = GetFieldType4DataType(PropertyID, data_type, stored_length)
            End If

        End If

        Return Result
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub FormFromItemType(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Expects a FormFromItemType root element; without it the call ends with error 1.
        Dim Item As XmlElement = inDom.SelectSingleNode("/FormFromItemType")

        If IsNothing(Item) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("FormFromItemType_InternalErrorMalformedXML")
            SetErrorMessage(outDom, 1, errorDetail, "Utilities: FormFromItemType: inDom is invalid")
            Return
        End If

        ' doGetItem defaults to "0", in which case the reply names only the new form's id instead
        ' of returning the whole form.
        Dim doGetItem As String = Item.GetAttribute("doGetItem")
        If doGetItem = "" Then
            doGetItem = "0"
        End If

        Dim formName As String = GetItemProperty(Item, "FormName")
        Dim itemTypeId As String = GetItemProperty(Item, "ItemTypeId")
        Dim itemTypeName As String = GetItemProperty(Item, "ItemTypeName")
        Dim viewType As String = GetItemProperty(Item, "ViewType")
        ' Either ItemTypeId or ItemTypeName is required (error 2); ViewType defaults to "default".
        If itemTypeId = "" And itemTypeName = "" Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("FormFromItemType_InternalErrorMalformedXML")
            SetErrorMessage(outDom, 2, errorDetail, "Utilities: FormFromItemType: inDom is invalid")
            Return
        End If
        If viewType = "" Then viewType = "default"


        If itemTypeId = "" Then
            ' A name is resolved to an id through the item type cache, giving error 3 if unknown;
            ' a supplied id instead has its quotes doubled, since it goes into SQL below.
            Dim TypeItem As XmlElement = GetItemTypeFromCache(itemTypeName, "name")
            If IsNothing(TypeItem) Then
                Dim errorDetail As String = CCO.ErrorLookup.Lookup("FormFromItemType_FailedGetSpecificItemType", itemTypeName)
                SetErrorMessage(outDom, 3, errorDetail, "Utilities: FormFromItemType: GetItemTypeFromCache of " & itemTypeName & " returned Nothing.")
                Return
            End If
            itemTypeId = TypeItem.GetAttribute("id")
        Else
            itemTypeId = itemTypeId.Replace("'", "''")
        End If

        Dim db As InnovatorDatabase = CCO.DB.InnDatabase
        ' The id of the identity named World becomes the role of the new View.
        Dim sql As String = " SELECT id " & _
                            " FROM " & CCO.DB.tblIdentity & _
                            " WHERE name='World'"
        Dim rs As InnovatorDataSet
        rs = db.ExecuteSelect(sql)
        Dim worldGuid As String = CType(rs.Item("id"), String)
        rs.Close()
        rs = Nothing


        ' create a temporary View and Form, and then ask Cache for copying of temporary Form...
        Dim viewGuid As String = CCO.Utilities.NewID()
        ' A supplied FormId is reused, which lets RebuildView know the new form's id in advance;
        ' otherwise a fresh id is generated.
        Dim formGuid As String = GetItemProperty(Item, "FormId")
        If formGuid = String.Empty Then
            formGuid = CCO.Utilities.NewID()
        End If
        Dim xml As String
        ' The AML adds a View on the item type whose related Form carries a Body with fixed
        ' background settings and zero margins; formName and viewType are escaped with
        ' SecurityElement.Escape because they are free text placed inside XML.
        xml = "<Item type='View' id='" & viewGuid & "' action='add' doGetItem='0'>" & _
              "<source_id>" & itemTypeId & "</source_id>" & _
              "<role>" & worldGuid & "</role>" & _
              "<type>" & System.Security.SecurityElement.Escape(viewType) & "</type>" & _
              "<related_id>" & _
              "<Item type='Form' id='" & formGuid & "' action='add' doGetItem='0'>" & _
              "<name>" & System.Security.SecurityElement.Escape(formName) & "</name>" & _
              "<stylesheet>../styles/default.css</stylesheet><Relationships>" & _
              "<Item type='Body' action='add' doGetItem='0'>" & _
              "<bg_color>#FFFFFF</bg_color>" & _
              "<bg_image>../images/Backgrounds/wvleft.gif</bg_image>" & _
              "<bg_attach>scroll</bg_attach>" & _
              "<bg_repeat>no-repeat</bg_repeat>" & _
              "<margin_width>0</margin_width>" & _
              "<margin_height>0</margin_height>" & _
              "<Relationships />" & _
              "</Item>" & _
              "</Relationships></Item>" & _
              "</related_id>" & _
              "</Item>"

        Dim doc As XmlDocument, fieldDoc As XmlDocument
        doc = CreateXMLDocument()
        fieldDoc = CreateXMLDocument()

        doc.LoadXml(xml)

        ' Fields built below are appended under this Body's Relationships node.
        Dim Body As XmlNode = doc.SelectSingleNode("/Item/related_id/Item/Relationships/Item[@type='Body']/Relationships")

        sql = " SELECT pt.id id, " & db.sqlNull() & "(pt.is_required,'0') is_required, " & _
              "   pt.name name, pt.data_type data_type, " & db.sqlNull() & "(pt.stored_length,1) stored_length, " & _
              db.sqlNull() & "(pt.label,pt.name) label, " & db.sqlNull() & "(pt.sort_order,128) sort_order " & _
              " FROM " & db.GetTableName("Property") & " pt, " & db.GetTableName("ItemType") & " it " & _
              " WHERE it.id=pt.source_id AND it.id='" & itemTypeId & "'" & _
              "   AND (NULLIF(NULLIF(pt.class_path,''),'/*') IS NULL OR " & _
              "        pt.class_path='/'" & db.sqlStringPlus() & "+it.name) " & _
              "  AND " & db.sqlNull() & "(pt.is_hidden,'0')='0' " & _
              " ORDER BY pt.sort_order, pt.name"

        rs = db.ExecuteSelect(sql)

        Dim x As Byte = &HBE ' 190 - for start We position the fields starting with 190; 
        ' All fields share the same x, while y starts at 10 and moves down 40 per field, plus 10
        ' after formatted text and 35 after a textarea; text, textarea, text are placed at y 10,
        ' 50 and 125.
        Dim y As Long = 10
        Dim is_required, source_id, name, data_type, label, field_type, sort_order As String
        Dim stored_length As Long
        Do While Not rs.Eof
            is_required = CType(rs.Item("is_required"), String)
            source_id = CStr(CType(rs.Item("id"), String))
            name = CType(rs.Item("name"), String)
            data_type = CType(rs.Item("data_type"), String)
            stored_length = CType(rs.Item("stored_length", 0), Long)
            label = CType(rs.Item("label"), String)
            sort_order = CType(rs.Item("sort_order"), String)

            ' related_id and classification never get a field.
            If name <> "related_id" And name <> "classification" Then

                field_type = GetFieldType4DataType(source_id, data_type, stored_length)
                xml = NewField(name, label, field_type, x, y, source_id, "0", sort_order)

                'adds fields length
                If field_type = "text" Then
                    ' Only text fields are sized. Integer fields get display length 6, and others
                    ' show their stored_length when it is over 32 and at most 64, so 48 gives 48;
                    ' shorter ones keep the default width.
                    If data_type = "integer" Then
                        xml += "<display_length>6</display_length>"
                    Else
                        If stored_length > 32 And stored_length <= 64 Then
                            xml += "<display_length>" + CStr(stored_length) + "</display_length>"
                        End If
                    End If
                End If

                If is_required = "1" Then
                    ' Required properties get a beige background, #f5f5dc.
                    xml += "<bg_color>#f5f5dc</bg_color>"
                End If

                ' Each fragment is wrapped as a Field add item and parsed in the scratch fieldDoc.
                ' It is then brought into doc with ImportNode, since a node from one XmlDocument
                ' cannot be appended to another directly.
                xml = "<Item type='Field' action='add' doGetItem='0'>" & xml & "</Item>"
                fieldDoc.LoadXml(xml)
                Body.AppendChild(doc.ImportNode(fieldDoc.DocumentElement, True))

                y += 40
                If field_type = "formatted text" Then y += 10 Else If field_type = "textarea" Then y += 35
            End If

            rs.MoveNext()
        Loop

        rs.Close()
        rs = Nothing

        ' Add the "item_info" field
        Dim html_code As String = _
            "<![CDATA[<table border='0' cellspacing='0' cellpadding='0'>" & vbCrLf & _
            "<tr><td colspan='2'>" & vbCrLf & _
            "<script>" & vbCrLf & _
            "  document.write('<img hspace=""20"" vspace=""20"" src=""' + top.aras.getItemProperty(document.itemType,'large_icon') + '"">');" & vbCrLf & _
            "</Script>" & vbCrLf & _
            "</td></tr>" & vbCrLf & _
            "<tr><td colspan='2'><img src='../images/lines/wvline.gif'></td></tr>" & vbCrLf & _
            "<tr><td colspan='2'><img src='../images/icons/other/1x1.gif' width='1' height='10'></td></tr>" & vbCrLf & _
            "<tr><td><img src='../images/icons/other/1x1.gif' width='20' height='1'>" & vbCrLf & _
            "<td width='150'><p class='vbig'><b>" & vbCrLf & _
            "<script>" & vbCrLf & _
            "  var labelIT = top.aras.getItemProperty(document.itemType, 'label'); " & vbCrLf & _
            "  if (labelIT == '') labelIT = document.itemTypeName; " & vbCrLf & _
            "  document.write(labelIT);" & vbCrLf & _
            "</Script>" & vbCrLf & _
            "</b></p>" & vbCrLf & _
            "</td></tr></table>" & vbCrLf & _
            "]]>"
        ' A last html field named item_info at 0,0 holds the CDATA block above; its scripts write
        ' the item type's large icon and its label, falling back to the item type name when the
        ' label is empty.
        xml = "<name>item_info</name><field_type>html</field_type>" & _
              "<is_visible>1</is_visible><positioning>absolute</positioning>" & _
              "<x>0</x><y>0</y><tab_stop>0</tab_stop>" & _
              "<listbox_size></listbox_size><html_code>" & html_code & "</html_code>"
        xml = "<Item type='Field' action='add' doGetItem='0'>" & xml & "</Item>"
        fieldDoc.LoadXml(xml)
        Body.AppendChild(doc.ImportNode(fieldDoc.DocumentElement, True))

        ' The whole View, Form, Body and Field tree is added by one AddItemEx call under ItemType;
        ' a fault ends with error 4 carrying the fault's details and string.
        CCO.AddItem.AddItemEx(doc, outDom, "ItemType", Nothing)

        If Me.HasFault(outDom, False) Then
            Dim errorDetail As String = GetFaultDetails(outDom)
            SetErrorMessage(outDom, 4, errorDetail, "Utilities: FormFromItemType: " & GetFaultString(outDom))
            Return
        End If

        ' Discard cache for this ItemType
        CCO.Cache.ClearCachedItem("ItemType", itemTypeId)

        ' get from outDom copied form and set doGetItem attribute for this item   
        If doGetItem = "1" Then
            ' Runs after the item type's cache entry is cleared. doGetItem "1" fetches the new
            ' form one level deep into outDom, giving error 5 on a fault.
            xml = "<Item type='Form' id='" & formGuid & "' action='get' levels='1' />"
            doc.LoadXml(xml)
            CCO.GetItem.ProcessGetItem(doc, outDom)
            If Me.HasFault(outDom, False) Then
                Dim errorDetail As String = GetFaultDetails(outDom)
                SetErrorMessage(outDom, 5, errorDetail, "Utilities: FormFromItemType: " & GetFaultString(outDom))
                Return
            End If
        Else
            ' Otherwise the reply is only <Item type="Form" id=...> under the response element.
            Dim responseBorder As XmlElement = MakeBorders(outDom)
            Dim FormItem As XmlElement = outDom.CreateElement("Item")
            FormItem.SetAttribute("type", "Form")
            FormItem.SetAttribute("id", formGuid)
            responseBorder.AppendChild(FormItem)
            FormItem = Nothing
            responseBorder = Nothing
        End If

    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function NewField(ByRef name As String, ByRef label As String, ByRef fieldType As String, _
                             ByVal x As Long, ByRef y As Long, ByRef source_id As String, _
                             ByRef hidden As String, ByRef sort_order As String) As String
        Dim result As String

        Dim is_visible As String
        ' hidden "1" gives is_visible 0, and any other value gives 1.
        If hidden = "1" Then
            is_visible = "0"
        Else
            is_visible = "1"
        End If

        ' Returns child elements only, for callers to wrap in an Item. Only the label is escaped;
        ' name, fieldType, sort_order and source_id go in as given. Every field gets the same font
        ' settings and a label on top.
        result = "<name>" & name & "</name>" & _
                 "<field_type>" & fieldType & "</field_type>" & _
                 "<label>" & System.Security.SecurityElement.Escape(label) & "</label>" & _
                 "<label_position>top</label_position>" & _
                 "<is_visible>" & is_visible & "</is_visible>" & _
                 "<positioning>absolute</positioning>" & _
                 "<tab_index>" & sort_order & "</tab_index>" & _
                 "<x>" & CStr(x) & "</x>" & _
                 "<y>" & CStr(y) & "</y>" & _
                 "<border_width>0</border_width>" & _
                 "<font_family>arial, helvetica, sans-serif</font_family>" & _
                 "<font_size>8pt</font_size>" & _
                 "<font_weight>bold</font_weight>" & _
                 "<font_align>right</font_align>" & _
                 "<font_color>#000000</font_color>" & _
                 "<propertytype_id>" & source_id & "</propertytype_id>"

        ' Some field types get fixed sizes: menubar and toolbar height 26, tabbar 25, textarea 64
        ' columns by 4 rows, tree 200 by 400, treegrid and grid height 200. Other types set no
        ' size.
        If fieldType = "menubar" Then result += "<height>26</height>"
        If fieldType = "toolbar" Then result += "<height>26</height>"
        If fieldType = "tabbar" Then result += "<height>25</height>"
        If fieldType = "textarea" Then
            result += "<textarea_cols>64</textarea_cols>"
            result += "<textarea_rows>4</textarea_rows>"
        End If
        If fieldType = "tree" Then
            result += "<width>200</width>"
            result += "<height>400</height>"
        End If
        If fieldType = "treegrid" Then result += "<height>200</height>"
        If fieldType = "grid" Then result += "<height>200</height>"

        NewField = result

    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub GetItemTypeByFormID(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        ' The first Item anywhere in the request must exist (error -1) and carry a non-empty id
        ' (error 2); both cases report the same lookup key.
        Dim Item As XmlElement = itemDom.SelectSingleNode("//Item")
        If IsNothing(Item) Then
            Dim ErrorDetail As String = CCO.ErrorLookup.Lookup("GetItemTypeByFormID_itemNotInDom")
            SetErrorMessage(responseDom, -1, ErrorDetail, "Utilities: GetItemTypeByFormID: SelectSingleNode of Item returned Nothing.")
            Return
        End If

        Dim itemID As String = ""
        If (Item.HasAttribute("id")) Then
            itemID = Item.GetAttribute("id")
        End If

        If (itemID = "") Then
            Dim ErrorDetail As String = CCO.ErrorLookup.Lookup("GetItemTypeByFormID_itemNotInDom")
            SetErrorMessage(responseDom, 2, ErrorDetail, "Utilities: GetItemTypeByFormID: SelectSingleNode of Item returned Nothing.")
            Return
        End If

        ' A form is tied to its item type through the View table: the row whose related_id is the
        ' form id holds the item type id in source_id. Only the first row is used.
        Dim sql As String = " SELECT source_id " & _
                            " FROM " & InnDatabase.GetTableName("VIEW") & _
                            " WHERE related_id = '" & Replace(itemID, "'", "''") & "'"

        Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelect(sql)
        If Not rs.Eof Then
            ' The reply is <Item type="ItemType" id=...> under the response element; no match
            ' gives error 3.
            Dim tItem As XmlElement = CCO.XML.MakeBorders(responseDom)
            tItem = tItem.AppendChild(responseDom.CreateElement("Item"))
            tItem.SetAttribute("type", "ItemType")
            tItem.SetAttribute("id", CType(rs.Item(0), String))

        Else
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("GetItemTypeByFormID_NoItemTypeFoundForForm")
            Me.SetErrorMessage(responseDom, 3, errorDetail, "Utilities: GetItemTypeByFormID: No itemType found for this form")
            rs.Close()
            rs = Nothing
            Return
        End If
        rs.Close()
        rs = Nothing

    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub RebuildView(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Regenerates a view's form from its item type's current properties. The view and its old
        ' form are purged, FormFromItemType builds a new form under a new id, and package element
        ' rows are repointed to that id.
        Dim Item As XmlElement = inDom.SelectSingleNode("//Item[@type=""View""]")

        If IsNothing(Item) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("RebuildView_InternalError")
            SetErrorMessage(outDom, 1, errorDetail, "Utilities: RebuildView: Tag <Item type=""View"" /> expected")
            Return
        End If

        Dim viewID As String = ""

        If Item.HasAttribute("id") Then
            viewID = Item.GetAttribute("id")
        End If

        If viewID = "" Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("RebuildView_InternalError")
            SetErrorMessage(outDom, 2, errorDetail, "Utilities: RebuildView: Id of view is empty.")
            Return
        End If

        Dim renameForm As Boolean = False
        If Item.HasAttribute("renameForm") Then
            ' Only "1" turns renaming on; the new form then takes the item type's name instead of
            ' the old form's name.
            renameForm = Item.GetAttribute("renameForm") = "1"
        End If

        Dim sql As String = " SELECT type, source_id, related_id " & _
                            " FROM " & InnDatabase.GetTableName("VIEW") & _
                            " WHERE id='" & Replace(viewID, "'", "''") & "'"
        Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelect(sql)
        ' An unknown view id gives error 3.
        If rs.Eof Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("RebuildView_InternalError")
            SetErrorMessage(outDom, 3, errorDetail, "Utilities: Rebuild View: View with id " & viewID & " not found")
            rs.Close()
            rs = Nothing
            Return
        End If

        ' The item type id, form id and view type are read before the recordset closes, because
        ' all three feed the regeneration below.
        Dim itemtypeID As String = CType(rs.Item("source_id"), String)
        Dim formID As String = CType(rs.Item("related_id"), String)
        Dim viewType As String = CType(rs.Item("type"), String)
        rs.Close()
        rs = Nothing

        Dim itemType As XmlElement = GetItemTypeFromCache(itemtypeID, "id")
        If (itemType Is Nothing) Then
            Dim errorDetail1 As String = CCO.ErrorLookup.Lookup("RebuildView_FailedGetItemTypeWithID", itemtypeID)
            Me.SetErrorMessage(outDom, 4, errorDetail1, "Utilities: RebuildView: GetItemTypeFromCache of id " & itemtypeID & " returned Nothing.")
            Return
        End If
        Dim itemtypeName As String = itemType.GetAttribute("name")

        ' The old form's name is read before the purge so that the new form can keep it.
        sql = " SELECT name " & _
              " FROM " & InnDatabase.GetTableName("FORM") & _
              " WHERE id='" & formID & "'"
        rs = InnDatabase.ExecuteSelect(sql)
        Dim formName As String = CType(rs.Item("name"), String)
        rs.Close()
        rs = Nothing

        Dim tempDom As XmlDocument = CreateXMLDocument()
        Dim xml As String

        ' The view is purged first, then the form it pointed to; a fault at either step (errors 5
        ' and 6) stops before anything is regenerated.
        xml = "<Item type=""View"" id=""" & viewID & """ action=""purge"" />"
        tempDom.LoadXml(xml)
        CCO.ItemMethods.PurgeItem(tempDom, outDom)
        If Me.HasFault(outDom, False) Then
            Dim errorDetail As String = GetFaultDetails(outDom)
            SetErrorMessage(outDom, 5, errorDetail, "Utilities: RebuildView: " & GetFaultString(outDom))
            Return
        End If

        xml = "<Item type=""Form"" id=""" & formID & """ action=""delete"" />"
        tempDom.LoadXml(xml)
        CCO.ItemMethods.PurgeItem(tempDom, outDom)
        If Me.HasFault(outDom, False) Then
            Dim errorDetail As String = GetFaultDetails(outDom)
            SetErrorMessage(outDom, 6, errorDetail, "Utilities: RebuildView: " & GetFaultString(outDom))
            Return
        End If

        If renameForm Then formName = itemtypeName
        Dim newFormID As String = CCO.Utilities.NewID()

        ' Recreates the view and form through FormFromItemType with doGetItem 1 and the
        ' precomputed newFormID; text values sit in CDATA so that names containing & or < still
        ' parse.
        xml = "<FormFromItemType doGetItem='1'>" & _
                    "<ItemTypeId>" & itemtypeID & "</ItemTypeId>" & _
                    "<ItemTypeName><![CDATA[" & itemtypeName & "]]></ItemTypeName>" & _
                    "<FormName><![CDATA[" & formName & "]]></FormName>" & _
                    "<ViewType><![CDATA[" & viewType & "]]></ViewType>" & _
                    "<FormId><![CDATA[" & newFormID & "]]></FormId>" & _
                    "</FormFromItemType>"
        tempDom.LoadXml(xml)

        FormFromItemType(tempDom, outDom)

        tempDom = Nothing

        ' let's avoid using Impact Analysis method
        Dim cnt As Integer
        ' PACKAGEELEMENT rows that referred to the old form id are repointed to the new id with a
        ' direct SQL update.
        sql = String.Format("UPDATE {0} SET element_id='{1}' WHERE  element_id='{2}'", CCO.DB.GenerateTableName("PACKAGEELEMENT"), newFormID, formID)
        cnt = InnDatabase.ExecuteSQL(sql)

    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub CloneForm(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Copies the first Form item in the request; its newFormName attribute is required (error
        ' 2).
        Dim Item As XmlElement = inDom.SelectSingleNode("//Item[@type='Form']")

        If IsNothing(Item) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("CloneForm_InternalError")
            SetErrorMessage(outDom, 1, errorDetail, "Utilities: CloneForm: Form is not found in the request")
            Return
        End If

        Dim newFormName As String = ""
        If (Item.HasAttribute("newFormName")) Then
            newFormName = Item.GetAttribute("newFormName")
        End If

        If newFormName = "" Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("CloneForm_NewFormNameNotSpecified")
            SetErrorMessage(outDom, 2, errorDetail, "Utilities: CloneForm: newFormName is not specified")
            Return
        End If

        ' CopyItem2 writes the copy into outDom, and the copied Form is then read back from there
        ' (error 4 if absent).
        CCO.ExportImport.CopyItem2(inDom, outDom)
        If Me.HasFault(outDom, False) Then
            Dim errorDetail As String = GetFaultDetails(outDom)
            SetErrorMessage(outDom, 3, errorDetail, "Utilities: CloneForm: " & GetFaultString(outDom))
            Return
        End If

        Item = outDom.SelectSingleNode("//Item[@type='Form']")
        If IsNothing(Item) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("CloneForm_InternalError")
            SetErrorMessage(outDom, 4, errorDetail, "Utilitites: CloneForm: Form is not found in the result of Copy")
            Return
        End If

        ' The copy becomes an update that sets the new name, and it is applied. outDom is then
        ' reloaded from the root element of the apply result.
        Item.SetAttribute("action", "update")
        Me.SetItemProperty(Item, "name", newFormName)

        Dim tmpDom As XmlDocument = CreateXMLDocument()
        CCO.ApplyItem.Invoke_ApplyItem(outDom, tmpDom)
        outDom.LoadXml(tmpDom.DocumentElement.OuterXml)

        tmpDom = Nothing
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub ApplyUpdate(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        'The #Update node syntax
        '<Update>
        '  <Type>VB</Type>
        '  <Body></Body>
        '  <Data>
        '  </Data>
        '</Update>

        Dim item As XmlNode = inDom.SelectSingleNode("//Item")
        ' Checks run in order: Item (1), Number (2), Name (3), Generation (4), Update (5), Body
        ' (6), non-empty body text (7), Data (8). The first failure ends the call with that code.
        If IsNothing(item) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_itemNotInDom")
            SetErrorMessage(outDom, 1, errorDetail, "Utilities: ApplyUpdate: SelectSingleNode of Item returned Nothing.")
            Return
        End If

        Dim number As String = GetItemProperty(item, "Number")
        If number = "" Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_UpdateNumberEmpty")
            SetErrorMessage(outDom, 2, errorDetail, "Utilities: ApplyUpdate: Update number not assigned")
            Return
        End If

        Dim name As String = GetItemProperty(item, "Name")
        If name = "" Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_UpdateNameEmpty")
            SetErrorMessage(outDom, 3, errorDetail, "Utilities: ApplyUpdate: Update name not assigned")
            Return
        End If

        Dim generation As String = GetItemProperty(item, "Generation")
        If generation = "" Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_UpdateGenerationEmpty")
            SetErrorMessage(outDom, 4, errorDetail, "Utilities: ApplyUpdate: Update generation not assigned")
            Return
        End If

        Dim UpdateNode As XmlNode = item.SelectSingleNode("Update")
        If IsNothing(UpdateNode) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_InternalError")
            SetErrorMessage(outDom, 5, errorDetail, "Utilities: ApplyUpdate: Tag <Update> not found")
            Return
        End If

        Dim bodyNode As XmlNode = UpdateNode.SelectSingleNode("Body")
        If IsNothing(bodyNode) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_InternalError")
            SetErrorMessage(outDom, 6, errorDetail, "Utilities: ApplyUpdate: Tag <Body> not found")
            Return
        End If

        Dim update_body As String = bodyNode.InnerText
        If update_body = "" Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_InternalError")
            SetErrorMessage(outDom, 7, errorDetail, "Utilities: ApplyUpdate: Update body not assigned")
            Return
        End If

        Dim data As XmlElement = UpdateNode.SelectSingleNode("Data")
        If IsNothing(data) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_InternalError")
            SetErrorMessage(outDom, 8, errorDetail, "Utilities: ApplyUpdate: Tag <Data> not found")
            Return
        End If


        Dim TypeNode As XmlNode = UpdateNode.SelectSingleNode("Type")
        ' Type defaults to VB; run_update_body runs any other value as a method body.
        Dim update_type As String = "VB" 'default Update type
        If (Not IsNothing(TypeNode)) Then
            update_type = TypeNode.InnerText
        End If

        ' The update name doubles as the log file prefix: <name>_full, <name>_error and
        ' <name>_brief in the logs folder receive the full documents, the errors and a one-line
        ' outcome.
        WriteLog(name & "_full", "inDom:" & vbCrLf & inDom.OuterXml)

        Dim db As InnovatorDatabase = CCO.DB.InnDatabase
        Dim sql As String
        Dim rs As InnovatorDataSet = Nothing
        ' An update number already in applied_updates is refused with error 10, so each number is
        ' applied at most once.
        sql = "SELECT id FROM " & db.GetTableName("applied_updates") & "WHERE up_number='" & Replace(number, "'", "''") & "'"
        rs = db.ExecuteSelect(sql)
        If Not rs.Eof Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_UpdateAlreadyApplied", number)
            SetErrorMessage(outDom, 10, errorDetail, "Utilities: ApplyUpdate: " & GetFaultString(outDom))
            WriteLog(name & "_error", errorDetail)
            WriteLog(name & "_full", "outDom:" & vbCrLf & outDom.OuterXml)
            Return
        End If

        Try
            '  After run_update_body returns us the outDom contains modified or empty Data node
            Dim run_result As Boolean = run_update_body(name, update_type, update_body, data, outDom)
            If run_result Then
                Return
            End If
            If HasFault(outDom, True) Then
                Dim errorDetail As String = GetFaultDetails(outDom)
                SetErrorMessage(outDom, 13, errorDetail, "Utilities: ApplyUpdates: " & GetFaultString(outDom))
                WriteLog(name & "_error", GetFaultDetails(outDom))

                WriteLog(name & "_full", "outDom:" & vbCrLf & outDom.OuterXml)
                WriteLog(name & "_brief", "The '" & name & "' update has been finished." & vbCrLf & "Return value: FAILED")
                Return
            End If
        Catch ex As Exception
            ' Any exception becomes error 15. Its text lists each exception in the InnerException
            ' chain with message and stack trace, separated by underscore rules.
            Dim exceptionMessage As String = "Patch failed to execute:" & vbCrLf
            Dim tmpEpx As Exception = ex
            While (Not IsNothing(tmpEpx))
                exceptionMessage += "_____________________" & vbCrLf & tmpEpx.Message & vbCrLf & "at" & vbCrLf & tmpEpx.StackTrace & vbCrLf
                tmpEpx = tmpEpx.InnerException
            End While
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_UpdateFailed")
            Me.SetErrorMessage(outDom, 15, errorDetail, exceptionMessage)

            WriteLog(name & "_error", exceptionMessage)
            WriteLog(name & "_full", "outDom:" & vbCrLf & outDom.OuterXml)
            WriteLog(name & "_brief", "The '" & name & "' update has been finished." & vbCrLf & "Return value: FAILED")

            Return
        End Try

        ' inDom is ByRef, so reusing it to add the Applied Updates record replaces the caller's
        ' request document with this record.
        inDom.LoadXml( _
            "<Item type='Applied Updates'>" & _
            "<up_number>" & number & "</up_number>" & _
            "<name>" & name & "</name>" & _
            "<update_generation>" & generation & "</update_generation>" & _
            "<date_applied>__now()</date_applied>" & _
            "</Item>" _
        )
        ' Failing to record gives error 16; on success the reply is whatever AddItem left in
        ' outDom, and the brief log says OK.
        Me.AddItem(inDom, outDom)
        If HasFault(outDom, True) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyUpdate_AddUpdateFailed", GetFaultDetails(outDom))
            SetErrorMessage(outDom, 16, errorDetail, "Utilities: ApplyUpdate: " & GetFaultString(outDom))
            WriteLog(name & "_error", errorDetail)
            WriteLog(name & "_full", "outDom:" & vbCrLf & outDom.OuterXml)
            WriteLog(name & "_brief", "The '" & name & "' update has been finished." & vbCrLf & "Return value: FAILED")
            Return
        End If

        WriteLog(name & "_full", "outDom:" & vbCrLf & outDom.OuterXml)
        WriteLog(name & "_brief", "The '" & name & "' update has been finished." & vbCrLf & "Return value: OK")
    End Sub


    Public Function run_update_body(ByVal up_name As String, ByVal up_type As String, ByVal up_body As String, _
        ByRef up_data As XmlElement, ByRef outDom As System.Xml.XmlDocument) As Boolean
        ' VB bodies go to run_update_body_ASPX; every other type, including an empty Type text,
        ' runs as a method.
        If (up_type = "VB") Then
            Return run_update_body_ASPX(up_name, up_type, up_body, up_data, outDom)
        End If

        Return run_update_body_method(up_name, up_type, up_body, up_data, outDom)
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function run_update_body_ASPX(ByVal up_name As String, ByVal up_type As String, ByVal up_body As String, _
            ByRef up_data As XmlElement, ByRef outDom As System.Xml.XmlDocument) As Boolean
        ' VB updates are refused: error 11 is written and False returned, which then surfaces
        ' through ApplyUpdate's fault check.
        Me.SetErrorMessage(outDom, 11, "Update syntax not support in Innovator 7.2 and above")
        Return False
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function run_update_body_method(ByVal up_name As String, ByVal up_type As String, ByVal up_body As String, ByRef up_data As XmlElement, ByRef outDom As System.Xml.XmlDocument) As Boolean
        ' Create method_node
        Dim methodNodeDoc As XmlDocument = Me.CreateXMLDocument()
        ' Builds a method item in memory with a new id, the update name, the type as method_type,
        ' the current time in Constants.DateTimeFormat, the body as its text, and an md5string64
        ' checksum of the body.
        methodNodeDoc.LoadXml("<Item/>")
        Dim methodNode As XmlElement = methodNodeDoc.DocumentElement
        methodNode.SetAttribute("id", Me.NewID())
        methodNode.SetAttribute("name", up_name)
        methodNode.SetAttribute("method_type", up_type)
        methodNode.SetAttribute("datetimestamp", ModuleParseToDate.parseFromDate(System.DateTime.Now, Constants.DateTimeFormat))
        methodNode.InnerText = up_body
        methodNode.SetAttribute("checksum", Cache.md5string64(up_body))

        ' Create inDom
        Dim inDom As XmlDocument = Me.CreateXMLDocument()
        ' The method receives <Item><name>update name</name><Data .../></Item>, with Data imported
        ' from the update request.
        inDom.LoadXml("<Item><name/></Item>")
        Dim nameNode As XmlNode = inDom.SelectSingleNode("//Item/name")
        nameNode.InnerText = up_name

        inDom.DocumentElement.AppendChild(inDom.ImportNode(up_data, True))

        Dim doGetItem As Boolean = False
        ' Runs the method through the cache-XML path and always returns False, leaving ApplyUpdate
        ' to decide success by checking outDom for a fault.
        CCO.ApplyItem.ExecuteMethodByCacheXML(inDom, outDom, methodNode, True, doGetItem)

        Return False
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub WriteLog(ByVal sLogFile As String, ByRef sText As String)
        ' Works like WriteDebug, except that the header line also names the database.
        Dim folder As String = Me.GetLogsFolderPath()
        Dim sPath As String = folder & Path.DirectorySeparatorChar & sLogFile & ".log"

        SaveTextData(sPath, vbCrLf & Now() & " " & CCO.DB.DatabaseName & " :" & vbCrLf & sText & vbCrLf, True)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Shared Function tick_diff(ByVal t2 As Integer, ByVal t1 As Integer) As Integer
        Dim tt As Integer

        ' Environment.TickCount wraps around, so a negative difference gets Integer.MaxValue
        ' added: t1 20 and t2 10 give -10 + 2147483647 = 2147483637.
        tt = t2 - t1
        If tt < 0 Then tt += Integer.MaxValue
        tick_diff = tt
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub DBUpdateToolApplySOAP(ByRef inv As IOMConnection, ByRef data As XmlElement, ByRef outDom As XmlDocument)
        ' Logging, fault checks and cache clearing go through inv.CCO, while each step is
        ' dispatched through this instance's ApplySoapAction.
        Dim InnerDom As New XmlDocument, soapItem As XmlElement, SOAPList As XmlNodeList
        Dim SOAPAction As String, currStep As Integer, endStep As Integer, tTime As Integer, t2 As Integer, t1 As Integer
        Dim Dom2 As New XmlDocument, docName As String = "", soapBody As XmlNode, soapbase As String
        ' The log file name comes from //Item/name in the document that owns data.
        docName = data.OwnerDocument.SelectSingleNode("//Item/name").InnerText
        currStep = 0

        ' Each SOAP child of data is one step, run in document order and counted for the log
        ' lines.
        SOAPList = data.SelectNodes("SOAP")
        endStep = SOAPList.Count
        inv.CCO.Utilities.WriteLog(docName & "_full", "Starting DBUPDATE sequence " & endStep & " steps.")
        For Each soapItem In SOAPList
            currStep += 1
            InnerDom.LoadXml(soapItem.OuterXml)

            SOAPAction = soapItem.GetAttribute("action")
            inv.CCO.Utilities.WriteLog(docName & "_full", "inDom " & SOAPAction & " " & currStep & " of " & endStep & " : " & vbCrLf & InnerDom.OuterXml & vbCrLf & "---------")
            t1 = System.Environment.TickCount
            ' The first child of the SOAP element is the payload, which is wrapped as
            ' Envelope/Body/<action>...</action> before dispatch.
            soapBody = InnerDom.FirstChild.FirstChild
            soapbase = "<Envelope><Body><" & SOAPAction & ">" & soapBody.OuterXml & "</" & SOAPAction & "></Body></Envelope>"
            Dom2.LoadXml(soapbase)

            ' Steps are dispatched with sec_chk False, so they skip the superuser checks, and all
            ' steps write into the same outDom.
            ApplySoapAction(SOAPAction, Dom2, outDom, False)

            t2 = System.Environment.TickCount
            ' Step duration in milliseconds, corrected for wraparound by tick_diff.
            tTime = tick_diff(t2, t1)

            inv.CCO.Utilities.WriteLog(docName & "_full", "outDom " & tTime & " ms " & currStep & " of " & endStep & " : " & vbCrLf & outDom.OuterXml & vbCrLf & "--------")

            ' The first faulting step stops the sequence. Server caches are cleared on both the
            ' stop and the completion path, but only completion writes the success message.
            If inv.CCO.XML.HasFault(outDom, True) Then
                inv.CCO.Utilities.WriteLog(docName & "_full", "*** Update Sequence Incomplete ***" & vbCrLf)
                inv.CCO.Cache.ClearAllServerCaches()
                Exit Sub
            End If
        Next
        inv.CCO.Utilities.WriteLog(docName & "_full", "*** Update Sequence Complete ***" & vbCrLf)
        inv.CCO.Cache.ClearAllServerCaches()
        inv.CCO.XML.MakeResponseMessage(outDom, docName & " finished successfully - OK")
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub SaveBinaryData(ByRef fileName As String, ByRef ByteArray() As Byte)
        Dim fs As FileStream
        Dim BW As BinaryWriter

        Try
            ' FileMode.Create replaces any existing file; any failure goes through
            ' SendErrorAndStop, so it rolls back and throws.
            fs = New FileStream(fileName, FileMode.Create, FileAccess.Write)
            BW = New BinaryWriter(fs)
            BW.Write(ByteArray)
            BW.Close()
            fs.Close()

            BW = Nothing
            fs = Nothing
        Catch ex As Exception
            SendErrorAndStop("Alert", 1, ex.Message)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub SaveTextData(ByRef fileName As String, ByRef text2Save As String, ByRef append2File As Boolean)
        Dim sw As StreamWriter

        Try
            ' append2File True appends and False overwrites; failures roll back and throw through
            ' SendErrorAndStop.
            sw = New StreamWriter(fileName, append2File)
            sw.Write(text2Save)
            sw.Close()
            sw = Nothing
        Catch ex As Exception
            SendErrorAndStop("Alert", 1, ex.Message)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub CreateFolder(ByRef path As String)
        ' Creates the folder, including any parents that do not exist, only when it is absent.
        If Not Directory.Exists(path) Then
            Directory.CreateDirectory(path)
        End If
    End Sub

    Public Function mapfilename(ByVal filename As String) As String
        ' Only names starting with "." are treated as relative and mapped through Server.MapPath,
        ' so "./x.log" is mapped while an absolute path is returned as given.
        If filename.Length > 0 And filename.StartsWith(".") Then
            Return CCO.Server.MapPath(filename)
        End If
        Return filename
    End Function

    ''' <summary>
    ''' Closes and forgets the writer that the two-argument log keeps open for this file; a file
    ''' with no open writer is left alone. The Return inside Try still runs Finally, so the lock is
    ''' always released.
    ''' </summary>
    Public Sub log(ByVal relfilename As String)
        Dim filename As String = mapfilename(relfilename)
        Try
            CCO.Application.Lock()
            Dim sw As StreamWriter = CType(CCO.Application.Item(filename), StreamWriter)
            If IsNothing(sw) Then Return
            sw.Close()
            CCO.Application.Item(filename) = Nothing
        Finally
            CCO.Application.UnLock()
        End Try
    End Sub

    ''' <summary>
    ''' Writers are kept in Application state under the mapped file name and reused by later calls,
    ''' all under the Application lock so concurrent requests do not interleave. StreamWriter
    ''' buffers by default, so text may reach the file only when the buffer fills or the
    ''' one-argument log closes it.
    ''' </summary>
    Public Sub log(ByVal relfilename As String, ByVal msg As String)
        Dim filename As String = mapfilename(relfilename)
        Try
            CCO.Application.Lock()
            Dim sw As StreamWriter = CType(CCO.Application.Item(filename), StreamWriter)
            If IsNothing(sw) Then
                sw = New StreamWriter(filename, True)
                CCO.Application.Item(filename) = sw
            End If
            sw.Write(msg)
            ' A CRLF is added only when the message does not already end with one.
            If Not msg.EndsWith(vbCrLf) Then
                sw.Write(vbCrLf)
            End If
        Finally
            CCO.Application.UnLock()
        End Try
    End Sub

    Public Function FileExists(ByRef filePath As String) As Boolean
        FileExists = File.Exists(filePath)
    End Function

    Public Function FolderExists(ByRef folderPath As String) As Boolean
        FolderExists = Directory.Exists(folderPath)
    End Function

    Public Sub Invoke_ApplyAML(ByRef amlDom As XmlDocument, ByRef responseDom As XmlDocument)
        ' Same as the two-argument ApplyAML.
        Me.ApplyAML(amlDom, responseDom)
    End Sub

    Public Sub ApplyAML(ByRef amlDom As XmlDocument, ByRef responseDom As XmlDocument)
        ' Passes no writer, so the streaming get path in the three-argument form is never taken
        ' from here.
        ApplyAML(amlDom, responseDom, Nothing)
    End Sub

    Public Sub ApplyAML(ByRef amlDom As XmlDocument, ByRef responseDom As XmlDocument, ByVal writer As TextWriter)
        ' Only the first AML element anywhere in the document is processed; without one the call
        ' ends with error 1.
        Dim aml As System.Xml.XmlNode = amlDom.SelectSingleNode("//AML")
        If IsNothing(aml) Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyAML_AMLTagMissing")
            CCO.XML.SetErrorMessage(responseDom, 1, errorDetail, "Utilities: ApplyAML: Tag <AML> not found")
            Return
        End If
        ' The streaming path needs experimental_GetItem set to "yes", a writer, and exactly one
        ' child whose action is get. The result goes straight to the writer, and responseDom is
        ' set to Nothing, which the caller sees because it is ByRef.
        Dim experementalFlag As Boolean = CStr(InnovatorApplication.GetOperatingParameter("experimental_GetItem", "no")) = "yes"

        Dim amlItem As XmlElement
        Dim amlNewDom As XmlDocument = CCO.XML.CreateXMLDocument()
        Dim tmpDom As XmlDocument = CCO.XML.CreateXMLDocument()
        Dim responseBorder As XmlElement = CCO.XML.MakeBorders(responseDom)
        Dim mergedItem As XmlElement
        Dim amlItemList As XmlNodeList = aml.SelectNodes("./*")

        If experementalFlag AndAlso amlItemList.Count = 1 AndAlso writer IsNot Nothing Then
            amlItem = CType(amlItemList.Item(0), XmlElement)
            If amlItem.GetAttribute("action") = "get" Then
                Aras.Server.CoreCS.Request.Process(amlItem, writer, CCO)
                responseDom = Nothing
                Return
            End If
        End If

        For Each amlItem In amlItemList
            ' Each child is copied alone into the cleared scratch document before it is applied.
            amlNewDom.RemoveAll()
            amlNewDom.AppendChild(amlNewDom.ImportNode(amlItem, True))
            ' Only Item children are allowed; any other element gives error 2, after earlier items
            ' have already been applied.
            Select Case amlItem.LocalName
                Case "Item"
                    CCO.ApplyItem.Invoke_ApplyItem(amlNewDom, tmpDom)
                Case Else
                    Dim errorDetail As String = CCO.ErrorLookup.Lookup("ApplyAML_MalformedXML")
                    CCO.XML.SetErrorMessage(responseDom, 2, errorDetail, "Utilities: ApplyAML: Unknown tag: " & amlItem.LocalName)
                    Return
            End Select

            ' The first fault is copied into responseDom with its own code, details and string,
            ' and the remaining items are not applied.
            If Me.HasFault(tmpDom, False) Then
                CCO.XML.SetErrorMessage(responseDom, GetFaultCode(tmpDom), GetFaultDetails(tmpDom), "Utilities: ApplyAML: " & GetFaultString(tmpDom))
                Return
            End If

            ' Only outermost Items of each result are copied, so nested items travel inside their
            ' parents instead of also being added at the top level.
            For Each mergedItem In tmpDom.SelectNodes("//Item[not(ancestor::node()[local-name()='Item'])]")
                responseBorder.AppendChild(responseDom.ImportNode(mergedItem, True))
            Next

        Next
    End Sub

    Public Sub setNullBooleanTo0(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim s() As String
        Dim db As InnovatorDatabase = CCO.DB.InnDatabase

        Dim rs As InnovatorDataSet
        ' Collects every item type id into a "+"-terminated string, so "A+B+" splits into A, B and
        ' a trailing empty entry that the loop skips by stopping at UBound - 1. With no item types
        ' the string stays Nothing, Split yields one empty entry, and the loop does not run.
        Dim sqlc As String = "select id from " & CCO.DB.InnDatabase.GetTableName("itemType") & ""
        rs = db.ExecuteSelect(sqlc)
        Dim str, it As String
        While Not rs.Eof
            it = CType(rs.Item(0), String)
            If it <> "" Then
                str += it + "+"
            End If
            rs.MoveNext()
        End While

        s = Split(str, "+")
        For i As Integer = 0 To UBound(s) - 1
            Dim itt As String = s(i)
            ' For each item type, finds its instance_data table, then sets every null boolean
            ' column to '0' with one UPDATE per boolean property.
            Dim tblname As String = "select instance_data from " & CCO.DB.InnDatabase.GetTableName("ITEMTYPE") & " where id='" & itt & "'"
            tblname = db.ExecuteSelect(tblname).Item(0)

            Dim tn As String = CCO.DB.InnDatabase.GetTableName(tblname)
            sqlc = "select name from " & CCO.DB.InnDatabase.GetTableName("PROPERTY") & " where data_type='boolean' and source_id='" + itt + "'"
            rs = db.ExecuteSelect(sqlc)
            While Not rs.Eof

                sqlc = "update " + tn + " set " + rs.Item(0) + "='0' where " + rs.Item(0) + " is null"
                db.ExecuteSQL(sqlc)

                rs.MoveNext()
            End While

        Next i

        ' outDom is replaced with <Result>Ok</Result> once every item type has been processed.
        outDom.LoadXml("<Result>Ok</Result>")
    End Sub

    Public Sub GetUsersList(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Non-superusers get an error in outDom, and the call stops before reading Application
        ' state.
        If CCO.Permissions.set_error_if_not_superuser(outDom, "GetUsersList", True) Then
            Return
        End If
        Dim userNode As XmlElement = MakeBorders(outDom)

        Dim key As String
        ' Logged-in users are Application entries keyed "aras_user_" plus an id, and the id is the
        ' key minus those 10 characters. Each value is an object array read by index: 0 login, 1
        ' login time, 2 last activity, 3 comments, 4 database.
        For Each key In CCO.Application.Contents
            Dim user As XmlElement
            If InStr(1, key, "aras_user_") = 1 AndAlso Not IsNothing(CCO.Application.Item(key)) Then
                user = CType(userNode.AppendChild(outDom.CreateElement("aras_user")), XmlElement)
                Dim aras_user As Object() = CType(CCO.Application.Item(key), Object())
                user.SetAttribute("id", Right(key, Len(key) - 10))
                ' self="true" marks the entry whose id equals the caller's arasSESSID session
                ' value.
                If CStr(CCO.Session("arasSESSID")) = user.GetAttribute("id") Then
                    user.SetAttribute("self", "true")
                End If

                Dim xLogin As XmlNode = user.AppendChild(outDom.CreateElement("login"))
                xLogin.InnerText = CType(aras_user(0), String)
                Dim xLoginTime As XmlNode = user.AppendChild(outDom.CreateElement("loginTime"))
                xLoginTime.InnerText = CType(aras_user(1), String)
                Dim xLastActivity As XmlNode = user.AppendChild(outDom.CreateElement("lastActivity"))
                xLastActivity.InnerText = CType(aras_user(2), String)
                Dim xComment As XmlNode = user.AppendChild(outDom.CreateElement("comments"))
                xComment.InnerText = CType(aras_user(3), String)
                Dim xdb As XmlNode = user.AppendChild(outDom.CreateElement("db"))
                xdb.InnerText = CType(aras_user(4), String)

            End If
        Next
    End Sub

    Public Sub DeleteUsers(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        If CCO.Permissions.set_error_if_not_superuser(outDom, "DeleteUsers", True) Then
            Return
        End If
        ' At least one aras_user element with action="delete" is required (error 1).
        Dim aras_users As XmlNodeList = inDom.SelectNodes("//aras_user[@action='delete']")
        If aras_users.Count = 0 Then
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("DeleteUsers_InternalError")
            SetErrorMessage(outDom, 1, errorDetail, "Utilities: DeleteUsers: Users to be deleted are not specisied.")
            Return
        End If
        Dim i As Integer, tempkey As String
        For i = 0 To aras_users.Count - 1
            tempkey = "aras_user_" & CType(aras_users.Item(i), XmlElement).GetAttribute("id")
            ' For each listed id with an Application entry, the entry is removed under the lock.
            ' Unless lic_type is "Unlimited", lic_count then rises by one without passing lic_max.
            ' Ids with no entry are skipped.
            If Not IsNothing(CCO.Application.Item(tempkey)) Then
                CCO.Application.Lock()
                CCO.Application.Contents.Remove(tempkey)
                If CType(CCO.Application.Item("lic_type"), String) <> "Unlimited" Then
                    If CInt(CCO.Application.Item("lic_count")) < CInt(CCO.Application.Item("lic_max")) Then
                        CCO.Application.Item("lic_count") = CInt(CCO.Application.Item("lic_count")) + 1
                    End If
                End If
                CCO.Application.UnLock()
            End If
        Next
        Me.MakeResponseMessage(outDom, "ok")
    End Sub

    Public Function GetIdentityNameByUserId(ByVal userId As String) As String
        Dim db As InnovatorDatabase = InnDatabase
        Dim sql As String
        Dim rs As InnovatorDataSet

        ' A user's identity is found through Alias: the row whose source_id is the user id holds
        ' the identity id in related_id. The subquery is used as a single value, so it must return
        ' at most one row; no match gives "".
        sql = " SELECT name FROM " & InnDatabase.GetTableName("Identity") & _
              "  WHERE id =   " & _
              "     (SELECT related_id from " & InnDatabase.GetTableName("Alias") & _
              "       WHERE source_id = '" & Replace(userId, "'", "''") & "') "
        rs = db.ExecuteSelect(sql)
        If rs.Eof Then
            Return ""
        Else
            Return CType(rs.Item("name"), String)
        End If
    End Function

    Public Function GetIdentityNameByIdentityId(ByVal identityId As String) As String
        Dim db As InnovatorDatabase = InnDatabase
        Dim sql As String
        Dim rs As InnovatorDataSet

        ' Looks up the identity directly by id and returns "" when none exists.
        sql = " SELECT name FROM " & InnDatabase.GetTableName("Identity") & _
              "  WHERE id = '" & Replace(identityId, "'", "''") & "' "
        rs = db.ExecuteSelect(sql)
        If rs.Eof Then
            Return ""
        Else
            Return CType(rs.Item("name"), String)
        End If
    End Function

    Public Function GetSystemIdentity(ByVal systemIdentityName As String, ByVal item As XmlElement) As String
        ' Only Creator, Owner and Manager are resolved; any other name is returned unchanged, as a
        ' literal identity name.
        If systemIdentityName <> "Creator" And _
           systemIdentityName <> "Owner" And _
           systemIdentityName <> "Manager" Then
            Return systemIdentityName
        End If

        Dim propertyName As String

        If systemIdentityName = "Creator" Then
            ' Creator is stored as a user id and so goes through the Alias lookup, while Owner and
            ' Manager are identity ids looked up directly.
            propertyName = "created_by_id"
            Dim userId As String = Me.GetItemProperty(item, propertyName)
            Return Me.GetIdentityNameByUserId(userId)
        End If

        If systemIdentityName = "Owner" Then
            propertyName = "owned_by_id"
        End If
        If systemIdentityName = "Manager" Then
            propertyName = "managed_by_id"
        End If
        Dim identityId As String = Me.GetItemProperty(item, propertyName)
        Return Me.GetIdentityNameByIdentityId(identityId)
    End Function

    Public Sub LogMessage(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Logs the first message element anywhere, or "no message", and the reply says whether the
        ' debug log was open.
        Dim msgNode As XmlNode = inDom.SelectSingleNode("//message")
        Dim message As String = "no message"

        If Not IsNothing(msgNode) Then
            message = msgNode.InnerText
        End If

        If CCO.Startup.debuglogp() Then
            CCO.Startup.debuglog("LogMessage", message)
            Me.MakeResponseMessage(outDom, "ok")
        Else
            Me.MakeResponseMessage(outDom, "debug log not open")
        End If
    End Sub

    Public Sub ApplySoapAction(ByRef soap_action As String, ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, ByVal sec_chk As Boolean)
        ' Calls the five-argument form with no writer, so the streaming GetItem path is not used.
        ApplySoapAction(soap_action, inDom, outDom, sec_chk, Nothing)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub ApplySoapAction(ByRef soap_action As String, ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, ByVal sec_chk As Boolean, ByVal writer As TextWriter)
        Dim experementalFlag As Boolean = False
        Dim errorDetail As String

        ' Matching uses the lowercase name, so any casing works. Each branch then writes the
        ' canonical casing back into soap_action, which the caller sees because it is ByRef.
        soap_action = LCase(soap_action)
        Select Case soap_action
            Case "activateactivity"
                soap_action = "ActivateActivity"
                CCO.Workflow.ActivateActivity(inDom, outDom)
            Case "additem"
                soap_action = "AddItem"
                CCO.AddItem.Main(inDom, outDom)
            Case "applyaml"
                soap_action = "ApplyAML"
                CCO.Utilities.ApplyAML(inDom, outDom, writer)
            Case "applyitem"
                soap_action = "ApplyItem"
                CCO.ApplyItem.Invoke_ApplyItem(inDom, outDom)
            Case "applymethod"
                soap_action = "ApplyMethod"
                CCO.ApplyItem.ApplyMethod(inDom, outDom)
            Case "applysql"
                soap_action = "ApplySQL"
                ' sec_chk turns on superuser checks for ApplySQL, ApplyUpdate, ClearCache,
                ' LoadCache, ResetServerCache, SaveCache, SetNullBooleanTo0, ServerErrorTest and
                ' CacheDiag. ApplyTemplate and DBUpdateToolApplySOAP pass False, so those actions
                ' then run unchecked. No other branch checks here.
                If sec_chk Then
                    CCO.Permissions.error_if_not_superuser(soap_action)
                End If
                CCO.ApplyItem.ApplySQL(inDom, outDom)
            Case "applyupdate"
                soap_action = "ApplyUpdate"
                If sec_chk Then
                    CCO.Permissions.error_if_not_superuser(soap_action)
                End If
                CCO.Utilities.ApplyUpdate(inDom, outDom)
            Case "buildprocessreport"
                soap_action = "BuildProcessReport"
                CCO.Workflow.BuildProcessReport(inDom, outDom)
            Case "cancelworkflow"
                soap_action = "CancelWorkflow"
                CCO.Workflow.cancelWorkflow(inDom, outDom)
            Case "clearcache"
                soap_action = "ClearCache"
                If sec_chk Then
                    CCO.Permissions.error_if_not_superuser(soap_action)
                End If
                CCO.Cache.ClearCache(inDom, outDom)
            Case "clearhistory"
                soap_action = "ClearHistory"
                CCO.DB.ClearHistory(inDom, outDom)
            Case "cloneform"
                soap_action = "CloneForm"
                CCO.Utilities.CloneForm(inDom, outDom)
            Case "closeworkflow"
                soap_action = "CloseWorkflow"
                CCO.Workflow.CloseWorkflow(inDom, outDom)
            Case "copyitem"
                soap_action = "CopyItem"
                CCO.ExportImport.CopyItem(inDom, outDom)
            Case "copyitem2"
                soap_action = "CopyItem2"
                CCO.ExportImport.CopyItem2(inDom, outDom)
            Case "createitem"
                soap_action = "CreateItem"
                CCO.ItemMethods.CreateItem(inDom, outDom)
            Case "deleteitem"
                soap_action = "DeleteItem"
                CCO.ItemMethods.DeleteItem(inDom, outDom)
            Case "deleteusers"
                soap_action = "DeleteUsers"
                CCO.Utilities.DeleteUsers(inDom, outDom)
            Case "edititem"
                soap_action = "EditItem"
                CCO.ApplyItem.EditItem(inDom, outDom)
            Case "evaluateactivity"
                soap_action = "EvaluateActivity"
                CCO.Workflow.EvaluateActivity(inDom, outDom)
            Case "executeescalations"
                soap_action = "ExecuteEscalations"
                CCO.Workflow.ExecuteEscalations(inDom, outDom)
            Case "executereminders"
                soap_action = "ExecuteReminders"
                CCO.Workflow.ExecuteReminders(inDom, outDom)
            Case "exportitemtype"
                soap_action = "ExportItemType"
                CCO.ExportImport.ExportItemType(inDom, outDom)
            Case "checkimporteditemtype"
                soap_action = "CheckImportedItemType"
                CCO.ExportImport.CheckImportedItemType(inDom, outDom)
            Case "generatenewguid"
                soap_action = "GenerateNewGUID"
                CCO.Utilities.GenerateNewGUID(inDom, outDom)
            Case "generatenewguidex"
                soap_action = "GenerateNewGUIDEx"
                CCO.Utilities.GenerateNewGUIDEx(inDom, outDom)
            Case "generateparametersgrid"
                soap_action = "GenerateParametersGrid"
                CCO.GetItemGrid.GenerateParametersGrid(inDom, outDom)
            Case "generaterelationshipstabbar"
                soap_action = "GenerateRelationshipsTabbar"
                CCO.GetItemGrid.GenerateRelationshipsTabbar(inDom, outDom)
            Case "generaterelationshipstable"
                soap_action = "GenerateRelationshipsTable"
                CCO.GetItemGrid.GenerateRelationshipsTable(inDom, outDom)
            Case "getaffecteditems"
                soap_action = "GetAffectedItems"
                CCO.ItemMethods.GetAffectedItems(inDom, outDom)
            Case "getassignedactivities"
                soap_action = "GetAssignedActivities"
                CCO.Workflow.GetAssignedActivities(inDom, outDom)
            Case "getassignedtasks"
                soap_action = "GetAssignedTasks"
                CCO.Tasks.GetAssignedTasks(inDom, outDom)
            Case "getcurrentuserid"
                soap_action = "GetCurrentUserID"
                CCO.DB.GetCurrentUserID(inDom, outDom)
            Case "gethistoryitems"
                soap_action = "GetHistoryItems"
                CCO.GetItem.GetHistoryItems(inDom, outDom)
            Case "getidentitylist"
                soap_action = "GetIdentityList"
                CCO.Permissions.GetIdentityList(inDom, outDom)
            Case "getitem"
                soap_action = "GetItem"

                ' GetItem streams through the writer when experimental_GetItem is "yes" and a
                ' writer is given; outDom is then set to Nothing for the caller.
                experementalFlag = CStr(InnovatorApplication.GetOperatingParameter("experimental_GetItem", "no")) = "yes"
                If (experementalFlag) AndAlso (writer IsNot Nothing) Then
                    Aras.Server.CoreCS.Request.Process(inDom, writer, CCO)
                    outDom = Nothing
                Else
                    CCO.GetItem.ProcessGetItem(inDom, outDom)
                End If
            Case "getitemallversions"
                soap_action = "GetItemAllVersions"
                CCO.GetItem.GetItemAllVersions(inDom, outDom)
            Case "getitemlastversion"
                soap_action = "GetItemLastVersion"
                CCO.GetItem.GetItemLastVersion(inDom, outDom)
            Case "getitemnextstates"
                soap_action = "GetItemNextStates"
                CCO.LifeCycle.GetItemNextStates(inDom, outDom)
            Case "getitemrelationships"
                soap_action = "GetItemRelationships"
                CCO.GetItem.GetItemRelationships(inDom, outDom)
            Case "getitemtypebyformid"
                soap_action = "GetItemTypeByFormID"
                CCO.Utilities.GetItemTypeByFormID(inDom, outDom)
            Case "getitemwhereused"
                soap_action = "GetItemWhereUsed"
                CCO.GetItem.GetItemWhereUsed(inDom, outDom)
            Case "getlistvalues"
                soap_action = "GetListValues"
                CCO.GetItem.GetListValues(inDom, outDom)
            Case "getmaintreeitems"
                soap_action = "GetMainTreeItems"
                CCO.GetItemGrid.GetMainTreeItems(inDom, outDom)
            Case "getnextsequence"
                soap_action = "GetNextSequence"
                CCO.DB.GetNextSequence(inDom, outDom)
            Case "getpermissionsforclient"
                soap_action = "GetPermissionsForClient"
                CCO.Permissions.GetPermissionsForClient(inDom, outDom)
            Case "getuserslist"
                soap_action = "GetUsersList"
                CCO.Utilities.GetUsersList(inDom, outDom)
            Case "getuserworkingdirectory"
                soap_action = "GetUserWorkingDirectory"
                CCO.DB.GetUserWorkingDirectory(inDom, outDom)
            Case "instantiateworkflow"
                soap_action = "InstantiateWorkflow"
                CCO.Workflow.InstantiateWorkflow(inDom, outDom)
            Case "loadcache"
                soap_action = "LoadCache"
                If sec_chk Then
                    CCO.Permissions.error_if_not_superuser(soap_action)
                End If
                CCO.Cache.loadCache(inDom, outDom)
            Case "loadprocessinstance"
                soap_action = "LoadProcessInstance"
                CCO.Workflow.LoadProcessInstance(inDom, outDom)
            Case "lockitem"
                soap_action = "LockItem"
                CCO.ItemMethods.LockItem(inDom, outDom)
            Case "logoff"
                soap_action = "LogOff"
                CCO.Permissions.Logoff(inDom, outDom)
            Case "mergeitem"
                soap_action = "MergeItem"
                CCO.ApplyItem.MergeItem(inDom, outDom)
            Case "newitem"
                soap_action = "NewItem"
                CCO.ApplyItem.newItem(inDom, outDom)
            Case "newrelationship"
                soap_action = "NewRelationship"
                CCO.ApplyItem.NewRelationship(inDom, outDom)
            Case "populaterelationshipsgrid"
                soap_action = "PopulateRelationshipsGrid"
                CCO.GetItemGrid.PopulateRelationshipsGrid(inDom, outDom)
            Case "populaterelationshipstable"
                soap_action = "PopulateRelationshipsTable"
                CCO.GetItemGrid.PopulateRelationshipsTable(inDom, outDom)
            Case "populaterelationshipstables"
                soap_action = "PopulateRelationshipsTables"
                CCO.GetItemGrid.PopulateRelationshipsTables(inDom, outDom)
            Case "promoteitem"
                soap_action = "PromoteItem"
                CCO.LifeCycle.PromoteItem(inDom, outDom)
            Case "purgeitem"
                soap_action = "PurgeItem"
                CCO.ItemMethods.PurgeItem(inDom, outDom)
            Case "reassignactivity"
                soap_action = "ReassignActivity"
                CCO.Workflow.ReAssignActivity(inDom, outDom)
            Case "rebuildkeyedname"
                soap_action = "RebuildKeyedName"
                CCO.DB.RebuildKeyedName(inDom, outDom)
            Case "rebuildview"
                soap_action = "RebuildView"
                CCO.Utilities.RebuildView(inDom, outDom)
            Case "resetallitemsaccess"
                soap_action = "ResetAllItemsAccess"
                CCO.Permissions.ResetAllItemsAccess(inDom, outDom)
            Case "resetitemaccess"
                soap_action = "ResetItemAccess"
                CCO.Permissions.ResetItemAccess(inDom, outDom)
            Case "resetlifecycle"
                soap_action = "ResetLifeCycle"
                CCO.LifeCycle.ResetLifecycle(inDom, outDom)
            Case "resetservercache"
                soap_action = "ResetServerCache"
                If sec_chk Then
                    CCO.Permissions.error_if_not_superuser(soap_action)
                End If
                CCO.Cache.ResetServerCache(inDom, outDom)
            Case "savecache"
                soap_action = "SaveCache"
                If sec_chk Then
                    CCO.Permissions.error_if_not_superuser(soap_action)
                End If
                CCO.Cache.saveCache(inDom, outDom)
            Case "setdefaultlifecycle"
                soap_action = "SetDefaultLifeCycle"
                CCO.LifeCycle.SetDefaultLifecycle(inDom, outDom)
            Case "setnullbooleanto0"
                soap_action = "SetNullBooleanTo0"
                If sec_chk Then
                    CCO.Permissions.error_if_not_superuser(soap_action)
                End If
                CCO.Utilities.setNullBooleanTo0(inDom, outDom)
            Case "setuserworkingdirectory"
                soap_action = "SetUserWorkingDirectory"
                CCO.DB.SetUserWorkingDirectory(inDom, outDom)
            Case "skipitem"
                soap_action = "SkipItem"
                CCO.ApplyItem.SkipItem(inDom, outDom)
            Case "startdefaultworkflow"
                soap_action = "StartDefaultWorkflow"
                CCO.Workflow.StartDefaultWorkflow(inDom, outDom)
            Case "startnamedworkflow"
                soap_action = "StartNamedWorkflow"
                CCO.Workflow.StartNamedWorkflow(inDom, outDom)
            Case "startworkflow"
                soap_action = "StartWorkflow"
                CCO.Workflow.startWorkflow(inDom, outDom)
            Case "testfunction"
                soap_action = "TestFunction"
                CCO.Utilities.TestFunction(inDom, outDom)
            Case "unlockall"
                soap_action = "UnlockAll"
                CCO.DB.unlockAll(inDom, outDom)
            Case "unlockitem"
                soap_action = "UnlockItem"
                CCO.ItemMethods.UnlockItem(inDom, outDom)
            Case "updateitem"
                soap_action = "UpdateItem"
                CCO.UpdateItem.UpdateItem(inDom, outDom)
            Case "validateuser"
                soap_action = "ValidateUser"
                CCO.Permissions.ValidateUser(inDom, outDom)
            Case "validatevote"
                soap_action = "ValidateVote"
                CCO.Workflow.ValidateVote(inDom, outDom)
            Case "validateworkflowmap"
                soap_action = "ValidateWorkflowMap"
                CCO.Workflow.ValidateWorkflowMap(inDom, outDom)
            Case "servererrortest"
                soap_action = "ServerErrorTest"
                If sec_chk Then
                    CCO.Permissions.error_if_not_superuser(soap_action)
                End If
                CCO.Utilities.ServerErrorTest(inDom, outDom)
            Case "logmessage"
                soap_action = "LogMessage"
                CCO.Utilities.LogMessage(inDom, outDom)
            Case "compilemethod"
                soap_action = "CompileMethod"
                CCO.ApplyItem.CompileMethod(inDom, outDom)
            Case "cachediag"
                soap_action = "CacheDiag"
                If sec_chk Then
                    CCO.Permissions.error_if_not_superuser(soap_action)
                End If
                CCO.Cache.CacheDiag(inDom, outDom)
            Case "transformvaultserverurl"
                soap_action = "TransformVaultServerURL"
                ' Handled by this instance's own TransformVaultServerURL instead of going through
                ' CCO.Utilities.
                TransformVaultServerURL(inDom, outDom)
            Case "getitemtypeforclient"
                soap_action = "GetItemTypeForClient"
                CCO.GetItem.GetItemTypeForClient(inDom, outDom)
            Case "getformfordisplay"
                soap_action = "GetFormForDisplay"
                CCO.GetItem.GetFormForDisplay(inDom, outDom)
            Case "getconfigurablegridmetadata"
                soap_action = "GetConfigurableGridMetadata"
                CCO.GetItemGrid.GetConfigurableGridMetadata(inDom, outDom)
            Case Else
                ' Unknown actions give error 5, and soap_action is still lowercase at this point.
                errorDetail = CCO.ErrorLookup.Lookup("ApplySoapAction_ActionNotSupported", soap_action)
                CCO.XML.SetErrorMessage(outDom, 5, errorDetail, "Utilities: ApplySoapAction" & soap_action & " is not supported")
        End Select

    End Sub

    Public Sub TransformVaultServerURL(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        ' Client-side resolution uses only request values and no operating parameter overrides; a
        ' missing url element resolves "".
        Dim urlNode As XmlNode = inDom.SelectSingleNode("//url")
        Dim url As String = ""
        If (Not IsNothing(urlNode)) Then
            url = urlNode.InnerText
        End If
        url = transform_url(url, Me.CCO.Request.ServerVariables, False)

        Me.MakeResponseMessage(outDom, url)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function transform_url(ByVal input_url As String, ByVal table As System.Collections.Specialized.NameValueCollection, ByVal for_server As Boolean) As String
        ' URLs without "$" are returned exactly as given, letter case included.
        If input_url.IndexOf("$") < 0 Then Return input_url

        Dim SCRIPT_NAME As String = table("SCRIPT_NAME")
        Dim SERVER_NAME As String = table("SERVER_NAME")
        Dim SERVER_PORT As String = table("SERVER_PORT")
        Dim SERVER_PORT_SECURE As String = table("SERVER_PORT_SECURE")
        Dim HTTP_HOST As String = table("HTTP_HOST")
        Dim HTTPS As String = table("HTTPS")
        Dim URL As String = table("URL")

        Dim http_prefix_server As String
        Dim http_host_server As String
        Dim http_port_server As String
        Dim http_path_server As String
        Dim http_folder_server As String
        Dim http_prefix_client As String
        Dim http_host_client As String
        Dim http_port_client As String
        Dim http_path_client As String
        Dim http_folder_client As String

        ' Server parts come from SERVER_NAME, SERVER_PORT and SERVER_PORT_SECURE. The port part is
        ' empty for the scheme's default port (80 for http, 443 for https) and ":port" otherwise.
        http_host_server = SERVER_NAME

        If SERVER_PORT_SECURE = "0" Then
            http_prefix_server = "http://"
            If SERVER_PORT <> "80" Then
                http_port_server = ":" + SERVER_PORT
            Else
                http_port_server = ""
            End If
        Else
            http_prefix_server = "https://"
            If SERVER_PORT <> "443" Then
                http_port_server = ":" + SERVER_PORT
            Else
                http_port_server = ""
            End If
        End If

        ' Client host and port come from HTTP_HOST, split at the first ":", so "web01:8080" gives
        ' host "web01" and port "8080".
        Dim n As Integer = HTTP_HOST.IndexOf(":")
        If n < 0 Then
            http_host_client = HTTP_HOST
            http_port_client = ""
        Else
            http_host_client = HTTP_HOST.Substring(0, n)
            http_port_client = HTTP_HOST.Substring(n + 1)
        End If

        ' HTTPS "off" marks a plain client request, and port 80 is then dropped.
        If HTTPS = "off" Then
            http_prefix_client = "http://"
            If http_port_client = "80" Then
                http_port_client = ""
            Else
                http_port_client = ":" + http_port_client
            End If
        Else
            http_prefix_client = "https://"
            http_prefix_client = "http://"
            If http_port_client = "443" Then
                http_port_client = ""
            Else
                http_port_client = ":" + http_port_client
            End If
        End If

        Dim s1 As String, s2 As String

        ' Path and folder come from the script path without its file name, split at the last "/".
        ' "/app/Server/x.aspx" gives path "/app" and folder "/Server"; "/Server/x.aspx" gives "/"
        ' and "Server" without a slash; a script at the root gives "/" and "".
        n = SCRIPT_NAME.LastIndexOf("/")
        If n > 0 Then
            s2 = SCRIPT_NAME.Substring(0, n)

            n = s2.LastIndexOf("/")
            If n > 0 Then
                http_path_server = s2.Substring(0, n)
                http_folder_server = s2.Substring(n)
            Else
                http_path_server = "/"
                http_folder_server = s2.Substring(1)
            End If
        Else
            http_path_server = "/"
            http_folder_server = ""
        End If

        ' The same split on the URL variable gives the client path and folder.
        n = URL.LastIndexOf("/")
        If n > 0 Then
            s1 = URL.Substring(0, n)

            n = s1.LastIndexOf("/")
            If n > 0 Then
                http_path_client = s1.Substring(0, n)
                http_folder_client = s1.Substring(n)
            Else
                http_path_client = "/"
                http_folder_client = s1.Substring(1)
            End If
        Else
            http_path_client = "/"
            http_folder_client = ""
        End If

        ' For server use, each of the ten parts can be replaced by an operating parameter of the
        ' same name in upper case, falling back to the value derived above.
        If for_server Then
            http_prefix_server = CStr(InnovatorApplication.GetOperatingParameter("HTTP_PREFIX_SERVER", http_prefix_server))
            http_host_server = CStr(InnovatorApplication.GetOperatingParameter("HTTP_HOST_SERVER", http_host_server))
            http_port_server = CStr(InnovatorApplication.GetOperatingParameter("HTTP_PORT_SERVER", http_port_server))
            http_path_server = CStr(InnovatorApplication.GetOperatingParameter("HTTP_PATH_SERVER", http_path_server))
            http_folder_server = CStr(InnovatorApplication.GetOperatingParameter("HTTP_FOLDER_SERVER", http_folder_server))
            http_prefix_client = CStr(InnovatorApplication.GetOperatingParameter("HTTP_PREFIX_CLIENT", http_prefix_client))
            http_host_client = CStr(InnovatorApplication.GetOperatingParameter("HTTP_HOST_CLIENT", http_host_client))
            http_port_client = CStr(InnovatorApplication.GetOperatingParameter("HTTP_PORT_CLIENT", http_port_client))
            http_path_client = CStr(InnovatorApplication.GetOperatingParameter("HTTP_PATH_CLIENT", http_path_client))
            http_folder_client = CStr(InnovatorApplication.GetOperatingParameter("HTTP_FOLDER_CLIENT", http_folder_client))
        End If

        ' The URL is lowercased first so placeholders such as "$[HTTP_HOST_SERVER]" match in any
        ' case, which also leaves the rest of the returned URL in lowercase.
        s1 = LCase(input_url)
        s1 = Replace(s1, "$[http_prefix_server]", http_prefix_server)
        s1 = Replace(s1, "$[http_host_server]", http_host_server)
        s1 = Replace(s1, "$[http_port_server]", http_port_server)
        s1 = Replace(s1, "$[http_path_server]", http_path_server)
        s1 = Replace(s1, "$[http_folder_server]", http_folder_server)
        s1 = Replace(s1, "$[http_prefix_client]", http_prefix_client)
        s1 = Replace(s1, "$[http_host_client]", http_host_client)
        s1 = Replace(s1, "$[http_port_client]", http_port_client)
        s1 = Replace(s1, "$[http_path_client]", http_path_client)
        s1 = Replace(s1, "$[http_folder_client]", http_folder_client)

        Return s1
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function GetVarValue(ByVal name As String, ByVal deflt As String) As String
        ' Returns the value attribute of the cached variable, or deflt when no variable by that
        ' name is cached.
        Dim item As XmlElement = CCO.Cache.GetVarFromCache(name)
        If IsNothing(item) Then
            Return deflt
        End If
        Return item.GetAttribute("value")
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function ApplyTemplate(ByVal name As String, ByVal action As String, ByVal key1 As String, ByVal val1 As String) As XmlDocument
        ' Fills a request from the named template with one key/value pair, runs the action with
        ' sec_chk False, and returns the new response document.
        Dim inDom As XmlDocument = CCO.XML.CreateXMLDocument()
        Dim outDom As XmlDocument = CCO.XML.CreateXMLDocument()
        CCO.XML.LoadTemplate(inDom, name, key1, val1)
        ApplySoapAction(action, inDom, outDom, False)
        Return outDom
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function ApplyTemplate(ByVal name As String, ByVal action As String, ByVal key1 As String, ByVal val1 As String, ByVal key2 As String, ByVal val2 As String) As XmlDocument
        ' Same as the one-pair form, with two key/value pairs for the template.
        Dim inDom As XmlDocument = CCO.XML.CreateXMLDocument()
        Dim outDom As XmlDocument = CCO.XML.CreateXMLDocument()
        CCO.XML.LoadTemplate(inDom, name, key1, val1, key2, val2)
        ApplySoapAction(action, inDom, outDom, False)
        Return outDom
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function ApplyTemplate(ByVal name As String, ByVal action As String, ByVal key1 As String, ByVal val1 As String, ByVal key2 As String, ByVal val2 As String, ByVal key3 As String, ByVal val3 As String) As XmlDocument
        ' Same as the one-pair form, with three key/value pairs for the template.
        Dim inDom As XmlDocument = CCO.XML.CreateXMLDocument()
        Dim outDom As XmlDocument = CCO.XML.CreateXMLDocument()
        CCO.XML.LoadTemplate(inDom, name, key1, val1, key2, val2, key3, val3)
        ApplySoapAction(action, inDom, outDom, False)
        Return outDom
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub GetMappedPath(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Replies with the physical path for the path attribute of the first Item; no Item gives
        ' error 1.
        Dim Item As XmlElement = CType(inDom.SelectSingleNode("//Item"), XmlElement)
        If Not IsNothing(Item) Then
            Dim path As String = Item.GetAttribute("path")
            CCO.Utilities.MakeResponseMessage(outDom, CCO.Server.MapPath(path))
        Else
            Dim errorDetail As String = CCO.ErrorLookup.Lookup("GetMappedPath_MalformedXML")
            CCO.Utilities.SetErrorMessage(outDom, 1, errorDetail, "Utilities: GetMappedPath: " & errorDetail)
        End If
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Private Function ItemHasServerEvents(ByVal itemTypeID As String) As Boolean
        ' True if the item type has at least one of these five after-events cached; otherwise
        ' False.
        Dim list As String()
        Dim eventTypeName As String
        list = New String() {"onAfterAdd", "onAfterUpdate", "onAfterMethod", "onAfterUnlock", "onAfterLock"}

        For Each eventTypeName In list
            If Me.CCO.Cache.GetEventFromCache(itemTypeID, eventTypeName).Count <> 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Friend Sub SetDoGetItemAttribute(ByVal item As XmlElement)
        ' The top item gets doGetItem "1" when the attribute is absent or empty, and an explicit
        ' value is kept.
        If IsNothing(item) Then
            Return
        End If

        Dim doGetItemValue As String = item.GetAttribute("doGetItem")
        If doGetItemValue.Equals("") Then
            item.SetAttribute("doGetItem", "1")
        End If

        Me.SetDoGetItemAttributeToChildNodes(item)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Private Sub SetDoGetItemAttributeToChildNodes(ByVal item As XmlElement)
        If IsNothing(item) Then
            Return
        End If

        ' Selects Items one level below any direct child element that lack doGetItem or have it
        ' empty. Because @action != 'merge' holds for any present action other than merge, every
        ' Item with an action attribute except merge is kept, and Items with no action attribute
        ' are not selected.
        Dim children As XmlNodeList = item.SelectNodes( _
                        "*/Item[@action = 'add' or @action='create' or @action != 'merge' or @action='lock'" & _
                        " or @action='unlock'][not(@doGetItem) or @doGetItem = '']")
        Dim selectedItem As XmlElement
        Dim doGetItemValue As String
        For Each selectedItem In children
            ' "1" only when the type has one of the after-events. The type id comes from typeId
            ' or, failing that, from the type name through the cache; if neither resolves,
            ' doGetItem is left unset, but the recursion below still runs.
            doGetItemValue = "0"

            Dim itemTypeAttribute As String
            itemTypeAttribute = selectedItem.GetAttribute("typeId")
            Dim typeName As String
            Dim itemType As XmlElement

            If (itemTypeAttribute.Length = 0) Then
                typeName = selectedItem.GetAttribute("type")

                If (typeName.Length > 0) Then
                    itemType = CCO.XML.GetItemTypeFromCache(typeName, "name")
                    If Not itemType Is Nothing Then
                        itemTypeAttribute = itemType.GetAttribute("id")
                    End If
                End If
            End If

            If (itemTypeAttribute.Length > 0) Then
                If Me.ItemHasServerEvents(itemTypeAttribute) Then
                    doGetItemValue = "1"
                End If
                selectedItem.SetAttribute("doGetItem", doGetItemValue)
            End If

            ' Recurses into each selected item so that deeper levels get the same treatment.
            SetDoGetItemAttributeToChildNodes(selectedItem)
        Next
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////////
    Public Shared Function starts_with(ByVal str1 As String, ByVal str2 As String) As Boolean
        ' True only when str1 begins with str2 followed by "/": "a/b/c" starts with "a/b", but
        ' "a/bc" and "a/b" itself do not. Regex.Escape makes str2 match literally.
        If str2.Length > str1.Length Then
            Return False
        End If
        Dim r As Regex = New Regex("^" & Regex.Escape(str2) & "/", RegexOptions.CultureInvariant)
        If r.IsMatch(str1) Then
            Return True
        End If
        Return False
    End Function

    Friend Function GetIdsListToProcess(ByVal item As XmlElement, ByVal itemType As XmlElement) As ArrayList
        Dim result As New ArrayList()

        ' A non-empty id attribute wins and is returned alone, with no query.
        Dim id As String = item.GetAttribute("id")
        If (id.Length <> 0) Then
            result.Add(id)
            Return result
        End If

        ' Otherwise the where attribute is placed as written after WHERE in a query on the item
        ' type's instance_data table; with no where either, NeitherIdNorWhereIsSpecifiedException
        ' is thrown.
        Dim where As String = item.GetAttribute("where")
        If (where.Length = 0) Then
            Throw New NeitherIdNorWhereIsSpecifiedException()
        End If

        Dim tableName As String = InnDatabase.GetTableName(itemType.GetAttribute("instance_data"))
        Dim sql As String = " SELECT id " & _
                            " FROM " & tableName & _
                            " WHERE " & where
        Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelect(sql)
        ' Every matching id is collected; zero rows closes the recordset and throws
        ' NoItemsFoundUsingWhereCriteriaException, so a returned list is never empty.
        If Not rs.Eof Then
            While Not rs.Eof
                result.Add(CType(rs.Item("id"), String))
                rs.MoveNext()
            End While
        Else
            rs.Close()
            Throw New NoItemsFoundUsingWhereCriteriaException(where)
        End If
        rs.Close()
        rs = Nothing

        Return result
    End Function

End Class
