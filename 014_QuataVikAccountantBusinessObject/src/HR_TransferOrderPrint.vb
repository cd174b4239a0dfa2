' Uses the document date both as OrderDate and as the cutoff for filling a blank position or
' department from history. Without a document date, nothing is added to the base data.
Imports QuataVik.Core

Public Class HR_TransferOrderPrint
    Inherits HROrderPrint

    Public Sub New(Doc As HR_TransferOrder, BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)

        If Doc.DocDate = Nothing Then
            Exit Sub
        End If

        OrderDate = Doc.DocDate.FormatDDMMYY

        With Employee
            If String.IsNullOrWhiteSpace(.Position) Then
                .Position = GetEmployeeCurrentPosition(Doc.ISN, Doc.DocDate, BOS)
            End If
            If String.IsNullOrWhiteSpace(.Department) Then
                .Department = GetEmployeeCurrentDepartment(Doc.ISN, Doc.DocDate, BOS)
            End If
        End With

    End Sub

End Class
