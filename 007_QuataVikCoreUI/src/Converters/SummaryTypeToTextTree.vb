Imports System.Windows
Imports System.Windows.Data
Imports DevExpress.Xpf.Grid
Imports DevExpress.Data

Namespace Converters

    ''' <summary>
    ''' Gives the text label shown beside a tree-list summary value, chosen by the item's
    ''' SummaryType.
    ''' </summary>
    Friend Class SummaryTypeTyTextTree
        Implements IValueConverter

        ''' <summary>
        ''' Same rules as SummaryTypeTyText, but for TreeListSummaryItem; any other value makes
        ''' CType throw.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' CType returns Nothing for a Nothing value, so the SummaryType read below then throws
            ' NullReferenceException; the bound value must always be a TreeListSummaryItem.
            Dim currentSummaryItem As TreeListSummaryItem = CType(value, TreeListSummaryItem)

            ' Custom and Count get no label.
            If currentSummaryItem.SummaryType = SummaryItemType.Custom Then
                ' An empty string rather than Nothing is returned, so the target always receives a
                ' String.
                Return String.Empty
            ElseIf currentSummaryItem.SummaryType = SummaryItemType.Count Then
                Return String.Empty
            Else

                ' Reached only for types other than Custom and Count, so those two never hit the
                ' cases below.
                Select Case currentSummaryItem.SummaryType
                    Case SummaryItemType.Average
                        ' Average, Max and Min take their labels from the project resources, so
                        ' changing those entries changes the shown text.
                        Return Resources.SummaryAvg
                    Case SummaryItemType.Max
                        Return Resources.SummaryMax
                    Case SummaryItemType.Min
                        Return Resources.SummaryMin
                    ' Sum and other types show the raw enum name, not localized.
                    Case Else
                        ' A None summary, for instance, is labelled "None" here.
                        Return currentSummaryItem.SummaryType.ToString
                End Select

            End If
        End Function

        ''' <summary>
        ''' Only one-way use is supported; converting back throws NotImplementedException, as in
        ''' every converter here.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary> MarginLeft = Ширина по максимальной длинне слова </summary>
    Friend Class LabelWidthBySummaryTypeTree
        Implements IValueConverter

        ''' <summary>
        ''' Sum and Custom get 0; every other type, including Count, gets 35, against 30 in the grid
        ''' version.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            ' Same cast as the label converter: Nothing or any other type throws before a width is
            ' chosen.
            Dim currentSummaryItem As TreeListSummaryItem = CType(value, TreeListSummaryItem)

            ' The result is a boxed Integer in every branch; for example, Max gives 35 and Sum
            ' gives 0.
            If currentSummaryItem.SummaryType = SummaryItemType.Sum Then
                Return 0
            ElseIf currentSummaryItem.SummaryType = SummaryItemType.Custom Then
                Return 0
            Else
                Return 35
            End If

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' Sets the font weight of a tree-list summary label from its SummaryType.
    ''' </summary>
    Friend Class SummaryToFontWeightTree
        Implements IValueConverter

        ''' <summary>
        ''' Only Custom summaries are bold.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Unlike SelectedBackgroundTree, this cast does not tolerate Nothing: the SummaryType
            ' read that follows then throws.
            Dim currentSummaryItem As TreeListSummaryItem = CType(value, TreeListSummaryItem)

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
    ''' Declared Public while the other tree converters here are Friend, so it can be used outside
    ''' this assembly.
    ''' </summary>
    Public Class SelectedBackgroundTree
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            ' TryCast lets values that are not tree summary items, including Nothing, get the
            ' selected-row brush instead of throwing.
            Dim currentSummaryItem As TreeListSummaryItem = TryCast(value, TreeListSummaryItem)

            ' Checking Nothing first keeps the Custom test from dereferencing a missing item; both
            ' branches return the same brush.
            If currentSummaryItem Is Nothing Then
                ' ModPrint.GetSelectedRowBrush is called anew on every conversion; this class
                ' keeps no brush of its own.
                Return ModPrint.GetSelectedRowBrush()
            ElseIf currentSummaryItem.SummaryType = SummaryItemType.Custom Then
                Return ModPrint.GetSelectedRowBrush()
            Else
                ' Other summary types get no background.
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Reverse conversion is unsupported and throws NotImplementedException.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
