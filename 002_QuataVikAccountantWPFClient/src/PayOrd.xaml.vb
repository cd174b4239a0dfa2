' Builds and drives the window that creates, edits and views a payment order, and moves values
' between its controls and Doc. ConstructUI lays out the date and number row, the payer and debit
' block, the receiver and credit block, the amounts, the payment aim, the optional analytics and
' the entries grid. OnNew, OnEdit and OnView fill the controls through LoadDataToControls, which
' raises IsProcessingLoadDataToControls so that the change handlers it sets off do not report
' exchange-rate errors. Change handlers form chains: a payer account sets the bank caption,
' currency and account-based next number, and a currency or amount change recomputes the national
' amount, the amount in words and DocParams for the entries grid. On save, BeforeStore checks the
' receiver account, FillDocument copies the controls back into Doc, and AfterStore advances the
' number counter and refreshes the data view panel.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.LayoutControl

Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories

Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine

''' <summary>
''' The generic base is closed over PayOrd, so Doc is a PayOrd here; OnNewAfterSave replaces it with
''' a new PayOrd(BOS).
''' </summary>
Public Class PayOrdWindow
    Inherits POEntriesDocumentWindow(Of PayOrd)

#Region "##Ctrls"

    ''' <summary>
    ''' Declared WithEvents so that its magic button can put the next document number into the
    ''' field.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    ''' <summary>
    ''' Not WithEvents; DC_Date_EditValueChanged copies each valid, non-empty document date into it.
    ''' </summary>
    Private DC_TransDate As DateEditControl
    Private DD_CorrSyntAcc As DropDownControl
    Private TE_PayerName As TextEditExt
    Private TE_PayerTaxCode As TextEditExt
    Private TE_PayerBankCaption As TextEditExt
    ''' <summary>
    ''' Each change of this account resets the bank caption, the currency and the account-based next
    ''' number.
    ''' </summary>
    Private WithEvents DD_PayerSettlAcc As DropDownControl
    Private WithEvents DD_CurrCode As DropDownControl

    ''' <summary>
    ''' Amount in the document currency; each change recomputes CE_SummaNCC and sets
    ''' DocParams.ParamSumCUR.
    ''' </summary>
    Private WithEvents CE_Summa As PopupCalcEditExt
    ''' <summary>
    ''' Amount in national currency. It is computed from the exchange rate for foreign currencies
    ''' and is a locked copy of CE_Summa otherwise.
    ''' </summary>
    Private WithEvents CE_SummaNCC As PopupCalcEditExt

    ''' <summary>
    ''' These show the amounts spelled out in words via STOC, with captions that depend on the
    ''' currency.
    ''' </summary>
    Private SummaValueSpellInfo As InfoMessageControl
    Private SummaNCCValueSpellInfo As InfoMessageControl

    Private WithEvents DD_PartnerCode As DropDownControl
    Private TE_ReceiverName As TextEditExt
    Private TE_ReceiverTaxCode As TextEditExt
    Private TE_ReceiverBankCaption As TextEditExt
    ''' <summary>
    ''' Its data view switches between the shared company account list and the selected partner's
    ''' accounts.
    ''' </summary>
    Private WithEvents DD_ReceiverSettlAcc As DropDownControl
    Private CB_PaymentAim As ComboBoxEditExt

    ''' <summary>
    ''' Created only when Doc.ParamAnalyticsCount is non-zero and Nothing otherwise, so every use
    ''' tests the same count first.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl

    Private WithEvents GLE_Entries As EntriesControl

#End Region

#Region "##Declares"

    ''' <summary>
    ''' Pattern parameters handed to GLE_Entries; the date, currency, amount, rate and analytics
    ''' handlers keep them current.
    ''' </summary>
    Private DocParams As PatternParams

    ''' <summary>
    ''' One instance is shared by both account dropdowns, and the receiver dropdown goes back to it
    ''' when the partner is cleared.
    ''' </summary>
    Private mAccountInBanksDataView As AccountInBanksDataView

    ''' <summary>
    ''' Unit and cent captions used to spell out CE_Summa. They stay a single space when the
    ''' currency is unknown or invalid.
    ''' </summary>
    Private CurrCodeUnitCaption As String = Space(1)
    Private CurrCodeCentCaption As String = Space(1)
    ''' <summary>
    ''' Next number stored on the payer's bank account record. Empty means SetNextDocumentNumber
    ''' falls back to BOS.Params.PayOrdNumber.
    ''' </summary>
    Private DocNextNumberBySettlementAccount As String = ""
    ''' <summary>
    ''' SyntAcc of the payer's bank account record; it is cleared on every payer account change
    ''' before the lookup.
    ''' </summary>
    Private PayerSyntAccForPattern As String = ""
    ''' <summary>
    ''' Currency of the receiver account when that account is found in the company's own bank
    ''' accounts, and empty for partner accounts. BeforeStore compares it with the document
    ''' currency.
    ''' </summary>
    Private CurrCodeOfCreditSettlAcc As String = ""
    ''' <summary>
    ''' Raised while values are put into controls by code, so that ChangeSummaNCC does not report
    ''' exchange-rate failures.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False

#End Region

#Region "##Properties"

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return Core.Resources.PaymentOrder
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Documents_PaymentOrder"
        End Get
    End Property

    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' When set, AllowNewAfterSave returns False and AfterStore refreshes these IDs in the data
    ''' view panel instead of Doc.ISN.
    ''' </summary>
    Dim _ImpTransIDUpdateList As List(Of Object)
    Public Property ImpTransIDUpdateList As List(Of Object)
        Get
            Return _ImpTransIDUpdateList
        End Get
        Set(value As List(Of Object))
            _ImpTransIDUpdateList = value
        End Set
    End Property

    ''' <summary>
    ''' OnNew puts the default payer account into the field only while this is True and the field is
    ''' empty.
    ''' </summary>
    Dim _AssignDefaultSettlAccount As Boolean = True
    Public Property AssignDefaultSettlAccount As Boolean
        Get
            Return _AssignDefaultSettlAccount
        End Get
        Set(value As Boolean)
            _AssignDefaultSettlAccount = value
        End Set
    End Property

#End Region

#Region "##UI"


    ''' <summary>
    ''' Order matters: ribbon items first, then the layout groups top to bottom, then DocParams, the
    ''' masks, the sizes and the restored settings.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        ' BarButtonJumpTo is created inside AddItemsToRibbon, so this call must come before the
        ' IsEnabled assignment below.
        AddItemsToRibbon()

        ' A document not yet stored has no journal entry to jump to; AfterStore enables the button
        ' after a save.
        If Not Doc.StoredInDb Then
            BarButtonJumpTo.IsEnabled = False
        End If

        Dim LG_Date As LayoutGroup = AddLayoutGroup()

        DC_Date = AddDateControl(LG_Date, Core.Resources.DateWord)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        ' The maximum length is CommonConst.gLenDocNum, the same length AfterStore passes to
        ' NextDocNum.
        BE_DocNum = AddButtonEditControl(LG_Date, Core.Resources.DocNumber, , CommonConst.gLenDocNum, 1)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        DC_TransDate = AddDateControl(LG_Date, BusinessObjects.Resources.Resources.TransDate, False, , HorizontalAlignment.Right)

        Dim LG_Main As LayoutGroup = AddLayoutGroup()
        LG_Main.VerticalAlignment = VerticalAlignment.Top

        Dim LG_Payer As LayoutGroup = AddLayoutGroup(LG_Main, , Orientation.Vertical, Core.Resources.PayerBut)
        LG_Payer.HorizontalAlignment = HorizontalAlignment.Stretch
        LG_Payer.VerticalAlignment = VerticalAlignment.Stretch
        Dim LG_Debet As LayoutGroup = AddLayoutGroup(LG_Main, , Orientation.Vertical, Core.Resources.Debit)
        LG_Debet.HorizontalAlignment = HorizontalAlignment.Stretch
        LG_Debet.VerticalAlignment = VerticalAlignment.Stretch

        TE_PayerName = AddStringControl(LG_Payer, Core.Resources.Name, True, 255)
        TE_PayerTaxCode = AddStringControl(LG_Payer, Core.Resources.OptionsTaxCode, False, 20)

        ' Built with empty arguments and used as the initial list for both the payer and the
        ' receiver account dropdowns.
        mAccountInBanksDataView = New AccountInBanksDataView("", "")

        DD_PayerSettlAcc = AddDropDownControl(LG_Debet, BusinessObjects.Resources.Resources.AccountN, True, mAccountInBanksDataView)
        DD_PayerSettlAcc.ShowComment = False
        ' Value checking is off on both account dropdowns; BeforeStore tests the receiver account
        ' itself with IsNumeric and IBAN.Check.
        DD_PayerSettlAcc.CheckValue = False

        TE_PayerBankCaption = AddStringControl(LG_Debet, Core.Resources.Bank, False, 50)
        TE_PayerBankCaption.IsReadOnly = True

        DD_CurrCode = AddDropDownControl(LG_Debet, Core.Resources.Curr, , New CurrencyDataView(True, False))
        ' In the Armenian localization the currency is read-only because the payer account handler
        ' takes it from the account record; elsewhere it must be chosen.
        If SettingsHelper.Localization = Localizations.Armenia Then
            DD_CurrCode.IsReadOnly = True
        Else
            DD_CurrCode.IsRequired = True
        End If

        Dim LG_Contractors As LayoutGroup = AddLayoutGroup()
        LG_Contractors.VerticalAlignment = VerticalAlignment.Top
        Dim LG_Receiver As LayoutGroup = AddLayoutGroup(LG_Contractors, , Orientation.Vertical, Core.Resources.RecTO)
        LG_Receiver.HorizontalAlignment = HorizontalAlignment.Stretch
        LG_Receiver.VerticalAlignment = VerticalAlignment.Stretch
        Dim LG_Credit As LayoutGroup = AddLayoutGroup(LG_Contractors, , Orientation.Vertical, Core.Resources.Credit)
        LG_Credit.HorizontalAlignment = HorizontalAlignment.Stretch
        LG_Credit.VerticalAlignment = VerticalAlignment.Stretch

        ' Choosing a partner fills the receiver name, tax code, payment aim and account list
        ' through DD_PartnerCodeEditValueChanged.
        DD_PartnerCode = AddDropDownControl(LG_Receiver, Core.Resources.Partner, , New Directories.PartnersDataView(ShowPartnersModeType.CodeSettlAccCaptionAim), True)
        DD_PartnerCode.ShowComment = False

        TE_ReceiverName = AddStringControl(LG_Receiver, Core.Resources.Name, True, 255)
        TE_ReceiverTaxCode = AddStringControl(LG_Receiver, Core.Resources.OptionsTaxCode, False, 20)

        DD_ReceiverSettlAcc = AddDropDownControl(LG_Credit, BusinessObjects.Resources.Resources.AccountN, True, mAccountInBanksDataView)
        DD_ReceiverSettlAcc.ShowComment = False
        DD_ReceiverSettlAcc.CheckValue = False

        TE_ReceiverBankCaption = AddStringControl(LG_Credit, Core.Resources.Bank, False, 50)
        TE_ReceiverBankCaption.IsReadOnly = True

        ' Correspondent account list of leaf accounts; the payer-account and currency handlers
        ' rebuild it filtered by currency for Armenia and Georgia.
        DD_CorrSyntAcc = AddDropDownControl(LG_Credit, Core.Resources.CorrAcc, , New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, , , , True))

        Dim LG_Summa As LayoutGroup = AddLayoutGroup(, , , Core.Resources.Summa)
        LG_Summa.HorizontalAlignment = HorizontalAlignment.Stretch

        ' Both amount editors allow 16 digits with 2 decimals, matching the RoundAs(2) in
        ' ChangeSummaNCC.
        CE_Summa = AddNumericControl(LG_Summa, BusinessObjects.Resources.Resources.WithCurr, True, 16, 2)
        SummaValueSpellInfo = AddInfoMessageControl(LG_Summa, "", "copy_16.png")
        SummaValueSpellInfo.MessageTitle = Core.Resources.SummaInWords

        CE_SummaNCC = AddNumericControl(LG_Summa, BusinessObjects.Resources.Resources.NCOnly, True, 16, 2)
        SummaNCCValueSpellInfo = AddInfoMessageControl(LG_Summa, "", "copy_16.png")
        SummaNCCValueSpellInfo.MessageTitle = Core.Resources.SummaInWords


        Dim LG_Additional As LayoutGroup = AddLayoutGroup(, , Orientation.Vertical)
        LG_Additional.HorizontalAlignment = HorizontalAlignment.Stretch

        ' The combo offers the captions cached under "STDCOMM" as suggestions and holds up to 255
        ' characters.
        CB_PaymentAim = AddComboBoxControl(LG_Additional, Core.Resources.PaymentAim, 255, True, (From row In BOS.Cache.CodeCaptionCache("STDCOMM").GetList() Select row.Caption))

        ' A count of 1 adds only the first analytic group; a count of 2 adds both.
        If Doc.ParamAnalyticsCount <> 0 Then 'Analytics
            DD_AnalyticGroup1 = AddDropDownControl(LG_Additional, BusinessObjects.Resources.Resources.AnalyticGroup1, , New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.Leaf, True))
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(LG_Additional, BusinessObjects.Resources.Resources.AnalyticGroup2, , New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.Leaf, True))
            End If
        End If

        Dim LG_GLE As LayoutGroup = AddLayoutGroup(, , Orientation.Vertical, BusinessObjects.Resources.Resources.Transactions)
        LG_GLE.HorizontalAlignment = HorizontalAlignment.Stretch
        GLE_Entries = AddEntriesControl(LG_GLE, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

        ' DocParams starts with the current date and the national currency until the handlers
        ' replace them.
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, BOS.NCC)
        GLE_Entries.DocParams = DocParams


        If SettingsHelper.Localization = Localizations.Armenia Then

            ' In the Armenian localization the account codes accept 1 up to ValueMemberLength
            ' digits; a length of 16 gives the mask \d{1,16}.
            With DD_PayerSettlAcc.InnerCodeEdit
                .MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                .Mask = "\d{1," & DD_PayerSettlAcc.DataView.ValueMemberLength.ToString & "}"
                .MaskShowPlaceHolders = False
            End With

            With DD_ReceiverSettlAcc.InnerCodeEdit
                .MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                .Mask = "\d{1," & DD_ReceiverSettlAcc.DataView.ValueMemberLength.ToString & "}"
                .MaskShowPlaceHolders = False
            End With

        End If

        MinWidth = SizeCalculator.Width(890)
        MinHeight = SizeCalculator.Height(250)

        ' RegistryKey is assigned before RestoreSettings, which receives 890 by 480 as its sizes.
        RegistryKey = DocumentType.PayOrdDoc.ToString

        RestoreSettings(890, 480)
    End Sub

#End Region

#Region "##Form events"

    ''' <summary>
    ''' The base first prepares Doc, LoadDataToControls shows whatever it holds, and then the
    ''' defaults below replace empty or date fields.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        ' The grid gets an empty bound list before LoadDataToControls replaces it with the list
        ' built from the stored rows.
        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)

        LoadDataToControls()

        ' A new document always gets the current date, even if Doc was prefilled with another
        ' date.
        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        If DC_TransDate.EditValue Is Nothing Then
            DC_TransDate.EditValue = DC_Date.EditValue
        End If

        ' An empty payer name means the company fills the payer fields; the tax code joins two
        ' strings, so "01" and "2345" give "012345".
        If String.IsNullOrWhiteSpace(TE_PayerName.EditValue) Then
            TE_PayerName.EditValue = BOS.CoreParams.CompanyName
            TE_PayerTaxCode.EditValue = BOS.Params.TaxAreaCode + BOS.Params.TaxCode
        Else
            ' For a prefilled payer, a missing transaction date or one equal to the document date
            ' follows the new current date; a different one is kept.
            If Doc.TransDate Is Nothing OrElse Doc.DocDate = Doc.TransDate Then
                DC_TransDate.EditValue = DC_Date.EditValue
            Else
                DC_TransDate.EditValue = Doc.TransDate
            End If
        End If

        ' The flag is raised around this assignment because the payer handler chain reaches
        ' ChangeSummaNCC, whose rate errors should not be reported here.
        If AssignDefaultSettlAccount AndAlso String.IsNullOrWhiteSpace(DD_PayerSettlAcc.Code) Then
            IsProcessingLoadDataToControls = True
            DD_PayerSettlAcc.Code = modDocumentWindow.GetDefaultSettlementAccount()
            IsProcessingLoadDataToControls = False

        End If

        ' Called after the payer account is set, so an account-based NextNum takes precedence over
        ' the global counter.
        SetNextDocumentNumber()

    End Sub

    ''' <summary>
    ''' Forms opened with an update list do not go on to a new document after saving.
    ''' </summary>
    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return (ImpTransIDUpdateList Is Nothing)
    End Function

    ''' <summary>
    ''' A new PayOrd replaces Doc. The number is recomputed, the amounts are zeroed and the entries
    ''' and pattern cleared. Jump is disabled because the new document is not stored.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New PayOrd(BOS)

        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()

        CE_Summa.EditValue = 0D
        CE_SummaNCC.EditValue = 0D

        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        GLE_Entries.cmbPatterns.Code = ""

        BarButtonJumpTo.IsEnabled = False

    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()

        LoadDataToControls()

        ' In edit mode the cursor starts in the document number field.
        SetFocusOnActivation = BE_DocNum

        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Every input is locked after loading. The currency is locked here only for Georgia, because
    ''' ConstructUI already locks it for Armenia.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()

        LoadDataToControls()

        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DC_TransDate.IsReadOnly = True
        DD_CorrSyntAcc.IsReadOnly = True
        TE_PayerName.IsReadOnly = True
        TE_PayerTaxCode.IsReadOnly = True
        DD_PayerSettlAcc.IsReadOnly = True
        If SettingsHelper.Localization = Localizations.Georgia Then
            DD_CurrCode.IsReadOnly = True
        End If
        CE_Summa.IsReadOnly = True
        CE_SummaNCC.IsReadOnly = True
        DD_PartnerCode.IsReadOnly = True
        DD_ReceiverSettlAcc.IsReadOnly = True
        TE_ReceiverName.IsReadOnly = True
        TE_ReceiverTaxCode.IsReadOnly = True
        CB_PaymentAim.IsReadOnly = True
        ' This is the same ParamAnalyticsCount guard as in ConstructUI, because the analytic
        ' dropdowns may be Nothing.
        If Doc.ParamAnalyticsCount <> 0 Then 'Analytics
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If

        GLE_Entries.IsReadOnly = True

    End Sub

#End Region

#Region "Load Data to Controls"
    ''' <summary>
    ''' The assignment order matters because each change fires handlers. The payer account comes
    ''' before the currency, so the stored currency overwrites what ChangeCurrCode chose. CE_Summa
    ''' triggers ChangeSummaNCC before the stored SummNCC overwrites it. The partner and receiver
    ''' account come before the receiver fields and CorrSyntAcc, so stored values win.
    ''' </summary>
    Private Sub LoadDataToControls()

        IsProcessingLoadDataToControls = True
        With Doc
            DC_Date.EditValue = .DocDate
            DC_TransDate.EditValue = .TransDate
            TE_PayerName.EditValue = .PayerName
            TE_PayerTaxCode.EditValue = .PayerTaxCode
            DD_PayerSettlAcc.Code = .PayerSettlAcc
            BE_DocNum.EditValue = .DocNum
            DD_CurrCode.Code = .CurrCode
            CE_Summa.EditValue = .Summ
            CE_SummaNCC.EditValue = .SummNCC
            DD_PartnerCode.Code = .PartnerCode
            DD_ReceiverSettlAcc.Code = .ReceiverSettlAcc
            TE_ReceiverName.EditValue = .ReceiverName
            TE_ReceiverTaxCode.EditValue = .ReceiverTaxCode
            CB_PaymentAim.EditValue = .PaymentAim
            If .ParamAnalyticsCount <> 0 Then 'Analytics
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            DD_CorrSyntAcc.Code = .CorrSyntAcc

            ' The grid gets a new list built from Clone(Doc) of each stored row, not the stored
            ' list object itself.
            Dim EntriesCollection As New List(Of EntriesRow)
            For Each EntriesRow In .GetStoredEntriesList
                EntriesCollection.Add(EntriesRow.Clone(Doc))
            Next

            GLE_Entries.EntriesRows = EntriesCollection

        End With
        IsProcessingLoadDataToControls = False

    End Sub

#End Region

#Region "Partner"

    Private Sub DD_PartnerCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_PartnerCode.EditValueChanged
        DD_PartnerCodeEditValueChanged()
    End Sub

    ''' <summary>
    ''' A non-empty, valid partner fills the receiver fields, using FullCaption or Caption when
    ''' FullCaption is blank. It also switches the receiver account list to that partner's accounts
    ''' and sets the partner's default account.
    ''' </summary>
    Private Sub DD_PartnerCodeEditValueChanged()
        If Not String.IsNullOrWhiteSpace(DD_PartnerCode.Code) AndAlso DD_PartnerCode.DoValidate() Then

            Dim p As New Partner(BOS, DD_PartnerCode.Code, True)

            TE_ReceiverName.EditValue = If(String.IsNullOrWhiteSpace(p.FullCaption), p.Caption, p.FullCaption)
            TE_ReceiverName.DoValidate()
            TE_ReceiverTaxCode.EditValue = p.TaxCode
            TE_ReceiverTaxCode.DoValidate()
            CB_PaymentAim.EditValue = p.MainAIM
            CB_PaymentAim.DoValidate()

            DD_ReceiverSettlAcc.DataView = New PartnerAccountsInBankDataView(p.PartID)
            DD_ReceiverSettlAcc.Code = p.DefaultSettlementAccount

            ' This is cleared after the account assignment, so any currency the receiver handler
            ' recorded for it is dropped; a partner account never counts as an own account.
            CurrCodeOfCreditSettlAcc = ""
        Else
            ' An empty or invalid partner restores the shared list and clears name and tax code,
            ' but only if a partner list was active; the account code and payment aim are left as
            ' they are.
            If DD_ReceiverSettlAcc.DataView.Name <> "AccountInBanks" Then
                DD_ReceiverSettlAcc.DataView = mAccountInBanksDataView
                TE_ReceiverName.EditValue = ""
                TE_ReceiverTaxCode.EditValue = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Additional-value changes take the same path as edit-value changes.
    ''' </summary>
    Private Sub DD_PartnerCode_EditAdditionalValueChanged(sender As Object) Handles DD_PartnerCode.EditAdditionalValueChanged
        DD_PartnerCodeEditValueChanged()
    End Sub

#End Region

#Region "SettlementAccount"

    ''' <summary>
    ''' The payer account is picked from a modal browser placed at the dropdown's position. A chosen
    ''' row reloads the currency list for that account and sets both currency and account from the
    ''' row.
    ''' </summary>
    Private Sub DD_PayerSettlAcc_ClickDropDown(sender As Object, e As DropDownControlEventArgs) Handles DD_PayerSettlAcc.ClickDropDown
        Dim view = DD_PayerSettlAcc.DataView

        Dim browser = New ModalBrowser(view, False)
        browser.Owner = e.Owner
        browser.Left = e.Left
        browser.Top = e.Top
        If browser.Show(False) Then

            Dim key = CType(view.KeyMember(browser.SelectedRowIndex), AccountInBanksRow.AccountInBanksRowKey)
            If key IsNot Nothing Then
                Dim currDataView = CType(DD_CurrCode.DataView, CurrencyDataView)
                If currDataView IsNot Nothing Then
                    currDataView.DataProvider = BOS.Data.GetCurrencyDataProviderGE(False, , key.SettlAccount.Trim)
                    currDataView.LoadData()
                End If

                ' Choosing the same account in another currency, for example account X moving from
                ' currency A to currency B, leaves the account code unchanged. No change event
                ' fires then, so the payer handler is called directly.
                Dim raisePayerSettlAcc_EditValueChanged = (DD_PayerSettlAcc.Code.Trim = key.SettlAccount.Trim AndAlso DD_CurrCode.Code.Trim <> key.Curr.Trim)

                ' The currency is set before the account so that ChangeCurrCode, run by the
                ' account change, finds the (account, currency) pair and keeps it.
                DD_CurrCode.Code = key.Curr.Trim
                DD_PayerSettlAcc.Code = key.SettlAccount.Trim

                If raisePayerSettlAcc_EditValueChanged Then
                    DD_PayerSettlAcc_EditValueChanged()
                End If
            End If

            DD_CurrCode.DoValidate()
        End If

        ' e.Cancel is set whether or not a row was chosen, so this browser stands in for the
        ' dropdown's own list.
        e.Cancel = True

    End Sub

    ''' <summary>
    ''' The custom browser is used only while the shared company list is active; partner account
    ''' lists keep the dropdown's default behavior.
    ''' </summary>
    Private Sub DD_ReceiverSettlAcc_ClickDropDown(sender As Object, e As DropDownControlEventArgs) Handles DD_ReceiverSettlAcc.ClickDropDown
        If DD_ReceiverSettlAcc.DataView.Name = "AccountInBanks" Then
            Dim view = DD_ReceiverSettlAcc.DataView

            Dim browser = New ModalBrowser(view, False)
            browser.Owner = e.Owner
            browser.Left = e.Left
            browser.Top = e.Top
            If browser.Show(False) Then
                Dim key = CType(view.KeyMember(browser.SelectedRowIndex), AccountInBanksRow.AccountInBanksRowKey)
                If key IsNot Nothing Then

                    DD_ReceiverSettlAcc.Code = key.SettlAccount.Trim
                    ' Setting Code fires the handler once with no currency, and this explicit call
                    ' repeats the lookup with the chosen row's currency.
                    DD_ReceiverSettlAcc_EditValueChanged(key.Curr.Trim)

                End If
            End If

            e.Cancel = True
        End If
    End Sub

    Private Sub DD_PayerSettlAcc_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_PayerSettlAcc.EditValueChanged
        DD_PayerSettlAcc_EditValueChanged()
    End Sub

    ''' <summary>
    ''' The steps are: bank caption, currency fallback, then lookup of the bank account record to
    ''' get its SyntAcc, its NextNum and, for Armenia, its currency. The number is recomputed last.
    ''' </summary>
    Private Sub DD_PayerSettlAcc_EditValueChanged()

        ChangeBankCaption(DD_PayerSettlAcc, TE_PayerBankCaption)

        ChangeCurrCode()
        ' In the Armenian localization the currency is cleared so that the lookup below searches
        ' by account alone, and then it is taken from the record found.
        If SettingsHelper.Localization = Localizations.Armenia Then
            DD_CurrCode.Code = ""
        End If
        ' Both values are reset first, so an account without a record leaves no stale number or
        ' SyntAcc from the previous account.
        DocNextNumberBySettlementAccount = ""
        PayerSyntAccForPattern = ""

        If Not String.IsNullOrWhiteSpace(DD_PayerSettlAcc.Code) Then

            Dim CashAccInBank = BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(DD_PayerSettlAcc.Code, DD_CurrCode.Code)
            If CashAccInBank IsNot Nothing Then
                With CashAccInBank
                    PayerSyntAccForPattern = .SyntAcc
                    If SettingsHelper.Localization = Localizations.Armenia Then
                        DD_CurrCode.Code = .Curr
                        DD_CorrSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, , DD_CurrCode.Code, , True)
                        DD_CorrSyntAcc.DoValidate()
                    End If

                    DocNextNumberBySettlementAccount = .NextNum
                End With

            End If

        End If

        DD_CurrCode.DoValidate()

        SetNextDocumentNumber()

    End Sub


    Private Sub DD_ReceiverSettlAcc_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_ReceiverSettlAcc.EditValueChanged
        DD_ReceiverSettlAcc_EditValueChanged()
    End Sub

    ''' <summary>
    ''' A receiver account found among the company's own accounts makes the company the receiver. It
    ''' also sets the correspondent account to that record's SyntAcc and remembers the record's
    ''' currency for BeforeStore.
    ''' </summary>
    Private Sub DD_ReceiverSettlAcc_EditValueChanged(Optional receiverSettlAccCurr As String = "")
        ChangeBankCaption(DD_ReceiverSettlAcc, TE_ReceiverBankCaption)
        CurrCodeOfCreditSettlAcc = ""
        If Not String.IsNullOrWhiteSpace(DD_ReceiverSettlAcc.Code) AndAlso DD_ReceiverSettlAcc.DataView.Name = "AccountInBanks" Then
            ' A non-empty currency argument from the browser takes precedence; otherwise the
            ' lookup uses the document currency.
            Dim AccountInBank = BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(DD_ReceiverSettlAcc.Code, If(String.IsNullOrWhiteSpace(receiverSettlAccCurr), DD_CurrCode.Code, receiverSettlAccCurr))
            If AccountInBank IsNot Nothing Then
                With AccountInBank

                    DD_CorrSyntAcc.Code = .SyntAcc
                    CurrCodeOfCreditSettlAcc = .Curr

                    TE_ReceiverName.EditValue = BOS.CoreParams.CompanyName
                    TE_ReceiverTaxCode.EditValue = BOS.Params.TaxAreaCode + BOS.Params.TaxCode

                End With

            End If
        End If
    End Sub

    ''' <summary>
    ''' The caption is cleared first, so an empty account or one whose bank is unknown leaves the
    ''' field blank rather than stale.
    ''' </summary>
    Private Sub ChangeBankCaption(SettlAcc_DDControl As DropDownControl, Bank_TEControl As TextEditExt)
        Bank_TEControl.EditValue = ""

        If Not String.IsNullOrWhiteSpace(SettlAcc_DDControl.Code) Then

            Dim Bank = BOS.CS.GetBankCaptionBySettlementAccount(SettlAcc_DDControl.Code)
            If Not String.IsNullOrWhiteSpace(Bank) Then
                Bank_TEControl.EditValue = Bank
            End If
        End If
        Bank_TEControl.DoValidate()
    End Sub

#End Region

#Region "Currency"

    ''' <summary>
    ''' The currency is kept when the (payer account, currency) pair exists. Otherwise, if the
    ''' account's records include none in national currency, the first record's currency is taken.
    ''' Unknown accounts, or ones that include national currency, get BOS.NCC.
    ''' </summary>
    Private Sub ChangeCurrCode()

        If BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(DD_PayerSettlAcc.Code, DD_CurrCode.Code) Is Nothing Then

            Dim AccountInBankList = BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(DD_PayerSettlAcc.Code)
            If AccountInBankList IsNot Nothing AndAlso
                AccountInBankList.Count > 0 AndAlso
                Not AccountInBankList.Exists(Function(x) x.Curr = BOS.NCC) Then
                DD_CurrCode.Code = AccountInBankList(0).Curr
            Else
                DD_CurrCode.Code = BOS.NCC
            End If

        End If

    End Sub

    ''' <summary>
    ''' Each opening reloads the currency list, limited to the currencies of the current payer
    ''' account.
    ''' </summary>
    Private Sub DD_CurrCode_ClickDropDown(sender As Object, e As DropDownControlEventArgs) Handles DD_CurrCode.ClickDropDown
        Dim currDataView = CType(DD_CurrCode.DataView, CurrencyDataView)
        If currDataView IsNot Nothing Then
            currDataView.DataProvider = BOS.Data.GetCurrencyDataProviderGE(False, , DD_PayerSettlAcc.Code)
            currDataView.LoadData()
        End If
    End Sub

    ''' <summary>
    ''' The unit and cent captions come from the Dram and Luma resources for the national currency,
    ''' from the currency cache for other valid codes, and are otherwise a single space.
    ''' </summary>
    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        CurrCodeUnitCaption = Space(1)
        CurrCodeCentCaption = Space(1)

        If DD_CurrCode.Code = BOS.NCC Then
            CurrCodeUnitCaption = BusinessObjects.Resources.Resources.Dram
            CurrCodeCentCaption = BusinessObjects.Resources.Resources.Luma
        ElseIf Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.DoValidate Then
            Dim c = BOS.Cache.Currencies.GetCurrencyByCode(DD_CurrCode.Code, True)

            If c IsNot Nothing Then
                With c
                    CurrCodeUnitCaption = .UnitName
                    CurrCodeCentCaption = .CentName
                End With
            End If
        End If

        ' In the Georgian localization the correspondent account list is rebuilt for the new
        ' currency and the current code is validated against it.
        If SettingsHelper.Localization = Localizations.Georgia Then
            DD_CorrSyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, , DD_CurrCode.Code, False, True)
            DD_CorrSyntAcc.DoValidate()
        End If

        ChangeSummaNCC()

        ' An empty or invalid currency is passed to the entries patterns as BOS.NCC.
        DocParams.ParamCURCode = If(String.IsNullOrWhiteSpace(DD_CurrCode.InnerCodeEdit.EditValue) OrElse Not DD_CurrCode.DoValidate(), BOS.NCC, DD_CurrCode.InnerCodeEdit.EditValue)

    End Sub

#End Region

#Region "Summa"

    ''' <summary>
    ''' Only a valid, non-empty date updates the transaction date, the exchange rate and
    ''' DocParams.ParamDate.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate Then
            If DC_Date.EditValue IsNot Nothing Then
                DC_TransDate.EditValue = DC_Date.EditValue
                ChangeSummaNCC()
                DocParams.ParamDate = DC_Date.EditValue
            End If
        End If
    End Sub

    Private Sub CE_Summa_EditValueChanged(sender As Object, e As RoutedEventArgs) Handles CE_Summa.EditValueChanged
        ChangeSummaNCC()
        DocParams.ParamSumCUR = CE_Summa.EditValue
    End Sub

    Private Sub CE_SummaNCC_EditValueChanged(sender As Object, e As RoutedEventArgs) Handles CE_SummaNCC.EditValueChanged
        ' The national amount is always spelled with the Dram and Luma captions, whatever the
        ' document currency.
        SummaNCCValueSpellInfo.Message = If(CE_SummaNCC.DoValidate(), STOC(CE_SummaNCC.EditValue, BusinessObjects.Resources.Resources.Dram, BusinessObjects.Resources.Resources.Luma, True), "")
        DocParams.ParamSumNDE = CE_SummaNCC.EditValue
    End Sub

    ''' <summary>
    ''' For a valid foreign currency on a valid date, CE_SummaNCC = Summ × Rate / Scale, rounded to
    ''' 2 decimals. With Summ 100, Rate 5.2 and Scale 10 that gives 52, and ParamCourse 0.52. In any
    ''' other case the amount is copied unchanged and the field is locked.
    ''' </summary>
    Private Sub ChangeSummaNCC()

        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.Code <> BOS.NCC AndAlso DC_Date.DoValidate AndAlso DD_CurrCode.DoValidate Then
            Try

                Dim Rate As Decimal, Scale As Decimal

                BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue, Rate, Scale)

                ' A zero Scale leaves both the national amount and the rate in DocParams unchanged
                ' instead of dividing by zero.
                If Scale <> 0 Then
                    CE_SummaNCC.EditValue = (CE_Summa.Value * Rate / Scale).RoundAs(2)
                    DocParams.ParamCourse = Rate / Scale
                End If

            Catch ex As Exception
                If Not IsProcessingLoadDataToControls Then Settings.ErrorHandler(ex)
            End Try
            ' The field becomes editable even when the rate lookup failed, so the amount can be
            ' entered by hand.
            CE_SummaNCC.IsReadOnly = False
        Else
            CE_SummaNCC.EditValue = CE_Summa.EditValue
            CE_SummaNCC.IsReadOnly = True
        End If
        SummaValueSpellInfo.Message = If(CE_Summa.DoValidate, STOC(CE_Summa.EditValue, CurrCodeUnitCaption, CurrCodeCentCaption, True), "")
        CE_SummaNCC.DoValidate()
    End Sub

#End Region

#Region "#OrdNumber"
    ''' <summary>
    ''' The account-based number is re-read from the cache only when one is already in use, so the
    ''' global counter stays the source otherwise.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        If BE_DocNum.IsEditorActive Then
            BE_DocNum.ClearError()
        End If

        'հաջորդ փաստաթղթի համարի ստացում:
        If Not String.IsNullOrWhiteSpace(DocNextNumberBySettlementAccount) Then
            Dim NextCAB = BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(DD_PayerSettlAcc.Code, DD_CurrCode.Code)
            If NextCAB IsNot Nothing Then
                DocNextNumberBySettlementAccount = NextCAB.NextNum
            End If
        End If
        SetNextDocumentNumber()

        BE_DocNum.DoValidate()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' A non-empty account-based number takes precedence; otherwise the global PayOrdNumber
    ''' parameter is used.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        If Not String.IsNullOrWhiteSpace(DocNextNumberBySettlementAccount) Then
            BE_DocNum.EditValue = DocNextNumberBySettlementAccount
        Else
            BE_DocNum.EditValue = BOS.Params.PayOrdNumber
        End If
    End Sub
#End Region

#Region "Analytic"

    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub


#End Region

#Region "Ribbon"


    ''' <summary>
    ''' The button object is always created so that other code can set IsEnabled. It is added to the
    ''' ribbon and toolbar only when the user may open the all-documents journal.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        BarButtonJumpTo = New BarButtonItem

        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()

            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If
    End Sub
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick

        ' The document date is passed as both the start and the end of the journal range.
        JumpToDocInJournal(Doc.ISN, DocumentType.PayOrdDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")

    End Sub

#End Region

#Region "#Save"
    ''' <summary>
    ''' The first check runs only for non-draft saves outside regenerate mode. A receiver account
    ''' that is neither all digits nor a valid IBAN prompts the user, and answering No cancels the
    ''' save. Answering Yes falls through to the currency check, which runs for every non-draft
    ''' save.
    ''' </summary>
    Protected Overrides Function BeforeStore(ByVal sr As StoreRequest) As Boolean
        If Not sr.MakeDraft _
            AndAlso sr.StoreMode <> StoreMode.WithRegenerateSystemEntriesOrDeleteEntries _
            AndAlso Not IsNumeric(DD_ReceiverSettlAcc.Code) _
            AndAlso Not IBAN.Check(DD_ReceiverSettlAcc.Code) _
            AndAlso Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ValidateInvalidRecAccKey, Caption, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
            SetFocus(DD_ReceiverSettlAcc)
            Return False
        ElseIf Not sr.MakeDraft AndAlso
             ((Not String.IsNullOrWhiteSpace(CurrCodeOfCreditSettlAcc) AndAlso CurrCodeOfCreditSettlAcc.Trim <> DD_CurrCode.Code.Trim) _
                OrElse (String.IsNullOrWhiteSpace(CurrCodeOfCreditSettlAcc) AndAlso BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(DD_ReceiverSettlAcc.Code) IsNot Nothing)) Then
            SetFocusAfterInvalidSave = DD_ReceiverSettlAcc
            Throw New ASException(BusinessObjects.Resources.Resources.DebCrCurrInPayOrd)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Text values are taken from editors, codes from dropdowns, and the dates become Nothing when
    ''' empty.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue IsNot Nothing Then .DocDate = DC_Date.EditValue Else .DocDate = Nothing
            If DC_TransDate.EditValue IsNot Nothing Then .TransDate = DC_TransDate.EditValue Else .TransDate = Nothing
            .PayerName = TE_PayerName.Text
            .PayerTaxCode = TE_PayerTaxCode.Text
            .PayerSettlAcc = DD_PayerSettlAcc.Code
            .CurrCode = DD_CurrCode.Code
            .Summ = CE_Summa.Value
            .SummNCC = CE_SummaNCC.Value
            .PartnerCode = DD_PartnerCode.Code
            .ReceiverName = TE_ReceiverName.Text
            .ReceiverTaxCode = TE_ReceiverTaxCode.Text
            .ReceiverSettlAcc = DD_ReceiverSettlAcc.Code
            .PaymentAim = CB_PaymentAim.Text
            If .ParamAnalyticsCount <> 0 Then 'Analytics
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .CorrSyntAcc = DD_CorrSyntAcc.Code

            ' Entries edited by hand replace the document's list row by row; any other state marks
            ' the request for entry regeneration.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(EntriesRow)
                Next
            Else
                sr.RegenerateEntries = True
            End If

        End With
    End Sub

    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc

            ' A saved number equal to the payer account's next number advances that account's
            ' counter for its (account, currency) pair. Otherwise a number equal to the global
            ' PayOrdNumber advances the global one. A number typed by hand that matches neither
            ' leaves both counters unchanged.
            If Not String.IsNullOrWhiteSpace(DocNextNumberBySettlementAccount) AndAlso Not String.IsNullOrWhiteSpace(.PayerSettlAcc) AndAlso .DocNum.Trim = DocNextNumberBySettlementAccount.Trim Then
                DocNextNumberBySettlementAccount = DocNextNumberBySettlementAccount.NextDocNum(CommonConst.gLenDocNum)
                BOS.CS.UpdateNextNumberForSettlAccount(.PayerSettlAcc, .CurrCode, DocNextNumberBySettlementAccount)
            ElseIf BOS.Params.PayOrdNumber.Trim = .DocNum.Trim Then
                BOS.Params.PayOrdNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If

            WriteInHistory()

            ' The panel identified by dvpID, if open, refreshes either the saved document or every
            ' ID from ImpTransIDUpdateList.
            Dim DVP = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If DVP IsNot Nothing Then

                If ImpTransIDUpdateList Is Nothing Then
                    DVP.Update(.ISN, True)
                Else
                    For Each ID In ImpTransIDUpdateList
                        DVP.Update(ID, True)
                    Next
                End If
            End If

        End With

        BarButtonJumpTo.IsEnabled = True

    End Sub

#End Region

#Region "Entries"

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' The grid shows the document's stored entries directly, without the cloning that
    ''' LoadDataToControls does.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' The grid is refreshed only when regeneration without storing reports success.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Maps field names to their controls; unknown names, and analytic groups that were not
    ''' created, give Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "DocNum"
                Return BE_DocNum
            Case "PayerName"
                Return TE_PayerName
            Case "ReceiverSettlAcc"
                Return DD_ReceiverSettlAcc
            Case "CurrCode"
                Return DD_CurrCode
            Case "Summ"
                Return CE_Summa
            Case "SummNCC"
                Return CE_SummaNCC
            Case "PartnerCode"
                Return DD_PartnerCode
            Case "ReceiverName"
                Return TE_ReceiverName
            Case "TransDate"
                Return DC_TransDate
            Case "CorrSyntAcc"
                Return DD_CorrSyntAcc
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "EntriesEngine", "Entries"
                Return GLE_Entries
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub onPrintPreview(template As Core.Directories.PrintTemplate, mode As PrintMode)
        ' A document that is not stored, or is a draft or deleted, has PartnerID set to -1 before
        ' the preview.
        If Not Doc.StoredInDb OrElse Doc.IsDraftOrDeleted Then
            Doc.PartnerID = -1
        End If
        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Templates come from the cache under key "D", filtered by the payment-order document type.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.PayOrdDoc, "")
    End Function


    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.PayOrdDoc, "")
    End Function

End Class
