' Builds an editor for a multi-level sort order with eight rows, each pairing a column picker with
' an ascending/descending picker, and adds them to an existing layout group ahead of its original
' children. Configure(columns) fills the column pickers from the data view's potential columns.
' Configure(sortOrder) or Reset then writes an order into the rows, and GetOrder reads one back.
' idv must be set before any of these run. While rows are set in code, the
' HandleSelectedIndexChanged flag is cleared so that only user picks enable or clear the rows that
' follow.
Imports QuataVik.Core.MetaData
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation

Public Class DataViewColumnsOrderControl
    Private Const RowCount As Integer = 8
    Private CB_Columns() As ComboBoxEdit
    Private CB_ColumnsOrder() As ComboBoxEdit
    Private Class ColumnDesc
        Public Property Name As String
        Public Property Caption As String
        Public Overrides Function ToString() As String
            Return Caption
        End Function

    End Class
    Private Columns As List(Of ColumnDesc)
    Public Property idv As IDataView
    ''' <summary>
    ''' While False, ColumnsSelectedIndexChanged ignores events, so code that sets several rows does
    ''' not trigger the per-row cascade.
    ''' </summary>
    Private HandleSelectedIndexChanged As Boolean

    Public Sub New()
        InitializeComponent()

        ' The count is taken before any insertion. Inserting at Count - ic keeps the ic original
        ' children last and puts rows 0..7 in order above them; with two original children, row 0
        ' goes in at index 0 and row 1 at index 1.
        Dim ic As Integer = lcOrderBy.Children.Count
        ReDim CB_Columns(0 To RowCount - 1)
        ReDim CB_ColumnsOrder(0 To RowCount - 1)

        For i As Integer = 0 To RowCount - 1
            Dim group As New LayoutGroup
            group.Orientation = System.Windows.Controls.Orientation.Horizontal
            group.View = LayoutGroupView.Group

            Dim item As New LayoutItem
            If i = 0 Then
                item.Label = QuataVik.Core.Resources.SortBy1
            Else
                item.Label = QuataVik.Core.Resources.SortBy2
            End If
            group.Children.Add(item)

            CB_Columns(i) = New ComboBoxEdit
            item.Content = CB_Columns(i)
            With CB_Columns(i)
                .Name = "CB_Columns" & CStr(i)
                ' The handler reads the row number from this Tag.
                .Tag = i
                .IsTextEditable = False
                .InvalidValueBehavior = InvalidValueBehavior.AllowLeaveEditor
                AddHandler .SelectedIndexChanged, AddressOf ColumnsSelectedIndexChanged
            End With
            item = New LayoutItem
            item.Width = 150
            group.Children.Add(item)

            CB_ColumnsOrder(i) = New ComboBoxEdit
            item.Content = CB_ColumnsOrder(i)
            With CB_ColumnsOrder(i)
                .Name = "CB_ColumnsOrder" & CStr(i)
                .Tag = i
                .Items.Add(QuataVik.Core.Resources.Ascending)
                .Items.Add(QuataVik.Core.Resources.Descending)
                ' Item 0 is Ascending and item 1 is Descending; GetOrder and the Configure methods
                ' rely on this order.
                .SelectedIndex = 0
                .IsTextEditable = False
            End With
            lcOrderBy.Children.Insert(lcOrderBy.Children.Count - ic, group)
        Next
        ButtonClearAll.Content = QuataVik.Core.Resources.ClearWord
        ButtonReset.Content = QuataVik.Core.Resources.Reset

        ' Set only after the rows are built, so the set-up in this constructor never runs the
        ' handler.
        HandleSelectedIndexChanged = True
    End Sub

    Public Sub Configure(columns As List(Of String))
        HandleSelectedIndexChanged = False

        Me.Columns = New List(Of ColumnDesc)
        ' Entry 0 is a placeholder with an empty Name. In every method, SelectedIndex 0 means the
        ' row sorts nothing.
        Me.Columns.Add(New ColumnDesc With {.Name = "", .Caption = "(" & QuataVik.Core.Resources.NotSelected & ")"})

        ' The requested names drive the outer loop, so the list follows the caller's order. Names
        ' that match no potential column are dropped, and a repeated name adds the column twice.
        For Each sc As String In columns
            For Each c As DataViewColumn In idv.PotentiallyColumns
                If sc = c.Name Then Me.Columns.Add(New ColumnDesc With {.Name = c.Name, .Caption = c.Caption})
            Next
        Next

        For i As Integer = 0 To RowCount - 1
            ' All eight pickers share the same list instance.
            CB_Columns(i).ItemsSource = Me.Columns
        Next
        HandleSelectedIndexChanged = True
        ButtonClearAll.IsEnabled = idv.AllowChangeSorting
        ButtonReset.IsEnabled = idv.AllowChangeSorting
    End Sub

    Public Sub ReConfigure(columns As List(Of String))
        ' The current order must be read before Configure(columns) replaces Columns, because
        ' GetOrder maps indices through the old list. Entries whose column is no longer offered
        ' are then skipped.
        Dim sortOrder As List(Of ColumnOrder) = GetOrder()
        Configure(columns)
        Configure(sortOrder)

    End Sub

    ''' <summary>
    ''' Rows are filled from the top, and unknown names are skipped so the filled rows stay
    ''' contiguous. For the order [A, X, B] with X unknown, rows 0 and 1 get A and B, and row 2 is
    ''' cleared.
    ''' </summary>
    Public Sub Configure(SortOrder As List(Of ColumnOrder))

        Dim index As Integer = 0
        HandleSelectedIndexChanged = False
        For Each ord In SortOrder
            Dim ic As Integer = ColumnIndex(ord.Name)
            If ic >= 0 Then
                CB_Columns(index).SelectedIndex = ic
                CB_ColumnsOrder(index).SelectedIndex = If(ord.Descending, 1, 0)
                CB_Columns(index).IsEnabled = idv.AllowChangeSorting
                CB_ColumnsOrder(index).IsEnabled = idv.AllowChangeSorting
                index += 1
            End If
        Next
        For i As Integer = index To RowCount - 1
            CB_Columns(i).SelectedIndex = 0
            CB_ColumnsOrder(i).SelectedIndex = 0
            ' Of the cleared rows, only the first one is left editable; the rest are disabled
            ' until a row above them is filled.
            CB_Columns(i).IsEnabled = If(index = i, idv.AllowChangeSorting, False)
            CB_ColumnsOrder(i).IsEnabled = If(index = i, idv.AllowChangeSorting, False)
        Next
        HandleSelectedIndexChanged = True

    End Sub

    Private Sub ButtonReset_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonReset.Click
        Me.Reset()
    End Sub

    ''' <summary>
    ''' Works the same as Configure(SortOrder), but takes the order currently applied to the data
    ''' view's columns.
    ''' </summary>
    Public Sub Reset()
        Dim index As Integer = 0
        HandleSelectedIndexChanged = False
        For Each dvc As DataViewColumnSorting In idv.Columns.SortOrder
            Dim ic As Integer = ColumnIndex(dvc.Column.Name)
            If ic >= 0 Then
                CB_Columns(index).SelectedIndex = ic
                CB_ColumnsOrder(index).SelectedIndex = If(dvc.Descending, 1, 0)
                CB_Columns(index).IsEnabled = idv.AllowChangeSorting
                CB_ColumnsOrder(index).IsEnabled = idv.AllowChangeSorting
                index += 1
            End If
        Next
        For i As Integer = index To RowCount - 1
            CB_Columns(i).SelectedIndex = 0
            CB_ColumnsOrder(i).SelectedIndex = 0
            CB_Columns(i).IsEnabled = If(index = i, idv.AllowChangeSorting, False)
            CB_ColumnsOrder(i).IsEnabled = If(index = i, idv.AllowChangeSorting, False)
        Next
        HandleSelectedIndexChanged = True
    End Sub
    ''' <summary>
    ''' Возвращает список сортировки колонок 
    ''' </summary>
    Public Function GetOrder() As List(Of ColumnOrder)
        ' Rows are read top-down and placeholder rows are skipped. A column chosen again in a
        ' later row is dropped, and the first row's direction is kept. For the rows A asc, B desc,
        ' A desc, the result is [A asc, B desc].
        GetOrder = New List(Of ColumnOrder)
        For i As Integer = 0 To RowCount - 1
            If CB_Columns(i).SelectedIndex > 0 Then
                Dim name As String = Columns(CB_Columns(i).SelectedIndex).Name
                Dim found As Boolean = False
                For Each ord In GetOrder
                    If ord.Name = name Then found = True : Exit For
                Next
                If Not found Then
                    Dim co As New ColumnOrder
                    co.Name = name
                    co.Descending = CB_ColumnsOrder(i).SelectedIndex = 1
                    GetOrder.Add(co)
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Linear search by Name that returns -1 when there is no match. An empty name matches the
    ''' placeholder at index 0.
    ''' </summary>
    Private Function ColumnIndex(name As String) As Integer
        For i As Integer = 0 To Columns.Count - 1
            If Columns(i).Name = name Then Return i
        Next
        Return -1
    End Function

    Private Sub ButtonClearAll_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonClearAll.Click
        ' An empty order resets every row, leaving only row 0 editable.
        Configure(New List(Of ColumnOrder))
    End Sub

    Private Sub ColumnsSelectedIndexChanged(sender As Object, e As System.Windows.RoutedEventArgs)
        If HandleSelectedIndexChanged Then
            Dim index As Integer = CType(CType(e.Source, ComboBoxEdit).Tag, Integer)
            ' Cleared so that resetting the rows below does not re-enter this handler.
            HandleSelectedIndexChanged = False
            ' Choosing the placeholder clears and disables every row below, so no sort level
            ' follows an empty one.
            If CB_Columns(index).SelectedIndex = 0 Then
                CB_Columns(index).IsEnabled = idv.AllowChangeSorting
                CB_ColumnsOrder(index).IsEnabled = idv.AllowChangeSorting
                For i As Integer = index + 1 To RowCount - 1
                    CB_Columns(i).SelectedIndex = 0
                    CB_ColumnsOrder(i).SelectedIndex = 0
                    CB_Columns(i).IsEnabled = False
                    CB_ColumnsOrder(i).IsEnabled = False
                Next
            Else
                ' Choosing a column opens the next row for editing. The last row has no next row.
                If index < RowCount - 1 Then
                    If Not CB_Columns(index + 1).IsEnabled Then
                        CB_Columns(index + 1).IsEnabled = idv.AllowChangeSorting
                        CB_ColumnsOrder(index + 1).IsEnabled = idv.AllowChangeSorting
                    End If
                End If
            End If
            HandleSelectedIndexChanged = True
        End If

    End Sub

End Class
