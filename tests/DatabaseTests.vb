Imports System.Xml
Imports Xunit

Public Class DatabaseTests
    <Fact>
    Public Sub Admin_logs_in_and_gets_users()
        Dim result As XmlDocument = TestServer.Aml("<Item type='User' action='get' select='login_name'/>")
        Assert.Null(TestServer.Fault(result))
        Assert.NotNull(result.SelectSingleNode("//Result/Item[login_name='admin']"))
    End Sub
End Class
