' Checks a JSON update manifest and installs a newer build. CheckAsync reads the manifest from the
' URL in the notifier preferences and requires a parsable version, a download URL and a
' 64-character SHA-256. It returns an AppUpdateInfo only when that version is newer than the
' running assembly, and otherwise returns Nothing. DownloadAndInstallAsync takes that result,
' saves the installer to the temp folder, compares its hash and launches it elevated. Network and
' JSON parse errors propagate to the caller.
Imports System.Net.Http
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.IO

Public NotInheritable Class AppUpdateInfo
    Public Property Version As New Version(0, 0, 0)
    Public Property DownloadUrl As String = ""
    Public Property Sha256 As String = ""
    Public Property Notes As String = ""
    Public Property NotesMacedonian As String = ""
    Public Property NotesAlbanian As String = ""
    Public Property NotesEnglish As String = ""
End Class

Public NotInheritable Class AppUpdateService
    ''' <summary>
    ''' One shared client serves the manifest checks with a 12-second timeout. The installer of tens
    ''' of megabytes has its own client, whose timeout leaves room for a slow connection.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(12)}
    Private Shared ReadOnly DownloadClient As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(30)}

    Private Sub New()
    End Sub

    Private Shared Function ReadText(element As JsonElement, name As String) As String
        Dim value As JsonElement
        ' A missing property, or one that is not a JSON string, yields an empty string rather than
        ' Nothing, so the checks below need no null tests.
        Return If(element.TryGetProperty(name, value) AndAlso value.ValueKind = JsonValueKind.String,
            If(value.GetString(), ""), "")
    End Function

    Public Shared Async Function CheckAsync() As Task(Of AppUpdateInfo)
        Dim json = Await Client.GetStringAsync(NotifierPreferences.Load().UpdateManifestUrl)
        Using document = JsonDocument.Parse(json)
            Dim root = document.RootElement
            Dim versionText = ReadText(root, "version")
            Dim downloadUrl = ReadText(root, "downloadUrl")
            ' Spaces are removed and letters upper-cased so that a grouped hex digest still passes
            ' the 64-character length test.
            Dim checksum = ReadText(root, "sha256").Replace(" ", "").ToUpperInvariant()
            Dim notes = ReadText(root, "notes")

            Dim latest As Version = Nothing
            If Not Version.TryParse(versionText, latest) OrElse String.IsNullOrWhiteSpace(downloadUrl) OrElse
               checksum.Length <> 64 Then Return Nothing

            Dim current = Assembly.GetExecutingAssembly().GetName().Version
            If current IsNot Nothing AndAlso latest <= current Then Return Nothing

            Return New AppUpdateInfo() With {
                .Version = latest,
                .DownloadUrl = downloadUrl,
                .Sha256 = checksum,
                .Notes = notes,
                .NotesMacedonian = ReadText(root, "notesMk"),
                .NotesAlbanian = ReadText(root, "notesSq"),
                .NotesEnglish = ReadText(root, "notesEn")
            }
        End Using
    End Function

    Public Shared Async Function DownloadAndInstallAsync(update As AppUpdateInfo) As Task
        ' The version becomes part of the file name, so version 1.3 is saved as
        ' root-Notifier-Setup-1.3.exe.
        Dim installerPath = Path.Combine(Path.GetTempPath(), "root-Notifier-Setup-" & update.Version.ToString() & ".exe")
        Dim installerBytes = Await DownloadClient.GetByteArrayAsync(update.DownloadUrl)
        Await File.WriteAllBytesAsync(installerPath, installerBytes)

        ' Convert.ToHexString yields upper-case hex, and the comparison ignores case as well.
        Dim actualHash = Convert.ToHexString(SHA256.HashData(installerBytes))
        If Not String.Equals(actualHash, update.Sha256, StringComparison.OrdinalIgnoreCase) Then
            ' On a mismatch the saved file is deleted before the exception is thrown, so no
            ' unmatched installer is left in the temp folder.
            File.Delete(installerPath)
            Throw New InvalidDataException("Update verification failed (SHA-256 mismatch).")
        End If

        ' The installer performs its normal Windows administrator elevation prompt.
        Process.Start(New ProcessStartInfo(installerPath) With {.UseShellExecute = True, .Verb = "runas"})
    End Function
End Class
