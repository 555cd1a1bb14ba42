' Stand-in for the ERP framework (RBControl): the system options, rows (name, value) of the table
' SysOpt in the main database.
Imports RBControl.DBs

Public Class SystemOptionsManager

    ''' <summary>
    ''' The value of the option, Nothing when it has no row.
    ''' </summary>
    Public Shared Function getOption(name As String) As String
        Dim rows = DataBaseManager.getDataTable("SELECT value FROM SysOpt WHERE name = @p0", Configs.DranolorNGConfig.RootNameSpace, name).Rows
        Return If(rows.Count > 0 AndAlso Not IsDBNull(rows(0)(0)), rows(0)(0).ToString(), Nothing)
    End Function

    Private Shared Function getBoolean(name As String) As Boolean
        Return "true".Equals(getOption(name), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared _deliveryServiceList As List(Of Dictionary)

    Private Shared Function getInteger(name As String) As Integer?
        Dim value = getOption(name)
        Return If(String.IsNullOrEmpty(value), CType(Nothing, Integer?), Integer.Parse(value))
    End Function

    Public Shared ReadOnly Property DranoLorModuleEnabled As Boolean
        Get
            Return getBoolean(NameOf(DranoLorModuleEnabled))
        End Get
    End Property

    Public Shared ReadOnly Property EdifactModuleEnabled As Boolean
        Get
            Return getBoolean(NameOf(EdifactModuleEnabled))
        End Get
    End Property

    Public Shared ReadOnly Property LohmannRauscherTransmissionPath As String
        Get
            Return getOption(NameOf(LohmannRauscherTransmissionPath))
        End Get
    End Property

    Public Shared ReadOnly Property LohmannRauscherServer As String
        Get
            Return getOption(NameOf(LohmannRauscherServer))
        End Get
    End Property

    Public Shared ReadOnly Property LohmannRauscherVendorID As Integer?
        Get
            Return getInteger(NameOf(LohmannRauscherVendorID))
        End Get
    End Property

    ''' <summary>
    ''' The delivery services: the Dictionary entries named "DeliveryService", read once.
    ''' </summary>
    Public Shared ReadOnly Property DeliveryServiceList As List(Of Dictionary)
        Get
            If IsNothing(_deliveryServiceList) Then _deliveryServiceList = ObjectCreationManager.getListByFilter("dictionaryName = 'DeliveryService'", GetType(Dictionary), Configs.WiwamedNGConfig.RootNameSpace).Cast(Of Dictionary).ToList()
            Return _deliveryServiceList
        End Get
    End Property

    Public Shared ReadOnly Property BergmannShopModuleEnabled As Boolean
        Get
            Return getBoolean(NameOf(BergmannShopModuleEnabled))
        End Get
    End Property

    Public Shared ReadOnly Property BergmannShopTransmissionPath As String
        Get
            Return getOption(NameOf(BergmannShopTransmissionPath))
        End Get
    End Property

    Public Shared ReadOnly Property BergmannShopServer As String
        Get
            Return getOption(NameOf(BergmannShopServer))
        End Get
    End Property

    Public Shared ReadOnly Property BergmannShopVendorID As Integer?
        Get
            Return getInteger(NameOf(BergmannShopVendorID))
        End Get
    End Property

    Public Shared ReadOnly Property ArticleImagePath As String
        Get
            Return getOption(NameOf(ArticleImagePath))
        End Get
    End Property

    Public Shared ReadOnly Property HartmannTransmissionPath As String
        Get
            Return getOption(NameOf(HartmannTransmissionPath))
        End Get
    End Property

    Public Shared ReadOnly Property HartmannServer As String
        Get
            Return getOption(NameOf(HartmannServer))
        End Get
    End Property

    Public Shared ReadOnly Property HartmannModuleEnabled As Boolean
        Get
            Return getBoolean(NameOf(HartmannModuleEnabled))
        End Get
    End Property

    Public Shared ReadOnly Property DefaultDropShipment As Boolean
        Get
            Return getBoolean(NameOf(DefaultDropShipment))
        End Get
    End Property

End Class
