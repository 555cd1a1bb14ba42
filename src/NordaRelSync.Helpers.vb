' Shared helpers for a data exchange that runs through files: they split article text into three
' description fields, map a customer address to keyed values, read matching XML transfer files
' into one DataSet and move processed files into a dated archive folder. transferFilenames links
' each ComedFileType to the file name or search pattern that getComedDataset and archiveFiles look
' for, so it has to be assigned before either is called. When reading with archiving, each parsed
' file is passed to archiveFiles with mode 1, the in folder. The waitScreen property hands out a
' progress window and swaps in any replacement window that window reports.
' handleWaitScreenCloseEvent uses currentBackgroundThread to pause the running job and let the
' user cancel it.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Xml
Imports RBControl

Partial Public Class NordaRelSync

    ''' <summary>
    ''' Passing True turns off both the progress messages from the database manager and the handling
    ''' of temporary objects; False turns both back on.
    ''' </summary>
    Private Shared Sub toggleDisableStuff(ByVal disabled As Boolean)
        DBs.DataBaseManager.ProgressMessagesEnabled = Not disabled
        TempObjectManager.TempObjectsEnabled = Not disabled
    End Sub

    ''' <summary>
    ''' Splits text over description, description2 and fullText, breaking after the last space
    ''' inside each 49-character window so words are not cut; fullText takes the rest with no length
    ''' limit. Example: 60 characters whose last early space is at index 44 give a 45-character
    ''' line1 ending in that space, a 15-character line2 and an empty line3.
    ''' </summary>
    Public Shared Sub zerpflueckeArtikeltext(ByRef exta As ExternalArticle, ByVal text As String)
        Try
            ' Null or empty text leaves the article as it is.
            If String.IsNullOrEmpty(text) Then Exit Sub
            ' The comparison ignores spaces and only logs; the text is still split and written
            ' again.
            If (Equals((exta.description & exta.description2 & exta.fullText).Replace(" ", ""), text.Replace(" ", ""))) Then
                LogManager.logDebug(exta.translatedDocumentName & " Artikel.Text did not change.")
            End If
            text = Trim(text)
            Dim line1 As String
            Dim line2 As String
            Dim line3 As String
            line1 = If(text.Length > COLSIZE_ARTICLE_DESCRIPTION, text.Substring(0, 49), text)
            line2 = ""
            line3 = ""
            If text.Length > COLSIZE_ARTICLE_DESCRIPTION Then
                Dim spaceIndex As Integer
                If line1.Contains(" ") Then
                    spaceIndex = line1.LastIndexOf(" ") + 1
                Else
                    ' With no space in the first 49 characters the cut is made at 50. Example: 120
                    ' characters without spaces become 50 in line1, 49 in line2 and the remaining
                    ' 21 in line3.
                    spaceIndex = COLSIZE_ARTICLE_DESCRIPTION
                End If
                line1 = text.Substring(0, spaceIndex)
                ' A second break is searched only when more than 50 characters remain after line1;
                ' otherwise the whole remainder goes to line2.
                If text.Length > spaceIndex + COLSIZE_ARTICLE_DESCRIPTION Then
                    line2 = text.Substring(spaceIndex, 49)
                    If line2.Contains(" ") Then
                        ' spaceIndex now counts within line2, so line1.Length is added to find
                        ' where line3 starts in text.
                        spaceIndex = line2.LastIndexOf(" ") + 1
                        line2 = line2.Substring(0, spaceIndex)
                        line3 = text.Substring(spaceIndex + line1.Length)
                    Else
                        line3 = text.Substring(spaceIndex + line2.Length)
                    End If
                Else
                    line2 = text.Substring(spaceIndex)
                End If
            End If
            ' The three fields are assigned only after every substring succeeded, so an exception
            ' leaves the article unchanged.
            exta.description = line1
            exta.description2 = line2
            exta.fullText = line3
        Catch ex As Exception
            LogManager.logError(ex, "Fehler beim Ändern von Externer Artikeltext.")
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing after logging when customer or address is missing. Otherwise it returns a
    ''' dictionary with fixed German keys for title, three name lines, street, country, postcode and
    ''' city. Country codes use the two-letter token, except that DE becomes D, and a missing
    ''' country falls back to D; for example AT stays AT.
    ''' </summary>
    Private Shared Function getDictionaryForAddress(ByVal customer As Customer, ByVal address As Address) As Dictionary(Of String, String)
        If (IsNothing(customer)) Then
            LogManager.logError(Nothing, "Can't create address data, customer is empty")
            Return Nothing
        End If
        If (IsNothing(address)) Then
            LogManager.logError(Nothing, "Can't create address data, address is empty")
            Return Nothing
        End If

        Dim dic As New Dictionary(Of String, String)

        dic.Add("anrede", customer.title)
        dic.Add("name1", customer.name1)
        dic.Add("name2", customer.name2)
        dic.Add("name3", customer.name3)
        dic.Add("strasse", address.street)
        If (Not IsNothing(address.countryCode)) Then
            If (Equals(address.countryCode.countryTokenA2, "DE")) Then
                dic.Add("land_kz", "D")
            Else
                dic.Add("land_kz", address.countryCode.countryTokenA2)
            End If
        Else
            LogManager.logDebug(address.translatedDocumentName & " von " & customer.translatedDocumentName & " hat kein Länderkennzeichen angegeben, setzte Co-Med land_kz = 'D'")
            dic.Add("land_kz", "D")
        End If
        dic.Add("plz", address.postcode)
        dic.Add("ort", address.location)
        Return dic
    End Function


    ''' <summary>
    ''' Width of one article description field. zerpflueckeArtikeltext compares text length against
    ''' it but slices 49 characters when searching for a break.
    ''' </summary>
    Private Const COLSIZE_ARTICLE_DESCRIPTION As Integer = 50
    ''' <summary>
    ''' File name or search pattern for each transfer file type, shared by getComedDataset and
    ''' archiveFiles.
    ''' </summary>
    Private Shared transferFilenames As Dictionary(Of ComedFileType, String)
    ''' <summary>
    ''' Job thread that handleWaitScreenCloseEvent pauses, resumes or aborts.
    ''' </summary>
    Private Shared currentBackgroundThread As Thread


    ''' <summary>
    ''' Moves the files matching filePathOrName into the archiv subfolder, adding the date as
    ''' yyyyMMdd before the extension. The source is the out folder when modusInOut is 0 and the in
    ''' folder for any other value. The transmission path is joined without a separator, so it needs
    ''' a trailing one. Any error, including an unset path, is logged and not thrown.
    ''' </summary>
    Private Shared Sub archiveFiles(modusInOut As Integer, Optional filePathOrName As String = "")
        Dim outputStr As String = ""
        ' Test mode leaves every file in place.
        If (COMED_TEST_MODE) Then
            LogManager.logDebug("COMED_TEST_MODE: Archivierung von " & filePathOrName & " wird übersprungen.")
            Exit Sub
        End If

        ' ComedTransmissionPath + out
        ' ComedTransmissionPath + in
        Dim comedInOutPath As String = SystemOptionsManager.ComedTransmissionPath & If(modusInOut = 0, "out", "in")
        Try
            'check if transmission path is specified
            If (String.IsNullOrEmpty(SystemOptionsManager.ComedTransmissionPath)) Then
                Throw New Exception("SystemOptions.ComedTransmissionPath (database table SysOpt) is not set.")
            End If
            'check if in and out dirs exist
            If Not My.Computer.FileSystem.DirectoryExists(comedInOutPath) Then
                My.Computer.FileSystem.CreateDirectory(comedInOutPath)
            End If
            'check if archiv dir exists
            If Not My.Computer.FileSystem.DirectoryExists(comedInOutPath & "\archiv") Then
                My.Computer.FileSystem.CreateDirectory(comedInOutPath & "\archiv")
            End If

            Dim filename As String = filePathOrName
            If String.IsNullOrEmpty(filePathOrName) Then
                LogManager.logDebug("auftragarchiv: No filename specified.")
            ElseIf filePathOrName.Contains("\") Then
                ' A full path is cut to its file name, which then serves as the search pattern
                ' inside the chosen folder, not in the path's own folder.
                filename = Path.GetFileName(filePathOrName)
            Else
                If Dir(comedInOutPath & "\" & filePathOrName) = "" Then
                    LogManager.logDebug("auftragarchiv: No file for " & filePathOrName & " found.")
                End If
            End If

            'search for files
            Dim filesToArchive As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(comedInOutPath, FileIO.SearchOption.SearchTopLevelOnly, filename)
            For Each filePath As String In filesToArchive
                Dim file As String = Path.GetFileName(filePath)
                If (Not String.IsNullOrEmpty(filePath) AndAlso My.Computer.FileSystem.FileExists(filePath)) Then
                    LogManager.logComed("Archivierung von " & comedInOutPath & "\" & file)

                    'archive
                    Dim dmcount As Integer
                    ' Drops the last four characters and keeps the last three as the extension, so
                    ' a three-letter extension is assumed: lager.xml becomes lager_yyyyMMdd.xml.
                    Dim filenameArchive = comedInOutPath & "\archiv\" & Left(file, Len(file) - 4) & "_" & Format(Year(Now), "0000") & Format(Month(Now), "00") & Format(Day(Now), "00") & outputStr & "." & Right(file, 3)
                    outputStr = ""
                    dmcount = 0
                    ' A name that is already taken gets _1, _2 and so on until it is free. Str
                    ' adds a leading space to positive numbers, hence the Trim.
                    Do While My.Computer.FileSystem.FileExists(filenameArchive)
                        dmcount += 1
                        outputStr = "_" & Trim(Str(dmcount))
                        filenameArchive = comedInOutPath & "\archiv\" & Left(file, Len(file) - 4) & "_" & Format(Year(Now), "0000") & Format(Month(Now), "00") & Format(Day(Now), "00") & outputStr & "." & Right(file, 3)
                    Loop
                    LogManager.logDebug("Archiving file from " & comedInOutPath & "\" & file & " to archiv " & filenameArchive)
                    ' Copy then delete acts as a move; if the copy throws, the source stays where
                    ' it is.
                    My.Computer.FileSystem.CopyFile(filePath, filenameArchive)
                    My.Computer.FileSystem.DeleteFile(filePath)
                Else
                    LogManager.logDebug("auftrag_archiv: File " & file & " not found.")
                End If
            Next
            ' A leftover lager.zip in the same folder is removed only when the argument equals the
            ' stock transfer name exactly.
            If (Equals(filePathOrName, NordaRelSync.transferFilenames.Item(NordaRelSync.ComedFileType.CoMedStock))) Then
                If My.Computer.FileSystem.FileExists(comedInOutPath + "\lager.zip") Then
                    My.Computer.FileSystem.DeleteFile(comedInOutPath + "\lager.zip")
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to archive comed file.")
        End Try
    End Sub
    ''' <summary>
    ''' Reads every file in comedInPath that matches the name registered for _type into one DataSet
    ''' named stapel. It returns Nothing when the type has no name, no file matches, an article file
    ''' is empty or a parse error aborts the run. With doArchiving, each file that parses without
    ''' error is archived into the in folder right after it is read.
    ''' </summary>
    Public Shared Function getComedDataset(_type As ComedFileType, Optional doArchiving As Boolean = False) As DataSet
        If Not transferFilenames.ContainsKey(_type) Then
            Return Nothing
        End If
        Dim comedFilename As String = transferFilenames(_type)

        ' comedInPath is concatenated directly, so it must end with a separator.
        If Dir(comedInPath & comedFilename) = "" Then
            LogManager.logComed("KEINE XML-Dateien zur Verarbeitung vorhanden (" & comedFilename & ") ")
            Return Nothing
        End If


        Dim filesToProcess As New List(Of String)

        '*** für jede Datei
        Dim ds As New DataSet("stapel")
        For Each file As String In My.Computer.FileSystem.GetFiles(comedInPath, FileIO.SearchOption.SearchTopLevelOnly, comedFilename)
            ' Files whose names contain _LT are never read.
            If (filesToProcess.Contains(file) OrElse file.Contains("_LT")) Then Continue For
            filesToProcess.Add(file)

            ' apply filters: Skip small files and laterals
            If (_type = ComedFileType.CoMedArticle) Then
                ' An empty article file is moved into the archive as artikel_Leer plus the
                ' unpadded date, overwriting a file of the same name. The whole call then returns
                ' Nothing, dropping anything read earlier in the loop.
                If (My.Computer.FileSystem.GetFileInfo(file).Length < 1) Then
                    ' workaround, if the 'Artikeldaten' file contains nothing
                    My.Computer.FileSystem.MoveFile(file, comedInPath & "archiv\artikel_Leer_" & Year(Now) & Month(Now) & Day(Now) & ".xml", True)
                    LogManager.logComed("Artikeldatei ist leer und kann nicht verarbeitet werden!", True, True, True)
                    Return Nothing
                End If
            ElseIf (_type = ComedFileType.CoMedOrderReturn) AndAlso (file.Contains("_LT") OrElse file.Contains("AUFRUECK_H")) Then
                LogManager.logDebug("Skipping file " & file)
                Continue For
            End If

            LogManager.logComed("Einlesen von: " & UCase(file))
            Dim xtr As XmlTextReader = Nothing
            Try
                Dim filestream As New FileStream(file, FileMode.Open)

                xtr = New XmlTextReader(filestream)
                ' Without a resolver, references to external DTDs or entities are not fetched
                ' while parsing.
                xtr.XmlResolver = Nothing
                ' All files share ds, so tables with the same name collect rows from several
                ' files.
                ds.ReadXml(xtr)
                ' Committing here makes the rows of every file read so far permanent, so the
                ' RejectChanges below removes only the rows of the file that failed.
                ds.AcceptChanges()

                xtr.Close()
                xtr = Nothing

                If (doArchiving) Then archiveFiles(1, file)
            Catch ex As Exception
                LogManager.logError(ex, " Failed parsing XML-File " & file)
                ' Without archiving, a faulty file is just skipped. With archiving, the nightly
                ' run aborts the whole read, while an interactive run asks the user, aborting on
                ' No and skipping the file on Yes.
                If (doArchiving) Then
                    If (isNightlyAutoSyncRunning) Then
                        LogManager.logComed("Fehler beim Einlesen der XML-Datei, Einspielen wurde abgebrochen: " & ex.Message, True, True, False, True)
                        Return Nothing
                    Else
                        If MessageBoxResult.No = MessageBox.Show("Es ist ein Fehler beim Einlesen der XML-Datei aufgetreten." & NordaRelSync.comedInPath & file & " aufgetreten." & "Soll der Fehler ignoriert werden und das Einlesen der Datei übersprungen werden?", "Fehler beim Einlesen der XML-Datei", MessageBoxButton.YesNo) Then
                            LogManager.logComed("Fehler beim Einlesen der XML-Datei, Einspielen wurde abgebrochen: " & ex.Message, True, True, False, True)
                            Return Nothing
                        End If
                    End If
                End If
                ' Rows read from the skipped file before the error are dropped again.
                ds.RejectChanges()
                LogManager.logComed("Einspielen der Datei wurde übersprungen: " & ex.Message)
            Finally
                ' Closes the reader when parsing failed midway; errors while closing are ignored.
                Try
                    If Not IsNothing(xtr) Then
                        xtr.Close()
                    End If
                Catch ex As Exception

                End Try
            End Try
        Next
        ' May hold no tables when every matching file was skipped.
        Return ds
    End Function


    ''' <summary>
    ''' Each read returns a wait screen and runs initWaitScreen on it, also for a screen that is
    ''' already visible.
    ''' </summary>
    Public Shared ReadOnly Property waitScreen() As windowWaitScreen
        Get
            If (IsNothing(_waitScreen) OrElse Not _waitScreen.IsVisible) Then

                ' A hidden screen owned by another thread's dispatcher is initialised through that
                ' dispatcher, not replaced.
                If (Not IsNothing(_waitScreen) AndAlso Not _waitScreen.Dispatcher.CheckAccess) Then
                    ' A calling thread without a dispatcher of its own gets Nothing back.
                    If (IsNothing(System.Windows.Threading.Dispatcher.FromThread(Thread.CurrentThread))) Then
                        'is not ui thread
                    Else
                        'main thread
                        _waitScreen.Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf _waitScreen.initWaitScreen))

                        ' No replacement was reported, so initWaitScreen runs once more through
                        ' the dispatcher of a newly created Application.
                        If (IsNothing(_waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive)) Then
                            Dim ui As New System.Windows.Application()
                            ui.Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf _waitScreen.initWaitScreen))
                        End If
                        If (Not IsNothing(_waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive)) Then 'get that new object if it was not a CrossThreadException
                            _waitScreen = _waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive
                            _waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive = Nothing
                        End If
                        Return _waitScreen
                    End If
                    Return Nothing
                End If



                ' Reached when no screen exists or the hidden one belongs to this thread; the old
                ' window is not reused.
                _waitScreen = New windowWaitScreen(windowWaitScreen.DisplayModeOption.Default) With {
                    .Title = "Co-Med Synchronisierung",
                    .logDebugMajor = True,
                    .Width = 500
                }
            End If
            _waitScreen.initWaitScreen()
            'get that new object if reset
            If (Not IsNothing(_waitScreen)) Then
                If (Not IsNothing(_waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive)) Then 'get that new object
                    _waitScreen = _waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive
                    ' Clearing the reference makes sure each replacement is taken over only once.
                    _waitScreen.newWaitScreenObjectWhenOldIsNoLongerAlive = Nothing
                End If
            End If
            Return _waitScreen
        End Get
    End Property
    ''' <summary>
    ''' Parameterless signature used to hand initWaitScreen to Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Sub InWrongThreadDelegate()

    ''' <summary>
    ''' Signature for handlers that are told whether a sync finished successfully.
    ''' </summary>
    Public Delegate Sub ComedSyncFinishedDisplayMessagesEventHandler(ByVal success As Boolean)

    ''' <summary>
    ''' When the background thread is alive, this pauses it and asks whether the job named by
    ''' currentBackgroundThreadType should be cancelled. Yes closes the wait screen and aborts the
    ''' thread, and No lets it continue. A finished thread only closes the screen, and with no
    ''' thread set nothing happens.
    ''' </summary>
    Private Shared Sub handleWaitScreenCloseEvent()
        If Not IsNothing(currentBackgroundThread) Then
            If Not IsNothing(currentBackgroundThread) AndAlso currentBackgroundThread.IsAlive Then
                currentBackgroundThread.Suspend()
                If (MessageBox.Show("Soll der Vorgang " & currentBackgroundThreadType.ToString & " abgebrochen werden?", "Abbrechen?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes) Then
                    Try
                        ' The thread is resumed before Abort, since a suspended thread cannot be
                        ' aborted.
                        currentBackgroundThread.Resume()
                    Catch ex As Exception
                        LogManager.logError(ex, "Failed to abort Thread")
                    End Try
                    If Not IsNothing(_waitScreen) Then _waitScreen.closeWaitScreen()
                    currentBackgroundThread.Abort()
                Else
                    currentBackgroundThread.Resume()
                End If
            Else
                If Not IsNothing(_waitScreen) Then _waitScreen.closeWaitScreen()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Job kinds; the name of the current one appears in the cancel question.
    ''' </summary>
    Public Enum BackgroundThreadType
        None = 0
        Auftrag_Erstellen = 1
        Artikel_Verarbeiten = 2
        Aufrueck_Verarbeiten = 3
        Artikelausch = 4
    End Enum

    ''' <summary>
    ''' Keys of transferFilenames. CoMedArticle and CoMedOrderReturn get extra file filters when
    ''' reading, and CoMedStock triggers removal of lager.zip when archiving.
    ''' </summary>
    Public Enum ComedFileType
        ComedArticleReplacement = 0
        CoMedArticle = 1
        CoMedOrder = 2
        CoMedOrderReturn = 3
        CoMedStock = 4
    End Enum

End Class
