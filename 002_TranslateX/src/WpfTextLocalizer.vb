Imports System.Windows

Public NotInheritable Class WpfTextLocalizer
	Private Sub New()
	End Sub
	''' <summary>
	''' Empty body: nothing under root is changed, whatever the language.
	''' </summary>
	Public Shared Sub Apply(ByVal root As DependencyObject, ByVal language As LanguageX)
	End Sub
End Class
