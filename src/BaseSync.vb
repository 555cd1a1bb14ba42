Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Threading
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
        ArticleData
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

    ''' <summary>
    ''' The generic shop steps: the shop's vendor of the articles, and the shop's names of the
    ''' article columns (in the article file and in the order file's positions).
    ''' </summary>
    Protected Overridable Property shopVendorID As Integer?
    Protected Overridable Property shopColumnNames As ShopColumnNames

    Private Const shopServerDownloadFolder As String = "/download/"
    Private Const shopServerUploadFolder As String = "/upload/"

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
    ''' The target's local folder, ending with a separator; Nothing while _transmissionPath is not
    ''' set.
    ''' </summary>
    Public ReadOnly Property localSyncPath As String
        Get
            If String.IsNullOrEmpty(_transmissionPath) Then Return Nothing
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
    ''' step returned True or a number, False when it returned False or Nothing or failed. A
    ''' calling thread with a dispatcher (a tab's UI thread) keeps it running while it waits, since
    ''' the step reports to the tab through that dispatcher.
    ''' </summary>
    Public Function startProcess(threadType As BackgroundThreadType) As Boolean
        Dim result As Object = Nothing
        Dim callerDispatcher = Dispatcher.FromThread(Thread.CurrentThread)
        Dim frame As DispatcherFrame = Nothing
        If Not IsNothing(callerDispatcher) Then frame = New DispatcherFrame()
        currentBackgroundThread = New Thread(
            Sub()
                Try
                    result = runStep(threadType)
                Catch ex As Exception
                    LogManager.logError(ex, germanTargetName & ": " & threadType.ToString() & " fehlgeschlagen.")
                Finally
                    If Not IsNothing(frame) Then callerDispatcher.BeginInvoke(New Action(Sub() frame.Continue = False))
                End Try
            End Sub) With {.IsBackground = True, .Name = germanTargetName & " " & threadType.ToString()}
        currentBackgroundThread.Start()
        If IsNothing(frame) Then
            currentBackgroundThread.Join()
        Else
            Dispatcher.PushFrame(frame)
        End If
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

    ''' <summary>
    ''' The shop's transfer: sends the waiting upload files (OrdersToSend) to the server folder
    ''' /upload/ and archives them, then fetches the files of /download/ that match one of the
    ''' other transferFilenames into the download folder (an older local copy is renamed "...x")
    ''' and, outside test mode, deletes them on the server. Returns the number fetched, Nothing on
    ''' failure.
    ''' </summary>
    Protected Overridable Function downloadFiles(fileType As ShopFileType) As Integer?
        Dim fetched As New List(Of String)
        Try
            If Not ACLControl.ACLController.IsGranted(ACLOperation.ACLOperationType.bearbeiten, aclResource.ToString, RootNameSpace) Then
                Throw New UnauthorizedAccessException("Schreibzugriff (Bearbeiten) auf " & germanTargetName & "-Sync verweigert.")
            End If
            LogManager.clearTargetSyncCollectedMessages(SYNC_TARGET)
            LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Datenübertragung gestartet")
            waitScreen.updateProgressMajor(germanTargetName & " Datenübertragung..", 0, 1)

            If Not ftpManager.checkCredentials(SYNC_TARGET) Then Throw New Exception("Verbindung zu " & germanTargetName & "-Server nicht möglich, Zugangsdaten nicht konfiguriert.")
            If Not ftpManager.connect(SYNC_TARGET) Then Throw New Exception("Verbindung zu " & germanTargetName & "-Server fehlgeschlagen.")

            If transferFilenames.ContainsKey(ShopFileType.OrdersToSend) Then
                For Each file In Directory.GetFiles(localUploadPath, transferFilenames(ShopFileType.OrdersToSend))
                    If Not ftpManager.uploadFile(file, shopServerUploadFolder, True, SYNC_TEST_MODE) Then Throw New Exception("Upload von " & Path.GetFileName(file) & " fehlgeschlagen.")
                    LogManager.logToTargetSync(SYNC_TARGET, "- " & Path.GetFileName(file) & " gesendet")
                    archiveFiles(0, file)
                Next
            End If

            Dim patterns = transferFilenames.Where(Function(x) x.Key <> ShopFileType.OrdersToSend).Select(Function(x) x.Value).ToList()
            For Each fileName In ftpManager.readFileNames(shopServerDownloadFolder).Where(Function(f) patterns.Any(Function(p) f Like p))
                If File.Exists(localDownloadPath & fileName) Then
                    Dim moved = fileName
                    Do
                        moved = Path.GetFileNameWithoutExtension(moved) & "x" & Path.GetExtension(fileName)
                    Loop While File.Exists(localDownloadPath & moved)
                    File.Move(localDownloadPath & fileName, localDownloadPath & moved)
                End If
                If Not ftpManager.downloadFile(shopServerDownloadFolder & fileName, localDownloadPath & fileName, fileName, True) Then
                    Throw New Exception("Failed downloading file " & shopServerDownloadFolder & fileName)
                End If
                If Not SYNC_TEST_MODE AndAlso Not ftpManager.deleteFileOnServer(shopServerDownloadFolder & fileName) Then
                    LogManager.logError(Nothing, fileName & " - auf " & germanTargetName & "-Server konnte nicht gelöscht werden!")
                End If
                fetched.Add(fileName)
                LogManager.logToTargetSync(SYNC_TARGET, "- " & fileName & " empfangen")
            Next

            LogManager.logToTargetSync(SYNC_TARGET, "Datenübertragung: " & fetched.Count & " Dateien empfangen.", True, True, , True)
            Return fetched.Count

        Catch ex As Exception
            stepFailed(ex, germanTargetName & " Datenübertragung fehlgeschlagen")
        Finally
            ftpManager.disconnect()
            stepEnded(fetched.Count > 0)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The end of a step: a failure goes to the target's messages and the error log; at every end
    ''' the log is flushed, the wait screen closed and the finish reported.
    ''' </summary>
    Protected Sub stepFailed(ex As Exception, message As String)
        LogManager.logToTargetSync(SYNC_TARGET, message & ": " & ex.Message, True, True, , True)
        LogManager.logError(ex, message)
    End Sub

    Protected Sub stepEnded(success As Boolean)
        LogManager.flushSyncLogToFolder(SYNC_TARGET)
        If Not IsNothing(_waitScreen) Then _waitScreen.closeWaitScreen()
        syncFinished(success)
    End Sub

    ''' <summary>
    ''' The value of the row's shop column, Nothing when the map or the file lacks the column.
    ''' </summary>
    Private Shared Function shopValue(row As DataRow, column As String) As String
        If String.IsNullOrEmpty(column) OrElse Not row.Table.Columns.Contains(column) OrElse IsDBNull(row(column)) Then Return Nothing
        Return row(column).ToString()
    End Function

    ''' <summary>
    ''' The shop's article data: each row of the article files (ArticleData) becomes an article of
    ''' the shop's vendor, a new one or the vendor's article with that number, its columns named
    ''' by shopColumnNames. Each file is archived once read. False when a file cannot be read or
    ''' saved.
    ''' </summary>
    Protected Overridable Function artikel_verarbeiten_thread() As Boolean
        Dim count As Integer = 0
        toggleDisableStuffDuringAutoProcessing(True)
        Try
            LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Artikel-Verarbeitung gestartet")
            If Not shopVendorID.HasValue Then Throw New Exception(germanTargetName & ": Lieferant-Nr. in den Systemoptionen nicht gesetzt.")
            Dim datasets = getShopDatasets(ShopFileType.ArticleData)
            If IsNothing(datasets) Then Return False

            For Each ds In datasets
                Dim table = ds.Tables.Cast(Of DataTable).First(Function(t) t.Columns.Contains(shopColumnNames.ShopArticleNo))
                For Each row As DataRow In table.Rows
                    Dim articleNo = shopValue(row, shopColumnNames.ShopArticleNo)
                    waitScreen.updateProgressMinor(germanTargetName & " Artikel " & articleNo, count, table.Rows.Count)
                    Dim article = ObjectCreationManager.getListByFilter("articleNo = @p0 AND vendorID = @p1", GetType(Article), RootNameSpace, articleNo, shopVendorID.Value).Cast(Of Article).FirstOrDefault()
                    If IsNothing(article) Then article = New Article With {.articleNo = articleNo, .vendorID = shopVendorID}
                    article.BeginEdit(article)
                    article.description = shopValue(row, shopColumnNames.ShopArticleDescription1)
                    article.description2 = shopValue(row, shopColumnNames.ShopArticleDescription2)
                    article.isDeletedState = "gesperrt".Equals(shopValue(row, shopColumnNames.ShopArticleState), StringComparison.OrdinalIgnoreCase)
                    Dim shippingUnit = shopValue(row, shopColumnNames.ShopShippingUnit)
                    If Not String.IsNullOrEmpty(shippingUnit) Then article.articleMed.shippingUnit = Decimal.Parse(shippingUnit, Globalization.CultureInfo.InvariantCulture)
                    article.articleMed.medicalSupply = shopValue(row, shopColumnNames.ShopMedicalSupply) = "1"
                    LogManager.logToTargetSync(SYNC_TARGET, If(article.articleID.HasValue, "- aktualisiert: ", "- neu: ") & articleNo)
                    article.Save()
                    count += 1
                Next
                archiveFiles(1, ds.DataSetName)
            Next

            LogManager.logToTargetSync(SYNC_TARGET, count & " Artikel verarbeitet.", True, True, , True)
            Return True

        Catch ex As Exception
            stepFailed(ex, germanTargetName & " Artikel-Verarbeitung fehlgeschlagen")
            Return False
        Finally
            toggleDisableStuffDuringAutoProcessing(False)
            stepEnded(count > 0)
        End Try
    End Function

    ''' <summary>
    ''' The shop's orders: each order file (OrdersIncoming), a table Kopf (Bestellnummer,
    ''' Kundennummer, Lieferkundennummer) and a table Position (the article number column of
    ''' shopColumnNames, Menge), becomes one Mandate in the ExternalHub database, as HartmannSync
    ''' does for its own format. An order imported before is skipped, an unknown customer leaves
    ''' the file, an unknown article, or one locked without a successor, drops the position. Returns the number saved, Nothing on
    ''' failure.
    ''' </summary>
    Protected Overridable Function importCustomShopMandatesToExternalHubDB() As Integer?
        Dim importCount As Integer = 0
        toggleDisableStuffDuringAutoProcessing(True)
        Try
            LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Auftrags-Verarbeitung gestartet")
            Dim datasets = getShopDatasets(ShopFileType.OrdersIncoming)
            If IsNothing(datasets) Then Return Nothing

            For Each ds In datasets
                Dim head = ds.Tables("Kopf").Rows(0)
                Dim orderNo = shopValue(head, "Bestellnummer")
                Dim internalName = ExternalHubDB.transferSyncTags(_TRANSFER_TOKEN) & " " & orderNo
                If ObjectCreationManager.getListByFilter("internalDescription = @p0", GetType(Mandate), ExternalHubConfig.RootNameSpace, internalName).Count > 0 Then
                    LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Auftrag " & orderNo & " wurde bereits übertragen und wird archiviert.", True, True, , True)
                    archiveFiles(1, ds.DataSetName)
                    Continue For
                End If

                Dim customer = DirectCast(ObjectCreationManager.getObjectByID(CInt(shopValue(head, "Kundennummer")), GetType(Customer), RootNameSpace), Customer)
                If IsNothing(customer) Then
                    LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Auftrag " & orderNo & ": Kunde " & shopValue(head, "Kundennummer") & " nicht bekannt.", True, True, , True)
                    Continue For
                End If
                Dim deliveryCustomerNo = shopValue(head, "Lieferkundennummer")
                Dim deliveryCustomer = If(IsNumeric(deliveryCustomerNo), DirectCast(ObjectCreationManager.getObjectByID(CInt(deliveryCustomerNo), GetType(Customer), RootNameSpace), Customer), Nothing)

                Dim newMandate As New Mandate()
                newMandate.BeginEdit(newMandate)
                newMandate.RootNameSpace = ExternalHubConfig.RootNameSpace
                newMandate.internalDescription = internalName
                newMandate.customerID = customer.customerID
                newMandate.deliveryCustomerID = If(IsNothing(deliveryCustomer), customer, deliveryCustomer).customerID

                For Each row As DataRow In ds.Tables("Position").Rows
                    Dim articleNo = shopValue(row, shopColumnNames.ShopArticleNo)
                    Dim article = ObjectCreationManager.getListByFilter("articleNo = @p0", GetType(Article), DranolorNGConfig.RootNameSpace, articleNo).Cast(Of Article).FirstOrDefault(Function(a) Not a.isDeletedState OrElse Not IsNothing(a.successorArticle))
                    If IsNothing(article) Then
                        LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Auftrag " & orderNo & ": Artikel " & articleNo & " nicht vorhanden, Position übersprungen.", True, True, , True)
                        Continue For
                    End If
                    Dim newPosition As New MandatePosition()
                    newPosition.BeginNestedEdit(newMandate, mustloadNewInstance:=False)
                    newPosition.RootNameSpace = newMandate.RootNameSpace
                    newPosition.article(False) = article
                    newPosition.amount = Decimal.Parse(shopValue(row, "Menge"), Globalization.CultureInfo.InvariantCulture)
                    newPosition.dropShipment = SystemOptionsManager.DefaultDropShipment
                    newMandate.addPositionItem(newPosition)
                Next
                newMandate.recountPositions(False)

                If newMandate.positions.Count > 0 AndAlso newMandate.Save > 0 Then
                    importCount += 1
                    archiveFiles(1, ds.DataSetName)
                    LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Auftrag " & orderNo & " mit " & newMandate.positions.Count & " Positionen gespeichert.")
                Else
                    LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Auftrag " & orderNo & " hat keine Positionen, wird nicht angelegt.", True, True, , True)
                    newMandate.CancelEdit(newMandate)
                End If
            Next

            LogManager.logToTargetSync(SYNC_TARGET, importCount & " Aufträge wurden in Importdatenbank gespeichert.", True, True, , True)
            Return importCount

        Catch ex As Exception
            stepFailed(ex, germanTargetName & " Auftrags-Verarbeitung fehlgeschlagen")
        Finally
            toggleDisableStuffDuringAutoProcessing(False)
            stepEnded(importCount > 0)
        End Try
        Return Nothing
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
