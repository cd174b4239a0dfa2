' Shows an element only when the bound index is one of the integers passed as the converter
' parameter. Non-numeric values collapse it.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    Friend Class SelectedIndexToVisibilityConverter
        Implements IValueConverter
        Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If Not IsNumeric(value) Then Return System.Windows.Visibility.Collapsed

            ' The parameter must be an Integer array. For example, with {1, 3}, a value of 3 gives
            ' Visible and 2 gives Collapsed.
            Return If(CType(parameter, Integer()).Contains(CType(value, Integer)), System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
        End Function

        Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
