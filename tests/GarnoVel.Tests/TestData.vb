Imports System.IO
Imports RBControl
Imports RBControl.DBs
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new data folder for each test, with the options and records the jobs read.
''' </summary>
Public Module TestData

    Public Function newDataFolder(options As Dictionary(Of String, String)) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "garnovel-test-" & Guid.NewGuid().ToString("N"))
        DataBaseManager.DataFolder = folder
        For Each pair In options
            DataBaseManager.executeNonQuery("INSERT INTO SysOpt (name, value) VALUES (@p0, @p1)", Configs.DranolorNGConfig.RootNameSpace, pair.Key, pair.Value)
        Next
        For Each target As LogManager.SyncTarget In [Enum].GetValues(GetType(LogManager.SyncTarget))
            LogManager.clearTargetSyncCollectedMessages(target)
        Next
        Return folder
    End Function

    Public Sub grant(operation As String, resource As String)
        DataBaseManager.executeNonQuery("INSERT INTO ACL (operation, resource) VALUES (@p0, @p1)", Configs.DranolorNGConfig.RootNameSpace, operation, resource)
    End Sub

    Public Function newArticle(articleNo As String, Optional isDeletedState As Boolean = False) As Article
        Dim article As New Article With {.articleNo = articleNo, .description = "Artikel " & articleNo, .unit = "Stk", .isDeletedState = isDeletedState}
        article.articleMed.shippingUnit = 10
        article.Save()
        Return article
    End Function

    ''' <summary>
    ''' The last line of the general log in which a step disabled or enabled the controls.
    ''' </summary>
    Public Function lastControlsSwitch() As String
        Return File.ReadAllLines(Path.Combine(LogManager.LogFolder, "general.log")).Last(Function(l) l.Contains("Bedienelemente"))
    End Function

    ''' <summary>
    ''' The mandates imported into the ExternalHub database.
    ''' </summary>
    Public Function mandates() As List(Of Mandate)
        Return ObjectCreationManager.getListByFilter("1 = 1", GetType(Mandate), Configs.ExternalHubConfig.RootNameSpace).Cast(Of Mandate).ToList()
    End Function

End Module
