' Two one-way WPF converters turn a value into an enabled flag. GroupedToEnabled gives False only
' for a numeric zero. FilteredToEnabled gives False only for empty text. Converting back throws in
' both.
Imports System.Globalization
Imports System.Windows.Data

Public Class GroupedToEnabled
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		' CInt turns Nothing into 0, so Nothing gives False, while 3 gives True; a value that
		' can't convert to an integer throws.
		If CInt(value) = 0 Then Return False
		Return True
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class

Public Class FilteredToEnabled
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		' value must not be Nothing, because ToString is called on it directly.
		If value.ToString = "" Then Return False
		Return True
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class
