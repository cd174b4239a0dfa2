' Supplies a font size to one-way bindings. Convert ignores the bound value, parameter and culture
' and always returns Settings.GetFontSize(False). ConvertBack throws, so a binding that writes
' back fails.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class FontSizeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Settings.GetFontSize(False)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
End Namespace
