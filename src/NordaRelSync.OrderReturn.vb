' Books a delivery return file into existing drop-shipment orders. Each order row of the loaded
' dataset is matched to an order by its customer order number, and each position row is matched to
' an order position. Delivered piece counts are converted into shipping units and posted to the
' linked mandate positions with stock rotations, tracking numbers and delivery note numbers. Every
' touched order and mandate is collected in one list, edited under the order as nested-edit owner,
' validated and saved once per order. Prompts appear only outside the nightly run, which skips
' instead. The Finally block cancels whatever is still in edit and re-enables the UI that was
' disabled at the start.
Option Explicit On
Imports System.Windows
Imports RBControl
Imports RBControl.ObjectType

Partial Public Class NordaRelSync

	''' <summary>
	''' Returns -1 when the return file is absent. On normal completion it returns the number of
	''' orders saved in this run, which is 0 when the dataset lacks the required tables. It returns
	''' Nothing when any exception ends the run. Orders saved before that exception stay saved,
	''' because each order is saved on its own.
	''' </summary>
	Private Shared Function aufrueck_verarbeiten() As Integer?
		' Counts orders whose save succeeded; it is incremented only after
		' BaseClassData.SaveObjects returns True.
		Dim success As Integer = 0
		' Holds the order and every mandate edited for the current order row. It is cleared after
		' each save or discard, so it only ever covers the order in progress, which is what the
		' Finally block cancels on failure.
		Dim changedBusinessObjects As New List(Of BaseClassData)
		' Provisional total used only for the first progress update, before the dataset is read.
		' It is replaced by the real order row count once the tables are validated.
		Dim orderRowCount As Integer = 5
		' One-based number of the order row being handled, incremented before the row's checks. It
		' is used in progress text, log lines and the failure message written in Catch.
		Dim rowCount As Integer = 0
		' Three-state answer to the same-day re-import question: Nothing means not asked yet, True
		' skips all orders changed today, and False books them anyway. It lives for this call
		' only.
		Dim userChoiceIsDuplicateLieferschein As Boolean? = Nothing

		LogManager.logComed(BLANK, True)
		LogManager.logComed("Aufrueck-Verarbeitung gestartet", True)

		' This is switched back in the Finally block, so every exit path, including the early
		' Return -1, restores it.
		toggleDisableStuff(True)

		Try
			' If aufrueck.xml is not available, skip 
			If Dir(comedInPath + transferFilenames(ComedFileType.CoMedOrderReturn)) = "" Then
				LogManager.logComed("Keine Rückübertragungsdatei zur Verarbeitung vorhanden.", True, , True)
				Return -1
			End If

			waitScreen.updateProgressMinor("AUFRUECK-Verarbeitung gestartet", 0, orderRowCount)
			Dim ds = NordaRelSync.getComedDataset(ComedFileType.CoMedOrderReturn)

			' When the dataset is missing or lacks either table, nothing is processed, logged or
			' archived, and the method returns 0.
			If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 AndAlso ds.Tables.Contains("auftrag") AndAlso ds.Tables.Contains("position") Then
				' Both columns are required: kundenbestellnr links positions to orders, and posnr
				' drives position matching. Throwing here goes to Catch, so the method returns
				' Nothing and the file is not archived.
				If Not ds.Tables("position").Columns.Contains("kundenbestellnr") OrElse Not ds.Tables("position").Columns.Contains("posnr") Then
					Throw New Exception("Kann aufrueck nicht verarbeiten, Spalten sind nicht valide (kundenbestellnr oder posnr fehlen).")
				End If

				orderRowCount = ds.Tables("auftrag").Rows.Count
				For Each orderRow As DataRow In ds.Tables("auftrag").Rows
					waitScreen.updateProgressMinor("Prüfe Co-Med Auftrag " & orderRow("kundenbestellnr") & " ..", rowCount, orderRowCount)
					rowCount += 1
					' Positions are linked to their order only by the kundenbestellnr text. An
					' order row with no matching positions is logged but still goes through the
					' checks and the save step below, with nothing changed.
					Dim positionRows = ds.Tables("position").Select("kundenbestellnr = '" & orderRow("kundenbestellnr") & "'")

					If positionRows.Count = 0 Then
						LogManager.logComed("Keine Positionen zu Auftrag " & orderRow("kundenbestellnr") & " gefunden!", True)
					End If
					' This only logs. The Integer.Parse on the next line throws for the same
					' value, so a non-numeric order number ends the whole run through Catch.
					If Not IsNumeric(orderRow("kundenbestellnr")) Then
						LogManager.logComed("Co-Med Auftrag in Zeile " + CStr(rowCount) + " hat keine numerische Kundenbestellnr: " & orderRow("kundenbestellnr"), True)
					End If
					' Loads the order and its related objects recursively by the numeric order ID;
					' Nothing means no such order, and the row is skipped below.
					Dim order As Orders = DirectCast(ObjectCreationManager.getObjectByID(Integer.Parse(CStr(orderRow("kundenbestellnr"))), GetType(Orders), RootNameSpace, ObjectCreationManager.LoadSource.REBUILD_OBJECT_RECURSIVLY), Orders)

					' The checks below run in order, and each one skips the row on failure. The
					' order must exist, must have been transmitted, must be a drop shipment and
					' must not already be completely delivered.
					If IsNothing(order) Then
						LogManager.logError(Nothing, "Bestellung  zu Co-Med Auftrag " & orderRow("kundenbestellnr") & " in Zeile " & CStr(rowCount) & " existiert nicht!")
						LogManager.logComed("Bestellung  zu Co-Med Auftrag " & orderRow("kundenbestellnr") & " in Zeile " & CStr(rowCount) & " existiert nicht!", True, , , True)
						Continue For
					ElseIf order.transmitted = False Then
						LogManager.logComed(order.translatedDocumentName + " wurde nie an Co-Med übertragen und sollte nicht in aufrueck.xml vorkommen! Bestellung wird übersprungen." + Environment.NewLine + "Der in der Rückübertagung angegebene Lieferkunde ist: " & orderRow("lieferkunde"), True, , , True)
						Continue For
					ElseIf order.dropShipment = False Then
						LogManager.logComed(order.translatedDocumentName + " ist keine Direktlieferung und sollte daher nicht in aufrueck.xml vorkommen!" + Environment.NewLine + "Der in der Rückübertagung angegebene Lieferkunde ist: " & orderRow("lieferkunde"), True, , , True)
						Continue For
					ElseIf order.deliveryComplete = True Then
						LogManager.logComed(order.translatedDocumentName + " wurde bereits komplett geliefert, überspringe die Bestellung.", True)
						Continue For
					End If

					' The order's delivery customer ID, as text, must equal the row's delivery
					' customer cell. Object.Equals compares the string with the cell value, so a
					' cell holding a non-string value never counts as equal.
					If Not Object.Equals(order.deliveryCustomerID.ToString, orderRow("lieferkunde")) Then
						LogManager.logComed(order.translatedDocumentName + ": Lieferkunde in Bestellung (" + If(order.deliveryCustomerID IsNot Nothing, CStr(order.deliveryCustomerID), Nothing) + ") entspricht nicht dem Lieferkunden in der Rückübertagung: " + If(order.deliveryCustomerID IsNot Nothing, CStr(order.deliveryCustomerID), Nothing) + " und " & orderRow("lieferkunde") & ". Kann Bestellung nicht zubuchen.", True, , , True)
						Continue For
					End If

					' Booking works through the linked mandates, so an order without any is
					' skipped before it is put into edit mode.
					If order.mandateList.Count = 0 Then
						LogManager.logComed(order.translatedDocumentName + " hat keine verknüpften Aufträge und kann daher nicht automatisch zugebucht werden.", True, , , True)
						Continue For
					End If

					' An order changed today may be a re-import of the same file. The user's
					' answer is kept in userChoiceIsDuplicateLieferschein for the rest of the run, so the question is asked
					' at most once. Nightly mode never asks and skips such orders. Yes also skips
					' the current order, No books it, and Cancel throws, so the Finally block
					' cancels all open edits.
					If order.modifyTime >= Date.Today Then
						If userChoiceIsDuplicateLieferschein Is Nothing Then
							' In nightly mode the stored choice stays Nothing, so every order
							' changed today takes this branch and is skipped without a prompt.
							If isNightlyAutoSyncRunning Then
								LogManager.logDebug(order.translatedDocumentName + " wurde heute bereits von " + order.modifiedBy.abbreviatedName + " um " + order.modifyTime.ToString("HH:mm") + " Uhr geändert, [Nachtmodus -> Bestellung automatisch übersprungen]", True)
								Continue For
							Else
								LogManager.logComed(order.translatedDocumentName + " wurde heute bereits von " + order.modifiedBy.abbreviatedName + " um " + order.modifyTime.ToString("HH:mm") + " Uhr geändert, Benutzerfrage, ob alle solche Bestellungen trotzdem zugebucht werden sollen.", True, True)
								Select Case MessageBox.Show("ERNEUTE AUFRUECK.XML EINSPIELUNG?" + Environment.NewLine + order.translatedDocumentName + " wurde heute bereits von " + order.modifiedBy.abbreviatedName + " um " + order.modifyTime.ToString("HH:mm") + " Uhr geändert. Handelt es sich um eine erneute Einspielung dann klicken Sie [JA], um alle heute geänderten Bestellungen nicht einzuspielen, um eine doppelte Zubuchen zu verhindern." + Environment.NewLine + "Ja = Alle heute geänderten Bestellungen überspringen." + Environment.NewLine + "Nein = Auch heute geänderten Bestellungen einspielen.", "Heute geänderte Bestellung gefunden / Erneute Einspielung?", MessageBoxButton.YesNoCancel)
									Case MessageBoxResult.Yes
										userChoiceIsDuplicateLieferschein = True
										LogManager.logComed("Heute geänderte Bestellungen werden übersprungen.", True)
										Continue For
									Case MessageBoxResult.No
										userChoiceIsDuplicateLieferschein = False
										LogManager.logComed("Heute geänderte Bestellungen werden nicht übersprungen.", True)
									Case MessageBoxResult.Cancel
										Throw New Exception("Benutzer hat Aufrueck einspielen abgebrochen.")
								End Select
							End If
						ElseIf userChoiceIsDuplicateLieferschein = True Then
							LogManager.logComed(order.translatedDocumentName + " wurde heute bereits geändert, Benutzer hat 'Überspringen' für alle heutige geänderten Bestellungen gewählt, Bestellung wurde nicht zugebucht.", True, True)
							Continue For
						ElseIf userChoiceIsDuplicateLieferschein = False Then
							LogManager.logComed(order.translatedDocumentName + " wurde heute bereits geändert, Benutzer hat 'Trotzdem Zubuchen' für alle heutige geänderten Bestellungen gewählt.", True, True)
						End If
					End If

					' Looks up the carrier text by value in the shared delivery service list. A
					' missing entry is created and added to that list, so later orders in this run
					' with the same carrier reuse it.
					Dim deliveryService As RBControl.Dictionary = RBControl.SystemOptionsManager.DeliveryServiceList.Find(Function(d) (d.value = CStr(orderRow("spediteur_txt"))))
					If IsNothing(deliveryService) Then
						LogManager.logDebug("DeliveryService dictionary entry named '" & orderRow("spediteur_txt") & "' does not exist yet, creating a new dictionary entry.")
						deliveryService = New RBControl.Dictionary With {.RootNameSpace = RBControl.Configs.WiwamedNGConfig.RootNameSpace, .dictionaryName = "DeliveryService"}
						deliveryService.BeginNestedEdit(deliveryService, outBarCode:=True)
						deliveryService.value = CStr(orderRow("spediteur_txt"))
						' The description becomes a fixed short token when the carrier text
						' contains it in any letter case; otherwise it repeats the carrier text.
						deliveryService.description = If(orderRow("spediteur_txt").ToString.ToUpper.Contains("GLS"), "GLS", CStr(orderRow("spediteur_txt")))
						RBControl.SystemOptionsManager.DeliveryServiceList.Add(deliveryService)
					End If


					LogManager.logComed("[" + CStr(rowCount) + "|" + CStr(orderRowCount) + "] Bearbeite " + order.translatedDocumentName + "(" + CStr(order.mandateList.Count) + If(order.mandateList.Count = 1, " Auftrag", " Aufträge") + " verknüpft) ..", True, True)
					waitScreen.updateProgressMinor("Bearbeite " + order.translatedDocumentName + " (" + CStr(order.mandateList.Count) + If(order.mandateList.Count = 1, " Auftrag", " Aufträge") + " verknüpft) ..", rowCount, orderRowCount)
					' The order is added to the list before its edit starts, so an exception
					' anywhere in the position loop lets the Finally block cancel this edit.
					changedBusinessObjects.Add(order)
					' The order is the owner passed to every nested edit below, so its positions,
					' mandates, mandate positions and stock rotations are all edited under it.
					order.BeginNestedEdit(order)
					'Loop over all articles in order 
					'Find the order position(s) with the same articleMed.artikelnummer as the co-med article 
					For Each comedRow As DataRow In positionRows
						' When posnr equals referenznr and the order holds cancelled positions,
						' matching goes by article number, which is accepted only if exactly one
						' position is cancelled. With 0, or with 2 or more, the order edit is
						' cancelled and the remaining rows of this order are not read. The save
						' step then finds the order out of edit mode and saves nothing.
						If comedRow("posnr") = comedRow("referenznr") AndAlso order.containsCancellatedPosition = True Then
							Dim count = order.ordersPositions.FindAll(Function(op) (op.cancellation = True)).Count
							If (count > 1) Or (count = 0) Then
								LogManager.logComed(order.translatedDocumentName + " aus dem alten System enthält eine stornierte Position aber mehrere passende Position zu " & comedRow("artikelnr") & Environment.NewLine & "Automatische Zubuchung nicht möglich. Bestellung bitte von Hand zubuchen.", True, True, , True)
								order.CancelEdit(order)
								Exit For
							End If
						End If

						'===========================================================================
						' Loop thru all ordersPositions
						'===========================================================================
						For Each orderPosition As OrdersPosition In order.ordersPositions

							' A row matches a position in one of three ways. Without cancelled
							' positions and with posnr equal to referenznr, it matches by position
							' number. With posnr different from referenznr, it matches by position
							' ID equal to referenznr. With cancelled positions and posnr equal to
							' referenznr, it matches by order article number equal to artikelnr.
							' Example: posnr 3 with referenznr 5120 matches only the position
							' whose ID is 5120.
							If (order.containsCancellatedPosition = False AndAlso comedRow("posnr") = comedRow("referenznr") AndAlso orderPosition.position.ToString = comedRow("posnr")) OrElse (comedRow("posnr") <> comedRow("referenznr") AndAlso orderPosition.ordersPositionID.ToString = comedRow("referenznr")) OrElse (order.containsCancellatedPosition = True AndAlso comedRow("posnr") = comedRow("referenznr") AndAlso orderPosition.orderArticleNo = comedRow("artikelnr")) Then
								'=========================================================================================
								' Check article bestellnr stimmt überein ... damit wir nicht aus versehen eine stornierte Position zubuchen!!
								'================================================================================================================================
								If comedRow("referenznr").ToString.Length < 4 Then
									' The row's article number is accepted if it equals, ignoring
									' case, either the position's own order article number or that
									' of its article properties. Otherwise nightly mode skips the
									' position, and interactive mode asks whether to book it
									' anyway.
									If Not (comedRow("artikelnr").ToString.ToLower = orderPosition.orderArticleNo.ToLower OrElse comedRow("artikelnr").ToString.ToLower = orderPosition.articleProp.orderArticleNo.ToLower) Then
										Dim text As String =
											order.translatedDocumentName + " aus dem alten System enthält stornierte Positionen. Position " +
											CStr(orderPosition.position) + "|" + CStr(order.ordersPositions.Count) + ": Die Aufrueck Artikelbestellnr. " &
											comedRow("artikelnr") & " stimmt nicht mit der Bestellposition überein: " & orderPosition.orderArticleNo &
											" (menge_geliefert: " & comedRow("menge_geliefert") & ", Verpackungseinheit unbekannt). "
										If isNightlyAutoSyncRunning Then
											LogManager.logComed(text +
																" [Nachtmodus -> Position automatisch übersprungen].", True, True, , True)
											Continue For
										Else
											LogManager.logDebug("Messagebox:" + text + "Trotzdem zubuchen?", True)
											If MessageBoxResult.No = MessageBox.Show(text + "Position trotzdem zubuchen?", "Artikel-Bestellnr. nicht passend.", MessageBoxButton.YesNo) Then
												LogManager.logComed(text + "Position wurde übersprungen.", True, , , True)
												Continue For
											Else
												LogManager.logComed(text + "Position wurde trotzdem zugebucht.", True, , , True)
											End If
										End If
									End If

									' When the matched position's ID differs from referenznr, the
									' match came from position number or article number. The log
									' level then depends on whether posnr also differs from the
									' position number.
									If orderPosition.ordersPositionID.ToString <> comedRow("referenznr") Then
										If comedRow("posnr") <> orderPosition.position Then
											LogManager.logComed(order.translatedDocumentName + " aus dem alten System enthält stornierte Positionen, die Positionsnummern sind abweichend. Position " _
											+ If(orderPosition.position IsNot Nothing, CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position), Nothing) + "|" + CStr(order.ordersPositions.Count) + ". (Co-Med Posnr." + comedRow("posnr").ToString + ") ermittelt aus Artikel-Bestellnr. " & comedRow("artikelnr"), True)
										Else
											LogManager.logDebug(order.translatedDocumentName + " aus dem alten System enthält stornierte Positionen. Position " _
											+ If(orderPosition.position IsNot Nothing, CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position), Nothing) + "|" + CStr(order.ordersPositions.Count) + " (Co-Med Posnr." + comedRow("posnr").ToString + ") ermittelt aus Artikel-Bestellnr. " & comedRow("artikelnr"), True)
										End If
									End If
								End If

								' Shared suffix that identifies the row and position in later log
								' lines. The shipping unit part is left out when the position has
								' no article properties.
								Dim positionString As String = "(Artikelbestell-Nr. " & comedRow("artikelnr") & ", menge_geliefert: " &
								 comedRow("menge_geliefert") & ", Position " &
								 CStr(orderPosition.position) & ", Positions-ID " &
						   CStr(orderPosition.ordersPositionID) & If(IsNothing(orderPosition.articleProp), "", ", Verpackungseinheit: " + CStr(orderPosition.articleProp.articleMed.shippingUnit)) & ")"

								'Positionsbeschrebung

								If orderPosition.cancellation = True Then
									'Meldung erzeugen und Artikel überspringen
									LogManager.logComed(order.translatedDocumentName + " -  (Zeile " + CStr(rowCount) + ")  - Bestellposition-ID " + CStr(orderPosition.ordersPositionID) + " wurde in der Wiwamed storniert und wird daher nicht zugebucht." + positionString, True, , , True)

								ElseIf orderPosition.deliveryComplete = True Then
									LogManager.logComed(order.translatedDocumentName + ": Position " +
									  CStr(orderPosition.position) + " | " +
									  CStr(order.ordersPositions.Count) +
											  " ist bereits vollständig geliefert. ", True)
								Else
									' Every booking step below reads the shipping unit from the
									' article's med data. A position without that data therefore
									' throws and ends the whole run instead of being skipped.
									If IsNothing(DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed) Then
										Throw New Exception(order.translatedDocumentName + " - " + orderPosition.translatedDocumentName + "-  position " + CStr(orderPosition.position) + " von " + CStr(order.ordersPositions.Count) + " articleMed does not exist for this position.")
									End If
									LogManager.logComed(order.translatedDocumentName + ": Bearbeite Position " + CStr(orderPosition.position) + " (" + CStr(orderPosition.ID) + ") von " + CStr(order.ordersPositions.Count) + "..", True, True)
									' When the delivered article number differs from the ordered
									' one and the article has an external article ID, the swap is
									' recorded through addArticleTauschEntry. If recording fails,
									' the run is aborted in nightly mode or when the user picks
									' Cancel; OK continues the booking.
									If Not Object.Equals(orderPosition.orderArticleNo, comedRow("artikelnr")) Then
										If DirectCast(orderPosition, BaseClassBusinessPosition).article(True).externalArticleID IsNot Nothing Then
											LogManager.logComed(order.translatedDocumentName + ": Merke Artikeltausch vor: " + (orderPosition.orderArticleNo) + " -> " & comedRow("artikelnr"), True, True)
											If Not (addArticleTauschEntry((orderPosition.orderArticleNo), CStr(comedRow("artikelnr")))) Then
												LogManager.logComed(order.translatedDocumentName + ": Eintrag für Artikeltausch ( von " + (orderPosition.orderArticleNo) + " zu " & comedRow("artikelnr") & ") nicht erfolgreich.", True, True, , True)
												If isNightlyAutoSyncRunning OrElse MessageBoxResult.Cancel = MessageBox.Show((order.translatedDocumentName + ": Eintrag für Artikeltausch ( von " + (orderPosition.orderArticleNo) + " zu " & comedRow("artikelnr") & ") nicht erfolgreich.") & " Trotzdem fortfahren?", "Fehler in Artikeltausch.", MessageBoxButton.OKCancel) Then
													Throw New Exception("Failed to add ArticleReplacement table entry for article swapped in order " & order.translatedDocumentName & " from " & (orderPosition.orderArticleNo) & " to " & comedRow("artikelnr"))
												End If
											End If
										End If
									End If

									' Aufrueck XML
									Dim orderedAmount As Integer = Integer.Parse(CStr(comedRow("auftragsmenge")))
									' Quantities in the file are piece counts and are parsed
									' strictly, so an empty or non-numeric cell throws and ends
									' the run.
									Dim deliveredAmount As Integer = Integer.Parse(CStr(comedRow("menge_geliefert")))
									Dim cancellatedAmount As Integer = Integer.Parse(CStr(comedRow("menge_storniert")))

									' Piece counts are divided by the article's shipping unit and
									' rounded to the nearest integer, with halves going to the
									' even number. For example, at unit 10, 20 pieces give 2, 25
									' give 2 and 35 give 4. A shipping unit of 0 throws on the
									' division and ends the run.
									Dim cmOrderAmount As Integer =
									 Convert.ToInt32((CDec(orderedAmount) / CDec(
									 DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit)))

									Dim cmDeliveredAmount As Integer =
									 Convert.ToInt32((CDec(deliveredAmount) / CDec(
									 DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit)))

									' The cancelled amount is converted the same way but is only
									' written to the debug log.
									Dim cmCancellatedAmount As Integer =
								   Convert.ToInt32((CDec(cancellatedAmount) / CDec(
								   DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit)))

									' Booking needs one linked mandate position that has a
									' mandate. In this branch mandatePosition is Nothing, so the
									' log reports how many mandate positions are linked instead.
									If IsNothing(orderPosition.mandatePosition) Then
										LogManager.logComed(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": hat " + CStr(orderPosition.mandatePositionList.Count) + " Auftragspositionen verknüpft und kann daher nicht automatisch zugebucht werden." + Environment.NewLine + positionString, True, , , True)
									ElseIf IsNothing(orderPosition.mandatePosition) = False AndAlso IsNothing(orderPosition.mandatePosition.mandate) = True Then
										LogManager.logError(Nothing, order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + " -  mandatePosition.mandate is nothing.")
										LogManager.logComed(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + " -  mandatePosition.mandate is nothing.", , , , True)
									Else
										' These guards are checked in order, and each one skips
										' the position: nothing delivered after conversion, fewer
										' pieces than one shipping unit, more units than the
										' position amount, an ordered piece count that differs
										' from the position quantity, and a new total above the
										' position amount. Example: 6 pieces at unit 10 convert to
										' 1 but fail the shipping unit check, and 3 new units plus
										' 8 already delivered exceed an amount of 10.
										If cmDeliveredAmount <= 0 Then
											LogManager.logComed(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Co-Med gelieferte Menge ist 0, überspringe die Position (Abgabeeinheit: " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit) + ")", True, , , False)
										ElseIf cmDeliveredAmount < 0 Then
											Throw New Exception(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Co-Med delivered amount cannot be " + CStr(cmDeliveredAmount) + " (Abgabeeinheit: " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit) + ")" + Environment.NewLine & positionString)
										ElseIf deliveredAmount < DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit Then
											LogManager.logComed(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Co-Med gelieferte Menge (Stückzahl) ist " + CStr(deliveredAmount) + " und somit kleiner als die Comed Abgabeeinheit: " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit) + " - Position kann nicht zugebucht werden." + Environment.NewLine & positionString, True, , , True)
										ElseIf cmDeliveredAmount > DirectCast(orderPosition, BaseClassBusinessPosition).amount Then
											LogManager.logComed(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Menge in Bestellung ist " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).amount) + ", die gelieferte Menge von Co-Med ist jedoch " + CStr(cmDeliveredAmount) + "(Abgabeeinheit:  " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit) + ") - Position kann nicht zugebucht werden." + Environment.NewLine & positionString, True, , , True)
										ElseIf orderedAmount <> orderPosition.quantity Then
											LogManager.logComed(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Co-Med Auftragsmenge wurde als " & comedRow("auftragsmenge") & " angegeben, laut Bestellposition ist die Menge jedoch " & CStr(DirectCast(orderPosition, BaseClassBusinessPosition).amount) & "(Stückzahl " & CStr(orderPosition.quantity) & ") - Position kann nicht zugebucht werden. " & Environment.NewLine & positionString, True, , , True)
										ElseIf (CDec(cmDeliveredAmount) + CDec(orderPosition.deliveredAmount)) > DirectCast(orderPosition, BaseClassBusinessPosition).amount Then
											LogManager.logDebug(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": aufrueck.deliveredamount (" + CStr(cmDeliveredAmount) + ") + position.deliveredAmount (" + CStr(orderPosition.deliveredAmount) + " would be > position.amount (" + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).amount) + ") (Abgabeeinheit: " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit) + ", menge_bestellt: " & comedRow("menge_bestellt") & ")")
											LogManager.logComed(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Die gelieferte Menge " + CStr(cmDeliveredAmount) + " in aufrueck.xml + die bereits gelieferte Menge " + CStr(Math.Round(CDec(orderPosition.deliveredAmount), 1)) + " der Position übersteigt die bestellte Menge " + CStr(Math.Round(CDec(DirectCast(orderPosition, BaseClassBusinessPosition).amount), 1)) + " (Co-Med Abgabeeinheit " + CStr(Math.Round(CDec(DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit), 1)) + "), Zubuchen der Position wurde übersprungen. " & positionString, True, , , True)
										Else
											' A delivered piece count that differs from the
											' ordered piece count marks a partial delivery.
											If orderedAmount <> deliveredAmount Then
												LogManager.logComed(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Teillieferung Nr." & comedRow("teillieferung") & " Menge " & comedRow("menge_geliefert") & " von " & comedRow("auftragsmenge") & " wurde geliefert.", True)
												' A first partial delivery on a position that
												' already has a delivered amount, and was not
												' modified earlier in this run, is treated as a
												' possible repeat of the file. Nightly mode skips
												' the position; otherwise Yes skips it and No books
												' it.
												If comedRow("teillieferung") = "1" AndAlso orderPosition.deliveredAmount > 0 AndAlso orderPosition.isModified = False Then
													Dim question = order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Es handelt sich um eine erste Teillieferung (Liefermenge: " + CStr(cmDeliveredAmount) + "), in der Bestellposition ist jedoch bereits Menge " + CStr(orderPosition.deliveredAmount) + " geliefert." + Environment.NewLine + "Falls es sich hierbei um eine erneute Einspielung einer aufrueck.xml handelt, sollten Sie diese Bestellposition überspringen, damit die gelieferte Menge nicht mehrfach hochgezählt wird."
													If isNightlyAutoSyncRunning Then
														LogManager.logComed(question + " [Nachtmodus -> Position automatisch übersprungen].", True, True, , True)
														Continue For
													Else
														LogManager.logDebug("Co-med Sync Prompt: " + question)
														If MessageBoxResult.Yes = MessageBox.Show(question + Environment.NewLine + "Überspringen?", "Bereits gelieferte Teillieferung", MessageBoxButton.YesNo) Then
															LogManager.logDebug("Co-med Sync Prompt [Response=Yes]: " + question)
															LogManager.logComed(question + " -> Benutzer hat Zubuchen überspringen gewählt.", True, True, , True)
															Continue For
														Else
															LogManager.logDebug("Co-med Sync Prompt [Response=No]: " + question)
															LogManager.logComed(question + " -> Benutzer hat Zubuchen gewählt.", True, True, , True)
														End If
													End If
												End If
											End If
											If IsNothing(orderPosition.mandatePosition) Then
												LogManager.logComed(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": hat keine Auftragsposition (oder mehrer als eine Position) verknüpft." + Environment.NewLine + positionString, , , , True)
											End If
											' Each edit begins only when the object is not already
											' in edit mode, because several rows can reach the
											' same position, mandate or mandate position within
											' one order. The order is passed as owner each time.
											If Not orderPosition.editMode Then orderPosition.BeginNestedEdit(order)
											LogManager.logDebug(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Co-Med delivered amount = " + CStr(cmDeliveredAmount) + ", cancellated amount: " + CStr(cmCancellatedAmount) + " (Abgabeeinheit: " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).article(True).articleMed.shippingUnit) + "), Lieferscheindatum = " & comedRow("lieferscheindatum"))


											If Not orderPosition.mandatePosition.mandate.editMode Then
												orderPosition.mandatePosition.mandate.BeginNestedEdit(order)
											End If
											If Not orderPosition.mandatePosition.editMode Then
												orderPosition.mandatePosition.BeginNestedEdit(order)
											End If

											' Delivery note numbers are stored on the mandate
											' position's med data, so a missing med record aborts
											' the run before anything more is written.
											If IsNothing(orderPosition.mandatePosition.mandatePositionMed) Then
												Throw New Exception(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).translatedDocumentName & "Co-Med Sync: cannot set CMDeliveryNo because mandatePositionMed is nothing.")
											End If

											' Track objects for save
											If Not changedBusinessObjects.Contains(orderPosition.mandatePosition.mandate) Then
												changedBusinessObjects.Add(orderPosition.mandatePosition.mandate)
											End If

											' The external inventory location is cleared and
											' marked confirmed for every booked article. Only the
											' plain-article branch below may set it again, to the
											' order's inventory location.
											DirectCast(orderPosition, BaseClassBusinessPosition).article(True).externalInventoryLocation = Nothing
											DirectCast(orderPosition, BaseClassBusinessPosition).article(True).isLocationConfirmed = True

											' Delivery note numbers accumulate as a
											' comma-separated list, and a number already contained
											' is not added again. Example: empty plus L1 gives L1,
											' then L2 gives L1, L2, and reading L1 again leaves it
											' unchanged. An empty cell adds nothing.
											If IsNothing(orderPosition.mandatePosition.mandatePositionMed.CMDeliveryNo) Then
												orderPosition.mandatePosition.mandatePositionMed.CMDeliveryNo = ""
											End If

											If String.IsNullOrEmpty(CStr(comedRow("lieferscheinnr"))) = False AndAlso orderPosition.mandatePosition.mandatePositionMed.CMDeliveryNo.Contains(CStr(comedRow("lieferscheinnr"))) = False Then
												If Not orderPosition.mandatePosition.mandatePositionMed.editMode Then
													orderPosition.mandatePosition.BeginNestedEdit(order)
												End If
												If String.IsNullOrEmpty(orderPosition.mandatePosition.mandatePositionMed.CMDeliveryNo) = False Then
													orderPosition.mandatePosition.mandatePositionMed.CMDeliveryNo += ", "
												End If
												orderPosition.mandatePosition.mandatePositionMed.CMDeliveryNo &= comedRow("lieferscheinnr")
											End If
											' Three booking paths follow. Serial number articles
											' get one tracking number per unit, lot number
											' articles get one tracking number for all units, and
											' other articles only get an added delivered amount.
											' Each path books the units as a negative outgoing
											' drop-shipment stock rotation and raises the mandate
											' position's booked amount.
											If DirectCast(orderPosition, BaseClassBusinessPosition).article(True).isSerialNumberArticle = True Then
												If Not IsNothing(orderPosition.mandatePosition) Then
													orderPosition.mandatePosition.BeginNestedEdit(order, outBarCode:=True)
													orderPosition.mandatePosition.bookedAmount += CDec(cmDeliveredAmount)
													orderPosition.mandatePosition.dropShipmentOutgoingStockRotation = New StockRotation(True) With {.article = DirectCast(orderPosition, BaseClassBusinessPosition).article(True), .referencedObject = orderPosition.mandatePosition, .referencedID = orderPosition.mandatePosition.ID, .referencedTable = orderPosition.mandatePosition.tableName, .deliveryGUID = order.getDeliveryGUID, .packageNumber = CStr(orderRow("paketnummern")), .deliveryService = deliveryService, .rotationType = ObjectType.getStockRotationType(ObjectType.StockRotationTypes.DROPSHIPMENT_OUTGOING)}
													orderPosition.mandatePosition.dropShipmentOutgoingStockRotation.BeginNestedEdit(order, outBarCode:=True)
													orderPosition.mandatePosition.dropShipmentOutgoingStockRotation.amount = (-cmDeliveredAmount)
													' Serial numbers come as one comma-separated cell
													' and are used by index. Missing or empty ones get a
													' generated placeholder built from the order ID and
													' the current ticks. Example: 3 units with two
													' numbers in the cell give those two numbers plus
													' one placeholder.
													Dim snparts As String() = comedRow("seriennummern").ToString.Split(","c)
													For i As Integer = 0 To cmDeliveredAmount - 1
														orderPosition.newArticleTrackingNumber.amount = 1
														If snparts.Count > i AndAlso Not String.IsNullOrEmpty(snparts(i)) Then
															LogManager.logDebug(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Adding Serialnumber " + CStr(i) + " from aufrueck.xml: " + snparts(i))
															orderPosition.newArticleTrackingNumber.trackingNumber = snparts(i)
														Else
															LogManager.logDebug(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Not enough serial numbers have been given given for article " + (DirectCast(orderPosition, BaseClassBusinessPosition)).articleNo + "(" + CStr(snparts.Count) + " of " + CStr(orderPosition.newDeliveredAmount) + "):  " + CStr(snparts.Count) + " of " + CStr(orderPosition.newArticleTrackingNumber.amount))
															orderPosition.newArticleTrackingNumber.trackingNumber = "DummySN_" + CStr(order.ordersID) + "_" + CStr(Date.Now.Ticks)
														End If
														If Not IsNothing(orderPosition.mandatePosition) Then
															orderPosition.newArticleTrackingNumber.mandatePositionID = orderPosition.mandatePosition.ID
															orderPosition.newArticleTrackingNumber.mandatePosition = orderPosition.mandatePosition
															orderPosition.newArticleTrackingNumber.outgoingDate = Date.Now
															orderPosition.newArticleTrackingNumber.outgoingStockRotation = orderPosition.mandatePosition.dropShipmentOutgoingStockRotation
														End If
														' The delivered amount grows only when
														' saveCurrentTrackingNumber reports success. If
														' saving fails for every unit, the amount stays at 0
														' and triggers the exception further down.
														If orderPosition.saveCurrentTrackingNumber = True Then
															orderPosition.newDeliveredAmount += 1
														End If
													Next

													LogManager.logComed("Auftrag " + CStr(orderPosition.mandatePosition.mandateID) + " Auftragsposition " + CStr(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).position) + ": Setze lieferbare Menge (+Seriennummer) auf " + CStr(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).deliverableAmount) + ", gebuchte Menge auf " + CStr(orderPosition.mandatePosition.bookedAmount) + ". Menge: " + CStr(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).amount), True, True)
												End If

											ElseIf DirectCast(orderPosition, BaseClassBusinessPosition).article(True).isLotNumberArticle Then
												' A lot article gets a single tracking number
												' covering all delivered units. The lot comes from
												' the charge cell or a generated placeholder, and an
												' expiration date is set only when that cell parses
												' as a date.
												orderPosition.newArticleTrackingNumber.amount = cmDeliveredAmount
												If Not String.IsNullOrEmpty(CStr(comedRow("charge"))) Then
													LogManager.logDebug(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Adding Lotnumber from aufrueck.xml: " & comedRow("charge"))
													orderPosition.newArticleTrackingNumber.trackingNumber = CStr(comedRow("charge"))
												Else
													LogManager.logDebug(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": No lot number have been given given for article " + (DirectCast(orderPosition, BaseClassBusinessPosition)).articleNo + ", adding dummy lotnumber.")
													orderPosition.newArticleTrackingNumber.trackingNumber = "DummyLN_" + CStr(order.ordersID) + "_" + CStr(Date.Now.Ticks)
												End If
												Dim expDate As Date = Nothing
												If Date.TryParse(CStr(comedRow("date_expiration")), expDate) = True Then
													orderPosition.newArticleTrackingNumber.expirationDate = expDate
												End If

												If Not IsNothing(orderPosition.mandatePosition) Then
													orderPosition.mandatePosition.BeginNestedEdit(order, outBarCode:=True)
													orderPosition.newArticleTrackingNumber.mandatePositionID = orderPosition.mandatePosition.ID
													orderPosition.newArticleTrackingNumber.mandatePosition = orderPosition.mandatePosition
													orderPosition.newArticleTrackingNumber.outgoingDate = Date.Now
													' Here the stock rotation is created on the tracking
													' number and then assigned to the mandate position,
													' the reverse of the serial path. The delivered
													' amount is raised by all units at once when the
													' tracking number saves.
													orderPosition.newArticleTrackingNumber.outgoingStockRotation = New StockRotation(True) With {.article = DirectCast(orderPosition, BaseClassBusinessPosition).article(True), .referencedObject = orderPosition.mandatePosition, .referencedID = orderPosition.mandatePosition.ID, .referencedTable = orderPosition.mandatePosition.tableName, .deliveryGUID = order.getDeliveryGUID, .packageNumber = CStr(orderRow("paketnummern")), .deliveryService = deliveryService, .rotationType = ObjectType.getStockRotationType(ObjectType.StockRotationTypes.DROPSHIPMENT_OUTGOING)}
													orderPosition.newArticleTrackingNumber.outgoingStockRotation.BeginNestedEdit(order, outBarCode:=True)
													orderPosition.newArticleTrackingNumber.outgoingStockRotation.amount = (-cmDeliveredAmount)
													orderPosition.mandatePosition.bookedAmount += CDec(cmDeliveredAmount)
													orderPosition.mandatePosition.dropShipmentOutgoingStockRotation = orderPosition.newArticleTrackingNumber.outgoingStockRotation
													If (orderPosition.saveCurrentTrackingNumber = True) Then
														orderPosition.newDeliveredAmount += CDec(cmDeliveredAmount)
														LogManager.logComed("Auftrag " + CStr(orderPosition.mandatePosition.mandateID) + " Auftragsposition " + CStr(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).position) + ": Setze lieferbare Menge (+Chargennummer) auf " + CStr(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).deliverableAmount) + ", gebuchte Menge auf " + CStr(orderPosition.mandatePosition.bookedAmount) + ". Menge: " + CStr(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).amount), True, True)
													End If
												End If
											Else
												' For plain articles, the inventory location cleared
												' above is replaced by the order's location when the
												' order has one.
												If IsNothing(order.inventoryLocation) = False Then
													DirectCast(orderPosition, BaseClassBusinessPosition).article(True).externalInventoryLocation = order.inventoryLocation
													DirectCast(orderPosition, BaseClassBusinessPosition).article(True).isLocationConfirmed = True
												End If
												orderPosition.newDeliveredAmount += CDec(cmDeliveredAmount)
												If Not IsNothing(orderPosition.mandatePosition) Then
													orderPosition.mandatePosition.dropShipmentOutgoingStockRotation = New StockRotation(True) With {.article = DirectCast(orderPosition, BaseClassBusinessPosition).article(True), .referencedObject = orderPosition.mandatePosition, .referencedID = orderPosition.mandatePosition.ID, .referencedTable = orderPosition.mandatePosition.tableName, .deliveryGUID = order.getDeliveryGUID, .packageNumber = CStr(orderRow("paketnummern")), .deliveryService = deliveryService, .rotationType = ObjectType.getStockRotationType(ObjectType.StockRotationTypes.DROPSHIPMENT_OUTGOING)}
													orderPosition.mandatePosition.dropShipmentOutgoingStockRotation.BeginNestedEdit(order, outBarCode:=True)
													orderPosition.mandatePosition.dropShipmentOutgoingStockRotation.amount = -(cmDeliveredAmount)
													' The deliverable amount is recomputed as the
													' earlier value plus this delivery. For example, 2
													' before and 3 delivered give 5, and the booked
													' amount is raised by the same 3.
													Dim previousDeliverableAmount As Decimal = CDec(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).preDeliverableAmount)
													DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).deliverableAmount = cmDeliveredAmount + previousDeliverableAmount
													orderPosition.mandatePosition.bookedAmount += CDec(cmDeliveredAmount)
													LogManager.logComed("Auftrag " + CStr(orderPosition.mandatePosition.mandateID) + " Auftragsposition " + CStr(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).position) + ": Setze lieferbare Menge auf " + CStr(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).deliverableAmount) + ", gebuchte Menge auf " + CStr(orderPosition.mandatePosition.bookedAmount) + ". Menge: " + CStr(DirectCast(orderPosition.mandatePosition, BaseClassBusinessPosition).amount), True, True)
												End If
											End If

											' The mandate position's delivery date is set to the
											' current time only once it reports complete delivery.
											' The order position always takes the delivery note
											' date from the file, and an unparseable date throws
											' and ends the run.
											If orderPosition.mandatePosition.deliveryComplete = True Then
												orderPosition.mandatePosition.deliveryDate = Date.Now
											End If
											orderPosition.deliveryDate = Date.Parse(CStr(comedRow("lieferscheindatum")))

											' Final check that one of the booking paths actually
											' raised the delivered amount.
											If orderPosition.newDeliveredAmount = 0 Then
												Throw New Exception(order.translatedDocumentName + " Position " + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Neue gelieferte Menge setzen fehlgeschlagen (immer noch 0).")
											End If

											' The article must hold a stock rotation that has no
											' ID yet; a missing rotation, or one with an ID,
											' throws. Only rotations of drop-shipment outgoing or
											' incoming stock type receive the package number and
											' carrier.
											If IsNothing(DirectCast(orderPosition, BaseClassBusinessPosition).article(True).stockRotation) OrElse DirectCast(orderPosition, BaseClassBusinessPosition).article(True).stockRotation.stockRotationID IsNot Nothing Then
												Throw New Exception(DirectCast(orderPosition, BaseClassBusinessPosition).translatedDocumentName + ": No stockrotations found ")
											Else
												Dim articleStockRotations = DirectCast(orderPosition, BaseClassBusinessPosition).article(True).stockRotation
												If IsNothing(articleStockRotations) Then Throw New Exception(order.translatedDocumentName + " Position" + CStr(DirectCast(orderPosition, BaseClassBusinessPosition).position) + ": Failed to get stockrotation from " + CType(DirectCast(orderPosition, BaseClassBusinessPosition).article(True), BaseClassData).translatedDocumentName + "  cannot continue.")

												If articleStockRotations.rotationType.typeToken = ObjectType.stockRotationTypeTokens(StockRotationTypes.DROPSHIPMENT_OUTGOING) OrElse articleStockRotations.rotationType.typeToken = ObjectType.stockRotationTypeTokens(StockRotationTypes.INCOMING_STOCK) Then
													If articleStockRotations.editMode = False Then articleStockRotations.BeginNestedEdit(order, outBarCode:=True)
													articleStockRotations.packageNumber = CStr(orderRow("paketnummern"))
													articleStockRotations.deliveryService = deliveryService
												End If
											End If
										End If
									End If
								End If
							Else
								Continue For
							End If
						Next
					Next
					' Collects the validation messages of all changed objects; a non-empty result
					' blocks saving.
					Dim saveError As String = ""
					' An order that went into edit mode but has no changes is cancelled here,
					' which sends it into the no-changes branch below.
					If order.editMode AndAlso order.isModified = False Then
						LogManager.logComed(order.translatedDocumentName + " wurde bearbeitet, es sind aber keine Änderungen vorhanden.", True, True)
						order.CancelEdit(order)
					End If
					' This branch is also reached when the order edit was cancelled during row
					' matching; the list is cleared without saving.
					If changedBusinessObjects.Count = 0 OrElse order.editMode = False Then
						LogManager.logComed(order.translatedDocumentName + ": Keine Änderungen zum Speichern in der Datenbank gefunden.", True, True)
						changedBusinessObjects.Clear()
					Else
						For Each o As BaseClassData In changedBusinessObjects
							If o.Error <> "" Then
								saveError += o.translatedDocumentName + " kann nicht gespeichert werden, da sie Fehler enthält: " + Environment.NewLine + o.Error + " "
							End If
						Next
						' Any validation error cancels the edits of every collected object, each
						' through the object that started its edit, and skips saving this order.
						' Processing continues with the next order row.
						If (String.IsNullOrEmpty(saveError) = False) Then
							For Each o As BaseClassData In changedBusinessObjects
								o.CancelEdit(o.editedByObject)
							Next
							changedBusinessObjects.Clear()
							LogManager.logComed(order.translatedDocumentName + ": Speichern nicht möglich. " + saveError, True, True, , True)
						ElseIf Not BaseClassData.SaveObjects(changedBusinessObjects, True) Then
							Throw New Exception("Bestellung speichern fehlgeschlagen.")
						Else
							LogManager.logComed(order.translatedDocumentName + " wurde gespeichert.", True)
							success += 1
							changedBusinessObjects.Clear()
						End If
					End If
				Next


				' Reached only after every order row was processed. The file is archived only on
				' this path, so a run that failed or found missing tables leaves the file in
				' place.
				LogManager.logComed(CStr(orderRowCount) + " Co-med-Lieferungen mit " + CStr(ds.Tables("position").Rows.Count) + " Gesamt-Positionen aktualisiert, " + CStr(success) + " Bestellungen gespeichert", True, True, True)
				LogManager.logComed("AUFRUECK-Verarbeitung ENDE****", True)
				archiveFiles(1, transferFilenames(ComedFileType.CoMedOrderReturn))
			End If

			Return success
		Catch ex As Exception
			' Any exception, including the user's cancel, is logged with the current row number.
			' Execution then runs the Finally block and reaches the Return Nothing at the end.
			LogManager.logComed("Fehlgeschlagen: Aufrueck verarbeiten - Zeile " + CStr(rowCount) + ". " + If(changedBusinessObjects.Count > 0, "Bearbeitung der Bestellungen abgebrochen.", "") + Environment.NewLine + ex.Message, True, , , True)
			LogManager.logError(ex, "Fehlgeschlagen: Aufrueck verarbeiten - Zeile " + CStr(rowCount) + ". " + If(changedBusinessObjects.Count > 0, "Bearbeitung der noch nicht gespeicherten Bestellungen abgebrochen.", ""), , Not isNightlyAutoSyncRunning)
		Finally
			' Cancels the edits of the order in progress and its mandates when the run stopped
			' mid-order; after a save or a discard, the list is already empty.
			For Each o As BaseClassData In changedBusinessObjects
				If o.editMode = True Then
					o.CancelEdit(o.editedByObject)
				End If
			Next
			toggleDisableStuff(False)
		End Try
		' Only reached after the Catch block, since the Try block returns on both of its paths.
		Return Nothing
	End Function

End Class
