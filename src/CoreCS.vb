Imports System.IO
Imports System.Xml

Namespace Global.Aras.Server.CoreCS

    ''' <summary>What CoreCS calls back into the server for: the item types' server events.</summary>
    Public Interface IArasCoreCallback
        Function ExecuteServerEventForValue(ByVal inDom As XmlElement, ByVal typeID As String, ByVal eventName As String) As XmlDocument
        Sub ExecuteServerEventForEffect(ByRef inDom As XmlElement, ByVal typeID As String, ByVal eventType As String)
    End Interface

    ''' <summary>A server event answered with a Fault; FaultDom holds the answer.</summary>
    Public Class Fault
        Inherits Exception
        Public ReadOnly FaultDom As XmlDocument
        Public Sub New(ByVal faultDom As XmlDocument)
            MyBase.New(faultDom.SelectSingleNode("//faultstring").InnerText)
            Me.FaultDom = faultDom
        End Sub
    End Class

    Public Class SQLServerDatabase
        Friend Shared Connection As XmlElement

        ''' <summary>Keeps the DB-Connection settings the experimental get reads from.</summary>
        Public Shared Sub InitDatabase(ByVal dbConnection As XmlElement)
            Connection = dbConnection
        End Sub
    End Class

    Public Class Request
        Public Shared Sub Process(ByVal aml As XmlNode, ByVal writer As TextWriter, ByVal callback As IArasCoreCallback)
            Throw New NotImplementedException("Request.Process: issue 17")
        End Sub
    End Class

End Namespace
