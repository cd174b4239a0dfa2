' Shows employees with their change-log columns in a grid, using a provider from the shared
' business-objects server (Main.BOS), and opens the employee window and related reports from it.
' The constructor builds the columns and sets flags that other members read later: mShowImages
' gates the image tooltip, mDialogSupported backs DialogSupported, and mDocExtensionDef enables
' the extension group edit. Actions on an existing record read the focused row of
' Main.CurrentViewPanel and return quietly when there is no panel or no row. Both group edits
' collect values in a DialogWindow, then store each chosen employee in its own transaction.
' Failures are gathered in an error report viewer, and every chosen row is refreshed afterward.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Converters
Imports QuataVik.Core.UI.DialogChangeDemandControls
Imports QuataVik.Core.UI.MetaDataModule
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows
Imports System.Windows.Input

Namespace Directories

    ''' <summary>
    ''' Grid view over EmployeesRow items served by BusinessObjectsServer. It also provides the
    ''' per-record commands and context functions for that grid.
    ''' </summary>
    Public Class EmployeesWithLogDataView
        Inherits DataView(Of EmployeesRow, BusinessObjectsServer)

        ''' <summary>
        ''' Copy of the constructor argument. When False, ToolTipContent returns Nothing before any
        ''' image lookup, and no image column is added.
        ''' </summary>
        Private mShowImages As Boolean
        ''' <summary>
        ''' Computed once in the constructor. It is True when the server reports at least one data
        ''' view definition for this view's group.
        ''' </summary>
        Private mDialogSupported As Boolean
        ''' <summary>
        ''' Loaded only if AllowEdit is True while the constructor runs, otherwise it stays Nothing.
        ''' While Nothing, the extension group edit is neither offered nor run.
        ''' </summary>
        Private mDocExtensionDef As DocumentExtensionDefinition
        ''' <summary>
        ''' Rebuilt each time EmployeeExtensionsGroupEdit opens its dialog. The dialog builder, the
        ''' validation handler and the per-employee apply step must all see this same list.
        ''' </summary>
        Private mExtensionDataItems As List(Of DataItem)

        ''' <summary>
        ''' Read once when the instance is created. A later change to the parameter does not affect
        ''' which access command gates the employee orders function.
        ''' </summary>
        Private bWgUseHRSystem As Boolean = Main.BOS.Params().WgUseHRSystem

        Public Sub New(Optional ShowImages As Boolean = True)
            ' DataViewGroup returns a constant, so it can be read here before DataProvider is
            ' assigned.
            mDialogSupported = Main.BOS.CS().GetDataViewDefinitionsCount(DataViewGroup) > 0
            ' Caption reads this provider's schema, so the provider must be set before the view is
            ' shown.
            DataProvider = Main.BOS.Data().GetEmployeesWithLogDataProvider()

            mShowImages = ShowImages

            ' Each column binds an EmployeesRow property through NameOf, so renaming a property
            ' breaks the build instead of silently emptying a column. Date columns use day-first
            ' format, and ChangeDate adds the time with a 24-hour hour.
            With Columns
                .Add(NameOf(EmployeesRow.EmployeeCode), BusinessObjects.Resources.Resources.TabelNum)
                .Add(NameOf(EmployeesRow.Caption), Core.Resources.FIO)
                .Add(NameOf(EmployeesRow.DepartmentCode), BusinessObjects.Resources.Resources.Department)
                .Add(NameOf(EmployeesRow.Department), Core.Resources.Name)
                .Add(NameOf(EmployeesRow.Position), Core.Resources.Position)
                .Add(NameOf(EmployeesRow.DatePositionStart), BusinessObjects.Resources.Resources.PositionStartDate).Format = "dd/MM/yyyy"
                .Add(NameOf(EmployeesRow.SocCardNum), BusinessObjects.Resources.Resources.IDNumber)
                .Add(NameOf(EmployeesRow.WgContractCaption), BusinessObjects.Resources.Resources.WagesContractType)
                .Add(NameOf(EmployeesRow.DateOn), BusinessObjects.Resources.Resources.EmplDateOn).Format = "dd/MM/yyyy"
                .Add(NameOf(EmployeesRow.DateOff), BusinessObjects.Resources.Resources.EmplDateOff).Format = "dd/MM/yyyy"
                .Add(NameOf(EmployeesRow.Birthday), Core.Resources.DateOfBirth).Format = "dd/MM/yyyy"
                .Add(NameOf(EmployeesRow.SexCaption), Core.Resources.Sex)
                .Add(NameOf(EmployeesRow.Phone), Core.Resources.Phone)
                .Add(NameOf(EmployeesRow.Passport), BusinessObjects.Resources.Resources.DocumentNum)
                .Add(NameOf(EmployeesRow.DepositAcc), BusinessObjects.Resources.Resources.EmplDepositAccount)
                .Add(NameOf(EmployeesRow.Profession), BusinessObjects.Resources.Resources.Profession)
                .Add(NameOf(EmployeesRow.Resident), BusinessObjects.Resources.Resources.EmplResident)
                .Add(NameOf(EmployeesRow.IncomeTax), BusinessObjects.Resources.Resources.EmplIncomeTax)
                .Add(NameOf(EmployeesRow.EmployeeSocial), BusinessObjects.Resources.Resources.EmployeeSocialTax)
                .Add(NameOf(EmployeesRow.EmployerSocial), BusinessObjects.Resources.Resources.EmployerSocialTax)
                .Add(NameOf(EmployeesRow.SalaryAcc), BusinessObjects.Resources.Resources.EmplSalaryFundAccount)
                .Add(NameOf(EmployeesRow.PartnerCode), Core.Resources.Partner)
                .Add(NameOf(EmployeesRow.PartnerName), Core.Resources.PartnerName)
                .Add(NameOf(EmployeesRow.UserName), Core.Resources.UserName)
                .Add(NameOf(EmployeesRow.ChangeDate), Core.Resources.LastChange).Format = "dd/MM/yy H:mm:ss"
                ' The image column exists only when images are enabled. Its ImageExists flag is
                ' shown through the BooleanToImageExists converter with the "Image" format.
                If ShowImages Then
                    With .Add(NameOf(EmployeesRow.ImageExists), Core.Resources.Image)
                        .Converter = New BooleanToImageExists
                        .Format = "Image"
                    End With
                End If
            End With

            ' AllowEdit is evaluated while the constructor runs. The definition is therefore
            ' loaded only if AllowOperation is already True at that moment, and a later change to
            ' AllowOperation does not load it.
            If AllowEdit Then mDocExtensionDef = Main.BOS.MetaDataInfo.GetDocumentExtensionDefinition("Employee")
        End Sub

        ''' <summary>
        ''' When the schema has no data view extension name, the fixed employees text is used;
        ''' otherwise the schema supplies its own caption.
        ''' </summary>
        Public Overrides Function Caption() As String
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return Core.Resources.Employees
            Else
                Return DataProvider.Schema.Caption
            End If
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Employees"
            End Get
        End Property

        ''' <summary>
        ''' The same value as Name. The constructor uses it to count dialog definitions.
        ''' </summary>
        Public Overrides ReadOnly Property DataViewGroup() As String
            Get
                Return "Employees"
            End Get
        End Property

        ''' <summary>
        ''' The sender must be a Controls.Image, or CType throws; its Tag is expected to hold the
        ''' row. The image is fetched from the server on first hover and cached on the row, so later
        ''' hovers reuse it. A row whose image stays Nothing is queried again on each hover.
        ''' </summary>
        Public Overrides Function ToolTipContent(sender As Object) As Controls.ToolTip
            Dim employee As EmployeesRow = TryCast(CType(sender, Controls.Image).Tag, EmployeesRow)
            If IsNothing(employee) OrElse Not mShowImages Then Return Nothing

            Dim EmployeeID As Integer = employee.EmployeeID

            If IsNothing(employee.Image) Then
                employee.Image = Main.BOS.CS().LoadEmployeeImage(EmployeeID)
            End If

            ' Both a Nothing image and a zero-length array fall through to the plain no-image
            ' text.
            If Not IsNothing(employee.Image) AndAlso employee.Image.Length > 0 Then
                Dim LayoutItem As New LayoutItemWithRequired With {
                    .LabelPosition = LayoutItemLabelPosition.Top,
                    .Label = employee.Caption
                }

                ' A read-only, inactive in-place editor fixed at 200 by 200, placed under a label
                ' holding the employee caption.
                Dim imgEmployeeImage As New ImageEdit With {.IsReadOnly = True, .ShowLoadDialogOnClickMode = ShowLoadDialogOnClickMode.Always, .EditMode = EditMode.InplaceInactive, .EditValue = employee.Image, .Width = 200, .Height = 200, .VerticalAlignment = VerticalAlignment.Stretch, .HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch}
                LayoutItem.Content = imgEmployeeImage

                Return New Controls.ToolTip With {.Content = LayoutItem}
            Else
                Return New Controls.ToolTip With {.Content = Core.Resources.NoImage}
            End If
        End Function

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Salary_Lists_Employees"
            End Get
        End Property

        ''' <summary>
        ''' Delete, Add, Edit, CreateCopy and Export all follow AllowOperation, while View and
        ''' DocumentHistory are always allowed.
        ''' </summary>
        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowExport() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' The default ascending sort by EmployeeCode is applied only when the panel has no sort
        ''' yet, so a sort the user already chose is kept.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                If Not .IsSorted() Then
                    .ColumnSortOrder(NameOf(EmployeesRow.EmployeeCode)) = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' Opens the employee window on a new, empty Employee. The current panel's id is passed
        ''' only when a panel exists.
        ''' </summary>
        Public Overrides Sub Add()
            Dim EmployeeDoc As EmployeeDocumentWindow = New EmployeeDocumentWindow With {.Doc = New Employee(Main.BOS)}

            If Not IsNothing(Main.CurrentViewPanel) Then
                EmployeeDoc.dvpID = Main.CurrentViewPanel.Id
            End If

            EmployeeDoc.Show(False)
        End Sub

        ''' <summary>
        ''' Loads the focused employee by id and opens the window with False. View below differs
        ''' only in passing True to Show.
        ''' </summary>
        Public Overrides Sub Edit()
            If IsNothing(Main.CurrentViewPanel) Then Return
            Dim focusedRow As EmployeesRow = CType(Main.CurrentViewPanel.FocusedRow(), EmployeesRow)
            If IsNothing(focusedRow) Then Return
            Dim EmployeeID As Integer = focusedRow.EmployeeID

            Dim EmployeeDoc As EmployeeDocumentWindow = New EmployeeDocumentWindow With {.Doc = New Employee(Main.BOS, EmployeeID), .dvpID = Main.CurrentViewPanel.Id}
            EmployeeDoc.Show(False)
        End Sub

        Public Overrides Sub View()
            If IsNothing(Main.CurrentViewPanel) Then Return
            Dim focusedRow As EmployeesRow = CType(Main.CurrentViewPanel.FocusedRow(), EmployeesRow)
            If IsNothing(focusedRow) Then Return
            Dim EmployeeID As Integer = focusedRow.EmployeeID

            Dim EmployeeDoc As EmployeeDocumentWindow = New EmployeeDocumentWindow With {.Doc = New Employee(Main.BOS, EmployeeID), .dvpID = Main.CurrentViewPanel.Id}
            EmployeeDoc.Show(True)
        End Sub

        ''' <summary>
        ''' The window receives a clone of the loaded employee, not the loaded instance itself.
        ''' </summary>
        Public Overrides Sub CreateCopy()
            If IsNothing(Main.CurrentViewPanel) Then Return
            Dim focusedRow As EmployeesRow = CType(Main.CurrentViewPanel.FocusedRow(), EmployeesRow)
            If IsNothing(focusedRow) Then Return
            Dim EmployeeID As Integer = focusedRow.EmployeeID

            Dim EmployeeDoc As EmployeeDocumentWindow = New EmployeeDocumentWindow
            Dim Employee As Employee = New Employee(Main.BOS, EmployeeID)
            EmployeeDoc.Doc = Employee.Clone
            EmployeeDoc.dvpID = Main.CurrentViewPanel.Id
            EmployeeDoc.Show(False)
        End Sub

        ''' <summary>
        ''' ValidateDelete runs before any prompt; if it throws, no question is asked and nothing is
        ''' deleted. When it sets the flag, a warning line about existing records for this employee
        ''' is placed above the standard confirmation text. The prompt defaults to No, and only Yes
        ''' deletes the employee and refreshes its row in the panel.
        ''' </summary>
        Public Overrides Sub Delete()
            If IsNothing(Main.CurrentViewPanel) Then Return
            Dim EmplRow As EmployeesRow = CType(Main.CurrentViewPanel.FocusedRow(), EmployeesRow)
            If IsNothing(EmplRow) Then Return

            Dim IsContainWorder As Boolean = False
            Dim Employee As Employee = New Employee(Main.BOS, EmplRow.EmployeeID)
            Employee.ValidateDelete(IsContainWorder)

            Dim Msg As String = String.Format(Core.Resources.ConfRecordDel, Employee.EmployeeCode)
            If IsContainWorder Then Msg = String.Format(BusinessObjects.Resources.Resources.ExistWorderbyEmpl, Employee.EmployeeCode) & vbNewLine & Msg
            If QuataVik.Core.UI.MessageBox.Show(Msg, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Employee.Delete(False)
                Main.CurrentViewPanel.Update(Employee.EmployeeID, True)
            End If
        End Sub

        Public Overrides Sub DocumentHistory()
            If IsNothing(Main.CurrentViewPanel) Then Return
            Dim focusedRow As EmployeesRow = CType(Main.CurrentViewPanel.FocusedRow(), EmployeesRow)
            If IsNothing(focusedRow) Then Return

            ' The report is opened for the focused employee's id.
            Dim Report As Reports.DirectoriesLogDataView = New Reports.DirectoriesLogDataView(4, focusedRow.EmployeeID)
            Report.Show(False, True)
        End Sub

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return mDialogSupported
            End Get
        End Property

        ''' <summary>
        ''' In refresh mode no dialog is shown and False is returned. Otherwise the result comes
        ''' from the parameters dialog.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            If IsRefreshMode Then
                Return False
            Else
                Dim Dialog As EmployeesDialog = New EmployeesDialog(Me)
                Return Dialog.ShowDialog(UseParamValues, IsRefreshMode)
            End If
        End Function

        ''' <summary>
        ''' Parameters window with no controls of its own. Prepare only copies the caption, name and
        ''' help id from the owning view.
        ''' </summary>
        Private Class EmployeesDialog
            Inherits DataViewParametersDialogWindow

            Private mDataView As EmployeesWithLogDataView

            Public Sub New(dataView As EmployeesWithLogDataView)
                MyBase.New(dataView, Nothing)
                mDataView = dataView
            End Sub

            Public Overrides Sub Prepare(UseParamValues As Boolean, IsRefreshMode As Boolean)
                Caption = Core.Resources.Employees
                Name = mDataView.Name
                HelpId = mDataView.HelpID
            End Sub
        End Class

        ''' <summary>
        ''' Nothing is added without a panel or a focused row. The employee orders entry is
        ''' registered under the same id and handler in both branches; only the access command
        ''' checked depends on whether the HR system is used.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If IsNothing(Main.CurrentViewPanel) Then Return

            With Main.CurrentViewPanel
                If IsNothing(.FocusedRow()) Then Return

                If Main.BOS.Params.AllowEditCodeOfDirectories(Main.BOS.UserId) Then
                    .AddContextFunction("ContextFunctions", "EditOnlyEmplCode", Core.Resources.EditCodeOfDirectories, AddressOf myFuncEditOnlyEmplCode, "", "", True, True)
                End If

                If bWgUseHRSystem Then
                    If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_AffirmWages, True) Then
                        .AddContextFunction("ContextFunctions", "EmployeeOrders", BusinessObjects.Resources.Resources.EmplFessHolds, AddressOf myFuncEmployeeOrders, "", "", False, True)
                    End If
                Else
                    If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_OperAffirmWages, True) Then
                        .AddContextFunction("ContextFunctions", "EmployeeOrders", BusinessObjects.Resources.Resources.EmplFessHolds, AddressOf myFuncEmployeeOrders, "", "", False, True)
                    End If
                End If

                ' The group edit entries need edit permission and a selection. The extension group
                ' edit also needs a loaded extension definition.
                If AllowOperation Then
                    If .GetSelectedAny() Then
                        .AddContextSeparator(NameOf(EditSelected))
                        .AddContextFunction("ContextFunctions", NameOf(EditSelected), Core.Resources.EditSelected, AddressOf EditSelected, "groupEdit_16.png", "", True, True)
                        If mDocExtensionDef IsNot Nothing Then .AddContextFunction("EmployeesGroupEdit", NameOf(EmployeeExtensionsGroupEdit), Core.Resources.DocExtensionsGroupEdit, AddressOf EmployeeExtensionsGroupEdit, "groupEdit_16.png", "", True, True)
                    End If
                End If

                If Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
                    .AddContextFunction("ContextFunctions", "Documents", Core.Resources.Documents, AddressOf myFuncShowEmployeeDocuments, "journal_16.png", "", False, True)
                End If

            End With

        End Sub

        ''' <summary>
        ''' Opens the documents journal filtered to the focused employee's code. Its AllowOperation
        ''' comes from the same access command that gated this menu entry.
        ''' </summary>
        Private Sub myFuncShowEmployeeDocuments()
            If IsNothing(Main.CurrentViewPanel) Then Return
            Dim focusedRow As EmployeesRow = CType(Main.CurrentViewPanel.FocusedRow(), EmployeesRow)
            If IsNothing(focusedRow) Then Return

            Dim DataView As Reports.DocumentsJournalDataView = New Reports.DocumentsJournalDataView("ALLDOCUMENT", "", CommonConst.TaxInvoiceTypes.ReturnBase, False) With {.AllowOperation = Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, False)}
            DataView.EmplCode = focusedRow.EmployeeCode
            DataView.Show(True, False)
        End Sub

        ''' <summary>
        ''' The dialog only collects the old code, shown read-only, and the new code. The rename
        ''' itself runs in EditOnlyEmplCodeValidation when the user confirms.
        ''' </summary>
        Private Sub myFuncEditOnlyEmplCode()
            If IsNothing(Main.CurrentViewPanel) Then Return
            Dim focusedRow As EmployeesRow = CType(Main.CurrentViewPanel.FocusedRow(), EmployeesRow)
            If IsNothing(focusedRow) Then Return

            Dim Dialog As New DialogWindow(Nothing) With {.Caption = Core.Resources.EditCodeOfDirectories & " - " & Core.Resources.Employee}
            Dim CmbOldCode As DropDownControl = Dialog.AddDropDownControl("OldEmplCode", Core.Resources.OldCode, New EmployeesDataView(True, "", True), True, False, False, True, -1)
            With CmbOldCode : .IsReadOnly = True : End With
            Dim edtNewEmplCode As TextEditExt = Dialog.AddStringControl("NewEmplCode", Core.Resources.NewCode, 12, True, False)

            Dialog.Value("OldEmplCode") = focusedRow.EmployeeCode
            Dialog.SetFocusOnActivation = edtNewEmplCode

            AddHandler Dialog.WindowValidation, AddressOf EditOnlyEmplCodeValidation
            Dialog.ShowDialog()
        End Sub

        ''' <summary>
        ''' The rename runs inside validation, so any failure keeps the dialog open with focus on
        ''' the new code field. Both codes are trimmed before they are compared; for example, old
        ''' "E01 " and new " E01" count as equal and are rejected. A Nothing new value throws on
        ''' Trim, and it is handled by the same catch.
        ''' </summary>
        Private Sub EditOnlyEmplCodeValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim Code As String = CType(dialog.Value("NewEmplCode"), String).Trim
                Dim EmplDoc As Employee = New Employee(Main.BOS, CType(dialog.Value("OldEmplCode"), String))
                If Code = EmplDoc.EmployeeCode.Trim Then Throw New ASException(Core.Resources.NewCodeEqualToOldCode)
                Main.BOS.BeginTrans()
                EmplDoc.EditOnlyEmplCode(Code)
                Main.BOS.CommitTrans()
                ' After the commit, only the renamed employee's row is refreshed, looked up by its
                ' id.
                If Not IsNothing(Main.CurrentViewPanel) Then
                    Main.CurrentViewPanel.Update(EmplDoc.EmployeeID, True)
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewEmplCode")
            End Try
        End Sub

        ''' <summary>
        ''' Opens the orders report for the focused employee. Operations in that report need both
        ''' the wage-affirmation command and the employees command.
        ''' </summary>
        Private Sub myFuncEmployeeOrders()
            If IsNothing(Main.CurrentViewPanel) Then Return
            Dim focusedRow As EmployeesRow = CType(Main.CurrentViewPanel.FocusedRow(), EmployeesRow)
            If IsNothing(focusedRow) Then Return

            Dim RepDataView As EmployeeOrdersDataView = New EmployeeOrdersDataView("ONEEMPLOYEE", focusedRow.EmployeeID, "", "", #1/1/2001#) With {.AllowOperation = (Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_OperAffirmWages, False) AndAlso Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.Employees, False))}

            RepDataView.Show(False, True)
        End Sub

        ''' <summary>
        ''' The selected rows are captured before the dialog opens. The validation lambda ignores
        ''' its own arguments and checks the captured dialog against the control names.
        ''' </summary>
        Protected Sub EditSelected()
            Dim employesList As List(Of EmployeesRow) = Main.CurrentViewPanel.GetSelectedRows(Of EmployeesRow)
            Dim errorRepViewer As EnumerateErrorsReportViewer = New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "GroupEditEmployees")

            Dim dialog As DialogWindow = New DialogWindow(Nothing) With {
                        .Caption = Core.Resources.EditSelected,
                        .Name = "EditSelectedEmployees"}

            Dim controlsNames As List(Of String) = AddControlsInEditSelectedDialog(dialog)
            AddHandler dialog.WindowValidation, Sub(d, a) GroupEditDialogValidation(dialog, controlsNames)

            ' Each employee is reloaded by id and stored on its own, so one failure does not stop
            ' the others. Errors are shown once at the end, and then every selected row is
            ' refreshed, including rows that failed.
            If dialog.ShowDialog Then
                Mouse.OverrideCursor = Cursors.Wait

                For Each employeRow In employesList
                    EditOneEmployee(dialog, New Employee(Main.BOS, employeRow.EmployeeID), errorRepViewer)
                Next

                Mouse.OverrideCursor = Nothing

                If errorRepViewer.HasErrors Then errorRepViewer.Show(False, True)

                For Each MovementRow In employesList
                    Main.CurrentViewPanel.Update(MovementRow.EmployeeID, True)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns the control names in the order they were added.
        ''' ApplyValuesFromEditSelectedDialog reads the same keys, so a name changed here must also
        ''' change there.
        ''' </summary>
        Private Function AddControlsInEditSelectedDialog(dialog As DialogWindow) As List(Of String)
            Dim names As List(Of String) = New List(Of String)
            names.AddRange(New String() {"EmployeeSocial", "EmployerSocial"})

            AddChangeDemandBooleanControl(dialog, names(0), BusinessObjects.Resources.Resources.EmployeeSocialTax, False, Nothing)
            AddChangeDemandBooleanControl(dialog, names(1), BusinessObjects.Resources.Resources.EmployerSocialTax, False, Nothing)
            Return names
        End Function

        ''' <summary>
        ''' On failure the transaction is rolled back only if one is still active, and the error is
        ''' recorded for the summary viewer. The store is marked as a group edit and carries the
        ''' edit-selected log comment.
        ''' </summary>
        Private Sub EditOneEmployee(dialog As DialogWindow, employee As Employee, errorRepViewer As EnumerateErrorsReportViewer)
            Try
                ApplyValuesFromEditSelectedDialog(dialog, employee)

                Main.BOS.BeginTrans()
                employee.Store(New StoreRequest() With {.IsGroupEdited = True, .DocLogComment = Core.Resources.EditSelected})
                Main.BOS.CommitTrans()
            Catch ex As Exception
                If Main.BOS.ActiveTrans Then Main.BOS.RollBackTrans()
                errorRepViewer.AddError(ex, Nothing, True)
            End Try
        End Sub

        ''' <summary>
        ''' A field is assigned only when its change demand is ticked, and all other fields keep
        ''' their loaded values. For example, ticking only EmployeeSocial and setting it to True
        ''' leaves EmployerSocial unchanged.
        ''' </summary>
        Private Sub ApplyValuesFromEditSelectedDialog(dialog As DialogWindow, epmloyee As Employee)
            With epmloyee

                If IsFieldChanged(dialog, "EmployeeSocial") Then .EmployeeSocial = CType(dialog.Value("EmployeeSocial"), Boolean)
                If IsFieldChanged(dialog, "EmployerSocial") Then .EmployerSocial = CType(dialog.Value("EmployerSocial"), Boolean)

            End With
        End Sub

        ''' <summary>
        ''' Unlike EditSelected, this falls back to the single focused row when nothing is selected.
        ''' The dialog controls are built from the extension definition, and the same pass fills
        ''' mExtensionDataItems.
        ''' </summary>
        Private Sub EmployeeExtensionsGroupEdit()
            If mDocExtensionDef Is Nothing Then Return
            Dim employesList As List(Of EmployeesRow) = New List(Of EmployeesRow)
            Dim errorRepViewer As EnumerateErrorsReportViewer = New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "EmployeeExtensionsGroupEdit")
            Dim dialog As DialogWindow = New DialogWindow(Nothing)
            AddHandler dialog.WindowValidation, AddressOf GroupEditExtDialogValidation

            With Main.CurrentViewPanel
                If .GetSelectedAny Then employesList = .GetSelectedRows(Of EmployeesRow)() Else employesList.Add(CType(.FocusedRow, EmployeesRow))
            End With

            dialog.Caption = Core.Resources.EditSelected
            dialog.Name = "EmployeeExtensionsGroupEdit"
            mExtensionDataItems = New List(Of DataItem)
            ConstructExtensionUIDialog(mDocExtensionDef, mExtensionDataItems, dialog, Core.Resources.Employees)

            If dialog.ShowDialog Then
                Mouse.OverrideCursor = Cursors.Wait
                For Each employeRow In employesList
                    EditOneEmployeeExt(New Employee(Main.BOS, employeRow.EmployeeID), dialog, errorRepViewer)
                Next
                Mouse.OverrideCursor = Nothing
                If errorRepViewer.HasErrors Then errorRepViewer.Show(False, True)
                For Each MovementRow In employesList
                    Main.CurrentViewPanel.Update(MovementRow.EmployeeID, True)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Delegates to the shared check, using the items built for the currently open dialog.
        ''' </summary>
        Private Sub GroupEditExtDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            CheckGroupEditExtDialogValidation(mExtensionDataItems, dialog, args)
        End Sub

        ''' <summary>
        ''' Follows the same pattern as EditOneEmployee, but the store request carries no group-edit
        ''' flag and only the exception message is recorded.
        ''' </summary>
        Private Sub EditOneEmployeeExt(employeeDoc As Employee, dialog As DialogWindow, errorRepViewer As EnumerateErrorsReportViewer)
            Try
                ApplyExtensionValuesFromDialog(employeeDoc, mExtensionDataItems, dialog)

                Main.BOS.BeginTrans()
                employeeDoc.Store(New StoreRequest() With {.DocLogComment = Core.Resources.DocExtensionsGroupEdit})
                Main.BOS.CommitTrans()
            Catch ex As Exception
                If Main.BOS.ActiveTrans Then Main.BOS.RollBackTrans()
                errorRepViewer.AddError(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Each exported row causes a full load of its Employee from the server, and that object
        ''' builds the exchange data.
        ''' </summary>
        Public Overrides Function PrepareToExport(row As EmployeesRow) As ExchangeBase()

            Dim employeeServer = New Employee(Main.BOS, row.EmployeeID)

            Return employeeServer.PrepareToExport()

        End Function
    End Class
End Namespace
