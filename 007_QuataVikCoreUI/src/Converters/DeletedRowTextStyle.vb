' Converter that strikes text through when the bound flag is True and otherwise returns Nothing,
' meaning no decoration. A null value counts as False, while text that CBool cannot read throws.
Imports System.Windows.Data
Imports System.Windows

Namespace Converters

    Public Class DeletedRowTextStyle
        Implements IValueConverter

#Region "Методы"

#Region "Общие"

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            If CBool(value) = True Then
                Return TextDecorations.Strikethrough
            Else
                Return Nothing
            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

#End Region

#End Region

    End Class
End Namespace
