' Imports buyer partners from the waybill and invoice web clients in background progress windows,
' and adds two exchange-rate import actions to the rates directory view. Each progress class
' fetches rows for a date range and builds one Partner per buyer group or invoice. Partner codes
' come from BOS.Params.NextPartner, and the advanced code is written back after each store. Every
' partner gets its own transaction, which is rolled back on an exception so one bad buyer does not
' stop the rest. Processed and TotalCount feed the progress window from ItemIndex and the fetched
' row count.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.CreateDeclaration.RS.Enums
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Core.UI.GE
Imports QuataVik.Core.UI.GE.GE
Imports QuataVik.Core.UI.Reports
Imports QuataVik.Core.UI.Utils
Imports System.ComponentModel
Imports System.ServiceModel
Imports DevExpress.Xpf.Docking
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports QuataVik.Core.GE.eWayBills
Imports System.Collections.Generic
Imports eInvoicing

Namespace Directories
    ''' <summary>
    ''' Progress ¨§à áâ®ª
    ''' </summary>
    Friend Class ProgressImportPartnersFromWayBills
        Inherits ProgressWindow
        ''' <summary>
        ''' Filled by DoWork; TotalCount reads its Count outside the PrepareRows state.
        ''' </summary>
        Private mWayBills As List(Of WayBillsResponseRow)
        Private Request As WayBillsRequest
        Private mRSWayBillsClient As eWayBillsClient
        ''' <summary>
        ''' Position in waybill rows, not buyer groups; starting at -1 makes Processed report 0
        ''' before any work.
        ''' </summary>
        Private ItemIndex As Integer = -1
        ''' <summary>
        ''' Raised only when a partner is actually stored, so the caller can report how many were
        ''' imported.
        ''' </summary>
        Public ImportedCount As Integer = 0

        Public Sub New(ByVal RSWayBillsClient As eWayBillsClient, DateBegin As Date, DateEnd As Date)
            MyBase.New(Nothing)
            Request = New WayBillsRequest()
            Request.CreateDateStart = DateBegin
            ' One day is added so waybills created at any time on the end day fall inside the
            ' range.
            Request.CreateDateEnd = DateEnd.AddDays(1)
            mRSWayBillsClient = RSWayBillsClient
        End Sub

        Protected Overrides Sub DoWork()
            mWayBills = mRSWayBillsClient.GetWaybills(Request)
            ' An abort, a null result or an empty list ends the work with nothing imported.
            If State = ProgressState.Aborting OrElse mWayBills Is Nothing OrElse mWayBills.Count = 0 Then Return

            State = ProgressState.Finished
            Dim PartCode As String = BOS.Params.NextPartner
            ' Waybills with the same buyer TIN and name form one group, so a buyer seen on five
            ' waybills becomes one partner, and each group keeps its rows for address collection.
            Dim Groups = mWayBills.GroupBy(Function(Row) New With {Key .BuyerTIN = Row.BuyerTIN, Key .BuyerName = Row.BuyerName}, Function(e, f) New With {e.BuyerTIN, e.BuyerName, .GroupRow = f})
            Dim GroupsCount As Integer = Groups.Count
            Dim step1 As Integer = 1
            If GroupsCount <> 0 Then
                ' Progress moves by the average number of waybills per group; with 10 waybills in
                ' 3 groups, CInt(3.33) gives 3, so ItemIndex goes from -1 to 2, then 5.
                step1 = CInt(CDbl(mWayBills.Count) / GroupsCount)
            End If

            Dim BuyerAddress As Partner.PartnerBusinessAddressRow = Nothing
            For i = 0 To GroupsCount - 1
                If State = ProgressState.Aborting Then Exit For
                ' The last group jumps straight to the full count so rounding in step1 cannot
                ' leave the bar short.
                If i = GroupsCount - 1 Then
                    itemIndex = mWayBills.Count
                Else
                    itemIndex += step1
                End If

                ' Nameless buyers are passed over, but progress has already advanced for them.
                If Groups(i).BuyerName Is Nothing OrElse String.IsNullOrWhiteSpace(Groups(i).BuyerName) Then Continue For
                ' Holds the buyer's distinct end addresses, compared after trimming; blank entries
                ' and the literal text "null" are dropped.
                Dim BuyerAdrres1 As New List(Of String)
                For Each RowGR In Groups(i).GroupRow
                    If String.IsNullOrWhiteSpace(RowGR.EndAddress) OrElse RowGR.EndAddress.Trim() = "null" Then
                        Continue For
                    Else
                        Dim Exists As Boolean = False
                        For Each Address As String In BuyerAdrres1
                            If Address.Trim() = RowGR.EndAddress.Trim() Then
                                Exists = True
                                Exit For
                            End If
                        Next
                        If Not Exists Then BuyerAdrres1.Add(RowGR.EndAddress.Trim())
                    End If
                Next

                Try
                    BOS.BeginTrans()
                    Dim Partner = New Partner(BOS)
                    Partner.PartCode = PartCode
                    Partner.TaxCode = If(Groups(i).BuyerTIN Is Nothing, "", Groups(i).BuyerTIN)
                    Dim RSIdentityProvider = New Global.QuataVik.Core.UI.GE.GE.RSIdentityProvider()
                    ' A separate client is built for each buyer to look up the TIN's registered
                    ' name and VAT status.
                    Dim RSGEClient As New eWayBillsClient(eWayBillsClientBufferSize.Small, AddressOf RSIdentityProvider.GetRSIdentity)

                    ' A TIN whose lookup returns no name marks the partner as foreign.
                    If String.IsNullOrWhiteSpace(RSGEClient.GetNameFromTIN(Partner.TaxCode)) Then
                        Partner.Foreign = True
                    Else
                        Partner.Foreign = False
                    End If

                    Partner.VATPayer = RSGEClient.IsVATPayer(Partner.TaxCode)
                    ' Codes already taken are passed over first, so the partner is stored under a
                    ' free code. The transaction is committed either way.
                    Do While BOS.CS.PartnerExists(Partner.PartCode)
                        Partner.PartCode = Partner.PartCode.NextDocNum(12)
                    Loop
                    If Not BOS.CS.PartnerExists(Partner.PartCode) Then
                        ' A non-blank tax code already held by another partner means the buyer is
                        ' skipped; the jump leaves the partner unstored and NextPartner unchanged.
                        If Not String.IsNullOrWhiteSpace(Partner.TaxCode) AndAlso BOS.CS.TaxCodeExists("", Partner.TaxCode, "") Then GoTo ON_ERROR_NEXT_ROW
                        Partner.Caption = Groups(i).BuyerName
                        Partner.FullCaption = Partner.Caption
                        For Each Address As String In BuyerAdrres1
                            ' The first distinct address becomes the main business address and
                            ' each later one becomes an extra address row; the reference test
                            ' works because the list holds every address once.
                            If Address Is BuyerAdrres1(0) Then
                                Partner.BusinessAddress = Address
                            Else
                                BuyerAddress = New Partner.PartnerBusinessAddressRow()
                                BuyerAddress.Caption = Address
                                Partner.PartnerBusinessAddresses.Add(BuyerAddress)
                            End If
                        Next

                        ' The stored record is flagged as imported and gets a log comment naming
                        ' the source.
                        Partner.Store(New StoreRequest() With {.IsImported = True, .DocLogComment = Global.QuataVik.Core.GE.Resources.ImportedFromRSGE})
                        ' The code after the stored one is saved as the next partner parameter, so
                        ' later buyers and later imports continue from it.
                        PartCode = Partner.PartCode.NextDocNum(12)
                        BOS.Params.NextPartner = PartCode
                        ImportedCount += 1
                    End If
ON_ERROR_NEXT_ROW:
                    ' Reloading from the parameter means a skipped buyer's code is offered again
                    ' to the next buyer.
                    PartCode = BOS.Params.NextPartner
                    Partner = Nothing
                    BOS.CommitTrans()
                Catch Ex As Exception
                    ' The failed buyer's changes are undone and the loop moves on to the next
                    ' group.
                    BOS.RollBackTrans()
                    Continue For
                End Try
            Next
        End Sub

        Protected Overrides ReadOnly Property Processed As Integer
            Get
                Return itemIndex + 1
            End Get
        End Property

        ''' <summary>
        ''' Counts waybill rows, matching the row-based ItemIndex that Processed reports.
        ''' </summary>
        Protected Overrides ReadOnly Property TotalCount As Integer
            Get
                ' Returns -1 in the PrepareRows state instead of reading mWayBills.
                If State = ProgressState.PrepareRows Then
                    Return -1
                Else
                    Return mWayBills.Count
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Unlike the waybill import, invoices are not grouped: each invoice is tried as its own
    ''' partner. A buyer repeated across invoices is kept once only through the tax code check,
    ''' which needs a non-blank TIN.
    ''' </summary>
    Friend Class ProgressImportPartnersFromInvoices
        Inherits ProgressWindow
        Private mInvoices As List(Of eInvoicing.InvoicesResponseRow)
        Private Request As InvoicesRequest
        Private mRSInvoicingClient As Global.QuataVik.Core.GE.eInvoicingClient
        Private ItemIndex As Integer = -1
        Public ImportedCount As Integer = 0

        Public Sub New(ByVal RSInvoicingClient As Global.QuataVik.Core.GE.eInvoicingClient, DateBegin As Date, DateEnd As Date)
            MyBase.New(Nothing)
            Request = New InvoicesRequest()
            Request.DateStart = DateBegin
            ' One day is added so invoices dated on the end day are included.
            Request.DateEnd = DateEnd.AddDays(1)
            ' The operation date range starts on the first day of the begin date's month, so a
            ' mid-month begin date still covers operations from that month's start.
            Request.OperationDateStart = DateSerial(DateBegin.Year, DateBegin.Month, 1)
            Request.OperationDateEnd = Request.DateEnd
            mRSInvoicingClient = RSInvoicingClient
        End Sub

        Protected Overrides Sub DoWork()
            mInvoices = mRSInvoicingClient.GetSellerInvoices(Request)
            If State = ProgressState.Aborting OrElse mInvoices Is Nothing OrElse mInvoices.Count = 0 Then Return
            State = ProgressState.Finished
            Dim PartCode As String = BOS.Params.NextPartner
            For Each Row In mInvoices
                ' Aborting stops at once, without committing any further partners.
                If State = ProgressState.Aborting Then Return
                itemIndex += 1
                ' The full invoice is fetched for its buyer fields; rows it cannot return are
                ' skipped after being counted for progress.
                Dim Invoce As Invoce = mRSInvoicingClient.GetInvoice(Row.Id, False, True)
                If Invoce Is Nothing Then Continue For
                Try
                    BOS.BeginTrans()
                    Dim Partner = New Partner(BOS)
                    Partner.PartCode = PartCode
                    Partner.TaxCode = If(Invoce.BuyerTIN Is Nothing, "", Invoce.BuyerTIN)
                    Dim RSIdentityProvider = New Global.QuataVik.Core.UI.GE.GE.RSIdentityProvider()
                    Dim RSGEClient As New eWayBillsClient(eWayBillsClientBufferSize.Small, AddressOf RSIdentityProvider.GetRSIdentity)

                    If String.IsNullOrWhiteSpace(RSGEClient.GetNameFromTIN(Partner.TaxCode)) Then
                        Partner.Foreign = True
                    Else
                        Partner.Foreign = False
                    End If

                    Partner.VATPayer = RSGEClient.IsVATPayer(Partner.TaxCode)
                    Do While BOS.CS.PartnerExists(Partner.PartCode)
                        Partner.PartCode = Partner.PartCode.NextDocNum(12)
                    Loop
                    If Not BOS.CS.PartnerExists(Partner.PartCode) Then
                        ' An existing non-blank tax code skips the buyer without storing it, as in
                        ' the waybill import.
                        If Not String.IsNullOrWhiteSpace(Partner.TaxCode) AndAlso BOS.CS.TaxCodeExists("", Partner.TaxCode, "") Then GoTo ON_ERROR_NEXT_TASK
                        Partner.Caption = Invoce.BuyerName
                        Partner.FullCaption = Partner.Caption
                        Partner.Store(New StoreRequest() With {.IsImported = True, .DocLogComment = Global.QuataVik.Core.GE.Resources.ImportedFromRSGE})
                        PartCode = Partner.PartCode.NextDocNum(12)
                        BOS.Params.NextPartner = PartCode
                        ImportedCount += 1
                    End If
ON_ERROR_NEXT_TASK:
                    ' After a skip the same code is tried again for the next invoice's buyer.
                    PartCode = BOS.Params.NextPartner
                    Partner = Nothing
                    BOS.CommitTrans()
                Catch Ex As Exception
                    ' A failing invoice rolls back only its own partner.
                    BOS.RollBackTrans()
                    Continue For
                End Try
            Next
        End Sub

        Protected Overrides ReadOnly Property Processed As Integer
            Get
                Return itemIndex + 1
            End Get
        End Property

        Protected Overrides ReadOnly Property TotalCount As Integer
            Get
                If State = ProgressState.PrepareRows Then
                    Return -1
                Else
                    Return mInvoices.Count
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ÊëÓá ÆéîÑãÔÒÊ
    ''' </summary>
    Public Class RatesOfExchangeDataView
        Inherits Global.QuataVik.Core.UI.Directories.RatesOfExchangeDataView

        Public Sub New(Optional ShowIntialDialog As Boolean = True)
            MyBase.New(ShowIntialDialog)
        End Sub

        ''' <summary>
        ''' Both actions are registered only when a view panel exists, and each one refreshes that
        ''' panel after its import.
        ''' </summary>
        Protected Overloads Overrides Sub InitContextFunctions()
            If CurrentViewPanel IsNot Nothing Then
                CurrentViewPanel.AddContextFunction("ContextFunctions", "ImportExchangeRates", BusinessObjects.Resources.Resources.ImportExchangeRates, AddressOf ImportExchangeRates, "", "", False, True)
                CurrentViewPanel.AddContextFunction("ContextFunctions", "ImportExchangeRatesFromb2b", Global.QuataVik.Core.GE.Resources.ImportExchangeRatesFromb2b, AddressOf ImportExchangeRatesFromb2b, "", "", False, True)
            End If
        End Sub

        ''' <summary>
        ''' ÇÐúÔÐ ÊëÓáÔŸ ÌÓ îÑãÔÒÊ
        ''' </summary>
        Private Sub ImportExchangeRates()
            ' Runs the rates import with both flags False, then reloads the panel so the new rates
            ' show.
            Global.QuataVik.Core.UI.GE.GE.ExchangeRates.Import(False, False)
            If CurrentViewPanel IsNot Nothing Then CurrentViewPanel.Refresh(False)
        End Sub

        Private Sub ImportExchangeRatesFromb2b()
            ' Imports rates from the b2b source with its flag False; the refresh afterwards is
            ' what makes them visible in the view.
            Global.QuataVik.Core.UI.GE.GE.ExchangeRates.ImportFromb2b(False)
            If CurrentViewPanel IsNot Nothing Then CurrentViewPanel.Refresh(False)
        End Sub

    End Class
End Namespace
