' Adds the order's DateOn to the base print data as OrderDate, and fills a blank position or
' department from history as of that date. When DateOn is missing, both steps are skipped.
Imports QuataVik.Core

Public Class HR_InOrderPrint
    Inherits HROrderPrint

    Public Sub New(Doc As HR_InOrder, BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)

        If Doc.DateOn = Nothing Then
            Exit Sub
        End If

        OrderDate = Doc.DateOn.FormatDDMMYY

        With Employee
            If String.IsNullOrWhiteSpace(.Position) Then
                .Position = GetEmployeeCurrentPosition(Doc.ISN, Doc.DateOn, BOS)
            End If
            If String.IsNullOrWhiteSpace(.Department) Then
                .Department = GetEmployeeCurrentDepartment(Doc.ISN, Doc.DateOn, BOS)
            End If
        End With

    End Sub

End Class
