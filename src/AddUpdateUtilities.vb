Imports System.Xml
Imports Aras.Server.Security
Friend Class AddUpdateUtilities
    Inherits CCProxy
    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

    ''' <summary>
    ''' Called from update, erase item procedures. Removes properties of the items that had been possibly sent with wrong value of the corresponding class path by XML that AML, processed on server,
    ''' provides. XML is being provided with the whole property set enabled for corresponding ItemType an User. So it is the only procedure, now, that allows to save records of objects of different
    ''' classes in the same ItemType transparently without getting any wrong links.
    ''' </summary>
    ''' <param name="item">Item to operate</param>
    ''' <param name="itProps">Properties to operate</param>
    ''' <remarks>Item is being operated as an arguments. It doesn't need anymore to be loaded by here.</remarks>
    Friend Sub ClearPropsWithWrongClassPath(ByRef item As XmlElement, ByRef itProps As IEnumerable)
        ' Items without a classification property are left untouched.
        If (CCO.XML.IsItemPropertyExist(item, "classification")) Then
            Dim litem_classification As String = CCO.XML.GetItemProperty(item, "classification")
            Dim cp As String
            Dim p As XmlElement
            For Each p In itProps
                cp = p.GetAttribute("class_path")
                If (cp <> "" AndAlso cp <> "/*" AndAlso cp <> "/" & item.GetAttribute("type")) Then
                    ' A "/" is appended to the classification before comparing it with the
                    ' class path. Any other class path that fails this check gets its property
                    ' set to null.
                    If (Not Utilities.starts_with(litem_classification & "/", cp)) Then
                        CCO.XML.SetItemPropertyNull(item, p.GetAttribute("name"), True)
                    End If
                End If
            Next p
        End If
    End Sub
End Class
