' Maps a status text about entries to a status icon by comparing it with localized core resource
' strings. Manual entries get a warning icon, system-and-draft a yellow bullet, and system an
' accept icon. Empty or any other text gets no image.
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Data
Imports QuataVik.Core.UI

Namespace Converters

    Public Class EntriesExistToImage
        Implements IValueConverter
        Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Visual Basic string comparison treats Nothing as equal to "", so a missing value
            ' also returns no image here.
            If CType(value, String) = "" Then
                Return Nothing
            ElseIf CType(value, String) = QuataVik.Core.Resources.EntriesManual Then
                Return Settings.GetImage("warning_circle_16.png", False, "")
            ElseIf CType(value, String) = QuataVik.Core.Resources.EntriesSystemAndDraft Then
                Return Settings.GetImage("bullet_yellow_16.png", False, "")
            ElseIf CType(value, String) = QuataVik.Core.Resources.System Then
                Return Settings.GetImage("accept_16.png", False, "")
            Else
                Return Nothing
            End If
        End Function

        Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
