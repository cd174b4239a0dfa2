' One-way converter that prefixes any value with "TotalSummary_", so 5 becomes "TotalSummary_5"
' and Nothing gives just the prefix. Converting back throws.
Imports System.Globalization
Imports System.Windows.Data

Public Class TotalSummaryConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		Return String.Format("TotalSummary_{0}", value)
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class
