' Builds a batch order file in EDIFACT form from open orders of one configured vendor, exchanges
' files with the partner's FTP server, and books the deliveries reported back onto the matching
' orders and their linked mandate positions. On the way out, auftrag_erstellen_thread selects
' orders and calls stapel_erstellen, which writes a temp file through file number 3 with the
' Konvert methods and renames it to bestellung.txt; downloadFiles later uploads that file and
' fetches return files. On the way in, aufrueck_verarbeiten calls importLieferText, which parses
' the segments into a two-table DataSet, then matches each row to order positions and saves orders
' and mandates together. The segment counter varSegmente and the cached DataSet are instance state
' shared by these steps.
Imports System.IO
Imports System.Windows
Imports RBControl
Imports RBControl.ACLs
Imports RBControl.ACLControl.ACLController
Imports RBControl.Configs
Imports RBControl.DBs.ExternalHubDB
Imports RBControl.LogManager
Imports RBControl.ObjectCreationManager
Imports RBControl.ObjectModel.CollectionExtensions
Imports RBControl.SystemOptionsManager

''' <summary>
''' The overridden properties below set the display name, transfer token, log target, transmission
''' path and permission resource that the shared sync members use for this exchange.
''' </summary>
Public Class EdifactSync
    Inherits BaseSync


    ''' <summary>
    ''' The parties' identifiers in the order file: senderGLN for buyer and invoicee,
    ''' recipientGLN for the supplier.
    ''' </summary>
    Public Const senderGLN As String = "10724312"
    ''' <summary>
    ''' Both identifiers go into UNB with the qualifier 14 after the colon, and into the NAD
    ''' segments: the supplier value with ::9, the sender value with ::91 for buyer and invoicee.
    ''' </summary>
    Public Const recipientGLN As String = "4021447000008"

    ''' <summary>
    ''' The member names are written and matched through ToString, so each name must stay exactly
    ''' the three-letter segment tag; renaming one changes both the file written and the Select Case
    ''' in importLieferText.
    ''' </summary>
    Private Enum EdifactKeywords
        None
        UNA
        UNB
        UNH
        BGM
        DTM
        RFF
        NAD
        LIN
        PIA
        IMD
        QTY
        UNS
        UNT
        UNZ
    End Enum

    Protected Overrides Property germanTargetName As String = "Lohmann-Rauscher"
    Protected Overrides Property _TRANSFER_TOKEN As TransferTokens = TransferTokens.edifact
    Public Overrides Property SYNC_TARGET As LogManager.SyncTarget = SyncTarget.edifact
    ''' <summary>
    ''' Read from the system options once, when the instance is initialized; a later change to that
    ''' option does not reach an existing instance.
    ''' </summary>
    Protected Overrides Property _transmissionPath As String = SystemOptionsManager.LohmannRauscherTransmissionPath
    Protected Overrides Property aclResource As ACLResource.TagResource = ACLs.ACLResource.TagResource.sync_edifact

    ''' <summary>
    ''' Name of the customer extra field that holds the customer number at the partner. A delivery
    ''' customer without it stops the batch in auftrag_erstellen_thread and stapel_erstellen, and
    ''' its value fills RFF+IT and the NAD+DP party.
    ''' </summary>
    Private Const customer_extrafield_LRCustomerNo As String = "LRCustomerNo"


    ''' <summary>
    ''' Raised by downloadFiles in its Finally, only outside the nightly run and with the transfer
    ''' result, and by mnRueck_verarbeiten_process_all_received_files_thread, always with True.
    ''' </summary>
    Public Event SyncFinishedDisplayMessages(success As Boolean)

    ''' <summary>
    ''' The OrdersToSend name must match the literal used by _bestellungTxtPath and by the
    ''' RenameFile in stapel_erstellen. The OrderReturnInhouse entry is a wildcard pattern passed to
    ''' Dir and GetFiles, so every matching return file in the download folder is read.
    ''' </summary>
    Protected Overrides Property transferFilenames As New Dictionary(Of ShopFileType, String) From {
        {ShopFileType.OrdersToSend, "bestellung.txt"},
        {ShopFileType.OrderReturnInhouse, "DE_ATOS_*.edi"},
        {ShopFileType.OrdersIncoming, "*.txt"}
    }

    ''' <summary>
    ''' Builds the empty schema on first access: table auftrag holds one row per order number and
    ''' table position one row per delivered position, joined by kundenbestellnr. importLieferText
    ''' sets the backing field to Nothing first, so each import starts with empty tables.
    ''' </summary>
    Private ReadOnly Property dsDeliveredOrdersAndPos As DataSet
        Get
            If IsNothing(_dsDeliveredOrdersAndPos) Then
                _dsDeliveredOrdersAndPos = New DataSet("aufrueck")
                Dim dt As New DataTable With {.TableName = "auftrag"}
                dt.Columns.Add("kundenbestellnr", GetType(String))
                dt.Columns.Add("lieferkunde", GetType(String))
                dt.Columns.Add("spediteur_txt", GetType(String))
                dt.Columns.Add("paketnr", GetType(String))
                Me._dsDeliveredOrdersAndPos.Tables.Add(dt)
                Dim dtPosition As New DataTable With {.TableName = "position"}
                dtPosition.Columns.Add("kundenbestellnr", GetType(String))
                dtPosition.Columns.Add("posnr", GetType(String))
                ' The only non-string column; movePositionToDataset adds a row only after
                ' IsNumeric accepts the reference, and aufrueck_verarbeiten compares it with the
                ' string posnr through late binding.
                dtPosition.Columns.Add("referenznr", GetType(Integer))
                dtPosition.Columns.Add("artikelnr", GetType(String))
                dtPosition.Columns.Add("auftragsmenge", GetType(String))
                dtPosition.Columns.Add("menge_geliefert", GetType(String))
                dtPosition.Columns.Add("lieferscheindatum", GetType(String))
                dtPosition.Columns.Add("seriennummern", GetType(String))
                dtPosition.Columns.Add("charge", GetType(String))
                dtPosition.Columns.Add("date_expiration", GetType(String))
                dtPosition.Columns.Add("menge_storniert", GetType(String))
                dtPosition.Columns.Add("teillieferung", GetType(String))
                dtPosition.Columns.Add("lieferscheinnr", GetType(String))
                Me._dsDeliveredOrdersAndPos.Tables.Add(dtPosition)
            End If
            Return _dsDeliveredOrdersAndPos
        End Get
    End Property

    ''' <summary>
    ''' Evaluated once at construction, before the two folder fields below, which depend on it. In
    ''' test mode uploads go to "/_EDIFACT_TEST/incoming/" and downloads come from
    ''' "/_EDIFACT_TEST/outgoing/"; otherwise they use "/incoming/" and "/outgoing/".
    ''' </summary>
    Private serverRootFolder As String = If(SYNC_TEST_MODE, "/_EDIFACT_TEST", "")

    Private ReadOnly serverUploadFolder As String = $"{serverRootFolder}/incoming/"
    Private ReadOnly serverDownloadFolder As String = $"{serverRootFolder}/outgoing/"


    ''' <summary>
    ''' Same file name as the OrdersToSend entry. mnAuftrag_erstellen and downloadFiles look for the
    ''' file under this path, and stapel_erstellen creates it there by renaming its temp file.
    ''' </summary>
    Private _bestellungTxtPath As String = localUploadPath & "bestellung.txt"
    Public ReadOnly Property bestellungTxtPath As String
        Get
            Return _bestellungTxtPath
        End Get
    End Property

    ''' <summary>
    ''' Segment count of the message being written. KonvertBestellungKopf resets it, KonvertPosten
    ''' adds to it and KonvertBestellungEnde writes it into UNT, so for each order the calls must
    ''' come in the order head, positions, end.
    ''' </summary>
    Private varSegmente As Integer
    ''' <summary>
    ''' Legacy file number used with FileOpen, Print and FileClose. Every Konvert method prints to
    ''' it, so stapel_erstellen must open it before they run and close it on every exit.
    ''' </summary>
    Private Const fhOutput As Integer = 3
    Private Const Trennzeichen As String = "'"


    ''' <summary>
    ''' Entry point for creating the order file interactively. It checks write permission and
    ''' refuses to replace a bestellung.txt that was not yet uploaded; in test mode the user may
    ''' allow the replacement. It then starts the background work and returns its result. Any
    ''' exception is logged and gives False, and the sync log is flushed in every case.
    ''' </summary>
    Public Function mnAuftrag_erstellen() As Boolean
        Try
            If Not IsGranted(ACLOperation.ACLOperationType.OP_write, aclResource.ToString, RootNameSpace) Then
                Throw New UnauthorizedAccessException($"Schreibzugriff (Bearbeiten) auf {germanTargetName} Sync verweigert.")
            End If

            logEdifactSync(BLANK)
            logEdifactSync("Beginne mit Auftrag-Erstellung..")

            ' A file still present under this path is treated as a batch not yet transmitted;
            ' downloadFiles uploads it and then archives it.
            If My.Computer.FileSystem.FileExists(bestellungTxtPath) Then
                Dim bestellFileInfos As FileInfo = My.Computer.FileSystem.GetFileInfo(bestellungTxtPath)

                ' In test mode the user decides: Cancel returns False, and OK falls through to the
                ' overwrite message below. Outside test mode the next block always returns False,
                ' so a leftover file blocks any new batch.
                If SYNC_TEST_MODE Then
                    If MessageBoxResult.Cancel = MessageBox.Show($"Es existiert bereits eine nicht übertragene Bestellung.txt vom {bestellFileInfos.CreationTime.ToString("dd.MM.yyyy, HH:mm")} Uhr.{Environment.NewLine}Datei überschreiben?", "TESTMODUS", MessageBoxButton.OKCancel) Then
                        logEdifactSync($"Abbruch wegen bereits existierender nicht übertragener Bestellung.txt vom {bestellFileInfos.CreationTime.ToString("dd.MM.yyyy, HH:mm")} Uhr.", True, True, True)
                        Return False
                    End If
                End If

                If Not SYNC_TEST_MODE Then
                    logEdifactSync($"Es existierert eine nicht übertragenene Bestellung.txt vom {bestellFileInfos.CreationTime.ToString("dd.MM.yyyy, HH:mm")} Uhr, breche Auftrags-Erstellung ab.", True, True, True)
                    Return False
                End If

                logEdifactSync($"Existierende nicht übertragene Bestellung.txt von {bestellFileInfos.CreationTime.ToString("dd.MM.yyyy, HH:mm")} Uhr wird überschrieben.")
            End If

            ' The result of startProcess is returned as is; the BackgroundThreadType value selects
            ' the work to run.
            Return startProcess(BackgroundThreadType.Auftrag_Erstellen)

        Catch ex As Exception
            logEdifactSync("Ein Fehler ist während des Erstellens der Übertragungsdatei aufgetreten!" & ex.Message)
            logError(ex, "Ein Fehler ist während des Erstellens der Übertragungsdatei aufgetreten!")
        Finally
            flushSyncLogToFolder(SYNC_TARGET)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Runs one FTP exchange. It checks permission, the server option, credentials and both server
    ''' folders, uploads a waiting bestellung.txt when the server holds no earlier order file, then
    ''' downloads XML and ZIP files from the outgoing folder. It returns the number of names listed
    ''' in that folder, or Nothing after an early stop or any exception. The connection is closed
    ''' and the log flushed in the Finally.
    ''' </summary>
    Protected Overrides Function downloadFiles(fileType As ShopFileType) As Integer?
        Dim transferSucceeded As Boolean = False
        Try
            If Not IsGranted(ACLOperation.ACLOperationType.OP_write, aclResource.ToString, RootNameSpace) Then
                Throw New UnauthorizedAccessException($"Schreibzugriff (Bearbeiten) auf {germanTargetName} Sync verweigert.")
            End If

            logEdifactSync(BLANK)
            logEdifactSync(germanTargetName & " Datenübertragung gestartet")

            ' Each failed precondition throws, so the catch below logs it as a failed transfer and
            ' Nothing is returned.
            If String.IsNullOrEmpty(LohmannRauscherServer) Then
                Throw New Exception(germanTargetName & " Server Adresse in den Systemoptionen nicht gesetzt.")
            End If

            If Not ftpManager.checkCredentials(SYNC_TARGET) Then
                Throw New Exception("Verbindung zu " & germanTargetName & " nicht möglich, Zugangsdaten nicht konfiguriert oder nicht korrekt.")
            End If


            If (Not ftpManager.connect(SYNC_TARGET)) Then
                Throw New Exception("Verbindung zu " & germanTargetName & " fehlgeschlagen.")
            End If


            If Not ftpManager.checkExists(serverUploadFolder) Then
                Throw New Exception("Der Pfad " & serverUploadFolder & " existiert nicht auf dem " & germanTargetName & " Server.")
            End If

            If Not ftpManager.checkExists(serverDownloadFolder) Then
                Throw New Exception("Der Pfad " & serverDownloadFolder & " existiert nicht auf dem " & germanTargetName & " Server.")
            End If

            ' The upload folder is listed to learn whether the partner still holds an earlier
            ' order file; an empty list is only logged, not treated as an error.
            Dim allFiles = ftpManager.readFileNames(serverUploadFolder)

            If allFiles.Count = 0 Then
                logEdifactSync("Keine Dateien auf dem " & germanTargetName & " Server Pfad " & serverUploadFolder & " vorhanden.", True, True,, isNightlyAutoSyncRunning)
            End If

            clearTargetSyncCollectedMessages(SYNC_TARGET)

            Dim orderFilesOnServer As New List(Of String)
            ' Matching is a case-insensitive substring test, so any file name containing
            ' "bestellung" counts as a pending order file.
            For Each serverFileName In allFiles
                If serverFileName.ToLower.Contains("bestellung") Then
                    orderFilesOnServer.Add(serverFileName)
                End If
            Next

            Dim bestellungWurdeUebertragen = False


            ' Three cases follow. A pending server file together with a new local file stops the
            ' run with Nothing. A pending server file without a local file is logged and the
            ' download continues. With no pending server file, the local file is uploaded if there
            ' is one. A Return inside the Try still runs the Finally, which raises the event with
            ' False.
            If orderFilesOnServer.Count > 0 Then
                If My.Computer.FileSystem.FileExists(bestellungTxtPath) Then
                    logEdifactSync($"Letzte {transferFilenames(ShopFileType.OrdersToSend)} wurde von {germanTargetName} noch nicht verarbeitet. Bitte versuchen Sie die Übertragung in 5 Min. zu wiederholen", True, True,, True)
                    Return Nothing
                Else
                    logEdifactSync($"Letzte {transferFilenames(ShopFileType.OrdersToSend)} wurde von {germanTargetName} noch nicht verarbeitet.", True, True,, True)
                End If
            Else
                If My.Computer.FileSystem.FileExists(bestellungTxtPath) Then
                    If ftpManager.uploadFile(bestellungTxtPath, serverUploadFolder, True, SYNC_TEST_MODE) Then
                        bestellungWurdeUebertragen = True
                    Else
                        Throw New Exception("Upload fehlgeschlagen")
                    End If
                    ' Reached only after uploadFile returned True, because a failed upload throws
                    ' first; a failed upload therefore leaves bestellung.txt in place for the next
                    ' attempt.
                    archiveFiles(0, transferFilenames(ShopFileType.OrdersToSend))
                End If
            End If

            Dim allDownloadableFileNames = ftpManager.readFileNames(serverDownloadFolder)
            logEdifactSync("Dateiliste empfangen: " & serverDownloadFolder, True)

            For Each fileName In allDownloadableFileNames
                ' Both accepted extensions are four characters long including the dot, which the
                ' renaming below relies on. Other files are skipped with a log line but stay in
                ' the list, so they still count in the summary and in the return value.
                If Path.GetExtension(fileName).ToUpper = ".XML" OrElse
                        Path.GetExtension(fileName).ToUpper = ".ZIP" Then

                    ' A local file with the same name is moved aside by inserting "x" before the
                    ' extension until the name is free: "a.xml" becomes "ax.xml", or "axx.xml"
                    ' when that name also exists. CopyFile followed by DeleteFile acts as the
                    ' move.
                    If My.Computer.FileSystem.FileExists(localDownloadPath & fileName) Then
                        Dim renameFile As String = Left(fileName, Len(fileName) - 4) & "x" & Path.GetExtension(fileName)
                        While My.Computer.FileSystem.FileExists(localDownloadPath & renameFile)
                            renameFile = Left(renameFile, Len(renameFile) - 4) & "x" & Path.GetExtension(fileName)
                        End While
                        logEdifactSync("- Benenne lokale Datei " & fileName & " in " & renameFile & " um.", True)
                        My.Computer.FileSystem.CopyFile(localDownloadPath & fileName, localDownloadPath & renameFile)
                        My.Computer.FileSystem.DeleteFile(localDownloadPath & fileName)
                    End If

                    ' A failed download ends the whole run with Nothing. Files handled before it
                    ' stay downloaded, and later files are not fetched.
                    If Not ftpManager.downloadFile(serverDownloadFolder & fileName, localDownloadPath & fileName, fileName) Then
                        logError(Nothing, "Failed downloading file " & serverDownloadFolder & fileName & " to " & fileName)
                        Return Nothing
                    Else
                        logEdifactSync("- " & serverDownloadFolder & fileName & " empfangen", True)


                        ' The server copy is deleted only when the local copy exists, and never in
                        ' test mode, so a test run leaves every file on the server and fetches it
                        ' again next time.
                        If Dir(localDownloadPath & fileName) <> "" Then
                            If Not SYNC_TEST_MODE Then
                                If ftpManager.deleteFileOnServer(serverDownloadFolder & fileName) Then
                                    logEdifactSync("- " & fileName & " auf " & germanTargetName & "-Server gelöscht", True)
                                Else
                                    logError(Nothing, fileName & " - auf " & germanTargetName & "-Server konnte nicht gelöscht werden!")
                                End If
                            End If
                        Else
                            logEdifactSync("Konnte Datei " & fileName & " auf " & germanTargetName & "-Server nicht löschen, da sie nicht mehr vorhanden ist.", True)
                        End If

                        ' ExtractToDirectory throws when a file it would extract already exists in
                        ' the folder. The catch logs this, and the ZIP is kept because the delete
                        ' comes after the extraction.
                        If Path.GetExtension(fileName).ToUpper = ".ZIP" Then
                            Try
                                IO.Compression.ZipFile.ExtractToDirectory(localDownloadPath & fileName, localDownloadPath)
                                logDebug("Deleting ZIP " & localDownloadPath & fileName)
                                My.Computer.FileSystem.DeleteFile(localDownloadPath & fileName)
                            Catch ex As Exception
                                logError(ex, "Fehler beim Entpacken der ZIP-Datei:" & fileName & " wurde nicht entpackt.")
                            End Try
                            logEdifactSync("ZIP " & fileName & " erfolgreich entpackt", True)
                        End If
                    End If
                Else
                    logEdifactSync("Überspringe Datei " & fileName & ": Ungültiges Dateiformat oder Datei defekt.", True, True,, True)
                End If
            Next

            ' The summary lists every name from the outgoing folder, including the ones that were
            ' skipped.
            logEdifactSync(germanTargetName & " Übertragung " & Environment.NewLine & " - Gesendet: " & If(Not bestellungWurdeUebertragen, "Keine", "") & " bestellung.txt zu " & germanTargetName & " übertragen." & Environment.NewLine & " - Empfangen: " & If(allDownloadableFileNames.Count > 0, "Empfangene Dateien: " & " " & String.Join(Environment.NewLine & " ", allDownloadableFileNames), "Keine Dateien empfangen."), True, True,, True)

            ' In the nightly run an empty outgoing folder counts as a failure. The exception skips
            ' the setting of transferSucceeded, and the catch tells this case apart by its message
            ' text.
            If isNightlyAutoSyncRunning AndAlso allDownloadableFileNames.Count = 0 Then
                Throw New Exception("Datenimport nicht möglich - Keine Dateien empfangen.")
            End If

            transferSucceeded = True
            Return allDownloadableFileNames.Count

        Catch ex As Exception
            ' This branch depends on the exact text thrown above; changing either of the two
            ' strings sends the nightly case to the generic failure message.
            If ex.Message.Contains("Datenimport nicht möglich - Keine Dateien empfangen.") Then
                logEdifactSync(" Datenübertragung nicht durchgeführt. " & ex.Message, True, True,, True)
                logError(ex, " Datenübertragung durchgeführt.")
            Else
                logEdifactSync(" Datenübertragung fehlgeschlagen. " & ex.Message, True, True,, True)
                logError(ex, "Datenübertragung fehlgeschlagen.")
            End If
        Finally
            ' Also runs after every early Return above, so the connection is always closed.
            ' Outside the nightly run the event then reports False for any early exit.
            ftpManager.disconnect()
            flushSyncLogToFolder(SYNC_TARGET)

            If (Not isNightlyAutoSyncRunning) Then
                RaiseEvent SyncFinishedDisplayMessages(transferSucceeded)
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps aufrueck_verarbeiten for a background run. A Nothing result means failure and gives
    ''' False; any other value, including -1 when no return file exists, gives True. The Finally
    ''' closes the wait screen and raises the finish event with True whatever the outcome.
    ''' </summary>
    Private Function mnRueck_verarbeiten_process_all_received_files_thread() As Boolean
        clearTargetSyncCollectedMessages(SYNC_TARGET)

        Try
            Dim backgroundThreadSteps = 4
            waitScreen.updateProgressMajor("1. Verarbeite Rückübertragung (aufrueck.xml)..", 0, backgroundThreadSteps)

            If aufrueck_verarbeiten() Is Nothing Then
                logEdifactSync("Ein Fehler ist während der Verarbeitung der Rückübertragungsdatei aufgetreten.", True, True,, True)
                Return False
            End If
            Return True

        Catch ex As Exception
            logError(ex, "Fehlgeschlagen: Automatische Rückverarbeitung fehlgeschlagen.")
            logEdifactSync("Fehlgeschlagen: Rückverarbeitung starten", True, True,, True)
        Finally
            flushSyncLogToFolder(SYNC_TARGET)
            If Not IsNothing(_waitScreen) Then _waitScreen.closeWaitScreen()
            RaiseEvent SyncFinishedDisplayMessages(True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Background work for the order file. It loads the vendor's untransmitted, unblocked and not
    ''' fully delivered orders and checks that each one can be exported. It writes the file through
    ''' stapel_erstellen, then marks all orders as printed and transmitted and saves them in one
    ''' call. It returns the number of orders, 0 when none are open, or Nothing on any failure.
    ''' </summary>
    Private Function auftrag_erstellen_thread() As Integer?
        Dim backgroundThreadSteps = 4
        Try
            waitScreen.updateProgressMajor("Suche zu übertragende Bestellungen..", 0, backgroundThreadSteps)

            Dim todoOrders As New List(Of Orders)

            If String.IsNullOrEmpty(localSyncPath) Then Throw New Exception(germanTargetName & " Transmission path not set.")


            ' The filter is a string query built from the configured vendor ID; without that ID
            ' the method throws before any order is loaded.
            If LohmannRauscherVendorID IsNot Nothing Then
                todoOrders =
                    getListByFilter(
                        "vendorID = " & LohmannRauscherVendorID.Value &
                        " AND deliveryComplete = 'false' " &
                        " AND transmitted = 'false'" &
                        " AND transmissionBlock = 'false'", GetType(Orders), RootNameSpace).Cast(Of Orders).ToList

                ' Repeats the delivery check in memory and also drops fully cancelled orders,
                ' which the query itself does not filter.
                todoOrders = todoOrders.FindAll(Function(x) Not x.deliveryComplete AndAlso Not x.fullyCancellated).ToList()

                For Each iDoc In todoOrders
                    ' The staleness check runs between BeginEdit and CancelEdit, so nothing from
                    ' it is kept. One stale order aborts the whole run before any file is written.
                    iDoc.BeginEdit(iDoc)
                    If iDoc.isMissingPositionsFromDatabase Then
                        logDebug("Die Positionen in " & iDoc.translatedDocumentName & " sind nicht mehr aktuell. Starten Sie die Wiwamed neu, damit die " & germanTargetName & " Aufträge erstellt werden können.")
                        logEdifactSync("Die Positionen in " & iDoc.translatedDocumentName & " sind nicht mehr aktuell. Starten Sie die Wiwamed neu, damit die " & germanTargetName & " Aufträge erstellt werden können.", True, True)
                        Throw New Exception("Die Positionen in " & iDoc.translatedDocumentName & " sind nicht mehr aktuell. Starten Sie die Wiwamed neu, damit die " & germanTargetName & " Aufträge erstellt werden können.")
                    End If
                    iDoc.CancelEdit(iDoc)

                    ' Checked for every order before writing starts, so one customer without the
                    ' extra field stops the batch before any file exists.
                    If Not iDoc.deliveryCustomer.extraFieldTableAvailable OrElse Not iDoc.deliveryCustomer.extraFieldAvailable(customer_extrafield_LRCustomerNo) Then
                        Throw New Exception(iDoc.translatedDocumentName & " - Lieferkunde " & iDoc.deliveryCustomer.translatedFullDocumentName & " hat keine LR Kunden-Nr. gesetzt.")
                    End If
                Next

            Else
                Throw New Exception("SystemOptionsManager.LohmannRauscherVendorID not set.")
            End If

            ' With no orders no file is created and 0 is returned, which callers can tell apart
            ' from the Nothing returned on failure.
            If todoOrders.Count = 0 Then
                logInfo("Keine offenen Bestellungen vorhanden.")
                Return 0
            End If

            logEdifactSync("Erstelle Bestellung.txt für " & CStr(todoOrders.Count) & " Bestellungen.")
            waitScreen.updateProgressMajor("Erstelle Bestellung.txt für " & CStr(todoOrders.Count) & " Bestellungen.", Nothing, backgroundThreadSteps)

            ' Orders are marked only after the file was written and renamed; a False from
            ' stapel_erstellen leaves them untransmitted.
            If stapel_erstellen(todoOrders) Then
                waitScreen.updateProgressMajor("Setze " & CStr(todoOrders.Count) & " Bestellungen auf gedruckt und übertragen.", Nothing, backgroundThreadSteps)

                For Each iDoc In todoOrders
                    iDoc.BeginNestedEdit(iDoc)
                    iDoc.documentPrinted = DateTime.Now
                    iDoc.transmitted = True
                Next

                waitScreen.updateProgressMajor("Speichere " & CStr(todoOrders.Count) & " Bestellungen in der Datenbank als Übertragen.", Nothing, backgroundThreadSteps)

                ' One SaveObjects call covers the whole list; a False result throws, and the catch
                ' below logs it.
                If BaseClassData.SaveObjects(todoOrders.Cast(Of BaseClassData).ToList) Then
                    logEdifactSync(CStr(todoOrders.Count) & " Bestellung(en) auf übertragen gesetzt:" & String.Join(", ", todoOrders.Select(Function(x) x.ordersID)), True, True)
                Else
                    Throw New Exception("Failed to set orders to printed.")
                End If

                logEdifactSync("Stapeldatei (Bestellung.txt) für " & CStr(todoOrders.Count) & " Bestellung(en) erstellt.", True, True)
                logEdifactSync(BLANK, True, True)
                logInfoMessageBox("Stapeldatei (Bestellung.txt) für " & CStr(todoOrders.Count) & " Bestellung(en) erstellt.", "Info", True, True)

                Return todoOrders.Count
            Else
                logError(Nothing, "Ein Fehler ist während dem Schreiben der Bestellung.txt aufgetreten.")
            End If


        Catch ex As Exception
            ' Permission failures get their own log entry; every other exception is logged as a
            ' failed transmission. Both end with Nothing.
            If TypeOf ex Is UnauthorizedAccessException Then
                logAccessDenied(ex, "Zugriff verweigert: " & ex.Message)
            Else
                logError(ex, "Failed transmitting orders", True, True)
            End If

        Finally
            If Not IsNothing(_waitScreen) Then _waitScreen.closeWaitScreen()
            flushSyncLogToFolder(SYNC_TARGET)
        End Try
        Return Nothing
    End Function

    Private Sub KonvertBeginn()
        ' The service string advice fixes the separators used in every segment: colon between
        ' components, plus between elements, dot as decimal mark, question mark as release
        ' character and apostrophe as terminator. Print adds no line break, so all segments follow
        ' one another, divided only by the apostrophe.
        Print(fhOutput, EdifactKeywords.UNA.ToString & ":+.? '")
        ' Under EDIFACT, the UNB control reference 471 must match the one in UNZ, and UNH's
        ' reference must match UNT's.
        Print(fhOutput, EdifactKeywords.UNB.ToString & "+UNOA:3+" & senderGLN & ":14+" & recipientGLN & ":14+" & Format(DateTime.Now, "yyMMdd") & ":" & Format(DateTime.Now, "HHmm") & "+471+++++EANCOM'")
    End Sub

    ''' <summary>
    ''' Writes the header segments of one order message and resets the segment counter. The caller
    ''' must already have checked that the delivery customer has the customer-number extra field,
    ''' because the value is read here without a check.
    ''' </summary>
    Private Sub KonvertBestellungKopf(iOrder As Orders)
        Dim varLR_Kunden_Nr = CStr(iOrder.deliveryCustomer.extraFieldRow.Item(customer_extrafield_LRCustomerNo))
        ' Name 1 and name 2 are joined by one space, and name 2 is left out when empty; for
        ' example "Alpha" and "Beta" give "Alpha Beta".
        Dim varKunde_Name = iOrder.deliveryCustomer.name1 & If(String.IsNullOrEmpty(iOrder.deliveryCustomer.name2), "", " " & iOrder.deliveryCustomer.name2)
        Dim varKunde_Name2 = ""
        ' An order linked to exactly one mandate uses that mandate's header text; any other order
        ' uses its own header text.
        Dim varKopfText As String = If(iOrder.mandateList.Count = 1, iOrder.mandateList.First.headerText, iOrder.headerText)


        ' The text is sanitized first and then cut to 70 characters. Left returns an empty string
        ' for Nothing, so a missing text ends up blank and the FTX segment is left out.
        varKopfText = Left(sanitizeForEdifact(varKopfText), 70)

        ' UNT counts the segments of each message from UNH to UNT, so the count starts anew here
        ' with UNS and UNT. Example: an order with header text, a customer number and two
        ' positions without a supplier article number reaches UNT with 2 + 1 + 1 + 8 + 5 + 5 = 22.
        varSegmente = 2
        ' UNH uses the same reference 471 that KonvertBestellungEnde writes into UNT.
        Print(fhOutput, EdifactKeywords.UNH.ToString & "+471+ORDERS:D:96A:UN:EAN008'")
        Print(fhOutput, EdifactKeywords.BGM.ToString & "+220+" & iOrder.ordersID & "+9'")
        Print(fhOutput, EdifactKeywords.DTM.ToString & "+137:" & Format(DateTime.Now, "yyyyMMdd") & ":102'")

        ' Each optional segment adds 1 to the counter at once; the unconditional segments are
        ' added together at the end of the method.
        If Trim(varKopfText) <> "" Then
            Print(fhOutput, "FTX+ZZZ+3++" & varKopfText & "'")
            varSegmente += 1
        End If

        Print(fhOutput, EdifactKeywords.RFF.ToString & "+ON:" & iOrder.ordersID & "'")

        ' Without a customer number RFF+IT is left out, and the NAD+DP segment below carries an
        ' empty party identifier.
        If varLR_Kunden_Nr <> "" Then
            Print(fhOutput, EdifactKeywords.RFF.ToString & "+IT:" & varLR_Kunden_Nr & "'")
            varSegmente += 1
        End If

        Print(fhOutput, EdifactKeywords.NAD.ToString & "+SU+" & recipientGLN & "::9'")
        Print(fhOutput, EdifactKeywords.NAD.ToString & "+BY+" & senderGLN & "::91'")
        Print(fhOutput, EdifactKeywords.NAD.ToString & "+IV+" & senderGLN & "::91'")

        ' Name, street and location pass through sanitizeForEdifact, while the postcode is written
        ' as stored.
        Print(fhOutput, EdifactKeywords.NAD.ToString & "+DP+" & varLR_Kunden_Nr & "::91++" & sanitizeForEdifact(varKunde_Name) & "+" & sanitizeForEdifact(iOrder.deliveryCustomer.street) & "+" & sanitizeForEdifact(iOrder.deliveryCustomer.location) & "++" & iOrder.deliveryCustomer.postcode & "'")


        If varKunde_Name2 <> "" Then
            Print(fhOutput, "CTA+ODP+ " & varKunde_Name2 & "'")
            varSegmente += 1
        End If

        ' The 8 covers the segments this method always writes: UNH, BGM, DTM, RFF+ON and the four
        ' NAD segments.
        varSegmente += 8
    End Sub

    ''' <summary>
    ''' Writes the segments of one order position. The LIN number is the position's database ID, not
    ''' its running position number. The supplier article number goes into the optional PIA with SA,
    ''' and the own article number into the PIA with IN.
    ''' </summary>
    Private Sub KonvertPosten(op As OrdersPosition)
        ' .Value needs a position ID; a position without one throws, and stapel_erstellen catches
        ' the exception and returns False.
        Dim varPosnr = CStr(op.ordersPositionID.Value)
        Print(fhOutput, EdifactKeywords.LIN.ToString & "+" & varPosnr & "'")

        Dim varMenge = op.amount
        ' The shipping unit is written as QTY+52 with the unit Stk. A missing shipping unit makes
        ' .Value throw, with the same result as a missing ID.
        Dim varPackmass = op.articleProp.articleMed.shippingUnit.Value
        Dim varPostext = sanitizeForEdifact(op.articleProp.description & " " & op.articleProp.description2)

        ' The optional PIA adds 1 here; the other five segments of the position are counted
        ' together at the end.
        If Not op.orderArticleNo = "" Then
            Print(fhOutput, EdifactKeywords.PIA.ToString & "+1+" & op.orderArticleNo & ":SA'")
            varSegmente += 1
        End If

        Print(fhOutput, EdifactKeywords.PIA.ToString & "+1+" & op.articleNo & ":IN'")
        Print(fhOutput, EdifactKeywords.IMD.ToString & "+F++:::" & varPostext & "'")
        ' F0 rounds to whole numbers and writes no group separator, so 1500 stays "1500" under any
        ' culture.
        Print(fhOutput, EdifactKeywords.QTY.ToString & "+21:" & varMenge.ToString("F0") & ":" & op.articleProp.unit & "'")
        Print(fhOutput, EdifactKeywords.QTY.ToString & "+52:" & varPackmass.ToString("F0") & ":Stk'")
        ' Five covers LIN, the PIA with IN, IMD and both QTY segments.
        varSegmente += 5
    End Sub


    ''' <summary>
    ''' Closes the message opened by KonvertBestellungKopf. It must run after the last KonvertPosten
    ''' so that the count written into UNT includes every position.
    ''' </summary>
    Private Sub KonvertBestellungEnde()
        Print(fhOutput, EdifactKeywords.UNS.ToString & "+S'")
        Print(fhOutput, EdifactKeywords.UNT.ToString & "+" & varSegmente & "+471'")

    End Sub

    ''' <summary>
    ''' Replaces the apostrophe terminator and the plus separator with spaces and removes line
    ''' breaks; for example "A+B's" becomes "A B s". Colon and question mark are kept, and Nothing
    ''' comes back unchanged.
    ''' </summary>
    Private Function sanitizeForEdifact(param As String) As String
        If IsNothing(param) Then Return param
        Return param.Replace("'", " ").Replace("+", " ").Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbCr, "")
    End Function

    ''' <summary>
    ''' Writes all given orders into one interchange: UNA and UNB once, one message per order with
    ''' at least one open position, and UNZ with the message count. It writes TMP_Bestellung.txt and
    ''' renames it only after closing, so the final name never holds a partly written file. On
    ''' success it returns True; any exception closes the file and returns False. The missing-path
    ''' check throws outside the Try, so that exception reaches the caller.
    ''' </summary>
    Private Function stapel_erstellen(ordersToSend As List(Of Orders)) As Boolean
        If String.IsNullOrEmpty(localSyncPath) Then Throw New Exception("stapel_erstellen: " & germanTargetName & " Transmission path not set.")

        Try
            Dim varTempBestellTxt As String = localUploadPath & "TMP_Bestellung.txt"

            logEdifactSync("Erstelle Bestellung Txt-Dokument (Stapeldatei) für " & CStr(ordersToSend.Count) & " Bestellungen", True, True)

            ' An existing bestellung.txt or temp file triggers archiving under the OrdersToSend
            ' name before the new file is started.
            If My.Computer.FileSystem.FileExists(bestellungTxtPath) OrElse My.Computer.FileSystem.FileExists(varTempBestellTxt) Then
                archiveFiles(0, transferFilenames(ShopFileType.OrdersToSend))
            End If

            ' Opening for Output and closing at once creates or empties the temp file; it is then
            ' reopened for Append to take the segments.
            FileOpen(fhOutput, varTempBestellTxt, OpenMode.Output)
            FileClose(fhOutput)
            FileOpen(fhOutput, varTempBestellTxt, OpenMode.Append)


            KonvertBeginn()

            ' Counts only the messages actually written; orders skipped below do not count, and
            ' the total goes into UNZ.
            Dim varCountGefunden As Integer = 0

            For Each iOrder In ordersToSend

                ' Only orders with at least one position that is neither cancelled nor fully
                ' delivered become a message, so every message has at least one LIN.
                If iOrder.ordersPositions.Where(Function(x) Not x.cancellation AndAlso Not x.deliveryComplete).Any Then

                    ' Throws instead of skipping the order. The catch closes the file and the
                    ' whole batch fails, and the temp file is not renamed.
                    If Not iOrder.deliveryCustomer.extraFieldTableAvailable OrElse Not iOrder.deliveryCustomer.extraFieldAvailable(customer_extrafield_LRCustomerNo) Then
                        Throw New Exception("Kann " & iOrder.translatedDocumentName & " nicht verarbeiten: Zusatzfelder LRCustomerNo fehlt (Kunden-Nr. bei Lohmann-Rauscher)")
                    End If

                    KonvertBestellungKopf(iOrder)
                    varCountGefunden += 1
                    ' Cancelled positions are filtered out here and delivered ones skipped with a
                    ' debug line, so a message lists only open positions.
                    For Each op In iOrder.ordersPositions.FindAll(Function(x) Not x.cancellation)

                        If Not op.cancellation Then
                            If op.deliveryComplete Then
                                logDebug(op.translatedDocumentName & "Skipping position no." & op.position & " because deliveryComplete = true.")
                            Else
                                KonvertPosten(op)
                            End If
                        End If

                    Next op

                    KonvertBestellungEnde()

                Else
                    logEdifactSync(iOrder.translatedDocumentName & ": Keine Positionen vorhanden", True, True)
                End If

            Next iOrder

            ' For example, three orders of which one has no open position give two messages and
            ' "UNZ+2+471'".
            Print(fhOutput, EdifactKeywords.UNZ.ToString() & "+" & varCountGefunden & "+471'")

            FileClose(fhOutput)

            ' speichern der Datei
            logEdifactSync("Speichere Stapeldatei für " & varCountGefunden & " Bestellungen unter " & varTempBestellTxt, True, True)

            ' RenameFile takes only the new name, so the file stays in localUploadPath under the
            ' name of bestellungTxtPath, which downloadFiles uploads.
            My.Computer.FileSystem.RenameFile(varTempBestellTxt, "bestellung.txt")

            Return True
        Catch ex As Exception
            logError(ex, "Failed in stapel_erstellen")
            ' Closing here frees file number 3 even when the failure came from a Konvert method
            ' while the file was open.
            FileClose(fhOutput)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reads every file that matches the return-file pattern in the top level of the download
    ''' folder into one list of lines, in the order GetFiles returns them. It returns Nothing when
    ''' no file matches or when the user stops after a read error. With doArchiving, each file is
    ''' archived right after it is read.
    ''' </summary>
    Public Function getEdifactLieferscheinStrings(doArchiving As Boolean) As List(Of String)

        Dim edifactString As New List(Of String)
        Dim strAufrueckFiles As String = transferFilenames(ShopFileType.OrderReturnInhouse)

        ' Dir with a wildcard returns the first matching name or an empty string, so this tests
        ' whether any file matches at all.
        If Dir(localDownloadPath & strAufrueckFiles) = "" Then
            logEdifactSync("KEINE TXT-Dateien zur Verarbeitung vorhanden (" & strAufrueckFiles & ") ", True, True)
            Return Nothing
        End If

        Dim varDateiNamenNeu As New List(Of String)
        Dim varFile As String

        For Each varFile In My.Computer.FileSystem.GetFiles(localDownloadPath, FileIO.SearchOption.SearchTopLevelOnly, strAufrueckFiles)
            If Not varDateiNamenNeu.Contains(varFile) Then
                varDateiNamenNeu.Add(varFile)

                Try
                    logEdifactSync("Einlesen von: " & UCase(varFile), True, True)

                    ' Read with Encoding.Default. Each physical line becomes one list entry, and
                    ' one line may hold several segments.
                    Dim lineArray As String() = File.ReadAllLines(varFile, System.Text.Encoding.Default)
                    edifactString.AddRange(lineArray.ToList)

                    ' Because archiving sits inside the Try, a failure to archive is handled like
                    ' a read error and the user is asked.
                    If doArchiving Then
                        archiveFiles(1, varFile)
                    End If

                Catch ex As Exception
                    logError(ex, " Failed parsing File " & varFile)

                    ' No ends the whole read with Nothing; Yes skips this file and goes on with
                    ' the next one.
                    If MessageBoxResult.No = MessageBox.Show("Es ist ein Fehler beim Einlesen der Txt-Datei aufgetreten." & localDownloadPath & varFile & " aufgetreten." &
                                                           "Soll der Fehler ignoriert werden und das Einlesen der Datei übersprungen werden?",
                                                           "Fehler beim Einlesen der XML-Datei",
                                                           MessageBoxButton.YesNo) Then

                        logEdifactSync("Fehler beim Einlesen der Txt-Datei, Einspielen wurde abgebrochen: " & ex.Message, True, True,, True)
                        Return Nothing
                    End If

                    logEdifactSync("Einspielen der Datei wurde übersprungen: " & ex.Message, True, True)

                End Try
            End If

        Next varFile

        Return edifactString
    End Function

    ''' <summary>
    ''' Importiert aufrueck und schreibt die Daten in eine temorare ds
    ''' </summary>
    Private Function importLieferText() As DataSet
        Try
            Dim sOrderErrorMsg As String = ""
            Dim importedOrderPositionLineStrings As New List(Of String)
            ' Clearing the backing field makes the property build fresh, empty tables on its first
            ' use below.
            _dsDeliveredOrdersAndPos = Nothing

            If Dir(localDownloadPath & transferFilenames(ShopFileType.OrderReturnInhouse)) = "" Then
                logEdifactSync("Keine Rückübertragungsdatei zur Verarbeitung vorhanden.", True, True, True)
                Return Nothing
            End If

            ' With True, the return files are archived while they are read, before any segment is
            ' parsed.
            Dim edifactLinesLieferString As List(Of String) = getEdifactLieferscheinStrings(True)
            ' One PositionData collects the segments of the current position across segments and
            ' lines; index starts at 1 and grows by one with each new object.
            Dim lastPosData As New PositionData With {.index = 1}
            Dim currentLineText As String = ""
            Dim iLineNr As Integer = 0
            Dim sLieferkunde As String = ""


            ' The loop runs once per physical line; the inner While splits the line into segments
            ' at each apostrophe.
            For Each vardatei In edifactLinesLieferString
                iLineNr += 1
                currentLineText = "[Zeile " & iLineNr & "] "
                Dim zeilen_verb As String = vardatei
                Dim zeilen_rest As String = vardatei
                While Len(zeilen_rest) > 0
                    ' Takes the text between the tag with its following separator and the
                    ' terminator; for example, for "QTY+12:5'DTM..." it gives "12:5". When no
                    ' apostrophe remains, the length is negative and Mid throws, which ends the
                    ' import in the catch.
                    zeilen_verb = Mid(zeilen_rest, 5, InStr(zeilen_rest, "'") - 5)
                    ' Dispatch uses the first three characters; unknown tags fall to Case Else and
                    ' are only passed to printInfo.
                    Select Case Left(zeilen_rest, 3)
                        Case EdifactKeywords.UNA.ToString
                            printInfo(zeilen_rest)
                        Case EdifactKeywords.UNB.ToString
                            printInfo(zeilen_rest)
                        Case EdifactKeywords.UNH.ToString
                            printInfo(zeilen_rest)
                        Case EdifactKeywords.BGM.ToString 'Nachrichtenart = LS
                            printInfo(zeilen_rest)
                            ' split_text returns the text between "351+" and the next plus, so
                            ' "351+LS77+9" gives "LS77". An RFF+DQ segment read later may
                            ' overwrite it.
                            lastPosData.var_BGM_LSNr = Me.split_text(zeilen_verb, "351+", "+")
                        Case EdifactKeywords.DTM.ToString  'Lieferdatum
                            printInfo(zeilen_rest)
                            ' Only qualifier 11 is kept. Its eight digits yyyyMMdd are rearranged
                            ' to dd.MM.yyyy and passed through CDate, and assigning the Date to
                            ' the String field formats it again with the current culture.
                            If Left(zeilen_verb, 2) = "11" Then
                                lastPosData.var_DTM_Lieferdatum = Me.split_text(zeilen_verb, "11:", ":")
                                lastPosData.var_DTM_Lieferdatum = CDate(Right(lastPosData.var_DTM_Lieferdatum, 2) & "." & Mid(lastPosData.var_DTM_Lieferdatum, 5, 2) & "." & Left(lastPosData.var_DTM_Lieferdatum, 4))
                            ElseIf Left(zeilen_verb, 3) = "137" Then
                                ' DTM 137 and 136 and the NAD parties BY and SU are split only for
                                ' the debug log; the delivery party DP is kept for the order row.
                                Me.split_text(zeilen_verb, "137:", ":")
                            ElseIf Left(zeilen_verb, 3) = "136" Then
                                Me.split_text(zeilen_verb, "136:", ":")
                            End If

                        Case EdifactKeywords.RFF.ToString
                            printInfo(zeilen_rest)
                            ' zeilen_verb is passed ByRef, and split_text removes the extracted
                            ' part from it; the line after the call uses what is left.
                            If Left(zeilen_verb, 2) = "ON" Then
                                ' For example, "ON:4711:3" gives "4711" here and leaves "3", which
                                ' is stored below as the order position reference. Without a
                                ' second colon, as in "ON:4711", the reference receives the order
                                ' number itself.
                                lastPosData.var_RFF_ON_AuftrNr = Me.split_text(zeilen_verb, "ON:", ":")

                                ' A leading "SHS_" is dropped, so "SHS_4711" becomes "4711";
                                ' aufrueck_verarbeiten later parses the number as an Integer.
                                If Not String.IsNullOrWhiteSpace(lastPosData.var_RFF_ON_AuftrNr) AndAlso lastPosData.var_RFF_ON_AuftrNr.Contains("SHS_") Then
                                    lastPosData.var_RFF_ON_AuftrNr = lastPosData.var_RFF_ON_AuftrNr.Replace("SHS_", "")
                                End If

                                lastPosData.var_RFF_ON_BestPosNr = zeilen_verb
                            ElseIf Left(zeilen_verb, 3) = "DQ:" Then
                                ' The DQ reference replaces the BGM number. With an empty end
                                ' marker, split_text returns the whole rest, so "DQ:LS80" gives
                                ' "LS80".
                                lastPosData.var_BGM_LSNr = Me.split_text(zeilen_verb, "DQ:", "")
                            End If
                        Case EdifactKeywords.NAD.ToString
                            printInfo(zeilen_rest)
                            If Left(zeilen_verb, 2) = "BY" Then
                                Me.split_text(zeilen_verb, "BY+", ":")
                            ElseIf Left(zeilen_verb, 2) = "DP" Then
                                ' The text between "DP+" and "::" becomes the delivery party for
                                ' order rows added from now on; for example "DP+12345::91++Name"
                                ' gives "12345". The value persists across lines until the next
                                ' NAD+DP, and aufrueck_verarbeiten compares it with the order's
                                ' delivery customer ID.
                                sLieferkunde = Me.split_text(zeilen_verb, "DP+", "::")
                            ElseIf Left(zeilen_verb, 2) = "SU" Then
                                Me.split_text(zeilen_verb, "SU+", ":")
                            End If
                        Case EdifactKeywords.LIN.ToString
                            printInfo(zeilen_rest)

                            ' With an empty begin marker, split_text returns the text before the
                            ' first plus, so "7++4000:EN" gives "7". A LIN without any further
                            ' plus gives an empty number, which movePositionToDataset refuses.
                            Dim iNewPosNo As String = Trim(Me.split_text(zeilen_verb, "", "+"))
                            ' A different LIN number closes the current position. It is written to
                            ' the dataset, and a fresh PositionData is started that holds the next
                            ' index and the delivery note number and date. Other segments read
                            ' before this LIN belong only to the closed position.
                            If Not String.IsNullOrEmpty(lastPosData.var_LIN_PosNr) AndAlso Not Object.Equals(lastPosData.var_LIN_PosNr, iNewPosNo) Then
                                If Not movePositionToDataset(lastPosData, dsDeliveredOrdersAndPos, currentLineText) Then
                                    logError(Nothing, currentLineText & "Position konnte nicht gespeichert werden, vermutlich fehlen Daten: " & lastPosData.var_LIN_PosNr)
                                End If

                                logDebug("Creating new position objet for " & iNewPosNo)
                                lastPosData = lastPosData.getNewPositionObject()
                            End If
                            logDebug("Setting position no. to " & iNewPosNo)
                            lastPosData.var_LIN_PosNr = iNewPosNo

                            ' The key joins the delivery note number and the LIN number, for
                            ' example "LS77_7". A repeated key ends the whole import through the
                            ' catch, which returns the rows collected so far.
                            If importedOrderPositionLineStrings.Contains(lastPosData.var_BGM_LSNr & "_" & lastPosData.var_LIN_PosNr) Then
                                sOrderErrorMsg = "Lieferschein " & lastPosData.var_BGM_LSNr & " Position " & lastPosData.var_LIN_PosNr & " wurde bereits eingelesen!"
                                Throw New Exception(sOrderErrorMsg)
                            Else
                                importedOrderPositionLineStrings.Add(lastPosData.var_BGM_LSNr & "_" & lastPosData.var_LIN_PosNr)
                            End If

                        Case EdifactKeywords.PIA.ToString  'Artikelnr
                            printInfo(zeilen_rest)
                            ' Takes the text between the first plus and the next colon, so
                            ' "1+ABC123:SA" gives "ABC123". With several PIA segments in one
                            ' position, the last one read wins.
                            lastPosData.var_PIA_ArtNr = Me.split_text(zeilen_verb, "+", ":")
                        Case EdifactKeywords.IMD.ToString  'Artikeltext
                            printInfo(zeilen_rest)
                            ' Everything after "F++:::" becomes the description, so "F++:::Binde
                            ' 8cm" gives "Binde 8cm".
                            lastPosData.var_IMD_ArtBez = Me.split_text(zeilen_verb, "F++:::", "")
                        Case EdifactKeywords.QTY.ToString  'Liefer-/Bestellmenge + VE
                            printInfo(zeilen_rest)
                            ' Removing "QTY:" leaves ordinary segment text unchanged; empty
                            ' segment text throws and ends the import.
                            Dim sQty As String = zeilen_verb.Replace(EdifactKeywords.QTY.ToString & ":", "")
                            If String.IsNullOrEmpty(sQty) Then Throw New Exception("Quantity cannot be parsed from:  " & zeilen_verb)

                            ' 21 takes the ordered amount up to the next colon, so "21:5:PCE"
                            ' gives "5". 52 and 12 take the whole rest, and 12 fills the delivered
                            ' amount, so "12:5:PCE" keeps "5:PCE", which the Integer.Parse in
                            ' aufrueck_verarbeiten rejects. Any other qualifier throws.
                            If sQty.StartsWith("21:") Then
                                lastPosData.var_QTY_BestM = Me.split_text(zeilen_verb, "21:", ":")
                            ElseIf sQty.StartsWith("52:") Then
                                lastPosData.var_QTY_BestVE = Me.split_text(zeilen_verb, "52:", "")
                            ElseIf sQty.StartsWith("12:") Then
                                lastPosData.var_QTY_GeLMenge = Me.split_text(zeilen_verb, "12:", "")
                            Else
                                Throw New Exception("Quantity cannot be parsed because unknown qualifier:  " & zeilen_verb)
                            End If

                        Case EdifactKeywords.UNT.ToString
                            printInfo(zeilen_rest)
                        Case EdifactKeywords.UNZ.ToString
                            printInfo(zeilen_rest)
                        Case Else
                            printInfo(zeilen_rest, " [PREFIX NOT PROCESSED] ")
                    End Select

                    ' Moves past the first apostrophe; the While ends when nothing follows the
                    ' last terminator.
                    zeilen_rest = Mid(zeilen_rest, InStr(zeilen_rest, "'") + 1)
                End While


                ' Called only for its debug output; the result is not used here.
                checkIsPositionDataValid(lastPosData, True)

                ' The order row gets kundenbestellnr and the delivery party of the NAD+DP
                ' segment as lieferkunde; no segment fills spediteur_txt and paketnr. Replace
                ' doubles apostrophes for the string literal in the DataTable Select filter.
                If String.IsNullOrEmpty(lastPosData.var_RFF_ON_AuftrNr) Then
                    logDebug(currentLineText & " NOCH keine Auftragsnr. gefunden." & "Lieferschein-Zeile: " & zeilen_verb)
                ElseIf Not dsDeliveredOrdersAndPos.Tables("auftrag").Select("kundenbestellnr = '" & lastPosData.var_RFF_ON_AuftrNr.Replace("'", "''") & "'").Any Then
                    Dim currentRow = dsDeliveredOrdersAndPos.Tables("auftrag").NewRow()
                    logDebug("[" & lastPosData.var_RFF_ON_AuftrNr & "] Adding mandate row")
                    currentRow.Item("kundenbestellnr") = lastPosData.var_RFF_ON_AuftrNr
                    currentRow.Item("lieferkunde") = sLieferkunde
                    currentRow.Item("spediteur_txt") = ""
                    currentRow.Item("paketnr") = ""
                    dsDeliveredOrdersAndPos.Tables("auftrag").Rows.Add(currentRow)
                End If

                ' A position with every member set is written at the end of the line and a new
                ' object is started. An incomplete position carries over to the next line and
                ' collects more segments there.
                If checkIsPositionDataValid(lastPosData, True) Then
                    movePositionToDataset(lastPosData, dsDeliveredOrdersAndPos, currentLineText)
                    lastPosData = lastPosData.getNewPositionObject()
                End If

            Next vardatei


            If Not dsDeliveredOrdersAndPos.Tables.Contains("auftrag") OrElse
                Not dsDeliveredOrdersAndPos.Tables.Contains("position") Then

                ' The four messages exclude one another; the checks read the property, so they see
                ' the tables filled above.
                logToTargetSync(SYNC_TARGET, "Datei nicht gefunden oder nicht einlesbar!", True, True, False, True)
            ElseIf dsDeliveredOrdersAndPos.Tables("auftrag").Rows.Count = 0 Then
                logToTargetSync(SYNC_TARGET, "Keine Auftrags-Zeile gefunden.", True, True, False, True)
            ElseIf dsDeliveredOrdersAndPos.Tables("position").Rows.Count = 0 Then
                logToTargetSync(SYNC_TARGET, "Keine Positions-Zeilen konnten eingelesen werden.", True, True, False, True)
            Else
                logToTargetSync(SYNC_TARGET, "Mindestens eine Datei wurde eingelesen, Textdateien wurden archiviert.", True, True, False, True)
            End If

            If Not String.IsNullOrEmpty(sOrderErrorMsg) Then logToTargetSync(SYNC_TARGET, "Mindestens eine Datei enthält Fehler, bitte Logdatei prüfen!", True, True, False, True)

            pleaseRaiseSyncFinishedDisplayMsgEvent(SYNC_TARGET, String.IsNullOrEmpty(sOrderErrorMsg))
            Return dsDeliveredOrdersAndPos
        Catch ex As Exception
            logError(ex, "Lieferscheine importieren fehlgeschlagen.")
            Return dsDeliveredOrdersAndPos
        End Try
    End Function

    ''' <summary>
    ''' Return false if move to dataset failed
    ''' </summary>
    Private Function movePositionToDataset(posData As PositionData, ds As DataSet, zPrefix As String) As Boolean

        ' Only logs; gaps are then filled where possible before the final check.
        If Not checkIsPositionDataValid(posData) Then
            logDebug(zPrefix & "Position data not complete, trying to add related Wiwamed data..", True)
        End If

        ' A missing description is looked up by article number and set only when exactly one
        ' article matches; zero or several matches leave it empty and are logged.
        If String.IsNullOrEmpty(posData.var_IMD_ArtBez) Then ' attempt to obtain article description from wiwamed
            If Not String.IsNullOrEmpty(posData.var_PIA_ArtNr) Then
                logDebug(zPrefix & " var_IMD_ArtBez (Article Description) is missing, determining by articleNo: " & posData.var_PIA_ArtNr & " ...", True)
                Dim articleObjectList = getListByFilter("articleNo = '" & posData.var_PIA_ArtNr.Replace("'", "''") & "'", GetType(Article), RootNameSpace).Cast(Of Article).ToList
                If articleObjectList.Count = 1 Then
                    posData.var_IMD_ArtBez = articleObjectList.First.description & " " & articleObjectList.First.description2
                    logDebug("-> found 1 article: " & articleObjectList.First.translatedDocumentName & " -> set description to: " & articleObjectList.First.description & " " & articleObjectList.First.description2, True)
                ElseIf articleObjectList.Count > 1 Then
                    logError(Nothing, "-> found more than 1 article, not choosing any.")
                Else
                    logError(Nothing, "-> No article found.")
                End If
            Else
                logError(Nothing, "var_IMD_ArtBez (Article Description) is missing but no articleNo given, cannot assign article description.")
            End If
        End If


        ' A missing ordered amount is taken from the order position whose ID equals the reference,
        ' again only when exactly one position matches; CStr formats the stored amount as text.
        If String.IsNullOrEmpty(posData.var_QTY_BestM) Then ' attempt to obtain amount from previously imported position
            If Not String.IsNullOrEmpty(posData.var_RFF_ON_BestPosNr) Then
                logDebug(zPrefix & " var_QTY_BestM (OrdersPosition.Amount) is missing, determining by ordersPositionNo: " & posData.var_RFF_ON_BestPosNr & " ...", True)
                Dim ordersPositionObjectList = getListByFilter("ordersPositionID = '" & posData.var_RFF_ON_BestPosNr.Replace("'", "''") & "'", GetType(OrdersPosition), RootNameSpace).Cast(Of OrdersPosition).ToList
                If ordersPositionObjectList.Count = 1 Then
                    posData.var_QTY_BestM = CStr(ordersPositionObjectList.First.amount)
                    logDebug("-> found 1 ordersposition: " & ordersPositionObjectList.First.translatedDocumentName & " -> set amount to: " & CStr(ordersPositionObjectList.First.amount), True)
                ElseIf ordersPositionObjectList.Count > 1 Then
                    logError(Nothing, "-> found more than 1 position, not choosing any.")
                Else
                    logError(Nothing, "-> No position foun.")
                End If
            Else
                logError(Nothing, "var_QTY_BestM (OrdersPosition.Amount) is missing, but no BestPosNo given, cannot assign BestPosMenge.")
            End If
        End If


        ' An invalid object is only logged; the three conditions below alone decide whether a row
        ' is written.
        If Not checkIsPositionDataValid(posData, True) Then
            logError(Nothing, zPrefix & "Cannot save position because position data is invalid.", True)
        End If

        ' A row is written only with an order number, a numeric LIN number and a numeric
        ' reference. seriennummern is not filled here; no segment gives a cancelled amount, a
        ' partial delivery number, a charge or an expiration date. Returns True only when a row
        ' was added.
        If String.IsNullOrEmpty(posData.var_RFF_ON_AuftrNr) Then
            logDebug(zPrefix & " Cannot add posrow because auftrag no. is missing.", True)
        ElseIf String.IsNullOrEmpty(posData.var_LIN_PosNr) Then
            logDebug(zPrefix & "[" & posData.var_RFF_ON_AuftrNr & "] Cannot add posrow because position no. is missing.", True)
        ElseIf Not IsNumeric(posData.var_LIN_PosNr) Then
            logDebug(zPrefix & "[" & posData.var_RFF_ON_AuftrNr & "] Cannot add posrow because position no. is not numeric: " & posData.var_LIN_PosNr, True)
        ElseIf Not String.IsNullOrEmpty(posData.var_LIN_PosNr) AndAlso
                Not String.IsNullOrEmpty(posData.var_LIN_PosNr) AndAlso
                IsNumeric(posData.var_RFF_ON_BestPosNr) Then

            logDebug("[" & posData.var_RFF_ON_BestPosNr & "][" & posData.var_LIN_PosNr & "] Adding position row..", True)
            Dim currentPosRow As DataRow = ds.Tables("position").NewRow
            currentPosRow.Item("kundenbestellnr") = posData.var_RFF_ON_AuftrNr
            currentPosRow.Item("posnr") = posData.var_LIN_PosNr
            ' The reference string goes into the Integer column, and the IsNumeric test above
            ' guards that conversion.
            currentPosRow.Item("referenznr") = posData.var_RFF_ON_BestPosNr
            currentPosRow.Item("artikelnr") = posData.var_PIA_ArtNr
            currentPosRow.Item("auftragsmenge") = posData.var_QTY_BestM
            currentPosRow.Item("menge_geliefert") = posData.var_QTY_GeLMenge
            currentPosRow.Item("lieferscheindatum") = posData.var_DTM_Lieferdatum
            currentPosRow.Item("lieferscheinnr") = posData.var_BGM_LSNr
            ' These fixed values reach aufrueck_verarbeiten as follows: "0" parses to no cancelled
            ' amount, the empty charge leads to a dummy lot number, and the empty expiration date
            ' fails TryParse, so no date is set.
            currentPosRow.Item("menge_storniert") = "0"
            currentPosRow.Item("teillieferung") = ""
            currentPosRow.Item("charge") = ""
            currentPosRow.Item("date_expiration") = ""
            ds.Tables("position").Rows.Add(currentPosRow)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns True only when posS is not Nothing and no member in GetMemberDictionary is Nothing.
    ''' An empty string counts as set, and index, being an Integer, is never Nothing. With
    ''' printResult every member and its value go to the debug log. Exceptions are logged and give
    ''' False.
    ''' </summary>
    Private Function checkIsPositionDataValid(posS As PositionData, Optional printResult As Boolean = False) As Boolean
        Try

            If Not IsNothing(posS) Then
                Dim result = True
                Dim dict = posS.GetMemberDictionary
                Dim varResult As String = ""
                For Each varKey In dict.Keys
                    If IsNothing(dict.Item(varKey)) Then
                        result = False
                    End If
                    varResult &= "- [" & varKey & "] => " & If(Not IsNothing(dict.Item(varKey)), dict.Item(varKey).ToString, "") & Environment.NewLine
                Next varKey
                If printResult Then logDebug("Object data: " & Environment.NewLine & varResult)

                Return result
            End If

        Catch ex As Exception
            logError(ex, "Failed to check position object")

        End Try
        Return False
    End Function

    Private Sub printInfo(zeilen_verb As String, Optional additionalInfo As String = "")
    End Sub

    ''' <summary>
    ''' Backing field of dsDeliveredOrdersAndPos, set to Nothing at the start of each import.
    ''' </summary>
    Private _dsDeliveredOrdersAndPos As DataSet
#Region "TEXT/STRING VERARBEITEN"
    ''' <summary>
    ''' Returns the text after varBeginn up to the next varEnde and removes the begin marker, the
    ''' result and the end marker from zeilen, which is ByRef; callers rely on that remainder. For
    ''' example, "351+LS77+9" with "351+" and "+" returns "LS77" and leaves "9". If no varEnde
    ''' follows, or varEnde is empty, the whole rest is returned and only the begin marker is
    ''' removed. Empty input or a missing marker gives an empty string.
    ''' </summary>
    Private Function split_text(ByRef zeilen As String, ByRef varBeginn As String, ByRef varEnde As String) As String
        Dim varRuck As String = ""

        Try
            If zeilen <> "" Then
                ' InStr returns 1 for an empty marker, so empty markers always pass. The And of
                ' the comparison and the integer position is nonzero only when both markers occur.
                If InStr(zeilen, varEnde) > 0 And InStr(zeilen, varBeginn) Then
                    logDebug("Splitting text: " & zeilen & " From [" & varBeginn & "] To [" & varEnde & "]")

                    If varEnde <> "" Then
                        ' Looks for varEnde in the text that follows the first Len(varBeginn)
                        ' characters.
                        If InStr(Right(zeilen, Len(zeilen) - Len(varBeginn)), varEnde) > 0 Then
                            ' For example, with "1+ABC123:SA", "+" and ":", the result starts
                            ' after the plus and runs up to the colon, giving "ABC123", and zeilen
                            ' becomes "1SA".
                            varRuck = Mid(zeilen, InStr(zeilen, varBeginn) + Len(varBeginn), InStr(Right(zeilen, Len(zeilen) - InStr(zeilen, varBeginn) - Len(varBeginn) + 1), varEnde) - 1)
                            zeilen = Left(zeilen, InStr(zeilen, varBeginn) - 1) & Right(zeilen, Len(Right(zeilen, Len(zeilen) - InStr(zeilen, varBeginn) - Len(varBeginn) + 1)) - InStr(Right(zeilen, Len(zeilen) - InStr(zeilen, varBeginn) - Len(varBeginn) + 1), varEnde) - Len(varEnde) + 1)
                        Else
                            ' When no end marker follows the begin marker, the rest is returned:
                            ' "ON:4711" with "ON:" and ":" gives "4711" and leaves "4711" in
                            ' zeilen.
                            varRuck = Mid(zeilen, InStr(zeilen, varBeginn) + Len(varBeginn), Len(zeilen) + 1 - (InStr(zeilen, varBeginn) + Len(varBeginn)))
                            zeilen = Left(zeilen, InStr(zeilen, varBeginn) - 1) & Right(zeilen, Len(zeilen) + 1 - (InStr(zeilen, varBeginn) + Len(varBeginn)))
                        End If
                    Else
                        ' With an empty end marker, "12:30" and "12:" give "30".
                        varRuck = Mid(zeilen, InStr(zeilen, varBeginn) + Len(varBeginn), Len(zeilen) + 1 - (InStr(zeilen, varBeginn) + Len(varBeginn)))
                        zeilen = Left(zeilen, InStr(zeilen, varBeginn) - 1) & Right(zeilen, Len(zeilen) + 1 - (InStr(zeilen, varBeginn) + Len(varBeginn)))
                    End If

                Else
                    varRuck = ""
                End If
            Else
                varRuck = ""
            End If

            Return varRuck
        Catch ex As Exception
            logError(ex, "Failed to split text: " & zeilen & " From [" & varBeginn & "] To [" & varEnde & "]")
        End Try

        Return ""
    End Function
#End Region
    ''' <summary>
    ''' Books one run of return files. It imports them into the DataSet, then checks each order row:
    ''' the order must exist, have been transmitted, be a drop shipment, not be complete, have the
    ''' same delivery customer and have linked mandates. Each position row is matched to an order
    ''' position, the delivered amount is booked on that position and its mandate position, and the
    ''' order is saved together with the touched mandates. It returns the number of saved orders, -1
    ''' when no return file exists, or Nothing after an exception.
    ''' </summary>
    Public Function aufrueck_verarbeiten() As Integer?

        Dim iOrdersSaved As Integer = 0
        Dim ordersList As New List(Of BaseClassData)
        Dim backgroundThreadSteps = 5
        Dim currZeile = 0

        ' Remembers the user's answer about orders changed today for the rest of the run: Nothing
        ' means not asked yet, True means skip them and False means book them.
        Dim userChoiceIsDuplicateLieferschein As Boolean? = Nothing

        logEdifactSync(BLANK, True, True)
        logEdifactSync("Aufrueck-Verarbeitung gestartet", True, True)
        ' Switched back in the Finally, so it is reset even when the run fails.
        toggleDisableStuffDuringAutoProcessing(True)

        Try

            If Not transferFilenames.ContainsKey(ShopFileType.OrderReturnInhouse) Then Throw New Exception("Filename for type '" & ShopFileType.OrderReturnInhouse & "' does not exist.")
            If Dir(localDownloadPath & transferFilenames(ShopFileType.OrderReturnInhouse)) = "" Then
                logEdifactSync("Keine Rückübertragungsdatei zur Verarbeitung vorhanden.", True, True, True)
                Return -1
            End If

            waitScreen.updateProgressMinor("AUFRUECK-Verarbeitung gestartet", 0, backgroundThreadSteps)
            ' This local hides the property of the same name inside this method and holds the
            ' import result.
            Dim dsDeliveredOrdersAndPos = importLieferText() ' reading dataset

            ' importLieferText returns Nothing only when no return file is found; otherwise the
            ' tables exist, though they may be empty.
            If Not IsNothing(dsDeliveredOrdersAndPos) AndAlso dsDeliveredOrdersAndPos.Tables.Count > 0 AndAlso
                        dsDeliveredOrdersAndPos.Tables.Contains("auftrag") AndAlso
                        dsDeliveredOrdersAndPos.Tables.Contains("position") Then

                If Not dsDeliveredOrdersAndPos.Tables("position").Columns.Contains("kundenbestellnr") OrElse
                    Not dsDeliveredOrdersAndPos.Tables("position").Columns.Contains("posnr") Then

                    Throw New Exception("Kann aufrueck nicht verarbeiten, Spalten sind nicht valide (kundenbestellnr oder posnr fehlen).")
                End If

                ' Each order row is handled and saved on its own, so orders saved before a later
                ' failure stay saved.
                For Each iMandate As DataRow In dsDeliveredOrdersAndPos.Tables("auftrag").Rows

                    waitScreen.updateProgressMinor("Prüfe " & germanTargetName & " Auftrag " & iMandate("kundenbestellnr") & " ..", currZeile, dsDeliveredOrdersAndPos.Tables("auftrag").Rows.Count)
                    currZeile += 1

                    ' Apostrophes in the order number are doubled for the Select filter string.
                    Dim posList = dsDeliveredOrdersAndPos.Tables("position").Select("kundenbestellnr = '" & iMandate("kundenbestellnr").ToString.Replace("'", "''") & "'")
                    If posList.Count = 0 Then logEdifactSync("Keine Positionen zu Auftrag " & iMandate("kundenbestellnr") & " gefunden!", True, True)

                    If Not IsNumeric(iMandate("kundenbestellnr")) Then logEdifactSync(germanTargetName & "Auftrag in Zeile " & currZeile & " hat keine numerische Kundenbestellnr: " & iMandate("kundenbestellnr"), True, True)
                    ' Integer.Parse throws for a non-numeric order number after the log line
                    ' above, and the catch ends the whole run.
                    Dim iOrder = CType(getObjectByID(Integer.Parse(CStr(iMandate("kundenbestellnr"))), GetType(Orders), RootNameSpace, ObjectCreationManager.LoadSource.DB), Orders)

                    If IsNothing(iOrder) Then
                        logError(Nothing, "Bestellung " & " zu " & germanTargetName & " Auftrag " & iMandate("kundenbestellnr") & " in Zeile " & currZeile & " existiert nicht!", True)
                        logEdifactSync("Bestellung " & " zu " & germanTargetName & " Auftrag " & iMandate("kundenbestellnr") & " in Zeile " & currZeile & " existiert nicht!", True, True, False, True)
                        Continue For
                    End If

                    ' Each of the checks below skips only this order, with a log entry, and goes
                    ' on with the next row.
                    If Not iOrder.transmitted Then
                        logEdifactSync(iOrder.translatedDocumentName & " wurde nie an " & germanTargetName & " übertragen und sollte nicht in aufrueck.xml vorkommen! Bestellung wird übersprungen." & Environment.NewLine & "Der in der Rückübertagung angegebene Lieferkunde ist: " & iMandate("lieferkunde"), True, True, False, True)
                        Continue For
                    End If

                    If Not iOrder.dropShipment Then
                        logEdifactSync(iOrder.translatedDocumentName & " ist keine Direktlieferung und sollte daher nicht in aufrueck.xml vorkommen!" & Environment.NewLine & "Der in der Rückübertagung angegebene Lieferkunde ist: " & iMandate("lieferkunde"), True, True, False, True)
                        Continue For
                    End If

                    If iOrder.deliveryComplete Then
                        logEdifactSync(iOrder.translatedDocumentName & " wurde bereits komplett geliefert, überspringe die Bestellung.", True, True)
                        Continue For
                    End If


                    ' Compares the order's delivery customer ID as text with the NAD+DP party from
                    ' the file, for example "12345" against "12345".
                    If Not Object.Equals(iOrder.deliveryCustomerID.ToString, iMandate("lieferkunde")) Then
                        logEdifactSync(iOrder.translatedDocumentName & ": Lieferkunde in Bestellung (" & iOrder.deliveryCustomerID & ") entspricht nicht dem Lieferkunden in der Rückübertagung: " & iOrder.deliveryCustomerID & " und " & iMandate("lieferkunde") & ". Kann Bestellung nicht zubuchen.", True, True, False, True)
                        Continue For
                    End If

                    If iOrder.mandateList.Count = 0 Then
                        logEdifactSync(iOrder.translatedDocumentName & " hat keine verknüpften Aufträge und kann daher nicht automatisch zugebucht werden.", True, True, False, True)
                        Continue For
                    End If


                    ' Any change made today, at whatever time, marks a possible repeated import.
                    ' The nightly run skips the order; an interactive run asks once and keeps the
                    ' answer for all later orders. Cancel throws and ends the run, while orders
                    ' saved earlier stay saved.
                    If iOrder.modifyTime >= Date.Today Then
                        If userChoiceIsDuplicateLieferschein Is Nothing Then
                            If isNightlyAutoSyncRunning Then
                                logDebug(iOrder.translatedDocumentName & " wurde heute bereits von " & iOrder.modifiedBy.abbreviatedName & " um " & iOrder.modifyTime.ToString("HH:mm") & " Uhr geändert, [Nachtmodus -> Bestellung automatisch übersprungen]", True)
                                Continue For
                            Else
                                logEdifactSync(iOrder.translatedDocumentName & " wurde heute bereits von " & iOrder.modifiedBy.abbreviatedName & " um " & iOrder.modifyTime.ToString("HH:mm") & " Uhr geändert, Benutzerfrage, ob alle solche Bestellungen trotzdem zugebucht werden sollen.", True, True)

                                Select Case MessageBox.Show("ERNEUTE AUFRUECK.XML EINSPIELUNG?" & Environment.NewLine & iOrder.translatedDocumentName & " wurde heute bereits von " & iOrder.modifiedBy.abbreviatedName & " um " & iOrder.modifyTime.ToString("HH:mm") & " Uhr geändert. Handelt es sich um eine erneute Einspielung dann klicken Sie [JA], um alle heute geänderten Bestellungen nicht einzuspielen, um eine doppelte Zubuchen zu verhindern." & Environment.NewLine & "Ja = Alle heute geänderten Bestellungen überspringen." & Environment.NewLine & "Nein = Auch heute geänderten Bestellungen einspielen.", "Heute geänderte Bestellung gefunden / Erneute Einspielung?", MessageBoxButton.YesNoCancel)

                                    Case MessageBoxResult.Yes
                                        'Skip orders changed today
                                        userChoiceIsDuplicateLieferschein = True
                                        logEdifactSync("Heute geänderte Bestellungen werden übersprungen.", True, True)
                                        Continue For
                                    Case MessageBoxResult.No
                                        'Import all orders, even the ones moved today
                                        userChoiceIsDuplicateLieferschein = False
                                        logEdifactSync("Heute geänderte Bestellungen werden nicht übersprungen.", True, True)
                                    Case MessageBoxResult.Cancel
                                        'Cancel complete import
                                        Throw New Exception("Benutzer hat Aufrueck einspielen abgebrochen.")

                                End Select
                            End If

                        ElseIf userChoiceIsDuplicateLieferschein Then
                            logEdifactSync(iOrder.translatedDocumentName & " wurde heute bereits geändert, Benutzer hat 'Überspringen' für alle heutige geänderten Bestellungen gewählt, Bestellung wurde nicht zugebucht.", True, True)
                            Continue For
                        ElseIf userChoiceIsDuplicateLieferschein = False Then
                            logEdifactSync(iOrder.translatedDocumentName & " wurde heute bereits geändert, Benutzer hat 'Trotzdem Zubuchen' für alle heutige geänderten Bestellungen gewählt.", True, True)
                        End If

                    End If

                    ' The carrier is looked up case-insensitively by value or description using
                    ' the spediteur_txt column, which importLieferText fills with an empty string.
                    ' When nothing matches, an entry is created and added to the shared list.
                    Dim deliveryService = SystemOptionsManager.DeliveryServiceList.Find(Function(x) x.value.ToUpper = iMandate("spediteur_txt").toupper OrElse x.description.ToUpper = iMandate("spediteur_txt").ToUpper)
                    If IsNothing(deliveryService) Then
                        logDebug("DeliveryService dictionary entry named '" & iMandate("spediteur_txt") & "' does not exist yet, creating a new dictionary entry.")

                        deliveryService = New Dictionary() With {.RootNameSpace = WiwamedNGConfig.RootNameSpace, .dictionaryName = "DeliveryService"}
                        deliveryService.BeginNestedEdit(deliveryService, False, True)
                        deliveryService.value = iMandate("spediteur_txt")
                        deliveryService.description = If(iMandate("spediteur_txt").ToString.ToUpper.Contains("GLS"), "GLS", iMandate("spediteur_txt"))
                        SystemOptionsManager.DeliveryServiceList.Add(deliveryService)
                    End If

                    logEdifactSync("[" & currZeile & "|" & dsDeliveredOrdersAndPos.Tables("auftrag").Rows.Count & "] Bearbeite " & iOrder.translatedDocumentName & "(" & iOrder.mandateList.Count & If(iOrder.mandateList.Count = 1, " Auftrag", " Aufträge") & " verknüpft) ..", True, True)
                    waitScreen.updateProgressMinor("Bearbeite " & iOrder.translatedDocumentName & " (" & iOrder.mandateList.Count & If(iOrder.mandateList.Count = 1, " Auftrag", " Aufträge") & " verknüpft) ..", currZeile, dsDeliveredOrdersAndPos.Tables("auftrag").Rows.Count)

                    ' The order is added to the list before any edit, so the Finally can cancel
                    ' its edits if a later step throws.
                    ordersList.Add(iOrder)
                    iOrder.BeginNestedEdit(iOrder)

                    For Each drPos As DataRow In posList

                        ' posnr is a string and referenznr an Integer, and the late-bound "="
                        ' compares them as numbers, so "3" equals 3. When they are equal and the
                        ' order has cancelled positions, the row is matched by article number,
                        ' which needs exactly one non-cancelled position with that number.
                        If drPos!posnr = drPos!referenznr AndAlso iOrder.containsCancellatedPosition Then
                            ' ORDER HAS A CANCELLATED POSITION, DO EXTRA LOGIC
                            Dim iOrderPositionsMatchingArticleNo = iOrder.ordersPositions.FindAll(Function(x) x.orderArticleNo = drPos("artikelnr") AndAlso Not x.cancellation)
                            ' No match or several matches cancel the edit of the whole order and
                            ' leave the loop over its remaining rows, so nothing of this order is
                            ' booked.
                            If (iOrderPositionsMatchingArticleNo.Count > 1) Or (iOrderPositionsMatchingArticleNo.Count = 0) Then

                                logEdifactSync(iOrder.translatedDocumentName & " aus dem alten System enthält eine stornierte Position aber mehrere passende Position zu " & drPos("artikelnr") & Environment.NewLine & "Automatische Zubuchung nicht möglich. Bestellung bitte von Hand zubuchen.", True, True, False, True)
                                iOrder.CancelEdit(iOrder)
                                Exit For
                            End If
                        End If

                        ' Three rules pick the order position for the row, tried against each
                        ' position. Equal numbers without cancelled positions match the running
                        ' position number; different numbers match the position ID against
                        ' referenznr; equal numbers with cancelled positions match the article
                        ' number. For example, posnr "2" with referenznr 5012 books onto the
                        ' position with ID 5012.
                        For Each op As OrdersPosition In iOrder.ordersPositions

                            If Not iOrder.containsCancellatedPosition AndAlso drPos!posnr = drPos("referenznr") Then
                                If op.position.ToString = drPos!posnr Then
                                    GoTo gotOrderPosition
                                End If
                            End If

                            If drPos!posnr <> drPos!referenznr Then
                                If op.ordersPositionID.ToString = drPos!referenznr Then
                                    GoTo gotOrderPosition
                                End If
                            End If

                            If iOrder.containsCancellatedPosition AndAlso drPos!posnr = drPos("referenznr") AndAlso op.orderArticleNo = drPos("artikelnr") Then
                                GoTo gotOrderPosition
                            End If

                            ' Positions that fit none of the rules are passed over. Every position
                            ' that fits is booked, so several positions can take the same row.
                            Continue For

gotOrderPosition:
                            ' Short references of one to three characters, such as 7, get an
                            ' article number check: ignoring case, the row's article number must
                            ' equal either the position's or the article's order article number.
                            ' On a mismatch the nightly run skips the position, and an interactive
                            ' run asks whether to book it anyway.
                            If drPos("referenznr").ToString.Length < 4 Then
                                If Not Object.Equals(drPos("artikelnr").ToString.ToLower, op.orderArticleNo.ToLower) AndAlso Not Object.Equals(drPos("artikelnr").ToString.ToLower, op.articleProp.orderArticleNo.ToLower) Then
                                    Dim sArticleNoMismatchMsg As String = iOrder.translatedDocumentName & " aus dem alten System enthält stornierte Positionen. Position " & op.position & "|" & iOrder.ordersPositions.Count & ": Die Aufrueck Artikelbestellnr. " & drPos("artikelnr") & " stimmt nicht mit der Bestellposition überein: " & op.orderArticleNo & " (menge_geliefert: " & drPos("menge_geliefert") & ", Verpackungseinheit unbekannt). "
                                    If isNightlyAutoSyncRunning Then
                                        logEdifactSync(sArticleNoMismatchMsg & " [Nachtmodus -> Position automatisch übersprungen].", True, True,, True)
                                        Continue For
                                    End If

                                    logDebug("Messagebox:" & sArticleNoMismatchMsg & "Trotzdem zubuchen?")
                                    If MessageBoxResult.No = MessageBox.Show(sArticleNoMismatchMsg & "Position trotzdem zubuchen?", "Artikel-Bestellnr. nicht passend.", MessageBoxButton.YesNo) Then
                                        logEdifactSync(sArticleNoMismatchMsg & "Position wurde übersprungen.", True, True,, True)
                                        Continue For
                                    End If
                                    logEdifactSync(sArticleNoMismatchMsg & "Position wurde trotzdem zugebucht.", True, True,, True)
                                End If

                                ' Only logs, when the row's reference is not the position ID and
                                ' its position number differs from the position's.
                                If op.ordersPositionID.ToString <> drPos("referenznr") Then
                                    If drPos("posnr") <> op.position Then
                                        logEdifactSync(iOrder.translatedDocumentName & " aus dem alten System enthält stornierte Positionen, die Positionsnummern sind abweichend. Position " & op.position & "|" & iOrder.ordersPositions.Count & ". (File Posnr." & drPos("posnr").ToString & ") ermittelt aus Artikel-Bestellnr. " & drPos("artikelnr"), True, True)
                                    Else
                                        logDebug(iOrder.translatedDocumentName & " aus dem alten System enthält stornierte Positionen. Position " & op.position & "|" & iOrder.ordersPositions.Count & " ( Posnr." & drPos("posnr").ToString & ") ermittelt aus Artikel-Bestellnr. " & drPos("artikelnr"))
                                    End If
                                End If
                            End If

                            Dim positionPreString = "(Artikelbestell-Nr. " & drPos("artikelnr") & ", menge_geliefert: " & drPos("menge_geliefert") & ", Position " & op.position & ", Positions-ID " & op.ordersPositionID
                            Dim positionString As String

                            If IsNothing(op.articleProp) Then
                                positionString = ""
                            Else
                                positionString = ", Verpackungseinheit: " & op.articleProp.articleMed.shippingUnit
                            End If

                            positionString = positionPreString & positionString & ")"

                            ' Cancelled and fully delivered positions are only logged and left
                            ' unchanged.
                            If op.cancellation Then
                                logEdifactSync(iOrder.translatedDocumentName & " -  (Zeile " & currZeile & ")  - Bestellposition-ID " & op.ordersPositionID & " wurde in der Wiwamed storniert und wird daher nicht zugebucht." & positionString, True, True,, True)
                            ElseIf op.deliveryComplete Then
                                logEdifactSync(iOrder.translatedDocumentName & ": Position " & op.position & " | " & iOrder.ordersPositions.Count & " ist bereits vollständig geliefert. ", True, True)
                            Else
                                ' A missing articleMed throws and ends the whole run, because the
                                ' shipping unit is needed for every conversion below.
                                If IsNothing(op.article.articleMed) Then
                                    Throw New Exception(iOrder.translatedDocumentName & " - " & op.translatedDocumentName & "-  position " & op.position & " von " & iOrder.ordersPositions.Count & " articleMed does not exist for this position.")
                                End If

                                logEdifactSync(iOrder.translatedDocumentName & ": Bearbeite Position " & op.position & " (" & op.ID & ") von " & iOrder.ordersPositions.Count & "..", True, True)


                                If Not Object.Equals(op.orderArticleNo, drPos("artikelnr")) Then
                                    logError(Nothing, "Artikelnr. stimmt nicht mit Übertragung überein: " & op.orderArticleNo & "  <--> " & drPos("artikelnr"))
                                End If

                                ' The file values must be plain integers; an empty or decimal
                                ' value makes Integer.Parse throw and ends the run.
                                Dim ordered_amountToDeliverCount As Integer = Integer.Parse(drPos!auftragsmenge)
                                Dim delivered_amountCount As Integer = Integer.Parse(drPos!menge_geliefert)
                                Dim cancellated_amountCount As Integer = Integer.Parse(drPos!menge_storniert)


                                ' Pieces are turned into packaging units by dividing by the
                                ' shipping unit, and Convert.ToInt32 rounds halves to the even
                                ' number. For example, with unit 10, 30 pieces give 3, 25 give 2
                                ' and 35 give 4.
                                Dim ordered_amountToDeliverPackagingCount = Convert.ToInt32((CDec(ordered_amountToDeliverCount) / op.article.articleMed.shippingUnit).Value)
                                Dim delivered_amountPackagingCount = Convert.ToInt32((CDec(delivered_amountCount) / op.article.articleMed.shippingUnit).Value)
                                Dim cancellated_amountPackagingCount = Convert.ToInt32((CDec(cancellated_amountCount) / op.article.articleMed.shippingUnit).Value)

                                ' The checks run in this order, and the first that applies logs
                                ' and skips the position: no single mandate position, a mandate
                                ' position without mandate, zero packages, fewer pieces than one
                                ' unit, more packages than ordered, an ordered piece count other
                                ' than the position's quantity, and more than the amount still
                                ' open.
                                If IsNothing(op.mandatePosition) Then
                                    logEdifactSync(iOrder.translatedDocumentName & " Position " & op.position & ": hat " & op.mandatePositionList.Count & " Auftragspositionen verknüpft und kann daher nicht automatisch zugebucht werden." & Environment.NewLine & positionString, True, True,, True)
                                ElseIf Not IsNothing(op.mandatePosition) AndAlso IsNothing(op.mandatePosition.mandate) Then
                                    logError(Nothing, iOrder.translatedDocumentName & " Position " & op.position & " -  mandatePosition.mandate is nothing.", True)
                                    logEdifactSync(iOrder.translatedDocumentName & " Position " & op.position & " -  mandatePosition.mandate is nothing.", True, True,, True)
                                ElseIf delivered_amountPackagingCount <= 0 Then
                                    logEdifactSync(iOrder.translatedDocumentName & " Position " & op.position & ": " & germanTargetName & " gelieferte Menge ist 0  (Vermutlich Abgabeeinheit: " & op.article.articleMed.shippingUnit & " falsch), überspringe die Position.", True, True,, True)
                                ElseIf delivered_amountPackagingCount < 0 Then
                                    Throw New Exception(iOrder.translatedDocumentName & " Position " & op.position & ": " & germanTargetName & " delivered amount cannot be " & delivered_amountPackagingCount & " (Abgabeeinheit: " & op.article.articleMed.shippingUnit & ")" & Environment.NewLine & positionString)
                                ElseIf delivered_amountCount < op.article.articleMed.shippingUnit Then
                                    logEdifactSync(iOrder.translatedDocumentName & " Position " & op.position & ": " & germanTargetName & " gelieferte Menge (Stückzahl) ist " & delivered_amountCount & " und somit kleiner als die empfangene Abgabeeinheit: " & op.article.articleMed.shippingUnit & " - Position kann nicht zugebucht werden." & Environment.NewLine & positionString, True, True,, True)
                                ElseIf delivered_amountPackagingCount > op.amount Then
                                    logEdifactSync(iOrder.translatedDocumentName & " Position " & op.position & ": Menge in Bestellung ist " & op.amount & ", die gelieferte Menge von " & germanTargetName & " ist jedoch " & delivered_amountPackagingCount & "(Abgabeeinheit:  " & op.article.articleMed.shippingUnit & " - Position kann nicht zugebucht werden." & Environment.NewLine & positionString, True, True,, True)
                                ElseIf ordered_amountToDeliverCount <> op.quantity Then

                                    ' The file's ordered amount is compared in pieces with the
                                    ' position's quantity, not with its amount in packages.
                                    logEdifactSync(iOrder.translatedDocumentName & " Position " & op.position & ": " & germanTargetName & " Auftragsmenge wurde als " & drPos("auftragsmenge") & " angegeben, laut Bestellposition ist die Menge jedoch " & op.amount & "(Stückzahl " & op.quantity & ") - Position kann nicht zugebucht werden. " & Environment.NewLine & positionString, True, True,, True)

                                ElseIf delivered_amountPackagingCount + op.deliveredAmount > op.amount Then
                                    ' For example, amount 5, an already delivered amount of 3 and
                                    ' 3 packages in the file give 6, which is more than 5, so the
                                    ' position is skipped.
                                    logDebug(iOrder.translatedDocumentName & " Position " & op.position & ": aufrueck.deliveredamount (" & delivered_amountPackagingCount & ") + position.deliveredAmount (" & op.deliveredAmount & " would be > position.amount (" & op.amount & ") (Abgabeeinheit: " & op.article.articleMed.shippingUnit & ", menge_bestellt: " & drPos("auftragsmenge") & ")")
                                    logEdifactSync(iOrder.translatedDocumentName & " Position " & op.position & ": Die gelieferte Menge " & delivered_amountPackagingCount & " in aufrueck.xml + die bereits gelieferte Menge " & Math.Round(op.deliveredAmount, 1) & " der Position übersteigt die bestellte Menge " & Math.Round(op.amount, 1) & " ( Abgabeeinheit " & Math.Round(op.article.articleMed.shippingUnit.Value, 1) & "), Zubuchen der Position wurde übersprungen. " & positionString, True, True,, True)
                                Else

                                    ' A delivered piece count below the ordered one is logged as a
                                    ' partial delivery. When the partial delivery number is "1"
                                    ' and the position already has a delivered amount and no
                                    ' pending change, the nightly run skips the position and an
                                    ' interactive run asks.
                                    If ordered_amountToDeliverCount <> delivered_amountCount Then
                                        Dim sMsg = iOrder.translatedDocumentName & " Position " & op.position & ": Teillieferung Nr." & drPos!teillieferung & " Menge " & drPos!menge_geliefert & " von " & drPos!auftragsmenge & " wurde geliefert."
                                        logEdifactSync(sMsg, True, True)

                                        If drPos!teillieferung = "1" AndAlso op.deliveredAmount > 0 AndAlso Not op.isModified Then
                                            Dim sDebugNoteMsg = iOrder.translatedDocumentName & " Position " & op.position & ": Es handelt sich um eine erste Teillieferung (Liefermenge: " & delivered_amountPackagingCount & "), in der Bestellposition ist jedoch bereits Menge " & op.deliveredAmount & " geliefert." & Environment.NewLine & "Falls es sich hierbei um eine erneute Einspielung einer aufrueck.xml handelt, sollten Sie diese Bestellposition überspringen, damit die gelieferte Menge nicht mehrfach hochgezählt wird."
                                            If isNightlyAutoSyncRunning Then
                                                logEdifactSync(sDebugNoteMsg & " [Nachtmodus -> Position automatisch übersprungen].", True, True,, True)
                                                Continue For
                                            Else
                                                logDebug(germanTargetName & " Sync Prompt: " & sDebugNoteMsg)

                                                If MessageBoxResult.Yes = MessageBox.Show(sDebugNoteMsg & Environment.NewLine & "Überspringen?", "Bereits gelieferte Teillieferung", MessageBoxButton.YesNo) Then
                                                    logDebug(germanTargetName & " Sync Prompt [Response=Yes]: " & sDebugNoteMsg)
                                                    logEdifactSync(sDebugNoteMsg & " -> Benutzer hat Zubuchen überspringen gewählt.", True, True,, True)
                                                    Continue For
                                                Else
                                                    logDebug(germanTargetName & " Sync Prompt [Response=No]: " & sDebugNoteMsg)
                                                    logEdifactSync(sDebugNoteMsg & " -> Benutzer hat Zubuchen gewählt.", True, True,, True)
                                                End If
                                            End If
                                        End If
                                    End If


                                    If IsNothing(op.mandatePosition) Then
                                        logEdifactSync(iOrder.translatedDocumentName & " Position " & op.position & ": hat keine Auftragsposition (oder mehrer als eine Position) verknüpft." & Environment.NewLine & positionString, True, True,, True)
                                    End If

                                    ' The position, its mandate and its mandate position are put
                                    ' into nested edit with the order as owner, each only if it is
                                    ' not already editing.
                                    If Not op.editMode Then op.BeginNestedEdit(iOrder)
                                    logDebug(iOrder.translatedDocumentName & " Position " & op.position & ": " & germanTargetName & " delivered amount = " & delivered_amountPackagingCount & ", cancellated amount: " & cancellated_amountPackagingCount & " (Abgabeeinheit: " & op.article.articleMed.shippingUnit & "), Lieferscheindatum = " & drPos("lieferscheindatum"), True)

                                    If Not op.mandatePosition.mandate.editMode Then op.mandatePosition.mandate.BeginNestedEdit(iOrder)
                                    If Not op.mandatePosition.editMode Then op.mandatePosition.BeginNestedEdit(iOrder)

                                    If IsNothing(op.mandatePosition.mandatePositionMed) Then Throw New Exception(op.mandatePosition.translatedDocumentName & ": cannot set CMDeliveryNo because mandatePositionMed is nothing.")


                                    ' The mandate joins ordersList so that it is checked, saved
                                    ' and, on failure, cancelled together with the order.
                                    If Not ordersList.Contains(op.mandatePosition.mandate) Then ordersList.Add(op.mandatePosition.mandate)

                                    op.article.externalInventoryLocation = Nothing
                                    op.article.isLocationConfirmed = True


                                    ' Delivery note numbers collect in CMDeliveryNo separated by
                                    ' ", ", for example "" then "LS77" then "LS77, LS80". A number
                                    ' already contained as a substring is not added again.
                                    If IsNothing(op.mandatePosition.mandatePositionMed.CMDeliveryNo) Then op.mandatePosition.mandatePositionMed.CMDeliveryNo = ""

                                    If Not String.IsNullOrEmpty(drPos("lieferscheinnr")) AndAlso Not op.mandatePosition.mandatePositionMed.CMDeliveryNo.Contains(drPos("lieferscheinnr")) Then
                                        If Not op.mandatePosition.mandatePositionMed.editMode Then op.mandatePosition.BeginNestedEdit(iOrder)
                                        If Not String.IsNullOrEmpty(op.mandatePosition.mandatePositionMed.CMDeliveryNo) Then op.mandatePosition.mandatePositionMed.CMDeliveryNo &= ", "
                                        op.mandatePosition.mandatePositionMed.CMDeliveryNo &= drPos("lieferscheinnr")
                                    End If

                                    ' Serial number articles book the delivered packages on the
                                    ' mandate position, attach one outgoing stock rotation with
                                    ' the negative amount, and create one tracking number per
                                    ' package.
                                    If op.article.isSerialNumberArticle Then
                                        If Not IsNothing(op.mandatePosition) Then
                                            op.mandatePosition.BeginNestedEdit(iOrder, False, True)
                                            op.mandatePosition.bookedAmount += delivered_amountPackagingCount
                                            op.mandatePosition.dropShipmentOutgoingStockRotation = New StockRotation(True) With {
                                                                                                    .Article = op.article, .referencedObject = op.mandatePosition,
                                                                                                    .referencedID = op.mandatePosition.ID,
                                                                                                    .referencedTable = op.mandatePosition.tableName,
                                                                                                    .DeliveryGUID = iOrder.getDeliveryGUID,
                                                                                                    .packageNumber = iMandate("paketnr"),
                                                                                                    .deliveryService = deliveryService,
                                                                                                    .rotationType = ObjectType.getStockRotationType(ObjectType.StockRotationTypes.Lieferschein)
                                                                                                    }
                                            op.mandatePosition.dropShipmentOutgoingStockRotation.BeginNestedEdit(iOrder, False, True)
                                            op.mandatePosition.dropShipmentOutgoingStockRotation.amount = -delivered_amountPackagingCount

                                            ' Serial numbers come comma-separated from the
                                            ' seriennummern column. An empty value splits into one
                                            ' empty entry, so every unit then gets a dummy number.
                                            Dim splitSN = drPos("seriennummern").ToString.Split(","c)
                                            For i = 0 To delivered_amountPackagingCount - 1

                                                op.newArticleTrackingNumber.amount = 1
                                                If splitSN.Count > i AndAlso Not String.IsNullOrEmpty(splitSN(i)) Then
                                                    logDebug(iOrder.translatedDocumentName & " Position " & op.position & ": Adding Serialnumber " & i & " from aufrueck.xml: " & splitSN(i))
                                                    op.newArticleTrackingNumber.trackingNumber = splitSN(i)
                                                Else
                                                    logDebug(iOrder.translatedDocumentName & " Position " & op.position & ": Not enough serial numbers have been given given for article " & op.articleNo & "(" & splitSN.Count & " of " & op.newDeliveredAmount & "):  " & splitSN.Count & " of " & op.newArticleTrackingNumber.amount)
                                                    ' A dummy number joins the order ID and
                                                    ' DateTime.Now.Ticks.
                                                    op.newArticleTrackingNumber.trackingNumber = "DummySN_" & iOrder.ordersID & "_" & DateTime.Now.Ticks
                                                End If

                                                If Not IsNothing(op.mandatePosition) Then
                                                    op.newArticleTrackingNumber.mandatePositionID = op.mandatePosition.ID
                                                    op.newArticleTrackingNumber.mandatePosition = op.mandatePosition
                                                    op.newArticleTrackingNumber.outgoingDate = DateTime.Now
                                                    op.newArticleTrackingNumber.outgoingStockRotation = op.mandatePosition.dropShipmentOutgoingStockRotation
                                                End If

                                                ' newDeliveredAmount grows by 1 only when the
                                                ' tracking number was saved; the check further down
                                                ' throws if it is still 0.
                                                If op.saveCurrentTrackingNumberWithoutBookedAmount Then op.newDeliveredAmount += 1

                                            Next
                                            logEdifactSync("Auftrag " & op.mandatePosition.mandateID & " Auftragsposition " & op.mandatePosition.position & ": Setze lieferbare Menge (+Seriennummer) auf " & op.mandatePosition.deliverableAmount & ", gebuchte Menge auf " & op.mandatePosition.bookedAmount & ". Menge: " & op.mandatePosition.amount, True, True)
                                        End If

                                    Else
                                        ' Lot number articles get one tracking number that carries
                                        ' the whole delivered amount. The lot comes from the
                                        ' charge column or is a dummy, and an expiration date is
                                        ' set only when the column parses.
                                        If op.article.isLotNumberArticle Then
                                            op.newArticleTrackingNumber.amount = delivered_amountPackagingCount

                                            If Not String.IsNullOrEmpty(drPos("charge")) Then
                                                logDebug(iOrder.translatedDocumentName & " Position " & op.position & ": Adding Lotnumber from aufrueck.xml: " & drPos("charge"))
                                                op.newArticleTrackingNumber.trackingNumber = drPos("charge")
                                            Else
                                                logDebug(iOrder.translatedDocumentName & " Position " & op.position & ": No lot number have been given given for article " & op.articleNo & ", adding dummy lotnumber.")
                                                op.newArticleTrackingNumber.trackingNumber = "DummyLN_" & iOrder.ordersID & "_" & DateTime.Now.Ticks
                                            End If

                                            Dim expirationDate As DateTime = Nothing
                                            If DateTime.TryParse(drPos("date_expiration"), expirationDate) Then
                                                op.newArticleTrackingNumber.expirationDate = expirationDate
                                            End If

                                            If Not IsNothing(op.mandatePosition) Then
                                                op.mandatePosition.BeginNestedEdit(iOrder, False, True)

                                                op.newArticleTrackingNumber.mandatePositionID = op.mandatePosition.ID
                                                op.newArticleTrackingNumber.mandatePosition = op.mandatePosition
                                                op.newArticleTrackingNumber.outgoingDate = DateTime.Now
                                                op.newArticleTrackingNumber.outgoingStockRotation = New StockRotation(True) With {
                                                                                                    .Article = op.article, .referencedObject = op.mandatePosition,
                                                                                                    .referencedID = op.mandatePosition.ID,
                                                                                                    .referencedTable = op.mandatePosition.tableName,
                                                                                                    .DeliveryGUID = iOrder.getDeliveryGUID,
                                                                                                    .packageNumber = iMandate("paketnr"),
                                                                                                    .deliveryService = deliveryService,
                                                                                                    .rotationType = ObjectType.getStockRotationType(ObjectType.StockRotationTypes.Lieferschein)
                                                                                                    }
                                                op.newArticleTrackingNumber.outgoingStockRotation.BeginNestedEdit(iOrder, False, True)
                                                op.newArticleTrackingNumber.outgoingStockRotation.amount = -delivered_amountPackagingCount

                                                ' The new rotation also becomes the mandate
                                                ' position's drop shipment rotation;
                                                ' newDeliveredAmount grows only if the tracking
                                                ' number was saved.
                                                op.mandatePosition.bookedAmount += delivered_amountPackagingCount
                                                op.mandatePosition.dropShipmentOutgoingStockRotation = op.newArticleTrackingNumber.outgoingStockRotation

                                                If op.saveCurrentTrackingNumberWithoutBookedAmount() Then
                                                    op.newDeliveredAmount += delivered_amountPackagingCount
                                                    logEdifactSync("Auftrag " & op.mandatePosition.mandateID & " Auftragsposition " & op.mandatePosition.position & ": Setze lieferbare Menge (+Chargennummer) auf " & op.mandatePosition.deliverableAmount & ", gebuchte Menge auf " & op.mandatePosition.bookedAmount & ". Menge: " & op.mandatePosition.amount, True, True)
                                                End If

                                            End If

                                        Else
                                            ' Plain articles take the order's inventory location
                                            ' when it has one and add the packages straight to
                                            ' newDeliveredAmount.
                                            If Not IsNothing(iOrder.inventoryLocation) Then
                                                op.article.externalInventoryLocation = iOrder.inventoryLocation
                                                op.article.isLocationConfirmed = True
                                            End If

                                            op.newDeliveredAmount += delivered_amountPackagingCount

                                            If Not IsNothing(op.mandatePosition) Then
                                                op.mandatePosition.dropShipmentOutgoingStockRotation =
                                                                                                   New StockRotation(True) With {
                                                                                                    .Article = op.article,
                                                                                                    .referencedObject = op.mandatePosition,
                                                                                                    .referencedID = op.mandatePosition.ID,
                                                                                                    .referencedTable = op.mandatePosition.tableName,
                                                                                                    .DeliveryGUID = iOrder.getDeliveryGUID,
                                                                                                    .packageNumber = iMandate("paketnr"),
                                                                                                    .deliveryService = deliveryService,
                                                                                                    .rotationType = ObjectType.getStockRotationType(ObjectType.StockRotationTypes.Lieferschein)}
                                                op.mandatePosition.dropShipmentOutgoingStockRotation.BeginNestedEdit(iOrder, False, True)
                                                op.mandatePosition.dropShipmentOutgoingStockRotation.amount = -delivered_amountPackagingCount


                                                ' For example, 3 delivered packages and a previous
                                                ' pre-deliverable amount of 2 set the deliverable
                                                ' amount to 5, while bookedAmount grows by 3.
                                                Dim previousPreDeliverableAmount As Decimal = CType(op.mandatePosition.preDeliverableAmount, Decimal)
                                                op.mandatePosition.deliverableAmount = delivered_amountPackagingCount + previousPreDeliverableAmount
                                                op.mandatePosition.bookedAmount += delivered_amountPackagingCount
                                                logEdifactSync("Auftrag " & op.mandatePosition.mandateID & " Auftragsposition " & op.mandatePosition.position & ": Setze lieferbare Menge auf " & op.mandatePosition.deliverableAmount & ", gebuchte Menge auf " & op.mandatePosition.bookedAmount & ". Menge: " & op.mandatePosition.amount, True, True)
                                            End If
                                        End If
                                    End If


                                    ' The numeric booked amount is used as a condition, so any
                                    ' nonzero value sets the mandate position's delivery date to
                                    ' now.
                                    If op.mandatePosition.bookedAmount Then
                                        op.mandatePosition.deliveryDate = DateTime.Now
                                    End If

                                    ' DateTime.Parse reads the date text with the current culture;
                                    ' an empty or unreadable value throws and ends the run.
                                    op.deliveryDate = DateTime.Parse(drPos("lieferscheindatum"))

                                    ' Throws when the booking left the new delivered amount at 0,
                                    ' for example for a serial or lot article whose tracking
                                    ' number was not saved.
                                    If op.newDeliveredAmount = 0 Then Throw New Exception(iOrder.translatedDocumentName & " Position " & op.position & ": Neue gelieferte Menge setzen fehlgeschlagen (immer noch 0).")

                                    ' The run continues only when the article carries a stock
                                    ' rotation whose ID is still Nothing. For the types
                                    ' Lieferschein and KundenEigenentnahme, that rotation then
                                    ' receives the package number and delivery service.
                                    If IsNothing(op.article.stockRotation) OrElse
                                            op.article.stockRotation.stockRotationID IsNot Nothing Then

                                        Throw New Exception(op.translatedDocumentName & ": No stockrotations found ")
                                    End If

                                    Dim stockRotation = op.article.stockRotation
                                    If IsNothing(stockRotation) Then
                                        Throw New Exception(iOrder.translatedDocumentName & " Position" & op.position & ": Failed to get stockrotation from " & op.article.translatedDocumentName & "  cannot continue.")
                                    End If

                                    If stockRotation.rotationType.typeToken = ObjectType.stockRotationTypeTokens(ObjectType.StockRotationTypes.Lieferschein) OrElse
                                            stockRotation.rotationType.typeToken = ObjectType.stockRotationTypeTokens(ObjectType.StockRotationTypes.KundenEigenentnahme) Then

                                        If Not stockRotation.editMode Then stockRotation.BeginNestedEdit(iOrder, False, True)
                                        stockRotation.packageNumber = iMandate("paketnr")
                                        stockRotation.deliveryService = deliveryService

                                    End If

                                End If

                            End If

                        Next op
                    Next drPos

                    ' An order in edit mode without changes is cancelled, so the next check treats
                    ' it as having nothing to save.
                    If iOrder.editMode AndAlso Not iOrder.isModified Then
                        logEdifactSync(iOrder.translatedDocumentName & " wurde bearbeitet, es sind aber keine Änderungen vorhanden.", True, True)
                        iOrder.CancelEdit(iOrder)
                    End If

                    ' ordersList holds this order and the mandates touched for it, and it is
                    ' cleared after each order whether or not anything was saved.
                    If ordersList.Count = 0 OrElse Not iOrder.editMode Then
                        logEdifactSync(iOrder.translatedDocumentName & ": Keine Änderungen zum Speichern in der Datenbank gefunden.", True, True)
                        ordersList.Clear()
                    Else
                        ' The error texts of all listed objects are collected; a single object
                        ' with an error cancels every edit in the list, and nothing of this order
                        ' is saved.
                        Dim searchErrors As String = ""
                        For Each obj In ordersList
                            If obj.Error <> "" Then searchErrors &= obj.translatedDocumentName & " kann nicht gespeichert werden, da sie Fehler enthält: " & Environment.NewLine & (obj.Error) & " "
                        Next

                        If Not String.IsNullOrEmpty(searchErrors) Then
                            For Each obj In ordersList : obj.CancelEdit(obj.editedByObject) : Next
                            ordersList.Clear()
                            logEdifactSync(iOrder.translatedDocumentName & ": Speichern nicht möglich. " & searchErrors, True, True,, True)
                        Else
                            ' A failed save throws and ends the run, and the Finally cancels the
                            ' edits still open.
                            If Not BaseClassData.SaveObjects(ordersList) Then
                                Throw New Exception("Bestellung speichern fehlgeschlagen.")
                            Else
                                logEdifactSync(iOrder.translatedDocumentName & " wurde gespeichert.", True, True)
                                iOrdersSaved += 1
                                ordersList.Clear()
                            End If
                        End If
                    End If
                Next iMandate

                logEdifactSync(dsDeliveredOrdersAndPos.Tables("auftrag").Rows.Count & germanTargetName & "-Lieferungen mit " & dsDeliveredOrdersAndPos.Tables("position").Rows.Count & " Gesamt-Positionen aktualisiert, " & iOrdersSaved & " Bestellungen gespeichert", True, True, True)
                logEdifactSync("AUFRUECK-Verarbeitung ENDE****", True, True)

                ' Archives, by the pattern, the matching return files still in the download folder
                ' after all rows were handled; this runs only when the dataset passed the check
                ' above.
                archiveFiles(1, transferFilenames(ShopFileType.OrderReturnInhouse))
            End If

            ' Also returns 0 when the dataset lacked the tables; -1 is returned only in the
            ' missing-file case above.
            Return iOrdersSaved

        Catch ex As Exception
            logEdifactSync("Fehlgeschlagen: Aufrueck verarbeiten - Zeile " & currZeile & ". " & If(ordersList.Count > 0, "Bearbeitung der Bestellungen abgebrochen.", "") & Environment.NewLine & ex.Message, True, True,, True)
            logError(ex, "Fehlgeschlagen: Aufrueck verarbeiten - Zeile " & currZeile & ". " & If(ordersList.Count > 0, "Bearbeitung der noch nicht gespeicherten Bestellungen abgebrochen.", ""), True, Not isNightlyAutoSyncRunning)
        Finally
            ' Cancels the edits of objects still listed after an exception; after a normal run the
            ' list is already empty.
            For Each obj In ordersList
                If obj.editMode Then obj.CancelEdit(obj.editedByObject)
            Next

            toggleDisableStuffDuringAutoProcessing(False)
            waitScreen.closeWaitScreen()
        End Try

        Return Nothing
    End Function

#Region "Nested Classes"

    ''' <summary>
    ''' Collects one delivered position from the segments as strings. A field stays Nothing until
    ''' its segment is read, and checkIsPositionDataValid treats the object as complete only when no
    ''' field is Nothing.
    ''' </summary>
    Protected Class PositionData

        Public index As Integer

        ''' <summary>
        ''' Delivery note number from BGM or RFF+DQ; getNewPositionObject carries it into the next
        ''' object, together with the delivery date.
        ''' </summary>
        Public var_BGM_LSNr As String
        Public var_LIN_PosNr As String
        ''' <summary>
        ''' The text left in the RFF+ON segment after the order number, used as the order position
        ''' ID.
        ''' </summary>
        Public var_RFF_ON_BestPosNr As String
        Public var_PIA_ArtNr As String
        Public var_IMD_ArtBez As String
        Public var_DTM_Lieferdatum As String
        ''' <summary>
        ''' Order number from RFF+ON without the "SHS_" prefix; aufrueck_verarbeiten must be able to
        ''' parse it as an Integer.
        ''' </summary>
        Public var_RFF_ON_AuftrNr As String
        Public var_QTY_BestM As String
        Public var_QTY_BestVE As String
        Public var_QTY_GeLMenge As String

        ''' <summary>
        ''' Starts the next position with index plus one and the delivery note number and date
        ''' copied; every other field is Nothing. The next position therefore needs its own RFF+ON,
        ''' LIN, PIA, IMD and QTY segments before it counts as complete.
        ''' </summary>
        Public Function getNewPositionObject()
            Dim newPos As New PositionData
            newPos.index = index + 1
            newPos.var_BGM_LSNr = var_BGM_LSNr
            newPos.var_DTM_Lieferdatum = var_DTM_Lieferdatum
            Return newPos
        End Function

        ''' <summary>
        ''' checkIsPositionDataValid walks this dictionary, so a new field counts in the
        ''' completeness check only once it is listed here.
        ''' </summary>
        Public Function GetMemberDictionary() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"index", index},
                {"var_BGM_LSNr", var_BGM_LSNr},
                {"var_LIN_PosNr", var_LIN_PosNr},
                {"var_RFF_ON_BestPosNr", var_RFF_ON_BestPosNr},
                {"var_PIA_ArtNr", var_PIA_ArtNr},
                {"var_IMD_ArtBez", var_IMD_ArtBez},
                {"var_DTM_Lieferdatum", var_DTM_Lieferdatum},
                {"var_RFF_ON_AuftrNr", var_RFF_ON_AuftrNr},
                {"var_QTY_BestM", var_QTY_BestM},
                {"var_QTY_BestVE", var_QTY_BestVE},
                {"var_QTY_GeLMenge", var_QTY_GeLMenge}
            }
        End Function

    End Class

#End Region

End Class
