Imports System.Xml
Imports Xunit

' APQPBaselineInternal: an Internal Method row run by ApplyMethod (action='APQPBaselineInternal'), on the types of
' db/5-apqp.sql: Process Planner -> Operation -> Characteristic, and Part (Family) with their Characteristics.
Public Class APQPTests
    Private Shared Function Ok(ByVal r As XmlDocument) As XmlDocument
        Assert.Null(TestServer.Fault(r))
        Return r
    End Function

    Private Shared Function Add(ByVal aml As String) As String
        Return Ok(TestServer.Aml(aml)).SelectSingleNode("//Result/Item/@id").Value
    End Function

    Private Shared Function Run(ByVal body As String) As XmlDocument
        Return TestServer.Serve("ApplyMethod", "<Item type='Method' action='APQPBaselineInternal'><body>" & body & "</body></Item>")
    End Function

    Private Shared Function Val(ByVal type As String, ByVal id As String, ByVal prop As String) As String
        Dim n As XmlNode = Ok(TestServer.Aml("<Item type='" & type & "' action='get' id='" & id & "' select='" & prop & "'/>")).SelectSingleNode("//Result/Item/" & prop)
        Return If(n Is Nothing, Nothing, n.InnerText)
    End Function

    ' the related ids of the relationships of a type from a source
    Private Shared Function Rel(ByVal type As String, ByVal source As String) As String()
        Dim r As XmlDocument = TestServer.Aml("<Item type='" & type & "' action='get' select='related_id'><source_id>" & source & "</source_id></Item>")
        Dim ids As New List(Of String)
        For Each n As XmlElement In r.SelectNodes("//Result/Item/related_id")
            ids.Add(If(n.SelectSingleNode("Item/@id") Is Nothing, n.InnerText, n.SelectSingleNode("Item/@id").Value))
        Next
        Return ids.ToArray()
    End Function

    ' A Process Planner with one Operation holding one Characteristic (characteristic_id k), the dependent items added
    ' through their relationships; returns {planner, operation, characteristic}
    Private Shared Function Planner(ByVal k As String) As String()
        Dim pp As String = Add("<Item type='Process Planner' action='add'><name>p" & k & "</name><Relationships><Item type='Process Planner Operation' action='add'><related_id>" &
            "<Item type='Operation' action='add'><name>o" & k & "</name><Relationships><Item type='Operation Characteristic' action='add'><related_id>" &
            "<Item type='Characteristic' action='add'><name>c" & k & "</name><characteristic_id>" & k & "</characteristic_id></Item></related_id></Item></Relationships></Item></related_id></Item></Relationships></Item>")
        Dim op As String = Rel("Process Planner Operation", pp)(0)
        Dim ch As String = Rel("Operation Characteristic", op)(0)
        Return New String() {pp, op, ch}
    End Function

    Private Shared Function Uniq() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub Version_copies_the_dependent_items_and_repoints_the_links()
        Dim k As String = Uniq()
        Dim p() As String = Planner(k)
        Dim part As String = Add("<Item type='Part' action='add'><name>t" & k & "</name><Relationships><Item type='Part Characteristic' action='add'><related_id>" & p(2) & "</related_id></Item></Relationships></Item>")
        Dim r As XmlDocument = Run("<Item type='Process Planner' id='" & p(0) & "' mode='version'/>")
        Ok(r)
        Assert.Equal("ok", r.SelectSingleNode("//Result/Item").InnerText)
        Dim newOp As String = Rel("Process Planner Operation", p(0))(0)
        Assert.NotEqual(p(1), newOp)
        Assert.Equal("2", Val("Operation", newOp, "generation"))
        Assert.Equal("0", Val("Operation", p(1), "is_current"))
        Dim newCh As String = Rel("Operation Characteristic", newOp)(0)
        Assert.NotEqual(p(2), newCh)
        Assert.Equal("0", Val("Characteristic", p(2), "is_current"))
        Assert.Equal(newCh, Rel("Part Characteristic", part)(0))
    End Sub
End Class
