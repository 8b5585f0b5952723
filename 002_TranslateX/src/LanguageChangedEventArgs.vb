''' <summary>
''' Event data that carries the newly chosen language to LanguageChanged subscribers.
''' </summary>
Public Class LanguageChangedEventArgs
	Inherits EventArgs
	Public ReadOnly Property Language As LanguageX
	Public Sub New(ByVal language As LanguageX)
		MyBase.New()
		_Language = language
	End Sub
End Class
