' Supplier summary for printing with name, code, synthetic account and phone, all empty by
' default.
Namespace PrintUtils
  Public Class SupplierInfo
    Public Property Name As String = ""
    Public Property FullName As String = ""
    Public Property Code As String = ""
    Public Property SyntAcc As String = ""
    Public Property PhoneNumber As String = ""
  End Class
End Namespace
