#Region " Imports "

Imports System
Imports System.Xml
Imports Aras.Innovator
Imports Aras.Server.Core.ServerConfig

#End Region

''' <summary>
''' Server configuration parsed from XML. ParseXmlConfig validates the license, publishes license
''' values into web application state, and caches DB connections, operating parameters and the SMTP
''' server. Most accessors then throw once an error has been recorded.
''' </summary>
Public Class InnovatorServerConfig
    Inherits ServerConfig

    Protected Sub New()
        MyBase.New()
    End Sub

    ' The instance of the current class
    Public Shared Shadows Function GetServerConfig() As InnovatorServerConfig
        Try
            Return ServerConfig.GetServerConfig(AddressOf InnovatorServerConfig.CreateNewInstance)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ' Safety Create method, it creates a new instance
    Protected Shared Function CreateNewInstance() As ServerConfig
        Return New InnovatorServerConfig()
    End Function

    ''' <summary>
    ''' Name of the basic configuration file, read alongside the file named by GetConfigFileName.
    ''' </summary>
    Protected Overrides Function GetBasicConfigFileName() As String
        Return "Innovator.xml"
    End Function
    Protected Overrides Function GetConfigFileName() As String
        Return "InnovatorServerConfig.xml"
    End Function

#Region " Members "

    ''' <summary>
    ''' One entry per DB-Connection element that has an id or database attribute, in document order.
    ''' </summary>
    Private AllDBConnections() As DBConnectionConfig
    Private OperatingParameters As Hashtable
    ''' <summary>
    ''' Built once during parsing, so later lookups do not read the XML again.
    ''' </summary>
    Private anSMPTServerInfo As SMPTServerInfo 'to cache loadtime
    Private XmlConfig As XmlDocument
    ''' <summary>
    ''' ContainsError and ErrorDetails are set while parsing; CheckForError turns them into a
    ''' ServerConfigException for the guarded accessors.
    ''' </summary>
    Private ContainsError As Boolean
    Private ErrorDetails As String
    Private LicenseExpiresOn As String
    Private LicenseInnovatorVersion As String
    ''' <summary>
    ''' Builds the text "Missing X directive in the control file."; the expired-license case passes
    ''' its own sentence as X.
    ''' </summary>
    Private Sub SetError_MissingDerictive(ByVal MissingDerictive As String)
        ContainsError = True
        ErrorDetails = "Missing " & MissingDerictive & " directive in the control file."
    End Sub


    ''' <summary>
    ''' Keeps only major and minor, e.g. major 1 and minor 2 give "1.2", which validation below
    ''' turns into 12 by removing the dot.
    ''' </summary>
    Private Function GetInnovatorVersion() As String
        Dim myVersion As Version
        myVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version()
        Return myVersion.Major.ToString & "." & myVersion.Minor.ToString
    End Function

    Protected Overrides Sub ParseXmlConfig(ByVal XmlConfig As XmlDocument)
        Me.XmlConfig = XmlConfig
        ContainsError = False

        ' Needs a current HttpContext; license values go into application state, which every
        ' request shares.
        Dim aCoreApp As System.Web.HttpApplicationState = System.Web.HttpContext.Current.Application

        Dim AllDBs As XmlNodeList
        Dim licKeyNd As XmlNode
        ' This local shadows the field of the same name; the field gets its value only when no
        ' error was found before license validation.
        Dim LicenseExpiresOn As String

        Dim maxLicenseCountNd As XmlNode
        Dim SMTPServerNd As XmlNode

        Dim lic_typeNd As XmlNode

        ' Getting version of the Innovator
        Dim InnovatorVersion As String = GetInnovatorVersion()

        If Not ContainsError AndAlso InnovatorVersion Is Nothing Then
            SetError_MissingDerictive("InnovatorVersion")
        End If
        ' Validating license  
        Dim expire_on_nd As XmlNode
        expire_on_nd = XmlConfig.SelectSingleNode("/Innovator/License/@expires_on")
        If Not ContainsError Then
            ' expires_on is read as year (first four characters), month (next two) and day (next
            ' two); an absent or empty attribute is recorded as "dne".
            If Not expire_on_nd Is Nothing AndAlso expire_on_nd.Value <> "" Then
                Dim dateExpired As Date
                dateExpired = New DateTime(CInt(expire_on_nd.InnerText.Substring(0, 4)), CInt(expire_on_nd.InnerText.Substring(4, 2)), CInt(expire_on_nd.InnerText.Substring(6, 2)))
                ' The parsed date is midnight, so on the expiry day itself Date.Now is already
                ' later and the license counts as expired.
                If dateExpired < Date.Now Then
                    SetError_MissingDerictive("License Key has been expired.")
                End If
                LicenseExpiresOn = expire_on_nd.InnerText
            Else
                LicenseExpiresOn = "dne"
            End If
        End If

        licKeyNd = XmlConfig.SelectSingleNode("/Innovator/License/@lic_key")

        If Not ContainsError AndAlso licKeyNd Is Nothing Then
            SetError_MissingDerictive("lic_key")
        End If

        maxLicenseCountNd = XmlConfig.SelectSingleNode("/Innovator/License/@lic_count")
        lic_typeNd = XmlConfig.SelectSingleNode("/Innovator/License/@lic_type")

        ' A missing lic_type, like a missing lic_count below, defaults to "Unlimited".
        Dim lic_type As String = "Unlimited"
        If Not lic_typeNd Is Nothing Then
            lic_type = lic_typeNd.InnerText
        End If

        If Not ContainsError Then
            Dim lic_count As String = "Unlimited"
            If Not maxLicenseCountNd Is Nothing Then
                lic_count = maxLicenseCountNd.InnerText
            End If

            LicenseInnovatorVersion = InnovatorVersion
            Me.LicenseExpiresOn = LicenseExpiresOn
            If ( _
                    Aras.Innovator.License.Validate( _
                                    licKeyNd.InnerText, _
                                    lic_count, _
                                    CInt(InnovatorVersion.Replace(".", "")), _
                                    LicenseExpiresOn, _
                                    lic_type _
                                ) _
                ) Then
                ' For the Unlimited type, lic_count is stored as -9999, while lic_max always keeps
                ' the original count text.
                If lic_type = "Unlimited" Then
                    aCoreApp("lic_count") = -9999
                Else
                    aCoreApp("lic_count") = lic_count
                End If
                aCoreApp("lic_max") = lic_count
                aCoreApp("lic_key") = licKeyNd.InnerText
                aCoreApp("lic_type") = lic_type
            Else
                ContainsError = True
                ErrorDetails = "License Key is invalid."
            End If

        End If

        ' Any error up to this point removes lic_key and sets both lic_max and lic_count to -9999.
        ' DB and parameter parsing still run afterward, and an error found there does not come
        ' back to this block.
        If ContainsError Then
            aCoreApp.Remove("lic_key")
            aCoreApp("lic_max") = -9999
            aCoreApp("lic_count") = -9999
        End If

        ' Getting information about DBs
        AllDBs = XmlConfig.SelectNodes("/Innovator/DB-Connection[@id or @database]")
        Dim maxDBIndex As Integer = AllDBs.Count - 1
        ' Zero matching connections records an error; GetDBListAsXml then reports that text and
        ' the guarded accessors throw.
        If maxDBIndex < 0 Then
            ContainsError = True
            ErrorDetails = "No DB-Connection directives in the control file."
        ElseIf maxDBIndex >= 0 Then

            ReDim AllDBConnections(maxDBIndex)

            Dim i As Integer
            For i = 0 To maxDBIndex
                AllDBConnections(i) = New DBConnectionConfig(AllDBs(i))
            Next i
        End If

        ' Operating Parameters
        Dim aParameterNd As XmlElement
        OperatingParameters = New Hashtable
        Dim aKey As String
        Dim aType As String
        Dim aValue As Object

        ' A parameter with type "int" or "lng" is converted with CInt or CLng; any other type
        ' stays a string. With duplicate keys, the last one wins.
        For Each aParameterNd In XmlConfig.SelectNodes("/Innovator/operating_parameter")
            aKey = aParameterNd.GetAttribute("key")
            aType = aParameterNd.GetAttribute("type")
            aValue = aParameterNd.GetAttribute("value")
            If aType = "int" Then
                aValue = CInt(aValue)
            ElseIf aType = "lng" Then
                aValue = CLng(aValue)
            End If
            If OperatingParameters.Contains(aKey) Then
                OperatingParameters.Remove(aKey)
            End If
            OperatingParameters.Add(aKey, aValue)
        Next

        SMTPServerNd = XmlConfig.SelectSingleNode("/Innovator/Mail/@SMTPServer")

        Dim aSMTPServer As String
        If Not SMTPServerNd Is Nothing Then
            aSMTPServer = SMTPServerNd.InnerText
        End If

        ' A missing or blank SMTPServer falls back to the loopback address.
        If aSMTPServer Is Nothing OrElse aSMTPServer.Trim().Length = 0 Then
            aSMTPServer = "127.0.0.1"
        End If

        anSMPTServerInfo = New SMPTServerInfo(aSMTPServer)
    End Sub

    ''' <summary>
    ''' On error, DBList holds the error text instead of DB children, so callers must tell the two
    ''' forms apart.
    ''' </summary>
    Public Function GetDBListAsXml() As String
        Dim document As New XmlDocument
        document.LoadXml("<DBList/>")
        Dim rdxRoot As XmlElement = document.DocumentElement
        If ContainsError Then
            rdxRoot.InnerText = ErrorDetails
        Else
            Dim i As Integer
            Dim el As XmlElement
            For i = 0 To AllDBConnections.Length - 1
                el = CType(rdxRoot.AppendChild(document.CreateElement("DB")), XmlElement)
                el.SetAttribute("id", AllDBConnections(i).GetId)
            Next i
        End If
        Return document.OuterXml
    End Function

    Private Sub CheckForError()
        If ContainsError Then
            Throw New ServerConfigException(ErrorDetails)
        End If
    End Sub

    ''' <summary>
    ''' The Hashtable returns Nothing for an unknown key, which the overload below replaces with
    ''' DefaultValue.
    ''' </summary>
    Friend Function GetOperatingParameter(ByVal ParameterName As String) As Object

        CheckForError() 'throw exception if something wrong
        Return OperatingParameters.Item(ParameterName)
    End Function
    Friend Function GetOperatingParameter(ByVal ParameterName As String, ByVal DefaultValue As Object) As Object

        CheckForError() 'throw exception if something wrong
        Dim result As Object = GetOperatingParameter(ParameterName)
        If result Is Nothing Then
            result = DefaultValue
        End If
        Return result
    End Function


    ' This method should not be called from the outside world only Item
    ' could call it.
    Friend Function GetDBXmlConfig(ByVal DbId As String) As XmlElement

        CheckForError() 'throw exception if something wrong
        Dim i As Integer
        ' The search runs from the end, so with duplicate ids the last connection wins; an unknown
        ' id returns Nothing.
        For i = AllDBConnections.Length - 1 To 0 Step -1
            If AllDBConnections(i).GetId = DbId Then
                Return AllDBConnections(i).GetXmlConfig()
            End If
        Next i
        Return Nothing

    End Function
    Friend Function GetSMTPServerInfo() As SMPTServerInfo
        CheckForError() 'throw exception if something wrong
        Return anSMPTServerInfo
    End Function

    Friend Function GetXmlConfig() As XmlDocument

        CheckForError() 'throw exception if something wrong
        Return XmlConfig
    End Function
    Friend Function GetConfigFilePath() As String
        ' This and the license and error getters below skip CheckForError, so they still answer
        ' after a failed parse.
        GetConfigFilePath = Me.ConfigFilePath
    End Function

    Friend Function GetLicenseKey() As String
        Return System.Web.HttpContext.Current.Application("lic_key")
    End Function
    Friend Function GetLicenseType() As String
        Return System.Web.HttpContext.Current.Application("lic_type")
    End Function

    Friend Function GetLicenseCount() As Integer
        Return System.Web.HttpContext.Current.Application("lic_count")
    End Function

    Friend Function GetLicenseMax() As Integer
        ' A stored lic_max of "Unlimited" is reported as 9999; otherwise the stored value is
        ' converted to Integer.
        If CStr(System.Web.HttpContext.Current.Application("lic_max")) = "Unlimited" Then
            Return 9999
        Else
            Return System.Web.HttpContext.Current.Application("lic_max")
        End If
    End Function

    Friend Function GetLicenseExpiresOn() As String
        Return LicenseExpiresOn
    End Function

    Friend Function GetLicenseInnovatorVersion() As String
        Return LicenseInnovatorVersion
    End Function

    Friend Function InitFailed() As Boolean
        Return ContainsError
    End Function

    Friend Function GetErrorDetails() As String
        Return ErrorDetails
    End Function

    Friend Class DBConnectionConfig
        Private id As String

        Private DBConnectionNd As XmlElement

        ''' <summary>
        ''' The id attribute is used, falling back to the database attribute when id is empty; the
        ''' whole element is kept for GetDBXmlConfig.
        ''' </summary>
        Friend Sub New(ByVal DBConnectionNd As XmlElement)
            MyBase.New()
            id = DBConnectionNd.GetAttribute("id")
            If id = "" Then
                id = DBConnectionNd.GetAttribute("database")
            End If
            Me.DBConnectionNd = DBConnectionNd
        End Sub
        Friend Function GetId() As String
            Return id
        End Function
        Friend Function GetXmlConfig() As XmlElement
            Return DBConnectionNd
        End Function
    End Class

    Friend Class SMPTServerInfo
        Private SMTPServerAddress As String
        Friend Sub New(ByVal SMTPServerAddress As String)
            MyBase.New()
            Me.SMTPServerAddress = SMTPServerAddress
        End Sub

        Friend Function GetSMTPServerAddress() As String
            Return SMTPServerAddress
        End Function
    End Class

#End Region
End Class
