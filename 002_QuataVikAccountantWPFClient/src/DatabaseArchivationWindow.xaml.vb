' Gathers a date plus two database names and comments, checks them, and then runs a
' DatabaseArchivationProcessor on a BackgroundWorker while its progress appears in a read-only log
' grid. The constructor builds the whole form and grid in code. Loaded fills in defaults and
' creates the worker that OkButton_Click later starts. Messages from the worker thread, from the
' processor's ArchivationProcess event and from caught exceptions all pass through AddToLog, which
' hands each row to the UI thread. SetReadOnly locks the inputs and both buttons for the run, and
' Closing refuses to close while the worker is busy.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid

Imports QuataVik.Core.UI

Partial Public Class DatabaseArchivationWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    ''' <summary>
    ''' Assigned in the Loaded handler rather than here, so OkButton_Click and the Closing handler
    ''' rely on Loaded having run first.
    ''' </summary>
    Private WithEvents worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' A new instance is built from the current inputs on every OK click; WithEvents lets
    ''' ArchivationProcessor_ArchivationProcess forward its messages to the log.
    ''' </summary>
    Private WithEvents ArchivationProcessor As BusinessObjects.DatabaseArchivationProcessor
    Private DC_Date As QuataVik.Core.UI.DateEditControl
    Private WithEvents TE_DBName1 As QuataVik.Core.UI.TextEditExt
    Private TE_DBComment1 As QuataVik.Core.UI.TextEditExt
    Private WithEvents TE_DBName2 As QuataVik.Core.UI.TextEditExt
    Private TE_DBComment2 As QuataVik.Core.UI.TextEditExt
    Private LogGrid As QuataVik.Core.UI.DocumentGridControl
    Private DateCol As QuataVik.Core.UI.DocumentGridColumn
    Private MessageCol As QuataVik.Core.UI.DocumentGridColumn
    Private LogView As TableView
    ''' <summary>
    ''' Backing list for LogGrid; rows are appended only on the UI thread, inside AddToLogInner.
    ''' </summary>
    Private LogRows As System.ComponentModel.BindingList(Of BusinessObjects.DatabaseArchivationProcessor.LogRow)
    ''' <summary>
    ''' Topic passed to HelpProvider.Show when F1 is pressed without modifiers.
    ''' </summary>
    Private Property HelpID As String


    Public Sub New()
        InitializeComponent()

        Title = BusinessObjects.Resources.Resources.Archive
        Icon = Settings.GetImage("database_lightning_16.png", False, "")

        HelpID = ""

        OkButton.Content = Core.Resources.Ok
        CancelButton.Content = Core.Resources.Cancel

        ' Each input sits in a LayoutItemWithRequired with IsQuatavikRequired set, and the editor
        ' itself has IsRequired set; all five fields set both flags.
        Dim ItemDate = New LayoutItemWithRequired With {.Label = Core.Resources.DateWord}
        ItemDate.IsQuatavikRequired = True
        DC_Date = New DateEditControl()
        DC_Date.IsRequired = True
        DC_Date.Width = SizeCalculator.WidthForDate(False)

        ItemDate.HorizontalAlignment = HorizontalAlignment.Left
        ItemDate.VerticalAlignment = VerticalAlignment.Top
        ItemDate.Content = DC_Date
        MainLayoutControl.Children.Add(ItemDate)

        Dim ItemDBName1 = New LayoutItemWithRequired With {.Label = BusinessObjects.Resources.Resources.ArchivationFirstDBName}
        ItemDBName1.IsQuatavikRequired = True
        TE_DBName1 = New TextEditExt()
        TE_DBName1.IsRequired = True
        ' Name editors accept at most 20 characters and comment editors 50, and each Width is
        ' computed from the same count so the box fits its longest allowed text.
        TE_DBName1.MaxLength = 20
        TE_DBName1.MinWidth = 5
        TE_DBName1.Width = SizeCalculator.WidthForString(20)

        ItemDBName1.HorizontalAlignment = HorizontalAlignment.Left
        ItemDBName1.VerticalAlignment = VerticalAlignment.Top
        ItemDBName1.Content = TE_DBName1
        MainLayoutControl.Children.Add(ItemDBName1)

        Dim ItemDBComment1 = New LayoutItemWithRequired With {.Label = BusinessObjects.Resources.Resources.ArchivationFirstDBComment}
        ItemDBComment1.IsQuatavikRequired = True
        TE_DBComment1 = New TextEditExt()
        TE_DBComment1.IsRequired = True
        TE_DBComment1.MaxLength = 50
        TE_DBComment1.MinWidth = 5
        TE_DBComment1.Width = SizeCalculator.WidthForString(50)

        ItemDBComment1.HorizontalAlignment = HorizontalAlignment.Left
        ItemDBComment1.VerticalAlignment = VerticalAlignment.Top
        ItemDBComment1.Content = TE_DBComment1
        MainLayoutControl.Children.Add(ItemDBComment1)

        Dim ItemDBName2 = New LayoutItemWithRequired With {.Label = BusinessObjects.Resources.Resources.ArchivationSecondDBName}
        ItemDBName2.IsQuatavikRequired = True
        TE_DBName2 = New TextEditExt()
        TE_DBName2.IsRequired = True
        TE_DBName2.MaxLength = 20
        TE_DBName2.MinWidth = 5
        TE_DBName2.Width = SizeCalculator.WidthForString(20)

        ItemDBName2.HorizontalAlignment = HorizontalAlignment.Left
        ItemDBName2.VerticalAlignment = VerticalAlignment.Top
        ItemDBName2.Content = TE_DBName2
        MainLayoutControl.Children.Add(ItemDBName2)

        Dim ItemDBComment2 = New LayoutItemWithRequired With {.Label = BusinessObjects.Resources.Resources.ArchivationSecondDBComment}
        ItemDBComment2.IsQuatavikRequired = True
        TE_DBComment2 = New TextEditExt()
        TE_DBComment2.IsRequired = True
        TE_DBComment2.MaxLength = 50
        TE_DBComment2.MinWidth = 5
        TE_DBComment2.Width = SizeCalculator.WidthForString(50)

        ItemDBComment2.HorizontalAlignment = HorizontalAlignment.Left
        ItemDBComment2.VerticalAlignment = VerticalAlignment.Top
        ItemDBComment2.Content = TE_DBComment2
        MainLayoutControl.Children.Add(ItemDBComment2)

        Dim ResultGroup = New DevExpress.Xpf.LayoutControl.LayoutGroup With {.View = DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox,
                                                                             .Header = BusinessObjects.Resources.Resources.ArchivationResults,
                                                                             .UseLayoutRounding = True}

        ' The log grid is display-only: users cannot add, delete or duplicate rows, and it has no
        ' buttons.
        LogGrid = New DocumentGridControl With {.AllowAdd = False,
                                           .AllowDelete = False,
                                           .AllowDublicate = False,
                                           .ShowButtons = False,
                                           .HorizontalAlignment = HorizontalAlignment.Stretch,
                                           .VerticalAlignment = VerticalAlignment.Stretch}

        DateCol = LogGrid.AddDateColumn("Date", "Date", False)
        DateCol.FixedWidth = True

        ' With the mask used as the display format, each log row shows only its time of day, not
        ' the full date held in LogRow.Date.
        DateCol.EditSettings = New DevExpress.Xpf.Editors.Settings.DateEditSettings With {.Mask = "hh:mm:ss",
                                                                                     .MaskUseAsDisplayFormat = True}
        DateCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False

        MessageCol = LogGrid.AddStringColumn("Message", "Message", 550, True)
        MessageCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
        LogRows = New ComponentModel.BindingList(Of BusinessObjects.DatabaseArchivationProcessor.LogRow)
        ' Binding to a BindingList means each row that AddToLogInner appends appears in the grid
        ' without a manual refresh.
        LogGrid.ItemsSource = LogRows
        ' DirectCast assumes the grid's view is a TableView and throws InvalidCastException if it
        ' is any other view type.
        LogView = DirectCast(LogGrid.View, TableView)
        With LogView
            .AllowMoveColumnToDropArea = False
            .IsColumnMenuEnabled = False
            .IsRowCellMenuEnabled = True
            .ShowColumnHeaders = False
            .AllowColumnFiltering = False
            .EnterMoveNextColumn = True
            .ShowFocusedRectangle = False
            .ShowGroupPanel = False
            .AllowBestFit = True
            .AutoWidth = True
            .EditorButtonShowMode = EditorButtonShowMode.ShowOnlyInEditor
            .NewItemRowPosition = NewItemRowPosition.None
            .NavigationStyle = GridViewNavigationStyle.Cell
        End With
        ResultGroup.Children.Add(LogGrid)
        MainLayoutControl.Children.Add(ResultGroup)

        Owner = Settings.HostingEnvironment()
        Settings.SetFonts(Me)
    End Sub

    Private Sub DatabaseArchivationWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Defaults to the host's current date and places the cursor on the date so the user can
        ' begin there.
        DC_Date.EditValue = Settings.HostingEnvironment().CurrentDate
        DC_Date.Focus()

        ' Both comment boxes start with the comment of the database currently open, and the user
        ' may edit either one.
        TE_DBComment1.EditValue = Main.BOS.CSBase().GetDatabaseComment(Main.BOS.DatabaseName)
        TE_DBComment2.EditValue = TE_DBComment1.EditValue

        ' Assigning a WithEvents field connects worker_DoWork and worker_RunWorkerCompleted to
        ' this new instance.
        worker = New System.ComponentModel.BackgroundWorker
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Try
            ' Fields are checked top to bottom; the first one that fails gets focus and nothing
            ' runs. For the two name editors, DoValidate raises the Validate handlers below.
            If Not DC_Date.DoValidate Then
                DC_Date.Focus()
                Return
            End If
            If Not TE_DBName1.DoValidate Then
                TE_DBName1.Focus()
                Return
            End If
            If Not TE_DBComment1.DoValidate Then
                TE_DBComment1.Focus()
                Return
            End If
            If Not TE_DBName2.DoValidate Then
                TE_DBName2.Focus()
                Return
            End If
            If Not TE_DBComment2.DoValidate Then
                TE_DBComment2.Focus()
                Return
            End If
            ' Locks the form before the run starts, so no input or button can change while the
            ' processor works.
            SetReadOnly(True)

            ' EditValue.Value reads the date inside the nullable value; it is reached only after
            ' DC_Date, which is required, has passed validation.
            ArchivationProcessor = New BusinessObjects.DatabaseArchivationProcessor(Main.BOS, DC_Date.EditValue.Value, CStr(TE_DBName1.EditValue), CStr(TE_DBComment1.EditValue), CStr(TE_DBName2.EditValue), CStr(TE_DBComment2.EditValue))
            ' RunWorkerAsync throws if the worker is already busy; SetReadOnly has just disabled
            ' OK, so a second click cannot get here during a run.
            worker.RunWorkerAsync()

        Catch ex As Exception
            ' Failures from validation or from building the processor become error rows in the log
            ' instead of message boxes.
            AddToLog(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' A name passes three checks in order: it is not blank; after trimming, every UTF-16 unit is
    ''' 127 or below; and GetDatabaseComment returns blank text for it. For example, "Arch 2020 " is
    ''' trimmed to "Arch 2020", passes the character test, and is rejected as a duplicate only if a
    ''' comment exists under that name.
    ''' </summary>
    Private Sub TE_DBName1_Validate(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles TE_DBName1.Validate
        Dim Val = DirectCast(e.Value, String)
        If String.IsNullOrWhiteSpace(Val) Then
            e.IsValid = False
            e.ErrorContent = Core.Resources.FieldIsEmptyWithoutName
            Return
        End If
        Val = Val.Trim
        Dim Bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(Val)
        For i = 0 To Bytes.Count - 1 Step 2
            ' Each pair of UTF-16 little-endian bytes is rebuilt into one Integer value, low byte
            ' first. Example: "A" gives bytes 65,0, value 65, which passes; "é" gives bytes 233,0,
            ' value 233, which is above 127 and fails.
            Dim Code As Integer = ((CInt(Bytes(i + 1)) << 8) Or Bytes(i))
            ' The loop does not stop at the first bad character, but any unit above 127 leaves
            ' e.IsValid false.
            If Code > 127 Then
                e.IsValid = False
                e.ErrorContent = Core.Resources.InvalidDBName
            End If
        Next
        ' The duplicate lookup runs only when the character test has passed, and the message shows
        ' the trimmed name.
        If e.IsValid AndAlso Not String.IsNullOrWhiteSpace(Main.BOS.CSBase().GetDatabaseComment(Val)) Then
            e.IsValid = False
            e.ErrorContent = String.Format(BusinessObjects.Resources.Resources.ArchivationDBNameDuplicate, Val)
        End If
    End Sub

    ''' <summary>
    ''' Applies the same three checks as TE_DBName1_Validate to the second name, so a change to one
    ''' handler should be copied to the other.
    ''' </summary>
    Private Sub TE_DBName2_Validate(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles TE_DBName2.Validate
        Dim Val = DirectCast(e.Value, String)
        If String.IsNullOrWhiteSpace(Val) Then
            e.IsValid = False
            e.ErrorContent = Core.Resources.FieldIsEmptyWithoutName
            Return
        End If
        Val = Val.Trim
        Dim Bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(Val)
        For i = 0 To Bytes.Count - 1 Step 2
            ' Rebuilds each UTF-16 unit low byte first, as in TE_DBName1_Validate.
            Dim Code As Integer = ((CInt(Bytes(i + 1)) << 8) Or Bytes(i))
            If Code > 127 Then
                e.IsValid = False
                e.ErrorContent = Core.Resources.InvalidDBName
            End If
        Next
        If e.IsValid AndAlso Not String.IsNullOrWhiteSpace(Main.BOS.CSBase().GetDatabaseComment(Val)) Then
            e.IsValid = False
            e.ErrorContent = String.Format(BusinessObjects.Resources.Resources.ArchivationDBNameDuplicate, Val)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a background thread, so the culture is set explicitly; without it, resource strings
    ''' and messages could use a different culture from the UI. Exceptions are caught and logged, so
    ''' the run ends through RunWorkerCompleted either way.
    ''' </summary>
    Private Sub worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles worker.DoWork
        Try
            QuataVik.Core.SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))
            AddToLog(BusinessObjects.Resources.Resources.ArchivationStart)
            ArchivationProcessor.StartArchivationProcess()
            AddToLog(BusinessObjects.Resources.Resources.ArchivationSuccessful)
        Catch ex As Exception
            AddToLog(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this event on the UI thread it was created on, so controls can be
    ''' touched directly here. It unlocks the form after success or failure.
    ''' </summary>
    Private Sub worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        SetReadOnly(False)
    End Sub

    ''' <summary>
    ''' Cancel is disabled together with OK; combined with the Closing handler, this keeps the
    ''' window open for the whole run.
    ''' </summary>
    Private Sub SetReadOnly(IsReadOnly As Boolean)
        DC_Date.IsReadOnly = IsReadOnly
        TE_DBName1.IsReadOnly = IsReadOnly
        TE_DBComment1.IsReadOnly = IsReadOnly
        TE_DBName2.IsReadOnly = IsReadOnly
        TE_DBComment2.IsReadOnly = IsReadOnly
        OkButton.IsEnabled = Not IsReadOnly
        CancelButton.IsEnabled = Not IsReadOnly
    End Sub

    ''' <summary>
    ''' Must run on the UI thread. After the add, the last visible index is turned into a row handle
    ''' and back into a visible index, and focus moves there so the newest message scrolls into
    ''' view.
    ''' </summary>
    Private Sub AddToLogInner(row As BusinessObjects.DatabaseArchivationProcessor.LogRow)
        LogRows.Add(row)
        Dim Rowhandle = LogView.Grid.GetRowHandleByVisibleIndex(LogRows.Count - 1)
        LogView.MoveFocusedRow(LogView.Grid.GetRowVisibleIndexByHandle(Rowhandle))
    End Sub

    ''' <summary>
    ''' Can be called from any thread. The timestamp is taken on the caller's thread, and
    ''' Dispatcher.Invoke waits until the row has been added, so a worker thread pauses for each log
    ''' line.
    ''' </summary>
    Private Sub AddToLog(msg As String, Optional ByVal [Error] As Boolean = False)
        Dim LogEvent As New BusinessObjects.DatabaseArchivationProcessor.LogRow With {.Date = Now,
                                                                                        .Message = msg,
                                                                                        .Error = [Error]}
        Me.Dispatcher.Invoke(New Action(Of BusinessObjects.DatabaseArchivationProcessor.LogRow)(AddressOf AddToLogInner), System.Windows.Threading.DispatcherPriority.Render, LogEvent)
    End Sub


    ''' <summary>
    ''' The event may be raised from the worker thread while StartArchivationProcess runs; AddToLog
    ''' handles the move to the UI thread.
    ''' </summary>
    Private Sub ArchivationProcessor_ArchivationProcess(msg As String) Handles ArchivationProcessor.ArchivationProcess
        AddToLog(msg)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    Private Sub DatabaseArchivationWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Cancelling here also blocks closing from the title bar or the keyboard, not only from
        ' the Cancel button.
        If worker.IsBusy Then e.Cancel = True
    End Sub


    ''' <summary>
    ''' Handled in PreviewKeyDown so it runs before child controls see the key. Ctrl+Enter is
    ''' swallowed. Plain Enter on any control except the two buttons moves focus to the next
    ''' control, and on a button it passes through so that button is activated.
    ''' </summary>
    Private Sub DatabaseArchivationWindow_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Enter Then
            If (Keyboard.Modifiers = ModifierKeys.Control) Then
                e.Handled = True
                Return
            ElseIf (Keyboard.Modifiers = ModifierKeys.None) AndAlso e.OriginalSource IsNot OkButton AndAlso e.OriginalSource IsNot CancelButton Then
                TryCast(e.OriginalSource, UIElement).MoveFocus(New System.Windows.Input.TraversalRequest(Input.FocusNavigationDirection.Next))
                e.Handled = True
                Return
            End If
        End If
        ' F1 with no modifiers opens help for HelpID; F1 with any modifier is ignored here.
        If (Keyboard.Modifiers = ModifierKeys.None) AndAlso e.Key = Key.F1 Then HelpProvider.Show(HelpID)
    End Sub

End Class
