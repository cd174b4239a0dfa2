' Converter that shows a Boolean as the localized Yes or No text from the resources. A null value
' counts as False and shows No, and text that CBool cannot read throws.
Imports System.Windows.Data

Namespace Converters

    Public Class BooleanToString
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If CBool(value) = True Then
                Return Resources.Yes
            Else
                Return Resources.No
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
