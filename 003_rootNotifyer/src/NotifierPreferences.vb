' Persists notifier settings as indented JSON in one fixed file under the machine-wide application
' data folder. Load falls back to defaults when the file is missing or cannot be read or parsed,
' and Save creates the folder before writing.
Imports System.IO
Imports System.Text.Json

Public Class NotifierPreferences
    Private Shared ReadOnly FilePath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "root", "WindowsService", "notifier.json")

    ''' <summary>
    ''' Initializers act as defaults; the deserializer keeps them for any property the JSON file
    ''' omits.
    ''' </summary>
    Public Property OperationType As Integer = 4
    Public Property IntervalSeconds As Integer = 20
    Public Property StoredProcedure As String = "get_data"
    Public Property PrinterName As String = ""
    Public Property Language As String = "Makedonski"
    ' Public manifest with the installer URL and its SHA-256 checksum.
    Public Property UpdateManifestUrl As String = "https://updates.example/root-notifier/update.json"

    Public Shared Function Load() As NotifierPreferences
        Try
            If File.Exists(FilePath) Then
                ' Any read or parse exception is swallowed by the empty Catch, so a corrupt file
                ' yields a fresh default instance.
                Return JsonSerializer.Deserialize(Of NotifierPreferences)(File.ReadAllText(FilePath))
            End If
        Catch
        End Try

        Return New NotifierPreferences()
    End Function

    Public Shared Sub Save(value As NotifierPreferences)
        Dim folder = Path.GetDirectoryName(FilePath)
        If folder IsNot Nothing Then Directory.CreateDirectory(folder)
        ' Save has no error handling, so write failures reach the caller.
        File.WriteAllText(FilePath, JsonSerializer.Serialize(value, New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub
End Class
