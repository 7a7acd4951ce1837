Imports VelmeNex.StrataFrame.Data

''' <summary>
''' Starts the example: registers SQL Server's stand-in as the default data source, creates the
''' Contacts table with a few rows when it is missing, and opens the contacts form.
''' </summary>
Public Module Program

    <STAThread()>
    Public Sub Main()
        Dim ConnectionString As String = If(Environment.GetEnvironmentVariable("STRATAFRAME_TEST_CONNECTION"),
            "Server=127.0.0.1;Port=13306;User ID=stratatest;Password=stratatest;Database=dbo;SslMode=None")
        Dim Source As New DbDataSourceItem("", ConnectionString, MySqlConnector.MySqlConnectorFactory.Instance)
        DataBasics.DataSources.Add(Source)

        Source.ExecuteNonQuery("CREATE TABLE IF NOT EXISTS Contacts (con_pk INT AUTO_INCREMENT PRIMARY KEY, " &
                               "con_Name NVARCHAR(50) NOT NULL, con_City NVARCHAR(50) NOT NULL)")
        If CInt(Source.ExecuteScalar("SELECT COUNT(*) FROM Contacts")) = 0 Then
            Source.ExecuteNonQuery("INSERT INTO Contacts (con_Name, con_City) VALUES ('Ann Berg', 'Oslo'), " &
                                   "('Bob Marino', 'Rome'), ('Cid Lopez', 'Lima')")
        End If

        Application.EnableVisualStyles()
        Application.Run(New ContactsForm())
    End Sub

End Module
