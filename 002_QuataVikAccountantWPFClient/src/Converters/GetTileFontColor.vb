' Ignores its input and returns a solid brush of one fixed blue, parsed from the hex string by
' BrushConverter. Every bound tile text therefore gets the same color, and each call builds a new
' brush.
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters

    Public Class GetTileFontColor
        Implements IValueConverter
        Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return CType(New BrushConverter().ConvertFrom("#3a75b1"), SolidColorBrush)
        End Function

        Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
