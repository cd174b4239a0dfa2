' Edits one income document from a supplier, with item rows and accounting entries, in one of two
' modes fixed at construction: MTIncome, with storage, discounts and optional extension fields, or
' QWIncome, with department, responsible person and expense-account defaults. ConstructUI builds
' every control once. OnNew, OnEdit and OnView fill the controls through LoadDataToControls and
' set their read-only state. FillDocument copies the values back before storing, and AfterStore
' then advances the suggested number. Grid rows live in MTIncomesList; grid and header handlers
' recompute their price, discount, sum and VAT total and keep DocParams current for the entries
' control.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class MTIncomeWindow
    Inherits EntriesDocumentWindow

    ''' <summary>
    ''' A given window uses only one of these two fields. IsMTIncomeDoc, fixed in the constructor,
    ''' decides which one, and QWMTIncomeDoc reads and writes the chosen field for code that does
    ''' not care about the mode.
    ''' </summary>
    Private mMTIncome As MTIncome
    Private mQWIncome As QWIncome

    ''' <summary>
    ''' Set once in New and tested throughout. True builds storage, discount, machine, ETL and
    ''' extension controls. False builds department and responsible-person controls and makes row
    ''' accounts default to ExpSyntAccQW.
    ''' </summary>
    Private IsMTIncomeDoc As Boolean

    ''' <summary>
    ''' Expense account taken from the selected department's ExpAcc. It becomes the SyntAcc of new
    ''' or code-changed rows in QW mode and is passed to the row dialogs. It stays Nothing until a
    ''' department with a cache row is chosen.
    ''' </summary>
    Private ExpSyntAccQW As String

    ''' <summary>
    ''' The Handles clauses below bind to whatever control instance is assigned to these WithEvents
    ''' fields. A handler whose control is never created in the current mode therefore never runs.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents B_OverHeads As Button
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_Storage As DropDownControl
    Private WithEvents DD_Department As DropDownControl
    Private DD_ResponsePersonCode As DropDownControl
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents DD_CurrExChngRate As ExchangeRateControl
    Private WithEvents DD_PartnerCode As DropDownControl
    Private TE_PartnerName As TextEditExt
    Private DD_PartnerSyntAcc As DropDownControl
    Private DD_PrePaymentSyntAcc As DropDownControl

    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl

    Private TE_InvoiceNumber As TextEditExt
    Private DC_InvoiceDate As DateEditControl

    Private CB_Comment As ComboBoxEditExt

    Private WithEvents DD_MTIncomeType As DropDownControl
    Private WithEvents DD_VATType As DropDownControl
    Private CEC_IncludeVATInCost As CheckEditExt

    Private WithEvents MTIncomeGrid As DocumentGridControl
    Private WithEvents MTIncomeTableView As TableView

    ''' <summary>
    ''' Backing list for the grid. It holds the document's own row objects, copied in by
    ''' LoadDataToControls and copied back into MTList by FillDocument, so row edits and row order
    ''' live here until saving.
    ''' </summary>
    Private MTIncomesList As BindingList(Of MTIncome.MTIncomeSpecificationRow)

    ''' <summary>
    ''' InitialCostCol and DiscountCol are created only for MT documents. Code that touches them
    ''' runs only on MT paths or behind DiscountExists, which can become True only in MT mode.
    ''' </summary>
    Private MTCodeCol, QuantityCol, InitialCostCol, DiscountCol, CostCol, SummaCol, SynAccColumn As DocumentGridColumn

    Private WithEvents CE_DiscountPercent As PopupCalcEditExt
    Private WithEvents CE_SummVAT As PopupCalcEditExt
    Private TE_Trust As TextEditExt
    Private CB_Mediator As ComboBoxEditExt

    Private TE_Machine As TextEditExt
    Private TE_Chief As TextEditExt
    Private CB_Allower As ComboBoxEditExt
    Private TE_Response As TextEditExt

    Private DD_ETLState As DropDownControl

    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonOperJournal As BarButtonItem
    Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

    Private WithEvents GLE_Entries As EntriesControl

    ''' <summary>
    ''' Pattern parameters shared with GLE_Entries. The date, currency, rate and analytic handlers
    ''' keep its fields in step with the header, so generated entries use the values currently
    ''' shown.
    ''' </summary>
    Private DocParams As PatternParams
    ''' <summary>
    ''' Next RowID to hand out. It is loaded from the document and incremented for each added or
    ''' duplicated row, or by a dialog's AddedRows count. FillDocument writes it back to MaxRowId.
    ''' </summary>
    Private maxRowId As Integer
    ''' <summary>
    ''' True while controls are being filled from the document. DD_CurrCodeValueChanged then
    ''' swallows exchange-rate lookup errors instead of reporting them.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False

    Private _IsCreateFromReceivedTaxInvoiceDoc As Boolean = False
    ''' <summary>
    ''' Set by the caller when the document is created from a received tax invoice. AfterStore then
    ''' refreshes the data view panel by the document's BaseISN when one is set.
    ''' </summary>
    Public Property IsCreateFromReceivedTaxInvoiceDoc As Boolean
        Get
            Return _IsCreateFromReceivedTaxInvoiceDoc
        End Get
        Set(value As Boolean)
            _IsCreateFromReceivedTaxInvoiceDoc = value
        End Set
    End Property
    ''' <summary>
    ''' Read once when the window is created. It decides whether the ETL state dropdown exists and
    ''' whether it is loaded and saved.
    ''' </summary>
    Private DBParticipateInETL As Boolean = Main.BOS.Params.DBParticipateInETL

    ''' <summary>
    ''' Assigned only in New and only for MT documents, so it stays False in QW mode.
    ''' </summary>
    Private ReadOnly ParamAllowDiscountInPurchase As Boolean = False
    ''' <summary>
    ''' Controls whether the discount percent editor and the InitialCost and Discount columns are
    ''' shown. It is True when the parameter allows discounts or when any loaded row has a non-zero
    ''' discount.
    ''' </summary>
    Private DiscountExists As Boolean = False

    ''' <summary>
    ''' Setting either typed property also sets the base class's Doc, so base save and reload logic
    ''' works on the same object as this window.
    ''' </summary>
    Private Property MTIncomeDoc As MTIncome
        Get
            Return mMTIncome
        End Get
        Set(value As MTIncome)
            mMTIncome = value
            Doc = value
        End Set
    End Property

    Private Property QWIncomeDoc As QWIncome
        Get
            Return mQWIncome
        End Get
        Set(value As QWIncome)
            mQWIncome = value
            Doc = value
        End Set
    End Property

    ''' <summary>
    ''' Mode-independent view of the current document. Code that needs only Document members such as
    ''' StoredInDb, DocDate, ISN or the entries uses it.
    ''' </summary>
    Public Property QWMTIncomeDoc As Document
        Get
            If IsMTIncomeDoc Then
                Return MTIncomeDoc
            End If
            Return QWIncomeDoc
        End Get
        Set(value As Document)
            If IsMTIncomeDoc Then
                mMTIncome = value
            Else
                mQWIncome = value
            End If
            Doc = value
        End Set
    End Property

    ''' <summary>
    ''' IsMTIncome defaults to True. The discount permission is read only in MT mode.
    ''' </summary>
    Public Sub New(Optional IsMTIncome As Boolean = True)
        IsMTIncomeDoc = IsMTIncome

        If IsMTIncome Then
            ParamAllowDiscountInPurchase = Main.BOS.Params.AllowDiscountInPurchase
        End If
    End Sub

    ''' <summary>
    ''' Assigning through the typed properties keeps Doc in step with the reloaded object.
    ''' </summary>
    Protected Overrides Sub ReLoadDocument(ReLoadedDoc As PersistableObject)
        If IsMTIncomeDoc Then
            MTIncomeDoc = CType(ReLoadedDoc, MTIncome)
        Else
            QWIncomeDoc = CType(ReLoadedDoc, QWIncome)
        End If
    End Sub
    Protected Overrides ReadOnly Property Caption As String
        Get
            If Not IsMTIncomeDoc Then
                Return BusinessObjects.Resources.Resources.DOcQWIncome
            End If
            Return Core.Resources.DocMTIncome
        End Get
    End Property

    ''' <summary>
    ''' The help topic key is chosen by mode.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            If Not IsMTIncomeDoc Then
                Return "ShortLifeItems_Documents_Income"
            End If
            Return "Warehouse_Documents_Income"
        End Get
    End Property

    ''' <summary>
    ''' Builds every control once; later modes change only values and read-only state. Any control
    ''' created conditionally here (storage or department, analytics, discount, machine, ETL) must
    ''' be guarded by the same condition wherever it is used.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' A new, unsaved document has no journal entries and nothing to jump to. AfterStore
        ' enables both buttons after the first save.
        If Not QWMTIncomeDoc.StoredInDb Then
            BarButtonOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        ' Leaf-account view shared by the partner and prepayment account dropdowns. For MT
        ' documents the variable is replaced before the grid's account column is built, and the
        ' dropdowns keep this first view.
        Dim SyntAccDV As Directories.ChartOfAccountsListDataView =
            New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf)

        Dim Layout As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal)

        DC_Date = AddDateControl(Layout, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)

        ' The magic button fills in the next suggested number through BE_DocNum_MagicClick.
        BE_DocNum = AddButtonEditControl(Layout, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        If IsMTIncomeDoc Then
            DD_Storage = AddDropDownControl(Nothing, Core.Resources.Storage, True,
                                            New Directories.StoragesDataView(), False)
            ' The cost calculation button is added only with permission. Without it, B_OverHeads
            ' stays Nothing and its Click handler never runs.
            If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTCostCalculation) Then
                B_OverHeads = AddButton(Layout, String.Empty, BusinessObjects.Resources.Resources.MTCostCalculation)
            End If
        Else
            DD_Department = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAWhereabouts, True,
                                               New Directories.FADepartmentsListDataView(True), False)
            DD_ResponsePersonCode = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAPersonInCharge, True,
                                                       New Directories.EmployeesDataView(True, , True), False)
        End If

        ' Extension controls exist only in MT mode. The matching calls in OnNew, OnView,
        ' LoadDataToControls and FillDocument are guarded the same way.
        If IsMTIncomeDoc Then ConstructExtensionUI(MTIncomeDoc.ExtensionDefinition)

        Dim DocTab As DXTabControl = AddTabControl()

        Dim Tab_General As LayoutGroup = AddTabedGroup(DocTab, Core.Resources.General, "Tab_General")

        DD_CurrCode = AddDropDownControl(Tab_General, Core.Resources.Curr, True,
                                         New QuataVik.Core.UI.Directories.CurrencyDataView(True), False)
        DD_CurrExChngRate = AddExchangeRateControl(Tab_General, Core.Resources.ExchangeRate, True, HorizontalAlignment.Left)

        DD_PartnerCode = AddDropDownControl(Tab_General, Core.Resources.Supplier, False,
                                            New Directories.PartnersDataView(Directories.ShowPartnersModeType.CodeCaption),
                                            True, HorizontalAlignment.Left)
        DD_PartnerCode.ShowComment = False
        TE_PartnerName = AddStringControl(Tab_General, Core.Resources.Name, False, 50, HorizontalAlignment.Stretch)
        DD_PartnerSyntAcc = AddDropDownControl(Tab_General, BusinessObjects.Resources.Resources.MatakararAccount, False, SyntAccDV, False)
        DD_PrePaymentSyntAcc = AddDropDownControl(Tab_General, BusinessObjects.Resources.Resources.GivedPrePayment, False, SyntAccDV, False)

        ' Group 1 is created for any non-zero analytics count and group 2 only for a count of 2.
        ' Every later access repeats these two checks, because the controls are Nothing otherwise.
        If QWMTIncomeDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(Tab_General, BusinessObjects.Resources.Resources.AnalyticGroup1, False,
                                                   New Directories.AnalyticGroup1ListDataView("", , True), False,
                                                   HorizontalAlignment.Left)

            If QWMTIncomeDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(Tab_General, BusinessObjects.Resources.Resources.AnalyticGroup2, False,
                                                       New Directories.AnalyticGroup2ListDataView("", , True), False,
                                                       HorizontalAlignment.Left)
            End If
        End If

        Dim InvoiceGroup As LayoutGroup = AddLayoutGroup(Tab_General, LayoutGroupView.Group, Orientation.Horizontal)

        TE_InvoiceNumber = AddStringControl(InvoiceGroup, BusinessObjects.Resources.Resources.InvoiceNumber, False, 20, HorizontalAlignment.Left)
        DC_InvoiceDate = AddDateControl(InvoiceGroup, Core.Resources.DateShort, False, False, HorizontalAlignment.Left)

        ' Captions from the STDCOMM code cache, reused as suggestions for the comment, mediator
        ' and allower combo boxes.
        Dim CommentItems As IEnumerable(Of String) =
            Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList().Select(
                Function(row As CodeCaptionPairsRow)
                    Return row.Caption
                End Function)

        CB_Comment = AddComboBoxControl(Tab_General, Core.Resources.Comment, 255, False, CommentItems)

        Dim Tab_DocList As LayoutGroup = AddTabedGroup(DocTab, If(IsMTIncomeDoc, BusinessObjects.Resources.Resources.MTLIST, BusinessObjects.Resources.Resources.QWLIST),
                                                       If(IsMTIncomeDoc, "Tab_Materials_list",
                                                          "Tab_Short_life_items_list"))
        ' The same data view type serves both modes; the enum argument selects the MT or the QW
        ' income types.
        Dim MatIncomeTypesDataView As New DirectoriesInner.MTIncomeTypesDataView(
            If(IsMTIncomeDoc, ReceivedTypeCaption.MTIncomeType, ReceivedTypeCaption.QWInputType))

        Dim TypeGroup As LayoutGroup = AddLayoutGroup(Tab_DocList, LayoutGroupView.Group, Orientation.Horizontal)

        Dim TypeSubGroup As LayoutGroup = AddLayoutGroup(TypeGroup, LayoutGroupView.Group, Orientation.Vertical)

        DD_MTIncomeType = AddDropDownControl(TypeSubGroup, If(IsMTIncomeDoc, BusinessObjects.Resources.Resources.MTIncomeType, BusinessObjects.Resources.Resources.QWInputType), True,
                                             MatIncomeTypesDataView, False)

        DD_VATType = AddDropDownControl(TypeSubGroup, Core.Resources.AAH, True, New DirectoriesInner.VATTypesDataView(), False)

        ' The discount percent editor exists only in MT mode. ConfigureDiscountFieldsAndColumns
        ' later hides its layout item when discounts are off.
        If IsMTIncomeDoc Then
            Dim DiscountGroup As LayoutGroup = AddLayoutGroup(TypeGroup, LayoutGroupView.Group, Orientation.Vertical)
            CE_DiscountPercent =
                AddNumericControl(DiscountGroup, Core.Resources.DiscountPercent, False, 6, 2, False, True, HorizontalAlignment.Right)
        End If

        CEC_IncludeVATInCost = AddBooleanControl(Tab_DocList, BusinessObjects.Resources.Resources.IncludeVATInCost)

        MTIncomeGrid =
            AddGrid(Tab_DocList, If(IsMTIncomeDoc, BusinessObjects.Resources.Resources.MTLIST, BusinessObjects.Resources.Resources.QWLIST), HorizontalAlignment.Stretch,
                    VerticalAlignment.Stretch, True)

        With MTIncomeGrid
            .IsRequired = True

            .AllowMoveUp = True
            .AllowMoveDown = True

            ' The table view is kept for CellValueChanged and for the visible-row check used by
            ' row moves.
            MTIncomeTableView = .View

            MTCodeCol =
                .AddDropDownColumn("MTCode", Core.Resources.Code,
                                   New Directories.MaterialsDataView(False, True, True)) _
                    .SetWidth(125)

            Dim MTNameCol As DocumentGridColumn = .AddStringColumn("MTName", Core.Resources.Name, 200) _
                .SetAllowEdit(True).SetWidth(225)

            Dim UnitCol As DocumentGridColumn = .AddStringColumn("UnitBrief", Core.Resources.Unit, 6).SetAllowEdit(True)

            QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, True, True, False)

            ' Price before discount and per-row discount exist only for MT. In QW mode CostCol
            ' alone carries the price.
            If IsMTIncomeDoc Then
                InitialCostCol = .AddNumberColumn("InitialCost", Core.Resources.Price, 18, 4)
                DiscountCol = .AddNumberColumn("Discount", Core.Resources.DiscountPercent, 6, 2)
            End If

            ' Cost holds the price after discount in MT mode and the only price in QW mode. Its
            ' header switches with currency and discount state.
            CostCol = .AddNumberColumn("Cost", Core.Resources.DiscountedPrice, 18, 4)
            SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False)
            .AddBooleanColumn("VAT", Core.Resources.OptionsVAT).SetWidth(45)

            ' MT rows get an account list that includes or excludes partner-identified accounts
            ' depending on ShowPartIdentAccounts. QW rows reuse the plain leaf list under the
            ' expense-account header.
            If IsMTIncomeDoc Then
                SyntAccDV = New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf,
                                                                        If(Main.BOS.Params.ShowPartIdentAccounts,
                                                                           ChartOfAccountsPartnerIdentType.All,
                                                                           ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent))
            End If

            SynAccColumn = .AddDropDownColumn("SyntAcc",
                                              If(IsMTIncomeDoc, Core.Resources.Account, BusinessObjects.Resources.Resources.BriefAccExpense), SyntAccDV)

        End With

        ' Created empty here. LoadDataToControls fills it and binds it as the grid's ItemsSource.
        MTIncomesList = New BindingList(Of MTIncome.MTIncomeSpecificationRow)()

        CE_SummVAT = AddNumericControl(Tab_DocList, Core.Resources.SummaVAT, False, 16, 2, , True, HorizontalAlignment.Right)

        ' Default VAT type by localization. DD_MTIncomeType_EditValueChanged applies the same rule
        ' when the VAT type code is empty.
        If SettingsHelper.Localization = Localizations.Armenia Then
            DD_VATType.Code = "1"
        Else
            DD_VATType.Code = "2"
        End If

        Dim Tab_Additional As LayoutGroup = AddTabedGroup(DocTab, Core.Resources.Additional, "Tab_Additional")
        TE_Trust = AddStringControl(Tab_Additional, Core.Resources.Trust, False, 6, HorizontalAlignment.Stretch)
        CB_Mediator = AddComboBoxControl(Tab_Additional, Core.Resources.Mediator, 50, False, CommentItems)
        If IsMTIncomeDoc Then
            TE_Machine = AddStringControl(Tab_Additional, Core.Resources.Machine, False, 9, HorizontalAlignment.Stretch)
        End If
        TE_Chief = AddStringControl(Tab_Additional, Core.Resources.ChAccPost1, False, 50, HorizontalAlignment.Stretch)
        CB_Allower = AddComboBoxControl(Tab_Additional, Core.Resources.Allower, 50, False, CommentItems)
        TE_Response = AddStringControl(Tab_Additional, Core.Resources.Respons, False, 50, HorizontalAlignment.Stretch)

        ' ETL state is tied to MT mode and to the database parameter. LoadDataToControls, OnView
        ' and FillDocument check DBParticipateInETL before touching it.
        If IsMTIncomeDoc AndAlso DBParticipateInETL Then
            DD_ETLState = AddDropDownControl(Tab_Additional,
                                             Core.Resources.ETLState, False,
                                             New DirectoriesInner.ETLStatesDataView())
        End If

        Dim Tab_Transactions As LayoutGroup = AddTabedGroup(DocTab, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = AddEntriesControl(Tab_Transactions, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

        ' DocParams starts with today's date and the national currency. Later header handlers
        ' overwrite individual fields.
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, Main.BOS.NCC)
        GLE_Entries.DocParams = DocParams

        If IsMTIncomeDoc Then ConstructExtensionTabedUI(MTIncomeDoc.ExtensionDefinition, DocTab)

        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)

        ' Settings are stored per document type, so MT and QW windows keep separate layouts.
        RegistryKey = If(IsMTIncomeDoc, DocumentType.MTIncomeDoc, DocumentType.QWIncomeDoc).ToString

        RestoreSettings(1090, 440)
    End Sub

    ''' <summary>
    ''' Prepares a new document. It runs base initialisation, starts empty entries and loads the
    ''' document's fields. Defaults are then applied only where the document did not bring values of
    ''' its own.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        ' Entries start empty. LoadDataToControls then replaces them with clones of the new
        ' document's stored entries.
        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)()

        LoadDataToControls()

        ' A document with a BaseISN keeps the date it came with; otherwise today's date is used.
        ' The invoice date below follows the same rule.
        If QWMTIncomeDoc.BaseISN = Guid.Empty Then
            DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        End If

        SetNextDocumentNumber()

        ' Header defaults are applied only when no rows were loaded. These are storage, invoice
        ' date, chief accountant and the partner and prepayment accounts. A document prefilled
        ' with rows keeps its own values.
        If MTIncomesList.Count = 0 Then

            If IsMTIncomeDoc Then

                Dim DefStorage As String =
                        Main.BOS.Params.DefaultStorage(Main.BOS.UserId)

                ' Default storage per user; a blank parameter keeps whatever the document loaded.
                If Not String.IsNullOrWhiteSpace(DefStorage) Then
                    DD_Storage.Code = DefStorage
                End If

            End If

            If QWMTIncomeDoc.BaseISN = Guid.Empty Then
                DC_InvoiceDate.EditValue = Settings.HostingEnvironment.CurrentDate
            End If

            TE_Chief.EditValue = Main.BOS.Params.ChiefAccountantName

            ' Parameter accounts fill the partner and prepayment accounts only when they are set.
            Dim tmp As String = Main.BOS.Params.CreditForMTAcc
            If Not String.IsNullOrWhiteSpace(tmp) Then
                DD_PartnerSyntAcc.Code = tmp
            End If

            tmp = Main.BOS.Params.DepositMTAcc
            If Not String.IsNullOrWhiteSpace(tmp) Then
                DD_PrePaymentSyntAcc.Code = tmp
            End If
        End If

        ' When the date is today, this fetches the current rate for a foreign currency. The flag
        ' hides lookup errors at this point, as it does during loading.
        If QWMTIncomeDoc.DocDate = Settings.HostingEnvironment.CurrentDate Then
            IsProcessingLoadDataToControls = True
            DD_CurrCodeValueChanged()
            IsProcessingLoadDataToControls = False
        End If

        ' The discount handler is attached only after every field is filled. Loading values
        ' therefore does not prompt the user or recalculate rows.
        If IsMTIncomeDoc Then
            SetExtensionDefaultValues()

            AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        End If
    End Sub

    ''' <summary>
    ''' Starts another new document in the same window after a save. It replaces the document
    ''' object, resets discount columns from the parameter, and clears rows, the VAT sum and
    ''' entries. It also unlocks header fields and disables the journal and jump buttons again.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        If IsMTIncomeDoc Then
            MTIncomeDoc = New MTIncome(Main.BOS)

            ' With no loaded rows, only the parameter decides whether discount controls are shown.
            DiscountExists = ParamAllowDiscountInPurchase
            ConfigureDiscountFieldsAndColumns()
        Else
            QWIncomeDoc = New QWIncome(Main.BOS)
        End If

        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()

        MTIncomesList.Clear()
        ' The VAT sum is zeroed directly because the cleared list leaves nothing to sum.
        CE_SummVAT.EditValue = 0D

        SetReadOnlyOnEditOnNewAfterSave(False)

        ' The currency code carries over from the previous document, so the rate stays editable
        ' only when that code is foreign.
        DD_CurrExChngRate.IsReadOnly = (DD_CurrCode.Code = Main.BOS.NCC)

        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)()
        ' The pattern selection from the previous document is cleared along with its entries.
        GLE_Entries.cmbPatterns.Code = ""

        If IsMTIncomeDoc Then
            SetExtensionDefaultValues()

            ' Re-attached because AfterStore detached it on save.
            AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        End If

        Me.BarButtonOperJournal.IsEnabled = False
        Me.BarButtonJumpTo.IsEnabled = False
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()

        ' The national currency is set first so that a document in another currency changes the
        ' code again during LoadDataToControls. DD_CurrCode_EditValueChanged then runs and sets
        ' the column headers and rate editability for that currency.
        DD_CurrCode.Code = Main.BOS.NCC

        ' Detached while loading, so assigning the stored discount percent neither asks for
        ' confirmation nor recalculates rows. It is re-attached below.
        If IsMTIncomeDoc Then
            RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        End If

        LoadDataToControls()

        ' Posted documents (neither draft nor deleted) get their key header fields and grid
        ' locked. Drafts stay fully editable.
        SetReadOnlyOnEditOnNewAfterSave(Not QWMTIncomeDoc.IsDraftOrDeleted)

        SetFocusOnActivation = BE_DocNum

        If IsMTIncomeDoc Then
            AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        End If

        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Read-only viewing. Loading works as in OnEdit, then every control built in ConstructUI is
    ''' locked. The same mode, analytics and ETL guards apply that decided whether each control
    ''' exists.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()

        LoadDataToControls()

        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        If IsMTIncomeDoc Then
            DD_Storage.IsReadOnly = True
            CE_DiscountPercent.IsReadOnly = True
        Else
            DD_Department.IsReadOnly = True
            DD_ResponsePersonCode.IsReadOnly = True
        End If
        DD_CurrCode.IsReadOnly = True
        DD_CurrExChngRate.IsReadOnly = True
        DD_PartnerCode.IsReadOnly = True
        TE_PartnerName.IsReadOnly = True
        DD_PartnerSyntAcc.IsReadOnly = True
        DD_PrePaymentSyntAcc.IsReadOnly = True

        If QWMTIncomeDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True

            If QWMTIncomeDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If

        TE_InvoiceNumber.IsReadOnly = True
        DC_InvoiceDate.IsReadOnly = True
        CB_Comment.IsReadOnly = True
        DD_MTIncomeType.IsReadOnly = True
        DD_VATType.IsReadOnly = True
        CEC_IncludeVATInCost.IsReadOnly = True
        MTIncomeGrid.IsReadOnly = True
        CE_SummVAT.IsReadOnly = True
        TE_Trust.IsReadOnly = True
        CB_Mediator.IsReadOnly = True

        If IsMTIncomeDoc Then
            TE_Machine.IsReadOnly = True

            If DBParticipateInETL Then
                DD_ETLState.IsReadOnly = True
            End If

        End If

        TE_Chief.IsReadOnly = True
        CB_Allower.IsReadOnly = True
        TE_Response.IsReadOnly = True
        GLE_Entries.IsReadOnly = True

        If IsMTIncomeDoc Then SetExtensionUIReadOnly(True)
    End Sub

    ''' <summary>
    ''' Copies the typed document into the controls for the current mode. Setting values raises
    ''' change handlers that may overwrite related fields, so the order matters: partner name comes
    ''' after partner code, and response comes after storage or department. Each stored value
    ''' therefore replaces what a handler copied in.
    ''' </summary>
    Private Sub LoadDataToControls()
        IsProcessingLoadDataToControls = True
        If IsMTIncomeDoc Then
            With MTIncomeDoc
                BE_DocNum.EditValue = .DocNum
                DC_Date.EditValue = .DocDate
                DD_Storage.Code = .Storage
                DD_CurrCode.Code = .CurrCode
                DD_CurrExChngRate.Rate = .CurrExChngRate
                DD_CurrExChngRate.Base = .CurrExChngBase
                DD_PartnerCode.Code = .PartnerCode
                TE_PartnerName.EditValue = .PartnerName
                DD_PartnerSyntAcc.Code = .PartnerSyntAcc
                DD_PrePaymentSyntAcc.Code = .PrePaymentSyntAcc
                If .ParamAnalyticsCount <> 0 Then
                    DD_AnalyticGroup1.Code = .AnalyticGroup1
                    If .ParamAnalyticsCount = 2 Then
                        DD_AnalyticGroup2.Code = .AnalyticGroup2
                    End If
                End If
                TE_InvoiceNumber.EditValue = .InvoiceNumber
                DC_InvoiceDate.EditValue = .InvoiceDate
                If DBParticipateInETL Then
                    DD_ETLState.Code = .ETLState
                End If
                CB_Comment.EditValue = .Comment
                maxRowId = .MaxRowId
                ' Income type is set before VAT type, so the stored VAT type replaces the default
                ' or blank value set by the income-type handler.
                DD_MTIncomeType.Code = .MTIncomeType
                DD_VATType.Code = .VATType
                CEC_IncludeVATInCost.IsChecked = .IncludeVATInCost
                Dim sum_disc As Decimal = 0
                MTIncomesList.Clear()
                For Each Row In .MTList
                    MTIncomesList.Add(Row)
                    ' Absolute values are summed so that positive and negative row discounts
                    ' cannot cancel out. Rows with 5 and -5 give 10, and the discount controls
                    ' stay visible.
                    sum_disc += Math.Abs(Row.Discount)
                Next
                ' In OnNew and OnEdit the discount handler is not attached at this point, so this
                ' assignment leaves row prices untouched.
                CE_DiscountPercent.Value = .Discount
                DiscountExists = (ParamAllowDiscountInPurchase OrElse sum_disc <> 0)
                ConfigureDiscountFieldsAndColumns()
                ' The stored VAT sum is assigned after the rows are loaded, replacing whatever the
                ' VAT type handler computed.
                CE_SummVAT.EditValue = .SummVAT
                TE_Trust.EditValue = .Trust
                CB_Mediator.EditValue = .Mediator
                TE_Machine.EditValue = .Machine
                TE_Chief.EditValue = .Chief
                CB_Allower.EditValue = .Allower
                TE_Response.EditValue = .Response

                If .HasExtension Then LoadDataToExtensionControls(.Extension)
            End With
        Else
            ' QW branch: the same fields plus department and responsible person, without storage,
            ' discount, machine, ETL or extension. DiscountExists is not recomputed here.
            With QWIncomeDoc

                BE_DocNum.EditValue = .DocNum
                DC_Date.EditValue = .DocDate
                DD_Department.Code = .Department
                DD_ResponsePersonCode.Code = .ResponsePersonCode
                DD_CurrCode.Code = .CurrCode
                DD_CurrExChngRate.Rate = .CurrExChngRate
                DD_CurrExChngRate.Base = .CurrExChngBase
                DD_PartnerCode.Code = .PartnerCode
                TE_PartnerName.EditValue = .PartnerName
                DD_PartnerSyntAcc.Code = .PartnerSyntAcc
                DD_PrePaymentSyntAcc.Code = .PrePaymentSyntAcc
                If .ParamAnalyticsCount <> 0 Then
                    DD_AnalyticGroup1.Code = .AnalyticGroup1
                    If .ParamAnalyticsCount = 2 Then
                        DD_AnalyticGroup2.Code = .AnalyticGroup2
                    End If
                End If
                TE_InvoiceNumber.EditValue = .InvoiceNumber
                DC_InvoiceDate.EditValue = .InvoiceDate
                CB_Comment.EditValue = .Comment
                maxRowId = (.MaxRowId)
                DD_MTIncomeType.Code = .QWIncomeType
                DD_VATType.Code = .VATType
                CEC_IncludeVATInCost.IsChecked = .IncludeVATInCost
                MTIncomesList.Clear()
                For Each Row In .MTList
                    MTIncomesList.Add(Row)
                Next
                CE_SummVAT.EditValue = .SummVAT
                TE_Trust.EditValue = .Trust
                CB_Mediator.EditValue = .Mediator
                TE_Chief.EditValue = .Chief
                CB_Allower.EditValue = .Allower
                TE_Response.EditValue = .Response

            End With
        End If

        ' The same list instance is rebound on every load; the grid shows whatever MTIncomesList
        ' holds.
        MTIncomeGrid.ItemsSource = MTIncomesList

        With QWMTIncomeDoc
            ' Entries are cloned against Doc, so edits in the entries control do not change the
            ' stored list. FillDocument copies them back only when they were edited by hand.
            GLE_Entries.EntriesRows = New List(Of EntriesRow)(.GetStoredEntriesList().Select(Function(row As EntriesRow)
                                                                                                 Return row.Clone(Doc)
                                                                                             End Function))
        End With

        IsProcessingLoadDataToControls = False
    End Sub

    ''' <summary>
    ''' Shows or hides the discount percent editor and the InitialCost and Discount columns, and
    ''' picks national or foreign-currency price headers. Only MT code paths call it, since it uses
    ''' columns that QW mode never creates.
    ''' </summary>
    Private Sub ConfigureDiscountFieldsAndColumns()
        If DiscountExists Then
            CType(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible

            If DD_CurrCode.Code = Main.BOS.NCC Then
                InitialCostCol.Header = Core.Resources.Price
                CostCol.Header = Core.Resources.DiscountedPrice
            Else
                InitialCostCol.Header = Core.Resources.FCPrice
                CostCol.Header = BusinessObjects.Resources.Resources.DiscountedFCPrice
            End If
        Else
            ' With discounts off, CostCol is the only price column and takes the plain price
            ' header.
            CType(CE_DiscountPercent.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            If DD_CurrCode.Code = Main.BOS.NCC Then
                CostCol.Header = Core.Resources.Price
            Else
                CostCol.Header = Core.Resources.FCPrice
            End If
        End If

        InitialCostCol.Visible = DiscountExists
        InitialCostCol.ShowInColumnChooser = DiscountExists

        DiscountCol.Visible = DiscountExists
        DiscountCol.ShowInColumnChooser = DiscountExists
    End Sub

    ''' <summary>
    ''' The argument is True for posted documents (from OnEdit) and False for new or draft ones. VAT
    ''' type and the include-VAT flag are editable only for income type "1". When unlocked, the flag
    ''' stays read-only for VAT types "3" and "4".
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)

        DC_Date.IsReadOnly = OnEdit

        If IsMTIncomeDoc Then
            DD_Storage.IsReadOnly = OnEdit
        Else
            DD_Department.IsReadOnly = OnEdit
            DD_ResponsePersonCode.IsReadOnly = OnEdit
        End If

        DD_CurrCode.IsReadOnly = OnEdit
        DD_MTIncomeType.IsReadOnly = OnEdit

        If DD_MTIncomeType.Code = "1" Then

            DD_VATType.IsReadOnly = OnEdit

            If OnEdit Then
                CEC_IncludeVATInCost.IsReadOnly = True
            Else
                CEC_IncludeVATInCost.IsReadOnly = DD_VATType.Code.Inlist("3", "4")
            End If

        Else

            DD_VATType.IsReadOnly = True
            CEC_IncludeVATInCost.IsReadOnly = True
        End If

        CE_SummVAT.IsReadOnly = OnEdit

        If IsMTIncomeDoc Then
            CE_DiscountPercent.IsReadOnly = OnEdit

            MTIncomeGrid.IsReadOnly = OnEdit
        Else
            ' QW documents lock each column separately so that the account column stays editable
            ' on posted documents. Adding, deleting, duplicating and moving rows are switched off
            ' instead of locking the whole grid.
            For Each Column As GridColumn In MTIncomeGrid.Grid.Columns
                If OnEdit AndAlso Column Is SynAccColumn Then
                    Column.ReadOnly = False
                Else
                    Column.ReadOnly = OnEdit
                End If
            Next

            MTIncomeGrid.AllowAdd = Not OnEdit
            MTIncomeGrid.AllowDelete = Not OnEdit
            MTIncomeGrid.AllowDublicate = Not OnEdit
            MTIncomeGrid.AllowMoveUp = Not OnEdit
            MTIncomeGrid.AllowMoveDown = Not OnEdit
        End If
    End Sub

    ''' <summary>
    ''' Runs only in QW mode, where DD_Department exists. It picks up the department's expense
    ''' account and responsible person. Rows without an account receive that expense account, and
    ''' rows that already have one are left unchanged.
    ''' </summary>
    Private Sub DD_Department_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Department.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_Department.Code) Then
            ' When no department row is found, ExpSyntAccQW and the rows stay as they were.
            Dim FADepartmentsRow As FADepartmentsCacheRow = Main.BOS.Cache.FADepartments.GetFADepartmentByCode(DD_Department.Code, True, True)
            If FADepartmentsRow IsNot Nothing Then
                ExpSyntAccQW = FADepartmentsRow.ExpAcc.Trim
                DD_ResponsePersonCode.Code = FADepartmentsRow.EmplCode

                For Each Row As MTIncome.MTIncomeSpecificationRow In MTIncomesList
                    If String.IsNullOrWhiteSpace(Row.SyntAcc) Then
                        Row.SyntAcc = ExpSyntAccQW
                    End If
                Next

                MTIncomeGrid.Grid.RefreshData()
            End If
        End If

        ' Only for unsaved documents does the employee's caption replace TE_Response. Loading a
        ' stored document therefore keeps its saved value.
        If Not mQWIncome.StoredInDb AndAlso Not String.IsNullOrWhiteSpace(DD_ResponsePersonCode.Code) Then
            Dim EmplRow As EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(DD_ResponsePersonCode.Code, True)
            If EmplRow IsNot Nothing Then
                TE_Response.EditValue = EmplRow.Caption
            End If
        End If
    End Sub

    ''' <summary>
    ''' MT counterpart: for an unsaved document the storage's Response fills TE_Response, while
    ''' stored documents keep their saved value.
    ''' </summary>
    Private Sub DD_Storage_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Storage.EditValueChanged
        If Not mMTIncome.StoredInDb AndAlso Not String.IsNullOrWhiteSpace(DD_Storage.Code) Then
            Dim StorageRow As StoragesRow = Main.BOS.Cache.Storages.GetStorageByCode(DD_Storage.Code, True)
            If StorageRow IsNot Nothing Then
                TE_Response.EditValue = StorageRow.Response
            End If
        End If
    End Sub

    ''' <summary>
    ''' A valid date refreshes the exchange rate for that date and becomes the pattern date for
    ''' entries.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate() AndAlso DC_Date.EditValue IsNot Nothing Then

            DD_CurrCodeValueChanged()

            DocParams.ParamDate = DC_Date.EditValue.Value
        End If
    End Sub

    ''' <summary>
    ''' Switches the form between national and foreign currency. An empty, national or invalid code
    ''' locks the rate at 1/1 and uses plain price and sum headers. A foreign code uses
    ''' foreign-currency headers, makes the rate editable unless the document is posted, and looks
    ''' up the rate.
    ''' </summary>
    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse DD_CurrCode.Code = Main.BOS.NCC OrElse Not DD_CurrCode.DoValidate() Then

            DD_CurrExChngRate.IsReadOnly = True
            If DiscountExists Then
                InitialCostCol.Header = Core.Resources.Price
                CostCol.Header = Core.Resources.DiscountedPrice
            Else
                CostCol.Header = Core.Resources.Price
            End If
            SummaCol.Header = Core.Resources.Summa

            DD_CurrExChngRate.Rate = 1
            DD_CurrExChngRate.Base = 1
        Else
            ' A posted stored document keeps its saved rate, because DD_CurrCodeValueChanged skips
            ' the lookup while the rate control is read-only.
            DD_CurrExChngRate.IsReadOnly = QWMTIncomeDoc.StoredInDb AndAlso Not QWMTIncomeDoc.IsDraftOrDeleted
            If DiscountExists Then
                InitialCostCol.Header = Core.Resources.FCPrice
                CostCol.Header = BusinessObjects.Resources.Resources.DiscountedFCPrice
            Else
                CostCol.Header = Core.Resources.FCPrice
            End If
            SummaCol.Header = Core.Resources.FCSumma
            DD_CurrCodeValueChanged()
        End If

        ' The rate control is revalidated after its values and read-only state have changed.
        DD_CurrExChngRate.DoValidate()
        ' The partner account list depends on the currency, so it is rebuilt here as well as on a
        ' partner change.
        BindPartnerSyntAccDataView()

        ' Entries are generated in the document currency, falling back to the national currency
        ' when the code is empty or invalid.
        DocParams.ParamCURCode =
            If(String.IsNullOrWhiteSpace(DD_CurrCode.InnerCodeEdit.EditValue) OrElse Not DD_CurrCode.DoValidate(),
               Main.BOS.NCC,
               DD_CurrCode.InnerCodeEdit.EditValue)
    End Sub

    ''' <summary>
    ''' Fetches rate and base for the selected currency on the header date. The lookup is skipped
    ''' for a national or invalid currency, an invalid date or a read-only rate, so a posted
    ''' document's stored rate is not overwritten. Errors are reported except while
    ''' LoadDataToControls runs.
    ''' </summary>
    Private Sub DD_CurrCodeValueChanged()
        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.Code <> Main.BOS.NCC AndAlso
            DC_Date.DoValidate AndAlso DD_CurrCode.DoValidate AndAlso Not DD_CurrExChngRate.IsReadOnly Then

            Dim CurrExChngRate As Decimal
            Dim CurrExChngBase As Decimal

            Try
                Main.BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value,
                                             CurrExChngRate, CurrExChngBase)

                DD_CurrExChngRate.Rate = CurrExChngRate
                DD_CurrExChngRate.Base = CurrExChngBase
            Catch ex As Exception
                If Not IsProcessingLoadDataToControls Then Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refills the number with the next suggested value and selects it for overtyping.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()

        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Each mode keeps its suggested number in its own parameter. AfterStore advances that
    ''' parameter when a document is saved under it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        If IsMTIncomeDoc Then
            BE_DocNum.EditValue = Main.BOS.Params.MTIncomeNumber
        Else
            BE_DocNum.EditValue = Main.BOS.Params.QWIncomeNumber
        End If
    End Sub

    ''' <summary>
    ''' Copies the partner's caption into the name field. When VAT type is editable, the partner's
    ''' VATPayer flag adjusts it. A payer with "3" or "4" switches to "2", and a non-payer with any
    ''' other code switches to "3"; every other combination is left as chosen.
    ''' </summary>
    Private Sub DD_PartnerCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_PartnerCode.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_PartnerCode.Code) Then
            TE_PartnerName.EditValue = DD_PartnerCode.Comment
            TE_PartnerName.DoValidate()

            If Not DD_VATType.IsReadOnly Then
                Dim PartnerRow As PartnersCacheRow = Main.BOS.Cache.Partners.GetPartnerByCode(DD_PartnerCode.Code, True)

                If PartnerRow IsNot Nothing Then
                    If PartnerRow.VATPayer Then
                        If DD_VATType.Code.Inlist("3", "4") Then
                            DD_VATType.Code = "2"
                        End If
                    Else
                        If Not DD_VATType.Code.Inlist("3", "4") Then
                            DD_VATType.Code = "3"
                        End If
                    End If
                End If
            End If
        End If

        ' This also runs when the code is cleared, so the account lists go back to all accounts.
        BindPartnerSyntAccDataView()
    End Sub

    ''' <summary>
    ''' The partner and prepayment dropdowns share one view filtered by currency. It holds only
    ''' partner-identified accounts when a partner is set and all leaf accounts otherwise. Both
    ''' dropdowns are revalidated against the new list.
    ''' </summary>
    Private Sub BindPartnerSyntAccDataView()
        If String.IsNullOrWhiteSpace(DD_PartnerCode.Code) Then
            DD_PartnerSyntAcc.DataView =
                New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, , DD_CurrCode.Code)
        Else
            DD_PartnerSyntAcc.DataView =
                New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf,
                                                            ChartOfAccountsPartnerIdentType.PartnerIdent, , DD_CurrCode.Code)
        End If

        DD_PrePaymentSyntAcc.DataView = DD_PartnerSyntAcc.DataView

        DD_PartnerSyntAcc.DoValidate()
        DD_PrePaymentSyntAcc.DoValidate()
    End Sub

    ''' <summary>
    ''' Income type "1" makes VAT type required and editable and fills an empty code by
    ''' localization. Any other type clears and locks it. When a code was set, clearing it runs
    ''' DD_VATType_EditValueChanged, which zeroes the VAT sum.
    ''' </summary>
    Private Sub DD_MTIncomeType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_MTIncomeType.EditValueChanged
        If DD_MTIncomeType.Code = "1" Then

            DD_VATType.IsRequired = True
            DD_VATType.IsReadOnly = False

            If String.IsNullOrWhiteSpace(DD_VATType.Code) Then
                If SettingsHelper.Localization = QuataVik.Core.Localizations.Armenia Then
                    DD_VATType.Code = "1"
                Else
                    DD_VATType.Code = "2"
                End If
            End If
        Else
            DD_VATType.IsRequired = False
            DD_VATType.IsReadOnly = True
            DD_VATType.Code = ""
        End If
        DD_VATType.DoValidate()
    End Sub

    ''' <summary>
    ''' VAT codes "1" and "2" enable VAT: the VAT sum becomes editable, the row VAT column appears
    ''' and the sum is recalculated. Other codes hide the column, zero the sum, and clear and lock
    ''' the include-in-cost flag.
    ''' </summary>
    Private Sub DD_VATType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_VATType.EditValueChanged
        Dim VATEnable As Boolean = DD_VATType.Code.Inlist("1", "2")

        CE_SummVAT.IsReadOnly = Not VATEnable

        MTIncomeGrid.Grid.Columns("VAT").Visible = VATEnable
        MTIncomeGrid.Grid.Columns("VAT").ShowInColumnChooser = VATEnable
        CalcSummVAT()
        CE_SummVAT.DoValidate()

        If Not VATEnable Then CEC_IncludeVATInCost.IsChecked = False
        CEC_IncludeVATInCost.IsReadOnly = Not VATEnable
    End Sub

    ''' <summary>
    ''' Sums CalcVATAmountByType, called with 2 as its last argument, over rows with a non-zero sum
    ''' and the VAT flag set. Two flagged rows and one unflagged row therefore add two amounts.
    ''' Other VAT codes give a total of 0.
    ''' </summary>
    Private Sub CalcSummVAT()
        If DD_VATType.Code.Inlist("1", "2") Then
            Dim SummVAT As Decimal = 0
            For Each Row As MTIncome.MTIncomeSpecificationRow In MTIncomesList
                If Row.Summa <> 0 AndAlso Row.VAT Then
                    SummVAT += Main.BOS.CS.CalcVATAmountByType(Row.Summa, DD_VATType.Code, 2)
                End If
            Next
            CE_SummVAT.EditValue = SummVAT
        Else
            CE_SummVAT.EditValue = 0D
        End If
    End Sub

    ''' <summary>
    ''' Reacts to a changed document discount percent when rows exist; a missing old value is
    ''' compared as 0. If rows already carry a discount (old percent non-zero, or some InitialCost
    ''' differs from Cost), the user must confirm before every row is overwritten. Otherwise the new
    ''' percent is applied directly.
    ''' </summary>
    Private Sub CE_DiscountPercent_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        If e.NewValue IsNot Nothing AndAlso CDec(e.NewValue.ToString()) <> CDec(If(e.OldValue, 0D).ToString()) AndAlso MTIncomesList.Count > 0 Then

            If CDec(e.OldValue) <> 0 OrElse DiscountUsedInList() Then

                If QuataVik.Core.UI.MessageBox.Show(
                String.Format(Core.Resources.ComfirmDiscountChange), BusinessObjects.Resources.Resources.ProgramName,
                MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then

                    ' Once confirmed, every row takes the new percent, and then the VAT total and
                    ' the grid follow.
                    CalculateDiscount(CDec(e.NewValue))

                    CalcSummVAT()

                    MTIncomeGrid.Grid.RefreshData()
                Else
                    ' On refusal the old value is restored with the handler detached, so the
                    ' restore does not raise this prompt again.
                    RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
                    CE_DiscountPercent.EditValue = CDec(e.OldValue)
                    CE_DiscountPercent.DoValidate()
                    AddHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
                End If

            Else

                CalculateDiscount(CDec(e.NewValue))

                CalcSummVAT()

                MTIncomeGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as one row's discounted price differs from its initial price. This
    ''' covers both a row discount and a hand-edited cost.
    ''' </summary>
    Private Function DiscountUsedInList() As Boolean
        For Each Row As MTIncome.MTIncomeSpecificationRow In MTIncomesList
            If Row.InitialCost <> Row.Cost Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Applies one percent to every row: Cost = InitialCost × (1 − d/100) to 4 decimals, and Summa
    ''' = Quantity × Cost to 2. With InitialCost 200, d 15 and Quantity 3, Cost is 170.0000 and
    ''' Summa is 510.00.
    ''' </summary>
    Private Sub CalculateDiscount(Discount As Decimal)
        For Each Row As MTIncome.MTIncomeSpecificationRow In MTIncomesList

            Row.Discount = Discount
            Row.Cost = (Row.InitialCost * (1 - Discount / 100)).RoundAs(4)
            Row.Summa = (Row.Quantity * Row.Cost).RoundAs(2)
        Next
    End Sub


    ''' <summary>
    ''' A new empty row gets its VAT flag from whether the VAT type is "1" or "2" and takes the next
    ''' free RowID. When discounts are shown it inherits the header percent. The grid is told that
    ''' the new row sits at the end of the list.
    ''' </summary>
    Private Sub MTIncomeGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles _
        MTIncomeGrid.AddingRow
        Dim DocRow As MTIncome.MTIncomeSpecificationRow = New MTIncome.MTIncomeSpecificationRow(Doc) With {
                .VAT = DD_VATType.Code.Inlist("1", "2"),
                .RowID = maxRowId
                }

        If IsMTIncomeDoc AndAlso DiscountExists Then
            DocRow.Discount = CE_DiscountPercent.Value
        End If

        MTIncomesList.Add(DocRow)
        maxRowId += 1
        e.rowNumber = MTIncomesList.Count - 1
    End Sub

    ''' <summary>
    ''' Copies the focused row's values into a new row through Clone, then gives the copy its own
    ''' RowID so ids stay unique. The VAT total is recomputed because the copy adds its sum.
    ''' </summary>
    Private Sub MTIncomeGrid_DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles _
        MTIncomeGrid.DublicatingRow
        Dim CurrentRow As MTIncome.MTIncomeSpecificationRow = CType(MTIncomeGrid.Grid.GetRow(e.rowHandle),
                                                                    MTIncome.MTIncomeSpecificationRow)
        If CurrentRow IsNot Nothing Then
            Dim DocRow As MTIncome.MTIncomeSpecificationRow = New MTIncome.MTIncomeSpecificationRow(Doc)
            CurrentRow.Clone(DocRow)
            DocRow.RowID = maxRowId
            MTIncomesList.Add(DocRow)
            maxRowId += 1
            e.newRowNumber = MTIncomesList.Count - 1

            CalcSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Adding through a dialog, which receives the list, grid, next RowID, mode, VAT flag, discount
    ''' state, header percent and QW expense account. This window only advances maxRowId by the
    ''' number of rows added, then refreshes. When nothing was added, nothing changes.
    ''' </summary>
    Private Sub MTIncomeGrid_AddingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles _
        MTIncomeGrid.AddingRowWithDialog

        Dim GenerateVAT As Boolean = DD_VATType.Code.Inlist("1", "2")

        Dim MTIncomeRowAddDialog As MTIncomeRowAddEditDialog = New MTIncomeRowAddEditDialog(DialogWindowMode.NewMode, Me,
                                                                                maxRowId, MTIncomesList, MTIncomeGrid,
                                                                                IsMTIncomeDoc, GenerateVAT,
                                                                                DiscountExists,
                                                                                If(IsMTIncomeDoc, CE_DiscountPercent.Value,
                                                                                   0), ExpSyntAccQW)

        MTIncomeRowAddDialog.Invoke()

        Dim CountRowAdded = MTIncomeRowAddDialog.AddedRows

        If CountRowAdded <> 0 Then
            maxRowId += CountRowAdded

            MTIncomeGrid.Grid.RefreshData()
            CalcSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Works like adding through a dialog, but passes the focused row as the template to copy.
    ''' </summary>
    Private Sub MTIncomeGrid_DublicatingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles _
        MTIncomeGrid.DublicatingRowWithDialog

        Dim CurrentRow As MTIncome.MTIncomeSpecificationRow = CType(MTIncomeGrid.Grid.GetRow(e.rowHandle),
                                                                    MTIncome.MTIncomeSpecificationRow)

        If CurrentRow IsNot Nothing Then
            Dim GenerateVAT As Boolean = DD_VATType.Code.Inlist("1", "2")

            Dim MTIncomeRowCopyDialog As MTIncomeRowAddEditDialog = New MTIncomeRowAddEditDialog(DialogWindowMode.NewMode, Me,
                                                                                    maxRowId, MTIncomesList, MTIncomeGrid,
                                                                                    IsMTIncomeDoc, GenerateVAT,
                                                                                    DiscountExists,
                                                                                    If(IsMTIncomeDoc, CE_DiscountPercent.Value,
                                                                                       0), ExpSyntAccQW, CurrentRow)

            MTIncomeRowCopyDialog.Invoke()

            Dim CountRowAdded = MTIncomeRowCopyDialog.AddedRows

            If CountRowAdded <> 0 Then
                maxRowId += CountRowAdded

                MTIncomeGrid.Grid.RefreshData()
                CalcSummVAT()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the row in edit mode when editing is allowed and in view mode otherwise. Result
    ''' reports the dialog's outcome back to the grid. Only a confirmed edit refreshes the grid and
    ''' recalculates VAT.
    ''' </summary>
    Private Sub MTIncomeGrid_EditingRowWithDialog(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs,
                                                  ByVal AllowEdit As Boolean, ByRef Result As Boolean) Handles MTIncomeGrid.EditingRowWithDialog

        Dim CurrentRow As MTIncome.MTIncomeSpecificationRow =
                CType(MTIncomeGrid.Grid.GetRow(e.rowHandle), MTIncome.MTIncomeSpecificationRow)

        If CurrentRow IsNot Nothing Then

            Dim GenerateVAT As Boolean = DD_VATType.Code.Inlist("1", "2")

            Dim MTIncomeRowEditDialog As MTIncomeRowAddEditDialog =
                    New MTIncomeRowAddEditDialog(If(AllowEdit, DialogWindowMode.EditMode, DialogWindowMode.ViewMode), Me, maxRowId, MTIncomesList, MTIncomeGrid, IsMTIncomeDoc, GenerateVAT,
                                                     DiscountExists, If(IsMTIncomeDoc, CE_DiscountPercent.Value, 0), ExpSyntAccQW, CurrentRow)

            Result = MTIncomeRowEditDialog.Invoke().Value

            If AllowEdit Then
                If Result Then
                    MTIncomeGrid.Grid.RefreshData()
                    CalcSummVAT()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A removed row no longer contributes VAT.
    ''' </summary>
    Private Sub MTIncomeGrid_DeletedRow(ByVal sender As Object) Handles MTIncomeGrid.DeletedRow
        CalcSummVAT()
    End Sub

    Private Sub MTIncomeGrid_MovingRowUp(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles _
        MTIncomeGrid.MovingRowUp

        ' Moving is done only when every row is visible (no filter or grouping). The row handles
        ' are turned into indexes in MTIncomesList, which differ from them when the grid is sorted.
        If MTIncomeTableView.Grid.VisibleRowCount = MTIncomesList.Count Then
            Dim currentIncomesRow As MTIncome.MTIncomeSpecificationRow =
                    CType(MTIncomeGrid.Grid.GetRow(e.rowHandle), MTIncome.MTIncomeSpecificationRow)
            If currentIncomesRow IsNot Nothing Then
                ' For rows A, B, C, moving C gives index 2 and target 1. Removing C leaves A, B,
                ' and inserting at 1 gives A, C, B.
                Dim listIndex As Integer = MTIncomeGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = MTIncomeGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                MTIncomesList.RemoveAt(listIndex)
                MTIncomesList.Insert(targetIndex, currentIncomesRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MovingRowUp with the same visible-row guard. For A, B, C, moving A gives index 0
    ''' and target 1. Removing A leaves B, C, and inserting at 1 gives B, A, C.
    ''' </summary>
    Private Sub MTIncomeGrid_MovingRowDown(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles _
        MTIncomeGrid.MovingRowDown

        If MTIncomeTableView.Grid.VisibleRowCount = MTIncomesList.Count Then
            Dim currentIncomesRow As MTIncome.MTIncomeSpecificationRow =
                    CType(MTIncomeGrid.Grid.GetRow(e.rowHandle), MTIncome.MTIncomeSpecificationRow)
            If currentIncomesRow IsNot Nothing Then
                Dim listIndex As Integer = MTIncomeGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = MTIncomeGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                MTIncomesList.RemoveAt(listIndex)
                MTIncomesList.Insert(targetIndex, currentIncomesRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps each row's price, discount and sum consistent after a grid edit. The edited column
    ''' decides which values are derived, and e.Value supplies the new value.
    ''' </summary>
    Private Sub MTIncomeTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles _
        MTIncomeTableView.CellValueChanged

        Dim currentRow As MTIncome.MTIncomeSpecificationRow =
                    CType(MTIncomeGrid.Grid.GetRow(e.RowHandle), MTIncome.MTIncomeSpecificationRow)

        If currentRow IsNot Nothing Then
            If e.Column Is MTCodeCol Then
                Try
                    ' Clearing the code resets the row's material link; MTID -1 marks a row with
                    ' no material.
                    If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                        currentRow.MTID = -1
                        currentRow.MTName = ""
                        currentRow.UnitBrief = ""
                        currentRow.UnitFraction = False
                        currentRow.SyntAcc = ""
                        currentRow.CPACode = ""
                    Else

                        Dim Code As String = e.Value.ToString

                        ' Loads the material by code. Its account is used for MT rows, while QW
                        ' rows take the department's expense account.
                        Dim tmpMtRow As Material = New Material(Main.BOS, Code, False, True)

                        currentRow.MTID = tmpMtRow.MTID
                        currentRow.MTName = tmpMtRow.Caption
                        currentRow.UnitBrief = tmpMtRow.UnitBrief
                        currentRow.UnitFraction = tmpMtRow.UnitFraction
                        currentRow.SyntAcc = If(IsMTIncomeDoc, tmpMtRow.SyntAcc, ExpSyntAccQW)

                        ' A changed code re-applies the header discount percent when discounts are
                        ' shown and takes the material's VAT flag.
                        If IsMTIncomeDoc AndAlso DiscountExists Then
                            currentRow.Discount = CE_DiscountPercent.Value
                        End If
                        currentRow.VAT = tmpMtRow.VAT
                    End If
                Catch ex As Exception
                    currentRow.MTName = ""
                    currentRow.MTID = -1
                    currentRow.UnitBrief = ""
                    currentRow.UnitFraction = False
                    currentRow.Quantity = 0
                    currentRow.Summa = 0
                    currentRow.InitialCost = 0
                    currentRow.Discount = 0
                    currentRow.Cost = 0
                    currentRow.SyntAcc = ""
                    currentRow.CPACode = ""

                    Settings.ErrorHandler(ex)
                End Try

            ElseIf e.Column Is QuantityCol Then

                ' Summa = new quantity × Cost, so 3 × 170 gives 510.00.
                currentRow.Summa = (CDec(e.Value) * currentRow.Cost).RoundAs(2)

            ElseIf e.Column Is InitialCostCol Then

                ' A new initial price is discounted by the row's percent, so 200 with 15 gives
                ' Cost 170.0000.
                currentRow.Cost = (CDec(e.Value) * (1 - currentRow.Discount / 100)).RoundAs(4)
                currentRow.Summa = (currentRow.Quantity * currentRow.Cost).RoundAs(2)

            ElseIf e.Column Is DiscountCol Then

                currentRow.Cost = (currentRow.InitialCost * (1 - CDec(e.Value) / 100)).RoundAs(4)
                currentRow.Summa = (currentRow.Quantity * currentRow.Cost).RoundAs(2)

            ElseIf e.Column Is CostCol Then

                ' A directly edited Cost also becomes InitialCost when discounts are off. With
                ' discounts on, the percent is derived back: InitialCost 200 and Cost 170 give
                ' (100 × 30) / 200 = 15.00. With InitialCost 0 the percent is left unchanged,
                ' which avoids dividing by zero.
                currentRow.Summa = (currentRow.Quantity * CDec(e.Value)).RoundAs(2)
                If Not DiscountExists Then
                    currentRow.InitialCost = CDec(e.Value)
                ElseIf currentRow.InitialCost <> 0 Then
                    currentRow.Discount = ((100 * (currentRow.InitialCost - CDec(e.Value))) / currentRow.InitialCost).RoundAs(2)
                End If

            ElseIf e.Column Is SummaCol Then

                ' An edited sum changes nothing when quantity is 0; otherwise Cost = Summa /
                ' Quantity, e.g. 510 / 3 = 170. With discounts, the percent is derived from a
                ' known InitialCost, or InitialCost from the percent: 170 × 100 / 85 = 200 for 15.
                ' A 100 percent discount cannot be inverted, so it resets to 0 and InitialCost
                ' becomes Cost.
                If currentRow.Quantity <> 0 Then
                    If DiscountExists Then
                        currentRow.Cost = (CDec(e.Value) / currentRow.Quantity).RoundAs(4)

                        If currentRow.InitialCost <> 0 Then
                            currentRow.Discount = ((100 * (currentRow.InitialCost - currentRow.Cost)) / _
                                                    currentRow.InitialCost).RoundAs(2)
                        ElseIf currentRow.Discount <> 100 Then
                            currentRow.InitialCost = (currentRow.Cost * 100 / (100 - currentRow.Discount)).RoundAs(4)
                        Else
                            currentRow.Discount = 0
                            currentRow.InitialCost = currentRow.Cost
                        End If
                    Else
                        currentRow.Cost = (CDec(e.Value) / currentRow.Quantity).RoundAs(4)
                        currentRow.InitialCost = currentRow.Cost
                    End If
                End If
            End If

            ' The refresh and VAT recalculation run for every column, including those not handled
            ' above such as VAT and account.
            MTIncomeGrid.Grid.RefreshData()
            CalcSummVAT()
        End If
    End Sub

    ''' <summary>
    ''' Opens the cost calculation view only for a saved, posted MT document; otherwise it asks the
    ''' user to save first.
    ''' </summary>
    Private Sub B_OverHeads_Click() Handles B_OverHeads.Click
        If mMTIncome.StoredInDb AndAlso Not mMTIncome.IsDraftOrDeleted Then

            With New MTCostCalculationDataView(mMTIncome.ISN)
                .AllowOperation = Main.BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTCostCalculation, False)
                .Show(False, True)
            End With
        Else
            QuataVik.Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ForReportMustSaveDoc)
        End If
    End Sub

    Private Sub DD_CurrExChngRate_EditValueChanged(sender As Object, isRateChanged As Boolean, e As EditValueChangedEventArgs) Handles DD_CurrExChngRate.EditValueChanged
        If DD_CurrExChngRate.DoValidate Then
            ' Entries use the rate per unit of base: Rate 480 with Base 1 gives 480, and Rate 5
            ' with Base 10 gives 0.5.
            DocParams.ParamCourse = DD_CurrExChngRate.Rate / DD_CurrExChngRate.Base
        End If
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        ' Analytic codes pass straight into the pattern parameters.
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' Adds the journal, create-based-on and jump-to ribbon items according to user permissions.
    ''' BarButtonOperJournal and BarButtonJumpTo are created even when they are not linked, because
    ''' ConstructUI, OnNewAfterSave and AfterStore set IsEnabled on them.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()
        AddRibbonPageGroupActions()

        BarSubItemJournals = New BarSubItem() With {
            .Content = "",
            .Glyph = Settings.GetImage("report_16.png"),
            .LargeGlyph = Settings.GetImage("report_32.png")
        }

        ' The journal permission is checked in the MaterialsSS or ShortLifeItemsSS subsystem,
        ' depending on mode.
        Dim AllowJournalOperations As Boolean =
                If(IsMTIncomeDoc, Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal),
                   Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.ShortLifeItemsSS, NavigationBarCommands.QWOperationsJournal))

        BarButtonOperJournal = New BarButtonItem()
        If AllowJournalOperations Then
            With BarButtonOperJournal
                .Content = If(IsMTIncomeDoc, BusinessObjects.Resources.Resources.MTOperations, BusinessObjects.Resources.Resources.QWOperations)
                .Glyph = Settings.GetImage("report_16.png")
                .LargeGlyph = Settings.GetImage("report_32.png")
            End With

            RibbonPageGroupReportes.ItemLinks.Add(BarButtonOperJournal.CreateLink())

            Dim CreateBarLink As BarItemLink

            ' A second link to the same button goes into the journals submenu, set to merge its
            ' items.
            CreateBarLink = BarButtonOperJournal.CreateLink()
            CreateBarLink.MergeType = BarItemMergeType.MergeItems
            BarSubItemJournals.ItemLinks.Add(CreateBarLink)
        End If

        ' In MT mode the button appears if any one of the listed operations is allowed. In QW mode
        ' only the payment order permission is checked.
        Dim AllowCreateBasedOnDoc As Boolean
        If IsMTIncomeDoc Then
            AllowCreateBasedOnDoc =
                Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PaymentOrder) OrElse
                Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOverheadExp) OrElse
                Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTReturnToSupplier) OrElse
                Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTMove) OrElse
                Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.CashOutputOrder)
        Else
            AllowCreateBasedOnDoc =
                Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PaymentOrder)
        End If
        If AllowCreateBasedOnDoc Then
            BarButtonCreateBasedOnDoc = New BarButtonItem()
            With BarButtonCreateBasedOnDoc
                .Content = Core.Resources.CreateBasedOnDoc
                .KeyGesture = New KeyGesture(Key.Y, CType(ModifierKeys.Control + ModifierKeys.Shift, ModifierKeys))
                .Glyph = Settings.GetImage("doc_based_on_16.png")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png")
            End With
            Me.BarManager.Items.Add(BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink())
        End If

        BarButtonJumpTo = New BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal) Then
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If

        ' The journals submenu is added to the toolbar even when no journal link was put into it.
        Me.BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())
    End Sub

    Private Sub BarButtonOperJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles _
        BarButtonOperJournal.ItemClick
        If IsMTIncomeDoc Then
            ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, MTIncomeDoc)
        Else
            ShowDocReportByISN(NavigationBarCommands.QWOperationsJournal, QWIncomeDoc)
        End If
    End Sub

    ''' <summary>
    ''' Follow-up documents must be based on saved data, so an unsaved or changed document is saved
    ''' first after confirmation; refusing, or a failed save, aborts. A context menu then lists the
    ''' matching document types from the document types directory. Each item is tagged with its type
    ''' code for the click handler.
    ''' </summary>
    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles _
        BarButtonCreateBasedOnDoc.ItemClick

        Try
            If Not QWMTIncomeDoc.StoredInDb OrElse IsChanged Then
                If QuataVik.Core.UI.MessageBox.Show(Core.Resources.ForActionMustSaveDoc, Common.CommonConst.ProgramName,
                                MessageBoxButton.YesNo, MessageBoxImage.Question,
                                MessageBoxResult.No) <> MessageBoxResult.Yes OrElse
                Not SaveDocument(False) Then
                    Exit Sub
                End If
            End If

            If IsMTIncomeDoc Then
                Dim NewDocumentsContextMenu = New ContextMenu() With {
                    .FontFamily = New FontFamily(Settings.GetFontFamily()),
                    .FontSize = Settings.GetFontSize()
                    }

                Dim DocumentList As List(Of DocumentTypesRow) =
                    Main.BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute()

                For Each row As DocumentTypesRow In DocumentList

                    ' MT income offers nine target document types. The Tag keeps fType so
                    ' CreateNewDocuments can switch on it.
                    If CShort(row.fType).Inlist(DocumentType.PayOrdDoc,
                                                DocumentType.MTOverheadExpDoc,
                                                DocumentType.MTImportDeclarationDoc,
                                                DocumentType.MTReturnToSupplierDoc,
                                                DocumentType.MTMoveDoc,
                                                DocumentType.CashOutDoc,
                                                DocumentType.MTExpenseDoc,
                                                DocumentType.MTInvoiceDoc,
                                                DocumentType.MTInvoiceRetailDoc) Then

                        Dim CostItem As MenuItem = New MenuItem()
                        CostItem.Header = row.fComment
                        CostItem.Tag = row.fType
                        AddHandler CostItem.Click, AddressOf CreateNewDocuments
                        NewDocumentsContextMenu.Items.Add(CostItem)
                    End If
                Next

                NewDocumentsContextMenu.ToolTip = Core.Resources.NewDocuments
                NewDocumentsContextMenu.PlacementTarget = Me
                NewDocumentsContextMenu.Placement = PlacementMode.Center
                NewDocumentsContextMenu.VerticalOffset = 0
                NewDocumentsContextMenu.HorizontalOffset = 0
                NewDocumentsContextMenu.IsOpen = True
            Else
                Dim NewDocumentsContextMenu = New ContextMenu() With {
                    .FontFamily = New FontFamily(Settings.GetFontFamily()),
                    .FontSize = Settings.GetFontSize()
                    }

                Dim DocumentList As List(Of DocumentTypesRow) =
                    Main.BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute()

                For Each row As DocumentTypesRow In DocumentList

                    ' QW income offers only payment orders and cash-out orders.
                    If CShort(row.fType).Inlist(DocumentType.PayOrdDoc,
                                                DocumentType.CashOutDoc) Then

                        Dim CostItem As MenuItem = New MenuItem()
                        CostItem.Header = row.fComment
                        CostItem.Tag = row.fType
                        AddHandler CostItem.Click, AddressOf CreateNewDocumentsForQWIncome
                        NewDocumentsContextMenu.Items.Add(CostItem)
                    End If
                Next

                NewDocumentsContextMenu.ToolTip = Core.Resources.NewDocuments
                NewDocumentsContextMenu.PlacementTarget = Me
                NewDocumentsContextMenu.Placement = PlacementMode.Center
                NewDocumentsContextMenu.VerticalOffset = 0
                NewDocumentsContextMenu.HorizontalOffset = 0
                NewDocumentsContextMenu.IsOpen = True
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the chosen follow-up document from the QW income, passing zero amounts and empty
    ''' strings for the remaining arguments.
    ''' </summary>
    Private Sub CreateNewDocumentsForQWIncome(sender As Object, e As RoutedEventArgs)
        Try
            Select Case CType(CType(sender, MenuItem).Tag, DocumentType)
                Case DocumentType.PayOrdDoc
                    CreateNewPayOrdDocCommon(QWIncomeDoc, 0D, 0D, "")
                Case DocumentType.CashOutDoc
                    CreateNewCashOutDocCommon(QWIncomeDoc, "", 0D, 0D, "")
            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Dispatches the menu item's type code to the matching creator, with the MT income as the
    ''' base. Errors go to the common error handler.
    ''' </summary>
    Private Sub CreateNewDocuments(sender As Object, e As RoutedEventArgs)
        Try
            Select Case CType(CType(sender, MenuItem).Tag, DocumentType)
                Case DocumentType.MTOverheadExpDoc
                    CreateNewMTOverHeadExpDocCommon(MTIncomeDoc)
                Case DocumentType.MTImportDeclarationDoc
                    CreateNewMTImportDeclarationDocCommon(MTIncomeDoc)
                Case DocumentType.MTReturnToSupplierDoc
                    CreateNewMTReturnToSupplierDocCommon(MTIncomeDoc)
                Case DocumentType.PayOrdDoc
                    CreateNewPayOrdDocCommon(MTIncomeDoc, 0D, 0D, "")
                Case DocumentType.MTMoveDoc
                    CreateNewMTMoveDocCommon(MTIncomeDoc)
                Case DocumentType.CashOutDoc
                    CreateNewCashOutDocCommon(MTIncomeDoc, "", 0D, 0D, "")
                Case DocumentType.MTExpenseDoc
                    CreateNewMTExpenseDocCommon(MTIncomeDoc)
                Case DocumentType.MTInvoiceDoc
                    CreateNewMTInvoiceDocCommon(MTIncomeDoc)
                Case DocumentType.MTInvoiceRetailDoc
                    CreateNewMTInvoiceRetailDocCommon(MTIncomeDoc, True)
            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub


    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles _
        BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal on this document, using its date as both ends of the
        ' range.
        JumpToDocInJournal(QWMTIncomeDoc.ISN, QWMTIncomeDoc.DocType, QWMTIncomeDoc.DocDate, QWMTIncomeDoc.DocDate,
                           "ALLDOCUMENT")
    End Sub

    ''' <summary>
    ''' Copies control values back into the typed document before storing. Rows are copied into a
    ''' cleared MTList, so the stored order matches the grid.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)

        If IsMTIncomeDoc Then
            With MTIncomeDoc
                .DocNum = BE_DocNum.Text
                ' An empty date control stores Nothing as the date.
                If DC_Date.EditValue IsNot Nothing Then
                    .DocDate = DC_Date.EditValue
                Else
                    .DocDate = Nothing
                End If
                .Storage = DD_Storage.Code
                .CurrCode = DD_CurrCode.Code
                .CurrExChngRate = DD_CurrExChngRate.Rate
                .CurrExChngBase = DD_CurrExChngRate.Base
                .PartnerCode = DD_PartnerCode.Code
                .PartnerName = TE_PartnerName.Text
                .PartnerSyntAcc = DD_PartnerSyntAcc.Code
                .PrePaymentSyntAcc = DD_PrePaymentSyntAcc.Code
                If .ParamAnalyticsCount <> 0 Then
                    .AnalyticGroup1 = DD_AnalyticGroup1.Code
                    If .ParamAnalyticsCount = 2 Then
                        .AnalyticGroup2 = DD_AnalyticGroup2.Code
                    End If
                End If
                .InvoiceNumber = TE_InvoiceNumber.Text
                .InvoiceDate = DC_InvoiceDate.EditValue

                If DBParticipateInETL Then
                    .ETLState = DD_ETLState.Code
                End If

                .Comment = CB_Comment.Text
                .MaxRowId = maxRowId
                .MTIncomeType = DD_MTIncomeType.Code
                .VATType = DD_VATType.Code
                .IncludeVATInCost = CEC_IncludeVATInCost.IsChecked
                .MTList.Clear()
                For Each row As MTIncome.MTIncomeSpecificationRow In MTIncomesList
                    .MTList.Add(row)
                Next
                .Discount = CE_DiscountPercent.Value
                .SummVAT = CE_SummVAT.Value
                .Trust = TE_Trust.Text
                .Mediator = CB_Mediator.Text
                .Machine = TE_Machine.Text
                .Chief = TE_Chief.Text
                .Allower = CB_Allower.Text
                .Response = TE_Response.Text

                ' Hand-edited entries replace the document's entry list row by row. Any other
                ' entry state sets RegenerateEntries, so the entries are rebuilt on store.
                If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                    .SetNewEntryList()
                    For Each row In Me.GLE_Entries.EntriesRows
                        .AddNewEntry(row)
                    Next
                Else
                    sr.RegenerateEntries = True
                End If

                If .HasExtension Then FillExtension(.Extension)
            End With
        Else
            ' The QW branch mirrors the MT one without storage, discount, machine, ETL and
            ' extension fields.
            With QWIncomeDoc
                .DocNum = BE_DocNum.Text
                If DC_Date.EditValue IsNot Nothing Then
                    .DocDate = DC_Date.EditValue
                Else
                    .DocDate = Nothing
                End If
                .Department = DD_Department.Code
                .ResponsePersonCode = DD_ResponsePersonCode.Code
                .CurrCode = DD_CurrCode.Code
                .CurrExChngRate = DD_CurrExChngRate.Rate
                .CurrExChngBase = DD_CurrExChngRate.Base
                .PartnerCode = DD_PartnerCode.Code
                .PartnerName = TE_PartnerName.Text
                .PartnerSyntAcc = DD_PartnerSyntAcc.Code
                .PrePaymentSyntAcc = DD_PrePaymentSyntAcc.Code
                If .ParamAnalyticsCount <> 0 Then
                    .AnalyticGroup1 = DD_AnalyticGroup1.Code
                    If .ParamAnalyticsCount = 2 Then
                        .AnalyticGroup2 = DD_AnalyticGroup2.Code
                    End If
                End If
                .InvoiceNumber = TE_InvoiceNumber.Text
                .InvoiceDate = DC_InvoiceDate.EditValue
                .Comment = CB_Comment.Text
                .QWIncomeType = DD_MTIncomeType.Code
                .VATType = DD_VATType.Code
                .IncludeVATInCost = CEC_IncludeVATInCost.IsChecked
                .MaxRowId = maxRowId
                .MTList.Clear()
                For Each row As MTIncome.MTIncomeSpecificationRow In MTIncomesList
                    .MTList.Add(row)
                Next
                .SummVAT = CE_SummVAT.Value
                .Trust = TE_Trust.Text
                .Mediator = CB_Mediator.Text
                .Chief = TE_Chief.Text
                .Allower = CB_Allower.Text
                .Response = TE_Response.Text

                If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                    .SetNewEntryList()
                    For Each row In Me.GLE_Entries.EntriesRows
                        .AddNewEntry(row)
                    Next
                Else
                    sr.RegenerateEntries = True
                End If

            End With
        End If

    End Sub

    ''' <summary>
    ''' Runs after storing. It advances the suggested number and detaches the discount handler,
    ''' which OnNewAfterSave re-attaches. It then refreshes the data view panel and enables the
    ''' journal and jump buttons.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As QuataVik.Core.StoreRequest, isNewDocument As Boolean)

        Dim currentDoc As Document = QWMTIncomeDoc

        If IsMTIncomeDoc Then
            ' Only a save under the currently suggested number advances the suggestion, to the
            ' saved number's NextDocNum. A hand-typed number leaves the suggestion unchanged, and
            ' Trim makes padding irrelevant to the comparison.
            If Main.BOS.Params.MTIncomeNumber.Trim = currentDoc.DocNum.Trim Then
                Main.BOS.Params.MTIncomeNumber = currentDoc.DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If
            RemoveHandler CE_DiscountPercent.EditValueChanged, AddressOf CE_DiscountPercent_EditValueChanged
        ElseIf Main.BOS.Params.QWIncomeNumber.Trim = currentDoc.DocNum.Trim Then
            Main.BOS.Params.QWIncomeNumber = currentDoc.DocNum.NextDocNum(CommonConst.gLenDocNum)
        End If

        WriteInHistory()

        ' When no panel is found for dvpID, no list is refreshed.
        Dim DVP As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
        If DVP IsNot Nothing Then

            ' Documents created from a received tax invoice refresh the panel row of their base
            ' document when BaseISN is set. All others refresh by their own ISN.
            If Me.IsCreateFromReceivedTaxInvoiceDoc Then
                If currentDoc.BaseISN <> Nothing Then
                    DVP.Update(currentDoc.BaseISN, True)
                Else

                    DVP.Update(currentDoc.ISN, True)
                End If
            Else

                DVP.Update(currentDoc.ISN, True)
            End If
        End If

        ' A saved document now has a journal entry and a location to jump to.
        BarButtonOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) _
        Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        ' Regenerates the entries without storing the document and, when that succeeds, reloads
        ' the entries control.
        If RegenerateEntriesWithoutStore() Then RefreshEntriesControlFromDocument()
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        ' Unlike LoadDataToControls, this assigns the stored list without cloning its rows.
        GLE_Entries.EntriesRows = QWMTIncomeDoc.GetStoredEntriesList()
    End Sub

    ''' <summary>
    ''' Maps document field names to the controls that show them; names not listed return Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "MTList"
                Return MTIncomeGrid
            Case "SummVAT"
                Return CE_SummVAT
            Case "PartnerCode"
                Return DD_PartnerCode
            Case "PartnerSyntAcc"
                Return DD_PartnerSyntAcc
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "EntriesEngine"
                Return GLE_Entries
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub onPrintPreview(template As PrintTemplate, mode As PrintMode)
        ' Unsaved, draft or deleted documents are printed with PartnerID set to -1.
        If Not QWMTIncomeDoc.StoredInDb OrElse QWMTIncomeDoc.IsDraftOrDeleted Then
            QWMTIncomeDoc.PartnerID = -1
        End If
        PrintPreview(QWMTIncomeDoc, template, mode)
    End Sub

    ''' <summary>
    ''' Printing is allowed both for saved documents and for new ones.
    ''' </summary>
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        ' Print templates come from the "D" templates cache for this document type.
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(QWMTIncomeDoc.DocType)
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        ' The default template comes from the same cache and document type.
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(QWMTIncomeDoc.DocType)
    End Function

    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

End Class
