' Shows the orders of one configured vendor in a tab and runs an Edifact synchronisation from
' ribbon buttons. One shared EdifactSync instance, created in the shared constructor, serves every
' tab instance. Each constructor subscribes to its finished event, so the collected sync log is
' shown in a dialog on the UI thread. On first load the tab checks the module options and the
' vendor ID, presets the filters with open order IDs taken from a SQL query, and applies the
' filter. Ribbon clicks are checked for modules and access rights, dispatched by button name, and
' the button icon is swapped to a check or cancel image from the result, while the original icons
' are cached for restoring.
Imports System.Windows
Imports System.Windows.Controls
Imports RBControl

Public Class UCTabEdifactSync
    Inherits RBControl.L3DranoLorTabContent

#Region "Properties"

    ''' <summary>
    ''' Filled at the first ribbon event the base class leaves unhandled, holding each named
    ''' button's large image keyed by its name, with the first image seen for a name kept. The load
    ''' handler puts these images back, but only during the load that completes initialization.
    ''' </summary>
    Private originalIcons As Dictionary(Of String, Windows.Media.ImageSource)

    ''' <summary>
    ''' Shared by all tab instances, so the sync object and its state outlive any single tab.
    ''' </summary>
    Private Shared edifactSync As EdifactSync = Nothing
    ''' <summary>
    ''' Comma-separated tab list, shared across instances. closeOtherOpenTabs writes it and
    ''' restoreTabs reads it. It stays empty until a snapshot with two or more tabs has been taken.
    ''' </summary>
    Private Shared lastOpenedTabs As String
    Shared Sub New()
        If IsNothing(edifactSync) Then
            edifactSync = New EdifactSync()
        End If
    End Sub

    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(Orders)
        End Get
    End Property

    Public Overrides ReadOnly Property positionType As Type
        Get
            Return GetType(OrdersPosition)
        End Get
    End Property

    Public Overrides ReadOnly Property panelLinks As Panel
        Get
            Return spLinks
        End Get
    End Property

    ''' <summary>
    ''' Empty lists give the base class no grids to switch into overview or detail edit mode.
    ''' </summary>
    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            Return New List(Of Grid)
        End Get
    End Property

    Public Overrides ReadOnly Property gridForDetailEditMode As List(Of Grid)
        Get
            Return New List(Of Grid)
        End Get
    End Property

    Public Overrides ReadOnly Property gridForTabControl As System.Windows.Controls.Grid
        Get
            Return TabGlobalGrid
        End Get
    End Property

    Public Overrides ReadOnly Property datagridOverview As RBCDataGrid
        Get
            Return dgLeftContent
        End Get
    End Property

    Public Overrides ReadOnly Property datagridPositionsEdit As RBCDataGrid
        Get
            Return dgPositionEdit
        End Get
    End Property

    Public Overrides ReadOnly Property expanderOverview As Expander
        Get
            Return expOverview
        End Get
    End Property

    Public Overrides ReadOnly Property expanderPositions As FrameworkElement
        Get
            Return expPositions
        End Get
    End Property

    Public Overrides ReadOnly Property expanderFilter As Expander
        Get
            Return expFilter
        End Get
    End Property

    Public Overrides ReadOnly Property panelFilterElements As Panel
        Get
            Return SPFilterElements
        End Get
    End Property

    Public Overrides ReadOnly Property textBoxSearchtext As TextBox
        Get
            Return txtSearchtext
        End Get
    End Property

    ''' <summary>
    ''' Each get returns a fresh Button with no parent, so the base class's detail and overview edit
    ''' buttons have nothing on screen to act on.
    ''' </summary>
    Public Overrides ReadOnly Property buttonDetailNew As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailEdit As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailCancel As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewEdit As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewCancel As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewSave As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailSave As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailCopy As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonClearSearch As Button
        Get
            Return btnClearSearch
        End Get
    End Property

    Public Overrides ReadOnly Property tabControlDetails As System.Windows.Controls.TabControl
        Get
            Return tabCtrlDetails
        End Get
    End Property

    ''' <summary>
    ''' A new TextBox outside the visual tree, so the overview edit focus lands on no visible
    ''' control.
    ''' </summary>
    Public Overrides ReadOnly Property overViewEditModeFirstFocus As System.Windows.UIElement
        Get
            Return New TextBox
        End Get
    End Property

    Public Overrides ReadOnly Property detailEditModeFirstFocus As System.Windows.UIElement
        Get
            Return txtArticleNo
        End Get
    End Property
#End Region

#Region "Startup and initialize"
    ''' <summary>
    ''' Every constructed tab adds its own handler to the shared sync, so each live instance reacts
    ''' when a sync finishes.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler edifactSync.SyncFinishedDisplayMessages, AddressOf handleSyncFinished

    End Sub

#End Region

#Region "Ribbonbutton Handling"

    ''' <summary>
    ''' TryFindResource gives Nothing for a missing key, and the button then gets no image.
    ''' </summary>
    Private ReadOnly Property ImageOK As Windows.Media.ImageSource
        Get
            Return TryFindResource("DrawingIcon.Check.Gray")
        End Get
    End Property

    Private ReadOnly Property ImageCancel As Windows.Media.ImageSource
        Get
            Return TryFindResource("DrawingIcon.Cancel")
        End Get
    End Property

    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        ' The module checks run before the base handler, so with either module off no ribbon
        ' button does anything here.
        Try
            If SystemOptionsManager.DranoLorModuleEnabled = False Then
                LogManager.logInfoMessageBox("Das Medizintechnik Modul ist nicht aktiviert.", "Modul nicht aktiviert.", True, True)
                Exit Sub
            End If

            If SystemOptionsManager.EdifactModuleEnabled = False Then
                LogManager.logInfoMessageBox("Das Edifact Modul ist nicht aktiviert.", "Modul nicht aktiviert.", True, True)
                Exit Sub
            End If

            ' The base class may handle general buttons itself. When it sets e.Handled, no icon
            ' caching or dispatch happens.
            MyBase.HandleRibbonButtonEvent(sender, e)

            If e.Handled Then Exit Sub

            If IsNothing(originalIcons) Then
                originalIcons = New Dictionary(Of String, Windows.Media.ImageSource)
                For Each buttonFromList As RibbonButtonDranoLor In Me.RibbonButtons(ACLs.ACLResource.TagResource.RBCEdifactSync.ToString)
                    If Not (String.IsNullOrEmpty(buttonFromList.Name)) AndAlso Not (originalIcons.Keys.Contains(buttonFromList.Name)) Then
                        originalIcons.Add(buttonFromList.Name, buttonFromList.LargeImageSource)
                    End If
                Next
            End If
            ' sender is Object, so Name is resolved at run time. A sender without a Name member
            ' throws, the error is logged and e.Handled stays False.
            If Not IsNothing(sender) AndAlso Not (String.IsNullOrEmpty(sender.Name)) AndAlso Not e.Handled Then

                ' The access check covers every named button. A denial exits before e.Handled is
                ' set.
                If Not ACLs.ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.OP, ACLs.ACLResource.TagResource.RBCEdifactSync.ToString, Configs.DranolorNGConfig.RootNameSpace) Then
                    LogManager.logAccessDenied(Nothing, "Die Steuerung und Verwendung des Edifact Abgleichs ist für diesen Benutzer nicht freigegeben.", True)
                    Exit Sub
                End If

                ' Three states: Nothing leaves the icon as it is, True shows the check image and
                ' False the cancel image. For example, the transmission block and open folder
                ' buttons leave it Nothing.
                Dim bResult As Boolean? = Nothing
                Select Case sender.Name.ToString.ToUpper
                    Case ("rbbtnEdifactTransmissionBlock").ToUpper
                        ' Toggles the transmission block of the selected order and saves it at
                        ' once. Without a selection nothing changes.
                        If Not IsNothing(dgLeftContent.SelectedItem) Then
                            Dim selectedOrder As Orders = dgLeftContent.SelectedItem
                            selectedOrder.BeginNestedEdit(selectedOrder, False, True, False)
                            selectedOrder.transmissionBlock = Not selectedOrder.transmissionBlock
                            selectedOrder.Save()
                        End If
                    ' Order creation runs only after the other tabs are closed. If closing fails,
                    ' bResult stays Nothing and the icon is unchanged.
                    Case "rbbtnEdifactCreateOrder".ToUpper
                        If closeOtherOpenTabs() Then
                            bResult = edifactSync.mnAuftrag_erstellen
                        End If

                    Case "rbbtnEdifactTransmitData".ToUpper
                        ' Unlike creating orders and processing answers, transmitting data leaves
                        ' the other tabs open.
                        bResult = edifactSync.startProcess(BaseSync.BackgroundThreadType.Daten_Uebertragen)

                    Case "rbbtnEdifactProcessAnswer".ToUpper
                        If closeOtherOpenTabs() Then
                            bResult = edifactSync.startProcess(BaseSync.BackgroundThreadType.Aufrueck_Verarbeiten)
                        End If

                    Case ("rbbtnEdifactRestoreTabs").ToUpper
                        restoreTabs()

                    Case "rbbtnEdifactOpenFolder".ToUpper
                        ' Hands the local sync folder path to the shell, which opens it.
                        Process.Start(edifactSync.localSyncPath)

                    Case "rbbtnEdifactTestConnection".ToUpper
                        ' Starts as False so that a failed test shows the cancel icon.
                        bResult = False
                        Dim ftpMng As New FTPManager(edifactSync.SYNC_TARGET)
                        If ftpMng.testConnection(edifactSync.SYNC_TARGET) Then
                            LogManager.logInfo("Verbindung zu Edifact Server " & SystemOptionsManager.LohmannRauscherServer & " erfolgreich hergestellt.", True, False)
                            bResult = True
                        Else
                            LogManager.logInfoMessageBox("Verbindung zu Edifact Server " & SystemOptionsManager.LohmannRauscherServer & " fehlgeschlagen.", "Edifact Abgleich.", True, True)
                        End If
                    Case ("rbbtnEdifactShowLogMessages").ToUpper
                        displayMessagesToUser()
                End Select
                If bResult IsNot Nothing Then
                    ' If the sender is not a RibbonButtonDranoLor, the cast throws. The error is
                    ' logged and e.Handled stays False.
                    CType(sender, RibbonButtonDranoLor).LargeImageSource = If(bResult, ImageOK, ImageCancel)
                End If
            End If
            ' Also reached when sender is Nothing or has an empty Name, so such events count as
            ' handled without any action.
            e.Handled = True

        Catch ex As Exception
            ' Any exception, including a failed cast or a late-bound member lookup, is logged and
            ' leaves e.Handled False.
            LogManager.logError(ex, "Failed to process Ribbonbutton event.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current tab list before closing the others, but only when more than one tab is
    ''' open ("A,B" splits into 2 and is saved). A lone tab never overwrites an earlier snapshot.
    ''' Returns True only when the global window exists and closing succeeded. Exceptions are
    ''' logged and give False.
    ''' </summary>
    Private Function closeOtherOpenTabs() As Boolean
        Try
            If Not String.IsNullOrEmpty(Configs.DranolorNGConfig.LastTabs) Then
                If Configs.DranolorNGConfig.LastTabs.Split(",").Count > 1 Then
                    lastOpenedTabs = Configs.DranolorNGConfig.LastTabs
                End If
            End If
            If Not IsNothing(GlobalWindow) Then
                GlobalWindow.CloseOtherTabs(Me)
                Return True
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Andere Tabs konnten nicht geschlossen werden.", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes the stored snapshot back as the config's last tabs and asks the global window to
    ''' reopen them. The snapshot is kept, so the restore can be repeated. Without an earlier
    ''' closeOtherOpenTabs snapshot of two or more tabs it only logs a message.
    ''' </summary>
    Private Sub restoreTabs()
        Try
            If Not String.IsNullOrEmpty(lastOpenedTabs) Then
                Configs.DranolorNGConfig.saveLastTabs(lastOpenedTabs)
                If Not IsNothing(GlobalWindow) Then
                    GlobalWindow.RestoreTabs()
                End If
            Else
                LogManager.logInfo("Keine letzten Tabs vorhanden.", True, False)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Letzte Tabs konnten nicht wiederhergestellt werden.", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Calls the base first and then raises the initialization flag. Off the UI thread it
    ''' re-invokes itself through the dispatcher, which runs the base call again there, and the
    ''' invoked call clears the flag.
    ''' </summary>
    Protected Overrides Sub InitDataGrid()
        MyBase.InitDataGrid()
        initialization = True
        If Not Dispatcher.CheckAccess() Then
            Try
                Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf InitDataGrid))
            Catch ex As System.Threading.ThreadInterruptedException
            End Try
        Else
            ' The flag is still True here, so the override below skips the base selection. The
            ' flag is cleared only after this call.
            SelectPositionsToOverview()
            initialization = False
        End If
    End Sub

    ''' <summary>
    ''' Suppresses position selection while InitDataGrid is running.
    ''' </summary>
    Protected Overrides Sub SelectPositionsToOverview()
        If Not initialization Then
            MyBase.SelectPositionsToOverview()
        End If
    End Sub

    ''' <summary>
    ''' Shows the collected messages whether the sync succeeded or failed.
    ''' </summary>
    Private Sub handleSyncFinished(success As Boolean)
        displayMessagesToUser()
    End Sub

    Public Sub displayMessagesToUser()
        ' Can be raised from a sync thread, so the call is marshalled to the UI thread before any
        ' dialog or clipboard access.
        If Not Dispatcher.CheckAccess() Then
            Try
                Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf displayMessagesToUser))
            Catch ex As System.Threading.ThreadInterruptedException
            End Try
        Else
            LogManager.logDebug("Printing Logmessages to screen.", True, Nothing)
            ' Only messages collected for the Edifact sync target are read.
            Dim logMessages As String = LogManager.getTargetSyncCollectedMessages(LogManager.SyncTarget.EdifactSync)
            If String.IsNullOrEmpty(logMessages) Then
                LogManager.logInfo("Keine Lognachrichten vorhanden.", True, False)
            Else
                ' The preview is cut at 3500 characters and gets " (..)" appended. A
                ' 5000-character log shows its first 3500 characters, while OK copies all 5000 to
                ' the clipboard.
                Dim Sampletext As String = " Edifact - Abgleich (" & Date.Now.ToString("dd.MM.yyyy HH:mm") & " Uhr). Folgende Nachrichten in Zwischenablage kopieren?" & Environment.NewLine & If(logMessages.Length > 3500, logMessages.Substring(0, 3500) & " (..)", logMessages)
                Dim result As MessageBoxResult = MessageBox.Show(Sampletext, "Edifact Synchronisierung", MessageBoxButton.OKCancel)
                If result = MessageBoxResult.OK Then
                    My.Computer.Clipboard.SetText(logMessages)
                    LogManager.logInfo("Text in Zwischenablage kopiert.", True, False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes the element that raised the routed event to the base class so it can open the
    ''' matching tab.
    ''' </summary>
    Private Sub ucArticleBaseData_OpenRelatedTabPageEvent(sender As Object, e As RoutedEventArgs)
        OpenRelatedTabPage(e.OriginalSource, e)
    End Sub

    ''' <summary>
    ''' Loads the vendor from the database on first access and caches it in _EdifactVendor. If the
    ''' lookup finds nothing, the error is logged and the next access tries again. With an unset or
    ''' non-positive ID, each access logs an error and returns the cached value, which is Nothing
    ''' unless loaded earlier.
    ''' </summary>
    Private ReadOnly Property EdifactVendor As Vendor
        Get
            If SystemOptionsManager.LohmannRauscherVendorID.HasValue AndAlso SystemOptionsManager.LohmannRauscherVendorID > 0 Then
                If IsNothing(_EdifactVendor) Then
                    _EdifactVendor = ObjectCreationManager.getObjectByID(SystemOptionsManager.LohmannRauscherVendorID, GetType(Vendor), RootNameSpace, ObjectCreationManager.LoadSource.Database, IsolationLevel.ReadCommitted)
                    If IsNothing(_EdifactVendor) Then
                        LogManager.logError(Nothing, "Vendor for LohmannRauscher VendorID " & SystemOptionsManager.LohmannRauscherVendorID & " does not exist.", True, False)
                    End If
                End If
            Else
                LogManager.logError(Nothing, "VendorID for LohmannRauscher Vendor is not set in SystemOptions ('LohmannRauscherVendorID').", True, False)
            End If
            Return _EdifactVendor
        End Get
    End Property
    Private _EdifactVendor As Vendor = Nothing


#End Region

    ''' <summary>
    ''' Set only after a complete load. The early exits leave it False, so the next Loaded event
    ''' repeats the checks.
    ''' </summary>
    Private isTabInitialized As Boolean = False

    Private Sub UCTabEdifact_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If Not isTabInitialized Then
                If SystemOptionsManager.DranoLorModuleEnabled = False Then
                    MessageBox.Show("Das Medizintechnik-Modul ist nicht aktiviert.", " Abgleich nicht möglich")
                    Exit Sub
                End If
                If SystemOptionsManager.EdifactModuleEnabled = False Then
                    MessageBox.Show("Das Edifact Abgleich Modul ist nicht aktiviert.", "Abgleich nicht möglich")
                    Exit Sub
                End If
                ' Only the presence of the ID is checked here. EdifactVendor also requires it to
                ' be greater than zero.
                If Not SystemOptionsManager.LohmannRauscherVendorID.HasValue Then
                    MessageBox.Show(" Edifact Lieferant-Nr. nicht angegeben, Abgleich nicht möglich.", " Abgleich nicht möglich")
                    Exit Sub
                End If
                chkNotDeliveryComplete.IsChecked = True
                chkFilterNotTransmitted.IsChecked = True
                ' Selects the vendor's orders that are neither delivered nor transmitted and have
                ' at least one non-cancelled position with nothing delivered yet. The vendor ID is
                ' put into the SQL text as a number.
                Dim filterOrders As List(Of Integer) = ObjectCreationManager.ExecuteCommandAndReturnIDs("SELECT OrdersID FROM ORDERS as o WHERE VendorID = " & SystemOptionsManager.LohmannRauscherVendorID.Value & " AND deliveryComplete = 'false'  AND transmitted = 'false'  AND EXISTS (Select 1 FROM OrdersPosition as op WHERE op.OrdersID = o.OrdersID AND  op.cancellation = 'false' AND deliveredAmount = 0) ", RootNameSpace, IsolationLevel.ReadCommitted)

                ' IDs are joined with "|", so orders 3 and 7 give "3|7" and an empty result gives
                ' an empty filter text.
                txtFilterOrdersID.Text = String.Join("|", filterOrders)
                ' Applies the preset filters through the vendor filter fill below.
                refreshContent()

                If Not IsNothing(originalIcons) Then
                    For Each buttonFromList As RibbonButtonDranoLor In Me.RibbonButtons(ACLs.ACLResource.TagResource.RBCEdifactSync.ToString)
                        If Not (String.IsNullOrEmpty(buttonFromList.Name)) AndAlso (originalIcons.ContainsKey(buttonFromList.Name)) Then
                            buttonFromList.LargeImageSource = originalIcons(buttonFromList.Name)
                        End If
                    Next
                End If
                Configs.ConfigManager.getConfig(Configs.GarnoVelConfig.RootNameSpace)
                isTabInitialized = True
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to load Tabpage.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Does not call the base. It acts only while the vendor filter box is empty and the vendor
    ''' resolves: it fills in the vendor ID and reapplies the filter. Otherwise nothing is
    ''' refreshed.
    ''' </summary>
    Protected Overrides Sub refreshContent()
        If Not IsNothing(txtFilterVendorID) AndAlso
            String.IsNullOrEmpty(txtFilterVendorID.Text) AndAlso
            Not IsNothing(EdifactVendor) Then
            txtFilterVendorID.Text = EdifactVendor.vendorID.Value
            ActualizeFilter()
        End If
    End Sub

    ''' <summary>
    ''' Any edit is overwritten with the configured vendor ID, so the filter stays on that vendor.
    ''' Value throws when the ID is unset.
    ''' </summary>
    Private Sub txtFilterVendorID_TextChanged(sender As Object, e As EventArgs) Handles txtFilterVendorID.TextChanged
        txtFilterVendorID.Text = SystemOptionsManager.LohmannRauscherVendorID.Value
    End Sub

    ''' <summary>
    ''' If the filter manager does not exist yet, the filter is only marked as pending. Position
    ''' selection runs in both cases.
    ''' </summary>
    Public Overrides Sub ActualizeFilter()
        If Not IsNothing(filterMng) Then
            filterMng.Actualize(False)
        Else
            dgvOverviewPendingFilter = True
        End If
        SelectPositionsToOverview()
    End Sub

    ''' <summary>
    ''' The refresh button reapplies the current filter without resetting the preset values.
    ''' </summary>
    Private Sub btnActualize_Click(sender As Object, e As RoutedEventArgs)
        ActualizeFilter()
    End Sub


End Class
