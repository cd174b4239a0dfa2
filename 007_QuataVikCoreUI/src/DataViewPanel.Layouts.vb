' Manages persistence and selection for a DataViewPanel grid: column widths, grouping and
' totals-panel size are written to the current user's registry when the panel unloads. Named grid
' layouts are serialized as Base64 text of the grid's layout stream and stored through
' StoreLayoutValues. They are cached in arrLayouts, keyed by Tag, together with the view type
' (table, tree or card) to switch to when restored. SelectByCondition builds an expression
' evaluator from the column property descriptors and selects matching visible rows, with tree view
' using node check boxes in place of row selection.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports QuataVik.Core
Imports QuataVik.Core.XRefBusinessObject
Imports DevExpress.Data
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.Mvvm.Native
Imports DevExpress.Office.Utils
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.NavBar
Imports Microsoft.Win32

Partial Public Class DataViewPanel
    Inherits DocumentPanel

#Region "Properties"



    ''' <summary>
    ''' Set from the cmdShowTransactions check item just before ShowTotalsPanel is called, in both
    ''' the checked and unchecked branches.
    ''' </summary>
    Public ShowTransactionsMode As Boolean


    ''' <summary>
    ''' Cached layouts for this view, searched by Tag through FindLayoutByKey; updated in place
    ''' after a successful store in SaveLayoutClick and rebuilt by LoadLayouts after editing.
    ''' </summary>
    Private arrLayouts As List(Of GridLayoutItem)

    ''' <summary>
    ''' Shared, so one value spans every DataViewPanel instance; SaveLayoutClick writes the Base64
    ''' layout it has just produced here.
    ''' </summary>
    Public Shared sLayout As String

    ''' <summary>
    ''' Set to True after SelectByCondition finishes its selection batch, just before
    ''' UpdateSelected(False) runs.
    ''' </summary>
    Private bRowSelectedChanged As Boolean

    Friend WithEvents bDataViewDelete As BarButtonItem
    Friend WithEvents chkReportDetail As BarCheckItem
    Friend WithEvents cmdShowTransactions As BarCheckItem

#End Region


#Region "Layouts"

    ''' <summary>
    ''' Base64 layout applied by RestoreDefaultLayoutClick; the restore runs only when this holds
    ''' non-blank text.
    ''' </summary>
    Private DefaultLayout As String
    ''' <summary>
    ''' Caption of the applied layout; "Default" after a default restore, which makes
    ''' SaveLayoutClick offer an empty name.
    ''' </summary>
    Private CurrentLayout As String

    ''' <summary>
    ''' View reassigned to the grid on a default restore; when Nothing, the restore keeps the
    ''' current view and skips the summary settings.
    ''' </summary>
    Private DefaultView As DataViewBase

    Private UpdateMode As Boolean
    ''' <summary>
    ''' Written unchanged as the registry value "Grouping" by SaveSettingsOnClose.
    ''' </summary>
    Private GroupingInfoJson As String

#End Region

#Region "Main methods"

    ''' <summary>
    ''' A missing idv, a missing grid or a grid with no columns is logged and returns early, so
    ''' settings are not saved in those cases.
    ''' </summary>
    Private Sub DataViewPanel_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded

        If IsNothing(idv) Then
            Settings.GibraltarLogWarning(" DataViewPanel_Unloaded ", "IsNothing(idv) ? ", "System.Info")
            Return
        End If

        If IsNothing(Grid) Then
            Settings.GibraltarLogWarning(" DataViewPanel_Unloaded " & idv.Name, "IsNothing(Grid)", "System.Info")
            Return
        End If

        If Grid.Columns.Count = 0 Then
            Settings.GibraltarLogWarning(" DataViewPanel_Unloaded " & idv.Name, "Grid.Columns.Count = 0", "System.Info")
            Return
        End If

        Try
            For Each gridcolumn As GridColumn In Grid.Columns
                Dim xCol As MyGridColumn = TryCast(gridcolumn, MyGridColumn)
                If Not IsNothing(xCol) Then

                    ' Handlers attached through DependencyPropertyDescriptor are held by the
                    ' descriptor, so they are removed here to release each column's SortIndex
                    ' listener when the panel unloads.
                    DependencyPropertyDescriptor.FromProperty(ColumnBase.SortIndexProperty, GetType(MyGridColumn)).RemoveValueChanged(xCol, AddressOf SortIndexChanged)
                    DependencyPropertyDescriptor.FromProperty(ColumnBase.SortIndexProperty, GetType(MyGridColumn)).RemoveValueChanged(xCol, AddressOf SortIndexChanged)

                Else
                    ' Columns that are not MyGridColumn have no listener to remove and are only
                    ' logged.
                    Settings.GibraltarLogWarning(" DataViewPanel_Unloaded " & idv.Name, "IsNothing(xCol) " & gridcolumn.Name, "System.Info")
                End If

            Next
            ' Runs only after every column is processed; an exception in the loop skips the save
            ' and is logged below.
            SaveSettingsOnClose()
        Catch ex As Exception
            Settings.GibraltarLogWarning(" DataViewPanel_Unloaded " & idv.Name, "Failed: " & ex.Message, "System.Info")
        End Try

    End Sub

    ''' <summary>
    ''' Writes only when the view has a name and at least one data row, under
    ''' HKCU\&lt;SettingsHelper.RegistryKey&gt;\DataView\&lt;view name&gt;\Columns; CreateSubKey
    ''' opens the key if it already exists.
    ''' </summary>
    Public Sub SaveSettingsOnClose() 'Saves Grouping info and column width
        Try
            If String.IsNullOrWhiteSpace(idv.Name) = False AndAlso IsNothing(idv.Data) = False AndAlso idv.Data.Count > 0 Then

                Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(
                SettingsHelper.RegistryKey & "\DataView\" & idv.Name)
                If key IsNot Nothing Then
                    Dim columnsKey As RegistryKey = key.CreateSubKey("Columns")

                    ' Booleans are stored as 1 or 0.
                    columnsKey.SetValue("AutoWidth", If(IsAutoWidthMode, 1, 0))
                    columnsKey.SetValue("ColHeadersIn2Lines", If(ColHeadersShowIn2lines, 1, 0))
                    columnsKey.SetValue("Grouping", GroupingInfoJson)

                    ' If both totals panels are visible, the bottom check runs second, so
                    ' TransactionsControlDefaultPosition ends as "Bottom".
                    If TotalsPanelRight.Visibility = Windows.Visibility.Visible AndAlso TotalsPanelRight.ActualWidth > 0 Then
                        columnsKey.SetValue("TotalsPanelRightWidth", TotalsPanelRight.ActualWidth)
                        columnsKey.SetValue("TransactionsControlDefaultPosition", "Right")
                    End If

                    If TotalsPanel.Visibility = Windows.Visibility.Visible AndAlso TotalsPanel.ActualHeight > 0 Then
                        columnsKey.SetValue("TotalsPanelHeight", TotalsPanel.ActualHeight)
                        columnsKey.SetValue("TransactionsControlDefaultPosition", "Bottom")
                    End If

                    ' Each column width is stored as a string value named after the trimmed column
                    ' name; the Selected and IsLeaf helper columns are skipped.
                    For Each c As GridColumn In Grid.Columns
                        If c.Name <> "Selected" AndAlso c.Name <> "IsLeaf" Then
                            ' The Double is converted with the current culture, so 120.5 may be
                            ' stored as "120.5" or "120,5"; a width that was never measured
                            ' becomes "NaN" and is not written.
                            Dim s As String = c.ActualWidth
                            If s <> "NaN" Then
                                columnsKey.SetValue(c.Name.Trim(), s)
                            End If
                        End If
                    Next

                    ' The keys are closed only on the success path; an exception jumps to the
                    ' handler below.
                    columnsKey.Close()
                    key.Close()
                End If

            End If
        Catch ex As Exception
            Settings.GibraltarLogWarning(" DataViewPanel_Unloaded " & idv.Name, "Store in Registry part failed: " & ex.Message, "System.Info")
        End Try

    End Sub

    ''' <summary>
    ''' The total summary is recomputed only in tree view and only when rows are selected;
    ''' UpdateMode is set in every case.
    ''' </summary>
    Public Sub UpdateStatusAndRecalculateSummaries()
        ShowOnStatusBar()
        If Grid.View Is xTreeView AndAlso SelectedRows.Count > 0 Then
            Grid.UpdateTotalSummary()
        End If
        UpdateMode = True
    End Sub

    Private Sub Grid_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles Grid.PropertyChanged
        ' VisibleRowCount changes on filtering, grouping or expanding, and totals are recomputed
        ' only when either selection source is non-empty.
        If e.PropertyName = "VisibleRowCount" AndAlso (GetSelectedRows().Count <> 0 OrElse SelectedRows.Count <> 0) Then
            Grid.UpdateTotalSummary()
            ShowOnStatusBar()
        End If

    End Sub

    Private Sub Grid_GroupRowCollapsed(sender As Object, e As RowEventArgs) Handles Grid.GroupRowCollapsed
        ShowOnStatusBar()
    End Sub

    Private Sub Grid_GroupRowExpanded(sender As Object, e As RowEventArgs) Handles Grid.GroupRowExpanded
        ShowOnStatusBar()
    End Sub


    ''' <summary>
    ''' Both branches call ShowTotalsPanel; only the mode flag it follows differs.
    ''' </summary>
    Private Sub cmdShowTransactions_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles cmdShowTransactions.CheckedChanged
        If cmdShowTransactions.IsChecked.GetValueOrDefault Then
            ShowTransactionsMode = True

            ShowTotalsPanel()

        Else
            ShowTransactionsMode = False
            ShowTotalsPanel()
        End If

    End Sub

    Private Sub DetailsPanel_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles DetailsPanel.PreviewKeyDown
        ' Handled in the preview phase, so controls inside the details panel never receive exactly
        ' Ctrl+F; Ctrl+Shift+F still passes.
        If e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
        End If
    End Sub


    Private Sub ShowColumnChooser(sender As Object, e As ItemClickEventArgs)
        ' Forwards to the overload that takes the grid and a Nothing argument.
        ShowColumnChooser(Grid, CObj(Nothing))
    End Sub


#End Region

#Region "Method"

    ''' <summary>
    ''' Marks the dialog invalid only when its lstColumns list exists, has nothing selected, and the
    ''' dialog has an owner that is not an IDocumentWindow; otherwise args is left as is.
    ''' </summary>
    Public Shared Sub ValidateDialog(dlgwindow As DialogWindow, args As DialogWindowValidationArgs)

        Dim lst As DevExpress.Xpf.Editors.ListBoxEdit = TryCast(LogicalTreeHelper.FindLogicalNode(dlgwindow.LayoutControl, "lstColumns"), DevExpress.Xpf.Editors.ListBoxEdit)
        If Not IsNothing(lst) AndAlso
           lst.SelectedItems.Count = 0 AndAlso
           Not IsNothing(dlgwindow.Owner) AndAlso
           IsNothing(TryCast(dlgwindow.Owner, IDocumentWindow)) Then
            args.isValid = False
        End If

    End Sub

    Private Sub EditCard(sender As Object, e As MouseButtonEventArgs)
        ' Hit-tests the mouse position in the card view; a click inside a card row opens Edit when
        ' allowed, otherwise View.
        Dim p As Point = e.GetPosition(xCardView)
        Dim ri As CardViewHitInfo = xCardView.CalcHitInfo(p)
        If ri IsNot Nothing AndAlso ri.InCardRow Then
            If AllowEdit Then
                Edit()
            ElseIf AllowView Then
                View()
            End If

        End If

    End Sub


    ''' <summary>
    ''' Evaluates the criteria against each visible data row and selects it (or unselects it when
    ''' SelectMode is False); the first matching row gets focus.
    ''' </summary>
    Public Sub SelectByCondition(filterstring As CriteriaOperator, PreservePreviousSelection As Boolean,
                                 CaseSensitive As Boolean, Optional SelectMode As Boolean = True,
                                 Optional ScrollToFocusedRow As Boolean = False)


        ' A Nothing criteria or one whose text is empty does nothing.
        If IsNothing(filterstring) OrElse filterstring.ToString = "" Then Return

        Dim k As Integer
        ' Sized for all columns but one (upper bound Count - 2) and trimmed below to the
        ' descriptors actually found.
        Dim pp(Grid.Columns.Count - 2) As PropertyDescriptor
        Dim pd As PropertyDescriptor
        Dim cc As Integer

        ' Descriptors for bound columns are read from the first visible row; when that row is a
        ' group row (negative handle) or there are no rows, the whole method does nothing.
        cc = Grid.GetRowHandleByVisibleIndex(0)

        If cc >= 0 Then
            For Each gCol As GridColumn In Grid.Columns

                If gCol.FieldName = "Selected" OrElse gCol.FieldName = "IsLeaf" Then
                    Continue For
                End If

                ' Bound columns take their descriptor from the row object's properties by
                ' FieldName; unbound columns take it from the data controller by column Name.
                If gCol.UnboundType = UnboundColumnType.Bound Then
                    pd = TypeDescriptor.GetProperties(Grid.GetRow(cc))(gCol.FieldName)
                Else
                    pd = Grid.DataController.Columns(gCol.Name).PropertyDescriptor
                End If

                If Not IsNothing(pd) Then
                    pp(k) = pd
                    k += 1
                End If

            Next

            ' For example, 10 columns give 9 slots; if 7 descriptors were found, k = 7 and 6 < 8,
            ' so the array shrinks to 7 entries and no Nothing slot reaches the collection.
            If k - 1 < Grid.Columns.Count - 2 Then
                ReDim Preserve pp(k - 1)
            End If

            Dim props = New PropertyDescriptorCollection(pp)
            Dim ep As ExpressionEvaluator = Nothing


            Try
                ' Criteria that cannot be bound to these properties fail here, and the method
                ' shows a message and returns before any selection is touched.
                ep = New ExpressionEvaluator(props, filterstring, CaseSensitive)
            Catch ex As Exception
                DXMessageBox.Show(Core.Resources.CompareOpInvalidCondition)
                Return
            End Try


            If Not PreservePreviousSelection Then
                ClearSelection()
            End If

            ' Raised before selection changes begin; it is reset here only on the evaluation-error
            ' path.
            SelectByKeyboard = True

            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
            Dim FirstSelectedRowHandle As Integer = -1
            ' BeginSelection and EndSelection batch the changes so selection notifications are not
            ' raised row by row.
            Grid.BeginSelection()

            For ii As Integer = 0 To Grid.VisibleRowCount - 1
                cc = Grid.GetRowHandleByVisibleIndex(ii)
                ' Negative handles are group rows and are skipped.
                If cc >= 0 Then
                    Dim listIndex As Integer = Grid.GetListIndexByRowHandle(cc)
                    Dim dc As Object = Grid.GetRow(cc)

                    Try
                        If ep.Fit(dc) Then
                            If SelectMode Then
                                SelectItem(cc)
                            Else
                                UnSelectItem(cc)
                            End If
                            If FirstSelectedRowHandle = -1 Then
                                FirstSelectedRowHandle = cc
                            End If
                        ElseIf Not PreservePreviousSelection AndAlso SelectedRows.Contains(listIndex) Then
                            UnSelectItem(cc)
                        End If

                    Catch ex As Exception
                        ' An evaluation error on a row closes the batch, restores the cursor and
                        ' flag, and keeps rows already changed.
                        Grid.EndSelection()
                        DXMessageBox.Show("Invalid conditions! Break in rows")
                        SelectByKeyboard = False
                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        Return
                    End Try

                End If


            Next
            Grid.EndSelection()

            bRowSelectedChanged = True
            UpdateSelected(False)

            ' Focus moves to the first matching row; in tree view the grid's SelectedItem is
            ' cleared after focusing.
            If FirstSelectedRowHandle <> -1 Then
                If Grid.View Is xView Then
                    xView.FocusedRowHandle = FirstSelectedRowHandle
                ElseIf Grid.View Is xTreeView Then
                    xTreeView.FocusedRowHandle = FirstSelectedRowHandle
                    Grid.SelectedItem = Nothing
                End If

            End If

            System.Windows.Input.Mouse.OverrideCursor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Table view uses grid selection and tree view checks the node; any other view, such as card
    ''' view, is left unchanged.
    ''' </summary>
    Private Sub SelectItem(rowhandle As Integer)
        If Grid.View Is xView Then
            Grid.SelectItem(rowhandle)
        ElseIf Grid.View Is xTreeView Then
            xTreeView.GetNodeByRowHandle(rowhandle).IsChecked = True
        End If
    End Sub

    Private Sub UnSelectItem(rowhandle As Integer)
        If Grid.View Is xView Then
            Grid.UnselectItem(rowhandle)
        ElseIf Grid.View Is xTreeView Then
            xTreeView.GetNodeByRowHandle(rowhandle).IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' In tree view, a row counts as selected when its node is checked.
    ''' </summary>
    Private Function IsRowSelected(rowhandle As Integer) As Boolean
        If Grid.View Is xTreeView Then
            Return xTreeView.GetNodeByRowHandle(rowhandle).IsChecked.Value

        Else
            Return Grid.View.IsRowSelected(rowhandle)
        End If

    End Function

    Private Function GetOriginalColumnName(Colname As String) As String
        ' Removes each prefix wherever it occurs in the name, not only at the start; "SUM_Amount"
        ' becomes "Amount".
        Colname = Replace(Colname, "SUM_", "")
        Colname = Replace(Colname, "GBY_", "")
        Colname = Replace(Colname, "AVG_", "")
        Colname = Replace(Colname, "MAX_", "")
        Colname = Replace(Colname, "MIN_", "")
        Return Colname
    End Function


    ''' <summary>
    ''' Checks run in order: helper columns, the "_GroupQuantity" count column, an exact match, then
    ''' the name with aggregate prefixes removed; "AVG_Price" resolves to the type of "Price" when
    ''' that column exists.
    ''' </summary>
    Public Overloads Function GetColumntype(ColName As String) As DataColumnType
        If ColName = "Selected" OrElse ColName = "IsLeaf" Then
            Return DataColumnType.Unknown
        ElseIf ColName = "_GroupQuantity" Then
            Return DataColumnType.Decimal
        ElseIf idv.Columns.Contains(ColName) Then
            Return idv.GetColumnType(ColName)
        Else
            ColName = GetOriginalColumnName(ColName)
            If idv.Columns.Contains(ColName) Then
                Return idv.GetColumnType(ColName)
            Else
                Return DataColumnType.Unknown
            End If
        End If

    End Function

    ''' <summary>
    ''' These accessors expose the panel's inner controls and status bar contents to outside code.
    ''' </summary>
    Public Function InnerGrid() As GridControl

        Return Grid

    End Function

    Public Function InnerRibbonControl() As DevExpress.Xpf.Ribbon.RibbonControl
        Return Me.RibbonControl

    End Function

    Public Function InnerDetailsPanel() As LayoutPanel
        Return Me.DetailsPanel
    End Function

    Public Function StatusBarSelectedRowsContent() As Object
        Return Me.StatusBarSelectedRows.Content
    End Function

    Public Function StatusBarCurrentRowContent() As Object
        Return Me.StatusBarCurrentRow.Content
    End Function

    Public Function InnerRibbonDefaultPageCategory() As DevExpress.Xpf.Ribbon.RibbonDefaultPageCategory
        Return Me.RibbonDefaultPageCategory
    End Function

    Public Function InnerDataViewDeleteButtonItem() As BarButtonItem
        Return bDataViewDelete
    End Function

    Public Function InnerReportDetailCheckItem() As BarCheckItem
        Return chkReportDetail
    End Function


    Private Sub ShowTooltip(sender As Object, e As MouseEventArgs)
        ' The tooltip comes from idv for the hovered element and is shown only when the sender is
        ' an Image; it opens at once below the image and stays open until CloseToolTip runs.
        Dim tooltipContent As ToolTip = idv.GetButtonsToolTip(sender)
        Dim MyImage As Image = TryCast(sender, Image)
        If Not IsNothing(tooltipContent) AndAlso Not IsNothing(MyImage) Then
            MyImage.ToolTip = tooltipContent
            DirectCast(MyImage.ToolTip, ToolTip).StaysOpen = True
            DirectCast(MyImage.ToolTip, ToolTip).Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
            DirectCast(MyImage.ToolTip, ToolTip).PlacementTarget = MyImage
            DirectCast(MyImage.ToolTip, ToolTip).IsOpen = True
            e.Handled = True
        End If
    End Sub

    Private Sub CloseToolTip(sender As Object, e As MouseEventArgs)
        ' The sender must be a FrameworkElement; only an existing tooltip is closed.
        Dim Image As FrameworkElement = CType(sender, FrameworkElement)

        If Not IsNothing(Image.ToolTip) Then
            DirectCast(Image.ToolTip, ToolTip).IsOpen = False
        End If

    End Sub

#End Region

#Region "Layout"

    Private Sub SaveLayoutClick(sender As Object, e As ItemClickEventArgs)

        Dim dlg = New DialogWindow(Nothing)

        dlg.Title = Core.Resources.LayoutTitle

        ' The name box is prefilled with the current layout caption, or left empty when the
        ' default layout is applied.
        dlg.AddButtonEditControl("LayoutCaption", Core.Resources.Name, 50, True, 1)

        dlg("LayoutCaption") =
            If(CurrentLayout = "Default", "", CurrentLayout)

        If dlg.ShowDialog() = True Then


            Dim LayoutCaption As String = CStr(dlg("LayoutCaption")).Trim()

            Dim memstr As New IO.MemoryStream
            ' The grid layout is serialized to memory and kept as Base64 text, the form in which
            ' layouts are stored and later restored.
            Grid.SaveLayoutToStream(memstr)
            sLayout = Convert.ToBase64String(memstr.ToArray)

            Dim vtype As DataViewTypes
            ' An unrecognised view is recorded as TableView.
            If Grid.View Is xView Then
                vtype = DataViewTypes.TableView
            ElseIf Grid.View Is xTreeView Then
                vtype = DataViewTypes.TreeView
            ElseIf Grid.View Is xCardView Then
                vtype = DataViewTypes.CardView
            Else
                vtype = DataViewTypes.TableView

            End If

            ' The cache changes only when the store succeeds: an entry with the same Tag is
            ' overwritten, otherwise a new item is added with Caption and Tag both set to the
            ' name.
            If StoreLayoutValues(LayoutCaption, sLayout, vtype) Then
                Dim index = FindLayoutByKey(LayoutCaption)
                If (index > -1) Then
                    arrLayouts(index).sLayout = sLayout
                    arrLayouts(index).Type = vtype
                Else
                    arrLayouts.Add(New GridLayoutItem With {.Caption = LayoutCaption, .Tag = LayoutCaption, .Type = vtype,
                                                             .sLayout = sLayout})
                End If
            End If

        End If
        ' Runs whether or not the dialog was confirmed.
        SetBarStates()

    End Sub

    Private Sub LoadLayoutClick(sender As Object, e As ItemClickEventArgs)


        Dim dlg = New DialogWindow(Nothing) With {.Title = Core.Resources.LayoutTitle}

        ' The layout list is shown read-only: no add, duplicate, delete or edit, and no cell
        ' navigation.
        Dim grd As DocumentGridControl = dlg.AddGridControl("Layouts")
        FillGrid(grd)
        With grd
            .ButtonAdd.Visibility = Visibility.Collapsed
            .ButtonDublicate.Visibility = Visibility.Collapsed
            .ButtonDelete.Visibility = Visibility.Collapsed
            .Grid.View.NavigationStyle = GridViewNavigationStyle.None
            .AllowDelete = False
            .AllowAdd = False
            .AllowDublicate = False
            .AllowEdit = False
        End With
        ' A double-click loads the current row directly; LoadGridLayout closes the dialog itself.
        AddHandler grd.MouseDoubleClick, AddressOf LoadGridLayout

        AddHandler dlg.Activated, AddressOf FocusGrid

        If dlg.ShowDialog() = True Then
            ' Confirming with OK loads whichever row is current.
            LoadGridLayout(grd, Nothing)
        End If

    End Sub

    Private Sub LoadGridLayout(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        ' The sender's current row is looked up in arrLayouts by Tag; if it is missing or not
        ' found, nothing changes.
        Dim layout As GridLayoutItem =
                CType(CType(sender, DocumentGridControl).Grid.CurrentItem, GridLayoutItem)

        If layout IsNot Nothing Then

            Dim arrIndex = FindLayoutByKey(layout.Tag)
            If arrIndex > -1 Then
                ' This local value hides the shared sLayout field and leaves it unchanged.
                Dim sLayout As String = arrLayouts(arrIndex).sLayout

                ' The dialog is closed before the layout is applied; when called after ShowDialog
                ' returns, the window is still found and closed again.
                Dim dlgwindow As DialogWindow = TryCast(Window.GetWindow(sender), DialogWindow)
                If Not IsNothing(dlgwindow) Then
                    dlgwindow.Close()
                End If

                ' The layout is restored first, then the grid switches to the view type stored
                ' with it.
                Grid.RestoreLayoutFromStream(New IO.MemoryStream(Convert.FromBase64String(sLayout)))
                CurrentLayout = arrLayouts(arrIndex).Caption

                Select Case arrLayouts(arrIndex).Type
                    Case DataViewTypes.TableView

                        If Not Grid.View Is xView Then
                            Grid.View = xView
                        End If

                    Case DataViewTypes.TreeView

                        If Not Grid.View Is xTreeView Then
                            Grid.View = xTreeView
                        End If

                    Case DataViewTypes.CardView
                        If Grid.View IsNot xCardView Then
                            Grid.View = xCardView
                        End If

                End Select

                ' The Selected helper column is hidden after every load, whatever the restored
                ' layout contains.
                If Grid.Columns("Selected").Visible = True Then
                    Grid.Columns("Selected").Visible = False
                End If

                SetBarStates()
                SetTotalSummariesSettings()

            End If
        End If
    End Sub

    Private Sub RestoreDefaultLayoutClick(sender As Object, e As ItemClickEventArgs)

        If Not DefaultLayout.Trim() = "" Then
            ' Selection is cleared before the default layout replaces the column setup.
            ClearSelection()
            Grid.RestoreLayoutFromStream(New IO.MemoryStream(Convert.FromBase64String(DefaultLayout)))
            CurrentLayout = "Default"
            If Not IsNothing(DefaultView) Then
                ' Summary settings are applied before the default view is reassigned.
                SetTotalSummariesSettings()
                Grid.View = DefaultView
            End If
        End If
    End Sub

    Private Sub EditLayoutClick(sender As Object, e As ItemClickEventArgs)
        Dim dlg = New DialogWindow(Nothing) With {.Title = Core.Resources.LayoutTitle}

        ' Captions can be edited and rows deleted, but not added, duplicated or dropped.
        Dim grd As DocumentGridControl = dlg.AddGridControl("Layouts")
        FillGrid(grd)

        With grd
            .ButtonAdd.Visibility = Visibility.Collapsed
            .ButtonDublicate.Visibility = Visibility.Collapsed
            .AllowDelete = True
            .AllowAdd = False
            .AllowDrop = False
            .AllowDublicate = False
            .AllowEdit = True
        End With
        AddHandler dlg.WindowValidation, AddressOf LayoutWindowEditValidation

        If dlg.ShowDialog() = True Then
            ' Tag-to-caption map built from the rows left after editing; it drives both the delete
            ' and rename passes.
            Dim Captions As New Dictionary(Of String, String)
            With grd.Grid
                For i = 0 To .VisibleRowCount - 1
                    Dim rowHandle As Integer = .GetRowHandleByVisibleIndex(i)
                    Dim Caption As String = CStr(.GetCellValue(rowHandle, .Columns("Caption"))).Trim()
                    Dim Tag As String = CStr(.GetCellValue(rowHandle, .Columns("Tag"))).Trim()
                    Captions.Add(Tag, Caption)
                Next

                Try
                    Settings.CheckConnectionState()
                    'DeleteLayout
                    For Each item As GridLayoutItem In arrLayouts
                        ' Any cached layout whose Tag is no longer in the grid was deleted in the
                        ' dialog and is removed from the store.
                        If Not Captions.ContainsKey(item.Tag) Then
                            Settings.HostingEnvironment.BOS.CSBase.IsDeleteLayoutRow(
                             Settings.HostingEnvironment.BOS.UserId, idv.Name, item.Tag)
                        End If
                    Next
                    'UpdateLayout
                    For Each item As GridLayoutItem In arrLayouts
                        If Captions.ContainsKey(item.Tag) Then
                            ' Unchanged captions are skipped; a renamed layout is deleted and
                            ' stored again under its new caption, with the same layout text and
                            ' view type, only if its row exists and the delete succeeds.
                            If Captions(item.Tag) = item.Caption Then
                                Continue For
                            End If

                            If Settings.HostingEnvironment.BOS.CSBase.ExistsLayoutRow(
                                Settings.HostingEnvironment.BOS.UserId, idv.Name, item.Tag) AndAlso
                                        Settings.HostingEnvironment.BOS.CSBase.IsDeleteLayoutRow(
                                        Settings.HostingEnvironment.BOS.UserId, idv.Name, item.Tag) Then

                                Dim NewCaption As String = Captions(item.Tag)
                                Dim sLayout As String = item.sLayout
                                StoreLayoutValues(NewCaption, sLayout, item.Type)
                            End If
                        End If
                    Next
                Catch ex As Exception
                    ' Errors go to the hosting error handler, and LoadLayouts still runs to
                    ' rebuild arrLayouts from the store.
                    Settings.HostingEnvironment.ErrorHandler(ex)
                End Try
                LoadLayouts()

            End With

        End If
        ' Bar states are refreshed whether or not the dialog was confirmed.
        SetBarStates()

    End Sub

#End Region

End Class
