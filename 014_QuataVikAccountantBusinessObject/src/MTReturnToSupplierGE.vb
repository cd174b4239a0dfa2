' Keeps a document that takes materials out of storages against a partner, and posts ledger
' entries to the partner, transit and VAT accounts. The constructor sets defaults and may call
' Load, which rebuilds the specification rows and the per-row party selections. Store validates,
' rebuilds entries, performs the material expense or saves a draft party list, and rewrites the
' specification rows before handing off to the base Store. Waybill and invoice data are packed
' into SpecField by GettingIdentifiersFromCodes and unpacked by GettingCodesFromIdentifiers, so
' the two methods must keep the same character offsets. StateNewOrDraftOrDeleted is fixed in the
' constructor and decides whether Store re-resolves and rewrites the specification rows.
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Core

''' <summary>
''' Header values are kept as properties. Most of them are persisted through FillBody/ParseBody, and
''' the rest are packed into base fields (PartnerID, SpecField, InvoiceDate, ExportedType). The
''' specification rows live in MTList and are saved by stored procedures.
''' </summary>
Public Class MTReturnToSupplierGE
    Inherits Document

    ''' <summary>
    ''' Parties chosen per specification row, matched to rows by RowID. Load restores this list from
    ''' the posted or the draft store. Store either saves it to the draft list or hands it to
    ''' MTEngine for the expense. GenerateSystemEntries makes one credit entry per item with a
    ''' non-zero ExpSumma. It is a plain field that FillBody never writes.
    ''' </summary>
    Public MTExpDocSelectedPartiesList As List(Of MTEngine.PartyRow)

#Region " Properties "

    ''' <summary>
    ''' Written to the body under "MaxRowId" and copied by Clone. No code in this class assigns it
    ''' any other way.
    ''' </summary>
    Public Property MaxRowID As Integer

    ''' <summary>
    ''' VAT amount in the document currency. When VATIncludedInCost is False, GenerateSystemEntries
    ''' subtracts it from Summ for VATType "1" or "2", and it posts a separate VAT entry whenever it
    ''' is non-zero. For VATType "1", a non-draft Store rejects a negative value.
    ''' </summary>
    Public Property SummVAT As Decimal = 0

    ''' <summary>
    ''' Not written to the body. It is kept through PartnerID: GettingIdentifiersFromCodes converts
    ''' it to PartnerID, and GettingCodesFromIdentifiers converts it back.
    ''' </summary>
    Public Property PartnerCode As String = ""

    ''' <summary>
    ''' Debit account of both the main entry and the VAT entry. When it is non-blank, Store requires
    ''' it to exist, to be a leaf, to list CurrCode among its currencies, and to have a PartnerCode
    ''' if the account is partner-tracked.
    ''' </summary>
    Public Property PartnerSyntAcc As String = ""

    ''' <summary>
    ''' Credit account of the main entry and debit account of every party entry. Its Ident/Analytic
    ''' flags decide which partner and analytic codes go on both sides.
    ''' </summary>
    Public Property TransitSyntAcc As String = ""

    ''' <summary>
    ''' Converts currency amounts to national ones as amount * rate / base, rounded to 2 places. For
    ''' example, 1000 * 400 / 1 = 400000.00. Stored under the key "CurExChng".
    ''' </summary>
    Public Property CurrExChngRate As Decimal

    ''' <summary>
    ''' Divisor of the conversion, stored under "CourseCount". The constructor sets it to 1, and a
    ''' zero here would make the division in GenerateSystemEntries fail.
    ''' </summary>
    Public Property CurrExChngBase As Decimal

    ''' <summary>
    ''' The buyer requisites below are persisted under shortened body keys (for example
    ''' "BuyAddress", "BuyAcc"). FillBody and ParseBody must keep those keys in step.
    ''' </summary>
    Public Property BuyerName As String = ""

    Public Property BuyerLegalAddress As String = ""

    Public Property BuyerBusinessAddress As String = ""

    Public Property BuyerSettlAcc As String = ""

    Public Property BuyerTaxCode As String = ""

    Public Property BuyerMngPost As String = ""

    Public Property BuyerMngName As String = ""

    Public Property BuyerChiefAccPost As String = ""

    Public Property BuyerChiefAccName As String = ""

    ''' <summary>
    ''' Supplier requisites use the "Sup..." body keys and are copied by Clone and PrepareToExport.
    ''' </summary>
    Public Property SupplierName As String = ""

    Public Property SupplierLegalAddress As String = ""

    Public Property SupplierBusinessAddress As String = ""

    Public Property SupplierSettlAcc As String = ""

    Public Property SupplierTaxCode As String = ""

    Public Property SupplierMngPost As String = ""

    Public Property SupplierMngName As String = ""

    Public Property SupplierChiefAccPost As String = ""

    Public Property SupplierChiefAccName As String = ""

    ''' <summary>
    ''' Not in the body. Only its first character is kept, as character 2 of SpecField.
    ''' </summary>
    Public Property ShippingType As String = ""

    ''' <summary> Delivery address </summary>
    Public Property ShippingAddressStart As String = ""

    Public Property ShippingAddressEnd As String = ""

    ''' <summary> Transport type </summary>
    Public Property TransportType As String = ""

    Public Property TransportOtherCaption As String = ""

    Public Property DriverID As String = ""

    Public Property DriverPerson As String = ""

    Public Property CarNumber As String = ""

    Public Property ShippingTrailer As String = ""

    Public Property ShippingCostsType As String = ""

    ''' <summary>
    ''' Persisted as a decimal under "ShippingCostsSumm". It takes no part in the generated entries.
    ''' </summary>
    Public Property ShippingCostsSumm As Decimal

    Public Property SubmittPerson As String = ""

    Public Property ReceiverPerson As String = ""

    ''' <summary>
    ''' Packed into SpecField at characters 5–17 and read back with trailing spaces trimmed.
    ''' </summary>
    Public Property WayBillN As String = ""

    ''' <summary>
    ''' Packed at SpecField characters 18–27. When this or InvoiceID is non-blank, Store registers
    ''' the pair through StoreWayBillInvoiceIds, and Delete removes that registration.
    ''' </summary>
    Public Property WayBillID As String = ""

    ''' <summary>
    ''' Packed at SpecField characters 28–40.
    ''' </summary>
    Public Property InvoiceN As String = ""

    ''' <summary>
    ''' Packed at SpecField characters 41–50.
    ''' </summary>
    Public Property InvoiceID As String = ""

    ''' <summary>
    ''' Held both in the body and in SpecField characters 64–68. On load, the SpecField value
    ''' replaces the body value only when the slot is non-blank.
    ''' </summary>
    Public Property CreatedTime As String = ""

    ''' <summary>
    ''' Held in the body and in SpecField characters 51–58. When the slot is non-blank it is parsed
    ''' with CDate, which follows the current culture's date settings.
    ''' </summary>
    Public Property ActivatedDate As Date?

    ''' <summary>
    ''' Held in the body and in SpecField characters 59–63.
    ''' </summary>
    Public Property ActivatedTime As String = ""

    Public Property ClosedDate As Date?

    Public Property ClosedTime As String = ""

    ''' <summary>
    ''' Not in the body. It is mapped to and from the base InvoiceDate, and ShippingStartTime is
    ''' derived from it on load.
    ''' </summary>
    Public Property ShippingStartDate As Date?

    ''' <summary>
    ''' Never persisted. It is recomputed from ShippingStartDate as the "HH:mm" tail.
    ''' </summary>
    Public Property ShippingStartTime As String = ""

    Public Property ShippingEndDate As Date?

    Public Property ShippingEndTime As String = ""

    Public Property CanceledDate As Date?

    Public Property CanceledTime As String = ""

    ''' <summary>
    ''' Persisted as its numeric text in ExportedType and turned back into a value by
    ''' GECommon.SetRSWayBillState.
    ''' </summary>
    Public Property RSWayBillState As QuataVik.Core.GE.Common.RSWayBillStates

    ''' <summary>
    ''' Persisted as the first character of SpecField, so only a one-character numeric text fits.
    ''' </summary>
    Public Property RSWayBillStatus As QuataVik.Core.GE.Common.RSWayBillStatuses

    ''' <summary>
    ''' Character 3 of SpecField, read back through Val. A blank or non-numeric character becomes 0.
    ''' </summary>
    Public Property RSInvoiceState As QuataVik.Core.GE.Common.RSInvoiceStates

    ''' <summary>
    ''' Character 4 of SpecField, read back the same way as RSInvoiceState.
    ''' </summary>
    Public Property RSInvoiceStatus As QuataVik.Core.GE.Common.RSInvoiceStatuses

    ''' <summary>
    ''' When True, GenerateSystemEntries neither subtracts SummVAT from the main entry nor posts the
    ''' VAT entry.
    ''' </summary>
    Public Property VATIncludedInCost As Boolean

    ''' <summary> Specification list </summary>
    Public Property MTList As List(Of MTRetToSupSpecificationRow)

#End Region

    ''' <summary>
    ''' Creates an unsaved document. Passing Guid.Empty skips Load.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer)
        MyClass.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' Order matters here. Defaults are set before Load so that stored values overwrite them.
    ''' StateNewOrDraftOrDeleted can only be computed after Load, because it depends on StoredInDb
    ''' and the draft flags that Load sets.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer, ByVal mISN As Guid)

        MyBase.New(BOS, True)

        VATType = "2"
        CurrExChngRate = 1
        CurrExChngBase = 1
        ' Both lists must exist before Load, because Load adds to MTList and only fills it when it
        ' is empty.
        MTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        MTList = New List(Of MTRetToSupSpecificationRow)
        RSWayBillState = 0
        RSWayBillStatus = 0
        RSInvoiceState = 0
        RSInvoiceStatus = 0

        'documents types
        ShippingType = CStr(2)
        ' These string defaults apply only to new documents. Loaded ones get them from the body or
        ' from SpecField.
        ShippingCostsType = CStr(1)
        TransportType = CStr(1)

        ' Any non-empty key loads the stored document into this instance.
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
        ' True for unsaved, draft or deleted documents. Store uses it to decide whether to
        ' re-resolve material IDs and rewrite the specification rows, and rows use it through
        ' CheckDBCacheRelevance during validation.
        StateNewOrDraftOrDeleted = (Not StoredInDb OrElse IsDraftOrDeleted)

        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        ' Posted documents skip per-row cache relevance checks. The storage and material caches
        ' are refreshed once here instead.
        If Not CheckDBCacheRelevance Then
            BOS.Cache.Storages().ReloadIfNecessary()
            BOS.Cache.Materials().ReloadIfNecessary()
        End If

    End Sub

    ''' <summary>
    ''' Writes the header under fixed keys that ParseBody reads back. PartnerCode, ShippingType, the
    ''' waybill/invoice numbers and IDs, and ShippingStartDate are not written here, because they
    ''' travel through PartnerID, SpecField and InvoiceDate.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)

        ' Base fields are written first so the document's own keys follow them.
        MyBase.CommonFillBody(bodyWriter)

        bodyWriter.WriteDecimal("CurExChng", CurrExChngRate)
        bodyWriter.WriteDecimal("CourseCount", CurrExChngBase)
        bodyWriter.WriteBoolean("VATIncludedInCost", VATIncludedInCost)
        bodyWriter.WriteString("PartnerAcc", PartnerSyntAcc)
        bodyWriter.WriteString("TransitAcc", TransitSyntAcc)
        bodyWriter.WriteDecimal("SummVAT", SummVAT)
        bodyWriter.WriteInteger("MaxRowId", MaxRowID)
        bodyWriter.WriteString("BuyerName", BuyerName)
        bodyWriter.WriteString("BuyAddress", BuyerLegalAddress)
        bodyWriter.WriteString("BuyBusAddress", BuyerBusinessAddress)
        bodyWriter.WriteString("BuyAcc", BuyerSettlAcc)
        bodyWriter.WriteString("BuyTaxCode", BuyerTaxCode)
        bodyWriter.WriteString("BuyMngPost", BuyerMngPost)
        bodyWriter.WriteString("BuyMngName", BuyerMngName)
        bodyWriter.WriteString("BuyChAccPost", BuyerChiefAccPost)
        bodyWriter.WriteString("BuyChAccName", BuyerChiefAccName)
        bodyWriter.WriteString("SupName", SupplierName)
        bodyWriter.WriteString("SupAddress", SupplierLegalAddress)
        bodyWriter.WriteString("SupBusAddress", SupplierBusinessAddress)
        bodyWriter.WriteString("SupAcc", SupplierSettlAcc)
        bodyWriter.WriteString("SupTaxCode", SupplierTaxCode)
        bodyWriter.WriteString("SupMngPost", SupplierMngPost)
        bodyWriter.WriteString("SupMngName", SupplierMngName)
        bodyWriter.WriteString("SupChAccPost", SupplierChiefAccPost)
        bodyWriter.WriteString("SupChAccName", SupplierChiefAccName)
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
    ''' Mirror of FillBody. Each key must match the one written there, and values carried in
    ''' SpecField are restored later by GettingCodesFromIdentifiers.
    ''' </summary>
    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)

        MyBase.CommonParseBody(bodyReader)

        With bodyReader
            CurrExChngRate = .GetDecimal("CurExChng")
            CurrExChngBase = .GetDecimal("CourseCount")
            VATIncludedInCost = .GetBoolean("VATIncludedInCost")
            PartnerSyntAcc = .GetString("PartnerAcc")
            SummVAT = .GetDecimal("SummVAT")
            TransitSyntAcc = .GetString("TransitAcc")
            MaxRowID = .GetInteger("MaxRowId")
            BuyerName = .GetString("BuyerName")
            BuyerLegalAddress = .GetString("BuyAddress")
            BuyerBusinessAddress = .GetString("BuyBusAddress")
            BuyerSettlAcc = .GetString("BuyAcc")
            BuyerTaxCode = .GetString("BuyTaxCode")
            BuyerMngPost = .GetString("BuyMngPost")
            BuyerMngName = .GetString("BuyMngName")
            BuyerChiefAccPost = .GetString("BuyChAccPost")
            BuyerChiefAccName = .GetString("BuyChAccName")
            SupplierName = .GetString("SupName")
            SupplierLegalAddress = .GetString("SupAddress")
            SupplierBusinessAddress = .GetString("SupBusAddress")
            SupplierSettlAcc = .GetString("SupAcc")
            SupplierTaxCode = .GetString("SupTaxCode")
            SupplierMngPost = .GetString("SupMngPost")
            SupplierMngName = .GetString("SupMngName")
            SupplierChiefAccPost = .GetString("SupChAccPost")
            SupplierChiefAccName = .GetString("SupChAccName")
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

    ''' <summary>
    ''' Builds an unsaved copy with the header, VAT, currency, shipping fields and fresh
    ''' specification rows. Waybill/invoice numbers and IDs, the RS states, the
    ''' activation/closing/shipping dates and the selected parties are left at constructor defaults.
    ''' </summary>
    Friend Overrides Function Clone() As Document

        ' The single-argument constructor gives a blank document with no key, so the copy is
        ' stored as a new one.
        Dim retval = New MTReturnToSupplierGE(BOS)
        With retval
            .DocDate = DocDate
            .BaseISN = BaseISN
            .PartnerCode = PartnerCode
            .PartnerSyntAcc = PartnerSyntAcc
            .TransitSyntAcc = TransitSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            .CurrCode = CurrCode
            .CurrExChngRate = CurrExChngRate
            .CurrExChngBase = CurrExChngBase
            .VATType = VATType
            .VATIncludedInCost = VATIncludedInCost
            .Summ = Summ
            .SummVAT = SummVAT
            ' Each row is recreated with the copy as its owner before its values are cloned. This
            ' lets the row's validators reach the copy's BOS and cache flags.
            For Each item As MTRetToSupSpecificationRow In Me.MTList
                Dim specItem As New MTRetToSupSpecificationRow(retval)
                item.Clone(specItem)
                retval.MTList.Add(specItem)
            Next
            .MaxRowID = MaxRowID
            .BuyerName = BuyerName
            .BuyerLegalAddress = BuyerLegalAddress
            .BuyerBusinessAddress = BuyerBusinessAddress
            .BuyerSettlAcc = BuyerSettlAcc
            .BuyerTaxCode = BuyerTaxCode
            .BuyerMngPost = BuyerMngPost
            .BuyerMngName = BuyerMngName
            .BuyerChiefAccPost = BuyerChiefAccPost
            .BuyerChiefAccName = BuyerChiefAccName
            .SupplierName = SupplierName
            .SupplierLegalAddress = SupplierLegalAddress
            .SupplierBusinessAddress = SupplierBusinessAddress
            .SupplierSettlAcc = SupplierSettlAcc
            .SupplierTaxCode = SupplierTaxCode
            .SupplierMngPost = SupplierMngPost
            .SupplierMngName = SupplierMngName
            .SupplierChiefAccPost = SupplierChiefAccPost
            .SupplierChiefAccName = SupplierChiefAccName
            .ShippingType = ShippingType
            .ShippingAddressStart = ShippingAddressStart
            .ShippingAddressEnd = ShippingAddressEnd
            .TransportType = TransportType
            .TransportOtherCaption = TransportOtherCaption
            .DriverID = DriverID
            .DriverPerson = DriverPerson
            .CarNumber = CarNumber
            .ShippingTrailer = ShippingTrailer
            .ShippingCostsType = ShippingCostsType
            .ShippingCostsSumm = ShippingCostsSumm
            .SubmittPerson = SubmittPerson
            .ReceiverPerson = ReceiverPerson
            ' Entries are copied only when the CopyDocumentEntries parameter is set and the source
            ' entries were edited by hand. Otherwise the copy carries no entries from the source.
            If BOS.Params().CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited Then
                If GetStoredEntriesList.Count > 0 Then
                    For Each en In GetStoredEntriesList
                        .AddNewEntry(en.Clone(retval))
                    Next
                End If
            End If
        End With

        Return retval

    End Function

    ''' <summary>
    ''' Unpacks SpecField with 1-based Mid in this layout: 1 status, 1 shipping type, 1 invoice
    ''' state, 1 invoice status, 13 waybill number, 10 waybill ID, 13 invoice number, 10 invoice ID,
    ''' 8 activation date, 5 activation time, 5 creation time. That is 68 characters in all, and the
    ''' layout must match GettingIdentifiersFromCodes.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()

        'Ստեղծում Է կամ Փոփոխում PartnerCode-ը PartnerID-ի հիման վրա
        PartnerCode = GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)

        ' Only the first character is read and passed to SetRSWayBillStatus.
        RSWayBillStatus = QuataVik.Core.GE.Common.GECommon.SetRSWayBillStatus(Left(SpecField, 1))
        ShippingType = Mid(SpecField, 2, 1)
        ' Val of a blank character returns 0, so an empty slot gives the zero state.
        RSInvoiceState = CType(CInt(Val(Mid(SpecField, 3, 1))), QuataVik.Core.GE.Common.RSInvoiceStates)
        RSInvoiceStatus = CType(CInt(Val(Mid(SpecField, 4, 1))), QuataVik.Core.GE.Common.RSInvoiceStatuses)
        'Շեղանակային դ/դ համարը
        WayBillN = Mid(SpecField, 5, 13).TrimEnd()
        'Շեղանակային դ/դ անիկատորը
        WayBillID = Mid(SpecField, 18, 10).TrimEnd()
        'Հաշ/ֆակտուրա N-ն
        InvoiceN = Mid(SpecField, 28, 13).TrimEnd()
        'Հաշ/ֆակտուրա անիկատորը
        InvoiceID = Mid(SpecField, 41, 10).TrimEnd()
        'Հաշ/ֆակտուրա ակտիվացման  ամսաթիվը
        Dim actDate As String = Mid(SpecField, 51, 8)
        ' A blank slot leaves the existing value in place, which is the ParseBody value or
        ' Nothing, instead of failing in CDate.
        If Not String.IsNullOrWhiteSpace(actDate) Then
            ActivatedDate = CDate(actDate)
        End If
        'Հաշ/ֆակտուրա ակտիվացման ժամը
        Dim actTime As String = Mid(SpecField, 59, 5)
        ' A blank slot keeps the ActivatedTime read from the body.
        If Not String.IsNullOrWhiteSpace(actTime) Then
            ActivatedTime = actTime
        End If
        'Object creation time
        Dim createTime As String = Mid(SpecField, 64, 5)
        ' A blank slot keeps the CreatedTime read from the body.
        If Not String.IsNullOrWhiteSpace(createTime) Then
            CreatedTime = createTime
        End If

        'Առաքման ամսաթիվը
        ShippingStartDate = InvoiceDate
        If ShippingStartDate.HasValue Then
            ' The date is formatted as "dd/MM/yyyy HH:mm" and the last five characters are kept. A
            ' value of 14:30 on any day gives "14:30".
            ShippingStartTime = Right(Format(ShippingStartDate.Value, "dd/MM/yyyy HH:mm"), 5)
        End If

        ' ExportedType holds the waybill state, which is converted back to the enum here.
        RSWayBillState = QuataVik.Core.GE.Common.GECommon.SetRSWayBillState(ExportedType)

    End Sub

    ''' <summary>
    ''' Runs before saving. It resolves PartnerID and packs the waybill/invoice fields into
    ''' SpecField using the offsets GettingCodesFromIdentifiers reads. It also copies the shipping
    ''' start date and waybill state into base fields and recomputes Summ from the rows.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()

        'Ստեղծում կամ փոփոխում Է PartnerID-ը PartnerCode-ի հիման վրա
        PartnerID = GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)

        ' Each enum is written as its numeric text in a one-character slot. The text fields are
        ' left-aligned to fixed widths so every later field keeps its offset.
        SpecField = CStr(RSWayBillStatus).LeftAlign(1) & ShippingType.LeftAlign(1) & CStr(RSInvoiceState).LeftAlign(1) & CStr(RSInvoiceStatus).LeftAlign(1) & WayBillN.LeftAlign(13) & WayBillID.LeftAlign(10) & InvoiceN.LeftAlign(13) & InvoiceID.LeftAlign(10)
        ' With no date, eight blanks are written so the time fields still start at characters 59
        ' and 64.
        If ActivatedDate.HasValue Then
            SpecField &= ActivatedDate.FormatDDMMYY.LeftAlign(8)
        Else
            SpecField &= "".LeftAlign(8)
        End If
        SpecField &= ActivatedTime.LeftAlign(5) & CreatedTime.LeftAlign(5)

        ' InvoiceDate is the stored form of ShippingStartDate and is read back on load.
        InvoiceDate = ShippingStartDate
        ExportedType = CStr(RSWayBillState)
        ' Summ is always replaced by the row total, so any earlier header sum is lost on save.
        Summ = CalcMTListSumm()

    End Sub

    ''' <summary>
    ''' Adds up Summa over MTList and returns 0 for an empty list. For example, rows of 100.50 and
    ''' 20 give 120.50. The function name serves as the accumulator.
    ''' </summary>
    Private Function CalcMTListSumm() As Decimal

        CalcMTListSumm = 0
        For Each specRow In MTList
            CalcMTListSumm += specRow.Summa
        Next

    End Function

    ''' <summary>
    ''' Loads the base document, then the party selections: from the posted store when the document
    ''' is neither draft nor deleted, or from the draft list when it is a draft. Deleted documents
    ''' keep the empty list from the constructor. Specification rows are read only when MTList is
    ''' still empty, so rows are not duplicated.
    ''' </summary>
    Public Overrides Sub Load(mISN As Guid)

        MyBase.Load(mISN)

        If Not (IsDraftOrDeleted) Then
            MTExpDocSelectedPartiesList = BOS.CS().RestoreMTExpDocSpecList(mISN)
        ElseIf Not IsDeleted Then
            MTExpDocSelectedPartiesList = BOS.CS().RestoreMTExpDraftList(mISN)
        End If

        If MTList.Count = 0 Then
            ' The stored procedure returns one row per specification line. Column ordinals are
            ' looked up once before the loop.
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_LoadMTRetToSupList"
                With cmd.Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                End With
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    With dr
                        Dim New_MTSor As MTRetToSupSpecificationRow
                        Dim storageIdx As Integer = .GetOrdinal("fSTORAGE")
                        Dim MTIDidx As Integer = .GetOrdinal("MTID")
                        Dim nameIdx As Integer = .GetOrdinal("fMTNAME")
                        Dim fullNameIdx As Integer = .GetOrdinal("fFULLCAPTION")
                        Dim unitBrief As Integer = .GetOrdinal("fUNITBRIEF")
                        Dim qtyIdx As Integer = .GetOrdinal("fQUANTITY")
                        Dim priceIdx As Integer = .GetOrdinal("fPRICE")
                        Dim sumIdx As Integer = .GetOrdinal("fSUMMA")
                        Dim expMetIdx As Integer = .GetOrdinal("fEXPMETHOD")
                        Dim VATIdx As Integer = .GetOrdinal("fVAT")
                        ' Drafts take the expense method from a different column than posted
                        ' documents. Both ordinals are required to exist in the result set.
                        Dim expMetIdx_Drafts As Integer = .GetOrdinal("MTEXPMETHOD")
                        Dim rowIDIdx As Integer = .GetOrdinal("fROWID")
                        Dim rowNumIdx As Integer = .GetOrdinal("fROWNUM")
                        Dim codeIdx As Integer = .GetOrdinal("fMTCODE")
                        Dim partyMethodIdx As Integer = .GetOrdinal("fPARTYMETHOD")
                        Dim unitFractionIdx As Integer = .GetOrdinal("fUNITFRACTION")
                        While .Read()
                            New_MTSor = New MTRetToSupSpecificationRow(Me)
                            ' The typed getters need the matching SQL types (smallint for fROWNUM,
                            ' int for MTID and fROWID) and fail on DBNull.
                            New_MTSor.RowNum = .GetInt16(rowNumIdx)
                            New_MTSor.Storage = .GetString(storageIdx)
                            New_MTSor.MTID = .GetInt32(MTIDidx)
                            New_MTSor.MTName = .GetString(nameIdx)
                            New_MTSor.FullName = .GetString(fullNameIdx)
                            New_MTSor.UnitBrief = .GetString(unitBrief)
                            New_MTSor.Price = .GetDecimal(priceIdx)
                            New_MTSor.Summa = .GetDecimal(sumIdx)
                            New_MTSor.Quantity = .GetDecimal(qtyIdx)
                            New_MTSor.VAT = .GetBoolean(VATIdx)
                            New_MTSor.RowID = .GetInt32(rowIDIdx)
                            If IsDraft Then
                                New_MTSor.ExpenseMethod = .GetString(expMetIdx_Drafts)
                            Else
                                New_MTSor.ExpenseMethod = .GetString(expMetIdx)
                            End If
                            New_MTSor.MTCode = .GetString(codeIdx)
                            ' The stored bit becomes one of two resource strings, and the rest of
                            ' the class compares PartyMethod against these strings.
                            New_MTSor.PartyMethod = If(.GetBoolean(partyMethodIdx), Core.Resources.PartySelected, Core.Resources.AutoSelection)
                            ' Deleted documents have no restored party list, so their rows fall
                            ' back to automatic selection.
                            If IsDeleted Then
                                New_MTSor.PartyMethod = Core.Resources.AutoSelection
                            End If
                            New_MTSor.UnitFraction = .GetBoolean(unitFractionIdx)
                            Me.MTList.Add(New_MTSor)
                        End While
                    End With
                End Using
            End Using

            'Draft partys
            If IsDraft Then

                ' For drafts, each row with selected parties refreshes the matching parties (found
                ' by RowID) against the row's storage, so quantities and sums reflect current
                ' stock data.
                For Each specRow As MTRetToSupSpecificationRow In Me.MTList
                    If specRow.PartyMethod = Core.Resources.PartySelected Then
                        Dim f As New MTRowFindPredicate(specRow.RowID)
                        For Each party As MTEngine.PartyRow In MTExpDocSelectedPartiesList.FindAll(AddressOf f.FindGridRowInList)
                            BOS.CS().RefreshPartyData(party, specRow.Storage)
                        Next
                    End If
                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Validates, then writes. Validation failures throw before any of this method's database
    ''' writes. If ProcessStoreMode finishes the store, nothing after it runs. Specification rows
    ''' are rewritten only when StateNewOrDraftOrDeleted is set, and MyBase.Store runs last.
    ''' </summary>
    Public Overrides Sub Store(sr As StoreRequest)

        ' Passed to every MTEngine.Expense call in this method.
        Dim selectedPartyList As New List(Of MTEngine.PartyRow)

        Me.RemoveIllegalChars()
        ' The engine is initialised before any Expense, DeleteTrans or UpdateMTHIRows call below.
        MTEngine.Initialize()

        'Ստուգում Է փաստաթղթի ամսաթվի սահմանների ստուգումը
        BOS.CS().CheckWorkingPeriod(DocDate, True, "Date")

        ' A blank partner account skips these checks entirely.
        If Not String.IsNullOrWhiteSpace(PartnerSyntAcc) Then
            Dim acc = BOS.Cache.Accounts().GetAccountByCode(PartnerSyntAcc, True)
            If acc Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.AccNotExist, PartnerSyntAcc.Trim()), NameOf(PartnerSyntAcc))
            Else
                If Not acc.Leaf Then
                    Throw New ASException(String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, PartnerSyntAcc.Trim()), NameOf(PartnerSyntAcc))
                End If
                ' The check is a substring search in the account's currency list.
                If Not acc.CurrString.Contains(CurrCode) Then
                    Throw New ASException(String.Format(Resources.Resources.ErrEntEnAccHavntCurCode,
                                                        PartnerSyntAcc.Trim(), CurrCode), NameOf(PartnerSyntAcc))
                End If
                ' An account that tracks partners cannot be used without a partner code.
                If acc.Ident AndAlso String.IsNullOrWhiteSpace(PartnerCode) Then
                    Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Supplier), NameOf(PartnerCode))
                End If
            End If
        End If

        ' Drafts may be saved without rows, but a posted document needs at least one row.
        If Not sr.MakeDraft AndAlso MTList.Count = 0 Then
            Throw New ASException(Resources.Resources.ValidateEmptyMtList, NameOf(MTList))
        End If

        'Entering partner code
        PartnerName = ""
        ' PartnerName is cleared before this step, so a blank code saves an empty name. An unknown
        ' code throws.
        If Not String.IsNullOrWhiteSpace(PartnerCode) Then
            Dim partner = BOS.Cache.Partners().GetPartnerByCode(PartnerCode, True)
            If partner IsNot Nothing Then
                PartnerName = partner.Caption
            Else
                Throw New ASException(String.Format(Resources.Resources.PartnerCodeIsNotExist, PartnerCode))
            End If
        End If

        ' The negative-VAT check applies only to VATType "1" and not to drafts.
        If Not sr.MakeDraft AndAlso VATType = "1" AndAlso SummVAT < 0 Then
            Throw New ASException(Resources.Resources.ValidSummaVAT, "SummVAT")
        End If

        ' Only unsaved, draft or deleted documents re-resolve material IDs, unit fractions and
        ' default expense methods, and run row validation. Posted documents keep their saved rows.
        If StateNewOrDraftOrDeleted Then

            BOS.Cache.Materials().ReloadIfNecessary()
            BOS.Cache.QntUnits().ReloadIfNecessary()
            'Լրացնում ենք Spec տողերում ծածկագրից դուրս եկած ID-ները կամ ըստ անհրաժեշտության փոփոխում ենք Result ծածկագրի գումարները 
            Dim ena As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow = Nothing
            For Each Result_Row In MTList
                ' The result is checked through ena afterwards, so the lookup is expected to
                ' return the material cache row there. When ena is Nothing, the row gets only the
                ' returned ID.
                Result_Row.MTID = GetMaterialIdFromCode(BOS, Result_Row.MTCode, ena, False)
                If ena IsNot Nothing Then
                    Dim qnUtRw = BOS.Cache.QntUnits().GetQntUnitByCode(ena.Unit, False)
                    Result_Row.UnitFraction = qnUtRw.Fraction
                    ' A method chosen by the user is kept. Only a blank method takes the
                    ' material's default.
                    If String.IsNullOrWhiteSpace(Result_Row.ExpenseMethod) Then
                        Result_Row.ExpenseMethod = ena.ExpenseMethod
                    End If
                End If
            Next

            BOS.Cache.Storages().ReloadIfNecessary()

            ' Runs the validators registered by the row class over every row.
            DocumentGridRow.ValidateList(MTList, Nothing, False)

        End If

        Dim retval As Document
        ' The base document must exist, must not be dated later, must not be ordered after this
        ' one on the same date (checked only once this document is stored), and must not be
        ' deleted. It may be a draft only if this save is also a draft.
        If Me.BaseISN <> Guid.Empty Then
            retval = BOS.CS().LoadDocument(Me.BaseISN, False)
            If retval Is Nothing Then
                Throw New ASException(Core.Resources.BaseDocNotExist)
            End If
            If retval.DocDate > DocDate Then
                Throw New ASException(Core.Resources.BaseDocDateValidate)
            ElseIf retval.DocDate = DocDate AndAlso retval.DocOrderNum > DocOrderNum AndAlso StoredInDb Then
                Throw New ASException(Resources.Resources.BaseDocTimeValidate)
            End If
            If retval.IsDeleted Then
                Throw New ASException(Core.Resources.ErrBaseDocDeletedState)
            ElseIf Not sr.MakeDraft AndAlso retval.IsDraft Then
                Throw New ASException(Resources.Resources.ErrBaseDocDraftState)
            End If
        End If

        ' Entries are rebuilt only when requested and allowed by
        ' ValidateOnRegenerateSystemEntries. An import in this store mode clears the entry list
        ' instead.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim newEntries = GenerateSystemEntries()
            SetNewEntryList()
            For Each ent In newEntries
                AddNewEntry(ent)
            Next
        ElseIf sr.IsImported AndAlso sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
            SetNewEntryList()
        End If

        ' A True result means the store mode was fully handled, so the writes below are skipped.
        If ProcessStoreMode(sr) Then Exit Sub

        ' An order number is assigned on the first save or when the date changes.
        If Not StoredInDb OrElse DocDate <> OldDocDate Then
            DocOrderNum = GetDocOrderNum()
        End If

        ' If both IDs are blank on a stored document, its earlier registration is removed.
        If Not String.IsNullOrWhiteSpace(WayBillID) OrElse Not String.IsNullOrWhiteSpace(InvoiceID) Then
            BOS.CS().StoreWayBillInvoiceIds(WayBillID, InvoiceID, Me)
        ElseIf StoredInDb Then
            BOS.CS().DeleteFromWayBillInvoiceIds(ISN)
        End If

        ' Old rows are deleted under the same condition used to re-insert them further down.
        ' Unsaved documents have no rows to delete.
        If StoredInDb AndAlso StateNewOrDraftOrDeleted Then
            DeleteMTRetToSupList()
        End If

        ' Handles draft transitions. Posted to draft removes the material transactions. Draft to
        ' draft clears the saved draft party list before it is re-added. Draft to posted clears it
        ' for good.
        If sr.MakeDraft Then
            If Not IsDraftOrDeleted Then
                If Me.StoredInDb Then
                    Me.MTEngine.DeleteTrans(True)
                End If
            ElseIf Not IsDeleted Then
                DeleteMTExpDraftList(BOS, ISN)
            End If
        ElseIf IsDraft Then
            DeleteMTExpDraftList(BOS, ISN)
        End If

        ' For a draft save, only parties with a positive quantity on rows using selected parties
        ' are written to the draft list.
        If sr.MakeDraft Then
            For Each row In MTList
                If row.PartyMethod = Core.Resources.PartySelected Then
                    Dim f As New MTRowFindPredicate(row.RowID)
                    Dim parties = MTExpDocSelectedPartiesList.FindAll(AddressOf f.FindGridRowGtZeroQtyInList)
                    For Each party In parties
                        Using cmd As New SqlClient.SqlCommand
                            cmd.Connection = BOS.Connection
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandText = "asp_addMTExpDraftList"
                            With cmd.Parameters
                                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                                .Add("@RowID", SqlDbType.Int).Value = party.GridRow
                                .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = party.Base
                                .Add("@PartyRow", SqlDbType.Int).Value = party.Row
                                .Add("@Quantity", SqlDbType.Money).Value = party.ExpQty
                                .Add("@Summa", SqlDbType.Money).Value = party.ExpSumma
                                .Add("@Acc", SqlDbType.NVarChar, 12).Value = party.SyntAcc
                                cmd.ExecuteNonQuery()
                            End With
                        End Using
                    Next
                End If
            Next
        ElseIf Not sr.MakeDraft AndAlso IsDraftOrDeleted Then
            'Material Expense
            If MTList.Count <> 0 Then
                ' Draft or deleted to posted: every row is expensed from its storage by quantity.
                ' The auto-selection flag is True when the row does not use selected parties.
                MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
                For Each mtRow In MTList
                    MTEngine.CheckParamValues(mtRow.Storage, "")
                    MTEngine.Expense(mtRow.Storage, mtRow.MTID, mtRow.MTCode, mtRow.ExpenseMethod, mtRow.Quantity, 0, 0,
                                     CurrCode, 0, mtRow.RowID, -1, "", "W",
                                     mtRow.PartyMethod = Core.Resources.AutoSelection, selectedPartyList, Nothing)
                Next
            End If
        Else
            ' Posted to posted: an unsaved document expenses its rows, while an already stored one
            ' has its engine rows updated instead. Both are skipped in ConvertMode or when there
            ' are no rows.
            If Not sr.MakeDraft AndAlso MTList.Count <> 0 AndAlso Not BOS.ConvertMode Then
                If Not StoredInDb Then
                    MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
                    For Each mtRow In MTList
                        MTEngine.CheckParamValues(mtRow.Storage, "")
                        MTEngine.Expense(mtRow.Storage, mtRow.MTID, mtRow.MTCode, mtRow.ExpenseMethod, mtRow.Quantity, 0, 0,
                                         CurrCode, 0, mtRow.RowID, -1, "", "W",
                                         mtRow.PartyMethod = Core.Resources.AutoSelection, selectedPartyList, Nothing)
                    Next
                Else
                    MTEngine.UpdateMTHIRows(-1, "")
                End If
            End If
        End If

        ' Row numbers are assigned by list position starting at 0 (three rows become 0, 1, 2), not
        ' taken from RowNum. Discount and environmental fee are written as 0, price and sum are
        ' written twice, and the account fields are blank.
        If StateNewOrDraftOrDeleted Then
            Dim rowNum As Int16 = 0
            For Each mtItem In MTList
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = BOS.Connection
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "asp_addMTInvoiceList"
                    With cmd.Parameters
                        .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        .Add("@ItemType", SqlDbType.Char, 1).Value = QuataVik.Accountant.BusinessObjects.Common.CommonConst.InvoiceRowType.Materials
                        .Add("@ItemID", SqlDbType.Int).Value = mtItem.MTID
                        .Add("@RowNum", SqlDbType.SmallInt).Value = rowNum
                        .Add("@ItemName", SqlDbType.NVarChar, 255).Value = mtItem.MTName
                        .Add("@UnitBrief", SqlDbType.NChar, 6).Value = mtItem.UnitBrief
                        .Add("@Storage", SqlDbType.NChar, 3).Value = mtItem.Storage
                        .Add("@Quantity", SqlDbType.Money).Value = mtItem.Quantity
                        .Add("@InitPrice", SqlDbType.Money).Value = mtItem.Price
                        .Add("@Discount", SqlDbType.SmallMoney).Value = 0
                        .Add("@Price", SqlDbType.Money).Value = mtItem.Price
                        .Add("@Summa", SqlDbType.Money).Value = mtItem.Summa
                        .Add("@Summa1", SqlDbType.Money).Value = mtItem.Summa
                        .Add("@EnvFeePercent", SqlDbType.SmallMoney).Value = 0
                        .Add("@EnvFeeSumma", SqlDbType.Money).Value = 0
                        .Add("@VAT", SqlDbType.Bit).Value = mtItem.VAT
                        .Add("@ExpMethod", SqlDbType.Char, 1).Value = mtItem.ExpenseMethod
                        .Add("@AccExpense", SqlDbType.NVarChar, 12).Value = ""
                        .Add("@AccIncome", SqlDbType.NVarChar, 12).Value = ""
                        .Add("@RowID", SqlDbType.Int).Value = mtItem.RowID
                        ' The bit is True only for a non-blank method other than AutoSelection.
                        .Add("@PartyMethod", SqlDbType.Bit).Value = If(Not String.IsNullOrWhiteSpace(mtItem.PartyMethod) AndAlso mtItem.PartyMethod <> Core.Resources.AutoSelection, True, False)
                        rowNum += 1
                        cmd.ExecuteNonQuery()
                    End With
                End Using
            Next
        End If
        ' The base save runs after the document's own rows and material records are written.
        MyBase.Store(sr)

    End Sub

    ''' <param name="IsFullDelete">Ջնջում Է փաստաթղթի բոլոր տողերը  InsFullDelete=(Փաստաթղթի Սեւագրի վիճակի դեպքում) </param>
    Public Overloads Overrides Sub Delete(Optional IsFullDelete As Boolean = False)

        ' The waybill/invoice ID registration is removed before the base delete. Specification
        ' rows are removed only on a full delete.
        If Not String.IsNullOrWhiteSpace(WayBillID) OrElse Not String.IsNullOrWhiteSpace(InvoiceID) Then
            BOS.CS().DeleteFromWayBillInvoiceIds(ISN)
        End If
        If IsFullDelete Then
            Me.DeleteMTRetToSupList()
        End If
        MyBase.Delete(IsFullDelete)

    End Sub

    ''' <summary>
    ''' Deletes every specification row stored under this document's ISN. Store calls it before
    ''' rewriting rows, and Delete calls it on a full delete.
    ''' </summary>
    Private Sub DeleteMTRetToSupList()

        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_deleteMTInvoiceList"
            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                cmd.ExecuteNonQuery()
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Maps the header and rows to a single exchange object. The rows carry code, storage,
    ''' quantity, price, amount, VAT flag and party method, but not MTID or expense method.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()

        Dim xc As New BusinessObjects.Exchange.MTReturnToSupplierGE
        With xc
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .PartnerCode = PartnerCode
            .PartnerAccount = PartnerSyntAcc
            .TransitSyntAccount = TransitSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            .SupplierName = SupplierName
            .SupplierLegalAddress = SupplierLegalAddress
            .SupplierBusinessAddress = SupplierBusinessAddress
            .SupplierSettlementAccount = SupplierSettlAcc
            .SupplierTaxCode = SupplierTaxCode
            .SupplierManagerPost = SupplierMngPost
            .SupplierManagerName = SupplierMngName
            .SupplierChiefAccountantPost = SupplierChiefAccPost
            .SupplierChiefAccountantName = SupplierChiefAccName
            .BuyerName = BuyerName
            .BuyerLegalAddress = BuyerLegalAddress
            .BuyerBusinessAddress = BuyerBusinessAddress
            .BuyerLegalAddress = BuyerLegalAddress
            .BuyerSettlementAccount = BuyerSettlAcc
            .BuyerTaxCode = BuyerTaxCode
            .BuyerManagerPost = BuyerMngPost
            .BuyerManagerName = BuyerMngName
            .BuyerChiefAccountantPost = BuyerChiefAccPost
            .BuyerChiefAccountantName = BuyerChiefAccName
            .VATType = VATType
            .VATIncludedInCost = VATIncludedInCost
            .AmountVAT = SummVAT
            .TotalAmount = Summ
            .CurrencyCode = CurrCode
            .CurrencyExchangeRate = CurrExChngRate
            .CurrencyExchangeBase = CurrExChngBase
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
            .RSWayBillState = CStr(RSWayBillState)
            .RSWayBillStatus = CStr(RSWayBillStatus)
            .RSInvoiceState = CStr(RSInvoiceState)
            .RSInvoiceStatus = CStr(RSInvoiceStatus)

            'Slave
            .Specification = New List(Of Exchange.MTRetToSupSpecificationRow)
            For Each Row In MTList
                .Specification.Add(New Exchange.MTRetToSupSpecificationRow With {
                                  .Code = Row.MTCode,
                                  .Storage = Row.Storage,
                                  .Quantity = Row.Quantity,
                                  .Price = Row.Price,
                                  .Amount = Row.Summa,
                                  .VAT = Row.VAT,
                                  .PartyMethod = Row.PartyMethod})
            Next
            'End slave

            If Not BaseISN = Guid.Empty Then
                .BaseISN = BaseISN.ToString()
            End If
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' Marked as having system entries only when the entry state is processed
            ' system-generated or hand-edited.
            .DocHasSystemEntries = (EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.ManualEdited))
            .ManualEntriesList = Me.GetManualEntriesList()
        End With

        Return {xc}

    End Function

    ''' <summary>
    ''' Builds one entry per party with a non-zero ExpSumma (transit debit, party account credit,
    ''' both in national currency). It then adds a main entry (partner debit, transit credit, Summ
    ''' less VAT where applicable) and, when VAT is separate and non-zero, a VAT entry (partner
    ''' debit, VAT account credit). The list goes through CompactEntries before return.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)

        Dim retval As New List(Of EntriesEngine.EntriesRow)
        Dim summNCDB As Decimal = 0
        Dim summNCCr As Decimal = 0
        'DB
        Dim accPartnerAnalytic1 As String = ""
        Dim accPartnerAnalytic2 As String = ""
        Dim accPartnerPart As String = ""

        ' Credit account of the VAT entry, taken from the parameters.
        Dim dbAcc = BOS.Params().DbVATAccount
        Dim accDBAnalytic1 As String = ""
        Dim accDBAnalytic2 As String = ""
        Dim accDBPart As String = ""

        'CR
        Dim accCrAnalytic1 As String = ""
        Dim accCrAnalytic2 As String = ""
        Dim accCrPart As String = ""

        'System Row
        Dim rowAnalytic1 As String = ""
        Dim rowAnalytic2 As String = ""

        BOS.Cache.Accounts().ReloadIfNecessary()
        ' Partner and analytic codes are attached only where the account's Ident/Analytic flags
        ' ask for them. A missing account leaves all three blank.
        Dim currentAcc = BOS.Cache.Accounts().GetAccountByCode(PartnerSyntAcc.Trim(), False)

        If currentAcc IsNot Nothing Then

            If currentAcc.Ident Then
                accPartnerPart = PartnerCode.Trim()
            End If
            If currentAcc.Analytic1 Then
                accPartnerAnalytic1 = AnalyticGroup1.Trim()
            End If
            If currentAcc.Analytic2 Then
                accPartnerAnalytic2 = AnalyticGroup2.Trim()
            End If
        End If

        currentAcc = BOS.Cache.Accounts().GetAccountByCode(dbAcc, False)
        If currentAcc IsNot Nothing Then
            If currentAcc.Ident Then
                accDBPart = PartnerCode.Trim()
            End If
            If currentAcc.Analytic1 Then
                accDBAnalytic1 = AnalyticGroup1.Trim()
            End If
            If currentAcc.Analytic2 Then
                accDBAnalytic2 = AnalyticGroup2.Trim()
            End If

        End If

        ' The transit account's codes are used on its debit side in party entries and on its
        ' credit side in the main entry.
        currentAcc = BOS.Cache.Accounts().GetAccountByCode(TransitSyntAcc.Trim(), False)
        If currentAcc IsNot Nothing Then
            If currentAcc.Ident Then
                accCrPart = PartnerCode.Trim()
            End If
            If currentAcc.Analytic1 Then
                accCrAnalytic1 = AnalyticGroup1.Trim()
            End If
            If currentAcc.Analytic2 Then
                accCrAnalytic2 = AnalyticGroup2.Trim()
            End If
        End If

        With retval
            For Each src_row In MTExpDocSelectedPartiesList
                ' Parties with zero expense sum produce no entry.
                If src_row.ExpSumma <> 0 Then

                    rowAnalytic1 = ""
                    rowAnalytic2 = ""
                    ' The party account never gets a partner code. Only its analytic flags apply,
                    ' and they are reset for each party.
                    currentAcc = BOS.Cache.Accounts().GetAccountByCode(src_row.SyntAcc.Trim(), False)
                    If currentAcc IsNot Nothing Then
                        If currentAcc.Analytic1 Then
                            rowAnalytic1 = AnalyticGroup1.Trim()
                        Else
                            rowAnalytic1 = ""
                        End If
                        If currentAcc.Analytic2 Then
                            rowAnalytic2 = AnalyticGroup2.Trim()
                        Else
                            rowAnalytic2 = ""
                        End If
                    End If

                    ' Both sides use the national currency, so SummCurr is set equal to SummNCC.
                    .Add(New EntriesEngine.EntriesRow(Me) With {
                                  .SyntAccountCodeDb = TransitSyntAcc,
                                  .PartCodeDb = accCrPart,
                                  .Analytic1CodeDb = accCrAnalytic1,
                                  .Analytic2CodeDb = accCrAnalytic2,
                                  .CurrCodeDb = BOS.NCC,
                                  .SyntAccountCodeCr = src_row.SyntAcc,
                                  .PartCodeCr = "",
                                  .Analytic1CodeCr = rowAnalytic1,
                                  .Analytic2CodeCr = rowAnalytic2,
                                  .CurrCodeCr = BOS.NCC,
                                  .SummNCC = src_row.ExpSumma,
                                  .SummCurr = .SummNCC,
                                  .Comment = Comment,
                                  .Op = "M",
                                  .IsSystemGenerated = True})

                End If
            Next

            ' For example: Summ 1200, SummVAT 200, VATType "1", VAT not in cost gives 1000 in
            ' currency. At rate 400 and base 1, that is 400000.00 national.
            summNCCr = Summ
            If Not VATIncludedInCost AndAlso VATType.Inlist({"1", "2"}) Then
                summNCCr -= SummVAT
            End If

            summNCDB = (summNCCr * CurrExChngRate / CurrExChngBase).RoundAs(2)
            .Add(New EntriesEngine.EntriesRow(Me) With {
                                 .SyntAccountCodeDb = PartnerSyntAcc,
                                 .PartCodeDb = accPartnerPart,
                                 .Analytic1CodeDb = accPartnerAnalytic1,
                                 .Analytic2CodeDb = accPartnerAnalytic2,
                                 .CurrCodeDb = CurrCode,
                                 .SyntAccountCodeCr = TransitSyntAcc,
                                 .PartCodeCr = accCrPart,
                                 .Analytic1CodeCr = accCrAnalytic1,
                                 .Analytic2CodeCr = accCrAnalytic2,
                                 .CurrCodeCr = CurrCode,
                                 .SummNCC = summNCDB,
                                 .SummCurr = summNCCr,
                                 .Comment = Comment,
                                 .Op = "M",
                                 .IsSystemGenerated = True})

            ' This condition does not check VATType, unlike the subtraction above.
            If Not VATIncludedInCost AndAlso SummVAT <> 0 Then
                .Add(New EntriesEngine.EntriesRow(Me) With {
                                      .SyntAccountCodeDb = PartnerSyntAcc,
                                      .PartCodeDb = accPartnerPart,
                                      .Analytic1CodeDb = accPartnerAnalytic1,
                                      .Analytic2CodeDb = accPartnerAnalytic2,
                                      .CurrCodeDb = CurrCode,
                                      .SyntAccountCodeCr = dbAcc,
                                      .PartCodeCr = accDBPart,
                                      .Analytic1CodeCr = accDBAnalytic1,
                                      .Analytic2CodeCr = accDBAnalytic2,
                                      .CurrCodeCr = CurrCode,
                                      .SummNCC = (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2),
                                      .SummCurr = SummVAT,
                                      .Comment = Comment,
                                      .Op = "M",
                                      .IsSystemGenerated = True})
            End If

        End With

        CompactEntries(retval)

        Return retval

    End Function

    ''' <summary>
    ''' Grid row of the specification. The setters of the validated properties reset the
    ''' force-validation bit only when the value actually changes.
    ''' </summary>
    Public Class MTRetToSupSpecificationRow
        Inherits DocumentGridRow

        ''' <summary>
        ''' Registers the validators once per type and maps each property name to its check.
        ''' </summary>
        Shared Sub New()
            RegisterPropertyValidators(GetType(MTRetToSupSpecificationRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
                {NameOf(Storage), AddressOf ValidateStorage},
                {NameOf(MTCode), AddressOf ValidateCode},
                {NameOf(Quantity), AddressOf ValidateQuantity},
                {NameOf(Price), AddressOf ValidatePrice},
                {NameOf(Summa), AddressOf ValidateSumma}})
        End Sub

        ''' <summary>
        ''' The owner is kept as PO, and the validators reach BOS and CheckDBCacheRelevance through
        ''' it.
        ''' </summary>
        Public Sub New(po As PersistableObject)
            MyBase.New(po)
        End Sub

        ''' <summary>
        ''' An empty storage is critical. Only a non-critical result goes on to the database/cache
        ''' check, which uses the owner's cache relevance flag.
        ''' </summary>
        Private Shared Sub ValidateStorage(row As MTRetToSupSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.EmptyStringValidate(row.Storage, info, Core.Resources.Storage)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateStorage(row.PO.BOSBase, row.Storage, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        ''' <summary>
        ''' Same two-stage check for the material code: empty first, then lookup.
        ''' </summary>
        Private Shared Sub ValidateCode(row As MTRetToSupSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.EmptyStringValidate(row.MTCode, info, Core.Resources.Code)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        ''' <summary>
        ''' Quantity must be greater than zero.
        ''' </summary>
        Private Shared Sub ValidateQuantity(row As MTRetToSupSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.PositiveValidate(row.Quantity, info, Core.Resources.Quantity)
        End Sub

        ''' <summary>
        ''' A zero price is allowed, but a negative one is not.
        ''' </summary>
        Private Shared Sub ValidatePrice(row As MTRetToSupSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.NonNegativeValidate(row.Price, info, Core.Resources.Price)
        End Sub

        ''' <summary>
        ''' The amount must be greater than zero. The label joins the Summa caption with the SummAMD
        ''' resource.
        ''' </summary>
        Private Shared Sub ValidateSumma(row As MTRetToSupSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.PositiveValidate(row.Summa, info, Core.Resources.Summa & Resources.Resources.SummAMD)
        End Sub

        Private _storage As String = String.Empty
        <DocumentGridColumnAttribute("Storage")>
        Public Property Storage As String
            Get
                Return _storage
            End Get
            Set(value As String)
                ' Assigning an equal value leaves the validation bit untouched.
                If _storage <> value Then
                    ResetForceValidationBit(NameOf(Storage))
                    _storage = value
                End If
            End Set
        End Property

        Private _mtCode As String = String.Empty
        <DocumentGridColumnAttribute("Code")>
        Public Property MTCode As String
            Get
                Return _mtCode
            End Get
            Set(value As String)
                If _mtCode <> value Then
                    ResetForceValidationBit(NameOf(MTCode))
                    _mtCode = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stays -1 until Store resolves it from MTCode or Load reads it.
        ''' </summary>
        <DocumentGridColumnAttribute("MTID")>
        Public Property MTID As Integer = -1

        Private _quantity As Decimal = 0
        <DocumentGridColumnAttribute("QTY")>
        Public Property Quantity As Decimal
            Get
                Return _quantity
            End Get
            Set(value As Decimal)
                If _quantity <> value Then
                    ResetForceValidationBit(NameOf(Quantity))
                    _quantity = value
                End If
            End Set
        End Property

        Private _price As Decimal = 0
        <DocumentGridColumnAttribute("Price")>
        Public Property Price As Decimal
            Get
                Return _price
            End Get
            Set(value As Decimal)
                If _price <> value Then
                    ResetForceValidationBit(NameOf(Price))
                    _price = value
                End If
            End Set
        End Property

        Private _summa As Decimal = 0
        <DocumentGridColumnAttribute("Summa")>
        Public Property Summa As Decimal
            Get
                Return _summa
            End Get
            Set(value As Decimal)
                If _summa <> value Then
                    ResetForceValidationBit(NameOf(Summa))
                    _summa = value
                End If
            End Set
        End Property

        <DocumentGridColumnAttribute("VATCode")>
        Public Property VAT As Boolean

        ''' <summary>
        ''' Filled from fROWNUM on load. Store writes the list position instead.
        ''' </summary>
        <DocumentGridColumnAttribute("RowNum")>
        Public Property RowNum As Int16

        ''' <summary>
        ''' Links the row to its parties in MTExpDocSelectedPartiesList and to the engine's expense
        ''' rows.
        ''' </summary>
        <DocumentGridColumnAttribute("ID")>
        Public Property RowID As Int32

        ''' <summary>
        ''' Holds a resource string (PartySelected or AutoSelection), not a flag. It is stored as a
        ''' bit.
        ''' </summary>
        <DocumentGridColumnAttribute("PartyMethod")>
        Public Property PartyMethod As String = ""

        ''' <summary>
        ''' Written as a single character. When blank, Store fills it from the material.
        ''' </summary>
        <DocumentGridColumnAttribute("Expense")>
        Public Property ExpenseMethod As String = ""

        ''' <summary>
        ''' Copied from the material's unit in Store and read from fUNITFRACTION on load.
        ''' </summary>
        Public Property UnitFraction As Boolean = False


        ''' <summary>
        ''' Written as ItemName when rows are saved.
        ''' </summary>
        Public Property MTName As String = ""

        Public Property FullName As String = ""

        Public Property UnitBrief As String = ""

    End Class

End Class
