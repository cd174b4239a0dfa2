' Converter that supplies a brush either from a bound Color or from a shared highlight brush
' chosen by the current DevExpress theme. The theme brush is created on first use and cached in
' ModPrint.gUserColor, so every later call returns that same brush until the field is reset
' elsewhere.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports DevExpress.Xpf.Core

Namespace Converters

    Public Class ColorToBrushConverter
        Implements IValueConverter

#Region "Методы"

#Region "Общие"

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Конвертирует цвет в кисть
            If CInt(parameter) = 1 Then
                ' Only a parameter of 1 wraps the bound value, which must then be a Color. A
                ' missing parameter converts to 0 and takes the cached theme brush instead.
                Return New SolidColorBrush(CType(value, Color))
            Else
                If IsNothing(ModPrint.gUserColor) Then
                    ' Theme names are tested in order: a name containing "Dark" gives dark red,
                    ' one containing "Black" or exactly "Office2010Silver" gives orange, and any
                    ' other gives yellow.
                    If ApplicationThemeHelper.ApplicationThemeName.Contains("Dark") Then
                        ModPrint.gUserColor = New SolidColorBrush(Colors.DarkRed)
                    ElseIf ApplicationThemeHelper.ApplicationThemeName.Contains("Black") OrElse ApplicationThemeHelper.ApplicationThemeName = "Office2010Silver" Then
                        ModPrint.gUserColor = New SolidColorBrush(Colors.Orange)
                    Else
                        ModPrint.gUserColor = New SolidColorBrush(Colors.Yellow)
                    End If
                End If
                Return ModPrint.gUserColor
            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

#End Region

#End Region

    End Class
End Namespace
