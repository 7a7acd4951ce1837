Imports Microsoft.Data.SqlClient

Namespace Business
    ''' <summary>
    ''' Event arguments for a change the server reported on the data a business object was filled
    ''' with.
    ''' </summary>
    Public Class ServerDataChangedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Creates a new instance from the server's notification.
        ''' </summary>
        Public Sub New(ByVal e As SqlNotificationEventArgs)
            _Notification = e
        End Sub

        ''' <summary>
        ''' Gets the server's notification: what changed (Info), its source and its type.
        ''' </summary>
        Public ReadOnly Property Notification() As SqlNotificationEventArgs
            Get
                Return _Notification
            End Get
        End Property
        Private _Notification As SqlNotificationEventArgs
    End Class
End Namespace
