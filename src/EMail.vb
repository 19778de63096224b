Imports System.Xml
Imports System.Web.Mail
Imports System.Web.Mail.SmtpMail
Imports System.Globalization

''' <summary>
''' Builds and sends notification emails from an item and an EMail Message template, and delivers
''' mail to an identity by resolving it to users. SendEmailExternal unpacks a request and passes it
''' to SendEmailEx. SendEmailEx finds the sender login, optionally runs the template's query string,
''' and fills subject and bodies from the resulting AML. It then hands off to
''' CCO.Email.SendEmailToIdentityEx. The public SendEmailToIdentity methods start a recursive walk
''' in SendEmailToIdentity_internal: an alias identity yields one message, and a group identity
''' recurses into its members. Each message goes through setup_smtpmail_server_and_send, which
''' suppresses it, writes it to a file or sends it by SMTP, depending on the email_debug_option
''' operating parameter.
''' </summary>
Public Class EMail
	Inherits CCProxy

  Public Sub New(ByRef callContext As CallContext)
    MyBase.new(callContext)
  End Sub

	'*************************************************************************************
  ' Send email internal - ***assumes*** checks on from/to/policy have been performed
  ' Date    : 2004.06.07
  '*************************************************************************************
	Public Sub SendEmailInternal(ByVal itemID As String, ByVal typeName As String, ByVal emailID As String, ByVal identityID As String, ByRef conn As InnovatorDatabase)
	End Sub

  ''' <summary>
  ''' Expects itemDom's first Item to carry the target identity name as a property and a nested
  ''' EMail Message item inside ___aras_email_item___. Each missing piece stops with its own error
  ''' number: 1 for no item, 2 for no identity name, 3 for no message.
  ''' </summary>
  Public Sub SendEmailExternal(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
    Dim itemXML As XmlElement
    Dim emailXML As XmlElement
    Dim emailName As String

    itemXML = itemDom.SelectSingleNode("//Item")

    If IsNothing(itemXML) Then
      Dim errCode As String = CCO.ErrorLookup.Lookup("SendEmail_itemNotInDom")
      SetErrorMessage(responseDom, 1, errCode, "Item not found in Dom")
      Return
    End If

    emailName = GetItemProperty(itemXML, "___aras_email_identity_name___")
    If IsNothing(emailName) Then
      Dim errCode As String = CCO.ErrorLookup.Lookup("SendEmail_identityNotInDom")
      SetErrorMessage(responseDom, 2, errCode, "Identity name not found in Dom")
      Return
    End If

    emailXML = itemXML.SelectSingleNode("___aras_email_item___/Item[@type='EMail Message']")

    If IsNothing(emailXML) Then
      Dim errCode As String = CCO.ErrorLookup.Lookup("SendEmail_emailNotInDom")
      SetErrorMessage(responseDom, 3, errCode, "EMail Message not found in Dom")
      Return
    End If

    ' Detaches the wrapper holding the message before passing the item on, so that later
    ' substitutions and AML copies see the item without the email template inside it.
    itemXML.RemoveChild(itemXML.SelectSingleNode("___aras_email_item___"))
    SendEmailEx(itemXML, emailXML, emailName, responseDom)
  End Sub

	''' <summary>
	''' Reads subject, bodies, sender and query string from the message, and resolves the sender's
	''' User id to a login name. It builds the AML context for substitution: the query results, or
	''' the item itself when there is no query. After substituting the subject and both bodies, it
	''' sends to the system identity chosen for the item and writes "Ok." into responseDom.
	''' </summary>
	Public Sub SendEmailEx(ByRef item As XmlElement, ByRef email As XmlElement, ByVal identityName As String, ByRef responseDom As XmlDocument)
    Dim outBodyDom As XmlDocument = CreateXMLDocument
    Dim dataSet As InnovatorDataSet
    Dim sqlCMD As String
    Dim fromName As String
    Dim plainBody As String
    Dim htmlBody As String
    Dim subject As String
    Dim apply_aml_query As String
    Dim appliedQStringDom As XmlDocument
    Dim applyQStringDom As XmlDocument
    Dim innovator As InnovatorDatabase
    Dim resultNode As XmlElement
    Dim error_str As String

    subject = GetItemProperty(email, "subject")
    plainBody = GetItemProperty(email, "body_plain")
    htmlBody = GetItemProperty(email, "body_html")
    fromName = GetItemProperty(email, "from_user")
    apply_aml_query = GetItemProperty(email, "query_string")

    innovator = InnDatabase

    ' from_user holds a User id here; single quotes are doubled so the value stays inside the SQL
    ' string literal.
    sqlCMD = "SELECT login_name FROM " & InnDatabase.GetTableName("USER") & " WHERE id='" & Replace(fromName, "'", "''") & "'"
    dataSet = innovator.ExecuteSelect(sqlCMD)
    ' No matching row stops with error 1. A row whose login_name is null leaves fromName holding
    ' the id.
    If (Not (dataSet.Eof)) Then
      If (Not (dataSet.IsNull("login_name"))) Then
        fromName = CType(dataSet("login_name"), String)
      End If
    Else
      error_str = CCO.ErrorLookup.Lookup("SendEmail_UserNotFound")
      SetErrorMessage(responseDom, 1, error_str, "Sender User " & fromName & "not found")
      Return
    End If
    dataSet.Close()

    ' The query string is itself a template, so it is first substituted against the item wrapped
    ' in <AML>.
    If (apply_aml_query <> "") Then
      outBodyDom.LoadXml("<AML />")
      outBodyDom.DocumentElement.AppendChild(outBodyDom.ImportNode(item, True))
      ' substitution
      apply_aml_query = CCO.Transformation.Substitution1(apply_aml_query, True, "AML", outBodyDom.DocumentElement)
    End If

    ' Reloading clears the item used for the query substitution, so the bodies are substituted
    ' against the query results instead.
    outBodyDom.LoadXml("<AML />")
    ' execute aml query for apply query and return the same
    If (apply_aml_query <> "") Then
      appliedQStringDom = CreateXMLDocument
      applyQStringDom = CreateXMLDocument
      appliedQStringDom.LoadXml("<AML>" & apply_aml_query & "</AML>")
      CCO.Utilities.ApplyAML(appliedQStringDom, applyQStringDom)

      If (HasFault(applyQStringDom, True)) Then
        error_str = CCO.ErrorLookup.Lookup("SendEmail_ApplyQStringFailed")
        SetErrorMessage(responseDom, 2, error_str, "Apply query string failed")
        Return
      End If

      ' Every Item under any Result element becomes context. If the query returns none, the
      ' templates are substituted against an empty <AML/>.
      For Each resultNode In applyQStringDom.SelectNodes("//Result/Item")
        outBodyDom.DocumentElement.AppendChild(outBodyDom.ImportNode(resultNode, True))
      Next
    Else
      outBodyDom.DocumentElement.AppendChild(outBodyDom.ImportNode(item, True))
    End If

    If (htmlBody <> "") Then
      htmlBody = CCO.Transformation.Substitution1(htmlBody, True, "AML", outBodyDom.DocumentElement)
    End If

    If (plainBody <> "") Then
      plainBody = CCO.Transformation.Substitution1(plainBody, True, "AML", outBodyDom.DocumentElement)
    End If

    If (subject <> "") Then
      subject = CCO.Transformation.Substitution1(subject, True, "AML", outBodyDom.DocumentElement)
    End If

    identityName = CCO.Utilities.GetSystemIdentity(identityName, item) 'Find appropriate system identity Name according to nearest lifecycle state
    CCO.Email.SendEmailToIdentityEx(identityName, subject, plainBody, htmlBody, fromName)

    MakeResponseMessage(responseDom, "Ok.")

  End Sub

' front-end API
  Public Sub Invoke_SendEmailToIdentity(ByRef to_identity As String, ByRef subject As String, ByRef body As String, ByRef from_user As String)
    ' Thin entry point that forwards unchanged to SendEmailToIdentity.
    SendEmailToIdentity(to_identity, subject, body, from_user)
  End Sub

  '********************************************************
  ' Send non-html email message
  '********************************************************

  Public Sub SendEmailToIdentity(ByRef to_identity As String, ByRef subject As String, ByRef body As String, ByRef from_user As String)
    ' A fresh table per top-level call records the identities already visited during this one
    ' send.
    Dim dict As New Hashtable
    SendEmailToIdentity_internal(to_identity, subject, body, "", from_user, dict)
    dict = Nothing
  End Sub

  '********************************************************
  ' Send html version of the message
  '********************************************************

  Public Sub SendEmailToIdentityEx(ByRef to_identity As String, ByRef subject As String, ByRef plain_body As String, ByRef html_body As String, ByRef from_user As String)
    Dim dict As New Hashtable
    SendEmailToIdentity_internal(to_identity, subject, plain_body, html_body, from_user, dict)
    dict = Nothing
  End Sub

  ''' <summary>
  ''' The sender is resolved first; if the sender has no user or no email, nothing is sent and no
  ''' error is raised. The target is then resolved: an alias identity leads to its single user, and
  ''' any other identity is treated as a group and expanded member by member. dict is shared across
  ''' the recursion.
  ''' </summary>
  Private Sub SendEmailToIdentity_internal(ByVal to_identity As String, ByVal subject As String, ByVal body As String, ByVal html_body As String, ByVal from_user As String, ByVal dict As Hashtable)
    Dim msg_old As System.Web.Mail.MailMessage
    Dim fname, femail, to_email, to_name As String
    Dim userElm, identityElm As XmlElement

    ' Skipping names already in dict stops duplicate mail to identities reached through several
    ' groups. It also ends recursion when group membership forms a cycle.
    If dict.Contains(to_identity) Then
      Return
    End If
    dict.Add(to_identity, to_identity)

    Dim idom As XmlDocument = CCO.XML.CreateXMLDocument
    Dim inDom As XmlDocument = CCO.XML.CreateXMLDocument
    Dim item As XmlElement

    item = idom.AppendChild(idom.CreateElement("Item"))
    item.SetAttribute("type", "User")
    item.SetAttribute("select", "email,first_name,last_name")

    ' An empty from_user means the current session user sends the mail; otherwise the sender is
    ' looked up by login name.
    If (from_user = "") Then
      item.SetAttribute("id", CCO.Variables.GetUserID)
    Else
      CCO.XML.SetItemProperty(item, "login_name", from_user)
    End If

    CCO.GetItem.ProcessGetItem(idom, inDom)

    userElm = inDom.SelectSingleNode("/Envelope/Body/Result/Item[@type='User']")
    If IsNothing(userElm) Then
      Return
    End If

    femail = CCO.XML.GetItemProperty(userElm, "email")
    If IsNothing(femail) Then
      Return
    End If
    If femail.Length = 0 Then
      Return
    End If

    ' The display name joins first and last name with one space, so "Ann" and "Lee" give "Ann
    ' Lee", and two empty names give " ".
    fname = CCO.XML.GetItemProperty(userElm, "first_name") & " " & CCO.XML.GetItemProperty(userElm, "last_name")

    userElm = Nothing
    ' Both documents are cleared and reused for the identity lookup.
    idom.RemoveAll()
    inDom.RemoveAll()

    item = idom.AppendChild(idom.CreateElement("Item"))
    item.SetAttribute("type", "Identity")
    item.SetAttribute("select", "id,is_alias")

    CCO.XML.SetItemProperty(idom.DocumentElement, "name", to_identity)

    CCO.GetItem.ProcessGetItem(idom, inDom)
    If (CCO.XML.HasFault(inDom, False)) Then
      Return
    End If

    identityElm = inDom.SelectSingleNode("/Envelope/Body/Result/Item[@type='Identity']")

    ' An alias identity maps to exactly one user through an Alias relationship, whose source_id is
    ' that user.
    If CCO.XML.GetItemProperty(identityElm, "is_alias") = "1" Then
      idom.LoadXml("<Item type='Alias' select='source_id(email,first_name,last_name)'><related_id>" & identityElm.GetAttribute("id") & "</related_id></Item>")
      inDom.RemoveAll()

      CCO.GetItem.ProcessGetItem(idom, inDom) ' get aml

      userElm = inDom.SelectSingleNode("/Envelope/Body/Result/Item[@type='Alias']/source_id/Item[@type='User']")

      If IsNothing(userElm) Then Return
      to_email = CCO.XML.GetItemProperty(userElm, "email")
      ' A user without an email address is reported through SendErrorAndStop rather than skipped
      ' silently.
      If IsNothing(to_email) OrElse (to_email.Length = 0) Then
        CCO.Utilities.SendErrorAndStop("SendEmailToIdentity", 1, "Email address for to_identity not found or invalid")
        Return
      End If

      to_name = CCO.XML.GetItemProperty(userElm, "first_name") & " " & CCO.XML.GetItemProperty(userElm, "last_name")

      msg_old = New System.Web.Mail.MailMessage
      ' Both addresses take the form of a quoted display name followed by the address in angle
      ' brackets.
      msg_old.From = """" & fname & """ <" & femail & ">"
      msg_old.To = """" & to_name & """ <" & to_email & ">"
      msg_old.Subject = subject
      ' Whenever html_body is non-empty, the mail is sent as HTML and the plain body is dropped.
      ' Otherwise the plain body is sent as text, or an empty text body when body is Nothing or
      ' empty.
      If (body Is Nothing) OrElse (body.Length = 0) Then
        If html_body <> "" Then
          msg_old.BodyFormat = System.Web.Mail.MailFormat.Html
          msg_old.Body = html_body
        Else
          msg_old.BodyFormat = System.Web.Mail.MailFormat.Text
          msg_old.Body = ""
        End If
      Else
        If html_body <> "" Then
          msg_old.BodyFormat = System.Web.Mail.MailFormat.Html
          msg_old.Body = html_body
        Else
          msg_old.BodyFormat = System.Web.Mail.MailFormat.Text
          msg_old.Body = body
        End If
      End If

      setup_smtpmail_server_and_send(msg_old)

    Else  ' not alias - group assumed
      ' Fetches the identity together with the name of each Member relationship's related
      ' identity. That is enough to recurse by name.
      idom.LoadXml("<Item type='Identity' select='id'><name/><Relationships><Item type='Member' action='get' select='related_id(name)' isCriteria='0'/></Relationships></Item>")
      CCO.XML.SetItemProperty(idom.DocumentElement, "name", to_identity)
      inDom.RemoveAll()

      CCO.GetItem.ProcessGetItem(idom, inDom) ' get aml

      If (CCO.XML.HasFault(inDom, False)) Then
        Return
      End If

      identityElm = inDom.SelectSingleNode("/Envelope/Body/Result/Item[@type='Identity']")
      If IsNothing(identityElm) Then
        Return
      End If

      Dim memberNode As XmlElement
      ' Each member name goes back through this method, so nested groups are expanded to any
      ' depth. The shared dict keeps each identity to one visit.
      For Each memberNode In identityElm.SelectNodes("Relationships/Item[@type='Member']/related_id/Item[@type='Identity']")
        identityElm = memberNode
        to_identity = CCO.XML.GetItemProperty(identityElm, "name")
        SendEmailToIdentity_internal(to_identity, subject, body, html_body, from_user, dict)
      Next

    End If
  End Sub

	'=========================================================================================================
  Public Sub setup_smtpmail_server()
    ' Reads the SMTP address from the server configuration. The value "queue", in any letter case,
    ' leaves SmtpMail.SmtpServer as it was.
    Dim server_config As InnovatorServerConfig
    Dim smtp_addr As String
    server_config = InnovatorServerConfig.GetServerConfig()
    smtp_addr = server_config.GetSMTPServerInfo.GetSMTPServerAddress()
    ' if  not "queue"
    If (LCase(smtp_addr) <> "queue") Then
      System.Web.Mail.SmtpMail.SmtpServer = smtp_addr
    End If
  End Sub

  Public Sub setup_smtpmail_server_and_send(ByVal msg As System.Web.Mail.MailMessage)
    Dim dir_name As String
    Dim op_param As String
    Dim cur_time As Date
    Dim path As String
    Dim sw As System.IO.StreamWriter
    Dim fname As String
    Dim er As Exception

    ' The default "send" falls through to Case Else, as does any value other than "supress" and
    ' "file".
    op_param = CStr(InnovatorApplication.GetOperatingParameter("email_debug_option", "send"))
    If (CCO.Startup.debuglogp) Then
      CCO.Startup.debuglog("email(" & op_param & ")", "FROM={" & msg.From & "} TO={" & msg.To & "} SUBJECT={" & msg.Subject & "}")
    End If
    Select Case (op_param)
      ' "supress" discards the message; only the debug log line above, when enabled, records it.
      Case "supress"
      Case "file"
        dir_name = CStr(InnovatorApplication.GetOperatingParameter("temp_folder", CCO.Server.MapPath("temp")))
        cur_time = System.DateTime.Now
        ' The name joins an invariant-culture timestamp down to hundredths of a second with a new
        ' id. For example, 13:05:09.42 gives the segment 13-05-09-42, and the id keeps two
        ' messages in the same hundredth from colliding.
        fname = cur_time.ToString("yyyy-MM-dd-HH-mm-ss-ff", DateTimeFormatInfo.InvariantInfo) & "-" & CCO.Utilities.NewID & ".txt"
        path = System.IO.Path.Combine(dir_name, fname)
        CCO.Startup.debuglog("file", path)
        sw = Nothing
        ' The Finally block closes the writer even if a write fails; the Nothing check covers a
        ' constructor failure, when no writer exists.
        Try
          sw = New System.IO.StreamWriter(path)
          sw.Write("TO: ")
          sw.Write(msg.To)
          sw.Write(ControlChars.CrLf)
          sw.Write("FROM: ")
          sw.Write(msg.From)
          sw.Write(ControlChars.CrLf)
          sw.Write("SUBJECT: ")
          sw.Write(msg.Subject)
          sw.Write(ControlChars.CrLf)
          sw.Write(msg.Body)
        Finally
          If (Not IsNothing(sw)) Then sw.Close()
        End Try
      Case Else
        setup_smtpmail_server()
        Try
          System.Web.Mail.SmtpMail.Send(msg)
        Catch er
          ' Only the innermost exception's message is reported, since SMTP failures are often
          ' wrapped in outer exceptions.
          er = er.GetBaseException
          SendErrorAndStop("email", -1, er.Message)
        End Try
    End Select
  End Sub

End Class
