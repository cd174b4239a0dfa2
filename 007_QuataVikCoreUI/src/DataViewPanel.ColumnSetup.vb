' Sets up a grid-based document panel from the data view object idv. PopulateColumns restores
' per-view column widths, panel sizes, grouping and header options from the current user's
' registry. It then appends one grid column per view column, choosing the editor, template and
' summaries by column type. LoadLayouts fetches saved layouts from the server, and the remaining
' members set the caption, expose the view's flags and forward row lookups, updates and adds.
' SetTotalSummariesSettings only touches summaries already in the grid, so it affects those made
' by PopulateColumns only when called after it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.Themes
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.Spreadsheet
Imports DevExpress.Xpf.Utils
Imports Newtonsoft.Json

Partial Public Class DataViewPanel
    Inherits DocumentPanel
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Limits row expansion by depth. A DesiredLevel of -1 allows every row and returns without
    ''' marking the event handled. Otherwise rows whose level reaches DesiredLevel - 1 are blocked:
    ''' with DesiredLevel 2, a level 0 row may expand but level 1 and deeper rows may not.
    ''' </summary>
    Private Sub PreventExpandingRow(sender As Object, e As RowAllowEventArgs)
        Dim lvl = xView.DesiredLevel
        If lvl = -1 Then
            e.Allow = True
            Return
        End If
        lvl -= 1
        Dim rowLevel = Grid.GetRowLevelByRowHandle(e.RowHandle)
        If rowLevel >= lvl Then
            e.Allow = False
        Else
            e.Allow = True
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Takes the caption and tooltip from the row schema's extension handler, which is first given
    ''' the hosting BOS and the schema parameters. Each value falls back to the view's own one
    ''' separately, only when it is Nothing, so an empty string from the handler is kept.
    ''' </summary>
    Friend Sub SetCaption()
        Dim sCaption As String = Nothing
        Dim sToolTip As String = Nothing

        Dim ers = idv.RowSchema()
        If ers IsNot Nothing Then
            Dim h = ers.ExtentionHandler
            If h IsNot Nothing Then
                h.SetBOS(Settings.HostingEnvironment().BOS)
                h.SetParameters(ers.Parameters)
                sCaption = h.Caption
                sToolTip = h.CaptionToolTip
            End If
        End If
        If sCaption Is Nothing Then sCaption = idv.Caption()
        Caption = sCaption
        If sToolTip Is Nothing Then sToolTip = idv.CaptionToolTip
        ToolTip = sToolTip
    End Sub

    ''' <summary>
    ''' Converts a data source list index to a row handle and selects it only if it is not already
    ''' selected; nothing else in the selection is changed here.
    ''' </summary>
    Friend Sub UpdateSelectedRow(v As Integer)
        Dim rowhandle = Grid.GetRowHandleByListIndex(v)
        If Not Grid.View.IsRowSelected(rowhandle) Then Grid.SelectItem(rowhandle)
    End Sub

    ''' <summary>
    ''' Looks up the theme's row style for the current application theme. If that lookup throws, it
    ''' retries with no theme name, and it returns Nothing if the retry also throws, so callers must
    ''' accept Nothing.
    ''' </summary>
    Public Shared Function GetGridThemeRowStyle() As Style
        Dim styleRowKey = New GridRowThemeKeyExtension() With {.ResourceKey = GridRowThemeKeys.RowStyle, .ThemeName = DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName}
        Try
            Return DirectCast(QuataVik.Core.UI.Settings.HostingEnvironment.FindResource(styleRowKey), Style)
        Catch ex As Exception
            styleRowKey.ThemeName = Nothing
            Try
                Return DirectCast(QuataVik.Core.UI.Settings.HostingEnvironment.FindResource(styleRowKey), Style)
            Catch xx As Exception
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Same two-step lookup as GetGridThemeRowStyle, using the same key type but asking for the
    ''' cell style.
    ''' </summary>
    Public Shared Function GetGridCellStyle() As Style
        Dim styleRowKey = New GridRowThemeKeyExtension() With {.ResourceKey = GridRowThemeKeys.CellStyle, .ThemeName = DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName}
        Try
            Return DirectCast(QuataVik.Core.UI.Settings.HostingEnvironment.FindResource(styleRowKey), Style)
        Catch ex As Exception
            styleRowKey.ThemeName = Nothing
            Try
                Return DirectCast(QuataVik.Core.UI.Settings.HostingEnvironment.FindResource(styleRowKey), Style)
            Catch xx As Exception
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Appends a grid column for each view column after any columns already in the grid. Sizes,
    ''' flags and widths are read from the registry first, because the column loop depends on
    ''' ColHeadersShowIn2lines and on the saved widths.
    ''' </summary>
    Private Sub PopulateColumns()
        Dim headersIn2Lines As Boolean
        Dim ColsWidth As New Dictionary(Of String, Double)

        idv.SetTransactionsPanelsDefaultSize(TotalsPanelHeight, TotalsPanelRightWidth)

        If Not String.IsNullOrWhiteSpace(idv.Name) Then
            ' The key is opened read-only under the user's settings path as DataView\<view
            ' name>\Columns. When it is absent, the widths, grouping and position stay at their
            ' defaults and prizShowTotalsAtRight is not set here.
            Dim reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\DataView\" & idv.Name & "\Columns", False)
            If reg IsNot Nothing Then
                For Each v As String In reg.GetValueNames
                    Dim n As Double
                    ' Every value name in the key is tried as a column width, including the option
                    ' values read below, and only positive numbers are kept. "120" becomes 120,
                    ' while "0" or text that is not a number is dropped.
                    If Double.TryParse(reg.GetValue(v, "0").ToString(), n) Then If n > 0 Then ColsWidth.Add(v, n)
                Next
                ' CBool of a missing value (Nothing) is False, so an absent AutoWidth or
                ' ColHeadersIn2Lines means off.
                IsAutoWidthMode = CBool(reg.GetValue("AutoWidth"))
                headersIn2Lines = CBool(reg.GetValue("ColHeadersIn2Lines"))
                GroupingInfoJson = reg.GetValue("Grouping")
                ' The current width is passed as the default, so a missing value parses back to
                ' itself. A stored value that does not parse sets it to 0, which the size checks
                ' below then skip.
                Double.TryParse(reg.GetValue("TotalsPanelRightWidth", TotalsPanelRightWidth).ToString(), TotalsPanelRightWidth)
                Double.TryParse(reg.GetValue("TotalsPanelHeight", TotalsPanelHeight).ToString(), TotalsPanelHeight)
                If IsNothing(GroupingInfoJson) Then GroupingInfoJson = ""
                ' A stored position overrides the view's default. Any value other than "Bottom"
                ' puts the totals panel at the right.
                Dim str As String = reg.GetValue("TransactionsControlDefaultPosition")
                If str Is Nothing Then
                    prizShowTotalsAtRight = idv.TransactionsControlDefaultPosition <> "Bottom"
                Else
                    prizShowTotalsAtRight = str <> "Bottom"
                End If
                reg.Close()
            End If
        End If

        ' Only positive sizes are applied, so 0 from a failed parse leaves the panel size as it
        ' was.
        If TotalsPanelRightWidth > 0 Then TotalsPanelRight.ItemWidth = New GridLength(TotalsPanelRightWidth)
        If TotalsPanelHeight > 0 Then TotalsPanel.ItemHeight = New GridLength(TotalsPanelHeight)
        ColHeadersShowIn2lines = headersIn2Lines

        ' Existing columns are renumbered 0..n-1 and new columns continue the sequence. With 3
        ' existing columns, the first view column gets 3. Every existing column must be a
        ' MyGridColumn or the loop's cast throws.
        Grid.Columns.BeginUpdate()
        Dim i = 0
        For Each c As MyGridColumn In Grid.Columns
            c.ColVisibleIndex = i
            i += 1
        Next
        For Each dc As DataViewColumn In idv.Columns.ViewList
            Dim xc = New MyGridColumn
            With xc
                .ColVisibleIndex = i
                i += 1
                .IsSelected = True

                .Name = dc.Name
                .FieldName = dc.Source
                .Header = dc.Caption
                .Visible = dc.Visible

                ' The editor can be activated, but ReadOnly keeps the values from being changed.
                .AllowEditing = DevExpress.Utils.DefaultBoolean.True
                .ReadOnly = True
                .AutoFilterCondition = AutoFilterCondition.Contains
                .AllowColumnFiltering = DevExpress.Utils.DefaultBoolean.True
                .FilterPopupMode = FilterPopupMode.CheckedList

                If ColHeadersShowIn2lines Then .HeaderTemplate = Resources("Column2RowHeaderTemplate") Else .HeaderTemplate = Nothing

                'Align/UnboundType
                If dc.Format = "Color" Then
                    ' The type branches below can still replace these settings. For example, a
                    ' Color column whose type is Unknown and has no converter ends with the button
                    ' template and editing allowed.
                    .CellTemplate = (TryCast(Resources("ColorConverterTemplate"), DataTemplate))
                    .UnboundType = DevExpress.Data.UnboundColumnType.Object
                    .AllowEditing = DevExpress.Utils.DefaultBoolean.False
                End If
                ' A converter binds the column by name, two-way through that converter, and skips
                ' the type-based editor setup entirely.
                If dc.Converter IsNot Nothing Then
                    Dim bind = New Binding(dc.Name)
                    bind.Converter = dc.Converter
                    bind.Mode = BindingMode.TwoWay
                    .Binding = bind
                    If dc.Format = "Image" Then
                        .CellTemplate = (TryCast(Resources("ColumnToImage"), DataTemplate))
                        .UnboundType = DevExpress.Data.UnboundColumnType.Object
                        .AllowEditing = DevExpress.Utils.DefaultBoolean.False
                    End If
                Else
                    ' Without a converter, the editor is chosen from the column type reported by
                    ' the view.
                    Select Case idv.GetColumnType(dc.Name)
                        Case DataColumnType.Unknown
                            ' Unknown-typed columns show either an image editor capped at 100 wide
                            ' or the button template, and both become unbound Object columns.
                            If dc.Format = "LargeImage" Then
                                Dim colEdit As New DevExpress.Xpf.Editors.Settings.ImageEditSettings()
                                colEdit.MaxWidth = 100
                                .EditSettings = colEdit
                            Else
                                .CellTemplate = (TryCast(Resources("ButtonColumn"), DataTemplate))
                                .AllowEditing = DevExpress.Utils.DefaultBoolean.True
                            End If
                            .UnboundType = DevExpress.Data.UnboundColumnType.Object
                        Case DataColumnType.String
                            .AutoFilterCondition = AutoFilterCondition.Contains
                            Dim colEdit As New DevExpress.Xpf.Editors.Settings.TextEditSettings()
                            .EditSettings = colEdit
                            ' VB string comparison treats Nothing as equal to String.Empty, so a
                            ' format of Nothing also leaves the editor's default display format.
                            If dc.Format <> String.Empty Then
                                .EditSettings.DisplayFormat = dc.Format
                            End If
                            colEdit.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
                            If dc.isDynamic Then .UnboundType = DevExpress.Data.UnboundColumnType.String
                        ' Dates default to day/month/two-digit year. The width comes from
                        ' SizeCalculator and is flagged as specified, and the Excel filter popup
                        ' replaces the checked list only when IsFilterPopupModeExcel is set.
                        Case DataColumnType.Date
                            Dim colEdit As New DevExpress.Xpf.Editors.Settings.DateEditSettings()
                            .EditSettings = colEdit
                            If dc.Format = String.Empty Then
                                .EditSettings.DisplayFormat = "dd/MM/yy"
                            Else
                                .EditSettings.DisplayFormat = dc.Format
                            End If
                            colEdit.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
                            If dc.isDynamic Then .UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                            .Width = SizeCalculator.WidthForDate(False)
                            .IsColumnWidthSpecified = True
                            If IsFilterPopupModeExcel Then .FilterPopupMode = FilterPopupMode.Excel
                        ' Decimal columns are right-aligned, use the PopupCalcEditExt display
                        ' template and default to the GetCurrencyFormat(16, 0) format. Dynamic
                        ' ones are unbound as Integer.
                        Case DataColumnType.Decimal
                            Dim colEdit As New DevExpress.Xpf.Editors.Settings.TextEditSettings()
                            .EditSettings = colEdit
                            .DisplayTemplate = CType(FindResource(New ComponentResourceKey(GetType(PopupCalcEditExt), "ColumnDisplayTemplate")), ControlTemplate)
                            If dc.Format = String.Empty Then
                                .EditSettings.DisplayFormat = DecimalExtension.GetCurrencyFormat(16, 0)
                            Else
                                .EditSettings.DisplayFormat = dc.Format
                            End If
                            colEdit.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right
                            If dc.isDynamic Then .UnboundType = DevExpress.Data.UnboundColumnType.Integer
                        Case DataColumnType.Decimal
                            Dim colEdit As New DevExpress.Xpf.Editors.Settings.TextEditSettings()
                            .EditSettings = colEdit
                            .DisplayTemplate = CType(FindResource(New ComponentResourceKey(GetType(PopupCalcEditExt), "ColumnDisplayTemplate")), ControlTemplate)
                            If dc.Format = String.Empty Then
                                .EditSettings.DisplayFormat = DecimalExtension.GetCurrencyFormat(16, 2)
                            Else
                                .EditSettings.DisplayFormat = dc.Format
                            End If
                            .Width = SizeCalculator.WidthForNumber(16)
                            .IsColumnWidthSpecified = True
                            colEdit.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right
                            If dc.isDynamic Then .UnboundType = DevExpress.Data.UnboundColumnType.Decimal
                        ' Boolean columns are marked isBooleanBased and drawn with the boolean
                        ' cell template instead of an edit-settings editor.
                        Case DataColumnType.Boolean
                            .isBooleanBased = True
                            .CellTemplate = CType(Resources("GridBooleanCelltemplate"), DataTemplate)
                            If dc.isDynamic Then .UnboundType = DevExpress.Data.UnboundColumnType.Boolean
                        Case Else
                            .UnboundType = DevExpress.Data.UnboundColumnType.Object
                    End Select
                End If

                ' Every column, whatever its type, gets the same header customization area and
                ' summary content style.
                .HeaderCustomizationAreaTemplate = Resources("ColumnTemplate")
                .TotalSummaryContentStyle = Resources("SelectedSummaryStyle")

                ' Each new column reports SortIndex changes to SortIndexChanged through the
                ' dependency property descriptor.
                ComponentModel.DependencyPropertyDescriptor.FromProperty(ColumnBase.SortIndexProperty, GetType(MyGridColumn)).AddValueChanged(xc, AddressOf SortIndexChanged)
                ' A saved width overrides the type default. A Date column stored as 150 ends at
                ' 150 instead of the SizeCalculator width, and the flag records that some width
                ' came from the registry.
                If ColsWidth.ContainsKey(.Name.Trim()) Then
                    .Width = ColsWidth(.Name.Trim())
                    ColumnsWidthRestoredFromRegister = True
                End If
                Grid.Columns.Add(xc)
                ' Qualifying columns get a custom recursive "SelectedSum" total, which is visible
                ' only for footer-sum columns. It is skipped when FindTotalSummary already reports
                ' one for the field, so rerunning does not duplicate it.
                If dc.FooterSum OrElse idv.GetColumnType(dc.Name) = DataColumnType.Decimal OrElse idv.GetColumnType(dc.Name) = DataColumnType.Decimal Then
                    If FindTotalSummary(xc.FieldName, True) = False Then
                        Dim f = New GridSummaryItem()
                        TreeListSummarySettings.SetIsRecursive(f, True)
                        f.FieldName = xc.FieldName
                        ' The display format is copied from the EditSettings set by the string,
                        ' date or money branches above, when the column has them.
                        f.DisplayFormat = xc.EditSettings?.DisplayFormat
                        f.Tag = "SelectedSum"
                        f.SummaryType = DevExpress.Data.SummaryItemType.Custom
                        f.Visible = dc.FooterSum
                        Grid.TotalSummary.Add(f)
                    End If
                    ' Footer-sum columns also get a plain Sum group summary shown in the column,
                    ' paired with a non-recursive total Sum. Both are skipped when
                    ' FindTotalSummary reports an existing one.
                    If dc.FooterSum And FindTotalSummary(xc.FieldName, False) = False Then
                        Dim f = New GridSummaryItem()
                        f.FieldName = xc.FieldName
                        f.DisplayFormat = xc.EditSettings?.DisplayFormat
                        f.SummaryType = DevExpress.Data.SummaryItemType.Sum
                        f.ShowInColumn = xc.Name
                        Grid.GroupSummary.Add(f)
                        Dim f1 = New GridSummaryItem()
                        TreeListSummarySettings.SetIsRecursive(f1, False)
                        f1.FieldName = xc.FieldName
                        f1.DisplayFormat = xc.EditSettings?.DisplayFormat
                        f1.SummaryType = DevExpress.Data.SummaryItemType.Sum
                        Grid.TotalSummary.Add(f1)
                        ' The group summary's Visible follows the total's Visible, so hiding the
                        ' total Sum also hides the group Sum.
                        Dim b2 = New Binding("Visible")
                        b2.Source = f1
                        BindingOperations.SetBinding(f, SummaryItemBase.VisibleProperty, b2)
                    End If
                End If
            End With
        Next
        ' Ends the batch opened by BeginUpdate, so the grid processes all added columns together.
        Grid.Columns.EndUpdate()
    End Sub
    ''' <summary>
    ''' Makes every non-custom total summary non-recursive, leaving the custom SelectedSum totals
    ''' recursive, then recalculates the totals.
    ''' </summary>
    Private Sub SetTotalSummariesSettings()
        For Each f As GridSummaryItem In Grid.TotalSummary
            If f.SummaryType <> DevExpress.Data.SummaryItemType.Custom Then
                TreeListSummarySettings.SetIsRecursive(f, False)
            End If
        Next
        Grid.UpdateTotalSummary()
    End Sub

    ''' <summary>
    ''' Refills arrLayouts in place with the layouts the server holds for this user and view name;
    ''' the caption serves as both Caption and Tag. A view without a name ends with an empty list.
    ''' </summary>
    Private Sub LoadLayouts()
        If arrLayouts Is Nothing Then
            arrLayouts = New List(Of GridLayoutItem)
        Else
            arrLayouts.Clear()
        End If
        If Not String.IsNullOrWhiteSpace(idv.Name) Then
            Try
                ' The connection check sits inside the Try, so its failures also go to
                ' ErrorHandler. The list then stays empty, or partly filled if the loop failed
                ' midway.
                Settings.CheckConnectionState()
                Dim List = Settings.HostingEnvironment().BOS().CSBase().LoadLayoutList(Settings.HostingEnvironment.BOS().UserId, idv.Name)
                If List IsNot Nothing Then
                    For Each l In List
                        arrLayouts.Add(New GridLayoutItem With {.Caption = l.Caption, .Tag = l.Caption, .Type = l.Type, .sLayout = l.Body})
                    Next
                End If
            Catch ex As Exception
                Settings.HostingEnvironment().ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This and the properties below forward to the data view on each read, with no caching in the
    ''' panel.
    ''' </summary>
    Public ReadOnly Property ReportTitle As String
        Get
            Return idv.ReportTitle()
        End Get
    End Property
    Public ReadOnly Property HelpID As String
        Get
            Return idv.HelpID
        End Get
    End Property

    ''' <summary>
    ''' Replaces the whole details document with a single paragraph holding the report title, in the
    ''' configured fonts.
    ''' </summary>
    Public Sub FillDetail()
        Dim doc = DetailsPanelSc.Document
        doc.Blocks.Clear()
        Dim p As New Paragraph
        Settings.SetFonts(p)
        p.Inlines.Add(New Run(ReportTitle))
        doc.Blocks.Add(p)
    End Sub
    ''' <summary>
    ''' The selection is cleared before the new data source is assigned to the grid.
    ''' </summary>
    Public Sub BindData()
        ClearSelection()
        Grid.ItemsSource = idv.Data
    End Sub
    Public ReadOnly Property DialogSupported As Boolean
        Get
            Return idv.DialogSupported
        End Get
    End Property
    Public ReadOnly Property AllowAdd As Boolean
        Get
            Return idv.AllowAdd
        End Get
    End Property
    Public ReadOnly Property AllowEdit As Boolean
        Get
            Return idv.AllowEdit
        End Get
    End Property
    Public ReadOnly Property AllowView As Boolean
        Get
            Return idv.AllowView
        End Get
    End Property
    Public ReadOnly Property AllowDelete As Boolean
        Get
            Return idv.AllowDelete
        End Get
    End Property
    Public ReadOnly Property AllowCreateCopy As Boolean
        Get
            Return idv.AllowCreateCopy
        End Get
    End Property
    Public ReadOnly Property AllowPreview As Boolean
        Get
            Return idv.AllowPreview
        End Get
    End Property
    Public ReadOnly Property AllowExport As Boolean
        Get
            Return idv.AllowExport
        End Get
    End Property
    Public ReadOnly Property AllowDocumentHistory As Boolean
        Get
            Return idv.AllowDocumentHistory
        End Get
    End Property
    Public ReadOnly Property SearchDelay As Integer
        Get
            Return idv.SearchDelay
        End Get
    End Property

    ''' <summary>
    ''' Any exception from GetRow, for example for an unusable handle, is turned into Nothing.
    ''' </summary>
    Public Function Row(ByVal rowHandle As Integer) As Object
        Try
            Return Grid.GetRow(rowHandle)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the grid's focused row object, or Nothing when no row is focused.
    ''' </summary>
    Public Function FocusedRow() As Object
        Dim r = Grid.GetFocusedRow()
        If Not IsNothing(r) Then Return r Else Return Nothing
    End Function

    ''' <summary>
    ''' Reloads the rows for key and moves focus to the returned index when it is non-negative. It
    ''' then shows the totals panel and refreshes the grid, with inUpdate set while this runs. If
    ''' focusing throws, the method clears inUpdate and returns without the panel update or refresh.
    ''' </summary>
    Public Sub Update(ByVal key As Object, Optional RecalculateSummariesAndUpdateStatus As Boolean = True)
        inUpdate = True
        ' LoadUpdatedRows returns a list index. Only a non-negative index moves focus; other values
        ' leave focus unchanged.
        Dim p = idv.LoadUpdatedRows(key, Me)
        If p >= 0 Then
            Try
                Dim r = Grid.GetRowHandleByListIndex(p)
                Grid.View.FocusedRowHandle = r
            Catch ex As Exception
                inUpdate = False
                Exit Sub
            End Try
        End If
        ShowTotalsPanel()
        ' UpdateMode takes the caller's choice before RefreshData runs.
        UpdateMode = RecalculateSummariesAndUpdateStatus
        Grid.RefreshData()
        inUpdate = False
    End Sub

    ''' <summary>
    ''' The matching rows for the key come straight from the data view.
    ''' </summary>
    Public Function MatchedRows(ByVal key As Object) As List(Of Object)
        Return idv.MatchedRows(key)
    End Function

    ''' <summary>
    ''' Checks the connection and records an operation context made of the view caption and the
    ''' NewAdd text. It then closes any open grid menu before the view performs the add.
    ''' </summary>
    Public Sub Add()
        Settings.CheckConnectionState()
        Settings.HostingEnvironment.BOS().CSBase().StoreOperationContext(idv.Caption(), QuataVik.Core.UI.Resources.NewAdd)
        If ShownGridMenu IsNot Nothing Then ShownGridMenu.ClosePopup()
        idv.Add()
    End Sub

End Class
