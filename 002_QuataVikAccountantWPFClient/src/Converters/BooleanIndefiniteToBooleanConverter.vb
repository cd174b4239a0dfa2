Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Turns a three-state check value (True, False or Nothing for indefinite) into a plain
    ''' Boolean: only True gives True.
    ''' </summary>
    Public Class BooleanIndefiniteToBooleanConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return TypeOf value Is Boolean AndAlso CBool(value)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return TypeOf value Is Boolean AndAlso CBool(value)
        End Function
    End Class

End Namespace
