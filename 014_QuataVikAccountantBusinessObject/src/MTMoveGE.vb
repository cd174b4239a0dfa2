' Extends the goods-movement document with waybill and shipping data, and moves that data between
' the object, storage and the exchange format. Free-form shipping fields go into the document body
' through FillBody and ParseBody. The waybill status, shipping type, number, ID, activation date
' and time, and created time are instead packed into the fixed-width SpecField. The shipping start
' date travels as InvoiceDate and the waybill state as ExportedType. InnerStore and Delete keep a
' waybill-ID index in step with the document, and Clone and PrepareToExport copy the data into a
' new document or an exchange object.
Imports System.Collections.Generic
Imports System.Guid
Imports System.Linq
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.GE.Common

Public Class MTMoveGE
    Inherits MTMove

    Public Property ShippingType As String = ""
    Public Property ShippingAddressStart As String = ""
    Public Property ShippingAddressEnd As String = ""
    Public Property TransportType As String = ""
    Public Property TransportOtherCaption As String = ""
    Public Property DriverForeign As Boolean = False
    Public Property DriverID As String = ""         'NVARCHAR(64),
    Public Property DriverPerson As String = ""     'VARCHAR(200),
    Public Property CarNumber As String = ""
    Public Property ShippingTrailer As String = ""
    Public Property ShippingCostsType As String = ""
    Public Property ShippingCostsSumm As Decimal
    Public Property SubmittPerson As String = ""
    Public Property ReceiverPerson As String = ""

    Public Property WayBillN As String = ""
    Public Property WayBillID As String = ""
    Public Property CreatedTime As String = ""
    Public Property ActivatedDate As Date?
    Public Property ActivatedTime As String = ""
    Public Property ClosedDate As Date?
    Public Property ClosedTime As String = ""

    Public Property ShippingStartDate As Date?
    Public Property ShippingStartTime As String = ""
    Public Property ShippingEndDate As Date?
    Public Property ShippingEndTime As String = ""
    Public Property CanceledDate As Date?
    Public Property CanceledTime As String = ""

    ''' <summary>
    ''' Both enums start at the member with value zero until GettingCodesFromIdentifiers decodes
    ''' them from SpecField and ExportedType.
    ''' </summary>
    Public Property RSWayBillState As RSWayBillStates = CType(0, RSWayBillStates)
    Public Property RSWayBillStatus As RSWayBillStatuses = CType(0, RSWayBillStatuses)

    ''' <summary>
    ''' Passing Empty makes the main constructor skip Load, so this builds a fresh document with
    ''' default shipping codes.
    ''' </summary>
    Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, [Empty])
    End Sub

    ''' <summary>
    ''' The defaults are assigned before Load, so a loaded document's stored values replace them.
    ''' ReloadCaches runs last, whether or not anything was loaded.
    ''' </summary>
    Sub New(ByVal BOS As BusinessObjectsServer, mISN As Guid)
        MyBase.New(BOS)
        ShippingType = "2"
        ShippingCostsType = "1"
        TransportType = "1"
        If mISN <> [Empty] Then
            Load(mISN)
        End If
        ReloadCaches()
    End Sub

#Region "Body Text Reader/Writer"

    ''' <summary>
    ''' Only body-carried fields are written here. ShippingType, WayBillN, WayBillID, the activated
    ''' date and the RS enums go through SpecField and ExportedType instead. ShippingStartDate is
    ''' stored as InvoiceDate in GettingIdentifiersFromCodes, and ShippingStartTime is derived from
    ''' it on read.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        With bodyWriter
            .WriteString("StorageExpense", StorageExpense)
            .WriteString("StorageIncome", StorageIncome)
            .WriteString("Chief", Chief)
            .WriteString("PrintWithSellingPrice", PrintWithSellingPrice)
            .WriteInteger("MaxRowId", MaxRowId)
            .WriteString("ShippingAddressStart", ShippingAddressStart)
            .WriteString("ShippingAddressEnd", ShippingAddressEnd)
            .WriteString("TransportType", TransportType)
            .WriteString("TransportOtherCaption", TransportOtherCaption)
            .WriteBoolean("DriverForeign", DriverForeign)
            .WriteString("DriverID", DriverID)
            .WriteString("DriverPerson", DriverPerson)
            .WriteString("CarNumber", CarNumber)
            .WriteString("ShippingTrailer", ShippingTrailer)
            .WriteString("ShippingCostsType", ShippingCostsType)
            .WriteDecimal("ShippingCostsSumm", ShippingCostsSumm)
            .WriteString("SubmittPerson", SubmittPerson)
            .WriteString("ReceiverPerson", ReceiverPerson)
            .WriteString("CreatedTime", CreatedTime)
            .WriteDate("ActivatedDate", ActivatedDate)
            .WriteString("ActivatedTime", ActivatedTime)
            .WriteDate("ClosedDate", ClosedDate)
            .WriteString("ClosedTime", ClosedTime)
            .WriteDate("ShippingEndDate", ShippingEndDate)
            .WriteString("ShippingEndTime", ShippingEndTime)
            .WriteDate("CanceledDate", CanceledDate)
            .WriteString("CanceledTime", CanceledTime)
        End With
    End Sub

    ''' <summary>
    ''' Reads the same keys FillBody writes. A key renamed in one method must be renamed in the
    ''' other, or the value is lost on the next load.
    ''' </summary>
    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            StorageExpense = .GetString("StorageExpense")
            StorageIncome = .GetString("StorageIncome")
            Chief = .GetString("Chief")
            PrintWithSellingPrice = .GetString("PrintWithSellingPrice")
            MaxRowId = .GetInteger("MaxRowId")
            ShippingAddressStart = .GetString("ShippingAddressStart")
            ShippingAddressEnd = .GetString("ShippingAddressEnd")
            TransportType = .GetString("TransportType")
            TransportOtherCaption = .GetString("TransportOtherCaption")
            DriverForeign = .GetBoolean("DriverForeign")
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

#End Region

    ''' <summary>
    ''' Decodes the fixed-width SpecField that GettingIdentifiersFromCodes builds. Positions are
    ''' 1-based: 1 status, 2 shipping type, 3–4 unused, 5–17 waybill number, 18–27 waybill ID, 28–35
    ''' activated date, 36–40 activated time, and 41–45 created time.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        MyBase.GettingCodesFromIdentifiers()

        RSWayBillStatus = GECommon.SetRSWayBillStatus(Left(SpecField, 1))
        ShippingType = Mid(SpecField, 2, 1)
        WayBillN = Mid(SpecField, 5, 13).TrimEnd()
        WayBillID = Mid(SpecField, 18, 10).TrimEnd()
        Dim mDate = Mid(SpecField, 28, 8)
        ' A blank date slot leaves ActivatedDate as it was, rather than failing in CDate.
        If Not String.IsNullOrWhiteSpace(mDate) Then ActivatedDate = CDate(mDate)
        Dim mTime = Mid(SpecField, 36, 5)
        If Not String.IsNullOrWhiteSpace(mTime) Then ActivatedTime = mTime
        mTime = Mid(SpecField, 41, 5)
        If Not String.IsNullOrWhiteSpace(mTime) Then CreatedTime = mTime

        ShippingStartDate = InvoiceDate
        ' The date is formatted with the time, then the last five characters are kept, so a start
        ' at 14:30 yields "14:30". No date means ShippingStartTime keeps its previous value.
        If ShippingStartDate.HasValue Then ShippingStartTime = Right(Format(ShippingStartDate.Value, "dd/MM/yyyy HH:mm"), 5)
        RSWayBillState = GECommon.SetRSWayBillState(ExportedType)
    End Sub

    ''' <summary>
    ''' Builds SpecField slot by slot; each LeftAlign width must match the Mid offsets in
    ''' GettingCodesFromIdentifiers. For example, WayBillN takes 13 characters starting at position
    ''' 5, so WayBillID begins at 18.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        MyBase.GettingIdentifiersFromCodes()
        SpecField = CStr(CInt(RSWayBillStatus)).LeftAlign(1) _
                    + ShippingType.LeftAlign(1) + "".LeftAlign(1) + "".LeftAlign(1) _
                    + WayBillN.LeftAlign(13) + WayBillID.LeftAlign(10)
        ' An absent activation date still takes up 8 blank characters, so the two time slots after
        ' it stay at positions 36 and 41.
        If ActivatedDate.HasValue Then
            SpecField &= ActivatedDate.FormatDDMMYY().LeftAlign(8)
        Else
            SpecField &= "".LeftAlign(8)
        End If
        SpecField &= ActivatedTime.LeftAlign(5) + CreatedTime.LeftAlign(5)

        ' ShippingStartDate and RSWayBillState are stored in the base document's InvoiceDate and
        ' ExportedType, and read back from them on load.
        InvoiceDate = ShippingStartDate
        ExportedType = CInt(RSWayBillState)
    End Sub

    ''' <summary>
    ''' Keeps the waybill-ID index in step with the document. A non-blank ID is recorded against
    ''' this document. A blank ID on a document already in the database removes any earlier entry,
    ''' so a cleared waybill no longer points here.
    ''' </summary>
    Protected Overrides Sub InnerStore(sr As StoreRequest)
        If Not String.IsNullOrWhiteSpace(WayBillID) Then
            BOS.CS.StoreWayBillInvoiceIds(WayBillID, "", Me)
        Else
            If StoredInDb Then
                BOS.CS.DeleteFromWayBillInvoiceIds(Isn)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The index entry is removed before the base delete, and only when a waybill ID is set.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        If Not String.IsNullOrWhiteSpace(WayBillID) Then
            BOS.CS.DeleteFromWayBillInvoiceIds(Isn)
        End If
        MyBase.Delete(IsFullDelete)
    End Sub

    ''' <summary>
    ''' Copies header, shipping and specification data into a new unsaved document. DocNum, the
    ''' waybill number and ID, the activation data and the RS enums are not copied, so the copy
    ''' starts with its own waybill identity.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim NewDoc As New MTMoveGE(BOS)
        With NewDoc
            .DocDate = DocDate
            .StorageExpense = StorageExpense
            .StorageIncome = StorageIncome

            .ShippingType = ShippingType
            .ShippingAddressStart = ShippingAddressStart
            .ShippingAddressEnd = ShippingAddressEnd
            .TransportType = TransportType
            .TransportOtherCaption = TransportOtherCaption
            .DriverForeign = DriverForeign
            .DriverID = DriverID
            .DriverPerson = DriverPerson
            .CarNumber = CarNumber
            .ShippingTrailer = ShippingTrailer
            .ShippingCostsType = ShippingCostsType
            .ShippingCostsSumm = ShippingCostsSumm
            .SubmittPerson = SubmittPerson
            .ReceiverPerson = ReceiverPerson


            .Chief = Chief
            .Comment = Comment
            .MaxRowId = MaxRowId
            .PrintWithSellingPrice = PrintWithSellingPrice

            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2

            ' Selected parties come from the posted list for an active document, or from the draft
            ' list for a draft. For a deleted document neither list is restored.
            If IsDraftOrDeleted = False Then .MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDocSpecList(Isn) _
            Else If IsDeleted = False Then .MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDraftList(Isn)

            For Each MTRow As MTMove.MTMoveSpecificationRow In MTList
                Dim N As New MTMove.MTMoveSpecificationRow(NewDoc)
                MTRow.Clone(N)

                ' For rows whose party is chosen automatically, the amount is reset to zero. Their
                ' party picks are dropped from the copied list, so the new document does not reuse
                ' the source's selections.
                If N.PartyMethod = QuataVik.Core.Resources.AutoSelection Then
                    N.Summa = 0

                    Dim MTRowFindPredicate As New MTRowFindPredicate(N.RowID)
                    .MTExpDocSelectedPartiesList.RemoveAll(AddressOf MTRowFindPredicate.FindGridRowInList)
                End If

                NewDoc.MTList.Add(N)
            Next

            ' Stored entries are copied only when they were edited by hand. Otherwise the new
            ' document keeps its own entry state.
            If EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each e In GetStoredEntriesList
                    .AddNewEntry(e.Clone(NewDoc))
                Next
            End If

            If HasExtension Then .Extension = Extension.Clone()
        End With
        Return NewDoc
    End Function

    ''' <summary>
    ''' Builds the exchange object for export
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim discr As New QuataVik.Accountant.BusinessObjects.Exchange.MTMoveGE()
        With discr
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .Comment = Comment
            .StorageIncome = StorageIncome
            .StorageExpense = StorageExpense
            .PrintWithSellingPrice = PrintWithSellingPrice
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Chief = Chief

            .ShippingType = ShippingType
            .ShippingAddressStart = ShippingAddressStart
            .ShippingAddressEnd = ShippingAddressEnd
            .TransportType = TransportType
            .DriverForeign = DriverForeign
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
            .RSWayBillState = CStr(CInt(RSWayBillState))
            .RSWayBillStatus = CStr(CInt(RSWayBillStatus))

            .Specification = New List(Of QuataVik.Accountant.BusinessObjects.Exchange.MTMoveSpecificationRow)
            Dim D As QuataVik.Accountant.BusinessObjects.Exchange.MTMoveSpecificationRow
            For Each row In MTList
                D = New QuataVik.Accountant.BusinessObjects.Exchange.MTMoveSpecificationRow
                D.MTCode = row.MTCode
                D.Quantity = row.Quantity
                D.Amount = row.Summa
                D.IncomeSyntAcc = row.IncomeSyntAcc
                D.ExpenseMethod = row.ExpenseMethod
                D.PartyMethod = row.PartyMethod
                .Specification.Add(D)
            Next

            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' The document is flagged as having system entries when the numeric entry state is 2
            ' or 3.
            .DocHasSystemEntries = CShort(EntryState).Inlist({2, 3})
            .ManualEntriesList = GetManualEntriesList()

            If HasExtension Then .Extension = Extension.ToExchange("http://www.quatavik.am/Accountant/6.0")
        End With

        Return {discr}
    End Function

End Class
