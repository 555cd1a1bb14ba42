' Imports an article file (artikel.xml) from the IxbeVel shop and mirrors it into external
' articles and, where one is linked, the matching internal article. Each row of the "artikel"
' table is matched to an ExternalArticle by prefixed article number and vendor. Rows in state "L"
' lock and unlink the internal article and delete the external one. Every other row is normalized
' into a string dictionary and written onto the external article and its ExternalArticleMed, then
' linked to an internal article if possible, with prices, units and special prices copied over.
' Changed objects are queued and written in batches through saveBulkArticles, and the Finally
' block cancels any edit still open and restores the UI.
Imports RBControl
Imports RBControl.DBs
Imports System.Text.RegularExpressions

Partial Public Class IxbeVelSync
Inherits BaseSync

#Region "Process Article Data"
''' <summary>
''' Returns True when processing completes or when there is no file or dataset to process. Returns
''' False when the dataset is malformed, a bulk save fails or an exception is caught. Whichever way
''' it exits, the Finally block cancels edits on objects still queued, closes the wait screen,
''' flushes the sync log and resets Article.silentMode.
''' </summary>
Protected Overrides Function artikel_verarbeiten_thread() As Boolean

    ' Passed as progressBarSizes to the first minor progress updates, before the row loop switches
    ' to rowsProcessed/countRows progress.
    Dim progressBarSize As Integer = 8
    Dim rowsProcessed As Integer = 0
    Dim saveEveryXRowUpdate As Integer = 100 'save bulk amounts of rows (because ArticleSave is slow)
    ' Holds every object waiting for saveBulkArticles: external articles, internal articles,
    ' ArticleMed records and special prices, in the order they were queued. It is cleared only
    ' after a successful save. Whatever is still in it when the method exits has its edit
    ' cancelled in Finally.
    Dim objectsBulkSave As New List(Of BaseClassData)
    Dim skippedArticles As New List(Of BaseClassData) 'save these with aborted changes incase only 1 object is edited
    ' Article groups created since the last successful bulk save. The group lookup falls back to
    ' this list by description2 when the database filter finds nothing, and the list is cleared
    ' after each successful batch.
    Dim articleGroupBulkSave As New List(Of ArticleGroup)
    ' Row number at the last successful batch save. It is only used as the start of the saved
    ' range in progress and log text.
    Dim lastrowsProcessed As Integer = 0
    ' Sum of the objects handed to successful bulk saves. The final summary message picks its
    ' wording from whether this is above zero.
    Dim totalRowsSaved As Integer = 0



    ' A BLANK separator line is logged at both the start and the end of a successful run, framing
    ' this run's entries in the sync log.
    LogManager.logIxbevelSync(BLANK, True, True)

    LogManager.logIxbevelSync("Artikel-Verarbeitung gestartet", True, True)

    ' The Finally block below runs on every Return inside this Try, including the early returns
    ' before the UI is disabled and before silent mode is set.
    Try
        ' Dir returns an empty string when the file does not exist, so a missing artikel.xml
        ' counts as nothing to do and returns True rather than an error.
        If Dir(localDownloadPath & transferFilenames(ShopFileType.ArticleData)) = "" Then
            LogManager.logIxbevelSync("Keine Artikel Datei (artikel.xml) zur Verarbeitung vorhanden.", True, True, Not isNightlyAutoSyncRunning, showSyncLogAfterSyncCompleted:=True)
            Return True
        End If

        ' Disabled here and re-enabled in Finally. Because Finally also runs after the early
        ' return above, the re-enable call runs even when this line was never reached.
        toggleDisableStuffDuringAutoProcessing(True)

        '###################################################################################################
        'Load artikel.xml as Dataset 
        '###################################################################################################


        waitScreen.updateProgressMinor("Lese artikel.xml ein..", 0, progressBarSizes:=progressBarSize)

        ' Nothing from getShopDataset is treated like a missing file: it is logged and returns
        ' True.
        Dim artikelDataSet As DataSet = getShopDataset(ShopFileType.ArticleData)
        If IsNothing(artikelDataSet) Then
            LogManager.logIxbevelSync("Kein artikel.xml Dataset zur Verarbeitung gefunden.", True, True)
            Return True
        End If

        ' Only the first table's row count is checked here. The presence of the "artikel" table is
        ' checked separately below.
        If artikelDataSet.Tables.Count = 0 OrElse artikelDataSet.Tables(0).Rows.Count = 0 Then
            LogManager.logError(Nothing, "artikel.xml ist fehlerhaft (Dataset leer).")
            Return False
        End If

        If Not artikelDataSet.Tables.Contains("artikel") Then
            LogManager.logError(Nothing, "In der artikel.xml ist die Tabelle 'artikel' nicht vorhanden.")
            Return False
        End If

        ' A missing "katalog" table is only logged and processing continues, because the loop
        ' below reads only the "artikel" table.
        If Not artikelDataSet.Tables.Contains("katalog") Then
            LogManager.logError(Nothing, "In der artikel.xml ist die Tabelle 'katalog' nicht vorhanden.")
        End If

        '###################################################################################################
        'Get number of articles to process
        '###################################################################################################

        Dim countRows As Integer = artikelDataSet.Tables("artikel").Rows.Count
        ' countRows is the denominator for progress output, and it is the "last row" test that
        ' forces a batch save on the final row.
        LogManager.logDebug("XML-Dateien enthalten " & countRows & " Artikel-Einträge")
        ' Counts rows whose converted special price was positive. It is logged once after the
        ' loop.
        Dim specialPriceCount As Integer = 0

        ' The same locked state is used to lock internal articles on "L" rows and to split the
        ' internal-article search into locked and unlocked candidates.
        Dim stateLocked As State = State.getState(State.DefaultStates.Locked, GetType(Article).Name)

        waitScreen.updateProgressMinor("Lade alle internen Artikel von Datenbank..", progressBarSizes:=progressBarSize)
        waitScreen.updateProgressMinor("Bearbeite " & countRows & " externe Artikel und zugehörige interne Artikel..", progressBarSizes:=progressBarSize)

        ' Stays set for the whole run and is reset in Finally.
        Article.silentMode = True

        'iterate through articles
        For Each artikelRow As DataRow In artikelDataSet.Tables("artikel").Rows

            'set rowcount for displaying with feedback
            rowsProcessed += 1


            ' Reset for each row, so a match from the previous row can never leak into this one.
            Dim extArticle As ExternalArticle = Nothing

            ' Only the external article number carries the prefix. For example, raw " 123 "
            ' becomes IXBEVEL_PREFIX & "123" when addPrefixToArticleNo is set, or "123" otherwise.
            ' The replacement lookup and the internal-article search below use the raw number from
            ' the row.
            Dim articleNoWithPrefix As String = If(addPrefixToArticleNo, IXBEVEL_PREFIX & Trim(artikelRow(ixbevelShopColumns.ArticleNo)), Trim(artikelRow(ixbevelShopColumns.ArticleNo)))

            ' Single quotes are doubled for the SQL literal. LIKE also treats % and _ as
            ' wildcards, so the query can return more than the exact number; the FindAll below
            ' keeps only entries whose articleNo equals the prefixed number.
            Dim extArticles As List(Of ExternalArticle) = ObjectCreationManager.getListByFilter("articleNo LIKE '" & articleNoWithPrefix.Replace("'", "''") & "' AND vendorID = " & SystemOptionsManager.IxbevelVendorID, GetType(ExternalArticle), RootNameSpace).Cast(Of ExternalArticle).ToList
            extArticles = extArticles.FindAll(Function(o) o.articleNo = articleNoWithPrefix).ToList 'FIX: mysql odbc query return-strcomp case -insensitive!

            ' With one match it is used. With several, the last is taken and the duplicates are
            ' logged. With none, extArticle stays Nothing and a new one is created below unless
            ' the number is listed as replaced.
            If extArticles.Count = 1 Then
                'found matching external article data, compare and update if necessary
                extArticle = extArticles.First
            ElseIf extArticles.Count > 1 Then
                'mehrere Ext Artikel mit gleicher artikelnr gefunden, nimm Letzten.
                'mit bestätigter anweisung sollten denke ich mehrere ext artikel mit gleicher artnr gelöscht werden.
                LogManager.logIxbevelSync(extArticles.Count & " Externe Artikel mit derselben Artikelnr. '" & articleNoWithPrefix & "' wurden gefunden. " & extArticles.Last.translatedDocumentName & " wird verwendet. Doppelte externe Artikel sollten in der Datenbank gelöscht werden.", True, True, showSyncLogAfterSyncCompleted:=True)
                extArticle = extArticles.Last

            Else
                LogManager.logDebug("IxbeVel Article with articleNo = '" & articleNoWithPrefix & "' AND vendorID = " & SystemOptionsManager.IxbevelVendorID & " not found in ExternalArticle.")
            End If

            ' The state is compared after ToUpper, so "l" also takes this path. Lock rows change
            ' no external fields. They only lock the linked internal article and delete the
            ' external article, or they skip the row when no external article exists.
            If artikelRow(ixbevelShopColumns.ArticleState).ToString.ToUpper = "L" Then
                'Article is locked, no further updating (except replacement below)
                'Delete found external article

                If Not IsNothing(extArticle) Then

                    'IxbeVel requested the option to set internal article state locked and not delete the relation.

                    If Not extArticle.editMode Then extArticle.BeginNestedEdit(extArticle)

                    'Connected internal article must be locked
                    If Not IsNothing(extArticle.internalArticle) Then
                        Dim internalArticle As Article = extArticle.internalArticle

                        ' The internal article gets its own edit only if none is open.
                        ' editArticleOnly is set only when this code opens the edit.
                        If Not internalArticle.editMode Then
                            internalArticle.BeginNestedEdit(internalArticle)
                            internalArticle.editArticleOnly = True
                        End If

                        'End connection to external article
                        If internalArticle.externalArticleID = extArticle.externalArticleID Then
                            ' The link is removed only when the internal article points at this
                            ' external article. A link to some other external article is left
                            ' alone.
                            internalArticle.externalArticle = Nothing 'always use Setters
                        End If

                        'Update internal article
                        If IsNothing(internalArticle.internalDescription) OrElse Not internalArticle.internalDescription.ToUpper.Contains(txtLockedOld.ToUpper) AndAlso Not internalArticle.internalDescription.ToUpper.Contains(txtLockedOld2.ToUpper) AndAlso Not internalArticle.internalDescription.ToUpper.Contains(txtLockedNew.ToUpper) Then
                            ' Runs when the description is Nothing or contains none of the three
                            ' markers, compared case-insensitively (AndAlso binds tighter than
                            ' OrElse in the condition). A Nothing description becomes " " plus the
                            ' marker. A repeated "L" row does not append the marker a second time.
                            internalArticle.internalDescription &= " " & txtLockedNew
                        End If

                        'update state
                        internalArticle.state = stateLocked

                        LogManager.logDebug(extArticle.translatedDocumentName & " -  trying to save corresponding internalArticle before deleting the external one - " & internalArticle.translatedDocumentName)
                        ' Saved immediately, outside the bulk queue, and before the external
                        ' article is deleted.
                        internalArticle.Save()

                    End If


                    LogManager.logIxbevelSync(extArticle.translatedDocumentName & " - " & extArticle.articleNo & " wird gelöscht.", True, True)
                    ' Delete and Save are called directly here, so lock rows add nothing to
                    ' objectsBulkSave.
                    extArticle.Delete()

                    extArticle.Save()

                Else
                    ' With no external article there is nothing to lock or delete, so the row is
                    ' skipped.
                    LogManager.logIxbevelSync("Externen Artikel mit Status 'L' (gelöscht) nicht gefunden: " & articleNoWithPrefix & " - überspringe Datensatz.", True, True)

                    Continue For
                End If

            Else


                'Check if Artikelnummer is already stored in ArticleReplacement by a new number.
                If IsNothing(extArticle) AndAlso DataBaseManager.ExecuteCommandAndReturnSingleTable("SELECT * From [med].ArticleReplacement WHERE ArticleNoOld = '" & artikelRow(ixbevelShopColumns.ArticleNo).ToString.Replace("'", "''") & "'", RootNameSpace).Rows.Count > 0 Then
                    ' Checked only when no external article was found. The raw number without
                    ' prefix is looked up as ArticleNoOld, and any hit prevents creating a new
                    ' external article. Existing external articles are updated regardless of this
                    ' table.
                    LogManager.logIxbevelSync("Lege Externen Artikel nicht an, da er bereits als alte Artikelnr. in Tabelle ArticleReplacement vorgemerkt ist: " & artikelRow(ixbevelShopColumns.ArticleNo), True, True)
                    Continue For
                ElseIf IsNothing(extArticle) Then
                    LogManager.logIxbevelSync("Externen Artikel nicht gefunden: " & artikelRow(ixbevelShopColumns.ArticleNo) & " - lege neuen an.", True, True)
                    ' A newly created external article has no ID until the bulk save. The later
                    ' ID.HasValue checks rely on this to suppress change logs for new records.
                    extArticle = New ExternalArticle
                    extArticle.CreateNewGUIObject(True)

                End If


                ' An edit that is already open is reused, so changes from this row join that edit
                ' instead of starting a new one.
                If Not extArticle.editMode Then
                    extArticle.BeginEdit(extArticle)
                End If


                'article info
                Dim articleFieldsToUpdate As New Dictionary(Of String, String)


                ' Builds a column-name to string map from the row. DBNull or empty values are
                ' replaced so that the later Parse calls see numbers: "1" for the unit columns,
                ' "0" for numeric and flag columns, and Nothing for everything else.
                For Each shopColumn As DataColumn In artikelRow.Table.Columns
                    Dim rowContent = artikelRow(shopColumn)

                    Dim columnName = shopColumn.ColumnName

                    ' drop empty rows - could be ugly

                    If IsDBNull(rowContent) OrElse IsNothing(rowContent) OrElse String.IsNullOrEmpty(rowContent) Then
                        'set defaults and skip some columns
                        Select Case columnName.ToLower
                            Case ixbevelShopColumns.ArticleText, ixbevelShopColumns.ArticleNo
                                LogManager.logIxbevelSync("Artikel Feld '" & columnName & "' ist leer." & If(IsDBNull(artikelRow(ixbevelShopColumns.ArticleNo)), "", artikelRow(ixbevelShopColumns.ArticleNo)) & If(IsDBNull(artikelRow(ixbevelShopColumns.ArticleText)), "", artikelRow(ixbevelShopColumns.ArticleText)) & " nicht übernommen. Daten unvollständig", True, True)
                                ' An empty ArticleText or ArticleNo discards everything collected
                                ' so far and leaves this inner loop. The empty dictionary then
                                ' makes the row skip at the Count check, without queueing
                                ' anything.
                                articleFieldsToUpdate.Clear() 'throw saved data out if pk is empty
                                Exit For 'do not apply any changes from that datarow, jump to saving empty article
                            Case ixbevelShopColumns.ShippingUnit, "pznfaktor", ixbevelShopColumns.PriceUnit
                                ' Units default to "1" because the price conversions below divide
                                ' by priceUnit and multiply by shippingUnit.
                                articleFieldsToUpdate.Add(columnName, "1")
                            Case ixbevelShopColumns.MedicalSupply, ixbevelShopColumns.Medicine, ixbevelShopColumns.VAT, ixbevelShopColumns.Cost, ixbevelShopColumns.RetailPrice1, ixbevelShopColumns.RRP, "nettoartikel", "ek_zl", "vk2", "min_vk2", "vk3", "min_vk3", "vk4", "min_vk4", "vk_nka", "verpackgroesse", "charge", "snr", ixbevelShopColumns.ArticleSpecialPriceValue, "hoehe", "breite", "laenge", "volumen", "gewicht", "apothekenpflicht", "chemoverbot", "frachtkostenpflichtig", "rueckgabe_nicht_moeglich"
                                articleFieldsToUpdate.Add(columnName, "0")
                            Case Else
                                ' Entries that stay Nothing are why later reads guard with
                                ' IsNothing or If(value, "").
                                articleFieldsToUpdate.Add(columnName, Nothing)
                        End Select
                    ElseIf (columnName.ToLower = ixbevelShopColumns.ShippingUnit.ToLower OrElse columnName.ToLower = ixbevelShopColumns.PriceUnit.ToLower) AndAlso rowContent = "0" Then
                        ' Only the exact text "0" is replaced by "1". Other spellings of zero are
                        ' passed through as read.
                        articleFieldsToUpdate.Add(columnName, "1")
                    Else
                        ' Values are trimmed, so comparisons such as = "1" and the change checks
                        ' ignore surrounding whitespace.
                        articleFieldsToUpdate.Add(columnName, Trim(rowContent))
                    End If

                Next


                'Check if there are further updates
                If articleFieldsToUpdate.Count = 0 Then
                    ' Reached only when the dictionary was cleared above. Any other row yields one
                    ' entry per column.
                    Continue For
                End If


                'add empty columns to make working with it easier
                For Each missingColumn As String In {"gewicht", "snr", "charge", "hoehe", "breite", "laenge", "volumen", "ean", "pznfaktor", "masseinheit", "nettoartikel", "masseinheit",
                "chemoverbot", "apothekenpflicht", "rueckgabe_nicht_moeglich", "frachtkostenpflichtig", "vk_info", ixbevelShopColumns.PriceUnit}
                    ' Absent columns are filled with "" so that the indexer reads below do not
                    ' throw KeyNotFoundException; the ContainsKey guard also makes the repeated
                    ' "masseinheit" harmless. Columns not in this list, such as VAT, Cost,
                    ' RetailPrice1 and katalognr, are read through the indexer and must exist in
                    ' the XML. If one is missing, the read throws and the whole run ends in the
                    ' outer Catch.
                    If Not articleFieldsToUpdate.ContainsKey(missingColumn) Then articleFieldsToUpdate.Add(missingColumn, "")
                Next

                ' Set basic data
                If IsNothing(extArticle.externalArticleMed) Then
                    ' The new Med record joins the external article's edit, so it is saved or
                    ' cancelled together with it.
                    extArticle.externalArticleMed = New ExternalArticleMed
                    extArticle.externalArticleMed.BeginNestedEdit(extArticle, False, False)
                End If

                ' Batch wins when both "charge" and "snr" are "1". Empty values default to "0",
                ' which gives the normal type.
                If articleFieldsToUpdate("charge") = "1" Then
                    extArticle.articleType = ObjectType.getArticleType(ObjectType.ArticleTypes.Batch, GetType(ExternalArticle).Name)
                ElseIf articleFieldsToUpdate("snr") = "1" Then
                    extArticle.articleType = ObjectType.getArticleType(ObjectType.ArticleTypes.SerialNumber, GetType(ExternalArticle).Name)
                    'SN
                Else
                    extArticle.articleType = ObjectType.getArticleType(ObjectType.ArticleTypes.Normal, GetType(ExternalArticle).Name)
                End If


                'Search words
                Try
                    ' MatchCode1 to MatchCode3 are written only when the searchword value exists,
                    ' is not Nothing, the extra field is available and the value differs. An
                    ' exception is logged and does not stop the row.
                    For Each searchwordNo As String In {"1", "2", "3"}
                        If articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.Searchword & searchwordNo) AndAlso Not IsNothing(articleFieldsToUpdate(ixbevelShopColumns.Searchword & searchwordNo)) AndAlso
                            extArticle.extraFieldAvailable("MatchCode" & searchwordNo) AndAlso Not Equals(extArticle.extraFieldRow("MatchCode" & searchwordNo), articleFieldsToUpdate(ixbevelShopColumns.Searchword & searchwordNo)) Then
                            extArticle.extraFieldRow("MatchCode" & searchwordNo) = articleFieldsToUpdate(ixbevelShopColumns.Searchword & searchwordNo)
                        End If

                    Next
                Catch ex As Exception
                    LogManager.logError(ex, "Could not set Searchwords (" & ixbevelShopColumns.Searchword & ") in Extrafields of " & extArticle.translatedDocumentName)
                End Try

                'Artikelgruppen
                Try
                    ' Same guard as for the searchwords: the group name is written to the extra
                    ' field only when it is present and differs, and errors are only logged.
                    If articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.ArticleGroup) AndAlso Not IsNothing(articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup)) AndAlso
                        extArticle.extraFieldAvailable("ArticleGroupName") AndAlso Not Equals(extArticle.extraFieldRow("ArticleGroupName"), articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup)) Then
                        extArticle.extraFieldRow("ArticleGroupName") = articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup)

                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Could not set ArticleGroupName in Extrafields of " & extArticle.translatedDocumentName)
                End Try

                ' Only the exact value "1" gives 1. Empty, "0" or anything else gives 0.
                extArticle.externalArticleMed.cmIsNetArticle = If(String.IsNullOrEmpty(articleFieldsToUpdate("nettoartikel")) OrElse articleFieldsToUpdate("nettoartikel") <> "1", 0, 1)

                ' The text passed in joins ArticleText, PriceUnit and masseinheit. For example,
                ' "ABC", "10" and "X" give "ABC, 10 X"; with an empty masseinheit the text ends in
                ' a space.
                zerpflueckeArtikeltext(extArticle, articleFieldsToUpdate(ixbevelShopColumns.ArticleText) & ", " & articleFieldsToUpdate(ixbevelShopColumns.PriceUnit) & " " & articleFieldsToUpdate("masseinheit"))
                ' The vendor is always the IxbeVel vendor, which keeps the record findable by the
                ' vendorID filter at the top of the loop on later runs.
                extArticle.vendorID = SystemOptionsManager.IxbevelVendorID

                ' The number is written when it is empty, which is the case for new records, and
                ' the log line appears only for already saved ones. The ElseIf rewrites it when
                ' the stored number differs in an invariant comparison, which also detects
                ' case-only differences.
                If String.IsNullOrEmpty(extArticle.articleNo) Then
                    If extArticle.ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel ohne ArtNo das erste mal artnr gesetzt wird 
                        LogManager.logIxbevelSync(extArticle.translatedDocumentName & ": Setze Artikelnr. erstmalig auf " & articleNoWithPrefix, True, True)
                    End If
                    extArticle.articleNo = articleNoWithPrefix
                ElseIf Not String.Equals(extArticle.articleNo, articleNoWithPrefix, StringComparison.InvariantCulture) Then 'prüft auch auf groß-kleinschreibung

                    LogManager.logIxbevelSync(extArticle.translatedDocumentName & ": Ändere Artikelnr. von " & extArticle.articleNo & " auf " & articleNoWithPrefix & " wegen Groß-Kleinschreibung", True, True)

                    extArticle.articleNo = articleNoWithPrefix
                End If

                ' The order number is set only once. A later change of katalognr in the file does
                ' not overwrite an existing order number.
                If String.IsNullOrEmpty(extArticle.orderArticleNo) Then
                    If extArticle.ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel ohne ArtNo das erste mal artnr gesetzt wird 
                        LogManager.logIxbevelSync(extArticle.translatedDocumentName & ": Setze Bestellnr. erstmalig auf " & articleFieldsToUpdate("katalognr"), True, True)
                    End If
                    extArticle.orderArticleNo = articleFieldsToUpdate("katalognr")
                End If

                'catalog year
                Dim catalogYear As Integer = 0
                ' The year stays 0 when the value is absent or invalid. Non-numeric text keeps
                ' only digits and dots, so "Katalog 2021" becomes 2021, while "2021/22" becomes
                ' 202122 and is reset to 0 by the 1980 to 2100 range check. A failed TryParse also
                ' leaves 0.
                If articleFieldsToUpdate.ContainsKey("katalogjahr") AndAlso Not String.IsNullOrEmpty(articleFieldsToUpdate("katalogjahr")) Then

                    Dim tempCatalogYear As String = articleFieldsToUpdate("katalogjahr")
                    If Not IsNumeric(articleFieldsToUpdate("katalogjahr")) Then
                        tempCatalogYear = Regex.Replace(articleFieldsToUpdate("katalogjahr"), "[^0-9.]", "")
                    End If

                    If Not Integer.TryParse(tempCatalogYear, catalogYear) Then
                        LogManager.logDebug(extArticle.translatedDocumentName & ": Could not set catalog year to " & articleFieldsToUpdate("katalogjahr") & ", not a valid integer value.")
                    ElseIf catalogYear < 1980 OrElse catalogYear > 2100 Then
                        LogManager.logDebug(extArticle.translatedDocumentName & ": Could not set catalog year to " & articleFieldsToUpdate("katalogjahr") & ", result " & catalogYear & " is not a valid year value.")
                        catalogYear = 0
                    End If
                End If
                extArticle.externalArticleMed.cmCatalogYear = catalogYear

                'Lagertyp (be it freezer, chamber or own warehouse ; )

                If articleFieldsToUpdate.ContainsKey("lagertyp") AndAlso Not String.IsNullOrEmpty(articleFieldsToUpdate("lagertyp")) AndAlso IsNumeric(articleFieldsToUpdate("lagertyp")) Then
                    Dim lagertyp As Integer = 0
                    ' IsNumeric accepts values such as "1.5" that Integer.TryParse rejects. Those
                    ' are logged and the previous storage type is kept.
                    If Integer.TryParse(articleFieldsToUpdate("lagertyp"), lagertyp) Then
                        extArticle.externalArticleMed.cmStorageType = lagertyp
                    Else
                        LogManager.logDebug(extArticle.translatedDocumentName & ": Could not read 'lagertyp' as integer:  " & articleFieldsToUpdate("lagertyp"))
                    End If
                End If

                ' Copied as given whenever the column exists, so an empty column writes Nothing
                ' over the stored value.
                If articleFieldsToUpdate.ContainsKey("katalogseite") Then extArticle.externalArticleMed.cmCatalogPage = articleFieldsToUpdate("katalogseite")
                If articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.PZNNo) Then extArticle.externalArticleMed.PZNNo = articleFieldsToUpdate(ixbevelShopColumns.PZNNo)
                If articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.MedicalAidNo) Then extArticle.externalArticleMed.medicalAidNo = articleFieldsToUpdate(ixbevelShopColumns.MedicalAidNo)
                ' An empty VAT has already been defaulted to "0". A non-numeric value throws and
                ' ends the run in the outer Catch.
                extArticle.VAT = Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.VAT))


                ' The parsed shipping unit is never empty at this point thanks to the defaults. It
                ' is only written, and logged, when it differs from the stored unit.
                If articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.ShippingUnit) AndAlso Not Equals(extArticle.externalArticleMed.shippingUnit, Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.ShippingUnit))) Then
                    LogManager.logIxbevelSync(extArticle.translatedDocumentName & ": Abgabeeinheit geändert von " & extArticle.externalArticleMed.shippingUnit & " auf " & Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.ShippingUnit)), True, True)
                    extArticle.externalArticleMed.shippingUnit = Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.ShippingUnit))
                End If

                ' When the column is absent its entry is "", so the stored priceUnit is kept and
                ' used by the conversions below.
                If articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.PriceUnit) AndAlso Not String.IsNullOrEmpty(articleFieldsToUpdate(ixbevelShopColumns.PriceUnit)) Then
                    extArticle.externalArticleMed.priceUnit = Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.PriceUnit))
                End If

                'Article Group
                Dim articleGroupFilter As String = "Description2 = '" & If(articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup), "").Replace("'", "''") & "' OR " &
                                                   "Description = '" & If(articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup), "").Replace("'", "''") & "'"

                ' Matches Description2 or Description exactly, with quotes doubled. A Nothing
                ' group name is used as an empty string in the filter.
                Dim artikelGruppen As List(Of ArticleGroup) = ObjectCreationManager.getListByFilter(articleGroupFilter, GetType(ArticleGroup), RootNameSpace).Cast(Of ArticleGroup).ToList

                ' Falls back to groups created earlier in this batch, matching on description2
                ' only.
                If artikelGruppen.Count = 0 Then
                    'try saving find result in list finding every article/external view time from modified xml
                    artikelGruppen = articleGroupBulkSave.FindAll(Function(o) o.description2 = articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup)).ToList
                End If

                Dim artikelGruppeToSave As ArticleGroup


                If artikelGruppen.Count = 0 Then

                    ' If it's not set as to always create new ArticleGroupNames, then skip
                    ' updating the article group for anything that came through here.
                    If SystemOptionsManager.IxbevelCreateNewArticleGroup Then


                        'article group not found, create new
                        LogManager.logIxbevelSync("[" & rowsProcessed & "|" & countRows & "] Artikelgruppe nicht gefunden: '" & articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup) & "', wird neu erstellt.", True, True)
                        ' A new group gets a prefixed description and the raw name as
                        ' description2, so the Description2 filter finds it on later rows. It is
                        ' saved at once rather than queued, and also cached in
                        ' articleGroupBulkSave.
                        artikelGruppeToSave = New ArticleGroup

                        artikelGruppeToSave.BeginNestedEdit(extArticle, False, False)

                        artikelGruppeToSave.description = "IxbeVel Artikelgruppe " & articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup)
                        artikelGruppeToSave.description2 = articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup)

                        'currently save every ArticleGroup immediatedly (every group should only have to be saved once in first run!)
                        artikelGruppeToSave.Save()
                        articleGroupBulkSave.Add(artikelGruppeToSave)

                        extArticle.articleGroup = artikelGruppeToSave

                    Else

                        'If set not to create new ArticleGroupNames, then skip
                        'updating the article group for anything that came through here.
                        LogManager.logDebug("[" & rowsProcessed & "|" & countRows & "] Artikelgruppe nicht gefunden: '" & articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup) & "', wird nicht erstellt.")


                    End If


                Else
                    'use first found artikelgruppe
                    extArticle.articleGroup = artikelGruppen.First

                    ' With several matches the first one stays assigned, and all IDs are logged to
                    ' help find the duplicates.
                    If artikelGruppen.Count > 1 Then
                        LogManager.logError(Nothing, "Found multiple ArticleGroups named '" & articleFieldsToUpdate(ixbevelShopColumns.ArticleGroup) & "', using the first. Group IDs: " & String.Join(",", artikelGruppen.Select(Function(x) x.ID).ToList))
                    End If

                End If

                ' Divides the file price by priceUnit, multiplies by shippingUnit, scales by 100,
                ' adds 0.9, truncates and divides by 10000. This gives the value divided by 100,
                ' with four decimals, rounded up when the remainder is at least 0.1 of the last
                ' digit. For example, 1234 with units 1 and 1 gives 123400.9, then 123400, then
                ' 12.34. A value of 10 with priceUnit 3 gives 334.23, then 334, then 0.0334.
                Dim cost As Decimal = CDec(Fix(Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.Cost)) / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9) / 10000) '20200602.2359 - convert here instead of in anchor below.
                If Not Equals(extArticle.cost, cost) Then

                    If extArticle.ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel geändert wird
                        LogManager.logDebug(extArticle.translatedDocumentName & ": Ändere EK ( XML: " & articleFieldsToUpdate(ixbevelShopColumns.Cost) & "): " & Environment.NewLine & "  [ALT] " & extArticle.cost & Environment.NewLine & "  [NEU] " & cost)
                    End If

                    ' The same formula as above, assigned only when the result differs. The log
                    ' line appears only for records that are already saved.
                    extArticle.cost = CDec(Fix(Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.Cost)) / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9) / 10000) '20200602.2359 - convert here instead of in anchor below.

                End If

                'export cost_nka
                If articleFieldsToUpdate.ContainsKey("ek_zl") AndAlso Not String.IsNullOrEmpty(articleFieldsToUpdate("ek_zl")) AndAlso articleFieldsToUpdate("ek_zl") <> "0" Then
                    ' Uses the same conversion as cost. An empty or "0" ek_zl gives 0.
                    extArticle.externalArticleMed.cmCostZL = Decimal.Parse(Fix(Decimal.Parse(articleFieldsToUpdate("ek_zl")) / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9) / 10000)
                Else
                    extArticle.externalArticleMed.cmCostZL = 0
                End If
                ' this is the price of the article, per shippingunit, but we want price/currentUnit
                ' by dividing by the shippung unit, we get which price we have to use for this number of currentUnits

                Dim retailPrice1 As Decimal = Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.RetailPrice1))
                ' The RRP is read only when its key exists; otherwise it is 0. When VK1 is 0, the
                ' next line falls back to the RRP value, which is read through the indexer.
                Dim RRP As Decimal = If(articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.RRP), Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.RRP)), 0)
                If retailPrice1 = 0 Then retailPrice1 = Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.RRP))

                ' Uses the same conversion as cost. For example, 995 with units 1 and 1 gives
                ' 9.95.
                Dim rp As Decimal = Decimal.Parse(Fix(retailPrice1 / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9) / 10000)

                Dim RRPConverted As Decimal = Decimal.Parse(Fix(RRP / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9) / 10000)

                ' When the converted retail price is 0 but the cost is not, the price is computed
                ' from the cost with the first retail markup.
                If rp = 0 AndAlso extArticle.cost <> 0 Then
                    'no retail price delivered, calculate it from the cost with the markup of VK1
                    rp = SystemOptionsManager.calculateRetailPriceMarkup(extArticle.cost, 0, CDbl(SystemOptionsManager.RetailPriceMarkup(1)))
                    LogManager.logIxbevelSync(extArticle.translatedDocumentName & ": IxbeVel VK ist 0, EK ist aber <> 0 -> Berechne VK mit Aufschlag " & SystemOptionsManager.RetailPriceMarkup(1) & ": " & rp, True, True)
                    LogManager.logDebug("IxbeVel Article [" & rowsProcessed & "|" & countRows & "] " & extArticle.articleNo & ": IxbeVel VK1 is " & articleFieldsToUpdate(ixbevelShopColumns.RetailPrice1) & " but EK is " & extArticle.cost & ". Using calculated retailprice with retailprice markup " & SystemOptionsManager.RetailPriceMarkup(1))
                End If

                ' Assigned only when it changed, and logged only for records that are already
                ' saved.
                If Not Equals(extArticle.retailPrice, rp) Then

                    If extArticle.ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel geändert wird
                        LogManager.logDebug(extArticle.translatedDocumentName & ": Ändere VK ( XML: VK1=" & articleFieldsToUpdate(ixbevelShopColumns.RetailPrice1) & Environment.NewLine & "  [ALT] " & extArticle.retailPrice & Environment.NewLine & "  [NEU] " & rp)
                    End If

                    extArticle.retailPrice = rp
                End If

                ' Checks the raw RRP, not the converted value. A raw 0 clears the external RRP to
                ' Nothing.
                If RRP <> 0 Then

                    extArticle.RRP = RRPConverted

                Else
                    extArticle.RRP = Nothing
                End If

                Dim dblRetailPriceNKA As Decimal = If(articleFieldsToUpdate.ContainsKey("vk_nka"), Decimal.Parse(articleFieldsToUpdate("vk_nka")), 0)
                ' The NKA price is converted like the other prices. A missing vk_nka gives 0.
                Dim retailPriceNKA As Decimal = Decimal.Parse(Fix(dblRetailPriceNKA / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9) / 10000)

                ' The NKA price is stored only when it is positive and changed. A converted 0
                ' clears a previously stored NKA price to Nothing, while a negative value leaves
                ' it as it was.
                If Not Equals(extArticle.externalArticleMed.cmRetailPriceNKA, retailPriceNKA) AndAlso retailPriceNKA > 0 Then

                    'warum nur änderungsmeldung, wenn nkapreis neu gesetzt? wird auch bei neu importierten artikeln überflüssig gemeldet
                    If extArticle.ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel geändert wird
                        LogManager.logDebug(extArticle.translatedDocumentName & ": Ändere VK_NKA ( XML: VK_NKA=" & articleFieldsToUpdate("vk_nka") & ", VK=" & articleFieldsToUpdate(ixbevelShopColumns.RRP) & ", Verpackeinh.= " & extArticle.externalArticleMed.shippingUnit & "): " & Environment.NewLine & "  [ALT] " & extArticle.externalArticleMed.cmRetailPriceNKA & Environment.NewLine & "  [NEU] " & retailPriceNKA)
                    End If

                    extArticle.externalArticleMed.cmRetailPriceNKA = retailPriceNKA

                ElseIf retailPriceNKA = 0 AndAlso extArticle.externalArticleMed.cmRetailPriceNKA.HasValue Then

                    'remove published ic-write-price if no longer on recipient price list
                    extArticle.externalArticleMed.cmRetailPriceNKA = Nothing
                End If

                'medical supply
                extArticle.externalArticleMed.medicalSupply = (articleFieldsToUpdate(ixbevelShopColumns.MedicalSupply) = "1")
                ' Each flag is True only for the exact value "1". Empty values were defaulted to
                ' "0" and give False.
                extArticle.externalArticleMed.notForChemo = (articleFieldsToUpdate("chemoverbot") = "1")
                extArticle.externalArticleMed.medicine = (articleFieldsToUpdate(ixbevelShopColumns.Medicine) = "1")
                extArticle.externalArticleMed.pharmacyOnly = (articleFieldsToUpdate("apothekenpflicht") = "1")

                extArticle.externalArticleMed.noReturn = (articleFieldsToUpdate("rueckgabe_nicht_moeglich") = "1")
                extArticle.externalArticleMed.shippingCostMandatory = (articleFieldsToUpdate("frachtkostenpflichtig") = "1")

                '20200527.2359
                If Not String.IsNullOrEmpty(articleFieldsToUpdate("vk_info")) Then
                    ' The vk_info text is appended only once. The Contains check is
                    ' case-sensitive, so the same text with different casing is appended again.
                    If IsNothing(extArticle.internalDescription) Then extArticle.internalDescription = ""

                    If Not extArticle.internalDescription.Contains(articleFieldsToUpdate("vk_info")) Then
                        extArticle.internalDescription &= " " & articleFieldsToUpdate("vk_info")
                    End If
                End If

                Try
                    ' Weight is taken only when it is non-empty, numeric, not "-1" and greater
                    ' than 0 after parsing. AllowDecimalPoint rejects signs and thousands
                    ' separators. A parse failure is logged at debug level and the stored weight
                    ' is kept, so 0 or a negative value never overwrites it.
                    If Not String.IsNullOrEmpty(articleFieldsToUpdate("gewicht")) AndAlso IsNumeric(articleFieldsToUpdate("gewicht")) AndAlso articleFieldsToUpdate("gewicht") <> "-1" Then
                        Dim weight As Decimal = Decimal.Parse(articleFieldsToUpdate("gewicht"), Globalization.NumberStyles.AllowDecimalPoint)
                        If weight > 0 Then extArticle.weight = weight
                    End If
                Catch ex As Exception
                    LogManager.logDebug(extArticle.translatedFullDocumentName & ": Gewicht '" & articleFieldsToUpdate("gewicht") & "' konnte nicht ausgewertet werden, Wert wird übersprungen.")
                End Try

                Try
                    ' Height, and below it width, length and volume, follow the same rule as
                    ' weight but are written to ExternalArticleMed.
                    If Not String.IsNullOrEmpty(articleFieldsToUpdate("hoehe")) AndAlso IsNumeric(articleFieldsToUpdate("hoehe")) AndAlso articleFieldsToUpdate("hoehe") <> "-1" Then
                        Dim height As Decimal = Decimal.Parse(articleFieldsToUpdate("hoehe"), Globalization.NumberStyles.AllowDecimalPoint)
                        If height > 0 Then extArticle.externalArticleMed.height = height
                    End If
                Catch ex As Exception
                    LogManager.logDebug(extArticle.translatedFullDocumentName & ": Höhe '" & articleFieldsToUpdate("hoehe") & "' konnte nicht ausgewertet werden, Wert wird übersprungen.")
                End Try

                Try
                    If Not String.IsNullOrEmpty(articleFieldsToUpdate("breite")) AndAlso IsNumeric(articleFieldsToUpdate("breite")) AndAlso articleFieldsToUpdate("breite") <> "-1" Then
                        Dim width As Decimal = Decimal.Parse(articleFieldsToUpdate("breite"), Globalization.NumberStyles.AllowDecimalPoint)
                        If width > 0 Then extArticle.externalArticleMed.width = width
                    End If

                Catch ex As Exception
                    LogManager.logDebug(extArticle.translatedFullDocumentName & ": Breite '" & articleFieldsToUpdate("breite") & "' konnte nicht ausgewertet werden, Wert wird übersprungen.")
                End Try

                Try
                    If Not String.IsNullOrEmpty(articleFieldsToUpdate("laenge")) AndAlso IsNumeric(articleFieldsToUpdate("laenge")) AndAlso articleFieldsToUpdate("laenge") <> "-1" Then
                        Dim length As Decimal = Decimal.Parse(articleFieldsToUpdate("laenge"), Globalization.NumberStyles.AllowDecimalPoint)
                        If length > 0 Then extArticle.externalArticleMed.length = length
                    End If

                Catch ex As Exception
                    LogManager.logDebug(extArticle.translatedFullDocumentName & ": laenge '" & articleFieldsToUpdate("laenge") & "' konnte nicht ausgewertet werden, Wert wird übersprungen.")
                End Try

                Try
                    If Not String.IsNullOrEmpty(articleFieldsToUpdate("volumen")) AndAlso IsNumeric(articleFieldsToUpdate("volumen")) AndAlso articleFieldsToUpdate("volumen") <> "-1" Then
                        Dim volume As Decimal = Decimal.Parse(articleFieldsToUpdate("volumen"), Globalization.NumberStyles.AllowDecimalPoint)
                        If volume > 0 Then extArticle.externalArticleMed.volume = volume
                    End If

                Catch ex As Exception
                    LogManager.logDebug(extArticle.translatedFullDocumentName & ": volumen '" & articleFieldsToUpdate("volumen") & "' konnte nicht ausgewertet werden, Wert wird übersprungen.")
                End Try
                ' An empty value gives 1. A value that is not an integer makes Integer.Parse
                ' throw, which ends the run in the outer Catch.
                extArticle.externalArticleMed.PZNFactor = If(String.IsNullOrEmpty(articleFieldsToUpdate("pznfaktor")), 1, Integer.Parse(articleFieldsToUpdate("pznfaktor")))
                ' The article class is copied from the state column, which is never "L" on this
                ' path.
                extArticle.externalArticleMed.cmArticleClass = articleFieldsToUpdate(ixbevelShopColumns.ArticleState)
                extArticle.externalArticleMed.packageUnit = articleFieldsToUpdate("masseinheit")
                ' The EAN is always overwritten, with "" when the column is empty or absent.
                extArticle.EAN = articleFieldsToUpdate("ean")

                'try to link to existing internal article

                If IsNothing(extArticle.internalArticle) Then
                    'no internal artikel linked, search by OrderArticleNo

                    Dim searchText As String = " (IxbeVel Artikelnr. " & artikelRow(ixbevelShopColumns.ArticleNo) & ", Katalognr." & articleFieldsToUpdate("katalognr") & ")"

                    ' Candidates are internal articles whose orderArticleNo equals the raw,
                    ' unprefixed number for the same vendor. They are fetched twice, once
                    ' excluding and once only including the locked state.
                    Dim filteredArticles As List(Of Article) = ObjectCreationManager.getListByFilter(" orderArticleNo = '" & artikelRow(ixbevelShopColumns.ArticleNo).ToString.Replace("'", "''") & "' AND vendorID = " & extArticle.vendorID & " AND Stateid <> " & stateLocked.ID, GetType(Article), Nothing).Cast(Of Article).ToList
                    Dim filteredAndLockedArticles As List(Of Article) = ObjectCreationManager.getListByFilter(" orderArticleNo = '" & artikelRow(ixbevelShopColumns.ArticleNo).ToString.Replace("'", "''") & "' AND vendorID = " & extArticle.vendorID & " AND Stateid = " & stateLocked.ID, GetType(Article), Nothing).Cast(Of Article).ToList

                    'FetchLockedAndNotLocked "This is usually done in order to unlock a locked internal article instead of creating a new one."


                    Dim internalArticle As Article = Nothing

                    ' Linking happens only with exactly one unlocked candidate that has no
                    ' external article. One already-linked candidate or several candidates are
                    ' only logged. Locked candidates are considered only when there is no unlocked
                    ' one.
                    If filteredArticles.Count = 1 AndAlso IsNothing(filteredArticles.First.externalArticle) Then

                        'make external and matching internal article linked
                        internalArticle = filteredArticles.First

                    ElseIf filteredArticles.Count = 1 AndAlso Not IsNothing(filteredArticles.First.externalArticle) Then

                        LogManager.logIxbevelSync("Kann " & extArticle.translatedDocumentName & " NICHT mit " & filteredArticles.First.translatedDocumentName & " verknüpfen, da dieser bereits mit " & filteredArticles.First.externalArticle.translatedDocumentName & " verknüpft ist." & searchText, True, True, showSyncLogAfterSyncCompleted:=True)

                    ElseIf filteredArticles.Count > 1 Then

                        LogManager.logIxbevelSync("Kann " & extArticle.translatedDocumentName & " NICHT mit internem verknüpfen, da " & filteredArticles.Count & " passende mit IxbeVel Artikelnr. " & artikelRow(ixbevelShopColumns.ArticleNo) & " vorhanden sind." & searchText, True, True, showSyncLogAfterSyncCompleted:=True)

                    ElseIf filteredArticles.Count = 0 AndAlso filteredAndLockedArticles.Count > 0 Then

                        '20201123-0035
                        'Try to find matching locked internal article and unlock/link to it.
                        For Each lockedArticle As Article In filteredAndLockedArticles
                            ' Only locked articles whose description carries one of the lock
                            ' markers qualify, which marks them as locked by the "L" path. The
                            ' first one without a successor article is unlocked and the loop
                            ' stops.
                            If Not IsNothing(lockedArticle.internalDescription) AndAlso (lockedArticle.internalDescription.ToUpper.Contains(txtLockedOld.ToUpper) OrElse lockedArticle.internalDescription.ToUpper.Contains(txtLockedOld2.ToUpper) OrElse lockedArticle.internalDescription.ToUpper.Contains(txtLockedNew.ToUpper)) Then
                                If lockedArticle.successorArticleID.HasValue Then
                                    'Node locked state with successor false
                                    LogManager.logIxbevelSync("Kann " & extArticle.translatedDocumentName & " NICHT mit internem " & lockedArticle.translatedDocumentName & " verknüpfen, da dieser gesperrt ist und einen Nachfolgeartikel hat." & searchText, True, True, showSyncLogAfterSyncCompleted:=True)
                                Else
                                    'Unlock article and link with external one.
                                    internalArticle = lockedArticle
                                    LogManager.logDebug("Found matching article that was locked by IxbevelSync, unlocking and linking: " & lockedArticle.translatedFullDocumentName)

                                    'unlock Article
                                    If Not internalArticle.editMode Then
                                        ' The edit is opened with the external article as editor.
                                        ' The Initialized state replaces the locked one.
                                        internalArticle.BeginEdit(extArticle)
                                        internalArticle.editArticleOnly = True
                                    End If
                                    internalArticle.state = State.getState(State.DefaultStates.Initialized, GetType(Article).Name)
                                    If Not String.IsNullOrWhiteSpace(internalArticle.internalDescription) Then
                                        If internalArticle.internalDescription.ToUpper.Contains(txtLockedOld.ToUpper) Then
                                            ' Contains tests case-insensitively, but
                                            ' String.Replace is case-sensitive, so only a marker
                                            ' spelled exactly in upper case is removed from the
                                            ' description.
                                            internalArticle.internalDescription = internalArticle.internalDescription.Replace(txtLockedOld.ToUpper, "")
                                        End If
                                        If internalArticle.internalDescription.ToUpper.Contains(txtLockedOld2.ToUpper) Then
                                            internalArticle.internalDescription = internalArticle.internalDescription.Replace(txtLockedOld2.ToUpper, "")
                                        End If
                                        If internalArticle.internalDescription.ToUpper.Contains(txtLockedNew.ToUpper) Then
                                            internalArticle.internalDescription = internalArticle.internalDescription.Replace(txtLockedNew.ToUpper, "")
                                        End If
                                    End If

                                    LogManager.logIxbevelSync(info_tag & internalArticle.translatedDocumentName & " wurde entsperrt und mit " & extArticle.translatedDocumentName & " verknüpft, interne Artikelnr. " & internalArticle.articleNo & ". " & searchText, True, True, showSyncLogAfterSyncCompleted:=True)

                                    Exit For
                                End If
                            End If
                        Next lockedArticle
                        If IsNothing(internalArticle) Then
                            ' Reached when no locked candidate carries a marker, or every one that
                            ' does has a successor. Only the first locked candidate is named in
                            ' the log.
                            LogManager.logIxbevelSync("Kann " & extArticle.translatedDocumentName & " NICHT mit internem " & filteredAndLockedArticles.First.translatedDocumentName & " verknüpfen, da dieser gesperrt ist." & searchText, True, True, showSyncLogAfterSyncCompleted:=True)
                        End If
                    End If

                    If Not IsNothing(internalArticle) Then
                        ' The link is made only when the internal articleNo equals katalognr or
                        ' equals its own orderArticleNo. For example, articleNo "A1" with
                        ' katalognr "A1" links, while articleNo "X9" with katalognr "A1" and
                        ' orderArticleNo "123" does not.
                        If internalArticle.articleNo = articleFieldsToUpdate("katalognr") OrElse internalArticle.articleNo = internalArticle.orderArticleNo Then
                            LogManager.logIxbevelSync("Verknüpfe " & extArticle.translatedDocumentName & " mit " & internalArticle.translatedDocumentName & ", interne Artikelnr. " & internalArticle.articleNo & searchText, True, True)

                            ' Both directions of the link are set so that each record points at
                            ' the other.
                            extArticle.internalArticle = internalArticle

                            If Not extArticle.internalArticle.editMode Then
                                extArticle.internalArticle.BeginEdit(extArticle)
                                extArticle.internalArticle.editArticleOnly = True
                            End If


                            internalArticle.externalArticle = extArticle

                        Else
                            LogManager.logIxbevelSync("Kann " & extArticle.translatedDocumentName & " NICHT mit " & internalArticle.translatedDocumentName & " verknüpfen da Artikelnr. intern nicht passt: " & internalArticle.articleNo & searchText, True, True, showSyncLogAfterSyncCompleted:=True)
                            ' Cancelling also undoes the unlock and the description change made
                            ' above when this candidate came from the locked list.
                            If internalArticle.editMode Then internalArticle.CancelEdit(internalArticle.editedByObject)
                        End If
                    End If

                End If

                ' Runs for articles linked just now and for those linked in earlier runs, so the
                ' internal article is refreshed on every row.
                If Not IsNothing(extArticle.internalArticle) Then

                    'Fill missing article Med info
                    If IsNothing(extArticle.internalArticle.articleMed) Then
                        ' A missing ArticleMed is created inside the external article's edit, so
                        ' the copying below always has a target.
                        extArticle.internalArticle.articleMed = New ArticleMed
                        extArticle.internalArticle.articleMed.BeginNestedEdit(extArticle, False, False)
                    End If

                    If Not extArticle.internalArticle.editMode Then
                        extArticle.internalArticle.BeginEdit(extArticle)
                    End If


                    With extArticle.internalArticle

                        'always not edit the gui control for local articles linked to external ones
                        extArticle.internalArticle.editArticleOnly = True


                        ' The internal order number is set to the raw, unprefixed number, which is
                        ' the value the candidate search above filters on.
                        If Not Equals(.orderArticleNo, articleFieldsToUpdate(ixbevelShopColumns.ArticleNo)) Then
                            .orderArticleNo = articleFieldsToUpdate(ixbevelShopColumns.ArticleNo)
                        End If

                        If String.IsNullOrEmpty(.articleNo) Then
                            ' Only an empty internal article number is filled, using the external
                            ' order number taken from katalognr.
                            .articleNo = extArticle.orderArticleNo
                        End If

                        If IsNothing(.externalArticle) Then
                            LogManager.logIxbevelSync(.translatedFullDocumentName & ": Im internen Artikel fehlt die Verknüpfung zu " & extArticle.translatedDocumentName & " -> ergänzt.", True, True)
                            .externalArticle = extArticle
                        End If

                        ' The catalog number is overwritten on every row with the external order
                        ' number.
                        .articleMed.cmCatalogNo = extArticle.orderArticleNo

                        If Not Equals(.vendorID, extArticle.vendorID) Then
                            ' The vendor is aligned with the external article, which keeps the
                            ' vendorID filter of the candidate search matching.
                            .vendorID = extArticle.vendorID
                        End If


                        'internal price update
                        If Not Equals(.cost, extArticle.cost) Then

                            If .ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel geändert wird
                                LogManager.logDebug(.translatedDocumentName & ": Ändere EK: " & Environment.NewLine & "  [ALT] " & .cost & Environment.NewLine & "  [NEU] " & extArticle.cost)
                            End If

                            ' The internal cost always mirrors the external cost, and the change
                            ' is logged only for saved records.
                            .cost = extArticle.cost
                        End If

                        If extArticle.RRP IsNot Nothing AndAlso Not Equals(.RRP, extArticle.RRP) Then

                            If .ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel geändert wird
                                LogManager.logDebug(.translatedDocumentName & ": Ändere UVP: " & Environment.NewLine & "  [ALT] " & .RRP & Environment.NewLine & "  [NEU] " & extArticle.RRP)
                            End If

                            ' The RRP is copied only when the external RRP is not Nothing. A
                            ' cleared external RRP leaves the internal RRP unchanged.
                            .RRP = extArticle.RRP
                        End If


                        If SystemOptionsManager.IxbevelRRPToRetailPriceNo IsNot Nothing AndAlso .RRP IsNot Nothing AndAlso Not Equals(.retailPrice(SystemOptionsManager.IxbevelRRPToRetailPriceNo), .RRP) Then
                            If .ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel geändert wird
                                LogManager.logDebug(.translatedDocumentName & ": Ändere VK" & SystemOptionsManager.IxbevelRRPToRetailPriceNo & " (EK: " & .cost & ") auf Listenpreis: " & Environment.NewLine & "  [ALT] " & .retailPrice(SystemOptionsManager.IxbevelRRPToRetailPriceNo) & Environment.NewLine & "  [NEU] " & .RRP)
                            End If
                            ' When configured, the RRP is also written into that retail price
                            ' slot, in addition to the VK1 handling below.
                            .retailPrice(CInt(SystemOptionsManager.IxbevelRRPToRetailPriceNo)) = .RRP ' Set regular RetailPrice = RRP
                        End If

                        ' Because these branches use ElseIf, VK1 falls back to the IxbeVel retail
                        ' price only when the NKA-priority branch is not taken.
                        If SystemOptionsManager.IxbevelRetailPriceNKAPriority AndAlso extArticle.externalArticleMed.cmRetailPriceNKA.HasValue AndAlso extArticle.externalArticleMed.cmRetailPriceNKA.Value > 0 AndAlso Not Equals(.retailPrice(1), extArticle.externalArticleMed.cmRetailPriceNKA.Value) Then
                            ' NKA Retail Price priority: set VK1 to the NKA Retail Price if VK1 is 0
                            ' or if the import file contains a NKA Retail Price.

                            If .retailPrice(1) = 0 OrElse dblRetailPriceNKA > 0 Then
                                ' Reached when NKA priority is enabled and a positive NKA price
                                ' differs from VK1. VK1 is overwritten only if it is 0 or the file
                                ' carried a positive vk_nka. cmSkipRetailPrice1 blocks the write
                                ' and is logged instead.
                                If .ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel geändert wird
                                    LogManager.logDebug(.translatedDocumentName & ": Ändere VK1 auf NKA (EK: " & .cost & "): " & Environment.NewLine & "  [ALT] " & .retailPrice(1) & Environment.NewLine & "  [NEU] " & extArticle.externalArticleMed.cmRetailPriceNKA.Value)
                                End If
                                If Not .articleMed.cmSkipRetailPrice1 Then
                                    .retailPrice(1) = extArticle.externalArticleMed.cmRetailPriceNKA.Value
                                Else
                                    LogManager.logIxbevelSync(.translatedDocumentName & " VK1 wird nicht geändert, da dies in diesen Artikel deaktiviert ist.", True, True, showSyncLogAfterSyncCompleted:=True)
                                End If
                            End If

                        ElseIf extArticle.retailPrice <> 0 AndAlso Not Equals(.retailPrice(1), extArticle.retailPrice) Then
                            ' Set VK1 to the IxbeVel VK if VK1 is 0 or the import file contains a VK1.

                            If .retailPrice(1) = 0 OrElse retailPrice1 > 0 Then
                                ' The IxbeVel retail price is used when it is non-zero and
                                ' differs. It is written only if VK1 is 0 or the file's VK1 (or
                                ' its RRP fallback) was positive, and cmSkipRetailPrice1 still
                                ' blocks the write.
                                If .ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel geändert wird
                                    LogManager.logDebug(.translatedDocumentName & ": Ändere VK1 (EK: " & .cost & "): " & Environment.NewLine & "  [ALT] " & .retailPrice(1) & Environment.NewLine & "  [NEU] " & extArticle.retailPrice)
                                End If
                                If Not .articleMed.cmSkipRetailPrice1 Then
                                    .retailPrice(1) = extArticle.retailPrice
                                Else
                                    LogManager.logIxbevelSync(.translatedDocumentName & " VK1 wird nicht geändert, da dies in diesen Artikel deaktiviert ist.", True, True, showSyncLogAfterSyncCompleted:=True)
                                End If
                            End If

                        ' When no IxbeVel retail price exists and VK1 is below cost, VK1 is
                        ' recalculated from the cost with the first markup. cmSkipRetailPrice1 is
                        ' not checked in this branch.
                        ElseIf .retailPrice(1) < .cost AndAlso extArticle.retailPrice = 0 Then
                            Dim vk1 = SystemOptionsManager.calculateRetailPriceMarkup(.cost, 0, CDbl(SystemOptionsManager.RetailPriceMarkup(1)))
                            LogManager.logDebug(.translatedDocumentName & ": Ändere VK1 da VK1 unter EK (" & .cost & "): " & Environment.NewLine & "  [ALT] " & .retailPrice(1) & Environment.NewLine & "  [NEU] " & vk1)
                            LogManager.logIxbevelSync(.translatedDocumentName & ": Ändere VK1 da VK1 unter EK (" & .cost & "): " & Environment.NewLine & "  [ALT] " & .retailPrice(1) & Environment.NewLine & "  [NEU] " & vk1, True, True, showSyncLogAfterSyncCompleted:=True)
                            .retailPrice(1) = vk1

                        End If

                        'new price calculation following IXBEVEL sync - newly added

                        If SystemOptionsManager.IxbevelNKAToRetailPriceNo IsNot Nothing AndAlso extArticle.externalArticleMed.cmRetailPriceNKA IsNot Nothing AndAlso Not Equals(.retailPrice(SystemOptionsManager.IxbevelNKAToRetailPriceNo), extArticle.externalArticleMed.cmRetailPriceNKA.Value) Then
                            ' When configured and an NKA price exists, that slot is set to the NKA
                            ' price. This runs after the VK1 branches, so it wins when the
                            ' configured slot is 1.
                            If .ID.HasValue Then 'nur debugmeldung, wenn bereits gespeicherter artikel geändert wird
                                LogManager.logDebug(.translatedDocumentName & ": Ändere VK" & SystemOptionsManager.IxbevelNKAToRetailPriceNo.Value & " (EK: " & .cost & ") auf IxbeVel VK-NKA: " & Environment.NewLine & "  [ALT] " & .retailPrice(SystemOptionsManager.IxbevelNKAToRetailPriceNo) & Environment.NewLine & "  [NEU] " & extArticle.externalArticleMed.cmRetailPriceNKA.Value)
                            End If
                            .retailPrice(CInt(SystemOptionsManager.IxbevelNKAToRetailPriceNo)) = extArticle.externalArticleMed.cmRetailPriceNKA.Value ' Set regular RetailPrice = External ~NKA Price
                        End If

                        'End of new price calculations following IXBEVEL sync


                        If SystemOptionsManager.IxbevelUpdateArticleGroup AndAlso Not IsNothing(extArticle.articleGroup) AndAlso Not Equals(extArticle.articleGroup, .articleGroup) Then
                            ' Runs only with the option enabled and when the external article has
                            ' a group. A group that is Nothing never clears the internal group.
                            .articleGroup = extArticle.articleGroup
                        End If


                        If String.IsNullOrEmpty(.EAN) AndAlso Not String.IsNullOrEmpty(extArticle.EAN) Then
                            ' EAN and internal description are only filled when empty, never
                            ' overwritten.
                            .EAN = extArticle.EAN
                        End If

                        If String.IsNullOrWhiteSpace(.internalDescription) AndAlso Not String.IsNullOrEmpty(extArticle.internalDescription) Then
                            .internalDescription = extArticle.internalDescription
                        End If


                        ' The weight is copied only when positive, so the internal weight is never
                        ' cleared here.
                        If extArticle.weight IsNot Nothing AndAlso extArticle.weight > 0 Then .weight = extArticle.weight

                        ' IxbeVel Match Codes - Stichworte
                        Try
                            ' The searchwords are written to the internal extra fields under the
                            ' same conditions as on the external article, and only when the
                            ' extra-field table and row exist.
                            If .extraFieldTableAvailable AndAlso Not IsNothing(.extraFieldRow) Then

                                For Each searchwordNo As String In {"1", "2", "3"}
                                    If articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.Searchword & searchwordNo) AndAlso Not IsNothing(articleFieldsToUpdate(ixbevelShopColumns.Searchword & searchwordNo)) AndAlso
                                         .extraFieldRow.DataView.Table.Columns.Contains("MatchCode" & searchwordNo) AndAlso Not Equals(.extraFieldRow("MatchCode" & searchwordNo), articleFieldsToUpdate(ixbevelShopColumns.Searchword & searchwordNo)) Then
                                        extArticle.internalArticle.extraFieldRow("MatchCode" & searchwordNo) = articleFieldsToUpdate(ixbevelShopColumns.Searchword & searchwordNo)
                                    End If

                                Next
                            Else
                                LogManager.logDebug(.translatedDocumentName & ": Cannot set Article Searchwords (" & ixbevelShopColumns.Searchword & "), no extra fields available.")
                            End If
                        Catch ex As Exception
                            LogManager.logError(ex, .translatedDocumentName & ": Could not set Article Searchwords (" & ixbevelShopColumns.Searchword & ").")
                        End Try


                    End With

                    With extArticle.internalArticle.articleMed

                        If Not extArticle.internalArticle.articleMed.editMode Then
                            ' The Med edit is nested under whichever object opened the internal
                            ' article's edit.
                            extArticle.internalArticle.articleMed.BeginNestedEdit(extArticle.internalArticle.editedByObject)
                        End If
                        'always not edit the gui control for local articles linked to external ones
                        extArticle.internalArticle.editArticleOnly = True

                        'external Article Med info (ExternalArticle MUST be loaded automatically)
                        .cmArticleClass = extArticle.externalArticleMed.cmArticleClass
                        .cmCatalogPage = extArticle.externalArticleMed.cmCatalogPage
                        .cmCatalogYear = extArticle.externalArticleMed.cmCatalogYear
                        .cmCostZL = extArticle.externalArticleMed.cmCostZL
                        .cmIsNetArticle = extArticle.externalArticleMed.cmIsNetArticle

                        If Not String.IsNullOrEmpty(extArticle.externalArticleMed.packageUnit) Then
                            .packageUnit = extArticle.externalArticleMed.packageUnit
                        End If

                        If Not String.IsNullOrEmpty(extArticle.externalArticleMed.medicalAidNo) Then
                            .medicalAidNo = extArticle.externalArticleMed.medicalAidNo
                        End If

                        If Not Equals(.medicalSupply, extArticle.externalArticleMed.medicalSupply) Then
                            ' A Med record without ID always takes the external value. A saved
                            ' record takes it only with IxbevelUpdateMedicalSupply enabled and
                            ' cmSkipMedicalSupply off; otherwise the blocking reason is logged.
                            If Not .ID.HasValue Then
                                .medicalSupply = extArticle.externalArticleMed.medicalSupply
                            ElseIf Not SystemOptionsManager.IxbevelUpdateMedicalSupply Then
                                LogManager.logIxbevelSync(info_tag & .article.translatedDocumentName & " Sprechstundenbedarf wird nicht geändert, da dies in den Systemoptionen deaktiviert ist.", True, True, showSyncLogAfterSyncCompleted:=True)
                            ElseIf .cmSkipMedicalSupply Then
                                LogManager.logIxbevelSync(info_tag & .article.translatedDocumentName & " Sprechstundenbedarf wird nicht geändert, da dies für diesen Artikel deaktiviert ist.", True, True, showSyncLogAfterSyncCompleted:=True)
                            ElseIf SystemOptionsManager.IxbevelUpdateMedicalSupply AndAlso Not .cmSkipMedicalSupply Then
                                .medicalSupply = extArticle.externalArticleMed.medicalSupply
                            Else
                                LogManager.logIxbevelSync(info_tag & .article.translatedDocumentName & " Sprechstundenbedarf wird nicht geändert, da dies für diesen Artikel oder in den Systemoptionen deaktiviert ist.", True, True, showSyncLogAfterSyncCompleted:=True)
                            End If
                        End If

                        ' Units and the PZN factor are overwritten each row. This has to happen
                        ' before the special price block, which converts with the internal units.
                        .priceUnit = extArticle.externalArticleMed.priceUnit
                        .PZNFactor = extArticle.externalArticleMed.PZNFactor
                        If Not String.IsNullOrEmpty(extArticle.externalArticleMed.PZNNo) Then .PZNNo = extArticle.externalArticleMed.PZNNo
                        If Not Equals(extArticle.externalArticleMed.shippingUnit, .shippingUnit) Then
                            LogManager.logIxbevelSync(.article.translatedDocumentName & ": Abgabeeinheit geändert von " & .shippingUnit & " auf " & extArticle.externalArticleMed.shippingUnit, True, True)
                            .shippingUnit = extArticle.externalArticleMed.shippingUnit
                        End If
                        ' Dimensions are copied unconditionally, including Nothing, unlike weight.
                        .height = extArticle.externalArticleMed.height
                        .width = extArticle.externalArticleMed.width
                        .length = extArticle.externalArticleMed.length
                        .volume = extArticle.externalArticleMed.volume

                        'there is no need to check for value changes, because .save on internalArticle also saves included  Med
                        If Not extArticle.internalArticle.isModified AndAlso .isModified Then
                            ' The Med record is queued separately only when the internal article
                            ' itself is unmodified, because it would otherwise be saved together
                            ' with the article.
                            objectsBulkSave.Add(extArticle.internalArticle.articleMed)
                        End If

                    End With

                    'Price/Special price handling
                    If articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.ArticleSpecialPriceValue) AndAlso
                            articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.ArticleSpecialPriceStart) AndAlso
                            articleFieldsToUpdate.ContainsKey(ixbevelShopColumns.ArticleSpecialPriceStop) AndAlso
                            Not String.IsNullOrWhiteSpace(articleFieldsToUpdate(ixbevelShopColumns.ArticleSpecialPriceValue)) AndAlso
                            articleFieldsToUpdate(ixbevelShopColumns.ArticleSpecialPriceValue) <> "0" AndAlso
                            Not IsNothing(articleFieldsToUpdate(ixbevelShopColumns.ArticleSpecialPriceStart)) AndAlso
                            articleFieldsToUpdate(ixbevelShopColumns.ArticleSpecialPriceStart).ToString.Equals("01.01.2000 00:00:00") = False Then


                        ' Applies only to linked internal articles. A special price needs the
                        ' value, start and stop columns, a value that is not blank and not "0",
                        ' and a start that is not Nothing and not exactly the text "01.01.2000
                        ' 00:00:00".
                        With extArticle.internalArticle
                            ' Both dates are parsed with the current culture. An empty stop date
                            ' stays Nothing and means the special price has no stop date.
                            Dim specialPriceStart As DateTime = Date.Parse(articleFieldsToUpdate(ixbevelShopColumns.ArticleSpecialPriceStart))
                            ' The stop date is Nothing when the stop column was empty, because
                            ' empty values defaulted to Nothing in the dictionary.
                            Dim specialPriceEnd As DateTime? = If(IsNothing(articleFieldsToUpdate(ixbevelShopColumns.ArticleSpecialPriceStop)), CType(Nothing, DateTime?), Date.Parse(articleFieldsToUpdate(ixbevelShopColumns.ArticleSpecialPriceStop)))
                            Dim specialPrice As Decimal = Decimal.Parse(articleFieldsToUpdate(ixbevelShopColumns.ArticleSpecialPriceValue))

                            ' this is the price of the article, per shippingunit, but we want price/currentUnit
                            ' by dividing by the shippung unit, we get which price we have to use for this number of currentUnits
                            ' times the shipping unit, which the customer pays for.

                            ' devide "per packs" Price by pricing unit, because we want the price for ONE item
                            Dim convertedSpecialPrice As Decimal = CDec(Fix(specialPrice / .articleMed.priceUnit * .articleMed.shippingUnit * 100 + 0.9) / 10000)

                            ' The special price uses the cost formula, with the internal units
                            ' copied just above. For example, 995 with priceUnit 1 and
                            ' shippingUnit 1 gives 9.95.
                            LogManager.logIxbevelSync(.translatedDocumentName & ": Verarbeite Sonderpreis " & convertedSpecialPrice.ToString("C2") & " (Regulär VK1: " & .retailPrice1 & ") " & specialPriceStart.ToString("dd.MM.yyyy") & " - " & If(specialPriceEnd.HasValue, specialPriceEnd.Value.ToString("dd.MM.yyyy"), "") _
                                       , True, True)

                            If convertedSpecialPrice > 0 Then

                                'create new resultset of special prices for every articleprice row that has the same startday
                                Dim spDoubles As List(Of ArticleSpecialPrice) = .articleSpecialPriceList.FindAll(Function(o) o.validFrom = specialPriceStart)

                                'check for existing special price with given art-nr and start date
                                If spDoubles.Count > 0 Then

                                    'update a special price (IxbeVel does not expect more than one special price at the time.
                                    Dim articleSpecialPrice As ArticleSpecialPrice

                                    ' Every existing special price with the same start date is
                                    ' updated, and each is queued only if it actually changed.
                                    ' Special prices with other start dates are left untouched.
                                    For Each articleSpecialPrice In spDoubles
                                        If Not articleSpecialPrice.editMode Then articleSpecialPrice.BeginNestedEdit(extArticle)
                                        articleSpecialPrice.validTo = specialPriceEnd
                                        'adjust fields with updated values:
                                        articleSpecialPrice.retailPrice = convertedSpecialPrice
                                        articleSpecialPrice.cost = .cost

                                        If articleSpecialPrice.isModified Then
                                            objectsBulkSave.Add(articleSpecialPrice)
                                        End If

                                    Next

                                ElseIf specialPriceEnd < Date.Today Then

                                    ' The comparison uses a nullable end date: when it is Nothing
                                    ' the comparison is not true, so a price without a stop date
                                    ' is never treated as past.
                                    LogManager.logIxbevelSync(.translatedDocumentName & ": Der Sonderpreis liegt in der Vergangenheit (gültig bis " & articleFieldsToUpdate("vkw_ende") & " und wird daher nicht hinzugefügt.", True, True)

                                ElseIf convertedSpecialPrice <= 0 Then

                                    LogManager.logIxbevelSync(.translatedDocumentName & ": Der Sonderpreis hat einen VK von " & convertedSpecialPrice & " wird daher nicht hinzugefügt.", True, True)

                                Else

                                    'create new Article Price ...
                                    Dim articleSpecialPrice As ArticleSpecialPrice = .createNewArticleSpecialPrice()
                                    ' A new special price gets minimum amount 1 and the internal
                                    ' cost. It is queued only when isModified is true; otherwise
                                    ' an error is logged.
                                    If Not articleSpecialPrice.editMode Then articleSpecialPrice.BeginNestedEdit(extArticle)
                                    articleSpecialPrice.validFrom = specialPriceStart
                                    articleSpecialPrice.validTo = specialPriceEnd
                                    articleSpecialPrice.minimumAmount = 1

                                    articleSpecialPrice.retailPrice = convertedSpecialPrice
                                    articleSpecialPrice.cost = .cost

                                    If articleSpecialPrice.isModified Then
                                        objectsBulkSave.Add(articleSpecialPrice)
                                    Else
                                        LogManager.logError(Nothing, .translatedDocumentName & ": New ArticleSpecialPrice has isModified = false and will not be saved. (RetailPrice =" & articleSpecialPrice.retailPrice & ", Start:" & articleSpecialPrice.validFrom)
                                    End If

                                End If

                                ' Counts every positive converted special price that reaches this
                                ' point, including ones that were not added because their end date
                                ' had passed.
                                specialPriceCount += 1

                            Else
                                LogManager.logIxbevelSync(.translatedDocumentName & ": Überspringe Sonderpreis <=0: " & specialPrice, True, True)
                            End If
                        End With
                    End If

                End If
                ' The external article is queued after all its edits are done, ahead of its
                ' internal article.
                objectsBulkSave.Add(extArticle)

                'add connected local Article to bulk save queue
                If Not IsNothing(extArticle.internalArticle) Then
                    ' An internal article whose Error is not empty has its edit cancelled and is
                    ' kept for the summary at the end, but its external article stays queued.
                    If extArticle.internalArticle.Error = "" Then
                        'add to current saving queue
                        objectsBulkSave.Add(extArticle.internalArticle)
                    Else
                        'do not save this article, undo its changes
                        LogManager.logIxbevelSync("[FEHLER]  " & extArticle.internalArticle.translatedDocumentName & ": Kann nicht gespeichert werden, da der Artikel Fehler enthält. " & extArticle.internalArticle.Error & " Änderungen im Artikel werden rückgängig gemacht.", True, True, showSyncLogAfterSyncCompleted:=True)
                        extArticle.internalArticle.CancelEdit(extArticle)
                        skippedArticles.Add(extArticle.internalArticle)
                    End If
                End If

            End If



            'show progress on waitscreen
            If rowsProcessed Mod 5 = 0 Or rowsProcessed >= countRows Then
                ' Progress is shown every 5 rows and on the last row.
                waitScreen.updateProgressMinor("Verarbeite IxbeVel Artikel, " & objectsBulkSave.Count & " Objekte zum Speichern vorgemerkt.", rowsProcessed, countRows)
                LogManager.logDebug("[" & rowsProcessed & "|" & countRows & "] " & "Adding row from " & "artikel.xml" & " ")
            End If

            'if there are already some objects to save, save if 
            '    a) new grp or number is reached or 
            '    b) at the end of sql file
            If objectsBulkSave.Count > 1 AndAlso
                (objectsBulkSave.Count Mod saveEveryXRowUpdate = 0 OrElse objectsBulkSave.Count > saveEveryXRowUpdate OrElse rowsProcessed >= countRows) Then

                ' A batch is written when more than one object is queued and the count is a
                ' multiple of 100, exceeds 100, or the last row was reached. A row can add several
                ' objects at once, so the count can jump from 98 to 101, which the "exceeds" test
                ' catches. A single leftover object is saved after the loop.
                waitScreen.updateProgressMinor("Speichere " & objectsBulkSave.Count & " Datensätze zu IxbeVel Artikel " & lastrowsProcessed & " - " & rowsProcessed & " von " & countRows & ".", rowsProcessed, countRows)

                '####################################################################################################
                '### SAVE TARGETOBJECTS TO DB HERE
                '####################################################################################################
                LogManager.logDebug("[" & rowsProcessed & "|" & countRows & "] " & "Speichere " & objectsBulkSave.Count & " Datensätze zu IxbeVel Artikel " & lastrowsProcessed & " - " & rowsProcessed & " von " & countRows & " In Datenbank.")

                ' On success the group cache and the queue are cleared and the totals updated. On
                ' failure the method returns False, and Finally cancels the edits of everything
                ' still queued.
                If Me.saveBulkArticles(objectsBulkSave) Then
                    lastrowsProcessed = rowsProcessed 'get range of saved stuff in logs
                    articleGroupBulkSave.Clear()
                    totalRowsSaved += objectsBulkSave.Count
                    'don't create a new list! sql results reference objectsBulkSave
                    objectsBulkSave.Clear()
                Else
                    Return False
                End If


            End If

        Next 'end of outer articleloop

        ' The count of special prices is logged only when it is above zero, after all rows are
        ' processed.
        If specialPriceCount > 0 Then
            LogManager.logIxbevelSync(specialPriceCount & " Sonderpreise aktualisiert.", True, True)
        End If

        ' Saves whatever was left from the last row, including a single object that the in-loop
        ' condition does not save.
        If objectsBulkSave.Count > 0 Then
            LogManager.logIxbevelSync(objectsBulkSave.Count & " Externe und deren zugehörige interne Artikel zum Aktualisieren vorgemerkt.", True, True)
            waitScreen.updateProgressMinor("Speichere " & objectsBulkSave.Count & " verbleibende Datensätze zu IxbeVel Artikeln.", rowsProcessed, countRows)
            If saveBulkArticles(objectsBulkSave) Then
                totalRowsSaved += objectsBulkSave.Count
                objectsBulkSave.Clear()
            Else
                LogManager.logError(Nothing, objectsBulkSave.Count & " Datensätze konnten NICHT gespeichert werden.")
                ' Returning here leaves artikel.xml unarchived, since archiving happens only after
                ' all saves succeed.
                Return False
            End If
        End If

        'goto archiving phase in case of no row error

        LogManager.logIxbevelSync("[INFO] Artikel-Verarbeitung: " & countRows & " Zeilen verarbeitet. " & If(totalRowsSaved > 0, totalRowsSaved & " Externe/Interne Artikel gespeichert.", "KEINE Externe/Interne Artikel zum Aktualisieren gefunden."), True, True, True, isNightlyAutoSyncRunning)
        LogManager.logIxbevelSync("_________________________", True, True, False, isNightlyAutoSyncRunning)

        ' Archiving runs only after every batch was saved.
        archiveFiles(1, transferFilenames(ShopFileType.ArticleData))

        ' Lists each internal article whose edit was cancelled because of an error, with its error
        ' text.
        If skippedArticles.Count > 0 Then
            Dim errorList = Environment.NewLine
            For Each e In skippedArticles
                errorList &= e.translatedDocumentName & ": " & e.Error & Environment.NewLine
            Next

            LogManager.logIxbevelSync(skippedArticles.Count & " Artikel wurden übersprungen, da sie Fehler enthalten:" & errorList, True, True, True)
        End If


        LogManager.logIxbevelSync(BLANK, True, True)

        ' Returning True still runs Finally, which by now finds the queue empty.
        Return True

    Catch ex As Exception
        ' rowsProcessed shows how far the loop got before the exception. Objects already saved in
        ' earlier batches stay saved.
        LogManager.logError(ex, "Artikelverarbeitung fehlgeschlagen in Zeile " & rowsProcessed, True, Not isNightlyAutoSyncRunning)
        LogManager.logIxbevelSync("Artikelverarbeitung fehlgeschlagen in Zeile " & rowsProcessed & Environment.NewLine & ex.Message, True, True, showSyncLogAfterSyncCompleted:=True)

    Finally
        ' Undoes the open edits of unsaved queued objects, so nothing stays half-edited after a
        ' failure.
        For Each dObject In objectsBulkSave
            If dObject.editMode Then dObject.CancelEdit(dObject.editedByObject)
        Next

        ' Closed in every case, including the early returns before any progress was shown.
        If Not IsNothing(_waitScreen) Then
            _waitScreen.closeWaitScreen()
        End If

        ' The sync log is written to its folder on every exit, success or failure.
        LogManager.flushSyncLogToFolder(SYNC_TARGET)

        'if currentBackgroundThread = Nothing, MsgBox provides bad UX when using the application during automatic Comedsync,
        'but will be shown immediatedly if the sync is started from inside this application and the application GUI is needed to create the basic structure of the Aufrueck articles.
        If currentBackgroundThreadType <> BackgroundThreadType.Aufrueck_Verarbeiten Then
            ' The finish message is raised only when this run is neither the Aufrueck background
            ' processing nor the nightly automatic sync.
            If Not isNightlyAutoSyncRunning Then LogManager.pleaseRaiseSyncFinishedDisplayMsgEvent(SYNC_TARGET)
        End If


        toggleDisableStuffDuringAutoProcessing(False)

        ' Restored here after being set for the run, together with re-enabling the UI above.
        Article.silentMode = False

    End Try

    ' Reached only after the Catch block, since every successful path returns inside the Try.
    Return False
End Function
#End Region


End Class
