' Defines a fixed-asset report filtered by period, calculation, department, responsible employee,
' type and inventory number. The view stores each filter as a named parameter, a nested dialog
' edits them, and ApplyParametersToDataProvider copies them to the provider before loading. The
' inventory-number and employee codes are turned into ids for the provider, with -1 meaning no
' filter. The constructor adds the fixed columns and the extra columns the user may pick from the
' type, department and employee caches. BeforeLoadData adjusts column visibility and default
' sorting on the grid panel.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core.UI.GE

Namespace Reports
''' <summary>
''' Report view over FAByDepAndResPersReportDataProvider rows; each filter lives in Parameters under
''' a string key that the typed properties and dialog reuse.
''' </summary>
Public Class FAByDepAndResPersReportDataView
    Inherits DataView(Of FAByDepAndResPersReportDataProvider.DataRow, BusinessObjectsServer)

    ''' <summary>
    ''' Creates the provider, the parameters and the columns; the potential-column list is built
    ''' last, so that it copies the fully filled Columns.ViewList.
    ''' </summary>
    Public Sub New()
        DataProvider = BOS.Data.GetFAByDepAndResPersReportDataProvider

        ' A single calculations view is shared by the Calc parameter and the dialog's multi-select
        ' control.
        mFACalculationsDataView = New DirectoriesInner.FACalculationsDataView
        mFACalculationsDataView.GetRowByValue("1")

        ' Unlike the amortisation report, the period defaults to the hosting environment's begin
        ' and end dates right from construction.
        AddParameter("StartDate", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True, Nothing)
        AddParameter("EndDate", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True, Nothing)
        AddParameter("Calc", BusinessObjects.Resources.Resources.FACalculation, "", "", True, mFACalculationsDataView)
        AddParameter("Department", BusinessObjects.Resources.Resources.FAWhereabouts, "", "", True, Nothing)
        AddParameter("EmplCode", BusinessObjects.Resources.Resources.FAPersonInCharge, "", "", True, Nothing)
        AddParameter("Type", BusinessObjects.Resources.Resources.FAType, "", "", True, Nothing)
        AddParameter("InvNumCode", BusinessObjects.Resources.Resources.FAInvNum, "", "", True, Nothing)

        ' Department and responsible employee are fixed columns here in addition to the
        ' amortisation columns; only the depreciation amount has a footer total.
        With Columns
            .Add("Card", BusinessObjects.Resources.Resources.FACard).IsSystem = True
            .Add("InvNumCode", BusinessObjects.Resources.Resources.FAInvNum).IsSystem = True
            .Add("Caption", Core.Resources.Name).IsSystem = True
            .Add("CalcCaption", BusinessObjects.Resources.Resources.FACalculation).IsSystem = True
            .Add("Department", BusinessObjects.Resources.Resources.FAWhereabouts).IsSystem = True
            .Add("EmplCode", BusinessObjects.Resources.Resources.FAPersonInCharge).IsSystem = True
            With .Add("DeprAMT", BusinessObjects.Resources.Resources.FADeprAMT)
                .FooterSum = True
                .IsSystem = True
            End With
            .Add("Type", Core.Resources.TypeWord).IsSystem = True
            .Add("Group", BusinessObjects.Resources.Resources.FAGroup).IsSystem = True
            With .Add("DateIn", Core.Resources.IncomeDate)
                .Format = "dd/MM/yyyy"
                .IsSystem = True
            End With
        End With
        ' The choosable columns are the fixed ones plus the columns returned by the type,
        ' department and employee caches, labelled with type, department and employee prefixes.
        mPotentiallyColumns = New List(Of DataViewColumn)
        mPotentiallyColumns.AddRange(Columns.ViewList)

        For Each c As Core.DataColumn In BOS.Cache.FATypes().
             GetDataViewColumns(BusinessObjects.Resources.Resources.FAType, "", BusinessObjects.Resources.Resources.FAType & " - ", False, True)
            mPotentiallyColumns.Add(New DataViewColumn(c, True))
        Next
        For Each c As Core.DataColumn In BOS.Cache.FADepartments().
             GetDataViewColumns(BusinessObjects.Resources.Resources.FAWhereabouts, "", BusinessObjects.Resources.Resources.FADepartmentIn & " - ", False, False, True)
            mPotentiallyColumns.Add(New DataViewColumn(c, True))
        Next
        For Each c As Core.DataColumn In BOS.Cache.Employees.
             GetDataViewColumns(BusinessObjects.Resources.Resources.FAPersonInCharge, "", BusinessObjects.Resources.Resources.FAEmployeeIn & " - ", False, True)
            mPotentiallyColumns.Add(New DataViewColumn(c, True))
        Next

    End Sub
    Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
        Get
            Return mPotentiallyColumns
        End Get
    End Property

    Private mFACalculationsDataView As DirectoriesInner.FACalculationsDataView

    Private mPotentiallyColumns As List(Of DataViewColumn)
    ''' <summary>
    ''' The suffix depends on Calc: blank adds nothing, exactly "1" adds the financial label, and
    ''' any other non-blank value, including a multi-selection string, adds the tax label.
    ''' </summary>
    Public Overrides Function Caption() As String
        Return InnerCaption & " " & StartDate.FormatDDMMYY & " - " & EndDate.FormatDDMMYY & If(
            String.IsNullOrWhiteSpace(Calc), "", " (" & If(Calc = "1",
                  BusinessObjects.Resources.Resources.FAFinancial, BusinessObjects.Resources.Resources.FATax) & ")")
    End Function
    Private ReadOnly Property InnerCaption As String
        Get
            Return BusinessObjects.Resources.Resources.FAReportByDepAndResPers
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "FAByDepAndResPers"
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "FixedAssets_Reports_AmortisationByResponsPerson"
        End Get
    End Property

    ''' <summary>
    ''' Each property is a typed wrapper over the parameter with the same key, so renaming one
    ''' without the other breaks the lookup.
    ''' </summary>
    Public Property StartDate As Date
        Get
            Return Parameters("StartDate").Value
        End Get
        Set(value As Date)
            Parameters("StartDate").Value = value
        End Set
    End Property

    Public Property EndDate As Date
        Get
            Return Parameters("EndDate").Value
        End Get
        Set(value As Date)
            Parameters("EndDate").Value = value
        End Set
    End Property

    Public Property Calc() As String
        Get
            Return Parameters("Calc").Value
        End Get
        Set(value As String)
            Parameters("Calc").Value = value
        End Set
    End Property

    Public Property Department As String
        Get
            Return Parameters("Department").Value
        End Get
        Set(value As String)
            Parameters("Department").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the employee code as entered; it is converted to an id only when the parameters are
    ''' applied to the provider.
    ''' </summary>
    Public Property EmplCode As String
        Get
            Return Parameters("EmplCode").Value
        End Get
        Set(value As String)
            Parameters("EmplCode").Value = value
        End Set
    End Property
    Public Property Type As String
        Get
            Return Parameters("Type").Value
        End Get
        Set(value As String)
            Parameters("Type").Value = value
        End Set
    End Property

    Public Property InvNumCode As String
        Get
            Return Parameters("InvNumCode").Value
        End Get
        Set(value As String)
            Parameters("InvNumCode").Value = value
        End Set
    End Property
    Public Overrides ReadOnly Property DialogSupported() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property LoadingIndication As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property
    ''' <summary>
    ''' Opens a new dialog bound to this view and returns its result.
    ''' </summary>
    Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
        Return New FAByDepAndResPersonDialogWindow(Me).ShowDialog(UseParamValues, IsRefreshMode)
    End Function

    ''' <summary>
    ''' Copies the filters onto the provider; department and type are passed as codes, while the
    ''' inventory number and employee are passed as ids.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        With DirectCast(DataProvider, FAByDepAndResPersReportDataProvider)
            .StartDate = StartDate
            .EndDate = EndDate
            .Calc = Calc
            .Department = Department
            .Type = Type
            If String.IsNullOrWhiteSpace(InvNumCode) Then
                .InvNumID = -1
            Else
                ' A non-blank inventory code is loaded as an InvNum record and its InvNumID goes
                ' to the provider; a blank code becomes -1.
                Dim invNumber As New InvNum(BOS, InvNumCode)
                .InvNumID = invNumber.InvNumID
            End If
            ' A blank employee code sends -1; otherwise the employee cache is searched by code,
            ' and a code it does not find also falls back to -1, so an unknown employee ends up
            ' with the same id as no filter at all.
            If String.IsNullOrWhiteSpace(EmplCode) Then
                .EmplID = -1
            Else
                Dim employee As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(EmplCode, True)
                If employee IsNot Nothing Then
                    .EmplID = employee.EmployeeID
                Else
                    .EmplID = -1
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' The calculation column stays visible unless SplitSelected returns exactly one entry; card
    ''' then inventory number becomes the sort order only when the panel is not sorted yet.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            Dim selected As List(Of String) = Calc.SplitSelected
            .ColumnVisible("CalcCaption") = selected.Count <> 1
            If Not .IsSorted Then
                .ColumnSortOrder("Card") = DevExpress.Data.ColumnSortOrder.Ascending
                .ColumnSortOrder("InvNumCode") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub

    ''' <summary>
    ''' Parameter dialog for this report; control values are read back by name in ApplyParams.
    ''' </summary>
    Private Class FAByDepAndResPersonDialogWindow
        Inherits DataViewParametersDialogWindow

        Private mDataView As FAByDepAndResPersReportDataView

        Public Sub New(DataView As FAByDepAndResPersReportDataView)
            MyBase.New(DataView, Nothing)
            mDataView = DataView
        End Sub

        ''' <summary>
        ''' Fills each control from the view when useParamValues is set, or else from defaults:
        ''' hosting period, calculation "1" and empty codes.
        ''' </summary>
        Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)
            Caption = mDataView.InnerCaption
            Name = mDataView.Name
            HelpId = mDataView.HelpID

            Dim TabControl As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
            Dim GeneralGroupTab As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(TabControl, Core.Resources.General)
            Dim HostGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup(GeneralGroupTab, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            ' Storing values and choosing columns are offered only outside refresh mode.
            If Not isRefreshMode Then
                AddStoreValuesButton(HostGroup)
            End If
            Dim StartDate = AddDateControl(HostGroup, "StartDate", Core.Resources.DatePeriod, False, True, True)
            StartDate.EditValue = If(useParamValues, mDataView.StartDate, Settings.HostingEnvironment.DateBegin)
            Dim EndDate = AddDateControl(HostGroup, "EndDate", "", False, True, True)
            EndDate.EditValue = If(useParamValues, mDataView.EndDate, Settings.HostingEnvironment.DateEnd)
            AddSpecialDateButton(HostGroup, StartDate, EndDate)

            AddMultiSelectDropDownControl(GeneralGroupTab, "Calc", BusinessObjects.Resources.Resources.FACalculation, mDataView.mFACalculationsDataView, True, True).
              SelectedString = If(useParamValues, mDataView.Calc, "1")

            ' The department list and the other drop-downs show the selection as a code and start
            ' empty when parameter values are not used.
            AddDropDownControl(GeneralGroupTab, "Department", BusinessObjects.Resources.Resources.FAWhereabouts,
                                        New FADepartmentsListDataView(False), False, False, True, True, -1).Code =
                If(useParamValues, mDataView.Department, String.Empty)
            ' This control is named "Employee", not "EmplCode", so ApplyParams must read
            ' Value("Employee") to fill the EmplCode parameter.
            AddDropDownControl(GeneralGroupTab, "Employee", BusinessObjects.Resources.Resources.FAPersonInCharge,
                                        New EmployeesDataView(True, "", True), False, False, True, True, -1).Code =
                If(useParamValues, mDataView.EmplCode, String.Empty)
            AddDropDownControl(GeneralGroupTab, "Type", BusinessObjects.Resources.Resources.FAType,
                                        New FATypesListDataView("", True), False, False, True, True, -1).Code =
                If(useParamValues, mDataView.Type, String.Empty)
            AddDropDownControl(GeneralGroupTab, "InvNumCode", BusinessObjects.Resources.Resources.FAInvNum,
                                        New FAInvNumsDataView(True), False, False, True, True, -1).Code =
                If(useParamValues, mDataView.InvNumCode, String.Empty)

            If Not isRefreshMode Then
                AddColumnsSelectionTab(TabControl, GeneralGroupTab, Nothing)
            End If

            ' Period validation runs through Settings.ValidateWrongPeriod on the dialog's start
            ' and end values.
            AddHandler WindowValidation, AddressOf ParametersDialogValidation
        End Sub
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            With dialog
                Settings.ValidateWrongPeriod(DirectCast(.Value("StartDate"), Date), DirectCast(.Value("EndDate"), Date), True)
            End With
        End Sub
        ''' <summary>
        ''' The base ApplyParams runs first, and then each parameter is set from its control with a
        ''' cast to the property's type.
        ''' </summary>
        Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)

            MyBase.ApplyParams(useParamValues, isRefreshMode)

            With mDataView
                .StartDate = DirectCast(Value("StartDate"), Date)
                .EndDate = DirectCast(Value("EndDate"), Date)
                .Calc = DirectCast(Value("Calc"), String)
                .Department = DirectCast(Value("Department"), String)
                ' Maps the "Employee" control to the EmplCode parameter, the one name here that
                ' differs from its parameter key.
                .EmplCode = DirectCast(Value("Employee"), String)
                .Type = DirectCast(Value("Type"), String)
                .InvNumCode = DirectCast(Value("InvNumCode"), String)
            End With
        End Sub
    End Class
End Class
End Namespace
