' Shows a modal pick list over the rows of a ModalBrowser's data view and reports the picked row
' back to the caller. The list is a flat DevExpress table or, for tree data, a self-referencing
' tree list. The constructor builds the layout, columns and conditional formats and loads the
' data; in multi-select mode it also keeps one Boolean flag per data row, which the unbound
' Selected column reads and writes. On first activation the window applies the preselected rows
' and scrolls to the row that best matches LookUpValue. After that, keyboard, double-click and
' button handlers toggle flags or confirm through ProcessEnter, which fills SelectedRowIndex or
' SelectedRowsIndexes and calls ClosedDelegate; window size and column widths are saved to the
' current user's registry on closing and reapplied on load.
Option Explicit On

Imports QuataVik.Core
Imports DevExpress.Xpf.Grid.TreeList
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports Microsoft.Win32

Public Class ModalBrowserWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    Public Delegate Sub ModalBrowserClosedDelegate()
    Public Delegate Sub ModalBrowserRowChangedDelegate(VisibleRowNumber As Integer, TotalVisibleRows As Integer)

    ''' <summary>
    ''' In multi-select mode this list carries two things. Before the first activation it holds the
    ''' caller's preselected list indexes, which DXWindow_Activated iterates, so it must be assigned
    ''' by then. After ProcessEnter it holds the indexes of the confirmed rows in list order.
    ''' </summary>
    Public Property SelectedRowsIndexes As List(Of Integer)

    ''' <summary>
    ''' Invoked by RaiseClosed on confirm, on Escape and on Cancel; besides DialogResult it is the
    ''' only close notification the window gives.
    ''' </summary>
    Public Property ClosedDelegate As ModalBrowserClosedDelegate

    Protected mb As ModalBrowser
    ''' <summary>
    ''' One flag per row of mb.DataView.Data, indexed by list source index rather than visible
    ''' position, so flags stay attached to their rows through sorting and filtering.
    ''' </summary>
    Protected SelectedRows As List(Of Boolean)
    ''' <summary>
    ''' True until the first Activated event, so preselection and lookup scrolling happen once even
    ''' though the window can be activated many times.
    ''' </summary>
    Protected firstActivateCall As Boolean

    Protected mSelectedRowIndex As Integer
    Protected mLookUpValue As String
    Protected mMultiSelect As Boolean
    ''' <summary>
    ''' List index of the single preselected row when exactly one was supplied, used by ProcessEnter
    ''' to keep that row out of its fallback; -1 means none.
    ''' </summary>
    Protected OnlyOneSelectedRowIndex As Integer = -1

    ''' <summary>
    ''' Cleared by LoadRegistrySettings when a stored column width is applied, so DXWindow_Activated
    ''' stops replacing saved widths with BestFitColumns.
    ''' </summary>
    Protected UseBestFits As Boolean

    Protected WithEvents TreeView As MyTreeView

    Protected WithEvents OkButton As Button
    Protected WithEvents CancelButton As Button
    Protected WithEvents txtStatus As TextBlock

    Protected WithEvents Grid As DevExpress.Xpf.Grid.GridControl
    Protected WithEvents View As TableView

    Protected ButtonsPanel As System.Windows.Controls.Grid

    ''' <summary>
    ''' Owner falls back to Settings.HostingEnvironment when Nothing is passed. The MultiSelect
    ''' argument drives keyboard and confirm behaviour. The Selected column, the SelectedRows list
    ''' and the visible OK/Cancel buttons follow mb.MultiSelect instead.
    ''' </summary>
    Public Sub New(ByVal mb As ModalBrowser, ByVal MultiSelect As Boolean, ByVal Owner As Window, Optional ModeSearchPanel As Boolean = False)

        Title = "ModalBrowser"
        Height = 257
        Width = 393
        WindowStyle = WindowStyle.SingleBorderWindow
        ShowIcon = False
        SizeToContent = SizeToContent.Manual
        WindowState = WindowState.Normal

        ' LastChildFill makes the grid, added after the bottom-docked button panel, take all
        ' remaining space.
        Dim docPanel As New DockPanel()
        docPanel.LastChildFill = True
        Content = docPanel

        ButtonsPanel = New System.Windows.Controls.Grid()
        ButtonsPanel.Name = "ButtonsPanel"
        docPanel.Children.Add(ButtonsPanel)
        DockPanel.SetDock(ButtonsPanel, Dock.Bottom)

        ' Star, auto, auto, star: the status text sits in the left star column, and the two
        ' buttons stay centred between the two equal star columns.
        Dim cd1 As New ColumnDefinition()
        cd1.Width = New GridLength(1, GridUnitType.Star)
        Dim cd2 As New ColumnDefinition()
        cd2.Width = New GridLength(1, GridUnitType.Auto)
        Dim cd3 As New ColumnDefinition()
        cd3.Width = New GridLength(1, GridUnitType.Auto)
        Dim cd4 As New ColumnDefinition()
        cd4.Width = New GridLength(1, GridUnitType.Star)
        ButtonsPanel.ColumnDefinitions.Add(cd1)
        ButtonsPanel.ColumnDefinitions.Add(cd2)
        ButtonsPanel.ColumnDefinitions.Add(cd3)
        ButtonsPanel.ColumnDefinitions.Add(cd4)
        Dim rd As New RowDefinition()
        rd.Height = New GridLength(1, GridUnitType.Auto)
        ButtonsPanel.RowDefinitions.Add(rd)

        txtStatus = New TextBlock()
        With txtStatus
            .Name = "txtStatus"
            .Margin = New Thickness(5, 5, 5, 5)
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Center
            .MinWidth = 150
            .UseLayoutRounding = True
            .Text = ""
        End With
        System.Windows.Controls.Grid.SetRow(txtStatus, 0)
        System.Windows.Controls.Grid.SetColumn(txtStatus, 0)
        ButtonsPanel.Children.Add(txtStatus)


        OkButton = New Button()
        With OkButton
            .Name = "OkButton"
            .Margin = New Thickness(15, 5, 15, 5)
            .HorizontalContentAlignment = HorizontalAlignment.Center
            .MinWidth = 100
            .TabIndex = 2
            ' IsDefault and IsCancel let Enter and Escape reach the buttons when the grid has not
            ' already handled the key in View_PreviewKeyDown.
            .IsDefault = True
            .UseLayoutRounding = True
            .Content = "OK"
        End With
        System.Windows.Controls.Grid.SetRow(OkButton, 0)
        System.Windows.Controls.Grid.SetColumn(OkButton, 1)
        ButtonsPanel.Children.Add(OkButton)

        CancelButton = New Button()
        With CancelButton
            .Name = "CancelButton"
            .Margin = New Thickness(15, 5, 15, 5)
            .HorizontalContentAlignment = HorizontalAlignment.Center
            .MinWidth = 100
            .TabIndex = 3
            .IsCancel = True
            .UseLayoutRounding = True
            .Content = "Cancel"
        End With
        System.Windows.Controls.Grid.SetRow(CancelButton, 0)
        System.Windows.Controls.Grid.SetColumn(CancelButton, 2)
        ButtonsPanel.Children.Add(CancelButton)


        Me.Grid = New GridControl() With {.ShowBorder = False, .TabIndex = 1, .Name = "Grid"}
        Me.View = New TableView With {.VerticalScrollbarVisibility = ScrollBarVisibility.Auto, .Name = "View", .SearchPanelPosition = SearchPanelPosition.OverGroupPanel}

        Me.Grid.View = Me.View
        docPanel.Children.Add(Grid)

        Me.mb = mb
        If Owner Is Nothing Then
            Me.Owner = Settings.HostingEnvironment
        Else
            Me.Owner = Owner
        End If
        Me.firstActivateCall = True
        mSelectedRowIndex = -1
        mLookUpValue = ""
        mMultiSelect = MultiSelect
        SelectedRowsIndexes = Nothing

        ' The search panel opens with the browser's SearchString already applied.
        If ModeSearchPanel Then
            Me.View.SearchString = mb.SearchString
            Me.View.ShowSearchPanel(True)
        End If

        Grid.AutoGenerateColumns = AutoGenerateColumnsMode.None
        Grid.ClipboardCopyMode = ClipboardCopyMode.ExcludeHeader

        Me.Title = mb.Caption
        View.IsRowCellMenuEnabled = True
        View.Grid.SelectionMode = MultiSelectMode.None
        View.NavigationStyle = GridViewNavigationStyle.Row
        View.AllowConditionalFormattingMenu = True
        View.ShowFocusedRectangle = True
        View.ShowAutoFilterRow = True
        View.ShowGroupPanel = False
        View.ShowGroupedColumns = True
        View.BestFitMaxRowCount = 50
        UseBestFits = True

        With Me.View
            .ShowIndicator = False
            .AllowGrouping = False
        End With


        View.AutoFilterRowCellStyle = Me.FindResource(New ComponentResourceKey(GetType(ModalBrowserWindow), "AutoFilterRowCellStyle2"))

        ' Tree data replaces the table view with a MyTreeView that builds the hierarchy from
        ' KeyFieldName and ParentFieldName on the same row list; ExpandNodesOnFiltering keeps
        ' matching child rows visible while a filter is active.
        If mb.IsTree Then
            Me.TreeView = New MyTreeView
            Me.TreeView.ExpandNodesOnFiltering = True
            With Me.TreeView
                .ShowCheckboxes = False
                .ShowColumnHeaders = True
                .IsRowCellMenuEnabled = True
                .ShowAutoFilterRow = True
                .AllowRecursiveNodeChecking = False
                .AllowIndeterminateCheckState = False
                .UseLightweightTemplates = UseLightweightTemplates.None
                .AllowConditionalFormattingMenu = True
                .AllowColumnFiltering = True
                .AllowColumnMoving = True
                .AllowSorting = True
                .ScrollingMode = ScrollingMode.Standard
                .VerticalScrollbarVisibility = ScrollBarVisibility.Auto
                .NavigationStyle = GridViewNavigationStyle.Row
                .AllowMoveColumnToDropArea = False
                .IsTotalSummaryMenuEnabled = False
                .ShowTotalSummary = False
                .TreeDerivationMode = TreeDerivationMode.Selfreference
                .KeyFieldName = mb.KeyFieldName
                .ParentFieldName = mb.ParentFieldName
                .SearchPanelHorizontalAlignment = HorizontalAlignment.Left
            End With
            Grid.View = Me.TreeView
        End If

        ' The hidden IsLeaf column is always added. In tree mode tree_CustomUnboundColumnData
        ' fills it either from the field named by IdvIsLeafFieldName or from whether the node has
        ' children.
        Dim c As GridColumn = New MyGridColumn()
        c.Name = "IsLeaf"
        c.Width = 22
        c.Header = ""
        c.FieldName = mb.IdvIsLeafFieldName
        c.ReadOnly = True
        c.UnboundType = DevExpress.Data.UnboundColumnType.Boolean
        Grid.Columns.Add(c)
        c.Visible = False
        c.ShowInColumnChooser = False


        ' The Selected checkbox column is pinned left and holds no stored data; its values come
        ' from SelectedRows through the unbound-data handlers, and tree mode gives it its own cell
        ' template.
        If mb.MultiSelect Then
            c = New GridColumn()
            c.Name = "Selected"
            c.Width = 21
            c.Header = ""
            c.FieldName = "Selected"
            c.UnboundType = DevExpress.Data.UnboundColumnType.Boolean
            c.AllowSorting = DevExpress.Utils.DefaultBoolean.False
            c.AllowGrouping = DevExpress.Utils.DefaultBoolean.False
            c.AllowResizing = DevExpress.Utils.DefaultBoolean.False
            c.FilterPopupMode = FilterPopupMode.List
            c.Fixed = FixedStyle.Left
            c.ColumnChooserHeaderCaption = QuataVik.Core.Resources.RowSelection
            If mb.IsTree Then
                c.CellTemplate = FindResource(New ComponentResourceKey(GetType(ModalBrowserWindow), "GridCelltemplate"))
            End If
            Grid.Columns.Add(c)
        End If


        For Each column As DataViewColumn In mb.DataView.Columns.ViewList
            Grid.Columns.Add(Mapper.Convert(column, AddressOf mb.DataView.GetColumnType))
        Next


        If mb.DataView.ConditionalFormattingList IsNot Nothing Then

            ' Conditions go to whichever view is active, because the tree view and the table view
            ' each keep their own FormatConditions collection.
            For Each fc In modConditionalFormatting.ConvertConditions(mb.DataView.ConditionalFormattingList)
                If mb.IsTree Then
                    TreeView.FormatConditions.Add(fc)

                Else
                    View.FormatConditions.Add(fc)
                End If
            Next
        End If

        ' The grid is handed to the data view both before and after LoadData, so the data view can
        ' adjust the grid around the moment the rows are loaded.
        mb.DataView.BeforeLoadData(Grid)
        mb.DataView.LoadData()
        mb.DataView.AfterLoadData(Grid)


        If mb.MultiSelect Then
            ' The constructor argument is only a capacity, so the list starts empty.
            ' ClearSelection then appends one False per data row, which makes the count equal
            ' Data.Count before the grid is bound.
            SelectedRows = New List(Of Boolean)(mb.DataView.Data.Count)
            ClearSelection()
            OkButton.Content = QuataVik.Core.Resources.Ok
            CancelButton.Content = QuataVik.Core.Resources.Cancel
        Else
            ' Without multi-select the buttons are hidden: a row is confirmed by Enter or a double
            ' click, and Escape cancels.
            OkButton.Visibility = Windows.Visibility.Collapsed
            CancelButton.Visibility = Windows.Visibility.Collapsed
        End If

        ' Bound after SelectedRows is filled, so when the grid asks for Selected values the list
        ' already has an entry for every row.
        Grid.ItemsSource = Me.mb.DataView.Data
        Settings.SetFonts(Me)
    End Sub

    Public ReadOnly Property MultiSelect As Boolean
        Get
            Return mMultiSelect
        End Get
    End Property

    Public ReadOnly Property SelectedRowIndex As Integer
        Get
            Return mSelectedRowIndex
        End Get
    End Property

    Public Property LookUpValue As String
        Get
            Return mLookUpValue
        End Get
        Set(Value As String)
            ' Trailing spaces are removed, so GetLookUpIndex never has to match them.
            mLookUpValue = RTrim(Value)
        End Set
    End Property

    ''' <summary>
    ''' Unbound data for the flat table. The Selected column reads and writes SelectedRows at the
    ''' list source row index, and the Count check leaves the cell empty while the list has no
    ''' entries. Every other unbound column is read from the row object through IDynamicValue by its
    ''' FieldName; writes to those columns are not stored.
    ''' </summary>
    Protected Sub grid_CustomUnboundColumnData(sender As Object, e As DevExpress.Xpf.Grid.GridColumnDataEventArgs) Handles Grid.CustomUnboundColumnData
        If (e.Column.Name = "Selected") Then
            If (e.IsGetData AndAlso Me.SelectedRows.Count <> 0) Then
                e.Value = SelectedRows(e.ListSourceRowIndex)
            End If
            If (e.IsSetData) Then
                SelectedRows(e.ListSourceRowIndex) = DirectCast(e.Value, Boolean)
            End If
        ElseIf e.IsGetData Then
            Dim idv As IDynamicValue = DirectCast(mb.DataView.Data.Item(e.ListSourceRowIndex), IDynamicValue)
            e.Value = idv.GetDynamicValue(e.Column.FieldName)
        End If
    End Sub

    ''' <summary>
    ''' Tree counterpart of grid_CustomUnboundColumnData. The event supplies a node, so its row
    ''' handle is first turned into a list index; nodes with a negative handle or no list index are
    ''' skipped.
    ''' </summary>
    Protected Sub tree_CustomUnboundColumnData(sender As Object, e As TreeListUnboundColumnDataEventArgs) Handles TreeView.CustomUnboundColumnData
        If e.Node.RowHandle < 0 Then Exit Sub
        Dim ListSourceRowIndex As Integer = Grid.GetListIndexByRowHandle(e.Node.RowHandle)
        If ListSourceRowIndex < 0 Then Exit Sub

        If e.Column.Name = "Selected" Then
            If e.IsGetData AndAlso Me.SelectedRows.Count <> 0 Then
                e.Value = SelectedRows(ListSourceRowIndex)
            End If
            If e.IsSetData Then
                Dim proceed As Boolean = True
                ' With SelectLeafsOnly, a tick on a non-leaf node is stored as False, so parents
                ' can never be picked. When no IdvIsLeafFieldName is set, a leaf is a node without
                ' children; otherwise a node is a leaf when that field's cell value is True.
                If Me.mb.SelectLeafsOnly Then

                    If Me.mb.IdvIsLeafFieldName = "" Then
                        proceed = Not e.Node.HasChildren
                    Else
                        proceed = CType(Grid.GetCellValue(e.Node.RowHandle, Me.mb.IdvIsLeafFieldName), Boolean)
                    End If
                End If

                If proceed Then
                    SelectedRows(ListSourceRowIndex) = e.Value
                Else
                    SelectedRows(ListSourceRowIndex) = False
                End If
            End If
        ElseIf e.Column.Name = "IsLeaf" Then
            If e.IsGetData Then
                ' Same leaf rule as above, but read straight from the row object, so the hidden
                ' IsLeaf column always agrees with the SelectLeafsOnly check.
                If Me.mb.IdvIsLeafFieldName = "" Then
                    e.Value = Not e.Node.HasChildren
                Else
                    e.Value = CType(DirectCast(mb.DataView.Data.Item(ListSourceRowIndex), IDynamicValue).GetDynamicValue(Me.mb.IdvIsLeafFieldName), Boolean)
                End If
            End If

        ElseIf e.IsGetData Then
            Dim idv As IDynamicValue = DirectCast(mb.DataView.Data.Item(ListSourceRowIndex), IDynamicValue)
            e.Value = idv.GetDynamicValue(e.Column.FieldName)
        End If

    End Sub

    ''' <summary>
    ''' Appends one False flag per data row. The constructor calls it on a freshly created empty
    ''' list, which yields exactly one flag per row.
    ''' </summary>
    Public Sub ClearSelection()
        For i As Integer = 0 To mb.DataView.Data.Count - 1
            SelectedRows.Add(False)
        Next
    End Sub

    ''' <summary>
    ''' Runs on every activation. Best fit is reapplied each time unless saved widths were loaded,
    ''' while preselection and lookup scrolling run only on the first call. The status text is
    ''' refreshed and focus returns to the grid every time.
    ''' </summary>
    Protected Sub DXWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Dim isFirstActivation As Boolean = firstActivateCall
        firstActivateCall = False

        If Me.UseBestFits Then
            If Grid.View Is Me.View Then
                Me.View.BestFitColumns()
            ElseIf Grid.View Is Me.TreeView Then
                Me.TreeView.BestFitColumns()
            End If
        End If

        If isFirstActivation AndAlso MultiSelect Then
            ' Each preselected list index is ticked and its row refreshed so the checkbox redraws;
            ' when there is exactly one index, it is also kept in OnlyOneSelectedRowIndex.
            For Each rowIndex As Integer In Me.SelectedRowsIndexes
                If Me.SelectedRowsIndexes.Count = 1 Then
                    Me.OnlyOneSelectedRowIndex = rowIndex
                End If
                SelectedRows(rowIndex) = True
                Grid.RefreshRow(Grid.GetRowHandleByListIndex(rowIndex))
            Next
        End If

        Dim lookUpIndex As Integer = GetLookUpIndex()
        ' The matched row is scrolled to the top and focused. TopRowIndex takes a visible index,
        ' so the list index goes through a row handle first.
        If isFirstActivation AndAlso lookUpIndex >= 0 Then
            Dim rowhandle As Integer = Grid.GetRowHandleByListIndex(lookUpIndex)
            Grid.View.TopRowIndex = Grid.GetRowVisibleIndexByHandle(rowhandle)
            Grid.View.FocusedRowHandle = rowhandle
        End If

        RowChanged()
        Grid.Focus()
    End Sub

    Private Sub Grid_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles Grid.PropertyChanged
        ' VisibleRowCount changes when a filter is applied, so the status total is refreshed here
        ' as well as on focus changes.
        If e.PropertyName = "VisibleRowCount" Then
            RowChanged()
        End If
    End Sub

    Protected Sub View_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles View.PreviewMouseDoubleClick, TreeView.PreviewMouseDoubleClick
        ' Double clicks on the auto filter row or outside any row are ignored. Otherwise
        ' multi-select toggles the focused row's flag and single-select confirms it.
        Dim handle As Integer = Grid.View.GetRowHandleByMouseEventArgs(e)

        If handle = GridControl.InvalidRowHandle OrElse handle = GridControl.AutoFilterRowHandle Then Exit Sub

        If MultiSelect Then
            Me.ProcessCurrentRowForMuitiSelect()
        Else
            ProcessEnter()
        End If
    End Sub

    ''' <summary>
    ''' Finds the row whose ValueMember best matches LookUpValue by a greedy, case-insensitive
    ''' prefix scan that only moves forward; an empty LookUpValue gives -1. For LookUpValue "ab" and
    ''' values "b", "a", "ab": row 0 fails and row 1 matches "a", so len becomes 2. Row 1 is then
    ''' too short, row 2 matches "ab", and 2 is returned. Without a full match it returns the last
    ''' row that matched the longest prefix reached, or -1.
    ''' </summary>
    Protected Function GetLookUpIndex() As Integer
        Dim result As Integer = -1
        If Me.mLookUpValue = "" Then Return result

        With Me.mb.DataView
            Dim lenght As Integer = mLookUpValue.Length
            Dim len As Integer = 1
            Dim i As Integer = 0
            While i < .Data.Count
                Dim val = .ValueMember(i)
                If val.Length >= len AndAlso String.Compare(val.Substring(0, len), mLookUpValue.Substring(0, len), True) = 0 Then
                    result = i
                    len += 1
                    ' Continue While skips i += 1, so the row just matched is tested against the
                    ' longer prefix before any later row.
                    If len <= lenght Then Continue While
                    Return result
                End If
                i += 1
            End While
        End With
        Return result
    End Function

    ''' <summary>
    ''' Confirms the dialog. Multi-select rebuilds SelectedRowsIndexes from the ticked flags in list
    ''' order, and when nothing is ticked it falls back to the focused data row unless that is the
    ''' single preselected row. Example: preselected [3], the user unticks row 3 and presses Enter
    ''' on it, and the result is empty; pressing Enter on row 5 gives [5]. Single-select stores the
    ''' focused row's list index and does nothing on the filter row or with no focused row.
    ''' </summary>
    Protected Sub ProcessEnter()

        If Me.MultiSelect Then
            If IsNothing(Me.SelectedRowsIndexes) Then Me.SelectedRowsIndexes = New List(Of Integer)
            Me.SelectedRowsIndexes.Clear()
            For i = 0 To Me.SelectedRows.Count - 1
                If Me.SelectedRows.Item(i) Then
                    Me.SelectedRowsIndexes.Add(i)
                End If
            Next
            If Me.SelectedRowsIndexes.Count = 0 Then ' Not checkboxes selected
                Dim rowHandle As Integer = Grid.View.FocusedRowHandle
                If Grid.GetListIndexByRowHandle(rowHandle) <> Me.OnlyOneSelectedRowIndex AndAlso CommonEventHandlers.isDataRow(rowHandle, Grid) Then
                    Me.SelectedRowsIndexes.Add(Grid.GetListIndexByRowHandle(rowHandle))
                End If
            End If
            ' Setting DialogResult closes a window shown with ShowDialog; ClosedDelegate is then
            ' invoked for callers that listen for the close.
            Me.DialogResult = True
            RaiseClosed()
        Else
            Dim rowHandle As Integer = Grid.View.FocusedRowHandle
            If Not CommonEventHandlers.isDataRow(rowHandle, Grid) Then
                Exit Sub
            End If
            mSelectedRowIndex = Grid.GetListIndexByRowHandle(rowHandle)
            Me.DialogResult = True
            RaiseClosed()
        End If
    End Sub

    Protected Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Me.ProcessEnter()
    End Sub

    ''' <summary>
    ''' Flips the focused data row's flag and refreshes that row so the Selected checkbox redraws;
    ''' any other row handle is ignored.
    ''' </summary>
    Protected Sub ProcessCurrentRowForMuitiSelect()
        Dim rowHandle As Integer = Grid.View.FocusedRowHandle
        If CommonEventHandlers.isDataRow(rowHandle, Grid) Then
            Dim index As Integer = Grid.GetListIndexByRowHandle(rowHandle)
            SelectedRows(index) = Not SelectedRows(index)
            Grid.RefreshRow(rowHandle)
        End If
    End Sub

    ''' <summary>
    ''' Only notifies ClosedDelegate; closing the dialog is left to the IsCancel button.
    ''' </summary>
    Protected Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        RaiseClosed()
    End Sub

    ''' <summary>
    ''' Writes position/total to the status text; for example, the fifth visible row of 12 gives
    ''' "5/12". On the auto filter row, or with no focused row, the position is shown as 0.
    ''' </summary>
    Protected Sub RowChanged()
        Dim rowHandle As Integer = Grid.View.FocusedRowHandle
        If GridControl.AutoFilterRowHandle = rowHandle OrElse GridControl.InvalidRowHandle = rowHandle Then
            Me.txtStatus.Text = "0/" & Grid.VisibleRowCount
        Else
            Me.txtStatus.Text = (Grid.GetRowVisibleIndexByHandle(rowHandle) + 1) & "/" & Grid.VisibleRowCount
        End If

    End Sub

    Protected Sub RaiseClosed()
        If Me.ClosedDelegate IsNot Nothing Then Me.ClosedDelegate.Invoke()
    End Sub

    ''' <summary>
    ''' Preview handler, so these keys are taken before the grid's own handling. Enter confirms,
    ''' Escape cancels with DialogResult False, and in multi-select Tab jumps to OK and Shift+Tab to
    ''' Cancel. The selection keys work only in multi-select with a data row focused: Insert toggles
    ''' and moves down, Space toggles, and numpad * inverts every visible data row, + ticks them and
    ''' - unticks them. Ctrl+Up or Ctrl+Down replaces any sort with an ascending or descending sort
    ''' on the current column.
    ''' </summary>
    Protected Sub View_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles View.PreviewKeyDown, TreeView.PreviewKeyDown
        Select Case e.Key
            Case Key.[Return]
                ' Committing first makes a pending edit in a Selected checkbox reach SelectedRows
                ' before ProcessEnter reads the flags.
                Me.Grid.View.CommitEditing()
                Me.ProcessEnter()
                e.Handled = True
            Case Key.Escape
                e.Handled = True
                Me.DialogResult = False
                RaiseClosed()
            Case Key.Tab

                ' In single-select the buttons are collapsed, so Tab is left unhandled for the
                ' grid.
                If Not MultiSelect Then Exit Sub
                If Keyboard.Modifiers = ModifierKeys.None Then
                    OkButton.Focus()
                ElseIf Keyboard.Modifiers = ModifierKeys.Shift Then
                    CancelButton.Focus()
                End If
                e.Handled = True


            Case Key.Insert
                If MultiSelect AndAlso CommonEventHandlers.isDataRow(Grid.View.FocusedRowHandle, Grid) Then
                    ProcessCurrentRowForMuitiSelect()
                    Grid.View.MoveNextRow()
                End If
                e.Handled = True

            Case Key.Multiply
                If MultiSelect AndAlso CommonEventHandlers.isDataRow(Grid.View.FocusedRowHandle, Grid) Then
                    ' Loops over visible indexes only, so rows hidden by the current filter keep
                    ' their flags.
                    For i As Integer = 0 To Grid.VisibleRowCount - 1 'Меняем отметку только в отображаемых строках
                        Dim rowHandle As Integer = Grid.GetRowHandleByVisibleIndex(i)
                        If CommonEventHandlers.isDataRow(rowHandle, Grid) Then
                            Dim index As Integer = Grid.GetListIndexByRowHandle(rowHandle)
                            SelectedRows(index) = Not SelectedRows(index)
                            Grid.RefreshRow(rowHandle)
                        End If
                    Next
                    e.Handled = True
                End If

            Case Key.Add, Key.OemPlus 'Key.Add here is for Extandard numpad
                If MultiSelect AndAlso CommonEventHandlers.isDataRow(Grid.View.FocusedRowHandle, Grid) Then
                    For i As Integer = 0 To Grid.VisibleRowCount - 1 'Меняем отметку только в отображаемых строках
                        Dim rowHandle As Integer = Grid.GetRowHandleByVisibleIndex(i)
                        If CommonEventHandlers.isDataRow(rowHandle, Grid) Then
                            Dim index As Integer = Grid.GetListIndexByRowHandle(rowHandle)
                            SelectedRows(index) = True
                            Grid.RefreshRow(rowHandle)
                        End If
                    Next
                    e.Handled = True
                End If

            Case Key.End
                Grid.View.MoveLastRow()
                e.Handled = True
            Case Key.Home
                Grid.View.MoveFirstRow()
                e.Handled = True
            Case Key.Up
                If Keyboard.Modifiers = ModifierKeys.Control Then
                    Dim column As ColumnBase = Grid.CurrentColumn
                    If column IsNot Nothing Then
                        ' Clearing SortInfo first makes the new order replace any existing sort
                        ' rather than add a second sort level.
                        Grid.SortInfo.Clear()
                        Grid.SortBy(DirectCast(column, GridColumn), DevExpress.Data.ColumnSortOrder.Ascending)
                        e.Handled = True
                    End If
                End If

            Case Key.Down
                If Keyboard.Modifiers = ModifierKeys.Control Then
                    Dim column As ColumnBase = Grid.CurrentColumn
                    If column IsNot Nothing Then
                        Grid.SortInfo.Clear()
                        Grid.SortBy(DirectCast(column, GridColumn), DevExpress.Data.ColumnSortOrder.Descending)
                        e.Handled = True
                    End If
                End If

            Case Key.Space
                If MultiSelect AndAlso CommonEventHandlers.isDataRow(Grid.View.FocusedRowHandle, Grid) Then
                    ProcessCurrentRowForMuitiSelect()
                    e.Handled = True
                End If

            Case Key.Subtract, Key.OemMinus
                If MultiSelect AndAlso CommonEventHandlers.isDataRow(Grid.View.FocusedRowHandle, Grid) Then
                    For i As Integer = 0 To Grid.VisibleRowCount - 1 'Меняем отметку только в отображаемых строках
                        Dim rowHandle As Integer = Grid.GetRowHandleByVisibleIndex(i)
                        If CommonEventHandlers.isDataRow(rowHandle, Grid) Then
                            Dim index As Integer = Grid.GetListIndexByRowHandle(rowHandle)
                            SelectedRows(index) = False
                            Grid.RefreshRow(rowHandle)
                        End If
                    Next
                    e.Handled = True
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Any non-modifier key that reaches KeyDown unhandled moves focus to the auto filter row and
    ''' clears the current column's filter value, so typing while browsing leads into a fresh filter
    ''' on that column. Nothing happens when the filter row already has focus.
    ''' </summary>
    Protected Sub View_KeyDown(sender As Object, e As KeyEventArgs) Handles View.KeyDown, TreeView.KeyDown
        If e.Key = Key.LeftShift OrElse e.Key = Key.RightShift OrElse e.Key = Key.LeftCtrl OrElse
            e.Key = Key.RightCtrl OrElse e.Key = Key.LeftAlt OrElse e.Key = Key.RightAlt Then Exit Sub

        If Grid.View.FocusedRowHandle = GridControl.AutoFilterRowHandle Then Exit Sub
        If Grid.CurrentColumn IsNot Nothing Then Grid.CurrentColumn.AutoFilterValue = ""

        Grid.View.FocusedRowHandle = GridControl.AutoFilterRowHandle
    End Sub

    ''' <summary>
    ''' Keeps the status position in step with the focused row in both views.
    ''' </summary>
    Protected Sub View_FocusedRowHandleChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.FocusedRowHandleChangedEventArgs) Handles View.FocusedRowHandleChanged, TreeView.FocusedRowHandleChanged
        RowChanged()
    End Sub

    ''' <summary>
    ''' Saves only for a named data view in the Normal window state, so maximized or minimized sizes
    ''' are never stored. Values go under SettingsHelper.RegistryKey\MB\&lt;view name&gt; in the
    ''' current user hive. Each column's ActualWidth is written as a string under Columns, keyed by
    ''' the trimmed column name; the Selected column and widths that convert to "NaN" are skipped.
    ''' </summary>
    Protected Sub ModalBrowserWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If String.IsNullOrWhiteSpace(mb.DataView.Name) OrElse MyBase.WindowState <> WindowState.Normal Then Exit Sub

        Dim rk As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & "\MB\" & mb.DataView.Name)
        If rk Is Nothing Then Exit Sub

        rk.SetValue("Width", Me.Width)
        rk.SetValue("Height", Me.Height)

        Dim rkColumns As RegistryKey = rk.CreateSubKey("Columns")
        For Each column As GridColumn In Grid.Columns
            If column.Name = "Selected" Then Continue For
            Dim strWidth As String = column.ActualWidth
            If strWidth = "NaN" Then Continue For
            rkColumns.SetValue(column.Name.Trim(), strWidth)
        Next
        rkColumns.Close()

        rk.Close()
    End Sub

    ''' <summary>
    ''' Saved size and widths are applied once the window has loaded, after the constructor has
    ''' created every column.
    ''' </summary>
    Protected Sub ModalBrowserWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LoadRegistrySettings()
    End Sub

    ''' <summary>
    ''' Reads back what ModalBrowserWindow_Closing stored. Missing keys, unparsable values and
    ''' values of zero or less leave the current size or width unchanged. Any column width that is
    ''' applied turns off best fit, so DXWindow_Activated keeps the saved widths.
    ''' </summary>
    Public Sub LoadRegistrySettings()
        Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\MB\" & mb.DataView.Name, False)
        If rk Is Nothing Then Exit Sub
        ' Width and Height here are locals that shadow the window properties, hence the Me. on
        ' each assignment.
        Dim Width As Double = 0
        If Double.TryParse(rk.GetValue("Width", "0").ToString, Width) AndAlso Width > 0 Then Me.Width = Width
        Dim Height As Double = 0
        If Double.TryParse(rk.GetValue("Height", "0").ToString, Height) AndAlso Height > 0 Then Me.Height = Height


        Dim rkColumns As RegistryKey = rk.OpenSubKey("Columns", False)
        If rkColumns IsNot Nothing Then
            For Each column As GridColumn In Grid.Columns
                If column.Name = "Selected" Then Continue For
                ' The local Width is reused for each column; TryParse sets it to 0 on failure, and
                ' the > 0 check then skips that column.
                If Double.TryParse(rkColumns.GetValue(column.Name.Trim(), "0").ToString, Width) AndAlso Width > 0 Then
                    column.Width = Width
                    Me.UseBestFits = False
                End If
            Next
            rkColumns.Close()
        End If

        rk.Close()
    End Sub
End Class
