<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class UCTabEdifactSync
    Inherits RBControl.L3DranoLorTabContent

    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/GarnoVel;component/uctabpages/uctabedifactsync.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\..\uctabpages\ucTabEdifactSync.xaml",0)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    Friend WithEvents TabGlobalGrid As System.Windows.Controls.Grid
    
    Friend WithEvents expOverview As System.Windows.Controls.Expander
    
    Friend WithEvents GridLeftNavOverviewCon As System.Windows.Controls.Grid
    
    Friend WithEvents expFilter As System.Windows.Controls.Expander
    
    Friend WithEvents SPFilterElements As System.Windows.Controls.StackPanel
    
    Friend WithEvents txtSearchtext As System.Windows.Controls.TextBox
    
    Friend WithEvents btnClearSearch As System.Windows.Controls.Button
    
    Friend WithEvents chkFilterdocumentUnPrinted As System.Windows.Controls.CheckBox
    
    Friend WithEvents chkFilterdocumentNotELO As System.Windows.Controls.CheckBox
    
    Friend WithEvents chkFilterNotTransmitted As System.Windows.Controls.CheckBox
    
    Friend WithEvents chkFilterNotCancellated As System.Windows.Controls.CheckBox
    
    Friend WithEvents chkNotDeliveryComplete As System.Windows.Controls.CheckBox
    
    Friend WithEvents chkFilterCollectivePrint As System.Windows.Controls.CheckBox
    
    Friend WithEvents chkFilterTransmissionBlock As System.Windows.Controls.CheckBox
    
    Friend WithEvents chkFilterdocumentfaxPrinted As System.Windows.Controls.CheckBox
    
    Friend WithEvents txtFilterOrdersID As System.Windows.Controls.TextBox
    
    Friend WithEvents txtFilterVendorID As System.Windows.Controls.TextBox
    
    Friend WithEvents btnActualize As System.Windows.Controls.Button
    
    Friend WithEvents tbctrlOverview As System.Windows.Controls.TabControl
    
    Friend WithEvents tbOverview As System.Windows.Controls.TabItem
    
    Friend WithEvents dgLeftContent As RBControl.RBCDataGrid
    
    Friend WithEvents expPositions As System.Windows.Controls.Expander
    
    Friend WithEvents tabCtrlDetails As System.Windows.Controls.TabControl
    
    Friend WithEvents tbItemOverview As System.Windows.Controls.TabItem
    
    Friend WithEvents spLinks As System.Windows.Controls.StackPanel
    
    Friend WithEvents btnOpenOrder As RBControl.ButtonDranolor
    
    Friend WithEvents btnOpenMandate As RBControl.ButtonDranolor
    
    Friend WithEvents btnOpenDelivery As RBControl.ButtonDranolor
    
    Friend WithEvents tbItemPositionsNOEDIT As System.Windows.Controls.TabItem
    
    Friend WithEvents dgPositionEdit As RBControl.RBCDataGrid
    
    Friend WithEvents GridDetailEditModeNOEDIT As System.Windows.Controls.Grid
    
    Friend WithEvents txtArticleNo As System.Windows.Controls.TextBox
    
    Friend WithEvents txtArticleID As System.Windows.Controls.TextBox
    
    Friend WithEvents txtVAT As System.Windows.Controls.TextBox
    
    Friend WithEvents txtDescription As System.Windows.Controls.TextBox
    
    Friend WithEvents txtDescription2 As System.Windows.Controls.TextBox
    
    Friend WithEvents tglLongtext As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents popupLongText As System.Windows.Controls.Primitives.Popup
    
    Friend WithEvents ucArticleBaseData As RBControl.UCArticleData
End Class
