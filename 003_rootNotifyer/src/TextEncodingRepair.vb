' Restores Cyrillic text whose UTF-8 bytes were decoded as Windows-1251 by mistake. Any other text
' is returned unchanged.
Imports System.Text

Public NotInheritable Class TextEncodingRepair
    Private Sub New()
    End Sub

    Public Shared Function Normalize(value As String) As String
        ' The work is skipped unless the text contains Р or С, which is what Windows-1251 shows
        ' for UTF-8 Cyrillic lead bytes.
        If String.IsNullOrEmpty(value) OrElse (Not value.Contains("Р") AndAlso Not value.Contains("С")) Then
            Return value
        End If

        Try
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            Dim repaired = Encoding.UTF8.GetString(Encoding.GetEncoding(1251).GetBytes(value))
            ' The repair is kept only if it has no replacement characters and contains Cyrillic
            ' letters. Any failure returns the input.
            If Not repaired.Contains("�"c) AndAlso CyrillicLetterCount(repaired) > 0 Then
                Return repaired
            End If
        Catch
        End Try

        Return value
    End Function

    Private Shared Function CyrillicLetterCount(value As String) As Integer
        Return value.Count(Function(character) AscW(character) >= &H400 AndAlso AscW(character) <= &H4FF)
    End Function
End Class
