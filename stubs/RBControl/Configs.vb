' Stand-in for the ERP framework (RBControl): the root namespaces of the ERP's databases. Each
' root namespace is one SQLite file in DBs.DataBaseManager.DataFolder.
Namespace Configs

    Public Class DranolorNGConfig
        Public Shared Property RootNameSpace As String = "DranolorNG"
    End Class

    Public Class ExternalHubConfig
        Public Shared Property RootNameSpace As String = "ExternalHub"
    End Class

End Namespace
