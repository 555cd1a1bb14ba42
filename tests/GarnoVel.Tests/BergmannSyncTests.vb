Imports System.IO
Imports System.IO.Compression
Imports GarnoVel
Imports RBControl
Imports RBControl.DBs
Imports Xunit

Public Class BergmannSyncTests
    Implements IClassFixture(Of FtpServer)

    Private ReadOnly ftp As FtpServer
    Private ReadOnly folder As String
    Private ReadOnly images As String

    Public Sub New(server As FtpServer)
        ftp = server
        ftp.Reset("images", "download", "upload")
        folder = newDataFolder(New Dictionary(Of String, String) From {{"BergmannShopServer", ftp.Address}, {"BergmannShopUser", "garnovel"}, {"BergmannShopPassword", "garnovel"}})
        images = Path.Combine(folder, "images")
        Directory.CreateDirectory(images)
        For Each pair In {("BergmannShopTransmissionPath", Path.Combine(folder, "bergmann")), ("ArticleImagePath", images)}
            DataBaseManager.executeNonQuery("INSERT INTO SysOpt (name, value) VALUES (@p0, @p1)", Configs.DranolorNGConfig.RootNameSpace, pair.Item1, pair.Item2)
        Next
    End Sub

    Private Function article(articleNo As String) As Article
        Return ObjectCreationManager.getListByFilter("articleNo = '" & articleNo & "'", GetType(Article), Configs.DranolorNGConfig.RootNameSpace).Cast(Of Article).Single()
    End Function

    <Fact>
    Public Sub NightlyRun_RunsTheStepsInTheBackgroundAndMailsTheResult()
        Dim sync As New BergmannSync()

        Dim run = sync.startNightlyAutoSync()
        Assert.True(sync.isNightlyAutoSyncRunning)
        Assert.True(run.Join(TimeSpan.FromSeconds(60)))

        Assert.False(sync.isNightlyAutoSyncRunning)
        Assert.Equal(Date.Today, sync.lastAutoSyncStart.Date)
        Dim mail = File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(folder, "mail"), "*.eml")))
        Assert.Contains("Bergmann Nachtabgleich", mail)
        Assert.Contains("Bestellungen_Verarbeiten", mail)
    End Sub

    <Fact>
    Public Sub NightlyRun_AlreadyGoing_IsNotStartedTwice()
        Dim sync As New BergmannSync With {.isNightlyAutoSyncRunning = True}

        Assert.Null(sync.startNightlyAutoSync())

        Assert.False(Directory.Exists(Path.Combine(folder, "mail")))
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
        Assert.Single(Directory.GetFiles(Path.Combine(folder, "bergmann", "archive", "download"), "*pics.zip"))
    End Sub

    <Fact>
    Public Sub ProcessImages_GivesEachImageToItsArticleInBulks()
        newArticle("A100")
        newArticle("A200", isDeletedState:=True)
        For Each name In {"A100.jpg", "A200.jpg", "X.jpg"}
            File.WriteAllText(Path.Combine(images, name), name)
        Next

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

        Assert.Equal(1, New BergmannSync().syncArticleImagesFromDirectory(True, False))

        Assert.Null(article("A200").imagePath)
    End Sub

    <Fact>
    Public Sub ProcessImages_KeepsAnExistingImageUnlessReplaceIsAsked()
        Dim old = newArticle("A300")
        old.imagePath = "old.jpg"
        old.Save()
        File.WriteAllText(Path.Combine(images, "A300.jpg"), "")

        Assert.Equal(0, New BergmannSync().syncArticleImagesFromDirectory(False, False))
        Assert.Equal("old.jpg", article("A300").imagePath)

        Assert.Equal(1, New BergmannSync().syncArticleImagesFromDirectory(False, True))
        Assert.Equal(Path.Combine(images, "A300.jpg"), article("A300").imagePath)
    End Sub

End Class
