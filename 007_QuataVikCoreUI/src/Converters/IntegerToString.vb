' Converter that shows a positive integer as its text and leaves zero or negative values blank.
' For example, 5 gives "5" and 0 gives an empty string.
Imports System.Windows.Data
Imports System.Globalization

Namespace Converters

    Friend Class IntegerToString
        Implements IValueConverter

#Region "Методы"

#Region "Общие"

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' CInt rounds first, so 0.4 becomes 0 and shows blank, while 2.7 rounds to 3, passes
            ' the test and is printed as the original "2.7". CInt(Nothing) is 0, so null also
            ' shows blank.
            If CInt(value) > 0 Then
                Return value.ToString
            Else
                Return ""
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

#End Region

#End Region

    End Class
End Namespace
