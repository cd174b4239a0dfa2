' Windows for user administration: a list of user accounts and, for a chosen user, a grid of the
' menu, view and operation access switches for the current database. UsersDataView opens a
' DialogWindow to add, copy, edit or view a user. The dialog's validation handlers check the
' input, then write the user on a master-database connection inside a transaction, store that
' user's ECR operator parameters, and refresh the panel row. UserAccess runs after its checks pass
' and builds a UserAccessDataView for the focused user. That view toggles one access flag per row
' through its UserAccessDataProvider and refreshes the row by its SubSystem/AccessID key.
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.Directories
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.ConnectionManagment
Imports QuataVik.Accountant.BusinessObjects.Common
Imports System.Data.SqlClient
Namespace Directories
    ''' <summary>
    ''' Grid of one user's access rights. The rows come from a provider built for that user ID and
    ''' the hosting environment's access tree.
    ''' </summary>
    Public Class UserAccessDataView
        Inherits DataView(Of UserAccessRow, BusinessObjectsServerBase)

        ''' <summary>
        ''' Kept only so that Caption can show whose rights are listed.
        ''' </summary>
        Private mUserName As String
        Public Sub New(ByVal UserID As Short, ByVal UserName As String, xUserAccessManager As UserAccessManagerBase)
            MyBase.DataProvider = BOS.Data.GetUserAccessDataProvider(UserID, xUserAccessManager.AccessTree)
            mUserName = UserName

            With MyBase.Columns
                .Add("Menu", Core.Resources.UserAccessMenu)
                .Add("View", Core.Resources.UserAccessView)
                .Add("Operation", Core.Resources.UserAccessOper)
            End With

        End Sub
        Public Overrides Function Caption() As String
            ' The header format gets the user name first and the current database name second.
            Return String.Format(Core.Resources.UserAccessHeader, mUserName, BOS.DatabaseName)
        End Function
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "UserAccess"
            End Get
        End Property
        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "AdminTools_Users"
            End Get
        End Property

        ''' <summary>
        ''' Asks the base view to show a loading indication every time the data loads.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property
        ''' <summary>
        ''' Each edit command appears only when the focused row allows that kind of change. A row
        ''' can offer both commands, one of them, or none.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Not CurrentViewPanel Is Nothing Then
                With CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        Dim row As UserAccessRow = .FocusedRow
                        If Not row Is Nothing Then
                            If row.IsViewChangeable Then
                                .AddContextFunction("ContextFunctions", "EditUserViewAccess", Core.Resources.EditUserAccessView, New ButtonClickFunction(AddressOf EditUserViewAccess))
                            End If
                            If row.IsOperChangeable Then
                                .AddContextFunction("ContextFunctions", "EditUserOperAccess", Core.Resources.EditUserAccessOper, New ButtonClickFunction(AddressOf EditUserOperAccess))
                            End If
                        End If
                    End If
                End With
            End If
        End Sub

        Private Sub EditUserViewAccess()
            EditUserAccessForFocusedOrSelectedRows()
        End Sub
        Private Sub EditUserOperAccess()
            EditUserAccessForFocusedOrSelectedRows(True)
        End Sub
        ''' <summary>
        ''' With nothing selected, the focused row is edited without checking its changeable flag,
        ''' because InitContextFunctions added the command only after checking that flag on the
        ''' focused row. With a multi-selection, each row is filtered by the flag that matches
        ''' EditOper. For example, for an operation edit over three selected rows where only two
        ''' have IsOperChangeable, only those two are toggled.
        ''' </summary>
        Private Sub EditUserAccessForFocusedOrSelectedRows(Optional ByVal EditOper As Boolean = False)
            If Not CurrentViewPanel Is Nothing Then
                If Not CurrentViewPanel.GetSelectedAny Then
                    Dim lRowToEdit As UserAccessRow = CurrentViewPanel.FocusedRow
                    If Not lRowToEdit Is Nothing Then EditUserAccess(lRowToEdit, EditOper)
                Else
                    For Each lRowToEdit As UserAccessRow In CurrentViewPanel.GetSelectedRows(Of UserAccessRow)()
                        If (EditOper AndAlso lRowToEdit.IsOperChangeable) OrElse ((Not EditOper) AndAlso lRowToEdit.IsViewChangeable) Then
                            EditUserAccess(lRowToEdit, EditOper)
                        End If
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Inverts one flag of the row and leaves the other as it is. For example, a row with
        ''' View=True and Operation=False edited with EditOper=True calls EditAccess with View=True
        ''' and Operation=True. The provider's user access table is filled before the edit. The
        ''' selected-row menu header and oper-changeable flag are handed to the provider before the
        ''' panel refreshes the row by its key.
        ''' </summary>
        Private Sub EditUserAccess(xRow As UserAccessRow, EditOper As Boolean)
            Dim lDataProvider As UserAccessDataProvider = MyBase.DataProvider
            ' The key carries the row's SubSystem and AccessID so that Update can find and reload
            ' this row after the change.
            Dim lKey As New UserAccessRow.UserAccessRowKey
            lDataProvider.FillUserAccessTable()

            With xRow
                If EditOper Then
                    lDataProvider.EditAccess(.SubSystem, .AccessID, .View, Not .Operation)
                Else
                    lDataProvider.EditAccess(.SubSystem, .AccessID, Not .View, .Operation)
                End If
                lDataProvider.SelectedRowCommandHeader = .Menu
                lDataProvider.SelectedRowIsOperChangeable = .IsOperChangeable
                lKey.AccessID = .AccessID
                lKey.SubSystem = .SubSystem
            End With

            If Not Main.CurrentViewPanel Is Nothing Then
                Main.CurrentViewPanel.Update(lKey, True)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' List of user accounts with add, copy, edit, view and delete. It also serves as a drop-down
    ''' source keyed by user name.
    ''' </summary>
    Public Class UsersDataView
        Inherits DataView(Of UsersRow, BusinessObjectsServerBase)

        ''' <summary>
        ''' Set by Password_Changed whenever the password box is edited. It is reset each time a
        ''' dialog opens, so the validation handlers can tell a typed password from the blank one
        ''' the dialog starts with.
        ''' </summary>
        Private mPasswordChanged As Boolean = False
        Public Sub New()
            MyBase.DataProvider = BOS.Data.GetUsersDataProvider()
            With MyBase.Columns
                .Add("Name", Core.Resources.UserNameWord)
                .Add("Caption", Core.Resources.UserDescription)
                .Add("Login", Core.Resources.UserLoginEnable)
                .Add("Admin", Core.Resources.UserIsAdmin)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return (Core.Resources.Users)
        End Function
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Users"
            End Get
        End Property
        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "AdminTools_Users"
            End Get
        End Property
        Public Overrides ReadOnly Property AllowAdd As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowCreateCopy As Boolean
            Get
                Return True
            End Get
        End Property
        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Drop-down values are user names, limited to the same maximum length as the Name box in
        ''' the edit dialog.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return CommonConstants.LenMaxUsrName
        End Function
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).Name
        End Function
        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption
        End Function
        Public Overrides Sub Add()
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub
        Public Overrides Sub CreateCopy()
            ShowEditDialog(DialogWindowMode.NewMode, forCreateCopy:=True)
        End Sub
        Public Overrides Sub Edit()
            ShowEditDialog(DialogWindowMode.EditMode)
        End Sub
        Public Overrides Sub View()
            ShowEditDialog(DialogWindowMode.ViewMode)
        End Sub
        ''' <summary>
        ''' ValidateDelete runs before the confirmation prompt and outside the Try, so anything it
        ''' raises does not reach Settings.ErrorHandler here. The user's records in USERS and USERDB
        ''' are deleted in one transaction on a master-database connection. On any failure the
        ''' transaction is rolled back, and the rethrown exception reaches ErrorHandler. The panel
        ''' is refreshed only after the connection is disposed.
        ''' </summary>
        Public Overrides Sub [Delete]()
            If CurrentViewPanel IsNot Nothing Then
                Dim lRow As UsersRow = CurrentViewPanel.FocusedRow
                If lRow IsNot Nothing Then
                    With DirectCast(MyBase.DataProvider, UsersDataProvider)
                        .ValidateDelete(lRow.UserID, lRow.Name)
                        If (MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, lRow.Name), CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No)) = System.Windows.MessageBoxResult.Yes Then
                            Try
                                Using lConnection As SqlConnection = BOS.ConnectionManager.CreateSQLMasterDBConnection
                                    Try
                                        BOS.BeginTrans(lConnection)
                                        ' The row's TS value goes to the delete together with the
                                        ' user ID.
                                        .DeleteFromUSERS(lRow.UserID, lRow.TS, lConnection)
                                        .DeleteFromUSERDB(lRow.UserID, lConnection)
                                        BOS.CommitTrans(lConnection)
                                    Catch ex As Exception
                                        BOS.RollBackTrans(lConnection)
                                        Throw
                                    End Try
                                End Using
                                CurrentViewPanel.Update(lRow.UserID, True)
                            Catch ex As Exception
                                Settings.ErrorHandler(ex)
                            End Try
                        End If
                    End With
                End If
            End If
        End Sub

        ''' <summary>
        ''' All three entries are added whenever a row is focused. Whether the user is an
        ''' administrator is checked only when the access command runs.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Not Main.CurrentViewPanel Is Nothing Then
                With Main.CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        .AddContextFunction("ContextFunctions", "ShowUserAccess", Core.Resources.EditAccessMenuList, New ButtonClickFunction(AddressOf UserAccess))
                        .AddContextSeparator("ContextFunctions")
                        .AddContextFunction("ContextFunctions", "ShowDocOptions", QuataVik.Core.Resources.DocOptions, New ButtonClickFunction(AddressOf DocOptions))

                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Administrators get an information message and no access grid. For other users,
        ''' CanAccessDB is asked about six numbered subsystems of the current database on one master
        ''' connection. The grid opens only if at least one answer is true. AndAlso stops at the
        ''' first true answer, so later queries are skipped.
        ''' </summary>
        Private Sub UserAccess()
            If Not CurrentViewPanel Is Nothing Then
                Dim lRow As UsersRow = CurrentViewPanel.FocusedRow
                If Not lRow Is Nothing Then

                    If lRow.Admin Then
                        MessageBox.Show(QuataVik.Core.Resources.AdminHaveAllAllow, QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                        Exit Sub
                    End If

                    Dim cManager As ConnectionsManager = BOS.ConnectionManager
                    Using lConnection As SqlConnection = cManager.CreateSQLMasterDBConnection
                        If ((Not cManager.CanAccessDB(lRow.UserID, BOS.DatabaseName, 1, lConnection)) AndAlso (Not cManager.CanAccessDB(lRow.UserID, BOS.DatabaseName, 4, lConnection)) AndAlso (Not cManager.CanAccessDB(lRow.UserID, BOS.DatabaseName, 5, lConnection)) AndAlso (Not cManager.CanAccessDB(lRow.UserID, BOS.DatabaseName, 3, lConnection)) AndAlso (Not cManager.CanAccessDB(lRow.UserID, BOS.DatabaseName, 2, lConnection)) AndAlso (Not cManager.CanAccessDB(lRow.UserID, BOS.DatabaseName, 6, lConnection))) Then
                            MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.AccessForUserToAllSubsystemsDenied, lRow.Name, BOS.DatabaseName), QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)

                            Exit Sub
                        End If
                    End Using

                    Dim lUserAccessView As UserAccessDataView = New UserAccessDataView(lRow.UserID, lRow.Name, Settings.HostingEnvironment.UserAccessManager)
                    ' The connection is already disposed at this point, because the check ran
                    ' inside its own Using block.
                    lUserAccessView.Show(False, True)
                End If
            End If
        End Sub
        Private Sub DocOptions()
            If Not CurrentViewPanel Is Nothing Then
                Dim lRow As UsersRow = CurrentViewPanel.FocusedRow
                If Not lRow Is Nothing Then
                    Dim docDefaultValue As New DocDefaultValuesWindow(lRow.Name, lRow.UserID)
                    docDefaultValue.Invoke()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Builds the dialog used for all four actions. CreateCopy is NewMode with the focused
        ''' row's values preloaded except Name, so the copy needs a new name. ViewMode makes every
        ''' field read-only and attaches no validation handler, so nothing is saved. EditMode stores
        ''' the row's TS and UserID in the dialog's Properties, where EditValidation reads them
        ''' back.
        ''' </summary>
        Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
            Dim lRow As UsersRow = Nothing
            If CurrentViewPanel IsNot Nothing Then
                lRow = CurrentViewPanel.FocusedRow
            End If
            Dim ldataProvider As UsersDataProvider = DirectCast(MyBase.DataProvider, UsersDataProvider)
            Dim lDialog As DialogWindow = New DialogWindow()
            mPasswordChanged = False
            With lDialog
                .Caption = Core.Resources.UserName
                .Mode = mode
                .HelpId = Me.HelpID
                Dim lTextEdit = .AddStringControl("Name", Core.Resources.UserNameWord, CommonConstants.LenMaxUsrName, True, False)
                ' A user's name cannot change after creation. It is typed only in NewMode and is
                ' forced to upper case.
                lTextEdit.IsReadOnly = (mode = DialogWindowMode.EditMode) OrElse (mode = DialogWindowMode.ViewMode)
                lTextEdit.CharacterCasing = System.Windows.Controls.CharacterCasing.Upper
                Dim lCaptionTextEdit = .AddStringControl("Caption", QuataVik.Core.Resources.UserDescription, 50, True, False)
                lCaptionTextEdit.IsReadOnly = mode = DialogWindowMode.ViewMode
                Dim lTextPassword = .AddPasswordControl("Password", Core.Resources.Password, 16, True)
                Dim lTextConfirmPassword As PasswordBoxEditExt
                lTextPassword.IsReadOnly = mode = DialogWindowMode.ViewMode
                ' The password is blanked before the change handler is attached, so this
                ' assignment does not set mPasswordChanged. Only typing in the box does.
                lDialog.Value("Password") = ""

                AddHandler lTextPassword.EditValueChanged, AddressOf Password_Changed
                lTextConfirmPassword = .AddPasswordControl("ConfirmPassword", Core.Resources.ConfirmPassword, 16, True)
                lTextConfirmPassword.IsReadOnly = mode = DialogWindowMode.ViewMode
                Dim lLocked = .AddBooleanControl("Login", Core.Resources.UserLoginEnable, False)
                lLocked.IsReadOnly = mode = DialogWindowMode.ViewMode
                Dim lAdmin = .AddBooleanControl("Admin", Core.Resources.UserIsAdmin, False)
                ' In EditMode the Admin box is locked when the edited row's UserID equals the data
                ' provider's UserID.
                lAdmin.IsReadOnly = ((mode = DialogWindowMode.EditMode) AndAlso (lRow IsNot Nothing) AndAlso (ldataProvider.UserID = lRow.UserID)) OrElse (mode = DialogWindowMode.ViewMode)

                ' Both password boxes start equal, which lets the Password and ConfirmPassword
                ' comparison in Validation pass when neither box is touched.
                .Value("ConfirmPassword") = .Value("Password")
                .AddLine()

                ' ARMKASA
                .AddStringControl("ECROperator", Core.Resources.ECROperator, 12, False)
                .AddPasswordControl("ECROperatorPassword", Core.Resources.ECROperatorPassword, 16, False)
                ' ARMKASA


                If (mode = DialogWindowMode.EditMode) OrElse (mode = DialogWindowMode.ViewMode) OrElse (forCreateCopy) Then
                    If Not lRow Is Nothing Then
                        If (Not forCreateCopy) Then .Value("Name") = lRow.Name
                        .Value("Caption") = lRow.Caption
                        .Value("Login") = lRow.Login
                        .Value("Admin") = lRow.Admin

                        ' ArmKasa
                        .Value("ECROperator") = BOS.Params.ECROperator(lRow.UserID)
                        .Value("ECROperatorPassword") = BOS.Params.ECROperatorPassword(lRow.UserID)
                        ' ArmKasa
                    End If
                Else
                    ' A brand-new user starts with login enabled and without admin rights.
                    .Value("Login") = True
                    .Value("Admin") = False
                End If

                If mode = DialogWindowMode.NewMode Then
                    AddHandler .WindowValidation, AddressOf AddValidation
                ElseIf mode = DialogWindowMode.EditMode Then
                    If Not lRow Is Nothing Then
                        .Properties.Add("TS", lRow.TS)
                        .Properties.Add("UserID", lRow.UserID)
                    End If
                    AddHandler .WindowValidation, AddressOf EditValidation
                    ' Name is read-only in EditMode, so focus starts on the first field that can
                    ' be edited.
                    .SetFocusOnActivation = lCaptionTextEdit
                End If
                lDialog.ShowDialog()
            End With
        End Sub
        ''' <summary>
        ''' Runs when a NewMode dialog is saved. Any exception, whether from Validation or from the
        ''' database, is reported by ErrorHandler, keeps the dialog open with isValid set to False,
        ''' and moves focus to Name.
        ''' </summary>
        Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As UI.DialogWindowValidationArgs)
            Try
                Dim lDataProvider As UsersDataProvider = DirectCast(MyBase.DataProvider, UsersDataProvider)
                With dialog
                    Dim lName As String = .Value("Name")
                    Dim lPassword As String = .Value("Password")
                    Dim lLogin As Boolean = .Value("Login")
                    Dim lAdmin As Boolean = .Value("Admin")

                    Validation(lPassword, .Value("ConfirmPassword"), lLogin, lAdmin)
                    ' The password is sent only if the user typed in the box since the dialog
                    ' opened. Otherwise the new account is created with an empty password.
                    If (Not mPasswordChanged) AndAlso (.Mode = DialogWindowMode.NewMode) Then
                        lPassword = ""
                    End If
                    Dim lNewUserID As Short
                    Using lconnection As SqlConnection = BOS.ConnectionManager.CreateSQLMasterDBConnection
                        Try
                            BOS.BeginTrans(lconnection)
                            lDataProvider.Add(lName, .Value("Caption"), lPassword, lLogin, lAdmin, lconnection)
                            ' The new ID is looked up by name on the same connection, inside the
                            ' still-open transaction. If it comes back as -1, the ECR parameters
                            ' are not written and no row is refreshed.
                            lNewUserID = lDataProvider.GetUserIDbyName(lName, lconnection)
                            If lNewUserID <> -1 Then
                                ' The ECR parameters are written inside a separate BOS
                                ' transaction. That transaction is committed before the
                                ' transaction on the master connection.
                                BOS.BeginTrans()

                                ' ArmKasa
                                BOS.Params.ECROperator(lNewUserID) = .Value("ECROperator")
                                BOS.Params.ECROperatorPassword(lNewUserID) = .Value("ECROperatorPassword")

                                BOS.CommitTrans()
                            End If
                            BOS.CommitTrans(lconnection)

                        Catch
                            BOS.RollBackTrans(lconnection)
                            Throw
                        End Try
                    End Using


                    If lNewUserID <> -1 Then
                        If Not Main.CurrentViewPanel Is Nothing Then
                            Main.CurrentViewPanel.Update(lNewUserID, True)
                        End If
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Name")
            End Try
        End Sub
        ''' <summary>
        ''' Runs when an EditMode dialog is saved. UserID and TS come from the Properties that
        ''' ShowEditDialog filled from the focused row. Errors are reported and keep the dialog
        ''' open, but focus is not moved.
        ''' </summary>
        Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As UI.DialogWindowValidationArgs)
            Try
                Dim lDataProvider As UsersDataProvider = DirectCast(MyBase.DataProvider, UsersDataProvider)
                With dialog
                    Dim lUserID As Short = CType(.Properties.Item("UserID"), Short)
                    Dim lPassword As String = .Value("Password")
                    Dim lLogin As Boolean = .Value("Login")
                    Dim lAdmin As Boolean = .Value("Admin")
                    Validation(lPassword, .Value("ConfirmPassword"), lLogin, lAdmin)

                    Using lconnection As SqlConnection = BOS.ConnectionManager.CreateSQLMasterDBConnection
                        Try
                            BOS.BeginTrans(lconnection)

                            ' mPasswordChanged goes to Edit together with the password, so Edit
                            ' receives both the current password text and whether it was typed in
                            ' this dialog.
                            lDataProvider.Edit(lUserID, .Value("Caption"), lPassword, mPasswordChanged, lLogin, lAdmin, CType(.Properties.Item("TS"), Byte()), lconnection)

                            ' As in AddValidation, the parameter writes use their own BOS
                            ' transaction, committed before the master-connection commit.
                            BOS.BeginTrans()

                            ' ARMKASA
                            BOS.Params.ECROperator(lUserID) = .Value("ECROperator")
                            BOS.Params.ECROperatorPassword(lUserID) = .Value("ECROperatorPassword")

                            BOS.CommitTrans()

                            BOS.CommitTrans(lconnection)
                        Catch ex As Exception
                            BOS.RollBackTrans(lconnection)
                            Throw
                        End Try
                    End Using


                    If Not Main.CurrentViewPanel Is Nothing Then
                        Main.CurrentViewPanel.Update(lUserID, True)
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub
        ''' <summary>
        ''' The rules are checked in this order, and the first one broken raises an ASException that
        ''' the caller shows. An administrator must keep login enabled: Admin=True with Login=False
        ''' is refused. After that, the two password boxes must match exactly.
        ''' </summary>
        Private Sub Validation(ByVal Password As String, ByVal ConfirmPassword As String, ByVal Login As Boolean, ByVal Admin As Boolean)
            If Admin AndAlso (Not Login) Then
                Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.UserAdminCanntBeLocked)
            End If
            If Password <> ConfirmPassword Then
                Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.PasswordNotConfirmed)
            End If
        End Sub
        Private Sub Password_Changed(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
            mPasswordChanged = True
        End Sub
    End Class
End Namespace
