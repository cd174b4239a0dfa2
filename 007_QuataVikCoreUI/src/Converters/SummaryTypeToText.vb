' Converters for DevExpress grid summary cells that derive a caption, a left offset, the formatted
' value, the font weight and the background from a summary. Caption, offset, weight and background
' read the summary item's SummaryType, while the value converter reads GridTotalSummaryData, which
' carries the item, its column and the computed value. Custom summaries get no caption, a zero
' offset, bold text and the selected-row brush.
Imports System.Windows
Imports System.Windows.Data
Imports DevExpress.Xpf.Grid
Imports DevExpress.Data
Imports System.Globalization

Namespace Converters

    ''' <summary> Значение колонки до форматирования цифр по DisplayFormat  </summary>
    Friend Class SummaryTypeTyText
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            ' The direct cast requires a GridSummaryItem: a value of another type throws
            ' InvalidCastException, and Nothing fails on the SummaryType access.
            Dim currentSummaryItem As GridSummaryItem = CType(value, GridSummaryItem)

            ' Custom and Count get no caption, and Average, Max and Min get localized captions.
            ' Other types fall through to the enum name, so a Sum summary is captioned "Sum".
            If currentSummaryItem.SummaryType = SummaryItemType.Custom Then
                Return ""
            ElseIf currentSummaryItem.SummaryType = SummaryItemType.Count Then
                Return ""
            Else

                Select Case currentSummaryItem.SummaryType
                    Case SummaryItemType.Average
                        Return Resources.SummaryAvg
                    Case SummaryItemType.Max
                        Return Resources.SummaryMax
                    Case SummaryItemType.Min
                        Return Resources.SummaryMin
                    Case Else
                        Return currentSummaryItem.SummaryType.ToString
                End Select

            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary> MarginLeft = Ширина по максимальной длинне слова </summary>
    Friend Class LabelWidthBySummaryType
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            Dim currentSummaryItem As GridSummaryItem = CType(value, GridSummaryItem)

            ' Sum and Custom return 0 and every other summary type returns 30. Against the
            ' captions above, Sum therefore gets its "Sum" caption with no offset, and Count gets
            ' an empty caption but still 30.
            If currentSummaryItem.SummaryType = SummaryItemType.Sum Then
                Return 0
            ElseIf currentSummaryItem.SummaryType = SummaryItemType.Custom Then
                Return 0
            Else
                Return 30
            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary> Форматирование цифр по DisplayFormat </summary>
    Friend Class SummaryToFormattedText
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            ' This is the only converter here that expects GridTotalSummaryData, which carries the
            ' summary item, its column and the computed value.
            Dim currentSummaryItem As GridTotalSummaryData = CType(value, GridTotalSummaryData)
            ' Count skips DisplayFormat, so it is not forced into the column's number format. For
            ' example, a count of 12 on a column formatted "{0:N2}" stays 12 rather than 12.00,
            ' and a null count becomes 0.
            If currentSummaryItem.Item.SummaryType = SummaryItemType.Count Then
                Return CDec(currentSummaryItem.Value)
            ElseIf IsNothing(currentSummaryItem.Column.EditSettings) = False AndAlso Not IsNothing(currentSummaryItem.Column.EditSettings.DisplayFormat) AndAlso currentSummaryItem.Column.EditSettings.DisplayFormat <> "" Then
                Return String.Format(currentSummaryItem.Column.EditSettings.DisplayFormat, currentSummaryItem.Value)
            ElseIf IsNothing(currentSummaryItem.Value) Then
                Return ""
            Else
                Return currentSummaryItem.Value.ToString
            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' Custom summaries are bold and every other summary type is normal weight. Like the caption
    ''' converter, it needs a GridSummaryItem value.
    ''' </summary>
    Friend Class SummaryToFontWeight
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            Dim currentSummaryItem As GridSummaryItem = CType(value, GridSummaryItem)

            If currentSummaryItem.SummaryType = SummaryItemType.Custom Then
                Return FontWeights.Bold
            Else
                Return FontWeights.Normal
            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' Returns the brush from ModPrint.GetSelectedRowBrush for a value that is not a summary item
    ''' or for a Custom summary, and returns Nothing, leaving the background unset, for every other
    ''' summary type.
    ''' </summary>
    Public Class SelectedBackground
        Implements IValueConverter

#Region "Методы"

#Region "Общие"


#Region "SelectedBackground"

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            ' TryCast turns Nothing or a value of any other type into Nothing, so such values take
            ' the first branch instead of throwing.
            Dim currentSummaryItem As GridSummaryItem = TryCast(value, GridSummaryItem)

            If currentSummaryItem Is Nothing Then
                Return ModPrint.GetSelectedRowBrush()
            ElseIf currentSummaryItem.SummaryType = SummaryItemType.Custom Then
                Return ModPrint.GetSelectedRowBrush()
            Else
                Return Nothing
            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

#End Region

#End Region

#End Region


    End Class
End Namespace
