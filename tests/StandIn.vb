Imports VelmeNex.StrataFrame.Data

''' <summary>
''' Reaches SQL Server's stand-in (stubs/start-sqlserver-standin.sh) through MySqlConnector. The
''' connection string is taken from STRATAFRAME_TEST_CONNECTION; by default it is the stand-in on
''' this machine.
''' </summary>
Public Module StandIn

    ''' <summary>
    ''' Gets the connection string of the stand-in.
    ''' </summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Return If(Environment.GetEnvironmentVariable("STRATAFRAME_TEST_CONNECTION"),
                "Server=127.0.0.1;Port=13306;User ID=stratatest;Password=stratatest;Database=dbo;SslMode=None")
        End Get
    End Property

    ''' <summary>
    ''' Registers a data source for the stand-in under the key in DataBasics.DataSources and returns it.
    ''' </summary>
    Public Function Register(ByVal DataSourceKey As String) As DbDataSourceItem
        Dim Item As New DbDataSourceItem(DataSourceKey, ConnectionString, MySqlConnector.MySqlConnectorFactory.Instance)
        DataBasics.DataSources.Add(Item)
        Return Item
    End Function

    ''' <summary>
    ''' Runs statements on the stand-in, one after another, and returns the first column of the first
    ''' row of the last one.
    ''' </summary>
    Public Function Run(ByVal ParamArray Statements() As String) As Object
        Dim Result As Object = Nothing
        Using Connection As New MySqlConnector.MySqlConnection(ConnectionString)
            Connection.Open()
            For Each Statement As String In Statements
                Using Command As New MySqlConnector.MySqlCommand(Statement, Connection)
                    Result = Command.ExecuteScalar()
                End Using
            Next
        End Using
        Return Result
    End Function

End Module
