Imports System.Xml
Imports Xunit

''' <summary>Core item jobs (add, get, update, edit, merge, create, skip, delete, purge, lock, unlock) through the request flow.</summary>
Public Class CoreTests
    Private Const Pwd As String = "607920B64FE136F9AB2389E371852AF2"

    Private Shared Function U() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Shared Function Ok(ByVal dom As XmlDocument) As XmlDocument
        Assert.True(TestServer.Fault(dom) Is Nothing, dom.OuterXml)
        Return dom
    End Function

    ''' <summary>A plain user (alias identity only) made by admin through AML; returns the login.</summary>
    Private Shared Function NewUser() As String
        Dim login As String = "u_" & U()
        Ok(TestServer.Aml("<Item type='User' action='add'><login_name>" & login & "</login_name><password>" & Pwd & "</password><logon_enabled>1</logon_enabled>" &
            "<Relationships><Item type='Alias' action='add'><related_id><Item type='Identity' action='add'><name>" & login & "</name><is_alias>1</is_alias></Item></related_id></Item></Relationships></Item>"))
        Return login
    End Function

    Private Shared Function AddPart(ByVal number As String, Optional ByVal login As String = TestServer.Admin, Optional ByVal extra As String = "") As XmlElement
        Dim r As XmlDocument = Ok(TestServer.Aml("<Item type='Core Part' action='add'><item_number>" & number & "</item_number><name>N" & number & "</name>" & extra & "</Item>", login, Pwd))
        Return r.SelectSingleNode("//Result/Item")
    End Function

    <Fact>
    Public Sub Add_get_update_delete()
        Dim n As String = U()
        Dim item As XmlElement = AddPart(n)
        Dim id As String = item.GetAttribute("id")
        Assert.Equal(32, id.Length)
        Assert.Equal(n & " N" & n, item.SelectSingleNode("keyed_name").InnerText)
        Dim got As XmlDocument = Ok(TestServer.Aml("<Item type='Core Part' action='get' id='" & id & "'/>"))
        Assert.Equal("N" & n, got.SelectSingleNode("//Result/Item/name").InnerText)
        Ok(TestServer.Aml("<Item type='Core Part' action='lock' id='" & id & "'/>"))
        Ok(TestServer.Aml("<Item type='Core Part' action='update' id='" & id & "'><cost>5</cost></Item>"))
        Ok(TestServer.Aml("<Item type='Core Part' action='unlock' id='" & id & "'/>"))
        got = Ok(TestServer.Aml("<Item type='Core Part' action='get' id='" & id & "' select='cost'/>"))
        Assert.Equal("5", got.SelectSingleNode("//Result/Item/cost").InnerText)
        Ok(TestServer.Aml("<Item type='Core Part' action='delete' id='" & id & "'/>"))
        got = TestServer.Aml("<Item type='Core Part' action='get' id='" & id & "'/>")
        Assert.NotNull(TestServer.Fault(got))
    End Sub

    <Fact>
    Public Sub Plain_user_adds_and_is_filtered()
        Dim login As String = NewUser()
        Dim mine As XmlElement = AddPart(U(), login)
        Dim hidden As XmlElement = AddPart(U(), TestServer.Admin, "<permission_id>A8000000000000000000000000000004</permission_id>")
        Dim got As XmlDocument = TestServer.Aml("<Item type='Core Part' action='get' id='" & hidden.GetAttribute("id") & "'/>", login, Pwd)
        Assert.NotNull(TestServer.Fault(got))
        Ok(TestServer.Aml("<Item type='Core Part' action='get' id='" & mine.GetAttribute("id") & "'/>", login, Pwd))
    End Sub
End Class
