' Sets OrderDate from the order's DateOff, leaving it an empty string when that date is missing.
Imports QuataVik.Core

Public Class HR_OffOrderPrint
    Inherits HROrderPrint

    Public Sub New(Doc As HR_OffOrder, BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)

        If Doc.DateOff = Nothing Then
            Exit Sub
        End If

        OrderDate = Doc.DateOff.FormatDDMMYY

    End Sub

End Class
