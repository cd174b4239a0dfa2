' Converter that shows an image icon only when the bound value is True. A null or False value
' yields Nothing, so no image appears.
Imports System.Windows.Data

Namespace Converters

    ''' <summary> Если было выбрано документальное событие по определенному контрагенту </summary>
    Public Class BooleanToImageExists
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' OrElse short-circuits, so CBool is never applied to Nothing, and a value CBool
            ' cannot convert, such as the text "abc", throws.
            If IsNothing(value) OrElse CBool(value) = False Then
                Return Nothing
            Else
                Return Settings.GetImage("image-icon.png", False, "")
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
