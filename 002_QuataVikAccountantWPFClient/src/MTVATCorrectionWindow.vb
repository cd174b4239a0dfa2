' Window for editing an MTVATCorrection document, which holds a header (date, number, VAT percent,
' optional analytic groups, comment), a grid of rows with cost, old VAT and new VAT amounts, and a
' tab of accounting entries. ConstructUI builds every control once. OnNew, OnEdit and OnView then
' call LoadDataToControls to copy the document into the controls, and each sets its own read-only
' state. On store, BeforeStore checks the rows, FillDocument copies the controls back into the
' document, and AfterStore advances the number counter and refreshes the journal panel.
' MTVATCorrectionList is shared by the grid and the document: it is the grid's items source, it is
' refilled from doc.MTList on load, and it is copied back on store, so deleting or moving rows in
' the grid changes what is saved.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports Entries = QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources.Resources

''' <summary>
''' Generic document window bound to MTVATCorrection; Doc, the layout helpers and the store hooks
''' overridden below come from POEntriesDocumentWindow.
''' </summary>
Public Class MTVATCorrectionWindow
    Inherits POEntriesDocumentWindow(Of QuataVik.Accountant.BusinessObjects.MTVATCorrection)

    Private DC_Date As DateEditControl
    Private WithEvents BE_DocNum As ButtonEditExt
    Private CE_VATPercent As PopupCalcEditExt

    Private WithEvents DD_AnalyticGroup1 As QuataVik.Core.UI.DropDownControl
    Private WithEvents DD_AnalyticGroup2 As QuataVik.Core.UI.DropDownControl

    Private CB_Comment As ComboBoxEditExt

    Private WithEvents BE_FillVATAmount As Button
    Private WithEvents MTVATCorrectionGrid As DocumentGridControl
    Private MTVATCorrectionTableView As DevExpress.Xpf.Grid.TableView

    ''' <summary>
    ''' Stays Nothing until ConstructUI creates it, so ConstructUI must run before
    ''' LoadDataToControls, which clears and refills this list.
    ''' </summary>
    Public MTVATCorrectionList As BindingList(Of QuataVik.Accountant.BusinessObjects.MTVATCorrection.MTVATCorrectionSpecificationRow) = Nothing
    Private WithEvents GLE_Entries As EntriesControl
    ''' <summary>
    ''' Date and analytic-group parameters passed to the entries control; LoadDataToControls and the
    ''' drop-down handlers keep them in step with the document.
    ''' </summary>
    Private DocParams As PatternParams

    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonMTOperJournal As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' Intentionally empty; all controls are built in ConstructUI.
    ''' </summary>
    Public Sub New()

    End Sub

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.MTVATCorrectionDoc
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Warehouse_Documents_MTVATCorrection"
        End Get
    End Property

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' Both buttons act on the stored document, so they start disabled for an unsaved one;
        ' AfterStore enables them.
        If Not Me.Doc.StoredInDb Then
            Me.BarButtonMTOperJournal.IsEnabled = False
            Me.BarButtonJumpTo.IsEnabled = False
        End If

        Dim mainGroup = MyBase.AddLayoutGroup()
        DC_Date = MyBase.AddDateControl(mainGroup, QuataVik.Core.Resources.DateWord, True)
        ' The date cannot be typed here; FillDocument still reads it back and uses Date.MinValue
        ' when it is empty.
        DC_Date.IsReadOnly = True
        BE_DocNum = MyBase.AddButtonEditControl(mainGroup, QuataVik.Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers
        Dim tabControl = MyBase.AddTabControl()
        Dim generalGroup = MyBase.AddTabedGroup(tabControl, QuataVik.Core.Resources.General)
        CE_VATPercent = MyBase.AddNumericControl(generalGroup, QuataVik.Core.Resources.VATPercent, False, 6, 2, False, True)
        ' ParamAnalyticsCount is tested as a Boolean, so any nonzero value creates group 1, and
        ' exactly 2 also creates group 2. Drop-downs that are not created stay Nothing, which is
        ' why every later use repeats this test.
        If Me.Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1 = Me.AddDropDownControl(generalGroup, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView, False)
            If Me.Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = Me.AddDropDownControl(generalGroup, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView, False)
            End If
        End If

        ' Comment suggestions are only the captions from the cached "STDCOMM" code/caption list;
        ' the combo box also allows free text up to 255 characters.
        Dim remarksList = BOS.Cache.CodeCaptionCache("STDCOMM").GetList()
        Dim ItemsSource As System.Collections.Generic.IEnumerable(Of String) = (From row As CodeCaptionPairsRow In remarksList Select row.Caption)
        CB_Comment = MyBase.AddComboBoxControl(generalGroup, QuataVik.Core.Resources.Comment, 255, False, ItemsSource, HorizontalAlignment.Stretch)
        MTVATCorrectionGrid = MyBase.AddGrid(generalGroup, BusinessObjects.Resources.Resources.MTLIST)
        With MTVATCorrectionGrid
            MTVATCorrectionTableView = .View
            .IsRequired = True
            .ToolTip = BusinessObjects.Resources.Resources.MTLIST
            .AllowDelete = True
            ' Rows cannot be added or duplicated here, only deleted and reordered; they must
            ' already be in the document's MTList.
            .AllowAdd = False
            .AllowDublicate = False
            .AllowMoveUp = True
            .AllowMoveDown = True
            ' Fills NewVATSumm for every row from the VAT percent; see BE_FillVATAmount_Click.
            BE_FillVATAmount = .AddButton("fill_down_16.png", BusinessObjects.Resources.Resources.FillNewVATAmount, QuataVik.Core.Resources.ButtonLoad)
            BE_FillVATAmount.IsTabStop = True
            Dim storage = .AddStringColumn("Storage", QuataVik.Core.Resources.Storage, 3, True)
            storage.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            storage.Width = SizeCalculator.Width(60)
            Dim mtCode = .AddStringColumn("MTCode", QuataVik.Core.Resources.Code, 20, True)
            mtCode.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            mtCode.Width = SizeCalculator.Width(125)
            Dim mtName = .AddStringColumn("MTName", QuataVik.Core.Resources.Name, 200, True)
            mtName.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            mtName.Width = SizeCalculator.Width(225)
            Dim unitBrief = .AddStringColumn("UnitBrief", QuataVik.Core.Resources.Unit, 6, True)
            unitBrief.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            unitBrief.Width = SizeCalculator.Width(60)
            Dim amount = .AddNumberColumn("Quantity", QuataVik.Core.Resources.Quantity, 14, 4)
            amount.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            amount.Width = SizeCalculator.Width(60)
            Dim costSumm = .AddNumberColumn("CostSumm", BusinessObjects.Resources.Resources.MatRepSum, 16, 2)
            costSumm.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            costSumm.Width = SizeCalculator.Width(80)
            Dim vatSumm = .AddNumberColumn("VATSumm", QuataVik.Core.Resources.SummaVAT, 16, 2)
            vatSumm.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            vatSumm.Width = SizeCalculator.Width(80)
            Dim newVatSumm = .AddNumberColumn("NewVATSumm", BusinessObjects.Resources.Resources.NewVATAmount, 16, 2)
            newVatSumm.Width = SizeCalculator.Width(80)
            Dim accountCode = .AddStringColumn("SyntAcc", QuataVik.Core.Resources.Account, 12, True)
            accountCode.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            accountCode.Width = SizeCalculator.Width(60)
            Dim incomeDate = .AddDateColumn("IncomeDate", QuataVik.Core.Resources.IncomeDate, False)
            incomeDate.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            incomeDate.Width = SizeCalculator.Width(65)
            Dim incomeDoc = .AddStringColumn("IncomeDoc", QuataVik.Core.Resources.IncomeDoc, 50, True)
            incomeDoc.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            incomeDoc.Width = SizeCalculator.Width(200)
        End With
        ' Starts empty; LoadDataToControls fills it and sets it as the grid's ItemsSource.
        MTVATCorrectionList = New BindingList(Of QuataVik.Accountant.BusinessObjects.MTVATCorrection.MTVATCorrectionSpecificationRow)

        Dim EntriesGroup = MyBase.AddTabedGroup(tabControl, BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = MyBase.AddEntriesControl(EntriesGroup)
        ' Starts with the host's current date; LoadDataToControls replaces it with the document
        ' date.
        DocParams = New PatternParams(QuataVik.Core.UI.Settings.HostingEnvironment().CurrentDate, BOS.NCC())
        GLE_Entries.DocParams = DocParams
        GLE_Entries.AllowMagic = False

        Me.Width = SizeCalculator.Width(890)
        Me.MinWidth = Me.Width
        Me.Height = SizeCalculator.Height(480)
        Me.MinHeight = SizeCalculator.Height(250)
        ' Set before RestoreSettings so that saved size settings are keyed by document type; 890
        ' by 480 matches the defaults above.
        Me.RegistryKey = QuataVik.Accountant.BusinessObjects.DocumentType.MTVATCorrectionDoc.ToString
        MyBase.RestoreSettings(890, 480)
    End Sub

    ''' <summary>
    ''' Entries are reset to an empty list before loading. A document with no rows is rejected with
    ''' ASException code 64. The number is assigned after LoadDataToControls, since loading would
    ''' overwrite it with doc.DocNum.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        Me.GLE_Entries.EntriesRows = New BindingList(Of Entries)

        LoadDataToControls()
        If Me.MTVATCorrectionList Is Nothing OrElse Me.MTVATCorrectionList.Count = 0 Then Throw New QuataVik.Core.ASException(BusinessObjects.Resources.Resources.MTVATCorrectionFromRemains, 64)
        Me.BE_DocNum.EditValue = BOS.Params.MTVATCorrectionNumber
    End Sub

    ''' <summary>
    ''' The row grid and the VAT percent stay editable only while the document is a draft or
    ''' deleted; the other controls keep their default state.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        Me.LoadDataToControls()
        Me.MTVATCorrectionGrid.IsReadOnly = Not Me.Doc.IsDraftOrDeleted
        Me.CE_VATPercent.IsReadOnly = Not Me.Doc.IsDraftOrDeleted
        Me.SetFocusOnActivation = Me.BE_DocNum

        Me.WriteInHistory()
    End Sub

    ''' <summary>
    ''' Makes every input control read-only; the drop-downs are guarded because they exist only when
    ''' analytics are configured.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        Me.LoadDataToControls()
        Me.BE_DocNum.IsReadOnly = True
        Me.CE_VATPercent.IsReadOnly = True
        If Me.Doc.ParamAnalyticsCount Then
            Me.DD_AnalyticGroup1.IsReadOnly = True
            If Me.Doc.ParamAnalyticsCount = 2 Then
                Me.DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        Me.CB_Comment.IsReadOnly = True
        Me.GLE_Entries.IsReadOnly = True
        Me.MTVATCorrectionGrid.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Returns False for this window.
    ''' </summary>
    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function


    ''' <summary>
    ''' Copies the document into the controls and keeps DocParams.ParamDate equal to the document
    ''' date. Each stored entry is passed through Clone(Me.Doc) before the list is given to the
    ''' entries control.
    ''' </summary>
    Private Sub LoadDataToControls()
        Dim doc = Me.Doc

        Me.BE_DocNum.EditValue = doc.DocNum

        Me.DC_Date.EditValue = doc.DocDate
        Me.DocParams.ParamDate = doc.DocDate

        Me.CE_VATPercent.EditValue = doc.VATPercent

        If doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1.Code = doc.AnalyticGroup1
            If doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.Code = doc.AnalyticGroup2
            End If
        End If
        CB_Comment.EditValue = doc.Comment
        ' Cleared first so that loading again does not append the rows a second time.
        Me.MTVATCorrectionList.Clear()
        For Each row In doc.MTList
            Me.MTVATCorrectionList.Add(row)
        Next
        Me.MTVATCorrectionGrid.ItemsSource = Me.MTVATCorrectionList

        Dim DocEntryList As New List(Of Entries)
        For Each entry In doc.GetStoredEntriesList
            DocEntryList.Add(entry.Clone(Me.Doc))
        Next

        Me.GLE_Entries.EntriesRows = DocEntryList
        doc = Nothing
    End Sub

    ''' <summary>
    ''' Puts the next number from BOS.Params in the field and selects it, so typing replaces the
    ''' whole value.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        Me.BE_DocNum.EditValue = BOS.Params.MTVATCorrectionNumber
        Me.BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Keeps the entries parameters on the currently chosen analytic group.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        Me.DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        Me.DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' Runs only when there are rows and the VAT percent passes validation. For each row,
    ''' NewVATSumm = CostSumm × percent / 100, rounded by RoundAs(2). For example, cost 1234.56 at
    ''' 20 gives 246.912, which becomes 246.91. RefreshData is needed because the rows are changed
    ''' in code rather than through grid edits.
    ''' </summary>
    Private Sub BE_FillVATAmount_Click(sender As Object, e As RoutedEventArgs) Handles BE_FillVATAmount.Click
        If MTVATCorrectionList.Count > 0 AndAlso CE_VATPercent.DoValidate Then
            For Each row In MTVATCorrectionList
                row.NewVATSumm = (row.CostSumm * CType(CE_VATPercent.EditValue, Decimal) / 100).RoundAs(2)
                row.ValidateWithoutResponse()
            Next
            MTVATCorrectionGrid.Grid.RefreshData()
        End If
    End Sub

    Private Sub MTVATCorrectionGrid_MovingRowUp(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTVATCorrectionGrid.MovingRowUp
        ' The grid row handles are turned into indexes in MTVATCorrectionList. The move
        ' only runs when the grid shows exactly as many rows as the list holds, so that no row
        ' is hidden.
        If Me.MTVATCorrectionTableView.Grid.VisibleRowCount = Me.MTVATCorrectionList.Count Then
            ' Worked case: with list [A,B,C,D], moving C up gives listIndex 2 and targetIndex 1.
            ' Removing C leaves [A,B,D], and inserting it at 1 gives [A,C,B,D].
            Dim movedRow As MTVATCorrection.MTVATCorrectionSpecificationRow = DirectCast(MTVATCorrectionGrid.Grid.GetRow(e.rowHandle), MTVATCorrection.MTVATCorrectionSpecificationRow)
            If Not movedRow Is Nothing Then
                Dim listIndex As Integer = MTVATCorrectionGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                ' rowHandle - 1 is the handle of the row just above the moved one.
                Dim targetIndex As Integer = MTVATCorrectionGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                MTVATCorrectionList.RemoveAt(listIndex)
                MTVATCorrectionList.Insert(targetIndex, movedRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MovingRowUp. With [A,B,C,D], moving B down gives listIndex 1 and targetIndex 2.
    ''' Removing B leaves [A,C,D], and inserting it at 2 gives [A,C,B,D].
    ''' </summary>
    Private Sub MTVATCorrectionGrid_MovingRowDown(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTVATCorrectionGrid.MovingRowDown
        If Me.MTVATCorrectionTableView.Grid.VisibleRowCount = Me.MTVATCorrectionList.Count Then
            Dim movedRow As MTVATCorrection.MTVATCorrectionSpecificationRow = DirectCast(MTVATCorrectionGrid.Grid.GetRow(e.rowHandle), MTVATCorrection.MTVATCorrectionSpecificationRow)
            If Not movedRow Is Nothing Then
                Dim listIndex As Integer = MTVATCorrectionGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = MTVATCorrectionGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                MTVATCorrectionList.RemoveAt(listIndex)
                MTVATCorrectionList.Insert(targetIndex, movedRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks apply only when the store is not a draft save. A failed check throws instead of
    ''' returning False, so any row with NewVATSumm equal to VATSumm stops the store.
    ''' </summary>
    Protected Overrides Function BeforeStore(sr As StoreRequest) As Boolean
        Dim doc = Me.Doc
        If Not sr.MakeDraft Then

            For Each mtRow In MTVATCorrectionList
                If mtRow.NewVATSumm = mtRow.VATSumm Then
                    ' The grid's pending edit is committed before the exception is raised.
                    Me.MTVATCorrectionGrid.View.CommitEditing()
                    ' Rows with ExpenseMethod "5" are reported by code only; all other rows are
                    ' reported by income date, income document and code.
                    If mtRow.ExpenseMethod = "5" Then
                        Throw New QuataVik.Core.ASException(String.Format(BusinessObjects.Resources.Resources.MTNewAndOldVATAmountsAreEqualForAvg, mtRow.MTCode))
                    Else
                        Throw New QuataVik.Core.ASException(String.Format(BusinessObjects.Resources.Resources.MTNewAndOldVATAmountsAreEqual, mtRow.IncomeDate.FormatDDMMYY, mtRow.IncomeDoc, mtRow.MTCode))
                    End If
                End If
                mtRow = Nothing
            Next

            ' When a draft is being stored as a non-draft, party data is refreshed and the grid
            ' redrawn to show the refreshed rows.
            If doc.IsDraft Then
                doc.RefreshPartyData()
                Me.MTVATCorrectionGrid.Grid.RefreshData()
            End If

        End If
        doc = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Copies the controls back into the document. The number comes from the edit's Text, and an
    ''' empty date becomes Date.MinValue.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        Dim doc = Me.Doc
        doc.DocNum = Me.BE_DocNum.Text
        If Me.DC_Date.EditValue.HasValue Then doc.DocDate = Me.DC_Date.EditValue.Value Else doc.DocDate = Date.MinValue

        doc.VATPercent = Me.CE_VATPercent.Value

        If doc.ParamAnalyticsCount Then
            doc.AnalyticGroup1 = Me.DD_AnalyticGroup1.Code
            If doc.ParamAnalyticsCount = 2 Then
                doc.AnalyticGroup2 = Me.DD_AnalyticGroup2.Code
            End If
        End If

        doc.Comment = CB_Comment.Text

        ' MTList is rebuilt in the grid's current order, so deletions and moves made in the grid
        ' are saved.
        doc.MTList.Clear()
        For Each row In MTVATCorrectionList
            doc.MTList.Add(row)
        Next
        ' Entries are replaced only when the user edited them by hand; otherwise the document's
        ' own entries are left as they are.
        If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
            doc.SetNewEntryList()
            For Each entryRow In GLE_Entries.EntriesRows
                doc.AddNewEntry(entryRow)
            Next
        End If
        doc = Nothing
    End Sub

    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        Dim doc = Me.Doc
        ' The counter advances only when the saved number (trimmed) equals the pending next
        ' number. NextDocNum is applied with length gLenDocNum. A number typed by hand that
        ' differs leaves the counter unchanged.
        If BOS.Params().MTVATCorrectionNumber.Trim = doc.DocNum.Trim Then BOS.Params().MTVATCorrectionNumber = doc.DocNum.NextDocNum(CommonConst.gLenDocNum)
        Me.WriteInHistory()

        ' If a data view panel with this window's dvpID is open, its row for the document's ISN is
        ' updated.
        Dim dataViewPanel = QuataVik.Core.UI.Settings.HostingEnvironment().FindDataViewPanel(Me.dvpID)
        If Not dataViewPanel Is Nothing Then
            dataViewPanel.Update(doc.ISN, True)
        End If
        doc = Nothing

        ' The document is now stored, so the journal and jump buttons disabled in ConstructUI
        ' become usable.
        Me.BarButtonMTOperJournal.IsEnabled = True
        Me.BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        Me.StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Unlike LoadDataToControls, this gives the stored entries list to the control without cloning
    ''' each entry.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        Me.GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub


    ''' <summary>
    ''' Maps a document property name to the control that edits it; unknown names return Nothing.
    ''' The analytic-group cases also return Nothing when those drop-downs were not created.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case NameOf(Me.Doc.DocNum)
                Return BE_DocNum
            Case NameOf(Me.Doc.VATPercent)
                Return CE_VATPercent
            Case NameOf(Me.Doc.AnalyticGroup1)
                Return DD_AnalyticGroup1
            Case NameOf(Me.Doc.AnalyticGroup2)
                Return DD_AnalyticGroup2
            Case NameOf(Me.Doc.MTList)
                Return Me.MTVATCorrectionGrid
            Case NameOf(Entries), NameOf(EntriesEngine)
                Return Me.GLE_Entries
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Both BarButtonItems are created even without permission, so the IsEnabled calls in
    ''' ConstructUI and AfterStore never meet Nothing. They are only captioned and linked into the
    ''' ribbon when the user is allowed that journal.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        MyBase.AddRibbonPageGroupReportes()

        Dim otherTextBlock As TextBlock = New TextBlock()
        otherTextBlock.Inlines.Add(New Documents.Run(QuataVik.Core.Resources.Other))
        ' The Other page caption is built from two runs, with the second one drawn in red.
        otherTextBlock.Inlines.Add(New Documents.Run(QuataVik.Core.Resources.CaptionNew) With {.Foreground = Media.Brushes.Red})
        Me.RibbonPageOther.Caption = otherTextBlock

        Me.BarSubItemJournals = New BarSubItem With
                                    {
                                        .Content = "" _
                                        , .Glyph = QuataVik.Core.UI.Settings.GetImage("report_16.png") _
                                        , .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("report_32.png")
                                    }

        Me.BarButtonMTOperJournal = New BarButtonItem
        If BOS.CSBase().AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal) Then
            With Me.BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = QuataVik.Core.UI.Settings.GetImage("report_16.png")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("report_32.png")
                Me.RibbonPageGroupReportes.ItemLinks.Add(.CreateLink())

                Dim barItemLink = .CreateLink()
                ' This link goes into the journals sub-item with merge type Replace; a separate
                ' link is placed in the reports group.
                barItemLink.MergeType = BarItemMergeType.Replace
                Me.BarSubItemJournals.ItemLinks.Add(barItemLink)
            End With
        End If

        Me.BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase().AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal) Then
            ' The actions page group is added only when the jump command is permitted.
            MyBase.AddRibbonPageGroupActions()
            With Me.BarButtonJumpTo
                .Content = QuataVik.Core.Resources.JumpTo
                .Glyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_32.png")
                Me.RibbonPageGroupActions.ItemLinks.Add(.CreateLink)
                Me.Ribbon.ToolbarItemLinks.Add(.CreateLink())
            End With
        End If

        ' The journals sub-item is always registered with the bar manager and added to the
        ' toolbar, even when the permission checks added no button to it.
        Me.BarManager.Items.Add(Me.BarSubItemJournals)


        Me.Ribbon.ToolbarItemLinks.Add(Me.BarSubItemJournals.CreateLink())

    End Sub

    ''' <summary>
    ''' Opens the operations journal report for this document.
    ''' </summary>
    Private Sub BarButtonMTOperJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, Me.Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Jumps to this document in the "ALLDOCUMENT" journal, with both ends of the date range
        ' set to the document date.
        JumpToDocInJournal(Me.Doc.ISN, BusinessObjects.DocumentType.MTVATCorrectionDoc, Me.Doc.DocDate, Me.Doc.DocDate, "ALLDOCUMENT")
    End Sub
End Class
