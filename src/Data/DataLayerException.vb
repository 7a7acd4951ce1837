Namespace Data

    ''' <summary>
    ''' An error of the data layer or of one of its data sources.
    ''' </summary>
    Public Class DataLayerException
        Inherits Exception

        ''' <summary>
        ''' Creates the exception with its message.
        ''' </summary>
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        ''' <summary>
        ''' Creates the exception with its message and the exception that caused it.
        ''' </summary>
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub

    End Class

End Namespace
