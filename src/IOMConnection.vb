' Adapts a CallContext to the IOM IServerConnection interface so IOM code can run inside the
' server. Logging, path mapping, the server context and cache access are forwarded to members of
' the held context, and operating parameters come from InnovatorApplication. CallAction runs a
' SOAP action through the context utilities. If the output document object is swapped during that
' call, it copies the result back into the document the caller passed in.
Imports System.Web.Caching

'  IServerConnection implementation
Public Class IOMConnection
  Implements Aras.IOM.IServerConnection

  Public CCO As CallContext

  Public Sub New(ByRef callContext As CallContext)
    Me.CCO = callContext
  End Sub

  Public Sub DebugLog(ByVal reason As String, ByVal msg As Object) Implements Aras.IOM.IServerConnection.DebugLog
    CCO.Startup.debuglog(reason, msg)
  End Sub

  Public Function DebugLogP() As Boolean Implements Aras.IOM.IServerConnection.DebugLogP
    Return CCO.Startup.debuglogp()
  End Function

  Public Function GetOperatingParameter(ByVal name As String, ByVal defaultvalue As Object) As Object Implements Aras.IOM.IServerConnection.GetOperatingParameter
    Return InnovatorApplication.GetOperatingParameter(name, defaultvalue)
  End Function

  Public Sub CallAction(ByVal actionName As String, ByVal inDom As System.Xml.XmlDocument, ByVal outDom As System.Xml.XmlDocument) Implements Aras.IOM.IServerConnection.CallAction
    Dim action As String = actionName
    Dim inDoc As System.Xml.XmlDocument = inDom
    Dim outDoc As System.Xml.XmlDocument = outDom
    CCO.Utilities.ApplySoapAction(action, inDoc, outDoc, False)
    ' This is only needed when outDoc no longer refers to the caller's document. A null or
    ' rootless result leaves the caller with an <Empty /> root.
    If ((Object.ReferenceEquals(outDom, outDoc) = False) AndAlso (outDom Is Nothing = False)) Then
      If ((outDoc Is Nothing) OrElse (outDoc.DocumentElement Is Nothing)) Then
        outDom.LoadXml("<Empty />")
      Else
        ' A deep import is required because a node from another document cannot be appended to
        ' outDom directly.
        Dim clonedElement As System.Xml.XmlNode = outDom.ImportNode(DirectCast(outDoc.DocumentElement, System.Xml.XmlNode), True)
        If (outDom.DocumentElement Is Nothing) Then
          DirectCast(outDom, System.Xml.XmlNode).AppendChild(clonedElement)
        Else
          DirectCast(outDom, System.Xml.XmlNode).ReplaceChild(clonedElement, outDom.DocumentElement)
        End If
      End If
    End If
  End Sub

  Public Function GetSrvContext() As Object Implements Aras.IOM.IServerConnection.GetSrvContext
    Return CCO.Context
  End Function

  Public Function MapPath(ByVal path As String) As String Implements Aras.IOM.IServerConnection.MapPath
    Return CCO.Server.MapPath(path)
  End Function

  Public Function GetFromCache(ByVal key As String) As Object Implements Aras.IOM.IServerConnection.GetFromCache
    Return CCO.Context.Cache(key)
  End Function

  Public Sub InsertIntoCache(ByVal key As String, ByVal value As Object, ByVal path As String) Implements Aras.IOM.IServerConnection.InsertIntoCache
    ' The entry expires 86,400,000 seconds (1000 days) after insertion, with no sliding
    ' expiration, or earlier when the file at path changes.
    CCO.Context.Cache.Insert(key, value, New CacheDependency(path), DateTime.Now.AddSeconds(86400000), TimeSpan.Zero, CacheItemPriority.High, Nothing)
  End Sub
End Class
