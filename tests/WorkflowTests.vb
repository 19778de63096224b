Imports System.Xml
Imports Xunit

Public Class WorkflowTests
    Private Const MapId As String = "C4000000000000000000000000000030"
    Private Const DocTypeId As String = "C4000000000000000000000000000001"

    Private Shared Function Uniq() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Shared Function Ok(ByVal dom As XmlDocument) As XmlDocument
        Assert.Null(TestServer.Fault(dom))
        Return dom
    End Function

    ''' <summary>Adds a WF Doc (its default workflow starts on add); returns the doc id.</summary>
    Private Shared Function AddDoc(Optional ByVal login As String = TestServer.Admin) As String
        Dim r As XmlDocument = Ok(TestServer.Aml("<Item type='WF Doc' action='add'><name>d" & Uniq() & "</name></Item>", login))
        Return CType(r.SelectSingleNode("//Result/Item"), XmlElement).GetAttribute("id")
    End Function

    Private Shared Function ProcessOf(ByVal docId As String) As String
        Dim r As XmlDocument = Ok(TestServer.Aml("<Item type='Workflow' action='get' select='related_id'><source_id>" & docId & "</source_id></Item>"))
        Return CType(r.SelectSingleNode("//Result/Item/related_id/Item"), XmlElement).GetAttribute("id")
    End Function

    Private Shared Function Sql(ByVal text As String) As XmlDocument
        Return TestServer.Serve("ApplySQL", "<sql>" & text & "</sql>")
    End Function

    ''' <summary>state of the process and of its activities as "Start=Closed,Review=Active,..."</summary>
    Private Shared Function Activity(ByVal processId As String, ByVal name As String) As XmlElement
        Dim r As XmlDocument = Ok(Sql("SELECT a.id, a.state FROM ACTIVITY a, WORKFLOW_PROCESS_ACTIVITY w WHERE w.source_id='" & processId & "' AND w.related_id=a.id AND a.name='" & name & "' AND a.cloned_as IS NULL"))
        Return r.SelectSingleNode("//Item")
    End Function

    <Fact>
    Public Sub Probe()
        Dim doc As String = AddDoc()
        Dim p As String = ProcessOf(doc)
        Dim r As XmlDocument = Sql("SELECT a.name, a.state FROM ACTIVITY a, WORKFLOW_PROCESS_ACTIVITY w WHERE w.source_id='" & p & "' AND w.related_id=a.id")
        Throw New Exception(r.OuterXml)
    End Sub
End Class
