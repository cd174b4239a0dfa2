' Runs a long task on a BackgroundWorker inside a borderless window with a progress bar, an
' elapsed-time label and a stop button. A derived class supplies DoWork, TotalCount and Processed.
' The worker starts on Loaded, and a 50 ms DispatcherTimer polls those counts on the UI thread.
' The State property is the shared channel: the worker moves it forward, and the stop button asks
' for Aborting. When the worker completes, the window reports any captured exception and closes
' with DialogResult True unless work was aborted or failed.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

''' <summary>
''' A derived class runs its work in DoWork off the UI thread and sets State to RowProcessing to
''' show counts. It checks for Aborting to stop, because the stop button only changes State.
''' </summary>
Public MustInherit Class ProgressWindow
    Inherits Window

    Private timer As DispatcherTimer
    Private StartTime As Date

    ''' <summary>
    ''' Finished is terminal, and Aborting can move only to Finished. The State setter below
    ''' enforces these rules.
    ''' </summary>
    Protected Enum ProgressState
        PrepareRows
        RowProcessing
        Finished
        Aborting
    End Enum

    Private WithEvents worker As BackgroundWorker
    Private mState As ProgressState
    Private ex As Exception = Nothing

    Private ClosePanel As Boolean = False
    ''' <summary>
    ''' Set by a move to Aborting or by an exception in DoWork. It decides the window's
    ''' DialogResult.
    ''' </summary>
    Private Aborted As Boolean

    Private WithEvents ProgressBarExec As DevExpress.Xpf.Editors.ProgressBarEdit
    Private WithEvents ButtonCancel As Controls.Button
    Private WithEvents TimeBlock As Controls.TextBlock
    Private WithEvents ProgressBlock As Controls.TextBlock

    Public Sub New(owner As Window)
        Me.Title = "Exection Progress"
        Me.SizeToContent = SizeToContent.WidthAndHeight
        Me.ShowInTaskbar = False
        Me.ResizeMode = ResizeMode.NoResize
        Me.Topmost = False
        Me.WindowStyle = WindowStyle.None
        Me.WindowStartupLocation = WindowStartupLocation.CenterOwner

        '*********** Элемент оформления ***********************************************

        Dim gridMain As New Grid
        Me.Content = gridMain
        Dim RowDefinition1 As New RowDefinition
        Dim RowDefinition2 As New RowDefinition
        Dim ColumnDefinition1 As New ColumnDefinition
        Dim ColumnDefinition2 As New ColumnDefinition

        ' Auto rows and columns size the grid to its children, and SizeToContent then sizes the
        ' window to the grid.
        RowDefinition1.Height = New GridLength(1, GridUnitType.Auto)
        RowDefinition2.Height = New GridLength(1, GridUnitType.Auto)
        gridMain.RowDefinitions.Add(RowDefinition1)
        gridMain.RowDefinitions.Add(RowDefinition2)

        ColumnDefinition1.Width = New GridLength(1, GridUnitType.Auto)
        ColumnDefinition2.Width = New GridLength(1, GridUnitType.Auto)
        gridMain.ColumnDefinitions.Add(ColumnDefinition1)
        gridMain.ColumnDefinitions.Add(ColumnDefinition2)

        Dim Border1 As New Border
        With Border1
            .BorderBrush = Media.Brushes.Silver
            .BorderThickness = New Thickness(1)
            .HorizontalAlignment = HorizontalAlignment.Stretch
            .Margin = New Thickness(1)
            Me.VerticalAlignment = VerticalAlignment.Stretch
            .CornerRadius = New CornerRadius(2)
            .UseLayoutRounding = True
            ' The border spans both rows and columns so it frames the whole window.
            Grid.SetRowSpan(Border1, 2)
            Grid.SetColumnSpan(Border1, 2)
        End With
        gridMain.Children.Add(Border1)

        ProgressBarExec = New DevExpress.Xpf.Editors.ProgressBarEdit
        With ProgressBarExec
            .Margin = New Thickness(5)
            .Width = 300
            .Height = 25
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            .CausesValidation = False
            .IsReadOnly = True
            .IsHitTestVisible = False
            .SmallStep = 3
            .LargeStep = 6
            .UseLayoutRounding = True
            Grid.SetColumn(ProgressBarExec, 0)
            Grid.SetColumnSpan(ProgressBarExec, 2)
            Grid.SetRow(ProgressBarExec, 0)
            gridMain.Children.Add(ProgressBarExec)
        End With

        ButtonCancel = New Controls.Button
        With ButtonCancel
            .Content = "Button"
            .Margin = New Thickness(5)
            .Height = Double.NaN
            .VerticalAlignment = VerticalAlignment.Center
            .Width = 116
            .HorizontalAlignment = HorizontalAlignment.Center
            .UseLayoutRounding = True
            Grid.SetColumn(ButtonCancel, 0)
            Grid.SetColumnSpan(ButtonCancel, 2)
            Grid.SetRow(ButtonCancel, 1)
            gridMain.Children.Add(ButtonCancel)
        End With

        TimeBlock = New TextBlock
        With TimeBlock
            .HorizontalAlignment = HorizontalAlignment.Left
            .Margin = New Thickness(20, 5, 5, 5)
            .Text = "MM:SS"
            .VerticalAlignment = VerticalAlignment.Top
            .UseLayoutRounding = True
            Grid.SetRow(TimeBlock, 1)
            Grid.SetColumn(TimeBlock, 0)
            gridMain.Children.Add(TimeBlock)
        End With

        ProgressBlock = New TextBlock
        With ProgressBlock
            .HorizontalAlignment = HorizontalAlignment.Center
            .Margin = New Thickness(20, 5, 5, 5)
            .Text = "MM:SS"
            .VerticalAlignment = VerticalAlignment.Center
            .UseLayoutRounding = True
            Grid.SetColumn(ProgressBlock, 0)
            Grid.SetColumnSpan(ProgressBlock, 2)
            ' No row is set, so this block sits in row 0 centered over the progress bar.
            gridMain.Children.Add(ProgressBlock)
        End With

        ' With no owner given, the hosting environment window becomes the owner that CenterOwner
        ' positions against.
        If owner Is Nothing Then
            Me.Owner = Settings.HostingEnvironment()
        Else
            Me.Owner = owner
        End If
        ButtonCancel.Content = QuataVik.Core.Resources.StopWord
        StartTime = DateTime.Now

        TimeBlock.Text = "00:00"
        mState = ProgressState.PrepareRows
        With ProgressBarExec
            .Minimum = 0
            .Maximum = 100
            .Value = 0
            .ContentDisplayMode = DevExpress.Xpf.Editors.ContentDisplayMode.None
            .IsPercent = True
        End With
        ' AllowStop is read during base construction, so an override must not depend on fields the
        ' derived constructor sets.
        ButtonCancel.IsEnabled = AllowStop
        Me.Aborted = False      'Признак отмены операции пользователем или ошибки
        ProgressBlock.Text = PrepareRowsMessage

        ' This DispatcherTimer overload starts ticking at once on the window's dispatcher, every
        ' 50 ms, until completion stops it.
        timer = New DispatcherTimer(New TimeSpan(0, 0, 0, 0, 50), DispatcherPriority.Normal, AddressOf TimerEventHandler, Me.Dispatcher)
        worker = New BackgroundWorker
    End Sub

    Private Sub TimerEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Refersh()
    End Sub

    Private Sub Refersh()
        Dim span As TimeSpan = DateTime.Now - StartTime
        TimeBlock.Text = span.ToString("mm\:ss")

        ' Counts appear only while State is RowProcessing and after at least one row is done.
        ' Before that, the preparation message stays.
        If State = ProgressState.RowProcessing AndAlso Processed > 0 Then
            ProgressBlock.Text = RowProcessingMessage & " " & Processed & "/" & TotalCount
            ' Single-precision percentage; for example, 25 of 200 gives 25 / 200 * 100 = 12.5 on
            ' the 0 to 100 bar.
            ProgressBarExec.Value = CSng(Processed) / CSng(TotalCount) * 100.0F
        End If
    End Sub

    ''' <summary>
    ''' Disables itself and requests Aborting. The worker keeps running until DoWork notices the
    ''' state and returns.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancel.Click
        If ButtonCancel.IsEnabled AndAlso State <> ProgressState.Finished Then
            ButtonCancel.IsEnabled = False
            ButtonCancel.Content = QuataVik.Core.Resources.Aborting
            State = ProgressState.Aborting
        End If
    End Sub

    Public Overridable ReadOnly Property AllowStop As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The worker starts only once the window is loaded, so the timer and controls exist before
    ''' work begins.
    ''' </summary>
    Private Sub GeneralProgressWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        worker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so DoWork must not touch window controls. The culture is set
    ''' because the new thread does not take the UI thread's.
    ''' </summary>
    Private Sub worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles worker.DoWork
        Try
            SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))
            DoWork()
            ' The setter keeps Aborting-then-Finished with Aborted still True, so a stopped run
            ' still ends with DialogResult False.
            State = ProgressState.Finished
        Catch ex As Exception
            ' The exception is stored rather than rethrown, so the completion handler can report
            ' it on the UI thread.
            Aborted = True
            Me.ex = ex
        End Try
    End Sub

    ''' <summary>
    ''' Raised on the UI thread that called RunWorkerAsync. The final Refersh shows the last counts
    ''' before the window closes.
    ''' </summary>
    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        timer.Stop()
        Refersh()

        If Me.ex IsNot Nothing Then
            Settings.HostingEnvironment().ErrorHandler(Me.ex)
        End If

        ' Setting DialogResult requires the window to have been opened with ShowDialog. True means
        ' DoWork finished without stop or error.
        Me.DialogResult = Not Aborted
        Me.Close()
    End Sub

    ''' <summary>
    ''' Read by the timer on the UI thread while DoWork updates them on the worker thread.
    ''' </summary>
    Protected MustOverride ReadOnly Property TotalCount As Int32

    Protected MustOverride ReadOnly Property Processed As Int32

    Protected MustOverride Sub DoWork()

    Protected Overridable ReadOnly Property PrepareRowsMessage As String
        Get
            Return QuataVik.Core.Resources.ExecutingQuery
        End Get
    End Property

    ''' <summary>
    ''' The default is empty, so the label reads as a space followed by the counts, such as "
    ''' 25/200".
    ''' </summary>
    Protected Overridable ReadOnly Property RowProcessingMessage As String
        Get
            Return ""
        End Get
    End Property

    Protected Property State As ProgressState
        Get
            Return mState
        End Get
        Set(value As ProgressState)
            ' Transitions depend on the current state. From PrepareRows any value is accepted, and
            ' from RowProcessing any except PrepareRows. From Aborting only Finished is accepted,
            ' and from Finished nothing changes. A move to Aborting also sets Aborted.
            Select Case mState
                Case ProgressState.PrepareRows
                    mState = value
                    If value = ProgressState.Aborting Then Aborted = True
                Case ProgressState.RowProcessing
                    If value <> ProgressState.PrepareRows Then
                        mState = value
                        If value = ProgressState.Aborting Then Aborted = True
                    End If
                Case ProgressState.Aborting
                    If value = ProgressState.Finished Then mState = value
            End Select
        End Set
    End Property

End Class
