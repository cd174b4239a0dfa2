' Lists the seller-side invoices held on the RS service and turns them into local documents.
' ImportInvoices fetches the full invoice for the focused row or for every selected row, then
' hands the list to InnerImportInvoceLists. That method imports each invoice's linked waybills,
' using one transaction per invoice, and collects failures through AddMessageToRepViewer.
' OpenCorrespondentDoc opens the local document already recorded for the focused invoice, and it
' is also the view's default function.
Imports QuataVik.Core
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports System.Windows.Input

Namespace GE
Public Class RSServiceSellerInvoicesDataView
    Inherits QuataVik.Core.UI.GE.GE.RSServiceInvoicesBaseDataView

    Public Sub New(ByVal IdentityProvider As QuataVik.Core.UI.GE.GE.RSIdentityProvider, Optional ByVal ShowIntialDialog As Boolean = True)
        ' The third base argument is fixed to False for this seller view. The caller chooses only
        ' the identity provider and whether the initial dialog is shown.
        MyBase.New(IdentityProvider, ShowIntialDialog, False)
    End Sub

    ''' <summary>
    ''' This name matches the key under which InitContextFunctions registers OpenCorrespondentDoc,
    ''' so the default action resolves to that handler.
    ''' </summary>
    Protected Overrides Function GetDefaultFunction() As String
        Return "OpenCorrespondentDoc"
    End Function

    ''' <summary>
    ''' Import is offered whenever a panel exists. Opening the matching document also needs a
    ''' focused row and the user's Invoice access in the accountant subsystem.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If Not Main.CurrentViewPanel Is Nothing Then
            With Main.CurrentViewPanel
                .AddContextFunction("ContextFunctions", "ImportInvoices", QuataVik.Core.GE.Resources.ImportInvoices, AddressOf ImportInvoices, "", "", False, True)
                If Not IsNothing(.FocusedRow) AndAlso Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.Invoice, True) Then
                    .AddContextFunction("ContextFunctions", "OpenCorrespondentDoc", QuataVik.Core.Resources.OpenCorrespondentDoc, AddressOf OpenCorrespondentDoc, "", "", False, True)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds the import list from the service, not from the grid rows, because the grid rows carry
    ''' only an Id. Full invoices with their goods are fetched for each row.
    ''' </summary>
    Private Sub ImportInvoices()
        Dim List As List(Of eInvoicing.Invoce)
        Dim eInv As eInvoicing.Invoce

        If Not Main.CurrentViewPanel Is Nothing Then
            List = New List(Of eInvoicing.Invoce)()
            ' A new provider is created here rather than reusing the constructor's one. If
            ' SureRSIdentity fails, nothing is fetched, and the empty list leads to the exception
            ' below.
            Dim RSIdentityProvider As New QuataVik.Core.UI.GE.GE.RSIdentityProvider()
            If RSIdentityProvider.SureRSIdentity Then
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                Using eInvoicingService = New QuataVik.Core.GE.eInvoicingClient(2, AddressOf RSIdentityProvider.GetRSIdentity)
                    ' With no multi-selection only the focused row is imported. Otherwise every
                    ' selected row is imported and the focused row is ignored.
                    If Not Main.CurrentViewPanel.GetSelectedAny Then
                        Dim FocusedRow As eInvoicing.InvoicesResponseRow = CType(Main.CurrentViewPanel.FocusedRow, eInvoicing.InvoicesResponseRow)
                        If Not FocusedRow Is Nothing Then
                            eInv = eInvoicingService.GetInvoice(FocusedRow.Id, True, True)
                            If Not eInv Is Nothing Then List.Add(eInv)
                        End If
                    Else
                        For Each Row In Main.CurrentViewPanel.GetSelectedRows(Of eInvoicing.InvoicesResponseRow)()
                            eInv = eInvoicingService.GetInvoice(Row.Id, True, True)
                            If Not eInv Is Nothing Then
                                List.Add(eInv)
                            End If
                        Next
                    End If
                End Using
                Mouse.OverrideCursor = Nothing
            End If
            ' Count is used as a Boolean here, so any non-zero number of fetched invoices counts
            ' as true.
            If List.Count Then
                ' Rows are refreshed only when at least one document was stored. A run where every
                ' invoice failed leaves the grid unchanged.
                If InnerImportInvoceLists(List, RSIdentityProvider) Then
                    For Each Row In List
                        Main.CurrentViewPanel.Update(Row.Id, True)

                    Next Row
                End If
            Else
                Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, QuataVik.Core.GE.Resources.Invoces))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one document was stored. CountRows counts stored waybill
    ''' documents, not invoices. For example, one invoice whose goods reference waybills 5, 5 and 7
    ''' loads two waybills and can add 2.
    ''' </summary>
    Private Function InnerImportInvoceLists(ByVal RSInvocesList As List(Of eInvoicing.Invoce), RSIdentityProvider As QuataVik.Core.UI.GE.GE.RSIdentityProvider) As Boolean
        Dim CountRows As Integer = 0
        Dim CountErrors As Integer = 0
        Dim errorMessage As String = ""
        Dim errorsRepViewer As EnumerateErrorsReportViewer = Nothing
        Dim Importer As QuataVik.Accountant.BusinessObjects.MTInvoiceGE
        Dim QntUnitsList As List(Of QuataVik.Accountant.BusinessObjects.Directories.QntUnitsRow) =
            Main.BOS.Cache.QntUnits.GetList
        Dim CompanyAddress As String = Main.BOS.Params.CompanyBusAddr
        Dim DefaultSettlementAccount As String = modDocumentWindow.GetDefaultSettlementAccount
        Dim ManagerPosition As String = Main.BOS.Params.ManagerPost
        Dim ManagerName As String = Main.BOS.Params.ManagerName
        Dim ChiefAccManager As String = Main.BOS.Params.ChiefAccountantPost
        Dim ChiefAccName As String = Main.BOS.Params.ChiefAccountantName
        Dim VatAccountDefault As String = Main.BOS.Params.CrVATAccount
        Dim DocIsn As Guid = Nothing
        Dim WayBill As QuataVik.Core.GE.eWayBills.WayBill
        Dim WayBillsList As List(Of QuataVik.Core.GE.eWayBills.WayBill)
        Dim DefaultStorageCode As String = modDocumentWindow.GetDefaultStorageCode()
        Dim WayBillStorageCode As String = ""

        Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        For Each InvoceData In RSInvocesList

            ' An invoice already imported is rejected, and its existing document key is passed to
            ' the error list.
            If Main.BOS.CS.ExistsInvoiceByInvoiceID(InvoceData.Id.ToString, DocIsn) Then
                CountErrors += 1
                AddMessageToRepViewer(errorsRepViewer, InvoceData, QuataVik.Core.GE.Resources.ThisInvoiceNumberExists, DocIsn)
                Continue For
            End If

            If InvoceData.Goods.Count Then
                ' Only the first goods line decides whether the invoice is waybill-based. If it
                ' is, waybill IDs are then gathered from all lines.
                If InvoceData.Goods.First.WayBillId > 0 Then

                    WayBillsList = New List(Of QuataVik.Core.GE.eWayBills.WayBill)()
                    ' Waybills are all loaded before the transaction opens. A service failure
                    ' skips the whole invoice without touching the database.
                    Try
                        Using eWayBillsService = New eWayBillsClient(2, AddressOf RSIdentityProvider.GetRSIdentity)
                            For Each WayBillId In InvoceData.Goods.Where(Function(g) g.WayBillId > 0).Select(Function(g) g.WayBillId).Distinct()
                                WayBill = eWayBillsService.LoadWayBillByID(WayBillId)
                                If Not WayBill Is Nothing Then WayBillsList.Add(WayBill)
                            Next WayBillId
                        End Using
                    Catch ex As Exception
                        CountErrors += 1
                        AddMessageToRepViewer(errorsRepViewer, InvoceData, ex.Message)
                        Continue For
                    End Try

                    Try
                        ' The transaction spans all waybills of one invoice. A failure on any of
                        ' them rolls back the ones already stored for that invoice.
                        Main.BOS.BeginTrans()

                        For Each WayBill In WayBillsList
                            ' The storage is matched by the waybill's start address, and the
                            ' default storage code is used when no match is found.
                            WayBillStorageCode = modDocumentWindow.GetStorageCodeByAddress(WayBill.StartAddress)
                            If String.IsNullOrWhiteSpace(WayBillStorageCode) Then WayBillStorageCode = DefaultStorageCode
                            ' Waybills that already have a document are skipped silently. They are
                            ' neither counted nor reported, so an invoice whose waybills all exist
                            ' commits an empty transaction.
                            If Not Main.BOS.CS.ExistsDocumentByWayBillID(WayBill.Id.ToString, WayBill.Type, DocIsn) Then
                                Importer = TryImportWayBills(WayBill, RSIdentityProvider,
                                                         CompanyAddress, DefaultSettlementAccount,
                                                         ManagerPosition, ManagerName, ChiefAccManager,
                                                         ChiefAccName, VatAccountDefault, QntUnitsList, WayBillStorageCode, errorMessage)

                                If String.IsNullOrWhiteSpace(errorMessage) AndAlso Not Importer Is Nothing Then

                                    Importer.Store(New StoreRequest With {
                                                   .IsImported = True,
                                                   .DocLogComment = QuataVik.Core.GE.Resources.ImportedFromRSGE})
                                    CountRows += 1
                                Else
                                    ' Throwing here sends control to the Catch below, which rolls
                                    ' back and records the message against the invoice.
                                    Throw New QuataVik.Core.ASException(errorMessage)
                                End If
                            End If
                        Next WayBill
                        Main.BOS.CommitTrans()
                    Catch ex As Exception
                        Main.BOS.RollBackTrans()
                        CountErrors += 1
                        AddMessageToRepViewer(errorsRepViewer, InvoceData, ex.Message)
                    End Try
                    ' This skips the generic error below, so an invoice that reached the waybill
                    ' branch gets at most one error entry.
                    Continue For
                End If
            End If
            ' This is reached only when the invoice has no goods or its first line has no waybill
            ' ID above zero.
            CountErrors += 1
            AddMessageToRepViewer(errorsRepViewer, InvoceData, "UnKnown Error.")
        Next InvoceData
        Mouse.OverrideCursor = Nothing
        ' The summary is always shown, even when all counts are zero. The detailed list appears
        ' only if errors were recorded.
        MessageBox.Show(
            String.Format(QuataVik.Core.Resources.ImportCompletedWithErrors, CountRows, CountErrors),
            QuataVik.Core.Resources.ImportSuccessfullyCompleted)

        If Not errorsRepViewer Is Nothing AndAlso errorsRepViewer.HasErrors Then errorsRepViewer.Show(False)
        Return CountRows <> 0
    End Function

    ''' <summary>
    ''' repViewer is ByRef, so the viewer created on the first error is handed back and reused for
    ''' later errors in the same run.
    ''' </summary>
    Private Sub AddMessageToRepViewer(ByRef repViewer As EnumerateErrorsReportViewer, ByVal eInvoce As eInvoicing.Invoce, ByVal ErrorMessage As String, Optional ByVal DocISN As System.Guid = Nothing)
        If repViewer Is Nothing Then repViewer = New EnumerateErrorsReportViewer(QuataVik.Core.GE.Resources.InvoicesImportErrorsList, "ImportInvoicesFromRSGE")
        ' Each entry appends the invoice's ID, series and number to the message. The document key
        ' is carried along only when the caller supplied one.
        repViewer.AddError(String.Concat(ErrorMessage, " ", QuataVik.Core.GE.Resources.InvoiceID, " ", eInvoce.Id.ToString.Trim(), ", ", QuataVik.Core.GE.Resources.InvoiceN, " ", eInvoce.Series.Trim(), " ", eInvoce.Number.ToString.Trim()), If(DocISN = Nothing, Guid.Empty, DocISN))
    End Sub

    Private Sub OpenCorrespondentDoc()
        Dim eInv As eInvoicing.InvoicesResponseRow
        Dim DocIsn As Guid

        If Not Main.CurrentViewPanel Is Nothing Then
            eInv = CType(Main.CurrentViewPanel.FocusedRow, eInvoicing.InvoicesResponseRow)
            If Not eInv Is Nothing Then
                If Main.BOS.CS.ExistsInvoiceByInvoiceID(eInv.Id.ToString(), DocIsn) Then
                    ' The document opens read-only whenever the base view does not allow
                    ' operations.
                    modDocumentWindow.ShowDocument(DocIsn, QuataVik.Accountant.BusinessObjects.DocumentType.MTInvoiceDoc, Not MyBase.AllowOperation)
                Else
                    ' Reaching this means no local document is recorded for the focused invoice's
                    ' ID, so the user is told instead of being shown an empty window.
                    Throw New ASException(String.Format(QuataVik.Core.GE.Resources.InvoiceDocNotExistsWithThisID, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatOperRealization, eInv.Id.ToString()))
                End If
            End If
        End If
    End Sub

End Class
End Namespace
