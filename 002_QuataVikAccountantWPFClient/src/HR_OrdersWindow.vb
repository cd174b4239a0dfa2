' Edits one HR order document: a hiring, transfer or dismissal order, depending on DocType.
' ConstructUI must run first, because it creates only the controls that DocType needs;
' LoadDataToControls and FillDocument then copy fields between Doc and those controls, and skip
' any control left as Nothing. The fee/hold grid edits the FeesHolds list, which FillDocument
' copies into Doc.EmplFeesHolds. OnNew, OnEdit and OnView pick the mode, and AfterStore moves the
' suggested number forward and enables the ribbon buttons that need a stored document. NextDocNum
' and EmplID are the window state shared across these steps.
Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Employee
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl

''' <summary>
''' Generic document window whose document type must derive from HR_InOrder; one class serves all
''' three order kinds, switched by DocType.
''' </summary>
Public Class HR_OrdersWindow(Of T As HR_InOrder)
    Inherits QuataVik.Core.UI.PODocumentWindow(Of T)

    ''' <summary>
    ''' Read by ConstructUI, OnNew, the jump-to command and RegistryKey, so it must be assigned
    ''' before ConstructUI runs.
    ''' </summary>
    Protected DocType As DocumentType
    Private WithEvents BE_DocNum As ButtonEditExt
    Private DC_Date As UI.DateEditControl
    ''' <summary>
    ''' DD_Department and DD_Position stay Nothing for dismissal orders, so every use of them checks
    ''' for Nothing first.
    ''' </summary>
    Private DD_Employee, DD_Department, DD_Position As UI.DropDownControl
    ''' <summary>
    ''' DC_DateOn exists only for hiring orders and DC_DateOff only for dismissal orders; a transfer
    ''' order has neither, and in this window only OnNew sets them.
    ''' </summary>
    Protected DC_DateOn, DC_DateOff As UI.DateEditControl
    Private WithEvents FeesHoldsGrid As UI.DocumentGridControl
    Private WithEvents FeesHoldsTableView As TableView
    ''' <summary>
    ''' Rows edited in the grid; Nothing for dismissal orders. It reaches Doc only when FillDocument
    ''' replaces Doc.EmplFeesHolds with it.
    ''' </summary>
    Private FeesHolds As BindingList(Of EmplFeeHold)
    Private FeeHoldCodeColumn, FeeHoldSummaColumn, FeeHoldIsDefaultColumn As UI.DocumentGridColumn
    Private CB_Comment As UI.ComboBoxEditExt

    Private WithEvents BarSubItemJournals As BarSubItem
    Private WithEvents BarButtonHROperJournal As BarButtonItem
    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' Stays -1 unless OnNew finds an employee for the code in the employee drop-down.
    ''' </summary>
    Private EmplID As Integer = -1

    ''' <summary>
    ''' Suggested number used by OnNew and the magic button; AfterStore advances it after a save
    ''' that used it.
    ''' </summary>
    Protected Overridable Property NextDocNum As String

#Region "Constructor and Properties"

    Protected Overrides ReadOnly Property Caption As String
        Get
            ' The window title is built from the document itself, so it follows the current
            ' document rather than a fixed resource string.
            Return Doc.Decode(True)
        End Get
    End Property

    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function


#End Region

#Region "Initialize UI"


    ''' <summary>
    ''' Construct the UI for the form.
    ''' </summary>
    ''' <remarks>
    ''' This method should add all controls onto the form.
    ''' </remarks>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        AddItemsToRibbon()
        ' The journal and jump-to commands look the document up by its stored record, so they stay
        ' disabled for an unsaved document until AfterStore enables them.
        If Not Doc.StoredInDb Then
            BarButtonHROperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        DC_Date = AddDateControl(Nothing, QuataVik.Core.Resources.DateWord, True, False, Windows.HorizontalAlignment.Left)
        DC_Date.Margin = New Windows.Thickness(0, 0, 10, 0)

        ' Only the label of the number field depends on the order kind; length and alignment are
        ' the same for all three.
        Select Case DocType
            Case DocumentType.HR_InOrderDoc
                BE_DocNum = AddButtonEditControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.InOrderNumber, False, CommonConst.gLenDocNum, 1, Windows.HorizontalAlignment.Left)
            Case DocumentType.HR_TransferOrderDoc
                BE_DocNum = AddButtonEditControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.HRTransferOrderNumber, False, CommonConst.gLenDocNum, 1, Windows.HorizontalAlignment.Left)
            Case DocumentType.HR_OffOrderDoc
                BE_DocNum = AddButtonEditControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.HROffOrderNumber, False, CommonConst.gLenDocNum, 1, Windows.HorizontalAlignment.Left)
        End Select

        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers

        DD_Employee = AddDropDownControl(Nothing, QuataVik.Core.Resources.Employee, True, New Directories.EmployeesDataView(True, "", True), False, Windows.HorizontalAlignment.Stretch)
        ' Hiring and transfer orders carry a department and position, and only a hiring order
        ' requires the department.
        If DocType <> DocumentType.HR_OffOrderDoc Then
            DD_Department = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.Department, False, New Directories.CodeCaptionPairsDataView("DEPARTMENTS"), False, Windows.HorizontalAlignment.Stretch)
            If DocType = DocumentType.HR_InOrderDoc Then
                DD_Department.IsRequired = True
            End If
            DD_Position = AddDropDownControl(Nothing, QuataVik.Core.Resources.Position, False, New Directories.CodeCaptionPairsDataView("POSITIONS"), False, Windows.HorizontalAlignment.Stretch)
        End If

        If DocType = DocumentType.HR_InOrderDoc Then
            DC_DateOn = AddDateControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.EmplDateOn, True, False, Windows.HorizontalAlignment.Left)
            DC_DateOn.Margin = New Windows.Thickness(0, 0, 10, 0)
        ElseIf DocType = DocumentType.HR_OffOrderDoc Then
            DC_DateOff = AddDateControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.EmplDateOff, True, False, Windows.HorizontalAlignment.Left)
            DC_DateOff.Margin = New Windows.Thickness(0, 0, 10, 0)
        End If

        ' Suggestions come from the cached STDCOMM code/caption list, using only the captions; the
        ' field is limited to 255 characters.
        Dim comments = BOS.Cache.CodeCaptionCache("STDCOMM").GetList().Select(Function(row) row.Caption)
        CB_Comment = AddComboBoxControl(Nothing, QuataVik.Core.Resources.Comment, 255, False, comments, Windows.HorizontalAlignment.Stretch)

        If DocType <> DocumentType.HR_OffOrderDoc Then
            ' The grid is built only for hiring and transfer orders. The caption column is not
            ' editable because the code handlers fill it from the chosen code.
            FeesHoldsGrid = AddGrid(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.FeesHolds, Windows.HorizontalAlignment.Stretch, Windows.VerticalAlignment.Stretch, False)
            FeesHoldsTableView = FeesHoldsGrid.View
            FeeHoldCodeColumn = FeesHoldsGrid.AddDropDownColumn("Code", QuataVik.Core.Resources.Code, New Directories.WFeesHoldsDataView("3", False, False), False, True)
            FeeHoldCodeColumn.Width = 150
            Dim FeeHoldCaptionColumn = FeesHoldsGrid.AddStringColumn("Caption", QuataVik.Core.Resources.Name, 50, True)
            FeeHoldCaptionColumn.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            FeeHoldCaptionColumn.Width = 100
            FeeHoldSummaColumn = FeesHoldsGrid.AddNumberColumn("Summa", QuataVik.Core.Resources.Summa, 16, 2, False, True, True, False)
            FeeHoldSummaColumn.Width = 200
            FeeHoldIsDefaultColumn = FeesHoldsGrid.AddBooleanColumn("IsDefault", QuataVik.Core.Resources.Fixed)

            ' The grid is bound to this list, so rows added by the AddingRow and DublicatingRow
            ' handlers appear in the grid.
            FeesHolds = New BindingList(Of EmplFeeHold)
            FeesHoldsGrid.ItemsSource = FeesHolds
            FeesHoldsGrid.IsReadOnly = False
            FeesHoldsGrid.AllowAdd = True


            ' The minimum size is raised only when the grid is present, since the dismissal layout
            ' has no grid.
            MinWidth = SizeCalculator.Width(620)
            MinHeight = SizeCalculator.Height(250)
        End If


        ' Each order kind keeps its own saved window settings, defaulting to 670 by 400.
        RegistryKey = DocType.ToString
        RestoreSettings(670, 400)
    End Sub

#End Region

#Region "Load and Fill"

    Protected Overrides Sub LoadDataToControls()
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_Employee.Code = .EmplCode
            ' Dismissal orders have no department, position or fee grid.
            If DD_Department IsNot Nothing Then DD_Department.Code = .Department
            If DD_Position IsNot Nothing Then DD_Position.Code = .Position
            CB_Comment.EditValue = .Comment
            If FeesHolds IsNot Nothing Then
                ' The list is cleared before refilling so that reloading the same window does not
                ' duplicate rows.
                FeesHolds.Clear()
                For Each row As EmplFeeHold In .EmplFeesHolds
                    FeesHolds.Add(row)
                Next
            End If
        End With
        MyBase.LoadDataToControls()
    End Sub

    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            ' An empty date field is stored as Date.MinValue rather than left unchanged.
            If DC_Date.EditValue.HasValue Then .DocDate = DC_Date.EditValue.Value Else .DocDate = Date.MinValue
            .EmplCode = DD_Employee.Code
            If DD_Department IsNot Nothing Then .Department = DD_Department.Code
            If DD_Position IsNot Nothing Then .Position = DD_Position.Code
            ' A cleared comment becomes an empty string, never Nothing.
            .Comment = If(CB_Comment.EditValue Is Nothing, "", CB_Comment.EditValue.ToString)
            If FeesHolds IsNot Nothing Then
                ' Clearing before AddRange makes rows deleted in the grid disappear from the
                ' document as well.
                .EmplFeesHolds.Clear()
                .EmplFeesHolds.AddRange(FeesHolds)
            End If
        End With
        ' The base class fills its own fields after this window's fields are copied.
        MyBase.FillDocument(sr)
    End Sub

#End Region

#Region "Handlers for Modes"

    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        ' Loading first and then overwriting lets the defaults below replace whatever the new
        ' document held.
        LoadDataToControls()

        ' A new order is dated by the calculation date parameter, and the hire or dismissal date
        ' starts equal to it.
        DC_Date.EditValue = BOS.Params.WgCalcDate
        If DocType = DocumentType.HR_InOrderDoc Then
            DC_DateOn.EditValue = DC_Date.EditValue
        ElseIf DocType = DocumentType.HR_OffOrderDoc Then
            DC_DateOff.EditValue = DC_Date.EditValue
        End If

        ' The employee is looked up by the code now in the drop-down; if none is found, EmplID
        ' keeps its previous value.
        Dim Empl = BOS.Cache.Employees.GetEmployeeByCode(DD_Employee.Code, True)
        If Empl IsNot Nothing Then EmplID = Empl.EmployeeID

        ' The number is set last so that LoadDataToControls above cannot overwrite the suggestion.
        SetNextDocumentNumber()
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ' Date and employee stay editable only while the document is a draft or deleted; otherwise
        ' they are locked.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted, False)
        SetFocusOnActivation = BE_DocNum
        WriteDocItemInHistory(Doc)
    End Sub


    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        ' In view mode both locked fields are read-only regardless of document state.
        SetReadOnlyOnEditOnNewAfterSave(True, True)
    End Sub

    ''' <summary>
    ''' Sets the read-only property for controls on the document form.
    ''' </summary>
    ''' <param name="OnEdit">True if document is opened for edit, False if document is opened for new entry.</param>
    ''' <param name="ExistsEntries">True if document is opened for view, False if has not entries yet.</param>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean, ByVal ExistsEntries As Boolean)
        ' Only the date and employee controls are affected; the number, department, position,
        ' comment and grid keep their state.
        DC_Date.IsReadOnly = OnEdit
        DD_Employee.IsReadOnly = OnEdit

    End Sub

#End Region


    ''' <summary>
    ''' Replaces the number with the suggestion and selects it, so typing overwrites it at once.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = NextDocNum
    End Sub

#Region " Operations for Ribbon "

    ''' <summary>
    ''' Both buttons are created even when the user lacks permission, so ConstructUI and AfterStore
    ''' can set IsEnabled without checking for Nothing; they just get no links.
    ''' </summary>
    Private Sub AddItemsToRibbon()

        AddRibbonPageGroupReportes()

        BarSubItemJournals = New BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonHROperJournal = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.SalarySS, NavigationBarCommands.HR_OperationsJournal, True) Then
            With BarButtonHROperJournal
                .Content = QuataVik.Accountant.BusinessObjects.Resources.Resources.HROperations
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonHROperJournal.CreateLink())
            ' A separate link is needed for the submenu; MergeType Add makes it join the merged
            ' ribbon when windows are combined.
            Dim JournalLink = BarButtonHROperJournal.CreateLink()
            JournalLink.MergeType = BarItemMergeType.Add
            BarSubItemJournals.ItemLinks.Add(JournalLink)
        End If

        BarButtonJumpTo = New BarButtonItem
        ' The actions group is added only when the all-documents journal is permitted, so a user
        ' without that right sees neither the group nor the button.
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = QuataVik.Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            ' The jump-to button also gets a link in the quick toolbar besides the actions group.
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If

        ' The journals submenu is registered and put on the toolbar in every case, even when the
        ' HR journal button was not added to it.
        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())
    End Sub

    Private Sub BarButtonHROperJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonHROperJournal.ItemClick
        ' Opens the HR operations journal for this document.
        ShowDocReportByISN(NavigationBarCommands.HR_OperationsJournal, Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal with the document date as both bounds of the period,
        ' positioned on this document.
        JumpToDocInJournal(Doc.ISN, DocType, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    Protected Overrides Sub AfterStore(sr As StoreRequest, ByVal isNewDocument As Boolean)
        ' The suggestion advances only when the saved number equals it (ignoring spaces); if the
        ' user typed another number, the suggestion stays as it was.
        If NextDocNum.Trim = Doc.DocNum.Trim Then
            NextDocNum = StringExtension.NextDocNum(Doc.DocNum, CommonConst.gLenDocNum)
        End If
        WriteDocItemInHistory(Doc)
        ' Refreshes the list panel that opened this window, if it is still open, so the saved
        ' record shows there.
        Dim HostDvp = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
        If HostDvp IsNot Nothing Then HostDvp.Update(Doc.ISN, True)
        BarButtonHROperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub


#End Region

#Region "ModalBrowser"


    ''' <summary>
    ''' Maps document field names to their controls; the empty name means the fee/hold grid.
    ''' Department and Position return Nothing on dismissal orders.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date" : Return DC_Date
            Case "EmplCode" : Return DD_Employee
            Case "Department" : Return DD_Department
            Case "Position" : Return DD_Position
            Case "" : Return FeesHoldsGrid
            Case Else : Return Nothing
        End Select
    End Function

    Protected Overrides Sub onPrintPreview(ByVal template As QuataVik.Core.Directories.PrintTemplate, ByVal mode As PrintMode)
        modDocumentWindow.PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)
        ' Templates are selected by the document's type code from the "D" template cache.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(CByte(Doc.DocType), "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(CByte(Doc.DocType), "")
    End Function
#End Region

#Region "Fees Hold Grid"

    ''' <summary>
    ''' A new code fills the row caption and clears its fixed flag. Ticking a fixed flag clears it
    ''' on every other row, so at most one row stays fixed. Example: rows 0, 1 and 2 with row 1
    ''' fixed; ticking row 2 clears row 1, and the grid edit sets row 2.
    ''' </summary>
    Private Sub FeesHoldsTableView_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles FeesHoldsTableView.CellValueChanging
        Dim row = CType(FeesHoldsGrid.Grid.GetRow(e.RowHandle), EmplFeeHold)
        If row Is Nothing Then Return
        If e.Column Is FeeHoldCodeColumn Then
            ' Empty codes are ignored, and a code the lookup does not know leaves the caption and
            ' flag unchanged.
            If e.Value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.Value.ToString) Then
                Dim FeeHold = BOS.CS.GetFeeHoldProperties(e.Value.ToString, False)
                If Not String.IsNullOrWhiteSpace(FeeHold.Code) Then
                    row.Caption = FeeHold.Caption
                    row.IsDefault = False
                    FeesHoldsGrid.Grid.RefreshData()
                End If
            End If
        ElseIf e.Column Is FeeHoldIsDefaultColumn Then
            If CBool(e.Value) Then
                For i As Integer = 0 To FeesHolds.Count - 1
                    ' The loop walks list indices and converts each one to a grid row handle, so
                    ' that the row being edited is compared by handle.
                    Dim rh = FeesHoldsGrid.Grid.GetRowHandleByListIndex(i)
                    If rh <> e.RowHandle Then
                        FeesHolds(i).IsDefault = False
                        FeesHoldsGrid.Grid.RefreshRow(rh)
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub FeesHoldsGrid_AddingRow(sender As Object, e As UI.DocumentGridAddingRowEventArgs) Handles FeesHoldsGrid.AddingRow
        ' New rows are created for this document and appended, and the grid is told the new row's
        ' list index.
        FeesHolds.Add(New EmplFeeHold(Doc))
        e.rowNumber = FeesHolds.Count - 1
    End Sub

    Private Sub FeesHoldsGrid_ClickDropDown(sender As Object, e As UI.DocumentGridClickDropDownEventArgs) Handles FeesHoldsGrid.ClickDropDown
        Dim row = CType(FeesHoldsGrid.Grid.GetRow(e.rowHandle), EmplFeeHold)
        If row Is Nothing Then Exit Sub
        ' The browser opens only when the cell already has a value, and it starts positioned at
        ' that value.
        If e.column Is FeeHoldCodeColumn AndAlso e.value IsNot Nothing Then
            Dim DW As IDataView = New Directories.WFeesHoldsDataView("3", False, False)
            Dim MB = New UI.ModalBrowser(DW, False)
            MB.LookUpValue = e.value
            MB.Owner = e.Owner
            MB.Left = e.Left
            MB.Top = e.Top
            If MB.Show(False) Then
                ' The chosen code goes back through e.newValue, and the caption and fixed flag are
                ' updated the same way as in CellValueChanging.
                e.newValue = DW.ValueMember(MB.SelectedRowIndex)
                Dim FeeHold = BOS.CS.GetFeeHoldProperties(e.newValue.ToString, False)
                If Not String.IsNullOrWhiteSpace(FeeHold.Code) Then
                    row.Caption = FeeHold.Caption
                    row.IsDefault = False
                    FeesHoldsGrid.Grid.RefreshData()
                End If
            End If
        End If
    End Sub

    Private Sub FeesHoldsGrid_DublicatingRow(sender As Object, e As UI.DocumentGridDublicatingRowEventArgs) Handles FeesHoldsGrid.DublicatingRow
        Dim row = CType(FeesHoldsGrid.Grid.GetRow(e.rowHandle), EmplFeeHold)
        If row Is Nothing Then Exit Sub
        Dim NewRow = New EmplFeeHold(Doc)
        ' The copy never keeps the fixed flag, so duplicating the fixed row cannot give two fixed
        ' rows.
        row.Clone(NewRow)
        NewRow.IsDefault = False
        FeesHolds.Add(NewRow)
        e.newRowNumber = FeesHolds.Count - 1
    End Sub

#End Region


End Class
