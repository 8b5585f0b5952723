' Changes an order's status through a MySQL stored procedure that takes and returns JSON, but only
' after checking that the active service user owns the order's company and that the move between
' statuses is allowed. AcceptAsync and RejectAsync forward to ChangeStatusAsync. That method
' validates its input and loads the stored login and database settings. It then serializes work on
' one order twice: with an in-process semaphore per order id, held in a shared dictionary, and
' with a MySQL named lock taken on its own connection. On that connection it authenticates, reads
' the user's company links, the companies and the order in one call, writes the new status, and
' reads the status back before reporting success.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Threading
Imports MySqlConnector
Imports RootWindowsService.Configuration

Public NotInheritable Class BrirorioOrderActionService
    ''' <summary>
    ''' Shared by every call. It maps an order id to a one-slot semaphore, so concurrent calls in
    ''' this process for the same order run one after another. ChangeStatusAsync's Finally removes
    ''' an entry once nobody holds its gate.
    ''' </summary>
    Private Shared ReadOnly OrderLocks As New ConcurrentDictionary(Of Integer, SemaphoreSlim)

    ''' <summary>
    ''' The constructor is private because the class exposes only shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Accepting moves the order to "preparing", not "accepted". IsAllowedTransition permits that
    ''' move from either "new" or "accepted".
    ''' </summary>
    Public Shared Function AcceptAsync(order As OrderNotification) As Task(Of OrderActionResult)
        Return ChangeStatusAsync(order, "preparing")
    End Function

    ''' <summary>
    ''' The reason must be non-blank after trimming; otherwise ChangeStatusAsync fails before it
    ''' opens any connection.
    ''' </summary>
    Public Shared Function RejectAsync(order As OrderNotification, reason As String) As Task(Of OrderActionResult)
        Return ChangeStatusAsync(order, "rejected", reason)
    End Function

    ''' <summary>
    ''' Only the JSON literal true counts as success. A missing property, the string "true" or the
    ''' number 1 are all treated as failure.
    ''' </summary>
    Private Shared Function IsSuccessful(root As Text.Json.JsonElement) As Boolean
        Dim successElement As Text.Json.JsonElement
        Return root.TryGetProperty("success", successElement) AndAlso successElement.ValueKind = Text.Json.JsonValueKind.True
    End Function

    ''' <summary>
    ''' Returns the server's own "message" when it is a non-blank string, so the user sees the
    ''' server's error text; otherwise it returns the caller's fallback.
    ''' </summary>
    Private Shared Function ReadMessage(root As Text.Json.JsonElement,
                                        fallback As String) As String
        Dim messageElement As Text.Json.JsonElement
        If root.TryGetProperty("message", messageElement) AndAlso messageElement.ValueKind = Text.Json.JsonValueKind.String Then
            Dim message = messageElement.GetString()
            If Not String.IsNullOrWhiteSpace(message) Then Return message
        End If
        Return fallback
    End Function

    ''' <summary>
    ''' Expects tables_data to be an array with one entry per requested table, in request order,
    ''' each holding a Data array of rows. A missing or too-short array gives an empty list; for
    ''' example, with two entries, index 2 fails the test because 2 &lt;= 2.
    ''' </summary>
    Private Shared Function TableRows(root As Text.Json.JsonElement, index As Integer) As List(Of Text.Json.JsonElement)
        Dim tables As Text.Json.JsonElement
        If Not root.TryGetProperty("tables_data", tables) OrElse tables.ValueKind <> Text.Json.JsonValueKind.Array OrElse tables.GetArrayLength() <= index Then
            Return New List(Of Text.Json.JsonElement)()
        End If

        Dim data As Text.Json.JsonElement
        If Not tables(index).TryGetProperty("Data", data) OrElse data.ValueKind <> Text.Json.JsonValueKind.Array Then
            Return New List(Of Text.Json.JsonElement)()
        End If

        ' Clone gives each row its own copy of the JSON, independent of the lifetime of the
        ' document it came from.
        Return data.EnumerateArray().Select(Function(row) row.Clone()).ToList()
    End Function

    ''' <summary>
    ''' Tries the names in order and returns the first property that is present and not null, which
    ''' is how both lowercase and Pascal-case column names are accepted. Strings come back as their
    ''' value and numbers as their JSON text. A non-object element or no match gives "".
    ''' </summary>
    Private Shared Function ReadText(element As Text.Json.JsonElement,
                                     ParamArray names() As String) As String
        For Each name In names
            Dim value As Text.Json.JsonElement
            If element.ValueKind = Text.Json.JsonValueKind.Object AndAlso
               element.TryGetProperty(name, value) AndAlso
               value.ValueKind <> Text.Json.JsonValueKind.Null Then
                Return value.ToString()
            End If
        Next

        Return ""
    End Function

    Private Shared Function ReadInteger(element As Text.Json.JsonElement,
                                        ParamArray names() As String) As Integer
        Dim value As Integer
        ' Anything that fails to parse gives 0, including a missing property or a value such as
        ' "5.0". That 0 is what the caller's userId <= 0 check rejects.
        If Not Integer.TryParse(ReadText(element, names), value) Then Return 0
        Return value
    End Function

    ''' <summary>
    ''' Both conditions must hold: the company's numeric id equals the order's company_id, and its
    ''' guid is among the guids taken from the user's link rows. A blank guid never matches, because
    ''' blanks are left out of that set.
    ''' </summary>
    Private Shared Function IsOwnedCompany(company As Text.Json.JsonElement,
                                           companyId As Integer,
                                           ownedCompanyGuids As HashSet(Of String)) As Boolean
        Dim returnedCompanyId = ReadInteger(company, "id", "ID")
        Dim companyGuid = ReadText(company, "guid", "Guid")
        Return returnedCompanyId = companyId AndAlso ownedCompanyGuids.Contains(companyGuid)
    End Function

    ''' <summary>
    ''' New and accepted orders may go to preparing or rejected, preparing may go to delivery or
    ''' rejected, and delivery may go to delivered or rejected. Delivered, rejected and any unknown
    ''' status allow no move. For example, "delivery" to "preparing" returns False.
    ''' </summary>
    Private Shared Function IsAllowedTransition(currentStatus As String,
                                                targetStatus As String) As Boolean
        Select Case currentStatus
            Case "new"
                Return targetStatus = "preparing" OrElse targetStatus = "rejected"
            Case "accepted"
                Return targetStatus = "preparing" OrElse targetStatus = "rejected"
            Case "preparing"
                Return targetStatus = "delivery" OrElse targetStatus = "rejected"
            Case "delivery"
                Return targetStatus = "delivered" OrElse targetStatus = "rejected"
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Expected problems come back as Failed results, not exceptions. Input checks run before any
    ''' lock or connection, and everything after the semaphore wait runs inside Try, so connection
    ''' and parse errors are also turned into Failed results.
    ''' </summary>
    Public Shared Async Function ChangeStatusAsync(order As OrderNotification,
                                                   targetStatus As String,
                                                   Optional reason As String = "") As Task(Of OrderActionResult)
        If order Is Nothing Then Return OrderActionResult.Failed("Нарачката не е избрана.")
        ' Normalizes the status so " Preparing " matches "preparing". A null becomes "" and then
        ' fails the check below.
        targetStatus = If(targetStatus, "").Trim().ToLowerInvariant()
        If targetStatus <> "accepted" AndAlso
           targetStatus <> "preparing" AndAlso
           targetStatus <> "delivery" AndAlso
           targetStatus <> "delivered" AndAlso
           targetStatus <> "rejected" Then
            Return OrderActionResult.Failed("Неподдржан статус на нарачка.")
        End If

        reason = If(reason, "").Trim()
        If targetStatus = "rejected" AndAlso String.IsNullOrWhiteSpace(reason) Then
            Return OrderActionResult.Failed("Vnesi razlog za otkazuvanje.")
        End If

        Dim orderId As Integer
        ' order.Id is text, so "0", "-3" and "abc" are all rejected here.
        If Not Integer.TryParse(order.Id, orderId) OrElse orderId <= 0 Then
            Return OrderActionResult.Failed("Нарачката нема валиден број.")
        End If

        ' Takes the first active stored user. If the order carries no username, any active user
        ' qualifies; otherwise the usernames must match, ignoring case. When several users
        ' qualify, the order of the stored list decides.
        Dim login = EncryptedServiceUserStore.Load(Nothing, DataProtectionScope.LocalMachine).FirstOrDefault(
            Function(user) user.IsActive AndAlso (String.IsNullOrWhiteSpace(order.Username) OrElse
                                                  String.Equals(user.Username, order.Username, StringComparison.OrdinalIgnoreCase)))
        If login Is Nothing OrElse String.IsNullOrWhiteSpace(login.Username) OrElse String.IsNullOrWhiteSpace(login.Password) Then
            Return OrderActionResult.Failed("Нема активен BriroRio корисник за оваа нарачка.")
        End If

        Dim mysqlSettings = EncryptedMySqlSettingsStore.Load(Nothing, DataProtectionScope.LocalMachine)
        ' Without saved encrypted settings the built-in BriroRio defaults are used.
        If mysqlSettings Is Nothing Then mysqlSettings = MySqlLoginSettings.CreateDefaultBriroRio()
        ' The name includes the order id, so the MySQL lock only contends with other connections
        ' changing the same order.
        Dim lockName = $"root-notifier:brirorio-order:{orderId}"
        ' If two threads race, GetOrAdd may create a semaphore that is then thrown away, but both
        ' callers receive and await the single stored instance.
        Dim lockGate = OrderLocks.GetOrAdd(orderId, Function(key) New SemaphoreSlim(1, 1))
        ' Waits with no timeout. The wait sits before Try, so Finally only releases a gate that
        ' was actually entered.
        Await lockGate.WaitAsync()
        Try
            ' ConvertZeroDateTime returns zero MySQL dates as DateTime.MinValue instead of
            ' throwing; ConnectionTimeout is in seconds. Without pooling, closing the connection
            ' ends the session, which frees GET_LOCK on every early return as well.
            Dim builder As New MySqlConnectionStringBuilder With {
                .Server = mysqlSettings.Server,
                .Port = mysqlSettings.Port,
                .Database = mysqlSettings.Database,
                .UserID = mysqlSettings.Username,
                .Password = mysqlSettings.Password,
                .CharacterSet = "utf8mb4",
                .ConvertZeroDateTime = True,
                .ConnectionTimeout = 15UI,
                .Pooling = False
            }

            Using connection As New MySqlConnection(builder.ConnectionString)
                Await connection.OpenAsync()
                ' Taken after the in-process gate, so GET_LOCK's 10-second wait only covers
                ' contention from other connections to the same database.
                If Not Await AcquireOrderLockAsync(connection, lockName) Then
                    Return OrderActionResult.Failed("Нарачката моментално ја обработува друг корисник. Обиди се повторно.")
                End If

                Dim userId As Integer
                ' Operation_Type 2 with credentials alone serves as a login check; the reply's
                ' "user" object carries the numeric user id.
                Using authDocument = Await CallAsync(connection,
                                                     New With {
                                                         .Username = login.Username,
                                                         .Password = login.Password,
                                                         .Operation_Type = 2
                                                     })
                    If Not IsSuccessful(authDocument.RootElement) Then
                        Return OrderActionResult.Failed("BriroRio најавата повеќе не е валидна.")
                    End If

                    Dim userElement As Text.Json.JsonElement
                    If Not authDocument.RootElement.TryGetProperty("user", userElement) Then
                        Return OrderActionResult.Failed("BriroRio не врати податоци за корисникот.")
                    End If
                    userId = ReadInteger(userElement, "id", "ID")
                End Using
                ' This also catches a user object with no id or a non-numeric id, since
                ' ReadInteger returns 0 for those.
                If userId <= 0 Then Return OrderActionResult.Failed("BriroRio не врати валиден корисник.")

                Dim ownedCompanyGuids As HashSet(Of String)
                Dim companyId As Integer
                Dim currentStatus As String
                ' The filter is built once and used twice, so the link rows and the subquery that
                ' selects companies apply exactly the same conditions.
                Dim ownedLinks = $"user_id = {userId} AND role = 1 AND user_ok = 1 AND company_ok = 1"
                ' One call reads three tables, and tables_data keeps the request order, which is
                ' why indexes 0, 1 and 2 are used below. The limits cap the result at 100 links
                ' and 300 companies, newest id first.
                Using verificationDocument = Await CallAsync(connection,
                                                             New With {
                                                                 .Username = login.Username,
                                                                 .Password = login.Password,
                                                                 .Operation_Type = 2,
                                                                 .Tables_To_Read = New Object() {
                                                                     New With {.Database_Name = "01_x", .Table_Name = "user_connection", .Filter = ownedLinks, .Order = "id DESC", .Limit = "100"},
                                                                     New With {.Database_Name = "01_x", .Table_Name = "companies", .Filter = $"guid IN (SELECT company_id FROM `01_x`.user_connection WHERE {ownedLinks})", .Order = "id DESC", .Limit = "300"},
                                                                     New With {.Database_Name = "01_x", .Table_Name = "brirorio_orders", .Filter = $"id = {orderId}", .Order = "id DESC", .Limit = "1"}
                                                                 }
                                                             })
                    If Not IsSuccessful(verificationDocument.RootElement) Then
                        Return OrderActionResult.Failed(ReadMessage(verificationDocument.RootElement, "Не може да се провери нарачката."))
                    End If

                    Dim connectionRows = TableRows(verificationDocument.RootElement, 0)
                    Dim companyRows = TableRows(verificationDocument.RootElement, 1)
                    Dim orderRows = TableRows(verificationDocument.RootElement, 2)
                    ' This list is also empty when the reply holds fewer than three tables.
                    If orderRows.Count = 0 Then
                        Return OrderActionResult.Failed("Нарачката не е пронајдена.")
                    End If

                    companyId = ReadInteger(orderRows(0), "company_id", "Company_ID")
                    ' Guids from the links are compared ignoring case, and blank ones are dropped.
                    ownedCompanyGuids = connectionRows.Select(Function(row) ReadText(row, "company_id", "Company_ID")) _
                                                      .Where(Function(value) Not String.IsNullOrWhiteSpace(value)) _
                                                      .ToHashSet(StringComparer.OrdinalIgnoreCase)
                    ' Ownership needs a company row whose numeric id equals the order's company_id
                    ' and whose guid is in the set above; only the user's linked companies are read.
                    If Not companyRows.Any(Function(company) IsOwnedCompany(company, companyId, ownedCompanyGuids)) Then
                        Return OrderActionResult.Failed("Корисникот нема owner-пристап до ресторанот на оваа нарачка.")
                    End If

                    ' Normalized the same way as targetStatus, so both the equality test and the
                    ' transition test ignore case and surrounding spaces.
                    currentStatus = (ReadText(orderRows(0), "status", "Status")).Trim().ToLowerInvariant()
                End Using
                ' This check comes before the transition check, so repeating an action (for
                ' example, rejecting an order that is already rejected) is reported as done rather
                ' than as an invalid move. Nothing is written, so a stored rejection reason stays
                ' unchanged.
                If currentStatus = targetStatus Then
                    Return OrderActionResult.Succeeded("Нарачката веќе го има избраниот статус.", True, targetStatus)
                End If
                If Not IsAllowedTransition(currentStatus, targetStatus) Then
                    Return OrderActionResult.Failed($"Нарачката не може да премине од {currentStatus} во {targetStatus}.")
                End If
                ' Only status is written, plus rejection_reason when rejecting; other moves leave
                ' any stored reason as it is.
                Dim fields = New List(Of Object) From {
                    New With {.Column = "status", .Value = targetStatus}
                }
                If targetStatus = "rejected" Then
                    fields.Add(New With {.Column = "rejection_reason", .Value = reason})
                End If

                ' Operation_Type 4 is the update form, addressed by the order's id and given
                ' column/value pairs.
                Using updateDocument = Await CallAsync(connection,
                                                       New With {
                                                           .Username = login.Username,
                                                           .Password = login.Password,
                                                           .Operation_Type = 4,
                                                           .Update_Data = New With {
                                                               .Database = "01_x",
                                                               .Table = "brirorio_orders",
                                                               .ID = orderId,
                                                               .Columns = fields.ToArray()
                                                           }
                                                       })
                    If Not IsSuccessful(updateDocument.RootElement) Then
                        Return OrderActionResult.Failed(ReadMessage(updateDocument.RootElement, "BriroRio не ја прифати промената на статусот."))
                    End If
                End Using

                ' Reads the row back after the write, so a reply that claims success without
                ' changing the row still ends as a failure. An unsuccessful or empty read returns
                ' "", which also fails the comparison.
                Dim persistedStatus = Await ReadPersistedStatusAsync(connection, login, orderId)
                If Not String.Equals(persistedStatus, targetStatus, StringComparison.OrdinalIgnoreCase) Then
                    AppDebugLogger.Error($"Order {orderId} status verification failed. Expected '{targetStatus}', received '{persistedStatus}'.", Nothing)
                    Return OrderActionResult.Failed("Промената не беше потврдена од серверот. Освежи ја листата и обиди се повторно.")
                End If

                ' Reached only after the status is verified. Errors during release are logged
                ' inside ReleaseOrderLockAsync and do not change the result.
                Await ReleaseOrderLockAsync(connection, lockName)
                AppDebugLogger.Write($"Order {orderId} status changed from '{currentStatus}' to '{targetStatus}' by '{login.Username}'.", "INFO")
            End Using

            ' Passes False where the already-in-status path passes True, which distinguishes a
            ' real write from a no-op.
            Return OrderActionResult.Succeeded("Статусот на нарачката е успешно променет.", False, targetStatus)
        Catch ex As Exception
            AppDebugLogger.Error($"Order {orderId} status change failed.", ex)
            Return OrderActionResult.Failed("Неуспешна врска со BriroRio: " & ex.Message)
        Finally
            ' Runs on every path after WaitAsync, including each Return inside the Using block.
            lockGate.Release()
            ' A CurrentCount of 1 means no caller holds the gate. The key/value overload of
            ' TryRemove removes the entry only while the id still maps to this exact semaphore.
            If lockGate.CurrentCount = 1 Then OrderLocks.TryRemove(New KeyValuePair(Of Integer, SemaphoreSlim)(orderId, lockGate))
        End Try
    End Function

    ''' <summary>
    ''' GET_LOCK waits up to 10 seconds and returns 1 when the lock is acquired. Any other result,
    ''' or a Nothing result (treated as 0), gives False.
    ''' </summary>
    Private Shared Async Function AcquireOrderLockAsync(connection As MySqlConnection,
                                                        lockName As String) As Task(Of Boolean)
        Using command = connection.CreateCommand()
            command.CommandText = "SELECT GET_LOCK(@lockName, 10)"
            command.Parameters.AddWithValue("@lockName", lockName)
            Dim result = Await command.ExecuteScalarAsync()
            Return Convert.ToInt32(If(result, 0), CultureInfo.InvariantCulture) = 1
        End Using
    End Function

    ''' <summary>
    ''' Errors are logged and swallowed, so a status change that is already verified is still
    ''' reported as successful.
    ''' </summary>
    Private Shared Async Function ReleaseOrderLockAsync(connection As MySqlConnection,
                                                        lockName As String) As Task
        Try
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT RELEASE_LOCK(@lockName)"
                command.Parameters.AddWithValue("@lockName", lockName)
                Await command.ExecuteScalarAsync()
            End Using
        Catch ex As Exception
            AppDebugLogger.Error("Could not release the BriroRio order lock.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same read form as the verification call but asks only for the order table, so its
    ''' rows are at index 0.
    ''' </summary>
    Private Shared Async Function ReadPersistedStatusAsync(connection As MySqlConnection,
                                                           login As ServiceUserLogin,
                                                           orderId As Integer) As Task(Of String)
        Using document = Await CallAsync(connection,
                                         New With {
                                             .Username = login.Username,
                                             .Password = login.Password,
                                             .Operation_Type = 2,
                                             .Tables_To_Read = New Object() {
                                                 New With {
                                                     .Database_Name = "01_x",
                                                     .Table_Name = "brirorio_orders",
                                                     .Filter = $"id = {orderId}",
                                                     .Order = "id DESC",
                                                     .Limit = "1"
                                                 }
                                             }
                                         })
            ' Returns "" instead of throwing, so the caller treats the change as unconfirmed.
            If Not IsSuccessful(document.RootElement) Then Return ""
            Dim rows = TableRows(document.RootElement, 0)
            If rows.Count = 0 Then Return ""
            Return (ReadText(rows(0), "status", "Status")).Trim().ToLowerInvariant()
        End Using
    End Function

    Private Shared Async Function CallAsync(connection As MySqlConnection,
                                             payload As Object) As Task(Of Text.Json.JsonDocument)
        Using command = connection.CreateCommand()
            command.CommandText = "get_data"
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.Add("@data_in", MySqlDbType.JSON).Value = Text.Json.JsonSerializer.Serialize(payload)
            Dim dataOut As New MySqlParameter("@data_out", MySqlDbType.JSON) With {
                .Direction = ParameterDirection.Output
            }
            command.Parameters.Add(dataOut)
            ' The output parameter's value is only available after the procedure has finished
            ' executing.
            Await command.ExecuteNonQueryAsync()
            Dim dataText = Convert.ToString(dataOut.Value)
            ' A null or blank reply is parsed as "{}", which IsSuccessful then reports as failure.
            Return Text.Json.JsonDocument.Parse(If(String.IsNullOrWhiteSpace(dataText), "{}", dataText))
        End Using
    End Function
End Class
