' Shows a grid of per-employee fee/hold orders, with code, name, amount and fixed flag, in one of
' three modes chosen by a directory-type string: one employee, all employees at a date, or an
' extended filtered list. The constructor picks the parameters, the columns and a data provider
' for the chosen mode. ApplyParametersToDataProvider copies parameter values into that provider,
' and in extended mode the nested WOrdersListShowDialog fills those parameters from a filter form.
' Add, Edit and View all go through ShowEditDialog, whose new-mode and edit-mode validation
' handlers write through the provider between BeginTrans and CommitTrans and then refresh the
' grid. Single and group deletion both funnel through DeleteOneRow, and the HR-system flag turns
' off add, edit and delete.
Imports DevExpress.Data
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.WPFClient.Base.DialogWindows
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.WPFClient.OperationsInner
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Base.Documents
Imports QuataVik.Core.DataAccess.Parameters
Imports System.ComponentModel.DataAnnotations
Imports QuataVik.Accountant.BusinessObjects.DataTransfer

Namespace Directories
    ''' <summary>
    ''' Every mode branch compares mDirectoryType with the exact literals ONEEMPLOYEE, ALLEMPLOYEES
    ''' and ALLEMPLOYEESEXTENDED. Any other string gets no parameters, an empty caption, the
    ''' EmplCode and EmplName columns, and the non-extended sort and visibility rules.
    ''' </summary>
    Public Class EmployeeOrdersDataView
        Inherits DataView(Of EmployeeOrdersRow, BusinessObjectsServer)

        'Тип справочника (ONEEMPLOYEE - для определенного сотрудника, ALLEMPLOYEES - для всех сотрудников)
        Dim mDirectoryType As String
        'ID текущего сотрудника
        Dim MyEmplID As Integer
        'Код текущей фин.ответственности
        Dim MyFHCode As String
        'Код текущего подразделения
        Dim MyDepCode As String

        ' Код выбранного сотрудника
        Dim MyEmplCode As String = ""
        ' Название выбранного сотрудника
        Dim MyEmplName As String = ""

        ''' <summary>
        ''' Fixed-flag checkbox of the most recently built edit dialog. It is kept as a field so
        ''' DC_FeeHold_EditValueChanged can reach it, and ShowEditDialog replaces it each time it
        ''' runs.
        ''' </summary>
        Dim CCE_IsDefault As CheckEditExt

        ''' <summary>
        ''' The field initializer runs once per instance, so the HR setting is captured when the
        ''' view is created. It then drives the Allow properties, the OrderDate column, group delete
        ''' and the fixed-flag lock.
        ''' </summary>
        Dim bWgUseHRSystem As Boolean = Main.BOS.Params.WgUseHRSystem

        ''' <summary>
        ''' The optional arguments go unchanged to GetEmployeeOrdersDataProvider, so EmplID stays -1
        ''' and FeeHoldCode and DepCode stay empty when the caller omits them. ONEEMPLOYEE callers
        ''' must pass an EmplID that the employee cache can resolve.
        ''' </summary>
        Public Sub New(DirectoryType As String, Optional ByVal EmplID As Integer = -1, Optional ByVal FeeHoldCode As String = "", Optional ByVal DepCode As String = "", Optional OrderDate As Date = #1/1/2001#)
            mDirectoryType = DirectoryType
            MyEmplID = EmplID
            MyFHCode = FeeHoldCode
            MyDepCode = DepCode

            If mDirectoryType = "ONEEMPLOYEE" Then
                ' Получение наименования сотрудника
                Dim eCacheRow = Main.BOS.Cache.Employees.GetEmployeeByID(MyEmplID, True)
                ' An unknown ID aborts construction with ASException, so a ONEEMPLOYEE view always
                ' has the code and name that its caption, dialog title and export need.
                If eCacheRow Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.EmployeeIDNotExist, MyEmplID))
                MyEmplCode = eCacheRow.EmployeeCode
                MyEmplName = eCacheRow.Caption
            End If

            'Параметры
            If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                ' Extended mode registers the five filter parameters behind the public properties
                ' at the end of the class. The list type starts at "1", and the date starts empty
                ' with a day/month/year format.
                AddParameter("EmplListType", BusinessObjects.Resources.Resources.WgEmplListType, "1", "", True, Nothing)
                AddParameter("EmplListDate", Core.Resources.DateWord, Nothing, "dd/MM/yyyy", True, Nothing)
                AddParameter("Department", BusinessObjects.Resources.Resources.Department, "", "", True, Nothing)
                AddParameter("EmployeeCode", Core.Resources.Employee, "", "", True, Nothing)
                AddParameter("FeeHoldCode", BusinessObjects.Resources.Resources.FeeHold, "", "", True, Nothing)
            End If

            If mDirectoryType = "ALLEMPLOYEES" Then
                ' ALLEMPLOYEES registers only the date, seeded from the constructor's OrderDate,
                ' so EmplListDate is the only property backed by a parameter in this mode.
                AddParameter("EmplListDate", Core.Resources.DateWord, OrderDate, "", True, Nothing)
            End If

            ' In the two list modes, ApplyParametersToDataProvider later overwrites the provider's
            ' filter fields from the parameters; ONEEMPLOYEE keeps these constructor values.
            DataProvider = Main.BOS.Data.GetEmployeeOrdersDataProvider(mDirectoryType, MyEmplID, MyFHCode, MyDepCode, OrderDate)

            ' For example, ONEEMPLOYEE with the HR system on gives OrderDate, FeeHoldCode,
            ' FeeHoldName, Summa and IsDefault. ALLEMPLOYEES gives EmplCode, EmplName and Summa,
            ' with FeeHoldCode, FeeHoldName and IsDefault added but hidden.
            With Columns
                If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then .Add("Department", BusinessObjects.Resources.Resources.Department)
                If mDirectoryType = "ONEEMPLOYEE" AndAlso bWgUseHRSystem = True Then .Add("OrderDate", Core.Resources.DateWord)
                If mDirectoryType <> "ONEEMPLOYEE" Then
                    .Add("EmplCode", BusinessObjects.Resources.Resources.TabelNum)
                    .Add("EmplName", Core.Resources.Name)
                End If
                If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then .Add("Position", Core.Resources.Position)
                .Add("FeeHoldCode", BusinessObjects.Resources.Resources.FeeHold).Visible = (mDirectoryType <> "ALLEMPLOYEES")
                .Add("FeeHoldName", Core.Resources.Name).Visible = (mDirectoryType <> "ALLEMPLOYEES")
                .Add("Summa", Core.Resources.Summa)
                .Add("IsDefault", Core.Resources.Fixed).Visible = (mDirectoryType <> "ALLEMPLOYEES")
            End With
        End Sub

        ''' <summary>
        ''' ONEEMPLOYEE puts the "code - name" pair resolved in the constructor into the resource
        ''' template. An unrecognized mode returns an empty string.
        ''' </summary>
        Public Overrides Function Caption() As String
            Select Case mDirectoryType
                Case "ONEEMPLOYEE"
                    Return String.Format(BusinessObjects.Resources.Resources.EmployeeFeeHold, MyEmplCode & " - " & MyEmplName)
                Case "ALLEMPLOYEES"
                    Return BusinessObjects.Resources.Resources.EmplFessHolds
                Case "ALLEMPLOYEESEXTENDED"
                    Return BusinessObjects.Resources.Resources.WOrdersList
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Extended mode reports its own name, and the filter dialog copies this name as well.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then Return "WOrdersList"
                Return "EmployeeOrders"
            End Get
        End Property

        ''' <summary>
        ''' Only the extended-mode filter form is built here. Its result is True only after the user
        ''' confirms, and by then the view's parameters already hold the new values.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim dlg As New WOrdersListShowDialog(Me)
            Return dlg.MyShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Add, edit and delete share one rule: the base permission must hold and the HR system
        ''' must be off. View is always allowed, and export needs only the base permission.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd As Boolean
            Get
                Return AllowOperation AndAlso bWgUseHRSystem = False
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return AllowOperation AndAlso bWgUseHRSystem = False
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return AllowOperation AndAlso bWgUseHRSystem = False
            End Get
        End Property


        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Default ordering is applied only while the user has not sorted, so the user's own
        ''' ordering survives later loads. Extended mode sets keys for department, employee and
        ''' fee/hold; ALLEMPLOYEES sets employee then fee/hold; ONEEMPLOYEE sets fee/hold then
        ''' OrderDate.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                        .ColumnSortOrder("Department") = DevExpress.Data.ColumnSortOrder.Ascending
                        .ColumnSortOrder("EmplCode") = DevExpress.Data.ColumnSortOrder.Ascending
                        .ColumnSortOrder("FeeHoldCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    Else
                        ' This mirrors the constructor's visibility rule on the panel, hiding the
                        ' three fee/hold columns only for ALLEMPLOYEES.
                        .ColumnVisible("FeeHoldCode") = (Not mDirectoryType = "ALLEMPLOYEES")
                        .ColumnVisible("FeeHoldName") = (Not mDirectoryType = "ALLEMPLOYEES")
                        .ColumnVisible("IsDefault") = (Not mDirectoryType = "ALLEMPLOYEES")
                        If mDirectoryType = "ALLEMPLOYEES" Then .ColumnSortOrder("EmplCode") = DevExpress.Data.ColumnSortOrder.Ascending
                        .ColumnSortOrder("FeeHoldCode") = DevExpress.Data.ColumnSortOrder.Ascending
                        If mDirectoryType = "ONEEMPLOYEE" Then
                            .ColumnSortOrder("OrderDate") = DevExpress.Data.ColumnSortOrder.Ascending
                        End If
                    End If
                End If
            End With
        End Sub

        Public Overrides Sub Add()
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub

        Public Overrides Sub Edit()
            ShowEditDialog(DialogWindowMode.EditMode)
        End Sub

        Public Overrides Sub View()
            ShowEditDialog(DialogWindowMode.ViewMode)
        End Sub

        ''' <summary>
        ''' Acts on the focused row only. The confirmation names the employee code and the fee/hold
        ''' in extended mode, or the fee/hold alone otherwise, and defaults to No.
        ''' </summary>
        Public Overrides Sub Delete()
            If CurrentViewPanel Is Nothing Then Exit Sub
            Dim row As EmployeeOrdersRow = CurrentViewPanel.FocusedRow
            If row Is Nothing Then Exit Sub
            Dim provider As EmployeeOrdersDataProvider = DataProvider
            If QuataVik.Core.UI.MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, If(mDirectoryType = "ALLEMPLOYEESEXTENDED", row.EmplCode & " - ", "") & row.FeeHoldCode), Common.CommonConst.ProgramName,
                   MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                DeleteOneRow(row)
            End If
        End Sub

        ''' <summary>
        ''' Builds a modal dialog whose field keys (EmplCode, FeeHold, OrderSumm, IsDefault) are
        ''' read back by AddValidation and EditValidation. Values are preloaded from the focused row
        ''' in edit mode, in view mode, or when forCreateCopy is set.
        ''' </summary>
        Private Sub ShowEditDialog(mode As DialogWindowMode, Optional forCreateCopy As Boolean = False)
            Dim currentRow As EmployeeOrdersRow = Nothing
            Dim dialog = New DialogWindow(Nothing)
            ' ONEEMPLOYEE titles the dialog with the employee; the list modes use the generic
            ' fee/hold title.
            dialog.Caption = If(mDirectoryType = "ONEEMPLOYEE", String.Format(BusinessObjects.Resources.Resources.EmployeeFeeHold, MyEmplCode & " - " & MyEmplName), BusinessObjects.Resources.Resources.EmplFeeHold)
            dialog.Mode = mode

            If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                ' Employee and fee/hold together key an order, so both pickers accept input only
                ' in new mode and stay fixed while editing an existing row.
                Dim DC_EmplCode = dialog.AddDropDownControl("EmplCode", Core.Resources.Employee, New EmployeesDataView(True, "", True), True, False, False, True, -1)
                DC_EmplCode.IsReadOnly = Not (mode = DialogWindowMode.NewMode)
            End If

            Dim DC_FeeHold = dialog.AddDropDownControl("FeeHold", BusinessObjects.Resources.Resources.FeeHold, New WFeesHoldsDataView("3", False, False), True, False, False, True, -1)
            DC_FeeHold.IsReadOnly = Not (mode = DialogWindowMode.NewMode)
            Dim CE_OrderSumm = dialog.AddNumericControl("OrderSumm", Core.Resources.Summa, 16, 2, True, False, True, False)
            ' The amount and the fixed flag stay editable in new and edit modes; only view mode
            ' locks them.
            CE_OrderSumm.IsReadOnly = (mode = DialogWindowMode.ViewMode)
            CCE_IsDefault = dialog.AddBooleanControl("IsDefault", Core.Resources.Fixed, False)
            CCE_IsDefault.IsReadOnly = (mode = DialogWindowMode.ViewMode)

            If Equals(mode, DialogWindowMode.EditMode) OrElse Equals(mode, DialogWindowMode.ViewMode) OrElse forCreateCopy Then
                ' Для режимов редактирования, просмотра, создания копии - рассчет начальных значений
                If CurrentViewPanel IsNot Nothing Then
                    ' If no row is focused, the fields keep their defaults and the fixed-flag lock
                    ' below is not applied.
                    currentRow = CurrentViewPanel.FocusedRow
                End If
                If currentRow IsNot Nothing Then
                    If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                        dialog("EmplCode") = currentRow.EmplCode
                    End If
                    dialog("FeeHold") = currentRow.FeeHoldCode
                    dialog("OrderSumm") = currentRow.Summa
                    dialog("IsDefault") = currentRow.IsDefault
                    Dim FH_Row = Main.BOS.CS.GetFeeHoldProperties(currentRow.FeeHoldCode, False)
                    ' The fixed flag is locked for system fee/holds and whenever the HR
                    ' system is in use. A code that is not found returns a blank Code and leaves
                    ' the flag editable.
                    CCE_IsDefault.IsReadOnly = ((Not String.IsNullOrWhiteSpace(FH_Row.Code)) AndAlso FH_Row.FeeHoldType = CStr(CommonConst.FeeHoldType.sSystemFeesHolds)) OrElse bWgUseHRSystem
                End If
            End If

            ' Handlers are attached per mode. New mode saves through AddValidation and presets the
            ' fixed flag when a fee/hold is picked. Edit mode stores the row's TS for
            ' EditValidation and focuses the amount. View mode attaches no save handler.
            If Equals(mode, DialogWindowMode.NewMode) Then
                AddHandler dialog.WindowValidation, AddressOf AddValidation
                AddHandler DC_FeeHold.EditValueChanged, AddressOf DC_FeeHold_EditValueChanged
            ElseIf Equals(mode, DialogWindowMode.EditMode) Then
                If currentRow IsNot Nothing Then dialog.Properties.Add("TS", currentRow.TS)
                AddHandler dialog.WindowValidation, AddressOf EditValidation
                dialog.SetFocusOnActivation = CE_OrderSumm
            End If
            dialog.ShowDialog()
        End Sub

        ''' <summary>
        ''' Runs when the new-order dialog is confirmed. Any exception is reported and marks the
        ''' dialog invalid with focus on the fee/hold picker, so the window stays open for a
        ''' correction.
        ''' </summary>
        Private Sub AddValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim provider As EmployeeOrdersDataProvider = DataProvider
                With dialog
                    Dim FeeHoldCode As String = DirectCast(.Value("FeeHold"), String)
                    Dim EmplCode As String = ""
                    Dim EmplID As Integer = -1
                    ' In extended mode the employee comes from the picked code, and an unknown
                    ' code leaves EmplID at -1. The other modes use the employee given to the
                    ' constructor.
                    If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                        EmplCode = DirectCast(.Value("EmplCode"), String)
                        Dim eCR = Main.BOS.Cache.Employees.GetEmployeeByCode(EmplCode, True)
                        If eCR IsNot Nothing Then EmplID = eCR.EmployeeID
                    Else
                        EmplID = MyEmplID
                    End If
                    ' If Add throws, CommitTrans is skipped and control goes straight to the
                    ' Catch, which reports the error.
                    Main.BOS.BeginTrans()
                    provider.Add(EmplID, FeeHoldCode, DirectCast(.Value("OrderSumm"), Decimal), DirectCast(.Value("IsDefault"), Boolean), EmplCode)
                    Main.BOS.CommitTrans()
                    ' The key (EmplID, FeeHoldCode) identifies the saved row for a single-row
                    ' panel update.
                    Dim updateRowKey = New EmployeeOrdersRow.EmployeeOrdersRowKey
                    updateRowKey.EmplID = EmplID
                    updateRowKey.FeeHoldCode = FeeHoldCode
                    If CurrentViewPanel IsNot Nothing Then
                        ' A fixed order makes the whole panel reload. Otherwise only the keyed row
                        ' is updated, for example saving fee/hold X as not fixed touches just
                        ' (EmplID, X).
                        If DirectCast(.Value("IsDefault"), Boolean) Then
                            CurrentViewPanel.Refresh(False)
                        Else
                            CurrentViewPanel.Update(updateRowKey, True)
                        End If
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("FeeHold")
            End Try
        End Sub

        ''' <summary>
        ''' Same flow as AddValidation, but it calls Edit with the TS captured when the dialog
        ''' opened. Employee and fee/hold are read-only in edit mode, so they still name the
        ''' original row. Errors mark the dialog invalid without moving focus.
        ''' </summary>
        Private Sub EditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim provider As EmployeeOrdersDataProvider = DataProvider
                With dialog
                    Dim FeeHoldCode As String = DirectCast(.Value("FeeHold"), String)
                    Dim EmplID As Integer = -1
                    If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                        Dim eCR = Main.BOS.Cache.Employees.GetEmployeeByCode(DirectCast(.Value("EmplCode"), String), True)
                        If eCR IsNot Nothing Then EmplID = eCR.EmployeeID
                    Else
                        EmplID = MyEmplID
                    End If
                    Main.BOS.BeginTrans()
                    provider.Edit(EmplID, FeeHoldCode, DirectCast(.Value("OrderSumm"), Decimal), DirectCast(.Properties("TS"), Byte()), DirectCast(.Value("IsDefault"), Boolean))
                    Main.BOS.CommitTrans()
                    Dim updateRowKey = New EmployeeOrdersRow.EmployeeOrdersRowKey
                    updateRowKey.EmplID = EmplID
                    updateRowKey.FeeHoldCode = FeeHoldCode
                    If CurrentViewPanel IsNot Nothing Then
                        If DirectCast(.Value("IsDefault"), Boolean) Then
                            CurrentViewPanel.Refresh(False)
                        Else
                            CurrentViewPanel.Update(updateRowKey, True)
                        End If
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub

        ''' <summary>
        ''' Presets the fixed flag as a fee/hold is picked in new mode. A system-type fee/hold
        ''' forces the flag off and locks it. Any other type unlocks it and checks it only when the
        ''' employee has no fixed accrual yet; for example, an employee who already has one starts
        ''' unchecked but can still tick it. Blank values or codes with a blank Code leave the
        ''' checkbox untouched.
        ''' </summary>
        Private Sub DC_FeeHold_EditValueChanged(ByVal sender As Object, e As EditValueChangedEventArgs)
            If e.NewValue IsNot Nothing AndAlso (Not String.IsNullOrWhiteSpace(e.NewValue)) Then
                Dim FH_Row = Main.BOS.CS.GetFeeHoldProperties(CStr(e.NewValue), False)
                If Not String.IsNullOrWhiteSpace(FH_Row.Code) Then
                    If FH_Row.FeeHoldType = CStr(CommonConst.FeeHoldType.sSystemFeesHolds) Then
                        ' Для постоянного вида начисления не допускается ФИКСИРОВАННЫЙ
                        CCE_IsDefault.IsChecked = False
                        CCE_IsDefault.IsReadOnly = True
                    Else
                        CCE_IsDefault.IsChecked = Not Main.BOS.CS.ExistsDefaultAccrualForEmployee(MyEmplID)
                        CCE_IsDefault.IsReadOnly = False
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Turns one grid row into a one-element exchange array. ONEEMPLOYEE rows use the employee
        ''' code resolved in the constructor instead of the row's own code.
        ''' </summary>
        Public Overrides Function PrepareToExport(row As EmployeeOrdersRow) As ExchangeBase()
            Dim EmplCode As String
            If mDirectoryType = "ONEEMPLOYEE" Then EmplCode = MyEmplCode Else EmplCode = row.EmplCode
            Dim result(0) As ExchangeBase
            result(0) = New WEmployeeOrder With {
                .FeeHoldCode = row.FeeHoldCode,
                .EmployeeCode = EmplCode,
                .Amount = row.Summa,
                .IsDefault = row.IsDefault
            }
            Return result
        End Function

        ' Для вставки внутренних значений
        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 12
        End Function

        ''' <summary>
        ''' When the view serves as a drop-down source, each entry's value is the employee code and
        ''' its comment is the employee name, taken from Data at the same index.
        ''' </summary>
        Protected Overrides Function ValueMember(Index As Integer) As String
            Return Data(Index).EmplCode
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            Return Data(Index).EmplName
        End Function

        'Поддержка справки
        Public Overrides ReadOnly Property HelpID As String
            Get
                ' Only extended mode has a help topic; the other modes return an empty ID.
                If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then Return "Salary_Reports_SalaryList"
                Return String.Empty
            End Get
        End Property

        ' Поддержка выбора значений в отдельной форме
        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                ' Selection through a separate form is offered only in extended mode, the mode
                ' that WOrdersListShowDialog serves.
                Return (mDirectoryType = "ALLEMPLOYEESEXTENDED")
            End Get
        End Property

        ''' <summary>
        ''' Pushes the parameter values onto the provider. The employee filter is translated from
        ''' code to ID; for example, a code found with ID 17 sets EmployeeID to 17, while a blank or
        ''' unknown code sets -1. ALLEMPLOYEES passes only the date, and ONEEMPLOYEE passes nothing.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            If mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                With CType(DataProvider, EmployeeOrdersDataProvider)
                    .EmplListType = Me.EmplListType
                    .EmplListDate = Me.EmplListDate
                    .Department = Me.Department
                    .FeeHoldCode = Me.FeeHoldCode
                    If Not String.IsNullOrWhiteSpace(Me.EmployeeCode) Then
                        Dim EmplCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(Me.EmployeeCode, True)
                        If EmplCacheRow IsNot Nothing Then .EmployeeID = EmplCacheRow.EmployeeID Else .EmployeeID = -1
                    Else
                        .EmployeeID = -1
                    End If

                End With
            End If
            If mDirectoryType = "ALLEMPLOYEES" Then
                With CType(DataProvider, EmployeeOrdersDataProvider)
                    .EmplListDate = Me.EmplListDate
                End With
            End If
        End Sub

        ''' <summary>
        ''' Group delete is offered only in extended mode with the HR system off, when some rows are
        ''' selected and deletion is allowed.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If CurrentViewPanel Is Nothing Then Exit Sub
            With CurrentViewPanel
                If bWgUseHRSystem = False AndAlso mDirectoryType = "ALLEMPLOYEESEXTENDED" Then
                    If .GetSelectedAny AndAlso AllowDelete Then
                        .AddContextFunction("ContextFunctions", "GroupDelete", Core.Resources.DeleteSelected, AddressOf DeleteSelectedRows, "groupDelete_16.png", "", True, True)
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Confirmation is asked only when rows are selected, and the deletion goes ahead on any
        ''' answer other than No. With no selection, the loop runs directly over whatever
        ''' GetSelectedRows returns.
        ''' </summary>
        Private Sub DeleteSelectedRows()
            If CurrentViewPanel Is Nothing Then Exit Sub
            If CurrentViewPanel.GetSelectedAny = False OrElse
               QuataVik.Core.UI.MessageBox.Show(Core.Resources.ConfirmSelectedRowsDelete, Common.CommonConst.ProgramName,
               MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then

                Dim provider As EmployeeOrdersDataProvider = DataProvider
                Mouse.OverrideCursor = Cursors.Wait
                Dim rows As List(Of EmployeeOrdersRow) = CurrentViewPanel.GetSelectedRows(Of EmployeeOrdersRow)
                ' Each row is deleted in its own transaction, so if one delete throws, the rows
                ' already processed stay deleted.
                For i = rows.Count - 1 To 0 Step -1
                    DeleteOneRow(rows(i))
                Next
                Mouse.OverrideCursor = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Deletes by EmplID, fee/hold and the row's TS in one transaction, then updates the panel
        ''' entry with that key instead of reloading the whole grid.
        ''' </summary>
        Private Sub DeleteOneRow(CurrentRow As EmployeeOrdersRow)
            Dim provider As EmployeeOrdersDataProvider = DataProvider
            Main.BOS.BeginTrans()
            provider.Delete(CurrentRow.EmplID, CurrentRow.FeeHoldCode, CurrentRow.TS)
            Main.BOS.CommitTrans()
            If CurrentViewPanel IsNot Nothing Then
                Dim updateRowKey = New EmployeeOrdersRow.EmployeeOrdersRowKey
                updateRowKey.EmplID = CurrentRow.EmplID
                updateRowKey.FeeHoldCode = CurrentRow.FeeHoldCode
                CurrentViewPanel.Update(updateRowKey, True)
            End If
        End Sub

        ''' <summary>
        ''' Typed wrappers over Parameters entries read and written by name. Those entries exist
        ''' only where the constructor registered them: all five in extended mode, and only
        ''' EmplListDate in ALLEMPLOYEES.
        ''' </summary>
        Public Property EmplListType As String
            Get
                Return Parameters("EmplListType").Value
            End Get
            Set(value As String)
                Parameters("EmplListType").Value = value
            End Set
        End Property
        Public Property EmplListDate As Nullable(Of Date)
            Get
                Return Parameters("EmplListDate").Value
            End Get
            Set(value As Nullable(Of Date))
                Parameters("EmplListDate").Value = value
            End Set
        End Property
        Public Property EmployeeCode As String
            Get
                Return Parameters("EmployeeCode").Value
            End Get
            Set(value As String)
                Parameters("EmployeeCode").Value = value
            End Set
        End Property
        Public Property Department As String
            Get
                Return Parameters("Department").Value
            End Get
            Set(value As String)
                Parameters("Department").Value = value
            End Set
        End Property
        Public Property FeeHoldCode As String
            Get
                Return Parameters("FeeHoldCode").Value
            End Get
            Set(value As String)
                Parameters("FeeHoldCode").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Filter form for extended mode. It fills its controls either from the view's current
        ''' parameters or from defaults, and writes the chosen values back through the view's
        ''' properties on OK.
        ''' </summary>
        Private Class WOrdersListShowDialog
            Inherits DialogWindow

            ' Источники данных
            Dim mEmplListType As New EmployeesStatusDataView
            Dim mEmployees As New EmployeesDataView(True, "", True)
            Dim mDepartments As New CodeCaptionPairsDataView("DEPARTMENTS")
            Dim mFeeHolds As New WFeesHoldsDataView("3", False, False)
            ''' <summary>
            ''' Kept for the list-type change handler, which uses it to decide whether an existing
            ''' date should survive a switch of list type.
            ''' </summary>
            Dim UseParameterValues As Boolean = False
            Dim WOrdersListDataView As EmployeeOrdersDataView

            Dim WithEvents DD_EmplListType As DropDownControl
            Dim DC_EmplListDate As DateEditControl

            Public Sub New(DataView As EmployeeOrdersDataView)
                MyBase.New(Nothing)
                WOrdersListDataView = DataView
            End Sub

            Friend Function MyShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
                UseParameterValues = UseParamValues
                Caption = BusinessObjects.Resources.Resources.WOrdersList
                Name = WOrdersListDataView.Name
                HelpID = WOrdersListDataView.HelpID

                Dim Group = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")

                ' The store-values button is left out when the dialog is opened in refresh mode.
                If Not IsRefreshMode Then AddStoreValuesButton(Group)

                DD_EmplListType = AddDropDownControl(Group, "EmplListType", BusinessObjects.Resources.Resources.WgEmplListType, mEmplListType, True, False, True, True, -1)
                ' The date starts read-only and is unlocked only by
                ' DD_EmplListType_EditValueChanged for list type "4".
                DC_EmplListDate = AddDateControl("EmplListDate", Core.Resources.DateWord, True, False, True)
                If UseParamValues Then
                    DC_EmplListDate.EditValue = WOrdersListDataView.EmplListDate
                Else
                    DC_EmplListDate.EditValue = Nothing
                End If

                DC_EmplListDate.IsReadOnly = True

                ' The date control is created before this point because DD_EmplListType's change
                ' handler writes to DC_EmplListDate. The list type falls back to "1" when the
                ' stored values are not used.
                DD_EmplListType.Code = If(UseParamValues, WOrdersListDataView.EmplListType, "1")
                AddDropDownControl("EmployeeCode", Core.Resources.Employee, mEmployees, False, False, True, True, -1).Code = If(UseParamValues, WOrdersListDataView.EmployeeCode, String.Empty)
                AddDropDownControl("Department", BusinessObjects.Resources.Resources.Department, mDepartments, False, False, True, True, -1).Code = If(UseParamValues, WOrdersListDataView.Department, String.Empty)
                AddDropDownControl("FeeHoldCode", BusinessObjects.Resources.Resources.FeeHoldCode, mFeeHolds, False, False, True, True, -1).Code = If(UseParamValues, WOrdersListDataView.FeeHoldCode, String.Empty)
                ' Cancel returns False and leaves every parameter as it was. OK copies all five
                ' values back before returning True.
                If ShowDialog() Then
                    WOrdersListDataView.EmplListType = CStr(Me("EmplListType"))
                    WOrdersListDataView.EmplListDate = Me.Value("EmplListDate")
                    WOrdersListDataView.Department = CStr(Me.Value("Department"))
                    WOrdersListDataView.EmployeeCode = CStr(Me.Value("EmployeeCode"))
                    WOrdersListDataView.FeeHoldCode = CStr(Me.Value("FeeHoldCode"))
                    Return True
                Else
                    Return False
                End If
            End Function

            ''' <summary>
            ''' List type "4" is the only type that takes a date: it makes the date editable and
            ''' required. The date becomes WgCalcDate unless the dialog was opened with stored
            ''' values and already holds a date; for example, opened with date D, switching to "4"
            ''' keeps D, while a fresh dialog gets WgCalcDate. Any other type clears the date and
            ''' locks it.
            ''' </summary>
            Private Sub DD_EmplListType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_EmplListType.EditValueChanged
                Try
                    If DD_EmplListType.Code = "4" Then
                        DC_EmplListDate.IsReadOnly = False
                        DC_EmplListDate.IsRequired = True
                        DC_EmplListDate.EditValue = If(Not UseParameterValues, Main.BOS.Params.WgCalcDate, If(DC_EmplListDate.EditValue IsNot Nothing, DC_EmplListDate.EditValue, Main.BOS.Params.WgCalcDate))
                    Else
                        DC_EmplListDate.IsRequired = False
                        DC_EmplListDate.IsReadOnly = True
                        DC_EmplListDate.EditValue = Nothing
                    End If

                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

        End Class

    End Class

End Namespace
