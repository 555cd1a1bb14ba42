' Imports the article XML file into external articles and mirrors their data into linked internal
' articles. The loop finds each "artikel" row's external article by prefixed number and vendor,
' then either deletes it (class "L") or creates and updates it. Updates turn the row into a string
' dictionary, derive prices, group, link and special prices from it, and copy the values to the
' internal article. Changed objects collect in dataObjectList and are written in batches by
' saveBulkArticles. The Finally block cancels edits still pending, closes the wait screen,
' re-enables the UI and resets Article.silentMode, even on early returns.
Imports System.Net.Mail
Imports System.Windows
Imports RBControl

Partial Public Class NordaRelSync
#Region "Methods Artikel"
    ''' <summary>
    ''' Returns True when the import completes or there is no file or dataset to import. Returns
    ''' False for an empty dataset, a missing "artikel" or "katalog" table, a failed bulk save or
    ''' any exception caught below.
    ''' </summary>
    Private Shared Function artikel_verarbeiten_thread() As Boolean
        Dim currentProgress As Integer = 8
        Dim countArticle As Integer = 0
        Dim countSaved As Integer = 0
        ' A batch is saved when the pending count is an exact multiple of this, so counts that
        ' step over a multiple rely on the 1000 limit or the final row to trigger the save.
        Dim batchSize As Integer = 200
        ' Objects waiting for the next bulk save, in the order they were processed. Anything still
        ' here when the method leaves has its edit cancelled in Finally.
        Dim dataObjectList As New List(Of BaseClassData)
        ' Internal articles whose Error text was non-empty: their edits were cancelled and they
        ' are listed in the final log message instead of being saved.
        Dim skippedArticles As New List(Of BaseClassData)
        ' Groups created during the current batch, used as a fallback lookup when the database
        ' filter finds no group; it is cleared after each bulk save.
        Dim articleGroups As New List(Of ArticleGroup)
        ' Row counter at the last bulk save; it is only used to print the row range in progress
        ' and debug messages.
        Dim lastSavedRowID As Integer = 0

        LogManager.logComed(BLANK)
        LogManager.logComed("Artikel-Verarbeitung gestartet")
        Try
            ' Dir returns an empty string when no file matches, so a missing file counts as
            ' nothing to do and returns True before the UI is disabled; Finally still runs.
            If Dir(comedInPath & transferFilenames(ComedFileType.CoMedArticle)) = "" Then
                LogManager.logComed("Keine Artikel Datei (artikel.xml) zur Verarbeitung vorhanden.", True, True, True)
                Return True
            End If

            ' Disables the UI for the whole run; Finally re-enables it on every exit path.
            toggleDisableStuff(True)

            waitScreen.updateProgressMinor("Lese artikel.xml ein..", 0, currentProgress:=currentProgress)
            Dim comedDataSet = getComedDataset(ComedFileType.CoMedArticle, True)

            ' A dataset of Nothing is treated as nothing to import (True). A dataset that exists
            ' but is empty or lacks one of the two required tables is an input error (False). Only
            ' the first table's row count is checked for emptiness.
            If IsNothing(comedDataSet) Then
                LogManager.logComed("Keine artikel.xml zur Verarbeitung gefunden.")
                Return True
            ElseIf comedDataSet.Tables.Count = 0 OrElse comedDataSet.Tables(0).Rows.Count = 0 Then
                LogManager.logError(Nothing, "artikel.xml ist fehlerhaft (Dataset leer).")
                Return False
            ElseIf comedDataSet.Tables.Contains("artikel") = False Then
                LogManager.logError(Nothing, "In der artikel.xml ist die Tabelle 'artikel' nicht vorhanden.")
                Return False
            ElseIf comedDataSet.Tables.Contains("katalog") = False Then
                LogManager.logError(Nothing, "In der artikel.xml ist die Tabelle 'katalog' nicht vorhanden.")
                Return False
            End If

            ' The row total drives the progress messages and the end-of-input condition that
            ' forces the last bulk save.
            Dim countOfArticles = comedDataSet.Tables("artikel").Rows.Count
            LogManager.logDebug("XML-Dateien enthalten " & comedDataSet.Tables("katalog").Rows.Count & " Katalog-Einträge und " & countOfArticles & " Artikel-Einträge")

            Dim countOfPrices = 0
            ' Fetched once and reused for deleting internal articles and for excluding deleted
            ' articles when searching link candidates.
            Dim stateDeleted As State = State.getState(State.DefaultStates.Deleted, "Article")

            waitScreen.updateProgressMinor("Lade alle internen Artikel von Datenbank..", currentProgress:=currentProgress)

            waitScreen.updateProgressMinor("Bearbeite.." & CStr(countOfArticles) & " externe Artikel und zugehörige interne Artikel..", currentProgress:=currentProgress)

            ' Set for the whole loop and reset to False in Finally.
            Article.silentMode = True

            For Each artikelRow As DataRow In comedDataSet.Tables("artikel").Rows

                countArticle += 1 'Sämtliche Zeilen des Dataset durchlaufen und entweder aktuallisieren oder neu anlegen
                Dim extArticle As ExternalArticle = Nothing
                ' The filter prefixes the trimmed number with "CO", doubles single quotes for the
                ' SQL string and restricts to the configured vendor ID. It combines equality with
                ' a LIKE on the same text.
                Dim articleList = ObjectCreationManager.getListByFilter($"(articleNo = 'CO{Replace(Trim(artikelRow.Item("artikelnr")), "'", "''")}' OR articleNo LIKE 'CO{Replace(Trim(artikelRow.Item("artikelnr")), "'", "''")}') AND vendorID = {SystemOptionsManager.ComedVendorID}", GetType(ExternalArticle), RootNameSpace).Cast(Of ExternalArticle).ToList

                ' Keeps only exact matches of "CO" plus the trimmed number, so LIKE hits whose
                ' number merely matches the pattern are dropped. One match is updated, several
                ' skip the row with a log entry, and none leads to creation or, for class "L", to
                ' skipping.
                articleList = articleList.FindAll(Function(x) x.articleNo = "CO" & Trim(artikelRow.Item("artikelnr")))

                If articleList.Count = 1 Then 'Artikeldatensatz gefunden.
                    extArticle = articleList.First
                ElseIf articleList.Count > 1 Then
                    LogManager.logComed($"{articleList.Count} Externe Artikel mit derselben Artikelnr. 'CO{Trim(artikelRow.Item("artikelnr"))}' wurden gefunden. Bearbeitung dieser externen Artikel wurde übersprungen.", True, True, False, True)
                    LogManager.logError(Nothing, $"{articleList.Count} ExternalArticles with the same articleNo CO{Trim(artikelRow.Item("artikelnr"))} have been found. Skipping these results.")
                    Continue For
                Else
                    LogManager.logDebug("Co-Med Article with articleNo = 'CO" & Trim(artikelRow.Item("artikelnr")) & "' AND vendorID = " & SystemOptionsManager.ComedVendorID & " not found in ExternalArticle.")
                End If

                ' The class value is upper-cased, so "l" and "L" both mark a deletion.
                If artikelRow.Item("artikelklasse").ToString.ToUpper = "L" Then '<-- L - gelöscht
                    If Not IsNothing(extArticle) Then
                        If IsNothing(extArticle.internalArticle) = False Then
                            With extArticle.internalArticle
                                ' The linked internal article is unlinked, marked in its
                                ' description, set to the deleted state and saved immediately
                                ' rather than through the batch list.
                                .BeginEdit(extArticle)

                                .externalArticle = Nothing
                                If IsNothing(.internalDescription) OrElse Not .internalDescription.ToLower.Contains("gelöscht durch cofaktsync") Then
                                    .internalDescription &= " - Gelöscht durch NordaRelSync"
                                End If

                                .state = stateDeleted
                                .Save()
                            End With
                        End If


                        LogManager.logComed(extArticle.translatedDocumentName & " - " & extArticle.articleNo & " wird gelöscht.")
                        ' The external article is deleted and saved right away as well. After this
                        ' branch the row adds nothing to dataObjectList and goes straight to the
                        ' progress and batch step.
                        If extArticle.editMode = False Then extArticle.BeginNestedEdit(extArticle, False, True)
                        extArticle.Delete()
                        extArticle.Save()
                    Else
                        LogManager.logComed("Externen Artikel mit Status 'L' (gelöscht) nicht gefunden: " & artikelRow.Item("artikelnr") & " - überspringe Datensatz.")
                        Continue For
                    End If
                Else
                    If IsNothing(extArticle) Then
                        'Kein passender externer artikel angelegt -> überprüfen ob die alte Artikelnummer nicht schon in der Tabelle ArticleReplacement vorgetragen wurde
                        If DBs.DataBaseManager.ExecuteCommandAndReturnSingleTable("SELECT * From [med].ArticleReplacement WHERE ArticleNoOld = '" & Replace(artikelRow.Item("artikelnr").ToString, "'", "''") & "'", RootNameSpace).Rows.Count > 0 Then
                            LogManager.logComed("Lege Externen Artikel nicht an, da er bereits als alte Artikelnr. in Tabelle ArticleReplacement vorgemerkt ist: " & artikelRow.Item("artikelnr"))
                            Continue For
                        End If

                        LogManager.logComed("Externen Artikel nicht gefunden: " & artikelRow.Item("artikelnr") & " - lege neuen an.")
                        ' A new object has no ID yet, and that is what later triggers the article
                        ' type and description setup.
                        extArticle = New ExternalArticle()
                        extArticle.CreateNewGUIObject(True)
                    End If

                    ' Editing starts before any property is set, so the object is covered by the
                    ' edit cancellation in Finally if an exception occurs while it is still in
                    ' dataObjectList.
                    If extArticle.editMode = False Then extArticle.BeginEdit(extArticle)

                    ' Maps every column of the row to a trimmed string, so every later read of the
                    ' row's data goes through vals rather than artikelRow.
                    Dim vals As New Dictionary(Of String, String)
                    For Each col As DataColumn In artikelRow.Table.Columns
                        Dim val As Object = artikelRow.Item(col)
                        Dim valName As String = col.ColumnName

                        ' DBNull, Nothing and empty values all count as empty here. An empty text
                        ' or number column aborts the row.
                        If IsDBNull(val) OrElse IsNothing(val) OrElse String.IsNullOrEmpty(CStr(val)) Then
                            If valName = "artikeltext" OrElse valName = "artikelnr" Then
                                'Wichtige Felder dürfen nicht leer sein:
                                LogManager.logComed("Artikel Feld '" & valName & "' ist leer." & (If(IsDBNull(artikelRow.Item("artikelnr")), "", artikelRow.Item("artikelnr"))) & (If(IsDBNull(artikelRow.Item("artikeltext")), "", artikelRow.Item("artikeltext"))) & " nicht übernommen. Daten unvollständig")

                                ' Clearing and leaving the loop leaves vals empty, which the Count
                                ' check below uses to skip the row. Columns after the empty one
                                ' are never read.
                                vals.Clear() 'Datensatz nicht übernehmen.
                                Exit For
                            End If

                            ' Empty unit fields default to "1", which keeps the later price
                            ' divisions away from a zero price unit.
                            If valName = "abgabeeinheit" OrElse valName = "pznfaktor" OrElse valName = "preiseinheit" Then
                                vals.Add(valName, "1")
                            ElseIf valName = "nettoartikel" OrElse valName = "vk1" OrElse valName = "ek1" OrElse valName = "ek_zl" OrElse
                                valName = "vk2" OrElse valName = "min_vk2" OrElse valName = "vk3" OrElse valName = "min_vk3" OrElse valName = "vk4" OrElse valName = "min_vk4" OrElse
                                valName = "vk" OrElse valName = "sprechstdbedarf" OrElse valName = "verpackgroesse" OrElse valName = "charge" OrElse valName = "snr" OrElse
                               valName = "vkw" OrElse valName = "hoehe" OrElse valName = "breite" OrElse valName = "laenge" OrElse valName = "volumen" OrElse
                                valName = "gewicht" OrElse valName = "mwst" Then
                                ' Empty numeric fields default to "0", so the later Decimal.Parse
                                ' calls on these keys receive a number instead of an empty string.
                                vals.Add(valName, "0")
                            Else
                                ' Any other empty column maps to Nothing. For example, an empty
                                ' "vkw_ende" later becomes a null end date for a special price.
                                vals.Add(valName, Nothing)
                            End If
                        Else
                            ' An abgabeeinheit or preiseinheit of 0 becomes 1, because every price
                            ' is multiplied by the shipping unit and divided by the price unit.
                            If (valName = "abgabeeinheit" OrElse valName = "preiseinheit") AndAlso val = "0" Then
                                vals.Add(valName, "1")
                            Else
                                vals.Add(valName, Trim(CStr(val)))
                            End If
                        End If
                    Next

                    ' Only reached with an empty dictionary when the text or number column was
                    ' empty. The external article stays in edit mode but is not queued.
                    If vals.Count = 0 Then
                        Continue For 'Datensatz übernehmen nicht erlaubt.
                    End If

                    ' Guarantees these keys exist even when the XML has no such column. The later
                    ' reads of these keys treat "" as "use the default", for example "pznfaktor"
                    ' "" gives a factor of 1.
                    For Each str As String In {"gewicht", "snr", "charge", "hoehe", "breite", "laenge", "volumen", "ean", "pznfaktor", "masseinheit"}
                        If Not vals.ContainsKey(str) Then
                            vals.Add(str, "")
                        End If
                    Next

                    ' The extension record is created lazily and placed under the external
                    ' article's edit, so it is saved or cancelled together with it.
                    If IsNothing(extArticle.externalArticleMed) Then
                        extArticle.externalArticleMed = New ExternalArticleMed
                        extArticle.externalArticleMed.BeginNestedEdit(extArticle)
                    End If

                    ' The type is only chosen for new records. "charge" = "1" wins over "snr" =
                    ' "1", and neither gives the plain article type.
                    If IsNothing(extArticle.ID) Then
                        If vals("charge") = "1" Then
                            extArticle.articleType = ObjectType.getArticleType(ObjectType.ArticleTypes.Samplenumber)

                        ElseIf vals("snr") = "1" Then
                            extArticle.articleType = ObjectType.getArticleType(ObjectType.ArticleTypes.Serial)
                        Else
                            extArticle.articleType = ObjectType.getArticleType(ObjectType.ArticleTypes.Article, extArticle.tableName)
                        End If

                        extArticle.internalDescription = "Durch ComedSync erstellt."
                    End If

                    ' Matchcode errors are logged and do not abort the row. Fields are only
                    ' written when the extra field exists and the value differs.
                    Try

                        For Each str As String In {"1", "2", "3"}
                            If vals.ContainsKey("suchbez" & str) AndAlso Not IsNothing(vals("suchbez" & str)) AndAlso extArticle.extraFieldAvailable("MatchCode" & str) Then
                                If Not Object.Equals(extArticle.extraFieldRow("MatchCode" & str), vals("suchbez" & str)) Then
                                    extArticle.extraFieldRow("MatchCode" & str) = vals("suchbez" & str)
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        LogManager.logError(ex, "Could not set matchcode in " & extArticle.translatedDocumentName)
                    End Try


                    ' Only the exact text "1" marks a net article; "", "0" or any other value
                    ' stores 0.
                    extArticle.externalArticleMed.cmIsNetArticle = If(String.IsNullOrEmpty(vals("nettoartikel")) OrElse vals("nettoartikel") <> "1", 0, 1)

                    ' The split routine receives the text, price unit and measure unit joined. For
                    ' example, text "Pflaster", price unit "10" and unit "Stk" give "Pflaster, 10
                    ' Stk".
                    zerpflueckeArtikeltext(extArticle, vals("artikeltext") & ", " & vals("preiseinheit") & " " & vals("masseinheit"))


                    extArticle.vendorID = SystemOptionsManager.ComedVendorID
                    ' Article and order numbers are only filled when empty, so numbers already set
                    ' are never overwritten. The log line is written only for records that already
                    ' exist in the database.
                    If String.IsNullOrEmpty(extArticle.articleNo) Then
                        If extArticle.ID IsNot Nothing Then
                            LogManager.logComed(extArticle.translatedDocumentName & ": Setze Artikelnr. erstmalig auf CO" & vals("artikelnr"))
                        End If
                        extArticle.articleNo = COMED_PREFIX & vals("artikelnr")
                    End If
                    If String.IsNullOrEmpty(extArticle.orderArticleNo) Then
                        If extArticle.ID IsNot Nothing Then
                            LogManager.logComed(extArticle.translatedDocumentName & ": Setze Bestellnr. erstmalig auf " & vals("katalognr"))
                        End If
                        extArticle.orderArticleNo = vals("katalognr")
                    End If

                    ' 0 means no valid catalog year. Both an unparsable value and a year outside
                    ' 1980–2100 end up as 0.
                    Dim katalogjahr As Integer = 0
                    If Not String.IsNullOrEmpty(vals("katalogjahr")) Then
                        Dim yearText As String = vals("katalogjahr")
                        If Not IsNumeric(vals("katalogjahr")) Then
                            ' Non-numeric text is reduced to digits and dots. For example,
                            ' "2012/Jan" becomes "2012" and parses to 2012, while "01.2012" keeps
                            ' its dot, fails TryParse and stays 0.
                            yearText = Text.RegularExpressions.Regex.Replace(vals("katalogjahr"), "[^0-9.]", "") 'In den Daten des Kunden steht 2012/Jan teilweise
                        End If

                        If Not Integer.TryParse(yearText, katalogjahr) Then
                            LogManager.logError(Nothing, "Could not set 'katalogjahr' to " & vals("katalogjahr") & ", not a valid integer value.")
                        ElseIf katalogjahr < 1980 OrElse katalogjahr > 2100 Then
                            LogManager.logDebug("Could not set 'katalogjahr' to " & vals("katalogjahr") & ", result " & katalogjahr & " is not a valid year value.")
                            katalogjahr = 0
                        End If
                    End If
                    extArticle.externalArticleMed.cmCatalogYear = katalogjahr
                    extArticle.externalArticleMed.cmCatalogPage = vals("katalogseite")
                    extArticle.externalArticleMed.PZNNo = vals("pznnr")
                    extArticle.externalArticleMed.medicalAidNo = vals("hilfsmittelnr")

                    extArticle.VAT = decimal.Parse(vals("mwst"))

                    extArticle.externalArticleMed.cmPackagingUnit = vals("verpackeinheit")
                    ' AllowDecimalPoint alone rejects signs and thousands separators, so such
                    ' values throw and end the run through the outer Catch.
                    extArticle.externalArticleMed.cmPackagingSize = If(vals("verpackgroesse") = "", 1, decimal.Parse(vals("verpackgroesse"), Globalization.NumberStyles.AllowDecimalPoint)) 'In vielen Fällen leer oder "1"

                    ' The unit change is logged before it is written. The new value also feeds
                    ' every price calculation below.
                    If Not Object.Equals(extArticle.externalArticleMed.shippingUnit, decimal.Parse(vals("abgabeeinheit"))) Then
                        LogManager.logComed(extArticle.translatedDocumentName & ": Abgabeeinheit geändert von " & extArticle.externalArticleMed.shippingUnit & " auf " & decimal.Parse(vals("abgabeeinheit")))
                        extArticle.externalArticleMed.shippingUnit = decimal.Parse(vals("abgabeeinheit"))
                    End If

                    extArticle.externalArticleMed.priceUnit = decimal.Parse(vals("preiseinheit"))

                    ' Looks up the group by either description, with quotes doubled. If nothing is
                    ' found, groups created earlier in this batch are searched in memory.
                    Dim fittingArticleGroups = ObjectCreationManager.getListByFilter("Description2 = '" & Replace(vals("artikelgrp"), "'", "''") & "' OR Description = '" & Replace(vals("artikelgrp"), "'", "''") & "'", GetType(ArticleGroup), RootNameSpace).Cast(Of ArticleGroup).ToList
                    If fittingArticleGroups.Count = 0 Then
                        fittingArticleGroups = articleGroups.FindAll(Function(x) x.description2 = vals("artikelgrp") OrElse x.description = vals("artikelgrp"))
                    End If

                    If fittingArticleGroups.Count = 0 Then 'Keine Artikelgruppe eigetragen
                        LogManager.logComed("[" & countArticle & "|" & countOfArticles & "] Artikelgruppe nicht gefunden: '" & vals("artikelgrp") & "', wird neu erstellt.")
                        Dim articleGroup As New ArticleGroup
                        ' The new group is saved immediately, so later rows can find it; it is
                        ' also kept in articleGroups as a fallback.
                        articleGroup.BeginNestedEdit(extArticle)
                        articleGroup.description = "Co-Med Artikelgruppe " & vals("artikelgrp")
                        articleGroup.description2 = vals("artikelgrp")
                        articleGroup.Save()

                        articleGroups.Add(articleGroup)

                        extArticle.articleGroup = articleGroup
                    Else
                        ' With several matches the first one in list order is used and the IDs are
                        ' logged.
                        extArticle.articleGroup = fittingArticleGroups.First
                        If fittingArticleGroups.Count > 1 Then
                            LogManager.logError(Nothing, "Found multiple ArticleGroups named '" & vals("artikelgrp") & "', using the first. Group IDs: " & String.Join(",", fittingArticleGroups.Select(Function(x) x.ID).ToList))
                        End If
                    End If

                    ' The XML price is converted to one shipping unit: divide by the price unit,
                    ' multiply by the shipping unit, scale by 100 and add 0.9, truncate with Fix,
                    ' then divide by 10000. For example, ek1 "1234", price unit 1 and shipping
                    ' unit 2 give Fix(246800.9)/10000 = 24.68. With ek1 "1000" and price unit 3,
                    ' Fix(33334.23)/10000 = 3.3334, so a fraction of the scaled value above 0.1
                    ' rounds up.
                    Dim newCost As Decimal = Fix((Decimal.Parse(vals("ek1")) / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9)) / 10000
                    If extArticle.cost <> newCost Then
                        LogManager.logDebug(extArticle.translatedDocumentName & ": Ändere EK ( XML: " & vals("ek1") & "): " & Environment.NewLine & "  [ALT] " & extArticle.cost & Environment.NewLine & "  [NEU] " & newCost)

                        extArticle.cost = Fix((Decimal.Parse(vals("ek1")) / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9)) / 10000
                    End If

                    ' An empty or "0" value stores 0 instead of running the conversion.
                    If Not String.IsNullOrEmpty(vals("ek_zl")) AndAlso vals("ek_zl") <> "0" Then
                        extArticle.externalArticleMed.cmCostZL = decimal.Parse(Fix((Decimal.Parse(vals("ek_zl")) / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9)) / 10000)
                    Else
                        extArticle.externalArticleMed.cmCostZL = 0
                    End If

                    Dim vk1 = decimal.Parse(vals("vk1"))
                    Dim vk = decimal.Parse(vals("vk"))
                    ' With no VK1 the general VK is used instead. This adjusted vk1 is also what
                    ' later decides whether the internal price 1 may be overwritten.
                    If vk1 = 0 Then vk1 = decimal.Parse(vals("vk"))

                    ' Both prices use the same conversion as the cost. For example, vk1 2500 with
                    ' price unit 10 and shipping unit 1 gives Fix(25000.9)/10000 = 2.5.
                    Dim newRetailPrice = decimal.Parse(Fix((vk1 / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9)) / 10000)
                    Dim newRRP = decimal.Parse(Fix((vk / extArticle.externalArticleMed.priceUnit * extArticle.externalArticleMed.shippingUnit * 100 + 0.9)) / 10000)

                    ' A zero price with a non-zero cost is replaced by the cost plus the first
                    ' configured markup, so an article with a cost is not stored with a zero
                    ' retail price.
                    If newRetailPrice = 0 AndAlso extArticle.cost <> 0 Then
                        newRetailPrice = SystemOptionsManager.calculateRetailPriceMarkup(extArticle.cost, 0, SystemOptionsManager.RetailPriceMarkup(1))
                        LogManager.logComed(extArticle.translatedDocumentName & ": Co-Med VK ist 0, EK ist aber <> 0 -> Berechne VK mit Aufschlag " & SystemOptionsManager.RetailPriceMarkup(1) & ": " & newRetailPrice)
                        LogManager.logDebug("Co-Med Article [" & countArticle & "|" & countOfArticles & "] " & extArticle.articleNo & ":  Co-Med VK1 is " & vals("vk1") & " but EK is " & extArticle.cost & ". Using calculated retailprice with retailprice markup " & SystemOptionsManager.RetailPriceMarkup(1) & ": " & extArticle.retailPrice)
                    End If

                    ' The price is assigned only when it differs, and the old and new values are
                    ' logged.
                    If extArticle.retailPrice <> newRetailPrice Then
                        LogManager.logDebug(extArticle.translatedDocumentName & ": Ändere VK ( XML: VK1 " & vals("vk1") & ",  VK " & vals("vk") & "): " & Environment.NewLine & "  [ALT] " & extArticle.retailPrice & Environment.NewLine & "  [NEU] " & newRetailPrice)

                        extArticle.retailPrice = newRetailPrice
                    End If

                    ' A zero list price in the XML clears the RRP to Nothing instead of storing 0.
                    ' The internal article's RRP is then left unchanged, because only non-null
                    ' RRPs are copied.
                    If vk <> 0 Then
                        extArticle.RRP = newRRP
                    Else
                        extArticle.RRP = Nothing
                    End If

                    ' Only "0" means no medical supply; any other value, not just "1", stores 1.
                    extArticle.externalArticleMed.medicalSupply = If(vals("sprechstdbedarf") = "0", 0, 1)

                    ' The Contains check appends the price info once, so repeated imports do not
                    ' duplicate it.
                    If Not String.IsNullOrEmpty(vals("vk_info")) Then
                        If IsNothing(extArticle.internalDescription) Then
                            extArticle.internalDescription = ""
                        End If
                        If Not extArticle.internalDescription.Contains(vals("vk_info")) Then
                            extArticle.internalDescription &= " " & vals("vk_info")
                        End If
                    End If

                    ' Empty dimension fields store 0; filled ones are parsed with decimal points
                    ' only.
                    extArticle.weight = If(String.IsNullOrEmpty(vals("gewicht")), 0, decimal.Parse(vals("gewicht"), Globalization.NumberStyles.AllowDecimalPoint))

                    extArticle.externalArticleMed.height = If(String.IsNullOrEmpty(vals("hoehe")), 0, decimal.Parse(vals("hoehe"), Globalization.NumberStyles.AllowDecimalPoint))
                    extArticle.externalArticleMed.width = If(String.IsNullOrEmpty(vals("breite")), 0, decimal.Parse(vals("breite"), Globalization.NumberStyles.AllowDecimalPoint))
                    extArticle.externalArticleMed.length = If(String.IsNullOrEmpty(vals("laenge")), 0, decimal.Parse(vals("laenge"), Globalization.NumberStyles.AllowDecimalPoint))
                    extArticle.externalArticleMed.volume = If(String.IsNullOrEmpty(vals("volumen")), 0, decimal.Parse(vals("volumen"), Globalization.NumberStyles.AllowDecimalPoint))

                    ' PZNFactor is parsed as an integer, so a decimal value throws and ends the
                    ' run through the outer Catch.
                    extArticle.externalArticleMed.PZNFactor = If(String.IsNullOrEmpty(vals("pznfaktor")), 1, Integer.Parse(vals("pznfaktor")))
                    extArticle.externalArticleMed.cmArticleClass = vals("artikelklasse")

                    extArticle.externalArticleMed.packageUnit = vals("masseinheit")

                    extArticle.EAN = vals("ean")

                    ' Link candidates are internal articles whose order number equals the raw XML
                    ' number (without the prefix), with the same vendor and not in the deleted
                    ' state.
                    If IsNothing(extArticle.internalArticle) Then
                        'Versuchen interne Artikel, die mit dem ExternalArticle noch nicht verknüpft ist, anhand orderArticleNo und vendorID zu finden und die Verlinkung evtl. herzustellen.

                        Dim existingArticle = ObjectCreationManager.getListByFilter(" orderArticleNo = '" & Replace(artikelRow.Item("artikelnr").ToString, "'", "''") & "' AND vendorID = " & extArticle.vendorID & " AND Stateid <> " & stateDeleted.ID, GetType(Article), Nothing).Cast(Of Article).ToList

                        ' A link is only made to a single candidate that is not yet linked to
                        ' another external article. Several candidates or an already linked one
                        ' are logged and left alone.
                        If existingArticle.Count = 1 AndAlso IsNothing(existingArticle.First.externalArticle) Then
                            'exakt einen passenden internen Artikel gefunden.

                            With existingArticle.First
                                ' The internal number must equal the catalog number or the
                                ' article's own order number. For example, internal number "A-17"
                                ' with catalog number "4711" and order number "4711" is not
                                ' linked.
                                If .articleNo = vals("katalognr") OrElse .articleNo = .orderArticleNo Then
                                    'Artikelnr. intern ist gleich Bestellnr. oder Co-Med Artikelnr. bereits angepasst und passen.
                                    'Kann davon ausgegangen werden, dass der Artikel passt und verknüpft werden kann .
                                    LogManager.logComed("Verknüpfe " & extArticle.translatedDocumentName & " mit " & .translatedDocumentName & " (Co-Med Artikelnr. " & artikelRow.Item("artikelnr") & ", interne Artikelnr. " & .articleNo)
                                    extArticle.internalArticle = existingArticle.First
                                    ' The link is set on both sides, and the internal article
                                    ' joins the external article's edit.
                                    If .editMode = False Then .BeginEdit(extArticle)
                                    .externalArticle = extArticle
                                Else
                                    LogManager.logComed("Verknüpfe " & extArticle.translatedDocumentName & " NICHT mit " & .translatedDocumentName & " da Artikelnr. intern nicht passt: " & .articleNo & " (Co-Med Artikelnr. " & artikelRow.Item("artikelnr"))
                                    'Artikelnr.intern und Bestellnr. stimmen nicht mit Co-Med Artikelnr. überein, dieser Artikel könnte, stimmt aber evtl. nicht mit dem Co-Med Artikel überein. -> Nichts machen. Verknüpfung nicht erstellen.
                                End If
                            End With
                        ElseIf existingArticle.Count = 1 AndAlso Not IsNothing(existingArticle.First.externalArticle) Then
                            LogManager.logComed("Kann " & extArticle.translatedDocumentName & " NICHT mit " & existingArticle.First.translatedDocumentName & " verknüpfen, da dieser bereits mit " & existingArticle.First.externalArticle.translatedDocumentName & " verknüpft ist. (Co-Med Artikelnr. " & artikelRow.Item("artikelnr"))
                        ElseIf existingArticle.Count > 1 Then
                            LogManager.logComed("Kann " & extArticle.translatedDocumentName & " NICHT mit internem verknüpfen, da " & (existingArticle.Count) & " passende mit Co-Med Artikelnr. " & artikelRow.Item("artikelnr") & " vorhanden sind.)")
                        End If
                    End If

                    ' From here the external data is mirrored into the linked internal article,
                    ' whether it was linked before or just now.
                    If Not IsNothing(extArticle.internalArticle) Then
                        If IsNothing(extArticle.internalArticle.articleMed) Then
                            extArticle.internalArticle.articleMed = New ArticleMed
                            extArticle.internalArticle.articleMed.BeginNestedEdit(extArticle)
                        End If


                        ' The internal article is edited under the external article, so a later
                        ' CancelEdit reverts both together.
                        If extArticle.internalArticle.editMode = False Then extArticle.internalArticle.BeginEdit(extArticle)
                        With extArticle.internalArticle
                            ' The internal order number takes the unprefixed XML number, which is
                            ' what the link search above matches on.
                            If Not Object.Equals(.orderArticleNo, vals("artikelnr")) Then .orderArticleNo = vals("artikelnr")
                            ' The internal number is only filled when empty, and then from the
                            ' external order (catalog) number.
                            If String.IsNullOrEmpty(.articleNo) Then .articleNo = extArticle.orderArticleNo
                            .articleMed.cmCatalogNo = extArticle.orderArticleNo
                            If Not Object.Equals(.vendorID, extArticle.vendorID) Then .vendorID = extArticle.vendorID

                            ' Cost always follows the external cost, while retail prices below
                            ' follow stricter rules.
                            If extArticle.cost <> .cost Then
                                LogManager.logDebug(.translatedDocumentName & ": Ändere EK: " & Environment.NewLine & "  [ALT] " & .cost & Environment.NewLine & "  [NEU] " & extArticle.cost)

                                .cost = extArticle.cost
                            End If

                            ' A null external RRP leaves the internal RRP as it was.
                            If extArticle.RRP IsNot Nothing AndAlso Not Object.Equals(.RRP, extArticle.RRP) Then
                                LogManager.logDebug(.translatedDocumentName & ": Ändere UVP: " & Environment.NewLine & "  [ALT] " & .RRP & Environment.NewLine & "  [NEU] " & extArticle.RRP)

                                .RRP = extArticle.RRP
                            End If

                            ' When a target price slot is configured, that slot always mirrors the
                            ' RRP, so a manual value in the slot is overwritten on the next run.
                            If .RRP IsNot Nothing Then
                                If SystemOptionsManager.ComedRRPToRetailPriceNo IsNot Nothing Then
                                    If .retailPrice(SystemOptionsManager.ComedRRPToRetailPriceNo) <> .RRP Then
                                        LogManager.logDebug(.translatedDocumentName & ": Ändere VK" & SystemOptionsManager.ComedRRPToRetailPriceNo & " (EK: " & .cost & ") auf Listenpreis: " & Environment.NewLine & "  [ALT] " & .retailPrice(SystemOptionsManager.ComedRRPToRetailPriceNo) & Environment.NewLine & "  [NEU] " & .RRP)

                                        .retailPrice(SystemOptionsManager.ComedRRPToRetailPriceNo) = .RRP
                                    End If
                                End If
                            End If

                            ' Price 1 is only replaced when the external price is non-zero and
                            ' differs. It is also only replaced when the current price 1 is 0 or
                            ' the XML gave a positive VK1 or VK. For example, with vk1 and vk both
                            ' "0", a markup price does not overwrite an existing price 1 of 5.00,
                            ' but does fill a price 1 of 0.
                            If extArticle.retailPrice <> 0 AndAlso .retailPrice(1) <> extArticle.retailPrice Then
                                'Änderung VK1
                                If .retailPrice(1) = 0 OrElse vk1 > 0 Then 'Nur übernehmen wenn Price1 = 0 oder Co-Med VK aus Groß-Datei > 0.
                                    LogManager.logDebug(.translatedDocumentName & ": Ändere VK1 (EK: " & .cost & "): " & Environment.NewLine & "  [ALT] " & .retailPrice(1) & Environment.NewLine & "  [NEU] " & extArticle.retailPrice)

                                    .retailPrice(1) = extArticle.retailPrice
                                End If
                            End If

                            If Not IsNothing(extArticle.articleGroup) Then
                                .articleGroup = extArticle.articleGroup
                            End If

                            ' EAN and internal description are only filled when empty on the
                            ' internal article; weight is always overwritten.
                            If String.IsNullOrEmpty(.EAN) AndAlso Not String.IsNullOrEmpty(extArticle.EAN) Then .EAN = extArticle.EAN

                            If String.IsNullOrEmpty(.internalDescription) AndAlso Not String.IsNullOrEmpty(extArticle.internalDescription) Then .internalDescription = extArticle.internalDescription

                            .weight = extArticle.weight

                            ' This block only runs when the internal article has an extra-field
                            ' row with MatchCode columns. Errors are logged and do not stop the
                            ' row.
                            Try
                                If .extraFieldTableAvailable AndAlso Not IsNothing(.extraFieldRow) Then
                                    For Each str As String In {"1", "2", "3"}
                                        If vals.ContainsKey("suchbez" & str) AndAlso Not IsNothing(vals("suchbez" & str)) AndAlso .extraFieldRow.DataView.Table.Columns.Contains("MatchCode" & str) Then
                                            If Not Object.Equals(.extraFieldRow("MatchCode" & str), vals("suchbez" & str)) Then
                                                extArticle.internalArticle.extraFieldRow("MatchCode" & str) = vals("suchbez" & str)
                                            End If
                                        End If
                                    Next
                                Else
                                    LogManager.logDebug("Cannot set Article Matchcodes, no extra fields available in " & .translatedDocumentName)
                                End If
                            Catch ex As Exception
                                LogManager.logError(ex, "Could not set matchcode in " & .translatedDocumentName)
                            End Try
                        End With


                        ' Catalog, class, unit and dimension values are always copied. Packaging
                        ' unit, package unit, medical aid number and PZN are copied only when
                        ' non-empty, so blank XML values keep the internal ones.
                        With extArticle.internalArticle.articleMed
                            .cmArticleClass = extArticle.externalArticleMed.cmArticleClass
                            .cmCatalogPage = extArticle.externalArticleMed.cmCatalogPage
                            .cmCatalogYear = extArticle.externalArticleMed.cmCatalogYear
                            .cmCostZL = extArticle.externalArticleMed.cmCostZL
                            .cmIsNetArticle = extArticle.externalArticleMed.cmIsNetArticle
                            .cmPackagingSize = extArticle.externalArticleMed.cmPackagingSize
                            If Not String.IsNullOrEmpty(extArticle.externalArticleMed.cmPackagingUnit) Then .cmPackagingUnit = extArticle.externalArticleMed.cmPackagingUnit
                            If Not String.IsNullOrEmpty(extArticle.externalArticleMed.packageUnit) Then .packageUnit = extArticle.externalArticleMed.packageUnit
                            If Not String.IsNullOrEmpty(extArticle.externalArticleMed.medicalAidNo) Then .medicalAidNo = extArticle.externalArticleMed.medicalAidNo
                            .medicalSupply = extArticle.externalArticleMed.medicalSupply
                            .priceUnit = extArticle.externalArticleMed.priceUnit
                            .PZNFactor = extArticle.externalArticleMed.PZNFactor
                            If Not String.IsNullOrEmpty(extArticle.externalArticleMed.PZNNo) Then .PZNNo = extArticle.externalArticleMed.PZNNo
                            If Not Object.Equals(extArticle.externalArticleMed.shippingUnit, .shippingUnit) Then
                                LogManager.logComed(.translatedDocumentName & ": Abgabeeinheit geändert von " & .shippingUnit & " auf " & extArticle.externalArticleMed.shippingUnit)
                                .shippingUnit = extArticle.externalArticleMed.shippingUnit
                            End If
                            .height = extArticle.externalArticleMed.height
                            .width = extArticle.externalArticleMed.width
                            .length = extArticle.externalArticleMed.length
                            .volume = extArticle.externalArticleMed.volume
                        End With


                        ' A special price needs a non-empty, non-zero "vkw" and a start date. A
                        ' start of "01.01.2000 00:00:00" is treated like no start date.
                        If Not String.IsNullOrWhiteSpace(vals("vkw")) AndAlso vals("vkw") <> "0" AndAlso Not IsNothing(vals("vkw_start")) AndAlso Not vals("vkw_start").ToString.Equals("01.01.2000 00:00:00") Then
                            'Sonderpreis
                            With extArticle.internalArticle
                                Dim vk_start As Date = Date.Parse(vals("vkw_start"))
                                ' An empty end column was mapped to Nothing, which gives an
                                ' open-ended special price.
                                Dim vk_ende As Date? = If(IsNothing(vals("vkw_ende")), CType(Nothing, Date?), Date.Parse(vals("vkw_ende")))
                                Dim vkw = Decimal.Parse(vals("vkw"))

                                ' Uses the internal article's units, already updated above, with
                                ' the same conversion as the other prices.
                                Dim newRetailPriceSpecial As Decimal = Fix((vkw / .articleMed.priceUnit * .articleMed.shippingUnit * 100 + 0.9)) / 10000

                                LogManager.logComed(.translatedDocumentName & ": Verarbeite Sonderpreis " & newRetailPriceSpecial.ToString("C2") & " (Regulär VK1: " & .retailPrice1 & ") " & vk_start.ToString("dd.MM.yyyy") & " - " & If(vk_ende.HasValue, vk_ende.Value.ToString("dd.MM.yyyy"), ""))

                                If newRetailPriceSpecial > 0 Then
                                    ' Special prices are matched only by start date. Every match
                                    ' gets the new end date, price and cost, and is queued only if
                                    ' something actually changed.
                                    Dim specialPriceList = .articleSpecialPriceList.FindAll(Function(x) x.validFrom = vk_start)

                                    If specialPriceList.Count > 0 Then
                                        For Each specialPrice In specialPriceList
                                            If specialPrice.editMode = False Then specialPrice.BeginNestedEdit(extArticle, False, True)
                                            specialPrice.validTo = vk_ende
                                            specialPrice.retailPrice = newRetailPriceSpecial
                                            specialPrice.cost = .cost
                                            If specialPrice.isModified Then dataObjectList.Add(specialPrice)
                                        Next
                                    ElseIf vk_ende < Date.Today Then
                                        'Sonderpreis nicht aktuell, überspringen.
                                        LogManager.logComed("Der Sonderpreis liegt in der Vergangenheit (gültig bis " & vals("vkw_ende") & " und wird daher nicht hinzugefügt.")
                                    ElseIf newRetailPriceSpecial <= 0 Then
                                        LogManager.logComed("Der Sonderpreis hat einen VK von " & newRetailPriceSpecial & " wird daher nicht hinzugefügt.")
                                    Else
                                        ' The new special price joins the external article's edit,
                                        ' so it is cancelled with it if the batch does not get
                                        ' saved.
                                        Dim sp = .createNewArticleSpecialPrice

                                        If sp.editMode = False Then sp.BeginNestedEdit(extArticle, False, True)
                                        sp.validFrom = vk_start
                                        sp.validTo = vk_ende
                                        sp.minimumAmount = 0
                                        sp.retailPrice = newRetailPriceSpecial
                                        sp.cost = .cost

                                        If sp.isModified Then
                                            dataObjectList.Add(sp)
                                        Else
                                            LogManager.logError(Nothing, "New Price has isModified = false and will not be saved. (RetailPrice =" & sp.retailPrice & ", Start:" & sp.validFrom)
                                        End If
                                    End If

                                    countOfPrices += 1
                                Else
                                    LogManager.logComed(.translatedDocumentName & ": Überspringe Sonderpreis <=0: " & vkw)
                                End If
                            End With
                        End If
                    End If

                    ' The external article is queued even when its internal article is rejected
                    ' below.
                    dataObjectList.Add(extArticle)

                    ' Only an internal article with an empty Error text is queued. Otherwise its
                    ' edits are reverted and it is reported in the final log instead of blocking
                    ' the external article.
                    If Not IsNothing(extArticle.internalArticle) Then
                        If extArticle.internalArticle.Error = "" Then
                            dataObjectList.Add(extArticle.internalArticle)
                        Else
                            LogManager.logComed(extArticle.internalArticle.translatedDocumentName & ": Kann nicht gespeichert werden, da der Artikel Fehler enthält. " & extArticle.internalArticle.Error & " Änderungen im Artikel werden rückgängig gemacht")
                            extArticle.internalArticle.CancelEdit(extArticle)

                            skippedArticles.Add(extArticle.internalArticle)
                        End If
                    End If

                End If

                ' Progress is reported every fifth row and on the last row.
                If (countArticle Mod 5) = 0 Or countArticle >= countOfArticles Then
                    waitScreen.updateProgressMinor("Verarbeite Co-Med Artikel, " & dataObjectList.Count & " Objekte zum Speichern vorgemerkt.", countArticle, countOfArticles)
                    LogManager.logDebug("[" & countArticle & "|" & countOfArticles & "] Adding row from artikel.xml ")
                End If
                ' A batch is written when the pending count is a multiple of 200, exceeds 1000, or
                ' the last row is reached. Counts grow by several per row (special prices,
                ' external and internal article), so for example a jump from 199 to 201 only
                ' triggers at the next exact multiple or past 1000.
                If dataObjectList.Count > 1 Then
                    If dataObjectList.Count Mod batchSize = 0 OrElse dataObjectList.Count > 1000 OrElse countArticle >= countOfArticles Then
                        waitScreen.updateProgressMinor("Speichere " & dataObjectList.Count & " Datensätze zu Co-Med Artikel " & lastSavedRowID & " - " & countArticle & " von " & countOfArticles & ".", countArticle, countOfArticles)
                        LogManager.logDebug("[" & countArticle & "|" & countOfArticles & "] Speichere " & dataObjectList.Count & " Datensätze zu Co-Med Artikel " & lastSavedRowID & " - " & countArticle & " von " & countOfArticles & " In Datenbank.")
                        ' A failed batch ends the method with False. Finally then cancels the
                        ' edits of the objects still in the list.
                        If saveBulkArticles(dataObjectList) = False Then
                            Return False 'Error
                        End If

                        lastSavedRowID = countArticle
                        ' Groups created so far are saved, so the in-memory fallback is reset
                        ' along with the batch.
                        articleGroups.Clear()

                        countSaved += dataObjectList.Count
                        dataObjectList.Clear()
                    End If
                End If
            Next

            If countOfPrices > 0 Then
                LogManager.logComed(countOfPrices & " Sonderpreise aktualisiert.")
            End If

            ' Catches what the loop did not save, such as a single pending object on the last row,
            ' since the loop only saves when more than one is pending.
            If dataObjectList.Count > 0 Then
                LogManager.logComed(dataObjectList.Count & " Externe und deren zugehörige interne Artikel zum Aktualisieren vorgemerkt.")
                waitScreen.updateProgressMinor("Speichere " & dataObjectList.Count & " verbleibende Datensätze zu Co-Med Artikeln.", countArticle, countOfArticles)
                If saveBulkArticles(dataObjectList) = False Then
                    LogManager.logError(Nothing, dataObjectList.Count & " Datensätze konnten NICHT gespeichert werden.")
                    Return False 'Error
                End If

                countSaved += dataObjectList.Count
                dataObjectList.Clear()
            End If

            If countSaved > 0 Then
                LogManager.logComed("ARTIKEL-Verarbeitung beendet, " & countSaved & " Externe/Interne Artikel gespeichert.", True, True, True)
            Else
                LogManager.logComed("ARTIKEL-Verarbeitung beendet, KEINE Externe/Interne Artikel zum Aktualisieren gefunden.", True, True, True)
            End If

            ' The input file is archived only after every batch has been saved; error returns skip
            ' it.
            archiveFiles(1, transferFilenames(ComedFileType.CoMedArticle))

            ' Each rejected internal article is listed with its error text in one log entry.
            If skippedArticles.Count > 0 Then
                Dim logText As String = Environment.NewLine

                For Each skippedArticle As BaseClassData In skippedArticles
                    logText &= skippedArticle.translatedDocumentName & ": " & skippedArticle.Error & Environment.NewLine

                Next
                LogManager.logComed(skippedArticles.Count & " Artikel wurden übersprungen, da sie Fehler enthalten:" & logText, True, True, True)
            End If

            LogManager.logComed(BLANK)
            Return True
        Catch ex As Exception
            ' The row counter at the time of the exception identifies the failing XML row;
            ' afterwards the method falls through Finally to return False.
            LogManager.logError(ex, "Artikelverarbeitung fehlgeschlagen in Zeile " & (countArticle), True, Not isNightlyAutoSyncRunning)
            LogManager.logComed("Artikelverarbeitung fehlgeschlagen in Zeile " & (countArticle) & Environment.NewLine & ex.Message, True, True, False, True)
        Finally
            ' Objects still queued here were never saved, because successful saves clear the list.
            ' Their edits, including nested ones, are cancelled through their editing owner.
            For Each o As BaseClassData In dataObjectList
                If o.editMode Then
                    o.CancelEdit(o.editedByObject)
                End If
            Next

            If Not IsNothing(_waitScreen) Then
                _waitScreen.closeWaitScreen()
            End If

            LogManager.flushComedLog()

            ' The finish event is raised only outside the Aufrueck_Verarbeiten background thread
            ' and outside the nightly auto sync.
            If Not currentBackgroundThreadType = BackgroundThreadType.Aufrueck_Verarbeiten AndAlso Not isNightlyAutoSyncRunning Then
                RaiseEvent ComedSyncFinishedDisplayMessages(True)
            End If

            toggleDisableStuff(False)
            Article.silentMode = False
        End Try

        ' Reached only after the Catch block; every successful or early-exit path returns inside
        ' Try.
        Return False
    End Function

#End Region


End Class
