' Applies pending Co-Med article replacements, where each replacement pairs an old article number
' with a new one, to the external article master and to the internal articles linked to it.
' artikel_tausch_thread first runs atausch_verarbeiten, then reads every ArticleReplacement row
' not yet marked complete and handles each row in its own Try block. Each row then either retires
' the old external article in favour of an existing new one, or renumbers the old one. Shared
' fields carry the nightly-sync flag, the wait screen and the background thread type, which decide
' how the run ends and whether the finish event is raised.
Imports RBControl
Imports RBControl.Configs
Imports RBControl.DBs

Partial Public Class NordaRelSync

#Region "Memberfields and undef vars + Public Properties and Events"
    ''' <summary>
    ''' When True, the finish event at the end of artikel_tausch_thread is not raised, so no
    ''' messages are displayed after a nightly run.
    ''' </summary>
    Public Shared isNightlyAutoSyncRunning As Boolean

    ''' <summary>
    ''' Raised with True from the outer Finally of artikel_tausch_thread, which also runs after the
    ''' early Return False when the module is disabled.
    ''' </summary>
    Public Shared Event ComedSyncFinishedDisplayMessages As ComedSyncFinishedDisplayMessagesEventHandler
#End Region

#Region "Members"
    ''' <summary>
    ''' Prefix written into external article numbers when an old external article is renumbered; the
    ''' lookup filters spell out the same "CO" literal.
    ''' </summary>
    Const COMED_PREFIX As String = "CO"
    ''' <summary>
    ''' Written to the Co-Med log after a successful run as a visual separator line.
    ''' </summary>
    Const BLANK As String = "____________________________________________________________________________________________________________________________________________________________________________________________________________________________________"

    ''' <summary>
    ''' Namespace handed to the database and object-creation calls that read ArticleReplacement and
    ''' internal articles; the external-article lookups use WiwamedNGConfig.RootNameSpace instead.
    ''' </summary>
    Private Shared RootNameSpace As String
#End Region

#Region "Comed Sync Thread Entry Point"

    ''' <summary>
    ''' Returns True when the run finishes or there is nothing to do, and False when the module is
    ''' disabled or an exception escapes the row loop. A failure inside one row is logged and the
    ''' loop continues, and that row stays incomplete in the database so a later run picks it up
    ''' again.
    ''' </summary>
    Public Shared Function artikel_tausch_thread() As Boolean
        Dim replacedArticlesCounter As Integer = 0
        Dim relatedArticles As New List(Of Article)
        ' One-based index of the row being processed; used for the log, the progress bar and the
        ' error message of the outer Catch.
        Dim currentRow As Integer = 0

        Try
            If Not SystemOptionsManager.CoMedModuleEnabled Then
                LogManager.logError(Nothing, "Co-Med module is not enabled.", True, False)
                Return False
            End If

            ' Disables the UI for the duration of the run; the outer Finally re-enables it on
            ' every path.
            toggleDisableStuff(True)
            waitScreen.updateProgressMinor("Artikeltausch (Neu) - (Artikeltausch über atausch.xml)", 0, 1)

            Dim replaceLinesProcessed = atausch_verarbeiten()
            ' A result of zero only produces a debug entry; the replacement table is still
            ' processed afterwards.
            If IsNothing(replaceLinesProcessed) OrElse replaceLinesProcessed = 0 Then
                LogManager.logDebug("Artikeltausch-Datei verarbeiten ergab keine Änderungen.", True, Nothing)
            End If

            Dim articleReplacementDataTable As DataTable = DataBaseManager.ExecuteCommandAndReturnSingleTable("SELECT * From [med].ArticleReplacement WHERE Complete = 'false'", RootNameSpace)

            If IsNothing(articleReplacementDataTable) OrElse articleReplacementDataTable.Rows.Count = 0 Then
                LogManager.logComed("Keine Datensätze in Artikeltausch-Tabelle die noch nicht verarbeitet wurden. Artikeltausch beendet.", True, True, False, False)
                Return True
            End If

            LogManager.logComed("Beginn Tauschen von " & articleReplacementDataTable.Rows.Count & " Artikeln", True, True, False, False)

            '' get status for internal articles != "Deleted" (Locked status actually corresponds to "funktionslos" status)
            Dim lockedState As State = State.getState(State.DefaultStates.locked, NameOf(Article))
            ' The locked state is needed later to exclude locked articles from the related-article
            ' query, so its absence aborts the whole run before any row is touched.
            If (IsNothing(lockedState) OrElse lockedState.ID Is Nothing) Then
                Throw New Exception("Kann Artikeltausch nicht durchführen, Status 'Article.Locked' nicht vorhanden.")
            End If

            For Each row As DataRow In articleReplacementDataTable.Rows
                currentRow += 1

                ' Both lookups match the row number with "CO" prepended and the Co-Med vendor, so
                ' row number 12345 is searched as articleNo 'CO12345'.
                Dim newExternalArticles = ObjectCreationManager.getListByFilter("articleNo = 'CO" & escapeSqlValue(row("ArticleNoNew")) & "' AND vendorID = " & SystemOptionsManager.ComedVendorID.Value, GetType(ExternalArticle), WiwamedNGConfig.RootNameSpace).Cast(Of ExternalArticle).ToList
                Dim oldExternalArticles = ObjectCreationManager.getListByFilter("articleNo = 'CO" & escapeSqlValue(row("ArticleNoOld")) & "' AND vendorID = " & SystemOptionsManager.ComedVendorID.Value, GetType(ExternalArticle), WiwamedNGConfig.RootNameSpace).Cast(Of ExternalArticle).ToList

                ' Exactly one match counts as found; zero matches leave the variable Nothing.
                Dim newExternalArticle As ExternalArticle = If(newExternalArticles.Count = 1, newExternalArticles.First, Nothing)
                Dim oldExternalArticle As ExternalArticle = If(oldExternalArticles.Count = 1, oldExternalArticles.First, Nothing)
                Dim internalArticleToAdjustExternally As Article = Nothing

                ' These checks sit outside the per-row Try, so a duplicate external article
                ' reaches the outer Catch and stops the whole loop instead of skipping the row.
                If newExternalArticles.Count > 1 Then Throw New Exception("Mehrere externe Artikel mit ArtikelnummerCO" & row.Item("ArticleNoNew") & " vorhanden, breche Artikeltausch einspielen ab..")
                If oldExternalArticles.Count > 1 Then Throw New Exception("Mehrere externe Artikel mit ArtikelnummerCO" & row.Item("ArticleNoOld") & " vorhanden, breche Artikeltausch einspielen ab..")


                LogManager.logComed("[" & currentRow & "|" & articleReplacementDataTable.Rows.Count & "] Artikeltausch " & row.Item("ArticleNoOld") & " -> " & row.Item("ArticleNoNew") & ": " & If(Not IsNothing(newExternalArticle), "[x]", "[ ]") & " Neue ANR: " & If(Not IsNothing(newExternalArticle), newExternalArticle.translatedDocumentName, "-") & " | " & If(Not IsNothing(oldExternalArticle), "[x]", "[ ]") & " Alte ANR: " & If(Not IsNothing(oldExternalArticle), oldExternalArticle.translatedDocumentName, "-") & " | Interner alter Artikel: " & If(Not IsNothing(oldExternalArticle) AndAlso Not IsNothing(oldExternalArticle.internalArticle), oldExternalArticle.internalArticle.translatedDocumentName, "-") & If(IsNothing(oldExternalArticle), " -> Kein Artikeltausch notwendig", ""), True, True, False, False)

                ' Everything in this block counts as one row: an exception here is logged, the row
                ' is left incomplete and the loop moves on.
                Try
                    If Not IsNothing(oldExternalArticle) Then
                        Dim logOldExternalArticle As String = "Alter Ext. Artikel: " & oldExternalArticle.ID
                        ' All objects taking part are opened for editing with the old external
                        ' article as the editing owner; the Finally block at the end of the row
                        ' cancels whatever is still in edit mode.
                        oldExternalArticle.BeginNestedEdit(oldExternalArticle, False, False)
                        If Not IsNothing(newExternalArticle) Then newExternalArticle.BeginNestedEdit(oldExternalArticle, False, False)
                        If Not IsNothing(oldExternalArticle.internalArticle) Then
                            internalArticleToAdjustExternally = oldExternalArticle.internalArticle
                            internalArticleToAdjustExternally.BeginNestedEdit(oldExternalArticle, False, False)
                        End If

                        ' Case one: both the old and the new external article exist, so the old
                        ' one is removed and its link moves to the new one or ends at a successor.
                        If Not IsNothing(newExternalArticle) Then

                            newExternalArticle.internalDescription &= " - Vorgängerartikel: " & oldExternalArticle.translatedDocumentName & " (" & oldExternalArticle.articleNo & ")"

                            If Not IsNothing(internalArticleToAdjustExternally) Then
                                ' The old internal article loses its link to the old external
                                ' article in both sub-cases below.
                                internalArticleToAdjustExternally.externalArticle = Nothing
                                logOldExternalArticle &= Environment.NewLine & " - Verknüpfung in altem internem Artikel gelöscht "
                                If Not IsNothing(newExternalArticle.internalArticle) Then
                                    internalArticleToAdjustExternally.internalDescription &= " | Co-Med Abgleich: Verknüpfung mit " & oldExternalArticle.translatedDocumentName & " gelöscht (" & Date.Now.ToString & ")"
                                End If
                            End If

                            ' If the new external article already has its own internal article,
                            ' the old internal article is kept but locked, and the new internal
                            ' article is set as its successor.
                            If Not IsNothing(newExternalArticle.internalArticle) Then

                                If newExternalArticle.Save() Is Nothing Then Throw New Exception("Der neue externe Artikel " & newExternalArticle.translatedDocumentName & " konnte nicht gespeichert werden.")
                                If Not IsNothing(internalArticleToAdjustExternally) Then
                                    internalArticleToAdjustExternally.successorArticle = newExternalArticle.internalArticle
                                    internalArticleToAdjustExternally.internalDescription &= " | Comed-Abgleich: Nachfolger-Artikel gesetzt auf " & newExternalArticle.internalArticle.translatedDocumentName & "(" & newExternalArticle.internalArticle.orderArticleNo & ")"
                                    internalArticleToAdjustExternally.state = State.getState(State.DefaultStates.locked, NameOf(Article))
                                    logOldExternalArticle &= ", NeueANr schon verknüpft, Alten internen Artikel auf Status Löschen gesetzt. "
                                End If

                            Else

                                ' Otherwise the new external article takes over the old internal
                                ' article, which is then renumbered to the new order number and
                                ' linked to it.
                                newExternalArticle.internalArticle = internalArticleToAdjustExternally
                                ' price calculation
                                If newExternalArticle.cost <> 0 And newExternalArticle.retailPrice = 0 Then newExternalArticle.retailPrice = SystemOptionsManager.calculateRetailPriceMarkup(newExternalArticle.cost, Nothing, SystemOptionsManager.RetailPriceMarkup(1))
                                newExternalArticle.Save()
                                If newExternalArticle.Save() Is Nothing Then Throw New Exception("Der neue externe Artikel " & newExternalArticle.translatedDocumentName & " konnte nicht gespeichert werden.")
                                If Not IsNothing(internalArticleToAdjustExternally) Then
                                    ' The internal article must still carry the old order number
                                    ' from the row, otherwise the row fails before anything is
                                    ' renumbered.
                                    If Not Object.Equals(row("ArticleNoOld"), internalArticleToAdjustExternally.orderArticleNo) Then
                                        Throw New Exception("Externer Artikel war verlinkt mit internem Artikel, " & internalArticleToAdjustExternally.translatedDocumentName & " der eine falsche Bestellnr. hat: " & internalArticleToAdjustExternally.orderArticleNo & " statt " & row("ArticleNoOld"))
                                    End If
                                    internalArticleToAdjustExternally.orderArticleNo = row("ArticleNoNew")
                                    internalArticleToAdjustExternally.externalArticle = newExternalArticle
                                    logOldExternalArticle &= ", Neue ANR mit bestehendem altem internen Artikel verknüpft "

                                End If

                            End If

                            If Not IsNothing(internalArticleToAdjustExternally) Then
                                ' Saved once here for both sub-cases, after its link, description,
                                ' successor or order number were changed above.
                                If internalArticleToAdjustExternally.Save() Is Nothing Then Throw New Exception("Der interne " & internalArticleToAdjustExternally.translatedDocumentName & " konnte nicht gespeichert werden.")
                            End If

                            '' delete old external article
                            If oldExternalArticle.Delete Then

                                ' Delete only marks the article; the Save call applies the
                                ' deletion.
                                oldExternalArticle.Save()
                                ' if edit mode was cancelled by wiwamed securitysystem and we suceeded in getting (-> = executedby = null) roles in ExternalArticleMerge then old article is in editmode though neccessary values havent been written
                                ' -> need to end editmode by cancelling edit
                                If Not IsNothing(oldExternalArticle.externalArticleMed) AndAlso oldExternalArticle.externalArticleMed.editMode Then
                                    ' The related med record can remain in edit mode after the
                                    ' delete, so that edit is cancelled explicitly.
                                    oldExternalArticle.externalArticleMed.CancelEdit(oldExternalArticle.externalArticleMed.editedByObject)
                                End If

                            Else
                                Throw New Exception("Impossible to delete " & oldExternalArticle.translatedDocumentName)
                            End If

                            ' Cleared so the Finally block does not cancel an edit on the deleted
                            ' article.
                            oldExternalArticle = Nothing

                            logOldExternalArticle &= ", Alte ANR in Externem Artikel gelöscht "


                            replacedArticlesCounter += 1

                        Else

                            ' Case two: no new external article exists, so the old one keeps its
                            ' identity and only its number changes to the new one.
                            If Not IsNothing(internalArticleToAdjustExternally) Then
                                If Not Object.Equals(row("ArticleNoOld"), internalArticleToAdjustExternally.orderArticleNo) Then
                                    Throw New Exception(oldExternalArticle.translatedDocumentName & " ist verlinkt mit internem Artikel, " & internalArticleToAdjustExternally.translatedDocumentName & " hat jedoch eine falsche Bestellnr.: " & oldExternalArticle.internalArticle.orderArticleNo & " statt " & row("ArticleNoOld"))
                                End If
                                internalArticleToAdjustExternally.orderArticleNo = row("ArticleNoNew")
                                If internalArticleToAdjustExternally.Save() Is Nothing Then
                                    Throw New Exception("Der interne " & internalArticleToAdjustExternally.translatedDocumentName & " konnte nicht gespeichert werden.")
                                End If
                                logOldExternalArticle &= ", Bestellnr. im internen Artikel angepasst."
                            End If

                            ' For a row 111 to 222 the external article number becomes CO222,
                            ' while the linked internal article's order number was set to 222
                            ' above.
                            oldExternalArticle.articleNo = COMED_PREFIX & row("ArticleNoNew")
                            '' retailPrice Calculation
                            If oldExternalArticle.cost <> 0 And oldExternalArticle.retailPrice = 0 Then oldExternalArticle.retailPrice = SystemOptionsManager.calculateRetailPriceMarkup(oldExternalArticle.cost, Nothing, SystemOptionsManager.RetailPriceMarkup(1))
                            logOldExternalArticle &= ", Alte ANr durch Neue ANR im externen Stamm ersetzt "
                            If oldExternalArticle.Save() Is Nothing Then
                                Throw New Exception("Der alte Externe Artikel " & oldExternalArticle.translatedDocumentName & " konnte nicht gespeichert werden.")
                            End If

                            replacedArticlesCounter += 1

                        End If

                        ' Collected notes for this row go to the Co-Med log as a single entry;
                        ' when the old external article is missing, nothing is logged here.
                        If Not String.IsNullOrEmpty(logOldExternalArticle) Then LogManager.logComed(logOldExternalArticle, True, True, False, False)

                    End If

                    ' Marks the row in the in-memory table only; the database is updated by the
                    ' UPDATE below. Rows whose old external article is missing reach this point
                    ' too and count as complete.
                    row("Complete") = True


                    '' log related articles (not replaced article),that have also the old order article no. without being linked with external article
                    Dim relArticles As List(Of Article) = ObjectCreationManager.getListByFilter("orderArticleNo = '" & escapeSqlValue(row("ArticleNoOld")) & "' AND vendorID = " & SystemOptionsManager.ComedVendorID.Value & " AND stateID <> " & lockedState.ID, GetType(Article), RootNameSpace).Cast(Of Article).ToList
                    relatedArticles.AddRange(relArticles)
                    If relArticles.Count > 0 Then
                        Dim articleIDs As String = ""
                        For Each relArticle In relArticles
                            articleIDs &= relArticle.articleID & ", "
                        Next
                        If articleIDs <> "" Then
                            ' The last argument depends on COMED_TEST_MODE, so the flag passed for
                            ' this entry differs in test mode.
                            LogManager.logComed("Artikeltausch: Es sind noch weitere Artikel mit der alten Bestellnr. " & row("ArticleNoOld") & " vorhanden, die nicht im externen Stamm verknüpft sind, diese werden nicht angepasst. Artikel-IDs:" & Environment.NewLine & articleIDs, True, True, False, Not COMED_TEST_MODE)
                        End If
                    End If


                    ' The UPDATE matches by the old and new number pair rather than by a key, so
                    ' every incomplete row with the same pair is marked complete together.
                    ' escapeSqlValue doubles quotes inside the values.
                    Dim updateQuery As String = "UPDATE med.ArticleReplacement SET Complete = 'true' WHERE Complete = 'false' AND ArticleNoOld = '" & escapeSqlValue(row("ArticleNoOld")) & "' AND ArticleNoNew = '" & escapeSqlValue(row("ArticleNoNew")) & "'"
                    If IsNothing(DataBaseManager.ExecuteCommandAndReturnSingleTable(updateQuery, RootNameSpace)) Then Throw New Exception("Failed to update table [med].ArticleReplacement, query: " & Environment.NewLine & updateQuery)

                    ' The progress bar is updated only on every tenth row.
                    If currentRow Mod 10 = 0 Then waitScreen.updateProgressMinor("Bearbeite Artikeltausch Zeile " & currentRow & "..", currentRow, articleReplacementDataTable.Rows.Count)

                Catch ex As Exception
                    LogManager.logError(ex, "Fehler beim Bearbeiten von " & row("ArticleNoOld") & " -> " & row("ArticleNoNew"), True, False)
                    LogManager.logComed("Fehler beim Tausch von " & row("ArticleNoOld") & " -> " & row("ArticleNoNew") & Environment.NewLine & ex.Message, True, True, False, True)
                Finally
                    ' Runs after both success and failure, cancelling any edit left open on the
                    ' objects of this row; after a successful save these objects are normally no
                    ' longer in edit mode.
                    If Not IsNothing(newExternalArticle) AndAlso newExternalArticle.editMode Then newExternalArticle.CancelEdit(oldExternalArticle)
                    If Not IsNothing(oldExternalArticle) AndAlso oldExternalArticle.editMode Then oldExternalArticle.CancelEdit(oldExternalArticle)
                    If Not IsNothing(internalArticleToAdjustExternally) AndAlso internalArticleToAdjustExternally.editMode Then internalArticleToAdjustExternally.CancelEdit(oldExternalArticle)
                End Try

            Next

            LogManager.logComed("Ende Artikel - Tausch: " & articleReplacementDataTable.Rows.Count & " Datensätze verarbeitet, " & replacedArticlesCounter & " Artikel getauscht.", True, True, False, False)
            LogManager.logComed(BLANK, True, True, False, False)

            Return True

        Catch ex As Exception
            ' Reached by failures outside the per-row Try, such as the lookups, duplicate matches
            ' or a missing locked state; the function then falls through to Return False.
            LogManager.logError(ex, "Fehlgeschlagen: artikel_tausch Zeile " & currentRow, True, False)
            LogManager.logComed("Artikeltausch fehlgeschlagen in Zeile " & currentRow, True, True, False, True)
        Finally
            ' Runs on every exit, including the early returns: the UI is re-enabled and the wait
            ' screen is hidden.
            toggleDisableStuff(False)
            If Not IsNothing(_waitScreen) Then _waitScreen.closeWaitScreen(windowWaitScreen.DisplayModeOption.Hide)

            ' Related articles are collected across all rows and summarised once. A failure while
            ' building this summary is swallowed so that the log is still flushed and the event
            ' still raised.
            If relatedArticles.Count > 0 Then
                '' log artids of articles that were changed so easier to filter in Wiwamed
                Try
                    ' IDs are joined with "|" so the list can be pasted as a filter in Wiwamed.
                    LogManager.logComed("Artikel-IDs mit veralteter Bestellnr. zum einfacheren Filtern in Wiwamed: " & String.Join("|", relatedArticles.Select(Function(x) x.ID.ToString).ToList), True, True, False, False)
                    LogManager.logComed("Folgende Artikel haben veraltete Bestellnummern, die nicht im externen Stamm verknüpft sind. Diese werden nicht angepasst:" & Environment.NewLine & String.Join(Environment.NewLine & " - ", relatedArticles.Select(Function(x) x.translatedDocumentName & ": " & x.articleNo).ToList), True, True, False, True)
                Catch ex As Exception

                End Try
            End If

            LogManager.flushComedLog()
            ' The finish event is suppressed when the background thread type is
            ' Aufrueck_Verarbeiten or when the nightly sync is running.
            If Not currentBackgroundThreadType = BackgroundThreadType.Aufrueck_Verarbeiten AndAlso Not isNightlyAutoSyncRunning Then RaiseEvent ComedSyncFinishedDisplayMessages(True)
        End Try

        ' Reached only when the outer Catch handled an exception, since every other path returns
        ' earlier.
        Return False
    End Function

    ''' <summary>
    ''' Builds a SQL string literal body: Nothing becomes an empty string and each single quote is
    ''' doubled, so O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function escapeSqlValue(value As Object) As String
        If IsNothing(value) Then Return ""
        Return value.ToString().Replace("'", "''")
    End Function

#End Region

#Region "NordaRelSync WaitScreen"
    ''' <summary>
    ''' Compared at the end of artikel_tausch_thread to decide whether the finish event is raised.
    ''' </summary>
    Private Shared currentBackgroundThreadType As BackgroundThreadType
    ''' <summary>
    ''' The outer Finally of artikel_tausch_thread closes this screen in Hide mode, but only when it
    ''' is set.
    ''' </summary>
    Private Shared _waitScreen As windowWaitScreen
#End Region

End Class
