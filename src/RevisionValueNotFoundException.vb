Option Strict On
Option Explicit On 

''' <summary>
''' An item with at least one revision value could not be located.
''' </summary>
Friend Class RevisionValueNotFoundException
    Inherits Exception

    ''' <summary>
    ''' Carries no data; Message is the base Exception's default text.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
