' Shows a settings panel where the user picks the application theme from a list of preview images
' and changes the interface font family and size, and stores the choices in the current user's
' registry key. FillSettings builds the theme list and the ThemesList index map, and SaveSettings
' reads that map, so FillSettings must run first. ChangeFont swaps in a font editor and marks the
' font as changed. SaveSettings writes only the values that changed, applies the font to the
' hosting environment, and reports whether anything differed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors
Imports Microsoft.Win32

Partial Public Class AsFontsPanel
    ''' <summary>
    ''' Maps each combo item position to its theme name. Entries are added in the same order as the
    ''' items, so SelectedIndex can be used directly as the key.
    ''' </summary>
    Private ThemesList As Dictionary(Of Integer, String)
    ''' <summary>
    ''' InitThemes sets this when a listed theme matches the stored one. SaveSettings replaces it
    ''' with the theme that is selected.
    ''' </summary>
    Private defTheme As DevExpress.Xpf.Core.Theme
    Private FontEditComboBox As DevExpress.Xpf.Editors.FontEdit
    ''' <summary>
    ''' Becomes True only when ChangeFont creates the font editor. SaveSettings writes the font
    ''' family only in that case.
    ''' </summary>
    Private Property FontChanged As Boolean = False
    Public Sub New()
        InitializeComponent()
        Settings.SetFonts(Me)
        ThemesLayoutItem.Label = QuataVik.Core.Resources.Themes
        FontsLayoutGroup.Header = QuataVik.Core.Resources.Fonts_Interface

        ChangeFontButton.Content = QuataVik.Core.Resources.ChangeFont
        AddHandler ChangeFontButton.Click, AddressOf ChangeFont
    End Sub
    Public Sub FillSettings()
        InitThemes()
        FontTextEdit.EditValue = Settings.GetFontFamily(True)

        FontSizeComboBox.EditValue = Settings.GetFontSize(True)
        FontSizeComboBox.Items.AddRange(New Object() {"10", "11", "12", "13", "14"})
    End Sub
    Public Function SaveSettings() As Boolean
        Dim SelectedThemeIndex As Integer = ThemesComboBox.SelectedIndex
        If SelectedThemeIndex >= -1 Then
            defTheme = DevExpress.Xpf.Core.Theme.FindTheme(ThemesList(SelectedThemeIndex).ToString)
        End If

        Dim RegKey As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
        Dim CurrentTheme As String = Settings.GetApplicationTheme(True)
        ' The result is True if the selected theme name differs from the stored one or the font
        ' was changed. For example, a stored "Office2013" with "Office2010Blue" selected gives
        ' True.
        Dim IsThemeChanged As Boolean = CurrentTheme <> defTheme.Name OrElse FontChanged
        If CurrentTheme <> defTheme.Name Then
            RegKey.SetValue("ApplicationTheme", defTheme.Name)
        End If
        If FontChanged Then
            RegKey.SetValue("FontFamily", FontEditComboBox.Text)
            Settings.HostingEnvironment.SetValue(FontFamilyProperty, New FontFamily(FontEditComboBox.Text))
        End If
        ' The stored FontSize is read before the write on the next line, so the comparison sees
        ' the old value. A stored "12" with "14" selected counts as a change.
        Dim IsChanged As Boolean = IsThemeChanged OrElse CStr(RegKey.GetValue("FontSize")) <> FontSizeComboBox.EditValue.ToString
        RegKey.SetValue("FontSize", CDbl(FontSizeComboBox.EditValue).ToString)
        RegKey.Close()
        ' The size is applied to the hosting environment on every save, whether or not it changed.
        Settings.HostingEnvironment.SetValue(FontSizeProperty, CDbl(FontSizeComboBox.EditValue))
        Return IsChanged
    End Function
    Private Sub ChangeFont(sender As Object, e As RoutedEventArgs)
        ' The editor is created on the first click only, and later clicks do nothing. It starts
        ' with the stored font family.
        If FontEditComboBox Is Nothing Then
            FontEditComboBox = New FontEdit
            FontLayoutItem.Content = FontEditComboBox
            FontEditComboBox.Text = Settings.GetFontFamily(True)
            FontChanged = True
        End If
    End Sub
    Private Sub InitThemes()
        Dim curTheme As String = Settings.GetApplicationTheme(True)
        Dim ind As Integer = 0
        ThemesList = New Dictionary(Of Integer, String)
        With ThemesComboBox
            If .Items.Count > 0 Then
                .Items.Clear()
            End If

            ' For these system types, one extra theme tied to the system type is added ahead of
            ' the standard themes, so it takes index 0.
            If SettingsHelper.SystemType.Inlist(SystemTypes.Trade, SystemTypes.MarketPlace, SystemTypes.SalesManagement) Then
                Dim AppendTheme As DevExpress.Xpf.Core.Theme = Nothing
                Dim ThemeImage As String = ""
                If SettingsHelper.SystemType.Inlist(SystemTypes.Trade, SystemTypes.MarketPlace) Then
                    AppendTheme = New DevExpress.Xpf.Core.Theme("Office2013Green", "DevExpress.Xpf.Themes.Office2013Green.v19.1", "Standard Themes", Nothing, Nothing, Nothing)
                    ThemeImage = "Office2013Green.png"
                ElseIf SettingsHelper.SystemType = SystemTypes.SalesManagement Then
                    AppendTheme = New DevExpress.Xpf.Core.Theme("Office2013Orange", "DevExpress.Xpf.Themes.Office2013Orange.v19.1", "Standard Themes", Nothing, Nothing, Nothing)
                    ThemeImage = "Office2013Orange.png"
                End If
                If Not String.IsNullOrWhiteSpace(ThemeImage) Then
                    Dim img As New Image()
                    img.Source = Settings.GetImage(ThemeImage, False, "Themes/")
                    img.SnapsToDevicePixels = True
                    img.Stretch = Stretch.Fill
                    ThemesList.Add(ind, AppendTheme.Name.Trim)
                    .Items.Add(img)
                    If AppendTheme.Name = curTheme Then
                        .SelectedIndex = ind
                        defTheme = AppendTheme
                    End If
                    ind = ind + 1
                End If
            End If

            ' Only themes with a known preview image are listed. Skipped themes do not use up an
            ' index, so the ThemesList keys stay contiguous with the combo items.
            For Each theme In DevExpress.Xpf.Core.Theme.Themes
                Dim ThemeImage As String
                Select Case theme.Name
                    Case "Office2013"
                        ThemeImage = "Office2013.png"
                    Case "Office2013DarkGray"
                        ThemeImage = "Office2013DarkGray.png"
                    Case "Office2013LightGray"
                        ThemeImage = "Office2013LightGray.png"
                    Case "Office2010Blue"
                        ThemeImage = "Office2010Blue.png"
                    Case "Office2010Silver"
                        ThemeImage = "Office2010Silver.png"
                    Case "Office2010Black"
                        ThemeImage = "Office2010Black.png"
                    Case Else
                        ThemeImage = ""
                End Select

                If Not String.IsNullOrWhiteSpace(ThemeImage) Then
                    Dim img As New Image()
                    img.Source = Settings.GetImage(ThemeImage, False, "Themes/")
                    img.SnapsToDevicePixels = True
                    img.Stretch = Stretch.Fill
                    ThemesList.Add(ind, theme.Name.Trim)
                    .Items.Add(img)
                    If theme.Name = curTheme Then
                        .SelectedIndex = ind
                        defTheme = theme
                    End If
                    ind = ind + 1
                End If

            Next theme
            ' If the stored theme is not in the list, the first entry is selected. In that case
            ' defTheme is not set here.
            If .SelectedIndex = -1 Then
                .SelectedIndex = 0
            End If
        End With
    End Sub
End Class
