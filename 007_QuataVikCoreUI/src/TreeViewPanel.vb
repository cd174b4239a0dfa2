Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports QuataVik.Core.UI.My
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports Microsoft.Practices.EnterpriseLibrary.Logging.Diagnostics

Partial Public Class TreeViewPanel
 Inherits DocumentPanel

 Private ReadOnly itv As ITreeView


#Region "variables"

 Private selectedRowsCount As DataSelectedCount

#End Region

 ''' <summary>
 ''' Получает соседние строки
 ''' </summary>
 ''' <param name="rowHandle"></param>
 ''' <param name="includeFilteredRows">Включать фильтрованные строки (По умолчанию - true)</param>
 ''' <returns></returns>
 Public Function GetSiblingRowsOf(rowHandle As Integer, Optional includeFilteredRows As Boolean = True) As List(Of Object)
  Dim result As New List(Of Object)
  Dim curNode As TreeListNode = Tree.View.GetNodeByRowHandle(rowHandle)
  If curNode Is Nothing Then Return result

  'Проверяем, является ли узел корневым
  If curNode.ParentNode Is Nothing Then
   For Each sibl As TreeListNode In Tree.View.Nodes
    If includeFilteredRows OrElse Not sibl.IsFiltered Then
     result.Add(GetRow(sibl.RowHandle))
    End If
   Next
  Else
   For Each sibl As TreeListNode In curNode.ParentNode.Nodes
    If sibl.IsFiltered Then
     If includeFilteredRows Then
      result.Add(GetRow(sibl.RowHandle))
     End If
    Else
     result.Add(GetRow(sibl.RowHandle))
    End If
   Next
  End If
  Return result
 End Function

 ''' <summary>
 ''' Получить/Установить статус выделения строки по RowHandle
 ''' </summary>
 ''' <param name="rowHandle">RowHandle строки</param>
 ''' <returns>Выделена ли строка</returns>
 Public Property IsRowSelected(rowHandle As Integer) As Boolean
  Get
   Dim curNode As TreeListNode = Tree.View.GetNodeByRowHandle(rowHandle)
   If curNode Is Nothing Then Return False

   ' IsChecked is nullable, and a node with no value counts as not selected.
   If curNode.IsChecked Is Nothing Then Return False
   Return curNode.IsChecked.Value
  End Get
  Set(value As Boolean)
   Dim curNode As TreeListNode = Tree.View.GetNodeByRowHandle(rowHandle)
   If curNode IsNot Nothing Then curNode.IsChecked = value
  End Set
 End Property

 ''' <summary>
 ''' Получить/Установить статус выделения строки по ключу строки
 ''' </summary>
 ''' <param name="key">Уникальное значение из столбца ключа строки</param>
 ''' <returns>Выделена ли строка</returns>
 Public Property IsRowSelected(key As Object) As Boolean
  Get
   Dim curNode As TreeListNode = Tree.View.GetNodeByKeyValue(key)
   If curNode Is Nothing Then Return False

   If curNode.IsChecked Is Nothing Then Return False
   Return curNode.IsChecked.Value
  End Get
  Set(value As Boolean)
   Dim curNode As TreeListNode = Tree.View.GetNodeByKeyValue(key)
   If curNode IsNot Nothing Then curNode.IsChecked = value
  End Set
 End Property


 ''' <summary>
 ''' Получить/Установить статус выделения строки по индексу исходных данных
 ''' </summary>
 ''' <param name="sourceIndex">Индекс исходных данных</param>
 ''' <returns>Выделена ли строка</returns>
 Public Property IsRowSelectedBySourceIndex(sourceIndex As Integer) As Boolean
  Get
   ' Out-of-range indexes read as not selected instead of throwing.
   If sourceIndex < 0 Or sourceIndex >= itv.Data.Count Then Return False
   Dim curNode As TreeListNode = Tree.View.GetNodeByContent(itv.Data(sourceIndex))
   If curNode Is Nothing Then Return False

   If curNode.IsChecked Is Nothing Then Return False
   Return curNode.IsChecked.Value
  End Get
  Set(value As Boolean)
   ' Out-of-range indexes are ignored.
   If sourceIndex < 0 Or sourceIndex >= itv.Data.Count Then Return
   Dim curNode As TreeListNode = Tree.View.GetNodeByContent(itv.Data(sourceIndex))
   If curNode IsNot Nothing Then curNode.IsChecked = value
  End Set
 End Property

 ''' <summary>
 ''' Получить/Установить статус выделения строки по объекту исходных данных
 ''' </summary>
 ''' <param name="sourceObject">Объект исходных данных</param>
 ''' <returns>Выделена ли строка</returns>
 Public Property IsRowSelectedBySourceObject(sourceObject As Object) As Boolean
  Get
   ' With duplicate objects in the data, IndexOf resolves to the first occurrence.
   If itv.Data.Contains(sourceObject) Then
    Return IsRowSelectedBySourceIndex(itv.Data.IndexOf(sourceObject))
   Else
    Return False
   End If
  End Get
  Set(value As Boolean)
   If itv.Data.Contains(sourceObject) Then IsRowSelectedBySourceIndex(itv.Data.IndexOf(sourceObject)) = value
  End Set
 End Property


 ''' <summary>
 ''' Получить/Установить статус выделения строки по визуальному индексу строки
 ''' </summary>
 ''' <param name="visibleIndex">Визуальный индекс строки</param>
 ''' <returns>Выделена ли строка</returns>
 Public Property IsRowSelectedByVisibleIndex(visibleIndex As Integer) As Boolean
  Get
   Dim curNode As TreeListNode = Tree.View.GetNodeByVisibleIndex(visibleIndex)
   If curNode Is Nothing Then Return False

   ' Goes through the handle-based property so null check state is handled in one place.
   Return IsRowSelected(curNode.RowHandle)
  End Get
  Set(value As Boolean)
   Dim curNode As TreeListNode = Tree.View.GetNodeByVisibleIndex(visibleIndex)
   If curNode IsNot Nothing Then IsRowSelected(curNode.RowHandle) = value
  End Set
 End Property

 ''' <summary>
 ''' Возвращает количество выделеных строк в списке
 ''' </summary>
 ''' <returns></returns>
 Public Function GetSelectedRowsCount() As Integer
  Return selectedRowsCount.Count
 End Function

 ''' <summary>
 ''' Возвращает список выделенных строк. В случае отсутствия выделенных строк, будет пустой список.
 ''' </summary>
 Public Function GetSelectedRowHandles() As List(Of Integer)
  Dim res As New List(Of Integer)

  ' An empty tree returns an empty list without creating an iterator.
  If Tree.View.TotalNodesCount = 0 Then Return res
  Dim it As New TreeListNodeIterator(Tree.View.Nodes, False)

  While it.MoveNext()
   ' GetValueOrDefault treats a node with no check value as unchecked.
   If it.Current.IsChecked.GetValueOrDefault Then
    res.Add(it.Current.RowHandle)
   End If
  End While

  Return res
 End Function

 ''' <summary>
 ''' Возвращает список выделенных строк. В случае отсутствия выделенных строк, будет пустой список.
 ''' </summary>
 Public Function GetSelectedRows() As List(Of Object)
  Dim res As New List(Of Object)

  If Tree.View.TotalNodesCount = 0 Then Return res
  Dim it As New TreeListNodeIterator(Tree.View.Nodes, False)

  While it.MoveNext()
   If it.Current.IsChecked.GetValueOrDefault Then
    res.Add(GetRow(it.Current.RowHandle))
   End If
  End While

  Return res
 End Function

 ''' <summary>
 ''' Возвращает список ключей выделенных строк. В случае отсутствия выделенных строк, будет пустой список.
 ''' </summary>
 Public Function GetSelectedKeys() As List(Of Object)
  Dim res As New List(Of Object)

  If Tree.View.TotalNodesCount = 0 Then Return res
  Dim it As New TreeListNodeIterator(Tree.View.Nodes, False)

  While it.MoveNext()
   If it.Current.IsChecked.GetValueOrDefault Then
    res.Add(Tree.GetCellValue(it.Current.RowHandle, itv.KeyFieldName))
   End If
  End While

  Return res
 End Function

 ''' <summary>
 ''' Выделяет все строки в таблице
 ''' </summary>
 Public Sub SelectAllRows()
  Try
   ' The flag is set for the duration of the bulk check. Finally clears it even if checking
   ' throws.
   disableUIChanges = True
   Tree.View.CheckAllNodes()
   ' The counter is set to the total instead of being recounted node by node.
   selectedRowsCount.Count = TotalRowCount
  Finally
   disableUIChanges = False
  End Try
 End Sub

 ''' <summary>
 ''' Снимает выделение для всех выделенных строк 
 ''' </summary>
 Public Sub UnselectAllRows()
  Try
   disableUIChanges = True
   Tree.View.UncheckAllNodes()
   selectedRowsCount.Count = 0
  Finally
   disableUIChanges = False
  End Try
 End Sub

 ''' <summary>
 ''' Выделяет строки по RowHandle
 ''' </summary>
 ''' <param name="rowHandle">RowHandle строки</param>
 Public Sub SelectRow(rowHandle As Integer)
  IsRowSelected(rowHandle) = True
 End Sub


 ''' <summary>
 ''' Выделяет строки по ключу строки
 ''' </summary>
 ''' <param name="key">Уникальное значение из столбца ключа строки</param>
 Public Sub SelectRow(key As Object)
  IsRowSelected(key) = True
 End Sub

 ''' <summary>
 ''' Снимает выделение со строки по RowHandle
 ''' </summary>
 ''' <param name="rowHandle"></param>
 Public Sub UnselectRow(rowHandle As Integer)
  IsRowSelected(rowHandle) = False
 End Sub

 ''' <summary>
 ''' Снимает выделение со строки по ключу строки
 ''' </summary>
 ''' <param name="key">Уникальное значение из столбца ключа строки</param>
 Public Sub UnselectRow(key As Object)
  IsRowSelected(key) = False
 End Sub

 ''' <summary>
 ''' Обновляет обновляемую строку
 ''' </summary>
 ''' <param name="key">Ключ обновляемой строки</param>
 Public Sub Update(key As Object)
  Dim pos As Integer = itv.LoadUpdatedRows(key, Me)
  ' A negative position means there is no row to move to.
  If pos >= 0 Then
   Dim lst = CType(Tree.ItemsSource, IBindingList)
   ' The position is checked against the bound list so a stale index cannot go past its end.
   If pos < lst.Count Then
    ' The old selection is cleared before the current item moves to the updated row.
    Tree.UnselectAll()
    Tree.CurrentItem = lst.Item(pos)
   End If
  End If
 End Sub

 ''' <summary>
 ''' Приостанавливает обновление отображения данных таблицы.
 ''' </summary>
 Public Sub BeginDataUpdate()
  Tree.BeginDataUpdate()
 End Sub

 ''' <summary>
 ''' Возобновляет обновление отображения данных таблицы.
 ''' </summary>
 Public Sub EndDataUpdate()
  Tree.EndDataUpdate()
 End Sub


#Region "управление отображаемыми итогами"

 ''' <summary>
 ''' Устанавливает/запрашивает необходимость показывать сумму в строке итогов для определённого столбца.
 ''' </summary>
 ''' <param name="columnName">Название столбца</param>
 ''' <returns></returns>
 Public Property [ColumnFooterSum](columnName As String) As Boolean
  Get
   For Each column As TreeListColumn In Tree.Columns
    ' Names are compared ignoring case. Summaries are matched to the column by FieldName, not by
    ' Name.
    If column.Name.ToUpper = columnName.ToUpper Then
     For Each summaryItem As TreeListSummaryItem In Tree.TotalSummary
      If summaryItem.FieldName.ToUpper = column.FieldName.ToUpper Then
       If summaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum Then
        Return True
       End If
      End If
     Next
     ' The column was found but has no Sum item, so the rest of the columns are not searched.
     Return False
    End If
   Next
   Return False
  End Get
  Set(value As Boolean)
   Dim sumItemExists As Boolean = False
   For Each column As TreeListColumn In Tree.Columns
    If column.Name.ToUpper = columnName.ToUpper Then
     For Each summaryItem As TreeListSummaryItem In Tree.TotalSummary
      If summaryItem.FieldName.ToUpper = column.FieldName.ToUpper Then
       ' Custom summaries on the column are shown or hidden together with the sum, but only a Sum
       ' item counts as existing, and the search stops at the first one.
       If summaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum OrElse summaryItem.SummaryType = DevExpress.Data.SummaryItemType.Custom Then
        summaryItem.Visible = value
        If summaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum Then
         sumItemExists = True
         Exit For
        End If
       End If
      End If
     Next
     ' A new Sum item is created only when switching on. Switching off never adds one. The column
     ' must have EditSettings to supply the display format.
     If value And Not sumItemExists Then
      Dim newSummary = New TreeListSummaryItem
      newSummary.FieldName = column.FieldName
      newSummary.DisplayFormat = column.EditSettings.DisplayFormat
      newSummary.SummaryType = DevExpress.Data.SummaryItemType.Sum
      Tree.TotalSummary.Add(newSummary)
      newSummary.Visible = True
     End If
     ' Only the first column whose name matches, ignoring case, is handled.
     Exit For
    End If
   Next
  End Set
 End Property

#End Region

#Region "сортировка по заданному столбцу"

 ''' <summary>
 ''' Устанавливает порядок сортировки в столбце.
 ''' </summary>
 ''' <param name="columnName">Название столбца</param>
 Public WriteOnly Property [ColumnSortOrder](columnName As String) As DevExpress.Data.ColumnSortOrder
  Set(value As DevExpress.Data.ColumnSortOrder)
   ' The first column with a matching name, ignoring case, is used. An unknown name does nothing.
   Dim curColumn As TreeListColumn = Tree.Columns.FirstOrDefault(Function(_col) _col.Name.ToUpper = columnName.ToUpper)
   If Not IsNothing(curColumn) Then
    curColumn.SortOrder = value
   End If
  End Set
 End Property

#End Region

#Region "работа с видимостью колонки"

 ''' <summary>
 ''' Определяет видимость колонки
 ''' </summary>
 ''' <param name="columnName">Название колонки</param>
 ''' <returns></returns>
 Public Property [ColumnVisible](columnName As String) As Boolean
  Get
   For Each column As TreeListColumn In Tree.Columns
    If column.Name.ToUpper = columnName.ToUpper Then
     Return column.Visible
    End If
   Next
   Return False
  End Get
  Set(value As Boolean)
   ' Every column with a matching name is changed. The getter returns only the first match.
   For Each column As TreeListColumn In Tree.Columns
    If column.Name.ToUpper = columnName.ToUpper Then
     column.Visible = value
    End If
   Next
  End Set
 End Property

#End Region

#Region "получение типа колонки"

 Public Function GetColumnType(columnName As String) As DataColumnType

  Return itv.GetColumnType(columnName)

 End Function


#End Region

#Region "сортировка"
 ''' <summary>
 ''' Сортировано ли древо по крайней мере по одному из столбцов
 ''' </summary>
 ''' <returns></returns>
 Public ReadOnly Property IsTreeSorted() As Boolean
  Get
   ' Only visible columns are checked, so sorting on a hidden column does not count.
   For Each column As ColumnBase In Tree.View.VisibleColumns
    If column.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending Or column.SortOrder = DevExpress.Data.ColumnSortOrder.Descending Then
     Return True
    End If
   Next
   Return False
  End Get
 End Property

#End Region

#Region "управление"

 ''' <summary>
 ''' Устанавливает фокус
 ''' </summary>
 Public Sub SetFocus()
  ' The tree is made focusable before keyboard focus is moved to its view.
  Tree.Focusable = True
  Keyboard.Focus(Tree.View)
 End Sub

 ''' <summary>
 ''' Удаляет сортировку
 ''' </summary>
 Public Sub RemoveSort()
  Tree.ClearSorting()
 End Sub

#End Region

#Region "Детальная панель"

 Public Sub FillDetail()
  Dim dp = Me.DetailsPanelSc.Document
  ' Old content is cleared so repeated calls replace the title instead of appending to it.
  dp.Blocks.Clear()
  Dim prg = New Paragraph()
  Settings.SetFonts(prg)
  prg.Inlines.Add(New Run(itv.ReportTitle()))
  dp.Blocks.Add(prg)
 End Sub

#End Region

 ''' <summary>
 ''' Если сейчас не перезагрузка, вписывает ширину колонок
 ''' </summary>
 Public Sub FitColumns()
  ' Best fit is skipped during a refresh and when widths were restored from the register, so
  ' saved widths are not overwritten.
  If inRefresh OrElse columnsWidthRestoredFromRegister Then Return
  Tree.View.BestFitColumns()
 End Sub


#Region "Настройка колонок"



 ''' <summary>
 ''' Отображает диалоговое окно с списком колонок, у которых задано, что они отображаются в списке настроек колонок, где пользователь может выбрать колонки для отображения (или отмены)
 ''' </summary>
 Public Shared Sub ShowColumnChooser(ByVal tree As TreeListControl, Optional ParentWindow As Object = Nothing)

  If tree.Columns.Count = 0 Then Exit Sub

  Dim lstColumns = New DevExpress.Xpf.Editors.ListBoxEdit()

  lstColumns.IsReadOnly = False
  lstColumns.Name = "lstColumns"

  Dim style = New CheckedListBoxEditStyleSettings()
  style.ApplyToEdit(lstColumns)

  lstColumns.ShowCustomItems = True
  lstColumns.StyleSettings = style


  ' Only columns that are shown in the chooser and can be moved are listed. The visible ones
  ' start checked.
  For Each col As TreeListColumn In tree.Columns
   If col.ShowInColumnChooser Then
    If col.AllowMoving <> DevExpress.Utils.DefaultBoolean.False Then
     lstColumns.Items.Add(col)
     lstColumns.DisplayMember = "HeaderCaption"
     If col.Visible Then
      lstColumns.SelectedItems.Add(col)
     End If
    End If
   End If
  Next

  Dim dlg = New DialogWindow(ParentWindow)
  AddHandler dlg.WindowValidation, AddressOf ValidateDialog
  dlg.Caption = My.Resources.SelectColumns
  dlg.LayoutControl.Children.Add(lstColumns)

  ' A cancelled dialog leaves all columns unchanged.
  If dlg.ShowDialog = False Then Exit Sub

  'убираем неотмеченные столбцы
  Dim indicesInitialized As Boolean = True
  ' ColIndex records each column's position in Tree.Columns so visible order can be compared with
  ' definition order. One column that is not a MyTreeColumn sends every column to the simpler
  ' branch below.
  For i As Integer = 0 To tree.Columns.Count - 1
   Dim col = TryCast(tree.Columns(i), MyTreeColumn)
   If col Is Nothing Then
    indicesInitialized = False
    Exit For
   End If
   col.ColIndex = i
  Next
  If Not indicesInitialized Then
   ' Columns that were not offered in the dialog are never touched, so their visibility stays as
   ' it was.
   For i As Integer = 0 To tree.Columns.Count - 1
    Dim col As TreeListColumn = tree.Columns(i)
    If lstColumns.Items.Contains(col) Then
     If lstColumns.SelectedItems.Contains(col) Then
      If Not col.Visible Then col.Visible = True
     Else
      col.Visible = False
     End If
    End If
   Next
   Exit Sub
  Else
   ' Visible columns count as sorted only when each ColIndex is not below the previous one; one
   ' out-of-order pair turns off order-preserving insertion.
   Dim visIndexSorted As Boolean = True 'отсортированы ли колонки в соответствии с индексом
   Dim view = tree.View
   For i As Integer = 1 To view.VisibleColumns.Count - 1
    Dim col = CType(view.VisibleColumns(i), MyTreeColumn)
    If CType(view.VisibleColumns(i - 1), MyTreeColumn).ColIndex > col.ColIndex Then
     visIndexSorted = False
     Exit For
    End If
   Next
   For i As Integer = 0 To tree.Columns.Count - 1
    Dim col As MyTreeColumn = CType(tree.Columns(i), MyTreeColumn)
    If lstColumns.Items.Contains(col) Then
     If lstColumns.SelectedItems.Contains(col) Then
      If Not col.Visible Then
       col.Visible = True
       If visIndexSorted Then
        For Each c As MyTreeColumn In view.VisibleColumns
         ' Swaps the newly shown column with every visible column that is on the wrong side of it
         ' by ColIndex, so the original column order is kept while the visible order still
         ' matches it.
         If (c.VisibleIndex < col.VisibleIndex AndAlso c.ColIndex > col.ColIndex) OrElse (c.VisibleIndex > col.VisibleIndex AndAlso c.ColIndex < col.ColIndex) Then
          Dim visInd = c.VisibleIndex
          c.VisibleIndex = col.VisibleIndex
          col.VisibleIndex = visInd
         End If
        Next
       Else
        ' When the visible order already differs from ColIndex order, there is no order to keep,
        ' so the column is placed last.
        col.VisibleIndex = view.VisibleColumns.Count - 1
       End If
      End If
     Else
      col.Visible = False
     End If
    End If
   Next
  End If

 End Sub


#End Region

#Region "Выделение строк"

 ''' <summary>
 ''' Выделяет строки, отмеченные галочками
 ''' </summary>
 Public Sub SelectCheckedNodes()

  ' The row selection is rebuilt to match the checkboxes, and rows selected earlier are dropped.
  Tree.UnselectAll()

  For Each handle As Integer In GetSelectedRowHandles()
   Tree.SelectItem(handle)
  Next
 End Sub

 ''' <summary>
 ''' Снимает выделение со всех строк
 ''' </summary>
 Public Sub ClearSelection()
  Tree.View.UncheckAllNodes()
  ' Unlike UnselectAllRows, this does not set disableUIChanges around the uncheck.
  selectedRowsCount.Count = 0
 End Sub

 Public Sub SelectRowsByMask(Optional isSelectMode As Boolean = True)

 End Sub

 ''' <summary>
 ''' Фильтрует выделенные строки
 ''' </summary>
 Public Sub FilterSelectedRows()
  ' With no checked rows, nothing is removed; otherwise every row would be dropped.
  If GetSelectedRowsCount() = 0 Then Exit Sub

  Dim lst = CType(Tree.ItemsSource, IBindingList)
  ' Updates are suspended so the tree is rebuilt once after all removals.
  Tree.BeginDataUpdate()

  Dim iter = New TreeListNodeIterator(Tree.View.Nodes, False)
  While iter.MoveNext
   ' Unchecked rows are removed from the bound source list itself, not just hidden, so they stay
   ' gone until the data is reloaded.
   If Not iter.Current.IsChecked Then lst.Remove(Tree.GetRow(iter.Current.RowHandle))
  End While

  Tree.EndDataUpdate()
  Tree.UpdateLayout() 'fix лишняя строка после фильтрации
 End Sub

#End Region

#Region "фильтр"

 ''' <summary>
 ''' Сбрасывает фильтр
 ''' </summary>
 Public Sub ClearFilter()
  ' An empty filter string removes all filter criteria.
  Tree.FilterString = ""
 End Sub

 ''' Свойство, определяющее необходимость отображать строку автофильтра
 Public Property [ShowFilterRow]() As Boolean

  Get
   Return Tree.View.ShowAutoFilterRow
  End Get

  Set(value As Boolean)

   Tree.View.ShowAutoFilterRow = value

   ' Focus is only moved when the row is being shown.
   If Not value Then Exit Property

   'ПРИМЕЧАНИЕ! Задание фокуса выполняется через очередь диспетчера,
   '             чтобы оно сработало после обновления представления.

   Dim columnToSet As ColumnBase = Nothing

   ' The first visible column is used only when more than one is visible. The primary sort column
   ' (SortIndex 0) takes priority over it.
   If Tree.View.VisibleColumns.Count > 1 Then
    columnToSet = Tree.View.VisibleColumns.First
   End If

   For i = 0 To Tree.View.VisibleColumns.Count - 1
    If Tree.View.VisibleColumns(i).SortIndex = 0 Then
     columnToSet = Tree.View.VisibleColumns(i)
     Exit For
    End If
   Next

   Dispatcher.BeginInvoke(
    New Action(
     Sub()
      With Tree.View
       .FilterEditor.Focus()
       If columnToSet IsNot Nothing Then .FocusedColumn = columnToSet
      End With
     End Sub))


  End Set

 End Property

#End Region

#Region "Ключевые поля"

 Public ReadOnly Property KeyFieldName() As String
  Get
   Return itv.KeyFieldName
  End Get
 End Property

 Public ReadOnly Property ParentFieldName() As String
  Get
   Return itv.ParentFieldName
  End Get
 End Property

#End Region

#Region "Rows and view handlers"

 ''' <summary>
 ''' The data row of the node with the given handle.
 ''' </summary>
 Public Function GetRow(rowHandle As Integer) As Object
  Return Tree.GetRow(rowHandle)
 End Function

 ''' <summary>
 ''' The row of the focused node, Nothing when no node is focused.
 ''' </summary>
 Public Function GetFocusedRow() As Object
  If Tree.View.FocusedRowHandle < 0 Then Return Nothing
  Return Tree.GetRow(Tree.View.FocusedRowHandle)
 End Function

 ''' <summary>
 ''' The number of nodes of the tree, collapsed and filtered ones included.
 ''' </summary>
 Public ReadOnly Property TotalRowCount As Integer
  Get
   Return Tree.View.TotalNodesCount
  End Get
 End Property

 Private Sub VIEW_NodeCheckStateChanged(sender As Object, e As DevExpress.Xpf.Grid.TreeList.TreeListNodeEventArgs)
  selectedRowsCount.Count = GetSelectedRowHandles().Count
  Tree.UpdateTotalSummary()
 End Sub

 Private Sub VIEW_FocusedRowHandleChanged(sender As Object, e As FocusedRowHandleChangedEventArgs)
  ShowOnStatusBar()
  FillDetail()
 End Sub

 ''' <summary>
 ''' The "SelectedSum" summaries add up the checked nodes that are visible.
 ''' </summary>
 Private Sub VIEW_TreeCustomSummary(sender As Object, e As TreeListCustomSummaryEventArgs)
  Dim item As TreeListSummaryItem = TryCast(e.SummaryItem, TreeListSummaryItem)
  If item Is Nothing OrElse Not Object.Equals(item.Tag, "SelectedSum") Then Exit Sub
  Select Case e.SummaryProcess
   Case DevExpress.Data.CustomSummaryProcess.Start
    e.TotalValue = 0D
   Case DevExpress.Data.CustomSummaryProcess.Calculate
    If e.Node.IsChecked.GetValueOrDefault() AndAlso Tree.IsRowVisible(e.Node.RowHandle) AndAlso e.FieldValue IsNot Nothing AndAlso Not IsDBNull(e.FieldValue) Then
     e.TotalValue = CDec(e.TotalValue) + CDec(e.FieldValue)
    End If
  End Select
 End Sub

 ''' <summary>
 ''' A right-click on a row focuses it and opens the tree's own context menu instead of the
 ''' standard one.
 ''' </summary>
 Private Sub VIEW_ShowGridMenu(sender As Object, e As GridMenuEventArgs)
  If e.MenuType = GridMenuType.RowCell Then
   Dim cellInfo As GridCellMenuInfo = CType(e.MenuInfo, GridCellMenuInfo)
   If cellInfo.Row IsNot Nothing Then Tree.View.FocusedRowHandle = cellInfo.Row.RowHandle.Value
   e.Handled = True
   TreeContextMenu_Opening(TreeContextMenu, New System.ComponentModel.CancelEventArgs())
   TreeContextMenu.ShowPopup(Tree)
  End If
 End Sub

 Private Sub VIEW_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
  If e.HitInfo.RowHandle >= 0 Then ExecuteDefaultFunction()
 End Sub

 Private Sub BarButtonHelp_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonHelp.ItemClick
  Try
   Settings.HostingEnvironment.ShowHelp(itv.HelpID)
  Catch ex As Exception
   Settings.HostingEnvironment.ErrorHandler(ex)
  End Try
 End Sub

 ''' <summary>
 ''' Escape in the details panel hands the focus back to the tree.
 ''' </summary>
 Private Sub DetailsPanel_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles DetailsPanel.PreviewKeyDown
  If e.Key = Key.Escape Then
   SetFocus()
   e.Handled = True
  End If
 End Sub

 ''' <summary>
 ''' Enter runs the default function on the focused node and Space checks or unchecks it.
 ''' </summary>
 Private Sub Tree_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Tree.PreviewKeyDown
  If Keyboard.Modifiers <> ModifierKeys.None OrElse Tree.View.FocusedRowHandle < 0 Then Exit Sub
  If e.Key = Key.Enter Then
   ExecuteDefaultFunction()
   e.Handled = True
  ElseIf e.Key = Key.Space AndAlso Tree.View.GetNodeByRowHandle(Tree.View.FocusedRowHandle) IsNot Nothing Then
   Dim node = Tree.View.GetNodeByRowHandle(Tree.View.FocusedRowHandle)
   node.IsChecked = Not node.IsChecked.GetValueOrDefault()
   e.Handled = True
  End If
 End Sub

 ''' <summary>
 ''' Closing the details panel only hides it, so it can be shown again.
 ''' </summary>
 Private Sub detailLayoutManager_DockItemClosing(sender As Object, e As DevExpress.Xpf.Docking.Base.ItemCancelEventArgs) Handles detailLayoutManager.DockItemClosing
  If e.Item Is DetailsPanel Then
   DetailsPanel.Visibility = Visibility.Collapsed
   chkReportDetail.IsChecked = False
   e.Cancel = True
  End If
 End Sub

#End Region

End Class
