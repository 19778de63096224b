Imports System.Xml
Imports Xunit

Public Class MethodTests
    <Fact>
    Public Sub Probe()
        Dim u As String = "u_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim r As XmlDocument = TestServer.Aml("<Item type='User' action='add'><login_name>" & u & "</login_name><first_name>F</first_name><last_name>" & u & "</last_name><password>x</password><logon_enabled>1</logon_enabled></Item>")
        Console.WriteLine(r.OuterXml)
        Dim id As String = CType(r.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
        r = TestServer.Aml("<Item type='User' action='get' id='" & id & "' levels='2'/>")
        Console.WriteLine(r.OuterXml)
        r = TestServer.Aml("<Item type='User' action='delete' id='" & id & "'/>")
        Console.WriteLine(r.OuterXml)
        r = TestServer.Aml("<Item type='Identity' action='get'><name>F " & u & "</name></Item>")
        Console.WriteLine(r.OuterXml)
        r = TestServer.Aml("<Item type='ItemType' action='add'><name>T" & u & "</name></Item>")
        Console.WriteLine(r.OuterXml)
        r = TestServer.Aml("<Item type='Form' action='get'><name>T" & u & "</name></Item>")
        Console.WriteLine(r.OuterXml)
    End Sub
End Class
