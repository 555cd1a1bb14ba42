Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports GarnoVel
Imports RBControl
Imports RBControl.DBs
Imports Xunit

''' <summary>
''' Tests of the order file written for vendor 7 and of its transfer, against the shared local FTP
''' server with remote folders incoming and outgoing.
''' </summary>
Public Class EdifactSyncTests
    Implements IClassFixture(Of FtpServer)

    Private ReadOnly ftp As FtpServer
    Private ReadOnly folder As String
    ''' <summary>
    ''' Root namespace of the main database, used by every query in these tests.
    ''' </summary>
    Private ReadOnly main As String = Configs.DranolorNGConfig.RootNameSpace

    Public Sub New(server As FtpServer)
        ftp = server
        ftp.Reset("incoming", "outgoing")
        folder = newDataFolder(New Dictionary(Of String, String) From {{"LohmannRauscherVendorID", "7"}, {"LohmannRauscherServer", ftp.Address},
                                                                        {"LohmannRauscherUser", "garnovel"}, {"LohmannRauscherPassword", "garnovel"}})
        ' The transmission path lies in the fresh data folder, so it is inserted only after
        ' newDataFolder returns.
        DataBaseManager.executeNonQuery("INSERT INTO SysOpt (name, value) VALUES ('LohmannRauscherTransmissionPath', @p0)", main, Path.Combine(folder, "edifact"))
        grant("OP_write", "sync_edifact")
        ' The extra table maps each customer to a vendor-side customer number, which the order
        ' file uses in RFF+IT and NAD+DP.
        DataBaseManager.executeNonQuery("CREATE TABLE CustomerExtraField (customerID INTEGER PRIMARY KEY, LRCustomerNo TEXT)", main)
        DataBaseManager.executeNonQuery("INSERT INTO CustomerExtraField VALUES (10001, '98765'), (10002, '98766')", main)
        ' Both customers carry '+' in a field; '+' is the element separator declared in UNA, and
        ' the expected file shows it replaced by a space.
        Call New Customer With {.customerID = 10001, .name1 = "Praxis", .name2 = "Dr. Muster", .street = "Hauptstr. 1+3", .location = "Berlin", .postcode = "10115"}.Save()
        Call New Customer With {.customerID = 10002, .name1 = "Heim+Pflege", .street = "Parkweg 5", .location = "Berlin", .postcode = "10117"}.Save()
    End Sub

    ''' <summary>
    ''' Each position gets a new article with description "Artikel " plus its number and shipping
    ''' unit 10, and its order article number gets the prefix "LR-".
    ''' </summary>
    Private Function newOrder(customerID As Integer, headerText As String, ParamArray positions() As (articleNo As String, amount As Decimal)) As Orders
        Dim order As New Orders With {.vendorID = 7, .deliveryCustomerID = customerID, .headerText = headerText}
        For Each pos In positions
            Dim article = newArticle(pos.articleNo)
            order.ordersPositions.Add(New OrdersPosition With {.articleID = article.articleID, .articleNo = pos.articleNo, .orderArticleNo = "LR-" & pos.articleNo, .amount = pos.amount})
        Next
        order.Save()
        Return order
    End Function

    Private Function orderFile() As String
        Return Path.Combine(folder, "edifact", "upload", "bestellung.txt")
    End Function

    <Fact>
    Public Sub CreateOrder_WritesOpenOrdersToTheOrderFileAndMarksThemTransmitted()
        Dim first = newOrder(10001, "Bitte liefern", ("A100", 1500), ("A200", 2))
        Dim second = newOrder(10002, Nothing, ("A300", 1))

        ' The step runs with de-DE as the default culture for new threads; Finally resets it so
        ' later tests run under the normal culture again.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(New EdifactSync().startProcess(BaseSync.BackgroundThreadType.Auftrag_Erstellen))
        Finally
            Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
        End Try

        ' Position IDs in save order, which appear as the LIN numbers.
        Dim ids = first.ordersPositions.Select(Function(p) p.ordersPositionID).Concat(second.ordersPositions.Select(Function(p) p.ordersPositionID)).ToList()
        ' The six-digit date and four-digit time in UNB and the document date in DTM+137 are
        ' masked, so the comparison does not depend on when the test runs.
        Dim content = Regex.Replace(File.ReadAllText(orderFile()), "\+\d{6}:\d{4}\+471", "+DATE+471")
        content = Regex.Replace(content, "DTM\+137:\d{8}:102", "DTM+137:TODAY:102")
        ' Counts: the first message has UNH, BGM, DTM, FTX, two RFF, four NAD, six segments for
        ' each of two positions, UNS and UNT, which is 24; the second has no FTX because its
        ' header text is Nothing and one position, which is 17; UNZ+2 counts the two messages;
        ' QTY+52:10 is the article's shipping unit.
        Assert.Equal("UNA:+.? 'UNB+UNOA:3+10724312:14+4021447000008:14+DATE+471+++++EANCOM'" &
                     $"UNH+471+ORDERS:D:96A:UN:EAN008'BGM+220+{first.ordersID}+9'DTM+137:TODAY:102'FTX+ZZZ+3++Bitte liefern'RFF+ON:{first.ordersID}'RFF+IT:98765'" &
                     "NAD+SU+4021447000008::9'NAD+BY+10724312::91'NAD+IV+10724312::91'NAD+DP+98765::91++Praxis Dr. Muster+Hauptstr. 1 3+Berlin++10115'" &
                     $"LIN+{ids(0)}'PIA+1+LR-A100:SA'PIA+1+A100:IN'IMD+F++:::Artikel A100 'QTY+21:1500:Stk'QTY+52:10:Stk'" &
                     $"LIN+{ids(1)}'PIA+1+LR-A200:SA'PIA+1+A200:IN'IMD+F++:::Artikel A200 'QTY+21:2:Stk'QTY+52:10:Stk'UNS+S'UNT+24+471'" &
                     $"UNH+471+ORDERS:D:96A:UN:EAN008'BGM+220+{second.ordersID}+9'DTM+137:TODAY:102'RFF+ON:{second.ordersID}'RFF+IT:98766'" &
                     "NAD+SU+4021447000008::9'NAD+BY+10724312::91'NAD+IV+10724312::91'NAD+DP+98766::91++Heim Pflege+Parkweg 5+Berlin++10117'" &
                     $"LIN+{ids(2)}'PIA+1+LR-A300:SA'PIA+1+A300:IN'IMD+F++:::Artikel A300 'QTY+21:1:Stk'QTY+52:10:Stk'UNS+S'UNT+17+471'UNZ+2+471'", content)
        Dim saved = ObjectCreationManager.getListByFilter("1 = 1", GetType(Orders), main).Cast(Of Orders).ToList()
        Assert.All(saved, Sub(o)
                              Assert.True(o.transmitted)
                              Assert.True(o.documentPrinted.HasValue)
                          End Sub)
    End Sub

    <Fact>
    Public Sub CreateOrder_AfterAFailedWrite_WritesTheNextFile()
        newOrder(10001, "", ("A100", 5))
        ' Clearing every shipping unit makes the first run fail, after which the unit is put back.
        DataBaseManager.executeNonQuery("UPDATE ArticleMed SET shippingUnit = NULL", main)
        Assert.False(New EdifactSync().startProcess(BaseSync.BackgroundThreadType.Auftrag_Erstellen))
        DataBaseManager.executeNonQuery("UPDATE ArticleMed SET shippingUnit = 10", main)

        Assert.True(New EdifactSync().startProcess(BaseSync.BackgroundThreadType.Auftrag_Erstellen))

        ' The retry holds one message of 17 segments and UNZ+1, so the failed run left the order
        ' open and it is written once.
        Assert.EndsWith("UNT+17+471'UNZ+1+471'", File.ReadAllText(orderFile()))
    End Sub

    <Fact>
    Public Sub CreateOrder_WithoutOpenUntransmittedOrder_WritesNoFile()
        Dim sent = newOrder(10001, "", ("A100", 5))
        ' One order already transmitted and one with a transmission block: neither is open for
        ' writing.
        sent.transmitted = True
        sent.Save()
        Dim blocked = newOrder(10001, "", ("A100", 5))
        blocked.transmissionBlock = True
        blocked.Save()

        Assert.True(New EdifactSync().startProcess(BaseSync.BackgroundThreadType.Auftrag_Erstellen))

        Assert.False(File.Exists(orderFile()))
        ' The blocked order must stay untransmitted after the run.
        Assert.False(DirectCast(ObjectCreationManager.getObjectByID(blocked.ordersID, GetType(Orders), main), Orders).transmitted)
    End Sub

    <Fact>
    Public Sub Transmit_SendsTheOrderFileAndFetchesTheAnswers()
        Dim sync As New EdifactSync()
        File.WriteAllText(sync.bestellungTxtPath, "UNA:+.? '")
        File.WriteAllText(Path.Combine(ftp.Root, "outgoing", "answer.xml"), "<a/>")
        ' The server zip should arrive extracted, leaving only its entry and not the zip itself
        ' among the local files.
        Using zip = ZipFile.Open(Path.Combine(ftp.Root, "outgoing", "notes.zip"), ZipArchiveMode.Create)
            Using writer As New StreamWriter(zip.CreateEntry("DE_ATOS_1.edi").Open())
                writer.Write("UNA:+.? '")
            End Using
        End Using

        Assert.True(sync.startProcess(BaseSync.BackgroundThreadType.Daten_Uebertragen))

        Assert.Equal("UNA:+.? '", File.ReadAllText(Path.Combine(ftp.Root, "incoming", "bestellung.txt")))
        Assert.False(File.Exists(sync.bestellungTxtPath))
        ' The sent file is moved into archive/upload with something prepended to its name.
        Assert.Single(Directory.GetFiles(Path.Combine(folder, "edifact", "archive", "upload"), "*bestellung.txt"))
        ' Ordinal sort puts "DE_ATOS_1.edi" before "answer.xml" because capital letters come
        ' before small ones.
        Assert.Equal({"DE_ATOS_1.edi", "answer.xml"}, Directory.GetFiles(sync.localDownloadPath).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.Empty(Directory.GetFiles(Path.Combine(ftp.Root, "outgoing")))
    End Sub

    <Fact>
    Public Sub Transmit_WhileTheLastOrderFileWaitsOnTheServer_SendsAndFetchesNothing()
        Dim sync As New EdifactSync()
        File.WriteAllText(sync.bestellungTxtPath, "new")
        ' A bestellung.txt still in incoming means the previous order file has not been picked up.
        File.WriteAllText(Path.Combine(ftp.Root, "incoming", "bestellung.txt"), "old")
        File.WriteAllText(Path.Combine(ftp.Root, "outgoing", "answer.xml"), "<a/>")

        ' The transfer then fails without touching either side: the server keeps "old", the local
        ' file stays and nothing is downloaded.
        Assert.False(sync.startProcess(BaseSync.BackgroundThreadType.Daten_Uebertragen))

        Assert.Equal("old", File.ReadAllText(Path.Combine(ftp.Root, "incoming", "bestellung.txt")))
        Assert.True(File.Exists(sync.bestellungTxtPath))
        Assert.Empty(Directory.GetFiles(sync.localDownloadPath))
    End Sub

End Class
