' Builds a report grid of operations over a date period, filtered by calculation, operation type,
' FA type and inventory number, plus a subclass that narrows the same report to one document. The
' constructor registers named parameters, defines the columns and sets up the data provider. Typed
' properties read and write those parameters by name. The nested dialog fills its controls from
' the properties or from defaults and writes them back in ApplyParams.
' ApplyParametersToDataProvider then copies them onto the provider before loading. Edit, View and
' DocumentHistory all act on the ISN of the row focused in the current view panel.
Imports DevExpress.Data
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.NavBar
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Reports
Imports QuataVik.Core

Namespace Reports
    ''' <summary>
    ''' Report view whose rows are FAByOperReportDataProvider.DataRow. Every filter value lives in
    ''' the base class Parameters collection, keyed by the same strings that the dialog uses as
    ''' control names.
    ''' </summary>
    Public Class FAByOperReportDataView
        Inherits DataView(Of FAByOperReportDataProvider.DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' Source list for the Calc multi-select control. It is protected so that both the nested
        ''' dialog and the subclass's refresh dialog can bind to this same instance.
        ''' </summary>
        Protected mFACalculationsDataView As FACalculationsDataView
        ''' <summary>
        ''' Filled once in the constructor and returned unchanged by PotentiallyColumns afterwards.
        ''' </summary>
        Private mPotentiallyColumns As List(Of DataViewColumn)

        Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
            Get
                Return mPotentiallyColumns
            End Get
        End Property

        Public Sub New()
            ' The provider is typed only by the base class. ApplyParametersToDataProvider and the
            ' subclass both cast it back to FAByOperReportDataProvider.
            DataProvider = Main.BOS.Data().GetFAByOperReportDataProvider()

            mFACalculationsDataView = New FACalculationsDataView()
            mFACalculationsDataView.GetRowByValue("1")

            ' Parameter names must match the strings used by the property getters and setters
            ' below and by the dialog's Value lookups. A mismatch would fail only when that lookup
            ' runs.
            AddParameter("StartDate", QuataVik.Core.Resources.DatePeriodBegin, Date.Today, "dd/MM/yy", True, Nothing)
            AddParameter("EndDate", QuataVik.Core.Resources.DatePeriodEnd, Date.Today, "dd/MM/yy", True, Nothing)
            ' Unlike the other parameters, Calc is given mFACalculationsDataView as its final
            ' argument, so it is tied to the calculations list rather than left as free text.
            AddParameter("Calc", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACalculation, "", "", True, mFACalculationsDataView)
            AddParameter("OP", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepOperationType, "", "", True, Nothing)
            AddParameter("Type", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAType, "", "", True, Nothing)
            AddParameter("InvNumCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAInvNum, "", "", True, Nothing)

            Dim col As DataViewColumnsCollection = Columns
            With col

                ' All fixed columns are marked isSystem. They are defined in a fixed order, and
                ' the ViewList snapshot below copies them in that order.
                .Add("Date", QuataVik.Core.Resources.DateWord).isSystem = True
                .Add("OperName", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepOperationType).isSystem = True
                .Add("Card", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACard).isSystem = True
                .Add("InvNumCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAInvNum).isSystem = True
                .Add("Caption", QuataVik.Core.Resources.Name).isSystem = True
                .Add("CalcCaption", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACalculation).isSystem = True
                .Add("DocNum", QuataVik.Core.Resources.DocNumber).isSystem = True
                ' The six cost and depreciation remainder columns are the only ones with FooterSum
                ' set, so only they get totals in the footer.
                With .Add("CostRemS", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAOperCostRemS)
                    .FooterSum = True
                    .isSystem = True
                End With
                With .Add("CostRemIn", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAOperCostRemIn)
                    .FooterSum = True
                    .isSystem = True
                End With
                With .Add("CostRemOut", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAOperCostRemOut)
                    .FooterSum = True
                    .isSystem = True
                End With
                With .Add("DeprRemS", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAOperDeprRemS)
                    .FooterSum = True
                    .isSystem = True
                End With
                With .Add("DeprRemIn", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAOperDeprRemIn)
                    .FooterSum = True
                    .isSystem = True
                End With
                With .Add("DeprRemOut", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAOperDeprRemOut)
                    .FooterSum = True
                    .isSystem = True
                End With
                .Add("FALocateIn", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentIn).isSystem = True
                .Add("MatRespIn", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAEmployeeIn).isSystem = True
                .Add("FALocateOut", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentOut).isSystem = True
                .Add("MatRespOut", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAEmployeeOut).isSystem = True
                .Add("Type", QuataVik.Core.Resources.TypeWord).isSystem = True
                .Add("Comment", QuataVik.Core.Resources.Comment).isSystem = True
                .Add("Group", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAGroup).isSystem = True
                ' DateIn shows a four-digit year, while the StartDate and EndDate parameters use
                ' two-digit years.
                With .Add("DateIn", QuataVik.Core.Resources.IncomeDate)
                    .Format = "dd/MM/yyyy"
                    .isSystem = True
                End With

                ' The snapshot is taken only after every fixed column has been added, so the list
                ' starts with all of them. The cache-derived columns are appended after it.
                mPotentiallyColumns = New List(Of DataViewColumn)()
                mPotentiallyColumns.AddRange(.ViewList)

                ' Each cache-supplied column is wrapped in a new DataViewColumn with True. The
                ' wrapped columns go only into the potential list, never into Columns directly.
                For Each col1 In Main.BOS.Cache.FATypes().GetDataViewColumns(QuataVik.Accountant.BusinessObjects.Resources.Resources.FAType, "", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAType & " - ", False, True)
                    mPotentiallyColumns.Add(New DataViewColumn(col1, True))
                Next

                ' Departments and employees are each requested twice, once for the In side and
                ' once for the Out side. The codes DEPIN/DEPOUT and EMPLIN/EMPLOUT and the caption
                ' prefixes keep the two sets apart.
                For Each col1 In Main.BOS.Cache.FADepartments().GetDataViewColumns(QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentIn, "DEPIN", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentIn & " - ", False, False, True)
                    mPotentiallyColumns.Add(New DataViewColumn(col1, True))
                Next

                For Each col1 In Main.BOS.Cache.Employees().GetDataViewColumns(QuataVik.Accountant.BusinessObjects.Resources.Resources.FAEmployeeIn, "EMPLIN", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAEmployeeIn & " - ", False, True)
                    mPotentiallyColumns.Add(New DataViewColumn(col1, True))
                Next

                For Each col1 In Main.BOS.Cache.FADepartments().GetDataViewColumns(QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentIn, "DEPOUT", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentOut & " - ", False, False, True)
                    mPotentiallyColumns.Add(New DataViewColumn(col1, True))
                Next

                For Each col1 In Main.BOS.Cache.Employees().GetDataViewColumns(QuataVik.Accountant.BusinessObjects.Resources.Resources.FAEmployeeOut, "EMPLOUT", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAEmployeeOut & " - ", False, True)
                    mPotentiallyColumns.Add(New DataViewColumn(col1, True))
                Next
            End With

        End Sub

        ''' <summary>
        ''' Builds the window caption from the report title and the period. A Calc value of exactly
        ''' "1" adds the FAFinancial suffix in parentheses. Any other value, including a
        ''' multi-selection that contains "1", adds nothing.
        ''' </summary>
        Public Overrides Function Caption() As String
            Dim str As String = ""

            Select Case Calc
                Case "1"
                    str = " (" & QuataVik.Accountant.BusinessObjects.Resources.Resources.FAFinancial & ")"
                Case Else
                    str = ""
            End Select

            ' FormatDDMMYY renders each date in two-digit-year form. The result reads like "title
            ' start - end (suffix)", with the suffix present only for Calc "1".
            Return InnerCaption & " " & StartDate.FormatDDMMYY & " - " & EndDate.FormatDDMMYY & str
        End Function

        ''' <summary>
        ''' The caption without the period. The nested dialog reads it as its own title, which is
        ''' possible because nested classes can reach private members.
        ''' </summary>
        Private ReadOnly Property InnerCaption As String
            Get
                Return QuataVik.Accountant.BusinessObjects.Resources.Resources.FAReportByOper
            End Get
        End Property

        ''' <summary>
        ''' The subclass overrides this, so the shared dialog code reads the name through the
        ''' property rather than a constant.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "FAReportByOper"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "FixedAssets_Reports_Operation"
            End Get
        End Property

        ''' <summary>
        ''' The getter casts the raw parameter value. The constructor seeds it with Date.Today, so
        ''' it holds a date until the dialog writes a new one.
        ''' </summary>
        Public Property StartDate As Date
            Get
                Return CType(Parameters("StartDate").Value, Date)
            End Get
            Set(value As Date)
                Parameters("StartDate").Value = value
            End Set
        End Property

        Public Property EndDate As Date
            Get
                Return CType(Parameters("EndDate").Value, Date)
            End Get
            Set(value As Date)
                Parameters("EndDate").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the multi-select string as the dialog produces it. BeforeLoadData and Caption
        ''' interpret it differently: one splits it, the other compares it to "1".
        ''' </summary>
        Public Property Calc As String
            Get
                Return CType(Parameters("Calc").Value, String)
            End Get
            Set(value As String)
                Parameters("Calc").Value = value
            End Set
        End Property

        Public Property OP As String
            Get
                Return CType(Parameters("OP").Value, String)
            End Get
            Set(value As String)
                Parameters("OP").Value = value
            End Set
        End Property

        ''' <summary>
        ''' This property hides the inherited Object.GetType only by name. It is the parameter
        ''' value, not reflection type information.
        ''' </summary>
        Public Property Type As String
            Get
                Return CType(Parameters("Type").Value, String)
            End Get
            Set(value As String)
                Parameters("Type").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the inventory number as the code typed or picked in the dialog.
        ''' ApplyParametersToDataProvider resolves it to an ID.
        ''' </summary>
        Public Property InvNumCode As String
            Get
                Return CType(Parameters("InvNumCode").Value, String)
            End Get
            Set(value As String)
                Parameters("InvNumCode").Value = value
            End Set
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication As QuataVik.Core.UI.LoadIndication
            Get
                Return QuataVik.Core.UI.LoadIndication.Allways
            End Get
        End Property

        ''' <summary>
        ''' Editing is permitted exactly when the base class AllowOperation allows it, while viewing
        ''' is always permitted.
        ''' </summary>
        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' äèñïåò÷åð íà îòêðûòèå äèàëîãà âûâîäà è íàñòðîéêè ïàðàìåòðîâ
        ''' </summary>
        ''' <param name="UseParamValues">åñëè true çíà÷åíèÿ ïîëåé êîíòðîëîâ äèàëîãà áåðóòñÿ 
        ''' èç äàííûõ ïàðàìåòðîâ , èíà÷å èç ñâîéñòâ êëàññà</param>
        ''' <returns>true â ñëó÷àå êîãäà ïðîèçâåäåíû èçìåíåíèÿ â ïàðàìåòðàõ èíà÷å false</returns>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            ' A fresh dialog is built on every call, so nothing from a previous opening carries
            ' over except what is stored in Parameters. Its Boolean result is returned unchanged.
            Return New FAOperReportDialog(Me).ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Ïðè ïåðåõîäå ñ áàòõîâîãî ðåæèìà íà ãðàôè÷åñêèé èíèöèàëèçèðóåòñÿ äàòàïðîâàéäåð ïàðàìåòðîâ âçÿòûìè èç ïàðàìåòðîâ òåêóùåãî äàòàâüþ
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()

            ' Copies every parameter onto the provider in one place. The subclass calls this first
            ' and then overrides some of the values, so any new filter must be added here to reach
            ' both reports.
            With CType(DataProvider, FAByOperReportDataProvider)
                .StartDate = StartDate
                .EndDate = EndDate
                .Calc = Calc
                .OP = OP
                .Type = Type
                ' A null, empty or whitespace-only code maps to the ID -1. Otherwise an InvNum
                ' object is built from the code through Main.BOS and its InvNumID is used.
                If String.IsNullOrWhiteSpace(InvNumCode) Then
                    .InvNumID = -1
                Else
                    .InvNumID = New InvNum(Main.BOS, InvNumCode).InvNumID
                End If
            End With
        End Sub

        ''' <summary>
        ''' Runs before each load against the panel that will show the data.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                Dim lstCalc = StringExtension.SplitSelected(Calc)
                ' The calculation column is hidden when exactly one calculation is selected,
                ' because every row would then carry the same value. For example, Calc "1" splits
                ' to one item and the column is hidden; two selected calculations show it again.
                dvp.ColumnVisible("CalcCaption") = Not (lstCalc.Count = 1)
                ' The default sort is applied only when the panel is unsorted, so a sort chosen by
                ' the user survives reloads. The default order is Card, then InvNumCode, then
                ' Date, all ascending.
                If Not .IsSorted Then
                    .ColumnSortOrder("Card") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("InvNumCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With

        End Sub

        Public Overrides Sub Edit()
            ShowDoc(False)
        End Sub

        Public Overrides Sub View()
            ShowDoc(True)
        End Sub

        ''' <summary>
        ''' Reads the focused row of Main.CurrentViewPanel rather than the panel passed to
        ''' BeforeLoadData. It returns silently when there is no panel or no focused row.
        ''' </summary>
        Private Sub ShowDoc(Optional isReadOnly As Boolean = False)
            If Main.CurrentViewPanel Is Nothing Then Return
            With Main.CurrentViewPanel
                If IsNothing(.FocusedRow) Then Return
                Dim row = CType(.FocusedRow, FAByOperReportDataProvider.DataRow)
                If row Is Nothing Then Return

                ' Opens the document identified by the row ISN, read-only when called from View,
                ' and passes the panel Id along.
                modDocumentWindow.ShowDocument(row.ISN, Nothing, isReadOnly, False, .Id)
            End With
        End Sub

        Public Overrides Sub DocumentHistory()
            If Main.CurrentViewPanel Is Nothing Then Return
            ' CType of Nothing yields Nothing, so the following check covers a panel without a
            ' focused row.
            Dim row = CType(Main.CurrentViewPanel.FocusedRow(), FAByOperReportDataProvider.DataRow)
            If row Is Nothing Then Return
            ' The history window is keyed by the same ISN that ShowDoc uses.
            Dim logDataView As New DocumentLogDataView(row.ISN)
            logDataView.Show(False, True)
        End Sub

        ''' <summary>
        ''' Parameter dialog for the full report. Controls are created in Prepare and read back in
        ''' ApplyParams by the same names used as parameter keys.
        ''' </summary>
        Private Class FAOperReportDialog
            Inherits DataViewParametersDialogWindow
            ''' <summary>
            ''' Kept so that Prepare can read current values and defaults, and ApplyParams can write
            ''' the results back.
            ''' </summary>
            Private dataView As FAByOperReportDataView

            Public Sub New(dataView As FAByOperReportDataView)
                MyBase.New(dataView, Nothing)
                Me.dataView = dataView
            End Sub

#Region " Protected Methods "

            ''' <summary>
            ''' The caption, name and help id are taken from the data view, so the subclass's Name
            ''' flows in automatically.
            ''' </summary>
            Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)
                Caption = dataView.InnerCaption
                Name = dataView.Name
                HelpId = dataView.HelpID

                Dim tc = AddTabControl(Nothing)

                '=== General ============================================================
                Dim lgGeneral = AddTabedGroup(tc, QuataVik.Core.Resources.General)

                Dim lgrp = AddHorizontalLayoutGroup(lgGeneral, LayoutGroupView.Group, "")

                ' The store-values button and the columns tab are added only on first opening, not
                ' in refresh mode.
                If Not isRefreshMode Then
                    AddStoreValuesButton(lgrp)
                End If

                Dim de1 = AddDateControl(lgrp, "StartDate", QuataVik.Core.Resources.DatePeriod, False, True, True)
                ' When useParamValues is False, the period comes from the hosting environment's
                ' DateBegin and DateEnd instead of the stored parameters.
                de1.EditValue = If(useParamValues, dataView.StartDate, Settings.HostingEnvironment().DateBegin)
                Dim de2 = AddDateControl(lgrp, "EndDate", "", False, True, True)
                de2.EditValue = If(useParamValues, dataView.EndDate, Settings.HostingEnvironment().DateEnd)

                AddSpecialDateButton(lgrp, de1, de2)

                ' The calculation defaults to "1", which is the same value that Caption turns into
                ' the FAFinancial suffix.
                AddMultiSelectDropDownControl(lgGeneral, "Calc", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACalculation, dataView.mFACalculationsDataView, True, True).SelectedString = If(useParamValues, dataView.Calc, "1")

                AddMultiSelectDropDownControl(lgGeneral, "OP", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepOperationType, New WPFClient.DirectoriesInner.FADocTypeDataView(), False, True).SelectedString = If(useParamValues, dataView.OP, "")


                ' Type and InvNumCode default to an empty code. An empty InvNumCode later becomes
                ' ID -1 in ApplyParametersToDataProvider.
                AddDropDownControl(lgGeneral, "Type", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAType, New WPFClient.Directories.FATypesListDataView("", True), False, False, True, True, -1).Code = If(useParamValues, dataView.Type, "")
                AddDropDownControl(lgGeneral, "InvNumCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAInvNum, New WPFClient.Directories.FAInvNumsDataView(True), False, False, True, True, -1).Code = If(useParamValues, dataView.InvNumCode, "")

                '=== Columns ===========================================================================
                If Not isRefreshMode Then
                    AddColumnsSelectionTab(tc, lgGeneral, Nothing)
                End If

                '=== Events ============================================================================
                AddHandler WindowValidation, AddressOf ParametersDialogValidation
            End Sub

            ''' <summary>
            ''' Passes the dialog's current start and end values to Settings.ValidateWrongPeriod
            ''' before the values are accepted.
            ''' </summary>
            Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
                Settings.ValidateWrongPeriod(dialog.Value("StartDate"), dialog.Value("EndDate"), True)
            End Sub

            ''' <summary>
            ''' The base class runs first, then each control value is copied into the data view's
            ''' properties. Those properties write Parameters, which ApplyParametersToDataProvider
            ''' later pushes to the provider.
            ''' </summary>
            Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
                MyBase.ApplyParams(useParamValues, isRefreshMode)
                With dataView
                    .StartDate = Value("StartDate")
                    .EndDate = Value("EndDate")
                    .Calc = Value("Calc")
                    .OP = Value("OP")
                    .Type = Value("Type")
                    .InvNumCode = Value("InvNumCode")
                End With
            End Sub

#End Region

        End Class

    End Class

    ''' <summary>
    ''' The same report restricted to one document ISN. It reuses the base columns and parameters
    ''' but has its own name, caption and a reduced refresh dialog.
    ''' </summary>
    Public Class FAOperReportByISNDataView
        Inherits FAByOperReportDataView


        ''' <summary>
        ''' Starts as the report title. The constructor may extend it, and both Caption and
        ''' CaptionToolTip return it.
        ''' </summary>
        Private JournalCaption As String = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAReportByOper

        ''' <summary>
        ''' The implicit base constructor runs first, so the provider, columns and base parameters
        ''' exist before DocISN is registered.
        ''' </summary>
        Public Sub New(isn As Guid, Optional caption As String = "")

            AddParameter("DocISN", QuataVik.Core.Resources.DocumentISN, Guid.Empty, "", True, Nothing)

            ' This must follow AddParameter, because the setter indexes Parameters("DocISN") and
            ' the key would not exist earlier.
            DocISN = isn
            ' A caption such as "Act" turns the title into "title - Act". A blank or whitespace
            ' caption leaves the title alone.
            If Not String.IsNullOrWhiteSpace(caption) Then
                JournalCaption &= " - " & caption
            End If
        End Sub

        Private Property DocISN As Guid
            Get
                Return CType(Parameters("DocISN").Value, Guid)
            End Get
            Set(value As Guid)

                Parameters("DocISN").Value = value
            End Set
        End Property

        ''' <summary>
        ''' The name differs from the base report's, and the inherited dialog code reads it through
        ''' this override.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "FAReportByOperAndISN"
            End Get
        End Property

        ''' <summary>
        ''' Unlike the base, the caption carries no period or calculation suffix.
        ''' </summary>
        Public Overrides Function Caption() As String
            Return JournalCaption
        End Function

        Public Overrides Function CaptionToolTip() As String
            Return JournalCaption
        End Function

        ''' <summary>
        ''' äèñïåò÷åð íà îòêðûòèå äèàëîãà âûâîäà è íàñòðîéêè ïàðàìåòðîâ
        ''' </summary>
        ''' <param name="useParamValues">åñëè true çíà÷åíèÿ ïîëåé êîíòðîëîâ äèàëîãà áåðóòñÿ 
        ''' èç äàííûõ ïàðàìåòðîâ , èíà÷å èç ñâîéñòâ êëàññà</param>
        ''' <returns>true â ñëó÷àå êîãäà ïðîèçâåäåíû èçìåíåíèÿ â ïàðàìåòðàõ èíà÷å false</returns>
        Protected Overrides Function ShowDialog(useParamValues As Boolean, isRefreshMode As Boolean) As Boolean

            ' On first opening no dialog is shown and True is returned, so the load proceeds with
            ' the constructor's values. Only refresh mode shows the reduced dialog.
            If Not isRefreshMode Then Return True
            Dim dlg As New DialogWindow(Nothing)

            With dlg
                .Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.FAReportByOper
                .Name = Me.Name
                .HelpId = MyBase.HelpID

                ' Only Calc, Type and InvNumCode are editable here. The period and operation type
                ' are not offered, since the provider's dates are cleared anyway.
                .AddMultiSelectDropDownControl("Calc", QuataVik.Accountant.BusinessObjects.Resources.Resources.FACalculation, mFACalculationsDataView, True, True).SelectedString = If(useParamValues, Calc, "1")
                .AddDropDownControl("Type", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAType, New WPFClient.Directories.FATypesListDataView("", True), False, False, True, True, -1).Code = If(useParamValues, Type, "")
                .AddDropDownControl("InvNumCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAInvNum, New WPFClient.Directories.FAInvNumsDataView(True), False, False, True, True, -1).Code = If(useParamValues, InvNumCode, "")

                ' Parameters are updated only when the dialog is accepted. On cancel, False is
                ' returned and the stored values stay as they were.
                If .ShowDialog() Then
                    Calc = .Value("Calc")
                    Type = .Value("Type")
                    InvNumCode = .Value("InvNumCode")
                    Return True
                Else
                    Return False
                End If
            End With

        End Function

#Region " Parameters Handling "

        ''' <summary>
        ''' Ïðè ïåðåõîäå ñ áàòõîâîãî ðåæèìà íà ãðàôè÷åñêèé èíèöèàëèçèðóåòñÿ äàòàïðîâàéäåð ïàðàìåòðîâ âçÿòûìè èç ïàðàìåòðîâ òåêóùåãî äàòàâüþ
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()

            ' The base call must come first. Otherwise it would overwrite the cleared dates and
            ' the DocISN-based filter set here.
            MyBase.ApplyParametersToDataProvider()

            With CType(DataProvider, FAByOperReportDataProvider)
                ' The provider's period is reset to Nothing, so the stored start and end dates do
                ' not restrict the single-document report.
                .StartDate = Nothing
                .EndDate = Nothing

                ' Passes the document ISN that this view was constructed with.
                .DocISN = DocISN
            End With

        End Sub


#End Region

    End Class

End Namespace
