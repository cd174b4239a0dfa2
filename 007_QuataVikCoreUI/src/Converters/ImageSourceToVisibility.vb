Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows

Namespace Converters

    ''' <summary>
    ''' Maps an image binding to Visibility so the element appears only while an image is set; the
    ''' value is judged by its type alone, never by its content.
    ''' </summary>
    Public Class ImageSourceToVisibility
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Anything that is not an ImageSource, including a path string, collapses. Collapsed
            ' also frees the layout space, unlike Hidden.
            If Not IsNothing(TryCast(value, ImageSource)) Then
                Return System.Windows.Visibility.Visible
            Else
                Return System.Windows.Visibility.Collapsed
            End If
        End Function

        ''' <summary>
        ''' Reverse conversion is not supported: a TwoWay binding that writes back through this
        ''' converter throws NotImplementedException.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
