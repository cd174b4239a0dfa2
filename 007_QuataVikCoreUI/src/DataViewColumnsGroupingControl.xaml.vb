' A user control for choosing grouping columns for a data view. It offers up to two group levels
' of up to three columns each, as a grid of combo boxes built in code. Configure(columns) fills
' every box with the same item list, and idv must be set before it runs. Configure(GroupBy) and
' Reset load a selection, and GetGrouping reads it back as column names. The
' HandleSelectedIndexChanged flag keeps ColumnsSelectedIndexChanged from reacting while code
' changes selections, so it is cleared around every bulk update.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl

Partial Public Class DataViewColumnsGroupingControl : Inherits UserControl

    ''' <summary>
    ''' Combo item. ToString returns Caption, so the box shows the caption, while GetGrouping and
    ''' ColumnIndex work with Name.
    ''' </summary>
    Private Class ColumnDesc

        Public Property Name As String
        Public Property Caption As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function

    End Class

    Const MaxGroups As Integer = 2
    Const MaxColumnsPerGroup As Integer = 3
    ''' <summary>
    ''' Combo boxes indexed by (group level, position in group), two rows of three.
    ''' </summary>
    Dim CB_Columns(MaxGroups - 1, MaxColumnsPerGroup - 1) As ComboBoxEdit
    Dim Columns As List(Of ColumnDesc)
    Public Property idv As IDataView
    Dim HandleSelectedIndexChanged As Boolean

    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' The number of children already in lcOrderBy is captured before any groups are added.
        ' Each group is then inserted at Count minus that number. With 2 existing children, the
        ' first group goes to index 0 and the second to index 1, so the groups appear in order
        ' ahead of the existing children.
        Dim IndexOf_ButtonCleatAll As Integer = lcOrderBy.Children.Count

        For i = 0 To MaxGroups - 1
            Dim lg As New LayoutGroup
            lg.Orientation = Orientation.Vertical
            lg.Margin = New Thickness(-5, If(i = 0, 0, 5), -5, 0)
            lg.View = LayoutGroupView.GroupBox
            lg.Header = QuataVik.Core.Resources.GroupLevel & " " & (i + 1)

            For j = 0 To MaxColumnsPerGroup - 1
                Dim li As New LayoutItem
                If j = 0 Then
                    li.Label = QuataVik.Core.Resources.GroupBy1
                Else
                    li.Label = QuataVik.Core.Resources.GroupBy2
                End If
                lg.Children.Add(li)
                CB_Columns(i, j) = New ComboBoxEdit
                li.Content = CB_Columns(i, j)
                With CB_Columns(i, j)
                    .Name = "CB_Columns" & i & j
                    ' The tag "i j" is how ColumnsSelectedIndexChanged finds which cell changed.
                    .Tag = i & " " & j
                    .IsTextEditable = False
                    .InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.WaitForValidValue
                    AddHandler .SelectedIndexChanged, AddressOf ColumnsSelectedIndexChanged
                End With

            Next

            lcOrderBy.Children.Insert(lcOrderBy.Children.Count - IndexOf_ButtonCleatAll, lg)

        Next
        ButtonClearAll.Content = QuataVik.Core.Resources.ClearWord
        ButtonReset.Content = QuataVik.Core.Resources.Reset
        HandleSelectedIndexChanged = True

    End Sub

    ''' <summary>
    ''' Item order follows the columns argument, not PotentiallyColumns, and names with no matching
    ''' potential column are skipped. Entry 0 is always the placeholder with an empty name, so
    ''' SelectedIndex 0 means "no column". Enabled states are left unchanged here.
    ''' </summary>
    Public Sub Configure(columns As List(Of String))

        HandleSelectedIndexChanged = False

        Me.Columns = New List(Of ColumnDesc)
        Me.Columns.Add(New ColumnDesc With {.Name = "", .Caption = "(" & QuataVik.Core.Resources.NotSelected & ")"})
        For Each f In columns
            For Each c In idv.PotentiallyColumns
                If f = c.Name Then
                    Me.Columns.Add(New ColumnDesc With {.Name = c.Name, .Caption = c.Caption})
                End If
            Next
        Next

        For i = 0 To MaxGroups - 1
            For j = 0 To MaxColumnsPerGroup - 1
                CB_Columns(i, j).ItemsSource = Me.Columns
            Next
        Next

        HandleSelectedIndexChanged = True

        ButtonClearAll.IsEnabled = idv.AllowChangeGrouping
        ButtonReset.IsEnabled = idv.AllowChangeGrouping

    End Sub

    ''' <summary>
    ''' The current selection is saved by name before the item list is replaced, because the old
    ''' SelectedIndex values point into the old list. Columns missing from the new list are dropped
    ''' when the selection is reapplied.
    ''' </summary>
    Public Sub ReConfigure(columns As List(Of String))
        Dim gr = GetGrouping()
        Configure(columns)
        Configure(gr)
    End Sub

    ''' <summary>
    ''' Known names fill a row from the left, and unknown names are skipped. After that, only the
    ''' first empty box of each row is enabled, along with box 0 of the first unused row. For
    ''' example, [["A","B"]] sets (0,0)=A and (0,1)=B, enables (0,2) and (1,0), and disables (1,1)
    ''' and (1,2).
    ''' </summary>
    Public Sub Configure(GroupBy As List(Of List(Of String)))

        HandleSelectedIndexChanged = False

        Dim i = 0
        For Each group In GroupBy
            Dim j = 0
            For Each gr In group
                Dim index = ColumnIndex(gr)
                If index >= 0 Then
                    CB_Columns(i, j).SelectedIndex = index
                    CB_Columns(i, j).IsEnabled = idv.AllowChangeGrouping
                    j += 1
                End If
            Next
            For k = j To MaxColumnsPerGroup - 1
                CB_Columns(i, k).SelectedIndex = 0
                CB_Columns(i, k).IsEnabled = (j = k) AndAlso idv.AllowChangeGrouping
            Next
            i += 1
        Next
        For k = i To MaxGroups - 1
            For j = 0 To MaxColumnsPerGroup - 1
                CB_Columns(k, j).SelectedIndex = 0
                CB_Columns(k, j).IsEnabled = (k = i) AndAlso (j = 0) AndAlso idv.AllowChangeGrouping
            Next
        Next

        HandleSelectedIndexChanged = True

    End Sub

    ''' <summary>
    ''' Uses the same fill and enable logic as Configure(GroupBy), but takes its groups from
    ''' idv.Columns.GroupBy() and uses each item's Name.
    ''' </summary>
    Public Sub Reset()

        HandleSelectedIndexChanged = False

        Dim i = 0
        For Each group In idv.Columns.GroupBy()
            Dim j = 0
            For Each gr In group
                Dim index = ColumnIndex(gr.Name)
                If index >= 0 Then
                    CB_Columns(i, j).SelectedIndex = index
                    CB_Columns(i, j).IsEnabled = idv.AllowChangeGrouping
                    j += 1
                End If
            Next
            For k = j To MaxColumnsPerGroup - 1
                CB_Columns(i, k).SelectedIndex = 0
                CB_Columns(i, k).IsEnabled = (j = k) AndAlso idv.AllowChangeGrouping
            Next
            i += 1
        Next
        For k = i To MaxGroups - 1
            For j = 0 To MaxColumnsPerGroup - 1
                CB_Columns(k, j).SelectedIndex = 0
                CB_Columns(k, j).IsEnabled = (k = i) AndAlso (j = 0) AndAlso idv.AllowChangeGrouping
            Next
        Next

        HandleSelectedIndexChanged = True

    End Sub

    ''' <summary>
    ''' The placeholder and empty selections are ignored. A column already taken in an earlier row,
    ''' or earlier in the same row, is dropped, so each name appears at most once. Rows with nothing
    ''' left are omitted. For example, row 0 = A, A, none and row 1 = A, B gives [[A],[B]].
    ''' </summary>
    Public Function GetGrouping() As List(Of List(Of String))

        Dim GroupBy As New List(Of List(Of String))
        For i = 0 To MaxGroups - 1
            Dim ColumnsInGroup As New List(Of String)
            For j = 0 To MaxColumnsPerGroup - 1
                If CB_Columns(i, j).SelectedIndex > 0 Then
                    Dim name = Columns(CB_Columns(i, j).SelectedIndex).Name
                    Dim f As Boolean = False
                    For Each group In GroupBy
                        For Each c In group
                            If c = name Then
                                f = True
                                Exit For
                            End If
                        Next
                        If f Then Exit For
                    Next
                    If Not f Then
                        For Each c In ColumnsInGroup
                            If c = name Then
                                f = True
                                Exit For
                            End If
                        Next
                    End If
                    If Not f Then ColumnsInGroup.Add(name)
                End If
            Next
            If ColumnsInGroup.Count > 0 Then GroupBy.Add(ColumnsInGroup)
        Next
        Return GroupBy

    End Function

    Private Sub ButtonClearAll_Click(sender As Object, e As RoutedEventArgs) Handles ButtonClearAll.Click

        ' An empty grouping clears every box and leaves only (0,0) enabled, provided grouping
        ' changes are allowed.
        Configure(New List(Of List(Of String)))

    End Sub

    ''' <summary>
    ''' Linear search by Name; an empty name matches the placeholder at 0, and -1 means not in the
    ''' list.
    ''' </summary>
    Private Function ColumnIndex(name As String) As Integer

        For i = 0 To Columns.Count - 1
            If Columns(i).Name = name Then
                Return i
            End If
        Next
        Return -1

    End Function

    Private Sub ButtonReset_Click(sender As Object, e As RoutedEventArgs) Handles ButtonReset.Click

        Reset()

    End Sub

    Private Sub ColumnsSelectedIndexChanged(sender As Object, e As RoutedEventArgs)

        If HandleSelectedIndexChanged Then
            ' The tag set in the constructor is split back into the row and position of the box
            ' that changed.
            Dim s = CType(e.Source, ComboBoxEdit).Tag.ToString.Split(" "c)
            Dim Ig = CInt(s(0))
            Dim [Is] = CInt(s(1))
            ' The handler is switched off while it sets other boxes, so those changes don't
            ' re-enter it.
            HandleSelectedIndexChanged = False
            ' Choosing the placeholder clears and disables the later boxes in the same row. If it
            ' was the row's first box, every later row is also cleared and disabled, so no
            ' selection is left after a gap.
            If CB_Columns(Ig, [Is]).SelectedIndex = 0 Then
                CB_Columns(Ig, [Is]).IsEnabled = idv.AllowChangeGrouping
                For k = [Is] + 1 To MaxColumnsPerGroup - 1
                    CB_Columns(Ig, k).SelectedIndex = 0
                    CB_Columns(Ig, k).IsEnabled = False
                Next
                If [Is] = 0 Then
                    For i = Ig + 1 To MaxGroups - 1
                        For j = 0 To MaxColumnsPerGroup - 1
                            CB_Columns(i, j).SelectedIndex = 0
                            CB_Columns(i, j).IsEnabled = False
                        Next
                    Next
                End If
            Else
                ' Choosing a column unlocks the next box in the row and the first box of the next
                ' row. For example, picking in (0,0) enables (0,1) and (1,0).
                If [Is] < MaxColumnsPerGroup - 1 Then
                    If Not CB_Columns(Ig, [Is] + 1).IsEnabled Then CB_Columns(Ig, [Is] + 1).IsEnabled = idv.AllowChangeGrouping
                End If
                If Ig < MaxGroups - 1 Then
                    If Not CB_Columns(Ig + 1, 0).IsEnabled Then CB_Columns(Ig + 1, 0).IsEnabled = idv.AllowChangeGrouping
                End If
            End If
            HandleSelectedIndexChanged = True
        End If

    End Sub

End Class
