' Moves order files from a remote FTP folder into a local folder, then turns each local XML order
' file into a Mandate with MandatePositions in the import database. downloadFiles fetches the
' files and importCustomShopMandatesToExternalHubDB reads them back. The two steps share only
' localDownloadPath and the "TA_*.xml" pattern from transferFilenames, so only downloaded files
' matching that pattern are imported. Both steps report through LogManager and the shared wait
' screen. Both return Nothing on failure and a count (possibly 0) otherwise.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization.Formatters
Imports RBControl
Imports RBControl.Configs
Imports RBControl.ACLs
Imports RBControl.DBs
Imports System.Threading
Imports System.Windows
Imports System.Xml

''' <summary>
''' Overrides the BaseSync hooks for one sync target. The configuration is supplied through
''' overridden properties: transfer token, log target, transmission path, ACL resource and file
''' pattern. The two overridden functions hold all of the target-specific download and import logic.
''' </summary>
Public Class HartmannSync

    Inherits BaseSync

    ''' <summary>
    ''' Passed to ExternalHubDB.transferSyncTags to build the prefix of every mandate's
    ''' internalDescription. The duplicate check in the import depends on that prefix staying stable
    ''' between runs.
    ''' </summary>
    Protected Overrides Property _TRANSFER_TOKEN As ExternalHubDB.TransferTokens = ExternalHubDB.TransferTokens.Hartmann

    Public Overrides Property SYNC_TARGET As LogManager.SyncTarget = LogManager.SyncTarget.Hartmann

    ''' <summary>
    ''' Read from SystemOptionsManager once, when the instance is constructed. A later change to the
    ''' option does not affect an existing instance.
    ''' </summary>
    Protected Overrides Property _transmissionPath As String = SystemOptionsManager.HartmannTransmissionPath
    Protected Overrides Property germanTargetName As String = "Hartmann"
    Protected Overrides Property aclResource As ACLResource.TagResource = ACLs.ACLResource.TagResource.hartmannsync

    Public Event SyncFinishedDisplayMessages(success As Boolean)

    ''' <summary>
    ''' Shared initializers run in textual order, so serverRootFolder is already set when
    ''' serverDownloadFolder is computed. With the empty root shown here, the download folder is
    ''' "/ORDERS/". Reassigning serverRootFolder later does not change serverDownloadFolder.
    ''' </summary>
    Private Shared serverRootFolder As String = ""
    ''' <summary>
    ''' Being empty and ReadOnly, this value keeps the upload-folder check in downloadFiles from
    ''' ever running.
    ''' </summary>
    Private Shared ReadOnly serverUploadFolder As String = ""
    Private Shared ReadOnly serverDownloadFolder As String = serverRootFolder & "/ORDERS/"

    ''' <summary>
    ''' Only OrdersIncoming has an entry here. The value is a wildcard used with
    ''' Directory.EnumerateFiles, so a renamed duplicate such as "TA_1x.xml" still matches and is
    ''' imported too.
    ''' </summary>
    Protected Overrides Property transferFilenames As New Dictionary(Of BaseSync.ShopFileType, String) From {
        {BaseSync.ShopFileType.OrdersIncoming, "TA_*.xml"}
        }

    ''' <summary>
    ''' Liest Shopaufträge im Shop aus und legt dieser in der Import-FTP Datenbank zur Übergabe an die Sage-Datenbank an.
    ''' </summary>
    Protected Overrides Function importCustomShopMandatesToExternalHubDB() As Integer?

        ' Anzahl Durchgänge (Steps) beim automatisierten Einlesen (GUI Fortschrittsanzeige)
        Dim maxSteps = 5
        ' Counts only mandates that were actually saved. Skipped duplicates, rejected orders and
        ' unsaved mandates are not included.
        Dim importCount As Integer = 0

        ' Meldung: Auftragsimport starten
        LogManager.logHartmannSync(BLANK)

        ' LogManager Eintragungen vorbereiten
        LogManager.logHartmannSync(germanTargetName & " Datei-Verarbeitung gestartet")

        ' Buttons und Menüs deaktivieren
        toggleDisableStuffDuringAutoProcessing(True)

        ' Any exception inside this block ends the whole run, including the files not yet
        ' processed, and leads to Return Nothing. Mandates saved before the exception stay saved.
        ' The Finally block re-enables the UI on every path, including the early Return 0.
        Try

            ' Anzahl verfügbarer Shop-Bestellungen validieren
            If (IO.Directory.EnumerateFiles(localDownloadPath, transferFilenames(ShopFileType.OrdersIncoming)).Any() = False) Then
                ' An empty folder returns 0 rather than Nothing, so a caller can tell "nothing to
                ' do" apart from a failure.
                LogManager.logHartmannSync("Keine Hartmann-Dateien zur Verarbeitung vorhanden in " & localDownloadPath, True, True, True)
                Return 0
            End If

            ' Prozentuale Anzeige
            waitScreen.updateProgressMinor(germanTargetName & " Datei-Verarbeitung gestartet", 0, maxSteps)

            ' Drives the minor progress bar and the "[n|total]" log prefix. It counts every
            ' dataset, including those later skipped.
            Dim shopImportCounter As Integer = 0
            Dim shopDatasets = getShopDatasets(BaseSync.ShopFileType.OrdersIncoming)

            If IsNothing(shopDatasets) Then
                ' A Nothing result from getShopDatasets is treated as a failure of the whole run.
                Return Nothing
            End If

            ' The remaining steps run once per order file. Skipped orders (Continue For) are never
            ' archived, so their files remain in localDownloadPath and are read again on the next
            ' run.
            For Each shopDataSet In shopDatasets

                ' Zähler für Shop-Bestellungen
                shopImportCounter += 1

                ' Prozentuale Anzeige
                waitScreen.updateProgressMinor(germanTargetName & " Verarbeitung Shopauftrag " & shopImportCounter, shopImportCounter, shopDatasets.Count)

                ' A single unreadable file throws and stops the loop for all later files. It does
                ' not skip only that file.
                If IsNothing(shopDataSet) OrElse shopDataSet.Tables.Count = 0 Then
                    Throw New Exception("XML-Datei einlesen fehlgeschlagen oder keine Datei vorhanden!")
                End If

                ' Fehlerprüfung der XML Datei. Beispiel: "TA_200000001_1.xml"

                'Tabellen Inhalt der Datei prüfen
                For Each tableName In {"Order",
                                       "OrderHeader",
                                       "BuyerParty",
                                       "PartnerID",
                                       "OrderLine",
                                       "LineNumber",
                                       "AdditionalIdentification"}
                    ' The first missing table aborts the run with its name in the message. Data
                    ' from optional tables such as OrderOptions is checked separately further
                    ' down.
                    If Not shopDataSet.Tables.Contains(tableName) Then
                        Throw New Exception("XML-Datei einlesen fehlgeschlagen: Die Tabelle '" & tableName & "' ist nicht vorhanden.")
                    End If
                Next

                ' Einlesen Import-Bestellnummer aus XML-Datei
                Dim importDocName As String = shopDataSet.Tables("ReferencedOrder").Rows(0)("BuyerOrderNumber") 'Import-Bestellnummer

                ' Prüfung, ob Import bereits in FTP Datenbank übertragen wurde anhand interner Beschreibung
                Dim newMandateInternalName As String = ExternalHubDB.transferSyncTags(_TRANSFER_TOKEN) & " " & importDocName

                ' IMPORTANT: using SQL wildcards
                If ObjectCreationManager.ExecuteCommandAndReturnIDs("SELECT MandateID FROM Mandate WHERE internalDescription = '" & newMandateInternalName.Replace("'", "''") & "' OR  internalDescription LIKE '%" & newMandateInternalName.Replace("'", "''").Replace("[", "[[").Replace("]", "]]") & "%'", Configs.ExternalHubConfig.RootNameSpace, IsolationLevel.ReadUncommitted).Count > 0 Then
                    ' The query matches either the exact internalDescription or any description
                    ' containing it, with single quotes doubled and brackets doubled. The
                    ' containment match is what still finds mandates whose description later
                    ' gained a "hint | " prefix. For example, "hint | TAG 123" is found when the
                    ' name is "TAG 123".
                    LogManager.logHartmannSync("Hartmann Auftrag " & importDocName & " wurde bereits in die Import-Datenbank übertragen und wird daher übersprungen und archiviert.", True, True, , True)
                    ' Duplicates are archived just like successfully saved orders. This moves them
                    ' out of the import folder so they are not reported again.
                    archiveFiles(1, shopDataSet.DataSetName)
                    Continue For
                Else
                    ' Reports the position count of the raw OrderLine table. Positions may still
                    ' be dropped further down.
                    LogManager.logHartmannSync("[" & shopImportCounter & "|" & shopDatasets.Count & "] Bearbeite Bestellung '" & importDocName &
                                               " mit " & shopDataSet.Tables("OrderLine").Rows.Count & " Positionen..")
                End If

                ' Dranolor Kunden- und Lieferanschrift laden
                Dim customerID As String = ""
                ' Both IDs are taken from the PartnerID table only when exactly one row of the
                ' matching type exists. Zero or several rows leave the ID empty, which the
                ' fallbacks below handle.
                Dim deliveryCustomerID As String = ""

                ' With an empty PartnerID table, both IDs stay "". This sends the order to the
                ' manual customer prompt below.
                If shopDataSet.Tables("PartnerID").Rows.Count > 0 Then

                    ' Select uses DataTable filter syntax, so "type" must be a column of
                    ' PartnerID.
                    Dim customerRows = shopDataSet.Tables("PartnerID").Select("type = 'Customer'")

                    If customerRows.Count = 1 Then
                        customerID = customerRows(0).Item("PartnerID_Text").ToString()
                    End If

                    Dim deliveryCustomerRows = shopDataSet.Tables("PartnerID").Select("type = 'Distributor'")

                    If deliveryCustomerRows.Count = 1 Then
                        deliveryCustomerID = deliveryCustomerRows(0).Item("PartnerID_Text").ToString()
                    End If

                End If

                ' Einlesen Kundennummer aus XML-Datei

                If String.IsNullOrEmpty(customerID) OrElse CDbl(customerID) <= 0 Then

                    ' Correct Error handling for TA_200000837.xml
                    If shopDataSet.Tables("BuyerParty").Rows.Count > 0 Then
                        ' Covers only the prompt. If PartnerName1, PartnerCity or
                        ' PartnerCountryCode is missing, the exception is logged and processing
                        ' continues with an empty customerID, which the check after the customer
                        ' lookup then rejects. A non-numeric customer text from the file makes the
                        ' preceding CDbl throw, which ends the whole run through the outer Catch.
                        Try
                            Dim buyerPartyRow = shopDataSet.Tables("BuyerParty").Rows(0)

                            ' Optional columns are tested with Columns.Contains, while
                            ' PartnerName1 and PartnerCity are required. Example: "Name1 Name2", a
                            ' line break, "Street 5", a line break, "12345 City".
                            Dim buyerParty As String = buyerPartyRow("PartnerName1") & " " &
                                    If(buyerPartyRow.Table.Columns.Contains("PartnerName2"), buyerPartyRow("PartnerName2"), "") & Environment.NewLine &
                                    If(buyerPartyRow.Table.Columns.Contains("PartnerStreet"), buyerPartyRow("PartnerStreet"), "") & " " &
                                    If(buyerPartyRow.Table.Columns.Contains("PartnerHouseNo"), buyerPartyRow("PartnerHouseNo"), "") & Environment.NewLine &
                                    If(buyerPartyRow.Table.Columns.Contains("PartnerPostalCode"), buyerPartyRow("PartnerPostalCode"), "") & " " & buyerPartyRow("PartnerCity")

                            ' The country code is appended only for non-"DE" buyers, for example
                            ' ", AT", so domestic addresses stay three lines long.
                            If Not buyerPartyRow("PartnerCountryCode").ToString().Equals("DE") Then
                                buyerParty &= ", " & buyerPartyRow("PartnerCountryCode")
                            End If

                            Dim msgPrefix = "Import-Auftrag " & importDocName & ": Kundennummer nicht gesetzt. "
                            LogManager.logHartmannSync(msgPrefix & " Frage Benutzer nach Kunden-Nr. für: " & Environment.NewLine & buyerParty)

                            ' InputBox returns an empty string when the user cancels, so Cancel
                            ' ends up in the skip branch below.
                            Dim suppliedCustomerId As String = InputBox("Kunden-Nr. für Bestellung " & importDocName & " an " & Environment.NewLine & buyerParty,
                                                                        "Kunden-Nummer angeben")

                            ' Empty or non-numeric input skips this order without archiving its
                            ' file, so the prompt appears again on the next run.
                            If Not String.IsNullOrEmpty(suppliedCustomerId) AndAlso IsNumeric(suppliedCustomerId) Then
                                customerID = suppliedCustomerId
                            Else
                                LogManager.logHartmannSync(msgPrefix & "Auftrag kann nicht erstellt werden, keine Kunden-Nr. angegeben.", True, True, , True)
                                Continue For
                            End If
                        Catch ex As Exception
                            LogManager.logError(ex, "Benutzernachfrage nach Kunden-Nr. fehlgeschlagen.")
                        End Try
                    End If

                End If

                ' Sometimes nonsense is imported as deliveryCustomer
                If Not String.IsNullOrEmpty(deliveryCustomerID) AndAlso deliveryCustomerID.Length >= 7 Then
                    ' Any delivery ID of seven or more characters, for example "1234567", is
                    ' replaced by the order customer's ID.
                    LogManager.logDebug("- DeliveryCustomer " & deliveryCustomerID & " is a too large number, using customerID " & customerID & " instead.")
                    deliveryCustomerID = customerID
                ElseIf String.IsNullOrWhiteSpace(deliveryCustomerID) OrElse Not IsNumeric(deliveryCustomerID) Then
                    ' After this branch, deliveryCustomerID is either customerID or a numeric
                    ' string shorter than seven characters.
                    LogManager.logDebug("- DeliveryCustomer " & deliveryCustomerID & " is empty or invalid, using customerID " & customerID & " instead.")
                    deliveryCustomerID = customerID
                End If

                ' Read "lieferhinweis" and use it as internalDescriptionPrefix

                If shopDataSet.Tables.Contains("OrderOptions") AndAlso shopDataSet.Tables("OrderOptions").Rows.Count > 0 AndAlso shopDataSet.Tables("OrderOptions").Columns.Contains("Lieferhinweis") Then
                    ' The hint becomes a prefix, giving "hint | <tag> <order number>". The
                    ' containment match in the duplicate query is what keeps such prefixed orders
                    ' detectable.
                    Dim lieferhinweis As String = shopDataSet.Tables("OrderOptions").Rows(0).Item("Lieferhinweis")
                    If Not String.IsNullOrEmpty(lieferhinweis) Then
                        newMandateInternalName = lieferhinweis & " | " & newMandateInternalName
                        LogManager.logDebug("- InternalDescription set to: " & newMandateInternalName)
                    End If
                End If

                ' Logged before the customer lookups, so the log shows the IDs even when the order
                ' is rejected next.
                LogManager.logHartmannSync(" Bearbeite Auftrag an Kunde: " & customerID & ", Lieferkunde: " & deliveryCustomerID)

                ' Kunde aus Dranolor NG DB lesen
                Dim orderCustomer As Customer = DirectCast(ObjectCreationManager.getObjectByID(If(String.IsNullOrEmpty(customerID), 0, CInt(customerID)), GetType(Customer), RootNameSpace), Customer)

                ' An empty customerID is looked up as ID 0 and rejected here. This check must come
                ' before the CInt(deliveryCustomerID) lookup, because after the fallback above an
                ' empty customerID can leave deliveryCustomerID empty as well.
                If IsNothing(orderCustomer) OrElse String.IsNullOrEmpty(customerID) OrElse CDbl(customerID) <= 0 Then
                    LogManager.logHartmannSync("Hartmann Auftrag " & importDocName & ": Kunde '" & customerID & "' aus Bestellung nicht bekannt, Auftrag kann nicht erstellt werden.", True, True, , True)
                    Continue For
                End If

                ' Dranolor NG Lieferanschrift laden
                Dim deliveryCustomer As Customer = DirectCast(ObjectCreationManager.getObjectByID(CInt(deliveryCustomerID), GetType(Customer), RootNameSpace), Customer)

                ' Unlike an unknown order customer, an unknown delivery customer does not reject
                ' the order. Delivery falls back to the order customer.
                If IsNothing(deliveryCustomer) OrElse CDbl(deliveryCustomerID) <= 0 Then
                    LogManager.logHartmannSync("Hartmann Auftrag " & importDocName & ": Lieferkunde '" & deliveryCustomerID & "' aus Bestellung nicht bekannt, Auftrag wird an Kunde " & customerID & " geliefert.", True, True, , True)
                    deliveryCustomer = orderCustomer
                End If

                ' Auftrag in Import-Datenbank vorbereiten
                Dim newMandate As New Mandate()
                ' The mandate is opened for editing before any property is set. Its RootNameSpace
                ' is switched to the import database, while customers and articles are read from
                ' the Dranolor NG namespaces.
                newMandate.BeginEdit(newMandate)
                newMandate.RootNameSpace = ExternalHubConfig.RootNameSpace

                ' Neuen Auftrag in Import-Datenbank anlegen
                newMandate.internalDescription = newMandateInternalName
                ' The IDs come from the loaded Customer objects rather than from the raw strings.
                ' This ensures only customers that exist are stored.
                newMandate.customerID = orderCustomer.customerID
                newMandate.deliveryCustomerID = deliveryCustomer.customerID
                ' Prefix shared by all log lines of this order and its positions.
                Dim logID As String = "[Auftrag " & importDocName & " an Kunde '" & orderCustomer.customerID & "'] "

                ' Auftragspositionen Durchlaufen und ggf. Artikel Artikel anlegen
                For Each salesOrderPositionRow As DataRow In shopDataSet.Tables("OrderLine").Rows

                    ' Log-Meldung für Positionen generieren
                    Dim logPositionID As String = logID & "Position " & salesOrderPositionRow("OrderLine_Id") & ": "

                    ' Bestellte Dranolor-Artikelnummer auslesen
                    Dim suchDranolorArtikelnummer As String = "OrderLine_Id = '" & salesOrderPositionRow("OrderLine_Id") & "' And type = 'Customer'"
                    ' Only the row of type 'Customer' for this OrderLine_Id carries the Dranolor
                    ' article number. Exactly one such row is required, otherwise the position is
                    ' skipped.
                    Dim sucheRows As DataRow() = shopDataSet.Tables("AdditionalIdentification").[Select](suchDranolorArtikelnummer)

                    ' Artikelnummer kann eindeutig aus Bestellung bestimmt werden (erste gefundene Artikelnummer)
                    If sucheRows.Count = 1 Then

                        ' Prüfung
                        If String.IsNullOrEmpty(sucheRows(0).Item("AdditionalIdentification_Text")) Then
                            ' An empty article number skips only this position. The mandate
                            ' continues with the other lines.
                            LogManager.logHartmannSync(logPositionID & "Keine Dranolor-Artikelnr. angegeben für '" & salesOrderPositionRow("Description") & "', überspringe Position (Menge: " & salesOrderPositionRow("quantity") & ").", True, True, , True)
                            Continue For
                        End If

                        ' Artikel aus Dranolor NG auslesen
                        Dim articles As List(Of [Article]) = ObjectCreationManager.getListByFilter("ArticleNo = '" & CStr(sucheRows(0).Item("AdditionalIdentification_Text")).Replace("'", "''") & "' ", GetType([Article]), DranolorNGConfig.RootNameSpace).Cast(Of [Article])().ToList

                        ' Article must be deliverable
                        Dim articlesDeliverable As List(Of [Article]) = articles.FindAll(Function(x) Not x.isDeletedState OrElse Not IsNothing(x.successorArticle))

                        ' The count logged here is the unfiltered one. Example: two matches, one
                        ' deleted without a successor, leave one deliverable article.
                        LogManager.logDebug(articles.Count & " matching articles found.")

                        ' Artikel im Shop muss in Dranolor vorhanden sein
                        If articles.Count = 0 Then
                            ' No article with this number exists, so the position is skipped.
                            LogManager.logHartmannSync(logPositionID & "Artikelnr. = '" & sucheRows(0).Item("AdditionalIdentification_Text") & "' - '" & salesOrderPositionRow("Description") & "' in Dranolor nicht vorhanden, überspringe Position (Menge: " & salesOrderPositionRow("quantity") & ").", True, True, , True)
                            Continue For
                        ElseIf articlesDeliverable.Count = 0 Then
                            ' Unlike the zero-match case, this branch does not skip. The position
                            ' continues with the unfiltered list, and the articleProp and Error
                            ' checks after the article is assigned decide whether it is kept.
                            LogManager.logHartmannSync(logPositionID & "Artikelnr. = '" & sucheRows(0).Item("AdditionalIdentification_Text") & "' - '" & salesOrderPositionRow("Description") & "' Alle gefunden Artikel in Dranolor gesperrt (Menge: " & salesOrderPositionRow("quantity") & ").", True, True, , True)
                        Else
                            ' Deleted articles that have a successorArticle stay in the list. Only
                            ' deleted articles without a successor are dropped.
                            articles = articlesDeliverable
                            LogManager.logDebug(articles.Count & " matching articles remaining that are not locked or locked + have successorArticle.")
                        End If

                        ' The position is opened as a nested edit of the mandate and shares its
                        ' import namespace. The mandate is assigned before the article.
                        Dim newPosition As New MandatePosition()
                        newPosition.BeginNestedEdit(newMandate, mustloadNewInstance:=False)
                        newPosition.RootNameSpace = newMandate.RootNameSpace
                        newPosition.mandate = newMandate
                        ' When several articles match, the first one returned by getListByFilter
                        ' is used.
                        newPosition.article(False) = articles.First

                        ' Article validieren
                        If IsNothing(newPosition.articleProp) Then
                            ' The article setter may refuse the article. In that case articleProp
                            ' stays Nothing and the position is not added.
                            LogManager.logHartmannSync(logPositionID & "Artikelnr. = '" & sucheRows(0).Item("AdditionalIdentification_Text") & "'  (" & articles.First.translatedFullDocumentName & ") konnte nicht gesetzt werden (Artikel nicht vorhanden oder gesperrt), überspringe Position (Menge: " & salesOrderPositionRow("quantity") & ").", True, True, , True)
                            Continue For
                        ElseIf Not String.IsNullOrEmpty(newPosition.Error) Then
                            ' Any validation message on the position rejects it, and the message
                            ' is written to the log.
                            LogManager.logHartmannSync(logPositionID & "Artikelnr. = '" & sucheRows(0).Item("AdditionalIdentification_Text") & "'  (" & articles.First.translatedFullDocumentName & ") konnte nicht gesetzt werden, überspringe Position (Menge: " & salesOrderPositionRow("quantity") & "),da diese Fehler enthält: " & newPosition.Error, True, True, , True)
                            Continue For
                        End If

                        ' quantity from the file must convert to Decimal. A failed conversion
                        ' throws and ends the whole run.
                        newPosition.amount = CDec(salesOrderPositionRow("quantity"))
                        ' Every imported position gets the system-wide default drop-shipment
                        ' setting. Nothing from the file affects it.
                        newPosition.dropShipment = SystemOptionsManager.DefaultDropShipment

                        ' Positions without a mandatePositionMed object skip the SSB handling
                        ' entirely.
                        If Not IsNothing(newPosition.mandatePositionMed) Then

                            ' Open for Edit.
                            If Not newPosition.mandatePositionMed.editMode Then
                                ' Only opened when not already in edit mode, so an existing edit
                                ' session is not started twice. Changes are pushed to the
                                ' top-level edited object.
                                newPosition.mandatePositionMed.BeginNestedEdit(newPosition.editedByObject, mustloadNewInstance:=False, pushChangesOnTopLevel:=True)
                            End If

                            newPosition.mandatePositionMed.RootNameSpace = newPosition.RootNameSpace

                            ' Lies Sprechstundenbedarf Ja/Nein aus und speicher im Mandat
                            Try
                                ' medicalSupply becomes True only when exactly one SSB row with
                                ' text '1' exists for this line. No SSB row, a '0' row or
                                ' duplicate rows all give False.
                                Dim suchIsSSB As String = "OrderLine_Id = '" & salesOrderPositionRow("OrderLine_Id") & "' AND type = 'SSB' AND AdditionalIdentification_Text = '1' "
                                LogManager.logDebug(" .. reading orderlineID: " & salesOrderPositionRow("OrderLine_Id") & "(" & logPositionID & "), SELECT: " & suchIsSSB)
                                Dim sucheSSBRows As DataRow() = shopDataSet.Tables("AdditionalIdentification").[Select](suchIsSSB)

                                ' This value is from the file and may be overwritten just below by
                                ' the article's setting.
                                newPosition.mandatePositionMed.medicalSupply = sucheSSBRows.Count = 1

                                ' Logs the value taken from the file, before any comparison with
                                ' the article.
                                LogManager.logDebug(" .. Hartmmann medicalsupply is: " & newPosition.mandatePositionMed.medicalSupply.ToString())

                                ' Warnung, falls SSB nicht mit Dranolor übereinstimmt
                                If newPosition.mandatePositionMed.medicalSupply <> newPosition.articleProp.articleMed.medicalSupply Then
                                    ' The Dranolor article's SSB value always wins. The Hartmann
                                    ' value only triggers the warning.
                                    newPosition.mandatePositionMed.medicalSupply = newPosition.articleProp.articleMed.medicalSupply
                                    ' Logged as a warning so the difference stays visible even
                                    ' though the article's value is kept.
                                    LogManager.logHartmannSync(logPositionID & newPosition.articleProp.translatedFullDocumentName & " - SSB von Hartmann abweichend zu Dranolor, Dranolor-SSB (" & If(newPosition.mandatePositionMed.medicalSupply = True, "Ja", "Nein") & ") wird gesetzt.", True, True, , True)
                                End If
                            Catch ex As Exception
                                ' A failure here only logs. The position is still added with
                                ' whatever medicalSupply value was set before the exception.
                                LogManager.logError(ex, logPositionID & "Information Sprechstundenbedarf Ja/Nein konnte nicht gelesen werden.")
                            End Try

                        End If

                        ' Counting is done before and after adding, so position numbers stay
                        ' consecutive.
                        newMandate.recountPositions(False)
                        newMandate.addPositionItem(newPosition)
                        newMandate.recountPositions(False)
                        ' If position is still unset after the recount, it falls back to the list
                        ' count. For example, the third added position gets 3.
                        If IsNothing(newPosition.position) Then
                            newPosition.position = newMandate.mandatePositions.Count
                        End If

                    Else    ' keine Kunden-Artikelnummer angegeben
                        ' Reached when a line has zero or several Customer-type article rows. Both
                        ' cases skip the position.
                        LogManager.logHartmannSync(logPositionID & "Keine Kunden-Artikelnr.-Zusatzdaten angegeben für '" & salesOrderPositionRow("Description") & "', überspringe Position.", True, True, , True)
                        Continue For
                    End If

                Next

                ' Auftrag muss mindestens eine Position haben
                If newMandate.positions.Count > 0 Then
                    ' speichere Mandat in Hartmann NG Importauftragsdb (aber ohne Mandate Uploads, unter Umständen auch ohne Adress- und Artikeldaten)
                    LogManager.logHartmannSync(logID & "Speichere Auftrag mit " & newMandate.mandatePositions.Count & " Positionen in Importdatenbank..")
                    ' Only a successful save counts and archives the file. A failed save leaves
                    ' the file in place for the next run.
                    If newMandate.Save > 0 Then
                        importCount += 1
                        ' Archiviere übertragene XML Datei
                        archiveFiles(1, shopDataSet.DataSetName)
                    Else
                        ' The mandate is not cancelled here, only logged. The loop continues with
                        ' the next file.
                        LogManager.logHartmannSync(logID & "Auftrag speichern fehlgeschlagen.", True, True, , True)
                    End If
                Else
                    ' Keine Bestellpositionen vorhanden
                    LogManager.logHartmannSync(logID & "Auftrag hat keine Positionen, wird nicht in Importdatenbank angelegt.", True, True, , True)
                    ' The empty mandate's edit is cancelled and its file is not archived, so the
                    ' same order is retried on the next run.
                    newMandate.CancelEdit(newMandate)
                End If

            Next

            ' Reports saved mandates only, not the number of files read.
            LogManager.logHartmannSync(importCount & " Aufträge wurden in Importdatenbank gespeichert.", True, True, , True)
            Return importCount

        Catch ex As Exception
            ' The message goes both to the sync log and to the error log. Execution then falls
            ' through to Return Nothing.
            LogManager.logHartmannSync(germanTargetName & " Datei-Verarbeitung fehlgeschlagen: " & Environment.NewLine & ex.Message, True, True, , True)
            LogManager.logError(ex, germanTargetName & " Datei-Verarbeitung fehlgeschlagen", True, True)

        Finally
            ' Runs on every exit path, including the early returns, so buttons and menus are never
            ' left disabled.
            toggleDisableStuffDuringAutoProcessing(False)
            ' The wait screen is closed only when one exists.
            If Not IsNothing(_waitScreen) Then
                _waitScreen.closeWaitScreen()
            End If

        End Try

        ' Reached only after an exception; Nothing marks the run as failed for the caller.
        Return Nothing

    End Function

    ''' <summary>
    ''' Downloads every .xml and .zip file from serverDownloadFolder into localDownloadPath. Each
    ''' file is deleted on the server once its local copy exists, except in test mode. The fileType
    ''' argument is not used by this code.
    ''' </summary>
    Protected Overrides Function downloadFiles(fileType As ShopFileType) As Integer?

        ' Collects the names of downloaded files. They are used for progress, the summary log and
        ' the return value.
        Dim newFilenames As New List(Of String)

        Try
            ' Prüfen, ob Hartmann deaktiviert ist
            If Not SystemOptionsManager.HartmannModuleEnabled Then
                ' Thrown exceptions go to the Catch block, which logs them and raises
                ' SyncFinishedDisplayMessages(False).
                Throw New Exception("Der Hartmann-Abgleich ist nicht aktiviert.")
            End If

            ' Berechtigungsprüfung Datenübertragung Hartmann (auch als autom. Abgleich)
            If Not ACLControl.ACLController.IsGranted(ACLOperation.ACLOperationType.bearbeiten, aclResource.ToString, RootNameSpace) Then
                ' Requires edit permission on this target's ACL resource, also for automatic runs.
                Throw New UnauthorizedAccessException("Schreibzugriff (Bearbeiten) auf " & germanTargetName & "-Sync verweigert.")
            End If

            LogManager.logToTargetSync(SYNC_TARGET, BLANK)
            LogManager.logToTargetSync(SYNC_TARGET, germanTargetName & " Datenübertragung gestartet")
            ' Collected messages are cleared here so that the flush in Finally writes this run's
            ' messages.
            LogManager.clearTargetSyncCollectedMessages(SYNC_TARGET)

            ' Wichtig, dass keine Daten überschrieben/gelöscht werden, solange Dev auf Prod arbeitet!
            If SYNC_TEST_MODE AndAlso MessageBoxResult.No = MessageBox.Show("TESTMODUS: Mit FTP-Server '" & SystemOptionsManager.HartmannServer & "' verbinden?", "Testmodus", MessageBoxButton.YesNo) Then
                ' Declining in test mode returns 0 before any connection is made. Finally still
                ' calls disconnect and flushes the log.
                Return 0
            End If

            ' The major progress bar has a single step for the whole download.
            waitScreen.updateProgressMajor(germanTargetName & " Dateien werden von FTP-Server abgerufen..", 0, 1)

            '### Testverbindung

            If String.IsNullOrEmpty(SystemOptionsManager.HartmannServer) Then
                ' An empty server address aborts before the credentials are checked.
                Throw New Exception(germanTargetName & " Server Adresse in den Systemoptionen nicht gesetzt.")
            End If

            ' Prüfung, ob Server und Zugangsdaten gesetzt sind
            If Not ftpManager.checkCredentials(SYNC_TARGET) Then
                ' Credentials are checked before connect, so misconfiguration gives a clearer
                ' message than a failed connection.
                Throw New Exception("Verbindung zu " & germanTargetName & "-Server nicht möglich, " &
                        "Zugangsdaten nicht konfiguriert oder nicht korrekt.")
            End If

            ' FTP-Verbindung aufbau
            If Not ftpManager.connect(SYNC_TARGET) Then
                ' A failed connection aborts the download through the Catch block.
                Throw New Exception("Verbindung zu " & germanTargetName & "-Server fehlgeschlagen.")
            End If

            ' Prüfe, ob Downloadpfad existiert
            If Not ftpManager.checkExists(serverDownloadFolder) Then
                ' serverDownloadFolder must exist on the server.
                Throw New Exception("Der Pfad " & serverDownloadFolder & " existiert nicht auf dem " & germanTargetName & "-Server.")
            End If

            ' Prüfe, ob Testserver verbunden wird.
            If RBControl.SystemOptionsManager.HartmannServer.ToLower().Contains("test") AndAlso Not SYNC_TEST_MODE AndAlso MessageBoxResult.Cancel = MessageBox.Show("Der " & germanTargetName & "-Abgleich greift momentan auf ein Testsystem zu, sind Sie sicher, dass Sie die Daten einspielen möchten?", "Mit Testserver verbinden", MessageBoxButton.OKCancel) Then
                ' A server name containing "test" in any letter case triggers a confirmation
                ' outside test mode. Cancel returns Nothing without raising
                ' SyncFinishedDisplayMessages.
                Return Nothing
            End If

            ' UPLOAD FTP Folder

            ' #### prüfen, ob Artikeldateien übertragen wurden, obwohl Zugriff gar nicht freigegeben ist.
            If serverUploadFolder <> "" Then
                ' A missing upload path is only logged as debug information and is not treated as
                ' an error.
                If Not ftpManager.checkExists(serverUploadFolder) Then
                    LogManager.logDebug("Der Pfad " & serverUploadFolder & " existiert nicht auf dem " & germanTargetName & "-Server.")
                ElseIf ftpManager.readFileNames(serverUploadFolder).Count = 0 Then
                    ' An empty upload folder is reported but does not stop the download.
                    LogManager.logToTargetSync(SYNC_TARGET, "Keine Dateien auf dem " & germanTargetName & " Server Pfad " & serverUploadFolder & " vorhanden.", True, True, , True)
                End If
            End If

            ' DOWNLOAD

            Dim remoteFiles = ftpManager.readFileNames(serverDownloadFolder)

            ' The file list is read in full before anything is downloaded.
            LogManager.logToTargetSync(SYNC_TARGET, "Dateiliste empfangen: " & serverDownloadFolder)
            ' The progress maximum includes files that are later skipped, so the bar may not reach
            ' its end.
            waitScreen.updateProgressMinor(germanTargetName & " Dateien werden heruntergeladen..", 0, remoteFiles.Count)

            ' Dateien auf dem Server kopieren
            For Each filenameServer As String In remoteFiles

                ' Progress advances only for files actually downloaded.
                waitScreen.updateProgressMinor(germanTargetName & " Dateien werden heruntergeladen..", newFilenames.Count, remoteFiles.Count)

                ' Dranolor akzeptiert nur Downloads vom Typ .XML,
                If Path.GetExtension(filenameServer).ToUpper() <> ".XML" AndAlso Path.GetExtension(filenameServer).ToUpper() <> ".ZIP" Then
                    ' The extension check is case-insensitive and accepts both .XML and .ZIP. Only
                    ' .xml files match the import pattern.
                    LogManager.logToTargetSync(SYNC_TARGET, "Überspringe Datei " & filenameServer & ": Ungültiges Dateiformat oder Datei defekt.", True, True, , True)
                    Continue For
                End If

                ' vorhandene lokale Datei umbenennen
                If (My.Computer.FileSystem.FileExists(localDownloadPath & filenameServer)) Then

                    ' neuen Dateinamen generieren
                    Dim filenameServerMoved As String = Left(filenameServer, Len(filenameServer) - 4) & "x" & Path.GetExtension(filenameServer)
                    ' Left(..., Len - 4) removes the four-character extension, which holds for
                    ' both accepted types. Example: "TA_1.xml" becomes "TA_1x.xml", then
                    ' "TA_1xx.xml" if that name is also taken.
                    While My.Computer.FileSystem.FileExists(localDownloadPath & filenameServerMoved)
                        filenameServerMoved = Left(filenameServerMoved, Len(filenameServerMoved) - 4) & "x" & Path.GetExtension(filenameServer)
                    End While

                    ' lokale Datei kopieren und löschen
                    LogManager.logToTargetSync(SYNC_TARGET, "- Benenne lokale Datei " & filenameServer & " in " & filenameServerMoved & " um.")
                    ' Copy then delete keeps the older local file under its new name, so the
                    ' download below does not overwrite it.
                    My.Computer.FileSystem.CopyFile(localDownloadPath & filenameServer, localDownloadPath & filenameServerMoved)
                    My.Computer.FileSystem.DeleteFile(localDownloadPath & filenameServer)
                End If

                ' Datei herunterladen
                If Not ftpManager.downloadFile(serverDownloadFolder & filenameServer, localDownloadPath & filenameServer, filenameServer, True) Then
                    ' A failed download aborts the remaining files. Files already downloaded stay
                    ' local and have already been deleted on the server.
                    Throw New Exception("Failed downloading file " & serverDownloadFolder & filenameServer & " to " & filenameServer)
                End If
                ' Recorded before the server deletion, so a failed deletion still counts as a
                ' received file.
                newFilenames.Add(filenameServer)
                LogManager.logToTargetSync(SYNC_TARGET, "- " & serverDownloadFolder & filenameServer & " empfangen")
                ' Dir returns an empty string when the local file is missing. The server copy is
                ' deleted only when a local copy exists.
                If Dir(localDownloadPath & filenameServer) <> "" Then
                    If Not SYNC_TEST_MODE AndAlso Not ftpManager.deleteFileOnServer(serverDownloadFolder & filenameServer) Then
                        ' Test mode leaves server files untouched. A failed deletion is logged but
                        ' does not stop the loop.
                        LogManager.logError(Nothing, filenameServer & " - auf " & germanTargetName & "-Server konnte nicht gelöscht werden!")
                    End If
                Else
                    ' The local file was not found after the download, so the server copy is not
                    ' deleted.
                    LogManager.logToTargetSync(SYNC_TARGET, "Konnte Datei " & filenameServer & " auf " & germanTargetName & "-Server nicht löschen, da sie nicht mehr vorhanden ist.")
                End If

            Next

            ' Lists all received names, one per line, after the count.
            LogManager.logToTargetSync(SYNC_TARGET, "Datenübertragung: " & newFilenames.Count & " Dateien empfangen" &
                If(newFilenames.Count > 0, ":  " & String.Join(Environment.NewLine & " ", newFilenames), ""), True, True, , True)

            ' Um Fileausfälle am FTP ginfo Server zu vermeiden
            Thread.Sleep(1000)

            ' The exception message must match the text checked in the Catch block exactly.
            ' Otherwise this case would be reported as a failure.
            If newFilenames.Count = 0 Then
                Throw New Exception("Datenimport nicht möglich - Keine Dateien empfangen.")
            End If

            ' Raised only after at least one file was received.
            RaiseEvent SyncFinishedDisplayMessages(True)

            ' The file count is returned. Failures return Nothing instead.
            Return newFilenames.Count

        Catch ex As Exception
            ' This message is treated as a normal empty result. It returns 0 and raises no event.
            If ex.Message.Contains("Datenimport nicht möglich - Keine Dateien empfangen.") Then
                LogManager.logToTargetSync(SYNC_TARGET, ex.Message, True, True, , True)
                LogManager.logDebug(ex.Message)
                Return 0
            Else
                ' Every other failure is logged to both logs and signalled with False before the
                ' Return Nothing below.
                LogManager.logToTargetSync(SYNC_TARGET, "Datenübertragung fehlgeschlagen. " & ex.Message, True, True, , True)
                LogManager.logError(ex, "Datenübertragung fehlgeschlagen.")
                RaiseEvent SyncFinishedDisplayMessages(False)
            End If

        Finally
            ' Called on every exit path, including those before any connection was opened.
            ftpManager.disconnect()
            ' Writes this run's collected sync messages to the log folder, also after a failure.
            LogManager.flushSyncLogToFolder(SYNC_TARGET)

            ' The wait screen is closed only when one exists.
            If Not IsNothing(_waitScreen) Then
                _waitScreen.closeWaitScreen()
            End If

        End Try

        ' Reached only after a failure other than the "no files received" case.
        Return Nothing

    End Function

End Class
