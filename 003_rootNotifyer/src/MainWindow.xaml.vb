Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports RootWindowsService.Configuration
Imports TranslateX

''' <summary>
''' The notifier's main window: login, the order list fed by OrderPollingService, the order actions
''' and the tray behaviour. Closing only hides it; ExitFromTray ends the application.
''' </summary>
Partial Public Class MainWindow
    ''' <summary>
    ''' Read once here and used for the poll interval and for every PollAsync call; printing and
    ''' language changes reload the stored preferences instead, so changes made after startup never
    ''' reach this copy.
    ''' </summary>
    Private ReadOnly _preferences As NotifierPreferences
    Private ReadOnly _notifications As New NotificationManager()
    Private ReadOnly _pollTimer As New DispatcherTimer()
    ''' <summary>
    ''' Holds the list from the last ShowOrders; each poll replaces it with new objects, so a status
    ''' set by MarkOrderStatus lasts only until the next feed.
    ''' </summary>
    Private _orders As New List(Of OrderNotification)()
    ''' <summary>
    ''' True from the start of a tick until its Finally, so a tick that comes while a poll is still
    ''' awaiting returns at once.
    ''' </summary>
    Private _polling As Boolean
    ''' <summary>
    ''' While False, OnClosing hides the window instead of closing it; only ExitFromTray sets it.
    ''' </summary>
    Private _exiting As Boolean
    ''' <summary>
    ''' Keeps the update check to one per window, however often OnContentRendered runs.
    ''' </summary>
    Private _updateChecked As Boolean

    Public Sub New()
        _preferences = NotifierPreferences.Load()
        ' The language is set before InitializeComponent makes the header's LanguageHeaderSelector.
        Dim language As LanguageX
        ' A stored value that is not a LanguageX name fails TryParse, and TranslationManager keeps
        ' its current language.
        If [Enum].TryParse(_preferences.Language, language) Then TranslationManager.CurrentLanguage = language
        InitializeComponent()

        ' The interval is set only here, so a changed IntervalSeconds takes effect only in a new
        ' window.
        _pollTimer.Interval = TimeSpan.FromSeconds(_preferences.IntervalSeconds)
        AddHandler _pollTimer.Tick, AddressOf PollTimer_Tick

        ' On start the first stored user with IsActive goes straight to the orders view; with
        ' none, or with an unreadable store, the panels stay as the XAML sets them.
        Dim activeUser = LoadUsers().FirstOrDefault(Function(user) user.IsActive)
        If activeUser IsNot Nothing Then ShowOrdersView(activeUser)
    End Sub

    ''' <summary>
    ''' The texts passed in are the Macedonian keys and the services' messages; as TranslationTests
    ''' shows, a text with no known translation comes back unchanged.
    ''' </summary>
    Private Shared Function Localized(text As String) As String
        Return BriroRioTextTranslation.Translate(text, TranslationManager.CurrentLanguage)
    End Function

    ''' <summary>
    ''' Any failure to read the store is logged and becomes an empty list, so callers never see the
    ''' exception.
    ''' </summary>
    Private Shared Function LoadUsers() As List(Of ServiceUserLogin)
        Try
            ' Login and logout pass these same arguments to Save, so the window reads and writes
            ' one store.
            Return EncryptedServiceUserStore.Load(Nothing, DataProtectionScope.LocalMachine)
        Catch ex As Exception
            AppDebugLogger.Error("The stored BriroRio users could not be read.", ex)
            Return New List(Of ServiceUserLogin)()
        End Try
    End Function

    Private Async Sub LoginButton_Click(sender As Object, e As RoutedEventArgs)
        ' Disabled so that a second click cannot start a parallel login; the Finally enables it
        ' again on every path, the early Return included.
        LoginButton.IsEnabled = False
        LoginErrorTextBlock.Text = ""
        Try
            Dim result = Await BrirorioLoginService.ValidateAsync(UsernameTextBox.Text, LoginPasswordBox.Password)
            If Not result.IsSuccess Then
                LoginErrorTextBlock.Text = Localized(result.ErrorMessage)
                Return
            End If

            ' The service reads this store: the user replaces an entry of the same name or is added.
            Dim users = LoadUsers()
            ' Names differing only in case count as one entry; the other entries keep their
            ' IsActive values, and the constructor takes the first active one on the next start.
            users.RemoveAll(Function(user) String.Equals(user.Username, result.Username, StringComparison.OrdinalIgnoreCase))
            ' The username is the one the service returned, not the text box; the typed password
            ' is stored with it.
            Dim login As New ServiceUserLogin() With {
                .Username = result.Username,
                .Password = LoginPasswordBox.Password,
                .CompanyName = result.CompanyName,
                .UserDisplayName = result.UserDisplayName,
                .Language = TranslationManager.CurrentLanguage.ToString(),
                .IsActive = True
            }
            users.Add(login)
            ' If the save throws, the Catch shows its message and the orders view is not shown,
            ' although the login was valid.
            EncryptedServiceUserStore.Save(users, Nothing, DataProtectionScope.LocalMachine)
            LoginPasswordBox.Clear()
            ShowOrdersView(login)
        Catch ex As Exception
            AppDebugLogger.Error("Login could not be completed.", ex)
            ' The exception text is shown untranslated.
            LoginErrorTextBlock.Text = ex.Message
        Finally
            LoginButton.IsEnabled = True
        End Try
    End Sub

    Private Sub ShowOrdersView(user As ServiceUserLogin)
        ' As UpdateAndTextTests shows, Normalize turns Cyrillic text whose UTF-8 bytes were read
        ' as code page 1251 back into Cyrillic and leaves other text unchanged.
        UserTextBlock.Text = TextEncodingRepair.Normalize(user.UserDisplayName)
        CompanyTextBlock.Text = TextEncodingRepair.Normalize(user.CompanyName)
        LoginPanel.Visibility = Visibility.Collapsed
        OrdersPanel.Visibility = Visibility.Visible
        ' Run before any orders arrive, so the detail fields and buttons match the current
        ' selection rather than the last user's.
        ShowSelectedOrder()
        ' Not awaited: the balance loads alongside the first poll, and its errors stay inside
        ' RefreshPoints.
        RefreshPoints(user)
        ' The timer runs before the first poll, which goes at once; a poll after a logout is dropped.
        _pollTimer.Start()
        ' The direct call is not awaited, so ShowOrdersView returns at the poll's first await.
        PollTimer_Tick(Nothing, EventArgs.Empty)
    End Sub

    Private Async Sub RefreshPoints(user As ServiceUserLogin)
        ' Cleared first so that a previous user's balance does not stay while the new one loads,
        ' or when it fails or comes back as Nothing.
        PointsTextBlock.Text = ""
        Try
            Dim balance = Await CompanyPointsBalanceService.GetBalanceAsync(user)
            ' "0.##" drops needless decimals in the current culture: 120.5 shows "120.5", or
            ' "120,5" under mk-MK; 30 shows "30"; 100.456 shows "100.46".
            If balance.HasValue Then PointsTextBlock.Text = balance.Value.ToString("0.##")
        Catch ex As Exception
            AppDebugLogger.Error("The points balance could not be loaded.", ex)
        End Try
    End Sub

    Private Async Sub PollTimer_Tick(sender As Object, e As EventArgs)
        ' A slow poll is never overlapped by the next tick.
        If _polling Then Return
        ' Set before the first await; ticks run on the dispatcher thread, so no two of them can
        ' pass the check together.
        _polling = True
        Try
            Dim result = Await OrderPollingService.PollAsync(_preferences)
            ' A poll that ends after a logout is dropped.
            If Not _pollTimer.IsEnabled Then Return
            ' The list is replaced even when the feed is not available; for a feed made for other
            ' users PollingTests expects an empty list, which clears the view.
            ShowOrders(result.Orders)
            If result.IsFeedAvailable Then
                StatusTextBlock.Text = ""
            ElseIf result.IsFeedSynchronizing Then
                StatusTextBlock.Text = Localized("Нарачките се синхронизираат...")
            Else
                StatusTextBlock.Text = Localized(result.FeedError)
            End If

            ' NewOrders holds only orders not seen before; the first poll takes the backlog as
            ' seen, so starting up pops no notification for orders already in the feed.
            For Each order In result.NewOrders
                _notifications.ShowOrder(order)
            Next
            ' As PollingTests shows, a health event comes back once when it first appears and once
            ' more each time its count rises.
            For Each message In result.SystemMessages
                _notifications.ShowSystemMessage(message)
            Next
        Catch ex As Exception
            AppDebugLogger.Error("Order polling failed.", ex)
            ' The translated prefix is followed by the exception text, untranslated.
            StatusTextBlock.Text = Localized("Нарачките не можат да се освежат.") & " " & ex.Message
        Finally
            ' Reset in Finally, so that a poll that throws does not block every later tick.
            _polling = False
        End Try
    End Sub

    Private Sub ShowOrders(orders As List(Of OrderNotification))
        ' The selection is kept by order id across polls.
        Dim selectedId = TryCast(OrdersListBox.SelectedItem, OrderNotification)?.Id
        _orders = orders
        OrdersListBox.ItemsSource = _orders
        OrdersListBox.SelectedItem = _orders.FirstOrDefault(Function(order) order.Id = selectedId)
        ' Called directly because SelectionChanged is not raised when the selection stays empty.
        ShowSelectedOrder()
    End Sub

    Private Sub OrdersListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' A message about an action on the previous order is cleared when the selection moves.
        ActionMessageTextBlock.Text = ""
        ShowSelectedOrder()
    End Sub

    Private Sub ShowSelectedOrder()
        Dim order = TryCast(OrdersListBox.SelectedItem, OrderNotification)
        ItemsTextBlock.Text = order?.ItemsDisplay
        AddressTextBlock.Text = order?.Address
        PhoneTextBlock.Text = order?.Phone
        CreatedAtTextBlock.Text = order?.CreatedAt
        ' Stepping and rejecting share one rule: with "delivered", "rejected" or any unknown
        ' status both buttons are off, while printing needs only a selected order.
        Dim canStep = NextStatus(order) <> ""
        NextStatusButton.IsEnabled = canStep
        RejectButton.IsEnabled = canStep
        PrintButton.IsEnabled = order IsNot Nothing
    End Sub

    ''' <summary>
    ''' The step after the order's status, as BrirorioOrderActionService allows it; "" when none.
    ''' </summary>
    Private Shared Function NextStatus(order As OrderNotification) As String
        ' A missing order or status becomes "", and case and spaces are ignored, so " New " gives
        ' "preparing" and "Rejected" gives "".
        Select Case If(order?.Status, "").Trim().ToLowerInvariant()
            Case "new", "accepted" : Return "preparing"
            Case "preparing" : Return "delivery"
            Case "delivery" : Return "delivered"
            Case Else : Return ""
        End Select
    End Function

    Private Async Sub NextStatusButton_Click(sender As Object, e As RoutedEventArgs)
        Dim order = TryCast(OrdersListBox.SelectedItem, OrderNotification)
        Dim targetStatus = NextStatus(order)
        ' The button may still be enabled for a status that has no next step, so this guard
        ' returns.
        If targetStatus = "" Then Return
        ' Enabled again by ShowActionResult, through ShowSelectedOrder on both success and
        ' failure.
        NextStatusButton.IsEnabled = False
        ' The order captured before the await is the one updated afterwards, even if the selection
        ' has moved meanwhile.
        Dim result = Await BrirorioOrderActionService.ChangeStatusAsync(order, targetStatus)
        ShowActionResult(order, result)
    End Sub

    Private Async Sub RejectButton_Click(sender As Object, e As RoutedEventArgs)
        Dim order = TryCast(OrdersListBox.SelectedItem, OrderNotification)
        If order Is Nothing Then Return
        RejectButton.IsEnabled = False
        Dim result = Await BrirorioOrderActionService.RejectAsync(order, RejectReasonTextBox.Text)
        ' The reason is kept after a failed attempt, so it can be sent again; BriroRioServiceTests
        ' shows that a blank reason fails.
        If result.IsSuccess Then RejectReasonTextBox.Clear()
        ShowActionResult(order, result)
    End Sub

    Private Sub ShowActionResult(order As OrderNotification, result As OrderActionResult)
        If result.IsSuccess Then
            ' On failure the listed status is unchanged, and ShowSelectedOrder only re-evaluates
            ' the buttons from it.
            MarkOrderStatus(order.Id, result.NewStatus)
        Else
            ShowSelectedOrder()
        End If
        ActionMessageTextBlock.Text = Localized(result.Message)
    End Sub

    Private Sub PrintButton_Click(sender As Object, e As RoutedEventArgs)
        Dim order = TryCast(OrdersListBox.SelectedItem, OrderNotification)
        If order Is Nothing Then Return
        Try
            ' Loaded again at print time, so a printer chosen in PrinterSettingsWindow since
            ' startup is used.
            ReceiptPrinter.PrintOrder(order, NotifierPreferences.Load().PrinterName)
            ActionMessageTextBlock.Text = Localized("Нарачката е испратена на печатење.")
        Catch ex As Exception
            AppDebugLogger.Error("The receipt could not be printed.", ex)
            ActionMessageTextBlock.Text = ex.Message
        End Try
    End Sub

    Private Sub PrinterSettingsButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New PrinterSettingsWindow() With {.Owner = Me}
        dialog.ShowDialog()
    End Sub

    Private Sub LogoutButton_Click(sender As Object, e As RoutedEventArgs)
        ' The same Logout is public for callers outside the window.
        Logout()
    End Sub

    ''' <summary>
    ''' Called after an accept or reject, here or in OrderPopupWindow: the listed order shows its new
    ''' status until the next feed brings it.
    ''' </summary>
    Public Sub MarkOrderStatus(orderId As String, status As String)
        ' The order is found by id in the current list, so after a poll it finds the new object
        ' with that id; an order no longer listed is ignored.
        Dim order = _orders.FirstOrDefault(Function(item) item.Id = orderId)
        If order Is Nothing Then Return
        order.Status = status
        order.IsAutoAccepted = False
        ' Items.Refresh redraws the list so that the changed status is shown.
        OrdersListBox.Items.Refresh()
        ' Re-evaluates the buttons: after "preparing", for example, the next step offered is
        ' "delivery".
        ShowSelectedOrder()
    End Sub

    Private Sub LanguageSelector_LanguageChanged(sender As Object, e As LanguageChangedEventArgs) Handles LanguageSelector.LanguageChanged
        Try
            ' Reloaded so that a printer chosen meanwhile is not overwritten.
            Dim stored = NotifierPreferences.Load()
            stored.Language = e.Language.ToString()
            NotifierPreferences.Save(stored)
        Catch ex As Exception
            ' A failed save is only logged; the new language is still applied to the window below.
            AppDebugLogger.Error("The language could not be saved.", ex)
        End Try
        ' WpfTextLocalizer.Apply translates the window's shown texts into the chosen language.
        WpfTextLocalizer.Apply(Me, e.Language)
    End Sub

    Protected Overrides Sub OnContentRendered(e As EventArgs)
        MyBase.OnContentRendered(e)
        If _updateChecked Then Return
        _updateChecked = True
        CheckForUpdate()
    End Sub

    Private Async Sub CheckForUpdate()
        Try
            ' As UpdateAndTextTests shows, an older version or a checksum that is not 64
            ' characters gives Nothing.
            Dim update = Await AppUpdateService.CheckAsync()
            If update Is Nothing Then Return
            Dim dialog As New UpdateWindow(update) With {.Owner = Me}
            ' ShowDialog returns a nullable Boolean; both False and Nothing fail this test.
            If dialog.ShowDialog() = True Then
                ' A checksum mismatch throws InvalidDataException and deletes the download, as
                ' UpdateAndTextTests shows; the Catch logs it and ExitFromTray is not reached, so
                ' the application keeps running.
                Await AppUpdateService.DownloadAndInstallAsync(update)
                ExitFromTray()
            End If
        Catch ex As Exception
            AppDebugLogger.Error("The update check failed.", ex)
        End Try
    End Sub

    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        ' Closing hides the window to the tray; only ExitFromTray really closes it.
        If Not _exiting Then
            ' The close is cancelled, so the window object stays alive for RestoreFromTray and the
            ' timer keeps polling while it is hidden.
            e.Cancel = True
            Hide()
            _notifications.ShowInfo("root Notifier", "Известувачот продолжува да работи во позадина.")
            Return
        End If
        MyBase.OnClosing(e)
    End Sub

    Public Sub RestoreFromTray()
        Show()
        ' Show alone does not restore a minimized window.
        If WindowState = WindowState.Minimized Then WindowState = WindowState.Normal
        Activate()
    End Sub

    Public Sub Logout()
        ' Every stored user is made inactive, so the next start shows the login panel.
        Dim users = LoadUsers()
        For Each user In users
            user.IsActive = False
        Next
        Try
            EncryptedServiceUserStore.Save(users, Nothing, DataProtectionScope.LocalMachine)
        Catch ex As Exception
            AppDebugLogger.Error("The logout could not be saved.", ex)
        End Try

        ' Stopped before clearing, so a poll already in flight finds IsEnabled False and drops its
        ' result.
        _pollTimer.Stop()
        ' An empty list clears the selection and the details and disables the order buttons.
        ShowOrders(New List(Of OrderNotification)())
        UserTextBlock.Text = ""
        CompanyTextBlock.Text = ""
        PointsTextBlock.Text = ""
        StatusTextBlock.Text = ""
        OrdersPanel.Visibility = Visibility.Collapsed
        LoginPanel.Visibility = Visibility.Visible
        ' Brings the window back from the tray, so that the login panel is seen.
        RestoreFromTray()
    End Sub

    Public Sub ExitFromTray()
        ' Set first, because Shutdown closes this window and OnClosing would otherwise cancel it.
        _exiting = True
        _pollTimer.Stop()
        _notifications.Dispose()
        Application.Current.Shutdown()
    End Sub
End Class
