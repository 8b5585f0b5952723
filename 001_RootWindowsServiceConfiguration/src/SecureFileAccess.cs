using System;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

namespace RootWindowsService.Configuration;

/// <summary>
/// Applies Windows ACLs to shared files and directories.
///
/// Service output is owned by administrators and readable by all users.
/// Credential files stay limited to the writing account, administrators
/// and SYSTEM.
/// </summary>
public static class SecureFileAccess
{
    /// <summary>
    /// LocalSystem, Administrators, Users and Creator Owner are resolved once; the null domain
    /// means local well-known SIDs.
    /// </summary>
    private static readonly SecurityIdentifier SystemSid =
        new(WellKnownSidType.LocalSystemSid, null);

    private static readonly SecurityIdentifier AdministratorsSid =
        new(WellKnownSidType.BuiltinAdministratorsSid, null);

    private static readonly SecurityIdentifier UsersSid =
        new(WellKnownSidType.BuiltinUsersSid, null);

    private static readonly SecurityIdentifier CreatorOwnerSid =
        new(WellKnownSidType.CreatorOwnerSid, null);

    /// <summary>
    /// Creates the directory and replaces its ACL with an explicit, non-inherited one; ACL failures
    /// are swallowed.
    /// </summary>
    public static void HardenSharedDirectory(string directoryPath)
    {
        Directory.CreateDirectory(directoryPath);

        try
        {
            var security = new DirectorySecurity();

            // Protecting the ACL drops inherited entries so only the rules added below apply.
            security.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);
            security.SetOwner(AdministratorsSid);
            security.AddAccessRule(DirectoryRule(
                SystemSid,
                FileSystemRights.FullControl,
                AccessControlType.Allow));
            security.AddAccessRule(DirectoryRule(
                AdministratorsSid,
                FileSystemRights.FullControl,
                AccessControlType.Allow));

            // Users may traverse, list, create files and folders, but do not
            // inherit broad write access to existing files.
            const FileSystemRights userDirectoryRights =
                FileSystemRights.ListDirectory |
                FileSystemRights.CreateFiles |
                FileSystemRights.AppendData |
                FileSystemRights.ReadExtendedAttributes |
                FileSystemRights.ExecuteFile |
                FileSystemRights.ReadAttributes |
                FileSystemRights.ReadPermissions |
                FileSystemRights.Synchronize;
            // The create rights stay on folders: on a file the same bits mean write and append
            // data. Files created inside give users read and execute only, and their creator
            // keeps the right to modify them.
            security.AddAccessRule(new FileSystemAccessRule(
                UsersSid,
                userDirectoryRights,
                InheritanceFlags.ContainerInherit,
                PropagationFlags.None,
                AccessControlType.Allow));
            security.AddAccessRule(DirectoryRule(
                UsersSid,
                FileSystemRights.ReadAndExecute,
                AccessControlType.Allow));
            security.AddAccessRule(new FileSystemAccessRule(
                CreatorOwnerSid,
                FileSystemRights.Modify,
                InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                PropagationFlags.InheritOnly,
                AccessControlType.Allow));

            new DirectoryInfo(directoryPath).SetAccessControl(security);
        }
        catch
        {
            // Do not stop the service if ACLs cannot be changed.
        }
    }

    /// <summary>
    /// Returns false when the file is missing, the process has no user SID or the ACL cannot be
    /// applied; callers that must not go on check this.
    /// </summary>
    public static bool ProtectUserCredentialFile(string filePath)
    {
        if (!File.Exists(filePath))
        {
            return false;
        }

        try
        {
            // Outside Windows there are no ACLs here: the Unix mode limits the file to its owner.
            if (!OperatingSystem.IsWindows())
            {
                File.SetUnixFileMode(filePath, UnixFileMode.UserRead | UnixFileMode.UserWrite);
                return true;
            }

            var currentUser = WindowsIdentity.GetCurrent().User;

            if (currentUser is null)
            {
                return false;
            }

            var security = new FileSecurity();

            // Inheritance is cut off so the folder's Users entries do not reach the credential
            // file.
            security.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);
            // The writing account keeps full control so it can replace or reread the file later.
            security.AddAccessRule(FileRule(currentUser, FileSystemRights.FullControl));
            security.AddAccessRule(FileRule(SystemSid, FileSystemRights.FullControl));
            security.AddAccessRule(FileRule(AdministratorsSid, FileSystemRights.FullControl));

            new FileInfo(filePath).SetAccessControl(security);
            return true;
        }
        catch
        {
            return false;
        }
    }

    /// <summary>
    /// Makes service output readable by all signed-in users while keeping the
    /// file under administrator/LocalSystem ownership. Users can read and open
    /// the file; they cannot alter or replace it.
    /// </summary>
    public static void ProtectServiceOutputFile(string filePath)
    {
        // Does nothing for a missing file.
        if (!File.Exists(filePath))
        {
            return;
        }

        try
        {
            var security = new FileSecurity();

            // Inherited rules are dropped so Users end up with read and execute only.
            security.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);
            // Ownership goes to Administrators so a standard user cannot reset the ACL as owner.
            security.SetOwner(AdministratorsSid);
            security.AddAccessRule(FileRule(SystemSid, FileSystemRights.FullControl));
            security.AddAccessRule(FileRule(AdministratorsSid, FileSystemRights.FullControl));
            security.AddAccessRule(FileRule(UsersSid, FileSystemRights.ReadAndExecute | FileSystemRights.ListDirectory));

            new FileInfo(filePath).SetAccessControl(security);
        }
        catch
        {
            // The service must keep running even if ACL hardening cannot be
            // changed for an unusual file system.
        }
    }

    /// <summary>
    /// Rules inherit to both subfolders and files.
    /// </summary>
    private static FileSystemAccessRule DirectoryRule(
        IdentityReference identity,
        FileSystemRights rights,
        AccessControlType type)
    {
        return new FileSystemAccessRule(
            identity,
            rights,
            InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
            PropagationFlags.None,
            type);
    }

    /// <summary>
    /// Non-inheriting allow rule for a single file.
    /// </summary>
    private static FileSystemAccessRule FileRule(
        IdentityReference identity,
        FileSystemRights rights)
    {
        return new FileSystemAccessRule(
            identity,
            rights,
            AccessControlType.Allow);
    }
}
