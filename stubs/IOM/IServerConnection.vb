' Stand-in for the client library's server-connection interface (namespace Aras.IOM), written from its
' callers: the members are exactly those the server's own IOMConnection (src/IOMConnection.vb) implements.
Imports System.Xml

Namespace Aras.IOM

    Public Interface IServerConnection
        Sub DebugLog(ByVal reason As String, ByVal msg As Object)
        Function DebugLogP() As Boolean
        Function GetOperatingParameter(ByVal name As String, ByVal defaultvalue As Object) As Object
        Sub CallAction(ByVal actionName As String, ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Function GetSrvContext() As Object
        Function MapPath(ByVal path As String) As String
        Function GetFromCache(ByVal key As String) As Object
        Sub InsertIntoCache(ByVal key As String, ByVal value As Object, ByVal path As String)
    End Interface

End Namespace
