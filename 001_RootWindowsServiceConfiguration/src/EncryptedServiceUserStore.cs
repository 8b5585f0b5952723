/*
 * Keeps the service user list in a DPAPI-protected file, using the same steps as the MySQL
 * settings store but with its own entropy. Save encrypts the JSON array and Base64-encodes it,
 * writes it to a secured temporary file, moves that over the target, then hides and re-secures the
 * result. Load decrypts with the same entropy and scope, and it returns an empty list instead of
 * null.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace RootWindowsService.Configuration;

/// <summary>
/// Stores the list of service users, encrypted with DPAPI.
/// </summary>
public static class EncryptedServiceUserStore
{
    public static readonly string DefaultFilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "root",
        "WindowsService",
        ".users.dat");

    /// <summary>
    /// Differs from the MySQL store's entropy, so neither store can decrypt the other's file even
    /// with the same scope.
    /// </summary>
    private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("root.windows-service.users.v1");

    public static void Save(
        IReadOnlyCollection<ServiceUserLogin> users,
        string? filePath = null,
        DataProtectionScope scope = DataProtectionScope.LocalMachine)
    {
        ArgumentNullException.ThrowIfNull(users);

        filePath ??= DefaultFilePath;

        var directory = Path.GetDirectoryName(filePath);

        if (!string.IsNullOrWhiteSpace(directory))
        {
            Directory.CreateDirectory(directory);
            AddHiddenAttributes(directory);
        }

        // Any IReadOnlyCollection is written as a JSON array, which Load reads back as a List.
        var json = JsonSerializer.Serialize(users);
        var protectedBytes = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(json),
            Entropy,
            scope);

        WriteAtomically(filePath, Convert.ToBase64String(protectedBytes));
        AddHiddenAttributes(filePath);
        SecureFileAccess.ProtectUserCredentialFile(filePath);
    }

    public static List<ServiceUserLogin> Load(
        string? filePath = null,
        DataProtectionScope scope = DataProtectionScope.LocalMachine)
    {
        filePath ??= DefaultFilePath;

        // A missing file, a blank file and the JSON literal null all give an empty list, so
        // callers can iterate without null checks.
        if (!File.Exists(filePath))
        {
            return [];
        }

        var encodedPayload = File.ReadAllText(filePath, Encoding.UTF8);

        if (string.IsNullOrWhiteSpace(encodedPayload))
        {
            return [];
        }

        var protectedBytes = Convert.FromBase64String(encodedPayload);
        var plainBytes = ProtectedData.Unprotect(
            protectedBytes,
            Entropy,
            scope);

        var json = Encoding.UTF8.GetString(plainBytes);

        return JsonSerializer.Deserialize<List<ServiceUserLogin>>(json) ?? [];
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
        // The random 32-hex-digit suffix keeps the temporary file beside the target, so the move
        // is a rename in one directory, and concurrent saves do not share a name.
        var temporaryPath = filePath + ".tmp-" + Guid.NewGuid().ToString("N");
        File.WriteAllText(temporaryPath, contents, Encoding.UTF8);

        try
        {
            if (!SecureFileAccess.ProtectUserCredentialFile(temporaryPath))
            {
                throw new UnauthorizedAccessException(
                    "The temporary service credential file could not be secured.");
            }

            if (File.Exists(filePath))
            {
                // Clears Hidden and System on the old file before it is overwritten. Save adds
                // them back after the move.
                File.SetAttributes(filePath, FileAttributes.Normal);
                SecureFileAccess.ProtectUserCredentialFile(filePath);
            }

            File.Move(temporaryPath, filePath, overwrite: true);
        }
        finally
        {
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
