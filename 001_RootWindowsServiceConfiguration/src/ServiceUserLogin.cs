namespace RootWindowsService.Configuration;

/// <summary>
/// A credential used only for authorizing PDF access.
/// </summary>
public sealed class ServiceUserLogin
{
    /// <summary>
    /// Serialised by EncryptedServiceUserStore; renaming properties breaks existing user files.
    /// </summary>
    public string Username { get; set; } = string.Empty;

    public string Password { get; set; } = string.Empty;

    public string CompanyName { get; set; } = string.Empty;

    public string UserDisplayName { get; set; } = string.Empty;

    public string Language { get; set; } = "Makedonski";

    /// <summary>
    /// New entries default to active.
    /// </summary>
    public bool IsActive { get; set; } = true;
}
