' Reads an order feed JSON file written by a Windows service and turns its orders into
' notifications. It also works out which of them the current Windows user has not been shown yet.
' PollAsync loads the active configured users, TryLoadServiceFeed checks the feed for freshness
' and a matching user set, and ApplySeen compares the orders against a per-user seen-state file.
' ApplySeen holds an in-process lock and a named mutex while it loads, updates, prunes and saves
' that state. The first orders seen for a user, and the first service health events, are recorded
' as a baseline without being reported. All work is synchronous, and the returned Task is already
' completed.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports RootWindowsService.Configuration
Public NotInheritable Class OrderPollingService
    ''' <summary>
    ''' Once expired entries are removed, only this many order keys are kept, and they are the ones
    ''' with the most recent last-seen times.
    ''' </summary>
    Private Const MaximumSeenOrders As Integer = 5000
    ''' <summary>
    ''' Orders past this position in the feed are ignored on each poll.
    ''' </summary>
    Private Const MaximumFeedOrders As Integer = 500
    ''' <summary>
    ''' StateGate serialises ApplySeen across threads of this process. The named mutex below extends
    ''' that to other processes in the same session, because of the Local\ namespace.
    ''' </summary>
    Private Shared ReadOnly StateGate As New Object()
    Private Shared ReadOnly StateMutex As New Mutex(False, "Local\root.Notifier.SeenOrders.v1")
    ''' <summary>
    ''' The seen state is stored per Windows user under LocalApplicationData, while the feed is
    ''' shared under CommonApplicationData.
    ''' </summary>
    Private Shared ReadOnly StatePath As String =
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "root", "Notifier", "seen-orders.json")

    ''' <summary>
    ''' The constructor is private because only shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' If there is no active user with a non-blank username, an empty PollResult is returned at
    ''' once and neither the feed nor the seen state is touched.
    ''' </summary>
    Public Shared Function PollAsync(preferences As NotifierPreferences) As Task(Of PollResult)
        Dim users = EncryptedServiceUserStore.Load(Nothing, DataProtectionScope.LocalMachine).
            Where(Function(user) user.IsActive AndAlso Not String.IsNullOrWhiteSpace(user.Username)).
            ToList()
        If users.Count = 0 Then
            Return Task.FromResult(New PollResult())
        End If

        Dim feedError = ""
        Dim isSynchronizing = False
        ' feedError and isSynchronizing are assigned by reference, and only on the failure paths
        ' of TryLoadServiceFeed.
        Dim feedResult = TryLoadServiceFeed(users.Select(Function(user) user.Username), feedError, isSynchronizing)
        ' When the feed fails, the fallback result still goes through ApplySeen, so service health
        ' messages are gathered even while no orders are available.
        If feedResult Is Nothing Then
            feedResult = New PollResult() With {
                .UserCount = users.Count,
                .IsFeedAvailable = False,
                .IsFeedSynchronizing = isSynchronizing,
                .FeedError = feedError
            }
        End If

        Return Task.FromResult(ApplySeen(feedResult))
    End Function

    ''' <summary>
    ''' On every failure this returns Nothing and sets errorMessage. isSynchronizing becomes True
    ''' only when the feed's user set differs from the expected one.
    ''' </summary>
    Private Shared Function TryLoadServiceFeed(expectedUsers As IEnumerable(Of String),
                                               ByRef errorMessage As String,
                                               ByRef isSynchronizing As Boolean) As PollResult
        Dim path = IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "root",
            "WindowsService",
            "orders-feed.json")
        Try
            If Not IO.File.Exists(path) Then
                errorMessage = "The Windows service has not created an order feed yet."
                Return Nothing
            End If
            ' Staleness is judged by the file's last write time. A feed last written 61 seconds
            ' ago counts as unavailable, and one written 59 seconds ago is read.
            If DateTime.UtcNow - IO.File.GetLastWriteTimeUtc(path) > TimeSpan.FromSeconds(60) Then
                errorMessage = "The order feed is stale. The Windows service or the BriroRio connection is offline."
                Return Nothing
            End If

            Dim options As New JsonSerializerOptions() With {
                .PropertyNameCaseInsensitive = True
            }
            Dim feed = JsonSerializer.Deserialize(Of ServiceFeed)(IO.File.ReadAllText(path), options)
            If feed Is Nothing Then
                errorMessage = "The order feed is empty or invalid."
                Return Nothing
            End If
            ' The comparison ignores case, order and duplicates, so {"Ann","bob"} matches
            ' {"BOB","ann","ann"}.
            Dim expected = expectedUsers.ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim feedUsers = feed.Users.ToHashSet(StringComparer.OrdinalIgnoreCase)
            If Not expected.SetEquals(feedUsers) Then
                isSynchronizing = True
                errorMessage = "The order feed belongs to a different configured user set."
                Return Nothing
            End If

            ' UserCount is taken from the feed, not from the locally loaded user list.
            Dim result As New PollResult() With {
                .UserCount = feed.UserCount,
                .IsFeedAvailable = True,
                .Users = feed.Users.ToList()
            }
            For Each serviceOrder In feed.Orders.Take(MaximumFeedOrders)
                Dim items = serviceOrder.Items.Select(Function(entry) New OrderItemNotification() With {
                    .Name = entry.Name,
                    .Quantity = entry.Quantity,
                    .Note = entry.Note,
                    .Price = entry.Price
                }).ToList()
                ' A blank feed total falls back to CalculateTotal over the items, and an ItemCount
                ' of zero or less falls back to the item count. RawJson gives OrderKey something
                ' to hash when Id is blank.
                result.Orders.Add(New OrderNotification() With {
                    .Id = serviceOrder.Id,
                    .Title = serviceOrder.Title,
                    .Customer = serviceOrder.Customer,
                    .Company = serviceOrder.Company,
                    .CompanyId = serviceOrder.CompanyId,
                    .CompanyDatabase = serviceOrder.CompanyDatabase,
                    .Address = serviceOrder.Address,
                    .Phone = serviceOrder.Phone,
                    .Note = serviceOrder.Note,
                    .Items = items,
                    .Total = If(String.IsNullOrWhiteSpace(serviceOrder.Total), CalculateTotal(items), serviceOrder.Total),
                    .Status = serviceOrder.Status,
                    .ItemCount = If(serviceOrder.ItemCount > 0, serviceOrder.ItemCount, items.Count),
                    .Username = serviceOrder.Username,
                    .CreatedAt = FormatDate(serviceOrder.CreatedAt),
                    .IsAutoAccepted = serviceOrder.IsAutoAccepted,
                    .RawJson = JsonSerializer.Serialize(serviceOrder)
                })
            Next

            ' At this point every order counts as new. ApplySeen later replaces this list with
            ' only the orders that have not been seen.
            result.NewOrders = result.Orders.ToList()
            Return result
        Catch ex As Exception
            ' Any exception, whether from IO or from JSON parsing, is logged and turned into a
            ' Nothing result with the message attached.
            errorMessage = "The order feed could not be read: " & ex.Message
            AppDebugLogger.Error("Order feed read failed.", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each parsed price is multiplied by its quantity, using invariant-culture parsing. An
    ''' unparsable quantity counts as 1, and an item with an unparsable price is skipped. Items
    ''' ("2","3.5") and ("x","1.25") give 7 + 1.25 = "8.25", and a sum of 10 formats as "10". The
    ''' result is "" when no price parsed.
    ''' </summary>
    Private Shared Function CalculateTotal(items As IEnumerable(Of OrderItemNotification)) As String
        Dim total As Decimal
        Dim hasPrice = False
        For Each item In items
            Dim quantity As Decimal
            If Not Decimal.TryParse(item.Quantity, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, quantity) Then
                quantity = 1D
            End If
            Dim price As Decimal
            If Decimal.TryParse(item.Price, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, price) Then
                total += quantity * price
                hasPrice = True
            End If
        Next

        If Not hasPrice Then
            Return ""
        End If
        Return total.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Decides which orders are new, updates the seen state and saves it only when something
    ''' changed. The Using block releases the mutex before the SyncLock exits.
    ''' </summary>
    Private Shared Function ApplySeen(result As PollResult) As PollResult
        SyncLock StateGate
        Using EnterSeenStateLock()
            Dim state = LoadSeen()
            Dim changed = False
            Dim now = DateTimeOffset.UtcNow
            Dim newOrders As New List(Of OrderNotification)()
            ' These are the users that have at least one order in this feed, compared without
            ' regard to case.
            Dim usersWithOrders = result.Orders.
                Select(Function(order) order.Username).
                Where(Function(user) Not String.IsNullOrWhiteSpace(user)).
                ToHashSet(StringComparer.OrdinalIgnoreCase)
            ' A user with no orders gets a baseline marker now. Their first later orders are then
            ' reported as new instead of being silently absorbed as a baseline.
            For Each user In result.Users.
                    Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                    ToHashSet(StringComparer.OrdinalIgnoreCase)
                If usersWithOrders.Contains(user) Then
                    Continue For
                End If
                Dim userKey = "history-baseline:v3:" & user
                If state.Baselines.Add(userKey) Then changed = True
            Next

            For Each group In result.Orders.GroupBy(Function(order) order.Username, StringComparer.OrdinalIgnoreCase)
                Dim baselineKey = "history-baseline:v3:" & group.Key
                ' The first time a user's orders are seen, all of them are stored as seen and none
                ' are reported. Existing history therefore never produces notifications.
                If Not state.Baselines.Contains(baselineKey) Then
                    For Each order In group
                        state.OrderKeys(OrderKey(order)) = now
                    Next
                    state.Baselines.Add(baselineKey)
                    changed = True
                    Continue For
                End If

                ' With a baseline in place, each key not yet stored is new. Every key present in
                ' the feed gets its timestamp refreshed, which keeps it clear of the 90-day expiry
                ' while it stays in the feed.
                For Each order In group
                    Dim key = OrderKey(order)
                    If Not state.OrderKeys.ContainsKey(key) Then
                        newOrders.Add(order)
                        changed = True
                    End If
                    state.OrderKeys(key) = now
                Next
            Next

            result.NewOrders = newOrders
            ' The calls sit on the left of OrElse, so health messages and pruning always run, even
            ' when changed is already True.
            changed = LoadNewServiceMessages(result, state) OrElse changed
            changed = PruneSeenState(state, now) OrElse changed
            If changed Then
                SaveSeen(state)
            End If
            Return result
        End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits up to 10 seconds. An AbandonedMutexException still gives ownership, because the
    ''' previous owner exited without releasing, so it counts as acquired. A timeout throws out of
    ''' ApplySeen and PollAsync.
    ''' </summary>
    Private Shared Function EnterSeenStateLock() As IDisposable
        Dim acquired = False
        Try
            acquired = StateMutex.WaitOne(TimeSpan.FromSeconds(10))
        Catch ex As AbandonedMutexException
            acquired = True
            AppDebugLogger.Error("The seen-order state lock was recovered after an interrupted process.", ex)
        End Try

        If Not acquired Then
            Throw New TimeoutException("The seen-order state is currently in use by another Notifier instance.")
        End If

        ' A Mutex must be released by the thread that acquired it. This works here because
        ' ApplySeen disposes the releaser synchronously on the same thread.
        Return New MutexReleaser(StateMutex)
    End Function

    ''' <summary>
    ''' The key is built from the username and the order Id. When Id is blank, the SHA-256 hex of
    ''' the serialized order is used instead, so any change to that order's content produces a new
    ''' key.
    ''' </summary>
    Private Shared Function OrderKey(order As OrderNotification) As String
        Dim orderIdentity = If(String.IsNullOrWhiteSpace(order.Id), HashSha256(order.RawJson), order.Id)
        Return "history:v2:" & order.Username & ":" & orderIdentity
    End Function

    ''' <summary>
    ''' Parses with the current culture and formats the local time as dd.MM.yyyy HH:mm. Unparsable
    ''' input, including an empty string, is returned unchanged.
    ''' </summary>
    Private Shared Function FormatDate(value As String) As String
        Dim parsed As DateTimeOffset
        If DateTimeOffset.TryParse(value, parsed) Then
            Return parsed.LocalDateTime.ToString("dd.MM.yyyy HH:mm")
        End If
        Return value
    End Function

    Private Shared Function HashSha256(value As String) As String
        Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(value)))
    End Function

    ''' <summary>
    ''' Two file formats are accepted: a plain JSON array of keys and the SeenState object. If the
    ''' file is missing or any error occurs, an empty state is returned. Every user is then
    ''' baselined again, so the current orders are not reported.
    ''' </summary>
    Private Shared Function LoadSeen() As SeenState
        Try
            If IO.File.Exists(StatePath) Then
                Dim json = IO.File.ReadAllText(StatePath)
                Using document = JsonDocument.Parse(json)
                    If document.RootElement.ValueKind = JsonValueKind.Array Then
                        Dim legacy = JsonSerializer.Deserialize(Of HashSet(Of String))(json)
                        If legacy Is Nothing Then Return New SeenState()

                        Dim state As New SeenState()
                        For Each key In legacy
                            ' In the array format, baseline entries are renamed from v2 to v3.
                            ' Every other key is stamped with the current time, which restarts its
                            ' 90-day expiry.
                            If key.StartsWith("history-baseline:", StringComparison.OrdinalIgnoreCase) Then
                                state.Baselines.Add(key.Replace("history-baseline:v2:", "history-baseline:v3:"))
                            Else
                                state.OrderKeys(key) = DateTimeOffset.UtcNow
                            End If
                        Next
                        Return state
                    End If

                    Dim loaded = JsonSerializer.Deserialize(Of SeenState)(json)
                    If loaded IsNot Nothing Then
                        ' The collections are rebuilt so that lookups ignore case, whatever
                        ' comparer the deserializer gave them.
                        loaded.NormalizeComparers()
                        Return loaded
                    End If
                End Using
            End If
        Catch ex As Exception
            AppDebugLogger.Error("Seen-order state could not be loaded.", ex)
        End Try
        Return New SeenState()
    End Function

    ''' <summary>
    ''' The state is written to a uniquely named temporary file and then moved over the target with
    ''' overwrite. A reader therefore never sees a half-written state file.
    ''' </summary>
    Private Shared Sub SaveSeen(state As SeenState)
        Dim directory = IO.Path.GetDirectoryName(StatePath)
        If directory IsNot Nothing Then
            IO.Directory.CreateDirectory(directory)
        End If

        Dim tempPath = StatePath & ".tmp-" & Guid.NewGuid().ToString("N")
        IO.File.WriteAllText(tempPath, JsonSerializer.Serialize(state))
        IO.File.Move(tempPath, StatePath, True)
    End Sub

    ''' <summary>
    ''' Releases the mutex it was given exactly once. Interlocked.Exchange clears the field, so a
    ''' second Dispose does nothing.
    ''' </summary>
    Private NotInheritable Class MutexReleaser
        Implements IDisposable

        Private _mutex As Mutex

        Public Sub New(ownedMutex As Mutex)
            _mutex = ownedMutex
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim heldMutex = Interlocked.Exchange(_mutex, Nothing)
            If heldMutex IsNot Nothing Then
                heldMutex.ReleaseMutex()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Returns True when the state changed. On the first run it records the current occurrence
    ''' counts of all health events and reports none of them. Later, an event is reported only if
    ''' its count has grown, in order of last occurrence: a stored count of 3 against a current
    ''' count of 5 gives one message and stores 5. Errors are logged, and the messages added so far
    ''' are kept.
    ''' </summary>
    Private Shared Function LoadNewServiceMessages(result As PollResult, state As SeenState) As Boolean
        Dim changed = False

        Try
            Dim health = ServiceHealthStore.Load(Nothing)
            If Not state.HealthBaselineCreated Then
                ' Start the event history at the time the first interactive
                ' notifier connects, matching the accepted-order baseline.
                For Each entry In health.Events
                    state.ServiceEventOccurrences(entry.Id) = entry.OccurrenceCount
                Next
                state.HealthBaselineCreated = True
                Return True
            End If

            For Each entry In health.Events.OrderBy(Function(item) item.LastOccurredAt)
                Dim previousCount = state.ServiceEventOccurrences.GetValueOrDefault(entry.Id, 0)
                If entry.OccurrenceCount <= previousCount Then Continue For

                result.SystemMessages.Add(New ServiceSystemMessage() With {
                    .Id = entry.Id,
                    .Level = entry.Level.ToString(),
                    .Code = entry.Code,
                    .Message = entry.Message,
                    .TechnicalDetails = entry.TechnicalDetails,
                    .OccurrenceCount = entry.OccurrenceCount,
                    .OccurredAt = entry.LastOccurredAt
                })
                state.ServiceEventOccurrences(entry.Id) = entry.OccurrenceCount
                changed = True
            Next
        Catch ex As Exception
            AppDebugLogger.Error("Service health messages could not be read.", ex)
        End Try

        Return changed
    End Function

    ''' <summary>
    ''' First, order keys last seen more than 90 days ago are removed. If more than 5000 remain,
    ''' only the 5000 newest are kept. Event counts are trimmed only above 250 entries, and then
    ''' only ids no longer present in the health store are dropped.
    ''' </summary>
    Private Shared Function PruneSeenState(state As SeenState, now As DateTimeOffset) As Boolean
        Dim changed = False
        Dim cutoff = now.AddDays(-90)
        For Each expiredKey In state.OrderKeys.
                Where(Function(pair) pair.Value < cutoff).
                Select(Function(pair) pair.Key).
                ToList()
            state.OrderKeys.Remove(expiredKey)
            changed = True
        Next

        If state.OrderKeys.Count > MaximumSeenOrders Then
            For Each staleKey In state.OrderKeys.
                    OrderByDescending(Function(pair) pair.Value).
                    Skip(MaximumSeenOrders).
                    Select(Function(pair) pair.Key).
                    ToList()
                state.OrderKeys.Remove(staleKey)
                changed = True
            Next
        End If

        If state.ServiceEventOccurrences.Count > 250 Then
            Dim existing = ServiceHealthStore.Load(Nothing).Events.Select(Function(item) item.Id).
                ToHashSet(StringComparer.OrdinalIgnoreCase)
            For Each staleId In state.ServiceEventOccurrences.Keys.
                    Where(Function(id) Not existing.Contains(id)).
                    ToList()
                state.ServiceEventOccurrences.Remove(staleId)
                changed = True
            Next
        End If

        Return changed
    End Function

    ''' <summary>
    ''' Describes the shape of the feed file. SchemaVersion and GeneratedAt are deserialized but
    ''' never checked here.
    ''' </summary>
    Private Class ServiceFeed
        Public Property SchemaVersion As Integer
        Public Property GeneratedAt As DateTimeOffset
        Public Property UserCount As Integer
        Public Property Users As New List(Of String)()
        Public Property Orders As New List(Of ServiceFeedOrder)()
    End Class

    ''' <summary>
    ''' Persisted as JSON in StatePath. All of its collections compare keys without regard to case.
    ''' </summary>
    Public Class SeenState
        Public Property OrderKeys As Dictionary(Of String, DateTimeOffset) =
            New Dictionary(Of String, DateTimeOffset)(StringComparer.OrdinalIgnoreCase)
        Public Property Baselines As HashSet(Of String) =
            New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property ServiceEventOccurrences As Dictionary(Of String, Integer) =
            New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public Property HealthBaselineCreated As Boolean

        Public Sub NormalizeComparers()
            OrderKeys = New Dictionary(Of String, DateTimeOffset)(OrderKeys, StringComparer.OrdinalIgnoreCase)
            Baselines = New HashSet(Of String)(Baselines, StringComparer.OrdinalIgnoreCase)
            ServiceEventOccurrences = New Dictionary(Of String, Integer)(
                ServiceEventOccurrences,
                StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    ''' <summary>
    ''' Most fields are strings defaulting to "", so members missing from the feed JSON stay empty
    ''' instead of Nothing.
    ''' </summary>
    Private Class ServiceFeedOrder
        Public Property Id As String = ""
        Public Property Title As String = ""
        Public Property Customer As String = ""
        Public Property Company As String = ""
        Public Property CompanyId As Integer
        Public Property CompanyDatabase As String = ""
        Public Property Address As String = ""
        Public Property Phone As String = ""
        Public Property Note As String = ""
        Public Property Items As New List(Of ServiceFeedOrderItem)()
        Public Property Total As String = ""
        Public Property Status As String = ""
        Public Property ItemCount As Integer
        Public Property Username As String = ""
        Public Property CreatedAt As String = ""
        Public Property IsAutoAccepted As Boolean
    End Class

    ''' <summary>
    ''' Quantity and Price stay as text, and CalculateTotal parses them.
    ''' </summary>
    Private Class ServiceFeedOrderItem
        Public Property Name As String = ""
        Public Property Quantity As String = ""
        Public Property Note As String = ""
        Public Property Price As String = ""
    End Class
End Class
