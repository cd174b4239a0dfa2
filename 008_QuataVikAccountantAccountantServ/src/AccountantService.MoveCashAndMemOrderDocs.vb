' Creates and reads back three kinds of accounting documents through service calls: material
' movement documents, cash in and cash out orders, and memorial orders. It can also mark a
' document's ETL state. Every call first opens a call context from the session id and sequence
' number, and does all database and cache work through its BOS. Each Create method copies the
' incoming info object into an exchange object and fills blank fields from parameters or caches.
' It then imports the object inside a transaction and advances the stored next document number
' when the new document used that number. Each Load method loads a document by ISN, copies it into
' an info object, and returns Nothing when no document is found.
Imports System.ServiceModel
Imports QuataVik.Core
Imports QuataVik.Accountant.BS
Imports QuataVik.Core.GE
Imports QuataVik.Core.GUI
Imports QuataVik.Core.Services
Imports QuataVik.Core.WS

Partial Public Class AccountantService
    Implements IAccountantService

''' <summary>
''' Builds an MTMoveGE from the info object and imports it. It returns the new document's ISN as a
''' Guid, and Guid.Parse throws if the ISN text is not a valid Guid.
''' </summary>
Public Function CreateMTMoveDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal MTMoveDocInfo As MTMoveDocInfo) As Guid Implements IAccountantService.CreateMTMoveDoc
    Dim MTMoveDoc As New QuataVik.Accountant.BusinessObjects.Exchange.MTMoveGE
    Dim MTMoveSpecionToImport As QuataVik.Accountant.BusinessObjects.Exchange.MTMoveSpecificationRow
    Using context = SessionsManager.GetCallContext(sessionId, seqNumber)
        With MTMoveDoc
            .DocumentNumber = MTMoveDocInfo.DocumentNumber
            ' A blank number takes the stored MTMoveNumber parameter, so the counter check after
            ' the import matches it and advances the counter.
            If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                .DocumentNumber = context.BOS.Params().MTMoveNumber
            End If
            .DocumentDate = MTMoveDocInfo.DocumentDate
            .Comment = MTMoveDocInfo.Comment
            .Chief = MTMoveDocInfo.Chief
            ' A blank chief falls back to the chief accountant name held in parameters.
            If String.IsNullOrWhiteSpace(.Chief) Then
                .Chief = context.BOS.Params().ChiefAccountantName
            End If
            .Allower = MTMoveDocInfo.Allower
            .Mediator = MTMoveDocInfo.Mediator
            .PrintWithSellingPrice = MTMoveDocInfo.PrintWithSellingPrice
            .StorageExpense = MTMoveDocInfo.StorageExpense
            .StorageIncome = MTMoveDocInfo.StorageIncome
            .AnalyticGroup1 = MTMoveDocInfo.AnalyticGroup1
            .AnalyticGroup2 = MTMoveDocInfo.AnalyticGroup2
            ' Zero means "not given" here, so the exchange object's ShippingType is left
            ' unassigned instead of being set to zero.
            If MTMoveDocInfo.ShippingType <> 0 Then
                .ShippingType = MTMoveDocInfo.ShippingType
            End If
            ' The start address comes from the caller if given. Otherwise it is the address of the
            ' expense storage looked up by code in the storages cache. If neither is available, it
            ' stays unset.
            If Not String.IsNullOrWhiteSpace(MTMoveDocInfo.ShippingAddressStart) Then
                .ShippingAddressStart = MTMoveDocInfo.ShippingAddressStart
            ElseIf Not String.IsNullOrWhiteSpace(.StorageExpense) Then
                Dim StorageRow = context.BOS.Cache.Storages().GetStorageByCode(.StorageExpense, True)
                If StorageRow IsNot Nothing Then
                    .ShippingAddressStart = StorageRow.Address
                End If
            End If
            ' The end address follows the same rule as the start address, but falls back to the
            ' income storage's address.
            If Not String.IsNullOrWhiteSpace(MTMoveDocInfo.ShippingAddressEnd) Then
                .ShippingAddressEnd = MTMoveDocInfo.ShippingAddressEnd
            ElseIf Not String.IsNullOrWhiteSpace(.StorageIncome) Then
                Dim StorageRow = context.BOS.Cache.Storages().GetStorageByCode(.StorageIncome, True)
                If StorageRow IsNot Nothing Then
                    .ShippingAddressEnd = StorageRow.Address
                End If
            End If
            If MTMoveDocInfo.TransportType <> 0 Then
                .TransportType = MTMoveDocInfo.TransportType
            End If
            ' The driver's display name is never taken from the input. It is filled only when
            ' DriverID matches a partner tax code, and then it uses that partner's Caption.
            .DriverID = MTMoveDocInfo.DriverID
            If Not String.IsNullOrWhiteSpace(.DriverID) Then
                Dim PartnerRow = context.BOS.CS().GetPartnerByTaxCode(.DriverID)
                If PartnerRow IsNot Nothing Then
                    .DriverPerson = PartnerRow.Caption
                End If
            End If

            .CarNumber = MTMoveDocInfo.CarNumber
            .ShippingTrailer = MTMoveDocInfo.ShippingTrailer
            If MTMoveDocInfo.ShippingCostsType <> 0 Then
                .ShippingCostsType = MTMoveDocInfo.ShippingCostsType
            End If
            .ShippingCostsSumm = MTMoveDocInfo.ShippingCostsSumm
            .ShippingStartDate = MTMoveDocInfo.ShippingStartDate
            .SubmittPerson = MTMoveDocInfo.SubmittPerson
            .ReceiverPerson = MTMoveDocInfo.ReceiverPerson
            .WayBillN = MTMoveDocInfo.WayBillN
            .WayBillID = MTMoveDocInfo.WayBillID
            .RSWayBillState = MTMoveDocInfo.RSWayBillState
            .RSWayBillStatus = MTMoveDocInfo.RSWayBillStatus
            .IsDraft = MTMoveDocInfo.IsDraft
            .IsDeleted = MTMoveDocInfo.IsDeleted
            .DocHasSystemEntries = MTMoveDocInfo.DocHasSystemEntries
            ' The specification is rebuilt row by row. Only code, methods, quantity, amount and
            ' income account are carried over, so an input UnitCode is not imported.
            .Specification = New List(Of QuataVik.Accountant.BusinessObjects.Exchange.MTMoveSpecificationRow)()
            For Each MTMoveSpecion In MTMoveDocInfo.Specification
                MTMoveSpecionToImport = New QuataVik.Accountant.BusinessObjects.Exchange.MTMoveSpecificationRow()
                MTMoveSpecionToImport.MTCode = MTMoveSpecion.MTCode
                MTMoveSpecionToImport.ExpenseMethod = MTMoveSpecion.ExpenseMethod
                MTMoveSpecionToImport.PartyMethod = MTMoveSpecion.PartyMethod
                MTMoveSpecionToImport.Quantity = MTMoveSpecion.Quantity
                MTMoveSpecionToImport.Amount = MTMoveSpecion.Amount
                ' A blank income synthetic account defaults to the material's own SyntAcc from the
                ' materials cache. If the material code is unknown, the account stays unset.
                If String.IsNullOrWhiteSpace(MTMoveSpecion.IncomeSyntAcc) Then
                    Dim MaterialsCacheRow = context.BOS.Cache.Materials().GetMaterialByCode(MTMoveSpecion.MTCode, True)
                    If Not MaterialsCacheRow Is Nothing Then
                        MTMoveSpecionToImport.IncomeSyntAcc = MaterialsCacheRow.SyntAcc
                    End If
                Else
                    MTMoveSpecionToImport.IncomeSyntAcc = MTMoveSpecion.IncomeSyntAcc
                End If
                .Specification.Add(MTMoveSpecionToImport)
            Next

            ' The import runs in PreserveState mode between BeginTrans and CommitTrans. The
            ' counter update and the ISN read happen only after the commit.
            context.BOS.BeginTrans()
            .Import(context.BOS, Core.Exchange.ImportMode.PreserveState)
            context.BOS.CommitTrans()

            ' The counter moves only when the saved number equals the stored MTMoveNumber after
            ' trimming. For example, a stored "A5" and a document number "A5 " match, so
            ' NextDocNum(13) replaces the parameter. A caller-supplied different number leaves the
            ' counter untouched.
            If context.BOS.Params().MTMoveNumber.Trim() = .DocumentNumber.Trim() Then
                context.BOS.Params().MTMoveNumber = .DocumentNumber.NextDocNum(13)
            End If
            Return Guid.Parse(.ISN)
        End With
    End Using
End Function
''' <summary>
''' Loads the document as an MTMoveDoc by ISN and maps it back into an MTMoveDocInfo. DirectCast
''' throws if the loaded object is not an MTMoveGE.
''' </summary>
Public Function LoadMTMoveDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal ISN As Guid) As MTMoveDocInfo Implements IAccountantService.LoadMTMoveDoc
    Using Context = SessionsManager.GetCallContext(sessionId, seqNumber)
        Dim MTMoveDoc = DirectCast(Context.BOS.CS().LoadDocument(BusinessObjects.DocumentType.MTMoveDoc, ISN, False), BusinessObjects.MTMoveGE)
        Dim MTMoveSpecionToExport As MTMoveSpecificationRow
        If MTMoveDoc IsNot Nothing Then
            Dim MTMoveDocInfo As New MTMoveDocInfo
            With MTMoveDocInfo
                .DocumentDate = MTMoveDoc.DocDate
                .DocumentNumber = MTMoveDoc.DocNum
                .Comment = MTMoveDoc.Comment
                .Chief = MTMoveDoc.Chief
                .Allower = MTMoveDoc.Allower
                ' ShippingType is stored as text. Blank maps to None, and any other value goes
                ' through CInt, so "2" becomes 2 while non-numeric text throws
                ' InvalidCastException.
                If String.IsNullOrWhiteSpace(MTMoveDoc.ShippingType) Then
                    .ShippingType = ShippingTypeEnum.None
                Else
                    .ShippingType = CInt(MTMoveDoc.ShippingType)
                End If
                .ShippingAddressStart = MTMoveDoc.ShippingAddressStart
                .ShippingAddressEnd = MTMoveDoc.ShippingAddressEnd
                ' TransportType is read from the stored TransportationMethod text with the same
                ' blank-to-None and CInt rule as ShippingType.
                If String.IsNullOrWhiteSpace(MTMoveDoc.TransportationMethod) Then
                    .TransportType = TransportTypeEnum.None
                Else
                    .TransportType = CInt(MTMoveDoc.TransportationMethod)
                End If
                .DriverID = MTMoveDoc.DriverID
                ' DriverPerson is recomputed from the partner lookup on load, the same way as on
                ' create, rather than read from the document.
                If Not String.IsNullOrWhiteSpace(.DriverID) Then
                    Dim PartnerRow = Context.BOS.CS().GetPartnerByTaxCode(.DriverID)
                    If PartnerRow IsNot Nothing Then
                        .DriverPerson = PartnerRow.Caption
                    End If
                End If

                .CarNumber = MTMoveDoc.CarNumber
                .ShippingTrailer = MTMoveDoc.ShippingTrailer
                ' ShippingCostsType uses the same blank-to-None and CInt conversion as
                ' ShippingType.
                If String.IsNullOrWhiteSpace(MTMoveDoc.ShippingCostsType) Then
                    .ShippingCostsType = ShippingCostsTypeEnum.None
                Else
                    .ShippingCostsType = CInt(MTMoveDoc.ShippingCostsType)
                End If
                .ShippingCostsSumm = MTMoveDoc.ShippingCostsSumm
                .ShippingStartDate = MTMoveDoc.ShippingStartDate
                .SubmittPerson = MTMoveDoc.SubmittPerson
                .ReceiverPerson = MTMoveDoc.ReceiverPerson
                .WayBillN = MTMoveDoc.WayBillN
                .WayBillID = MTMoveDoc.WayBillID
                ' A zero waybill state or status leaves the info field at its default. A nonzero
                ' value is turned into text, so 3 becomes "3".
                If MTMoveDoc.RSWayBillState <> 0 Then
                    .RSWayBillState = CStr(MTMoveDoc.RSWayBillState)
                End If
                If MTMoveDoc.RSWayBillStatus <> 0 Then
                    .RSWayBillStatus = CStr(MTMoveDoc.RSWayBillStatus)
                End If
                .Mediator = MTMoveDoc.Mediator
                .PrintWithSellingPrice = MTMoveDoc.PrintWithSellingPrice
                .StorageExpense = MTMoveDoc.StorageExpense
                .StorageIncome = MTMoveDoc.StorageIncome
                .AnalyticGroup1 = MTMoveDoc.AnalyticGroup1
                .AnalyticGroup2 = MTMoveDoc.AnalyticGroup2
                ' The raw TransportationMethod text is also returned next to the parsed
                ' TransportType, so callers see both forms.
                .TransportationMethod = MTMoveDoc.TransportationMethod
                .IsDraft = MTMoveDoc.IsDraft
                .IsDeleted = MTMoveDoc.IsDeleted
                .ISN = MTMoveDoc.ISN.ToString
                .Specification = New List(Of MTMoveSpecificationRow)
                ' UnitCode is looked up in the materials cache for each row, because the stored
                ' rows do not carry it. It stays unset for unknown material codes. Summa maps to
                ' Amount.
                For Each MTMoveSpecion In MTMoveDoc.MTList
                    MTMoveSpecionToExport = New MTMoveSpecificationRow()
                    MTMoveSpecionToExport.MTCode = MTMoveSpecion.MTCode
                    MTMoveSpecionToExport.Quantity = MTMoveSpecion.Quantity
                    Dim MaterialRow = Context.BOS.Cache.Materials().GetMaterialByCode(MTMoveSpecion.MTCode, True)
                    If MaterialRow IsNot Nothing Then MTMoveSpecionToExport.UnitCode = MaterialRow.Unit
                    MTMoveSpecionToExport.Amount = MTMoveSpecion.Summa
                    MTMoveSpecionToExport.ExpenseMethod = MTMoveSpecion.ExpenseMethod
                    MTMoveSpecionToExport.IncomeSyntAcc = MTMoveSpecion.IncomeSyntAcc
                    MTMoveSpecionToExport.PartyMethod = MTMoveSpecion.PartyMethod
                    .Specification.Add(MTMoveSpecionToExport)
                Next
            End With
            Return MTMoveDocInfo
        End If
    End Using
    Return Nothing
End Function
''' <summary>
''' Imports a cash-in order. Unlike the movement and memorial order paths, a blank document number
''' is not defaulted here. The cash desk's incoming counter is only compared with the number after
''' import.
''' </summary>
Public Function CreateCashInDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal CashInDocInfo As CashInDocInfo) As Guid Implements IAccountantService.CreateCashInDoc
    Using Context = SessionsManager.GetCallContext(sessionId, seqNumber)
        Dim CashInDoc As New QuataVik.Accountant.BusinessObjects.Exchange.CashIn()
        With CashInDoc
            .DocumentDate = CashInDocInfo.DocumentDate
            .DocumentNumber = CashInDocInfo.DocumentNumber
            .CashDesk = CashInDocInfo.CashDesk
            .CurrencyCode = CashInDocInfo.CurrencyCode
            .CorrSyntAcc = CashInDocInfo.CorrSyntAcc
            .Base = CashInDocInfo.Base
            .Attached = CashInDocInfo.Attached
            .AnalyticGroup1 = CashInDocInfo.AnalyticGroup1
            .AnalyticGroup2 = CashInDocInfo.AnalyticGroup2
            .AmountNCC = CashInDocInfo.AmountNCC
            .Amount = CashInDocInfo.Amount
            .PartnerCode = CashInDocInfo.PartnerCode
            .PayerName = CashInDocInfo.PayerName
            .IsDraft = CashInDocInfo.IsDraft
            .IsDeleted = CashInDocInfo.IsDeleted
            .DocHasSystemEntries = CashInDocInfo.DocHasSystemEntries
            ' NextNumIn stays empty when no cash desk is given or the desk code is not found in
            ' the cashes cache. In that case the counter is never advanced.
            Dim NextNumIn As String = ""
            If Not String.IsNullOrWhiteSpace(.CashDesk) Then
                Dim CashRowGI = Context.BOS.Cache.Cashes().GetCashByCode(.CashDesk)
                If CashRowGI IsNot Nothing Then
                    With CashRowGI
                        NextNumIn = .NextNumIn
                        ' The desk's currency is used only when the caller gave no currency code.
                        If String.IsNullOrWhiteSpace(CashInDoc.CurrencyCode) Then
                            CashInDoc.CurrencyCode = .Curr
                        End If
                    End With
                End If
            End If
            Context.BOS.BeginTrans()
            .Import(Context.BOS, Core.Exchange.ImportMode.PreserveState)
            Context.BOS.CommitTrans()
            ' The desk's incoming counter is advanced only when the document number equals the
            ' desk's NextNumIn after trimming. The new value is written through
            ' UpdateNextNumberForCashIn after the import transaction has already been committed.
            If Not String.IsNullOrWhiteSpace(NextNumIn) AndAlso .DocumentNumber.Trim() = NextNumIn.Trim() Then
                NextNumIn = NextNumIn.NextDocNum(13)
                Context.BOS.CS().UpdateNextNumberForCashIn(.CashDesk, NextNumIn)
            End If
            Return Guid.Parse(.ISN)
        End With
    End Using
End Function
''' <summary>
''' Maps a stored cash-in order into a CashInDocInfo. Summ and SummNCC become Amount and AmountNCC,
''' and CurrCode becomes CurrencyCode. DocHasSystemEntries is not returned.
''' </summary>
Public Function LoadCashInDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal ISN As Guid) As CashInDocInfo Implements IAccountantService.LoadCashInDoc
    Using Context = SessionsManager.GetCallContext(sessionId, seqNumber)
        Dim CashInDoc = DirectCast(Context.BOS.CS().LoadDocument(BusinessObjects.DocumentType.CashInDoc, ISN, False), BusinessObjects.CashIn)
        If CashInDoc IsNot Nothing Then
            Return New CashInDocInfo() With {
           .DocumentDate = CashInDoc.DocDate, .DocumentNumber = CashInDoc.DocNum,
           .CashDesk = CashInDoc.CashDesk, .CurrencyCode = CashInDoc.CurrCode, .Amount = CashInDoc.Summ, .AmountNCC = CashInDoc.SummNCC,
           .AnalyticGroup1 = CashInDoc.AnalyticGroup1, .AnalyticGroup2 = CashInDoc.AnalyticGroup2, .Attached = CashInDoc.Attached, .Base = CashInDoc.Base,
           .CorrSyntAcc = CashInDoc.CorrSyntAcc, .IsDeleted = CashInDoc.IsDeleted, .IsDraft = CashInDoc.IsDraft,
           .PartnerCode = CashInDoc.PartnerCode, .PayerName = CashInDoc.PayerName, .ISN = CashInDoc.ISN.ToString()
           }
        End If
    End Using
    Return Nothing
End Function
''' <summary>
''' Passes the document ISN with the fixed values "1" and "2" to UpdateDocETLState. It returns True
''' whenever that call does not throw.
''' </summary>
Public Function UpdateDocETLState(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal ISN As Guid) As Boolean Implements IAccountantService.UpdateDocETLState
    Using Context = SessionsManager.GetCallContext(sessionId, seqNumber)
        Context.BOS.CS().UpdateDocETLState(ISN, CStr(1), CStr(2))
        Return True
    End Using
End Function
''' <summary>
''' Mirrors CreateCashInDoc for cash-out orders. It adds purpose, appendix, receiver and passport
''' fields, and works with the desk's outgoing counter instead of the incoming one.
''' </summary>
Public Function CreateCashOutDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal CashOutDocInfo As CashOutDocInfo) As Guid Implements IAccountantService.CreateCashOutDoc
    Using Context = SessionsManager.GetCallContext(sessionId, seqNumber)
        Dim CashOutDoc As New QuataVik.Accountant.BusinessObjects.Exchange.CashOut()
        With CashOutDoc
            .DocumentDate = CashOutDocInfo.DocumentDate
            .DocumentNumber = CashOutDocInfo.DocumentNumber
            .CashDesk = CashOutDocInfo.CashDesk
            .CurrencyCode = CashOutDocInfo.CurrencyCode
            .CorrSyntAcc = CashOutDocInfo.CorrSyntAcc
            .Base = CashOutDocInfo.Base
            .Aim = CashOutDocInfo.Aim
            .Appendix = CashOutDocInfo.Appendix
            .AnalyticGroup1 = CashOutDocInfo.AnalyticGroup1
            .AnalyticGroup2 = CashOutDocInfo.AnalyticGroup2
            .AmountNCC = CashOutDocInfo.AmountNCC
            .Amount = CashOutDocInfo.Amount
            .PartnerCode = CashOutDocInfo.PartnerCode
            .ReceiverName = CashOutDocInfo.ReceiverName
            .PassportNumber = CashOutDocInfo.PassportNumber
            .IsDraft = CashOutDocInfo.IsDraft
            .IsDeleted = CashOutDocInfo.IsDeleted
            .DocHasSystemEntries = CashOutDocInfo.DocHasSystemEntries
            ' NextNumOut stays empty without a known cash desk, which disables the counter update
            ' below.
            Dim NextNumOut As String = ""
            If Not String.IsNullOrWhiteSpace(.CashDesk) Then
                Dim CashRowGI = Context.BOS.Cache.Cashes().GetCashByCode(.CashDesk)
                If CashRowGI IsNot Nothing Then
                    With CashRowGI
                        NextNumOut = .NextNumOut
                        ' The currency code falls back to the desk's currency only when the caller
                        ' left it blank.
                        If String.IsNullOrWhiteSpace(CashOutDoc.CurrencyCode) Then
                            CashOutDoc.CurrencyCode = .Curr
                        End If
                    End With
                End If
            End If
            Context.BOS.BeginTrans()
            .Import(Context.BOS, Core.Exchange.ImportMode.PreserveState)
            Context.BOS.CommitTrans()
            ' The outgoing counter advances only when the used number matches the desk's
            ' NextNumOut after trimming. It is written through UpdateNextNumberForCashOut after
            ' the commit.
            If Not String.IsNullOrWhiteSpace(NextNumOut) AndAlso .DocumentNumber.Trim() = NextNumOut.Trim() Then
                NextNumOut = NextNumOut.NextDocNum(13)
                Context.BOS.CS().UpdateNextNumberForCashOut(.CashDesk, NextNumOut)
            End If
            Return Guid.Parse(.ISN)
        End With
    End Using
End Function
''' <summary>
''' Maps a stored cash-out order into a CashOutDocInfo. The stored NPassport is returned as
''' PassportNumber.
''' </summary>
Public Function LoadCashOutDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal ISN As Guid) As CashOutDocInfo Implements IAccountantService.LoadCashOutDoc
    Using Context = SessionsManager.GetCallContext(sessionId, seqNumber)
        Dim CashOutDoc = DirectCast(Context.BOS.CS().LoadDocument(BusinessObjects.DocumentType.CashOutDoc, ISN, False), BusinessObjects.CashOut)
        If CashOutDoc IsNot Nothing Then
            Return New CashOutDocInfo() With {
           .DocumentDate = CashOutDoc.DocDate, .DocumentNumber = CashOutDoc.DocNum,
           .CashDesk = CashOutDoc.CashDesk, .CurrencyCode = CashOutDoc.CurrCode, .Aim = CashOutDoc.Aim, .Amount = CashOutDoc.Summ, .AmountNCC = CashOutDoc.SummNCC,
           .AnalyticGroup1 = CashOutDoc.AnalyticGroup1, .AnalyticGroup2 = CashOutDoc.AnalyticGroup2, .Appendix = CashOutDoc.Appendix, .Base = CashOutDoc.Base,
           .CorrSyntAcc = CashOutDoc.CorrSyntAcc, .IsDeleted = CashOutDoc.IsDeleted, .IsDraft = CashOutDoc.IsDraft,
           .PartnerCode = CashOutDoc.PartnerCode, .ReceiverName = CashOutDoc.ReceiverName, .PassportNumber = CashOutDoc.NPassport, .ISN = CashOutDoc.ISN.ToString()
           }
        End If
    End Using
    Return Nothing
End Function
''' <summary>
''' Imports a memorial order. A blank number defaults to the MemOrderNumber parameter, and that
''' parameter advances only when the document used it.
''' </summary>
Public Function CreateMemOrderDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal MemOrderDocInfo As MemOrderDocInfo) As Guid Implements IAccountantService.CreateMemOrderDoc
    Using Context = SessionsManager.GetCallContext(sessionId, seqNumber)
        Dim MemOrderDoc As New QuataVik.Accountant.BusinessObjects.Exchange.MemOrder()
        With MemOrderDoc
            .DocumentNumber = MemOrderDocInfo.DocumentNumber
            If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                .DocumentNumber = Context.BOS.Params().MemOrderNumber
            End If
            .DocumentDate = MemOrderDocInfo.DocumentDate
            .Comment = MemOrderDocInfo.Comment
            .Amount = MemOrderDocInfo.Amount
            .AnalyticGroup1 = MemOrderDocInfo.AnalyticGroup1
            .AnalyticGroup2 = MemOrderDocInfo.AnalyticGroup2
            .IsDeleted = MemOrderDocInfo.IsDeleted
            .IsDraft = MemOrderDocInfo.IsDraft
            ' The manual entries list is assigned only when the caller sent one. A Nothing list
            ' leaves the exchange object's own list in place.
            If MemOrderDocInfo.ManualEntriesList IsNot Nothing Then .ManualEntriesList = MemOrderDocInfo.ManualEntriesList
            Context.BOS.BeginTrans()
            .Import(Context.BOS, Core.Exchange.ImportMode.PreserveState)
            Context.BOS.CommitTrans()

            ' The comparison is trimmed, like the movement document counter, so trailing spaces in
            ' either value do not block the advance.
            If Context.BOS.Params().MemOrderNumber.Trim() = .DocumentNumber.Trim() Then
                Context.BOS.Params().MemOrderNumber = .DocumentNumber.NextDocNum(13)
            End If
            Return Guid.Parse(.ISN)
        End With
    End Using
End Function
''' <summary>
''' Uses the LoadDocument overload that takes no document type. If the ISN belongs to another
''' document kind, DirectCast to MemOrder throws instead of returning Nothing. Manual entries are
''' not copied into the result.
''' </summary>
Public Function LoadMemOrderDoc(ByVal sessionId As Guid, ByVal seqNumber As Integer, ByVal ISN As Guid) As MemOrderDocInfo Implements IAccountantService.LoadMemOrderDoc
    Using Context = SessionsManager.GetCallContext(sessionId, seqNumber)
        Dim MemOrderGE = DirectCast(Context.BOS.CS().LoadDocument(ISN, False), BusinessObjects.MemOrder)
        If MemOrderGE IsNot Nothing Then
            Return New MemOrderDocInfo() With {
           .DocumentDate = MemOrderGE.DocDate, .DocumentNumber = MemOrderGE.DocNum,
           .Comment = MemOrderGE.Comment, .Amount = MemOrderGE.Summ, .AnalyticGroup1 = MemOrderGE.AnalyticGroup1,
           .AnalyticGroup2 = MemOrderGE.AnalyticGroup2, .IsDeleted = MemOrderGE.IsDeleted, .IsDraft = MemOrderGE.IsDraft, .ISN = MemOrderGE.ISN.ToString()
           }
        End If
    End Using
    Return Nothing
End Function

End Class
