Option Explicit On
Imports System.Xml

''' <summary>
''' Server method that gives an incoming item a new alias Identity, unless it already has one. The
''' change is made inside inDom, by adding an Alias relationship whose related item is the new
''' Identity.
''' </summary>
Public Class AddAliasIdentity
	Inherits [CCProxy]
	Public Sub New(ByRef callContext As [CallContext])
		MyBase.New(callContext)
	End Sub
	''' <param name="inDom">Standard item element, for example, '&lt;Item /&gt'.</param>
	''' <param name="outDom">Standard item element, for example, '&lt;empty /&gt'.</param>
	Public Sub Main(ByVal inDom As System.Xml.XmlDocument, ByVal outDom As System.Xml.XmlDocument)

           ' outDom is reset first, so every return path, including the early ones, leaves a
           ' well-formed reply; the real effect of this method is the change made to inDom.
           outDom.LoadXml("<empty />")
           Dim strName As String
           Dim first_name As String
           Dim last_name As String
           Dim Results As XmlNode
           Dim doc As XmlDocument
           Dim body As XmlElement = CCO.XML.GetRequestItem(inDom)
           ' A request without a readable item gets error code 1 in outDom, and inDom is left
           ' untouched.
           If body Is Nothing Then
               Dim strError As String = CCO.ErrorLookup.Lookup("Main_InternalErrorMalformedXML")
               CCO.XML.SetErrorMessage(outDom, 1, strError, "ServerMethods: Main: Wrong input xml")
               Return
           End If

           ' When the item already carries an Alias relationship, nothing is added, so a repeated
           ' call does not create a second alias.
           If body.SelectSingleNode("Relationships/Item[@type='Alias']") IsNot Nothing Then
               Return
           End If
           first_name = CCO.XML.GetItemProperty(body, "first_name")
           last_name = CCO.XML.GetItemProperty(body, "last_name")
           ' Missing names become empty strings, so the concatenation below can detect the case
           ' where both are absent.
           If IsNothing(first_name) Then first_name = ""
           If IsNothing(last_name) Then last_name = ""

           strName = first_name & " " & last_name

           ' Both names empty gives exactly " " ("" & " " & ""), so login_name is used instead;
           ' with only a first name of Ann, the name stays "Ann " with its trailing space.
           If (strName = " ") Then strName = CCO.XML.GetItemProperty(body, "login_name")

           Results = body.SelectSingleNode("Relationships")

           If IsNothing(Results) Then
               Results = body.AppendChild(inDom.CreateElement("Relationships"))
           End If

           Dim template As String = "<Item type='Alias' action='add'>" + _
                       "<from_date>__now()</from_date>" + _
                       "<related_id>" + _
                       "<Item type='Identity' action='add'>" + _
                       "<name>" + System.Security.SecurityElement.Escape(strName) + "</name>" + _
                       "<is_alias>1</is_alias>" + _
                       "</Item>" + _
                       "</related_id>" + _
                       "</Item>"

           doc = CCO.XML.CreateXMLDocument
           doc.LoadXml(template)

           ' The template was parsed into a separate document, so ImportNode copies it into
           ' inDom's document first; appending a node owned by another document would throw.
           Results.AppendChild(Results.OwnerDocument.ImportNode(doc.DocumentElement, True))
       End Sub
   End Class
