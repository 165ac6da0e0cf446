Imports System.Globalization
Imports System.Text

''' <summary>
''' Allows the customer to check for new updates.
''' </summary>
Friend Class UpdateChecker
    Inherits UpdaterBase

#Region "Static stuff"


    Private Const UpdateCheckerUrl As String = "http://updates.example/update-checker"
    ''' <summary>
    ''' Created lazily by Instance; the private constructor means only this class can create it, so
    ''' its cached update state is shared by every caller of Instance.
    ''' </summary>
    Private Shared _instance As UpdateChecker 'Singleton instance
    Private Shared ReadOnly _log As Logger = LogManager.GetLogger()

    ''' <summary>
    ''' Default spacing between scheduled checks, also applied after each processed check and when
    ''' checks are turned off by feature or settings.
    ''' </summary>
    Private Shared ReadOnly Property SchedulerInterval As TimeSpan
        Get
            Return TimeSpan.FromMinutes(60)
        End Get
    End Property 'SchedulerInterval

    ''' <summary>
    ''' Shorter retry delay used when a scheduled check is deferred in trial mode, capped at
    ''' SchedulerInterval; with 5 and 60 minutes it yields 5.
    ''' </summary>
    Private Shared ReadOnly Property PostponeSchedulerInterval As TimeSpan
        Get
            Dim interval As TimeSpan = TimeSpan.FromMinutes(5)
            If interval > SchedulerInterval Then
                Return SchedulerInterval
            End If
            Return interval
        End Get
    End Property 'PostponeSchedulerInterval

#End Region


    Private _schedulerEnabled As Boolean
    ''' <summary>
    ''' Replaced only by a non-Nothing response with a different Version, so repeated fetches of the
    ''' same release keep this object and its _notified flag.
    ''' </summary>
    Private _knownInfo As UpdateInfo 'Currently known info
    ''' <summary>
    ''' Set when NotifyUser shows the cached info; reset to False whenever _knownInfo is replaced by
    ''' a new version.
    ''' </summary>
    Private _notified As Boolean
    ''' <summary>
    ''' MaxValue means no check is pending; RunCheck sets it while a check is in progress.
    ''' </summary>
    Private _nextCheckTime As DateTime = DateTime.MaxValue

    Private Sub New()
    End Sub 'New

    Public Shared ReadOnly Property Instance As UpdateChecker
        Get
            If _instance Is Nothing Then
                _instance = New UpdateChecker()
            End If
            Return _instance
        End Get
    End Property 'Instance

    ''' <summary>
    ''' Enabling sets the next check one SchedulerInterval ahead before registering, so the timer
    ''' system sees a real time; disabling unregisters. Assigning the current value returns early,
    ''' so registration is never repeated.
    ''' </summary>
    Public Property SchedulerEnabled As Boolean
        Get
            Return _schedulerEnabled
        End Get
        Set(value As Boolean)
            Dim current As Boolean = _schedulerEnabled
            If current = value Then Exit Property
            Me._schedulerEnabled = value
            If value Then
                _nextCheckTime = DateTime.Now.Add(SchedulerInterval)
                _log.Trace(ResourceCache.GetString(25777))
                AppTimers.TimerSystem.Register(Me)
            Else
                _log.Trace(ResourceCache.GetString(25746))
                AppTimers.TimerSystem.Unregister(Me)
            End If
        End Set
    End Property 'SchedulerEnabled

    ''' <summary>
    ''' Manual path: the fetch runs on a worker behind a wait dialog, and the result is shown to the
    ''' user even when no update exists.
    ''' </summary>
    Public Sub Check(owner As Form)
        RunCheck(True, owner)
    End Sub 'Check

    ''' <summary>
    ''' Tries to retrieve new update info.
    ''' </summary>
    Private Sub RunCheck(manual As Boolean, Optional owner As Form = Nothing)
        Dim shouldFetch As Boolean
        ' Cleared for the duration of the check; each exit path below sets a new time, either
        ' directly or through ProcessUpdateInfo.
        _nextCheckTime = DateTime.MaxValue
        ' AndAlso binds tighter than OrElse, so the feature flag blocks both kinds of check while
        ' the user setting blocks only scheduled ones.
        If Not FeatureManager.FeatureManager.IsFeatureEnabled(Tellenia.Stdlw.eFeature.CheckForUpdates) OrElse Not manual AndAlso Not AppSettings.Settings.Notifications.AlertSettingsGroup.CheckForUpdates Then
            _nextCheckTime = DateTime.Now.Add(SchedulerInterval)
            Return
        End If
        'Perform the actual check
        shouldFetch = False
        If manual Then
            ' A manual check skips the network only when cached info exists and has not been shown
            ' yet; that cached info is then presented.
            shouldFetch = (_knownInfo Is Nothing OrElse _notified)
        Else
            ' In trial mode a scheduled check is deferred, not dropped: it is retried after
            ' PostponeSchedulerInterval.
            If UpdatePolicy.IsTrialMode() Then
                _log.Trace(ResourceCache.GetString(25714))
                _nextCheckTime = DateTime.Now.Add(PostponeSchedulerInterval)
                Exit Sub
            End If
            ' Scheduled checks also refetch when the cache already reports an update, so a newer
            ' release can replace it.
            shouldFetch = (_knownInfo Is Nothing OrElse _notified OrElse _knownInfo.IsUpdateAvailable)
        End If
        If shouldFetch Then
            _log.Debug(ResourceCache.GetString(25632), If(manual, ResourceCache.GetString(25607), ResourceCache.GetString(25657)))
            ' Captured on the calling thread so later UI work can be marshalled back;
            ' FromCurrentSynchronizationContext throws InvalidOperationException where no context
            ' exists.
            Dim scheduler As TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()
            If manual Then
                ' The worker receives the UI scheduler, so web-error dialogs raised in
                ' DownloadUpdateInfo run on the UI thread.
                Dim handle As TaskHandle(Of UpdateInfo) = TaskRunner.Run(Of UpdateInfo)(Function() RetrieveUpdateInfo(scheduler, owner))
                Dim result As Task(Of UpdateInfo) = handle.WaitWithDialog(owner, Sub(config As DialogConfig) config.Title = ResourceCache.GetString(24984), Nothing)
                ' If the task faulted, reading Result throws an AggregateException here instead of
                ' processing.
                Me.ProcessUpdateInfo(result.Result, manual, owner)
                Exit Sub
            End If
            ' Scheduled path uses no UI scheduler inside the fetch, so errors show no dialog; the
            ' continuation runs on the captured scheduler and maps a fault to Nothing, so the
            ' cache is still processed and the next time is set.
            TaskHelper.ObserveExceptions(Task.Factory.StartNew(Of UpdateInfo)(AddressOf GetAvailableUpdate, TaskCreationOptions.LongRunning).ContinueWith(Sub(t As Task(Of UpdateInfo)) Me.ProcessUpdateInfo(If(t.IsFaulted, Nothing, t.Result), manual, owner), scheduler))
            Exit Sub
        End If
        _log.Trace(ResourceCache.GetString(25608))
        ' Nothing new was fetched, but ProcessUpdateInfo still reschedules and may present the
        ' cached info.
        Me.ProcessUpdateInfo(Nothing, manual, owner)
    End Sub 'RunCheck

    ''' <summary>
    ''' Calculates the next check time and notifies the user if needed.
    ''' </summary>
    Private Sub ProcessUpdateInfo(info As UpdateInfo, manual As Boolean, owner As Form)
        Dim current As UpdateInfo
        ' Rescheduling comes before any early exit, so the timer always receives a fresh time even
        ' when nothing is shown.
        _nextCheckTime = DateTime.Now.Add(SchedulerInterval)
        AppTimers.TimerSystem.Reschedule(Me)
        'Preserve information in cache
        If info IsNot Nothing Then
            If _knownInfo Is Nothing Then
                _knownInfo = info
                _notified = False
            ElseIf _knownInfo.Version <> info.Version Then
                _knownInfo = info
                _notified = False
            End If
        End If
        current = _knownInfo
        If current Is Nothing Then Exit Sub
        ' Scheduled checks stay silent for the skipped version, an already shown version or trial
        ' mode; manual checks bypass all three.
        If Not manual Then
            If current.Version.Equals(AppSettings.Settings.FlagsGroup.SkipVersion) Then
                _log.Debug(ResourceCache.GetString(26607), current.Version)
                Exit Sub
            End If
            If _notified Then
                _log.Debug(ResourceCache.GetString(26565), current.Version)
                Exit Sub
            End If
            If UpdatePolicy.IsTrialMode() Then
                _log.Trace(ResourceCache.GetString(26547))
                Exit Sub
            End If
        End If
        ' Periodic checks stop once the user is notified; SchedulerEnabled must be set True again
        ' to resume them.
        SchedulerEnabled = False
        Me.NotifyUser(current, owner)
    End Sub 'ProcessUpdateInfo

    ''' <summary>
    ''' Notifies the user by presenting a form or by displaying a message.
    ''' </summary>
    ''' <param name="info">The version info.</param>
    Private Sub NotifyUser(info As UpdateInfo, owner As Form)
        ExceptionHelper.ThrowIfNull(info, ResourceCache.GetString(26470))
        ' A disposed owner is treated as absent; the flag is set before any UI appears.
        If WindowHelper.IsNullOrDisposed(owner) Then
            owner = Nothing
        End If
        _notified = True
        If info.IsUpdateAvailable Then
            Dim dialog As New UpdateDialog()
            dialog.Info = info
            ' Modal only with a visible, non-minimized owner; a minimized owner gets a modeless
            ' dialog centered on screen. Only the modal dialog is disposed here, after it closes.
            Dim modal As Boolean = True
            If owner Is Nothing Then
                modal = False
            Else
                modal = (owner.Visible AndAlso owner.WindowState <> FormWindowState.Minimized)
                If owner.WindowState = FormWindowState.Minimized Then
                    dialog.StartPosition = FormStartPosition.CenterScreen
                End If
            End If
            If modal Then
                dialog.ShowDialog(owner)
                dialog.Dispose()
            Else
                dialog.Show(owner)
            End If
        Else
            ' Without an owner, a no-update result is shown nowhere.
            If owner IsNot Nothing Then
                WindowHelper.GetHost(owner).ShowMessage(ResourceCache.GetString(26473), Nothing)
            End If
        End If
    End Sub 'NotifyUser

    ''' <summary>
    ''' Attempts to retrieve the next version information.
    ''' </summary>
    ''' <param name="scheduler">The task scheduler</param>
    ''' <returns>The version info if successful, or <c>Nothing</c> if an error occurred.</returns>
    Private Function RetrieveUpdateInfo(scheduler As TaskScheduler, owner As Form) As UpdateInfo
        ' Unlike GetAvailableUpdate, keeps no-update results so a manual check can tell the user
        ' nothing is new.
        Return DownloadUpdateInfo(scheduler, owner)
    End Function 'RetrieveUpdateInfo

    ''' <summary>
    ''' Attempts to obtain the next version information.
    ''' </summary>
    Private Function GetAvailableUpdate() As UpdateInfo
        ' No scheduler or owner, so HandleWebError runs directly on the worker without dialogs; a
        ' no-update result becomes Nothing and never replaces the cache.
        Dim result As UpdateInfo = DownloadUpdateInfo(Nothing, Nothing)
        If result IsNot Nothing AndAlso Not result.IsUpdateAvailable Then
            result = Nothing
        End If
        Return result
    End Function 'GetAvailableUpdate

    ''' <summary>
    ''' Checks for the next update.
    ''' </summary>
    ''' <param name="scheduler">The task scheduler</param>
    ''' <returns>The resulting info or <c>Nothing</c> if a WebException occurred.</returns>
    Private Function DownloadUpdateInfo(scheduler As TaskScheduler, owner As Form) As UpdateInfo
        ' Only the manual path supplies a scheduler, so its presence marks a user-initiated
        ' request; it chooses the last query value and ProxySelector's first argument.
        Dim fromUi As Boolean = (scheduler IsNot Nothing)
        ' The query carries the product version, the URL-encoded registered email and the
        ' machine's system id.
        Dim url As String = ResourceCache.GetString(26447)
        url &= ResourceCache.GetString(26423) & FeatureManager.FeatureManager.GetProductVersion()
        url &= ResourceCache.GetString(26429) & Net.WebUtility.UrlEncode(FeatureManager.FeatureManager.GetRegisteredEmail())
        url &= ResourceCache.GetString(26379) & CStr(AppContext.Machine.SystemId)
        url &= ResourceCache.GetString(26387) & If(fromUi, ResourceCache.GetString(28493), ResourceCache.GetString(28495))
        Using proxy As New ProxySelector(Not fromUi, owner)
            ' Each attempt uses a new WebClient with the proxy chosen for the URL. After a
            ' WebException the loop repeats while proxy.RetryOnce is True; any other exception,
            ' including a parse failure, propagates.
            Do
                Try
                    Using client As New Net.WebClient()
                        client.Proxy = proxy.GetProxy(New Uri(url))
                        Dim response As String = client.DownloadString(url)
                        Dim info As UpdateInfo = ParseUpdateInfo(response)
                        Return info
                    End Using
                Catch ex As Net.WebException
                    If scheduler IsNot Nothing Then
                        Dim factory As New TaskFactory(scheduler)
                        ' Waited on so the error handling has finished before RetryOnce is read.
                        factory.StartNew(Sub() HandleWebError(proxy, ex, owner)).Wait()
                    Else
                        HandleWebError(proxy, ex, owner)
                    End If
                End Try
            Loop While proxy.RetryOnce
        End Using 'ProxySelector
        ' Reached only when every attempt ended in a WebException and no retry remained.
        Return Nothing
    End Function 'DownloadUpdateInfo

    Private Sub HandleWebError(proxy As ProxySelector, [error] As Net.WebException, owner As Form)
        ' If ProxySelector reports the error as handled, nothing is logged or shown; otherwise the
        ' log notes whether an owner existed, and an error box appears only for a live owner.
        Dim handled As Boolean = proxy.HandleError([error])
        If Not handled Then
            _log.Ex(ResourceCache.GetString(26394), [error], If(owner IsNot Nothing, ResourceCache.GetString(26319),
                                                             ResourceCache.GetString(26305)))
            If Not WindowHelper.IsNullOrDisposed(owner) Then WindowHelper.GetHost(owner).ShowError(ResourceCache.GetString(26320), ResourceCache.GetString(26231), Nothing)
        End If
    End Sub 'HandleWebError

    ''' <summary>
    ''' Parses the string that needs to be a serialized UpdateInfo.
    ''' </summary>
    Private Function ParseUpdateInfo(text As String) As UpdateInfo
        ' A response equal to this resource string is logged verbosely and yields Nothing.
        Select Case text
            Case ResourceCache.GetString(26154)
                _log.Verbose(ResourceCache.GetString(26156) & Environment.NewLine & text)
                Return Nothing
        End Select
        Dim info As New UpdateInfo()
        Dim changelog As New StringBuilder()
        Dim inChangelog As Boolean = False
        Dim available As Boolean = True
        text = text.Replace(ResourceCache.GetString(25067), ResourceCache.GetString(25064))
        Dim lines As String()
        Dim lineNumber As Integer
        ' Fields are found by absolute line position, counting marker lines too.
        lines = text.Split(New Char() {ControlChars.Lf})
        If lines.Length = 0 Then available = False
        lineNumber = 0
        For Each line As String In lines
            lineNumber += 1
            ' If the first line is not the expected header, the whole response is rejected.
            If lineNumber = 1 AndAlso line <> ResourceCache.GetString(25070) Then
                Return Nothing
            End If
            ' One marker stops parsing and marks no update, keeping fields already read; two
            ' others switch changelog capture off and on.
            Select Case line
                Case ResourceCache.GetString(25032)
                    available = False
                    Exit For
                Case ResourceCache.GetString(24993)
                    inChangelog = False
                Case ResourceCache.GetString(25019)
                    inChangelog = True
                Case Else
                    If inChangelog Then
                        changelog.AppendLine(line)
                    Else
                        Select Case lineNumber
                            Case 2
                                info.Version = line
                            Case 4
                                ' ParseExact with the invariant culture throws FormatException
                                ' when the date does not match the format exactly.
                                info.ReleaseDate = DateTime.ParseExact(line, ResourceCache.GetString(24979), CultureInfo.InvariantCulture)
                            Case 5
                                info.DownloadUrl = line
                            Case 6
                                info.BinaryDownloadUrl = line
                        End Select
                    End If
            End Select
        Next line
        ' Stays True unless the stop marker was seen; the changelog is trimmed of surrounding
        ' whitespace.
        info.IsUpdateAvailable = available
        info.Changelog = changelog.ToString().Trim()
        Return info
    End Function 'ParseUpdateInfo

    ''' <summary>
    ''' Gets the point in time when the update will be checked next.
    ''' </summary>
    Public Function GetNextNotificationTime() As DateTime
        ' MaxValue while a check is in progress or after the scheduler state resets it.
        Return _nextCheckTime
    End Function 'GetNextNotificationTime

    ''' <summary>
    ''' Performs a periodic update-check
    ''' </summary>
    Public Sub Notify()
        ' A scheduled check with the main form as owner, so any dialog shown by ProcessUpdateInfo
        ' is owned by that form.
        RunCheck(False, AppContext.frmMainInstance)
    End Sub 'Notify

End Class 'UpdateChecker
