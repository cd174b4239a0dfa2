Imports QuataVik.Core.UI

Namespace GE
    ''' <summary>
    ''' The tax invoices RS.ge holds for this company as buyer (the navigator's "import received
    ''' invoices" command).
    ''' </summary>
    Public Class RSServiceBuyerInvoicesDataView
        Inherits QuataVik.Core.UI.GE.GE.RSServiceInvoicesBaseDataView

        Public Sub New(ByVal IdentityProvider As QuataVik.Core.UI.GE.GE.RSIdentityProvider, Optional ByVal ShowIntialDialog As Boolean = True)
            MyBase.New(IdentityProvider, ShowIntialDialog, True)
        End Sub
    End Class

    ''' <summary>
    ''' The waybills RS.ge holds for this company as buyer (the navigator's waybill import
    ''' commands).
    ''' </summary>
    Public Class RSServiceReceivedWayBillsDataView
        Inherits QuataVik.Core.UI.GE.GE.RSServiceReceivedWayBillsBaseDataView

        Public Sub New(ByVal IdentityProvider As QuataVik.Core.UI.GE.GE.RSIdentityProvider, Optional ByVal ShowIntialDialog As Boolean = True)
            MyBase.New(IdentityProvider, ShowIntialDialog)
        End Sub
    End Class
End Namespace
