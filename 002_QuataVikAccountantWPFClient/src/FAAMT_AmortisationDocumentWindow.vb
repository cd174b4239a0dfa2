' Edits a fixed-asset amortisation document: a header with date, number, optional analytic group
' dropdowns and a comment, a tab with a grid of inventory-number rows, and a tab of accounting
' entries. The base-class mode hooks (OnNew, OnEdit, OnView, OnNewAfterSave) copy the document
' into the controls and set which parts are read-only. FillDocument copies the controls back
' before storing, and AfterStore advances the next-number parameter and refreshes the list panel
' the window was opened from. InvNumsList is shared by the grid and the document's FAAmortList,
' and DocParams carries header values to the entries control. Every hook relies on controls
' created in ConstructUI.
Imports QuataVik.Accountant.BusinessObjects
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.NavBar
Imports System.Data
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Bars
Imports System.Windows.Controls
Imports DevExpress.Xpf.Spreadsheet
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports DevExpress.Xpf.Core

Public Class FAAMT_AmortisationDocumentWindow

    Inherits EntriesDocumentWindow
    ''' <summary>
    ''' Which list opened the window; OnNew and AfterStore branch on it.
    ''' </summary>
    Public Enum CardFolder As Short
        FolderDocuments = 0
        FolderPIO = 1
    End Enum
    ''' <summary>
    ''' Public field set by the caller; if left unset it is FolderDocuments (0).
    ''' </summary>
    Public Folder As CardFolder


    Private mFAAMT_Amortisation As FAAMT_Amortisation

#Region "controls"
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_AnalyticGroup1, DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    Private WithEvents InvNumGrid As DocumentGridControl
    Private WithEvents InvNumTableView As TableView
    ''' <summary>
    ''' The grid's item source; its rows are the same objects as in FAAmortList, so grid edits
    ''' change the rows FillDocument later copies back.
    ''' </summary>
    Private InvNumsList As System.ComponentModel.BindingList(Of FAAMT_Amortisation.FAAmortSpecificationRow)
    Private InvNumCodeCol As DocumentGridColumn
    Private WithEvents GLE_Entries As EntriesControl
#End Region

#Region "Variables"
    Private DocParams As PatternParams
    ''' <summary>
    ''' Set when the document is reloaded, so OnEdit rebinds the code column's data view once,
    ''' because the right view depends on the new document's StoredInDb and IsDraftOrDeleted.
    ''' </summary>
    Private IsRequiredBindInvNumCodeCol As Boolean
#End Region
#Region "Ribbon"
    Private WithEvents BarSubItemReports As BarSubItem
    Private WithEvents BarButtonFAOperReport As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

#End Region

#Region "Properties"
    ''' <summary>
    ''' The setter also assigns the base Doc, so base-class storing and this window always work on
    ''' the same object.
    ''' </summary>
    Public Property FAAMT_AmortisationDoc() As FAAMT_Amortisation
        Get
            Return mFAAMT_Amortisation
        End Get
        Set(ByVal Value As FAAMT_Amortisation)
            mFAAMT_Amortisation = Value
            Doc = Value
        End Set
    End Property

    Protected Overrides Sub ReLoadDocument(ByVal ReLoadedDoc As PersistableObject)
        FAAMT_AmortisationDoc = ReLoadedDoc
        IsRequiredBindInvNumCodeCol = True
    End Sub

    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return FAAMT_AmortisationDoc.Decode(True)
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "FixedAssets_Documents_Amortisation"
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds all controls once; the mode hooks only load values and toggle read-only flags on
    ''' them.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        ' результаты, отображаемые панелью ленты, переносим в панель инструментов
        AddItemsToRibbon()
        ' Both buttons act on a stored document; AfterStore enables them after the first save.
        If Not FAAMT_AmortisationDoc.StoredInDb Then
            BarButtonFAOperReport.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If
        ' Account list for the grid's expense-account column.
        Dim AccountListDV As ChartOfAccountsListDataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.PartnerIdent, ChartOfAccountsPartnerIdentType.PartnerIdent), "", "", False, True)
        Dim MainGroup As LayoutGroup = Me.AddLayoutGroup(Nothing, LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
        DC_Date = Me.AddDateControl(MainGroup, Core.Resources.DateWord, True, False, Windows.HorizontalAlignment.Left)
        DC_Date.Margin = New Windows.Thickness(0, 0, 10, 0)
        BE_DocNum = Me.AddButtonEditControl(MainGroup, Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, Windows.HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        ' The analytic dropdowns exist only when ParamAnalyticsCount is non-zero, and the second
        ' only when it is 2; every later use repeats this check because otherwise the fields stay
        ' Nothing.
        If FAAMT_AmortisationDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = Me.AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", 0, True), False, Windows.HorizontalAlignment.Left)
            If FAAMT_AmortisationDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = Me.AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", 0, True), False, Windows.HorizontalAlignment.Left)
            End If
        End If
        ' Offers captions from the STDCOMM cache, but the combo still accepts any text up to 255
        ' characters.
        Dim commentList = BOS.Cache.CodeCaptionCache("STDCOMM").GetList()
        CB_Comment = AddComboBoxControl(Nothing, Core.Resources.Comment, 255, False, commentList.Select(Function(row As CodeCaptionPairsRow) row.Caption), Windows.HorizontalAlignment.Stretch)
        Dim AccountTabControl As DXTabControl = AddTabControl(Nothing)
        Dim InvNumsGroup As LayoutGroup

        InvNumsGroup = AddTabedGroup(AccountTabControl, BusinessObjects.Resources.Resources.FAInvNumsUnion, "")
        InvNumGrid = AddGrid(InvNumsGroup, BusinessObjects.Resources.Resources.FAInvNumsUnion, Windows.HorizontalAlignment.Stretch, Windows.VerticalAlignment.Stretch, False)

        With InvNumGrid
            ' Rows cannot be added or deleted at first; SetReadOnlyOnEditOnNewAfterSave opens
            ' AllowAdd and AllowDelete when the mode allows it.
            .IsRequired = True
            .AllowAdd = False
            .AllowDelete = False
            .AllowDublicate = False
            InvNumTableView = .View
            Dim FAInvNumsDataView As IDataView = New FAInvNumsDataView(True)
            ' New, draft or deleted documents pick codes from folder "9" of the card folders view;
            ' stored documents use the full inventory-number view. BindInvNumCodeColDataView
            ' applies the same rule later.
            If (Not FAAMT_AmortisationDoc.StoredInDb OrElse FAAMT_AmortisationDoc.IsDraftOrDeleted) Then
                FAInvNumsDataView = New FACardFoldersDataView("9", True)
            End If

            InvNumCodeCol = .AddDropDownColumn("InvNumCode", BusinessObjects.Resources.Resources.FAInvNumUnion, FAInvNumsDataView, False, False)
            ' Locked until SetReadOnlyOnEditOnNewAfterSave finds the grid editable.
            InvNumCodeCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False

            Dim InvNumCaptionCol As DocumentGridColumn = .AddStringColumn("InvNumCaption", Core.Resources.Name, 255, True)
            InvNumCaptionCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            InvNumCaptionCol.Width = 255

            .AddDropDownColumn("ExpSyntAccount", BusinessObjects.Resources.Resources.ExpAcc, AccountListDV, False, False)

            ' Starts empty; LoadDataToControls fills it and binds it to the grid.
            InvNumsList = New System.ComponentModel.BindingList(Of FAAMT_Amortisation.FAAmortSpecificationRow)
        End With

        ' The group variable is reused for the transactions tab.
        InvNumsGroup = AddTabedGroup(AccountTabControl, BusinessObjects.Resources.Resources.Transactions, "")
        GLE_Entries = AddEntriesControl(InvNumsGroup, Windows.HorizontalAlignment.Stretch, Windows.VerticalAlignment.Stretch)
        GLE_Entries.AllowPattern = False
        ' Seeded with today's date; the date and analytic change handlers keep it in step with the
        ' header so the entries control sees the document's values.
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate(), BOS.NCC())
        GLE_Entries.DocParams = DocParams
        MinWidth = SizeCalculator.Width(530)
        MinHeight = SizeCalculator.Height(300)
        RegistryKey = DocumentType.FAAMT_AmortisationDoc.ToString()
        RestoreSettings(600, 500)
        ' A freshly built window has nothing to rebind yet.
        IsRequiredBindInvNumCodeCol = False
    End Sub

    ''' <summary>
    ''' Loads the new document, then replaces its number with the next one. The date becomes today
    ''' when no rows were preloaded or the window came from the documents folder. Otherwise the
    ''' preloaded document's date is kept.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        ' The entries control starts from an empty list for a new document.
        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of EntriesEngine.EntriesRow)
        LoadDataToControls()
        SetNextDocumentNumber()
        If InvNumsList.Count = 0 OrElse Folder = CardFolder.FolderDocuments Then
            DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        End If
        SetReadOnlyOnEditOnNewAfterSave()
    End Sub

    ''' <summary>
    ''' Swaps in a fresh document object so the next store creates a new record. It clears the rows
    ''' and rebinds the code column to the new-document view, because StoredInDb is now false, and
    ''' it disables the buttons that need a stored document.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        FAAMT_AmortisationDoc = New FAAMT_Amortisation(BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()

        InvNumsList.Clear()
        BindInvNumCodeColDataView()

        SetReadOnlyOnEditOnNewAfterSave()
        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of EntriesEngine.EntriesRow)
        BarButtonFAOperReport.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Passes Not IsDraftOrDeleted, so a stored, posted document has its date and grid locked,
    ''' while drafts and deleted documents stay editable.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(Not mFAAMT_Amortisation.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        If IsRequiredBindInvNumCodeCol Then
            BindInvNumCodeColDataView()
            IsRequiredBindInvNumCodeCol = False
        End If
        WriteInHistory()
    End Sub

    ''' <summary>
    ''' View mode locks every editor, including those that edit mode leaves open.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(True)

        BE_DocNum.IsReadOnly = True
        If FAAMT_AmortisationDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If FAAMT_AmortisationDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CB_Comment.IsReadOnly = True

        GLE_Entries.IsReadOnly = True


    End Sub

#Region "Working with document"

    ''' <summary>
    ''' True locks the date and grid, and the default False unlocks them. A finalised document (sign
    ''' "1") is always locked, because that block runs last and overrides the earlier assignments.
    ''' Example: with OnEdit = False and a sign of "1", the grid still ends read-only and the code
    ''' column not editable.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(Optional ByVal OnEdit As Boolean = False)
        DC_Date.IsReadOnly = OnEdit
        InvNumGrid.IsReadOnly = OnEdit
        InvNumGrid.AllowAdd = Not OnEdit
        InvNumGrid.AllowDelete = Not OnEdit
        If Not InvNumGrid.IsReadOnly Then
            InvNumCodeCol.AllowEditing = DevExpress.Utils.DefaultBoolean.Default
        End If

        If mFAAMT_Amortisation.FinalizeSystemSign = "1" Then
            DC_Date.IsReadOnly = True
            InvNumGrid.IsReadOnly = True
            InvNumGrid.AllowAdd = False
            InvNumGrid.AllowDelete = False
            InvNumCodeCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
        End If
    End Sub

    ''' <summary>
    ''' Copies document fields into the controls. Rows are added by reference, but entries are
    ''' cloned against Doc, so edits in the entries control do not touch the stored list until
    ''' FillDocument.
    ''' </summary>
    Private Sub LoadDataToControls()
        With FAAMT_AmortisationDoc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            If FAAMT_AmortisationDoc.ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If FAAMT_AmortisationDoc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            CB_Comment.EditValue = .Comment

            ' Cleared first so that reloading does not duplicate rows.
            InvNumsList.Clear()
            For Each row In .FAAmortList
                InvNumsList.Add(row)
            Next
            InvNumGrid.ItemsSource = InvNumsList

            Dim NewList As New List(Of EntriesEngine.EntriesRow)
            For Each ER As EntriesEngine.EntriesRow In .GetStoredEntriesList
                NewList.Add(ER.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = NewList
        End With
    End Sub

    Private Sub BindInvNumCodeColDataView()
        If (Not FAAMT_AmortisationDoc.StoredInDb OrElse FAAMT_AmortisationDoc.IsDraftOrDeleted) Then
            InvNumCodeCol.DataView = New FACardFoldersDataView("9", True)
        Else
            InvNumCodeCol.DataView = New FAInvNumsDataView(True)
        End If
    End Sub

    ''' <summary>
    ''' Fetches the next number again and selects it, so typing replaces it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        ' AfterStore advances this parameter only when the saved number matches it.
        BE_DocNum.EditValue = BOS.Params.FAAMTNumber
    End Sub


    ''' <summary>
    ''' Creates the row attached to Doc and appends it; rowNumber tells the grid the new row's
    ''' index, which is always the last one.
    ''' </summary>
    Private Sub InvNumGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles InvNumGrid.AddingRow
        Dim Row = New FAAMT_Amortisation.FAAmortSpecificationRow(Doc)
        InvNumsList.Add(Row)
        e.rowNumber = InvNumsList.Count - 1
    End Sub

    ''' <summary>
    ''' When an inventory-number code is chosen, the number is looked up by code and its last state
    ''' fills the row's ID, caption and expense account. A Nothing value changes nothing.
    ''' </summary>
    Private Sub InvNumTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles InvNumTableView.CellValueChanged
        Dim row As FAAMT_Amortisation.FAAmortSpecificationRow = InvNumGrid.Grid.GetRow(e.RowHandle)
        If Not row Is Nothing AndAlso e.Column Is InvNumCodeCol Then
            Try
                If Not e.Value Is Nothing Then
                    Dim InvNum As New BusinessObjects.InvNum(BOS, e.Value.ToString)
                    Dim FAInvNum As FAInvNumState = BOS.CS.GetFAInvNumLastState(InvNum.InvNumID)
                    row.InvNumID = FAInvNum.InvNumID
                    row.InvNumCaption = FAInvNum.InvNumCaption
                    row.ExpSyntAccount = FAInvNum.ExpSyntAccount
                    InvNumGrid.Grid.RefreshData()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only a validated, non-empty date updates DocParams, so clearing the date keeps the previous
    ''' ParamDate.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate Then
            If DC_Date.EditValue.HasValue Then
                DocParams.ParamDate = DC_Date.EditValue.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' These handlers can fire only when the dropdown was created, because the WithEvents field is
    ''' otherwise Nothing.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub
    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub
#End Region

#Region "Ribbon"
    ''' <summary>
    ''' Both buttons are always constructed, even without permission, so the IsEnabled assignments
    ''' elsewhere never meet Nothing; only their ribbon links depend on the access checks.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()

        BarSubItemReports = New BarSubItem
        With BarSubItemReports
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonFAOperReport = New DevExpress.Xpf.Bars.BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAByOperReport, True) Then
            With BarButtonFAOperReport
                .Content = BusinessObjects.Resources.Resources.FAReportByOper
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
                ' добавляем пункты в Ribbon
                RibbonPageGroupReportes.ItemLinks.Add(BarButtonFAOperReport.CreateLink())

                Dim link As BarItemLink = BarButtonFAOperReport.CreateLink()
                ' The submenu link is marked Remove for ribbon merging, while the separate
                ' page-group link keeps the default merge type.
                link.MergeType = BarItemMergeType.Remove
                BarSubItemReports.ItemLinks.Add(link)
            End With
        End If




        BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
                ' добавляем пункты в Ribbon
                RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
                Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
            End With
        End If
        ' The reports submenu is added to the toolbar even when permission added no item to it.
        BarManager.Items.Add(BarSubItemReports)
        Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink())
    End Sub

    Private Sub BarButtonFAOperReport_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonFAOperReport.ItemClick
        ShowDocReportByISN(BusinessObjects.NavigationBarCommands.FAByOperReport, FAAMT_AmortisationDoc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal at this document, using its date as both the start and
        ' the end of the range.
        JumpToDocInJournal(FAAMT_AmortisationDoc.ISN, DocumentType.FAAMT_AmortisationDoc, FAAMT_AmortisationDoc.DocDate, FAAMT_AmortisationDoc.DocDate, "ALLDOCUMENT")
    End Sub
#End Region

    ''' <summary>
    ''' Writes the control values into the document before storing; an empty date is stored as
    ''' Date.MinValue.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With FAAMT_AmortisationDoc
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue
            Else
                .DocDate = Date.MinValue
            End If
            If FAAMT_AmortisationDoc.ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If FAAMT_AmortisationDoc.ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .Comment = CB_Comment.Text

            ' Replaces the specification with the grid's current rows, in grid order.
            .FAAmortList.Clear()
            For Each row In InvNumsList
                .FAAmortList.Add(row)
            Next

            ' Entries edited by hand are saved as given; otherwise the store request is told to
            ' regenerate entries from the document.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each row In GLE_Entries.EntriesRows
                    .AddNewEntry(row)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With
    End Sub

    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With FAAMT_AmortisationDoc
            ' Example: if the parameter is "000123" and the saved number trims to "000123", the
            ' parameter becomes NextDocNum of it, padded to gLenDocNum. A number typed by hand
            ' leaves the parameter alone.
            If BOS.Params.FAAMTNumber.Trim = .DocNum.Trim Then
                BOS.Params.FAAMTNumber = StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
            End If

            WriteInHistory()

            ' The documents folder updates its row by ISN. The PIO folder updates by InvNumID when
            ' exactly one row exists, and otherwise reloads the whole panel, because more than one
            ' card may have changed.
            Dim dvp As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If Not dvp Is Nothing Then
                If Folder = CardFolder.FolderDocuments Then
                    dvp.Update(.ISN, True)
                Else
                    If .FAAmortList.Count = 1 Then
                        dvp.Update(.FAAmortList(0).InvNumID, True)
                    Else
                        dvp.Refresh(False)
                    End If
                End If
            End If

            BarButtonFAOperReport.IsEnabled = True
            BarButtonJumpTo.IsEnabled = True
        End With
    End Sub
#End Region

#Region "EntriesControl"
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        ' Regenerates entries without saving, and reloads the control only when that succeeds.
        If RegenerateEntriesWithoutStore() Then RefreshEntriesControlFromDocument()
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        ' Assigns the document's list directly, without the per-row cloning that
        ' LoadDataToControls does.
        GLE_Entries.EntriesRows = FAAMT_AmortisationDoc.GetStoredEntriesList
    End Sub
#End Region
    ''' <summary>
    ''' Maps a document field name to its editor; it returns Nothing for unknown names and for
    ''' analytic groups whose dropdown was not created.
    ''' </summary>
    Protected Overrides Function ControlByName(Name As String) As System.Windows.Controls.Control
        Select Case Name
            Case "Date"
                Return DC_Date
            Case "FAAmortList"
                Return InvNumGrid
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "EntriesEngine"
                Return GLE_Entries
        End Select

        Return Nothing
    End Function
End Class
