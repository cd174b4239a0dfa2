' Edits a balance-input document of type QWIncomeRem, with header fields and a grid of
' specification rows. ConstructUI builds the controls. OnNew, OnEdit and OnView then call
' LoadDataToControls, which copies Doc into the controls and into a local BindingList that the
' grid edits. Grid events add, duplicate, reorder and recalculate rows in that list, and
' FillDocument copies everything back into Doc. AfterStore then advances the stored next number,
' writes history and refreshes the journal panel. The maxRowID counter is shared by all these
' steps: it is read from Doc.MaxRowId, handed out as RowIDs and written back.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl


''' <summary>
''' The generic base is typed to QWIncomeRem, so Doc is that document type throughout the window.
''' </summary>
Public Class QWIncomeRemWindow
    Inherits PODocumentWindow(Of QWIncomeRem)

#Region " Declarations "

    Private DC_Date As DateEditControl
    ''' <summary>
    ''' WithEvents is needed so that BE_DocNum_MagicClick is wired to the magic button.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    ''' <summary>
    ''' WithEvents is needed so that picking a department can fill in the responsible person.
    ''' </summary>
    Private WithEvents DD_Department As DropDownControl
    Private DD_ResponsePersonCode As DropDownControl
    Private DD_PartnerCode As DropDownControl
    Private CB_Comment As ComboBoxEditExt

    'Таблица QW
    Private WithEvents QWIncomeRemGrid As DocumentGridControl
    ''' <summary>
    ''' Taken from the grid in ConstructUI. Its CellValueChanged drives the row recalculation, and
    ''' its VisibleRowCount guards row moves.
    ''' </summary>
    Private WithEvents QWIncomeRemTableView As TableView
    ''' <summary>
    ''' Working copy of the rows that the grid is bound to. Added, removed or reordered rows reach
    ''' Doc.MTList only in FillDocument.
    ''' </summary>
    Private QWIncomeRemList As BindingList(Of QWIncomeRem.QWIncomeRemSpecificationRow)
    ''' <summary>
    ''' Stored so that CellValueChanged can tell which column changed by comparing references.
    ''' </summary>
    Private DepartmentCol, MTCodeCol As DocumentGridColumn
    Private QuantityCol, CostCol, SummaCol As DocumentGridColumn

    ''' <summary>
    ''' Created in AddItemsToRibbon before the rights check, so it is never Nothing, even when it is
    ''' not placed on the ribbon.
    ''' </summary>
    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' Next RowID to give out. For example, with MaxRowId 5 the next added row gets RowID 5 and the
    ''' counter becomes 6.
    ''' </summary>
    Private maxRowID As Integer

#End Region

#Region " Window properties "

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.DocQWIncomeRem
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "ShortLifeItems_Documents_Balance_Input"
        End Get
    End Property

#End Region

#Region " Override Methods "

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        ' Must run before the JumpTo check below, because this call creates BarButtonJumpTo.
        AddItemsToRibbon() 'Добавляет в рибон.

        'Управление доступностью элементов
        If (Not Doc.StoredInDb) Then
            BarButtonJumpTo.IsEnabled = False
        End If

        'Добавляет элементы на вкладку Окна. Он (новый LayoutGroup) должен быть первым в методе ConstructUI.
        Dim HeaderGroup As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")

        DC_Date = AddDateControl(HeaderGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0.0, 0.0, 10.0, 0.0)

        ' The number length is limited by gLenDocNum, the same length that AfterStore passes to
        ' NextDocNum.
        BE_DocNum = AddButtonEditControl(HeaderGroup, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        ' The magic button raises MagicClick, which refills the next document number.
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        DD_Department = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAWhereabouts, False, New FADepartmentsListDataView(True),
                                                       False, HorizontalAlignment.Stretch)
        DD_ResponsePersonCode = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAPersonInCharge, False, New EmployeesDataView(True, "", True),
                                                           False, HorizontalAlignment.Stretch)
        DD_PartnerCode = AddDropDownControl(Nothing, Core.Resources.Supplier, False, New PartnersDataView(ShowPartnersModeType.CodeCaption, True),
                                                           True, HorizontalAlignment.Left)

        'Таблица QW
        QWIncomeRemGrid = AddGrid(Nothing, BusinessObjects.Resources.Resources.QWLIST, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)
        With QWIncomeRemGrid
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            QWIncomeRemTableView = .View

            ' The EmployeeCode column is not kept in a field because CellValueChanged never tests
            ' it; it is filled when a Department cell changes.
            DepartmentCol = .AddDropDownColumn("Department", BusinessObjects.Resources.Resources.FAWhereabouts, New FADepartmentsListDataView(True), False, False)
            .AddDropDownColumn("EmployeeCode", BusinessObjects.Resources.Resources.FAPersonInCharge, New EmployeesDataView(True, "", True), False, False)
            MTCodeCol = .AddDropDownColumn("MTCode", Core.Resources.Code, New MaterialsDataView(False, True, True), True, False)
            MTCodeCol.Width = 125
            ' MTName and UnitBrief can be edited by hand, but they are overwritten whenever the
            ' material code cell changes.
            With .AddStringColumn("MTName", Core.Resources.Name, 200, True) : .AllowEditing = DevExpress.Utils.DefaultBoolean.True : .Width = 225 : End With
            .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True).AllowEditing = DevExpress.Utils.DefaultBoolean.True

            ' CellValueChanged rounds Summa to 2 decimals and Cost to 4 when it recalculates.
            QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, False, True, False)
            CostCol = .AddNumberColumn("Cost", Core.Resources.Price, 18, 4, False, False, True, False)
            SummaCol = .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False)
        End With
        ' Created empty here and bound to the grid only in LoadDataToControls.
        QWIncomeRemList = New BindingList(Of QWIncomeRem.QWIncomeRemSpecificationRow)

        ' The list offers only the captions from the STDCOMM code-caption cache; FillDocument
        ' stores CB_Comment.Text, so free text is kept too.
        CB_Comment = AddComboBoxControl(Nothing, Core.Resources.Comment, 255, False, BOS.Cache.CodeCaptionCache("STDCOMM").GetList().Select(Function(row) row.Caption), HorizontalAlignment.Stretch)

        'Устанавливаем минимальные размеры окна.
        Me.MinWidth = SizeCalculator.Width(620)
        Me.MinHeight = SizeCalculator.Height(250)

        'Восстанавливаем сохраненные размеры окна.
        RegistryKey = DocumentType.QWIncomeRemDoc.ToString
        ' RegistryKey is assigned before RestoreSettings is called.
        RestoreSettings(1090, 600)

    End Sub
    ''' <summary>
    ''' Loads the empty document, then replaces its date with the host's current date and its number
    ''' with the stored next number.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls() 'Загружает документ в контролы окна.
        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        SetNextDocumentNumber()
    End Sub
    ''' <summary>
    ''' Doc is replaced before the base call. The row list and counter are reset so no rows or IDs
    ''' carry over, and JumpTo is disabled because the new document is not yet stored.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New QWIncomeRem(BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        QWIncomeRemList.Clear()
        maxRowID = 0

        ' False unlocks any fields that OnEdit locked for the saved document.
        SetReadOnlyOnEditOnNewAfterSave(False)
        BarButtonJumpTo.IsEnabled = False
    End Sub
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()

        ' Non-draft documents lock the date, department, person and grid; the number, supplier and
        ' comment stay editable.
        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum

        'Запись документа в историю
        WriteDocItemInHistory(Doc)
    End Sub
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()

        ' Unlike SetReadOnlyOnEditOnNewAfterSave, viewing locks every header control as well as
        ' the grid.
        DC_Date.IsReadOnly = True
        BE_DocNum.IsReadOnly = True
        DD_Department.IsReadOnly = True
        DD_ResponsePersonCode.IsReadOnly = True
        DD_PartnerCode.IsReadOnly = True
        CB_Comment.IsReadOnly = True

        QWIncomeRemGrid.IsReadOnly = True

    End Sub

    ''' <summary>
    ''' The list receives the same row objects held in Doc.MTList, so cell edits change those rows
    ''' directly, while order and membership are synced only by FillDocument.
    ''' </summary>
    Private Sub LoadDataToControls()

        With Doc
            DC_Date.EditValue = .DocDate
            BE_DocNum.EditValue = .DocNum
            DD_Department.Code = .Department
            DD_ResponsePersonCode.Code = .ResponsePersonCode
            DD_PartnerCode.Code = .PartnerCode
            CB_Comment.EditValue = .Comment

            ' Restored so that new rows continue after the IDs already used by the document.
            maxRowID = .MaxRowId

            'Список

            QWIncomeRemList.Clear()
            ' The list is cleared first, so loading more than once does not duplicate rows.
            For Each row As QWIncomeRem.QWIncomeRemSpecificationRow In .MTList
                QWIncomeRemList.Add(row)
            Next
            QWIncomeRemGrid.ItemsSource = QWIncomeRemList

        End With

    End Sub
    ''' <summary>
    ''' True locks the listed controls and False unlocks them; the number, supplier and comment are
    ''' not touched.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)

        DC_Date.IsReadOnly = OnEdit
        DD_Department.IsReadOnly = OnEdit
        DD_ResponsePersonCode.IsReadOnly = OnEdit

        QWIncomeRemGrid.IsReadOnly = OnEdit
    End Sub

#End Region

#Region " Countrol actions "
    'Устанавливает следующий номер документа
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        ' Selecting the text lets the user overwrite the suggested number at once.
        BE_DocNum.SelectAll()
    End Sub
    'Устанавливает следующий номер документа
    Private Sub SetNextDocumentNumber()
        ' This parameter is advanced only in AfterStore, and only when the saved number matches
        ' it.
        BE_DocNum.EditValue = BOS.Params.QWIncomeRemNumber
    End Sub

    Private Sub DD_Department_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Department.EditValueChanged
        ' An empty code, or a department missing from the cache, leaves the responsible person
        ' unchanged.
        If Not String.IsNullOrWhiteSpace(DD_Department.Code) Then
            Dim FADepartmentRow As FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(DD_Department.Code, True, True)
            If FADepartmentRow IsNot Nothing Then
                DD_ResponsePersonCode.Code = FADepartmentRow.EmplCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' A new row takes the header's current department and person. It is appended, and e.rowNumber
    ''' reports its index; with 3 rows already present, the index is 3.
    ''' </summary>
    Private Sub QWIncomeRemGrid_AddingRow(ByVal sender As Object, e As DocumentGridAddingRowEventArgs) Handles QWIncomeRemGrid.AddingRow
        Dim NewRow As New QWIncomeRem.QWIncomeRemSpecificationRow(Doc)
        NewRow.Department = DD_Department.Code
        NewRow.EmployeeCode = DD_ResponsePersonCode.Code
        NewRow.RowID = maxRowID
        QWIncomeRemList.Add(NewRow)
        maxRowID += 1
        e.rowNumber = QWIncomeRemList.Count() - 1
    End Sub
    Private Sub QWIncomeRemGrid_DublicatingRow(ByVal sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles QWIncomeRemGrid.DublicatingRow
        ' An unknown handle yields Nothing, and the event then adds no row.
        Dim oldRow As QWIncomeRem.QWIncomeRemSpecificationRow = CType(QWIncomeRemGrid.Grid.GetRow(e.rowHandle), QWIncomeRem.QWIncomeRemSpecificationRow)
        If oldRow Is Nothing Then Exit Sub

        Dim newRow As New QWIncomeRem.QWIncomeRemSpecificationRow(Doc)
        oldRow.Clone(newRow)
        ' RowID is overwritten after Clone so the copy does not share the original's ID.
        newRow.RowID = maxRowID
        QWIncomeRemList.Add(newRow)
        maxRowID += 1
        e.newRowNumber = QWIncomeRemList.Count() - 1
    End Sub
    Private Sub QWIncomeRemGrid_MovingRowUp(ByVal sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles QWIncomeRemGrid.MovingRowUp
        ' The row handles are turned into list indexes, and the move is made only when every list
        ' row is visible in the grid; if the counts differ, the list is left unchanged.
        If QWIncomeRemTableView.Grid.VisibleRowCount = QWIncomeRemList.Count Then
            Dim oldRow As QWIncomeRem.QWIncomeRemSpecificationRow = CType(QWIncomeRemGrid.Grid.GetRow(e.rowHandle), QWIncomeRem.QWIncomeRemSpecificationRow)
            If oldRow Is Nothing Then Exit Sub
            Dim listIndex As Integer = QWIncomeRemGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
            ' Both indexes are read before the removal. For example, with A B C D, moving C up
            ' gives targetIndex 1: removing index 2 leaves A B D, and inserting gives A C B D.
            Dim targetIndex As Integer = QWIncomeRemGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
            QWIncomeRemList.RemoveAt(listIndex)
            QWIncomeRemList.Insert(targetIndex, oldRow)
        End If
    End Sub
    Private Sub QWIncomeRemGrid_MovingRowDown(ByVal sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles QWIncomeRemGrid.MovingRowDown
        If QWIncomeRemTableView.Grid.VisibleRowCount = QWIncomeRemList.Count Then
            Dim oldRow As QWIncomeRem.QWIncomeRemSpecificationRow = CType(QWIncomeRemGrid.Grid.GetRow(e.rowHandle), QWIncomeRem.QWIncomeRemSpecificationRow)
            If oldRow Is Nothing Then Exit Sub
            Dim listIndex As Integer = QWIncomeRemGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
            ' Moving B down in A B C D gives targetIndex 2. After RemoveAt the list is A C D, and
            ' inserting at 2 gives A C B D.
            Dim targetIndex As Integer = QWIncomeRemGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
            QWIncomeRemList.RemoveAt(listIndex)
            QWIncomeRemList.Insert(targetIndex, oldRow)
        End If
    End Sub

    Private Sub QWIncomeRemTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles QWIncomeRemTableView.CellValueChanged
        ' Each change runs at most one branch, chosen by comparing the column's reference.
        Dim row As QWIncomeRem.QWIncomeRemSpecificationRow = CType(QWIncomeRemGrid.Grid.GetRow(e.RowHandle), QWIncomeRem.QWIncomeRemSpecificationRow)
        If row Is Nothing Then Exit Sub
        If e.Column Is MTCodeCol Then 'Изменение кода материала
            Try
                ' Clearing the code resets the row to no material (MTID -1) and empties the
                ' material's text fields.
                If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString()) Then
                    row.MTID = -1
                    row.MTName = ""
                    row.UnitBrief = ""
                    row.UnitFraction = False
                Else
                    ' If looking up the material throws, the Catch below also zeroes quantity,
                    ' cost and sum, and passes the error to ErrorHandler.
                    Dim m As New Material(BOS, e.Value.ToString(), False, True)
                    row.MTID = m.MTID
                    row.MTName = m.Caption
                    row.UnitBrief = m.UnitBrief
                    row.UnitFraction = m.UnitFraction
                End If
            Catch ex As Exception
                row.MTID = -1
                row.MTName = ""
                row.UnitBrief = ""
                row.UnitFraction = False
                row.Quantity = 0
                row.Summa = 0
                row.Cost = 0
                Settings.ErrorHandler(ex)
            End Try
        ElseIf e.Column Is DepartmentCol Then 'Изменение кода подразделения
            Try
                ' A Nothing value makes ToString throw, and the Catch then clears the employee.
                Dim departmentCache As FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(e.Value.ToString(), True, True)
                If departmentCache IsNot Nothing Then
                    row.EmployeeID = departmentCache.EmplID
                    row.EmployeeCode = departmentCache.EmplCode
                End If

            Catch ex As Exception
                row.EmployeeID = -1
                row.EmployeeCode = ""
            End Try
        ElseIf e.Column Is QuantityCol Then 'Изменение Количества
            ' Summa is the new quantity times the cost, rounded to 2 places. For example, 3 ×
            ' 12.3456 = 37.0368, which becomes 37.04.
            row.Summa = (CType(e.Value, Decimal) * row.Cost).RoundAs(2)
        ElseIf e.Column Is CostCol Then 'Изменение Цены
            row.Summa = (CType(e.Value, Decimal) * row.Quantity).RoundAs(2)
        ElseIf e.Column Is SummaCol Then 'Изменение Суммы
            ' Cost is derived back from the sum, for example 37.04 / 3 = 12.34666…, which becomes
            ' 12.3467. When the quantity is zero the step is skipped, which avoids division by
            ' zero and leaves the cost unchanged.
            If row.Quantity <> 0 Then row.Cost = (CType(e.Value, Decimal) / row.Quantity).RoundAs(4)
        End If


        ' Refreshes the grid so the values set on the row object are shown.
        QWIncomeRemGrid.Grid.RefreshData()

    End Sub

#End Region

#Region "JumpTo"
    Private Sub AddItemsToRibbon()
        BarButtonJumpTo = New BarButtonItem()

        ' Without the right to the all-documents journal, the button is created but never placed
        ' on the ribbon.
        If Not BOS.CSBase().AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            Return
        End If

        AddRibbonPageGroupActions()
        With BarButtonJumpTo
            .Content = Core.Resources.JumpTo
            .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
            .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
        End With
        ' One link goes in the actions page group and another in the quick toolbar.
        RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
    End Sub
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal at this document's ISN, with a date range from DocDate
        ' to DocDate.
        JumpToDocInJournal(Doc.ISN, DocumentType.QWIncomeRemDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub
#End Region

#Region "Document fill"
    Protected Overrides Sub FillDocument(sr As StoreRequest)

        With Doc
            .DocNum = BE_DocNum.Text
            ' An empty date control stores Nothing as the date.
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Nothing
            End If

            .Department = DD_Department.Code
            .ResponsePersonCode = DD_ResponsePersonCode.Code
            .PartnerCode = DD_PartnerCode.Code
            .Comment = CB_Comment.Text

            'Список
            .MaxRowId = maxRowID
            ' MTList is rebuilt in list order, which keeps additions and any moves made in the
            ' grid.
            .MTList.Clear()
            For Each row As QWIncomeRem.QWIncomeRemSpecificationRow In QWIncomeRemList
                .MTList.Add(row)
            Next
        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            'Если БД был задан номер таблицы, то увеличиваем его на единицу. Тогда если открыть документ заново,
            'то он будет с новым номером.
            If BOS.Params.QWIncomeRemNumber.Trim() = .DocNum.Trim() Then
                BOS.Params.QWIncomeRemNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If
            'Запись документа в историю
            WriteDocItemInHistory(Doc)

            'Обновление списка в основном окне.
            Dim DVP As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            ' The journal panel is refreshed only if it is open.
            If DVP IsNot Nothing Then DVP.Update(.ISN, True)
        End With
        ' The document is now stored, so jumping to it in the journal becomes possible.
        BarButtonJumpTo.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Maps the names "Date" and "MTList" to their controls; any other name gives Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "MTList"
                Return QWIncomeRemGrid
            Case Else
                Return Nothing
        End Select
    End Function
#End Region

End Class
