' Edits a fixed-asset inventory card together with its purchase document. The document object is
' either a plain InvNum purchase or an FAPPP_PurchasePutting (purchase and putting into
' operation), and IsPPPDoc records which property setter ran last. ConstructUI builds the editors
' and ribbon items from Folder, the group-purchase flag and the analytics count; OnNew, OnEdit and
' OnView then fill the editors through LoadDataToControls and set which ones are read-only. Change
' handlers carry defaults between editors (type to life and accounts, department to person and
' expense account, financial to tax values, dates and analytics to DocParams). On save,
' FillDocument copies the editors into the document and may switch its kind, and AfterStore
' advances the numbering counters and refreshes the journal panel. In group-purchase mode a
' quantity expands one starting inventory code into a list of consecutive codes, and entries are
' generated instead of edited.
Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Ribbon
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core.BusinessObjectsBase
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.WPFClient.Control
Imports QuataVik.Accountant.WPFClient.modDocumentWindow
Imports QuataVik.Accountant.BusinessObjects.Resources

''' <summary>
''' Overrides the lifecycle hooks of EntriesDocumentWindow (ConstructUI, OnNew, OnEdit, OnView,
''' FillDocument, AfterStore, ReLoadDocument). Both document property setters also assign the base
''' Doc, so Doc always holds the object that was assigned last.
''' </summary>
Public Class InvNumDocumentWindow
    Inherits EntriesDocumentWindow

    ''' <summary>
    ''' Public field that the caller sets before ConstructUI. Only FolderInvNum and FolderDocuments
    ''' are tested in this class. FolderInvNum selects the card caption and help topics, allows the
    ''' optional exploitation date on an unsaved card, and enables the PUR/PPP switch in
    ''' FillDocument. FolderDocuments makes AfterStore refresh the panel by document ISN.
    ''' </summary>
    Public Folder As CardFolder

    ''' <summary>
    ''' True after PPP_InvNumDoc is set and False after PUR_InvNumDoc is set. Every choice between
    ''' the two document kinds reads this flag, including PPP_Or_PUR_InvNumDoc, numbering and help.
    ''' </summary>
    Private IsPPPDoc As Boolean

    Private mPUR_InvNum As InvNum
    ''' <summary>
    ''' ConstructUI dereferences the current document at once, so one of the two document properties
    ''' must be assigned before the UI is built. Setting this one clears IsPPPDoc and hands the
    ''' object to Doc.
    ''' </summary>
    Public Property PUR_InvNumDoc() As InvNum
        Get
            Return mPUR_InvNum
        End Get
        Set(ByVal value As InvNum)
            mPUR_InvNum = value
            IsPPPDoc = False
            Doc = value
        End Set
    End Property

	Private mPPP_InvNum As FAPPP_PurchasePutting
    ''' <summary>
    ''' Counterpart of PUR_InvNumDoc that sets IsPPPDoc. The other backing field is left as it was,
    ''' so after a switch only IsPPPDoc decides which object is in use.
    ''' </summary>
    Public Property PPP_InvNumDoc() As FAPPP_PurchasePutting
	    Get
		    Return mPPP_InvNum
	    End Get
	    Set
		    mPPP_InvNum = Value
		    IsPPPDoc = True
		    Doc = Value
	    End Set
    End Property

    ''' <summary>
    ''' Single access point used throughout the window. The choice depends on IsPPPDoc alone, and
    ''' the PPP object is handed out typed as InvNum.
    ''' </summary>
    Private ReadOnly Property PPP_Or_PUR_InvNumDoc() As InvNum
	    Get
		    If IsPPPDoc Then
			    Return PPP_InvNumDoc
		    Else
			    Return PUR_InvNumDoc
		    End If
	    End Get
    End Property

    ''' <summary>
    ''' Reassigns through the property that matches the current kind, so IsPPPDoc and Doc stay in
    ''' step. DirectCast throws if the reloaded object is of the other type.
    ''' </summary>
    Protected Overrides Sub ReLoadDocument(ByVal ReLoadedDoc As PersistableObject)
        If IsPPPDoc Then 
            PPP_InvNumDoc = DirectCast(ReLoadedDoc, FAPPP_PurchasePutting)
        Else
            PUR_InvNumDoc = DirectCast(ReLoadedDoc, InvNum)
        End If
    End Sub

    ''' <summary>
    ''' Set by the caller before ConstructUI. It decides whether the range, quantity and
    ''' generate-entries editors exist and whether the Transactions tab with the entries grid
    ''' exists. Later methods assume the same value, so it has to stay fixed once the UI is built.
    ''' </summary>
    Private mGroupPurchase As Boolean = False
    Public WriteOnly Property GroupPurchase() As Boolean
        Set
            mGroupPurchase = Value
        End Set
    End Property

    ''' <summary>
    ''' Codes built by UpdateFAInvNumsRange and attached to the document in FillDocument. AfterStore
    ''' advances NextInvNum past the last code in it. Outside group mode nothing fills the list, so
    ''' AfterStore falls back to the document's own code.
    ''' </summary>
    Private mListOfInvNumCodes As New List(Of String)

    ''' <summary>
    ''' When set, OnNew keeps an inventory code and income date that the document already carries,
    ''' and skips the usual number proposal and date defaults.
    ''' </summary>
    Private mPurchaseFromStockTaking As Boolean = False
    Public WriteOnly Property PurchaseFromStockTaking() As Boolean
        Set
            mPurchaseFromStockTaking = Value
        End Set
    End Property

    ''' <summary>
    ''' In the card folder the caption is a fixed resource that depends on group mode; in any other
    ''' folder it is the document's decoded description.
    ''' </summary>
    Protected Overrides ReadOnly Property Caption() As String
        Get
            Select Case Folder
                Case CardFolder.FolderInvNum
                    If mGroupPurchase Then
                        Return BusinessObjects.Resources.Resources.FAGroupPurchase
                    Else
                        Return BusinessObjects.Resources.Resources.FAFixedAsset
                    End If
                Case Else
                    Return PPP_Or_PUR_InvNumDoc.Decode(True)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Four help topics: in the card folder the group flag chooses between two, and in other
    ''' folders the document kind chooses between the other two.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID() As String
        Get
            If Folder = CardFolder.FolderInvNum Then
                If mGroupPurchase Then
                    Return "FixedAssets_OperationsFAGroup"
                Else
                    Return "FixedAssets_Lists_InvNums"
                End If
            Else
                If IsPPPDoc Then
                    Return "FixedAssets_Documents_PurchaseAndPuttingIntoOperation"
                Else
                    Return "FixedAssets_Documents_Purchase"
                End If
            End If
        End Get
    End Property

#Region " Header "
    ''' <summary>
    ''' Header editors created in ConstructUI; the ones declared WithEvents have handlers further
    ''' down. BE_FAInvNumEnd, CE_Quantity, CEC_GenerateEntries, DC_DateExplant, the two analytic
    ''' drop-downs and GLE_Entries are created only under conditions, and stay Nothing when their
    ''' condition in ConstructUI is false.
    ''' </summary>
    Private WithEvents BE_FAInvNum As ButtonEditExt

    Private WithEvents TE_Caption As DevExpress.Xpf.Editors.TextEdit

    Private TE_FullCaption As TextEditExt
	Private TE_FAInvNumCard As DevExpress.Xpf.Editors.TextEdit

    Private WithEvents DD_FAType As DropDownControl

    Private WithEvents DC_IncomeDate As DateEditControl
    ''' <summary>
    ''' Created only for a PPP document, where it is required, or for an unsaved card in the card
    ''' folder, where it is optional. In the optional case FillDocument uses whether it holds a date
    ''' to pick the document kind.
    ''' </summary>
    Private WithEvents DC_DateExplant As DateEditControl

    Private WithEvents BE_DocNum As ButtonEditExt

    Private WithEvents DD_PartnerCode As DropDownControl
    Private DD_PartnerSyntAcc As DropDownControl

    Private WithEvents CE_Quantity As PopupCalcEditExt
    ''' <summary>
    ''' Read-only display of the last code in the group range; UpdateFAInvNumsRange writes it.
    ''' </summary>
    Private BE_FAInvNumEnd As TextEditExt
    Private CEC_GenerateEntries As CheckEditExt

    Private TE_InvoiceNumber As TextEditExt
    Private DC_InvoiceDate As DateEditControl

    Private WithEvents DD_FADepartment As DropDownControl
    Private DD_ResponsePerson As DropDownControl
    Private DD_VatType As DropDownControl

    Private WithEvents CE_FinUslLife As PopupCalcEditExt
    Private WithEvents CE_FinBalSum As PopupCalcEditExt
    Private WithEvents CE_FinDepSum As PopupCalcEditExt
    Private CE_FinLiqSum As PopupCalcEditExt
    Private CEC_FinIsDepreciate As CheckEditExt

    Private CE_TaxUslLife As PopupCalcEditExt
    Private CE_TaxBalSum As PopupCalcEditExt
    Private CE_TaxDepSum As PopupCalcEditExt
    Private CE_TaxLiqSum As PopupCalcEditExt
    Private CEC_TaxIsDepreciate As CheckEditExt

    Private DD_BalSyntAccount As DropDownControl
    Private DD_DepSyntAccount As DropDownControl
    Private DD_ExpSyntAccount As DropDownControl

    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl

    Private CE_MakeYear As PopupCalcEditExt
    Private TE_SerialNumber As DevExpress.Xpf.Editors.TextEdit
    Private TE_Passport As DevExpress.Xpf.Editors.TextEdit
    Private TE_Brand As DevExpress.Xpf.Editors.TextEdit
    Private TE_Description As DevExpress.Xpf.Editors.TextEdit
    Private DDC_Maker As DropDownCommentControl

    Private WithEvents GLE_Entries As EntriesControl
#End Region

    ''' <summary>
    ''' Set by FillDocument when the current save replaced the document with the other kind. For a
    ''' new document, AfterStore uses them to also check the counter of the kind that was in use
    ''' before the switch.
    ''' </summary>
    Private IsChangePUR_To_PPP As Boolean
    Private IsChangePPP_To_PUR As Boolean

    ''' <summary>
    ''' Builds the layout in a fixed order: ribbon; inventory number (a start/end range plus
    ''' quantity in group mode); names and dates; classifiers; then the General, Calculations,
    ''' Accounts and Additional tabs, and Transactions outside group mode. The current document's
    ''' StoredInDb, ParamAnalyticsCount and DocType shape the layout, so the document must already
    ''' be set.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' Reports, journal and jump-to act on a stored document, so they start disabled for a new
        ' one; AfterStore enables them after the first save.
        If Not PPP_Or_PUR_InvNumDoc.StoredInDb Then
            BarButtonFAOperReport.IsEnabled = False
            BarButtonFADocsJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        If mGroupPurchase Then
            ' The range start and its read-only end share one row, and changing the quantity
            ' recomputes the end. The length 12 given here is the same 12 that
            ' UpdateFAInvNumsRange and AfterStore pass to NextDocNum.
            Dim LayoutGroupQuantity As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
            BE_FAInvNum = AddButtonEditControl(LayoutGroupQuantity, BusinessObjects.Resources.Resources.FAInvNumsRange, True, 12)
            BE_FAInvNum.AllowMagicButton = True
            BE_FAInvNum.MagicToolTip = Core.Resources.DocNextNumbers
            BE_FAInvNumEnd = AddStringControl(LayoutGroupQuantity, "", True, 12)
            BE_FAInvNumEnd.IsReadOnly = True
            CE_Quantity = AddNumericControl(Nothing, BusinessObjects.Resources.Resources.FAQuantity, True, 4)
        Else
            BE_FAInvNum = AddButtonEditControl(Nothing, BusinessObjects.Resources.Resources.FAInvNum, True, 12)
            BE_FAInvNum.AllowMagicButton = True
            BE_FAInvNum.MagicToolTip = Core.Resources.DocNextNumbers
        End If

        TE_Caption = AddStringControl(Nothing, Core.Resources.Name, True)
        TE_FullCaption = AddStringControl(Nothing, Core.Resources.FullCaption, False)

        Dim LayoutGroupHeader As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_IncomeDate = AddDateControl(LayoutGroupHeader, Core.Resources.IncomeDate, True)
		' The exploitation date is shown and required for PPP. For an unsaved card in the card
		' folder it is shown but optional, and filling it or leaving it empty later decides in
		' FillDocument whether the saved document is PPP or a plain purchase.
		If IsPPPDoc OrElse (Folder = CardFolder.FolderInvNum AndAlso Not PPP_Or_PUR_InvNumDoc.StoredInDb) Then
			DC_DateExplant = AddDateControl(LayoutGroupHeader, BusinessObjects.Resources.Resources.ExploitationDate, IsPPPDoc)
		End If

        DD_FAType = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAType, True, New FATypesListDataView(, True))
        DD_FADepartment = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAWhereabouts, True, New FADepartmentsListDataView)
        DD_ResponsePerson = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAPersonInCharge, True, New EmployeesDataView(True, , True), True)
        If mGroupPurchase Then
            ' Exists only in group mode, where no entries grid is built. FillDocument copies its
            ' state to sr.RegenerateEntries.
            CEC_GenerateEntries = AddBooleanControl(Nothing, BusinessObjects.Resources.Resources.MagicToolTip)
        End If

        ' Partner account list; it starts unrestricted. BindPartnerSyntAccDataView swaps it for a
        ' partner-identified list once a partner is chosen.
        Dim ChartOfAccountsDirectoryView As New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All)

        Dim TabControlMain As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)

        Dim LayoutGroupGeneral As LayoutGroup = AddTabedGroup(TabControlMain, Core.Resources.General)

        TE_FAInvNumCard = AddStringControl(LayoutGroupGeneral, BusinessObjects.Resources.Resources.FACard, False, 8)
        BE_DocNum = AddButtonEditControl(LayoutGroupGeneral, Core.Resources.DocNumber, False, CommonConst.gLenDocNum)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        DD_PartnerCode = AddDropDownControl(LayoutGroupGeneral, Core.Resources.Supplier, False, New PartnersDataView(ShowPartnersModeType.CodeCaption), True)
        DD_PartnerSyntAcc = AddDropDownControl(LayoutGroupGeneral, BusinessObjects.Resources.Resources.MatakararAccount, False, ChartOfAccountsDirectoryView)
        ' Analytic drop-downs follow ParamAnalyticsCount: none for 0, group 1 for any other value,
        ' and group 2 as well only when the count is exactly 2. OnView, LoadDataToControls and
        ' FillDocument repeat the same test before touching them.
        If PPP_Or_PUR_InvNumDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(LayoutGroupGeneral, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView(, , True))
            If PPP_Or_PUR_InvNumDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(LayoutGroupGeneral, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView(, , True))
            End If
        End If

		Dim LayoutGroupInvoice As LayoutGroup = AddLayoutGroup(LayoutGroupGeneral, LayoutGroupView.Group, Orientation.Horizontal, "")
		TE_InvoiceNumber = AddStringControl(LayoutGroupInvoice, BusinessObjects.Resources.Resources.InvoiceNumber, False, 20)
		DC_InvoiceDate = AddDateControl(LayoutGroupInvoice, Core.Resources.DateShort, False, False)

		DD_VatType = AddDropDownControl(LayoutGroupGeneral, Core.Resources.AAH, False, New VATShortTypesDataView())

		Dim LayoutGroupCalculation As LayoutGroup = AddTabedGroup(TabControlMain, BusinessObjects.Resources.Resources.FACalculations)
		Dim LayoutGroupCalculationSubGroups As LayoutGroup = AddLayoutGroup(LayoutGroupCalculation, LayoutGroupView.Group, Orientation.Horizontal, "")
        LayoutGroupCalculationSubGroups.VerticalAlignment = VerticalAlignment.Top
		LayoutGroupCalculationSubGroups.HorizontalAlignment = HorizontalAlignment.Left

		Dim LayoutGroupFin As LayoutGroup = AddLayoutGroup(LayoutGroupCalculationSubGroups, LayoutGroupView.GroupBox, Orientation.Vertical, BusinessObjects.Resources.Resources.FAFinancial)
		' Financial editors are labelled. The tax editors below are added with empty labels in the
		' same order: life, initial value, depreciation, liquidation value and depreciation flag.
		CE_FinUslLife = AddNumericControl(LayoutGroupFin, BusinessObjects.Resources.Resources.FADeadline, True, 4)
		CE_FinBalSum = AddNumericControl(LayoutGroupFin, BusinessObjects.Resources.Resources.FAInitialValue, True, 16, 2)
		CE_FinDepSum = AddNumericControl(LayoutGroupFin, BusinessObjects.Resources.Resources.FADeprecValue, False, 16, 2)
		CE_FinLiqSum = AddNumericControl(LayoutGroupFin, BusinessObjects.Resources.Resources.LiquidationValue, False, 16, 2)

        CEC_FinIsDepreciate = AddBooleanControl(LayoutGroupFin, BusinessObjects.Resources.Resources.IsDepreciateSign)

        Dim LayoutGroupTax As LayoutGroup = AddLayoutGroup(LayoutGroupCalculationSubGroups, LayoutGroupView.GroupBox, Orientation.Vertical, BusinessObjects.Resources.Resources.FATax)
		CE_TaxUslLife = AddNumericControl(LayoutGroupTax, "", False, 4)
		CE_TaxBalSum = AddNumericControl(LayoutGroupTax, "", False, 16, 2)
		CE_TaxDepSum = AddNumericControl(LayoutGroupTax, "", False, 16, 2)
		CE_TaxLiqSum = AddNumericControl(LayoutGroupTax, "", False, 16, 2)

        CEC_TaxIsDepreciate = AddBooleanControl(LayoutGroupTax, "")

        ' Asset account lists leave out partner-identified accounts unless the
        ' ShowPartIdentAccounts parameter is set, unlike the partner account list built above,
        ' which always includes every account type.
        Dim ChartOfAccountsListDataView As New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(Main.BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent))

        Dim LayoutGroupAccounts As LayoutGroup = AddTabedGroup(TabControlMain, BusinessObjects.Resources.Resources.Accounts)
		Dim LayoutGroupAccountsFin As LayoutGroup = AddLayoutGroup(LayoutGroupAccounts, LayoutGroupView.GroupBox, Orientation.Vertical, BusinessObjects.Resources.Resources.FAFinancial)
		DD_BalSyntAccount = AddDropDownControl(LayoutGroupAccountsFin, BusinessObjects.Resources.Resources.FAFirstCostAcc, False, ChartOfAccountsListDataView)
		DD_DepSyntAccount = AddDropDownControl(LayoutGroupAccountsFin, BusinessObjects.Resources.Resources.FAAmortAcc, False, ChartOfAccountsListDataView)
        DD_ExpSyntAccount = AddDropDownControl(LayoutGroupAccountsFin, BusinessObjects.Resources.Resources.ExpAcc, False, ChartOfAccountsListDataView)

        Dim LayoutGroupAdditional As LayoutGroup = AddTabedGroup(TabControlMain, Core.Resources.Additional)
		CE_MakeYear = AddNumericControl(LayoutGroupAdditional, BusinessObjects.Resources.Resources.FAMakeYear, False, 4, , , False)
        TE_SerialNumber = AddStringControl(LayoutGroupAdditional, BusinessObjects.Resources.Resources.FASerialNumber, False, 20)
        TE_Passport = AddStringControl(LayoutGroupAdditional, BusinessObjects.Resources.Resources.FAPassport, False, 25)
        TE_Brand = AddStringControl(LayoutGroupAdditional, BusinessObjects.Resources.Resources.FABrand, False, 20)
		TE_Description = AddStringControl(LayoutGroupAdditional, BusinessObjects.Resources.Resources.FADescr, False, 255)
        DDC_Maker = AddDropDownCommentControl(LayoutGroupAdditional, BusinessObjects.Resources.Resources.FAMaker, False, New CodeCaptionPairsDataView("STDCOMM"), 50)

		' Pattern parameters start from the hosting environment's current date and the NCC of
		' Main.BOS. The date and analytic handlers below update this instance, and the entries
		' grid is handed the same object.
		DocParams = New PatternParams(Settings.HostingEnvironment().CurrentDate, Main.BOS.NCC)

		If Not mGroupPurchase Then
			Dim LayoutGroupEntries As LayoutGroup = AddTabedGroup(TabControlMain, BusinessObjects.Resources.Resources.Transactions)
			GLE_Entries = AddEntriesControl(LayoutGroupEntries)

			'Чтобы в листе проводок нельзя было открыть диалог создания документа на основании
			GLE_Entries.AllowPattern = False
			'Устанавливаем ParamDate и Ncc для проводок по шаблону
			GLE_Entries.DocParams = DocParams
		Else
			' With no entries grid in group mode, the base window's save, save-and-new, draft and
			' reload buttons are hidden. PreviewKeyDown also swallows the matching keyboard
			' shortcuts.
			InnerBarButtonSave.IsVisible = False
			InnerBarButtonSaveAndNew.IsVisible = False
			InnerBarButtonDraft.IsVisible = False
			InnerBarButtonReload.IsVisible = False
        End If

		' Window settings are restored under a key built from DocType, so each document type keeps
		' its own stored settings.
		MinWidth = SizeCalculator.Width(650)
		MinHeight = SizeCalculator.Height(320)
		RegistryKey = PPP_Or_PUR_InvNumDoc.DocType.ToString
		RestoreSettings(700.0R, 530.0R)
    End Sub

    ''' <summary>
    ''' Prepares a new document. It resets the entries grid or sets the quantity, loads the
    ''' document's values and proposes a document number. Except in the stock-taking case, it also
    ''' proposes a fresh inventory number and defaults the dates while the name is still empty.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        If Not mGroupPurchase Then
            GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        Else
            ' A document created from a received tax invoice already carries a quantity; otherwise
            ' the quantity starts at one asset. Setting EditValue raises
            ' CE_Quantity_EditValueChanged, which rebuilds the code range.
            If IsCreateFromReceivedTaxInvoiceDoc AndAlso PUR_InvNumDoc IsNot Nothing Then
                CE_Quantity.EditValue = CDec(PUR_InvNumDoc.Quantity)
            Else
                CE_Quantity.EditValue = 1
            End If
        End If

        ' Loading comes before the number proposals, so the proposed numbers replace the loaded
        ' document numbers instead of being overwritten by them.
        LoadDataToControls()
        SetNextDocumentNumber()


        ' Only a blank inventory code is replaced, and the income date is defaulted only when the
        ' document has no DateIn. Exit Sub then skips the unconditional proposal and the date
        ' defaults further down.
        If mPurchaseFromStockTaking Then        ' Если приходуется ненайденное на инвентаризации
            If String.IsNullOrWhiteSpace(CType(BE_FAInvNum.EditValue, String)) Then
                SetNextFAInvNumNumber()
            End If
            ' Comparing a Date with Nothing tests for the type's default value, meaning the date
            ' was never set.
            If PUR_InvNumDoc.DateIn = Nothing Then
                DC_IncomeDate.EditValue = Settings.HostingEnvironment().CurrentDate
            End If

            Exit Sub
        End If

        SetNextFAInvNumNumber()

        ' Dates are defaulted only while the name is empty; a prefilled name leaves the loaded
        ' dates untouched. For PPP the exploitation date copies the income date that has just been
        ' set.
        If String.IsNullOrWhiteSpace(CType(TE_Caption.EditValue, String)) Then
            DC_IncomeDate.EditValue = Settings.HostingEnvironment().CurrentDate
            DC_InvoiceDate.EditValue = Settings.HostingEnvironment().CurrentDate
            If IsPPPDoc Then 
                DC_DateExplant.EditValue = DC_IncomeDate.EditValue
            End If
		End If

    End Sub

	''' <summary>
	''' Save-and-new: a fresh object of the same kind is assigned before the base call, so Doc
	''' already points at it. This method then re-proposes both numbers and reloads the sums and
	''' depreciation flags from the new object.
	''' </summary>
	Protected Overrides Sub OnNewAfterSave()
		If IsPPPDoc Then
			PPP_InvNumDoc = New FAPPP_PurchasePutting(Main.BOS)
		Else
			PUR_InvNumDoc = New InvNum(Main.BOS)
		End If

		MyBase.OnNewAfterSave()

		SetNextFAInvNumNumber()
		SetNextDocumentNumber()

		With PPP_Or_PUR_InvNumDoc
			CE_FinBalSum.EditValue = .FinBalSum
			CE_FinDepSum.EditValue = .FinDepSum
			CE_FinLiqSum.EditValue = .FinLiqSum
			CEC_FinIsDepreciate.IsChecked = .FinIsDepreciate

			CE_TaxBalSum.EditValue = .TaxBalSum
			CE_TaxDepSum.EditValue = .TaxDepSum
			CE_TaxLiqSum.EditValue = .TaxLiqSum
			CEC_TaxIsDepreciate.IsChecked = .TaxIsDepreciate
		End With

		' Passing False unlocks the date, department, person and calculation editors. The
		' inventory number also unlocks because the new object is not yet stored.
		SetReadOnlyOnEditOnNewAfterSave(False)

		GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)

		' The new object has not been stored, so the buttons that need a stored document are
		' disabled again, just as ConstructUI does for an unsaved document.
		BarButtonFAOperReport.IsEnabled = False
		BarButtonFADocsJournal.IsEnabled = False
		BarButtonJumpTo.IsEnabled = False
	End Sub

	''' <summary>
	''' A document that is neither a draft nor deleted gets its dates, department, person and
	''' calculation fields locked; the other header fields stay editable. Focus goes to the name
	''' editor when the window activates.
	''' </summary>
	Protected Overrides Sub OnEdit()
		MyBase.OnEdit()

		LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(Not PPP_Or_PUR_InvNumDoc.IsDraftOrDeleted)

		SetFocusOnActivation = TE_Caption

		WriteInHistory()
	End Sub

	''' <summary>
	''' View mode locks everything. The shared helper locks the posting-related fields, and this
	''' method locks the remaining header editors and the entries grid.
	''' </summary>
	Protected Overrides Sub OnView()
		MyBase.OnView()

		LoadDataToControls()

		SetReadOnlyOnEditOnNewAfterSave(True)
		TE_FAInvNumCard.IsReadOnly = True
		TE_Caption.IsReadOnly = True
		TE_FullCaption.IsReadOnly = True

		BE_DocNum.IsReadOnly = True

		DD_FAType.IsReadOnly = True
		DD_PartnerCode.IsReadOnly = True
        DD_PartnerSyntAcc.IsReadOnly = True
		TE_InvoiceNumber.IsReadOnly = True
		DC_InvoiceDate.IsReadOnly = True
		DD_VatType.IsReadOnly = True

		DD_BalSyntAccount.IsReadOnly = True
		DD_DepSyntAccount.IsReadOnly = True
		DD_ExpSyntAccount.IsReadOnly = True

		' Same ParamAnalyticsCount test as in ConstructUI, so only drop-downs that were created
		' are touched.
		If PPP_Or_PUR_InvNumDoc.ParamAnalyticsCount <> 0 Then
			DD_AnalyticGroup1.IsReadOnly = True
			If PPP_Or_PUR_InvNumDoc.ParamAnalyticsCount = 2 Then		
				DD_AnalyticGroup2.IsReadOnly = True
			End If
		End If

		CE_MakeYear.IsReadOnly = True
        TE_SerialNumber.IsReadOnly = True
        TE_Passport.IsReadOnly = True
		TE_Brand.IsReadOnly = True
        TE_Description.IsReadOnly = True
        DDC_Maker.IsReadOnly = True

		GLE_Entries.IsReadOnly = True
	End Sub

    ''' <summary>
    ''' The argument sets the lock on the dates, department, person and calculation editors. The
    ''' inventory number follows its own rule: it is locked whenever the document is stored,
    ''' whatever the argument.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        BE_FAInvNum.IsReadOnly = PPP_Or_PUR_InvNumDoc.StoredInDb
        DC_IncomeDate.IsReadOnly = OnEdit
        DD_FADepartment.IsReadOnly = OnEdit
        DD_ResponsePerson.IsReadOnly = OnEdit
		' The Nothing test covers a stored card in the card folder, for which ConstructUI created
		' no exploitation-date editor.
		If IsPPPDoc OrElse DC_DateExplant IsNot Nothing Then	
			DC_DateExplant.IsReadOnly = OnEdit
		End If

        CE_FinUslLife.IsReadOnly = OnEdit
        CE_FinBalSum.IsReadOnly = OnEdit
        CE_FinDepSum.IsReadOnly = OnEdit
        CE_FinLiqSum.IsReadOnly = OnEdit
        CEC_FinIsDepreciate.IsReadOnly = OnEdit

        CE_TaxUslLife.IsReadOnly = OnEdit
        CE_TaxBalSum.IsReadOnly = OnEdit
        CE_TaxDepSum.IsReadOnly = OnEdit
        CE_TaxLiqSum.IsReadOnly = OnEdit
        CEC_TaxIsDepreciate.IsReadOnly = OnEdit
    End Sub

    ''' <summary>
    ''' Copies every document field into its editor. Setting values raises the WithEvents handlers,
    ''' so defaults and DocParams are recomputed. Order matters: type and department are assigned
    ''' before the life, accounts and responsible person they default, and the tax values after the
    ''' financial values that get copied into them. As a result the document's own values are
    ''' written last and win.
    ''' </summary>
    Private Sub LoadDataToControls()
        With PPP_Or_PUR_InvNumDoc
            BE_FAInvNum.EditValue = .InvNumCode
            TE_Caption.EditValue = .Caption
            TE_FullCaption.EditValue = .FullCaption
            TE_FAInvNumCard.EditValue = .Card
            DD_FAType.Code = .Type
            DC_IncomeDate.EditValue = .DateIn
            BE_DocNum.EditValue = .DocNum
            DD_PartnerCode.Code = .PartnerCode
            DD_PartnerSyntAcc.Code = .PartnerSyntAcc
			TE_InvoiceNumber.EditValue = .InvoiceNumber
			DC_InvoiceDate.EditValue = .InvoiceDate
            DD_FADepartment.Code = .Department
            DD_ResponsePerson.Code = .ResponsePersonCode
			DD_VatType.Code = .VATType
			' The exploitation date is loaded only when its editor exists.
			If IsPPPDoc OrElse DC_DateExplant IsNot Nothing Then
                DC_DateExplant.EditValue = .ExpDate
            End If

            CE_FinUslLife.Value = .FinUslLife
            CE_FinBalSum.Value = .FinBalSum
            CE_FinDepSum.Value = .FinDepSum
            CE_FinLiqSum.Value = .FinLiqSum
            CEC_FinIsDepreciate.IsChecked = .FinIsDepreciate

            CE_TaxUslLife.Value = .TaxUslLife
            CE_TaxBalSum.Value = .TaxBalSum
            CE_TaxDepSum.Value = .TaxDepSum
            CE_TaxLiqSum.Value = .TaxLiqSum
            CEC_TaxIsDepreciate.IsChecked = .TaxIsDepreciate

            DD_BalSyntAccount.Code = .BalSyntAccount
            DD_DepSyntAccount.Code = .DepSyntAccount
            DD_ExpSyntAccount.Code = .ExpSyntAccount

            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If

            CE_MakeYear.EditValue = .MakeYear
            TE_SerialNumber.EditValue = .SerialNum
            TE_Passport.EditValue = .Passport
            TE_Brand.EditValue = .Brand
            TE_Description.EditValue = .Description
            DDC_Maker.Text = .Maker
		End With

		' Each stored entry goes through Clone(Doc) before reaching the grid.
		' RefreshEntriesControlFromDocument, by contrast, hands over the stored list directly.
		' FillDocument copies grid rows back only when the grid reports manual edits.
		If Not mGroupPurchase Then
			Dim EntriesList As New List(Of EntriesRow)
			For Each EntryInitial As EntriesRow In PPP_Or_PUR_InvNumDoc.GetStoredEntriesList
				EntriesList.Add(EntryInitial.Clone(Doc))
			Next
			GLE_Entries.EntriesRows = EntriesList
		End If
    End Sub

    ''' <summary>
    ''' Only in group mode does the start code drive the range; a single purchase saves the code as
    ''' typed.
    ''' </summary>
    Private Sub BE_FAInvNum_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles BE_FAInvNum.EditValueChanged
        If mGroupPurchase Then
            UpdateFAInvNumsRange()
        End If
    End Sub

    ''' <summary>
    ''' Re-proposes the next code and selects it, so typing replaces it.
    ''' </summary>
    Private Sub BE_FAInvNum_MagicClick() Handles BE_FAInvNum.MagicClick
        SetNextFAInvNumNumber()
        BE_FAInvNum.SelectAll()
    End Sub

    ''' <summary>
    ''' NextInvNum is only read here. AfterStore advances it after a new document is stored, so
    ''' repeated proposals show the same code until then.
    ''' </summary>
    Private Sub SetNextFAInvNumNumber()
        BE_FAInvNum.EditValue = Main.BOS.Params.NextInvNum

        If mGroupPurchase Then
            UpdateFAInvNumsRange()
        End If
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Each kind has its own counter: FAPPPNumber for PPP and FAPURNumber for plain purchases.
    ''' AfterStore advances a counter once a saved number equals it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
		If IsPPPDoc Then
			BE_DocNum.EditValue = Main.BOS.Params.FAPPPNumber
		Else
			BE_DocNum.EditValue = Main.BOS.Params.FAPURNumber
		End If
	End Sub

    Private Sub CE_Quantity_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_Quantity.EditValueChanged
        UpdateFAInvNumsRange()
    End Sub

    ''' <summary>
    ''' Rebuilds mListOfInvNumCodes from the start code and the quantity. The list gets the start
    ''' code, then quantity minus one successors, each made by NextDocNum(12) from the previous one,
    ''' and the end box shows the last. Example: quantity 3 runs the loop for i = 1 and 2, giving
    ''' three codes. An empty quantity converts to 0, so for quantity 0 or 1 the loop body never
    ''' runs and the list holds only the start code.
    ''' </summary>
    Private Sub UpdateFAInvNumsRange()
        mListOfInvNumCodes.Clear()
        BE_FAInvNumEnd.EditValue = BE_FAInvNum.EditValue
        mListOfInvNumCodes.Add(CStr(BE_FAInvNum.EditValue))

        For i As Integer = 1 To CInt(CE_Quantity.EditValue) - 1
            BE_FAInvNumEnd.EditValue = CStr(BE_FAInvNumEnd.EditValue).NextDocNum(12)

            mListOfInvNumCodes.Add(CStr(BE_FAInvNumEnd.EditValue))
        Next
    End Sub

    ''' <summary>
    ''' Copies the name into the full name only while the full name is blank, and never replaces a
    ''' full name that already holds text. It uses NewValue from the Changing event because
    ''' EditValue does not hold the new text yet.
    ''' </summary>
    Private Sub TE_Caption_EditValueChanging(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangingEventArgs) Handles TE_Caption.EditValueChanging
        If String.IsNullOrWhiteSpace(CType(TE_FullCaption.EditValue, String)) Then
            TE_FullCaption.EditValue = e.NewValue
        End If
    End Sub

    ''' <summary>
    ''' On leaving a valid, non-empty income date: if the exploitation date is required and still
    ''' empty, it copies the income date. That copy raises DC_DateExplant_EditValueChanged, which
    ''' moves ParamDate to the same date. The income date then becomes ParamDate only for a plain
    ''' purchase or for a PPP that still has no exploitation date.
    ''' </summary>
    Private Sub DC_IncomeDate_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DC_IncomeDate.LostFocus
        If DC_IncomeDate.DoValidate Then
            If DC_IncomeDate.EditValue.HasValue Then
                If IsPPPDoc AndAlso DC_DateExplant.IsRequired Then
                    If Not DC_DateExplant.EditValue.HasValue Then
                        DC_DateExplant.EditValue = DC_IncomeDate.EditValue
                    End If
                End If

                If Not IsPPPDoc OrElse Not DC_DateExplant.EditValue.HasValue Then
                    DocParams.ParamDate = DC_IncomeDate.EditValue.Value
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A valid, set exploitation date becomes the pattern date. Clearing it leaves the previous
    ''' ParamDate in place.
    ''' </summary>
    Private Sub DC_DateExplant_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_DateExplant.EditValueChanged

        If DC_DateExplant.DoValidate Then
            If DC_DateExplant.EditValue.HasValue Then _
               DocParams.ParamDate = DC_DateExplant.EditValue.Value
        End If
    End Sub

    Private Sub DD_PartnerCode_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_PartnerCode.EditValueChanged
        BindPartnerSyntAccDataView()
    End Sub

    ''' <summary>
    ''' Choosing a partner narrows the account list to partner-identified accounts, and clearing the
    ''' partner restores all account types. Validation is run again afterwards, so the account
    ''' already chosen is checked against the new list.
    ''' </summary>
    Private Sub BindPartnerSyntAccDataView()
        If String.IsNullOrWhiteSpace(DD_PartnerCode.Code) Then
            DD_PartnerSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All)
        Else
            DD_PartnerSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.PartnerIdent)
        End If

        DD_PartnerSyntAcc.DoValidate()
    End Sub

	''' <summary>
	''' Acts only on a real change, ignoring trailing blanks; an unknown department code stops here.
	''' When the department names an employee, that employee replaces the responsible person. The
	''' department's expense account is used only when the expense account is still empty.
	''' </summary>
	Private Sub DD_FADepartment_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_FADepartment.EditValueChanged
		If Convert.ToString(e.NewValue).TrimEnd <> Convert.ToString(e.OldValue).TrimEnd Then
            Dim Department As FADepartmentsCacheRow = Main.BOS.Cache.FADepartments.GetFADepartmentByCode(DD_FADepartment.Code, False)
			If Department Is Nothing Then Exit Sub
			With Department
				If Not String.IsNullOrWhiteSpace(.EmplCode) Then	
                    DD_ResponsePerson.Code = .EmplCode
				End If
				If String.IsNullOrWhiteSpace(DD_ExpSyntAccount.Code) Then	
                    DD_ExpSyntAccount.Code = .ExpAcc
				End If
			End With
		End If
	End Sub

    ''' <summary>
    ''' On a real change to a known type: the financial life is filled only when it is 0, and the
    ''' balance and depreciation accounts only when they are empty; read-only editors are left
    ''' alone. The life becomes required only if the type's UseLife is nonzero. When the handler
    ''' fires without a real change, the life is made required unless it is read-only. An unknown
    ''' type code changes nothing.
    ''' </summary>
    Private Sub DD_FAType_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_FAType.EditValueChanged
        If Convert.ToString(e.NewValue).TrimEnd <> Convert.ToString(e.OldValue).TrimEnd Then
            Dim FAType As FATypesCacheRow = Main.BOS.Cache.FATypes.GetFATypeByCode(DD_FAType.Code)
            If FAType IsNot Nothing Then
                With FAType
                    If Not CE_FinUslLife.IsReadOnly Then
                        If CE_FinUslLife.Value = 0 Then
                            CE_FinUslLife.Value = .UseLife
                        End If
                        CE_FinUslLife.IsRequired = (.UseLife <> 0)
                    End If

                    If Not DD_BalSyntAccount.IsReadOnly Then
                        If String.IsNullOrWhiteSpace(DD_BalSyntAccount.Code) Then
                            DD_BalSyntAccount.Code = .BalAcc
                        End If
                    End If
                    If Not DD_DepSyntAccount.IsReadOnly Then
                        If String.IsNullOrWhiteSpace(DD_DepSyntAccount.Code) Then
                            DD_DepSyntAccount.Code = .DepAcc
                        End If
                    End If
                End With
            End If
        Else
            If Not CE_FinUslLife.IsReadOnly Then
                CE_FinUslLife.IsRequired = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tax life follows financial life only while the tax value is still 0 and the financial one is
    ''' positive. Example: financial life 5 with tax 0 copies 5; changing the financial life to 7
    ''' afterwards leaves the tax life at 5.
    ''' </summary>
    Private Sub CE_FinUslLife_EditValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CE_FinUslLife.EditValueChanged
		If CE_TaxUslLife.Value = 0 AndAlso CE_FinUslLife.Value > 0 Then
			CE_TaxUslLife.EditValue = CE_FinUslLife.Value
		End If
	End Sub

    ''' <summary>
    ''' Same rule for the initial value: financial 1000 over a zero tax value copies 1000, and a
    ''' later change on the financial side leaves the tax value alone. The liquidation value has no
    ''' such handler.
    ''' </summary>
    Private Sub CE_FinBalSum_EditValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CE_FinBalSum.EditValueChanged
        If CE_TaxBalSum.Value = 0 AndAlso CE_FinBalSum.Value > 0 Then
            CE_TaxBalSum.EditValue = CE_FinBalSum.Value
        End If
    End Sub

    ''' <summary>
    ''' Same one-time copy for depreciation, which applies only while the tax depreciation is 0.
    ''' </summary>
    Private Sub CE_FinDepSum_EditValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CE_FinDepSum.EditValueChanged
        If CE_TaxDepSum.Value = 0 AndAlso CE_FinDepSum.Value > 0 Then
            CE_TaxDepSum.EditValue = CE_FinDepSum.Value
        End If
    End Sub

    ''' <summary>
    ''' The analytic selections go into DocParams, the object the entries grid uses for pattern
    ''' entries.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

#Region " Ribbon "
    ''' <summary>
    ''' Ribbon items built in AddItemsToRibbon. The report, journal and jump-to buttons are always
    ''' created, but they are linked into the ribbon only when permitted. BarButtonCreateBasedOnDoc
    ''' is created only with permission and otherwise stays Nothing.
    ''' </summary>
    Private WithEvents BarSubItemReports As BarSubItem

    Private WithEvents BarSubItemJournals As BarSubItem
    Private RibbonPageGroupJournals As RibbonPageGroup

    Private WithEvents BarButtonFAOperReport As BarButtonItem

    Private WithEvents BarButtonFADocsJournal As BarButtonItem

    Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem

    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' Shared with GLE_Entries, so date and analytic changes made here reach the pattern entries it
    ''' builds.
    ''' </summary>
    Private DocParams As PatternParams

    ''' <summary>
    ''' The report and journal buttons appear twice: as links in their ribbon page groups and, with
    ''' MergeType Replace, inside toolbar sub-items. Each placement needs its own CreateLink. The
    ''' CSBase permission check gates each item, while the create-based-on button is gated by
    ''' UserAccess instead.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()
        AddRibbonPageGroupJournals()
        AddRibbonPageGroupActions()

        BarSubItemReports = New BarSubItem
        With BarSubItemReports
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png")
            .LargeGlyph = Settings.GetImage("report_32.png")
        End With
        BarSubItemJournals = New BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("journal_16.png")
            .LargeGlyph = Settings.GetImage("journal_32.png")
        End With

        BarButtonFAOperReport = New BarButtonItem
        Dim ItemLink As BarItemLink
        If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, BusinessObjects.NavigationBarCommands.FAByOperReport, True) Then
            With BarButtonFAOperReport
                .Content = BusinessObjects.Resources.Resources.FAReportByOper
                .Glyph = Settings.GetImage("report_16.png")
                .LargeGlyph = Settings.GetImage("report_32.png")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonFAOperReport.CreateLink())
            ItemLink = BarButtonFAOperReport.CreateLink()
            ItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(ItemLink)
        End If

        BarButtonFADocsJournal = New BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, BusinessObjects.NavigationBarCommands.FADocumentsJournal, True) Then
            With BarButtonFADocsJournal
                .Content = Core.Resources.DocumentsJournal
                .Glyph = Settings.GetImage("journal_16.png")
                .LargeGlyph = Settings.GetImage("journal_32.png")
            End With
            RibbonPageGroupJournals.ItemLinks.Add(BarButtonFADocsJournal.CreateLink())
            ItemLink = BarButtonFADocsJournal.CreateLink()
            ItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemJournals.ItemLinks.Add(ItemLink)
        End If

        ' Ctrl+Shift+Y opens the create-based-on menu; the button is also registered in
        ' BarManager.Items and shown on the quick toolbar.
        If Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, BusinessObjects.NavigationBarCommands.FADocumentsJournal, True) Then
            BarButtonCreateBasedOnDoc = New BarButtonItem()
            With BarButtonCreateBasedOnDoc
                .Content = Core.Resources.CreateBasedOnDoc
                .KeyGesture = New KeyGesture(Key.Y, ModifierKeys.Control Or ModifierKeys.Shift)
                .Glyph = Settings.GetImage("doc_based_on_16.png")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png")
            End With
            BarManager.Items.Add(BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink())
        End If

        BarButtonJumpTo = New BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If

        BarManager.Items.Add(BarSubItemReports)
		BarManager.Items.Add(BarSubItemJournals)

		Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())
    End Sub

    ''' <summary>
    ''' Opens the fixed-asset documents journal filtered to this asset's inventory code.
    ''' AllowOperation comes from a UserAccess check that is separate from the permission that
    ''' showed the button.
    ''' </summary>
    Private Sub BarButtonFADocsJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonFADocsJournal.ItemClick
        Dim doc As New DocumentsJournalDataView("FADOCUMENT", , BusinessObjects.Common.CommonConst.TaxInvoiceTypes.ReturnBase)
        doc.AllowOperation = Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, BusinessObjects.NavigationBarCommands.FADocumentsJournal)
        doc.InvNumCode = PPP_Or_PUR_InvNumDoc.InvNumCode
        doc.Show(True)
    End Sub

    ''' <summary>
    ''' Creates the Journals group on the Other page only once, adding that page first if it is
    ''' missing; later calls reuse the existing group.
    ''' </summary>
    Protected Sub AddRibbonPageGroupJournals()
        If RibbonPageOther Is Nothing Then
            AddOtherRibbonPage()
        End If
        If RibbonPageGroupJournals Is Nothing Then
            RibbonPageGroupJournals = New RibbonPageGroup
            RibbonPageGroupJournals.AllowCollapse = False
            RibbonPageOther.Groups.Add(RibbonPageGroupJournals)
            RibbonPageGroupJournals.Caption = Core.Resources.Journals
        End If
    End Sub

    Private Sub BarButtonFAOperReport_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonFAOperReport.ItemClick
        ShowDocReportByISN(BusinessObjects.NavigationBarCommands.FAByOperReport, PPP_Or_PUR_InvNumDoc, False)
    End Sub

    ''' <summary>
    ''' A new or changed document must be saved first: answering No, which is the default, or a
    ''' failed save ends here. The menu then lists only payment-order and cash-out types from the
    ''' document-type directory, each tagged with its type for CreatNewDocuments. Exceptions go to
    ''' Settings.ErrorHandler.
    ''' </summary>
    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            If Not PPP_Or_PUR_InvNumDoc.StoredInDb OrElse IsChanged Then
                Dim Answer As MessageBoxResult = Core.UI.MessageBox.Show(Core.Resources.ForActionMustSaveDoc, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                If Answer <> MessageBoxResult.Yes OrElse Not SaveDocument() Then
                    Return
                End If
            End If

            Dim ContextMenu As New ContextMenu()
            ContextMenu.FontFamily = New FontFamily(Settings.GetFontFamily)
            ContextMenu.FontSize = Settings.GetFontSize

            Dim DocTypes As List(Of DocumentTypesRow) = Main.BOS.Data.GetDocumentTypesDataProviderInnerDir(, "DOCUMENT").Execute
            For Each Row As DocumentTypesRow In DocTypes
                If CShort(Row.fType).Inlist(DocumentType.PayOrdDoc, DocumentType.CashOutDoc) Then
                    Dim Item As New MenuItem
                    Item.Header = Row.fComment
                    Item.Tag = Row.fType

                    AddHandler Item.Click, AddressOf CreatNewDocuments

                    ContextMenu.Items.Add(Item)
                End If
            Next

            ContextMenu.ToolTip = Core.Resources.NewDocuments
            ContextMenu.PlacementTarget = Me
            ContextMenu.Placement = PlacementMode.Center
            ContextMenu.VerticalOffset = 0
            ContextMenu.HorizontalOffset = 0
            ContextMenu.IsOpen = True
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the type back from the menu item's Tag and creates the matching document from the
    ''' current one; any other tag does nothing.
    ''' </summary>
    Private Sub CreatNewDocuments(sender As Object, e As RoutedEventArgs)
        Try
            Select Case CType(CType(sender, MenuItem).Tag, DocumentType)
                Case DocumentType.PayOrdDoc
                    CreateNewPayOrdDocCommon(PPP_Or_PUR_InvNumDoc)
                Case DocumentType.CashOutDoc
                    CreateNewCashOutDocCommon(PPP_Or_PUR_InvNumDoc)
            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the all-documents journal positioned on this document, passing DocDate as both ends of
    ''' the date range.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        JumpToDocInJournal(PPP_Or_PUR_InvNumDoc.ISN, PPP_Or_PUR_InvNumDoc.DocType, PPP_Or_PUR_InvNumDoc.DocDate, PPP_Or_PUR_InvNumDoc.DocDate, "ALLDOCUMENT")
    End Sub
#End Region


    ''' <summary>
    ''' Copies the editors into the document before it is stored. First it may replace the object:
    ''' for an unsaved card whose exploitation date is optional, an empty date makes it a plain
    ''' purchase and a filled date makes it a PPP. BaseISN is read from the old object beforehand
    ''' and carried over to the replacement.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        Dim BaseISN As Guid

        ' Reset on every fill, so AfterStore sees only a switch made by this save.
        IsChangePUR_To_PPP = False
        IsChangePPP_To_PUR = False

        If PPP_Or_PUR_InvNumDoc IsNot Nothing Then 
            BaseISN = PPP_Or_PUR_InvNumDoc.BaseISN
        End If

		' Example: a card opened as PUR on which the user entered an exploitation date gets a new
		' FAPPP_PurchasePutting and IsChangePUR_To_PPP True. IsPPPDoc then routes everything below
		' to the new object.
		If Folder = CardFolder.FolderInvNum AndAlso Not PPP_Or_PUR_InvNumDoc.StoredInDb AndAlso DC_DateExplant IsNot Nothing AndAlso Not DC_DateExplant.IsRequired Then
			If DC_DateExplant.EditValue Is Nothing Then
				If IsPPPDoc Then
					IsChangePPP_To_PUR = True
					PUR_InvNumDoc = New InvNum(Main.BOS)
				End If
			Else
				If Not IsPPPDoc Then
					IsChangePUR_To_PPP = True
					PPP_InvNumDoc = New FAPPP_PurchasePutting(Main.BOS)
				End If
			End If
		End If

		With PPP_Or_PUR_InvNumDoc

			' Guid.Empty means there was no base to carry, so the object's own BaseISN is kept.
			If BaseISN <> Guid.Empty Then	 
				.BaseISN = BaseISN
			End If

			.InvNumCode = BE_FAInvNum.Text
			.Caption = TE_Caption.Text
			.FullCaption = TE_FullCaption.Text
			.Card = TE_FAInvNumCard.Text

			.Type = DD_FAType.Code
			' An empty income date is stored as the default Date value.
			If DC_IncomeDate.EditValue IsNot Nothing Then
				.DateIn = CDate(DC_IncomeDate.EditValue)
			Else
				.DateIn = CDate(Nothing)
			End If
			.DocNum = BE_DocNum.Text
			.PartnerCode = DD_PartnerCode.Code
            .PartnerSyntAcc = DD_PartnerSyntAcc.Code
			.InvoiceNumber = TE_InvoiceNumber.Text
			.InvoiceDate = DC_InvoiceDate.EditValue
			.Department = DD_FADepartment.Code
			.ResponsePersonCode = DD_ResponsePerson.Code
			.VATType = DD_VatType.Code

			' Only a PPP document receives the exploitation date from the editor.
			If IsPPPDoc Then
				' A draft, or a store with StoreMode.WithoutValidation, may leave the exploitation date empty.
				If sr.MakeDraft OrElse sr.StoreMode = StoreMode.WithoutValidation Then
					If DC_DateExplant.EditValue Is Nothing Then	
						.ExpDate = Nothing
					Else
						.ExpDate = CDate(DC_DateExplant.EditValue)
					End If
				Else
					.ExpDate = CDate(DC_DateExplant.EditValue)
				End If
			End If

			.FinUslLife = CE_FinUslLife.Value
			.FinBalSum = CE_FinBalSum.Value
			.FinDepSum = CE_FinDepSum.Value
            .FinLiqSum = CE_FinLiqSum.Value
            .FinIsDepreciate = CEC_FinIsDepreciate.IsChecked

			.TaxUslLife = CE_TaxUslLife.Value
			.TaxBalSum = CE_TaxBalSum.Value
			.TaxDepSum = CE_TaxDepSum.Value
            .TaxLiqSum = CE_TaxLiqSum.Value
            .TaxIsDepreciate = CEC_TaxIsDepreciate.IsChecked

			.BalSyntAccount = DD_BalSyntAccount.Code
			.DepSyntAccount = DD_DepSyntAccount.Code
            .ExpSyntAccount = DD_ExpSyntAccount.Code

            If .ParamAnalyticsCount <> 0 Then	
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then	
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If

			.MakeYear = CE_MakeYear.Value
            .SerialNum = TE_SerialNumber.Text
            .Passport = TE_Passport.Text
			.Brand = TE_Brand.Text
            .Description = TE_Description.Text
            .Maker = DDC_Maker.Text

            ' Attached in every mode; outside group mode the list is empty.
            .ListOfInvNumCodes = mListOfInvNumCodes

			' Group mode has no grid: SetNewEntryList is called with no rows added, and
			' regeneration follows the check box. In single mode, grid rows replace the document's
			' entries only when they were edited by hand; otherwise the store regenerates them.
			If mGroupPurchase Then
                .Quantity = CE_Quantity.Value

                sr.RegenerateEntries = CEC_GenerateEntries.IsChecked
                .SetNewEntryList()
			Else
                If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                    .SetNewEntryList()
                    For Each Entry As EntriesRow In GLE_Entries.EntriesRows
                        .AddNewEntry(Entry)
                    Next
                Else
                    sr.RegenerateEntries = True
                End If
            End If
        End With
	End Sub

	''' <summary>
	''' Runs after the store: advances the counters, writes history, refreshes the journal panel and
	''' enables the buttons that need a stored document.
	''' </summary>
	Protected Overrides Sub AfterStore(sr As StoreRequest, ByVal isNewDocument As Boolean)
        With PPP_Or_PUR_InvNumDoc
            If isNewDocument Then
                ' The next inventory number is advanced only for new documents, from the last code
                ' of the group range or else from this document's own code. Until a save, the
                ' number shown by SetNextFAInvNumNumber is just a proposal.
                If mListOfInvNumCodes.Count > 0 Then
                    ' Example: after a three-code range, NextInvNum becomes the successor of the
                    ' third code, so the next card proposes a code past the whole range.
                    Main.BOS.Params.NextInvNum = mListOfInvNumCodes(mListOfInvNumCodes.Count - 1).NextDocNum(12)
                Else
                    Main.BOS.Params.NextInvNum = .InvNumCode.NextDocNum(12)
                End If
            End If
            ' A document counter advances only while the saved number still equals it (compared
            ' trimmed), so a number the user typed leaves the counter untouched. For a new
            ' document, the change flags also check the counter of the kind in use before the
            ' switch.
            If IsPPPDoc OrElse (isNewDocument AndAlso IsChangePPP_To_PUR) Then
                If Main.BOS.Params.FAPPPNumber.Trim = .DocNum.Trim Then
                    Main.BOS.Params.FAPPPNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
                End If
            End If
            If Not IsPPPDoc OrElse (isNewDocument AndAlso IsChangePUR_To_PPP) Then
                If Main.BOS.Params.FAPURNumber.Trim = .DocNum.Trim Then
                    Main.BOS.Params.FAPURNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
                End If
            End If

		    WriteInHistory()
		    ' The list panel found by dvpID, if still open, is refreshed. It is refreshed by the
		    ' base ISN when the document came from a tax invoice, by the document ISN in the
		    ' documents folder, and otherwise by each ID in ListOfInvNumID.
		    Dim docPnl As DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
		    If docPnl IsNot Nothing Then

			    If IsCreateFromReceivedTaxInvoiceDoc Then
				    docPnl.Update(.BaseISN, True)
			    Else
				    If Folder = CardFolder.FolderDocuments Then
					    docPnl.Update(.ISN, True)
				    Else
					    For Each ID As Integer In .ListOfInvNumID
						    docPnl.Update(ID, True)
					    Next
				    End If
			    End If

		    End If
        End With

		' The document is stored now, so reports, journal and jump-to become usable.
		BarButtonFAOperReport.IsEnabled = True
		BarButtonFADocsJournal.IsEnabled = True
		BarButtonJumpTo.IsEnabled = True

	End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Regenerates the document's entries without storing it and shows them in the grid only if
    ''' that succeeded.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then 
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    ''' <summary>
    ''' There is no grid in group mode. Otherwise the grid receives the document's stored list
    ''' directly, without the per-row Clone used when loading.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        If mGroupPurchase Then
            Return
        End If

        GLE_Entries.EntriesRows = PPP_Or_PUR_InvNumDoc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps field names to their editors for the base window. Unknown names, and editors not
    ''' created in the current mode, yield Nothing. InvDocNum and InvDocDate map to the invoice
    ''' number and date, while the quantity, range end and generate-entries editors have no name
    ''' here.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal Name As String) As Control
        Select Case Name
            Case "FAInvNum"
                Return BE_FAInvNum
            Case "Caption"
                Return TE_Caption
            Case "FullCaption"
                Return TE_FullCaption

            Case "FAInvNumCard"
                Return TE_FAInvNumCard
            Case "FAType"
                Return DD_FAType
            Case "IncomeDate"
				Return DC_IncomeDate
			Case "ExpDate"
				Return DC_DateExplant
			Case "DocNum"
                Return BE_DocNum
            Case "PartnerCode"
                Return DD_PartnerCode
            Case "PartnerSyntAcc"
                Return DD_PartnerSyntAcc
            Case "InvDocNum"
				Return TE_InvoiceNumber
			Case "InvDocDate"
				Return DC_InvoiceDate
			Case "FADepartment"
                Return DD_FADepartment
            Case "ResponsePerson"
                Return DD_ResponsePerson
            Case "VATType"
                Return DD_VatType

            Case "FinUslLife"
                Return CE_FinUslLife
            Case "FinBalSum"
                Return CE_FinBalSum
            Case "FinDepSum"
                Return CE_FinDepSum
            Case "FinLiqSum"
                Return CE_FinLiqSum
            Case "FinIsDepreciate"
                Return CEC_FinIsDepreciate

            Case "TaxUslLife"
                Return CE_TaxUslLife
            Case "TaxBalSum"
                Return CE_TaxBalSum
            Case "TaxDepSum"
                Return CE_TaxDepSum
            Case "TaxLiqSum"
                Return CE_TaxLiqSum
            Case "TaxIsDepreciate"
                Return CEC_TaxIsDepreciate

            Case "BalSyntAccount"
                Return DD_BalSyntAccount
            Case "DepSyntAccount"
                Return DD_DepSyntAccount
            Case "ExpSyntAccount"
                Return DD_ExpSyntAccount

            Case "MakeYear"
                Return CE_MakeYear
            Case "SerialNumber"
                Return TE_SerialNumber
            Case "Passport"
                Return TE_Passport
            Case "Brand"
                Return TE_Brand
            Case "Description"
                Return TE_Description
            Case "Maker"
                Return DDC_Maker

            Case "EntriesEngine"
                Return GLE_Entries
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Print preview always uses the current document object, PUR or PPP.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, ByVal mode As PrintMode)
		PrintPreview(PPP_Or_PUR_InvNumDoc, template, mode)
	End Sub

    ''' <summary>
    ''' Printing is turned off in group mode, both for stored documents and on new ones.
    ''' </summary>
    Protected Overrides Function AllowPrint() As Boolean
        Return Not mGroupPurchase
    End Function

	Protected Overrides Function AllowPrintOnNew() As Boolean
		Return Not mGroupPurchase
	End Function

    ''' <summary>
    ''' Templates come from the "D" template cache keyed by the current document's DocType, so the
    ''' list follows the document kind.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(PPP_Or_PUR_InvNumDoc.DocType)
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(PPP_Or_PUR_InvNumDoc.DocType)
    End Function

    ''' <summary>
    ''' Only FolderInvNum and FolderDocuments are tested in this class; the other values take the
    ''' default branches.
    ''' </summary>
    Public Enum CardFolder As Short
        FolderDocuments = 0
        FolderInvNum = 1
        FolderPUR = 2
        FolderPIO = 3
    End Enum

    ''' <summary>
    ''' In group mode the window swallows Ctrl+S, Ctrl+K, Ctrl+P, Ctrl+F7, Ctrl+F8 and plain F5 in
    ''' the tunnelling phase, so the window's controls never receive them. The modifier test
    ''' requires Ctrl alone, so Ctrl+Shift combinations pass through.
    ''' </summary>
    Private Sub InvNumDocumentWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If mGroupPurchase Then
            If (e.Key = Key.S AndAlso Keyboard.Modifiers = ModifierKeys.Control) OrElse
                       (e.Key = Key.K AndAlso Keyboard.Modifiers = ModifierKeys.Control) OrElse
                       (e.Key = Key.P AndAlso Keyboard.Modifiers = ModifierKeys.Control) OrElse
                       (e.Key = Key.F7 AndAlso Keyboard.Modifiers = ModifierKeys.Control) OrElse
                       (e.Key = Key.F8 AndAlso Keyboard.Modifiers = ModifierKeys.Control) OrElse
                       e.Key = Key.F5 Then
                e.Handled = True
            End If
        End If
    End Sub

	''' <summary>
	''' Set by the caller when the window is opened from a received tax invoice. It seeds the
	''' quantity in OnNew and makes AfterStore refresh the panel by BaseISN.
	''' </summary>
	Public Property IsCreateFromReceivedTaxInvoiceDoc As Boolean = False
End Class
