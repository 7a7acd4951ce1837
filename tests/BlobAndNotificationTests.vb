Imports VelmeNex.StrataFrame.Business

''' <summary>
''' The BLOB pull and push and the query notifications need SQL Server. On the stand-in the BLOB jobs
''' are refused to the caller, and a fill that asks for notifications simply gets none.
''' </summary>
Public Class BlobAndNotificationTests

    ''' <summary>
    ''' Customers with the photo (varbinary) field exposed, as an application exposes the Protected BLOB methods.
    ''' </summary>
    Private Class PhotoCustomersBO
        Inherits CustomersBO

        Public Function GetPhoto(ByVal pk As Integer) As Byte()
            ' Wraps the single integer key in a PrimaryKeyValue for the Protected BLOB methods.
            Return PullBlobField(New PrimaryKeyValue(New Object() {pk}), "cust_Photo", 8192)
        End Function

        Public Sub SetPhoto(ByVal pk As Integer, ByVal data As Byte())
            PushBlobField(New PrimaryKeyValue(New Object() {pk}), "cust_Photo", data, 8192)
        End Sub

        Public Sub GetPhotoAsync(ByVal pk As Integer, ByVal done As BlobPullCompleteDelegate, ByVal failed As BlobErrorDelegate)
            ' "pull" and "push" are the state values handed to the callbacks; the async test uses
            ' them to tell the two failures apart.
            PullBlobFieldAsync(New PrimaryKeyValue(New Object() {pk}), "cust_Photo", 8192, "pull", Nothing, done, failed)
        End Sub

        Public Sub SetPhotoAsync(ByVal pk As Integer, ByVal data As Byte(), ByVal done As BlobPushCompleteDelegate, ByVal failed As BlobErrorDelegate)
            PushBlobFieldAsync(New PrimaryKeyValue(New Object() {pk}), "cust_Photo", data, 8192, "push", Nothing, done, failed)
        End Sub
    End Class

    Public Sub New()
        ' Builds the tables for each test, as each gets its own instance.
        Fixtures.CreateTables()
    End Sub

    <Fact>
    Public Sub BlobPullAndPushThrowTheRefusalToTheWaitingCaller()
        Dim customers As New PhotoCustomersBO()

        ' Both the pull and the push reach the caller as NotSupportedException.
        Assert.Throws(Of NotSupportedException)(Function() customers.GetPhoto(1))
        Assert.Throws(Of NotSupportedException)(Sub() customers.SetPhoto(1, New Byte() {1, 2, 3}))
    End Sub

    <Fact>
    Public Sub BlobPullAndPushAsyncReportTheRefusalToTheErrorCallback()
        Dim customers As New PhotoCustomersBO()
        ' Concurrent, since the error callbacks may run on threads other than the test's.
        Dim errors As New System.Collections.Concurrent.ConcurrentDictionary(Of Object, Exception)
        Dim completed As Boolean = False
        ' Counts down once per error callback, so the test reads the dictionary only after both
        ' failures are in.
        Dim reported As New Threading.CountdownEvent(2)
        Dim failed As BusinessLayer.BlobErrorDelegate = Sub(ex, state)
                                                            errors(state) = ex
                                                            reported.Signal()
                                                        End Sub

        customers.GetPhotoAsync(1, Sub(data, state) completed = True, failed)
        customers.SetPhotoAsync(1, New Byte() {1, 2, 3}, Sub(state) completed = True, failed)

        Assert.True(reported.Wait(TimeSpan.FromSeconds(10)))
        Assert.IsType(Of NotSupportedException)(errors("pull"))
        Assert.IsType(Of NotSupportedException)(errors("push"))
        ' Neither completion callback ran.
        Assert.False(completed)
    End Sub

    <Fact>
    Public Sub FillWithQueryNotificationsRunsOnASourceWithoutThem()
        Dim customers As New CustomersBO With {.ReceiveQueryNotifications = True}

        customers.FillByPrimaryKey(1, 2)

        Assert.Equal(2, customers.Count)
        ' The current row after the fill is key 1, "Ann".
        Assert.Equal("Ann", customers.cust_Name)
    End Sub

End Class
