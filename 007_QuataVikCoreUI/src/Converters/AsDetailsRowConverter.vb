' Binding converter that looks up a list of objects by an integer key and takes the lookup
' dictionary from the binding's converter parameter. It works in one direction only, because
' converting back throws.
Imports System.Windows.Data

Namespace Converters

    Public Class AsDetailsRowConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            ' Поиск нужного элемента по Идентификатору
            Dim vKey As Integer = CInt(value)
            ' TryCast yields Nothing when the parameter is not a Dictionary(Of Integer, List(Of
            ' Object)), so a missing or mistyped parameter returns Nothing instead of failing,
            ' while CInt above still throws on a value that is not numeric.
            Dim vList As Dictionary(Of Integer, List(Of Object)) = TryCast(parameter, Dictionary(Of Integer, List(Of Object)))

            If Not IsNothing(vList) Then
                If vList.ContainsKey(vKey) Then
                    Return vList(vKey)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
