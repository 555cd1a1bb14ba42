' Applies pending article-number replacements for the Co-Med vendor. It first processes the
' replacement file through atausch_verarbeiten, then reads every unfinished row of
' [med].ArticleReplacement and, per row, either relinks the old internal article to an existing
' new external article or renames the old external article in place, adjusting the internal order
' number. Each step is saved on its own, not in one transaction, so a failed row can leave earlier
' saves in place while its table row stays unfinished. All objects are opened with BeginNestedEdit
' using the old external article as owner and released in a per-row Finally. At the end, internal
' articles still carrying old order numbers are reported and the sync log is flushed.
Imports System.Data.SqlClient

Imports RBControl
Imports RBControl.SystemOptionsManager

Partial Public Class CoMedSync
    Inherits BaseSync

#Region "Artikeltausch einspielen"

    ''' <summary>
    ''' Returns True when the run completes or there is nothing to do, and False when the module is
    ''' disabled or an exception escapes the per-row handling into the outer Catch.
    ''' </summary>
    Function artikel_tausch_thread() As Boolean
        ' Counts only rows where an old external article was found and its replacement reached the
        ' end of either branch; rows without an old external article are marked complete but not
        ' counted.
        Dim replacedArticlesCount As Integer = 0
        ' Collects internal articles that still carry the old order number after each row; they
        ' are only reported in the outer Finally, never changed.
        Dim articlesToUpdateFTS As List(Of Article) = New List(Of Article)
        ' A one-based row counter shared by the progress display and by the outer error message,
        ' where 0 means the failure happened before the loop started.
        Dim i As Integer = 0

        Try
            If Not SystemOptionsManager.CoMedModuleEnabled Then
                LogManager.logError(Nothing, "Co-Med module is not enabled.")
                Return False
            End If

            ' The outer Finally turns this back off on every exit, including the early returns, so
            ' the UI is not left disabled.
            toggleDisableStuffDuringAutoProcessing(True)
            waitScreen.updateProgressMinor("Artikeltausch (Neu) - (Artikeltausch über atausch.xml)", 0, 1)

            ' A result of Nothing or 0 is only logged; the table rows below are processed
            ' regardless of what the file step produced.
            Dim returnValue = atausch_verarbeiten()
            If IsNothing(returnValue) OrElse returnValue = 0 Then
                LogManager.logDebug("Artikeltausch-Datei verarbeiten ergab keine Änderungen.")
            End If


            Dim data As DataTable = DBs.DataBaseManager.ExecuteCommandAndReturnSingleTable(
                "SELECT * From [med].ArticleReplacement WHERE Complete = 'false'",
                RootNameSpace,
                System.Data.IsolationLevel.ReadCommitted,
                30)
            ' Returning here still runs the outer Finally, so the wait screen is closed and the
            ' sync log flushed even when nothing is pending.
            If (IsNothing(data) OrElse data.Rows.Count = 0) Then
                LogManager.logComedSync("Keine Datensätze in Artikeltausch-Tabelle die noch nicht verarbeitet wurden. Artikeltausch beendet.")
                Return True
            End If

            LogManager.logComedSync($"Beginn Tauschen von {data.Rows.Count} Artikeln")

            ' The locked state is needed later to exclude locked internal articles from the
            ' leftover order-number search, so its absence aborts the whole run before any row is
            ' touched.
            Dim lockedState As State = State.getState(State.DefaultStates.LOCKED, "Article")
            If IsNothing(lockedState) OrElse IsNothing(lockedState.ID) Then
                Throw New Exception("Kann Artikeltausch nicht durchführen, Status 'Article.Locked' nicht vorhanden.")
            End If

            For Each row As DataRow In data.Rows
                i += 1

                ' Normally, the whole processing should happen within one database transaction, in case of error the DataBaseManager.Transaction class should be used!
                ' But since this never worked the way it was designed, we do it without transactions by calling Save() for every single step (deleting old ext. Art., relinking new ext. Art. to old int. Art. etc.)
                Dim oldArticleNo As String = If(addPrefixToArticleNo, COMED_PREFIX & row("ArticleNoOld"), row("ArticleNoOld"))
                ' The prefix is only used for the external article lookups and the renamed
                ' external number; internal order numbers are compared and set with the raw row
                ' values. For example, with the prefix on, old number 123 is searched externally
                ' as COMED_PREFIX & "123" but matched internally as "123".
                Dim newArticleNo As String = If(addPrefixToArticleNo, COMED_PREFIX & row("ArticleNoNew"), row("ArticleNoNew"))
                ' Check if there is a new ext. Art. which must be connected to the int. Art.
                Dim newExternalArticleList = ObjectCreationManager.getListByFilter($"articleNo = '{newArticleNo.Replace("'", "''")}' AND vendorID = {SystemOptionsManager.ComedVendorID.Value}", GetType(ExternalArticle), Configs.WiwamedNGConfig.RootNameSpace).Cast(Of ExternalArticle).ToList
                ' Check if there is an old ext. Art, which must be (re-)linked to the int. Art
                Dim oldExternalArticleList = ObjectCreationManager.getListByFilter($"articleNo = '{oldArticleNo.Replace("'", "''")}' AND vendorID = {SystemOptionsManager.ComedVendorID.Value}", GetType(ExternalArticle), Configs.WiwamedNGConfig.RootNameSpace).Cast(Of ExternalArticle).ToList
                ' Exactly one match is required to use an external article; zero matches yield
                ' Nothing, and more than one is rejected just below.
                Dim newExternalArticle As ExternalArticle = If(newExternalArticleList.Count = 1, newExternalArticleList.First, Nothing)
                Dim oldExternalArticle As ExternalArticle = If(oldExternalArticleList.Count = 1, oldExternalArticleList.First, Nothing)
                Dim internalArticle As Article = If(IsNothing(oldExternalArticle), Nothing, oldExternalArticle.internalArticle)

                ' These checks sit before the per-row Try, so duplicate external articles end the
                ' whole run through the outer Catch instead of skipping only this row.
                If newExternalArticleList.Count > 1 Then Throw New Exception("Mehrere externe Artikel mit Artikelnummer" & newArticleNo & " vorhanden, breche Artikeltausch einspielen ab..")
                If oldExternalArticleList.Count > 1 Then Throw New Exception("Mehrere externe Artikel mit Artikelnummer" & oldArticleNo & " vorhanden, breche Artikeltausch einspielen ab..")

                ' When no old external article exists, nothing is changed for this row; it is only
                ' marked complete and searched for leftover internal articles.
                LogManager.logComedSync($"[{i}|{data.Rows.Count}] Artikeltausch {row("ArticleNoOld")} -> {row("ArticleNoNew")}: {If(Not IsNothing(newExternalArticle), "[x]", "[ ]")} Neue ANR: {If(Not IsNothing(newExternalArticle), newExternalArticle.translatedDocumentName, "-")} | {If(Not IsNothing(oldExternalArticle), "[x]", "[ ]")} Alte ANR: {If(Not IsNothing(oldExternalArticle), oldExternalArticle.translatedDocumentName, "-")} | Interner alter Artikel: {If(Not IsNothing(internalArticle), internalArticle.translatedDocumentName, "-")}{If(IsNothing(oldExternalArticle), " -> Kein Artikeltausch notwendig", "")}")

                Try
                    Dim logMsg As String
                    Dim saveResult As Integer?
                    ' All edit and save logic requires the old external article, because it owns
                    ' the nested edits and decides which internal article is affected.
                    If Not IsNothing(oldExternalArticle) Then
                        logMsg = $"Alter Ext. Artikel: {oldExternalArticle.ID}"
                        ' Every participating object is opened with the old external article as
                        ' edit owner, matching the owner passed to CancelEdit in the per-row
                        ' Finally.
                        oldExternalArticle.BeginNestedEdit(oldExternalArticle)
                        If Not IsNothing(newExternalArticle) Then newExternalArticle.BeginNestedEdit(oldExternalArticle)
                        ' The colon-joined statements all belong to the single-line If, so
                        ' editArticleOnly is only set when a linked internal article exists.
                        If Not IsNothing(oldExternalArticle.internalArticle) Then internalArticle = oldExternalArticle.internalArticle : internalArticle.BeginNestedEdit(oldExternalArticle) : internalArticle.editArticleOnly = True

                        ' 1) Alter und neuer Ext. Art. verknüpfen alter int. Art, falls existiert
                        If Not IsNothing(newExternalArticle) Then
                            ' Copy info from old into new ext. art.
                            newExternalArticle.internalDescription &= " - Vorgängerartikel: " & oldExternalArticle.translatedDocumentName & " (" & oldExternalArticle.articleNo & ")"
                            ' If old internal article is linked to old external article, remove this link and also the link within the internal article
                            If Not IsNothing(internalArticle) Then
                                ' The internal article is unlinked from the old external article
                                ' before that one is deleted below.
                                internalArticle.externalArticle = Nothing
                                logMsg &= Environment.NewLine & " - Verknüpfung in altem internem Artikel gelöscht "
                                ' The note about the removed link is only written when the new
                                ' external article already has its own internal article, because
                                ' otherwise the internal article is relinked further down.
                                If Not IsNothing(newExternalArticle.internalArticle) Then
                                    internalArticle.internalDescription &= $" | {COMED_TAG} Verknüpfung gelöscht zu {oldExternalArticle.translatedDocumentName} ({Date.Now.ToString})"
                                End If
                            End If
                            ' First case: the new external article already has an internal
                            ' article. It stays linked, and a different old internal article gets
                            ' it as successor and is set to the locked state.
                            If Not IsNothing(newExternalArticle.internalArticle) Then
                                ' there is already an internal article attached to the new ext. article, this will be used from now on
                                If Not IsNothing(internalArticle) AndAlso Not Object.Equals(internalArticle, newExternalArticle.internalArticle) Then
                                    ' Set successor in old int. article to new int. article in new ext. art.
                                    internalArticle.successorArticle = newExternalArticle.internalArticle
                                    internalArticle.internalDescription &= $" | {COMED_TAG} Nachfolger-Artikel gesetzt auf {newExternalArticle.internalArticle.translatedDocumentName}({newExternalArticle.internalArticle.orderArticleNo})"
                                    ' Mark old internal article for deletion
                                    internalArticle.state = State.getState(State.DefaultStates.LOCKED, "Article")
                                    logMsg &= ", NeueANr schon verknüpft, Alten internen Artikel auf Status Löschen gesetzt. "
                                End If
                                ' Save returns a nullable result; Nothing is treated as failure
                                ' and ends this row through the per-row Catch.
                                saveResult = newExternalArticle.Save()
                                If Not saveResult.HasValue Then Throw New Exception($"Der neue externe Artikel {newExternalArticle.translatedDocumentName} konnte nicht gespeichert werden.")
                            Else
                                ' No int. Art. attached to new int. Art. so far -> attach old int. article to new ext. article
                                newExternalArticle.internalArticle = internalArticle
                                ' A retail price is only computed when a cost exists and no retail
                                ' price is set, so existing prices are kept. For example, cost 10
                                ' and retail 0 triggers the markup, but cost 0 or retail 5 does
                                ' not.
                                If newExternalArticle.cost <> 0 And newExternalArticle.retailPrice = 0 Then
                                    newExternalArticle.retailPrice = calculateRetailPriceMarkup(newExternalArticle.cost, 0, SystemOptionsManager.RetailPriceMarkup(1))
                                End If
                                newExternalArticle.Save()

                                saveResult = newExternalArticle.Save()
                                If Not saveResult.HasValue Then Throw New Exception($"Der neue externe Artikel {newExternalArticle.translatedDocumentName} konnte nicht gespeichert werden.")
                                ' Attach new ext. Art. to old int. Art.
                                If Not IsNothing(internalArticle) Then
                                    ' The raw old number from the row must equal the internal
                                    ' article's order number. A mismatch throws after the new
                                    ' external article was already saved, so that link stays while
                                    ' the row remains unfinished in the table.
                                    If Not Object.Equals(row("ArticleNoOld"), internalArticle.orderArticleNo) Then
                                        ' Attach the new ext. Art. to the old int. Art. only if the orderArticleNo match. Otherwise logic of the Comed Sync is not understood
                                        Throw New Exception($"Externer Artikel war verlinkt mit internem Artikel, {internalArticle.translatedDocumentName} der eine falsche Bestellnr. hat: {internalArticle.orderArticleNo} statt {row("ArticleNoOld")}")
                                    Else
                                        ' The internal order number gets the raw new number
                                        ' without prefix, and the internal article is linked back
                                        ' to the new external article.
                                        internalArticle.orderArticleNo = row("ArticleNoNew")
                                        internalArticle.externalArticle = newExternalArticle
                                        logMsg &= $", Neue ANR mit bestehendem altem internen Artikel verknüpft "
                                    End If
                                End If
                            End If
                            ' In both sub-cases the internal article carries changes here, either
                            ' the removed link, successor and locked state, or the new order
                            ' number and link. It is saved before the old external article is
                            ' deleted.
                            If Not IsNothing(internalArticle) Then
                                saveResult = internalArticle.Save()
                                If Not saveResult.HasValue Then Throw New Exception($"Der interne {internalArticle.translatedDocumentName} konnte nicht gespeichert werden.")
                            End If
                            ' Delete reports success as a Boolean. Only then is the deletion
                            ' persisted and a still-open edit on the attached med record cancelled
                            ' with that record's own edit owner.
                            If oldExternalArticle.Delete Then
                                oldExternalArticle.Save()
                                If Not IsNothing(oldExternalArticle.externalArticleMed) AndAlso oldExternalArticle.externalArticleMed.editMode Then oldExternalArticle.externalArticleMed.CancelEdit(oldExternalArticle.externalArticleMed.editedByObject)
                            Else
                                Throw New Exception("Impossible to delete " & oldExternalArticle.translatedDocumentName)
                            End If
                            ' Clearing the reference keeps the per-row Finally from cancelling an
                            ' edit on the deleted article.
                            oldExternalArticle = Nothing
                            logMsg &= ", Alte ANR in Externem Artikel gelöscht "
                            replacedArticlesCount += 1

                        Else ' ---------- Nur alter Ext. Art. vorhanden ->  2) Alte ANr. im alten ext. Art. durch neue ANr ersetzen
                            ' Second case: no new external article exists. The old external
                            ' article is renamed to the new number, and its linked internal
                            ' article gets the new raw order number after the same order-number
                            ' check.
                            If Not IsNothing(internalArticle) Then
                                If Not Object.Equals(row("ArticleNoOld"), internalArticle.orderArticleNo) Then
                                    Throw New Exception($"{oldExternalArticle.translatedDocumentName} ist verlinkt mit internem Artikel, {internalArticle.translatedDocumentName} hat jedoch eine falsche Bestellnr.: {oldExternalArticle.internalArticle.orderArticleNo} statt {row("ArticleNoOld")}")
                                Else
                                    internalArticle.orderArticleNo = row("ArticleNoNew")
                                    saveResult = internalArticle.Save()
                                    If Not saveResult.HasValue Then Throw New Exception($"Der interne {internalArticle.translatedDocumentName} konnte nicht gespeichert werden.")
                                    logMsg &= ", Bestellnr. im internen Artikel angepasst."
                                End If
                            End If
                            ' The prefixed new number is written here, while the internal article
                            ' above received the raw number.
                            oldExternalArticle.articleNo = newArticleNo
                            If oldExternalArticle.cost <> 0 And oldExternalArticle.retailPrice = 0 Then
                                oldExternalArticle.retailPrice = calculateRetailPriceMarkup(oldExternalArticle.cost, 0, SystemOptionsManager.RetailPriceMarkup(1))
                            End If
                            logMsg &= ", Alte ANr durch Neue ANR im externen Stamm ersetzt "
                            saveResult = oldExternalArticle.Save()
                            If Not saveResult.HasValue Then Throw New Exception($"Der alte Externe Artikel {oldExternalArticle.translatedDocumentName} konnte nicht gespeichert werden.")
                            replacedArticlesCount += 1

                        End If

                        ' logMsg is always set at the start of this branch, so the log entry is
                        ' written for every row that had an old external article.
                        If Not String.IsNullOrEmpty(logMsg) Then LogManager.logComedSync(logMsg)
                    End If

                    ' Mark row as updated
                    row("Complete") = True

                    ' If more than one internal Article references the same external Article and we need to change the orderArticleNo.
                    ' replace all orderArticleNo in the internal articles. This needs to be done via article because the property is not there.
                    Dim internalArticleList = ObjectCreationManager.getListByFilter("orderArticleNo = '" & row("ArticleNoOld").ToString().Replace("'", "''") & "' AND vendorID = " & SystemOptionsManager.ComedVendorID.Value & " AND stateID <> " & lockedState.ID, GetType(Article), RootNameSpace).Cast(Of Article).ToList
                    ' The search runs after the replacement, so it finds unlocked Co-Med internal
                    ' articles still holding the raw old order number, which the external sync did
                    ' not reach. They are collected for the final report.
                    articlesToUpdateFTS.AddRange(internalArticleList)
                    If internalArticleList.Count > 0 Then
                        Dim otherArticleIDs As String = ""
                        For Each iart In internalArticleList
                            otherArticleIDs &= iart.articleID & ", "
                        Next
                        ' This check is always true here because the loop above appends at least
                        ' one ID when the list is not empty.
                        If otherArticleIDs <> "" Then
                            LogManager.logComedSync($"Artikeltausch: Es sind noch weitere Artikel mit der alten Bestellnr. {row("ArticleNoOld")} vorhanden, die nicht mit dem externen Stamm verknüpft sind, diese werden nicht auf die neue Artikel-Nr. '{row("ArticleNoNew")}' angepasst. Artikel-IDs:{Environment.NewLine}{otherArticleIDs}", , , , Not SYNC_TEST_MODE)
                        End If
                    End If

                    ' Marks every unfinished table row with the same old and new pair, so
                    ' duplicate entries are completed together, with quotes doubled for the
                    ' literals. This point is only reached without an exception, so failed rows
                    ' stay 'false' and are picked up again on the next run.
                    Dim query As String = $"UPDATE med.ArticleReplacement SET Complete = 'true' WHERE Complete = 'false' AND ArticleNoOld = '{row("ArticleNoOld").ToString().Replace("'", "''")}' AND ArticleNoNew = '{row("ArticleNoNew").ToString().Replace("'", "''")}'"
                    ' A Nothing result from the command is treated as failure of the update and
                    ' handled by the per-row Catch.
                    If IsNothing(DBs.DataBaseManager.ExecuteCommandAndReturnSingleTable(query, RootNameSpace, System.Data.IsolationLevel.ReadCommitted, 30)) Then Throw New Exception("Failed to update table [med].ArticleReplacement, query: " & Environment.NewLine & query)
                    ' Progress is only refreshed on every tenth row, for example rows 10, 20 and
                    ' 30.
                    If i Mod 10 = 0 Then waitScreen.updateProgressMinor("Bearbeite Artikeltausch Zeile " & i & "..", i, data.Rows.Count)

                Catch sqlex As Exception
                    ' Any exception for this row is logged and the loop continues with the next
                    ' row; the table row stays unfinished.
                    LogManager.logError(sqlex, $"Fehler beim Bearbeiten von {row("ArticleNoOld")} -> {row("ArticleNoNew")}")
                    LogManager.logComedSync($"Fehler beim Tausch von {row("ArticleNoOld")} -> {row("ArticleNoNew")}{Environment.NewLine}{sqlex.Message}", , , , True)
                Finally
                    ' Make sure no locks on articles are left. Otherwise we might have record locks and empty drafts
                    If Not IsNothing(newExternalArticle) AndAlso newExternalArticle.editMode Then newExternalArticle.CancelEdit(oldExternalArticle)
                    If Not IsNothing(oldExternalArticle) AndAlso oldExternalArticle.editMode Then oldExternalArticle.CancelEdit(oldExternalArticle)
                    If Not IsNothing(internalArticle) AndAlso internalArticle.editMode Then internalArticle.CancelEdit(oldExternalArticle)
                End Try
            Next

            ' The summary is flagged only when at least one article was replaced during the
            ' nightly automatic sync.
            LogManager.logComedSync($"[INFO] Artikeltausch: {replacedArticlesCount} Artikel getauscht.", , , , replacedArticlesCount > 0 AndAlso isNightlyAutoSyncRunning)
            LogManager.logComedSync("Artikeltausch - Ende")
            LogManager.logComedSync(BLANK)


            Return True

        Catch ex As Exception
            ' The message includes the row counter, so it names the last row reached before the
            ' run was aborted.
            LogManager.logError(ex, $"Fehlgeschlagen: artikel_tausch Zeile {i}")
            LogManager.logComedSync($"Artikeltausch fehlgeschlagen in Zeile {i}", , , , True)
        Finally
            ' This Finally runs for every exit of the outer Try, including the returns for a
            ' disabled module and for no pending rows.
            toggleDisableStuffDuringAutoProcessing(False)

            If Not IsNothing(_waitScreen) Then _waitScreen.closeWaitScreen()

            ' --- show articles with orderarticleno which is not handled by the Ext. Art. sync ---
            If (articlesToUpdateFTS.Count > 0) Then
                ' Errors while building the report are swallowed so that the log flush and the
                ' finish event below still run.
                Try
                    ' The IDs are joined with a vertical bar, for example IDs 12 and 15 become
                    ' "12|15".
                    LogManager.logComedSync("Artikel-IDs mit veralteter Bestellnr. zum einfacheren Filtern in Wiwamed: " & String.Join("|", (From x As Article In articlesToUpdateFTS Select x.ID.ToString()).ToList))
                    LogManager.logComedSync("Folgende Artikel haben veraltete Bestellnummern, die nicht im externen Stamm verknüpft sind. Diese werden nicht angepasst:" & Environment.NewLine & String.Join(Environment.NewLine & " - ", (From x As Article In articlesToUpdateFTS Select x.translatedDocumentName & ": " & x.articleNo).ToList), , , , True)
                Catch ex As Exception
                    ' ignore errors in this block
                End Try
            End If

            LogManager.flushSyncLogToFolder(SYNC_TARGET)

            ' The finish event is raised only when the run is neither part of the
            ' Aufrueck_Verarbeiten background thread nor the nightly automatic sync.
            If Not currentBackgroundThreadType = BackgroundThreadType.Aufrueck_Verarbeiten AndAlso Not isNightlyAutoSyncRunning Then
                LogManager.pleaseRaiseSyncFinishedDisplayMsgEvent(SYNC_TARGET, True)
            End If
        End Try
        ' Reached only after the outer Catch, because every other path returns inside the Try.
        Return False
    End Function


#End Region

End Class
