' Serves accounting data over the service contract: it loads a stored return-from-customer
' document and flattens it into a transfer object, queries material availability with validated
' filters, and lists quantity units. A serializable material description class follows. Each
' operation opens a call context from the session id and sequence number inside a Using block and
' works through that context's business objects, cache and paging. The list operations hand back
' only the first 50 rows through GetFirstChunk. The matching NextChunk methods must then be called
' with the same session to page through the remaining rows. Invalid filter values reach the caller
' as FaultException with localized messages.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.BusinessObjects.Reports

Imports QuataVik.Core.DecimalExtension
Imports QuataVik.Core.Services
Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports QuataVik.Accountant.BusinessObjects.Exchange.Services
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Services
Imports QuataVik.Accountant.BusinessObjects.Interfaces

Partial Public Class AccountantService

    Implements IAccountantService


#Region "GE Custom methods"

    ''' <summary>
    ''' Loads the document by ISN and copies its header, supplier, buyer, shipping and specification
    ''' data into a new info object; returns Nothing when no document is loaded.
    ''' </summary>
    Public Function LoadMTReturnFromCustomerDoc(sessionId As Guid, seqNumber As Integer, ISN As Guid) As MTReturnFromCustomerGEDocInfo Implements IAccountantService.LoadMTReturnFromCustomerDoc
        ' The context is disposed when the Using block ends, on both return paths and when an
        ' exception is thrown.
        Using ctx = SessionsManager.GetCallContext(sessionId, seqNumber)
            ' CType passes a Nothing result through unchanged, but a loaded object of another
            ' class raises an InvalidCastException.
            Dim objdoc = CType(ctx.BOS.CS.LoadDocument(BusinessObjects.DocumentType.MTReturnFromCustomerDoc, ISN, False), MTReturnFromCustomer)

            If objdoc IsNot Nothing Then
                Dim doc = New MTReturnFromCustomerGEDocInfo

                With doc

                    .DocumentDate = objdoc.DocDate
                    .DocumentNumber = objdoc.DocNum
                    .BuyerCode = objdoc.BuyerCode
                    .CurrencyCode = objdoc.CurrCode
                    .CurrencyExchangeRate = objdoc.CurrExChngRate
                    .CurrencyExchangeBase = objdoc.CurrExChngBase

                    .ContractNumber = objdoc.Contract
                    .ContractDate = objdoc.ContractDate
                    .BuyerSyntAccount = objdoc.BuyerSyntAcc
                    .VATSyntAccount = objdoc.VATSyntAcc

                    .AnalyticGroup1 = objdoc.AnalyticGroup1
                    .AnalyticGroup2 = objdoc.AnalyticGroup2
                    .Comment = objdoc.Comment

                    'Supplier
                    .SupplierName = ctx.BOS.Params.CompanyName
                    ' The supplier's legal address, like the name above and the tax code below,
                    ' comes from the company parameters of the session rather than from the
                    ' document; the business address, settlement account and signatories come from
                    ' the document.
                    .SupplierLegalAddress = ctx.BOS.Params.CompanyAddress
                    .SupplierBusinessAddress = objdoc.SupplierBusinessAddress
                    .SupplierSettlementAccount = objdoc.SupplierSettlAcc
                    .SupplierTaxCode = ctx.BOS.Params.TaxCode

                    .SupplierManagerPost = objdoc.SupplierMngPost
                    .SupplierManagerName = objdoc.SupplierMngName

                    .SupplierChiefAccountantPost = objdoc.SupplierChiefAccPost
                    .SupplierChiefAccountantName = objdoc.SupplierChiefAccName

                    'Buyer
                    .BuyerName = objdoc.BuyerName
                    .BuyerLegalAddress = objdoc.BuyerLegalAddress
                    .BuyerBusinessAddress = objdoc.BuyerBusinessAddress
                    .BuyerSettlementAccount = objdoc.BuyerSettlAcc
                    .BuyerTaxCode = objdoc.BuyerTaxCode
                    .BuyerForeign = objdoc.BuyerForeign

                    .BuyerManagerPost = objdoc.BuyerMngPost
                    .BuyerManagerName = objdoc.BuyerMngName

                    .BuyerChiefAccountantPost = objdoc.BuyerChiefAccPost
                    .BuyerChiefAccountantName = objdoc.BuyerChiefAccName


                    ' The stored VAT type value is cast straight to the enum with no range check,
                    ' so an unknown number passes through as is.
                    .VATType = CType(objdoc.VATType, VATTypeEnum)
                    .Storage = objdoc.Storage

                    .TotalAmount = objdoc.Summ
                    .AmountVAT = objdoc.SummVAT


                    .DiscountPercent = objdoc.Discount


                    ' Every document loaded here reports the Reversion shipping type, whatever the
                    ' document holds.
                    .ShippingType = ShippingTypeEnum.Reversion

                    .ShippingAddressStart = objdoc.ShippingAddressStart
                    .ShippingAddressEnd = objdoc.ShippingAddressEnd

                    ' A blank or whitespace transport type becomes None; any other text is
                    ' converted to the enum through its numeric value, so text that is not a
                    ' number makes the conversion throw.
                    .TransportType = If(String.IsNullOrWhiteSpace(objdoc.TransportType), TransportTypeEnum.None, CType(objdoc.TransportType, TransportTypeEnum))
                    .DriverForeign = objdoc.DriverForeign
                    .DriverID = objdoc.DriverID
                    .DriverPerson = objdoc.DriverPerson
                    .CarNumber = objdoc.CarNumber
                    .ShippingTrailer = objdoc.ShippingTrailer

                    ' Same rule as the transport type: blank text maps to None, otherwise the text
                    ' is converted as the enum's numeric value.
                    .ShippingCostsType = If(String.IsNullOrWhiteSpace(objdoc.ShippingCostsType), ShippingCostsTypeEnum.None, CType(objdoc.ShippingCostsType, ShippingCostsTypeEnum))
                    .ShippingCostsSumm = objdoc.ShippingCostsSumm

                    .ShippingStartDate = objdoc.ShippingStartDate

                    .SubmittPerson = objdoc.SubmittPerson
                    .ReceiverPerson = objdoc.ReceiverPerson

                    .WayBillN = objdoc.WayBillN
                    .WayBillID = objdoc.WayBillID

                    .InvoiceN = objdoc.InvoiceN
                    .InvoiceID = objdoc.InvoiceID

                    ' The four state and status values are sent as their integer codes in text
                    ' form, for example a value of 2 becomes "2".
                    .RSWayBillState = CStr(CInt(objdoc.RSWayBillState))
                    .RSWayBillStatus = CStr(CInt(objdoc.RSWayBillStatus))
                    .RSInvoiceState = CStr(CInt(objdoc.RSInvoiceState))
                    .RSInvoiceStatus = CStr(CInt(objdoc.RSInvoiceStatus))

                    ' An empty base id leaves BaseISN at its default, so the client sees no base
                    ' document link.
                    If objdoc.BaseISN <> Guid.Empty AndAlso objdoc.BaseISN <> Nothing Then
                        .BaseISN = objdoc.BaseISN.ToString()
                    End If
                    .ISN = objdoc.ISN.ToString()
                    .IsDraft = objdoc.IsDraftOrDeleted
                    .IsDeleted = objdoc.IsDeleted


                    .Specification = New List(Of InvoiceSpecificationRow)

                    Dim newspecrow As InvoiceSpecificationRow

                    ' Each material row of the document becomes one specification row, added in
                    ' the same order.
                    For Each oldspecrow In objdoc.MTList
                        newspecrow = New InvoiceSpecificationRow
                        newspecrow.ItemType = CType(oldspecrow.ItemType, InvoiceRowTypeEnum)
                        newspecrow.Storage = oldspecrow.Storage
                        newspecrow.ItemCode = oldspecrow.ItemCode
                        newspecrow.ItemName = oldspecrow.ItemName
                        newspecrow.Quantity = oldspecrow.Quantity

                        ' Rebuilds the pre-discount amount from the discounted sum, rounded to
                        ' 2 places. For example, Summa 90 with Discount 10 gives 90*100/90 =
                        ' 100.00. With a full discount it is the initial price times the quantity.
                        newspecrow.Amount = If(oldspecrow.Discount = 100, (oldspecrow.InitPrice * oldspecrow.Quantity).RoundAs(2), (oldspecrow.Summa * 100 / (100 - oldspecrow.Discount)).RoundAs(2))

                        ' The stored sum is the amount after discount, while Amount above is
                        ' rebuilt from it.
                        newspecrow.DiscountedAmount = oldspecrow.Summa
                        newspecrow.CostAmount = oldspecrow.CostSumma
                        newspecrow.VATAmount = oldspecrow.VATSumma
                        newspecrow.VAT = oldspecrow.VAT
                        newspecrow.ExpenseSyntAccount = oldspecrow.ExpenseSyntAcc
                        newspecrow.IncomeSyntAccount = oldspecrow.IncomeSyntAcc
                        newspecrow.CostSyntAccount = oldspecrow.CostSyntAcc
                        .Specification.Add(newspecrow)

                    Next

                End With

                Return doc
            End If
        End Using

        ' Reached only when the document load returned Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks each non-blank filter against the cache before building the data provider; a blank
    ''' filter skips its check and is passed on as given. MTID stays -1 when no material code is
    ''' supplied.
    ''' </summary>
    Public Function GetMTAvailability(sessionId As Guid, seqNumber As Integer, AsOfDate As Date, Storage As String, Code As String, Group As String, SyntAcc As String, MinQtys As String, PriceListType As String, CurrCode As String) As ChunkedResult(Of MTAvailabilityDataProvider.DataRow) Implements IAccountantService.GetMTAvailability
        Dim MTID As Integer = -1
        Using ctx = SessionsManager.GetCallContext(sessionId, seqNumber)

            ' A storage code that the cache lookup does not find stops the call with a fault
            ' naming that code.
            If Not String.IsNullOrWhiteSpace(Storage) AndAlso ctx.BOS.Cache.Storages.GetStorageByCode(Storage, True) Is Nothing Then
                Throw New FaultException(String.Format(BusinessObjects.Resources.Resources.StorageNotExist, Storage))
            End If

            If Not String.IsNullOrWhiteSpace(Code) Then
                Dim mtrow = ctx.BOS.Cache.Materials.GetMaterialByCode(Code, True)
                If mtrow Is Nothing Then
                    Throw New FaultException(String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, Code))
                End If
                ' Only the material id is handed to the provider, not the code the caller sent.
                MTID = mtrow.MTID
            End If

            If Not String.IsNullOrWhiteSpace(Group) AndAlso ctx.BOS.Cache.MTGroup.GetMTGroupByCode(Group, True) Is Nothing Then
                Throw New FaultException(String.Format(BusinessObjects.Resources.Resources.MTGroupCodeNotExist, Group))
            End If

            If Not String.IsNullOrWhiteSpace(SyntAcc) Then
                ' The account is only checked for existence; the provider receives the original
                ' code text.
                Dim acc = ctx.BOS.Cache.Accounts.GetAccountByCode(SyntAcc, True)
                If acc Is Nothing Then
                    Throw New FaultException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, SyntAcc))
                End If
            End If

            ' The currency is required only when the price list type text contains the character
            ' "3". For example, "13" needs a currency, while "12" gets its currency cleared to an
            ' empty string before it reaches the provider.
            If PriceListType IsNot Nothing AndAlso PriceListType.Contains("3") Then
                If String.IsNullOrWhiteSpace(CurrCode) Then
                    Throw New FaultException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Currency))
                End If
            Else
                CurrCode = ""
            End If
            ' MinQtys must be blank or exactly "1" or "2"; anything else, such as "3", raises a
            ' fault quoting the value.
            If Not String.IsNullOrWhiteSpace(MinQtys) AndAlso (MinQtys <> "1" AndAlso MinQtys <> "2") Then
                Throw New FaultException(String.Format("{0} {1}: {2}", Core.Resources.ValueDoesNotExistInTheList, Core.Resources.MinQtys, MinQtys))
            End If

            ' Both ShowByDifferent flags are always set to True here, so callers cannot turn them
            ' off.
            Dim MTAvailDP As New MTAvailabilityDataProvider(ctx.BOS)
            MTAvailDP.AsOfDate = AsOfDate
            MTAvailDP.Storage = Storage
            MTAvailDP.MaterialGroup = Group
            MTAvailDP.PriceListType = PriceListType
            MTAvailDP.CurrCode = CurrCode
            MTAvailDP.ShowByDifferentAcc = True
            MTAvailDP.ShowByDifferentParties = True
            MTAvailDP.MTID = MTID
            MTAvailDP.AccountCode = SyntAcc
            MTAvailDP.MinQtys = MinQtys

            ' Execute runs the query and the context keeps the result; the first 50 rows are
            ' returned, and the rest are read with GetMTAvailabilityNextChunk.
            Return ctx.GetFirstChunk(
            Of MTAvailabilityDataProvider.DataRow)(MTAvailDP.Execute(), 50)
        End Using
    End Function

    ''' <summary>
    ''' Must follow GetMTAvailability on the same session; the row type given to GetNextChunk
    ''' matches the one used for the first chunk.
    ''' </summary>
    Public Function GetMTAvailabilityNextChunk(sessionId As Guid, seqNumber As Integer) As ChunkedResult(Of MTAvailabilityDataProvider.DataRow) Implements IAccountantService.GetMTAvailabilityNextChunk
        Using ctx = SessionsManager.GetCallContext(sessionId, seqNumber)
            Return ctx.GetNextChunk(Of MTAvailabilityDataProvider.DataRow)()
        End Using
    End Function

    ''' <summary>
    ''' Maps every cached unit row to a QuantityUnit, taking Caption as Name, Brief as BriefName and
    ''' Fraction as isFractional, then returns the first 50.
    ''' </summary>
    Public Function GetQuantityUnitsList(sessionId As Guid, seqNumber As Integer) As ChunkedResult(Of QuantityUnit) Implements IAccountantService.GetQuantityUnitsList

        Using ctx = SessionsManager.GetCallContext(sessionId, seqNumber)
            Dim qntUnitsList As List(Of QntUnitsRow) = ctx.BOS.Cache.QntUnits.GetList(True)
            Dim allUnits As New List(Of QuantityUnit)
            For Each r In qntUnitsList
                allUnits.Add(New QuantityUnit With {.Code = r.Code, .Name = r.Caption, .BriefName = r.Brief, .isFractional = r.Fraction, .UnitID = r.UnitID})
            Next
            Return ctx.GetFirstChunk(Of QuantityUnit)(allUnits, 50)
        End Using
    End Function

    ''' <summary>
    ''' Continues the list started by GetQuantityUnitsList for the same session, using the same
    ''' QuantityUnit row type.
    ''' </summary>
    Public Function GetQuantityUnitsNextChunk(sessionId As Guid, seqNumber As Integer) As ChunkedResult(Of QuantityUnit) Implements IAccountantService.GetQuantityUnitsNextChunk

        Using ctx = SessionsManager.GetCallContext(sessionId, seqNumber)
            Return ctx.GetNextChunk(Of QuantityUnit)()
        End Using
    End Function

#End Region

End Class


''' <summary>
''' Data contract in the service namespace; the Order values fix element order in the serialized
''' form, and members marked IsRequired must be present when a message is read. Order numbers 16 and
''' 18 are not used.
''' </summary>
<DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
Public Class MaterialInfo
    Inherits SerializationBase

    <DataMember(IsRequired:=True, Order:=0)>
    Public Property Code As String

    <DataMember(IsRequired:=True, Order:=1)>
    Public Property Name As String

    <DataMember(IsRequired:=False, Order:=2)>
    Public Property LongName As String

    <DataMember(IsRequired:=True, Order:=3)>
    Public Property Unit As String

    <DataMember(IsRequired:=False, Order:=4)>
    Public Property [Group] As String

    <DataMember(IsRequired:=False, Order:=5)>
    Public Property CPACode As String

    <DataMember(IsRequired:=False, Order:=6)>
    Public Property Acc As String

    <DataMember(IsRequired:=True, Order:=7)>
    Public Property ExpMethod As ExpenseMethodEnum

    <DataMember(IsRequired:=False, Order:=8)>
    Public Property Description As String

    <DataMember(IsRequired:=False, Order:=9)>
    Public Property BarCode As String

    ''' <summary>
    ''' The zero defaults for the prices apply when an instance is created in code.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=10)>
    Public Property Price As Decimal = Decimal.Zero

    <DataMember(IsRequired:=False, Order:=11)>
    Public Property RetailPrice As Decimal = Decimal.Zero

    <DataMember(IsRequired:=False, Order:=12)>
    Public Property CurrencyCode As String

    <DataMember(IsRequired:=False, Order:=13)>
    Public Property CurrencyPrice As Decimal = Decimal.Zero

    ''' <summary>
    ''' VAT defaults to True for a new instance and must always appear in a message.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=14)>
    Public Property VAT As Boolean = True

    <DataMember(IsRequired:=False, Order:=15)>
    Public Property MinQTY As Decimal = Decimal.Zero

    ''' <summary>
    ''' Coeff is required in a message even though a new instance starts at zero.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=17)>
    Public Property Coeff As Decimal = Decimal.Zero

    <DataMember(IsRequired:=False, Order:=19)>
    Public Property SaleIncomeAcc As String

    <DataMember(IsRequired:=False, Order:=20)>
    Public Property RetailSaleIncomeAcc As String

    <DataMember(IsRequired:=False, Order:=21)>
    Public Property SaleExpenseAcc As String

    <DataMember(IsRequired:=False, Order:=22)>
    Public Property ExternalCode As String

End Class
