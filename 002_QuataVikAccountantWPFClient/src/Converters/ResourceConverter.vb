' Looks up a localized string in the business-object resources, using the converter parameter as
' the key. The lookup uses that resource class's Culture rather than the binding's culture. The
' bound value itself is ignored.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    Public Class ResourceConverter
        Implements IValueConverter

        Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' ResourceManager.GetString returns Nothing for a key that has no entry.
            Return QuataVik.Accountant.BusinessObjects.Resources.Resources.ResourceManager.GetString(parameter.ToString, QuataVik.Accountant.BusinessObjects.Resources.Resources.Culture)
        End Function

        Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
