/*
 * Keeps one MySqlLoginSettings object in a DPAPI-protected file. Save turns it into JSON, encrypts
 * the UTF-8 bytes with a fixed entropy and the chosen scope, Base64-encodes them, and writes them
 * through a locked-down temporary file that then replaces the target. Load reverses those steps,
 * so both sides must use the same entropy and scope.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace RootWindowsService.Configuration;

/// <summary>
/// Stores system MySQL credentials under Local Machine DPAPI.
/// </summary>
public static class EncryptedMySqlSettingsStore
{
    public static readonly string DefaultFilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "root",
        "WindowsService",
        ".mysql-login.dat");

    /// <summary>
    /// DPAPI mixes this into the encryption. Data saved with one value cannot be unprotected with
    /// another, so changing the string makes existing files unreadable.
    /// </summary>
    private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("root.windows-service.mysql-login.v1");

    public static void Save(
        MySqlLoginSettings settings,
        string? filePath = null,
        DataProtectionScope scope = DataProtectionScope.LocalMachine)
    {
        ArgumentNullException.ThrowIfNull(settings);

        filePath ??= DefaultFilePath;
        var directory = Path.GetDirectoryName(filePath);

        if (!string.IsNullOrWhiteSpace(directory))
        {
            Directory.CreateDirectory(directory);
            AddHiddenAttributes(directory);
        }

        var json = JsonSerializer.Serialize(settings);
        // With LocalMachine scope any process on this machine can unprotect the bytes, while
        // CurrentUser limits that to the saving account.
        var protectedBytes = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(json),
            Entropy,
            scope);

        WriteAtomically(filePath, Convert.ToBase64String(protectedBytes));
        AddHiddenAttributes(filePath);
        SecureFileAccess.ProtectUserCredentialFile(filePath);
    }

    public static MySqlLoginSettings? Load(
        string? filePath = null,
        DataProtectionScope scope = DataProtectionScope.LocalMachine)
    {
        filePath ??= DefaultFilePath;

        // A missing or blank file yields null. A payload that is not Base64 throws
        // FormatException, and one protected with another entropy, scope or machine throws
        // CryptographicException.
        if (!File.Exists(filePath))
        {
            return null;
        }

        var encodedPayload = File.ReadAllText(filePath, Encoding.UTF8);

        if (string.IsNullOrWhiteSpace(encodedPayload))
        {
            return null;
        }

        var protectedBytes = Convert.FromBase64String(encodedPayload);
        var plainBytes = ProtectedData.Unprotect(
            protectedBytes,
            Entropy,
            scope);

        var json = Encoding.UTF8.GetString(plainBytes);

        return JsonSerializer.Deserialize<MySqlLoginSettings>(json);
    }

    private static void AddHiddenAttributes(string path)
    {
        try
        {
            File.SetAttributes(
                path,
                File.GetAttributes(path)
                | FileAttributes.Hidden
                | FileAttributes.System);
        }
        catch
        {
        }
    }

    private static void WriteAtomically(string filePath, string contents)
    {
        var temporaryPath = filePath + ".tmp-" + Guid.NewGuid().ToString("N");
        File.WriteAllText(temporaryPath, contents, Encoding.UTF8);

        try
        {
            // The temporary file is restricted to the current account, SYSTEM and Administrators
            // before it may replace the target. If that fails, the target is left as it was.
            if (!SecureFileAccess.ProtectUserCredentialFile(temporaryPath))
            {
                throw new UnauthorizedAccessException(
                    "The temporary MySQL credential file could not be secured.");
            }

            if (File.Exists(filePath))
            {
                File.SetAttributes(filePath, FileAttributes.Normal);
                SecureFileAccess.ProtectUserCredentialFile(filePath);
            }

            File.Move(temporaryPath, filePath, overwrite: true);
        }
        finally
        {
            // After a successful move the temporary path is gone, so this only removes a leftover
            // when an earlier step threw.
            TryDeleteTemporaryFile(temporaryPath);
        }
    }

    private static void TryDeleteTemporaryFile(string tempPath)
    {
        try
        {
            if (File.Exists(tempPath))
            {
                File.Delete(tempPath);
            }
        }
        catch
        {
        }
    }
}
