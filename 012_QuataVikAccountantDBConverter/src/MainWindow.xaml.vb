' The window connects to a database server, lists its legacy BookKeeper databases, proposes a name
' for the converted copy and runs the conversion on a background worker. Connecting builds a
' DBManager from the server text, and its database list feeds the combo box. The selected entry
' then drives the proposed name, the size label and the name validation. Converting validates the
' name, drops an existing destination once the user confirms, and calls the manager from DoWork.
' Progress events and all messages go through AddToLog, which hands rows to the UI dispatcher,
' while SetFormMode keeps the controls and the mode field in step.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.DBManagement
Imports QuataVik.Core.ConnectionManagment
Imports QuataVik.Core.DBManagement
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Core
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class MainWindow

    ''' <summary>
    ''' Declared WithEvents so that ConvertProgress reaches DBManager_ConvertProgress. It is
    ''' replaced with a new manager on each connect.
    ''' </summary>
    Private WithEvents DBManager As QuataVik.Accountant.BusinessObjects.DBManagement.DBManager
    ''' <summary>
    ''' Several handlers index this list with ComboBoxDatabases.SelectedIndex, so it must stay the
    ''' combo box's ItemsSource in the same order.
    ''' </summary>
    Private oldDBList As List(Of AvailableDatabase)
    Private LogRows As New BindingList(Of LogRow)
    Private WithEvents worker As BackgroundWorker
    ''' <summary>
    ''' These three fields are filled on the UI thread in ConvertButton_Click before RunWorkerAsync,
    ''' so DoWork reads plain strings instead of touching controls from the worker thread.
    ''' </summary>
    Private SourceDBName As String
    Private DestinationDBName As String
    Private DBCaption As String
    ''' <summary>
    ''' Kept by SetFormMode and read by MainWindow_Closing.
    ''' </summary>
    Private mode As WindowMode
    Private ConvertMode As SourceMode

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' ConvertMode is set before any handler reads it; it chooses the title, the name pattern
        ' and which conversion calls run.
        ConvertMode = SourceMode.BookKeeper
        If ConvertMode = SourceMode.BookKeeper Then
            Title = BusinessObjects.Resources.Resources.BKDatabaseConverter
        Else
            Title = Core.Resources.DatabaseConverter
        End If
        LayoutItemServer.Label = Core.Resources.Server
        LayoutItemDatabase.Label = Core.Resources.Database
        LayoutItemConvertedDBName.Label = Core.Resources.ConvertedDBName
        ConnectButton.Content = Core.Resources.Connect
        ConvertButton.Content = Core.Resources.ConvertDB
        LayoutGroupConvertLog.Header = Core.Resources.ConverterLog

        ' Matches the 20-character cut in GetNewDBName.
        DBName.MaxLength = 20
        LogGrid.ItemsSource = LogRows
        ' One worker is reused for every conversion; SetFormMode disables ConvertButton while it
        ' runs, so RunWorkerAsync is not called twice at once.
        worker = New BackgroundWorker
        DBServer.Text = ConfigReader.DBServer
        SetFormMode(WindowMode.Disconnected)
    End Sub
    Private Sub ConnectButton_Click(sender As Object, e As RoutedEventArgs) Handles ConnectButton.Click
        Try
            ' One button both connects and disconnects; SetFormMode sets its Content, and that
            ' text decides the branch.
            If ConnectButton.Content = Core.Resources.Connect Then
                If Not String.IsNullOrWhiteSpace(DBServer.Text) Then
                    With New BusinessObjectsServer(DBServer.Text)
                        DBManager = .DBManager
                        If ConvertMode = SourceMode.BookKeeper Then
                            oldDBList = DBManager.GetBookKeeperDatabases
                        End If
                        ComboBoxDatabases.ItemsSource = oldDBList
                        ' With no databases found, the form stays Disconnected and nothing is
                        ' logged.
                        If oldDBList.Count > 0 Then
                            SetFormMode(WindowMode.Connected)
                            AddToLog(Core.Resources.Connected)
                            ComboBoxDatabases.SelectedIndex = 0
                            DBName.EditValue = GetNewDBName(oldDBList(0).Name)
                            GetDatabaseSize(oldDBList(0).Name)
                            ComboBoxDatabases.Focus()
                        End If
                    End With
                End If
            Else
                ' Disconnecting swaps in an empty list rather than Nothing; the DBManager
                ' reference is kept until the next connect.
                oldDBList = New List(Of AvailableDatabase)
                ComboBoxDatabases.ItemsSource = oldDBList
                DBName.EditValue = ""
                SetFormMode(WindowMode.Disconnected)
                AddToLog(Core.Resources.Disconnected)
            End If
        Catch ex As Exception
            AddToLog(ex.Message, True)
        End Try
    End Sub
    Private Sub AddToLogInner(row As LogRow)
        ' A new row whose non-empty tag equals the last row's tag replaces that row and keeps its
        ' Date. For example, progress messages tagged "T" at 10:00 and 10:01 leave one row dated
        ' 10:00 that shows the newer text.
        If LogRows.Count > 0 AndAlso row.Tag <> "" AndAlso LogRows(LogRows.Count - 1).Tag = row.Tag Then
            row.Date = LogRows(LogRows.Count - 1).Date
            LogRows(LogRows.Count - 1) = row
        Else
            LogRows.Add(row)
            ' Focus moves to the appended row so the grid scrolls to the newest entry; a replaced
            ' row is not refocused.
            Dim rh As Integer = LogGrid.GetRowHandleByVisibleIndex(LogRows.Count - 1)
            LogView.MoveFocusedRow(LogGrid.GetRowVisibleIndexByHandle(rh))
        End If
    End Sub
    Private Sub AddToLog(msg As String, Optional [Error] As Boolean = False, Optional tag As String = "")
        Dim row As New LogRow With {.Date = Now, .Message = msg, .Error = [Error], .Tag = tag}
        ' Invoke runs synchronously on the UI thread at Render priority. Callers on the worker
        ' thread, such as DoWork and ConvertProgress, therefore wait until the row is in the grid.
        Dispatcher.Invoke(New Action(Of LogRow)(AddressOf AddToLogInner), DispatcherPriority.Render, row)
    End Sub
    Private Sub ComboBoxDatabases_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles ComboBoxDatabases.EditValueChanged
        Dim CurrentDBName As String = oldDBList(ComboBoxDatabases.SelectedIndex).Name
        DBName.EditValue = GetNewDBName(CurrentDBName)
        Try
            GetDatabaseSize(CurrentDBName)
        Catch ex As Exception
            AddToLog(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' For example, " MyBooks " becomes "Acc_MyBooks". A 19-character source name gives 23
    ''' characters, which are cut to the first 20 to fit DBName.MaxLength.
    ''' </summary>
    Private Function GetNewDBName(OldDBName As String) As String
        Dim res As String
        If ConvertMode = SourceMode.BookKeeper Then
            res = "Acc_" & OldDBName.Trim
        Else
            res = OldDBName.Trim & "_70"
        End If
        If Len(res) > 20 Then
            res = Strings.Left(res, 20)
        End If
        Return res
    End Function
    Private Sub GetDatabaseSize(DataBaseName As String)
        ' The label is cleared first, so it stays empty for a blank name or when the size lookup
        ' throws.
        DBSize.Label = ""
        If Not String.IsNullOrWhiteSpace(DataBaseName) Then
            DBSize.Label = DBManager.GetOldDatabaseSize(DataBaseName)
        End If
    End Sub

    Private Sub DBName_Validate(sender As Object, e As ValidationEventArgs) Handles DBName.Validate
        Dim val As String = DirectCast(e.Value, String)
        If String.IsNullOrWhiteSpace(val) Then
            e.IsValid = False
            e.ErrorContent = Core.Resources.FieldIsEmptyWithoutName
        Else
            val = val.Trim
            ' A destination equal to the source name is rejected. Only the typed value is trimmed
            ' before the comparison, not the listed name.
            If val = oldDBList(ComboBoxDatabases.SelectedIndex).Name Then
                e.IsValid = False
                e.ErrorContent = Core.Resources.InvalidDatabaseName
            End If
        End If
    End Sub
    Private Sub ConvertButton_Click(sender As Object, e As RoutedEventArgs) Handles ConvertButton.Click
        Try
            ' DoValidate raises DBName_Validate, so an empty name or the source's own name stops
            ' here.
            If Not DBName.DoValidate Then
                DBName.Focus()
                Exit Sub
            End If
            SourceDBName = oldDBList(ComboBoxDatabases.SelectedIndex).Name
            DBCaption = oldDBList(ComboBoxDatabases.SelectedIndex).Caption
            DestinationDBName = Trim(DBName.EditValue)
            ' An existing destination needs an explicit Yes, and the dialog defaults to No. The
            ' drop runs on the UI thread before the worker starts; if it throws, the catch returns
            ' the form to Connected.
            If DBManager.ExistDB(DestinationDBName, "") Then
                Dim caption As String = Core.Resources.DatabaseConverter
                If ConvertMode = SourceMode.BookKeeper Then
                    caption = BusinessObjects.Resources.Resources.BKDatabaseConverter
                End If
                If DXMessageBox.Show(Core.Resources.DatabaseAlreadyExistsContinue, caption, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then
                    Exit Sub
                End If
                SetFormMode(WindowMode.Converting)
                DBManager.DropDB(DestinationDBName, "")
            Else
                SetFormMode(WindowMode.Converting)
            End If
            worker.RunWorkerAsync()
        Catch ex As Exception
            AddToLog(ex.Message, True)
            SetFormMode(WindowMode.Connected)
        End Try
    End Sub
    Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles worker.DoWork
        Try
            ' Culture is per thread, so the worker thread gets its own setting before any messages
            ' are formatted.
            Core.SettingsHelper.SetCurrentThreadCulture("KA-GE")
            AddToLog(String.Format(Core.Resources.DatabaseConvertionStarted, SourceDBName))
            ' The master database is converted only when AccMaster60 is missing, and the log shows
            ' that step under the name BKMaster60.
            If Not DBManager.ExistDB("AccMaster60", "") AndAlso ConvertMode = SourceMode.BookKeeper Then
                AddToLog(String.Format(Core.Resources.DatabaseConvertionStarted, "BKMaster60"))
                DBManager.BookKeeperConvertAccMasterDB(False)
                AddToLog(String.Format(Core.Resources.DatabaseConvertionFinished, "BKMaster60"))
            End If
            If ConvertMode = SourceMode.BookKeeper Then
                DBManager.ConvertBookKeeperDB(SourceDBName, DestinationDBName, DBCaption)
            End If
            AddToLog(String.Format(Core.Resources.DatabaseConvertionFinished, SourceDBName))
        Catch ex As Exception
            AddToLog(ex.Message, True)
        End Try
    End Sub
    Private Sub worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        ' Returns the form to Connected after every run, including failed ones.
        SetFormMode(WindowMode.Connected)
    End Sub
    ''' <summary>
    ''' Sets the enabled state and visibility of each control for the given mode, then records the
    ''' mode so closing can be refused while converting.
    ''' </summary>
    Private Sub SetFormMode(mode As WindowMode)
        Select Case mode
            Case WindowMode.Disconnected
                DBServer.IsEnabled = True
                ComboBoxDatabases.IsEnabled = False
                DBName.IsEnabled = False
                ConvertButton.IsEnabled = False
                ConnectButton.IsEnabled = True
                ConnectButton.Content = Core.Resources.Connect
                ProgressBar.Visibility = Visibility.Collapsed
                DBSize.Visibility = Visibility.Hidden
                DBSize.Label = ""
            Case WindowMode.Connected
                DBServer.IsEnabled = False
                ComboBoxDatabases.IsEnabled = True
                DBName.IsEnabled = True
                ConvertButton.IsEnabled = True
                ConnectButton.IsEnabled = True
                ProgressBar.Visibility = Visibility.Collapsed
                DBSize.Visibility = Visibility.Visible
                DBSize.Label = ""
                ConnectButton.Content = Core.Resources.Disconnect
            Case WindowMode.Converting
                DBServer.IsEnabled = False
                ComboBoxDatabases.IsEnabled = False
                DBName.IsEnabled = False
                ConvertButton.IsEnabled = False
                ConnectButton.IsEnabled = False
                ProgressBar.Visibility = Visibility.Visible
                DBSize.Visibility = Visibility.Collapsed
                DBSize.Label = ""
        End Select
        Me.mode = mode
    End Sub
    ''' <summary>
    ''' The tag is passed on so that repeated progress messages for one step update a single log row
    ''' instead of adding new ones.
    ''' </summary>
    Private Sub DBManager_ConvertProgress(msg As String, tag As String) Handles DBManager.ConvertProgress
        AddToLog(msg, tag:=tag)
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Closing is refused while a conversion runs, so the worker is not abandoned
        ' mid-conversion.
        If mode = WindowMode.Converting Then e.Cancel = True
    End Sub
    Private Enum WindowMode
        Disconnected
        Connected
        Converting
    End Enum

    Private Enum SourceMode
        BookKeeper
        Accountant
    End Enum
End Class
