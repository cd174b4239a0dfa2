' Converter that flags negative numbers and returns either a brush or a Boolean depending on the
' binding's target type. For a Brush target, negatives get red and everything else gets the normal
' foreground from Settings.GetForegroundBrush. For any other target it returns True only for
' negatives. Null values, non-numeric text and any exception all fall back to the non-negative
' result.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows.Media

Namespace Converters

    Public Class NumericValueToIsNegative
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Try
                Dim numVal As Double
                ' The number is parsed from the value's ToString text with the current culture, so
                ' both numeric values and numeric strings work. For example, -0.01 counts as
                ' negative, while 0 and "abc" do not.
                If IsNothing(value) = False AndAlso Double.TryParse(value.ToString(), numVal) = True Then
                    If numVal < 0 Then
                        ' The test is an exact type match, so a target typed as SolidColorBrush or
                        ' Object takes the Boolean branch rather than the brush branch.
                        If targetType Is GetType(Brush) Then
                            Return Brushes.Red
                        Else
                            Return True
                        End If
                    Else
                        If targetType Is GetType(Brush) Then
                            Return Settings.GetForegroundBrush()
                        Else
                            Return False
                        End If
                    End If
                Else
                    If targetType Is GetType(Brush) Then
                        Return Settings.GetForegroundBrush()
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception
                If targetType Is GetType(Brush) Then
                    Return Settings.GetForegroundBrush()
                Else
                    Return False
                End If
            End Try
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
