' A dialog for choosing which visible columns of the current view's grid to group by and which
' aggregates (sum, average, max, min) to compute for each. The constructor passes the hosting
' environment's current view panel and any saved SerializableGroupingInfo to ConstructUI.
' ConstructUI fills a list box of available columns and an editable grid of chosen columns, each
' backed by its own BindingList. Rows move between the two by drag and drop, double-click or the
' clear button. Each move adds a fresh GroupingColumn copy to the destination list and removes the
' original from the source, and name checks stop a column entering the list that already holds it.
' Callers read the result through GetSelectedColumns and ShowQTY.
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.DragDrop

Public Class DlgGroupByColumns
	Inherits DialogWindow

	Private _DataViewGrid As GridControl

	Private Property DataViewGrid As GridControl
		Get
			Return _DataViewGrid
		End Get
		Set(value As GridControl)
			_DataViewGrid = value
		End Set
	End Property

	''' <summary>
	''' Reads the dialog value stored under "ShowQTY", the key given to the checkbox that
	''' ConstructUI adds and initialises from the saved options.
	''' </summary>
	Public ReadOnly Property ShowQTY As Boolean
		Get
			Return CBool(Value("ShowQTY"))
		End Get
	End Property

	''' <summary>
	''' These two lists are assigned directly as the list box and grid ItemsSource, so Add and
	''' Remove on them update the controls through BindingList change notifications.
	''' </summary>
	Private AllColumns As BindingList(Of GroupingColumn)
	Private SelectedColumns As BindingList(Of GroupingColumn)
	Private LstMng As New DevExpress.Xpf.Grid.ListBoxDragDropManager
	Private GrdMng As New DevExpress.Xpf.Grid.GridDragDropManager
	Private InnerGrid As GridControl
	Private InnerList As DevExpress.Xpf.Editors.ListBoxEdit

	''' <summary>
	''' Prunes SelectedColumns in place, dropping every row with no option ticked, and returns
	''' Nothing rather than an empty list. Example: rows A (GroupBy), B (nothing), C (CalcSum). At
	''' i=0 A is kept and i becomes 1. B is removed, and C shifts down to index 1 and is kept. The
	''' result is [A, C]. The index only advances when a row is kept, because RemoveAt shifts later
	''' rows down.
	''' </summary>
	Public ReadOnly Property GetSelectedColumns As BindingList(Of GroupingColumn)
		Get
			If IsNothing(SelectedColumns) OrElse SelectedColumns.Count = 0 Then Return Nothing
			Dim i As Integer = 0
			Do While (i < SelectedColumns.Count)
				If Not SelectedColumns(i).UsedInGrouping Then
					SelectedColumns.RemoveAt(i)
				Else
					i += 1
				End If
			Loop
			Return SelectedColumns
		End Get
	End Property

	''' <summary>
	''' Saved ColumnsInfo becomes SelectedColumns itself, not a copy, so edits made in the grid
	''' change the caller's object.
	''' </summary>
	Private Overloads Sub ConstructUI(dvp As DataViewPanel,
									  Optional SelectedOptions As SerializableGroupingInfo = Nothing)
		' Local value shadows the ShowQTY property; it stays False when no saved options are
		' given.
		Dim ShowQTY As Boolean = False
		DataViewGrid = dvp.Grid
		AllColumns = New BindingList(Of GroupingColumn)
		SelectedColumns = New BindingList(Of GroupingColumn)
		If Not IsNothing(SelectedOptions) AndAlso Not IsNothing(SelectedOptions.ColumnsInfo) Then
			SelectedColumns = SelectedOptions.ColumnsInfo
			ShowQTY = SelectedOptions.ShowQty
		End If
		'Inizializzo le componenti grafiche
		Dim btnLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
		btnLayout.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
		AddTextBlock(btnLayout, QuataVik.Core.Resources.GrpDlgText, TextBlockImage.None)
		Dim Btn As System.Windows.Controls.Button = AddButton(btnLayout, "btnClear", "", QuataVik.Core.Resources.ClearWord, "", "", False, System.Windows.HorizontalAlignment.Right, 16, 16)
		Btn.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
		AddHandler Btn.Click, AddressOf ClearSelectedColumns
		Dim g As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")

		AddHandler Me.PreviewMouseLeftButtonDown, AddressOf ChangeViewEditorMode

		Title = QuataVik.Core.Resources.GroupByColumns

		Dim Ax As New DevExpress.Xpf.Editors.ListBoxEdit
		Ax.Name = "AllColumns" : Ax.DisplayMember = "Caption" : Ax.Width = 150

		g.Children.Add(Ax)
		LstMng.Attach(Ax)
		InnerList = Ax
		AddHandler LstMng.Drop, AddressOf AddColumnToLst
		AddHandler InnerList.MouseDoubleClick, AddressOf MoveListItem

		With LstMng
			.DragElementTemplate = DraggedRowTemplate()
			.AllowDrag = True
			.AllowDrop = True
		End With

		Dim AyControls As DocumentGridControl = AddGridControl(g, "Columns")
		InnerGrid = AyControls.Grid
		InnerGrid.Name = "Columns"

		GrdMng.Attach(InnerGrid)
		With GrdMng
			.DragElementTemplate = DraggedRowTemplate()
		End With
		AddHandler GrdMng.Drop, AddressOf AddColumnToGrd
		AddHandler InnerGrid.MouseDoubleClick, AddressOf MoveGridItem

		With AyControls.View
			' Starting mode; ChangeViewEditorMode switches it per clicked column.
			.EditorShowMode = EditorShowMode.MouseDownFocused
		End With

		With GrdMng
			.AllowDrag = True
			.AllowDrop = True
		End With

		AyControls.ShowButtons = False
		Dim Caption As DocumentGridColumn = AyControls.AddStringColumn("Caption", QuataVik.Core.Resources.Column, 50, True)
		With Caption
			.ReadOnly = True
			.AllowEditing = DevExpress.Utils.DefaultBoolean.False
			.Width = 100
		End With
		Dim GroupBy As DocumentGridColumn = AyControls.AddBooleanColumn("GroupBy", QuataVik.Core.Resources.GrpColGroupBy)
		With GroupBy
			.Width = 50
			.ReadOnly = False
			.AllowEditing = DevExpress.Utils.DefaultBoolean.True
			.FieldName = "GroupBy"
		End With
		Dim CalcSum As DocumentGridColumn = AyControls.AddBooleanColumn("CalcSum", QuataVik.Core.Resources.GrpColGroupSum)
		With CalcSum
			.Width = 50
			.ReadOnly = False
			.AllowEditing = DevExpress.Utils.DefaultBoolean.True
			.FieldName = "CalcSum"
			' Sum and average checkboxes are enabled by AllowSum, while max and min (lines below)
			' are enabled by EnableAggregates.
			.CellTemplate = AggrColTemplate(False, "CalcSum")

		End With
		Dim CalcAvg As DocumentGridColumn = AyControls.AddBooleanColumn("CalcAvg", QuataVik.Core.Resources.GrpColGroupAvg)
		With CalcAvg
			.Width = 50
			.ReadOnly = False
			.AllowEditing = DevExpress.Utils.DefaultBoolean.True
			.FieldName = "CalcAvg"
			.CellTemplate = AggrColTemplate(False, "CalcAvg")
		End With
		Dim CalcMax As DocumentGridColumn = AyControls.AddBooleanColumn("CalcMax", QuataVik.Core.Resources.GrpColGroupMax)
		With CalcMax
			.Width = 50
			.ReadOnly = False
			.AllowEditing = DevExpress.Utils.DefaultBoolean.True
			.FieldName = "CalcMax"
			.CellTemplate = AggrColTemplate(True, "CalcMax")

		End With
		Dim CalcMin As DocumentGridColumn = AyControls.AddBooleanColumn("CalcMin", QuataVik.Core.Resources.GrpColGroupMin)
		With CalcMin
			.ReadOnly = False
			.Width = 50
			.AllowEditing = DevExpress.Utils.DefaultBoolean.True
			.FieldName = "CalcMin"
			.CellTemplate = AggrColTemplate(True, "CalcMin")

		End With
		Dim BLshow As DevExpress.Xpf.Editors.BaseEdit = AddBooleanControl("ShowQTY", QuataVik.Core.Resources.GrpShowQty, False)
		BLshow.EditValue = ShowQTY

		MinHeight = 400
		' Caps the height at the host height minus 100, falling back to 400. Example: a 900 host
		' gives 800, while an 80 host gives 400.
		If Settings.HostingEnvironment().ActualHeight - 100 > 0 Then
			MaxHeight = Settings.HostingEnvironment().ActualHeight - 100
		Else
			MaxHeight = 400
		End If

		Dim TempCols As New BindingList(Of GroupingColumn)
		' Offers only visible columns that are not named "Selected" or "_GroupQuantity" and whose
		' AllowMoving is not explicitly False.
		For Each C As GridColumn In DataViewGrid.Columns
			If C.Visible AndAlso C.Name <> "Selected" AndAlso C.Name <> "_GroupQuantity" AndAlso C.AllowMoving <> DevExpress.Utils.DefaultBoolean.False Then
				Dim ColumnX As New GroupingColumn With {.Name = C.Name, .Caption = C.Header.ToString}
				' Defaults kept for Date and String columns: aggregates on, sum off. Boolean and
				' any other type turn both off, and only Integer and Decimal allow sum. Nullable
				' numeric types fall into the last branch.
				ColumnX.EnableAggregates = True
				ColumnX.AllowSum = False

				If C.FieldType Is GetType(Date) OrElse C.FieldType Is GetType(DateTime) OrElse
					C.FieldType Is GetType(Date?) OrElse C.FieldType Is GetType(DateTime?) Then
					ColumnX.TypeGroup = DataColumnType.Date
				ElseIf C.FieldType Is GetType(String) Then
					ColumnX.TypeGroup = DataColumnType.String
				ElseIf C.FieldType Is GetType(Boolean) Then
					ColumnX.TypeGroup = DataColumnType.Boolean
					ColumnX.AllowSum = False
					ColumnX.EnableAggregates = False
				ElseIf C.FieldType Is GetType(Integer) Then
					ColumnX.TypeGroup = DataColumnType.Integer
					ColumnX.AllowSum = True
				ElseIf C.FieldType Is GetType(Decimal) Then
					ColumnX.TypeGroup = DataColumnType.Decimal
					ColumnX.AllowSum = True
				Else
					ColumnX.TypeGroup = DataColumnType.Unknown
					ColumnX.AllowSum = False
					ColumnX.EnableAggregates = False
				End If

				TempCols.Add(ColumnX)
			End If
		Next

		' Reconciles saved choices with current columns by Name. It first drops saved rows whose
		' column no longer exists, then drops available columns already chosen. Matches are
		' collected into R first because removing from a BindingList while iterating it with For
		' Each throws.
		If Not IsNothing(SelectedColumns) Then
			Dim R As System.Collections.Generic.List(Of GroupingColumn) = New System.Collections.Generic.List(Of GroupingColumn)
			For Each _Row As GroupingColumn In SelectedColumns
				If Not RowBelongsToList(_Row, TempCols) Then R.Add(_Row)
			Next
			If R.Count > 0 Then
				For Each _Row As GroupingColumn In R
					SelectedColumns.Remove(_Row)
				Next
				R = Nothing
			End If
			R = New System.Collections.Generic.List(Of GroupingColumn)
			For Each _Row As GroupingColumn In TempCols
				If RowBelongsToList(_Row, SelectedColumns) Then R.Add(_Row)
			Next
			If R.Count > 0 Then
				For Each _Row As GroupingColumn In R
					TempCols.Remove(_Row)
				Next
				R = Nothing
			End If
		End If
		AllColumns = TempCols

		Ax.ItemsSource = AllColumns
		AyControls.ItemsSource = SelectedColumns

	End Sub

	Private Sub ClearSelectedColumns(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		' Each pass removes item 0 from SelectedColumns, so the count drops by one and the loop
		' ends when the grid is empty.
		Do While SelectedColumns.Count > 0
			MoveGridRowToList(SelectedColumns.Item(0))
		Loop
	End Sub

	''' <summary>
	''' Builds the drag preview. An outer ContentPresenter shows the manager's FirstDraggingObject,
	''' and an inner TextBlock renders that object's Caption.
	''' </summary>
	Private Function DraggedRowTemplate() As System.Windows.DataTemplate
		Dim ContentTemplate As New System.Windows.DataTemplate()
		Dim B As New System.Windows.Data.Binding
		B = New System.Windows.Data.Binding("Caption")
		Dim InnerElement As New System.Windows.FrameworkElementFactory(GetType(System.Windows.Controls.TextBlock))
		InnerElement.SetBinding(System.Windows.Controls.TextBlock.TextProperty, B)
		ContentTemplate.VisualTree = InnerElement

		Dim DataTemplate As New System.Windows.DataTemplate()
		B = New System.Windows.Data.Binding
		DataTemplate.DataType = GetType(GroupingColumn)
		B = New System.Windows.Data.Binding("FirstDraggingObject")
		B.Mode = System.Windows.Data.BindingMode.OneWay : B.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged
		Dim OuterElement As New System.Windows.FrameworkElementFactory(GetType(System.Windows.Controls.ContentPresenter))
		OuterElement.SetBinding(System.Windows.Controls.ContentPresenter.ContentProperty, B)
		OuterElement.SetValue(System.Windows.Controls.ContentPresenter.ContentTemplateProperty, ContentTemplate)
		DataTemplate.VisualTree = OuterElement
		Return DataTemplate
	End Function

	''' <summary>
	''' Builds a centered, two-state CheckEdit cell editor. Its IsEnabled is bound one-way to the
	''' row's EnableAggregates (OnlyGroup) or AllowSum, and its value is bound two-way to the named
	''' flag. Paths start at Data, the row object on the cell's data context.
	''' </summary>
	Private Function AggrColTemplate(OnlyGroup As Boolean, FieldName As String) As System.Windows.DataTemplate
		Dim DataTemplate As New System.Windows.DataTemplate()
		Dim B As New System.Windows.Data.Binding
		DataTemplate.DataType = GetType(GroupingColumn)
		If OnlyGroup Then
			B = New System.Windows.Data.Binding("Data.EnableAggregates")
		Else
			B = New System.Windows.Data.Binding("Data.AllowSum")
		End If
		B.Mode = System.Windows.Data.BindingMode.OneWay : B.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged
		Dim OuterElement As New System.Windows.FrameworkElementFactory(GetType(DevExpress.Xpf.Editors.CheckEdit))
		OuterElement.SetBinding(System.Windows.Controls.ContentPresenter.IsEnabledProperty, B)
		OuterElement.SetValue(DevExpress.Xpf.Editors.CheckEdit.IsThreeStateProperty, False)
		B = New System.Windows.Data.Binding("Data." + FieldName)
		B.Mode = System.Windows.Data.BindingMode.TwoWay
		OuterElement.SetBinding(DevExpress.Xpf.Editors.BaseEdit.EditValueProperty, B)
		OuterElement.SetValue(System.Windows.Controls.ContentPresenter.HorizontalAlignmentProperty, System.Windows.HorizontalAlignment.Center)
		OuterElement.SetValue(System.Windows.Controls.ContentPresenter.VerticalAlignmentProperty, System.Windows.VerticalAlignment.Center)
		'Name Should be exactly this value "PART_Editor"
		OuterElement.SetValue(System.Windows.Controls.ContentPresenter.NameProperty, "PART_Editor")
		DataTemplate.VisualTree = OuterElement
		Return DataTemplate
	End Function

	''' <summary>
	''' Copies each dragged row not already chosen into the grid and marks the drop handled so the
	''' drag manager does not also move it. With several rows, Handled ends up reflecting the last
	''' one.
	''' </summary>
	Private Sub AddColumnToGrd(ByVal sender As Object, ByVal e As GridDropEventArgs)
		For Each row As GroupingColumn In e.DraggedRows
			If Not RowBelongsToList(row, SelectedColumns) Then
				MoveListItemToGrid(row)
				' goal here isn't to let it not enter in GetSelectedColumns if not Check
				' but to let BindingList remove event of original Grid work correctly
				e.Handled = True
			Else
				e.Handled = False
			End If
		Next
	End Sub

	''' <summary>
	''' Mirror of AddColumnToGrd for drops onto the available-columns list box.
	''' </summary>
	Private Sub AddColumnToLst(ByVal sender As Object, ByVal e As ListBoxDropEventArgs)
		For Each row As GroupingColumn In e.DraggedRows
			If Not RowBelongsToList(row, AllColumns) Then
				MoveGridRowToList(row)
				e.Handled = True
			Else
				e.Handled = False
			End If
		Next
	End Sub

	Public Sub New(SelectedOptions As SerializableGroupingInfo)
		MyBase.New(Nothing)
		AddHandler Me.PreviewMouseLeftButtonDown, AddressOf ChangeViewEditorMode
		Title = QuataVik.Core.Resources.GroupByColumns
		ConstructUI(Settings.HostingEnvironment().CurrentViewPanel, SelectedOptions)
	End Sub

	''' <summary>
	''' Attached to the window's tunnelling preview event, so it runs before the grid handles the
	''' click. The read-only Caption column keeps MouseDownFocused, while the checkbox columns get
	''' MouseDown so one click toggles them. GrdMng.AssociatedObject is InnerGrid after ConstructUI
	''' attaches it.
	''' </summary>
	Private Sub ChangeViewEditorMode(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		Dim CurGrid As GridControl = CType(GrdMng.AssociatedObject, GridControl)
		If Not IsNothing(CurGrid.CurrentColumn) Then
			If CurGrid.CurrentColumn.Name = "Caption" Then
				CType(CType(CurGrid.View, DevExpress.Xpf.Grid.TableView), DevExpress.Xpf.Grid.DataViewBase).EditorShowMode = EditorShowMode.MouseDownFocused
			Else
				CType(CType(CurGrid.View, DevExpress.Xpf.Grid.TableView), DevExpress.Xpf.Grid.DataViewBase).EditorShowMode = EditorShowMode.MouseDown
			End If
		End If
	End Sub

	''' <summary>
	''' Linear search comparing only Name; other fields are ignored.
	''' </summary>
	Private Function RowBelongsToList(row As GroupingColumn, Columns As BindingList(Of GroupingColumn)) As Boolean
		For Each element As GroupingColumn In Columns
			If element.Name = row.Name Then Return True
		Next
		Return False
	End Function

	''' <summary>
	''' Double-click on the list box moves the selected column into the grid unless a row with that
	''' name is already there.
	''' </summary>
	Private Sub MoveListItem(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
		If Not IsNothing(InnerList.SelectedItem) Then
			Dim selrow As GroupingColumn = CType(InnerList.SelectedItem, GroupingColumn)
			If Not RowBelongsToList(selrow, SelectedColumns) Then
				MoveListItemToGrid(selrow)
				e.Handled = True
			Else
				e.Handled = False
			End If
		End If
	End Sub

	''' <summary>
	''' AllowSum is recomputed from the type rather than copied. A Decimal or Integer column arrives
	''' with CalcSum ticked and any other type with GroupBy ticked, so every new row passes
	''' UsedInGrouping. Average, min and max carry over from the list copy. The row is added before
	''' the original is removed from the list.
	''' </summary>
	Private Sub MoveListItemToGrid(row As GroupingColumn)
		Dim NewRow As New GroupingColumn
		With NewRow
			.Caption = row.Caption
			.Name = row.Name
			.TypeGroup = row.TypeGroup
			.AllowSum = .TypeGroup = DataColumnType.Decimal OrElse .TypeGroup = DataColumnType.Integer
			.EnableAggregates = row.EnableAggregates
			If .AllowSum Then
				.CalcSum = True : .GroupBy = False
			Else
				.GroupBy = True : .CalcSum = False
			End If
			.CalcAvg = row.CalcAvg
			.CalcMin = row.CalcMin
			.CalcMax = row.CalcMax

		End With
		SelectedColumns.Add(NewRow)
		AllColumns.Remove(row)
		InnerGrid.RefreshData()
		InnerList.UpdateLayout()
	End Sub

	''' <summary>
	''' Carries all five flags back to the list copy but not AllowSum, which stays False there until
	''' MoveListItemToGrid recomputes it. Moving the row to the grid again resets GroupBy and
	''' CalcSum.
	''' </summary>
	Private Sub MoveGridRowToList(row As GroupingColumn)
		Dim NewRow As New GroupingColumn
		With NewRow
			.Caption = row.Caption
			.Name = row.Name
			.TypeGroup = row.TypeGroup
			.GroupBy = row.GroupBy
			.CalcSum = row.CalcSum
			.CalcAvg = row.CalcAvg
			.CalcMin = row.CalcMin
			.CalcMax = row.CalcMax
			.EnableAggregates = row.EnableAggregates
		End With
		AllColumns.Add(NewRow)
		SelectedColumns.Remove(row)
	End Sub

	''' <summary>
	''' CurrentItem is Nothing when the grid has no rows, so the double-click does nothing then.
	''' </summary>
	Private Sub MoveGridItem(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
		Dim selrow As GroupingColumn = CType(InnerGrid.CurrentItem, GroupingColumn)
		If IsNothing(selrow) Then Return
		If Not RowBelongsToList(selrow, AllColumns) Then
			MoveGridRowToList(selrow)
			e.Handled = True
		Else
			e.Handled = False
		End If
	End Sub

End Class

Public Class GroupingColumn
	Public Property Name As String = ""
	Public Property GroupBy As Boolean = False
	Public Property CalcMax As Boolean = False
	Public Property CalcMin As Boolean = False
	Public Property CalcSum As Boolean = False
	Public Property CalcAvg As Boolean = False
	Public Property Caption As String
	Public Property TypeGroup As DataColumnType = DataColumnType.Unknown
	Public Property AllowSum As Boolean
	Public Property EnableAggregates As Boolean
	''' <summary>
	''' True when any of the five options is ticked; GetSelectedColumns removes rows for which this
	''' is False.
	''' </summary>
	Public ReadOnly Property UsedInGrouping As Boolean
		Get
			Return GroupBy OrElse CalcSum OrElse CalcAvg OrElse CalcMax OrElse CalcMin
		End Get
	End Property
End Class

''' <summary>
''' Saved dialog state passed to the constructor; ColumnsInfo is used directly as the grid's row
''' list.
''' </summary>
Public Class SerializableGroupingInfo
	Public Property ShowQty As Boolean
	Public Property ColumnsInfo As BindingList(Of GroupingColumn)
End Class
