Imports System.IO
Imports System.Xml
Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub GenerateNewGUID_and_Ex_give_new_ids_without_a_database()
        Dim CCO As CallContext = TestServer.NewCallContext("GenerateNewGUID")
        Dim inDom As New XmlDocument(), outDom As New XmlDocument()
        inDom.LoadXml("<Item/>")
        CCO.Utilities.ApplySoapAction("GenerateNewGUID", inDom, outDom, True, Nothing)
        Assert.Matches("^[0-9A-F]{32}$", outDom.SelectSingleNode("//Result/id").InnerText)

        inDom.LoadXml("<Item quantity='3'/>")
        outDom = New XmlDocument()
        CCO.Utilities.ApplySoapAction("GenerateNewGUIDEx", inDom, outDom, True, Nothing)
        Dim ids As String() = outDom.SelectSingleNode("//Result/ids").InnerText.Split(";"c)
        Assert.Equal(3, ids.Distinct().Count())
    End Sub
End Class
