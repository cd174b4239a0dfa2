' Edits a currency conversion accounting document in a WPF window. The document has a debit side
' and a credit side, each with a currency, account, partner, optional analytic codes and an
' amount, plus transit, income and expense accounts and a list of entries. ConstructUI builds the
' editors, LoadDataToControls copies the document into them, and FillDocument copies them back
' before the document is stored. Changing the date, a currency or the previous-day flag fetches
' each side's rate into the shared fields dValueDb/dCountDb and dValueCr/dCountCr. SeekNewCourse
' then derives the general pair rate dValueGen/dCountGen, and SetSumCourse uses that rate either
' to fill whichever amount is still zero or to recompute the rate from the two amounts. Partner
' and analytic editors are created only when Doc.ParamAnalyticsCount allows them, and each account
' change locks, clears or requires them according to the account's Ident, Analytic1 and Analytic2
' flags.
Imports System.Windows
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Directories
''' <summary>
''' Document window for CurrencyConversion. Its editors mirror the document's fields one to one, and
''' rate and amount values move between them through the private Decimal fields declared further
''' down.
''' </summary>
Public Class CurrencyConversionWindow
    Inherits POEntriesDocumentWindow(Of CurrencyConversion)

#Region "Controls"

    ''' <summary>
    ''' Fields declared WithEvents can be the target of the Handles clauses further down. The fields
    ''' declared without WithEvents are only assigned and read by code in this class.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_DbSyntAcc As DropDownControl
    Private WithEvents DD_DbCurrCode As DropDownControl
    Private WithEvents DD_DbPartnerCode As DropDownControl
    ''' <summary>
    ''' Analytic editors are Nothing unless ConstructUI creates them: group 1 is created when
    ''' ParamAnalyticsCount is nonzero, and group 2 only when it equals 2. Every access to them is
    ''' therefore wrapped in the same two checks.
    ''' </summary>
    Private DD_DbAnalytic1Code As DropDownControl
    Private DD_DbAnalytic2Code As DropDownControl
    Private WithEvents CE_DbSumma As PopupCalcEditExt
    ''' <summary>
    ''' Displays the debit amount as text produced by STOC, using the debit currency's unit and cent
    ''' captions.
    ''' </summary>
    Private DbSummaValueSpellInfo As InfoMessageControl

    ''' <summary>
    ''' Read-only text of the debit rate, in the form "NCC/code = value/count", built from dValueDb
    ''' and dCountDb.
    ''' </summary>
    Private TE_DbExchgRateComment As TextEditExt

    Private WithEvents DD_CrSyntAcc As DropDownControl
    Private WithEvents DD_CrCurrCode As DropDownControl
    Private WithEvents DD_CrPartnerCode As DropDownControl
    Private DD_CrAnalytic1Code As DropDownControl
    Private DD_CrAnalytic2Code As DropDownControl
    Private WithEvents CE_CrSumma As PopupCalcEditExt
    Private CrSummaValueSpellInfo As InfoMessageControl

    Private TE_CrExchgRateComment As TextEditExt

    Private CB_Comment As ComboBoxEditExt

    Private WithEvents DD_TransitSyntAcc As DropDownControl
    ''' <summary>
    ''' Transit, income and expense partner and analytic editors exist only on the Accounts tab,
    ''' which is built when ParamAnalyticsCount is nonzero. With no analytics, only the three
    ''' account editors are created, and they go on the General tab.
    ''' </summary>
    Private DD_TransitPartnerCode As DropDownControl
    Private DD_TransitAnalytic1Code As DropDownControl
    Private DD_TransitAnalytic2Code As DropDownControl
    Private WithEvents DD_IncSyntAcc As DropDownControl
    Private DD_IncPartnerCode As DropDownControl
    Private DD_IncAnalytic1Code As DropDownControl
    Private DD_IncAnalytic2Code As DropDownControl
    Private WithEvents DD_ExpSyntAcc As DropDownControl
    Private DD_ExpPartnerCode As DropDownControl
    Private DD_ExpAnalytic1Code As DropDownControl
    Private DD_ExpAnalytic2Code As DropDownControl

    ''' <summary>
    ''' Read-only text of the general pair rate. Its first seven characters hold the currency pair,
    ''' and CalcCrossCourse and SetSumCourse keep that prefix when they rewrite the numbers.
    ''' </summary>
    Private TE_GenExchgRateComment As TextEditExt
    
    ''' <summary>
    ''' Rounding digits for amounts whose currency equals BOS.NCC. The mask set in ConstructUI
    ''' allows only 0, 1 or 2.
    ''' </summary>
    Private WithEvents CE_RoundDegree As PopupCalcEditExt
    ''' <summary>
    ''' When checked, the rate lookups use the day before the document date.
    ''' </summary>
    Private WithEvents CEC_PrevDayRate As CheckEditExt
    Private WithEvents GLE_Entries As EntriesControl

#End Region

    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return BusinessObjects.Resources.Resources.Conversion
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property HelpID() As String
        Get
            ' Help topic key for this window.
            Return "Accounting_Documents_CurrencyConvert"
        End Get
    End Property

    ''' <summary>
    ''' Unit and cent captions passed to STOC for the amount text. They start as a single space and
    ''' are reset whenever the currency changes, so an empty or unknown currency never passes
    ''' Nothing.
    ''' </summary>
    Dim DbCurrCodeUnitCaption As String = Space(1)
    Dim DbCurrCodeCentCaption As String = Space(1)
    Dim CrCurrCodeUnitCaption As String = Space(1)
    Dim CrCurrCodeCentCaption As String = Space(1)

    ''' <summary>
    ''' Builds the whole layout: a date and number row, a General tab with Debit and Credit group
    ''' boxes over a common settings group, and, when analytics are enabled, an Accounts tab.
    ''' </summary>
    Protected Overrides Sub ConstructUI()

        MyBase.ConstructUI()
        ' Creates BarButtonJumpTo, which must exist before the next line sets IsEnabled on it. An
        ' unstored document has nothing to jump to in the journal.
        AddItemsToRibbon()
        If Not Doc.StoredInDb Then
            BarButtonJumpTo.IsEnabled = False
        End If
        ' One chart-of-accounts view and one partners view are shared by several editors. The
        ' debit and credit account editors get their own currency-filtered views later, in the
        ' currency change handlers.
        Dim ChartOfAccountsDataView As New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, _
                                                                       ChartOfAccountsPartnerIdentType.All, _
                                                                       "", "", False, True)
        Dim PartnersDataView As New PartnersDataView(ShowPartnersModeType.CodeCaption, True)

        Dim lg As Global.DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(Orientation:=Windows.Controls.Orientation.Horizontal)
        lg.HorizontalAlignment = Windows.HorizontalAlignment.Stretch

        DC_Date = AddDateControl(lg, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)

        ' The magic button on the number editor refills it with the next suggested number (see
        ' BE_DocNum_MagicClick).
        BE_DocNum = AddButtonEditControl(lg, Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        Dim tc = AddTabControl()
        Dim tg As Global.DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(tc, Core.Resources.General)

        Dim lgMain As Global.DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(tg, Orientation:=Windows.Controls.Orientation.Horizontal)
        lgMain.VerticalAlignment = Windows.VerticalAlignment.Top


        'Debit
        Dim lgDebit As Global.DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(lgMain, Global.DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, , Core.Resources.Debit)
        lgDebit.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        lgDebit.VerticalAlignment = Windows.VerticalAlignment.Stretch

        'Credit
        Dim lgCredit As Global.DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(lgMain, Global.DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, , Core.Resources.Credit)
        lgCredit.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        lgCredit.VerticalAlignment = Windows.VerticalAlignment.Stretch

        ' The credit controls are created before the debit ones, but the Debit group box was added
        ' to lgMain first, so it still appears on the left.
        DD_CrCurrCode = AddDropDownControl(lgCredit, Core.Resources.Curr, True, New CurrencyDataView(True), False, HorizontalAlignment.Stretch)
        DD_CrSyntAcc = AddDropDownControl(lgCredit, Core.Resources.Account, True, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
        DD_CrPartnerCode = AddDropDownControl(lgCredit, Core.Resources.Partner, False, PartnersDataView, True, HorizontalAlignment.Stretch)
        ' Partner and analytic editors start read-only and are unlocked only when the chosen
        ' account needs them (see DD_CrSyntAcc_EditValueChanged).
        DD_CrPartnerCode.IsReadOnly = True
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_CrAnalytic1Code = AddDropDownControl(lgCredit, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView, False, HorizontalAlignment.Left)
            DD_CrAnalytic1Code.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_CrAnalytic2Code = AddDropDownControl(lgCredit, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView, False, HorizontalAlignment.Left)
                DD_CrAnalytic2Code.IsReadOnly = True
            End If
        End If

        Dim lgOneLine As Global.DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(lgCredit, Orientation:=Windows.Controls.Orientation.Horizontal)

        ' Amount editor with up to 16 digits and 2 decimals. Its change handler drives the
        ' cross-rate calculation.
        CE_CrSumma = AddNumericControl(lgOneLine, Core.Resources.Summa, True, 16, 2, False, True, HorizontalAlignment.Left)

        ' The copy icon control shows the amount in words. CE_CrSumma_EditValueChanged fills its
        ' message.
        CrSummaValueSpellInfo = AddInfoMessageControl(lgOneLine, "", "copy_16.png", HorizontalAlignment.Left, VerticalAlignment.Center)
        CrSummaValueSpellInfo.MessageTitle = Core.Resources.SummaInWords
        ' Rate text is display-only, is skipped by Tab, and is filled by DD_CrCurrCodeValueChanged
        ' or LoadDataToControls.
        TE_CrExchgRateComment = AddStringControl(lgCredit, Core.Resources.ExchangeRateShort, False, 50, HorizontalAlignment.Stretch)
        With TE_CrExchgRateComment
            .IsTabStop = False
            .IsReadOnly = True
        End With


        'Debit
        DD_DbCurrCode = AddDropDownControl(lgDebit, Core.Resources.Curr, True, New CurrencyDataView(True), False, HorizontalAlignment.Stretch)
        DD_DbSyntAcc = AddDropDownControl(lgDebit, Core.Resources.Account, True, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
        DD_DbPartnerCode = AddDropDownControl(lgDebit, Core.Resources.Partner, False, PartnersDataView, True, HorizontalAlignment.Stretch)
        DD_DbPartnerCode.IsReadOnly = True
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_DbAnalytic1Code = AddDropDownControl(lgDebit, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView, False, HorizontalAlignment.Left)
            DD_DbAnalytic1Code.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_DbAnalytic2Code = AddDropDownControl(lgDebit, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView, False, HorizontalAlignment.Left)
                DD_DbAnalytic2Code.IsReadOnly = True
            End If
        End If

        Dim lgOneLineDb As Global.DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(lgDebit, Orientation:=Windows.Controls.Orientation.Horizontal)
        CE_DbSumma = AddNumericControl(lgOneLineDb, Core.Resources.Summa, True, 16, 2, False, True, HorizontalAlignment.Left)

        DbSummaValueSpellInfo = AddInfoMessageControl(lgOneLineDb, "", "copy_16.png", HorizontalAlignment.Left, VerticalAlignment.Center)
        DbSummaValueSpellInfo.MessageTitle = Core.Resources.SummaInWords
        TE_DbExchgRateComment = AddStringControl(lgDebit, Core.Resources.ExchangeRateShort, False, 50, HorizontalAlignment.Stretch)
        With TE_DbExchgRateComment
            .IsTabStop = False
            .IsReadOnly = True
        End With

        Dim lg1 As Global.DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(tg)
        lg1.HorizontalAlignment = Windows.HorizontalAlignment.Stretch

        ' Standard comments come from the STDCOMM code/caption cache. Only their captions become
        ' combo items, and the combo still accepts free text up to 255 characters.
        Dim StdCommCodeCaptionCol As List(Of CodeCaptionPairsRow) = BOS.Cache.CodeCaptionCache("STDCOMM").GetList
        Dim StdCommStringCol As IEnumerable(Of String) = From row As CodeCaptionPairsRow In StdCommCodeCaptionCol
                                     Select row.Caption

        CB_Comment = AddComboBoxControl(lg1, Core.Resources.Comment, 255, False, StdCommStringCol)
                
        ' Without analytics, the transit, income and expense accounts sit on the General tab with
        ' no partner or analytic editors. Otherwise the same three fields are created on the
        ' Accounts tab further down, so each one is assigned in exactly one branch.
        If Doc.ParamAnalyticsCount = 0 Then

            DD_TransitSyntAcc = AddDropDownControl(lg1, BusinessObjects.Resources.Resources.TransitAccount, False, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
            DD_IncSyntAcc = AddDropDownControl(lg1, BusinessObjects.Resources.Resources.ConversionIncomeAccount, False, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
            DD_ExpSyntAcc = AddDropDownControl(lg1, BusinessObjects.Resources.Resources.ConversionExpenseAccount, False, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
            
        End If


        TE_GenExchgRateComment = AddStringControl(lg1, BusinessObjects.Resources.Resources.GeneralExchgRate, False, 50, HorizontalAlignment.Stretch)
        TE_GenExchgRateComment.IsReadOnly = True


        ' One digit with no decimals, further restricted by the regular-expression mask to 0, 1 or
        ' 2. A blank value is not ignored by the mask.
        CE_RoundDegree = AddNumericControl(lg1, Core.Resources.DegreeOfRound, False, 1, 0, False, True, HorizontalAlignment.Left)
        With CE_RoundDegree
            .MaskType = Global.DevExpress.Xpf.Editors.MaskType.RegEx
            .Mask = "0|1|2"
            .MaskIgnoreBlank = False
            .MaskShowPlaceHolders = False
        End With
        CEC_PrevDayRate = AddBooleanControl(lg1, BusinessObjects.Resources.Resources.PrevDayRate, HorizontalAlignment.Left, False)
        GLE_Entries = AddEntriesControl(lg1, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
        ' Entry patterns are turned off for this document's entry grid.
        GLE_Entries.AllowPattern = False


        ' The Accounts tab holds each extra account with its partner and analytic editors, created
        ' under the same count rules as on the debit and credit sides.
        If Doc.ParamAnalyticsCount <> 0 Then
            Dim tgAccounts As Global.DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(tc, BusinessObjects.Resources.Resources.Accounts)

            DD_TransitSyntAcc = AddDropDownControl(tgAccounts, BusinessObjects.Resources.Resources.TransitAccount, False, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
            DD_TransitPartnerCode = AddDropDownControl(tgAccounts, Core.Resources.Partner, False, PartnersDataView, True, HorizontalAlignment.Stretch)
            DD_TransitPartnerCode.IsReadOnly = True
            DD_TransitAnalytic1Code = AddDropDownControl(tgAccounts, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView, False, HorizontalAlignment.Left)
            DD_TransitAnalytic1Code.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_TransitAnalytic2Code = AddDropDownControl(tgAccounts, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView, False, HorizontalAlignment.Left)
                DD_TransitAnalytic2Code.IsReadOnly = True
            End If

            DD_IncSyntAcc = AddDropDownControl(tgAccounts, BusinessObjects.Resources.Resources.ConversionIncomeAccount, False, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
            DD_IncPartnerCode = AddDropDownControl(tgAccounts, Core.Resources.Partner, False, PartnersDataView, True, HorizontalAlignment.Stretch)
            DD_IncPartnerCode.IsReadOnly = True
            DD_IncAnalytic1Code = AddDropDownControl(tgAccounts, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView, False, HorizontalAlignment.Left)
            DD_IncAnalytic1Code.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_IncAnalytic2Code = AddDropDownControl(tgAccounts, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView, False, HorizontalAlignment.Left)
                DD_IncAnalytic2Code.IsReadOnly = True
            End If

            DD_ExpSyntAcc = AddDropDownControl(tgAccounts, BusinessObjects.Resources.Resources.ConversionExpenseAccount, False, ChartOfAccountsDataView, False, HorizontalAlignment.Stretch)
            DD_ExpPartnerCode = AddDropDownControl(tgAccounts, Core.Resources.Partner, False, PartnersDataView, True, HorizontalAlignment.Stretch)
            DD_ExpPartnerCode.IsReadOnly = True
            DD_ExpAnalytic1Code = AddDropDownControl(tgAccounts, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView, False, HorizontalAlignment.Left)
            DD_ExpAnalytic1Code.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_ExpAnalytic2Code = AddDropDownControl(tgAccounts, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView, False, HorizontalAlignment.Left)
                DD_ExpAnalytic2Code.IsReadOnly = True
            End If
        End If

        MinWidth = SizeCalculator.Width(770)
        MinHeight = SizeCalculator.Height(250)

        ' Window size and position settings are saved under the document type name. 1020 by 460
        ' are the size arguments passed to RestoreSettings.
        RegistryKey = DocumentType.CurrencyConversionDoc.ToString()
        RestoreSettings(1020, 460)

    End Sub


    ''' <summary>
    ''' Prepares a blank document. Entries are emptied before the load so the grid never shows a
    ''' previous document's rows. After the load, the date, the default income and expense accounts,
    ''' and the next number are filled.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        GLE_Entries.EntriesRows = New Global.System.ComponentModel.BindingList(Of EntriesRow)
        LoadDataToControls()

        If IsSetCurrentDateWhenNewCreating Then
            DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        End If
        ' Income and expense accounts default from BOS.Params. Setting Code here also runs the
        ' account change handlers, which adjust the partner and analytic editors.
        DD_IncSyntAcc.Code = BOS.Params.ConversionIncAcc
        DD_ExpSyntAcc.Code = BOS.Params.ConversionExpAcc

        SetNextDocumentNumber()
    End Sub

    Protected Overrides Function AllowNewAfterSave() As Boolean
        ' "New after save" is offered only when the window is not refreshing a list of import
        ' transaction IDs.
        Return ImpTransIDUpdateList Is Nothing
    End Function

    ''' <summary>
    ''' Starts a fresh CurrencyConversion right after saving, before the base call, so the base
    ''' logic works on the new object. Both amounts are zeroed and every editor is unlocked again,
    ''' while the currencies and accounts already in the editors are kept.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()

        Me.Doc = New CurrencyConversion(BOS)

        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        CE_DbSumma.EditValue = 0D
        CE_CrSumma.EditValue = 0D
        SetReadOnlyOnEditOnNewAfterSave(False)

        GLE_Entries.EntriesRows = New Global.System.ComponentModel.BindingList(Of EntriesRow)
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Opens a stored document for editing. Everything except free fields is locked unless the
    ''' document is a draft or deleted.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    ''' <summary>
    ''' View mode locks every editor that SetReadOnlyOnEditOnNewAfterSave handles, plus the number,
    ''' the comment and the entry grid.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(True)
        BE_DocNum.IsReadOnly = True
        CB_Comment.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' When OnEdit is False, partner and analytic editors still stay read-only unless they are
    ''' currently required, that is, unless the selected account uses them. This keeps the lock
    ''' rules from the account change handlers.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)

        DC_Date.IsReadOnly = OnEdit

        DD_DbSyntAcc.IsReadOnly = OnEdit
        DD_DbCurrCode.IsReadOnly = OnEdit
        DD_DbPartnerCode.IsReadOnly = OnEdit OrElse Not DD_DbPartnerCode.IsRequired
        CE_DbSumma.IsReadOnly = OnEdit

        DD_CrSyntAcc.IsReadOnly = OnEdit
        DD_CrCurrCode.IsReadOnly = OnEdit
        DD_CrPartnerCode.IsReadOnly = OnEdit OrElse Not DD_CrPartnerCode.IsRequired
        CE_CrSumma.IsReadOnly = OnEdit

        DD_TransitSyntAcc.IsReadOnly = OnEdit
        DD_IncSyntAcc.IsReadOnly = OnEdit
        DD_ExpSyntAcc.IsReadOnly = OnEdit

        CE_RoundDegree.IsReadOnly = OnEdit
        CEC_PrevDayRate.IsReadOnly = OnEdit

        ' Analytic editors are touched only under the same count checks as in ConstructUI, because
        ' they are Nothing otherwise.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_DbAnalytic1Code.IsReadOnly = OnEdit OrElse Not DD_DbAnalytic1Code.IsRequired
            DD_CrAnalytic1Code.IsReadOnly = OnEdit OrElse Not DD_CrAnalytic1Code.IsRequired

            DD_TransitPartnerCode.IsReadOnly = OnEdit OrElse Not DD_TransitPartnerCode.IsRequired
            DD_TransitAnalytic1Code.IsReadOnly = OnEdit OrElse Not DD_TransitAnalytic1Code.IsRequired

            DD_IncPartnerCode.IsReadOnly = OnEdit OrElse Not DD_IncPartnerCode.IsRequired
            DD_IncAnalytic1Code.IsReadOnly = OnEdit OrElse Not DD_IncAnalytic1Code.IsRequired

            DD_ExpPartnerCode.IsReadOnly = OnEdit OrElse Not DD_ExpPartnerCode.IsRequired
            DD_ExpAnalytic1Code.IsReadOnly = OnEdit OrElse Not DD_ExpAnalytic1Code.IsRequired

            If Doc.ParamAnalyticsCount = 2 Then
                DD_DbAnalytic2Code.IsReadOnly = OnEdit OrElse Not DD_DbAnalytic2Code.IsRequired
                DD_CrAnalytic2Code.IsReadOnly = OnEdit OrElse Not DD_CrAnalytic2Code.IsRequired

                DD_TransitAnalytic2Code.IsReadOnly = OnEdit OrElse Not DD_TransitAnalytic2Code.IsRequired

                DD_IncAnalytic2Code.IsReadOnly = OnEdit OrElse Not DD_IncAnalytic2Code.IsRequired

                DD_ExpAnalytic2Code.IsReadOnly = OnEdit OrElse Not DD_ExpAnalytic2Code.IsRequired
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shared rate state. dValueDb/dCountDb and dValueCr/dCountCr are each side's rate as a
    ''' value/count pair, and dValueGen/dCountGen is the general pair rate between the two
    ''' currencies. strCourse is the pair text whose first three characters name the currency that
    ''' the general rate is expressed against. FillDocument stores only the side rates.
    ''' </summary>
    Dim dValueDb, dValueCr, dCountDb, dCountCr, dValueGen, dCountGen As Decimal
    Dim strCourse As String


    ''' <summary>
    ''' True while LoadDataToControls runs, so that rate lookup failures raised by the change
    ''' handlers during loading are not reported to the user.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False

    ''' <summary>
    ''' Copies every document field into its editor. Setting the currency and account codes can run
    ''' their change handlers, so rates and lock states are recalculated along the way.
    ''' </summary>
    Private Sub LoadDataToControls()

        IsProcessingLoadDataToControls = True

        With Doc

            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate

            DD_DbCurrCode.Code = .DbCurrCode
            DD_DbSyntAcc.Code = .DbSyntAcc
            DD_DbPartnerCode.Code = .DbPartnerCode

            DD_CrCurrCode.Code = .CrCurrCode
            DD_CrSyntAcc.Code = .CrSyntAcc
            DD_CrPartnerCode.Code = .CrPartnerCode

            CE_RoundDegree.EditValue = .RoundDegree
            CE_CrSumma.EditValue = .CrSumm
            CE_DbSumma.EditValue = .DbSumm
            CB_Comment.EditValue = .Comment

            DD_TransitSyntAcc.Code = .TransitSyntAcc
            DD_IncSyntAcc.Code = .IncSyntAcc
            DD_ExpSyntAcc.Code = .ExpSyntAcc
            CEC_PrevDayRate.IsChecked = .PrevDayRate

            If Doc.ParamAnalyticsCount <> 0 Then

                DD_DbAnalytic1Code.Code = .DbAnalytic1Code
                DD_CrAnalytic1Code.Code = .CrAnalytic1Code

                DD_TransitPartnerCode.Code = .TransitPartnerCode
                DD_TransitAnalytic1Code.Code = .TransitAnalytic1Code

                DD_IncPartnerCode.Code = .IncPartnerCode
                DD_IncAnalytic1Code.Code = .IncAnalytic1Code

                DD_ExpPartnerCode.Code = .ExpPartnerCode
                DD_ExpAnalytic1Code.Code = .ExpAnalytic1Code

                If Doc.ParamAnalyticsCount = 2 Then
                    DD_DbAnalytic2Code.Code = .DbAnalytic2Code
                    DD_CrAnalytic2Code.Code = .CrAnalytic2Code

                    DD_TransitAnalytic2Code.Code = .TransitAnalytic2Code

                    DD_IncAnalytic2Code.Code = .IncAnalytic2Code

                    DD_ExpAnalytic2Code.Code = .ExpAnalytic2Code
                End If
            End If


        'TE_DbExchgRateComment
        dValueDb = .DbCurrRateValue
        dCountDb = .DbCurrRateCount
        'TE_CrExchgRateComment
        dValueCr = .CrCurrRateValue
        dCountCr = .CrCurrRateCount
        TE_DbExchgRateComment.EditValue = ShapeRateStr(DD_DbCurrCode.Code, dValueDb, dCountDb)
        TE_CrExchgRateComment.EditValue = ShapeRateStr(DD_CrCurrCode.Code, dValueCr, dCountCr)
        ' In read-only modes the general rate is not recalculated, and the text keeps whatever was
        ' set earlier.
        If Not IsReadOnly Then CalcCrossCourse()

        ' The grid receives the rows returned by Clone(Doc) in a new list, rather than the list
        ' from GetStoredEntriesList itself.
        Dim entries As New List(Of EntriesRow)
        For Each entry As EntriesRow In .GetStoredEntriesList
            entries.Add(entry.Clone(Doc))
        Next
        GLE_Entries.EntriesRows = entries

        End With

        IsProcessingLoadDataToControls = False

    End Sub

    ''' <summary>
    ''' Runs the full rate refresh only for a valid, non-empty date. A cleared or invalid date
    ''' leaves the current rates as they are.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
                    Handles DC_Date.EditValueChanged

        If DC_Date.DoValidate Then
            If DC_Date.EditValue IsNot Nothing Then
                DC_DateValueChanged()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Refetches both side rates for the current date and the previous-day flag, then recomputes
    ''' the general rate and the amounts. The order matters because CBCrossCourse reads the side
    ''' rates fetched first.
    ''' </summary>
    Private Sub DC_DateValueChanged()

        DD_DbCurrCodeValueChanged()

        DD_CrCurrCodeValueChanged()

        SeekNewCourse()

        SetSumCourse()

    End Sub

    ''' <summary>
    ''' Adjusts the debit partner and analytic editors to the selected account. An empty code clears
    ''' and locks all of them. Otherwise each one is unlocked and required exactly when the
    ''' account's Ident, Analytic1 or Analytic2 flag is set, and cleared when that flag is off.
    ''' </summary>
    Private Sub DD_DbSyntAcc_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
                        Handles DD_DbSyntAcc.EditValueChanged

        If String.IsNullOrWhiteSpace(DD_DbSyntAcc.Code) Then

            DD_DbPartnerCode.IsRequired = False
            DD_DbPartnerCode.IsReadOnly = True
            DD_DbPartnerCode.Code = ""

            If Doc.ParamAnalyticsCount <> 0 Then
                DD_DbAnalytic1Code.Code = ""
                DD_DbAnalytic1Code.DoValidateWithoutRequired()
                DD_DbAnalytic1Code.IsReadOnly = True
                DD_DbAnalytic1Code.IsRequired = False
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_DbAnalytic2Code.Code = ""
                    DD_DbAnalytic2Code.DoValidateWithoutRequired()
                    DD_DbAnalytic2Code.IsReadOnly = True
                    DD_DbAnalytic2Code.IsRequired = False
                End If
            End If

        Else

            ' An unknown account code raises ASException with the AccNotExist message, so the lock
            ' state is not changed for it.
            Dim AccountsRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_DbSyntAcc.Code, True)

            If AccountsRow Is Nothing Then
                Throw New QuataVik.Core.ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_DbSyntAcc.Code))
            End If
            If Not AccountsRow.Ident Then
                ' The value is cleared before IsRequired is switched off, and checked with
                ' DoValidateWithoutRequired, so no stale partner code survives for an account
                ' without partners.
                DD_DbPartnerCode.Code = ""
                DD_DbPartnerCode.DoValidateWithoutRequired()
            End If
            DD_DbPartnerCode.IsReadOnly = Not AccountsRow.Ident
            DD_DbPartnerCode.IsRequired = AccountsRow.Ident
            If Doc.ParamAnalyticsCount <> 0 Then
                If Not AccountsRow.Analytic1 Then
                    DD_DbAnalytic1Code.Code = ""
                    DD_DbAnalytic1Code.DoValidateWithoutRequired()
                End If
                DD_DbAnalytic1Code.IsReadOnly = Not AccountsRow.Analytic1
                DD_DbAnalytic1Code.IsRequired = AccountsRow.Analytic1
                If Doc.ParamAnalyticsCount = 2 Then
                    If Not AccountsRow.Analytic2 Then
                        DD_DbAnalytic2Code.Code = ""
                        DD_DbAnalytic2Code.DoValidateWithoutRequired()
                    End If
                    DD_DbAnalytic2Code.IsReadOnly = Not AccountsRow.Analytic2
                    DD_DbAnalytic2Code.IsRequired = AccountsRow.Analytic2
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same rules as the debit account handler, for the transit account. It does nothing when
    ''' analytics are off, because the transit partner and analytic editors do not exist then.
    ''' </summary>
    Private Sub DD_TransitSyntAcc_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
                        Handles DD_TransitSyntAcc.EditValueChanged

        If Doc.ParamAnalyticsCount <> 0 Then

            If String.IsNullOrWhiteSpace(DD_TransitSyntAcc.Code) Then

                DD_TransitPartnerCode.IsRequired = False
                DD_TransitPartnerCode.IsReadOnly = True
                DD_TransitPartnerCode.Code = ""

                DD_TransitAnalytic1Code.Code = ""
                DD_TransitAnalytic1Code.DoValidateWithoutRequired()
                DD_TransitAnalytic1Code.IsReadOnly = True
                DD_TransitAnalytic1Code.IsRequired = False

                If Doc.ParamAnalyticsCount = 2 Then
                    DD_TransitAnalytic2Code.Code = ""
                    DD_TransitAnalytic2Code.DoValidateWithoutRequired()
                    DD_TransitAnalytic2Code.IsReadOnly = True
                    DD_TransitAnalytic2Code.IsRequired = False
                End If

            Else

                Dim AccountsRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_TransitSyntAcc.Code, True)

                If AccountsRow Is Nothing Then
                    Throw New QuataVik.Core.ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_TransitSyntAcc.Code))
                End If
                If Not AccountsRow.Ident Then
                    DD_TransitPartnerCode.Code = ""
                    DD_TransitPartnerCode.DoValidateWithoutRequired()
                End If
                DD_TransitPartnerCode.IsReadOnly = Not AccountsRow.Ident
                DD_TransitPartnerCode.IsRequired = AccountsRow.Ident
                If Not AccountsRow.Analytic1 Then
                    DD_TransitAnalytic1Code.Code = ""
                    DD_TransitAnalytic1Code.DoValidateWithoutRequired()
                End If
                DD_TransitAnalytic1Code.IsReadOnly = Not AccountsRow.Analytic1
                DD_TransitAnalytic1Code.IsRequired = AccountsRow.Analytic1
                If Doc.ParamAnalyticsCount = 2 Then
                    If Not AccountsRow.Analytic2 Then
                        DD_TransitAnalytic2Code.Code = ""
                        DD_TransitAnalytic2Code.DoValidateWithoutRequired()
                    End If
                    DD_TransitAnalytic2Code.IsReadOnly = Not AccountsRow.Analytic2
                    DD_TransitAnalytic2Code.IsRequired = AccountsRow.Analytic2
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same rules as the transit account handler, applied to the income account and its partner and
    ''' analytic editors. It does nothing when analytics are off.
    ''' </summary>
    Private Sub DD_IncSyntAcc_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
                        Handles DD_IncSyntAcc.EditValueChanged

        If Doc.ParamAnalyticsCount <> 0 Then
            If String.IsNullOrWhiteSpace(DD_IncSyntAcc.Code) Then

                DD_IncPartnerCode.IsRequired = False
                DD_IncPartnerCode.IsReadOnly = True
                DD_IncPartnerCode.Code = ""

                DD_IncAnalytic1Code.Code = ""
                DD_IncAnalytic1Code.DoValidateWithoutRequired()
                DD_IncAnalytic1Code.IsReadOnly = True
                DD_IncAnalytic1Code.IsRequired = False

                If Doc.ParamAnalyticsCount = 2 Then
                    DD_IncAnalytic2Code.Code = ""
                    DD_IncAnalytic2Code.DoValidateWithoutRequired()
                    DD_IncAnalytic2Code.IsReadOnly = True
                    DD_IncAnalytic2Code.IsRequired = False
                End If

            Else

                Dim AccountsRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_IncSyntAcc.Code, True)

                If AccountsRow Is Nothing Then
                    Throw New QuataVik.Core.ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_IncSyntAcc.Code))
                End If
                If Not AccountsRow.Ident Then
                    DD_IncPartnerCode.Code = ""
                    DD_IncPartnerCode.DoValidateWithoutRequired()
                End If
                DD_IncPartnerCode.IsReadOnly = Not AccountsRow.Ident
                DD_IncPartnerCode.IsRequired = AccountsRow.Ident
                If Not AccountsRow.Analytic1 Then
                    DD_IncAnalytic1Code.Code = ""
                    DD_IncAnalytic1Code.DoValidateWithoutRequired()
                End If
                DD_IncAnalytic1Code.IsReadOnly = Not AccountsRow.Analytic1
                DD_IncAnalytic1Code.IsRequired = AccountsRow.Analytic1
                If Doc.ParamAnalyticsCount = 2 Then
                    If Not AccountsRow.Analytic2 Then
                        DD_IncAnalytic2Code.Code = ""
                        DD_IncAnalytic2Code.DoValidateWithoutRequired()
                    End If
                    DD_IncAnalytic2Code.IsReadOnly = Not AccountsRow.Analytic2
                    DD_IncAnalytic2Code.IsRequired = AccountsRow.Analytic2
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same rules as the transit account handler, applied to the expense account and its partner
    ''' and analytic editors. It does nothing when analytics are off.
    ''' </summary>
    Private Sub DD_ExpSyntAcc_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
                        Handles DD_ExpSyntAcc.EditValueChanged

        If Doc.ParamAnalyticsCount <> 0 Then
            If String.IsNullOrWhiteSpace(DD_ExpSyntAcc.Code) Then

                DD_ExpPartnerCode.IsRequired = False
                DD_ExpPartnerCode.IsReadOnly = True
                DD_ExpPartnerCode.Code = ""

                DD_ExpAnalytic1Code.Code = ""
                DD_ExpAnalytic1Code.DoValidateWithoutRequired()
                DD_ExpAnalytic1Code.IsReadOnly = True
                DD_ExpAnalytic1Code.IsRequired = False

                If Doc.ParamAnalyticsCount = 2 Then
                    DD_ExpAnalytic2Code.Code = ""
                    DD_ExpAnalytic2Code.DoValidateWithoutRequired()
                    DD_ExpAnalytic2Code.IsReadOnly = True
                    DD_ExpAnalytic2Code.IsRequired = False
                End If
            Else

                Dim AccountsRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_ExpSyntAcc.Code, True)

                If AccountsRow Is Nothing Then
                    Throw New QuataVik.Core.ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_ExpSyntAcc.Code))
                End If
                If Not AccountsRow.Ident Then
                    DD_ExpPartnerCode.Code = ""
                    DD_ExpPartnerCode.DoValidateWithoutRequired()
                End If
                DD_ExpPartnerCode.IsReadOnly = Not AccountsRow.Ident
                DD_ExpPartnerCode.IsRequired = AccountsRow.Ident
                If Not AccountsRow.Analytic1 Then
                    DD_ExpAnalytic1Code.Code = ""
                    DD_ExpAnalytic1Code.DoValidateWithoutRequired()
                End If
                DD_ExpAnalytic1Code.IsReadOnly = Not AccountsRow.Analytic1
                DD_ExpAnalytic1Code.IsRequired = AccountsRow.Analytic1
                If Doc.ParamAnalyticsCount = 2 Then
                    If Not AccountsRow.Analytic2 Then
                        DD_ExpAnalytic2Code.Code = ""
                        DD_ExpAnalytic2Code.DoValidateWithoutRequired()
                    End If
                    DD_ExpAnalytic2Code.IsReadOnly = Not AccountsRow.Analytic2
                    DD_ExpAnalytic2Code.IsRequired = AccountsRow.Analytic2
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' On a debit currency change, the account list is rebuilt so that it is filtered by the new
    ''' currency, where ConstructUI passed an empty string. The account editor is then validated
    ''' again, the amount captions are reset, the rate is refetched, and the general rate and
    ''' amounts are recomputed.
    ''' </summary>
    Private Sub DD_DbCurrCode_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
                            Handles DD_DbCurrCode.EditValueChanged

        DD_DbSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, _
                                                                ChartOfAccountsPartnerIdentType.All, _
                                                                "", DD_DbCurrCode.Code, False, True)
        DD_DbSyntAcc.DoValidate()

        DbCurrCodeUnitCaption = Space(1)
        DbCurrCodeCentCaption = Space(1)
        ' BOS.NCC uses the Dram and Luma resources as its captions. Other currencies use the unit
        ' and cent names from the currency cache, and an empty or invalid code keeps the
        ' single-space defaults.
        If DD_DbCurrCode.Code = BOS.NCC Then
            DbCurrCodeUnitCaption = BusinessObjects.Resources.Resources.Dram
            DbCurrCodeCentCaption = BusinessObjects.Resources.Resources.Luma
        ElseIf Not String.IsNullOrWhiteSpace(DD_DbCurrCode.Code) Then
            If DD_DbCurrCode.DoValidate Then
                'DoValidate - обязательно, если код '', то на пустой строке в элементе результат 0, 
                'поэтому иначе на 0 строке с пустым элементом получаем курс по умолчанию 1/1
                Dim CurrencyCacheRow As Core.Directories.CurrencyRow = BOS.Cache.Currencies.GetCurrencyByCode(DD_DbCurrCode.Code, True)

                If Not CurrencyCacheRow Is Nothing Then
                    With CurrencyCacheRow
                        DbCurrCodeUnitCaption = .UnitName
                        DbCurrCodeCentCaption = .CentName
                    End With
                End If
            End If
        End If

        DD_DbCurrCodeValueChanged()

        SeekNewCourse()

        SetSumCourse()

    End Sub

    ''' <summary>
    ''' Fetches the debit rate for the document date, or for the day before when CEC_PrevDayRate is
    ''' checked. A failed lookup leaves the rate at 0/0, and the error is reported only outside of
    ''' loading. An invalid date or currency also gives 0/0 with an empty text, while BOS.NCC gives
    ''' 0/0 with the text "NCC/NCC".
    ''' </summary>
    Private Sub DD_DbCurrCodeValueChanged()

        If Not String.IsNullOrWhiteSpace(DD_DbCurrCode.Code) AndAlso DD_DbCurrCode.Code <> BOS.NCC Then

            If DC_Date.DoValidate() AndAlso DD_DbCurrCode.DoValidate() Then

                Try
                    BOS.CS.GetExchangeRates(DD_DbCurrCode.Code, DC_Date.EditValue.Value.AddDays(If(CEC_PrevDayRate.IsChecked.GetValueOrDefault, -1, 0)), dValueDb, dCountDb)
                Catch ex As Exception
                    dValueDb = 0
                    dCountDb = 0
                    If Not IsProcessingLoadDataToControls Then
                        Settings.ErrorHandler(ex)
                    End If
                End Try

                TE_DbExchgRateComment.EditValue = BOS.NCC + "/" + DD_DbCurrCode.Code + " = " + dValueDb.ToString + "/" + dCountDb.ToString

            Else
                dValueDb = 0
                dCountDb = 0
                TE_DbExchgRateComment.EditValue = ""
            End If

        Else

            dValueDb = 0
            dCountDb = 0
            TE_DbExchgRateComment.EditValue = If(DD_DbCurrCode.Code = BOS.NCC, BOS.NCC + "/" + BOS.NCC, "")

        End If

        TE_DbExchgRateComment.DoValidate()

    End Sub

    ''' <summary>
    ''' Same rules as DD_DbSyntAcc_EditValueChanged, applied to the credit account and its partner
    ''' and analytic editors.
    ''' </summary>
    Private Sub DD_CrSyntAcc_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
                        Handles DD_CrSyntAcc.EditValueChanged

        If String.IsNullOrWhiteSpace(DD_CrSyntAcc.Code) Then

            DD_CrPartnerCode.IsRequired = False
            DD_CrPartnerCode.IsReadOnly = True
            DD_CrPartnerCode.Code = ""

            If Doc.ParamAnalyticsCount <> 0 Then
                DD_CrAnalytic1Code.Code = ""
                DD_CrAnalytic1Code.DoValidateWithoutRequired()
                DD_CrAnalytic1Code.IsReadOnly = True
                DD_CrAnalytic1Code.IsRequired = False
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_CrAnalytic2Code.Code = ""
                    DD_CrAnalytic2Code.DoValidateWithoutRequired()
                    DD_CrAnalytic2Code.IsReadOnly = True
                    DD_CrAnalytic2Code.IsRequired = False
                End If
            End If

        Else

            Dim AccountsRow As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(DD_CrSyntAcc.Code, True)

            If AccountsRow Is Nothing Then
                Throw New QuataVik.Core.ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_CrSyntAcc.Code))
            End If
            If Not AccountsRow.Ident Then
                DD_CrPartnerCode.Code = ""
                DD_CrPartnerCode.DoValidateWithoutRequired()
            End If
            DD_CrPartnerCode.IsReadOnly = Not AccountsRow.Ident
            DD_CrPartnerCode.IsRequired = AccountsRow.Ident
            If Doc.ParamAnalyticsCount <> 0 Then
                If Not AccountsRow.Analytic1 Then
                    DD_CrAnalytic1Code.Code = ""
                    DD_CrAnalytic1Code.DoValidateWithoutRequired()
                End If
                DD_CrAnalytic1Code.IsReadOnly = Not AccountsRow.Analytic1
                DD_CrAnalytic1Code.IsRequired = AccountsRow.Analytic1
                If Doc.ParamAnalyticsCount = 2 Then
                    If Not AccountsRow.Analytic2 Then
                        DD_CrAnalytic2Code.Code = ""
                        DD_CrAnalytic2Code.DoValidateWithoutRequired()
                    End If
                    DD_CrAnalytic2Code.IsReadOnly = Not AccountsRow.Analytic2
                    DD_CrAnalytic2Code.IsRequired = AccountsRow.Analytic2
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirrors DD_DbCurrCode_EditValueChanged for the credit side: it rebuilds the account list for
    ''' the currency, sets the captions, fetches the rate, and recomputes the general rate and
    ''' amounts.
    ''' </summary>
    Private Sub DD_CrCurrCode_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) _
                                Handles DD_CrCurrCode.EditValueChanged

        DD_CrSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, _
                                                                ChartOfAccountsPartnerIdentType.All, _
                                                                "", DD_CrCurrCode.Code, False, True)
        DD_CrSyntAcc.DoValidate()

        CrCurrCodeUnitCaption = Space(1)
        CrCurrCodeCentCaption = Space(1)
        If DD_CrCurrCode.Code = BOS.NCC Then
            CrCurrCodeUnitCaption = BusinessObjects.Resources.Resources.Dram
            CrCurrCodeCentCaption = BusinessObjects.Resources.Resources.Luma
        ElseIf Not String.IsNullOrWhiteSpace(DD_CrCurrCode.Code) Then
            If DD_CrCurrCode.DoValidate Then
                Dim CurrencyCacheRow As Core.Directories.CurrencyRow = BOS.Cache.Currencies.GetCurrencyByCode(DD_CrCurrCode.Code, True)
                If Not CurrencyCacheRow Is Nothing Then
                    With CurrencyCacheRow
                        CrCurrCodeUnitCaption = .UnitName
                        CrCurrCodeCentCaption = .CentName
                    End With
                End If
            End If
        End If

        DD_CrCurrCodeValueChanged()

        SeekNewCourse()

        SetSumCourse()

    End Sub

    ''' <summary>
    ''' Mirrors DD_DbCurrCodeValueChanged for the credit side, filling dValueCr and dCountCr and the
    ''' credit rate text.
    ''' </summary>
    Private Sub DD_CrCurrCodeValueChanged()

        If Not String.IsNullOrWhiteSpace(DD_CrCurrCode.Code) AndAlso DD_CrCurrCode.Code <> BOS.NCC Then

            If DC_Date.DoValidate() AndAlso DD_CrCurrCode.DoValidate() Then

                Try
                    BOS.CS.GetExchangeRates(DD_CrCurrCode.Code, DC_Date.EditValue.Value.AddDays(If(CEC_PrevDayRate.IsChecked.GetValueOrDefault, -1, 0)), dValueCr, dCountCr)
                Catch ex As Exception
                    dValueCr = 0
                    dCountCr = 0
                    If Not IsProcessingLoadDataToControls Then
                        Settings.ErrorHandler(ex)
                    End If
                End Try

                TE_CrExchgRateComment.EditValue = BOS.NCC + "/" + DD_CrCurrCode.Code + " = " + dValueCr.ToString + "/" + dCountCr.ToString

            Else
                dValueCr = 0
                dCountCr = 0
                TE_CrExchgRateComment.EditValue = ""
            End If

        Else

            dValueCr = 0
            dCountCr = 0
            TE_CrExchgRateComment.EditValue = If(DD_CrCurrCode.Code = BOS.NCC, BOS.NCC + "/" + BOS.NCC, "")

        End If

        TE_CrExchgRateComment.DoValidate()

    End Sub

    ''' <summary>
    ''' A nonzero debit amount is rounded to CE_RoundDegree when its currency equals BOS.NCC, then
    ''' it drives SetSumCourse. When both amounts are zero, the general rate is rebuilt from the
    ''' side rates instead, so clearing both amounts restores the rate from the rate tables.
    ''' </summary>
    Private Sub CE_DbSumma_EditValueChanged(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) _
                            Handles CE_DbSumma.EditValueChanged

        If CDec(CE_DbSumma.EditValue) <> 0 Then

            If DD_DbCurrCode.Code = BOS.NCC Then
                ' Setting EditValue here can run this handler again with the rounded value, which
                ' is then already rounded.
                CE_DbSumma.EditValue = CDec(CE_DbSumma.EditValue).RoundAs(CInt(CE_RoundDegree.EditValue))
                CE_DbSumma.DoValidate()
            End If

            SetSumCourse()

        ElseIf CDec(CE_CrSumma.EditValue) = 0 Then
            SeekNewCourse()
        End If

        ' The amount text is refreshed on every change and is empty when the editor fails
        ' validation.
        DbSummaValueSpellInfo.Message = If(CE_DbSumma.DoValidate, CDec(CE_DbSumma.EditValue).STOC(DbCurrCodeUnitCaption, DbCurrCodeCentCaption, True, False), "")

    End Sub

    ''' <summary>
    ''' Credit counterpart of CE_DbSumma_EditValueChanged, with the same rounding, SetSumCourse and
    ''' zero-reset rules.
    ''' </summary>
    Private Sub CE_CrSumma_EditValueChanged(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) _
                            Handles CE_CrSumma.EditValueChanged

        If CDec(CE_CrSumma.EditValue) <> 0 Then

            If DD_CrCurrCode.Code = BOS.NCC Then
                CE_CrSumma.EditValue = CDec(CE_CrSumma.EditValue).RoundAs(CInt(CE_RoundDegree.EditValue))
                CE_CrSumma.DoValidate()
            End If

            SetSumCourse()
        ElseIf CDec(CE_DbSumma.EditValue) = 0 Then
            SeekNewCourse()
        End If

        CrSummaValueSpellInfo.Message = If(CE_CrSumma.DoValidate, CDec(CE_CrSumma.EditValue).STOC(CrCurrCodeUnitCaption, CrCurrCodeCentCaption, True, False), "")

    End Sub

    ''' <summary>
    ''' Applies a new rounding degree at once to whichever amounts are in BOS.NCC. Amounts in other
    ''' currencies are left unchanged.
    ''' </summary>
    Private Sub CE_RoundDegree_EditValueChanged(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) _
                            Handles CE_RoundDegree.EditValueChanged

        If DD_DbCurrCode.Code = BOS.NCC Then
            CE_DbSumma.EditValue = CDec(CE_DbSumma.EditValue).RoundAs(CInt(CE_RoundDegree.EditValue))
            CE_DbSumma.DoValidate()
        End If

        If DD_CrCurrCode.Code = BOS.NCC Then
            CE_CrSumma.EditValue = CDec(CE_CrSumma.EditValue).RoundAs(CInt(CE_RoundDegree.EditValue))
            CE_CrSumma.DoValidate()
        End If

    End Sub

    ''' <summary>
    ''' The previous-day flag changes the rate date, so it triggers the same full refresh as a date
    ''' change.
    ''' </summary>
    Private Sub CEC_PrevDayRate_EditValueChanged(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) _
                            Handles CEC_PrevDayRate.EditValueChanged

        DC_DateValueChanged()

    End Sub

    ''' <summary>
    ''' Builds the rate text in the same form as the currency handlers. The result is assigned to
    ''' the function name, so it returns "NCC/NCC" for BOS.NCC and "NCC/code = value/count"
    ''' otherwise.
    ''' </summary>
    Private Function ShapeRateStr(CurrCode As String, dCurrValue As Decimal, dCurrCount As Decimal) As String

        If CurrCode = BOS.NCC Then
            ShapeRateStr = BOS.NCC + "/" + BOS.NCC
        Else
            ShapeRateStr = BOS.NCC + "/" + CurrCode + " = " + dCurrValue.ToString + "/" + dCurrCount.ToString
        End If

    End Function                                               'Функция формирования строки курса

    ''' <summary>
    ''' Used on load. When no general rate has been derived yet (dCountGen is 0), it derives one
    ''' from the side rates. If a positive rate is then available, it replaces the value with the
    ''' rate implied by the two stored amounts. Example: with strCourse starting with the credit
    ''' code, debit 10, credit 800 and dCountGen 1, dValueGen = 800 * 1 / 10 = 80.
    ''' </summary>
    Private Sub CalcCrossCourse()


        If dCountGen = 0 Then
            strCourse = CBCrossCourse()
            TE_GenExchgRateComment.EditValue = strCourse + " = " + dValueGen.RoundAs(4).ToString + "/" + dCountGen.ToString
            TE_GenExchgRateComment.DoValidate()
        End If

        If dValueGen > 0 AndAlso dCountGen > 0 Then

            ' The currency named first in strCourse decides which amount is the numerator. The
            ' zero checks avoid dividing by an empty amount.
            If Strings.Left(strCourse, 3) = DD_DbCurrCode.Code Then
                If CDec(CE_CrSumma.EditValue) <> 0 Then
                    dValueGen = CDec(CE_DbSumma.EditValue) * dCountGen / CDec(CE_CrSumma.EditValue)
                End If
            Else
                If CDec(CE_DbSumma.EditValue) <> 0 Then
                    dValueGen = CDec(CE_CrSumma.EditValue) * dCountGen / CDec(CE_DbSumma.EditValue)
                End If
            End If

            ' Only the numbers are rewritten. The first seven characters of the current text, the
            ' currency pair, are kept.
            If Not String.IsNullOrWhiteSpace(CType(TE_GenExchgRateComment.EditValue, String)) Then
                TE_GenExchgRateComment.EditValue = Strings.Left(TE_GenExchgRateComment.Text, 7) + " = " + dValueGen.RoundAs(4).ToString + "/" + dCountGen.ToString
                TE_GenExchgRateComment.DoValidate()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Keeps the amounts and the general rate consistent. When the rate is positive, a zero amount
    ''' is filled from the other amount, or, when both are nonzero, the rate is recomputed from
    ''' them. Example: side rates 400/1 (debit) and 5/1 (credit) give strCourse "CR/DB" and a rate
    ''' of 80/1, so a debit amount of 10 gives a credit amount of 10 * 80 / 1 = 800.
    ''' </summary>
    Private Sub SetSumCourse()
        If IsReadOnly Then Exit Sub
        ' With no rate yet and both amounts entered, the pair and count are derived first. The
        ' amount branch below still needs a positive dValueGen to run.
        If dValueGen = 0 AndAlso CDec(CE_DbSumma.EditValue) <> 0 AndAlso CDec(CE_CrSumma.EditValue) <> 0 Then
            strCourse = CBCrossCourse()
            TE_GenExchgRateComment.EditValue = strCourse + " = " + dValueGen.RoundAs(4).ToString + "/" + dCountGen.ToString
            TE_GenExchgRateComment.DoValidate()
        End If

        If dValueGen > 0 AndAlso dCountGen > 0 Then

            If CDec(CE_CrSumma.EditValue) = 0 Then
                ' Division runs by dValueGen or dCountGen only inside this block, where both are
                ' known to be positive. A derived amount is rounded to 2 decimals.
                If Strings.Left(strCourse, 3) = DD_DbCurrCode.Code Then
                    CE_CrSumma.EditValue = (CDec(CE_DbSumma.EditValue) * dCountGen / dValueGen).RoundAs(2)
                Else
                    CE_CrSumma.EditValue = (CDec(CE_DbSumma.EditValue) * dValueGen / dCountGen).RoundAs(2)
                End If
                CE_CrSumma.DoValidate()
            ElseIf CDec(CE_DbSumma.EditValue) = 0 Then
                If Strings.Left(strCourse, 3) = DD_CrCurrCode.Code Then
                    CE_DbSumma.EditValue = (CDec(CE_CrSumma.EditValue) * dCountGen / dValueGen).RoundAs(2)
                Else
                    CE_DbSumma.EditValue = (CDec(CE_CrSumma.EditValue) * dValueGen / dCountGen).RoundAs(2)
                End If
                CE_DbSumma.DoValidate()
            Else
                ' With both amounts present, the amounts win and the rate becomes their ratio,
                ' scaled by dCountGen.
                If Strings.Left(strCourse, 3) = DD_DbCurrCode.Code Then
                    dValueGen = CDec(CE_DbSumma.EditValue) * dCountGen / CDec(CE_CrSumma.EditValue)
                Else
                    dValueGen = CDec(CE_CrSumma.EditValue) * dCountGen / CDec(CE_DbSumma.EditValue)
                End If

                If Not String.IsNullOrWhiteSpace(CType(TE_GenExchgRateComment.EditValue, String)) Then
                    TE_GenExchgRateComment.EditValue = Strings.Left(TE_GenExchgRateComment.Text, 7) + " = " + dValueGen.RoundAs(4).ToString + "/" + dCountGen.ToString
                    TE_GenExchgRateComment.DoValidate()
                End If
            End If

            ' Amounts in BOS.NCC are rounded to 2 decimals here regardless of CE_RoundDegree.
            ' Their own change handlers apply CE_RoundDegree when they run.
            If DD_DbCurrCode.Code = BOS.NCC Then
                CE_DbSumma.EditValue = CDec(CE_DbSumma.EditValue).RoundAs(2)
                CE_DbSumma.DoValidate()
            End If

            If DD_CrCurrCode.Code = BOS.NCC Then
                CE_CrSumma.EditValue = CDec(CE_CrSumma.EditValue).RoundAs(2)
                CE_CrSumma.DoValidate()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the general rate from the side rates when both currency codes are present and
    ''' valid. Otherwise it resets the rate, the pair and the text, so later SetSumCourse calls fill
    ''' no amounts.
    ''' </summary>
    Private Sub SeekNewCourse()

        If Not String.IsNullOrWhiteSpace(DD_DbCurrCode.Code) AndAlso DD_DbCurrCode.DoValidate() AndAlso _
           Not String.IsNullOrWhiteSpace(DD_CrCurrCode.Code) AndAlso DD_CrCurrCode.DoValidate() Then

            '-----подсчитываем общий курс
            strCourse = CBCrossCourse()

            TE_GenExchgRateComment.EditValue = strCourse + " = " + dValueGen.RoundAs(4).ToString + "/" + dCountGen.ToString

        Else
            dValueGen = 0
            dCountGen = 0
            strCourse = ""
            TE_GenExchgRateComment.EditValue = ""
        End If

        TE_GenExchgRateComment.DoValidate()

    End Sub

    ''' <summary>
    ''' When one side's currency equals BOS.NCC, the general rate is the other side's rate. When
    ''' neither does, the rate is the ratio of the two side rates, expressed against the currency
    ''' whose value/count is smaller. Example: debit 400/1 and credit 50/10 give 400 &gt;= 5, so
    ''' dValueGen = 400 * 10 / 50 = 80 and dCountGen = 1 with text "CR/DB". If either count is 0,
    ''' the result is empty and dValueGen/dCountGen keep their previous values.
    ''' </summary>
    Private Function CBCrossCourse() As String        'Процедура определения общего курса

        If DD_DbCurrCode.Code = BOS.NCC Then
            dValueGen = dValueCr
            dCountGen = dCountCr
            CBCrossCourse = BOS.NCC + "/" + DD_CrCurrCode.Code
        ElseIf DD_CrCurrCode.Code = BOS.NCC Then
            dValueGen = dValueDb
            dCountGen = dCountDb
            CBCrossCourse = BOS.NCC + "/" + DD_DbCurrCode.Code
        ElseIf dCountDb = 0 OrElse dCountCr = 0 Then
            CBCrossCourse = ""
        ElseIf dValueDb / dCountDb >= dValueCr / dCountCr Then
            dValueGen = dValueDb * dCountCr / dValueCr
            dCountGen = dCountDb
            CBCrossCourse = DD_CrCurrCode.Code + "/" + DD_DbCurrCode.Code
        Else
            dValueGen = dValueCr * dCountDb / dValueDb
            dCountGen = dCountCr
            CBCrossCourse = DD_DbCurrCode.Code + "/" + DD_CrCurrCode.Code
        End If

    End Function

#Region "ChangeDocNumber"

    ''' <summary>
    ''' The magic button replaces the typed number with the suggested one and selects it so that
    ''' typing overwrites it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick

        SetNextDocumentNumber()

        BE_DocNum.SelectAll()

    End Sub

    ''' <summary>
    ''' Takes the next number from BOS.Params.ConversNumber. AfterStore advances that parameter only
    ''' when the stored number equals it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = BOS.Params.ConversNumber
    End Sub

#End Region

#Region "RibbonItems"

    Private WithEvents BarButtonJumpTo As Bars.BarButtonItem

    ''' <summary>
    ''' The button object is always created, even when the user may not open the documents journal,
    ''' so code that toggles IsEnabled works either way. With that permission, it is also added to
    ''' the actions group and to the ribbon toolbar.
    ''' </summary>
    Private Sub AddItemsToRibbon()

        BarButtonJumpTo = New Bars.BarButtonItem

        If Not BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then Return

        AddRibbonPageGroupActions()

        With BarButtonJumpTo
            .Content = Core.Resources.JumpTo
            .Glyph = Settings.GetImage("doc_JumpTo_16.png")
            .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            RibbonPageGroupActions.ItemLinks.Add(.CreateLink)
            Ribbon.ToolbarItemLinks.Add(.CreateLink)
        End With

    End Sub

    ''' <summary>
    ''' Opens the documents journal for this document's ISN, using its date as both ends of the date
    ''' range.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        JumpToDocInJournal(Doc.ISN, DocumentType.CurrencyConversionDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

    ''' <summary>
    ''' Copies the editors back into the document before storing. The side rates come from the
    ''' shared fields rather than from the rate texts. Analytic fields are written only when their
    ''' editors exist.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)

        With Doc

            .DocNum = BE_DocNum.Text
            ' An empty date is stored as Nothing rather than read from a null editor value.
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Nothing
            End If

            .DbSyntAcc = DD_DbSyntAcc.Code
            .DbCurrCode = DD_DbCurrCode.Code
            .DbPartnerCode = DD_DbPartnerCode.Code
            .DbSumm = CDec(CE_DbSumma.EditValue)
            .DbCurrRateValue = dValueDb
            .DbCurrRateCount = dCountDb

            .CrSyntAcc = DD_CrSyntAcc.Code
            .CrCurrCode = DD_CrCurrCode.Code
            .CrPartnerCode = DD_CrPartnerCode.Code
            .CrSumm = CDec(CE_CrSumma.EditValue)
            .CrCurrRateValue = dValueCr
            .CrCurrRateCount = dCountCr

            .Comment = CB_Comment.Text

            .TransitSyntAcc = DD_TransitSyntAcc.Code
            .IncSyntAcc = DD_IncSyntAcc.Code
            .ExpSyntAcc = DD_ExpSyntAcc.Code


            If Doc.ParamAnalyticsCount <> 0 Then

                .DbAnalytic1Code = DD_DbAnalytic1Code.Code
                .CrAnalytic1Code = DD_CrAnalytic1Code.Code

                .TransitPartnerCode = DD_TransitPartnerCode.Code
                .TransitAnalytic1Code = DD_TransitAnalytic1Code.Code

                .IncPartnerCode = DD_IncPartnerCode.Code
                .IncAnalytic1Code = DD_IncAnalytic1Code.Code

                .ExpPartnerCode = DD_ExpPartnerCode.Code
                .ExpAnalytic1Code = DD_ExpAnalytic1Code.Code

                If Doc.ParamAnalyticsCount = 2 Then
                    .DbAnalytic2Code = DD_DbAnalytic2Code.Code
                    .CrAnalytic2Code = DD_CrAnalytic2Code.Code

                    .TransitAnalytic2Code = DD_TransitAnalytic2Code.Code

                    .IncAnalytic2Code = DD_IncAnalytic2Code.Code

                    .ExpAnalytic2Code = DD_ExpAnalytic2Code.Code
                End If
            End If

            .RoundDegree = CE_RoundDegree.Value
            .PrevDayRate = CEC_PrevDayRate.IsChecked.Value

            ' Manually edited entries replace the document's entry list row by row. Otherwise the
            ' store request is asked to regenerate the entries from the document.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each Entry As EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(Entry)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With

    End Sub

    ''' <summary>
    ''' After a store, the suggested number advances only if the stored number, trimmed, equals it,
    ''' so a hand-typed number leaves the sequence alone. The open data view panel, if found, is
    ''' refreshed for the document's ISN or for each import transaction ID, and the journal button
    ''' becomes usable.
    ''' </summary>
    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)

        With Doc

            If Not String.IsNullOrWhiteSpace(.DocNum) AndAlso BOS.Params.ConversNumber.Trim = .DocNum.Trim Then
                BOS.Params.ConversNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If
            WriteInHistory()

            Dim dvp As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If dvp IsNot Nothing Then
                If ImpTransIDUpdateList Is Nothing Then
                    dvp.Update(.ISN, True)
                Else
                    For Each ImpTransID In ImpTransIDUpdateList
                        dvp.Update(ImpTransID, True)
                    Next
                End If
            End If
        End With
        BarButtonJumpTo.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Forwards the entry grid's row message to the window status bar.
    ''' </summary>
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Refreshes rates from the current date first, so that regenerated entries use up-to-date
    ''' rates. The grid is reloaded only when regeneration reports success.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        DC_DateValueChanged()
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        ' Unlike LoadDataToControls, this hands the grid the list from GetStoredEntriesList
        ' directly, without cloning each row.
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps a document field name to its editor. Analytic editors are returned as they are, Nothing
    ''' when analytics are off, and names not listed also give Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Windows.Controls.Control

        Select Case name
            Case "Date"
                Return DC_Date
            Case "DocNum"
                Return BE_DocNum
            Case "DbSyntAcc"
                Return DD_DbSyntAcc
            Case "DbCurrCode"
                Return DD_DbCurrCode
            Case "DbPartnerCode"
                Return DD_DbPartnerCode
            Case "DbSumma"
                Return CE_DbSumma
            Case "CrSyntAcc"
                Return DD_CrSyntAcc
            Case "CrCurrCode"
                Return DD_CrCurrCode
            Case "CrPartnerCode"
                Return DD_CrPartnerCode
            Case "CrSumma"
                Return CE_CrSumma
            Case "Comment"
                Return CB_Comment
            Case "TransitSyntAcc"
                Return DD_TransitSyntAcc
            Case "IncSyntAcc"
                Return DD_IncSyntAcc
            Case "ExpSyntAcc"
                Return DD_ExpSyntAcc
            Case "RoundDegree"
                Return CE_RoundDegree
            Case "PrevDayRate"
                Return CEC_PrevDayRate
            Case "DbAnalytic1Code"
                Return DD_DbAnalytic1Code
            Case "DbAnalytic2Code"
                Return DD_DbAnalytic2Code
            Case "CrAnalytic1Code"
                Return DD_CrAnalytic1Code
            Case "CrAnalytic2Code"
                Return DD_CrAnalytic2Code
            Case "EntriesEngine", "Entries"
                Return GLE_Entries
            Case Else
                Return Nothing

        End Select

    End Function

    Protected Overrides Sub onPrintPreview(ByVal template As Core.Directories.PrintTemplate, ByVal mode As Core.UI.PrintMode)
        ' For an unstored or draft document, both partner IDs are set to -1 on the document before
        ' the preview is built.
        If (Not Doc.StoredInDb) OrElse Doc.IsDraft Then
            Doc.PartnerID = -1
            Doc.CrPartnerID = -1
        End If

        modDocumentWindow.PrintPreview(CType(Doc, Document), template, mode)
    End Sub

    ''' <summary>
    ''' Printing is allowed for existing documents and also for new unsaved ones.
    ''' </summary>
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)
        ' Print templates come from the template cache keyed "D", filtered by this document type
        ' with an empty second argument.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.CurrencyConversionDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.CurrencyConversionDoc, "")

    End Function

    ''' <summary>
    ''' When set, AfterStore refreshes these IDs in the data view panel instead of the document's
    ''' ISN, and "new after save" is disabled.
    ''' </summary>
    Public Property ImpTransIDUpdateList() As List(Of Object)

    ''' <summary>
    ''' Default True, so OnNew fills the date with the hosting environment's current date. When
    ''' False, the date loaded from the new document is kept.
    ''' </summary>
    Public Property IsSetCurrentDateWhenNewCreating As Boolean = True

End Class
