using System.Security.Cryptography;
using RootWindowsService.Configuration;

namespace RootWindowsService.Tests;

public sealed class ConfigurationTests : IDisposable
{
    private readonly string _folder = Directory.CreateTempSubdirectory("root-config-").FullName;

    private string PathOf(string name) => Path.Combine(_folder, name);

    public void Dispose() => Directory.Delete(_folder, recursive: true);

    [Theory]
    [InlineData(DataProtectionScope.LocalMachine)]
    [InlineData(DataProtectionScope.CurrentUser)]
    public void SettingsAndUsersRoundTripInEachScope(DataProtectionScope scope)
    {
        var settingsPath = PathOf("mysql.dat");
        var usersPath = PathOf("users.dat");
        EncryptedMySqlSettingsStore.Save(
            new MySqlLoginSettings { Server = "db.local", Port = 3307, Database = "01", Username = "app", Password = "pw" },
            settingsPath,
            scope);
        EncryptedServiceUserStore.Save(
            [new ServiceUserLogin { Username = "ana", Password = "secret", CompanyName = "Пица", IsActive = false }],
            usersPath,
            scope);

        var settings = EncryptedMySqlSettingsStore.Load(settingsPath, scope)!;
        var user = Assert.Single(EncryptedServiceUserStore.Load(usersPath, scope));

        Assert.Equal(("db.local", 3307u, "01", "app", "pw"), (settings.Server, settings.Port, settings.Database, settings.Username, settings.Password));
        Assert.Equal(("ana", "secret", "Пица", false), (user.Username, user.Password, user.CompanyName, user.IsActive));
        Assert.DoesNotContain("secret", File.ReadAllText(usersPath));
    }

    [Fact]
    public void MissingOrBlankFilesLoadAsNothing()
    {
        File.WriteAllText(PathOf("blank.dat"), "  ");

        Assert.Null(EncryptedMySqlSettingsStore.Load(PathOf("missing.dat")));
        Assert.Null(EncryptedMySqlSettingsStore.Load(PathOf("blank.dat")));
        Assert.Empty(EncryptedServiceUserStore.Load(PathOf("missing.dat")));
        Assert.Empty(EncryptedServiceUserStore.Load(PathOf("blank.dat")));
    }

    [Fact]
    public void AlteredPayloadOrOtherScopeThrowsOnLoad()
    {
        var usersPath = PathOf("users.dat");
        EncryptedServiceUserStore.Save([new ServiceUserLogin { Username = "ana", Password = "pw" }], usersPath);
        Assert.Throws<CryptographicException>(() => EncryptedServiceUserStore.Load(usersPath, DataProtectionScope.CurrentUser));

        var bytes = Convert.FromBase64String(File.ReadAllText(usersPath));
        bytes[^1] ^= 0x01;
        File.WriteAllText(usersPath, Convert.ToBase64String(bytes));
        Assert.Throws<CryptographicException>(() => EncryptedServiceUserStore.Load(usersPath));

        var settingsPath = PathOf("mysql.dat");
        EncryptedMySqlSettingsStore.Save(new MySqlLoginSettings(), settingsPath, DataProtectionScope.CurrentUser);
        Assert.Throws<CryptographicException>(() => EncryptedMySqlSettingsStore.Load(settingsPath, DataProtectionScope.LocalMachine));
    }

    [Fact]
    public void HealthReportMergesIdenticalRepeatsAndCountsOnlyFailures()
    {
        var path = PathOf("health.json");
        ServiceHealthStore.Report(ServiceMessageLevel.Warning, "W", "slow", null, path);
        ServiceHealthStore.Report(ServiceMessageLevel.Warning, "W", "slow", null, path);
        var afterWarnings = ServiceHealthStore.Load(path);
        Assert.Equal(2, Assert.Single(afterWarnings.Events).OccurrenceCount);
        Assert.Equal(("Warning", 0), (afterWarnings.State, afterWarnings.ConsecutiveFailures));

        ServiceHealthStore.Report(ServiceMessageLevel.Warning, "W", "slower", null, path);
        ServiceHealthStore.Report(ServiceMessageLevel.Error, "E", "down", "trace", path);
        var afterError = ServiceHealthStore.Load(path);
        Assert.Equal(["slow", "slower", "down"], afterError.Events.Select(item => item.Message));
        Assert.Equal(("Error", 1, "down"), (afterError.State, afterError.ConsecutiveFailures, afterError.CurrentMessage));
    }

    [Fact]
    public void MarkHealthyAddsRecoveryOnlyAfterFailure()
    {
        var path = PathOf("health.json");
        ServiceHealthStore.Report(ServiceMessageLevel.Warning, "W", "slow", null, path);
        ServiceHealthStore.MarkHealthy(1, 3, "ok", path);
        Assert.DoesNotContain(ServiceHealthStore.Load(path).Events, item => item.Code == "SERVICE_RECOVERED");

        ServiceHealthStore.Report(ServiceMessageLevel.Critical, "C", "broken", null, path);
        ServiceHealthStore.MarkHealthy(2, 5, "back", path);
        var health = ServiceHealthStore.Load(path);
        Assert.Equal("SERVICE_RECOVERED", health.Events[^1].Code);
        Assert.Equal(("Healthy", 0, 2, 5), (health.State, health.ConsecutiveFailures, health.ActiveUserCount, health.OrderCount));
        Assert.NotNull(health.LastSuccessfulPollAt);
    }

    [Fact]
    public void EventsStayCappedAt200()
    {
        var path = PathOf("health.json");
        for (var index = 0; index < 205; index++)
        {
            ServiceHealthStore.Report(ServiceMessageLevel.Information, "I", $"event {index}", null, path);
        }

        var events = ServiceHealthStore.Load(path).Events;
        Assert.Equal(200, events.Count);
        Assert.Equal("event 204", events[^1].Message);
    }
}
