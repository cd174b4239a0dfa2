' Edits an accounts-revaluation document in a WPF window: header fields (number, date, comment),
' income and expense accounts with their partner and analytic codes, rounding degree, a
' previous-day-rate flag, a read-only grid of revaluation rows and the generated ledger entries.
' ConstructUI builds the controls once. OnNew, OnEdit and OnView then copy the document into them
' through LoadDataToControls, and FillDocument copies them back before the base class stores it.
' AfterStore advances the shared number counter and refreshes the journal panel. Which partner and
' analytic controls exist depends on BOS.Params.AnalyticsCount, so every access to them is guarded
' by the two analytic flags.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports LoadActions = QuataVik.Accountant.BusinessObjects.DocumentsWorkCore.DocLoadActions
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl

Public Class SyntAccPartGroupRevaluationWindow
  Inherits POEntriesDocumentWindow(Of SyntAccPartGroupRevaluation)

#Region " Fields "

  Private WithEvents BE_DocNum As ButtonEditExt
  Private DC_Date As DateEditControl
  Private WithEvents DD_IncomeSyntAcc As DropDownControl
  Private WithEvents DD_ExpenseSyntAcc As DropDownControl
  Private CE_RoundDegree As PopupCalcEditExt
  Private CEC_PrevDayRate As CheckEditExt
  Private CB_Comment As ComboBoxEditExt

  Private WithEvents DD_IncAccAnalytic1Code As DropDownControl
  Private WithEvents DD_IncAccAnalytic2Code As DropDownControl
  Private DD_IncAccPartnerCode As DropDownControl
  Private WithEvents DD_ExpAccAnalytic1Code As DropDownControl
  Private WithEvents DD_ExpAccAnalytic2Code As DropDownControl
  Private DD_ExpAccPartnerCode As DropDownControl

  Private WithEvents AccRvlGrid As DocumentGridControl
  Private WithEvents AccRvlTableView As TableView
  ''' <summary>
  ''' Rows bound to the grid; LoadDataToControls fills it from the document and FillDocument copies
  ''' it back into RevaluationList.
  ''' </summary>
  Private AccRvlList As BindingList(Of SyntAccPartGroupRevaluation.RevaluationSpecificationRow)
  Private CurCol As DocumentGridColumn
  Private AccCol As DocumentGridColumn

  Private PartCodeCol As DocumentGridColumn
  Private PartNameCol As DocumentGridColumn

  Private An1CodeCol As DocumentGridColumn
  Private An1NameCol As DocumentGridColumn

  Private An2CodeCol As DocumentGridColumn
  Private An2NameCol As DocumentGridColumn

  Private WithEvents GLE_Entries As EntriesControl

  Private WithEvents BarButtonJumpTo As BarButtonItem

  ''' <summary>
  ''' Rows chosen by the caller before the window opens; OnNew throws when this is Nothing or empty,
  ''' so it must be set before a new document is started.
  ''' </summary>
  Public SelectedRows As List(Of SyntAccPartGroupRevaluation.RevaluationSpecificationRow) = Nothing

  ''' <summary>
  ''' AnalyticsCount 0 enables neither flag, 1 enables only the first, and 2 enables both. Because
  ''' flag 2 implies flag 1, the partner controls exist whenever either flag is True.
  ''' </summary>
  Dim IsAnalytic1Enabled As Boolean = (BOS.Params.AnalyticsCount <> 0)
  Dim IsAnalytic2Enabled As Boolean = (BOS.Params.AnalyticsCount = 2)
#End Region

#Region " Properties "

  Protected Overrides ReadOnly Property Caption As String
    Get
      Return BusinessObjects.Resources.Resources.AccGroupRevaluation
    End Get
  End Property

  Public Overrides ReadOnly Property HelpID As String
    Get
      Return "Accounting_Documents_AccountsRevaluation"
    End Get
  End Property

#End Region

#Region " Overriding WorkDocumentWindowBase Interface "

  Protected Overrides Sub ConstructUI()
    MyBase.ConstructUI()

    AddItemsToRibbon()

    ' An unsaved document has no journal entry to jump to; AfterStore turns the button on after
    ' the first save.
    If Not Doc.StoredInDb Then
      BarButtonJumpTo.IsEnabled = False
    End If

    ' One data view is shared by both account drop-downs. Partner-identified accounts are listed
    ' only when ShowPartIdentAccounts is set.
    Dim ChartOfAccountsDataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(BOS.Params.ShowPartIdentAccounts,
                                                                  ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent))

    Dim MainGroup As LayoutGroup = AddLayoutGroup()

    DC_Date = AddDateControl(MainGroup, Core.Resources.DateWord, True, False)
    DC_Date.Margin = New Thickness(0, 0, 10, 0)
    ' The length is capped at gLenDocNum; the magic button fills in the next number from the
    ' parameters counter through SetNextDocumentNumber.
    BE_DocNum = AddButtonEditControl(MainGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1)
    BE_DocNum.AllowMagicButton = True
    BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
    Dim TabControl As DXTabControl = AddTabControl()

    Dim GeneralGroup As LayoutGroup = AddTabedGroup(TabControl, Core.Resources.General)

    ' Suggestions are the captions of the STDCOMM cached list, and free text up to 255 characters
    ' is also accepted.
    CB_Comment = AddComboBoxControl(GeneralGroup, Core.Resources.Comment, 255, False, BOS.Cache.CodeCaptionCache("STDCOMM").GetList().[Select](Function(row) row.Caption))
    DD_IncomeSyntAcc = AddDropDownControl(GeneralGroup, BusinessObjects.Resources.Resources.IncomeAccount, False, ChartOfAccountsDataView)
    If IsAnalytic1Enabled Then
      ' Partner and analytic controls start read-only; the account EditValueChanged handlers
      ' unlock them when the chosen account carries that dimension.
      DD_IncAccPartnerCode = AddDropDownControl(GeneralGroup, Core.Resources.Partner, False, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True)
      DD_IncAccPartnerCode.IsReadOnly = True
      DD_IncAccAnalytic1Code = AddDropDownControl(GeneralGroup, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, False))
      DD_IncAccAnalytic1Code.IsReadOnly = True
    End If
    If IsAnalytic2Enabled Then
      DD_IncAccAnalytic2Code = AddDropDownControl(GeneralGroup, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, False))
      DD_IncAccAnalytic2Code.IsReadOnly = True
    End If
    DD_ExpenseSyntAcc = AddDropDownControl(GeneralGroup, BusinessObjects.Resources.Resources.ExpenseAccount, False, ChartOfAccountsDataView)
    If IsAnalytic1Enabled Then
      DD_ExpAccPartnerCode = AddDropDownControl(GeneralGroup, Core.Resources.Partner, False, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True)
      DD_ExpAccPartnerCode.IsReadOnly = True
      DD_ExpAccAnalytic1Code = AddDropDownControl(GeneralGroup, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, False))

      DD_ExpAccAnalytic1Code.IsReadOnly = True
    End If
    If IsAnalytic2Enabled Then

      DD_ExpAccAnalytic2Code = AddDropDownControl(GeneralGroup, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, False))

      DD_ExpAccAnalytic2Code.IsReadOnly = True
    End If
    CE_RoundDegree = AddNumericControl(GeneralGroup, Core.Resources.DegreeOfRound, False, 1, 0, False, True)

    CE_RoundDegree.MaskType = MaskType.RegEx
    ' The regex mask accepts exactly one of 0, 1 or 2. With MaskIgnoreBlank False, a blank value
    ' is checked against the mask instead of being skipped.
    CE_RoundDegree.Mask = "0|1|2"
    CE_RoundDegree.MaskIgnoreBlank = False
    CE_RoundDegree.MaskShowPlaceHolders = False




    CEC_PrevDayRate = AddBooleanControl(GeneralGroup, BusinessObjects.Resources.Resources.PrevDayRate)
    GLE_Entries = AddEntriesControl(GeneralGroup)
    GLE_Entries.AllowPattern = False

    Dim AccountsGroup As LayoutGroup = AddTabedGroup(TabControl, BusinessObjects.Resources.Resources.Accounts)

    AccRvlGrid = AddGrid(AccountsGroup, BusinessObjects.Resources.Resources.Accounts, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)
    AccRvlGrid.IsRequired = True
    ' The grid only shows rows taken from the document; it is marked required, so a document
    ' without revaluation rows fails validation.
    AccRvlGrid.IsReadOnly = True
    AccRvlTableView = AccRvlGrid.View

    ' Column field names must match property names of RevaluationSpecificationRow, or the cells
    ' stay empty.
    CurCol = AccRvlGrid.AddDropDownColumn("CurrCode", Core.Resources.Curr, 3, True)
    AccCol = AccRvlGrid.AddDropDownColumn("SyntAcc", Core.Resources.Account, 12, True)

    PartCodeCol = AccRvlGrid.AddDropDownColumn("PartCode", Core.Resources.Partner, 12, True)
    PartNameCol = AccRvlGrid.AddDropDownColumn("PartName", Core.Resources.Name, 50, True)
    PartNameCol.Width = 125

    If IsAnalytic1Enabled Then
      An1CodeCol = AccRvlGrid.AddDropDownColumn("Analytic1Code", BusinessObjects.Resources.Resources.AnalyticGroup1Short, 12, True)
      An1NameCol = AccRvlGrid.AddDropDownColumn("Analytic1Name", Core.Resources.Name, 50, True)
      An1NameCol.Width = 125
    End If
    If IsAnalytic2Enabled Then
      An2CodeCol = AccRvlGrid.AddDropDownColumn("Analytic2Code", BusinessObjects.Resources.Resources.AnalyticGroup2Short, 12, True)
      An2NameCol = AccRvlGrid.AddDropDownColumn("Analytic2Name", Core.Resources.Name, 50, True)
      An2NameCol.Width = 125
    End If
    AccRvlList = New BindingList(Of SyntAccPartGroupRevaluation.RevaluationSpecificationRow)

    MinWidth = SizeCalculator.Width(670)
    MinHeight = SizeCalculator.Height(500)

    ' The registry key is the numeric document type, so every window of this type shares its saved
    ' layout; 1055×540 is the size used when nothing is saved yet.
    RegistryKey = CInt(DocumentType.SyntAccPartGroupRevaluationDoc).ToString

    RestoreSettings(1055, 540)
  End Sub

  ''' <summary>
  ''' Order matters here: entries are reset, the document is loaded, and then the date and default
  ''' accounts override what was loaded. The number is assigned last, after the SelectedRows
  ''' precondition has been checked.
  ''' </summary>
  Protected Overrides Sub OnNew()
    MyBase.OnNew()

    GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)
    LoadDataToControls()

    DC_Date.EditValue = Settings.HostingEnvironment().CurrentDate

    ' Defaults apply only when both accounts are empty, so a document that already carries either
    ' account keeps both as loaded.
    If String.IsNullOrWhiteSpace(DD_IncomeSyntAcc.Code) AndAlso
       String.IsNullOrWhiteSpace(DD_ExpenseSyntAcc.Code) Then
      DD_IncomeSyntAcc.Code = BOS.Params.IncomeAccount
      DD_ExpenseSyntAcc.Code = BOS.Params.ExpensesAccount
    End If

    If SelectedRows Is Nothing OrElse SelectedRows.Count = 0 Then
      ' Error code 64 accompanies the message about revaluing from remains; nothing after this
      ' line runs on a new document without selected rows.
      Throw New ASException($"{BusinessObjects.Resources.Resources.RevAccFromRemains}", 64)
    End If

    SetNextDocumentNumber()

  End Sub

  ''' <summary>
  ''' After a save the window does not reopen as a blank new document.
  ''' </summary>
  Protected Overrides Function AllowNewAfterSave() As Boolean
    Return False
  End Function

  Protected Overrides Sub OnEdit()
    MyBase.OnEdit()

    LoadDataToControls()
    ' Date, accounts, rounding and rate flag stay editable only for drafts or deleted documents.
    ' Number and comment remain editable in either case.
    SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
    SetFocusOnActivation = BE_DocNum
    WriteInHistory()
  End Sub

  Protected Overrides Sub OnView()
    MyBase.OnView()

    ' View mode first locks the same fields as edit mode and then additionally locks number,
    ' comment and entries.
    LoadDataToControls()

    SetReadOnlyOnEditOnNewAfterSave(True)
    BE_DocNum.IsReadOnly = True
    CB_Comment.IsReadOnly = True
    GLE_Entries.IsReadOnly = True
  End Sub

  ''' <summary>
  ''' Setting the account codes first fires their EditValueChanged handlers, which may clear partner
  ''' and analytic codes. The stored codes are written after that, so the document's values win.
  ''' Setting the income analytic codes can also copy into the expense ones, but the expense lines
  ''' here then overwrite them with the stored values.
  ''' </summary>
  Private Sub LoadDataToControls()
    With Doc
      BE_DocNum.EditValue = .DocNum
      DC_Date.EditValue = .DocDate
      CB_Comment.EditValue = .Comment
      DD_IncomeSyntAcc.Code = .IncomeSyntAcc
      DD_ExpenseSyntAcc.Code = .ExpenseSyntAcc
      CE_RoundDegree.EditValue = .RoundDegree
      CEC_PrevDayRate.IsChecked = .PrevDayRate

      If IsAnalytic1Enabled Then
        DD_IncAccPartnerCode.Code = .IncAccPartnerCode
        DD_IncAccAnalytic1Code.Code = .IncAccAnalyticGroup1
        DD_ExpAccPartnerCode.Code = .ExpAccPartnerCode
        DD_ExpAccAnalytic1Code.Code = .ExpAccAnalyticGroup1
      End If
      If IsAnalytic2Enabled Then
        DD_IncAccAnalytic2Code.Code = .IncAccAnalyticGroup2
        DD_ExpAccAnalytic2Code.Code = .ExpAccAnalyticGroup2
      End If

      ' Only a document that has rows replaces SelectedRows and the grid list; with an empty
      ' RevaluationList both are left as they were.
      If .RevaluationList.Count <> 0 Then
        SelectedRows = New List(Of SyntAccPartGroupRevaluation.RevaluationSpecificationRow)
        AccRvlList.Clear()
        For Each rev As SyntAccPartGroupRevaluation.RevaluationSpecificationRow In .RevaluationList
          SelectedRows.Add(rev)
          AccRvlList.Add(rev)
        Next
      End If
    End With

    AccRvlGrid.ItemsSource = AccRvlList
    Dim ResultEntriesRows = New List(Of EntriesEngine.EntriesRow)

    ' Stored entries are cloned against Doc, so edits in the entries control do not touch the
    ' document until FillDocument writes them back.
    For Each StoredEntry As EntriesEngine.EntriesRow In Doc.GetStoredEntriesList
      ResultEntriesRows.Add(StoredEntry.Clone(Doc))
    Next

    GLE_Entries.EntriesRows = ResultEntriesRows
  End Sub

  ''' <summary>
  ''' The parameter is the read-only flag itself: True locks the fields and False unlocks them.
  ''' </summary>
  Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)
    DC_Date.IsReadOnly = OnEdit
    DD_IncomeSyntAcc.IsReadOnly = OnEdit
    DD_ExpenseSyntAcc.IsReadOnly = OnEdit
    CE_RoundDegree.IsReadOnly = OnEdit
    CEC_PrevDayRate.IsReadOnly = OnEdit
  End Sub

#End Region

#Region " BE_DocNum Event Handlers "


  Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
    SetNextDocumentNumber()
    BE_DocNum.SelectAll()
  End Sub

  Private Sub SetNextDocumentNumber()
    ' The number comes from the parameters counter, which AfterStore advances once a document
    ' saved under that number is stored.
    BE_DocNum.EditValue = BOS.Params.SyntAccPartGroupRevaluationNumber
  End Sub


#End Region

#Region " Methods to Modify RibbonView "

  Private Sub AddItemsToRibbon()
    BarButtonJumpTo = New BarButtonItem()

    ' The button object is always created, so later IsEnabled assignments have a target, but it is
    ' shown only to users allowed to open the all-documents journal.
    If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
      AddRibbonPageGroupActions()
      With BarButtonJumpTo
        .Content = Core.Resources.JumpTo
        .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
        .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
        RibbonPageGroupActions.ItemLinks.Add(.CreateLink())
        Ribbon.ToolbarItemLinks.Add(.CreateLink())
      End With
    End If

  End Sub

  Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
    ' From and to are both the document date, so the journal opens on that single day with this
    ' document located.
    modDocumentWindow.JumpToDocInJournal(Doc.ISN, DocumentType.SyntAccPartGroupRevaluationDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
  End Sub

#End Region

#Region " Saving Document "

  ''' <summary>
  ''' Runs before storing and makes the document mirror the window. An empty date becomes
  ''' Date.MinValue, and analytic fields are written only when their controls exist.
  ''' </summary>
  Protected Overrides Sub FillDocument(sr As StoreRequest)
    With Doc
      .DocNum = BE_DocNum.Text
      If DC_Date.EditValue.HasValue Then
        .DocDate = DC_Date.EditValue.Value
      Else
        .DocDate = Date.MinValue
      End If
      .Comment = CB_Comment.Text
      .IncomeSyntAcc = DD_IncomeSyntAcc.Code
      .ExpenseSyntAcc = DD_ExpenseSyntAcc.Code
      If IsAnalytic1Enabled Then
        .IncAccPartnerCode = DD_IncAccPartnerCode.Code
        .IncAccAnalyticGroup1 = DD_IncAccAnalytic1Code.Code
        .ExpAccPartnerCode = DD_ExpAccPartnerCode.Code
        .ExpAccAnalyticGroup1 = DD_ExpAccAnalytic1Code.Code
      End If
      If IsAnalytic2Enabled Then
        .IncAccAnalyticGroup2 = DD_IncAccAnalytic2Code.Code
        .ExpAccAnalyticGroup2 = DD_ExpAccAnalytic2Code.Code
      End If
      ' Convert.ToInt32 turns the calculator's numeric value into the integer degree; the mask
      ' limits it to 0, 1 or 2.
      .RoundDegree = Convert.ToInt32(CE_RoundDegree.Value)
      .PrevDayRate = CEC_PrevDayRate.IsChecked.Value

      ' The list is cleared and rebuilt so rows removed from the grid do not survive in the
      ' document.
      .RevaluationList.Clear()
      For Each row As SyntAccPartGroupRevaluation.RevaluationSpecificationRow In AccRvlList
        .RevaluationList.Add(row)
      Next
      ' Manually edited entries replace the document's entry list row by row. In every other state
      ' the store request asks the server side to regenerate entries from the document data.
      If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
        .SetNewEntryList()
        For Each row As EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
          .AddNewEntry(row)
        Next
      Else
        sr.RegenerateEntries = True
      End If
    End With
  End Sub

  ''' <summary>
  ''' The counter moves only when the saved number equals the current counter after trimming. For
  ''' example, if the counter is "15" and the user saved "15", the counter becomes NextDocNum of
  ''' "15". If the user typed "20" instead, the counter is left alone.
  ''' </summary>
  Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
    With Doc
      If Not String.IsNullOrWhiteSpace(.DocNum) Then
        If BOS.Params.SyntAccPartGroupRevaluationNumber.Trim() = .DocNum.Trim Then
          BOS.Params.SyntAccPartGroupRevaluationNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
        End If
      End If
      WriteInHistory()
      ' The data view panel with this window's dvpID, if it is open, is asked to refresh the row
      ' with this document's ISN.
      Dim Pnl = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
      If Pnl IsNot Nothing Then
        Pnl.Update(.ISN, True)
      End If
      BarButtonJumpTo.IsEnabled = True
    End With
  End Sub

#End Region

#Region " Event Handlers "

  Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
    StatusBarCurrentRow.Content = msg
  End Sub

  ''' <summary>
  ''' Entries are regenerated without saving the document, and the control is refreshed only when
  ''' regeneration reports success.
  ''' </summary>
  Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
    If RegenerateEntriesWithoutStore() Then
      RefreshEntriesControlFromDocument()
    End If
  End Sub

#End Region

#Region " Overridings from Base Form "

  ''' <summary>
  ''' Unlike LoadDataToControls, this assigns the document's stored list directly rather than
  ''' clones.
  ''' </summary>
  Protected Overrides Sub RefreshEntriesControlFromDocument()
    GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
  End Sub

  ''' <summary>
  ''' Maps field names to the controls that show them, so the base window can focus or mark a field.
  ''' Unknown names give Nothing, and analytic names also give Nothing when their controls were
  ''' never created.
  ''' </summary>
  Protected Overrides Function ControlByName(name As String) As Control
    Select Case name
      Case "Date" : Return DC_Date
      Case "DocNum" : Return BE_DocNum
      Case "Comment" : Return CB_Comment
      Case "IncomeSyntAcc" : Return DD_IncomeSyntAcc
      Case "ExpenseSyntAcc" : Return DD_ExpenseSyntAcc
      Case "RoundDegree" : Return CE_RoundDegree
      Case "PrevDayRate" : Return CEC_PrevDayRate
      Case "IncAccPartner" : Return DD_IncAccPartnerCode
      Case "IncAccAnalytic1" : Return DD_IncAccAnalytic1Code
      Case "IncAccAnalytic2" : Return DD_IncAccAnalytic2Code
      Case "ExpAccPartner" : Return DD_ExpAccPartnerCode
      Case "ExpAccAnalytic1" : Return DD_ExpAccAnalytic1Code
      Case "ExpAccAnalytic2" : Return DD_ExpAccAnalytic2Code
      Case "EntriesEngine", "Entries" : Return GLE_Entries
      Case Else : Return Nothing
    End Select
  End Function

  Protected Overrides Sub onPrintPreview(template As PrintTemplate, mode As PrintMode)
    PrintPreview(Doc, template, mode)
  End Sub

  Protected Overrides Function AllowPrint() As Boolean
    Return True
  End Function

  Protected Overrides Function AllowPrintOnNew() As Boolean
    Return True
  End Function

  Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
    ' Templates are looked up in the "D" template cache for this document type with an empty
    ' subtype.
    Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.SyntAccPartGroupRevaluationDoc, "")
  End Function

  Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
    Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.SyntAccPartGroupRevaluationDoc, "")
  End Function

#End Region

#Region " Private Methods to BE_DefaultPartnerCode Logic "

  ''' <summary>
  ''' Keeps the income-side partner and analytic controls consistent with the chosen account. An
  ''' empty account clears and locks them all. Otherwise, each control becomes editable and required
  ''' only if the account has that flag. For example, an account with Ident True and Analytic1 False
  ''' leaves the partner editable and required, while analytic 1 is cleared, validated without the
  ''' required check, and locked.
  ''' </summary>
  Private Sub DD_IncomeSyntAcc_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_IncomeSyntAcc.EditValueChanged
    If String.IsNullOrWhiteSpace(DD_IncomeSyntAcc.Code) Then
      If IsAnalytic1Enabled OrElse IsAnalytic2Enabled Then
        DD_IncAccPartnerCode.IsRequired = False
        DD_IncAccPartnerCode.IsReadOnly = True
        DD_IncAccPartnerCode.Code = ""
        If IsAnalytic1Enabled Then
          DD_IncAccAnalytic1Code.Code = ""
          DD_IncAccAnalytic1Code.DoValidateWithoutRequired()
          DD_IncAccAnalytic1Code.IsReadOnly = True
          DD_IncAccAnalytic1Code.IsRequired = False
        End If
        If IsAnalytic2Enabled Then
          DD_IncAccAnalytic2Code.Code = ""
          DD_IncAccAnalytic2Code.DoValidateWithoutRequired()
          DD_IncAccAnalytic2Code.IsReadOnly = True
          DD_IncAccAnalytic2Code.IsRequired = False
        End If
      End If
    Else
      Dim account As BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_IncomeSyntAcc.Code, True)
      ' An account code missing from the cache raises an error instead of leaving the controls in
      ' a stale state.
      If account Is Nothing Then Throw New ASException($"{String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_IncomeSyntAcc.Code)}")
      If IsAnalytic1Enabled OrElse IsAnalytic2Enabled Then
        If Not account.Ident Then
          DD_IncAccPartnerCode.Code = ""
          ' Revalidating without the required check clears any error mark left from when the field
          ' was required.
          DD_IncAccPartnerCode.DoValidateWithoutRequired()
        End If
        DD_IncAccPartnerCode.IsReadOnly = Not account.Ident
        DD_IncAccPartnerCode.IsRequired = account.Ident

        If IsAnalytic1Enabled Then
          If Not account.Analytic1 Then
            DD_IncAccAnalytic1Code.Code = ""
            DD_IncAccAnalytic1Code.DoValidateWithoutRequired()
          End If
          DD_IncAccAnalytic1Code.IsReadOnly = Not account.Analytic1
          DD_IncAccAnalytic1Code.IsRequired = account.Analytic1
        End If
        If IsAnalytic2Enabled Then
          If Not account.Analytic2 Then
            DD_IncAccAnalytic2Code.Code = ""
            DD_IncAccAnalytic2Code.DoValidateWithoutRequired()
          End If
          DD_IncAccAnalytic2Code.IsReadOnly = Not account.Analytic2
          DD_IncAccAnalytic2Code.IsRequired = account.Analytic2
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Same rules as the income handler, applied to the expense account and its partner and analytic
  ''' controls.
  ''' </summary>
  Private Sub DD_ExpenseSyntAcc_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_ExpenseSyntAcc.EditValueChanged
    If String.IsNullOrWhiteSpace(DD_ExpenseSyntAcc.Code) Then
      If IsAnalytic1Enabled OrElse IsAnalytic2Enabled Then
        DD_ExpAccPartnerCode.IsRequired = False
        DD_ExpAccPartnerCode.IsReadOnly = True
        DD_ExpAccPartnerCode.Code = ""
        If IsAnalytic1Enabled Then
          DD_ExpAccAnalytic1Code.Code = ""
          DD_ExpAccAnalytic1Code.DoValidateWithoutRequired()
          DD_ExpAccAnalytic1Code.IsReadOnly = True
          DD_ExpAccAnalytic1Code.IsRequired = False
        End If
        If IsAnalytic2Enabled Then
          DD_ExpAccAnalytic2Code.Code = ""
          DD_ExpAccAnalytic2Code.DoValidateWithoutRequired()
          DD_ExpAccAnalytic2Code.IsReadOnly = True
          DD_ExpAccAnalytic2Code.IsRequired = False
        End If
      End If
    Else
      Dim account As BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_ExpenseSyntAcc.Code, True)
      If account Is Nothing Then Throw New ASException($"{String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_ExpenseSyntAcc.Code)}")

      If IsAnalytic1Enabled OrElse IsAnalytic2Enabled Then
        If Not account.Ident Then
          DD_ExpAccPartnerCode.Code = ""
          DD_ExpAccPartnerCode.DoValidateWithoutRequired()
        End If
        DD_ExpAccPartnerCode.IsReadOnly = Not account.Ident
        DD_ExpAccPartnerCode.IsRequired = account.Ident
        If IsAnalytic1Enabled Then
          If Not account.Analytic1 Then
            DD_ExpAccAnalytic1Code.Code = ""
            DD_ExpAccAnalytic1Code.DoValidateWithoutRequired()
          End If
          DD_ExpAccAnalytic1Code.IsReadOnly = Not account.Analytic1
          DD_ExpAccAnalytic1Code.IsRequired = account.Analytic1
        End If
        If IsAnalytic2Enabled Then
          If Not account.Analytic2 Then
            DD_ExpAccAnalytic2Code.Code = ""
            DD_ExpAccAnalytic2Code.DoValidateWithoutRequired()
          End If
          DD_ExpAccAnalytic2Code.IsReadOnly = Not account.Analytic2
          DD_ExpAccAnalytic2Code.IsRequired = account.Analytic2
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' A non-empty income analytic 1 code is copied to the expense side, but only when the expense
  ''' account carries analytic 1; an empty income code is never propagated.
  ''' </summary>
  Private Sub DD_IncAccAnalytic1Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_IncAccAnalytic1Code.EditValueChanged
    If Not String.IsNullOrWhiteSpace(DD_IncAccAnalytic1Code.Code) AndAlso
       Not String.IsNullOrWhiteSpace(DD_ExpenseSyntAcc.Code) Then
      Dim account As BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_ExpenseSyntAcc.Code, True)
      If account Is Nothing Then
        Throw New ASException($"{String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_ExpenseSyntAcc.Code)}")
      Else
        If account.Analytic1 Then
          DD_ExpAccAnalytic1Code.Code = DD_IncAccAnalytic1Code.Code
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Same copy rule as analytic 1, driven by the expense account's Analytic2 flag.
  ''' </summary>
  Private Sub DD_IncAccAnalytic2Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_IncAccAnalytic2Code.EditValueChanged
    If Not String.IsNullOrWhiteSpace(DD_IncAccAnalytic2Code.Code) AndAlso
       Not String.IsNullOrWhiteSpace(DD_ExpenseSyntAcc.Code) Then
      Dim account As BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_ExpenseSyntAcc.Code, True)
      If account Is Nothing Then
        Throw New ASException($"{String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_ExpenseSyntAcc.Code)}")
      Else
        If account.Analytic2 Then
          DD_ExpAccAnalytic2Code.Code = DD_IncAccAnalytic2Code.Code
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' A non-empty expense analytic 1 code only triggers a check that the income account exists in
  ''' the cache; nothing is copied back to the income side.
  ''' </summary>
  Private Sub DD_ExpAccAnalytic1Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_ExpAccAnalytic1Code.EditValueChanged
    If Not String.IsNullOrWhiteSpace(DD_ExpAccAnalytic1Code.Code) AndAlso
         Not String.IsNullOrWhiteSpace(DD_IncomeSyntAcc.Code) Then
      Dim account As BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_IncomeSyntAcc.Code, True)
      If account Is Nothing Then Throw New ASException($"{String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_IncomeSyntAcc.Code)}")

    End If
  End Sub

  ''' <summary>
  ''' Same existence check as the expense analytic 1 handler, for analytic 2.
  ''' </summary>
  Private Sub DD_ExpAccAnalytic2Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_ExpAccAnalytic2Code.EditValueChanged
    If Not String.IsNullOrWhiteSpace(DD_ExpAccAnalytic2Code.Code) AndAlso
         Not String.IsNullOrWhiteSpace(DD_IncomeSyntAcc.Code) Then
      Dim account As BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_IncomeSyntAcc.Code, True)
      If account Is Nothing Then Throw New ASException($"{String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_IncomeSyntAcc.Code)}")

    End If
  End Sub

#End Region

End Class
