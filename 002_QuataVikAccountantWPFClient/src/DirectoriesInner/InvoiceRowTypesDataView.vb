' Lists the row types for an invoice kind given at construction. The kind is passed to the data
' provider to select the rows. It also drives the caption and name through two matching chains of
' nested If expressions.
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst

Namespace DirectoriesInner
	Public Class InvoiceRowTypesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		''' <summary>
		''' Defaults to Invoice when no kind is passed. It is read by the provider call, by Caption
		''' and by Name.
		''' </summary>
		Private mInvType As InvoiceTypes

		Public Sub New(Optional ByVal InvType As InvoiceTypes = InvoiceTypes.Invoice)
			mInvType = InvType
			MyBase.DataProvider = Main.BOS.Data.GetInvoiceRowTypesDataProviderInnerDir(mInvType)
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

        ''' <summary>
        ''' Tests InvoiceRetail first, then RecTaxInvoice, then Invoice; any other kind falls
        ''' through to the return-from-customer caption. For example, a view built with Invoice
        ''' fails the first two tests and gets InvoiceRowTypes.
        ''' </summary>
        Public Overrides Function Caption() As String
            Return If(mInvType = InvoiceTypes.InvoiceRetail, BusinessObjects.Resources.Resources.InvoiceRetailRowTypes,
                If(mInvType = InvoiceTypes.RecTaxInvoice, BusinessObjects.Resources.Resources.RecTaxInvoiceRowTypes,
                If(mInvType = InvoiceTypes.Invoice, BusinessObjects.Resources.Resources.InvoiceRowTypes, BusinessObjects.Resources.Resources.ReturnFromCustomerRowTypes)))
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                ' Mirrors the branches of Caption, so a new invoice kind must be added to both
                ' chains or it will be reported as ReturnFromCustomerRowTypes.
                Return If(mInvType = InvoiceTypes.InvoiceRetail, "InvoiceRetailRowTypes",
                If(mInvType = InvoiceTypes.RecTaxInvoice, "RecTaxInvoiceRowTypes",
                If(mInvType = InvoiceTypes.Invoice, "InvoiceRowTypes", "ReturnFromCustomerRowTypes")))
            End Get
        End Property
        ''' <summary>
        ''' Overrides the base class's value-member length with 1.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
			Return 1
		End Function
	End Class
End Namespace
