Imports System.IO
Imports System.Net
Imports System.Xml
Imports Xunit

''' <summary>
''' Through the real host started by web/start.sh (nginx + Mono's FastCGI server): the refusing licence
''' stand-in makes the server page answer the licence fault and the database list report the same error.
''' </summary>
Public Class HostTests
    <Fact>
    Public Sub Host_answers_the_licence_fault_and_the_DB_list_its_error()
        Dim url As String = TestServer.HostUrl()
        Using client As New WebClient()
            client.Headers("Content-Type") = "text/xml; charset=utf-8"
            client.Headers("SOAPAction") = "ApplyItem"
            client.Headers("AUTHUSER") = TestServer.Admin
            client.Headers("AUTHPASSWORD") = TestServer.AdminPassword
            client.Headers("DATABASE") = "innovator"
            Dim answer As New XmlDocument()
            answer.LoadXml(client.UploadString(url & "Server/InnovatorServer.aspx",
                "<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/""><SOAP-ENV:Body>" &
                "<ApplyItem><Item type=""User"" action=""get"" select=""login_name""/></ApplyItem></SOAP-ENV:Body></SOAP-ENV:Envelope>"))
            Assert.Equal("License Key is invalid.", answer.SelectSingleNode("//*[local-name()='Fault']/faultstring").InnerText)
        End Using
        ' start.sh makes the server page's default temp_folder (Server.MapPath("temp"))
        Assert.True(Directory.Exists(Path.Combine(TestServer.RepoDir(), "web", "Server", "temp")))
        Using client As New WebClient()
            Assert.Equal("<DBList>License Key is invalid.</DBList>", client.DownloadString(url & "DBList.aspx"))
        End Using
    End Sub
End Class
