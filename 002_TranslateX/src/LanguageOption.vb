''' <summary>
''' An immutable pairing of a language with its label. ToString returns the label, so combo box
''' items display it as their text.
''' </summary>
Public NotInheritable Class LanguageOption
	Public ReadOnly Property Language As LanguageX
	Public ReadOnly Property DisplayName As String

	Public Sub New(ByVal language As LanguageX, ByVal displayName As String)
		Me._Language = language
		Me._DisplayName = displayName
	End Sub

	Public Overrides Function ToString() As String
		Return DisplayName
	End Function
End Class
