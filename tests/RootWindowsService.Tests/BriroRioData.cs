using MySqlConnector;
using RootWindowsService.Configuration;

namespace RootWindowsService.Tests;

/// <summary>
/// Test rows for the BriroRio stand-in (stubs/brirorio), inserted with parameters.
/// </summary>
internal static class BriroRioData
{
    public static readonly MySqlLoginSettings Settings = new()
    {
        Server = "127.0.0.1",
        Port = 3306,
        Database = "01",
        Username = "brirorio",
        Password = "brirorio"
    };

    public static async Task<int> InsertAsync(string table, object row)
    {
        var columns = row.GetType().GetProperties();
        var builder = new MySqlConnectionStringBuilder
        {
            Server = Settings.Server,
            Port = Settings.Port,
            Database = "01_x",
            UserID = Settings.Username,
            Password = Settings.Password,
            CharacterSet = "utf8mb4"
        };
        await using var connection = new MySqlConnection(builder.ConnectionString);
        await connection.OpenAsync();
        await using var command = connection.CreateCommand();
        command.CommandText = $"INSERT INTO `{table}` ({string.Join(", ", columns.Select(column => $"`{column.Name}`"))}) " +
                              $"VALUES ({string.Join(", ", columns.Select(column => "@" + column.Name))})";
        foreach (var column in columns)
        {
            command.Parameters.AddWithValue("@" + column.Name, column.GetValue(row));
        }

        await command.ExecuteNonQueryAsync();
        return (int)command.LastInsertedId;
    }

    /// <summary>
    /// A user with a unique username and password "pw".
    /// </summary>
    public static async Task<(ServiceUserLogin Login, int Id)> UserAsync(string name, string surname)
    {
        var login = new ServiceUserLogin { Username = "u" + Guid.NewGuid().ToString("N")[..12], Password = "pw" };
        var id = await InsertAsync("users", new { username = login.Username, password = login.Password, name, surname });
        return (login, id);
    }

    /// <summary>
    /// A company linked to the user by its guid; approved makes the user its owner.
    /// </summary>
    public static async Task<int> CompanyAsync(int userId, string shortName, bool autoAccept = false, bool approved = true)
    {
        var guid = Guid.NewGuid().ToString();
        var id = await InsertAsync("companies", new { guid, short_name = shortName, name = shortName + " Ltd", auto_accept = autoAccept ? 1 : 0 });
        await InsertAsync("user_connection", new { user_id = userId, company_id = guid.ToUpperInvariant(), role = 1, user_ok = approved ? 1 : 0, company_ok = 1 });
        return id;
    }
}
