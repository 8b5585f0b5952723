' Appends timestamped, level-tagged lines to a debug log under the user's local application data.
' Once the file reaches 2 MiB it is rotated into at most five numbered archives. One lock
' serializes writes and every failure is swallowed, so logging never throws to its callers.
Imports System.IO

Public NotInheritable Class AppDebugLogger
    Private Const MaximumLogBytes As Long = 2 * 1024 * 1024
    Private Const MaximumArchiveFiles As Integer = 5
    Private Shared ReadOnly Gate As New Object()
    Private Shared ReadOnly LogPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "root", "Notifier", "notifier-debug.log")

    Private Sub New()
    End Sub

    Public Shared Sub Write(message As String, Optional level As String = "INFO")
        SyncLock Gate
            Try
                Dim folder = Path.GetDirectoryName(LogPath)
                If folder IsNot Nothing Then Directory.CreateDirectory(folder)
                RotateIfNeeded()
                ' A Nothing level becomes INFO, and other levels are trimmed and upper-cased, so "
                ' warn " is written as [WARN].
                Dim safeLevel = If(level, "INFO").Trim().ToUpperInvariant()
                File.AppendAllText(LogPath,
                    $"{DateTimeOffset.Now:yyyy-MM-dd HH:mm:ss.fff zzz} [{safeLevel}] {message}{Environment.NewLine}")
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Public Shared Sub [Error](message As String, Optional exception As Exception = Nothing)
        Write(If(exception Is Nothing, message, message & " | " & exception.ToString()), "ERROR")
    End Sub

    Private Shared Sub RotateIfNeeded()
        ' The size is checked before appending, so the live file can end one entry past 2,097,152
        ' bytes before it rotates.
        If Not File.Exists(LogPath) OrElse New FileInfo(LogPath).Length < MaximumLogBytes Then Return
        ' Archives are shifted oldest first: .4 to .5 (overwriting it), .3 to .4, down to .1 to
        ' .2, and then the live log becomes .1.
        For index = MaximumArchiveFiles - 1 To 1 Step -1
            Dim source = LogPath & "." & index.ToString()
            Dim destination = LogPath & "." & (index + 1).ToString()
            If File.Exists(source) Then File.Move(source, destination, overwrite:=True)
        Next
        File.Move(LogPath, LogPath & ".1", overwrite:=True)
    End Sub
End Class
