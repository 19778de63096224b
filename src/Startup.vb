Imports System.Xml
Imports System.Collections.Specialized

''' <summary>
''' The request's host side: the SOAP action being served, the debug log, the messages sent back
''' with the response, and the session.
''' </summary>
Public Class Startup
    Inherits CCProxy

    Private _soap_action As String
    Public ReadOnly Messages As New NameValueCollection()

    Public Sub New(ByRef callContext As CallContext, ByVal soap_action As String)
        MyBase.New(callContext)
        _soap_action = soap_action
    End Sub

    Public ReadOnly Property soap_action() As String
        Get
            Return _soap_action
        End Get
    End Property

    ' Debug logging is on while the session's DEBUG variable is set (Utilities.SetDebugVariables).
    Public Function debuglogp() As Boolean
        Return Not IsNothing(CCO.Session) AndAlso CStr(CCO.Session("DEBUG")) <> ""
    End Function

    Public Sub debuglog(ByVal reason As String, ByVal msg As Object)
        If Not debuglogp() Then Return
        Dim text As String
        If TypeOf msg Is XmlNode Then text = CType(msg, XmlNode).OuterXml Else text = CStr(msg)
        CCO.Utilities.WriteDebug("debug", reason & ": " & text)
    End Sub

    Public Sub add_message(ByVal name As String, ByVal value As String)
        Messages.Add(name, value)
    End Sub

    Public Sub session_abandon()
        CCO.Session.Abandon()
    End Sub
End Class
