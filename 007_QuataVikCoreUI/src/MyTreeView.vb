' Tree-list counterpart of MyTableView behind IPanelView, where grouping means node depth.
' GroupingLevel walks every node recursively to find the largest Level. ExpandGroupLevel collapses
' everything and then reopens nodes down to a depth. Focusing the filter row mirrors the table
' view but reaches the grid through Parent.
Imports DevExpress.Xpf.Grid
Imports System.Windows

Public Class MyTreeView
	Inherits TreeListView
	Implements IPanelView

	Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' Depth-first walk that raises the ByRef _maxLevel to the deepest Level at or below node.
	''' </summary>
	Public Sub CompareLevel(ByVal node As TreeListNode, ByRef _maxLevel As Integer)
		If node.Level > _maxLevel Then
			_maxLevel = node.Level
		End If
		For Each n As TreeListNode In node.Nodes
			CompareLevel(n, _maxLevel)
		Next
	End Sub

	Public ReadOnly Property GroupingLevel As Integer Implements IPanelView.GroupingLevel
		Get
			' Starting at 1 means an empty or flat tree still reports 1, unlike the table view's
			' 0.
			Dim _maxLevel As Integer = 1
			For Each Node As TreeListNode In Nodes
				If Node.Level > _maxLevel Then
					_maxLevel = Node.Level
				End If
				For Each n As TreeListNode In Node.Nodes
					CompareLevel(n, _maxLevel)
				Next
			Next
			Return _maxLevel
		End Get
	End Property

	Public Sub CollapseGroups() Implements IPanelView.CollapseGroups
		CollapseAllNodes()
	End Sub

	Public Sub ExpandGroups() Implements IPanelView.ExpandGroups
		ExpandAllNodes()
	End Sub

	''' <summary>
	''' Level becomes zero-based here. With Level 2 it becomes 1: root nodes at Level 0 and their
	''' children at Level 1 are expanded, while grandchildren at Level 2 are neither expanded nor
	''' visited.
	''' </summary>
	Public Sub ExpandGroupLevel(ByVal Level As Integer) Implements IPanelView.ExpandGroupLevel
		CollapseAllNodes()
		Level -= 1
		For Each Node As TreeListNode In Nodes
			If Node.Level <= Level Then Node.IsExpanded = True
			If Node.Level <= Level Then
				For Each n As TreeListNode In Node.Nodes
					InnerExpandNodes(n, Level)
				Next
			End If
		Next
	End Sub

	Private Sub InnerExpandNodes(node As TreeListNode, Level As Integer)
		' A limit of 0 means only root nodes open, so children are left alone.
		If Level = 0 Then Exit Sub
		If node.Level <= Level Then node.IsExpanded = True
		If node.Level <= Level Then
			For Each n As TreeListNode In node.Nodes
				InnerExpandNodes(n, Level)
			Next
		End If
	End Sub

	''' <summary>
	''' Chooses the column and defers the focus as MyTableView does, but takes the grid from Parent,
	''' which must be a GridControl for the cast to succeed.
	''' </summary>
	Public Property ShowFilterRow() As Boolean Implements IPanelView.ShowFilterRow
		Get
			Return ShowAutoFilterRow
		End Get
		Set(value As Boolean)
			ShowAutoFilterRow = value
			If value Then
				Dim column As GridColumn = Nothing
				If VisibleColumns.Count > 1 Then column = CType(VisibleColumns.Item(1), GridColumn)
				For i = 0 To VisibleColumns.Count - 1
					If CType(CType(VisibleColumns(i), GridColumn), ColumnBase).SortIndex = 0 Then
						column = CType(VisibleColumns(i), GridColumn)
						Exit For
					End If
				Next
				Dispatcher.BeginInvoke(CType(Sub()
												 Me.FocusedRowHandle = -999997
												 CType(Parent, GridControl).CurrentColumn = column
												 ShowEditor()
											 End Sub, Action))
			End If
		End Set
	End Property

	Public Function GetVisibleColumns() As IEnumerable(Of ColumnBase) Implements IPanelView.GetVisibleColumns
		Return Me.VisibleColumns
	End Function

	Overloads Sub BestFitColumn(col As GridColumn) Implements IPanelView.BestFitColumn
		MyBase.BestFitColumn(col)
	End Sub
End Class
