' Defines serializable exchange documents that are turned into accountant business documents and
' stored: MTExpense draws materials from a single storage and carries an expense account, while
' MTMove carries an expense storage and an income storage, with rows shaped by
' MTMoveSpecificationRow. A caller fills a document by deserializing it or by setting properties
' and calling AddRow, then calls Import. Import builds a store request from the mode, runs the
' attribute validators, creates the matching business object and copies header fields and numbered
' rows into it, then stores it. MTMove also copies its extension data and, after storing, writes
' the stored document's ISN back into its own ISN property.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports QuataVik.Core


Namespace Exchange
''' <summary>
''' AutoDual exposes a dual class interface to COM clients, and the fixed Guid keeps the class
''' identity stable for them across builds.
''' </summary>
<ComVisible(True)> _
<Guid("C1FE9AC1-F586-468D-B984-32685DB80CD1")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
Public Class MTExpense
    Inherits ExchangeBaseDoc

#Region " Properties "


    ''' <summary>
    ''' Order fixes the element order in the data contract, and IsRequired:=True makes the data
    ''' contract serializer reject input where that element is absent.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)> _
    <StringValidator(13, True)> Public Property DocumentNumber As String = String.Empty
    <DataMember(IsRequired:=True, Order:=1)> _
    <DateValidator()> Public Property DocumentDate As Date
    <DataMember(IsRequired:=False, Order:=2)> _
    <StringValidator(255, False)> Public Property Comment As String = String.Empty
    <DataMember(IsRequired:=True, Order:=3)> _
    <StringValidator(3, True)> Public Property Storage As String = String.Empty
    <DataMember(IsRequired:=False, Order:=4)> _
    <StringValidator(12, False)> Public Property ExpenseSyntAccount As String = String.Empty
    <DataMember(IsRequired:=False, Order:=5)> _
    <StringValidator(12, False)> Public Property AnalyticGroup1 As String = String.Empty
    <DataMember(IsRequired:=False, Order:=6)> _
    <StringValidator(12, False)> Public Property AnalyticGroup2 As String = String.Empty

    <DataMember(IsRequired:=False, Order:=7)> _
    <StringValidator(6, False)> Public Property Trust As String = String.Empty

    <DataMember(IsRequired:=False, Order:=8)> _
    <StringValidator(50, False)> Public Property Mediator As String = String.Empty

    <DataMember(IsRequired:=False, Order:=9)> _
    <StringValidator(9, False)> Public Property Machine As String = String.Empty

    <DataMember(IsRequired:=False, Order:=10)> _
    <StringValidator(50, False)> Public Property ChiefAccountant As String = String.Empty

    <DataMember(IsRequired:=False, Order:=11)> _
    <StringValidator(50, False)> Public Property Allower As String = String.Empty

    <DataMember(IsRequired:=False, Order:=12)> _
    <StringValidator(50, False)> Public Property Demand As String = String.Empty

    ''' <summary>
    ''' Generic lists cannot be exposed through COM, so this list is hidden from COM and COM clients
    ''' build rows through AddRow instead.
    ''' </summary>
    <ComVisible(False)> <DataMember(IsRequired:=False, Order:=13)> Public Property Specification As List(Of MTExpenseSpecificationRow)
#End Region


    <ComVisible(False)>
    Public Overrides Sub Import(ByVal bosBase As Core.BusinessObjectsServerBase,
                                ByVal mode As Core.Exchange.ImportMode)
        ' The request is created first because its MakeDraft flag decides which flag the
        ' validation step receives.
        Dim req As StoreRequest = CreateStoreRequest(mode)
        ' The flag passed here is True when the request makes a draft or when this exchange
        ' document is marked deleted.
        DoAttributeValidations(req.MakeDraft OrElse IsDeleted)
        ' This is a narrowing assignment, so a server object of any other type fails here with an
        ' invalid cast before any business document is built.
        Dim bos As BusinessObjectsServer = bosBase
        Dim newDoc = New Accountant.BusinessObjects.MTExpense(bos)
        InitializeDocument(bos, newDoc)
        ' The business document is fully filled before it is stored, so every field copy and row
        ' must happen in InitializeDocument.
        StoreDocument(bos, newDoc, req, True)
    End Sub

    Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As QuataVik.Accountant.BusinessObjects.MTExpense)
        With doc
            .DocNum = DocumentNumber
            .DocDate = DocumentDate
            .Storage = Storage
            .Comment = Comment
            .ExpenseSyntAcc = ExpenseSyntAccount
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2

            ' Row ids are numbered from zero in list order. For example, three rows get RowId 0, 1
            ' and 2, and MaxRowId becomes 3.
            Dim i As Integer = 0
            If Specification IsNot Nothing Then
                For Each row In Specification
                    .MTList.Add(New Accountant.BusinessObjects.MTExpense.MTExpenseSpecificationRow(doc) With {
                            .MTCode = row.MTCode,
                            .Quantity = row.Quantity,
                            .PartyMethod = Core.Resources.AutoSelection,
                            .ExpenseMethod = row.ExpenseMethod,
                            .Summa = row.Amount,
                            .RowId = i})
                    i += 1
                Next
                ' MaxRowId is set only when a specification list exists. A document with no rows
                ' leaves it at the business object's own value.
                .MaxRowId = i
            End If
            .Trust = Trust
            .Mediator = Mediator
            .Machine = Machine
            .Chief = ChiefAccountant
            .Allower = Allower
            .Demand = Demand
        End With

    End Sub

    ''' <summary>
    ''' Creates the list on first use, so both COM and .NET callers can add rows without allocating
    ''' it. It returns the new empty row so the caller can fill it in place.
    ''' </summary>
    Public Function AddRow() As MTExpenseSpecificationRow
        If Specification Is Nothing Then Specification = New List(Of MTExpenseSpecificationRow)
        Dim specificationRow As New MTExpenseSpecificationRow
        Specification.Add(specificationRow)
        Return specificationRow
    End Function
End Class
''' <summary>
''' Row shape for MTMove: one material code with its quantity, amount, income account and method
''' codes.
''' </summary>
<ComVisible(True)> _
<Guid("B63DF5D0-3108-4BB7-9172-6CB6E3302767")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
Public Class MTMoveSpecificationRow

#Region " Properties "
    <DataMember(IsRequired:=True, Order:=0)> _
    <StringValidator(20, True)> Public Property MTCode As String = String.Empty
    ''' <summary>
    ''' The quantity is a decimal so fractional quantities pass through unchanged. The numeric
    ''' validator limits its digits.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=1)> _
    <NumberValidator(14, 4, True, False)> Public Property Quantity As Decimal
    <DataMember(IsRequired:=False, Order:=2)> _
    <NumberValidator(16, 2, False, False)> Public Property Amount As Decimal
    <DataMember(IsRequired:=False, Order:=3)> _
    <StringValidator(12, False)> Public Property IncomeSyntAcc As String = String.Empty
    <DataMember(IsRequired:=False, Order:=4)> _
    <StringValidator(1, False)> Public Property ExpenseMethod As String = String.Empty
    ''' <summary>
    ''' The business row always receives the automatic selection value as its party method instead
    ''' of this property.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=5)> _
    <StringValidator(19, False)> Public Property PartyMethod As String = String.Empty
#End Region

End Class

''' <summary>
''' Exchange form of a move document. It differs from MTExpense by having two storages, book and tax
''' invoice fields, extension data and an ISN output.
''' </summary>
<ComVisible(True)> _
<Guid("6398A94F-EBC7-4E2A-AF7C-593C631BDD74")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
Public Class MTMove
    Inherits ExchangeBaseDoc

#Region " Properties "
    <DataMember(IsRequired:=True, Order:=0)> _
    <StringValidator(13, True)> Public Property DocumentNumber As String = String.Empty
    <DataMember(IsRequired:=True, Order:=1)> _
    <DateValidator()> Public Property DocumentDate As Date
    <DataMember(IsRequired:=False, Order:=2)> _
    <StringValidator(255, False)> Public Property Comment As String = String.Empty
    <DataMember(IsRequired:=True, Order:=3)> _
    <StringValidator(3, True)> Public Property StorageExpense As String = String.Empty
    <DataMember(IsRequired:=True, Order:=4)> _
    <StringValidator(3, True)> Public Property StorageIncome As String = String.Empty
    <DataMember(IsRequired:=False, Order:=5)> _
    <StringValidator(50, False)> Public Property Chief As String = String.Empty
    <DataMember(IsRequired:=False, Order:=6)> _
    <StringValidator(50, False)> Public Property Mediator As String = String.Empty
    <DataMember(IsRequired:=False, Order:=7)> _
    <StringValidator(10, False)> Public Property BookNumber As String = String.Empty
    <DataMember(IsRequired:=False, Order:=8)> _
    <NumberValidator(6, 0, False, False)> Public Property BookPage As Integer = 0
    <DataMember(IsRequired:=False, Order:=9)> _
    <NumberValidator(6, 0, False, False)> Public Property BookRow As Integer = 0
    <DataMember(IsRequired:=False, Order:=10)> _
    <StringValidator(1, False)> Public Property TaxExportType As String = String.Empty
    <DataMember(IsRequired:=False, Order:=11)> _
    <StringValidator(1, False)> Public Property TaxInvoiceSeries As String = String.Empty
    <DataMember(IsRequired:=False, Order:=12)> _
    <StringValidator(10, False)> Public Property TaxInvoiceNumber As String = String.Empty
    ''' <summary>
    ''' The date is nullable and its validator is built with True, so an absent tax invoice date is
    ''' passed as Nothing to the business document.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=13)> _
    <DateValidator(True)> Public Property TaxInvoiceDate As Date?
    <DataMember(IsRequired:=False, Order:=14)> _
    <StringValidator(255, False)> Public Property TransportationMethod As String = String.Empty
    <DataMember(IsRequired:=False, Order:=15)> _
    <StringValidator(1, False)> Public Property PrintWithSellingPrice As String = String.Empty
    <DataMember(IsRequired:=False, Order:=16)> _
    <StringValidator(12, False)> Public Property AnalyticGroup1 As String = String.Empty
    <DataMember(IsRequired:=False, Order:=17)> _
    <StringValidator(12, False)> Public Property AnalyticGroup2 As String = String.Empty
    <DataMember(IsRequired:=False, Order:=18)> _
    <StringValidator(50, False)> Public Property Allower As String = String.Empty
    <DataMember(IsRequired:=False, Order:=19)> _
    <StringValidator(38, False)> Public Property ISN As String = String.Empty
    ''' <summary>
    ''' Hidden from COM for the same reason as MTExpense.Specification. AddRow fills it for COM
    ''' callers.
    ''' </summary>
    <ComVisible(False)> <DataMember(IsRequired:=False, Order:=20)> Public Property Specification As List(Of MTMoveSpecificationRow)
#End Region

    <ComVisible(False)>
    Public Overrides Sub Import(ByVal bosBase As Core.BusinessObjectsServerBase,
                                ByVal mode As Core.Exchange.ImportMode)
        Dim req As StoreRequest = CreateStoreRequest(mode)
        DoAttributeValidations(req.MakeDraft OrElse IsDeleted)
        Dim bos As BusinessObjectsServer = bosBase
        Dim newDoc = New Accountant.BusinessObjects.MTMove(bos)
        InitializeDocument(bos, newDoc)
        StoreDocument(bos, newDoc, req, True)
        ' The ISN is read only after StoreDocument, so it is the identifier of the stored
        ' document. A caller can read it back from this object once Import returns.
        ISN = newDoc.ISN.ToString()
    End Sub

    Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As QuataVik.Accountant.BusinessObjects.MTMove)
        With doc
            .DocNum = DocumentNumber
            .DocDate = DocumentDate
            ' The income and expense storages are copied separately, and both are required by
            ' their data members.
            .StorageIncome = StorageIncome
            .StorageExpense = StorageExpense
            .Comment = Comment
            .PrintWithSellingPrice = PrintWithSellingPrice
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2

            ' Row numbering and MaxRowId follow the same rule as MTExpense: rows are numbered 0 to
            ' n-1, and MaxRowId is n.
            Dim i As Integer = 0
            If Specification IsNot Nothing Then
                For Each row In Specification
                    .MTList.Add(New Accountant.BusinessObjects.MTMove.MTMoveSpecificationRow(doc) With {
                            .MTCode = row.MTCode,
                            .Quantity = row.Quantity,
                            .IncomeSyntAcc = row.IncomeSyntAcc,
                            .PartyMethod = Core.Resources.AutoSelection,
                            .ExpenseMethod = row.ExpenseMethod,
                            .Summa = row.Amount,
                            .RowID = i})
                    i += 1
                Next
                .MaxRowId = i
            End If
            .BookNum = BookNumber
            .BookPage = BookPage
            ' BookRow on the exchange side feeds BookLine on the business document.
            .BookLine = BookRow
            .TaxInvoiceSeries = TaxInvoiceSeries
            .TaxInvoiceNumber = TaxInvoiceNumber
            .TaxInvoiceDate = TaxInvoiceDate
            .TaxExportType = TaxExportType
            .TransportationMethod = TransportationMethod
            .Mediator = Mediator
            .Chief = Chief
            .Allower = Allower
            ' Extension data is copied only when the business document declares an extension. It
            ' is taken from this exchange document's Extension after all the plain fields are set.
            If .HasExtension Then
                .Extension.FromExchange(Me.Extension, False)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same lazy list creation as MTExpense.AddRow. Each call appends exactly one empty row and
    ''' returns it.
    ''' </summary>
    Public Function AddRow() As MTMoveSpecificationRow
        If Specification Is Nothing Then Specification = New List(Of MTMoveSpecificationRow)
        Dim specificationRow As New MTMoveSpecificationRow
        Specification.Add(specificationRow)
        Return specificationRow
    End Function
End Class
End Namespace
