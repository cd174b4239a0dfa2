' WPF converter that maps a Boolean loading flag to a Visibility. The converter parameter picks
' one of two opposite mappings. With "Stable", the element shows only when the flag is False. With
' any other parameter, it shows only while the flag is True. It converts one way only.
Imports System.Windows.Data
Imports System.Windows
Imports System.Globalization

Public Class IsLoadingToVisibility
    Implements IValueConverter
    Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If CBool(value) Then

            ' This comparison is late-bound because the parameter is an Object. A missing
            ' parameter does not equal "Stable", so True with no parameter gives Visible.
            If parameter = "Stable" Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        Else
            If parameter = "Stable" Then
                Return Visibility.Visible
            Else

                Return Visibility.Collapsed
            End If
        End If


    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
