' Configures a DevExpress tree list panel from the view definition `itv`. It sets which ribbon
' commands are enabled, configures the tree's behaviour and event handlers, and builds one column
' per entry of `itv.Columns.ViewList`. Each column gets type-specific display settings and
' optional footer summaries, and column widths saved in the current user's registry are restored.
' InitializeTree ends by calling PopulateTreeColumns, which reads the saved widths first and then
' creates each column through GetDXTreeListColumn. Callers can also register ribbon and
' context-menu buttons; a click looks up the button's name in DwpFunctions and runs that entry's
' invoker later on the dispatcher.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Grid
Imports System.Text.RegularExpressions
Imports DevExpress.Xpf.Dialogs
Imports System.Windows.Input
Imports DevExpress.Xpf.LayoutControl
Imports System.Linq.Expressions
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.Grid.TextFormatting

Partial Public Class TreeViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel

    ''' <summary>
    ''' Items gated by the Allow* flags follow those flags, while grouping and mask-selection
    ''' commands are always disabled here. Clear-sort and clear-filter get bindings to the tree
    ''' instead of fixed values, so their enabled state keeps following the tree after this method
    ''' returns.
    ''' </summary>
    Public Sub SetRibbonItemsStates()
        bDataViewAdd.IsEnabled = AllowAdd
        bDataViewEdit.IsEnabled = AllowEdit
        bDataViewCreateCopy.IsEnabled = AllowCreateCopy
        bDataViewDelete.IsEnabled = AllowDelete
        bDataViewCreateCopy.IsEnabled = AllowCreateCopy
        bShowDataViewDialog.IsEnabled = DialogSupported
        bRefreshDataView.IsEnabled = True
        bExportToExcel.IsEnabled = True
        bExpandCollapseNodes.IsEnabled = True

        cmdFind.IsEnabled = True
        cmdAutoFilter.IsEnabled = True
        btnFilterSelected.IsEnabled = True

        bPrintPreview.IsEnabled = True
        bPrint.IsEnabled = True
        bPrintOptions.IsEnabled = True
        cmdShowTransactionsLink.IsEnabled = False
        bDataViewDocument.IsEnabled = AllowPreview
        bExportDocumentExcel.IsEnabled = AllowPreview
        bDocumentHistory.IsEnabled = AllowDocumentHistory

        ' The OneWay binding re-evaluates whenever the tree's SortInfo count changes, and
        ' GroupedToEnabled converts that count into the button's IsEnabled value.
        Dim bnd As New Binding("SortInfo.Count")
        bnd.Source = Me.Tree
        bnd.Mode = BindingMode.OneWay
        bnd.Converter = New GroupedToEnabled()
        bnd.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        cmdClearSort.SetBinding(BarButtonItem.IsEnabledProperty, bnd)

        chkReportDetail.IsEnabled = True
        cmdColumnChooser.IsEnabled = True
        cmdFilter.IsEnabled = True
        cmdGroupPanel.IsEnabled = False
        cmdExpandGroups.IsEnabled = False
        cmdCollapseGroups.IsEnabled = False
        cmdClearGroup.IsEnabled = False
        chkShowGroupSummaryEditor.IsEnabled = False

        ' Same pattern for filtering: FilteredToEnabled maps the tree's current FilterString to
        ' whether clear-filter is enabled.
        bnd = New Binding("FilterString")
        bnd.Source = Me.Tree
        bnd.Mode = BindingMode.OneWay
        bnd.Converter = New FilteredToEnabled()
        bnd.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        btnClearFilter.SetBinding(BarButtonItem.IsEnabledProperty, bnd)

        cmdCopy.IsEnabled = True
        bSelect.IsEnabled = True
        cmdSelectByMask.IsEnabled = False
        cmdUnSelectByMask.IsEnabled = False

        bExportDocumentWord.IsEnabled = AllowPreview
        bExportDocumentExcel.IsEnabled = AllowPreview
        bExportDocumentXML.IsEnabled = AllowExport
        bExportToExcel.IsEnabled = True

        BarButtonHelp.IsEnabled = True

        ' IsChecked is a nullable Boolean, so the auto-filter toggle must hold a value here;
        ' reading .Value of an empty Nullable throws.
        ShowFilterRow = cmdAutoFilter.IsChecked.Value
        ShowOnStatusBar()
    End Sub

#Region "Инициализация TreeView"

    ''' <summary>
    ''' Must run before the tree is used: it sets the hierarchy fields, the view behaviour and the
    ''' event handlers, and then creates the columns.
    ''' </summary>
    Private Sub InitializeTree()
        Tree.AutoGenerateColumns = AutoGenerateColumnsMode.None
        Tree.SelectionMode = MultiSelectMode.Row

        With Tree.View
            ' The tree hierarchy comes from these two fields: a row's ParentFieldName value is
            ' matched against another row's KeyFieldName value.
            .KeyFieldName = itv.KeyFieldName
            .ParentFieldName = itv.ParentFieldName

            .AllowEditing = False
            .AllowResizing = True
            .AllowDrop = False
            .AllowScrollHeaders = True

            .AllowSorting = True
            .AllowBestFit = True
            .BestFitMaxRowCount = BestFitMaxRowCount
            .UseLightweightTemplates = UseLightweightTemplates.All
            .NavigationStyle = GridViewNavigationStyle.Row
            .AutoExpandAllNodes = False
            .AutoScrollOnSorting = True
            .IsColumnChooserVisible = False
            .IsColumnMenuEnabled = True
            .IsRowCellMenuEnabled = True
            .IsTotalSummaryMenuEnabled = True
            .ShowFocusedRectangle = False

            .ShowAutoFilterRow = False
            .ShowTotalSummary = True
            .ShowColumnHeaders = True

            .RowIndent = 22
            .SummariesIgnoreNullValues = True

            ' These handlers connect the view to the rest of the panel; CustomSummary is what
            ' computes the "SelectedSum" footer items created in GetDXTreeListColumn.
            AddHandler .NodeCheckStateChanged, AddressOf VIEW_NodeCheckStateChanged
            AddHandler .FocusedRowHandleChanged, AddressOf VIEW_FocusedRowHandleChanged

            AddHandler .CustomSummary, AddressOf VIEW_TreeCustomSummary
            AddHandler .ShowGridMenu, AddressOf VIEW_ShowGridMenu

            AddHandler .RowDoubleClick, AddressOf VIEW_RowDoubleClick
        End With

        ' Selection is shown as row checkboxes. Because indeterminate state is off, every node is
        ' either checked or unchecked, and whether checking a parent also checks its children
        ' follows the definition.
        Tree.View.UseIndicatorForSelection = True
        Tree.View.ShowCheckboxes = True
        Tree.View.AllowIndeterminateCheckState = False

        Me.Tree.View.AllowRecursiveNodeChecking = itv.AllowRecursiveSelection

        Dim selectedRowStyle As Style = DirectCast(Me.Resources("SelectedRowStyle"), Style)
        Me.Tree.View.RowStyle = selectedRowStyle

        ' A fresh counter object is created on each call, and ShowSelectedCount is attached to its
        ' PropertyChanged event.
        selectedRowsCount = New DataSelectedCount()
        AddHandler selectedRowsCount.PropertyChanged, AddressOf ShowSelectedCount

        Tree.View.ShowNodeImages = False

        ' A node image selector takes priority over an image field. If ShowImage is true but
        ' neither is set, node images stay off.
        If itv.ShowImage Then
            If itv.ImageSelector IsNot Nothing Then
                Tree.View.ShowNodeImages = True
                Tree.View.NodeImageSelector = itv.ImageSelector
            ElseIf Not String.IsNullOrWhiteSpace(itv.ImageFieldName) Then
                Tree.View.ShowNodeImages = True
                Tree.View.ImageFieldName = itv.ImageFieldName
            End If
        End If

        PopulateTreeColumns()
    End Sub

    ''' <summary>
    ''' Width restoration runs before any column exists: widths are matched by column Name, not by
    ''' FieldName.
    ''' </summary>
    Private Sub PopulateTreeColumns()
        Dim columnsWidths As Dictionary(Of String, Double) = GetColumnWidthsFromRegistry()

        ' BeginUpdate/EndUpdate batch the additions so the tree processes the column collection
        ' once, not once per column.
        Tree.Columns.BeginUpdate()
        For Each viewColumn As DataViewColumn In itv.Columns.ViewList
            Dim dxColumn As MyTreeColumn = GetDXTreeListColumn(viewColumn)
            If columnsWidths.ContainsKey(dxColumn.Name) Then
                dxColumn.Width = CType(columnsWidths.Item(dxColumn.Name), GridColumnWidth)
                ' Records that at least one column width came from the registry; a column without
                ' a saved width keeps its default width.
                columnsWidthRestoredFromRegister = True
            End If
            Tree.Columns.Add(dxColumn)
        Next
        Tree.Columns.EndUpdate()
    End Sub

    ''' <summary>
    ''' Creates one read-only, sortable and filterable tree column from a view column. The column's
    ''' appearance is chosen by whether the view column has a converter and, if it does not, by the
    ''' column type reported by `itv`.
    ''' </summary>
    Private Function GetDXTreeListColumn(dvColumn As DataViewColumn) As MyTreeColumn
        Dim tcolumn As New MyTreeColumn

        With tcolumn
            .Name = dvColumn.Name
            .FieldName = dvColumn.Source
            .Header = dvColumn.Caption
            .Visible = dvColumn.Visible
            .ReadOnly = True
            .AllowSorting = DevExpress.Utils.DefaultBoolean.True
            .AllowEditing = DevExpress.Utils.DefaultBoolean.False
            .AllowColumnFiltering = DevExpress.Utils.DefaultBoolean.True
            .AutoFilterCondition = AutoFilterCondition.Contains
            .FilterPopupMode = FilterPopupMode.CheckedList
            .ShowInColumnChooser = True

            ' Converter columns bind to a path equal to the column Name and skip the type switch
            ' below, so they get no EditSettings.
            If dvColumn.Converter IsNot Nothing Then
                Dim b As Binding = New Binding(dvColumn.Name)
                b.Converter = dvColumn.Converter
                b.Mode = BindingMode.TwoWay
                tcolumn.Binding = b
                ' The format string "Image" marks converter columns that render an image through
                ' the ColumnToImage template; sorting, filtering and search are turned off for
                ' them.
                If dvColumn.Format = "Image" Then
                    tcolumn.CellTemplate = TryCast(Me.Resources("ColumnToImage"), DataTemplate)
                    tcolumn.UnboundType = DevExpress.Data.UnboundColumnType.Object
                    tcolumn.AllowEditing = DevExpress.Utils.DefaultBoolean.False
                    tcolumn.AllowSorting = DevExpress.Utils.DefaultBoolean.False
                    tcolumn.AllowSearchPanel = DevExpress.Utils.DefaultBoolean.False
                    tcolumn.AllowColumnFiltering = DevExpress.Utils.DefaultBoolean.False
                    tcolumn.AllowAutoFilter = False
                    tcolumn.AllowResizing = DevExpress.Utils.DefaultBoolean.True
                End If
            Else
                ' Columns without a converter take their editor, alignment and unbound type from
                ' `itv.GetColumnType`. The unbound type is set only for dynamic columns, except in
                ' the fallback case.
                Select Case itv.GetColumnType(dvColumn.Name)

                    ' Button columns display through the ButtonColumn template and allow editing
                    ' so the button stays interactive, but they cannot be sorted, searched or
                    ' filtered.
                    Case DataColumnType.ButtonToolTip
                        .UnboundType = DevExpress.Data.UnboundColumnType.Object
                        .CellTemplate = TryCast(Me.Resources("ButtonColumn"), DataTemplate)
                        .AllowEditing = DevExpress.Utils.DefaultBoolean.True
                        .AllowSorting = DevExpress.Utils.DefaultBoolean.False
                        .AllowSearchPanel = DevExpress.Utils.DefaultBoolean.False
                        .AllowColumnFiltering = DevExpress.Utils.DefaultBoolean.False
                        .AllowAutoFilter = False
                        .AllowResizing = DevExpress.Utils.DefaultBoolean.True

                    Case DataColumnType.String
                        .AutoFilterCondition = AutoFilterCondition.Contains
                        .EditSettings = New TextEditSettings()
                        If Not String.IsNullOrWhiteSpace(dvColumn.Format) Then
                            .EditSettings.DisplayFormat = dvColumn.Format
                        End If
                        .EditSettings.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left

                        ' Dynamic columns are unbound, so the grid is told their value type
                        ' explicitly here.
                        If dvColumn.isDynamic Then .UnboundType = DevExpress.Data.UnboundColumnType.String

                    Case DataColumnType.Date
                        .EditSettings = New DateEditSettings()
                        ' With no format given, dates show as two-digit day, month and year,
                        ' separated by slashes.
                        If String.IsNullOrWhiteSpace(dvColumn.Format) Then
                            .EditSettings.DisplayFormat = "dd/MM/yy"
                        Else
                            .EditSettings.DisplayFormat = dvColumn.Format
                        End If
                        .EditSettings.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left

                        If dvColumn.isDynamic Then .UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                        ' The Excel-style filter popup is applied only to date columns, and only
                        ' when IsFilterPopupModeExcel is set.
                        If IsFilterPopupModeExcel Then .FilterPopupMode = FilterPopupMode.Excel

                    ' Decimal columns use the shared PopupCalcEditExt display template and are
                    ' right-aligned. Without an explicit format, the display format comes from
                    ' DecimalExtension.GetCurrencyFormat(16, 2).
                    Case DataColumnType.Decimal
                        .EditSettings = New TextEditSettings()
                        .DisplayTemplate = CType(FindResource(New ComponentResourceKey(GetType(PopupCalcEditExt), "ColumnDisplayTemplate")), ControlTemplate)
                        If String.IsNullOrWhiteSpace(dvColumn.Format) Then
                            .EditSettings.DisplayFormat = DecimalExtension.GetCurrencyFormat(16, 2)
                        Else
                            .EditSettings.DisplayFormat = dvColumn.Format
                        End If
                        .EditSettings.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right

                        If dvColumn.isDynamic Then tcolumn.UnboundType = DevExpress.Data.UnboundColumnType.Decimal

                    Case DataColumnType.Decimal
                        .EditSettings = New TextEditSettings()
                        .DisplayTemplate = CType(FindResource(New ComponentResourceKey(GetType(PopupCalcEditExt), "ColumnDisplayTemplate")), ControlTemplate)
                        If String.IsNullOrWhiteSpace(dvColumn.Format) Then
                            .EditSettings.DisplayFormat = DecimalExtension.GetCurrencyFormat(16, 0)
                        Else
                            .EditSettings.DisplayFormat = dvColumn.Format
                        End If
                        .EditSettings.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right

                        If dvColumn.isDynamic Then .UnboundType = DevExpress.Data.UnboundColumnType.Integer

                    ' Dynamic columns of unknown type are treated as Boolean.
                    Case DataColumnType.Unknown
                        If dvColumn.isDynamic Then .UnboundType = DevExpress.Data.UnboundColumnType.Boolean

                    ' Every other type becomes an Object unbound column, whether or not it is
                    ' dynamic.
                    Case Else
                        .UnboundType = DevExpress.Data.UnboundColumnType.Object

                End Select
            End If
        End With

        tcolumn.HeaderCustomizationAreaTemplate = CType(Me.Resources("ColumnTemplate"), DataTemplate)
        ' A value-changed listener on SortIndex calls SortIndexChanged whenever the user changes
        ' this column's sort position.
        System.ComponentModel.DependencyPropertyDescriptor.FromProperty(ColumnBase.SortIndexProperty, GetType(MyTreeColumn)).AddValueChanged(tcolumn, AddressOf SortIndexChanged)

        tcolumn.TotalSummaryContentStyle = CType(Me.Resources("SelectedSummaryStyle"), Style)

        Dim [cType] As DataColumnType = itv.GetColumnType(dvColumn.Name)
        ' A custom summary tagged "SelectedSum" is created for footer-sum columns and decimal
        ' columns and is computed by VIEW_TreeCustomSummary. Its visibility equals FooterSum, so a
        ' decimal column without FooterSum still gets the item, but hidden.
        If dvColumn.FooterSum OrElse [cType] = DataColumnType.Decimal OrElse [cType] = DataColumnType.Decimal Then
            Dim summ As New DevExpress.Xpf.Grid.TreeListSummaryItem
            With summ
                .FieldName = tcolumn.FieldName
                ' Converter, Button, Image and fallback columns get no EditSettings above, so
                ' their summary has no display format.
                .DisplayFormat = tcolumn.EditSettings?.DisplayFormat
                .Tag = "SelectedSum"
                .SummaryType = DevExpress.Data.SummaryItemType.Custom
                .Visible = dvColumn.FooterSum
            End With

            Tree.TotalSummary.Add(summ)

            ' Footer-sum columns also get a standard Sum item. Its Visible value is bound to the
            ' custom item, so showing or hiding "SelectedSum" shows or hides the plain total as
            ' well.
            If dvColumn.FooterSum Then
                Dim summ2 As New DevExpress.Xpf.Grid.TreeListSummaryItem
                With summ2
                    .FieldName = tcolumn.FieldName
                    .DisplayFormat = tcolumn.EditSettings?.DisplayFormat
                    .SummaryType = DevExpress.Data.SummaryItemType.Sum
                    .ShowInColumn = tcolumn.Name
                End With

                Tree.TotalSummary.Add(summ2)
                Dim bnd As New Binding("Visible")
                bnd.Source = summ
                BindingOperations.SetBinding(summ2, DevExpress.Xpf.Grid.SummaryItemBase.VisibleProperty, bnd)
            End If
        End If

        Return tcolumn
    End Function

    ''' <summary>
    ''' Reads saved widths from HKCU under
    ''' SettingsHelper.RegistryKey\TreeView\&lt;itv.Name&gt;\Columns, opened read-only. Each value
    ''' name is a column name and each value a width. An empty view name or a missing key yields an
    ''' empty dictionary. Any exception is swallowed, and whatever was read before it is returned.
    ''' </summary>
    Private Function GetColumnWidthsFromRegistry() As Dictionary(Of String, Double)
        Dim columnsWidth As New Dictionary(Of String, Double)
        Dim sWidth As Double

        If String.IsNullOrWhiteSpace(itv.Name) Then Return columnsWidth

        Try
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\TreeView\" & itv.Name & "\Columns", False)
            If key Is Nothing Then Return columnsWidth
            For Each valueName As String In key.GetValueNames()
                ' A value that cannot be parsed is skipped. A value of zero or less is also
                ' skipped, so a stored "0" leaves that column's default width in place.
                If (Double.TryParse(key.GetValue(valueName, "0").ToString(), sWidth)) Then
                    If (sWidth > 0 And Not columnsWidth.ContainsKey(valueName)) Then
                        columnsWidth.Add(valueName, sWidth)
                    End If
                End If
            Next
            key.Close()
        Catch
        End Try

        Return columnsWidth
    End Function

#End Region '   Инициализация TreeView

#Region "Ribbon"

    ''' <summary>
    ''' Groups are kept by CategoryRibbon, and AddRibbonFunction refers to them by the code passed
    ''' here.
    ''' </summary>
    Public Sub AddRibbonMenuGroup(code As String, caption As String, Optional smallImage As String = "")
        CategoryRibbon.AddGroup(code, caption, smallImage)
    End Sub

    ''' <summary>
    ''' Registration is ignored once CategoryRibbon reports filling completed. Otherwise, each image
    ''' is loaded only if a name is given and Settings.GetImage returns something.
    ''' </summary>
    Public Sub AddRibbonFunction(group As String, code As String, caption As String,
                ByVal funcRef As ButtonClickFunction, Optional smallImage As String = "", Optional largeImage As String = "", Optional showInContextMenu As Boolean = False)

        If CategoryRibbon.FillingCompleted Then Return
        Dim fitem As New BarButtonItem With {
            .Content = caption,
            .Name = code
        }
        If Not String.IsNullOrWhiteSpace(smallImage) Then
            Dim im = Settings.GetImage(smallImage, False, "")
            If im IsNot Nothing Then fitem.Glyph = im
        End If
        If Not String.IsNullOrWhiteSpace(largeImage) Then
            Dim im = Settings.GetImage(largeImage, False, "")
            If im IsNot Nothing Then fitem.LargeGlyph = im
        End If
        ' The code is both the button's Name and the DwpFunctions key, which is how
        ' ExecuteUserFunction finds this entry on click. Ribbon entries pass True in the second
        ' argument where context entries pass False.
        DwpFunctions.Add(code, New DwpMenuItem(fitem, True, funcRef, showInContextMenu, False, True))
        AddHandler fitem.ItemClick, AddressOf Me.ExecuteUserFunction
        CategoryRibbon.AddFunction(group, CType(fitem.CreateLink, BarButtonItemLink))
    End Sub

#End Region

#Region "ContextMenu"

    Public Sub AddContextMenuGroup(code As String, caption As String, Optional smallImage As String = "")
        ContextRibbon.AddGroup(code, caption, smallImage)
    End Sub

    ''' <summary>
    ''' Separators go into a context group by its code, between the functions added before and after
    ''' the call.
    ''' </summary>
    Public Sub AddContextSeparator(group As String)
        ContextRibbon.AddSeparator(group)
    End Sub

    ''' <summary>
    ''' Works like AddRibbonFunction but targets ContextRibbon. The DwpMenuItem always gets True in
    ''' the slot where the ribbon version passes showInContextMenu, and the caller's storeOpContext
    ''' and IsEnabled are forwarded.
    ''' </summary>
    Public Sub AddContextFunction(group As String, code As String, caption As String, ByVal funcRef As ButtonClickFunction,
                                                Optional smallImage As String = "", Optional largeImage As String = "", Optional storeOpContext As Boolean = False, Optional IsEnabled As Boolean = True)

        If ContextRibbon.FillingCompleted Then Return
        Dim fitem As New BarButtonItem With {
                    .Content = caption,
                    .Name = code
        }
        If Not String.IsNullOrWhiteSpace(smallImage) Then
            Dim im = Settings.GetImage(smallImage, False, "")
            If im IsNot Nothing Then fitem.Glyph = im
        End If
        If Not String.IsNullOrWhiteSpace(largeImage) Then
            Dim im = Settings.GetImage(largeImage, False, "")
            If im IsNot Nothing Then fitem.LargeGlyph = im
        End If
        DwpFunctions.Add(code, New DwpMenuItem(fitem, False, funcRef, True, storeOpContext, IsEnabled))
        AddHandler fitem.ItemClick, AddressOf Me.ExecuteUserFunction
        ContextRibbon.AddFunction(group, CType(fitem.CreateLink, BarButtonItemLink))
    End Sub

    ''' <summary>
    ''' Any open grid context menu is closed and focus returned to the tree before the function is
    ''' queued. A button whose name is not in DwpFunctions does nothing.
    ''' </summary>
    Private Sub ExecuteUserFunction(sender As Object, e As ItemClickEventArgs)
        Dim fitem As BarButtonItem = TryCast(sender, BarButtonItem)
        If fitem IsNot Nothing Then
            If ShownGridMenu IsNot Nothing Then
                ShownGridMenu.ClosePopup()
                Me.Tree.View.Focus()
            End If

            If DwpFunctions.ContainsKey(fitem.Name) Then
                DwpFunctions(fitem.Name).WindowCaption = itv.Caption()
                ' BeginInvoke queues the invoker on the dispatcher, so it runs after this click
                ' handler and the menu closing have finished, with the window caption taken from
                ' the definition at click time.
                Me.Dispatcher.BeginInvoke(DwpFunctions(fitem.Name).Invoker())
            End If
        End If
    End Sub

#End Region

End Class
