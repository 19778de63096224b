' Looks up server operating parameters and builds a diagnostic XML snapshot of the running server.
' GetOperatingParameter checks the current HTTP session first and falls back to the server
' configuration. ServerInfoXMLDom creates a ServerInfo root, records configuration details, then
' appends licensing, software, directory, server and AppDomain sections, each filled by a push_
' helper that writes attributes and child elements into the node it is handed. push_assembly_info
' is shared by the software and AppDomain sections, and file_md5sum by the directory listing.
' Everything depends on a live request, since the session, server variables and path mapping come
' from it.
Imports System.Web
Imports System.Xml
Imports System.io

Imports Aras.Innovator

Public Module InnovatorApplication
	''' <summary>
	''' Returns server operating parameter from ServerConfig
	''' </summary>
	''' <returns>Parameter value or Nothing</returns>
	''' <remarks>Do not test server paramter returned value with "Is Nothing"</remarks>
	Friend Function GetOperatingParameter(ByVal ParameterName As String) As Object
		Return GetOperatingParameter(ParameterName, Nothing)
	End Function
	''' <summary>
	''' Returns server operating parameter from ServerConfig
	''' </summary>
	Friend Function GetOperatingParameter(ByVal ParameterName As String, ByVal DefaultValue As Object) As Object
		' A session value with the same name overrides the configured one, so per-session settings
		' win. This needs a current request with session state; outside a request
		' HttpContext.Current is Nothing.
		Dim param As Object = System.Web.HttpContext.Current.Session(ParameterName)
		If Not param Is Nothing Then Return param
		Dim serverCfg As InnovatorServerConfig = InnovatorServerConfig.GetServerConfig
		Return serverCfg.GetOperatingParameter(ParameterName, DefaultValue)
	End Function


	Function ServerInfoXMLDom(ByVal CCO As CallContext) As XmlDocument
		Dim Dom As New XmlDocument
		Dom.LoadXml("<ServerInfo/>")
		Dim node As XmlElement = Dom.DocumentElement

		' Only the configuration lookup is guarded: its failure is recorded as an error attribute
		' and the remaining sections are still built. Exceptions from the later push_ helpers
		' reach the caller.
		Try
			Dim srvCfg As InnovatorServerConfig = InnovatorServerConfig.GetServerConfig
			node.SetAttribute("configfile_path", srvCfg.GetConfigFilePath)
			node.SetAttribute("init_date", srvCfg.GetCreationTime)
			srvCfg = Nothing
		Catch Excpt As Exception
			node.SetAttribute("error", Excpt.Message)
		End Try
		node.SetAttribute("info_date", DateTime.Now.ToString)

		Dim n As XmlNode = node.AppendChild(Dom.CreateElement("licensing"))
		push_licensing_info(Dom, n, CCO)
		n = node.AppendChild(Dom.CreateElement("software"))
		push_software_info(Dom, n)
		n = node.AppendChild(Dom.CreateElement("directory"))
		' The application root and its bin subfolder become sibling folder elements under the same
		' directory node.
		push_directory_info(Dom, n, CCO, ".")
		push_directory_info(Dom, n, CCO, "bin")
		n = node.AppendChild(Dom.CreateElement("server"))
		push_server_info(Dom, n, CCO)
		n = node.AppendChild(Dom.CreateElement("AppDomain"))
		push_appdomain_info(Dom, n, CCO)

		Return Dom
	End Function

	Private Sub push_server_info(ByVal Dom As XmlDocument, ByVal n As XmlElement, ByVal CCO As CallContext)
		' Values come from IIS server variables and the request; a variable the server does not
		' supply is read as Nothing.
		Dim srv As HttpServerUtility = CCO.Context.Server
		Dim req As HttpRequest = CCO.Request
		Dim sVar As System.Collections.Specialized.NameValueCollection = CCO.Request.ServerVariables

		n.SetAttribute("MachineName", srv.MachineName)
		n.SetAttribute("APPL_MD_PATH", sVar("APPL_MD_PATH"))
		n.SetAttribute("APPL_PHYSICAL_PATH", sVar("APPL_PHYSICAL_PATH"))
		n.SetAttribute("LOCAL_ADDR", sVar("LOCAL_ADDR"))
		n.SetAttribute("PATH_INFO", sVar("PATH_INFO"))
		n.SetAttribute("PATH_TRANSLATED", sVar("PATH_TRANSLATED"))
		n.SetAttribute("SERVER_NAME", sVar("SERVER_NAME"))
		n.SetAttribute("SERVER_PORT", sVar("SERVER_PORT"))
		n.SetAttribute("SERVER_PORT_SECURE", sVar("SERVER_PORT_SECURE"))
		n.SetAttribute("SERVER_PROTOCOL", sVar("SERVER_PROTOCOL"))
		n.SetAttribute("SERVER_SOFTWARE", sVar("SERVER_SOFTWARE"))
		n.SetAttribute("HTTP_HOST", sVar("HTTP_HOST"))
		n.SetAttribute("URL", sVar("URL"))
		n.SetAttribute("ApplicationPath", req.ApplicationPath)
		n.SetAttribute("CurrentExecutionFilePath", req.CurrentExecutionFilePath)
		n.SetAttribute("FilePath", req.FilePath)

		n.SetAttribute("INSTANCE_ID", sVar("INSTANCE_ID"))
		n.SetAttribute("INSTANCE_META_PATH", sVar("INSTANCE_META_PATH"))
		n.SetAttribute("APPL_MD_PATH", sVar("APPL_MD_PATH"))
		n.SetAttribute("APP_POOL_ID", sVar("APP_POOL_ID"))
		n.SetAttribute("SCRIPT_NAME", sVar("SCRIPT_NAME"))
	End Sub

	Private Sub push_licensing_info(ByVal Dom As XmlDocument, ByVal node As XmlNode, ByVal CCO As CallContext)
		Dim macs As New System.Collections.ArrayList
		Dim mc As System.Collections.Specialized.StringCollection = License.GetMacAddresses()

		Dim Mac As String
		Dim e As System.Collections.Specialized.StringEnumerator = mc.GetEnumerator

		' Drops duplicate addresses with a linear IndexOf check, then sorts, so the numbering is
		' stable. For example, B, A, B yields signature n=1 for A and n=2 for B.
		While e.MoveNext
			Mac = e.Current
			If macs.IndexOf(Mac) < 0 Then
				macs.Add(Mac)
			End If
		End While
		macs.Sort()
		Dim n As Integer = 0
		Dim ele As XmlElement
		For Each Mac In macs
			n = n + 1
			ele = node.AppendChild(Dom.CreateElement("signature"))
			ele.SetAttribute("n", Convert.ToString(n))
			ele.InnerText = Mac
		Next

		' The license element is appended before the Try so it exists even when the configuration
		' fails. On failure, attributes already written stay, and init_failed and fail_reason
		' describe the exception.
		ele = node.AppendChild(Dom.CreateElement("license"))
		Try
			Dim Cfg As InnovatorServerConfig = InnovatorServerConfig.GetServerConfig
			ele.SetAttribute("key", Cfg.GetLicenseKey())
			ele.SetAttribute("count", Convert.ToString(Cfg.GetLicenseCount()))
			ele.SetAttribute("max", Convert.ToString(Cfg.GetLicenseMax()))
			ele.SetAttribute("version", Cfg.GetLicenseInnovatorVersion())
			ele.SetAttribute("expiration", Cfg.GetLicenseExpiresOn())
			ele.SetAttribute("init_failed", Convert.ToString(Cfg.InitFailed()))
			ele.SetAttribute("fail_reason", Cfg.GetErrorDetails())

		Catch Excpt As Exception
			ele.SetAttribute("init_failed", "True")
			ele.SetAttribute("fail_reason", Excpt.Message)
		End Try
	End Sub

	Private Sub push_software_info(ByVal Dom As XmlDocument, ByVal node As XmlNode)
		' Describes only the assembly containing this code. The AppDomain section lists every
		' loaded assembly, including this one again.
		Dim ass As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
		push_assembly_info(Dom, node, ass)
	End Sub

	Private Sub push_directory_info(ByVal Dom As XmlDocument, ByVal node As XmlNode, ByVal CCO As CallContext, ByVal subfolder As String)
		' MapPath resolves the subfolder relative to the current request. GetFiles lists only
		' top-level files, not subfolders.
		Dim path As String = CCO.Server.MapPath(subfolder)
		Dim e As XmlElement = node.AppendChild(Dom.CreateElement("folder"))
		e.SetAttribute("name", subfolder)
		e.SetAttribute("pathname", path)
		For Each fName As String In System.IO.Directory.GetFiles(path)
			Dim fInfo As New System.IO.FileInfo(fName)
			Dim eFile As XmlElement = e.AppendChild(Dom.CreateElement("file"))
			eFile.SetAttribute("Name", fInfo.Name)
			eFile.SetAttribute("CreationTime", fInfo.CreationTimeUtc.ToString())
			eFile.SetAttribute("LastWriteTime", fInfo.LastWriteTimeUtc.ToString())
			eFile.SetAttribute("Length", Convert.ToString(fInfo.Length))
			' Each listed file is read in full to compute its hash, so large folders make this
			' call slow.
			eFile.SetAttribute("md5sum", file_md5sum(fInfo))
		Next
	End Sub

	Private Function file_md5sum(ByVal file As System.IO.FileInfo) As String
		Dim Md5Provider As New System.Security.Cryptography.MD5CryptoServiceProvider
		Dim fs As System.IO.FileStream = file.OpenRead
		Dim bHash() As Byte = Md5Provider.ComputeHash(fs)
		fs.Close()

		Dim str As New System.Text.StringBuilder(32)
		Dim i As Integer = 0
		' An MD5 hash is always 16 bytes. Each byte is formatted as two uppercase hex digits,
		' giving the 32-character string the builder was sized for. For example, a byte of 10
		' becomes "0A".
		Do
			str.AppendFormat("{0:X2}", bHash(i))
			i = i + 1
		Loop While (i < 16)
		Return str.ToString()
	End Function

	''' <summary>
	''' Appends one assembly element per call with its name and version parts, with one module child
	''' for each loaded module.
	''' </summary>
	Private Sub push_assembly_info(ByVal Dom As XmlDocument, ByVal node As XmlNode, ByVal ass As System.Reflection.Assembly)
		Dim e As XmlElement = node.AppendChild(Dom.CreateElement("assembly"))
		Dim name As System.Reflection.AssemblyName = ass.GetName()
		e.SetAttribute("name", name.Name)
		e.SetAttribute("fullname", name.FullName)
		e.SetAttribute("build", Convert.ToString(name.Version.Build))
		e.SetAttribute("major", Convert.ToString(name.Version.Major))
		e.SetAttribute("minor", Convert.ToString(name.Version.Minor))
		e.SetAttribute("revision", Convert.ToString(name.Version.Revision))
		Dim ele As XmlElement
		Dim m As System.Reflection.Module
		For Each m In ass.GetLoadedModules()
			ele = e.AppendChild(Dom.CreateElement("module"))
			ele.SetAttribute("FullyQualifiedName", m.FullyQualifiedName)
			ele.SetAttribute("Name", m.Name)
			ele.SetAttribute("ScopeName", m.ScopeName)
		Next
	End Sub

	Private Sub push_appdomain_info(ByVal Dom As XmlDocument, ByVal n As XmlElement, ByVal CCO As CallContext)
		Dim ad As AppDomain = AppDomain.CurrentDomain
		Dim setup As AppDomainSetup = ad.SetupInformation
		Dim e As XmlElement = n.AppendChild(Dom.CreateElement("SetupInformation"))

		' Domain-wide values go directly on the AppDomain node, while AppDomainSetup values go on
		' the SetupInformation child.
		n.SetAttribute("BaseDirectory", ad.BaseDirectory)
		n.SetAttribute("DynamicDirectory", ad.DynamicDirectory)
		n.SetAttribute("FriendlyName", ad.FriendlyName)
		n.SetAttribute("RelativeSearchPath", ad.RelativeSearchPath)

		e.SetAttribute("ApplicationBase", setup.ApplicationBase)
		e.SetAttribute("ApplicationName", setup.ApplicationName)
		e.SetAttribute("CachePath", setup.CachePath)
		e.SetAttribute("ConfigurationFile", setup.ConfigurationFile)
		e.SetAttribute("DynamicBase", setup.DynamicBase)
		e.SetAttribute("LicenseFile", setup.LicenseFile)
		e.SetAttribute("PrivateBinPath", setup.PrivateBinPath)
		e.SetAttribute("PrivateBinPathProbe", setup.PrivateBinPathProbe)

		Dim ass As System.Reflection.Assembly
		' Each loaded assembly becomes an assembly element beside SetupInformation, in the order
		' GetAssemblies returns them.
		For Each ass In ad.GetAssemblies()
			push_assembly_info(Dom, n, ass)
		Next
	End Sub

End Module
