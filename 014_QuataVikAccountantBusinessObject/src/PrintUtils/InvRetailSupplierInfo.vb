' Supplier details for printing: name, address, bank account data, manager and chief accountant,
' tax IDs and phone. Every property starts as an empty string, so a fresh instance holds no
' Nothing values.
Namespace PrintUtils
  Public Class InvRetailSupplierInfo
    Public Property Name As String = ""
    Public Property Address As String = ""
    Public Property SettlementAccount As String = ""
    Public Property Bank As String = ""
    Public Property BankCode As String = ""
    Public Property ManagerPost As String = ""
    Public Property ManagerName As String = ""
    Public Property ChiefAccountantPost As String = ""
    Public Property ChiefAccountantFIO As String = ""
    Public Property TaxPayerID As String = ""
    Public Property Name_TaxPayerID As String = ""
    Public Property PhoneNumber As String = ""
  End Class
End Namespace
