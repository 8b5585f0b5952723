Imports System.IO
Imports System.Text.Json

''' <summary>
''' OrderPollingService over a feed and health file written as the service writes them.
''' </summary>
Public Class PollingTests
    ''' <summary>
    ''' The tests write the machine-wide feed file itself, which is one reason they run one at a
    ''' time.
    ''' </summary>
    Private Shared ReadOnly FeedPath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "root", "WindowsService", "orders-feed.json")

    ''' <summary>
    ''' Replaces the whole user store with one fresh user, who is then the one the feed must be made
    ''' for.
    ''' </summary>
    Private Shared Function ActiveUser() As String
        Dim username = "u" & Guid.NewGuid().ToString("N").Substring(0, 12)
        EncryptedServiceUserStore.Save({New ServiceUserLogin() With {.Username = username, .Password = "pw"}})
        Return username
    End Function

    ''' <summary>
    ''' Every order belongs to users(0), has status "new" and one item of quantity 1 priced 300;
    ''' Users and UserCount tell which users the feed was made for.
    ''' </summary>
    Private Shared Sub WriteFeed(users As String(), ParamArray orderIds As String())
        Directory.CreateDirectory(Path.GetDirectoryName(FeedPath))
        Dim orders = orderIds.Select(Function(id) New With {
            .Id = id, .Username = users(0), .Status = "new", .Total = "300",
            .Items = {New With {.Name = "Пица", .Quantity = "1", .Note = "", .Price = "300"}}}).ToArray()
        File.WriteAllText(FeedPath, JsonSerializer.Serialize(New With {
            .SchemaVersion = 2, .GeneratedAt = DateTimeOffset.UtcNow, .UserCount = users.Length, .Users = users, .Orders = orders}))
    End Sub

    Private Shared Function PollAsync() As Task(Of PollResult)
        ' Default preferences, as a first start would have them.
        Return OrderPollingService.PollAsync(New NotifierPreferences())
    End Function

    <Fact>
    Public Async Function FirstPollTakesTheBacklogAsSeenAndALaterOrderComesBackOnce() As Task
        Dim username = ActiveUser()
        WriteFeed({username}, "2", "1")
        ' The backlog "2", "1" is listed but not reported as new.
        Dim first = Await PollAsync()
        WriteFeed({username}, "3", "2", "1")
        ' Only "3" is new; the third poll reports nothing, since "3" is now seen.
        Dim second = Await PollAsync()
        Dim third = Await PollAsync()

        Assert.True(first.IsFeedAvailable, first.FeedError)
        Assert.Equal({"2", "1"}, first.Orders.Select(Function(order) order.Id))
        Assert.Empty(first.NewOrders)
        Assert.Equal("3", Assert.Single(second.NewOrders).Id)
        ' ItemsDisplay joins quantity, "×", name, "·" and price.
        Assert.Equal("1 × Пица · 300", second.NewOrders(0).ItemsDisplay)
        Assert.Empty(third.NewOrders)
    End Function

    <Fact>
    Public Async Function FeedOfAnotherUserSetIsSynchronizingAndAnOldFeedIsUnavailable() As Task
        Dim username = ActiveUser()
        WriteFeed({"someone-else"}, "1")
        Dim foreign = Await PollAsync()
        WriteFeed({username}, "1")
        ' A write time 90 seconds back makes the feed stale: neither available nor synchronizing.
        File.SetLastWriteTimeUtc(FeedPath, DateTime.UtcNow.AddSeconds(-90))
        Dim stale = Await PollAsync()

        Assert.False(foreign.IsFeedAvailable)
        Assert.True(foreign.IsFeedSynchronizing)
        Assert.Empty(foreign.Orders)
        Assert.False(stale.IsFeedAvailable OrElse stale.IsFeedSynchronizing)
        Assert.Contains("stale", stale.FeedError)
    End Function

    <Fact>
    Public Async Function NewHealthEventAndARiseInItsCountComeBackOnce() As Task
        WriteFeed({ActiveUser()})
        ' Polled once before reporting, so the report is the only change between polls.
        Await PollAsync()
        ' A unique code, so events from earlier runs do not match.
        Dim code = "TEST_" & Guid.NewGuid().ToString("N")

        ServiceHealthStore.Report(ServiceMessageLevel.Warning, code, "Проверка")
        Dim first = Await PollAsync()
        ' A second report of the same code raises its count to 2, shown as "(x2)".
        ServiceHealthStore.Report(ServiceMessageLevel.Warning, code, "Проверка")
        Dim second = Await PollAsync()
        ' With no rise in the count, the event is not returned again.
        Dim third = Await PollAsync()

        Assert.Equal("Проверка", Assert.Single(first.SystemMessages, Function(message) message.Code = code).DisplayMessage)
        Assert.Equal("Проверка (x2)", Assert.Single(second.SystemMessages, Function(message) message.Code = code).DisplayMessage)
        Assert.DoesNotContain(third.SystemMessages, Function(message) message.Code = code)
    End Function
End Class
