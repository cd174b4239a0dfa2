' Converter that picks a document icon from a template's file extension through Settings.GetImage.
' The extensions .xlsx, .xls and .xlsm share one icon, .docx, .doc and .docm share a second, .repx
' gets the preview icon and .xml the XML icon. Any other extension yields Nothing.
Imports System.Windows.Data
Imports System.Globalization

Namespace Converters

    Public Class TemplateTypeToImage
        Implements IValueConverter

#Region "Методы"

#Region "Общие"

#Region "TemplateTypeToImage"
        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            ' ToLower makes the match case-insensitive, but only the bare extension with its
            ' leading dot matches. "XLSX" with a dot works, while "xlsx" without the dot or a full
            ' file name does not.
            If CStr(value).ToLower = ".xlsx" OrElse CStr(value).ToLower = ".xls" OrElse CStr(value).ToLower = ".xlsm" Then
                Return Settings.GetImage("doc_export_excel_16.png", False, "")
            ElseIf CStr(value).ToLower = ".docx" OrElse CStr(value).ToLower = ".doc" OrElse CStr(value).ToLower = ".docm" Then
                Return Settings.GetImage("doc_export_word_16.png", False, "")
            ElseIf CStr(value).ToLower = ".repx" Then
                Return Settings.GetImage("doc_preview_16.png", False, "")
            ElseIf CStr(value).ToLower = ".xml" Then
                Return Settings.GetImage("doc_export_xml_16.png", False, "")
            Else
                Return Nothing
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
#End Region

#End Region

#End Region
    End Class
End Namespace
