' Serializes as a bare list of strings, each written as a Code element under an
' AvailableCurrencies root.
Imports System.Runtime.Serialization
Imports QuataVik.Core.BusinessObjects

Namespace Exchange
    <[CollectionDataContract](Namespace:="http://www.vendor.example/Accountant/6.0", Name:="AvailableCurrencies", ItemName:="Code")> _
    Public Class AvailableCurrencies
        Inherits List(Of String)
        Sub New()
        End Sub

    End Class
End Namespace
