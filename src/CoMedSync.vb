' Exchanges order, return and article files with the Co-med server over FTP and prepares the local
' order file for that exchange. mnUebertragenAutoProcessing runs three steps in a fixed order: it
' creates auftrag.xml, then uploads it and downloads the server's files in
' downloadAndUploadComedFiles, then processes the received files. Each public entry point checks
' write permission with ACLController before doing anything and flushes the sync log in its
' Finally block. The local auftrag.xml at auftragXMLPath is the shared state between the steps.
' Its presence means an order file was created but not yet handed over. Creation refuses or asks
' before overwriting it, and the transfer step uploads it and then passes its name to
' archiveFiles.
Imports System.IO
Imports System.Windows
Imports GarnoVel.PflegehilfsmittelSyncStructures.PflegehilfsmittelArtikelAuszug
Imports DorraRel
Imports DorraRel.ACLControl
Imports DorraRel.ACLs
Imports DorraRel.DBs
Imports DorraRel.DBs.ExternalHubDB
Imports DorraRel.LogManager
Imports DorraRel.SystemOptionsManager
Imports DorraRel.windowWaitScreen
Imports System.Xml

Partial Public Class CoMedSync
    Inherits BaseSync


#Region "Properties"
    'Overrides, cannot be shared
    Public Overrides Property SYNC_TARGET As SyncTarget = SyncTarget.comed
    Protected Overrides Property _TRANSFER_TOKEN As TransferTokens = TransferTokens.comedsync

    Protected Overrides Property germanTargetName As String = "Co-med"
    ''' <summary>
    ''' Looked up once from transferSyncTags when the class is first used, and reused to build
    ''' txtLockedNew.
    ''' </summary>
    Private Shared COMED_TAG As String = transferSyncTags(TransferTokens.comedsync)
    Private Const tablename_orderbacklog As String = "[med].[OrderBacklog]"

    Protected Overrides Property _transmissionPath As String = DorraRel.SystemOptionsManager.ComedTransmissionPath
    Protected Overrides Property aclResource As ACLResource.TagResource = ACLResource.TagResource.comed
    ''' <summary>
    ''' Test-mode override for this sync. In this class SYNC_TEST_MODE chooses the server root
    ''' folder, shows confirmation dialogs and suppresses deleting downloaded files on the server.
    ''' </summary>
    Protected Overrides Property _SYNC_TEST_MODE As Boolean = True

    'CoMed-specific
    Public Shared lastBookedOrderIDs As New List(Of Integer)
    ''' <summary>
    ''' Maps the generic article column roles to the field names Co-med uses in its article files.
    ''' </summary>
    Public Shared comedShopColumns As New ShopArticleColumns With {
        .ArticleState = "artikelklasse", 'artklasse ist !ZWINGEND! beim Neuanlegen von Artikeln zu setzen, sonst wird kein Bestellvorschlag bzw Vergleichspreis generiert!
        .ArticleNo = "artikelnr",
        .ShippingUnit = "abgabeeinheit",
        .PriceUnit = "preiseinheit",
        .ArticleText = "artikeltext",
        .Medicine = "arznei",
        .MedicalSupply = "sprechstdbedarf",
        .MedicalAidNo = "hilfsmittelnr",
        .PZNNo = "pznnr",
        .ArticleGroup = "artikelgrp",
        .Cost = "ek1",
        .VAT = "mwst",
        .RetailPrice1 = "vk1",
        .RRP = "vk",
        .ArticleSpecialPriceValue = "vkw",
        .ArticleSpecialPriceStart = "vkw_start",
        .ArticleSpecialPriceStop = "vkw_ende",
        .Searchword = "suchbez"
    }

#End Region

    ''' <summary>
    ''' Prefixes for log lines.
    ''' </summary>
    Private Const info_tag As String = "[INFO] "
    Private Const error_tag As String = "[FEHLER] "

    Private Const order_extrafield_DeliveryService As String = "DeliveryService"

    ''' <summary>
    ''' Lock texts for articles. The first two are fixed strings, and the third is built from
    ''' COMED_TAG.
    ''' </summary>
    Private Shared txtLockedOld As Object = "Gelöscht durch ComedSync." 'LEGACY Support.. should not exist anymore in nordarel-titles
    Private Shared txtLockedOld2 As Object = "Gelöscht durch ComedSync"
    Private Shared txtLockedNew As Object = COMED_TAG & " Gesperrt."

    ''' <summary>
    ''' Co-med carrier number to carrier name. Several numbers share a name; for example, 1 and 10
    ''' both give "GLS Normalversand", and 2 and 20 both give "Trans-o-Flex".
    ''' </summary>
    Private Shared comedSpediteurNumbers As New Dictionary(Of Integer, String) From {
   {1, "GLS Normalversand"},
   {2, "Trans-o-Flex"},
   {10, "GLS Normalversand"},
   {11, "GLS Pharmaservice"},
   {12, "GLS Pharmaservice Plus"},
   {13, "GLS Delivery at Work"},
   {20, "Trans-o-Flex"},
   {21, "Trans-o-Flex Lieferung vor 8 Uhr"},
   {22, "Trans-o-Flex Lieferung vor 9 Uhr"},
   {23, "Trans-o-Flex Lieferung vor 10 Uhr"},
   {24, "Trans-o-Flex Lieferung vor 12 Uhr"},
   {25, "Trans-o-Flex Lieferung am nächsten Tag"}
}
    ''' <summary>
    ''' Length limit and date format for text written for the other system.
    ''' </summary>
    Private Const nordaRelMaxTextLength As Integer = 300
    Private Const nordaRelDateFormat As String = "dd.MM.yyyy HH:mm:ss"

    Private Const COMED_PREFIX As String = "CO"
    Private todo_cobezOhnepack
    Private Const CoBezOhnePack As Boolean = False
    ''' <summary>
    ''' Column width for article descriptions.
    ''' </summary>
    Private Const COLSIZE_ARTICLE_DESCRIPTION As Integer = 50

    Private Shared addPrefixToArticleNo As Boolean = True
    Public Shared Event SyncFinishedDisplayMessages As SyncFinishedDisplayMessagesEventHandler

    ''' <summary>
    ''' AddHandler subscribes to the shared closeClicked event once per constructed instance, so the
    ''' handler runs once for every instance created.
    ''' </summary>
    Public Sub New()

        AddHandler windowWaitScreen.closeClicked, AddressOf BaseSync.handleWaitScreenCloseEvent
    End Sub

    ''' <summary>
    ''' File name patterns per file type, used as wildcards when looking for files. Only auftrag.xml
    ''' is a fixed name, because it is written locally and not received.
    ''' </summary>
    Protected Overrides Property transferFilenames As Dictionary(Of ShopFileType, String) = New Dictionary(Of ShopFileType, String) From {
        {ShopFileType.ArticleReplacements, "atausch*.xml"},
        {ShopFileType.ArticleData, "artikel*.xml"},
        {ShopFileType.OrdersIncoming, "bestellung*.xml"},
        {ShopFileType.OrdersToSend, "auftrag.xml"},
        {ShopFileType.OrderReturnDropshipment, "aufrueck_d*.xml"},
        {ShopFileType.OrderReturnInhouse, "aufrueck_h*.xml"},
        {ShopFileType.OrderDeliveryDates, "aufrueck_LT*.xml"},
        {ShopFileType.StockData, "lager*.xml"}
    }

    ''' <summary>
    ''' Evaluated once per instance. In test mode every server path gets the "/_COMED_TEST" prefix;
    ''' for example, the upload folder becomes "/_COMED_TEST/empf/". Fields initialize in
    ''' declaration order, so this one must stay above the three folder fields that use it.
    ''' </summary>
    Private serverRootFolder As String = If(SYNC_TEST_MODE, "/_COMED_TEST", "")

    Private ReadOnly serverUploadFolder As String = serverRootFolder & "/empf/"
    Private ReadOnly serverDownloadFolder As String = serverRootFolder & "/send/"
    Private ReadOnly serverDownloadFolderOrders As String = serverRootFolder & "/bestellungen_von_comed_de/"

    ''' <summary>
    ''' Fixed when the instance is built. A new order creation writes over this same file instead of
    ''' adding a second one.
    ''' </summary>
    Private _auftragXMLPath As String = localUploadPath & "auftrag.xml" '<< Temporary upload file - must be overwritten if new call to [auftrag erstellen] is triggered

    Public ReadOnly Property auftragXMLPath() As String
        Get
            Return _auftragXMLPath
        End Get
    End Property

    ''' <summary>
    ''' Returns True only if all three steps succeed. Any failed step or denied permission is logged
    ''' once in the Catch, and the function returns False.
    ''' </summary>
    Public Function mnUebertragenAutoProcessing() As Boolean
        Try
            If Not ACLController.IsGranted(ACLOperation.ACLOperationType.write, aclResource.ToString(), RootNameSpace) Then
                Throw New UnauthorizedAccessException("Schreibzugriff (Bearbeiten) auf Co-Med Sync verweigert.")
            End If

            ' Called with its default arguments before the new order file is created.
            archiveFiles()

            logComedSync(BLANK)
            logComedSync("Co-Med Auto-Prozessierung gestartet")
            ' Each step reports failure as False. Turning that into an exception sends all
            ' failures through the single Catch, and the later steps are skipped.
            If Not auftrag_erstellen_thread() Then
                Throw New Exception("Ein Fehler ist während des Erstellens der Übertragungsdatei aufgetreten!")
            End If

            If Not downloadAndUploadComedFiles() Then
                Throw New Exception("Ein Fehler ist während der Übertragung der Dateien von/nach Co-Med aufgetreten!")
            End If

            If Not mnRueck_verarbeiten_process_all_received_files_thread() Then
                Throw New Exception("Ein Fehler ist während des Verarbeitens der Auftrags-Rückübertragungsdatei aufgetreten.")
            End If

            logComedSync("Co-Med -Auto-Prozessierung beendet.")
            logComedSync(BLANK)

            Return True
        Catch ex As Exception
            logError(ex, "CoMed Auto-Prozessierung fehlgeschlagen.")
        Finally
            ' Runs on the successful Return True as well, so the log is flushed on every path.
            flushSyncLogToFolder(SYNC_TARGET)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Guards against overwriting an order file that was never uploaded, then starts the background
    ''' creation job and returns that job's result.
    ''' </summary>
    Public Function mnAuftrag_erstellen() As Boolean

        Try
            If Not ACLController.IsGranted(ACLOperation.ACLOperationType.write, aclResource.ToString(), RootNameSpace) Then
                Throw New UnauthorizedAccessException("Schreibzugriff (Bearbeiten) auf Co-Med Sync verweigert.")
            End If
            logComedSync(BLANK)
            logComedSync("Beginne mit Auftrag-Erstellung..")
            ' Three cases follow. In test mode, Cancel aborts, and OK falls through to the
            ' overwrite message. Outside test mode the function always aborts with False, so the
            ' overwrite log is reached only in test mode.
            If My.Computer.FileSystem.FileExists(auftragXMLPath) Then
                Dim ifo As FileInfo = My.Computer.FileSystem.GetFileInfo(auftragXMLPath)

                If SYNC_TEST_MODE Then
                    If MessageBoxResult.Cancel = MessageBox.Show("Es existiert bereits eine nicht übertragene Auftragsdatei (auftrag.xml) vom " & ifo.CreationTime.ToString("dd.MM.yyyy, HH:mm") & " Uhr." & Environment.NewLine & "Datei überschreiben?", "CO-MED TESTMODUS", MessageBoxButton.OKCancel) Then
                        logComedSync("Abbruch wegen bereits vorhandener nicht übertragener Auftragsdatei (auftrag.xml) vom " & ifo.CreationTime.ToString("dd.MM.yyyy, HH:mm") & " Uhr.", True, True, True, False)
                        Return False
                    End If
                End If

                If Not SYNC_TEST_MODE Then
                    logComedSync("Es existiert eine nicht übertragenene Auftragsdatei (auftrag.xml) vom " & ifo.CreationTime.ToString("dd.MM.yyyy, HH:mm") & " Uhr, breche Auftrags-Erstellung ab.", True, True, True, False)
                    Return False
                End If

                logComedSync("Existierende nicht übertragene Auftragsdatei (auftrag.xml) von " & ifo.CreationTime.ToString("dd.MM.yyyy, HH:mm") & " Uhr wird überschrieben.")

            End If

            ' The result of the background job type Auftrag_Erstellen is returned unchanged.
            Return startProcess(BackgroundThreadType.Auftrag_Erstellen)
        Catch ex As Exception
            ' The text is written both to the sync log and to the error log.
            logComedSync("Ein Fehler ist während des Erstellens der Übertragungsdatei aufgetreten!" & ex.Message, True, True, False, True)
            LogError(ex, "Ein Fehler ist während des Erstellens der Übertragungsdatei aufgetreten!")
        Finally
            flushSyncLogToFolder(SYNC_TARGET)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Connects, uploads the pending auftrag.xml, downloads all XML files from the server's send
    ''' folder, and then disconnects. It returns True only when the whole sequence completes, and
    ''' for a nightly run only when at least one file was received.
    ''' </summary>
    Public Function downloadAndUploadComedFiles() As Boolean
        Try

            If Not ACLController.IsGranted(ACLOperation.ACLOperationType.write, aclResource.ToString(), RootNameSpace) Then
                Throw New UnauthorizedAccessException("Schreibzugriff (Bearbeiten) auf Co-Med Sync verweigert.")
            End If
            logComedSync(BLANK)
            logComedSync("Co-Med Datenübertragung gestartet")

            ' Clears earlier collected messages so the summary shown at the end covers only this
            ' run.
            clearTargetSyncCollectedMessages(SYNC_TARGET)

            'Verbindung/Anmeldung
            If String.IsNullOrEmpty(SystemOptionsManager.ComedServer) Then
                Throw New Exception("Co-Med Server Adresse in den Systemoptionen nicht gesetzt.")
            End If

            ' Credentials are checked before connect, so a missing configuration gets its own
            ' message instead of a generic connection failure.
            If Not ftpManager.checkCredentials(SYNC_TARGET) Then
                Throw New Exception("Verbindung zu Co-Med nicht möglich, Zugangsdaten nicht konfiguriert oder nicht korrekt.")
            End If

            If Not ftpManager.connect(SYNC_TARGET) Then
                Throw New Exception("Verbindung zu Co-Med fehlgeschlagen.")
            End If

            'Check default folders
            If Not ftpManager.checkExists(serverUploadFolder) Then
                Throw New Exception("Der Pfad " & serverUploadFolder & " existiert nicht auf dem Co-med Server.")
            End If

            If Not ftpManager.checkExists(serverDownloadFolder) Then
                Throw New Exception("Der Pfad " & serverDownloadFolder & " existiert nicht auf dem Co-med Server.")
            End If

            ' to avoid a double transfer of auftrag.xml file, check if there is a auftrag file inside the downloaded files..
            ' we cannot use ftpManager.checkExists, as comed does not name the files with a certain filename
            ' "auftrag (1).xml is possible, and I don't want to fetch comed's order numbers twice in a few minutes..
            ' .. ausserdem heißt die Datei wiedermal nicht auftrag.xml
            ' auftrag 0171420.xml
            ' auftrag_20171007.xml oder auftrag_607042.xml (Stand: 2019).



            'Continue to read down, we have to read the filenames anyways..  ' Daher versuch ich manchmal mehrere Dateiformate..


            Dim transmittedFileNames As List(Of String) = ftpManager.readFileNames(serverUploadFolder)

            If transmittedFileNames.Count = 0 Then
                logComedSync("Keine Dateien auf dem Co-med Server Pfad " & serverUploadFolder & " vorhanden.", True, True, False, isNightlyAutoSyncRunning)
            End If

            Dim transmittedAuftragsNames As New List(Of String)
            ' Matches by a case-insensitive substring because pending order files arrive under
            ' varying names, such as "auftrag_607042.xml". Any name containing "auftrag" counts.
            For Each fn As String In transmittedFileNames
                If fn.ToLower().Contains("auftrag") Then
                    transmittedAuftragsNames.Add(fn)
                End If
            Next
            Dim transmittedAuftrag As Boolean = False

            ' A pending order file on the server combined with a new local one aborts the run, so
            ' Co-med is not sent a second order file before it has processed the first. Without a
            ' local file this is only logged.
            If transmittedAuftragsNames.Count > 0 Then

                If My.Computer.FileSystem.FileExists(auftragXMLPath) Then

                    logComedSync("Letzte " & transferFilenames(ShopFileType.OrdersToSend) & " wurde von Co-Med noch nicht verarbeitet. Bitte versuchen Sie die Übertragung in 5 Min. zu wiederholen", True, True, False, True)

                    ' The Finally block still disconnects and flushes the log on this early
                    ' return.
                    Return False
                End If

                'wird auch in der rückmeldung kommen die standardmäßig mitkommt!
                logComedSync("Letzte " & transferFilenames(ShopFileType.OrdersToSend) & " wurde von Co-Med noch nicht verarbeitet.", True, True, False, True)
            End If

            ' In test mode the upload happens only after the user confirms; Cancel skips the
            ' upload and leaves transmittedAuftrag False. An upload that returns False throws, and
            ' the run fails.
            If My.Computer.FileSystem.FileExists(auftragXMLPath) Then
                If SYNC_TEST_MODE Then
                    If MessageBoxResult.Cancel = MessageBox.Show("Datei auftrag.xml WIRKLICH auf den Server " & SystemOptionsManager.ComedServer & " übertragen?", "CO-MED TESTMODUS", MessageBoxButton.OKCancel) Then
                        logDebug("Testmode - Skipping Upload..")
                    Else

                        If ftpManager.uploadFile(auftragXMLPath, serverUploadFolder, True, SYNC_TEST_MODE) Then
                            transmittedAuftrag = True
                        Else
                            Throw New Exception("Upload fehlgeschlagen")
                        End If

                    End If
                Else
                    If ftpManager.uploadFile(auftragXMLPath, serverUploadFolder, True, SYNC_TEST_MODE) Then
                        transmittedAuftrag = True
                    Else
                        Throw New Exception("Upload fehlgeschlagen")
                    End If
                End If

                ' Reached whenever a local auftrag.xml existed, including when the test-mode
                ' dialog skipped the upload.
                archiveFiles(, transferFilenames(ShopFileType.OrdersToSend))
            End If


            'migrate, and handle existing AufrueckD.xml file.. otherwise, when having created a new order, the aufrueckD from beacuse in the ftpManager.downloadFile, the file is appended to a file.LocalFilePath that stays in a local variable - we don't want to combine these two files
            If My.Computer.FileSystem.FileExists(localDownloadPath & "AUFRUECK.xml") AndAlso Not My.Computer.FileSystem.FileExists(localDownloadPath & "AUFRUECK_D.xml") Then
                logComedSync("Benenne " & localDownloadPath & "AUFRUECK.xml in AUFRUECK_D.xml um.")
                My.Computer.FileSystem.RenameFile(localDownloadPath & "AUFRUECK.xml", "AUFRUECK_D.xml")
            End If
            'End of migrate

            Dim receivedFiles As List(Of String) = ftpManager.readFileNames(serverDownloadFolder)

            Dim acceptedFiles As New List(Of String)

            logComedSync("Dateiliste empfangen: " & serverDownloadFolder)
            ' Only files with an .XML extension, in any letter case, are downloaded and counted as
            ' received. ZIP files are skipped quietly, and any other file is logged as skipped.
            For Each fnx In receivedFiles

                If System.IO.Path.GetExtension(fnx).ToUpper() = ".XML" Then
                    'Auw backup - ich kann die Zeilen nicht löschen, also kopier ma die Dateien erstmal bevor ichs append..


                    'to not append those orders to older ones

                    'lokale Dateien kopieren/backup falls die noch nicht auf den Server übertragen wurden
                    If My.Computer.FileSystem.FileExists(localDownloadPath & fnx) Then
                        Dim toFileName As String = Left(fnx, Len(fnx) - 4) & "_x" & IO.Path.GetExtension(fnx)

                        'Loop wenn schon eine Datei mit dem _x Suffix existiert
                        While My.Computer.FileSystem.FileExists(localDownloadPath & toFileName)
                            toFileName = Left(toFileName, Len(toFileName) - 4) & "x" & IO.Path.GetExtension(fnx)
                        End While

                        ' An exact, case-sensitive match on "lager.xml" deletes the old stock file
                        ' instead of keeping a backup copy.
                        If fnx = "lager.xml" Then 'solang die dateien nicht archiviert werden.. übrigens, das datum an dateien anfügen ists hilft bei supportanfragen
                            logDebug("Deleting existing older lager.xml.")
                            My.Computer.FileSystem.DeleteFile(localDownloadPath & fnx)
                        Else

                            logComedSync("- Benenne lokale Datei " & fnx & " in " & toFileName & " um.")
                            My.Computer.FileSystem.CopyFile(localDownloadPath & fnx, localDownloadPath & toFileName)
                            My.Computer.FileSystem.DeleteFile(localDownloadPath & fnx)
                        End If
                    End If


                    ' A single failed download ends the method with False. Files downloaded
                    ' earlier in the loop stay local and are not deleted on the server.
                    If Not ftpManager.downloadFile(serverDownloadFolder & fnx, localDownloadPath & fnx, fnx) Then

                        LogError(Nothing, "Failed downloading file " & serverDownloadFolder & fnx & " to " & fnx)
                        Return False
                    End If

                    acceptedFiles.Add(fnx)

                    logComedSync("- " & serverDownloadFolder & fnx & " empfangen")

                    ' A file is deleted on the server only after Dir confirms the local copy
                    ' exists, and never in test mode.
                    If Dir(localDownloadPath & fnx) <> "" Then
                        If Not SYNC_TEST_MODE Then
                            If ftpManager.deleteFileOnServer(serverDownloadFolder & fnx) Then
                                logDebug("- " & fnx & " auf Co-med-Server gelöscht")
                            Else
                                logError(Nothing, fnx & " - auf Co-med-Server konnte nicht gelöscht werden!")
                            End If
                        End If
                    Else
                        logComedSync("Konnte Datei " & fnx & " auf Co-med-Server nicht löschen, da sie nicht mehr vorhanden ist.")
                    End If


                    '- AUFRUEK.xml & AUFRUECK2.xml in .. ja wohin ?
                    If fnx.ToLower = "aufrueck.xml" OrElse fnx.ToLower = "aufrueck2.xml" OrElse fnx.ToLower = "aufrueck3.xml" Then
                        Dim toFileName As String = "AUFRUECK_D.xml"
                        ' If AUFRUECK_D.xml already exists, the newly downloaded file is copied to
                        ' the first free name, such as "AUFRUECK_D_x.xml" and then
                        ' "AUFRUECK_D_x_x.xml", and then deleted. The existing AUFRUECK_D.xml
                        ' stays, and the rename below is skipped.
                        If My.Computer.FileSystem.FileExists(localDownloadPath & fnx) AndAlso My.Computer.FileSystem.FileExists(localDownloadPath & toFileName) Then

                            toFileName = Left(toFileName, Len(toFileName) - 4) & "_x" & IO.Path.GetExtension(toFileName)
                            While My.Computer.FileSystem.FileExists(localDownloadPath & toFileName)
                                toFileName = Left(toFileName, Len(toFileName) - 4) & "_x" & IO.Path.GetExtension(toFileName)
                            End While
                            logComedSync("- Benenne vorhandene lokale Datei AUFRUECK_D.xml in " & toFileName & " um.")
                            My.Computer.FileSystem.CopyFile(localDownloadPath & fnx, localDownloadPath & toFileName)
                            My.Computer.FileSystem.DeleteFile(localDownloadPath & fnx)


                        End If

                        ' Otherwise the downloaded file takes the name AUFRUECK_D.xml.
                        If My.Computer.FileSystem.FileExists(localDownloadPath & fnx) Then
                            logDebug("- Renaming " & fnx & " ->  AUFRUECK_D.xml")
                            My.Computer.FileSystem.RenameFile(localDownloadPath & fnx, "AUFRUECK_D.xml")
                        End If
                    End If


                ElseIf System.IO.Path.GetExtension(fnx).ToUpper() = ".ZIP" Then      'zip files >> maybe get extracted by the sending server
                    logDebug("Skipping Zip-File " & fnx)
                Else
                    logComedSync("Überspringe Datei " & fnx & ": Ungültiges Dateiformat oder Datei defekt.", True, True, False, True)
                End If

            Next

            '____________________________ Zusammenfassung __________________________________
            logComedSync("Co-Med Übertragung " & Environment.NewLine & " - Gesendet: " & If(Not transmittedAuftrag, "Keine Datei", "Auftrag.xml zu Co-med übertragen.") & Environment.NewLine & " - Empfangen: " & If(acceptedFiles.Count = 0, "Keine Datei", String.Join(Environment.NewLine & " ", acceptedFiles)), True, True, False, True)

            ' A nightly run that received nothing is treated as a failure, so the whole
            ' auto-processing stops before the processing step.
            If isNightlyAutoSyncRunning AndAlso acceptedFiles.Count = 0 Then
                Throw New Exception("Datenimport nicht möglich - Keine Dateien empfangen.")
            End If


            Return True

        Catch ex As Exception
            ' The Catch tells this case apart only by the message text thrown above, so both texts
            ' must stay identical.
            If Not ex.Message.Contains("Datenimport nicht möglich - Keine Dateien empfangen.") Then
                logComedSync("Datenübertragung fehlgeschlagen. " & ex.Message, True, True, False, True)
                logError(ex, "Datenübertragung fehlgeschlagen.")
            Else
                logComedSync("Datenübertragung nicht durchgeführt. " & ex.Message, True, True, False, True)
                logError(ex, "Datenübertragung durchgeführt.")
            End If

        Finally
            ' Disconnects on every path, including the early returns. The finish event for
            ' displaying messages is raised only outside nightly runs.
            ftpManager.disconnect()
            flushSyncLogToFolder(SYNC_TARGET)
            If Not isNightlyAutoSyncRunning Then

                pleaseRaiseSyncFinishedDisplayMsgEvent(SYNC_TARGET, True)

            End If
        End Try


        Return False
    End Function

End Class
