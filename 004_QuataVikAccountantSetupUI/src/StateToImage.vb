' WPF converter that turns a component state into an icon loaded from the SetupUI assembly's
' resources. Absent gives no image and Present gives a check image. Failed gives the Absent image.
' Any other value, such as InProgress, gives an arrow.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows.Media

Public Class StateToImage
    Implements IValueConverter
    Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A new ImageSourceConverter is made on each call to turn the pack URI into an image.
        ' TryCast yields Nothing if the result is not an ImageSource.
        Dim converter As ImageSourceConverter = New ImageSourceConverter()
        ' The value is compared as an integer against the ItemState members, so a raw number also
        ' matches. For example, 3 gives the Failed image and 2 falls through to the arrow.
        Select Case (CInt(value))
            Case CInt(ItemState.Absent)
                Return Nothing

            Case CInt(ItemState.Failed)
                Return TryCast(converter.ConvertFromString("pack://application:,,,/SetupUI;Component/img/Absent.png"), ImageSource)

            Case CInt(ItemState.Present)
                Return TryCast(converter.ConvertFromString("pack://application:,,,/SetupUI;Component/img/Check.png"), ImageSource)
            Case Else
                Return TryCast(converter.ConvertFromString("pack://application:,,,/SetupUI;Component/img/Arrow.png"), ImageSource)
        End Select
    End Function

    Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
