Imports Aras.Server.Core.CallContext
Imports System
Imports System.Xml
Imports System.Web.HttpContext
Imports System.Web
Imports System.IO
Imports System.Object

Public Class ErrorLookup : Inherits CCProxy

  ''' <summary>
  ''' Set by LookupMessage when it returns fault text. Callers clear it right after reading it so
  ''' the next lookup on this instance starts fresh.
  ''' </summary>
  Private lookupFailed As Boolean = False

  Public Sub New(ByRef callContext As CallContext)
    MyBase.New(callContext)
  End Sub

  Public Function Lookup(ByVal name As String) As String
    Lookup = LookupMessage(name)
    lookupFailed = False
  End Function

  Public Function Lookup(ByVal name As String, ByVal par1 As String) As String
    Return ComposeMessage(name, par1, "", "", 1)
  End Function

  Public Function Lookup(ByVal name As String, ByVal par1 As String, ByVal par2 As String) As String
    Return ComposeMessage(name, par1, par2, "", 2)
  End Function

  Public Function Lookup(ByVal name As String, ByVal par1 As Object, ByVal par2 As String, ByVal par3 As String) As String
    Return ComposeMessage(name, par1, par2, par3, 3)
  End Function

  Public Function Lookup(ByVal name As String, ByVal params() As Object) As String
    Dim message As String = LookupMessage(name)
    If (Not lookupFailed) Then
      ' Fault text is returned unformatted, so it never has to match the caller's placeholders.
      Return String.Format(message, params)
    Else
      lookupFailed = False
      Return message
    End If
  End Function

  ''' <summary>
  ''' reps is the number of parameters to substitute. For example, reps 2 with "{0} of {1}" uses
  ''' par1 and par2 and ignores par3.
  ''' </summary>
  Private Function ComposeMessage(ByVal name As String, ByVal par1 As Object, ByVal par2 As Object, ByVal par3 As Object, ByVal reps As Integer) As String
    Dim message As String = LookupMessage(name)
    If (Not lookupFailed) Then
      Select Case reps
        Case 0
          Return message
        Case 1
          Return String.Format(message, par1)
        Case 2
          Return String.Format(message, par1, par2)
        Case 3
          Return String.Format(message, par1, par2, par3)
        Case Else
          Return message
      End Select
    End If
    lookupFailed = False
    Return message
  End Function

  ' Create message item for name. First from cache. If does not exist in cache then
  ' query database and add to cache. If item is not found then create a fault message.
  Private Function LookupMessageItem(ByVal name As String) As XmlElement
    Dim item As XmlElement = CCO.Cache.cachedriver1("LookupMessageItem", AddressOf LookupMessageItemSlow, name)
    If IsNothing(item) Then 'did not find the message
      Return CCO.XML.CreateXMLDocument("<Fault><detail>Did not find message " + name + "</detail></Fault>").DocumentElement 'return the message item
    Else
      Return item
    End If
  End Function

  Private Function LookupMessageItemSlow(ByVal name As String) As Object
    'did not find the message in cache
    'query the database for the message and add to cache.
    Dim qry As XmlDocument = CCO.XML.CreateXMLDocument()
    Dim msg As XmlDocument = CCO.XML.CreateXMLDocument()
    ' The name is escaped so characters such as < or & cannot break the query XML.
    qry.LoadXml("<Item type='UserMessage'><name>" + System.Security.SecurityElement.Escape(name) + "</name></Item>")
    msg.LoadXml("<Empty />")
    CCO.GetItem.getItem(qry, msg) 'qry in, msg out
    ' When the query faults, the message file Messages/<name>.xml is tried next, and any load
    ' error is only logged.
    If CCO.XML.HasFault(msg, False) Then
      ' Cannot find a UserMessage item, fall back to the message file
      Dim MessageFileName As String = ("Messages/" + name + ".xml")
      Dim msgtemplate As XmlDocument = Nothing
      Try
        msgtemplate = CCO.XML.GetTemplate(MessageFileName)
        CCO.Startup.debuglog("ErrorLookup", MessageFileName)
      Catch ex As Exception
        CCO.Startup.debuglog("ErrorLookupFailure", ex.Message + ": " + MessageFileName)
      End Try
      If Not IsNothing(msgtemplate) Then
        Return CCO.XML.GetResponseItem(msgtemplate)
      End If
    End If
    ' msg still holds the fault when the file fallback found nothing, so Nothing is returned and
    ' the caller builds the fault message.
    If CCO.XML.HasFault(msg, False) Then 'no fallback found
      Return Nothing
    End If
    Return CCO.XML.GetResponseItem(msg) ' return the message item
  End Function

  Private Function LookupMessage(ByVal name As String) As String
    Dim faultitem As XmlNode
    Dim Item As XmlElement = LookupMessageItem(name)
    faultitem = Item.SelectSingleNode("//Fault")
    If IsNothing(faultitem) Then
      Return Item.SelectSingleNode("//Item/text").InnerText
    End If
    lookupFailed = True
    Dim detailnode As XmlNode = faultitem.SelectSingleNode("detail")
    ' A fault with no detail element still yields the prefix with an empty detail.
    Dim detail As String = "" : If Not IsNothing(detailnode) Then detail = detailnode.InnerText
    Return "An internal error has occured: " + detail
  End Function

End Class
