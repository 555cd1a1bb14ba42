' Builds the XML batch file of purchase orders for the external order transmission, then writes it
' to the upload location that the sync process reads. Orders with no open positions are skipped.
' Each remaining order becomes an "auftrag" element holding header fields, a delivery address, an
' invoice address and one "position" element per open line. The document is first saved to a
' temporary file. It is then copied line by line into the real batch file, with a DOCTYPE line
' inserted after the XML declaration, and the temporary file is deleted.
Imports System.IO
Imports System.Windows
Imports DorraRel
Imports DorraRel.CoMedRemoteServiceReference
Imports DorraRel.Constants
Imports DorraRel.HelperClasses
Imports ShContainerRef

Partial Public Class CoMedSync
    Inherits BaseSync

#Region "Class variables"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True once the batch file has been written and False if any step inside the Try
    ''' failed; those failures are logged and swallowed. An empty list still produces a file whose
    ''' "stapel" root has no children.
    ''' </summary>
    Private Function stapel_erstellen(orderList As List(Of Orders)) As Boolean
        ' This check sits before the Try, so a missing sync path reaches the caller as an
        ' exception rather than as a False result.
        If String.IsNullOrEmpty(localSyncPath) Then
            Throw New Exception("stapel_erstellen: Co-Med Transmission path not set.")
        End If
        ' The temporary file lives in the upload folder next to the final file, and its name is
        ' reused on every run, so each call overwrites the previous one.
        Dim auftragXMLFileTMP As String = localUploadPath + "auftragTMP.xml"
        Dim XmlDoc As New Xml.XmlDocument
        Try
            LogManager.logComedSync("Erstelle Auftrag XML-Dokument (Stapeldatei) für " & orderList.Count & " Bestellungen an Co-Med", True, True, False, False)

            With XmlDoc
                ' The declaration is inserted before the root after the root is appended. This
                ' makes it the first line of the saved file, which the copy step at the end relies
                ' on.
                Dim dec = .CreateXmlDeclaration("1.0", "ISO-8859-1", Nothing)
                Dim root = .CreateNode(Xml.XmlNodeType.Element, "stapel", "")
                .AppendChild(root)
                .InsertBefore(dec, root)

                'iterate through orders
                For Each order As Orders In orderList
                    'only those which have positons that are not cancelled or already delivered completely
                    If order.ordersPositions.Any(Function(x) Not x.cancellation AndAlso Not x.deliveryComplete) Then
                        ' Appended to the root straight away; if validation below throws, the
                        ' document is simply never saved.
                        Dim orderNode As Xml.XmlElement = .createElement("auftrag")
                        root.appendchild(orderNode)

                        'Validate USTID (max. 20 chars)
                        If Not IsNothing(order.invoiceCustomer) AndAlso order.invoiceCustomer.VATNumber.Length > 20 Then
                            ' Thrown inside the Try, so one oversized VAT number aborts the whole
                            ' batch: the catch logs it, returns False, and no file is written.
                            Throw New Exception($"VAT Number (USTID) of Invoice Customer {order.invoiceCustomer.translatedDocumentName} cannot be > 20 chars ({order.invoiceCustomer.VATNumber})")
                        End If

                        ' Insertion order is significant. The first eight entries (kunde through
                        ' ustid) are written before the address blocks, and everything added later
                        ' goes after them, so new header fields must be added below ustid. The
                        ' code relies on ElementAt following insertion order, which holds only as
                        ' long as nothing is removed.
                        Dim orderDictionary = New Dictionary(Of String, String) From {
                            {"kunde", SystemOptionsManager.ComedUsername},       'x Auftrags Kundennummer
                            {"kundenbestellnr", order.ordersID}, 'Interne ERP-Auftragsnr 
                            {"modus", If(order.deliveryCustomerID = SystemOptionsManager.OwnCustomerID, "H", "E")},       'Lieferart E/H (H=Haus E=Extern) 
                            {"referenznr", order.ordersID}, 'x interne ERP-Auftragsnr als eindeutige Referenz je Auftrag vgl. mit kundenbestellnr
                            {"lieferbedingungen", "000"},    'Frei Haus Standard
                            {"lieferkunde", If(order.deliveryCustomerID = SystemOptionsManager.OwnCustomerID, SystemOptionsManager.ComedUsername, order.deliveryCustomerID)},         '0 wenn unterschiedlich Rechnungskunde
                            {"rechnungskunde", If(order.invoiceCustomerID = SystemOptionsManager.OwnCustomerID, SystemOptionsManager.ComedUsername, order.invoiceCustomerID)},       '0 wenn unterschiedlich Lieferkunde x Rechnugskundenummer
                            {"ustid", If(Not IsNothing(order.invoiceCustomer), order.invoiceCustomer.VATNumber, "")} 'Nur Firma ohne - erlaubt
                        }

                        'Agent: first agent of the mandates, otherwise agent of the delivery customer
                        Dim agent As ACLs.Users = Nothing
                        ' Takes the agent of the first mandate that has one. The delivery
                        ' customer's agent is used only when no mandate supplies an agent, and if
                        ' neither exists the three agent fields below become empty.
                        For Each mandate As Mandate In order.mandateList
                            If Not IsNothing(mandate.agent) Then
                                agent = mandate.agent
                                Exit For
                            End If
                        Next
                        If IsNothing(agent) AndAlso Not IsNothing(order.deliveryCustomer) AndAlso Not IsNothing(order.deliveryCustomer.agent) Then
                            agent = order.deliveryCustomer.agent
                        End If

                        orderDictionary.Add("vertreter", If(Not IsNothing(agent), agent.agentID, "")) 'Vertreterkennung Co-Med  ' auf der Rechnung
                        orderDictionary.Add("vertreter_name1", If(Not IsNothing(agent), agent.fullName, "")) 'x Name des Anfordnden   'auf der Rechnung
                        orderDictionary.Add("vertreter_name2", "") 'zusätzlicher Name   'auf der Rechnung
                        orderDictionary.Add("vertreter_durchwahl", If(Not IsNothing(agent), agent.phoneNo, "")) 'Tel oder Email (auf Rechnung) NB18287
                        orderDictionary.Add("vertreter_email", "") 'Tel oder Email (auf Rechnung) NB18287
                        orderDictionary.Add("quartal", "") 'Quartal Kz. des Auftrages wird variabel für Rabatischub genutzt
                        orderDictionary.Add("spediteur_kz", "") 'Optional es kann durch das Eingabefeld Auftrag der Liefertdienst vergeben werden. Der oder die mögichen Kennzeichen bekommt man vorher mitgeteilt

                        'Spediteur
                        Dim deliveryService As Dictionary = order.deliveryService
                        ' The key is already present with an empty value, so a match below
                        ' overwrites it in place and it stays in the trailing part of the header.
                        If Not IsNothing(deliveryService) Then
                            'find number 

                            For Each spediteurNumber In comedSpediteurNumbers
                                ' Compares case-insensitively against both the delivery service
                                ' value and its description. For example, a description "DHL"
                                ' matches a table value "dhl".
                                If Object.Equals(spediteurNumber.Value.ToLower, deliveryService.value.ToLower) OrElse Object.Equals(spediteurNumber.Value.ToLower, deliveryService.description.ToLower) Then
                                    ' Shows a modal dialog for every matching order, so batch
                                    ' creation blocks until the user answers. Cancel keeps
                                    ' spediteur_kz empty.
                                    If MessageBoxResult.OK = MessageBox.Show($"{order.translatedDocumentName}: Als Co-Med Lieferdienst '{deliveryService.description}' ({spediteurNumber.Key}) vorgeben?", "Lieferdienst vorgeben", MessageBoxButton.OKCancel) Then
                                        LogManager.logDebug($"{order.translatedDocumentName}: Als Co-Med Lieferdienst/Spediteur wurde {deliveryService.description} ({spediteurNumber.Key}) vorgegeben.", True, Nothing)
                                        orderDictionary("spediteur_kz") = spediteurNumber.Key
                                    Else
                                        LogManager.logDebug($"{order.translatedDocumentName}: Als Co-Med Lieferdienst/Spediteur wäre {deliveryService.description} ({spediteurNumber.Key}) vorgegeben aber der Benutzer hat dies abgebrochen.", True, Nothing)
                                    End If
                                    ' Either answer ends the search, so only the first matching
                                    ' table entry is ever offered.
                                    Exit For
                                End If
                            Next
                        End If

                        'Order date 
                        orderDictionary.Add("datum", order.documentDate.ToString(nordaRelDateFormat))

                        'Delievery date

                        If order.fixedDate IsNot Nothing AndAlso order.fixedDate.Value.Year >= Date.Today.Year Then
                            ' A fixed date is sent only if its year is the current year or later.
                            ' A fixed date from last year falls to the else branch and is sent as
                            ' a single space.
                            orderDictionary.Add("lieferdatum", order.fixedDate.Value.ToString(nordaRelDateFormat))
                        Else
                            orderDictionary.Add("lieferdatum", " ")
                        End If

                        ' The header text is sanitized for XML and cut to the shared maximum text
                        ' length.
                        orderDictionary.Add("bemerkung", StringHelper.sanitizeForXML(order.headerText, " ", nordaRelMaxTextLength))    'Kopftext 
                        ' The boolean becomes 1 or 0 and is stored in the string dictionary as "1"
                        ' or "0".
                        orderDictionary.Add("komplett", Convert.ToInt32(order.onlyCompleteDelivery))

                        'First of 8 required elements: only output value
                        For i = 0 To 7
                            ' Writes only indexes 0 to 7, the header fields that precede the
                            ' addresses. Indexes 8 onward are written after the address blocks.
                            Dim member As KeyValuePair(Of String, String) = orderDictionary.ElementAt(i)
                            Dim elem As Xml.XmlElement = .CreateElement(member.Key)
                            ' Empty values become a single space, so each element is written with
                            ' content instead of as an empty element.
                            elem.InnerText = If(String.IsNullOrEmpty(member.Value), " ", member.Value)
                            If Len(elem.InnerText) = 0 Then elem.InnerText = " "
                            orderNode.appendChild(elem)
                        Next

                        '"lieferanschrift" | "rechnungsanschrift tree elements"
                        'es muss mindestens ein Eintrag existent sein
                        Dim lieferadresse As Xml.XmlElement = .CreateElement("lieferanschrift")
                        orderNode.appendChild(lieferadresse)
                        ' The address dictionary comes from getDictionaryForAddress, which
                        ' combines the customer with its separate delivery address. Its keys
                        ' become the child element names in the order returned.
                        Dim deliveryDict = getDictionaryForAddress(order.deliveryCustomer, order.deliveryAddress)
                        For i = 0 To deliveryDict.Count - 1
                            Dim member As KeyValuePair(Of String, String) = deliveryDict.ElementAt(i)
                            Dim elem As Xml.XmlElement = .CreateElement(member.Key)
                            ' Unlike the header fields, address values of "0" are also replaced by
                            ' a space, so a zero placeholder never appears in an address.
                            elem.InnerText = If(String.IsNullOrEmpty(member.Value) OrElse member.Value = "0", " ", member.Value)
                            lieferadresse.appendChild(elem)
                        Next

                        'Invoice Address
                        Dim invoiceAddress As Xml.XmlElement = .CreateElement("rechnungsanschrift")
                        orderNode.appendChild(invoiceAddress)
                        ' Builds the invoice block the same way from the invoice customer and
                        ' invoice address.
                        Dim invoiceDict = getDictionaryForAddress(order.invoiceCustomer, order.invoiceAddress)
                        For i = 0 To invoiceDict.Count - 1
                            Dim member As KeyValuePair(Of String, String) = invoiceDict.ElementAt(i)
                            Dim elem As Xml.XmlElement = .CreateElement(member.Key)
                            elem.InnerText = If(String.IsNullOrEmpty(member.Value) OrElse member.Value = "0", " ", member.Value)
                            invoiceAddress.appendChild(elem)
                        Next

                        'all remaining order elements (from index 8 on) as elements
                        For i = 8 To orderDictionary.Count - 1
                            ' Writes the remaining header fields after both address blocks: the
                            ' agent fields, quartal, spediteur_kz, datum, lieferdatum, bemerkung
                            ' and komplett, in that order.
                            Dim member As KeyValuePair(Of String, String) = orderDictionary.ElementAt(i)
                            Dim elem As Xml.XmlElement = .CreateElement(member.Key)
                            elem.InnerText = If(String.IsNullOrEmpty(member.Value), " ", member.Value)
                            If Len(elem.InnerText) = 0 Then elem.InnerText = " "
                            orderNode.appendChild(elem)
                        Next

                        'positions
                        Dim positionsNode As Xml.XmlElement = .CreateElement("positionen")
                        orderNode.appendChild(positionsNode)
                        ' The filter already drops cancelled positions, while positions that are
                        ' fully delivered are skipped inside the loop.
                        For Each ordersPosition As OrdersPosition In order.ordersPositions.FindAll(Function(x) Not x.cancellation)
                            'In Co-Med Transmission with Microsoft SQL Server (NARTPRD etc) positions with cancellation = 1 will be
                            'ignored. So: can be passed without problems without doubling deliveries
                            If ordersPosition.cancellation Then
                                LogManager.logDebug($"{ordersPosition.translatedDocumentName}Skipping cancellated position no.{ordersPosition.position}", True, Nothing)
                                Continue For
                            End If
                            If ordersPosition.deliveryComplete Then
                                LogManager.logDebug($"{ordersPosition.translatedDocumentName}Skipping position no.{ordersPosition.position} because deliveryComplete = true.", True, Nothing)
                                Continue For
                            End If

                            Dim fullText As String = ""


                            ' A customer-specific article text for the delivery customer takes
                            ' precedence over the position's own text.
                            If Not IsNothing(order.deliveryCustomer) AndAlso Not IsNothing(order.deliveryCustomer.customerArticleDescriptionList) AndAlso order.deliveryCustomer.customerArticleDescriptionList.Count > 0 Then
                                'Auf dem Lieferschein des Zwischenhändlers sind alle Bestellschlüssel des jeweiligen Endkunden in gemeinsamer Übersicht aufgeführt
                                'Referenznummer: Artikelnummer || Bestellnummer || Positionsnummer(internenr) x
                                'Artikelbezug || Bemerkung: alle Bestellschlüssel in gemeinsamer Übersicht und Rechnung verdichten
                                LogManager.logDebug($"{order.deliveryCustomer.customerArticleDescriptionList.Count} customerarticledescriptions found.", True, Nothing)
                                For Each customerArticleDescription In order.deliveryCustomer.customerArticleDescriptionList
                                    ' Only the first description whose article ID matches the
                                    ' position's article is used.
                                    If customerArticleDescription.articleID = ordersPosition.articleID Then
                                        If Not String.IsNullOrWhiteSpace(customerArticleDescription.customerArticleNo) Then
                                            ' With customer article number "A12" and description
                                            ' "Gauze", fullText becomes " A12 - Gauze", which is
                                            ' trimmed below to "A12 - Gauze". With only a
                                            ' description it ends up as "- Gauze".
                                            fullText += $" {customerArticleDescription.customerArticleNo}"
                                        End If
                                        If Not String.IsNullOrWhiteSpace(customerArticleDescription.description) Then
                                            fullText += $" - {customerArticleDescription.description}"
                                        End If
                                        Exit For
                                    End If
                                Next

                            End If

                            ' Falls back to the position's own full text when no customer
                            ' description produced any text.
                            If String.IsNullOrWhiteSpace(fullText) Then fullText = ordersPosition.fullText

                            'Only take the mandate ID if there's still no text
                            If String.IsNullOrWhiteSpace(fullText) AndAlso Not IsNothing(ordersPosition.mandatePosition) AndAlso Not IsNothing(ordersPosition.mandatePosition.mandateID) Then
                                ' The mandate ID is used only as a last resort, when both the
                                ' customer description and the position text are blank.
                                fullText &= "| Kunden-Auftragsnr.: " & ordersPosition.mandatePosition.mandateID
                            End If

                            fullText = Trim(fullText)

                            ' Unlike the order header, this dictionary is written in a single
                            ' pass, so its entry order is exactly the element order inside
                            ' "position".
                            Dim positionDictionary As New Dictionary(Of String, String) From {
                                    {"kunde", SystemOptionsManager.ComedUsername},
                                    {"kundenbestellnr", ordersPosition.ordersID}, 'Interne ERP-Auftragsnr 
                                    {"referenznr", ordersPosition.ordersPositionID}, 'ERP-Auftragspositionsnr als eindeutige Referenz je Auftrag vgl. mit kundenbestellnr im Wechsel zulässig
                                    {"posnr", ordersPosition.position},
                                    {"artikelnr", ordersPosition.orderArticleNo},
                                    {"katalognr", If((SystemOptionsManager.ComedTransmitCatalogNo AndAlso Not IsNothing(ordersPosition.article(True).articleMed) AndAlso Not String.IsNullOrWhiteSpace(ordersPosition.article(True).articleMed.cmCatalogNo) AndAlso ordersPosition.article(True).articleMed.cmCatalogNo <> "0"), ordersPosition.article(True).articleMed.cmCatalogNo, "")}, 'catalog number but only if option checked
                                    {"artikeltext", StringHelper.sanitizeForXML(ordersPosition.description & " " & ordersPosition.description2, " ", 100)},
                                    {"auftragsmenge", ordersPosition.quantity.ToString("0.##", Globalization.CultureInfo.InvariantCulture)},
                                    {"ve", "0"},
                                    {"liefer_kw", ""},
                                    {"vk", "0"},
                                    {"preiseinheit", "0"},
                                    {"strecke", "0"},
                                    {"datum", ordersPosition.orders.documentDate.ToString(nordaRelDateFormat)},
                                    {"bemerkung", StringHelper.sanitizeForXML(fullText, " ", nordaRelMaxTextLength)}
                                }

                            Dim positionNode As Xml.XmlElement = .CreateElement("position")
                            positionsNode.appendChild(positionNode)
                            For Each key In positionDictionary.Keys
                                Dim elem As Xml.XmlElement = .CreateElement(key)
                                ' Each value is looked up by key while iterating the key
                                ' collection, which is safe because the dictionary is not modified
                                ' inside the loop.
                                elem.InnerText = If(String.IsNullOrEmpty(positionDictionary(key)), " ", positionDictionary(key))
                                If Len(elem.InnerText) = 0 Then elem.InnerText = " "
                                positionNode.appendChild(elem)
                            Next

                        Next

                    Else
                        ' An order with no open position produces no "auftrag" element, only this
                        ' log entry.
                        LogManager.logComedSync(order.translatedDocumentName & ": Keine Positionen vorhanden", True, True, False, False)
                    End If

                Next

                ' The root's child count equals the number of orders actually written, which can
                ' be smaller than orderList.Count.
                LogManager.logComedSync($"Speichere Stapeldatei für {root.ChildNodes.Count} Aufträge unter {auftragXMLFileTMP}", True, True, False, False)
                .Save(auftragXMLFileTMP)
            End With

            'copy content including the xml declaration and the DOCTYPE to the real file auftrag.xml
            Dim fileHandlerDestination As Int32 = FreeFile()
            ' The destination is opened before the second FreeFile call. FreeFile returns the next
            ' unused file number, so calling it only after this open gives the origin file a
            ' different number.
            FileOpen(fileHandlerDestination, auftragXMLPath, OpenMode.Output)    ' auftrag.xml
            Dim fileHandlerOrigin As Int32 = FreeFile()
            FileOpen(fileHandlerOrigin, auftragXMLFileTMP, OpenMode.Input)    ' auftragTMP.xml
            ' The first line of the saved file is the XML declaration, so writing it first and the
            ' DOCTYPE next places the DOCTYPE after the declaration and before the root element.
            Dim strLine As String = LineInput(fileHandlerOrigin)
            PrintLine(fileHandlerDestination, strLine)
            PrintLine(fileHandlerDestination, "<!DOCTYPE stapel SYSTEM "" http://www.co-med-sulzbach.de/auftrag.dtd"">")
            Do While Not EOF(fileHandlerOrigin)
                strLine = LineInput(fileHandlerOrigin)
                PrintLine(fileHandlerDestination, strLine)
            Loop
            FileClose(fileHandlerOrigin)
            FileClose(fileHandlerDestination)
            ' The temporary file is removed only after both handles are closed, so a successful
            ' run leaves just the final batch file.
            My.Computer.FileSystem.DeleteFile(auftragXMLFileTMP)
            Return True
        Catch ex As Exception
            ' Any failure from building, saving, copying or deleting ends up here. The caller sees
            ' only False, and a partly written destination file may remain.
            LogManager.logError(ex, "Failed in stapel_erstellen", True, False)
            Return False
        End Try

    End Function


#End Region

End Class
