' Reads up to four backlog CSV exports, named after the configured user name, from the local
' download folder and matches each row to a position of an existing order. It then replaces the
' whole [med].[OrderBacklog] table with the matched rows. Each file with rows becomes a DataTable
' in one DataSet, and every matched row becomes an INSERT string queued after a single leading
' DELETE. The statements run as one batch, and the files are archived only when that batch
' succeeds. UI elements are disabled at the start and re-enabled in Finally, so every exit path
' restores them.
Imports RBControl
Imports RBControl.HelperClasses
Imports RBControl.ObjectCreationManager
Imports RBControl.DBs.DataBaseManager

Partial Public Class CoMedSync
    Inherits BaseSync

#Region "Rückstandslisten"
    ''' <summary>
    ''' Rückstandslisten CSV einlesen & verarbeiten
    ''' </summary>
    ''' <returns></returns>
    Public Function rueckstandsliste_verarbeiten() As Boolean
        ' Batch of statements run at the end; the first entry is the DELETE, which is why Count -
        ' 1 is reported as the number of records.
        Dim sqlCommands As New List(Of String)
        ' Holds one table per non-empty CSV, named after its file so it can be archived by that
        ' name later.
        Dim ds As New DataSet
        ' Set to True only after a successful save; the early returns for "no data" return True
        ' themselves, and Finally still runs for them.
        Dim runSuccessfully As Boolean = False

        ' Paired with the call in Finally, which also runs for the early returns and for
        ' exceptions.
        toggleDisableStuffDuringAutoProcessing(True)

        Try

            LogManager.logComedSync(blank, True, True, , isNightlyAutoSyncRunning)
            LogManager.logComedSync("Rückstandslisten-Verarbeitung gestartet", True, True, , False)
            waitScreen.updateProgressMinor("Lese Rückstandslisten CSV-Dateien ein.", 0, 4)
            '--------------------------------------------------------------------
            'CSV-Dateien laden
            '--------------------------------------------------------------------
            Dim filesToLoad = {SystemOptionsManager.ComedUsername & "_RUECKSTAND_E_O_S.CSV",
                               SystemOptionsManager.ComedUsername & "_RUECKSTAND_H_O_S.CSV",
                               SystemOptionsManager.ComedUsername & "_RUECKSTAND_E_N_S.CSV",
                               SystemOptionsManager.ComedUsername & "_RUECKSTAND_H_N_S.CSV"}

            ' A missing download folder aborts the whole run through the outer Catch, while a
            ' single missing file is only logged and skipped.
            For Each file In filesToLoad
                Dim localFilePath As String = localDownloadPath & file
                If Not My.Computer.FileSystem.DirectoryExists(localDownloadPath) Then
                    Throw New Exception("Pfad nicht vorhanden: " & localDownloadPath)
                End If
                If Not My.Computer.FileSystem.FileExists(localFilePath) Then
                    LogManager.logComedSync("Datei nicht vorhanden: " & localFilePath, True, True)
                Else
                    'Datei vorhanden, einlesen in dataset für schnelleren Zugriff
                    LogManager.logInfo("Lese Datei " & localFilePath)
                    ' Files are read with code page 1252; a Nothing result aborts the run instead
                    ' of skipping the file.
                    Dim rsSet = CSVHelper.importDataFromCSV(localFilePath, System.Text.Encoding.GetEncoding(1252))
                    If IsNothing(rsSet) Then
                        Throw New Exception("Datei konnte nicht gelesen werden: " & localFilePath)
                    Else
                        'Add table to dataset for further processing
                        If rsSet.Rows.Count = 0 Then
                            ' An empty file is archived right away so it is not read again, and it
                            ' contributes no table.
                            LogManager.logToTargetSync(SYNC_TARGET, "Datei enthält keine Daten: " & localFilePath, True, True)
                            archiveFiles(modusInOut:=1, filePathOrName:=file)
                        Else
                            ' The plain file name, not the full path, is used as the table name
                            ' because archiveFiles receives it after saving.
                            rsSet.TableName = file
                            ds.Tables.Add(rsSet)
                        End If
                    End If
                End If
            Next

            ' With no data in any file, the method returns before the DELETE is queued, so the
            ' existing backlog stays untouched.
            If ds.Tables.Count = 0 Then
                If isNightlyAutoSyncRunning Then
                    LogManager.logToTargetSync(SYNC_TARGET, "Keine Rückstandslisten zum Einspielen vorhanden.", True, True)
                    Return True
                Else
                    LogManager.logComedSync("Keine der folgenden Dateien vorhanden: " & SystemOptionsManager.ComedUsername & "_RUECKSTAND_E_O_S.CSV, " & SystemOptionsManager.ComedUsername & "_RUECKSTAND_H_O_S.CSV", True, True)
                    Return True
                End If
            End If

            'Alle Daten importieren, nur DELETE aller vorhandenen Rückständ
            sqlCommands.Add("DELETE FROM [med].[OrderBacklog]")
            ' Position IDs already queued; across all four files only the first row for a position
            ' is inserted.
            Dim posInserted As New List(Of Integer)
            'Loop through datatables & process them
            For Each table As DataTable In ds.Tables
                LogManager.logDebug("Verarbeite " & table.Rows.Count & " Einträge.. aus Datei " & table.TableName, True)
                waitScreen.updateProgressMinor("Verarbeite " & table.TableName & " (" & table.Rows.Count & " Zeilen)", 1, 4)
                Dim rowNr As Integer = 0
                For Each row As DataRow In table.Rows
                    ' Errors are caught per row: a missing order, a non-numeric order number in
                    ' CInt or an unparsable quantity or date skips only this row, and the loop
                    ' continues.
                    Try
                        rowNr += 1

                        'Bestellnummer analysieren
                        Dim orderno As String = row("KUNDENBESTELLNR")
                        ' Log prefix of the form "[row][total rows] Bestellung <no> (<date>): ".
                        Dim debugPrependThis As String = "[" & rowNr & "][" & table.Rows.Count & "] Bestellung " & orderno & " (" & row("DATUM") & "): "

                        ' Removes an all-lower or all-upper "kn" marker before the number is
                        ' converted, e.g. "12345KN" becomes 12345.
                        If orderno.ToLower.Contains("kn") Then
                            LogManager.logDebug("  -> removing 'kn' suffix.", True)
                            orderno = orderno.Replace("kn", "").Replace("KN", "")
                        End If
                        '04.03.2022: WWM-0357: vorher wurden sogar bestellnummern akzeptiert, die gar nicht in dranolor vorhanden waren!
                        Dim ord As Orders = getObjectByID(CInt(orderno), GetType(Orders), RootNameSpace)
                        ' Only orders that already exist are accepted; otherwise the row ends in
                        ' the per-row Catch.
                        If IsNothing(ord) Then
                            Throw New Exception(debugPrependThis & "Bestellung nicht gefunden.")
                        End If

                        'Positionen je nach vorhandener Bestellnummer & Katalognummer der Bestellung finden.. 
                        Dim CONST_Menge = decimal.Parse(row("MENGE"))
                        Dim CONST_kommissioniert = decimal.Parse(row("KOMMISSIONIERT"))
                        Dim CONST_reserviert = decimal.Parse(row("RESERVIERT"))
                        Dim CONST_offene_Menge = decimal.Parse(row("OFFENE MENGE"))
                        ' Numbers and dates are parsed with the current culture, and a value that
                        ' fails to parse throws and skips the row.
                        Dim CONST_Liefertermin = Date.Parse(row("LIEFERDATUM"))
                        Dim CONST_lieferKW = CStr(row("LIEFER-kW"))
                        ' "KW:" and "KW:00/00" carry no delivery week and are stored as empty
                        ' text.
                        If CONST_lieferKW = "KW:" OrElse CONST_lieferKW = "KW:00/00" Then
                            CONST_lieferKW = ""
                        End If

                        'Alle passende Orderspositionen nach Katalogmnr suchen:
                        Dim ords As New List(Of OrdersPosition)
                        ' First match: catalogue number against articleNo, compared
                        ' case-insensitively; the next two searches run only while nothing was
                        ' found.
                        For Each p In ord.ordersPositions
                            If p.articleNo.ToLower = row("KATALOGNUMMER").ToString.ToLower Then ords.Add(p)
                        Next

                        'Wenn keine passende Liefernr für Artikelnr. gefunden, Original propieren, nach Material-Nummer der ComedID suchen!
                        If ords.Count = 0 Then
                            LogManager.logDebug(debugPrependThis & " Passende Position für Katalognr. " & row("KATALOGNUMMER") & " nicht gefunden, suche über Artikelnr.", True)
                            For Each p In ord.ordersPositions
                                If p.articleNo.ToLower = row("ARTIKEL").ToString.ToLower Then ords.Add(p)
                            Next
                        End If
                        'Wenn keine passende Liefernr für Artikelnr. gefunden, Original propieren, nach Material-Nummer der ComedID suchen!
                        If ords.Count = 0 Then
                            LogManager.logDebug(debugPrependThis & " Passende Position für Katalognr. " & row("KATALOGNUMMER") & " nicht gefunden, suche über Artikelnr.", True)
                            For Each p In ord.ordersPositions
                                ' Last fallback compares the ARTIKEL field with orderArticleNo
                                ' using plain equality.
                                If p.orderArticleNo = row("ARTIKEL") Then ords.Add(p)
                            Next
                        End If

                        Dim position As OrdersPosition = Nothing
                        ' Picks one position. With no candidate the row is skipped, and with one
                        ' candidate it is used. With several, only non-cancelled ones are kept,
                        ' and if that still isn't exactly one, only those whose quantity equals
                        ' MENGE. Example: three matches, one cancelled, the other two with
                        ' quantity 10 and 20, MENGE 20 → the one with 20 is chosen. If all
                        ' candidates are cancelled, both filters end up empty and the row is
                        ' skipped with a log entry.
                        If ords.Count = 0 Then
                            LogManager.logComedSync(info_tag & debugPrependThis & "Katalognr. " & row("KATALOGNUMMER") & " / " & row("ARTIKEL") & " (" & row("ARTIKELTEXT") & ") -> Keine Bestellposition gefunden.", True, True, , True)
                            Continue For
                        ElseIf ords.Count = 1 Then
                            position = ords.First
                        Else
                            Dim ords_temp As List(Of OrdersPosition) = ords.FindAll(Function(x) x.cancellation = False)
                            If ords_temp.Count = 1 Then
                                position = ords_temp.First
                            Else
                                'Noch mehr als eine Position.. gleicher Katalogartikel öfter in der Bestellung vorhanden.
                                'Suche nach passender Stückzahl

                                Dim info As String = ""
                                Dim ords_temp1 As List(Of OrdersPosition) = ords_temp.FindAll(Function(x) x.quantity = CONST_Menge)
                                If ords_temp1.Count = 1 Then
                                    position = ords_temp1.First
                                    LogManager.logComedSync(debugPrependThis & " Mehrere Bestellpositionen zu Katalognr. " & row("KATALOGNUMMER") & " gefunden, aber nur eine mit passender Stückzahl ( " & CONST_Menge.ToString("N1") & "), diese wird verwendet. ", True, True, , False)
                                Else
                                    For Each p In ords_temp
                                        info &= Environment.NewLine & " - Position " & p.position & " (Menge " & p.amount.ToString("N1") & ", Stückzahl " & p.quantity.ToString("N1") & ")"
                                    Next
                                    LogManager.logComedSync(debugPrependThis & "Katalogn.r " & row("KATALOGNUMMER") & " / " & row("ARTIKEL") & " (" & row("ARTIKELTEXT") & ")(Stückzahl " & CONST_Menge.ToString("N1") & ") -> " & ords_temp1.Count & " Bestellpositionen gefunden, Zuordnung nicht möglich: " & info, True, True, , True)
                                    Continue For
                                End If
                            End If
                        End If

                        ' Guard for any path that leaves position unset.
                        If IsNothing(position) Then
                            LogManager.logDebug(debugPrependThis & " -> keine passende Position gefunden.", True)
                            Continue For
                        End If

                        ' A later row for the same position, even from another file, is logged and
                        ' ignored.
                        If posInserted.Contains(position.ordersPositionID) Then
                            LogManager.logComedSync(debugPrependThis & position.translatedFullDocumentName & " kommt mehrfach in der Rückstandsliste vor, es wird nur der erste Datensatz gespeichert. ", True, True, , True)
                            Continue For
                        End If

                        ' A quantity mismatch only produces a warning; the row is still stored.
                        If position.quantity <> CONST_Menge Then
                            LogManager.logComedSync("[WARNUNG] " & debugPrependThis & " Katalognr. " & row("KATALOGNUMMER") & " Co-Med Stückzahl (" & row("MENGE") & ") stimmt NICHT mit Dranolor Stückzahl (" & position.quantity.ToString("N1") & ") überein!", True, True, , True)
                        End If

                        '03.10.2022 per Mail: alle Werte in StückZahl
                        'Stückzahl berücksichtigen bei allen anderen Werten
                        Dim MENGE As Decimal = CONST_Menge / position.article.articleMed.shippingUnit
                        ' File values are piece counts and are divided by the article's
                        ' shippingUnit, e.g. MENGE 20 with shippingUnit 10 gives Amount 2; the
                        ' same applies to the picked, reserved and open quantities.
                        Dim kommissioniert As Decimal = CONST_kommissioniert / position.article.articleMed.shippingUnit
                        Dim reserviert As Decimal = CONST_reserviert / position.article.articleMed.shippingUnit
                        Dim offene_Menge As Decimal = CONST_offene_Menge / position.article.articleMed.shippingUnit

                        'Position gefunden, zeile zum einfügen in tabelle (Sql_commands) hinzufügen
                        Dim sql = " INSERT INTO [med].[OrderBacklog] (OrdersPositionID, Amount, DeliveredAmount, ReservedAmount, RemainingAmount, DeliveryDate, DeliveryWeek) VALUES " &
                            " ({0}, {1}, {2}, {3}, {4}, '{5:yyyy-MM-ddTHH:mm:ss.fff}', {6})" & Environment.NewLine
                        ' The Get...NullString helpers supply the SQL text for each value, which
                        ' String.Format places into the statement.
                        sql = String.Format(sql,
                                       position.ordersPositionID,
                                       GetDecimalNullString(MENGE),
                                       GetDecimalNullString(kommissioniert),
                                       GetDecimalNullString(reserviert),
                                       GetDecimalNullString(offene_Menge),
                                       GetDateNullString(CONST_Liefertermin),
                                       GetTextNullString(CONST_lieferKW, False)
                                       )
                        sqlCommands.Add(sql)
                        ' The position is recorded only after its INSERT is queued, so rows that
                        ' failed earlier in the loop do not block later rows for the same
                        ' position.
                        posInserted.Add(position.ordersPositionID)
                    Catch ex As Exception
                        ' The error goes to both the sync log, with row and file, and the error
                        ' log with the exception.
                        LogManager.logComedSync("Fehler in Zeile " & rowNr & " von Datei " & table.TableName & ":  " & ex.Message, True, True, , True)
                        LogManager.logError(ex, "Fehler in Zeile " & rowNr & " von Datei " & table.TableName, True)
                    End Try
                Next
            Next

            'Daten speichern (Liefernr. & vorbereitetes Verhältnis in Bestellposition
            If sqlCommands.Count > 1 Then
                ' Count - 1 leaves out the leading DELETE.
                waitScreen.updateProgressMinor("Speichere " & sqlCommands.Count - 1 & " Rückstandslisten-Datensätze.. ", 3, 4)
                ' DELETE and all INSERTs are handed over together, so the old backlog is cleared
                ' only in this run that also carries new rows.
                If ExecuteSQLCommands(sqlCommands, RootNameSpace) Then
                    LogManager.logComedSync("[INFO] Rückstandslisten: " & sqlCommands.Count - 1 & " Datensätze aus " & ds.Tables.Count & " Dateien verarbeitet.", True, True, True, isNightlyAutoSyncRunning)
                    LogManager.logComedSync(blank)
                    posInserted.Clear()

                    waitScreen.updateProgressMinor("Rückstandslisten erfolgreich gespeichert. ", 4, 4)

                    ' Each table name is the file name, so exactly the files that produced data
                    ' are archived.
                    For Each table As DataTable In ds.Tables
                        archiveFiles(modusInOut:=1, filePathOrName:=table.TableName)
                    Next

                    runSuccessfully = True
                Else
                    ' On a failed save the files are not archived, so they are read again on the
                    ' next run.
                    Throw New Exception("Rückstandsverarbeitung nicht erfolgreich, Fehler beim Speichern der Daten.")
                End If
            Else
                ' With only the DELETE queued no row matched; the DELETE is never executed, so the
                ' old backlog and the input files stay as they are.
                Throw New Exception("Rückstandsverarbeitung nicht erfolgreich, keine validen Daten in Rückstandsliste gefunden!")
            End If

        Catch ex As Exception
            ' Every failure ends here and is only logged; the method then returns False.
            LogManager.logError(ex, "Rückstandslisten verarbeiten fehlgeschlagen.", True)

        Finally

            ' The "sync finished" message is raised only for runs outside the nightly sync and
            ' outside the Aufrueck_Verarbeiten background thread.
            If currentBackgroundThreadType <> BackgroundThreadType.Aufrueck_Verarbeiten AndAlso Not isNightlyAutoSyncRunning Then LogManager.pleaseRaiseSyncFinishedDisplayMsgEvent(SYNC_TARGET, False)
            If Not IsNothing(_waitScreen) Then _waitScreen.closeWaitScreen()
            ' The sync log is written to its folder on every exit, including errors and the early
            ' returns.
            LogManager.flushSyncLogToFolder(SYNC_TARGET)
            ' Re-enables what was disabled at the start, on every exit path.
            toggleDisableStuffDuringAutoProcessing(False)
        End Try
        Return runSuccessfully
    End Function
#End Region

End Class
