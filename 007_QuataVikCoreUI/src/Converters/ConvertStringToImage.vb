' Converter that takes an image pack URI or file name, strips this assembly's Images folder prefix
' and loads the remaining name through Settings.GetImage. A bare file name passes through
' unchanged because the Replace finds nothing to remove.
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
    Public Class ConvertStringToImage
        Implements IValueConverter


#Region "Методы"

#Region "Общие"

#Region "ConvertStringToImage"
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            Dim Convertor As New ImageSourceConverter

            ' Any failure, whether from ToString on a null value or from GetImage, is caught and
            ' returns Nothing, so the binding simply shows no image.
            Try
                Return Settings.GetImage(value.ToString.Replace("pack://application:,,,/QuataVik.Core.UI;component/Images/", ""), False, "")
            Catch ex As Exception
                Return Nothing
            End Try

        End Function
#End Region

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

#End Region

#End Region

    End Class
End Namespace
