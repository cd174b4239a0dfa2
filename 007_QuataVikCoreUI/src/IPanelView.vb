''' <summary>
''' Lets callers steer how a grouped grid panel is displayed: group expansion in full or by level,
''' the filter row and column best-fit. It also reports the current grouping level and which columns
''' are visible.
''' </summary>
Public Interface IPanelView
#Region "Properties"
    Property ShowFilterRow As Boolean
#End Region

#Region "Functions"
    Sub ExpandGroups()
    Sub ExpandGroupLevel(level As Integer)
    Sub CollapseGroups()
    Function GetVisibleColumns() As IEnumerable(Of DevExpress.Xpf.Grid.ColumnBase)
    Sub BestFitColumn(col As DevExpress.Xpf.Grid.GridColumn)
#End Region

#Region "ReadOnly Properties"
    ReadOnly Property GroupingLevel As Integer
#End Region
End Interface
