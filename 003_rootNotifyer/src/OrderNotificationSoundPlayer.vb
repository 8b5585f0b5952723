' Loads three embedded WAV clips into memory when constructed and plays each one on request
' through its own SoundPlayer. Each clip is copied into a MemoryStream, which is kept in a shared
' list so it outlives the resource stream. Load and play failures are logged and swallowed. A clip
' that fails to load is left as Nothing, and its play method then does nothing. Dispose releases
' the players first and their buffers second, and only once.
Imports System.ComponentModel
Imports System.IO
Imports System.Media
Imports System.Reflection

Public NotInheritable Class OrderNotificationSoundPlayer
    Implements IDisposable

    Private Const FirstSoundResource As String = "root_Notifyer.Sounds.OrderNotificationFirst.wav"
    Private Const SecondSoundResource As String = "root_Notifyer.Sounds.OrderNotificationSecond.wav"
    Private Const ThirdSoundResource As String = "root_Notifyer.Sounds.OrderNotificationThird.wav"

    ''' <summary>
    ''' Owns every buffer handed to a player. A buffer added before a failed Load stays here and is
    ''' still released by Dispose.
    ''' </summary>
    Private ReadOnly _streams As New List(Of MemoryStream)()
    Private ReadOnly _firstPlayer As SoundPlayer
    Private ReadOnly _secondPlayer As SoundPlayer
    Private ReadOnly _thirdPlayer As SoundPlayer
    Private _disposed As Boolean

    Public Sub New()
        _firstPlayer = LoadPlayer(FirstSoundResource)
        _secondPlayer = LoadPlayer(SecondSoundResource)
        _thirdPlayer = LoadPlayer(ThirdSoundResource)
    End Sub

    Public Sub PlayFirst()
        Play(_firstPlayer, "first")
    End Sub

    Public Sub PlaySecond()
        Play(_secondPlayer, "second")
    End Sub

    Public Sub PlayThird()
        Play(_thirdPlayer, "third")
    End Sub

    Private Function LoadPlayer(resourceName As String) As SoundPlayer
        Try
            Using source = GetType(OrderNotificationSoundPlayer).Assembly.GetManifestResourceStream(resourceName)
                If source Is Nothing Then
                    Throw New InvalidOperationException($"Embedded sound resource '{resourceName}' was not found.")
                End If

                ' The Using block closes the manifest stream on exit, so its bytes are copied into
                ' a buffer that the player can keep reading.
                Dim buffer = New MemoryStream()
                source.CopyTo(buffer)
                ' Rewinds after CopyTo so Load reads the WAV from its start.
                buffer.Position = 0
                _streams.Add(buffer)

                Dim player As New SoundPlayer(buffer)
                ' Reads the clip now, so a bad resource surfaces during construction rather than
                ' at play time.
                player.Load()
                Return player
            End Using
        Catch ex As Exception
            AppDebugLogger.Error($"Order notification sound '{resourceName}' could not be loaded.", ex)
            ' Returning Nothing keeps one missing clip from failing the whole constructor.
            Return Nothing
        End Try
    End Function

    Private Shared Sub Play(player As SoundPlayer, stageName As String)
        If player Is Nothing Then
            Return
        End If

        Try
            ' Returns without waiting for the clip to finish.
            player.Play()
        Catch ex As Exception
            AppDebugLogger.Error($"Order notification sound stage '{stageName}' could not be played.", ex)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        _disposed = True

        For Each player As SoundPlayer In {_firstPlayer, _secondPlayer, _thirdPlayer}
            If player Is Nothing Then
                Continue For
            End If

            player.Stop()
            player.Dispose()
        Next

        ' Buffers are released after the players, because the players read from them.
        For Each stream In _streams
            stream.Dispose()
        Next
        _streams.Clear()
    End Sub
End Class
