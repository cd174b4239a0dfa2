' Implements the asset department directory screen: a grid of department rows with a modal dialog
' for adding, copying, editing and viewing records, plus a separate dialog that changes only a
' department's code. Every change goes through FADepartmentsDataProvider inside a BOS transaction,
' after which the current panel is updated by code or refreshed. Dialog results are written only
' from WindowValidation handlers, so a failed save leaves the dialog open for correction. The
' IsShortLifeItems flag is fixed at construction and decides which data the provider and the
' code-edit lookup work with.
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.Exchange
Imports CoreRes = QuataVik.Core.Resources
Imports AccRes = QuataVik.Accountant.BusinessObjects.Resources.Resources

Namespace Directories
    ''' <summary>
    ''' Grid view over FADepartmentsRow; one instance works with only one of the two tables, chosen
    ''' by the constructor flag.
    ''' </summary>
    Public Class FADepartmentsDataView
        ' В представлении обрабатываются две таблицы
        ' для основных средств FADepartments
        ' для краткосрочных активов FADepartmentsQW
        Inherits DataView(Of FADepartmentsRow, BusinessObjectsServer)

        ''' <summary>
        ''' Set once in the constructor; later read by Name and by the code-edit lookup list, so
        ''' both match the provider's table.
        ''' </summary>
        Private IsShortLifeItems As Boolean
        Public Sub New(Optional bShortLifeItems As Boolean = False)
            MyBase.New()
            IsShortLifeItems = bShortLifeItems
            ' The provider must get the same flag as this view, otherwise the grid and the save
            ' calls would target different tables.
            DataProvider = New FADepartmentsDataProvider(BOS, IsShortLifeItems)
            ' Column keys are the same names as the row properties and the dialog value keys used
            ' below.
            With Columns
                .Add("Code", CoreRes.Code)
                .Add("Caption", CoreRes.Name)
                .Add("EmplCode", AccRes.FAPersonInCharge)
                .Add("ExpAcc", AccRes.ExpAcc)
            End With
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                ' Returns "FADepartmentsQW" when the flag is False and "FADepartments" when it is
                ' True.
                If Not IsShortLifeItems Then
                    Return "FADepartmentsQW"
                Else
                    Return "FADepartments"
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "FixedAssets_Lists_StructedDepartments"
            End Get
        End Property

        Public Overrides Function Caption() As String
            Return AccRes.FAStructDepartments
        End Function

        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                ' Applies the default ascending sort by Code only on a panel with no sort yet, so
                ' a user's own sort order is kept across reloads.
                If Not .IsSorted Then
                    .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>Добавлять можно только в режиме редактирования</summary>
        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                ' Add, edit, copy, delete and export all follow the base class's AllowOperation;
                ' only viewing is unconditional.
                Return MyBase.AllowOperation
            End Get
        End Property

        ''' <summary>Изменять сделать можно только в режиме редактирования</summary>
        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        ''' <summary>Посмотреть можно всегда</summary>
        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>Удалять Подразделение можно только в режиме редактирования</summary>
        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowExport() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        ''' <summary>Добавить еще одно Подразделение</summary>
        Public Overrides Sub Add()
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub

        ''' <summary>Добавить копию Подразделение</summary>
        Public Overrides Sub CreateCopy()
            ' A copy opens in new mode prefilled from the focused row except Code, so the user
            ' must enter a fresh code and the save goes through AddValidation.
            ShowEditDialog(DialogWindowMode.NewMode, True)
        End Sub

        ''' <summary>Редактировать выбранное Подразделение</summary>
        Public Overrides Sub Edit()
            ShowEditDialog(DialogWindowMode.EditMode)
        End Sub

        ''' <summary>Посмотреть выбранное Подразделение</summary>
        Public Overrides Sub View()
            ShowEditDialog(DialogWindowMode.ViewMode)
        End Sub

        Public Overrides Sub Delete()
            If CurrentViewPanel IsNot Nothing Then
                Dim dr As FADepartmentsRow
                dr = CurrentViewPanel.FocusedRow()
                If dr IsNot Nothing Then
                    Dim dp As FADepartmentsDataProvider = DataProvider
                    ' Runs before the confirmation; if it throws, the exception leaves this
                    ' method, no question is shown and nothing is deleted.
                    dp.ValidateDelete(dr.Code, False)
                    ' The default answer is No, so pressing Enter does not delete the record.
                    If MessageBox.Show(String.Format(CoreRes.ConfRecordDel, dr.Code), CommonConst.ProgramName(), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                        BOS.BeginTrans()
                        ' The row's TS value is passed with the code so the provider can check the
                        ' record against the stored version.
                        dp.Delete(dr.Code, dr.TS)
                        BOS.CommitTrans()
                        ' The panel is told which code changed after the commit, so the grid shows
                        ' the result of the delete.
                        CurrentViewPanel.Update(dr.Code, True)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds one dialog for all four actions; mode decides which fields are read-only, whether
        ''' values are prefilled and which validation handler performs the save.
        ''' </summary>
        Private Sub ShowEditDialog(mode As DialogWindowMode, Optional forCreateCopy As Boolean = False)
            Dim dr As FADepartmentsRow = Nothing
            Dim dw As New DialogWindow
            dw.Caption = AccRes.FAStructDepartment
            dw.Mode = mode
            dw.HelpId = HelpID

            Dim uiCode As TextEditExt = dw.AddStringControl("Code", CoreRes.Code, 3, True, False)
            ' The code is the record key, so it can be typed only when creating a new record or a
            ' copy.
            uiCode.IsReadOnly = ((mode = DialogWindowMode.EditMode) OrElse (mode = DialogWindowMode.ViewMode))
            AddHandler uiCode.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
            Dim uiCaption As TextEditExt = dw.AddStringControl("Caption", CoreRes.Name, 50, True, False)
            uiCaption.IsReadOnly = (mode = DialogWindowMode.ViewMode)
            dw.AddDropDownControl("EmplCode", AccRes.FAPersonInCharge, New EmployeesDataView(True, "", True), False, False, False, True, -1).IsReadOnly = (mode = DialogWindowMode.ViewMode)
            ' The account list includes partner-identified accounts only when the
            ' ShowPartIdentAccounts parameter is on.
            dw.AddDropDownControl("ExpAcc", AccRes.ExpAcc, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(BOS.Params().ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True), False, False, False, True, -1).IsReadOnly = (mode = DialogWindowMode.ViewMode)

            ' Edit, view and copy start from the focused row; a plain new record starts empty
            ' because dr stays Nothing.
            If (mode = DialogWindowMode.EditMode) OrElse (mode = DialogWindowMode.ViewMode) OrElse forCreateCopy Then
                If CurrentViewPanel IsNot Nothing Then
                    dr = CurrentViewPanel.FocusedRow()
                End If
                If dr IsNot Nothing Then
                    If Not forCreateCopy Then
                        dw.Value("Code") = dr.Code
                    End If
                    dw.Value("Caption") = dr.Caption
                    dw.Value("EmplCode") = dr.EmplCode
                    dw.Value("ExpAcc") = dr.ExpAcc
                End If
            End If
            ' View mode gets no validation handler, so closing a view dialog saves nothing.
            If mode = DialogWindowMode.NewMode Then
                AddHandler dw.WindowValidation, AddressOf AddValidation
            ElseIf mode = DialogWindowMode.EditMode Then
                If dr IsNot Nothing Then
                    ' The row's TS is kept in the dialog properties so EditValidation can pass it
                    ' to the provider.
                    dw.Properties.Add("TS", dr.TS)
                End If
                AddHandler dw.WindowValidation, AddressOf EditValidation
                ' Focus goes to the name because the code field is read-only in edit mode.
                dw.SetFocusOnActivation = uiCaption
            End If
            dw.ShowDialog()
        End Sub

        ''' <summary>
        ''' Saves a new record when the dialog is confirmed; any exception marks the dialog invalid
        ''' so it stays open.
        ''' </summary>
        Private Sub AddValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim dp As FADepartmentsDataProvider = DataProvider
                With dialog
                    Dim code As String = CStr(.Value("Code"))
                    Dim emplCode As String = CStr(.Value("EmplCode"))
                    ' A blank responsible-person code is saved as employee ID -1; a non-blank code
                    ' must resolve through the employee cache or the save is refused.
                    Dim emplID As Integer = -1
                    If Not String.IsNullOrWhiteSpace(emplCode) Then
                        Dim cacheRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(emplCode, True)
                        If cacheRow Is Nothing Then
                            ' The message shows the trimmed code, e.g. input "07 " is reported as
                            ' "07".
                            Throw New ASException(String.Format(AccRes.EmployeeNotExist, emplCode.Trim))
                        End If
                        emplID = cacheRow.EmployeeID
                    End If
                    ' The transaction starts only after the employee lookup, so a lookup failure
                    ' never opens one.
                    BOS.BeginTrans()
                    dp.Add(code, CStr(.Value("Caption")), emplID, CStr(.Value("ExpAcc")), False, "")
                    BOS.CommitTrans()
                    If CurrentViewPanel IsNot Nothing Then
                        CurrentViewPanel.Update(code, True)
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                ' After a failed add the cursor returns to Code, the field most often at fault,
                ' e.g. a duplicate code.
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
            End Try
        End Sub

        ''' <summary>
        ''' Same steps as AddValidation but calls Edit with the TS kept from the opened row; on
        ''' failure focus is left where it was.
        ''' </summary>
        Private Sub EditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim dp As FADepartmentsDataProvider = DataProvider
                With dialog
                    Dim code As String = CStr(.Value("Code"))
                    Dim emplCode As String = CStr(.Value("EmplCode"))
                    Dim emplID As Integer = -1
                    If Not String.IsNullOrWhiteSpace(emplCode) Then
                        Dim cacheRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(emplCode, True)
                        If cacheRow Is Nothing Then
                            Throw New ASException(String.Format(AccRes.EmployeeNotExist, emplCode.Trim))
                        End If
                        emplID = cacheRow.EmployeeID
                    End If
                    BOS.BeginTrans()
                    ' The code passed here is the unchanged read-only value from the opened row;
                    ' changing a code goes through EditOnlyCodeValidation instead.
                    dp.Edit(code, CStr(.Value("Caption")), emplID, CStr(.Value("ExpAcc")), CType(.Properties.Item("TS"), Byte()))
                    BOS.CommitTrans()
                    If CurrentViewPanel IsNot Nothing Then
                        CurrentViewPanel.Update(code, True)
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub


        Protected Overrides Sub InitContextFunctions()
            If CurrentViewPanel IsNot Nothing Then
                With CurrentViewPanel
                    ' The code-edit item is offered only when a row is focused and editing is
                    ' allowed.
                    If Not IsNothing(.FocusedRow()) Then
                        If AllowEdit Then
                            .AddContextFunction("ContextFunctions", "EditOnlyCode", CoreRes.EditCodeOfDirectories, AddressOf myFuncEditOnlyCode, "", "", True, True)
                        End If
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Opens a small dialog that shows the focused row's current code read-only and asks for a
        ''' new one.
        ''' </summary>
        Private Sub myFuncEditOnlyCode()
            If CurrentViewPanel IsNot Nothing Then
                Dim dr As FADepartmentsRow
                dr = CurrentViewPanel.FocusedRow()
                If dr IsNot Nothing Then
                    Dim dp As FADepartmentsDataProvider = DataProvider
                    ' Checked before the dialog opens; if it throws, no dialog is shown.
                    dp.ValidateDelete(dr.Code, True)
                    Dim dw As New DialogWindow
                    dw.Caption = CoreRes.EditCodeOfDirectories & " - " & AccRes.FAStructDepartment
                    ' The lookup uses the same flag as this view so the old code is resolved
                    ' against the same table.
                    dw.AddDropDownControl("OldCode", CoreRes.OldCode, New FADepartmentsListDataView(IsShortLifeItems), True, False, False, True, -1).IsReadOnly = True
                    Dim uiNewCode As TextEditExt = dw.AddStringControl("NewCode", CoreRes.NewCode, 3, True, False)
                    dw.Value("OldCode") = dr.Code
                    dw.SetFocusOnActivation = uiNewCode
                    ' TS is kept so EditOnlyCodeValidation can pass the record version to the
                    ' provider.
                    dw.Properties.Add("TS", dr.TS)
                    AddHandler dw.WindowValidation, AddressOf EditOnlyCodeValidation
                    dw.ShowDialog()
                End If
            End If
        End Sub

        Private Sub EditOnlyCodeValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim dp As FADepartmentsDataProvider = DataProvider
                With dialog
                    ' Both codes are trimmed before comparing, so "01 " entered for old code "01"
                    ' counts as unchanged and is rejected.
                    Dim newCode = CStr(.Value("NewCode")).Trim
                    Dim oldCode = CStr(.Value("OldCode")).Trim
                    If newCode = oldCode Then
                        Throw New ASException(CoreRes.NewCodeEqualToOldCode)
                    End If
                    BOS.BeginTrans()
                    ' The provider receives both the old and the new code plus TS.
                    dp.EditOnlyFADepartmentCode(oldCode, newCode, CType(.Properties.Item("TS"), Byte()))
                    BOS.CommitTrans()
                    If CurrentViewPanel IsNot Nothing Then
                        ' Reloads the panel instead of updating one row by code, since the row's
                        ' code has just changed.
                        CurrentViewPanel.Refresh(False)
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                ' After a failure the cursor returns to the new-code field for correction.
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
            End Try
        End Sub

        ''' <summary>
        ''' Exports each row as one FADepartment object; both expense accounts, ExpAccFA and
        ''' ExpAccQW, are sent whatever the view's flag.
        ''' </summary>
        Public Overrides Function PrepareToExport(row As FADepartmentsRow) As ExchangeBase()
            Dim e = New ExchangeBase() {Nothing}
            With e
                ' Code is trimmed for export while the name and employee code are passed as
                ' stored.
                e(0) = New FADepartment With {
                    .Code = row.Code.Trim,
                    .Name = row.Caption,
                    .EmployeeCode = row.EmplCode,
                    .ExpenseAccount = row.ExpAccFA,
                    .ExpenseQWAccount = row.ExpAccQW
                }
            End With
            Return e
        End Function
    End Class
End Namespace
