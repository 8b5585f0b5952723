// Does the installer's part: saves the MySQL settings and one service user at their default
// paths, then loads both back.
using RootWindowsService.Configuration;

if (args.Length != 7 || !uint.TryParse(args[1], out var port))
{
    Console.Error.WriteLine("Usage: <server> <port> <database> <mysql-user> <mysql-password> <username> <password>");
    return 1;
}

EncryptedMySqlSettingsStore.Save(new MySqlLoginSettings
{
    Server = args[0],
    Port = port,
    Database = args[2],
    Username = args[3],
    Password = args[4]
});
EncryptedServiceUserStore.Save([new ServiceUserLogin { Username = args[5], Password = args[6] }]);

var settings = EncryptedMySqlSettingsStore.Load()!;
Console.WriteLine($"MySQL: {settings.Username}@{settings.Server}:{settings.Port}/{settings.Database} ({EncryptedMySqlSettingsStore.DefaultFilePath})");
foreach (var user in EncryptedServiceUserStore.Load())
{
    Console.WriteLine($"User: {user.Username} active={user.IsActive} ({EncryptedServiceUserStore.DefaultFilePath})");
}

return 0;
