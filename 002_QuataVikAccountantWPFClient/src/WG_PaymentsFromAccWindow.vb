' Edits a salary payment document paid from a bank account. The window has a header with the date
' and number, a General tab with the payment settings and an employee grid, and a Transactions tab
' with an entries control. It runs on the inherited POEntriesDocumentWindow lifecycle: ConstructUI
' builds the controls, then OnNew, OnEdit or OnView each call LoadDataToControls to copy the
' WG_PaymentsFromAccount into them. FillDocument copies the controls back before a store, and
' AfterStore advances the next document number and refreshes the matching data view panel.
' WGPaymentsList is shared by the load button, the grid row events and FillDocument; its row count
' decides whether the department, the prepayment inputs and the load button stay editable.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports System.Linq
Imports System.Windows
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Xpf.Editors
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources.Resources

''' <summary>
''' The generic argument ties this window to WG_PaymentsFromAccount, so Doc is read as that document
''' type throughout, and the local dc variables are just aliases of Doc.
''' </summary>
Public Class WG_PaymentsFromAccWindow
    Inherits POEntriesDocumentWindow(Of WG_PaymentsFromAccount)

    ''' <summary>
    ''' Declared WithEvents so that its magic button can refill the next number from the parameters.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    ''' <summary>
    ''' Shown only; the calculation date is read-only here and is set from parameters, never from
    ''' this control.
    ''' </summary>
    Private DC_CalcDate As DateEditControl
    ''' <summary>
    ''' Drives which prepayment controls are visible and whether the net Summa grid column and the
    ''' prepayment account are shown or usable.
    ''' </summary>
    Private WithEvents DD_PaymentType As DropDownControl
    ''' <summary>
    ''' This, CE_Percent and DD_PrePaymentFeeHold are read by the load button only when the payment
    ''' type code is "2"; all three are collapsed when the code is "1".
    ''' </summary>
    Private CE_PrePaymentSumma As PopupCalcEditExt
    Private DD_PrePaymentFeeHold As DropDownControl
    Private CE_Percent As PopupCalcEditExt
    Private WithEvents DD_Department As DropDownControl
    ''' <summary>
    ''' Created only when ParamAnalyticsCount is not 0 (and the second group only when it is 2);
    ''' otherwise they stay Nothing, so every use repeats the same count checks.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    Private WithEvents DD_PayerSettlAcc As DropDownControl
    Private DC_TransDate As DateEditControl
    Private DD_CorrSyntAcc As DropDownControl
    Private DD_PrePaySyntAcc As DropDownControl
    Private WithEvents BE_LoadEmplList As System.Windows.Controls.Button
    Private WithEvents WGPaymentsGrid As DocumentGridControl
    Private WithEvents WGPaymentsTableView As TableView
    ''' <summary>
    ''' The grid's item source and the single list that the load button, the add, duplicate and
    ''' delete handlers and the cell editor all change; FillDocument copies it into the document's
    ''' EmplList.
    ''' </summary>
    Private WGPaymentsList As BindingList(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
    Private DepartmentCol As DocumentGridColumn
    Private EmplTabNumCol As DocumentGridColumn
    Private EmplNameCol As DocumentGridColumn
    ''' <summary>
    ''' Bound to Summa and not editable; the payment type handler shows it for code "1" and hides it
    ''' otherwise.
    ''' </summary>
    Private NetSummCol As DocumentGridColumn
    ''' <summary>
    ''' Bound to SummaR; this is the editable payment amount, while Summa holds the reference net
    ''' amount.
    ''' </summary>
    Private PaySummaCol As DocumentGridColumn
    Private WithEvents BarSubItemReports As DevExpress.Xpf.Bars.BarSubItem
    Private WithEvents BarButtonWgRepEntries As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

#Region "EntriesControl"
    Private WithEvents GLE_Entries As EntriesControl
#End Region

    ''' <summary>
    ''' Created in ConstructUI and given to the entries control; the date and analytic handlers keep
    ''' its parameters in step with the header.
    ''' </summary>
    Private DocParams As PatternParams
    ''' <summary>
    ''' Read once when the window is created; it picks the HR-based employee checks in FillDocument,
    ''' the department lookup in the cell editor and the report used in the load button.
    ''' </summary>
    Private bUseHRSystem As Boolean = Main.BOS.Params.WgUseHRSystem

    ''' <summary>
    ''' When a caller fills this list, AfterStore refreshes the data view panel once for each entry
    ''' instead of once for the document's own ISN.
    ''' </summary>
    Public Property ImpTransIDUpdateList As List(Of Object)


    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return BusinessObjects.Resources.Resources.WgOperPaymentsFromAcc
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Documents_PaymentsFromBankAccount"
        End Get
    End Property

    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The ribbon is built before the disabling below because both buttons are created inside
    ''' AddItemsToRibbon, whatever the permission checks decide, so setting IsEnabled on them is
    ''' always possible.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        AddItemsToRibbon()
        ' The entries report and the jump to the journal work on the stored document, so they stay
        ' off until AfterStore turns them back on.
        If Not Doc.StoredInDb Then
            BarButtonWgRepEntries.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        Dim lg As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
        DC_Date = AddDateControl(lg, QuataVik.Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New System.Windows.Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(lg, QuataVik.Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers
        DC_CalcDate = AddDateControl(lg, BusinessObjects.Resources.Resources.CalcDate, True, False, HorizontalAlignment.Left)
        DC_CalcDate.IsReadOnly = True

        Dim tc As DXTabControl = AddTabControl(Nothing)

        '' Главная
        Dim lg1 As LayoutGroup = AddTabedGroup(tc, QuataVik.Core.Resources.General, "")
        ' The payment type list; its code decides between the code "1" layout and the prepayment
        ' layout in DD_PaymentType_EditValueChanged.
        DD_PaymentType = AddDropDownControl(lg1, BusinessObjects.Resources.Resources.PaymentType, True, New DirectoriesInner.PaymentTypesDataView(), False, HorizontalAlignment.Stretch)
        CE_PrePaymentSumma = AddNumericControl(lg1, QuataVik.Core.Resources.Summa, False, 16, 2, False, True, HorizontalAlignment.Left)
        DD_PrePaymentFeeHold = AddDropDownControl(lg1, BusinessObjects.Resources.Resources.FeeHold, False, New Directories.WFeesHoldsDataView("3", False, False), False, HorizontalAlignment.Stretch)
        CE_Percent = AddNumericControl(lg1, QuataVik.Core.Resources.Percent, False, 6, 2, False, True, HorizontalAlignment.Left)
        DD_Department = AddDropDownControl(lg1, BusinessObjects.Resources.Resources.Department, False, New Directories.CodeCaptionPairsDataView("DEPARTMENTS"), False, HorizontalAlignment.Stretch)
        ' A count of 1 adds only the first analytic group and a count of 2 adds both; any other
        ' nonzero count still adds only the first.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(lg1, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New Directories.AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Stretch)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(lg1, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New Directories.AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Stretch)
            End If
        End If
        ' The payer account; changing it may also fill the correspondent account, see
        ' DD_PayerSettlAcc_EditValueChanged.
        DD_PayerSettlAcc = AddDropDownControl(lg1, QuataVik.Core.Resources.SettlementAccount, True, New Directories.AccountInBanksDataView(Main.BOS.NCC, ""), False, HorizontalAlignment.Left)
        DD_PayerSettlAcc.CheckValue = False
        ' Captions from the STDCOMM cache become the combo's suggestions; the comment itself is
        ' free text of up to 255 characters, because FillDocument reads CB_Comment.Text.
        Dim _StdCommentsList As IEnumerable(Of String) = Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList.Select(Function(row) row.Caption)
        CB_Comment = AddComboBoxControl(lg1, QuataVik.Core.Resources.Comment, 255, True, _StdCommentsList, HorizontalAlignment.Stretch)

        ' The employee grid; its rows come from the WGPaymentsList bound in LoadDataToControls.
        WGPaymentsGrid = AddGrid(lg1, QuataVik.Core.Resources.Employees, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        With WGPaymentsGrid
            .IsRequired = True
            WGPaymentsTableView = .View
            ' The load button sits in the grid's own toolbar; BE_LoadEmplList_Click fills the
            ' list, and the button is disabled whenever the list has rows.
            BE_LoadEmplList = .AddButton("fill_down_16.png", QuataVik.Core.Resources.ButtonLoad, QuataVik.Core.Resources.ButtonLoad)
            BE_LoadEmplList.IsTabStop = True
            DepartmentCol = .AddDropDownColumn("Department", BusinessObjects.Resources.Resources.Department, New Directories.CodeCaptionPairsDataView("DEPARTMENTS"), True, False)
            ' The tab number column; picking from it is handled by WGPaymentsGrid_ClickDropDown,
            ' and typing into it by WGPaymentsTableView_CellValueChanged.
            EmplTabNumCol = .AddDropDownColumn("EmplCode", BusinessObjects.Resources.Resources.TabelNum, 12, True, GlyphKind.Regular)
            EmplNameCol = .AddStringColumn("EmplName", QuataVik.Core.Resources.Name, 50, True)
            With EmplNameCol
                .AllowEditing = DevExpress.Utils.DefaultBoolean.False
                .Width = 225
            End With
            NetSummCol = .AddNumberColumn("Summa", BusinessObjects.Resources.Resources.WgInHand, 16, 2, False, True, True, False)
            NetSummCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            PaySummaCol = .AddNumberColumn("SummaR", BusinessObjects.Resources.Resources.PaymentSum, 16, 2, False, True, True, False)

            ' The list is created here but only bound to the grid in LoadDataToControls, so the
            ' grid has no source until OnNew, OnEdit or OnView runs.
            WGPaymentsList = New BindingList(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        End With

        ' For this localization the account code is limited to digits with a RegEx mask; for
        ' example, a ValueMemberLength of 16 gives the pattern \d{1,16}, so between 1 and 16
        ' digits.
        If SettingsHelper.Localization = Localizations.Armenia Then
            ' Mask formatting for id entering
            Dim ed As ButtonEdit = DD_PayerSettlAcc.InnerCodeEdit
            ed.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
            ed.Mask = "\d{1," & DD_PayerSettlAcc.DataView.ValueMemberLength.ToString & "}"
            ed.MaskShowPlaceHolders = False
        End If

        '' Проводки
        Dim lg2 As LayoutGroup = AddTabedGroup(tc, BusinessObjects.Resources.Resources.Transactions, "")
        DC_TransDate = AddDateControl(lg2, BusinessObjects.Resources.Resources.TransDate, False, False, HorizontalAlignment.Left)
        DD_CorrSyntAcc = AddDropDownControl(lg2, QuataVik.Core.Resources.CorrAcc, False, New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, HorizontalAlignment.Left)
        DD_PrePaySyntAcc = AddDropDownControl(lg2, BusinessObjects.Resources.Resources.GivedPrePayment, False, New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, HorizontalAlignment.Left)
        ' Starts locked; DD_PaymentType_EditValueChanged unlocks it for any payment type other
        ' than "1", and clears and locks it again for "1".
        DD_PrePaySyntAcc.IsReadOnly = True
        GLE_Entries = AddEntriesControl(lg2, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

        ' Starts from the hosting environment's current date; DC_Date_EditValueChanged replaces
        ' ParamDate as soon as a valid date is entered.
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate(), Main.BOS.NCC())
        GLE_Entries.DocParams = DocParams

        Me.MinWidth = Core.UI.SizeCalculator.Width(620)
        Me.MinHeight = Core.UI.SizeCalculator.Height(250)

        ' Assigned before RestoreSettings, which receives the default size of 1090 by 440.
        RegistryKey = DocumentType.WG_PaymentsFromAccDoc.ToString

        RestoreSettings(1090, 440)
    End Sub

    ''' <summary>
    ''' Takes the stored next number; AfterStore advances that stored value only when the saved
    ''' document used exactly this number.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = Main.BOS.Params.PaymentFromAccountNumber
    End Sub

    ''' <summary>
    ''' The defaults below are applied after LoadDataToControls so they override whatever the blank
    ''' document held. Setting DC_Date also raises its change handler, which copies the date to the
    ''' transaction date and to DocParams.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        LoadDataToControls()
        DC_Date.EditValue = Main.BOS.Params.WgCalcDate
        DC_CalcDate.EditValue = Main.BOS.Params.WgCalcDate
        DC_TransDate.EditValue = DC_Date.EditValue

        SetNextDocumentNumber()
        ' Fills in the default account only when the document did not already bring one.
        If String.IsNullOrWhiteSpace(DD_PayerSettlAcc.Code) Then DD_PayerSettlAcc.Code = modDocumentWindow.GetDefaultSettlementAccount("")
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ' Documents that are not drafts or deleted keep their date, account, payment type and grid
        ' locked when edited.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Everything is locked; the analytic dropdowns are guarded because they may not exist for this
    ''' document's ParamAnalyticsCount.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(True)
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        BE_DocNum.IsReadOnly = True
        CB_Comment.IsReadOnly = True
        DC_TransDate.IsReadOnly = True
        DD_CorrSyntAcc.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
        DD_PaymentType.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Shared by OnNew, OnEdit and OnView. It copies every header field, fills the grid from
    ''' EmplList, sets which controls are locked from the row count and payment type, and loads the
    ''' stored entries.
    ''' </summary>
    Private Sub LoadDataToControls()
        Dim dc As WG_PaymentsFromAccount = Doc
        BE_DocNum.EditValue = dc.DocNum
        DC_Date.EditValue = dc.DocDate
        DC_CalcDate.EditValue = dc.CalcDate
        DC_TransDate.EditValue = dc.TransDate
        DD_CorrSyntAcc.Code = dc.CorrSyntAcc
        DD_Department.Code = dc.Department
        DD_PayerSettlAcc.Code = dc.SettlementAccount
        DD_PaymentType.Code = dc.PaymentType
        DD_PrePaymentFeeHold.Code = dc.PrePaymentFeeHoldCode
        CE_PrePaymentSumma.Value = dc.PrePaymentSumma
        CE_Percent.Value = dc.Percent
        DD_PrePaySyntAcc.Code = dc.PrePaySyntAcc

        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.Code = Doc.AnalyticGroup1
            If Doc.ParamAnalyticsCount = 2 Then DD_AnalyticGroup2.Code = Doc.AnalyticGroup2
        End If
        CB_Comment.EditValue = Doc.Comment

        ' Every stored row reaches the grid, whatever its pay sum, because FillDocument rebuilds
        ' EmplList from the grid.
        WGPaymentsList.Clear()
        ' Once the document has rows, the department and the load button are locked so that new
        ' rows cannot mix with a different department's load.
        If dc.EmplList.Count > 0 Then
            For Each row In dc.EmplList
                WGPaymentsList.Add(row)
            Next
            If WGPaymentsList.Count > 0 Then
                DD_Department.IsReadOnly = True
                BE_LoadEmplList.IsEnabled = False
            End If
        End If

        ' For code "1" the prepayment controls are hidden; for any other code they are locked when
        ' rows exist, because loaded rows were calculated from those values.
        If dc.PaymentType = "1" Then
            CType(CE_PrePaymentSumma.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            CType(CE_Percent.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            CType(DD_PrePaymentFeeHold.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
        Else
            CE_PrePaymentSumma.IsReadOnly = WGPaymentsList.Count > 0
            CE_Percent.IsReadOnly = WGPaymentsList.Count > 0
            DD_PrePaymentFeeHold.IsReadOnly = WGPaymentsList.Count > 0
        End If
        ' Bound after the list is filled so that the grid shows the rows right away.
        WGPaymentsGrid.ItemsSource = WGPaymentsList
        WGPaymentsGrid.Grid.RefreshData()
        If WGPaymentsList.Count > 0 Then
            BE_LoadEmplList.IsEnabled = False
        Else
            BE_LoadEmplList.IsEnabled = True
        End If

        ' Each stored entry goes through Clone(Doc) before reaching the control;
        ' RefreshEntriesControlFromDocument, by contrast, hands over the stored list directly.
        Dim entriesList As New List(Of EntriesRow)
        For Each entry In Doc.GetStoredEntriesList
            entriesList.Add(entry.Clone(Doc))
        Next
        GLE_Entries.EntriesRows = entriesList
    End Sub

    ''' <summary>
    ''' A single flag locks or unlocks date, account, payment type and grid together; OnEdit passes
    ''' Not IsDraftOrDeleted and OnView always passes True.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_PayerSettlAcc.IsReadOnly = OnEdit
        DD_PaymentType.IsReadOnly = OnEdit
        WGPaymentsGrid.IsReadOnly = OnEdit
    End Sub

    ''' <summary>
    ''' Refills the next stored number and selects it, so typing replaces it at once.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Keeps DocParams in step so that generated entries use the currently picked analytic groups;
    ''' the same is done for group 2 below.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

#Region "Panel Items"

    ''' <summary>
    ''' Builds the report, create-based-on and jump buttons under permission checks.
    ''' BarButtonWgRepEntries and BarButtonJumpTo are created even without permission, since
    ''' ConstructUI and AfterStore set IsEnabled on them; BarButtonCreateBasedOnDoc is created only
    ''' when payment orders are allowed.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()
        AddRibbonPageGroupActions()

        BarSubItemReports = New DevExpress.Xpf.Bars.BarSubItem
        With BarSubItemReports
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonWgRepEntries = New DevExpress.Xpf.Bars.BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.SalarySS, NavigationBarCommands.WGEntries, True) Then
            With BarButtonWgRepEntries
                .Content = BusinessObjects.Resources.Resources.WgRepEntries
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            ' The same button gets two links: one in the reports group and one in the reports
            ' sub-item, whose link carries the Remove merge type.
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonWgRepEntries.CreateLink)

            Dim lnk As BarItemLink = BarButtonWgRepEntries.CreateLink
            lnk.MergeType = BarItemMergeType.Remove
            BarSubItemReports.ItemLinks.Add(lnk)
        End If

        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PaymentOrder, True) Then
            BarButtonCreateBasedOnDoc = New BarButtonItem
            With BarButtonCreateBasedOnDoc
                .Content = QuataVik.Core.Resources.CreateBasedOnDoc
                ' Ctrl+Shift+Y runs the create-based-on command.
                .KeyGesture = New System.Windows.Input.KeyGesture(System.Windows.Input.Key.Y, System.Windows.Input.ModifierKeys.Control Or System.Windows.Input.ModifierKeys.Shift)
                .Glyph = Settings.GetImage("doc_based_on_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png", False, "")
            End With
            BarManager.Items.Add(BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
        End If
        BarButtonJumpTo = New BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = QuataVik.Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If

        ' The reports sub-item reaches the toolbar whatever the permissions, with an empty caption
        ' and only its glyphs.
        BarManager.Items.Add(BarSubItemReports)

        Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)

    End Sub

    Private Sub BarButtonWgRepEntries_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonWgRepEntries.ItemClick
        ' Opens the salary entries report for this document.
        modDocumentWindow.ShowDocReportByISN(NavigationBarCommands.WGEntries, Doc, False)
    End Sub

    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            ' Payment orders are only created from a stored, unchanged, non-draft document.
            ' Otherwise the user is asked to save, with No as the default; answering No or a
            ' failed SaveDocument stops here.
            If Not Doc.StoredInDb OrElse IsChanged OrElse Doc.IsDraftOrDeleted Then
                If Core.UI.MessageBox.Show(QuataVik.Core.Resources.ForActionMustSaveDoc, CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) <> System.Windows.MessageBoxResult.Yes OrElse Not SaveDocument(False) Then
                    Return
                End If
            End If

            modDocumentWindow.CreateNewPaymentOrdersByEmplCommon(Doc)
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal on a range that starts and ends on this document's date,
        ' positioned on its ISN.
        modDocumentWindow.JumpToDocInJournal(Doc.ISN, DocumentType.WG_PaymentsFromAccDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region
    ''' <summary>
    ''' Copies the controls into the document before a store, rebuilds EmplList from the grid, runs
    ''' the employee checks for new documents or drafts being finalised, and either stores manual
    ''' entries or asks for regenerated ones.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As StoreRequest)
        Dim dc As WG_PaymentsFromAccount = Doc
        dc.DocNum = BE_DocNum.Text
        ' An empty date becomes the default Date value rather than Nothing.
        If DC_Date.EditValue IsNot Nothing Then dc.DocDate = DC_Date.EditValue Else dc.DocDate = New Date
        If DC_TransDate.EditValue IsNot Nothing Then dc.TransDate = DC_TransDate.EditValue Else dc.TransDate = Nothing

        ' Only a new document takes the current calculation date; a stored document keeps the
        ' calculation date it was saved with.
        If Not dc.StoredInDb Then
            dc.CalcDate = Main.BOS.Params.WgCalcDate
        End If
        dc.PaymentType = DD_PaymentType.Code
        dc.PrePaymentFeeHoldCode = DD_PrePaymentFeeHold.Code
        dc.Percent = CE_Percent.Value
        dc.PrePaymentSumma = CE_PrePaymentSumma.Value
        dc.CorrSyntAcc = DD_CorrSyntAcc.Code
        dc.PrePaySyntAcc = DD_PrePaySyntAcc.Code
        dc.Department = DD_Department.Code

        If Doc.ParamAnalyticsCount <> 0 Then
            Doc.AnalyticGroup1 = DD_AnalyticGroup1.Code
            If Doc.ParamAnalyticsCount = 2 Then Doc.AnalyticGroup2 = DD_AnalyticGroup2.Code
        End If
        dc.SettlementAccount = DD_PayerSettlAcc.Code
        dc.Comment = CB_Comment.Text

        ' EmplList is rebuilt from the grid, and each row's Summa is refreshed with the employee's
        ' current net salary at save time, replacing the value that was there when the row was
        ' loaded.
        dc.EmplList.Clear()
        For Each row In WGPaymentsList
            row.Summa = Main.BOS.CS.GetNetSalary(row.EmplID)
            dc.EmplList.Add(row)
        Next

        ' Row validation
        Dim errList As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        ' AndAlso binds tighter than OrElse, so this runs for any unstored document, or for a
        ' stored draft saved without MakeDraft; a stored draft saved again as a draft skips the
        ' checks.
        If Not dc.StoredInDb OrElse dc.IsDraft AndAlso Not sr.MakeDraft Then
            DocumentGridRow.ValidateList(dc.EmplList, Nothing, Nothing)

            errList = New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
            ' The HR mode checks employees against the document date; otherwise the on and off
            ' dates are checked.
            If bUseHRSystem Then
                errList = Main.BOS.CS.CheckEmplIsWork(DC_Date.EditValue, dc.EmplList)
            Else
                errList = Main.BOS.CS.CheckDateOnDateOff(dc.EmplList)
            End If
            ' Cleared after the window has run its own employee check above.
            dc.CheckEmployeeDateOnDateOff = False
            ' If the check returned fewer or more rows than EmplList, the user is asked. Answering
            ' No keeps only the returned rows: for example, 5 rows with 3 returned leaves 3, and 0
            ' returned aborts with an exception that names EmplList. Answering Yes keeps all 5.
            If dc.EmplList.Count <> errList.Count AndAlso
            Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ConfirmConstFeeHoldPaymentAbsentOp, Caption, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.No Then
                dc.EmplList = errList
                If dc.EmplList.Count = 0 Then Throw New ASException(BusinessObjects.Resources.Resources.InListNotExistsRowToSave, NameOf(dc.EmplList))
            End If
        End If

        ' Manually edited entries replace the document's entry list one by one; otherwise the
        ' store request is flagged to regenerate the entries.
        If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
            Doc.SetNewEntryList()
            For Each en As EntriesRow In GLE_Entries.EntriesRows
                Doc.AddNewEntry(en)
            Next
        Else
            sr.RegenerateEntries = True
        End If
    End Sub

    ''' <summary>
    ''' Runs after a successful store. It advances the next number, writes history, refreshes the
    ''' data view panel and enables the buttons that need a stored document.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        Dim dc As WG_PaymentsFromAccount = Doc

        ' The counter moves only when the saved number matches the stored next number (ignoring
        ' surrounding spaces), so a number typed by hand leaves the counter alone.
        If Main.BOS.Params.PaymentFromAccountNumber.Trim() = dc.DocNum.Trim() Then
            Main.BOS.Params.PaymentFromAccountNumber = dc.DocNum.NextDocNum(CommonConst.gLenDocNum)
        End If

        WriteInHistory()
        ' dvpID comes from the base window; when the panel is open, either the document's ISN or
        ' each entry of ImpTransIDUpdateList is refreshed there.
        Dim WGFHLnk As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
        If WGFHLnk IsNot Nothing Then
            If ImpTransIDUpdateList Is Nothing Then
                WGFHLnk.Update(dc.ISN, True)
            Else
                For Each un In ImpTransIDUpdateList
                    WGFHLnk.Update(un, True)
                Next
            End If
        End If
        BarButtonWgRepEntries.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

#Region "Control Select"
    ''' <summary>
    ''' Maps field names to controls, for example the "EmplList" name that FillDocument passes with
    ''' its empty-list exception. Names not listed return Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "CalcDate"
                Return DC_CalcDate
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "EmplList"
                Return WGPaymentsGrid
            Case "TransDate"
                Return DC_TransDate
            Case "EntriesEngine", "Entries"
                Return GLE_Entries
            Case Else
                Return Nothing
        End Select
    End Function
#End Region

    ''' <summary>
    ''' Fills WGPaymentsList in one of two ways. Payment type "2" computes amounts from the
    ''' prepayment inputs and filters employees by the document date; any other type copies positive
    ''' payable amounts for the selected department. Rows are appended to the list, and the button
    ''' is disabled whenever the list already has rows.
    ''' </summary>
    Private Sub BE_LoadEmplList_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BE_LoadEmplList.Click
        Try
            If DD_PaymentType.Code.Trim = "2" Then
                'Payment type = прямой расчет
                If CE_Percent.Value <> 0 AndAlso String.IsNullOrWhiteSpace(DD_PrePaymentFeeHold.Code) Then
                    SetFocus(DD_PrePaymentFeeHold, True)
                    Throw New ASException(BusinessObjects.Resources.Resources.WOperAutoFeesProcNoFH)
                End If
                ' Either a percent or a fixed sum must be given; both zero focuses the sum field
                ' and throws.
                If CE_Percent.Value = 0 AndAlso CE_PrePaymentSumma.Value = 0 Then
                    SetFocus(CE_PrePaymentSumma, True)
                    Throw New ASException(BusinessObjects.Resources.Resources.WOperAutoFeesSumOrProc)
                End If

                Dim FH_AllowedEmpls As New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
                Dim SummaGlNets As Decimal
                Dim NewWgmListRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow
                ' A nonzero percent always takes this path, since the check above already requires
                ' a fee-hold with it; a fee-hold with a zero percent falls through to the
                ' fixed-sum path.
                If Not String.IsNullOrWhiteSpace(DD_PrePaymentFeeHold.Code) AndAlso CE_Percent.Value <> 0 Then
                    'feehold and percent is not null
                    For Each wgRep As Engines.WGEngine.WGEntriesRow In Main.BOS.CS.GetEmplFeeHoldSumm(DD_PrePaymentFeeHold.Code, DD_Department.Code, bUseHRSystem, DC_Date.EditValue)
                        NewWgmListRow = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
                        NewWgmListRow.EmplID = wgRep.EmplID
                        NewWgmListRow.EmplName = wgRep.EmplName
                        NewWgmListRow.EmplCode = wgRep.EmplCode
                        NewWgmListRow.Department = wgRep.Department

                        SummaGlNets = wgRep.Summa
                        ' The percent of the employee's fee-hold amount is rounded to
                        ' WgRoundDegree and then passed through CalcBackAndCoeffSummForOneFeeHold.
                        ' For example, 100000 at 40 percent gives 40000 before that call. A zero
                        ' result drops the employee.
                        NewWgmListRow.SummaR = Main.BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_PrePaymentFeeHold.Code, NewWgmListRow.EmplID, (SummaGlNets * CE_Percent.Value / 100).RoundAs(Main.BOS.Params.WgRoundDegree))
                        NewWgmListRow.Summa = Main.BOS.CS.GetNetSalary(wgRep.EmplID)
                        If NewWgmListRow.SummaR <> 0 Then FH_AllowedEmpls.Add(NewWgmListRow)
                    Next
                ElseIf CE_PrePaymentSumma.Value <> 0 Then
                    'Summa is not null
                    For Each EmplRow As EmployeesCacheRow In Main.BOS.Cache.Employees.GetList(DD_Department.Code)
                        NewWgmListRow = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
                        NewWgmListRow.EmplID = EmplRow.EmployeeID
                        NewWgmListRow.EmplName = EmplRow.Caption
                        NewWgmListRow.EmplCode = EmplRow.EmployeeCode
                        NewWgmListRow.Department = EmplRow.DepartmentCode
                        NewWgmListRow.Summa = Main.BOS.CS.GetNetSalary(EmplRow.EmployeeID)
                        NewWgmListRow.SummaR = CE_PrePaymentSumma.Value
                        FH_AllowedEmpls.Add(NewWgmListRow)
                    Next
                End If

                Dim FH_AllowedEmpls_Cheked As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
                ' Only the rows returned by the date check reach the grid: CheckEmplIsNotOff
                ' without the HR system, CheckEmplIsWork with it.
                If Not Main.BOS.Params.WgUseHRSystem Then
                    FH_AllowedEmpls_Cheked = Main.BOS.CS.CheckEmplIsNotOff(DC_Date.EditValue, FH_AllowedEmpls)
                Else
                    FH_AllowedEmpls_Cheked = Main.BOS.CS.CheckEmplIsWork(DC_Date.EditValue, FH_AllowedEmpls)
                End If
                For Each fhRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In FH_AllowedEmpls_Cheked
                    WGPaymentsList.Add(fhRow)
                Next
            Else
                Dim newWGPR As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow
                Dim EmplRow As EmployeesCacheRow
                ' Only entries with a positive SummaR are added; both Summa and SummaR take that
                ' amount, and the name and code come from the employee cache.
                For Each wgEnRow In Main.BOS.CS.GetPaymentsList(-1, DD_Department.Code.Trim())
                    If wgEnRow.SummaR > 0 Then
                        newWGPR = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
                        With wgEnRow
                            newWGPR.EmplID = .EmplID
                            EmplRow = Main.BOS.Cache.Employees.GetEmployeeByID(.EmplID, True)
                            newWGPR.EmplName = EmplRow.Caption
                            newWGPR.EmplCode = EmplRow.EmployeeCode
                            newWGPR.Department = .Department
                            newWGPR.Summa = .SummaR

                            newWGPR.SummaR = newWGPR.Summa
                        End With
                        WGPaymentsList.Add(newWGPR)
                    End If
                Next
            End If

            ' Once loaded, the inputs the rows were built from are locked, and the department and
            ' the load button too.
            If WGPaymentsList.Count > 0 Then
                If DD_PaymentType.Code.Trim = "2" Then
                    CE_PrePaymentSumma.IsReadOnly = True
                    CE_Percent.IsReadOnly = True
                    DD_PrePaymentFeeHold.IsReadOnly = True
                End If
                DD_Department.IsReadOnly = True
                BE_LoadEmplList.IsEnabled = False
            End If
            WGPaymentsGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a valid, non-empty date is copied to the transaction date and to DocParams, so a
    ''' transaction date typed by hand is overwritten whenever the document date changes later.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate() Then
            If DC_Date.EditValue IsNot Nothing Then
                DC_TransDate.EditValue = DC_Date.EditValue
                DocParams.ParamDate = DC_Date.EditValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' The correspondent account is filled from the bank account cache only while it is still
    ''' empty; if no bank account matches, it becomes an empty code.
    ''' </summary>
    Private Sub DD_PayerSettlAcc_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_PayerSettlAcc.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_PayerSettlAcc.Code) AndAlso String.IsNullOrWhiteSpace(DD_CorrSyntAcc.Code) Then
            Dim AccInBank As AccountInBanksRow = Main.BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(DD_PayerSettlAcc.Code, Main.BOS.NCC)
            DD_CorrSyntAcc.Code = If(AccInBank Is Nothing, "", AccInBank.SyntAcc)
        End If
    End Sub

    Private Sub DD_Department_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Department.EditValueChanged
        ' With a department chosen in the header, the grid's department column is locked; new rows
        ' take the header department in WGPaymentsGrid_AddingRow.
        WGPaymentsGrid.Grid.Columns.Item("Department").ReadOnly = Not String.IsNullOrWhiteSpace(DD_Department.Code)
    End Sub

    ''' <summary>
    ''' Adds the row to WGPaymentsList itself and reports its index back through e.rowNumber, then
    ''' locks the same controls as the load button does.
    ''' </summary>
    Private Sub WGPaymentsGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles WGPaymentsGrid.AddingRow
        Dim newRow As New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc) With {
            .Department = DD_Department.Code
        }
        WGPaymentsList.Add(newRow)
        e.rowNumber = WGPaymentsList.Count - 1
        If DD_PaymentType.Code = "2" Then
            CE_PrePaymentSumma.IsReadOnly = True
            CE_Percent.IsReadOnly = True
            DD_PrePaymentFeeHold.IsReadOnly = True
        End If
        DD_Department.IsReadOnly = True
        BE_LoadEmplList.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Opens an employee browser filtered by the row's department. A confirmed pick sets the new
    ''' cell value and copies the ID, name, code and department into the row; cancelling leaves the
    ''' row unchanged.
    ''' </summary>
    Private Sub WGPaymentsGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles WGPaymentsGrid.ClickDropDown
        Dim Row As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow = WGPaymentsGrid.Grid.GetRow(e.rowHandle)
        If Row Is Nothing Then Return
        Try
            If e.column Is EmplTabNumCol Then
                Dim dv As IDataView = New Directories.EmployeesDataView(True, Row.Department, True)
                Dim MB As New ModalBrowser(dv, False)
                MB.LookUpValue = e.value
                MB.Owner = e.Owner
                MB.Left = e.Left
                MB.Top = e.Top
                If MB.Show(False) Then
                    e.newValue = dv.ValueMember(MB.SelectedRowIndex)

                    Dim EmplRow As EmployeesCacheRow = dv.Data(MB.SelectedRowIndex)

                    Row.EmplID = EmplRow.EmployeeID
                    Row.EmplName = EmplRow.Caption
                    Row.EmplCode = EmplRow.EmployeeCode
                    Row.Department = EmplRow.DepartmentCode
                End If
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the locks after a delete. Rows still present keep everything locked; an empty
    ''' list unlocks the department and the load button, and for payment type "2" also the
    ''' prepayment inputs.
    ''' </summary>
    Private Sub WGPaymentsGrid_DeletedRow(sender As Object) Handles WGPaymentsGrid.DeletedRow
        If WGPaymentsList.Count > 0 Then
            DD_Department.IsReadOnly = True
            BE_LoadEmplList.IsEnabled = False
            If DD_PaymentType.Code = "2" Then
                CE_PrePaymentSumma.IsReadOnly = True
                CE_Percent.IsReadOnly = True
                DD_PrePaymentFeeHold.IsReadOnly = True
            End If
            Return
        End If
        If DD_PaymentType.Code = "2" Then
            CE_PrePaymentSumma.IsReadOnly = False
            CE_Percent.IsReadOnly = False
            DD_PrePaymentFeeHold.IsReadOnly = False
        End If
        DD_Department.IsReadOnly = False
        BE_LoadEmplList.IsEnabled = True
    End Sub

    Private Sub WGPaymentsGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles WGPaymentsGrid.DublicatingRow
        ' The copy is appended to the end of the list, and its index is reported back through
        ' e.newRowNumber.
        Dim Row As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow = WGPaymentsGrid.Grid.GetRow(e.rowHandle)
        If Row Is Nothing Then Return
        Dim newRow As New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
        Row.Clone(newRow)
        WGPaymentsList.Add(newRow)
        e.newRowNumber = WGPaymentsList.Count - 1
    End Sub

    ''' <summary>
    ''' Keeps the load button consistent with the row count whenever the grid refreshes its buttons.
    ''' </summary>
    Private Sub WGConstFHGrid_RefreshButtons(sender As Object, e As EventArgs) Handles WGPaymentsGrid.RefreshButtons
        If WGPaymentsList.Count > 0 Then
            BE_LoadEmplList.IsEnabled = False
        Else
            BE_LoadEmplList.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to tab number edits. A cleared value empties the row. A different code resets
    ''' SummaR, is checked against the other rows' codes, and is looked up in the cache. A known
    ''' employee takes an ID, name and department, plus the first positive payable amount into both
    ''' Summa and SummaR.
    ''' </summary>
    Private Sub WGPaymentsTableView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles WGPaymentsTableView.CellValueChanged
        Dim EmplCode As String
        Dim EmplRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow = WGPaymentsGrid.Grid.GetRow(e.RowHandle)
        If EmplRow IsNot Nothing Then
            If e.Column Is EmplTabNumCol Then
                Try
                    ' A cleared tab number sets EmplID to -1 and zeroes both amounts.
                    If e.Value Is Nothing Then
                        EmplRow.EmplID = (-1)
                        EmplRow.EmplName = ""
                        EmplRow.Summa = 0
                        EmplRow.SummaR = 0
                        WGPaymentsGrid.Grid.RefreshData()
                    Else
                        If e.OldValue IsNot Nothing AndAlso e.OldValue.ToString() <> e.Value.ToString() Then
                            EmplRow.SummaR = 0
                        End If
                        EmplCode = e.Value.ToString

                        Dim WgmListRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow
                        For Each WgmListRow In WGPaymentsList
                            ' The duplicate check compares against every other row's EmplCode; the
                            ' exception lands in the Catch below, which empties this row.
                            If EmplRow IsNot WgmListRow AndAlso EmplCode = WgmListRow.EmplCode Then
                                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ExistEmplWithTabelNumInEmplList, EmplCode), CommonConst.ProgramName)
                            End If
                        Next

                        With EmplRow
                            Dim emRow As EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(.EmplCode, True)
                            If emRow Is Nothing Then
                                .EmplID = -1
                                .EmplName = ""
                                .Hours = 0
                                .Days = 0
                                .Summa = 0
                                .SummaR = 0
                            Else
                                .EmplID = emRow.EmployeeID
                                .EmplName = emRow.Caption
                                ' The HR mode asks for the department on the document date instead
                                ' of the cached department.
                                If bUseHRSystem Then
                                    .Department = Main.BOS.CS.GetEmplDepartmentByDate(DC_Date.EditValue, emRow.EmployeeID)
                                Else
                                    .Department = emRow.DepartmentCode
                                End If

                                Dim WgEntries As List(Of Engines.WGEngine.WGEntriesRow) = Main.BOS.CS.GetPaymentsList(.EmplID, "")
                                ' Only the first returned entry is used, and only when its SummaR
                                ' is positive; otherwise both amounts are zero.
                                If WgEntries.Count <> 0 AndAlso WgEntries(0).SummaR > 0 Then
                                    .Summa = WgEntries(0).SummaR
                                    .SummaR = EmplRow.Summa
                                Else
                                    .Summa = 0
                                    .SummaR = 0
                                End If
                            End If
                        End With
                        WGPaymentsGrid.Grid.RefreshData()
                    End If
                Catch ex As Exception
                    ' Any failure, including a duplicate tab number, leaves the row with no
                    ' employee and no amounts before the error is shown.
                    EmplRow.EmplID = (-1)
                    EmplRow.EmplName = ""
                    EmplRow.Summa = 0
                    EmplRow.SummaR = 0
                    WGPaymentsGrid.Grid.RefreshData()
                    Settings.ErrorHandler(ex)
                End Try
            End If
        End If
    End Sub

#Region "EntriesControl"

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        ' The entries are regenerated without storing, and the control is reloaded only when that
        ' succeeds.
        If RegenerateEntriesWithoutStore() Then RefreshEntriesControlFromDocument()
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        ' Hands the control the document's stored list directly, unlike LoadDataToControls, which
        ' clones each entry.
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

#End Region

#Region "Print Settings"

    Protected Overrides Sub onPrintPreview(template As Core.Directories.PrintTemplate, mode As PrintMode)
        modDocumentWindow.PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Printing is allowed even for a new document that has not been saved.
    ''' </summary>
    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
        ' Templates are looked up by this document's type in the "D" template cache; the default
        ' template below is found the same way.
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(Doc.DocType, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(Doc.DocType, "")
    End Function

#End Region

    Private Sub DD_PaymentType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_PaymentType.EditValueChanged
        ' A value that did not change is ignored, so setting the same code again does not reset
        ' visibility or locks.
        If CStr(e.NewValue) = CStr(e.OldValue) Then
            Return
        End If

        Dim CurControlState As Boolean

        ' Code "1" hides the prepayment inputs, shows the net Summa column, and clears and locks
        ' the prepayment account.
        If DD_PaymentType.Code = "1" Then
            CType(CE_PrePaymentSumma.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Collapsed
            CType(CE_Percent.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Collapsed
            CType(DD_PrePaymentFeeHold.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Collapsed

            WGPaymentsGrid.Grid.Columns.Item("Summa").Visible = True
            DD_PrePaySyntAcc.Code = ""
            DD_PrePaySyntAcc.IsReadOnly = True
        Else
            ' Any other code shows the prepayment inputs, locked if rows already exist, hides the
            ' net Summa column, and unlocks the prepayment account.
            CType(CE_PrePaymentSumma.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Visible
            CType(CE_Percent.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Visible
            CType(DD_PrePaymentFeeHold.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Visible

            CurControlState = WGPaymentsList.Count > 0
            CE_PrePaymentSumma.IsReadOnly = CurControlState
            CE_Percent.IsReadOnly = CurControlState
            DD_PrePaymentFeeHold.IsReadOnly = CurControlState

            WGPaymentsGrid.Grid.Columns.Item("Summa").Visible = False
            DD_PrePaySyntAcc.IsReadOnly = False
        End If
    End Sub
End Class
