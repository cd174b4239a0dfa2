' Turns a boolean binding value into an icon. True yields the books stack image from the core UI
' settings. False or a missing value yields no image, so the bound element shows nothing. The
' converter is one-way, and ConvertBack throws.
Imports System.Globalization
Imports System.Windows.Data
Imports QuataVik.Core

Namespace Converters

    Public Class BooleanToDescrExists
        Implements IValueConverter


        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If IsNothing(value) OrElse Not CBool(value) Then
                Return Nothing
            Else
                Return QuataVik.Core.UI.Settings.GetImage("books_stack_16.png", False, "")
            End If

        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function


    End Class

End Namespace
