' Extends the material income document with shipping, transport, waybill and invoice data. The
' constructor sets shipping defaults, loads the document when given a non-empty ISN, and then
' reloads caches. Most extra fields travel as named body values through FillBody and ParseBody.
' The waybill and invoice numbers, ids, statuses and activation stamp are packed into the
' fixed-width SpecField string, and unpacked from it by character position. ShippingStartDate is
' carried in InvoiceDate and RSWayBillState in ExportedType; InnerStore and Delete keep the
' waybill and invoice id entries held through BOS.CS() in step with the document.
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.GE.Common.GECommon
Imports QuataVik.Core

Public Class MTIncomeGE
    Inherits MTIncome
    Public Property ShippingType As String = ""
    Public Property ShippingAddressStart As String = ""
    Public Property ShippingAddressEnd As String = ""
    Public Property TransportType As String = ""
    Public Property TransportOtherCaption As String = ""
    Public Property DriverID As String = ""
    Public Property DriverPerson As String = ""
    Public Property CarNumber As String = ""
    Public Property ShippingTrailer As String = ""
    Public Property ShippingCostsType As String = ""
    Public Property ShippingCostsSumm As Decimal
    Public Property SubmittPerson As String = ""
    Public Property ReceiverPerson As String = ""
    Public Property WayBillN As String = ""
    Public Property WayBillID As String = ""
    Public Property InvoiceN As String = ""
    Public Property InvoiceID As String = ""
    Public Property CreatedTime As String = ""
    Public Property ActivatedDate As Date?
    Public Property ActivatedTime As String = ""
    Public Property ClosedDate As Date?
    Public Property ClosedTime As String = ""
    ''' <summary>
    ''' Not written to the body; it is persisted through InvoiceDate, and its time part is derived
    ''' from that value when codes are decoded.
    ''' </summary>
    Public Property ShippingStartDate As Date?
    Public Property ShippingStartTime As String = ""
    Public Property ShippingEndDate As Date?
    Public Property ShippingEndTime As String = ""
    Public Property CanceledDate As Date?
    Public Property CanceledTime As String = ""
    ''' <summary>
    ''' Persisted as the numeric text in ExportedType rather than in SpecField or the body.
    ''' </summary>
    Public Property RSWayBillState As RSWayBillStates = 0
    Public Property RSWayBillStatus As RSWayBillStatuses = 0
    Public Property RSInvoiceState As RSInvoiceStates = 0
    Public Property RSInvoiceStatus As RSInvoiceStatuses = 0

    Public Sub New(BOS As BusinessObjectsServer)
        ' Guid.Empty marks a new document, so the chained constructor skips loading.
        Me.New(BOS, Guid.Empty)
    End Sub

    Public Sub New(BOS As BusinessObjectsServer, ISN As Guid)
        MyBase.New(BOS)

        ' Defaults are set before Load, so values read from a stored document replace them.
        ShippingType = CStr(2)
        ShippingCostsType = CStr(1)
        TransportType = CStr(1)
        If Not ISN = Guid.Empty Then
            MyBase.Load(ISN)
        End If
        ' Runs for both new and loaded documents, after any load has finished.
        ReloadCaches()
    End Sub

    ''' <summary>
    ''' Keys here must match the keys read in ParseBody exactly. Some keys differ from property
    ''' names, such as CurrExChngBase under "CourseCount". ShippingType, ShippingStartDate and the
    ''' waybill and invoice fields are not written here; they travel through SpecField and
    ''' InvoiceDate.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteDecimal("CurExChng", CurrExChngRate)
        bodyWriter.WriteDecimal("CourseCount", CurrExChngBase)
        bodyWriter.WriteString("Storage", Storage)
        bodyWriter.WriteString("PartnerAcc", PartnerSyntAcc)
        bodyWriter.WriteString("PrePaymentAcc", PrePaymentSyntAcc)
        bodyWriter.WriteDecimal("Discount", Discount)
        bodyWriter.WriteDecimal("SummVAT", SummVAT)
        bodyWriter.WriteBoolean("IncludeVATInCost", IncludeVATInCost)
        bodyWriter.WriteString("MTIncomeType", MTIncomeType)
        bodyWriter.WriteInteger("MaxRowId", MaxRowId)
        bodyWriter.WriteString("ShippingAddressStart", ShippingAddressStart)
        bodyWriter.WriteString("ShippingAddressEnd", ShippingAddressEnd)
        bodyWriter.WriteString("TransportType", TransportType)
        bodyWriter.WriteString("TransportOtherCaption", TransportOtherCaption)
        bodyWriter.WriteString("DriverID", DriverID)
        bodyWriter.WriteString("DriverPerson", DriverPerson)
        bodyWriter.WriteString("CarNumber", CarNumber)
        bodyWriter.WriteString("ShippingTrailer", ShippingTrailer)
        bodyWriter.WriteString("ShippingCostsType", ShippingCostsType)
        bodyWriter.WriteDecimal("ShippingCostsSumm", ShippingCostsSumm)
        bodyWriter.WriteString("SubmittPerson", SubmittPerson)
        bodyWriter.WriteString("ReceiverPerson", ReceiverPerson)
        bodyWriter.WriteString("CreatedTime", CreatedTime)
        bodyWriter.WriteDate("ActivatedDate", ActivatedDate)
        bodyWriter.WriteString("ActivatedTime", ActivatedTime)
        bodyWriter.WriteDate("ClosedDate", ClosedDate)
        bodyWriter.WriteString("ClosedTime", ClosedTime)
        bodyWriter.WriteDate("ShippingEndDate", ShippingEndDate)
        bodyWriter.WriteString("ShippingEndTime", ShippingEndTime)
        bodyWriter.WriteDate("CanceledDate", CanceledDate)
        bodyWriter.WriteString("CanceledTime", CanceledTime)
    End Sub

    ''' <summary>
    ''' Mirror of FillBody. Renaming a key on only one side would drop that value from every
    ''' document already stored.
    ''' </summary>
    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            CurrExChngRate = .GetDecimal("CurExChng")
            CurrExChngBase = .GetDecimal("CourseCount")
            Storage = .GetString("Storage")
            PartnerSyntAcc = .GetString("PartnerAcc")
            PrePaymentSyntAcc = .GetString("PrePaymentAcc")
            Discount = .GetDecimal("Discount")
            SummVAT = .GetDecimal("SummVAT")
            IncludeVATInCost = .GetBoolean("IncludeVATInCost")
            MTIncomeType = .GetString("MTIncomeType")
            MaxRowId = .GetInteger("MaxRowId")
            ShippingAddressStart = .GetString("ShippingAddressStart")
            ShippingAddressEnd = .GetString("ShippingAddressEnd")
            TransportType = .GetString("TransportType")
            TransportOtherCaption = .GetString("TransportOtherCaption")
            DriverID = .GetString("DriverID")
            DriverPerson = .GetString("DriverPerson")
            CarNumber = .GetString("CarNumber")
            ShippingTrailer = .GetString("ShippingTrailer")
            ShippingCostsType = .GetString("ShippingCostsType")
            ShippingCostsSumm = .GetDecimal("ShippingCostsSumm")
            SubmittPerson = .GetString("SubmittPerson")
            ReceiverPerson = .GetString("ReceiverPerson")
            CreatedTime = .GetString("CreatedTime")
            ActivatedDate = .GetDate("ActivatedDate")
            ActivatedTime = .GetString("ActivatedTime")
            ClosedDate = .GetDate("ClosedDate")
            ClosedTime = .GetString("ClosedTime")
            ShippingEndDate = .GetDate("ShippingEndDate")
            ShippingEndTime = .GetString("ShippingEndTime")
            CanceledDate = .GetDate("CanceledDate")
            CanceledTime = .GetString("CanceledTime")
        End With
    End Sub

    Protected Overrides Sub GettingCodesFromIdentifiers()
        MyBase.GettingCodesFromIdentifiers()
        ' SpecField layout (1-based): 1 waybill status, 2 shipping type, 3 invoice state, 4
        ' invoice status, 5-17 WayBillN, 18-27 WayBillID, 28-40 InvoiceN, 41-50 InvoiceID, 51-58
        ' activated date, 59-63 ActivatedTime, 64-68 CreatedTime. Mid returns an empty string past
        ' the end, so a short SpecField yields blank fields.
        RSWayBillStatus = SetRSWayBillStatus(Left(SpecField, 1))
        ShippingType = Mid(SpecField, 2, 1)
        ' Val returns 0 for a blank or non-digit character, so an empty position decodes to state
        ' 0. Only one character is read, so only single-digit values round-trip.
        RSInvoiceState = CType(CInt(Val(Mid(SpecField, 3, 1))), RSInvoiceStates)
        RSInvoiceStatus = CType(CInt(Val(Mid(SpecField, 4, 1))), RSInvoiceStatuses)
        ' TrimEnd strips the padding that LeftAlign added when the string was packed.
        WayBillN = Mid(SpecField, 5, 13).TrimEnd()
        WayBillID = Mid(SpecField, 18, 10).TrimEnd()
        InvoiceN = Mid(SpecField, 28, 13).TrimEnd()
        InvoiceID = Mid(SpecField, 41, 10).TrimEnd()
        Dim s As String = Mid(SpecField, 51, 8)
        ' A blank date block leaves ActivatedDate at its current value instead of clearing it. A
        ' non-blank block must be parseable by CDate.
        If (Not String.IsNullOrWhiteSpace(s)) Then
            ActivatedDate = CDate(s)
        End If
        s = Mid(SpecField, 59, 5)
        If (Not String.IsNullOrWhiteSpace(s)) Then
            ActivatedTime = s
        End If
        s = Mid(SpecField, 64, 5)
        If (Not String.IsNullOrWhiteSpace(s)) Then
            CreatedTime = s
        End If
        ' The last five characters of "dd/MM/yyyy HH:mm" are the time. For example, an InvoiceDate
        ' at 14:05 gives ShippingStartTime "14:05". With no InvoiceDate, ShippingStartTime keeps
        ' its previous value.
        ShippingStartDate = InvoiceDate
        If (ShippingStartDate.HasValue) Then
            ShippingStartTime = Right(Format(ShippingStartDate.Value, "dd/MM/yyyy HH:mm"), 5)
        End If
        RSWayBillState = SetRSWayBillState(ExportedType)
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        MyBase.GettingIdentifiersFromCodes()
        ' Each piece is padded to the width that GettingCodesFromIdentifiers reads it back with.
        ' Changing a width or the order shifts every later offset, and existing records would then
        ' decode wrongly.
        SpecField =
            CStr(CInt(RSWayBillStatus)).LeftAlign(1) &
            ShippingType.LeftAlign(1) &
            CStr(CInt(RSInvoiceState)).LeftAlign(1) &
            CStr(CInt(RSInvoiceStatus)).LeftAlign(1) &
            WayBillN.LeftAlign(13) &
            WayBillID.LeftAlign(10) &
            InvoiceN.LeftAlign(13) &
            InvoiceID.LeftAlign(10)
        ' An absent date still takes eight blank characters, so the two time fields stay at
        ' positions 59 and 64.
        If (ActivatedDate.HasValue) Then
            SpecField &= ActivatedDate.FormatDDMMYY().LeftAlign(8)
        Else
            SpecField &= "".LeftAlign(8)
        End If
        SpecField &= ActivatedTime.LeftAlign(5) & CreatedTime.LeftAlign(5)
        ' These are the reverse of the decoding step. InvoiceDate holds the shipping start, and
        ' ExportedType holds the waybill state as numeric text.
        InvoiceDate = ShippingStartDate
        ExportedType = CStr(CInt(RSWayBillState))
    End Sub

    ''' <summary>
    ''' If either id is non-blank, both ids are stored against this document. If both are blank, any
    ''' earlier entry is removed, but only for a document already in the database, since a new one
    ''' cannot have an entry.
    ''' </summary>
    Protected Overrides Sub InnerStore(sr As StoreRequest)
        If (Not String.IsNullOrWhiteSpace(WayBillID) OrElse Not String.IsNullOrWhiteSpace(InvoiceID)) Then
            BOS.CS().StoreWayBillInvoiceIds(WayBillID, InvoiceID, Me)
        Else
            If (StoredInDb) Then
                BOS.CS().DeleteFromWayBillInvoiceIds(Me.ISN)
            End If
        End If
    End Sub

    Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
        ' The id entry is removed before the base delete runs. When both ids are blank there is
        ' nothing registered to remove.
        If (Not String.IsNullOrWhiteSpace(WayBillID) OrElse Not String.IsNullOrWhiteSpace(InvoiceID)) Then
            BOS.CS().DeleteFromWayBillInvoiceIds(Me.ISN)
        End If
        MyBase.Delete(IsFullDelete)
    End Sub

    Friend Overrides Function Clone() As Document
        ' Built with Guid.Empty, so the copy gets constructor defaults and fresh caches without
        ' loading anything.
        Dim DocCopy As New MTIncomeGE(BOS)
        ' CopyDoc copies the base document data. Only shipping, transport and person fields are
        ' assigned here; waybill and invoice numbers, ids, statuses and the date and time fields
        ' are not assigned.
        CopyDoc(DocCopy)
        DocCopy.ShippingType = ShippingType
        DocCopy.ShippingAddressStart = ShippingAddressStart
        DocCopy.ShippingAddressEnd = ShippingAddressEnd
        DocCopy.TransportType = TransportType
        DocCopy.TransportOtherCaption = TransportOtherCaption
        DocCopy.DriverID = DriverID
        DocCopy.DriverPerson = DriverPerson
        DocCopy.CarNumber = CarNumber
        DocCopy.ShippingTrailer = ShippingTrailer
        DocCopy.ShippingCostsType = ShippingCostsType
        DocCopy.ShippingCostsSumm = ShippingCostsSumm
        DocCopy.SubmittPerson = SubmittPerson
        DocCopy.ReceiverPerson = ReceiverPerson
        Return DocCopy
    End Function

    ''' <summary>
    ''' The first array element is the exchange form of this document. It is followed by one
    ''' exported expense document for each overhead expense that is based on it.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim MTIncomeXDoc As New Exchange.MTIncomeGE
        With MTIncomeXDoc
            .DocumentNumber = DocNum
            .PartnerName = PartnerName
            .DocumentDate = DocDate
            .Comment = Comment
            .CurrencyCode = CurrCode
            .CurrencyExchangeRate = CurrExChngRate
            .CurrencyExchangeBase = CurrExChngBase
            .Storage = Storage
            .PartnerCode = PartnerCode
            .PartnerAccount = PartnerSyntAcc
            .PrePaymentAccount = PrePaymentSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .AmountVAT = SummVAT
            .IncomeType = MTIncomeType
            .VATType = VATType
            .IncludeVATInCost = IncludeVATInCost
            .DiscountPercent = Discount
            .ShippingType = ShippingType
            .ShippingAddressStart = ShippingAddressStart
            .ShippingAddressEnd = ShippingAddressEnd
            .TransportType = TransportType
            .DriverID = DriverID
            .DriverPerson = DriverPerson
            .CarNumber = CarNumber
            .ShippingTrailer = ShippingTrailer
            .ShippingCostsType = ShippingCostsType
            .ShippingCostsSumm = ShippingCostsSumm
            .ShippingStartDate = ShippingStartDate
            .SubmittPerson = SubmittPerson
            .ReceiverPerson = ReceiverPerson
            .WayBillN = WayBillN
            .WayBillID = WayBillID
            .InvoiceN = InvoiceN
            .InvoiceID = InvoiceID
            ' Status enums are exported as their numeric text, matching how they are packed into
            ' SpecField.
            .RSWayBillState = CStr(CInt(RSWayBillState))
            .RSWayBillStatus = CStr(CInt(RSWayBillStatus))
            .RSInvoiceState = CStr(CInt(RSInvoiceState))
            .RSInvoiceStatus = CStr(CInt(RSInvoiceStatus))
            .Specification = New List(Of Exchange.MTIncomeSpecificationRow)
            ' Each specification row maps field by field to an exchange row, keeping the row's
            ' RowID.
            For Each Row As MTIncomeSpecificationRow In MTList
                .Specification.Add(New Exchange.MTIncomeSpecificationRow() With {
                    .Code = Row.MTCode,
                    .Quantity = Row.Quantity,
                    .InitialPrice = Row.InitialCost,
                    .Discount = Row.Discount,
                    .Price = Row.Cost,
                    .VAT = Row.VAT,
                    .Amount = Row.Summa,
                    .Account = Row.SyntAcc,
                    .RowID = Row.RowID
                })
            Next
            .ISN = ISN.ToString()
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' True only when EntryState equals 2 or 3.
            .DocHasSystemEntries = CShort(EntryState).Inlist(2S, 3S)
            .ManualEntriesList = GetManualEntriesList()
            ' The extension is attached only when one exists.
            If (HasExtension) Then
                .Extension = Extension.ToExchange("http://www.vendor.example/Accountant/6.0")
            End If
        End With
        Dim DocArr(0) As Core.Exchange.ExchangeBase
        DocArr(0) = MTIncomeXDoc

        Dim DocCount As Integer = 0
        Dim BasedOvExp As List(Of Guid) = GetBasedOvExpenseISNList()
        If (BasedOvExp.Count <> 0) Then
            ' ReDim Preserve sets the upper bound to the expense count, so the array gets Count+1
            ' slots. For example, two expenses give indices 0 to 2, with this document at 0 and
            ' the expenses at 1 and 2.
            ReDim Preserve DocArr(BasedOvExp.Count())
            For Each OvExpID As Guid In BasedOvExp
                DocCount = DocCount + 1
                ' The constructor receives each overhead expense's ISN, and the result is then
                ' passed to FormExpenseDocForExport.
                Dim Overhead As New MTOverheadExp(BOS, OvExpID)
                DocArr(DocCount) = FormExpenseDocForExport(Overhead)
            Next OvExpID
        End If
        Return DocArr
    End Function

End Class
