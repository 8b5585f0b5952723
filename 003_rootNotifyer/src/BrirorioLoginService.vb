' Checks a username and password against a MySQL database through the stored procedure "get_data",
' which takes a JSON request and returns a JSON response. ValidateAsync opens one connection and
' makes two calls on it. The first call authenticates the user and returns a user object. The
' second call uses that user's numeric id to read the linked user_connection and companies rows.
' The JSON helpers accept several spellings of each property name and fall back to empty values,
' so a missing field reaches the caller as a failure message or a blank name rather than an
' exception.
Imports System.Data
Imports System.Security.Cryptography
Imports System.Text.Json
Imports MySqlConnector
Imports RootWindowsService.Configuration

Public NotInheritable Class BrirorioLoginService
    ''' <summary>
    ''' The private constructor prevents instances, so the class is used only through its Shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Counts the rows in the "Data" array of tables_data(index). It returns 0 when tables_data is
    ''' missing or not an array, when index is out of range (three tables, index 3 gives 0), or when
    ''' that table has no "Data" array.
    ''' </summary>
    Private Shared Function TableRowCount(root As JsonElement, index As Integer) As Integer
        Dim tablesElement As JsonElement
        If Not root.TryGetProperty("tables_data", tablesElement) OrElse tablesElement.ValueKind <> JsonValueKind.Array OrElse tablesElement.GetArrayLength() <= index Then
            Return 0
        End If

        Dim tableElement As JsonElement
        If Not tablesElement(index).TryGetProperty("Data", tableElement) OrElse tableElement.ValueKind <> JsonValueKind.Array Then
            Return 0
        End If

        TableRowCount = tableElement.GetArrayLength()
    End Function

    ''' <summary>
    ''' Walks the same path as TableRowCount but returns the rows themselves, or an empty list
    ''' whenever that function would return 0.
    ''' </summary>
    Private Shared Function TableRows(root As JsonElement, index As Integer) As List(Of JsonElement)
        Dim tablesElement As JsonElement
        If Not root.TryGetProperty("tables_data", tablesElement) OrElse tablesElement.ValueKind <> JsonValueKind.Array OrElse tablesElement.GetArrayLength() <= index Then
            Return New List(Of JsonElement)()
        End If

        Dim tableElement As JsonElement
        If Not tablesElement(index).TryGetProperty("Data", tableElement) OrElse tableElement.ValueKind <> JsonValueKind.Array Then
            Return New List(Of JsonElement)()
        End If

        ' Clone detaches each row from its JsonDocument, so the list stays readable after that
        ' document is disposed.
        TableRows = tableElement.EnumerateArray().Select(Function(row) row.Clone()).ToList()
    End Function

    Private Shared Function ResolveCompanyName(connections As IEnumerable(Of JsonElement), companies As IEnumerable(Of JsonElement)) As String
        ' Builds the set of company_id values from the connection rows, dropping blanks and
        ' ignoring case. An empty set means no company can match, so the search is skipped.
        Dim guidSet = connections.Select(Function(row) ReadText(row, "company_id", "Company_ID")).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToHashSet(StringComparer.OrdinalIgnoreCase)
        If guidSet.Count = 0 Then
            Return ""
        End If

        ' Only the rows returned from companies are searched: the user's linked companies, at
        ' most 300, ordered by id DESC. At most two distinct names are kept, so matches "A", "a",
        ' "B" and "C" give "A, B".
        Dim names = companies.
            Where(Function(company) guidSet.Contains(ReadText(company, "guid", "Guid"))).
            Select(Function(company) CompanyDisplayName(company)).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            Take(2).
            ToList()

        ' Joins the kept names with ", ". When no company row matches, the result is an empty
        ' string.
        ResolveCompanyName = String.Join(", ", names)
    End Function

    ''' <summary>
    ''' Picks the first non-blank value among short_name, name and company_name. If all three are
    ''' blank or absent, it returns "".
    ''' </summary>
    Private Shared Function CompanyDisplayName(company As JsonElement) As String
        Dim text = ReadText(company, "short_name", "Short_Name")
        If String.IsNullOrWhiteSpace(text) Then
            text = ReadText(company, "name", "Name")
        End If
        If String.IsNullOrWhiteSpace(text) Then
            text = ReadText(company, "company_name", "Company_Name")
        End If

        CompanyDisplayName = text
    End Function

    ''' <summary>
    ''' Tries each alias in order and returns the first one that is present and not JSON null, so a
    ''' null "name" lets "Name" be tried next. Numbers come back as their JSON text, so 42 becomes
    ''' "42". A non-object element always gives "".
    ''' </summary>
    Private Shared Function ReadText(element As JsonElement, ParamArray names() As String) As String
        For Each name In names
            Dim value As JsonElement
            If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(name, value) AndAlso value.ValueKind <> JsonValueKind.Null Then
                Return value.ToString()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Used only for logging. It lists property names in document order, so {"id":1,"name":"x"}
    ''' gives "id,name".
    ''' </summary>
    Private Shared Function ObjectKeys(element As JsonElement) As String
        If element.ValueKind <> JsonValueKind.Object Then
            Return ""
        End If

        Return String.Join(",", element.EnumerateObject().Select(Function(prop) prop.Name))
    End Function

    ''' <summary>
    ''' Joins the first-name value and the surname value with a space. For example, name "Ana" with
    ''' no surname gives "Ana". It then falls back to full_name, display_name or username, and
    ''' finally to the trimmed login name.
    ''' </summary>
    Private Shared Function ResolveUserDisplayName(userElement As JsonElement, fallbackUsername As String) As String
        Dim parts As New List(Of String) From {
            ReadText(userElement, "name", "Name", "first_name", "First_Name", "firstname", "FirstName"),
            ReadText(userElement, "surname", "Surname", "last_name", "Last_Name", "lastname", "LastName")
        }

        Dim normalizedParts = parts.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToList()
        If normalizedParts.Count > 0 Then
            Return String.Join(" ", normalizedParts)
        End If

        Dim fullName = ReadText(userElement, "full_name", "Full_Name", "display_name", "Display_Name", "username", "Username")
        If Not String.IsNullOrWhiteSpace(fullName) Then
            Return fullName
        End If

        Return fallbackUsername
    End Function

    ''' <summary>
    ''' Unlike ReadText, an alias whose text does not parse as an Integer (null, "7.5", "abc") is
    ''' skipped and the next alias is tried. Both 7 and "7" give 7, and 0 means nothing parsed.
    ''' </summary>
    Private Shared Function ReadInteger(element As JsonElement, ParamArray names() As String) As Integer
        For Each name In names
            Dim value As JsonElement
            If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(name, value) Then
                Dim parsed = 0
                If Integer.TryParse(value.ToString(), parsed) Then
                    Return parsed
                End If
            End If
        Next

        Return 0
    End Function

    Public Shared Async Function ValidateAsync(username As String, password As String) As Task(Of LoginValidationResult)
        AppDebugLogger.Write(String.Format("ValidateAsync start username='{0}' hasPassword='{1}'", username, Not String.IsNullOrWhiteSpace(password)), "INFO")
        ' Blank input returns before any settings are loaded or any connection is opened.
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
            Return LoginValidationResult.Failed("Внесете корисничко име и лозинка.")
        End If

        ' When no stored settings can be loaded, the built-in BriroRio defaults are used.
        Dim settings = If(EncryptedMySqlSettingsStore.Load(Nothing, DataProtectionScope.LocalMachine), MySqlLoginSettings.CreateDefaultBriroRio())
        AppDebugLogger.Write(String.Format("ValidateAsync mysql server='{0}' database='{1}' user='{2}'", settings.Server, settings.Database, settings.Username), "INFO")
        Try
            ' ConvertZeroDateTime turns MySQL zero dates into DateTime.MinValue instead of raising
            ' an error. ConnectionTimeout is in seconds.
            Dim builder As New MySqlConnectionStringBuilder() With {
                .Server = settings.Server,
                .Port = settings.Port,
                .Database = settings.Database,
                .UserID = settings.Username,
                .Password = settings.Password,
                .CharacterSet = "utf8mb4",
                .ConvertZeroDateTime = True,
                .ConnectionTimeout = 15
            }
            Using connection As New MySqlConnection(builder.ConnectionString)
                Await connection.OpenAsync()

                ' The first call sends only the credentials. The username is trimmed; the password
                ' is sent exactly as entered.
                Using loginDoc As JsonDocument = Await CallAsync(connection, New With {.Username = username.Trim(), .Password = password, .Operation_Type = 2})
                    Dim loginRoot = loginDoc.RootElement
                    Dim successElement As JsonElement
                    ' Only a JSON true value passes. A missing "success", false, or the string
                    ' "true" all count as wrong credentials.
                    If Not loginRoot.TryGetProperty("success", successElement) OrElse successElement.ValueKind <> JsonValueKind.True Then
                        AppDebugLogger.Write(String.Format("ValidateAsync login failed username='{0}'", username), "INFO")
                        Return LoginValidationResult.Failed("Погрешно корисничко име или лозинка.")
                    End If

                    Dim userElement As JsonElement
                    If Not loginDoc.RootElement.TryGetProperty("user", userElement) Then
                        AppDebugLogger.Write(String.Format("ValidateAsync failed: user object missing username='{0}'", username), "INFO")
                        Return LoginValidationResult.Failed("BriroRio не врати податоци за корисникот.")
                    End If
                    AppDebugLogger.Write(String.Format("ValidateAsync user keys username='{0}' keys='{1}'", username, ObjectKeys(userElement)), "INFO")

                    ' A missing, null or non-integer id becomes 0, which the check below rejects
                    ' together with negative ids.
                    Dim userId = ReadInteger(userElement, "id", "ID")
                    If userId <= 0 Then
                        AppDebugLogger.Write(String.Format("ValidateAsync failed: invalid user id username='{0}'", username), "INFO")
                        Return LoginValidationResult.Failed("BriroRio не врати валиден корисник.")
                    End If

                    Dim userDisplayName = ResolveUserDisplayName(userElement, username.Trim())
                    AppDebugLogger.Write(String.Format("ValidateAsync resolved userDisplay='{0}' username='{1}'", userDisplayName, username), "INFO")

                    ' The filter text embeds the numeric id from the first call, so this step must
                    ' follow a successful login.
                    Dim ownedLinks = $"user_id = {userId} AND role = 1 AND user_ok = 1 AND company_ok = 1"
                    ' The second call repeats the credentials and requests two tables. Their
                    ' results are read back by position: index 0 is user_connection and index 1 is
                    ' companies.
                    Using companyDoc As JsonDocument = Await CallAsync(connection, New With {
                        .Username = username.Trim(),
                        .Password = password,
                        .Operation_Type = 2,
                        .Tables_To_Read = New Object() {
                            New With {.Database_Name = "01_x", .Table_Name = "user_connection", .Filter = ownedLinks, .Order = "id DESC", .Limit = "100"},
                            New With {.Database_Name = "01_x", .Table_Name = "companies", .Filter = $"guid IN (SELECT company_id FROM `01_x`.user_connection WHERE {ownedLinks})", .Order = "id DESC", .Limit = "300"}
                        }
                    })
                        Dim connections = TableRows(companyDoc.RootElement, 0)
                        ' A valid login with no matching owner link still fails.
                        If connections.Count = 0 Then
                            AppDebugLogger.Write(String.Format("ValidateAsync failed: no owner companies username='{0}'", username), "INFO")
                            Return LoginValidationResult.Failed("Корисникот нема одобрен owner-пристап до фирма.")
                        End If
                        ' A blank company name does not block success; the result then carries an
                        ' empty CompanyName.
                        Dim companyName = ResolveCompanyName(connections, TableRows(companyDoc.RootElement, 1))
                        AppDebugLogger.Write(String.Format("ValidateAsync resolved company='{0}' userDisplay='{1}' username='{2}'", companyName, userDisplayName, username), "INFO")

                        Return LoginValidationResult.Succeeded(username.Trim(), companyName, userDisplayName)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' The exception message is logged and also appended to the text shown to the user.
            AppDebugLogger.Write(String.Format("ValidateAsync exception username='{0}' message='{1}'", username, ex.Message), "INFO")
            Return LoginValidationResult.Failed("Неуспешна врска со BriroRio: " & ex.Message)
        End Try
    End Function

    Private Shared Async Function CallAsync(connection As MySqlConnection, payload As Object) As Task(Of JsonDocument)
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "get_data"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add("@data_in", MySqlDbType.JSON).Value = JsonSerializer.Serialize(payload)
            Dim dataOut = New MySqlParameter("@data_out", MySqlDbType.JSON) With {
                .Direction = ParameterDirection.Output
            }
            cmd.Parameters.Add(dataOut)

            Await cmd.ExecuteNonQueryAsync()
            ' A DBNull output becomes "" through Convert.ToString, and JsonDocument.Parse then
            ' throws. ValidateAsync catches that and reports it as a connection failure.
            Return JsonDocument.Parse(Convert.ToString(dataOut.Value))
        End Using
    End Function
End Class

''' <summary>
''' Outcome of ValidateAsync. Succeeded leaves ErrorMessage empty and Failed leaves the three name
''' fields empty, so callers should check IsSuccess before reading either side.
''' </summary>
Public NotInheritable Class LoginValidationResult
    Public Property IsSuccess As Boolean
    Public Property Username As String = ""
    Public Property CompanyName As String = ""
    Public Property UserDisplayName As String = ""
    Public Property ErrorMessage As String = ""

    Public Shared Function Succeeded(username As String, companyName As String, userDisplayName As String) As LoginValidationResult
        Return New LoginValidationResult() With {
            .IsSuccess = True,
            .Username = username,
            .CompanyName = companyName,
            .UserDisplayName = userDisplayName
        }
    End Function

    Public Shared Function Failed(message As String) As LoginValidationResult
        Return New LoginValidationResult() With {
            .IsSuccess = False,
            .ErrorMessage = message
        }
    End Function
End Class
