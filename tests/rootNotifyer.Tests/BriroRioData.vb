Imports MySqlConnector

' The test projects share the machine-wide files, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test rows for the BriroRio stand-in (stubs/brirorio), inserted with parameters, and the
''' machine-wide settings and users that point the notifier's services at it.
''' </summary>
Friend Module BriroRioData
    Friend ReadOnly Settings As New MySqlLoginSettings() With {
        .Server = "127.0.0.1", .Port = 3306, .Database = "01", .Username = "brirorio", .Password = "brirorio"}

    Friend Sub UseStandIn(ParamArray users As ServiceUserLogin())
        EncryptedMySqlSettingsStore.Save(Settings)
        EncryptedServiceUserStore.Save(users)
    End Sub

    Private Async Function OpenAsync() As Task(Of MySqlConnection)
        Dim builder As New MySqlConnectionStringBuilder() With {
            .Server = Settings.Server, .Port = Settings.Port, .Database = "01_x",
            .UserID = Settings.Username, .Password = Settings.Password, .CharacterSet = "utf8mb4"}
        Dim connection As New MySqlConnection(builder.ConnectionString)
        Await connection.OpenAsync()
        Return connection
    End Function

    Friend Async Function InsertAsync(table As String, row As Object) As Task(Of Integer)
        Dim columns = row.GetType().GetProperties()
        Using connection = Await OpenAsync(), command = connection.CreateCommand()
            command.CommandText = $"INSERT INTO `{table}` ({String.Join(", ", columns.Select(Function(column) $"`{column.Name}`"))}) " &
                                  $"VALUES ({String.Join(", ", columns.Select(Function(column) "@" & column.Name))})"
            For Each column In columns
                command.Parameters.AddWithValue("@" & column.Name, column.GetValue(row))
            Next
            Await command.ExecuteNonQueryAsync()
            Return CInt(command.LastInsertedId)
        End Using
    End Function

    Friend Async Function OrderColumnAsync(orderId As Integer, column As String) As Task(Of String)
        Using connection = Await OpenAsync(), command = connection.CreateCommand()
            command.CommandText = $"SELECT `{column}` FROM brirorio_orders WHERE id = @id"
            command.Parameters.AddWithValue("@id", orderId)
            Return Convert.ToString(Await command.ExecuteScalarAsync())
        End Using
    End Function

    ''' <summary>
    ''' A user with a unique username and password "pw".
    ''' </summary>
    Friend Async Function UserAsync(name As String, surname As String) As Task(Of (Login As ServiceUserLogin, Id As Integer))
        Dim login As New ServiceUserLogin() With {.Username = "u" & Guid.NewGuid().ToString("N").Substring(0, 12), .Password = "pw"}
        Dim id = Await InsertAsync("users", New With {.username = login.Username, .password = login.Password, .name = name, .surname = surname})
        Return (login, id)
    End Function

    ''' <summary>
    ''' A company linked to the user by its guid; approved makes the user its owner.
    ''' </summary>
    Friend Async Function CompanyAsync(userId As Integer, shortName As String, Optional approved As Boolean = True) As Task(Of Integer)
        Dim companyGuid = Guid.NewGuid().ToString()
        Dim id = Await InsertAsync("companies", New With {.guid = companyGuid, .short_name = shortName, .name = shortName & " Ltd"})
        Await InsertAsync("user_connection", New With {.user_id = userId, .company_id = companyGuid.ToUpperInvariant(), .role = 1, .user_ok = If(approved, 1, 0), .company_ok = 1})
        Return id
    End Function
End Module
