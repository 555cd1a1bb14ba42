Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports RBControl
Imports RBControl.ACLs
Imports RBControl.Configs
Imports RBControl.DBs

''' <summary>
''' Base of every sync class. A subclass sets its target's settings and overrides the steps it
''' has; startProcess runs a step on a background thread. The local folders are built from
''' _transmissionPath when they are read, since a subclass's initializers run after this
''' constructor.
''' </summary>
Public MustInherit Class BaseSync

    Public Enum ShopFileType
        OrdersIncoming
        OrdersToSend
        OrderReturnInhouse
    End Enum

    Public Enum BackgroundThreadType
        None = 0
        Daten_Uebertragen
        Auftrag_Erstellen
        Aufrueck_Verarbeiten
        Artikel_Verarbeiten
        Bestellungen_Verarbeiten
    End Enum

    Public Const BLANK As String = "------------------------------------------------------------"

    Public Overridable Property SYNC_TARGET As LogManager.SyncTarget
    Protected Overridable Property _TRANSFER_TOKEN As ExternalHubDB.TransferTokens
    Protected Overridable Property germanTargetName As String = ""
    Protected Overridable Property _transmissionPath As String = ""
    Protected Overridable Property aclResource As ACLResource.TagResource
    Protected Overridable Property _SYNC_TEST_MODE As Boolean = False
    Protected Overridable Property transferFilenames As New Dictionary(Of ShopFileType, String)

    Public Property isNightlyAutoSyncRunning As Boolean = False
    Public Property lastAutoSyncStart As Date

    Protected _waitScreen As windowWaitScreen
    Private _ftpManager As FTPManager
    Protected currentBackgroundThread As Thread
    Private nightlyThread As Thread

    Public ReadOnly Property SYNC_TEST_MODE As Boolean
        Get
            Return _SYNC_TEST_MODE
        End Get
    End Property

    Protected ReadOnly Property RootNameSpace As String
        Get
            Return DranolorNGConfig.RootNameSpace
        End Get
    End Property

    Protected ReadOnly Property waitScreen As windowWaitScreen
        Get
            If IsNothing(_waitScreen) Then _waitScreen = New windowWaitScreen()
            Return _waitScreen
        End Get
    End Property

    Protected ReadOnly Property ftpManager As FTPManager
        Get
            If IsNothing(_ftpManager) Then _ftpManager = New FTPManager(SYNC_TARGET)
            Return _ftpManager
        End Get
    End Property

    ''' <summary>
    ''' The target's local folder, ending with a separator; "" while _transmissionPath is not set.
    ''' </summary>
    Public ReadOnly Property localSyncPath As String
        Get
            If String.IsNullOrEmpty(_transmissionPath) Then Return ""
            Return Path.GetFullPath(_transmissionPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        End Get
    End Property

    Public ReadOnly Property localUploadPath As String
        Get
            Return localFolder("upload")
        End Get
    End Property

    Public ReadOnly Property localDownloadPath As String
        Get
            Return localFolder("download")
        End Get
    End Property

    Private Function localFolder(ParamArray names() As String) As String
        If String.IsNullOrEmpty(localSyncPath) Then Return ""
        Dim folder = Path.Combine({localSyncPath}.Concat(names).ToArray())
        Directory.CreateDirectory(folder)
        Return folder & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Runs the step of the type on a background thread and returns once it ends: True when the
    ''' step returned True or a number, False when it returned False or Nothing or failed.
    ''' </summary>
    Public Function startProcess(threadType As BackgroundThreadType) As Boolean
        Dim result As Object = Nothing
        currentBackgroundThread = New Thread(
            Sub()
                Try
                    result = runStep(threadType)
                Catch ex As Exception
                    LogManager.logError(ex, germanTargetName & ": " & threadType.ToString() & " fehlgeschlagen.")
                End Try
            End Sub) With {.IsBackground = True, .Name = germanTargetName & " " & threadType.ToString()}
        currentBackgroundThread.Start()
        currentBackgroundThread.Join()
        Return Not IsNothing(result) AndAlso (Not TypeOf result Is Boolean OrElse CBool(result))
    End Function

    ''' <summary>
    ''' The nightly run: transmits, processes article data and processes orders, one step after
    ''' the other on a background thread, then mails the result. Nothing asks the user while
    ''' isNightlyAutoSyncRunning is set. Returns the run's thread, or Nothing while a run is going.
    ''' </summary>
    Public Function startNightlyAutoSync() As Thread
        If isNightlyAutoSyncRunning Then
            LogManager.logDebug(germanTargetName & ": Nachtabgleich läuft bereits.")
            Return Nothing
        End If
        isNightlyAutoSyncRunning = True
        lastAutoSyncStart = Now
        LogManager.clearTargetSyncCollectedMessages(SYNC_TARGET)
        nightlyThread = New Thread(
            Sub()
                Dim success = True
                Try
                    For Each threadType In {BackgroundThreadType.Daten_Uebertragen, BackgroundThreadType.Artikel_Verarbeiten, BackgroundThreadType.Bestellungen_Verarbeiten}
                        LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Nachtabgleich: " & threadType.ToString())
                        success = startProcess(threadType) AndAlso success
                    Next
                    LogManager.mailNightSyncRunResult(SYNC_TARGET, success, lastAutoSyncStart)
                Finally
                    LogManager.flushSyncLogToFolder(SYNC_TARGET)
                    isNightlyAutoSyncRunning = False
                End Try
            End Sub) With {.IsBackground = True, .Name = germanTargetName & " Nachtabgleich"}
        nightlyThread.Start()
        Return nightlyThread
    End Function

    ''' <summary>
    ''' Ends a run that hangs: its current step and the nightly run.
    ''' </summary>
    Public Sub killBackgroundThread()
        For Each thread In {currentBackgroundThread, nightlyThread}
            If Not IsNothing(thread) AndAlso thread.IsAlive Then thread.Abort()
        Next
        isNightlyAutoSyncRunning = False
        If Not IsNothing(_waitScreen) Then _waitScreen.closeWaitScreen()
        LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & ": Hintergrundprozess beendet.")
    End Sub

    ''' <summary>
    ''' Called when a step a user started has finished; a subclass raises its
    ''' SyncFinishedDisplayMessages here, since VB raises an event only in its declaring class.
    ''' </summary>
    Protected Overridable Sub syncFinished(success As Boolean)
    End Sub

    Private Function runStep(threadType As BackgroundThreadType) As Object
        Select Case threadType
            Case BackgroundThreadType.Daten_Uebertragen
                Return downloadFiles(ShopFileType.OrdersIncoming)
            Case BackgroundThreadType.Artikel_Verarbeiten
                Return artikel_verarbeiten_thread()
            Case BackgroundThreadType.Bestellungen_Verarbeiten
                Return importCustomShopMandatesToExternalHubDB()
            Case BackgroundThreadType.Auftrag_Erstellen
                Return runOwnStep("auftrag_erstellen_thread")
            Case BackgroundThreadType.Aufrueck_Verarbeiten
                Return runOwnStep("mnRueck_verarbeiten_process_all_received_files_thread")
        End Select
        Throw New NotSupportedException(threadType.ToString())
    End Function

    ''' <summary>
    ''' Runs a step that a subclass declares for itself (Private ones included).
    ''' </summary>
    Private Function runOwnStep(name As String) As Object
        Dim method = Me.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If IsNothing(method) Then Throw New NotSupportedException(germanTargetName & " hat keinen Schritt " & name & ".")
        Try
            Return method.Invoke(Me, Nothing)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Protected Overridable Function downloadFiles(fileType As ShopFileType) As Integer?
        Throw New NotSupportedException(germanTargetName & ": Datenübertragung")
    End Function

    Protected Overridable Function artikel_verarbeiten_thread() As Boolean
        Throw New NotSupportedException(germanTargetName & ": Artikel verarbeiten")
    End Function

    Protected Overridable Function importCustomShopMandatesToExternalHubDB() As Integer?
        Throw New NotSupportedException(germanTargetName & ": Bestellungen verarbeiten")
    End Function

    ''' <summary>
    ''' Moves files to the archive folder under a time-stamped name. modusInOut 0 is the upload
    ''' side, 1 the download side; the name is a file name or pattern in that side's folder, or
    ''' a full path.
    ''' </summary>
    Protected Sub archiveFiles(Optional modusInOut As Integer = 1, Optional filePathOrName As String = "*")
        Dim folder = If(modusInOut = 0, localUploadPath, localDownloadPath)
        If Path.IsPathRooted(filePathOrName) Then folder = Path.GetDirectoryName(filePathOrName)
        Dim archive = localFolder("archive", If(modusInOut = 0, "upload", "download"))
        For Each file In Directory.GetFiles(folder, Path.GetFileName(filePathOrName))
            Dim archived = archive & Now.ToString("yyyyMMdd_HHmmssfff_") & Path.GetFileName(file)
            IO.File.Move(file, archived)
            LogManager.logToTargetSync(SYNC_TARGET, "- " & Path.GetFileName(file) & " archiviert nach " & archived)
        Next
    End Sub

    ''' <summary>
    ''' Reads each file of the type in the download folder into a DataSet named by the file's
    ''' path; Nothing when a file cannot be read.
    ''' </summary>
    Protected Function getShopDatasets(fileType As ShopFileType, Optional doArchiving As Boolean = False) As List(Of DataSet)
        Try
            Dim datasets As New List(Of DataSet)
            For Each file In Directory.GetFiles(localDownloadPath, transferFilenames(fileType)).OrderBy(Function(f) f)
                Dim ds As New DataSet()
                ds.ReadXml(file)
                ds.DataSetName = file
                datasets.Add(ds)
                If doArchiving Then archiveFiles(1, file)
            Next
            Return datasets
        Catch ex As Exception
            LogManager.logError(ex, germanTargetName & ": Dateien konnten nicht gelesen werden.")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The host disables its buttons and menus while a step runs; the host is not part of the
    ''' module, so this records the switch in the log.
    ''' </summary>
    Protected Sub toggleDisableStuffDuringAutoProcessing(Optional disable As Boolean = True)
        LogManager.logDebug(germanTargetName & ": Bedienelemente " & If(disable, "deaktiviert", "aktiviert"))
    End Sub

End Class
