' Runs a dialog for creating, copying, editing or viewing an accounting database entry and each
' user's module access. Invoke builds the name and comment editors and a grid of access checkboxes
' bound to UserDBRows, sets read-only rules from Mode, and shows the dialog. On confirm, the
' WindowValidation handler checks the name and requires an administrator among the users who have
' access. It then writes the entry and all access rows in one transaction on a master connection.
' In new mode it then creates the physical database, empty or as a copy of mDB, and refreshes the
' current view panel.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Core.UI.GE
Imports QuataVik.Core.Data
Imports DevExpress.Xpf.Grid
Imports QuataVik.Accountant.BusinessObjects
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.AccountingDatabase
Imports DevExpress.Xpf.LayoutControl

Public Class DatabaseWindow : Inherits DialogWindow
    Private TEName As TextEditExt
    Private TEComment As TextEditExt
    Private UserDBGrid As DocumentGridControl
    Private SelectAllCol As DocumentGridColumn
    Private UserCol As DocumentGridColumn
    Private UserDescriptionCol As DocumentGridColumn

    Private AccountingCol As DocumentGridColumn
    Private MaterialsCol As DocumentGridColumn
    Private ShortLifeItemsCol As DocumentGridColumn
    Private SalaryCol As DocumentGridColumn
    Private FixedAssetsCol As DocumentGridColumn
    Private BankCol As DocumentGridColumn
    ''' <summary>
    ''' Stays true until the first WindowActivated, so column sizing runs only once even if the
    ''' window is activated again.
    ''' </summary>
    Private firstActivate As Boolean = True
    Private WithEvents UserDBTableView As TableView
    ''' <summary>
    ''' Items source of the grid; the validation handler reads these rows both for the admin check
    ''' and for saving access.
    ''' </summary>
    Private UserDBRows As BindingList(Of UserAccessRow)


    Private mDB As AccountingDatabase
    Private provider As BusinessObjects.Directories.DatabasesDataProvider
    ''' <summary>
    ''' When true in new mode, the name starts empty and the physical database is produced by
    ''' copying mDB rather than created empty.
    ''' </summary>
    Private CreateCopy As Boolean
    ReadOnly Property DB As AccountingDatabase
        Get
            Return mDB
        End Get
    End Property
    Public Sub New(ByVal mode As DialogWindowMode, ByVal DB As AccountingDatabase, ByVal provider As BusinessObjects.Directories.DatabasesDataProvider,
                                Optional ByVal bCreateCopy As Boolean = False)
        MyBase.New()
        Me.Mode = mode
        mDB = DB
        HelpId = "AdminTools_Databases"
        Me.provider = provider
        Caption = Core.Resources.Database
        CreateCopy = bCreateCopy
    End Sub


    ''' <summary>
    ''' Shadows hides the base Invoke, so the layout is built only when this is called through a
    ''' DatabaseWindow reference; it returns the ShowDialog result.
    ''' </summary>
    Friend Shadows Function Invoke() As Boolean?
        TEName = AddStringControl("Name", Core.Resources.Name, 20, True, False)
        AddHandler TEName.LostFocus, AddressOf RemoveSpacesLostFocus
        AddHandler TEName.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        ' A copy needs a new name, so only the comment is prefilled from the source database.
        If Not CreateCopy Then TEName.EditValue = mDB.Name
        TEComment = AddStringControl("Comment", Core.Resources.Comment, 50, True, False)
        TEComment.EditValue = mDB.Caption

        Dim firstHorizontalGroup = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
        firstHorizontalGroup.View = LayoutGroupView.GroupBox
        firstHorizontalGroup.Header = Core.Resources.UserAccessEditDbLabel
        UserDBGrid = AddGridControl(firstHorizontalGroup, "Users")
        With UserDBGrid
            .Width = SizeCalculator.Width(880)
            .Height = SizeCalculator.Height(250)
            .AllowAdd = False
            .AllowDelete = False
            .AllowDublicate = False
            .ShowButtons = False

            UserDBRows = New BindingList(Of UserAccessRow)
            For Each user In mDB.UsersAccess
                UserDBRows.Add(user)
            Next
            .ItemsSource = UserDBRows
            UserDBTableView = .View

            With UserDBTableView
                .AllowMoveColumnToDropArea = False
                .IsColumnMenuEnabled = False
            End With

            UserCol = .AddStringColumn("User", Core.Resources.UserName, CommonConstants.LenMaxUsrName, True)
            UserCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False

            UserDescriptionCol = .AddStringColumn("UserDescription", Core.Resources.UserDescription, 50, True)
            UserDescriptionCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False

            SelectAllCol = .AddBooleanColumn("SelectAll", Core.Resources.All)

            AccountingCol = .AddBooleanColumn("Accounting", BusinessObjects.Resources.Resources.Accounting)
            MaterialsCol = .AddBooleanColumn("Materials", Core.Resources.Storage)
            ShortLifeItemsCol = .AddBooleanColumn("ShortLifeItems", BusinessObjects.Resources.Resources.ShortLifeItems)
            SalaryCol = .AddBooleanColumn("Salary", BusinessObjects.Resources.Resources.Salary)
            FixedAssetsCol = .AddBooleanColumn("FixedAssets", BusinessObjects.Resources.Resources.FixedAssets)
            BankCol = .AddBooleanColumn("Bank", Core.Resources.Bank)
        End With

        ' New mode leaves everything editable; edit mode locks the name because it is the key
        ' passed to provider.Edit and to the access-row calls.
        If Mode = DialogWindowMode.EditMode Then
            TEName.IsReadOnly = True
            SetFocusOnActivation = TEComment
        ElseIf Mode = DialogWindowMode.ViewMode Then
            TEName.IsReadOnly = True
            TEComment.IsReadOnly = True
            UserDBGrid.IsReadOnly = True
        End If

        Return ShowDialog()
    End Function

    Private Sub RemoveSpacesLostFocus(sender As Object, e As RoutedEventArgs)
        If e.Source Is Nothing Then Return
        ' Assumes the event source is a TextEdit; any other source would fail this conversion.
        Dim editor As DevExpress.Xpf.Editors.TextEdit = e.Source
        ' Removes every plain space, not only leading or trailing ones, so "My DB" becomes "MyDB";
        ' tabs are not touched.
        If InStr(editor.Text, Space(1)) > 0 Then
            editor.Text = Replace(editor.Text, Space(1), "")
        End If
    End Sub

    Private Sub DatabaseWindow_WindowActivated(window As DialogWindow) Handles Me.WindowActivated
        If firstActivate Then
            UserDBTableView.BestFitColumn(UserCol)
            UserDBTableView.BestFitColumn(UserDescriptionCol)
            UserDBTableView.BestFitColumn(AccountingCol)
            UserDBTableView.BestFitColumn(SelectAllCol)
            UserDBTableView.BestFitColumn(MaterialsCol)
            ' These two columns get fixed widths sized for a few characters instead of best fit.
            ShortLifeItemsCol.Width = SizeCalculator.WidthForString(5)
            UserDBTableView.BestFitColumn(SalaryCol)
            UserDBTableView.BestFitColumn(BankCol)
            FixedAssetsCol.Width = SizeCalculator.WidthForString(4)

            firstActivate = False
        End If
    End Sub

    Private Sub DatabaseWindow_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
        Try
            ' Commits a cell edit still in progress so the last toggled checkbox is already in
            ' UserDBRows before it is read below.
            UserDBGrid.View.CommitEditing()
            Dim s As String = TEName.Text.Trim, sComment = TEComment.Text.Trim
            ' UTF-16 little-endian puts two bytes per code unit, low byte first, so each pair is
            ' rebuilt into one value. "Ab" gives 65,0,98,0, which becomes 65 and 98 and passes;
            ' "é" gives 233, which is above 127 and is rejected, so only ASCII names get through.
            Dim bytes() = System.Text.Encoding.Unicode.GetBytes(s)
            For i = 0 To bytes.Count - 1 Step 2
                Dim ch = (CInt(bytes(i + 1)) << 8) Or bytes(i)
                If ch > 127 Then
                    Throw New ASException(Core.Resources.InvalidDBName)
                End If
            Next
            'checking admin rights
            Using cnn = Main.BOS.ConnectionManager.CreateSQLMasterDBConnection
                Dim isAdmin = False
                ' Only users with at least one module flag set are checked, and the loop stops at
                ' the first administrator. With no rows, or no admin among them, the exception
                ' below is thrown before anything is written.
                For Each UserInfo In UserDBRows
                    If UserInfo.Accounting OrElse UserInfo.FixedAssets OrElse UserInfo.Salary OrElse UserInfo.Materials _
                    OrElse UserInfo.ShortLifeItems OrElse UserInfo.Bank OrElse UserInfo.B2B Then
                        If Main.BOS.CS.IsAdmin(UserInfo.UserID, cnn) Then
                            isAdmin = True
                            Exit For
                        End If
                    End If
                Next
                If Not isAdmin Then
                    Throw New ASException(Core.Resources.OneMustBeAdmin)
                End If

                Try
                    ' The entry and its access rows are written together, so a failure in any call
                    ' leaves neither in place.
                    Main.BOS.BeginTrans(cnn)
                    If Mode = DialogWindowMode.NewMode Then
                        ' Names are compared trimmed and case-insensitively; the source server is
                        ' passed only when a copy targets a server other than the master server.
                        If CreateCopy AndAlso Not mDB.ServerName.Trim.ToUpper = Main.BOS.MasterSQLServer.Trim.ToUpper Then
                            provider.Add(s, sComment, mDB.ServerName, cnn)
                        Else
                            provider.Add(s, sComment, cnn)
                        End If
                    Else
                        provider.Edit(s, sComment, mDB.TS, cnn)
                    End If

                    ' Existing access rows for this name are cleared and then re-inserted in full,
                    ' so the saved access always matches the grid.
                    provider.DeleteFromUserDB(s, cnn)

                    For Each userInfo In UserDBRows
                        ' Each user gets six rows, one fixed numeric code paired with one flag as
                        ' written, stored whether the flag is true or false.
                        provider.AddUserDB(userInfo.UserID, s, 1, userInfo.Accounting, cnn)
                        provider.AddUserDB(userInfo.UserID, s, 4, userInfo.Materials, cnn)
                        provider.AddUserDB(userInfo.UserID, s, 5, userInfo.ShortLifeItems, cnn)
                        provider.AddUserDB(userInfo.UserID, s, 2, userInfo.Salary, cnn)
                        provider.AddUserDB(userInfo.UserID, s, 3, userInfo.FixedAssets, cnn)
                        provider.AddUserDB(userInfo.UserID, s, 6, userInfo.Bank, cnn)
                    Next
                    Main.BOS.CommitTrans(cnn)
                Catch
                    Main.BOS.RollBackTrans(cnn)
                    Throw
                End Try
                ' Physical creation runs only after the entry's transaction has committed, with a
                ' wait cursor shown meanwhile.
                If Mode = DialogWindowMode.NewMode Then
                    Mouse.OverrideCursor = Cursors.Wait
                    If CreateCopy Then
                        Dim dbManager As New BusinessObjects.DBManagement.DBManager(Main.BOS)
                        dbManager.CreateEmptyDB(s, mDB.ServerName)
                        ' The copy goes through backup and restore on the source server, using
                        ' that server's backup directory, into the database just created under
                        ' name s.
                        Dim backupRestoreProcess = New BackupRestoreProcess(Main.BOS, mDB.ServerName, s, Main.BOS.CS.GetBackupDirectory(mDB.ServerName))
                        backupRestoreProcess.CopyDatabase(mDB.Name)
                        ' Procedures and views are created after the restore has filled the new
                        ' database.
                        dbManager.CreateStoredProcedures(s, mDB.ServerName)
                        dbManager.CreateViews(s, mDB.ServerName)
                    Else
                        Try
                            Main.BOS.BeginTrans(cnn)
                            provider.CreateNewDB(s, Nothing, Nothing)
                            Main.BOS.CommitTrans(cnn)
                        Catch
                            Main.BOS.RollBackTrans(cnn)
                            Throw
                        End Try
                    End If
                    Mouse.OverrideCursor = Nothing
                End If
            End Using
            ' Refreshes the open panel, passing the saved name.
            If Main.CurrentViewPanel IsNot Nothing Then
                Main.CurrentViewPanel.Update(s, True)
            End If

        Catch ex As Exception
            ' Any failure is reported, and isValid = False keeps the dialog open; in new mode
            ' focus returns to the name editor so it can be corrected.
            Settings.ErrorHandler(ex)
            args.isValid = False
            If Mode = DialogWindowMode.NewMode Then
                args.SetFocusWhenInvalidSave = TEName
            End If
        End Try
    End Sub

End Class
