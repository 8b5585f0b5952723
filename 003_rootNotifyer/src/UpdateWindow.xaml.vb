' Shows an available update in the current interface language and reports the user's choice
' through DialogResult. The constructor builds the version line and picks release notes for the
' language. When those notes are blank it uses a built-in sentence, and it then sets the fixed
' labels. Every helper switches on TranslationManager.CurrentLanguage, and any language other than
' Albanian or English falls through to the Macedonian text.
Imports TranslateX

Partial Public Class UpdateWindow
    Public Sub New(update As AppUpdateInfo)
        InitializeComponent()
        VersionTextBlock.Text = VersionText(update.Version)
        Dim notes = SelectedNotes(update)
        ' Notes fall back twice: with English selected, a blank NotesEnglish falls back to Notes,
        ' and if that is also blank the English FallbackNotes sentence is shown.
        NotesTextBlock.Text = If(String.IsNullOrWhiteSpace(notes), FallbackNotes(), notes)
        ApplyLanguage()
    End Sub

    Private Function SelectedNotes(update As AppUpdateInfo) As String
        ' Language-specific notes are used only when they hold non-whitespace text; otherwise the
        ' shared Notes value is returned, and that value may itself be blank.
        Select Case TranslationManager.CurrentLanguage
            Case LanguageX.Albanian
                Return If(String.IsNullOrWhiteSpace(update.NotesAlbanian), update.Notes, update.NotesAlbanian)
            Case LanguageX.English
                Return If(String.IsNullOrWhiteSpace(update.NotesEnglish), update.Notes, update.NotesEnglish)
            Case Else
                Return If(String.IsNullOrWhiteSpace(update.NotesMacedonian), update.Notes, update.NotesMacedonian)
        End Select
    End Function

    Private Sub ApplyLanguage()
        Select Case TranslationManager.CurrentLanguage
            Case LanguageX.Albanian
                WindowTitleTextBlock.Text = "root Notifier · Përditësim"
                HeadingTextBlock.Text = "Version i ri në dispozicion"
                ChangesTitleTextBlock.Text = "Çfarë ka të re"
                SafetyTextBlock.Text = "Instaluesi verifikohet para se të hapet."
                LaterButton.Content = "Më vonë"
                InstallButton.Content = "Përditëso tani"

            Case LanguageX.English
                WindowTitleTextBlock.Text = "root Notifier · Update"
                HeadingTextBlock.Text = "A new version is available"
                ChangesTitleTextBlock.Text = "What's new"
                SafetyTextBlock.Text = "The installer is verified before it opens."
                LaterButton.Content = "Later"
                InstallButton.Content = "Update now"

            Case Else
                WindowTitleTextBlock.Text = "root Notifier · Ажурирање"
                HeadingTextBlock.Text = "Достапна е нова верзија"
                ChangesTitleTextBlock.Text = "Што е ново"
                SafetyTextBlock.Text = "Инсталерот се проверува пред да се отвори."
                LaterButton.Content = "Подоцна"
                InstallButton.Content = "Ажурирај сега"
        End Select
    End Sub

    ''' <summary>
    ''' The version is inserted with Version.ToString, so only the components it was created with
    ''' appear; for example, a Version built as 2.1 prints as "2.1".
    ''' </summary>
    Private Function VersionText(version As Version) As String
        Select Case TranslationManager.CurrentLanguage
            Case LanguageX.Albanian
                Return "Versioni " & version.ToString() & " është gati për instalim."
            Case LanguageX.English
                Return "Version " & version.ToString() & " is ready to install."
            Case Else
                Return "Верзијата " & version.ToString() & " е подготвена за инсталација."
        End Select
    End Function

    Private Function FallbackNotes() As String
        Select Case TranslationManager.CurrentLanguage
            Case LanguageX.Albanian
                Return "Ky version përmban përmirësime dhe korrigjime të reja."
            Case LanguageX.English
                Return "This version contains new improvements and fixes."
            Case Else
                Return "Оваа верзија содржи нови подобрувања и поправки."
        End Select
    End Function

    Private Sub LaterButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Setting DialogResult closes a window shown with ShowDialog and makes that call return
        ' False, so the caller sees that the update was declined.
        DialogResult = False
    End Sub

    Private Sub InstallButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' ShowDialog then returns True, which tells the caller that the user chose to update now.
        DialogResult = True
    End Sub
End Class
