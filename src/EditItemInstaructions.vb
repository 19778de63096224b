''' <summary>
''' Wraps a single UpdateItemInstructions instance, creating a fresh one when none is given and
''' rejecting Nothing with an ArgumentNullException, so construction never leaves updateInstructions
''' as Nothing.
''' </summary>
Friend Class EditItemInstaructions

    Friend updateInstructions As UpdateItemInstructions

    Friend Sub New()
        Me.New(New UpdateItemInstructions())
    End Sub

    Friend Sub New(ByVal updateInstructions As UpdateItemInstructions)
        If updateInstructions Is Nothing Then
            Throw New System.ArgumentNullException("updateInstructions")
        End If
        Me.updateInstructions = updateInstructions
    End Sub
End Class
