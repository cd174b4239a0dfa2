' Lists SQL Server backup files for one server in a grid and handles creating, deleting,
' restoring, exporting (to a local file or Dropbox) and importing them. The ServerName parameter
' is the shared state: the constructor seeds it from BOS.SqlServer, the nested ServersDialog can
' change it, and ApplyParametersToDataProvider copies it into the BackupsDataProvider before a
' load. Each action works on the focused or selected BackupsRow and builds server paths as the
' provider's BackupPath, a backslash and the row's FileName. After a change, the action calls
' CurrentViewPanel.Update with the affected file name so the grid catches up, and long transfers
' run in modal progress windows.
Imports QuataVik.Core.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.DirectoriesInner
Imports MessageBox = QuataVik.Core.UI.MessageBox

Namespace Directories
    ''' <summary>
    ''' Grid of BackupsRow items backed by a BackupsDataProvider; it can also serve as a drop-down
    ''' source whose value is a row's FileName and whose comment is its Caption.
    ''' </summary>
    Public Class BackupsDataView
        Inherits DataView(Of BackupsRow, BusinessObjectsServerBase)

        Public Sub New()
            ' The provider must be assigned first because the next line casts it to read the
            ' server list; that list is fetched once here and reused by DialogSupported,
            ' ServersDialog and Add.
            DataProvider = BOS.Data.GetBackupsDataProvider()
            ServersList = CType(DataProvider, BackupsDataProvider).GetListOfDatabaseServers()
            ' The ServerName property reads and writes Parameters("ServerName"), so the parameter
            ' must be registered with its empty default before the assignment below replaces that
            ' default with the session's server.
            AddParameter("ServerName", Core.Resources.Server, String.Empty)
            ServerName = BOS.SqlServer

            With Me.Columns
                .Add("DBName", Core.Resources.Name)
                .Add("Caption", Core.Resources.Comment)
                ' Both size columns reuse the currency number format and set FooterSum, so the
                ' footer shows the total uncompressed and compressed size of the listed backups.
                Dim UncompSizeColumn As DataViewColumn = .Add("UncompSize", Core.Resources.UnCompressedSize)
                UncompSizeColumn.Format = DecimalExtension.GetCurrencyFormat()
                UncompSizeColumn.FooterSum = True
                Dim CompSizeColumn As DataViewColumn = .Add("CompSize", Core.Resources.CompressedSize)
                CompSizeColumn.Format = DecimalExtension.GetCurrencyFormat()
                CompSizeColumn.FooterSum = True
                .Add("DateCreated", Core.Resources.DateWord)
                .Add("Time", Core.Resources.Time)
                .Add("User", Core.Resources.UserName)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Core.Resources.Backups
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Backups"
            End Get
        End Property

        ''' <summary>
        ''' Also passed to ServersDialog and the Add dialog, so all three windows open the same help
        ''' topic.
        ''' </summary>
        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "AdminTools_Backups"
            End Get
        End Property

        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return True
            End Get
        End Property

        Private ServersDataView As ServersDataView
        ''' <summary>
        ''' Server names are taken from the provider once in the constructor; later changes on the
        ''' server side are not seen until a new instance is created.
        ''' </summary>
        Private ServersList As List(Of String)

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                ' A server choice is only worth offering when there are at least two servers; Add
                ' uses the same test to decide whether the database list depends on ServerName.
                Return ServersList.Count > 1
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
            Get
                Return LoadIndication.None
            End Get
        End Property


        Public Property ServerName() As String
            Get
                ' The setter stores the raw value and the getter converts it with CStr, so a
                ' missing value reads back as an empty string rather than Nothing.
                Return CStr(Me.Parameters("ServerName").Value)
            End Get
            Set(ByVal value As String)
                Me.Parameters("ServerName").Value = value
            End Set
        End Property

        Protected Overrides Sub ApplyParametersToDataProvider()
            ' Pushes the chosen server into the provider so that the next load lists the backups
            ' kept on that server.
            CType(DataProvider, BackupsDataProvider).ServerName = ServerName
        End Sub

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' Newest backups come first by default, but only when the user has not sorted the
                ' grid, so a user's own sort survives reloads.
                If Not .IsSorted Then .ColumnSortOrder("DateCreated") = DevExpress.Data.ColumnSortOrder.Descending
            End With
        End Sub

        ''' <summary>
        ''' The dialog's result is returned unchanged; on apply, ServersDialog writes the chosen
        ''' server back into ServerName.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Dim wParams As New ServersDialog(Me)
            Return wParams.ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Parameter dialog with a single server drop-down fed from the owning view's cached
        ''' ServersList; Prepare fills it and ApplyParams writes the choice back.
        ''' </summary>
        Private Class ServersDialog
            Inherits DataViewParametersDialogWindow

            Private DataView As BackupsDataView
            Private DD_ServerName As DropDownControl

            Public Sub New(ByVal DataView As BackupsDataView)
                MyBase.New(DataView, Nothing)
                Me.DataView = DataView
            End Sub

            Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
                Caption = Core.Resources.Servers
                Name = "Servers"
                HelpId = DataView.HelpID

                DD_ServerName = AddDropDownControl(Nothing, "Code", Core.Resources.Server,
                    New ServersDataView(DataView.ServersList), True, False, False, False, 200)

                ' When parameter values are used, the current ServerName is preselected; otherwise
                ' the first listed server is, and with an empty list the control is left unset.
                If useParamValues Then
                    DD_ServerName.Code = DataView.ServerName
                Else
                    If DataView.ServersList.Count > 0 Then DD_ServerName.Code = DataView.ServersList(0)
                End If
            End Sub

            Public Overrides Sub ApplyParams(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
                ' Only the parameter changes here; the provider receives it later through
                ' ApplyParametersToDataProvider.
                DataView.ServerName = DD_ServerName.Code
            End Sub
        End Class

        ''' <summary>
        ''' The menu follows the current grid state: group delete needs at least one selected row,
        ''' restore and export need a focused row, and import is always offered because it does not
        ''' depend on an existing row.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()

            If CurrentViewPanel IsNot Nothing Then
                With CurrentViewPanel
                    If CurrentViewPanel.GetSelectedAny() Then
                        .AddContextFunction("ContextFunctions", "GroupDelete", Core.Resources.DeleteSelected, AddressOf DeleteSelectedBackups, "groupDelete_16.png")
                    End If
                    If Not IsNothing(.FocusedRow()) Then
                        .AddContextFunction("ContextFunctions", "Restore", Core.Resources.Restore, AddressOf Restore)
                        .AddContextMenuGroup("Export", Core.Resources.Export)
                        .AddContextFunction("Export", "SaveAs", Core.Resources.File, AddressOf SaveAs, "usb_flash_drive_16.png", "usb_flash_drive_32.png")
                        .AddContextFunction("Export", "ExportToDropBox", "DropBox", AddressOf ExportToDropBox, "DropBox_16.png", "DropBox_32.png")
                    End If
                    .AddContextMenuGroup("Import", Core.Resources.Import)
                    .AddContextFunction("Import", "ImportFile", Core.Resources.File, AddressOf ImportFile, "usb_flash_drive_16.png", "usb_flash_drive_32.png")
                    .AddContextFunction("Import", "ExportFromDropBox", "DropBox", AddressOf ImportFromDropBox, "DropBox_16.png", "DropBox_32.png")
                End With
            End If

        End Sub

        ''' <summary>
        ''' Asks for a database and a comment, checks through AddValidation that the database exists
        ''' on ServerName, then takes the backup in BackupRestoreProgressWindow and adds the new
        ''' file to the grid.
        ''' </summary>
        Public Overrides Sub Add()
            Dim DataProvider As BackupsDataProvider = CType(Me.DataProvider, BackupsDataProvider)
            Dim dlg As New DialogWindow()
            dlg.Caption = Core.Resources.CreateBackup
            dlg.HelpId = HelpID

            Dim DDCtl As DropDownControl
            ' With several servers, databases are listed from ServerName. The session database is
            ' preselected only when ServerName equals BOS.SqlServer, ignoring case and surrounding
            ' spaces (for example " srv1 " matches "SRV1"); otherwise the provider's first
            ' database is preselected.
            If DialogSupported Then
                'Стоит предложить базу с сервера с которого мы начали работу. Поэтому создаем DataView так Чтоб при входе в окно изначально сразу стоял на текущей базе
                DDCtl = dlg.AddDropDownControl("Name", Core.Resources.Name, New DatabasesDataView(ServerName), True, False, False, True)
                If BOS.SqlServer.Trim().ToUpper() = ServerName.Trim.ToUpper Then
                    DDCtl.Code = BOS.DatabaseName
                Else
                    DDCtl.Code = DataProvider.GetFirstDatabaseByServerName()
                End If
            Else
                ' With a single server, the database list is built with an empty server name and
                ' the session database is preselected.
                DDCtl = dlg.AddDropDownControl("Name", Core.Resources.Name, New DatabasesDataView(""), True, False, False, True)
                DDCtl.Code = BOS.DatabaseName
            End If
            dlg.AddStringControl("Comment", Core.Resources.Comment, 50, True)
            ' Validation runs when the dialog is confirmed, so a database that is missing on
            ' ServerName is rejected before any backup starts.
            AddHandler dlg.WindowValidation, AddressOf AddValidation

            If dlg.ShowDialog() Then
                Dim dbName As String = CType(dlg.Value("Name"), String)
                ' The base name joins the database name, the date and the time with spaces and
                ' carries no extension, which is why the grid update below appends
                ' CommonConstants.BackupsExtension.
                Dim FileName As String = dbName + " " + Date.Now.FormatYYYYMMDD() + " " + Date.Now.FormatHHMMSS
                ' True selects backup mode and passes the entered comment; Restore calls the same
                ' window with False and no comment.
                Dim BRP As New BackupRestoreProgressWindow(BOS, ServerName, dbName, DataProvider.BackupPath, FileName, True, CStr(dlg.Value("Comment")))
                BRP.ShowDialog()
                If CurrentViewPanel IsNot Nothing Then
                    CurrentViewPanel.Update(FileName + CommonConstants.BackupsExtension, True)
                End If

            End If
            dlg = Nothing
        End Sub

        ''' <summary>
        ''' Checks that the focused row's file exists on ServerName, then asks for confirmation with
        ''' No as the default answer. It deletes the file through a connection to the master
        ''' database on that server, passes Nothing to UpdateDBLastBackupDate for the row's
        ''' database, and refreshes that row in the grid.
        ''' </summary>
        Public Overrides Sub Delete()
            If CurrentViewPanel IsNot Nothing Then
                Dim FocusedRow As BackupsRow = CType(CurrentViewPanel.FocusedRow(), BackupsRow)
                If FocusedRow IsNot Nothing Then
                    Dim DataProvider As BackupsDataProvider = CType(Me.DataProvider, BackupsDataProvider)
                    If Not BOS.CS().FileExists(ServerName, DataProvider.BackupPath + "\" + FocusedRow.FileName) Then
                        Throw New ASException(String.Format(Core.Resources.ErrFileIsntExists, DataProvider.BackupPath, FocusedRow.FileName))
                    End If
                    If MessageBox.Show(Core.Resources.ConfirmBckpDel, CommonConst.ProgramName(),
                                    MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then

                        ' The connection is opened against master on the selected server and
                        ' disposed before the last-backup date is updated.
                        Using con As SqlConnection = BOS.ConnectionManager.CreateConnection("master", ServerName, False)
                            BOS.CS.DeleteBackupFile(con, DataProvider.BackupPath + "\" + FocusedRow.FileName)
                        End Using
                        BOS.CS.UpdateDBLastBackupDate(FocusedRow.DBName, Nothing)
                        CurrentViewPanel.Update(FocusedRow.FileName, True)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Bulk form of Delete: one confirmation covers every selected row, one master connection
        ''' is reused for all deletions, and a wait cursor shows while they run.
        ''' </summary>
        Private Sub DeleteSelectedBackups()
            If CurrentViewPanel IsNot Nothing Then
                Dim DataProvider As BackupsDataProvider = CType(Me.DataProvider, BackupsDataProvider)
                If MessageBox.Show(Core.Resources.ConfirmSelectedRowsDelete, CommonConst.ProgramName(),
                                   MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                Mouse.OverrideCursor = Cursors.Wait
                With DataProvider
                    Using con As SqlConnection = BOS.ConnectionManager.CreateConnection("master", ServerName, False)
                        For Each r As BackupsRow In CurrentViewPanel.GetSelectedRows(Of BackupsRow)()
                            ' Each file is checked just before its own deletion, so a missing file
                            ' throws and stops the loop, while files deleted earlier in the loop
                            ' stay deleted.
                            If Not BOS.CS().FileExists(con, .BackupPath & "\" & r.FileName) Then
                                Throw New ASException(String.Format(Core.Resources.ErrFileIsntExists, .BackupPath, r.FileName))
                            End If
                            BOS.CS().DeleteBackupFile(con, .BackupPath & "\" & r.FileName)
                            BOS.CS.UpdateDBLastBackupDate(r.DBName, Nothing)
                            CurrentViewPanel.Update(r.FileName, True)
                        Next
                    End Using
                End With
                Mouse.OverrideCursor = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Restores the focused backup after checks that depend on which database it belongs to,
        ''' asks for confirmation, and then compares database and program versions.
        ''' </summary>
        Private Sub Restore()
            If CurrentViewPanel IsNot Nothing Then
                Dim FocusedRow As BackupsRow = CType(CurrentViewPanel.FocusedRow(), BackupsRow)
                If FocusedRow IsNot Nothing Then
                    Dim DataProvider As BackupsDataProvider = CType(Me.DataProvider, BackupsDataProvider)
                    Dim Message As String = ""
                    With FocusedRow
                        ' Backups of AccMaster60, compared without regard to case, only need
                        ' ServerName to match BOS.MasterSQLServer, and they get their own
                        ' confirmation text.
                        If .DBName.ToUpper = "AccMaster60".ToUpper Then
                            If ServerName.Trim().ToUpper <> BOS.MasterSQLServer.Trim().ToUpper() Then
                                Throw New ASException(String.Format(Core.Resources.BackupAndDBOnDiffServers, "AccMaster60"))
                            End If
                            Message = String.Format(Core.Resources.RestoreAccdMasterDB, "AccMaster60")
                        Else
                            ' Any other backup can only be restored over the session's own
                            ' database on the session's own server, and only if the file is
                            ' present in BackupPath. Each failed check throws ASException before
                            ' the prompt appears.
                            If .DBName.ToUpper <> BOS.DatabaseName.ToUpper Then
                                Throw New ASException(String.Format(Core.Resources.CantRestoreDBFrAnDB, .DBName))
                            End If
                            If ServerName.Trim().ToUpper <> BOS.SqlServer.Trim().ToUpper() Then
                                Throw New ASException(String.Format(Core.Resources.BackupAndDBOnDiffServers, .DBName))
                            End If
                            If Not BOS.CS().FileExists(ServerName, DataProvider.BackupPath + "\" + .FileName) Then
                                Throw New ASException(String.Format(Core.Resources.ErrFileIsntExists, DataProvider.BackupPath, .FileName))
                            End If
                            Message = String.Format(Core.Resources.DBCurDataRemove, BOS.DatabaseName)
                        End If

                        If MessageBox.Show(Message, CommonConst.ProgramName(),
                                           MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                            ' False selects restore mode; the row's database name and file name
                            ' say what to restore from where.
                            Dim DBRP As New BackupRestoreProgressWindow(BOS, ServerName, FocusedRow.DBName, DataProvider.BackupPath, FocusedRow.FileName, False)
                            DBRP.ShowDialog()
                        End If
                        ' Runs whether or not the restore was confirmed. If
                        ' BOS.CoreParams.DBVersion differs from DBManager.DBVersion in either
                        ' direction, the user is told which side is older and is logged out; for
                        ' example, 5 against 6 shows the older-database message. Equal versions
                        ' keep the session open.
                        Dim CurDBVersion As Integer = BOS.CoreParams.DBVersion
                        If CurDBVersion < DBManagement.DBManager.DBVersion Then
                            MessageBox.Show(String.Format(Core.Resources.DBVersOlderThenExeVers, CurDBVersion, DBManagement.DBManager.DBVersion) & vbCr & Core.Resources.LoginAgain, CommonConst.ProgramName(), MessageBoxButton.OK)
                            Settings.HostingEnvironment.LogOut(False)
                        ElseIf CurDBVersion > DBManagement.DBManager.DBVersion Then
                            MessageBox.Show(String.Format(Core.Resources.ExeVersOlderThenDBVers, DBManagement.DBManager.DBVersion, CurDBVersion),
                                   CommonConst.ProgramName(), MessageBoxButton.OK)
                            Settings.HostingEnvironment.LogOut(False)

                        End If
                    End With
                End If
            End If
        End Sub

        ''' <summary>
        ''' Copies the focused row's file name, database name, caption and compressed size into an
        ''' export request, then opens the transfer window against ServerName only if a non-blank
        ''' access token was obtained; the menu item exists only while a row is focused.
        ''' </summary>
        Private Sub ExportToDropBox()
            If CurrentViewPanel IsNot Nothing Then
                Dim FocusedRow As BackupsRow = CType(CurrentViewPanel.FocusedRow(), BackupsRow)
                Dim Request As New QuataVik.Core.BackupRestore.Request(QuataVik.Core.BackupRestore.RequestModes.ExportToDropBox)
                Request.FileName = FocusedRow.FileName
                Request.DBName = FocusedRow.DBName
                Request.DBCaption = FocusedRow.Caption

                Request.CompSize = FocusedRow.CompSize
                Dim AccessToken As String = DropBoxBrowserLoginWindow.GetAccessToken(BOS, "YOUR_DROPBOX_APP_KEY")
                If Not (String.IsNullOrWhiteSpace(AccessToken)) Then
                    Dim DropBoxTransferProgressWindow As New DropBoxTransferProgressWindow(ServerName, Request) With {.AccessToken = AccessToken}
                    DropBoxTransferProgressWindow.ShowDialog()
                End If
            End If
        End Sub

        ''' <summary>
        ''' After a successful Dropbox login, shows the account's files in a modal browser and
        ''' imports the chosen file into ServerName's backups.
        ''' </summary>
        Private Sub ImportFromDropBox()
            Dim DropBoxBrowserLoginWindow As New DropBoxBrowserLoginWindow("YOUR_DROPBOX_APP_KEY")
            If DropBoxBrowserLoginWindow.ShowDialog Then
                Dim DropBoxFilesDataView As New DropBoxFilesDataView(DropBoxBrowserLoginWindow.AccessToken)
                Dim mb As New ModalBrowser(DropBoxFilesDataView, False)
                mb.Owner = Settings.HostingEnvironment
                mb.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                If mb.Show() Then
                    Dim Request As New QuataVik.Core.BackupRestore.Request(QuataVik.Core.BackupRestore.RequestModes.ImportFromDropBox)
                    ' The browser's selected index is used to read the chosen entry back from its
                    ' data view; its Name and Size fill the request.
                    Dim Row As DropBoxFilesDataProvider.DataRow = DirectCast(mb.DataView.Data.Item(mb.SelectedRowIndex), DropBoxFilesDataProvider.DataRow)
                    Request.FileName = Row.Name
                    Request.CompSize = Row.Size
                    Dim ImportFromDropBoxTransferProgressWindow As New DropBoxTransferProgressWindow(ServerName, Request) With {.AccessToken = DropBoxBrowserLoginWindow.AccessToken}
                    ImportFromDropBoxTransferProgressWindow.ShowDialog()
                    'after successfull import add row to table
                    If CurrentViewPanel IsNot Nothing Then
                        ' The grid is refreshed by the imported file's Dropbox name, so that name
                        ' is expected to be the file name on the server.
                        CurrentViewPanel.Update(Row.Name, True)
                    End If
                End If
            End If

        End Sub


        ''' <summary>
        ''' Copies the focused backup from the server to a local path the user chooses; the dialog
        ''' is filtered to the backup extension and starts with the row's file name.
        ''' </summary>
        Private Sub SaveAs()
            If CurrentViewPanel IsNot Nothing Then
                Dim FocusedRow As BackupsRow = CType(CurrentViewPanel.FocusedRow(), BackupsRow)
                If FocusedRow IsNot Nothing Then
                    Dim DataProvider As BackupsDataProvider = CType(Me.DataProvider, BackupsDataProvider)
                    Dim fileName As String = FocusedRow.FileName
                    Dim sfd As New Microsoft.Win32.SaveFileDialog()
                    sfd.DefaultExt = CommonConstants.BackupsExtension
                    sfd.Filter = "Backup Files (" & CommonConstants.BackupsExtension & ")|*" & CommonConstants.BackupsExtension
                    sfd.FileName = fileName

                    If sfd.ShowDialog() Then
                        ' False sets the transfer direction from the server to the local file;
                        ' ImportFile passes True for the opposite direction.
                        Dim FileTransferProgressWindow As New FileTransferProgressWindow(fileName, sfd.FileName, DataProvider, False)
                        FileTransferProgressWindow.ShowDialog()
                    End If
                    sfd = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Uploads a local backup file into BackupPath on ServerName and adds it to the grid under
        ''' its bare file name.
        ''' </summary>
        Private Sub ImportFile()
            Dim DataProvider As BackupsDataProvider = CType(Me.DataProvider, BackupsDataProvider)
            Dim ofd As New OpenFileDialog()
            ofd.DefaultExt = CommonConstants.BackupsExtension
            ofd.Filter = "Backup Files (" & CommonConstants.BackupsExtension & ")|*" & CommonConstants.BackupsExtension
            If ofd.ShowDialog() Then
                ' A file with the same name already in BackupPath stops the import with
                ' ASException before any transfer starts.
                If BOS.CS().FileExists(ServerName, DataProvider.BackupPath + "\" + ofd.SafeFileName) Then
                    Throw New ASException(String.Format(Core.Resources.FileAlreadyExists, DataProvider.BackupPath + "\" + ofd.SafeFileName))
                End If
                Dim FileTransferProgressWindow As New FileTransferProgressWindow(ofd.FileName, ofd.SafeFileName, DataProvider, True)
                FileTransferProgressWindow.ShowDialog()
                'after successfull import add row to table
                If CurrentViewPanel IsNot Nothing Then
                    ' SafeFileName is the chosen file's name without its folder, matching the name
                    ' under which it was stored on the server.
                    CurrentViewPanel.Update(ofd.SafeFileName, True)
                End If
            End If
            ofd = Nothing
        End Sub

        ''' <summary>
        ''' Any exception, including the not-found one thrown here, is reported through
        ''' Settings.ErrorHandler, marks the dialog invalid and moves focus to the Name control, so
        ''' the dialog stays open for another choice.
        ''' </summary>
        Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim dbName As String = CType(dialog.Value("Name"), String)
                If Not BOS.DBManager.ExistDB(dbName, ServerName) Then
                    Throw New ASException(String.Format(Core.Resources.ErrFileIsntExists, Core.Resources.Databases, dbName))
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Name")
            End Try
        End Sub

        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Int16
            Return 500
        End Function

        ''' <summary>
        ''' Used when this view is a drop-down source: the row at Index gives its FileName as the
        ''' value and its Caption as the comment.
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).FileName
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption
        End Function

    End Class
End Namespace
