Public NotInheritable Class BriroRioTextTranslation
	Private Sub New()
	End Sub
	''' <summary>
	''' Returns text unchanged for every language; the language argument is not used.
	''' </summary>
	Public Shared Function Translate(ByVal text As String, ByVal language As LanguageX) As String
		Return text
	End Function
End Class
