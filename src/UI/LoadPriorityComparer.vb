' Orders form-load initializers by ascending InitializationPriority, so sorting puts lower values
' first; both initializer interfaces share the one comparison, the pre-init one routing to it.
Namespace UI
    Public Class LoadPriorityComparer
        Implements System.Collections.Generic.IComparer(Of IInitOnFormLoad)
        Implements System.Collections.Generic.IComparer(Of IPreInitOnFormLoad)

        Public Function Compare(ByVal x As IInitOnFormLoad, ByVal y As IInitOnFormLoad) As Integer Implements System.Collections.Generic.IComparer(Of IInitOnFormLoad).Compare
            ' Equal priorities keep 0, so tied initializers compare equal and their relative order
            ' is left to the sort.
            Dim iReturn As Integer = 0
            If x.InitializationPriority < y.InitializationPriority Then
                iReturn = -1
            ElseIf x.InitializationPriority > y.InitializationPriority Then
                iReturn = 1
            End If
            Return iReturn
        End Function

        Private Function Compare1(ByVal x As IPreInitOnFormLoad, ByVal y As IPreInitOnFormLoad) As Integer Implements System.Collections.Generic.IComparer(Of IPreInitOnFormLoad).Compare
            Return Compare(x, y)
        End Function
    End Class
End Namespace
