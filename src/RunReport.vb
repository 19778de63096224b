' Runs a named Report against the request's AML item and returns its output as a result string. It
' fetches the Report's type, method, stylesheet and query, and requires non-generic reports to be
' linked to the request item's type. It then either runs the Report's method, or turns
' report_query into XSLT, applies it to the request item and executes the produced AML. An
' optional xsl_stylesheet then formats that answer. XSLT runs in-process or through an external
' processor chosen by the xslt_processor operating parameter, which exchanges data through
' temporary files.
Option Strict On
Option Explicit On

#Region " Imports "
Imports System.Xml
Imports System.Xml.Xsl
Imports System.IO
Imports System.Text
#End Region
Imports Aras.IOM

Public Class RunReport
    Inherits CCProxy

    ''' <summary>
    ''' Processor used when the xslt_processor operating parameter is not set; as a bare file name
    ''' it is looked for in the site's bin folder.
    ''' </summary>
    Private Const default_xslt_processor As String = "MSXSL.EXE"

    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

#Region " Program "
    Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim ItemElem As XmlElement = CCO.XML.GetRequestItem(inDom)

        Dim upper_ItemElem As XmlElement
        Dim report_name As String
        If IsNothing(ItemElem) Then
            Dim Error_Lookup As String = CCO.ErrorLookup.Lookup("Main_RunReportFailed")
            CCO.XML.SetErrorMessage(outDom, 1, Error_Lookup, _
                "ServerMethods: Main: Run Report failed: invalid request")
            Exit Sub
        Else
            report_name = CCO.XML.GetItemProperty(ItemElem, "report_name")
            If IsNothing(report_name) Or IsDBNull(report_name) Then
                report_name = ""
            End If
            If report_name = "" Then
                Dim Error_Lookup As String = CCO.ErrorLookup.Lookup("Main_RunReportFailedInvalidName")
                CCO.XML.SetErrorMessage(outDom, 2, Error_Lookup, _
                    "ServerMethods: Main: Run Report failed: invalid Report name")
                Exit Sub
            End If
        End If

        ' The first Item inside the request's AML child is what the report runs on. It may be
        ' Nothing: non-generic reports then fail for lack of a typeId, and otherwise the input
        ' becomes an "<empty />" document.
        upper_ItemElem = CType(ItemElem.SelectSingleNode("AML/Item"), XmlElement)

        Dim ReportDom As XmlDocument = CCO.XML.CreateXMLDocument
        Dim TempElem As XmlElement

        ReportDom.LoadXml("<Item type=""Report"" select=""type,method,xsl_stylesheet,report_query""/>")
        TempElem = ReportDom.DocumentElement
        CCO.XML.SetItemProperty(TempElem, "name", report_name)


        CCO.XML.GetItem(ReportDom, outDom)
        If CCO.XML.HasFault(outDom, False) Then
            Dim Error_Lookup As String = CCO.ErrorLookup.Lookup("Main_FailedGetReport", report_name)
            CCO.XML.SetErrorMessage(outDom, 3, Error_Lookup, _
                "ServerMethods: Main: " & GetFaultDetails(outDom) & GetFaultString(outDom))
            Exit Sub
        End If

        Dim Report_Itm_Elem As XmlElement
        Dim report_item_type As String
        Dim method As String
        Dim typeId As String

        Report_Itm_Elem = CCO.XML.GetResponseItem(outDom)
        report_item_type = CCO.XML.GetItemProperty(Report_Itm_Elem, "type")
        ' Every type but "generic" must be attached to the request item's type. Example: report
        ' "Parts List" and typeId "T1" ask for an Item Report with source_id T1 whose related
        ' Report is named "Parts List". A fault caught by HasFault(outDom, True) gives code 4, and
        ' one caught only by HasFault(outDom, False) gives code 5 with the invalid item type
        ' message.
        If report_item_type <> "generic" Then
            If IsNothing(upper_ItemElem) Then
                typeId = ""
            Else
                typeId = CStr(upper_ItemElem.GetAttribute("typeId"))
            End If
            If typeId = "" Then
                Dim Error_Lookup As String = CCO.ErrorLookup.Lookup("Main_RunReportFailed")
                CCO.XML.SetErrorMessage(outDom, 4, Error_Lookup, _
                    "ServerMethods: Main: Run Report failed: invalid typeId for request item")
                Exit Sub
            End If

            ReportDom.LoadXml( _
                    "<Item type=""Item Report"" select=""id"">" & _
                        "<related_id><Item type=""Report"" select=""id""/></related_id>" & _
                    "</Item>")
            TempElem = ReportDom.DocumentElement
            CCO.XML.SetItemProperty(TempElem, "source_id", typeId)
            TempElem = CType(ReportDom.SelectSingleNode("/Item/related_id/Item"), XmlElement)
            CCO.XML.SetItemProperty(TempElem, "name", report_name)
            CCO.XML.GetItem(ReportDom, outDom)
            If CCO.XML.HasFault(outDom, True) Then
                Dim Error_Lookup As String = CCO.ErrorLookup.Lookup("Main_FailedGetReport", report_name)
                CCO.XML.SetErrorMessage(outDom, 4, Error_Lookup, _
                    "ServerMethods: Main: " & CCO.XML.GetFaultDetails(outDom) & " - " & CCO.XML.GetFaultString(outDom))
                Exit Sub
            End If
            If CCO.XML.HasFault(outDom, False) Then
                'Typical in case of 11 change, rename, removing or database inconsistency (typeId exists but typeName and/or typeName mirror table records were not changed as well)
                Dim Error_Lookup As String = CCO.ErrorLookup.Lookup("Main_FailedRunReportInvalidItemType", report_name, typeId)
                CCO.XML.SetErrorMessage(outDom, 5, Error_Lookup, _
                    "ServerMethods: Main: " & GetFaultDetails(outDom) & " - " & GetFaultString(outDom))
                Exit Sub
            End If
        End If

        method = CCO.XML.GetItemProperty(Report_Itm_Elem, "method")
        ' The request item is deep-copied into ReportDom and replaces its root, so the method or
        ' the query transform sees it as the document element.
        If IsNothing(upper_ItemElem) Then
            ReportDom.LoadXml("<empty />")
        Else
            ReportDom.ReplaceChild(ReportDom.ImportNode(upper_ItemElem, True), ReportDom.DocumentElement)
        End If

        Dim xsl_stylesheet As String

        If IsNothing(method) Then
            method = ""
        End If
        xsl_stylesheet = CCO.XML.GetItemProperty(Report_Itm_Elem, "xsl_stylesheet")
        If IsNothing(xsl_stylesheet) Or IsDBNull(xsl_stylesheet) Then
            xsl_stylesheet = ""
        End If
        Dim str As String
        ' A method takes over the whole query stage: its output in outDom goes straight to the
        ' stylesheet stage, and report_query is never read.
        If method <> "" Then
            CCO.ApplyItem.ExecuteMethodByID(ReportDom, outDom, method, True, False)
        Else
            Dim report_query As String
            report_query = CCO.XML.GetItemProperty(Report_Itm_Elem, "report_query")

            If IsNothing(report_query) Or IsDBNull(report_query) Then
                report_query = ""
            End If
            ' Default queries use XSLT attribute value templates, so {@typeId} and {@id} take the
            ' matched request Item's attributes. Example: <Item typeId="T1" id="I9"/> on an "item"
            ' report yields <Item typeId="T1" id="I9" action="get" levels="1"/>. A generic report
            ' with no query keeps report_query empty, so the request item itself is applied.
            If report_query = "" Then
                If report_item_type = "item" Then
                    report_query = "<Item typeId=""{@typeId}"" id=""{@id}"" action=""get"" levels=""1""/>"
                ElseIf report_item_type = "itemtype" Then
                    report_query = "<Item typeId=""{@typeId}"" action=""get""/>"
                ElseIf report_item_type = "generic" Then
                    If IsNothing(upper_ItemElem) Then
                        Dim Error_Lookup As String = CCO.ErrorLookup.Lookup("Main_RunReportFailed")
                        CCO.XML.SetErrorMessage(outDom, 6, Error_Lookup, _
                            "ServerMethods: Main: Run Report failed: Request item is missed")
                        Exit Sub
                    End If
                End If
            End If
            Dim xslt As String
            If report_query <> "" Then
                ' report_query becomes the body of a template matching Item, and the root template
                ' applies templates to the document element, so the query is emitted for the
                ' request item. The output is XML without a declaration, so it can be reloaded
                ' into ReportDom.
                xslt = "<xsl:stylesheet xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"" version=""1.0"">" & _
                    "<xsl:output method=""xml"" omit-xml-declaration=""yes"" standalone=""yes"" indent=""yes""/>" & _
                    "<xsl:template match=""/""><xsl:apply-templates/></xsl:template>" & _
                    "<xsl:template match=""Item"">" & _
                    report_query & _
                "</xsl:template></xsl:stylesheet>"
                Try
                    str = do_xslt_transform2(xslt, ReportDom)
                Catch e As Exception
                    CCO.XML.SetErrorMessage(outDom, 1, e.Message, _
                        "ServerMethods: Main: RunReport failed")
                    Exit Sub
                End Try
                ' Empty transform output, as with an "<empty />" input for a generic report that
                ' has a query, makes the raw report_query run as written, with any {@...} text
                ' left in place.
                If str = "" Then
                    str = report_query
                End If
                ReportDom.LoadXml(str)
            End If

            'advanced report
            CCO.Startup.debuglog("RunReport.Query.Request", ReportDom)
            CCO.XML.ApplyItem(ReportDom, outDom)
            CCO.Startup.debuglog("RunReport.Query.Result", outDom)

            If CCO.XML.HasFault(outDom) Then
                Dim Error_Lookup As String = CCO.ErrorLookup.Lookup("Main_FailedApplyItem", "Run Report", CCO.XML.GetFaultDetails(outDom))
                CCO.XML.SetErrorMessage(outDom, 7, Error_Lookup, _
                    "ServerMethods: Main: " & GetFaultString(outDom))
                    Exit Sub
            ElseIf CCO.XML.HasFault(outDom, False) Then
                CCO.XML.MakeBorders(outDom)
            End If

            Dim tempnode As XmlNode
            tempnode = outDom.SelectSingleNode("//Result")
            ' A single Item is lifted out of Result for every type except "item". Example: an
            ' "itemtype" report returning one Item gives that bare Item, three Items keep the
            ' whole Result element, and an "item" report always keeps Result.
            If tempnode.SelectNodes("Item").Count = 1 And Not report_item_type = "item" Then
                'if the result contains only one item put that to outDom
                outDom.LoadXml(tempnode.SelectSingleNode("Item").OuterXml)
            Else
                outDom.LoadXml(tempnode.OuterXml)
            End If


        End If
        Dim outstr As String
        ' The Report's stylesheet formats whatever outDom now holds, from the method or the query.
        ' Without a stylesheet, outDom's own XML is the output string, and either way that string
        ' is placed as the result in outDom.
        If xsl_stylesheet <> "" Then
            Try
                outstr = do_xslt_transform2(remove_report_designer_script(xsl_stylesheet), outDom)
            Catch e As Exception
                CCO.XML.SetErrorMessage(outDom, 1, e.Message, _
                    "ServerMethods: Main : RunReport failed")
                Exit Sub
            End Try
        Else
            'if the result of ApplyItem is the sum of the items
            outstr = outDom.OuterXml
        End If
        CCO.XML.MakeBorders(outDom)
        CCO.XML.SetResult(outDom, outstr)
    End Sub

    ''' <summary>
    ''' Parses the stylesheet, removes the first script element whose userData is 'Tool Logic', and
    ''' reserializes the document. When there is no such element, the input string is returned
    ''' untouched, so its formatting is kept.
    ''' </summary>
    Public Function remove_report_designer_script(ByVal str As String) As String
        'tool debug script contains a reference to Innovator which is not valid on the server.
        'So remove it here.
        Dim report_designer_script As XmlNode
        Dim doc As XmlDocument
        doc = CCO.XML.CreateXMLDocument(str)
        report_designer_script = doc.SelectSingleNode("//script[@userData='Tool Logic']")
        If IsNothing(report_designer_script) Then
            Return str
        Else
            report_designer_script.ParentNode.RemoveChild(report_designer_script)
            Return doc.OuterXml
        End If
    End Function

    ''' <summary>
    ''' The stylesheet is parsed here only for the debug log, but a malformed one throws at LoadXml
    ''' before any transform, and Main's Try turns that into an error reply. The result is logged
    ''' only when debuglogp is on.
    ''' </summary>
    Public Function do_xslt_transform2(ByVal xsl_stylesheet As String, ByVal outdom As XmlDocument) As String
        Dim str As String
        Dim xslDom As XmlDocument
        xslDom = CCO.XML.CreateXMLDocument
        xslDom.LoadXml(xsl_stylesheet)
        CCO.Startup.debuglog("xslt.load", xslDom)
        CCO.Startup.debuglog("xslt.transform", outdom)
        str = do_xslt_transform3(xsl_stylesheet, outdom)
        If CCO.Startup.debuglogp() Then
            CCO.Startup.debuglog("xslt.result", dbgdomresult(str))
        End If
        Return str
    End Function
    ''' <summary>
    ''' Only the exact value "internal" selects the in-process XslTransform; any other value,
    ''' including the default MSXSL.EXE, is treated as an external executable's name or path.
    ''' </summary>
    Public Function do_xslt_transform3(ByVal xsl_stylesheet As String, ByVal outdom As XmlDocument) As String
        Dim xslt_processor As String

        xslt_processor = CStr(InnovatorApplication.GetOperatingParameter("xslt_processor", default_xslt_processor))
        If xslt_processor = "internal" Then
            Return do_xslt_transform3a(xsl_stylesheet, outdom)
        Else
            Return do_xslt_transform3b(xsl_stylesheet, outdom, xslt_processor)
        End If
    End Function
    Public Function do_xslt_transform3a(ByVal xsl_stylesheet As String, ByVal outdom As XmlDocument) As String
        Dim myXsltProc As New XslTransform
        Dim reader As XmlTextReader
        reader = New XmlTextReader(New StringReader(xsl_stylesheet))
        ' With no resolver, the reader does not fetch external DTDs or entities while the
        ' stylesheet loads. The Nothing arguments to Load and Transform likewise pass no resolver,
        ' evidence or XSLT parameters.
        reader.XmlResolver = Nothing
        myXsltProc.Load(reader, Nothing, Nothing)
        Dim strw As New System.IO.StringWriter
        myXsltProc.Transform(outdom.CreateNavigator, Nothing, strw, Nothing)
        Return strw.ToString
    End Function

    Public Function do_xslt_transform3b(ByVal xsl_stylesheet As String, ByVal outdom As XmlDocument, ByVal exe_file As String) As String
        Dim filename_xsl As String
        Dim filename_xml As String
        Dim filename_out As String
        Dim q As String
        Dim exe_path As String
        ' A value containing either kind of slash is used as a path as given; a bare name such as
        ' MSXSL.EXE maps to bin/MSXSL.EXE under the site.
        If (exe_file.IndexOf("/") >= 0) Or (exe_file.IndexOf("\") >= 0) Then
            exe_path = exe_file
        Else
            exe_path = CCO.Server.MapPath("bin/" + exe_file)
        End If
        Dim temp_folder As String
        temp_folder = CStr(InnovatorApplication.GetOperatingParameter("temp_folder", CCO.Server.MapPath("temp")))
        Dim fn As String
        fn = CCO.Utilities.NewID
        filename_xsl = temp_folder + "\" + fn + ".xsl"
        filename_xml = temp_folder + "\" + fn + ".xml"
        filename_out = temp_folder + "\" + fn + ".htm"
        CCO.Startup.debuglog("exe_path", exe_path)
        CCO.Startup.debuglog("temp_folder", temp_folder)
        CCO.Startup.debuglog("filename_xsl", filename_xsl)
        CCO.Startup.debuglog("filename_xml", filename_xml)
        CCO.Startup.debuglog("filename_out", filename_out)
        If Not Directory.Exists(temp_folder) Then
            Directory.CreateDirectory(temp_folder)
        End If
        write_text(filename_xsl, xsl_stylesheet)
        write_text(filename_xml, outdom.OuterXml)

        Dim exitCode As Integer
        Dim program_output As String

        Using process As New Process
        q = Chr(34)
        process.StartInfo.FileName = exe_path
        ' Arguments take the form "input.xml" "sheet.xsl" -o "output.htm", with each path in
        ' double quotes so that spaces in the temp folder survive.
        process.StartInfo.Arguments = q + filename_xml + q + " " + q + filename_xsl + q + " " + "-o " + q + filename_out + q
        process.StartInfo.UseShellExecute = False
        process.StartInfo.CreateNoWindow = True
        process.StartInfo.WorkingDirectory = temp_folder
        process.StartInfo.RedirectStandardError = True
        CCO.Startup.debuglog("Start", process.StartInfo.Arguments)
        process.Start()
        ' Standard error is read to its end before WaitForExit, so a processor that writes a lot
        ' to it cannot block on a full pipe. A nonzero exit code throws that text, which Main
        ' reports, and the temp files are then left behind.
        program_output = process.StandardError.ReadToEnd()
        process.WaitForExit()
        exitCode = process.ExitCode
        CCO.Startup.debuglog("process exit code", exitCode)
        If exitCode <> 0 Then
            Throw New Exception(program_output)
        End If
        End Using
        Dim strr As String
        ' The output file is read as UTF-16, while the inputs were written as UTF-8. The files are
        ' deleted unless xslt_processor_debug is "true" in any letter case.
        strr = read_text(filename_out)
        Dim strDebug As String
        strDebug = CStr(InnovatorApplication.GetOperatingParameter("xslt_processor_debug", "false")).ToLower
        If strDebug <> "true" Then
            File.Delete(filename_xml)
            File.Delete(filename_xsl)
            File.Delete(filename_out)
        End If
        Return strr
    End Function

    Public Sub write_text(ByVal filename As String, ByVal str As String)
        Dim writer As StreamWriter
        ' A new UTF8Encoding writes no byte order mark, and False overwrites any existing file.
        writer = New StreamWriter(filename, False, New UTF8Encoding)
        writer.Write(str)
        writer.Close()
    End Sub

    Public Function read_text(ByVal filename As String) As String
        Dim reader As StreamReader
        ' StreamReader still honors a byte order mark in the file, so UTF-16 applies only when
        ' none is present.
        reader = New StreamReader(filename, New UnicodeEncoding)
        read_text = reader.ReadToEnd()
        reader.Close()
    End Function

    Public Function dbgdomresult(ByVal str As String) As XmlDocument
        Dim re As XmlDocument
        re = CCO.XML.CreateXMLDocument
        Dim elem As XmlElement
        elem = CCO.XML.MakeBorders(re)
        ' CDATA cannot hold "]]>", so any string containing "]]" goes through SetResult instead of
        ' a CDATA section.
        If str.IndexOf("]]") < 0 Then
            elem.AppendChild(re.CreateCDataSection(str))
        Else
            CCO.XML.SetResult(re, str)
        End If
        Return re
    End Function


#End Region
End Class
