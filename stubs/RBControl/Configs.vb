' Stand-in for the ERP framework (RBControl): the root namespaces of the ERP's databases. Each
' root namespace is one SQLite file in DBs.DataBaseManager.DataFolder.
Namespace Configs

    Public Class DranolorNGConfig
        Public Shared Property RootNameSpace As String = "DranolorNG"
        Public Shared Property LastTabs As String

        Public Shared Sub saveLastTabs(tabs As String)
            LastTabs = tabs
            ConfigManager.saveConfig(GetType(DranolorNGConfig))
        End Sub
    End Class

    Public Class GarnoVelConfig
        Public Shared Property RootNameSpace As String = "GarnoVel"
        Public Shared Property NightModeAutoSync As Boolean
    End Class

    ''' <summary>
    ''' Keeps the Shared settings of a config class in SysOpt, as "Class.Setting".
    ''' </summary>
    Public Class ConfigManager

        Private Shared ReadOnly configTypes As Type() = {GetType(DranolorNGConfig), GetType(GarnoVelConfig)}

        Private Shared Function settings(t As Type) As IEnumerable(Of Reflection.PropertyInfo)
            Return t.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).Where(Function(p) p.Name <> "RootNameSpace")
        End Function

        Public Shared Sub saveConfig(t As Type)
            For Each p In settings(t)
                DBs.DataBaseManager.executeNonQuery("INSERT OR REPLACE INTO SysOpt (name, value) VALUES (@p0, @p1)", DranolorNGConfig.RootNameSpace, t.Name & "." & p.Name, If(p.GetValue(Nothing), "").ToString())
            Next
        End Sub

        ''' <summary>
        ''' Loads the saved settings of the config class with that root namespace and returns an
        ''' instance of it.
        ''' </summary>
        Public Shared Function getConfig(rootNameSpace As String) As Object
            Dim t = configTypes.First(Function(x) x.GetProperty("RootNameSpace").GetValue(Nothing).Equals(rootNameSpace))
            For Each p In settings(t)
                Dim value = SystemOptionsManager.getOption(t.Name & "." & p.Name)
                If Not IsNothing(value) Then p.SetValue(Nothing, Convert.ChangeType(value, p.PropertyType, Globalization.CultureInfo.InvariantCulture))
            Next
            Return Activator.CreateInstance(t)
        End Function

    End Class

    Public Class WiwamedNGConfig
        Public Shared Property RootNameSpace As String = "WiwamedNG"
    End Class

    Public Class ExternalHubConfig
        Public Shared Property RootNameSpace As String = "ExternalHub"
    End Class

End Namespace
