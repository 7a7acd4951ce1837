''' <summary>
''' Anchor type for the toolbox bitmaps embedded under the root namespace.
''' </summary>
Public NotInheritable Class IconFinder
    Private Sub New()
    End Sub
End Class
