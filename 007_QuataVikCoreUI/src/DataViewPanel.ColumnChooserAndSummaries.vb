' Gives the grid document panel a custom column chooser dialog, its own grid context-menu handling
' and totals that count only selected or checked rows. ShowColumnChooser lists the movable columns
' as a check list in a modal dialog. When the dialog is confirmed, it applies the checked state
' back to column visibility and tries to keep newly shown columns in their collection order.
' ShowTotalGridMenu stores the right-clicked cell in shared Current* fields, reroutes and extends
' the header menu, and adds a toggle for a column's custom total summary. GridCustomSummary and
' TreeCustomSummary then compute those custom totals.
Imports quataVik.UI.Menu


Imports DevExpress.XtraPrinting

Imports DevExpress.Office.Utils

Imports DevExpress.XtraRichEdit.Commands
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Imports DevExpress.Xpf.PropertyGrid
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraCharts
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraRichEdit.BuildingBlocks
Imports System.ComponentModel.DataAnnotations
Imports DevExpress.Xpo
Imports quataVik.Validations
Imports DevExpress.Xpf.Data
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.Editors
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.Windows.Threading

Imports quataVik.Validations.legalCode
Imports DevExpress.Charts.Native
Imports DevExpress.Spreadsheet.Model
Imports DevExpress.Xpf.Core.Commands
Partial Public Class DataViewPanel
    Inherits DocumentPanel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Shared, so it works on any grid. A column is listed only if it shows in the chooser, is not
    ''' named "Selected" and does not have AllowMoving explicitly False. Columns that are visible
    ''' now start out checked.
    ''' </summary>
    Public Shared Sub ShowColumnChooser(grd As DevExpress.Xpf.Grid.GridControl, Optional ParentWindow As Object = Nothing)
        Dim lstColumns As New ListBoxEdit()

        ' Later set to False if the visible columns are not in the same relative order as
        ' grd.Columns. That decides whether a newly shown column is moved to the end or swapped
        ' into place.
        Dim isOrdered As Boolean = True
        lstColumns.IsReadOnly = False
        lstColumns.Name = "lstColumns"

        ' The checked-list style makes SelectedItems hold the checked columns, which is what the
        ' code reads after the dialog closes.
        Dim editSettings As New CheckedListBoxEditStyleSettings()
        editSettings.ApplyToEdit(lstColumns)
        lstColumns.ShowCustomItems = True

        lstColumns.StyleSettings = editSettings
        For Each col As DevExpress.Xpf.Grid.GridColumn In grd.Columns
            If col.ShowInColumnChooser AndAlso col.Name <> "Selected" AndAlso col.AllowMoving <> DevExpress.Utils.DefaultBoolean.False Then
                lstColumns.Items.Add(col)
                ' Each item is shown by its HeaderCaption. Setting this inside the loop assigns
                ' the same value every time.
                lstColumns.DisplayMember = "HeaderCaption"
                If col.Visible Then
                    lstColumns.SelectedItems.Add(col)
                End If
            End If
        Next

        Dim dv As DialogWindow = New DialogWindow(ParentWindow)
        ' Keeps the dialog 100 units shorter than the host. If the host is 100 or shorter (for
        ' example 80), the full host height is used instead.
        If Settings.HostingEnvironment().ActualHeight - 100 > 0 Then
            dv.MaxHeight = Settings.HostingEnvironment().ActualHeight - 100
        Else
            dv.MaxHeight = Settings.HostingEnvironment().ActualHeight
        End If

        AddHandler dv.WindowValidation, AddressOf ValidateDialog
        dv.Caption = Core.Resources.SelectColumns
        dv.LayoutControl.Children.Add(lstColumns)

        ' Column visibility changes only when the dialog returns True. If it is cancelled, every
        ' column stays as it was.
        If dv.ShowDialog() Then
            ' The reordering path is taken only when the first column is a MyGridColumn. The loops
            ' below then treat every column as one.
            If grd.Columns.Count > 0 AndAlso IsNothing(TryCast(grd.Columns(0), MyGridColumn)) = False Then
                ' ColIndex stores each column's position in grd.Columns, which serves as the
                ' reference order for the comparisons below.
                For i As Integer = 0 To grd.Columns.Count - 1
                    Dim col As MyGridColumn = TryCast(grd.Columns(i), MyGridColumn)
                    col.ColIndex = i
                Next

                Dim pnlView As IPanelView = grd.View
                Dim start As Integer
                ' For MyTableView the first adjacent pair checked is (1,2), so visible column 0 is
                ' left out. For other views checking starts at (0,1).
                If grd.View.GetType Is GetType(MyTableView) Then start = 2 Else start = 1
                For i As Integer = start To pnlView.GetVisibleColumns.Count - 1
                    Dim cur As MyGridColumn = pnlView.GetVisibleColumns(i)
                    Dim pre As MyGridColumn = pnlView.GetVisibleColumns(i - 1)
                    ' For example, visible ColIndex values 3, 5, 4 give 5 > 4, so the order counts
                    ' as changed and the check stops.
                    If pre.ColIndex > cur.ColIndex Then
                        isOrdered = False
                        Exit For
                    End If
                Next

                ' Columns that were never in the list keep their visibility untouched. These are
                ' hidden, "Selected" or fixed columns.
                For i As Integer = 0 To grd.Columns.Count - 1
                    Dim col As MyGridColumn = grd.Columns(i)

                    If lstColumns.Items.Contains(col) Then
                        If lstColumns.SelectedItems.Contains(col) Then
                            If Not col.Visible Then
                                col.Visible = True
                                ' When the user has already rearranged the columns, a newly shown
                                ' column is simply placed last.
                                If Not isOrdered Then col.VisibleIndex = pnlView.GetVisibleColumns.Count - 1

                                ' When the order is intact, the new column swaps VisibleIndex with
                                ' each visible column on the wrong side of it by ColIndex. For
                                ' example, if it appears after a visible column with a larger
                                ' ColIndex, the two exchange positions. The visible list is read
                                ' again on every pass.
                                For j As Integer = start To pnlView.GetVisibleColumns.Count - 1
                                    Dim visCol As MyGridColumn = pnlView.GetVisibleColumns(j)
                                    If isOrdered Then
                                        If (visCol.VisibleIndex < col.VisibleIndex AndAlso visCol.ColIndex > col.ColIndex) OrElse (visCol.VisibleIndex > col.VisibleIndex AndAlso visCol.ColIndex < col.ColIndex) Then
                                            Dim newIndex As Integer = visCol.VisibleIndex
                                            visCol.VisibleIndex = col.VisibleIndex
                                            col.VisibleIndex = newIndex
                                        End If
                                    End If
                                Next
                            End If
                        Else
                            col.Visible = False
                        End If
                    End If
                Next
            Else
                ' Grids without MyGridColumn columns only have their visibility toggled, and
                ' nothing is reordered.
                For i As Integer = 0 To grd.Columns.Count - 1
                    Dim col As DevExpress.Xpf.Grid.GridColumn = grd.Columns(i)
                    If lstColumns.Items.Contains(col) Then
                        If lstColumns.SelectedItems.Contains(col) Then
                            If Not col.Visible Then
                                col.Visible = True
                            End If
                        Else
                            col.Visible = False
                        End If
                    End If
                Next

            End If


        End If
    End Sub

    ''' <summary>
    ''' Holds the header-menu items this panel added to BarManager, so they are removed before the
    ''' next header menu is built. Without this, the items would pile up on every right-click.
    ''' </summary>
    Private ReadOnly headerMenuBarItems As New System.Collections.Generic.List(Of BarItem)

    Private Sub ShowTotalGridMenu(sender As Object, e As GridMenuEventArgs) Handles xView.ShowGridMenu, xTreeView.ShowGridMenu
        ' Becomes True only when a row-cell menu lands on a named column.
        bInGrid = False
        If e.MenuType = GridMenuType.RowCell Then
            Dim cellInfo As GridCellMenuInfo = CType(e.MenuInfo, GridCellMenuInfo)
            ' Both views focus the right-clicked row before its values are read, so menu actions
            ' work on that row.
            Grid.CurrentItem = cellInfo.Row
            xView.FocusedRowHandle = cellInfo.Row.RowHandle.Value
            xTreeView.FocusedRowHandle = cellInfo.Row.RowHandle.Value
            ' Without a named column, the Current* fields are reset to empty values and a -1 row
            ' handle.
            If Not IsNothing(cellInfo.Column) AndAlso Not IsNothing(cellInfo.Row) AndAlso Not String.IsNullOrWhiteSpace(cellInfo.Column.Name) Then
                CurrentCellValue = Grid.GetCellValue(cellInfo.Row.RowHandle.Value, cellInfo.Column.Name)
                CurrentCellDisplayText = Grid.GetCellDisplayText(cellInfo.Row.RowHandle.Value, cellInfo.Column.Name)
                CurrentColumnName = cellInfo.Column.Name
                CurrentRowhandle = cellInfo.Row.RowHandle.Value
                ' Leaving Handled False lets the grid's default cell menu still appear.
                e.Handled = False
                bInGrid = True
                Return
            End If
            CurrentCellValue = Nothing
            CurrentCellDisplayText = ""
            CurrentColumnName = ""
            CurrentRowhandle = -1
            bInGrid = False
        ElseIf e.MenuType = GridMenuType.Column Then
            ' The built-in column-chooser and best-fit items lose their commands, and their clicks
            ' go to this class's handlers instead.
            With e.Items
                For i As Integer = 0 To .Count - 1
                    If .Item(i).Name = "ItemColumnChooser" Then
                        With CType(.Item(i), BarButtonItem)
                            .Command = Nothing
                            AddHandler .ItemClick, AddressOf ShowColumnChooser
                        End With
                    ElseIf .Item(i).Name = "BestFitColumns" Then
                        With CType(.Item(i), BarButtonItem)
                            .Command = Nothing
                            AddHandler .ItemClick, AddressOf ColumnsAutofit
                        End With
                    End If

                Next
            End With

            Dim btnIT As BarButtonItem
            For Each oldItem As BarItem In headerMenuBarItems
                Me.BarManager.Items.Remove(oldItem)
            Next
            headerMenuBarItems.Clear()
            With e.Customizations
                .Add(New DevExpress.Xpf.Bars.BarItemLinkSeparator())

                btnIT = New BarButtonItem()
                btnIT.Name = "bShowHeaderIn2Lines"
                btnIT.Content = Core.Resources.ShowHeaderIn2Lines
                ' A check glyph shows whether the option is currently on.
                If Me.ColHeadersShowIn2lines = True Then
                    btnIT.Glyph = Settings.GetImage("check_16.png", False, "")
                Else
                    btnIT.Glyph = Nothing
                End If
                AddHandler btnIT.ItemClick, AddressOf ShowHeaderIn2Lines
                .Add(btnIT)
                Me.BarManager.Items.Add(btnIT)
                headerMenuBarItems.Add(btnIT)

                btnIT = New BarButtonItem()
                btnIT.Content = Core.Resources.AutoWidthColumns
                btnIT.Name = "AutoWidthColumns"
                If Me.IsAutoWidthMode = True Then
                    btnIT.Glyph = Settings.GetImage("check_16.png", False, "")
                Else
                    btnIT.Glyph = Nothing
                End If
                AddHandler btnIT.ItemClick, AddressOf AutoWidthColumns
                .Add(btnIT)
                Me.BarManager.Items.Add(btnIT)
                headerMenuBarItems.Add(btnIT)
            End With
            Return
        End If

        ' Menu types other than total summary keep the grid's default handling.
        If e.MenuType <> GridMenuType.TotalSummary Then
            e.Handled = False
            Return
        End If

        ' Set again below only when the column has a custom total summary.
        ActiveTotalSummary = Nothing
        Dim item As BarItem

        For Each item In e.Items
            ' Hides the built-in summary customization item, so the standard summary editor cannot
            ' be opened from this menu.
            If item.Name = "ItemCustomize" Then
                item.IsVisible = False
            End If
        Next

        'Add new action
        Dim _Customizations As BarManagerActionCollection = e.Customizations
        ' Only the first custom summary on the right-clicked column gets a toggle button. Its Tag
        ' carries the summary item to ShowCustomSummary.
        For Each samItemi As GridSummaryItem In Grid.TotalSummary
            If samItemi.SummaryType = DevExpress.Data.SummaryItemType.Custom AndAlso e.MenuInfo.Column.FieldName = samItemi.FieldName Then
                ActiveTotalSummary = samItemi

                Dim SummarySelectedRowsSum As BarButtonItem = New BarButtonItem()
                SummarySelectedRowsSum.Content = Core.Resources.SummarySelectedRowsSum
                SummarySelectedRowsSum.ToolTip = Core.Resources.SummarySelectedRowsSum
                SummarySelectedRowsSum.Tag = samItemi
                AddHandler SummarySelectedRowsSum.ItemClick, AddressOf ShowCustomSummary
                _Customizations.Add(SummarySelectedRowsSum)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Shows or hides the summary item stored in the clicked button's Tag.
    ''' </summary>
    Private Sub ShowCustomSummary(sender As Object, e As ItemClickEventArgs)
        Dim btnTag As BarButtonItem = sender
        Dim samitem As GridSummaryItem = btnTag.Tag
        samitem.Visible = Not samitem.Visible
    End Sub
    ''' <summary>
    ''' Custom total summaries report the column sum over the selected rows instead of all rows.
    ''' Nothing is computed while SelectByKeyboard is set.
    ''' </summary>
    Private Sub GridCustomSummary(sender As Object, e As DevExpress.Data.CustomSummaryEventArgs) Handles Grid.CustomSummary
        Dim item As GridSummaryItem = CType(e.Item, GridSummaryItem)
        If Not SelectByKeyboard AndAlso e.IsTotalSummary AndAlso item.SummaryType = DevExpress.Data.SummaryItemType.Custom Then
            Select Case e.SummaryProcess
                Case DevExpress.Data.CustomSummaryProcess.Start
                    ' Calculate does no work. The whole sum is taken in Finalize by reading the
                    ' cells directly from the grid.
                    SelectedTotalSum = 0D
                    Return
                Case DevExpress.Data.CustomSummaryProcess.Calculate

                Case DevExpress.Data.CustomSummaryProcess.Finalize
                    SelectedTotalSum = 0D
                    ' The grid's own selection takes priority. Negative row handles are skipped
                    ' because they are not data rows.
                    If Grid.GetSelectedRowHandles().Count > 0 Then
                        For Each rowHandle As Integer In Grid.GetSelectedRowHandles
                            If rowHandle < 0 Then
                                Continue For
                            End If
                            SelectedTotalSum += CDec(Grid.GetCellValue(rowHandle, item.FieldName))
                        Next
                    ElseIf SelectedRows.Count > 0 Then
                        RowsList = GetDataRowHandles()
                        For Each rowHandle As Integer In RowsList
                            Dim listIndex As Integer = Grid.GetListIndexByRowHandle(rowHandle)
                            If SelectedRows.Contains(listIndex) Then
                                SelectedTotalSum += CDec(Grid.GetCellValue(rowHandle, item.FieldName))
                            End If
                        Next
                    End If
                    ' Stays 0 when neither selection source has any rows.
                    e.TotalValue = SelectedTotalSum
            End Select
        End If
    End Sub
    ''' <summary>
    ''' For the tree view, custom summaries sum the field values of checked nodes whose rows are
    ''' visible.
    ''' </summary>
    Private Sub TreeCustomSummary(sender As Object, e As TreeListCustomSummaryEventArgs) Handles xTreeView.CustomSummary
        Dim item1 As GridSummaryItem = CType(e.SummaryItem, GridSummaryItem)
        If item1.SummaryType = DevExpress.Data.SummaryItemType.Custom Then
            Select Case e.SummaryProcess
                Case DevExpress.Data.CustomSummaryProcess.Start
                    e.TotalValue = 0
                Case DevExpress.Data.CustomSummaryProcess.Calculate
                    Dim isChecked = e.Node.IsChecked
                    ' AndAlso binds tighter than OrElse. An explicit False, or a row that is not
                    ' visible, forces False, and an unset value also counts as unchecked through
                    ' GetValueOrDefault. So only nodes that are definitely checked are added.
                    If isChecked.HasValue AndAlso Not isChecked.Value OrElse Not Grid.IsRowVisible(e.Node.RowHandle) Then
                        isChecked = False
                    End If
                    If isChecked.GetValueOrDefault() Then
                        e.TotalValue = CDec(e.TotalValue) + CDec(e.FieldValue)
                    End If
                Case DevExpress.Data.CustomSummaryProcess.Finalize

            End Select
        End If
    End Sub

    ''' <summary>
    ''' An empty filter string removes every filter condition from the grid.
    ''' </summary>
    Public Sub ClearFilter()
        Grid.FilterString = ""
    End Sub

End Class
