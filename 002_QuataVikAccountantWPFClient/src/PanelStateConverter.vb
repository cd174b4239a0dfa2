' Converts two bound values, a show flag and an integer state, into Visibility for panel buttons,
' choosing the rule by the converter parameter. If either input is still unset, the unset marker
' is returned instead. Maximize is visible when shown or when the state is below 3. Restore is
' visible only when not shown and the state is exactly 3. Hide is visible only when not shown. Any
' other parameter, including Nothing, simply follows the show flag.
Imports QuataVik.Accountant
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Grid
Imports System.Windows.Data

Public Class PanelStateConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values(0) Is System.Windows.DependencyProperty.UnsetValue OrElse values(1) Is System.Windows.DependencyProperty.UnsetValue Then Return System.Windows.DependencyProperty.UnsetValue
        Dim show As Boolean = CBool(values(0))
        Dim state As Integer = CInt(values(1))
        Dim param As String = CStr(parameter)
        Select Case param
            Case "Maximize"
                If show Then Return System.Windows.Visibility.Visible
                If state < 3 Then Return System.Windows.Visibility.Visible
                Return System.Windows.Visibility.Collapsed
            Case "Restore"
                If show Then Return System.Windows.Visibility.Collapsed
                If state = 3 Then Return System.Windows.Visibility.Visible
                Return System.Windows.Visibility.Collapsed
            Case "Hide"
                If show Then Return System.Windows.Visibility.Collapsed
                Return System.Windows.Visibility.Visible
            Case Else
                If show Then Return System.Windows.Visibility.Visible Else Return System.Windows.Visibility.Collapsed
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotFiniteNumberException
    End Function
End Class
