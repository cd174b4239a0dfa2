' Turns the configured font size, and for some methods the application theme, into pixel widths
' and heights for controls. Widths are sized for character counts, digit counts, dates, times and
' month-year values. Each method reads Settings.GetFontSize on every call, so results follow the
' current settings and nothing is cached. Font sizes 10 and 11 are the baseline, and sizes 12, 13
' and anything else use fixed factors. The Office2013 theme family gets extra room for numbers,
' dates and month-year values. ConfigureLine separately styles a separator rectangle from the
' DevExpress theme name.
Imports System.Windows
Imports System.Windows.Media

Public Class SizeCalculator

    ''' <summary>
    ''' The result is a per-character base width picked by string length, multiplied by the font
    ''' size and then by a shrink factor that grows with font size.
    ''' </summary>
    Public Shared Function WidthForString(length As Integer) As Double

        Dim defaultWidth As Single

        ' Lengths 1 to 8 use uneven steps, and lengths 8 to 25 grow by exactly 1.0 per character.
        ' Zero, negative or longer lengths fall to Case Else and get the widest base, 28.8.
        Select Case length
            Case 1
                defaultWidth = 3.6
            Case 2
                defaultWidth = 4.5
            Case 3
                defaultWidth = 5.6
            Case 4
                defaultWidth = 6.5
            Case 5
                defaultWidth = 7.6
            Case 6
                defaultWidth = 8.7
            Case 7
                defaultWidth = 9.8
            Case 8
                defaultWidth = 10.8
            Case 9
                defaultWidth = 11.8
            Case 10
                defaultWidth = 12.8
            Case 11
                defaultWidth = 13.8
            Case 12
                defaultWidth = 14.8
            Case 13
                defaultWidth = 15.8
            Case 14
                defaultWidth = 16.8
            Case 15
                defaultWidth = 17.8
            Case 16
                defaultWidth = 18.8
            Case 17
                defaultWidth = 19.8
            Case 18
                defaultWidth = 20.8
            Case 19
                defaultWidth = 21.8
            Case 20
                defaultWidth = 22.8
            Case 21
                defaultWidth = 23.8
            Case 22
                defaultWidth = 24.8
            Case 23
                defaultWidth = 25.8
            Case 24
                defaultWidth = 26.8
            Case 25
                defaultWidth = 27.8
            Case Else
                defaultWidth = 28.8
        End Select

        ' For example, length 5 at font size 12 gives 12 * 7.6 * 0.92, about 83.9. The same length
        ' at size 11 gives 83.6, so the factor keeps widths close across sizes.
        Select Case Settings.GetFontSize
            Case 10, 11
                Return Settings.GetFontSize * defaultWidth
            Case 12
                Return Settings.GetFontSize * defaultWidth * 0.92
            Case 13
                Return Settings.GetFontSize * defaultWidth * 0.85
            ' Sizes below 10 also land here and get the 0.8 factor.
            Case Else
                Return Settings.GetFontSize * defaultWidth * 0.8
        End Select

    End Function

    Public Shared Function WidthForNumber(length As Integer) As Double

        Dim increase As Single
        ' Only the five Office2013 theme names add extra width per digit. Every other theme uses
        ' an increase of 0.
        If StringExtension.Inlist(Settings.GetApplicationTheme, New String() {"Office2013", "Office2013LightGray", "Office2013DarkGray", "Office2013Green", "Office2013Orange"}) Then
            Select Case length
                Case 1, 3, 4, 5, 6, 7, 8, 9
                    increase = 0.4
                Case 2
                    increase = 0.6
                Case 10, 11, 12
                    increase = 0.5
                Case 13, 14
                    increase = 0.8
                ' This branch covers lengths of 15 and more, and also zero or negative lengths.
                Case Else
                    increase = 0.9
            End Select
        Else
            increase = 0
        End If

        Dim defaultWidth As Single

        ' For example, length 2 under Office2013 at font size 11 gives (5.5 + 0.6) * 11 = 67.1.
        ' The font factors that follow match those of WidthForString.
        Select Case length
            Case 1
                defaultWidth = 5 + increase
            Case 2
                defaultWidth = 5.5 + increase
            Case 3
                defaultWidth = 6 + increase
            Case 4
                defaultWidth = 7 + increase
            Case 5
                defaultWidth = 7.5 + increase
            Case 6
                defaultWidth = 8.3 + increase
            Case 7
                defaultWidth = 9 + increase
            Case 8
                defaultWidth = 9.7 + increase
            Case 9
                defaultWidth = 10.4 + increase
            Case 10
                defaultWidth = 11 + increase
            Case 11
                defaultWidth = 11.6 + increase
            Case 12
                defaultWidth = 12.2 + increase
            Case 13
                defaultWidth = 12.8 + increase
            Case 14
                defaultWidth = 13.4 + increase
            Case 15
                defaultWidth = 14 + increase
            Case 16
                defaultWidth = 14.6 + increase
            Case 17
                defaultWidth = 15.2 + increase
            Case 18
                defaultWidth = 15.8 + increase
            Case 19
                defaultWidth = 16.4 + increase
            Case 20
                defaultWidth = 17 + increase
            Case Else
                defaultWidth = 17.6 + increase
        End Select

        Select Case Settings.GetFontSize
            Case 10, 11
                Return Settings.GetFontSize * defaultWidth
            Case 12
                Return Settings.GetFontSize * defaultWidth * 0.92
            Case 13
                Return Settings.GetFontSize * defaultWidth * 0.85
            Case Else
                Return Settings.GetFontSize * defaultWidth * 0.8
        End Select

    End Function

    Public Shared Function WidthForDate(UseLongDate As Boolean) As Double

        ' Themes outside the Office2013 family return straight from these fixed tables. Office2013
        ' themes fall through to the same tables plus 6.
        If Not StringExtension.Inlist(Settings.GetApplicationTheme, New String() {"Office2013", "Office2013LightGray", "Office2013DarkGray", "Office2013Green", "Office2013Orange"}) Then
            If UseLongDate Then
                Select Case Settings.GetFontSize
                    Case 10
                        Return 96
                    Case 11
                        Return 102
                    Case 12
                        Return 108
                    Case 13
                        Return 114
                    Case Else
                        Return 120
                End Select
            Else
                Select Case Settings.GetFontSize
                    Case 10
                        Return 90
                    Case 11
                        Return 92
                    Case 12
                        Return 94
                    Case 13
                        Return 97
                    Case Else
                        Return 100
                End Select
            End If
        End If

        ' For example, a long date at font size 12 under Office2013 gives 108 + 6 = 114, against
        ' 108 for other themes.
        Dim increase As Integer = 6
        If UseLongDate Then
            Select Case Settings.GetFontSize
                Case 10
                    Return 96 + increase
                Case 11
                    Return 102 + increase
                Case 12
                    Return 108 + increase
                Case 13
                    Return 114 + increase
                Case Else
                    Return 120 + increase
            End Select
        Else
            Select Case Settings.GetFontSize
                Case 10
                    Return 90 + increase
                Case 11
                    Return 92 + increase
                Case 12
                    Return 94 + increase
                Case 13
                    Return 97 + increase
                Case Else
                    Return 100 + increase
            End Select
        End If

    End Function

    ''' <summary>
    ''' Unlike the date and number widths, this ignores the theme. Only the font size and whether
    ''' seconds are shown pick the fixed width.
    ''' </summary>
    Public Shared Function WidthForTime(ShowSeconds As Boolean) As Double

        If ShowSeconds Then
            Select Case Settings.GetFontSize
                Case 10
                    Return 73
                Case 11
                    Return 75
                Case 12
                    Return 77
                Case 13
                    Return 80
                Case Else
                    Return 82
            End Select
        Else
            Select Case Settings.GetFontSize
                Case 10
                    Return 58
                Case 11
                    Return 60
                Case 12
                    Return 62
                Case 13
                    Return 65
                Case Else
                    Return 68
            End Select
        End If

    End Function

    ''' <summary>
    ''' Scales any caller-supplied width by font size. Sizes 10 and 11 leave it unchanged, 12 adds
    ''' 3%, 13 adds 6% and all other sizes add 9%. For example, Width(200) at size 13 returns 212.
    ''' </summary>
    Public Shared Function Width(value As Double) As Double

        Select Case Settings.GetFontSize
            Case 10, 11
                Return value
            Case 12
                Return value * 1.03
            Case 13
                Return value * 1.06
            Case Else
                Return value * 1.09
        End Select

    End Function

    ''' <summary>
    ''' Uses the same factors as Width, so heights and widths scale together for a given font size.
    ''' </summary>
    Public Shared Function Height(value As Double) As Double

        Select Case Settings.GetFontSize
            Case 10, 11
                Return value
            Case 12
                Return value * 1.03
            Case 13
                Return value * 1.06
            Case Else
                Return value * 1.09
        End Select

    End Function

    ''' <summary>
    ''' Follows the same pattern as WidthForDate. Fixed widths depend on font size, and the
    ''' Office2013 themes fall through to the same values plus 6.
    ''' </summary>
    Public Shared Function WithForMontYear() As Double

        If Not StringExtension.Inlist(Settings.GetApplicationTheme, New String() {"Office2013", "Office2013LightGray", "Office2013DarkGray", "Office2013Green", "Office2013Orange"}) Then
            Select Case Settings.GetFontSize
                Case 10
                    Return 135
                Case 11
                    Return 140
                Case 12
                    Return 145
                Case 13
                    Return 152
                Case Else
                    Return 160
            End Select
        End If

        Dim increase As Integer = 6
        Select Case Settings.GetFontSize
            Case 10
                Return 135 + increase
            Case 11
                Return 140 + increase
            Case 12
                Return 145 + increase
            Case 13
                Return 152 + increase
            Case Else
                Return 160 + increase
        End Select

    End Function

    ''' <summary>
    ''' Styles a rectangle used as a horizontal separator. It sets shared layout first, then a
    ''' height and color chosen by the current DevExpress theme name. That name is read from
    ''' ApplicationThemeHelper rather than from Settings.
    ''' </summary>
    Public Shared Sub ConfigureLine(window As Window, line As System.Windows.Shapes.Rectangle)
        line.SnapsToDevicePixels = True
        ' The negative horizontal margins let the line extend 5 units past its layout slot on each
        ' side, with 2 units of space above and below.
        line.Margin = New Thickness(-5, 2, -5, 2)
        ' A height of 2 survives only for the three Office2007 themes, because every other branch
        ' resets it to 1.
        line.Height = 2

        Select Case DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName
            Case "Office2007Blue"
                ' Takes the theme's own separator brush from the resources. FindResource throws if
                ' the key cannot be resolved, and TryCast yields Nothing if the resource is not a
                ' Brush.
                line.Stroke = TryCast(window.FindResource(New DevExpress.Xpf.Utils.Themes.BrushesThemeKeyExtension() With {
                    .ResourceKey = DevExpress.Xpf.Utils.Themes.BrushesThemeKeys.SeparatorLine}),
                      System.Windows.Media.Brush)
            Case "Office2007Silver"
                line.Stroke = System.Windows.Media.Brushes.Gainsboro
            Case "Office2007Black"
                line.Stroke = System.Windows.Media.Brushes.Gainsboro
            Case "VS2010"
                line.Height = 1
                line.Stroke = New SolidColorBrush(Color.FromRgb(135, 148, 167))
            Case "Office2010Black"
                line.Height = 1
                line.Stroke = New SolidColorBrush(Color.FromRgb(72, 72, 72))
            Case "Office2010Blue"
                line.Height = 1
                line.Stroke = New SolidColorBrush(Color.FromRgb(148, 173, 204))
            Case "Office2010Silver"
                line.Height = 1
                line.Stroke = New SolidColorBrush(Color.FromRgb(165, 172, 181))
            Case "MetropolisDark"
                line.Height = 1
                line.Stroke = New SolidColorBrush(Color.FromRgb(81, 81, 81))
            Case "MetropolisLight"
                line.Height = 1
                line.Stroke = New SolidColorBrush(Color.FromRgb(185, 185, 185))
            Case "DXStyle"
                line.Height = 1
                line.Stroke = New SolidColorBrush(Color.FromRgb(158, 161, 171))
            Case "Office2013", "Office2013Green", "Office2013Orange"
                line.Height = 1
                line.Stroke = New SolidColorBrush(Color.FromRgb(172, 172, 172))
            Case "Office2013LightGray"
                line.Height = 1
                line.Stroke = System.Windows.Media.Brushes.Gainsboro
            Case "Office2013DarkGray"
                line.Height = 1
                line.Stroke = System.Windows.Media.Brushes.DarkGray
            Case Else
                line.Height = 1
                line.Stroke = System.Windows.Media.Brushes.Black
        End Select

        ' Copying the stroke into the fill makes the rectangle a solid bar of one color rather
        ' than an outline.
        line.Fill = line.Stroke

    End Sub

End Class
