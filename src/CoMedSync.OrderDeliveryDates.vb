' Reads a downloaded delivery-date return file, matches its order rows and their position rows to
' stored Orders and OrdersPosition objects, and appends each position's delivery week to that
' position's internal description before saving it. The run first checks that the file exists and
' loads it as a dataset. The dataset must hold "auftrag" and "position" tables. Each order row's
' number is cleaned, checked as numeric and used to load the order, and its position rows are then
' matched to order positions by one of three rules. The count of saved positions is returned, and
' the file is archived only when the loop finishes without an exception. UI controls are disabled
' at the start and re-enabled in the Finally block.
Imports RBControl

Partial Public Class CoMedSync
    Inherits BaseSync

    ''' <summary>
    ''' The result has four cases: -1 when no file exists, 0 when the dataset lacks the needed
    ''' tables, the number of saved positions on success, and Nothing when an exception is caught,
    ''' because the Catch block ends without a Return.
    ''' </summary>
    Private Function aufrueck_LT_verarbeiten() As Integer?
        ' Used only as the total for the first progress update; the later updates use the order
        ' row count.
        Dim totalSteps = 5
        Dim rowIndex = 0
        Dim increaseCounter = 0

        LogManager.logComedSync(BLANK, True, True, False, False)
        LogManager.logComedSync("Aufrueck_LT-Verarbeitung gestartet", True, True, False, False)

        ' The matching call in Finally re-enables the controls on every exit path, including the
        ' early Returns and the exception path.
        toggleDisableStuffDuringAutoProcessing(True)

        Dim logTag = "[LIEFERTERMIN] "
        Try
            ' When Dir finds no matching file in the download folder, the run ends at once and
            ' nothing is archived.
            If Dir($"{localDownloadPath}{transferFilenames(ShopFileType.OrderDeliveryDates)}", vbNormal) = "" Then
                LogManager.logComedSync($"Keine Aufrueck_LT zur Verarbeitung vorhanden.", True, True, Not isNightlyAutoSyncRunning, isNightlyAutoSyncRunning)
                Return -1
            End If

            waitScreen.updateProgressMinor($"Aufrueck_LT Verarbeitung gestartet", 0, totalSteps)
            ' If the dataset is missing or lacks either table, the function returns 0 and the file
            ' stays unarchived.
            Dim dsIn = getShopDataset(ShopFileType.OrderDeliveryDates, False)
            If IsNothing(dsIn) OrElse dsIn.Tables.Count <= 0 OrElse
                    dsIn.Tables.Contains("auftrag") = False OrElse
                    dsIn.Tables.Contains("position") = False Then
                Return increaseCounter
            End If

            ' Missing key columns raise an exception that is handled by the Catch block below, so
            ' archiving is skipped.
            If dsIn.Tables("position").Columns.Contains("kundenbestellnr") = False OrElse dsIn.Tables("position").Columns.Contains("posnr") = False Then
                Throw New Exception($"Kann Aufrueck_LT nicht verarbeiten, Spalten sind nicht valide (kundenbestellnr oder posnr fehlen).")
            End If

            ' Counts every order row, including rows that are skipped later, and is used both for
            ' progress and for the closing summary.
            Dim lineCount = dsIn.Tables("auftrag").Rows.Count
            For Each rowAuftrag As DataRow In dsIn.Tables("auftrag").Rows

                waitScreen.updateProgressMinor($"Prüfe Co-Med Auftrag {rowAuftrag("kundenbestellnr")} ..", rowIndex, lineCount)
                rowIndex += 1

                ' Single quotes are doubled so the Select filter stays a valid expression; for
                ' example A'1 becomes 'A''1'. The filter uses the order number before any "kn"
                ' stripping, so position rows are matched on the file's raw value.
                Dim rowsPos = dsIn.Tables("position").Select($"kundenbestellnr = '{rowAuftrag("kundenbestellnr").ToString.Replace("'", "''")}'")
                ' An order with no positions is only logged; processing continues, and the inner
                ' loop then runs zero times.
                If rowsPos.Count = 0 Then
                    LogManager.logComedSync($"{logTag}Keine Positionen zu Auftrag {rowAuftrag("kundenbestellnr")} gefunden!", True, True, False, False)
                End If

                Dim rowOrderNumberNumeric = 0
                ' Every "kn" occurrence is removed from the in-memory row, for example "12345kn"
                ' becomes "12345".
                If rowAuftrag("kundenbestellnr").ToString.Contains("kn") Then
                    LogManager.logComedSync($"{logTag}Co-Med Auftrag in Zeile {rowIndex} hat keine numerische Kundenbestellnr: {rowAuftrag("kundenbestellnr")} entferne Suffix 'kn'", True, True, False, False)
                    rowAuftrag("kundenbestellnr") = rowAuftrag("kundenbestellnr").ToString.Replace("kn", "")
                End If
                ' IsNumeric accepts values such as "1.5" or "99999999999". The TryParse below
                ' further limits values to whole numbers in the Int32 range, so "99999999999"
                ' passes here but is skipped there.
                If Not IsNumeric(rowAuftrag("kundenbestellnr")) Then
                    LogManager.logComedSync($"{logTag}Co-Med Auftrag in Zeile {rowIndex} hat keine numerische Kundenbestellnr: {rowAuftrag("kundenbestellnr")}", True, True, False, False)
                    Continue For
                End If
                If Not Integer.TryParse(rowAuftrag("kundenbestellnr"), rowOrderNumberNumeric) Then
                    LogManager.logComedSync($"{logTag}Co-Med Auftrag in Zeile {rowIndex} hat keine rein-numerische Kundenbestellnr: {rowAuftrag("kundenbestellnr")}", True, True, False, False)
                    Continue For
                End If

                ' The cleaned order number is used directly as the Orders ID and read from the
                ' database under ReadCommitted isolation.
                Dim bestellung As Orders = ObjectCreationManager.getObjectByID(Integer.Parse(rowAuftrag("kundenbestellnr")), GetType(Orders),
                                                                           RootNameSpace, ObjectCreationManager.LoadSource.Database, IsolationLevel.ReadCommitted)
                ' A missing order is written to both the error log and the sync log before moving
                ' to the next row.
                If IsNothing(bestellung) Then
                    LogManager.logError(Nothing, $"Bestellung  zu Co-Med Auftrag {rowAuftrag("kundenbestellnr")} in Zeile {rowIndex} existiert nicht!", True, False)
                    LogManager.logComedSync($"{logTag}Bestellung  zu Co-Med Auftrag {rowAuftrag("kundenbestellnr")} in Zeile {rowIndex} existiert nicht!", True, True, False, True)
                    Continue For
                Else
                    ' Orders never sent out, and orders already fully delivered, are skipped
                    ' whole.
                    If Not bestellung.transmitted Then
                        LogManager.logComedSync($"{logTag}{bestellung.translatedDocumentName} wurde nie an Co-Med übertragen und sollte nicht in der Aufrueck_LT vorkommen! Bestellung wird übersprungen." &
                                     Environment.NewLine & "Der in der Rückübertagung angegebene Lieferkunde ist: " & rowAuftrag("lieferkunde"), True, True, False, True)
                        Continue For
                    End If

                    If bestellung.deliveryComplete Then
                        LogManager.logComedSync($"{logTag}{bestellung.translatedDocumentName} wurde bereits komplett geliefert, überspringe die Bestellung.", True, True, False, False)
                        Continue For
                    End If

                    LogManager.logComedSync($"[{rowIndex}|{lineCount}] Bearbeite {bestellung.translatedDocumentName}({bestellung.mandateList.Count}{If(bestellung.mandateList.Count = 1, " Auftrag", " Aufträge")} verknüpft) ..", True, True, False, False)
                    waitScreen.updateProgressMinor($"Bearbeite {bestellung.translatedDocumentName} ({bestellung.mandateList.Count}{If(bestellung.mandateList.Count = 1, " Auftrag", " Aufträge")} verknüpft) ..", rowIndex, lineCount)
                    For Each rowPos In rowsPos

                        ' A position number above the order's position count is only logged. The
                        ' matching loop still runs, so the row can still match by reference number
                        ' or article number.
                        If rowPos("posnr") > bestellung.ordersPositions.Count Then
                            LogManager.logComedSync($"{logTag}{bestellung.translatedDocumentName}, Position {rowPos("posnr")} aus Aufrueck: Die Aufrueck_LT (Liefertermin) hat mehr Positionen als in der Bestellung vorhanden sind, Liefertermin wird nicht gesetzt.", True, True, False, True)
                        End If

                        For Each op As OrdersPosition In bestellung.ordersPositions
                            ' One of three rules must match, or the next position is tried.
                            ' Without cancelled positions, posnr, referenznr and the position
                            ' number must agree. When posnr and referenznr differ, referenznr must
                            ' equal the position ID. With cancelled positions and equal posnr and
                            ' referenznr, the article number must match. One row can match several
                            ' positions, for example through the same article number under the
                            ' third rule, and each match is then updated.
                            If Not bestellung.containsCancellatedPosition AndAlso rowPos("posnr") = rowPos("referenznr") AndAlso rowPos("posnr") = op.position.ToString Then
                                'Es wurden bereits stornierte Positionen zurück übertragen OR die Rückübetragung ist alt und die Bestellung welche zu Positionsnummern und ArtikelNr...
                            ElseIf rowPos("posnr") <> rowPos("referenznr") AndAlso rowPos("referenznr") = op.ordersPositionID.ToString Then
                                'Es wurden bereits stornierte Positionen zurück übertragen und Positionsnummern stimmen nicht mehr überein, nun werden die Posnr aus der eigentlichen Bestellposition und den PositionsID geprüft
                            ElseIf bestellung.containsCancellatedPosition AndAlso rowPos("posnr") = rowPos("referenznr") AndAlso op.orderArticleNo = rowPos("artikelnr") Then
                                'Es wurden bereits stornierte Positionen zurück übertragen und Positionsnummern stimmen nicht mehr überein, nun werden die Posnr aus der eigentlichen Bestellposition und den PositionsID geprüft
                            Else
                                'aussteigen wenn nicht passende position oder falsche Positionen oder falscher ArtikelnNr
                                Continue For
                            End If
                            'hier wurde passende position gefunden
                            If rowPos("referenznr").ToString.Length < 4 Then
                                ' Only for reference numbers shorter than four characters: the
                                ' row's article number must equal, ignoring case, either the
                                ' position's or its article's order number; otherwise the position
                                ' is logged and skipped.
                                If rowPos("artikelnr").ToString.ToLower <> op.orderArticleNo.ToLower AndAlso
                                        (IsNothing(op.articleProp) OrElse rowPos("artikelnr").ToString.ToLower <> op.articleProp.orderArticleNo.ToLower) Then
                                    LogManager.logComedSync($"{logTag}{bestellung.translatedDocumentName} aus dem alten System enthält stornierte Positionen und kann daher nicht bearbeitet werden. Position {op.position}|{bestellung.ordersPositions.Count}" &
                                                        $": Die Aufrueck Artikelbestellnr. {rowPos("artikelnr")} stimmt nicht mit der Bestellposition überein: {op.orderArticleNo} (menge_geliefert: {rowPos("menge_geliefert")}, Verpackungseinheit unbekannt). ", True, True, False, True)
                                    Continue For
                                End If
                                ' A mismatch between the position ID and the reference number is
                                ' only logged, as a warning if position numbers also differ and as
                                ' debug output otherwise; processing continues.
                                If op.ordersPositionID.ToString <> rowPos("referenznr") Then
                                    If rowPos("posnr") <> op.position Then
                                        LogManager.logComedSync($"{logTag}{bestellung.translatedDocumentName} aus dem alten System enthält stornierte Positionen," &
                                                 $" die Positionsnummern sind abweichend. Position {op.position}|{bestellung.ordersPositions.Count}" &
                                                    $". (Co-Med Posnr.{rowPos("posnr").ToString}) ermittelt aus Artikel-Bestellnr. {rowPos("artikelnr")}", True, True, False, False)
                                    Else
                                        LogManager.logDebug($"{bestellung.translatedDocumentName} aus dem alten System enthält stornierte Positionen. Position {op.position}|{bestellung.ordersPositions.Count}" &
                                                    $" (Co-Med Posnr.{rowPos("posnr").ToString}) ermittelt aus Artikel-Bestellnr. {rowPos("artikelnr")}", True, Nothing)
                                    End If
                                End If
                            End If

                            'Schlecht zu verstehen, wenn das Schönheits-Prinzip wichtiger als die Lesbarkeit erachtet wird  :-)
                            Dim artInfo = $"(Artikelbestell-Nr. {rowPos("artikelnr")}, Geliefert: {rowPos("menge_geliefert")}, Position {op.position}, Positions-ID {op.ordersPositionID}" &
                                $"{If(IsNothing(op.articleProp) OrElse Not op.articleProp.articleMed.shippingUnit.HasValue, "", $", Verpackungseinheit: {op.articleProp.articleMed.shippingUnit.Value.ToString("N1")}")})"

                            ' Cancelled positions and fully delivered positions are skipped; the
                            ' article summary is built only for the cancellation message.
                            If op.cancellation Then
                                LogManager.logComedSync($"{logTag}{bestellung.translatedDocumentName} -  (Zeile {rowIndex})" &
                                                        $"  - Bestellposition-ID {op.ordersPositionID} wurde in der Dranolor storniert, Zeile wird übersprungen.{artInfo}", True, True, False, False)
                                Continue For
                            ElseIf op.deliveryComplete Then
                                LogManager.logComedSync($"{logTag}{bestellung.translatedDocumentName}: Position {op.position} | {bestellung.ordersPositions.Count} ist bereits vollständig geliefert. ", True, True, False, False)
                                Continue For
                            End If

                            ' A position without articleMed aborts the whole run through the Catch
                            ' block, so archiving is skipped.
                            If IsNothing(op.article(True).articleMed) Then
                                Throw New Exception($"{bestellung.translatedDocumentName} - {op.translatedDocumentName} -  position {op.position} von {bestellung.ordersPositions.Count} articleMed does not exist for this position.")
                            End If

                            LogManager.logComedSync($"{logTag}{bestellung.translatedDocumentName}: Prüfe Position {op.position} ({op.ID}) von {bestellung.ordersPositions.Count}..", True, True, False, False)
                            ' An empty delivery week leaves the position unchanged.
                            If String.IsNullOrEmpty(rowPos("liefer_kw").ToString) Then
                                LogManager.logComedSync($"{logTag}{op.translatedFullDocumentName}: liefer_kw nicht gesetzt, überspringe Eintrag.", True, True, False, False)
                                Continue For
                            ElseIf Not String.IsNullOrEmpty(op.internalDescription) AndAlso op.internalDescription.ToLower.Contains(rowPos("liefer_kw").ToString.ToLower) Then
                                LogManager.logDebug($"{op.translatedFullDocumentName}: liefer_kw bereits in Bestellposition richtig gesetzt, überspringe Eintrag.", True, Nothing)
                                Continue For
                            End If

                            ' The edit is opened before changing the description and ended by Save
                            ' below.
                            op.BeginNestedEdit(op, False, True, False)

                            ' Nothing is replaced by an empty string so the append below starts
                            ' from a defined value.
                            If IsNothing(op.internalDescription) Then
                                op.internalDescription = ""
                            End If
                            ' Each new week value is appended as the tag, a space and "Liefer-KW:
                            ' value. ", so successive different weeks accumulate in the
                            ' description.
                            op.internalDescription &= COMED_TAG & " " & $"Liefer-KW: {rowPos("liefer_kw").ToString}. "

                            op.Save()

                            ' Counts saved positions, not orders.
                            increaseCounter += 1
                        Next
                    Next
                End If
            Next

            ' The summary compares all order rows read against the positions that were actually
            ' saved.
            LogManager.logComedSync($"[INFO] Aufrueck_LT (Liefertermin): {lineCount} Zeilen verarbeitet, {increaseCounter} Bestellpositionen gespeichert.", True, True, True, isNightlyAutoSyncRunning)
            LogManager.logComedSync("_________________________", True, True, False, isNightlyAutoSyncRunning)
            ' Reached only when the loop completes without an exception, so a failed run leaves
            ' the file in the download folder.
            archiveFiles(1, transferFilenames(BaseSync.ShopFileType.OrderDeliveryDates))

            Return increaseCounter
        Catch ex As Exception
            ' After logging, control falls out of the function with no Return, so the caller
            ' receives Nothing.
            LogManager.logComedSync("Fehlgeschlagen: Aufrueck_LT verarbeiten: " & Environment.NewLine & ex.Message, True, True, False, True)
            LogManager.logError(ex, "Fehlgeschlagen: Aufrueck_LT verarbeiten", True, Not isNightlyAutoSyncRunning)
        Finally
            ' Runs after every Return and after the Catch block.
            toggleDisableStuffDuringAutoProcessing(False)

        End Try
    End Function
End Class
