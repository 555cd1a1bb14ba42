' Reads the supplier's dropshipment return file and matches each of its order rows to a stored
' purchase order. It then books the delivered quantities onto the order positions, their linked
' mandate positions, tracking numbers and outgoing stock rotations. The single method walks the
' "auftrag" table row by row and, for each order, the matching "position" rows. Every edit is
' opened as a nested edit under the order object and collected in one list, so the order and its
' mandates are saved or cancelled together. Orders are saved one at a time, so an exception stops
' the run but keeps orders saved before it. The return file is archived only when the loop
' finishes without an exception, and the Finally block cancels open edits and re-enables the
' interface.
Option Explicit On

Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Threading
Imports GarnoVel.ArchivingTools
Imports GarnoVel.DatabaseUpdater
Imports GarnoVel.PlausibilityChecks
Imports RBControl
Imports RBControl.Configs
Imports RBControl.DataAccess.LoadManager
Imports RBControl.Dictionary

Partial Public Class CoMedSync
    Inherits BaseSync

#Region "Aufrueck_D Verarbeitung"

    ''' <summary>
    ''' Returns -1 when no return file is present, 0 when the file lacks the "auftrag" or "position"
    ''' table, and otherwise the number of orders saved. When an exception is caught it returns
    ''' Nothing, because the Catch path ends without a Return. Problem rows are logged and skipped;
    ''' missing article data, a failed save, a cancelled prompt or unparsable numbers and dates
    ''' abort the whole run instead.
    ''' </summary>
    Private Function aufrueck_D_verarbeiten() As Integer?
        ' Incremented once per successfully saved order and returned as the result.
        Dim ordersBooked As Integer = 0
        ' Holds the order currently being booked plus every mandate touched by its positions. It
        ' is cleared after each order, so the Finally block only has to cancel the edits of the
        ' order in progress when an exception occurred.
        Dim objectsToSave As New List(Of BaseClassData)
        ' Upper bound passed to the first progress update only; the per-row updates use the row
        ' count instead.
        Const comedSyncSteps As Integer = 5
        ' Incremented at the start of each order row, so after an exception it names the 1-based
        ' row being processed in both error logs.
        Dim lineNumber As Integer = 0
        ' Remembers the user's answer to the "already modified today" prompt for the rest of this
        ' run. Nothing means not asked yet, True means skip all such orders, and False means book
        ' them anyway.
        Dim previouslyModifiedTodayPromptAnswer As Boolean? = Nothing
        LogManager.logComedSync(BLANK)
        LogManager.logComedSync("Aufrueck_D-Verarbeitung gestartet")
        ' Disabled here and re-enabled in the Finally block, so the interface is restored on every
        ' exit path, including exceptions and the early return.
        toggleDisableStuffDuringAutoProcessing(True)

        ' Before the return file is examined, an existing delivery-dates file is archived; Dir
        ' returns an empty string when the searched file does not exist.
        Try
            'Archivierung der Kundendateien im Sync-Ordner
            If Dir(localDownloadPath & transferFilenames(ShopFileType.OrderDeliveryDates),
                    vbNormal) <> "" Then archiveFiles(1, transferFilenames(ShopFileType.OrderDeliveryDates))

            'neue Bestellungen einspielen
            If Dir(localDownloadPath & transferFilenames(ShopFileType.OrderReturnDropshipment),
                vbNormal) = "" Then
                ' Without a return file nothing is booked; the night-mode flag is passed to the
                ' log call so the message is handled differently during the nightly automatic
                ' sync.
                LogManager.logComedSync("Keine aufrueck_D.xml zur Verarbeitung vorhanden.", , ,
                                        Not isNightlyAutoSyncRunning, isNightlyAutoSyncRunning)
                ' -1 tells the caller that no file existed, as distinct from 0, which means a file
                ' was read but no order was saved.
                Return -1
            Else
                ' Progress starts at 0 of the fixed step count before the dataset is loaded.
                waitScreen.updateProgressMinor("Aufrueck_D-Verarbeitung gestartet", 0, comedSyncSteps)
                ' The dataset is expected to contain an "auftrag" table with one row per order and
                ' a "position" table with one row per delivered position.
                Dim comedOrderDropDS As DataSet = getShopDataset(ShopFileType.OrderReturnDropshipment, False)

                ' If the dataset is missing or lacks either table, the loop is skipped, the file
                ' stays unarchived and the method returns 0.
                If Not IsNothing(comedOrderDropDS) AndAlso comedOrderDropDS.Tables.Count > 0 _
                AndAlso comedOrderDropDS.Tables.Contains("auftrag") AndAlso comedOrderDropDS.Tables.Contains("position") Then

                    ' Positions are joined to orders by "kundenbestellnr" and matched to order
                    ' positions by "posnr", so both columns are required. A missing column throws,
                    ' which the Catch logs, and the run ends with Nothing.
                    If Not comedOrderDropDS.Tables("position").Columns.Contains("kundenbestellnr") OrElse
                            Not comedOrderDropDS.Tables("position").Columns.Contains("posnr") Then
                        Throw New Exception(
                            "Kann Aufrueck_D nicht verarbeiten, Spalten sind nicht valide (kundenbestellnr oder posnr fehlen).")
                    End If

                    ' Used as the denominator of the progress bar and of the "[row|total]" log
                    ' prefix.
                    Dim comedOrdersToPosCount As Integer = comedOrderDropDS.Tables("auftrag").Rows.Count
                    ' Filled below with the IDs of orders saved in this run; clearing it first
                    ' keeps IDs from an earlier run out of the list.
                    lastBookedOrderIDs.Clear()

                    'Bestellzeile bearbeiten
                    For Each comedOrderRow As DataRow In comedOrderDropDS.Tables("auftrag").Rows
                        ' The progress is updated with the count before the increment, so the
                        ' first order shows 0 of N.
                        waitScreen.updateProgressMinor($"Prüfe Co-Med Auftrag {comedOrderRow.Item("kundenbestellnr")} ..",
                            lineNumber, comedOrdersToPosCount)
                        lineNumber += 1
                        ' For the third of ten rows the prefix is "[3|10] ".
                        Dim lineLogPrefix As String = $"[{lineNumber}|{comedOrdersToPosCount}] "

                        'Positionen innerhalb der Bestellnummer ermitteln
                        Dim comedOrderPos() As DataRow = comedOrderDropDS.Tables("position").Select(
                            $"kundenbestellnr = '{comedOrderRow.Item("kundenbestellnr").ToString.Replace("'", "''")}'")

                        ' The positions were picked with a DataTable filter expression in which
                        ' single quotes are doubled, so an order number O'1 becomes the literal
                        ' 'O''1'. An order without positions is only logged. It still passes the
                        ' checks, its position loop does nothing, and the unmodified order is
                        ' cancelled further down.
                        If comedOrderPos.Count = 0 Then
                            LogManager.logComedSync(
                                $"Keine Positionen zu Auftrag {comedOrderRow.Item("kundenbestellnr")} gefunden!", , , , True)
                        End If

                        ' Working copy of the order number; log messages still use the original
                        ' cell value.
                        Dim comedOrderNo As String = comedOrderRow.Item("kundenbestellnr")

                        ' The check and the removal are case-insensitive and remove every
                        ' occurrence, so "KN62830" becomes "62830", which then serves as the order
                        ' ID.
                        If comedOrderNo.ToLower.Contains("kn") Then
                            'e.g. KN62830
                            LogManager.logComedSync(
                                $"{lineLogPrefix}Co-Med Auftrag in Zeile {lineNumber} hat keine numerische Kundenbestellnr: {comedOrderNo} entferne Suffix 'kn'")
                            comedOrderNo = comedOrderNo.ToLower.Replace("kn", "")
                        End If

                        ' Only numeric values can be used as the order ID for the lookup below;
                        ' anything else is logged and the row is skipped.
                        If Not IsNumeric(comedOrderNo) Then
                            LogManager.logComedSync(
                                $"Co-Med Auftrag in Zeile {lineNumber} hat keine numerische Kundenbestellnr: {comedOrderRow.Item("kundenbestellnr")} und kann NICHT zugebucht werden!", , , , True)
                            Continue For
                        Else
                            ' Collects number, article and delivered amount of each position into
                            ' one text, used only in the log messages of the skip checks below.
                            Dim comedPos As String = ""

                            For Each PosAttRow As DataRow In comedOrderPos
                                comedPos &= PosAttRow.Item("posnr") & " Artikelnr. " & PosAttRow.Item("artikelnr") &
                                            " - geliefert: " & PosAttRow.Item("menge_geliefert")
                            Next

                            ' Loads the purchase order whose ID is the cleaned order number,
                            ' reading from the shop data source with read-committed isolation.
                            Dim bestellung As Orders =
                                    CType(ObjectCreationManager.getObjectByID(Integer.Parse(comedOrderNo), GetType(Orders),
                                                                              RootNameSpace,
                                                                              ObjectCreationManager.LoadSource.ShopData,
                                                                              IsolationLevel.ReadCommitted), Orders)

                            ' An unknown order ID is written to both the error log and the sync
                            ' log before the row is skipped.
                            If IsNothing(bestellung) Then
                                LogManager.logError(Nothing,
                                    $"Bestellung  zu Co-Med Auftrag {comedOrderNo} in Zeile {lineNumber} existiert nicht!")
                                LogManager.logComedSync(
                                    $"Bestellung  zu Co-Med Auftrag {comedOrderNo} in Zeile {lineNumber} existiert nicht!", , , , True)
                                Continue For
                            End If

                            '########## CHECK SYSTEMS ##########

                            If Not bestellung.transmitted AndAlso Not SYNC_TEST_MODE Then
                                ' Unless the sync runs in test mode, only transmitted orders are
                                ' accepted; the delivery customer from the file is logged to help
                                ' locate the row.
                                LogManager.logComedSync(bestellung.translatedDocumentName &
                                                        " wurde nie an Co-Med übertragen und sollte nicht in der Rückübertragung vorkommen! Bestellung wird übersprungen." &
                                                        Environment.NewLine & "Der in der Rückübertagung angegebene Lieferkunde ist: " & comedOrderRow("lieferkunde"), , , , True)
                                Continue For
                            End If

                            ' Only dropshipment orders are expected in this file; any other order
                            ' is skipped.
                            If Not bestellung.dropShipment Then
                                LogManager.logComedSync(bestellung.translatedDocumentName &
                                                        " ist keine Direktlieferung und sollte daher nicht in der Rückübertragung vorkommen!" &
                                                        Environment.NewLine & "Der in der Rückübertagung angegebene Lieferkunde ist: " & comedOrderRow("lieferkunde"), , , , True)
                                Continue For
                            End If

                            ' A fully delivered order is not touched again, which also keeps a
                            ' repeated import from booking it twice.
                            If bestellung.deliveryComplete Then
                                LogManager.logComedSync(
                                    $"{bestellung.translatedDocumentName} wurde bereits komplett geliefert, überspringe die Bestellung (betrifft Pos. {comedPos}).", , , , True)
                                Continue For
                            End If

                            '########## END CHECK SYSTEMS ##########

                            If Not Object.Equals(bestellung.deliveryCustomerID.ToString, comedOrderRow.Item("lieferkunde")) AndAlso
                                    Not String.IsNullOrEmpty(comedOrderRow.Item("lieferkunde")) Then
                                ' The order's delivery customer ID, as text, must equal the file's
                                ' "lieferkunde" value. The check is skipped when that value is
                                ' empty; otherwise a mismatch skips the order.
                                LogManager.logComedSync(
                                    bestellung.translatedDocumentName & ": Lieferkunde in Bestellung (" &
                                    bestellung.deliveryCustomerID &
                                    ") entspricht nicht dem Lieferkunden in der Rückübertagung: " &
                                    bestellung.deliveryCustomerID & " und " & comedOrderRow.Item("lieferkunde") &
                                    ". Kann Bestellung nicht zubuchen.", , , , True)
                                Continue For
                            End If

                            'Aufträge zur Bestellung ermitteln
                            If bestellung.mandateList.Count = 0 Then
                                ' Booking works through the mandates linked to the order, so an
                                ' order without any is skipped.
                                LogManager.logComedSync(
                                    $"{bestellung.translatedDocumentName} hat keine verknüpften Aufträge und kann daher nicht automatisch zugebucht werden (betrifft Pos. {comedPos}).", , , , True)
                                Continue For
                            End If

                            'Check if the order was modified today already and prompt user if they want to continue booking
                            'those orders (or if it is probably a redelivery of an already synced order)
                            If bestellung.modifyTime >= Date.Today Then
                                'User was not asked yet, prompt to ask
                                If Not previouslyModifiedTodayPromptAnswer.HasValue Then
                                    ' An order modified today may already have been booked by an
                                    ' earlier import of the same file. The message names the last
                                    ' editor, or "[Unbekannt]" when none is set, and the time of
                                    ' the change.
                                    Dim modMessage As String = $"{bestellung.translatedDocumentName} wurde heute bereits von {If(Not IsNothing(bestellung.modifiedBy), bestellung.modifiedBy.abbreviatedName, "[Unbekannt]")} um {bestellung.modifyTime.ToString("HH:mm")} Uhr geändert. "

                                    ' In the nightly run no prompt is shown and no answer is
                                    ' stored, so every order modified today is skipped with only a
                                    ' debug entry.
                                    If isNightlyAutoSyncRunning Then
                                        LogManager.logDebug(modMessage & " [Nachtmodus -> Bestellung automatisch übersprungen]")
                                        Continue For
                                    Else
                                        LogManager.logComedSync(modMessage & " Benutzerfrage, ob alle solche Bestellungen trotzdem zugebucht werden sollen.")
                                        ' Asked at most once per run; the stored answer then
                                        ' applies to every later order modified today.
                                        Select Case MessageBox.Show("ERNEUTE AUFRUECK.XML EINSPIELUNG?" & Environment.NewLine & modMessage &
                                                                        "Handelt es sich um eine erneute Einspielung dann klicken Sie [JA], um alle heute geänderten Bestellungen nicht einzuspielen, um eine doppelte Zubuchen zu verhindern." & Environment.NewLine &
                                                                        "Ja = Alle heute geänderten Bestellungen überspringen." & Environment.NewLine &
                                                                        "Nein = Auch heute geänderten Bestellungen einspielen.",
                                                                        "Heute geänderte Bestellung gefunden / Erneute Einspielung?",
                                                      MessageBoxButton.YesNoCancel)
                                            ' Yes skips this order as well as every later one
                                            ' modified today.
                                            Case MessageBoxResult.Yes
                                                previouslyModifiedTodayPromptAnswer = True
                                                LogManager.logComedSync(
                                                    "Heute geänderte Bestellungen werden übersprungen.")
                                                Continue For
                                            ' No lets this order fall through to the booking code,
                                            ' and later such orders are booked too.
                                            Case MessageBoxResult.No
                                                previouslyModifiedTodayPromptAnswer = False
                                                LogManager.logComedSync(
                                                    "Heute geänderte Bestellungen werden nicht übersprungen.")
                                            ' Cancel throws, so the Catch logs the abort, the
                                            ' Finally cancels open edits and the file is not
                                            ' archived. Orders saved earlier in the run stay
                                            ' saved.
                                            Case MessageBoxResult.Cancel
                                                Throw New Exception(
                                                    "Benutzer hat Aufrueck_D einspielen abgebrochen.")
                                        End Select
                                    End If
                                Else
                                    'User had been asked before, respect previous answer
                                    If previouslyModifiedTodayPromptAnswer Then
                                        ' With True stored, the order is skipped; with False, it
                                        ' is logged and booked.
                                        LogManager.logComedSync(
                                            bestellung.translatedDocumentName & " wurde heute bereits geändert, Benutzer hat 'Überspringen' für alle heutige geänderten Bestellungen gewählt, Bestellung wurde nicht zugebucht.")
                                        Continue For
                                    ElseIf Not previouslyModifiedTodayPromptAnswer Then
                                        LogManager.logComedSync(
                                            bestellung.translatedDocumentName & " wurde heute bereits geändert, Benutzer hat 'Trotzdem Zubuchen' für alle heutige geänderten Bestellungen gewählt.")
                                    End If
                                End If
                            End If

                            'Lookup dictionary entry for field 'spediteur_txt'
                            Dim comedSpediteurDictionary As RBControl.Dictionary = Nothing

                            ' When the column exists, the carrier text is looked up among the
                            ' delivery-service dictionary entries by value. The entry found or
                            ' created here is attached to every stock rotation written for this
                            ' order.
                            If comedOrderRow.Table.Columns.Contains("spediteur_txt") Then
                                comedSpediteurDictionary = SystemOptionsManager.DeliveryServiceList.Find(
                                        Function(entry) entry.value = comedOrderRow.Item("spediteur_txt"))

                                ' A missing entry is created only for a non-empty carrier text. An
                                ' empty text leaves the dictionary Nothing, so the stock rotations
                                ' get no delivery service.
                                If IsNothing(comedSpediteurDictionary) _
                                        AndAlso Not String.IsNullOrEmpty(comedOrderRow.Item("spediteur_txt")) Then
                                    LogManager.logDebug(
                                        $"DeliveryService dictionary entry named '{comedOrderRow.Item("spediteur_txt")}' does not exist yet, creating a new dictionary entry.")

                                    ' The new entry is put under a nested edit of itself and
                                    ' filled before it is added to the shared list.
                                    comedSpediteurDictionary = New RBControl.Dictionary() With
                                        {
                                        .RootNameSpace = WiwamedNGConfig.RootNameSpace,
                                        .dictionaryName = order_extrafield_DeliveryService
                                    }
                                    comedSpediteurDictionary.BeginNestedEdit(comedSpediteurDictionary, , True)
                                    comedSpediteurDictionary.value = comedOrderRow.Item("spediteur_txt")
                                    ' When the carrier text contains that carrier's name in any
                                    ' letter case, the description is reduced to the name;
                                    ' otherwise it repeats the text.
                                    comedSpediteurDictionary.description = If(
                                        comedOrderRow.Item("spediteur_txt").ToString.ToUpper.Contains("GLS"), "GLS",
                                        comedOrderRow.Item("spediteur_txt"))

                                    ' Adding the entry to the shared list lets later rows in this
                                    ' run with the same text find it instead of creating a
                                    ' duplicate.
                                    SystemOptionsManager.DeliveryServiceList.Add(comedSpediteurDictionary)
                                End If
                            End If

                            ' Logs the order with the number of linked mandates, choosing the
                            ' singular or plural word.
                            LogManager.logComedSync(
                                lineLogPrefix & " Bearbeite " &
                                bestellung.translatedDocumentName &
                                "(" & bestellung.mandateList.Count &
                                If(bestellung.mandateList.Count = 1, " Auftrag", " Aufträge") & " verknüpft) ..")
                            waitScreen.updateProgressMinor($"Bearbeite {bestellung.translatedDocumentName} (" &
                                                           bestellung.mandateList.Count &
                                                           If(bestellung.mandateList.Count = 1, " Auftrag", " Aufträge") &
                                                           " verknüpft) ..", lineNumber, comedOrdersToPosCount)
                            ' The order becomes the first entry of the list that is saved or
                            ' cancelled as a unit at the end of this order.
                            objectsToSave.Add(bestellung)
                            ' Every later BeginNestedEdit passes this order as parent, so its edit
                            ' scope covers positions, mandates, mandate positions and new stock
                            ' rotations.
                            bestellung.BeginNestedEdit(bestellung)

                            'add position attributes for all positions
                            For Each PosAttRow As DataRow In comedOrderPos
                                ' Short description of the file row (article, delivered amount and
                                ' lot number when present), used in log messages.
                                Dim posAttRows As String = "(" & PosAttRow.Item("artikelnr") & ", geliefert: " &
                                                           PosAttRow.Item("menge_geliefert") &
                                                           If(Not String.IsNullOrEmpty(PosAttRow.Item("charge")),
                                                               " Chargennr.: " & " " & PosAttRow.Item("charge"), "") &
                                                           ")"

                                'cancellated position — search without referenz-no, there can be multiple stornos for one article
                                If PosAttRow.Item("posnr") = PosAttRow.Item("referenznr") AndAlso
                                        bestellung.containsCancellatedPosition Then
                                    'search order positions
                                    Dim count As Integer =
                                            bestellung.ordersPositions.FindAll(
                                                Function(pos As OrdersPosition) pos.orderArticleNo =
                                                       PosAttRow.Item("artikelnr")).Count()

                                    ' A row whose "posnr" equals its "referenznr" in an order with
                                    ' cancelled positions is later matched by article number.
                                    ' Exactly one order position with that article must therefore
                                    ' exist; zero or two matches make automatic booking
                                    ' impossible.
                                    If count > 1 Or count = 0 Then
                                        LogManager.logComedSync(bestellung.translatedDocumentName &
                                                                $" aus dem alten System enthält eine stornierte Position aber mehrere passende Position zu {PosAttRow.Item("artikelnr")}{Environment.NewLine}Automatische Zubuchung nicht möglich. Bestellung bitte von Hand zubuchen.", , , , True)
                                        ' Cancelling the order's edit and leaving the position
                                        ' loop abandons every position of this order, including
                                        ' those already booked. With the order out of edit mode,
                                        ' the check below discards the list without saving.
                                        bestellung.CancelEdit(bestellung)
                                        'Jump to the next document
                                        Exit For
                                    End If
                                End If

                                ' A position number above the order's position count is only
                                ' logged. The loop over order positions still runs, but nothing is
                                ' booked unless the match test succeeds.
                                If PosAttRow.Item("posnr") > bestellung.ordersPositions.Count Then
                                    LogManager.logComedSync(bestellung.translatedDocumentName & ", Position " &
                                                            PosAttRow.Item("posnr") &
                                                            " aus Aufrueck_D: Rückübertragung hat mehr Positionen als die Bestellung, Position kann nicht zugebucht werden " &
                                                            posAttRows & ".", , , , True)
                                ElseIf PosAttRow.Item("referenznr").ToString() = "" AndAlso
                                        PosAttRow.Item("posnr") <> "" Then
                                    'There are cases in which comed is calling the customer for some additional information — with enough information the order is almost always be finished
                                    'but comed cannot send us the ID of the withstanding order position for every existing mandateGroup yet (without WIWAMed order). So this ID must be added later.

                                    'The article no is not yet changed if the customer changes articles at this point, so no extra check is needed (at the moment).
                                    Dim matchingArticleOrdersPositions As New List(Of OrdersPosition)

                                    ' The file row has no reference ID, so order positions with
                                    ' the same article number are collected to infer it; the
                                    ' comparison ignores letter case.
                                    For Each checkOrdersPos As OrdersPosition In bestellung.ordersPositions
                                        If checkOrdersPos.orderArticleNo.ToLower.Equals(PosAttRow.Item(
                                                "artikelnr").ToString.ToLower) Then matchingArticleOrdersPositions.Add(
                                            checkOrdersPos)
                                    Next

                                    ' With exactly one match, its ID is written into the row's
                                    ' "referenznr", so the match test below finds the position by
                                    ' ID.
                                    If matchingArticleOrdersPositions.Count = 1 Then
                                        PosAttRow.Item("referenznr") = matchingArticleOrdersPositions.First.
                                            ordersPositionID.ToString
                                        LogManager.logComedSync(bestellung.translatedDocumentName &
                                                            ", Position " & PosAttRow.Item("posnr") &
                                                            " aus Aufrueck_D: ID fehlt (vermutlich telefonisch ergänzt) -> ID wurde automatisch ermittelt " &
                                                            posAttRows & ".", , , , True)
                                        LogManager.logDebug(bestellung.translatedDocumentName & ", Position " &
                                                            PosAttRow.Item("posnr") & ": Set OrdersPositionID  -> " &
                                                            PosAttRow.Item("referenznr"))
                                    ElseIf matchingArticleOrdersPositions.Count > 1 Then
                                        ' With several matches, cancelled positions are dropped,
                                        ' and the remaining one is used if only one is left. For
                                        ' example, with two positions of an article where one is
                                        ' cancelled, the other is taken.
                                        Dim nonStornoPositions As List(Of OrdersPosition) =
                                                matchingArticleOrdersPositions.FindAll(Function(pos As OrdersPosition) Not pos.cancellation).
                                                ToList
                                        If nonStornoPositions.Count = 1 Then
                                            PosAttRow.Item("referenznr") = nonStornoPositions.First.ordersPositionID.ToString
                                            LogManager.logComedSync(bestellung.translatedDocumentName & ", Position " &
                                                            PosAttRow.Item("posnr") &
                                                            " aus Aufrueck_D: ID fehlt (vermutlich telefonisch ergänzt) -> mehrere passende Positionen, nur eine Position nicht storniert. ID wurde automatisch ermittelt " &
                                                            posAttRows & ".", , , , True)
                                            LogManager.logDebug(bestellung.translatedDocumentName & ", Position " &
                                                            PosAttRow.Item("posnr") & ": Set OrdersPositionID  -> " &
                                                            PosAttRow.Item("referenznr"))
                                        Else
                                            ' No unique non-cancelled position exists, so the row
                                            ' keeps its empty reference and is only logged.
                                            LogManager.logDebug(bestellung.translatedDocumentName & ", Position " &
                                                            PosAttRow.Item("posnr") & ": Set OrdersPositionID  -> " &
                                                            matchingArticleOrdersPositions.First.ordersPositionID.ToString)
                                            LogManager.logComedSync(bestellung.translatedDocumentName & ", Position " &
                                        PosAttRow.Item("posnr") & " aus Aufrueck_D: Die Position hat keine ID (vermutlich telefonisch ergänzt) und kann NICHT automatisch zugebucht werden da " & matchingArticleOrdersPositions.Count & " Positionen auf diese Artikelnr. passen " & posAttRows & ".", , , , True)
                                        End If
                                    End If

                                    ' Still empty after the inference, so no match rule based on
                                    ' the ID can apply to this row.
                                    If String.IsNullOrEmpty(PosAttRow.Item("referenznr")) Then
                                        LogManager.logComedSync(bestellung.translatedDocumentName & ", Position " &
                                        PosAttRow.Item("posnr") & " aus Aufrueck_D: Die Position hat keine ID (vermutlich telefonisch ergänzt) und kann NICHT automatisch zugebucht werden." &
                                        posAttRows & ".", , , , True)
                                    End If
                                ElseIf PosAttRow.Item("posnr") > bestellung.ordersPositions.Count Then
                                    LogManager.logComedSync(bestellung.translatedDocumentName & ", Position " &
                                                            PosAttRow.Item("posnr") &
                                                            " aus Aufrueck_D: Rückübertragung hat mehr Positionen als die Bestellung, Zubuchen nicht möglich " &
                                                            posAttRows & ".", , , , True)
                                End If

                                ' An order position is booked from this row only when one of three
                                ' rules holds. In an order without cancelled positions, "posnr"
                                ' equals "referenznr" and the position number. When "posnr"
                                ' differs from "referenznr", the position ID equals "referenznr".
                                ' In an order with cancelled positions, "posnr" equals
                                ' "referenznr" and the article numbers are equal. Every other
                                ' position is skipped for this row.
                                For Each orderPos As OrdersPosition In bestellung.ordersPositions
                                    'Update OrdersPositions with Co-Med equivalents
                                    If Not ((Not bestellung.containsCancellatedPosition AndAlso
                                            PosAttRow.Item("posnr") = PosAttRow.Item("referenznr") AndAlso
                                            orderPos.position.ToString = PosAttRow.Item("posnr")) OrElse
                                            (PosAttRow.Item("posnr") <> PosAttRow.Item("referenznr") AndAlso
                                            orderPos.ordersPositionID.ToString = PosAttRow.Item("referenznr")) OrElse
                                            (bestellung.containsCancellatedPosition AndAlso
                                            PosAttRow.Item("posnr") = PosAttRow.Item("referenznr") AndAlso
                                            orderPos.orderArticleNo = PosAttRow.Item("artikelnr"))) Then Continue For

                                    'cancellated positions from the old system can be missing their position number
                                    'and the article no might differ from the original one because it was swapped
                                    If PosAttRow.Item("referenznr").ToString.Length < 4 Then
                                        ' For reference values shorter than four characters, the
                                        ' file's article number must match the position's order
                                        ' article number or that of its article properties; the
                                        ' comparison ignores letter case. Otherwise the position
                                        ' is treated as a mismatch.
                                        If Not PosAttRow.Item("artikelnr").ToString.ToLower =
                                                orderPos.orderArticleNo.ToLower AndAlso (IsNothing(orderPos.articleProp) OrElse Not PosAttRow.Item("artikelnr").ToString.ToLower = orderPos.articleProp.orderArticleNo.ToLower) Then
                                            Dim articleMismatchText As String = bestellung.translatedDocumentName &
                                                                    " aus dem alten System enthält stornierte Positionen. Position " &
                                                                    orderPos.position & "|" & bestellung.ordersPositions.Count &
                                                                    ": Die Aufrueck_D Artikelbestellnr. " &
                                                                    PosAttRow.Item("artikelnr") & " stimmt nicht mit der Bestellposition überein: " &
                                                                    orderPos.orderArticleNo & " (menge_geliefert: " &
                                                                    PosAttRow.Item("menge_geliefert") &
                                                                    ", Verpackungseinheit unbekannt). "
                                            ' At night a mismatching position is skipped without
                                            ' asking; in the day run the user decides for each
                                            ' position.
                                            If (isNightlyAutoSyncRunning) Then
                                                LogManager.logComedSync(articleMismatchText & " [Nachtmodus -> Position automatisch übersprungen].", , , , True)
                                                Continue For
                                            Else
                                                LogManager.logDebug("Messagebox:" & articleMismatchText & "Trotzdem zubuchen?")
                                                'Ask if unknown
                                                If MessageBoxResult.No = MessageBox.Show(
                                                        articleMismatchText & "Position trotzdem zubuchen?",
                                                        "Artikel-Bestellnr. nicht passend.", MessageBoxButton.YesNo) Then
                                                    LogManager.logComedSync(articleMismatchText & "Position wurde übersprungen.", , , , True)
                                                    Continue For
                                                Else
                                                    LogManager.logComedSync(articleMismatchText & "Position wurde trotzdem zugebucht.", , , , True)
                                                End If
                                            End If
                                        End If

                                        'Look for missing position attributes in orderPositions (e.g. posnr)
                                        If orderPos.ordersPositionID.ToString <> PosAttRow.Item("referenznr") Then
                                            'Only for cancellated positions from the old system it is no problem if the positions numbers do not match
                                            If PosAttRow.Item("posnr") <> orderPos.position Then
                                                ' The position was matched without its ID. A
                                                ' differing position number goes to the sync log, an
                                                ' equal one only to the debug log.
                                                LogManager.logComedSync(
                                                    "" & bestellung.translatedDocumentName &
                                                    " aus dem alten System enthält stornierte Positionen, die Positionsnummern sind abweichend. Position " &
                                                    orderPos.position & "|" &
                                                    bestellung.ordersPositions.Count & ". (Co-Med Posnr." &
                                                    PosAttRow.Item("posnr").ToString & ") ermittelt aus Artikel-Bestellnr. " &
                                                    PosAttRow.Item("artikelnr"), , ,
                                                    False)
                                            Else
                                                LogManager.logDebug(
                                                    "" & bestellung.translatedDocumentName &
                                                    " aus dem alten System enthält stornierte Positionen. Position " &
                                                    orderPos.position & "|" &
                                                    bestellung.ordersPositions.Count & " (Co-Med Posnr." &
                                                    PosAttRow.Item("posnr").ToString & ") ermittelt aus Artikel-Bestellnr. " &
                                                    PosAttRow.Item("artikelnr"))
                                            End If
                                        End If
                                    End If

                                    '[BESTELLUNG]
                                    '  - 140000KN [ 1| 3] 
                                    Dim positionText As String = "  - [" & bestellung.translatedDocumentName &
                                                                 "][" &
                                                                 orderPos.position & "|" &
                                                                 bestellung.ordersPositions.Count & "] "

                                    'Artikel identifizieren
                                    Dim posText As String = "(Artikelbestell-Nr. " & PosAttRow.Item("artikelnr") &
                                                            ", " &
                                                            "Geliefert: " & PosAttRow.Item("menge_geliefert") &
                                                            ", Position " &
                                                            orderPos.position &
                                                            ", Positions-ID " &
                                                            orderPos.ordersPositionID &
                                                            If(IsNothing(orderPos.articleProp), "",
                                                            ", Verpackungseinheit: " &
                                                             orderPos.articleProp.articleMed.shippingUnit) & ")"


                                    ' Positions that are cancelled in the order or already fully
                                    ' delivered are never booked, even when the file reports a
                                    ' delivery for them.
                                    If orderPos.cancellation Then
                                        LogManager.logComedSync(
                                            $"{positionText} -  (Zeile {lineNumber})  - Bestellposition-ID {orderPos.ordersPositionID} wurde in der Wiwamed storniert und wird daher nicht zugebucht. {posText}", , , , True)
                                        Continue For
                                    ElseIf orderPos.deliveryComplete Then
                                        LogManager.logComedSync(positionText & " ist bereits vollständig geliefert. ")
                                        Continue For
                                    End If

                                    ' The shipping unit used in the quantity conversion below
                                    ' comes from the article data, so without it the whole run is
                                    ' aborted.
                                    If IsNothing(orderPos.article(True).articleMed) Then
                                        Throw New Exception(positionText & " Position " &
                                                            orderPos.position & ":  articleMed does not exist for this position.")
                                    End If

                                    ' From here on every check refers to this single order
                                    ' position matched by the current file row.
                                    LogManager.logComedSync(
                                        $"{positionText} Bearbeite Bestellposition {orderPos.position} ({orderPos.ID}) ..")

                                    'Additional article check (when article number does not match)
                                    If Not orderPos.orderArticleNo.Trim = PosAttRow.Item("artikelnr").ToString.Trim Then
                                        ' The supplier delivered a different article number than
                                        ' the one ordered. The swap is recorded only when the
                                        ' article has an external ID, and the position is booked
                                        ' either way.
                                        If orderPos.article(True).externalArticleID.HasValue Then
                                            'Artikeltausch bei Bestellits registrieren

                                            LogManager.logDebug(
                                                $"{positionText}: Merke Artikeltausch vor: {orderPos.orderArticleNo} -> {PosAttRow.Item("artikelnr")}")
                                            LogManager.logComedSync(
                                                info_tag & positionText & " -  " &
                                                orderPos.translatedDocumentName &
                                                ": Artikelbestellnr. '" &
                                                orderPos.orderArticleNo & "' wurde von Co-Med getauscht zu '" &
                                                PosAttRow.Item("artikelnr") & "' (Position wird trotzdem zugebucht)" & If(
                                                    Not String.IsNullOrEmpty(PosAttRow.Item("charge")),
                                                    " Chargennr.: " & " " &
                                                    PosAttRow.Item("charge"), ""), , , , True)
                                            ' When recording the swap fails, the night run aborts
                                            ' at once. The day run asks: OK continues booking,
                                            ' Cancel throws and aborts the run.
                                            If Not addArticleTauschEntry(
                                                    CStr(orderPos.orderArticleNo),
                                                    CStr(PosAttRow.Item("artikelnr"))) Then
                                                Dim tauschEintragFehlerMeldung As String =
                                                    positionText &
                                                    $": Eintrag für Artikeltausch ( von {orderPos.orderArticleNo} zu {PosAttRow.Item("artikelnr")}) nicht erfolgreich."
                                                LogManager.logComedSync(tauschEintragFehlerMeldung, , ,
                                                                                    False, True)

                                                If isNightlyAutoSyncRunning OrElse MessageBoxResult.Cancel = MessageBox.Show(
                                                                tauschEintragFehlerMeldung &
                                                                " Trotzdem fortfahren?",
                                                                "Fehler in Artikeltausch.",
                                                                MessageBoxButton.OKCancel) Then
                                                    Throw New Exception("Failed to add ArticleReplacement table entry for article swapped in order " & positionText & " from " & orderPos.orderArticleNo & " to " & PosAttRow.Item("artikelnr"))
                                                End If
                                            End If
                                        End If
                                    End If

                                    'Aufrueck_D Artikelmengen
                                    Dim angeforderteMenge As Integer =
                                            Integer.Parse(PosAttRow.Item("auftragsmenge"))
                                    ' The file's quantities are piece counts; Integer.Parse throws
                                    ' on non-numeric text, which aborts the run.
                                    Dim gelieferteMenge As Integer = Integer.Parse(PosAttRow.Item("menge_geliefert"))
                                    Dim stornierteMenge As Integer = Integer.Parse(PosAttRow.Item("menge_storniert"))

                                    'Angeforderte Menge in Anzahl an abgegebener Einheit auf dem Aufrueck
                                    Dim angeforderteKartonZähler As Integer =
                                            Convert.ToInt32(
                                                angeforderteMenge / orderPos.article(True).articleMed.shippingUnit)
                                    ' Pieces are converted to shipping units by dividing by the
                                    ' article's shipping unit and rounding to the nearest integer,
                                    ' with halves rounded to even. With a unit of 10, 20 ordered
                                    ' pieces give 2, and 15 delivered give 2, 25 give 2 and 5 give
                                    ' 0.
                                    Dim gelieferteKartonZähler As Integer =
                                            CInt(gelieferteMenge / orderPos.article(True).articleMed.shippingUnit)
                                    Dim stornierteKartonZähler As Integer =
                                            CInt(stornierteMenge / orderPos.article(True).articleMed.shippingUnit)

                                    ' Booking needs a single linked mandate position. When none is
                                    ' returned, the position is skipped and the number of linked
                                    ' mandate positions is logged.
                                    If IsNothing(orderPos.mandatePosition) Then
                                        LogManager.logComedSync(
                                            positionText & " Position " &
                                            orderPos.position &
                                            " hat " & orderPos.mandatePositionList.Count &
                                            " Auftragspositionen verknüpft und kann daher nicht automatisch zugebucht werden." & Environment.NewLine & "" &
                                            posText, , , False, True)
                                        Continue For
                                    ElseIf Not IsNothing(orderPos.mandatePosition) AndAlso IsNothing(orderPos.mandatePosition.mandate) Then
                                        LogManager.logError(Nothing, positionText & " -  mandatePosition.mandate is nothing.", True, False)
                                        LogManager.logComedSync(
                                            positionText & " Position " &
                                            orderPos.position & " -  mandatePosition.mandate is nothing.", , , False, True)
                                        Continue For
                                    ElseIf gelieferteKartonZähler <= 0 Then
                                        ' A delivery that rounds to zero units, such as 5 pieces
                                        ' with a shipping unit of 10, is skipped because nothing
                                        ' could be booked.
                                        LogManager.logComedSync(
                                            positionText & " Position " &
                                            orderPos.position &
                                            ": Co-Med gelieferte Menge ist 0 (Vermutlich Abgabeeinheit: " &
                                            orderPos.article(True).articleMed.shippingUnit & " falsch), überspringe die Position." & Environment.NewLine & "" &
                                            posText, , , False, True)
                                        Continue For
                                    ElseIf gelieferteKartonZähler > 0 Then
                                        If gelieferteKartonZähler < 0 Then
                                            Throw New Exception(
                                                positionText & ": Co-Med delivered amount cannot be " &
                                                CStr(gelieferteKartonZähler) & " (Abgabeeinheit: " &
                                                orderPos.article(True).articleMed.shippingUnit &
                                                ")" & Environment.NewLine & "" &
                                                posText)
                                        End If

                                        ' Fewer pieces than one shipping unit are skipped here,
                                        ' for example 8 pieces against a unit of 10, even though
                                        ' 8/10 rounds up to 1 unit.
                                        If gelieferteMenge <
                                           orderPos.article(True).articleMed.shippingUnit Then
                                            LogManager.logComedSync(
                                                positionText & ": Co-Med gelieferte Menge (Stückzahl) ist " &
                                                gelieferteMenge &
                                                " und somit kleiner als die Comed Abgabeeinheit: " &
                                                orderPos.article(True).articleMed.shippingUnit &
                                                " - Position kann nicht zugebucht werden." & Environment.NewLine & "" &
                                                posText, , , False, True)
                                            Continue For
                                        ElseIf gelieferteKartonZähler > orderPos.amount Then
                                            ' More delivered units than the position's amount are
                                            ' rejected. The next branch also rejects an ordered
                                            ' piece count from the file that differs from the
                                            ' position's quantity.
                                            LogManager.logComedSync(
                                                positionText & ": Menge in Bestellung ist " &
                                                orderPos.amount &
                                                ", die gelieferte Menge von Co-Med ist jedoch " &
                                                CStr(gelieferteKartonZähler) & " (Abgabeeinheit:  " &
                                                orderPos.article(True).articleMed.shippingUnit &
                                                ") - Position kann nicht zugebucht werden." & Environment.NewLine & "" &
                                                posText, , , False, True)
                                            Continue For
                                        ElseIf angeforderteMenge <> CDec(orderPos.quantity) Then
                                            'Hint: Auftragsmenge wont match delivery amount whenever a non-first partial delivery is checked in
                                            LogManager.logComedSync(
                                                positionText & ": Co-Med Auftragsmenge wurde als " &
                                                PosAttRow.Item("auftragsmenge") &
                                                " angegeben, laut Bestellposition ist die Menge jedoch " &
                                                orderPos.amount.ToString("N1") &
                                                " (Stückzahl " & orderPos.quantity.ToString("N1") &
                                                ") - Position kann nicht zugebucht werden. " & Environment.NewLine & "" &
                                                posText, , , False, True)
                                            Continue For
                                        ElseIf gelieferteKartonZähler + orderPos.deliveredAmount > orderPos.amount Then
                                            ' The new units plus those already delivered may not
                                            ' exceed the ordered amount. With an amount of 3, 2
                                            ' already delivered and 2 in the file, the total of 4
                                            ' exceeds 3 and the position is skipped.
                                            LogManager.logDebug(
                                                positionText & ": aufrueck.deliveredamount (" &
                                                gelieferteKartonZähler & ") + position.deliveredAmount (" &
                                                orderPos.deliveredAmount & " would be > position.amount (" &
                                                orderPos.amount & ") (Abgabeeinheit: " &
                                                orderPos.article(True).articleMed.shippingUnit & ", menge_bestellt: " &
                                                PosAttRow.Item("menge_bestellt") & ")")
                                            LogManager.logComedSync(
                                                positionText & ": Die gelieferte Menge " & gelieferteKartonZähler &
                                                " in aufrueck.xml + die bereits gelieferte Menge " &
                                                Math.Round(orderPos.deliveredAmount, 1) &
                                                " der Position übersteigt die bestellte Menge " &
                                                Math.Round(orderPos.amount, 1) &
                                                " (Co-Med Abgabeeinheit " &
                                                Math.Round(orderPos.article(True).articleMed.shippingUnit.Value, 1) &
                                                "), Zubuchen der Position wurde übersprungen. " &
                                                posText, , , False, True)
                                            Continue For
                                        Else
                                            ' Fewer delivered than ordered pieces mark a partial
                                            ' delivery, and the partial-delivery number from the
                                            ' file is logged.
                                            If angeforderteMenge <> gelieferteMenge Then
                                                'Aufrueck_D Prüfung letzte Teillieferung
                                                LogManager.logComedSync(
                                                    positionText & ": Teillieferung Nr." & PosAttRow.Item("teillieferung") _
                                                     & " - Gelieferte Menge: " & PosAttRow.Item("menge_geliefert") _
                                                     & " von " & PosAttRow.Item("auftragsmenge"))

                                                'Hinweis: Comed schickt in der aufrueck.xml zwar richtige Menge für zugebuchte Restlieferungen,
                                                'bereits gelieferte Teillieferungen können bei erneuter Einspielung aber doppelt gezählt werden
                                                If PosAttRow.Item("teillieferung") = "1" AndAlso orderPos.deliveredAmount > 0 AndAlso Not orderPos.isModified Then
                                                    ' A first partial delivery for a position that
                                                    ' already shows delivered units and has no pending
                                                    ' changes suggests the file was imported again. At
                                                    ' night it is skipped; in the day run the user
                                                    ' decides per position.
                                                    Dim questionText As String = $"{positionText}: Es handelt sich um eine erste Teillieferung (Liefermenge: {gelieferteKartonZähler}), in der Bestellposition ist jedoch bereits Menge {orderPos.deliveredAmount} geliefert." & Environment.NewLine &
                                                                                 "Falls es sich hierbei um eine erneute Einspielung einer aufrueck.xml handelt, sollten Sie diese Bestellposition überspringen, damit die gelieferte Menge nicht mehrfach hochgezählt wird."
                                                    If isNightlyAutoSyncRunning Then
                                                        LogManager.logComedSync(questionText & " [Nachtmodus -> Position automatisch übersprungen].", , , False, True)
                                                        Continue For
                                                    Else
                                                        LogManager.logDebug("Co-med Sync Prompt: " & questionText)
                                                        'ASK
                                                        If MessageBoxResult.Yes = MessageBox.Show(questionText &
                                                            Environment.NewLine &
                                                            "Überspringen?",
                                                            "Bereits gelieferte Teillieferung",
                                                            MessageBoxButton.YesNo) Then
                                                            LogManager.logDebug("Co-med Sync Prompt [Response=Yes]: " & questionText)
                                                            LogManager.logComedSync(questionText & " -> Benutzer hat Zubuchen überspringen gewählt.", , , False, True)
                                                            Continue For
                                                        Else
                                                            LogManager.logDebug("Co-med Sync Prompt [Response=No]: " & questionText)
                                                            LogManager.logComedSync(questionText & " -> Benutzer hat Zubuchen gewählt.", , , False, True)
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            If IsNothing(orderPos.mandatePosition) Then
                                                LogManager.logComedSync(
                                                    positionText & ": hat keine Auftragsposition (oder mehrer als eine Position) verknüpft." & Environment.NewLine & "" &
                                                    posText, , , False, True)
                                            End If

                                            'beteiligte Aufträge und verfügbare Bestände ermitteln

                                            'Spediteur
                                            Dim packageNumber As String = comedOrderRow.Item("paketnummern")

                                            ' The package number from the order row is the default
                                            ' tracking reference for every position of this order.
                                            If Not String.IsNullOrEmpty(comedOrderRow.Item("spediteur_kz")) Then
                                                LogManager.logDebug(" Paketnr.: " &
                                                                        comedOrderRow.Item("paketnummern") &
                                                                        ", Lieferscheinnr." &
                                                                        ", Spediteur: " &
                                                                        comedOrderRow.Item("spediteur_kz") & " Vergleich mit " & comedSpediteurs.Trans_o_Flex & " ergibt: " &
                                                                        (comedOrderRow.Item("spediteur_kz") =
                                                                         comedSpediteurs.Trans_o_Flex).ToString)

                                                ' For the two carrier codes compared here, a
                                                ' non-empty delivery note number from the position
                                                ' replaces the package number for tracking.
                                                If (comedOrderRow.Item("spediteur_kz") = comedSpediteurs.Trans_o_Flex OrElse
                                                        comedOrderRow.Item("spediteur_kz") = comedSpediteurs.Trans_o_Flex_20) AndAlso
                                                        Not String.IsNullOrEmpty(PosAttRow.Item("lieferscheinnr").ToString) Then
                                                    LogManager.logDebug(positionText &
                                                                            ": Spediteur Trans-o-Flex: Verwende Lieferscheinnr. (" &
                                                                            PosAttRow.Item("lieferscheinnr") &
                                                                            ") anstelle der Paketnr (" &
                                                                            comedOrderRow.Item("paketnummern") &
                                                                            ") zur Paketverfolgung.")

                                                    'Sind wir der KEP-Partner? dann können wir die Trackingnummer nutzen
                                                    packageNumber = PosAttRow.Item("lieferscheinnr")
                                                End If
                                            Else
                                                LogManager.logDebug(" Paketnr.: " &
                                                                        comedOrderRow.Item("paketnummern") &
                                                                        ", Lieferscheinnr." &
                                                                        " - kein Spediteur_KZ gesetzt.")
                                            End If

                                            ' Position, mandate and mandate position are put under
                                            ' edit only if not already, so a mandate shared by
                                            ' several positions is opened once; all are nested
                                            ' under the order.
                                            If Not orderPos.editMode Then orderPos.BeginNestedEdit(bestellung)

                                            LogManager.logDebug(
                                                positionText & ": Co-Med delivered amount = " &
                                                gelieferteKartonZähler & ", cancellated amount: " &
                                                stornierteKartonZähler & " (Abgabeeinheit: " &
                                                orderPos.article(True).articleMed.shippingUnit & "), Lieferscheindatum = " &
                                                PosAttRow.Item("lieferscheindatum"))

                                            ' The mandate is opened before its mandate position,
                                            ' and both use the order as parent.
                                            If Not (orderPos.mandatePosition.mandate.editMode) Then _
                                                orderPos.mandatePosition.mandate.BeginNestedEdit(bestellung)
                                            If Not orderPos.mandatePosition.editMode Then _
                                                orderPos.mandatePosition.BeginNestedEdit(bestellung)

                                            ' Delivery note numbers are kept on the mandate
                                            ' position's extension, so its absence aborts the run.
                                            If IsNothing(orderPos.mandatePosition.mandatePositionMed) Then _
                                                Throw New Exception(orderPos.mandatePosition.translatedDocumentName &
                                                                    "Co-Med Sync: cannot set CMDeliveryNo because mandatePositionMed is nothing.")
                                            ' The mandate is saved together with the order; the
                                            ' Contains check keeps a mandate shared by several
                                            ' positions from being added twice.
                                            If Not objectsToSave.Contains(orderPos.mandatePosition.mandate) Then objectsToSave.Add(
                                                orderPos.mandatePosition.mandate)

                                            'remove external inventory location to force position to be handled manually else a new trackingnumber would be created at this location
                                            orderPos.article(True).externalInventoryLocation = Nothing
                                            ' Both article settings are changed before any
                                            ' tracking number for this position is saved below.
                                            orderPos.article(True).isLocationConfirmed = True

                                            'prepare delivery number info
                                            If IsNothing(orderPos.mandatePosition.mandatePositionMed.CMDeliveryNo) Then _
                                                orderPos.mandatePosition.mandatePositionMed.CMDeliveryNo = ""

                                            ' Delivery note numbers accumulate as a
                                            ' comma-separated list, and a number already contained
                                            ' is not added again. An empty value becomes "4711",
                                            ' and a later "4712" gives "4711, 4712".
                                            If Not String.IsNullOrEmpty(PosAttRow.Item("lieferscheinnr")) AndAlso
                                                    Not orderPos.mandatePosition.mandatePositionMed.CMDeliveryNo.Contains(
                                                            CStr(PosAttRow.Item("lieferscheinnr"))) Then

                                                If Not orderPos.mandatePosition.mandatePositionMed.editMode Then _
                                                    orderPos.mandatePosition.BeginNestedEdit(bestellung)
                                                If Not String.IsNullOrEmpty(orderPos.mandatePosition.mandatePositionMed.
                                                            CMDeliveryNo) Then _
                                                    orderPos.mandatePosition.mandatePositionMed.CMDeliveryNo &= ", "
                                                orderPos.mandatePosition.mandatePositionMed.CMDeliveryNo &=
                                                    PosAttRow.Item("lieferscheinnr")
                                            End If

                                            'Serialnumber article
                                            If orderPos.article(True).isSerialNumberArticle Then
                                                ' Serial-number article: each delivered unit gets
                                                ' its own tracking number of amount 1, and all of
                                                ' them share one outgoing stock rotation for the
                                                ' whole delivered quantity.
                                                If Not IsNothing(orderPos.mandatePosition) Then
                                                    orderPos.mandatePosition.BeginNestedEdit(bestellung, , True)

                                                    ' The booked amount grows by the delivered units; 1
                                                    ' already booked plus 2 delivered gives 3.
                                                    orderPos.mandatePosition.bookedAmount = gelieferteKartonZähler + orderPos.mandatePosition.bookedAmount

                                                    'Create outgoing stockrotation which is not linked to an actual documentposition
                                                    '[ dropShipmentOutgoingStockRotation ]
                                                    orderPos.mandatePosition.dropShipmentOutgoingStockRotation = New StockRotation(
                                                        True) With
                                                        {
                                                        .article = orderPos.article(True),
                                                        .referencedObject = orderPos.mandatePosition,
                                                        .referencedID = orderPos.mandatePosition.ID,
                                                        .referencedTable = orderPos.mandatePosition.tableName,
                                                        .deliveryGUID = bestellung.getDeliveryGUID,
                                                        .packageNumber = packageNumber,
                                                        .deliveryService = comedSpediteurDictionary,
                                                        .rotationType =
                                                            getStockRotationType(
                                                                StockRotationTypes.DropShipmentShippingOutgoing)
                                                    }
                                                    orderPos.mandatePosition.dropShipmentOutgoingStockRotation.
                                                        BeginNestedEdit(bestellung, , True)
                                                    ' The outgoing rotation carries the delivered units
                                                    ' as a negative amount, so two units give -2.
                                                    orderPos.mandatePosition.dropShipmentOutgoingStockRotation.amount =
                                                        CDec(-gelieferteKartonZähler)
                                                    ''[ dropShipmentOutgoingStockRotation ]

                                                    '[ ArticleTrackingNumber ]
                                                    Dim serialnumbers As String() = PosAttRow.Item("seriennummern").ToString.Split(
                                                        ","c)

                                                    ' Serial numbers are split at commas and assigned in
                                                    ' order. With 3 delivered units and "A,B", the units
                                                    ' get A, B and a generated dummy number built from
                                                    ' the order ID and the current clock ticks.
                                                    For i As Integer = 0 To gelieferteKartonZähler - 1
                                                        orderPos.newArticleTrackingNumber.amount = 1

                                                        If serialnumbers.Count > i _
                                                                AndAlso Not String.IsNullOrEmpty(serialnumbers(i)) Then
                                                            'There is enough serialnumbers delivered, add them
                                                            LogManager.logDebug(
                                                                positionText & ": Adding Serialnumber " & i &
                                                                " from aufrueck.xml: " & serialnumbers(i))
                                                            orderPos.newArticleTrackingNumber.trackingNumber =
                                                                serialnumbers(i)
                                                        Else
                                                            'There is not enough serialnumbers delivered, add dummy number with number suffixed
                                                            LogManager.logDebug(
                                                                positionText &
                                                                ": Not enough serial numbers have been given given for article " &
                                                                orderPos.articleNo & "(" &
                                                                serialnumbers.Count & " of " &
                                                                orderPos.newDeliveredAmount & "):  " &
                                                                serialnumbers.Count & " of " &
                                                                orderPos.newArticleTrackingNumber.amount)
                                                            orderPos.newArticleTrackingNumber.trackingNumber =
                                                                "DummySN_" & bestellung.ordersID & "_" & DateTime.Now.Ticks
                                                        End If

                                                        If Not IsNothing(orderPos.mandatePosition) Then
                                                            'Send tracking number, dropship cannot send us a confirmation when the position was sent, so book as outgoing too
                                                            orderPos.newArticleTrackingNumber.mandatePositionID =
                                                                orderPos.mandatePosition.ID
                                                            orderPos.newArticleTrackingNumber.mandatePosition =
                                                                orderPos.mandatePosition
                                                            orderPos.newArticleTrackingNumber.outgoingDate = DateTime.Now
                                                            orderPos.newArticleTrackingNumber.outgoingStockRotation =
                                                                orderPos.mandatePosition.dropShipmentOutgoingStockRotation
                                                        End If

                                                        ' Only tracking numbers that save successfully raise
                                                        ' the new delivered amount, by one unit each. If no
                                                        ' save succeeds and nothing was added earlier, it
                                                        ' stays 0 and the check below aborts the run.
                                                        If orderPos.saveCurrentTrackingNumberWithoutBookedAmount() Then _
                                                            orderPos.newDeliveredAmount += Decimal.One
                                                    Next

                                                    ''[ ArticleTrackingNumber ]
                                                    LogManager.logComedSync(
                                                        positionText & "Auftrag " & orderPos.mandatePosition.mandateID &
                                                        " Position " & orderPos.mandatePosition.position &
                                                        ": Setze lieferbare Menge (+Seriennummer) auf " &
                                                        orderPos.mandatePosition.deliverableAmount & ", gebuchte Menge auf " &
                                                        orderPos.mandatePosition.bookedAmount & ". Menge: " &
                                                        orderPos.mandatePosition.amount)
                                                End If
                                            ElseIf orderPos.article(True).isLotNumberArticle Then
                                                ' Lot-number article: a single tracking number
                                                ' covers all delivered units, carrying the lot from
                                                ' the file or a generated dummy lot.
                                                orderPos.newArticleTrackingNumber.amount = gelieferteKartonZähler

                                                'charge
                                                If Not String.IsNullOrEmpty(PosAttRow.Item("charge")) Then
                                                    LogManager.logDebug(
                                                        positionText & ": Adding Lotnumber from aufrueck.xml: " &
                                                        PosAttRow.Item("charge"))
                                                    orderPos.newArticleTrackingNumber.trackingNumber =
                                                            PosAttRow.Item("charge")
                                                Else
                                                    LogManager.logDebug(
                                                        positionText &
                                                        ": No lot number have been given given for article " &
                                                        orderPos.articleNo &
                                                        ", adding dummy lotnumber.")
                                                    orderPos.newArticleTrackingNumber.trackingNumber =
                                                            "DummyLN_" & bestellung.ordersID & "_" & DateTime.Now.Ticks
                                                End If

                                                Dim parsedExpirationDate As Date = Nothing

                                                ' The expiration date is set only when the file
                                                ' value parses as a date; otherwise it is left
                                                ' unchanged.
                                                If Date.TryParse(PosAttRow.Item("date_expiration"), parsedExpirationDate) Then _
                                                    orderPos.newArticleTrackingNumber.expirationDate =
                                                        parsedExpirationDate

                                                If Not IsNothing(orderPos.mandatePosition) Then
                                                    orderPos.mandatePosition.BeginNestedEdit(bestellung, , True)
                                                    orderPos.newArticleTrackingNumber.mandatePositionID =
                                                        orderPos.mandatePosition.ID
                                                    orderPos.newArticleTrackingNumber.mandatePosition =
                                                        orderPos.mandatePosition
                                                    orderPos.newArticleTrackingNumber.outgoingDate = DateTime.Now
                                                    ' For lot articles the stock rotation is created on
                                                    ' the tracking number and then also assigned as the
                                                    ' mandate position's dropshipment rotation, so both
                                                    ' refer to the same object.
                                                    orderPos.newArticleTrackingNumber.outgoingStockRotation = New StockRotation(
                                                        True) With
                                                        {
                                                        .article = orderPos.article(True),
                                                        .referencedObject = orderPos.mandatePosition,
                                                        .referencedID = orderPos.mandatePosition.ID,
                                                        .referencedTable = orderPos.mandatePosition.tableName,
                                                        .deliveryGUID = bestellung.getDeliveryGUID,
                                                        .packageNumber = packageNumber,
                                                        .deliveryService = comedSpediteurDictionary,
                                                        .rotationType =
                                                            getStockRotationType(
                                                                StockRotationTypes.DropShipmentShippingOutgoing)
                                                    }
                                                    orderPos.newArticleTrackingNumber.outgoingStockRotation.
                                                        BeginNestedEdit(bestellung, , True)
                                                    orderPos.newArticleTrackingNumber.outgoingStockRotation.amount =
                                                        CDec(-gelieferteKartonZähler)
                                                    ' The booked amount grows by the delivered units
                                                    ' before the tracking number is saved, regardless of
                                                    ' whether that save succeeds.
                                                    orderPos.mandatePosition.bookedAmount = gelieferteKartonZähler + orderPos.mandatePosition.bookedAmount
                                                    orderPos.mandatePosition.dropShipmentOutgoingStockRotation =
                                                        orderPos.newArticleTrackingNumber.outgoingStockRotation

                                                    ' The delivered units are added only if the save
                                                    ' succeeds; on failure the new delivered amount
                                                    ' stays unchanged and the booking log entry is not
                                                    ' written.
                                                    If orderPos.saveCurrentTrackingNumberWithoutBookedAmount() Then
                                                        orderPos.newDeliveredAmount += gelieferteKartonZähler

                                                        LogManager.logComedSync(
                                                            positionText & "Auftrag " & orderPos.mandatePosition.mandateID &
                                                            " Position " & orderPos.mandatePosition.position &
                                                            ": Setze lieferbare Menge (+Chargennummer) auf " &
                                                            orderPos.mandatePosition.deliverableAmount & ", gebuchte Menge auf " &
                                                            orderPos.mandatePosition.bookedAmount & ". Menge: " &
                                                            orderPos.mandatePosition.amount)
                                                    End If
                                                End If
                                            Else 'Keine LOT- bzw. SN-Nummer
                                                ' Article without lot or serial numbers: when the
                                                ' order has an inventory location, it becomes the
                                                ' article's external location, and the units are
                                                ' added directly without a tracking number.
                                                If Not IsNothing(bestellung.inventoryLocation) Then
                                                    orderPos.article(True).externalInventoryLocation = bestellung.inventoryLocation
                                                    'Force Article to keep SN with its position
                                                    orderPos.article(True).isLocationConfirmed = True
                                                End If

                                                orderPos.newDeliveredAmount += gelieferteKartonZähler

                                                If Not IsNothing(orderPos.mandatePosition) Then
                                                    'Create outgoing stockrotation which is not linked to an actual documentposition
                                                    '[ dropShipmentOutgoingStockRotation ]
                                                    orderPos.mandatePosition.dropShipmentOutgoingStockRotation = New StockRotation(
                                                        True) With
                                                        {
                                                        .article = orderPos.article(True),
                                                        .referencedObject = orderPos.mandatePosition,
                                                        .referencedID = orderPos.mandatePosition.ID,
                                                        .referencedTable = orderPos.mandatePosition.tableName,
                                                        .deliveryGUID = bestellung.getDeliveryGUID,
                                                        .packageNumber = packageNumber,
                                                        .deliveryService = comedSpediteurDictionary,
                                                        .rotationType =
                                                            getStockRotationType(
                                                                StockRotationTypes.DropShipmentShippingOutgoing)
                                                    }
                                                    orderPos.mandatePosition.dropShipmentOutgoingStockRotation.
                                                        BeginNestedEdit(bestellung, , True)
                                                    orderPos.mandatePosition.dropShipmentOutgoingStockRotation.amount =
                                                        CDec(-gelieferteKartonZähler)
                                                    'set deliverableAmount from preDeliverableAmount so the buchVoll at end of dropshipmentNew works
                                                    Dim preDeliverable As Decimal =
                                                            orderPos.mandatePosition.preDeliverableAmount
                                                    ' The deliverable amount is the pre-deliverable
                                                    ' amount plus the new units, so 1 pre-deliverable
                                                    ' and 2 delivered give 3.
                                                    orderPos.mandatePosition.deliverableAmount = gelieferteKartonZähler + preDeliverable
                                                    ' When fewer units are booked than were just
                                                    ' delivered, the delivered units are added, so
                                                    ' booked 1 and delivered 2 give booked 3.
                                                    If orderPos.mandatePosition.bookedAmount <
                                                            gelieferteKartonZähler Then
                                                        LogManager.logComedSync(
                                                            positionText & "Auftrag " &
                                                            orderPos.mandatePosition.mandateID & " Position " &
                                                            orderPos.mandatePosition.position &
                                                            ": Setze gebuchte Menge manuell hoch auf " & gelieferteKartonZähler + orderPos.mandatePosition.bookedAmount.ToString("N0") & "/" & orderPos.mandatePosition.amount.ToString("N0") & " -> Menge in Bestellposition: " & orderPos.deliveredAmount.ToString("N0"), , , False, True)
                                                        orderPos.mandatePosition.bookedAmount += gelieferteKartonZähler
                                                    End If

                                                    ' The deliverable amount may not stay below the
                                                    ' booked amount, so booked 5 and deliverable 3 raise
                                                    ' deliverable to 5. The sync-log entry is written
                                                    ' only when the position's delivered amount is also
                                                    ' below the booked amount.
                                                    If orderPos.mandatePosition.deliverableAmount <
                                                            orderPos.mandatePosition.bookedAmount Then
                                                        If orderPos.deliveredAmount < orderPos.mandatePosition.bookedAmount Then
                                                            LogManager.logComedSync(positionText & "Auftrag " & orderPos.mandatePosition.mandateID & " Position " & orderPos.mandatePosition.position & ": Lieferbare Menge " & orderPos.mandatePosition.deliverableAmount.ToString("N0") & "  ist unter der gebuchten Menge von " & orderPos.mandatePosition.bookedAmount.ToString("N0") & ", erhöhe auf gebuchte Menge. Menge: " & orderPos.mandatePosition.amount.ToString("N0") & " -> Menge in Bestellposition: " & orderPos.deliveredAmount.ToString("N0"), , , False, True)
                                                        End If
                                                        LogManager.logDebug(positionText & "Auftrag " & orderPos.mandatePosition.mandateID & " Position " & orderPos.mandatePosition.position & ": Lieferbare Menge " & orderPos.mandatePosition.deliverableAmount.ToString("N0") & "  ist unter der gebuchten Menge von " & orderPos.mandatePosition.bookedAmount.ToString("N0") & ", erhöhe auf gebuchte Menge. Menge: " & orderPos.mandatePosition.amount.ToString("N0"))
                                                        orderPos.mandatePosition.deliverableAmount = orderPos.mandatePosition.bookedAmount
                                                    End If

                                                    LogManager.logComedSync(
                                                        positionText & "Auftrag " & orderPos.mandatePosition.mandateID &
                                                        " Position " & orderPos.mandatePosition.position &
                                                        ": Setze lieferbare Menge auf " &
                                                        orderPos.mandatePosition.deliverableAmount.ToString("N0") & "/" &
                                                        orderPos.mandatePosition.amount.ToString("N0") &
                                                        ", gebuchte Menge auf " &
                                                        orderPos.mandatePosition.bookedAmount.ToString("N0") & "/" &
                                                        orderPos.mandatePosition.amount & " -> Menge in Bestellposition: " & orderPos.deliveredAmount.ToString("N0"), , , False)
                                                End If
                                            End If

                                            'set position delivery date
                                            If orderPos.mandatePosition.bookedAmount <> 0 Then _
                                                orderPos.mandatePosition.deliveryDate = DateTime.Now

                                            'deliveryDate has to be written as is to the document, can't be handled serverside therefor
                                            orderPos.deliveryDate = DateTime.Parse(PosAttRow.Item("lieferscheindatum"))

                                            '############################################################
                                            'Lieferstatus inklusive Partiellleferungen aktualisieren
                                            'Lieferstatus muss über die einzeln gegebenen Artikel-Mengen bestimmt werden, da sonst Teillieferungen als vollständige Lieferung gekennzeichnet sind
                                            '############################################################
                                            If orderPos.newDeliveredAmount = 0 Then
                                                ' Before this check, the mandate position's delivery
                                                ' date is set to now when anything is booked, and
                                                ' the position's date is parsed from the delivery
                                                ' note date, which throws on an invalid date. A new
                                                ' delivered amount still at 0 after booking aborts
                                                ' the run.
                                                Throw New Exception(
                                                    positionText &
                                                    ": Neue gelieferte Menge setzen fehlgeschlagen (immer noch 0).")
                                            End If

                                            ' The article's stock rotation must exist and must not
                                            ' have an ID yet; otherwise the run is aborted.
                                            If IsNothing(orderPos.article(True).stockRotation) OrElse
                                                    orderPos.article(True).stockRotation.stockRotationID.HasValue Then
                                                Throw New Exception($"{orderPos.translatedDocumentName}: No stockrotations found ")
                                            End If

                                            Dim stockRotationToBooking As StockRotation = orderPos.article(True).stockRotation
                                            If IsNothing(stockRotationToBooking) Then
                                                Throw New Exception(positionText & ": Failed to get stockrotation from " & orderPos.article(True).translatedDocumentName & "  cannot continue.")
                                            End If

                                            ' Only dropshipment-type rotations receive the package
                                            ' number and delivery service; rotations of other
                                            ' types are left unchanged.
                                            If stockRotationToBooking.rotationType.typeToken =
                                                    stockRotationTypeTokens(StockRotationTypes.DropShipmentShippingOutgoing) _
                                                OrElse stockRotationToBooking.rotationType.typeToken =
                                                    stockRotationTypeTokens(StockRotationTypes.DropShipment) Then
                                                'edit stockrotation if not under edit-control
                                                If Not stockRotationToBooking.editMode Then _
                                                    stockRotationToBooking.BeginNestedEdit(bestellung, , True)
                                                'Zusatzinfos in die Stockrotations eintragen (Paketnummer, Spediteur)
                                                stockRotationToBooking.packageNumber = packageNumber
                                                stockRotationToBooking.deliveryService = comedSpediteurDictionary
                                            End If
                                        End If
                                    End If
                                Next
                            Next

                            ' An order opened for edit that has no changes, for example because
                            ' all its positions were skipped, is cancelled instead of saved.
                            If bestellung.editMode AndAlso Not bestellung.isModified Then
                                LogManager.logComedSync(
                                    bestellung.translatedDocumentName & " wurde bearbeitet, es sind aber keine Änderungen vorhanden.")
                                bestellung.CancelEdit(bestellung)
                            End If

                            ' When the order is no longer under edit, nothing is saved, the list
                            ' is cleared and processing moves to the next row.
                            If objectsToSave.Count = 0 OrElse Not bestellung.editMode Then
                                LogManager.logComedSync(bestellung.translatedDocumentName &
                                                        ": Keine Änderungen zum Speichern in der Datenbank gefunden.")
                                objectsToSave.Clear()
                                Continue For
                            End If

                            'skip dropship order if a position was skipped
                            Dim posError As String = ""

                            ' Each collected object's Error text is checked; a single non-empty
                            ' one prevents saving the order and all its mandates.
                            For Each obj As BaseClassData In objectsToSave
                                If obj.Error <> "" Then _
                                    posError &= obj.translatedDocumentName & " kann nicht gespeichert werden, da sie Fehler enthält: " &
                                                Environment.NewLine & obj.Error & " "
                            Next

                            If String.IsNullOrEmpty(posError) Then
                                ' The order and its mandates are saved in one call. A failed save
                                ' aborts the run, while orders saved earlier in the run stay
                                ' saved.
                                If Not BaseClassData.SaveObjects(objectsToSave, True) Then _
                                    Throw New Exception("Bestellung speichern fehlgeschlagen.")

                                LogManager.logComedSync(
                                    bestellung.translatedDocumentName &
                                    " wurde gespeichert.")

                                ' Counted only after a successful save.
                                ordersBooked += 1

                                'Save bookedorderid for further processing of uberbestellt status in sendOrderChanges()
                                If Not lastBookedOrderIDs.Contains(bestellung.ordersID) Then _
                                    lastBookedOrderIDs.Add(bestellung.ordersID)

                                objectsToSave.Clear()
                            Else
                                ' With an error, each object's edit is cancelled through the
                                ' object that opened it, so neither the order nor its mandates
                                ' keep the booked changes.
                                For Each obj As BaseClassData In objectsToSave
                                    obj.CancelEdit(obj.editedByObject)
                                Next

                                objectsToSave.Clear()
                                LogManager.logComedSync(bestellung.translatedDocumentName &
                                                        ": Speichern nicht möglich. " & posError, , , False, True)
                            End If
                        End If
                    Next

                    ' Reports the number of order rows and position rows in the file together with
                    ' the number of saved orders.
                    LogManager.logDebug(
                        $"{comedOrdersToPosCount} Co-med-Lieferungen mit {comedOrderDropDS.Tables("position").Rows.Count} Gesamt-Positionen aktualisiert, {ordersBooked} Bestellungen gespeichert")

                    LogManager.logComedSync(
                        "[INFO] Aufrueck_D-Verarbeitung: " & comedOrdersToPosCount & " Zeilen verarbeitet und " &
                        ordersBooked & " Bestellungen gespeichert", , , True, isNightlyAutoSyncRunning)
                    ' Separator line that closes the run in the sync log.
                    LogManager.logComedSync("_________________________", , , , isNightlyAutoSyncRunning)

                    'Aufrueck_D.xml archivieren
                    archiveFiles(1, transferFilenames(ShopFileType.OrderReturnDropshipment))
                End If

                ' Also reached when the required tables were missing, in which case it returns 0.
                Return ordersBooked
            End If
        Catch ex As Exception
            ' The message names the row being processed and, when the list is not empty, notes
            ' that the open order was abandoned. The method then falls through and returns
            ' Nothing.
            LogManager.logComedSync($"Fehlgeschlagen: Aufrueck verarbeiten - Zeile {lineNumber}. {If(objectsToSave.Count > 0, "Bearbeitung der Bestellungen abgebrochen.", "")}" & Environment.NewLine &
                                        ex.Message, , , False, True)
            LogManager.logError(ex,
                       $"Fehlgeschlagen: Aufrueck verarbeiten - Zeile {lineNumber}. {If(objectsToSave.Count > 0, "Bearbeitung der noch nicht gespeicherten Bestellungen abgebrochen.", "")}",
                       True, Not isNightlyAutoSyncRunning)
        Finally
            'Cancel all edits
            For Each obj As BaseClassData In objectsToSave
                ' Cancels the edits of the order still open when an exception occurred; after a
                ' normal run the list is already empty.
                If obj.editMode Then obj.CancelEdit(obj.editedByObject)
            Next

            ' Re-enables what was disabled at the start, on every exit path including the early
            ' return.
            toggleDisableStuffDuringAutoProcessing(False)
        End Try
    End Function

#End Region

End Class
