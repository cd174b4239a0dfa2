' Lists the accounting databases of a server in a grid and lets an administrator create, copy,
' edit, view, delete, restore, reindex, inspect and re-point them. Add, CreateCopy, Edit and View
' all open a DatabaseWindow with an AccountingDatabase keyed by the row's Name and the
' DatabasesDataProvider built in the constructor. The context menu holds per-row tools, plus a
' report group when two or more rows are selected; each report first checks that every selected
' database matches BOS.Params.DBVersion. Dialog handlers share state through fields:
' RestoreDatabase fills ServerName, BackupDirectory and DD_Backup for BrowseButton_Click, and
' MoveDBToAnotherServer fills TE_ServerName for CheckConnectionButton_Click, so those handlers
' rely on their dialog having been built first.
Imports QuataVik.Core.Directories
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports System.IO
Imports Microsoft.Win32
Imports QuataVik.Core
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.LayoutControl
Imports MessageBox = QuataVik.Core.UI.MessageBox

Namespace Directories
    Public Class DatabasesDataView
        Inherits DataView(Of DatabasesRow, BusinessObjectsServerBase)

#Region "Variables"
        ''' <summary>
        ''' Backup drop-down built in RestoreDatabase; BrowseButton_Click writes the chosen file
        ''' name into its Code, so it is only meaningful while the restore dialog is open.
        ''' </summary>
        Private DD_Backup As DropDownControl

        ''' <summary>
        ''' WithEvents lets the Handles clause on BrowseButton_Click bind; each RestoreDatabase call
        ''' assigns a new ButtonInfo, which moves the handler to the newest button.
        ''' </summary>
        Private WithEvents BrowseButton As ButtonInfo

        ''' <summary>
        ''' Taken from the focused row in RestoreDatabase before its dialog opens, so the browse
        ''' handler checks and imports files on the same server that will be restored.
        ''' </summary>
        Private ServerName As String
        ''' <summary>
        ''' Resolved once per restore via GetBackupDirectory; both the existence check and the
        ''' import target are built as this directory plus a backslash plus the file name.
        ''' </summary>
        Private BackupDirectory As String

        ''' <summary>
        ''' Server text box of the move dialog, read by CheckConnectionButton_Click; it is replaced
        ''' on every MoveDBToAnotherServer call.
        ''' </summary>
        Private TE_ServerName As TextEditExt

        ''' <summary>
        ''' WithEvents so CheckConnectionButton_Click stays attached to whichever button the latest
        ''' move dialog created.
        ''' </summary>
        Private WithEvents BE_CheckConnection As System.Windows.Controls.Button
#End Region

        ''' <summary>
        ''' Both optional arguments go straight to the provider factory, so an empty ServerName and
        ''' False are what a parameterless construction passes on. The grid shows Name, which every
        ''' action below uses as the key for the database, and Caption as its comment.
        ''' </summary>
        Public Sub New(Optional ServerName As String = "", Optional ShowAccMaster As Boolean = False)
            MyBase.New
            DataProvider = BOS.Data.GetDatabasesDataProvider(ServerName, ShowAccMaster)

            With Columns
                .Add("Name", Core.Resources.Name)
                .Add("Caption", Core.Resources.Comment)
            End With

        End Sub

        Public Overrides Function Caption() As String
            Return Core.Resources.Databases
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Databases"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "AdminTools_Databases"
            End Get
        End Property

        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Applies the ascending Name sort only when the panel has no sort, so a sort the user
        ''' chose is kept across reloads.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("Name") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' The demo check runs before any database object is built. Access is granted for the
        ''' current user on the new object before the window opens, and the final False marks this
        ''' as a plain new database, unlike CreateCopy.
        ''' </summary>
        Public Overrides Sub Add()
            BOS.CS.CheckForDemo(CommonConst.DemoCheck.DB)

            Dim ad As New AccountingDatabase(BOS)
            ad.GrantAccessForCurrentUser()
            Dim dw As New DatabaseWindow(DialogWindowMode.NewMode, ad, DirectCast(DataProvider, BusinessObjects.Directories.DatabasesDataProvider), False)
            dw.Invoke()

        End Sub

        ''' <summary>
        ''' Loads the focused database by name, clones it and opens the clone in NewMode with True
        ''' as the last argument, so the window receives a copy rather than the stored record;
        ''' nothing happens when no row is focused.
        ''' </summary>
        Public Overrides Sub CreateCopy()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            Dim drow As DatabasesRow = CType(CurrentViewPanel.FocusedRow, DatabasesRow)
            If drow IsNot Nothing Then
                BOS.CS.CheckForDemo(CommonConst.DemoCheck.DB)
                Dim ad As AccountingDatabase = (New AccountingDatabase(BOS, drow.Name)).Clone
                Dim dw As New DatabaseWindow(DialogWindowMode.NewMode, ad, DirectCast(DataProvider, BusinessObjects.Directories.DatabasesDataProvider), True)
                dw.Invoke()
            End If
        End Sub

        ''' <summary>
        ''' Edit and View differ only in the DialogWindowMode they pass; neither runs the demo
        ''' check.
        ''' </summary>
        Public Overrides Sub Edit()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            Dim drow As DatabasesRow = CType(CurrentViewPanel.FocusedRow, DatabasesRow)
            If drow IsNot Nothing Then
                Dim ad As New AccountingDatabase(BOS, drow.Name)
                Dim dw As New DatabaseWindow(DialogWindowMode.EditMode, ad, DirectCast(DataProvider, BusinessObjects.Directories.DatabasesDataProvider), False)
                dw.Invoke()
            End If
        End Sub

        Public Overrides Sub View()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            Dim drow As DatabasesRow = CType(CurrentViewPanel.FocusedRow, DatabasesRow)
            If drow IsNot Nothing Then
                Dim ad As New AccountingDatabase(BOS, drow.Name)
                Dim dw As New DatabaseWindow(DialogWindowMode.ViewMode, ad, DirectCast(DataProvider, BusinessObjects.Directories.DatabasesDataProvider), False)
                dw.Invoke()
            End If
        End Sub

        ''' <summary>
        ''' The text ValidateDelete leaves in ErrorString becomes the Yes/No prompt, and No is the
        ''' default answer. On Yes, the database itself is dropped first, then its list entry and
        ''' its user links are removed in one transaction on the master connection.
        ''' </summary>
        Public Overrides Sub Delete()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            Dim drow As DatabasesRow = CType(CurrentViewPanel.FocusedRow, DatabasesRow)
            If drow IsNot Nothing Then
                Dim Dp As BusinessObjects.Directories.DatabasesDataProvider = DirectCast(DataProvider, BusinessObjects.Directories.DatabasesDataProvider)
                Dim ErrorString As String = ""
                Dp.ValidateDelete(drow.ServerName, drow.Name, ErrorString)
                If MessageBox.Show(ErrorString, CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    Try
                        ' The drop is issued before and outside the transaction below, so the
                        ' rollback covers only the two delete calls.
                        BOS.DBManager.DropDB(drow.Name, drow.ServerName)

                        Using Conn As SqlConnection = BOS.ConnectionManager.CreateSQLMasterDBConnection()
                            Try
                                ' Both deletes share Conn and one transaction; on any failure the
                                ' transaction is rolled back and the exception rethrown to the
                                ' outer Catch, which reports it and skips the grid refresh.
                                BOS.BeginTrans(Conn)
                                ' drow.TS travels with the delete so the provider receives the row
                                ' version the grid last loaded.
                                Dp.DeleteFromDatabases(drow.Name, drow.TS, Conn)
                                Dp.DeleteFromUserDB(drow.Name, Conn)
                                BOS.CommitTrans(Conn)
                            Catch
                                BOS.RollBackTrans(Conn)
                                Throw
                            End Try
                        End Using

                        ' Refreshes the row by name only after both the drop and the commit
                        ' succeed.
                        CurrentViewPanel.Update(drow.Name, True)
                    Catch ex As Exception
                        Settings.ErrorHandler(ex)
                        Exit Sub
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Per-row tools are added only when a row has focus, and the report group only when
        ''' GetSelectedCount exceeds 1, so a single selection never shows consolidated reports.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            With CurrentViewPanel
                If Not IsNothing(.FocusedRow) Then
                    .AddContextFunction("ContextFunctions", "RestoreDatabase", Core.Resources.Restore, AddressOf RestoreDatabase, "", "", True, True)
                    .AddContextFunction("ContextFunctions", "ShowDatabaseSystemInfo", Core.Resources.DatabaseSystemInfo, AddressOf DatabaseSystemInfo, "", "", False, True)
                    .AddContextFunction("ContextFunctions", "ReIndex", Core.Resources.ReIndex, AddressOf ReIndex, "", "", False, True)
                    .AddContextFunction("ContextFunctions", "MoveDBToAnotherServer", Core.Resources.MoveDBToAnotherServer, AddressOf MoveDBToAnotherServer, "", "", False, True)

                    If .GetSelectedCount > 1 Then
                        .AddContextMenuGroup("Reports", Core.Resources.Reports, "")
                        ' ShowDatabaseReports runs here, while the menu is built, and returns a
                        ' closure holding the report kind; the selected rows are read later, when
                        ' the item is clicked.
                        .AddContextFunction("Reports", "Remains", BusinessObjects.Resources.Resources.Balance, ShowDatabaseReports(DataView.SyntheticAccountRemains), "report_16.png", "", False, True)
                        .AddContextFunction("Reports", "TurnOver", Core.Resources.TurnOver, ShowDatabaseReports(DataView.SynthAccTurnOvers), "report_16.png", "", False, True)
                        .AddContextFunction("Reports", "TransactionJournal", BusinessObjects.Resources.Resources.TransactionsJournal, ShowDatabaseReports(DataView.TransactionJournal), "report_16.png", "", False, True)

                        .AddContextSeparator("Reports")

                        .AddContextFunction("Reports", "PartnerRemains", BusinessObjects.Resources.Resources.OLAPPartRemains, ShowDatabaseReports(DataView.PartnersRemains), "report_16.png", "", False, True)
                        .AddContextFunction("Reports", "PartnersTurnOver", BusinessObjects.Resources.Resources.OLAPPartTurnOver, ShowDatabaseReports(DataView.PartnersTurnOver), "report_16.png", "", False, True)
                        .AddContextFunction("Reports", "PartnerTransactionJournal", BusinessObjects.Resources.Resources.OLAPPartEntries, ShowDatabaseReports(DataView.PartnersTransactionJournal), "report_16.png", "", False, True)

                        .AddContextSeparator("Reports")

                        .AddContextFunction("Reports", "MTAvailability", BusinessObjects.Resources.Resources.MatRepAvail, ShowDatabaseReports(DataView.MTAvailability), "report_16.png", "", False, True)
                        .AddContextFunction("Reports", "MTTurnOvers", BusinessObjects.Resources.Resources.MatRepTurnOver, ShowDatabaseReports(DataView.MTTurnOvers), "report_16.png", "", False, True)
                        .AddContextFunction("Reports", "MTOperationsJournal", BusinessObjects.Resources.Resources.MTOperationsJournal, ShowDatabaseReports(DataView.MTOperationsJournal), "report_16.png", "", False, True)

                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Throws when the focused database no longer exists on its server, before asking for
        ''' confirmation. The backup list is a BackupsDataView limited to the row's server, with an
        ''' extra search button for importing a local file.
        ''' </summary>
        Private Sub RestoreDatabase()
            Dim drow As DatabasesRow
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            drow = CType(CurrentViewPanel.FocusedRow, DatabasesRow)
            If drow Is Nothing Then
                Exit Sub
            End If
            If Not BOS.DBManager.ExistDB(drow.Name, drow.ServerName) Then
                Throw New ASException(String.Format(Core.Resources.DbNotExists, drow.Name))
            End If
            If MessageBox.Show(Core.Resources.ConfirmRestore, CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Dim DLG As New DialogWindow(Nothing) With {.Caption = Core.Resources.Restore}
                Dim DVBackup As New BackupsDataView With {.ServerName = drow.ServerName}

                DD_Backup = DLG.AddDropDownControl("Backup", Core.Resources.Backup, DVBackup, True, False, False, True, -1)

                ' Browse button add
                BrowseButton = New ButtonInfo
                BrowseButton.GlyphKind = DevExpress.Xpf.Editors.GlyphKind.Search
                DD_Backup.InnerCodeEdit.Buttons.Add(BrowseButton)

                ' Set before ShowDialog because BrowseButton_Click fires while the modal dialog is
                ' open and needs the server and its backup directory.
                ServerName = drow.ServerName
                BackupDirectory = BOS.CS.GetBackupDirectory(ServerName)
                If DLG.ShowDialog Then
                    ' Rejects any backup whose name contains "AccMaster60"; InStr is 1-based and
                    ' returns 0 when absent, so for "AccMaster60_a.bak" it returns 1 and the
                    ' restore stops.
                    If InStr(CStr(DLG.Value("Backup")), "AccMaster60") > 0 Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidMasterRestore, "AccMaster60"))
                    End If
                    If MessageBox.Show(String.Format(Core.Resources.DBCurDataRemove, drow.Name), CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        ' The progress window performs the restore from the chosen file in
                        ' BackupDirectory into the row's database on its server.
                        Dim BackupWindow As New BackupRestoreProgressWindow(BOS, drow.ServerName, drow.Name, BackupDirectory, CStr(DLG.Value("Backup")), False, "")
                        BackupWindow.ShowDialog()
                    End If
                    ' Only when the database belongs to the current session is its version
                    ' compared with the program's DBVersion. For example, 5 against 6 shows the
                    ' older-database message and logs out, 7 against 6 shows the older-program
                    ' message and logs out, and equal values continue.
                    If drow.Name = BOS.DatabaseName Then
                        Dim dbVersion As Integer = BOS.CoreParams.DBVersion
                        If dbVersion < DBManagement.DBManager.DBVersion Then
                            MessageBox.Show(String.Format(Core.Resources.DBVersOlderThenExeVers, dbVersion, DBManagement.DBManager.DBVersion) + vbCr + Core.Resources.LoginAgain, CommonConst.ProgramName(), MessageBoxButton.OK)
                            Settings.HostingEnvironment.LogOut(False)
                        ElseIf dbVersion > DBManagement.DBManager.DBVersion Then
                            MessageBox.Show(String.Format(Core.Resources.ExeVersOlderThenDBVers, DBManagement.DBManager.DBVersion, dbVersion), CommonConst.ProgramName(), MessageBoxButton.OK)
                            Settings.HostingEnvironment.LogOut(False)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lets the user pick a local backup file, copies it into the server's backup directory and
        ''' selects it in the drop-down. The wait cursor covers only the import.
        ''' </summary>
        Private Sub BrowseButton_Click(sender As Object, e As RoutedEventArgs) Handles BrowseButton.Click
            Dim PreviousName As String = ""
            Try
                Dim DP As BusinessObjects.Directories.DatabasesDataProvider = DirectCast(DataProvider, BusinessObjects.Directories.DatabasesDataProvider)
                Dim OFD As New OpenFileDialog With {.DefaultExt = CommonConstants.BackupsExtension, .Filter = "Backup Files (" & CommonConstants.BackupsExtension & ")|*" & CommonConstants.BackupsExtension}
                If OFD.ShowDialog Then
                    ' An existing file of the same name is not overwritten; the exception carries
                    ' the field "FileExists" so the Catch can select that existing backup instead.
                    If BOS.CS.FileExists(ServerName, BackupDirectory + "\" + OFD.SafeFileName) Then
                        PreviousName = OFD.SafeFileName
                        ' PreviousName is stored before the throw so the Catch knows which name to
                        ' put into the drop-down.
                        Throw New ASException(String.Format(Core.Resources.FileAlreadyExists, BackupDirectory + "\" + OFD.SafeFileName), "FileExists")
                    End If
                    Mouse.OverrideCursor = Cursors.Wait
                    DP.ImportBackupFile(ServerName, OFD.FileName, BackupDirectory + "\" + OFD.SafeFileName)
                    DD_Backup.Code = OFD.SafeFileName
                    Mouse.OverrideCursor = Nothing
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                ' Every error is reported, but the drop-down selection changes only for the
                ' FileExists case; other failures leave it as it was.
                If TypeOf ex Is ASException Then
                    If CType(ex, ASException).Field = "FileExists" Then
                        DD_Backup.Code = PreviousName
                    End If
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Asks whether to include statistics, then shows a report of size, free space, path and
        ''' version for the focused database.
        ''' </summary>
        Private Sub DatabaseSystemInfo()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            Dim DLG As New DialogWindow(Nothing)
            Dim PropName As String = "bControlName"
            Dim bStatistic As Boolean

            Dim drow As DatabasesRow = CType(CurrentViewPanel.FocusedRow, DatabasesRow)
            DLG.Caption = Core.Resources.DatabaseSystemInfo
            With DLG
                .AddBooleanControl(PropName, Core.Resources.ShowStatisticInfo, False)
            End With

            ' Comparison binds tighter than Not in VB, so this is Not (ShowDialog = False) and the
            ' report runs only when the dialog is accepted.
            If Not DLG.ShowDialog = False Then
                bStatistic = CBool(DLG.Value(PropName))
                If drow IsNot Nothing Then
                    Dim DatabaseName As String = drow.Name
                    Dim DbSize As String = ""
                    Dim UnallocatedSpace As String = ""
                    Dim ServerName As String = drow.ServerName
                    Dim DBFullPath As String = ""
                    Dim DbVersionNumber As String = ""
                    Dim DP As BusinessObjects.Directories.DatabasesDataProvider = DirectCast(DataProvider, BusinessObjects.Directories.DatabasesDataProvider)
                    ' The locals are handed to GetDatabaseSystemInfo and then copied into the
                    ' report, so whatever it leaves in them is what the report shows.
                    DP.GetDatabaseSystemInfo(DatabaseName, DbSize, UnallocatedSpace, ServerName, DBFullPath, DbVersionNumber)

                    Dim DatabaseSystemInfoReport As New DatabaseSystemInfoReport(bStatistic) With {.AllowRefresh = False, .DBName = DatabaseName, .DBSize = DbSize, .UnallocatedSpace = UnallocatedSpace, .ServerName = ServerName, .DBFullPath = DBFullPath, .DatabaseVersionNumber = DbVersionNumber}

                    If bStatistic Then
                        ' Statistics are gathered only when the checkbox was ticked, directly into
                        ' the report's directory, document and journal info.
                        DP.GetStatisticInfo(DatabaseName, ServerName, DatabaseSystemInfoReport.DirectoryInfo, DatabaseSystemInfoReport.DocumentsInfo, DatabaseSystemInfoReport.JournalsInfo)
                    End If

                    ' AllowRefresh is False because the figures are gathered once here, not by the
                    ' report.
                    DatabaseSystemInfoReport.Show(False, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reindexing requires the database to exist and its version to equal the program's
        ''' DBVersion exactly; for example, 7 against 8 throws before anything is shown. The
        ''' symbol-cleanup answer defaults to No and is passed to the progress window.
        ''' </summary>
        Private Sub ReIndex()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            Dim drow As DatabasesRow = CType(CurrentViewPanel.FocusedRow, DatabasesRow)
            If drow Is Nothing Then
                Exit Sub
            End If

            Dim DatabaseName As String = drow.Name
            If Not BOS.DBManager.ExistDB(DatabaseName, drow.ServerName) Then
                Throw New ASException(String.Format(Core.Resources.DbNotExists, DatabaseName))
            End If

            Dim databaseVersion As Integer = BOS.CSBase.GetDBVersionByDBName(drow.ServerName, DatabaseName)
            If Not databaseVersion = DBManagement.DBManager.DBVersion Then
                Throw New ASException(String.Format(Core.Resources.DifferentProgramAndDBVersions, DatabaseName, databaseVersion, DBManagement.DBManager.DBVersion))
            End If

            Dim DeleteIncorrectSymbols As Boolean = False
            If MessageBox.Show(Core.Resources.DeleteIncorrectSymbols, CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                DeleteIncorrectSymbols = True
            End If

            Dim NewRI As New ReindexProgressWindow(drow.ServerName, DatabaseName, DeleteIncorrectSymbols)
            NewRI.ShowDialog()
        End Sub

        ''' <summary>
        ''' Inside this class the name DataView resolves to this nested enum, not to the generic
        ''' base type, which needs two type arguments.
        ''' </summary>
        Private Enum DataView
            SyntheticAccountRemains
            SynthAccTurnOvers
            TransactionJournal
            PartnersRemains
            PartnersTurnOver
            PartnersTransactionJournal
            MTAvailability
            MTTurnOvers
            MTOperationsJournal
        End Enum

        ''' <summary>
        ''' Returns a click handler that reads the currently selected rows, runs the version check
        ''' and opens one report over all of them. A mismatch throws before any report opens. Both
        ''' journal entries use TransactionsJournalDataView and differ only in the first constructor
        ''' argument.
        ''' </summary>
        Private Function ShowDatabaseReports(dw As DataView) As ButtonClickFunction
            Return Sub()
                       If CurrentViewPanel Is Nothing Then
                           Exit Sub
                       End If
                       Dim DatabasesList As List(Of DatabasesRow) = CurrentViewPanel.GetSelectedRows(Of DatabasesRow)
                       CheckDatabaseVersionCompatibility(DatabasesList)
                       Select Case dw
                           Case DataView.SyntheticAccountRemains
                               Dim repVD = New SyntheticAccountsRemainsDataView(DatabasesList)
                               repVD.Show(False, True)
                           Case DataView.SynthAccTurnOvers
                               Dim repVD = New SyntheticAccountsTurnoversDataView(DatabasesList)
                               repVD.Show(False, True)
                           Case DataView.TransactionJournal
                               Dim TxJournal As New TransactionsJournalDataView(False, False, True, True, DatabasesList)
                               TxJournal.Show(False, True)
                           Case DataView.PartnersRemains
                               Dim OLAPRem As New PartnersRemainsDataView(False, Nothing, DatabasesList)
                               OLAPRem.Show(False, True)
                           Case DataView.PartnersTransactionJournal
                               Dim OLAPEntries As New TransactionsJournalDataView(True, False, True, True, DatabasesList)
                               OLAPEntries.Show(False, True)
                           Case DataView.PartnersTurnOver
                               Dim OLAPTurnOver As New PartnersTurnOverDataView(False, Nothing, DatabasesList)
                               OLAPTurnOver.Show(False, True)
                           Case DataView.MTAvailability
                               Dim repMTAv = New MTAvailabilityDataView(DatabasesList)
                               repMTAv.Show(False, True)
                           Case DataView.MTTurnOvers
                               Dim repMTTurnovers = New MTTurnOversDataView(DatabasesList)
                               repMTTurnovers.Show(False, True)
                           Case DataView.MTOperationsJournal
                               Dim MTOperationsJournal As New MTOperationsJournalDataView(DatabasesList)
                               MTOperationsJournal.Show(False, True)
                       End Select
                   End Sub
        End Function

        ''' <summary>
        ''' Opens a connection to each selected database and compares its stored version with
        ''' BOS.Params.DBVersion; the first mismatch throws, so no report opens unless every
        ''' database agrees. An empty list passes.
        ''' </summary>
        Private Sub CheckDatabaseVersionCompatibility(ByVal databasesList As List(Of DatabasesRow))
            Dim MASTERDBVERSION As Integer = BOS.Params.DBVersion

            For Each drow As DatabasesRow In databasesList
                Using Conn As SqlConnection = BOS.ConnectionManager.CreateConnection(drow.Name, drow.ServerName, False)
                    Using Command As SqlCommand = Conn.CreateCommand
                        Command.CommandType = CommandType.Text
                        ' Reads the PARAMS value stored under fPARID 2 from each database.
                        Command.CommandText = " SELECT fVALUE FROM PARAMS WHERE fPARID = " & 2
                        Dim Res As Object = Command.ExecuteScalar
                        ' AndAlso short-circuits, so the Int16 conversion never sees Nothing or
                        ' DBNull; a database with no such value passes the check. With a parameter
                        ' version of 12, a database returning 11 throws.
                        If Res IsNot Nothing AndAlso Not DBNull.Value.Equals(Res) AndAlso CType(Res, Int16) <> MASTERDBVERSION Then
                            Throw New ASException(BusinessObjects.Resources.Resources.DatabasesVersionsMustBeTheSame)
                        End If
                    End Using
                End Using
            Next
        End Sub

        ''' <summary>
        ''' Shows the focused database's current server in an editable box with a connection-test
        ''' button. On OK, only the server name stored for the row is changed, using the row's TS,
        ''' and the row is refreshed.
        ''' </summary>
        Private Sub MoveDBToAnotherServer()
            If CurrentViewPanel Is Nothing Then
                Exit Sub
            End If
            Dim drow As DatabasesRow = CType(CurrentViewPanel.FocusedRow, DatabasesRow)
            If drow Is Nothing Then
                Exit Sub
            End If
            Dim DLG As New DialogWindow(Nothing) With {.Caption = Core.Resources.MoveDBToAnotherServer, .Name = "MoveDBToAnotherServer", .HelpId = HelpID}
            Dim LG As LayoutGroup = DLG.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")

            TE_ServerName = DLG.AddStringControl(LG, "ServerName", Core.Resources.Server, 32, False, False)
            TE_ServerName.Text = drow.ServerName

            BE_CheckConnection = DLG.AddButton(LG, "CheckConnection", "", Core.Resources.CheckConnection, "", "", False, HorizontalAlignment.Left, 16, 16)
            ' Clears the label the layout item would show beside the button; CType throws if the
            ' button's parent is another type.
            CType(BE_CheckConnection.Parent, LayoutItemWithRequired).Label = ""

            If DLG.ShowDialog Then
                DirectCast(DataProvider, BusinessObjects.Directories.DatabasesDataProvider).EditServerName(drow.Name, CType(DLG.Value("ServerName"), String), drow.TS)
                CurrentViewPanel.Update(drow.Name, True)
            End If
        End Sub

        ''' <summary>
        ''' A blank server name does nothing. Any connection failure becomes a ConnectionFailed
        ''' message reported through ErrorHandler, so the click never lets an exception escape, and
        ''' the cursor is reset on both paths.
        ''' </summary>
        Private Sub CheckConnectionButton_Click(sender As Object, e As RoutedEventArgs) Handles BE_CheckConnection.Click
            If String.IsNullOrWhiteSpace(TE_ServerName.Text) Then Exit Sub

            Try
                Try
                    Mouse.OverrideCursor = Cursors.Wait
                    ' Opening and immediately disposing a connection to master on the typed server
                    ' is the whole test; nothing is queried.
                    BOS.ConnectionManager.CreateConnection("master", TE_ServerName.Text, False).Dispose()
                    Mouse.OverrideCursor = Nothing
                    MessageBox.Show(String.Format(Core.Resources.ConnectionEstablished, TE_ServerName.Text), BusinessObjects.Resources.Resources.ProgramName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                Catch
                    Mouse.OverrideCursor = Nothing
                    Throw New ASException(String.Format(Core.Resources.ConnectionFailed, TE_ServerName.Text))
                End Try
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

#Region " Overridable properties "
        ''' <summary>
        ''' Lets this view serve as a drop-down source, where Name is the value and Caption the
        ''' comment.
        ''' </summary>
        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns 20 as the value length used for drop-down values.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Int16
            Return 20
        End Function

        ''' <summary>
        ''' Index is a position in Data, so the value and comment come from the same row.
        ''' </summary>
        Protected Overrides Function ValueMember(Index As Integer) As String
            Return Data(Index).Name
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            Return Data(Index).Caption
        End Function
#End Region
    End Class
End Namespace
