Imports System.IO
Imports RBControl
Imports RBControl.DBs

''' <summary>
''' The seed of a new data folder: system options (local folders under the data folder, partner
''' servers on 127.0.0.1:2121 with user and password "garnovel"), the grants, a customer, an
''' article and the hand-made sample files of seed/.
''' </summary>
Module Seed

    Sub run()
        Dim main = Configs.DranolorNGConfig.RootNameSpace
        Dim folder = DataBaseManager.DataFolder
        Dim options As New Dictionary(Of String, String) From {
            {"HartmannModuleEnabled", "true"},
            {"HartmannTransmissionPath", Path.Combine(folder, "hartmann")},
            {"HartmannServer", "127.0.0.1:2121"},
            {"HartmannUser", "garnovel"},
            {"HartmannPassword", "garnovel"},
            {"DefaultDropShipment", "false"}
        }
        For Each pair In options
            DataBaseManager.executeNonQuery("INSERT OR REPLACE INTO SysOpt (name, value) VALUES (@p0, @p1)", main, pair.Key, pair.Value)
        Next
        DataBaseManager.executeNonQuery("INSERT INTO ACL (operation, resource) VALUES ('bearbeiten', 'hartmannsync')", main)

        Call New Customer With {.customerID = 10001, .name1 = "Praxis Dr. Muster", .street = "Hauptstr. 1", .postcode = "10115", .location = "Berlin"}.Save()
        Call New Customer With {.customerID = 10002, .name1 = "Pflegeheim Sonnenhof", .street = "Parkweg 5", .postcode = "10117", .location = "Berlin"}.Save()
        Dim article As New Article With {.articleNo = "A100", .description = "Kompresse 10x10", .unit = "Pck", .orderArticleNo = "LR-4711"}
        article.articleMed.shippingUnit = 10
        article.Save()

        Dim hartmannDownload = Path.Combine(folder, "hartmann", "download")
        Directory.CreateDirectory(hartmannDownload)
        Dim samples = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed")
        For Each sample In Directory.GetFiles(samples, "TA_*.xml")
            File.Copy(sample, Path.Combine(hartmannDownload, Path.GetFileName(sample)), True)
        Next
    End Sub

End Module
