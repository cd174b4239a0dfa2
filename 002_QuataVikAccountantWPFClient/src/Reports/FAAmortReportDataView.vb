' Defines a fixed-asset amortisation report: the view holds its filter values as named parameters,
' a nested dialog edits them, and a data provider receives them before loading. The constructor
' registers the period, calculation, type and inventory-number parameters and the grid columns,
' then builds the list of columns the user may add. The dialog fills its controls from the current
' parameters or from defaults and writes the edited values back through the typed properties.
' ApplyParametersToDataProvider turns the inventory-number code into an id for the provider.
' BeforeLoadData hides or shows the calculation column and sets a default sort on the grid panel.
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core.UI.GE

Namespace Reports
''' <summary>
''' Report view over FAAmortReportDataProvider rows; every filter is kept in Parameters under a
''' fixed string key that the typed properties below repeat.
''' </summary>
Public Class FAAmortReportDataView
    Inherits DataView(Of FAAmortReportDataProvider.DataRow, BusinessObjectsServer)

    ''' <summary>
    ''' Builds the provider, the parameters and the columns; the potential-column list must be
    ''' filled after Columns, because it copies Columns.ViewList as it stands then.
    ''' </summary>
    Public Sub New()
        DataProvider = BOS.Data.GetFAAmortReportDataProvider

        ' One calculations view instance serves as the lookup for the Calc parameter here and as
        ' the source of the dialog's multi-select list.
        mFACalculationsDataView = New DirectoriesInner.FACalculationsDataView
        mFACalculationsDataView.GetRowByValue("1")

        ' Both dates start at today here; the dialog falls back to the hosting environment's
        ' period instead when it is not told to use the parameter values.
        AddParameter("StartDate", Core.Resources.DatePeriodBegin, Date.Today, "dd/MM/yy", True, Nothing)
        AddParameter("EndDate", Core.Resources.DatePeriodEnd, Date.Today, "dd/MM/yy", True, Nothing)
        AddParameter("Calc", BusinessObjects.Resources.Resources.FACalculation, "", "", True, mFACalculationsDataView)
        AddParameter("Type", BusinessObjects.Resources.Resources.FAType, "", "", True, Nothing)
        AddParameter("InvNumCode", BusinessObjects.Resources.Resources.FAInvNum, "", "", True, Nothing)

        ' All fixed columns are marked as system columns; only the depreciation amount gets a
        ' footer total.
        With Columns
            .Add("Card", BusinessObjects.Resources.Resources.FACard).IsSystem = True
            .Add("InvNumCode", BusinessObjects.Resources.Resources.FAInvNum).IsSystem = True
            .Add("Caption", Core.Resources.Name).IsSystem = True
            .Add("CalcCaption", BusinessObjects.Resources.Resources.FACalculation).IsSystem = True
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
        ' The user can choose from the fixed columns plus one extra column per entry the
        ' fixed-asset type cache returns, each labelled with the type caption as prefix.
        mPotentiallyColumns = New List(Of DataViewColumn)
        mPotentiallyColumns.AddRange(Columns.ViewList)

        For Each c As Core.DataColumn In BOS.Cache.FATypes.
             GetDataViewColumns(BusinessObjects.Resources.Resources.FAType, "", BusinessObjects.Resources.Resources.FAType & " - ", False, True)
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
    ''' Adds the financial suffix only when Calc is exactly "1"; a multi-selection string or any
    ''' other value leaves the caption as title plus period.
    ''' </summary>
    Public Overrides Function Caption() As String
        Dim s = ""
        Select Case Calc
            Case "1" : s = " (" & BusinessObjects.Resources.Resources.FAFinancial & ")"
            Case Else : s = ""
        End Select
        Return InnerCaption & " " & StartDate.FormatDDMMYY & " - " & EndDate.FormatDDMMYY & s
    End Function
    Private ReadOnly Property InnerCaption As String
        Get
            Return BusinessObjects.Resources.Resources.FAReportAmort
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "FAAmortReport"
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "FixedAssets_Reports_Amortisation"
        End Get
    End Property

    ''' <summary>
    ''' Each property reads and writes the matching parameter value, so its key must stay equal to
    ''' the name used in AddParameter and in the dialog controls.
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
    ''' Builds a new dialog each time; the Boolean it returns comes straight from the dialog's
    ''' ShowDialog.
    ''' </summary>
    Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
        Return New FaAmortReportDialogWindow(Me).ShowDialog(UseParamValues, IsRefreshMode)
    End Function

    ''' <summary>
    ''' Copies the parameters onto the provider; the inventory number is sent as an id, with -1
    ''' standing for no filter.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        With DirectCast(DataProvider, FAAmortReportDataProvider)
            .StartDate = StartDate
            .EndDate = EndDate
            .Calc = Calc
            .Type = Type
            If String.IsNullOrWhiteSpace(InvNumCode) Then
                .InvNumID = -1
            Else
                ' Resolves the code entered in the dialog to its InvNum record so that the
                ' provider receives the record's numeric id.
                Dim invNumber As New InvNum(BOS, InvNumCode)
                .InvNumID = invNumber.InvNumID
            End If
        End With
    End Sub

    ''' <summary>
    ''' Runs on the grid panel before loading: the calculation column is shown unless SplitSelected
    ''' yields exactly one entry, e.g. a single "1" hides it.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            Dim selected As List(Of String) = Calc.SplitSelected
            .ColumnVisible("CalcCaption") = selected.Count <> 1
            ' The default sort by card and then inventory number applies only while the user has
            ' set no sort of their own.
            If Not .IsSorted Then
                .ColumnSortOrder("Card") = DevExpress.Data.ColumnSortOrder.Ascending
                .ColumnSortOrder("InvNumCode") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub

    ''' <summary>
    ''' Parameter dialog for this report; control names match the parameter keys, and ApplyParams
    ''' reads them back through Value(name).
    ''' </summary>
    Private Class FaAmortReportDialogWindow
        Inherits DataViewParametersDialogWindow

        Private mDataView As FAAmortReportDataView

        Public Sub New(DataView As FAAmortReportDataView)
            MyBase.New(DataView, Nothing)
            mDataView = DataView
        End Sub

        ''' <summary>
        ''' With useParamValues the controls start from the view's current parameters, otherwise
        ''' from the hosting period, calculation "1" and blank filters.
        ''' </summary>
        Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)
            Caption = mDataView.InnerCaption
            Name = mDataView.Name
            HelpId = mDataView.HelpID

            Dim TabControl As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
            Dim GeneralGroupTab As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(TabControl, Core.Resources.General)
            Dim HostGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup(GeneralGroupTab, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            ' The store-values button and the column selection tab are added only outside refresh
            ' mode.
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

            AddDropDownControl(GeneralGroupTab, "Type", BusinessObjects.Resources.Resources.FAType,
                                        New FATypesListDataView("", True), False, False, True, True, -1).Code =
                If(useParamValues, mDataView.Type, String.Empty)
            AddDropDownControl(GeneralGroupTab, "InvNumCode", BusinessObjects.Resources.Resources.FAInvNum,
                                        New FAInvNumsDataView(True), False, False, True, True, -1).Code =
                If(useParamValues, mDataView.InvNumCode, String.Empty)

            If Not isRefreshMode Then
                AddColumnsSelectionTab(TabControl, GeneralGroupTab, Nothing)
            End If

            ' Validation checks the chosen period through Settings.ValidateWrongPeriod before the
            ' dialog's values are accepted.
            AddHandler WindowValidation, AddressOf ParametersDialogValidation
        End Sub
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            With dialog
                Settings.ValidateWrongPeriod(DirectCast(.Value("StartDate"), Date), DirectCast(.Value("EndDate"), Date), True)
            End With
        End Sub

        ''' <summary>
        ''' Casts each control value to the type its property expects and stores it on the view; the
        ''' provider gets these values later in ApplyParametersToDataProvider.
        ''' </summary>
        Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
            mDataView.StartDate = DirectCast(Value("StartDate"), Date)
            mDataView.EndDate = DirectCast(Value("EndDate"), Date)

            mDataView.Calc = DirectCast(Value("Calc"), String)
            mDataView.Type = DirectCast(Value("Type"), String)
            mDataView.InvNumCode = DirectCast(Value("InvNumCode"), String)
        End Sub
    End Class
End Class
End Namespace
