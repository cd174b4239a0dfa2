' Builds a report grid of material operations over a date period, either for the current database
' or, when a database list is given, across those databases. The constructor picks the data
' provider for the mode, registers the named report parameters with their defaults and defines
' every column. The nested dialog fills its controls from those parameters and writes the user's
' choices back through ApplyParams. ApplyParametersToDataProvider then copies them into the
' provider, and BeforeLoadData shows or hides columns to match. Row actions (open, copy, delete,
' preview, history, draft state) act on the document whose identifier sits in the row's Base
' field, and the Allow properties and context menu switch them off in the by-databases mode.
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports System.Collections.Generic

Namespace Reports

    ''' <summary>
    ''' Report view over MTOperationsJournalRow rows. Its typed properties are thin wrappers over
    ''' the Parameters collection, so the dialog, the data provider and the column logic all read
    ''' the same stored values.
    ''' </summary>
    Public Class MTOperationsJournalDataView
        Inherits DataView(Of MTOperationsJournalRow, BusinessObjectsServer)

        ''' <summary>
        ''' Read once from BOS.Params when the view is created. Later changes to the analytics count
        ''' do not add or remove the AnGroup columns of an existing view.
        ''' </summary>
        Private ParamsAnalyticsCount As Integer = BOS.Params.AnalyticsCount
        ''' <summary>
        ''' Set only in the constructor. It decides the provider type, Name, HelpID, the extra
        ''' DatabaseName column, the Allow properties, whether context functions exist and whether
        ''' material and partner codes are resolved to IDs.
        ''' </summary>
        Private _isFromDatabasesDataView As Boolean

        ''' <summary>
        ''' Passing Nothing gives the single-database journal. Any list, even an empty one, switches
        ''' the view into the by-databases mode.
        ''' </summary>
        Public Sub New(Optional ByVal listOfDatabases As List(Of Core.Directories.DatabasesRow) = Nothing)
            _isFromDatabasesDataView = (listOfDatabases IsNot Nothing)

            If _isFromDatabasesDataView Then
                DataProvider = New MTOperationsJournalByDatabasesDataProvider(BOS, listOfDatabases, False)
            Else
                DataProvider = New MTOperationsJournalDataProvider(BOS, False)
            End If

            ' These keys are the ones the typed properties below read and write, so a key renamed
            ' here must be renamed in its property as well. The two dates default to the hosting
            ' environment's working period.
            AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy")
            AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy")
            AddParameter("Storage", Core.Resources.Storage, "")
            AddParameter("MaterialGroup", Accountant.BusinessObjects.Resources.Resources.MaterialGroup, "")
            AddParameter("MaterialCode", Accountant.BusinessObjects.Resources.Resources.MaterialValue, "")
            AddParameter("AccountCode", Core.Resources.Account, "")
            AddParameter("PartnerCode", Core.Resources.Partner, "")
            AddParameter("OperationTypes", Accountant.BusinessObjects.Resources.Resources.MatRepOperationType, "")
            AddParameter("ShowParties", Core.Resources.ByDiffParties, False)

            AddParameter("CurrCode", Core.Resources.Currency, "")
            AddParameter("ShowCurrencies", Accountant.BusinessObjects.Resources.Resources.ShowCurrencies, False)
            AddParameter("ShowSalePrice", Accountant.BusinessObjects.Resources.Resources.MatRepShowPrices, False)
            AddParameter("ShowVATSumma", Accountant.BusinessObjects.Resources.Resources.ShowVATSumma, False)

            ' The three caption options default to "1". BeforeLoadData treats "1" and "2"
            ' specially: for materials, "1" shows the separate MTCode and Caption columns and "2"
            ' shows the combined MTCodeCaption column, while any other value hides all three.
            AddParameter("MTCodeCaptionOption", Accountant.BusinessObjects.Resources.Resources.ShowMTCodeCaption, "1")
            AddParameter("MTGroupCodeCaptionOption", Accountant.BusinessObjects.Resources.Resources.ShowMTGroupCodeCaption, "1")
            AddParameter("StorageCodeCaptionOption", Accountant.BusinessObjects.Resources.Resources.ShowStorageCodeCaption, "1")
            AddParameter("ShowMTAdditionalColumns", Accountant.BusinessObjects.Resources.Resources.ShowMTAdditionalColumns, False)
            ' Shared display format for the unit-price style columns (Cost, CurrCost, SalePrice,
            ' SalePriceCurr, PartyCost, PartyCostVAT). Quantity gets its own 14,4 format below.
            Dim numFormat As String = DecimalExtension.GetCurrencyFormat(18, 4)

            With Columns
                If _isFromDatabasesDataView Then
                    ' Only the by-databases view has this column. It is flagged isSystem and
                    ' BeforeLoadData never changes its visibility.
                    .Add("DatabaseName", Core.Resources.Database).isSystem = True
                End If
                .Add("Date", Core.Resources.DateWord)
                .Add("DocNum", Core.Resources.DocNumber)
                .Add("OperationCaption", Accountant.BusinessObjects.Resources.Resources.MatRepOperationType)
                .Add("InputOutput", Accountant.BusinessObjects.Resources.Resources.InputOutput)
                .Add("Storage", Core.Resources.Storage)
                .Add("StorageCaption", Core.Resources.Name)
                .Add("MTCodeCaption", String.Format("{0} - {1}", Core.Resources.Code(), Core.Resources.Name()))
                .Add("MTCode", Accountant.BusinessObjects.Resources.Resources.MaterialValue)
                .Add("Caption", Core.Resources.Name)
                .Add("UnitBrief", Accountant.BusinessObjects.Resources.Resources.QntUnit)
                .Add("MTAccCode", Core.Resources.Account)
                .Add("CorrObjectCode", Accountant.BusinessObjects.Resources.Resources.MatRepCorObject)
                .Add("CorrObjectCaption", Accountant.BusinessObjects.Resources.Resources.MatRepCorObjectName)

                ' In the by-databases mode both analytic columns are always added. Otherwise the
                ' count decides: 0 adds none, 2 adds AnGroup1 and AnGroup2, and any other non-zero
                ' value (for example 1) adds only AnGroup1.
                If _isFromDatabasesDataView OrElse ParamsAnalyticsCount <> 0 Then
                    .Add("AnGroup1", Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1Short)
                    If _isFromDatabasesDataView OrElse ParamsAnalyticsCount = 2 Then
                        .Add("AnGroup2", Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2Short)
                    End If
                End If

                ' Columns marked FooterSum get a total in the grid footer. Unit prices such as
                ' Cost and CurrCost only get a format and no total.
                .Add("Cost", Accountant.BusinessObjects.Resources.Resources.MatRepCurrentCost).Format = numFormat
                With .Add("Quantity", Core.Resources.Quantity)
                    .FooterSum = True
                    .Format = DecimalExtension.GetCurrencyFormat(14, 4)
                End With
                .Add("CostSumm", Accountant.BusinessObjects.Resources.Resources.MatRepSum).FooterSum = True
                .Add("CostVATSumm", Accountant.BusinessObjects.Resources.Resources.CostVATSumm).FooterSum = True
                .Add("CostVATPrice", Core.Resources.PriceVAT)
                .Add("CurrCode", Core.Resources.Curr)
                .Add("CurrCost", Accountant.BusinessObjects.Resources.Resources.MatRepCurrentCurrCost).Format = numFormat
                .Add("SalePrice", Core.Resources.MTTAccSalePrice).Format = numFormat
                .Add("SaleSumm", Accountant.BusinessObjects.Resources.Resources.MatRepSaleTotalSum).FooterSum = True
                .Add("SaleVATSumm", Accountant.BusinessObjects.Resources.Resources.SaleVATSumm).FooterSum = True
                .Add("SaleVATPrice", Accountant.BusinessObjects.Resources.Resources.SaleVATPrice).FooterSum = True
                .Add("SalePriceCurr", Accountant.BusinessObjects.Resources.Resources.MatRepSalePriceCur).Format = numFormat
                .Add("SaleSummCurr", Accountant.BusinessObjects.Resources.Resources.MatRepSaleTotalSumCur).FooterSum = True
                .Add("Comment", Core.Resources.Comment)
                .Add("Group", Core.Resources.Group)
                .Add("GroupCaption", Core.Resources.Name())
                .Add("Description", Core.Resources.Specification)
                .Add("CPACode", Core.Resources.ADGGAAClassification)
                .Add("BarCode", Core.Resources.BarCode)
                .Add("VAT", Core.Resources.OptionsVAT)
                .Add("FullCaption", Core.Resources.FullCaption)
                .Add("IncomeDate", Core.Resources.IncomeDateShort)
                .Add("PartyPartCode", Core.Resources.Supplier)
                .Add("PartyPartCaption", Core.Resources.Name)
                .Add("DocType", Core.Resources.DocumentType)
                .Add("PartyDocNum", Core.Resources.DocNumber)
                .Add("PartyCost", Accountant.BusinessObjects.Resources.Resources.MTIncomeCost).Format = numFormat
                .Add("PartyCostVAT", Accountant.BusinessObjects.Resources.Resources.MTIncomeCost + " " + Core.Resources.WithoutVAT).Format = numFormat
            End With
        End Sub

        ''' <summary>
        ''' Each property converts the stored parameter value implicitly to its own type, so the
        ''' dialog and the constructor must store values convertible to Date, String or Boolean as
        ''' declared here.
        ''' </summary>
        Public Property DateBegin As Date
            Get
                Return Parameters("DateBegin").Value
            End Get
            Set(value As Date)
                Parameters("DateBegin").Value = value
            End Set
        End Property

        Public Property DateEnd As Date
            Get
                Return Parameters("DateEnd").Value
            End Get
            Set(value As Date)
                Parameters("DateEnd").Value = value
            End Set
        End Property

        Public Property Storage As String
            Get
                Return Parameters("Storage").Value
            End Get
            Set(value As String)
                Parameters("Storage").Value = value
            End Set
        End Property

        Public Property MaterialGroup As String
            Get
                Return Parameters("MaterialGroup").Value
            End Get
            Set(value As String)
                Parameters("MaterialGroup").Value = value
            End Set
        End Property

        Public Property MaterialCode As String
            Get
                Return Parameters("MaterialCode").Value
            End Get
            Set(value As String)
                Parameters("MaterialCode").Value = value
            End Set
        End Property

        Public Property AccountCode As String
            Get
                Return Parameters("AccountCode").Value
            End Get
            Set(value As String)
                Parameters("AccountCode").Value = value
            End Set
        End Property

        Public Property PartnerCode As String
            Get
                Return Parameters("PartnerCode").Value
            End Get
            Set(value As String)
                Parameters("PartnerCode").Value = value
            End Set
        End Property

        Public Property OperationTypes As String
            Get
                Return Parameters("OperationTypes").Value
            End Get
            Set(value As String)
                Parameters("OperationTypes").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Drives the party columns (IncomeDate, PartyPartCode, PartyPartCaption, PartyDocNum,
        ''' DocType, PartyCost, PartyCostVAT) in BeforeLoadData and is also passed to the provider.
        ''' </summary>
        Public Property ShowParties As Boolean
            Get
                Return Parameters("ShowParties").Value
            End Get
            Set(value As Boolean)
                Parameters("ShowParties").Value = value
            End Set
        End Property

        Public Property CurrCode As String
            Get
                Return Parameters("CurrCode").Value
            End Get
            Set(value As String)
                Parameters("CurrCode").Value = value
            End Set
        End Property

        Public Property ShowCurrencies As Boolean
            Get
                Return Parameters("ShowCurrencies").Value
            End Get
            Set(value As Boolean)
                Parameters("ShowCurrencies").Value = value
            End Set
        End Property

        Public Property ShowSalePrice As Boolean
            Get
                Return Parameters("ShowSalePrice").Value
            End Get
            Set(value As Boolean)
                Parameters("ShowSalePrice").Value = value
            End Set
        End Property

        Public Property ShowVATSumma As Boolean
            Get
                Return Parameters("ShowVATSumma").Value
            End Get
            Set(value As Boolean)
                Parameters("ShowVATSumma").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Holds "1" or "2" as a string. BeforeLoadData compares it with string literals, so a
        ''' numeric value stored here would match neither.
        ''' </summary>
        Public Property MTCodeCaptionOption As String
            Get
                Return Parameters("MTCodeCaptionOption").Value
            End Get
            Set(value As String)
                Parameters("MTCodeCaptionOption").Value = value
            End Set
        End Property

        Public Property MTGroupCodeCaptionOption As String
            Get
                Return Parameters("MTGroupCodeCaptionOption").Value
            End Get
            Set(value As String)
                Parameters("MTGroupCodeCaptionOption").Value = value
            End Set
        End Property

        Public Property StorageCodeCaptionOption As String
            Get
                Return Parameters("StorageCodeCaptionOption").Value
            End Get
            Set(value As String)
                Parameters("StorageCodeCaptionOption").Value = value
            End Set
        End Property

        Public Property ShowMTAdditionalColumns As Boolean
            Get
                Return Parameters("ShowMTAdditionalColumns").Value
            End Get
            Set(value As Boolean)
                Parameters("ShowMTAdditionalColumns").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Gives the two modes distinct names. The dialog copies this value into its own Name.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                If _isFromDatabasesDataView Then
                    Return "MTOperationsJournalByDatabases"
                End If
                Return "MTOperationsJournal"
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                Return "ProductsOperations"
            End Get
        End Property

        ''' <summary>
        ''' Without a view-extension name, the caption comes from the localized MTOperationsBetween
        ''' format filled with both dates. With an extension, it is the schema caption followed by
        ''' "begin - end". Both forms use the dd/MM/yy date formatting.
        ''' </summary>
        Public Overrides Function Caption() As String
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return String.Format(Accountant.BusinessObjects.Resources.Resources.MTOperationsBetween, _
                           DateExtension.FormatDDMMYY(DateBegin), DateExtension.FormatDDMMYY(DateEnd))
            Else
                Return DataProvider.Schema.Caption + " " + DateExtension.FormatDDMMYY(DateBegin) + " - " + DateExtension.FormatDDMMYY(DateEnd)
            End If
        End Function

        ''' <summary>
        ''' The help topic is chosen per mode. The dialog reuses it through its HelpId.
        ''' </summary>
        Public Overrides ReadOnly Property HelpID As String
            Get
                If _isFromDatabasesDataView Then
                    Return "Warehouse_Reports_Operations_By_Databases"
                Else
                    Return "Warehouse_Reports_Operations"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Editing and deleting also require the base AllowOperation check. View, copy, preview and
        ''' history below depend only on the mode.
        ''' </summary>
        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return MyBase.AllowOperation AndAlso Not _isFromDatabasesDataView
            End Get
        End Property

        Public Overrides Readonly Property AllowView() As Boolean
            Get
                Return Not _isFromDatabasesDataView
            End Get
        End Property

        Public Overrides Readonly Property AllowCreateCopy() As Boolean
            Get
                Return Not _isFromDatabasesDataView
            End Get
        End Property

        Public Overrides ReadOnly Property AllowPreview() As Boolean
            Get
                Return Not _isFromDatabasesDataView
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return MyBase.AllowOperation AndAlso Not _isFromDatabasesDataView
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory() As Boolean
            Get
                Return Not _isFromDatabasesDataView
            End Get
        End Property

        ''' <summary>
        ''' Reports without a view-extension name show no loading indication. The others fall back
        ''' to the base behaviour.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication As Core.UI.LoadIndication
            Get
                If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                    Return LoadIndication.None
                End If

                Return MyBase.LoadingIndication
            End Get
        End Property

        Public Overrides Readonly Property DialogSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Parameters dialog for this view. It reads and writes the view's parameters through the
        ''' typed properties of mDataView.
        ''' </summary>
        Public Class MTOperationsShowDialog
            Inherits DataViewParametersDialogWindow

            Private mDataView As MTOperationsJournalDataView

            Public Sub New(ByVal DataView As MTOperationsJournalDataView)
                MyBase.New(DataView)

                mDataView = DataView
            End Sub

            ''' <summary>
            ''' With useParamValues set, each control starts from the view's current parameter;
            ''' otherwise it gets the defaults: hosting-environment dates, empty codes, unchecked
            ''' boxes and "1" for the caption options. The store-values button is left out in
            ''' refresh mode.
            ''' </summary>
            Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
                Caption = Accountant.BusinessObjects.Resources.Resources.MTOperationsJournal
                Name = mDataView.Name
                HelpId = mDataView.HelpID

                Dim byDateGroup = AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                If Not isRefreshMode Then
                    AddStoreValuesButton(byDateGroup)
                End If

                ' The end-date control has an empty label so that it reads as the second half of
                ' the single DatePeriod field in the same horizontal group.
                Dim dateBegin = AddDateControl(byDateGroup, "DateBegin", Core.Resources.DatePeriod, False, True, Not useParamValues)
                dateBegin.EditValue = If(useParamValues, mDataView.DateBegin, Settings.HostingEnvironment.DateBegin)
                Dim dateEnd = AddDateControl(byDateGroup, "DateEnd", "", False, True, Not useParamValues)
                dateEnd.EditValue = If(useParamValues, mDataView.DateEnd, Settings.HostingEnvironment.DateEnd)

                AddSpecialDateButton(byDateGroup, dateBegin, dateEnd)

                AddDropDownControl("Storage", Core.Resources.Storage,
                          New StoragesDataView,
                          False, False, True, True, -1).Code = If(useParamValues, mDataView.Storage, String.Empty)

                AddDropDownControl("MaterialGroup", Core.Resources.Group,
                          New MTGroupDataView("", True),
                          False, False, True, True, -1).Code = If(useParamValues, mDataView.MaterialGroup, String.Empty)

                AddDropDownControl("MaterialCode", Accountant.BusinessObjects.Resources.Resources.MaterialValue,
                          New MaterialsDataView(False, True, False),
                          False, False, Not useParamValues, True, 12).Code = If(useParamValues, mDataView.MaterialCode, String.Empty)

                ' The account list depends on BOS.Params.ShowPartIdentAccounts. When it is set,
                ' only partner-identified accounts are offered; otherwise every account except
                ' those is offered.
                AddDropDownControl("AccountCode", Core.Resources.Account,
                          New Directories.ChartOfAccountsListDataView(True,
                                 Nothing, IIf(BOS.Params.ShowPartIdentAccounts,
                                       ChartOfAccountsPartnerIdentType.PartnerIdent,
                                       ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True),
                          False, False, Not useParamValues, True, -1).Code = If(useParamValues, mDataView.AccountCode, String.Empty)

                AddDropDownControl("PartnerCode", Core.Resources.Partner,
                          New PartnersDataView(ShowPartnersModeType.CodeCaption, True),
                          False, False, True, True, -1).Code = If(useParamValues, mDataView.PartnerCode, String.Empty)

                ' Operation types are multi-select and travel as one string through
                ' SelectedString. That same string is stored in the OperationTypes parameter and
                ' handed to the provider unchanged.
                AddMultiSelectDropDownControl("OperationTypes", Accountant.BusinessObjects.Resources.Resources.MatRepOperationType,
                          New MTOperationsDataView(False),
                          False, True).SelectedString = If(useParamValues, mDataView.OperationTypes, String.Empty)

                AddBooleanControl("ShowParties", Core.Resources.ShowParties, True).IsChecked = If(useParamValues, mDataView.ShowParties, False)
                AddDropDownControl("CurrCode", Core.Resources.Currency,
                          New QuataVik.Core.UI.Directories.CurrencyDataView(True, False, ""),
                          False, False, True, True, -1).Code = If(useParamValues, mDataView.CurrCode, String.Empty)
                AddLine()
                AddBooleanControl("ShowCurrencies", Accountant.BusinessObjects.Resources.Resources.ShowCurrencies, True).IsChecked = If(useParamValues, mDataView.ShowCurrencies, False)
                AddBooleanControl("ShowSalePrice", Accountant.BusinessObjects.Resources.Resources.MatRepShowPrices, True).IsChecked = If(useParamValues, mDataView.ShowSalePrice, False)
                AddBooleanControl("ShowVATSumma", Accountant.BusinessObjects.Resources.Resources.ShowVATSumma, True).IsChecked = If(useParamValues, mDataView.ShowVATSumma, False)

                ' The additional section opens expanded only when the dialog is filled from
                ' parameter values and ShowMTAdditionalColumns is already on. In every other case
                ' it starts collapsed.
                Dim additionalGroup = AddVerticalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Core.Resources.Additional)
                additionalGroup.Orientation = Orientation.Vertical
                additionalGroup.HorizontalAlignment = HorizontalAlignment.Left
                additionalGroup.Width = 650
                additionalGroup.IsCollapsible = True
                additionalGroup.IsCollapsed = Not (useParamValues AndAlso mDataView.ShowMTAdditionalColumns)

                ' These three control keys (MTCodeCaption, MTGroupCodeCaption, StorageCodeCaption)
                ' differ from the parameter names ending in Option. ApplyParams maps one onto the
                ' other, so both places must change together.
                AddDropDownControl(additionalGroup, "MTCodeCaption", Accountant.BusinessObjects.Resources.Resources.ShowMTCodeCaption,
                           New MTCodeAndCaptionReviewOptionDataView, True, False, True, True, -1).Code = If(useParamValues, mDataView.MTCodeCaptionOption, "1")
                AddDropDownControl(additionalGroup, "MTGroupCodeCaption", Accountant.BusinessObjects.Resources.Resources.ShowMTGroupCodeCaption,
                           New CodeAndCaptionReviewOptionDataView, True, False, True, True, -1).Code = If(useParamValues, mDataView.MTGroupCodeCaptionOption, "1")
                AddDropDownControl(additionalGroup, "StorageCodeCaption", Accountant.BusinessObjects.Resources.Resources.ShowStorageCodeCaption,
                           New CodeAndCaptionReviewOptionDataView, True, False, True, True, -1).Code = If(useParamValues, mDataView.StorageCodeCaptionOption, "1")
                AddBooleanControl(additionalGroup, "ShowMTAdditionalColumns", Accountant.BusinessObjects.Resources.Resources.ShowMTAdditionalColumns, True, False).IsChecked = If(useParamValues, mDataView.ShowMTAdditionalColumns, False)
            End Sub

            ''' <summary>
            ''' Runs the base handling first, then copies each control value into the view by
            ''' control key. The keys must match the names given to the controls in Prepare.
            ''' </summary>
            Public Overrides Sub ApplyParams(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
                MyBase.ApplyParams(useParamValues, isRefreshMode)

                With mDataView
                    .DateBegin = Value("DateBegin")
                    .DateEnd = Value("DateEnd")
                    .Storage = Value("Storage")
                    .MaterialGroup = Value("MaterialGroup")
                    .MaterialCode = Value("MaterialCode")
                    .AccountCode = Value("AccountCode")
                    .PartnerCode = Value("PartnerCode")
                    .OperationTypes = Value("OperationTypes")
                    .ShowParties = Value("ShowParties")
                    .CurrCode = Value("CurrCode")
                    .ShowCurrencies = Value("ShowCurrencies")
                    .ShowSalePrice = Value("ShowSalePrice")
                    .ShowVATSumma = Value("ShowVATSumma")

                    .MTCodeCaptionOption = Value("MTCodeCaption")
                    .MTGroupCodeCaptionOption = Value("MTGroupCodeCaption")
                    .StorageCodeCaptionOption = Value("StorageCodeCaption")
                    .ShowMTAdditionalColumns = Value("ShowMTAdditionalColumns")
                End With
            End Sub

            ''' <summary>
            ''' Validation handler for the dialog window that passes the chosen begin and end dates
            ''' to Settings.ValidateWrongPeriod.
            ''' </summary>
            Private Sub ParametersDialogValidation(ByVal dialog As Core.UI.DialogWindow, ByVal args As Core.UI.DialogWindowValidationArgs) Handles MyBase.WindowValidation
                With dialog
                    Settings.ValidateWrongPeriod(.Value("DateBegin"), .Value("DateEnd"), True)
                End With
            End Sub
        End Class

        ''' <summary>
        ''' A fresh dialog is built on every call, so its controls always reflect the view's state
        ''' at that moment.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Return New MTOperationsShowDialog(Me).ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Context functions exist only in the single-database mode and only while a row is
        ''' focused. Group delete further needs delete permission, a multi-selection and an
        ''' administrator. Setting draft state is offered for a single row, or for a selection when
        ''' BOS.Params.DraftSelected allows it.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Not Main.CurrentViewPanel Is Nothing AndAlso Not _isFromDatabasesDataView Then
                With Main.CurrentViewPanel
                    If .FocusedRow() IsNot Nothing Then
                        If AllowDelete AndAlso
                           Main.CurrentViewPanel.GetSelectedAny AndAlso BOS.IsAdmin Then
                            .AddContextFunction("ContextFunctions", "GroupDelete", Core.Resources.DeleteSelected, AddressOf DeleteSelectedDocs, "groupDelete_16.png")
                        End If

                        If Not .GetSelectedAny OrElse BOS.Params.DraftSelected Then
                            .AddContextFunction("ContextFunctions", "SetDocDraftState", Core.Resources.SetDocDraft, AddressOf SetDocDraftState)
                        End If
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Deletes every document behind the selected rows without a confirmation per document. The
        ''' user is asked once, and only when a selection exists; answering No ends the routine.
        ''' </summary>
        Private Sub DeleteSelectedDocs()
            If Not Main.CurrentViewPanel Is Nothing Then
                Dim doc As Document
                Dim Docs = New List(Of Document)
                Dim DocISNs = New List(Of Guid)

                If Main.CurrentViewPanel.GetSelectedAny AndAlso
                    Core.UI.MessageBox.Show(Core.Resources.ConfirmSelectedDocsDelete, CommonConst.ProgramName,
                            MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then

                    Exit Sub
                End If

                ' Several journal rows can point to the same document through Base, so each
                ' identifier is loaded once. A document that cannot be loaded throws before
                ' anything is deleted.
                For Each OpRow In Main.CurrentViewPanel.GetSelectedRows(Of MTOperationsJournalRow)()
                    If Not DocISNs.Contains(OpRow.Base) Then
                        DocISNs.Add(OpRow.Base)
                        doc = BOS.CS.LoadDocument(OpRow.Base)

                        If doc IsNot Nothing Then
                            Docs.Add(doc)
                        Else
                            Throw New Core.ASException(Core.Resources.UnnecessaryMakeThisOperation)
                        End If
                    End If
                Next

                ' With more than one document, the newest date is deleted first, and within a date
                ' the highest order number comes first.
                If Docs.Count <> 1 Then
                    Dim SortedDocs = New List(Of Document)
                    SortedDocs.AddRange(Docs.OrderByDescending(Function(row) row.DocDate).ThenByDescending(Function(row) row.DocOrderNum))
                    Docs = SortedDocs
                End If

                ' The wait cursor covers the whole loop. Each deleted document's row is refreshed
                ' in the panel by its identifier.
                Mouse.OverrideCursor = Cursors.Wait
                For Each d In Docs
                    DeleteDocumentWithOutConfirm(d)
                    Main.CurrentViewPanel.Update(d.DocISN())
                Next
                Mouse.OverrideCursor = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Stores documents again as drafts. With a selection, the user confirms once and documents
        ''' that are missing or do not allow draft storage are skipped silently. With a single
        ''' focused row, such a document throws instead and the confirmation names the document.
        ''' </summary>
        Private Sub SetDocDraftState()
            If Not Main.CurrentViewPanel Is Nothing Then
                Dim doc As Document
                Dim Docs = New List(Of Document)
                Dim DocISNs = New List(Of Guid)

                If Main.CurrentViewPanel.GetSelectedAny Then
                    If Core.UI.MessageBox.Show(Core.Resources.ConfSelDocDraft, CommonConst.ProgramName,
                            MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                        Exit Sub
                    End If

                    For Each OpRow In Main.CurrentViewPanel.GetSelectedRows(Of MTOperationsJournalRow)()
                        If Not DocISNs.Contains(OpRow.Base) Then
                            DocISNs.Add(OpRow.Base)
                            doc = BOS.CS.LoadDocument(OpRow.Base)
                            If doc IsNot Nothing AndAlso doc.AllowStoreAsDraft Then
                                Docs.Add(doc)
                            End If
                        End If
                    Next
                Else
                    Dim dataRow As MTOperationsJournalRow = Main.CurrentViewPanel.FocusedRow()
                    If Not dataRow Is Nothing Then
                        With dataRow
                            doc = BOS.CS.LoadDocument(.Base)

                            If doc IsNot Nothing AndAlso doc.AllowStoreAsDraft Then
                                If Core.UI.MessageBox.Show(String.Format(Core.Resources.ConfDocDraft, doc.Decode(True)), CommonConst.ProgramName,
                                           MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                                    Exit Sub
                                End If

                                Docs.Add(doc)
                            Else
                                Throw New Core.ASException(Core.Resources.UnnecessaryMakeThisOperation)
                            End If
                        End With
                    End If
                End If

                ' Ending up with no document is an error, which covers the case where every
                ' selected document was skipped. Several documents are processed newest first, as
                ' in DeleteSelectedDocs.
                If Docs.Count = 0 Then
                    Throw New Core.ASException(Core.Resources.OperationNotWritten)
                ElseIf Docs.Count <> 1 Then
                    Dim SortedDocs = New List(Of Document)
                    SortedDocs.AddRange(Docs.OrderByDescending(Function(row) row.DocDate).ThenByDescending(Function(row) row.DocOrderNum))
                    Docs = SortedDocs
                End If

                ' Each document is reloaded and stored in its own transaction. Documents committed
                ' earlier in the loop stay committed even if a later one fails.
                For Each DocHeader In Docs
                    Dim storedDoc As Document = BOS.CS.LoadDocument(DocHeader.ISN)
                    BOS.BeginTrans()
                    ' An EntryState of 2 or 3 turns on RegenerateEntries for the store below. For
                    ' any other state, existing stored entries are carried over instead.
                    Dim EntryStateAssigned As Boolean = CShort(storedDoc.EntryState).Inlist(2, 3)
                    ' The stored entries are cloned against DocHeader and the entry list is
                    ' rebuilt from those clones. This keeps the current entries on the draft
                    ' rather than regenerating them.
                    If Not EntryStateAssigned AndAlso storedDoc.GetStoredEntriesList.Count <> 0 Then
                        Dim entriesToClone As New List(Of Accountant.BusinessObjects.EntriesEngine.EntriesRow)
                        For Each Entry As Accountant.BusinessObjects.EntriesEngine.EntriesRow In storedDoc.GetStoredEntriesList
                            entriesToClone.Add(Entry.Clone(DocHeader))
                        Next

                        storedDoc.SetNewEntryList()
                        For Each Entry As Accountant.BusinessObjects.EntriesEngine.EntriesRow In entriesToClone
                            storedDoc.AddNewEntry(Entry)
                        Next
                    End If

                    ' A deleted document that does not allow regenerating system entries on draft
                    ' storage never regenerates, whatever its entry state.
                    If Not storedDoc.AllowRegenerateSystemEntriesWhenStoreAsDraft AndAlso storedDoc.IsDeleted Then
                        If EntryStateAssigned Then EntryStateAssigned = False
                    End If
                    ' Stored as a draft and flagged as unchanged. Regeneration follows the flag
                    ' computed above.
                    storedDoc.Store(New StoreRequest With {.MakeDraft = True,
                               .RegenerateEntries = EntryStateAssigned,
                               .IsDataChanged = False})
                    BOS.CommitTrans()
                Next

                ' Panel rows are refreshed only after every document has been committed.
                For Each doc In Docs
                    Main.CurrentViewPanel.Update(doc.ISN)
                Next
            End If
        End Sub

        ''' <summary>
        ''' The by-databases provider is also read through this MTOperationsJournalDataProvider
        ''' variable, so it has to be assignable to that type. Only the material and partner codes
        ''' are handled differently between the modes.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            Dim dp As MTOperationsJournalDataProvider = DataProvider

            With dp
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                .Storage = Storage
                .MaterialGroup = MaterialGroup
                ' In the single-database mode, codes are turned into cache IDs. A blank code gives
                ' -1, and so does a code missing from the cache. For example, MaterialCode "ABC"
                ' not found sets MTID to -1, the same value as leaving the field empty.
                If Not _isFromDatabasesDataView Then
                    If String.IsNullOrWhiteSpace(MaterialCode) Then
                        .MTID = -1
                    Else
                        Dim materialRow As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow = _
                                BOS.Cache.Materials.GetMaterialByCode(MaterialCode, True)

                        If materialRow IsNot Nothing Then
                            .MTID = materialRow.MTID
                        Else
                            .MTID = -1
                        End If
                    End If

                    If String.IsNullOrWhiteSpace(PartnerCode) Then
                        .PartnerID = -1
                    Else
                        Dim partnerRow As QuataVik.Accountant.BusinessObjects.Directories.PartnersCacheRow = _
                                BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)
                        If partnerRow IsNot Nothing Then
                            .PartnerID = partnerRow.PartID
                        Else
                            .PartnerID = -1
                        End If
                    End If
                End If
                .AccountCode = AccountCode
                .OperationTypes = OperationTypes
                .CurrCode = CurrCode
                .ShowCurrencies = ShowCurrencies
                .ShowSalePrice = ShowSalePrice
                .ShowVATSumma = ShowVATSumma
                .ShowParties = ShowParties
                .MTCodeCaptionOption = MTCodeCaptionOption
                .MTGroupCodeCaptionOption = MTGroupCodeCaptionOption
                .StorageCodeCaptionOption = StorageCodeCaptionOption
                .ShowMTAdditionalColumns = ShowMTAdditionalColumns
            End With

            ' The by-databases provider receives the raw material and partner codes instead of
            ' IDs; its MTID and PartnerID are not set here.
            If _isFromDatabasesDataView Then
                Dim dpByDatabase As MTOperationsJournalByDatabasesDataProvider = DataProvider
                dpByDatabase.MaterialCode = MaterialCode
                dpByDatabase.PartnerCode = PartnerCode
            End If
        End Sub

        ''' <summary>
        ''' Sets column visibility from the current parameters before each load. For example,
        ''' ShowSalePrice on with ShowCurrencies and ShowVATSumma off shows SalePrice and SaleSumm
        ''' but hides the sale VAT and sale currency columns.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As Core.UI.DataViewPanel)
            MyBase.BeforeLoadData(dvp)

            With dvp
                .ColumnVisible("MTCodeCaption") = MTCodeCaptionOption = "2"
                .ColumnVisible("MTCode") = MTCodeCaptionOption = "1"
                .ColumnVisible("Caption") = MTCodeCaptionOption = "1"
                .ColumnVisible("CostVATSumm") = ShowVATSumma
                .ColumnVisible("CostVATPrice") = ShowVATSumma
                .ColumnVisible("CurrCode") = ShowCurrencies
                .ColumnVisible("CurrCost") = ShowCurrencies
                .ColumnVisible("SalePrice") = ShowSalePrice
                .ColumnVisible("SaleSumm") = ShowSalePrice
                .ColumnVisible("SaleVATSumm") = ShowSalePrice AndAlso ShowVATSumma
                .ColumnVisible("SaleVATPrice") = ShowSalePrice AndAlso ShowVATSumma
                .ColumnVisible("SalePriceCurr") = ShowSalePrice AndAlso ShowCurrencies
                .ColumnVisible("SaleSummCurr") = ShowSalePrice AndAlso ShowCurrencies
                .ColumnVisible("IncomeDate") = ShowParties
                .ColumnVisible("PartyPartCode") = ShowParties
                .ColumnVisible("PartyPartCaption") = ShowParties
                .ColumnVisible("PartyDocNum") = ShowParties
                .ColumnVisible("DocType") = ShowParties
                .ColumnVisible("PartyCost") = ShowParties
                .ColumnVisible("PartyCostVAT") = ShowParties
                ' The code-only Group and Storage columns are never hidden here. Only their
                ' caption columns follow option "2".
                .ColumnVisible("GroupCaption") = MTGroupCodeCaptionOption = "2"
                .ColumnVisible("StorageCaption") = StorageCodeCaptionOption = "2"
                .ColumnVisible("CPACode") = ShowMTAdditionalColumns
                .ColumnVisible("BarCode") = ShowMTAdditionalColumns
                .ColumnVisible("VAT") = ShowMTAdditionalColumns
                .ColumnVisible("FullCaption") = ShowMTAdditionalColumns
                ' The default order (date, then document number, then storage, all ascending) is
                ' applied only when the user has not sorted the grid already.
                If Not .IsSorted Then
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("DocNum") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Storage") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' Edit, View and CreateCopy all go through ShowDoc. Only the read-only and copy flags
        ''' differ between them.
        ''' </summary>
        Public Overrides Sub Edit()
            ShowDoc()
        End Sub

        Public Overrides Sub View()
            ShowDoc(True)
        End Sub

        Public Overrides Sub CreateCopy()
            ShowDoc(False, True)
        End Sub

        ''' <summary>
        ''' Opens the document referenced by the focused row's Base and passes the panel Id along.
        ''' Nothing happens without a panel or a focused row.
        ''' </summary>
        Private Sub ShowDoc(Optional ByVal IsReadOnly As Boolean = False, Optional forCreateCopy As Boolean = False)
            If Not Main.CurrentViewPanel Is Nothing Then
                With Main.CurrentViewPanel
                    If Not IsNothing(.FocusedRow()) Then
                        Dim dataRow As MTOperationsJournalRow = .FocusedRow()

                        If dataRow IsNot Nothing Then
                            ShowDocument(dataRow.Base, , IsReadOnly, forCreateCopy, .Id)
                        End If
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Deletes the focused row's document through DeleteDocument. The panel row is refreshed
        ''' only when that call reports success.
        ''' </summary>
        Public Overrides Sub Delete()
            If Not Main.CurrentViewPanel Is Nothing Then
                With Main.CurrentViewPanel
                    If Not IsNothing(.FocusedRow()) Then
                        Dim dataRow As MTOperationsJournalRow = .FocusedRow()

                        If dataRow IsNot Nothing Then
                            Dim DocISN = dataRow.Base
                            If DeleteDocument(DocISN) Then
                                .Update(DocISN)
                            End If
                        End If
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' A RowHandle of -1 means the focused row; any other value selects that row by handle.
        ''' Only the first item of the preview tuple is returned, and Nothing is returned when there
        ''' is no panel or row.
        ''' </summary>
        Public Overrides Function Preview(Optional ByVal RowHandle As Integer = -1, _
                                   Optional ByVal Template As Core.Directories.PrintTemplate = Nothing) As Object
            If Main.CurrentViewPanel Is Nothing Then Return Nothing

            Dim dataRow As MTOperationsJournalRow = If(RowHandle = -1, Main.CurrentViewPanel.FocusedRow, Main.CurrentViewPanel.Row(RowHandle))

            If dataRow IsNot Nothing Then
                Return GetDocumentPreviewTemplate(dataRow.Base).Item1
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Opens the log view of the focused row's document, identified by Base.
        ''' </summary>
        Public Overrides Sub DocumentHistory()
            If Not Main.CurrentViewPanel Is Nothing Then
                Dim dataRow As MTOperationsJournalRow = Main.CurrentViewPanel.FocusedRow()

                If Not dataRow Is Nothing Then
                    Dim dv = New Core.UI.Reports.DocumentLogDataView(dataRow.Base)
                    dv.Show(False, True)
                End If
            End If
        End Sub

    End Class

End Namespace
