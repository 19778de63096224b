Imports System.IO
Imports System.Xml
Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub GenerateNewGUID_and_Ex_give_new_ids_without_a_database()
        ' Only the web context and session are built here; OpenDatabase is never called. Both
        ' actions must therefore work without a database connection.
        Dim CCO As CallContext = TestServer.NewCallContext("GenerateNewGUID")
        Dim inDom As New XmlDocument(), outDom As New XmlDocument()
        inDom.LoadXml("<Item/>")
        CCO.Utilities.ApplySoapAction("GenerateNewGUID", inDom, outDom, True, Nothing)
        ' The id is exactly 32 uppercase hex digits with no dashes.
        Assert.Matches("^[0-9A-F]{32}$", outDom.SelectSingleNode("//Result/id").InnerText)

        inDom.LoadXml("<Item quantity='3'/>")
        ' A fresh answer document keeps the second result from being mixed into the first.
        outDom = New XmlDocument()
        CCO.Utilities.ApplySoapAction("GenerateNewGUIDEx", inDom, outDom, True, Nothing)
        Dim ids As String() = outDom.SelectSingleNode("//Result/ids").InnerText.Split(";"c)
        ' Three distinct values after splitting on ';' means quantity 3 produced three different
        ' ids.
        Assert.Equal(3, ids.Distinct().Count())
    End Sub

    <Fact>
    Public Sub Request_flow_gets_as_admin_and_refuses_a_wrong_password_and_an_unknown_action()
        ' Serve runs as admin with AdminPassword by default, and the World identity must exist in
        ' the loaded data.
        Dim result As XmlDocument = TestServer.Serve("GetItem", "<Item type='Identity' action='get' select='name'><name>World</name></Item>")
        Assert.Null(TestServer.Fault(result))
        Assert.Equal("World", result.SelectSingleNode("//Result/Item/name").InnerText)

        Dim refused As XmlDocument = TestServer.Serve("GetItem", "<Item type='User' action='get'/>", TestServer.Admin, "bad")
        ' A wrong password yields this exact detail text, naming the login.
        Assert.Equal("Authentication failed for admin", refused.SelectSingleNode("//Fault/detail").InnerText)

        Dim unknown As XmlDocument = TestServer.Serve("NoSuchAction", "<Item/>")
        Assert.Equal("5", unknown.SelectSingleNode("//Fault/faultcode").InnerText)
        ' The detail echoes the action name in lower case.
        Assert.Equal("The action nosuchaction is not supported.", unknown.SelectSingleNode("//Fault/detail").InnerText)
    End Sub
End Class
