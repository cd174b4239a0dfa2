' Builds a document panel around a supplied data-view object. The constructor wires ribbon toolbar
' links, localizes captions, creates table, card and tree views, picks which one the grid shows,
' adds hidden helper columns, and applies conditional formats, the filter string and saved
' layouts. The data-view object is called back throughout for ribbon functions, templates, key and
' parent field names, formats, the filter string and transactions settings. Two shared flags make
' sure a class-wide ListBox focus handler and a metadata override for the column Fixed property
' are registered only once for the type, however many panels are created.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Ribbon

Partial Public Class DataViewPanel
    Inherits DocumentPanel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The order of steps matters. InitializeComponent must run before any named XAML element such
    ''' as Grid or the ribbon groups is touched. The two ribbons must exist before
    ''' InitPanelRibbonFunctions is called. PopulateColumns runs only after the active view and
    ''' IsFilterPopupModeExcel are set, and LoadLayouts runs last, once columns and views exist.
    ''' </summary>
    Public Sub New(ByVal idv As IDataView)
        ' These defaults stay in effect unless TransactionsPanelRibbonSettings replaces them. An
        ' empty symbol or a Nothing image leaves the transactions button with its design-time
        ' content and glyphs.
        Dim symbol As String = ""
        Dim imageSource As ImageSource = Nothing
        Dim largeGlyph As ImageSource = Nothing

        Me.idv = idv
        SelectedRows = New HashSet(Of Integer)

        FloatOnDoubleClick = False
        AllowDrag = True
        InitializeComponent()

        Grid.Margin = SetPanelMargins()
        DataContext = idv
        inRefresh = ""

        ' With transactions support off, the transactions command link is removed from the
        ' Documents group, and the block near the end that builds transactions panels is skipped
        ' as well.
        If Not Settings.ShowTransactionsSupport Then
            RibbonPageGroupDocument.ItemLinks.Remove(cmdShowTransactionsLink)
        End If

        ColumnsWidthRestoredFromRegister = False
        ' These links are kept in fields so other members can reach them. The first four are added
        ' to the quick-access toolbar below. PreviewFunction is created here but not added to the
        ' toolbar.
        AddFunction = bDataViewAdd.CreateLink()
        EditFunction = bDataViewEdit.CreateLink()
        DeleteFunction = bDataViewDelete.CreateLink()
        CreateCopyFunction = bDataViewCreateCopy.CreateLink()
        PreviewFunction = bDataViewDocument.CreateLink()

        ' When this panel's ribbon merges into the host ribbon, the page already selected in the
        ' host stays selected.
        RibbonControl.SelectedPageOnMerging = DevExpress.Xpf.Ribbon.SelectedPageOnMerging.ParentSelectedPage
        RibbonControl.ToolbarItemLinks.Add(AddFunction)
        RibbonControl.ToolbarItemLinks.Add(EditFunction)
        RibbonControl.ToolbarItemLinks.Add(DeleteFunction)
        RibbonControl.ToolbarItemLinks.Add(CreateCopyFunction)
        RibbonControl.ToolbarItemLinks.Add(bShowDataViewDialog.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bRefreshDataView.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bExportToExcel.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bPrintPreview.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bPrint.CreateLink())
        RibbonControl.ToolbarItemLinks.Add(bExportDocumentExcel.CreateLink())
        ' The history link is added only if its bar item is visible at this moment. Otherwise
        ' DocumentHistoryFunction stays Nothing, so code that uses it must check for Nothing.
        If bDocumentHistory.IsVisible Then
            DocumentHistoryFunction = bDocumentHistory.CreateLink()
            RibbonControl.ToolbarItemLinks.Add(DocumentHistoryFunction)
        Else
            DocumentHistoryFunction = Nothing
        End If
        RibbonControl.ToolbarItemLinks.Add(bGridLayout.CreateLink())

        ' A class handler fires for every ListBox in the application, not only those inside
        ' this panel, so only the first panel registers it.
        If Not IsListFocusHandlerRegistered Then
            EventManager.RegisterClassHandler(GetType(ListBox), GotFocusEvent, New RoutedEventHandler(AddressOf OnListGotFocus))
            IsListFocusHandlerRegistered = True
        End If

        ' Every toolbar link added above, including the optional history link, is set to merge its
        ' items when the panel ribbon merges with the parent ribbon.
        For Each b As BarButtonItemLink In RibbonControl.ToolbarItemLinks
            b.MergeType = BarItemMergeType.MergeItems
        Next
        ' The host is told that this panel is current while the panel is still being built, so the
        ' most recently constructed panel becomes the current one.
        Settings.HostingEnvironment().CurrentViewPanel = Me
        AllowRestore = False
        ' Id takes the counter value before the increment. If the counter holds 0, this panel gets
        ' Id 0 and the next panel gets 1.
        Id = IdCounter
        IdCounter += 1

        xView = New MyTableView
        xView.GroupValueTemplate = TryCast(Resources("GroupRowHeaderTemplate"), DataTemplate)

        xView.Name = "MyTableView"
        xView.AllowFixedGroups = DevExpress.Utils.DefaultBoolean.True
        xView.AllowMergedGrouping = True

        xView.CellStyle = TryCast(Resources("CellStyle"), Style)
        xView.AutoFilterRowCellStyle = TryCast(Resources("AutoFilterCellStyle"), Style)
        xView.idv = idv
        xView.dvp = Me
        xTreeView = New MyTreeView
        CategoryRibbon = New AsRibbon
        ContextRibbon = New AsRibbon
        DefaultFunction = ""
        ' The ribbon functions are filled only after both ribbons exist, and both are marked as
        ' completed right after the call returns.
        idv.InitPanelRibbonFunctions()
        CategoryRibbon.FillingCompleted = True
        ContextRibbon.FillingCompleted = True

        If Not IsNothing(CategoryRibbon) Then CategoryRibbon.Caption = Caption

        RibbonPageHome.Caption = My.Resources.Home
        RibbonPageData.Caption = My.Resources.DataView
        RibbonPageGroupDocument.Caption = My.Resources.Documents
        RibbonPageGroupDataView.Caption = My.Resources.DataView
        RibbonPageGroupExport.Caption = My.Resources.Export
        RibbonPageExport.Caption = My.Resources.Export
        RibbonPageHelp.Caption = My.Resources.Help
        RibbonPageGroupHelp.Caption = My.Resources.Help
        BarButtonHelp.Content = My.Resources.Help

        chkShowGroupSummaryEditor.Content = My.Resources.ShowSubTotals

        RibbonPageGroupRecords.Caption = My.Resources.Records
        RibbonPageGroupDataFilter.Caption = My.Resources.Filtering
        RibbonPageGroupDataGroup.Caption = My.Resources.Grouping
        RibbonPageGroupPrint.Caption = My.Resources.Print
        RibbonPageGroupView.Caption = My.Resources.Face
        RibbonPageGroupSelect.Caption = My.Resources.SelectingWord
        cmdTreeView.Content = My.Resources.TreeView
        cmdTreeView.ToolTip = My.Resources.TreeView

        cmdExpandGroupLevel.Content = My.Resources.ExpandLevel
        cmdExpandGroupLevel.ToolTip = My.Resources.ExpandLevel

        ' Titles and core images are applied after the captions above. Bar items that these
        ' helpers cover may therefore end up with their titles and images.
        Settings.LoadBarItemsTitles(BarManager)
        Settings.SetCoreImages(BarManager)
        Settings.SetCoreImages(RibbonPageHome)
        Settings.SetCoreImages(RibbonPageData)
        idv.TransactionsPanelRibbonSettings(symbol, imageSource, largeGlyph)
        If symbol <> "" Then
            cmdShowTransactions.Content = symbol
        End If
        If Not IsNothing(imageSource) Then
            cmdShowTransactions.Glyph = imageSource
        End If
        If Not IsNothing(largeGlyph) Then
            cmdShowTransactions.LargeGlyph = largeGlyph
        End If
        bGridLayout.Content = My.Resources.LayoutTitle
        ' In the SalesManagement system type the layout command reads "Open" instead of
        ' "Edit".
        bLayoutEdit.Content = If(SettingsHelper.SystemType = SystemTypes.SalesManagement, My.Resources.Open, My.Resources.Edit)
        bLayoutLoad.Content = My.Resources.LayoutLoad
        bLayoutSave.Content = My.Resources.Save
        bLayoutDefault.Content = My.Resources.LayoutRestoreDefault
        cmdSelectByMask.Hint = "(Ctrl + ""+"")"
        cmdUnSelectByMask.Hint = "(Ctrl + ""-"")"
        ' The expand and collapse gestures are Ctrl with the period and comma keys. Their display
        ' strings show ">" and "<" instead.
        cmdExpandGroups.KeyGesture = New KeyGesture(key:=Key.OemPeriod,
                                                    modifiers:=ModifierKeys.Control,
                                                    displayString:="Ctrl + >")
        cmdCollapseGroups.KeyGesture = New KeyGesture(key:=Key.OemComma,
                                                      modifiers:=ModifierKeys.Control,
                                                      displayString:="Ctrl + <")

        'Customization
        Grid.AutoGenerateColumns = AutoGenerateColumnsMode.None
        ' The card view is for reading only: it has no headers, filtering, moving, sorting or
        ' grouping, and it shows at most three cards per row. Double-clicking a card runs
        ' EditCard. Each template from idv is applied only when non-Nothing, so the XAML defaults
        ' stay otherwise.
        With xCardView
            .CardLayout = CardLayout.Rows
            .CardRowTemplateSelector = TryCast(Resources("mySelector"), DataTemplateSelector)
            If Not IsNothing(idv.GetCardTemplate) Then .CardTemplate = idv.GetCardTemplate()
            If Not IsNothing(idv.GetCardPrintTemplate) Then .PrintCardTemplate = idv.GetCardPrintTemplate()
            If Not IsNothing(idv.GetCardHeaderTemplate) Then .CardHeaderTemplate = idv.GetCardHeaderTemplate()
            .PrintCellStyle = TryCast(Resources("MyPrintEditStyle"), Style)
            .AllowCardResizing = True
            .ShowGroupPanel = False
            .ShowColumnHeaders = False
            .AllowColumnFiltering = False
            .AllowColumnMoving = False
            .AllowSorting = False
            .AllowGrouping = False
            .ScrollingMode = ScrollingMode.Smart
            .NavigationStyle = GridViewNavigationStyle.Row
            .ShowFocusedRectangle = True
            AddHandler .MouseDoubleClick, AddressOf EditCard
            .AllowMoveColumnToDropArea = False
            .PrintAutoCardWidth = False
            .MaxCardCountInRow = 3
            .PrintCardMargin = New Thickness(5)
        End With

        ' The checkbox selector column is kept on the left by GetColFixedProperty below, and it
        ' also appears in group rows.
        xView.ShowCheckBoxSelectorColumn = True
        xView.CheckBoxSelectorColumnWidth = 22
        xView.ShowCheckBoxSelectorInGroupRow = True
        xView.CheckBoxSelectorColumnHeaderTemplate = TryCast(Resources("SelectorColumnHeaderTemplate"), DataTemplate)

        ' In self-reference mode the tree view builds its hierarchy from the key and parent field
        ' names set just after this block.
        With xTreeView
            .ExpandNodesOnFiltering = True
            .ShowColumnHeaders = True
            .ShowCheckboxes = True
            .UseIndicatorForSelection = True
            .AllowRecursiveNodeChecking = False
            .AllowIndeterminateCheckState = False

            .UseIndicatorForSelection = False
            .UseLightweightTemplates = DevExpress.Xpf.Grid.UseLightweightTemplates.All
            .AllowConditionalFormattingMenu = True
            .AllowColumnFiltering = True
            .AllowColumnMoving = True
            .AllowSorting = True
            .ScrollingMode = ScrollingMode.Normal
            .AutoScrollOnSorting = False
            .NavigationStyle = GridViewNavigationStyle.Row
            .ShowFocusedRectangle = True
            .AllowMoveColumnToDropArea = True
            .IsTotalSummaryMenuEnabled = True
            .ShowTotalSummary = True
            .TreeDerivationMode = TreeDerivationMode.Selfreference
            .CellStyle = TryCast(Resources("CellStyle"), Style)
            .AutoFilterRowCellStyle = TryCast(Resources("AutoFilterCellStyle"), Style)
        End With
        xTreeView.KeyFieldName = idv.KeyFieldName.Trim
        xTreeView.ParentFieldName = idv.ParentFieldName.Trim

        ' Card view wins if its toggle is already checked and idv allows it. Next, the tree view
        ' is used only when allowed, both trimmed field names are non-blank, and TreeViewIsDefault
        ' is True. For example, KeyFieldName "ID" with ParentFieldName " " trims to an empty
        ' string, so the table view is used.
        If cmdCardView.IsChecked AndAlso idv.CardViewAllowed() Then
            Grid.View = xCardView
        ElseIf idv.TreeViewAllowed(TreeViewIsDefault) AndAlso idv.KeyFieldName.Trim <> "" AndAlso idv.ParentFieldName.Trim <> "" Then
            If TreeViewIsDefault Then
                Grid.View = xTreeView
                Grid.SelectionMode = MultiSelectMode.Row
                Me.SetTotalSummariesSettings()
            Else
                Grid.View = xView
            End If
        Else
            Grid.View = xView
        End If
        xView.IsRowCellMenuEnabled = True
        xView.IsTotalSummaryMenuEnabled = True
        xView.IsGroupPanelMenuEnabled = True


        ' The table view selects by cell, while the card and tree views select by row.
        If Grid.View Is xView Then
            Grid.SelectionMode = MultiSelectMode.Cell
        Else
            Grid.SelectionMode = MultiSelectMode.Row
        End If
        xView.NavigationStyle = GridViewNavigationStyle.Row
        xView.AllowConditionalFormattingMenu = True
        xView.ShowFocusedRectangle = True
        xView.ShowGroupPanel = False
        xView.ShowGroupedColumns = True
        xView.ShowTotalSummary = True
        xView.AllowBestFit = True
        ' Best-fit column widths are measured from at most 50 rows, which keeps auto-sizing cost
        ' bounded on large data.
        xView.BestFitMaxRowCount = 50
        xView.Style = Application.Current.FindResource("TableViewStyle")

        With xTreeView
            .IsRowCellMenuEnabled = True
            .ShowFocusedRectangle = True
            .AllowBestFit = True
            .BestFitMaxRowCount = 50
        End With

        ' "Selected" is a hidden, unbound Boolean column fixed on the left. It cannot be sorted,
        ' grouped, resized, moved or printed, and it is also hidden from the column chooser.
        Dim tmpCol As New MyGridColumn
        With tmpCol
            .Name = "Selected"
            .Width = 22
            .Header = ""
            .FieldName = "Selected"
            .AllowPrinting = False
            .FixedWidth = True
            .UnboundType = DevExpress.Data.UnboundColumnType.Boolean
            .AllowSorting = DevExpress.Utils.DefaultBoolean.False
            .AllowGrouping = DevExpress.Utils.DefaultBoolean.False
            .AllowResizing = DevExpress.Utils.DefaultBoolean.False
            .AllowMoving = DevExpress.Utils.DefaultBoolean.False
            .FilterPopupMode = FilterPopupMode.CheckedList
            .Fixed = FixedStyle.Left
            .Visible = False
            .ColumnChooserHeaderCaption = My.Resources.RowSelection
            Grid.Columns.Add(tmpCol)
            .ShowInColumnChooser = False
        End With


        ' "IsLeaf" is a read-only, hidden, unbound Boolean column that never shows in the column
        ' chooser.
        tmpCol = New MyGridColumn
        With tmpCol
            .Name = "IsLeaf"
            .Width = 22
            .Header = ""
            .FieldName = "IsLeaf"
            .ReadOnly = True
            .UnboundType = DevExpress.Data.UnboundColumnType.Boolean
            Grid.Columns.Add(tmpCol)
            .Visible = False
            .ShowInColumnChooser = False
        End With

        ' Conditions go only to the active table or tree view. When the card view is active, none
        ' are added.
        If Not IsNothing(idv.ConditionalFormattingList) Then
            For Each item As FormatConditionBase In ConvertConditions(idv.ConditionalFormattingList)
                If Grid.View Is xView Then
                    xView.FormatConditions.Add(item)
                ElseIf Grid.View Is xTreeView Then
                    xTreeView.FormatConditions.Add(item)
                End If
            Next
        End If


        ' If the user's filter popup setting cannot be read for any reason, the Excel-style popup
        ' is assumed.
        Try
            IsFilterPopupModeExcel = Settings.HostingEnvironment().BOS().CoreParams().FilterPopupModeExcel(Settings.HostingEnvironment().BOS().UserId)
        Catch ex As Exception
            IsFilterPopupModeExcel = True
        End Try

        PopulateColumns()
        ' Only a True value is copied, so a False from idv leaves ColHeadersShowIn2lines
        ' unchanged.
        If idv.ColHeadersIn2Lines Then
            ColHeadersShowIn2lines = idv.ColHeadersIn2Lines
        End If
        xView.GroupSummaryDisplayMode = GroupSummaryDisplayMode.AlignByColumns

        Dim mystyle As Style = Resources("SelectedRowStyle")
        xView.RowStyle = mystyle
        xView.GroupRowStyle = TryCast(Resources("GroupGridRowContentStyle"), Style)

        mystyle = Resources("SelectedTreeRowStyle")
        xTreeView.RowStyle = mystyle

        ' The details document uses the application font family. FillDetail then fills it with
        ' content.
        Dim fdoc As New FlowDocument
        fdoc.FontFamily = New FontFamily(Settings.GetFontFamily(False))
        DetailsPanel.Caption = My.Resources.ReportDetails
        DetailsPanelSc.Document = fdoc
        fdoc.FontSize = 3
        Me.FillDetail()


        Me.SetBarStates()
        Me.HeaderImage = idv.HeaderImage

        ' WPF throws if OverrideMetadata is called twice for the same type, so the shared flag
        ' limits the override to the first panel.
        If Not IsPropertyRegistered Then
            BaseColumn.FixedProperty.OverrideMetadata(GetType(GridColumn), New FrameworkPropertyMetadata(Nothing, AddressOf GetColFixedProperty))
            IsPropertyRegistered = True
        End If
        ' An empty filter string leaves the grid unfiltered and idvFilterString untouched.
        ' Otherwise the value is kept in idvFilterString and applied to the grid.
        If idv.FilterString <> "" Then
            idvFilterString = idv.FilterString
            Grid.FilterString = idvFilterString
        End If

        ' AllowShowTransactions controls whether the transactions control is created. The
        ' show-on-open flag only checks the toggle button. Both totals panels and the details
        ' panel share the same caption template.
        If Settings.ShowTransactionsSupport() Then
            If idv.AllowShowTransactions Then
                TransactionsControl = idv.CreateTransactionsControl()
            End If
            If idv.ShowTransactionsOnOpen Then cmdShowTransactions.IsChecked = True
            TotalsPanel.Caption = idv.TransactionsPanelCaption
            TotalsPanel.CaptionTemplate = TryCast(Resources("PanelsHeader"), DataTemplate)
            TotalsPanelRight.Caption = idv.TransactionsPanelCaption
            TotalsPanelRight.CaptionTemplate = TryCast(Resources("PanelsHeader"), DataTemplate)
            DetailsPanel.CaptionTemplate = TryCast(Resources("PanelsHeader"), DataTemplate)
        End If

        LoadLayouts()
        xView.SearchPanelPosition = SearchPanelPosition.OverGroupPanel
        xCardView.SearchPanelPosition = SearchPanelPosition.OverGroupPanel
        xTreeView.SearchPanelHorizontalAlignment = HorizontalAlignment.Left
    End Sub

    ''' <summary>
    ''' Coerce callback for the Fixed property of every GridColumn. The checkbox selector column,
    ''' identified by its internal field name, is always forced to the left, even when the value
    ''' being set is Right or None. Every other column keeps the value that was set.
    ''' </summary>
    Private Function GetColFixedProperty(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
        If DirectCast(CObj(d), GridColumn).FieldName = "DX$CheckboxSelectorColumn" Then
            Return FixedStyle.Left
        End If
        Return baseValue
    End Function

    ''' <summary>
    ''' Shared across all instances, so the ListBox GotFocus class handler is registered once for
    ''' the type.
    ''' </summary>
    Private Shared IsListFocusHandlerRegistered As Boolean

End Class
