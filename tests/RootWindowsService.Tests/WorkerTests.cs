using System.Text.Json;
using Microsoft.Extensions.Logging.Abstractions;
using RootWindowsService.Configuration;
using RootWindowsService.Service;

namespace RootWindowsService.Tests;

/// <summary>
/// Service passes through the Worker itself against the BriroRio stand-in, on the machine-wide files.
/// </summary>
public sealed class WorkerTests
{
    private static readonly string FeedPath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "root", "WindowsService", "orders-feed.json");

    private static async Task<(JsonElement Feed, ServiceHealthDocument Health)> RunPassAsync(params ServiceUserLogin[] users)
    {
        EncryptedMySqlSettingsStore.Save(BriroRioData.Settings);
        EncryptedServiceUserStore.Save(users);
        var started = DateTimeOffset.UtcNow;
        using var worker = new Worker(NullLogger<Worker>.Instance);
        await worker.StartAsync(CancellationToken.None);
        try
        {
            for (var attempt = 0; attempt < 300; attempt++)
            {
                await Task.Delay(100);
                if (!File.Exists(FeedPath))
                {
                    continue;
                }

                using var feed = JsonDocument.Parse(File.ReadAllText(FeedPath));
                var health = ServiceHealthStore.Load();
                if (feed.RootElement.GetProperty("GeneratedAt").GetDateTimeOffset() >= started
                    && health.UpdatedAt >= feed.RootElement.GetProperty("GeneratedAt").GetDateTimeOffset())
                {
                    return (feed.RootElement.Clone(), health);
                }
            }

            throw new TimeoutException("The worker wrote no feed.");
        }
        finally
        {
            await worker.StopAsync(CancellationToken.None);
        }
    }

    private static JsonElement Order(JsonElement feed, int id) =>
        feed.GetProperty("Orders").EnumerateArray().Single(order => order.GetProperty("Id").GetString() == id.ToString());

    private static string Text(JsonElement element, string name) => element.GetProperty(name).ToString();

    [Fact]
    public async Task PassWritesTheUsersOrdersWithItemsNamesAndTotals()
    {
        var (owner, ownerId) = await BriroRioData.UserAsync("Ана", "Петрова");
        var companyId = await BriroRioData.CompanyAsync(ownerId, "Пица Место");
        var orderId = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = companyId, user_id = ownerId, status = "new", address = "Улица 1", phone = "070111222" });
        await BriroRioData.InsertAsync("cart", new { client_id = companyId, order_id = orderId, database = "db1", article_id = 7, article_name = "Маргарита", unit_price = 300m, quantity = 2m, note = "без лук" });

        var (feed, health) = await RunPassAsync(owner);

        Assert.Equal([owner.Username], feed.GetProperty("Users").EnumerateArray().Select(user => user.GetString()));
        var order = Assert.Single(feed.GetProperty("Orders").EnumerateArray());
        Assert.Equal(
            [orderId.ToString(), "Ана Петрова", "Пица Место", "Улица 1", "070111222", "new", "600", owner.Username, "False"],
            new[] { "Id", "Customer", "Company", "Address", "Phone", "Status", "Total", "Username", "IsAutoAccepted" }.Select(name => Text(order, name)));
        var item = Assert.Single(order.GetProperty("Items").EnumerateArray());
        Assert.Equal(["Маргарита", "2", "без лук", "300"], new[] { "Name", "Quantity", "Note", "Price" }.Select(name => Text(item, name)));
        Assert.Equal("Healthy", health.State);
    }

    [Fact]
    public async Task FeedHoldsOnlyOwnedCompaniesNewestFirstHoweverOldTheCompany()
    {
        var (owner, ownerId) = await BriroRioData.UserAsync("Ана", "");
        var (_, strangerId) = await BriroRioData.UserAsync("Марко", "");
        var first = await BriroRioData.CompanyAsync(ownerId, "Прва");
        var earliest = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = first, status = "new" });
        for (var index = 0; index < 300; index++)
        {
            await BriroRioData.InsertAsync("companies", new { guid = Guid.NewGuid().ToString(), short_name = "Друга" });
        }

        var owned = await BriroRioData.CompanyAsync(ownerId, "Своја");
        var unapproved = await BriroRioData.CompanyAsync(ownerId, "Неодобрена", approved: false);
        var foreign = await BriroRioData.CompanyAsync(strangerId, "Туѓа");
        var older = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = owned, status = "new" });
        await BriroRioData.InsertAsync("brirorio_orders", new { company_id = unapproved, status = "new" });
        await BriroRioData.InsertAsync("brirorio_orders", new { company_id = foreign, status = "new" });
        var newer = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = owned, status = "new" });

        var (feed, _) = await RunPassAsync(owner);

        Assert.Equal([newer.ToString(), older.ToString(), earliest.ToString()], feed.GetProperty("Orders").EnumerateArray().Select(order => Text(order, "Id")));
    }

    [Fact]
    public async Task ItemsPreferTheCartSnapshotThenTheArticleAndTotalsPreferTheStoredOne()
    {
        var (owner, ownerId) = await BriroRioData.UserAsync("Ана", "");
        var companyId = await BriroRioData.CompanyAsync(ownerId, "Пица");
        var articleBase = "base-" + Guid.NewGuid().ToString("N")[..8];
        await BriroRioData.InsertAsync("brirorio_articles", new { @base = articleBase, article_id = 1, name = "Стара Капричиоза", price_out = 350m });
        await BriroRioData.InsertAsync("brirorio_articles", new { @base = articleBase, article_id = 1, name = "Капричиоза", price_out = 400m });
        var computed = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = companyId, status = "new" });
        await BriroRioData.InsertAsync("cart", new { client_id = companyId, order_id = computed, database = articleBase, article_id = 1, quantity = 1m });
        await BriroRioData.InsertAsync("cart", new { client_id = companyId, order_id = computed, database = articleBase, article_id = 1, article_name = "Мала Капричиоза", quantity = 2m });
        await BriroRioData.InsertAsync("cart", new { client_id = companyId, order_id = computed, database = articleBase, article_id = 99, quantity = 1m });
        var stored = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = companyId, status = "new", total = 999m });
        await BriroRioData.InsertAsync("cart", new { client_id = companyId, order_id = stored, database = articleBase, article_id = 1, article_name = "Пица", unit_price = 100m, quantity = 1m });

        var (feed, _) = await RunPassAsync(owner);

        var items = Order(feed, computed).GetProperty("Items").EnumerateArray()
            .Select(item => (Text(item, "Name"), Text(item, "Price"))).OrderBy(item => item.Item1).ToList();
        Assert.Equal([("Артикл #99", ""), ("Капричиоза", "400"), ("Мала Капричиоза", "400")], items);
        Assert.Equal("1200", Text(Order(feed, computed), "Total"));
        Assert.Equal("999", Text(Order(feed, stored), "Total"));
    }

    [Fact]
    public async Task AutoAcceptFlagOfTheOrderWinsOverTheCompanyRule()
    {
        var (owner, ownerId) = await BriroRioData.UserAsync("Ана", "");
        var autoCompany = await BriroRioData.CompanyAsync(ownerId, "Авто", autoAccept: true);
        var manualCompany = await BriroRioData.CompanyAsync(ownerId, "Рачно");
        var preparing = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = autoCompany, status = "preparing" });
        var fresh = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = autoCompany, status = "new" });
        var flaggedOff = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = autoCompany, status = "preparing", is_auto_accepted = 0 });
        var flaggedOn = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = manualCompany, status = "new", is_auto_accepted = 1 });
        var manual = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = manualCompany, status = "preparing" });

        var (feed, _) = await RunPassAsync(owner);

        Assert.Equal(
            [true, false, false, true, false],
            new[] { preparing, fresh, flaggedOff, flaggedOn, manual }.Select(id => Order(feed, id).GetProperty("IsAutoAccepted").GetBoolean()));
    }

    [Fact]
    public async Task FailingUserIsReportedWhileTheOtherUsersOrdersReachTheFeed()
    {
        var (good, goodId) = await BriroRioData.UserAsync("Ана", "");
        var (bad, _) = await BriroRioData.UserAsync("Марко", "");
        var companyId = await BriroRioData.CompanyAsync(goodId, "Пица");
        var orderId = await BriroRioData.InsertAsync("brirorio_orders", new { company_id = companyId, status = "new" });
        bad.Password = "wrong";

        var (feed, health) = await RunPassAsync(good, bad);

        Assert.Equal(orderId.ToString(), Text(Assert.Single(feed.GetProperty("Orders").EnumerateArray()), "Id"));
        Assert.Equal(["USER_ORDER_POLL_FAILED", "PARTIAL_USER_POLL"], health.Events.TakeLast(2).Select(item => item.Code));
        Assert.Equal("Warning", health.State);
        Assert.Contains(bad.Username, health.CurrentMessage);
    }

    [Fact]
    public async Task NoActiveUserWritesAnEmptyFeedAndWarns()
    {
        var (inactive, _) = await BriroRioData.UserAsync("Ана", "");
        inactive.IsActive = false;

        var (feed, health) = await RunPassAsync(inactive);

        Assert.Empty(feed.GetProperty("Orders").EnumerateArray());
        Assert.Equal("NO_ACTIVE_USERS", health.Events[^1].Code);
    }
}
