' Shows order, info and service-message notifications through one tray icon, whose balloon each
' call overwrites, and opens order popups one at a time. ShowOrder adds each order to a
' first-in-first-out queue. ShowNextPopup opens the next queued order only when no popup is
' active. Each popup's Closed handler clears the active slot and pulls the next order, so popups
' follow one another in arrival order. Tray menu items and double-click are routed to the
' application's current main window. Dispose empties the queue, closes any open popup, then hides
' and releases the icon.
Imports System.Drawing
Imports System.Windows.Forms
Imports TranslateX

Public NotInheritable Class NotificationManager
    Implements IDisposable

    ''' <summary>
    ''' Visible from construction, so the icon sits in the notification area as soon as the manager
    ''' exists and stays until Dispose.
    ''' </summary>
    Private ReadOnly _tray As New NotifyIcon With {
        .Icon = SystemIcons.Information,
        .Text = "root Notifier",
        .Visible = True
    }
    Private ReadOnly _pending As New Queue(Of OrderNotification)
    ''' <summary>
    ''' Nothing while no popup is open; ShowNextPopup uses it as the gate that keeps at most one
    ''' popup on screen.
    ''' </summary>
    Private _activePopup As OrderPopupWindow

    Public Sub New()
        Dim menu As New ContextMenuStrip()
        ' Each handler looks up the main window at click time instead of capturing it, so clicks
        ' do nothing when that window is absent or of another type.
        menu.Items.Add("Отвори", Nothing, Sub() CurrentWindow()?.RestoreFromTray())
        menu.Items.Add("Одјави се", Nothing, Sub() CurrentWindow()?.Logout())
        menu.Items.Add("Излез", Nothing, Sub() CurrentWindow()?.ExitFromTray())
        _tray.ContextMenuStrip = menu
        AddHandler _tray.DoubleClick, Sub() CurrentWindow()?.RestoreFromTray()
    End Sub

    Public Sub ShowOrder(order As OrderNotification)
        _tray.BalloonTipTitle = BriroRioTextTranslation.Translate(order.NotificationTitle, TranslationManager.CurrentLanguage)
        _tray.BalloonTipText = BriroRioTextTranslation.Translate(order.DisplayText, TranslationManager.CurrentLanguage)
        _tray.BalloonTipIcon = ToolTipIcon.Info
        ' The balloon is shown before the queue is touched, so every order gets a balloon at once
        ' even when its popup has to wait.
        _tray.ShowBalloonTip(10000)

        _pending.Enqueue(order)
        ShowNextPopup()
    End Sub

    Private Sub ShowNextPopup()
        ' With one popup open and two orders queued, a further ShowOrder only enqueues; the
        ' waiting orders appear in arrival order as each popup closes.
        If _activePopup IsNot Nothing OrElse _pending.Count = 0 Then Return
        _activePopup = New OrderPopupWindow(_pending.Dequeue())
        ' The handler clears _activePopup before recursing; otherwise the guard above would return
        ' and the remaining queue would stall.
        AddHandler _activePopup.Closed, Sub()
                                            _activePopup = Nothing
                                            ShowNextPopup()
                                        End Sub
        _activePopup.Show()
        _activePopup.Activate()
    End Sub

    Public Sub ShowInfo(title As String, message As String)
        _tray.BalloonTipTitle = BriroRioTextTranslation.Translate(title, TranslationManager.CurrentLanguage)
        _tray.BalloonTipText = BriroRioTextTranslation.Translate(message, TranslationManager.CurrentLanguage)
        _tray.BalloonTipIcon = ToolTipIcon.Info
        _tray.ShowBalloonTip(4000)
    End Sub

    Public Sub ShowSystemMessage(message As ServiceSystemMessage)
        If message Is Nothing Then Return

        ' A level of "Information" in any letter case gets the bare title; any other level is
        ' appended as sent, e.g. "warning" gives "root Notifier - warning".
        _tray.BalloonTipTitle = If(String.Equals(message.Level, "Information", StringComparison.OrdinalIgnoreCase),
            "root Notifier",
            "root Notifier - " & message.Level)
        _tray.BalloonTipText = BriroRioTextTranslation.Translate(message.DisplayMessage, TranslationManager.CurrentLanguage)
        ' "Error" and "Critical" map to the error icon and "Warning" to the warning icon; any
        ' other or unknown level falls back to the info icon.
        _tray.BalloonTipIcon = If(String.Equals(message.Level, "Error", StringComparison.OrdinalIgnoreCase) OrElse
                                  String.Equals(message.Level, "Critical", StringComparison.OrdinalIgnoreCase),
            ToolTipIcon.Error,
            If(String.Equals(message.Level, "Warning", StringComparison.OrdinalIgnoreCase),
                ToolTipIcon.Warning,
                ToolTipIcon.Info))
        _tray.ShowBalloonTip(10000)
        ' Logs the raw Message with the count as a separate field, not the combined
        ' DisplayMessage, and passes the level through to the logger.
        AppDebugLogger.Write(
            $"Service message level='{message.Level}' code='{message.Code}' count='{message.OccurrenceCount}' message='{message.Message}'",
            message.Level)
    End Sub

    Private Shared Function CurrentWindow() As MainWindow
        Return TryCast(System.Windows.Application.Current.MainWindow, MainWindow)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cleared first because Close raises Closed, whose handler calls ShowNextPopup; with the
        ' queue empty it returns instead of opening another window during disposal.
        _pending.Clear()
        _activePopup?.Close()
        _tray.Visible = False
        _tray.Dispose()
    End Sub
End Class
