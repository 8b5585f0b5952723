/*
 * A plain MySQL connection settings object, stored whole as JSON. Any property missing from stored
 * JSON keeps the default set here.
 */
namespace RootWindowsService.Configuration;

public sealed class MySqlLoginSettings
{
    public string Server { get; set; } = "localhost";

    public uint Port { get; set; } = 3306;

    public string Database { get; set; } = string.Empty;

    public string Username { get; set; } = string.Empty;

    public string Password { get; set; } = string.Empty;

    /// <summary>
    /// Built-in MySQL defaults used when no installer provides
    /// database credentials.
    /// </summary>
    public static MySqlLoginSettings CreateDefaultBriroRio()
    {
        // Returns fixed built-in values in place of the property defaults.
        return new MySqlLoginSettings
        {
            Server = "203.0.113.10",
            Port = 3306,
            Database = "01",
            Username = "<db-username>",
            Password = "<db-password>"
        };
    }
}
