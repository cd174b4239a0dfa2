' Drives the editing window for an import customs declaration: it builds the form and the material
' grid, loads and saves the declaration object, and keeps the per-code customs totals in step with
' the grid rows. Rows are copied in from chosen income documents and grouped by their CNFEA code.
' For the code picked in DD_CNFEACode, the customs value, duty percent and VAT percent are held in
' a matching entry of Doc.SummsList. The duty and VAT totals are then spread over that code's rows
' in proportion to sum or quantity. MTImportDeclarationList is the grid's bound copy of Doc.MTList
' and maxRowId hands out row ids; FillDocument writes both back. The DD_DistrSumBy handler is
' attached by hand after loading and detached after storing.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.ComponentModel
Imports DevExpress.Printing.Native
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Media
Imports System.Diagnostics.CodeAnalysis
Imports QuataVik.Accountant.WPFClient.Reports
Imports DevExpress.Xpf.Bars
Imports DevExpress.Data.Extensions

''' <summary>
''' Window for one MTImportDeclaration. The base class supplies Doc, BOS and the New/Edit/View/store
''' life cycle. The overrides and handlers here keep the controls, the row list and Doc.SummsList
''' consistent with each other.
''' </summary>
Public Class MTImportDeclarationWindow
    Inherits POEntriesDocumentWindow(Of MTImportDeclaration)
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents BE_DocNum As ButtonEditExt
    Private DD_CustomsCode As DropDownControl
    Private CE_CustomsFee As PopupCalcEditExt
    Private DD_CustomsFeeSyntAcc As DropDownControl
    Private DD_CustomsDutySyntAcc As DropDownControl
    Private DD_CustomsValueSyntAcc As DropDownControl
    Private DD_DbVATSyntAcc As DropDownControl
    Private DD_CrVATSyntAcc As DropDownControl
    ''' <summary>
    ''' Both analytic group dropdowns exist only when Doc.ParamAnalyticsCount is non-zero, and the
    ''' second only when it equals 2. Every use below is guarded by the same test.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private TE_DeclarationNumber As TextEditExt
    Private CB_Comment As ComboBoxEditExt
    ''' <summary>
    ''' Chooses which CNFEA code the customs value, percent and amount editors below refer to.
    ''' Lookups into Doc.SummsList match on its trimmed Text.
    ''' </summary>
    Private WithEvents DD_CNFEACode As DropDownCommentControl
    Private WithEvents CE_CustomsValue As PopupCalcEditExt
    Private WithEvents CE_CustomsDutyPercent As PopupCalcEditExt
    Private WithEvents CE_CustomsDuty As PopupCalcEditExt
    Private WithEvents CE_VATPercent As PopupCalcEditExt
    Private CE_VATAmount As PopupCalcEditExt
    Private DD_DistrSumBy As DropDownControl
    Private CEC_IncludeVATInCost As CheckEditExt
    Private WithEvents CEC_GroupByCNFEAColumn As CheckEditExt
    Private WithEvents MTImportDeclarationGrid As DocumentGridControl
    Private WithEvents MTImportDeclarationTableView As TableView

    ''' <summary>
    ''' Grid-bound working copy of the specification rows. FillDocument copies it back into
    ''' Doc.MTList, and LoadDataToControls refills it from there.
    ''' </summary>
    Private MTImportDeclarationList As BindingList(Of MTImportDeclaration.MTImportDeclarationSpecificationRow)

    Private CNFEACodeCol As DocumentGridColumn
    Private CustomsDutyCol As DocumentGridColumn
    Private VATSummaCol As DocumentGridColumn
    Private IncomeDocCol As DocumentGridColumn
    Private WithEvents BE_ChooseMTIncomeDoc As Controls.Button
    Private WithEvents BE_Distribute As Controls.Button
    'Панелька
    Private WithEvents BarSubItemJournals As DevExpress.Xpf.Bars.BarSubItem
    Private WithEvents BarButtonMTOperJournal As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonCreateBasedOnDoc As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem

    Private WithEvents GLE_Entries As EntriesControl
    Private DocParams As PatternParams
    ''' <summary>
    ''' Next RowID to hand out to a row copied from an income document. It is loaded from
    ''' Doc.MaxRowId, reset to 0 for a fresh document and saved back in FillDocument. RowID is how
    ''' rows are told apart when one row is excluded from a redistribution.
    ''' </summary>
    Private maxRowId As Integer
    ''' <summary>
    ''' Default VAT percent, read from BOS.Params.VAT in ConstructUI. It is used for the VAT editor
    ''' and for every new Doc.SummsList entry.
    ''' </summary>
    Private mConstVAT As Decimal
    ''' <summary>
    ''' Default customs duty percent (set to 5) for the duty editor and for every newly created
    ''' Doc.SummsList entry.
    ''' </summary>
    Private mCustomsDutyPercent As Decimal

    Public Sub New()
    End Sub

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.DocMTImportDeclaration
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property HelpID As String
        Get
            HelpID = "Warehouse_Documents_CustomsDeclarations(import)"
        End Get
    End Property

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' A document not yet stored has no ISN to open the operations journal for or to jump to,
        ' so both buttons start disabled. AfterStore enables them.
        If Not Doc.StoredInDb Then
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        mConstVAT = BOS.Params.VAT
        mCustomsDutyPercent = 5

        ' A single chart-of-accounts view is shared by the five account dropdowns and the grid's
        ' SyntAcc column.
        Dim chartOfAccountsListDataView As New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True)

        Dim gr As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_Date = AddDateControl(gr, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(gr, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        Dim tc As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
        Dim grPageGeneral As LayoutGroup = AddTabedGroup(tc, Core.Resources.General, "Tab_General")
        DD_CustomsCode = AddDropDownControl(grPageGeneral, BusinessObjects.Resources.Resources.Customs, False, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True, HorizontalAlignment.Stretch)

        CE_CustomsFee = AddNumericControl(grPageGeneral, BusinessObjects.Resources.Resources.CustomsFee, False, 16, 2, False, True, HorizontalAlignment.Left)

        DD_CustomsFeeSyntAcc = AddDropDownControl(grPageGeneral, BusinessObjects.Resources.Resources.CustomsFeeSyntAcc, False, chartOfAccountsListDataView, False, HorizontalAlignment.Stretch)
        DD_CustomsDutySyntAcc = AddDropDownControl(grPageGeneral, BusinessObjects.Resources.Resources.CustomsDutySyntAcc, False, chartOfAccountsListDataView, False, HorizontalAlignment.Stretch)
        DD_CustomsValueSyntAcc = AddDropDownControl(grPageGeneral, BusinessObjects.Resources.Resources.CustomsValueSyntAcc, False, chartOfAccountsListDataView, False, HorizontalAlignment.Stretch)

        DD_DbVATSyntAcc = AddDropDownControl(grPageGeneral, BusinessObjects.Resources.Resources.DbVatAccount, False, chartOfAccountsListDataView, False, HorizontalAlignment.Stretch)
        DD_CrVATSyntAcc = AddDropDownControl(grPageGeneral, BusinessObjects.Resources.Resources.CrVatAccount, False, chartOfAccountsListDataView, False, HorizontalAlignment.Stretch)
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(grPageGeneral, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(grPageGeneral, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)
            End If
        End If

        TE_DeclarationNumber = AddStringControl(grPageGeneral, BusinessObjects.Resources.Resources.DeclarationNumber, False, 20, HorizontalAlignment.Left)
        Dim coll As List(Of CodeCaptionPairsRow) = BOS.Cache.CodeCaptionCache("STDCOMM").GetList
        CB_Comment = AddComboBoxControl(grPageGeneral, Core.Resources.Comment, 255, False, coll.Select(Function(row As CodeCaptionPairsRow) row.Caption), HorizontalAlignment.Stretch)

        Dim grPageMTList As LayoutGroup = AddTabedGroup(tc, BusinessObjects.Resources.Resources.MTLIST, "Tab_Materials_list")
        Dim gr1 As LayoutGroup = AddLayoutGroup(grPageMTList, LayoutGroupView.Group, Orientation.Horizontal, "")
        Dim gr2 As LayoutGroup = AddLayoutGroup(gr1, LayoutGroupView.Group, Orientation.Vertical, "")
        ' Starts with an empty data view and a "(0)" count. BindCNFEACodeDataView replaces the
        ' view each time the list is opened, and ChangeCNFEACaption keeps the count current.
        DD_CNFEACode = AddDropDownCommentControl(gr2, BusinessObjects.Resources.Resources.MTImpDeclCNFEARows & " (0)", False, New DirectoriesInner.CNFEASummsForDeclarationDataView(New List(Of MTImportDeclaration.MTImportDeclarationSummsRow)), 10, HorizontalAlignment.Left)

        CE_CustomsValue = AddNumericControl(gr2, BusinessObjects.Resources.Resources.CustomsValue, False, 16, 2, False, True, HorizontalAlignment.Left)

        Dim gr3 As LayoutGroup = AddLayoutGroup(gr1, LayoutGroupView.Group, Orientation.Vertical, "")
        CE_CustomsDutyPercent = AddNumericControl(gr3, BusinessObjects.Resources.Resources.CustomsDutyPercent, False, 6, 2, False, True, HorizontalAlignment.Left)
        CE_CustomsDuty = AddNumericControl(gr3, BusinessObjects.Resources.Resources.CustomsDuty, False, 16, 2, False, True, HorizontalAlignment.Left)

        Dim gr4 As LayoutGroup = AddLayoutGroup(gr1, LayoutGroupView.Group, Orientation.Vertical, "")
        CE_VATPercent = AddNumericControl(gr4, Core.Resources.VATPercent, False, 6, 2, False, True, HorizontalAlignment.Left)
        CE_VATAmount = AddNumericControl(gr4, Core.Resources.SummaVAT, False, 16, 2, False, True, HorizontalAlignment.Left)

        ' Distribution base. In DistributeInner, Code "1" means rows are weighted by Summa; any
        ' other code weights them by Quantity.
        DD_DistrSumBy = AddDropDownControl(grPageMTList, Core.Resources.DistributionBase, True, New DirectoriesInner.MTRvlDistributionBasesDataView(False), False, HorizontalAlignment.Left)
        CEC_IncludeVATInCost = AddBooleanControl(grPageMTList, BusinessObjects.Resources.Resources.IncludeVATInCost, HorizontalAlignment.Left, False)
        CEC_GroupByCNFEAColumn = AddBooleanControl(grPageMTList, BusinessObjects.Resources.Resources.GroupByCNFEAColumn, HorizontalAlignment.Left, False)
        MTImportDeclarationGrid = AddGrid(grPageMTList, BusinessObjects.Resources.Resources.MTLIST, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)

        ' Rows come only from the choose-income-document button, so adding and duplicating are off
        ' while deleting stays on. Most columns are locked. The CNFEA code, customs duty and VAT
        ' amount columns stay editable, and their changes are handled in
        ' MTImportDeclarationTableView_CellValueChanged.
        With MTImportDeclarationGrid
            MTImportDeclarationTableView = .View
            .IsRequired = True
            .AllowDelete = True
            .AllowAdd = False
            .AllowDublicate = False
            BE_ChooseMTIncomeDoc = .AddButton("", BusinessObjects.Resources.Resources.ChooseMTIncomeDocs, BusinessObjects.Resources.Resources.ChooseMTIncomeDocsToolTip)
            BE_ChooseMTIncomeDoc.IsTabStop = True
            BE_Distribute = .AddButton("", BusinessObjects.Resources.Resources.DistributeByCNFEA, BusinessObjects.Resources.Resources.DistributeByCNFEAToolTip)
            BE_Distribute.IsTabStop = True

            Dim mtCodeCol As DocumentGridColumn = .AddDropDownColumn("MTCode", Core.Resources.Code, New MaterialsDataView(False, True, False), False, False)
            mtCodeCol.Width = 125
            mtCodeCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            Dim mtNameCol As DocumentGridColumn = .AddStringColumn("MTName", Core.Resources.Name, 200, True)
            mtNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            mtNameCol.Width = 225

            CNFEACodeCol = .AddDropDownColumn("CNFEACode", BusinessObjects.Resources.Resources.MTImpDeclCNFEARow, New CPACodesDataView(CommonConstants.Classifiers.CNFEA), False, False)
            Dim col As DocumentGridColumn = .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True)
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            col = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, True, True, False)
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            col = .AddNumberColumn("Summa", BusinessObjects.Resources.Resources.MTIncomeSumm, 16, 2, False, True, True, False)
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            CustomsDutyCol = .AddNumberColumn("CustomsDuty", BusinessObjects.Resources.Resources.CustomsDuty, 16, 2, False, True, True, False)
            VATSummaCol = .AddNumberColumn("VATSumma", Core.Resources.SummaVAT, 16, 2, False, True, True, False)

            col = .AddDropDownColumn("SyntAcc", Core.Resources.Account, chartOfAccountsListDataView, False, False)
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.False


            col = .AddDateColumn("IncomeDate", Core.Resources.IncomeDate, False)
            col.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            col.Width = 65

            ' The income document column is not text-editable; its search glyph raises
            ' ClickDropDown, which opens the base document.
            IncomeDocCol = .AddDropDownColumn("IncomeDoc", Core.Resources.IncomeDoc, 50, False, GlyphKind.Search)
            CType(IncomeDocCol.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
        End With

        MTImportDeclarationList = New BindingList(Of MTImportDeclaration.MTImportDeclarationSpecificationRow)

        ' Turning grouping on here runs CEC_GroupByCNFEAColumn_EditValueChanged, so the grid opens
        ' grouped by CNFEA code with duty and VAT sums per group.
        CEC_GroupByCNFEAColumn.IsChecked = True

        CE_CustomsDutyPercent.EditValue = mCustomsDutyPercent
        CE_VATPercent.EditValue = mConstVAT

        Dim grPageTransactions As LayoutGroup = AddTabedGroup(tc, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = AddEntriesControl(grPageTransactions, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

        ' DocParams carries the date and analytic groups used by the entries control. The date and
        ' analytic handlers below keep it updated.
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, BOS.NCC)
        GLE_Entries.DocParams = DocParams

        MinWidth = SizeCalculator.Width(720)
        MinHeight = SizeCalculator.Height(250)

        RegistryKey = DocumentType.MTImportDeclarationDoc.ToString()

        RestoreSettings(1110, 440)
    End Sub

    ''' <summary>
    ''' New document: load the blank Doc, then default the date and number. The account dropdowns
    ''' are filled from BOS.Params only while no rows exist.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)

        LoadDataToControls()

        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        SetNextDocumentNumber()

        If MTImportDeclarationList.Count = 0 Then
            DD_DbVATSyntAcc.Code = BOS.Params.DbImportVATAccount
            DD_CrVATSyntAcc.Code = BOS.Params.CrImportVATAccount
            DD_CustomsFeeSyntAcc.Code = BOS.Params.CustomsFeeSyntAccount
            DD_CustomsDutySyntAcc.Code = BOS.Params.CustomsDutySyntAccount
            DD_CustomsValueSyntAcc.Code = BOS.Params.CustomsValueSyntAccount
        End If
        ' Attached after LoadDataToControls, so that loading the stored distribution base does not
        ' redistribute every code. AfterStore detaches it again.
        AddHandler DD_DistrSumBy.EditValueChanged, AddressOf DD_DistrSumBy_EditValueChanged
    End Sub

    ''' <summary>
    ''' After saving with "new after save", a fresh MTImportDeclaration replaces Doc, and the grid,
    ''' counters, amount editors and entries are reset by hand. The account dropdowns, customs
    ''' office and comment are left as they were.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New MTImportDeclaration(BOS)
        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()

        MTImportDeclarationList.Clear()
        ChangeCNFEACaption()
        ' Row ids restart at 0 for the new document.
        maxRowId = 0

        CE_CustomsFee.EditValue = Decimal.Zero
        CE_CustomsValue.EditValue = Decimal.Zero
        ' Unlike OnNew, the duty and VAT percent editors are set to zero here, not to
        ' mCustomsDutyPercent and mConstVAT. New code entries added later still take those
        ' defaults.
        CE_CustomsDutyPercent.EditValue = Decimal.Zero
        CE_VATPercent.EditValue = Decimal.Zero
        CE_CustomsDuty.EditValue = Decimal.Zero
        CE_VATAmount.EditValue = Decimal.Zero
        SetReadOnlyOnEditOnNewAfterSave(False)

        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)
        GLE_Entries.cmbPatterns.Code = ""

        BarButtonMTOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Edit: amounts and rows are locked unless the document is a draft or deleted. The
    ''' distribution handler is attached after loading, as in OnNew.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()

        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum

        AddHandler DD_DistrSumBy.EditValueChanged, AddressOf DD_DistrSumBy_EditValueChanged

        WriteInHistory()
    End Sub

    ''' <summary>
    ''' View mode locks every input, the grid and the entries. The group-by-CNFEA check box stays
    ''' usable because it only changes how the grid is displayed.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()

        LoadDataToControls()

        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True

        DD_CustomsCode.IsReadOnly = True
        DD_CustomsFeeSyntAcc.IsReadOnly = True
        DD_CustomsDutySyntAcc.IsReadOnly = True
        DD_CustomsValueSyntAcc.IsReadOnly = True
        DD_DbVATSyntAcc.IsReadOnly = True
        DD_CrVATSyntAcc.IsReadOnly = True
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        TE_DeclarationNumber.IsReadOnly = True
        CB_Comment.IsReadOnly = True

        DD_CNFEACode.IsReadOnly = True
        CE_CustomsFee.IsReadOnly = True
        CE_CustomsValue.IsReadOnly = True
        CE_CustomsDutyPercent.IsReadOnly = True
        CE_CustomsDuty.IsReadOnly = True
        CE_VATPercent.IsReadOnly = True
        CE_VATAmount.IsReadOnly = True
        DD_DistrSumBy.IsReadOnly = True
        CEC_IncludeVATInCost.IsReadOnly = True

        MTImportDeclarationGrid.IsReadOnly = True

        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Copies Doc into the controls. Scalar fields go first, then the rows into the bound list. The
    ''' editors are then filled from the first Doc.SummsList entry, and last the posting entries.
    ''' DD_CNFEACode.Text is set before the amount editors so that any handler raised by those
    ''' assignments finds the same summs entry.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_CustomsCode.Code = .CustomsCode
            CE_CustomsFee.EditValue = .CustomsFee
            DD_CustomsFeeSyntAcc.Code = .CustomsFeeSyntAcc
            DD_CustomsDutySyntAcc.Code = .CustomsDutySyntAcc
            DD_CustomsValueSyntAcc.Code = .CustomsValueSyntAcc
            DD_DbVATSyntAcc.Code = .DbVATSyntAcc
            DD_CrVATSyntAcc.Code = .CrVATSyntAcc
            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            TE_DeclarationNumber.EditValue = .DeclarationNumber
            CB_Comment.EditValue = .Comment
            DD_DistrSumBy.Code = .DistrSumBy

            CEC_IncludeVATInCost.IsChecked = .IncludeVATInCost

            ' Rows are copied into the existing BindingList rather than replacing it, because the
            ' grid and the other methods hold this list instance.
            MTImportDeclarationList.Clear()
            For Each row In .MTList
                MTImportDeclarationList.Add(row)
            Next
            MTImportDeclarationGrid.ItemsSource = MTImportDeclarationList

            maxRowId = .MaxRowId

            ' With no summs entries the amount editors keep whatever values they had. Otherwise
            ' the first entry's code is shown. Duty and VAT come from summing that code's rows,
            ' not from recomputing value × percent. For example, rows of that code with duty
            ' 33.33, 33.33 and 33.34 show 100.00.
            If .SummsList.Count > 0 Then
                DD_CNFEACode.Text = .SummsList(0).CNFEACode.Trim
                CE_CustomsValue.EditValue = .SummsList(0).TotalCustomsValue
                CE_CustomsDutyPercent.EditValue = .SummsList(0).TotalCustomsDutyPercent
                CE_VATPercent.EditValue = .SummsList(0).TotalVATPercent

                Dim customsDuty As Decimal
                Dim vatSumma As Decimal
                customsDuty = 0
                vatSumma = 0
                For Each row In .MTList
                    If row.CNFEACode.Trim = .SummsList(0).CNFEACode.Trim Then
                        customsDuty += row.CustomsDuty
                        vatSumma += row.VATSumma
                    End If
                Next
                CE_CustomsDuty.EditValue = customsDuty
                CE_VATAmount.EditValue = vatSumma

                Dim declCNFEACodeList As New List(Of Core.DirectoriesInner.CodeCaptionPairsRow)
                For Each ro In .SummsList
                    Dim cpaClassifierRow As Core.Directories.CPAClassifierRow = BOS.Cache.CPACodes.GetCPAByCode(ro.CNFEACode.Trim)
                    If cpaClassifierRow IsNot Nothing Then
                        declCNFEACodeList.Add(New Core.DirectoriesInner.CodeCaptionPairsRow With {.Code = ro.CNFEACode.Trim, .Caption = cpaClassifierRow.Caption})
                    End If
                Next
            End If
            ChangeCNFEACaption()

            Dim EntriesList As New List(Of EntriesEngine.EntriesRow)
            ' Each stored entry goes through Clone with Doc before it reaches the control.
            ' RefreshEntriesControlFromDocument assigns the stored list directly instead.
            For Each entry In Doc.GetStoredEntriesList
                EntriesList.Add(entry.Clone(CType(Doc, PersistableObject)))
            Next
            GLE_Entries.EntriesRows = EntriesList
        End With
    End Sub

    ''' <summary>
    ''' A True argument locks the date, the amount editors, the distribution options and every grid
    ''' column, forbids deletion and hides the two grid buttons. False unlocks them. The document
    ''' number is not touched here.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)

        DC_Date.IsReadOnly = OnEdit

        CE_CustomsFee.IsReadOnly = OnEdit
        CE_CustomsValue.IsReadOnly = OnEdit
        CE_CustomsDutyPercent.IsReadOnly = OnEdit
        CE_CustomsDuty.IsReadOnly = OnEdit
        CE_VATPercent.IsReadOnly = OnEdit
        CE_VATAmount.IsReadOnly = OnEdit

        DD_DistrSumBy.IsReadOnly = OnEdit
        CEC_IncludeVATInCost.IsReadOnly = OnEdit

        For Each Column As GridColumn In MTImportDeclarationGrid.Grid.Columns
            Column.ReadOnly = OnEdit
        Next
        MTImportDeclarationGrid.AllowAdd = False
        MTImportDeclarationGrid.AllowDelete = Not OnEdit
        MTImportDeclarationGrid.AllowDublicate = False
        ' Re-enabled after the column loop so the income document search button still opens the
        ' base document on a locked document. Text entry stays off.
        IncomeDocCol.ReadOnly = False
        CType(IncomeDocCol.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False

        BE_ChooseMTIncomeDoc.Visibility = If(OnEdit, Visibility.Collapsed, Visibility.Visible)
        BE_Distribute.Visibility = If(OnEdit, Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>
    ''' The suggested number is the next value kept in BOS.Params. AfterStore advances it only when
    ''' the saved number equals it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = BOS.Params.MTImportDeclarationNumber
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' DocParams takes the date only after DoValidate passes and the value is not Nothing, so an
    ''' invalid or cleared date leaves the previous pattern date in place.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate Then
            If DC_Date.EditValue IsNot Nothing Then
                DocParams.ParamDate = CDate(DC_Date.EditValue)
            End If
        End If
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = CStr(DD_AnalyticGroup1.Code)
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = CStr(DD_AnalyticGroup2.Code)
    End Sub

    ''' <summary>
    ''' The dropdown's list is rebuilt from the current rows each time it opens, so it reflects rows
    ''' added or recoded since the last open.
    ''' </summary>
    Private Sub DD_CNFEACode_ClickDropDown(sender As Object, e As DropDownControlEventArgs) Handles DD_CNFEACode.ClickDropDown
        BindCNFEACodeDataView()
    End Sub

    ''' <summary>
    ''' Switching code loads that code's stored value and percents, or zero value with the default
    ''' percents if it has no summs entry. The duty and VAT amounts are then replaced by the sums
    ''' over that code's rows.
    ''' </summary>
    Private Sub DD_CNFEACode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_CNFEACode.EditValueChanged
        Dim summaCNFEARow As MTImportDeclaration.MTImportDeclarationSummsRow

        summaCNFEARow = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = DD_CNFEACode.Text.Trim)
        If summaCNFEARow Is Nothing Then
            CE_CustomsValue.EditValue = Decimal.Zero
            CE_CustomsDutyPercent.EditValue = mCustomsDutyPercent
            CE_VATPercent.EditValue = mConstVAT
        Else
            CE_CustomsValue.EditValue = summaCNFEARow.TotalCustomsValue
            CE_CustomsDutyPercent.EditValue = summaCNFEARow.TotalCustomsDutyPercent
            CE_VATPercent.EditValue = summaCNFEARow.TotalVATPercent
        End If
        RefreshCustomsDutyAndVATAmount()
    End Sub

    ''' <summary>
    ''' Recomputes duty as value × duty% and VAT as (value + duty) × VAT%, each rounded to 2 places.
    ''' For example, value 1000.00 at 5% gives duty 50.00, and at 20% VAT gives (1000 + 50) × 0.20 =
    ''' 210.00. The new value is also stored in the current code's summs entry so that later
    ''' redistribution uses it.
    ''' </summary>
    Private Sub CE_CustomsValue_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_CustomsValue.EditValueChanged
        If e.NewValue IsNot Nothing Then
            CE_CustomsDuty.EditValue = (CDec(e.NewValue) * CE_CustomsDutyPercent.Value / 100D).RoundAs(2)
            CE_VATAmount.EditValue = ((CE_CustomsValue.Value + CDec(CE_CustomsDuty.EditValue)) * CE_VATPercent.Value / 100D).RoundAs(2)
            Dim summaCNFEARow As MTImportDeclaration.MTImportDeclarationSummsRow

            summaCNFEARow = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = DD_CNFEACode.Text.Trim)
            If summaCNFEARow IsNot Nothing Then
                summaCNFEARow.TotalCustomsValue = CDec(e.NewValue)
            End If

        End If
    End Sub

    ''' <summary>
    ''' A hand-edited duty changes only the VAT amount, because VAT is charged on value plus duty.
    ''' The duty percent is left as it was.
    ''' </summary>
    Private Sub CE_CustomsDuty_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_CustomsDuty.EditValueChanged
        If e.NewValue IsNot Nothing Then
            CE_VATAmount.EditValue = ((CE_CustomsValue.Value + CDec(e.NewValue)) * CE_VATPercent.Value / 100D).RoundAs(2)
        End If
    End Sub

    ''' <summary>
    ''' Duty follows the new percent, and the percent is saved to the current code's summs entry.
    ''' VAT then follows if the duty change in turn raises CE_CustomsDuty_EditValueChanged.
    ''' </summary>
    Private Sub CE_CustomsDutyPercent_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_CustomsDutyPercent.EditValueChanged
        If e.NewValue IsNot Nothing Then
            CE_CustomsDuty.EditValue = (CE_CustomsValue.Value * CDec(e.NewValue) / 100D).RoundAs(2)
            Dim summaCNFEARow As MTImportDeclaration.MTImportDeclarationSummsRow

            summaCNFEARow = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = DD_CNFEACode.Text.Trim)
            If summaCNFEARow IsNot Nothing Then
                summaCNFEARow.TotalCustomsDutyPercent = CDec(e.NewValue)
            End If

        End If
    End Sub

    ''' <summary>
    ''' VAT follows the new percent on value plus the current duty, and the percent is saved to the
    ''' current code's summs entry.
    ''' </summary>
    Private Sub CE_VATPercent_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_VATPercent.EditValueChanged
        If e.NewValue IsNot Nothing Then
            CE_VATAmount.EditValue = ((CE_CustomsValue.Value + CE_CustomsDuty.Value) * CDec(e.NewValue) / 100D).RoundAs(2)
            Dim summaCNFEARow As MTImportDeclaration.MTImportDeclarationSummsRow

            summaCNFEARow = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = DD_CNFEACode.Text.Trim)
            If summaCNFEARow IsNot Nothing Then
                summaCNFEARow.TotalVATPercent = CDec(e.NewValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick one draft or processed income document and appends one declaration row
    ''' per material row. Its amount is converted with the document's exchange rate, and missing
    ''' CNFEA codes get a summs entry with default percents. Any exception, including the
    ''' duplicate-document one, goes to Settings.ErrorHandler.
    ''' </summary>
    Private Sub BE_ChooseMTIncomeDoc_Click(sender As Object, e As RoutedEventArgs) Handles BE_ChooseMTIncomeDoc.Click
        Try
            Dim documentsJournalDataView As New QuataVik.Accountant.WPFClient.Reports.DocumentsJournalDataView("MTBASEDOCS", "", CommonConst.TaxInvoiceTypes.ReturnBase, False)
            documentsJournalDataView.DocState = CStr(DocumentStates.DraftOrProcessedState)
            documentsJournalDataView.DialogOwnerWindow = Me

            ' The picker and browser are placed just below the button. The button's screen point
            ' is converted to device-independent units with TransformFromDevice, and the button
            ' height is added to Y.
            Dim screenPoint As Point = BE_ChooseMTIncomeDoc.PointToScreen(New Point(0, 0))
            Dim relativePoint As Point = PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice.Transform(screenPoint)
            Dim top As Double = relativePoint.Y + BE_ChooseMTIncomeDoc.ActualHeight
            Dim left As Double = relativePoint.X
            documentsJournalDataView.DialogTop = top
            documentsJournalDataView.DialogLeft = left

            Dim dataView As IDataView = documentsJournalDataView
            If dataView.ShowDialog(True, True) Then
                Dim modalBrowser As New ModalBrowser(documentsJournalDataView, False)
                modalBrowser.Owner = Me
                modalBrowser.Top = top
                modalBrowser.Left = left
                Dim isn As Guid

                If modalBrowser.Show(False) Then
                    With dataView
                        isn = CType(.KeyMember(modalBrowser.SelectedRowIndex), Guid)
                        If isn <> Guid.Empty Then
                            ' A base document may be imported only once; any existing row with the
                            ' same BaseISN aborts the whole import before rows are added.
                            If MTImportDeclarationList.ToList().FindIndex(Function(x) x.BaseISN = isn) <> -1 Then
                                Throw New ASException(BusinessObjects.Resources.Resources.BaseISNAlreadyExists)
                            End If
                            Dim dic As MTIncomeGE = CType(BOS.CS.LoadDocument(isn, False), MTIncomeGE)
                            For Each row In dic.MTList
                                Dim textileDeclarationRow = New MTImportDeclaration.MTImportDeclarationSpecificationRow(CType(Doc, PersistableObject))
                                With textileDeclarationRow
                                    .MTCode = row.MTCode
                                    .MTID = row.MTID
                                    .MTName = row.MTName
                                    ' Only a blank code is filled: the material's CPA code is
                                    ' taken when it is in the CPA cache with Type "1". Otherwise
                                    ' the row keeps a blank code and is grouped under the blank
                                    ' entry.
                                    If String.IsNullOrWhiteSpace(.CNFEACode) Then
                                        Dim material = BOS.Cache.Materials.GetMaterialByID(row.MTID, True)
                                        If material IsNot Nothing Then
                                            Dim rowCPAClassifierRow As Core.Directories.CPAClassifierRow
                                            rowCPAClassifierRow = BOS.Cache.CPACodes.GetCPAByCode(material.CPACode)
                                            If rowCPAClassifierRow IsNot Nothing Then
                                                If rowCPAClassifierRow.Type = "1" Then .CNFEACode = material.CPACode.Trim
                                            End If
                                        End If
                                    End If
                                    .UnitBrief = row.UnitBrief
                                    .UnitFraction = row.UnitFraction
                                    .Quantity = row.Quantity
                                    .SyntAcc = row.SyntAcc
                                    .BaseISN = dic.ISN
                                    .BaseRowID = row.RowID
                                    ' For VAT type "2" with a VAT row, the VAT part returned by
                                    ' CalcVATAmountByType is removed before conversion. For
                                    ' example, Summa 1200 with 200 of VAT, rate 40 and base 1
                                    ' gives (1200 − 200) × 40 / 1 = 40000.00. Otherwise the whole
                                    ' Summa is converted the same way. Both results are rounded to
                                    ' 2 places.
                                    If dic.VATType = "2" AndAlso row.VAT Then
                                        .Summa = ((row.Summa - BOS.CS.CalcVATAmountByType(row.Summa, "2", 2)) * CType(dic, MTIncome).CurrExChngRate / CType(dic, MTIncome).CurrExChngBase).RoundAs(2)
                                    Else
                                        .Summa = (row.Summa * CType(dic, MTIncome).CurrExChngRate / CType(dic, MTIncome).CurrExChngBase).RoundAs(2)
                                    End If
                                    .IncomeStorage = CType(dic, MTIncome).Storage
                                    .IncomeDate = dic.DocDate
                                    .IncomeDoc = Core.Resources.DocMTIncomeShort & If(String.IsNullOrWhiteSpace(dic.DocNum), "", " N " & dic.DocNum)
                                    ' Each row gets the current counter, which then advances, so
                                    ' ids stay distinct within the document as long as maxRowId
                                    ' was loaded from Doc.MaxRowId.
                                    .RowID = maxRowId
                                End With
                                maxRowId += 1
                                MTImportDeclarationList.Add(textileDeclarationRow)
                                ' Each code met during the import gets exactly one summs entry. A
                                ' new one starts with zero value and the default percents, so
                                ' nothing is distributed for it until a value is entered.
                                Dim mtNewCNFEACode As MTImportDeclaration.MTImportDeclarationSummsRow = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = textileDeclarationRow.CNFEACode.Trim)
                                If mtNewCNFEACode Is Nothing Then
                                    mtNewCNFEACode = New MTImportDeclaration.MTImportDeclarationSummsRow
                                    mtNewCNFEACode.CNFEACode = textileDeclarationRow.CNFEACode.Trim
                                    mtNewCNFEACode.TotalCustomsDutyPercent = mCustomsDutyPercent
                                    mtNewCNFEACode.TotalVATPercent = mConstVAT
                                    Doc.SummsList.Add(mtNewCNFEACode)
                                End If
                            Next

                            ChangeCNFEACaption()

                        End If
                    End With
                End If
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Spreads the duty and VAT amounts as they stand in the editors, including hand-edited ones,
    ''' over the selected code's rows. The editor value and percents are then saved to that code's
    ''' summs entry.
    ''' </summary>
    Private Sub BE_Distribute_Click(sender As Object, e As RoutedEventArgs) Handles BE_Distribute.Click
        DistributeInner(DD_CNFEACode.Text, CE_CustomsDuty.Value, CE_VATAmount.Value)
        Dim summaCNFEARow As MTImportDeclaration.MTImportDeclarationSummsRow = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = DD_CNFEACode.Text.Trim)
        If summaCNFEARow IsNot Nothing Then
            summaCNFEARow.TotalCustomsValue = CE_CustomsValue.Value
            summaCNFEARow.TotalCustomsDutyPercent = CE_CustomsDutyPercent.Value
            summaCNFEARow.TotalVATPercent = CE_VATPercent.Value
        End If
    End Sub

    ''' <summary>
    ''' Proportional split over the rows whose trimmed code matches, skipping the row with id RowID
    ''' (-1 skips none of the ids given out from maxRowId). The weight is Summa when
    ''' DD_DistrSumBy.Code is "1", otherwise Quantity. Every row but the last gets total / weight
    ''' sum × its weight, rounded to 2 places. The last row gets the remainder, so the row amounts
    ''' add up exactly to the totals. For example, 100.00 over three equal weights gives 33.33,
    ''' 33.33 and 33.34.
    ''' </summary>
    Private Sub DistributeInner(ByVal CNFEACode As String, ByVal TotalCustomsDuty As Decimal, ByVal TotalVATSumma As Decimal, Optional ByVal RowID As Integer = -1)
        Dim CNFEALastRows As New List(Of Integer)
        Dim Summa As Decimal = 0
        For RowInd As Integer = 0 To MTImportDeclarationList.Count - 1
            If MTImportDeclarationList(RowInd).CNFEACode.Trim = CNFEACode.Trim AndAlso MTImportDeclarationList(RowInd).RowID <> RowID Then
                If DD_DistrSumBy.Code = "1" Then
                    Summa += MTImportDeclarationList(RowInd).Summa
                Else
                    Summa += MTImportDeclarationList(RowInd).Quantity
                End If
                CNFEALastRows.Add(RowInd)
            End If
        Next
        ' With no matching rows, or a zero weight total, nothing is changed, which also avoids
        ' dividing by zero.
        If CNFEALastRows.Count > 0 AndAlso Summa > 0 Then
            Dim PrevCustomsDuty As Decimal = 0
            Dim PrevVATSumma As Decimal = 0
            For Each RowInd As Integer In CNFEALastRows
                Dim textileDeclarationRow As MTImportDeclaration.MTImportDeclarationSpecificationRow = MTImportDeclarationList(RowInd)
                If RowInd = CNFEALastRows(CNFEALastRows.Count - 1) Then
                    textileDeclarationRow.CustomsDuty = TotalCustomsDuty - PrevCustomsDuty
                    textileDeclarationRow.VATSumma = TotalVATSumma - PrevVATSumma
                Else
                    Dim SumForDistribute As Decimal
                    SumForDistribute = If(DD_DistrSumBy.Code = "1", textileDeclarationRow.Summa, textileDeclarationRow.Quantity)
                    textileDeclarationRow.CustomsDuty = (TotalCustomsDuty / Summa * SumForDistribute).RoundAs(2)
                    textileDeclarationRow.VATSumma = (TotalVATSumma / Summa * SumForDistribute).RoundAs(2)
                    PrevCustomsDuty += textileDeclarationRow.CustomsDuty
                    PrevVATSumma += textileDeclarationRow.VATSumma
                End If
            Next
            MTImportDeclarationGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Opens the income document a row was copied from, but only for the income document column and
    ''' a row that has a base document.
    ''' </summary>
    Private Sub MTImportDeclarationGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles MTImportDeclarationGrid.ClickDropDown
        Try
            Dim MTImportDeclarationLine As MTImportDeclaration.MTImportDeclarationSpecificationRow
            MTImportDeclarationLine = CType(MTImportDeclarationGrid.Grid.GetRow(e.rowHandle), MTImportDeclaration.MTImportDeclarationSpecificationRow)
            If MTImportDeclarationLine Is Nothing Then Exit Sub

            If e.column Is IncomeDocCol AndAlso MTImportDeclarationLine.BaseISN <> Guid.Empty Then
                modDocumentWindow.ShowDocument(MTImportDeclarationLine.BaseISN, , False, False, -1)
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs before the row is removed. If other rows share its code and that code has a summs
    ''' entry, the user may have the code's totals respread over the remaining rows; passing the
    ''' row's id leaves the departing row out of the weights.
    ''' </summary>
    Private Sub MTImportDeclarationGrid_DeletingRow(sender As Object, e As DocumentGridDeletingRowEventArgs) Handles MTImportDeclarationGrid.DeletingRow
        Dim row As MTImportDeclaration.MTImportDeclarationSpecificationRow = CType(MTImportDeclarationGrid.Grid.GetRow(e.rowHandle), MTImportDeclaration.MTImportDeclarationSpecificationRow)
        If row Is Nothing Then Exit Sub

        If MTImportDeclarationList.ToList().FindIndex(Function(x As MTImportDeclaration.MTImportDeclarationSpecificationRow) x.CNFEACode.Trim = row.CNFEACode.Trim AndAlso x.RowID <> row.RowID) <> -1 AndAlso (Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = row.CNFEACode.Trim) IsNot Nothing) Then
            If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.RedistributeAmountsForOneCNFEA, row.CNFEACode.Trim), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                RedistributeSumms(row.CNFEACode.Trim, row.RowID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' After removal the code count in the label and the duty and VAT editors are brought up to
    ''' date with the remaining rows.
    ''' </summary>
    Private Sub MTImportDeclarationGrid_DeletedRow(sender As Object) Handles MTImportDeclarationGrid.DeletedRow
        ChangeCNFEACaption()
        RefreshCustomsDutyAndVATAmount()
    End Sub

    ''' <summary>
    ''' A changed CNFEA code moves the row between two code groups. Other edits to the duty or VAT
    ''' columns only refresh the editors when the row belongs to the code shown there.
    ''' </summary>
    Private Sub MTImportDeclarationTableView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles MTImportDeclarationTableView.CellValueChanged
        Dim textileDeclarationRow As MTImportDeclaration.MTImportDeclarationSpecificationRow
        textileDeclarationRow = CType(MTImportDeclarationGrid.Grid.GetRow(e.RowHandle), MTImportDeclaration.MTImportDeclarationSpecificationRow)
        If textileDeclarationRow Is Nothing Then Exit Sub

        If e.Column Is CNFEACodeCol AndAlso e.Value IsNot Nothing Then
            Dim OldText As String = CStr(e.OldValue).Trim
            Dim NewText As String = CStr(e.Value).Trim
            Dim SummaCNFEARowOld As MTImportDeclaration.MTImportDeclarationSummsRow
            Dim SummaCNFEARowNew As MTImportDeclaration.MTImportDeclarationSummsRow
            SummaCNFEARowOld = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = OldText)
            SummaCNFEARowNew = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = NewText)
            ' The question is asked only when the old or new code has a non-zero customs value and
            ' still has another row besides this one; otherwise the code group is left as is.
            If (SummaCNFEARowOld IsNot Nothing AndAlso SummaCNFEARowOld.TotalCustomsValue <> 0 AndAlso MTImportDeclarationList.ToList().FindIndex(Function(x) x.CNFEACode.Trim = OldText AndAlso x.RowID <> textileDeclarationRow.RowID) <> -1) OrElse (SummaCNFEARowNew IsNot Nothing AndAlso SummaCNFEARowNew.TotalCustomsValue <> 0 AndAlso MTImportDeclarationList.ToList().FindIndex(Function(x) x.CNFEACode.Trim = NewText AndAlso x.RowID <> textileDeclarationRow.RowID) <> -1) Then
                If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.RedistributeAmountsForTwoCNFEA, OldText, NewText), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                    ' The moved row's amounts are zeroed first. RedistributeSummsInner skips a
                    ' code whose totals are zero, and without this the row would keep amounts
                    ' computed for its old code.
                    textileDeclarationRow.CustomsDuty = 0
                    textileDeclarationRow.VATSumma = 0
                    RedistributeSumms(OldText)
                    RedistributeSumms(NewText)
                    If DD_CNFEACode.Text.Trim = NewText Then
                        RefreshCustomsDutyAndVATAmount()
                    End If
                End If
            End If

            ' The new code needs a summs entry with default percents so that it can be chosen and
            ' distributed later.
            If SummaCNFEARowNew Is Nothing Then
                SummaCNFEARowNew = New MTImportDeclaration.MTImportDeclarationSummsRow
                SummaCNFEARowNew.CNFEACode = NewText
                SummaCNFEARowNew.TotalCustomsDutyPercent = mCustomsDutyPercent
                SummaCNFEARowNew.TotalVATPercent = mConstVAT
                Doc.SummsList.Add(SummaCNFEARowNew)
            End If
            ChangeCNFEACaption()
        ElseIf e.Column Is CustomsDutyCol OrElse e.Column Is VATSummaCol Then
            If textileDeclarationRow.CNFEACode.Trim = DD_CNFEACode.Text.Trim Then
                RefreshCustomsDutyAndVATAmount()
            End If
        End If

        MTImportDeclarationGrid.Grid.RefreshData()
    End Sub

    ''' <summary>
    ''' Looks up the code's summs entry and, if one exists, respreads its totals. A code with no
    ''' entry is left untouched.
    ''' </summary>
    Private Sub RedistributeSumms(ByVal CNFEACode As String, Optional ByVal RowID As Integer = -1)
        Dim summaCNFEARow As MTImportDeclaration.MTImportDeclarationSummsRow = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = CNFEACode.Trim)
        If summaCNFEARow IsNot Nothing Then
            RedistributeSummsInner(summaCNFEARow, RowID)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the totals from the stored entry rather than from the editors: duty = value ×
    ''' duty% and VAT = (value + duty) × VAT%, both rounded to 2 places. For example, 1000 at 5% and
    ''' 20% gives 50.00 and 210.00. When both totals are zero, no distribution takes place and row
    ''' amounts stay as they are.
    ''' </summary>
    Private Sub RedistributeSummsInner(ByVal SummsListRow As MTImportDeclaration.MTImportDeclarationSummsRow, Optional ByVal RowID As Integer = -1)
        With SummsListRow
            Dim CustomsDutyTotal As Decimal = (.TotalCustomsValue * .TotalCustomsDutyPercent / 100).RoundAs(2)
            Dim VATTotal As Decimal = ((.TotalCustomsValue + CustomsDutyTotal) * .TotalVATPercent / 100).RoundAs(2)
            If CustomsDutyTotal <> 0 OrElse VATTotal <> 0 Then DistributeInner(.CNFEACode, CustomsDutyTotal, VATTotal, RowID)
        End With

    End Sub

    ''' <summary>
    ''' Builds one entry per distinct trimmed code found in the rows. It reuses the Doc.SummsList
    ''' entry when there is one; otherwise it makes a default entry that is shown but not added to
    ''' Doc.SummsList. The list is sorted by code.
    ''' </summary>
    Private Sub BindCNFEACodeDataView()
        Dim CNFEASummsListRow As MTImportDeclaration.MTImportDeclarationSummsRow
        Dim declCNFEACodeList As New List(Of MTImportDeclaration.MTImportDeclarationSummsRow)

        For Each multimediaRow In MTImportDeclarationList
            If Not declCNFEACodeList.Exists(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = multimediaRow.CNFEACode.Trim) Then
                Dim rowCNFEA As MTImportDeclaration.MTImportDeclarationSummsRow
                rowCNFEA = Doc.SummsList.Find(Function(x As MTImportDeclaration.MTImportDeclarationSummsRow) x.CNFEACode.Trim = multimediaRow.CNFEACode.Trim)
                If rowCNFEA Is Nothing Then
                    CNFEASummsListRow = New MTImportDeclaration.MTImportDeclarationSummsRow
                    CNFEASummsListRow.CNFEACode = multimediaRow.CNFEACode.Trim
                    CNFEASummsListRow.TotalCustomsDutyPercent = mCustomsDutyPercent
                    CNFEASummsListRow.TotalVATPercent = mConstVAT
                    declCNFEACodeList.Add(CNFEASummsListRow)
                Else
                    declCNFEACodeList.Add(rowCNFEA)
                End If
            End If
        Next

        declCNFEACodeList.Sort(Function(x, y) (x.CNFEACode.CompareTo(y.CNFEACode.Trim)))

        DD_CNFEACode.DataView = New DirectoriesInner.CNFEASummsForDeclarationDataView(declCNFEACodeList)
    End Sub

    ''' <summary>
    ''' Sets the duty and VAT editors to the sums over the rows of the shown code. Duty is set
    ''' before VAT, so a VAT recomputation raised by the duty change is overwritten by the row sum.
    ''' With no rows at all the editors are left unchanged.
    ''' </summary>
    Private Sub RefreshCustomsDutyAndVATAmount()
        If MTImportDeclarationList.Count > 0 Then
            Dim customsDuty, vatSumma As Decimal
            customsDuty = 0
            vatSumma = 0
            For Each row In MTImportDeclarationList
                If row.CNFEACode.Trim = DD_CNFEACode.Text.Trim Then
                    customsDuty += row.CustomsDuty
                    vatSumma += row.VATSumma
                End If
            Next
            CE_CustomsDuty.EditValue = customsDuty
            CE_VATAmount.EditValue = vatSumma
        End If
    End Sub

    ''' <summary>
    ''' The label counts distinct trimmed codes, and a blank code counts as one. For example, codes
    ''' "A", "A " and "" give 2.
    ''' </summary>
    Private Sub ChangeCNFEACaption()
        Dim CNFEACodesList = MTImportDeclarationList.Select(Function(x As MTImportDeclaration.MTImportDeclarationSpecificationRow) x.CNFEACode.Trim).Distinct
        CType(DD_CNFEACode.Parent, LayoutItem).Label = BusinessObjects.Resources.Resources.MTImpDeclCNFEARows & " (" & CNFEACodesList.Count & ")"
    End Sub

    ''' <summary>
    ''' Grouping puts the CNFEA column at group index 0 and adds sum summaries for the duty and VAT
    ''' columns. Turning it off clears all group summaries, so turning it back on does not leave
    ''' duplicates.
    ''' </summary>
    Private Sub CEC_GroupByCNFEAColumn_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CEC_GroupByCNFEAColumn.EditValueChanged
        If CBool(e.NewValue) Then
            CNFEACodeCol.GroupIndex = 0
            CNFEACodeCol.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending

            Dim tsCustomsDutyCol As New GridSummaryItem
            tsCustomsDutyCol.FieldName = CustomsDutyCol.Name
            tsCustomsDutyCol.DisplayFormat = DecimalExtension.GetCurrencyFormat(16, 2)
            tsCustomsDutyCol.SummaryType = DevExpress.Data.SummaryItemType.Sum
            MTImportDeclarationGrid.Grid.GroupSummary.Add(tsCustomsDutyCol)

            Dim tsVATSummaCol As New GridSummaryItem
            tsVATSummaCol.FieldName = VATSummaCol.Name
            tsVATSummaCol.DisplayFormat = DecimalExtension.GetCurrencyFormat(16, 2)
            tsVATSummaCol.SummaryType = DevExpress.Data.SummaryItemType.Sum
            MTImportDeclarationGrid.Grid.GroupSummary.Add(tsVATSummaCol)

            MTImportDeclarationGrid.Grid.AutoExpandAllGroups = True
            MTImportDeclarationTableView.GroupSummaryDisplayMode = DevExpress.Xpf.Grid.GroupSummaryDisplayMode.AlignByColumns
            MTImportDeclarationTableView.ShowGroupedColumns = True
        Else
            CNFEACodeCol.GroupIndex = -1
            MTImportDeclarationGrid.Grid.GroupSummary.Clear()
        End If
    End Sub

    ''' <summary>
    ''' A change of distribution base respreads every code from its stored totals. This is attached
    ''' only in OnNew and OnEdit, after loading.
    ''' </summary>
    Private Sub DD_DistrSumBy_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        For Each row In Doc.SummsList
            RedistributeSummsInner(row)
        Next
    End Sub

    ''' <summary>
    ''' BarButtonMTOperJournal and BarButtonJumpTo are always created, because other methods set
    ''' their IsEnabled. Their content and links are added only when the user may use them.
    ''' BarButtonCreateBasedOnDoc is created only when permitted.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()

        AddRibbonPageGroupActions()

        BarSubItemJournals = New DevExpress.Xpf.Bars.BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonMTOperJournal = New DevExpress.Xpf.Bars.BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then
            With BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink())
            Dim bl As DevExpress.Xpf.Bars.BarItemLink = BarButtonMTOperJournal.CreateLink
            bl.MergeType = BarItemMergeType.MergeItems
            BarSubItemJournals.ItemLinks.Add(bl)
        End If

        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PaymentOrder, True) Then
            BarButtonCreateBasedOnDoc = New DevExpress.Xpf.Bars.BarButtonItem
            With BarButtonCreateBasedOnDoc
                .Content = Core.Resources.CreateBasedOnDoc
                .KeyGesture = New System.Windows.Input.KeyGesture(Key.Y, ModifierKeys.Control Or ModifierKeys.Shift)
                .Glyph = Settings.GetImage("doc_based_on_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png", False, "")
            End With
            BarManager.Items.Add(BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink())
        End If

        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With

            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If

        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())
    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        modDocumentWindow.ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, CType(Doc, Document), False)
    End Sub

    ''' <summary>
    ''' A payment order can be created only from a stored, unchanged document. The user is asked to
    ''' save first, with No as the default. A declined question or a failed save stops here.
    ''' </summary>
    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            If Not Doc.StoredInDb OrElse IsChanged Then
                If MessageBox.Show(Core.Resources.ForActionMustSaveDoc, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    If Not SaveDocument(False) Then Exit Sub
                Else
                    Exit Sub
                End If
            End If
            modDocumentWindow.CreateNewPayOrdDocCommon(Doc, 0, 0, "")
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        modDocumentWindow.JumpToDocInJournal(Doc.ISN, DocumentType.MTImportDeclarationDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    ''' <summary>
    ''' Writes the controls back into Doc before storing. An empty date is stored as Date.MinValue,
    ''' and the analytic groups are written only when their controls exist. The rows are rebuilt
    ''' from the bound list, and maxRowId is saved so ids keep rising after reload.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = CDate(DC_Date.EditValue)
            Else
                .DocDate = Date.MinValue
            End If
            .CustomsCode = DD_CustomsCode.Code
            .CustomsFee = CE_CustomsFee.Value
            .CustomsFeeSyntAcc = DD_CustomsFeeSyntAcc.Code
            .CustomsDutySyntAcc = DD_CustomsDutySyntAcc.Code
            .CustomsValueSyntAcc = DD_CustomsValueSyntAcc.Code
            .DbVATSyntAcc = DD_DbVATSyntAcc.Code
            .CrVATSyntAcc = DD_CrVATSyntAcc.Code

            If Doc.ParamAnalyticsCount <> 0 Then
                Doc.AnalyticGroup1 = CStr(DD_AnalyticGroup1.Code)
                If Doc.ParamAnalyticsCount = 2 Then
                    Doc.AnalyticGroup2 = CStr(DD_AnalyticGroup2.Code)
                End If
            End If

            .DeclarationNumber = TE_DeclarationNumber.Text
            .Comment = CB_Comment.Text
            .DistrSumBy = DD_DistrSumBy.Code

            .IncludeVATInCost = CType(CEC_IncludeVATInCost.IsChecked, Boolean)

            .MTList.Clear()
            For Each row In Me.MTImportDeclarationList
                .MTList.Add(row)
            Next
            .MaxRowId = Me.maxRowId
            ' Hand-edited entries are copied into the document as they are. Otherwise the store
            ' request is told to regenerate the entries from the document.
            If Me.GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                Doc.SetNewEntryList()
                For Each entriesRow In GLE_Entries.EntriesRows
                    Doc.AddNewEntry(entriesRow)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        With Doc
            ' Advances the suggested next number only when this document used it, so saving under
            ' a hand-typed number leaves the sequence alone.
            If BOS.Params.MTImportDeclarationNumber.Trim = .DocNum.Trim Then BOS.Params.MTImportDeclarationNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)

            ' Paired with the AddHandler in OnNew and OnEdit. Without this, a later attach would
            ' add a second subscription and every base change would redistribute twice.
            RemoveHandler DD_DistrSumBy.EditValueChanged, AddressOf DD_DistrSumBy_EditValueChanged

            WriteInHistory()

            ' Refreshes this document's line in the open journal panel, if that panel is still
            ' open.
            Dim dvp As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If dvp IsNot Nothing Then dvp.Update(.ISN, True)
        End With

        BarButtonMTOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Rebuilds the entries without storing the document, and reloads the control only when
    ''' regeneration succeeded.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps a field name to the control for that field. An unknown name gives Nothing, and so do
    ''' the analytic names when those dropdowns were not created.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Control
        Dim control As Control
        Select Case name
            Case "Date"
                control = DC_Date
            Case "AnalyticGroup1"
                control = DD_AnalyticGroup1
            Case "AnalyticGroup2"
                control = DD_AnalyticGroup2
            Case "CustomsFeeSyntAcc"
                control = DD_CustomsFeeSyntAcc
            Case "CustomsDutySyntAcc"
                control = DD_CustomsDutySyntAcc
            Case "CustomsValueSyntAcc"
                control = DD_CustomsValueSyntAcc
            Case "DbVATSyntAcc"
                control = DD_DbVATSyntAcc
            Case "CrVATSyntAcc"
                control = DD_CrVATSyntAcc
            Case "MTList"
                control = MTImportDeclarationGrid
            Case "EntriesEngine"
                control = GLE_Entries
            Case Else
                control = Nothing
        End Select

        Return control
    End Function

End Class
