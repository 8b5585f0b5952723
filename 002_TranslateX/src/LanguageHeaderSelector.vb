' A combo box that lists three languages under their own display names and keeps the shared
' current language in step with the user's pick. Each selection writes
' TranslationManager.CurrentLanguage. LanguageChanged is raised only after construction, and only
' for a real change.
Imports System.Windows.Controls
Public Class LanguageHeaderSelector
	Inherits ComboBox
	Public Event LanguageChanged As EventHandler(Of LanguageChangedEventArgs)
	Private _selectedLanguage As LanguageX
	Private _isInitialized As Boolean
	Public Sub New()
		Me.ItemsSource = New LanguageOption() {
			New LanguageOption(LanguageX.Makedonski, MacedonianName()),
			New LanguageOption(LanguageX.Albanian, "Shqip"),
			New LanguageOption(LanguageX.English, "English")
		}

		' _isInitialized is still False here, so selecting the current language below only updates
		' state and raises no LanguageChanged.
		_selectedLanguage = TranslateX.TranslationManager.CurrentLanguage
		SelectedLanguage = TranslateX.TranslationManager.CurrentLanguage

		_isInitialized = True
	End Sub

	Public Property SelectedLanguage As LanguageX
		Get
			Dim selectedOption = TryCast(SelectedItem, LanguageOption)
			If selectedOption Is Nothing Then
				Return TranslateX.TranslationManager.CurrentLanguage
			End If

			Return selectedOption.Language
		End Get
		Set(ByVal value As LanguageX)
			' A value with no matching option clears the selection. The handler then returns early
			' and leaves CurrentLanguage unchanged.
			SelectedItem = Items.Cast(Of LanguageOption)().FirstOrDefault(Function(optionItem) optionItem.Language = value)
		End Set
	End Property

	Protected Overrides Sub OnSelectionChanged(ByVal e As SelectionChangedEventArgs)
		MyBase.OnSelectionChanged(e)

		Dim selectedOption = TryCast(SelectedItem, LanguageOption)
		If selectedOption Is Nothing Then
			Return
		End If

		Dim newLanguage = selectedOption.Language
		TranslateX.TranslationManager.CurrentLanguage = newLanguage
		' CurrentLanguage is written above on every selection. The event fires only when the
		' language differs from the last one recorded in _selectedLanguage.
		If _isInitialized AndAlso newLanguage <> _selectedLanguage Then
			_selectedLanguage = newLanguage
			RaiseEvent LanguageChanged(Me, New LanguageChangedEventArgs(newLanguage))
		End If
	End Sub

	''' <summary>
	''' Builds the Makedonski option's label from UTF-16 code points.
	''' </summary>
	Private Shared Function MacedonianName() As String
		Return ChrW(&H41C) & ChrW(&H430) & ChrW(&H43A) & ChrW(&H435) & ChrW(&H434) & ChrW(&H43E) & ChrW(&H43D) & ChrW(&H441) & ChrW(&H43A) & ChrW(&H438)
	End Function
End Class
