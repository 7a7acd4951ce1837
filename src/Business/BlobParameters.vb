Namespace Business

    Partial Public Class BusinessLayer
        Inherits BusinessLayerBase

#Region " BLOB Delegates "

        ''' <summary>
        ''' Reports the progress of a BLOB pull or push: bytes done, bytes in all, the last part.
        ''' </summary>
        Public Delegate Sub BlobProgressDelegate(ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal nextIncrement As Byte(), ByVal state As Object)

        ''' <summary>
        ''' Receives the whole BLOB when a pull completes.
        ''' </summary>
        Public Delegate Sub BlobPullCompleteDelegate(ByVal data As Byte(), ByVal state As Object)

        ''' <summary>
        ''' Called when a push completes.
        ''' </summary>
        Public Delegate Sub BlobPushCompleteDelegate(ByVal state As Object)

        ''' <summary>
        ''' Receives the exception that stopped a pull or push.
        ''' </summary>
        Public Delegate Sub BlobErrorDelegate(ByVal ex As Exception, ByVal state As Object)

#End Region

#Region " BLOB Parameters "

        ''' <summary>
        ''' The arguments a pull and a push share, handed to the worker thread.
        ''' </summary>
        Private MustInherit Class BlobParameters
            Protected Sub New(ByVal Pk As PrimaryKeyValue, ByVal FieldName As String, ByVal IncrementSize As Integer, ByVal State As Object, ByVal ProgressCallback As BlobProgressDelegate, ByVal ErrorCallback As BlobErrorDelegate, ByVal Synchronized As Boolean)
                Me.Pk = Pk
                Me.FieldName = FieldName
                Me.IncrementSize = IncrementSize
                Me.State = State
                Me.ProgressCallback = ProgressCallback
                Me.ErrorCallback = ErrorCallback
                Me.Synchronized = Synchronized
            End Sub

            Public ReadOnly Property Pk As PrimaryKeyValue
            Public ReadOnly Property FieldName As String
            Public ReadOnly Property IncrementSize As Integer
            Public ReadOnly Property State As Object
            Public ReadOnly Property ProgressCallback As BlobProgressDelegate
            Public ReadOnly Property ErrorCallback As BlobErrorDelegate
            Public ReadOnly Property Synchronized As Boolean
        End Class

        ''' <summary>
        ''' The arguments of a pull.
        ''' </summary>
        Private Class PullBlobParameters
            Inherits BlobParameters

            Public Sub New(ByVal Pk As PrimaryKeyValue, ByVal FieldName As String, ByVal IncrementSize As Integer, ByVal State As Object, ByVal ProgressCallback As BlobProgressDelegate, ByVal CompleteCallback As BlobPullCompleteDelegate, ByVal ErrorCallback As BlobErrorDelegate, ByVal Synchronized As Boolean)
                MyBase.New(Pk, FieldName, IncrementSize, State, ProgressCallback, ErrorCallback, Synchronized)
                Me.CompleteCallback = CompleteCallback
            End Sub

            Public ReadOnly Property CompleteCallback As BlobPullCompleteDelegate
        End Class

        ''' <summary>
        ''' The arguments of a push: the data too.
        ''' </summary>
        Private Class PushBlobParameters
            Inherits BlobParameters

            Public Sub New(ByVal Pk As PrimaryKeyValue, ByVal FieldName As String, ByVal Data As Byte(), ByVal IncrementSize As Integer, ByVal State As Object, ByVal ProgressCallback As BlobProgressDelegate, ByVal CompleteCallback As BlobPushCompleteDelegate, ByVal ErrorCallback As BlobErrorDelegate, ByVal Synchronized As Boolean)
                MyBase.New(Pk, FieldName, IncrementSize, State, ProgressCallback, ErrorCallback, Synchronized)
                Me.Data = Data
                Me.CompleteCallback = CompleteCallback
            End Sub

            Public ReadOnly Property Data As Byte()
            Public ReadOnly Property CompleteCallback As BlobPushCompleteDelegate
        End Class

        ''' <summary>
        ''' The state of a blocking pull or push: the data pulled, the exception that stopped it, and the
        ''' handle the caller waits on.
        ''' </summary>
        Private Class PushPullBlobSyncObject
            Public Property Data As Byte()
            Public Property [Error] As Exception
            Public ReadOnly Property Handle As New System.Threading.ManualResetEvent(False)
        End Class

#End Region

    End Class

End Namespace
