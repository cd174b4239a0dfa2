' Converter that maps a Boolean flag to an opacity, so rows whose flag is False are drawn faded.
Imports System.Windows.Data
Imports System.Globalization

Namespace Converters

    ''' <summary>
    ''' Что-бы отличать удаленные записи
    ''' </summary>
    Public Class BooleanToOpacity
        Implements IValueConverter

#Region "Методы"

#Region "Общие"

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            ' True gives the fully opaque 1 and anything else gives 0.3. CBool(Nothing) is False,
            ' so a null value also gives 0.3, while text that is not a Boolean throws.
            If CBool(value) = True Then
                Return 1
            Else
                Return 0.3
            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

#End Region

#End Region

    End Class
End Namespace
