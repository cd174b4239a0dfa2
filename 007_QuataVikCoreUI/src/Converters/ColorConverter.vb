' Converter that turns color text such as "#FF0000" or "Red" into a SolidColorBrush by parsing it
' with the WPF media ColorConverter. A null value yields Nothing.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows

Namespace Converters

    Public Class ColorConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then
                Return Nothing
            Else
                ' The full namespace is needed because this class is itself named ColorConverter.
                ' Text that does not parse as a color makes ConvertFromString throw.
                Return New SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString(value.ToString), System.Windows.Media.Color))
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
