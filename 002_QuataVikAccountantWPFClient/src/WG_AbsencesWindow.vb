' Edits an absences document: a header (number, date, absence type, department, optional analytic
' groups, comment) and a grid of employees with days. ConstructUI builds the ribbon and controls.
' OnNew, OnEdit and OnView each copy Doc into the controls through LoadDataToControls. The grid
' handlers and the load button add rows to the shared WGAbsencesList; once it holds rows, absence
' type and department are locked. FillDocument copies everything back into Doc and, for a document
' not yet stored, filters the employees before saving. AfterStore advances the next-number
' parameter and enables the report and jump buttons.
Imports QuataVik.Accountant.WPFClient.Directories
Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Common
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.UI
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The base window is generic over WG_Absences; Doc in every member is the document whose fields
''' are loaded into and filled from these controls.
''' </summary>
Public Class WG_AbsencesWindow
   Inherits PODocumentWindow(Of WG_Absences)

#Region " General "

   Private WithEvents BE_DocNum As ButtonEditExt
   Private WithEvents DC_Date As DateEditControl

   Private WithEvents DD_AbsentType As DropDownControl
   Private WithEvents DD_Department As DropDownControl
   ''' <summary>
   ''' Created only when Doc.ParamAnalyticsCount is nonzero (group 2 only when it equals 2);
   ''' otherwise Nothing, so every use repeats the same count checks.
   ''' </summary>
   Private DD_AnalyticGroup1 As DropDownControl
   Private DD_AnalyticGroup2 As DropDownControl
   Private CB_Comment As ComboBoxEditExt

   Private WithEvents BE_LoadEmplList As Button
   Private WithEvents WGAbsentGrid As DocumentGridControl
   Private WithEvents WGAbsentTableView As TableView
   ''' <summary>
   ''' The grid's ItemsSource, kept apart from Doc.EmplList: LoadDataToControls fills it from Doc
   ''' and FillDocument copies it back. Its count decides whether absence type, department and the
   ''' load button are locked.
   ''' </summary>
   Private WGAbsencesList As BindingList(Of WG_Absences.WGAbsencesSpecificationRow)

   ''' <summary>
   ''' Kept so ClickDropDown and CellValueChanged can tell, by reference comparison, that the
   ''' employee code column raised the event.
   ''' </summary>
   Private EmplTabNumCol As DocumentGridColumn
   Private EmplNameCol As DocumentGridColumn
   Private WithEvents BarSubItemReports As BarSubItem
   Private WithEvents BarButtonWgRepEntries As BarButtonItem
   Private WithEvents BarButtonJumpTo As BarButtonItem
   ''' <summary>
   ''' Read once per window. It decides whether a typed employee gets the department from
   ''' GetEmplDepartmentByDate or from the cached row, and which employee check FillDocument runs.
   ''' </summary>
   Private ReadOnly _useHRSystem As Boolean = Main.BOS.Params().WgUseHRSystem

   Protected Overrides ReadOnly Property Caption As String
      Get
         Return QuataVik.Accountant.BusinessObjects.Resources.Resources.Absences
      End Get
   End Property

   Public Overrides ReadOnly Property HelpID As String
      Get
         Return "Salary_Documents_Absences"
      End Get
   End Property

   Protected Overrides Function AllowNewAfterSave() As Boolean
      Return False
   End Function

#End Region

   ''' <summary>
   ''' The ribbon is built first, because the lines below disable its buttons for an unsaved
   ''' document. AddItemsToRibbon always creates both buttons, even when permissions keep them off
   ''' the ribbon, so these assignments never meet Nothing.
   ''' </summary>
   Protected Overrides Sub ConstructUI()
      MyBase.ConstructUI()
      AddItemsToRibbon()
      If Not Doc.StoredInDb Then
         Me.BarButtonWgRepEntries.IsEnabled = False
         Me.BarButtonJumpTo.IsEnabled = False
      End If

      Dim lg As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Horizontal, "")
      DC_Date = AddDateControl(lg, QuataVik.Core.Resources.DateWord, True)
      DC_Date.Margin = New Thickness(0, 0, 10, 0)
      BE_DocNum = AddButtonEditControl(lg, QuataVik.Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1)
      BE_DocNum.AllowMagicButton = True
      BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers
      DD_AbsentType = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AbsenceType, True, New AbsenceTypesDataView)
      DD_Department = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.Department, False, New CodeCaptionPairsDataView("DEPARTMENTS"))
      ' The analytic dropdowns exist only for the configured count, matching the guards in
      ' LoadDataToControls, SetReadOnlyOnEditOnNewAfterSave and FillDocument.
      If Doc.ParamAnalyticsCount <> 0 Then
         DD_AnalyticGroup1 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True))
         If Doc.ParamAnalyticsCount = 2 Then
            DD_AnalyticGroup2 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True))
         End If
      End If

      ' The comment combo lists only the captions of the STDCOMM code-caption cache as
      ' suggestions, with a length of 255.
      Dim comms As Generic.List(Of CodeCaptionPairsRow) = Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList
      Dim ItemsText As Generic.IEnumerable(Of String) = comms.Select(Function(row As CodeCaptionPairsRow) row.Caption)
      CB_Comment = AddComboBoxControl(Nothing, QuataVik.Core.Resources.Comment, 255, False, ItemsText)

      WGAbsentGrid = AddGrid(Nothing, QuataVik.Core.Resources.Employees, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
      With WGAbsentGrid
         .IsRequired = True
         ' The table view is kept in a WithEvents field so its CellValueChanged can be handled
         ' below.
         WGAbsentTableView = .View

         BE_LoadEmplList = .AddButton("fill_down_16.png", QuataVik.Core.Resources.ButtonLoad, QuataVik.Core.Resources.ButtonLoad)
         BE_LoadEmplList.IsTabStop = True

         .AddDropDownColumn("Department", BusinessObjects.Resources.Resources.Department, New CodeCaptionPairsDataView("DEPARTMENTS"), True)
         ' The employee code column is a dropdown; its click opens the employee browser in
         ' WGAbsentGrid_ClickDropDown.
         EmplTabNumCol = .AddDropDownColumn("EmplCode", BusinessObjects.Resources.Resources.TabelNum, 12, True)
         EmplNameCol = .AddStringColumn("EmplName", QuataVik.Core.Resources.Name, 50, True)
         ' The name is never typed: ClickDropDown and CellValueChanged fill it from the employee
         ' cache.
         EmplNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
         EmplNameCol.Width = New GridColumnWidth(225)

         .AddNumberColumn("Days", QuataVik.Accountant.BusinessObjects.Resources.Resources.WgListEntryDay, 13, 0)

      End With
      ' Starts empty; LoadDataToControls fills it and binds it to the grid.
      WGAbsencesList = New BindingList(Of WG_Absences.WGAbsencesSpecificationRow)

      Me.MinWidth = SizeCalculator.Width(620)
      Me.MinHeight = SizeCalculator.Height(250)
      Me.RegistryKey = DocumentType.WG_AbsencesDoc.ToString
      Me.RestoreSettings(1090, 440)
   End Sub

#Region " On.. "

   ''' <summary>
   ''' Doc's values are loaded first, then the date and number are overwritten. The date comes from
   ''' the WgCalcDate parameter and the number from the stored next absences number, so these
   ''' defaults win over what the new Doc holds.
   ''' </summary>
   Protected Overrides Sub OnNew()
      MyBase.OnNew()
      LoadDataToControls()
      DC_Date.EditValue = Main.BOS.Params.WgCalcDate
      SetNextDocumentNumber()
   End Sub

   ''' <summary>
   ''' A document that is neither draft nor deleted gets its date, absence type, analytics and grid
   ''' add/delete/duplicate locked. The number field stays editable and is focused.
   ''' </summary>
   Protected Overrides Sub OnEdit()
      MyBase.OnEdit()
      LoadDataToControls()
      SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
      SetFocusOnActivation = BE_DocNum
      WriteDocItemInHistory(Doc)
   End Sub

   ''' <summary>
   ''' After loading, sets the number, date, absence type and comment read-only, and makes the whole
   ''' grid read-only.
   ''' </summary>
   Protected Overrides Sub OnView()
      MyBase.OnView()
      LoadDataToControls()
      BE_DocNum.IsReadOnly = True
      DC_Date.IsReadOnly = True
      DD_AbsentType.IsReadOnly = True
      CB_Comment.IsReadOnly = True
      WGAbsentGrid.IsReadOnly = True
   End Sub

#End Region

   ''' <summary>
   ''' Copies Doc's header into the controls and rebuilds WGAbsencesList from Doc.EmplList. The same
   ''' row objects are added, so grid edits change the rows Doc holds until FillDocument rebuilds
   ''' EmplList.
   ''' </summary>
   Private Sub LoadDataToControls()
      With Doc
         BE_DocNum.EditValue = .DocNum
         DC_Date.EditValue = .DocDate
         DD_AbsentType.Code = .FeeHoldCode
         CB_Comment.EditValue = .Comment

         Me.DD_Department.Code = .Department
         If .ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.Code = .AnalyticGroup1
            If .ParamAnalyticsCount = 2 Then
               DD_AnalyticGroup2.Code = .AnalyticGroup2
            End If
         End If
         ' The list is cleared first so that loading again does not duplicate the rows.
         Me.WGAbsencesList.Clear()
         If .EmplList.Count > 0 Then
            For Each Row As WG_Absences.WGAbsencesSpecificationRow In .EmplList
               Me.WGAbsencesList.Add(Row)
            Next

            ' With rows present, absence type and department are locked and loading is disabled,
            ' matching what AddingRow and BE_LoadEmplList_Click do.
            If WGAbsencesList.Count > 0 Then
               DD_AbsentType.IsReadOnly = True
               DD_Department.IsReadOnly = True
               BE_LoadEmplList.IsEnabled = False
            End If
         End If
         WGAbsentGrid.ItemsSource = WGAbsencesList

         ' Decided outside the Count check above, so an empty document re-enables the load button.
         If WGAbsencesList.Count > 0 Then
            BE_LoadEmplList.IsEnabled = False
         Else
            BE_LoadEmplList.IsEnabled = True
         End If

      End With
   End Sub

   ''' <summary>
   ''' When onEdit is True, the date, analytics and absence type are locked and the grid cannot add,
   ''' delete or duplicate. When it is False, absence type still stays locked if the list already
   ''' has rows.
   ''' </summary>
   Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal onEdit As Boolean)
      DC_Date.IsReadOnly = onEdit
      DD_AbsentType.IsReadOnly = onEdit OrElse WGAbsencesList.Count > 0

      If Doc.ParamAnalyticsCount <> 0 Then
         DD_AnalyticGroup1.IsReadOnly = onEdit
         If Doc.ParamAnalyticsCount = 2 Then
            DD_AnalyticGroup2.IsReadOnly = onEdit
         End If
      End If

      WGAbsentGrid.AllowAdd = Not onEdit
      WGAbsentGrid.AllowDelete = Not onEdit
      WGAbsentGrid.AllowDublicate = Not onEdit
   End Sub

   Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
      SetNextDocumentNumber()
      BE_DocNum.SelectAll()
   End Sub

   ''' <summary>
   ''' Takes the AbsencesNumber parameter as it stands; AfterStore advances it only when a document
   ''' is saved with exactly that number.
   ''' </summary>
   Private Sub SetNextDocumentNumber()
      BE_DocNum.EditValue = Main.BOS.Params.AbsencesNumber
   End Sub

   ''' <summary>
   ''' While the header has a department, the grid's department column is read-only, since AddingRow
   ''' copies the header department into new rows. An empty or blank code makes the column editable
   ''' again.
   ''' </summary>
   Private Sub DD_Department_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_Department.EditValueChanged
      WGAbsentGrid.Grid.Columns.Item("Department").ReadOnly = (Not String.IsNullOrWhiteSpace(DD_Department.Code))
   End Sub

   ''' <summary>
   ''' A new row is refused while no absence type is chosen: the type is focused and an ASException
   ''' is thrown. Otherwise a row tied to Doc is appended and its index is returned; with 3 rows
   ''' present, rowNumber becomes 3.
   ''' </summary>
   Private Sub WGAbsentGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles WGAbsentGrid.AddingRow
      If String.IsNullOrWhiteSpace(DD_AbsentType.Code) Then
         SetFocus(DD_AbsentType, True)
         Throw New QuataVik.Core.ASException(BusinessObjects.Resources.Resources.ValidateEmptyAbsenceType)
      End If

      Dim row As New WG_Absences.WGAbsencesSpecificationRow(Doc)
      If (Not String.IsNullOrWhiteSpace(DD_Department.Code)) Then
         row.Department = Me.DD_Department.Code
      End If
      WGAbsencesList.Add(row)
      e.rowNumber = WGAbsencesList.Count - 1
      ' After the first row, the header values the rows depend on are locked and the load button
      ' is disabled.
      DD_Department.IsReadOnly = True
      DD_AbsentType.IsReadOnly = True
      BE_LoadEmplList.IsEnabled = False
   End Sub

   ''' <summary>
   ''' Locks are recomputed from the remaining count. Deleting the last row unlocks department and
   ''' absence type and re-enables loading; any other delete keeps them locked.
   ''' </summary>
   Private Sub WGAbsentGrid_DeletedRow(ByVal sender As Object) Handles WGAbsentGrid.DeletedRow
      Dim block As Boolean = (WGAbsencesList.Count > 0)
      DD_Department.IsReadOnly = block
      DD_AbsentType.IsReadOnly = block
      BE_LoadEmplList.IsEnabled = Not block
   End Sub

   ''' <summary>
   ''' A fresh row owned by Doc is passed to row.Clone and appended at the end. Its index is
   ''' reported as newRowNumber; with 4 rows the copy gets 4. A handle with no row does nothing.
   ''' </summary>
   Private Sub WGAbsentGrid_DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles WGAbsentGrid.DublicatingRow
      Dim row As WG_Absences.WGAbsencesSpecificationRow = WGAbsentGrid.Grid.GetRow(e.rowHandle)
      If row IsNot Nothing Then
         Dim newRow As New WG_Absences.WGAbsencesSpecificationRow(Doc)
         row.Clone(newRow)
         WGAbsencesList.Add(newRow)

         e.newRowNumber = WGAbsencesList.Count - 1
      End If
   End Sub

   ''' <summary>
   ''' Only the employee code column opens a browser. It lists employees for the row's department,
   ''' is placed at the cell and is seeded with the current value. On a choice, the new cell value
   ''' comes from the view's ValueMember, and the id, name, code and department are copied from the
   ''' chosen cache row. Errors go to ErrorHandler instead of propagating.
   ''' </summary>
   Private Sub WGAbsentGrid_ClickDropDown(ByVal sender As Object, ByVal e As DocumentGridClickDropDownEventArgs) Handles WGAbsentGrid.ClickDropDown
      Dim row As WG_Absences.WGAbsencesSpecificationRow = WGAbsentGrid.Grid.GetRow(e.rowHandle)
      If row Is Nothing Then Return

      Try
         If e.column Is EmplTabNumCol Then
            Dim empView As IDataView = New EmployeesDataView(True, row.Department, True)
            Dim br As New ModalBrowser(empView, False) With {
                                    .LookUpValue = e.value _
                                    , .Owner = e.Owner _
                                    , .Left = e.Left _
                                    , .Top = e.Top
                                   }
            If br.Show(False) Then
               e.newValue = empView.ValueMember(br.SelectedRowIndex)
               Dim empRow As EmployeesCacheRow = empView.Data(br.SelectedRowIndex)
               row.EmplID = empRow.EmployeeID
               row.EmplName = empRow.Caption
               row.EmplCode = empRow.EmployeeCode
               row.Department = empRow.DepartmentCode
            End If
         End If
      Catch ex As Exception
         QuataVik.Core.UI.Settings.ErrorHandler(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Reacts only to the employee code column. Clearing the code resets the id to -1 and clears the
   ''' name and days.
   ''' </summary>
   Private Sub WGAbsentTableView_CellValueChanged(ByVal sender As Object, ByVal e As CellValueChangedEventArgs) Handles WGAbsentTableView.CellValueChanged
      Dim row As WG_Absences.WGAbsencesSpecificationRow = WGAbsentGrid.Grid.GetRow(e.RowHandle)
      If row IsNot Nothing Then
         If e.Column Is EmplTabNumCol Then
            Try
               If e.Value Is Nothing Then
                  row.EmplID = -1
                  row.EmplName = ""
                  row.Days = 0
               Else
                  ' A code changed from a different value resets Days; the lookup below sets Days
                  ' to 0 on both of its branches as well.
                  If e.OldValue IsNot Nothing Then
                     If (e.OldValue.ToString <> e.Value.ToString) Then
                        row.Days = 0
                     End If
                  End If

                  Dim EmplTabelNum As String = e.Value.ToString
                  ' Rejects a code already used by another row. Rows are compared by reference so
                  ' the edited row never matches itself. With codes 12 and 15 listed, typing 15 in
                  ' a third row shows the message, blanks that row's code, id and name, and
                  ' refreshes the grid.
                  For Each rowAbs As WG_Absences.WGAbsencesSpecificationRow In WGAbsencesList
                     If (Not row Is rowAbs) AndAlso (EmplTabelNum = rowAbs.EmplCode) Then
                        QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.ExistEmplWithTabelNumInEmplList, EmplTabelNum), CommonConst.ProgramName)
                        row.EmplCode = String.Empty
                        row.EmplID = -1
                        row.EmplName = String.Empty
                        WGAbsentGrid.Grid.RefreshData()
                        Exit Sub
                     End If
                  Next

                  ' Looks up row.EmplCode, which the grid has already set from the edited cell. An
                  ' unknown code leaves the row with id -1, no name and 0 days.
                  Dim empRow As EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(row.EmplCode, True)
                  If empRow Is Nothing Then
                     row.EmplID = -1
                     row.EmplName = String.Empty
                     row.Days = 0
                  Else
                     row.EmplID = empRow.EmployeeID
                     row.EmplName = empRow.Caption
                     ' With the HR system, the department is the one the employee had on the
                     ' header date; otherwise it is the cached department code.
                     If _useHRSystem Then
                        row.Department = Main.BOS.CS.GetEmplDepartmentByDate(DC_Date.EditValue.Value, empRow.EmployeeID)
                     Else
                        row.Department = empRow.DepartmentCode
                     End If
                     row.Days = 0
                  End If
               End If
            Catch ex As Exception
               QuataVik.Core.UI.Settings.ErrorHandler(ex)
            End Try
         End If
      End If
   End Sub

   ''' <summary>
   ''' The reports sub-item is always put on the ribbon toolbar. The entries report button goes into
   ''' the reports group and, merged, into the sub-item only with salary-subsystem permission. The
   ''' jump button goes into the actions group and the toolbar only with journal permission.
   ''' </summary>
   Private Sub AddItemsToRibbon()
      AddRibbonPageGroupReportes()
      BarSubItemReports = New BarSubItem
      With BarSubItemReports
         .Content = String.Empty
         .Glyph = Settings.GetImage("report_16.png", False, "")
         .LargeGlyph = Settings.GetImage("report_32.png", False, "")
      End With

      BarButtonWgRepEntries = New BarButtonItem
      If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.SalarySS, BusinessObjects.NavigationBarCommands.WGEntries, True) Then
         With BarButtonWgRepEntries
            .Content = BusinessObjects.Resources.Resources.WgRepEntries
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
         End With
         Me.RibbonPageGroupReportes.ItemLinks.Add(BarButtonWgRepEntries.CreateLink)
         Dim subLink As BarItemLink = BarButtonWgRepEntries.CreateLink
         subLink.MergeType = BarItemMergeType.MergeItems
         BarSubItemReports.ItemLinks.Add(subLink)
      End If

      BarButtonJumpTo = New BarButtonItem
      If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
         AddRibbonPageGroupActions()
         With BarButtonJumpTo
            .Content = QuataVik.Core.Resources.JumpTo
            .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
            .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
         End With
         Me.RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
         Me.Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
      End If

      BarManager.Items.Add(BarSubItemReports)
      Me.Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)
   End Sub


   Private Sub BarButtonWgRepEntries_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonWgRepEntries.ItemClick
      ' Opens the WGEntries report for this document; the button is enabled only once Doc is
      ' stored.
      ShowDocReportByISN(BusinessObjects.NavigationBarCommands.WGEntries, Doc, False)
   End Sub

   Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
      ' The document's date is passed as both the start and end of the journal range, so the
      ' journal opens on that single day.
      JumpToDocInJournal(Doc.ISN, DocumentType.WG_AbsencesDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")

   End Sub
   ''' <summary>
   ''' An empty date is stored as Date.MinValue. EmplList is rebuilt from the grid list, and the
   ''' employee and department caches are reloaded if needed before the rows are validated.
   ''' </summary>
   Protected Overrides Sub FillDocument(ByVal sr As Core.StoreRequest)
      With Doc
         .DocNum = BE_DocNum.Text
         If DC_Date.EditValue.HasValue Then
            .DocDate = DC_Date.EditValue.Value
         Else
            .DocDate = Date.MinValue
         End If
         .Department = DD_Department.Code
         .FeeHoldCode = DD_AbsentType.Code

         If .ParamAnalyticsCount <> 0 Then
            .AnalyticGroup1 = DD_AnalyticGroup1.Code
            If .ParamAnalyticsCount = 2 Then
               .AnalyticGroup2 = DD_AnalyticGroup2.Code
            End If
         End If

         .Comment = CB_Comment.Text

         .EmplList.Clear()
         For Each emplRow As WG_Absences.WGAbsencesSpecificationRow In WGAbsencesList
            .EmplList.Add(emplRow)
         Next

         Main.BOS.Cache.Employees.ReloadIfNecessary()
         Main.BOS.Cache.CodeCaptionCache("DEPARTMENTS").ReloadIfNecessary()
         QuataVik.Core.DocumentGridRow.ValidateList(.EmplList)

         ' For a document not yet stored, a check returns the rows it accepts. With the HR system
         ' and a date, CheckEmplIsWork is used for that date. With the HR system and no date, all
         ' rows are kept. Without the HR system, CheckDateOnDateOff is used.
         Dim notValidateDateOnStoredInDb As New Generic.List(Of WG_Absences.WGAbsencesSpecificationRow)

         If Not .StoredInDb Then
            If _useHRSystem Then
               If DC_Date.EditValue.HasValue Then
                  notValidateDateOnStoredInDb = Main.BOS.CS.CheckEmplIsWork(DC_Date.EditValue.Value, .EmplList)
               Else
                  notValidateDateOnStoredInDb = .EmplList
               End If
            Else
               notValidateDateOnStoredInDb = Main.BOS.CS.CheckDateOnDateOff(.EmplList)
            End If

            .CheckEmployeeDateOnDateOff = False
            ' A prompt appears only when the check dropped rows; No is the default. Yes keeps
            ' every row. No keeps only the accepted rows: with 5 rows and 3 accepted, EmplList
            ' becomes those 3. If none are accepted, an ASException naming EmplList is thrown.
            If .EmplList.Count <> notValidateDateOnStoredInDb.Count AndAlso QuataVik.Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ConfirmConstFeeHoldPaymentAbsentOp, Me.Caption, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
               .EmplList = notValidateDateOnStoredInDb

               If .EmplList.Count = 0 Then
                  Throw New QuataVik.Core.ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.InListNotExistsRowToSave, "EmplList")
               End If
            End If
         End If
      End With
   End Sub

   Protected Overrides Sub AfterStore(ByVal sr As Core.StoreRequest, ByVal isNewDocument As Boolean)
      With Doc
         ' The counter advances only when the saved number equals the stored next number, ignoring
         ' surrounding spaces, so a hand-typed number leaves the parameter alone.
         If Main.BOS.Params.AbsencesNumber.Trim = .DocNum.Trim Then
            Main.BOS.Params.AbsencesNumber = QuataVik.Core.StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
         End If

         WriteDocItemInHistory(Doc)
         ' Refreshes an open data view panel for this document's ISN, then enables the report and
         ' jump buttons because Doc is now stored.
         Dim dvp As QuataVik.Core.UI.DataViewPanel = QuataVik.Core.UI.Settings.HostingEnvironment.FindDataViewPanel(dvpID)
         If dvp IsNot Nothing Then dvp.Update(.ISN, True)
      End With
      Me.BarButtonWgRepEntries.IsEnabled = True
      Me.BarButtonJumpTo.IsEnabled = True
   End Sub

   ''' <summary>
   ''' Maps field names to controls; "EmplList" matches the name given in FillDocument's exception.
   ''' Unknown names return Nothing, and so do analytic groups that were never created.
   ''' </summary>
   Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
      Select Case name
         Case "Date"
            Return Me.DC_Date
         Case "AnalyticGroup1"
            Return Me.DD_AnalyticGroup1
         Case "AnalyticGroup2"
            Return Me.DD_AnalyticGroup2
         Case "EmplList"
            Return Me.WGAbsentGrid
         Case Else
            Return Nothing
      End Select
   End Function

   ''' <summary>
   ''' Requires an absence type in the same way AddingRow does. It then appends one row with 0 days
   ''' for each cached employee returned for the header department. Existing rows are not cleared;
   ''' the button is disabled whenever rows exist.
   ''' </summary>
   Private Sub BE_LoadEmplList_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BE_LoadEmplList.Click
      Try
         If String.IsNullOrWhiteSpace(DD_AbsentType.Code) Then
            SetFocus(DD_AbsentType, True)
            Throw New QuataVik.Core.ASException(BusinessObjects.Resources.Resources.ValidateEmptyAbsenceType)
         End If

         For Each empRow As EmployeesCacheRow In Main.BOS.Cache.Employees.GetList(DD_Department.Code)
            Me.WGAbsencesList.Add(New WG_Absences.WGAbsencesSpecificationRow(Doc) With {
                                  .EmplID = empRow.EmployeeID _
                                       , .EmplName = empRow.Caption _
                                        , .EmplCode = empRow.EmployeeCode _
                                        , .Department = empRow.DepartmentCode _
                                        , .Days = 0
                                  })
         Next

         ' If the cache returned no employees, nothing is locked and loading stays available.
         If WGAbsencesList.Count > 0 Then
            DD_Department.IsReadOnly = True
            DD_AbsentType.IsReadOnly = True
            BE_LoadEmplList.IsEnabled = False
         End If
         WGAbsentGrid.Grid.RefreshData()

      Catch ex As Exception
         QuataVik.Core.UI.Settings.ErrorHandler(ex)
      End Try
   End Sub

   ''' <summary>
   ''' The load button stays enabled only while the list is empty.
   ''' </summary>
   Private Sub WGAbsentGrid_RefreshButtons(ByVal sender As Object, ByVal e As EventArgs) Handles WGAbsentGrid.RefreshButtons
      BE_LoadEmplList.IsEnabled = WGAbsencesList.Count <= 0
   End Sub
End Class
