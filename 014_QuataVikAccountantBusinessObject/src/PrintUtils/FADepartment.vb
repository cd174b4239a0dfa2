' Extends Department with one ExpAcc string, which also starts empty.
Namespace PrintUtils
  Public Class FADepartment
    Inherits Department

    Public Property ExpAcc As String = ""
  End Class
End Namespace
