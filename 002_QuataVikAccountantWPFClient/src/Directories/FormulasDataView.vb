' Provides the grid view for the formulas directory. It lists formula rows by code and name, opens
' one shared dialog to add, copy, edit or view a formula, and deletes the focused row after the
' user confirms. Each write goes through the formulas data provider between BeginTrans and
' CommitTrans on the business-objects server, and the current view panel is then refreshed for the
' affected code. Two context functions pass the selected codes, or the focused one, to a nested
' report class. That report either lists each formula's text or computes its value over a date
' period, and can chart the values by month or by year. Rows are also turned into exchange objects
' for export and give code/caption pairs to drop-down lookups.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.Converters
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.ComponentModel
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core
Imports BOResources = QuataVik.Accountant.BusinessObjects.Resources.Resources

Namespace Directories
''' <summary>
''' Directory view over FormulasRow records. Viewing is always allowed, and every other operation is
''' gated by the inherited AllowOperation flag.
''' </summary>
Public Class FormulasDataView
    Inherits DataView(Of FormulasRow, BusinessObjects.BusinessObjectsServer)
    ''' <summary>
    ''' The data provider comes from the shared server object. The two grid columns bind to the Code
    ''' and Caption fields of FormulasRow.
    ''' </summary>
    Public Sub New()
        DataProvider = Main.BOS.Data().GetFormulasDataProvider
        With Columns
            .Add("Code", Core.Resources.Code)
            .Add("Caption", Core.Resources.Name)
        End With
    End Sub
    Public Overrides Function Caption() As String
        Return Core.Resources.Formulas
    End Function
    ''' <summary>
    ''' Fixed identifier of the view, kept separate from the localized text that Caption returns.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Formulas"
        End Get
    End Property
    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Accounting_Lists_Formulas"
        End Get
    End Property

    ''' <summary>
    ''' Add, edit, delete, copy and export all return AllowOperation, so that single flag enables or
    ''' disables every write path together.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEdit() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowView() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property

    Public Overrides ReadOnly Property AllowExport() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    ''' <summary>
    ''' Applies an ascending sort by Code only when the panel has no sort yet, so a sort the user
    ''' chose is kept across reloads.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
        With dvp
            If Not .IsSorted Then
                .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub
    ''' <summary>
    ''' Add, CreateCopy, Edit and View all go through ShowEditDialog. CreateCopy opens in NewMode
    ''' with forCreateCopy set, so the fields are prefilled from the focused row but the code is
    ''' left empty.
    ''' </summary>
    Public Overrides Sub Add()
        ShowEditDialog(DialogWindowMode.NewMode)
    End Sub
    Public Overrides Sub CreateCopy()
        ShowEditDialog(DialogWindowMode.NewMode, True)
    End Sub
    Public Overrides Sub Edit()
        ShowEditDialog(DialogWindowMode.EditMode)
    End Sub
    Public Overrides Sub View()
        ShowEditDialog(DialogWindowMode.ViewMode)
    End Sub
    ''' <summary>
    ''' The context functions are registered only while a row is focused. Both handlers call
    ''' CalculateOrViewFormulas and differ only in the mode flag.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If CurrentViewPanel Is Nothing Then Return
        If CurrentViewPanel.FocusedRow Is Nothing Then Return
        CurrentViewPanel.AddContextFunction("", "Calculate", BOResources.FormulaCalculate, AddressOf Calculate, , , , True)
        CurrentViewPanel.AddContextFunction("", "ViewFormulas", BOResources.ViewFormulas, AddressOf ViewFormulas, , , , True)
    End Sub
    Public Sub ViewFormulas()
        CalculateOrViewFormulas(False)
    End Sub
    Public Sub Calculate()
        CalculateOrViewFormulas(True)
    End Sub
    ''' <summary>
    ''' Collects the codes to report on. When any rows are selected, all selected codes are used;
    ''' otherwise only the focused row's code is used. With neither, the report still opens with an
    ''' empty code list.
    ''' </summary>
    Private Sub CalculateOrViewFormulas(CalculationMode As Boolean)
        If CurrentViewPanel Is Nothing Then Return
        Dim ListCodeFormulas As New List(Of String)

        If CurrentViewPanel.GetSelectedAny Then
            For Each frw As FormulasRow In CurrentViewPanel.GetSelectedRows(Of FormulasRow)()
                ListCodeFormulas.Add(frw.Code)
            Next
        Else
            Dim fr As FormulasRow = CurrentViewPanel.FocusedRow
            If fr IsNot Nothing Then
                ListCodeFormulas.Add(fr.Code)
            End If
        End If

        ' The report limits charts using the panel's selected count, not the number of codes
        ' collected. For example, 12 selected rows give a count of 12, which is above 10, so the
        ' chart option is disabled.
        Dim Rep As New FormulaCalculationReport(ListCodeFormulas, CalculationMode, CurrentViewPanel.GetSelectedCount) With {.HelpId = HelpID}
        Rep.Show(False, True)
    End Sub

    ''' <summary>
    ''' Deletes the focused row only. ValidateDelete runs before the confirmation prompt, so a
    ''' failure there stops the delete before the user is asked.
    ''' </summary>
    Public Overrides Sub Delete()
        If CurrentViewPanel Is Nothing Then Return
        Dim rw As FormulasRow = CurrentViewPanel.FocusedRow
        If rw IsNot Nothing Then
            With CType(DataProvider, FormulasDataProvider)
                .ValidateDelete(rw.Code)
                ' The prompt shows the row code, and its default button is No, so pressing Enter
                ' does not delete.
                If MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, rw.Code), CommonConst.ProgramName,
                            System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                    ' The row's code and TS are passed to the provider inside the transaction. The
                    ' panel is refreshed for that code only after CommitTrans has run.
                    BOS.BeginTrans()
                    .Delete(rw.Code, rw.TS)
                    BOS.CommitTrans()
                    CurrentViewPanel.Update(rw.Code, True)

                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Builds the edit dialog. The code field is editable only in NewMode, which includes copies.
    ''' Name and expression are editable in every mode except ViewMode. In ViewMode no validation
    ''' handler is attached, so closing the dialog saves nothing.
    ''' </summary>
    Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional forCreateCopy As Boolean = False)
        Dim rw As FormulasRow = Nothing
        Dim dialog As New DialogWindow
        Dim code As TextEditExt
        With dialog
            .Caption = Core.Resources.Formula
            .Mode = mode
            .HelpId = Me.HelpID

            ' Code is limited to 20 characters, the same width that ValueMemberLength reports for
            ' drop-down lookups.
            code = .AddStringControl("Code", Core.Resources.Code, 20)
            code.IsReadOnly = (mode = DialogWindowMode.EditMode) OrElse (mode = DialogWindowMode.ViewMode)
            Dim excludeNames As TextEditExt = .AddStringControl("Caption", Core.Resources.Name, 50)
            excludeNames.IsReadOnly = (mode = DialogWindowMode.ViewMode)
            ' The expression field wraps its text. The cast to the DevExpress TextEditBase exposes
            ' TextWrapping.
            Dim exel As TextEditExt = .AddStringControl("Expression", Core.Resources.Formula, 0, , False)
            exel.IsReadOnly = (mode = DialogWindowMode.ViewMode)
            CType(exel, DevExpress.Xpf.Editors.TextEditBase).TextWrapping = System.Windows.TextWrapping.Wrap
            ' Edit, view and copy prefill the fields from the focused row. A copy skips the code,
            ' so the user must type a new one, which AddValidation then checks.
            If (mode = DialogWindowMode.EditMode) OrElse (mode = DialogWindowMode.ViewMode) OrElse forCreateCopy Then
                If CurrentViewPanel IsNot Nothing Then rw = CType(CurrentViewPanel.FocusedRow, FormulasRow)
                If rw IsNot Nothing Then
                    If Not forCreateCopy Then .Value("Code") = rw.Code
                    .Value("Caption") = rw.Caption
                    .Value("Expression") = rw.Expression
                End If
            End If

            ' NewMode saves through AddValidation. EditMode saves through EditValidation and
            ' stores the row's TS in the dialog properties so that handler can pass it on. Focus
            ' starts on the name field because the code field is read-only when editing.
            If mode = DialogWindowMode.NewMode Then
                AddHandler .WindowValidation, AddressOf AddValidation
            ElseIf mode = DialogWindowMode.EditMode Then
                If rw IsNot Nothing Then .Properties.Add("TS", rw.TS)
                AddHandler .WindowValidation, AddressOf EditValidation
                .SetFocusOnActivation = excludeNames
            End If
            dialog.ShowDialog()
        End With
    End Sub
    ''' <summary>
    ''' Saves inside the dialog's validation step. On any exception the error is reported, isValid
    ''' is set to False so the dialog stays open, and focus returns to the code field.
    ''' </summary>
    Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try

            Dim dtp As FormulasDataProvider = CType(DataProvider, FormulasDataProvider)
            With dialog
                Dim code As String = .Value("Code")
                ' Inlist checks the code's first two characters against "01" through "07", and a
                ' match throws before any transaction starts. For example, "05AB" gives "05" and
                ' is rejected. A one-character code such as "1" yields just "1" and passes this
                ' check.
                If Left(code, 2).Inlist("01", "02", "03", "04", "05", "06", "07") Then
                    Throw New ASException(BOResources.CodeCantBegining01to06)
                End If
                BOS.BeginTrans()
                dtp.Add(code, .Value("Caption"), .Value("Expression"))
                BOS.CommitTrans()
                ' The refresh uses the panel exposed by Main, not this view's CurrentViewPanel.
                If Main.CurrentViewPanel IsNot Nothing Then
                    Main.CurrentViewPanel.Update(code, True)
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
        End Try
    End Sub
    ''' <summary>
    ''' Code is read-only in edit mode, so the key sent to Edit is the original one. TS comes from
    ''' the dialog properties set in ShowEditDialog. On failure the dialog stays open, but no focus
    ''' target is set.
    ''' </summary>
    Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try

            Dim dtp As FormulasDataProvider = CType(DataProvider, FormulasDataProvider)
            With dialog
                Dim Code As String = .Value("Code")
                BOS.BeginTrans()
                dtp.Edit(Code, .Value("Caption"), .Value("Expression"), .Properties("TS"))
                BOS.CommitTrans()
                If Main.CurrentViewPanel IsNot Nothing Then
                    Main.CurrentViewPanel.Update(Code, True)
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
        End Try
    End Sub

    ''' <summary>
    ''' Produces exactly one Formula exchange element per row. Code maps to Code, Caption to Name,
    ''' and Expression to avs.
    ''' </summary>
    Public Overrides Function PrepareToExport(row As FormulasRow) As QuataVik.Core.Exchange.ExchangeBase()

        Dim oElement(0) As ExchangeBase
        oElement(0) = New Formula

        With CType(oElement(0), Formula)
            .Code = row.Code
            .Name = row.Caption
            .avs = row.Expression
        End With
        Return oElement
    End Function

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Matches the 20-character limit of the Code field in the edit dialog.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 20
    End Function

    ''' <summary>
    ''' Drop-down value and comment come from the Code and Caption of the loaded row at the given
    ''' index in Data.
    ''' </summary>
    Protected Overrides Function ValueMember(Index As System.Int32) As String
        Return Me.Data.Item(Index).Code
    End Function

    Protected Overrides Function CommentMember(Index As System.Int32) As String
        Return Me.Data.Item(Index).Caption
    End Function
    ''' <summary>
    ''' Report that shows either formula texts or calculated values for a list of codes, with an
    ''' optional chart. Its properties keep the last dialog choices between runs.
    ''' </summary>
    Private Class FormulaCalculationReport
        Inherits AsReport
        Private mFormulasCodeList As List(Of String)
        Private mCalculationMode As Boolean
        Private mDtpFormulas As FormulasDataProvider
        ''' <summary>
        ''' True when more than one code was passed. All rows are then loaded once and matched per
        ''' code. Otherwise the single code is fetched on its own with GetUpdatedRows.
        ''' </summary>
        Private IsSelectedRow As Boolean

        Private ch As AsChart
        Public Property ShowChart As Boolean
        Public Property ChartKind As ChartType
        ''' <summary>
        ''' Holds a DiagramPeriodKind value. ByDays means per-window values; ByPeriod means one
        ''' value per formula over the whole range.
        ''' </summary>
        Public Property CalcPeriod As Integer

        Public Property EnableChart As Boolean
        Public Property FormulasCount As Integer
        ''' <summary>
        ''' Kept as fields so the two change handlers can read and reset each other's control.
        ''' </summary>
        Private cmb As ComboBoxExt
        Private chkByMonth As CheckEditExt
        ''' <summary>
        ''' The parameter dialog is marked as supported only in calculation mode. Both dates default
        ''' to the hosting environment's period, and EnableChart is true only for a row count of 10
        ''' or fewer.
        ''' </summary>
        Public Sub New(FormulasCodeList As List(Of String), CalculationMode As Boolean, Optional RowCount As Integer = 0)
            mFormulasCodeList = FormulasCodeList
            mCalculationMode = CalculationMode
            DialogSupported = mCalculationMode
            IsSelectedRow = mFormulasCodeList.Count > 1
            mDtpFormulas = Main.BOS.Data.GetFormulasDataProvider
            AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin)
            AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd)
            FormulasCount = RowCount
            EnableChart = (RowCount <= 10)
        End Sub

        Public Overrides Function Caption() As String
            If mCalculationMode Then
                Return BOResources.FormulasCalculation
            Else
                Return BOResources.ViewFormulaText
            End If
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "FormulaCalculationReport"
            End Get
        End Property
        ''' <summary>
        ''' Backed by the parameters added in the constructor, not by a field, so the value stored
        ''' through the parameter collection is the one the report uses.
        ''' </summary>
        Public Property DateBegin() As Date
            Get
                Return CDate(Parameters("DateBegin").Value)
            End Get
            Set(ByVal value As Date)
                Parameters("DateBegin").Value = value
            End Set
        End Property
        Public Property DateEnd() As Date
            Get
                Return CDate(Parameters("DateEnd").Value)
            End Get
            Set(ByVal value As Date)
                Parameters("DateEnd").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the parameter dialog. UseParamValues decides whether the dates start from the
        ''' stored parameters or from the environment's period. The chart controls are created
        ''' unless this is a refresh in spreadsheet mode. In that case ShowChart is forced to False
        ''' and the chart settings stay unchanged.
        ''' </summary>
        Public Overrides Function ShowDialog(ByVal UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim d As New DialogWindow
            With d
                .Caption = BOResources.FormulasCalculation
                .Name = Name
                .HelpId = HelpId
            End With
            Dim lgParameters As DevExpress.Xpf.LayoutControl.LayoutGroup = d.AddHorizontalLayoutGroup()
            ' The store-values button is offered only on a first run, not on a refresh.
            If IsRefreshMode = False Then
                d.AddStoreValuesButton(lgParameters)
            End If
            Dim dtDateBegin As DateEditControl = d.AddDateControl(lgParameters, "DateBegin", Core.Resources.DatePeriod, False)
            dtDateBegin.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)
            Dim dtDateEnd As DateEditControl = d.AddDateControl(lgParameters, "DateEnd", "", False)
            dtDateEnd.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)
            d.AddSpecialDateButton(lgParameters, dtDateBegin, dtDateEnd)

            If IsRefreshMode = False OrElse ReportPanel.IsSPreadSheetMode = False Then
                d.AddLine()

                Dim lgDiagram As DevExpress.Xpf.LayoutControl.LayoutGroup = d.AddVerticalLayoutGroup()
                Dim chkShowDiagram As CheckEditExt = d.AddBooleanControl(lgDiagram, "chkShowDiagram", BOResources.ShowDiagram, True)
                ' The box starts checked only when the last run showed a chart and charting is
                ' allowed for this many rows.
                chkShowDiagram.IsChecked = ShowChart AndAlso EnableChart
                chkShowDiagram.IsEnabled = EnableChart


                cmb = d.AddDiagramKind(lgDiagram, "cmbDiagramKind")
                cmb.SelectedIndex = ChartKind

                AddHandler cmb.SelectionChanged,
                AddressOf cmb_EditValueChanged

                chkByMonth = d.AddBooleanControl(lgDiagram, "calcByMonth", BOResources.MonthlyYearly, True)

                AddHandler chkByMonth.EditValueChanged,
                AddressOf chkByMonth_EditValueChanged

                ' The monthly/yearly box starts checked when the previous run split values into
                ' windows.
                chkByMonth.IsChecked = CalcPeriod = DiagramPeriodKind.ByDays
                ' One-way binding enables the diagram-kind combo and the monthly box only while
                ' the show-diagram box is checked. The converter turns the box's nullable
                ' IsChecked into a plain Boolean.
                Dim enabledBinding As Binding = New Binding("IsChecked")
                enabledBinding.Source = chkShowDiagram
                enabledBinding.Converter = New BooleanIndefiniteToBooleanConverter()
                enabledBinding.Mode = BindingMode.OneWay

                cmb.SetBinding(System.Windows.UIElement.IsEnabledProperty, enabledBinding)
                chkByMonth.SetBinding(System.Windows.UIElement.IsEnabledProperty, enabledBinding)
            Else
                ShowChart = False
            End If

            AddHandler d.WindowValidation, AddressOf ParametersDialogValidation
            If d.ShowDialog Then
                DateBegin = d.Value("DateBegin")
                DateEnd = d.Value("DateEnd")
                ' Same condition that created the chart controls, so the values are read only when
                ' those controls exist.
                If IsRefreshMode = False OrElse ReportPanel.IsSPreadSheetMode = False Then

                    ShowChart = d.Value("chkShowDiagram")
                    ' Showing a chart on a first run switches the report panel out of spreadsheet
                    ' mode.
                    If ShowChart Then
                        If IsRefreshMode = False Then
                            ReportPanel.IsSPreadSheetMode = False
                        End If
                        ChartKind = d.Value("cmbDiagramKind")
                        ' Values are split into windows only when the monthly box is checked and
                        ' the kind is not Pie2D. Otherwise each formula gets one value for the
                        ' whole period.
                        If d.Value("calcByMonth") AndAlso ChartKind <> ChartType.Pie2D AndAlso ChartKind <> ChartType.Pie2D Then
                            CalcPeriod = DiagramPeriodKind.ByDays
                        Else
                            CalcPeriod = DiagramPeriodKind.ByPeriod
                        End If
                    Else
                        ChartKind = ChartType.Bars2d
                    End If
                End If

                ' Whenever no chart is shown, including the spreadsheet-refresh path, the stored
                ' kind falls back to Bars2d.
                If Not ShowChart Then
                    ChartKind = ChartType.Bars2d
                End If
                Return True
            Else
                ' Cancelling returns False and leaves the stored parameters untouched.
                d = Nothing
                Return False
            End If
        End Function
        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            With dialog
                Settings.ValidateWrongPeriod(.Value("DateBegin"), .Value("DateEnd"))
            End With
        End Sub

        ''' <summary>
        ''' Together with cmb_EditValueChanged, keeps the monthly breakdown and combo indices 2 and
        ''' above mutually exclusive. Checking the box while index 3 is selected resets the combo to
        ''' 0.
        ''' </summary>
        Private Sub chkByMonth_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
            If chkByMonth.IsChecked AndAlso cmb.SelectedIndex >= 2 Then cmb.SelectedIndex = 0
        End Sub
        ''' <summary>
        ''' Choosing index 2 or higher while the monthly box is checked unchecks it.
        ''' </summary>
        Private Sub cmb_EditValueChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
            If chkByMonth.IsChecked AndAlso cmb.SelectedIndex >= 2 Then chkByMonth.IsChecked = False
        End Sub
        ''' <summary>
        ''' Fills the report table with one row per code, then builds the chart from the rows that
        ''' produced numbers. Returns True in every path, including cancellation.
        ''' </summary>
        Public Overrides Function BeforeShowReport() As Boolean

            Dim lstFormulas As New BindingList(Of FormulasRow)
            Dim coll As New List(Of AsRepColumn)
            Const colPCode As Short = 120
            Const colPName As Short = 340
            Const colPValue As Short = 340
            Dim acol As New AsRepColumn(Core.Resources.Code, colPCode)
            acol.ValuesStyle = AsRepColStyle.TextStyle
            Dim acol1 As New AsRepColumn(Core.Resources.Name, colPName)
            acol1.ValuesStyle = AsRepColStyle.TextStyle
            Dim acol2 As AsRepColumn
            ' The third column holds numbers in calculation mode. When viewing, it holds formula
            ' text and is 100 units wider (440 instead of 340).
            If mCalculationMode Then
                acol2 = New AsRepColumn(Core.Resources.Value, colPValue)
                acol2.ValuesStyle = AsRepColStyle.NumericStyle
            Else
                acol2 = New AsRepColumn(Core.Resources.Formula, colPValue + 100)
                acol2.ValuesStyle = AsRepColStyle.TextStyle
            End If
            coll.Add(acol)
            coll.Add(acol1)
            coll.Add(acol2)

            ' A formula engine bound to the report's date range is installed on the server before
            ' any value is calculated.
            BOS.SetFormulaEngine(New BusinessObjects.FormulaEngine(Main.BOS, DateBegin, DateEnd, 1, 2))

            With ReportPanel
                .ClearAll()
                ' The caption line and the column header stay fixed when scrolling.
                .UnmovableHeaderLinesCount = 2
                If mCalculationMode Then
                    .AddString(BOResources.FormulasCalculation & "  " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY, AsRepRowStyle.CaptionRow)
                Else
                    .AddString(Core.Resources.Formulas, AsRepRowStyle.CaptionRow)
                End If

                .AddTableDefinition("Table", coll)
                .AddTableColumnsHeader("Table")

                Dim Formula As String = ""
                Dim strCode As String
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                Dim Val As Decimal

                Dim lstRowSel As List(Of FormulasRow) = Nothing

                Dim lstSelection As New List(Of FormulasRow)
                Dim frw2 As FormulasRow

                ' For a multi-code run, all formula rows are loaded once here rather than once per
                ' code.
                If IsSelectedRow = True Then
                    lstRowSel = mDtpFormulas.Execute()
                End If

                For Each sCode As String In mFormulasCodeList
                    ShowStatus(sCode)
                    strCode = sCode
                    Dim olst As New List(Of Object)
                    olst.Add(strCode)

                    lstSelection = Nothing
                    If IsSelectedRow = True Then
                        ' Codes are compared after trimming both sides, and only the first match
                        ' is used. The row is copied into a new FormulasRow so that setting
                        ' FormulaValue does not touch the loaded list.
                        Dim ol = From s In lstRowSel Where s.Code.Trim = strCode.Trim Select s.Caption, s.Expression

                        If ol.Count > 0 Then
                            frw2 = New FormulasRow
                            frw2.Code = strCode
                            frw2.Caption = ol(0).Caption
                            frw2.Expression = ol(0).Expression

                            lstSelection = New List(Of FormulasRow)
                            lstSelection.Add(frw2)
                        End If
                    Else
                        lstSelection = mDtpFormulas.GetUpdatedRows(strCode)
                    End If
                    ' A code with no matching row still gets a table row. It has two cells, and
                    ' the InvalidFormula message sits in the name column.
                    If lstSelection IsNot Nothing AndAlso lstSelection.Count > 0 Then

                        olst.Add(lstSelection(0).Caption)
                        If mCalculationMode Then
                            Formula = ""
                            ' After Calculate returns, a non-blank Formula string is shown in
                            ' place of the value, and that formula is left out of the chart data.
                            ' A blank string means Val is shown and the row is kept for charting.
                            Val = mDtpFormulas.Calculate(strCode, DateBegin, DateEnd, Formula, False, lstSelection(0).Expression)

                            If String.IsNullOrWhiteSpace(Formula) Then
                                olst.Add(Val)
                                lstSelection(0).FormulaValue = Val
                                lstFormulas.Add(lstSelection(0))
                            Else
                                olst.Add(Formula)
                            End If
                        Else
                            olst.Add(lstSelection(0).Expression)
                        End If
                    Else
                        olst.Add(String.Format(BOResources.InvalidFormula, strCode))
                    End If

                    .AddTableRow("Table", olst)
                    ' Cancellation is checked after each table row, so the rows already added
                    ' remain in the report.
                    If IsCanceled Then Return True

                Next

                .EvenOddStyle = True

                Mouse.OverrideCursor = Nothing

                Dim lstFormulasPeriod As New BindingList(Of FormulasRow)
                Dim bForMonths As Boolean = False
                If ShowChart Then

                    ' Only the windowed mode recalculates per period. In ByPeriod mode the chart
                    ' uses the values already computed for the table.
                    If CalcPeriod = DiagramPeriodKind.ByDays Then
                        Dim DateBeginPeriod As Date = DateBegin
                        Dim DateEndPeriod As Date
                        If CalcPeriod = DiagramPeriodKind.ByPeriod Then
                            DateEndPeriod = DateEnd
                        Else
                            ' Within a single year the first window ends at the month's last day.
                            ' A start on day 15 of March gives 15 April, and subtracting 15 days
                            ' gives the last day of March. The end is clamped to DateEnd.
                            If DateEnd.Year = DateBegin.Year Then
                                DateEndPeriod = DateBeginPeriod.AddMonths(1)
                                DateEndPeriod = DateEndPeriod.AddDays(-DateEndPeriod.Day)
                                If DateEndPeriod > DateEnd Then DateEndPeriod = DateEnd
                                bForMonths = False
                            Else
                                ' When the range crosses years, the first window ends on 31
                                ' December of the start year. Adding one year and moving back to
                                ' January lands on 1 January of the next year, and subtracting one
                                ' day gives 31 December. bForMonths is set to True, which makes
                                ' the labels years.
                                DateEndPeriod = DateBeginPeriod.AddYears(1)
                                DateEndPeriod = DateEndPeriod.AddMonths(-DateEndPeriod.Month + 1)
                                DateEndPeriod = DateEndPeriod.AddDays(-DateEndPeriod.Day)
                                If DateEndPeriod > DateEnd Then DateEndPeriod = DateEnd
                                bForMonths = True
                            End If
                        End If
                        ' For each window, CalculateList computes all codes at once. A new
                        ' labelled row is then made for every formula that had a numeric result,
                        ' and a code missing from the result gets 0.
                        Dim listEVP As New Dictionary(Of String, Decimal)
                        Do While DateEndPeriod <= DateEnd
                            listEVP = mDtpFormulas.CalculateList(mFormulasCodeList, DateBeginPeriod, DateEndPeriod)
                            For Each newFR As FormulasRow In lstFormulas
                                Dim nr As New FormulasRow
                                With nr
                                    .Code = newFR.Code
                                    .Caption = newFR.Caption
                                    ' When bForMonths is True the label is the year of the window
                                    ' end. When it is False, the label is the window end formatted
                                    ' with the month-year pattern "y".
                                    If bForMonths = True Then
                                        .Rownum = DateEndPeriod.Year
                                    Else
                                        .Rownum = DateEndPeriod.ToString("y")
                                    End If

                                    If listEVP.ContainsKey(.Code) Then
                                        .FormulaValue = listEVP(.Code)
                                    Else
                                        .FormulaValue = 0
                                    End If
                                End With
                                lstFormulasPeriod.Add(nr)
                            Next
                            ' The next window starts the day after the previous end. It is a whole
                            ' year while its start lies before DateEnd's year, and a month once it
                            ' reaches that year. A range crossing two year boundaries therefore
                            ' gives yearly windows, then monthly windows in the final year.
                            DateBeginPeriod = DateEndPeriod.AddDays(1)

                            If DateEnd.Year = DateBeginPeriod.Year Then
                                DateEndPeriod = DateBeginPeriod.AddMonths(1)
                                DateEndPeriod = DateEndPeriod.AddDays(-DateEndPeriod.Day)
                                If DateEndPeriod > DateEnd Then DateEndPeriod = DateEnd
                                bForMonths = False
                            Else
                                DateEndPeriod = DateBeginPeriod.AddYears(1)
                                DateEndPeriod = DateEndPeriod.AddMonths(-DateEndPeriod.Month + 1)
                                DateEndPeriod = DateEndPeriod.AddDays(-DateEndPeriod.Day)
                                If DateEndPeriod > DateEnd Then DateEndPeriod = DateEnd
                                bForMonths = True
                            End If

                            ' Each window end is clamped to DateEnd, so the loop ends here once
                            ' the next start passes DateEnd.
                            If DateBeginPeriod > DateEnd Then Exit Do
                            If IsCanceled Then Return True

                        Loop

                        ' In windowed mode the chart is fed the per-window rows instead of the
                        ' single-period values.
                        lstFormulas = lstFormulasPeriod
                    End If

                    ch = New AsChart
                    With ch
                        .ChartTitle = BOResources.FormulasCalculation & "  " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY
                        ' The legend is hidden only for a pie chart over windows.
                        If ChartKind = ChartType.Pie2D AndAlso CalcPeriod <> DiagramPeriodKind.ByPeriod Then
                            .ShowLegend = False
                        Else
                            .ShowLegend = True
                        End If
                        .Type = ChartKind
                        ' X-axis labels are shown only when values are split into windows.
                        .ShowAxisXLabels = CalcPeriod <> DiagramPeriodKind.ByPeriod
                        If CalcPeriod = DiagramPeriodKind.ByPeriod Then
                            .AxisXTitle = Core.Resources.Formulas
                        Else
                            .AxisXTitle = Core.Resources.DateWord
                        End If
                        .AxisYTitle = Core.Resources.Summa
                        ch.DataSource = lstFormulas
                        ' Pie charts map Caption, FormulaValue and Rownum. Windowed charts put
                        ' Rownum first and Caption last. Single-period charts use Caption in both
                        ' outer positions.
                        If (ch.Type = ChartType.Pie2D) Or (ch.Type = ChartType.Pie2D) Then
                            .SetSeriesInfo("Caption", "FormulaValue", "Rownum")
                        ElseIf CalcPeriod = DiagramPeriodKind.ByDays Then
                            .SetSeriesInfo("Rownum", "FormulaValue", "Caption")
                        Else
                            .SetSeriesInfo("Caption", "FormulaValue", "Caption")
                        End If
                    End With

                    ReportPanel.Chart = Nothing
                    ReportPanel.Chart = ch
                Else
                    ' The panel's chart is cleared on every run without a chart, so a chart from
                    ' an earlier run does not remain.
                    ReportPanel.Chart = Nothing
                End If


            End With
            Return True
        End Function

    End Class

End Class
End Namespace
