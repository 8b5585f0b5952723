''' <summary>
''' A non-instantiable holder of the process-wide current language, which starts as Makedonski.
''' </summary>
Public NotInheritable Class TranslationManager
	Public Shared Property CurrentLanguage As LanguageX = LanguageX.Makedonski
	Private Sub New()

	End Sub
End Class
