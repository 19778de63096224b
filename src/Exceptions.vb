Option Strict On
Option Explicit On 

''' <summary>
''' Neither id nor where were specified when identifying an item.
''' </summary>
<Serializable()> _
Public Class NeitherIdNorWhereIsSpecifiedException
    Inherits Exception

    ''' <summary>
    ''' Carries nothing; the type alone tells the caller what was missing.
    ''' </summary>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' A where clause was provided for identifying an item, but resulted in no results.
''' </summary>
<Serializable()> _
Public Class NoItemsFoundUsingWhereCriteriaException
    Inherits Exception

    ''' <summary>WHERE criteria that did not match any items</summary>
    Public Criteria As String

    ''' <summary>
    ''' Only this assembly can raise it; the criteria are kept in Criteria, not Message.
    ''' </summary>
    Friend Sub New(ByVal criteria As String)
        Me.Criteria = criteria
    End Sub
End Class
