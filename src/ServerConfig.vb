' Builds a server configuration object from XML once and shares it through the ASP.NET cache until
' a config file changes. GetServerConfig checks the cache under a single shared lock. On a miss it
' builds an instance through a factory delegate and caches it with a dependency on both config
' files. The constructor resolves the basic config file under the application base, lets its
' ConfigFilePath value redirect to another file, loads that file and passes it to ParseXmlConfig.
' Subclasses change the file names, factory and parsing through the overridable members.
Imports System.Web
Imports System.Xml
Imports System.IO
Imports System.Web.Caching
Imports System.Threading

Public Class ServerConfig

  Protected Delegate Function CreateNewInstanceRT() As ServerConfig
  Protected Shared CachedInstanceKey As String = "CachedServerConfig"
  Private Shared ReadOnly CacheLock As New Object()

  Public Shared Function GetServerConfig() As ServerConfig
    Try
      Return GetServerConfig(AddressOf CreateNewInstance)
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' This requires HttpContext.Current to be set. The delegate lets a subclass cache its own
  ''' derived instance under CachedInstanceKey.
  ''' </summary>
  Protected Shared Function GetServerConfig(ByVal CreateNewInstance As CreateNewInstanceRT) As ServerConfig
    ' The cache check and the insert run under a lock shared by all requests. The Finally
    ' releases it on every path, including a failed build.
    Monitor.Enter(CacheLock)
    Dim CurrentContext As HttpContext = HttpContext.Current
    Try
      Dim ConfigInstance As ServerConfig = DirectCast(CurrentContext.Cache.Get(CachedInstanceKey), ServerConfig)
      If (ConfigInstance Is Nothing) Then
        Try
          ConfigInstance = CreateNewInstance.Invoke()
        Catch ex As Exception
          Throw ex
        End Try
        ' CreationTime is taken before the files are read, so an edit made while the instance was
        ' being built still invalidates it.
        CurrentContext.Cache.Add(CachedInstanceKey, ConfigInstance, ConfigInstance.GetCacheDependency, System.Web.Caching.Cache.NoAbsoluteExpiration, System.Web.Caching.Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing)
      End If
      Return ConfigInstance
    Catch ex As Exception
      Throw ex
    Finally
      Monitor.Exit(CacheLock)
    End Try
  End Function

  Protected Shared Function CreateNewInstance() As ServerConfig
    Return New ServerConfig()
  End Function

  Protected BasicConfigFilePath As String
  Protected ConfigFilePath As String
  Protected CreationTime As DateTime = DateTime.Now

  Protected Sub New()
    Dim BasicConfigFileName As String
    Dim ConfigFileName As String
    Dim RootFolder As String
    Dim XmlConfig As XmlDocument
    Dim ExtendedConfigFilePathNode As XmlNode

    RootFolder = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
    BasicConfigFileName = GetBasicConfigFileName()
    BasicConfigFilePath = Path.Combine(RootFolder, BasicConfigFileName)
    ConfigFileName = GetConfigFileName()
    ConfigFilePath = Path.Combine(RootFolder, ConfigFileName)

    'parse BasicConfigFilePath to find ConfigFilePath value
    XmlConfig = New XmlDocument()
    Try
      XmlConfig.Load(BasicConfigFilePath)
    Catch
      'no basic config file
    End Try
    ' This matches only a non-empty value attribute on a root ConfigFilePath element. If the basic
    ' file was missing or unreadable, the document is empty and the default path stays.
    ExtendedConfigFilePathNode = XmlConfig.SelectSingleNode("/ConfigFilePath/@value[.!='']")
    If Not ExtendedConfigFilePathNode Is Nothing Then
      ConfigFilePath = ExtendedConfigFilePathNode.InnerText
    End If

    'general config parsing algorithm
    Try
      ' A load failure escapes the constructor, so GetServerConfig throws and caches nothing.
      XmlConfig.Load(ConfigFilePath)
    Catch ex As Exception
      Throw ex
    End Try
    ParseXmlConfig(XmlConfig)
  End Sub

  Protected Overridable Function GetBasicConfigFileName() As String
    Return "ServerConfig.xml"
  End Function

  Protected Overridable Function GetConfigFileName() As String
    Return "ServerConfig.xml"
  End Function

  Protected Function GetCacheDependency() As CacheDependency
    Dim FileDependency As String()
    FileDependency = New String() {Path.GetFullPath(BasicConfigFilePath), Path.GetFullPath(ConfigFilePath)}
    Return New CacheDependency(FileDependency, CreationTime)
  End Function

  Protected Overridable Sub ParseXmlConfig(ByVal XmlConfig As XmlDocument)
  End Sub

  Public Function GetCreationTime() As String
    Return CreationTime.ToString()
  End Function

End Class

Public Class ServerConfigException
  Inherits Exception
  Friend Sub New(ByVal message As String)
    MyBase.New(message)
  End Sub
End Class
