' Shows one order notification in a popup: it fills its text blocks from the order, repeats an
' alert sound on a timer, and lets the user accept or reject an order whose status is "new". The
' constructor fills the view and attaches the timer handler. OnContentRendered starts the sound
' sequence, the tick handler moves it forward, and OnClosed stops it and releases the player. The
' accept and reject handlers await the order action service. On success they update the order
' object in place and pass the new status to the main window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class OrderPopupWindow
    ''' <summary>
    ''' The order object is the one passed in, not a copy. Accept and reject change its Status and
    ''' IsAutoAccepted in place, and MarkLastOrderItem sets IsLast on its items.
    ''' </summary>
    Private ReadOnly _order As OrderNotification
    Private ReadOnly _soundPlayer As New OrderNotificationSoundPlayer()
    Private ReadOnly _soundTimer As New DispatcherTimer() With {
        .Interval = TimeSpan.FromSeconds(8)
    }
    ''' <summary>
    ''' Set only after a successful accept or reject, so any later click on either button just
    ''' closes the window.
    ''' </summary>
    Private _acceptanceCompleted As Boolean
    ''' <summary>
    ''' False until the first reject click, which shows the reason panel. The next reject click
    ''' sends the rejection.
    ''' </summary>
    Private _rejectMode As Boolean
    ''' <summary>
    ''' Set to 1 once the first sound plays, to 2 after the second, and to 3 while the third sound
    ''' repeats.
    ''' </summary>
    Private _soundStage As Integer
    Private _soundSequenceStarted As Boolean

    Public Sub New(order As OrderNotification)
        InitializeComponent()

        _order = order
        Title = order.NotificationTitle
        TitleTextBlock.Text = order.NotificationTitle
        StatusTextBlock.Text = order.StatusDisplay
        StatusTextBlock.Foreground = If(order.IsAutoAccepted, Brushes.LightGreen, Brushes.Orange)
        OrderIdTextBlock.Text = If(String.IsNullOrWhiteSpace(order.Id), "-", $"#{order.Id}")
        CustomerTextBlock.Text = ValueOrDash(order.Customer)
        AddressTextBlock.Text = ValueOrDash(order.Address)
        PhoneTextBlock.Text = ValueOrDash(order.Phone)
        CreatedAtTextBlock.Text = ValueOrDash(order.CreatedAt)
        NoteTextBlock.Text = ValueOrDash(order.Note)
        TotalTextBlock.Text = ValueOrDash(order.Total)
        ' Runs before the items are bound, so the items already carry their final IsLast values
        ' when the control first shows them.
        MarkLastOrderItem()
        OrderItemsControl.ItemsSource = order.Items
        ConfigurePrimaryAction()

        ' Only the handler is attached here. The timer does not start until OnContentRendered.
        AddHandler _soundTimer.Tick, AddressOf SoundTimer_Tick
    End Sub

    Protected Overrides Sub OnContentRendered(e As EventArgs)
        MyBase.OnContentRendered(e)
        ' Guards against a repeated ContentRendered event, so the sound sequence starts at most
        ' once per window.
        If _soundSequenceStarted Then Return

        _soundSequenceStarted = True
        _soundStage = 1
        _soundPlayer.PlayFirst()
        _soundTimer.Start()
    End Sub

    ''' <summary>
    ''' Traced timing: the first sound plays at render, the second 8 s later, and the third 9 s
    ''' after that. From then on the third sound repeats every 10 s until the window closes.
    ''' </summary>
    Private Sub SoundTimer_Tick(sender As Object, e As EventArgs)
        If _soundStage = 1 Then
            _soundPlayer.PlaySecond()
            _soundStage = 2
            _soundTimer.Interval = TimeSpan.FromSeconds(9)
            Return
        End If

        If _soundStage = 2 Then
            _soundPlayer.PlayThird()
            _soundStage = 3
            _soundTimer.Interval = TimeSpan.FromSeconds(10)
            Return
        End If

        ' Stage 3 leaves the interval at 10 s, so only this repeat runs from here on.
        _soundPlayer.PlayThird()
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        ' The timer is stopped and its handler removed before the player is disposed, so no tick
        ' can reach a disposed player.
        _soundTimer.Stop()
        RemoveHandler _soundTimer.Tick, AddressOf SoundTimer_Tick
        _soundPlayer.Dispose()
        MyBase.OnClosed(e)
    End Sub

    ''' <summary>
    ''' Every flag is cleared first, because the shared items may have been marked before. For three
    ''' items, only index 2 ends up true. An empty list leaves nothing marked.
    ''' </summary>
    Private Sub MarkLastOrderItem()
        For Each item In _order.Items
            item.IsLast = False
        Next

        If _order.Items.Count > 0 Then
            _order.Items(_order.Items.Count - 1).IsLast = True
        End If
    End Sub

    ''' <summary>
    ''' The three branches match the guard in both click handlers. An auto-accepted order and a
    ''' status other than "new" both get a single close-style button. Only "new" shows the reject
    ''' button.
    ''' </summary>
    Private Sub ConfigurePrimaryAction()
        If _order.IsAutoAccepted Then
            PrimaryActionButton.Content = "Видено"
            RejectActionButton.Visibility = Visibility.Collapsed
            Return
        End If

        ' A null Status gives Nothing after ?.Trim(), and that does not equal "new". A status of "
        ' NEW " does match, because of the trim and the case-insensitive compare.
        If String.Equals(_order.Status?.Trim(), "new", StringComparison.OrdinalIgnoreCase) Then
            PrimaryActionButton.Content = "Прифати"
            RejectActionButton.Visibility = Visibility.Visible
            Return
        End If

        PrimaryActionButton.Content = "Затвори"
        RejectActionButton.Visibility = Visibility.Collapsed
    End Sub

    Private Async Sub PrimaryActionButton_Click(sender As Object, e As RoutedEventArgs)
        ' When this is true, the button shows a close-style caption, so the click only closes the
        ' window.
        If _acceptanceCompleted OrElse _order.IsAutoAccepted OrElse Not String.Equals(_order.Status?.Trim(), "new", StringComparison.OrdinalIgnoreCase) Then
            Close()
            Return
        End If

        ' Disable both buttons while the request runs so a second click cannot send another
        ' accept and a reject cannot run at the same time.
        PrimaryActionButton.IsEnabled = False
        RejectActionButton.IsEnabled = False
        PrimaryActionButton.Content = "Се прифаќа..."

        Dim result = Await BrirorioOrderActionService.AcceptAsync(_order)
        ' On failure the order keeps its status, and the buttons are enabled again for a retry.
        If Not result.IsSuccess Then
            StatusTextBlock.Text = result.Message
            StatusTextBlock.Foreground = Brushes.OrangeRed
            PrimaryActionButton.Content = "Обиди се повторно"
            PrimaryActionButton.IsEnabled = True
            RejectActionButton.IsEnabled = True
            Return
        End If

        ' These fields are written only after the service reports success.
        _order.Status = "preparing"
        _order.IsAutoAccepted = False
        _acceptanceCompleted = True

        TitleTextBlock.Text = "Нарачката се подготвува"
        StatusTextBlock.Text = "Се подготвува"
        StatusTextBlock.Foreground = Brushes.LightGreen
        PrimaryActionButton.Content = "Затвори"
        PrimaryActionButton.IsEnabled = True

        ' TryCast gives Nothing if the main window is not a MainWindow, and the ?. calls are then
        ' skipped.
        Dim mainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        mainWindow?.MarkOrderStatus(_order.Id, "preparing")
        mainWindow?.RestoreFromTray()
        ' A successful accept closes the popup. A successful reject leaves it open with a close
        ' button.
        Close()
    End Sub

    Private Async Sub RejectActionButton_Click(sender As Object, e As RoutedEventArgs)
        If _acceptanceCompleted OrElse _order.IsAutoAccepted OrElse Not String.Equals(_order.Status?.Trim(), "new", StringComparison.OrdinalIgnoreCase) Then
            Close()
            Return
        End If

        If Not _rejectMode Then
            _rejectMode = True
            RejectReasonPanel.Visibility = Visibility.Visible
            RejectReasonErrorTextBlock.Visibility = Visibility.Collapsed
            RejectActionButton.Content = "Потврди откажи"
            RejectReasonTextBox.Focus()
            Return
        End If

        ' If(..., "") turns a null Text into an empty string before Trim, so a missing value is
        ' caught as an empty reason.
        Dim reason = If(RejectReasonTextBox.Text, "").Trim()
        If String.IsNullOrWhiteSpace(reason) Then
            RejectReasonErrorTextBlock.Visibility = Visibility.Visible
            RejectReasonTextBox.Focus()
            Return
        End If

        RejectActionButton.IsEnabled = False
        PrimaryActionButton.IsEnabled = False
        RejectActionButton.Content = "Се откажува..."

        Dim result = Await BrirorioOrderActionService.RejectAsync(_order, reason)
        If Not result.IsSuccess Then
            StatusTextBlock.Text = result.Message
            StatusTextBlock.Foreground = Brushes.OrangeRed
            RejectActionButton.Content = "Обиди се повторно"
            RejectActionButton.IsEnabled = True
            PrimaryActionButton.IsEnabled = True
            Return
        End If

        _order.Status = "rejected"
        _order.IsAutoAccepted = False
        _acceptanceCompleted = True
        TitleTextBlock.Text = "Нарачката е откажана"
        StatusTextBlock.Text = "Откажана"
        StatusTextBlock.Foreground = Brushes.OrangeRed
        RejectReasonPanel.Visibility = Visibility.Collapsed
        RejectActionButton.Visibility = Visibility.Collapsed
        PrimaryActionButton.Content = "Затвори"
        PrimaryActionButton.IsEnabled = True

        Dim mainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        mainWindow?.MarkOrderStatus(_order.Id, "rejected")
    End Sub

    ''' <summary>
    ''' Null, empty and whitespace-only values all show as "-".
    ''' </summary>
    Private Shared Function ValueOrDash(value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), "-", value)
    End Function
End Class
