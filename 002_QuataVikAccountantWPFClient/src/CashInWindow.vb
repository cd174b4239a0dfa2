' Drives the WPF window for a cash-in document and keeps its controls, the CashIn business object
' and the pattern parameters for general-ledger entries in step. ConstructUI builds the controls.
' OnNew, OnEdit and OnView fill them from Doc through LoadDataToControls, and FillDocument writes
' them back before the base class stores. Change handlers recompute the national-currency amount
' and its spelled-out text, suggest the next number for the chosen cash desk, and push date,
' currency, amounts and analytics into DocParams for entry generation. PrintECRCheck saves the
' document, prints a fiscal receipt through the ECR connector inside one database transaction, and
' stores the receipt number back on the document.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.UI
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DaisyConnector.Utilities
Imports QuataVik.Core.UI.GE.modECRConnector

Public Class CashInWindow
    Inherits POEntriesDocumentWindow(Of BusinessObjects.CashIn)

    Private WithEvents DD_CashDesk As DropDownControl
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl

    Private DD_CorrSyntAcc As DropDownControl

    Private TE_ECRCheckNum As TextEditExt
    Private WithEvents BE_PrintECRCheck As System.Windows.Controls.Button

    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents CE_Summa As PopupCalcEditExt
    Private WithEvents CE_SummaNCC As PopupCalcEditExt
    Private SummaValueSpellInfo As InfoMessageControl
    Private SummaNCCValueSpellInfo As InfoMessageControl

    Private WithEvents DD_PartnerCode As DropDownControl
    Private CB_PayerName As ComboBoxEditExt
    Private CB_Base As ComboBoxEditExt
    Private CB_Attached As ComboBoxEditExt

    Private WithEvents GLE_Entries As EntriesControl
    ''' <summary>
    ''' Created once in ConstructUI and shared with the entries control; the change handlers below
    ''' overwrite its fields, so generated entries see the current date, currency, rate, amounts and
    ''' analytic groups.
    ''' </summary>
    Private DocParams As PatternParams
    ''' <summary>
    ''' Unit and cent names used to spell the currency amount in words; a single space stands in
    ''' until a currency is known, and DD_CurrCode_EditValueChanged resets them on every change.
    ''' </summary>
    Private CurrCodeUnitCaption As String = Space(1)
    Private CurrCodeCentCaption As String = Space(1)

    ''' <summary>
    ''' Holds the cash desk's stored next incoming number; SetNextDocumentNumber copies it into the
    ''' number field, and AfterStore advances it only when the saved number equals it.
    ''' </summary>
    Private DocNextNumberByCashDesk As String = ""
    Private CashSyntAccForPattern As String = "" 'Գործարքը մուտքի կտրվածքով գեներացնելու կաղապարը ստեղծման համար

    ''' <summary>
    ''' True while controls are filled from the document, including the default cash desk set in
    ''' OnNew; ChangeSummaNCC then stays silent about exchange-rate errors instead of reporting
    ''' them.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False

    ''' <summary>
    ''' When set, AllowNewAfterSave returns False and AfterStore refreshes each listed row in the
    ''' data view panel instead of the saved document's ISN.
    ''' </summary>
    Public Property ImpTransIDUpdateList As List(Of Object)

    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' Filled by InitECR inside PrintECRCheck and kept in the field; it stays Nothing when
    ''' initialization fails, which PrintECRCheck checks before connecting.
    ''' </summary>
    Private ECR As ECRConnectorWrapper = Nothing

    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return Core.Resources.CashInputOrder
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Documents_CashIn"
        End Get
    End Property


    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        ' The ribbon button is created here first, because the next lines set its IsEnabled.
        AddItemsToRibbon()
        If Not Doc.StoredInDb Then
            BarButtonJumpTo.IsEnabled = False
        End If
        DD_CashDesk = AddDropDownControl(Nothing, Core.Resources.Cash, True, New Directories.CashesDataView, False, Windows.HorizontalAlignment.Stretch)

        Dim DocLayoutGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")
        DC_Date = AddDateControl(DocLayoutGroup, Core.Resources.DateWord, True, False, Windows.HorizontalAlignment.Left)
        DC_Date.Margin = New Windows.Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(DocLayoutGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, Windows.HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        'Տուփ չեկի տվյալները
        TE_ECRCheckNum = AddStringControl(DocLayoutGroup, Core.Resources.ECRCheckNum, False, 13, Windows.HorizontalAlignment.Left)
        TE_ECRCheckNum.IsReadOnly = True
        TE_ECRCheckNum.IsEnabled = False
        BE_PrintECRCheck = AddButton(DocLayoutGroup, "", Core.Resources.ECRC & " (F3)", "", Core.Resources.ECRCheck & " (F3)", True, Windows.HorizontalAlignment.Left)

        Dim GroupLayoutCorrAcc As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Windows.Controls.Orientation.Vertical, "")
        GroupLayoutCorrAcc.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        DD_CorrSyntAcc = AddDropDownControl(GroupLayoutCorrAcc, Core.Resources.CorrAcc, False, New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All), False, Windows.HorizontalAlignment.Stretch)

        ' The analytic drop-downs exist only when the document has analytics: a count of 1 builds
        ' the first, 2 builds both. Every later use repeats the same count check, because
        ' uncreated controls remain Nothing.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(GroupLayoutCorrAcc, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, False, New Directories.AnalyticGroup1ListDataView, False, Windows.HorizontalAlignment.Left)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(GroupLayoutCorrAcc, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, False, New Directories.AnalyticGroup2ListDataView, False, Windows.HorizontalAlignment.Left)
            End If
        End If

        DD_CurrCode = AddDropDownControl(GroupLayoutCorrAcc, Core.Resources.Curr, True, New CurrencyDataView(True), False, Windows.HorizontalAlignment.Stretch)
        ' Currency is read-only here because it is taken from the selected cash desk in
        ' DD_CashDesk_EditValueChanged.
        DD_CurrCode.IsReadOnly = True

        Dim LayoutGroupSumma As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Windows.Controls.Orientation.Horizontal, Core.Resources.Summa)
        LayoutGroupSumma.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        CE_Summa = AddNumericControl(LayoutGroupSumma, QuataVik.Accountant.BusinessObjects.Resources.Resources.WithCurr, True, 16, 2, False, True, Windows.HorizontalAlignment.Left)
        SummaValueSpellInfo = AddInfoMessageControl(LayoutGroupSumma, "", "copy_16.png", Windows.HorizontalAlignment.Left, Windows.VerticalAlignment.Center)
        SummaValueSpellInfo.MessageTitle = Core.Resources.SummaInWords
        CE_SummaNCC = AddNumericControl(LayoutGroupSumma, QuataVik.Accountant.BusinessObjects.Resources.Resources.NCOnly, True, 16, 2, False, True, Windows.HorizontalAlignment.Left)
        SummaNCCValueSpellInfo = AddInfoMessageControl(LayoutGroupSumma, "", "copy_16.png", Windows.HorizontalAlignment.Left, Windows.VerticalAlignment.Center)
        SummaNCCValueSpellInfo.MessageTitle = Core.Resources.SummaInWords

        Dim LayoutCommonDetails As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Windows.Controls.Orientation.Vertical, "")
        LayoutCommonDetails.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        DD_PartnerCode = AddDropDownControl(LayoutCommonDetails, Core.Resources.Partner, False, New Directories.PartnersDataView(Directories.ShowPartnersModeType.CodeCaption, True), True, Windows.HorizontalAlignment.Stretch)

        ' Payer, base and attached combos all offer the same caption list from the STDCOMM cache
        ' entry, while keeping their own length limits of 50, 255 and 50.
        Dim srcCB As IEnumerable(Of String) = (From row As CodeCaptionPairsRow In Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList Select row.Caption)
        CB_PayerName = AddComboBoxControl(LayoutCommonDetails, QuataVik.Accountant.BusinessObjects.Resources.Resources.Payer, 50, True, srcCB)
        CB_Base = AddComboBoxControl(LayoutCommonDetails, Core.Resources.Base, 255, False, srcCB)
        CB_Attached = AddComboBoxControl(LayoutCommonDetails, QuataVik.Accountant.BusinessObjects.Resources.Resources.Enclosed, 50, False, srcCB)

        Dim LayoutGroupAdditional As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Windows.Controls.Orientation.Vertical, Core.Resources.Additional)
        LayoutGroupAdditional.IsCollapsible = True
        LayoutGroupAdditional.IsCollapsed = True
        Dim TE_ChiefAccName As TextEditExt = AddStringControl(LayoutGroupAdditional, Core.Resources.ChAccPost1, False, 50, Windows.HorizontalAlignment.Stretch)
        TE_ChiefAccName.IsReadOnly = True
        TE_ChiefAccName.EditValue = Main.BOS.Params.ChiefAccountantName

        Dim TE_CashierName As TextEditExt = AddStringControl(LayoutGroupAdditional, Core.Resources.Cashier, False, 50, Windows.HorizontalAlignment.Stretch)
        TE_CashierName.IsReadOnly = True
        TE_CashierName.EditValue = Main.BOS.Params.CashierName

        GLE_Entries = AddEntriesControl(Nothing, Windows.HorizontalAlignment.Stretch, Windows.VerticalAlignment.Stretch)
        ' The pattern parameters start with the environment's current date and the national
        ' currency code until the date and currency handlers replace them.
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, Main.BOS.NCC)
        GLE_Entries.DocParams = DocParams
        MinWidth = SizeCalculator.Width(600)
        MinHeight = SizeCalculator.Height(250)
        RegistryKey = DocumentType.CashInDoc.ToString
        RestoreSettings(700, 480)
    End Sub

    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)
        LoadDataToControls()
        ' The date is set after LoadDataToControls, so a new document always opens on the
        ' environment's current date, whatever the new Doc holds.
        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate

        ' A default cash desk is applied only when the form is still blank, with no payer and a
        ' zero amount. The currency is set again after the cash desk because the desk's change
        ' handler first clears it.
        If String.IsNullOrWhiteSpace(CB_PayerName.EditValue) AndAlso CE_Summa.Value = 0 Then
            Dim defaultCash As BusinessObjects.Directories.CashesRow = GetDefaultCashDeskRow()
            If defaultCash IsNot Nothing Then
                IsProcessingLoadDataToControls = True
                DD_CashDesk.Code = defaultCash.Code
                DD_CurrCode.Code = defaultCash.Curr
                IsProcessingLoadDataToControls = False
            End If
        End If
        ' Shows the number that the cash desk handler put in DocNextNumberByCashDesk; with no cash
        ' desk this is an empty string.
        SetNextDocumentNumber()
        SetFocusOnActivation = DC_Date
    End Sub

    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return ImpTransIDUpdateList Is Nothing
    End Function

    ''' <summary>
    ''' Doc is replaced before the base call so the base class works with the fresh object. Cash
    ''' desk, date and the other header fields keep their values, and DocNextNumberByCashDesk was
    ''' already advanced by AfterStore, so the next suggested number appears. The receipt fields,
    ''' amounts and entries are cleared, and the jump button is disabled because the new document is
    ''' not stored yet.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New CashIn(Main.BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        TE_ECRCheckNum.Text = ""
        BE_PrintECRCheck.IsEnabled = True
        CE_Summa.EditValue = 0
        CE_SummaNCC.EditValue = 0
        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)
        GLE_Entries.cmbPatterns.Code = ""
        BarButtonJumpTo.IsEnabled = False
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    Protected Overrides Sub OnView()
        ' Every editable control becomes read-only. Currency and receipt number are already
        ' read-only from ConstructUI, and the receipt button keeps the state LoadDataToControls
        ' gave it.
        MyBase.OnView()
        LoadDataToControls()
        DD_CashDesk.IsReadOnly = True
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DD_CorrSyntAcc.IsReadOnly = True
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CE_Summa.IsReadOnly = True
        CE_SummaNCC.IsReadOnly = True
        DD_PartnerCode.IsReadOnly = True
        CB_PayerName.IsReadOnly = True
        CB_Base.IsReadOnly = True
        CB_Attached.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
    End Sub

    Private Sub LoadDataToControls()
        IsProcessingLoadDataToControls = True

        ' The cash desk is assigned before the document number and currency, so the values its
        ' change handler writes (a suggested number, the desk's currency) are replaced by the
        ' stored ones.
        With Doc
            DC_Date.EditValue = .DocDate
            DD_CashDesk.Code = .CashDesk
            BE_DocNum.EditValue = .DocNum

            'Տուփ չեկի տվյալները
            TE_ECRCheckNum.Text = .ECRCheckNum
            ' The receipt button is enabled only while the document has no receipt number, so one
            ' document cannot be sent to the register a second time from this window.
            BE_PrintECRCheck.IsEnabled = String.IsNullOrWhiteSpace(.ECRCheckNum)

            DD_CorrSyntAcc.Code = .CorrSyntAcc
            If Doc.ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            DD_CurrCode.Code = .CurrCode
            CE_Summa.EditValue = .Summ
            CE_SummaNCC.EditValue = .SummNCC
            DD_PartnerCode.Code = .PartnerCode
            CB_PayerName.EditValue = .PayerName
            CB_Base.EditValue = .Base
            CB_Attached.EditValue = .Attached
            ' The grid receives the results of Clone(Doc) for each stored row rather than the
            ' stored list itself; FillDocument rebuilds the document's entries from the grid only
            ' when they were edited by hand.
            Dim l As New List(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)
            For Each r As QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow In .GetStoredEntriesList
                l.Add(r.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = l
        End With
        IsProcessingLoadDataToControls = False
    End Sub
    Private Sub DD_PartnerCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_PartnerCode.EditValueChanged
        ' Picking a partner copies its Comment into the payer name; clearing the partner leaves
        ' the payer text as it was.
        If Not String.IsNullOrWhiteSpace(DD_PartnerCode.Code) Then
            CB_PayerName.EditValue = DD_PartnerCode.Comment
            CB_PayerName.DoValidate()
        End If
    End Sub

    Private Sub DD_CashDesk_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CashDesk.EditValueChanged
        ' Currency, next number and the cash account are cleared first, so an empty or unknown
        ' cash desk leaves them empty rather than holding the previous desk's values.
        DD_CurrCode.Code = ""
        DocNextNumberByCashDesk = ""
        CashSyntAccForPattern = ""
        If Not String.IsNullOrWhiteSpace(DD_CashDesk.Code) Then
            Dim cash = Main.BOS.Cache.Cashes.GetCashByCode(DD_CashDesk.Code)
            If cash IsNot Nothing Then
                With cash
                    'Գործարքը մուտքի կտրվածքով գեներացնելու կաղապարը ստեղծման համար
                    CashSyntAccForPattern = .SyntAcc
                    DD_CurrCode.Code = .Curr
                    DocNextNumberByCashDesk = .NextNumIn
                    ' The correspondent account list is rebuilt and filtered by the desk's
                    ' currency, then the current choice is validated against the new list.
                    DD_CorrSyntAcc.DataView = New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", .Curr)
                    DD_CorrSyntAcc.DoValidate()
                End With
            End If
        End If
        DD_CurrCode.DoValidate()
        SetNextDocumentNumber()
    End Sub

    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        ' National currency spells with the Dram and Luma resource captions; a foreign currency
        ' uses its own unit and cent names from the cache; an empty or invalid code keeps the
        ' single-space placeholders.
        CurrCodeUnitCaption = Space(1)
        CurrCodeCentCaption = Space(1)
        If DD_CurrCode.Code = Main.BOS.NCC Then
            CurrCodeUnitCaption = QuataVik.Accountant.BusinessObjects.Resources.Resources.Dram
            CurrCodeCentCaption = QuataVik.Accountant.BusinessObjects.Resources.Resources.Luma
        Else
            If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.DoValidate Then
                Dim currency = Main.BOS.Cache.Currencies.GetCurrencyByCode(DD_CurrCode.Code)
                If currency IsNot Nothing Then
                    With currency
                        CurrCodeUnitCaption = .UnitName
                        CurrCodeCentCaption = .CentName
                    End With
                End If
            End If
        End If


        ChangeSummaNCC()
        ' Falls back to the national currency code when the currency field is empty or fails
        ' validation, so entry patterns always get a currency.
        DocParams.ParamCURCode = If(String.IsNullOrWhiteSpace(DD_CurrCode.InnerCodeEdit.EditValue) OrElse Not DD_CurrCode.DoValidate, Main.BOS.NCC, DD_CurrCode.InnerCodeEdit.EditValue)
    End Sub

    Private Sub DC_Date_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        ' Only a valid, non-empty date triggers a new conversion and updates the pattern date;
        ' clearing the date leaves DocParams on the last valid date.
        If DC_Date.DoValidate Then
            If DC_Date.EditValue.HasValue Then
                ChangeSummaNCC()
                DocParams.ParamDate = DC_Date.EditValue.Value
            End If
        End If
    End Sub

    Private Sub CE_Summa_EditValueChanged(sender As Object, e As Windows.RoutedEventArgs) Handles CE_Summa.EditValueChanged
        ChangeSummaNCC()
        DocParams.ParamSumCUR = CE_Summa.EditValue
    End Sub

    Private Sub CE_SummaNCC_EditValueChanged(sender As Object, e As Windows.RoutedEventArgs) Handles CE_SummaNCC.EditValueChanged
        ' The national amount is always spelled with Dram and Luma, whatever the document
        ' currency; an invalid value shows an empty message.
        SummaNCCValueSpellInfo.Message = If(CE_SummaNCC.DoValidate, CDec(CE_SummaNCC.EditValue).STOC(QuataVik.Accountant.BusinessObjects.Resources.Resources.Dram, QuataVik.Accountant.BusinessObjects.Resources.Resources.Luma), "")
        DocParams.ParamSumNDE = CE_SummaNCC.EditValue
    End Sub

    ''' <summary>
    ''' Conversion runs only for a valid foreign currency and a valid date. The rate comes back as a
    ''' pair, m and d, and the amount is Summa * m / d rounded to 2 places. Example: Summa 12.34
    ''' with m = 385.5 and d = 1 gives 12.34 * 385.5 = 4757.07, and ParamCourse becomes 385.5. A d
    ''' of 0 leaves the national amount and ParamCourse unchanged.
    ''' </summary>
    Private Sub ChangeSummaNCC()
        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.Code <> Main.BOS.NCC AndAlso DC_Date.DoValidate AndAlso DD_CurrCode.DoValidate Then
            Dim m As Decimal = Nothing
            Dim d As Decimal = Nothing
            Try
                Main.BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value, m, d)
                If Not d = 0 Then
                    CE_SummaNCC.EditValue = (CE_Summa.Value * m / d).RoundAs(2)
                    'Սա կպահվի գործառնության մեջ տողի փոխարժեքի տեսքով
                    DocParams.ParamCourse = m / d
                End If
            Catch ex As Exception
                ' Errors raised while a stored document is loaded are suppressed, so opening it
                ' does not show a message for a missing rate.
                If Not IsProcessingLoadDataToControls Then
                    Settings.ErrorHandler(ex)
                End If
            End Try
            ' In the foreign-currency case the national amount stays editable after conversion, so
            ' the user can override the computed value.
            CE_SummaNCC.IsReadOnly = False
        Else 'Եթե փոխարժեքը չի սահմանված, ցույց կտա արժ․ գումարը՝ չի խմբազրվի
            CE_SummaNCC.EditValue = CE_Summa.EditValue
            CE_SummaNCC.IsReadOnly = True
        End If
        ' The foreign amount is spelled with the captions set by the currency handler, which must
        ' have run first for the words to match the currency.
        SummaValueSpellInfo.Message = If(CE_Summa.DoValidate, CDec(CE_Summa.EditValue).STOC(CurrCodeUnitCaption, CurrCodeCentCaption), "")
        CE_SummaNCC.DoValidate()
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        If BE_DocNum.IsEditorActive Then
            BE_DocNum.ClearError()
        End If

        ' The local variable shares the field's name, so Me. is needed to write the field. The
        ' cash desk is read again from the cache to get its current next incoming number; if no
        ' desk is found, the field keeps its previous value.
        Dim DocNextNumberByCashDesk As BusinessObjects.Directories.CashesRow = Main.BOS.Cache.Cashes.GetCashByCode(DD_CashDesk.Code)
        If DocNextNumberByCashDesk IsNot Nothing Then
            Me.DocNextNumberByCashDesk = DocNextNumberByCashDesk.NextNumIn
        End If

        SetNextDocumentNumber()
        BE_DocNum.DoValidate()
        BE_DocNum.SelectAll()
    End Sub


    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = DocNextNumberByCashDesk
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' For an unsaved, draft or deleted document, PartnerID is set to -1 on Doc itself before the
    ''' preview is built.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(template As PrintTemplate, mode As PrintMode)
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

    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.CashInDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.CashInDoc, "")
    End Function

    ''' <summary>
    ''' Checks run in order, and each failure returns without touching the register: operator and
    ''' password configured for the current user, a numeric operator, a document that is not draft
    ''' or deleted, a successful save when it is new or changed, and a cash desk that exists in the
    ''' cache. Only then is the connector initialized.
    ''' </summary>
    Private Sub PrintECRCheck()
        If Not String.IsNullOrWhiteSpace(DD_CashDesk.Code) AndAlso DD_CashDesk.DoValidate Then
            Dim connected As Boolean = False
            Dim loggedIn As Boolean = False
            Dim ECROperator As String = ""
            Dim ECROperatorPassword As String = ""
            Try
                ECROperator = Main.BOS.Params.ECROperator(Main.BOS.UserId)
                ECROperatorPassword = Main.BOS.Params.ECROperatorPassword(Main.BOS.UserId)
                If String.IsNullOrWhiteSpace(ECROperator) OrElse String.IsNullOrWhiteSpace(ECROperatorPassword) Then
                    MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ValidateECROperatorOrECROperatorPin, Main.BOS.UserName), Core.Resources.PrintECRCheck, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                    Return
                End If
                If Not IsNumeric(ECROperator) Then
                    MessageBox.Show(Core.Resources.ECRInitFailed, Core.Resources.PrintECRCheck, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                    Return
                End If
                If Doc.IsDraftOrDeleted Then
                    MessageBox.Show(Core.Resources.MustBeSaveDocBeforePrintECRCheck, Core.Resources.PrintECRCheck, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                    Return
                End If
                ' Saving first ensures that the stored document matches the form before the
                ' receipt is printed against it.
                If Not Doc.StoredInDb OrElse IsChanged Then
                    If Not SaveDocument() Then
                        Return
                    End If
                End If
                Dim DefaultCashDeskRow As CashesRow = Main.BOS.Cache.Cashes.GetCashByCode(Doc.CashDesk)
                If DefaultCashDeskRow Is Nothing Then
                    Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.InvalidCashCode, Doc.CashDesk.Trim))
                End If
                InitECR(ECR)
                If ECR Is Nothing Then
                    MessageBox.Show(Core.Resources.ECRInitFailed, Core.Resources.PrintECRCheck, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                    Return
                End If
                Dim DocSumma As Decimal = Nothing
                Dim strDate As String = ""
                Dim strTime As String = ""
                ' A short first connection only reads the register's date. A mismatch with the
                ' document date stops the process, while a date string that cannot be parsed skips
                ' this comparison.
                ECR.Connect()
                connected = True
                ECR.GetDateAndTime(strDate, strTime)
                Dim ECRDate As Date
                Dim ECRTime As DateTimeOffset
                If DateTimeOffset.TryParse(strDate, ECRTime) Then
                    ECRDate = DateSerial(ECRTime.Year, ECRTime.Month, ECRTime.Day)
                    If ECRDate <> DC_Date.EditValue.Value Then
                        MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocDateDifferECRDate, ECRDate.FormatDDMMYY), Core.Resources.PrintECRCheck, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
                        ECR.DisConnect()
                        connected = False
                        Return
                    End If
                End If
                ECR.DisConnect()
                connected = False

                ' The cash desk's print mode must be numeric. Mode "1" sends a single line of
                ' quantity 1 priced at the national amount; any other numeric mode sends an empty
                ' item list with only the total.
                If Not IsNumeric(DefaultCashDeskRow.ECRPrintMode) Then
                    MessageBox.Show(Core.Resources.ECRInitFailed, Core.Resources.PrintECRCheck, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                    Return
                End If
                Dim CurrentSumma As Decimal = CE_SummaNCC.Value
                Dim items As New List(Of Item)
                If DefaultCashDeskRow.ECRPrintMode = "1" Then
                    Dim item As New Item()
                    ' Register type "2" gets tax group B and a fixed product name; other types get
                    ' a blank tax group and no name.
                    If ECR.ECRType = "2" Then 'Ցարկետ փոքր
                        item.TaxGrp = "B"
                        item.productName = "სექცია 1"
                    Else
                        item.TaxGrp = " "
                    End If
                    item.Qty = 1
                    item.Price = CurrentSumma
                    items.Add(item)
                End If
                DocSumma = CurrentSumma
                ' The document store, the receipt and the second store that records the receipt
                ' number all happen inside one transaction, which is committed only after the
                ' receipt prints.
                Main.BOS.BeginTrans()
                Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraftOrDeleted, .StoreMode = StoreMode.All})
                ECR.Connect()
                connected = True
                ECR.OperatorLogin(ECROperator, ECROperatorPassword)
                loggedIn = True
                ECR.PrintReceipt(items, "", "", DocSumma)
                ECR.OperatorLogout()
                loggedIn = False
                TE_ECRCheckNum.Text = ECR.LastDocNumber
                Doc.ECRCheckNum = TE_ECRCheckNum.Text
                ' The second store writes the receipt number onto the document and adds it to the
                ' document log comment.
                Doc.Store(New StoreRequest With {.DocLogComment = Core.Resources.ECRCheckNum & " - " & TE_ECRCheckNum.Text})
                If Not Main.BOS.ActiveTrans Then
                    Settings.GibraltarLogWarning("Not ActiveTrans before CommitTrans", "CashIn.PrintECRCheck", "System.Info")
                End If
                Main.BOS.CommitTrans()
                ' Reloading disables the receipt button because ECRCheckNum is now set, and
                ' clearing IsChanged prevents a prompt to save the values that were just stored.
                LoadDataToControls()
                IsChanged = False
                UpdateDataViewPanel()
            Catch de As DaisyConnector.DaisyException
                ' Register errors are wrapped in ASException before reporting. Once a connection
                ' was made, the document is reloaded from the database so the form drops the
                ' in-memory receipt number and store changes.
                Settings.ErrorHandler(New ASException(de.Message, de))
                If connected Then
                    ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN))
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                If connected Then
                    ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN))
                End If
            Finally
                ' Cleanup logs out only if the login was not followed by a logout, and disconnects
                ' only an open connection. Any exception raised here is caught and ignored.
                Try
                    If connected Then
                        If loggedIn Then
                            ECR.OperatorLogout()
                        End If
                        ECR.DisConnect()
                    End If
                Catch ex As Exception
                End Try
            End Try
        Else
            ' The exception is raised to the caller; OnF3 catches it and reports it.
            Throw New ASException(Core.Resources.ValidEmptyCash)
        End If
    End Sub

    'Updates Last Document Row State in DataViewPanel
    Private Sub UpdateDataViewPanel()
        ' The panel is found by dvpID; when it is not open, nothing is refreshed.
        Dim DataViewPanel As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
        If DataViewPanel IsNot Nothing Then
            DataViewPanel.Update(Doc.ISN, True)
        End If
    End Sub

    ''' <summary>
    ''' The jump button is always created, but it is added to the ribbon only when the user may open
    ''' the all-documents journal.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
    End Sub
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' The document date is used as both ends of the journal's date range.
        JumpToDocInJournal(Doc.ISN, DocumentType.CashInDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    Protected Overrides Sub FillDocument(sr As StoreRequest)
        With Doc
            .CashDesk = DD_CashDesk.Code
            .DocNum = BE_DocNum.Text
            ' An empty date is stored as Nothing and left for the business object's validation.
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Nothing
            End If
            .CorrSyntAcc = DD_CorrSyntAcc.Code
            If Doc.ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If Doc.ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .CurrCode = DD_CurrCode.Code
            .Summ = CE_Summa.Value
            .SummNCC = CE_SummaNCC.Value
            .PartnerCode = DD_PartnerCode.Code
            .PayerName = CB_PayerName.Text
            .Base = CB_Base.Text
            .Attached = CB_Attached.Text
            ' Hand-edited entries replace the document's list row by row; otherwise the store
            ' request is marked to regenerate entries from the pattern.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each Row As QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(Row)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        With Doc
            ' The counter advances only when the saved number, after trimming, equals the
            ' suggested one. Example: suggested "17" and saved "17" advances it through NextDocNum
            ' and writes it to the cash desk; saved "20" leaves it unchanged.
            If Not String.IsNullOrWhiteSpace(DocNextNumberByCashDesk) AndAlso .DocNum.Trim = DocNextNumberByCashDesk.Trim Then
                DocNextNumberByCashDesk = DocNextNumberByCashDesk.NextDocNum(CommonConst.gLenDocNum)
                Main.BOS.CS.UpdateNextNumberForCashIn(.CashDesk, DocNextNumberByCashDesk)
            End If
            WriteInHistory()
            Dim DataViewPanel As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If DataViewPanel IsNot Nothing Then
                If ImpTransIDUpdateList Is Nothing Then
                    DataViewPanel.Update(.ISN, True)
                Else
                    For Each row In ImpTransIDUpdateList
                        DataViewPanel.Update(row, True)
                    Next
                End If
            End If
        End With
        BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        ' Entries are regenerated on the document without storing it, and the grid is refreshed
        ' only when regeneration reports success.
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps field names to their controls; unknown names return Nothing, as do the analytic names
    ''' when those controls were not created.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Windows.Controls.Control
        Select Case name

            Case "Date"
                Return DC_Date
            Case "DocNum"
                Return BE_DocNum
            Case "CashDesk"
                Return DD_CashDesk
            Case "CorrSyntAcc"
                Return DD_CorrSyntAcc
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "CurrCode"
                Return DD_CurrCode
            Case "Summ"
                Return CE_Summa
            Case "SummNCC"
                Return CE_SummaNCC
            Case "PartnerCode"
                Return DD_PartnerCode
            Case "PayerName"
                Return CB_PayerName
            Case "Base"
                Return CB_Base
            Case "Attached"
                Return CB_Attached
            Case "EntriesEngine", "Entries"
                Return GLE_Entries
            Case Else
                Return Nothing
        End Select
    End Function

    Private Sub BE_PrintECRCheck_Click(sender As Object, e As Windows.RoutedEventArgs) Handles BE_PrintECRCheck.Click
        OnF3()
    End Sub

    Protected Overrides Sub OnF3()
        ' The key works only while the receipt button is enabled, that is, while the document has
        ' no receipt number. Any error from printing, including an empty cash desk, is reported
        ' here.
        If BE_PrintECRCheck.IsEnabled Then
            Try
                PrintECRCheck()
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

End Class
