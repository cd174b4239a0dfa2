' Shows one red pushpin on an OpenStreetMap tile layer and lets the user drag it to pick a point,
' which is read and written through Location. The pushpin sits in a MapItemStorage attached to
' VectorLayer, so Location reads and writes it directly. Pressing the mouse on the pin turns off
' map scrolling and sets dragging. Each mouse move then moves the pin, and releasing the button
' turns scrolling back on. The window size is stored in the current user's registry when the
' window closes and restored when it loads.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Map
Imports Microsoft.Win32

Public Class MapWindow
    Sub New(ByVal Owner As Window)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Owner Is Nothing Then
            Me.Owner = Settings.HostingEnvironment
        Else
            Me.Owner = Owner
        End If
        Title = Core.Resources.Map
        OkButton.Content = Core.Resources.Ok
        CancelButton.Content = Core.Resources.Cancel
        firstActivateCall = True
        MinWidth = 100
        MinHeight = 100
        Dim storage As New MapItemStorage()
        VectorLayer.Data = storage
        Pushpin = New MapPushpin()
        Pushpin.Brush = Brushes.Red
        storage.Items.Add(Pushpin)
        OSMDataProvider.TileUriTemplate = "http://{subdomain}.tile.openstreetmap.org/{tileLevel}/{tileX}/{tileY}.png"
        Settings.SetFonts(Me)
    End Sub

    ''' <summary>
    ''' Read on the first activation to hide the buttons and disable OK. Enter and the pin drag
    ''' check it on every event, so it should be set before the window is shown.
    ''' </summary>
    Public Property IsReadOnly As Boolean
    Dim firstActivateCall As Boolean
    Private Pushpin As MapPushpin
    Public Property Location As GeoPoint
        Get
            Return Pushpin.Location
        End Get
        Set(ByVal value As GeoPoint)
            Pushpin.Location = value
        End Set
    End Property

    Private Sub ProcessEnter()
        If Not IsReadOnly Then
            DialogResult = True
        End If
    End Sub
    Private Sub DXWindow_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        If firstActivateCall Then
            firstActivateCall = False
            If IsReadOnly Then
                ButtonsPanel.Visibility = System.Windows.Visibility.Collapsed
                OkButton.IsEnabled = False
            End If
            ' A location of exactly 0,0 is treated as unset and replaced with the CommonConstants
            ' capital coordinates before the map is centred on it.
            If Location.Latitude = 0 AndAlso Location.Longitude = 0 Then Pushpin.Location = New GeoPoint(CommonConstants.CapitalLatitude(), CommonConstants.CapitalLongitude())
            MapControl.CenterPoint = Pushpin.Location
            MapControl.Focus()
        End If

    End Sub

    Private Sub View_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MapControl.PreviewKeyDown
        Select Case e.Key
            ' Enter closes with True only when the window is editable, but the key is marked
            ' handled either way.
            Case Key.Enter, Key.Return
                ProcessEnter()
                e.Handled = True
            Case Key.Escape
                e.Handled = True
                DialogResult = False
            Case Key.Tab
                ' Tab moves focus to OK and Shift+Tab to Cancel. Any other modifier combination is
                ' swallowed without moving focus.
                If Keyboard.Modifiers = System.Windows.Input.ModifierKeys.None Then
                    OkButton.Focus()
                ElseIf Keyboard.Modifiers = System.Windows.Input.ModifierKeys.Shift Then
                    CancelButton.Focus()
                End If
                e.Handled = True
        End Select
    End Sub

    Private dragging As Boolean = False
    Private Sub MapControl_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles MapControl.MouseDown
        ' The hit test uses the pointer position relative to MapControl, so a drag starts only
        ' when the press lands on the pin itself.
        If Not IsReadOnly AndAlso MapControl.CalcHitInfo(Mouse.GetPosition(MapControl)).InMapPushpin Then
            MapControl.EnableScrolling = False
            dragging = True
        End If
    End Sub

    Private Sub MapControl_MouseMove(sender As Object, e As MouseEventArgs) Handles MapControl.MouseMove
        If dragging Then
            Dim point As Point = Mouse.GetPosition(MapControl)
            ' The sampled point is shifted 25 pixels down before conversion, so the pin's location
            ' is taken from 25 pixels below the cursor.
            point.Y += 25
            Pushpin.Location = VectorLayer.ScreenToGeoPoint(point)
        End If
    End Sub

    Private Sub MapControl_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles MapControl.MouseUp
        If dragging Then
            MapControl.EnableScrolling = True
            dragging = False
        End If
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        DialogResult = True
    End Sub

    Private Sub MapWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' CreateSubKey opens the key or creates it, so the size is saved even on the first run.
        Dim regkey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & "\MapWindow")
        If Not regkey Is Nothing Then
            regkey.SetValue("Width", Me.Width)
            regkey.SetValue("Height", Me.Height)
            regkey.Close()
        End If
    End Sub

    Private Sub MapWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim regkey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\MapWindow", False)
        If Not regkey Is Nothing Then
            Dim value As Double = 0
            ' A missing value falls back to "0", which fails the greater-than-zero test, so the
            ' XAML size stays unless a positive saved size parses.
            If Double.TryParse(regkey.GetValue("Width", "0").ToString, value) AndAlso value > 0 Then Me.Width = value
            Dim value2 As Double = 0
            If Double.TryParse(regkey.GetValue("Height", "0").ToString, value2) AndAlso value2 > 0 Then Me.Height = value2
            regkey.Close()
        End If
    End Sub

    Private Sub OSMDataProvider_WebRequest(ByVal sender As Object, ByVal e As MapWebRequestEventArgs) Handles OSMDataProvider.WebRequest
        ' Applied to every tile request the OpenStreetMap provider sends.
        e.Referer = "https://www.openstreetmap.org/"
        e.UserAgent = "map-viewer.example"
    End Sub
End Class
