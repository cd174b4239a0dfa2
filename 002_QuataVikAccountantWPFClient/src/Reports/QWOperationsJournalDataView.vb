' Builds a report view that lists QW operations for a date period, with filters by department,
' employee, material group, item, operation types and currency. Each filter is stored in the base
' Parameters collection under a string key, and typed properties read and write those entries.
' ShowDialog fills the parameters from a dialog. ApplyParametersToDataProvider copies them into
' the data provider and turns employee and item codes into IDs. BeforeLoadData shows or hides the
' currency and party columns and sets a default sort. A subclass limits the journal to one
' document ISN and skips the dialog on first open.
Imports QuataVik.Core.UI

Namespace Reports

    ''' <summary>
    ''' Every parameter key ("DateBegin", "QWCode" and so on) has to be spelled the same in
    ''' AddParameter, the typed property, the dialog control name and the pd.Value lookup. If one of
    ''' them differs, that lookup reads a different entry or none.
    ''' </summary>
    Public Class QWOperationsJournalDataView
        Inherits DataView(Of BusinessObjects.Reports.QWOperationsJournalRow, BusinessObjects.BusinessObjectsServer)

        ''' <summary>
        ''' The steps run in order: assign the data provider, register the parameters with their
        ''' defaults, then define the columns. ApplyParametersToDataProvider later casts
        ''' DataProvider to QWOperationsJournalDataProvider, so the provider set here must be of
        ''' that type.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            DataProvider = Main.BOS.Data.GetQWOperationsJournalDataProvider

            ' The date defaults come from the hosting environment, and ShowDialog falls back to
            ' the same values when UseParamValues is False.
            AddParameter("DateBegin", Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy")
            AddParameter("DateEnd", Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy")
            ' An empty string leaves a text filter blank. For EmployeeCode and QWCode, a blank
            ' value becomes ID -1 in ApplyParametersToDataProvider. The other text filters go to
            ' the provider unchanged.
            AddParameter("Department", BusinessObjects.Resources.Resources.FAWhereabouts, "")
            AddParameter("EmployeeCode", BusinessObjects.Resources.Resources.FAPersonInCharge, "")
            AddParameter("MaterialGroup", BusinessObjects.Resources.Resources.MaterialGroup, "")
            AddParameter("QWCode", BusinessObjects.Resources.Resources.QuickWearing, "")
            AddParameter("OperationTypes", BusinessObjects.Resources.Resources.MatRepOperationType, "")
            ' ShowParties and ShowCurrencies start False. BeforeLoadData therefore hides the party
            ' and currency columns until one of these flags is switched on.
            AddParameter("ShowParties", Core.Resources.ByDiffParties, False)
            AddParameter("CurrCode", Resources.Currency, "")
            AddParameter("ShowCurrencies", BusinessObjects.Resources.Resources.ShowCurrencies, False)

            ' The column keys here must match the names used in BeforeLoadData for visibility and
            ' default sorting.
            With Columns
                .Add("Date", Resources.DateWord)
                .Add("DocNum", Core.Resources.DocNumber)
                .Add("OperationCaption", BusinessObjects.Resources.Resources.MatRepOperationType)
                .Add("InputOutput", BusinessObjects.Resources.Resources.InputOutput)
                .Add("Department", BusinessObjects.Resources.Resources.FAWhereabouts)
                .Add("EmployeeCode", BusinessObjects.Resources.Resources.PersonInChargeCode)
                .Add("EmployeeName", BusinessObjects.Resources.Resources.PersonInChargeCaption)
                .Add("QWCode", BusinessObjects.Resources.Resources.QuickWearing)
                .Add("Caption", Resources.Name)
                .Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit)
                .Add("QWAccCode", Core.Resources.Account)
                .Add("CorrObjectCode", BusinessObjects.Resources.Resources.MatRepCorObject)
                .Add("CorrObjectCaption", BusinessObjects.Resources.Resources.MatRepCorObjectName)
                ' Cost, CurrCost, PartyCost and PartyCostVAT all use GetCurrencyFormat(18, 4).
                ' Quantity uses (14, 4).
                .Add("Cost", BusinessObjects.Resources.Resources.MatRepCurrentCost).Format = DecimalExtension.GetCurrencyFormat(18, 4)
                ' Only Quantity and CostSumm have FooterSum set, so only these two show a total in
                ' the footer.
                With .Add("Quantity", Resources.Quantity)
                    .FooterSum = True
                    .Format = DecimalExtension.GetCurrencyFormat(14, 4)
                End With
                .Add("CostSumm", BusinessObjects.Resources.Resources.MatRepSum).FooterSum = True
                .Add("CurrCode", Core.Resources.Curr)
                .Add("CurrCost", BusinessObjects.Resources.Resources.MatRepCurrentCurrCost).Format = DecimalExtension.GetCurrencyFormat(18, 4)
                .Add("Comment", Resources.Comment)
                .Add("Group", Resources.Group)
                .Add("Description", Core.Resources.Specification)
                .Add("IncomeDate", BusinessObjects.Resources.Resources.ExploitationDateShort)
                .Add("PartyPartCode", Core.Resources.Supplier)
                .Add("PartyPartCaption", Resources.Name)
                .Add("DocType", Resources.DocumentType)
                .Add("PartyDocNum", Core.Resources.DocNumber)
                .Add("PartyCost", BusinessObjects.Resources.Resources.MTIncomeCost).Format = DecimalExtension.GetCurrencyFormat(18, 4)
                ' The header is built from two resource strings joined by a space, so PartyCost
                ' and PartyCostVAT can be told apart.
                .Add("PartyCostVAT", BusinessObjects.Resources.Resources.MTIncomeCost & " " & Core.Resources.CostWithoutVAT).Format = DecimalExtension.GetCurrencyFormat(18, 4)
                .Add("PartyVAT", Core.Resources.OptionsVAT)
            End With
        End Sub


#Region "Parameters"

        ''' <summary>
        ''' Each getter converts the stored Object with CDate, CStr or CBool, and each setter writes
        ''' straight back to the same Parameters entry. The ten properties therefore hold no state
        ''' of their own.
        ''' </summary>
        Public Property DateBegin As Date
            Get
                Return CDate(Parameters("DateBegin").Value)
            End Get
            Set(ByVal value As Date)
                Parameters("DateBegin").Value = value
            End Set
        End Property

        Public Property DateEnd As Date
            Get
                Return CDate(Parameters("DateEnd").Value)
            End Get
            Set(ByVal value As Date)
                Parameters("DateEnd").Value = value
            End Set
        End Property

        Public Property Department As String
            Get
                Return CStr(Parameters("Department").Value)
            End Get
            Set(ByVal value As String)
                Parameters("Department").Value = value
            End Set
        End Property

        Public Property EmployeeCode As String
            Get
                Return CStr(Parameters("EmployeeCode").Value)
            End Get
            Set(ByVal value As String)
                Parameters("EmployeeCode").Value = value
            End Set
        End Property

        Public Property MaterialGroup As String
            Get
                Return CStr(Parameters("MaterialGroup").Value)
            End Get
            Set(ByVal value As String)
                Parameters("MaterialGroup").Value = value
            End Set
        End Property

        Public Property QWCode As String
            Get
                Return CStr(Parameters("QWCode").Value)
            End Get
            Set(ByVal value As String)
                Parameters("QWCode").Value = value
            End Set
        End Property

        Public Property OperationTypes As String
            Get
                Return CStr(Parameters("OperationTypes").Value)
            End Get
            Set(ByVal value As String)
                Parameters("OperationTypes").Value = value
            End Set
        End Property

        Public Property ShowParties As Boolean
            Get
                Return CBool(Parameters("ShowParties").Value)
            End Get
            Set(ByVal value As Boolean)
                Parameters("ShowParties").Value = value
            End Set
        End Property

        Public Property CurrCode As String
            Get
                Return CStr(Parameters("CurrCode").Value)
            End Get
            Set(ByVal value As String)
                Parameters("CurrCode").Value = value
            End Set
        End Property

        Public Property ShowCurrencies As Boolean
            Get
                Return CBool(Parameters("ShowCurrencies").Value)
            End Get
            Set(ByVal value As Boolean)
                Parameters("ShowCurrencies").Value = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' This name is also given to the parameter dialog in ShowDialog. The subclass overrides
        ''' it, so both views get their own dialog name.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "QWOperationsJournal"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "ShortLifeItems_Reports_Operations"
            End Get
        End Property

        ''' <summary>
        ''' The caption fills the QWOperationsBetWeen resource with both period dates, formatted by
        ''' DateExtension.FormatDDMMYY, so it always shows the current parameters.
        ''' </summary>
        Public Overrides Function Caption() As String
            Return String.Format(BusinessObjects.Resources.Resources.QWOperationsBetWeen,
                DateExtension.FormatDDMMYY(DateBegin),
                DateExtension.FormatDDMMYY(DateEnd))
        End Function

        ''' <summary>
        ''' Edit and Delete are allowed only when the inherited AllowOperation is True. View,
        ''' Preview and DocumentHistory return True unconditionally.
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

        Public Overrides ReadOnly Property AllowPreview As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return UI.LoadIndication.Allways
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when the user confirms the dialog. In that case all ten parameters are
        ''' replaced by the dialog values. When UseParamValues is False, the controls start from the
        ''' defaults instead of the current values. The store-values button is left out in refresh
        ''' mode.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Dim Res = False

            Dim pd As New DialogWindow(Nothing) With {
                .Caption = BusinessObjects.Resources.Resources.QWRepOperJournal,
                .Name = Name,
                .HelpId = HelpID
            }
            Dim lg = pd.AddHorizontalLayoutGroup()
            If Not IsRefreshMode Then pd.AddStoreValuesButton(lg)
            Dim dc1 = pd.AddDateControl(lg, "DateBegin", Resources.DatePeriod, , , Not UseParamValues)
            ' When the current values are not used, the dates reset to the same
            ' hosting-environment defaults the constructor uses.
            dc1.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)
            Dim dc2 = pd.AddDateControl(lg, "DateEnd", , , , Not UseParamValues)
            dc2.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)
            ' The special-date button is given both date controls, so it sets the start and end of
            ' the period together.
            pd.AddSpecialDateButton(lg, dc1, dc2)

            ' Each control name equals its parameter key, which lets the block after pd.ShowDialog
            ' read the value back with pd.Value under the same key.
            pd.AddDropDownControl("Department", BusinessObjects.Resources.Resources.FAWhereabouts, New Directories.FADepartmentsListDataView(True)).Code = If(UseParamValues, Department, String.Empty)
            pd.AddDropDownControl("EmployeeCode", BusinessObjects.Resources.Resources.FAPersonInCharge, New Directories.EmployeesDataView(True)).Code = If(UseParamValues, EmployeeCode, String.Empty)
            pd.AddDropDownControl("MaterialGroup", Resources.Group, New Directories.MTGroupDataView).Code = If(UseParamValues, MaterialGroup, String.Empty)
            ' The item picker passes CodeLength:=12, while the other drop-downs use the default
            ' length.
            pd.AddDropDownControl("QWCode", BusinessObjects.Resources.Resources.QuickWearing, New Directories.MaterialsDataView(False, True, False), CodeLength:=12).Code = If(UseParamValues, QWCode, String.Empty)
            ' The multi-select control works through SelectedString. The chosen operation types
            ' are kept as one string and passed to the provider as it is.
            pd.AddMultiSelectDropDownControl("OperationTypes", BusinessObjects.Resources.Resources.MatRepOperationType, New DirectoriesInner.QWOperationsDataView, False).SelectedString = If(UseParamValues, OperationTypes, String.Empty)

            ' AddBooleanControl's result is cast to CheckEdit so IsChecked can be set. Without
            ' UseParamValues the box starts unchecked, matching the parameter default.
            CType(pd.AddBooleanControl("ShowParties", Core.Resources.ShowParties), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(UseParamValues, ShowParties, False)
            pd.AddDropDownControl("CurrCode", Resources.Currency, New Core.UI.Directories.CurrencyDataView(True, False)).Code = If(UseParamValues, CurrCode, String.Empty)
            pd.AddLine()
            CType(pd.AddBooleanControl("ShowCurrencies", BusinessObjects.Resources.Resources.ShowCurrencies), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(UseParamValues, ShowCurrencies, False)

            ' The validation handler checks the period before the dialog values are accepted.
            AddHandler pd.WindowValidation, AddressOf ParametersDialogValidation

            ' If the user cancels, nothing is written, the parameters keep their previous values,
            ' and the function returns False.
            If pd.ShowDialog Then
                DateBegin = CDate(pd.Value("DateBegin"))
                DateEnd = CDate(pd.Value("DateEnd"))
                Department = CStr(pd.Value("Department"))
                EmployeeCode = CStr(pd.Value("EmployeeCode"))
                MaterialGroup = CStr(pd.Value("MaterialGroup"))
                QWCode = CStr(pd.Value("QWCode"))
                OperationTypes = CStr(pd.Value("OperationTypes"))
                ShowParties = CBool(pd.Value("ShowParties"))
                CurrCode = CStr(pd.Value("CurrCode"))
                ShowCurrencies = CBool(pd.Value("ShowCurrencies"))
                Res = True
            End If
            Return Res
        End Function

        ''' <summary>
        ''' Passes both dialog dates to Settings.ValidateWrongPeriod. The args parameter is not used
        ''' here.
        ''' </summary>
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            With dialog
                Settings.ValidateWrongPeriod(CDate(.Value("DateBegin")), CDate(.Value("DateEnd")))
            End With
        End Sub

        ''' <summary>
        ''' Copies the parameters into the provider. Employee and item codes are resolved through
        ''' the cache. A blank or whitespace-only code, or a code the cache does not know, sets the
        ''' ID to -1. For example, EmployeeCode "   " gives EmplID -1, and a known code gives that
        ''' employee's EmployeeID.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With DirectCast(DataProvider, BusinessObjects.Reports.QWOperationsJournalDataProvider)
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                .Department = Department

                If String.IsNullOrWhiteSpace(EmployeeCode) Then
                    .EmplID = -1
                Else
                    Dim EmployeesCache = Main.BOS.Cache.Employees.GetEmployeeByCode(EmployeeCode)
                    If EmployeesCache IsNot Nothing Then
                        .EmplID = EmployeesCache.EmployeeID
                    Else
                        .EmplID = -1
                    End If
                End If

                .MaterialGroup = MaterialGroup

                ' The item code is resolved the same way: blank or not found gives MTID -1,
                ' otherwise the cached material's MTID.
                If String.IsNullOrWhiteSpace(QWCode) Then
                    .MTID = -1
                Else
                    Dim MaterialCache = Main.BOS.Cache.Materials.GetMaterialByCode(QWCode)
                    If MaterialCache IsNot Nothing Then
                        .MTID = MaterialCache.MTID
                    Else
                        .MTID = -1
                    End If
                End If

                ' OperationTypes, CurrCode and both display flags go to the provider without
                ' conversion.
                .OperationTypes = OperationTypes
                .CurrCode = CurrCode
                .ShowCurrencies = ShowCurrencies
                .ShowParties = ShowParties
            End With
        End Sub

        ''' <summary>
        ''' Runs before each load and ties column visibility to the two flags. For example, with
        ''' ShowCurrencies True and ShowParties False, CurrCode and CurrCost are shown and all eight
        ''' party columns, from IncomeDate to PartyVAT, are hidden.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As UI.DataViewPanel)
            With dvp
                .ColumnVisible("CurrCode") = ShowCurrencies
                .ColumnVisible("CurrCost") = ShowCurrencies

                .ColumnVisible("IncomeDate") = ShowParties
                .ColumnVisible("PartyPartCode") = ShowParties
                .ColumnVisible("PartyPartCaption") = ShowParties
                .ColumnVisible("PartyDocNum") = ShowParties
                .ColumnVisible("DocType") = ShowParties
                .ColumnVisible("PartyCost") = ShowParties
                .ColumnVisible("PartyCostVAT") = ShowParties
                .ColumnVisible("PartyVAT") = ShowParties

                ' The default sort is Date, then DocNum, then Department. It is applied only when
                ' the panel has no sort yet, so a sort the user chose survives a reload.
                If Not .IsSorted Then
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("DocNum") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Department") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' Edit and View share ShowDoc and differ only in whether the document opens read-only.
        ''' </summary>
        Public Overrides Sub Edit()
            ShowDoc()
        End Sub

        Public Overrides Sub View()
            ShowDoc(True)
        End Sub

        ''' <summary>
        ''' Leaves without doing anything if there is no panel, no focused row, or the focused row
        ''' does not convert to a journal row. The panel's Id is passed along when the document is
        ''' opened.
        ''' </summary>
        Private Sub ShowDoc(Optional IsReadOnly As Boolean = False)
            If CurrentViewPanel Is Nothing Then Exit Sub
            With CurrentViewPanel
                If IsNothing(.FocusedRow) Then Exit Sub
                Dim dr As BusinessObjects.Reports.QWOperationsJournalRow = .FocusedRow
                If dr Is Nothing Then Exit Sub
                ' Each row opens the document in its Base without naming its type,
                ' whatever its operation type.
                ShowDocument(dr.Base, 0, IsReadOnly, False, .Id)
            End With
        End Sub

        ''' <summary>
        ''' Deletes the document behind the focused row. Only when DeleteDocument returns True does
        ''' the panel update with that row's Base, so a cancelled or failed delete leaves the grid
        ''' as it was.
        ''' </summary>
        Public Overrides Sub Delete()
            If CurrentViewPanel Is Nothing Then Exit Sub
            With CurrentViewPanel
                If IsNothing(.FocusedRow) Then Exit Sub
                Dim dr As BusinessObjects.Reports.QWOperationsJournalRow = .FocusedRow
                If dr Is Nothing Then Exit Sub
                Dim Base = dr.Base
                If DeleteDocument(Base, 0, False) Then
                    .Update(Base, True)
                End If
            End With
        End Sub

        ''' <summary>
        ''' A RowHandle of -1 means the focused row; any other value picks the row at that handle.
        ''' The result is the first item of the tuple from GetDocumentPreviewTemplate, or Nothing
        ''' when there is no row.
        ''' </summary>
        Public Overrides Function Preview(Optional RowHandle As Integer = -1, Optional Template As Core.Directories.PrintTemplate = Nothing) As Object
            Dim dr As BusinessObjects.Reports.QWOperationsJournalRow
            If RowHandle = -1 Then
                dr = CurrentViewPanel.FocusedRow
            Else
                dr = CurrentViewPanel.Row(RowHandle)
            End If
            If dr Is Nothing Then Return Nothing
            Return modDocumentWindow.GetDocumentPreviewTemplate(dr.Base).Item1
        End Function

        ''' <summary>
        ''' Opens a DocumentLogDataView for the Base of the focused row. Shows nothing when no row
        ''' is focused.
        ''' </summary>
        Public Overrides Sub DocumentHistory()
            If CurrentViewPanel Is Nothing Then Exit Sub
            With CurrentViewPanel
                Dim dr As BusinessObjects.Reports.QWOperationsJournalRow = .FocusedRow
                If dr Is Nothing Then Exit Sub
                Dim DocumentLogDataView As New UI.Reports.DocumentLogDataView(dr.Base)
                DocumentLogDataView.Show(False)
            End With
        End Sub
    End Class

    ''' <summary>
    ''' The same journal, limited to one document ISN. It adds a DocISN parameter, has its own
    ''' caption, uses a smaller refresh dialog without dates, and clears the provider's dates.
    ''' </summary>
    Public Class QWOperationsJournalByISNDataView
        Inherits QWOperationsJournalDataView

        ''' <summary>
        ''' DocISN is registered after all base parameters, with Guid.Empty as default, and is then
        ''' set to ISN. A non-blank sCaption is added to the caption. For example, sCaption "A1"
        ''' gives the journal resource text followed by " - A1".
        ''' </summary>
        Public Sub New(ISN As System.Guid, Optional sCaption As String = "")
            MyBase.New()
            AddParameter("DocISN", Core.Resources.DocumentISN, Guid.Empty)
            DocISN = ISN
            If Not String.IsNullOrWhiteSpace(sCaption) Then
                JournalCaption += " - " & sCaption
            End If
        End Sub

#Region "Parameters"

        ''' <summary>
        ''' The property is private, so the ISN can only be set through the constructor.
        ''' </summary>
        Private Property DocISN As Guid
            Get
                Return CType(Parameters("DocISN").Value, Guid)
            End Get
            Set(ByVal value As Guid)
                Parameters("DocISN").Value = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Overridden so this view's dialog and state are named differently from the period
        ''' journal.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "QWOperationsJournalByISN"
            End Get
        End Property

        ''' <summary>
        ''' The field initializer runs after MyBase.New and before the rest of the constructor body.
        ''' The caption text is therefore already in place when the constructor appends sCaption to
        ''' it.
        ''' </summary>
        Private JournalCaption As String = BusinessObjects.Resources.Resources.QWRepOperJournal
        Public Overrides Function Caption() As String
            Return JournalCaption
        End Function
        Public Overrides Function CaptionToolTip() As String
            Return JournalCaption
        End Function

        ''' <summary>
        ''' Outside refresh mode it returns True without showing a dialog, so the journal loads at
        ''' once for the given ISN. On refresh it shows only the filter and display controls. Dates,
        ''' OperationTypes, the store-values button and period validation are left out, and those
        ''' parameters keep their values.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            If IsRefreshMode = False Then Return True

            Dim Res = False
            Dim pd As New DialogWindow(Nothing) With {
                .Caption = BusinessObjects.Resources.Resources.QWRepOperJournal,
                .Name = Name,
                .HelpId = HelpID
            }

            'Параметры
            'Характеристики движений
            pd.AddDropDownControl("Department", BusinessObjects.Resources.Resources.FAWhereabouts, New Directories.FADepartmentsListDataView(True)).Code = If(UseParamValues, Department, String.Empty)
            pd.AddDropDownControl("EmployeeCode", BusinessObjects.Resources.Resources.FAPersonInCharge, New Directories.EmployeesDataView(True)).Code = If(UseParamValues, EmployeeCode, String.Empty)
            pd.AddDropDownControl("MaterialGroup", Resources.Group, New Directories.MTGroupDataView).Code = If(UseParamValues, MaterialGroup, String.Empty)
            pd.AddDropDownControl("QWCode", BusinessObjects.Resources.Resources.QuickWearing, New Directories.MaterialsDataView(False, True, False), CodeLength:=12).Code = If(UseParamValues, QWCode, String.Empty)

            'Стороны
            CType(pd.AddBooleanControl("ShowParties", Core.Resources.ShowParties), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(UseParamValues, ShowParties, False)
            pd.AddDropDownControl("CurrCode", Resources.Currency, New Core.UI.Directories.CurrencyDataView(True, False)).Code = If(UseParamValues, CurrCode, String.Empty)

            'Прочие настройки
            pd.AddLine()
            CType(pd.AddBooleanControl("ShowCurrencies", BusinessObjects.Resources.Resources.ShowCurrencies), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(UseParamValues, ShowCurrencies, False)

            ' Only the seven parameters that the dialog shows are copied back. A cancel returns
            ' False and changes nothing.
            If pd.ShowDialog Then
                Department = CStr(pd.Value("Department"))
                EmployeeCode = CStr(pd.Value("EmployeeCode"))
                MaterialGroup = CStr(pd.Value("MaterialGroup"))
                QWCode = CStr(pd.Value("QWCode"))
                ShowParties = CBool(pd.Value("ShowParties"))
                CurrCode = CStr(pd.Value("CurrCode"))
                ShowCurrencies = CBool(pd.Value("ShowCurrencies"))
                Res = True
            End If

            Return Res
        End Function

        ''' <summary>
        ''' The base method applies all shared parameters first. The dates are then set to Nothing
        ''' and DocISN is added. Calling the base method last would write the period dates back over
        ''' these cleared values.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            MyBase.ApplyParametersToDataProvider()
            With DirectCast(DataProvider, BusinessObjects.Reports.QWOperationsJournalDataProvider)
                .DateBegin = Nothing
                .DateEnd = Nothing
                .DocISN = DocISN
            End With
        End Sub

    End Class

End Namespace
