' Extends a grid table view so a panel can drive it through IPanelView. A panel can toggle the
' auto-filter row and focus an editor in it, expand groups down to a level, read the deepest
' grouping and best-fit a column. When the filter popup opens, its list is cut down to values
' present in the currently visible data rows, which GetUniqueColumnValues collects. dvp and idv
' are plain stored references that this class doesn't read.
Imports System.ComponentModel
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports QuataVik.Core.ConnectionManagment
Imports System.Windows.Threading

Public Class MyTableView
	Inherits TableView
	Implements IPanelView
	Sub New()
		MyBase.New()
	End Sub

	Private _dvp As DataViewPanel
	Private _idv As IDataView
	Public Property dvp As DataViewPanel
		Get
			Return _dvp
		End Get
		Set(value As DataViewPanel)
			_dvp = value
		End Set
	End Property

	Public Property idv As IDataView
		Get
			Return _idv
		End Get
		Set(value As IDataView)
			_idv = value
		End Set
	End Property

	Public Property ShowFilterRow() As Boolean Implements IPanelView.ShowFilterRow
		Get
			Return ShowAutoFilterRow
		End Get
		Set(value As Boolean)
			ShowAutoFilterRow = value
			' When switched on, it picks a column to focus: the second visible column by default,
			' or the first visible column with SortIndex 0. With one visible column and none
			' sorted, column stays Nothing.
			If value Then
				Dim column As GridColumn = Nothing
				If VisibleColumns.Count > 1 Then column = CType(VisibleColumns.Item(1), GridColumn)
				For i = 0 To VisibleColumns.Count - 1
					If CType(VisibleColumns(i), GridColumn).SortIndex = 0 Then
						column = CType(VisibleColumns(i), GridColumn)
						Exit For
					End If
				Next
				' Queued on the dispatcher, so the row focus, current column and ShowEditor run
				' after this setter has returned rather than inside it.
				Dispatcher.BeginInvoke(CType(Sub()
												 Me.FocusedRowHandle = -999997
												 CType(Grid, GridControl).CurrentColumn = column
												 ShowEditor()
											 End Sub, Action))
			End If
		End Set
	End Property

	Public DesiredLevel As Integer = -1

	Public Sub ExpandGroups() Implements IPanelView.ExpandGroups
		Grid.ExpandAllGroups()
	End Sub

	''' <summary>
	''' Collapses everything, then for each depth i below Level expands every group row found at
	''' depth i, so Level 2 opens top groups and their subgroups. Level 0 or less leaves all groups
	''' collapsed. The expansions are batched between BeginDataUpdate and EndDataUpdate, and a
	''' refresh follows.
	''' </summary>
	Public Sub ExpandGroupLevel(ByVal Level As Integer) Implements IPanelView.ExpandGroupLevel
		Grid.CollapseAllGroups()
		Dim rowHandles As New List(Of Integer)
		CType(Grid, GridControl).BeginDataUpdate()
		For i As Integer = 0 To Level - 1
			For j As Integer = 0 To CType(Grid, GridControl).VisibleRowCount - 1
				Dim rl As Integer = Grid.GetRowLevelByVisibleIndex(j)
				Dim rowHandle As Integer = Grid.GetRowHandleByVisibleIndex(j)
				If Grid.GetRowLevelByRowHandle(rowHandle) = i And Grid.IsGroupRowHandle(rowHandle) Then
					rowHandles.Add(rowHandle)
				End If
			Next
			For Each handle In rowHandles
				Grid.ExpandGroupRow(handle)
			Next
		Next
		CType(Grid, GridControl).EndDataUpdate()
		CType(Grid, GridControl).RefreshData()
	End Sub

	Public Sub CollapseGroups() Implements IPanelView.CollapseGroups
		Grid.CollapseAllGroups()
	End Sub

	''' <summary>
	''' Returns the display values of a group row, or a one-element array of its single display
	''' value when the multi-value call gives Nothing.
	''' </summary>
	Public Function MyGetGroupRowDisplayText(ByVal rowHandle As Integer) As Object()
		Dim ret() As Object = GetGroupDisplayValues(rowHandle)
		If Not IsNothing(ret) Then Return ret Else Return {GetGroupDisplayValue(rowHandle)}
	End Function

	''' <summary>
	''' Same fallback as MyGetGroupRowDisplayText, applied to the group header captions.
	''' </summary>
	Public Function MyGetGroupRowCaptions(ByVal rowHandle As Integer) As String()
		Dim ret() As String = GetGroupRowHeadersCaptions(rowHandle)
		If Not IsNothing(ret) Then Return ret Else Return {GetGroupRowHeaderCaption(rowHandle)}
	End Function

	''' <summary>
	''' Returns 0 without grouping, otherwise the highest GroupLevel plus one, so columns grouped at
	''' levels 0 and 1 give 2.
	''' </summary>
	Public ReadOnly Property GroupingLevel As Integer Implements IPanelView.GroupingLevel
		Get
			If Grid.GroupCount = 0 Then Return 0
			Dim tres As Integer = 1
			For Each col As GridColumn In Grid.Columns
				If col.IsGrouped AndAlso col.GroupLevel + 1 > tres Then tres = col.GroupLevel + 1
			Next
			Return tres
		End Get
	End Property

	''' <summary>
	''' The EntryExists column keeps the default popup. Other columns are trimmed unless their
	''' display format is one of the four date formats checked. An already filtered column keeps the
	''' default list. Otherwise only items whose EditValue occurs in the visible rows stay, with an
	''' empty entry first when some cell is Nothing.
	''' </summary>
	Private Sub MyTableView_ShowFilterPopup(sender As Object, e As FilterPopupEventArgs) Handles Me.ShowFilterPopup
		If e.Column.Name = "EntryExists" Then Exit Sub
		CType(Grid, GridControl).ImplyNullLikeEmptyStringWhenFiltering = True
		Dim editSettings As BaseEditSettings = e.Column.EditSettings
		If editSettings Is Nothing OrElse (editSettings.DisplayFormat <> "{0:dd/MM/yy H:mm:ss}" AndAlso editSettings.DisplayFormat <> "{0:dd/MM/yyyy}" AndAlso editSettings.DisplayFormat <> "{0:dd/MM/yy}" AndAlso editSettings.DisplayFormat <> "{0:dd/MM/yy HH:mm}") Then
			Dim newItemsSource As New List(Of Object)()
			Dim uniqueValues As Dictionary(Of Object, Object) = GetUniqueColumnValues(e.Column)
			If e.Column.IsFiltered Then
				e.Handled = False
			Else
				' Expects ItemsSource to be a List(Of Object) holding CustomComboBoxItem entries,
				' since both casts throw otherwise.
				For Each item As CustomComboBoxItem In CType(e.ComboBoxEdit.ItemsSource, List(Of Object))
					If Not IsNothing(item.EditValue) AndAlso uniqueValues.ContainsKey(item.EditValue) Then
						newItemsSource.Add(item)
					End If
				Next
				If uniqueValues.ContainsKey("BlankValue") Then newItemsSource.Insert(0, "")
				e.ComboBoxEdit.ItemsSource = newItemsSource
				e.Handled = True
			End If
		End If
	End Sub

	''' <summary>
	''' Walks the visible rows and skips negative row handles, which the grid uses for group rows.
	''' Each distinct non-null cell value becomes a key mapped to itself, and any null cells add one
	''' "BlankValue" key.
	''' </summary>
	Private Function GetUniqueColumnValues(ByVal columnBase As ColumnBase) As Dictionary(Of Object, Object)
		Dim uniqueValues As New Dictionary(Of Object, Object)()
		Dim gv As GridControl = Grid
		For i As Integer = 0 To gv.VisibleRowCount - 1
			Dim rowHandle As Integer = gv.GetRowHandleByVisibleIndex(i)
			If rowHandle >= 0 Then
				Dim val As Object = CType(Grid, GridControl).GetCellValue(rowHandle, columnBase.Name)
				If Not IsNothing(val) AndAlso Not uniqueValues.ContainsKey(val) Then
					uniqueValues.Add(val, val)
				ElseIf IsNothing(val) AndAlso Not uniqueValues.ContainsKey("BlankValue") Then
					uniqueValues.Add("BlankValue", Nothing)
				End If
			End If
		Next
		Return uniqueValues
	End Function

	Public Function GetVisibleColumns() As IEnumerable(Of ColumnBase) Implements IPanelView.GetVisibleColumns
		Return VisibleColumns
	End Function

	Public Overloads Sub BestFitColumn(ByVal col As GridColumn) Implements IPanelView.BestFitColumn
		MyBase.BestFitColumn(col)
	End Sub
End Class
