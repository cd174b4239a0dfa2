' A WPF control for choosing which columns a data view shows, in what order, and with what filter
' text. Configure builds two lists from idv and DVS: an ordered list of chosen columns and a tree
' of all potential columns, grouped by their Group value. Adding or removing a column does not
' delete tree nodes; it hides or reshows them, and the Groups dictionary finds a grouped leaf's
' parent node. Callers set idv (and optionally DVS), call Configure, and read the result back
' through Fill or GetColumns.
Imports System.Windows
Imports System.Windows.Controls

Public Class DataViewColumnsSelectionControl

    ''' <summary>
    ''' Must be set before Configure runs, since Configure reads its ViewList and PotentiallyColumns
    ''' without a null check.
    ''' </summary>
    Public Property idv As IDataView
    ''' <summary>
    ''' Optional saved settings: when present with columns, they give Configure its initial
    ''' selection and filter text; Reset clears them.
    ''' </summary>
    Public Property DVS As DataViewSettings

    ''' <summary>
    ''' Maps a group name to its tree node so AddColumn and RemoveColumn can reach the parent of a
    ''' grouped leaf; it is rebuilt on every Configure.
    ''' </summary>
    Private Groups As Dictionary(Of String, TVColumn)

    Public Event ColumnAdded()
    Public Event ColumnRemoved()
    Public Event ResetClick()

    ''' <summary>
    ''' Overwrites the given settings' column list with the names from the selected list, in the
    ''' order shown, and stores the trimmed filter text. It writes to the parameter, not to the DVS
    ''' property.
    ''' </summary>
    Public Sub Fill(DVS As DataViewSettings)

        DVS.Columns.Clear()
        For i = 0 To SelectedColumns.Items.Count - 1
            Dim lvi As LVColumn = DirectCast(SelectedColumns.Items(i), LVColumn)
            DVS.Columns.Add(lvi.Column.Name)
        Next
        DVS.FilterString = txtFilter.Text.Trim
    End Sub

    ''' <summary>
    ''' Returns the same ordered names as Fill, without touching any settings object.
    ''' </summary>
    Public Function GetColumns() As List(Of String)
        Dim lCol As New List(Of String)
        Dim lvi As LVColumn
        For i = 0 To SelectedColumns.Items.Count - 1
            lvi = DirectCast(SelectedColumns.Items(i), LVColumn)
            lCol.Add(lvi.Column.Name)
        Next
        Return lCol
    End Function

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        btAdd.Content = QuataVik.Core.Resources.NewAdd & " >"
        btRemove.Content = "< " & QuataVik.Core.Resources.Delete
        btMoveDown.Content = QuataVik.Core.Resources.Down
        btMoveUp.Content = QuataVik.Core.Resources.Up
        btReset.Content = QuataVik.Core.Resources.Reset
        lblFilter.Text = QuataVik.Core.Resources.FilterString
        TBAvailableColumns.Text = QuataVik.Core.Resources.AvailableColumns
        TBColumns.Text = QuataVik.Core.Resources.ShowColumns
        ' Created here so Configure can clear it on its first call.
        Me.Groups = New Dictionary(Of String, TVColumn)


    End Sub

    Public Sub Configure()
        SelectedColumns.Items.Clear()
        AvailableColumns.Items.Clear()
        Me.Groups.Clear()
        ' With no settings or an empty column list, the selection starts from the view's default
        ' list. Otherwise saved names are matched against PotentiallyColumns in saved order: a
        ' name with no match is skipped, and every column sharing a name is added.
        If DVS Is Nothing OrElse DVS.Columns.Count = 0 Then
            For Each dvColumn As DataViewColumn In idv.Columns.ViewList
                AddToSelectedColumns(dvColumn)
            Next
        Else
            For Each col In DVS.Columns
                For Each dvColumn As DataViewColumn In idv.PotentiallyColumns
                    If dvColumn.Name = col Then
                        AddToSelectedColumns(dvColumn)
                    End If
                Next
            Next
        End If

        If Not IsNothing(DVS) Then
            txtFilter.Text = DVS.FilterString
        End If


        Dim newV As TVColumn = Nothing

        ' Every potential column gets a leaf, including selected ones. Ungrouped leaves sit at the
        ' top level; a group node is created the first time its group is met, so group order
        ' follows first occurrence.
        For Each dvColumn As DataViewColumn In idv.PotentiallyColumns
            If String.IsNullOrWhiteSpace(dvColumn.Group) Then
                newV = New TVColumn With {.IsLeaf = True, .Header = dvColumn.Caption, .Column = dvColumn}
                AddHandler newV.MouseDoubleClick, AddressOf AvailableColumns_MouseDoubleClick
                AvailableColumns.Items.Add(newV)
            Else
                Dim g As TVColumn
                If Me.Groups.ContainsKey(dvColumn.Group) Then
                    g = Me.Groups.Item(dvColumn.Group)
                Else
                    g = New TVColumn With {.IsLeaf = False, .Header = dvColumn.Group, .IsExpanded = True}
                    AvailableColumns.Items.Add(g)
                    Me.Groups.Add(dvColumn.Group, g)
                End If
                newV = New TVColumn With {.IsLeaf = True, .Header = dvColumn.Caption, .Column = dvColumn}
                AddHandler newV.MouseDoubleClick, AddressOf AvailableColumns_MouseDoubleClick
                g.Items.Add(newV)
            End If
            ' Selected columns are collapsed rather than left out, so RemoveColumn can show the
            ' same node again. The match is by reference, not by name.
            If SelectedColumnsIndexOf(dvColumn) = -1 Then
                newV.Visibility = Visibility.Visible
            Else
                newV.Visibility = Visibility.Collapsed
            End If
        Next
        ' A group is hidden when none of its leaves are visible; for example, a group whose two
        ' columns are both selected is collapsed.
        For Each vg In Groups.Values
            Dim hasV As Boolean = False
            For Each v As TVColumn In vg.Items
                If v.Visibility = Visibility.Visible Then hasV = True : Exit For
            Next
            vg.Visibility = If(hasV, Visibility.Visible, Visibility.Collapsed)
        Next

        If SelectedColumns.Items.Count > 0 Then
            SelectedColumns.SelectedIndex = 0
        End If
        ' Selects the first visible top-level node, which may be a group node; RefreshButonsState
        ' then disables Add because it is not a leaf.
        For Each tv As TVColumn In AvailableColumns.Items
            If tv.Visibility = Visibility.Visible Then
                tv.IsSelected = True : Exit For
            End If

        Next

    End Sub

    ''' <summary>
    ''' System columns are shown in gray with a tooltip, and RemoveColumn refuses them. The new item
    ''' is returned so AddColumn can select it.
    ''' </summary>
    Private Function AddToSelectedColumns(col As DataViewColumn) As LVColumn
        Dim lvi As LVColumn
        If col.isSystem Then
            lvi = New LVColumn With {.Column = col}
            lvi.Content = New TextBlock With {.Text = col.Caption, .Foreground = System.Windows.Media.Brushes.Gray}
            lvi.ToolTip = String.Format(QuataVik.Core.Resources.VisibilityControlledBySystem, col.Caption)
        Else
            lvi = New LVColumn With {.Content = col.Caption, .Column = col}
        End If

        AddHandler lvi.MouseDoubleClick, AddressOf SelectedColumns_MouseDoubleClick
        SelectedColumns.Items.Add(lvi)
        Return lvi
    End Function

    ''' <summary>
    ''' Compares by reference and returns -1 when the column is not in the selected list.
    ''' </summary>
    Private Function SelectedColumnsIndexOf(col As DataViewColumn) As Integer
        SelectedColumnsIndexOf = -1
        For i = 0 To SelectedColumns.Items.Count - 1
            If DirectCast(SelectedColumns.Items(i), LVColumn).Column Is col Then
                SelectedColumnsIndexOf = i : Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Group nodes have IsLeaf False and no Column; leaves carry the column they stand for.
    ''' </summary>
    Private Class TVColumn
        Inherits TreeViewItem
        Public Column As DataViewColumn
        Public IsLeaf As Boolean
    End Class

    Private Class LVColumn
        Inherits ListViewItem
        Public Column As DataViewColumn
    End Class

    Private Sub AvailableColumns_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        AddColumn()
    End Sub

    Private Sub btAdd_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btAdd.Click
        AddColumn()
    End Sub

    Private Sub btRemove_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btRemove.Click
        RemoveColumn()
    End Sub

    Private Sub SelectedColumns_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        RemoveColumn()
    End Sub

    ''' <summary>
    ''' Only a visible leaf is moved. It is appended to the end of the selected list, hidden in the
    ''' tree, and the tree selection then moves to a neighbour within the same parent.
    ''' </summary>
    Private Sub AddColumn()
        If Not AvailableColumns.SelectedItem Is Nothing Then
            Dim tvi As TVColumn = DirectCast(AvailableColumns.SelectedItem, TVColumn)
            If tvi.IsLeaf AndAlso tvi.IsVisible Then
                Dim lvi As LVColumn = AddToSelectedColumns(tvi.Column)
                SelectedColumns.SelectedItem = lvi
                tvi.Visibility = Visibility.Collapsed
                If String.IsNullOrWhiteSpace(tvi.Column.Group) Then
                    SetSelected(AvailableColumns.Items, tvi)
                Else
                    SetSelected(Groups(tvi.Column.Group).Items, tvi)
                End If

            End If
        End If
        RefreshButonsState()
        RaiseEvent ColumnAdded()
    End Sub

    ''' <summary>
    ''' res is 0 before the hidden item is reached, 1 after it, and 2 once a later visible sibling
    ''' is selected. For siblings A visible, B the item, C hidden, D visible, D is selected. With no
    ''' later visible sibling, the last visible one before it is chosen. If there is neither, the
    ''' first visible top-level node is chosen.
    ''' </summary>
    Private Sub SetSelected(items As ItemCollection, item As TVColumn)
        Dim res As Short = 0
        Dim prev As TVColumn = Nothing
        For Each vc As TVColumn In items
            If res = 0 Then
                If vc Is item Then
                    res = 1
                Else
                    If vc.IsVisible Then prev = vc
                End If
            Else
                If vc.IsVisible Then
                    vc.IsSelected = True : res = 2 : Exit For
                End If
            End If
        Next
        If res <> 2 Then
            If Not prev Is Nothing Then
                prev.IsSelected = True
            Else
                For Each vc As TVColumn In Me.AvailableColumns.Items
                    If vc.IsVisible Then vc.IsSelected = True : Exit Sub
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' System columns stay selected. For a grouped column, the group is also made visible and
    ''' expanded, because Configure may have collapsed it when all its leaves were selected.
    ''' </summary>
    Private Sub RemoveColumn()
        If Not SelectedColumns.SelectedItem Is Nothing Then
            Dim lvi As LVColumn = DirectCast(SelectedColumns.SelectedItem, LVColumn)
            If lvi.Column.isSystem Then Exit Sub
            If String.IsNullOrWhiteSpace(lvi.Column.Group) Then
                For Each tvc As TVColumn In AvailableColumns.Items
                    If tvc.Column Is lvi.Column Then
                        tvc.Visibility = Visibility.Visible
                        tvc.IsSelected = True
                        Exit For
                    End If
                Next
            Else
                Groups(lvi.Column.Group).Visibility = Visibility.Visible
                Groups(lvi.Column.Group).IsExpanded = True
                For Each tvc As TVColumn In Groups(lvi.Column.Group).Items
                    If tvc.Column Is lvi.Column Then
                        tvc.Visibility = Visibility.Visible
                        tvc.IsSelected = True
                        Exit For
                    End If
                Next
            End If
            ' Keeps the selection at the same position. Removing index 2 of 5 selects the new
            ' index 2. Removing index 4 of 5 leaves 4 items, so index 3 is selected. Removing the
            ' only item sets -1 and clears the selection.
            Dim ind As Integer = SelectedColumns.SelectedIndex
            SelectedColumns.Items.Remove(lvi)
            If SelectedColumns.Items.Count > ind Then
                SelectedColumns.SelectedIndex = ind
            Else
                SelectedColumns.SelectedIndex = SelectedColumns.Items.Count - 1
            End If

        End If
        RefreshButonsState()
        RaiseEvent ColumnRemoved()
    End Sub

    ''' <summary>
    ''' Add is enabled only when a leaf is selected in the tree. Remove is enabled only for a
    ''' selected non-system column.
    ''' </summary>
    Private Sub RefreshButonsState()
        If AvailableColumns.SelectedItem IsNot Nothing Then
            Dim tvi As TVColumn = DirectCast(AvailableColumns.SelectedItem, TVColumn)
            btAdd.IsEnabled = tvi.IsLeaf
        Else
            btAdd.IsEnabled = False
        End If
        Dim cnt As Integer = SelectedColumns.Items.Count
        If cnt = 0 Then
            btRemove.IsEnabled = False
        Else
            Dim lvi As LVColumn = DirectCast(SelectedColumns.SelectedItem, LVColumn)
            If lvi Is Nothing Then
                btRemove.IsEnabled = False
            Else
                btRemove.IsEnabled = Not lvi.Column.isSystem
            End If
        End If
        ' With no selection the index is -1, so Move Down can be enabled; btMoveDown_Click guards
        ' against that index itself.
        btMoveUp.IsEnabled = SelectedColumns.SelectedIndex > 0
        btMoveDown.IsEnabled = SelectedColumns.SelectedIndex < cnt - 1
    End Sub

    Private Sub SelectedColumns_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles SelectedColumns.SelectionChanged
        RefreshButonsState()
    End Sub

    ''' <summary>
    ''' DVS is cleared before Configure runs. If that leaves it with no columns, Configure falls
    ''' back to the view's default column list.
    ''' </summary>
    Private Sub btReset_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btReset.Click
        If DVS IsNot Nothing Then DVS.Clear()
        Configure()
        RaiseEvent ResetClick()
    End Sub

    ''' <summary>
    ''' The item is removed and reinserted one slot earlier; for example, index 3 becomes index 2.
    ''' It is then selected again, because removing it dropped the selection.
    ''' </summary>
    Private Sub btMoveUp_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btMoveUp.Click
        Dim ind As Integer = SelectedColumns.SelectedIndex
        If ind > 0 Then
            Dim lvi As LVColumn = DirectCast(SelectedColumns.SelectedItem, LVColumn)
            SelectedColumns.Items.Remove(lvi)
            SelectedColumns.Items.Insert(ind - 1, lvi)
            SelectedColumns.SelectedItem = lvi
            SelectedColumns.ScrollIntoView(lvi)
        End If


    End Sub

    Private Sub btMoveDown_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btMoveDown.Click

        Dim ind As Integer = SelectedColumns.SelectedIndex
        ' ind >= 0 is checked because the Move Down button can be enabled while nothing is
        ' selected.
        If ind >= 0 AndAlso ind < SelectedColumns.Items.Count - 1 Then
            Dim lvi As LVColumn = DirectCast(SelectedColumns.SelectedItem, LVColumn)
            SelectedColumns.Items.Remove(lvi)
            SelectedColumns.Items.Insert(ind + 1, lvi)
            SelectedColumns.SelectedItem = lvi
            SelectedColumns.ScrollIntoView(lvi)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the Add button in step with the tree selection, including the selection changes made
    ''' by Configure and SetSelected.
    ''' </summary>
    Private Sub AvailableColumns_SelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles AvailableColumns.SelectedItemChanged
        RefreshButonsState()
    End Sub
End Class
