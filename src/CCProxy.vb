#Region " Imports "

Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Collections
Imports Aras.IOM
Imports System.Text
Imports SCore = Aras.Server.Core

#End Region

''' <summary>
''' Holds the CallContext given at construction; every member below forwards to one of its services,
''' so the behavior lives there and not here.
''' </summary>
Public Class CCProxy
	''' <summary>
	''' Protected so derived classes can reach it. Every member reads it through CCO, so a proxy
	''' built with Nothing throws NullReferenceException on the first forwarding call.
	''' </summary>
	Protected _callContext As CallContext
	''' <summary>
	''' Although the parameter is ByRef, only the reference is kept. Reassigning the caller's
	''' variable later does not change this proxy's context, but changes to the context object
	''' itself are seen.
	''' </summary>
	Public Sub New(ByRef newCallContext As CallContext)
		_callContext = newCallContext
	End Sub

	''' <summary>
	''' All members below go through this property, so a subclass that assigns a new context to
	''' _callContext redirects every later call.
	''' </summary>
	Public ReadOnly Property CCO() As CallContext
		Get
			Return _callContext
		End Get
	End Property

    'functions
    'ApplyItem functions
    Public Sub ApplyItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        CCO.ApplyItem.InvokeAction(itemDom, responseDom)
    End Sub
    ''' <summary>
    ''' Arguments stay ByRef all the way, so the callee can replace the caller's variables only
    ''' where its own parameters are ByRef too. The Boolean comes back unchanged.
    ''' </summary>
    Public Function ExecuteMethodByName(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, ByRef methodName As String, ByRef MustBeCalled As Boolean) As Boolean
        Return CCO.ApplyItem.ExecuteMethodByName(inDom, outDom, methodName, MustBeCalled)
    End Function
    Public Function ExecuteServerEvent(ByRef itemDom As XmlDocument, ByRef errorDom As XmlDocument, ByVal ItemTypeID As String, ByVal eventName As String, ByVal MustBeCalled As Boolean) As Boolean
        ' Here the type ID, event name and flag are ByVal, so only itemDom and errorDom could come
        ' back replaced.
        Return CCO.ApplyItem.ExecuteServerEvent(itemDom, errorDom, ItemTypeID, eventName, MustBeCalled)
    End Function

    'AddItem functions
    Public Sub AddItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        CCO.AddItem.Main(itemDom, responseDom)
    End Sub

    'GetItem functions
    Public Sub GetItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        CCO.GetItem.ProcessGetItem(itemDom, responseDom)
    End Sub
    Public Sub GetSingleItem(ByVal itemTypeName As String, ByVal itemID As String, ByRef outDom As XmlDocument)
        ' Unlike GetItem, the item is named by a type name and an ID string instead of an AML
        ' request document.
        CCO.GetItem.GetSingleItem(itemTypeName, itemID, outDom)
    End Sub

    'InnovatorDatabase functions
    Public ReadOnly Property InnDatabase() As InnovatorDatabase
        Get
            ' Code in this document uses this database for GetTableName and for ExecuteSelect on
            ' SQL text it builds itself.
            Return CCO.DB.InnDatabase
        End Get
    End Property
    Public Function sqlNull() As String
        Return CCO.DB.sqlNull()
    End Function
    Public Function sqlNow() As String
        Return CCO.DB.sqlNow()
    End Function

    'LifeCycle functions
    Public Sub PromoteItem(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        CCO.LifeCycle.PromoteItem(inDom, outDom)
    End Sub

    'Permissions functions
    Public Function GetIdentityListForUser(ByRef userID As String) As String
        Return CCO.Permissions.GetIdentityListForUser(userID)
    End Function

    'XML functions
    Public Function CreateXMLDocument() As XmlDocument
        ' Gets in this document write into a document made here, check it with HasFault, and only
        ' then read it with GetResponseItem.
        Return CCO.XML.CreateXMLDocument()
    End Function
    Public Sub CreateNewRelationship(ByRef itemTypeName As String, ByRef sourceItem As XmlElement, ByRef relatedItemID As String, ByRef responseDom As XmlDocument)
        CCO.XML.CreateNewRelationship(itemTypeName, sourceItem, relatedItemID, responseDom)
    End Sub
    Public Function GetItemProperty(ByVal node As XmlNode, ByVal element As String) As String
        Return CCO.XML.GetItemProperty(node, element)
    End Function
    Public Function IsItemPropertyNull(ByRef node As XmlElement, ByRef element As String) As Boolean
        Return CCO.XML.IsItemPropertyNull(node, element)
    End Function
    Public Function HasFault(ByRef dom As XmlDocument, ByRef ignoreZeroFaultcode As Boolean) As Boolean
        ' The calls shown pass False for ignoreZeroFaultcode. When this returns True, they return
        ' Nothing or skip the current item rather than read a response.
        Return CCO.XML.HasFault(dom, ignoreZeroFaultcode)
    End Function
    Public Function GetFaultDetails(ByRef dom As XmlDocument) As String
        Return CCO.XML.GetFaultDetails(dom)
    End Function
    Public Function GetFaultString(ByRef dom As XmlDocument) As String
        Return CCO.XML.GetFaultString(dom)
    End Function
    Public Function GetFaultCode(ByRef dom As XmlDocument) As Long
        Return CCO.XML.GetFaultCode(dom)
    End Function
    Public Sub SetItemProperty(ByRef node As XmlElement, ByRef element As String, ByRef value As String)
        CCO.XML.SetItemProperty(node, element, value)
    End Sub
    Public Function RemoveItemProperty(ByRef node As XmlElement, ByRef element As String) As Boolean
        Return CCO.XML.RemoveItemProperty(node, element)
    End Function
    Public Function GetRequestItem(ByRef dom As XmlDocument) As XmlElement
        Return CCO.XML.GetRequestItem(dom)
    End Function
    Public Function GetResponseItem(ByRef responseDom As XmlDocument) As XmlElement
        Return CCO.XML.GetResponseItem(responseDom)
    End Function
    Public Sub SetErrorMessage(ByRef xmlDom As XmlDocument, ByVal faultCode As Long, ByRef errorMessage As String)
        ' faultCode is ByVal while the message is ByRef. GetFormForDisplay uses 1 and 2 for
        ' missing criteria, 0 for an unknown form name and 4 for a failed cached get.
        CCO.XML.SetErrorMessage(xmlDom, faultCode, errorMessage)
    End Sub
    ''' <summary>
    ''' Same as the overload above, with an extra database message passed through.
    ''' </summary>
    Public Sub SetErrorMessage(ByRef xmlDom As XmlDocument, ByVal faultCode As Long, ByRef errorMessage As String, ByRef dbMessage As String)
        CCO.XML.SetErrorMessage(xmlDom, faultCode, errorMessage, dbMessage)
    End Sub
    Public Function MakeBorders(ByRef xmlDom As XmlDocument) As XmlElement
        ' The element returned is the parent for the answer: GetFormForDisplay imports the cached
        ' form item into it, and the structure browser appends its root Item to it.
        Return CCO.XML.MakeBorders(xmlDom)
    End Function
    Public Sub MakeResponseMessage(ByRef xmlDom As XmlDocument, ByRef msg As String)
        CCO.XML.MakeResponseMessage(xmlDom, msg)
    End Sub

    'Utilities functions
    Public Function GetKeyedName(ByRef itemTypeName As String, ByRef id As String, ByRef useGeneralMethod As Boolean) As String
        Return CCO.Utilities.GetKeyedName(itemTypeName, id, useGeneralMethod)
    End Function
    Public Function GetUserID() As String
        ' Listed with the utilities, but read from the context's Variables service.
        Return CCO.Variables.GetUserID()
    End Function
    Public Sub SendErrorAndStop(ByRef errorActor As String, ByVal errorNumber As Long, ByRef errorMessage As String)
        CCO.Utilities.SendErrorAndStop(errorActor, errorNumber, errorMessage)
    End Sub
    Public Function GetLogsFolderPath() As String
        Return CCO.Utilities.GetLogsFolderPath()
    End Function
    Public Sub SaveTextData(ByRef fileName As String, ByRef text2Save As String, ByRef append2File As Boolean)
        CCO.Utilities.SaveTextData(fileName, text2Save, append2File)
    End Sub

    'Cache functions
    Public Function GetItemTypeFromCache(ByRef typeID As String, ByRef input_accessType As String) As XmlElement
        ' input_accessType says how typeID is matched. Callers here pass "id" with an ItemType ID
        ' or "name" with an ItemType name, and the structure browser exits when it gets Nothing.
        Return CCO.Cache.GetItemTypeFromCache(typeID, input_accessType)
    End Function
    Public Function GetPropertyFromCache(ByVal source_id As String, ByVal propName As String) As XmlElement
        Return CCO.Cache.GetPropertyFromCache(source_id, propName)
    End Function
    Public Function GetPropertiesFromCache(ByVal source_id As String) As IList
        ' The result is a non-generic IList, so callers must cast its entries themselves.
        Return CCO.Cache.GetPropertiesFromCache(source_id)
    End Function
End Class
