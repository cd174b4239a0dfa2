' Edits one social benefit calculation document: header fields, a benefit period, an average wage,
' a timesheet, an expense account and a four-row grid of months. ConstructUI builds the controls,
' which OnNew, OnEdit or OnView then fill. FillDocument copies them back into Doc, and AfterStore
' advances the number counter and enables the report buttons. Each grid row's sum is the average
' wage divided by the month's working days, times the days entered. The handlers for period start,
' timesheet, average wage and the Day cell each recompute that sum in the shared WGDaySummList,
' which the grid displays. A change of employee reloads the average wage, and that change in turn
' refreshes every row's sum.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports DevExpress.Xpf.Bars

Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors

Public Class WG_VacationBenefitCalcGEWindow
    Inherits PODocumentWindow(Of WG_SocBenefitCalc)

    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_BenefitType As DropDownControl
    Private WithEvents DD_Employee As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    Private WithEvents DC_PeriodStart As DateEditControl
    Private WithEvents DC_PeriodEnd As DateEditControl
    Private WithEvents DD_TimeSheet As DropDownControl
    Private WithEvents CE_AvgWage As PopupCalcEditExt
    Private WithEvents DD_ExpAcc As DropDownControl
    Private WithEvents WGDaySummGrid As DocumentGridControl
    Private WithEvents WGDaySummTableView As DevExpress.Xpf.Grid.TableView
    Private WGDaySummList As List(Of WG_VacationCalc.MonthsDaySumm)
    Private YearMonthCol As DocumentGridColumn
    Private WorkingDays As DocumentGridColumn
    Private DayCol As DocumentGridColumn
    Private SummCol As DocumentGridColumn
    Private WithEvents CE_Day As PopupCalcEditExt
    Private CE_Summ As PopupCalcEditExt

#Region " Menu items "
    Private WithEvents BarSubItemReports As BarSubItem
    Private WithEvents BarButtonWgRepEntries As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem
#End Region

    ''' <summary>
    ''' Stays -1 unless OnNew finds the employee in the cache; the -1 makes OnNew skip loading the
    ''' average wage.
    ''' </summary>
    Private EmplID As Integer = -1
    Private AvgWage As Decimal = 0
    ''' <summary>
    ''' Maps each benefit type code to its caption. The constructor fills it.
    ''' </summary>
    Private BenefitsKeyValuesDict As New Dictionary(Of String, String)

    Sub New()

        ' Dictionary.Add throws on a repeated key, so the provider must return each benefit type
        ' code only once.
        For Each BTRow As Core.DirectoriesInner.CodeCaptionPairsRow In BOS.Data.GetBenefitTypesDataProviderInnerDir.Execute(Nothing)
            BenefitsKeyValuesDict.Add(BTRow.Code, BTRow.Caption)
        Next

    End Sub

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Documents_SocialBenefitCalc"
        End Get
    End Property

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return Doc.Decode(True)
        End Get
    End Property

    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' Both buttons act on the stored document's ISN, so they stay disabled until it is saved;
        ' AfterStore enables them again.
        If Not Doc.StoredInDb Then
            BarButtonWgRepEntries.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        Dim g As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")

        DC_Date = AddDateControl(g, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(g, Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        DD_BenefitType = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.WgInsBenefit, True, New BenefitTypesDataView(), False, HorizontalAlignment.Stretch)
        DD_Employee = AddDropDownControl(Nothing, Core.Resources.Employee, True, New EmployeesDataView(True, "", True), False, HorizontalAlignment.Stretch)
        ' The standard comments from the cache are only offered as choices; FillDocument stores
        ' whatever text the combo holds.
        Dim stdcomment = From c In BOS.Cache.CodeCaptionCache("STDCOMM").GetList Select c.Caption
        CB_Comment = AddComboBoxControl(Nothing, Core.Resources.Comment, 255, False, stdcomment, HorizontalAlignment.Stretch)
        Dim FMTabSheet As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
        Dim TabMain As LayoutGroup = AddTabedGroup(FMTabSheet, Core.Resources.General, "")

        Dim gr As LayoutGroup = AddLayoutGroup(TabMain, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_PeriodStart = AddDateControl(gr, Core.Resources.DatePeriod, True, False, HorizontalAlignment.Left)
        DC_PeriodStart.Margin = New Thickness(0, 0, 10, 0)
        DC_PeriodEnd = AddDateControl(gr, "", True, False, HorizontalAlignment.Left)
        DC_PeriodEnd.Margin = New Thickness(0, 0, 10, 0)
        CE_AvgWage = AddNumericControl(TabMain, BusinessObjects.Resources.Resources.WgAverageWages, False, 16, 2, False, True, HorizontalAlignment.Left)
        DD_TimeSheet = AddDropDownControl(TabMain, BusinessObjects.Resources.Resources.Tabel, False, New WTabelsDataView(False), False, HorizontalAlignment.Left)
        DD_ExpAcc = AddDropDownControl(TabMain, BusinessObjects.Resources.Resources.ExpAcc, False, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, HorizontalAlignment.Left)

        WGDaySummGrid = AddGrid(TabMain, BusinessObjects.Resources.Resources.WgListEntryDay & "/" & Core.Resources.Summa, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        ' With no buttons and no delete, the user cannot add or remove rows; rows come only from
        ' OnNew or LoadDataToControls.
        With WGDaySummGrid
            .IsRequired = True
            .ShowButtons = False
            .AllowDelete = False

            WGDaySummTableView = .View

            ' Month and WorkingDays are read-only and unfocusable, so Day and Summ are the only
            ' cells that take input.
            YearMonthCol = .AddStringColumn("YearMonth", Core.Resources.Month, 50, True)
            With YearMonthCol
                .ReadOnly = True
                .AllowFocus = False
                .TabStop = False
                .Width = 200
            End With
            WorkingDays = .AddNumberColumn("WorkingDays", BusinessObjects.Resources.Resources.WorkingDays, 2, 0, False, False, True, False)
            With WorkingDays
                .ReadOnly = True
                .AllowFocus = False
                .TabStop = False
                .Width = 100
            End With
            DayCol = .AddNumberColumn("Day", BusinessObjects.Resources.Resources.WgListEntryDay, 2, 0, False, True, True, False)
            SummCol = .AddNumberColumn("Summ", Core.Resources.Summa, 16, 2, False, True, True, False)
            ' Starts empty. While it is empty, the period-start handler does nothing, because its
            ' Count test fails.
            WGDaySummList = New List(Of WG_VacationCalc.MonthsDaySumm)
        End With


        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)
        RegistryKey = DocumentType.WG_VacationCalcDoc.ToString
        RestoreSettings(1090, 440)
    End Sub

    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        DC_Date.EditValue = BOS.Params.WgCalcDate
        ' On a freshly built window the list is still empty here, so the period-start handler
        ' skips its recompute; the rows are built below with zeros.
        DC_PeriodStart.EditValue = DC_Date.EditValue
        DD_BenefitType.Code = "920"

        Dim BeginDate As Date = DC_PeriodStart.EditValue
        WGDaySummList.Clear()
        ' Builds four consecutive months from the period start. DateAdd rolls the year, so a
        ' November start gives November, December, January and February.
        For i = 0 To 3
            Dim ms As New WG_VacationCalc.MonthsDaySumm
            ms.YearMonth = BeginDate.MonthName(False, True)
            ms.WorkingDays = 0
            ms.Day = 0
            ms.Summ = 0
            WGDaySummList.Add(ms)
            BeginDate = DateAdd(DateInterval.Month, 1, BeginDate)
        Next
        WGDaySummGrid.ItemsSource = WGDaySummList

        ' Setting the code raises the employee handler, which already loads the average wage; the
        ' block below loads it again through EmplID.
        DD_Employee.Code = Doc.EmplCode

        Dim Empl As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(DD_Employee.Code, True)
        If Empl IsNot Nothing Then
            EmplID = Empl.EmployeeID
        End If

        If EmplID <> -1 Then
            ' Setting the wage raises CE_AvgWage_EditValueChanged. That recomputes every row, and
            ' each sum comes out zero here because Day is zero.
            CE_AvgWage.EditValue = BOS.CS.GetDefaultAccrualSumAndTabelByEmplID(EmplID, DD_TimeSheet.Code)
        End If

        ' Suggests the counter value from the parameters. AfterStore advances the counter only if
        ' the saved number still matches it.
        SetNextDocumentNumber()
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()

        LoadDataToControls()

        ' Date, employee and benefit type are always locked when editing. Period, wage, account
        ' and grid lock only when entries already exist for this document's ISN.
        SetReadOnlyOnEditOnNewAfterSave(True, BOS.CS.ExistsSyntEntriesByISN(Doc.ISN))
        SetFocusOnActivation = BE_DocNum
        WriteDocItemInHistory(Doc)
    End Sub

    Protected Overrides Sub OnView()
        MyBase.OnView()

        LoadDataToControls()
        ' In view mode both flags are True, and the number and comment are locked as well, so
        ' nothing can be edited.
        SetReadOnlyOnEditOnNewAfterSave(True, True)
        BE_DocNum.IsReadOnly = True
        CB_Comment.IsReadOnly = True
    End Sub

    Private Sub LoadDataToControls()
        With Doc
            DC_Date.EditValue = .DocDate

            BE_DocNum.EditValue = .DocNum
            ' Set before the stored rows are loaded, so the period-start handler does not
            ' recompute them: their month names, working days and sums stay as saved.
            DC_PeriodStart.EditValue = .PeriodStart
            DC_PeriodEnd.EditValue = .PeriodEnd
            DD_BenefitType.Code = .BenefitType
            DD_Employee.Code = .EmplCode
            CB_Comment.EditValue = .Comment
            CE_AvgWage.EditValue = .WGAvgWage
            DD_TimeSheet.Code = .Timesheet
            DD_ExpAcc.Code = .SyntExpAcc
            ' Clearing and refilling keeps the same list object that the handlers index and that
            ' FillDocument hands back to Doc.
            WGDaySummList.Clear()
            For Each ds As WG_VacationCalc.MonthsDaySumm In .DaySummList
                WGDaySummList.Add(ds)
            Next
            WGDaySummGrid.ItemsSource = WGDaySummList
            WGDaySummGrid.Grid.RefreshData()
        End With
    End Sub

    ''' <summary>
    ''' The two flags are independent: OnEdit locks the identifying fields, and ExistsEntries locks
    ''' the values that feed the calculation.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean, ExistsEntries As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_Employee.IsReadOnly = OnEdit
        DD_BenefitType.IsReadOnly = OnEdit

        DC_PeriodStart.IsReadOnly = ExistsEntries
        DC_PeriodEnd.IsReadOnly = ExistsEntries
        DD_ExpAcc.IsReadOnly = ExistsEntries
        CE_AvgWage.IsReadOnly = ExistsEntries

        WGDaySummGrid.IsReadOnly = ExistsEntries
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = BOS.Params.SocBenefitCalcNumber
    End Sub

    Private Sub AddItemsToRibbon()
        Me.AddRibbonPageGroupReportes()

        BarSubItemReports = New BarSubItem
        With BarSubItemReports
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        ' Both buttons are created even when permission hides them, so ConstructUI and AfterStore
        ' can set IsEnabled without a null check.
        BarButtonWgRepEntries = New BarButtonItem()
        If BOS.CSBase().AllowOperationOrView(SubSystemTypes.SalarySS, NavigationBarCommands.WGEntries, True) Then
            With BarButtonWgRepEntries
                .Content = BusinessObjects.Resources.Resources.WgRepEntries
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonWgRepEntries.CreateLink)
            Dim BarLink As BarItemLink = BarButtonWgRepEntries.CreateLink
            ' A separate link is created for the sub-item, because one BarItemLink cannot sit in
            ' two link collections.
            BarLink.MergeType = BarItemMergeType.Remove
            BarSubItemReports.ItemLinks.Add(BarLink)
        End If

        BarButtonJumpTo = New BarButtonItem()
        If BOS.CSBase().AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            Me.AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If

        BarManager.Items.Add(BarSubItemReports)
        Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)
    End Sub

    Private Sub BarButtonWgRepEntries_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonWgRepEntries.ItemClick
        ShowDocReportByISN(NavigationBarCommands.WGEntries, Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Passes the document date as both ends of the range, so the journal opens on that single
        ' day.
        JumpToDocInJournal(Doc.ISN, Doc.DocType, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    ''' <summary>
    ''' The date check only warns. Answering Yes stores anyway, while No, the default button,
    ''' returns False and cancels the store.
    ''' </summary>
    Protected Overrides Function BeforeStore(sr As Core.StoreRequest) As Boolean
        Dim msg As String = ""

        CheckDateOnDateOff(msg)

        If Not String.IsNullOrWhiteSpace(msg) Then
            Dim Result As MessageBoxResult = MessageBox.Show(msg, Caption, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No, Me, 15, "")

            If Result = MessageBoxResult.No Then Return False
        End If

        Return True
    End Function

    Protected Overrides Sub FillDocument(sr As Core.StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            ' An empty date control stores the default Date value rather than leaving the old date
            ' in place.
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue
            Else
                .DocDate = CDate(Nothing)
            End If
            .PeriodStart = DC_PeriodStart.EditValue
            .PeriodEnd = DC_PeriodEnd.EditValue
            .BenefitType = DD_BenefitType.Code
            .EmplCode = DD_Employee.Code
            .WGAvgWage = CE_AvgWage.Value
            .Timesheet = DD_TimeSheet.Code
            .SyntExpAcc = DD_ExpAcc.Code
            .Comment = CB_Comment.Text
            ' The grid's list goes to the document as one object, so rows edited in the grid are
            ' the rows saved.
            .DaySummList = WGDaySummList

        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As Core.StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            ' Both sides are trimmed, so padding does not stop the counter from advancing. A
            ' number the user typed by hand leaves the counter unchanged.
            If BOS.Params.SocBenefitCalcNumber.Trim = .DocNum.Trim Then
                BOS.Params.SocBenefitCalcNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If
        End With

        WriteDocItemInHistory(Doc)

        ' Refreshes the open list panel with id dvpID, if there is one, so the saved row appears
        ' without a reload.
        Dim dvp As DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
        If dvp IsNot Nothing Then
            dvp.Update(Doc.ISN, True)
        End If
        BarButtonWgRepEntries.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Maps document field names to their editors; any other name, such as DocNum or Comment,
    ''' yields Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "BenefitType"
                Return DD_BenefitType
            Case "EmplCode"
                Return DD_Employee
            Case "AvgWage"
                Return CE_AvgWage
            Case "DaySummList"
                Return WGDaySummGrid
            Case "PeriodStart"
                Return DC_PeriodStart
            Case "PeriodEnd"
                Return DC_PeriodEnd
        End Select

        Return Nothing
    End Function

    Private Sub DC_PeriodStart_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_PeriodStart.EditValueChanged
        ' Count acts as a Boolean, so any non-zero count passes. The loop then addresses rows 0 to
        ' 3 directly, so it relies on the four rows that OnNew builds or that the saved document
        ' supplies.
        If DC_PeriodStart.EditValue IsNot Nothing AndAlso WGDaySummList.Count Then
            Dim BeginDate As Date = DC_PeriodStart.EditValue
            For i = 0 To 3
                WGDaySummList(i).YearMonth = BeginDate.MonthName(False, True)
                ' Working days come from the timesheet, looked up by month number and the current
                ' timesheet code.
                WGDaySummList(i).WorkingDays = BOS.CS.GetTabelInformation(BeginDate.Month, DD_TimeSheet.Code, 0)
                ' For example, a wage of 1500, 20 working days and 5 days gives 1500 / 20 * 5 =
                ' 375. A row with zero working days keeps its previous sum and avoids dividing by
                ' zero.
                If WGDaySummList(i).WorkingDays Then WGDaySummList(i).Summ = (CE_AvgWage.Value / WGDaySummList(i).WorkingDays * WGDaySummList(i).Day).RoundAs(2)
                BeginDate = DateAdd(DateInterval.Month, 1, BeginDate)
            Next
            WGDaySummGrid.Grid.RefreshData()
        End If
    End Sub

    Private Sub DD_Employee_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Employee.EditValueChanged
        If e.NewValue Is Nothing OrElse String.IsNullOrWhiteSpace(e.NewValue) Then Exit Sub

        Dim Empl As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(e.NewValue, True)
        If Empl IsNot Nothing Then
            CE_AvgWage.EditValue = BOS.CS.GetDefaultAccrualSumAndTabelByEmplID(Empl.EmployeeID, DD_TimeSheet.Code)
        End If
    End Sub

    Private Sub WGDaySummTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles WGDaySummTableView.CellValueChanged
        ' Only the Day column triggers a recompute, and an edit that leaves the value unchanged is
        ' ignored. CDec turns Nothing into 0, so an empty old value compares as zero.
        If e.Column IsNot DayCol OrElse CDec(e.OldValue) = CDec(e.Value) Then Exit Sub

        Dim MnDaySumm As WG_VacationCalc.MonthsDaySumm = WGDaySummGrid.Grid.GetRow(e.RowHandle)
        ' Uses the new cell value e.Value as the day count; the month's working days and the
        ' current wage supply the other terms.
        If MnDaySumm.WorkingDays <> 0 Then MnDaySumm.Summ = (CE_AvgWage.Value / MnDaySumm.WorkingDays * CDec(e.Value)).RoundAs(2)
    End Sub

    Private Sub DD_TimeSheet_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_TimeSheet.EditValueChanged
        ' Clearing the timesheet leaves the rows as they are, keeping the working days from the
        ' previous timesheet.
        If e.NewValue Is Nothing OrElse String.IsNullOrWhiteSpace(e.NewValue) Then Exit Sub

        If DC_PeriodStart.EditValue IsNot Nothing AndAlso WGDaySummList.Count > 0 Then
            Dim BeginDate As Date = DC_PeriodStart.EditValue
            For i = 0 To 3
                ' Reads the code from e.NewValue, the value just chosen, and uses the same month
                ' walk as the period-start handler.
                WGDaySummList(i).WorkingDays = BOS.CS.GetTabelInformation(BeginDate.Month, e.NewValue, 0)
                If WGDaySummList(i).WorkingDays Then
                    WGDaySummList(i).Summ = (CE_AvgWage.Value / WGDaySummList(i).WorkingDays * WGDaySummList(i).Day).RoundAs(2)
                End If
                BeginDate = DateAdd(DateInterval.Month, 1, BeginDate)
            Next
            WGDaySummGrid.Grid.RefreshData()
        End If
    End Sub

    Private Sub CE_AvgWage_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_AvgWage.EditValueChanged
        ' Recomputes every row with the new wage. Rows with zero working days keep their sums.
        For Each MnDaySumm In WGDaySummList
            If MnDaySumm.WorkingDays <> 0 Then MnDaySumm.Summ = (CE_AvgWage.Value / MnDaySumm.WorkingDays * CDec(MnDaySumm.Day)).RoundAs(2)
        Next
        WGDaySummGrid.Grid.RefreshData()
    End Sub

    ''' <summary>
    ''' Fills msg with at most one warning: the hire check exits early, so the dismissal check runs
    ''' only when hiring raises no issue.
    ''' </summary>
    Private Sub CheckDateOnDateOff(ByRef msg As String)
        Dim CalcDate As Date = BOS.Params.WgCalcDate
        ' Both dates are cut back to the first of the month, so only the month matters. A
        ' calculation date in March against a hire in April warns; a hire in the same month does
        ' not.
        CalcDate = DateSerial(Year(CalcDate), Month(CalcDate), 1)
        Dim Empl As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(DD_Employee.Code, True)
        Dim DateOn As Date

        If Empl IsNot Nothing AndAlso Empl.DateOn IsNot Nothing Then
            DateOn = Empl.DateOn
            DateOn = DateSerial(Year(DateOn), Month(DateOn), 1)
            If CalcDate < DateOn Then
                msg = String.Format(BusinessObjects.Resources.Resources.DataOnIsMoreThanCalcDt, DD_Employee.Code)
                Exit Sub
            End If
        End If

        Dim DateOff As Date

        If Empl IsNot Nothing AndAlso Empl.DateOff IsNot Nothing Then
            DateOff = Empl.DateOff
            ' Moves the dismissal date to the first of the following month; DateSerial turns month
            ' 13 into January of the next year. With a March dismissal, a calculation in April or
            ' later warns, and one in March passes.
            DateOff = DateSerial(Year(DateOff), Month(DateOff) + 1, 1)
            If CalcDate >= DateOff Then
                msg = String.Format(BusinessObjects.Resources.Resources.DataOffIsLessThanCalcDt, DD_Employee.Code)
            End If
        End If

    End Sub

#Region "Print"

    Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, ByVal mode As PrintMode)
        PrintPreview(Doc, template, mode)
    End Sub
    ''' <summary>
    ''' Printing is allowed, and AllowPrintOnNew below allows it for a document not yet saved.
    ''' </summary>
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function
    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        ' Templates come from the template cache under key "D", filtered by this document's type;
        ' the default template is chosen the same way below.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(Doc.DocType, "")
    End Function
    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(Doc.DocType, "")
    End Function

#End Region
End Class
