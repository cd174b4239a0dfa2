' Holds the view options of the data view panel: the layout-list dialog, the header and
' column-width modes, click-to-sort on headers, the expand-to-level menu, per-theme margins, the
' chart tabs with their print preview, and the selection bookkeeping. Most handlers act on
' whichever of xView or xTreeView is assigned to Grid.View, and several change both so that they
' stay in the same mode. Selection is kept in SelectedRows as list indexes, which refer to data
' source positions rather than to row handles. UpdateSelected either copies the grid's selection
' into that set or applies the set back to the grid, depending on bRowSelectedChanged.
' SelectByKeyboard stops that sync while group levels are expanded from code.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Baml2006
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Data
Imports O = DevExpress.Xpf.Docking

Partial Public Class DataViewPanel
    Inherits O.DocumentPanel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Its child buttons are rebuilt by AdjustLevelInBarItem, which
    ''' cmdExpandGroupLevel_IsEnabledChanged calls each time the item becomes enabled.
    ''' </summary>
    Friend WithEvents cmdExpandGroupLevel As DevExpress.Xpf.Bars.BarSubItem

    Private _TotalsPanelRightWidth As Double
    ''' <summary>
    ''' The setter only stores the value; nothing in this code resizes the totals panel from it.
    ''' </summary>
    Public Property TotalsPanelRightWidth As Double
        Get
            Return _TotalsPanelRightWidth
        End Get
        Set(value As Double)
            _TotalsPanelRightWidth = value
        End Set
    End Property
    Private _TotalsPanelHeight As Double
    Public Property TotalsPanelHeight As Double
        Get
            Return _TotalsPanelHeight
        End Get
        Set(value As Double)
            _TotalsPanelHeight = value
        End Set
    End Property
    ''' <summary>
    ''' Walks the visible rows of the layouts grid and marks the dialog invalid for a blank caption
    ''' or for a caption already seen on an earlier row. Captions "A", "B", "A" fail on the third
    ''' row. ContainsValue uses ordinal string equality, so "a" and "A" both pass. The code sets
    ''' isValid only to False, so the caller's initial value stands when every row passes.
    ''' </summary>
    Private Sub LayoutWindowEditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Dim grd As GridControl = DirectCast(dialog.Value("Layouts"), DocumentGridControl).Grid
        Dim arr As New Dictionary(Of String, String)
        For iRowNum As Integer = 0 To grd.VisibleRowCount - 1
            Dim iRowHandle As Integer = grd.GetRowHandleByVisibleIndex(iRowNum)
            Dim sCaption As String = CStr(grd.GetCellValue(iRowHandle, grd.Columns("Caption"))).Trim
            Dim stag As String = CStr(grd.GetCellValue(iRowHandle, grd.Columns("Tag"))).Trim
            If String.IsNullOrWhiteSpace(sCaption) Then
                MessageBox.Show(String.Format(My.Resources.FieldIsEmpty, My.Resources.Name))
                args.isValid = False
            ElseIf arr.ContainsValue(sCaption) Then
                MessageBox.Show(String.Format(My.Resources.LayoutDuplicate, sCaption))
                args.isValid = False
            End If
            ' Entries are keyed by the hidden Tag column and hold the captions, so the next rows'
            ' duplicate check compares against captions.
            arr.Add(stag, sCaption)
        Next
        grd = Nothing
    End Sub
    ''' <summary>
    ''' Fills the dialog grid with new trimmed copies of arrLayouts, so edits in the dialog do not
    ''' touch the stored items. Only renaming and deleting are allowed.
    ''' </summary>
    Private Sub FillGrid(ByVal grd As DocumentGridControl)
        Dim fsource As New List(Of GridLayoutItem)
        For Each layouts As GridLayoutItem In arrLayouts
            fsource.Add(New GridLayoutItem With {.Caption = layouts.Caption.Trim, .Tag = layouts.Tag.Trim})
        Next
        With grd
            .ButtonAdd.Visibility = Visibility.Collapsed
            .ButtonDublicate.Visibility = Visibility.Collapsed
            .AllowDelete = True
            .AllowAdd = False
            .AllowDrop = False
            .AllowDublicate = False
            .AllowEdit = True
            .ItemsSource = fsource
            ' The column names "Caption" and "Tag" must match the names LayoutWindowEditValidation
            ' looks up.
            Dim c As DocumentGridColumn = grd.AddStringColumn("Caption", My.Resources.Name, 50, True)
            c.AllowMoving = DevExpress.Utils.DefaultBoolean.False
            c.FieldName = "Caption"
            c.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            c.ShowInColumnChooser = False

            ' Tag stays hidden and read-only, but it must exist so that validation can read each
            ' row's key.
            Dim d As DocumentGridColumn = grd.AddStringColumn("Tag", My.Resources.Name, 50, True)
            d.AllowMoving = DevExpress.Utils.DefaultBoolean.False
            d.FieldName = "Tag"
            d.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            d.Visible = False
        End With
    End Sub

    ''' <summary>
    ''' Saves a layout body for the current user and view. Any exception, including one from the
    ''' connection check, is passed to ErrorHandler and the result becomes False.
    ''' </summary>
    Private Function StoreLayoutValues(ByVal Caption As String, ByVal Body As String, ByVal dvType As DataViewTypes) As Boolean
        Try
            Settings.CheckConnectionState()
            Return Settings.HostingEnvironment.BOS.CSBase.StoreLayoutValues(Settings.HostingEnvironment.BOS.UserId, idv.Name, Caption, dvType, Body)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
            StoreLayoutValues = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the first layout whose Caption matches sKey exactly as stored, with no
    ''' trimming, or -1 if no layout matches.
    ''' </summary>
    Private Function FindLayoutByKey(ByVal sKey As String) As Integer
        For i As Integer = 0 To arrLayouts.Count - 1
            If arrLayouts(i).Caption = sKey Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Focuses the row at list index 0, which is the first data-source item and not necessarily the
    ''' first visible row when the grid is sorted. It then gives the view keyboard focus so the
    ''' arrow keys work at once.
    ''' </summary>
    Private Sub FocusGrid(ByVal sender As Object, ByVal e As EventArgs)
        Dim grd As DocumentGridControl = DirectCast(DirectCast(sender, DialogWindow).Value("Layouts"), DocumentGridControl)
        If grd.Grid.VisibleRowCount > 0 Then
            Dim row As Integer = grd.Grid.GetRowHandleByListIndex(0)
            grd.View.FocusedRowHandle = row
            Keyboard.Focus(grd.Grid.View)
        End If
    End Sub
    ''' <summary>
    ''' Empties the text selection and marks the click as handled, so the header text box neither
    ''' selects text nor starts editing on a mouse press.
    ''' </summary>
    Private Sub PreventMouseClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim txt As TextBox = DirectCast(sender, TextBox)
        txt.SelectionStart = 0
        txt.SelectionLength = 0
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The sender must be a TextBox, or the DirectCast throws. The loop climbs from its templated
    ''' parent up the visual tree to the first GridColumnHeader and returns that header's column, or
    ''' Nothing if no header is found.
    ''' </summary>
    Private Function FindColumn(ByVal sender As DependencyObject) As GridColumn
        Dim obj As DependencyObject = DirectCast(sender, TextBox).TemplatedParent
        While Not IsNothing(obj)
            If Not IsNothing(TryCast(obj, GridColumnHeader)) Then
                Return DirectCast(TryCast(obj, GridColumnHeader).DataContext, GridColumn)
            Else
                obj = VisualTreeHelper.GetParent(obj)
            End If
        End While
        Return Nothing
    End Function


    ''' <summary>
    ''' The getter checks only column 0 and relies on the setter giving every column the same
    ''' template. An empty grid reports False. Columns added after the setter runs keep their own
    ''' template.
    ''' </summary>
    Public Property ColHeadersShowIn2lines As Boolean
        Get
            If Grid.Columns.Count > 0 Then
                If Not IsNothing(Grid.Columns(0).HeaderTemplate) Then
                    Return True
                End If
            End If
            Return False
        End Get
        Set(value As Boolean)
            For Each col As GridColumn In Grid.Columns
                If value Then
                    col.HeaderTemplate = DirectCast(Resources("Column2RowHeaderTemplate"), DataTemplate)
                Else
                    col.HeaderTemplate = Nothing
                End If
            Next
        End Set
    End Property

    Private Sub ShowHeaderIn2Lines(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ColHeadersShowIn2lines = Not ColHeadersShowIn2lines
    End Sub

    ''' <summary>
    ''' Flips each view on its own, so views in different states stay different: if xView is on and
    ''' xTreeView is off, after the click xView is off and xTreeView is on.
    ''' </summary>
    Private Sub AutoWidthColumns(sender As Object, e As ItemClickEventArgs)
        xView.AutoWidth = Not xView.AutoWidth
        xTreeView.AutoWidth = Not xTreeView.AutoWidth
    End Sub

    ''' <summary>
    ''' The getter reports only the view now shown, while the setter sets both.
    ''' </summary>
    Public Property IsAutoWidthMode As Boolean
        Get
            If Grid.View Is xView AndAlso xView.AutoWidth Then
                Return True
            End If
            If Grid.View Is xTreeView AndAlso xTreeView.AutoWidth Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            xView.AutoWidth = value
            xTreeView.AutoWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Auto width is switched off first so that the best-fit widths stay as fixed widths and are
    ''' not spread again to fill the view.
    ''' </summary>
    Private Sub ColumnsAutofit(sender As Object, e As ItemClickEventArgs)
        If xView.AutoWidth OrElse xTreeView.AutoWidth Then
            xTreeView.AutoWidth = False
            xView.AutoWidth = False
        End If
        xView.BestFitColumns()
        xTreeView.BestFitColumns()
    End Sub
    ''' <summary>
    ''' The sender is either a GridColumn or a header TextBox, which FindColumn resolves. Each click
    ''' cycles the column from unsorted to Ascending, then Descending, then Ascending. The sort
    ''' order is read before RemoveSort and written back after it, so the toggle works from the
    ''' state the column had before the click. With Shift held alone, other columns keep their sort;
    ''' Shift with Ctrl still clears them. Handling the event keeps the grid's own header click from
    ''' sorting a second time.
    ''' </summary>
    Private Sub SortColumn(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim gcol As GridColumn = Nothing
        If Not IsNothing(TryCast(sender, GridColumn)) Then
            gcol = DirectCast(sender, GridColumn)
        Else
            gcol = FindColumn(sender)
        End If
        If Not IsNothing(gcol) Then
            Dim so As ColumnSortOrder = gcol.SortOrder
            If Keyboard.Modifiers <> ModifierKeys.Shift Then
                RemoveSort()
            End If
            gcol.SortOrder = so
            If gcol.IsSorted AndAlso gcol.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending Then
                gcol.SortOrder = DevExpress.Data.ColumnSortOrder.Descending
            ElseIf gcol.IsSorted AndAlso gcol.SortOrder = DevExpress.Data.ColumnSortOrder.Descending Then
                gcol.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending
            ElseIf Not gcol.IsSorted Then
                gcol.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending
            End If
            Grid.RefreshData()
            e.Handled = True
        End If
    End Sub


    Private Sub ExpandLevel_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' The Tag holds the level number from 1 to GroupingLevel, set by AdjustLevelInBarItem.
        ' SelectByKeyboard stays True during the expansion so that Grid_SelectionChanged skips
        ' UpdateSelected. Totals are then recalculated once.
        Dim mylevel As Integer = CType(CType(sender, BarButtonItem).Tag, Integer)
        SelectByKeyboard = True
        ExpandGroupLevel(mylevel)
        SelectByKeyboard = False
        Grid.UpdateTotalSummary()
    End Sub


    ''' <summary>
    ''' Rebuilds the menu with one button per grouping level: a GroupingLevel of 3 gives buttons for
    ''' levels 1, 2 and 3. A view that does not implement IPanelView, or that has no grouping,
    ''' leaves the menu empty.
    ''' </summary>
    Private Sub AdjustLevelInBarItem()
        With cmdExpandGroupLevel
            .Items.Clear()
            Dim panelView As IPanelView = TryCast(Grid.View, IPanelView)
            If Not IsNothing(panelView) Then
                Dim GroupingLevel As Integer = panelView.GroupingLevel
                If GroupingLevel > 0 Then
                    For i As Integer = 1 To GroupingLevel
                        Dim cmd As New BarButtonItem
                        cmd.Tag = i
                        cmd.Content = String.Format(My.Resources.ExpandToLevel, CStr(i))
                        .Items.Add(cmd)
                        AddHandler cmd.ItemClick, AddressOf ExpandLevel_ItemClick
                    Next
                End If
            End If
        End With
    End Sub
    Private Sub cmdExpandGroupLevel_IsEnabledChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        If cmdExpandGroupLevel.IsEnabled Then AdjustLevelInBarItem()
    End Sub

    Private Sub xTreeView_CellValueChanged(ByVal sender As Object, e As DevExpress.Xpf.Grid.TreeList.TreeListCellValueChangedEventArgs) Handles xTreeView.CellValueChanged

    End Sub
    ''' <summary>
    ''' Returns negative margins, in the order left, top, right, bottom, for the theme now in use.
    ''' The Office2013 check comes before the theme-name switch and wins over it, and theme names
    ''' not listed fall to Case Else.
    ''' </summary>
    Private Function SetPanelMargins() As Thickness


        If Settings.IsApplicationThemeOffice2013 Then
            Return New Thickness(-5, -9, -5, -5)
        End If
        Select Case DevExpress.Xpf.Core.ThemeManager.ActualApplicationThemeName
            Case "DXStyle"
                Return New Thickness(-5, -5, -5, -5)
            Case "MetropolisDark", "MetropolisLight"
                Return New Thickness(-5, -6, -5, -5)
            Case "VS2010"
                Return New Thickness(-4, -8, -5, -4)
            Case "Office2010Blue", "Office2010Silver", "Office2010Black"
                Return New Thickness(-5, -6, -5, -5)
            Case Else
                Return New Thickness(-3, -5, -3, -3)
        End Select

    End Function


    ''' <summary>
    ''' Indexes in this list line up with ChartGroup.Items, because the setter adds one panel per
    ''' chart in list order. sl_CreateDetail relies on this.
    ''' </summary>
    Private mChartsList As List(Of AsChart)
    ''' <summary>
    ''' Nothing or an empty list clears and collapses ChartGroup. Otherwise each chart gets a fixed
    ''' panel that cannot be closed, moved, floated or hidden.
    ''' </summary>
    Public WriteOnly Property ChartsList As List(Of AsChart)
        Set(ByVal value As List(Of AsChart))
            mChartsList = value
            If Not IsNothing(mChartsList) AndAlso mChartsList.Count > 0 Then
                ChartGroup.Items.Clear()
                For Each ch As AsChart In mChartsList
                    Dim ha As New DevExpress.Xpf.Docking.DocumentPanel
                    ha.Caption = ch.ChartTitle
                    ha.Content = ch
                    ha.AllowHide = False
                    ha.AllowClose = False
                    ha.AllowFloat = False
                    ha.AllowMove = False
                    ha.AllowContextMenu = False
                    ha.FloatOnDoubleClick = False
                    ha.ShowCaptionImage = False
                    ChartGroup.Items.Add(ha)
                Next
                ChartGroup.Visibility = Visibility.Visible
            Else
                ChartGroup.Items.Clear()
                ChartGroup.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property
    ''' <summary>
    ''' Builds a one-page chart preview. DetailCount = 1 raises CreateDetail once, so the handler
    ''' must be attached before CreateDocument. PageSettings margins are in hundredths of an inch,
    ''' so a PrintInfo margin of 0.75 becomes 75. Any PaperOrientation other than exactly
    ''' "Landscape" prints in portrait.
    ''' </summary>
    Private Sub PreviewChart()
        Dim sl As New DevExpress.Xpf.Printing.SimpleLink
        sl.DetailCount = 1
        sl.DetailTemplate = DirectCast(System.Windows.Application.Current.Resources("ChartPreviewData"), DataTemplate)
        AddHandler sl.CreateDetail, AddressOf sl_CreateDetail
        Dim pinfo As New PrintInfo(IdvName)
        With sl.PrintingSystem.PageSettings
            .PaperKind = System.Drawing.Printing.PaperKind.A4
            .Margins.Left = CInt(pinfo.MarginLeft * 100)
            .Margins.Right = CInt(pinfo.MarginRight * 100)
            .Margins.Top = CInt(pinfo.MarginTop * 100)
            .Margins.Bottom = CInt(pinfo.MarginBottom * 100)
            If pinfo.PaperOrientation = "Landscape" Then
                sl.Landscape = True
            Else
                sl.Landscape = False
            End If
        End With
        sl.CreateDocument(True)
        sl.ShowPrintPreviewDialog(Settings.HostingEnvironment, MyBase.Caption.ToString)
    End Sub

    ''' <summary>
    ''' Paints the active chart through a VisualBrush into a rectangle 50 units narrower than the
    ''' usable page width and as tall as the chart's ActualHeight. It then renders that into a
    ''' page-sized 96 dpi bitmap that becomes the detail. With no active chart, no data is set.
    ''' </summary>
    Private Sub sl_CreateDetail(ByVal sender As Object, ByVal e As DevExpress.Xpf.Printing.CreateAreaEventArgs)
        Dim i As Integer = GetActiveChartIndex()
        If i = -1 Then Return
        Dim vb1 As New VisualBrush(mChartsList(i))
        Dim dv As New DrawingVisual()
        Dim dc As DrawingContext = dv.RenderOpen()
        Dim sl As DevExpress.Xpf.Printing.SimpleLink = DirectCast(sender, DevExpress.Xpf.Printing.SimpleLink)
        dc.DrawRectangle(vb1, Nothing, New Rect(0, 0, sl.PrintingSystem.PageSettings.UsablePageSize.Width - 50, mChartsList(i).ActualHeight))
        dc.Close()
        Dim target As New RenderTargetBitmap(CInt(sl.PrintingSystem.PageSettings.UsablePageSizeInPixels.Width), CInt(sl.PrintingSystem.PageSettings.UsablePageSizeInPixels.Height), 96, 96, PixelFormats.Pbgra32)
        target.Render(dv)
        e.Data = target
    End Sub


    ''' <summary>
    ''' Returns the index of the active chart tab, or -1 when ChartGroup is hidden or no tab is
    ''' active.
    ''' </summary>
    Private Function GetActiveChartIndex() As Integer
        If ChartGroup.IsVisible Then
            For i As Integer = 0 To ChartGroup.Items.Count - 1
                Dim bit As O.BaseLayoutItem = ChartGroup.Items(i)
                If bit.IsActive Then
                    Return i
                End If
            Next
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Row handles collected for UpdateManuallySelected, which empties the list after each pass.
    ''' SelectedRowHandle is the row, or group row, that UpdateSelected acts on in RowMode.
    ''' </summary>
    Private RowsList As List(Of Integer)
    Private SelectedRowHandle As Integer
    ''' <summary>
    ''' The tree view is ignored. For the grid view, unless SelectByKeyboard is set, the selection
    ''' is synced over all data rows, and bRowSelectedChanged is then reset so the next sync applies
    ''' SelectedRows to the grid unless something sets the flag again.
    ''' </summary>
    Private Sub Grid_SelectionChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles Grid.SelectionChanged
        If Not Grid.View Is xTreeView Then
            If Not SelectByKeyboard Then
                UpdateSelected(False)
                bRowSelectedChanged = False
            End If
            UpdateSelectedStatus()
        End If

    End Sub
    ''' <summary>
    ''' Copies the selected state of each non-group row in RowsList into SelectedRows by list index.
    ''' Data updates are held until the loop ends. Outside xView only the totals and the status bar
    ''' are refreshed.
    ''' </summary>
    Private Sub UpdateManuallySelected()
        If Grid.View Is xView Then
            Mouse.OverrideCursor = Cursors.Wait
            Grid.BeginDataUpdate()
            For Each iRowHandle As Integer In RowsList

                If Not Grid.IsGroupRowHandle(iRowHandle) Then
                    If xView.IsRowSelected(iRowHandle) Then
                        Dim iListIndex As Integer = Grid.GetListIndexByRowHandle(iRowHandle)
                        If Not SelectedRows.Contains(iListIndex) Then
                            SelectedRows.Add(iListIndex)
                        End If
                    Else
                        Dim iListIndex As Integer = Grid.GetListIndexByRowHandle(iRowHandle)
                        If SelectedRows.Contains(iListIndex) Then
                            SelectedRows.Remove(iListIndex)
                        End If
                    End If
                End If
            Next
            Grid.EndDataUpdate()
            RowsList.Clear()
        End If
        SelectByKeyboard = False
        Grid.UpdateTotalSummary()
        ShowOnStatusBar()
        Mouse.OverrideCursor = Nothing
    End Sub
    ''' <summary>
    ''' When bRowSelectedChanged is True, the grid's selection is copied into SelectedRows;
    ''' otherwise SelectedRows is applied to the grid inside BeginSelection/EndSelection. RowMode
    ''' limits the work to SelectedRowHandle, or to every data row under it if it is a group;
    ''' otherwise GetDataRowHandles supplies the rows. It returns early when neither side has a
    ''' selection.
    ''' </summary>
    Private Sub UpdateSelected(ByVal RowMode As Boolean)
        Dim arrCur As List(Of Integer)
        If GetSelectedRows().Count = 0 AndAlso SelectedRows.Count = 0 Then Return

        If Grid.View Is xView Then
            Mouse.OverrideCursor = Cursors.Wait
            If bRowSelectedChanged Then
                If RowMode Then
                    If Grid.IsGroupRowHandle(SelectedRowHandle) Then
                        arrCur = GetDataRowHandlesInGroup(SelectedRowHandle)
                    Else
                        arrCur = New List(Of Integer)
                        arrCur.Add(SelectedRowHandle)
                    End If
                Else
                    arrCur = GetDataRowHandles()
                End If
                For Each iRowHandle As Integer In arrCur
                    If Not Grid.IsGroupRowHandle(iRowHandle) Then
                        If xView.IsRowSelected(iRowHandle) Then
                            Dim iListIndex As Integer = Grid.GetListIndexByRowHandle(iRowHandle)
                            If Not SelectedRows.Contains(iListIndex) Then
                                SelectedRows.Add(iListIndex)
                            End If
                        Else
                            Dim iListIndex As Integer = Grid.GetListIndexByRowHandle(iRowHandle)
                            If SelectedRows.Contains(iListIndex) Then
                                SelectedRows.Remove(iListIndex)
                            End If
                        End If
                    End If
                Next
            Else
                Grid.BeginSelection()
                If RowMode Then
                    If Grid.IsGroupRowHandle(SelectedRowHandle) Then
                        arrCur = GetDataRowHandlesInGroup(SelectedRowHandle)
                    Else
                        arrCur = New List(Of Integer)
                        arrCur.Add(SelectedRowHandle)
                    End If
                Else
                    arrCur = GetDataRowHandles()
                End If
                For Each iRowHandle As Integer In arrCur
                    Dim iListIndex As Integer = Grid.GetListIndexByRowHandle(iRowHandle)
                    If Not SelectedRows.Contains(iListIndex) AndAlso xView.IsRowSelected(iRowHandle) Then
                        'Vieno iraso neatsižymėjom
                        Grid.UnselectItem(iRowHandle)
                    ElseIf SelectedRows.Contains(iListIndex) AndAlso Not xView.IsRowSelected(iRowHandle) Then
                        'Vieno iraso nepažymėjom
                        Grid.SelectItem(iRowHandle)
                    End If
                Next
                Grid.EndSelection()
            End If
            If Grid.View Is xView Then
                Try
                    ' Layout errors are ignored so that the totals and status-bar refresh below
                    ' still runs.
                    Grid.UpdateLayout()
                Catch ex As Exception
                End Try
            End If

        End If
        SelectByKeyboard = False
        Grid.UpdateTotalSummary()
        ShowOnStatusBar()
        SelectByKeyboard = False
        Mouse.OverrideCursor = Nothing
    End Sub
    ''' <summary>
    ''' Collects visible data rows plus, through recursion, the rows inside collapsed groups.
    ''' Children of expanded groups are visible themselves, so they are added directly and only
    ''' once. With G1 expanded over r1 and r2, and G2 collapsed over r3, the result is r1, r2, r3.
    ''' </summary>
    Private Function GetDataRowHandles() As List(Of Integer)
        GetDataRowHandles = New List(Of Integer)
        For iRowNum As Integer = 0 To Grid.VisibleRowCount - 1
            Dim iRowHandle As Integer = Grid.GetRowHandleByVisibleIndex(iRowNum)
            If Grid.IsGroupRowHandle(iRowHandle) Then
                If Not Grid.IsGroupRowExpanded(iRowHandle) Then
                    GetDataRowHandles.AddRange(GetDataRowHandlesInGroup(iRowHandle))
                End If
            Else
                GetDataRowHandles.Add(iRowHandle)
            End If
        Next
    End Function

    ''' <summary>
    ''' Recurses into nested group rows, so the result holds only data-row handles at every depth
    ''' below the group.
    ''' </summary>
    Private Function GetDataRowHandlesInGroup(ByVal groupRowHandle As Integer) As List(Of Integer)
        GetDataRowHandlesInGroup = New List(Of Integer)
        For i As Integer = 0 To Grid.GetChildRowCount(groupRowHandle) - 1
            Dim iHandle As Integer = Grid.GetChildRowHandle(groupRowHandle, i)
            If Grid.IsGroupRowHandle(iHandle) Then
                GetDataRowHandlesInGroup.AddRange(GetDataRowHandlesInGroup(iHandle))
            Else
                GetDataRowHandlesInGroup.Add(iHandle)
            End If

        Next
    End Function

End Class
