Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' AppUpdateService against a manifest served on 127.0.0.1, and TextEncodingRepair.
''' </summary>
Public Class UpdateAndTextTests
    ''' <summary>
    ''' Serves Manifest for any .json path and Installer for anything else.
    ''' </summary>
    Private NotInheritable Class UpdateServer
        Implements IDisposable

        Private ReadOnly _listener As New HttpListener()
        Public ReadOnly BaseUrl As String
        Public Property Manifest As String = ""
        Public Property Installer As Byte() = {}
        ' The installer's second half is sent this long after its first.
        Public Property InstallerPause As TimeSpan = TimeSpan.Zero

        Public Sub New()
            ' Port 0 lets the system pick a free loopback port; the probe is stopped so that
            ' HttpListener can bind it.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            BaseUrl = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
            probe.Stop()
            _listener.Prefixes.Add(BaseUrl)
            _listener.Start()
            ' The serving loop runs on the thread pool and is not awaited.
            Task.Run(AddressOf ServeAsync)
            ' Saved preferences point the manifest URL at this server, which is where CheckAsync
            ' looks.
            NotifierPreferences.Save(New NotifierPreferences() With {.UpdateManifestUrl = BaseUrl & "update.json"})
        End Sub

        Private Async Function ServeAsync() As Task
            ' Once Dispose closes the listener, GetContextAsync throws and the Catch ends the
            ' loop.
            While _listener.IsListening
                Dim context As HttpListenerContext
                Try
                    context = Await _listener.GetContextAsync()
                Catch
                    Return
                End Try
                ' Any path ending in ".json" gets the manifest as UTF-8, and anything else the
                ' installer bytes.
                Dim body = If(context.Request.Url.AbsolutePath.EndsWith(".json"), Encoding.UTF8.GetBytes(Manifest), Installer)
                ' The body goes in two halves: "not the installer" is 17 bytes, sent as 8 and then
                ' 9.
                Await context.Response.OutputStream.WriteAsync(body, 0, body.Length \ 2)
                ' A reference comparison: only the Installer array waits, so manifests are sent
                ' without a pause.
                If body Is Installer Then Await Task.Delay(InstallerPause)
                Await context.Response.OutputStream.WriteAsync(body, body.Length \ 2, body.Length - body.Length \ 2)
                context.Response.Close()
            End While
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Close()
        End Sub
    End Class

    Private Shared Function Manifest(version As String, checksum As String) As String
        ' Doubled braces are literal braces inside the interpolated string.
        Return $"{{""version"":""{version}"",""downloadUrl"":""https://updates.example/setup.exe"",""sha256"":""{checksum}"",""notes"":""Fixes"",""notesMk"":""Поправки""}}"
    End Function

    <Fact>
    Public Async Function NewerVersionComesBackWithItsNotes() As Task
        Using server As New UpdateServer()
            server.Manifest = Manifest("99.1.0", New String("a"c, 64))

            Dim update = Await AppUpdateService.CheckAsync()

            ' The 64 lowercase "a" come back as uppercase, and "99.1.0" as Version(99, 1, 0).
            Assert.Equal((New Version(99, 1, 0), New String("A"c, 64), "Fixes", "Поправки"), (update.Version, update.Sha256, update.Notes, update.NotesMacedonian))
        End Using
    End Function

    <Fact>
    Public Async Function OlderVersionOrShortChecksumGivesNothing() As Task
        Using server As New UpdateServer()
            ' A version older than the running one gives Nothing.
            server.Manifest = Manifest("0.0.1", New String("a"c, 64))
            Assert.Null(Await AppUpdateService.CheckAsync())
            ' A 63-character checksum gives Nothing even for a newer version.
            server.Manifest = Manifest("99.1.0", New String("a"c, 63))
            Assert.Null(Await AppUpdateService.CheckAsync())
        End Using
    End Function

    <Fact>
    Public Async Function SlowDownloadWithAWrongChecksumThrowsAndDeletesTheFile() As Task
        Using server As New UpdateServer()
            server.Installer = Encoding.UTF8.GetBytes("not the installer")
            ' A slow connection: the download takes longer than a manifest check may.
            server.InstallerPause = TimeSpan.FromSeconds(13)
            ' Built directly, with no manifest; its checksum does not match the served bytes.
            Dim update As New AppUpdateInfo() With {.Version = New Version(99, 2, 0), .DownloadUrl = server.BaseUrl & "setup.exe", .Sha256 = New String("0"c, 64)}

            Await Assert.ThrowsAsync(Of InvalidDataException)(Function() AppUpdateService.DownloadAndInstallAsync(update))

            ' The temp file is named from the version, and after the mismatch it must be gone.
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "root-Notifier-Setup-99.2.0.exe")))
        End Using
    End Function

    <Fact>
    Public Sub NormalizeRepairsMojibakeCyrillicAndKeepsOtherText()
        ' Code page 1251 needs this provider on .NET Core.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        ' Mojibake is made by reading UTF-8 bytes as code page 1251.
        Dim mojibake = Encoding.GetEncoding(1251).GetString(Encoding.UTF8.GetBytes("Ресторан Пица"))

        Assert.Equal("Ресторан Пица", TextEncodingRepair.Normalize(mojibake))
        ' Correct Cyrillic and Latin text pass through unchanged.
        Assert.Equal("Ресторан Пица", TextEncodingRepair.Normalize("Ресторан Пица"))
        Assert.Equal("Pizza Place", TextEncodingRepair.Normalize("Pizza Place"))
    End Sub
End Class

Public Class TranslationTests
    <Fact>
    Public Sub TranslateGivesEachLanguageOfAKnownTextAndLeavesOtherTextAlone()
        Dim albanian = TranslateX.BriroRioTextTranslation.Translate("Прифати", TranslateX.LanguageX.Albanian)
        Dim english = TranslateX.BriroRioTextTranslation.Translate("Прифати", TranslateX.LanguageX.English)

        Assert.Equal(("Prano", "Accept"), (albanian, english))
        ' A translated text maps back from any language: English to Makedonski gives the original
        ' key.
        Assert.Equal("Прифати", TranslateX.BriroRioTextTranslation.Translate(english, TranslateX.LanguageX.Makedonski))
        Assert.Equal("Accept", TranslateX.BriroRioTextTranslation.Translate(albanian, TranslateX.LanguageX.English))
        ' A text with no known translation is returned as given.
        Assert.Equal("#42 · 650", TranslateX.BriroRioTextTranslation.Translate("#42 · 650", TranslateX.LanguageX.English))
    End Sub
End Class
