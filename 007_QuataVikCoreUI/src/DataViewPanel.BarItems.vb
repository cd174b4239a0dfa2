' Connects the ribbon and bar commands of a docked data-view document panel to actions on its
' grid. SetBarStates decides which commands are enabled from the permission flags and from which
' grid view is active: table, tree, card or none. It also binds the grouping, sort and filter
' clearing commands to live grid state, so they follow the grid without further calls.
' HandleButtonClick dispatches clicks by comparing the sender with each bar item, and calls
' SetBarStates again after switching between card, tree and table views. Keyboard, mouse-wheel and
' dock-closing handlers add shortcuts and turn closing of the details and totals panels into
' hiding them.
Imports System.ComponentModel
Imports QuataVik.Core.Entity
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports System.Windows.Controls
Imports DevExpress.Xpf.Charts
Imports System.Windows
Imports DevExpress.Mvvm.UI.Native
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports System.IO
Imports System.Windows.Media
Imports DevExpress.XtraPrinting
Imports DevExpress.Utils
Imports System.Windows.Media.Media3D
Imports DevExpress.Xpf.Map
Imports System.Windows.Data
Imports DevExpress.XtraReports.UserDesigner
Imports System.IO.Compression
Imports QuataVik.Core.Daydreamer
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Docking.Visualizers
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Docking.Base

Partial Public Class DataViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel

#Region "Behaviors"

        ''' <summary>
        ''' Enablement is worked out from the identity of Grid.View compared with xView, xTreeView
        ''' and xCardView, so this must run again after any view switch. HandleButtonClick does this
        ''' after toggling card or tree view.
        ''' </summary>
        Public Sub SetBarStates()
            ' When the current data view is a grouping report, the layout edit, load and save
            ' commands are disabled further down.
            Dim isgroupbydv As Boolean = TypeOf idv Is GroupByDataView

            bRefreshDataView.IsEnabled = True
            bShowDataViewDialog.IsEnabled = DialogSupported

            bDataViewAdd.IsEnabled = AllowAdd
            ' Edit stays usable for view-only access, and HandleButtonClick then opens View
            ' instead of Edit.
            bDataViewEdit.IsEnabled = AllowEdit OrElse AllowView
            bDataViewDelete.IsEnabled = AllowDelete
            bDataViewCreateCopy.IsEnabled = AllowCreateCopy


            ' The Word and Excel document exports follow the preview permission, while the XML
            ' export follows the separate export permission.
            bDataViewDocument.IsEnabled = AllowPreview
            bExportDocumentExcel.IsEnabled = AllowPreview
            bExportDocumentWord.IsEnabled = AllowPreview
            bExportDocumentXML.IsEnabled = AllowExport

            ' The grouping dialog is offered only in an ungrouped table view. ShowGroupingDialog
            ' checks the same conditions again and also requires visible rows.
            btnGroupColumns.IsEnabled = Grid.View Is xView AndAlso Grid.GroupCount = 0

            ' For InternetTradeAdmin the history item is hidden and disabled regardless of
            ' AllowDocumentHistory.
            If SettingsHelper.SystemType = SystemTypes.InternetTradeAdmin Then
                bDocumentHistory.IsVisible = False
                bDocumentHistory.IsEnabled = False
            Else
                bDocumentHistory.IsEnabled = AllowDocumentHistory
            End If

            cmdFind.IsEnabled = True

            chkReportDetail.IsEnabled = True

            ' There are three branches. Table view enables almost every record command. Tree view
            ' does the same but turns off the group panel, clear grouping and the group summary
            ' editor. Any other view turns off the grid commands and leaves print preview on.
            If Grid.View Is xView Then
                ' The search delay is taken from the data view, and only in table view.
                Grid.View.SearchDelay = idv.SearchDelay
                cmdAutoFilter.IsEnabled = True
                cmdFilter.IsEnabled = True
                cmdGroupPanel.IsEnabled = True
                bPrintPreview.IsEnabled = True
                bPrint.IsEnabled = True

                bExportToExcel.IsEnabled = True
                bSelect.IsEnabled = True
                cmdSelectMarked.IsEnabled = True
                cmdSelectAll.IsEnabled = True
                cmdSelectByMask.IsEnabled = True
                cmdUnSelectByMask.IsEnabled = True
                btnFilterSelected.IsEnabled = True

                cmdCopy.IsEnabled = True
                cmdColumnChooser.IsEnabled = True

                'Show DataView state
                ShowFilterRow = cmdAutoFilter.IsChecked.Value
                ' The panel's filter-row and group-panel properties are pushed from the check
                ' state of their toggle items, so the toggles are the source of truth.
                ShowGroupPanel = cmdGroupPanel.IsChecked.Value

                ' Transactions mode follows its check item, but the item can be used only when the
                ' data view allows showing transactions.
                cmdShowTransactions.IsEnabled = idv.AllowShowTransactions
                ShowTransactionsMode = cmdShowTransactions.IsChecked.Value

                ' This single-line If puts both colon-separated assignments before Else into the
                ' Then part. With no saved layouts, edit and load are both off. Otherwise both are
                ' on unless this is a grouping report view.
                If IsNothing(arrLayouts) OrElse arrLayouts.Count = 0 Then _
                    bLayoutEdit.IsEnabled = False : bLayoutLoad.IsEnabled = False Else bLayoutEdit.IsEnabled = Not isgroupbydv : bLayoutLoad.IsEnabled = Not isgroupbydv
                ' Saving a layout does not depend on existing layouts; only grouping report views
                ' block it.
                bLayoutSave.IsEnabled = Not isgroupbydv
                bLayoutDefault.IsEnabled = True
                ' Only the table branch enables these ribbon groups, and the other branches leave
                ' them in whatever state they had.
                RibbonPageGroupRecords.IsEnabled = True
                RibbonPageGroupDocument.IsEnabled = True
            ElseIf Grid.View Is xTreeView Then
                cmdAutoFilter.IsEnabled = True
                cmdFilter.IsEnabled = True
                cmdGroupPanel.IsEnabled = False
                bPrintPreview.IsEnabled = True
                bPrint.IsEnabled = True

                bExportToExcel.IsEnabled = True
                bSelect.IsEnabled = True
                cmdSelectMarked.IsEnabled = True
                cmdSelectAll.IsEnabled = True
                cmdSelectByMask.IsEnabled = True
                cmdUnSelectByMask.IsEnabled = True
                btnFilterSelected.IsEnabled = True
                chkShowGroupSummaryEditor.IsEnabled = False
                cmdExpandGroups.IsEnabled = True
                cmdCollapseGroups.IsEnabled = True
                cmdExpandGroupLevel.IsEnabled = True
                cmdCopy.IsEnabled = True
                cmdColumnChooser.IsEnabled = True
                cmdClearGroup.IsEnabled = False

                'Show DataView state
                ShowFilterRow = cmdAutoFilter.IsChecked.Value
                ' The group panel is forced off in tree view whatever the check item says.
                ShowGroupPanel = False

                cmdShowTransactions.IsEnabled = idv.AllowShowTransactions
                ShowTransactionsMode = cmdShowTransactions.IsChecked.Value

                If IsNothing(arrLayouts) OrElse arrLayouts.Count = 0 Then _
                    bLayoutEdit.IsEnabled = False : bLayoutLoad.IsEnabled = False Else bLayoutEdit.IsEnabled = Not isgroupbydv : bLayoutLoad.IsEnabled = Not isgroupbydv
                bLayoutSave.IsEnabled = Not isgroupbydv
                bLayoutDefault.IsEnabled = True
            Else
                'Utility või suletud dataview, kus DataView == Nothing
                cmdAutoFilter.IsEnabled = False
                cmdFilter.IsEnabled = False
                cmdGroupPanel.IsEnabled = False
                ' With no table or tree view, print preview stays enabled while direct print and
                ' the export, selection and layout commands are disabled.
                bPrintPreview.IsEnabled = True
                bPrint.IsEnabled = False

                bExportToExcel.IsEnabled = False
                bSelect.IsEnabled = False
                cmdSelectMarked.IsEnabled = False
                cmdSelectByMask.IsEnabled = False
                cmdUnSelectByMask.IsEnabled = False
                cmdSelectAll.IsEnabled = False

                btnFilterSelected.IsEnabled = False

                cmdCopy.IsEnabled = False
                cmdColumnChooser.IsEnabled = False

                'Show DataView state
                ShowFilterRow = False
                ShowGroupPanel = False

                cmdShowTransactions.IsEnabled = False
                ShowTransactionsMode = False

                cmdExpandGroups.IsEnabled = False
                cmdCollapseGroups.IsEnabled = False
                cmdExpandGroupLevel.IsEnabled = False
                chkShowGroupSummaryEditor.IsEnabled = False

                cmdClearGroup.IsEnabled = False
                cmdClearSort.IsEnabled = False
                btnClearFilter.IsEnabled = False

                bLayoutEdit.IsEnabled = False
                bLayoutLoad.IsEnabled = False
                bLayoutSave.IsEnabled = False
                bLayoutDefault.IsEnabled = False
            End If

            'Cardview only when selectiononly=False and cardviewfields not nothing
            cmdCardView.IsEnabled = idv.CardViewAllowed()
            ' Tree view availability is asked of the data view, passing whether tree view is the
            ' default. The check marks are then reset to the actual view, which undoes a toggle
            ' that did not switch the view.
            cmdTreeView.IsEnabled = idv.TreeViewAllowed(TreeViewIsDefault)
            cmdTreeView.IsChecked = (Grid.View Is xTreeView)

            cmdCardView.IsChecked = Grid.View Is xCardView
            ' The status bar is refreshed here and also on focus.
            ShowOnStatusBar()

            'This is to disable buttonitems of Gropup level
            If Not (Grid.View Is xCardView) Then
                ' In table view, the group-level commands get IsEnabled bound to
                ' xView.GroupedColumns.Count through GroupedToEnabled, so they react as columns
                ' are grouped or ungrouped. SetBinding replaces the local IsEnabled values set
                ' above.
                If Grid.View Is xView Then
                    Dim bindingGroupedCount As New Binding("GroupedColumns.Count")
                    bindingGroupedCount.Source = xView
                    bindingGroupedCount.Mode = BindingMode.OneWay
                    bindingGroupedCount.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                    bindingGroupedCount.Converter = New GroupedToEnabled

                    cmdExpandGroups.SetBinding(IsEnabledProperty, bindingGroupedCount)
                    cmdExpandGroupLevel.SetBinding(IsEnabledProperty, bindingGroupedCount)
                    cmdCollapseGroups.SetBinding(IsEnabledProperty, bindingGroupedCount)
                    chkShowGroupSummaryEditor.SetBinding(IsEnabledProperty, bindingGroupedCount)
                    cmdClearGroup.SetBinding(IsEnabledProperty, bindingGroupedCount)
                End If

                ' Removing before adding keeps a single subscription however many times
                ' SetBarStates runs. Removing a handler that was not attached has no effect.
                RemoveHandler cmdExpandGroupLevel.IsEnabledChanged, AddressOf cmdExpandGroupLevel_IsEnabledChanged
                AddHandler cmdExpandGroupLevel.IsEnabledChanged, AddressOf cmdExpandGroupLevel_IsEnabledChanged

                ' Clear sort is bound to Grid.SortInfo.Count with the same converter. Clear filter
                ' is bound to FilterString through FilteredToEnabled. Both are set up in tree view
                ' too, but not in card view.
                Dim bindingSort As New Binding("SortInfo.Count")
                bindingSort.Source = Grid
                bindingSort.Mode = BindingMode.OneWay
                bindingSort.Converter = New GroupedToEnabled
                bindingSort.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                cmdClearSort.SetBinding(IsEnabledProperty, bindingSort)

                Dim bindingFilter As New Binding("FilterString")
                bindingFilter.Source = Grid
                bindingFilter.Converter = New FilteredToEnabled
                bindingFilter.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                btnClearFilter.SetBinding(IsEnabledProperty, bindingFilter)

                ' DeleteEmptyGroups runs on every call. The Contains check adds the category page
                ' to the default page category only once. Its visibility is bound to this panel's
                ' IsActive, so the page shows only while this document is active.
                With CategoryRibbon
                    If Not .IsEmpty Then
                        .DeleteEmptyGroups()

                        If Not RibbonDefaultPageCategory.Pages.Contains(CategoryRibbon) Then
                            RibbonDefaultPageCategory.Pages.Add(CategoryRibbon)

                            Dim bindingVisible As New Binding("IsActive")
                            bindingVisible.Source = Me

                            .SetBinding(RibbonPage.IsVisibleProperty, bindingVisible)
                        End If

                    End If

                End With

            End If

        End Sub

#End Region

#Region "Behaviors.Grouping"

        ''' <summary>
        ''' Does nothing when the grid is already grouped, is not in table view, or has no visible
        ''' rows. The last chosen columns are kept as JSON in GroupingInfoJson, so the dialog
        ''' reopens with the previous selection.
        ''' </summary>
        Private Sub ShowGroupingDialog()

            If Grid.GroupCount > 0 OrElse Grid.View IsNot xView OrElse Grid.VisibleRowCount = 0 Then Exit Sub

            ' With no stored JSON, the existing ColumnsGroupingInfo value is passed to the dialog
            ' as it is.
            If GroupingInfoJson <> "" Then
                ColumnsGroupingInfo = JsonConvert.DeserializeObject(Of SerializableGroupingInfo)(GroupingInfoJson)
            End If

            Dim dlgGroupingColumn As New DlgGroupByColumns(ColumnsGroupingInfo)
            If dlgGroupingColumn.ShowDialog() Then
                Dim groupingInfo As BindingList(Of GroupingColumn) = dlgGroupingColumn.GetSelectedColumns
                ' A cancelled dialog or an empty selection leaves the stored JSON and the current
                ' grid untouched.
                If groupingInfo Is Nothing OrElse groupingInfo.Count = 0 Then Exit Sub

                ' The saved settings pair the quantity flag with the selected columns, and are
                ' serialised right away so the next dialog starts from them.
                ColumnsGroupingInfo = New SerializableGroupingInfo With {.ShowQty = dlgGroupingColumn.ShowQTY, _
                                                                         .ColumnsInfo = dlgGroupingColumn.GetSelectedColumns}

                GroupingInfoJson = JsonConvert.SerializeObject(ColumnsGroupingInfo)

                ShowGroupedReport(dlgGroupingColumn.ShowQTY, groupingInfo)


            End If

        End Sub

        ''' <summary>
        ''' Returns True when the grid has a total summary on FieldName of type Sum, or of type
        ''' Custom when SelectedSummary is True. For example, a field with only a Custom summary
        ''' gives True for SelectedSummary=True and False for SelectedSummary=False. The first
        ''' matching item decides the result.
        ''' </summary>
        Private Function FindTotalSummary(ByVal FieldName As String, ByVal SelectedSummary As Boolean) As Boolean
            For Each itm As GridSummaryItem In Grid.TotalSummary
                If itm.FieldName = FieldName Then
                    If (itm.SummaryType = DevExpress.Data.SummaryItemType.Custom And SelectedSummary) OrElse itm.SummaryType = DevExpress.Data.SummaryItemType.Sum Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function


        ''' <summary>
        ''' Opens a separate GroupByDataView built from this panel with the chosen columns and
        ''' quantity flag. An empty or missing column list opens nothing.
        ''' </summary>
        Private Sub ShowGroupedReport(ByVal ShowQTY As Boolean, ByVal GroupingInfo As BindingList(Of GroupingColumn))

            If IsNothing(GroupingInfo) OrElse GroupingInfo.Count = 0 Then Exit Sub
            Dim gridview As New GroupByDataView(Me, Settings.HostingEnvironment.BOS, GroupingInfo, ShowQTY)
            gridview.HeaderImage = Settings.GetImage("grouping_16.png", False, "")
            gridview.Show(False, True)

        End Sub
#End Region

#Region "Events.BarItems"

        ''' <summary>
        ''' Identifies the clicked item by reference. The first block handles senders that are not
        ''' BarCheckItem instances, and the second handles check items while still comparing through
        ''' itm. Any exception is passed to the host's ErrorHandler, so a failing command does not
        ''' end the handler.
        ''' </summary>
        Public Sub HandleButtonClick(sender As Object, e As ItemClickEventArgs)

            Dim itm As BarButtonItem = TryCast(sender, BarButtonItem)
            Dim bci As BarCheckItem = TryCast(sender, BarCheckItem)

            Try
                If Not IsNothing(itm) AndAlso IsNothing(bci) Then

                    If itm Is bDataViewAdd Then
                        Me.Add()

                    ElseIf itm Is bDataViewEdit Then
                        ' Edit takes priority over View when both are allowed, matching the
                        ' combined enablement in SetBarStates.
                        If AllowEdit Then
                            Me.Edit()
                        ElseIf AllowView Then
                            Me.View()
                        End If
                    ElseIf itm Is bDataViewDelete Then
                        Delete()

                    ElseIf itm Is bDataViewCreateCopy Then
                        CreateCopy()

                    ElseIf itm Is bExportDocumentExcel Then
                        PreviewDocs(PrintMode.ExportToExcel)

                    ElseIf itm Is bExportDocumentWord Then
                        PreviewDocs(PrintMode.ExportToWord)

                    ElseIf itm Is bExportDocumentXML Then
                        ExportToXML()

                    ElseIf itm Is bDocumentHistory Then
                        DocumentHistory()

                    ElseIf itm Is cmdClearSort Then
                        RemoveSort()

                    ElseIf itm Is btnClearFilter Then
                        ClearFilter()

                    ElseIf itm Is cmdClearGroup Then
                        RemoveGrouping()

                    ElseIf itm Is bShowDataViewDialog Then
                        If DialogSupported Then ShowDialog()

                    ElseIf itm Is bRefreshDataView Then
                        ' The connection state is checked before the data is reloaded.
                        Settings.CheckConnectionState()
                        Refresh(False)

                    ElseIf itm Is bPrintPreview Then

                        ' -1 from GetActiveChartIndex means no chart is active, so the grid is
                        ' previewed. Otherwise the active chart is previewed.
                        If GetActiveChartIndex() = -1 Then
                            PreviewGrid()
                        Else
                            PreviewChart()
                        End If

                    ElseIf itm Is bPrint Then

                        ' With a chart active, Print opens the chart preview instead of printing
                        ' directly.
                        If GetActiveChartIndex() = -1 Then
                            PrintGrid()
                        Else
                            PreviewChart()
                        End If

                    ElseIf itm Is bPrintOptions Then
                        ' The page setup window is keyed by the data view's name, so settings are
                        ' kept per report kind.
                        Dim reportName As String = IdvName()
                        Dim page As New WndPageSetup()

                        page.ReportKind = reportName
                        page.ShowDialog()

                    ElseIf itm Is bExportXls Then
                        ' The first argument selects the file format. The large-data button below
                        ' uses the data-aware export routine with the same other arguments.
                        ExportToExcel("xls", "export.xlsx", "Sheet1", True)
                    ElseIf itm Is bExportXlsX Then
                        ExportToExcel("xlsx", "export.xlsx", "Sheet1", True)
                    ElseIf itm Is bExportXlsXLargeData Then
                        ExportToExcelDataAware("xlsx", "export.xlsx", "Sheet1", True)

                    ElseIf itm Is cmdFind OrElse itm Is cmdFindData Then
                        ' Both find commands open the same grid search panel.
                        Grid.View.ShowSearchPanel(True)

                    ElseIf itm Is cmdSelectMarked Then
                        SelectRows()

                    ElseIf itm Is cmdSelectByMask Then
                        'Yes=True!
                        SelectRowsByMask(True)

                    ElseIf itm Is cmdUnSelectByMask Then
                        'No=False!
                        SelectRowsByMask(False)

                    ElseIf itm Is bDataViewDocument Then
                        PrintPreview()

                    ElseIf itm Is cmdFilter Then
                        Grid.View.ShowFilterEditor(Nothing)

                        'Auto filter
                    ElseIf itm Is cmdFilterCurrent Then
                        ' Methods with event-handler style signatures are reused here by passing
                        ' Nothing for both arguments.
                        FilterByValue(Nothing, Nothing)

                    ElseIf itm Is cmdCopyFilter Then
                        CopyFilterString(Nothing, Nothing)

                    ElseIf itm Is cmdColumnChooser Then
                        ShowColumnChooser(Grid, CObj(Nothing))

                    ElseIf itm Is btnFilterSelected OrElse itm Is btnFilterSelectedData Then

                        ReduceRows()

                        'Group commands
                    ElseIf itm Is cmdExpandGroups Then
                        ExpandGroups()

                    ElseIf itm Is cmdCollapseGroups Then
                        CollapseGroups()

                    ElseIf itm Is btnGroupColumns Then
                        ShowGroupingDialog()
                    End If


                End If

                ' Check items: the new IsChecked state has already been applied when this runs, so
                ' each branch acts on the state after the click.
                If Not IsNothing(bci) Then

                    If itm Is cmdAutoFilter Then
                        ShowFilterRow = bci.IsChecked.Value

                    ElseIf itm Is chkShowGroupSummaryEditor Then
                        ShowGroupSummaryEditor()

                    ElseIf itm Is chkReportDetail Then
                        ' The details are filled each time the panel is shown. Unchecking only
                        ' collapses the panel.
                        If chkReportDetail.IsChecked Then
                            FillDetail()
                            DetailsPanel.Visibility = Windows.Visibility.Visible
                        Else
                            DetailsPanel.Visibility = Windows.Visibility.Collapsed
                        End If

                    ElseIf itm Is cmdGroupPanel Then
                        ShowGroupPanel = bci.IsChecked.Value

                    ElseIf itm Is cmdCardView Then
                        ' If card view is not allowed, the method exits before the view switches
                        ' and before SetBarStates runs.
                        If Not idv.CardViewAllowed Then Exit Sub

                        If cmdCardView.IsChecked Then
                            ' Card view uses single-row selection and table view uses multiple-row
                            ' selection. SetBarStates then resyncs the commands and check marks.
                            Grid.View = xCardView
                            Grid.SelectionMode = MultiSelectMode.Row

                        Else
                            Grid.View = xView
                            Grid.SelectionMode = MultiSelectMode.MultipleRow
                        End If
                        SetBarStates()

                    ElseIf itm Is cmdTreeView Then
                        If Not idv.TreeViewAllowed(TreeViewIsDefault) Then Exit Sub

                        If cmdTreeView.IsChecked Then

                            ' Tree view is entered only from an ungrouped table view. In any other
                            ' case the view stays as it is, and SetBarStates clears the check
                            ' again.
                            If Grid.View Is xView Then
                                If xView.GroupedColumns Is Nothing OrElse xView.GroupedColumns.Count = 0 Then
                                    Grid.View = xTreeView
                                    Grid.SelectionMode = MultiSelectMode.Row

                                    ' When the data view asks for expanded display, all tree nodes
                                    ' are opened right after switching.
                                    If idv.ShowExpanded() Then
                                        xTreeView.ExpandAllNodes()
                                    End If
                                End If
                            End If

                        Else
                            ' Unchecking returns to table view with multiple-row selection unless
                            ' the grid is already in table view.
                            If Not (Grid.View Is xView) Then
                                Grid.View = xView
                                Grid.SelectionMode = MultiSelectMode.MultipleRow
                            End If

                        End If
                        SetBarStates()

                    End If

                End If

            Catch ex As Exception
                Settings.HostingEnvironment.ErrorHandler(ex)
            End Try

        End Sub


#End Region

#Region "Events.BarChecks"


        ''' <summary>
        ''' Puts the grid's current filter expression on the clipboard as text.
        ''' </summary>
        Private Sub CopyFilterString(ByVal p1 As Object, ByVal p2 As Object)
            Clipboard.SetText(Grid.FilterString)

        End Sub

#End Region

#Region "Event"

        ''' <summary>
        ''' A floating panel shows its own status bar.
        ''' </summary>
        Private Sub DataViewPanel_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus

            If IsFloating Then RibbonStatusBar.Visibility = Windows.Visibility.Visible

            ShowOnStatusBar()
        End Sub

        ''' <summary>
        ''' Loaded can fire more than once in WPF, for example when a panel is re-docked. The empty
        ''' DefaultLayout check makes the initial layout snapshot happen only once. The layout is
        ''' stored as Base64 text, named "Default", and the starting view is remembered alongside
        ''' it.
        ''' </summary>
        Private Sub DataViewPanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

            StatusBarDBName.Content = Settings.HostingEnvironment.StatusBarDBName
            StatusBarLogin.Content = Settings.HostingEnvironment.StatusBarLogin
            If DefaultLayout = "" Then
                Dim stream As New MemoryStream()
                Grid.SaveLayoutToStream(stream)

                DefaultLayout = Convert.ToBase64String(stream.ToArray())
                CurrentLayout = "Default"

                DefaultView = Grid.View

                DefaultView.FilterEditorShowOperandTypeIcon = True

                ' Groups are expanded only when the data view asks for it and the current view
                ' implements IPanelView.
                If idv.ShowExpanded AndAlso Not IsNothing(TryCast(Grid.View, IPanelView)) Then
                    CType(Grid.View, IPanelView).ExpandGroups()
                End If

                ' Clearing the selection means no row starts out selected after loading.
                Grid.SelectedItem = Nothing
            End If

        End Sub

#End Region

#Region "Events.Navigation"


        ''' <summary>
        ''' Depth-first, pre-order search for the first ScrollViewer below el; el itself is not
        ''' tested. Returns Nothing when el has no children or no ScrollViewer descendant.
        ''' </summary>
        Public Shared Function FindScrollViewer(ByVal el As DependencyObject) As ScrollViewer

            If VisualTreeHelper.GetChildrenCount(el) = 0 Then
                Return Nothing

            End If
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(el) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(el, i)
                If Not IsNothing(TryCast(child, ScrollViewer)) Then

                    Return TryCast(child, ScrollViewer)
                Else
                    Dim scroll As ScrollViewer = FindScrollViewer(child)
                    If Not IsNothing(scroll) Then
                        Return scroll

                    End If

                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Ctrl+F4 closes the panel through the host. Ctrl with plus or minus, on the main keyboard
        ''' or the numeric keypad, selects or unselects rows by mask. Modifiers must equal Control
        ''' exactly, so Ctrl+Shift does not match. All other keys pass through unhandled.
        ''' </summary>
        Private Sub DataViewPanel_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.PreviewKeyDown

            '01.02.2011 Change the F4 to CTRL+F4
            If e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                Settings.HostingEnvironment.ClosePanel(Me)
                e.Handled = True
                Exit Sub

                'Yes=True!
            ElseIf e.Key = Key.Add OrElse e.Key = Key.OemPlus Then
                If Keyboard.Modifiers = ModifierKeys.Control Then
                    SelectRowsByMask(True)
                    e.Handled = True
                    Exit Sub
                End If
                'No=False!
            ElseIf e.Key = Key.OemMinus OrElse e.Key = Key.Subtract Then
                If Keyboard.Modifiers = ModifierKeys.Control Then
                    SelectRowsByMask(False)
                    e.Handled = True
                    Exit Sub
                End If

            End If

        End Sub

        ''' <summary>
        ''' Closing the details or totals panels is cancelled and the panel is only collapsed. Its
        ''' toggle is unchecked so it can be reopened later. Details is matched by name, and both
        ''' totals panels by reference. Either totals panel clears the show-transactions check.
        ''' </summary>
        Private Sub detailLayoutManager_DockItemClosing(ByVal sender As Object, ByVal e As ItemCancelEventArgs) Handles detailLayoutManager.DockItemClosing

            If CType(e.Item, FrameworkElement).Name = "DetailsPanel" Then
                DetailsPanel.Visibility = Windows.Visibility.Collapsed
                chkReportDetail.IsChecked = False

                e.Cancel = True
                Exit Sub

            End If

            If e.Item Is TotalsPanel Then
                TotalsPanel.Visibility = Windows.Visibility.Collapsed
                cmdShowTransactions.IsChecked = False

                e.Cancel = True
                Exit Sub

            End If

            If e.Item Is TotalsPanelRight Then
                TotalsPanelRight.Visibility = Windows.Visibility.Collapsed
                cmdShowTransactions.IsChecked = False

                e.Cancel = True


            End If

        End Sub

        ''' <summary>
        ''' Help is opened through the host with this panel's HelpID, and failures go to the host
        ''' error handler.
        ''' </summary>
        Private Sub BarButtonHelp_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonHelp.ItemClick

            Try
                Settings.HostingEnvironment.ShowHelp(HelpID)
            Catch ex As Exception
                Settings.HostingEnvironment.ErrorHandler(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Ctrl+wheel scrolls the grid sideways by the wheel delta. For example, Delta=+120 (wheel
        ''' up) lowers HorizontalOffset by 120, moving left. The event is marked handled even when
        ''' no ScrollViewer is found. Without Ctrl, the event is left unhandled so normal vertical
        ''' scrolling continues.
        ''' </summary>
        Private Sub DataViewPanel_PreviewMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs) Handles Me.PreviewMouseWheel

            Dim sv As ScrollViewer = FindScrollViewer(Grid)
            If Keyboard.Modifiers = ModifierKeys.Control Then
                If Not IsNothing(sv) Then
                    sv.ScrollToHorizontalOffset(sv.HorizontalOffset - e.Delta)
                End If

                e.Handled = True
            Else
                e.Handled = False
            End If

        End Sub

#End Region


    End Class
