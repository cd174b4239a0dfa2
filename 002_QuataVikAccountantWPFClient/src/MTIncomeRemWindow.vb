' Edits one MTIncomeRem document, a materials balance input with a header and a grid of material
' rows, in a WPF window. ConstructUI builds the ribbon, the header controls and the grid. OnNew,
' OnEdit and OnView each load Doc into the controls through LoadDataToControls. Grid events then
' change MTIncomeRemList, which is the grid's ItemsSource, and the maxRowID counter. FillDocument
' copies the controls and the list back into Doc before storing. AfterStore advances the stored
' next number, refreshes the data view panel and enables the ribbon buttons that need a stored
' document.
Option Explicit On

Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core.UI
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid

''' <summary>
''' Inherits the generic document window typed on MTIncomeRem, so Doc is always an MTIncomeRem here.
''' </summary>
Public Class MTIncomeRemWindow
    Inherits PODocumentWindow(Of MTIncomeRem)

    Private DC_Date As DateEditControl
    ''' <summary>
    ''' WithEvents is needed so BE_DocNum_MagicClick can handle the button's MagicClick event.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private DD_Storage As DropDownControl
    Private DD_PartnerCode As DropDownControl
    ''' <summary>
    ''' Both analytic drop-downs are created only when Doc.ParamAnalyticsCount is nonzero (the
    ''' second only when it is 2). Otherwise they stay Nothing, so every use repeats the same
    ''' checks.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment As ComboBoxEditExt

    Private WithEvents MTIncomeRemGrid As DocumentGridControl
    Private WithEvents MTIncomeRemTableView As TableView
    ''' <summary>
    ''' Serves as the grid's ItemsSource and is passed to the row dialogs, which add rows to it
    ''' directly; FillDocument copies it into Doc.MTList.
    ''' </summary>
    Private MTIncomeRemList As BindingList(Of MTIncomeRem.MTIncomeRemSpecificationRow)
    ''' <summary>
    ''' These column fields are compared by reference in CellValueChanged to pick the recalculation.
    ''' </summary>
    Private MTCodeCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    Private CostCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn
    Private VATSummaCol As DocumentGridColumn

    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonMTOperJournal As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' VAT percentage read once in ConstructUI; UpdateVATSumma uses this value for the life of the
    ''' window.
    ''' </summary>
    Private mConstVAT As Decimal
    ''' <summary>
    ''' RowID given to the next added row. It is loaded from Doc.MaxRowId and written back in
    ''' FillDocument. For example, with MaxRowId 5 a new row gets RowID 5 and the counter becomes 6.
    ''' </summary>
    Private maxRowID As Integer

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.DocMTIncomeRem
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Warehouse_Documents_Materials_Balance_Input"
        End Get
    End Property

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' The journal and jump-to buttons need a stored document; AfterStore enables them after
        ' the first save.
        If Not Doc.StoredInDb Then
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        mConstVAT = BOS.Params.VAT

        Dim Group As LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, LayoutControl.LayoutGroupView.Group, Orientation.Horizontal)
        DC_Date = AddDateControl(Group, Core.Resources.DateWord)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(Group, Core.Resources.DocNumber)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        ' The same StoragesDataView source feeds the grid's Storage column; AddingRow copies this
        ' header storage into new rows.
        DD_Storage = AddDropDownControl(Nothing, Core.Resources.Storage, False, New StoragesDataView(), False)
        DD_PartnerCode = AddDropDownControl(Nothing, Core.Resources.Supplier, False, New PartnersDataView(ShowPartnersModeType.CodeCaption))
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView(), False)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView(), False)
            End If
        End If

        MTIncomeRemGrid = AddGrid(Nothing, BusinessObjects.Resources.Resources.MTLIST)
        With MTIncomeRemGrid
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            MTIncomeRemTableView = .View
            .AddDropDownColumn("Storage", Core.Resources.Storage, New StoragesDataView(), False)
            MTCodeCol = .AddDropDownColumn("MTCode", Core.Resources.Code, New MaterialsDataView(False), True)
            MTCodeCol.Width = 125
            With .AddStringColumn("MTName", Core.Resources.Name, 200)
                .AllowEditing = DevExpress.Utils.DefaultBoolean.False
                .Width = 225
            End With
            .AddStringColumn("UnitBrief", Core.Resources.Unit, 6).AllowEditing = DevExpress.Utils.DefaultBoolean.False
            QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity)
            ' Cost allows 4 decimals, matching the RoundAs(4) used when Cost is derived from
            ' Summa.
            CostCol = .AddNumberColumn("Cost", Core.Resources.Price & " " & Core.Resources.WithoutVAT, 18, 4)
            SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa & " " & Core.Resources.WithoutVAT)
            VATSummaCol = .AddNumberColumn("VATSumma", Core.Resources.SummaVAT)
            .AddDropDownColumn("SyntAcc", Core.Resources.Account, New ChartOfAccountsListDataView(True), False)
        End With

        ' The list is only bound to the grid later, when LoadDataToControls assigns ItemsSource.
        MTIncomeRemList = New BindingList(Of MTIncomeRem.MTIncomeRemSpecificationRow)()

        ' The STDCOMM cache captions are offered as suggestions; the combo still accepts free text
        ' up to 255 characters.
        Dim CodeComments As List(Of CodeCaptionPairsRow) = BOS.Cache.CodeCaptionCache("STDCOMM").GetList
        Dim CodeCaptions As IEnumerable(Of String) = From row In CodeComments Select row.Caption
        CB_Comment = AddComboBoxControl(Nothing, Core.Resources.Comment, 255, False, CodeCaptions)

        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)

        ' Window settings are kept under the document type name; RestoreSettings falls back to
        ' 1090 by 600 when nothing is saved.
        RegistryKey = DocumentType.MTIncomeRemDoc.ToString()

        RestoreSettings(1090, 600)

    End Sub

    ''' <summary>
    ''' Loads whatever Doc holds, then overrides the date with the host's current date and takes the
    ''' suggested number.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        LoadDataToControls()

        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        SetNextDocumentNumber()
        ' The user's default storage is applied only when Doc came with no rows, so a prefilled
        ' document keeps its own storage.
        If MTIncomeRemList.Count = 0 Then
            Dim defaultStorage As String = BOS.Params.DefaultStorage(BOS.UserId)
            If Not String.IsNullOrWhiteSpace(defaultStorage) Then
                DD_Storage.Code = defaultStorage
            End If
        End If

    End Sub

    Protected Overrides Sub OnNewAfterSave()
        ' A fresh document must replace Doc before the base call, so that the following steps work
        ' on the new, unsaved document.
        Doc = New MTIncomeRem(BOS)

        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        MTIncomeRemList.Clear()
        ' New document, new row numbering: the counter restarts at 0 along with the emptied list.
        maxRowID = 0
        SetReadOnlyOnEditOnNewAfterSave(False)
        ' The new document is not stored yet, so the buttons that need its ISN are disabled again.
        BarButtonMTOperJournal.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ' A document that is neither draft nor deleted keeps its date, storage and rows locked.
        ' Number, supplier, analytics and comment stay editable.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum

        WriteDocItemInHistory(Doc)
    End Sub

    ''' <summary>
    ''' View mode locks every header control and the grid; the analytic drop-downs are touched only
    ''' when they were created.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        DC_Date.IsReadOnly = True
        BE_DocNum.IsReadOnly = True
        DD_Storage.IsReadOnly = True
        DD_PartnerCode.IsReadOnly = True
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CB_Comment.IsReadOnly = True

        MTIncomeRemGrid.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Copies Doc into the controls and rebuilds MTIncomeRemList from Doc.MTList. Called by OnNew,
    ''' OnEdit and OnView, each of which may then adjust the result.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            DC_Date.EditValue = .DocDate
            BE_DocNum.EditValue = .DocNum
            DD_Storage.Code = .Storage
            DD_PartnerCode.Code = .PartnerCode
            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            CB_Comment.EditValue = .Comment

            ' The counter must come from the document so that rows added now do not reuse the
            ' RowIDs of stored rows.
            maxRowID = .MaxRowId

            MTIncomeRemList.Clear()
            For Each record As MTIncomeRem.MTIncomeRemSpecificationRow In .MTList
                MTIncomeRemList.Add(record)
            Next

            MTIncomeRemGrid.ItemsSource = MTIncomeRemList

        End With
    End Sub

    ''' <summary>
    ''' True locks date, storage and rows; false unlocks them. OnNewAfterSave passes false, and
    ''' OnEdit passes true for documents that are not drafts.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_Storage.IsReadOnly = OnEdit
        MTIncomeRemGrid.IsReadOnly = OnEdit
    End Sub

    ''' <summary>
    ''' Reloads the suggested number and selects it, so typing replaces it at once.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        ' Reads the suggested number from the parameters; AfterStore moves it on once a document
        ' is saved with it.
        BE_DocNum.EditValue = BOS.Params.MTIncomeRemNumber
    End Sub

#Region "Document Grid"

    ''' <summary>
    ''' Appends a row that takes the header storage and the next RowID. e.rowNumber tells the grid
    ''' the new row's index: a list of 3 rows gives 3.
    ''' </summary>
    Private Sub MTIncomeRemGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles MTIncomeRemGrid.AddingRow
        Dim Row As New MTIncomeRem.MTIncomeRemSpecificationRow(Doc) With {.Storage = DD_Storage.Code, .RowID = maxRowID}
        maxRowID += 1
        MTIncomeRemList.Add(Row)
        e.rowNumber = MTIncomeRemList.Count - 1
    End Sub

    ''' <summary>
    ''' The dialog gets the current counter, the list and the grid, and adds any rows itself. The
    ''' window then advances the counter by the reported count and refreshes only when rows were
    ''' added.
    ''' </summary>
    Private Sub MTIncomeRemGrid_AddingRowWithDialog(sender As Object, e As DocumentGridAddingRowEventArgs) Handles MTIncomeRemGrid.AddingRowWithDialog
        Dim Dialog As New MTIncomeRemRowAddEditDialog(DialogWindowMode.NewMode, Me, maxRowID, MTIncomeRemList, MTIncomeRemGrid, DD_Storage.Code, Nothing)
        Dialog.Invoke()
        Dim AddedRows As Integer = Dialog.AddedRows
        If AddedRows <> 0 Then
            maxRowID += AddedRows
            MTIncomeRemGrid.Grid.RefreshData()
        End If

    End Sub

    ''' <summary>
    ''' Clone copies the old row's values into the new row, then RowID is overwritten so the copy
    ''' does not share the original's ID. If there is no row at the handle, nothing happens.
    ''' </summary>
    Private Sub MTIncomeRemGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles MTIncomeRemGrid.DublicatingRow
        Dim OldRow As MTIncomeRem.MTIncomeRemSpecificationRow = MTIncomeRemGrid.Grid.GetRow(e.rowHandle)
        If OldRow Is Nothing Then Exit Sub
        Dim Row As New MTIncomeRem.MTIncomeRemSpecificationRow(Doc)
        OldRow.Clone(Row)
        Row.RowID = maxRowID
        MTIncomeRemList.Add(Row)
        maxRowID += 1
        e.newRowNumber = MTIncomeRemList.Count - 1
    End Sub

    Private Sub MTIncomeRemGrid_DublicatingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles MTIncomeRemGrid.DublicatingRowWithDialog
        Dim OldRow As MTIncomeRem.MTIncomeRemSpecificationRow = MTIncomeRemGrid.Grid.GetRow(e.rowHandle)
        If OldRow IsNot Nothing Then
            ' The old row serves as the template for the dialog, and its storage, not the
            ' header's, becomes the default.
            Dim Dialog As New MTIncomeRemRowAddEditDialog(DialogWindowMode.NewMode, Me, maxRowID, MTIncomeRemList, MTIncomeRemGrid, OldRow.Storage, OldRow)
            Dialog.Invoke()
            Dim AddedRows As Integer = Dialog.AddedRows
            If AddedRows <> 0 Then
                maxRowID += AddedRows
                MTIncomeRemGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the dialog in edit or view mode according to AllowEdit. Result passes the dialog's
    ''' outcome back to the grid, and the grid is refreshed only after a successful edit.
    ''' </summary>
    Private Sub MTIncomeRemGrid_EditingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs, AllowEdit As Boolean, ByRef Result As Boolean) Handles MTIncomeRemGrid.EditingRowWithDialog
        Dim OldRow As MTIncomeRem.MTIncomeRemSpecificationRow = MTIncomeRemGrid.Grid.GetRow(e.rowHandle)
        If OldRow IsNot Nothing Then
            Dim Dialog As New MTIncomeRemRowAddEditDialog(If(AllowEdit, DialogWindowMode.EditMode, DialogWindowMode.ViewMode), Me, maxRowID, MTIncomeRemList, MTIncomeRemGrid, OldRow.Storage, OldRow)
            Result = Dialog.Invoke().Value
            If AllowEdit Then
                If Result Then
                    MTIncomeRemGrid.Grid.RefreshData()
                End If
            End If
        End If
    End Sub

    Private Sub MTIncomeRemGrid_MovingRowUp(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTIncomeRemGrid.MovingRowUp
        ' The row is moved by the MTIncomeRemList indexes of the row and its displayed neighbour,
        ' and only when the grid shows every row of the list.
        If MTIncomeRemTableView.Grid.VisibleRowCount = MTIncomeRemList.Count Then
            Dim Row As MTIncomeRem.MTIncomeRemSpecificationRow = MTIncomeRemGrid.Grid.GetRow(e.rowHandle)
            If Row IsNot Nothing Then
                ' Example: a row at list index 2 whose upper neighbour is at 1 is removed, then
                ' inserted at 1, so the two swap.
                Dim listIndex As Integer = MTIncomeRemGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = MTIncomeRemGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                MTIncomeRemList.RemoveAt(listIndex)
                MTIncomeRemList.Insert(targetIndex, Row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same rule as MovingRowUp, using the neighbour below.
    ''' </summary>
    Private Sub MTIncomeRemGrid_MovingRowDown(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTIncomeRemGrid.MovingRowDown
        If MTIncomeRemTableView.Grid.VisibleRowCount = MTIncomeRemList.Count Then
            Dim Row As MTIncomeRem.MTIncomeRemSpecificationRow = MTIncomeRemGrid.Grid.GetRow(e.rowHandle)
            If Row IsNot Nothing Then
                Dim listIndex As Integer = MTIncomeRemGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                ' Example: a row at list index 1 with its neighbour at 2 is removed, so the
                ' neighbour shifts to 1. Inserting at 2 then puts the row after it.
                Dim targetIndex As Integer = MTIncomeRemGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                MTIncomeRemList.RemoveAt(listIndex)
                MTIncomeRemList.Insert(targetIndex, Row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recalculates a row after one of its cells is edited. A code change loads material data;
    ''' quantity and cost changes recompute Summa; a Summa change recomputes Cost. Each recalculated
    ''' amount also updates VAT.
    ''' </summary>
    Private Sub MTIncomeRemTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles MTIncomeRemTableView.CellValueChanged
        Dim Row As MTIncomeRem.MTIncomeRemSpecificationRow = MTIncomeRemGrid.Grid.GetRow(e.RowHandle)
        If Row IsNot Nothing Then
            If e.Column Is MTCodeCol Then
                Try
                    ' An empty code detaches the material: MTID becomes -1 and the material fields
                    ' are blanked.
                    If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString()) Then
                        Row.MTID = -1
                        Row.MTName = ""
                        Row.UnitBrief = ""
                        Row.UnitFraction = False
                        Row.MTVAT = False
                        Row.SyntAcc = ""
                    Else
                        ' Looks the material up by the entered code and copies its name, unit,
                        ' fraction flag, VAT flag and account into the row.
                        Dim MT As New Material(BOS, e.Value.ToString(), False, True)
                        Row.MTID = MT.MTID
                        Row.MTName = MT.Caption
                        Row.UnitBrief = MT.UnitBrief
                        Row.UnitFraction = MT.UnitFraction
                        Row.MTVAT = MT.VAT
                        Row.SyntAcc = MT.SyntAcc
                    End If
                Catch ex As Exception
                    Row.MTID = -1
                    Row.MTName = ""
                    Row.UnitBrief = ""
                    Row.UnitFraction = False
                    Row.MTVAT = False
                    Row.Quantity = 0
                    Row.Summa = 0
                    Row.Cost = 0
                    Settings.ErrorHandler(ex)
                End Try
            ElseIf e.Column Is QuantityCol Then
                ' Example: quantity 3 at cost 12.3456 gives 37.0368, which RoundAs(2) turns into
                ' 37.04.
                Row.Summa = (CDec(e.Value) * Row.Cost).RoundAs(2)
                UpdateVATSumma(Row)
            ElseIf e.Column Is CostCol Then
                Row.Summa = (CDec(e.Value) * Row.Quantity).RoundAs(2)
                UpdateVATSumma(Row)
            ElseIf e.Column Is SummaCol AndAlso (Row.Quantity) <> 0 Then
                Row.Summa = CDec(e.Value)
                ' Example: sum 100 over quantity 3 gives a cost of 33.3333 at 4 places.
                Row.Cost = (Row.Summa / Row.Quantity).RoundAs(4)
                UpdateVATSumma(Row)
            End If
            ' The derived values were set on the row object, so the grid must refresh to show
            ' them.
            MTIncomeRemGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Sets the VAT sum only for VAT materials, as Summa times mConstVAT over 100 at 2 places. For
    ''' example, 37.04 at 20 gives 7.408, which becomes 7.41. A non-VAT row keeps whatever VATSumma
    ''' it had.
    ''' </summary>
    Private Sub UpdateVATSumma(MTIncomeRemGridRow As MTIncomeRem.MTIncomeRemSpecificationRow)
        If MTIncomeRemGridRow.MTVAT Then
            MTIncomeRemGridRow.VATSumma = ((MTIncomeRemGridRow.Summa * mConstVAT) / 100).RoundAs(2)
        End If
    End Sub
#End Region

#Region "Ribbon"

    ''' <summary>
    ''' Both buttons are always created, so their handlers and the IsEnabled calls elsewhere never
    ''' see Nothing. Each is placed on the ribbon only when the user's rights allow its command.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()

        BarSubItemJournals = New BarSubItem() With {.Content = "", .Glyph = Settings.GetImage("report_16.png", False, ""), .LargeGlyph = Settings.GetImage("report_32.png", False, "")}

        BarButtonMTOperJournal = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then
            With BarButtonMTOperJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            ' One link goes into the reports group and a separate link into the journals submenu,
            ' marked Replace for ribbon merging.
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink())
            Dim linkMTOperJournal As BarItemLink
            linkMTOperJournal = BarButtonMTOperJournal.CreateLink()
            linkMTOperJournal.MergeType = BarItemMergeType.Replace
            BarSubItemJournals.ItemLinks.Add(linkMTOperJournal)
        End If

        BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If

        ' The journals submenu is registered and shown on the toolbar even when the user may not
        ' see the operations journal, in which case it is empty.
        BarManager.Items.Add(Me.BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink)

    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ' Opens the materials operations report for this document; the button is enabled only once
        ' Doc is stored.
        ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Jumps to the all-documents journal with a date range of just this document's date,
        ' positioned on its ISN.
        JumpToDocInJournal(Doc.ISN, DocumentType.MTIncomeRemDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

    ''' <summary>
    ''' Copies the controls back into Doc before storing, including the row counter and a rebuilt
    ''' MTList.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As StoreRequest)
        With Doc
            ' Text is used rather than EditValue, so whatever is typed in the box is saved.
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue.Value
            Else
                ' An empty date control is stored as DateTime.MinValue.
                .DocDate = DateTime.MinValue
            End If
            .Storage = DD_Storage.Code
            .PartnerCode = DD_PartnerCode.Code
            If .ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .Comment = CB_Comment.Text

            .MaxRowId = maxRowID
            .MTList.Clear()
            For Each Record As MTIncomeRem.MTIncomeRemSpecificationRow In MTIncomeRemList
                .MTList.Add(Record)
            Next

        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            ' The stored next number moves on only when the saved document used it, compared after
            ' trimming. A number the user typed differently leaves the parameter unchanged.
            If BOS.Params.MTIncomeRemNumber.Trim() = .DocNum.Trim() Then
                BOS.Params.MTIncomeRemNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If
            WriteDocItemInHistory(Doc)
            ' Refreshes the list panel this window is tied to, if it is still open, so it shows
            ' the saved document.
            Dim Panel As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If Panel IsNot Nothing Then
                Panel.Update(.ISN, True)
            End If
        End With

        BarButtonMTOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Maps field names to the controls that show them. Unknown names return Nothing, and so do the
    ''' analytic names when those drop-downs were not created.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "AnalyticGroup1"
                Return DD_AnalyticGroup1
            Case "AnalyticGroup2"
                Return DD_AnalyticGroup2
            Case "MTList"
                Return MTIncomeRemGrid
        End Select
        Return Nothing
    End Function

    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

End Class
