Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>The experimental get (Aras.Server.CoreCS.Request.Process) through the request flow.</summary>
Public Class CoreCSTests
    ''' <summary>
    ''' ItemType that every item in these tests is added to and queried from. Its table is
    ''' [PERMISSION_TEST], which the raw where clause below names.
    ''' </summary>
    Private Const TestType As String = "Permission Test"

    ''' <summary>One request with the session's experimental_GetItem set; the answer is what went to the writer, or outDom.</summary>
    Private Shared Function Serve(ByVal action As String, ByVal body As String, ByVal experimental As Boolean, Optional ByVal login As String = TestServer.Admin) As XmlDocument
        ' A new call context for each request, with the experimental_GetItem session value set to
        ' yes or no before serving.
        Dim CCO As CallContext = TestServer.NewCallContext(action)
        CCO.Session("experimental_GetItem") = If(experimental, "yes", "no")
        Dim inDom As New XmlDocument(), writer As New StringWriter()
        ' The body goes inside a SOAP envelope in the standard envelope namespace, as ServeAction
        ' reads it from inDom.
        inDom.LoadXml("<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>" & body & "</SOAP-ENV:Body></SOAP-ENV:Envelope>")
        Dim outDom As XmlDocument = CCO.XML.CreateXMLDocument()
        ' The database is opened before the Try, so the Finally always has connections to close.
        TestServer.OpenDatabase(CCO)
        Try
            InnovatorServer.ServeAction(CCO, action, login, TestServer.AdminPassword, inDom, outDom, writer)
        Finally
            ' Closed in Finally so that an exception from ServeAction still releases the
            ' connections.
            CCO.DB.CloseDBConnections()
        End Try
        ' The experimental path must answer through the writer. If outDom is still set afterwards,
        ' the test fails with its XML as the message.
        If experimental AndAlso outDom IsNot Nothing Then Assert.Fail(outDom.OuterXml)
        ' On the standard path outDom holds the answer; otherwise the text sent to the writer is
        ' parsed into a document.
        If outDom IsNot Nothing Then Return outDom
        Dim written As New XmlDocument()
        written.LoadXml(writer.ToString())
        Return written
    End Function

    Private Shared Function NewName() As String
        ' Each test uses this as a name prefix, and its like queries on prefix* assume no other
        ' items share it.
        Return "cs" & Uniq()
    End Function

    Private Shared Function NewUser() As String
        ' The identity id is chosen here so the Alias in the same request can point at it.
        Dim login As String = "u_" & Uniq(), identity As String = Guid.NewGuid().ToString("N").ToUpper()
        ' Identity, User and the Alias linking them go in one AML request. The password is
        ' TestServer.AdminPassword because Serve logs in with that password for every login.
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Identity' action='add' id='" & identity & "'><name>" & login & "</name></Item>" &
            "<Item type='User' action='add'><login_name>" & login & "</login_name><password>" & TestServer.AdminPassword & "</password><logon_enabled>1</logon_enabled>" &
            "<Relationships><Item type='Alias' action='add'><related_id>" & identity & "</related_id></Item></Relationships></Item>")))
        Return login
    End Function

    Private Shared Sub Add(ByVal name As String, ByVal value As String, Optional ByVal login As String = TestServer.Admin)
        ' Adds as the given login, so created_by_id is that user. The Creator access test relies
        ' on this.
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='" & TestType & "' action='add'><name>" & name & "</name><value>" & value & "</value></Item>", login)))
    End Sub

    Private Shared Function Texts(ByVal dom As XmlDocument, ByVal xpath As String) As String()
        ' Sorted texts make comparisons independent of the order rows come back in. The orderBy
        ' test reads its names unsorted instead.
        Return dom.SelectNodes(xpath).Cast(Of XmlNode)().Select(Function(n) n.InnerText).OrderBy(Function(t) t).ToArray()
    End Function

    <Fact>
    Public Sub GetItem_and_ApplyAML_get_answer_like_the_standard_get()
        Dim prefix As String = NewName()
        Add(prefix & "a", "1")
        Add(prefix & "b", "2")
        ' select limits the properties returned, and the like pattern with * matches only this
        ' test's two items.
        Dim query As String = "<Item type='" & TestType & "' action='get' select='name,value,created_by_id'><name condition='like'>" & prefix & "*</name></Item>"
        ' The standard get is the reference answer.
        Dim standard As XmlDocument = Serve("GetItem", query, False)
        ' Both entry points run through the experimental get: GetItem directly, and ApplyAML with
        ' the query inside an AML root.
        For Each answer As XmlDocument In {Serve("GetItem", query, True), Serve("ApplyAML", "<AML>" & query & "</AML>", True)}
            Assert.Null(TestServer.Fault(answer))
            Assert.Equal(Texts(standard, "/Envelope/Body/Result/Item/@id"), Texts(answer, "/Envelope/Body/Result/Item/@id"))
            Assert.Equal({prefix & "a", prefix & "b"}, Texts(answer, "//Result/Item/name"))
            Assert.Equal({"1", "2"}, Texts(answer, "//Result/Item/value"))
            ' created_by_id comes back as the id text, with a type attribute naming User.
            Dim creator As XmlElement = answer.SelectSingleNode("//Result/Item/created_by_id")
            Assert.Equal("A5000000000000000000000000000001", creator.InnerText)
            Assert.Equal("User", creator.GetAttribute("type"))
            ' Properties outside select, such as modified_on, are left out.
            Assert.Null(answer.SelectSingleNode("//Result/Item/modified_on"))
        Next
    End Sub

    <Fact>
    Public Sub Experimental_get_keeps_only_what_the_user_may_get()
        Dim prefix As String = NewName(), login As String = NewUser()
        Add(prefix & "admin", "x")
        Add(prefix & "user", "y", login)
        Dim query As String = "<Item type='" & TestType & "' action='get' select='name'><name condition='like'>" & prefix & "*</name></Item>"
        ' Admin sees both items, whoever created them.
        Assert.Equal({prefix & "admin", prefix & "user"}, Texts(Serve("GetItem", query, True), "//Result/Item/name"))
        ' the plain user sees only the item it created (Creator may get), as with the standard get
        Assert.Equal({prefix & "user"}, Texts(Serve("GetItem", query, True, login), "//Result/Item/name"))
        ' The standard get gives the plain user the same single item.
        Assert.Equal({prefix & "user"}, Texts(Serve("GetItem", query, False, login), "//Result/Item/name"))
        ' nothing it may get: the "no items" fault with faultcode 0
        Dim none As XmlDocument = Serve("GetItem", "<Item type='" & TestType & "' action='get'><name>" & prefix & "admin</name></Item>", True, login)
        ' The fault code, not an empty Result, marks that nothing may be returned.
        Assert.Equal("0", none.SelectSingleNode("//Fault/faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub Experimental_get_follows_id_where_conditions_and_order()
        Dim prefix As String = NewName()
        Add(prefix & "b", "2")
        Add(prefix & "a", "1")
        ' orderBy='name' must put a before b even though b was added first, so the names are read
        ' unsorted here.
        Dim all As XmlDocument = Serve("GetItem", "<Item type='" & TestType & "' action='get' select='name' orderBy='name'><name condition='like'>" & prefix & "*</name></Item>", True)
        Assert.Equal({prefix & "a", prefix & "b"}, all.SelectNodes("//Result/Item/name").Cast(Of XmlNode)().Select(Function(n) n.InnerText).ToArray())
        Dim id As String = all.SelectSingleNode("//Result/Item/@id").Value
        ' The first item of that ordered answer is the a item, so its id fetches a alone.
        Assert.Equal({prefix & "a"}, Texts(Serve("GetItem", "<Item type='" & TestType & "' action='get' id='" & id & "' select='name'/>", True), "//Result/Item/name"))
        ' A raw SQL where clause on the [PERMISSION_TEST] table.
        Assert.Equal({prefix & "b"}, Texts(Serve("GetItem", "<Item type='" & TestType & "' action='get' where=""[PERMISSION_TEST].name='" & prefix & "b'"" select='name'/>", True), "//Result/Item/name"))
        ' Two criteria combine with AND: like prefix* and value greater than 1. Only b, with value
        ' 2, passes; a has value 1.
        Assert.Equal({prefix & "b"}, Texts(Serve("GetItem", "<Item type='" & TestType & "' action='get' select='name'><name condition='like'>" & prefix & "*</name><value condition='gt'>1</value></Item>", True), "//Result/Item/name"))
        ' An unknown type gives exactly this fault string.
        Assert.Equal("ItemType No Such Type not found", TestServer.Fault(Serve("GetItem", "<Item type='No Such Type' action='get'/>", True)))
    End Sub

    <Fact>
    Public Sub Experimental_get_answers_no_more_than_the_standard_get()
        Dim prefix As String = NewName()
        Add(prefix & "a", "1")
        Add(prefix & "b", "2")
        Add(prefix & "c", "3")
        ' The query is left unclosed. Each request below appends its own extra criterion and the
        ' closing tag.
        Dim query As String = "<Item type='" & TestType & "' action='get' select='name'><name condition='like'>" & prefix & "*</name>"
        ' Together with the like criterion, the in list keeps a and c and drops b.
        Assert.Equal({prefix & "a", prefix & "c"}, Texts(Serve("GetItem", query & "<name condition='in'>'" & prefix & "a','" & prefix & "c'</name></Item>", True), "//Result/Item/name"))
        ' between '2' and '3' keeps the items with values 2 and 3, that is b and c.
        Assert.Equal({prefix & "b", prefix & "c"}, Texts(Serve("GetItem", query & "<value condition='between'>'2' and '3'</value></Item>", True), "//Result/Item/name"))
        ' a nested Item criterion (no item was created by a user of that login): the answer of the standard get
        query &= "<created_by_id><Item type='User' action='get'><login_name>no such login</login_name></Item></created_by_id></Item>"
        ' The nested Item criterion makes the standard get the reference answer here.
        Dim standard As XmlDocument = Serve("GetItem", query, False)
        ' The standard answer is the no-items fault, code 0.
        Assert.Equal("0", standard.SelectSingleNode("//Fault/faultcode").InnerText)
        ' The whole experimental document must equal the standard one, not only its code.
        Assert.Equal(standard.DocumentElement.OuterXml, Serve("GetItem", query, True).DocumentElement.OuterXml)
    End Sub

    <Fact>
    Public Sub Experimental_get_fires_onBeforeGet_and_onAfterGet()
        Dim name As String = NewName()
        ' The item named after gets a fresh value, so the later query on name and value finds only
        ' this test's item.
        Add("after", name)
        ' onBeforeGet refuses the name 'forbidden': the same fault code 3 as the standard get
        Dim query As String = "<Item type='" & TestType & "' action='get'><name>forbidden</name></Item>"
        ' Both paths are served so that their fault strings can be compared.
        Dim standard As XmlDocument = Serve("GetItem", query, False), refused As XmlDocument = Serve("GetItem", query, True)
        Assert.Equal("3", refused.SelectSingleNode("//Fault/faultcode").InnerText)
        Assert.Equal(standard.SelectSingleNode("//Fault/faultstring").InnerText, refused.SelectSingleNode("//Fault/faultstring").InnerText)
        ' onAfterGet changes the value of an item named 'after'
        query = "<Item type='" & TestType & "' action='get' select='name,value'><name>after</name><value>" & name & "</value></Item>"
        ' Both paths return the value onAfterGet set in place of the stored one.
        Assert.Equal("changed by onAfterGet", Serve("GetItem", query, False).SelectSingleNode("//Result/Item/value").InnerText)
        Assert.Equal("changed by onAfterGet", Serve("GetItem", query, True).SelectSingleNode("//Result/Item/value").InnerText)
    End Sub
End Class
