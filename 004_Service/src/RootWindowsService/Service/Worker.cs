/*
 * Every 20 seconds, reads orders from a MySQL stored procedure for each active stored user and
 * writes them as one JSON feed file under the common application data folder. ExecuteAsync runs
 * the loop and reports failures to ServiceHealthStore. PollAsync loads users and connection
 * settings, opens one connection that all users share, merges each user's orders and writes the
 * feed through a temporary file. LoadOrdersAsync chains up to five get_data calls: login, owned
 * companies, cart and order rows, then article and operator lookups. Each call's results build the
 * filters for the next. Static helpers read rows tolerant of field-name casing and format numbers
 * with the invariant culture.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.Json;
using MySqlConnector;
using RootWindowsService.Configuration;

namespace RootWindowsService.Service;

public sealed class Worker : BackgroundService
{
    /// <summary>
    /// Single fixed feed location. Its directory is hardened once at startup and recreated, if
    /// missing, on every write.
    /// </summary>
    private static readonly string FeedPath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "root",
        "WindowsService",
        "orders-feed.json");
    private readonly ILogger<Worker> _logger;
    /// <summary>
    /// Caps the order rows requested per user, the list returned by LoadOrdersAsync and the merged
    /// feed.
    /// </summary>
    private const int FeedHistoryLimit = 500;

    public Worker(ILogger<Worker> logger)
    {
        _logger = logger;
    }

    /// <summary>
    /// Polls once immediately, then once per timer tick. A failed poll is logged and reported but
    /// never ends the loop. Cancellation inside a poll is swallowed only when stoppingToken itself
    /// fired.
    /// </summary>
    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        SecureFileAccess.HardenSharedDirectory(Path.GetDirectoryName(FeedPath)!);
        ServiceHealthStore.Report(
            ServiceMessageLevel.Information,
            "SERVICE_STARTED",
            "The Windows service started.");
        _logger.LogInformation("Order polling service started.");
        // Ticks are spaced from timer creation, not from the end of a poll. A poll longer than 20
        // seconds therefore makes the next wait return without a full pause, with missed ticks
        // coalesced.
        using var timer = new PeriodicTimer(TimeSpan.FromSeconds(20));
        while (!stoppingToken.IsCancellationRequested)
        {
            try { await PollAsync(stoppingToken); }
            catch (OperationCanceledException) when (stoppingToken.IsCancellationRequested) { }
            catch (Exception exception)
            {
                _logger.LogError(exception, "Order polling failed.");
                ServiceHealthStore.Report(
                    ServiceMessageLevel.Error,
                    "ORDER_POLL_FAILED",
                    UserMessage(exception),
                    exception.ToString());
            }
            // A cancelled stoppingToken makes this wait throw OperationCanceledException, which
            // ends ExecuteAsync. A false return only happens if the timer is disposed.
            if (!await timer.WaitForNextTickAsync(stoppingToken)) break;
        }
    }

    private async Task PollAsync(CancellationToken cancellationToken)
    {
        // Users without a username or password are dropped along with inactive ones, so they never
        // reach the login call.
        var users = EncryptedServiceUserStore.Load()
            .Where(user => user.IsActive && !string.IsNullOrWhiteSpace(user.Username) && !string.IsNullOrWhiteSpace(user.Password))
            .ToList();
        if (users.Count == 0)
        {
            // An empty feed is still written so orders from an earlier poll do not linger once no
            // user qualifies.
            await WriteFeedAsync(new FeedDocument(2, DateTimeOffset.UtcNow, 0, [], []), cancellationToken);
            ServiceHealthStore.Report(ServiceMessageLevel.Warning, "NO_ACTIVE_USERS", "No active BriroRio user is configured.");
            _logger.LogInformation("Order feed cleared because no BriroRio user is logged in.");
            return;
        }
        // Fall back to the default BriroRio connection settings when no encrypted settings have been
        // saved.
        var settings = EncryptedMySqlSettingsStore.Load() ?? MySqlLoginSettings.CreateDefaultBriroRio();
        // ConvertZeroDateTime turns MySQL zero dates into DateTime.MinValue instead of failing the
        // read.
        var builder = new MySqlConnectionStringBuilder
        {
            Server = settings.Server,
            Port = settings.Port,
            Database = settings.Database,
            UserID = settings.Username,
            Password = settings.Password,
            CharacterSet = "utf8mb4",
            ConvertZeroDateTime = true,
            ConnectionTimeout = 15
        };
        // Keys are "username:orderId" compared case-insensitively. The same order seen by two
        // users appears twice, while "ana:17" and "ANA:17" collapse into one entry.
        var orders = new Dictionary<string, FeedOrder>(StringComparer.OrdinalIgnoreCase);
        var failedUsers = new List<string>();
        // One connection serves every user in turn. If opening it fails, the exception reaches
        // ExecuteAsync and the previous feed file is left unchanged.
        await using var connection = new MySqlConnection(builder.ConnectionString);
        await connection.OpenAsync(cancellationToken);
        foreach (var user in users)
        {
            try
            {
                // A failure for one user is contained here, so the remaining users are still
                // polled and the failed user's orders are simply absent from this feed.
                foreach (var order in await LoadOrdersAsync(connection, user, cancellationToken))
                {
                    orders[$"{user.Username}:{order.Id}"] = order;
                }
            }
            catch (Exception exception)
            {
                failedUsers.Add(user.Username);
                _logger.LogError(exception, "Order polling failed for {Username}.", user.Username);
                ServiceHealthStore.Report(
                    ServiceMessageLevel.Warning,
                    "USER_ORDER_POLL_FAILED",
                    $"Orders could not be refreshed for user {user.Username}.",
                    exception.ToString());
            }
        }

        // Sorted by numeric id, newest first. Non-numeric ids count as 0, and ties keep insertion
        // order because OrderByDescending is stable.
        var history = orders.Values
            .OrderByDescending(order => int.TryParse(order.Id, out var value) ? value : 0)
            .Take(FeedHistoryLimit)
            .ToList();
        // Users lists every active username, including those whose poll failed.
        var feed = new FeedDocument(
            2,
            DateTimeOffset.UtcNow,
            users.Count,
            users.Select(user => user.Username).ToList(),
            history);
        await WriteFeedAsync(feed, cancellationToken);
        _logger.LogInformation("Order feed refreshed. Active users: {UserCount}; history orders: {OrderCount}", users.Count, history.Count);

        // The health store is marked healthy only when every user's orders loaded.
        if (failedUsers.Count == 0)
        {
            ServiceHealthStore.MarkHealthy(users.Count, history.Count, $"Order synchronization is healthy. {history.Count} orders are available.");
        }
        else
        {
            ServiceHealthStore.Report(
                ServiceMessageLevel.Warning,
                "PARTIAL_USER_POLL",
                $"Synchronization completed with {failedUsers.Count} failed user(s): {string.Join(", ", failedUsers)}.");
        }
    }

    /// <summary>
    /// Writes to a .tmp sibling, then moves it over the feed with overwrite. Readers therefore find
    /// either the previous complete file or the new one, never a half-written file.
    /// </summary>
    private static async Task WriteFeedAsync(FeedDocument feed, CancellationToken cancellationToken)
    {
        var folder = Path.GetDirectoryName(FeedPath)!;
        Directory.CreateDirectory(folder);
        var temp = FeedPath + ".tmp";
        // Default naming is used, so JSON keys match the record property names exactly, such as
        // SchemaVersion and Orders.
        await File.WriteAllTextAsync(temp, JsonSerializer.Serialize(feed, new JsonSerializerOptions { WriteIndented = true }), cancellationToken);
        File.Move(temp, FeedPath, true);
        SecureFileAccess.ProtectServiceOutputFile(FeedPath);
    }

    /// <summary>
    /// Returns at most FeedHistoryLimit orders for one user. It throws on a failed login, which
    /// PollAsync records as a per-user failure.
    /// </summary>
    private static async Task<List<FeedOrder>> LoadOrdersAsync(MySqlConnection connection, ServiceUserLogin user, CancellationToken cancellationToken)
    {
        // A missing "success" property or a false value throws. GetBoolean also throws if the
        // value is not a JSON boolean.
        using var login = await CallAsync(connection, new { username = user.Username, password = user.Password, tip_baze = 2 }, cancellationToken);
        if (!login.RootElement.TryGetProperty("success", out var loginSuccess) || !loginSuccess.GetBoolean())
            throw new InvalidOperationException($"Authentication failed for {user.Username}.");
        // A missing "user" object yields a default element. Int then returns 0, so the id check
        // below throws.
        var userElement = ReadObject(login.RootElement, "user");
        var userId = Int(userElement, "id", "ID");
        if (userId <= 0) throw new InvalidOperationException($"No user id returned for {user.Username}.");
        // Companies are narrowed to the user's approved links, so the limit cannot cut off an
        // older owned company.
        var ownedLinks = $"user_id = {userId} AND role = 1 AND user_ok = 1 AND company_ok = 1";
        // One call carries two queries. Their results come back as tables_data entries 0 and 1 in
        // the same order.
        using var ownership = await CallAsync(connection, new
        {
            username = user.Username,
            password = user.Password,
            tip_baze = 2,
            _get_data = new object[]
            {
                new { _deo_baze = "01_x", _tabela = "user_connection", _filters = ownedLinks, _order = "id DESC", _limit = "100" },
                new { _deo_baze = "01_x", _tabela = "companies", _filters = $"guid IN (SELECT company_id FROM `01_x`.user_connection WHERE {ownedLinks})", _order = "id DESC", _limit = "300" }
            }
        }, cancellationToken);
        var connectionRows = TableRows(ownership.RootElement, 0);
        var companyRows = TableRows(ownership.RootElement, 1);
        // Only non-blank company_id values count as owned. Each company row must match one of them
        // by guid, ignoring case.
        var ownedGuids = connectionRows.EnumerateArray().Select(row => Read(row, "company_id", "Company_ID")).Where(value => !string.IsNullOrWhiteSpace(value))
            .ToHashSet(StringComparer.OrdinalIgnoreCase);
        // AutoAccept is true only when auto_accept parses to exactly 1. Rows whose id does not
        // parse to a positive number are dropped.
        var companies = companyRows.EnumerateArray()
            .Where(row => ownedGuids.Contains(Read(row, "guid", "Guid")))
            .Select(row => new { Id = Int(row, "id", "ID"), Name = Read(row, "short_name", "Short_Name"), AutoAccept = Int(row, "auto_accept", "Auto_Accept") == 1 })
            .Where(company => company.Id > 0)
            .ToList();
        // A user with no owned companies contributes no orders but still counts as a successful
        // user.
        if (companies.Count == 0) return [];
        // For companies with ids 12 and 7 this yields "12,7", which is spliced into both IN
        // filters below.
        var idList = string.Join(',', companies.Select(company => company.Id));

        using var orderData = await CallAsync(connection, new
        {
            username = user.Username,
            password = user.Password,
            tip_baze = 2,
            _get_data = new object[]
            {
                new { _deo_baze="01_x", _tabela="cart", _filters=$"client_id IN ({idList}) AND order_id IS NOT NULL", _order="id DESC", _limit="5000" },
                new { _deo_baze="01_x", _tabela="brirorio_orders", _filters=$"company_id IN ({idList})", _order="id DESC", _limit=FeedHistoryLimit.ToString() }
            }
        }, cancellationToken);
        var cartRows = TableRows(orderData.RootElement, 0);
        var orderRows = TableRows(orderData.RootElement, 1);
        var companyNames = companies.ToDictionary(company => company.Id, company => company.Name);
        var companyAutoAccept = companies.ToDictionary(company => company.Id, company => company.AutoAccept);
        // Only cart rows missing a snapshot name or price need a lookup. Blanking the snapshot
        // fields lets record equality in Distinct dedupe by base and id. Two rows for base "a" and
        // article 5, one lacking a price and one lacking a name, become the single key ("a", 5,
        // "", "").
        var referencedArticles = cartRows.EnumerateArray()
            .Select(row => new ArticleLookupKey(
                Read(row, "database", "Database"),
                Int(row, "article_id", "Article_ID"),
                Read(row, "article_name", "Article_Name", "item_name", "Item_Name", "name", "Name"),
                Read(row, "unit_price", "Unit_Price", "order_price", "Order_Price", "price", "Price", "price_out", "Price_Out")))
            .Where(key => key.ArticleId > 0 && !string.IsNullOrWhiteSpace(key.Base) && (string.IsNullOrWhiteSpace(key.SnapshotName) || string.IsNullOrWhiteSpace(key.SnapshotPrice)))
            .Select(key => key with { SnapshotName = string.Empty, SnapshotPrice = string.Empty })
            .Distinct()
            .ToList();
        // The tuple key compares the database name ordinally. The cart's "database" text must
        // match the returned "base" exactly for a lookup to hit.
        var articleDetails = new Dictionary<(string Database, int ArticleId), ArticleDetail>();
        if (referencedArticles.Count > 0)
        {
            // Two keys give "(base = ... AND article_id = 5) OR (base = ... AND article_id = 9)",
            // with each base embedded through SqlUtf8Literal.
            var predicates = string.Join(" OR ", referencedArticles.Select(key =>
                $"(base = {SqlUtf8Literal(key.Base)} AND article_id = {key.ArticleId})"));
            using var articles = await CallAsync(connection, new
            {
                username = user.Username,
                password = user.Password,
                tip_baze = 2,
                _get_data = new object[]
                {
                    new
                    {
                        // The row limit below is four rows per key, at least 10 and at most 5000:
                        // 1 key gives 10, 3 give 12, and 2000 give 5000.
                        _deo_baze = "01_x",
                        _tabela = "brirorio_articles",
                        _columns = "base,article_id,name,price_out",
                        _filters = predicates,
                        _order = "id DESC",
                        _limit = Math.Min(5000, Math.Max(10, referencedArticles.Count * 4)).ToString()
                    }
                }
            }, cancellationToken);
            // With rows ordered by id descending, group.First() is the highest-id row for each
            // base and article pair. That row supplies the name and the formatted price.
            articleDetails = TableRows(articles.RootElement, 0).EnumerateArray()
                .GroupBy(row => (Base: Read(row, "base", "Base"), ArticleId: Int(row, "article_id", "Article_ID")))
                .ToDictionary(
                    group => group.Key,
                    group => new ArticleDetail(
                        Read(group.First(), "name", "Name"),
                        FormatMoney(Read(group.First(), "price_out", "Price_Out"))));
        }
        // Each item prefers the name and price snapshotted on its cart row. It falls back to the
        // article lookup, then to a placeholder name with an empty price.
        var itemsByOrder = cartRows.EnumerateArray()
            .Where(row => Int(row, "order_id", "Order_ID") > 0)
            .GroupBy(row => Int(row, "order_id", "Order_ID"))
            .ToDictionary(group => group.Key, group => group.Select(row =>
            {
                var articleId = Int(row, "article_id", "Article_ID");
                var databaseName = Read(row, "database", "Database");
                // The fallback record is built for every row, even when the lookup succeeds.
                var article = articleDetails.GetValueOrDefault(
                    (databaseName, articleId),
                    NewFallbackArticle(articleId));
                var snapshotName = Read(row, "article_name", "Article_Name", "item_name", "Item_Name", "name", "Name");
                var snapshotPrice = Read(row, "unit_price", "Unit_Price", "order_price", "Order_Price", "price", "Price", "price_out", "Price_Out");
                var name = string.IsNullOrWhiteSpace(snapshotName) ? article.Name : snapshotName;
                var price = string.IsNullOrWhiteSpace(snapshotPrice) ? article.Price : snapshotPrice;
                // Quantity keeps up to four decimals and price up to two: "2.5000" becomes "2.5"
                // and "3.456" becomes "3.46". Unparsable text passes through unchanged.
                return new FeedOrderItem(name, FormatQuantity(Read(row, "quantity", "Quantity")), Read(row, "note", "Note"), FormatMoney(price));
            }).ToList());
        // An order's database is taken from its first cart row. Orders without cart rows get an
        // empty string below.
        var databaseByOrder = cartRows.EnumerateArray()
            .Where(row => Int(row, "order_id", "Order_ID") > 0)
            .GroupBy(row => Int(row, "order_id", "Order_ID"))
            .ToDictionary(group => group.Key, group => Read(group.First(), "database", "Database"));
        // Distinct operator ids from the order rows. The users query below returns at most 100
        // rows, and any operator without a returned row gets an empty name.
        var operatorIds = orderRows.EnumerateArray()
            .Select(row => Int(row, "user_id", "User_ID"))
            .Where(id => id > 0)
            .Distinct()
            .ToList();
        var operatorNames = new Dictionary<int, string>();
        if (operatorIds.Count > 0)
        {
            using var operatorData = await CallAsync(connection, new
            {
                username = user.Username,
                password = user.Password,
                tip_baze = 2,
                _get_data = new object[]
                {
                    new { _deo_baze = "01_x", _tabela = "users", _filters = $"id IN ({string.Join(',', operatorIds)})", _order = "id DESC", _limit = "100" }
                }
            }, cancellationToken);
            // Name and surname are joined by a space with blanks skipped, so "Ana" with an empty
            // surname gives "Ana".
            operatorNames = TableRows(operatorData.RootElement, 0).EnumerateArray()
                .GroupBy(row => Int(row, "id", "ID"))
                .Where(group => group.Key > 0)
                .ToDictionary(
                    group => group.Key,
                    group =>
                    {
                        var row = group.First();
                        return string.Join(
                            " ",
                            new[] { Read(row, "name", "Name"), Read(row, "surname", "Surname") }
                                .Where(value => !string.IsNullOrWhiteSpace(value)))
                            .Trim();
                    });
        }
        var result = new List<FeedOrder>();
        // Rows whose id does not parse to a positive number are skipped. Orders with no cart rows
        // get an empty item list and an ItemCount of 0.
        foreach (var row in orderRows.EnumerateArray())
        {
            var id = Int(row, "id", "ID");
            var companyId = Int(row, "company_id", "Company_ID");
            var operatorId = Int(row, "user_id", "User_ID");
            if (id <= 0) continue;
            var items = itemsByOrder.GetValueOrDefault(id, []);
            var status = Read(row, "status", "Status");
            var autoAcceptedRaw = Read(row, "is_auto_accepted", "Is_Auto_Accepted", "auto_accepted", "Auto_Accepted", "accepted_automatically", "Accepted_Automatically");
            // An explicit flag column wins if it parses as a boolean or an integer. Otherwise the
            // order counts as auto-accepted only when its status is "preparing" in any case and
            // its company has auto_accept 1.
            var orderAutoAccepted = TryBoolean(autoAcceptedRaw, out var autoAccepted)
                ? autoAccepted
                : status.Equals("preparing", StringComparison.OrdinalIgnoreCase) && companyAutoAccept.GetValueOrDefault(companyId);
            // A non-blank stored total is preferred and formatted. Otherwise the item sum is used,
            // which is empty when no item's quantity and price both parse.
            var itemTotal = CalculateTotal(items);
            var storedTotal = Read(row, "total", "Total", "order_total", "Order_Total", "total_amount", "Total_Amount", "amount", "Amount");
            result.Add(new FeedOrder(
                id.ToString(),
                "BriroRio нарачка",
                operatorNames.GetValueOrDefault(operatorId, ""),
                companyNames.GetValueOrDefault(companyId, ""),
                companyId,
                databaseByOrder.GetValueOrDefault(id, ""),
                Read(row, "address", "Address"),
                Read(row, "phone", "Phone"),
                Read(row, "note", "Note"),
                items,
                string.IsNullOrWhiteSpace(storedTotal) ? itemTotal : FormatMoney(storedTotal),
                status,
                items.Count,
                user.Username,
                Read(row, "systime", "Systime", "created_at", "CreatedAt"),
                orderAutoAccepted));
        }
        // Re-sorts by numeric id and applies the cap, so the result does not depend on the row
        // order returned by the server.
        return result.OrderByDescending(order => int.TryParse(order.Id, out var value) ? value : 0).Take(FeedHistoryLimit).ToList();
    }

    /// <summary>
    /// Serializes the payload into the JSON input parameter of get_data and parses the output
    /// parameter. A null or non-string output becomes "{}", which callers see as no tables. Callers
    /// own and dispose the returned document.
    /// </summary>
    private static async Task<JsonDocument> CallAsync(MySqlConnection connection, object payload, CancellationToken cancellationToken)
    {
        await using var command = connection.CreateCommand();
        command.CommandText = "get_data";
        command.CommandType = CommandType.StoredProcedure;
        command.Parameters.Add("@data_in", MySqlDbType.JSON).Value = JsonSerializer.Serialize(payload);
        var output = new MySqlParameter("@data_out", MySqlDbType.JSON) { Direction = ParameterDirection.Output };
        command.Parameters.Add(output);
        await command.ExecuteNonQueryAsync(cancellationToken);
        return JsonDocument.Parse(output.Value as string ?? "{}");
    }

    private static JsonElement TableRows(JsonElement root, int index)
    {
        // A missing or non-array tables_data, an out-of-range index or a missing or non-array Data
        // all yield an empty array instead of throwing.
        if (!root.TryGetProperty("tables_data", out var tables) || tables.ValueKind != JsonValueKind.Array || tables.GetArrayLength() <= index) return EmptyArray();
        if (!tables[index].TryGetProperty("Data", out var data) || data.ValueKind != JsonValueKind.Array) return EmptyArray();
        return data;
    }

    /// <summary>
    /// Cloning lets the element outlive the document disposed at the end of this method.
    /// </summary>
    private static JsonElement EmptyArray()
    {
        using var document = JsonDocument.Parse("[]");
        return document.RootElement.Clone();
    }

    /// <summary>
    /// Returns a default, Undefined element when no name matches. Read on that element then yields
    /// an empty string.
    /// </summary>
    private static JsonElement ReadObject(JsonElement element, params string[] names)
    {
        foreach (var name in names)
            if (element.ValueKind == JsonValueKind.Object && element.TryGetProperty(name, out var child) && child.ValueKind == JsonValueKind.Object) return child;
        return default;
    }

    /// <summary>
    /// The first listed name that is present and not null wins. Strings give their text, numbers
    /// their raw text and booleans "True" or "False". An empty string value is indistinguishable
    /// from a missing field for callers.
    /// </summary>
    private static string Read(JsonElement element, params string[] names)
    {
        foreach (var name in names)
            if (element.ValueKind == JsonValueKind.Object && element.TryGetProperty(name, out var child) && child.ValueKind != JsonValueKind.Null) return child.ToString();
        return string.Empty;
    }

    /// <summary>
    /// Any text that is not a plain integer, such as "12.0" or "", yields 0, which callers treat as
    /// absent.
    /// </summary>
    private static int Int(JsonElement element, params string[] names) => int.TryParse(Read(element, names), out var value) ? value : 0;

    private static string FormatQuantity(string raw) => decimal.TryParse(raw, NumberStyles.Any, CultureInfo.InvariantCulture, out var value) ? value.ToString("0.####", CultureInfo.InvariantCulture) : raw;

    private static string FormatMoney(string raw) => decimal.TryParse(raw, NumberStyles.Any, CultureInfo.InvariantCulture, out var value) ? value.ToString("0.##", CultureInfo.InvariantCulture) : raw;

    /// <summary>
    /// Only items whose quantity and price both parse are summed: 2 at "1.50" plus 1 at "abc" gives
    /// "3". Empty is returned when none parse.
    /// </summary>
    private static string CalculateTotal(IEnumerable<FeedOrderItem> items)
    {
        decimal total = 0;
        var calculated = false;
        foreach (var item in items)
        {
            if (decimal.TryParse(item.Quantity, NumberStyles.Any, CultureInfo.InvariantCulture, out var quantity)
                && decimal.TryParse(item.Price, NumberStyles.Any, CultureInfo.InvariantCulture, out var price))
            {
                total += quantity * price;
                calculated = true;
            }
        }
        return calculated ? total.ToString("0.##", CultureInfo.InvariantCulture) : string.Empty;
    }

    /// <summary>
    /// Accepts "true" or "False" in any case, or any integer where nonzero means true, so "2" gives
    /// true. An empty or other string returns false.
    /// </summary>
    private static bool TryBoolean(string raw, out bool value)
    {
        if (bool.TryParse(raw, out value)) return true;
        if (int.TryParse(raw, out var numeric)) { value = numeric != 0; return true; }
        value = false;
        return false;
    }

    /// <summary>
    /// Embeds the text as hex UTF-8 bytes converted to utf8mb4, so it needs no quoting: "ab"
    /// becomes CONVERT(0x6162 USING utf8mb4).
    /// </summary>
    private static string SqlUtf8Literal(string value) =>
        $"CONVERT(0x{Convert.ToHexString(Encoding.UTF8.GetBytes(value))} USING utf8mb4)";

    /// <summary>
    /// Maps the exception type to a fixed user-facing message. Timeouts are detected only by the
    /// word "Timeout" in a MySqlException message, and the full exception is reported separately.
    /// </summary>
    private static string UserMessage(Exception exception) => exception switch
    {
        MySqlException mysql when mysql.Message.Contains("Timeout", StringComparison.OrdinalIgnoreCase) =>
            "The BriroRio server did not respond in time. The service will retry automatically.",
        MySqlException => "The Windows service could not communicate with the BriroRio server. It will retry automatically.",
        IOException => "The Windows service could not update its local data files.",
        _ => "The Windows service encountered an unexpected synchronization error.",
    };

    /// <summary>
    /// Used when no article detail was found. The name is built from the article id and the price
    /// is left empty.
    /// </summary>
    private static ArticleDetail NewFallbackArticle(int articleId) =>
        new($"Артикл #{articleId}", string.Empty);

    /// <summary>
    /// These records are the JSON shape of the feed file, and their property names are the keys
    /// readers see.
    /// </summary>
    private sealed record FeedDocument(int SchemaVersion, DateTimeOffset GeneratedAt, int UserCount, List<string> Users, List<FeedOrder> Orders);
    private sealed record FeedOrder(string Id, string Title, string Customer, string Company, int CompanyId, string CompanyDatabase, string Address, string Phone, string Note, List<FeedOrderItem> Items, string Total, string Status, int ItemCount, string Username, string CreatedAt, bool IsAutoAccepted);
    private sealed record FeedOrderItem(string Name, string Quantity, string Note, string Price);
    private sealed record ArticleDetail(string Name, string Price);
    /// <summary>
    /// Record value equality over all four fields is what Distinct relies on when deduplicating
    /// article lookups.
    /// </summary>
    private sealed record ArticleLookupKey(string Base, int ArticleId, string SnapshotName, string SnapshotPrice);
}
