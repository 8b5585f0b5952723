''' <summary>
''' The three supported languages. Makedonski is zero, which is the enum's default value.
''' </summary>
Public Enum LanguageX
	Makedonski = 0
	Albanian = 1
	English = 2
End Enum
