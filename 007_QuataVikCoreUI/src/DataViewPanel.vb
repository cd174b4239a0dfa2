Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TreeList

Partial Public Class DataViewPanel
    Inherits DocumentPanel
    Implements INotifyPropertyChanged

    Private ReadOnly idv As IDataView


    Public WithEvents xTreeView As MyTreeView

    Public Property TransactionsControl As Control

    Public Overridable Sub OnMagneticCardReader(MCRData As String)
        idv.OnMagneticCardReader(MCRData)
    End Sub

    Public Overridable Sub OnScanner(ScannerData As String)

        idv.OnScanner(ScannerData)
    End Sub

    Public Property HeaderImage As ImageSource
        Set(ByVal value As ImageSource)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ImageSource"))
            SetValue(HeaderImageProperty, value)
        End Set
        Get
            ' When no image has been set on the panel itself, the data view's header image is
            ' returned instead.
            If IsNothing(CType(GetValue(HeaderImageProperty), ImageSource)) Then
                Return idv.HeaderImage
            End If
            Return CType(GetValue(HeaderImageProperty), ImageSource)
        End Get
    End Property


    Public Property SelectedFilter As Boolean
        Set(ByVal value As Boolean)
            SetValue(SelectedFilterProperty, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedFilter"))
        End Set
        Get
            If IsNothing(CBool(GetValue(SelectedFilterProperty))) Then
                Return False
            End If
            Return CBool(GetValue(SelectedFilterProperty))
        End Get
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Only the ListBox named "List" is handled; any other list leaves the event unhandled so
    ''' it keeps routing. The handler must be attached to a ListBox, because sender is cast to
    ''' one directly.
    ''' </summary>
    Private Shared Sub OnListGotFocus(sender As Object, e As RoutedEventArgs)
        Dim x As DependencyObject = DirectCast(e.OriginalSource, DependencyObject)
        If DirectCast(sender, ListBox).Name <> "List" Then
            e.Handled = False
            Exit Sub
        End If
        Dim item As ListBoxItem = TryCast(x, ListBoxItem)
        If Not IsNothing(item) Then
            ' Focusing a row selects it and moves focus into its first text box, so typing
            ' goes straight into that row.
            item.IsSelected = True
            Dim tb As TextBox = FindChildTextBox(item)
            If Not IsNothing(tb) Then
                tb.Focus()
                e.Handled = True
            End If
        ElseIf TypeOf x Is TextBox Then
            ' Shows the caret even when the text box is read-only, so the focused field can be
            ' seen.
            TryCast(x, TextBox).IsReadOnlyCaretVisible = True
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search in visual child order. Returns the first TextBox found, or Nothing
    ''' when the element has no children or no TextBox below it.
    ''' </summary>
    Private Shared Function FindChildTextBox(el As DependencyObject) As TextBox
        If VisualTreeHelper.GetChildrenCount(el) = 0 Then
            Return Nothing
        End If

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(el) - 1
            Try
                Dim child As DependencyObject = VisualTreeHelper.GetChild(el, i)
                If Not IsNothing(TryCast(child, TextBox)) Then
                    Return DirectCast(child, TextBox)
                Else
                    Dim tb As TextBox = FindChildTextBox(child)
                    If Not IsNothing(tb) Then
                        Return tb
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return Nothing

    End Function


#Region "Members used by the data views"
    Private mIsUnion As Boolean

    ''' <summary>
    ''' True while any column of the grid is sorted.
    ''' </summary>
    Public ReadOnly Property IsSorted As Boolean
        Get
            Return Grid.Columns.Any(Function(c) c.SortOrder <> DevExpress.Data.ColumnSortOrder.None)
        End Get
    End Property

    Public ReadOnly Property IsGrouped As Boolean
        Get
            Return Grid.GroupCount > 0
        End Get
    End Property

    Public ReadOnly Property Columns As GridColumnCollection
        Get
            Return Grid.Columns
        End Get
    End Property

    ''' <summary>
    ''' Set by a view whose rows are a union of several sources (for example per period); the
    ''' next refresh keeps it.
    ''' </summary>
    Public Property IsUnion As Boolean
        Get
            Return mIsUnion
        End Get
        Set(value As Boolean)
            mIsUnion = value
        End Set
    End Property

    ''' <summary>
    ''' Raised while the selection is changed by code, so the grid's selection events leave
    ''' SelectedRows alone.
    ''' </summary>
    Public Property SelectByKeyboard As Boolean
        Get
            Return _SelectByKeyboard
        End Get
        Set(value As Boolean)
            _SelectByKeyboard = value
        End Set
    End Property

    Public Property ShowFilterRow As Boolean
        Get
            Return xView.ShowAutoFilterRow
        End Get
        Set(value As Boolean)
            xView.ShowAutoFilterRow = value
        End Set
    End Property

    Public Property ShowGroupPanel As Boolean
        Get
            Return xView.ShowGroupPanel
        End Get
        Set(value As Boolean)
            xView.ShowGroupPanel = value
        End Set
    End Property

    ''' <summary>
    ''' A row was appended to the view's data: the counters on the status bar follow.
    ''' </summary>
    Public Sub RowAdded()
        ShowOnStatusBar()
    End Sub

    ''' <summary>
    ''' The row at listIndex was removed from the view's data: its selection goes and the
    ''' selected indexes above it move down by one.
    ''' </summary>
    Public Sub RowDeleted(ByVal listIndex As Integer)
        Dim shifted As New HashSet(Of Integer)
        For Each i As Integer In SelectedRows
            If i < listIndex Then
                shifted.Add(i)
            ElseIf i > listIndex Then
                shifted.Add(i - 1)
            End If
        Next
        SelectedRows = shifted
        ShowOnStatusBar()
    End Sub

    ''' <summary>
    ''' Unselects every row, in the grid and in SelectedRows.
    ''' </summary>
    Public Sub ClearSelection()
        SelectByKeyboard = True
        If Grid.View Is xTreeView Then
            xTreeView.UncheckAllNodes()
        Else
            Grid.UnselectAll()
        End If
        SelectedRows.Clear()
        SelectByKeyboard = False
        UpdateSelectedStatus()
    End Sub

    ''' <summary>
    ''' Focuses the first row whose drop-down value is the given one.
    ''' </summary>
    Public Sub FocusRowByValue(ByVal value As String)
        For i As Integer = 0 To idv.Data.Count - 1
            If idv.ValueMember(i) = value Then
                Grid.View.FocusedRowHandle = Grid.GetRowHandleByListIndex(i)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reloads the view's data. With ShowDialog the parameters dialog comes first, and a
    ''' cancelled dialog leaves the data as it is.
    ''' </summary>
    Public Sub Refresh(Optional ByVal ShowDialog As Boolean = True)
        If ShowDialog AndAlso idv.DialogSupported AndAlso Not idv.ShowDialog(True, True) Then Exit Sub
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        Try
            If inRefresh = "" Then inRefresh = "Refresh"
            ClearSelection()
            idv.BeforeLoadData(Me)
            If idv.LoadingIndication = LoadIndication.None Then
                idv.LoadData()
                idv.AfterLoadData(Me)
            Else
                idv.ShowProgressWindow(Me)
            End If
            SetCaption()
            BindData()
            UpdateStatusAndRecalculateSummaries()
            ShowTotalsPanel()
        Finally
            inRefresh = ""
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only the selected rows: the grid is filtered on the Selected column, or the filter
    ''' is taken off again when it is on.
    ''' </summary>
    Public Sub ReduceRows()
        SelectedFilter = Not bSelectedFilterMode
        SelectByKeyboard = True
        Grid.Columns("Selected").AutoFilterValue = If(SelectedFilter, "True", "")
        bSelectedFilterMode = SelectedFilter
        SelectByKeyboard = False
        ShowOnStatusBar()
    End Sub

    ''' <summary>
    ''' Shows the transactions control of the view in the bottom or the right panel, as
    ''' prizShowTotalsAtRight says, while transactions are on; otherwise both panels are hidden.
    ''' </summary>
    Public Sub ShowTotalsPanel()
        Dim target As LayoutPanel = If(prizShowTotalsAtRight, TotalsPanelRight, TotalsPanel)
        Dim other As LayoutPanel = If(prizShowTotalsAtRight, TotalsPanel, TotalsPanelRight)
        other.Visibility = Visibility.Collapsed
        If other.Content Is TransactionsControl Then other.Content = Nothing
        If ShowTransactionsMode AndAlso TransactionsControl IsNot Nothing Then
            If target.Content IsNot TransactionsControl Then target.Content = TransactionsControl
            target.Visibility = Visibility.Visible
            idv.ShowTransactions(prizShowTotalsAtRight)
        Else
            target.Visibility = Visibility.Collapsed
        End If
    End Sub
#End Region

#Region "Grid and view handlers"
    Private Sub Grid_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Grid.MouseDown
        If ShownGridMenu IsNot Nothing Then ShownGridMenu.ClosePopup()
    End Sub

    Private Sub Grid_GroupCountChanged(sender As Object, e As RoutedEventArgs) Handles Grid.GroupCountChanged
        SetBarStates()
        UpdateStatusAndRecalculateSummaries()
    End Sub

    ''' <summary>
    ''' Enter runs the view's default function on the focused row, as a double-click does.
    ''' </summary>
    Private Sub Grid_KeyDown(sender As Object, e As KeyEventArgs) Handles Grid.KeyDown
        If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso Grid.View.FocusedRowHandle >= 0 Then
            ExecuteDefaultFunction()
            e.Handled = True
        End If
    End Sub

    Private Sub xView_FocusedRowChanged(sender As Object, e As FocusedRowHandleChangedEventArgs) Handles xView.FocusedRowChanged
        CurrentRowhandle = xView.FocusedRowHandle
    End Sub

    ''' <summary>
    ''' The context menu opened with the mouse acts on the cell under it.
    ''' </summary>
    Private Sub xView_RowMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles Grid.ContextMenuOpening
        Dim hit As TableViewHitInfo = xView.CalcHitInfo(TryCast(e.OriginalSource, DependencyObject))
        If hit IsNot Nothing AndAlso hit.InRowCell Then
            SetCurrentCell(hit.RowHandle, hit.Column)
        End If
    End Sub

    ''' <summary>
    ''' The context menu opened from the keyboard acts on the focused cell.
    ''' </summary>
    Private Sub xView_CurrentCellMenuOpening()
        If Grid.View.FocusedRowHandle >= 0 AndAlso Grid.CurrentColumn IsNot Nothing Then
            SetCurrentCell(Grid.View.FocusedRowHandle, Grid.CurrentColumn)
        End If
        GridContextMenu.ShowPopup(Grid)
    End Sub

    Private Sub SetCurrentCell(ByVal rowHandle As Integer, ByVal column As ColumnBase)
        CurrentCellValue = Grid.GetCellValue(rowHandle, column.FieldName)
        CurrentCellDisplayText = Grid.GetCellDisplayText(rowHandle, column.FieldName)
        CurrentColumnName = column.Name
        CurrentRowhandle = rowHandle
        bInGrid = True
    End Sub

    ''' <summary>
    ''' The menu key and Shift+F10 open the context menu for the focused cell.
    ''' </summary>
    Private Sub xView_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Grid.PreviewKeyDown
        If e.Key = Key.Apps OrElse (e.Key = Key.F10 AndAlso Keyboard.Modifiers = ModifierKeys.Shift) Then
            xView_CurrentCellMenuOpening()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Selected comes from SelectedRows, IsLeaf is True for a flat list, and the dynamic columns
    ''' that PopulateColumns makes come from the row's IDynamicValue.
    ''' </summary>
    Private Sub Grid_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs) Handles Grid.CustomUnboundColumnData
        UnboundColumnData(e.Column.FieldName, e.ListSourceRowIndex, e, True)
    End Sub

    Private Sub xTreeView_CustomUnboundColumnData(sender As Object, e As TreeListUnboundColumnDataEventArgs) Handles xTreeView.CustomUnboundColumnData
        If e.Node.RowHandle < 0 Then Exit Sub
        UnboundColumnData(e.Column.FieldName, Grid.GetListIndexByRowHandle(e.Node.RowHandle), e, Not e.Node.HasChildren)
    End Sub

    Private Sub UnboundColumnData(ByVal fieldName As String, ByVal listIndex As Integer, ByVal e As ColumnDataEventArgsBase, ByVal isLeaf As Boolean)
        If listIndex < 0 Then Exit Sub
        Select Case fieldName
            Case "Selected"
                If e.IsGetData Then
                    e.Value = SelectedRows.Contains(listIndex)
                ElseIf CBool(e.Value) Then
                    SelectedRows.Add(listIndex)
                Else
                    SelectedRows.Remove(listIndex)
                End If
            Case "IsLeaf"
                If e.IsGetData Then e.Value = isLeaf
            Case Else
                Dim row As IDynamicValue = TryCast(idv.Data.Item(listIndex), IDynamicValue)
                If e.IsGetData AndAlso row IsNot Nothing Then e.Value = row.GetDynamicValue(fieldName)
        End Select
    End Sub
#End Region

End Class
