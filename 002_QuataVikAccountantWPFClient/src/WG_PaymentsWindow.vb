' Edits a salary payment document. ConstructUI builds the header, the employee grid and the
' transactions tab. LoadDataToControls copies Doc into the controls for new, edit and view modes,
' and FillDocument copies them back before a store. The grid is bound to WGPaymentsList, and the
' same row objects move between that list and Doc.EmplList in both directions. Payment type "1"
' hides the prepayment inputs, while other types expose them and let the load button build rows
' from a fee/hold percentage or a fixed sum. Once any row exists, the header department, the load
' button and the prepayment inputs are locked, and the add, delete and refresh handlers keep that
' state consistent.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Common
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Engines.WGEngine
Imports DevExpress.Xpf.Grid

''' <summary>
''' Document window for WG_Payments; the overridden members (ConstructUI, OnNew, OnEdit, OnView,
''' FillDocument, AfterStore and the print hooks) are the points where this class plugs into
''' POEntriesDocumentWindow.
''' </summary>
Public Class WG_PaymentsWindow
  Inherits POEntriesDocumentWindow(Of WG_Payments)

  Private WithEvents BE_DocNum As ButtonEditExt
  Private WithEvents DC_Date As DateEditControl
  ''' <summary>
  ''' Always read-only; OnNew fills it from BOS.Params.WgCalcDate and LoadDataToControls fills it
  ''' from Doc.CalcDate.
  ''' </summary>
  Private DC_CalcDate As DateEditControl

  Private WithEvents DD_PaymentType As DropDownControl
  ''' <summary>
  ''' These three prepayment inputs are collapsed when the payment type code is "1" and locked
  ''' whenever the grid has rows.
  ''' </summary>
  Private CE_PrePaymentSumma As PopupCalcEditExt
  Private DD_PrePaymentFeeHold As DropDownControl
  Private CE_Percent As PopupCalcEditExt

  Private WithEvents DD_Department As DropDownControl
  ''' <summary>
  ''' Both analytic dropdowns stay Nothing unless Doc.ParamAnalyticsCount allows them, so every
  ''' access is wrapped in the same count test as in ConstructUI.
  ''' </summary>
  Private WithEvents DD_AnalyticGroup1 As DropDownControl
  Private WithEvents DD_AnalyticGroup2 As DropDownControl

  Private CB_Comment As ComboBoxEditExt

  Private DC_TransDate As DateEditControl
  Private DD_CorrSyntAcc As DropDownControl
  ''' <summary>
  ''' Starts read-only; only DD_PaymentType_EditValueChanged unlocks it, for payment type codes
  ''' other than "1".
  ''' </summary>
  Private DD_PrePaySyntAcc As DropDownControl
  Private WithEvents BE_LoadEmplList As System.Windows.Controls.Button

  Private WithEvents WGPaymentsGrid As DocumentGridControl
  Private WithEvents WGPaymentsTableView As TableView
  ''' <summary>
  ''' Single source for the grid; LoadDataToControls fills it from Doc.EmplList and FillDocument
  ''' empties Doc.EmplList and refills it from here, so rows are shared, not rebuilt.
  ''' </summary>
  Private WGPaymentsList As System.ComponentModel.BindingList(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
  Private DepartmentCol As DocumentGridColumn
  Private EmplTabNumCol As DocumentGridColumn
  Private EmplNameCol As DocumentGridColumn
  Private NetSummCol As DocumentGridColumn
  Private PaySummaCol As DocumentGridColumn

  Private WithEvents BarSubItemReports As BarSubItem
  Private WithEvents BarButtonWgRepEntries As BarButtonItem
  Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem
  Private WithEvents BarButtonJumpTo As BarButtonItem

  Private WithEvents GLE_Entries As EntriesControl

  ''' <summary>
  ''' Shared with GLE_Entries; the date and analytic-group handlers update it so entry generation
  ''' uses current header values.
  ''' </summary>
  Private DocParams As PatternParams

  ''' <summary>
  ''' Captured once when the window object is created; selects HR-based employee checks and
  ''' department lookup over the plain date on/off checks.
  ''' </summary>
  Private bUseHRSystem As Boolean = BOS.Params.WgUseHRSystem

  Protected Overrides ReadOnly Property Caption As String
    Get
      Return BusinessObjects.Resources.Resources.WgOperPayments
    End Get
  End Property

  Public Overrides ReadOnly Property HelpID() As String
    Get
      Return "Salary_Documents_Payments"
    End Get
  End Property

  ''' <summary>
  ''' Returning False declines the new-after-save option for this document type.
  ''' </summary>
  Protected Overrides Function AllowNewAfterSave() As Boolean
    Return False
  End Function

  Protected Overrides Sub ConstructUI()
    MyBase.ConstructUI()

    ' Ribbon items must exist before the StoredInDb check below touches their IsEnabled.
    AddItemsToRibbon()

    ' Report and jump-to need a stored document; AfterStore enables them after the first save.
    ' Both buttons are always instantiated, so this is valid even without the permission that adds
    ' their links.
    If Not Doc.StoredInDb Then
      BarButtonWgRepEntries.IsEnabled = False
      BarButtonJumpTo.IsEnabled = False
    End If

    ' Horizontal header row: date, document number and the read-only calculation date.
    Dim mainGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal)

    DC_Date = AddDateControl(mainGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
    DC_Date.Margin = New Thickness(0, 0, 10, 0)

    BE_DocNum = AddButtonEditControl(mainGroup, Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
    ' The magic button runs BE_DocNum_MagicClick, which proposes the next number from parameters.
    BE_DocNum.AllowMagicButton = True
    BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

    DC_CalcDate = AddDateControl(mainGroup, BusinessObjects.Resources.Resources.CalcDate, True, False, HorizontalAlignment.Left)
    DC_CalcDate.IsReadOnly = True

    Dim dx As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
    Dim generalGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(dx, Core.Resources.General, "")

    DD_PaymentType = AddDropDownControl(generalGroup, BusinessObjects.Resources.Resources.PaymentType, True, New PaymentTypesDataView(), False, HorizontalAlignment.Stretch)

    CE_PrePaymentSumma = AddNumericControl(generalGroup, Core.Resources.Summa, False, 16, 2, False, True, HorizontalAlignment.Left)

    ' The fee/hold chosen here drives the percentage branch of BE_LoadEmplList_Click.
    DD_PrePaymentFeeHold = AddDropDownControl(generalGroup, BusinessObjects.Resources.Resources.FeeHold, False, New WFeesHoldsDataView("3", False, False), False, HorizontalAlignment.Stretch)

    CE_Percent = AddNumericControl(generalGroup, Core.Resources.Percent, False, 6, 2, False, True, HorizontalAlignment.Left)

    DD_Department = AddDropDownControl(generalGroup, BusinessObjects.Resources.Resources.Department, False, New CodeCaptionPairsDataView("DEPARTMENTS"), False, HorizontalAlignment.Stretch)

    ' A count of 0 creates no analytic dropdowns, 2 creates both, and any other value creates only
    ' the first.
    If Doc.ParamAnalyticsCount = 0 Then
    Else
      DD_AnalyticGroup1 = AddDropDownControl(generalGroup, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Stretch)

      If Doc.ParamAnalyticsCount = 2 Then
        DD_AnalyticGroup2 = AddDropDownControl(generalGroup, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Stretch)
      End If
    End If

    ' Suggestions come from the cached code/caption pairs, captions only; free text up to 255
    ' characters is still accepted.
    CB_Comment = AddComboBoxControl(generalGroup, Core.Resources.Comment, 255, False, BOS.Cache.CodeCaptionCache("STDCOMM").GetList.Select(Function(row As BusinessObjects.Directories.CodeCaptionPairsRow) As String
                                                                                                                                             Return row.Caption
                                                                                                                                           End Function), HorizontalAlignment.Stretch)

    ' IsRequired marks the employee list as mandatory on the grid.
    WGPaymentsGrid = AddGrid(generalGroup, Core.Resources.Employees, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
    With WGPaymentsGrid
      .IsRequired = True
      WGPaymentsTableView = .View

      ' Load button on the grid toolbar; enabled only while the list is empty.
      BE_LoadEmplList = .AddButton("fill_down_16.png", Core.Resources.ButtonLoad, Core.Resources.ButtonLoad)
      BE_LoadEmplList.IsTabStop = True

      ' Editable only while the header department is empty (see DD_Department_EditValueChanged).
      DepartmentCol = .AddDropDownColumn("Department", BusinessObjects.Resources.Resources.Department, New CodeCaptionPairsDataView("DEPARTMENTS"), True, False)
      ' Tab number column; ClickDropDown opens the employee picker and CellValueChanged resolves
      ' and validates typed values.
      EmplTabNumCol = .AddDropDownColumn("EmplCode", BusinessObjects.Resources.Resources.TabelNum, 12, True, GlyphKind.Regular)
      EmplNameCol = .AddStringColumn("EmplName", Core.Resources.Name, 50, True)
      With EmplNameCol
        .AllowEditing = DevExpress.Utils.DefaultBoolean.False
        .Width = 225
      End With

      ' Net amount, never editable; shown for payment type "1" and hidden for other types by
      ' DD_PaymentType_EditValueChanged.
      NetSummCol = .AddNumberColumn("Summa", BusinessObjects.Resources.Resources.WgInHand, 16, 2, False, True, True)
      NetSummCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
      ' SummaR is the amount actually paid and the only editable amount column.
      PaySummaCol = .AddNumberColumn("SummaR", BusinessObjects.Resources.Resources.PaymentSum, 16, 2, False, True, True)

      WGPaymentsList = New System.ComponentModel.BindingList(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
      ' LoadDataToControls clears and refills this same list instance, so the binding set here
      ' stays valid.
      .ItemsSource = WGPaymentsList

    End With

    ' Transactions tab: posting date, correspondent accounts and the entries control.
    Dim correspondSignsGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(dx, BusinessObjects.Resources.Resources.Transactions, "")
    DC_TransDate = AddDateControl(correspondSignsGroup, BusinessObjects.Resources.Resources.TransDate, False, False, HorizontalAlignment.Left)
    DD_CorrSyntAcc = AddDropDownControl(correspondSignsGroup, Core.Resources.CorrAcc, False, New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), False, HorizontalAlignment.Left)
    DD_PrePaySyntAcc = AddDropDownControl(correspondSignsGroup, BusinessObjects.Resources.Resources.GivedPrePayment, False, New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), False, HorizontalAlignment.Left)
    ' Locked until a payment type other than "1" is selected.
    DD_PrePaySyntAcc.IsReadOnly = True

    GLE_Entries = AddEntriesControl(correspondSignsGroup, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

    ' Seeded with the current working date; DC_Date_EditValueChanged later replaces ParamDate with
    ' the document date.
    DocParams = New PatternParams(Core.UI.Settings.HostingEnvironment.CurrentDate, BOS.NCC)

    GLE_Entries.DocParams = DocParams


    MinWidth = SizeCalculator.Width(620)
    MinHeight = SizeCalculator.Height(250)

    ' Window layout settings are keyed by the numeric document type, and 1090 x 440 is the size
    ' used when nothing was saved.
    RegistryKey = CInt(DocumentType.WG_PaymentDoc).ToString
    RestoreSettings(1090, 440)
  End Sub


  ''' <summary>
  ''' Proposes the current counter value; AfterStore advances the counter only when the saved number
  ''' equals it.
  ''' </summary>
  Private Sub SetNextDocumentNumber()
    BE_DocNum.EditValue = BOS.Params.PaymentNumber
  End Sub

  Protected Overrides Sub OnNew()
    MyBase.OnNew()
    ' Gives the entries control an empty list before LoadDataToControls replaces it with the
    ' document's stored entries.
    GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of EntriesEngine.EntriesRow)
    LoadDataToControls()
    ' Loaded values are overridden: new documents take the salary calculation date as both
    ' document date and calculation date, and the transaction date follows it.
    DC_Date.EditValue = BOS.Params.WgCalcDate
    DC_CalcDate.EditValue = BOS.Params.WgCalcDate
    DC_TransDate.EditValue = DC_Date.EditValue

    SetNextDocumentNumber()
  End Sub

  Protected Overrides Sub OnEdit()
    MyBase.OnEdit()
    LoadDataToControls()

    ' Posted documents (neither draft nor deleted) get date, payment type and grid locked; drafts
    ' stay editable.
    SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
    SetFocusOnActivation = BE_DocNum

    WriteInHistory()
  End Sub

  Protected Overrides Sub OnView()
    MyBase.OnView()
    LoadDataToControls()

    ' View mode locks everything; the analytic dropdowns need the count guard because they may
    ' never have been created.
    SetReadOnlyOnEditOnNewAfterSave(True)

    If Doc.ParamAnalyticsCount = 0 Then
    Else
      DD_AnalyticGroup1.IsReadOnly = True
      If Doc.ParamAnalyticsCount = 2 Then
        DD_AnalyticGroup2.IsReadOnly = True
      End If
    End If

    BE_DocNum.IsReadOnly = True

    DC_TransDate.IsReadOnly = True
    DD_CorrSyntAcc.IsReadOnly = True
    CB_Comment.IsReadOnly = True

    GLE_Entries.IsReadOnly = True
    DD_PaymentType.IsReadOnly = True
  End Sub

  ''' <summary>
  ''' Pushes every Doc value into the controls and recomputes lock states from the row count; called
  ''' by OnNew, OnEdit and OnView after the base call.
  ''' </summary>
  Private Sub LoadDataToControls()
    With Doc
      BE_DocNum.EditValue = .DocNum
      DC_Date.EditValue = .DocDate
      DC_CalcDate.EditValue = .CalcDate
      DC_TransDate.EditValue = .TransDate
      DD_CorrSyntAcc.Code = .CorrSyntAcc
      DD_Department.Code = .Department
      DD_PaymentType.Code = .PaymentType

      DD_PrePaymentFeeHold.Code = .PrePaymentFeeHoldCode
      CE_PrePaymentSumma.Value = .PrePaymentSumma
      CE_Percent.Value = .Percent
      DD_PrePaySyntAcc.Code = .PrePaySyntAcc

      If Doc.ParamAnalyticsCount = 0 Then
      Else
        DD_AnalyticGroup1.Code = .AnalyticGroup1
        If Doc.ParamAnalyticsCount = 2 Then
          DD_AnalyticGroup2.Code = .AnalyticGroup2
        End If
      End If

      CB_Comment.EditValue = .Comment


      ' Every stored row reaches the grid, whatever its paid amount, because FillDocument
      ' rebuilds EmplList from this grid list.
      WGPaymentsList.Clear()
      ' Rows are added as the same objects held by Doc.EmplList; any row locks the header
      ' department and the load button.
      If .EmplList.Count > 0 Then
        For Each eRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In .EmplList
          WGPaymentsList.Add(eRow)
        Next
        If WGPaymentsList.Count > 0 Then
          DD_Department.IsReadOnly = True
          BE_LoadEmplList.IsEnabled = False
        End If
      End If
      ' Collapsing the parent layout item hides the label with the editor. For other types the
      ' inputs stay visible but are locked once rows exist, e.g. 3 loaded rows make all three
      ' read-only.
      If .PaymentType = "1" Then
        CType(CE_PrePaymentSumma.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
        CType(CE_Percent.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
        CType(DD_PrePaymentFeeHold.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
      Else
        CE_PrePaymentSumma.IsReadOnly = WGPaymentsList.Count > 0
        CE_Percent.IsReadOnly = WGPaymentsList.Count > 0
        DD_PrePaymentFeeHold.IsReadOnly = WGPaymentsList.Count > 0
      End If
      ' Rebinding and refreshing makes the grid show rows added to the list in bulk.
      WGPaymentsGrid.ItemsSource = WGPaymentsList
      WGPaymentsGrid.Grid.RefreshData()

      If WGPaymentsList.Count > 0 Then
        BE_LoadEmplList.IsEnabled = False
      Else
        BE_LoadEmplList.IsEnabled = True
      End If

      ' Each stored entry is passed through Clone(Doc) into a new list, so the control holds its
      ' own row objects rather than the stored list.
      Dim GLERows = New List(Of EntriesEngine.EntriesRow)()
      For Each sEntryRow In Doc.GetStoredEntriesList
        GLERows.Add(sEntryRow.Clone(Doc))
      Next
      GLE_Entries.EntriesRows = GLERows

    End With

  End Sub

  ''' <summary>
  ''' The parameter is the read-only flag: True locks date, payment type and grid.
  ''' </summary>
  Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
    DC_Date.IsReadOnly = OnEdit
    DD_PaymentType.IsReadOnly = OnEdit
    WGPaymentsGrid.IsReadOnly = OnEdit
  End Sub

  Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
    SetNextDocumentNumber()
    ' Selecting the proposed number lets the user overwrite it by typing.
    BE_DocNum.SelectAll()
  End Sub


  ''' <summary>
  ''' Keeps DocParams in step with the header so generated entries use the chosen analytics.
  ''' </summary>
  Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
    DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
  End Sub

  Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
    DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
  End Sub

  ''' <summary>
  ''' Report and jump-to buttons are created unconditionally because other code sets their
  ''' IsEnabled; only their links depend on permissions. The create-based-on button exists only when
  ''' permitted and otherwise stays Nothing.
  ''' </summary>
  Private Sub AddItemsToRibbon()
    AddRibbonPageGroupReportes()
    AddRibbonPageGroupActions()

    BarSubItemReports = New BarSubItem
    With BarSubItemReports
      .Content = ""
      .Glyph = UI.Settings.GetImage("report_16.png")
      .LargeGlyph = UI.Settings.GetImage("report_32.png")
    End With

    BarButtonWgRepEntries = New BarButtonItem
    ' The report link is added only when the salary subsystem allows the entries report.
    If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.SalarySS, BusinessObjects.NavigationBarCommands.WGEntries, True) Then
      With BarButtonWgRepEntries
        .Content = BusinessObjects.Resources.Resources.WgRepEntries
        .Glyph = UI.Settings.GetImage("report_16.png")
        .LargeGlyph = UI.Settings.GetImage("report_32.png")
      End With
      RibbonPageGroupReportes.ItemLinks.Add(BarButtonWgRepEntries.CreateLink)
      ' A second link to the same button, with Replace merge, is placed under the reports
      ' sub-item.
      Dim blItem As BarItemLink = BarButtonWgRepEntries.CreateLink
      blItem.MergeType = DevExpress.Xpf.Bars.BarItemMergeType.Replace
      BarSubItemReports.ItemLinks.Add(blItem)

    End If

    ' Create-based-on is offered when the user may work with either payment orders or cash output
    ' orders.
    If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PaymentOrder, True) _
          OrElse BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.CashOutputOrder, True) Then
      BarButtonCreateBasedOnDoc = New BarButtonItem
      With BarButtonCreateBasedOnDoc
        .Content = Core.Resources.CreateBasedOnDoc
        ' Shortcut Ctrl+Shift+Y.
        .KeyGesture = New Input.KeyGesture(Input.Key.Y, Input.ModifierKeys.Control Or Input.ModifierKeys.Shift)
        .Glyph = UI.Settings.GetImage("doc_based_on_16.png")
        .LargeGlyph = UI.Settings.GetImage("doc_based_on_32.png")
      End With
      BarManager.Items.Add(BarButtonCreateBasedOnDoc)
      RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
      Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)

    End If


    BarButtonJumpTo = New BarButtonItem
    If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
      With BarButtonJumpTo
        .Content = Core.Resources.JumpTo
        .Glyph = UI.Settings.GetImage("doc_JumpTo_16.png")
        .LargeGlyph = UI.Settings.GetImage("doc_JumpTo_32.png")
      End With
      RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
      Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
    End If

    ' The reports sub-item is registered after its links have been added above.
    BarManager.Items.Add(BarSubItemReports)
    Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)

  End Sub

  Private Sub BarButtonWgRepEntries_ItemClick(sender As System.Object, e As ItemClickEventArgs) Handles BarButtonWgRepEntries.ItemClick
    ' Opens the entries report for this document by its ISN.
    modDocumentWindow.ShowDocReportByISN(NavigationBarCommands.WGEntries, Doc, False)
  End Sub


  ''' <summary>
  ''' Builds a context menu of documents that can be created from this one. The source must be
  ''' stored, unchanged and not a draft or deleted. Otherwise the user is asked to save, and
  ''' answering No or a failed SaveDocument ends the click.
  ''' </summary>
  Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As System.Object, e As ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
    Try
      If Not Doc.StoredInDb OrElse IsChanged OrElse Doc.IsDraftOrDeleted Then
        Dim dlgRes = Core.UI.MessageBox.Show(Core.Resources.ForActionMustSaveDoc, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
        If dlgRes <> MessageBoxResult.Yes OrElse Not SaveDocument(False) Then Exit Sub
      End If

      Dim CMenu As New System.Windows.Controls.ContextMenu
      CMenu.FontFamily = New System.Windows.Media.FontFamily(Settings.GetFontFamily)
      CMenu.FontSize = Settings.GetFontSize
      Dim tsMenuItem As System.Windows.Controls.MenuItem


      ' Only document types returned by the provider produce items. Cash out yields two items with
      ' the same Tag, told apart later by header text; if neither type is returned, the menu opens
      ' empty.
      Dim docTypes As List(Of DocumentTypesRow) = BOS.Data.GetDocumentTypesDataProviderInnerDir(, "DOCUMENT").Execute
      For Each row In docTypes
        If row.fType = DocumentType.CashOutDoc Then
          tsMenuItem = New System.Windows.Controls.MenuItem
          tsMenuItem.Header = BusinessObjects.Resources.Resources.CashOutDocGeneral
          tsMenuItem.Tag = row.fType
          AddHandler tsMenuItem.Click, AddressOf Me.CreateNewDocuments
          CMenu.Items.Add(tsMenuItem)

          tsMenuItem = New System.Windows.Controls.MenuItem
          tsMenuItem.Header = BusinessObjects.Resources.Resources.CashOutDocsByEmpl
          tsMenuItem.Tag = row.fType
          AddHandler tsMenuItem.Click, AddressOf Me.CreateNewDocuments
          CMenu.Items.Add(tsMenuItem)

        ElseIf row.fType = DocumentType.PayOrdDoc Then
          tsMenuItem = New System.Windows.Controls.MenuItem
          tsMenuItem.Header = BusinessObjects.Resources.Resources.PaymentOrdersByEmpl
          tsMenuItem.Tag = row.fType
          AddHandler tsMenuItem.Click, AddressOf Me.CreateNewDocuments
          CMenu.Items.Add(tsMenuItem)
        End If
      Next


      CMenu.ToolTip = Core.Resources.NewDocuments
      ' Centred on the window with no offset; setting IsOpen shows it immediately.
      CMenu.PlacementTarget = Me
      CMenu.Placement = Windows.Controls.Primitives.PlacementMode.Center
      CMenu.VerticalOffset = 0
      CMenu.HorizontalOffset = 0
      CMenu.IsOpen = True

    Catch ex As Exception
      Settings.ErrorHandler(ex)
    End Try

  End Sub


  ''' <summary>
  ''' Dispatches on the menu item's Tag. Both cash-out items share a Tag, so the header text is
  ''' compared with the general cash-out resource string to choose between one general document and
  ''' per-employee documents.
  ''' </summary>
  Private Sub CreateNewDocuments(sender As Object, e As RoutedEventArgs)
    Try
      Dim tsMenuItem As System.Windows.Controls.MenuItem = CType(sender, System.Windows.Controls.MenuItem)
      Select Case CType(tsMenuItem.Tag, DocumentType)
        Case DocumentType.PayOrdDoc
          modDocumentWindow.CreateNewPaymentOrdersByEmplCommon(Doc)
        Case DocumentType.CashOutDoc
          If CStr(tsMenuItem.Header) = BusinessObjects.Resources.Resources.CashOutDocGeneral Then
            modDocumentWindow.CreateNewCashOutDocCommon(Doc, "")
          Else
            modDocumentWindow.CreateNewCashOutDocsByEmplCommon(Doc)
          End If
      End Select
    Catch ex As Exception
      Settings.ErrorHandler(ex)
    End Try
  End Sub


  Private Sub BarButtonJumpTo_ItemClick(sender As System.Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
    ' Opens the all-documents journal with a one-day range, from and to the document date,
    ' positioned on this document's ISN.
    modDocumentWindow.JumpToDocInJournal(Doc.ISN, DocumentType.WG_PaymentDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
  End Sub
  ''' <summary>
  ''' Copies the controls back into Doc before storing. Empty dates become Nothing. The employee
  ''' list is rebuilt from the grid, and for new documents or drafts being posted, employees are
  ''' checked for employment at the date.
  ''' </summary>
  Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
    With Doc
      .DocNum = BE_DocNum.Text
      If DC_Date.EditValue IsNot Nothing Then
        .DocDate = DC_Date.EditValue.Value
      Else
        .DocDate = Nothing
      End If

      If DC_TransDate.EditValue IsNot Nothing Then
        .TransDate = DC_TransDate.EditValue.Value
      Else
        .TransDate = Nothing
      End If

      ' The calculation date is fixed when the document is first stored; later saves keep the
      ' stored value.
      If Not .StoredInDb Then .CalcDate = BOS.Params.WgCalcDate

      .PaymentType = DD_PaymentType.Code

      ' Prepayment fields are written whatever the payment type, including when their inputs are
      ' collapsed.
      .PrePaymentFeeHoldCode = DD_PrePaymentFeeHold.Code
      .Percent = CE_Percent.Value
      .PrePaymentSumma = CE_PrePaymentSumma.Value

      .PrePaySyntAcc = DD_PrePaySyntAcc.Code
      .CorrSyntAcc = DD_CorrSyntAcc.Code

      .Department = DD_Department.Code
      If Doc.ParamAnalyticsCount = 0 Then
      Else
        .AnalyticGroup1 = DD_AnalyticGroup1.Code
        If Doc.ParamAnalyticsCount = 2 Then
          .AnalyticGroup2 = DD_AnalyticGroup2.Code
        End If
      End If
      .Comment = CB_Comment.Text

      ' Clearing and refilling keeps Doc.EmplList identical to the grid, including rows the user
      ' deleted or added.
      .EmplList.Clear()
      For Each wgPayment As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In WGPaymentsList
        .EmplList.Add(wgPayment)
      Next

      ' Checks run for unsaved documents and for drafts being posted; saving a draft again as a
      ' draft skips them.
      If (Not Doc.StoredInDb) OrElse (Doc.IsDraft AndAlso Not sr.MakeDraft) Then

        Dim arr As New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        WG_ConstFeeHold.WGConstFeeHoldSpecificationRow.ValidateList(.EmplList)

        If bUseHRSystem Then
          arr = BOS.CS.CheckEmplIsWork(DC_Date.EditValue.Value, .EmplList)
        Else
          arr = BOS.CS.CheckDateOnDateOff(.EmplList)
        End If
        .CheckEmployeeDateOnDateOff = False

        ' A shorter filtered list means some employees fail the check. Yes keeps all rows; No
        ' stores only the valid ones. Example: 5 rows with 2 not working gives 3, and No stores
        ' those 3. If none remain, the exception aborts the store.
        If .EmplList.Count <> arr.Count Then
          If Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ConfirmConstFeeHoldPaymentAbsentOp, Caption, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
            .EmplList = arr
            If .EmplList.Count = 0 Then
              Throw New QuataVik.Core.ASException(BusinessObjects.Resources.Resources.InListNotExistsRowToSave, "EmplList")
            End If
          End If
        End If
      End If

      ' Manually edited entries are copied into the document as they are; otherwise the store
      ' request asks for entries to be regenerated.
      If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
        .SetNewEntryList()
        For Each entry As EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
          .AddNewEntry(entry)
        Next
      Else
        sr.RegenerateEntries = True
      End If
    End With
  End Sub

  Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
    With Doc
      ' The counter moves only when this save used the proposed number, compared trimmed. For
      ' example, a counter of "15" and a saved "15" set the counter to the next number; a manually
      ' typed "40" leaves it unchanged.
      If BOS.Params.PaymentNumber.Trim = .DocNum.Trim Then BOS.Params.PaymentNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
      WriteInHistory()

      ' Refreshes the open list panel, if any, so it shows this document's new state.
      Dim dvp As DataViewPanel = UI.Settings.HostingEnvironment.FindDataViewPanel(dvpID)
      If dvp IsNot Nothing Then
        dvp.Update(.ISN, True)
      End If
    End With

    ' A stored document now supports the report and journal jump.
    BarButtonWgRepEntries.IsEnabled = True
    BarButtonJumpTo.IsEnabled = True
  End Sub


  ''' <summary>
  ''' Maps document field names to their editors; unknown names give Nothing, and so do the analytic
  ''' names when their dropdowns were not created.
  ''' </summary>
  Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
    Select Case name
      Case "Date" : Return DC_Date
      Case "CalcDate" : Return DC_CalcDate
      Case "AnalyticGroup1" : Return DD_AnalyticGroup1
      Case "AnalyticGroup2" : Return DD_AnalyticGroup2
      Case "EmplList" : Return WGPaymentsGrid
      Case "TransDate" : Return DC_TransDate
      Case "EntriesEngine", "Entries" : Return GLE_Entries
      Case Else : Return Nothing
    End Select
  End Function

  ''' <summary>
  ''' Fills an empty grid. Payment type "2" builds rows from a percentage of a fee/hold or from a
  ''' fixed sum; other types take positive amounts from the payments list for the header department.
  ''' Validation errors are thrown as ASException and reported by the catch block.
  ''' </summary>
  Private Sub BE_LoadEmplList_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BE_LoadEmplList.Click
    Try

      If DD_PaymentType.Code.Trim = "2" Then
        ' A percentage needs a fee/hold to apply to, and at least one of percentage or sum must be
        ' non-zero; focus moves to the field to correct.
        If CE_Percent.Value <> 0 AndAlso String.IsNullOrWhiteSpace(DD_PrePaymentFeeHold.Code) Then
          SetFocus(DD_PrePaymentFeeHold)
          Throw New ASException(BusinessObjects.Resources.Resources.WOperAutoFeesProcNoFH)
        End If
        If CE_Percent.Value = 0 AndAlso CE_PrePaymentSumma.Value = 0 Then
          SetFocus(CE_PrePaymentSumma)
          Throw New ASException(BusinessObjects.Resources.Resources.WOperAutoFeesSumOrProc)
        End If
        Dim arr As New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)

        ' The percentage branch wins when both are set. Example: fee/hold sum 1000 at 40 percent
        ' gives 400, rounded to WgRoundDegree and passed through
        ' CalcBackAndCoeffSummForOneFeeHold; employees whose result is 0 are skipped.
        If Not String.IsNullOrWhiteSpace(DD_PrePaymentFeeHold.Code) AndAlso CE_Percent.Value <> 0 Then
          For Each wgeRow As WGEntriesRow In BOS.CS.GetEmplFeeHoldSumm(DD_PrePaymentFeeHold.Code, DD_Department.Code, bUseHRSystem, DC_Date.EditValue.Value)

            Dim emplRow = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
            emplRow.EmplID = wgeRow.EmplID
            emplRow.EmplName = wgeRow.EmplName
            emplRow.EmplCode = wgeRow.EmplCode
            emplRow.Department = wgeRow.Department
            emplRow.SummaR = BOS.CS.CalcBackAndCoeffSummForOneFeeHold(DD_PrePaymentFeeHold.Code, emplRow.EmplID, (wgeRow.Summa * CE_Percent.Value / 100).RoundAs(BOS.Params.WgRoundDegree))
            emplRow.Summa = BOS.CS.GetNetSalary(wgeRow.EmplID)

            If emplRow.SummaR <> 0 Then arr.Add(emplRow)

          Next

        ElseIf CE_PrePaymentSumma.Value <> 0 Then
          ' Fixed-sum branch: every cached employee of the header department gets the same SummaR,
          ' with the net salary in Summa.
          For Each row As BusinessObjects.Directories.EmployeesCacheRow In BOS.Cache.Employees.GetList(DD_Department.Code)
            Dim emplRow = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
            emplRow.EmplID = row.EmployeeID
            emplRow.EmplName = row.Caption
            emplRow.EmplCode = row.EmployeeCode
            emplRow.Department = row.DepartmentCode
            emplRow.Summa = BOS.CS.GetNetSalary(row.EmployeeID)
            emplRow.SummaR = CE_PrePaymentSumma.Value
            arr.Add(emplRow)
          Next
        End If

        ' Rows are filtered to employees still employed at the document date, by the not-off check
        ' or the HR working check depending on parameters.
        If Not BOS.Params.WgUseHRSystem Then
          arr = BOS.CS.CheckEmplIsNotOff(DC_Date.EditValue.Value, arr)
        Else
          arr = BOS.CS.CheckEmplIsWork(DC_Date.EditValue.Value, arr)
        End If

        For Each fhRow In arr
          WGPaymentsList.Add(fhRow)
        Next
      Else

        For Each wgeRow As WGEntriesRow In BOS.CS.GetPaymentsList(-1, DD_Department.Code.Trim)
          ' Only employees with a positive amount are loaded; the name and tab number come from
          ' the employee cache, and Summa and SummaR both start at that amount.
          If wgeRow.SummaR > 0 Then
            Dim emplRow = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
            With wgeRow
              emplRow.EmplID = .EmplID

              Dim emplCache As BusinessObjects.Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(.EmplID)
              emplRow.EmplName = emplCache.Caption
              emplRow.EmplCode = emplCache.EmployeeCode

              emplRow.Department = .Department
              emplRow.Summa = .SummaR
              emplRow.SummaR = emplRow.Summa
            End With
            WGPaymentsList.Add(emplRow)
          End If
        Next
      End If


      ' Any loaded row locks the header department and load button, and for type "2" also the
      ' prepayment inputs, matching the other grid handlers.
      If WGPaymentsList.Count > 0 Then
        If DD_PaymentType.Code = "2" Then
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

  Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
    ' The transaction date and DocParams follow only a valid, non-empty date; this overwrites any
    ' manually entered transaction date.
    If DC_Date.DoValidate() Then
      If DC_Date.EditValue IsNot Nothing Then
        DC_TransDate.EditValue = DC_Date.EditValue
        DocParams.ParamDate = DC_Date.EditValue.Value
      End If
    End If
  End Sub

  Private Sub DD_Department_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Department.EditValueChanged
    ' A header department forces it on every row, so the row department column becomes read-only;
    ' clearing it makes the column editable again.
    WGPaymentsGrid.Grid.Columns("Department").ReadOnly = Not String.IsNullOrWhiteSpace(DD_Department.Code)
  End Sub

  Private Sub WGPaymentsGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles WGPaymentsGrid.AddingRow
    ' New rows inherit the header department; e.rowNumber reports the appended row's index, which
    ' is the last position.
    Dim wgFHRow As New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
    wgFHRow.Department = DD_Department.Code
    WGPaymentsList.Add(wgFHRow)

    e.rowNumber = WGPaymentsList.Count - 1

    ' Adding a row applies the same locks as loading.
    If DD_PaymentType.Code = "2" Then
      CE_PrePaymentSumma.IsReadOnly = True
      CE_Percent.IsReadOnly = True
      DD_PrePaymentFeeHold.IsReadOnly = True
    End If
    DD_Department.IsReadOnly = True
    BE_LoadEmplList.IsEnabled = False
  End Sub

  Private Sub WGPaymentsGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles WGPaymentsGrid.ClickDropDown
    Dim wgFHRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow
    wgFHRow = CType(WGPaymentsGrid.Grid.GetRow(e.rowHandle), WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
    If wgFHRow Is Nothing Then Exit Sub
    Try

      ' Only the tab number column has a picker. The browser lists employees of the row's
      ' department and starts at the typed value; a confirmed choice returns the value member and
      ' fills the row's id, name, code and department.
      If e.column Is EmplTabNumCol Then
        Dim emplDWnd As IDataView = New EmployeesDataView(True, wgFHRow.Department)
        Dim mB As New ModalBrowser(emplDWnd)
        mB.LookUpValue = e.value

        mB.Owner = e.Owner
        mB.Left = e.Left
        mB.Top = e.Top

        If mB.Show Then
          e.newValue = emplDWnd.ValueMember(mB.SelectedRowIndex)

          With CType(emplDWnd.Data(mB.SelectedRowIndex), BusinessObjects.Directories.EmployeesCacheRow)
            wgFHRow.EmplID = .EmployeeID
            wgFHRow.EmplName = .Caption
            wgFHRow.EmplCode = .EmployeeCode
            wgFHRow.Department = .DepartmentCode
          End With
        End If
      End If

    Catch ex As Exception
      Settings.ErrorHandler(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Recomputes locks after a deletion: rows remaining keep everything locked, and an empty list
  ''' unlocks the department, the load button and, for type "2", the prepayment inputs.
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
    Else
      If DD_PaymentType.Code = "2" Then
        CE_PrePaymentSumma.IsReadOnly = False
        CE_Percent.IsReadOnly = False
        DD_PrePaymentFeeHold.IsReadOnly = False
      End If
      DD_Department.IsReadOnly = False
      BE_LoadEmplList.IsEnabled = True
    End If
  End Sub
  Private Sub WGPaymentsGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles WGPaymentsGrid.DublicatingRow
    Dim wgFHRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow
    wgFHRow = CType(WGPaymentsGrid.Grid.GetRow(e.rowHandle), WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
    If wgFHRow Is Nothing Then Exit Sub

    ' The source row's Clone receives the new row, which is appended at the end; e.newRowNumber
    ' gives its index.
    Dim newRow = New WG_ConstFeeHold.WGConstFeeHoldSpecificationRow(Doc)
    wgFHRow.Clone(newRow)
    WGPaymentsList.Add(newRow)

    e.newRowNumber = WGPaymentsList.Count - 1
  End Sub

  Private Sub WGConstFHGrid_RefreshButtons(sender As Object, e As EventArgs) Handles WGPaymentsGrid.RefreshButtons
    ' Keeps the load button in step with the row count after grid button refreshes.
    If WGPaymentsList.Count > 0 Then
      BE_LoadEmplList.IsEnabled = False
    Else
      BE_LoadEmplList.IsEnabled = True
    End If
  End Sub

  ''' <summary>
  ''' Handles tab number edits only. An empty value resets the row. A changed value zeroes SummaR,
  ''' rejects a tab number already used by another row, then resolves the employee from the cache by
  ''' the row's EmplCode.
  ''' </summary>
  Private Sub WGPaymentsTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles WGPaymentsTableView.CellValueChanged
    Dim wgFHRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow
    wgFHRow = CType(WGPaymentsGrid.Grid.GetRow(e.RowHandle), WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
    If wgFHRow Is Nothing Then Exit Sub

    If e.Column Is EmplTabNumCol Then
      Try

        If e.Value Is Nothing Then
          wgFHRow.EmplID = -1
          wgFHRow.EmplName = ""
          wgFHRow.Summa = 0
          wgFHRow.SummaR = 0
          WGPaymentsGrid.Grid.RefreshData()
        Else

          ' Switching to a different employee discards the amount entered for the previous one.
          If e.OldValue IsNot Nothing AndAlso e.OldValue.ToString <> e.Value.ToString Then
            wgFHRow.SummaR = 0
          End If

          Dim tabNum As String = e.Value.ToString

          For Each eRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In WGPaymentsList
            If wgFHRow IsNot eRow AndAlso tabNum = eRow.EmplCode Then
              Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ExistEmplWithTabelNumInEmplList, tabNum), CommonConst.ProgramName)
            End If
          Next
          With wgFHRow
            ' An unknown code clears the employee and all amounts so the row cannot carry stale
            ' values.
            Dim cacheEmpl As BusinessObjects.Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(.EmplCode)
            If cacheEmpl Is Nothing Then
              .EmplID = -1
              .EmplName = ""
              .Hours = 0
              .Days = 0
              .Summa = 0
              .SummaR = 0
            Else
              .EmplID = cacheEmpl.EmployeeID
              .EmplName = cacheEmpl.Caption

              ' With the HR system the department is looked up at the document date; otherwise the
              ' cached department is used.
              If bUseHRSystem Then
                .Department = BOS.CS.GetEmplDepartmentByDate(DC_Date.EditValue.Value, cacheEmpl.EmployeeID)
              Else
                .Department = cacheEmpl.DepartmentCode
              End If

              Dim wgOb As List(Of WGEntriesRow) = BOS.CS.GetPaymentsList(.EmplID)
              ' Only the first payments-list row counts. For example, SummaR 250 sets Summa and
              ' SummaR to 250, while 0 or no rows set both to 0.
              If wgOb.Count <> 0 AndAlso wgOb(0).SummaR > 0 Then
                .Summa = wgOb(0).SummaR
                .SummaR = wgFHRow.Summa
              Else
                .Summa = 0
                .SummaR = 0
              End If
            End If
          End With
          WGPaymentsGrid.Grid.RefreshData()
        End If

      Catch ex As Exception
        ' Any failure, including a duplicate tab number, leaves the row without employee or
        ' amounts before the error is shown.
        wgFHRow.EmplID = -1
        wgFHRow.EmplName = ""
        wgFHRow.Summa = 0
        wgFHRow.SummaR = 0
        WGPaymentsGrid.Grid.RefreshData()
        Settings.ErrorHandler(ex)
      End Try

    End If
  End Sub

  Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
    StatusBarCurrentRow.Content = msg
  End Sub

  Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
    ' Entries are regenerated without storing the document; on success the control is reloaded
    ' from the document.
    If RegenerateEntriesWithoutStore() Then RefreshEntriesControlFromDocument()
  End Sub

  Protected Overrides Sub RefreshEntriesControlFromDocument()
    ' Binds the list returned by GetStoredEntriesList directly, whereas LoadDataToControls clones
    ' each entry first.
    GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
  End Sub

  Protected Overrides Sub onPrintPreview(template As Core.Directories.PrintTemplate, mode As PrintMode)
    PrintPreview(Doc, template, mode)
  End Sub

  Protected Overrides Function AllowPrint() As Boolean
    Return True
  End Function

  Protected Overrides Function AllowPrintOnNew() As Boolean
    Return True
  End Function

  Protected Overrides Function PrintTemplates() As List(Of Core.Directories.PrintTemplate)
    ' Templates come from the "D" template cache, selected by the document type converted to a
    ' byte.
    Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(CType(Doc.DocType, Byte))
  End Function

  Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
    Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(CType(Doc.DocType, Byte))
  End Function

  Private Sub DD_PaymentType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_PaymentType.EditValueChanged
    ' Reacts only to a real change of code. Type "1" hides the prepayment inputs, shows net
    ' amounts and clears and locks the prepayment account. Other types show the inputs, locked if
    ' rows exist, hide the net column and unlock the account.
    If CType(e.NewValue, String) <> CType(e.OldValue, String) Then

      If DD_PaymentType.Code = "1" Then
        CType(CE_PrePaymentSumma.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
        CType(CE_Percent.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
        CType(DD_PrePaymentFeeHold.Parent, LayoutItemWithRequired).Visibility = Visibility.Collapsed
        WGPaymentsGrid.Grid.Columns("Summa").Visible = True
        DD_PrePaySyntAcc.Code = ""
        DD_PrePaySyntAcc.IsReadOnly = True
      Else
        CType(CE_PrePaymentSumma.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
        CType(CE_Percent.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
        CType(DD_PrePaymentFeeHold.Parent, LayoutItemWithRequired).Visibility = Visibility.Visible
        CE_PrePaymentSumma.IsReadOnly = WGPaymentsList.Count > 0
        CE_Percent.IsReadOnly = WGPaymentsList.Count > 0
        DD_PrePaymentFeeHold.IsReadOnly = WGPaymentsList.Count > 0
        WGPaymentsGrid.Grid.Columns("Summa").Visible = False
        DD_PrePaySyntAcc.IsReadOnly = False

      End If
    End If
  End Sub

End Class
