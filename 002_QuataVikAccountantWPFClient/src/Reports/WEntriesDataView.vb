' Shows a read-only grid of computed entries for each employee and fee/hold code, and can edit the
' amount of a single row. The constructor registers the report parameters and grid columns, and
' the typed properties read and write those parameter values. EntriesDialog fills the parameters,
' ApplyParametersToDataProvider copies them into the WEntriesDataProvider before loading, and
' BeforeLoadData sets column visibility and the default sort. Edit opens an amount editor only for
' "911" rows; its validation handler writes through the provider inside a transaction and
' refreshes the panel. WEntriesByISNDataView limits the same report to one document ISN and drops
' the date range.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports DevExpress.Data
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports AccResources = QuataVik.Accountant.BusinessObjects.Resources.Resources

Namespace Reports
Public Class WEntriesDataView : Inherits DataView(Of WEntriesRow, BusinessObjects.BusinessObjectsServer)

    ''' <summary>
    ''' Read when the instance is initialised, before the constructor body runs, so the column setup
    ''' below can use it. A value of 0 adds no analytic columns, 2 adds both, and any other nonzero
    ''' value adds only AnGroup1.
    ''' </summary>
    Private ParamsAnalyticsCount As Integer = Main.BOS.Params.AnalyticsCount

    ''' <summary>
    ''' SelectedRows = Nothing builds the normal report. A non-null list puts the view in
    ''' selected-employees mode: the list goes to the provider, and the Department and Employee
    ''' controls are left out of the parameters dialog.
    ''' </summary>
    Public Sub New(Optional ByVal SelectedRows As List(Of Integer) = Nothing)
        ListOfSelectedEmployeesID = SelectedRows
        IsForSelectedEmployees = SelectedRows IsNot Nothing

        ' The provider gets the same list reference that is kept in ListOfSelectedEmployeesID, not
        ' a copy made here.
        DataProvider = New BusinessObjects.Reports.WEntriesDataProvider(Main.BOS, ListOfSelectedEmployeesID)

        ' Both period bounds start at WgCalcDate, so a new view covers a single month until the
        ' dialog changes it.
        AddParameter("StartDate", Core.Resources.DatePeriodBegin, Main.BOS.Params.WgCalcDate, "dd/MM/yy", True, Nothing)
        AddParameter("EndDate", Core.Resources.DatePeriodEnd, Main.BOS.Params.WgCalcDate, "dd/MM/yy", True, Nothing)
        AddParameter("FeeHold", AccResources.FeeHold, "", "", True, Nothing)
        ' Department and Employee get Not IsForSelectedEmployees as their fifth argument, while
        ' the other parameters get True.
        AddParameter("Department", AccResources.Department, "", "", Not IsForSelectedEmployees, Nothing)
        AddParameter("Employee", Core.Resources.Employee, "", "", Not IsForSelectedEmployees, Nothing)
        AddParameter("Extended", Core.Resources.Extended, False, "", True, Nothing)

        With Columns
            .Add("Year", Core.Resources.Year).Format = Core.DecimalExtension.GetNumberFormat(4, 0)
            .Add("Month", Core.Resources.Month)
            .Add("Department", AccResources.Department)
            .Add("EmployeeCode", AccResources.TabelNum)
            .Add("EmployeeName", Core.Resources.Employee)
            .Add("FeeHoldCode", AccResources.FeeHoldCode)
            .Add("FeeHoldName", AccResources.FeeHoldName)
            ' FooterSum columns show a total in the grid footer. Here that is SummaR, Summ,
            ' SummIncTax and SummMandPens.
            .Add("SummaR", AccResources.CalcSumm).FooterSum = True
            .Add("AccDb", AccResources.ReportTAccTheAccountDb)
            .Add("PartnerCode", AccResources.PartDb)
            .Add("PartnerName", AccResources.DbName)
            .Add("AccCr", AccResources.ReportTAccTheAccountCr)
            .Add("PartnerCodeCor", AccResources.PartCr)
            .Add("PartnerNameCor", AccResources.CrName)
            ' The analytic group columns depend on the configured AnalyticsCount. AnGroup2 is
            ' added only when the count is exactly 2.
            If ParamsAnalyticsCount <> 0 Then
                .Add("AnGroup1", AccResources.AnalyticGroup1Short)
                If ParamsAnalyticsCount = 2 Then
                    .Add("AnGroup2", AccResources.AnalyticGroup2Short)
                End If
            End If
            .Add("FactDate", Core.Resources.DateWord)
            .Add("Summ", AccResources.StartingSumm).FooterSum = True
            .Add("SummIncTax", AccResources.WgIncomeTax).FooterSum = True
            .Add("SummMandPens", AccResources.EmployeeSocialTax).FooterSum = True
            .Add("GenDays", AccResources.DaysInMonth).Format = Core.DecimalExtension.GetNumberFormat(4, 0)
            .Add("Days", AccResources.DaysWorked).Format = Core.DecimalExtension.GetNumberFormat(4, 0)
            .Add("GenHours", AccResources.HoursInMonth)
            .Add("Hours", AccResources.HoursWorked)
            .Add("FHType", AccResources.WgFHType)
            .Add("TabCode", AccResources.FeesHoldsTabCode)
            .Add("Coeff", Core.Resources.Coefficient).Format = Core.DecimalExtension.GetCurrencyFormat(15, 4)
            .Add("FHIncomeType", AccResources.WgIncomeType)
            .Add("FHVarrs", AccResources.FeesHoldsVarRs)
            .Add("FHIncomeTax", AccResources.FHHoldIncomeTax)
            .Add("FHEmployeeSocial", AccResources.FHEmployeeSocialTax)
            .Add("FHEmployerSocial", AccResources.FHEmployerSocialTax)
            .Add("FHCalcDue", AccResources.FeesHoldsOnlyForDue)
            .Add("FHAverageWages", AccResources.HoldsAverageWages)
            .Add("EmplRezidence", AccResources.EmplResident)
            .Add("EmplIncomeTax", AccResources.EmplHoldIncomeTax)
            .Add("EmplEmployeeSocial", AccResources.EmployeeSocialTax)
            .Add("EmplEmployerSocial", AccResources.EmployerSocialTax)
            .Add("UserName", Core.Resources.Users)
            .Add("Entries", AccResources.Entry)
        End With
    End Sub

    ''' <summary>
    ''' The nested EntriesDialog reads this flag to decide whether to build and apply the Department
    ''' and Employee controls.
    ''' </summary>
    Private IsForSelectedEmployees As Boolean = False
    Private ListOfSelectedEmployeesID As List(Of Integer)

    ''' <summary>
    ''' Each typed property below is a thin wrapper over the Parameters dictionary, which the
    ''' dialogs and ApplyParametersToDataProvider work through. A stored value that CDate or CBool
    ''' cannot convert raises an exception in the getter.
    ''' </summary>
    Public Property StartDate As Date
        Get
            Return CDate(Parameters("StartDate").Value)
        End Get
        Set
            Parameters("StartDate").Value = Value
        End Set
    End Property

    Public Property EndDate As Date
        Get
            Return CDate(Parameters("EndDate").Value)
        End Get
        Set
            Parameters("EndDate").Value = Value
        End Set
    End Property

    Public Property FeeHold As String
        Get
            Return CStr(Parameters("FeeHold").Value)
        End Get
        Set
            Parameters("FeeHold").Value = Value
        End Set
    End Property

    Public Property Employee As String
        Get
            Return CStr(Parameters("Employee").Value)
        End Get
        Set
            Parameters("Employee").Value = Value
        End Set
    End Property

    Public Property Department As String
        Get
            Return CStr(Parameters("Department").Value)
        End Get
        Set
            Parameters("Department").Value = Value
        End Set
    End Property

    Public Property Extended As Boolean
        Get
            Return CBool(Parameters("Extended").Value)
        End Get
        Set
            Parameters("Extended").Value = Value
        End Set
    End Property

    Public Overrides ReadOnly Property DataViewGroup As String
        Get
            Return "EmployeesEntries"
        End Get
    End Property

    Public Overrides Function Caption() As String
        ' The caption text comes from the schema when DataViewExtensionName is set, and from the
        ' WgRepEntries resource when it is not. The end shown is the last day of EndDate's month,
        ' built with DateSerial and DaysInMonth. For example, an EndDate on the 10th of a 30-day
        ' month is displayed as the 30th.
        Return If(String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName),
               AccResources.WgRepEntries & " " & StartDate.FormatDDMMYY & " - " & DateSerial(Year(EndDate), Month(EndDate), Date.DaysInMonth(Year(EndDate), Month(EndDate))).FormatDDMMYY,
               DataProvider.Schema.Caption & " " & StartDate.FormatDDMMYY & " - " & DateSerial(Year(EndDate), Month(EndDate), Date.DaysInMonth(Year(EndDate), Month(EndDate))).FormatDDMMYY)
    End Function

    Public Overrides Function CaptionToolTip() As String
        ' Shows the same month-rounded range as Caption, formatted through the
        ' WgRepEntriesInPeriod resource.
        Return String.Format(AccResources.WgRepEntriesInPeriod, _
                             StartDate.FormatDDMMYY, _
                             DateSerial(Year(EndDate), Month(EndDate), Date.DaysInMonth(Year(EndDate), Month(EndDate))).FormatDDMMYY)
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WEntries"
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Reports_ComputationData"
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property LoadingIndication As LoadIndication
        Get
            ' Without an extension name, the loading indicator is forced to Allways. Otherwise the
            ' base class decides.
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return LoadIndication.Allways
            End If
            Return MyBase.LoadingIndication
        End Get
    End Property

    ''' <summary>
    ''' Exceptions from ShowEditDialog, including the ASException for rows other than "911" and any
    ''' failure of CheckEntriesSingle, go to Settings.ErrorHandler instead of reaching the caller.
    ''' </summary>
    Public Overrides Sub Edit()
        Try
            ShowEditDialog()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when there is no current panel or no focused row. It opens the editor only when
    ''' the focused row's FeeHoldCode is "911".
    ''' </summary>
    Public Sub ShowEditDialog()
        If Main.CurrentViewPanel Is Nothing Then Exit Sub

        Dim dialog As New DialogWindow(Nothing)

        Dim EmployeeDataView As New EmployeesDataView(True, "", True)
        Dim DepartmentsDataView As New CodeCaptionPairsDataView("DEPARTMENTS")
        Dim row As WEntriesRow
        ' A hard cast: if the current panel's focused row is not a WEntriesRow, this throws and
        ' Edit reports the error.
        row = CType(Main.CurrentViewPanel.FocusedRow, WEntriesRow)
        If row IsNot Nothing Then
            If row.FeeHoldCode <> "911" Then
                Throw New ASException(String.Format(AccResources.SalaryTaxEdit, row.FeeHoldCode))
            Else
                Dim Tax As String = AccResources.WgIncomeTax
                ' Runs on the first day of the row's month before any dialog is built. If it
                ' throws, no dialog is shown.
                Main.BOS.CS.CheckEntriesSingle(DateSerial(row.Year, CInt(row.Month), 1), row.EmplID, False, Guid.Empty)
                With dialog
                    .Caption = AccResources.FeeHoldEdit & " ` " & row.FeeHoldCode & " - " & Tax

                    ' Employee and Department are shown read-only for context, and only the amount
                    ' is editable. EditValidation still reads the Employee value and passes it to
                    ' the provider's Edit.
                    Dim EmployeeDropDown As DropDownControl = .AddDropDownControl("Employee", Core.Resources.Employee, EmployeeDataView, False, False, False, True, -1)
                    EmployeeDropDown.IsReadOnly = True
                    EmployeeDropDown.Code = row.EmployeeCode
                    Dim DepartmentDropDown As DropDownControl = .AddDropDownControl("Department", AccResources.Department, DepartmentsDataView, False, False, False, True, -1)
                    DepartmentDropDown.IsReadOnly = True
                    DepartmentDropDown.Code = row.Department
                    .AddNumericControl("SummR", Core.Resources.Summa, 16, 2, False, False, True, False).EditValue = row.SummaR

                    ' The key normalises EntryDate to the first day of its month. Together with
                    ' EmplID and FeeHoldCode, it identifies the row for the existence check, the
                    ' save and the panel refresh.
                    Dim k As New WEntriesRowKey()
                    k.EntryDate = DateSerial(Year(row.EntryDate), Month(row.EntryDate), 1)
                    k.EmplID = row.EmplID
                    k.FeeHoldCode = row.FeeHoldCode

                    ' EditValidation finds the key and the original amount in the dialog's
                    ' Properties under "EntryKey" and "InitialSumm". Those names must match on
                    ' both sides.
                    AddHandler .WindowValidation, AddressOf EditValidation
                    .Properties.Add("EntryKey", k)
                    .Properties.Add("InitialSumm", row.SummaR)

                    .ShowDialog()
                End With
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property DialogSupported As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Parameter entry is delegated to the nested EntriesDialog, which writes back through the
    ''' typed properties.
    ''' </summary>
    Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
        Dim dialog As New EntriesDialog(Me)
        Return dialog.ShowDialog(UseParamValues, IsRefreshMode)
    End Function

    ''' <summary>
    ''' Runs before each load and copies the dialog-facing parameters into the provider. The
    ''' Employee code is turned into an ID. A blank code, or a code the cache cannot find, becomes
    ''' -1.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        Dim p = CType(DataProvider, WEntriesDataProvider)

        p.StartDate = StartDate
        p.EndDate = EndDate
        p.Department = Department

        If Not String.IsNullOrWhiteSpace(Employee) Then
            Dim Emp = Main.BOS.Cache.Employees.GetEmployeeByCode(Employee, True)
            p.EmployeeID = If(Emp IsNot Nothing, Emp.EmployeeID, -1)
        Else
            p.EmployeeID = -1
        End If

        p.FeeHold = FeeHold
        p.Extended = Extended
    End Sub

    ''' <summary>
    ''' Columns in the extended set are shown only when Extended is checked. The default sort by
    ''' Year, Month, Department and EmployeeCode applies only while the panel has no sort, so a sort
    ''' the user chose is kept.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        dvp.ColumnVisible("GenDays") = Extended
        dvp.ColumnVisible("Days") = Extended
        dvp.ColumnVisible("GenHours") = Extended
        dvp.ColumnVisible("Hours") = Extended
        dvp.ColumnVisible("FHType") = Extended
        dvp.ColumnVisible("TabCode") = Extended
        dvp.ColumnVisible("Coeff") = Extended
        dvp.ColumnVisible("PaidBy") = Extended
        dvp.ColumnVisible("FHIncomeType") = Extended
        dvp.ColumnVisible("FHVarrs") = Extended
        dvp.ColumnVisible("FHIncomeTax") = Extended
        dvp.ColumnVisible("FHReducedIncome") = Extended
        dvp.ColumnVisible("FHCalcDue") = Extended
        dvp.ColumnVisible("FHAverageWages") = Extended
        dvp.ColumnVisible("EmplRezidence") = Extended
        dvp.ColumnVisible("EmplIncomeTax") = Extended
        dvp.ColumnVisible("UserName") = Extended
        dvp.ColumnVisible("PartnerCode") = Extended
        dvp.ColumnVisible("PartnerName") = Extended
        dvp.ColumnVisible("PartnerCodeCor") = Extended
        dvp.ColumnVisible("PartnerNameCor") = Extended

        If Not dvp.IsSorted Then
            dvp.ColumnSortOrder("Year") = DevExpress.Data.ColumnSortOrder.Ascending
            dvp.ColumnSortOrder("Month") = DevExpress.Data.ColumnSortOrder.Ascending
            dvp.ColumnSortOrder("Department") = DevExpress.Data.ColumnSortOrder.Ascending
            dvp.ColumnSortOrder("EmployeeCode") = DevExpress.Data.ColumnSortOrder.Ascending
        End If
    End Sub

    Private Sub EditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        ' If the amount is unchanged, the handler returns at once and leaves the dialog valid
        ' without touching the database.
        If DirectCast(dialog.Properties("InitialSumm"), Decimal) = DirectCast(dialog.Value("SUMMR"), Decimal) Then Exit Sub
        Try
            Dim dp = CType(DataProvider, WEntriesDataProvider)
            With dialog
                Dim key = CType(.Properties("EntryKey"), WEntriesRowKey)
                ' The save goes ahead only if a row with this key still holds the amount the
                ' dialog opened with. Otherwise ErrDataEOF is raised, and the catch block below
                ' marks the dialog invalid.
                If Not Main.BOS.CS.CheckWEntryRowExistance(key.EntryDate, key.EmplID, key.FeeHoldCode, CDec(dialog.Properties("InitialSumm"))) Then
                    Throw New Core.ASException(AccResources.ErrDataEOF)
                End If
                ' The provider edit runs between BeginTrans and CommitTrans. Any exception, even
                ' one raised before the transaction started, leads to RollBackTrans in the catch
                ' block.
                Main.BOS.BeginTrans()
                dp.Edit(CType(.Properties("EntryKey"), WEntriesRowKey), DirectCast(.Value("SUMMR"), Decimal), DirectCast(.Value("Employee"), String))
                Main.BOS.CommitTrans()
                If Main.CurrentViewPanel IsNot Nothing Then
                    ' Refreshes the panel row for the edited key. The second argument is True in
                    ' both refresh calls.
                    Main.CurrentViewPanel.Update(CType(.Properties("EntryKey"), WEntriesRowKey), True)
                    'Знаю, плохо, но когда сотруднику меняется сумма начисления 911 (подоходный)...
                    ' ...МЕНЯЕТСЯ КОД СБОРА с 911 на 951, сразу же после правок и сохранения
                    If CType(.Properties("EntryKey"), WEntriesRowKey).FeeHoldCode = "911" Then
                        '...то удаляем строку, т.к. она пропала - по сбору меняется код и эта строка пропадает
                        Dim key2 = CType(.Properties("EntryKey"), WEntriesRowKey)
                        ' A second key with code "951" is refreshed as well, so the panel also
                        ' re-reads the row stored under that code.
                        key2.FeeHoldCode = "951"
                        Main.CurrentViewPanel.Update(key2, True)
                    End If
                End If
            End With
        Catch ex As Exception
            ' Setting args.IsValid to False rejects the dialog validation after the error has been
            ' reported.
            Main.BOS.RollBackTrans()
            Settings.ErrorHandler(ex)
            args.IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' Parameters dialog for WEntriesDataView. Prepare builds the controls, and ApplyParams writes
    ''' their values back to the owning view's parameters.
    ''' </summary>
    Private Class EntriesDialog : Inherits DataViewParametersDialogWindow

        ''' <summary>
        ''' Lookup sources for the FeeHold, Employee and Department drop-downs. They are created
        ''' once for each dialog instance.
        ''' </summary>
        Private mFeesHoldsDataView As New WFeesHoldsDataView("0", False, True)
        Private mEmployees As New EmployeesDataView(True, "", True)
        Private mDepartments As New CodeCaptionPairsDataView("DEPARTMENTS")
        Private mDataView As WEntriesDataView

        Public Sub New(DataView As WEntriesDataView)
            MyBase.New(DataView, Nothing)
            mDataView = DataView
        End Sub

        ''' <summary>
        ''' With useParamValues set, each control starts from the view's current parameter.
        ''' Otherwise it starts from defaults: WgCalcDate for both dates, empty codes and Extended
        ''' unchecked. The store-values button appears only outside refresh mode.
        ''' </summary>
        Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)
            Caption = AccResources.WgRepEntries
            Name = mDataView.Name
            HelpId = mDataView.HelpID

            Dim FH As LayoutGroup = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")

            If Not isRefreshMode Then
                AddStoreValuesButton(FH)
            End If

            Dim StartDateControl As MonthYearControl = AddMonthYearControl(FH, "StartDate", Core.Resources.DatePeriod, True, True, True)
            ' The cast to Date? is needed so that both branches of If have the same nullable type
            ' as the WgCalcDate branch.
            StartDateControl.EditValue = If(useParamValues, CType(mDataView.StartDate, Date?), Main.BOS.Params.WgCalcDate)
            Dim EndDateControl As MonthYearControl = AddMonthYearControl(FH, "EndDate", "", False, True, True)
            EndDateControl.EditValue = If(useParamValues, CType(mDataView.EndDate, Date?), Main.BOS.Params.WgCalcDate)

            Dim FeeHoldDropDown As DropDownControl = AddDropDownControl("FeeHold", AccResources.FeeHold, mFeesHoldsDataView, False, False, True, True, -1)
            FeeHoldDropDown.Code = If(useParamValues, mDataView.FeeHold, "")

            ' In selected-employees mode these controls are never created. ApplyParams skips them
            ' under the same condition, so it never asks for a missing value.
            If Not mDataView.IsForSelectedEmployees Then
                Dim EmployeeDropDown As DropDownControl = AddDropDownControl("Employee", Core.Resources.Employee, mEmployees, False, False, True, True, -1)
                EmployeeDropDown.Code = If(useParamValues, mDataView.Employee, "")
                Dim DepartmentDropDown As DropDownControl = AddDropDownControl("Department", AccResources.Department, mDepartments, False, False, True, True, -1)
                DepartmentDropDown.Code = If(useParamValues, mDataView.Department, "")
            End If

            AddLine()
            Dim ExtendedControl As CheckEdit = AddBooleanControl("Extended", Core.Resources.Extended, True)
            ExtendedControl.IsChecked = If(useParamValues, CType(mDataView.Extended, Boolean?), False)
        End Sub

        ''' <summary>
        ''' The base ApplyParams runs first, and then each dialog value is copied into the view's
        ''' typed properties. Department and Employee keep their previous values in
        ''' selected-employees mode.
        ''' </summary>
        Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
            MyBase.ApplyParams(useParamValues, isRefreshMode)
            With mDataView
                .StartDate = CDate(Value("StartDate"))
                .EndDate = CDate(Value("EndDate"))
                .FeeHold = CStr(Value("FeeHold"))
                If Not .IsForSelectedEmployees Then
                    .Department = CStr(Value("Department"))
                    .Employee = CStr(Value("Employee"))
                End If
                .Extended = CBool(Value("Extended"))
            End With
        End Sub

        ''' <summary>
        ''' Validates the chosen period on every confirmation of the parameters dialog, using the
        ''' StartDate and EndDate control values.
        ''' </summary>
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
            Settings.ValidateWrongPeriod(CDate(dialog.Value("StartDate")), CDate(dialog.Value("EndDate")), True)
        End Sub

    End Class

End Class

''' <summary>
''' The same report limited to one document's ISN. Passing Nothing to the base constructor puts it
''' in normal mode rather than selected-employees mode.
''' </summary>
Public Class WEntriesByISNDataView : Inherits WEntriesDataView

    Public Sub New(ISN As Guid, Optional sCaption As String = "")
        MyBase.New(Nothing)
        ' Among the inherited parameters, only Extended keeps IncludeCaptionToolTip set to True;
        ' every other one is switched off.
        For Each n As KeyValuePair(Of String, DataViewParameter) In Parameters
            Parameters(n.Key).IncludeCaptionToolTip = (n.Key = "Extended")
        Next

        ' DocISN is added after the inherited parameters and starts as Guid.Empty until the next
        ' line assigns the real ISN.
        AddParameter("DocISN", "", System.Guid.Empty, "", True, Nothing)
        Me.DocISN = ISN
        ' JournalCaption's initializer has already run by this point, so the optional caption text
        ' is appended to the WgRepEntries resource text.
        If Not String.IsNullOrWhiteSpace(sCaption) Then JournalCaption &= " - " & sCaption
    End Sub

    Private Property DocISN As Guid
        Get
            Return CType(Parameters("DocISN").Value, Guid)
        End Get
        Set
            Parameters("DocISN").Value = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WEntriesByISN"
        End Get
    End Property

    ''' <summary>
    ''' A fixed caption that is used for both Caption and CaptionToolTip. It replaces the date-range
    ''' text built by the base class.
    ''' </summary>
    Private JournalCaption As String = AccResources.WgRepEntries

    Public Overrides Function Caption() As String
        Return JournalCaption
    End Function

    Public Overrides Function CaptionToolTip() As String
        Return JournalCaption
    End Function

    ''' <summary>
    ''' Outside refresh mode, no dialog is shown and True is returned. In refresh mode, only the
    ''' Extended checkbox is offered. Cancelling returns False and leaves Extended unchanged.
    ''' </summary>
    Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
        If IsRefreshMode Then
            Dim dialog As New DialogWindow(Nothing)
            With dialog
                .Caption = AccResources.WgRepEntries
                .Name = Name
                .HelpId = HelpID
                Dim ExtendedControl As CheckEdit = .AddBooleanControl("Extended", Core.Resources.Extended, True)
                ExtendedControl.IsChecked = If(UseParamValues, CType(Extended, Boolean?), False)
            End With
            If dialog.ShowDialog = True Then
                Extended = CBool(dialog.Value("Extended"))
                Return True
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The base method copies every parameter first. After that, StartDate and EndDate are set to
    ''' Nothing and DocISN is assigned, so the document ISN replaces the period as the filter passed
    ''' to the provider.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        MyBase.ApplyParametersToDataProvider()
        Dim p = CType(DataProvider, WEntriesDataProvider)
        p.StartDate = Nothing
        p.EndDate = Nothing
        p.DocISN = Me.DocISN
    End Sub

End Class

End Namespace
