Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports System.Xml

' The tests share one database: they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs requests the way the server page does, behind the licence check: a web context with
''' session state, the config read (it reports the invalid licence), the database opened from the
''' config file's DB-Connection, the operating parameters in the session, then InnovatorServer.ServeAction.
''' </summary>
Public Module TestServer
    Public Const Admin As String = "admin"
    Public AdminPassword As String = "607920B64FE136F9AB2389E371852AF2"

    Private ReadOnly BaseDir As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>The last request's web context and the writer it was given (what a streamed answer went to).</summary>
    Public LastContext As HttpContext
    Public LastWriter As StringWriter

    ''' <summary>A request to the server page (/Server/InnovatorServer.aspx); the server folder maps to the test folder.</summary>
    Private Class TestWorkerRequest
        Inherits SimpleWorkerRequest
        Public Sub New()
            MyBase.New("/Server", BaseDir, "InnovatorServer.aspx", "", New StringWriter())
        End Sub
        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            If virtualPath.StartsWith("/Server", StringComparison.OrdinalIgnoreCase) Then virtualPath = virtualPath.Substring(7)
            Return Path.GetFullPath(Path.Combine(BaseDir, virtualPath.TrimStart("/"c)))
        End Function
    End Class

    Public Function NewContext() As HttpContext
        If AppDomain.CurrentDomain.GetData(".appVPath") Is Nothing Then
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", BaseDir)
        End If
        Dim ctx As New HttpContext(New TestWorkerRequest())
        Dim container As New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(ctx, container)
        HttpContext.Current = ctx
        Dim config As New XmlDocument()
        config.Load(Path.Combine(BaseDir, "InnovatorServerConfig.xml"))
        For Each param As XmlElement In config.SelectNodes("/Innovator/operating_parameter")
            ctx.Session(param.GetAttribute("key")) = param.GetAttribute("value")
        Next
        ctx.Session("temp_folder") = Path.Combine(BaseDir, "temp")
        Return ctx
    End Function

    Public Function NewCallContext(Optional ByVal action As String = "ApplyItem") As CallContext
        Dim ctx As HttpContext = NewContext()
        Return New CallContext(ctx.Application, ctx.Session, ctx.Request, ctx.Response, ctx.Server, ctx, action)
    End Function

    ''' <summary>What DB.InitGlobalDBVariables does, with the DB-Connection read from the file.</summary>
    Public Sub OpenDatabase(ByVal CCO As CallContext)
        InnovatorServerConfig.GetServerConfig()
        Dim config As New XmlDocument()
        config.Load(Path.Combine(BaseDir, "InnovatorServerConfig.xml"))
        Dim element As XmlElement = config.SelectSingleNode("/Innovator/DB-Connection")
        If Environment.GetEnvironmentVariable("DB_PORT") <> "" Then element.SetAttribute("server", "127.0.0.1," & Environment.GetEnvironmentVariable("DB_PORT"))
        CCO.DB.DatabaseName = element.GetAttribute("id")
        CCO.DB.ActiveDatabases = New Hashtable()
        CCO.DB.InnDatabase = New InnovatorSQLServerDatabase(element)
        Aras.Server.CoreCS.SQLServerDatabase.InitDatabase(element)
        CCO.DB.InnDatabase.OpenConnection()
        CCO.DB.ActiveDatabases.Add(CCO.DB.InnDatabase, 0)
        CCO.DB.tblAlias = CCO.DB.InnDatabase.GetTableName("ALIAS")
        CCO.DB.tblAccess = CCO.DB.InnDatabase.GetTableName("ACCESS")
        CCO.DB.tblUser = CCO.DB.InnDatabase.GetTableName("USER")
        CCO.DB.tblMember = CCO.DB.InnDatabase.GetTableName("MEMBER")
        CCO.DB.tblIdentity = CCO.DB.InnDatabase.GetTableName("IDENTITY")
        CCO.DB.tblSequence = CCO.DB.InnDatabase.GetTableName("SEQUENCE")
        CCO.DB.tblPermission = CCO.DB.InnDatabase.GetTableName("PERMISSION")
    End Sub

    ''' <summary>One request: the SOAP body (the part inside Envelope/Body) run as action by login.</summary>
    Public Function Serve(ByVal action As String, ByVal body As String, Optional ByVal login As String = Admin, Optional ByVal password As String = Nothing) As XmlDocument
        Dim CCO As CallContext = NewCallContext(action)
        LastContext = HttpContext.Current
        LastWriter = New StringWriter()
        Dim inDom As New XmlDocument()
        inDom.LoadXml("<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>" & body & "</SOAP-ENV:Body></SOAP-ENV:Envelope>")
        Dim outDom As XmlDocument = CCO.XML.CreateXMLDocument()
        OpenDatabase(CCO)
        Try
            InnovatorServer.ServeAction(CCO, action, login, If(password, AdminPassword), inDom, outDom, LastWriter)
        Finally
            CCO.DB.CloseDBConnections()
        End Try
        If Environment.GetEnvironmentVariable("TEST_DUMP") <> "" Then File.AppendAllText(Environment.GetEnvironmentVariable("TEST_DUMP"), action & ": " & inDom.OuterXml & vbLf & outDom.OuterXml & vbLf)
        Return outDom
    End Function

    ''' <summary>ApplyAML of one or more Items as admin (or login).</summary>
    Public Function Aml(ByVal items As String, Optional ByVal login As String = Admin, Optional ByVal password As String = Nothing) As XmlDocument
        Return Serve("ApplyAML", "<AML>" & items & "</AML>", login, password)
    End Function

    ''' <summary>The checkout's folder (the one holding web/Web.config), found upward from the test folder.</summary>
    Public Function RepoDir() As String
        Dim dir As New DirectoryInfo(BaseDir)
        While Not File.Exists(Path.Combine(dir.FullName, "web", "Web.config"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

    ''' <summary>The URL web/start.sh wrote to .run/url of the checkout, else its default.</summary>
    Public Function HostUrl() As String
        Dim urlFile As String = Path.Combine(RepoDir(), ".run", "url")
        Return If(File.Exists(urlFile), File.ReadAllText(urlFile).Trim(), "http://127.0.0.1:8080/")
    End Function

    ''' <summary>Eight hex digits, to make names unique across test runs on one database.</summary>
    Public Function Uniq() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>A plain user made through AML, with its alias identity (so World's rights only); returns its login.</summary>
    Public Function PlainUser() As String
        Dim login As String = "u_" & Uniq()
        Ok(Aml("<Item type='User' action='add'><login_name>" & login & "</login_name><password>" & AdminPassword & "</password><logon_enabled>1</logon_enabled>" &
            "<Relationships><Item type='Alias' action='add'><related_id><Item type='Identity' action='add'><name>" & login & "</name><is_alias>1</is_alias></Item></related_id></Item></Relationships></Item>"))
        Return login
    End Function

    ''' <summary>Asserts that the answer has no Fault and returns it.</summary>
    Public Function Ok(ByVal dom As XmlDocument) As XmlDocument
        Xunit.Assert.True(Fault(dom) Is Nothing, dom.OuterXml)
        Return dom
    End Function

    Public Function Fault(ByVal dom As XmlDocument) As String
        Dim node As XmlNode = dom.SelectSingleNode("//Fault/faultstring")
        If node Is Nothing Then Return Nothing
        Return node.InnerText
    End Function
End Module
