Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.Xml

''' <summary>
''' The server page: a SOAP request (SOAPAction, AUTHUSER, AUTHPASSWORD and DATABASE headers) is
''' served by Utilities.ApplySoapAction in one transaction and answered with the SOAP envelope.
''' </summary>
Public Class InnovatorServer
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim request As HttpRequest = context.Request
        Dim action As String = request.Headers("SOAPAction")
        Dim CCO As New CallContext(context.Application, context.Session, request, context.Response, context.Server, context, action)
        Dim inDom As XmlDocument = CCO.XML.CreateXMLDocument()
        Dim outDom As XmlDocument = CCO.XML.CreateXMLDocument()
        context.Response.ContentType = "text/xml"
        Try
            ' The body is parsed before any database is opened, so malformed XML fails at once and
            ' gets the same code 1 error answer as any other exception caught below.
            inDom.Load(request.InputStream)
            ' The DATABASE header selects the database, and this must run before ServeAction,
            ' which begins its transaction on CCO.DB.InnDatabase.
            CCO.DB.InitGlobalDBVariables(request.Headers("DATABASE"))
            ServeAction(CCO, action, request.Headers("AUTHUSER"), request.Headers("AUTHPASSWORD"), inDom, outDom, context.Response.Output)
        Catch ex As Exception
            ' A fresh document drops any partial answer, so the response carries only the error.
            outDom = CCO.XML.CreateXMLDocument()
            CCO.XML.SetErrorMessage(outDom, 1, ex.Message)
        Finally
            ' This runs on success and on failure, so database connections are closed before the
            ' response body is written.
            If Not IsNothing(CCO.DB.ActiveDatabases) Then CCO.DB.CloseDBConnections()
        End Try
        ' Each name and value collected through Startup.add_message during the request is sent
        ' back as a response header.
        For Each name As String In CCO.Startup.Messages.AllKeys
            context.Response.AppendHeader(name, CCO.Startup.Messages(name))
        Next
        ' When ServeAction streamed the answer to the writer, outDom is Nothing and nothing more
        ' is written here.
        If Not IsNothing(outDom) Then outDom.Save(context.Response.Output)
    End Sub

    ''' <summary>
    ''' The request once its database is open: log in, run the action in a transaction, then the
    ''' end-of-request steps and commit, or roll back. outDom is Nothing when the answer went to writer.
    ''' </summary>
    Public Shared Sub ServeAction(ByVal CCO As CallContext, ByVal action As String, ByVal login As String, ByVal password As String, ByVal inDom As XmlDocument, ByRef outDom As XmlDocument, ByVal writer As TextWriter)
        ' stepDom records the file deletions, clones and renames, so the same document can drive
        ' their undo after a failure.
        Dim stepDom As XmlDocument = CCO.XML.CreateXMLDocument()
        Dim done As Boolean = False
        Dim committed As Boolean = False
        Try
            ' The transaction begins before Authenticate, so the login runs inside it.
            CCO.DB.InnDatabase.BeginTransaction()
            CCO.Permissions.Authenticate(login, password)
            ' An empty value makes the get resolve the Variable "Relationship Access Control" once per session.
            If IsNothing(CCO.Session("relationshipLevelAccessControl")) Then CCO.Session("relationshipLevelAccessControl") = ""
            CCO.Utilities.ApplySoapAction(action, inDom, outDom, True, writer)
            ' A streamed answer counts as success and skips the file steps.
            If IsNothing(outDom) Then
                done = True
            ElseIf Not CCO.XML.HasFault(outDom, True) AndAlso CCO.Transaction.TransactionCheckItemsRelationships(outDom) Then
                ' Each file step runs only while stepDom holds no fault from the step before it.
                CCO.ItemMethods.DeletePhysicalFiles(stepDom)
                If Not CCO.XML.HasFault(stepDom) Then CCO.ExportImport.ClonePhysicalFiles(stepDom)
                If Not CCO.XML.HasFault(stepDom) Then CCO.ExportImport.RenamePhysicalFiles(stepDom)
                done = Not CCO.XML.HasFault(stepDom)
                ' On a file-step fault, the answer is replaced by a copy of stepDom so the client
                ' sees that fault.
                If Not done Then outDom = CCO.XML.CreateXMLDocument(stepDom.OuterXml)
            End If
            If done Then
                CCO.DB.CommitTransactions()
                ' committed is set right after the commit. An exception from the post methods,
                ' emails or cache messages below is still caught, and skips the rollback.
                committed = True
                CCO.Transaction.TransactionExecutePostMethods()
                CCO.Transaction.TransactionSendPromoteEmails()
                CCO.Transaction.TransactionSendWorkflowEmails()
                CCO.Cache.add_cache_messages()
            End If
        Catch ie As InnovatorException
            ' InnovatorExceptions keep their own error details, while any other exception becomes
            ' error code 1 with its message.
            outDom = CCO.XML.CreateXMLDocument()
            CCO.Utilities.SetErrorMessageFromInnovatorException(outDom, ie)
        Catch ex As Exception
            outDom = CCO.XML.CreateXMLDocument()
            CCO.XML.SetErrorMessage(outDom, 1, ex.Message)
        End Try
        ' once committed, nothing is rolled back or undone; the answer still carries the fault
        If Not committed Then
            Try
                ' Only InnovatorExceptions from the rollback are swallowed, so that the file undo
                ' steps below still run.
                CCO.Utilities.RollbackTransactions()
            Catch ie As InnovatorException
            End Try
            ' Each call undoes the matching step recorded in stepDom: deletions are restored,
            ' clones deleted and renames reverted.
            CCO.ItemMethods.RestoreDeletedFiles(stepDom)
            CCO.ExportImport.DeleteClonedFiles(stepDom)
            CCO.ExportImport.RestoreRenamedFiles(stepDom)
        End If
    End Sub
End Class

''' <summary>The server information page (InnovatorApplication.ServerInfoXMLDom).</summary>
Public Class ServerInfoPage
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' "ServerInfo" is passed in the action slot of the CallContext.
        Dim CCO As New CallContext(context.Application, context.Session, context.Request, context.Response, context.Server, context, "ServerInfo")
        context.Response.ContentType = "text/xml"
        InnovatorApplication.ServerInfoXMLDom(CCO).Save(context.Response.Output)
    End Sub
End Class

''' <summary>The database list of the login screen (InnovatorServerConfig.GetDBListAsXml).</summary>
Public Class DBListPage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' DBListPage does not implement IRequiresSessionState, so no session is available here. The
    ''' list comes back as an XML string and is written as it is.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "text/xml"
        context.Response.Write(InnovatorServerConfig.GetServerConfig().GetDBListAsXml())
    End Sub
End Class
