' Handles keyboard, mouse, filter, grouping and context-menu events of the panel's grid, keeping
' the grid's own selection in step with SelectedRows, which stores data-source list indices rather
' than row handles so it still identifies the same records after filtering or regrouping. Key
' presses and tree check boxes update that collection directly, while clicks on the row indicator
' or first column record which row was touched. Grid_FilterChanged then reselects or unselects
' either that row (or its group) or every data row. SelectByKeyboard is raised while the Selected
' column's auto-filter is set in code, so that this resync is skipped. A right click on a totals
' panel adds a menu item that moves the panel between bottom and right.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports QuataVik.Core.Common.DataView
Imports QuataVik.Core.Interfaces
Imports QuataVik.Core.UDF
Imports DevExpress.Data
Imports DevExpress.Export
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Xpf.Docking.VSNetStyle
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpo.DB.Helpers
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.Office.Utils
Imports QuataVik.Core.Modules

Partial Public Class DataViewPanel
    Inherits DocumentPanel
    Implements INotifyPropertyChanged

#Region "Controls"
    ''' <summary>
    ''' WithEvents lets methods of this class attach to these toolbar and menu items through Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents BarManager As DevExpress.Xpf.Bars.BarManager
    Friend WithEvents bRefreshDataView As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bShowDataViewDialog As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDataViewAdd As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDataViewCreateCopy As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDataViewDocument As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDocumentHistory As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bExportDocumentWord As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bExportDocumentExcel As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bExportDocumentXML As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bPrintPreview As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bPrint As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bPrintOptions As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bExportXls As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bExportXlsX As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bExportXlsXLargeData As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bExportToExcel As DevExpress.Xpf.Bars.BarSubItem
    Friend WithEvents cmdCopy As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdCut As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdPaste As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdExpandGroups As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdCollapseGroups As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents chkShowGroupSummaryEditor As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents cmdGroupPanel As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents btnGroupColumns As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdSelectAll As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdSelectMarked As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdSelectByMask As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdUnSelectByMask As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdCardView As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents cmdTreeView As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents bSelect As DevExpress.Xpf.Bars.BarSubItem
    Friend WithEvents cmdFind As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdFindData As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdFilter As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdAutoFilter As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents cmdClearSort As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdClearGroup As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdFilterCurrent As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents btnFilterSelected As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents btnFilterSelectedData As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents cmdCopyFilter As DevExpress.Xpf.Bars.BarButtonItem
#End Region

#Region "DataControl"
    ''' <summary>
    ''' Обработка нажатия клавиш при работе в списке
    ''' </summary>
    Private Sub Grid_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Grid.PreviewKeyUp
        ' While the auto-filter row is focused or the search panel is shown, keys are left
        ' unhandled so the editor there receives them.
        If Grid.View.FocusedRowHandle = DevExpress.Xpf.Grid.GridControl.AutoFilterRowHandle OrElse Grid.View.ActualShowSearchPanel Then
            e.Handled = False
        ElseIf SelectByKeyboard AndAlso e.Key = Key.Insert OrElse
        e.Key = Key.Multiply OrElse
        e.Key = Key.OemPlus OrElse
        e.Key = Key.Add OrElse
        e.Key = Key.OemMinus OrElse
        e.Key = Key.Subtract OrElse e.Key = Key.Space OrElse
        (e.Key = Key.Down AndAlso Keyboard.Modifiers = ModifierKeys.Shift) OrElse
        (e.Key = Key.Up AndAlso Keyboard.Modifiers = ModifierKeys.Shift) OrElse
        (e.Key = Key.Insert AndAlso Keyboard.Modifiers = ModifierKeys.Shift) _
        OrElse
        (e.Key = Key.RightShift OrElse e.Key = Key.LeftShift) Then
            ' Because AndAlso binds tighter than OrElse, SelectByKeyboard gates only the plain
            ' Insert key; the other listed keys, and Shift on its own, reach this branch whatever
            ' the flag is.
            UpdateManuallySelected()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Обработка выделения строк кликом по чекбоксу при выводе данных в дерево
    ''' </summary>
    Private Sub xTreeView_NodeCheckStateChanged(sender As Object, e As DevExpress.Xpf.Grid.TreeList.TreeListNodeEventArgs) Handles xTreeView.NodeCheckStateChanged
        ' Group nodes have negative row handles, so only data nodes change SelectedRows; the
        ' totals and status below are refreshed in either case.
        If e.Node.RowHandle >= 0 Then
            If e.Node.IsChecked Then
                ' The list index is stored instead of the row handle because handles change when
                ' the tree is re-sorted or filtered.
                SelectedRows.Add(Grid.GetListIndexByRowHandle(e.Node.RowHandle))
            Else
                SelectedRows.Remove(Grid.GetListIndexByRowHandle(e.Node.RowHandle))
            End If
        End If

        Grid.UpdateTotalSummary()
        UpdateSelectedStatus()
    End Sub

#End Region

#Region "Filter"
    ''' <summary>
    ''' Обработка нажатий на кнопку Выбранных в строке автофильтра
    ''' </summary>
    Private Sub FilterSelectedChecked(sender As Object, e As RoutedEventArgs)
        ' The sender must be a CheckEdit, otherwise DirectCast throws before any state changes.
        Dim chkSelectedFilter = DirectCast(sender, CheckEdit)
        ' Changing AutoFilterValue raises FilterChanged, and Grid_FilterChanged does nothing while
        ' this flag is True, so the selection is not resynced in the middle of this switch.
        SelectByKeyboard = True
        Mouse.OverrideCursor = Cursors.Wait
        If chkSelectedFilter.IsChecked Then
            Grid.Columns("Selected").AutoFilterValue = "True"
            ' bSelectedFilterMode records whether the grid is currently limited to selected rows.
            bSelectedFilterMode = True
        Else
            Grid.Columns("Selected").AutoFilterValue = ""
            bSelectedFilterMode = False
        End If
        ' The flag is lowered again only after both filter branches, so later user filter changes
        ' resync selection as normal.
        SelectByKeyboard = False
        UpdateSelected(False)
        Mouse.OverrideCursor = Nothing
    End Sub

    '''<summary>
    ''' Обработка начала группировки при выводе данных. Можно переопределить в конкретной форме
    '''</summary>
    Private Sub Grid_StartGrouping(sender As Object, e As RoutedEventArgs) Handles Grid.StartGrouping
        ' Set here and cleared in Grid_EndGrouping, so the wait cursor lasts for the whole
        ' regrouping.
        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    '''<summary>
    ''' Обработка завершения группировки при выводе данных. Можно переопределить в конкретной форме
    '''</summary>
    Private Sub Grid_EndGrouping(sender As Object, e As RoutedEventArgs) Handles Grid.EndGrouping
        Mouse.OverrideCursor = Nothing
    End Sub

    '''<summary>
    ''' Обработка фильтрации при выводе данных. Можно переопределить в конкретной форме
    '''</summary>
    Private Sub Grid_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Grid.PreviewMouseDown
        ' Hit testing is done in xView coordinates, so the header, indicator and cell checks below
        ' refer to the table view.
        Dim info As TableViewHitInfo = xView.CalcHitInfo(e.GetPosition(xView))
        If info.InColumnHeader Then
            ' A click on the header of the first visible column toggles SelectedFilter, and
            ' marking the event handled stops the grid from treating it as an ordinary header
            ' click.
            If CType(info, GridViewHitInfoBase).Column.VisibleIndex = 0 Then
                SelectedFilter = Not SelectedFilter
                e.Handled = True
            End If
        ElseIf info.HitTest = TableViewHitTest.RowIndicator OrElse (info.InRowCell AndAlso CType(info, GridViewHitInfoBase).Column.VisibleIndex = 0) Then
            bRowSelectedChanged = True
            SelectedRowHandle = info.RowHandle
        End If
        ' True only when the click lands in the filter panel while a non-blank filter is applied.
        bInFilterPanel = info.InFilterPanel AndAlso Not String.IsNullOrWhiteSpace(Grid.FilterString)
    End Sub

    '''<summary>
    ''' Обработка изменения строки фильтрации при выводе данных. 
    ''' Можно переопределить в конкретной форме
    '''</summary>
    Private Sub Grid_FilterChanged(sender As Object, e As RoutedEventArgs) Handles Grid.FilterChanged
        ' Runs only for the table view, not during programmatic filter changes marked by
        ' SelectByKeyboard, and only when something is recorded as selected.
        If Grid.View Is xView AndAlso Not SelectByKeyboard AndAlso SelectedRows.Count > 0 Then
            Mouse.OverrideCursor = Cursors.Wait
            Dim DataRowHandles As List(Of Integer)
            If bRowSelectedChanged Then
                ' For a group row the whole group's data rows are resynced; for a data row only
                ' that single handle is.
                If Grid.IsGroupRowHandle(SelectedRowHandle) Then
                    DataRowHandles = GetDataRowHandlesInGroup(SelectedRowHandle)
                Else
                    DataRowHandles = New List(Of Integer)
                    DataRowHandles.Add(SelectedRowHandle)
                End If
            Else
                ' Without a recorded click, every data row handle returned by GetDataRowHandles is
                ' checked.
                DataRowHandles = GetDataRowHandles()
            End If

            '' Чтобы избежать тормозов при изменении выделения большого количества
            '' строк используем BeginSelection / EndSelection

            Grid.BeginSelection()
            ' Example: if SelectedRows holds list index 5 and row handle 2 maps to index 5 but is
            ' not selected, SelectItem(2) is called; a selected row whose index is absent is
            ' unselected instead.
            For Each RowHandle As Integer In DataRowHandles
                ' Group rows are skipped because SelectedRows holds only data-row list indices.
                If Not (Grid.IsGroupRowHandle(RowHandle)) Then
                    Dim rowIndex As Integer = Grid.GetListIndexByRowHandle(RowHandle)
                    If xView.IsRowSelected(RowHandle) AndAlso Not SelectedRows.Contains(rowIndex) Then
                        Grid.UnselectItem(RowHandle)
                    ElseIf Not xView.IsRowSelected(RowHandle) AndAlso SelectedRows.Contains(rowIndex) Then
                        Grid.SelectItem(RowHandle)
                    End If
                End If
            Next
            ' EndSelection closes the batch opened by BeginSelection, so the grid applies all of
            ' the changes together.
            Grid.EndSelection()

            ' Totals are recomputed after the selection matches SelectedRows, so they reflect the
            ' resynced rows.
            Grid.UpdateTotalSummary()
            Mouse.OverrideCursor = Nothing

            ' Spaces are removed so the criteria text is matched whatever its spacing;
            ' SelectedFilter becomes True only when a Selected equals 'True' condition is part of
            ' the filter.
            Dim sFilterString As String = Replace(Grid.FilterString, " ", "")
            If sFilterString <> "" AndAlso sFilterString.Contains("[Selected]='True'") Then
                SelectedFilter = True
            Else
                SelectedFilter = False
            End If
        End If
    End Sub

#End Region

#Region "Context menu"
    ''' <summary>
    ''' Обработка клик на правую кнопку мыши в области выводимых данных
    ''' </summary>
    Private Sub detailLayoutManager_ShowingMenu(sender As Object, e As ShowingMenuEventArgs) Handles detailLayoutManager.ShowingMenu
        ' TryCast yields Nothing when the menu is opened over anything other than a LayoutPanel,
        ' and the extra item is then not added.
        Dim targetPanel = TryCast(e.TargetElement, LayoutPanel)

        If targetPanel IsNot Nothing AndAlso (targetPanel.Name = "TotalsPanel" OrElse targetPanel.Name = "TotalsPanelRight") Then
            Dim btnDockTotalsPanel = New BarButtonItem
            btnDockTotalsPanel.Name = "btnDockTotalsPanel"
            ' The caption offers the opposite position: the bottom panel TotalsPanel gets
            ' DockToRight, and TotalsPanelRight gets DockToBottom.
            If targetPanel.Name = "TotalsPanel" Then
                btnDockTotalsPanel.Content = Core.Resources.DockToRight
            Else
                btnDockTotalsPanel.Content = Core.Resources.DockToBottom
            End If
            ' A new item with its own handler is built each time the menu opens, so handlers are
            ' not accumulated on one shared item.
            AddHandler btnDockTotalsPanel.ItemClick, AddressOf DockTotalsPanel
            e.ActionList.Add(btnDockTotalsPanel)
        End If
    End Sub

    Private Sub DockTotalsPanel(sender As Object, e As ItemClickEventArgs)
        ' Flips the stored bottom/right preference and then calls ShowTotalsPanel to show the
        ' totals in the new position.
        prizShowTotalsAtRight = Not prizShowTotalsAtRight
        ShowTotalsPanel()
    End Sub

#End Region

End Class
