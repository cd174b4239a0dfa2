' Builds payroll reports in Excel for the WPF client: income tax and social tax statements, an
' employee time sheet and a payment list. The public dialog methods show a DialogWindow and read
' the chosen values back by control key once ShowDialog returns True. Most of them then resolve
' employees from BOS.Cache.Employees, and each passes its choices to a private Export method, with
' any exception caught into Settings.ErrorHandler. The Export methods get rows from
' BusinessObjects.Reports.WExcelReports and flatten them into arrays. They copy a default print
' template of kind "D" to a temp file, open it read-only in a new Excel instance, run its
' ModCommon.Import macro with the arrays and leave Excel visible.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Reports.WExcelReports
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.Text
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports MessageBox = QuataVik.Core.UI.MessageBox
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources.Resources

Namespace Reports
    ''' <summary>
    ''' This class gathers user choices and drives Excel. The business object of the same name,
    ''' created inside each Export method, supplies the computed rows.
    ''' </summary>
    Public Class WExcelReports

#Region "Forms"

        ''' <summary>
        ''' Dialog for the social tax report over a department or one employee. EmplCode preselects
        ''' the Employee drop-down. If the user leaves Employee blank, the whole list for the chosen
        ''' Department is used instead. If a chosen code is not found in the cache, the list is
        ''' empty rather than an error.
        ''' </summary>
        Public Sub WGSocialTaxReport(Optional ByVal EmplCode As String = "")
            Try
                Dim WOverTimeReport As New DialogWindow(Nothing)
                WOverTimeReport.Caption = Resources.WGSocTaxReport
                WOverTimeReport.Name = "WGSocialTaxReport"
                WOverTimeReport.HelpId = "Salary_Reports_IncomeTax"
                Dim ControlGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = WOverTimeReport.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                WOverTimeReport.AddStoreValuesButton(ControlGroup)
                Dim SD As MonthYearControl = WOverTimeReport.AddMonthYearControl(ControlGroup, "StartDate", Resources.MonthYear, True, True, True)
                ' The month defaults to the payroll calculation date in BOS.Params.WgCalcDate;
                ' only its year and month are used later.
                SD.EditValue = BOS.Params.WgCalcDate
                WOverTimeReport.AddDropDownControl("Department", Resources.Department, New CodeCaptionPairsDataView("DEPARTMENTS"), False, False, True, True, -1)
                WOverTimeReport.AddDropDownControl("Employee", QuataVik.Core.Resources.Employee, New EmployeesDataView(True, "", True), False, False, True, True, -1).Code = EmplCode
                WOverTimeReport.AddLine()
                ' Div scales every amount written to the sheet, and RndLvl is the number of
                ' decimal places kept after that division. The defaults 1 and 2 leave amounts as
                ' stored, rounded to cents.
                Dim DivC As DevExpress.Xpf.Editors.PopupCalcEdit = WOverTimeReport.AddNumericControl("Div", Resources.QntUnit, 16, 2, True, False, True, True)
                DivC.Value = 1
                Dim RndLvlC As DevExpress.Xpf.Editors.PopupCalcEdit = WOverTimeReport.AddNumericControl("RndLvl", QuataVik.Core.Resources.DegreeOfRound, 1, 0, False, False, True, True)
                RndLvlC.Value = 2
                ' ReportType defaults to code 2. The export methods act only on 1 and 2, and the
                ' chosen code string is converted to Short after the dialog closes.
                WOverTimeReport.AddDropDownControl("ReportType", Resources.ReportType, New GeIncomeTaxReportTypesDataView, True, False, True, True, -1).Code = CStr(2)
                ' Values are read back by the same string keys given to the Add... calls, so
                ' renaming a key on one side breaks the DirectCast lookups below.
                If WOverTimeReport.ShowDialog Then
                    Dim SelEmplColl As ReadOnlyCollection(Of EmployeesCacheRow)
                    Dim SelEmplCode As String = DirectCast(WOverTimeReport.Value("Employee"), String)
                    If Not String.IsNullOrWhiteSpace(SelEmplCode) Then
                        Dim SelEmplList As New List(Of EmployeesCacheRow)
                        ' Only this employee is reported. If the lookup returns Nothing, the list
                        ' passed on is empty.
                        Dim SelEmplRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(SelEmplCode, True)
                        If SelEmplRow IsNot Nothing Then
                            SelEmplList.Add(SelEmplRow)
                        End If
                        SelEmplColl = SelEmplList.AsReadOnly
                    Else
                        ' With no employee chosen, GetList receives the selected Department code
                        ' as it stands.
                        SelEmplColl = BOS.Cache.Employees.GetList(DirectCast(WOverTimeReport.Value("Department"), String))
                    End If
                    ' StartDate is split into its year and a two-digit month string, so March
                    ' becomes "03". The DirectCast calls assume the numeric controls hold boxed
                    ' Decimal values, and RndLvl is narrowed to Integer.
                    ExportWGSocialTaxReportGE(SelEmplColl, CDate(WOverTimeReport.Value("StartDate")).Year, CDate(WOverTimeReport.Value("StartDate")).Month.ToString("D2"), DirectCast(WOverTimeReport.Value("Div"), Decimal), CInt(DirectCast(WOverTimeReport.Value("RndLvl"), Decimal)), CShort(CInt(DirectCast(WOverTimeReport.Value("ReportType"), String))))
                End If
                WOverTimeReport = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Same dialog as WGSocialTaxReport but without the Department and Employee choices; the
        ''' employees come from the caller as IDs.
        ''' </summary>
        Public Sub WGSocialTaxReportMini(ByVal EmployeeIDsList As List(Of Integer))
            Try
                Dim WOverTimeReport As New DialogWindow(Nothing)
                WOverTimeReport.Caption = Resources.WGSocTaxReport
                WOverTimeReport.Name = "WgSocialTaxReport"
                WOverTimeReport.HelpId = "Salary_Reports_IncomeTax"
                Dim ControlGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = WOverTimeReport.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                WOverTimeReport.AddStoreValuesButton(ControlGroup)
                Dim SD As MonthYearControl = WOverTimeReport.AddMonthYearControl(ControlGroup, "StartDate", Resources.MonthYear, True, True, True)
                SD.EditValue = BOS.Params.WgCalcDate
                WOverTimeReport.AddLine()
                Dim DivC As DevExpress.Xpf.Editors.PopupCalcEdit = WOverTimeReport.AddNumericControl("Div", Resources.QntUnit, 16, 2, True, False, True, True)
                DivC.Value = 1
                Dim RndLvlC As DevExpress.Xpf.Editors.PopupCalcEdit = WOverTimeReport.AddNumericControl("RndLvl", QuataVik.Core.Resources.DegreeOfRound, 1, 0, False, False, True, True)
                RndLvlC.Value = 2
                WOverTimeReport.AddDropDownControl("ReportType", Resources.ReportType, New GeIncomeTaxReportTypesDataView, True, False, True, True, -1).Code = CStr(2)
                If WOverTimeReport.ShowDialog Then
                    Dim SelEmplColl As New List(Of EmployeesCacheRow)
                    ' IDs missing from the cache are skipped silently, and a repeated ID adds that
                    ' employee twice.
                    For Each ID As Integer In EmployeeIDsList
                        Dim SelEmplRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(ID, True)
                        If SelEmplRow IsNot Nothing Then
                            SelEmplColl.Add(SelEmplRow)
                        End If
                    Next
                    ' The list is wrapped read-only to match the export signature. The same
                    ' StartDate, Div, RndLvl and ReportType conversions as in WGSocialTaxReport
                    ' apply.
                    ExportWGSocialTaxReportGE(SelEmplColl.AsReadOnly, CDate(WOverTimeReport.Value("StartDate")).Year, CDate(WOverTimeReport.Value("StartDate")).Month.ToString("D2"), DirectCast(WOverTimeReport.Value("Div"), Decimal), CInt(DirectCast(WOverTimeReport.Value("RndLvl"), Decimal)), CShort(CInt(DirectCast(WOverTimeReport.Value("ReportType"), String))))
                End If
                WOverTimeReport = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Mirrors WGSocialTaxReport control for control and shares its HelpId, but ends in
        ''' ExportWGIncomeTaxReportGE.
        ''' </summary>
        Public Sub WGIncomeTaxReport(Optional ByVal EmplCode As String = "")
            Try
                Dim WOverTimeReport As New DialogWindow(Nothing)
                WOverTimeReport.Caption = Resources.WgIncomeTaxReport
                WOverTimeReport.Name = "WgIncomeTaxReport"
                WOverTimeReport.HelpId = "Salary_Reports_IncomeTax"
                Dim ControlGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = WOverTimeReport.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                WOverTimeReport.AddStoreValuesButton(ControlGroup)
                Dim SD As MonthYearControl = WOverTimeReport.AddMonthYearControl(ControlGroup, "StartDate", Resources.MonthYear, True, True, True)
                SD.EditValue = BOS.Params.WgCalcDate
                WOverTimeReport.AddDropDownControl("Department", Resources.Department, New CodeCaptionPairsDataView("DEPARTMENTS"), False, False, True, True, -1)
                WOverTimeReport.AddDropDownControl("Employee", QuataVik.Core.Resources.Employee, New EmployeesDataView(True, "", True), False, False, True, True, -1).Code = EmplCode
                WOverTimeReport.AddLine()
                Dim DivC As DevExpress.Xpf.Editors.PopupCalcEdit = WOverTimeReport.AddNumericControl("Div", Resources.QntUnit, 16, 2, True, False, True, True)
                DivC.Value = 1
                Dim RndLvlC As DevExpress.Xpf.Editors.PopupCalcEdit = WOverTimeReport.AddNumericControl("RndLvl", QuataVik.Core.Resources.DegreeOfRound, 1, 0, False, False, True, True)
                RndLvlC.Value = 2
                WOverTimeReport.AddDropDownControl("ReportType", Resources.ReportType, New GeIncomeTaxReportTypesDataView, True, False, True, True, -1).Code = CStr(2)

                If WOverTimeReport.ShowDialog Then
                    Dim SelEmplColl As ReadOnlyCollection(Of EmployeesCacheRow)
                    Dim SelEmplCode As String = DirectCast(WOverTimeReport.Value("Employee"), String)
                    If Not String.IsNullOrWhiteSpace(SelEmplCode) Then
                        Dim SelEmplList As New List(Of EmployeesCacheRow)
                        Dim SelEmplRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(SelEmplCode, True)
                        If SelEmplRow IsNot Nothing Then
                            SelEmplList.Add(SelEmplRow)
                        End If
                        SelEmplColl = SelEmplList.AsReadOnly
                    Else
                        SelEmplColl = BOS.Cache.Employees.GetList(DirectCast(WOverTimeReport.Value("Department"), String))
                    End If
                    ExportWGIncomeTaxReportGE(SelEmplColl, CDate(WOverTimeReport.Value("StartDate")).Year, CDate(WOverTimeReport.Value("StartDate")).Month.ToString("D2"), DirectCast(WOverTimeReport.Value("Div"), Decimal), CInt(DirectCast(WOverTimeReport.Value("RndLvl"), Decimal)), CShort(CInt(DirectCast(WOverTimeReport.Value("ReportType"), String))))
                End If
                WOverTimeReport = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' ID-driven variant of WGIncomeTaxReport. Because the income rows are compacted later, a
        ''' repeated ID ends up merged into one row per income type with summed amounts.
        ''' </summary>
        Public Sub WGIncomeTaxReportMini(ByVal EmployeeIDsList As List(Of Integer))
            Try
                Dim WOverTimeReport As New DialogWindow(Nothing)
                WOverTimeReport.Caption = Resources.WgIncomeTaxReport
                WOverTimeReport.Name = "WgIncomeTaxReport"
                WOverTimeReport.HelpId = "Salary_Reports_IncomeTax"
                Dim ControlGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = WOverTimeReport.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                WOverTimeReport.AddStoreValuesButton(ControlGroup)
                Dim SD As MonthYearControl = WOverTimeReport.AddMonthYearControl(ControlGroup, "StartDate", Resources.MonthYear, True, True, True)
                SD.EditValue = BOS.Params.WgCalcDate
                WOverTimeReport.AddLine()
                Dim DivC As DevExpress.Xpf.Editors.PopupCalcEdit = WOverTimeReport.AddNumericControl("Div", Resources.QntUnit, 16, 2, True, False, True, True)
                DivC.Value = 1
                Dim RndLvlC As DevExpress.Xpf.Editors.PopupCalcEdit = WOverTimeReport.AddNumericControl("RndLvl", QuataVik.Core.Resources.DegreeOfRound, 1, 0, False, False, True, True)
                RndLvlC.Value = 2
                WOverTimeReport.AddDropDownControl("ReportType", Resources.ReportType, New GeIncomeTaxReportTypesDataView, True, False, True, True, -1).Code = CStr(2)

                If WOverTimeReport.ShowDialog Then
                    Dim SelEmplColl As New List(Of EmployeesCacheRow)
                    For Each ID As Integer In EmployeeIDsList
                        Dim SelEmplRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(ID, True)
                        If SelEmplRow IsNot Nothing Then
                            SelEmplColl.Add(SelEmplRow)
                        End If
                    Next
                    ExportWGIncomeTaxReportGE(SelEmplColl.AsReadOnly, CDate(WOverTimeReport.Value("StartDate")).Year, CDate(WOverTimeReport.Value("StartDate")).Month.ToString("D2"), DirectCast(WOverTimeReport.Value("Div"), Decimal), CInt(DirectCast(WOverTimeReport.Value("RndLvl"), Decimal)), CShort(CInt(DirectCast(WOverTimeReport.Value("ReportType"), String))))
                End If
                WOverTimeReport = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

#End Region

#Region "Excel"

        ''' <summary>
        ''' Builds the income tax statement for one month. For each employee it collects one row
        ''' (ReportType 1) or a list of rows (ReportType 2), and splits each into up to three output
        ''' rows by income kind. It then compacts rows with equal keys and sends an 8-column array
        ''' to the Import macro of the template for report 126.
        ''' </summary>
        Private Sub ExportWGIncomeTaxReportGE(ByVal EmployeeList As ReadOnlyCollection(Of EmployeesCacheRow), ByVal Year As Integer, ByVal Month As String, ByVal Div As Decimal, ByVal RndLvl As Integer, ByVal ReportType As Short)
            Dim ReadyProducts(,) As Object
            Dim WgNotCalc As Boolean = False
            ' The business-side report object fills ReportRow or ReportRowList for each employee.
            Dim ReportProcs As New BusinessObjects.Reports.WExcelReports(BOS)
            ' ReportRow is created once and passed to every ReportType 1 call. It is also the
            ' control variable of the inner For Each below, so after that loop it refers to the
            ' last row of the list.
            Dim ReportRow As New GEEmployeeIncomeTaxTableRow
            Dim ReportRowList As List(Of GEEmployeeIncomeTaxTableRow)
            ' Month is the two-digit string from the dialog. DateEnd is the day before the first
            ' of the next month. For month 12, DateSerial rolls month 13 into January of the next
            ' year, so DateEnd is still December 31.
            Dim DateBegin As Date = DateSerial(Year, CInt(Month), 1)
            Dim DateEnd As Date = DateAdd(DateInterval.Day, -1, DateSerial(Year, (CInt(Month) + 1), 1))
            Dim FinalReportList As New List(Of GEIncomeTaxReportRow)
            Dim FinalReportRowTemp As GEIncomeTaxReportRow
            ' Both percentages are divided by 100 where used, and they are used only when a
            ' ReportType 2 row must be taxed in this method.
            Dim PIT As Decimal = BOS.Params.WgIncomeTaxPercent
            Dim SocTaxPrc As Decimal = BOS.Params.WgEmployeeSocialTaxPercent

            ' For ReportType 2 the user sees the CalcTaxBeforeIncomeTaxReport message before any
            ' data is read. It is informational only and does not stop the export.
            If ReportType = 2 Then
                MessageBox.Show(Resources.CalcTaxBeforeIncomeTaxReport, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

            For Each EmplRow As EmployeesCacheRow In EmployeeList
                ReportRowList = New List(Of GEEmployeeIncomeTaxTableRow)
                ' A True result from WgIncomeTaxRepRowGE sets WgNotCalc, which later makes the
                ' user confirm before Excel opens.
                If ReportType = 1 Then
                    If ReportProcs.WgIncomeTaxRepRowGE(EmplRow.EmployeeID, DateBegin, DateEnd, ReportRow) Then
                        WgNotCalc = True
                    End If
                    ReportRowList.Add(ReportRow)
                ElseIf ReportType = 2 Then
                    ReportProcs.WgIncomeTaxRepRowGEPayments(EmplRow.EmployeeID, DateBegin, DateEnd, ReportRowList)
                End If
                For Each ReportRow In ReportRowList
                    ' Salary-base income becomes a row with IncomeType "1". One source row can
                    ' yield up to three output rows, of types "1", "7" and "6", each with the same
                    ' employee, address and country fields.
                    If ReportRow.SalaryBaseIncomeTotal <> 0 Then
                        FinalReportRowTemp = New GEIncomeTaxReportRow
                        With FinalReportRowTemp
                            .EmplID = EmplRow.EmployeeID
                            .FullName = EmplRow.Caption
                            .SocCardNum = EmplRow.SocCardNum
                            .IncomeType = "1"
                            .TotalIncome = ReportRow.SalaryBaseIncomeTotal
                            .IncomeWithTax = ReportRow.SalaryBaseIncomeWithTax
                            ' IncomeWithoutTax is the untaxed remainder: TotalIncome 1500 with
                            ' IncomeWithTax 1200 gives 300.
                            .IncomeWithoutTax = CDec(.TotalIncome - .IncomeWithTax)
                            .SocTax = ReportRow.SocTax
                            ' The tax is chosen in priority order. A PartialPay row keeps its own
                            ' IncTax, and ReportType 1 takes the precomputed total tax. Otherwise
                            ' the tax is computed here, and if IncomeWithTax is not positive,
                            ' IncomeTax is left unassigned.
                            If ReportRow.PartialPay Then
                                .IncomeTax = ReportRow.IncTax
                            ElseIf ReportType = 1 Then
                                .IncomeTax = ReportRow.SalaryBaseIncomeTotalTax
                            ElseIf .IncomeWithTax > 0 Then
                                ' Worked example: IncomeWithTax 1000, SocTax 20 and PIT 20 give
                                ' (1000 - 20) * 20 / 100 = 196.00.
                                .IncomeTax = RoundAs(CDec((.IncomeWithTax - .SocTax) * PIT / 100), 2)
                            End If
                            ' The address is City1 and Street1 when RegPlace or RegSameStay is
                            ' set, else City2 and Street2 when StayPlace is set, else
                            ' AddressLine1. The comma goes in only when both parts are non-blank,
                            ' so city "A" and street "B" give "A, B", while a blank city gives
                            ' just "B".
                            If EmplRow.RegPlace OrElse EmplRow.RegSameStay Then
                                .Address = EmplRow.City1
                                If ((Not String.IsNullOrWhiteSpace(EmplRow.City1)) AndAlso (Not String.IsNullOrWhiteSpace(EmplRow.Street1))) Then
                                    .Address &= ", "
                                End If
                                .Address &= EmplRow.Street1
                            ElseIf EmplRow.StayPlace Then
                                .Address = EmplRow.City2
                                If ((Not String.IsNullOrWhiteSpace(EmplRow.City2)) AndAlso (Not String.IsNullOrWhiteSpace(EmplRow.Street2))) Then
                                    .Address &= ", "
                                End If
                                .Address &= EmplRow.Street2
                            Else
                                .Address = EmplRow.AddressLine1
                            End If
                            ' Country is the Georgia resource text only when RegPlace is set;
                            ' RegSameStay alone does not select it. Otherwise it is the caption of
                            ' Country2 in the COUNTRIES code cache. A Country2 code not found
                            ' there leaves Country unassigned, and a blank Country2 gives the
                            ' empty string.
                            If EmplRow.RegPlace Then
                                .Country = Resources.Georgia
                            ElseIf Not String.IsNullOrWhiteSpace(EmplRow.Country2) Then
                                Dim Country As CodeCaptionPairsRow = BOS.Cache.CodeCaptionCache("COUNTRIES").GetRowByCode(EmplRow.Country2, True)
                                If Country IsNot Nothing Then
                                    .Country = Country.Caption
                                End If
                            Else
                                .Country = ""
                            End If
                        End With
                        FinalReportList.Add(FinalReportRowTemp)
                    End If
                    ' Civil contract income becomes a row with IncomeType "7". Unlike the salary
                    ' row, the computed case also recomputes the social tax, from
                    ' CivilContractIncomeWithSocTax: 500 at SocTaxPrc 2 gives 10.00.
                    If ReportRow.CivilContractIncomeTotal <> 0 Then
                        FinalReportRowTemp = New GEIncomeTaxReportRow
                        With FinalReportRowTemp
                            .EmplID = EmplRow.EmployeeID
                            .FullName = EmplRow.Caption
                            .SocCardNum = EmplRow.SocCardNum
                            .IncomeType = "7"
                            .TotalIncome = ReportRow.CivilContractIncomeTotal
                            .IncomeWithTax = ReportRow.CivilContractIncomeWithTax
                            .IncomeWithoutTax = CDec(.TotalIncome - .IncomeWithTax)
                            .SocTax = ReportRow.SocTax
                            If ReportRow.PartialPay Then
                                .IncomeTax = ReportRow.IncTax
                            ElseIf ReportType = 1 Then
                                .IncomeTax = ReportRow.CivilContractIncomeTotalTax
                            ElseIf .IncomeWithTax > 0 Then
                                ' This replaces the SocTax copied from ReportRow above, so the
                                ' income tax on the next line deducts the recomputed value.
                                .SocTax = RoundAs(CDec(ReportRow.CivilContractIncomeWithSocTax * SocTaxPrc / 100), 2)
                                .IncomeTax = RoundAs(CDec((.IncomeWithTax - .SocTax) * PIT / 100), 2)
                            End If
                            If EmplRow.RegPlace OrElse EmplRow.RegSameStay Then
                                .Address = EmplRow.City1
                                If ((Not String.IsNullOrWhiteSpace(EmplRow.City1)) AndAlso (Not String.IsNullOrWhiteSpace(EmplRow.Street1))) Then
                                    .Address &= ", "
                                End If
                                .Address &= EmplRow.Street1
                            ElseIf EmplRow.StayPlace Then
                                .Address = EmplRow.City2
                                If ((Not String.IsNullOrWhiteSpace(EmplRow.City2)) AndAlso (Not String.IsNullOrWhiteSpace(EmplRow.Street2))) Then
                                    .Address &= ", "
                                End If
                                .Address &= EmplRow.Street2
                            Else
                                .Address = EmplRow.AddressLine1
                            End If
                            If EmplRow.RegPlace Then
                                .Country = Resources.Georgia
                            ElseIf Not String.IsNullOrWhiteSpace(EmplRow.Country2) Then
                                Dim Country As CodeCaptionPairsRow = BOS.Cache.CodeCaptionCache("COUNTRIES").GetRowByCode(EmplRow.Country2, True)
                                If Country IsNot Nothing Then
                                    .Country = Country.Caption
                                End If
                            Else
                                .Country = ""
                            End If
                        End With
                        FinalReportList.Add(FinalReportRowTemp)
                    End If
                    ' Other income becomes a row with IncomeType "6". In the computed case, social
                    ' tax is taken from IncomeWithTax itself: 400 at SocTaxPrc 2 gives 8.00, then
                    ' the income tax is (400 - 8) * PIT / 100.
                    If ReportRow.OtherIncomeTotal <> 0 Then
                        FinalReportRowTemp = New GEIncomeTaxReportRow
                        With FinalReportRowTemp
                            .EmplID = EmplRow.EmployeeID
                            .FullName = EmplRow.Caption
                            .SocCardNum = EmplRow.SocCardNum
                            .IncomeType = "6"
                            .TotalIncome = ReportRow.OtherIncomeTotal
                            .IncomeWithTax = ReportRow.OtherIncomeWithTax
                            .IncomeWithoutTax = CDec(.TotalIncome - .IncomeWithTax)
                            .SocTax = ReportRow.SocTax
                            If ReportRow.PartialPay Then
                                .IncomeTax = ReportRow.IncTax
                            ElseIf ReportType = 1 Then
                                .IncomeTax = ReportRow.OtherIncomeTotalTax
                            ElseIf .IncomeWithTax > 0 Then
                                .SocTax = RoundAs(CDec(.IncomeWithTax * SocTaxPrc / 100), 2)
                                .IncomeTax = RoundAs(CDec((.IncomeWithTax - .SocTax) * PIT / 100), 2)
                            End If
                            If EmplRow.RegPlace OrElse EmplRow.RegSameStay Then
                                .Address = EmplRow.City1
                                If ((Not String.IsNullOrWhiteSpace(EmplRow.City1)) AndAlso (Not String.IsNullOrWhiteSpace(EmplRow.Street1))) Then
                                    .Address &= ", "
                                End If
                                .Address &= EmplRow.Street1
                            ElseIf EmplRow.StayPlace Then
                                .Address = EmplRow.City2
                                If ((Not String.IsNullOrWhiteSpace(EmplRow.City2)) AndAlso (Not String.IsNullOrWhiteSpace(EmplRow.Street2))) Then
                                    .Address &= ", "
                                End If
                                .Address &= EmplRow.Street2
                            Else
                                .Address = EmplRow.AddressLine1
                            End If
                            If EmplRow.RegPlace Then
                                .Country = Resources.Georgia
                            ElseIf Not String.IsNullOrWhiteSpace(EmplRow.Country2) Then
                                Dim Country As CodeCaptionPairsRow = BOS.Cache.CodeCaptionCache("COUNTRIES").GetRowByCode(EmplRow.Country2, True)
                                If Country IsNot Nothing Then
                                    .Country = Country.Caption
                                End If
                            Else
                                .Country = ""
                            End If
                        End With
                        FinalReportList.Add(FinalReportRowTemp)
                    End If
                Next
            Next

            ' For ReportType 2, a run with no non-zero income rows at all is an error rather than
            ' an empty sheet; ReportType 1 may still export an empty sheet.
            If ReportType = 2 AndAlso FinalReportList.Count = 0 Then
                Throw New ASException(Resources.PaymentsNotExist)
            End If

            ' The list must be compacted before the array is sized, because merging rows can
            ' shorten it.
            CompactIncomeReportRows(FinalReportList)

            ' The array is rows by 8 columns. An empty list still gets one row of Nothing values,
            ' so the macro always receives a two-dimensional array with at least one row.
            If FinalReportList.Count > 0 Then
                ReDim ReadyProducts(FinalReportList.Count - 1, 7)
            Else
                ReDim ReadyProducts(0, 7)
            End If

            For i As Integer = 0 To FinalReportList.Count - 1
                With FinalReportList(i)
                    ReadyProducts(i, 0) = .FullName
                    ReadyProducts(i, 1) = .Address
                    ReadyProducts(i, 2) = .SocCardNum
                    ReadyProducts(i, 3) = .Country
                    ReadyProducts(i, 4) = .IncomeType
                    ' Amounts are divided by Div and rounded to RndLvl places: 12345.67 with Div
                    ' 1000 and RndLvl 2 is written as 12.35. Column 6 holds the income tax and
                    ' column 7 the untaxed part.
                    ReadyProducts(i, 5) = RoundAs(CDec(.TotalIncome / Div), RndLvl)
                    ReadyProducts(i, 6) = RoundAs(CDec(.IncomeTax / Div), RndLvl)
                    ReadyProducts(i, 7) = RoundAs(CDec(.IncomeWithoutTax / Div), RndLvl)
                End With
            Next

            ' Excel opens only if no employee was flagged, or if the user answers anything but No
            ' to the NotCalcSalaryForAll question, whose default is No. Declining ends the method
            ' with nothing exported.
            If Not WgNotCalc OrElse MessageBox.Show(Resources.NotCalcSalaryForAll, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                Dim ExcelApp As New Microsoft.Office.Interop.Excel.Application
                Dim ExcelFile As Microsoft.Office.Interop.Excel.Workbook
                ' Both temp names share a prefix built from the period with slashes removed. The
                ' .tmp name receives the template copy and the .xml name is the SaveAs target.
                Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("IncomeTax_" & Replace(DateBegin.FormatDDMMYY, "/", "") & "_" & Replace(DateEnd.FormatDDMMYY, "/", ""), ".tmp")
                Dim TempFileName1 As String = SettingsHelper.GetTempFileNameByPrephix("IncomeTax_" & Replace(DateBegin.FormatDDMMYY, "/", "") & "_" & Replace(DateEnd.FormatDDMMYY, "/", ""), ".xml")
                ' If report 126 has no default template, the export stops with
                ' PrintTemplateNotFound before any workbook is opened.
                Dim Templates As New TemplatesDataProvider(BOS, 0, "D")
                Dim Template As PrintTemplate = BOS.Cache.Templates("D").
                    GetReportDefaultPrintTemplate(126)
                If Template Is Nothing Then
                    Throw New ASException(QuataVik.Core.Resources.PrintTemplateNotFound)
                Else
                    Templates.ExportToFile(Template.Name, TempFileName)
                End If
                ' The third argument opens the workbook read-only, so the template copy itself is
                ' never written back.
                ExcelFile = ExcelApp.Workbooks.Open(TempFileName, Type.Missing, True)
                With ExcelFile.Application
                    .DisplayAlerts = False
                    ' Alerts are suppressed while ModCommon.Import runs with ReadyProducts as its
                    ' only argument, and restored before SaveAs.
                    .Run(ExcelFile.Name & "!ModCommon.Import", ReadyProducts)
                    Dim FileFormat As Integer = 46
                    .DisplayAlerts = True
                    ' Only this export saves a copy of the result, under the .xml name, without
                    ' changing the access mode. The other exports here leave the workbook unsaved.
                    ExcelFile.SaveAs(TempFileName1, FileFormat, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange)
                    ' The Excel instance is never closed here; making it visible hands it over to
                    ' the user.
                    .ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                    .Visible = True
                End With
            End If
        End Sub

        ''' <summary>
        ''' Same flow as ExportWGIncomeTaxReportGE, except that each source row yields at most one
        ''' output row and nothing is recomputed or compacted. The template for report 145 receives
        ''' the result.
        ''' </summary>
        Private Sub ExportWGSocialTaxReportGE(ByVal EmployeeList As ReadOnlyCollection(Of EmployeesCacheRow), ByVal Year As Integer, ByVal Month As String, ByVal Div As Decimal, ByVal RndLvl As Integer, ByVal ReportType As Short)
            Dim ReadyProducts(,) As Object
            Dim WgNotCalc As Boolean = False
            Dim ReportProcs As New BusinessObjects.Reports.WExcelReports(BOS)
            Dim ReportRow As New GEEmployeeSocTaxTableRow
            Dim ReportRowList As List(Of GEEmployeeSocTaxTableRow)
            Dim DateBegin As Date = DateSerial(Year, CInt(Month), 1)
            Dim DateEnd As Date = DateAdd(DateInterval.Day, -1, DateSerial(Year, (CInt(Month) + 1), 1))
            Dim FinalReportList As New List(Of GESocialTaxReportRow)
            Dim FinalReportRowTemp As GESocialTaxReportRow

            ' The reminder reuses the income tax message resource.
            If ReportType = 2 Then
                MessageBox.Show(Resources.CalcTaxBeforeIncomeTaxReport, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

            For Each EmplRow As EmployeesCacheRow In EmployeeList
                ReportRowList = New List(Of GEEmployeeSocTaxTableRow)
                If ReportType = 1 Then
                    ' A True result marks WgNotCalc for the later confirmation. ReportRow is
                    ' shared across employees and reused as the inner loop variable, as in the
                    ' income tax export.
                    If ReportProcs.WgSocailTaxRepRowGE(EmplRow.EmployeeID, DateBegin, DateEnd, ReportRow) Then
                        WgNotCalc = True
                    End If
                    ReportRowList.Add(ReportRow)
                ElseIf ReportType = 2 Then
                    ReportProcs.WgSocialTaxRepRowGEPayments(EmplRow.EmployeeID, DateBegin, DateEnd, ReportRowList)
                End If
                ' RowNum restarts at 1 for each employee and counts only the rows kept. If an
                ' employee has three source rows and the second has SocTax 0, the kept rows are
                ' numbered 1 and 2.
                Dim i As Integer = 1
                For Each ReportRow In ReportRowList
                    ' A row is kept only when both income and social tax are non-zero, so income
                    ' without social tax is left out.
                    If ReportRow.IncomeTotal <> 0 AndAlso ReportRow.SocTax <> 0 Then
                        FinalReportRowTemp = New GESocialTaxReportRow
                        FinalReportRowTemp.RowNum = i
                        FinalReportRowTemp.EmplID = EmplRow.EmployeeID
                        FinalReportRowTemp.FullName = EmplRow.Caption
                        FinalReportRowTemp.SocCardNum = EmplRow.SocCardNum
                        FinalReportRowTemp.TotalIncome = ReportRow.IncomeTotal
                        FinalReportRowTemp.SocTax = ReportRow.SocTax
                        i += 1
                        FinalReportList.Add(FinalReportRowTemp)
                    End If
                Next
            Next

            ' As in the income tax export, a payment-based run with no rows raises
            ' PaymentsNotExist.
            If ReportType = 2 AndAlso FinalReportList.Count = 0 Then
                Throw New ASException(Resources.PaymentsNotExist)
            End If

            ' Eight columns are allocated, but only columns 0 to 4 are filled: row number, name,
            ' card number, income and social tax. The rest stay Nothing, and an empty list again
            ' yields one blank row.
            If FinalReportList.Count > 0 Then
                ReDim ReadyProducts(FinalReportList.Count - 1, 7)
            Else
                ReDim ReadyProducts(0, 7)
            End If

            For i As Integer = 0 To FinalReportList.Count - 1
                With FinalReportList(i)
                    ReadyProducts(i, 0) = .RowNum
                    ReadyProducts(i, 1) = .FullName
                    ReadyProducts(i, 2) = .SocCardNum
                    ReadyProducts(i, 3) = RoundAs(CDec(.TotalIncome / Div), RndLvl)
                    ReadyProducts(i, 4) = RoundAs(CDec(.SocTax / Div), RndLvl)
                End With
            Next

            ' Same confirmation rule as the income tax export. The template for report 145 is
            ' copied, opened read-only and given ReadyProducts, and the result stays only in the
            ' open Excel window.
            If Not WgNotCalc OrElse MessageBox.Show(Resources.NotCalcSalaryForAll, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                Dim ExcelApp As New Microsoft.Office.Interop.Excel.Application
                Dim ExcelFile As Microsoft.Office.Interop.Excel.Workbook
                Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("SocialTax_" & Replace(DateBegin.FormatDDMMYY, "/", "") & "_" & Replace(DateEnd.FormatDDMMYY, "/", ""), ".tmp")
                Dim TempFileName1 As String = SettingsHelper.GetTempFileNameByPrephix("SocialTax_" & Replace(DateBegin.FormatDDMMYY, "/", "") & "_" & Replace(DateEnd.FormatDDMMYY, "/", ""), ".xls")
                Dim Templates As New TemplatesDataProvider(BOS, 0, "D")
                Dim Template As PrintTemplate = BOS.Cache.Templates("D").
                    GetReportDefaultPrintTemplate(145)
                If Template Is Nothing Then
                    Throw New ASException(QuataVik.Core.Resources.PrintTemplateNotFound)
                Else
                    Templates.ExportToFile(Template.Name, TempFileName)
                End If
                ExcelFile = ExcelApp.Workbooks.Open(TempFileName, Type.Missing, True)
                With ExcelFile.Application
                    .DisplayAlerts = False
                    .Run(ExcelFile.Name & "!ModCommon.Import", ReadyProducts)
                    .DisplayAlerts = True
                    .ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                    .Visible = True
                End With
            End If
        End Sub

        ''' <summary>
        ''' Value is ByRef and is replaced with a new list, so the caller's variable sees the
        ''' compacted rows. Nothing or an empty list is left as it is.
        ''' </summary>
        Friend Sub CompactIncomeReportRows(ByRef Value As List(Of GEIncomeTaxReportRow))
            If Not IsNothing(Value) Then
                If Value.Count > 0 Then
                    Dim CompactedReportValue As New List(Of GEIncomeTaxReportRow)
                    ' The key is an anonymous type with Key members, so grouping compares all six
                    ' fields by value, and a row that differs only in Address stays separate.
                    ' GroupBy keeps the order in which each key first appears. Two type "1" rows
                    ' of one employee with TotalIncome 300 and 200 become one row of 500. The
                    ' merged rows carry no SocTax, which the export does not write.
                    Dim ValueGroups = Value.GroupBy(Function(row As GEIncomeTaxReportRow) (New With {Key row.EmplID, Key row.IncomeType, Key row.Country, Key row.SocCardNum, Key row.FullName, Key row.Address}), Function(g, s) New With {Key g.EmplID, Key g.IncomeType, Key g.Country, Key g.SocCardNum, Key g.FullName, Key g.Address, .IncomeWithoutTax = s.Sum(Function(row As GEIncomeTaxReportRow) (row.IncomeWithoutTax)), .IncomeWithTax = s.Sum(Function(row As GEIncomeTaxReportRow) (row.IncomeWithTax)), .TotalIncome = s.Sum(Function(row As GEIncomeTaxReportRow) (row.TotalIncome)), .IncomeTax = s.Sum(Function(row As GEIncomeTaxReportRow) (row.IncomeTax))})
                    CompactedReportValue.AddRange(ValueGroups.Select(Function(row) (New GEIncomeTaxReportRow With {.EmplID = row.EmplID, .IncomeType = row.IncomeType, .Country = row.Country, .SocCardNum = row.SocCardNum, .FullName = row.FullName, .Address = row.Address, .IncomeWithoutTax = row.IncomeWithoutTax, .IncomeWithTax = row.IncomeWithTax, .TotalIncome = row.TotalIncome, .IncomeTax = row.IncomeTax})))
                    Value = CompactedReportValue
                End If
            End If
        End Sub

        ''' <summary>
        ''' Dialog for the time sheet over a department or one employee, with an optional table
        ''' code. The department caption goes into the sheet header only when no single employee is
        ''' chosen.
        ''' </summary>
        Public Sub EmployeeTimeSheet(Optional ByVal EmplCode As String = "")
            Try
                Dim WEmployeeReport As New DialogWindow(Nothing)
                WEmployeeReport.Caption = Resources.ShowTemplatesCaption5
                WEmployeeReport.Name = "ProfessionReport"
                WEmployeeReport.HelpId = "Salary_Reports_TimeSheet"
                Dim ControlGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = WEmployeeReport.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                WEmployeeReport.AddStoreValuesButton(ControlGroup)
                Dim DateValue As Date = BOS.Params.WgCalcDate
                WEmployeeReport.AddMonthYearControl(ControlGroup, "MonthYear", Resources.MonthYear, True, True, True).EditValue = DateValue
                WEmployeeReport.AddDropDownControl("Department", Resources.Department, New CodeCaptionPairsDataView("DEPARTMENTS"), False, False, True, True, -1)
                Dim EmplControl As DropDownControl = WEmployeeReport.AddDropDownControl("Employee", QuataVik.Core.Resources.Employee, New EmployeesDataView(True, "", True), False, False, True, True, -1)
                If Not String.IsNullOrWhiteSpace(EmplCode) Then
                    EmplControl.Code = EmplCode
                End If
                EmplControl = Nothing
                ' TabCode is optional. When set, it is checked by CheckTabelValidity before
                ' employees are gathered, and ExportEmployeeTimeSheet later takes the day and hour
                ' norms from it.
                WEmployeeReport.AddDropDownControl("TabCode", Resources.FeesHoldsTabCode, New WTabelsDataView(True), False, False, True, True, -1)

                If WEmployeeReport.ShowDialog Then
                    Dim TabCode As String = DirectCast(WEmployeeReport.Value("TabCode"), String)
                    Dim SelEmplCode As String = DirectCast(WEmployeeReport.Value("Employee"), String)
                    Dim SelDepartment As String = DirectCast(WEmployeeReport.Value("Department"), String)
                    Dim SelEmplColl As ReadOnlyCollection(Of EmployeesCacheRow)
                    ' WgNotCalc is never changed here and is passed as UseB2bCalendar, so this
                    ' dialog always yields the flag "0" in header slot 13.
                    Dim WgNotCalc As Boolean = False
                    Dim LocalReports As New BusinessObjects.Reports.WExcelReports(BOS)
                    If Not String.IsNullOrWhiteSpace(TabCode) Then
                        LocalReports.CheckTabelValidity(TabCode)
                    End If
                    If Not String.IsNullOrWhiteSpace(SelEmplCode) Then
                        Dim SelEmplList As New List(Of EmployeesCacheRow)
                        Dim SelEmplRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(SelEmplCode, True)
                        If SelEmplRow IsNot Nothing Then
                            SelEmplList.Add(SelEmplRow)
                        End If
                        SelEmplColl = SelEmplList.AsReadOnly
                    Else
                        SelEmplColl = BOS.Cache.Employees.GetList(SelDepartment)
                    End If
                    If String.IsNullOrWhiteSpace(SelEmplCode) Then
                        ' The department caption is passed only for a department-wide sheet; with
                        ' one employee chosen, the header's department slot stays empty.
                        ExportEmployeeTimeSheet(SelEmplColl, DirectCast(WEmployeeReport.Value("MonthYear"), Date), TabCode, WgNotCalc, LocalReports.GetDepartmentCaption(SelDepartment))
                    Else
                        ExportEmployeeTimeSheet(SelEmplColl, DirectCast(WEmployeeReport.Value("MonthYear"), Date), TabCode, WgNotCalc)
                    End If
                End If
                WEmployeeReport = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' ID-driven time sheet with no department, so the header's department slot stays empty.
        ''' IDs not found in the cache are skipped.
        ''' </summary>
        Public Sub EmployeeTimeSheetMini(ByVal EmployeeIDsList As List(Of Integer))
            Try
                Dim WEmployeeReport As New DialogWindow(Nothing)
                WEmployeeReport.Caption = Resources.ShowTemplatesCaption5
                WEmployeeReport.Name = "ProfessionReport"
                WEmployeeReport.HelpId = "Salary_Reports_TimeSheet"
                Dim ControlGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = WEmployeeReport.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                WEmployeeReport.AddStoreValuesButton(ControlGroup)
                Dim DateValue As Date = BOS.Params.WgCalcDate.Value
                WEmployeeReport.AddMonthYearControl(ControlGroup, "MonthYear", Resources.MonthYear, True, True, True).EditValue = DateValue
                WEmployeeReport.AddDropDownControl("TabCode", Resources.FeesHoldsTabCode, New WTabelsDataView(True), False, False, True, True, -1)
                If WEmployeeReport.ShowDialog Then
                    Dim SelEmplColl As New List(Of EmployeesCacheRow)
                    Dim TabCode As String = DirectCast(WEmployeeReport.Value("TabCode"), String)
                    Dim WgNotCalc As Boolean = False
                    If Not String.IsNullOrWhiteSpace(TabCode) Then
                        Dim LocalReports As New BusinessObjects.Reports.WExcelReports(BOS)
                        LocalReports.CheckTabelValidity(TabCode)
                    End If
                    For Each ID As Integer In EmployeeIDsList
                        Dim SelEmplRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(ID, True)
                        If SelEmplRow IsNot Nothing Then
                            SelEmplColl.Add(SelEmplRow)
                        End If
                    Next
                    ExportEmployeeTimeSheet(SelEmplColl.AsReadOnly, DirectCast(WEmployeeReport.Value("MonthYear"), Date), TabCode, WgNotCalc)
                End If
                WEmployeeReport = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub


        ''' <summary>
        ''' Fills three arrays for the template of report 105: an n-by-3 table of name, position and
        ''' card number for staff employed during the month, an empty second table, and a 14-slot
        ''' header. Employees are counted first to size the table and then copied using the same
        ''' test, so the two conditions must stay identical.
        ''' </summary>
        Private Sub ExportEmployeeTimeSheet(ByVal EmployeeList As ReadOnlyCollection(Of EmployeesCacheRow), ByVal MonthYear As Date, ByVal TabCode As String, Optional ByVal UseB2bCalendar As Boolean = False, Optional ByVal Department As String = "")
            Dim BeginDate As Date = DateSerial(MonthYear.Year, MonthYear.Month, 1)
            Dim EndDate As Date = DateAdd(DateInterval.Day, -1, DateSerial(MonthYear.Year, (MonthYear.Month + 1), 1))
            Dim TotalCount As Integer = 0
            Dim Count As Integer = 0
            Dim ReadyProductsM(,) As String
            ' Upper bound -1 gives zero rows and two columns. The array is passed to the macro in
            ' that empty state.
            Dim ReadyProductsM1(-1, 1) As String
            Dim ReadyProductsM2(13) As String
            For i As Integer = 0 To EmployeeList.Count - 1
                ' An employee counts when hired on or before the month end, and either never
                ' dismissed, dismissed after the first day, or rehired (DateOff not after DateOn,
                ' with DateOn on or before the first day). Someone dismissed on the 15th is
                ' included. Someone dismissed exactly on the first day is excluded unless the
                ' rehire case applies.
                If (EmployeeList(i).DateOn Is Nothing OrElse EmployeeList(i).DateOn <= EndDate) AndAlso ((EmployeeList(i).DateOff Is Nothing OrElse EmployeeList(i).DateOff > BeginDate) OrElse (EmployeeList(i).DateOn IsNot Nothing AndAlso EmployeeList(i).DateOff.Value <= EmployeeList(i).DateOn.Value AndAlso EmployeeList(i).DateOn.Value <= BeginDate)) Then
                    TotalCount += 1
                End If
            Next
            ' If no employee matches, the export aborts with WgNoInform before any Excel work.
            If TotalCount = 0 Then
                Throw New ASException(Resources.WgNoInform)
            Else
                ' Header slots: 0 company, 1 department, 2 and 3 period bounds, 4 today, 5 and 6
                ' day and hour norms, 7 and 8 manager name and post, 9 norm, 10 days in the month,
                ' 11 year, 12 month, 13 calendar flag.
                ReadyProductsM2(0) = BOS.CoreParams.CompanyName
                ReadyProductsM2(1) = Department
                ReadyProductsM2(2) = BeginDate.FormatDDMMYY
                ReadyProductsM2(3) = EndDate.FormatDDMMYY
                ReadyProductsM2(4) = Settings.HostingEnvironment.CurrentDate.FormatDDMMYY
                ReadyProductsM2(5) = Resources.MaxDay & " "
                ReadyProductsM2(6) = Resources.Hour & " "
                ' Without a table code, slots 5 and 6 keep only their label and a trailing space,
                ' and slot 9 stays Nothing.
                If Not String.IsNullOrWhiteSpace(TabCode) Then
                    Dim Norm As Decimal = 0
                    ' Norm is passed in as 0 and read after the call. Hours are days times Norm
                    ' converted to Short: 21 days at 8 give 168, and 21 at 7.5 give 157.5, which
                    ' the conversion rounds to the even 158.
                    Dim WorkingTimeQty As Short = BOS.CS.GetTabelInformation(CStr(MonthYear.Month), TabCode, Norm)
                    Dim WorkingTimeHours As Short = CType(CDec(WorkingTimeQty * Norm), Short)
                    ReadyProductsM2(5) &= CType(WorkingTimeQty, Short)
                    ReadyProductsM2(6) &= CType(WorkingTimeHours, Short)
                    If Not UseB2bCalendar OrElse String.IsNullOrWhiteSpace(ReadyProductsM2(9)) Then
                        ReadyProductsM2(9) = CStr(Norm)
                    End If
                End If
                ReadyProductsM2(7) = BOS.Params.ManagerName
                ReadyProductsM2(8) = BOS.Params.ManagerPost
                ' The month's day count is DateDiff of the bounds plus one: 29 + 1 = 30 for a
                ' 30-day month. The week arguments have no effect on a day interval.
                ReadyProductsM2(10) = CStr(DateDiff(DateInterval.Day, BeginDate, EndDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1)
                ReadyProductsM2(11) = CStr(MonthYear.Year)
                ReadyProductsM2(12) = CStr(MonthYear.Month)
                ' Both callers in this class pass False, so the flag is "0" for them.
                If UseB2bCalendar Then
                    ReadyProductsM2(13) = "1"
                Else
                    ReadyProductsM2(13) = "0"
                End If

                If TotalCount = 0 Then
                    ReDim ReadyProductsM(0, 2)
                Else
                    ReDim ReadyProductsM(TotalCount - 1, 2)
                End If
                ' The second pass uses the same test as the count, with Count as the next free
                ' row, so exactly TotalCount rows are filled.
                For i As Integer = 0 To EmployeeList.Count - 1
                    If (EmployeeList(i).DateOn Is Nothing OrElse EmployeeList(i).DateOn <= EndDate) AndAlso ((EmployeeList(i).DateOff Is Nothing OrElse EmployeeList(i).DateOff > BeginDate) OrElse (EmployeeList(i).DateOn IsNot Nothing AndAlso EmployeeList(i).DateOff.Value <= EmployeeList(i).DateOn.Value AndAlso EmployeeList(i).DateOn.Value <= BeginDate)) Then
                        ReadyProductsM(Count, 0) = EmployeeList(i).Caption
                        ReadyProductsM(Count, 1) = EmployeeList(i).Position
                        ReadyProductsM(Count, 2) = EmployeeList(i).SocCardNum
                        Count += 1
                    End If
                Next
                Dim ExcelApp As New Microsoft.Office.Interop.Excel.Application
                Dim ExcelFile As Microsoft.Office.Interop.Excel.Workbook
                ' The template for report 105 is copied into the .tmp name when it is found, and
                ' that file is then opened read-only.
                Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("TimeSheet_" & Replace(BeginDate.FormatDDMMYY, "/", "") & "_" & Replace(EndDate.FormatDDMMYY, "/", ""), ".tmp")
                Dim Templates As New TemplatesDataProvider(BOS, 0, "D")
                Dim Template As PrintTemplate = BOS.Cache.Templates("D").
                    GetReportDefaultPrintTemplate(105)
                If Template IsNot Nothing Then
                    Templates.ExportToFile(Template.Name, TempFileName)
                End If
                ExcelFile = ExcelApp.Workbooks.Open(TempFileName, Type.Missing, True)
                With ExcelFile.Application
                    .DisplayAlerts = False
                    ' Import receives the employee table, the empty table and the header, in that
                    ' order.
                    .Run(ExcelFile.Name & "!ModCommon.Import", ReadyProductsM, ReadyProductsM1, ReadyProductsM2)
                    .DisplayAlerts = True
                    .ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                    .Visible = True
                End With
            End If
        End Sub

        ''' <summary>
        ''' Dialog for a payment list over the given employee IDs. It asks for a month, a document
        ''' number sized by CommonConst.gLenDocNum, a settlement account preset from
        ''' GetDefaultSettlementAccount("") and an optional standard comment. The IDs go to
        ''' ExportPayList unchanged.
        ''' </summary>
        Public Sub WGPaymentsList(ByVal EmployeeIDsList As List(Of Integer))
            Try
                Dim WOverTimeReport As New DialogWindow(Nothing)
                WOverTimeReport.Caption = Resources.WgRepPayList
                WOverTimeReport.Name = "WGPaymentsList"
                CType(WOverTimeReport.AddMonthYearControl("ReportDate", Resources.MonthYear, True, True, True), DevExpress.Xpf.Editors.BaseEdit).EditValue = BOS.Params.WgCalcDate
                CType(WOverTimeReport.AddStringControl("DocNum", QuataVik.Core.Resources.DocNumber, CommonConst.gLenDocNum, True, True), DevExpress.Xpf.Editors.BaseEdit).EditValue = ""
                WOverTimeReport.AddDropDownControl("SettlAcc", QuataVik.Core.Resources.SettlementAccount, New AccountInBanksDataView("", ""), True, False, True, True, -1).Code = GetDefaultSettlementAccount("")

                WOverTimeReport.AddDropDownControl("Comment", QuataVik.Core.Resources.Comment, New CodeCaptionPairsDataView("STDCOMM"), False, False, True, True, -1)
                If WOverTimeReport.ShowDialog Then
                    ExportPayList(EmployeeIDsList, CStr(WOverTimeReport.Value("DocNum")), CStr(WOverTimeReport.Value("SettlAcc")), CStr(WOverTimeReport.Value("Comment")), CDate(WOverTimeReport.Value("ReportDate")))
                End If
                WOverTimeReport = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the pay list for the template of report 112 from GetPayListRowsFrom951: a 7-by-n
        ''' row array plus a 23-slot header. Text fields pass through
        ''' StringConverter.FromArmenianUnicode, while account numbers and amounts do not.
        ''' </summary>
        Private Sub ExportPayList(ByVal EmployeeIDList As List(Of Integer), ByVal DocNum As String, ByVal SettlAcc As String, ByVal Comment As String, ByVal ReportDate As Date)
            Dim TempProducts(,) As Object
            Dim Par(22) As String
            Dim ReportProcs As New BusinessObjects.Reports.WExcelReports(BOS)
            Dim Products As New List(Of WPayListRow)
            Dim TotalNetSum As Decimal = 0
            Products = ReportProcs.GetPayListRowsFrom951(ReportDate, EmployeeIDList)
            ' An empty result aborts with WgNoInform before Excel starts. The first dimension is
            ' the seven columns and the second the rows, so TempProducts(c, i) is column c of row
            ' i, the reverse of the tax report arrays.
            If Products.Count > 0 Then
                ReDim TempProducts(6, Products.Count - 1)
            Else
                Throw New ASException(Resources.WgNoInform)
            End If
            For i As Integer = 0 To Products.Count - 1
                TempProducts(0, i) = Products(i).RowNumber
                TempProducts(1, i) = StringConverter.FromArmenianUnicode(Products(i).EmployeeCode)
                TempProducts(2, i) = StringConverter.FromArmenianUnicode(Products(i).EmployeeName)
                TempProducts(3, i) = StringConverter.FromArmenianUnicode(Products(i).SocCardNum)
                TempProducts(4, i) = Products(i).SettlAccount
                TempProducts(5, i) = Products(i).GrossSumm
                ' A flagged row gets the string form of its net sum followed by "*", so that cell
                ' holds text. The total still adds the numeric NetSumm.
                If Products(i).Asterisk Then
                    TempProducts(6, i) = Products(i).NetSumm & "*"
                Else
                    TempProducts(6, i) = Products(i).NetSumm
                End If
                TotalNetSum += Products(i).NetSumm
            Next
            Dim BanksDictionary As Dictionary(Of String, String) = BOS.Cache.Banks.GetDictionary()
            Par(0) = StringConverter.FromArmenianUnicode(BOS.CoreParams.CompanyName)
            Par(1) = StringConverter.FromArmenianUnicode(BOS.Params.CompanyAddress)
            Par(2) = StringConverter.FromArmenianUnicode(BOS.Params.TaxCode)
            Par(3) = StringConverter.FromArmenianUnicode(BOS.Params.StateRegister)
            Par(4) = StringConverter.FromArmenianUnicode(BOS.Params.SocCode)
            Par(5) = StringConverter.FromArmenianUnicode(BOS.Params.ManagerName)
            Par(6) = StringConverter.FromArmenianUnicode(BOS.Params.ManagerPost)
            Par(7) = StringConverter.FromArmenianUnicode(BOS.Params.ChiefAccountantName)
            Par(8) = StringConverter.FromArmenianUnicode(BOS.Params.ChiefAccountantPost)
            Par(9) = StringConverter.FromArmenianUnicode(BOS.Params.Phone)
            Par(10) = ReportDate.FormatDDMMYY
            Par(11) = StringConverter.FromArmenianUnicode(DocNum)
            Par(12) = SettlAcc
            ' The bank name is found by the first CommonConstants.LenBank characters of the
            ' settlement account; an unknown prefix leaves slot 13 empty.
            If BanksDictionary.ContainsKey(Left(SettlAcc, CInt(CommonConstants.LenBank))) Then
                Par(13) = StringConverter.FromArmenianUnicode(BanksDictionary.Item(Left(SettlAcc, CInt(CommonConstants.LenBank))))
            Else
                Par(13) = ""
            End If
            Par(14) = StringConverter.FromArmenianUnicode(Comment)
            Par(15) = ""
            Par(16) = Settings.HostingEnvironment.CurrentDate.FormatDDMMYY()
            ' Slots 17 and 18 come from the payroll calculation date, not from ReportDate, and
            ' WgCalcDate.Value needs that parameter to be set. Slot 19 is the total net sum, and
            ' slot 20 is that total formatted by STOC with the Dram and Luma captions. Slots 15,
            ' 21 and 22 are empty strings.
            Par(17) = CStr(Month(BOS.Params.WgCalcDate.Value))
            Par(18) = BOS.Params.WgCalcDate.FormatDDMMYY
            Par(19) = CStr(TotalNetSum)
            Par(20) = StringConverter.FromArmenianUnicode(TotalNetSum.STOC(Resources.Dram, Resources.Luma, True, True))
            Par(21) = ""
            Par(22) = ""
            Dim ExcelApp As New Microsoft.Office.Interop.Excel.Application
            Dim ExcelFile As Microsoft.Office.Interop.Excel.Workbook
            ' The temp name embeds ReportDate without slashes. Import receives the row array and
            ' the header from a read-only workbook.
            Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("PayList_" & Replace(ReportDate.FormatDDMMYY, "/", ""), ".tmp")
            Dim Templates As New TemplatesDataProvider(BOS, 0, "D")
            Dim Template As PrintTemplate = BOS.Cache.Templates("D").
                GetReportDefaultPrintTemplate(112)
            If Template Is Nothing Then
                Throw New ASException(QuataVik.Core.Resources.PrintTemplateNotFound)
            Else
                Templates.ExportToFile(Template.Name, TempFileName)
            End If
            ExcelFile = ExcelApp.Workbooks.Open(TempFileName, Type.Missing, True)
            With ExcelFile.Application
                .DisplayAlerts = False
                .Run(ExcelFile.Name & "!ModCommon.Import", TempProducts, Par)
                .DisplayAlerts = True
                .ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                .Visible = True
            End With
        End Sub

        ''' <summary>
        ''' Pay list for an existing payment document, with the same template and header layout as
        ''' ExportPayList. Rows come from GetPayListRowsFromDoc, an eighth column carries the
        ''' passport and no asterisk is added. Date, number, account, comment and department come
        ''' from the document. As a public method without Try, its WgNoInform and
        ''' PrintTemplateNotFound exceptions reach the caller.
        ''' </summary>
        Public Sub ExportPayListByDoc(ByVal WGPaymentDoc As BusinessObjects.WG_PaymentsFromAccount)
            Dim TempProducts(,) As Object
            Dim Par(22) As String
            Dim ReportProcs As New BusinessObjects.Reports.WExcelReports(BOS)
            Dim Products As New List(Of WPayListRow)
            Dim TotalNetSum As Decimal = 0
            Products = ReportProcs.GetPayListRowsFromDoc(WGPaymentDoc)
            If Products.Count > 0 Then
                ReDim TempProducts(7, Products.Count - 1)
            Else
                Throw New ASException(Resources.WgNoInform)
            End If
            For i As Integer = 0 To Products.Count - 1
                TempProducts(0, i) = Products(i).RowNumber
                TempProducts(1, i) = StringConverter.FromArmenianUnicode(Products(i).EmployeeCode)
                TempProducts(2, i) = StringConverter.FromArmenianUnicode(Products(i).EmployeeName)
                TempProducts(3, i) = StringConverter.FromArmenianUnicode(Products(i).SocCardNum)
                ' Column 7 is filled out of order but lands in its own slot, because the array is
                ' indexed by column.
                TempProducts(7, i) = StringConverter.FromArmenianUnicode(Products(i).Passport)
                TempProducts(4, i) = Products(i).SettlAccount
                TempProducts(5, i) = Products(i).GrossSumm
                TempProducts(6, i) = Products(i).NetSumm
                TotalNetSum += Products(i).NetSumm
            Next
            Dim BanksDictionary As Dictionary(Of String, String) = BOS.Cache.Banks.GetDictionary()
            Par(0) = StringConverter.FromArmenianUnicode(BOS.CoreParams.CompanyName)
            Par(1) = StringConverter.FromArmenianUnicode(BOS.Params.CompanyAddress)
            Par(2) = StringConverter.FromArmenianUnicode(BOS.Params.TaxCode)
            Par(3) = StringConverter.FromArmenianUnicode(BOS.Params.StateRegister)
            Par(4) = StringConverter.FromArmenianUnicode(BOS.Params.SocCode)
            Par(5) = StringConverter.FromArmenianUnicode(BOS.Params.ManagerName)
            Par(6) = StringConverter.FromArmenianUnicode(BOS.Params.ManagerPost)
            Par(7) = StringConverter.FromArmenianUnicode(BOS.Params.ChiefAccountantName)
            Par(8) = StringConverter.FromArmenianUnicode(BOS.Params.ChiefAccountantPost)
            Par(9) = StringConverter.FromArmenianUnicode(BOS.Params.Phone)
            Par(10) = WGPaymentDoc.DocDate.FormatDDMMYY
            Par(11) = StringConverter.FromArmenianUnicode(WGPaymentDoc.DocNum)
            Par(12) = WGPaymentDoc.SettlementAccount
            If BanksDictionary.ContainsKey(Left(WGPaymentDoc.SettlementAccount, CInt(CommonConstants.LenBank))) Then
                Par(13) = StringConverter.FromArmenianUnicode(BanksDictionary.Item(Left(WGPaymentDoc.SettlementAccount, CInt(CommonConstants.LenBank))))
            Else
                Par(13) = ""
            End If
            Par(14) = StringConverter.FromArmenianUnicode(WGPaymentDoc.Comment)
            ' Slot 15 holds the document's department, which ExportPayList leaves empty.
            Par(15) = StringConverter.FromArmenianUnicode(WGPaymentDoc.Department)
            Par(16) = Settings.HostingEnvironment.CurrentDate.FormatDDMMYY()
            Par(17) = CStr(Month(BOS.Params.WgCalcDate.Value))
            Par(18) = BOS.Params.WgCalcDate.FormatDDMMYY
            Par(19) = CStr(TotalNetSum)
            Par(20) = StringConverter.FromArmenianUnicode(TotalNetSum.STOC(Resources.Dram, Resources.Luma, True, True))
            Par(21) = ""
            Par(22) = ""
            Dim ExcelApp As New Microsoft.Office.Interop.Excel.Application
            Dim ExcelFile As Microsoft.Office.Interop.Excel.Workbook
            Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("PayListByDoc_" & Replace(WGPaymentDoc.DocDate.FormatDDMMYY, "/", ""), ".tmp")
            Dim Templates As New TemplatesDataProvider(BOS, 0, "D")
            Dim Template As PrintTemplate = BOS.Cache.Templates("D").
                GetReportDefaultPrintTemplate(112)
            If Template Is Nothing Then
                Throw New ASException(QuataVik.Core.Resources.PrintTemplateNotFound)
            Else
                Templates.ExportToFile(Template.Name, TempFileName)
            End If
            ExcelFile = ExcelApp.Workbooks.Open(TempFileName, Type.Missing, True)
            With ExcelFile.Application
                .DisplayAlerts = False
                .Run(ExcelFile.Name & "!ModCommon.Import", TempProducts, Par)
                .DisplayAlerts = True
                .ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                .Visible = True
            End With
        End Sub

#End Region

    End Class

End Namespace
