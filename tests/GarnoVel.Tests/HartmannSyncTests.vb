Imports System.IO
Imports GarnoVel
Imports RBControl
Imports Xunit

''' <summary>
''' Tests the order file import, which needs no FTP; each test gets its own data folder, two
''' customers and article A100.
''' </summary>
Public Class HartmannSyncTests

    Private ReadOnly folder As String
    Private ReadOnly download As String

    Public Sub New()
        ' The path option is inserted as a plain name and then set to a full path in the data
        ' folder, known only once newDataFolder returns; DefaultDropShipment true marks imported
        ' positions as drop shipments.
        folder = newDataFolder(New Dictionary(Of String, String) From {{"HartmannTransmissionPath", "hartmann"}, {"DefaultDropShipment", "true"}})
        DBs.DataBaseManager.executeNonQuery("UPDATE SysOpt SET value = @p0 WHERE name = 'HartmannTransmissionPath'", Configs.DranolorNGConfig.RootNameSpace, Path.Combine(folder, "hartmann"))
        download = Path.Combine(folder, "hartmann", "download")
        Directory.CreateDirectory(download)
        Call New Customer With {.customerID = 10001, .name1 = "Praxis"}.Save()
        Call New Customer With {.customerID = 10002, .name1 = "Heim"}.Save()
        newArticle("A100")
    End Sub

    ''' <summary>
    ''' Customer partner ID is the ordering customer and Distributor the delivery customer; line i,
    ''' counted from 0, gets line number i+1 and quantity i+5, so two lines give 5 and 6.
    ''' </summary>
    Private Sub writeOrder(orderNo As String, customer As String, distributor As String, ParamArray lines() As String)
        Dim orderLines = lines.Select(Function(articleNo, i) $"<OrderLine><LineNumber type=""Buyer"">{i + 1}</LineNumber><Description>Pos {i + 1}</Description><quantity>{i + 5}</quantity><AdditionalIdentification type=""Customer"">{articleNo}</AdditionalIdentification></OrderLine>")
        File.WriteAllText(Path.Combine(download, $"TA_{orderNo}_1.xml"),
            $"<Order version=""1.0""><OrderHeader><ReferencedOrder><BuyerOrderNumber>{orderNo}</BuyerOrderNumber></ReferencedOrder>" &
            $"<BuyerParty><PartnerID type=""Customer"">{customer}</PartnerID><PartnerID type=""Distributor"">{distributor}</PartnerID>" &
            $"<PartnerName1>Praxis</PartnerName1><PartnerCity>Berlin</PartnerCity><PartnerCountryCode>DE</PartnerCountryCode></BuyerParty></OrderHeader>" &
            String.Join("", orderLines) & "</Order>")
    End Sub

    Private Function import() As Boolean
        Return New HartmannSync().startProcess(BaseSync.BackgroundThreadType.Bestellungen_Verarbeiten)
    End Function

    <Fact>
    Public Sub Import_MakesEachOrderFileOneMandateAndArchivesIt()
        ' Two lines with the same article still become two positions.
        writeOrder("200000001", "10001", "10002", "A100", "A100")

        Assert.True(import())

        Dim mandate = Assert.Single(mandates())
        Assert.Equal("HARTMANN 200000001", mandate.internalDescription)
        ' Customer partner 10001 becomes the customer and Distributor 10002 the delivery customer.
        Assert.Equal(10001, mandate.customerID)
        Assert.Equal(10002, mandate.deliveryCustomerID)
        Assert.Equal({5D, 6D}, mandate.mandatePositions.Select(Function(p) p.amount))
        Assert.All(mandate.mandatePositions, Sub(p)
                                                 Assert.Equal("A100", p.articleProp.articleNo)
                                                 Assert.True(p.dropShipment)
                                             End Sub)
        Assert.Empty(Directory.GetFiles(download))
        ' The file leaves the download folder and lands in archive/download with a prefix.
        Assert.Single(Directory.GetFiles(Path.Combine(folder, "hartmann", "archive", "download"), "*TA_200000001_1.xml"))
        Assert.EndsWith("Bedienelemente aktiviert", lastControlsSwitch())
    End Sub

    <Fact>
    Public Sub Import_OrderImportedBefore_IsSkippedAndArchived()
        writeOrder("200000001", "10001", "10002", "A100")
        Assert.True(import())
        writeOrder("200000001", "10001", "10002", "A100")

        ' Importing the same order number again succeeds but adds no mandate; the file is still
        ' archived and a message is logged.
        Assert.True(import())

        Assert.Single(mandates())
        Assert.Empty(Directory.GetFiles(download))
        Assert.Contains("bereits in die Import-Datenbank übertragen", LogManager.getTargetSyncCollectedMessages(LogManager.SyncTarget.Hartmann))
    End Sub

    <Fact>
    Public Sub Import_UnknownArticleOrCustomer_SavesNothingAndKeepsTheFile()
        ' One file names unknown article XX, the other unknown customer 99999.
        writeOrder("200000002", "10001", "10002", "XX")
        writeOrder("200000003", "99999", "10002", "A100")

        ' The run still succeeds, but no mandate is saved and both files stay in the download
        ' folder.
        Assert.True(import())

        Assert.Empty(mandates())
        Assert.Equal(2, Directory.GetFiles(download).Length)
    End Sub

    <Fact>
    Public Sub Import_OrderWithoutCustomerNumber_IsSkippedAndTheNextImported()
        ' This file has a Distributor partner ID but no Customer one.
        File.WriteAllText(Path.Combine(download, "TA_200000006_1.xml"), "<Order version=""1.0""><OrderHeader><ReferencedOrder><BuyerOrderNumber>200000006</BuyerOrderNumber></ReferencedOrder>" &
            "<BuyerParty><PartnerID type=""Distributor"">10002</PartnerID><PartnerName1>Praxis</PartnerName1></BuyerParty></OrderHeader>" &
            "<OrderLine><LineNumber type=""Buyer"">1</LineNumber><quantity>1</quantity><AdditionalIdentification type=""Customer"">A100</AdditionalIdentification></OrderLine></Order>")
        writeOrder("200000007", "10001", "10002", "A100")

        ' The order without a customer number is skipped and the next file is still imported.
        Assert.True(import())

        Assert.Equal("HARTMANN 200000007", Assert.Single(mandates()).internalDescription)
    End Sub

    <Fact>
    Public Sub Import_InvalidDeliveryCustomer_DeliversToTheCustomer()
        ' 1234567 matches no customer, so the delivery falls back to ordering customer 10001.
        writeOrder("200000004", "10001", "1234567", "A100")

        Assert.True(import())

        Assert.Equal(10001, Assert.Single(mandates()).deliveryCustomerID)
    End Sub

    <Fact>
    Public Sub Import_FileWithoutOrderLines_EndsTheRunAsFailed()
        ' A file with a header but no OrderLine at all.
        File.WriteAllText(Path.Combine(download, "TA_200000005_1.xml"), "<Order version=""1.0""><OrderHeader><ReferencedOrder><BuyerOrderNumber>200000005</BuyerOrderNumber></ReferencedOrder></OrderHeader></Order>")

        ' Such a file makes the whole run return False and nothing is saved.
        Assert.False(import())

        Assert.Empty(mandates())
    End Sub

End Class
