' Manages the grid's columns, grouping, footer and group summaries, and row selection, and runs
' the panel's default action. A row double-click calls ExecuteDefaultFunction. That method
' rebuilds the context functions and then runs either a DwpFunctions entry or one of the built-in
' actions matched by bar item name. Selection queries branch on the active view: the table view
' filters the grid's selected row handles with selectedRowPredicate, and the tree view filters the
' list indices in SelectedRows with selectedRowInTreePredicate. Status bar texts are copied to the
' host window only while this panel's ribbon is merged into the main ribbon.
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.MetaData.V4
Imports QuataVik.Core.Utils.Configuration
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Layout.Core
Imports TaxService
Imports System.Windows.Input
Imports QuataVik.Core.Commands
Imports System.Windows.Threading
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports DevExpress.Spreadsheet
Imports DevExpress.Data.Filtering
Imports System.Windows.Markup
Imports System.Runtime.CompilerServices
Imports Gibraltar
Imports DevExpress.Data

Partial Public Class DataViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel

    ''' <summary>
    ''' ExecuteDefaultFunction compares DefaultFunction with the Item.Name of each of these links to
    ''' choose a built-in action.
    ''' </summary>
    Public AddFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public EditFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public DeleteFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public CreateCopyFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public PreviewFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public DocumentHistoryFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    ''' <summary>
    ''' Holds list indices, not row handles, for the tree view; GetSelectedRows turns them into
    ''' handles with GetRowHandleByListIndex.
    ''' </summary>
    Friend SelectedRows As HashSet(Of Integer)
    ''' <summary>
    ''' Overwritten on every GetSelectedCount call, so it only holds the last computed count.
    ''' </summary>
    Private VisibleSelectedCount As Integer
    ''' <summary>
    ''' Either a DwpFunctions key or a bar item name; set by ExecuteDefaultFunction before it
    ''' dispatches.
    ''' </summary>
    Private DefaultFunction As String

    ''' <summary>
    ''' Conditions from the last confirmed selection dialog, passed back to the next dialog so it
    ''' opens with them.
    ''' </summary>
    Private SelectConditionList As List(Of SelectByConditionGridRow)
    ''' <summary>
    ''' Checked before the built-in names, so an entry whose key equals a built-in item name
    ''' replaces that built-in action.
    ''' </summary>
    Private DwpFunctions As Dictionary(Of String, DwpMenuItem)

    Public WithEvents xView As MyTableView
    Public WithEvents xCardView As CardView
    Friend WithEvents bDataViewEdit As DevExpress.Xpf.Bars.BarButtonItem

    Private Sub ExecuteDefaultFunction()
        ' Kept so that a failure can put the host's current view panel back before the error
        ' handler runs.
        Dim viewPanelBefore = Settings.HostingEnvironment.CurrentViewPanel
        Try
            Dim LocalDefaultFunction = idv.GetDefaultFunction()
            ' A blank default from idv falls back to the edit button's name.
            If String.IsNullOrWhiteSpace(LocalDefaultFunction) Then
                Me.DefaultFunction = Me.bDataViewEdit.Name
                LocalDefaultFunction = Me.DefaultFunction
            Else
                Me.DefaultFunction = LocalDefaultFunction
            End If
            ' FillingCompleted stays False while the context functions are cleared and rebuilt,
            ' and SetDefaultFunction runs only after it is True again.
            Me.ContextRibbon.FillingCompleted = False
            Me.ClearContextFunctions()
            Me.idv.InitContextFunctions()
            Me.ContextRibbon.FillingCompleted = True
            Me.SetDefaultFunction(LocalDefaultFunction)
            If Me.DwpFunctions.ContainsKey(Me.DefaultFunction) Then
                ' The delegate returned by Invoker is queued on the dispatcher, so it runs after
                ' this method and its Finally block have finished, not inside the Try.
                Me.Dispatcher.BeginInvoke(Me.DwpFunctions(Me.DefaultFunction).Invoker())
            ElseIf Me.DefaultFunction = Me.AddFunction.Item.Name Then
                Me.Add()
            ElseIf Me.DefaultFunction = Me.EditFunction.Item.Name Then
                ' Falls back to View when editing is not allowed, and does nothing when neither is
                ' allowed.
                If Me.AllowEdit Then
                    Me.Edit()
                ElseIf Me.AllowView Then
                    Me.View()
                End If
            ElseIf Me.DefaultFunction = Me.DeleteFunction.Item.Name Then
                Me.Delete()
            ElseIf Me.DefaultFunction = Me.CreateCopyFunction.Item.Name Then
                Me.CreateCopy()
            ElseIf Me.DefaultFunction = Me.PreviewFunction.Item.Name Then
                Me.PrintPreview()
            ElseIf Me.DefaultFunction = Me.DocumentHistoryFunction.Item.Name Then
                Me.DocumentHistory()
            End If
        Catch ex As Exception
            Settings.HostingEnvironment.CurrentViewPanel = viewPanelBefore
            Settings.HostingEnvironment.ErrorHandler(ex)
        Finally
            ' Runs on both success and failure, so the operation context never outlasts one
            ' default-function call.
            Settings.HostingEnvironment.BOS.CSBase.ClearOperationContext()
        End Try
    End Sub

    ''' <summary>
    ''' Handles double-clicks from both the table view and the tree view.
    ''' </summary>
    Private Sub gridRow_MouseDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles xView.RowDoubleClick, xTreeView.RowDoubleClick
        Dim RowHandle As Integer = e.HitInfo.RowHandle
        ' Integer.MinValue is the grid's invalid handle, and negative handles are group rows, so
        ' only data rows run the default function.
        If RowHandle <> Integer.MinValue AndAlso RowHandle >= 0 Then
            e.Handled = True
            ' Records whether the row was selected before the action runs, so its selection can be
            ' restored afterwards; RefreshRow then redraws it.
            Dim row = Me.IsRowSelected(RowHandle)
            Me.ExecuteDefaultFunction()
            If row Then
                Me.SelectItem(RowHandle)
            End If
            Me.Grid.RefreshRow(RowHandle)
        End If
    End Sub

    ''' <summary>
    ''' Any focus change in either view refreshes the row position text and the totals panel.
    ''' </summary>
    Private Sub xView_FocusedRowHandleChanged(sender As Object, e As FocusedRowHandleChangedEventArgs) Handles xView.FocusedRowHandleChanged, xTreeView.FocusedRowHandleChanged
        Me.ShowOnStatusBar()
        ShowTotalsPanel()
    End Sub

    ''' <summary>
    ''' Updates only the selected-row count; ShowOnStatusBar also updates the current-row text.
    ''' </summary>
    Public Sub UpdateSelectedStatus()
        Me.StatusBarSelectedRows.Content = String.Format(QuataVik.Core.UI.Resources.StatusSelectedRows, Me.GetSelectedCount())
        If Settings.HostingEnvironment.MainWindowRibbon().IsMergedChild(Me.RibbonControl) Then
            Settings.HostingEnvironment.StatusBarSelectedRows(Me.StatusBarSelectedRows.Content)
        End If
    End Sub

    Public Sub ShowOnStatusBar()
        Try
            ' Every exception in this method is swallowed, so a status bar failure never reaches
            ' the caller.
            Dim RowHandle = Me.Grid.View.FocusedRowHandle
            Me.StatusBarSelectedRows.Content = String.Format(QuataVik.Core.UI.Resources.StatusSelectedRows, Me.GetSelectedCount())
            If Settings.HostingEnvironment.MainWindowRibbon().IsMergedChild(Me.RibbonControl) Then
                Settings.HostingEnvironment.StatusBarSelectedRows(Me.StatusBarSelectedRows.Content)
            End If
            ' Either of these handle values shows position 0 out of the visible row count.
            If -999997 = RowHandle OrElse Integer.MinValue = RowHandle Then
                Me.StatusBarCurrentRow.Content = String.Format(QuataVik.Core.UI.Resources.StatusRows, 0, Me.Grid.VisibleRowCount)
            Else
                If Me.Grid.VisibleRowCount = 0 Then
                    Me.StatusBarCurrentRow.Content = String.Format(QuataVik.Core.UI.Resources.StatusRows, 0, 0)
                Else
                    ' The position is 1-based: a focused row at visible index 4 of 10 rows shows 5
                    ' and 10.
                    Me.StatusBarCurrentRow.Content = String.Format(QuataVik.Core.UI.Resources.StatusRows, Me.Grid.GetRowVisibleIndexByHandle(RowHandle) + 1, Me.Grid.VisibleRowCount)
                End If
            End If
            If Settings.HostingEnvironment.MainWindowRibbon().IsMergedChild(Me.RibbonControl) Then
                Settings.HostingEnvironment.StatusBarCurrentRow(Me.StatusBarCurrentRow.Content)
            End If
            Me.AdjustLevelInBarItem()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds a group summary only when no item with the same field name and summary type exists, so
    ''' setting Sum twice adds one item, while Sum and then Count add two. The field name comparison
    ''' here is case-sensitive, unlike the column lookups below.
    ''' </summary>
    Public WriteOnly Property ColumnGroupSummary(ByVal sFieldName As String) As DevExpress.Data.SummaryItemType
        Set(value As DevExpress.Data.SummaryItemType)
            Dim SummaryItemCounter As Boolean = False
            For Each GridSummary As GridSummaryItem In Me.Grid.GroupSummary
                If GridSummary.FieldName = sFieldName And GridSummary.SummaryType = value Then
                    SummaryItemCounter = True
                    Exit For
                End If
            Next
            If SummaryItemCounter = False Then
                Dim SummaryItem As New GridSummaryItem()
                SummaryItem.FieldName = sFieldName
                SummaryItem.Visible = True
                SummaryItem.SummaryType = value
                Me.Grid.GroupSummary.Add(SummaryItem)
            End If
        End Set

    End Property

    ''' <summary>
    ''' Spaces are removed before splitting on commas, so "A, B" groups by A and then by B, each
    ''' merged into the existing grouping.
    ''' </summary>
    Public Sub GroupByColumns(strColumnsNames As String)
        strColumnsNames = Replace(strColumnsNames, " ", "")
        Dim array() As String = Split(strColumnsNames, ",")
        For i As Integer = 0 To UBound(array)
            Me.Grid.GroupBy(array(i), True)
        Next
    End Sub

    Public Sub GroupBy(ColumName As String, Merge As Boolean)
        Me.Grid.GroupBy(ColumName, Merge)
    End Sub

    ''' <summary>
    ''' Ungroups the last grouped column on each pass until none remain; with any other view active,
    ''' nothing changes.
    ''' </summary>
    Public Sub RemoveGrouping()
        If Me.Grid.View Is Me.xView Then
            Do While Me.xView.GroupedColumns.Count > 0
                Dim Count = Me.xView.GroupedColumns.Count
                Me.Grid.UngroupBy(Me.xView.GroupedColumns(Count - 1))
            Loop
        ElseIf Me.Grid.View Is Me.xCardView Then
            Do While Me.xCardView.GroupedColumns.Count > 0
                Dim Count = Me.xCardView.GroupedColumns.Count
                Me.Grid.UngroupBy(Me.xCardView.GroupedColumns(Count - 1))
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Columns are matched by Name without regard to case; an unknown name reads as False and is
    ''' ignored when set.
    ''' </summary>
    Public Property ColumnVisible(ByVal sColumnName As String) As Boolean

        Get
            For Each gridColumn As GridColumn In Me.Grid.Columns
                If gridColumn.Name.ToUpper = sColumnName.ToUpper Then

                    Return gridColumn.Visible
                End If
            Next
            Return False
        End Get
        Set(value As Boolean)
            ' Skipped while inRefresh holds "Refresh", and also when the active view is not an
            ' IPanelView.
            If Me.inRefresh <> "Refresh" Then
                Dim dict As New SortedDictionary(Of Integer, String)

                If Not IsNothing(TryCast(Me.Grid.View, IPanelView)) Then
                    For Each gridColumn As GridColumn In Me.Grid.Columns
                        ' Every column's ColVisibleIndex becomes a key, so two columns sharing one
                        ' index make Add throw.
                        dict.Add(CType(gridColumn, MyGridColumn).ColVisibleIndex, gridColumn.Name)
                        If gridColumn.Name.ToUpper = sColumnName.ToUpper Then
                            ' A hidden column that is still offered in the column chooser stays
                            ' hidden when asked to show, although its ShowInColumnChooser flag is
                            ' still set to the new value.
                            If gridColumn.Visible = False AndAlso value <> False AndAlso gridColumn.ShowInColumnChooser Then
                                gridColumn.Visible = False
                            Else
                                gridColumn.Visible = value
                            End If
                            gridColumn.ShowInColumnChooser = value
                        End If
                    Next
                    ' Reapplies VisibleIndex to visible columns in ascending ColVisibleIndex
                    ' order, so showing a column does not disturb the stored layout order.
                    For Each i2 In dict.Keys
                        If Me.Grid.Columns(dict(i2)).Visible Then
                            Me.Grid.Columns(dict(i2)).VisibleIndex = i2
                        End If
                    Next
                End If
            End If
        End Set
    End Property

    Public Property ShowInColumnChooser(ByVal sColumnName As String) As Boolean

        Get
            For Each gridColumn As GridColumn In Me.Grid.Columns
                If gridColumn.Name.ToUpper = sColumnName.ToUpper Then

                    Return gridColumn.ShowInColumnChooser

                End If
            Next
            Return False
        End Get
        Set(value As Boolean)

            ' Only the first column whose Name matches without regard to case is changed.
            For Each gridColumn As GridColumn In Me.Grid.Columns
                If gridColumn.Name.ToUpper = sColumnName.ToUpper Then
                    gridColumn.ShowInColumnChooser = value
                    Exit For
                End If
            Next

        End Set
    End Property

    Public WriteOnly Property ColumnSortOrder(ByVal sColumnName As String) As DevExpress.Data.ColumnSortOrder
        Set(value As DevExpress.Data.ColumnSortOrder)

            ' Only the first case-insensitive Name match is changed; an unknown name is ignored.
            For Each gridColumn As GridColumn In Me.Grid.Columns
                If gridColumn.Name.ToUpper = sColumnName.ToUpper Then
                    gridColumn.SortOrder = value
                    Exit For
                End If
            Next

        End Set
    End Property

    Public Property ColumnFooterSum(ByVal sColumnName As String) As Boolean
        Get
            ' True only when a total summary of type Sum exists for the column's FieldName; a
            ' Custom total does not count.
            For Each gridColumn As GridColumn In Me.Grid.Columns
                If gridColumn.Name.ToUpper = sColumnName.ToUpper Then
                    For Each summaryItem As GridSummaryItem In Me.Grid.TotalSummary
                        If summaryItem.FieldName.ToUpper = gridColumn.FieldName.ToUpper AndAlso summaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum Then
                            Return True
                        End If
                    Next

                    Return False
                End If
            Next
            Return False
        End Get

        Set(value As Boolean)
            Dim SumSummary As GridSummaryItem = Nothing
            Dim SumIsExists As Boolean = False
            For Each gridColumn As GridColumn In Me.Grid.Columns
                If gridColumn.Name.ToUpper = sColumnName.ToUpper Then
                    ' Every Sum group summary for the field is shown or hidden along with the
                    ' footer.
                    For Each GroupSummary As GridSummaryItem In Me.Grid.GroupSummary
                        If GroupSummary.FieldName.ToUpper = gridColumn.FieldName.ToUpper AndAlso GroupSummary.SummaryType = DevExpress.Data.SummaryItemType.Sum Then
                            GroupSummary.Visible = value
                            SumIsExists = True
                        End If
                    Next
                    ' Reset so that only total summaries decide whether a new Sum item must be
                    ' created.
                    SumIsExists = False
                    For Each summaryItem As GridSummaryItem In Me.Grid.TotalSummary
                        If summaryItem.FieldName.ToUpper = gridColumn.FieldName.ToUpper Then
                            ' Custom totals for the field are shown or hidden too, but only a Sum
                            ' total is kept as SumSummary; with several Sum totals, the last one
                            ' is kept.
                            If summaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum OrElse summaryItem.SummaryType = DevExpress.Data.SummaryItemType.Custom Then
                                summaryItem.Visible = value
                                If (summaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum) Then
                                    SumSummary = summaryItem
                                    SumIsExists = True
                                End If
                            End If
                        End If
                    Next
                    If SumIsExists = False Then
                        ' The new footer sum takes the column editor's display format.
                        SumSummary = New GridSummaryItem()
                        SumSummary.FieldName = gridColumn.FieldName
                        SumSummary.DisplayFormat = gridColumn.EditSettings.DisplayFormat
                        SumSummary.SummaryType = DevExpress.Data.SummaryItemType.Sum
                        Me.Grid.TotalSummary.Add(SumSummary)
                    End If
                    ' Non-recursive, so in a tree list the footer sum does not also total child
                    ' nodes.
                    DevExpress.Xpf.Grid.TreeList.TreeListSummarySettings.SetIsRecursive(SumSummary, False)
                    SumSummary.Visible = value
                    Exit For
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Searches only xView's visible columns, whichever view is active, so a hidden column reads
    ''' False and ignores the setter.
    ''' </summary>
    Public Property ColumnSelected(ByVal sColumnName As String) As Boolean
        Get
            For Each gridColumn As MyGridColumn In Me.xView.VisibleColumns
                If gridColumn.Name.ToUpper = sColumnName.ToUpper Then
                    Return gridColumn.IsSelected
                End If
            Next
            Return False
        End Get
        Set(value As Boolean)
            For Each gridColumn As MyGridColumn In Me.xView.VisibleColumns
                If gridColumn.Name.ToUpper = sColumnName.ToUpper Then
                    gridColumn.IsSelected = value
                    Exit For
                End If
            Next

        End Set
    End Property

    Public Sub setFocus()
        ' The grid is made focusable first so that Keyboard.Focus on its view can succeed.
        Me.Grid.Focusable = True
        Keyboard.Focus(Me.Grid.View)
    End Sub

    Public Function CreateRep(ShowReport As Boolean, Optional IsPreview As Boolean = True) As ReportGrid
        ' Names the export after idv and hands this panel to AsTableReport to build the grouped
        ' report.
        Return New AsTableReport With {.ExportName = Me.idv.Name}.CreateGroupedReport(Me, ShowReport, IsPreview)
    End Function

    Public Sub SelectRowsByMask(Optional isSelectMode As Boolean = True)
        ' With no visible rows the dialog is never shown.
        If Me.Grid.VisibleRowCount = 0 Then Exit Sub
        Dim selectionWnd = New GridRowSelectionWnd()
        selectionWnd.ConstructUI(Me, Me.SelectConditionList, isSelectMode)
        If selectionWnd.ShowDialog = True Then
            Dim selectMode As Boolean, filter As Boolean
            ' GenerateFilterString2 receives selectMode and filter, and both are then forwarded to
            ' SelectByCondition together with isSelectMode.
            Dim pr = selectionWnd.GenerateFilterString2(selectMode, filter)
            If isSelectMode Then
                Me.SelectByCondition(pr, selectMode, filter, True, False)
            Else
                Me.SelectByCondition(pr, selectMode, filter, False, False)
            End If
            ' The conditions are stored only when the dialog is confirmed, so a cancelled dialog
            ' leaves the previous list in place.
            Me.SelectConditionList = selectionWnd.ConditionsList()
            Me.ShowOnStatusBar()
        End If
    End Sub

    Public Sub SelectRows()

    End Sub

    ''' <summary>
    ''' Returns row handles; when neither the table view nor the tree view is active, the list is
    ''' empty.
    ''' </summary>
    Private Function GetSelectedRows() As List(Of Integer)
        Dim selRow As New List(Of Integer)
        If Me.Grid.View Is Me.xView Then
            For Each row As Integer In Me.Grid.GetSelectedRowHandles().Where(selectedRowPredicate)
                selRow.Add(row)
            Next
        ElseIf Me.Grid.View Is Me.xTreeView Then
            For Each row As Integer In Me.SelectedRows.Where(selectedRowInTreePredicate)
                ' Tree selection is stored by list index, so each index is converted to the row's
                ' current handle.
                selRow.Add(Me.Grid.GetRowHandleByListIndex(row))
            Next
        End If

        Return selRow
    End Function

    Public Function GetSelectedRows(Of T)() As List(Of T)
        Dim selRow As New List(Of T)
        If Me.Grid.View Is Me.xView Then
            For Each row As Integer In Me.Grid.GetSelectedRowHandles().Where(selectedRowPredicate)
                ' Each row object is cast to T, so a T that the row cannot be converted to makes
                ' CType throw.
                selRow.Add(CType(Me.Grid.GetRow(row), T))
            Next
        ElseIf Me.Grid.View Is Me.xTreeView Then
            For Each row As Integer In Me.SelectedRows.Where(selectedRowInTreePredicate)
                selRow.Add(CType(Me.Grid.GetRowByListIndex(row), T))
            Next
        End If
        Return selRow
    End Function

    ''' <summary>
    ''' Возвращает количество выделенных строк
    ''' </summary>
    Public Function GetSelectedCount() As Integer
        ' Uses the same predicates as GetSelectedRows so the count matches that list; any other
        ' view counts 0.
        VisibleSelectedCount = 0
        If Me.Grid.View Is Me.xView Then
            VisibleSelectedCount = Me.Grid.GetSelectedRowHandles().Count(selectedRowPredicate)
        ElseIf Me.Grid.View Is Me.xTreeView Then
            VisibleSelectedCount = Me.SelectedRows.Where(selectedRowInTreePredicate).Count
        End If
        Return VisibleSelectedCount
    End Function

    Public Function GetSelectedAny() As Boolean
        If Me.Grid.View Is Me.xView Then
            ' Any stops at the first match, so this avoids counting the whole selection.
            Return Me.Grid.GetSelectedRowHandles().Any(selectedRowPredicate)
        ElseIf Me.Grid.View Is Me.xTreeView Then
            Return Me.SelectedRows.Where(selectedRowInTreePredicate).Any
        End If
        Return False
    End Function

    ''' <summary>
    ''' ColumnVisible compares this with the literal "Refresh" to suppress visibility changes.
    ''' </summary>
    Private inRefresh As String

    ''' <summary>
    ''' Filter applied to the table view's selected row handles by every selection query here.
    ''' </summary>
    Private selectedRowPredicate As Func(Of Integer, Boolean)

    ''' <summary>
    ''' Filter applied to the list indices in SelectedRows when the tree view is active.
    ''' </summary>
    Private selectedRowInTreePredicate As Func(Of Integer, Boolean)

    Public Function IdvName() As String
        Return Me.idv.Name
    End Function

End Class
