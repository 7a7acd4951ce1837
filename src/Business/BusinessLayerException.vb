Namespace Business
    ''' <summary>
    ''' The exception a business object throws.
    ''' </summary>
    Public Class BusinessLayerException
        Inherits Exception

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        ''' <summary>
        ''' Creates a new instance wrapping the exception that caused it.
        ''' </summary>
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class
End Namespace
