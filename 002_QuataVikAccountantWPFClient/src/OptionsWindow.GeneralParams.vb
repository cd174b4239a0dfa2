' Builds the "General" page of the options window and the list of document-number parameters.
' FillGeneralParams creates each editor as a LayoutItemWithRequired, stores it in a dictionary
' under a string key, and then places the items into layout groups under GeneralRekv by looking
' those keys up. Its case 8 calls FillOptionsList, which fills the GeneralParamsList member from
' InitGeneralList and turns it into a checkbox list. The bGeneralParamsLoaded flag makes the page
' build only once per window. InitDocNumsList is independent and returns one ParamValues per
' numbered document type the user can access.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Extensions
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports AppUpdate
Imports DaisyConnector

Partial Public Class OptionsWindow
    Inherits DevExpress.Xpf.Core.DXWindow


#Region "Fields"

#End Region

#Region "General parameters"

    ''' <summary>
    ''' Builds every General-page control from the current BOS.Params and BOS.CoreParams values and
    ''' adds the finished groups to GeneralRekv. It runs in two phases: a loop that creates the
    ''' items by key, then a layout pass that fetches the items by those same keys.
    ''' </summary>
    Private Sub FillGeneralParams()

        ' Holds the items until they are arranged. Each key is also set as the Name of the item's
        ' editor, and the layout code below reads items back by key, so a renamed key must be
        ' renamed in both places.
        Dim list As New Dictionary(Of String, QuataVik.Core.UI.LayoutItemWithRequired)

        ' HelpID is set before the loaded check, so returning to this page updates the help topic
        ' even when the controls already exist.
        HelpID = "Options_General"

        ' Stops a second call from adding a duplicate set of groups to GeneralRekv.
        If bGeneralParamsLoaded Then
            Exit Sub
        End If
        ' The loop runs from 0 through this value inclusive, which gives nine passes, one for each
        ' Case 0 to 8. A new control needs this bound raised and a matching Case added.
        Dim RecursiveCount As Integer = 8

        For Li As Integer = 0 To RecursiveCount
            Dim item As New LayoutItemWithRequired()
            Dim dateBegin As DateEditControl
            Dim dateEnd As DateEditControl
            Dim ListName As String
            Select Case Li
                ' The work-period start date is the only item marked as required. Users who are
                ' not admins can see both dates but cannot edit them, because the item and the
                ' editor are each set read-only.
                Case 0
                    item.Label = QuataVik.Core.Resources.OptionWorkPeriod
                    item.IsQuatavikRequired = True
                    dateBegin = CreateDateControl(False, True)
                    dateBegin.EditValue = BOS.Params.DateBegin(-1)
                    dateBegin.Name = "DateBegin"
                    ListName = "DateBegin"
                    item.Content = dateBegin
                    item.HorizontalAlignment = HorizontalAlignment.Left
                    If Not BOS.IsAdmin Then
                        item.IsReadOnly = True
                        dateBegin.IsReadOnly = True
                    End If
                ' The period end has no label of its own. It is placed on the same row, directly
                ' after the DateBegin item, so it reads as the second half of that row.
                Case 1
                    dateEnd = CreateDateControl(False, True)
                    dateEnd.EditValue = BOS.Params.DateEnd(-1)
                    dateEnd.Name = "DateEnd"
                    ListName = "DateEnd"
                    item.Content = dateEnd
                    item.HorizontalAlignment = HorizontalAlignment.Left
                    If Not BOS.IsAdmin Then
                        item.IsReadOnly = True
                        dateEnd.IsReadOnly = True
                    End If
                Case 2
                    item.Label = QuataVik.Core.Resources.OptionsLang
                    ' The order of the items matters, because the selection below is chosen by
                    ' index. Armenia localization gives [Armenian, English]. Georgia gives
                    ' [Georgian, English, Armenian]. Any other localization gives [Georgian,
                    ' English].
                    Dim langBox As New ComboBox
                    Dim langs = New BindingList(Of LanguageItem)
                    If SettingsHelper.Localization = Localizations.Armenia Then
                        langs.Add(New LanguageItem() _
                                       With {.Caption = QuataVik.Core.Resources.Armenian, .Tag = "HY-AM", .ItemImage = Settings.GetImage("flag_armenia_16.png", False, "")})
                    Else
                        langs.Add(New LanguageItem() _
                                       With {.Caption = QuataVik.Core.Resources.Georgian, .Tag = "KA-GE", .ItemImage = Settings.GetImage("flag_Georgia_16.png", False, "")})
                    End If
                    langs.Add(New LanguageItem() _
                                   With {.Caption = QuataVik.Core.Resources.English, .Tag = "EN-US", .ItemImage = Settings.GetImage("flag_great_britain_16.png", False, "")})
                    If SettingsHelper.Localization = Localizations.Georgia Then
                        langs.Add(New LanguageItem() _
                                   With {.Caption = QuataVik.Core.Resources.Armenian, .Tag = "HY-AM", .ItemImage = Settings.GetImage("flag_armenia_16.png", False, "")})
                    End If
                    langBox.ItemTemplate = Resources("LanguageTemplate")
                    langBox.ItemsSource = langs
                    ListName = "Lang"
                    langBox.Name = ListName
                    ' Maps the current culture name, upper-cased, to a position in the list built
                    ' above. For example, Georgia localization with culture "hy-am" becomes
                    ' "HY-AM" and selects index 2 (Armenian), while any culture not listed selects
                    ' index 1 (English).
                    If SettingsHelper.Localization = Localizations.Armenia Then
                            If UCase(Settings.GetCurrentCultureName(True)) = "HY-AM" Then
                                langBox.SelectedIndex = 0
                            Else
                                langBox.SelectedIndex = 1
                            End If
                        Else
                            Select Case UCase(Settings.GetCurrentCultureName(True))
                                Case "KA-GE"
                                    langBox.SelectedIndex = 0
                                Case "HY-AM"
                                    langBox.SelectedIndex = 2
                                Case Else
                                    langBox.SelectedIndex = 1
                            End Select
                    End If
                    item.Content = langBox
                Case 3
                    item.Label = QuataVik.Core.Resources.OptionsVAT
                    Dim VatEdit As New TextEdit()
                    VatEdit.Name = "Vat"
                    ' A numeric mask with "P2" formats the value as a percentage with two
                    ' decimals. MaskUseAsDisplayFormat keeps that format while the field is not
                    ' being edited.
                    VatEdit.MaskType = DevExpress.Xpf.Editors.MaskType.Numeric
                    VatEdit.Mask = "P2"
                    VatEdit.MaskUseAsDisplayFormat = True
                    VatEdit.Text = BOS.Params.VAT()
                    VatEdit.SelectAllOnGotFocus = True
                    ListName = "Vat"
                    item.Content = VatEdit
                    ' Admin gating here disables the whole item, whereas the dates above stay
                    ' enabled but are read-only.
                    item.IsEnabled = BOS.IsAdmin
                    item.HorizontalAlignment = HorizontalAlignment.Left
                Case 4
                    item.Label = QuataVik.Core.Resources.CostWithInVAT
                    Dim inVatEdit As New TextEdit()
                    ListName = "InVat"
                    inVatEdit.Name = ListName
                    inVatEdit.MaskType = DevExpress.Xpf.Editors.MaskType.Numeric
                    inVatEdit.Mask = "P2"
                    inVatEdit.MaskUseAsDisplayFormat = True
                    inVatEdit.SelectAllOnGotFocus = True
                    ' The editor is always created, but it gets a value only under Armenia
                    ' localization. The layout pass below adds it to the page only in that same
                    ' case.
                    If SettingsHelper.Localization = Localizations.Armenia Then
                        inVatEdit.Text = BOS.Params.VATIncluded()
                    End If
                    item.Content = inVatEdit
                    item.IsEnabled = BOS.IsAdmin
                    item.HorizontalAlignment = HorizontalAlignment.Left
                Case 5
                    item.Label = QuataVik.Core.Resources.ConfirmWhenClosingWindow
                    Dim closeWindowConfirmation As New CheckEdit()
                    ListName = "AskCloseWindow"
                    closeWindowConfirmation.Name = ListName
                    ' This setting and the two checkboxes after it are read per user through
                    ' BOS.UserId. They are always enabled, unlike the admin-only VAT fields.
                    closeWindowConfirmation.IsChecked = BOS.CoreParams.QuestWhenCloseWind(BOS.UserId)
                    item.Content = closeWindowConfirmation
                    item.IsEnabled = True
                    item.HorizontalAlignment = HorizontalAlignment.Left
                Case 6
                    ' The resource text takes vbCrLf as its {0} argument. When the line break ends
                    ' up at the end of the text, only the part before the first CR is kept. For
                    ' example, "Spreadsheet mode{0}" becomes "Spreadsheet mode" followed by CRLF,
                    ' and is then trimmed to "Spreadsheet mode".
                    Dim sSpreadsheetModeCaption As String = String.Format(QuataVik.Core.Resources.SpreadSheetMode, vbCrLf)
                    If sSpreadsheetModeCaption.EndsWith(vbCrLf) Then
                        sSpreadsheetModeCaption = sSpreadsheetModeCaption.Split(vbCr)(0)
                    End If
                    item.Label = sSpreadsheetModeCaption
                    Dim SpreadsheetModeCheck As New CheckEdit()
                    ListName = "SpreadsheetMode"
                    SpreadsheetModeCheck.Name = ListName
                    SpreadsheetModeCheck.IsChecked = BOS.CoreParams.SpreadsheetMode(BOS.UserId)
                    item.Content = SpreadsheetModeCheck
                    item.IsEnabled = True
                    item.HorizontalAlignment = HorizontalAlignment.Left
                Case 7
                    ' Uses the same caption trimming as the spreadsheet-mode caption above.
                    Dim sFilterPopupModeExcelCaption As String = String.Format(QuataVik.Core.Resources.FilterPopupModeExcel, vbCrLf)
                    If sFilterPopupModeExcelCaption.EndsWith(vbCrLf) Then
                        sFilterPopupModeExcelCaption = sFilterPopupModeExcelCaption.Split(vbCr)(0)
                    End If
                    item.Label = sFilterPopupModeExcelCaption
                    Dim FilterPopupModeExcelCheck As New CheckEdit()
                    ListName = "FilterPopupModeExcel"
                    FilterPopupModeExcelCheck.Name = ListName
                    FilterPopupModeExcelCheck.IsChecked = BOS.CoreParams.FilterPopupModeExcel(BOS.UserId)
                    item.Content = FilterPopupModeExcelCheck
                    item.IsEnabled = True
                    item.HorizontalAlignment = HorizontalAlignment.Left
                Case 8
                    ' This local variable hides the GeneralParamsList member within this Case
                    ' only. FillOptionsList fills that member as a side effect of building the
                    ' checkbox list.
                    Dim GeneralParamsList As ListBoxEdit = FillOptionsList()
                    GeneralParamsList.ShowCustomItems = False
                    GeneralParamsList.Name = "List"
                    item.Content = GeneralParamsList
                    ListName = "List"
                    item.HorizontalAlignment = HorizontalAlignment.Stretch
                Case Else
                    ListName = Li
            End Select
            ' Dictionary.Add throws an exception on a duplicate key, so every Case must produce a
            ' distinct ListName.
            list.Add(ListName, item)
        Next

        ' The left column is vertical. Its first row is a horizontal group holding the two dates
        ' and the period button.
        Dim leftPart As LayoutGroup = CreateGroup(Orientation.Vertical, String.Empty, LayoutGroupView.Group, HorizontalAlignment.Stretch)
        Dim leftTopPart As LayoutGroup = CreateGroup(Orientation.Horizontal, String.Empty, LayoutGroupView.Group, HorizontalAlignment.Stretch)
        With leftTopPart.Children
            .Add(list("DateBegin"))
            .Add(list("DateEnd"))
            ' The period button is handed the two date editors directly, so that picking a period
            ' fills both the start and the end date.
            Dim datePeriodButton = New SpecialDateButton()
            datePeriodButton.DateControl = list("DateBegin").Content
            datePeriodButton.DatePeriodEndControl = list("DateEnd").Content
            ' The button sits in its own left-aligned group with a 15-unit left margin, which
            ' keeps it from stretching and separates it from the end-date editor.
            Dim leftTopSecondDiscountThirdPart As LayoutGroup = CreateGroup(Orientation.Horizontal, String.Empty, LayoutGroupView.Group, HorizontalAlignment.Left)
            leftTopSecondDiscountThirdPart.Margin = New Thickness(15, 0, 0, 0)
            leftTopSecondDiscountThirdPart.Children.Add(datePeriodButton)
            .Add(leftTopSecondDiscountThirdPart)
        End With
        leftPart.Children.Add(leftTopPart)
        With leftPart.Children
            .Add(list("Lang"))
            .Add(list("Vat"))
            ' Matches the Armenia-only value load in Case 4. In other localizations the InVat item
            ' is built but never shown.
            If SettingsHelper.Localization = Localizations.Armenia Then
                .Add(list("InVat"))
            End If
            .Add(list("AskCloseWindow"))
            .Add(list("SpreadsheetMode"))
            .Add(list("FilterPopupModeExcel"))
            .Add(list("List"))
        End With
        ' The left column is added to GeneralRekv before the two collapsible group boxes, so it
        ' appears first on the page.
        GeneralRekv.Children.Add(leftPart)

        ' Two drop-down selectors, keyed by their parameter names, for export options. The group
        ' starts collapsed.
        Dim exportOptions As LayoutGroup = CreateGroup(Orientation.Vertical, QuataVik.Core.Resources.RSGEExportOptions, LayoutGroupView.GroupBox, HorizontalAlignment.Stretch)
        With exportOptions.Children
            .Add(AddDropDown(QuataVik.Accountant.BusinessObjects.Resources.Resources.ExportAsMaterialCode, BOS.Params.RSGEExportAsMaterialCodes, True, "RSGEExportAsMaterialCodes", New RSGEExportAsMaterialCodesDataView, True, LayoutItemLabelPosition.Left, Nothing))
            .Add(AddDropDown(QuataVik.Accountant.BusinessObjects.Resources.Resources.ExportAsMaterialName, BOS.Params.RSGEExportAsMaterialNames, True, "RSGEExportAsMaterialNames", New RSGEExportAsMaterialNamesDataView, True, LayoutItemLabelPosition.Left, Nothing))
        End With
        exportOptions.IsCollapsible = True
        exportOptions.IsCollapsed = True
        GeneralRekv.Children.Add(exportOptions)

        ' The analytics settings receive BOS.IsAdmin in the same way the admin-gated items above
        ' do. The EntriesWithBand caption gets vbCrLf as its {0} argument, the same as the
        ' checkbox captions, but here it is not trimmed. The group starts collapsed.
        Dim analytics As LayoutGroup = CreateGroup(Orientation.Vertical, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroups, LayoutGroupView.GroupBox, HorizontalAlignment.Stretch)
        With analytics.Children
            .Add(AddSpinControl(QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroupsCount, BOS.Params.AnalyticsCount, BOS.IsAdmin, "AnalyticsCount", 0, 2))
            .Add(AddBoolControl(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.EntriesWithBand, vbCrLf), BOS.Params.EntriesWithBand, BOS.IsAdmin, "EntriesWithBand"))
        End With
        analytics.IsCollapsible = True
        analytics.IsCollapsed = True
        GeneralRekv.Children.Add(analytics)
        ' The flag is set only after every group has been attached, so the early exit at the top
        ' applies only once a build has finished.
        bGeneralParamsLoaded = True
    End Sub

    ''' <summary>
    ''' Returns a checkbox-style ListBoxEdit in which checked entries are the list's SelectedItems.
    ''' It also refreshes the GeneralParamsList member, pairing each boolean parameter key with its
    ''' caption.
    ''' </summary>
    Private Function FillOptionsList() As ListBoxEdit
        Dim list As New ListBoxEdit()
        ' Users who are not admins see the checked state but cannot change it.
        list.IsReadOnly = Not BOS.IsAdmin
        Dim style As CheckedListBoxEditStyleSettings = New CheckedListBoxEditStyleSettings()
        ' The checked style settings are applied to the edit and also assigned as its
        ' StyleSettings, so the list shows checkboxes.
        style.ApplyToEdit(list)
        list.StyleSettings = style
        ' The member is rebuilt on every call, so its contents always match the entries just added
        ' to the list.
        GeneralParamsList = InitGeneralList()
        For Each item In GeneralParamsList
            list.Items.Add(item.Value)
            ' Each caption is checked when its parameter key reads True through GetBoolParam with
            ' -1 as the second argument.
            If BOS.Params.GetBoolParam(item.Key, -1) Then
                list.SelectedItems.Add(item.Value)
            End If
        Next
#Region "CEIP"
        ' The participation entry is added after all the parameter entries and has no key in
        ' GeneralParamsList. Its checked state comes from Settings.Get_CEIP_status and is checked
        ' only when that status equals 1.
        Dim itm As String = QuataVik.Core.Resources.ParticipateCEIP
        list.Items.Add(itm)
        If Settings.Get_CEIP_status = 1 Then
            list.SelectedItems.Add(itm)
        End If
#End Region
        Return list
    End Function

    ''' <summary>
    ''' Builds the document-number settings as ParamValues. Each entry holds a ParamManager ID, a
    ''' localized caption, the current number from BOS.Params, and a group caption. Entries for the
    ''' accounting group are always included, and each other group appears only when its access flag
    ''' is set.
    ''' </summary>
    Public Function InitDocNumsList() As List(Of ParamValues)
        Dim list = New List(Of ParamValues)
        ' The "01 " to "05 " prefixes give the group captions a fixed order when sorted as text,
        ' whatever the localized names are: Accounting, Storage, Short-life items, Salary, Fixed
        ' assets.
        Dim grAcc = "01 " & QuataVik.Accountant.BusinessObjects.Resources.Resources.Accounting
        Dim grMat = "02 " & QuataVik.Core.Resources.Storage
        Dim grQW = "03 " & QuataVik.Accountant.BusinessObjects.Resources.Resources.ShortLifeItems
        Dim grSal = "04 " & QuataVik.Accountant.BusinessObjects.Resources.Resources.Salary
        Dim grFA = "05 " & QuataVik.Accountant.BusinessObjects.Resources.Resources.FixedAssets
        ' These first three accounting entries are always added.
        list.Add(New ParamValues(BusinessObjects.ParamManager.MemOrderNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.MemorialOrder, BOS.Params.MemOrderNumber, grAcc))
        list.Add(New ParamValues(BusinessObjects.ParamManager.ReceivedSerNumID, QuataVik.Core.Resources.BoughtServices, BOS.Params.ReceivedSerNum, grAcc))
        list.Add(New ParamValues(BusinessObjects.ParamManager.PayOrdNumberID, QuataVik.Core.Resources.PaymentOrder, BOS.Params.PayOrdNumber, grAcc))
        ' Storage document numbers are included only with materials access, which adds 17 entries.
        If isHasAccessMaterialsSS Then
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTInvoiceNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatOperRealization, BOS.Params.MTInvoiceNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTInvoiceUnitNumberID, QuataVik.Core.Resources.Invoice, BOS.Params.MTInvoiceUnitNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTInvoiceRetailNumberID, QuataVik.Core.Resources.DocInvoiceRetail, BOS.Params.MTInvoiceRetailNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.InvoiceForPayNumberID, QuataVik.Core.Resources.InvoiceForPay, BOS.Params.InvoiceForPayNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTReturnFromCustNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTReturnFromCustomer, BOS.Params.MTReturnFromCustNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTReturnToSupNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTReturnToSupplier, BOS.Params.MTReturnToSupNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTIncomeNumberID, QuataVik.Core.Resources.DocMTIncome, BOS.Params.MTIncomeNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTIncomeRemNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTIncomeRem, BOS.Params.MTIncomeRemNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTOvExpNumberID, QuataVik.Core.Resources.DocMTOverheadExpenses, BOS.Params.MTOvExpNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTImportDeclarationNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTImportDeclaration, BOS.Params.MTImportDeclarationNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTExpenseNumberID, QuataVik.Core.Resources.DocMTExpense, BOS.Params.MTExpenseNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTMoveNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTMove, BOS.Params.MTMoveNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.ComplectNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTComplectation, BOS.Params.ComplectNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.DeComplectNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTDeComplectation, BOS.Params.DeComplectNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTInventoryNumID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTStockTaking, BOS.Params.MTInventoryNum, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTRevaluationNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialRevaluation, BOS.Params.MTRevaluationNumber, grMat))
            list.Add(New ParamValues(BusinessObjects.ParamManager.MTVATCorrectionNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.MTVATCorrectionDoc, BOS.Params.MTVATCorrectionNumber, grMat))
        End If
        ' Short-life item documents add 5 entries, and only with the matching access flag.
        If isHasAccessShortLifeItemsSS Then
            list.Add(New ParamValues(BusinessObjects.ParamManager.QWIncomeNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DOcQWIncome, BOS.Params.QWIncomeNumber, grQW))
            list.Add(New ParamValues(BusinessObjects.ParamManager.QWIncomeRemNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocQWIncomeRem, BOS.Params.QWIncomeRemNumber, grQW))
            list.Add(New ParamValues(BusinessObjects.ParamManager.QWExploitNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocQWExploit, BOS.Params.QWExploitNumber, grQW))
            list.Add(New ParamValues(BusinessObjects.ParamManager.QWMoveNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocQWMove, BOS.Params.QWMoveNumber, grQW))
            list.Add(New ParamValues(BusinessObjects.ParamManager.QWOffNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocQWOff, BOS.Params.QWOffNumber, grQW))
        End If
        ' Five more entries are added to the accounting group here, after the storage and
        ' short-life blocks. Accounting entries are therefore not contiguous in the list, and only
        ' their shared group caption keeps them together.
        list.Add(New ParamValues(BusinessObjects.ParamManager.ConversNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.Conversion, BOS.Params.ConversNumber, grAcc))
        list.Add(New ParamValues(BusinessObjects.ParamManager.ReconcilationStatementNumberID, QuataVik.Core.Resources.ReconciliationStatement, BOS.Params.ReconcilationStatementNumber, grAcc))
        list.Add(New ParamValues(BusinessObjects.ParamManager.SyntAccRevaluationNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.AccRevaluation, BOS.Params.SyntAccRevaluationNumber, grAcc))
        list.Add(New ParamValues(BusinessObjects.ParamManager.PartnerRevaluationNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerRevaluation, BOS.Params.PartnerRevaluationNumber, grAcc))
        list.Add(New ParamValues(BusinessObjects.ParamManager.SyntAccPartGroupRevaluationNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.AccGroupRevaluation, BOS.Params.SyntAccPartGroupRevaluationNumber, grAcc))
        ' Salary and HR order numbers add 10 entries, and only with salary access.
        If isHasAccessSalarySS Then
            list.Add(New ParamValues(BusinessObjects.ParamManager.FeeHoldNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgOperConstFees, BOS.Params.FeeHoldNumber, grSal))
            list.Add(New ParamValues(BusinessObjects.ParamManager.AutoFeeHoldNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgOperAutoFees, BOS.Params.AutoFeeHoldNumber, grSal))
            list.Add(New ParamValues(BusinessObjects.ParamManager.SocBenefitCalcNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgOperInsBenefitCalc, BOS.Params.SocBenefitCalcNumber, grSal))
            list.Add(New ParamValues(BusinessObjects.ParamManager.AbsencesNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.Absences, BOS.Params.AbsencesNumber, grSal))
            list.Add(New ParamValues(BusinessObjects.ParamManager.PaymentNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgOperPayments, BOS.Params.PaymentNumber, grSal))
            list.Add(New ParamValues(BusinessObjects.ParamManager.PaymentFromAccountNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgOperPaymentsFromAcc, BOS.Params.PaymentFromAccountNumber, grSal))
            list.Add(New ParamValues(BusinessObjects.ParamManager.WGSyntEntriesNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.WgEntriesCaption, BOS.Params.WGSyntEntriesNumber, grSal))
            list.Add(New ParamValues(BusinessObjects.ParamManager.HRInOrderNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.HRInOrder, BOS.Params.HRInOrderNumber, grSal))
            list.Add(New ParamValues(BusinessObjects.ParamManager.HRTransferOrderNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.HRTransferOrder, BOS.Params.HRTransferOrderNumber, grSal))
            list.Add(New ParamValues(BusinessObjects.ParamManager.HROffOrderNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.HROffOrder, BOS.Params.HROffOrderNumber, grSal))

        End If
        ' Fixed-asset operations add 13 entries, and only with fixed-assets access.
        If isHasAccessFixedAssetsSS Then
            list.Add(New ParamValues(BusinessObjects.ParamManager.FAPURNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPUROp, BOS.Params.FAPURNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FAPPPNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPPPOp, BOS.Params.FAPPPNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FAPIONumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPIOOp, BOS.Params.FAPIONumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FAAMTNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAAMTOp, BOS.Params.FAAMTNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FAMOVNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAMOVOp, BOS.Params.FAMOVNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FATMPNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FATMPOp, BOS.Params.FATMPNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FARIONumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FARIOOp, BOS.Params.FARIONumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FARECNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FARECOp, BOS.Params.FARECNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FARVLNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FARVLOp, BOS.Params.FARVLNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FAPRTNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPRTOp, BOS.Params.FAPRTNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FASTRNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FASTROp, BOS.Params.FASTRNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FAOFFNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAOFFOp, BOS.Params.FAOFFNumber, grFA))
            list.Add(New ParamValues(BusinessObjects.ParamManager.FAStockTakingNumberID, QuataVik.Accountant.BusinessObjects.Resources.Resources.FAStockTaking, BOS.Params.FAStockTakingNumber, grFA))
        End If


        ' The list holds 8 entries with no optional access and up to 53 when all four access flags
        ' are set.
        Return list
    End Function

#End Region

End Class
