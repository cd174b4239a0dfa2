' Partner details for printing: names, code, tax code, manager and chief accountant, two
' addresses, phone and settlement account. All twelve properties default to empty strings, so an
' unfilled instance holds no Nothing.
Namespace PrintUtils
  Public Class PartnerInfo
    Public Property Name As String = ""
    Public Property FullName As String = ""
    Public Property Code As String = ""
    Public Property TaxCode As String = ""
    Public Property ManagerName As String = ""
    Public Property ManagerPost As String = ""
    Public Property ChiefAccountantFIO As String = ""
    Public Property ChiefAccountantPost As String = ""
    Public Property Address As String = ""
    Public Property BusAddress As String = ""
    Public Property PhoneNumber As String = ""
    Public Property SettlementAccount As String = ""
  End Class
End Namespace
