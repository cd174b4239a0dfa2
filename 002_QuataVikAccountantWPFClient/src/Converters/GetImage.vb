' Loads a stored image by numeric id and hands its bytes to a binding. The abstract base does the
' shared work. It rejects missing, non-numeric or non-positive ids, sends large images through the
' hosting environment's compression, and turns any exception into no image. Each subclass supplies
' only LoadImage, which reads the bytes through LoadMTImage or LoadEmployeeImage.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Data
Imports QuataVik.Core


Namespace Converters

    Public MustInherit Class GetCustomImage
        Implements IValueConverter

        Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Try
                ' For example, 0, -3, "abc" or Nothing return Nothing without calling LoadImage,
                ' while the string "12" passes because IsNumeric accepts numeric strings.
                If IsNothing(value) OrElse Not IsNumeric(value) OrElse CInt(value) <= 0 Then Return Nothing
                Dim img As Byte() = LoadImage(value)

                If img.Length = 0 Then
                    Return Nothing
                ElseIf img.Length > 100000 Then
                    Dim ms As New MemoryStream(img)
                    ms.Seek(0, SeekOrigin.Begin)
                    Return QuataVik.Core.UI.Settings.HostingEnvironment.CompressImage(ms)

                Else
                    Return img
                End If

            Catch ex As Exception

                ' Any failure, including a null array from LoadImage whose Length access throws,
                ' gives no image instead of breaking the binding.
                Return Nothing
            End Try

        End Function

        Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

        Public MustOverride Function LoadImage(value As Object) As Byte()

    End Class

    Public Class GetMtImage
        Inherits GetCustomImage

        Public Overrides Function LoadImage(value As Object) As Byte()
            Return Main.BOS.CS.LoadMTImage(CInt(value))
        End Function

    End Class

    Public Class GetEmployeeImage
        Inherits GetCustomImage

        Public Overrides Function LoadImage(value As Object) As Byte()
            Return Main.BOS.CS.LoadEmployeeImage(CInt(value))
        End Function

    End Class


End Namespace
