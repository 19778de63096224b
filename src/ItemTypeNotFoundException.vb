Option Strict On
Option Explicit On 

''' <summary>
''' An item type with the given id or name could not be located.
''' </summary>
Friend Class ItemTypeNotFoundException
    Inherits Exception

    Public Sub New(ByVal CriteriaType As String, ByVal CriteriaValue As String)
        ' Gives, e.g., "ItemType with name=Part was not found."; a Nothing argument adds empty
        ' text.
        MyBase.New("ItemType with " & CriteriaType & "=" & CriteriaValue & " was not found.")
    End Sub
End Class
