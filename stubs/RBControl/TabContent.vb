' Stand-in for the ERP framework (RBControl): the WPF tab base classes and controls that the
' module's screens build on, with just the members they use, and the host window they talk to.
' They compile here; Mono has no WPF, so they are not run.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon

Public Delegate Sub InWrongThreadDelegate()

''' <summary>
''' The ERP's main window as the tabs see it: a plain stand-in that logs what it is told.
''' </summary>
Public Class HostWindow

    ''' <summary>
    ''' The ribbon buttons of each tag, as the host's ribbon registers them.
    ''' </summary>
    Public ReadOnly ribbonButtons As New Dictionary(Of String, List(Of RibbonButtonDranoLor))

    Public Sub CloseOtherTabs(tab As L0BasicTabContent)
        LogManager.logDebug("Host: andere Tabs schließen außer " & tab.GetType().Name)
    End Sub

    Public Sub RestoreTabs()
        LogManager.logDebug("Host: Tabs wiederherstellen: " & Configs.DranolorNGConfig.LastTabs)
    End Sub

    Public Sub OpenRelatedTabPage(source As Object)
        LogManager.logDebug("Host: Tab öffnen für " & If(source, "").ToString())
    End Sub

End Class

Public Class L0BasicTabContent
    Inherits UserControl

    Private Shared ReadOnly host As New HostWindow()

    Public ReadOnly Property GlobalWindow As HostWindow
        Get
            Return host
        End Get
    End Property

    Protected ReadOnly Property RootNameSpace As String
        Get
            Return Configs.DranolorNGConfig.RootNameSpace
        End Get
    End Property

    Public ReadOnly Property RibbonButtons(tag As String) As List(Of RibbonButtonDranoLor)
        Get
            If IsNothing(GlobalWindow) OrElse Not GlobalWindow.ribbonButtons.ContainsKey(tag) Then Return New List(Of RibbonButtonDranoLor)
            Return GlobalWindow.ribbonButtons(tag)
        End Get
    End Property

    Protected Overridable Sub refreshContent()
    End Sub

    Public Sub OpenRelatedTabPage(source As Object, e As RoutedEventArgs)
        If Not IsNothing(GlobalWindow) Then GlobalWindow.OpenRelatedTabPage(source)
    End Sub

End Class

''' <summary>
''' A tab with an overview grid of overViewType objects, filtered by the elements in
''' panelFilterElements, and a grid of the selected object's positionType objects.
''' </summary>
Public MustInherit Class L3DranoLorTabContent
    Inherits L0BasicTabContent

    Protected initialization As Boolean
    Protected filterMng As FilterManager
    Protected dgvOverviewPendingFilter As Boolean

    Public MustOverride ReadOnly Property overViewType As Type
    Public MustOverride ReadOnly Property positionType As Type
    Public MustOverride ReadOnly Property panelLinks As Panel
    Public MustOverride ReadOnly Property gridForOverviewEditMode As List(Of Grid)
    Public MustOverride ReadOnly Property gridForDetailEditMode As List(Of Grid)
    Public MustOverride ReadOnly Property gridForTabControl As Grid
    Public MustOverride ReadOnly Property datagridOverview As RBCDataGrid
    Public MustOverride ReadOnly Property datagridPositionsEdit As RBCDataGrid
    Public MustOverride ReadOnly Property expanderOverview As Expander
    Public MustOverride ReadOnly Property expanderPositions As FrameworkElement
    Public MustOverride ReadOnly Property expanderFilter As Expander
    Public MustOverride ReadOnly Property panelFilterElements As Panel
    Public MustOverride ReadOnly Property textBoxSearchtext As TextBox
    Public MustOverride ReadOnly Property buttonDetailNew As Button
    Public MustOverride ReadOnly Property buttonDetailEdit As Button
    Public MustOverride ReadOnly Property buttonDetailCancel As Button
    Public MustOverride ReadOnly Property buttonOverviewEdit As Button
    Public MustOverride ReadOnly Property buttonOverviewCancel As Button
    Public MustOverride ReadOnly Property buttonOverviewSave As Button
    Public MustOverride ReadOnly Property buttonDetailSave As Button
    Public MustOverride ReadOnly Property buttonDetailCopy As Button
    Public MustOverride ReadOnly Property buttonClearSearch As Button
    Public MustOverride ReadOnly Property tabControlDetails As TabControl
    Public MustOverride ReadOnly Property overViewEditModeFirstFocus As UIElement
    Public MustOverride ReadOnly Property detailEditModeFirstFocus As UIElement

    Public Sub New()
        AddHandler Loaded, Sub() InitDataGrid()
    End Sub

    Public Overridable Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Sets up the filter and the grids; a filter asked for before applies now.
    ''' </summary>
    Protected Overridable Sub InitDataGrid()
        If IsNothing(filterMng) Then
            filterMng = New FilterManager(Me)
            AddHandler datagridOverview.SelectionChanged, Sub() SelectPositionsToOverview()
        End If
        If dgvOverviewPendingFilter Then
            dgvOverviewPendingFilter = False
            filterMng.Actualize(False)
        End If
    End Sub

    Protected Overridable Sub SelectPositionsToOverview()
        Dim selected = TryCast(datagridOverview.SelectedItem, BaseClassData)
        datagridPositionsEdit.ItemsSource = If(IsNothing(selected), Nothing,
            ObjectCreationManager.getListByFilter(BaseClassData.keyName(overViewType) & " = " & selected.ID, positionType, RootNameSpace))
    End Sub

    Public Overridable Sub ActualizeFilter()
        filterMng.Actualize(False)
    End Sub

End Class

''' <summary>
''' Filters the overview: each filter element carries its condition in Tag. A checked CheckBox
''' adds its Tag as it is; a TextBox with text adds "Tag IN (values)", the values split at "|".
''' </summary>
Public Class FilterManager

    Private ReadOnly tab As L3DranoLorTabContent

    Public Sub New(tab As L3DranoLorTabContent)
        Me.tab = tab
    End Sub

    Public Sub Actualize(keepSelection As Boolean)
        Dim conditions As New List(Of String) From {"1 = 1"}
        For Each element In tab.panelFilterElements.Children.OfType(Of FrameworkElement)().Where(Function(x) Not IsNothing(x.Tag))
            Dim check = TryCast(element, CheckBox)
            Dim text = TryCast(element, TextBox)
            If Not IsNothing(check) AndAlso check.IsChecked Then conditions.Add(check.Tag.ToString())
            If Not IsNothing(text) AndAlso Not String.IsNullOrEmpty(text.Text) Then
                conditions.Add(text.Tag.ToString() & " IN (" & String.Join(", ", text.Text.Split("|"c).Select(Function(v) CInt(v))) & ")")
            End If
        Next
        tab.datagridOverview.ItemsSource = ObjectCreationManager.getListByFilter(String.Join(" AND ", conditions), tab.overViewType, Configs.DranolorNGConfig.RootNameSpace)
    End Sub

End Class

Public Class RBCDataGrid
    Inherits DataGrid
End Class

Public Class ButtonDranolor
    Inherits Button
End Class

Public Class RibbonButtonDranoLor
    Inherits RibbonButton
End Class

Public Class RibbonGroupDranoLor
    Inherits RibbonGroup
End Class

''' <summary>
''' Shows an article's data; asks the host to open the tab of an object it links to.
''' </summary>
Public Class UCArticleData
    Inherits UserControl

    Public Shared ReadOnly OpenRelatedTabPageEventEvent As RoutedEvent = EventManager.RegisterRoutedEvent("OpenRelatedTabPageEvent", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(UCArticleData))

    Public Custom Event OpenRelatedTabPageEvent As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](OpenRelatedTabPageEventEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](OpenRelatedTabPageEventEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

End Class
