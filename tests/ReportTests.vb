Imports System.IO
Imports System.Xml
Imports Xunit

' Reports, mass change, baselines, logging and path helpers. RunReport, RunMassChange and
' APQPBaselineInternal are Method rows (Internal) run by ApplyMethod; the Log classes are reached from
' method code; TransformVaultServerURL is a SOAP action, GetMappedPath an item action.
Public Class ReportTests
    ''' <summary>
    ''' Returns Nothing when the xpath matches nothing, so fault codes and results can be compared
    ''' without asserting first. This differs from ResultText in PermissionTests, which asserts
    ''' there is no fault.
    ''' </summary>
    Private Shared Function Text(ByVal r As XmlDocument, ByVal xpath As String) As String
        Dim n As XmlNode = r.SelectSingleNode(xpath)
        Return If(n Is Nothing, Nothing, n.InnerText)
    End Function

    Private Shared Sub Add(ByVal aml As String)
        ' Runs as admin and fails the test on any fault.
        Assert.Null(TestServer.Fault(TestServer.Aml(aml)))
    End Sub

    <Fact>
    Public Sub RunReport_runs_query_and_stylesheet()
        Dim u As String = Uniq()
        ' The report's query looks up this Method by its unique name.
        Add("<Item type='Method' action='add'><name>q" & u & "</name><method_type>C#</method_type><method_code>return this;</method_code></Item>")
        ' With text output, the stylesheet emits "found " followed by the first //name in the
        ' query result.
        Dim xsl As String = "<xsl:stylesheet xmlns:xsl='http://www.w3.org/1999/XSL/Transform' version='1.0'><xsl:output method='text'/><xsl:template match='/'>found <xsl:value-of select='//name'/></xsl:template></xsl:stylesheet>"
        ' The query and the stylesheet are wrapped in CDATA so that their markup is stored as
        ' property text and not parsed as part of the request.
        Add("<Item type='Report' action='add'><name>r" & u & "</name><type>generic</type>" &
            "<report_query><![CDATA[<Item type='Method' action='get' select='name'><name>q" & u & "</name></Item>]]></report_query>" &
            "<xsl_stylesheet><![CDATA[" & xsl & "]]></xsl_stylesheet></Item>")
        Dim r As XmlDocument = TestServer.Serve("ApplyMethod", "<Item type='Method' action='RunReport'><report_name>r" & u & "</report_name></Item>")
        ' The query returns the one Method named "q" & u, and the stylesheet prefixes it, giving
        ' "found q" & u.
        Assert.Equal("found q" & u, Text(r, "//Result"))
        ' no name, an unknown report, an itemtype report not linked to the request's type
        Assert.Equal("2", Text(TestServer.Serve("ApplyMethod", "<Item type='Method' action='RunReport'/>"), "//faultcode"))
        Assert.Equal("3", Text(TestServer.Serve("ApplyMethod", "<Item type='Method' action='RunReport'><report_name>none" & u & "</report_name></Item>"), "//faultcode"))
        ' A report of type itemtype with no query of its own.
        Add("<Item type='Report' action='add'><name>t" & u & "</name><type>itemtype</type></Item>")
        Dim body As String = "<Item type='Method' action='RunReport'><report_name>t" & u & "</report_name><AML><Item typeId='A1000000000000000000000000000012'/></AML></Item>"
        ' The AML carries an item of the given typeId; while no Item Report links the report to
        ' that type, the result is faultcode "5".
        Assert.Equal("5", Text(TestServer.Serve("ApplyMethod", body), "//faultcode"))
        ' linked through Item Report, it lists the items of the type
        Add("<Item type='ItemType' action='edit' id='A1000000000000000000000000000012'><Relationships><Item type='Item Report' action='add'><related_id><Item type='Report' action='get'><name>t" & u & "</name></Item></related_id></Item></Relationships></Item>")
        r = TestServer.Serve("ApplyMethod", body)
        ' Contains rather than Equal, since the report lists every item of the type and not only
        ' this Method.
        Assert.Contains("q" & u, Text(r, "//Result"))
    End Sub

    <Fact>
    Public Sub RunMassChange_edits_the_query_results_and_writes_a_log()
        Dim u As String = Uniq()
        ' The comments value starts as "old" so that the mass change can be seen to overwrite it.
        Add("<Item type='Method' action='add'><name>mc" & u & "</name><method_type>C#</method_type><comments>old</comments></Item>")
        ' qry_template picks the items to change; in action_template, xpath='Item' targets each
        ' root item of the query result and sets comments on it.
        Dim body As String = "<Item type='Method' action='RunMassChange'>" &
            "<qry_template><![CDATA[<Item type='Method' action='get' select='comments'><name>mc" & u & "</name></Item>]]></qry_template>" &
            "<action_template><![CDATA[<AML><Item xpath='Item'><comments>new</comments></Item></AML>]]></action_template></Item>"
        Dim r As XmlDocument = TestServer.Serve("ApplyMethod", body)
        ' One Method matched the query and one property (comments) changed, hence "1 root item(s),
        ' 1 properties".
        Assert.Contains("Updated total: 1 root item(s), 1 properties", Text(r, "//Result"))
        Assert.Equal("new", Text(TestServer.Aml("<Item type='Method' action='get'><name>mc" & u & "</name></Item>"), "//Result/Item/comments"))
        Dim temp As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "temp")
        ' At least one log file matching the pattern must exist in the temp folder under the base
        ' directory.
        Assert.NotEmpty(Directory.GetFiles(temp, "MassChange *.log.html"))
        ' an add into a property is refused
        body = body.Replace("<Item xpath='Item'>", "<Item xpath='Item/comments/Item' action='add'>")
        ' The rewritten template adds an Item under a property and must fault.
        Assert.NotNull(TestServer.Fault(TestServer.Serve("ApplyMethod", body)))
        ' two adds of one relationship type each keep their own values
        r = TestServer.Aml("<Item type='Core Part' action='add'><item_number>p" & u & "</item_number></Item><Item type='Core Part' action='add'><item_number>c" & u & "</item_number></Item>")
        ' The two ids are taken by position from the order of the Items in the request.
        Dim parent As String = Text(r, "//Result/Item[1]/@id"), child As String = Text(r, "//Result/Item[2]/@id")
        ' bom stops open at <quantity>, so each use below closes it with its own value, giving two
        ' add templates for one relationship type.
        Dim bom As String = "<Item xpath=""Item/Relationships/Item[@type='Core Part BOM']"" action='add'><related_id>" & child & "</related_id><quantity>"
        body = "<Item type='Method' action='RunMassChange'><qry_template><![CDATA[<Item type='Core Part' action='get' select='item_number'><item_number>p" & u & "</item_number></Item>]]></qry_template>" &
            "<action_template><![CDATA[<AML>" & bom & "3</quantity></Item>" & bom & "4</quantity></Item></AML>]]></action_template></Item>"
        Assert.Null(TestServer.Fault(TestServer.Serve("ApplyMethod", body)))
        ' orderBy='quantity' makes the join deterministic; "3,4" shows that two rows exist and
        ' that neither took the other's quantity.
        r = TestServer.Aml("<Item type='Core Part BOM' action='get' select='quantity' orderBy='quantity'><source_id>" & parent & "</source_id></Item>")
        Assert.Equal("3,4", String.Join(",", r.SelectNodes("//Result/Item/quantity").Cast(Of XmlNode)().Select(Function(q) q.InnerText)))
    End Sub

    <Fact>
    Public Sub Log_writes_LogMessage_items_and_log_files()
        Dim u As String = Uniq()
        ' Three sessions differ only in output device: Innovator rows, a log file that is appended
        ' to, and Printer.
        Add("<Item type='LoggingSession' action='add'><sessionname>i" & u & "</sessionname><outputdevice>Innovator</outputdevice></Item>")
        Add("<Item type='LoggingSession' action='add'><sessionname>f" & u & "</sessionname><outputdevice>Log File</outputdevice><log_files>f" & u & ".log</log_files><append_log>1</append_log></Item>")
        Add("<Item type='LoggingSession' action='add'><sessionname>x" & u & "</sessionname><outputdevice>Printer</outputdevice></Item>")
        ' The method builds a Log on the session named by its s property, then calls LogMessage
        ' and LogSQL, both under the method name "lm" & u.
        Dim code As String = "Innovator inn = this.getInnovator(); Aras.Server.Core.Log log = new Aras.Server.Core.Log(ref inn, this.getProperty(""s"")); " &
            "XmlDocument d = null; log.LogMessage(""lm" & u & """, this.getProperty(""s""), ref d, ref d); log.LogSQL(""lm" & u & """, ""SELECT 1""); return this;"
        Add("<Item type='Method' action='add'><name>lm" & u & "</name><method_type>C#</method_type><method_code><![CDATA[" & code & "]]></method_code></Item>")
        Assert.Null(TestServer.Fault(TestServer.Serve("ApplyMethod", "<Item type='Method' action='lm" & u & "'><s>i" & u & "</s></Item>")))
        Dim r As XmlDocument = TestServer.Aml("<Item type='LogMessage' action='get'><method_name>lm" & u & "</method_name></Item>")
        ' Two LogMessage items match the two log calls the method makes.
        Assert.Equal(2, r.SelectNodes("//Result/Item").Count)
        ' One of them carries the session name as its message.
        Assert.NotNull(r.SelectSingleNode("//Result/Item[message='i" & u & "']"))
        Assert.Null(TestServer.Fault(TestServer.Serve("ApplyMethod", "<Item type='Method' action='lm" & u & "'><s>f" & u & "</s></Item>")))
        ' The file is named by log_files and read from the Logs folder under the base directory.
        Dim logText As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "f" & u & ".log"))
        Assert.Contains("message          : f" & u, logText)
        Assert.Contains("sql              : SELECT 1", logText)
        ' A Printer session makes the method fault with "not supported".
        Assert.Contains("not supported", TestServer.Fault(TestServer.Serve("ApplyMethod", "<Item type='Method' action='lm" & u & "'><s>x" & u & "</s></Item>")))
        ' A session name with no LoggingSession row also faults.
        Assert.Contains("Failed to get LoggingSession", TestServer.Fault(TestServer.Serve("ApplyMethod", "<Item type='Method' action='lm" & u & "'><s>none" & u & "</s></Item>")))
    End Sub

    <Fact>
    Public Sub Path_helpers_map_and_transform()
        ' GetMappedPath maps the relative path "Logs" onto the application's base directory.
        Dim r As XmlDocument = TestServer.Serve("ApplyItem", "<Item type='Method' action='GetMappedPath' path='Logs'/>")
        Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs"), Text(r, "//Result"))
        r = TestServer.Serve("TransformVaultServerURL", "<url>http://127.0.0.1/vault/vaultserver.aspx</url>")
        ' In this setup the vault URL comes back unchanged.
        Assert.Equal("http://127.0.0.1/vault/vaultserver.aspx", Text(r, "//Result"))
    End Sub

    <Fact>
    Public Sub APQPBaseline_checks_its_input()
        Dim r As XmlDocument = TestServer.Serve("ApplyMethod", "<Item type='Method' action='APQPBaselineInternal'/>")
        ' With no body the fault code is "122", and a body item of type Part gives "123".
        Assert.Equal("122", Text(r, "//faultcode"))
        r = TestServer.Serve("ApplyMethod", "<Item type='Method' action='APQPBaselineInternal'><body><Item type='Part' id='X'/></body></Item>")
        Assert.Equal("123", Text(r, "//faultcode"))
        r = TestServer.Serve("ApplyMethod", "<Item type='Method' action='APQPBaselineInternal'><body><Item type='DFMEA' id='X' mode='odd'/></body></Item>")
        ' An unknown mode gives "125", and so does mode 'copy' with copy_clone_attrs targeting
        ' Project.
        Assert.Equal("125", Text(r, "//faultcode"))
        r = TestServer.Serve("ApplyMethod", "<Item type='Method' action='APQPBaselineInternal'><body><Item type='DFMEA' id='X' mode='copy'><copy_clone_attrs to_type_name='Project'/></Item></body></Item>")
        Assert.Equal("125", Text(r, "//faultcode"))
    End Sub
End Class
