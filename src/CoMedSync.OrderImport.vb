' Imports order files from an online shop into the external hub database as mandates, and holds a
' helper that splits long article text into fields and one that builds an address dictionary. The
' import reads each incoming order DataSet, checks it for required tables and for an earlier
' import, and resolves the ordering and delivery customers. It then maps every order line to an
' article and saves the mandate, archiving the file on success. The UI is disabled for the run and
' re-enabled, with the wait screen hidden, in the Finally block, so every exit path restores it.
Imports GarnoVel.BaseSync
Imports DorraRel
Imports DorraRel.DBs.ExternalHubDB
Imports DorraRel.LogManager

Partial Public Class CoMedSync

    Inherits BaseSync

#Region "Auftragsverarbeitung"

    ''' <summary>
    ''' Returns the number of mandates saved, 0 when no incoming file exists, and Nothing when no
    ''' datasets come back or when any exception ends the run. A thrown exception stops the loop, so
    ''' datasets after the failing one are not processed in that run.
    ''' </summary>
    Protected Overrides Function importCustomShopMandatesToExternalHubDB() As Integer?
        Dim progressCntMax As Integer = 5
        Dim mandateSaveCnt As Integer = 0

        ' The trailing Boolean flags passed to logComedSync in this method are repeated per call
        ' and are not explained here.
        logComedSync(BLANK, True, True, False, False)
        logComedSync(germanTargetName & " Datei-Verarbeitung gestartet", True, True, False, False)

        ' Paired with the call in Finally, so the disabled state is undone on early return and on
        ' error.
        toggleDisableStuffDuringAutoProcessing(True)

        Try
            ' Dir returns an empty string when no file matches the path pattern, so the method
            ' returns 0 without touching the wait screen progress.
            If Dir(localDownloadPath & transferFilenames(BaseSync.ShopFileType.OrdersIncoming)) = "" Then
                logComedSync("Keine CoMed-Dateien zur Verarbeitung vorhanden in " & localDownloadPath, True, True, True, False)
                Return 0
            End If

            waitScreen.updateProgressMinor(germanTargetName & " Datei-Verarbeitung gestartet", 0, progressCntMax)
            Dim progressCnt As Integer = 0

            ' Each DataSet is one incoming order and is handled independently in the loop below.
            Dim importDataSets As List(Of DataSet) = getShopDatasets(BaseSync.ShopFileType.OrdersIncoming, False)

            waitScreen.updateProgressMinor(germanTargetName & " Datei-Verarbeitung gestartet", 0, importDataSets.Count)

            If IsNothing(importDataSets) Then Return Nothing

            For Each ds As DataSet In importDataSets
                progressCnt += 1
                waitScreen.updateProgressMinor(germanTargetName & " Importiere Shopauftrag in Importdatenbank", progressCnt, importDataSets.Count)

                ' An empty or unreadable dataset throws instead of being skipped, so the outer
                ' Catch ends the whole run.
                If IsNothing(ds) OrElse ds.Tables.Count = 0 Then
                    Throw New Exception("XML-Datei einlesen fehlgeschlagen oder keine Datei vorhanden!")
                End If

                ' These five tables are read by name below; checking them first turns a later
                ' missing-table error into one clear message.
                For Each requiredTableName As String In {"bestellung", "lieferanschrift", "rechnungsanschrift", "positionen", "position"}
                    If Not ds.Tables.Contains(requiredTableName) Then
                        Throw New Exception("XML-Datei einlesen fehlgeschlagen: Die Tabelle '" & requiredTableName & "' ist nicht vorhanden.")
                    End If
                Next

                ' The order header is always taken from the first row of the bestellung table.
                Dim shopbestellnr As String = ds.Tables("bestellung").Rows(0)("shopbestellnr")
                ' Sync tag plus shop order number forms the key used by the duplicate check that
                ' follows.
                Dim internalDescription As String = DBs.ExternalHubDB.transferSyncTags(_TRANSFER_TOKEN) & " " & shopbestellnr

                ' Single quotes are doubled so the key is a valid SQL string literal; any existing
                ' mandate with this exact description marks the order as already imported, and its
                ' file is archived and skipped.
                If ObjectCreationManager.ExecuteCommandAndReturnIDs("SELECT MandateID FROM Mandate WHERE internalDescription = '" & internalDescription.Replace("'", "''") & "'", Configs.ExternalHubConfig.RootNameSpace, IsolationLevel.ReadUncommitted).Count > 0 Then
                    logComedSync("CoMed Auftrag " & shopbestellnr & " wurde bereits in die Import-Datenbank übertragen und wird daher übersprungen.", True, True, False, True)
                    archiveFiles(1, ds.DataSetName)
                    Continue For
                End If

                logComedSync("[" & progressCnt & "|" & importDataSets.Count & "] Bearbeite Bestellung '" & shopbestellnr & " mit " & ds.Tables("position").Rows.Count & " Positionen..", True, True, False, False)

                Dim customerID As String = ds.Tables("bestellung").Rows(0)("kundennummer_beim_haendler").ToString()
                Dim deliveryCustomerID As String = ""

                ' An unreadable order date is logged and replaced by today's date, so a bad date
                ' never blocks the import.
                Dim bestelldatum As Date = Nothing
                Try
                    bestelldatum = Date.Parse(ds.Tables("bestellung").Rows(0)("bestelldatum"))
                Catch ex As Exception
                    logComedSync("  Bestelldatum '" & ds.Tables("bestellung").Rows(0)("bestelldatum") & "' konnte nicht gelesen werden, Bestelldatum wird auf heutiges Datum gesetzt.", True, True, False, True)
                    bestelldatum = Date.Today
                End Try

                ' Empty is tested first so the numeric comparison with 0 only runs on a non-empty
                ' value; a missing or non-positive number triggers a prompt to the user.
                If String.IsNullOrEmpty(customerID) OrElse customerID <= 0 Then
                    'Versuche Kunden-Nr. abzufragen (Rechnungsanschrift)
                    If ds.Tables("rechnungsanschrift").Rows.Count > 0 Then
                        Try
                            Dim rAdresse As DataRow = ds.Tables("rechnungsanschrift").Rows(0)
                            ' Billing address lines shown in the prompt so the user can identify
                            ' the customer.
                            Dim address As String = rAdresse("firma") & " " & Environment.NewLine & rAdresse("vorname") & " " & rAdresse("nachname") & Environment.NewLine & rAdresse("strasse") & "  " & Environment.NewLine & rAdresse("plz") & " " & rAdresse("ort")

                            ' The country is appended only for addresses outside Deutschland.
                            If Not Object.Equals(rAdresse("land").ToString(), "Deutschland") Then
                                address &= ", " & rAdresse("land")
                            End If

                            Dim abortMessage As String = "Import-Auftrag " & shopbestellnr & ": Kundennummer nicht gesetzt. "
                            logComedSync(abortMessage & " Frage Benutzer nach Kunden-Nr. für: " & Environment.NewLine & address, True, True, False, False)

                            ' The prompt accepts only a numeric entry; an empty or cancelled
                            ' prompt skips this order without saving it.
                            Dim customerIDUserInput As String = InputBox("Kunden-Nr. für Co-Med Bestellung " & shopbestellnr & " an " & Environment.NewLine & address, "Kunden-Nummer für Bestellung vom " & bestelldatum.ToString("dd.MM.yyyy") & " angeben", "", -1, -1)
                            If Not String.IsNullOrEmpty(customerIDUserInput) AndAlso IsNumeric(customerIDUserInput) Then
                                customerID = customerIDUserInput
                            Else
                                logComedSync(abortMessage & "Auftrag kann nicht erstellt werden, keine Kunden-Nr. angegeben.", True, True, False, True)
                                Continue For
                            End If
                        Catch ex As Exception
                            ' A failure while prompting is logged and the order continues with the
                            ' customer number it had.
                            logError(ex, "Benutzernachfrage nach Kunden-Nr. fehlgeschlagen.", True, False)
                        End Try
                    End If
                End If

                ' deliveryCustomerID is still empty at this point, so the ElseIf branch runs and
                ' the delivery customer becomes the ordering customer.
                If Not String.IsNullOrEmpty(deliveryCustomerID) AndAlso deliveryCustomerID.Length >= 8 Then
                    logDebug("- DeliveryCustomer " & deliveryCustomerID & " is a too large number, using customerID " & customerID & " instead.", True, Nothing)
                    deliveryCustomerID = customerID
                ElseIf String.IsNullOrWhiteSpace(deliveryCustomerID) OrElse Not IsNumeric(deliveryCustomerID) Then
                    logDebug("- DeliveryCustomer " & deliveryCustomerID & " is empty or invalid, using customerID " & customerID & " instead.", True, Nothing)
                    deliveryCustomerID = customerID
                End If

                ' A non-empty remark from the order is put in front of the sync key, e.g. "Eilig |
                ' <tag> 1234".
                Dim sbemerkung As String = ds.Tables("bestellung").Rows(0)("bemerkung")

                If Not String.IsNullOrEmpty(sbemerkung) Then
                    internalDescription = sbemerkung & " | " & internalDescription
                    logDebug("- InternalDescription set to: " & internalDescription, True, Nothing)
                End If

                logComedSync(" Bearbeite Auftrag an Kunde: " & customerID & ", Lieferkunde: " & deliveryCustomerID, True, True, False, False)

                ' Customer records are loaded by numeric ID; an unknown customer skips the order.
                Dim importCustomer As Customer = ObjectCreationManager.getObjectByID(CInt(customerID), GetType(Customer), RootNameSpace, ObjectCreationManager.LoadSource.Default, IsolationLevel.ReadCommitted)
                If IsNothing(importCustomer) OrElse String.IsNullOrEmpty(customerID) OrElse customerID <= 0 Then
                    logComedSync("CoMed Auftrag " & shopbestellnr & ": Kunde '" & customerID & "' aus Bestellung nicht bekannt, Auftrag kann nicht erstellt werden.", True, True, False, True)
                    Continue For
                End If

                Dim delCustomer As Customer = ObjectCreationManager.getObjectByID(CInt(deliveryCustomerID), GetType(Customer), RootNameSpace, ObjectCreationManager.LoadSource.Default, IsolationLevel.ReadCommitted)
                If IsNothing(delCustomer) OrElse deliveryCustomerID <= 0 Then
                    logComedSync("CoMed Auftrag " & shopbestellnr & ": Lieferkunde '" & deliveryCustomerID & "' aus Bestellung nicht bekannt, Auftrag kann nicht erstellt werden.", True, True, False, True)
                    Continue For
                End If

                ' The mandate stays in edit mode while positions are added and is either saved or
                ' cancelled at the end of this order.
                Dim importMandate As New Mandate
                importMandate.BeginEdit(importMandate)
                importMandate.RootNameSpace = Configs.ExternalHubConfig.RootNameSpace
                importMandate.internalDescription = internalDescription

                importMandate.customerID = importCustomer.customerID
                importMandate.deliveryCustomerID = delCustomer.customerID
                importMandate.documentDate = bestelldatum

                Dim logIncomingMessage As String = "[Auftrag " & shopbestellnr & " an Kunde '" & importCustomer.customerID & "'] "

                ' Each order line becomes at most one mandate position; lines without a usable
                ' article are logged and skipped.
                For Each positionRow As DataRow In ds.Tables("position").Rows
                    Dim debugMessage As String = logIncomingMessage & "Position " & positionRow("posnr") & ": "
                    Dim articleNRWcoMed As String = positionRow("katalognr")

                    If String.IsNullOrEmpty(articleNRWcoMed) Then
                        logComedSync(debugMessage & "Keine Dranolor-Artikelnr. angegeben für '" & positionRow("artikeltext") & "', überspringe Position (Menge: " & positionRow("menge") & ").", True, True, False, True)
                        Continue For
                    Else

                        ' Only the first matching customer prefix is handled; Replace removes
                        ' every occurrence of it, e.g. "kvg-4711" becomes "4711".
                        If articleNRWcoMed.StartsWith("kvg-") Then
                            logDebug(debugMessage & "Entferne kundenspezifisches Präfix:" & articleNRWcoMed & ").", True, Nothing)
                            articleNRWcoMed = articleNRWcoMed.Replace("kvg-", "")
                        ElseIf articleNRWcoMed.StartsWith("brune-") Then
                            logDebug(debugMessage & "Entferne kundenspezifisches Präfix:" & articleNRWcoMed & ").", True, Nothing)
                            articleNRWcoMed = articleNRWcoMed.Replace("brune-", "")
                        ElseIf articleNRWcoMed.StartsWith("siramed-") Then
                            logDebug(debugMessage & "Entferne kundenspezifisches Präfix:" & articleNRWcoMed & ").", True, Nothing)
                            articleNRWcoMed = articleNRWcoMed.Replace("siramed-", "")
                        End If

                        ' Article numbers are looked up in the Dranolor namespace, while the
                        ' mandate itself lives in the external hub namespace.
                        Dim matchingDranolorArticlesArticleNr As List(Of Article) = ObjectCreationManager.getListByFilter("ArticleNo = '" & articleNRWcoMed.Replace("'", "''") & "' ", GetType(Article), Configs.DranolorNGConfig.RootNameSpace).Cast(Of Article).ToList()
                        ' Keeps articles that are not deleted, plus deleted ones that have a
                        ' successor article.
                        Dim matchingDranolorArticles As List(Of Article) = matchingDranolorArticlesArticleNr.FindAll(Function(x) x.isDeletedState = False OrElse Not IsNothing(x.successorArticle)).ToList()
                        logDebug(matchingDranolorArticlesArticleNr.Count & " matching articles found.", True, Nothing)

                        ' No article with this number at all skips the line.
                        If matchingDranolorArticlesArticleNr.Count = 0 Then
                            logComedSync(debugMessage & "Artikelnr. = '" & articleNRWcoMed & "' - '" & positionRow("artikeltext") & "' in Dranolor nicht vorhanden, überspringe Position (Menge: " & positionRow("menge") & ").", True, True, False, True)
                            Continue For
                        ElseIf matchingDranolorArticles.Count() = 0 Then
                            logComedSync(debugMessage & "Artikelnr. = '" & articleNRWcoMed & "' - '" & positionRow("artikeltext") & "' Alle gefunden Artikel in Dranolor gesperrt (Menge: " & positionRow("menge") & ").", True, True, False, True)
                        Else
                            matchingDranolorArticlesArticleNr = matchingDranolorArticles
                            logDebug(matchingDranolorArticlesArticleNr.Count & " matching articles remaining that are not locked or locked + have successorArticle.", True, Nothing)
                        End If


                        Dim importMandatePosition As New MandatePosition()
                        ' The position is edited as part of the mandate's edit, so it is saved or
                        ' cancelled along with it.
                        importMandatePosition.BeginNestedEdit(importMandate, False, True, False)
                        importMandatePosition.RootNameSpace = importMandate.RootNameSpace

                        importMandatePosition.article(False) = matchingDranolorArticlesArticleNr.First

                        ' A position whose article could not be assigned is dropped before it is
                        ' added to the mandate.
                        If IsNothing(importMandatePosition.articleProp) Then
                            logComedSync(debugMessage & "Artikelnr. = '" & articleNRWcoMed & "' - '" & matchingDranolorArticlesArticleNr.First.translatedFullDocumentName & "' konnte nicht gesetzt werden, überspringe Position (Menge: " & positionRow("menge") & ").", True, True, False, True)
                            Continue For
                        End If

                        importMandatePosition.amount = CDec(positionRow("menge"))
                        importMandatePosition.dropShipment = SystemOptionsManager.DefaultDropShipment

                        ' Cost comes from the article, while the retail price below comes from the
                        ' order line when one is given.
                        importMandatePosition.cost = importMandatePosition.articleProp.cost

                        'Comed gibt uns nur EStk netto an.
                        If positionRow.Table.Columns.Contains("einzelpreis_netto") AndAlso Not String.IsNullOrWhiteSpace(positionRow("einzelpreis_netto")) Then
                            Dim cost As Decimal = Decimal.Parse(positionRow("einzelpreis_netto"))
                            ' The parsed price is multiplied by 100, raised by 0.9, truncated and
                            ' divided by 10000; for example 12.34 gives 1234.9, then 1234, then
                            ' 0.1234.
                            importMandatePosition.retailPrice = Decimal.Parse(Fix((cost / 1 * 1 * 100) + 0.9) / 10000)
                        End If

                        ' The medical supply flag is handled only when the position has a medical
                        ' part and the order line carries an ssb value.
                        If Not IsNothing(importMandatePosition.mandatePositionMed) AndAlso Not String.IsNullOrEmpty(positionRow("ssb").ToString()) Then
                            If Not importMandatePosition.mandatePositionMed.editMode Then
                                importMandatePosition.mandatePositionMed.BeginNestedEdit(importMandatePosition.editedByObject, False, True, False)
                            End If

                            importMandatePosition.mandatePositionMed.RootNameSpace = importMandatePosition.RootNameSpace

                            ' ssb equal to "1" means true; any other value means false.
                            importMandatePosition.mandatePositionMed.medicalSupply = positionRow("ssb").ToString() = "1"
                            logDebug(" .. Comedsync medicalsupply is: " & importMandatePosition.mandatePositionMed.medicalSupply.ToString(), True, Nothing)

                            ' On a mismatch the article's own flag wins and the difference is
                            ' logged, so the order's value never overrides the article.
                            If importMandatePosition.mandatePositionMed.medicalSupply <> importMandatePosition.articleProp.articleMed.medicalSupply Then
                                importMandatePosition.mandatePositionMed.medicalSupply = importMandatePosition.articleProp.articleMed.medicalSupply
                                logComedSync(debugMessage & importMandatePosition.articleProp.translatedFullDocumentName & " - SSB von Co_Med abweichend zu Dranolor, Dranolor-SSB (" & If(importMandatePosition.mandatePositionMed.medicalSupply, "Ja", "Nein") & ") wird gesetzt.", True, True, False, True)
                            End If
                        End If

                        ' Positions are renumbered before and after the add, so the new item
                        ' follows the current numbering.
                        importMandate.recountPositions(False)
                        importMandate.addPositionItem(importMandatePosition)
                        importMandate.recountPositions(False)

                        ' A position still without a number gets the current count, e.g. 3 when it
                        ' is the third position.
                        If IsNothing(importMandatePosition.position) Then
                            importMandatePosition.position = importMandate.mandatePositions.Count
                        End If

                    End If
                Next

                ' Only mandates with at least one position are saved; the file is archived only
                ' when Save returns a positive result.
                If importMandate.positions.Count > 0 Then
                    logComedSync(logIncomingMessage & "Speichere Auftrag mit " & importMandate.mandatePositions.Count & " Positionen in Importdatenbank..", True, True, False, False)
                    Dim saveResult As Integer? = importMandate.Save()
                    If saveResult > 0 Then
                        mandateSaveCnt += 1
                        archiveFiles(1, ds.DataSetName)
                    Else
                        logComedSync(logIncomingMessage & "Auftrag speichern fehlgeschlagen.", True, True, False, True)
                    End If
                Else
                    ' An order with no usable lines is discarded by cancelling the edit, and its
                    ' file is not archived.
                    logComedSync(logIncomingMessage & "Auftrag hat keine Positionen, wird nicht in Importdatenbank angelegt.", True, True, False, True)
                    importMandate.CancelEdit(importMandate)
                End If

            Next

            logComedSync(mandateSaveCnt & " Aufträge wurden in Importdatenbank gespeichert.", True, True, False, True)

            Return mandateSaveCnt
        Catch ex As Exception
            logComedSync(germanTargetName & " Datei-Verarbeitung fehlgeschlagen: " & Environment.NewLine & ex.Message, True, True, False, True)
            logError(ex, germanTargetName & " Datei-Verarbeitung fehlgeschlagen", True, True)
        Finally
            toggleDisableStuffDuringAutoProcessing(False)

            If Not IsNothing(BaseSync._waitScreen) Then
                BaseSync._waitScreen.closeWaitScreen(windowWaitScreen.DisplayModeOption.Hide)
            End If

        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Splits an article text across description, description2 and fullText on the ExternalArticle
    ''' passed in. For example, a 120-character text whose last space in the first 49 characters
    ''' sits at index 40 gives a 41-character description; the next 49 characters are cut after
    ''' their last space to form description2, and the rest goes to fullText.
    ''' </summary>
    Public Sub zerpflueckeArtikeltext(ByRef exta As ExternalArticle, text As String)
        Try
            ' An empty text leaves all three fields unchanged.
            If String.IsNullOrEmpty(text) Then
                Exit Sub
            End If

            text = Trim(text)

            ' A text of up to 50 characters is kept whole. Of a longer one at most 49 characters
            ' are taken first, so the cut below searches for a space within them.
            Dim newDescription As String = If(text.Length > COLSIZE_ARTICLE_DESCRIPTION, text.Substring(0, 49), text)
            Dim newDescription2 As String = ""
            Dim newFullText As String = ""

            If text.Length > COLSIZE_ARTICLE_DESCRIPTION Then

                ' The cut falls just after the last space so words stay whole; without a space the
                ' full column width is used.
                Dim desc_pos As Integer = If(newDescription.Contains(" "), newDescription.LastIndexOf(" ") + 1, COLSIZE_ARTICLE_DESCRIPTION)
                newDescription = text.Substring(0, desc_pos)

                ' A third field is used only when the remainder after the first cut is longer than
                ' one column.
                If text.Length > desc_pos + COLSIZE_ARTICLE_DESCRIPTION Then
                    newDescription2 = text.Substring(desc_pos, 49)

                    If newDescription2.Contains(" ") Then
                        Dim desc_2_pos As Integer = newDescription2.LastIndexOf(" ") + 1
                        newDescription2 = newDescription2.Substring(0, desc_2_pos)
                        newFullText = text.Substring(desc_pos + desc_2_pos)
                    Else
                        ' Without a space in the second chunk, description2 keeps all 49
                        ' characters and fullText starts right after them.
                        newFullText = text.Substring(desc_pos + 49)
                    End If

                Else
                    ' When the remainder fits in one column it all goes to description2 and
                    ' fullText stays empty.
                    newDescription2 = text.Substring(desc_pos)
                End If

            End If

            exta.description = newDescription
            exta.description2 = newDescription2
            exta.fullText = newFullText

        Catch ex As Exception
            ' An error is logged and not rethrown; assignments above the failing step stay in
            ' effect.
            logError(ex, "Fehler beim Ändern von Externer Artikeltext.", True, False)
        End Try
    End Sub


#End Region

#Region "Hilfsmethoden"

    ''' <summary>
    ''' Builds the keyed address fields expected for an address; returns Nothing after logging when
    ''' the customer or the address is missing.
    ''' </summary>
    Private Function getDictionaryForAddress(customer As Customer, address As Address) As Dictionary(Of String, String)
        If IsNothing(customer) Then logError(Nothing, "Can't create address data, customer is empty", True, False) : Return Nothing
        If IsNothing(address) Then logError(Nothing, "Can't create address data, address is empty", True, False) : Return Nothing

        Dim addressDic As New Dictionary(Of String, String)

        addressDic.Add("anrede", customer.title)
        addressDic.Add("name1", customer.name1)
        addressDic.Add("name2", customer.name2)
        addressDic.Add("name3", customer.name3)
        addressDic.Add("strasse", address.street)
        ' Germany is sent as "D" and other countries as their two-letter code; an address without
        ' a country code is also treated as "D".
        If Not IsNothing(address.countryCode) Then
            If Object.Equals(address.countryCode.countryTokenA2, "DE") Then
                addressDic.Add("land_kz", "D")
            Else
                addressDic.Add("land_kz", address.countryCode.countryTokenA2)
            End If
        Else
            logDebug(address.translatedDocumentName & " von " & customer.translatedDocumentName & " hat kein Länderkennzeichen angegeben, setzte Co-Med land_kz = 'D'", True, Nothing)
            addressDic.Add("land_kz", "D")
        End If
        ' Only the postcode is trimmed; the other values are passed through unchanged.
        addressDic.Add("plz", address.postcode.Trim)
        addressDic.Add("ort", address.location)

        Return addressDic
    End Function

#End Region

End Class
