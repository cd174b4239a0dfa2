' Turns a boolean binding value into the localized Yes or No text from the core resources. It
' works one way only, and ConvertBack throws.
Imports System.Globalization
Imports System.Windows.Data
Imports QuataVik.Core

Namespace Converters

    Public Class BooleanToStringConverter
        Implements IValueConverter


        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' CBool of Nothing gives False in Visual Basic, so a missing value shows as No.
            If CBool(value) Then
                Return Resources.Yes
            Else
                Return Resources.No
            End If

        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function


    End Class

End Namespace
