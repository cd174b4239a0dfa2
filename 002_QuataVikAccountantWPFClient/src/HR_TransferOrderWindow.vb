' Specializes the generic HR order window for HR_TransferOrder documents. Only the document type,
' the help topic and the transfer-order counter in BOS.Params are set here. It adds no date field,
' so loading and saving are left entirely to the base class.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.Data.WCF
Imports QuataVik.AccountantLibs
Imports QuataVik.Core
Imports QuataVik.Core.UI

Public Class HR_TransferOrderWindow
    Inherits HR_OrdersWindow(Of HR_TransferOrder)

    Public Sub New()
        DocType = DocumentType.HR_TransferOrderDoc
    End Sub

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Documents_HRDocuments_RotationOrder"
        End Get
    End Property

    Protected Overrides Property NextDocNum As String
        Get
            Return BOS.Params.HRTransferOrderNumber
        End Get
        Set(value As String)
            BOS.Params.HRTransferOrderNumber = value
        End Set
    End Property

End Class
