Imports System.IO
Imports System.IO.Compression
Imports GarnoVel
Imports RBControl
Imports RBControl.DBs
Imports Xunit

''' <summary>
''' One FtpServer is shared by all tests of this class through the fixture, while xUnit builds a new
''' instance per test, so the constructor gives every test a fresh data folder and an emptied
''' server.
''' </summary>
Public Class BergmannSyncTests
    Implements IClassFixture(Of FtpServer)

    Private ReadOnly ftp As FtpServer
    Private ReadOnly folder As String
    Private ReadOnly images As String

    Public Sub New(server As FtpServer)
        ftp = server
        ' Clears whatever an earlier test left on the server and recreates the three remote
        ' folders the sync reads from and writes to.
        ftp.Reset("images", "download", "upload")
        ' The shop options point at the local server with the fixture's fixed login; vendor 8
        ' decides which existing articles the article import treats as this vendor's own.
        folder = newDataFolder(New Dictionary(Of String, String) From {{"BergmannShopServer", ftp.Address}, {"BergmannShopUser", "garnovel"}, {"BergmannShopPassword", "garnovel"}, {"BergmannShopVendorID", "8"}})
        grant("bearbeiten", "BergmannSyncResource")
        images = Path.Combine(folder, "images")
        Directory.CreateDirectory(images)
        ' The local download folder is made up front because tests write shop files into it before
        ' any transfer runs.
        Directory.CreateDirectory(Path.Combine(folder, "bergmann", "download"))
        ' These two options hold paths inside the data folder, so they can only be inserted once
        ' newDataFolder has returned it.
        For Each pair In {("BergmannShopTransmissionPath", Path.Combine(folder, "bergmann")), ("ArticleImagePath", images)}
            DataBaseManager.executeNonQuery("INSERT INTO SysOpt (name, value) VALUES (@p0, @p1)", Configs.DranolorNGConfig.RootNameSpace, pair.Item1, pair.Item2)
        Next
    End Sub

    ''' <summary>
    ''' Single throws when no article or more than one has this number, so once a number exists for
    ''' two vendors a filtered query is needed instead.
    ''' </summary>
    Private Function article(articleNo As String) As Article
        Return ObjectCreationManager.getListByFilter("articleNo = '" & articleNo & "'", GetType(Article), Configs.DranolorNGConfig.RootNameSpace).Cast(Of Article).Single()
    End Function

    <Fact>
    Public Sub NightlyRun_RunsTheStepsInTheBackgroundAndMailsTheResult()
        Dim sync As New BergmannSync()

        ' The nightly run goes on its own thread, which is returned so the test can wait on it.
        Dim run = sync.startNightlyAutoSync()
        ' The running flag is already set when the call returns, before the thread has finished.
        Assert.True(sync.isNightlyAutoSyncRunning)
        ' Join returns False if the thread has not ended within 60 seconds, so the test fails
        ' instead of hanging.
        Assert.True(run.Join(TimeSpan.FromSeconds(60)))

        Assert.False(sync.isNightlyAutoSyncRunning)
        Assert.Equal(Date.Today, sync.lastAutoSyncStart.Date)
        Dim mail = File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(folder, "mail"), "*.eml")))
        Assert.Contains("Bergmann Nachtabgleich", mail)
        Assert.Contains("erfolgreich", mail)
        Assert.Contains("Nachtabgleich: Bestellungen_Verarbeiten", File.ReadAllText(Path.Combine(folder, "log", "Bergmann.log")))
    End Sub

    <Fact>
    Public Sub NightlyRun_AlreadyGoing_IsNotStartedTwice()
        ' Presetting the flag makes it look as if a run is already in progress.
        Dim sync As New BergmannSync With {.isNightlyAutoSyncRunning = True}

        Assert.Null(sync.startNightlyAutoSync())

        ' No mail folder exists, so no second run got as far as mailing a result.
        Assert.False(Directory.Exists(Path.Combine(folder, "mail")))
    End Sub

    Private Function download(name As String) As String
        Return Path.Combine(folder, "bergmann", "download", name)
    End Function

    <Fact>
    Public Sub Transmit_SendsWaitingOrdersAndFetchesTheShopFiles()
        Dim sync As New BergmannSync()
        File.WriteAllText(Path.Combine(sync.localUploadPath, "bestellung_1.xml"), "<b/>")
        For Each name In {"artikel_1.xml", "auftrag_7.xml", "preise.txt"}
            File.WriteAllText(Path.Combine(ftp.Root, "download", name), name)
        Next
        ' A local auftrag_7.xml with content "older" already exists, so the fetched file collides
        ' with it.
        File.WriteAllText(download("auftrag_7.xml"), "older")

        Assert.True(sync.startProcess(BaseSync.BackgroundThreadType.Daten_Uebertragen))

        Assert.Equal("<b/>", File.ReadAllText(Path.Combine(ftp.Root, "upload", "bestellung_1.xml")))
        Assert.Empty(Directory.GetFiles(sync.localUploadPath))
        Assert.Equal("auftrag_7.xml", File.ReadAllText(download("auftrag_7.xml")))
        ' The older local file is kept under the name with "x" added before the extension:
        ' auftrag_7.xml becomes auftrag_7x.xml.
        Assert.Equal("older", File.ReadAllText(download("auftrag_7x.xml")))
        Assert.True(File.Exists(download("artikel_1.xml")))
        ' Only preise.txt is left on the server, so the two .xml files were taken off it while the
        ' .txt file stayed.
        Assert.Equal({"preise.txt"}, Directory.GetFiles(Path.Combine(ftp.Root, "download")).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub ProcessArticles_CreatesNewAndUpdatesTheVendorsArticles()
        ' B100 belongs to vendor 8, the configured vendor, so the import must update it in place.
        Dim existing = newArticle("B100")
        existing.vendorID = 8
        existing.Save()
        ' B200 has no vendor set, so the import has to create its own B200 rather than change this
        ' one.
        Dim other = newArticle("B200")
        ' Status "gesperrt" should lock B100, VE 12 becomes its shipping unit and SSB 1 its
        ' medical-supply flag; B200's VE "2.5" uses a dot and must still read as 2.5.
        File.WriteAllText(download("artikel_1.xml"),
            "<Artikelliste><Artikel><Artikelnummer>B100</Artikelnummer><Bezeichnung1>Binde</Bezeichnung1><Status>gesperrt</Status><VE>12</VE><SSB>1</SSB></Artikel>" &
            "<Artikel><Artikelnummer>B200</Artikelnummer><Bezeichnung1>Pflaster</Bezeichnung1><Bezeichnung2>groß</Bezeichnung2><VE>2.5</VE></Artikel></Artikelliste>")

        Assert.True(New BergmannSync().startProcess(BaseSync.BackgroundThreadType.Artikel_Verarbeiten))

        Dim updated = article("B100")
        Assert.Equal(existing.articleID, updated.articleID)
        Assert.Equal("Binde", updated.description)
        Assert.True(updated.isDeletedState)
        Assert.Equal(12D, updated.articleMed.shippingUnit)
        Assert.True(updated.articleMed.medicalSupply)
        ' Two B200 articles exist now, so the article helper would throw; filtering on vendorID 8
        ' finds the created one.
        Dim created = ObjectCreationManager.getListByFilter("articleNo = 'B200' AND vendorID = 8", GetType(Article), Configs.DranolorNGConfig.RootNameSpace).Cast(Of Article).Single()
        Assert.NotEqual(other.articleID, created.articleID)
        Assert.Equal("groß", created.description2)
        Assert.Equal(2.5D, created.articleMed.shippingUnit)
        Assert.False(File.Exists(download("artikel_1.xml")))
        ' The last line about the controls in the general log must report them enabled again after
        ' the step.
        Assert.EndsWith("Bedienelemente aktiviert", lastControlsSwitch())
    End Sub

    ''' <summary>
    ''' Order for customer 10001 delivered to 10002 with four positions: A100 ×3, XX ×1, B300 ×6 and
    ''' A200 ×2.
    ''' </summary>
    Private Sub writeOrder(orderNo As String)
        File.WriteAllText(download($"auftrag_{orderNo}.xml"),
            $"<Bestellung><Kopf><Bestellnummer>{orderNo}</Bestellnummer><Kundennummer>10001</Kundennummer><Lieferkundennummer>10002</Lieferkundennummer></Kopf>" &
            "<Position><Artikelnummer>A100</Artikelnummer><Menge>3</Menge></Position><Position><Artikelnummer>XX</Artikelnummer><Menge>1</Menge></Position>" &
            "<Position><Artikelnummer>B300</Artikelnummer><Menge>6</Menge></Position><Position><Artikelnummer>A200</Artikelnummer><Menge>2</Menge></Position></Bestellung>")
    End Sub

    <Fact>
    Public Sub ProcessOrders_MakesEachOrderFileOneMandate()
        Call New Customer With {.customerID = 10001}.Save()
        Call New Customer With {.customerID = 10002}.Save()
        newArticle("A100")
        newArticle("A200")
        ' B300 exists but is locked and XX does not exist at all, so only A100 and A200 should
        ' reach the mandate.
        newArticle("B300", isDeletedState:=True)
        writeOrder("5001")

        Assert.True(New BergmannSync().startProcess(BaseSync.BackgroundThreadType.Bestellungen_Verarbeiten))

        Dim mandate = Assert.Single(mandates())
        Assert.Equal("BERGMANN 5001", mandate.internalDescription)
        ' The delivery customer comes from Lieferkundennummer 10002, not from ordering customer
        ' 10001.
        Assert.Equal(10002, mandate.deliveryCustomerID)
        Assert.Equal({"A100", "A200"}, mandate.mandatePositions.Select(Function(p) p.articleProp.articleNo))
        Assert.Equal({3D, 2D}, mandate.mandatePositions.Select(Function(p) p.amount))
        Assert.Contains("Artikel B300 nicht vorhanden, Position übersprungen", LogManager.getTargetSyncCollectedMessages(LogManager.SyncTarget.Bergmann))
        Assert.False(File.Exists(download("auftrag_5001.xml")))
        Assert.EndsWith("Bedienelemente aktiviert", lastControlsSwitch())
    End Sub

    <Fact>
    Public Sub ProcessOrders_OrderImportedBefore_IsSkippedAndArchived()
        Call New Customer With {.customerID = 10001}.Save()
        newArticle("A100")
        writeOrder("5002")
        Assert.True(New BergmannSync().startProcess(BaseSync.BackgroundThreadType.Bestellungen_Verarbeiten))
        ' The same order number is written again after the first run has imported it.
        writeOrder("5002")

        Assert.True(New BergmannSync().startProcess(BaseSync.BackgroundThreadType.Bestellungen_Verarbeiten))

        ' Still one mandate: an order number already imported is not imported again, yet its file
        ' is removed.
        Assert.Single(mandates())
        Assert.False(File.Exists(download("auftrag_5002.xml")))
    End Sub

    <Fact>
    Public Sub DownloadImages_FetchesAndExtractsTheImageArchives()
        Using zip = ZipFile.Open(Path.Combine(ftp.Root, "images", "pics.zip"), ZipArchiveMode.Create)
            For Each name In {"A100.jpg", "A200.png"}
                Using writer As New StreamWriter(zip.CreateEntry(name).Open())
                    writer.Write(name)
                End Using
            Next
        End Using

        Assert.True(New BergmannSync().downloadAndExtractImageFiles())

        Assert.Equal({"A100.jpg", "A200.png"}, Directory.GetFiles(images).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Empty(Directory.GetFiles(Path.Combine(ftp.Root, "images")))
        ' The fetched archive is kept under archive/download with something before its name, hence
        ' the suffix pattern.
        Assert.Single(Directory.GetFiles(Path.Combine(folder, "bergmann", "archive", "download"), "*pics.zip"))
    End Sub

    <Fact>
    Public Sub ProcessImages_GivesEachImageToItsArticleInBulks()
        newArticle("A100")
        newArticle("A200", isDeletedState:=True)
        For Each name In {"A100.jpg", "A200.jpg", "X.jpg"}
            File.WriteAllText(Path.Combine(images, name), name)
        Next

        ' With bulkSize 1 the articles are saved in several bulks; the count is 2 because locked
        ' A200 is included when the first argument is False, while X.jpg matches no article.
        Assert.Equal(2, New BergmannSync With {.bulkSize = 1}.syncArticleImagesFromDirectory(False, False))

        Assert.Equal(Path.Combine(images, "A100.jpg"), article("A100").imagePath)
        Assert.Equal(Path.Combine(images, "A200.jpg"), article("A200").imagePath)
    End Sub

    <Fact>
    Public Sub ProcessImages_NonLockedOnly_SkipsLockedArticles()
        newArticle("A100")
        newArticle("A200", isDeletedState:=True)
        File.WriteAllText(Path.Combine(images, "A100.jpg"), "")
        File.WriteAllText(Path.Combine(images, "A200.jpg"), "")

        ' True as the first argument leaves locked A200 out, so only A100 is counted and A200
        ' keeps no image path.
        Assert.Equal(1, New BergmannSync().syncArticleImagesFromDirectory(True, False))

        Assert.Null(article("A200").imagePath)
    End Sub

    <Fact>
    Public Sub ProcessImages_KeepsAnExistingImageUnlessReplaceIsAsked()
        Dim old = newArticle("A300")
        old.imagePath = "old.jpg"
        old.Save()
        File.WriteAllText(Path.Combine(images, "A300.jpg"), "")

        ' Without replace the existing path "old.jpg" stays and nothing is counted.
        Assert.Equal(0, New BergmannSync().syncArticleImagesFromDirectory(False, False))
        Assert.Equal("old.jpg", article("A300").imagePath)

        ' With replace True the same file overwrites the path and counts as one.
        Assert.Equal(1, New BergmannSync().syncArticleImagesFromDirectory(False, True))
        Assert.Equal(Path.Combine(images, "A300.jpg"), article("A300").imagePath)
    End Sub

End Class
