' Looks up a user's total company point balance through a MySQL stored procedure that takes and
' returns JSON. GetBalanceAsync opens one connection and calls the procedure twice. The first call
' checks the credentials and yields the user id. The second call reads the user's owner links, the
' matching companies and their point accounts, and the rows are then joined in memory from link
' guid to company id to account balance. The private Read helpers pull values out of loosely cased
' JSON rows, falling back to empty or zero.
Imports System.Security.Cryptography
Imports System.Text.Json
Imports MySqlConnector
Imports RootWindowsService.Configuration

Public NotInheritable Class CompanyPointsBalanceService
''' <summary>
''' The private constructor keeps the class shared-only, so it is never instantiated.
''' </summary>
Private Sub New()
End Sub

''' <summary>
''' Returns the Data rows of the index-th entry in tables_data. If tables_data is absent, is not an
''' array or is too short, or if Data is absent or not an array, the result is an empty list. Each
''' row is cloned so it stays valid apart from its JsonDocument.
''' </summary>
Private Shared Function TableRows(root As JsonElement, index As Integer) As List(Of JsonElement)
    Dim tables As JsonElement
    If Not root.TryGetProperty("tables_data", tables) OrElse tables.ValueKind <> JsonValueKind.Array OrElse tables.GetArrayLength() <= index Then Return New List(Of JsonElement)
    Dim data As JsonElement
    If Not tables(index).TryGetProperty("Data", data) OrElse data.ValueKind <> JsonValueKind.Array Then Return New List(Of JsonElement)
    Return data.EnumerateArray().Select(Function(row) row.Clone()).ToList()
End Function

''' <summary>
''' When the element is not an object or lacks the property, this returns a default JsonElement
''' whose kind is Undefined, so the Read helpers below then yield "" or 0.
''' </summary>
Private Shared Function ReadObject(element As JsonElement, name As String) As JsonElement
    Dim value As JsonElement
    If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(name, value) Then Return value
    Return Nothing
End Function

''' <summary>
''' Tries each name in order, which covers both casings the server may send, and returns the first
''' value that is not null.
''' </summary>
Private Shared Function ReadText(element As JsonElement, ParamArray names As String()) As String
    For Each n In names
        Dim value As JsonElement
        If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(n, value) AndAlso value.ValueKind <> JsonValueKind.Null Then Return value.ToString()
    Next
    Return ""
End Function

Private Shared Function ReadInteger(element As JsonElement, ParamArray names As String()) As Integer
    For Each n In names
        Dim value As JsonElement
        ' Both numbers and numeric strings pass, since the text form is parsed. For example 42 or
        ' "42" gives 42, while 4.5 fails and the next name is tried.
        If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(n, value) AndAlso Integer.TryParse(value.ToString(), Nothing) Then Return Integer.Parse(value.ToString())
    Next
    Return 0
End Function

Private Shared Function ReadDecimal(element As JsonElement, ParamArray names As String()) As Decimal
    For Each n In names
        Dim value As JsonElement
        If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(n, value) Then
            Dim text = value.ToString() : Dim parsed As Decimal = 0
            ' The server writes decimals with a dot, whatever the culture of this machine.
            If Decimal.TryParse(text, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, parsed) Then Return parsed
        End If
    Next
    Return 0D
End Function

Public Shared Async Function GetBalanceAsync(user As ServiceUserLogin) As Task(Of Decimal?)
    If user Is Nothing OrElse String.IsNullOrWhiteSpace(user.Username) OrElse String.IsNullOrWhiteSpace(user.Password) Then Return Nothing
    ' Uses the machine-scoped encrypted settings when they load, and otherwise falls back to the
    ' built-in defaults.
    Dim settings = EncryptedMySqlSettingsStore.Load(Nothing, DataProtectionScope.LocalMachine) : If settings Is Nothing Then settings = MySqlLoginSettings.CreateDefaultBriroRio()
    Dim builder As New MySqlConnectionStringBuilder With {.Server = settings.Server, .Port = settings.Port, .Database = settings.Database, .UserID = settings.Username, .Password = settings.Password, .CharacterSet = "utf8mb4", .ConvertZeroDateTime = True, .ConnectionTimeout = 15}
    Using connection As New MySqlConnection(builder.ConnectionString)
        Await connection.OpenAsync()
        ' This call carries no Tables_To_Read and serves only to check the login and return the
        ' user object.
        Using userResult = Await CallAsync(connection, New With {.Username = user.Username.Trim(), .Password = user.Password, .Operation_Type = 2})
            Dim success As JsonElement
            If Not userResult.RootElement.TryGetProperty("success", success) OrElse success.ValueKind <> JsonValueKind.True Then Return Nothing
            ' A missing user object or id gives 0, and the next check rejects that.
            Dim userId = ReadInteger(ReadObject(userResult.RootElement, "user"), "id", "ID")
            If userId <= 0 Then Return Nothing
            ' Only the integer user id is formatted into the filters. Companies and point accounts
            ' are narrowed to the user's approved links, so the limits cannot cut them off.
            Dim ownedLinks = String.Format("user_id = {0} AND role = 1 AND user_ok = 1 AND company_ok = 1", userId)
            Dim ownedGuids = "guid IN (SELECT company_id FROM `01_x`.user_connection WHERE " & ownedLinks & ")"
            Using data = Await CallAsync(connection, New With {.Username = user.Username.Trim(), .Password = user.Password, .Operation_Type = 2, .Tables_To_Read = New Object() {
                New With {.Database_Name = "01_x", .Table_Name = "user_connection", .Filter = ownedLinks, .Order = "id DESC", .Limit = "100"},
                New With {.Database_Name = "01_x", .Table_Name = "companies", .Filter = ownedGuids, .Order = "id DESC", .Limit = "500"},
                New With {.Database_Name = "01_x", .Table_Name = "company_point_accounts", .Filter = "company_id IN (SELECT id FROM `01_x`.companies WHERE " & ownedGuids & ")", .Order = "company_id DESC", .Limit = "1000"}
            }})
                ' Table 0 supplies the set of company guids the user owns, compared without regard
                ' to case.
                Dim companyGuids = TableRows(data.RootElement, 0).Select(Function(row) ReadText(row, "company_id", "Company_ID")).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToHashSet(StringComparer.OrdinalIgnoreCase)
                ' No managed companies gives Nothing; managed links without a company row give 0.
                If companyGuids.Count = 0 Then Return Nothing
                ' Only company rows whose guid is in that set count, along with their positive
                ' integer ids. For example, links A and B with companies A→7 and C→9 give {7}.
                Dim companyIds = TableRows(data.RootElement, 1).Where(Function(row) companyGuids.Contains(ReadText(row, "guid", "Guid"))).Select(Function(row) ReadInteger(row, "id", "ID")).Where(Function(id) id > 0).ToHashSet()
                If companyIds.Count = 0 Then Return 0D
                ' Sums the account balances whose company_id is in the set. Continuing the
                ' example, accounts for 7 holding 10.5 and 4 give 14.5.
                Return TableRows(data.RootElement, 2).Where(Function(row) companyIds.Contains(ReadInteger(row, "company_id", "Company_ID"))).Sum(Function(row) ReadDecimal(row, "balance", "Balance"))
            End Using
        End Using
    End Using
End Function

Private Shared Async Function CallAsync(connection As MySqlConnection, payload As Object) As Task(Of JsonDocument)
    Using command = connection.CreateCommand()
        command.CommandText = "get_data" : command.CommandType = System.Data.CommandType.StoredProcedure
        command.Parameters.Add("@data_in", MySqlDbType.JSON).Value = JsonSerializer.Serialize(payload)
        Dim output As New MySqlParameter("@data_out", MySqlDbType.JSON) With {.Direction = System.Data.ParameterDirection.Output}
        command.Parameters.Add(output)
        Await command.ExecuteNonQueryAsync()
        ' If the output is null, Convert.ToString gives an empty string and Parse throws, and that
        ' exception reaches the caller.
        Return JsonDocument.Parse(Convert.ToString(output.Value))
    End Using
End Function
End Class
