Imports System.ComponentModel

Namespace ComponentModel
    ''' <summary>
    ''' Runs an event's handlers on the thread of a synchronizing object.
    ''' </summary>
    Public NotInheritable Class InvokeHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Invokes Method with Args on SyncObject's thread and waits for it to return, so values
        ''' the handlers set on the event arguments can be read afterwards.
        ''' </summary>
        Public Shared Sub Invoke(ByVal SyncObject As ISynchronizeInvoke, ByVal Method As [Delegate], ByVal Args As Object())
            SyncObject.Invoke(Method, Args)
        End Sub
    End Class
End Namespace
