' Provides the editing window for a currency revaluation document. A constructor flag, fixed for
' the window's lifetime, chooses between account revaluation and partner revaluation. That flag
' selects which typed document field backs the shared Document property, and it also selects the
' caption, help key, account filters, numbering counter and whether the partner field is required.
' ConstructUI builds the controls. Then OnNew, OnEdit or OnView loads the document into them while
' a guard flag suppresses rate lookup error popups. Change handlers keep the dependent partner and
' analytic fields in step with the chosen accounts and refresh the read-only exchange-rate text.
' FillDocument copies the controls back before a store, and AfterStore advances the next-number
' counter and detaches the main-account handler that OnNew, OnEdit and OnNewAfterSave attach.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.Localization
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Windows.Controls
Imports System.Windows
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.WPFClient.ModMain
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.Xpf.Bars
Imports DevExpress.XtraLayout.Customization
Imports DevExpress.Spreadsheet.Commands.Internal
Imports QuataVik.Accountant.WPFClient.Directories
Imports AccResources = QuataVik.Accountant.BusinessObjects.Resources.Resources

''' <summary>
''' Overrides the EntriesDocumentWindow members for both revaluation variants, branching on
''' IsPartnerRevaluationDoc wherever the two document types differ.
''' </summary>
Public Class SyntAccRevaluationWindow
    Inherits EntriesDocumentWindow
    ''' <summary>
    ''' Only the typed field matching the mode is read. LoadDataToControls and FillDocument
    ''' dereference it directly, so it must be assigned through one of the properties below before
    ''' those run.
    ''' </summary>
    Private mSyntAccRevaluation As SyntAccRevaluation
    Private mPartnerRevaluation As PartnerRevaluation
    ''' <summary>
    ''' Set once in the constructor and never changed, so every account-versus-partner branch in the
    ''' window sees the same answer.
    ''' </summary>
    Private IsPartnerRevaluationDoc As Boolean

    ''' <summary>
    ''' The analytics flags are read from parameters once, here. A count of 0 disables both analytic
    ''' groups, 1 enables only the first and 2 enables both, so the second flag is never on without
    ''' the first.
    ''' </summary>
    Public Sub New(Optional IsPartnerRevaluation As Boolean = False)
        IsAnalytic1Enabled = BOS.Params.AnalyticsCount <> 0
        IsAnalytic2Enabled = BOS.Params.AnalyticsCount = 2

        IsPartnerRevaluationDoc = IsPartnerRevaluation
    End Sub


    ''' <summary>
    ''' Dispatches to the typed field for the current mode. The setter stores the value in that
    ''' field and in the base Doc, so base-class logic and this window keep working on the same
    ''' object.
    ''' </summary>
    Public Property SyntOrPartRevaluationDoc As Document
        Get
            If IsPartnerRevaluationDoc Then
                Return PartnerRevaluationDoc
            Else
                Return SyntAccRevaluationDoc
            End If
        End Get
        Set(value As Document)
            If IsPartnerRevaluationDoc Then
                mPartnerRevaluation = value
            Else
                mSyntAccRevaluation = value
            End If
            MyBase.Doc = value
        End Set
    End Property
    ''' <summary>
    ''' Typed accessor used by ReLoadDocument and OnNewAfterSave in account mode. Assigning it also
    ''' updates the base Doc so the two references never diverge.
    ''' </summary>
    Private Property SyntAccRevaluationDoc As SyntAccRevaluation
        Get
            Return mSyntAccRevaluation
        End Get
        Set(value As SyntAccRevaluation)
            mSyntAccRevaluation = value
            MyBase.Doc = value
        End Set
    End Property
    ''' <summary>
    ''' Partner-mode counterpart of SyntAccRevaluationDoc. Assigning it also updates the base Doc.
    ''' </summary>
    Private Property PartnerRevaluationDoc As PartnerRevaluation
        Get
            Return mPartnerRevaluation
        End Get
        Set(value As PartnerRevaluation)
            mPartnerRevaluation = value
            MyBase.Doc = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the object reloaded by the base class in the typed field for the mode. DirectCast
    ''' throws InvalidCastException if the reloaded object is of the other document type.
    ''' </summary>
    Protected Overrides Sub ReLoadDocument(ReLoadedDoc As PersistableObject)
        If IsPartnerRevaluationDoc Then
            PartnerRevaluationDoc = DirectCast(ReLoadedDoc, PartnerRevaluation)
        Else
            SyntAccRevaluationDoc = DirectCast(ReLoadedDoc, SyntAccRevaluation)
        End If
    End Sub
    ''' <summary>
    ''' The window title resource depends only on the mode flag.
    ''' </summary>
    Protected Overrides ReadOnly Property Caption As String
        Get
            If IsPartnerRevaluationDoc Then
                Return AccResources.PartnerRevaluation
            Else
                Return AccResources.AccRevaluation
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the help topic key for the current mode. These strings are lookup keys and are
    ''' returned exactly as written.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            If IsPartnerRevaluationDoc Then
                Return "Accounting_Documents_PartnerAccountReavluation"
            Else
                Return "Accounting_Documents_AccountRevaluation"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Created in ConstructUI. Because the fields are declared WithEvents, assigning them there
    ''' binds their Handles-clause handlers automatically.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_SyntAcc As DropDownControl
    Private WithEvents DD_CurrCode As DropDownControl
    ''' <summary>
    ''' DD_PartnerCode is not WithEvents. Its required and read-only state is driven from
    ''' DD_SyntAcc_EditValueChanged and SetReadOnlyOnEditOnNewAfterSave.
    ''' </summary>
    Private DD_PartnerCode As DropDownControl
    Private WithEvents DD_Analytic1Code As DropDownControl
    Private WithEvents DD_Analytic2Code As DropDownControl
    ''' <summary>
    ''' The counterpart partner and analytic fields are created only when analytics are enabled, so
    ''' they stay Nothing otherwise and every access to them sits behind an analytics check.
    ''' </summary>
    Private DD_IncAccPartnerCode As DropDownControl
    Private DD_ExpAccPartnerCode As DropDownControl
    Private TE_ExchgRateComment As TextEditExt
    Private CB_Comment As ComboBoxEditExt
    Private CE_RoundDegree As PopupCalcEditExt
    Private WithEvents CEC_PrevDayRate As CheckEditExt
    Private WithEvents GLE_Entries As EntriesControl
    ''' <summary>
    ''' True while LoadDataToControls runs, and during the rate refresh in OnNew. While it is set,
    ''' DD_CurrCodeValueChanged swallows exchange-rate lookup errors instead of passing them to
    ''' Settings.ErrorHandler.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False
    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' These decide which analytic controls exist at all. Since IsAnalytic2Enabled implies
    ''' IsAnalytic1Enabled, a check of IsAnalytic1Enabled alone is enough to guard the counterpart
    ''' partner fields.
    ''' </summary>
    Private IsAnalytic1Enabled As Boolean
    Private IsAnalytic2Enabled As Boolean

    ''' <summary>
    ''' Builds the layout in order: ribbon items first, so BarButtonJumpTo exists before it is
    ''' disabled, then the date and number header, then a General tab. An Accounts tab is added only
    ''' when analytics are enabled.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' The jump-to-journal action needs the stored document's ISN, so it starts disabled for
        ' unsaved documents. AfterStore enables it.
        If Not SyntOrPartRevaluationDoc.StoredInDb Then BarButtonJumpTo.IsEnabled = False

        ' Main account list offers currency accounts only. Account mode excludes
        ' partner-identified accounts and partner mode offers only those.
        ' DD_CurrCode_EditValueChanged later replaces this view with one also filtered by the
        ' chosen currency.
        Dim DataView As ChartOfAccountsListDataView
        If Not IsPartnerRevaluationDoc Then
            DataView = New ChartOfAccountsListDataView With {.OnlyHasCurrencyAccounts = True, .PartIdent = ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent}
        Else
            DataView = New ChartOfAccountsListDataView With {.OnlyHasCurrencyAccounts = True, .PartIdent = If(IsPartnerRevaluationDoc, ChartOfAccountsPartnerIdentType.PartnerIdent, ChartOfAccountsPartnerIdentType.All)}
        End If
        ' Settings shared by both variants: no account filter, no balance check for a date, and
        ' partner groups excluded.
        With DataView
            .AccountFilterStr = ""
            .CheckRestForDate = False
            .ExcludePartGroups = True
        End With

        Dim _Layout As LayoutGroup = AddLayoutGroup()
        DC_Date = AddDateControl(_Layout, Core.Resources.DateWord, True, , System.Windows.HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        ' The number length is capped at CommonConst.gLenDocNum, the same length AfterStore passes
        ' to NextDocNum when advancing the counter.
        BE_DocNum = AddButtonEditControl(_Layout, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, , System.Windows.HorizontalAlignment.Left)

        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        Dim TabControl As DXTabControl = AddTabControl()
        Dim _LayoutI As LayoutGroup = AddTabedGroup(TabControl, Core.Resources.General)
        DD_CurrCode = AddDropDownControl(_LayoutI, Core.Resources.Currency, True, New CurrencyDataView(True, True), , System.Windows.HorizontalAlignment.Stretch)
        DD_SyntAcc = AddDropDownControl(_LayoutI, Core.Resources.Account, True, DataView, , System.Windows.HorizontalAlignment.Stretch)

        DD_PartnerCode = AddDropDownControl(_LayoutI, Core.Resources.Partner, False, New Directories.PartnersDataView(Directories.ShowPartnersModeType.CodeCaption, True), True, System.Windows.HorizontalAlignment.Stretch)
        ' In account mode the partner field starts locked, and in partner mode it starts required.
        ' DD_SyntAcc_EditValueChanged later overrides both states from the chosen account's Ident
        ' flag.
        If Not IsPartnerRevaluationDoc Then DD_PartnerCode.IsReadOnly = True Else DD_PartnerCode.IsRequired = True

        ' Analytic fields start read-only. DD_SyntAcc_EditValueChanged unlocks and requires each
        ' one when the chosen account carries that analytic.
        If IsAnalytic1Enabled Then
            DD_Analytic1Code = AddDropDownControl(_LayoutI, AccResources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", NodeType:=ChartOfAccountsNodeType.All, ShowAsTree:=False), , System.Windows.HorizontalAlignment.Left)
            DD_Analytic1Code.IsReadOnly = True
        End If
        If IsAnalytic2Enabled Then
            DD_Analytic2Code = AddDropDownControl(_LayoutI, AccResources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", NodeType:=ChartOfAccountsNodeType.All, ShowAsTree:=False), , System.Windows.HorizontalAlignment.Left)
            DD_Analytic2Code.IsReadOnly = True
        End If
        ' Display-only text that DD_CurrCodeValueChanged fills with the buy and sell rates. It is
        ' skipped in tab order.
        TE_ExchgRateComment = AddStringControl(_LayoutI, Core.Resources.ExchangeRate, False, 50, System.Windows.HorizontalAlignment.Stretch)
        With TE_ExchgRateComment
            .IsTabStop = False
            .IsReadOnly = True
        End With

        ' Comment suggestions are the captions of the cached STDCOMM code-caption list; their
        ' codes are dropped.
        Dim ContentsList As List(Of CodeCaptionPairsRow) = BOS.Cache.CodeCaptionCache("STDCOMM").GetList
        Dim StringsList As IEnumerable(Of String) = ContentsList.Select(Function(row) row.Caption)
        CB_Comment = AddComboBoxControl(_LayoutI, Core.Resources.Comment, 255, False, StringsList, System.Windows.HorizontalAlignment.Stretch)

        ' Without analytics, the income and expense accounts sit in a vertical sub-group on the
        ' General tab and get no counterpart partner or analytic fields. With analytics, they move
        ' to a separate Accounts tab together with those fields.
        If Not IsAnalytic1Enabled AndAlso Not IsAnalytic2Enabled Then
            Dim _Layout_I As LayoutGroup = AddLayoutGroup(_LayoutI, LayoutGroupView.Group, Orientation.Vertical)
            _Layout_I.HorizontalAlignment = HorizontalAlignment.Stretch
            ' Partner-identified accounts are offered here only when the ShowPartIdentAccounts
            ' parameter is on. The analytics branch below always offers all currency accounts.
            DD_IncomeSyntAcc = AddDropDownControl(_Layout_I, AccResources.IncomeAccount, False, New ChartOfAccountsListDataView With {.OnlyHasCurrencyAccounts = True, .PartIdent = If(BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), .AccountFilterStr = "", .CurrencyFilterStr = "", .CheckRestForDate = False, .ExcludePartGroups = True}, , System.Windows.HorizontalAlignment.Stretch)
            DD_ExpenseSyntAcc = AddDropDownControl(_Layout_I, AccResources.ExpenseAccount, False, New ChartOfAccountsListDataView With {.OnlyHasCurrencyAccounts = True, .PartIdent = If(BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), .AccountFilterStr = "", .CurrencyFilterStr = "", .CheckRestForDate = False, .ExcludePartGroups = True}, , System.Windows.HorizontalAlignment.Stretch)
            ' The regex mask admits only a single 0, 1 or 2, and blanks are not ignored by the
            ' mask. FillDocument converts the value to Int32 for RoundDegree.
            CE_RoundDegree = AddNumericControl(_Layout_I, Core.Resources.DegreeOfRound, , 1, 0, , True, System.Windows.HorizontalAlignment.Left)
            With CE_RoundDegree
                .MaskType = MaskType.RegEx
                .Mask = "0|1|2"
                .MaskIgnoreBlank = False
                .MaskShowPlaceHolders = False
            End With
            CEC_PrevDayRate = AddBooleanControl(_Layout_I, AccResources.PrevDayRate, System.Windows.HorizontalAlignment.Left)
            GLE_Entries = AddEntriesControl(_LayoutI, System.Windows.HorizontalAlignment.Stretch, System.Windows.VerticalAlignment.Stretch)
            GLE_Entries.AllowPattern = False
        Else
            ' Same round-degree, previous-day-rate and entries controls as the other branch,
            ' placed directly on the General tab before the Accounts tab is added.
            CE_RoundDegree = AddNumericControl(_LayoutI, Core.Resources.DegreeOfRound, , 1, 0, , True, System.Windows.HorizontalAlignment.Left)
            With CE_RoundDegree
                .MaskType = MaskType.RegEx
                .Mask = "0|1|2"
                .MaskIgnoreBlank = False
                .MaskShowPlaceHolders = False
            End With
            CEC_PrevDayRate = AddBooleanControl(_LayoutI, AccResources.PrevDayRate, System.Windows.HorizontalAlignment.Left)
            GLE_Entries = AddEntriesControl(_LayoutI, System.Windows.HorizontalAlignment.Stretch, System.Windows.VerticalAlignment.Stretch)
            GLE_Entries.AllowPattern = False

            ' Each counterpart field starts read-only. DD_IncomeSyntAcc_EditValueChanged and
            ' DD_ExpenseSyntAcc_EditValueChanged unlock and require them according to the selected
            ' account's Ident, Analytic1 and Analytic2 flags.
            Dim _LayoutII As LayoutGroup = AddTabedGroup(TabControl, AccResources.Accounts)
            DD_IncomeSyntAcc = AddDropDownControl(_LayoutII, AccResources.IncomeAccount, False, New ChartOfAccountsListDataView With {.OnlyHasCurrencyAccounts = True, .PartIdent = ChartOfAccountsPartnerIdentType.All, .AccountFilterStr = "", .CurrencyFilterStr = "", .CheckRestForDate = False, .ExcludePartGroups = True}, , System.Windows.HorizontalAlignment.Stretch)
            DD_IncAccPartnerCode = AddDropDownControl(_LayoutII, Core.Resources.Partner, False, New Directories.PartnersDataView(Directories.ShowPartnersModeType.CodeCaption, True), True, System.Windows.HorizontalAlignment.Stretch)
            DD_IncAccPartnerCode.IsReadOnly = True
            If IsAnalytic1Enabled Then
                DD_IncAccAnalytic1Code = AddDropDownControl(_LayoutII, AccResources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", NodeType:=ChartOfAccountsNodeType.All, ShowAsTree:=False), , System.Windows.HorizontalAlignment.Left)
                DD_IncAccAnalytic1Code.IsReadOnly = True
            End If

            If IsAnalytic2Enabled Then
                DD_IncAccAnalytic2Code = AddDropDownControl(_LayoutII, AccResources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", NodeType:=ChartOfAccountsNodeType.All, ShowAsTree:=False), , System.Windows.HorizontalAlignment.Left)
                DD_IncAccAnalytic2Code.IsReadOnly = True
            End If

            DD_ExpenseSyntAcc = AddDropDownControl(_LayoutII, AccResources.ExpenseAccount, False, New ChartOfAccountsListDataView With {.OnlyHasCurrencyAccounts = True, .PartIdent = ChartOfAccountsPartnerIdentType.All, .AccountFilterStr = "", .CurrencyFilterStr = "", .CheckRestForDate = False, .ExcludePartGroups = True}, , System.Windows.HorizontalAlignment.Stretch)
            DD_ExpAccPartnerCode = AddDropDownControl(_LayoutII, Core.Resources.Partner, False, New Directories.PartnersDataView(Directories.ShowPartnersModeType.CodeCaption, True), True, System.Windows.HorizontalAlignment.Stretch)
            DD_ExpAccPartnerCode.IsReadOnly = True
            If IsAnalytic1Enabled Then
                DD_ExpAccAnalytic1Code = AddDropDownControl(_LayoutII, AccResources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", NodeType:=ChartOfAccountsNodeType.All, ShowAsTree:=False), , System.Windows.HorizontalAlignment.Left)
                DD_ExpAccAnalytic1Code.IsReadOnly = True
            End If

            If IsAnalytic2Enabled Then
                DD_ExpAccAnalytic2Code = AddDropDownControl(_LayoutII, AccResources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", NodeType:=ChartOfAccountsNodeType.All, ShowAsTree:=False), , System.Windows.HorizontalAlignment.Left)
                DD_ExpAccAnalytic2Code.IsReadOnly = True
            End If
        End If

        ' The minimum size is passed through SizeCalculator. The width factor gives 700 * 0.9587 ≈
        ' 671 units before scaling.
        MinWidth = SizeCalculator.Width(700 * 0.9587)
        MinHeight = SizeCalculator.Height(500)

        ' Both variants save and restore window settings under the same account-revaluation key,
        ' so a layout saved in one mode is restored in the other.
        RegistryKey = DocumentType.SyntAccRevaluationDoc.ToString
        RestoreSettings(1055, 540)


    End Sub

    ''' <summary>
    ''' Order matters. Controls are loaded from the new document first, then the working date,
    ''' default accounts and next number are set and the rate text is refreshed. Only then is the
    ''' main-account handler attached, so the values loaded here do not reset the partner and
    ''' analytic fields.
    ''' </summary>
    Protected Overrides Sub OnNew()

        MyBase.OnNew()


        ' Starts the grid with an empty bindable list that generation or manual entry can fill.
        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)

        LoadDataToControls()
        ' Setting the date raises DC_Date_EditValueChanged, which refreshes the rate text when the
        ' date validates.
        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate


        'For default income and expense account on new doc
        If String.IsNullOrWhiteSpace(DD_IncomeSyntAcc.Code) AndAlso String.IsNullOrWhiteSpace(DD_ExpenseSyntAcc.Code) Then
            ' Defaults apply only when both fields are blank after loading. If either one came
            ' from the document, neither is overwritten.
            DD_IncomeSyntAcc.Code = BOS.[Params].IncomeAccount
            DD_ExpenseSyntAcc.Code = BOS.[Params].ExpensesAccount
        End If

        SetNextDocumentNumber() 'call this before document validation to prevent losing focus to control that may throw validation error

        ' Compares the document's DocDate, which LoadDataToControls put in the date control. When
        ' it already equals the working date, the assignment above may raise no change, so the
        ' rate text is refreshed here with the guard flag set.
        If SyntOrPartRevaluationDoc.DocDate = Settings.HostingEnvironment.CurrentDate Then
            IsProcessingLoadDataToControls = True

            DD_CurrCodeValueChanged()

            IsProcessingLoadDataToControls = False
        End If

        ' Attached last, and removed again by AfterStore, so that programmatic loads do not clear
        ' the dependent fields.
        AddHandler DD_SyntAcc.EditValueChanged, AddressOf DD_SyntAcc_EditValueChanged

    End Sub

    ''' <summary>
    ''' Replaces the just-saved document with a fresh one of the same variant before the base logic
    ''' runs. It then resets the number, main account, read-only state and grid for the next entry.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        'Inherited
        If IsPartnerRevaluationDoc Then
            PartnerRevaluationDoc = New PartnerRevaluation(BOS)
        Else
            SyntAccRevaluationDoc = New SyntAccRevaluation(BOS)
        End If

        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()
        DD_SyntAcc.Code = "" 'for re-calc of Count documents on OnNewAfterSave
        ' False unlocks the header and account fields. Counterpart fields still stay locked unless
        ' their account makes them required.
        SetReadOnlyOnEditOnNewAfterSave(False)
        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)
        ' Reattached because AfterStore removes it after every save.
        AddHandler DD_SyntAcc.EditValueChanged, AddressOf DD_SyntAcc_EditValueChanged
        ' The fresh document is not stored yet, so the jump action stays off until the next
        ' AfterStore.
        BarButtonJumpTo.IsEnabled = False
    End Sub

    Protected Overrides Sub OnEdit()

        Call MyBase.OnEdit()
        LoadDataToControls()
        ' Posted documents get their header and account fields locked, while drafts and deleted
        ' ones stay editable. This call does not touch the number, comment or entries grid.
        SetReadOnlyOnEditOnNewAfterSave(Not SyntOrPartRevaluationDoc.IsDraftOrDeleted)
        'Set focus
        AddHandler DD_SyntAcc.EditValueChanged, AddressOf DD_SyntAcc_EditValueChanged
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub


    ''' <summary>
    ''' Loads the document, then also locks the number, comment and grid, which
    ''' SetReadOnlyOnEditOnNewAfterSave leaves alone. The main-account handler is never attached
    ''' here.
    ''' </summary>
    Protected Overrides Sub OnView()
        Call MyBase.OnView()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(True)
        BE_DocNum.IsReadOnly = True
        CB_Comment.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Copies the typed document's fields into the controls with the guard flag set. Handlers that
    ''' fire during the copy, such as those on date, currency and the previous-day box, then do not
    ''' show rate lookup errors. Both branches do the same thing, differing only in the source
    ''' object.
    ''' </summary>
    Private Sub LoadDataToControls()
        IsProcessingLoadDataToControls = True

        If IsPartnerRevaluationDoc Then
            With mPartnerRevaluation
                BE_DocNum.EditValue = .DocNum
                DC_Date.EditValue = .DocDate
                ' The currency is set before the account, so DD_SyntAcc already holds the
                ' currency-filtered list from DD_CurrCode_EditValueChanged when its code is
                ' assigned.
                DD_CurrCode.Code = .CurrCode
                DD_SyntAcc.Code = .SyntAcc
                DD_PartnerCode.Code = .PartnerCode
                CB_Comment.EditValue = .Comment
                DD_IncomeSyntAcc.Code = .IncomeSyntAcc
                DD_ExpenseSyntAcc.Code = .ExpenseSyntAcc
                CE_RoundDegree.EditValue = .RoundDegree
                CEC_PrevDayRate.IsChecked = .PrevDayRate
                ' The counterpart partner codes are loaded under the first analytics flag because
                ' their controls exist only when analytics are enabled.
                If IsAnalytic1Enabled Then
                    DD_Analytic1Code.Code = .AnalyticGroup1
                    DD_IncAccPartnerCode.Code = .IncAccPartnerCode
                    DD_IncAccAnalytic1Code.Code = .IncAccAnalyticGroup1
                    DD_ExpAccPartnerCode.Code = .ExpAccPartnerCode
                    DD_ExpAccAnalytic1Code.Code = .ExpAccAnalyticGroup1
                End If
                If IsAnalytic2Enabled Then
                    DD_Analytic2Code.Code = .AnalyticGroup2
                    DD_IncAccAnalytic2Code.Code = .IncAccAnalyticGroup2
                    DD_ExpAccAnalytic2Code.Code = .ExpAccAnalyticGroup2
                End If
            End With
        Else
            With mSyntAccRevaluation
                BE_DocNum.EditValue = .DocNum
                DC_Date.EditValue = .DocDate
                DD_CurrCode.Code = .CurrCode
                DD_SyntAcc.Code = .SyntAcc
                DD_PartnerCode.Code = .PartnerCode
                CB_Comment.EditValue = .Comment
                DD_IncomeSyntAcc.Code = .IncomeSyntAcc
                DD_ExpenseSyntAcc.Code = .ExpenseSyntAcc
                CE_RoundDegree.EditValue = .RoundDegree
                CEC_PrevDayRate.IsChecked = .PrevDayRate
                If IsAnalytic1Enabled Then
                    DD_Analytic1Code.Code = .AnalyticGroup1
                    DD_IncAccPartnerCode.Code = .IncAccPartnerCode
                    DD_IncAccAnalytic1Code.Code = .IncAccAnalyticGroup1
                    DD_ExpAccPartnerCode.Code = .ExpAccPartnerCode
                    DD_ExpAccAnalytic1Code.Code = .ExpAccAnalyticGroup1
                End If
                If IsAnalytic2Enabled Then
                    DD_Analytic2Code.Code = .AnalyticGroup2
                    DD_IncAccAnalytic2Code.Code = .IncAccAnalyticGroup2
                    DD_ExpAccAnalytic2Code.Code = .ExpAccAnalyticGroup2
                End If
            End With
        End If

        ' Each stored entry is passed through Clone(Doc) and the results become the grid rows.
        ' FillDocument reads grid rows back only when they were edited manually.
        Dim EEList As New List(Of EntriesEngine.EntriesRow)
        For Each row In SyntOrPartRevaluationDoc.GetStoredEntriesList()
            EEList.Add(row.Clone(Doc))
        Next
        GLE_Entries.EntriesRows = EEList

        IsProcessingLoadDataToControls = False
    End Sub
    ''' <summary>
    ''' True locks the header and account fields. False unlocks them, but each counterpart field
    ''' becomes editable only if it is already required. For example, an income account with Ident
    ''' set makes its partner editable, while one without Ident keeps it locked.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)

        DC_Date.IsReadOnly = OnEdit
        DD_SyntAcc.IsReadOnly = OnEdit
        DD_CurrCode.IsReadOnly = OnEdit
        ' The partner field is unlocked only in partner mode. In account mode its state is left to
        ' the account handler.
        If IsPartnerRevaluationDoc Then
            DD_PartnerCode.IsReadOnly = OnEdit
        End If
        ' Uses the document's ParamAnalyticsCount rather than the window flags. The counterpart
        ' controls exist only when the window flags are on, so the two counts must agree.
        If SyntOrPartRevaluationDoc.ParamAnalyticsCount <> 0 Then
            DD_IncAccPartnerCode.IsReadOnly = OnEdit OrElse Not DD_IncAccPartnerCode.IsRequired
            DD_IncAccAnalytic1Code.IsReadOnly = OnEdit OrElse Not DD_IncAccAnalytic1Code.IsRequired
            DD_ExpAccPartnerCode.IsReadOnly = OnEdit OrElse Not DD_ExpAccPartnerCode.IsRequired
            DD_ExpAccAnalytic1Code.IsReadOnly = OnEdit OrElse Not DD_ExpAccAnalytic1Code.IsRequired
            If SyntOrPartRevaluationDoc.ParamAnalyticsCount = 2 Then
                DD_IncAccAnalytic2Code.IsReadOnly = OnEdit OrElse Not DD_IncAccAnalytic2Code.IsRequired
                DD_ExpAccAnalytic2Code.IsReadOnly = OnEdit OrElse Not DD_ExpAccAnalytic2Code.IsRequired
            End If

        End If

        DD_IncomeSyntAcc.IsReadOnly = OnEdit
        DD_ExpenseSyntAcc.IsReadOnly = OnEdit
        CE_RoundDegree.IsReadOnly = OnEdit
        CEC_PrevDayRate.IsReadOnly = OnEdit

    End Sub
    ''' <summary>
    ''' A cleared or invalid date leaves the previous rate text in place, because
    ''' DD_CurrCodeValueChanged reads DC_Date.EditValue.Value.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate() Then
            If DC_Date.EditValue IsNot Nothing Then
                DD_CurrCodeValueChanged()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the account list filtered by the chosen currency and revalidates the selected
    ''' account, so an account in another currency is flagged. It then refreshes the rate text.
    ''' </summary>
    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        Dim CH_Of_Acc_LDV As ChartOfAccountsListDataView
        If Not IsPartnerRevaluationDoc Then
            CH_Of_Acc_LDV = New ChartOfAccountsListDataView With {.OnlyHasCurrencyAccounts = True, .PartIdent = ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent, .AccountFilterStr = "", .CurrencyFilterStr = DD_CurrCode.Code, .CheckRestForDate = False, .ExcludePartGroups = True}
        Else
            CH_Of_Acc_LDV = New ChartOfAccountsListDataView With {.OnlyHasCurrencyAccounts = True, .PartIdent = If(IsPartnerRevaluationDoc, ChartOfAccountsPartnerIdentType.PartnerIdent, ChartOfAccountsPartnerIdentType.All), .AccountFilterStr = "", .CurrencyFilterStr = DD_CurrCode.Code, .CheckRestForDate = False, .ExcludePartGroups = True}
        End If
        DD_SyntAcc.DataView = CH_Of_Acc_LDV
        DD_SyntAcc.DoValidate()
        DD_CurrCodeValueChanged()
    End Sub

    ''' <summary>
    ''' Looks up rates only for a non-blank foreign currency with a valid date and currency. The
    ''' national currency shows NCC/NCC and a blank currency shows an empty text. With the
    ''' previous-day box checked, the lookup date moves back one day, so a document dated D reads
    ''' the rates of D minus 1.
    ''' </summary>
    Private Sub DD_CurrCodeValueChanged()
        Dim EchgRateBuy, EchgRateSale As Decimal

        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.Code <> BOS.NCC AndAlso DC_Date.DoValidate AndAlso DD_CurrCode.DoValidate Then
            Try
                ' On failure the error is reported unless loading is in progress. The text below
                ' is still written, using whatever the rate variables hold, which start at zero.
                BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value.AddDays(If(CEC_PrevDayRate.IsChecked, -1, 0)), EchgRateBuy, EchgRateSale, Date.MinValue)
            Catch ex As Exception
                If Not IsProcessingLoadDataToControls Then Settings.ErrorHandler(ex)
            End Try
            ' The rates are formatted with the current culture. For example, national code N,
            ' currency U, buy 1.5 and sell 1.6 produce "N/U = 1.5/1.6".
            TE_ExchgRateComment.EditValue = $"{BOS.NCC}/{DD_CurrCode.Code} = {EchgRateBuy.ToString}/{EchgRateSale.ToString}"
        Else
            EchgRateBuy = 0
            EchgRateSale = 0
            TE_ExchgRateComment.EditValue = If(DD_CurrCode.Code = BOS.NCC, $"{BOS.NCC}/{BOS.NCC}", "")
        End If
        TE_ExchgRateComment.DoValidate()
    End Sub


    ''' <summary>
    ''' Toggling the box changes the lookup date, so the rate text is recomputed.
    ''' </summary>
    Private Sub CEC_PrevDayRate_EditValueChanged(sender As Object, e As RoutedEventArgs) Handles CEC_PrevDayRate.EditValueChanged
        DD_CurrCodeValueChanged()
    End Sub

#Region "CodeNumbers"
    ''' <summary>
    ''' Resets the number to the stored next number and selects it so typing replaces it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Reads the next number from the counter parameter for the current mode. AfterStore advances
    ''' that counter when a document is saved with exactly this number.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        If IsPartnerRevaluationDoc Then
            BE_DocNum.EditValue = BOS.[Params].PartnerRevaluationNumber
        Else
            BE_DocNum.EditValue = BOS.[Params].SyntAccRevaluationNumber
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The button is always created so that ConstructUI, OnNewAfterSave and AfterStore can set it.
    ''' The actions group and links are added only when the user may operate on or view account
    ''' revaluations, and the same permission check applies in partner mode.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.SyntAccRevaluation) Then
            MyBase.AddRibbonPageGroupActions()

            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            End With
            ' The same button is linked twice, in the actions group and in the quick toolbar, each
            ' through its own link.
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
    End Sub

    ''' <summary>
    ''' Passes DocDate as both bounds of the journal range, so the journal is limited to the
    ''' document's own day, with ISN and type identifying the document.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        Call JumpToDocInJournal(SyntOrPartRevaluationDoc.ISN, SyntOrPartRevaluationDoc.DocType, SyntOrPartRevaluationDoc.DocDate, SyntOrPartRevaluationDoc.DocDate, "ALLDOCUMENT")
    End Sub

#Region "Document store"


    ''' <summary>
    ''' Copies controls back into the document before storing. Shared header fields go through the
    ''' Document-typed property and the rest through the typed field for the mode. Analytic and
    ''' counterpart codes are written only when their controls exist, so with analytics off those
    ''' document fields keep their previous values.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With SyntOrPartRevaluationDoc
            .DocNum = BE_DocNum.Text
            ' An empty date control stores Nothing, which for a Date field is its default value.
            .DocDate = If(DC_Date.EditValue Is Nothing, Nothing, DC_Date.EditValue.Value)
            .Comment = CB_Comment.Text

            If Not IsPartnerRevaluationDoc Then
                With mSyntAccRevaluation
                    .SyntAcc = DD_SyntAcc.Code
                    .CurrCode = DD_CurrCode.Code
                    .PartnerCode = DD_PartnerCode.Code
                    If IsAnalytic1Enabled Then
                        .AnalyticGroup1 = DD_Analytic1Code.Code
                        .IncAccPartnerCode = DD_IncAccPartnerCode.Code
                        .IncAccAnalyticGroup1 = DD_IncAccAnalytic1Code.Code
                        .ExpAccPartnerCode = DD_ExpAccPartnerCode.Code
                        .ExpAccAnalyticGroup1 = DD_ExpAccAnalytic1Code.Code
                    End If
                    If IsAnalytic2Enabled Then
                        .AnalyticGroup2 = DD_Analytic2Code.Code
                        .IncAccAnalyticGroup2 = DD_IncAccAnalytic2Code.Code
                        .ExpAccAnalyticGroup2 = DD_ExpAccAnalytic2Code.Code
                    End If
                    .IncomeSyntAcc = DD_IncomeSyntAcc.Code
                    .ExpenseSyntAcc = DD_ExpenseSyntAcc.Code
                    .RoundDegree = Convert.ToInt32(CE_RoundDegree.Value)
                    .PrevDayRate = CEC_PrevDayRate.IsChecked
                End With
            Else
                With mPartnerRevaluation
                    .SyntAcc = DD_SyntAcc.Code
                    .CurrCode = DD_CurrCode.Code
                    .PartnerCode = DD_PartnerCode.Code
                    If IsAnalytic1Enabled Then
                        .AnalyticGroup1 = DD_Analytic1Code.Code
                        .IncAccPartnerCode = DD_IncAccPartnerCode.Code
                        .IncAccAnalyticGroup1 = DD_IncAccAnalytic1Code.Code
                        .ExpAccPartnerCode = DD_ExpAccPartnerCode.Code
                        .ExpAccAnalyticGroup1 = DD_ExpAccAnalytic1Code.Code
                    End If
                    If IsAnalytic2Enabled Then
                        .AnalyticGroup2 = DD_Analytic2Code.Code
                        .IncAccAnalyticGroup2 = DD_IncAccAnalytic2Code.Code
                        .ExpAccAnalyticGroup2 = DD_ExpAccAnalytic2Code.Code
                    End If
                    .IncomeSyntAcc = DD_IncomeSyntAcc.Code
                    .ExpenseSyntAcc = DD_ExpenseSyntAcc.Code
                    .RoundDegree = Convert.ToInt32(CE_RoundDegree.Value)
                    .PrevDayRate = CEC_PrevDayRate.IsChecked
                End With
            End If

            ' Manually edited grid rows replace the document's entry list one by one. Otherwise
            ' the store request is told to regenerate entries from the document fields, so
            ' unedited grid rows are not saved as they stand.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each Row In GLE_Entries.EntriesRows
                    .AddNewEntry(Row)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' If the saved number equals the stored next number, ignoring surrounding spaces, the counter
    ''' advances through NextDocNum within gLenDocNum characters. A number typed by hand that
    ''' differs leaves the counter alone.
    ''' </summary>
    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With SyntOrPartRevaluationDoc
            If Not String.IsNullOrWhiteSpace(.DocNum) Then
                If IsPartnerRevaluationDoc AndAlso BOS.[Params].PartnerRevaluationNumber.Trim = .DocNum.Trim Then
                    BOS.[Params].PartnerRevaluationNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
                ElseIf Not IsPartnerRevaluationDoc AndAlso BOS.[Params].SyntAccRevaluationNumber.Trim = .DocNum.Trim Then
                    BOS.[Params].SyntAccRevaluationNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
                End If
            End If

            ' Detaches the main-account handler attached by OnNew or OnEdit. OnNewAfterSave
            ' attaches it again for the next document.
            RemoveHandler DD_SyntAcc.EditValueChanged, AddressOf DD_SyntAcc_EditValueChanged
            WriteInHistory()
            ' If a list panel with this window's dvpID is open, the stored document's row is
            ' refreshed there by ISN.
            Dim Dvp As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(Me.dvpID)
            If Dvp IsNot Nothing Then Dvp.Update(.ISN, True)

            BarButtonJumpTo.IsEnabled = True
        End With
    End Sub
#End Region

    ''' <summary>
    ''' Shows the grid's per-row message in the window's status bar.
    ''' </summary>
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    'Of SyntAccRevaluation or PartnerRevaluation doc.
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        ' Summ is zeroed before regeneration so that RefreshEntriesControlFromDocument can tell
        ' whether generation set an amount. The grid is replaced only when
        ' RegenerateEntriesWithoutStore returns True.
        With SyntOrPartRevaluationDoc

            .Summ = 0
            DD_CurrCodeValueChanged()
            If RegenerateEntriesWithoutStore() Then RefreshEntriesControlFromDocument()
        End With
    End Sub

    ''' <summary>
    ''' Replaces the grid rows with the document's stored entries only when Summ is non-zero. A
    ''' generation that leaves Summ at 0 keeps the grid as it was.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        With SyntOrPartRevaluationDoc
            If .Summ <> 0 Then GLE_Entries.EntriesRows = .GetStoredEntriesList()
        End With
    End Sub

    ''' <summary>
    ''' Maps the document's field names to their controls. A name whose control was not created,
    ''' such as an analytic field with analytics off, returns Nothing, as does an unknown name.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Control
        Select Case name
            Case "Date" : Return DC_Date
            Case "CurrCode" : Return DD_CurrCode
            Case "SyntAcc" : Return DD_SyntAcc
            Case "Analytic1Code" : Return DD_Analytic1Code
            Case "Analytic2Code" : Return DD_Analytic2Code
            Case "PartnerCode" : Return DD_PartnerCode
            Case "Comment" : Return CB_Comment
            Case "IncomeSyntAcc" : Return DD_IncomeSyntAcc
            Case "ExpenseSyntAcc" : Return DD_ExpenseSyntAcc
            Case "IncAccPartner" : Return DD_IncAccPartnerCode
            Case "IncAccAnalytic1" : Return DD_IncAccAnalytic1Code
            Case "IncAccAnalytic2" : Return DD_IncAccAnalytic2Code
            Case "ExpAccPartner" : Return DD_ExpAccPartnerCode
            Case "ExpAccAnalytic1" : Return DD_ExpAccAnalytic1Code
            Case "ExpAccAnalytic2" : Return DD_ExpAccAnalytic2Code
            Case "RoundDegree" : Return CE_RoundDegree
            Case "PrevDayRate" : Return CEC_PrevDayRate
            Case "EntriesEngine", "Entries" : Return GLE_Entries
            Case Else : Return Nothing
        End Select
    End Function

    Protected Overrides Sub onPrintPreview(ByVal template As Core.Directories.PrintTemplate, ByVal mode As PrintMode)
        ' For partner revaluation documents that are unsaved or drafts, PartnerID is set to -1 on
        ' the document itself before the preview. Stored non-draft partner documents and all
        ' account documents print unchanged.
        If SyntOrPartRevaluationDoc.DocType = DocumentType.PartnerRevaluationDoc AndAlso (Not SyntOrPartRevaluationDoc.StoredInDb OrElse SyntOrPartRevaluationDoc.IsDraft) Then SyntOrPartRevaluationDoc.PartnerID = -1

        PrintPreview(SyntOrPartRevaluationDoc, template, mode)
    End Sub

    ''' <summary>
    ''' Printing is always allowed in this window.
    ''' </summary>
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Also allowed while the document is new and not yet stored.
    ''' </summary>
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
        ' Templates come from the "D" template cache keyed by document type, so each variant gets
        ' its own list and default.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(SyntOrPartRevaluationDoc.DocType)
    End Function

    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(SyntOrPartRevaluationDoc.DocType)
    End Function

    ''' <summary>
    ''' Not bound with Handles; it is attached and removed by the lifecycle methods. A blank account
    ''' clears and locks the partner and analytic fields. Otherwise each field is required and
    ''' editable exactly when the account has that attribute, and is cleared when it does not. For
    ''' example, Ident true with Analytic1 false makes the partner required and clears and locks
    ''' analytic 1.
    ''' </summary>
    Private Sub DD_SyntAcc_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        If String.IsNullOrWhiteSpace(DD_SyntAcc.Code) Then
            DD_PartnerCode.IsRequired = False
            DD_PartnerCode.IsReadOnly = True
            DD_PartnerCode.Code = ""
            If IsAnalytic1Enabled Then
                DD_Analytic1Code.Code = ""
                DD_Analytic1Code.DoValidateWithoutRequired()
                DD_Analytic1Code.IsReadOnly = True
                DD_Analytic1Code.IsRequired = False
            End If
            If IsAnalytic2Enabled Then
                DD_Analytic2Code.Code = ""
                DD_Analytic2Code.DoValidateWithoutRequired()
                DD_Analytic2Code.IsReadOnly = True
                DD_Analytic2Code.IsRequired = False
            End If
            Exit Sub
        End If
        Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_SyntAcc.Code, True)
        ' An unknown code raises ASException naming the code, and the dependent fields keep their
        ' previous state.
        If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_SyntAcc.Code))

        'Partner Code
        If Not acc.Ident Then
            ' The field is cleared with a validation that skips the required check, because it
            ' becomes optional on the next lines.
            DD_PartnerCode.Code = ""
            DD_PartnerCode.DoValidateWithoutRequired()
        End If
        DD_PartnerCode.IsReadOnly = Not acc.Ident
        DD_PartnerCode.IsRequired = acc.Ident

        'Analytic 1 Code
        If IsAnalytic1Enabled Then
            If Not acc.Analytic1 Then
                DD_Analytic1Code.Code = ""
                DD_Analytic1Code.DoValidateWithoutRequired()
            End If
            DD_Analytic1Code.IsReadOnly = Not acc.Analytic1
            DD_Analytic1Code.IsRequired = acc.Analytic1
        End If

        'Analytic 2 Code
        If IsAnalytic2Enabled Then
            If Not acc.Analytic2 Then
                DD_Analytic2Code.Code = ""
                DD_Analytic2Code.DoValidateWithoutRequired()
            End If
            DD_Analytic2Code.IsReadOnly = Not acc.Analytic2
            DD_Analytic2Code.IsRequired = acc.Analytic2
        End If

    End Sub


    ''' <summary>
    ''' Created in ConstructUI in both layouts. Its handler adjusts only the income-side counterpart
    ''' fields.
    ''' </summary>
    Private WithEvents DD_IncomeSyntAcc As DropDownControl
    ''' <summary>
    ''' Mirrors DD_SyntAcc_EditValueChanged for the income counterpart fields, but only when
    ''' analytics are enabled, since those controls exist only then. With analytics off, a non-blank
    ''' code is still looked up and an unknown one still throws.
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
            Exit Sub
        End If
        Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_IncomeSyntAcc.Code, True)
        If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_IncomeSyntAcc.Code))

        If IsAnalytic1Enabled OrElse IsAnalytic2Enabled Then
            If Not acc.Ident Then
                DD_IncAccPartnerCode.Code = ""
                DD_IncAccPartnerCode.DoValidateWithoutRequired()
            End If
            DD_IncAccPartnerCode.IsReadOnly = Not acc.Ident
            DD_IncAccPartnerCode.IsRequired = acc.Ident

            'Analytic 1 Code
            If IsAnalytic1Enabled Then
                If Not acc.Analytic1 Then
                    DD_IncAccAnalytic1Code.Code = ""
                    DD_IncAccAnalytic1Code.DoValidateWithoutRequired()
                End If
                DD_IncAccAnalytic1Code.IsReadOnly = Not acc.Analytic1
                DD_IncAccAnalytic1Code.IsRequired = acc.Analytic1
            End If

            'Analytic 2 Code
            If IsAnalytic2Enabled Then
                If Not acc.Analytic2 Then
                    DD_IncAccAnalytic2Code.Code = ""
                    DD_IncAccAnalytic2Code.DoValidateWithoutRequired()
                End If
                DD_IncAccAnalytic2Code.IsReadOnly = Not acc.Analytic2
                DD_IncAccAnalytic2Code.IsRequired = acc.Analytic2
            End If
        End If
    End Sub

    Private WithEvents DD_ExpenseSyntAcc As DropDownControl
    ''' <summary>
    ''' Same logic as the income handler, applied to the expense account's counterpart partner and
    ''' analytic fields.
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
            Exit Sub
        End If
        Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_ExpenseSyntAcc.Code, True)
        If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_ExpenseSyntAcc.Code))

        If IsAnalytic1Enabled OrElse IsAnalytic2Enabled Then
            If Not acc.Ident Then
                DD_ExpAccPartnerCode.Code = ""
                DD_ExpAccPartnerCode.DoValidateWithoutRequired()
            End If
            DD_ExpAccPartnerCode.IsReadOnly = Not acc.Ident
            DD_ExpAccPartnerCode.IsRequired = acc.Ident

            'Analytic 1 Code
            If IsAnalytic1Enabled Then
                If Not acc.Analytic1 Then
                    DD_ExpAccAnalytic1Code.Code = ""
                    DD_ExpAccAnalytic1Code.DoValidateWithoutRequired()
                End If
                DD_ExpAccAnalytic1Code.IsReadOnly = Not acc.Analytic1
                DD_ExpAccAnalytic1Code.IsRequired = acc.Analytic1
            End If

            'Analytic 2 Code
            If IsAnalytic2Enabled Then
                If Not acc.Analytic2 Then
                    DD_ExpAccAnalytic2Code.Code = ""
                    DD_ExpAccAnalytic2Code.DoValidateWithoutRequired()
                End If
                DD_ExpAccAnalytic2Code.IsReadOnly = Not acc.Analytic2
                DD_ExpAccAnalytic2Code.IsRequired = acc.Analytic2
            End If
        End If
    End Sub

    ''' <summary>
    ''' A non-blank main analytic 1 code is copied to each income or expense counterpart field whose
    ''' account carries Analytic1. For example, if only the income account has it, only the income
    ''' side receives the code. Clearing the main code copies nothing.
    ''' </summary>
    Private Sub DD_Analytic1Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Analytic1Code.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_Analytic1Code.Code) Then
            If Not String.IsNullOrWhiteSpace(DD_IncomeSyntAcc.Code) Then
                Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_IncomeSyntAcc.Code, True)
                If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_IncomeSyntAcc.Code))
                If acc.Analytic1 Then DD_IncAccAnalytic1Code.Code = DD_Analytic1Code.Code
            End If

            If Not String.IsNullOrWhiteSpace(DD_ExpenseSyntAcc.Code) Then
                Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_ExpenseSyntAcc.Code, True)
                If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_ExpenseSyntAcc.Code))
                If acc.Analytic1 Then DD_ExpAccAnalytic1Code.Code = DD_Analytic1Code.Code
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same propagation as for analytic 1, using each account's Analytic2 flag.
    ''' </summary>
    Private Sub DD_Analytic2Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Analytic2Code.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_Analytic2Code.Code) Then
            If Not String.IsNullOrWhiteSpace(DD_IncomeSyntAcc.Code) Then
                Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_IncomeSyntAcc.Code, True)
                If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_IncomeSyntAcc.Code))
                If acc.Analytic2 Then DD_IncAccAnalytic2Code.Code = DD_Analytic2Code.Code
            End If

            If Not String.IsNullOrWhiteSpace(DD_ExpenseSyntAcc.Code) Then
                Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_ExpenseSyntAcc.Code, True)
                If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_ExpenseSyntAcc.Code))
                If acc.Analytic2 Then DD_ExpAccAnalytic2Code.Code = DD_Analytic2Code.Code
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the two counterpart analytic 1 codes in step. A non-blank income-side code is copied
    ''' to the expense side when the expense account carries Analytic1, and that assignment raises
    ''' the expense handler, which may copy back an identical value.
    ''' </summary>
    Private WithEvents DD_IncAccAnalytic1Code As DropDownControl
    Private Sub DD_IncAccAnalytic1Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_IncAccAnalytic1Code.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_IncAccAnalytic1Code.Code) Then
            If Not String.IsNullOrWhiteSpace(DD_ExpenseSyntAcc.Code) Then
                Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_ExpenseSyntAcc.Code, True)
                If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_ExpenseSyntAcc.Code))
                If acc.Analytic1 Then DD_ExpAccAnalytic1Code.Code = DD_IncAccAnalytic1Code.Code
            End If
        End If
    End Sub

    ''' <summary>
    ''' Analytic 2 counterpart of the income-to-expense copy, checked against the expense account's
    ''' Analytic2 flag.
    ''' </summary>
    Private WithEvents DD_IncAccAnalytic2Code As DropDownControl
    Private Sub DD_IncAccAnalytic2Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_IncAccAnalytic2Code.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_IncAccAnalytic2Code.Code) Then
            If Not String.IsNullOrWhiteSpace(DD_ExpenseSyntAcc.Code) Then
                Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_ExpenseSyntAcc.Code, True)
                If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_ExpenseSyntAcc.Code))
                If acc.Analytic2 Then DD_ExpAccAnalytic2Code.Code = DD_IncAccAnalytic2Code.Code
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverse direction: a non-blank expense-side analytic 1 code is copied to the income side
    ''' when the income account carries Analytic1.
    ''' </summary>
    Private WithEvents DD_ExpAccAnalytic1Code As DropDownControl
    Private Sub DD_ExpAccAnalytic1Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_ExpAccAnalytic1Code.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_ExpAccAnalytic1Code.Code) Then
            If Not String.IsNullOrWhiteSpace(DD_IncomeSyntAcc.Code) Then
                Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_IncomeSyntAcc.Code, True)
                If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_IncomeSyntAcc.Code))
                If acc.Analytic1 Then DD_IncAccAnalytic1Code.Code = DD_ExpAccAnalytic1Code.Code
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverse direction for analytic 2, checked against the income account's Analytic2 flag.
    ''' </summary>
    Private WithEvents DD_ExpAccAnalytic2Code As DropDownControl
    Private Sub DD_ExpAccAnalytic2Code_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_ExpAccAnalytic2Code.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_ExpAccAnalytic2Code.Code) Then
            If Not String.IsNullOrWhiteSpace(DD_IncomeSyntAcc.Code) Then
                Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_IncomeSyntAcc.Code, True)
                If acc Is Nothing Then Throw New ASException(String.Format(AccResources.AccNotExist, DD_IncomeSyntAcc.Code))
                If acc.Analytic2 Then DD_IncAccAnalytic2Code.Code = DD_ExpAccAnalytic2Code.Code
            End If
        End If
    End Sub

End Class
