Imports System.IO
Imports System.IO.Compression
Imports RBControl
Imports RBControl.DBs

''' <summary>
''' The seed of a new data folder: system options (local folders under the data folder, partner
''' servers on 127.0.0.1:2121 with user and password "garnovel"), the grants, customers, an
''' article, an open Lohmann-Rauscher order and the hand-made sample files of seed/. The folder
''' ftp/ is meant to be served by the local FTP server.
''' </summary>
Module Seed

    ''' <summary>
    ''' Main calls this when the data folder has no database file yet; it expects a fresh database,
    ''' since the CREATE TABLE below has no IF NOT EXISTS and would fail on a second run.
    ''' </summary>
    Sub run()
        Dim main = Configs.DranolorNGConfig.RootNameSpace
        Dim folder = DataBaseManager.DataFolder
        ' The vendor IDs 7 and 8 match the vendors saved below, and each transmission path is the
        ' root under which BaseSync builds its upload, download and archive folders.
        Dim options As New Dictionary(Of String, String) From {
            {"HartmannModuleEnabled", "true"},
            {"HartmannTransmissionPath", Path.Combine(folder, "hartmann")},
            {"HartmannServer", "127.0.0.1:2121"},
            {"HartmannUser", "garnovel"},
            {"HartmannPassword", "garnovel"},
            {"DefaultDropShipment", "false"},
            {"DranoLorModuleEnabled", "true"},
            {"EdifactModuleEnabled", "true"},
            {"LohmannRauscherVendorID", "7"},
            {"LohmannRauscherTransmissionPath", Path.Combine(folder, "edifact")},
            {"LohmannRauscherServer", "127.0.0.1:2121"},
            {"LohmannRauscherUser", "garnovel"},
            {"LohmannRauscherPassword", "garnovel"},
            {"BergmannShopModuleEnabled", "true"},
            {"BergmannShopVendorID", "8"},
            {"BergmannShopTransmissionPath", Path.Combine(folder, "bergmann")},
            {"BergmannShopServer", "127.0.0.1:2121"},
            {"BergmannShopUser", "garnovel"},
            {"BergmannShopPassword", "garnovel"},
            {"ArticleImagePath", Path.Combine(folder, "images")}
        }
        For Each pair In options
            ' Key and value bind to @p0 and @p1 in that order.
            DataBaseManager.executeNonQuery("INSERT OR REPLACE INTO SysOpt (name, value) VALUES (@p0, @p1)", main, pair.Key, pair.Value)
        Next
        ' downloadFiles checks the bearbeiten grant on the target's ACL resource before any
        ' transfer and throws UnauthorizedAccessException without it.
        DataBaseManager.executeNonQuery("INSERT INTO ACL (operation, resource) VALUES ('bearbeiten', 'hartmannsync'), ('OP_write', 'sync_edifact'), ('OP', 'RBCEdifactSync'), ('execute', 'BergmannSyncResource'), ('bearbeiten', 'BergmannSyncResource')", main)
        ' Customers 10001 and 10002 get the LRCustomerNo values 98765 and 98766.
        DataBaseManager.executeNonQuery("CREATE TABLE CustomerExtraField (customerID INTEGER PRIMARY KEY, LRCustomerNo TEXT)", main)
        DataBaseManager.executeNonQuery("INSERT INTO CustomerExtraField VALUES (10001, '98765'), (10002, '98766')", main)

        Call New Customer With {.customerID = 10001, .name1 = "Praxis Dr. Muster", .street = "Hauptstr. 1", .postcode = "10115", .location = "Berlin"}.Save()
        Call New Customer With {.customerID = 10002, .name1 = "Pflegeheim Sonnenhof", .street = "Parkweg 5", .postcode = "10117", .location = "Berlin"}.Save()
        ' The order number LR-4711 is carried into the order position below.
        Dim article As New Article With {.articleNo = "A100", .description = "Kompresse 10x10", .unit = "Pck", .orderArticleNo = "LR-4711"}
        article.articleMed.shippingUnit = 10
        ' The article must be saved before the order, because the position takes its articleID.
        article.Save()
        Call New Vendor With {.vendorID = 7, .name1 = "Lohmann & Rauscher"}.Save()
        Call New Vendor With {.vendorID = 8, .name1 = "Bergmann"}.Save()
        ' Vendor 7 is the LohmannRauscherVendorID option, and dropShipment is True here although
        ' DefaultDropShipment is false.
        Dim order As New Orders With {.vendorID = 7, .deliveryCustomerID = 10001, .headerText = "Bitte liefern", .dropShipment = True}
        order.ordersPositions.Add(New OrdersPosition With {.articleID = article.articleID, .articleNo = article.articleNo, .orderArticleNo = article.orderArticleNo, .amount = 5})
        order.Save()

        ' This is the Hartmann transmission path plus "download", the same folder that
        ' localDownloadPath creates.
        Dim hartmannDownload = Path.Combine(folder, "hartmann", "download")
        Directory.CreateDirectory(hartmannDownload)
        Dim samples = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed")
        ' A missing seed folder next to the executable makes Directory.GetFiles throw.
        For Each sample In Directory.GetFiles(samples, "TA_*.xml")
            File.Copy(sample, Path.Combine(hartmannDownload, Path.GetFileName(sample)), True)
        Next

        Directory.CreateDirectory(Path.Combine(folder, "images"))
        ' The download and upload folders are the server folders /download/ and /upload/ that
        ' BaseSync's shop transfer reads and writes.
        For Each ftpFolder In {"incoming", "outgoing", "ORDERS", "images", "download", "upload"}
            Directory.CreateDirectory(Path.Combine(folder, "ftp", ftpFolder))
        Next
        ' The EDIFACT sample is packed as a zip in the server's outgoing folder.
        Using zip = ZipFile.Open(Path.Combine(folder, "ftp", "outgoing", "DE_ATOS_1001.zip"), ZipArchiveMode.Create)
            zip.CreateEntryFromFile(Path.Combine(samples, "DE_ATOS_1001.edi"), "DE_ATOS_1001.edi")
        End Using
        For Each sample In {"artikel_1.xml", "auftrag_5001.xml"}
            ' These copies have no overwrite flag, so they throw if the files already exist.
            File.Copy(Path.Combine(samples, sample), Path.Combine(folder, "ftp", "download", sample))
        Next
        ' The image zip holds A100.png, named after the seeded article A100, for the Bergmann
        ' image download step.
        Using zip = ZipFile.Open(Path.Combine(folder, "ftp", "images", "bilder.zip"), ZipArchiveMode.Create)
            zip.CreateEntryFromFile(Path.Combine(samples, "A100.png"), "A100.png")
        End Using
    End Sub

End Module
