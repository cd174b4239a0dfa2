' Shows an ITreeView's data as a tree list in a dockable document panel with its own ribbon of
' record, data view, print and export commands. The constructor runs its steps in a fixed order:
' it stores the view, builds the ribbon links, builds the tree, adds the context and category
' functions, and only then sets the ribbon item states. Each panel takes a sequential Id from a
' shared counter. BindData is the step that hands the view's data to the tree. Captions come from
' Core resources, and the user's filter mode, fonts, bar titles and images come from Settings.
Imports System.Windows.Controls
Imports QuataVik.Core

Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Documents
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports DevExpress.Data
Imports DevExpress.Xpf.Core.Filtering

Imports DevExpress.XtraPrinting

Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Bars.Native
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Utils
Imports System.Windows.Markup
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Core

Partial Public Class TreeViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel

    ''' <summary>
    ''' Taken from the shared IdCounter in the constructor, so the first panel gets 1, the next 2,
    ''' and so on.
    ''' </summary>
    Public ReadOnly Id As Integer
    Private Shared IdCounter As Integer = 1
    ''' <summary>
    ''' Set once the ListBox focus class handler is registered and never reset, so every later panel
    ''' skips the registration.
    ''' </summary>
    Private Shared IsColumnChooserFocusHandlerRegistered As Boolean

    Public Const BestFitMaxRowCount As Integer = 50


    WithEvents CategoryRibbon As AsRibbon
    WithEvents ContextRibbon As AsRibbon

    Dim inRefresh As Boolean = False

    Dim columnsWidthRestoredFromRegister As Boolean = False

    Dim disableUIChanges As Boolean = False

    Private IsFilterPopupModeExcel As Boolean

    WithEvents currentSelectedRowsTotalSummaryItem As TreeListSummaryItem

    ''' <summary>
    ''' itv and Id are assigned before any of the Initialize calls run.
    ''' </summary>
    Public Sub New(ByVal treeView As ITreeView)
        InitializeComponent()

        Me.FloatOnDoubleClick = False
        Me.AllowDrag = True
        Me.AllowRestore = False
        Me.Caption = treeView.Caption()

        itv = treeView
        Id = IdCounter
        IdCounter += 1

        InitializeRibbon()

        InitializeTree()

        InitializeContextAndCategoryFunctions()

        SetRibbonItemsStates()

        ' The class handler applies to every ListBox in the application, not only to this panel's,
        ' so only the first panel registers it.
        If Not IsColumnChooserFocusHandlerRegistered Then
            EventManager.RegisterClassHandler(GetType(ListBox),
                                              ListBox.GotFocusEvent,
                                              New RoutedEventHandler(AddressOf OnTreeColumnChooserListBoxGotFocus))
            IsColumnChooserFocusHandlerRegistered = True
        End If

        ' Reads the current user's filter popup mode through the hosting environment's core
        ' parameters.
        Try
            ' If this lookup throws for any reason, the Catch below falls back to the Excel-style
            ' filter popup.
            IsFilterPopupModeExcel = Settings.HostingEnvironment().BOS().CoreParams().FilterPopupModeExcel(Settings.HostingEnvironment().BOS().UserId)

        Catch ex As Exception
            IsFilterPopupModeExcel = True
        End Try

        ' The details document is attached to DetailsPanelSc before FillDetail fills it, so the
        ' fill writes into the document that is on screen.
        Dim detailsDocument As New FlowDocument()
        detailsDocument.FontFamily = New FontFamily(Settings.GetFontFamily(False))
        DetailsPanel.Caption = Core.Resources.ReportDetails
        DetailsPanelSc.Document = detailsDocument
        detailsDocument.FontSize = 3
        FillDetail()
    End Sub

    Public Sub BindData()
        ' Selection is cleared before the source is swapped, so no selection from the previous
        ' rows carries over to the new data.
        ClearSelection()
        Tree.ItemsSource = itv.Data
    End Sub

    ''' <summary>
    ''' These links are Nothing until InitializeRibbon creates them, which the constructor does
    ''' before any other setup.
    ''' </summary>
    Public AddFunction As BarButtonItemLink
    Public EditFunction As BarButtonItemLink
    Public DeleteFunction As BarButtonItemLink
    Public CreateCopyFunction As BarButtonItemLink
    Public PreviewFunction As BarButtonItemLink
    Public DocumentHistoryFunction As BarButtonItemLink
    Dim DefaultFunction As String = String.Empty
    Private ShownGridMenu As DevExpress.Xpf.Bars.PopupMenu

    ''' <summary>
    ''' Creates links for the record and document history items and keeps them in the public fields.
    ''' It then adds those links and new links for the dialog, refresh, export and print items to
    ''' the ribbon toolbar, in the order they are added. Captions are set last, once all the links
    ''' exist.
    ''' </summary>
    Private Sub InitializeRibbon()

        AddFunction = bDataViewAdd.CreateLink
        EditFunction = bDataViewEdit.CreateLink
        DeleteFunction = bDataViewDelete.CreateLink
        CreateCopyFunction = bDataViewCreateCopy.CreateLink
        PreviewFunction = bDataViewDocument.CreateLink
        DocumentHistoryFunction = bDocumentHistory.CreateLink

        RibbonControl.ToolbarItemLinks.Add(AddFunction)
        RibbonControl.ToolbarItemLinks.Add(EditFunction)
        RibbonControl.ToolbarItemLinks.Add(DeleteFunction)
        RibbonControl.ToolbarItemLinks.Add(CreateCopyFunction)
        RibbonControl.ToolbarItemLinks.Add(bShowDataViewDialog.CreateLink)
        RibbonControl.ToolbarItemLinks.Add(bRefreshDataView.CreateLink)
        RibbonControl.ToolbarItemLinks.Add(bExportToExcel.CreateLink)
        RibbonControl.ToolbarItemLinks.Add(bPrintPreview.CreateLink)
        RibbonControl.ToolbarItemLinks.Add(bPrint.CreateLink)
        RibbonControl.ToolbarItemLinks.Add(bExportDocumentExcel.CreateLink)
        RibbonControl.ToolbarItemLinks.Add(DocumentHistoryFunction)
        SetRibbonItemsCaptions()
    End Sub


    Private DwpFunctions As Dictionary(Of String, DwpMenuItem) = New Dictionary(Of String, DwpMenuItem)


    ''' <summary>
    ''' Replaces the designer captions with localized resource strings. Bar item titles and images
    ''' are then loaded through Settings.
    ''' </summary>
    Private Sub SetRibbonItemsCaptions()
        RibbonPageHome.Caption = Core.Resources.Home

        RibbonPageGroupRecords.Caption = Core.Resources.Records
        RibbonPageGroupDataView.Caption = Core.Resources.DataView
        RibbonPageGroupPrint.Caption = Core.Resources.Print
        RibbonPageGroupDocument.Caption = Core.Resources.Documents

        bExpandCollapseNodes.Content = Core.Resources.ExpandCollapseNodes


        RibbonPageData.Caption = Core.Resources.DataView

        RibbonPageGroupView.Caption = Core.Resources.View
        ' Repeats the assignment on the line above, which has no further effect.
        RibbonPageGroupView.Caption = Core.Resources.View

        RibbonPageGroupDataFilter.Caption = Core.Resources.Filtering

        RibbonPageGroupDataGroup.Caption = Core.Resources.Grouping

        RibbonPageGroupSelect.Caption = Core.Resources.SelectingWord

        RibbonPageExport.Caption = Core.Resources.Export
        RibbonPageGroupExport.Caption = Core.Resources.Export

        RibbonPageHelp.Caption = Core.Resources.Help
        RibbonPageGroupHelp.Caption = Core.Resources.Help

        BarButtonHelp.Content = Core.Resources.Help
        chkShowGroupSummaryEditor.Content = Core.Resources.ShowSubTotals
        Settings.LoadBarItemsTitles(BarManager)
        Settings.SetCoreImages(BarManager)
        Settings.SetCoreImages(RibbonPageHome)
        Settings.SetCoreImages(RibbonPageData)
    End Sub
End Class
