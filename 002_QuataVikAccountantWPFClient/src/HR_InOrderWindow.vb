' Specializes the generic HR order window for HR_InOrder documents. The constructor fixes the
' document type, and NextDocNum maps numbering onto the hiring-order counter in BOS.Params. The
' load and fill overrides move DateOn between its date control and the document, then pass control
' to the base class.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.Data.WCF
Imports QuataVik.AccountantLibs
Imports QuataVik.Core
Imports QuataVik.Core.UI

Public Class HR_InOrderWindow
    Inherits HR_OrdersWindow(Of HR_InOrder)

    Public Sub New()
        DocType = DocumentType.HR_InOrderDoc
    End Sub
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Documents_HRDocuments_HiringOrder"
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the hiring-order number in BOS.Params, a property kept apart from the
    ''' dismissal and transfer counters.
    ''' </summary>
    Protected Overrides Property NextDocNum As String
        Get
            Return BOS.Params.HRInOrderNumber
        End Get
        Set(value As String)
            BOS.Params.HRInOrderNumber = value
        End Set
    End Property

    Protected Overrides Sub LoadDataToControls()
        DC_DateOn.EditValue = Doc.DateOn
        MyBase.LoadDataToControls()
    End Sub

    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        ' An empty date control stores Date.MinValue, as the dismissal order does.
        If DC_DateOn.EditValue.HasValue Then Doc.DateOn = DC_DateOn.EditValue.Value Else Doc.DateOn = Date.MinValue
        MyBase.FillDocument(sr)
    End Sub

End Class
