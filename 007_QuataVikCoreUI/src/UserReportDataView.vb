' Shows a user-defined report either as a read-only grid or as a spreadsheet export, driven
' entirely by a report definition loaded from the database. The constructor builds the data
' provider and the view columns, then binds the definition's handler to the same provider and
' server object. ShowDialog builds a parameter window from the definition's UI elements through
' the recursive AddControlToDialog. On OK it fills both DataItemsValues and Parameters, and
' ApplyParametersToDataProvider later hands DataItemsValues to the handler. The two export
' routines share one layout: pick a target path, open a workbook by mode, locate the anchor range,
' then write title, headers, rows, footer sums and borders, and save.
Imports System.Drawing
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Rows are ExtendableRow objects produced by a UserReportDataProvider. View columns are created
''' dynamically in the constructor rather than declared.
''' </summary>
Public Class UserReportDataView
    Inherits DataView(Of ExtendableRow, BusinessObjectsServerBase)

    ''' <summary>
    ''' Loaded once in the constructor and read by nearly every member. Its Handler shares this
    ''' view's data provider and server object, so handler callbacks see the same data the grid
    ''' shows.
    ''' </summary>
    Private UserRepDef As Core.MetaData.UserReportDefinition
    ''' <summary>
    ''' Written only by the DialogSupported getter, which recomputes it on every read, so it never
    ''' holds a stale answer.
    ''' </summary>
    Private mIsDialogSupported As Boolean
    ''' <summary>
    ''' Kept for the handler and for downloading workbook templates in FillTemplate export mode.
    ''' </summary>
    Private MyBos As BusinessObjectsServerBase
    ''' <summary>
    ''' Starts as the definition caption. It may be replaced by the handler's caption after
    ''' parameters are applied, and it is written as the sheet title when ShowCaption is set.
    ''' </summary>
    Private mCaption As String
    ''' <summary>
    ''' Stays Nothing until a parameter dialog is confirmed. It is keyed by the dialog's data item
    ''' keys, not by the parameter names added alongside it.
    ''' </summary>
    Private DataItemsValues As Dictionary(Of String, Object)


    ''' <summary>
    ''' The handler is looked up by the definition's Name and attached to the definition before
    ''' anything else uses it.
    ''' </summary>
    Sub New(UserRepName As String, bos As BusinessObjectsServerBase)
        UserRepDef = Core.MetaData.UserReportDefinition.LoadFromDB(UserRepName, bos, True)
        UserRepDef.Handler = bos.MetaDataInfo.UserReportHandler(UserRepDef.Name)

        ' The provider gets the definition's DataProvider setting and the definition itself. Its
        ' Columns and Schema are both consulted when building view columns below.
        DataProvider = New UserReportDataProvider(bos, UserRepDef.DataProvider, UserRepDef)

        ' View column order follows UserReportColumns. A report column found in neither the
        ' provider's Columns nor a Regular/Calculated schema column is skipped without error.
        For Each c As Core.MetaData.UserReportColumn In UserRepDef.UserReportColumns
            Dim dp As Core.DataColumn = Nothing
            Dim dps As Core.MetaData.ExtendableRowColumn = Nothing

            ' First choice is a provider column: its Source and Type are reused, and the report
            ' caption wins unless it is blank.
            If DataProvider.Columns.TryGetValue(c.Name, dp) Then
                Dim ctr As DataViewColumn = Me.Columns.AddDynamic(c.Name, If(c.Caption = "", dp.Caption, c.Caption), dp.Source, dp.Type)
                ctr.Visible = c.Visible
                ctr.FooterSum = c.FooterSum
            Else
                ' Fallback to a schema column. The schema name serves as both view name and
                ' source, and only this branch copies a display Format.
                If DataProvider.Schema.Columns.TryGetValue(c.Name, dps) AndAlso (dps.SourceType = Core.MetaData.ColumnSourceType.Regular Or dps.SourceType = Core.MetaData.ColumnSourceType.Calculated) Then
                    Dim dctype As DataColumnType
                    ' Schema types are folded into the smaller DataColumnType set. Integer becomes
                    ' Decimal, so integer columns are treated as decimals by the export
                    ' formatting. Any unlisted type becomes Unknown.
                    Select Case dps.Type
                        Case Core.MetaData.ColumnType.String, Core.MetaData.ColumnType.String, Core.MetaData.ColumnType.String
                            dctype = DataColumnType.String
                        Case Core.MetaData.ColumnType.Decimal
                            dctype = DataColumnType.Decimal
                        Case Core.MetaData.ColumnType.Integer
                            dctype = DataColumnType.Decimal
                        Case Core.MetaData.ColumnType.Date
                            dctype = DataColumnType.Date
                        Case Core.MetaData.ColumnType.Boolean
                            dctype = DataColumnType.Boolean
                        Case Else
                            dctype = DataColumnType.Unknown
                    End Select
                    ' Caption precedence matches the first branch: the report column caption if
                    ' non-empty, otherwise the schema caption.
                    Dim ctr As DataViewColumn = Me.Columns.AddDynamic(dps.Name, If(c.Caption <> "", c.Caption, dps.Caption), dps.Name, dctype)
                    ctr.Format = dps.Format
                    ctr.FooterSum = c.FooterSum
                    ctr.Visible = c.Visible
                End If
            End If
        Next

        ' Stored before the handler block so SetBOS below receives it.
        MyBos = bos

        ' The handler is bound to this view's provider and server object, and its conditional
        ' formatting list replaces the view's own.
        With UserRepDef.Handler
            .SetDataProvider(DataProvider)
            .SetBOS(MyBos)
            mCaption = UserRepDef.Caption
            ConditionalFormattingList = .ConditionalFormatting()
        End With


    End Sub

    ''' <summary>
    ''' Returns the current mCaption, which may differ from the definition caption once
    ''' ApplyParametersToDataProvider has run.
    ''' </summary>
    Public Overrides Function Caption() As String
        Return mCaption
    End Function

    ''' <summary>
    ''' The definition name is also used as the handler lookup key and as the dialog window's name.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return UserRepDef.Name
        End Get
    End Property

    ''' <summary>
    ''' Pushes the latest dialog values to the handler, then lets it configure the provider.
    ''' DataItemsValues is Nothing if no dialog was ever confirmed.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        With UserRepDef.Handler
            .SetDataItems(DataItemsValues)
            .OnApplyDataProviderParameters()

            ' The caption is read after the handler applies parameters, so it can be
            ' parameter-dependent. A blank handler caption keeps the previous title.
            Dim tcpn As String = .Caption
            If Not String.IsNullOrWhiteSpace(tcpn) Then
                mCaption = tcpn
            End If

        End With
    End Sub

    ''' <summary>
    ''' True only when the dialog definition has at least one element; a Nothing or empty element
    ''' list both give False.
    ''' </summary>
    Public Overrides ReadOnly Property DialogSupported As Boolean
        Get
            If Not IsNothing(UserRepDef.UserReportDlg.Elements) AndAlso UserRepDef.UserReportDlg.Elements.Count > 0 Then
                mIsDialogSupported = True
            Else
                mIsDialogSupported = False
            End If
            Return mIsDialogSupported
        End Get
    End Property

    ''' <summary>
    ''' Recursive dialog builder. A UIField becomes exactly one editor inside parent (Nothing means
    ''' top level). A UIGroup becomes a layout group whose children are added into it. Any other
    ''' element type is ignored. In refresh mode each editor is prefilled from the current
    ''' Parameters by field name; otherwise it uses the data item's default. A Nothing value in
    ''' either case leaves the editor empty.
    ''' </summary>
    Private Sub AddControlToDialog(dlg As DialogWindow, el As Core.MetaData.UIElement, isRefreshMode As Boolean, Optional parent As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing)


        Dim uif As Core.MetaData.UIField = TryCast(el, Core.MetaData.UIField)
        Dim uig As Core.MetaData.UIGroup = TryCast(el, Core.MetaData.UIGroup)

        If Not IsNothing(uif) Then
            Dim ah As HorizontalAlignment
            ' Alignment is only consumed by the comment-style dropdowns. Unmapped values leave ah
            ' at the enum's default, Left.
            Select Case uif.HorizontalAlignment
                Case Core.MetaData.HorizontalAlignment.Stretch
                    ah = HorizontalAlignment.Stretch
                Case Core.MetaData.HorizontalAlignment.Left
                    ah = HorizontalAlignment.Left
                Case Core.MetaData.HorizontalAlignment.Right
                    ah = HorizontalAlignment.Right
                Case Core.MetaData.HorizontalAlignment.Center
                    ah = HorizontalAlignment.Center
            End Select

            With dlg
                Dim cpn As String
                ' Caption precedence: hidden gives empty, otherwise the field caption, falling
                ' back to the data item's caption when the field caption is blank.
                If uif.HideCaption Then
                    cpn = String.Empty
                Else
                    If String.IsNullOrWhiteSpace(uif.Caption) Then
                        cpn = uif.DataItem.Caption
                    Else
                        cpn = uif.Caption
                    End If
                End If

                ' String items become a plain text editor when there is no DropDownItem, otherwise
                ' a dropdown backed by a data view.
                If TypeOf uif.DataItem Is Core.MetaData.StringDataItem Then
                    Dim ItemSource As Core.MetaData.StringDataItem = uif.DataItem
                    If uif.DropDownItem Is Nothing Then
                        Dim txtEditor As TextEditExt
                        txtEditor = dlg.AddStringControl(parent, uif.Name, cpn, ItemSource.Length, ItemSource.Required, uif.StoreValue)
                        If isRefreshMode Then
                            Dim itmCurValue = GetParameterValue(uif.Name)
                            If itmCurValue IsNot Nothing Then txtEditor.Text = CStr(itmCurValue)
                        Else
                            If uif.DataItem.DefaultValue IsNot Nothing Then txtEditor.Text = CStr(uif.DataItem.DefaultValue)
                        End If
                    Else
                        ' The dropdown data view comes from the host by Group. A named view
                        ' definition is applied only when Name differs from Group and the loaded
                        ' definition is not the default. For example, Group "X" with Name "X" uses
                        ' the plain view.
                        Dim dvDropDown As IDataView = Settings.HostingEnvironment.DataView(uif.DropDownItem.Group, True)
                        If uif.DropDownItem.Group <> uif.DropDownItem.Name Then
                            Dim tdfn As Core.MetaData.DataViewDefinition = QuataVik.Core.MetaData.DataViewDefinition.LoadFromDB(uif.DropDownItem.Group, uif.DropDownItem.Name, Settings.HostingEnvironment().BOS)
                            If Not IsNothing(tdfn) AndAlso Not tdfn.IsDefault Then
                                dvDropDown.ApplyDataViewDefinition(tdfn)
                            End If
                        End If

                        ' Dropdown kinds are tested in order: comment, then multi-select, then
                        ' single code. A comment item therefore wins if both flags are set. Each
                        ' kind stores its value in a different property: Text, SelectedString or
                        ' Code.
                        If uif.DropDownItem.IsDropDownComment Then
                            Dim ctr As DropDownCommentControl = dlg.AddDropDownCommentControl(parent, uif.Name, cpn, dvDropDown, ItemSource.Required, uif.StoreValue, ItemSource.Length, ah)
                            ctr.IsTextEditable = uif.DropDownItem.IsTextEditable
                            If isRefreshMode Then
                                Dim itmCurValue = GetParameterValue(uif.Name)
                                If itmCurValue IsNot Nothing Then ctr.Text = CStr(itmCurValue)
                            Else
                                If uif.DataItem.DefaultValue IsNot Nothing Then ctr.Text = CStr(uif.DataItem.DefaultValue)
                            End If
                        ElseIf uif.DropDownItem.IsMultiSelect Then
                            Dim ctr As MultiSelectDropDownControl = dlg.AddMultiSelectDropDownControl(parent, uif.Name, cpn, dvDropDown, ItemSource.Required, uif.StoreValue)
                            If isRefreshMode Then
                                Dim itmCurValue = GetParameterValue(uif.Name)
                                If itmCurValue IsNot Nothing Then ctr.SelectedString = CStr(itmCurValue)
                            Else
                                If uif.DataItem.DefaultValue IsNot Nothing Then ctr.SelectedString = CStr(uif.DataItem.DefaultValue)
                            End If
                        Else
                            ' Only the single-code dropdown copies CheckValue and ShowComment from
                            ' the dropdown item.
                            Dim ctr As DropDownControl = dlg.AddDropDownControl(parent, uif.Name, cpn, dvDropDown, ItemSource.Required, False, uif.StoreValue, True, ItemSource.Length)
                            ctr.CheckValue = uif.DropDownItem.CheckValue
                            ctr.ShowComment = uif.DropDownItem.ShowComment
                            If isRefreshMode Then
                                Dim itmCurValue = GetParameterValue(uif.Name)
                                If itmCurValue IsNot Nothing Then ctr.Code = CStr(itmCurValue)
                            Else
                                If uif.DataItem.DefaultValue IsNot Nothing Then ctr.Code = CStr(uif.DataItem.DefaultValue)
                            End If
                        End If
                    End If
                ElseIf TypeOf uif.DataItem Is Core.MetaData.TreeNodeDataItem Then
                    ' Tree-node items always get a tree data view, and DropDownItem is optional
                    ' here. When it is absent, the single-code dropdown is used without CheckValue
                    ' or ShowComment. Widths come from the tree's CaptionLen for comment dropdowns
                    ' and CodeLen for code dropdowns.
                    Dim ItemSource As Core.MetaData.TreeNodeDataItem = uif.DataItem
                    Dim dvTree As IDataView = New Directories.TreeNodesDataView(ItemSource.Tree, "", True, True, True, False, True)
                    If Not uif.DropDownItem Is Nothing AndAlso uif.DropDownItem.IsDropDownComment Then
                        Dim ctr As DropDownCommentControl = dlg.AddDropDownCommentControl(parent, uif.Name, cpn, dvTree, ItemSource.Required, uif.StoreValue, ItemSource.Tree.CaptionLen, ah)
                        ctr.IsTextEditable = uif.DropDownItem.IsTextEditable
                        If isRefreshMode Then
                            Dim itmCurValue = GetParameterValue(uif.Name)
                            If Not itmCurValue Is Nothing Then ctr.Text = CStr(itmCurValue)
                        Else
                            If uif.DataItem.DefaultValue IsNot Nothing Then ctr.Text = CStr(uif.DataItem.DefaultValue)
                        End If
                    ElseIf Not uif.DropDownItem Is Nothing AndAlso uif.DropDownItem.IsMultiSelect Then
                        Dim ctr As MultiSelectDropDownControl = dlg.AddMultiSelectDropDownControl(parent, uif.Name, cpn, dvTree, ItemSource.Required, uif.StoreValue)
                        If isRefreshMode Then
                            Dim itmCurValue = GetParameterValue(uif.Name)
                            If Not itmCurValue Is Nothing Then ctr.SelectedString = CStr(itmCurValue)
                        Else
                            If uif.DataItem.DefaultValue IsNot Nothing Then ctr.SelectedString = CStr(uif.DataItem.DefaultValue)
                        End If
                    Else
                        Dim ctr As DropDownControl = dlg.AddDropDownControl(parent, uif.Name, cpn, dvTree, ItemSource.Required, False, uif.StoreValue, True, ItemSource.Tree.CodeLen)
                        If Not uif.DropDownItem Is Nothing Then
                            ctr.CheckValue = uif.DropDownItem.CheckValue
                            ctr.ShowComment = uif.DropDownItem.ShowComment
                        End If
                        If isRefreshMode Then
                            Dim itmCurValue = GetParameterValue(uif.Name)
                            If Not itmCurValue Is Nothing Then ctr.Code = CStr(itmCurValue)
                        Else
                            If uif.DataItem.DefaultValue IsNot Nothing Then ctr.Code = CStr(uif.DataItem.DefaultValue)
                        End If
                    End If
                ElseIf TypeOf uif.DataItem Is Core.MetaData.NumberDataItem Then
                    ' Number values pass through CDec, so a stored or default value must be
                    ' convertible to Decimal or the conversion throws.
                    Dim ItemSource As Core.MetaData.NumberDataItem = uif.DataItem
                    Dim ctr As PopupCalcEditExt = dlg.AddNumericControl(parent, uif.Name, cpn, ItemSource.Length, ItemSource.Precision, ItemSource.Required, ItemSource.AllowNegativeNumbers, ItemSource.UseCurrencyFormat, uif.StoreValue)
                    If isRefreshMode Then
                        Dim itmCurValue = GetParameterValue(uif.Name)
                        If itmCurValue IsNot Nothing Then ctr.Value = CDec(itmCurValue)
                    Else
                        If uif.DataItem.DefaultValue IsNot Nothing Then ctr.Value = CDec(uif.DataItem.DefaultValue)
                    End If

                ElseIf TypeOf uif.DataItem Is Core.MetaData.DateDataItem Then
                    ' With no default on a required date, a name containing "StartDate" gets the
                    ' host's DateBegin and one containing "EndDate" gets DateEnd. StartDate is
                    ' checked first, so a name containing both gets DateBegin. Optional dates
                    ' without a default stay empty.
                    Dim ItemSource As Core.MetaData.DateDataItem = uif.DataItem
                    Dim ctr As DateEditControl
                    ctr = dlg.AddDateControl(parent, uif.Name, cpn, ItemSource.UseLongDate, ItemSource.Required, uif.StoreValue)
                    If isRefreshMode Then
                        Dim itmCurValue = GetParameterValue(uif.Name)
                        If itmCurValue IsNot Nothing Then ctr.EditValue = CDate(itmCurValue)
                    Else
                        If uif.DataItem.DefaultValue IsNot Nothing Then
                            ctr.EditValue = CDate(uif.DataItem.DefaultValue)
                        Else
                            If ItemSource.Required Then
                                If uif.Name.Contains("StartDate") Then
                                    ctr.EditValue = Settings.HostingEnvironment.DateBegin
                                ElseIf uif.Name.Contains("EndDate") Then
                                    ctr.EditValue = Settings.HostingEnvironment.DateEnd
                                End If
                            End If
                        End If
                    End If
                ElseIf TypeOf uif.DataItem Is Core.MetaData.TimeDataItem Then
                    ' Time values are handed to the editor as strings, not as DateTime.
                    Dim ItemSource As Core.MetaData.TimeDataItem = uif.DataItem
                    Dim ctr As TimeEditControl = dlg.AddTimeControl(parent, uif.Name, cpn, ItemSource.ShowSeconds, ItemSource.Required, uif.StoreValue)
                    If isRefreshMode Then
                        Dim itmCurValue = GetParameterValue(uif.Name)
                        If itmCurValue IsNot Nothing Then ctr.EditValue = CStr(itmCurValue)
                    Else
                        If uif.DataItem.DefaultValue IsNot Nothing Then ctr.EditValue = CStr(uif.DataItem.DefaultValue)
                    End If
                ElseIf TypeOf uif.DataItem Is Core.MetaData.BooleanDataItem Then
                    ' Boolean values go through CBool, so stored strings must be convertible.
                    Dim ItemSource As Core.MetaData.BooleanDataItem = uif.DataItem
                    Dim ctr As CheckEditExt = dlg.AddBooleanControl(parent, uif.Name, cpn, uif.StoreValue, False)
                    If isRefreshMode Then
                        Dim itmCurValue = GetParameterValue(uif.Name)
                        If itmCurValue IsNot Nothing Then ctr.IsChecked = CBool(itmCurValue)
                    Else
                        If uif.DataItem.DefaultValue IsNot Nothing Then ctr.IsChecked = CBool(uif.DataItem.DefaultValue)
                    End If

                End If
            End With
        ElseIf Not IsNothing(uig) Then
            ' Orientation picks a horizontal or vertical group. Children are added with the new
            ' group as their parent, so nesting can go to any depth.
            Dim gr As DevExpress.Xpf.LayoutControl.LayoutGroup
            With dlg
                If uig.isHorisontal Then
                    gr = .AddHorizontalLayoutGroup(parent, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, uig.Caption)
                Else
                    gr = .AddVerticalLayoutGroup(parent, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, uig.Caption)
                End If

                For Each ui As Core.MetaData.UIElement In uig.Elements
                    AddControlToDialog(dlg, ui, isRefreshMode, gr)
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' Linear scan of Parameters that returns the inner Value of the first matching key. Nothing is
    ''' returned when absent, which every caller treats as leave the editor empty.
    ''' </summary>
    Private Function GetParameterValue(name As String) As Object
        For Each elPar In Me.Parameters
            If elPar.Key = name Then
                Return elPar.Value.Value
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' When the element list is Nothing no window opens and True is returned, so loading proceeds
    ''' with the existing parameters. An empty but non-null list still shows a window holding only
    ''' the button group.
    ''' </summary>
    Protected Overrides Function ShowDialog(useParamValues As Boolean, isRefreshMode As Boolean) As Boolean

        If Not IsNothing(UserRepDef.UserReportDlg.Elements) Then
            Dim dlg As New DialogWindow(Nothing)
            dlg.Caption = If(String.IsNullOrWhiteSpace(UserRepDef.UserReportDlg.Caption), UserRepDef.Caption, UserRepDef.UserReportDlg.Caption)
            dlg.Name = UserRepDef.Name
            ' isM puts the first top-level element into the button row; later top-level elements
            ' are added at the dialog's top level.
            Dim isM As Boolean = True
            Dim buttonGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = dlg.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            ' The store-values button is offered only on first opening, not in refresh mode.
            If Not isRefreshMode Then dlg.AddStoreValuesButton(buttonGroup)

            For Each el As Core.MetaData.UIElement In UserRepDef.UserReportDlg.Elements
                If isM Then
                    AddControlToDialog(dlg, el, isRefreshMode, buttonGroup)
                    isM = False
                Else
                    AddControlToDialog(dlg, el, isRefreshMode)
                End If
            Next
            ' On OK, both DataItemsValues and Parameters are rebuilt from scratch, one entry per
            ' dialog data item. Values are read from the window's indexer by key, while parameters
            ' are named by the data item's Name. Cancel returns False and leaves both collections
            ' untouched.
            If dlg.ShowDialog Then
                DataItemsValues = New Dictionary(Of String, Object)
                Parameters.Clear()
                For Each el As String In UserRepDef.UserReportDlg.DataItems.Keys
                    DataItemsValues.Add(el, dlg(el))
                    Dim tname As String = UserRepDef.UserReportDlg.DataItems(el).Name
                    AddParameter(tname, UserRepDef.UserReportDlg.DataItems(el).Caption, dlg(el), "", True, Nothing)

                Next

                Return True
            Else
                Return False
            End If

        End If
        Return True
    End Function
    ''' <summary>
    ''' All four Allow properties return False, so the report grid offers no add, edit, view or
    ''' delete actions.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Turns off header sorting, imposes the definition's sort order by column name, and reapplies
    ''' per-column visibility. Any exception is caught and discarded, so steps after a failing one
    ''' are skipped without stopping the load.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        Try
            For Each cid As DevExpress.Xpf.Grid.GridColumn In dvp.Grid.Columns
                cid.AllowSorting = DevExpress.Utils.DefaultBoolean.False
            Next

            If Not IsNothing(UserRepDef.SortOrder) Then
                For Each co As Core.MetaData.ColumnOrder In UserRepDef.SortOrder
                    Dim colName As String = co.Name
                    If co.Descending Then
                        dvp.ColumnSortOrder(colName) = DevExpress.Data.ColumnSortOrder.Descending
                    Else
                        dvp.ColumnSortOrder(colName) = DevExpress.Data.ColumnSortOrder.Ascending
                    End If
                Next
            End If

            For Each dvdc As Core.MetaData.UserReportColumn In UserRepDef.UserReportColumns
                ' Report columns without a matching grid column are skipped by the null check.
                Dim gcol As DevExpress.Xpf.Grid.GridColumn = dvp.Grid.Columns(dvdc.Name)
                If gcol IsNot Nothing Then gcol.Visible = dvdc.Visible
            Next

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Automates an Excel instance through COM interop using 1-based row and column indexes. The
    ''' finished workbook is left open and visible in Excel rather than opened by file association.
    ''' </summary>
    Public Sub ExportToExcel()
        Dim dvp As DataViewPanel = Settings.HostingEnvironment.CurrentViewPanel
        Dim fullTmpFilePath As String = ""

        Dim excelApp As Microsoft.Office.Interop.Excel.Application

        excelApp = New Microsoft.Office.Interop.Excel.Application()
        Mouse.OverrideCursor = Cursors.Wait
        For Each vAddin As Microsoft.Office.Interop.Excel.AddIn In excelApp.AddIns
            If vAddin.Installed = True Then
                vAddin.Installed = False
                vAddin.Installed = True
            End If
        Next

        ' Alerts are suppressed so SaveAs can overwrite an existing file without a prompt, and the
        ' instance stays hidden while cells are filled.
        excelApp.DisplayAlerts = False
        excelApp.CutCopyMode = False

        excelApp.Visible = False

        Settings.CreateTempPath()

        ' Fallback save target used when the definition names neither an output file nor a copy
        ' source.
        Dim tmpfn As String = SettingsHelper.GetTempFileName(".tmp", "")

        Dim s As Microsoft.Office.Interop.Excel.Workbook

        Dim sr As Microsoft.Office.Interop.Excel.Worksheet
        Dim rows As List(Of ExtendableRow) = DataProvider.GetRows()


        ' Timestamp suffix: "_" plus the formatted date plus "_" plus the first four characters of
        ' the formatted time. For a time string "140533" this gives "_<date>_1405".
        Dim fns As String = "_" & DateExtension.FormatYYYYMMDD(Date.Now) & "_" + Left(DateExtension.FormatHHMMSS(Date.Now), 4)
        Try
            Dim xt As Core.MetaData.ExcelTransformation = UserRepDef.ExcelTransformation
            Dim userRepMode As Core.MetaData.UserRepExcelShowMode = xt.Mode
            fullTmpFilePath = ""

            ' Target path priority: explicit OutputFile, then a temp-folder file named after
            ' CopyFile, then the generic temp file. OutputFile must not be Nothing because Trim is
            ' called on it.
            If xt.OutputFile.Trim <> "" Then
                fullTmpFilePath = xt.OutputFile
            ElseIf xt.Mode = Core.MetaData.UserRepExcelShowMode.CopyFile Then
                fullTmpFilePath = TempFileByName(xt.CopyFile)
            Else
                fullTmpFilePath = tmpfn
            End If

            ' The suffix goes between the base name and the extension, so "report.xlsx" becomes
            ' "report" + fns + ".xlsx" in the same folder.
            If xt.AddTimeToOutputFile Then
                Dim stampedFileName As String = IO.Path.GetFileNameWithoutExtension(fullTmpFilePath) + fns
                fullTmpFilePath = Path.Combine(IO.Path.GetDirectoryName(fullTmpFilePath), stampedFileName + IO.Path.GetExtension(fullTmpFilePath))
            End If


            ' FillFile edits OutputFile in place. CopyFile opens the source and later saves to the
            ' temp copy path. FillTemplate downloads the template via CSBase, which also fills ct
            ' with a file name; the stream is written to a temp file named after it, replacing any
            ' stale copy. A missing template and every other mode start from a blank workbook.
            If xt.Mode = Core.MetaData.UserRepExcelShowMode.FillFile Then
                s = excelApp.Workbooks.Open(xt.OutputFile)
            ElseIf xt.Mode = Core.MetaData.UserRepExcelShowMode.CreateNew Then
                s = excelApp.Workbooks.Add
            ElseIf xt.Mode = Core.MetaData.UserRepExcelShowMode.CopyFile Then
                s = excelApp.Workbooks.Open(xt.CopyFile)
            ElseIf xt.Mode = Core.MetaData.UserRepExcelShowMode.FillTemplate Then

                Dim ct As String = ""
                Dim fst As System.IO.MemoryStream = MyBos.CSBase().LoadUserReportTemplate(xt.TemplateCode, ct)

                If Not IsNothing(fst) Then
                    ct = TempFileByName(ct)
                    If IO.File.Exists(ct) Then IO.File.Delete(ct)
                    SettingsHelper.CopyToFile(ct, fst)
                    s = excelApp.Workbooks.Open(ct)
                Else
                    s = excelApp.Workbooks.Add
                End If
            Else
                s = excelApp.Workbooks.Add
            End If

            ' The sheet is chosen by name when configured, otherwise the first sheet (index 1 in
            ' interop).
            If Not IsNothing(xt.Worksheet) AndAlso xt.Worksheet <> "" Then
                sr = s.Worksheets.Item(xt.Worksheet)
            Else
                sr = s.Worksheets.Item(1)
            End If

            Dim r1 As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim r As Integer
            Dim c As Integer
            Dim rLast As Integer
            Dim cLast As Integer

            Dim ColFromRangeCount As Integer

            ' Anchor geometry. A multi-row range gives its own bounds, with width clipped to the
            ' view column count and height clipped to the row count. For example, B5:F20 with 3
            ' view columns and 10 rows gives r=5, c=2, cLast=4, rLast=14. A single-row range takes
            ' width from the view and height from the rows: A3 with 4 columns and 7 rows gives
            ' cLast=4, rLast=9. With no range, output starts at A1 and no area is cleared.
            If Not IsNothing(xt.Range) AndAlso xt.Range <> "" Then
                r1 = sr.Range(xt.Range)

                'first row position
                r = r1.Row
                c = r1.Column

                If r1.Rows.Count > 1 Then
                    'if range at template more than one analyse column from template
                    rLast = r1.Rows.Count + r1.Row - 1
                    cLast = r1.Columns.Count + r1.Column - 1
                    ' ColFromRangeCount counts view list entries including hidden ones. Hidden
                    ' entries are skipped when writing, so fewer sheet columns than this may be
                    ' used.
                    ColFromRangeCount = r1.Columns.Count
                    'get columns count from dataview 
                    If ColFromRangeCount > Columns.ViewList.Count Then
                        ColFromRangeCount = Columns.ViewList.Count
                        cLast = ColFromRangeCount + r1.Column - 1
                    End If

                    If r1.Rows.Count > rows.Count Then
                        rLast = r + rows.Count - 1
                    End If
                Else
                    ColFromRangeCount = Columns.ViewList.Count
                    cLast = ColFromRangeCount + r1.Column - 1
                    rLast = r + rows.Count - 1
                End If
            Else
                ColFromRangeCount = Columns.ViewList.Count
                r = 1
                c = 1
                rLast = 0
                cLast = 0
            End If

            Dim showCaption As Boolean = xt.ShowCaption
            Dim showColumnCaptions As Boolean = xt.ShowColumnCaptions
            Dim isInsert As Boolean = xt.InsertRows
            ' The flags are copied to locals first. ShowBorders is read again later through
            ' UserRepDef.ExcelTransformation.
            xt = Nothing

            ' ---- Clear Ranges
            With sr
                ' Clearing is skipped in CopyFile mode, when no range was given (zero bounds), and
                ' when rows are being inserted instead.
                If (userRepMode <> Core.MetaData.UserRepExcelShowMode.CopyFile) And (rLast <> 0) And (cLast <> 0) And (Not isInsert) Then
                    .Range(.Cells(r, c), .Cells(rLast, cLast)).ClearContents()
                End If

                ' ----
                Dim rr As Integer = r
                Dim rc As Integer = c

                ' The title goes in the anchor cell, with bold spread across ColFromRangeCount
                ' cells, and everything below moves down one row.
                If showCaption Then
                    .Cells(rr, rc).Value = mCaption

                    .Cells(rr, rc).Font.Bold = True
                    .Range(.Cells(rr, rc), .Cells(rr, rc + ColFromRangeCount - 1)).Font.Bold = True
                    rr += 1
                End If

                ' Whichever way this starts, rstart ends up as the first data row: the header
                ' block reassigns it after advancing rr.
                Dim rstart As Integer = If(showColumnCaptions, rr + 1, rr)

                ' Hidden columns are skipped and fix counts only visible ones, so headers are
                ' packed side by side. The data and footer loops use the same packing, keeping all
                ' three aligned.
                If showColumnCaptions Then
                    Dim fix As Integer = 0
                    For i As Integer = 0 To ColFromRangeCount - 1
                        If Columns.ViewList(i).Visible Then
                            Dim sCell As Microsoft.Office.Interop.Excel.Range
                            sCell = .Cells(rr, rc + fix)
                            sCell.Value = Columns.ViewList(i).Caption
                            sCell.Font.Bold = True
                            fix += 1
                        End If
                    Next
                    rr += 1
                    rstart = rr
                End If


                ' An empty result saves a workbook holding only the title and headers, shows it,
                ' and returns before any footers are built.
                If rows.Count = 0 Then
                    If fullTmpFilePath <> "" Then
                        If IO.Path.GetExtension(fullTmpFilePath) = ".xlsm" Then
                            ' An explicit file format argument is passed only for .xlsm targets;
                            ' other extensions use SaveAs's default.
                            s.SaveAs(filename:=fullTmpFilePath, FileFormat:=52)
                        Else
                            s.SaveAs(filename:=fullTmpFilePath)
                        End If
                    End If

                    'to prevent reshape
                    excelApp.Visible = True
                    Mouse.OverrideCursor = Nothing
                    Exit Sub
                End If

                ' Insert mode copies the template row at rstart and inserts it below, rows.Count-1
                ' times, so every data row inherits the template's formatting. With 4 rows, three
                ' copies are inserted. This goes through the selection and clipboard, and
                ' CutCopyMode is reset afterwards.
                If isInsert Then
                    Dim objCT As Integer = rows.Count
                    sr.Rows(rstart).Select()
                    excelApp.Selection.Copy()
                    For itr As Integer = 1 To objCT - 1
                        sr.Rows(rstart).Select()
                        excelApp.Application.Selection.Copy()
                        sr.Rows(itr + rstart).Select()
                        excelApp.Application.Selection.Insert(Shift:=Microsoft.Office.Interop.Excel.XlDirection.xlDown)
                    Next
                    excelApp.Application.CutCopyMode = False
                End If

                Dim cIndex As Integer = 0
                Dim rIndex As Integer = rstart


                ' Whole-column number formats by type are applied only to new workbooks; files and
                ' templates keep their own formatting.
                If userRepMode = Core.MetaData.UserRepExcelShowMode.CreateNew Then
                    For i As Integer = 0 To ColFromRangeCount - 1
                        If Columns.ViewList(i).Visible Then

                            Dim dvp1 As DataViewColumn = Columns.ViewList.Item(i)
                            Dim colRange As Microsoft.Office.Interop.Excel.Range
                            colRange = .Columns(rc + cIndex)
                            Select Case dvp1.Type
                                Case DataColumnType.String, DataColumnType.Unknown
                                    colRange.NumberFormat = "@"
                                Case DataColumnType.Decimal
                                    colRange.NumberFormat = "#,##0.00"
                                Case DataColumnType.Decimal
                                    colRange.NumberFormat = "#,##0"
                                Case DataColumnType.Date
                                    colRange.NumberFormat = "dd/mm/yy"
                            End Select
                            colRange = Nothing
                            cIndex += 1
                        End If
                    Next
                End If

                ' Each cell takes the row's value indexed by the view column name. After the loop,
                ' rIndex is one past the last data row.
                For i As Integer = 0 To rows.Count - 1
                    cIndex = 0
                    For i1 As Integer = 0 To ColFromRangeCount - 1
                        If Columns.ViewList(i1).Visible Then

                            Dim dvp1 As DataViewColumn = Columns.ViewList.Item(i1)

                            .Cells(rIndex, rc + cIndex).Value = rows(i)(dvp1.Name)
                            cIndex += 1
                        End If
                    Next
                    rIndex += 1
                Next

                ' --- show Footers
                cIndex = 0
                ' Step back to the last data row. The footer row, if any column sums, is the next
                ' row, added once through FirstFlag.
                rIndex = rIndex - 1

                excelApp.Visible = True

                ' ---- Add Footer
                Dim FirstFlag As Boolean = True
                ' Each summed column gets a SUM formula over its own data rows. cIndex advances
                ' for every visible column, summed or not, so footers stay under their data. For
                ' example, rstart=3 with 5 rows writes data to rows 3–7 and the formula in row 8
                ' over rows 3–7.
                For i1 As Integer = 0 To ColFromRangeCount - 1
                    If Columns.ViewList(i1).Visible Then
                        Dim dvp1 As DataViewColumn = Columns.ViewList(i1)
                        If dvp1.FooterSum Then
                            If FirstFlag Then
                                rIndex += 1
                                FirstFlag = False
                            End If

                            Dim ranf As Microsoft.Office.Interop.Excel.Range = .Cells(rIndex, rc + cIndex)
                            If userRepMode = Core.MetaData.UserRepExcelShowMode.CreateNew Then
                                Select Case dvp1.Type
                                    Case DataColumnType.String, DataColumnType.Unknown
                                        ranf.NumberFormat = "@"
                                    Case DataColumnType.Decimal
                                        ranf.NumberFormat = "#,##0.00"
                                    Case DataColumnType.Decimal
                                        ranf.NumberFormat = "#,##0"
                                    Case DataColumnType.Date
                                        ranf.NumberFormat = "dd/mm/yy"
                                End Select
                            End If
                            Dim r2 As String = sr.Range(sr.Cells(rstart, rc + cIndex), sr.Cells(rIndex - 1, rc + cIndex)).Address
                            ranf.Formula = "=Sum(" + r2 + ")"
                        End If
                        cIndex += 1
                    End If
                Next

                ' ------  autofit rows and colomns in excel
                ' -----

                If showColumnCaptions Then
                    rstart -= 1
                End If
                Dim rEndData As Integer = rIndex

                If rEndData >= rstart Then
                    With sr.Range(.Cells(rstart, rc), .Cells(rEndData, rc + cIndex - 1))
                        ' ShowBorders is read from the definition because the local transformation
                        ' reference was cleared earlier.
                        If UserRepDef.ExcelTransformation.ShowBorders Then .Borders.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                        If userRepMode = Core.MetaData.UserRepExcelShowMode.CreateNew Then
                            .Columns.AutoFit()
                        End If
                    End With
                End If

                If fullTmpFilePath <> "" Then
                    If IO.Path.GetExtension(fullTmpFilePath) = ".xlsm" Then
                        s.SaveAs(filename:=fullTmpFilePath, FileFormat:=52)
                    Else
                        s.SaveAs(filename:=fullTmpFilePath)
                    End If
                End If

                excelApp.Visible = True
            End With
        Catch ex As Exception
            If Not IsNothing(excelApp) Then excelApp.Visible = True
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try

        ' ----------
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' Excel show mode loads the data and exports it to a spreadsheet file instead of opening the
    ''' grid. The wait cursor covers both paths.
    ''' </summary>
    Protected Overrides Sub ShowBrowser(Optional bOpenAsChild As Boolean = False)
        Mouse.OverrideCursor = Cursors.Wait

        If UserRepDef.ShowMode = Core.MetaData.UserReportShowMode.Excel Then
            LoadData()
            ExportToExcelSpreadSheet()
        Else
            MyBase.ShowBrowser(bOpenAsChild)
        End If

        Mouse.OverrideCursor = Nothing
    End Sub


    ''' <summary>
    ''' Keeps the file's base name and extension, moves it into the temp folder, and appends Postfix
    ''' before the extension. A missing extension becomes "tmp". Only backslash counts as a folder
    ''' separator. Examples: "dir\Book.xlsx" with Postfix "_1" gives temp\Book_1.xlsx, and "Report"
    ''' gives temp\Report.tmp.
    ''' </summary>
    Public Function TempFileByName(ByVal FileName As String, Optional ByVal Postfix As String = "") As String
        Dim tFolder As String = SettingsHelper.GetTempPath()

        Dim fname As String
        Dim s1 As Integer = 0
        Dim s2 As Integer = InStrRev(FileName, ".")
        Dim ext As String = ""

        If s2 > 0 Then
            ext = Mid(FileName, s2 + 1)
        End If
        s1 = InStrRev(FileName, "\")

        If Not s2 = 0 Then
            fname = Mid(FileName, s1 + 1, s2 - s1 - 1)
        Else
            fname = Mid(FileName, s1 + 1)
        End If
        If Postfix <> "" Then
            fname += Postfix
        End If

        ' ---
        If ext.Trim = "" Then ext = "tmp"


        fname = Path.Combine(tFolder, fname + "." + ext)
        Return fname
    End Function

    ''' <summary>
    ''' Same layout as the interop export but built in an in-memory workbook with 0-based indexes.
    ''' The result is saved and then opened through the shell's file association.
    ''' </summary>
    Public Sub ExportToExcelSpreadSheet()

        Dim dvp As DataViewPanel = Settings.HostingEnvironment.CurrentViewPanel
        Dim fullTmpFilePath As String = ""

        Dim spreadSheet As AsSpreadSheet
        spreadSheet = New AsSpreadSheet
        Dim xl As DevExpress.Spreadsheet.IWorkbook = spreadSheet.GetSpreadSheetControl.Document

        Mouse.OverrideCursor = Cursors.Wait

        Settings.CreateTempPath()

        Dim tmpfn As String = SettingsHelper.GetTempFileName(".tmp", "")

        Dim sr As DevExpress.Spreadsheet.Worksheet
        Dim rows As List(Of ExtendableRow) = DataProvider.GetRows()

        Dim fns As String = "_" & DateExtension.FormatYYYYMMDD(Date.Now) & "_" + Left(DateExtension.FormatHHMMSS(Date.Now), 4)
        Try
            Dim xt As Core.MetaData.ExcelTransformation = UserRepDef.ExcelTransformation
            Dim userRepMode As Core.MetaData.UserRepExcelShowMode = xt.Mode
            fullTmpFilePath = ""

            If xt.OutputFile.Trim <> "" Then
                fullTmpFilePath = xt.OutputFile
            ElseIf xt.Mode = Core.MetaData.UserRepExcelShowMode.CopyFile Then
                ' The copy target keeps CopyFile's own extension. The generic temp file is renamed
                ' to .xlsx so the saved document opens as a workbook.
                fullTmpFilePath = TempFileByName(xt.CopyFile)
                fullTmpFilePath = Path.Combine(IO.Path.GetDirectoryName(fullTmpFilePath), Path.GetFileNameWithoutExtension(fullTmpFilePath) + IO.Path.GetExtension(xt.CopyFile))
            Else
                fullTmpFilePath = tmpfn
                fullTmpFilePath = Path.Combine(IO.Path.GetDirectoryName(fullTmpFilePath), Path.GetFileNameWithoutExtension(fullTmpFilePath) + ".xlsx")
            End If

            If xt.AddTimeToOutputFile Then
                Dim stampedFileName As String = IO.Path.GetFileNameWithoutExtension(fullTmpFilePath) + fns
                fullTmpFilePath = Path.Combine(IO.Path.GetDirectoryName(fullTmpFilePath), stampedFileName + IO.Path.GetExtension(fullTmpFilePath))
            End If

            ' --- 
            xl.DocumentSettings.Calculation.Mode = DevExpress.Spreadsheet.CalculationMode.Manual

            ' FillFile and CopyFile load into the wrapper control, while FillTemplate loads
            ' straight into the document and switches the target extension to the template's.
            ' CreateNew and a missing template keep the blank document.
            If xt.Mode = Core.MetaData.UserRepExcelShowMode.FillFile Then
                spreadSheet.LoadFile(xt.OutputFile)
            ElseIf xt.Mode = Core.MetaData.UserRepExcelShowMode.CopyFile Then
                spreadSheet.LoadFile(xt.CopyFile)
            ElseIf xt.Mode = Core.MetaData.UserRepExcelShowMode.FillTemplate Then
                Dim ct As String = ""
                Dim fst As System.IO.MemoryStream = MyBos.CSBase().LoadUserReportTemplate(xt.TemplateCode, ct)
                If Not IsNothing(fst) Then
                    ct = TempFileByName(ct)
                    If IO.File.Exists(ct) Then IO.File.Delete(ct)
                    SettingsHelper.CopyToFile(ct, fst)
                    xl.LoadDocument(ct)
                    fullTmpFilePath = Path.Combine(IO.Path.GetDirectoryName(fullTmpFilePath), Path.GetFileNameWithoutExtension(fullTmpFilePath) + IO.Path.GetExtension(ct))
                End If
            End If

            xl.DocumentSettings.Calculation.Mode = DevExpress.Spreadsheet.CalculationMode.Manual
            If Not IsNothing(xt.Worksheet) AndAlso xt.Worksheet <> "" Then
                sr = xl.Worksheets(xt.Worksheet)
            Else
                sr = xl.Worksheets(0)
            End If

            Dim r1 As DevExpress.Spreadsheet.Range = Nothing
            Dim r As Integer
            Dim c As Integer
            Dim rLast As Integer
            Dim cLast As Integer

            Dim ColFromRangeCount As Integer

            ' Same geometry as the interop version but 0-based. B5:F20 with 3 view columns and 10
            ' rows gives r=4, c=1, cLast=3, rLast=13. With no range, output starts at the first
            ' cell and no area is cleared.
            If Not IsNothing(xt.Range) AndAlso xt.Range <> "" Then
                r1 = sr.Range(xt.Range)

                'first row position
                r = r1.TopRowIndex
                c = r1.LeftColumnIndex

                If r1.RowCount > 1 Then
                    'if range at template more than one analyse column from template
                    rLast = r1.BottomRowIndex
                    cLast = r1.RightColumnIndex
                    ColFromRangeCount = r1.ColumnCount
                    'get columns count from dataview 
                    If ColFromRangeCount > Columns.ViewList.Count Then
                        ColFromRangeCount = Columns.ViewList.Count
                        cLast = ColFromRangeCount + c - 1
                    End If

                    If r1.RowCount > rows.Count Then
                        rLast = r + rows.Count - 1
                    End If
                Else
                    ColFromRangeCount = Columns.ViewList.Count
                    cLast = ColFromRangeCount + c - 1
                    rLast = r + rows.Count - 1
                End If
            Else
                ColFromRangeCount = Columns.ViewList.Count
                r = 0
                c = 0
                rLast = 0
                cLast = 0
            End If

            Dim showCaption As Boolean = xt.ShowCaption
            Dim showColumnCaptions As Boolean = xt.ShowColumnCaptions
            Dim isInsert As Boolean = xt.InsertRows
            xt = Nothing

            ' Negative bounds arise when a single-row range meets zero rows; they are clamped to
            ' 0, which the clear step treats as nothing to clear. A range touching row or column 0
            ' is likewise never cleared.
            If rLast < 0 Then rLast = 0
            If cLast < 0 Then cLast = 0
            ' ---- Clear Ranges
            With sr
                .ActiveView.ShowGridlines = True
                If (userRepMode <> Core.MetaData.UserRepExcelShowMode.CopyFile) And (rLast <> 0) And (cLast <> 0) And (Not isInsert) Then
                    .Range.FromLTRB(c, r, cLast, rLast).ClearContents()
                End If

                ' ----
                Dim rr As Integer = r
                Dim rc As Integer = c

                ' The title cell and its bold span mirror the interop version, using 0-based
                ' coordinates.
                If showCaption Then
                    .Cells(rr, rc).Value = mCaption
                    .Cells(rr, rc).Font.Bold = True
                    .Range.FromLTRB(rc, rr, rc + ColFromRangeCount - 1, rr).Font.Bold = True
                    rr += 1
                End If

                Dim rstart As Integer = If(showColumnCaptions, rr + 1, rr)

                If showColumnCaptions Then
                    Dim fix As Integer = 0
                    For i As Integer = 0 To ColFromRangeCount - 1
                        If Columns.ViewList(i).Visible Then
                            Dim sCell As DevExpress.Spreadsheet.Cell
                            sCell = .Cells(rr, rc + fix)
                            sCell.Value = Columns.ViewList(i).Caption
                            sCell.Font.Bold = True
                            fix += 1
                        End If
                    Next
                    rr += 1
                    rstart = rr
                End If


                ' An empty result is saved with only title and headers, then opened, skipping
                ' footers.
                If rows.Count = 0 Then
                    If fullTmpFilePath <> "" Then
                        If IO.Path.GetExtension(fullTmpFilePath) = ".xlsm" Then
                            xl.SaveDocument(fullTmpFilePath, DevExpress.Spreadsheet.DocumentFormat.Xlsm)
                        Else
                            xl.SaveDocument(fullTmpFilePath)
                        End If
                    End If

                    'to prevent reshape
                    Process.Start(fullTmpFilePath)
                    Mouse.OverrideCursor = Nothing
                    Exit Sub
                End If

                ' Each new row is inserted directly below the previous one and copies it, so all
                ' rows.Count-1 inserted rows take the template row's formatting. With 3 rows, rows
                ' are inserted at rstart+1 and rstart+2.
                If isInsert Then
                    Dim objCT As Integer = rows.Count
                    For itr As Integer = 1 To objCT - 1
                        sr.Rows.Insert(itr + rstart)
                        sr.Rows(itr + rstart).CopyFrom(sr.Rows(itr + rstart - 1))
                    Next
                End If

                Dim cIndex As Integer = 0
                Dim rIndex As Integer = rstart


                If userRepMode = Core.MetaData.UserRepExcelShowMode.CreateNew Then
                    For i As Integer = 0 To ColFromRangeCount - 1
                        If Columns.ViewList(i).Visible Then

                            Dim dvp1 As DataViewColumn = Columns.ViewList(i)
                            Dim colRange As DevExpress.Spreadsheet.Range
                            colRange = .Columns(rc + cIndex)
                            Select Case dvp1.Type
                                Case DataColumnType.String, DataColumnType.Unknown
                                    colRange.NumberFormat = "@"
                                Case DataColumnType.Decimal
                                    colRange.NumberFormat = "#,##0.00"
                                Case DataColumnType.Decimal
                                    colRange.NumberFormat = "#,##0"
                                Case DataColumnType.Date
                                    colRange.NumberFormat = "dd/mm/yy"
                            End Select
                            colRange = Nothing
                            cIndex += 1
                        End If
                    Next
                End If

                For i As Integer = 0 To rows.Count - 1
                    cIndex = 0
                    For i1 As Integer = 0 To ColFromRangeCount - 1
                        If Columns.ViewList(i1).Visible Then

                            Dim dvp1 As DataViewColumn = Columns.ViewList(i1)

                            ' Values are written as text so the spreadsheet parses them as if
                            ' typed; a Nothing value writes an empty string.
                            If Not IsNothing(rows(i)(dvp1.Name)) Then
                                .Cells(rIndex, rc + cIndex).SetValueFromText(rows(i)(dvp1.Name).ToString)
                            Else
                                .Cells(rIndex, rc + cIndex).SetValueFromText("")
                            End If
                            cIndex += 1
                        End If

                    Next
                    rIndex += 1
                Next

                ' --- show Footers
                cIndex = 0
                rIndex = rIndex - 1

                ' ---- Add Footer
                Dim FirstFlag As Boolean = True
                For i1 As Integer = 0 To ColFromRangeCount - 1
                    If Columns.ViewList(i1).Visible Then
                        Dim dvp1 As DataViewColumn = Columns.ViewList(i1)
                        If dvp1.FooterSum Then
                            If FirstFlag Then
                                rIndex += 1
                                FirstFlag = False
                            End If

                            ' The footer cell sits one row below the last data row in the same
                            ' packed column.
                            Dim ranf As DevExpress.Spreadsheet.Range = .Cells(rIndex, rc + cIndex)
                            If userRepMode = Core.MetaData.UserRepExcelShowMode.CreateNew Then
                                Select Case dvp1.Type
                                    Case DataColumnType.String, DataColumnType.Unknown
                                        ranf.NumberFormat = "@"
                                    Case DataColumnType.Decimal
                                        ranf.NumberFormat = "#,##0.00"
                                    Case DataColumnType.Decimal
                                        ranf.NumberFormat = "#,##0"
                                    Case DataColumnType.Date
                                        ranf.NumberFormat = "dd/mm/yy"
                                End Select
                            End If
                            ' FromLTRB takes column, row, column, row. With rc=0, cIndex=2,
                            ' rstart=2 and data ending at row index 6, the reference is C3:C7.
                            Dim r2 As DevExpress.Spreadsheet.Range = sr.Range.FromLTRB(rc + cIndex, rstart, rc + cIndex, rIndex - 1)

                            ranf.Formula = "=Sum(" + r2.GetReferenceA1 + ")"

                        End If
                        cIndex += 1
                    End If
                Next

                ' ------  autofit rows and colomns in excel
                ' -----

                If showColumnCaptions Then
                    rstart -= 1
                End If
                Dim rEndData As Integer = rIndex

                If rEndData >= rstart Then
                    ' The box spans from the header row (or first data row) to the footer row (or
                    ' last data row) across the visible columns written.
                    With sr.Range.FromLTRB(rc, rstart, rc + cIndex - 1, rEndData)
                        If UserRepDef.ExcelTransformation.ShowBorders Then .Borders.SetAllBorders(Color.Gray, DevExpress.Spreadsheet.BorderLineStyle.Thin)
                        If userRepMode = Core.MetaData.UserRepExcelShowMode.CreateNew Then
                            .AutoFitColumns()
                        End If
                    End With
                End If

                ' --- 
                xl.DocumentSettings.Calculation.Mode = DevExpress.Spreadsheet.CalculationMode.Automatic


                If fullTmpFilePath <> "" Then
                    If IO.Path.GetExtension(fullTmpFilePath) = ".xlsm" Then
                        xl.SaveDocument(fullTmpFilePath, DevExpress.Spreadsheet.DocumentFormat.Xlsm)
                    Else
                        xl.SaveDocument(fullTmpFilePath)
                    End If
                End If

            End With

            ' Opens the saved file with whatever application the shell associates with its
            ' extension.
            Process.Start(fullTmpFilePath)
        Catch ex As Exception
            ' Errors go to the host's handler; the wait cursor is reset afterwards either way.
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try

        Mouse.OverrideCursor = Nothing
    End Sub


End Class
