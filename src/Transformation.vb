Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Text.RegularExpressions

''' <summary>
''' Expands two kinds of placeholders in a text body: $[name] is replaced by a looked-up value, then
''' ${expr} is evaluated as an XPath expression against an XML item through a generated XSLT
''' stylesheet.
''' </summary>
Public Class Transformation
	Inherits CCProxy

	Sub New(ByRef callContext As CallContext)
		MyBase.New(callContext)
	End Sub

	''' <summary>
	''' Maps the text between the brackets of a $[...] placeholder to its replacement string,
	''' letting SubstitutionStage run with or without XML escaping of values.
	''' </summary>
	Delegate Function substvaluefcn(ByVal key As String) As String

	Public Function SubstitutionStage1(ByRef body As String) As String
		Return SubstitutionStage(body, AddressOf stage1substfcn)
	End Function

	''' <summary>
	''' USER, ALIAS, DATE and TIME are matched case-insensitively; any other key is looked up as a
	''' Variable item, and a fault or missing node yields an empty string.
	''' </summary>
	Private Function stage1substfcn(ByVal val As String) As String
		Dim substval As String
		Dim keynode As XmlNode

		Dim xmlIn As XmlDocument = CreateXMLDocument()
		Dim xmlOut As XmlDocument = CreateXMLDocument()

		substval = ""
		If UCase(val) = "USER" Then
			substval = substval & CCO.Variables.GetLoginName()
		ElseIf UCase(val) = "ALIAS" Then
			' Requests the Alias item for the current user and takes the keyed_name attribute of
			' its related_id from the result envelope.
			xmlIn.LoadXml("<Item type='Alias'>" & "<source_id>" & GetUserID() & "</source_id>" & "</Item>")
			Me.GetItem(xmlIn, xmlOut)
			keynode = Nothing
			If Not HasFault(xmlOut, False) Then
				keynode = xmlOut.SelectSingleNode("/Envelope/Body/Result/Item[@type = 'Alias']/related_id/@keyed_name")
				If Not IsNothing(keynode) Then
					substval = substval & keynode.InnerText
				End If
			End If
		ElseIf UCase(val) = "DATE" Then
			substval = substval & Today
		ElseIf UCase(val) = "TIME" Then
			substval = substval & TimeOfDay
		Else
			xmlIn.LoadXml("<Item type='Variable' > " & "<name>" & val & "</name>" & _
					  "</Item>")
			Me.GetItem(xmlIn, xmlOut)
			keynode = Nothing
			If Not HasFault(xmlOut, False) Then
				keynode = xmlOut.SelectSingleNode("/Envelope/Body/Result/Item[@type='Variable']/value")
				If Not IsNothing(keynode) Then
					substval = substval & keynode.InnerText
				End If
			End If
		End If

		Return substval
	End Function

	''' <summary>
	''' Returns an empty string for an empty body; text outside the placeholders is copied
	''' unchanged.
	''' </summary>
	Public Function SubstitutionStage(ByRef body As String, ByVal fcn As substvaluefcn) As String
		Dim stringResult As String
		Dim matchNumber As Integer
		Dim r As Regex
		Dim match As Match
		Dim matches As MatchCollection
		Dim startPos As Integer
		Dim length As Integer
		Dim value As String
		Dim substval As String

		stringResult = ""
		If body = "" Then Return stringResult

		' Matches "$[" followed by any run of characters other than "]" and then "]", so
		' placeholders cannot nest.
		r = New Regex("\$\[([^]]*)]")
		substval = ""
		matchNumber = 1

		matches = r.Matches(body)
		For Each match In matches
			' Mid is 1-based while match.Index is 0-based, hence the +1. Example: for "a$[X]b",
			' Index is 1, so startPos is 2 and length is 4; "a" is copied, Mid("$[X]", 3, 1) gives
			' "X", and matchNumber becomes 6.
			startPos = match.Index + 1
			length = match.Length
			value = match.Value
			substval = substval & Mid(body, matchNumber, startPos - matchNumber)
			value = Mid(value, 3, length - 3)
			substval = substval & fcn(value)
			matchNumber = startPos + length
		Next

		' Appends the tail after the last match; in the example above, Right(body, 6 - 6 + 1)
		' gives "b".
		substval = substval & Right(body, Len(body) - matchNumber + 1)

		stringResult = substval
		Return stringResult

	End Function


	Public Function SubstitutionStage2(ByRef body As String, ByRef matchName As String, ByRef item As XmlElement) As String
		Dim stringResult As String
		Dim matchNumber As Integer
		Dim r As Regex
		Dim match As Match
		Dim matches As MatchCollection
		Dim startPos As Integer
		Dim length As Integer
		Dim value As String
		Dim substval As String
		Dim xsltransform As XslTransform
		Dim xsltarg As String
		Dim xsltemplate As String
		Dim xsltdoc As XmlDocument
		Dim xsltclose As String
		Dim sw As StringWriter

		stringResult = ""
		If body = "" Then Return stringResult

		' Matches "${" followed by any run of characters other than "}" and then "}".
		r = New Regex("\$\{([^\}]*)}")
		substval = ""
		matchNumber = 1

		' The stylesheet has a single template matching matchName with text output, so only what
		' that template emits reaches the result.
		xsltemplate = "<xsl:stylesheet xmlns:xsl='http://www.w3.org/1999/XSL/Transform'" _
		  & " xmlns:msxsl='urn:schemas-microsoft-com:xslt'" _
		  & " xmlns:aras='http://www.vendor.example' version='1.0'>" _
		  & "<xsl:output method='text'/>" _
		  & "<xsl:template match='" & matchName & "' xml:space='preserve'>"
		xsltarg = ""
		xsltclose = "</xsl:template></xsl:stylesheet>"

		matches = r.Matches(body)
		For Each match In matches
			startPos = match.Index + 1
			length = match.Length
			value = match.Value
			xsltarg = xsltarg & Mid(body, matchNumber, startPos - matchNumber)
			value = Mid(value, 3, length - 3)
			' Each ${expr} becomes an xsl:value-of, so expr is evaluated as XPath relative to the
			' matched node.
			xsltarg = xsltarg & "<xsl:value-of select='" & value & "' />"
			matchNumber = startPos + length
		Next
		xsltarg = xsltarg & Right(body, Len(body) - matchNumber + 1)

		xsltdoc = CreateXMLDocument()
		sw = New StringWriter
		xsltransform = New XslTransform
		Try
			Dim sr As New StringReader(xsltemplate & xsltarg & xsltclose)
			Dim xtr As New XmlTextReader(sr)
			' With the resolver cleared, the reader does not fetch external resources while the
			' stylesheet is loaded.
			xtr.XmlResolver = Nothing
			xsltransform.Load(xtr, Nothing, Nothing)
			sr = Nothing
			xtr = Nothing
			xsltransform.Transform(item.CreateNavigator(), Nothing, sw, Nothing)
		Catch e As Exception
			' A malformed stylesheet or a failed transform reports an alert and returns an empty
			' string.
			SendErrorAndStop("Alert", 1, "SubstitutionStage2:" & e.Message)
			Return stringResult
		End Try

		substval = sw.ToString
		xsltransform = Nothing
		sw = Nothing

		stringResult = substval
		Return stringResult
	End Function

	Private Function stage1escapedsubstfcn(ByVal val As String) As String
		Return CCO.XML.Escape4XML(stage1substfcn(val))
	End Function

	''' <summary>
	''' Escaping happens before stage 1, and stage 1 escapes the values it inserts, so that the body
	''' stays parseable as stylesheet content when stage 2 embeds it.
	''' </summary>
	Public Function Substitution1(ByVal body As String, ByRef doEscape4xml As Boolean, ByVal matchName As String, ByRef xmlDom As XmlElement) As String
		CCO.Startup.debuglog("Substitution matchName=" + matchName, body)
		CCO.Startup.debuglog("xmldom", xmlDom)
		If doEscape4xml Then
			body = CCO.XML.Escape4XML(body)
			CCO.Startup.debuglog("Escape4XML", body)
		End If
		body = SubstitutionStage(body, AddressOf stage1escapedsubstfcn)
		CCO.Startup.debuglog("Stage1", body)
		body = SubstitutionStage2(body, matchName, xmlDom)
		CCO.Startup.debuglog("Stage2", body)

		Return body
	End Function
End Class
