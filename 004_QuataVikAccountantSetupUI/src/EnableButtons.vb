' WPF binding converter that collapses the bound element when the value is zero and shows it
' otherwise. It converts one way only.
Imports System.Windows.Data
Imports System.Windows
Imports System.Globalization

Public Class EnableButtons
    Implements IValueConverter
    Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CInt needs a numeric or convertible value. For example, 0 gives Collapsed and 3 gives
        ' Visible.
        If CInt(value) = 0 Then
            Return Visibility.Collapsed
        Else
            Return Visibility.Visible
        End If
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
