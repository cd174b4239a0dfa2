' Edits a synthetic salary entries document in a window with a header row (date, number, read-only
' calculation date), a General tab and a Transactions tab. The General tab holds the department,
' up to two analytic groups, a comment and the employee grid; the Transactions tab hosts the
' entries control. LoadDataToControls copies the document into the controls for new, edit and view
' modes. FillDocument copies them back before storing, and AfterStore advances the stored
' next-number parameter. The grid handlers all share one BindingList of employee rows, and while
' it holds rows the header department stays locked and the load button disabled. The analytic
' group drop-downs exist only when ParamAnalyticsCount is non-zero, and the second only when it
' equals 2, so each access repeats those checks.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.XtraReports.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.HorizontalAlignment
Imports System.Windows.VerticalAlignment

Public Class WG_SyntEntriesWindow
	Inherits POEntriesDocumentWindow(Of WG_SyntEntries)
#Region " Control declaration "

	Private WithEvents BE_DocNum As ButtonEditExt
	Private DC_Date As DateEditControl
	Private DC_CalcDate As DateEditControl
	Private WithEvents DD_Department As DropDownControl
	Private WithEvents DD_AnalyticGroup1 As DropDownControl
	Private WithEvents DD_AnalyticGroup2 As DropDownControl
	Private CB_Comment As ComboBoxEditExt
	Private WithEvents BE_LoadEmplList As Button
	Private WithEvents WGSyntEntriesGrid As DocumentGridControl
	Private WithEvents WGSyntEntriesTableView As TableView
	''' <summary>
	''' Window-side list bound to the grid; it holds the same row objects as the document's
	''' SyntEntriesEmplList, and FillDocument copies them back.
	''' </summary>
	Private WGSyntEntriesList As BindingList(Of WG_SyntEntries.SyntEntriesSpecificationRow)

	Private DepartmentCol As DocumentGridColumn
	Private EmplTabNumCol As DocumentGridColumn
	Private EmplNameCol As DocumentGridColumn

#End Region
	Protected Overrides ReadOnly Property Caption() As String
		Get
			Return Accountant.BusinessObjects.Resources.Resources.WgEntriesCaption
		End Get
	End Property

	Public Overrides ReadOnly Property HelpID() As String
		Get
			Return "Salary_Documents_Entries"
		End Get
	End Property

	''' <summary>
	''' Returns False for this document type; the base window decides what that setting changes
	''' after a save.
	''' </summary>
	Protected Overrides Function AllowNewAfterSave() As Boolean
		Return False
	End Function

	Protected Overrides Sub ConstructUI()
		MyBase.ConstructUI()
		AddItemsToRibbon()
		' AddItemsToRibbon must run first because it creates BarButtonJumpTo even when the ribbon
		' link is not added; an unsaved document cannot be found in the journal, and AfterStore
		' re-enables the button.
		If Not Doc.StoredInDb Then BarButtonJumpTo.IsEnabled = False

		Dim GroupHRecord As LayoutGroup

		GroupHRecord = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")

		DC_Date = AddDateControl(GroupHRecord, QuataVik.Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
		DC_Date.Margin = New Thickness(0, 0, 10, 0)

		BE_DocNum = AddButtonEditControl(GroupHRecord, QuataVik.Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
		BE_DocNum.AllowMagicButton = True
		BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers

		DC_CalcDate = AddDateControl(GroupHRecord, Accountant.BusinessObjects.Resources.Resources.CalcDate, True, False, HorizontalAlignment.Left)
		DC_CalcDate.IsReadOnly = True

		Dim TabGroupl As DXTabControl = AddTabControl(Nothing)
		Dim GroupH As LayoutGroup = AddTabedGroup(TabGroupl, QuataVik.Core.Resources.General, "")

		DD_Department = AddDropDownControl(GroupH, Accountant.BusinessObjects.Resources.Resources.Department, False, _
			New CodeCaptionPairsDataView("DEPARTMENTS"), False, HorizontalAlignment.Stretch)
		' The analytic drop-downs stay Nothing when the parameter count is zero, so their event
		' handlers are never attached in that case.
		If Doc.ParamAnalyticsCount <> 0 Then
			DD_AnalyticGroup1 = AddDropDownControl(GroupH, Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, False, _
			  New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Stretch)
			If Doc.ParamAnalyticsCount = 2 Then
				DD_AnalyticGroup2 = AddDropDownControl(GroupH, Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, False, _
					New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Stretch)
			End If
		End If

		' The comment box offers the captions of the STDCOMM code list as suggestions but still
		' accepts free text up to 255 characters.
		Dim comments As IEnumerable(Of String) = Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList().Select(Function(row)
																												 Return row.Caption
																											 End Function)
		CB_Comment = AddComboBoxControl(GroupH, QuataVik.Core.Resources.Comment, 255, False, comments, HorizontalAlignment.Stretch)
		WGSyntEntriesGrid = AddGrid(GroupH, QuataVik.Core.Resources.Employees, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
		With WGSyntEntriesGrid
			.IsRequired = True
			WGSyntEntriesTableView = .View
			BE_LoadEmplList = .AddButton("fill_down_16.png", QuataVik.Core.Resources.ButtonLoad, QuataVik.Core.Resources.ButtonLoad)
			BE_LoadEmplList.IsTabStop = True
			' Per-row department; DD_Department_EditValueChanged makes this column read-only
			' whenever the header department is filled.
			DepartmentCol = .AddDropDownColumn("Department", Accountant.BusinessObjects.Resources.Resources.Department, New CodeCaptionPairsDataView("DEPARTMENTS"), True, False)
			' Employee personnel number; its drop-down button is served by
			' WGSyntEntriesGrid_ClickDropDown and typed values by the CellValueChanged handler.
			EmplTabNumCol = .AddDropDownColumn("EmplCode", Accountant.BusinessObjects.Resources.Resources.TabelNum, 12, True, GlyphKind.Regular)
			EmplNameCol = .AddStringColumn("EmplName", QuataVik.Core.Resources.Name, 50, True)
			With EmplNameCol
				.AllowEditing = DevExpress.Utils.DefaultBoolean.False
				.Width = 225
			End With
			' Created empty here; LoadDataToControls fills it and binds it as the grid's
			' ItemsSource.
			WGSyntEntriesList = New BindingList(Of WG_SyntEntries.SyntEntriesSpecificationRow)
		End With
		Dim GroupEnries As LayoutGroup = AddTabedGroup(TabGroupl, Accountant.BusinessObjects.Resources.Resources.Transactions, "")
		GLE_Entries = AddEntriesControl(GroupEnries, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
		GLE_Entries.AllowPattern = False
		' Shared pattern parameters for the entries control; the analytic group change handlers
		' keep their group codes current.
		DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, Main.BOS.NCC)
		GLE_Entries.DocParams = DocParams
		MinWidth = SizeCalculator.Width(620)
		MinHeight = SizeCalculator.Height(250)

		Me.RegistryKey = DocumentType.WG_SyntEntriesDoc.ToString
		' Window settings are stored under the document type key, with 1090 by 440 as the default
		' size.
		Me.RestoreSettings(1090, 440)
	End Sub

	Protected Overrides Sub OnNew()
		MyBase.OnNew()

		GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
		' LoadDataToControls replaces the entries rows with clones of the stored entries, and its
		' date values are then overwritten with the salary calculation date parameter.
		LoadDataToControls()

		DC_Date.EditValue = Main.BOS.Params.WgCalcDate
		DC_CalcDate.EditValue = Main.BOS.Params.WgCalcDate
		SetNextDocumentNumber()
	End Sub

	Protected Overrides Sub OnEdit()
		MyBase.OnEdit()
		LoadDataToControls()
		' A document that is neither draft nor deleted gets its date and employee grid locked.
		SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
		SetFocusOnActivation = BE_DocNum
		WriteInHistory()
	End Sub

	Protected Overrides Sub OnView()
		MyBase.OnView()
		LoadDataToControls()
		BE_DocNum.IsReadOnly = True
		DC_Date.IsReadOnly = True
		CB_Comment.IsReadOnly = True
		WGSyntEntriesGrid.IsReadOnly = True
		GLE_Entries.IsReadOnly = True
	End Sub

	''' <summary>
	''' Employee rows are added to the window list as the same objects, but each stored entry is
	''' passed through Clone(Doc), so edits in the entries control reach the document only through
	''' FillDocument.
	''' </summary>
	Private Sub LoadDataToControls()
		With Doc
			BE_DocNum.EditValue = .DocNum
			DC_Date.EditValue = .DocDate
			DC_CalcDate.EditValue = .CalcDate
			DD_Department.Code = .Department
			If Doc.ParamAnalyticsCount <> 0 Then
				DD_AnalyticGroup1.Code = .AnalyticGroup1
				If Doc.ParamAnalyticsCount = 2 Then
					DD_AnalyticGroup2.Code = .AnalyticGroup2
				End If
			End If
			CB_Comment.EditValue = .Comment
			WGSyntEntriesList.Clear()
			If .SyntEntriesEmplList.Count > 0 Then
				For Each row As WG_SyntEntries.SyntEntriesSpecificationRow In .SyntEntriesEmplList
					WGSyntEntriesList.Add(row)
				Next
			End If
			WGSyntEntriesGrid.ItemsSource = WGSyntEntriesList
			' Existing rows lock the header department and disable bulk loading, keeping the rows
			' consistent with the department they were loaded for; this branch never unlocks the
			' department.
			If WGSyntEntriesList.Count > 0 Then
				DD_Department.IsReadOnly = True
				BE_LoadEmplList.IsEnabled = False
			Else
				BE_LoadEmplList.IsEnabled = True
			End If
			WGSyntEntriesGrid.Grid.RefreshData()
			Dim GLList As New List(Of EntriesRow)
			For Each EntRow In Doc.GetStoredEntriesList
				GLList.Add(EntRow.Clone(Doc))
			Next

			GLE_Entries.EntriesRows = GLList
		End With
	End Sub

	''' <summary>
	''' True locks the date and the grid; both analytic groups are locked whatever the argument.
	''' </summary>
	Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
		DC_Date.IsReadOnly = OnEdit
		If Doc.ParamAnalyticsCount <> 0 Then
			DD_AnalyticGroup1.IsReadOnly = True
			If Doc.ParamAnalyticsCount = 2 Then
				DD_AnalyticGroup2.IsReadOnly = True
			End If
		End If

		WGSyntEntriesGrid.IsReadOnly = OnEdit
	End Sub

	Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
		SetNextDocumentNumber()
		BE_DocNum.SelectAll()
	End Sub

	''' <summary>
	''' Reads the pending number from parameters; AfterStore advances that parameter once a document
	''' with this number is saved.
	''' </summary>
	Private Sub SetNextDocumentNumber()
		BE_DocNum.EditValue = Main.BOS.Params.WGSyntEntriesNumber
	End Sub

	Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
		DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
	End Sub

	Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
		DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
	End Sub

	Private Sub DD_Department_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Department.EditValueChanged
		' An empty or blank header department leaves the column editable, so each row can carry
		' its own department.
		WGSyntEntriesGrid.Grid.Columns("Department").ReadOnly = Not String.IsNullOrWhiteSpace(DD_Department.Code)
	End Sub

	''' <summary>
	''' A new row starts with the header department and is appended at the end, so its grid row
	''' number is Count - 1; adding it locks the header department and the load button.
	''' </summary>
	Private Sub WGSyntEntriesGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles WGSyntEntriesGrid.AddingRow
		Dim row As New WG_SyntEntries.SyntEntriesSpecificationRow(Doc)
		Dim dep As String = DD_Department.Code
		row.Department = dep
		WGSyntEntriesList.Add(row)
		e.rowNumber = WGSyntEntriesList.Count - 1
		DD_Department.IsReadOnly = True
		BE_LoadEmplList.IsEnabled = False
	End Sub

	''' <summary>
	''' Deleting the last row unlocks the header department and allows loading again.
	''' </summary>
	Private Sub WGConstFHGrid_DeletedRow(ByVal sender As System.Object) Handles WGSyntEntriesGrid.DeletedRow
		If WGSyntEntriesList.Count > 0 Then
			DD_Department.IsReadOnly = True
			BE_LoadEmplList.IsEnabled = False
		Else
			DD_Department.IsReadOnly = False
			BE_LoadEmplList.IsEnabled = True
		End If
	End Sub

	''' <summary>
	''' Copies the selected row into a fresh row owned by Doc and appends it; a handle that resolves
	''' to no row is ignored.
	''' </summary>
	Private Sub WGSyntEntriesGrid_DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles WGSyntEntriesGrid.DublicatingRow
		Dim row As WG_SyntEntries.SyntEntriesSpecificationRow
		row = WGSyntEntriesGrid.Grid.GetRow(e.rowHandle)
		If row IsNot Nothing Then
			Dim newrow As New WG_SyntEntries.SyntEntriesSpecificationRow(Doc)
			row.Clone(newrow)
			WGSyntEntriesList.Add(newrow)
			e.newRowNumber = WGSyntEntriesList.Count - 1
		End If
	End Sub

	''' <summary>
	''' For the personnel-number column, opens a modal employee browser filtered by the row's
	''' department; on a selection it fills ID, name, code and department from the cached employee
	''' and returns the new cell value through e.newValue.
	''' </summary>
	Private Sub WGSyntEntriesGrid_ClickDropDown(ByVal sender As Object, ByVal e As DocumentGridClickDropDownEventArgs) Handles WGSyntEntriesGrid.ClickDropDown
		Dim row As WG_SyntEntries.SyntEntriesSpecificationRow
		row = WGSyntEntriesGrid.Grid.GetRow(e.rowHandle)
		If row IsNot Nothing Then
			Try
				If e.column Is EmplTabNumCol Then
					Dim DataView As IDataView = _
						New EmployeesDataView(True, row.Department, True)
					Dim M As New ModalBrowser(DataView, False)
					M.LookUpValue = e.value
					M.Owner = e.Owner
					M.Left = e.Left
					M.Top = e.Top
					If M.Show(False) Then
						e.newValue = DataView.ValueMember(M.SelectedRowIndex)
						Dim Empl As EmployeesCacheRow = DataView.Data(M.SelectedRowIndex)
						row.EmplID = Empl.EmployeeID
						row.EmplName = Empl.Caption
						row.EmplCode = Empl.EmployeeCode
						row.Department = Empl.DepartmentCode
					End If
				End If
			Catch ex As Exception
				Settings.ErrorHandler(ex)
			End Try
		End If
	End Sub

	''' <summary>
	''' A cleared cell resets EmplID to -1 and empties the name. Otherwise the typed number is
	''' compared with every other row; for example, if one row already has code 15 and 15 is typed
	''' in a second row, a message appears and the second row is fully cleared.
	''' </summary>
	Private Sub WGSyntEntriesTableView_CellValueChanged(ByVal sender As Object, ByVal e As CellValueChangedEventArgs) Handles WGSyntEntriesTableView.CellValueChanged
		Dim row As WG_SyntEntries.SyntEntriesSpecificationRow
		Dim EmplTabNum As String

		row = WGSyntEntriesGrid.Grid.GetRow(e.RowHandle)
		If row IsNot Nothing Then
			If e.Column Is EmplTabNumCol Then
				Try
					If e.Value Is Nothing Then
						row.EmplID = -1
						row.EmplName = ""
					Else
						EmplTabNum = e.Value.ToString
						For Each r As WG_SyntEntries.SyntEntriesSpecificationRow In WGSyntEntriesList
							If r Is row Then Continue For
							If EmplTabNum = r.EmplCode Then
								QuataVik.Core.UI.MessageBox.Show(String.Format(Accountant.BusinessObjects.Resources.Resources.ExistEmplWithTabelNumInEmplList, EmplTabNum), _
													 Common.CommonConst.ProgramName)
								row.EmplCode = ""
								row.EmplID = -1
								row.EmplName = ""
								WGSyntEntriesGrid.Grid.RefreshData()
								Exit Sub
							End If
						Next
						' The lookup uses row.EmplCode; an unknown code keeps the code but sets ID
						' -1 and an empty name, while a match also overwrites the row's
						' department.
						Dim Empl As EmployeesCacheRow = Main.BOS.Cache.Employees().GetEmployeeByCode(row.EmplCode, True)
						If Empl Is Nothing Then
							row.EmplID = -1
							row.EmplName = ""
						Else
							row.EmplID = Empl.EmployeeID
							row.EmplName = Empl.Caption
							row.Department = Empl.DepartmentCode
						End If
						WGSyntEntriesGrid.Grid.RefreshData()
					End If
				Catch ex As Exception
					Settings.ErrorHandler(ex)
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Appends every cached employee of the header department to the list without checking for rows
	''' already present; the controls are locked only if the list ended up non-empty.
	''' </summary>
	Private Sub BE_LoadEmplList_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BE_LoadEmplList.Click
		Dim CalcDate As Date = Main.BOS.Params.WgCalcDate
		Try
			For Each Empl As EmployeesCacheRow In Main.BOS.Cache.Employees.GetList(DD_Department.Code)
				Dim SpecRow As New WG_SyntEntries.SyntEntriesSpecificationRow(Doc)
				With Empl
					SpecRow.EmplID = .EmployeeID
					SpecRow.EmplName = .Caption
					SpecRow.EmplCode = .EmployeeCode
					SpecRow.Department = .DepartmentCode
				End With
				WGSyntEntriesList.Add(SpecRow)
			Next
			If WGSyntEntriesList.Count > 0 Then
				DD_Department.IsReadOnly = True
				BE_LoadEmplList.IsEnabled = False
			End If
			WGSyntEntriesGrid.Grid.RefreshData()
		Catch ex As Exception
			Settings.ErrorHandler(ex)
		End Try
	End Sub

	''' <summary>
	''' Keeps the load button in step with the list whenever the grid asks for its buttons to be
	''' refreshed.
	''' </summary>
	Private Sub WGSyntEntriesGrid_RefreshButtons(ByVal sender As Object, ByVal e As EventArgs) Handles WGSyntEntriesGrid.RefreshButtons
		If WGSyntEntriesList.Count > 0 Then
			BE_LoadEmplList.IsEnabled = False
		Else
			BE_LoadEmplList.IsEnabled = True
		End If
	End Sub

#Region " Ribbon & toolbar buttons "
	' JumpTo button
	Private WithEvents BarButtonJumpTo As BarButtonItem
	''' <summary>
	''' The button object is always created so other code can toggle it, but it appears on the
	''' ribbon and toolbar only when the user may open the all-documents journal.
	''' </summary>
	Private Sub AddItemsToRibbon()
		BarButtonJumpTo = New BarButtonItem
		If Main.BOS.CSBase.AllowOperationOrView( _
		  1, NavigationBarCommands.AllDocumentsJournal, _
		  True) Then
			AddRibbonPageGroupActions()
			With BarButtonJumpTo
				.Content = QuataVik.Core.Resources.JumpTo
				.Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
				.LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
				RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
				Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
			End With
		End If
	End Sub
	Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
		' The journal is opened on a one-day range, the document date at both ends, positioned on
		' this document's ISN.
		modDocumentWindow.JumpToDocInJournal( _
		  Doc.ISN, DocumentType.WG_SyntEntriesDoc, _
		  Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
	End Sub
#End Region

	''' <summary>
	''' Runs before storing. An empty date becomes Date.MinValue, and the calculation date is set
	''' only for a document not yet in the database.
	''' </summary>
	Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
		With Doc
			.DocNum = BE_DocNum.Text
			If DC_Date.EditValue.HasValue Then
				.DocDate = DC_Date.EditValue.Value
			Else
				.DocDate = Date.MinValue
			End If
			If Not .StoredInDb Then
				Doc.CalcDate = Main.BOS.Params.WgCalcDate
			End If
			.Department = DD_Department.Code
			If Doc.ParamAnalyticsCount <> 0 Then
				.AnalyticGroup1 = DD_AnalyticGroup1.Code
				If Doc.ParamAnalyticsCount = 2 Then
					.AnalyticGroup2 = DD_AnalyticGroup2.Code
				End If
			End If
			.Comment = CB_Comment.Text
			' The header employee code is filled only when the list has exactly one row.
			If WGSyntEntriesList.Count = 1 Then
				.EmplCode = WGSyntEntriesList(0).EmplCode
			End If
			.SyntEntriesEmplList.Clear()
			For Each SpecRow As WG_SyntEntries.SyntEntriesSpecificationRow In WGSyntEntriesList

				.SyntEntriesEmplList.Add(SpecRow)
			Next
			' Manually edited entries are written into the document as they stand; in any other
			' state the store request is told to regenerate the entries.
			If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
				.SetNewEntryList()
				For Each EntryRow As EntriesRow In GLE_Entries.EntriesRows
					.AddNewEntry(EntryRow)
				Next
			Else
				sr.RegenerateEntries = True
			End If
		End With
	End Sub

	Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
		With Doc
			' Only when the saved number equals the pending parameter (ignoring spaces) is the
			' parameter advanced through NextDocNum with the standard number length, so saving
			' under a hand-typed number leaves the sequence alone.
			If Main.BOS.Params.WGSyntEntriesNumber.Trim() = .DocNum.Trim Then
				Main.BOS.Params.WGSyntEntriesNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
			End If
			WriteInHistory()
			Dim DVP As DataViewPanel = _
					  Settings.HostingEnvironment.FindDataViewPanel(dvpID)
			' Refreshes this document's row in the journal panel if that panel is open.
			If DVP IsNot Nothing Then DVP.Update(.ISN, True)
		End With
		BarButtonJumpTo.IsEnabled = True
	End Sub

	''' <summary>
	''' Maps names used by the base window to controls; any other name falls through to the implicit
	''' Nothing return, and the analytic group entries are also Nothing when those controls were not
	''' created.
	''' </summary>
	Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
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
				Return WGSyntEntriesGrid
			Case "EntriesEngine"
				Return GLE_Entries

		End Select
	End Function

	Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
		StatusBarCurrentRow.Content = msg
	End Sub

	Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As System.Object) Handles GLE_Entries.AutoGenerateEntries
		' Regenerates the entries without saving the document and reloads the control only when
		' that succeeds.
		If RegenerateEntriesWithoutStore() Then
			RefreshEntriesControlFromDocument()
		End If
	End Sub
	Protected Overrides Sub RefreshEntriesControlFromDocument()
		' Unlike LoadDataToControls, this assigns the stored entries list itself rather than
		' clones.
		GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
	End Sub

	''' <summary>
	''' Created in ConstructUI; WithEvents is what attaches the status bar and auto-generation
	''' handlers.
	''' </summary>
	Private WithEvents GLE_Entries As EntriesControl
	Private DocParams As PatternParams

End Class
