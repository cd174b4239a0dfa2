' Drives a WPF setup wizard on top of a WiX bootstrapper engine reached through BA. The detect
' callbacks record which packages and MSI features are already installed. The wizard pages let the
' user pick client, server and component options, and PlanAction turns those choices into engine
' variables before asking the engine to plan; PlanComplete then starts Apply, and the execute
' callbacks move the progress bar and the per-package rows. Setting State is the hub: each
' assignment logs the new state and reruns Refresh on MyDispatcher, which redraws the page for
' that state.
Imports System
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports Microsoft.Tools.WindowsInstallerXml.Bootstrapper
Imports System.Windows.Threading

Partial Public Class SetupWindow
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Registered under the name "SqlDbPath"; the SqlDbPath property reads and writes through it
    ''' and also raises PropertyChanged.
    ''' </summary>
    Public Shared ReadOnly GetSqlDbPath As DependencyProperty =
        DependencyProperty.Register("SqlDbPath", GetType(String), GetType(SetupWindow))

    ''' <summary>
    ''' Registered under the name "ProgramPath" and read and written by the ProgramPath property,
    ''' which also raises PropertyChanged.
    ''' </summary>
    Public Shared ReadOnly GetProgramPath As DependencyProperty =
        DependencyProperty.Register("ProgramPath", GetType(String), GetType(SetupWindow))

    ''' <summary>
    ''' Install by default; UninstallButton_Click switches it to Uninstall, and the progress texts
    ''' and AdjustPackages branch on it.
    ''' </summary>
    Public Property InstallationMode As InstallMode = InstallMode.Install
    ''' <summary>
    ''' Detection flags, filled by the detect callbacks before State becomes Detected and then read
    ''' by Refresh, InstallButton_Click, btnNext_Click and PlanAction.
    ''' </summary>
    Public Property ProgramPresent As Boolean
    Public Property SqlServerPresent As Boolean
    Public Property SqlComponentsPresent As Boolean
    Public Property NetRockeyServerPresent As Boolean
    Public Property VstoPresent As Boolean
    ''' <summary>
    ''' Id of the package now executing; ExecutePackageBegin sets it, and the begin and end helpers
    ''' use it to find the matching row and label.
    ''' </summary>
    Public Property ActivePackage As String

    ''' <summary>
    ''' Maps each package id to its detected state, one entry per DetectPackageComplete;
    ''' AdjustPackages walks it to build the install list.
    ''' </summary>
    Public DetectedPackages As Dictionary(Of String, PackageState) = New Dictionary(Of String, PackageState)

    ''' <summary>
    ''' Refresh has branches for Detected, Applying, Cancelled or Completed, and ErrorOccurs;
    ''' Initializing leaves the UI as it was loaded.
    ''' </summary>
    Public Enum InstallState
        Initializing
        Detected
        Applying
        Cancelled
        Completed
        ErrorOccurs
    End Enum

    Private WithEvents BA As SetupUI

    Private mState As InstallState 'used to hold detected state
    Private hwnd As IntPtr 'used to hold parent HWND for any messages/dialogs we may show
    ''' <summary>
    ''' Holds the status of the last ApplyComplete.
    ''' </summary>
    Public Property FinalResult As Integer
    ''' <summary>
    ''' Dispatcher of the thread that built the window; engine callbacks use it to run UI code
    ''' synchronously on that thread.
    ''' </summary>
    Public Property MyDispatcher As Dispatcher
    Private stb As Media.Animation.Storyboard

    ''' <summary>
    ''' The dispatcher must be captured before State is first set, because the State setter calls
    ''' Refresh only when MyDispatcher is set.
    ''' </summary>
    Public Sub New(BA As SetupUI)

        InitializeComponent()

        Me.BA = BA
        MyDispatcher = Dispatcher.CurrentDispatcher
        hwnd = (New Interop.WindowInteropHelper(Me)).Handle

        State = InstallState.Initializing
        ' Every tab header is collapsed, so the user cannot click between pages and navigation
        ' happens only through SelectedIndex in the button handlers.
        Dim MyTabItemStyle As New Style
        MyTabItemStyle.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Collapsed))
        SetupTabControl.ItemContainerStyle = MyTabItemStyle

    End Sub

    ''' <summary>
    ''' The setter logs the change and then calls Refresh through Dispatcher.Invoke, which blocks
    ''' the caller until the UI is redrawn; this lets engine callbacks set State directly.
    ''' </summary>
    Public Property State As InstallState
        Get
            Return mState
        End Get
        Set(value As InstallState)
            mState = value
            AddToEventLog("State=" & State.ToString)
            If MyDispatcher IsNot Nothing Then
                MyDispatcher.Invoke(New Action(AddressOf Refresh))
            End If

        End Set
    End Property

    ''' <summary>
    ''' The getter reads the text box directly, while the setter marshals the new text through the
    ''' dispatcher.
    ''' </summary>
    Public Property ShowProgress As String
        Get
            Return txtProgress.Text
        End Get
        Set(value As String)
            If MyDispatcher IsNot Nothing Then

                MyDispatcher.Invoke(
                    Sub(x As String)
                        txtProgress.Text = x
                    End Sub, value)

            End If

        End Set
    End Property

    ''' <summary>
    ''' Called from ExecutePackageBegin; runs BeginExecutePackage on the UI thread.
    ''' </summary>
    Public Sub ResetProgressBar()
        If MyDispatcher IsNot Nothing Then
            MyDispatcher.Invoke(New Action(AddressOf BeginExecutePackage))
        End If
    End Sub

    ''' <summary>
    ''' Runs EndExecutePackage on the UI thread with the package's success flag.
    ''' </summary>
    Public Sub EndExecuteStatus(result As Boolean)
        If MyDispatcher IsNot Nothing Then
            MyDispatcher.Invoke(New Action(Of Boolean)(AddressOf EndExecutePackage), result)
        End If

    End Sub


    ''' <summary>
    ''' Resets the bar to a 0 to 100 range and labels the action with the display name of
    ''' ActivePackage. It marks the first row whose ComponentId matches as in progress; a package
    ''' with no row changes only the label.
    ''' </summary>
    Public Sub BeginExecutePackage()
        ActivityProgressBar.Value = 0
        ActivityProgressBar.Maximum = 100
        If InstallationMode = InstallMode.Install Then
            txtProgress.Text = "Installing " & GetComponentNameByPackageId(ActivePackage)
        Else
            txtProgress.Text = "Uninstalling " & GetComponentNameByPackageId(ActivePackage)
        End If

        For Each row As LstRowType In lstComponents.Items
            If row.ComponentId = ActivePackage Then
                row.IsLoading = True

                row.ComponentState = ItemState.InProgress
                Exit Sub
            End If

        Next

    End Sub

    ''' <summary>
    ''' Mirrors BeginExecutePackage: a false Success labels the package canceled and marks its row
    ''' Failed, a true one marks it Present, and only the first matching row is touched.
    ''' </summary>
    Public Sub EndExecutePackage(Success As Boolean)

        If InstallationMode = InstallMode.Install Then

            If Success Then
                txtProgress.Text = "Installation complete " & GetComponentNameByPackageId(ActivePackage)
            Else
                txtProgress.Text = "Installation canceled " & GetComponentNameByPackageId(ActivePackage)

            End If
        Else

            If Success Then
                txtProgress.Text = "Uninstall complete " & GetComponentNameByPackageId(ActivePackage)
            Else
                txtProgress.Text = "Uninstall canceled " & GetComponentNameByPackageId(ActivePackage)

            End If
        End If
        For Each row As LstRowType In lstComponents.Items
            If row.ComponentId = ActivePackage Then
                row.IsLoading = False
                If Success Then
                    row.ComponentState = ItemState.Present
                Else
                    row.ComponentState = ItemState.Failed
                End If
                Exit Sub
            End If

        Next


    End Sub

    ''' <summary>
    ''' Only the per-package percentage reaches the bar, so the bar starts again from 0 for each
    ''' package after BeginExecutePackage resets it.
    ''' </summary>
    Public Sub UpdateProgressBar(ProgressPercent As Integer, AllPercent As Integer)

        If MyDispatcher IsNot Nothing Then

            MyDispatcher.Invoke(
                Sub(x As Integer, y As Integer)
                    ActivityProgressBar.Value = x
                End Sub, ProgressPercent, AllPercent)
        End If

    End Sub

    ''' <summary>
    ''' Starts the engine's Apply phase with the stored window handle as parent; PlanComplete calls
    ''' it.
    ''' </summary>
    Private Sub ApplyAction()
        BA.Engine.Apply(Me.hwnd)
    End Sub

    ''' <summary>
    ''' Adjust packages for install or uninstall
    ''' </summary>
    Private Function AdjustPackages() As List(Of LstRowType)

        ' Only packages detected as Absent qualify, and each must match a chosen option. For
        ' example, with a client-only choice an absent "Accountant.msi" yields a row while an
        ' absent "SQLEXPRWT_x86_ENU.EXE" does not, and ids starting with "Net" or "NET" never
        ' yield a row.
        Dim result As New List(Of LstRowType)
        Dim ComponentName As String

        If InstallationMode = InstallMode.Install Then
            For Each Key As String In DetectedPackages.Keys
                ComponentName = GetComponentNameByPackageId(Key)
                If DetectedPackages(Key) = PackageState.Absent Then
                    Dim IsInstallationReguired As Boolean = False
                    If (Key.StartsWith("Net")) Or (Key.StartsWith("NET")) Then
                        IsInstallationReguired = False
                    ElseIf Key = "Accountant.msi" Then
                        If IsClientInstallation Then IsInstallationReguired = True
                    ElseIf Key = "vstor_redist.exe" Then
                        If IsVSTOInstallation Then IsInstallationReguired = True
                    ElseIf Key.StartsWith("SQL") Then
                        If IsServerInstallation Then IsInstallationReguired = True
                    ElseIf Key = "AccountantServerComponents.msi" Then
                        If IsComponentInstallation = True Then IsInstallationReguired = True
                    End If

                    If IsInstallationReguired Then
                        Dim newRow As New LstRowType
                        newRow.ComponentName = ComponentName

                        newRow.ComponentState = ItemState.Absent
                        newRow.ComponentId = Key
                        newRow.IsLoading = False
                        result.Add(newRow)
                    End If

                End If

            Next
        Else
            ' The uninstall branch considers only packages detected as Present; new rows start as
            ' Absent until EndExecutePackage sets them Present or Failed.
            For Each Key As String In DetectedPackages.Keys
                ComponentName = GetComponentNameByPackageId(Key)
                If DetectedPackages(Key) = PackageState.Present Then
                    If DetectedPackages(Key).ToString.StartsWith("Acc") Then
                        Dim newRow As New LstRowType

                        newRow.ComponentName = ComponentName

                        newRow.ComponentState = ItemState.Absent
                        newRow.IsLoading = False
                        newRow.ComponentId = Key
                        result.Add(newRow)
                    End If

                End If
            Next
        End If

        Return result
    End Function


    Private Sub PlanAction(action As LaunchAction)

        ' InstallFolder is written only for a client install with a non-empty path; otherwise the
        ' variable is left as it was.
        If (txtProgramPath.Text.Trim <> "") And (IsClientInstallation = True) Then

            Dim ProgramPath As String = txtProgramPath.Text.Trim
            BA.Engine.StringVariables("InstallFolder") = ProgramPath

        End If
        ' InstallClient is written for both actions, so an uninstall plan also sees the current
        ' client choice.
        BA.Engine.NumericVariables("InstallClient") = If(IsClientInstallation = True, 1, 0)

        If action = LaunchAction.Install Then

            BA.Engine.NumericVariables("InstallServer") = If(IsServerInstallation = True, 1, 0)

            ' The data directory is passed quoted unless it is exactly three characters long, such
            ' as a drive root: "D:\" goes through as it is, while C:\Data becomes "C:\Data" with
            ' surrounding quotes.
            If (IsServerInstallation = True) AndAlso (txtSqlDbPath.Text.Trim <> String.Empty) Then

                If txtSqlDbPath.Text.Trim.Length = 3 Then
                    BA.Engine.StringVariables("varSqlDataDir") = txtSqlDbPath.Text.Trim
                Else
                    BA.Engine.StringVariables("varSqlDataDir") = """" & txtSqlDbPath.Text.Trim & """"
                End If
                spSqlServerName.Visibility = Visibility.Collapsed
            End If

        Else

            ' An uninstall never plans the server.
            BA.Engine.NumericVariables("InstallServer") = 0

        End If

        ' A failed connection test is only logged and stored in ErrorText; planning continues
        ' regardless.
        If IsClientInstallation = True Then
            Dim strShortName As String = txtSqlServerName.Text
            Dim errorobject As String = ""
            If Not SQLCheckConnection(strShortName, errorobject) Then
                ErrorText = "SQL Server test connection error: " & errorobject
                AddToEventLog(ErrorText)
            End If

        End If

        BA.Engine.NumericVariables("InstallServerComponents") = If(IsComponentInstallation = True, 1, 0)
        ShowProgress = txtProgramPath.Text

        If action = LaunchAction.Install Then
            ' The install list is rebuilt from the detection results now that IsClientInstallation
            ' and the related flags are final.
            MyComponents = AdjustPackages()
            lstComponents.ItemsSource = MyComponents

            ' Setup All selects both features. A server-only setup adds SQLObjectsFeature when the
            ' SQL box is checked and NetRockeyServerPresent is False, and it adds
            ' ROCKEY4NDServerFeature only if nothing is listed yet and neither SQL flag is set.
            ' Example: server setup, SQL box checked, NetRockey absent and demo checked gives
            ' "SQLObjectsFeature,DemoDatabaseFeature".
            Dim ServerFeatures As String = "None"
            ServerFeatures = ""
            If optSetupAll.IsChecked Then
                ServerFeatures = "SQLObjectsFeature,ROCKEY4NDServerFeature"
            Else
                If optServerSetup.IsChecked Then
                    If chkSQLServer.IsChecked AndAlso (NetRockeyServerPresent = False) Then
                        ServerFeatures = "SQLObjectsFeature"
                    End If
                    If chkRokey.IsChecked AndAlso (ServerFeatures = "") AndAlso Not (SqlComponentsPresent Or SqlServerPresent) Then
                        ServerFeatures = "ROCKEY4NDServerFeature"
                    End If
                End If

            End If

            ' The demo feature gets a leading comma only when another feature is already listed.
            If chkDemoMode.IsChecked Then
                If (ServerFeatures = "") Then
                    ServerFeatures = "DemoDatabaseFeature"
                Else
                    ServerFeatures = ServerFeatures & ",DemoDatabaseFeature"

                End If
            End If

            AddToEventLog("ServerFeatures  " & ServerFeatures)
            ' IsChecked is a nullable Boolean; these If calls treat null as unchecked and turn the
            ' value into the 1/0 or string forms the engine variables take.
            BA.Engine.NumericVariables("INSTALLCEIP") = If(installceip.IsChecked, 1, 0)
            BA.Engine.NumericVariables("INSTALLDESKTOPSHORTCUT") = If(InstallShortcuts.IsChecked = True, 1, 0)

            BA.Engine.StringVariables("ServerFeatures") = ServerFeatures
            BA.Engine.StringVariables("DEMOMODE") = If(chkDemoMode.IsChecked, "DEMO", "")
            BA.Engine.StringVariables("PSMODE") = If(PSMode.IsChecked, "PS", "")

            If txtSqlServerName.Text.Trim <> "" Then
                AddToEventLog("ServerName  " & txtSqlServerName.Text)
                BA.Engine.StringVariables("SQLServerName") = txtSqlServerName.Text
            End If


            ' A server install also requests NET35INSTALL.
            If IsServerInstallation Then
                BA.Engine.NumericVariables("NET35INSTALL") = 1
            End If

            BA.Engine.NumericVariables("VSTOINSTALL") = IIf(IsVSTOInstallation, 1, 0)

        End If


        ' Planning raises the PlanPackageBegin, PlanMsiFeature and PlanPackageComplete callbacks
        ' and then PlanComplete, which calls ApplyAction unless the user cancelled.
        BA.Engine.Plan(action)

    End Sub


    'This allows us to provide some feedback about the state of the engine
    Private Sub LogMessage(message As String)
        BA.Engine.Log(LogLevel.Standard, message)
    End Sub


    ''' <summary>
    ''' Moving to Applying switches the UI to the progress page via Refresh.
    ''' </summary>
    Public Sub BA_ApplyBegin(sender As Object, e As ApplyBeginEventArgs) Handles BA.ApplyBegin

        AddToEventLog(InstallationMode.ToString & " ApplyBegin")

        State = InstallState.Applying
    End Sub

    ''' <summary>
    ''' A negative status is an error unless the user cancelled, and Hex shows it as 32-bit two's
    ''' complement: -1 gives "0xFFFFFFFF". After a user cancel, even a failing status ends in
    ''' Completed, so Refresh shows the completed texts.
    ''' </summary>
    Private Sub BA_ApplyComplete(sender As Object, e As ApplyCompleteEventArgs) Handles BA.ApplyComplete

        AddToEventLog(InstallationMode.ToString & " ApplyComplete")
        FinalResult = e.Status

        If e.Status < 0 AndAlso State <> InstallState.Cancelled Then
            ErrorText = "Setup failed with error 0x" & Hex(e.Status)
            State = InstallState.ErrorOccurs
        Else
            State = InstallState.Completed
        End If

    End Sub


    ''' <summary>
    ''' Marks detection as done; Refresh then fills the detection summary and shows or hides the
    ''' install and uninstall buttons.
    ''' </summary>
    Private Sub BA_DetectComplete(sender As Object, e As DetectCompleteEventArgs) Handles BA.DetectComplete
        State = InstallState.Detected

    End Sub

    ''' <summary>
    ''' Any feature state other than Absent counts as present.
    ''' </summary>
    Private Sub BA_DetectMsiFeature(sender As Object, e As DetectMsiFeatureEventArgs) Handles BA.DetectMsiFeature

        AddToEventLog("Detect Feature ID " & e.FeatureId & " PackageId " & e.PackageId & " State " & e.State & " Result " & e.Result)

        If e.FeatureId = "SQLObjectsFeature" Then
            SqlComponentsPresent = Not (e.State = FeatureState.Absent)
        ElseIf e.FeatureId = "ROCKEY4NDServerFeature" Then
            NetRockeyServerPresent = Not (e.State = FeatureState.Absent)

        End If

    End Sub


    ''' <summary>
    ''' Records each detected package. A duplicate id makes Dictionary.Add throw, and the catch logs
    ''' it without updating any presence flag for that call.
    ''' </summary>
    Private Sub BA_DetectPackageComplete(sender As Object, e As DetectPackageCompleteEventArgs) Handles BA.DetectPackageComplete

        Try
            DetectedPackages.Add(e.PackageId, e.State)

            AddToEventLog("DetectPackageComplete " & e.PackageId & " " & e.State.ToString & " " & e.Status.ToString)
            If e.PackageId.Equals("Accountant.msi", StringComparison.Ordinal) Then
                AddToEventLog("Accountant.msi " & e.State.ToString)
                ProgramPresent = e.State = PackageState.Present
            ElseIf e.PackageId.Equals("SQLEXPRWT_x86_ENU.EXE", StringComparison.Ordinal) Then
                AddToEventLog("SQL Server  " & e.State.ToString)
                SqlServerPresent = e.State = PackageState.Present
            ElseIf e.PackageId = "vstor_redist.exe" Then
                AddToEventLog("vstor_redist.exe " & e.State.ToString)
                VstoPresent = e.State = PackageState.Present
            End If
        Catch ex As Exception
            'We should never get an error here but, just in case...
            AddToEventLog(ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    Public Property ErrorText As String

    ''' <summary>
    ''' A user cancel takes effect here by answering Result.Cancel for the package about to start;
    ''' ResetProgressBar runs before the check, so that package's row is still marked in progress.
    ''' </summary>
    Private Sub BA_ExecutePackageBegin(sender As Object, e As ExecutePackageBeginEventArgs) Handles BA.ExecutePackageBegin

        ActivePackage = e.PackageId
        ResetProgressBar()
        AddToEventLog("ExecutePackageBegin " & e.PackageId & " " & e.Result.ToString)

        If State = InstallState.Cancelled Then    'If the user instigated this cancel, stop
            e.Result = Result.Cancel
        End If

    End Sub

    Private Sub BA_ExecutePackageComplete(sender As Object, e As ExecutePackageCompleteEventArgs) Handles BA.ExecutePackageComplete
        AddToEventLog("ExecutePackageComplete " & e.PackageId & " " & e.Status.ToString)
        ' A Cancel result or a failed package status counts as failure, and the row is then
        ' marked Failed.
        EndExecuteStatus(e.Result <> Result.Cancel AndAlso e.Status >= 0)

    End Sub

    ''' <summary>
    ''' Forwards engine progress to the bar update, which runs on the dispatcher.
    ''' </summary>
    Private Sub BA_ExecuteProgress(sender As Object, e As ExecuteProgressEventArgs) Handles BA.ExecuteProgress
        UpdateProgressBar(e.ProgressPercentage, e.OverallPercentage)
    End Sub

    ''' <summary>
    ''' Runs after Plan finishes. A cancel during planning quits the engine with 0 instead of
    ''' applying and restyles the final button as Finish.
    ''' </summary>
    Private Sub BA_PlanComplete(sender As Object, e As PlanCompleteEventArgs) Handles BA.PlanComplete

        AddToEventLog("PlanComplete " & e.Status.ToString)
        If State = InstallState.Cancelled Then
            CancelButtonFinal.Content = "Finish"
            CancelButtonFinal.BorderBrush = New BrushConverter().ConvertFrom("#30dd9a")
            CancelButtonFinal.Foreground = New BrushConverter().ConvertFrom("#30dd9a")

            BA.Engine.Quit(0)
            Exit Sub
        End If
        ApplyAction()
    End Sub

    ''' <summary>
    ''' Rows shown in lstComponents; PlanAction sets them on install and UninstallButton_Click on
    ''' uninstall, and Cancel walks them.
    ''' </summary>
    Private Property MyComponents As List(Of LstRowType)

    ''' <summary>
    ''' Set when DetectProgramPath returns a non-empty path; it only steers the default options in
    ''' InstallButton_Click.
    ''' </summary>
    Private Property OldProgramFound As Boolean = False

    Public Property SqlDbPath As String
        Get
            Return Me.GetValue(GetSqlDbPath)
        End Get
        Set(value As String)
            Me.SetValue(GetSqlDbPath, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SqlDbPath"))
        End Set
    End Property

    Public Property ProgramPath As String
        Get
            Return Me.GetValue(GetProgramPath)
        End Get
        Set(value As String)
            Me.SetValue(GetProgramPath, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProgramPath"))
        End Set
    End Property


    ''' <summary>
    ''' Redraws the UI for the current State; it is called only from the State setter, through the
    ''' dispatcher. Any exception closes the window, and Closing then quits the engine with 1.
    ''' </summary>
    Private Sub Refresh()

        Try

            AddToEventLog("Refresh State=" & State.ToString)

            If (State = InstallState.Detected) Then
                If ProgramPresent Then
                    UninstallButton.Visibility = Visibility.Visible
                Else
                    UninstallButton.Visibility = Visibility.Collapsed
                End If


                ' Install stays visible unless the program, SQL Server and the SQL components are
                ' all present; NetRockey presence plays no part here.
                If (ProgramPresent And SqlServerPresent And SqlComponentsPresent) Then
                    InstallButton.Visibility = Visibility.Collapsed
                End If

                txtDetect.Text = ""

                If ProgramPresent Then
                    txtDetect.Text = "SolriVik 7 Client is present"
                Else
                    txtDetect.Text = "SolriVik 7 Client is absent"
                End If

                If VstoPresent Then
                    txtDetect.Text = txtDetect.Text & vbCrLf & "Visual Studio Tools for Office are present"
                Else
                    txtDetect.Text = txtDetect.Text & vbCrLf & "Visual Studio Tools for Office are absent"
                End If


                If SqlServerPresent Then
                    txtDetect.Text = txtDetect.Text & vbCrLf & "SQL Server is present"

                    If SqlComponentsPresent Then
                        txtDetect.Text = txtDetect.Text & vbCrLf & "SQL Server Components are present"
                    Else
                        txtDetect.Text = txtDetect.Text & vbCrLf & "SQL Server Components are absent"
                    End If
                    If NetRockeyServerPresent Then
                        txtDetect.Text = txtDetect.Text & vbCrLf & "NetRockey Server is present"
                    Else
                        txtDetect.Text = txtDetect.Text & vbCrLf & "NetRockey Server is absent"
                    End If


                    ' With SQL Server detected, the server name defaults to a local named
                    ' instance; without it the field is cleared, so a client-only install must
                    ' type one.
                    txtSqlServerName.Text = "(local)\ASACC"

                Else
                    txtSqlServerName.Text = ""
                    txtDetect.Text = txtDetect.Text & vbCrLf & "SQL Server is absent"

                End If
            ElseIf (State = InstallState.Applying) Then
                ' The engine is executing, so update the UI to indicate there's activity 
                If InstallationMode = InstallMode.Install Then
                    txtProgress.Text = "Preparing to install..."
                Else
                    txtProgress.Text = "Preparing to uninstall..."
                End If

                InstallButton.IsEnabled = False
                UninstallButton.IsEnabled = False
                Mouse.OverrideCursor = Cursors.Wait
                ' Switches to page index 3; an empty component list is collapsed rather than shown
                ' empty.
                SetupTabControl.SelectedIndex = 3
                If lstComponents.Items.Count = 0 Then
                    lstComponents.Visibility = Visibility.Collapsed
                Else
                    lstComponents.Visibility = Visibility.Visible
                End If
                ActivityProgressBar.Visibility = Visibility.Visible

            ElseIf (State = InstallState.Cancelled) OrElse (State = InstallState.Completed) Then
                ' We're complete, either due to error/cancel or success, so update the UI accordingly
                ActivityProgressBar.Visibility = Visibility.Collapsed

                ' Clears the wait cursor that was set on entering Applying.
                Mouse.OverrideCursor = Nothing

                CancelButtonFinal.Content = "Finish"
                CancelButtonFinal.BorderBrush = New BrushConverter().ConvertFrom("#30dd9a")
                CancelButtonFinal.Foreground = New BrushConverter().ConvertFrom("#30dd9a")

                If InstallationMode = InstallMode.Install Then
                    If State = InstallState.Completed Then
                        txtProgress.Text = "Installation complete "
                    Else
                        txtProgress.Text = "Installation canceled "
                    End If

                Else
                    If State = InstallState.Completed Then
                        txtProgress.Text = "Uninstall complete"
                    Else
                        txtProgress.Text = "Uninstall canceled"
                    End If

                End If
            ElseIf State = InstallState.ErrorOccurs Then
                ' Errors show ErrorText in red and relabel the final button as Finish, so its next
                ' click quits with 0 and closes.
                txtProgress.Foreground = Brushes.Red
                txtProgress.Text = ErrorText
                ActivityProgressBar.Visibility = Visibility.Collapsed
                Mouse.OverrideCursor = Nothing
                CancelButtonFinal.Content = "Finish"

            End If

        Catch ex As Exception
            Me.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Appends one time-stamped line to setupLog.txt in the temp folder, opening and closing the
    ''' file on each call from both UI handlers and engine callbacks.
    ''' </summary>
    Private Sub AddToEventLog(Message As String)
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "setupLog.txt"), Format(Now, "HH:mm:ss ") & Message & vbCrLf)
    End Sub

    ''' <summary>
    ''' Every window close asks the engine to quit with exit code 1.
    ''' </summary>
    Private Sub SetupWindow_Closing(sender As Object, e As EventArgs) Handles Me.Closing
        BA.Engine.Quit(1)
    End Sub


    ''' <summary>
    ''' Shared by the cancel buttons. While Applying it flags Cancelled, marks the active row Failed
    ''' and relabels the button, and the engine stops when the next package begins; in any other
    ''' state it closes the window.
    ''' </summary>
    Private Sub Cancel(sender As Object)
        Dim button As Button = DirectCast(sender, Button)

        If (State <> InstallState.Cancelled) Then
            LogMessage("Cancelling...")
            ShowProgress = "Cancelling..."

            If (State = InstallState.Applying) Then
                State = InstallState.Cancelled
                ' If we're currently applying, tell the Engine we'd like to cancel.
                ' It may not execute the cancellation, eg, if an EXE package is currently
                ' running, in which case the EXE will continue running.
                ' Windows Installer packages are smart enough to stop their
                ' execution and rollback any changes.

                For Each row As LstRowType In MyComponents
                    If row.ComponentId = ActivePackage Then
                        row.IsLoading = False
                        row.ComponentState = ItemState.Failed
                    End If
                Next
                button.Content = "Finish"

            Else
                Me.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The button doubles as Finish: its label decides between cancelling and quitting with 0
    ''' before closing.
    ''' </summary>
    Private Sub CancelButtonFinal_Click(sender As Object, e As RoutedEventArgs) Handles CancelButtonFinal.Click

        If CancelButtonFinal.Content <> "Finish" Then
            Cancel(sender)
        Else
            BA.Engine.Quit(0)
            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' Quits the engine with 1 and then sets Cancelled, which redraws the page as cancelled through
    ''' Refresh.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        BA.Engine.Quit(1)
        State = InstallState.Cancelled
        Cancel(sender)
    End Sub

    ''' <summary>
    ''' Runs the same sequence as CancelButton_Click.
    ''' </summary>
    Private Sub CancelButtonOpt_Click(sender As Object, e As RoutedEventArgs) Handles CancelButtonOpt.Click
        BA.Engine.Quit(1)
        State = InstallState.Cancelled
        Cancel(sender)
    End Sub

    ''' <summary>
    ''' The server group is hidden when SQL Server, its components and NetRockey are all present.
    ''' Without the client, Setup All is preselected when an old path exists and SQL Server is
    ''' present, or when SQL Server or its components are missing; otherwise client-only is chosen.
    ''' Example: no old path, SQL present and components absent selects Setup All.
    ''' </summary>
    Private Sub InstallButton_Click(sender As Object, e As RoutedEventArgs) Handles InstallButton.Click
        If SqlServerPresent And SqlComponentsPresent And NetRockeyServerPresent Then
            grpServerSetup.Visibility = Visibility.Collapsed
        Else
            grpServerSetup.Visibility = Visibility.Visible

        End If
        If ProgramPresent Then
            grpClientSetup.Visibility = Visibility.Collapsed
        Else
            If DetectProgramPath() <> "" Then
                OldProgramFound = True
            End If
            If OldProgramFound And SqlServerPresent Then
                optSetupAll.IsChecked = True

            ElseIf OldProgramFound And Not SqlServerPresent Then
                chkClientSetup.IsChecked = True

            ElseIf Not SqlServerPresent OrElse Not SqlComponentsPresent Then
                optSetupAll.IsChecked = True

            Else
                chkClientSetup.IsChecked = True

            End If
        End If

        InstallationMode = InstallMode.Install
        SetupTabControl.SelectedIndex = 1
    End Sub

    ''' <summary>
    ''' Uninstall skips the option pages: it lists only the client package, disables both start
    ''' buttons, plans Uninstall and moves to Applying.
    ''' </summary>
    Private Sub UninstallButton_Click(sender As Object, e As RoutedEventArgs) Handles UninstallButton.Click
        InstallButton.IsEnabled = False
        UninstallButton.IsEnabled = False
        InstallationMode = InstallMode.Uninstall

        Dim clientRow As New LstRowType

        clientRow.ComponentName = "Accountant.msi"
        clientRow.ComponentId = "Accountant.msi"
        clientRow.ComponentState = ItemState.Absent
        clientRow.IsLoading = False

        MyComponents = New List(Of LstRowType)

        If IsNothing(clientRow) Then
        Else
            MyComponents.Add(clientRow)

        End If

        lstComponents.ItemsSource = MyComponents
        PlanAction(LaunchAction.Uninstall)
        State = InstallState.Applying


    End Sub

    Private Sub BA_PlanMsiFeature(sender As Object, e As PlanMsiFeatureEventArgs) Handles BA.PlanMsiFeature
        AddToEventLog("Plan Feature ID " & e.FeatureId & " PackageId " & e.PackageId & " State " & e.State & " Result " & e.Result)

    End Sub

    ''' <summary>
    ''' btnNext_Click sets these choices on page 1, and SetPathOptions, AdjustPackages and
    ''' PlanAction read them.
    ''' </summary>
    Private Property IsServerInstallation As Boolean
    Private Property IsClientInstallation As Boolean
    Private Property IsVSTOInstallation As Boolean
    Private Property IsComponentInstallation As Boolean

    ''' <summary>
    ''' Server plus client shows the DB and program paths, and client alone shows the program path
    ''' and the server name. Components alone hide all three, which lets btnNext_Click plan at once.
    ''' </summary>
    Private Sub SetPathOptions()

        If IsServerInstallation Then
            spSqlDbPath.Visibility = Visibility.Visible
            txtSqlServerName.Text = ""
            spSqlServerName.Visibility = Visibility.Collapsed
            If IsClientInstallation = False Then
                spProgramPath.Visibility = Visibility.Collapsed
            End If
        ElseIf IsComponentInstallation Then
            spProgramPath.Visibility = Visibility.Collapsed
            spSqlDbPath.Visibility = Visibility.Collapsed
            spSqlServerName.Visibility = Visibility.Collapsed
        End If

        If IsClientInstallation Then
            spProgramPath.Visibility = Visibility.Visible
            If IsServerInstallation = False Then
                spSqlServerName.Visibility = Visibility.Visible
                spSqlDbPath.Visibility = Visibility.Collapsed

            End If
        End If

    End Sub

    ''' <summary>
    ''' Page 1 turns the option controls and detection flags into the four install flags, page 2
    ''' validates and starts planning, and once Cancelled or Completed the button closes the window.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click, btnNextOpt.Click

        If SetupTabControl.SelectedIndex = 1 Then
            'Detect Client
            If Not ProgramPresent AndAlso (optSetupAll.IsChecked OrElse chkClientSetup.IsChecked) Then
                ' The client is installed only when it is not already present and Setup All or the
                ' client box is chosen; VSTO follows it when absent.
                IsClientInstallation = True

                'Detect VSTO
                If (optSetupAll.IsChecked OrElse chkClientSetup.IsChecked) AndAlso Not VstoPresent Then
                    IsVSTOInstallation = True
                Else
                    IsVSTOInstallation = False
                End If

            Else
                IsClientInstallation = False
                IsVSTOInstallation = False
            End If

            'Detect Server
            If (optServerSetup.IsChecked AndAlso chkSQLServer.IsChecked OrElse optSetupAll.IsChecked) AndAlso Not SqlServerPresent Then
                IsServerInstallation = True
            Else
                IsServerInstallation = False
            End If

            'Detect Server Components
            If (SqlServerPresent AndAlso optServerSetup.IsChecked AndAlso (chkRokey.IsChecked OrElse chkSQLServer.IsChecked)) OrElse
               ((Not NetRockeyServerPresent Or Not SqlComponentsPresent) AndAlso optSetupAll.IsChecked) Then
                IsComponentInstallation = True
            ElseIf IsServerInstallation Then
                IsComponentInstallation = True
            Else
                IsComponentInstallation = False
            End If

            SetPathOptions()

            ' If no path panel is shown, page 2 has nothing to ask, so planning starts directly.
            If spProgramPath.Visibility = Visibility.Collapsed AndAlso spSqlDbPath.Visibility = Visibility.Collapsed Then
                State = InstallState.Applying
                PlanAction(LaunchAction.Install)
            Else
                SetupTabControl.SelectedIndex = 2
            End If
        ElseIf SetupTabControl.SelectedIndex = 2 Then
            ' Validation errors block only on visible panels; a client-only install also needs a
            ' server name.
            If (Validation.GetHasError(txtSqlDbPath) And spSqlDbPath.Visibility = Visibility.Visible) Or
               (Validation.GetHasError(txtProgramPath) And spProgramPath.Visibility = Visibility.Visible) Then

                MsgBox("Correct path to continue")
                Exit Sub
            End If
            If (IsClientInstallation = True And IsServerInstallation = False) AndAlso (txtSqlServerName.Text.Trim = "") Then
                MsgBox("Fill server name to continue")
                Exit Sub
            End If
            Mouse.OverrideCursor = Cursors.Wait
            SetupTabControl.SelectedIndex = 3
            State = InstallState.Applying
            PlanAction(LaunchAction.Install)
        ElseIf State = InstallState.Cancelled Or State = InstallState.Completed Then
            Me.Close()
        End If

    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        ' Back is ignored while Applying and on the first page.
        If State <> InstallState.Applying AndAlso SetupTabControl.SelectedIndex > 0 Then
            SetupTabControl.SelectedIndex -= 1
        End If
    End Sub


    Private Sub btnBackOpt_Click(sender As Object, e As RoutedEventArgs) Handles btnBackOpt.Click
        If State <> InstallState.Applying AndAlso SetupTabControl.SelectedIndex > 0 Then
            SetupTabControl.SelectedIndex -= 1
        End If
    End Sub

    Private Sub BA_PlanPackageBegin(sender As Object, e As PlanPackageBeginEventArgs) Handles BA.PlanPackageBegin
        AddToEventLog("plan begin " & e.PackageId & " state " & e.State & "result " & e.Result.ToString)
    End Sub

    Private Sub BA_PlanPackageComplete(sender As Object, e As PlanPackageCompleteEventArgs) Handles BA.PlanPackageComplete
        AddToEventLog("plan complete " & e.PackageId & " state " & e.State & " status " & e.Status.ToString)

    End Sub

    ''' <summary>
    ''' Starts at the current path when it exists, otherwise at Program Files; a cancelled dialog
    ''' leaves the text unchanged.
    ''' </summary>
    Private Sub btnBrowseProgramPath_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowseProgramPath.Click

        Dim f As New System.Windows.Forms.FolderBrowserDialog

        If IO.Directory.Exists(txtProgramPath.Text.Trim) Then
            f.SelectedPath = txtProgramPath.Text
        Else
            f.RootFolder = Environment.SpecialFolder.ProgramFiles
        End If

        If f.ShowDialog <> Forms.DialogResult.Cancel Then
            txtProgramPath.Text = f.SelectedPath
        End If


    End Sub


    ''' <summary>
    ''' Starts at the current path when it exists, otherwise at the dialog's default root; a
    ''' cancelled dialog leaves the text unchanged.
    ''' </summary>
    Private Sub btnBrowseSqlDbPath_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowseSqlDbPath.Click

        Dim f As New System.Windows.Forms.FolderBrowserDialog

        If IO.Directory.Exists(txtSqlDbPath.Text.Trim) Then
            f.SelectedPath = txtSqlDbPath.Text
        End If

        If f.ShowDialog <> Forms.DialogResult.Cancel Then
            txtSqlDbPath.Text = f.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Sets the default paths, then prefers the root of a fixed D: drive for SQL data; that
    ''' three-character value is the form PlanAction passes without quotes.
    ''' </summary>
    Private Sub SetupWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim cDrives As IO.DriveInfo() = IO.DriveInfo.GetDrives()
        SqlDbPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Microsoft SQL Server"
        ProgramPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Example Vendor\SolriVik 7"

        For Each drv As IO.DriveInfo In cDrives
            If (drv.Name.ToUpper = "D:\") AndAlso (drv.DriveType = IO.DriveType.Fixed) Then
                SqlDbPath = drv.Name
                Exit For
            End If
        Next


    End Sub

    ''' <summary>
    ''' Stops the dispatcher captured in the constructor once the window unloads.
    ''' </summary>
    Private Sub SetupWindow_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        MyDispatcher.InvokeShutdown()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Shows the first validation error for the DB path, or clears the message when there is none.
    ''' </summary>
    Private Sub txtSqlDbPath_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSqlDbPath.TextChanged

        If Validation.GetHasError(txtSqlDbPath) Then
            dbPathErrorDescription.Text = Validation.GetErrors(txtSqlDbPath)(0).ErrorContent.ToString
        Else
            dbPathErrorDescription.Text = ""
        End If

    End Sub


    ''' <summary>
    ''' Shows the first validation error for the program path, or clears the message when there is
    ''' none.
    ''' </summary>
    Private Sub txtProgramPath_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtProgramPath.TextChanged
        If Validation.GetHasError(txtProgramPath) Then
            programPathErrorDescription.Text = Validation.GetErrors(txtProgramPath)(0).ErrorContent.ToString
        Else
            programPathErrorDescription.Text = ""
        End If


    End Sub

    ''' <summary>
    ''' Tests the typed server name; the cursor is restored before either message box, and a failure
    ''' also stores the detail in ErrorText.
    ''' </summary>
    Private Sub btnTestConnection_Click(sender As Object, e As RoutedEventArgs) Handles btnTestConnection.Click

        Dim errorobject As String = ""
        Mouse.OverrideCursor = Cursors.Wait
        If Not SQLCheckConnection(txtSqlServerName.Text.Trim, errorobject) Then
            ErrorText = "SQL Server test connection error: " & errorobject
            Mouse.OverrideCursor = Nothing
            MsgBox("Test connection failed!", , "Test connection")
        Else
            Mouse.OverrideCursor = Nothing
            MsgBox("Test connection ok!", , "Test connection")

        End If

    End Sub


    ''' <summary>
    ''' Choosing server setup ticks both server sub-options and leaving it clears them;
    ''' btnNext_Click and PlanAction read those boxes.
    ''' </summary>
    Private Sub optServerSetup_Checked(sender As Object, e As RoutedEventArgs) Handles optServerSetup.Checked
        chkSQLServer.IsChecked = True
        chkRokey.IsChecked = True
    End Sub

    Private Sub optServerSetup_Unchecked(sender As Object, e As RoutedEventArgs) Handles optServerSetup.Unchecked
        chkSQLServer.IsChecked = False
        chkRokey.IsChecked = False

    End Sub

    ''' <summary>
    ''' Returns display names for the known package ids; any other id comes back unchanged and so
    ''' shows raw in the progress text.
    ''' </summary>
    Private Function GetComponentNameByPackageId(PackageId As String) As String
        Select Case PackageId

            Case "AccountantServerComponents.msi"
                Return "SQL Server Components"
            Case "Accountant.msi"
                Return "SolriVik 7 Client"
            Case "SQLEXPRWT_x86_ENU.EXE"
                Return "SQL Server 2014"
            Case "vstor_redist.exe"
                Return "Visual Studio Tools for Office"
            Case Else
                Return PackageId
        End Select
    End Function

    ''' <summary>
    ''' Opens the hyperlink's URI with the shell's default handler.
    ''' </summary>
    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Process.Start(e.Uri.ToString())
    End Sub

    Private Sub SetupTabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SetupTabControl.SelectionChanged

    End Sub

End Class
