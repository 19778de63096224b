' A stand-in for the vault (file) server, written from its callers: Utilities.SendRequestToVaultServer
' posts a SOAP envelope (headers SOAPAction, AUTHUSER, AUTHPASSWORD, DATABASE) whose Body holds
' <Action><Item type='File' action='Action' .../>...</Action> for the actions PrepareDeleteFile,
' ConfirmDeleteFile, RestoreFile (ItemMethods), CloneFile, DeleteClone, RenameFile (ExportImport).
' A file's content lives in <folder>/<file id>/<filename>; the folder is appSettings "vault_folder"
' (a virtual path under the site). The credentials must match appSettings "vault_user"/"vault_password".
' The answer is read by XML.HasFault: Envelope/Body/Fault(faultcode, faultstring, detail) on an error,
' else Envelope/Body/Result "OK"; always with HTTP status 200. Each Item of a request is tried.
Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Xml

Namespace Vault
    Public Class VaultServer
        Implements IHttpHandler

        Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim answer As String = "<Result>OK</Result>"
            Try
                Dim settings As Specialized.NameValueCollection = ConfigurationManager.AppSettings
                If context.Request.Headers("AUTHUSER") <> settings("vault_user") OrElse context.Request.Headers("AUTHPASSWORD") <> settings("vault_password") Then
                    Throw New VaultException("Authentication failed for " & context.Request.Headers("AUTHUSER"))
                End If
                Dim folder As String = context.Server.MapPath(settings("vault_folder"))
                Dim request As New XmlDocument()
                request.Load(context.Request.InputStream)
                ' every Item is tried (a rollback restores what it can); the first error is the answer
                Dim firstError As Exception = Nothing
                For Each item As XmlElement In request.SelectNodes("/Envelope/Body/*/Item")
                    Try
                        DoAction(folder, item)
                    Catch ex As Exception
                        If firstError Is Nothing Then firstError = ex
                    End Try
                Next
                If firstError IsNot Nothing Then Throw firstError
            Catch ex As Exception
                answer = "<Fault><faultcode>1</faultcode><faultstring>" & Global.System.Security.SecurityElement.Escape(ex.Message) & "</faultstring><detail>" & Global.System.Security.SecurityElement.Escape(ex.Message) & "</detail></Fault>"
            End Try
            context.Response.ContentType = "text/xml"
            context.Response.Write("<Envelope><Body>" & answer & "</Body></Envelope>")
        End Sub

        ''' <summary>One Item of the request; throws on a file that is not where the action needs it.</summary>
        Private Shared Sub DoAction(ByVal folder As String, ByVal item As XmlElement)
            Dim deleted As String = Path.Combine(folder, "deleted")
            Select Case item.GetAttribute("action")
                Case "PrepareDeleteFile"
                    Directory.CreateDirectory(deleted)
                    Directory.Move(Existing(folder, item.GetAttribute("id")), Path.Combine(deleted, Name(item.GetAttribute("id"))))
                Case "ConfirmDeleteFile"
                    Directory.Delete(Existing(deleted, item.GetAttribute("id")), True)
                Case "RestoreFile"
                    Directory.Move(Existing(deleted, item.GetAttribute("id")), Path.Combine(folder, Name(item.GetAttribute("id"))))
                Case "CloneFile"
                    Dim source As String = Existing(folder, item.GetAttribute("oldId"))
                    Dim target As String = Path.Combine(folder, Name(item.GetAttribute("newId")))
                    If Directory.Exists(target) Then Throw New VaultException("File " & item.GetAttribute("newId") & " already exists")
                    Directory.CreateDirectory(target)
                    For Each f As String In Directory.GetFiles(source)
                        File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
                    Next
                Case "DeleteClone"
                    Dim target As String = Path.Combine(folder, Name(item.GetAttribute("newId")))
                    If Directory.Exists(target) Then Directory.Delete(target, True)
                Case "RenameFile"
                    Dim dir As String = Existing(folder, item.GetAttribute("id"))
                    Dim source As String = Path.Combine(dir, Name(item.GetAttribute("oldName")))
                    If Not File.Exists(source) Then Throw New VaultException("File " & item.GetAttribute("oldName") & " not found in the vault")
                    File.Move(source, Path.Combine(dir, Name(item.GetAttribute("newName"))))
                Case Else
                    Throw New VaultException("Action " & item.GetAttribute("action") & " is not supported")
            End Select
        End Sub

        ''' <summary>The file's folder under parent, which must exist.</summary>
        Private Shared Function Existing(ByVal parent As String, ByVal id As String) As String
            Dim dir As String = Path.Combine(parent, Name(id))
            If Not Directory.Exists(dir) Then Throw New VaultException("File " & id & " not found in the vault")
            Return dir
        End Function

        ''' <summary>A name from the request as one path segment.</summary>
        Private Shared Function Name(ByVal value As String) As String
            If value = "" OrElse Path.GetFileName(value) <> value OrElse value = ".." Then Throw New VaultException("Invalid file name '" & value & "'")
            Return value
        End Function
    End Class

    Public Class VaultException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
