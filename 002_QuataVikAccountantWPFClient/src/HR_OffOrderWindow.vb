' Specializes the generic HR order window for HR_OffOrder documents. It follows the same pattern
' as the hiring window, with DateOff in place of DateOn and the dismissal-order counter in
' BOS.Params for numbering. Each override handles its date field before calling the base
' implementation.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.Data.WCF
Imports QuataVik.AccountantLibs
Imports QuataVik.Core
Imports QuataVik.Core.UI

Public Class HR_OffOrderWindow
    Inherits HR_OrdersWindow(Of HR_OffOrder)

    Public Sub New()
        DocType = DocumentType.HR_OffOrderDoc
    End Sub

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Documents_HRDocuments_ResignationOrder"
        End Get
    End Property

    Protected Overrides Property NextDocNum As String
        Get
            Return BOS.Params.HROffOrderNumber
        End Get
        Set(value As String)
            BOS.Params.HROffOrderNumber = value
        End Set
    End Property

    Protected Overrides Sub LoadDataToControls()
        DC_DateOff.EditValue = Doc.DateOff
        MyBase.LoadDataToControls()
    End Sub

    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        ' An empty control writes Date.MinValue, so clearing the date replaces any value loaded
        ' earlier.
        If DC_DateOff.EditValue.HasValue Then Doc.DateOff = DC_DateOff.EditValue.Value Else Doc.DateOff = Date.MinValue
        MyBase.FillDocument(sr)
    End Sub

End Class
