Imports System.Windows

Public NotInheritable Class WpfTextLocalizer
	Private Sub New()
	End Sub
	''' <summary>
	''' Walks the logical tree from root and passes through BriroRioTextTranslation every window
	''' title, TextBlock text and string Content of buttons and other content controls; user input
	''' (TextBox, PasswordBox) is left alone. Only texts that change are set, so bindings stay.
	''' </summary>
	Public Shared Sub Apply(ByVal root As DependencyObject, ByVal language As LanguageX)
		Dim window = TryCast(root, Window)
		If window IsNot Nothing Then
			Dim title = BriroRioTextTranslation.Translate(window.Title, language)
			If title <> window.Title Then window.Title = title
		End If

		Dim textBlock = TryCast(root, Controls.TextBlock)
		If textBlock IsNot Nothing Then
			Dim text = BriroRioTextTranslation.Translate(textBlock.Text, language)
			If text <> textBlock.Text Then textBlock.Text = text
		End If

		Dim contentControl = TryCast(root, Controls.ContentControl)
		Dim content = TryCast(contentControl?.Content, String)
		If content IsNot Nothing Then
			Dim translated = BriroRioTextTranslation.Translate(content, language)
			If translated <> content Then contentControl.Content = translated
		End If

		For Each child In LogicalTreeHelper.GetChildren(root).OfType(Of DependencyObject)().ToList()
			Apply(child, language)
		Next
	End Sub
End Class
