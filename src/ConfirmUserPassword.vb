Option Explicit On
Imports System.Xml

Public Class ConfirmUserPassword
	Inherits [CCProxy]
	Public Sub New(ByRef callContext As [CallContext])
		MyBase.New(callContext)
	End Sub
	''' <summary>
	''' Fails with code 1 only when both password and confirm_password are present and differ.
	''' </summary>
	Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
		Dim pass, confirm_pass As String
           Dim Results As XmlElement = CCO.XML.GetRequestItem(inDom)
           pass = CCO.XML.GetItemProperty(Results, "password")
           confirm_pass = CCO.XML.GetItemProperty(Results, "confirm_password")

           ' If either value is absent, no comparison is made, so a request that sets only one of
           ' them passes.
           If (Not IsNothing(pass)) And (Not IsNothing(confirm_pass)) Then
               If (pass <> confirm_pass) Then
                   Dim strError As String = CCO.ErrorLookup.Lookup("Main_PassConfPassNoMatch")
                   CCO.XML.SetErrorMessage(outDom, 1, strError, "ServerMethods: Main: Your password confirmation is not the same as your password")
                   Return
               End If
           End If
       End Sub
   End Class
