' Reads the Co-Med dealer return file (Aufrueck_H) from the download folder and records packages
' and delivery-note positions for orders stored in the database. Each order header is loaded into
' a DataSet and checked against the stored order. Each returned position is then matched to that
' order's positions and its quantities are converted between pieces and packaging units. Every
' accepted package and position becomes an IF NOT EXISTS … INSERT statement in one list, executed
' as a single batch after all orders are checked. An exception before that point writes no
' Delivery or DeliveryPosition rows and leaves the file unarchived.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports RBControl
Imports RBControl.Configs.WiwamedNGConfig
Imports RBControl.DBs
Imports Sync
Imports Wiwamed

Partial Public Class CoMedSync
    Inherits BaseSync

#Region "Aufrueck_H - Händler-Rückübertragung zubuchen"

    ''' <summary>
    ''' Returns -1 when the file is absent, the number of collected statements (package and position
    ''' inserts together) after a successful pass, and Nothing after a caught exception; a DataSet
    ''' lacking the auftrag or position table yields 0 and leaves the file unarchived.
    ''' </summary>
    Private Function aufrueck_H_verarbeiten() As Integer?


        'Leere Zeilen schreiben für Übersichtlichkeit
        LogManager.logComedSync()
        LogManager.logComedSync("Aufrueck_H-Verarbeitung gestartet")
        ' Switches into the auto-processing state; the call with False in the Finally block
        ' switches back on every exit, including the early Return -1 and exceptions.
        toggleDisableStuffDuringAutoProcessing()

        ' Only the upper bound of the first progress update; the per-order updates use the number
        ' of order headers instead.
        Dim totalSteps As Integer = 5

        'Zähler für akutelle Auftragszeile
        Dim currentLineSM = 0

        ' Collects every insert statement of the whole file; nothing reaches the database until
        ' the batch call after the order loop.
        Dim newSQLcommands As New List(Of String)

        Try


            'nicht vorhandene Datei überspringen
            If Dir(String.Concat(localDownloadPath, transferFilenames(ShopFileType.OrderReturnInhouse)), FileAttribute.Normal) = "" Then
                LogManager.logComedSync("Aufrueck_H (Händler): Keine Aufrueck_H.xml zur Verarbeitung vorhanden.",,, Not isNightlyAutoSyncRunning, isNightlyAutoSyncRunning)
                ' -1 separates "no file" from 0 ("processed, nothing to insert") and Nothing
                ' ("failed").
                Return -1
            End If

            waitScreen.updateProgressMinor("Aufrueck_H Verarbeitung gestartet",, totalSteps)

            ' The auftrag table holds one row per order header and the position table its lines,
            ' linked through kundenbestellnr.
            Dim shopDS As DataSet = getShopDataset(ShopFileType.OrderReturnInhouse)

            If Not IsNothing(shopDS) AndAlso shopDS.Tables.Count > 0 AndAlso shopDS.Tables.Contains("auftrag") AndAlso shopDS.Tables.Contains("position") Then


                ' Missing key columns abort the whole file before any order is examined; the Catch
                ' logs it and the file stays in place.
                If Not shopDS.Tables("position").Columns.Contains("kundenbestellnr") OrElse Not shopDS.Tables("position").Columns.Contains("posnr") Then
                    Throw New Exception("Kann Aufrueck_H nicht verarbeiten, Spalten sind nicht valide (kundenbestellnr oder posnr fehlen).")
                End If

                ' Used as the denominator for progress and for log prefixes such as "[3|12] ".
                Dim rowcount As Integer = shopDS.Tables("auftrag").Rows.Count

                'für jeden Auftrag
                For Each arow As DataRow In shopDS.Tables("auftrag").Rows


                    ' The counter is raised after this update, so the bar shows finished orders
                    ' while the log prefix below numbers the current order from 1.
                    waitScreen.updateProgressMinor("Prüfe Co-Med Auftrag " & arow("kundenbestellnr") & " ..", currentLineSM, rowcount)
                    currentLineSM += 1

                    Dim logLineStarter As String = "[" & currentLineSM & "|" & rowcount & "] "

                    'alle Positionen zu dem Auftrag rausziehen
                    Dim arows = shopDS.Tables("position").Select("kundenbestellnr = '" & arow("kundenbestellnr") & "'")

                    ' An order without positions is only logged; its header checks and package
                    ' entries are still processed.
                    If arows.Count = 0 Then
                        LogManager.logComedSync(logLineStarter & "Keine Positionen zu Auftrag " & arow("kundenbestellnr") & " gefunden!",,,, True)
                    End If

                    Dim kundenbestellnr As String = arow("kundenbestellnr")
                    ' Lowercases and removes every "kn" occurrence, not only a trailing one; e.g.
                    ' "12345KN" becomes "12345", which then passes the numeric check.
                    If (kundenbestellnr.ToLower.Contains("kn")) Then
                        LogManager.logComedSync(logLineStarter & "Co-Med Auftrag in Zeile " & currentLineSM & " hat keine numerische Kundenbestellnr: " & kundenbestellnr & " entferne Suffix 'kn'")
                        kundenbestellnr = kundenbestellnr.ToLower().Replace("kn", "")
                    End If
                    ' A number that is still not numeric can't be an order ID, so the order is
                    ' skipped with only a log line.
                    If Not IsNumeric(kundenbestellnr) Then
                        LogManager.logComedSync(logLineStarter & "Co-Med Auftrag in Zeile " & currentLineSM & " hat keine numerische Kundenbestellnr: " & kundenbestellnr)
                    Else

                        Dim oBestellung As Orders = Nothing
                        ' The customer order number is used as the database ID of the order,
                        ' requested with the DB load source.
                        oBestellung = CType(ObjectCreationManager.getObjectByID(Integer.Parse(kundenbestellnr), GetType(Orders), RootNameSpace, ObjectCreationManager.LoadSource.DB), Orders)

                        ' The branches are tried in order: missing order, never transmitted, drop
                        ' shipment, already completely delivered, foreign delivery customer; only
                        ' an order passing all five reaches the booking branch.
                        If IsNothing(oBestellung) Then
                            LogManager.logError(Nothing, logLineStarter & "Bestellung  zu Co-Med Auftrag " & kundenbestellnr & " in Zeile " & currentLineSM & " existiert nicht!", True)
                            LogManager.logComedSync(logLineStarter & "Bestellung  zu Co-Med Auftrag " & kundenbestellnr & " in Zeile " & currentLineSM & " existiert nicht!",,,, True)

                        ElseIf (Not oBestellung.transmitted) Then
                            LogManager.logComedSync(oBestellung.translatedDocumentName & " wurde nie an Co-Med übertragen und sollte nicht in der Rückübertragung vorkommen! Bestellung wird übersprungen." & Environment.NewLine & "Der in der Rückübertagung angegebene Lieferkunde ist: " & arow("lieferkunde"),,,, True)

                        ElseIf oBestellung.dropShipment Then
                            LogManager.logComedSync(logLineStarter & oBestellung.translatedDocumentName & " ist eine Direktlieferung und sollte daher nicht in der Händler-Rückübertragung vorkommen!" & Environment.NewLine & "Der in der Rückübertagung angegebene Lieferkunde ist: " & arow("lieferkunde"),,,, True)

                        ElseIf oBestellung.deliveryComplete Then
                            LogManager.logComedSync(logLineStarter & oBestellung.translatedDocumentName & " wurde bereits komplett geliefert, überspringe die Bestellung.",,,, False)

                        ElseIf (Not Object.Equals(SystemOptionsManager.ComedUsername, arow("lieferkunde"))) AndAlso Not String.IsNullOrEmpty(arow("lieferkunde")) Then
                            LogManager.logComedSync(logLineStarter & oBestellung.translatedDocumentName & ": Lieferkunde in Bestellung (" & oBestellung.deliveryCustomerID & ") entspricht nicht dem Lieferkunden in der Rückübertagung: " & oBestellung.deliveryCustomerID & " und " & arow("lieferkunde") & ". Kann Bestellung nicht zubuchen.",,,, True)

                        Else

                            'Check if the used DeliveryService is already existing!
                            Dim deliveryService As Dictionary = Nothing
                            ' Without this column deliveryService stays Nothing and packages get a
                            ' NULL DeliveryServiceID.
                            If (arow.Table.Columns.Contains("spediteur_txt")) Then
                                ' Looks the carrier up by its text value in the cached list; an
                                ' empty text that matches nothing also stays Nothing.
                                deliveryService = SystemOptionsManager.DeliveryServiceList.Find(Function(deliv As Dictionary) deliv.value = arow("spediteur_txt"))
                                If IsNothing(deliveryService) AndAlso Not String.IsNullOrEmpty(arow("spediteur_txt")) Then
                                    LogManager.logDebug("DeliveryService dictionary entry named '" & arow("spediteur_txt") & "' does not exist yet, creating a new dictionary entry.")
                                    ' A new carrier becomes a dictionary entry under the
                                    ' delivery-service dictionary name.
                                    deliveryService = New Dictionary() With {.RootNameSpace = RBControl.Configs.WiwamedNGConfig.RootNameSpace, .dictionaryName = order_extrafield_DeliveryService}
                                    deliveryService.BeginNestedEdit(deliveryService)
                                    deliveryService.value = arow("spediteur_txt")
                                    ' Any carrier text containing GLS in any case gets the short
                                    ' description "GLS"; e.g. "gls paket" keeps value "gls paket"
                                    ' with description "GLS".
                                    deliveryService.description = If(arow("spediteur_txt").ToString.ToUpper.Contains("GLS"), "GLS", arow("spediteur_txt"))
                                    ' Saved at once, outside the batched SQL, so the entry
                                    ' persists even if a later step throws; adding it to the
                                    ' cached list lets later orders in the same file reuse it
                                    ' instead of creating another.
                                    deliveryService.Save()
                                    SystemOptionsManager.DeliveryServiceList.Add(deliveryService)
                                End If


                            End If
                            Dim deliveryDate As Date = Date.MinValue
                            ' An unparsable date leaves Date.MinValue, which is still passed to
                            ' GetDateNullString for DeliveryNoteDate.
                            If Not Date.TryParse(arow("datum"), deliveryDate) Then
                                LogManager.logDebug("Failed to parse Lieferschein Datum: " & arow("datum"))
                            End If

                            If Not String.IsNullOrEmpty(arow("paketnummern")) Then
                                ' Several package numbers arrive separated by semicolons; each
                                ' yields its own Delivery statement.
                                Dim packetNumbers = arow("paketnummern").ToString.Split(";")

                                For Each packetNumber In packetNumbers
                                    ' Single quotes are doubled so the number fits inside the SQL
                                    ' string literal.
                                    Dim safePacketNumber As String = packetNumber.Replace("'", "''")
                                    ' The guard on order ID plus package number keeps a rerun of
                                    ' the same file from inserting duplicate packages.
                                    Dim sqlEntry As String = "IF NOT EXISTS (SELECT 1 FROM Delivery WHERE OrdersID = " & oBestellung.ID & " AND PackageNumber = '" & safePacketNumber & "')" &
                                    " INSERT INTO Delivery (OrdersID, DeliveryServiceID, PackageNumber, DeliveryNoteDate) VALUES ({0}, {1}, '{2}', '{3:yyyy-MM-ddTHH:mm:ss.fff}')"
                                    ' The carrier ID is written as the literal NULL when no
                                    ' carrier was found or created.
                                    sqlEntry = String.Format(sqlEntry, oBestellung.ID, If(IsNothing(deliveryService), "NULL", deliveryService.ID), safePacketNumber, DataBaseManager.GetDateNullString(deliveryDate))
                                    newSQLcommands.Add(sqlEntry)
                                Next
                            Else
                                LogManager.logDebug("Not adding Delivery entry, pacckagenumbers not set.")
                            End If

                            'ab hier wird von allen Kopfdaten nur noch die Auftragsnummer benötigt
                            LogManager.logComedSync("[" & currentLineSM & "|" & rowcount & "] Bearbeite " & oBestellung.translatedDocumentName & "(" & oBestellung.mandateList.Count & If(oBestellung.mandateList.Count = 1, " Auftrag", " Aufträge") & " verknüpft) ..",,,, False)

                            waitScreen.updateProgressMinor("Bearbeite " & oBestellung.translatedDocumentName & " (" & oBestellung.mandateList.Count & If(oBestellung.mandateList.Count = 1, " Auftrag", " Aufträge") & " verknüpft) ..", currentLineSM, rowcount)

                            'Positionen
                            For Each prow As DataRow In arows

                                ' Only a warning: the returned position is still compared with
                                ' every order position below, where a match by ordersPositionID or
                                ' article number can still succeed.
                                If (prow("posnr") > oBestellung.ordersPositions.Count) Then
                                    LogManager.logComedSync(oBestellung.translatedDocumentName & ", Position " & prow("posnr") & " aus Aufrueck_H: Rückübertragung hat mehr Positionen als die Bestellung, Position kann nicht in den importierbaren Lieferschein aufgenommen werden (Stückzahl geliefert: " & prow("menge_geliefert") & ").",,,, True)
                                End If


                                ' Each returned position is tested against all order positions;
                                ' under the article-number rule an order holding the same article
                                ' twice matches twice, and each match produces its own statement.
                                For Each bpos In oBestellung.ordersPositions


                                    ' Three match rules: if posnr equals referenznr, the position
                                    ' number is compared, or the article number for orders with
                                    ' cancelled positions; if they differ, referenznr is taken as
                                    ' the ordersPositionID.
                                    If (Not oBestellung.containsCancellatedPosition AndAlso prow("posnr") = prow("referenznr") AndAlso bpos.position.ToString = prow("posnr")) _
                                        OrElse (prow("posnr") <> prow("referenznr") AndAlso bpos.ordersPositionID.ToString = prow("referenznr")) _
                                        OrElse (oBestellung.containsCancellatedPosition AndAlso prow("posnr") = prow("referenznr") AndAlso bpos.orderArticleNo = prow("artikelnr")) Then

                                        'Finden wir hier heraus, dass der Artikel im Auftrag storniert wurde
                                        If prow("referenznr").ToString.Length < 4 Then

                                            'Tritt dann auf, wenn man vergessen hat, alte Aufträge als komplett storniert zu kennzeichnen!
                                            If Not Object.Equals(prow("artikelnr").ToString.ToLower(), bpos.orderArticleNo.ToLower()) AndAlso (IsNothing(bpos.articleProp) OrElse Not Object.Equals(prow("artikelnr").ToString.ToLower(), bpos.articleProp.orderArticleNo.ToLower())) Then
                                                ' The article counts as equal if it matches either
                                                ' the position's order article number or that of its
                                                ' article properties, compared case-insensitively.
                                                LogManager.logComedSync(oBestellung.translatedDocumentName & " aus dem alten System enthält stornierte Positionen und kann daher nicht in den importierbaren Lieferschein aufgenommen werden. Position " & bpos.position & "|" & oBestellung.ordersPositions.Count & ": Die Aufrueck_H Artikelbestellnr. " & prow("artikelnr") & " stimmt nicht mit der Bestellposition überein: " & bpos.orderArticleNo & " (menge_geliefert: " & prow("menge_geliefert") & ", Verpackungseinheit unbekannt). ",,,, True)
                                                ' Continue For here moves on to the next order
                                                ' position, not the next returned position.
                                                Continue For
                                            End If
                                            ' Logging only: a differing position number is logged
                                            ' to the sync log, an equal one only at debug level;
                                            ' booking continues either way.
                                            If bpos.ordersPositionID.ToString <> prow("referenznr") Then
                                                If prow("posnr") <> bpos.position Then
                                                    LogManager.logComedSync(oBestellung.translatedDocumentName & " aus dem alten System enthält stornierte Positionen, die Positionsnummern sind abweichend. Position " & bpos.position & "|" & oBestellung.ordersPositions.Count & ". (Co-Med Posnr." & prow("posnr").ToString & ") ermittelt aus Artikel-Bestellnr. " & prow("artikelnr"),,,, False)

                                                Else
                                                    LogManager.logDebug(oBestellung.translatedDocumentName & " aus dem alten System enthält stornierte Positionen. Position " & bpos.position & "|" & oBestellung.ordersPositions.Count & " (Co-Med Posnr." & prow("posnr").ToString & ") ermittelt aus Artikel-Bestellnr. " & prow("artikelnr"))
                                                End If

                                            End If

                                        End If
                                        ' Collects the position's identifiers for appending to the
                                        ' later messages about it.
                                        Dim logPrefix As String = "(Artikelbestell-Nr. " & prow("artikelnr") & ", menge_geliefert: " & prow("menge_geliefert") & ", " & "Position " & bpos.position & ", Positions-ID " & bpos.ordersPositionID
                                        ' When the position has no article properties the
                                        ' packaging unit is left out of the prefix.
                                        Dim verpackungsEinheit As String = If(IsNothing(bpos.articleProp), "", ", Verpackungseinheit: " & bpos.articleProp.articleMed.shippingUnit)

                                        logPrefix += verpackungsEinheit & ")"

                                        ' Cancelled or already fully delivered positions get no
                                        ' statement; only open positions are checked further.
                                        If bpos.cancellation Then
                                            'Skip this Ordersposition!
                                            LogManager.logComedSync(oBestellung.translatedDocumentName & " -  (Zeile " & currentLineSM & ")  - Bestellposition-ID " & bpos.ordersPositionID & " wurde in der Wiwamed storniert, Lieferscheinposition wird daher nicht erstellt." & logPrefix,,,, True)
                                        ElseIf bpos.deliveryComplete Then
                                            'Skip this Ordersposition!
                                            LogManager.logComedSync(oBestellung.translatedDocumentName & ": Position " & bpos.position & " | " & oBestellung.ordersPositions.Count & " ist bereits vollständig geliefert. ",,,, False)
                                        Else
                                            ' A missing articleMed throws and aborts the whole
                                            ' file, because its shippingUnit is needed for every
                                            ' quantity conversion below.
                                            If IsNothing(bpos.article(True).articleMed) Then
                                                Throw New Exception(oBestellung.translatedDocumentName & " - " & bpos.translatedDocumentName & " -  position " & bpos.position & " von " & oBestellung.ordersPositions.Count & " articleMed does not exist for this position.")
                                            End If
                                            LogManager.logComedSync(oBestellung.translatedDocumentName & ": Prüfe Position " & bpos.position & " (" & bpos.ID & ") von " & oBestellung.ordersPositions.Count & "..",,,, False)

                                            'Artikeltausch
                                            If Not Object.Equals(bpos.orderArticleNo, prow("artikelnr")) Then
                                                ' Swaps are recorded only for articles with an
                                                ' externalArticleID; other swapped articles are
                                                ' booked without a swap entry.
                                                If bpos.article(True).externalArticleID IsNot Nothing Then
                                                    LogManager.logDebug(oBestellung.translatedDocumentName & " -  position " & bpos.position & ": Merke Artikeltausch vor: " & bpos.orderArticleNo & " -> " & prow("artikelnr"))
                                                    LogManager.logComedSync(oBestellung.translatedDocumentName & " -  " & bpos.translatedDocumentName & ": Artikelbestellnr. '" & bpos.orderArticleNo & "' wurde von Co-Med getauscht zu '" & prow("artikelnr") & "'.",,,, True)
                                                    ' If recording the swap fails, a nightly run always
                                                    ' aborts; interactively OK continues with this
                                                    ' position and Cancel aborts the file.
                                                    If Not addArticleTauschEntry(bpos.orderArticleNo, prow("artikelnr")) Then
                                                        Dim errMessage As String = oBestellung.translatedDocumentName & ": Eintrag für Artikeltausch ( von " & bpos.orderArticleNo & " zu " & prow("artikelnr") & ") nicht erfolgreich."
                                                        LogManager.logComedSync(errMessage,,,, True)
                                                        If isNightlyAutoSyncRunning OrElse (MessageBoxResult.Cancel = MessageBox.Show(errMessage & " Trotzdem fortfahren?", "Fehler in Artikeltausch.", MessageBoxButton.OKCancel)) Then
                                                            Throw New Exception("Failed to add ArticleReplacement table entry for article swapped in order " & oBestellung.translatedDocumentName & " from " & bpos.orderArticleNo & " to " & prow("artikelnr"))
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            'Bei Comed kann der Auftrag eine Stückzahl oder Anzahl Verpackungseinheiten sein!

                                            Dim auftragsmengeStueck As Integer = Integer.Parse(prow("auftragsmenge"))
                                            ' Integer.Parse throws on empty or non-integer values,
                                            ' which aborts the whole file.
                                            Dim gelieferteMengeStueck As Integer = Integer.Parse(prow("menge_geliefert"))
                                            Dim stornierteMengeStueck As Integer = Integer.Parse(prow("menge_storniert"))

                                            ' "/" divides as floating point and CInt rounds halves
                                            ' to even: with shippingUnit 10, 25 pieces give 2
                                            ' units, 35 give 4 and 4 give 0.
                                            Dim auftragsmengeVE As Integer = CInt(auftragsmengeStueck / bpos.article(True).articleMed.shippingUnit)
                                            Dim gelieferteMengeVE As Integer = CInt(gelieferteMengeStueck / bpos.article(True).articleMed.shippingUnit)
                                            Dim stornierteMengeVE As Integer = CInt(stornierteMengeStueck / bpos.article(True).articleMed.shippingUnit)


                                            ' A quantity that rounds to zero units skips this
                                            ' order position, e.g. 4 pieces with shippingUnit 10.
                                            If (gelieferteMengeVE = 0) Then
                                                LogManager.logComedSync(oBestellung.translatedDocumentName & " Position " & bpos.position & ": Co-Med gelieferte Menge ist 0, überspringe die Position (Abgabeeinheit: " & bpos.article(True).articleMed.shippingUnit & ")",,,, False)
                                                Continue For
                                            End If
                                            If (gelieferteMengeVE < 0) Then

                                                ' A negative quantity throws, so nothing collected
                                                ' for this file is written.
                                                Throw New Exception(oBestellung.translatedDocumentName & " Position " & bpos.position & ": Co-Med delivered amount cannot be " & gelieferteMengeVE & " (Abgabeeinheit: " & bpos.article(True).articleMed.shippingUnit & ")" & Environment.NewLine & logPrefix)

                                            End If
                                            ' Catches quantities that round up to one unit though
                                            ' fewer pieces arrived, e.g. 6 pieces with
                                            ' shippingUnit 10 give 1 unit but are refused here.
                                            If (gelieferteMengeStueck < bpos.article(True).articleMed.shippingUnit) Then

                                                LogManager.logComedSync(oBestellung.translatedDocumentName & " Position " & bpos.position & ": Co-Med gelieferte Menge (Stückzahl) ist " & gelieferteMengeStueck & " und somit kleiner als die Comed Abgabeeinheit: " & bpos.article(True).articleMed.shippingUnit & " - Position kann nicht zugebucht werden." & Environment.NewLine & logPrefix,,,, True)

                                            ElseIf (gelieferteMengeVE > bpos.amount) Then
                                                ' The units of this return alone may not exceed the
                                                ' ordered amount.
                                                LogManager.logComedSync(oBestellung.translatedDocumentName & " Position " & bpos.position & ": Menge in Bestellung ist " & bpos.amount & ", die gelieferte Menge von Co-Med ist jedoch " & gelieferteMengeVE & "(Abgabeeinheit:  " & bpos.article(True).articleMed.shippingUnit & " - Position kann nicht zugebucht werden." & Environment.NewLine & logPrefix,,,, True)


                                                'Hier reicht ein einfaches die Menge in Stück zu vergleichen
                                            ElseIf (auftragsmengeStueck <> bpos.quantity) Then
                                                ' Compared in pieces: the returned auftragsmenge
                                                ' must equal the position's quantity exactly.
                                                LogManager.logComedSync(oBestellung.translatedDocumentName & " Position " & bpos.position & ": Co-Med Auftragsmenge wurde als " & prow("auftragsmenge") & " angegeben, laut Bestellposition ist die Menge jedoch " & bpos.amount & "(Stückzahl " & bpos.quantity & ") - Position kann nicht zugebucht werden. " & Environment.NewLine & logPrefix,,,, True)

                                            ElseIf ((gelieferteMengeVE + bpos.deliveredAmount) > bpos.amount) Then
                                                ' Cumulative check, e.g. amount 5, already delivered
                                                ' 3 and 3 returned units give 6 > 5, so no statement
                                                ' is added.
                                                LogManager.logDebug(oBestellung.translatedDocumentName & " Position " & bpos.position & ": " & "aufrueck.deliveredamount (" & gelieferteMengeVE & ") + position.deliveredAmount (" & bpos.deliveredAmount & " would be > position.amount (" & bpos.amount & ") (Abgabeeinheit: " & bpos.article(True).articleMed.shippingUnit & ", menge_bestellt: " & prow("menge_bestellt") & ")")
                                                LogManager.logComedSync(oBestellung.translatedDocumentName & " Position " & bpos.position & ": Die gelieferte Menge " & gelieferteMengeVE & " in aufrueck.xml + die bereits gelieferte Menge " & Math.Round(bpos.deliveredAmount, 1) & " der Position übersteigt die bestellte Menge " & Math.Round(bpos.amount, 1) & " (Co-Med Abgabeeinheit " & Math.Round(bpos.article(True).articleMed.shippingUnit, 1) & "), Lieferschein-Position wird nicht gespeichert. " & logPrefix,,,, True)

                                            Else

                                                ' Fewer delivered than ordered pieces mark a partial
                                                ' delivery, which is logged with its teillieferung
                                                ' number and still booked.
                                                If (auftragsmengeStueck <> gelieferteMengeStueck) Then
                                                    LogManager.logComedSync(oBestellung.translatedDocumentName & " Position " & bpos.position & ": Teillieferung Nr." & prow("teillieferung") & " - Gelieferte Menge: " & prow("menge_geliefert") & " von " & prow("auftragsmenge"),,,, False)
                                                End If

                                                ' Without a delivery note number no DeliveryPosition
                                                ' statement is built and the loop moves to the next
                                                ' order position.
                                                If (String.IsNullOrEmpty(prow("lieferscheinnr"))) Then
                                                    LogManager.logComedSync(bpos.translatedFullDocumentName & ": Lieferscheinnr nicht gesetzt, überspringe Eintrag.",,,, False)
                                                    Continue For
                                                End If

                                                Dim expirationDate As Date = Date.MinValue
                                                ' An unparsable expiration date falls back to
                                                ' Date.MinValue.
                                                If Not Date.TryParse(prow("date_expiration"), expirationDate) Then
                                                    LogManager.logDebug("Failed to parse date_expiration: " & prow("date_expiration"))
                                                End If

                                                ' Unlike the other dates this uses DateTime.Parse,
                                                ' so an invalid delivery note date throws and aborts
                                                ' the file.
                                                Dim dN As Date = DateTime.Parse(prow("lieferscheindatum"))
                                                ' Quotes are doubled in every text that is placed
                                                ' inside quotes in the SQL.
                                                Dim lieferscheinNr As String = prow("lieferscheinnr").ToString().Replace("'", "''")
                                                Dim charge As String = prow("charge").ToString().Replace("'", "''")
                                                Dim seriennummern As String = prow("seriennummern").ToString().Replace("'", "''")
                                                ' The guard combines position ID, delivery note
                                                ' number, lot and serial number, so one note can
                                                ' hold several lots of a position while a rerun adds
                                                ' no duplicates.
                                                Dim sql As String = "IF NOT EXISTS (SELECT 1 FROM DeliveryPosition WHERE OrdersPositionID = " & bpos.ordersPositionID & " AND  DeliveryNoteNumber = '" & lieferscheinNr & "' "
                                                sql &= " AND LotNumber = '" & charge & "' AND SerialNumber = '" & seriennummern & "' )"
                                                sql &= " INSERT INTO [dbo].DeliveryPosition (OrdersPositionID, DeliveryNoteNumber, DeliveryNoteDate, PartialDelivery, LotNumber, SerialNumber
           , ExpirationDate, OrderedQuantity, DeliveredAmount, DeliveredQuantity, CancellationAmount, Closed)
     VALUES  ({0}, '{1}', '{2:yyyy-MM-ddTHH:mm:ss.fff}', {3}, '{4}', '{5}', '{6:yyyy-MM-ddTHH:mm:ss.fff}', {7}, {8}, {9}, {10}, 'false')"
                                                ' OrderedQuantity and DeliveredQuantity receive
                                                ' pieces, DeliveredAmount and CancellationAmount
                                                ' receive packaging units; new rows always start
                                                ' with Closed false.
                                                sql = String.Format(sql, bpos.ordersPositionID, lieferscheinNr, DataBaseManager.GetDateNullString(dN), DataBaseManager.GetIntegerNullString(prow("teillieferung")), charge, seriennummern, DataBaseManager.GetDateNullString(expirationDate), auftragsmengeStueck, gelieferteMengeVE, gelieferteMengeStueck, stornierteMengeVE)
                                                newSQLcommands.Add(sql)

                                            End If
                                        End If

                                    End If


                                Next bpos

                            Next prow

                        End If
                    End If
                Next

                ' All statements run in one call, only after every order of the file was checked.
                If (newSQLcommands.Count > 0) Then
                    If (DataBaseManager.ExecuteSQLCommands(newSQLcommands, RootNameSpace)) Then
                        ' The count covers package and position statements together.
                        LogManager.logDebug(newSQLcommands.Count & " Co-med-Lieferungen mit " & shopDS.Tables("position").Rows.Count & " Positionen aktualisiert.")
                    Else
                        ' A failed batch throws into the Catch, so the file is neither archived
                        ' nor reported as processed.
                        Throw New Exception("Aufrueck_H nicht erfolgreich, Fehler beim Speichern der Co-Med-Lieferungen.")
                    End If
                Else
                    ' With no statements the file is still archived below.
                    LogManager.logInfo("Keine Co-Med Lieferungen in Aufrueck_H.xml gefunden", True)
                End If



                ' rowcount counts order headers, including skipped ones.
                LogManager.logComedSync("[INFO] Aufrueck_H (Händler): " & rowcount & " Zeilen verarbeitet.", True, True, True, isNightlyAutoSyncRunning)
                LogManager.logComedSync("_________________________", , , , isNightlyAutoSyncRunning)

                ' The file is archived only after ExecuteSQLCommands reported success. An exception,
                ' including a failed execution, keeps it in place.
                archiveFiles(1, transferFilenames(ShopFileType.OrderReturnInhouse))
            End If


            ' Also reached when the expected tables are missing, then returning 0.
            Return newSQLcommands.Count
        Catch ex As Exception
            ' The message goes to the sync log, the full exception to the error log.
            LogManager.logComedSync("Fehlgeschlagen: Aufrueck_H verarbeiten: " & Environment.NewLine & ex.Message, True, True,, True)
            LogManager.logError(ex, "Fehlgeschlagen: Aufrueck_H verarbeiten", True, Not isNightlyAutoSyncRunning)
        Finally
            toggleDisableStuffDuringAutoProcessing(False)
        End Try
        ' Only reached after the Catch, so Nothing tells the caller the run failed.
        Return Nothing

    End Function
#End Region

End Class
