' Runs a background data sync from a ribbon tab and schedules an unattended nightly run of it.
' Ribbon button clicks reach HandleRibbonButtonEvent, which checks module options and access
' rights and then dispatches on the button name to one sync object that every instance of this tab
' shares. An hourly timer, started and stopped through toggleAutoSync, decides on each tick
' whether to start, leave alone or kill the nightly run. Before heavy processing,
' closeOtherOpenTabs stores the open tab list in a shared field so that restoreTabs can bring
' those tabs back later. When the sync object raises its finished event, the collected log
' messages are shown and can be copied to the clipboard.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports RBControl

Public Class UCTabBergmannSync
    Inherits L0BasicTabContent

    ''' <summary>
    ''' Icons of this tab's ribbon buttons, keyed by button name and filled once on the first button
    ''' event.
    ''' </summary>
    Dim originalIcons As Dictionary(Of String, System.Windows.Media.ImageSource)
    ''' <summary>
    ''' WithEvents means that when toggleAutoSync assigns a new timer, the Handles clause moves to
    ''' that new timer, so its ticks still reach tmeHourlyTimer_tick. The initial interval of
    ''' 3600000 ms is one hour. A System.Timers.Timer does not run until it is started, which only
    ''' toggleAutoSync does.
    ''' </summary>
    Private WithEvents tmeHourlyTimer As System.Timers.Timer = New System.Timers.Timer With {.Interval = 3600000}


    ''' <summary>
    ''' Shared, so every tab instance and the timer logic drive the same sync object and see the
    ''' same running state.
    ''' </summary>
    Private Shared bergmannSync As BergmannSync = Nothing
    Private _rbToggleNightMode As System.Windows.Controls.Ribbon.RibbonToggleButton = Nothing

    Shared Sub New()
        If IsNothing(bergmannSync) Then bergmannSync = New BergmannSync
    End Sub

    ''' <summary>
    ''' Finds the auto-night-mode toggle on first use by scanning every group of the parent window's
    ''' ribbon tabs for a toggle button with the matching name, then caches it. It returns Nothing
    ''' when called off the UI thread, and nothing is cached until the button is actually found, so
    ''' a later call searches again.
    ''' </summary>
    Protected ReadOnly Property rbToggleNightMode As System.Windows.Controls.Ribbon.RibbonToggleButton
        Get
            Try
                If IsNothing(Me._rbToggleNightMode) Then
                    If Me.Dispatcher.CheckAccess = False Then Return Nothing
                    Dim parentWindow As Object = Windows.Window.GetWindow(Me)
                    If Not IsNothing(parentWindow) Then
                        Dim parentRibbonTabs = parentWindow.getMyRibbonTabs(ACLs.ACLResource.TagResource.BergmannSyncResource.ToString)
                        For Each curTab As System.Windows.Controls.Ribbon.RibbonTab In parentRibbonTabs
                            ' Each item of the tab is cast to the group type. An item of any other
                            ' type makes the loop throw, the Catch below logs it, and the field
                            ' keeps whatever was found so far.
                            For Each curRibbonGroupDranoLor As RibbonGroupDranoLor In curTab.Items
                                For Each itm In curRibbonGroupDranoLor.Items
                                    If Not IsNothing(itm) AndAlso (itm.GetType.Equals(GetType(System.Windows.Controls.Ribbon.RibbonToggleButton))) Then
                                        If CType(itm, System.Windows.Controls.Ribbon.RibbonToggleButton).Name = "rbChkBergmannSyncAutoNightMode" Then
                                            Me._rbToggleNightMode = itm
                                            Exit For
                                        End If
                                    End If
                                Next
                            Next
                        Next
                    End If
                End If
                Return Me._rbToggleNightMode
            Catch ex As Exception
                LogManager.logError(ex, "Did not  find  Bergmann rbToggleNightMode. ")
            End Try
            Return Me._rbToggleNightMode

        End Get
    End Property

    ''' <summary>
    ''' TryFindResource yields Nothing for a missing key, so the button icon set from this can end
    ''' up empty.
    ''' </summary>
    Private ReadOnly Property ImageOK As ImageSource
        Get
            Return TryFindResource("DrawingIcon.Check.Gray")
        End Get
    End Property
    Private ReadOnly Property ImageCancel As ImageSource
        Get
            Return TryFindResource("DrawingIcon.Cancel")
        End Get
    End Property

    Private isTabInitialized As Boolean = False

    ''' <summary>
    ''' Each instance adds its own handler to the shared object's event, so every created tab gets
    ''' the finished notification.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler bergmannSync.SyncFinishedDisplayMessages, AddressOf handleSyncFinished

    End Sub

    ''' <summary>
    ''' Elapsed fires on a thread-pool thread, so the first block re-enters this method on the UI
    ''' thread and returns. Example: on a Tuesday at 02:xx, with the last start yesterday and
    ''' nothing running, the sync is started. At 05:xx, with a run still active, it is reported as
    ''' hung, mailed as failed and killed.
    ''' </summary>
    Private Sub tmeHourlyTimer_tick() Handles tmeHourlyTimer.Elapsed
        If Not Dispatcher.CheckAccess Then
            Try

                Me.Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf tmeHourlyTimer_tick))

            Catch tex As ThreadInterruptedException
                Return
            End Try
            Exit Sub
        End If

        ' The timer switches itself off when the config flag has been cleared elsewhere, so no
        ' further ticks run.
        If RBControl.Configs.GarnoVelConfig.NightModeAutoSync = False Then '
            LogManager.logDebug("BergmannSync: Hourly Check for Nightmode Auto-Sync -> AutoSyncNightly is disabled, disabling timer.")
            tmeHourlyTimer.Enabled = False
            Exit Sub
        End If

        If bergmannSync.isNightlyAutoSyncRunning Then '
            ' Only a tick during hour 5 treats a still-running sync as hung. At 04:xx or 06:xx the
            ' run is just left alone.
            If DateTime.Now.Hour >= 5 And DateTime.Now.Hour < 6 Then
                ' its after 5 in the morning but still running (probably got into a DB Deadlock, we cant really display anything to the user
                LogManager.logError(Nothing, "BergmannSync: Hourly Check for Nightmode Auto-Sync -> AutoSyncNightly is still running, might be in Database Deadlock, trying to kill it.")
                LogManager.logBergmannSync("Der Bergmann Nachtabgleich ist immer noch nicht abgeschlossen, er hat sich vermutlich aufgehängt.", True, True)
                LogManager.mailNightSyncRunResult(bergmannSync.SYNC_TARGET, False, bergmannSync.lastAutoSyncStart)
                bergmannSync.killBackgroundThread()
            Else
                LogManager.logDebug("BergmannSync: Hourly Check for Nightmode Auto-Sync -> AutoSyncNightly is already running.")
                Exit Sub ' do  notting
            End If
        Else
            ' is it weekend?
            If DateTime.Now.DayOfWeek = DayOfWeek.Saturday OrElse DateTime.Now.DayOfWeek = DayOfWeek.Sunday Then
                LogManager.logDebug("BergmannSync: Hourly Check for Nightmode Auto-Sync -> No checks during weekend.")
                Exit Sub
            End If
            ' Have we done it today?
            If bergmannSync.lastAutoSyncStart > Date.Today Then
                LogManager.logDebug("BergmannSync: Hourly Check for Nightmode Auto-Sync -> Did already run tonight.")
                Exit Sub
            End If
            ' is it the right time for ?
            If DateTime.Now.Hour > 1 AndAlso DateTime.Now.Hour <= 3 Then
                LogManager.logDebug("BergmannSync: Hourly Check Nightmode for Auto-Sync -> AutoSync NOW.")
                ' YES!
                If Not closeOtherOpenTabs() Then LogManager.logDebug("Closing other tabs failed, running sync anyway.")
                bergmannSync.startNightlyAutoSync()
            Else
                ' not yet, keep waiting...
                LogManager.logDebug("BergmannSync: Hourly Check for Nightmode Auto-Sync -> now is not the time (only between 2 and 3).")
            End If

        End If
    End Sub
    ''' <summary>
    ''' Steps run in this order: refuse while a nightly run is active, build a fresh timer when
    ''' enabling, persist the flag, mirror it on the ribbon toggle, then start or stop the timer. In
    ''' test mode the interval is 60000 ms, a check every minute, instead of hourly.
    ''' </summary>
    Public Sub toggleAutoSync(enableTimer As Boolean)
        If bergmannSync.isNightlyAutoSyncRunning Then
            LogManager.logDebug("Won't toggle autosync, autosync is already running.")
            Exit Sub
        End If
        If enableTimer = True Then
            ' I activate; a timer already running is replaced, so it is stopped first
            If Not IsNothing(tmeHourlyTimer) Then tmeHourlyTimer.Dispose()
            If bergmannSync.SYNC_TEST_MODE Then
                tmeHourlyTimer = New System.Timers.Timer With {.Interval = 60000}
            Else
                tmeHourlyTimer = New System.Timers.Timer With {.Interval = 3600000}
            End If
        Else
            If IsNothing(tmeHourlyTimer) And (enableTimer = False) Then
                ' nothing to do, I want to deactivate and haven't even got a timer
                Exit Sub
            End If
        End If

        ' The config is written only when the value changes, which avoids a save on every toggle.
        If Not RBControl.Configs.GarnoVelConfig.NightModeAutoSync = enableTimer Then
            RBControl.Configs.GarnoVelConfig.NightModeAutoSync = enableTimer
            Configs.ConfigManager.saveConfig(GetType(RBControl.Configs.GarnoVelConfig))
        End If

        If Not IsNothing(rbToggleNightMode) Then
            If rbToggleNightMode.Dispatcher.CheckAccess Then
                ' IsChecked is a nullable Boolean. When it is Nothing, this comparison yields
                ' Nothing, which If treats as False, so the toggle is left unchanged.
                If rbToggleNightMode.IsChecked <> RBControl.Configs.GarnoVelConfig.NightModeAutoSync Then
                    rbToggleNightMode.IsChecked = RBControl.Configs.GarnoVelConfig.NightModeAutoSync
                End If
            End If
        End If

        If enableTimer = True Then
            ' I activate
            tmeHourlyTimer.Start()
            LogManager.logInfo("Bergmann Abgleich Timer gestartet." & If(bergmannSync.SYNC_TEST_MODE = True, "Bergmann TEST-MODUS: Minütliche Überprüfung!", ""), True, True)
        Else
            tmeHourlyTimer.Stop()
            LogManager.logInfo("Bergmann Abgleich Timer gestoppt.", True, True)
        End If
        tmeHourlyTimer.Enabled = enableTimer
    End Sub


    ''' <summary>
    ''' Gates run in order: the two module options, an already handled event, then the execute
    ''' permission. Each gate exits before e.Handled is set. The Select sets retval to True or False
    ''' only for actions with a result, and that choice picks the button's success or cancel icon.
    ''' </summary>
    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            If SystemOptionsManager.DranoLorModuleEnabled = False Then
                LogManager.logInfoMessageBox("Das Medizintechnik Modul ist nicht aktiviert.", "Modul nicht aktiviert.")
                Exit Sub
            End If
            If SystemOptionsManager.BergmannShopModuleEnabled = False Then
                LogManager.logInfoMessageBox("Das Bergmann Modul ist nicht aktiviert.", "Modul nicht aktiviert.")
                Exit Sub
            End If

            If e.Handled Then
                Exit Sub
            End If

            If IsNothing(Me.originalIcons) Then
                Me.originalIcons = New Dictionary(Of String, ImageSource)
                For Each buttonFromList As RibbonButtonDranoLor In MyBase.RibbonButtons(ACLs.ACLResource.TagResource.BergmannSyncResource.ToString)
                    If Not String.IsNullOrEmpty(buttonFromList.Name) AndAlso Not Me.originalIcons.Keys.Contains(buttonFromList.Name) Then
                        Me.originalIcons.Add(buttonFromList.Name, buttonFromList.LargeImageSource)
                    End If
                Next
            End If

            If Not IsNothing(sender) Then
                If Not String.IsNullOrEmpty(sender.Name) Then
                    If Not e.Handled Then
                        If ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.execute,
                            ACLs.ACLResource.TagResource.BergmannSyncResource.ToString, Configs.DranolorNGConfig.RootNameSpace) = False Then
                            LogManager.logAccessDenied(Nothing, "Die Steuerung und Verwendung des Bergmann Abgleichs ist für diesen Benutzer nicht freigegeben.")
                            Exit Sub
                        Else
                            '  Applications is allowed to do the execution
                            Dim retval As Boolean? = Nothing
                            Select Case (sender.Name.ToString.ToUpper)

                                Case "rbChkBergmannSyncAutoNightMode".ToUpper
                                    If TypeOf (sender) Is System.Windows.Controls.Ribbon.RibbonToggleButton Then
                                        ' IsChecked is nullable, and Nothing becomes False when
                                        ' passed as the Boolean argument, which disables the
                                        ' timer.
                                        toggleAutoSync(CType(sender, System.Windows.Controls.Ribbon.RibbonToggleButton).IsChecked)
                                    End If
                                Case "rbbtnBergmannCreateOrder".ToUpper
                                    Throw New NotImplementedException
                                Case "rbbtnBergmannTransmitData".ToUpper
                                    retval = bergmannSync.startProcess(BaseSync.BackgroundThreadType.Daten_Uebertragen)
                                Case "rbbtnBergmannProcessArticleData".ToUpper
                                    ' Article and order processing start only after other tabs
                                    ' were closed. If closing fails, retval stays Nothing and the
                                    ' icon is unchanged.
                                    If (closeOtherOpenTabs()) Then
                                        retval = bergmannSync.startProcess(BaseSync.BackgroundThreadType.Artikel_Verarbeiten)
                                    End If
                                Case "rbbtnBergmannProcessOrderData".ToUpper
                                    If (closeOtherOpenTabs()) Then
                                        retval = bergmannSync.startProcess(BaseSync.BackgroundThreadType.Bestellungen_Verarbeiten)
                                    End If
                                Case "rbbtnBergmannDownloadProductImages".ToUpper
                                    retval = bergmannSync.downloadAndExtractImageFiles()
                                Case "rbbtnBergmannProcessProductImages".ToUpper
                                    If Not String.IsNullOrEmpty(SystemOptionsManager.ArticleImagePath) Then
                                        bergmannSync.excessiveDebug = chkExcessiveDebug.IsChecked
                                        ' Text that is not numeric keeps the previous bulk size. A
                                        ' value such as "0" or "-5" is reset to 200 and written
                                        ' back to the text box.
                                        If Not String.IsNullOrEmpty(txtBulkSize.Text) AndAlso IsNumeric(txtBulkSize.Text) Then
                                            bergmannSync.bulkSize = Integer.Parse(txtBulkSize.Text)
                                            If bergmannSync.bulkSize <= 0 Then
                                                bergmannSync.bulkSize = 200
                                                txtBulkSize.Text = bergmannSync.bulkSize
                                            End If
                                        End If
                                        Dim result = bergmannSync.syncArticleImagesFromDirectory(chkNonLockedOnly.IsChecked, chkReplaceArticleImages.IsChecked)
                                        ' A result of 0 processed images counts as failure and
                                        ' shows the cancel icon.
                                        retval = (result > 0)
                                    End If


                                Case "rbbtnBergmannRestoreTabs".ToUpper
                                    restoreTabs()
                                Case "rbbtnBergmannOpenFolder".ToUpper
                                    If Not IsNothing(bergmannSync.localSyncPath) Then
                                        System.Diagnostics.Process.Start(bergmannSync.localSyncPath) ' open explorer window
                                    Else
                                        LogManager.logError(Nothing, "Der Übertragungsordner existiert noch nicht: " & SystemOptionsManager.BergmannShopTransmissionPath)
                                    End If


                                Case "rbbtnBergmannOpenLogMessageFile".ToUpper
                                    LogManager.openCollectedLogMessageFile()
                                Case "rbbtnBergmannTestConnection".ToUpper
                                    retval = False
                                    ' retval starts as False, so the icon shows failure unless
                                    ' testConnection succeeds.
                                    Dim fm = New FTPManager(bergmannSync.SYNC_TARGET)
                                    If fm.testConnection(bergmannSync.SYNC_TARGET) Then
                                        LogManager.logInfo("Verbindung zu Bergmann Server " & SystemOptionsManager.BergmannShopServer & " erfolgreich hergestellt.")
                                        retval = True
                                    Else
                                        LogManager.logInfoMessageBox("Verbindung zu Bergmann Server " & SystemOptionsManager.BergmannShopServer & " fehlgeschlagen.", "Bergmann Abgleich.")
                                    End If
                                Case "rbbtnBergmannTestMail".ToUpper
                                    LogManager.mailNightSyncRunResult(bergmannSync.SYNC_TARGET, True, DateTime.Now, True)
                                Case "rbbtnBergmannShowLogMessages".ToUpper
                                    displayMessagesToUser()
                            End Select
                            ' The cast runs only when retval has a value. The toggle-button case
                            ' never sets retval, so its different type is not cast.
                            If retval.HasValue Then CType(sender, RibbonButtonDranoLor).LargeImageSource = If(retval.Value, ImageOK, ImageCancel)
                        End If
                    End If
                End If
            End If
            e.Handled = True
        Catch ex As Exception
            LogManager.logError(ex, "Failed to process Ribbonbutton event.")
        End Try
    End Sub
    ''' <summary>
    ''' The current tab list is copied into the shared field only when it has more than one entry.
    ''' For example, "A,B" is kept, while "A" leaves the earlier saved list in place. Returns True
    ''' once CloseOtherTabs returns without throwing.
    ''' </summary>
    Private Function closeOtherOpenTabs() As Boolean
        Try
            If Not String.IsNullOrEmpty(Configs.DranolorNGConfig.LastTabs) AndAlso Configs.DranolorNGConfig.LastTabs.Split(",").Count > 1 Then lastOpenedTabs = Configs.DranolorNGConfig.LastTabs
            If Not IsNothing(MyBase.GlobalWindow) Then
                MyBase.GlobalWindow.CloseOtherTabs(Me)
                Return True
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Andere Tabs konnten nicht geschlossen werden.")
        End Try
        ' This returns False when there is no GlobalWindow or the close throws, and the exception
        ' is logged.
        Return False
    End Function

    ''' <summary>
    ''' Shared, so a list saved by one tab instance can be restored from any instance later.
    ''' </summary>
    Private Shared lastOpenedTabs As String

    ''' <summary>
    ''' RestoreTabs takes no argument, so the saved list is written back to the configuration before
    ''' it is called.
    ''' </summary>
    Private Sub restoreTabs()
        Try
            If Not String.IsNullOrEmpty(lastOpenedTabs) Then
                Configs.DranolorNGConfig.saveLastTabs(lastOpenedTabs)
                If Not IsNothing(Me.GlobalWindow) Then Me.GlobalWindow.RestoreTabs()
            Else
                LogManager.logInfo("Keine letzten Tabs vorhanden.")
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Letzte Tabs konnten nicht wiederhergestellt werden.", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Attached to the shared sync object's finished event. displayMessagesToUser performs any
    ''' needed switch to the UI thread itself.
    ''' </summary>
    Private Sub handleSyncFinished(success As Boolean)
        displayMessagesToUser(success)
    End Sub

    ''' <summary>
    ''' When called off the UI thread, it re-invokes itself on the dispatcher and blocks until that
    ''' call finishes. After a successful run the dialog appears even when there are no messages.
    ''' Otherwise an empty message is only logged.
    ''' </summary>
    Public Sub displayMessagesToUser(Optional afterSuccessfullRun As Boolean = False)
        Try
            If Me.Dispatcher.CheckAccess = False Then
                Try
                    Me.Dispatcher.Invoke(New InWrongThreadDelegate(Sub() displayMessagesToUser(afterSuccessfullRun)))
                Catch tex As ThreadInterruptedException
                    Return
                End Try
                Exit Sub
            End If
            Dim message = LogManager.getTargetSyncCollectedMessages(bergmannSync.SYNC_TARGET)
            LogManager.logDebug("Printing Logmessages to screen: " & message)
            If String.IsNullOrEmpty(message) AndAlso (afterSuccessfullRun = False) Then
                LogManager.logInfo("Keine Bergmann Lognachrichten vorhanden.")
            Else
                ' The dialog shows at most 3500 characters, but the full message goes to the
                ' clipboard.
                If (MessageBoxResult.OK = MessageBox.Show(If(afterSuccessfullRun = True, "Abgleich abgeschlossen. ", "") & "Folgende Nachrichten in Zwischenablage kopieren?" & Environment.NewLine & If(message.Length > 3500, message.Substring(0, 3500) & " (..)", message), "Bergmann Abgleich abgeschlossen", MessageBoxButton.OKCancel)) Then
                    My.Computer.Clipboard.SetText(message)
                    LogManager.logInfo("Text in Zwischenablage kopiert.")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ucArticleBaseData_OpenRelatedTabPageEvent(sender As Object, e As RoutedEventArgs)
        ' Passes the event's original source on to the base class, so the related page opens for
        ' the element that raised the event.
        MyBase.OpenRelatedTabPage(e.OriginalSource, e)
    End Sub

    Private _BergmannVendor As RBControl.Vendor = Nothing
    ''' <summary>
    ''' Looks up the vendor once, only for a configured ID greater than zero. If the lookup returns
    ''' Nothing, the field stays empty, so every later access queries again and logs the error
    ''' again.
    ''' </summary>
    Private ReadOnly Property BergmannVendor As Vendor
        Get
            If SystemOptionsManager.BergmannShopVendorID.HasValue AndAlso (SystemOptionsManager.BergmannShopVendorID > 0) Then
                If IsNothing(Me._BergmannVendor) Then
                    Me._BergmannVendor = ObjectCreationManager.getObjectByID(SystemOptionsManager.BergmannShopVendorID, GetType(Vendor), Configs.DranolorNGConfig.RootNameSpace)
                    If IsNothing(Me._BergmannVendor) Then LogManager.logError(Nothing, "Vendor for Bergmann VendorID " & SystemOptionsManager.BergmannShopVendorID & " does not exist.")
                End If
            Else
                LogManager.logError(Nothing, "VendorID for Bergmann Vendor is not set in SystemOptions ('BergmannVendorID').")
            End If
            Return Me._BergmannVendor
        End Get
    End Property


    Private Sub UCTab_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded 'UserControl.Loaded

    End Sub

    Protected Overrides Sub refreshContent()

    End Sub


    ''' <summary>
    ''' Sets the group box header to the tab header plus the row count of its grid. For example,
    ''' header "Artikel" with 12 rows becomes "Artikel: 12 Datensätze". Any other content type, or
    ''' an exception, leaves the header unchanged.
    ''' </summary>
    Private Sub updateGroupBoxTitleWithRowsCount(ByVal tbItem As TabItem)
        If Not IsNothing(tbItem) AndAlso Not IsNothing(tbItem.Content) AndAlso
            TypeOf (tbItem.Content) Is System.Windows.Controls.GroupBox AndAlso TypeOf (CType(tbItem.Content, GroupBox).Content) Is DataGrid Then
            Try
                CType(tbItem.Content, GroupBox).Header = tbItem.Header & ": " & CType(CType(tbItem.Content, GroupBox).Content, DataGrid).Items.Count & " Datensätze"
            Catch ex As Exception
                ' do nothing, group box title set to default Text
            End Try

        End If

    End Sub


End Class
