' Extends the retail material invoice with a supplier business address and a foreign-buyer flag.
' The constructor fixes the VAT type to "2" and loads the document only when it is given a
' non-empty id. The address travels through the document body under one key, while FillBody and
' ParseBody here never handle the flag. Saving cleans strings, checks the period and the item
' list, resolves item ids and unit fractions from the caches, validates, and then writes each row
' through a stored procedure. Export turns the header and every specification row into a single
' exchange record with its attachments.
Imports QuataVik.Core.WebServices.Interfaces

Public Class InvoiceForPay
    Inherits MTInvoiceRetail


    ''' <summary>
    ''' Starts as an empty string, so a document whose address was never set still writes "" to the
    ''' body.
    ''' </summary>
    Private _SupplierBusinessAddress As String = ""
    ''' <summary>
    ''' Юридический адрес поставщика 
    '''  </summary>
    Public Property SupplierBusinessAddress As String
        Get
            Return _SupplierBusinessAddress
        End Get
        Set(value As String)
            _SupplierBusinessAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Clone copies this flag, but FillBody, ParseBody and PrepareToExport in this class do not use
    ''' it.
    ''' </summary>
    Private _BuyerForeign As Boolean = False
    Public Property BuyerForeign As Boolean
        Get
            Return _BuyerForeign
        End Get
        Set(value As Boolean)
            _BuyerForeign = value
        End Set
    End Property

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        ' Guid.Empty makes the main constructor skip Load, so this builds a new, empty document.
        Me.New(BOS, Guid.Empty)
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS)
        ' Every instance gets VAT type "2", and this assignment runs before any Load.
        VATType = "2"
        ' Load runs only for a real id; Guid.Empty leaves the fields at the values the
        ' constructors set.
        If mISN <> Guid.Empty Then Load(mISN)
        CheckDBCacheRelevance = True
    End Sub

    Protected Overrides Sub FillBody(ByVal bodyWriter As Core.DocumentBodyWriter)
        ' The base fields are written first. The address is then added under "SupBusAddress",
        ' which must match the key ParseBody reads, or the value is lost on reload.
        MyBase.FillBody(bodyWriter)
        'Вывод в тело документа
        bodyWriter.WriteString("SupBusAddress", SupplierBusinessAddress)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As Core.DocumentBodyReader)
        MyBase.ParseBody(bodyReader)
        ' Reads the same key FillBody writes. If either key changes alone, a reloaded document
        ' gets back a different address.
        SupplierBusinessAddress = bodyReader.GetString("SupBusAddress")
    End Sub
    ''' <summary>
    ''' Получение кодов из идентификаторов
    ''' </summary>
    ''' <remarks>Запрашиваем коды из справочников и заполняем строковые переменные класса</remarks>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        ' Adds nothing to the base lookup; it is an override point for codes specific to this
        ' invoice.
        MyBase.GettingCodesFromIdentifiers()
    End Sub

    ''' <summary>
    ''' Получение идентификаторов из кодов
    ''' </summary>
    ''' <remarks>Заполняем идентификаторы объектов данных, запрашивая их из базы</remarks>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        ' Like its counterpart, this only defers to the base class.
        MyBase.GettingIdentifiersFromCodes()
    End Sub

    Friend Overrides Function Clone() As Document
        ' The one-argument constructor does no load. CopyDoc then fills the shared fields, and the
        ' currency fields and this class's two properties are copied by hand.
        Dim d As New InvoiceForPay(BOS)
        CopyDoc(d)
        d.CurrCode = CurrCode
        d.CurrExChngRate = CurrExChngRate
        d.CurrExChngBase = CurrExChngBase
        d.SupplierBusinessAddress = SupplierBusinessAddress
        d.BuyerForeign = BuyerForeign
        Return d
    End Function

    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        ' All header fields go into one exchange object, so the returned array always holds
        ' exactly one element.
        Dim e As New Exchange.InvoiceForPay
        With e
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .Comment = Comment
            .CurrencyCode = CurrCode
            .CurrencyExchangeRate = CurrExChngRate
            .CurrencyExchangeBase = CurrExChngBase
            .ContractNumber = Contract
            .ContractDate = ContractDate
            .BuyerCode = BuyerCode
            .SupplierBusinessAddress = SupplierBusinessAddress
            .SupplierSettlementAccount = SupplierSettlAcc
            .SupplierManagerPost = SupplierMngPost
            .SupplierManagerName = SupplierMngName
            .SupplierChiefAccountantPost = SupplierChiefAccPost
            .SupplierChiefAccountantName = SupplierChiefAccName

            .BuyerName = BuyerName
            .BuyerBusinessAddress = BuyerBusinessAddress
            .BuyerLegalAddress = BuyerLegalAddress
            .BuyerSettlementAccount = BuyerSettlAcc
            .BuyerTaxCode = BuyerTaxCode
            .BuyerManagerPost = BuyerMngPost
            .BuyerManagerName = BuyerMngName
            .BuyerChiefAccountantPost = BuyerChiefAccPost
            .BuyerChiefAccountantName = BuyerChiefAccName
            .BuyerStateRegisterNumber = BuyerStateRegNum
            .BuyerPassportNumber = BuyerPassport

            .VATType = VATType
            .Storage = Storage
            .AmountVAT = SummVAT
            .TotalAmount = Summ
            .DiscountPercent = Discount
            ' A new list is built with one exchange row per MTList row, in list order. Names are
            ' mapped along the way, for example UnitBrief to QuantityUnit, InitPrice to
            ' InitialPrice and Summa to Amount.
            .Specification = New List(Of Exchange.MTInvoiceSpecificationRow)
            Dim MTL_Row As Exchange.MTInvoiceSpecificationRow
            For Each mtRow As MTInvoiceSpecificationRow In MTList
                MTL_Row = New Exchange.MTInvoiceSpecificationRow
                MTL_Row.ItemType = mtRow.ItemType
                MTL_Row.ItemCode = mtRow.ItemCode
                MTL_Row.ItemName = mtRow.ItemName
                MTL_Row.Storage = mtRow.Storage
                MTL_Row.Quantity = mtRow.Quantity
                MTL_Row.QuantityUnit = mtRow.UnitBrief
                MTL_Row.InitialPrice = mtRow.InitPrice
                MTL_Row.Discount = mtRow.Discount
                MTL_Row.Price = mtRow.Price
                MTL_Row.Amount = mtRow.Summa
                MTL_Row.ExpenseSyntAccount = mtRow.ExpenseSyntAcc
                MTL_Row.IncomeSyntAccount = mtRow.IncomeSyntAcc
                MTL_Row.VAT = mtRow.VAT
                .Specification.Add(MTL_Row)
            Next
            ' The export draft flag takes IsDraftOrDeleted, so a deleted document is exported as a
            ' draft as well as deleted.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' Attachments are fetched by this document's ISN, so the document needs an id when
            ' exported.
            .Attachments = New Core.Attachments.AttachmentsManager(BOS).PrepareToExport(ISN)
        End With

        Return New Core.Exchange.ExchangeBase() {e}
    End Function

    ''' <summary>
    ''' The order matters: checks and cache lookups first, then ProcessStoreMode may end the save,
    ''' and only after that are the stored rows deleted and rewritten.
    ''' </summary>
    Protected Overrides Sub SaveDocument(ByVal sr As Core.StoreRequest)
        ''''''''''''Подготовка и проверка данных''''''''''''
        ' Подготовка строковых свойств 
        RemoveIllegalChars()

        ' Проверка доступности периода
        BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
        ' Проверка списка мертериалов на непустоту
        If Not sr.MakeDraft Then
            ' An empty list is rejected only on a full save; a draft may be saved with no rows.
            If MTList.Count = 0 Then
                Throw New Core.ASException(String.Format(Core.Resources.NamedListIsEpmty, Core.Resources.ItemList), "MTList")
            End If
        End If

        ' обновление необходимых кэшей
        BOS.Cache.Materials.ReloadIfNecessary()
        ' These caches are refreshed before the loop because the id and unit lookups below read
        ' from them.
        BOS.Cache.Services.ReloadIfNecessary()
        BOS.Cache.QntUnits.ReloadIfNecessary()

        Dim S As New Service(BOS)

        Dim rowNum As Short
        Dim mtRow As MTInvoiceSpecificationRow
        For Each mtRow In MTList
            ' ItemType is compared as the strings "1" and "2". Any other value skips id resolution
            ' and leaves the row's UnitFraction unchanged.
            If mtRow.ItemType = CType(1, String) Then   ' Материалы
                Dim m As Directories.MaterialsCacheRow = Nothing
                mtRow.MTID = GetMaterialIdFromCode(BOS, mtRow.MTCode, m, False)

                ' Независимо от того, передана единица измерения или нет, материал точно найден - m содержит нужную запись из кэша Materials 
                Dim Q As Directories.QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(m.Unit, False)
                ' UnitFraction changes only when the unit code is found; otherwise the row keeps
                ' its earlier value.
                If Q IsNot Nothing Then mtRow.UnitFraction = Q.Fraction


            ElseIf mtRow.ItemType = CType(2, String) Then  ' Послуги
                Dim SCR As Directories.ServicesCacheRow = Nothing
                ' The service branch checks SCR for Nothing before reading its unit, so an
                ' unresolved service keeps its earlier fraction.
                mtRow.ServID = GetServiceIdFromCode(BOS, mtRow.ServCode, SCR, False)

                If SCR IsNot Nothing Then
                    Dim Q As Directories.QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(SCR.Unit, False)
                    If Q IsNot Nothing Then mtRow.UnitFraction = Q.Fraction
                End If
            End If
        Next

        ' Обновление кэша Storages
        BOS.Cache.Storages.ReloadIfNecessary()

        ' Обновление кэша Accounts
        BOS.Cache.Accounts.ReloadIfNecessary()

        ' Проверка данных о Списке - Исключение, если не прошла
        Core.DocumentGridRow.ValidateList(MTList, Nothing, False)

        ' Для процессора: установить режим выполнения сохранения  
        If ProcessStoreMode(sr) Then Exit Sub

        ''''''''''''Сохранение списков''''''''''''
        ' Удаление данных в таблицах, куда будут заноситься списки
        If StoredInDb Then
            ' Выполняется только для существующего документа 
            DeleteDocumentList()
        End If

        ' Rows are numbered from zero in list order, so three rows are stored as 0, 1 and 2.
        rowNum = 0
        ' Запись данных в таблицу [MTInvoiceList]
        For Each mtRow In MTList
            ' Each row is a separate stored-procedure call on the shared BOS connection, and the
            ' command is disposed after every row.
            Using sqlComm As New SqlClient.SqlCommand
                With sqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addMTInvoiceList"

                    With .Parameters
                        .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        .Add("@ItemType", SqlDbType.Char, 1).Value = mtRow.ItemType
                        .Add("@ItemID", SqlDbType.Int).Value = mtRow.ItemID
                        .Add("@RowNum", SqlDbType.SmallInt).Value = rowNum
                        .Add("@ItemName", SqlDbType.NVarChar, 255).Value = mtRow.ItemName
                        .Add("@UnitBrief", SqlDbType.NChar, 6).Value = mtRow.UnitBrief
                        .Add("@Storage", SqlDbType.NChar, 3).Value = mtRow.Storage
                        .Add("@Quantity", SqlDbType.Money).Value = mtRow.Quantity
                        .Add("@InitPrice", SqlDbType.Money).Value = mtRow.InitPrice
                        .Add("@Discount", SqlDbType.SmallMoney).Value = mtRow.Discount
                        .Add("@Price", SqlDbType.Money).Value = mtRow.Price
                        .Add("@Summa", SqlDbType.Money).Value = mtRow.Summa
                        .Add("@Summa1", SqlDbType.Money).Value = mtRow.Summa1
                        ' Environmental fee, expense and income accounts, and party method are
                        ' always sent as zero, empty or False for this invoice.
                        .Add("@EnvFeePercent", SqlDbType.SmallMoney).Value = 0
                        .Add("@EnvFeeSumma", SqlDbType.Money).Value = 0
                        .Add("@VAT", SqlDbType.Bit).Value = mtRow.VAT
                        .Add("@ExpMethod", SqlDbType.Char, 1).Value = mtRow.ExpenseMethod
                        .Add("@AccExpense", SqlDbType.NVarChar, 12).Value = String.Empty
                        .Add("@AccIncome", SqlDbType.NVarChar, 12).Value = String.Empty
                        .Add("@RowID", SqlDbType.Int).Value = mtRow.RowID
                        .Add("@PartyMethod", SqlDbType.Bit).Value = False
                    End With
                    ' The increment comes after @RowNum has already received its value, so the
                    ' current row keeps its number and the next row gets the following one.
                    rowNum += 1
                    .ExecuteNonQuery()
                End With
            End Using
        Next

    End Sub
#If Not PocketPC Then
    Public Overrides Function AttachmentsTypes() As Core.AttachType
        ' Permits every attachment type. The method is compiled only when PocketPC is not defined.
        Return Core.AttachType.All
    End Function
#End If


End Class
