' Keeps a single notifier running per Windows session and then opens the notifier window. Startup
' first takes a session-local named mutex. If that fails, or another live process with the same
' name is found, it signals the running copy through a named auto-reset event and shuts down. The
' first instance installs global error handlers, localizes every window as it loads, and runs a
' background loop that waits on that event and restores the main window on the UI thread. OnExit
' stops the loop and releases the event and the mutex.
Imports System.Threading
Imports System.Diagnostics
Imports System.Windows

Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' The Local\ prefix places both kernel objects in the current session's namespace, so
    ''' instances in other sessions neither block nor signal this one.
    ''' </summary>
    Private Const MutexName As String = "Local\root.Notifier.SingleInstance"
    Private Const ActivateEventName As String = "Local\root.Notifier.Activate"

    Private _singleInstanceMutex As Mutex
    Private _activateEvent As EventWaitHandle
    Private _activationCancellation As CancellationTokenSource

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        Dim createdNew As Boolean
        ' Asks for initial ownership; createdNew comes back False when another process in this
        ' session already created the mutex, and in that case this instance does not own it.
        _singleInstanceMutex = New Mutex(True, MutexName, createdNew)

        If Not createdNew Then
            ' No process is known on this path, so only the activation event can reach the other
            ' instance.
            ActivateExistingInstance(Nothing)
            Shutdown()
            Return
        End If

        ' This check by process name runs even when the mutex was created here, and catches
        ' another live process with the same name in this Windows session.
        Dim existingProcess = FindExistingNotifierProcess()
        If existingProcess IsNot Nothing Then
            ActivateExistingInstance(existingProcess)
            existingProcess.Dispose()
            Shutdown()
            Return
        End If

        ' The error handlers and the listener are set up only after both checks pass, so an
        ' instance that shuts down early never installs them.
        MyBase.OnStartup(e)

        AddHandler DispatcherUnhandledException, AddressOf OnDispatcherUnhandledException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTaskException
        ' A class handler runs for the Loaded event of every Window, including windows created
        ' later, and passes each one to WpfTextLocalizer.Apply with the current language. It is
        ' registered before MainWindow is built, so that first window is covered too.
        EventManager.RegisterClassHandler(GetType(Window), FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf OnAnyWindowLoaded))

        ' Only the first instance creates this event; later instances open it by name in
        ' ActivateExistingInstance. Because it is AutoReset, one Set releases one wait in the
        ' listener and then clears itself.
        _activateEvent = New EventWaitHandle(False, EventResetMode.AutoReset, ActivateEventName)
        _activationCancellation = New CancellationTokenSource()
        StartActivationListener(_activationCancellation.Token)

        Dim notifierWindow = New MainWindow()
        MainWindow = notifierWindow
        notifierWindow.Show()
    End Sub

    ''' <summary>
    ''' Returns the first other live process with this name in this Windows session and leaves it
    ''' for the caller to dispose; every other candidate is disposed. Candidates whose properties
    ''' throw when read are skipped.
    ''' </summary>
    Private Shared Function FindExistingNotifierProcess() As Process
        Using current = Process.GetCurrentProcess()
            For Each candidate In Process.GetProcessesByName(current.ProcessName)
                Try
                    If candidate.Id <> current.Id AndAlso candidate.SessionId = current.SessionId AndAlso Not candidate.HasExited Then Return candidate
                Catch
                End Try
                candidate.Dispose()
            Next
        End Using

        Return Nothing
    End Function

    Private Shared Sub ActivateExistingInstance(existingProcess As Process)
        Try
            ' This is the preferred path, because setting the event wakes the running instance's
            ' listener. The Return inside Using disposes the handle first. If the event cannot be
            ' opened, control falls through to the process-based fallback below.
            Using activateEvent = EventWaitHandle.OpenExisting(ActivateEventName)
                activateEvent.Set()
                Return
            End Using
        Catch ex As Exception
            AppDebugLogger.Error("The existing Notifier instance does not expose the activation event.", ex)
        End Try

        If existingProcess IsNot Nothing Then
            Try
                ' As a fallback, this brings the other process's window forward by process ID,
                ' which is possible only when the caller found a process.
                AppActivate(existingProcess.Id)
            Catch ex As Exception
                AppDebugLogger.Error("The existing Notifier instance could not be activated.", ex)
            End Try
        End If
    End Sub

    Private Sub OnAnyWindowLoaded(sender As Object, e As RoutedEventArgs)
        Dim loadedWindow = TryCast(sender, Window)
        If loadedWindow IsNot Nothing Then
            TranslateX.WpfTextLocalizer.Apply(loadedWindow, TranslateX.TranslationManager.CurrentLanguage)
        End If
    End Sub

    Private Sub StartActivationListener(cancellationToken As CancellationToken)
        Task.Run(
            Sub()
                While Not cancellationToken.IsCancellationRequested
                    ' The one-second timeout makes the loop recheck the token at least once a
                    ' second, so a cancel from OnExit ends the loop even if no signal arrives.
                    If _activateEvent.WaitOne(TimeSpan.FromSeconds(1)) Then
                        ' The wait runs on a pool thread, so the window work is queued to the UI
                        ' dispatcher that owns the window.
                        Dispatcher.BeginInvoke(Sub()
                                                   Dim activeWindow = TryCast(MainWindow, MainWindow)
                                                   activeWindow?.RestoreFromTray()
                                               End Sub)
                    End If
                End While
            End Sub,
            cancellationToken)
    End Sub

    Private Sub OnDispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        AppDebugLogger.Error("Unhandled UI error.", e.Exception)
        RootWindowsService.Configuration.ServiceHealthStore.Report(RootWindowsService.Configuration.ServiceMessageLevel.Error,
                                                                   "NOTIFIER_UI_ERROR",
                                                                   "root Notifier encountered an unexpected application error.",
                                                                   e.Exception.ToString(),
                                                                   Nothing)
        MessageBox.Show("An unexpected application error occurred." & Environment.NewLine & e.Exception.Message,
                        "root Notifier",
                        MessageBoxButton.OK,
                        MessageBoxImage.Error)
        ' Marking the error handled keeps the dispatcher running, so the application stays open
        ' after the message.
        e.Handled = True
    End Sub

    Private Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object and need not be an Exception, so its string form is used
        ' when the cast gives Nothing.
        Dim fatalException = TryCast(e.ExceptionObject, Exception)
        AppDebugLogger.Error("Fatal application error.", If(fatalException, New Exception(Convert.ToString(e.ExceptionObject))))
        RootWindowsService.Configuration.ServiceHealthStore.Report(RootWindowsService.Configuration.ServiceMessageLevel.Critical,
                                                                   "NOTIFIER_FATAL_ERROR",
                                                                   "root Notifier stopped because of an unexpected error.",
                                                                   Convert.ToString(e.ExceptionObject),
                                                                   Nothing)
        ' Any failure while showing the message is swallowed so the handler adds no second error
        ' of its own.
        Try
            MessageBox.Show("root Notifier stopped because of an unexpected error." & Environment.NewLine &
                            If(fatalException?.Message, Convert.ToString(e.ExceptionObject)),
                            "root Notifier",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        Catch
        End Try
    End Sub

    Private Sub OnUnobservedTaskException(sender As Object, e As UnobservedTaskExceptionEventArgs)
        AppDebugLogger.Error("Background operation failed.", e.Exception)
        RootWindowsService.Configuration.ServiceHealthStore.Report(RootWindowsService.Configuration.ServiceMessageLevel.Error,
                                                                   "NOTIFIER_BACKGROUND_ERROR",
                                                                   "A root Notifier background operation failed.",
                                                                   e.Exception.ToString(),
                                                                   Nothing)
        ' This event is not raised on the UI thread, so the message box is queued to the
        ' dispatcher while logging and the health report happen at once.
        Dispatcher.BeginInvoke(Sub()
                                   MessageBox.Show("A background operation failed." & Environment.NewLine &
                                                   e.Exception.GetBaseException().Message,
                                                   "root Notifier",
                                                   MessageBoxButton.OK,
                                                   MessageBoxImage.Warning)
                               End Sub)
        ' Marking the exception observed keeps the runtime's unobserved-task policy from
        ' escalating it.
        e.SetObserved()
    End Sub

    Protected Overrides Sub OnExit(e As ExitEventArgs)
        _activationCancellation?.Cancel()
        _activateEvent?.Dispose()
        If _singleInstanceMutex IsNot Nothing Then
            Try
                ' ReleaseMutex throws when this thread does not own the mutex, as happens after
                ' startup found it already created; the empty Catch lets Dispose still run.
                _singleInstanceMutex.ReleaseMutex()
            Catch
            End Try
            _singleInstanceMutex.Dispose()
        End If
        MyBase.OnExit(e)
    End Sub
End Class
