' Lets the user choose the receipt printer from the printers installed in Windows and store it in
' the notifier preferences. Opening the window and pressing refresh both run LoadPrinters, which
' fills the combo box, preselects a printer and writes a status line. Save writes the chosen name
' back and closes with a true dialog result. Cancel closes with false.
Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Media

Partial Public Class PrinterSettingsWindow
    Inherits Window

    Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf PrinterSettingsWindow_Loaded
    End Sub

    Private Sub PrinterSettingsWindow_Loaded(sender As Object, e As RoutedEventArgs)
        LoadPrinters()
    End Sub

    Private Sub LoadPrinters()
        ' The saved name is read again on every load, so a refresh replaces any unsaved selection
        ' with the stored one.
        Dim savedPrinter = NotifierPreferences.Load().PrinterName
        ' Names are sorted case-insensitively under the current culture for display. The lookups
        ' below match names using ordinal ignore-case comparison.
        Dim printers = PrinterSettings.InstalledPrinters.
            Cast(Of String)().
            OrderBy(Function(name) name, StringComparer.CurrentCultureIgnoreCase).
            ToList()

        PrintersComboBox.ItemsSource = printers

        If printers.Count = 0 Then
            PrintersComboBox.IsEnabled = False
            StatusTextBlock.Text = "Нема инсталирани или достапни printer-и во Windows."
            Return
        End If

        PrintersComboBox.IsEnabled = True

        Dim selectedPrinter = printers.FirstOrDefault(
            Function(name) String.Equals(name, savedPrinter, StringComparison.OrdinalIgnoreCase))

        ' The fallback order is the saved printer, then the Windows default printer, then the
        ' first sorted name. For example, if the saved printer was removed but the default is
        ' still installed, the default is selected.
        If String.IsNullOrWhiteSpace(selectedPrinter) Then
            Dim defaultPrinter = New PrinterSettings().PrinterName
            selectedPrinter = printers.FirstOrDefault(
                Function(name) String.Equals(name, defaultPrinter, StringComparison.OrdinalIgnoreCase))
        End If

        If String.IsNullOrWhiteSpace(selectedPrinter) Then
            selectedPrinter = printers(0)
        End If

        PrintersComboBox.SelectedItem = selectedPrinter

        ' The warning shows even though a fallback is selected, so the user knows the stored
        ' choice was not applied until they save.
        If Not String.IsNullOrWhiteSpace(savedPrinter) AndAlso
           Not printers.Any(Function(name) String.Equals(name, savedPrinter, StringComparison.OrdinalIgnoreCase)) Then
            StatusTextBlock.Text = "Претходно избраниот printer не е достапен. Изберете друг printer."
        Else
            StatusTextBlock.Text = $"Достапни printer-и: {printers.Count}."
        End If
    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
        LoadPrinters()
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedPrinter = TryCast(PrintersComboBox.SelectedItem, String)
        If String.IsNullOrWhiteSpace(selectedPrinter) Then
            ShowError("Изберете достапен printer пред зачувување.")
            Return
        End If

        Try
            ' Reloading before setting only the printer name keeps the other stored preferences
            ' unchanged. If saving fails, the message goes to the status line and the window stays
            ' open.
            Dim preferences = NotifierPreferences.Load()
            preferences.PrinterName = selectedPrinter
            NotifierPreferences.Save(preferences)
            DialogResult = True
            Close()
        Catch ex As Exception
            ShowError("Подесувањето за printer не може да се зачува: " & ex.Message)
        End Try
    End Sub

    Private Sub ShowError(message As String)
        StatusTextBlock.Foreground = New SolidColorBrush(Color.FromRgb(255, 179, 107))
        StatusTextBlock.Text = message
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub
End Class
