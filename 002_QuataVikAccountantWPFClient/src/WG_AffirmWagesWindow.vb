' This window edits a wage-affirmation document: it builds header editors and an employee grid,
' copies the document into them on new, edit or view, and copies them back in FillDocument before
' storing. Grid rows live in the local EmplList binding list, which LoadDataToControls refills
' from Doc and FillDocument writes back, so grid changes reach Doc.EmplList only through that
' step. Each row's Summa comes from GetEmployeeFHSumma for the chosen DD_FeeHold, employee and
' date. While the list has rows, the add, load and delete handlers keep DD_Department and
' DD_FeeHold locked and the load button disabled, so rows stay tied to the selection they were
' made for. After a store, the next-number parameter may advance and the jump-to-journal button is
' enabled.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Currency
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Enums
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.Enums
Imports QuataVik.Core.UI
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.Xpf.PivotGrid
Imports DevExpress.Xpf.Charts
Imports QuataVik.Accountant.WPFClient.Service
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects.WG_AffirmWages

Public Class WG_AffirmWagesWindow
    Inherits PODocumentWindow(Of WG_AffirmWages)

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Salary_Documents_HRDocuments_SetSalary"
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to them; all are assigned in
    ''' ConstructUI, which must run before any handler fires.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_Department As DropDownControl
    Private WithEvents DD_FeeHold As DropDownControl
    Private WithEvents CE_SetDefault As CheckEditExt
    Private WithEvents BE_LoadEmplList As Button
    Private WithEvents EmplListGrid As DocumentGridControl
    Private WithEvents EmplListTableView As TableView

    ''' <summary>
    ''' Working copy of the document's rows and the grid's ItemsSource; duplicate-code checks, lock
    ''' state and FillDocument all read this list, not Doc.EmplList.
    ''' </summary>
    Private EmplList As BindingList(Of WGAffirmWagesSpecificationRow)

    Private EmplTabNumCol As DocumentGridColumn
    Private EmplNameCol As DocumentGridColumn
    Private FeeHoldSummCol As DocumentGridColumn
    Private WithEvents IsDefaultCol As DocumentGridColumn

    Private CB_Comment As ComboBoxEditExt

    '---------------Ribbon----------------
    Private WithEvents BarButtonJumpTo As BarButtonItem

    Private EmplID As Integer = -1
    ''' <summary>
    ''' Read once when the window is built and passed to GetEmplListByDep when loading employees.
    ''' </summary>
    Private bUseHRSystem As Boolean = BOS.Params.WgUseHRSystem

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return Doc.Decode(True)
        End Get
    End Property

    ''' <summary>
    ''' False keeps the window from switching to a fresh document after a save.
    ''' </summary>
    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        ' Установим рибон
        AddItemsToRibbon()
        ' Unsaved documents have no journal entry to jump to; AfterStore enables the button. It
        ' exists even without the journal right because AddItemsToRibbon always creates it.
        If Not Doc.StoredInDb Then BarButtonJumpTo.IsEnabled = False

        DC_Date = AddDateControl(Nothing, QuataVik.Core.Resources.DateWord)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        ' Length is capped at gLenDocNum, the same length AfterStore passes to NextDocNum.
        BE_DocNum = AddButtonEditControl(Nothing, QuataVik.Core.Resources.DocNumber, , CommonConst.gLenDocNum)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers
        DD_Department = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.Department, , New Directories.CodeCaptionPairsDataView("DEPARTMENTS"))
        DD_FeeHold = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.FeeHold, True, New Directories.WFeesHoldsDataView("3"))
        CE_SetDefault = AddBooleanControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.SetDefault)

        ' Comment suggestions are the captions of the STDCOMM cache; FillDocument reads the
        ' combo's Text, so typed text is stored as well.
        Dim lstComment = From row In BOS.Cache.CodeCaptionCache("STDCOMM").GetList Select row.Caption
        CB_Comment = AddComboBoxControl(Nothing, QuataVik.Core.Resources.Comment, 255, False, lstComment)


        ' Таблица EmplListGrid
        EmplListGrid = AddGrid(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.FeesHolds)
        ' The view is kept in a WithEvents field so its CellValueChanged event can be handled.
        EmplListTableView = EmplListGrid.View
        With EmplListGrid
            BE_LoadEmplList = .AddButton("fill_down_16.png", QuataVik.Core.Resources.ButtonLoad, QuataVik.Core.Resources.ButtonLoad)
            BE_LoadEmplList.IsTabStop = True
            ' Drop-down column: EmplListGrid_ClickDropDown opens the employee browser for it, and
            ' EmplListTableView_CellValueChanging_CellValueChanged resolves typed codes.
            EmplTabNumCol = .AddDropDownColumn("EmplCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.TabelNum, 12)
            EmplNameCol = .AddStringColumn("EmplName", QuataVik.Core.Resources.Name, 50)
            ' Name is filled from the employee lookup, so the user cannot edit or focus it.
            EmplNameCol.AllowEditing = DefaultBoolean.False
            EmplNameCol.AllowFocus = False
            FeeHoldSummCol = .AddNumberColumn("Summa", QuataVik.Core.Resources.Summa, 16, 2, False)
            IsDefaultCol = .AddBooleanColumn("IsDefault", QuataVik.Accountant.BusinessObjects.Resources.Resources.SetDefault)
        End With
        ' Created here but bound and filled in LoadDataToControls.
        EmplList = New BindingList(Of WGAffirmWagesSpecificationRow)
        EmplListGrid.IsReadOnly = False
        EmplListGrid.AllowAdd = True
        MinWidth = SizeCalculator.Width(800)
        MinHeight = SizeCalculator.Height(250)

        ' The key is set before RestoreSettings so saved layout is read under this document type.
        RegistryKey = DocumentType.WG_AffirmWages.ToString
        RestoreSettings(800, 400)

    End Sub

    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()
        ' A document created from a report keeps the date loaded from Doc; otherwise the current
        ' calculation date is used.
        If Not Doc.bCreateFromRep Then DC_Date.EditValue = BOS.Params.WgCalcDate
        ' Runs after LoadDataToControls, so the suggested number overwrites whatever Doc.DocNum
        ' held.
        SetNextDocumentNumber()
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        SetFocusOnActivation = BE_DocNum
        WriteDocItemInHistory(Doc)
    End Sub

    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        ' View mode locks the header and grid; the number and comment are not covered by that
        ' method, so they are locked separately.
        SetReadOnlyOnEditOnNewAfterSave(True)
        BE_DocNum.IsReadOnly = True
        CB_Comment.IsReadOnly = True
    End Sub

    Private Sub LoadDataToControls()
        With Doc
            DC_Date.EditValue = .DocDate
            BE_DocNum.EditValue = .DocNum
            DD_FeeHold.Code = .FeeHold
            DD_Department.Code = .Department
            CE_SetDefault.IsChecked = .SetDefault
            CB_Comment.EditValue = .Comment
            EmplListGrid.ItemsSource = EmplList
            EmplList.Clear()
            For Each lrow In .EmplList
                EmplList.Add(lrow)
            Next
            ' A non-empty list locks the pickers; an empty list only re-enables the load button
            ' and leaves the pickers' read-only state as it was.
            If EmplList.Count > 0 Then
                DD_FeeHold.IsReadOnly = True
                DD_Department.IsReadOnly = True
                BE_LoadEmplList.IsEnabled = False
            Else
                BE_LoadEmplList.IsEnabled = True
            End If
            EmplListGrid.Grid.RefreshData()
        End With
    End Sub

    ''' <summary>
    ''' The argument is the read-only flag itself: True locks date, pickers and grid, False unlocks
    ''' them.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_FeeHold.IsReadOnly = OnEdit
        DD_Department.IsReadOnly = OnEdit
        EmplListGrid.IsReadOnly = OnEdit
    End Sub

    ''' <summary>
    ''' The magic button re-suggests the next number and selects it so typing replaces it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        ' The suggestion comes from a parameter that AfterStore advances once the suggested number
        ' is used.
        BE_DocNum.EditValue = BOS.Params.WGAffirmWagesDocNumber
    End Sub

    Private Sub AddItemsToRibbon()
        BarButtonJumpTo = New BarButtonItem
        ' The action group and button are added only when the all-documents journal is allowed;
        ' the same button gets two links, one in the action group and one on the quick toolbar.
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Core.UI.Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Core.UI.Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' The journal opens on a one-day range, the document's own date, positioned by Doc.ISN.
        JumpToDocInJournal(Doc.ISN, DocumentType.WG_AffirmWages, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    Protected Overrides Function BeforeStore(ByVal sr As Core.StoreRequest) As Boolean
        ' No checks are made here; storing always proceeds to FillDocument.
        Return True
    End Function

    Protected Overrides Sub FillDocument(ByVal sr As Core.StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            ' An empty date editor is stored as Date.MinValue rather than left unchanged.
            If DC_Date.EditValue.HasValue Then .DocDate = DC_Date.EditValue.Value Else .DocDate = Date.MinValue
            .FeeHold = DD_FeeHold.Code
            .Department = DD_Department.Code
            .SetDefault = CE_SetDefault.IsChecked.Value
            ' Doc's rows are replaced wholesale by the grid list, so rows deleted in the grid are
            ' dropped from the document.
            .EmplList.Clear()
            For Each lrow In EmplList
                .EmplList.Add(lrow)
            Next
            .Comment = CB_Comment.Text
        End With
    End Sub

    Protected Overrides Sub AfterStore(ByVal sr As Core.StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            ' The counter advances only when the saved number equals the current suggestion after
            ' trimming. If the suggestion was "12" and the user kept it, the parameter becomes
            ' "12".NextDocNum(gLenDocNum); if they typed "30", the parameter stays "12".
            If BOS.Params.WGAffirmWagesDocNumber.Trim = .DocNum.Trim Then BOS.Params.WGAffirmWagesDocNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
        End With
        WriteDocItemInHistory(Doc)
        ' An open data view panel with this window's dvpID is refreshed for the stored document's
        ' ISN.
        Dim dvp = Core.UI.Settings.HostingEnvironment.FindDataViewPanel(Me.dvpID)
        If dvp IsNot Nothing Then dvp.Update(Doc.ISN, True)
        BarButtonJumpTo.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Maps field names to editors for the base window; an empty name maps to the grid and unknown
    ''' names give Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Control
        Select Case name
            Case "Date" : Return DC_Date
            Case "FeeHold" : Return DD_FeeHold
            Case "Department" : Return DD_Department
            Case "" : Return EmplListGrid
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, ByVal mode As PrintMode)
        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        ' Templates come from the "D" template cache, keyed by the document type cast to Byte.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(CType(Doc.DocType, Byte))
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(CType(Doc.DocType, Byte))
    End Function

#Region "EmplList events"

    Private Sub EmplListTableView_CellValueChanging_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles EmplListTableView.CellValueChanged
        ' The row may be Nothing for a handle with no data row, so every step below is guarded.
        Dim lRow As WGAffirmWagesSpecificationRow = EmplListGrid.Grid.GetRow(e.RowHandle)
        Dim lEmpl As EmployeesCacheRow
        Dim s As String, dSumma As Decimal
        If lRow IsNot Nothing Then
            If lRow.EmplID > 0 Then
                dSumma = BOS.CS.GetEmployeeFHSumma(DD_FeeHold.Code, lRow.EmplID, DC_Date.EditValue) _
                .RoundAs(BOS.Params.WgRoundDegree)
            End If
            ' Only the employee-code column is resolved here; edits to Summa or IsDefault are kept
            ' as typed.
            If e.Column Is EmplTabNumCol Then
                Try
                    ' Clearing the code resets the employee and zeroes the sum.
                    If e.Value Is Nothing Then
                        lRow.EmplID = -1
                        lRow.EmplName = ""
                        lRow.Summa = 0
                    Else
                        ' Switching to a different code zeroes Summa first, so if the new
                        ' employee's sum comes back 0 the old employee's sum is not kept. E.g.
                        ' "17" to "23" with no sum for 23 leaves Summa 0.
                        If e.OldValue IsNot Nothing Then
                            If Not e.OldValue.ToString = e.Value.ToString Then lRow.Summa = 0
                        End If
                        s = e.Value.ToString
                        ' The new code must not appear on any other row; on a match the row's
                        ' code, ID and name are cleared, the grid refreshed and the handler exits
                        ' without looking the code up.
                        For Each lItem In EmplList
                            If lRow IsNot lItem Then
                                If s = lItem.EmplCode Then
                                    Core.UI.MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ExistEmplWithTabelNumInEmplList, s), CommonConst.ProgramName)
                                    lRow.EmplCode = ""
                                    lRow.EmplID = -1
                                    lRow.EmplName = ""
                                    EmplListGrid.Grid.RefreshData()
                                    Return
                                End If
                            End If
                        Next
                        ' Looks up the row's EmplCode; an unknown code resets ID, name and sum but
                        ' leaves the typed code in the cell.
                        lEmpl = BOS.Cache.Employees.GetEmployeeByCode(lRow.EmplCode, True)
                        If lEmpl Is Nothing Then
                            lRow.EmplID = -1
                            lRow.EmplName = ""
                            lRow.Summa = CDec(0)
                            Exit Sub
                        Else
                            lRow.EmplID = lEmpl.EmployeeID
                            lRow.EmplName = lEmpl.Caption
                            dSumma = BOS.CS.GetEmployeeFHSumma(DD_FeeHold.Code, lRow.EmplID, DC_Date.EditValue)
                            ' Only a non-zero sum overwrites Summa, rounded to WgRoundDegree; a
                            ' zero result keeps the current value.
                            If dSumma <> 0 Then lRow.Summa = dSumma.RoundAs(BOS.Params.WgRoundDegree)
                            EmplListGrid.Grid.RefreshData()
                        End If
                    End If
                Catch ex As Exception
                    ' Errors are reported through the common handler and not rethrown, so the grid
                    ' keeps whatever the row held at that point.
                    Core.UI.Settings.ErrorHandler(ex)
                End Try
            End If
        End If
    End Sub

    Private Sub EmplListGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles EmplListGrid.AddingRow
        ' A row cannot be added before DD_FeeHold is chosen, since sums depend on it; focus moves
        ' there and the exception aborts the add.
        If String.IsNullOrWhiteSpace(DD_FeeHold.Code) Then
            SetFocus(DD_FeeHold, True)
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, QuataVik.Accountant.BusinessObjects.Resources.Resources.FeeHold))
        Else
            Dim lRow As New WGAffirmWagesSpecificationRow(Doc)
            ' New rows take the header's SetDefault flag.
            lRow.IsDefault = CE_SetDefault.IsChecked.Value
            EmplList.Add(lRow)
            ' Tells the grid the new row's index, which is the last position in EmplList.
            e.rowNumber = EmplList.Count - 1
            DD_Department.IsReadOnly = True
            DD_FeeHold.IsReadOnly = True
            BE_LoadEmplList.IsEnabled = False
        End If
    End Sub

    Private Sub EmplListGrid_ClickDropDown(ByVal sender As Object, ByVal e As DocumentGridClickDropDownEventArgs) Handles EmplListGrid.ClickDropDown
        Dim lRow As WGAffirmWagesSpecificationRow = EmplListGrid.Grid.GetRow(e.rowHandle)
        If lRow IsNot Nothing Then
            Try
                If e.column Is EmplTabNumCol Then
                    ' The browser lists only employees of the selected department and opens at the
                    ' cell's current value and position.
                    Dim DV_Empl As IDataView = New Directories.EmployeesDataView(True, DD_Department.Code)
                    Dim mwnd As New ModalBrowser(DV_Empl)
                    mwnd.LookUpValue = e.value
                    mwnd.Owner = e.Owner
                    mwnd.Left = e.Left
                    mwnd.Top = e.Top
                    If mwnd.Show Then
                        ' newValue sets the cell's code while the row's ID, name and code are also
                        ' set from the chosen employee; the sum is fetched only for a positive ID,
                        ' and the result is rounded.
                        e.newValue = DV_Empl.ValueMember(mwnd.SelectedRowIndex)
                        Dim lRowEmployee As EmployeesCacheRow = DV_Empl.Data.Item(mwnd.SelectedRowIndex)
                        lRow.EmplID = lRowEmployee.EmployeeID
                        lRow.EmplName = lRowEmployee.Caption
                        lRow.EmplCode = lRowEmployee.EmployeeCode
                        If lRow.EmplID > 0 Then lRow.Summa = _
                        BOS.CS.GetEmployeeFHSumma(DD_FeeHold.Code, lRow.EmplID, DC_Date.EditValue) _
                        .RoundAs(BOS.Params.WgRoundDegree)
                    End If
                End If
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

    Private Sub EmplListGrid_DeletedRow(ByVal sender As Object) Handles EmplListGrid.DeletedRow
        ' The lock state is recomputed after a delete: removing the last row unlocks both pickers
        ' and the load button, so the fee/hold or department can be changed again.
        If EmplList.Count > 0 Then
            DD_Department.IsReadOnly = True
            DD_FeeHold.IsReadOnly = True
            BE_LoadEmplList.IsEnabled = False
        Else
            DD_Department.IsReadOnly = False
            DD_FeeHold.IsReadOnly = False
            BE_LoadEmplList.IsEnabled = True
        End If
    End Sub

    Private Sub EmplListGrid_DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles EmplListGrid.DublicatingRow
        Dim lRow As WGAffirmWagesSpecificationRow = EmplListGrid.Grid.GetRow(e.rowHandle)
        If lRow IsNot Nothing Then
            Dim lNewRow As New WGAffirmWagesSpecificationRow(Doc)
            ' The copy is built for the same Doc and filled from the source row by Clone;
            ' IsDefault is then forced False even if the header box is checked.
            lRow.Clone(lNewRow)
            lNewRow.IsDefault = False
            EmplList.Add(lNewRow)
            e.newRowNumber = EmplList.Count - 1
        End If
    End Sub

    Private Sub CE_SetDefault_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_SetDefault.EditValueChanged
        ' Toggling the header box overwrites IsDefault on every existing row to the new value.
        Dim bNewValue As Boolean = CBool(e.NewValue)
        Dim bOldValue As Boolean = CBool(e.OldValue)
        Dim bSet As Boolean
        If bNewValue <> bOldValue Then
            bSet = bNewValue
            For Each lRow In EmplList
                lRow.IsDefault = bSet
            Next
            EmplListGrid.Grid.RefreshData()
        End If
    End Sub

#End Region

    Private Sub BE_LoadEmplList_Click(sender As Object, e As RoutedEventArgs) Handles BE_LoadEmplList.Click
        Dim lDate As Date = BOS.Params.WgCalcDate
        Try
            ' Same precondition as adding a row; the exception is caught below and shown through
            ' the error handler.
            If String.IsNullOrWhiteSpace(DD_FeeHold.Code) Then
                SetFocus(DD_FeeHold)
                Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, QuataVik.Accountant.BusinessObjects.Resources.Resources.FeeHold))
            Else
                Dim bRow As WGAffirmWagesSpecificationRow
                ' Employees are fetched for the editor's date and selected department and appended
                ' to the list; with the button enabled only while the list is empty, this normally
                ' fills an empty grid.
                For Each Row In BOS.CS.GetEmplListByDep(DC_Date.EditValue, DD_Department.Code, bUseHRSystem)
                    bRow = New WGAffirmWagesSpecificationRow(Doc)
                    With Row
                        bRow.EmplID = .EmployeeID
                        bRow.EmplName = .Caption
                        bRow.EmplCode = .EmployeeCode
                        ' With the header box checked each row gets its sum and IsDefault True;
                        ' otherwise the four-argument overload is called with bRow.IsDefault. Sums
                        ' loaded here are not rounded, unlike those set through the grid.
                        If CE_SetDefault.IsChecked Then
                            bRow.Summa = BOS.CS.GetEmployeeFHSumma(DD_FeeHold.Code, .EmployeeID, DC_Date.EditValue)
                            bRow.IsDefault = True
                        Else
                            bRow.Summa = BOS.CS.GetEmployeeFHSumma(DD_FeeHold.Code, .EmployeeID, DC_Date.EditValue, bRow.IsDefault)
                        End If
                    End With
                    EmplList.Add(bRow)
                Next
                ' Pickers lock only if something was loaded; an empty result leaves the button
                ' enabled so loading can be retried.
                If EmplList.Count > 0 Then
                    DD_Department.IsReadOnly = True
                    DD_FeeHold.IsReadOnly = True
                    BE_LoadEmplList.IsEnabled = False
                End If
                EmplListGrid.Grid.RefreshData()
            End If

        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub EmplListGrid_RefreshButtons(sender As Object, e As System.EventArgs) Handles EmplListGrid.RefreshButtons
        ' Keeps the load button in step with the row count whenever the grid refreshes its
        ' buttons; the pickers are not touched here.
        If EmplList.Count > 0 Then
            BE_LoadEmplList.IsEnabled = False
        Else
            BE_LoadEmplList.IsEnabled = True
        End If
    End Sub

End Class
