Imports System.IO
Imports System.IO.Compression
Imports RBControl
Imports RBControl.ACLs
Imports RBControl.DBs

''' <summary>
''' The Bergmann shop: its data steps are BaseSync's generic shop steps, with the file names and
''' article columns below; this class adds the product images, which come as archives from the
''' server folder /images/ and are given to the articles whose number is the image file's name.
''' </summary>
Public Class BergmannSync

    Inherits BaseSync

    Protected Overrides Property _TRANSFER_TOKEN As ExternalHubDB.TransferTokens = ExternalHubDB.TransferTokens.Bergmann
    Public Overrides Property SYNC_TARGET As LogManager.SyncTarget = LogManager.SyncTarget.Bergmann
    Protected Overrides Property _transmissionPath As String = SystemOptionsManager.BergmannShopTransmissionPath
    Protected Overrides Property germanTargetName As String = "Bergmann"
    Protected Overrides Property aclResource As ACLResource.TagResource = ACLs.ACLResource.TagResource.BergmannSyncResource

    Protected Overrides Property shopVendorID As Integer? = SystemOptionsManager.BergmannShopVendorID

    Protected Overrides Property transferFilenames As New Dictionary(Of ShopFileType, String) From {
        {ShopFileType.ArticleData, "artikel*.xml"},
        {ShopFileType.OrdersIncoming, "auftrag*.xml"},
        {ShopFileType.OrdersToSend, "bestellung*.xml"}
    }

    Protected Overrides Property shopColumnNames As New ShopColumnNames With {
        .ShopArticleNo = "Artikelnummer",
        .ShopArticleDescription1 = "Bezeichnung1",
        .ShopArticleDescription2 = "Bezeichnung2",
        .ShopArticleState = "Status",
        .ShopShippingUnit = "VE",
        .ShopMedicalSupply = "SSB"
    }

    Public Event SyncFinishedDisplayMessages(success As Boolean)

    Private Shared ReadOnly serverImageFolder As String = "/images/"

    Protected Overrides Sub syncFinished(success As Boolean)
        If Not isNightlyAutoSyncRunning Then RaiseEvent SyncFinishedDisplayMessages(success)
    End Sub

    ''' <summary>
    ''' Logs every image file and article while images are processed.
    ''' </summary>
    Public Property excessiveDebug As Boolean = False

    ''' <summary>
    ''' How many articles are saved together while images are processed.
    ''' </summary>
    Public Property bulkSize As Integer = 200

    ''' <summary>
    ''' Downloads the image archives (*.zip) of the server's image folder, extracts them into
    ''' ArticleImagePath and archives them. False when nothing could be fetched.
    ''' </summary>
    Public Function downloadAndExtractImageFiles() As Boolean
        Dim extracted As Integer = 0
        Try
            LogManager.clearTargetSyncCollectedMessages(SYNC_TARGET)
            LogManager.logBergmannSync(germanTargetName & " Artikelbilder werden abgerufen..")
            If String.IsNullOrEmpty(SystemOptionsManager.ArticleImagePath) Then Throw New Exception("Artikelbild-Pfad in den Systemoptionen nicht gesetzt.")
            If Not ftpManager.connect(SYNC_TARGET) Then Throw New Exception("Verbindung zu " & germanTargetName & "-Server fehlgeschlagen.")

            For Each fileName In ftpManager.readFileNames(serverImageFolder).Where(Function(f) Path.GetExtension(f).ToUpper() = ".ZIP")
                waitScreen.updateProgressMinor(germanTargetName & " Artikelbilder: " & fileName, extracted, 0)
                If Not ftpManager.downloadFile(serverImageFolder & fileName, localDownloadPath & fileName, fileName, True) Then
                    Throw New Exception("Failed downloading file " & serverImageFolder & fileName)
                End If
                Using archive = ZipFile.OpenRead(localDownloadPath & fileName)
                    For Each entry In archive.Entries.Where(Function(x) Not String.IsNullOrEmpty(x.Name))
                        entry.ExtractToFile(Path.Combine(SystemOptionsManager.ArticleImagePath, entry.Name), True)
                    Next
                End Using
                archiveFiles(1, localDownloadPath & fileName)
                If Not SYNC_TEST_MODE Then ftpManager.deleteFileOnServer(serverImageFolder & fileName)
                LogManager.logBergmannSync("- " & fileName & " empfangen und entpackt")
                extracted += 1
            Next

            LogManager.logBergmannSync(extracted & " Bildarchive empfangen.", True, True, , True)
            Return extracted > 0

        Catch ex As Exception
            stepFailed(ex, germanTargetName & " Artikelbilder abrufen fehlgeschlagen")
            Return False
        Finally
            ftpManager.disconnect()
            stepEnded(extracted > 0)
        End Try
    End Function

    ''' <summary>
    ''' Gives each image file of ArticleImagePath to the articles whose number is the file's name
    ''' without extension, saving bulkSize articles at a time. Locked articles are skipped when
    ''' nonLockedOnly is set, and an article keeps its image unless replaceExisting is set.
    ''' Returns the number of images given.
    ''' </summary>
    Public Function syncArticleImagesFromDirectory(nonLockedOnly As Boolean, replaceExisting As Boolean) As Integer
        Dim processed As Integer = 0
        Dim toSave As New List(Of BaseClassData)
        Try
            LogManager.logBergmannSync(germanTargetName & " Artikelbilder werden verarbeitet..")
            Dim files = Directory.GetFiles(SystemOptionsManager.ArticleImagePath)

            For Each imageFile In files
                Dim articleNo = Path.GetFileNameWithoutExtension(imageFile)
                If excessiveDebug Then LogManager.logDebug(germanTargetName & " Bild " & imageFile & " für Artikel " & articleNo)

                For Each article In ObjectCreationManager.getListByFilter("articleNo = @p0", GetType(Article), RootNameSpace, articleNo).Cast(Of Article)
                    If nonLockedOnly AndAlso article.isDeletedState Then
                        If excessiveDebug Then LogManager.logDebug("- " & article.translatedFullDocumentName & " ist gesperrt, übersprungen.")
                        Continue For
                    End If
                    If Not replaceExisting AndAlso Not String.IsNullOrEmpty(article.imagePath) Then
                        If excessiveDebug Then LogManager.logDebug("- " & article.translatedFullDocumentName & " hat bereits ein Bild, übersprungen.")
                        Continue For
                    End If
                    article.BeginEdit(article)
                    article.imagePath = imageFile
                    toSave.Add(article)
                    processed += 1
                    If excessiveDebug Then LogManager.logDebug("- " & article.translatedFullDocumentName & ": Bild gesetzt.")
                Next

                If toSave.Count >= bulkSize Then saveArticles(toSave, processed, files.Length)
            Next
            saveArticles(toSave, processed, files.Length)

            LogManager.logBergmannSync(processed & " Artikelbilder verarbeitet.", True, True, , True)
            Return processed

        Catch ex As Exception
            stepFailed(ex, germanTargetName & " Artikelbilder verarbeiten fehlgeschlagen")
            Return processed - toSave.Count
        Finally
            stepEnded(processed > 0)
        End Try
    End Function

    Private Sub saveArticles(articles As List(Of BaseClassData), processed As Integer, total As Integer)
        If articles.Count = 0 Then Return
        waitScreen.updateProgressMinor(germanTargetName & " Artikelbilder speichern..", processed, total)
        If Not BaseClassData.SaveObjects(articles) Then Throw New Exception("Artikel speichern fehlgeschlagen.")
        LogManager.logDebug(germanTargetName & ": " & articles.Count & " Artikel gespeichert.")
        articles.Clear()
    End Sub

End Class
