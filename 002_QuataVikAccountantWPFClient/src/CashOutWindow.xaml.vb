' Runs the dialog for a cash output order. ConstructUI builds the form and wires the entries
' control to a shared PatternParams object. OnNew, OnEdit and OnView push the fields of Doc into
' the controls through LoadDataToControls. Change handlers then keep the national-currency sum,
' the amounts in words and the pattern parameters in step with the user's edits, and FillDocument
' copies the controls back into Doc before it is stored. AfterStore advances the cash desk's next
' outgoing number when the suggested number was used, then refreshes the journal panel. The
' IsProcessingLoadDataToControls flag is the state these methods share: it stays set while values
' are pushed into controls in code, so exchange-rate errors raised by the handlers are not
' reported then.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports CoreResources = QuataVik.Core.Resources
Imports BOResources = QuataVik.Accountant.BusinessObjects.Resources.Resources
Imports DocRow = QuataVik.Accountant.BusinessObjects.CashOut

''' <summary>
''' Uses CashOut as the document row type, so Doc is a CashOut throughout. A new one is created in
''' OnNewAfterSave.
''' </summary>
Public Class CashOutWindow
    Inherits POEntriesDocumentWindow(Of DocRow)
    Private WithEvents DD_CashDesk As DropDownControl
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    ''' <summary>
    ''' This control is not WithEvents. Its DataView is replaced whenever the cash desk changes, so
    ''' the list of correspondent accounts follows the desk's currency.
    ''' </summary>
    Private DD_CorrSyntAcc As DropDownControl
    ''' <summary>
    ''' These two are created only when Doc.ParamAnalyticsCount allows, so either may be Nothing.
    ''' Every access below repeats the same count checks, and their Handles methods bind only once a
    ''' control is assigned.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private TE_Aim As TextEditExt
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents CE_Summa As PopupCalcEditExt
    Private WithEvents CE_SummaNCC As PopupCalcEditExt
    Private SummaValueSpellInfo As InfoMessageControl
    Private SummaNCCValueSpellInfo As InfoMessageControl
    Private WithEvents DD_PartnerCode As DropDownControl
    Private CB_ReceiverName, CB_Base, CB_Appendix As ComboBoxEditExt
    Private TE_NPassport As TextEditExt
    Private WithEvents GLE_Entries As EntriesControl
    ''' <summary>
    ''' Created in ConstructUI and handed to GLE_Entries. The handlers overwrite its date, currency,
    ''' sums, rate and analytics, so pattern-based entries see the values currently on screen.
    ''' </summary>
    Private DocParams As PatternParams
    ''' <summary>
    ''' Always instantiated in AddItemsToRibbon, even without the journal permission. This keeps the
    ''' later IsEnabled assignments from failing on Nothing.
    ''' </summary>
    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' The unit and cent captions passed to STOC for the sum in words. They fall back to a single
    ''' space when the currency is empty, invalid or not found in the cache.
    ''' </summary>
    Private CurrCodeUnitCaption As String = Space(1)
    Private CurrCodeCentCaption As String = Space(1)
    ''' <summary>
    ''' The number suggested by the selected cash desk's NextNumOut. It is empty until a valid desk
    ''' is chosen. SetNextDocumentNumber copies it into BE_DocNum, and AfterStore compares the
    ''' stored number with it.
    ''' </summary>
    Private DocNextNumberByCashDesk As String = ""
    Private CashSyntAccForPattern As String = ""
    ''' <summary>
    ''' Set only while values are written into controls in code; ChangeSummaNCC reads it to suppress
    ''' error reporting.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False

    '*****************************************************************************************************************
    'Կանչվում է բաժանորդագրված ծրագրի կողմից, տվյալների ներմուծման ժամանակ
    Public Property ImpTransIDUpdateList As List(Of Object)

    '*****************************************************************************************************************
    Protected Overrides ReadOnly Property Caption As String
        Get
            Return CoreResources.CashOutputOrder
        End Get
    End Property

    '*****************************************************************************************************************
    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Accounting_Documents_CashOut"
        End Get
    End Property

    '*****************************************************************************************************************
    'Կառուցում է դիալոգի կառուցվածքը. տեղադրում է բոլոր ստորին մակարդակի կառուցիչ տարրերը
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        ' The ribbon must be built before the StoredInDb check just below, because that check
        ' disables the button AddItemsToRibbon creates.
        AddItemsToRibbon()

        If Not Doc.StoredInDb Then
            BarButtonJumpTo.IsEnabled = False
        End If

        DD_CashDesk = AddDropDownControl(Nothing, CoreResources.Cash, True, New Directories.CashesDataView(""), False, HorizontalAlignment.Stretch)
        Dim group1 As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_Date = AddDateControl(group1, CoreResources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        ' The document number is capped at gLenDocNum characters. The magic button raises
        ' MagicClick, handled by BE_DocNum_MagicClick.
        BE_DocNum = AddButtonEditControl(group1, CoreResources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = CoreResources.DocNextNumbers

        Dim group3 As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.GroupBox, Orientation.Vertical, "")
        group3.HorizontalAlignment = HorizontalAlignment.Stretch

        ' The list starts with an empty currency argument. DD_CashDesk_EditValueChanged rebuilds
        ' it with the desk's currency.
        DD_CorrSyntAcc = AddDropDownControl(group3, CoreResources.CorrAcc, False, New ChartOfAccountsListDataView(True, , , "", "", False, True), False, HorizontalAlignment.Stretch)
        ' A count of 0 creates no analytic dropdowns and 2 creates both. Any other nonzero count
        ' creates only the first.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(group3, BOResources.AnalyticGroup1, False, New Directories.AnalyticGroup1ListDataView("", , True), False, HorizontalAlignment.Left)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(group3, BOResources.AnalyticGroup2, False, New Directories.AnalyticGroup2ListDataView("", , True), False, HorizontalAlignment.Left)
            End If
        End If
        DD_CurrCode = AddDropDownControl(group3, CoreResources.Curr, True, New CurrencyDataView(True, False, ""), False, HorizontalAlignment.Stretch)
        ' Read-only because the currency always comes from the cash desk, or from Doc when
        ' loading.
        DD_CurrCode.IsReadOnly = True

        Dim group6 As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.GroupBox, Orientation.Horizontal, CoreResources.Summa)
        group6.HorizontalAlignment = HorizontalAlignment.Stretch
        CE_Summa = AddNumericControl(group6, BOResources.WithCurr, True, 16, 2, False, True, HorizontalAlignment.Left)
        SummaValueSpellInfo = AddInfoMessageControl(group6, String.Empty, "copy_16.png", HorizontalAlignment.Left, VerticalAlignment.Center)
        SummaValueSpellInfo.MessageTitle = CoreResources.SummaInWords
        CE_SummaNCC = AddNumericControl(group6, BOResources.NCOnly, True, 16, 2, False, True, HorizontalAlignment.Left)
        SummaNCCValueSpellInfo = AddInfoMessageControl(group6, String.Empty, "copy_16.png", HorizontalAlignment.Left, VerticalAlignment.Center)
        SummaNCCValueSpellInfo.MessageTitle = CoreResources.SummaInWords

        Dim group7 As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.GroupBox, Orientation.Vertical, "")
        group7.HorizontalAlignment = HorizontalAlignment.Stretch
        DD_PartnerCode = AddDropDownControl(group7, CoreResources.Partner, False, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True, HorizontalAlignment.Stretch)
        Dim Keys As IEnumerable(Of String)

        ' Only the captions of the STDCOMM pairs are kept. Keys is a deferred LINQ query over
        ' PairsList and is passed to all three combo boxes as suggestions.
        Dim PairsList As List(Of CodeCaptionPairsRow) = BOS.Cache.CodeCaptionCache("STDCOMM").GetList()
        Keys = PairsList.Select(Function(row) row.Caption)
        CB_ReceiverName = AddComboBoxControl(group7, CoreResources.RecTO, 50, True, Keys, HorizontalAlignment.Stretch)
        TE_Aim = AddStringControl(group7, BOResources.AimPass, False, 50, HorizontalAlignment.Stretch)
        CB_Base = AddComboBoxControl(group7, CoreResources.Base, 255, False, Keys, HorizontalAlignment.Stretch)
        CB_Appendix = AddComboBoxControl(group7, BOResources.Appendix, 50, False, Keys, HorizontalAlignment.Stretch)
        TE_NPassport = AddStringControl(group7, BOResources.NPassport, False, 50, HorizontalAlignment.Stretch)

        ' The collapsed group shows names from BOS.Params as read-only text. FillDocument never
        ' reads them, so they are not stored with the document.
        Dim group8 As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.GroupBox, Orientation.Vertical, CoreResources.Additional)
        group8.IsCollapsible = True
        group8.IsCollapsed = True
        Dim TE_Manager As TextEditExt = AddStringControl(group8, CoreResources.Manager, False, 50, HorizontalAlignment.Stretch)
        TE_Manager.IsReadOnly = True
        TE_Manager.EditValue = BOS.Params.ManagerName
        Dim TE_ChAccPost As TextEditExt = AddStringControl(group8, CoreResources.ChAccPost1, False, 50, HorizontalAlignment.Stretch)
        TE_ChAccPost.IsReadOnly = True
        TE_ChAccPost.EditValue = BOS.Params.ChiefAccountantName
        Dim TE_CashierFrom As TextEditExt = AddStringControl(group8, BOResources.CashierFrom, False, 50, HorizontalAlignment.Stretch)
        TE_CashierFrom.IsReadOnly = True
        TE_CashierFrom.EditValue = BOS.Params.CashierName

        GLE_Entries = AddEntriesControl(Nothing, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

        ' Starts from the environment's current date and the national currency code. The change
        ' handlers replace both once the date and currency controls get values.
        DocParams = New PatternParams(Settings.HostingEnvironment().CurrentDate, BOS.NCC())
        GLE_Entries.DocParams = DocParams

        'Դիալոգային պատուհանի սահմանային չափս
        MinWidth = SizeCalculator.Width(610)
        MinHeight = SizeCalculator.Height(250)

        ' RegistryKey is set before RestoreSettings so the size saved for this document type is
        ' restored, with 700 by 550 passed as the size arguments.
        RegistryKey = DocumentType.CashOutDoc.ToString()
        RestoreSettings(700, 550)
    End Sub

    '*****************************************************************************************************************
    'Բացում է դիալոգը նոր փաստաթղթի լրացման համար 
    Protected Overrides Sub OnNew()

        MyBase.OnNew()

        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of EntriesRow)()

        LoadDataToControls()

        ' Set after LoadDataToControls so a new document always shows the current date whatever
        ' Doc carried. With the flag clear, the date handler recomputes the NCC sum and
        ' DocParams.ParamDate.
        DC_Date.EditValue = CDate(Settings.HostingEnvironment().CurrentDate)

        ' A default cash desk is chosen only when Doc loaded neither a receiver name nor a nonzero
        ' sum.
        If String.IsNullOrWhiteSpace(CB_ReceiverName.EditValue) AndAlso CE_Summa.Value = 0 Then

            Dim row As CashesRow = GetDefaultCashDeskRow("")
            If Not row Is Nothing Then
                ' Setting the desk fires its handler, which clears the currency and then sets it
                ' from the desk. The currency is then set again from the same row. The flag keeps
                ' rate lookup errors from these cascades silent.
                IsProcessingLoadDataToControls = True

                DD_CashDesk.Code = row.Code
                DD_CurrCode.Code = row.Curr

                IsProcessingLoadDataToControls = False
            End If
        End If

        ' Copies the suggestion that the cash desk handler has just filled in. If no default desk
        ' was found, the suggestion is empty.
        SetNextDocumentNumber()

        SetFocusOnActivation = DC_Date

    End Sub

    Protected Overrides Function AllowNewAfterSave() As Boolean
        ' During an import (ImpTransIDUpdateList set) the window does not start a new document
        ' after saving.
        Return ImpTransIDUpdateList Is Nothing
    End Function

    '*****************************************************************************************************************
    Protected Overrides Sub OnNewAfterSave()
        ' Doc is replaced before the base call so the base works on the new CashOut. The number
        ' comes from DocNextNumberByCashDesk, which AfterStore has already advanced.
        Doc = New CashOut(BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        CE_Summa.EditValue = 0D
        CE_SummaNCC.EditValue = 0D
        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of EntriesRow)()
        GLE_Entries.cmbPatterns.Code = ""
        ' The new document is not stored yet, so there is nothing to jump to in the journal.
        BarButtonJumpTo.IsEnabled = False
    End Sub


    '*****************************************************************************************************************
    'Բացում է դիալոգը փաստաթղթի խմբագրման համար
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ' Editing starts on the number field, while a new document starts on the date.
        SetFocusOnActivation = BE_DocNum

        'Write to History
        WriteInHistory()
    End Sub

    '*****************************************************************************************************************
    'Բացում է դիալոգը փաստաթղթի դիտման համար
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()

        ' The manager, accountant and cashier boxes are already read-only from ConstructUI, and
        ' DD_CurrCode is always read-only.
        DD_CashDesk.IsReadOnly = True
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DD_CorrSyntAcc.IsReadOnly = True
        ' The same guard as in ConstructUI, because the analytic controls may not exist.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CE_Summa.IsReadOnly = True
        CE_SummaNCC.IsReadOnly = True
        TE_Aim.IsReadOnly = True
        DD_PartnerCode.IsReadOnly = True
        CB_ReceiverName.IsReadOnly = True
        CB_Base.IsReadOnly = True
        CB_Appendix.IsReadOnly = True
        TE_NPassport.IsReadOnly = True

        GLE_Entries.IsReadOnly = True

    End Sub

    '*****************************************************************************************************************
    Private Sub LoadDataToControls()
        ' Every assignment below fires the change handlers, and the order matters. The number is
        ' set after the cash desk because the desk handler overwrites BE_DocNum with the desk's
        ' suggestion. The currency is set after the desk so the stored code replaces the desk's
        ' one.
        IsProcessingLoadDataToControls = True

        With Doc
            DC_Date.EditValue = .DocDate
            DD_CashDesk.Code = .CashDesk
            BE_DocNum.EditValue = .DocNum
            DD_CorrSyntAcc.Code = .CorrSyntAcc
            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            DD_CurrCode.Code = .CurrCode
            ' Setting Summa recomputes the NCC sum from the rate of the date. The next line then
            ' restores the stored SummNCC, so a saved document keeps its own amount. For example,
            ' a stored 97695.00 stays even if the rate has since changed.
            CE_Summa.EditValue = .Summ
            CE_SummaNCC.EditValue = .SummNCC
            TE_Aim.EditValue = .Aim
            DD_PartnerCode.Code = .PartnerCode
            CB_ReceiverName.EditValue = .ReceiverName
            CB_Base.EditValue = .Base
            CB_Appendix.EditValue = .Appendix
            TE_NPassport.EditValue = .NPassport

            Dim newEntriesList As New List(Of EntriesRow)
            ' The grid gets the results of Clone(Doc) for each stored entry, not the stored list
            ' itself. Grid edits reach Doc only through FillDocument.
            For Each storedRow In .GetStoredEntriesList
                newEntriesList.Add(storedRow.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = newEntriesList
        End With

        IsProcessingLoadDataToControls = False
    End Sub


    '*****************************************************************************************************************
    Private Sub DD_PartnerCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_PartnerCode.EditValueChanged
        ' Acts only for a nonempty partner code that validates. Clearing the partner leaves the
        ' receiver name and passport as they were.
        If Not String.IsNullOrWhiteSpace(DD_PartnerCode.Code) _
            AndAlso DD_PartnerCode.DoValidate() Then
            ' The receiver name is taken from the dropdown's Comment, and the passport from the
            ' partner cache row.
            CB_ReceiverName.EditValue = DD_PartnerCode.Comment
            CB_ReceiverName.DoValidate()

            Dim row As PartnersCacheRow = BOS.Cache.Partners().GetPartnerByCode(DD_PartnerCode.Code, True)
            TE_NPassport.EditValue = row.Passport
            TE_NPassport.DoValidate()
        End If
    End Sub

    '*****************************************************************************************************************
    Private Sub DD_CashDesk_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_CashDesk.EditValueChanged
        ' The currency, number suggestion and cash account are cleared first, so an empty or
        ' unknown desk leaves them empty. This also blanks BE_DocNum through
        ' SetNextDocumentNumber.
        DD_CurrCode.Code = ""
        DocNextNumberByCashDesk = ""
        CashSyntAccForPattern = ""
        If Not String.IsNullOrWhiteSpace(DD_CashDesk.Code) Then
            Dim rowc As CashesRow = BOS.Cache.Cashes().GetCashByCode(DD_CashDesk.Code)
            If Not rowc Is Nothing Then
                With rowc
                    CashSyntAccForPattern = .SyntAcc
                    DD_CurrCode.Code = .Curr
                    DocNextNumberByCashDesk = .NextNumOut

                    ' Narrows the correspondent accounts to the desk's currency. The current
                    ' account is then revalidated against the new list.
                    DD_CorrSyntAcc.DataView = New ChartOfAccountsListDataView(True, , , "", .Curr, False, True)
                    DD_CorrSyntAcc.DoValidate()
                End With
            End If
        End If
        ' Runs even when the currency was cleared, so the required-field check on the currency
        ' shows.
        DD_CurrCode.DoValidate()

        ' Replaces whatever number the user typed with the new desk's suggestion.
        SetNextDocumentNumber()
    End Sub

    '*****************************************************************************************************************
    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        CurrCodeUnitCaption = Space(1)
        CurrCodeCentCaption = Space(1)
        ' The national currency uses the Dram and Luma captions. Another code takes UnitName and
        ' CentName from the currency cache only if it validates and is found.
        If DD_CurrCode.Code = BOS.NCC() Then
            CurrCodeUnitCaption = BOResources.Dram
            CurrCodeCentCaption = BOResources.Luma
        ElseIf Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) Then
            If DD_CurrCode.DoValidate() Then
                Dim row As CurrencyRow = BOS.Cache.Currencies().GetCurrencyByCode(DD_CurrCode.Code, True)
                If Not row Is Nothing Then
                    With row
                        CurrCodeUnitCaption = .UnitName
                        CurrCodeCentCaption = .CentName
                    End With
                End If
            End If
        End If

        ChangeSummaNCC()
        ' Falls back to BOS.NCC() when the inner code is empty or fails validation, so the pattern
        ' always receives a currency code.
        DocParams.ParamCURCode = If(String.IsNullOrWhiteSpace(CStr(DD_CurrCode.InnerCodeEdit.EditValue)) OrElse Not DD_CurrCode.DoValidate(), BOS.NCC(), CStr(DD_CurrCode.InnerCodeEdit.EditValue))
    End Sub

    '*****************************************************************************************************************
    Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        ' Only a valid, nonempty date recomputes the NCC sum and updates ParamDate; otherwise both
        ' keep their previous values.
        If DC_Date.DoValidate() AndAlso DC_Date.EditValue.HasValue() Then
            ChangeSummaNCC()
            DocParams.ParamDate = DC_Date.EditValue.Value
        End If
    End Sub

    '*****************************************************************************************************************
    Private Sub CE_Summa_EditValueChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles CE_Summa.EditValueChanged
        ChangeSummaNCC()
        'Փոփոխելու դեպքում սովորական սյունյկի փոխարտարժույթական արժեքը
        DocParams.ParamSumCUR = CDec(CE_Summa.EditValue)
    End Sub


    '*****************************************************************************************************************
    Private Sub CE_SummaNCC_EditValueChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles CE_SummaNCC.EditValueChanged
        ' The NCC sum is always spelled out in Dram and Luma, whatever the document currency. The
        ' message is cleared when the value fails validation.
        SummaNCCValueSpellInfo.Message = If(CE_SummaNCC.DoValidate(), CDec(CE_SummaNCC.EditValue).STOC(BOResources.Dram, BOResources.Luma, True, False), "")
        'Փոփոխելու դեպքում փոխարտարժույթական սյունյկի ՀՀ դրամային արժեքը
        DocParams.ParamSumNDE = CDec(CE_SummaNCC.EditValue)

    End Sub


    '*****************************************************************************************************************
    Private Sub ChangeSummaNCC()
        ' The rate path runs only for a nonempty foreign currency with a valid date and currency.
        ' Every other case falls to the Else branch, which mirrors Summa.
        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.Code <> BOS.NCC() AndAlso DC_Date.DoValidate() AndAlso DD_CurrCode.DoValidate Then
            Dim kurs As Decimal, nom As Decimal
            Try
                Dim row As CurrencyRow = BOS.Cache.Currencies().GetCurrencyByCode(DD_CurrCode.Code, True)
                If Not row Is Nothing Then
                    With row
                        Dim rateDate As Date = Date.MinValue
                        ' Fills kurs and nom for the currency at the document date; rateDate
                        ' receives the date of the rate found.
                        BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value, kurs, nom, rateDate)

                        ' With nom at 0 the division is skipped, and CE_SummaNCC and ParamCourse
                        ' keep their previous values. For example, Summa 250.50 with kurs 390 and
                        ' nom 1 gives 97695.00 and a course of 390.
                        If nom <> 0 Then
                            CE_SummaNCC.EditValue = (CE_Summa.Value * kurs / nom).RoundAs(2)
                            DocParams.ParamCourse = kurs / nom
                        End If

                    End With

                End If
            Catch ex As Exception
                ' Rate lookup failures during LoadDataToControls, or during the default desk setup
                ' in OnNew, are swallowed. At any other time they go to the error handler.
                If Not IsProcessingLoadDataToControls Then
                    Settings.ErrorHandler(ex)
                End If
            End Try

            'Փոխարտարժույթի դեպքում ՀՀ դրամային սյունյակը՝ ընթեռնվող անելու համար
            CE_SummaNCC.IsReadOnly = False
        Else
            ' For the national currency, an empty code or an invalid date or currency, the NCC sum
            ' copies Summa and is locked.
            CE_SummaNCC.EditValue = CE_Summa.EditValue
            CE_SummaNCC.IsReadOnly = True
        End If

        ' Runs in both branches, so the sum in words always uses the currency captions current at
        ' this point.
        SummaValueSpellInfo.Message = If(CE_Summa.DoValidate(), CDec(CE_Summa.EditValue).STOC(CurrCodeUnitCaption, CurrCodeCentCaption, True, False), "")
        CE_SummaNCC.DoValidate()
    End Sub

    '*****************************************************************************************************************
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        ' Clears a pending validation error on the number before it is replaced.
        If BE_DocNum.IsEditorActive Then
            BE_DocNum.ClearError()
        End If

        ' The cache is re-read so the desk's latest NextNumOut is used. An unknown desk keeps the
        ' previous suggestion.
        Dim cashrow As CashesRow = BOS.Cache.Cashes().GetCashByCode(DD_CashDesk.Code)
        If Not cashrow Is Nothing Then
            DocNextNumberByCashDesk = cashrow.NextNumOut
        End If

        SetNextDocumentNumber()

        BE_DocNum.DoValidate()
        ' Selecting all lets typing replace the suggested number directly.
        BE_DocNum.SelectAll()
    End Sub

    '*****************************************************************************************************************
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = DocNextNumberByCashDesk
    End Sub

    '*****************************************************************************************************************
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        ' Fires only when the analytic control exists, so ParamAnalyticGroup1 otherwise keeps its
        ' initial value.
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    '*****************************************************************************************************************
    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    '*****************************************************************************************************************
    'Նախադիտում
    Protected Overrides Sub onPrintPreview(template As PrintTemplate, mode As PrintMode)

        ' A document that is unsaved, a draft or deleted is previewed with PartnerID set to -1 on
        ' Doc itself.
        If Not Doc.StoredInDb OrElse Doc.IsDraftOrDeleted Then
            Doc.PartnerID = -1
        End If
        PrintPreview(Doc, template, mode)

    End Sub
    '*****************************************************************************************************************
    'Որոշում է որ նախադիտման ձևանմուշները ցուցադրել է արդյոք փաստաթղթի բացումից առաջ
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function
    'Որոշում է որ նախադիտման ձևանմուշները ցուցադրել է արդյոք փաստաթղթի բացումից հետո՝ նոր գրառելու ժամանակ
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As System.Collections.Generic.List(Of PrintTemplate)
        ' Both the template list and the default come from the "D" template cache for this
        ' document type.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.CashOutDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.CashOutDoc, "")
    End Function

    Private Sub AddItemsToRibbon()
        ' Created before the permission check so the field is never Nothing. It is placed in the
        ' ribbon only when the user may open the all-documents journal.
        BarButtonJumpTo = New BarButtonItem

        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then

            AddRibbonPageGroupActions()

            With BarButtonJumpTo
                .Content = CoreResources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With

            ' Two links to the same button, one in the actions group and one on the quick toolbar,
            ' so both share its IsEnabled state.
            RibbonPageGroupActions.ItemLinks().Add(BarButtonJumpTo.CreateLink())
            Ribbon.ToolbarItemLinks().Add(BarButtonJumpTo.CreateLink())

        End If
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the journal filtered to the document's own date as both start and end, so that the
        ' row with this ISN can be found.
        JumpToDocInJournal(Doc.ISN, DocumentType.CashOutDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .CashDesk = DD_CashDesk.Code
            ' Text is used here rather than EditValue, so the number is stored as displayed.
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue() Then
                .DocDate = DC_Date.EditValue.Value
            Else
                ' An empty date is stored as DateTime.MinValue, never as Nothing.
                .DocDate = DateTime.MinValue
            End If

            .CorrSyntAcc = DD_CorrSyntAcc.Code
            ' Analytics are written only for the controls that exist; Doc's other analytic fields
            ' keep their values.
            If .ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .CurrCode = DD_CurrCode.Code
            .Summ = CE_Summa.Value
            .SummNCC = CE_SummaNCC.Value
            .Aim = TE_Aim.Text
            .PartnerCode = DD_PartnerCode.Code
            .ReceiverName = CB_ReceiverName.Text
            .Base = CB_Base.Text
            .Appendix = CB_Appendix.Text
            .NPassport = TE_NPassport.Text

            ' Manually edited entries replace Doc's list one by one. In any other state the store
            ' request is told to regenerate the entries from the pattern.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each entry In GLE_Entries.EntriesRows
                    .AddNewEntry(entry)
                Next
            Else
                sr.RegenerateEntries = True
            End If

        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)

        With Doc

            ' The counter advances only when the stored number, after trimming, equals the
            ' suggestion. In that case NextDocNum computes the next value at gLenDocNum length and
            ' it is saved for this cash desk. A number typed by the user leaves the counter
            ' unchanged.
            If Not String.IsNullOrWhiteSpace(DocNextNumberByCashDesk) AndAlso .DocNum.Trim = DocNextNumberByCashDesk.Trim Then
                DocNextNumberByCashDesk = DocNextNumberByCashDesk.NextDocNum(CommonConst.gLenDocNum)
                BOS.CS.UpdateNextNumberForCashOut(.CashDesk, DocNextNumberByCashDesk)
            End If

            WriteInHistory()

            ' Refreshes the calling journal panel, if it is still open. It updates this document's
            ' ISN normally, or each item of ImpTransIDUpdateList during an import.
            Dim dvp As DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
            If dvp IsNot Nothing Then
                'Ներկայացվող գծիկի նկարագրումը
                If ImpTransIDUpdateList Is Nothing Then
                    dvp.Update(.ISN, True)
                Else
                    For Each Params In ImpTransIDUpdateList
                        dvp.Update(Params, True)
                    Next
                End If
            End If
        End With

        ' The document now exists in the database, so jumping to it becomes possible.
        BarButtonJumpTo.IsEnabled = True

    End Sub


    '*****************************************************************************************************************
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        ' The entries are rebuilt without saving. The grid is reloaded only when regeneration
        ' reports success.
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        ' Unlike LoadDataToControls, the grid here gets Doc's stored list directly rather than the
        ' results of Clone.
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    Protected Overrides Function ControlByName(ByVal name As String) As Control
        ' Maps document field names to their controls. Unknown names give Nothing, and so do the
        ' analytic names whose controls were not created. Both "EntriesEngine" and "Entries" map
        ' to the entries grid.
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
            Case "Aim"
                Return TE_Aim
            Case "PartnerCode"
                Return DD_PartnerCode
            Case "ReceiverName"
                Return CB_ReceiverName
            Case "Base"
                Return CB_Base
            Case "Appendix"
                Return CB_Appendix
            Case "NPassport"
                Return TE_NPassport
            Case "EntriesEngine", "Entries"
                Return GLE_Entries
            Case Else
                Return Nothing
        End Select

    End Function

End Class
