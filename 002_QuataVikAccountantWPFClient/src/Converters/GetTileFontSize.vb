' Picks a tile font size from a NavigationMain. The first call on an object whose GroupIndex is 0
' gets 30.
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Data

Namespace Converters

    Public Class GetTileFontSize
        Implements IValueConverter
        Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The value must be a NavigationMain; any other type makes the cast throw.
            Dim nm As NavigationMain = CType(value, NavigationMain)
            If nm.GroupIndex = 0 Then
                ' Changing the bound object makes the result depend on call order: converting the
                ' same object again then gives 20.
                nm.GroupIndex += 1
                Return 30
            Else
                Return 20
            End If
        End Function

        Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
