' Shows a modal dialog where the user enters a sum for each employee row passed in, with a
' fee/hold code and a department code shown but locked. The caller builds the dialog with the rows
' and codes, then calls Load, which creates the controls and returns the ShowDialog result. When
' the dialog is validated, pending grid edits are committed and the wages are stored inside one
' transaction. When SetDefault is on, rows with a non-zero sum and IsDefault set also update the
' employee's default accrual.
Imports QuataVik.Core.UI

Public Class WG_AffirmWagesOperDialog
	Inherits DialogWindow

	Private DC_FeeHold As DropDownControl
	Private DC_Department As DropDownControl
	Private EmployeesGrid As DocumentGridControl
	Private EmplDepCol As DocumentGridColumn
	Private EmplTabNumCol As DocumentGridColumn
	Private EmplNameCol As DocumentGridColumn
	Private EmplIDCol As DocumentGridColumn
	Private FeeHoldSummCol As DocumentGridColumn
	Private IsDefaultCol As DocumentGridColumn

       ''' <summary>
       ''' The constructor only stores its arguments, and the controls are built later in Load.
       ''' SetDefault controls both whether the IsDefault column appears and whether defaults are
       ''' updated on validation.
       ''' </summary>
       Sub New(ByVal EmplRows As List(Of BusinessObjects.Directories.EmployeeOrdersRow), ByVal Department As String, ByVal FeeHold As String, Optional ByVal SetDefault As Boolean = False)
           MyBase.New(Nothing)
           HelpId = "Salary_Operations_AffirmWages"
           MyEmplRows = EmplRows
           MyDepCode = Department
           MyFeeHoldCode = FeeHold
           MySetDefault = SetDefault
           Caption = BusinessObjects.Resources.Resources.WgOperAffirmWages
       End Sub

       ''' <summary>
       ''' This lets the column best-fit in WindowActivated run on the first activation only.
       ''' </summary>
       Dim firstActivate As Boolean = True
       Private MyEmplRows As List(Of BusinessObjects.Directories.EmployeeOrdersRow)
       Private MyDepCode As String
       Private MyFeeHoldCode As String
       Private MySetDefault As Boolean
       Private WithEvents EmployeesTableView As DevExpress.Xpf.Grid.TableView
       ''' <summary>
       ''' Shadows hides the base Load. The nullable result is whatever ShowDialog returns.
       ''' </summary>
       Friend Shadows Function Load() As Boolean?
           DC_FeeHold = AddDropDownControl("FeeHold", BusinessObjects.Resources.Resources.FeeHold, New Directories.WFeesHoldsDataView("3", False, False), True, False, False, True, -1)
           ' The fee/hold code is locked here, and DC_FeeHold.Code is the code later passed to
           ' StoreWages and UpdateDefaultAccrualForEmployee.
           DC_FeeHold.Code = MyFeeHoldCode
           DC_FeeHold.IsReadOnly = True

           DC_Department = AddDropDownControl("Department", BusinessObjects.Resources.Resources.Department, New Directories.CodeCaptionPairsDataView("DEPARTMENTS"), False, False, False, True, -1)
           DC_Department.Code = MyDepCode
           DC_Department.IsReadOnly = True


           Dim EmployeesGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
           EmployeesGroup.View = DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox
           EmployeesGroup.Header = BusinessObjects.Resources.Resources.WgRepEmployList
           EmployeesGrid = AddGridControl(EmployeesGroup, "Employees")
           With EmployeesGrid
               .Width = SizeCalculator.Width(750)
               .Height = SizeCalculator.Height(250)
               .AllowAdd = False
               .AllowDelete = False
               .AllowDublicate = False
               .ShowButtons = False
               .IsRequired = True
               ' The grid shows MyEmplRows, which is the same list handed to StoreWages during
               ' validation.
               .ItemsSource = MyEmplRows
               ' The view is held in a WithEvents field so that CellValueChanging is handled and
               ' activation can best-fit its columns.
               EmployeesTableView = .View
               EmplDepCol = .AddStringColumn("Department", BusinessObjects.Resources.Resources.Department, 3, True)
               EmplDepCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
               EmplDepCol.AllowFocus = False

               EmplTabNumCol = .AddStringColumn("EmplCode", BusinessObjects.Resources.Resources.TabelNum, 12, True)
               EmplTabNumCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
               EmplTabNumCol.AllowFocus = False

               ' This column is hidden and kept out of the column chooser.
               EmplIDCol = .AddStringColumn("EmplID", BusinessObjects.Resources.Resources.TabelNum, 12, True)
               EmplIDCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
               EmplIDCol.Visible = False
               EmplIDCol.ShowInColumnChooser = False

               EmplNameCol = .AddStringColumn("EmplName", Core.Resources.Name, 50, True)
               EmplNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
               EmplNameCol.AllowFocus = False

               ' Summa is the only column here that is not marked AllowEditing False.
               FeeHoldSummCol = .AddNumberColumn("Summa", Core.Resources.Summa, 16, 2, False, True, True, False)
               ' When SetDefault is off, IsDefaultCol stays Nothing and no IsDefault column is
               ' shown.
               If MySetDefault Then IsDefaultCol = .AddBooleanColumn("IsDefault", BusinessObjects.Resources.Resources.SetDefault)
           End With

           SetFocusOnActivation = EmployeesTableView
           Return ShowDialog()
       End Function

       Private Sub WAffirmWagesWindow_WindowActivated(ByVal window As DialogWindow) Handles Me.WindowActivated
           If firstActivate Then
               EmployeesTableView.BestFitColumn(EmplTabNumCol)
               EmployeesTableView.BestFitColumn(EmplNameCol)
               EmployeesTableView.BestFitColumn(EmplDepCol)
               firstActivate = False
           End If
       End Sub

       Private Sub WAffirmWagesWindow_WindowValidation(ByVal window As DialogWindow, ByVal args As DialogWindowValidationArgs) Handles Me.WindowValidation
           Try
               ' This commits a cell still being edited so that its value is in the rows before
               ' they are stored.
               EmployeesGrid.View.CommitEditing()
               ' StoreWages and every default update share one transaction, and CommitTrans is
               ' reached only if none of them throws.
               Main.BOS.BeginTrans()
               Main.BOS.CS.StoreWages(MyEmplRows, DC_FeeHold.Code)
               If MySetDefault Then
                   For Each R As BusinessObjects.Directories.EmployeeOrdersRow In MyEmplRows
                       ' Only rows with both a non-zero Summa and a checked IsDefault are updated.
                       ' For example, a row with Summa 0 and IsDefault checked is skipped. The
                       ' fixed date is passed unchanged.
                       If R.Summa <> 0 AndAlso R.IsDefault Then Main.BOS.CS.UpdateDefaultAccrualForEmployee(R.EmplID, DC_FeeHold.Code, New Date(2001, 1, 1))
                   Next
               End If
               Main.BOS.CommitTrans()
           Catch ex As Exception
               Settings.ErrorHandler(ex)
               ' Setting isValid to False after reporting the error keeps the dialog open.
               args.isValid = False
           End Try
       End Sub

       Private Sub EmployeesTableView_CellValueChanging(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles EmployeesTableView.CellValueChanging
           ' The edit is committed and the row refreshed on each change so the row shows the new
           ' value at once.
           EmployeesGrid.View.CommitEditing()
           EmployeesGrid.Grid.RefreshRow(e.RowHandle)
       End Sub
   End Class
