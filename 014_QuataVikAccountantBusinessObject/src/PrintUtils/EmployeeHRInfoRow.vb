' Employment row for printing. InDate and OffDate are nullable, so either one may have no value.
Namespace PrintUtils
  Public Class EmployeeHRInfoRow
    Public Property InDate As Date?
    Public Property OffDate As Date?
    Public Property Department As String
    Public Property Position As String
  End Class
End Namespace
