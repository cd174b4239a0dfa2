' Shows a borderless modal login dialog that collects a user name, password and database, then
' authenticates through the hosting environment's BOS object. The constructor builds the whole
' layout in code on a four-column, ten-row grid, with an optional image to its left. It fills the
' database and login fields from the current user's registry key. Subclasses adjust it through
' three overridable hooks: image URI, button style and touch-screen mode, which swaps the
' free-text login box for a drop-down of available users. On OK the handler logs out, resolves the
' server for the chosen database and authenticates; on success it writes the choices back to the
' registry and updates the host's status bar and title.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Threading
Imports QuataVik.Core.UI.DirectoriesInner
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.ConnectionManagment
Imports QuataVik.Core.UI.ChoiceConstants
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.LayoutControl
Imports System.Net.Mail
Imports QuataVik.Core.SettingsInner
Imports Microsoft.Win32
Public Class LoginWindowBase
    Inherits Window

    ''' <summary>
    ''' WithEvents is needed so the Handles clauses below can attach to these controls' Click
    ''' events.
    ''' </summary>
    Protected WithEvents CloseTitleButton As Button
    ''' <summary>
    ''' Only one of LoginName and LoginList is ever created, depending on TouchScreen; the other
    ''' stays Nothing, so every access to them is branched on TouchScreen.
    ''' </summary>
    Protected WithEvents DBList As DropDownControl
    Protected WithEvents LoginName As TextEdit
    Protected WithEvents LoginList As DropDownControl
    Protected WithEvents Password As PasswordBoxEdit
    Protected WithEvents OkButton As Button
    Protected WithEvents CancelButton As Button
    Protected CapsLockOn As TextBlock
    ''' <summary>
    ''' Loaded once in the constructor, this list backs the database drop-down and is also searched
    ''' in OkButton_Click to find the server for the chosen database.
    ''' </summary>
    Private DBSourcreList As List(Of AvailableDatabase)
    ''' <summary>
    ''' Filled only in touch-screen mode, where it backs the LoginList drop-down.
    ''' </summary>
    Private UsersList As List(Of AvailableUsersDataProvider.DataRow)
    ''' <summary>
    ''' Captured once from IsTouchScreen during construction, so the later handlers use the same
    ''' branch that built the controls.
    ''' </summary>
    Private TouchScreen As Boolean

    ''' <summary>
    ''' Help topic passed to ShowHelp when F1 is pressed.
    ''' </summary>
    Private Property HelpID As String = "workbeginning"

    Public Sub New()
        MyBase.New()

        ' The owner is the hosting environment, which CenterOwner uses to centre the dialog.
        Owner = Settings.HostingEnvironment()
        ShowInTaskbar = False
        ResizeMode = ResizeMode.NoResize
        Topmost = False
        ' With no system chrome, CloseTitleButton and the Cancel/Escape key are the only ways to
        ' close the window without logging in.
        WindowStyle = WindowStyle.None
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Height = 380
        Width = 690

        Dim MainStackPanel = New StackPanel()
        Me.Content = MainStackPanel
        MainStackPanel.Orientation = Orientation.Horizontal
        ' An empty or whitespace result from the ImageURI hook means no image is added.
        Dim iconSource = ImageURI()
        If Not String.IsNullOrWhiteSpace(iconSource) Then
            Dim imageSource = Settings.GetImage(iconSource, False, "")
            Dim i = New Image()
            i.Source = imageSource
            i.Stretch = Stretch.None
            MainStackPanel.Children.Add(i)
        End If

        Dim MainGrid = New Grid()
        MainStackPanel.Children.Add(MainGrid)

        ' Without an image the window shrinks to 370 wide. With one, the grid gets 690 - 280 = 410
        ' pixels, leaving 280 for the image.
        If String.IsNullOrWhiteSpace(iconSource) Then
            Me.Width = 370
        Else
            MainGrid.Width = Me.Width - 280
        End If

        'Grid turi 4 kolonas
        Dim colLeft = New ColumnDefinition()
        ' The fixed outer columns (60 and 56 pixels) act as margins. The two star columns split
        ' the remaining width equally, so OK and Cancel get the same width.
        colLeft.Width = New GridLength(60, GridUnitType.Pixel)
        Dim colValue1 = New ColumnDefinition()
        colValue1.Width = New GridLength(1, GridUnitType.Star)
        Dim colValue2 = New ColumnDefinition()
        colValue2.Width = New GridLength(1, GridUnitType.Star)
        Dim colRight = New ColumnDefinition()
        colRight.Width = New GridLength(56, GridUnitType.Pixel)
        MainGrid.ColumnDefinitions.Add(colLeft)
        MainGrid.ColumnDefinitions.Add(colValue1)
        MainGrid.ColumnDefinitions.Add(colValue2)
        MainGrid.ColumnDefinitions.Add(colRight)

        'Grid turi 10 eiluciu
        Dim rowTitle = New RowDefinition()
        ' Controls are placed by row index, not by these variable names. For example, the login
        ' editor goes in index 3 (rowPassword) and the database drop-down in index 7
        ' (rowDBComment).
        rowTitle.Height = New GridLength(43, GridUnitType.Pixel)
        Dim rowUserName = New RowDefinition()
        rowUserName.Height = New GridLength(45, GridUnitType.Pixel)
        Dim rowUserEdit = New RowDefinition()
        rowUserEdit.Height = New GridLength(28, GridUnitType.Pixel)
        Dim rowPassword = New RowDefinition()
        rowPassword.Height = New GridLength(30, GridUnitType.Pixel)
        Dim rowPasswordInsert = New RowDefinition()
        rowPasswordInsert.Height = New GridLength(35, GridUnitType.Pixel)
        Dim rowDBName = New RowDefinition()
        rowDBName.Height = New GridLength(30, GridUnitType.Pixel)
        Dim rowDBEdit = New RowDefinition()
        rowDBEdit.Height = New GridLength(35, GridUnitType.Pixel)
        Dim rowDBComment = New RowDefinition()
        rowDBComment.Height = New GridLength(30, GridUnitType.Pixel)
        Dim rowButtons = New RowDefinition()
        rowButtons.Height = New GridLength(45, GridUnitType.Pixel)
        Dim rowCapsLock = New RowDefinition()
        rowCapsLock.Height = New GridLength(1, GridUnitType.Star)
        MainGrid.RowDefinitions.Add(rowTitle)
        MainGrid.RowDefinitions.Add(rowUserName)
        MainGrid.RowDefinitions.Add(rowUserEdit)
        MainGrid.RowDefinitions.Add(rowPassword)
        MainGrid.RowDefinitions.Add(rowPasswordInsert)
        MainGrid.RowDefinitions.Add(rowDBName)
        MainGrid.RowDefinitions.Add(rowDBEdit)
        MainGrid.RowDefinitions.Add(rowDBComment)
        MainGrid.RowDefinitions.Add(rowButtons)
        MainGrid.RowDefinitions.Add(rowCapsLock)

        Me.CloseTitleButton = New Button()
        CloseTitleButton.ToolTip = QuataVik.Core.Resources.Close    'Uždaryti
        CloseTitleButton.IsTabStop = False
        CloseTitleButton.HorizontalAlignment = HorizontalAlignment.Center
        CloseTitleButton.VerticalAlignment = VerticalAlignment.Top
        CloseTitleButton.Margin = New Thickness(0, 15, 0, 0)
        ' FindResource throws if the key cannot be resolved. The toolbar button style gives the
        ' close button a flat look.
        CloseTitleButton.Style = Me.FindResource(ToolBar.ButtonStyleKey)
        Dim imageSource1 = Settings.GetImage("Login_close_16.png", False, "")
        Dim i1 = New Image()
        i1.Source = imageSource1
        i1.Width = 16
        i1.Height = 16
        CloseTitleButton.Content = i1
        ' Placed in the narrow top-right column, where a title-bar close button would be.
        Grid.SetRow(CloseTitleButton, 0)
        Grid.SetColumn(CloseTitleButton, 3)
        MainGrid.Children.Add(CloseTitleButton)

        Dim LoginTitle = New TextBlock()
        LoginTitle.Text = QuataVik.Core.Resources.Login 'Prisijungimas
        LoginTitle.FontSize = 22
        LoginTitle.Foreground = Brushes.Gray
        Grid.SetRow(LoginTitle, 1)
        Grid.SetColumn(LoginTitle, 1)
        Grid.SetColumnSpan(LoginTitle, 2)
        MainGrid.Children.Add(LoginTitle)

        Dim LoginNameLabel = New TextBlock()
        LoginNameLabel.VerticalAlignment = VerticalAlignment.Center
        LoginNameLabel.Text = QuataVik.Core.Resources.UserName 'Vartotojas:
        LoginNameLabel.FontSize = 13
        LoginNameLabel.Foreground = Brushes.Gray
        Grid.SetRow(LoginNameLabel, 2)
        Grid.SetColumn(LoginNameLabel, 1)
        Grid.SetColumnSpan(LoginNameLabel, 2)
        MainGrid.Children.Add(LoginNameLabel)

        TouchScreen = IsTouchScreen()
        If TouchScreen Then
            Me.LoginList = New DropDownControl()
            LoginList.Name = "LoginList"
            LoginList.CodeEdit.CharacterCasing = CharacterCasing.Upper
            LoginList.CodeEdit.FontSize = 13
            Grid.SetRow(LoginList, 3)
            Grid.SetColumn(LoginList, 1)
            Grid.SetColumnSpan(LoginList, 2)
            MainGrid.Children.Add(LoginList)
            ' Ties the inner editor's height to the 30-pixel row the drop-down occupies (index 3).
            LoginList.InnerCodeEdit.Height = rowPassword.Height.Value
            ' The negative right margin lets the control extend 17 pixels past column 2 into the
            ' fixed right column.
            LoginList.Margin = New Thickness(0, 0, -17, 0)
            UsersList = Settings.HostingEnvironment().BOS().GetAvailableUsers()
            LoginList.IsRequired = False
            LoginList.DataView = New AvailableUsersDataView(Settings.HostingEnvironment().BOS(), UsersList)
            LoginList.Owner = Me
            LoginList.ShowComment = False
            LoginList.Width = LoginList.RecommendedWidth()
        Else
            LoginName = New TextEdit()
            Me.LoginName.Name = "LoginName"
            LoginName.CharacterCasing = CharacterCasing.Upper
            LoginName.FontSize = 13
            Grid.SetRow(LoginName, 3)
            Grid.SetColumn(LoginName, 1)
            Grid.SetColumnSpan(LoginName, 2)
            MainGrid.Children.Add(LoginName)
        End If

        Dim PasswordLabel = New TextBlock()
        PasswordLabel.VerticalAlignment = VerticalAlignment.Center
        PasswordLabel.Text = QuataVik.Core.Resources.Password 'Slaptažodis:
        PasswordLabel.FontSize = 13
        PasswordLabel.Foreground = Brushes.Gray
        Grid.SetRow(PasswordLabel, 4)
        Grid.SetColumn(PasswordLabel, 1)
        Grid.SetColumnSpan(PasswordLabel, 2)
        MainGrid.Children.Add(PasswordLabel)

        Me.Password = New PasswordBoxEdit()
        Me.Password.Name = "Password"
        Password.FontSize = 13
        Grid.SetRow(Password, 5)
        Grid.SetColumn(Password, 1)
        Grid.SetColumnSpan(Password, 2)
        MainGrid.Children.Add(Password)

        Dim DBListLabel = New TextBlock()
        DBListLabel.VerticalAlignment = VerticalAlignment.Center
        DBListLabel.Text = QuataVik.Core.Resources.Database 'Duomenų bazė:
        DBListLabel.FontSize = 13
        DBListLabel.Foreground = Brushes.Gray
        Grid.SetRow(DBListLabel, 6)
        Grid.SetColumn(DBListLabel, 1)
        Grid.SetColumnSpan(DBListLabel, 2)
        MainGrid.Children.Add(DBListLabel)

        Me.DBList = New DropDownControl()
        Me.DBList.Name = "DBList"
        DBList.CodeEdit.FontSize = 13
        Grid.SetRow(DBList, 7)
        Grid.SetColumn(DBList, 1)
        Grid.SetColumnSpan(DBList, 2)
        MainGrid.Children.Add(DBList)

        ' Same sizing as LoginList: the drop-down sits in index 7, whose row height is 30.
        DBList.InnerCodeEdit.Height = rowDBComment.Height.Value
        DBList.Margin = New Thickness(0, 0, -17, 0)
        DBSourcreList = Settings.HostingEnvironment().BOS().GetAvailableDatabases(True)
        DBList.IsRequired = False
        DBList.DataView = New AvailableDatabasesDataView(Settings.HostingEnvironment().BOS(), DBSourcreList)
        DBList.Owner = Me
        DBList.ShowComment = False
        DBList.Width = DBList.RecommendedWidth()

        OkButton = New Button()
        OkButton.Name = "OkButton"
        OkButton.FontSize = 13
        ' IsDefault makes Enter trigger OkButton_Click. IsCancel on the Cancel button lets WPF
        ' close the dialog with DialogResult False on Escape or click, without a handler.
        OkButton.IsDefault = True
        OkButton.HorizontalContentAlignment = HorizontalAlignment.Center
        OkButton.UseLayoutRounding = True
        OkButton.Content = QuataVik.Core.Resources.Ok
        OkButton.Margin = New Thickness(0, 25, 5, -10)
        ' Setting the DevExpress theme name to "None" keeps the theme from restyling the button,
        ' so the style from ButtonsStyle applies.
        ThemeManager.SetThemeName(OkButton, "None")
        OkButton.Style = ButtonsStyle()
        MainGrid.Children.Add(OkButton)
        Grid.SetRow(OkButton, 8)
        Grid.SetColumn(OkButton, 1)

        CancelButton = New Button()
        CancelButton.Name = "CancelButton"
        CancelButton.FontSize = 13
        CancelButton.IsCancel = True
        CancelButton.HorizontalContentAlignment = HorizontalAlignment.Center
        CancelButton.UseLayoutRounding = True
        CancelButton.Content = QuataVik.Core.Resources.Cancel
        CancelButton.Margin = New Thickness(5, 25, 0, -10)
        CancelButton.Style = ButtonsStyle()
        ThemeManager.SetThemeName(CancelButton, "None")
        MainGrid.Children.Add(CancelButton)
        Grid.SetRow(CancelButton, 8)
        Grid.SetColumn(CancelButton, 2)

        CapsLockOn = New TextBlock()
        CapsLockOn.VerticalAlignment = VerticalAlignment.Center
        CapsLockOn.HorizontalAlignment = HorizontalAlignment.Center
        ' This initial text is replaced on the first Activated event, when ChanginglblCapsLockOn
        ' sets it from the Caps Lock state.
        CapsLockOn.Text = QuataVik.Core.Resources.Database 'Duomenų bazė:
        CapsLockOn.FontSize = 13
        CapsLockOn.Foreground = Brushes.Red
        Grid.SetRow(CapsLockOn, 9)
        Grid.SetColumn(CapsLockOn, 1)
        Grid.SetColumnSpan(CapsLockOn, 2)
        MainGrid.Children.Add(CapsLockOn)

        ' OpenSubKey returns Nothing when the key does not exist yet, such as before the first
        ' successful login, and opens it read-only.
        Dim RegKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey)
        If RegKey IsNot Nothing Then
            Dim LastDB As String = RegKey.GetValue("LastDB", "")
            ' If the remembered database is no longer available, the first listed one is chosen.
            ' If the list is empty, DBList.Code stays unset and OK will stop on the empty code.
            Dim DBTxt = (From Db In DBSourcreList
                         Where Db.Name = LastDB).Select(Function(Db) Db)
            If DBTxt.Count > 0 Then
                DBList.Code = DBTxt(0).Name
            ElseIf DBSourcreList.Count > 0 Then
                DBList.Code = DBSourcreList(0).Name
            End If

            If TouchScreen Then
                ' A missing LastLogin value falls back to ADMIN.
                LoginList.Code = RegKey.GetValue("LastLogin", "ADMIN")
            Else
                LoginName.Text = RegKey.GetValue("LastLogin", "ADMIN")
            End If

            RegKey.Close()
        Else
            If DBSourcreList.Count > 0 Then
                DBList.Code = DBSourcreList(0).Name
            End If
            If TouchScreen Then
                LoginList.Code = "ADMIN"
            Else
                LoginName.Text = "ADMIN"
            End If
        End If

        ' Focus goes to the password, since login and database are usually already filled.
        Password.Focus()
    End Sub

    ''' <summary>
    ''' Subclass hook for the side image. Return an empty string for no image and the narrow
    ''' 370-pixel window.
    ''' </summary>
    Protected Overridable Function ImageURI() As String
        Return ""
    End Function

    ''' <summary>
    ''' Looks up a style keyed by ComponentResourceKey on this type. FindResource throws if no such
    ''' resource is available.
    ''' </summary>
    Protected Overridable Function ButtonsStyle() As Style
        Return MyBase.FindResource(New ComponentResourceKey(GetType(LoginWindowBase), "LoginWindowBaseButtonStyle"))
    End Function

    ''' <summary>
    ''' Called from the base constructor, so an override runs before the subclass constructor body
    ''' and its field initializers, and cannot rely on them.
    ''' </summary>
    Protected Overridable Function IsTouchScreen() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Setting DialogResult on a window shown with ShowDialog closes it, with False as the result.
    ''' </summary>
    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CloseTitleButton.Click
        Me.DialogResult = False
    End Sub


    ''' <summary>
    ''' Caps Lock may have changed while the dialog was inactive, so the warning is refreshed on
    ''' every activation.
    ''' </summary>
    Private Sub LoginWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ChanginglblCapsLockOn()
    End Sub

    ''' <summary>
    ''' PreviewKeyDown tunnels, so the window sees Caps Lock and F1 before the focused editor
    ''' handles them.
    ''' </summary>
    Private Sub LoginWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Capital Then
            ChanginglblCapsLockOn()
        End If
        'F1 - pagalba
        If (Keyboard.Modifiers = ModifierKeys.None And e.Key = Key.F1) Then
            ' Fires only for F1 with no modifier keys held.
            Settings.HostingEnvironment().ShowHelp(HelpID)
        End If
    End Sub

    ''' <summary>
    ''' Uses the Windows Forms key-state check. When Caps Lock is off, the label is collapsed and
    ''' its text cleared.
    ''' </summary>
    Private Sub ChanginglblCapsLockOn()
        If System.Windows.Forms.Control.IsKeyLocked(System.Windows.Forms.Keys.CapsLock) Then
            CapsLockOn.Text = QuataVik.Core.Resources.CapsLockIsOn
            CapsLockOn.Visibility = Visibility.Visible
        Else
            CapsLockOn.Text = ""
            CapsLockOn.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' OK flow: validate the database choice, log out, find the server, authenticate, then close
    ''' and persist the choices. Failures are sorted by exception type and message in the Catch
    ''' blocks.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OkButton.Click
        Dim MandatoryDB = ""
        Try
            ' A failed validation or an empty code focuses and selects the database editor and
            ' returns before Logout, leaving the session untouched.
            If Not DBList.DoValidate() Then
                DBList.InnerCodeEdit.Focus()
                DBList.InnerCodeEdit.SelectAll()
                Return
            End If
            MandatoryDB = DBList.Code

            If String.IsNullOrWhiteSpace(MandatoryDB) Then
                DBList.InnerCodeEdit.Focus()
                DBList.InnerCodeEdit.SelectAll()
                Return
            End If

            ' Logout is called before any authentication attempt, including attempts that then
            ' fail.
            Settings.HostingEnvironment().BOS().Logout()

            Dim ServerName = ""
            ' Takes the server of the first database whose name matches. A missing or blank
            ' server, for example a row whose ServerName is "", falls back to
            ' BOS().MasterSQLServer.
            Dim DB = (From row In DBSourcreList
                             Where row.Name = MandatoryDB).Select(Function(row) row.ServerName)
            If DB.Count > 0 Then
                ServerName = DB(0)
            End If
            If String.IsNullOrWhiteSpace(ServerName) Then
                ServerName = Settings.HostingEnvironment().BOS().MasterSQLServer
            End If
            Dim UserName As String
            If TouchScreen Then
                UserName = LoginList.Code
            Else
                ' The typed name is trimmed, while the drop-down code is used as is. The password
                ' is also trimmed before Authenticate.
                UserName = LoginName.Text.Trim()
            End If
            Settings.HostingEnvironment().BOS().Authenticate(ServerName, UserName, MandatoryDB, Password.Text.Trim(), True)

            ' Setting DialogResult closes the dialog, but this handler keeps running, so the
            ' registry and status-bar updates below still happen.
            Me.DialogResult = True

            ' CreateSubKey opens the key for writing, creating it if needed. LastDB and LastLogin
            ' are what the constructor reads next time; ServerName is not read back in this class.
            Dim RegKey1 = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
            RegKey1.SetValue("LastDB", MandatoryDB)
            RegKey1.SetValue("LastLogin", UserName)
            RegKey1.SetValue("ServerName", Settings.HostingEnvironment().BOS().SqlServer)
            RegKey1.Close()

            ' The status bar shows the user and the company name from BOS().CoreParams(), and the
            ' host title is set to the database name.
            Settings.HostingEnvironment().StatusBarLogin = UserName
            Settings.HostingEnvironment().StatusBarDBName = Settings.HostingEnvironment().BOS().CoreParams().CompanyName
            Settings.HostingEnvironment().setTitle(MandatoryDB)

        Catch ex As EmergencyModeException
            If Not Mouse.OverrideCursor Is Nothing Then
                Mouse.OverrideCursor = Nothing
            End If
            If Settings.HostingEnvironment().BOS().ActiveTrans() Then
                Settings.HostingEnvironment().BOS().RollBackTrans()
            End If

            If Not Settings.HostingEnvironment().BOS().IsAdmin Then
                MessageBox.Show(QuataVik.Core.Resources.MsgDatabaseIsCorrupted, QuataVik.Core.Resources.Login, MessageBoxButton.OK)
                Settings.HostingEnvironment().BOS().Logout()
                Exit Sub
            End If

            If MessageBox.Show(QuataVik.Core.Resources.ActivateEmergencyMode, QuataVik.Core.Resources.Login, MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then
                Settings.HostingEnvironment().BOS().Logout()
                Exit Sub
            End If

            Settings.HostingEnvironment().StatusBarDBName = MandatoryDB + " - " + QuataVik.Core.Resources.EmergencyMode.ToString
            Me.DialogResult = True
        Catch ex As Exception
            ' Other errors are sorted by matching localized message text. An incorrect password
            ' refocuses the password box, while an unknown user, denied access or empty name
            ' refocuses the login field. The unknown-user text is formatted with the current name,
            ' so it matches only when that exact name appears. ErrorHandler receives every such
            ' exception either way.
            If ex.Message.Contains(QuataVik.Core.Resources.PasswordIsIncorrect) Then
                Password.Focus()
                Password.SelectAll()
            ElseIf ex.Message.Contains(String.Format(QuataVik.Core.Resources.UserDoseNotExists, If(TouchScreen, LoginList.Code, LoginName.Text.Trim))) _
                OrElse ex.Message.Contains(QuataVik.Core.Resources.UsersAccessDenied) OrElse ex.Message.Contains(QuataVik.Core.Resources.UserNameIsEmpty) Then
                If TouchScreen Then
                    LoginList.InnerCodeEdit.Focus()
                    LoginList.InnerCodeEdit.SelectAll()
                Else
                    LoginName.Focus()
                    LoginName.SelectAll()
                End If
            End If
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try
    End Sub

End Class
