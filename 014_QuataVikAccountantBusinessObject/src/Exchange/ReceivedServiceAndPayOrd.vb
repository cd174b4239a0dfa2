' Defines data-contract exchange documents for a received service and a payment order, plus a
' specification row type for material income, each also exposed to COM with a fixed GUID and a
' dual class interface. Both document classes import the same way: Import builds a StoreRequest
' from the mode, runs attribute validations, casts the server to BusinessObjectsServer, creates
' the matching business object, copies the exchange properties onto it in InitializeDocument and
' passes it to StoreDocument. ReceivedService also copies its specification list into the business
' object's row list, numbering the rows from zero. PayOrd copies the stored document's ISN back
' into its own ISN property once storing is done.
Imports System.ServiceModel
Imports System.Runtime.InteropServices

Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.Utility
Imports System.Runtime.Serialization
Imports QuataVik.Core.BusinessObjects

Namespace Exchange

    ''' <summary>
    ''' Exchange form of a received-service document. Its properties map one-to-one onto
    ''' QuataVik.Accountant.BusinessObjects.ReceivedService under different names (for example
    ''' CurrencyExchangeRate to CurrExChngRate, AmountVAT to SummVAT). The String.Empty initializers
    ''' only apply to objects created with New, such as through COM. DataContractSerializer does not
    ''' run initializers, so an optional string that is missing from the message arrives as Nothing.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    <ComVisible(True)>
    <Guid("5BC6FAE4-D9CF-4C28-B114-492B660C1914")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class ReceivedService

        Inherits ExchangeBaseDoc

#Region "Public Properties"
        <DataMember(IsRequired:=True, Order:=0), DateValidator(False)>
        Public Property DocumentDate As DateTime

        <DataMember(IsRequired:=True, Order:=1), StringValidator(13, True)>
        Public Property DocumentNumber As String = String.Empty

        <DataMember(IsRequired:=True, Order:=2), StringValidator(3, True)>
        Public Property CurrencyCode As String = String.Empty

        <DataMember(IsRequired:=True, Order:=3), NumberValidator(11, 4, True)>
        Public Property CurrencyExchangeRate As Decimal

        <DataMember(IsRequired:=True, Order:=4), NumberValidator(5, 0, True)>
        Public Property CurrencyExchangeBase As Decimal

        <DataMember(IsRequired:=False, Order:=5), StringValidator(12)>
        Public Property PartnerCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=6), StringValidator(12)>
        Public Property PartnerAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=7), StringValidator(12)>
        Public Property PrePaymentAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=8), StringValidator(12)>
        Public Property AnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=9), StringValidator(12)>
        Public Property AnalyticGroup2 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=11), StringValidator(20)>
        Public Property InvoiceNumber As String = String.Empty

        ''' <summary>
        ''' Nullable, so a missing invoice date reaches the business object as Nothing rather than
        ''' as DateTime.MinValue.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=12), DateValidator(False)>
        Public Property InvoiceDate As Nullable(Of DateTime)

        <DataMember(IsRequired:=False, Order:=13), StringValidator(255)>
        Public Property Comment As String = String.Empty

        <DataMember(IsRequired:=True, Order:=14), StringValidator(1, True)>
        Public Property ReceivedType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=15), StringValidator(1)>
        Public Property VATType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=16), NumberValidator(16, 2)>
        Public Property AmountVAT As Decimal

        <DataMember(IsRequired:=False, Order:=18)>
        Public Property IncludeVATInExpense As Boolean = False

        <DataMember(IsRequired:=False, Order:=19), StringValidator(1)>
        Public Property VATInclusionMethod As String = String.Empty

        ''' <summary>
        ''' May stay Nothing when no rows are sent. InitializeDocument then adds no rows, and AddRow
        ''' creates the list on first use.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=20)>
        Public Property Specification As List(Of ReceivedServiceSpecificationRow)

#End Region

        <ComVisible(False)>
        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
            ' The StoreRequest is built first because its MakeDraft flag feeds the validation call
            ' below, and the same request is later passed to StoreDocument.
            Dim sr As StoreRequest = CreateStoreRequest(mode)
            ' The flag passed is True when the request makes a draft or this exchange document is
            ' marked deleted.
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)
            ' DirectCast throws InvalidCastException if the caller passes a server of another
            ' BusinessObjectsServerBase type.
            Dim BOS = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New QuataVik.Accountant.BusinessObjects.ReceivedService(BOS)
            InitializeDocument(BOS, doc)
            ' Storing happens only after every field and row has been copied, so StoreDocument
            ' sees the complete document.
            StoreDocument(BOS, doc, sr, False)
        End Sub

        Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As QuataVik.Accountant.BusinessObjects.ReceivedService)

            With doc
                .DocDate = DocumentDate
                .DocNum = DocumentNumber
                .CurrCode = CurrencyCode
                .CurrExChngRate = CurrencyExchangeRate
                .CurrExChngBase = CurrencyExchangeBase
                .PartnerCode = PartnerCode
                .PartnerSyntAcc = PartnerAccount
                .PrePaymentSyntAcc = PrePaymentAccount
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .InvoiceNumber = InvoiceNumber
                .InvoiceDate = InvoiceDate
                .Comment = Comment
                .ReceivedType = ReceivedType
                .VATType = VATType
                .IncludeVATInExpense = IncludeVATInExpense
                .VATInclusionMethod = VATInclusionMethod
                .SummVAT = AmountVAT
                ' Rows are numbered in list order starting at zero. With three specification rows,
                ' they get RowNum 0, 1 and 2.
                Dim rowNum As Short = 0
                If Specification IsNot Nothing Then
                    For Each sr In Specification
                        ' Each exchange row becomes a business row owned by doc. The fields map as
                        ' Code to ServCode, Name to ServName, Amount to Summa and Account to
                        ' SyntAcc. Quantity, Price and VAT are copied unchanged.
                        .ReceivedServiceList.Add(New QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow(doc) With {.ServCode = sr.Code, .ServName = sr.Name, .Quantity = sr.Quantity, .Price = sr.Price, .VAT = sr.VAT, .Summa = sr.Amount, .SyntAcc = sr.Account, .RowNum = rowNum})
                        rowNum += 1S
                    Next
                End If
            End With
        End Sub

        ''' <summary>
        ''' Creates the list if needed, appends an empty row and returns it so the caller can fill
        ''' in its fields. Specification is a generic List, which COM does not expose directly, so
        ''' this gives COM clients a way to add rows.
        ''' </summary>
        Public Function AddRow() As ReceivedServiceSpecificationRow
            If Specification Is Nothing Then Specification = New List(Of ReceivedServiceSpecificationRow)
            Dim newSRW As New ReceivedServiceSpecificationRow()
            Specification.Add(newSRW)
            Return newSRW
        End Function

    End Class

    ''' <summary>
    ''' Exchange form of a payment order. It follows the same import sequence as ReceivedService,
    ''' but it has no row list, and ISN is an output filled in after storing.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    <ComVisible(True)>
    <Guid("A773B1FF-1968-4611-BD19-08D4D01C67B5")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class PayOrd

        Inherits ExchangeBaseDoc

#Region "Public Properties"
        <DataMember(IsRequired:=True, Order:=0), DateValidator(False)>
        Public Property DocumentDate As DateTime

        <DataMember(IsRequired:=True, Order:=1), StringValidator(13, True)>
        Public Property DocumentNumber As String = String.Empty

        <DataMember(IsRequired:=False, Order:=2), StringValidator(12)>
        Public Property CorrSyntAcc As String = String.Empty

        <DataMember(IsRequired:=True, Order:=3), StringValidator(255, True)>
        Public Property PayerName As String = String.Empty

        <DataMember(IsRequired:=True, Order:=4), StringValidator(22, True)>
        Public Property PayerSettlementAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=5), StringValidator(20)>
        Public Property PayerTaxCode As String = String.Empty

        <DataMember(IsRequired:=True, Order:=6), StringValidator(255, True)>
        Public Property ReceiverName As String = String.Empty

        <DataMember(IsRequired:=True, Order:=7), StringValidator(22, True)>
        Public Property ReceiverSettlementAccount As String = String.Empty

        <DataMember(IsRequired:=False, Order:=8), StringValidator(20)>
        Public Property ReceiverTaxCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=9), StringValidator(3)>
        Public Property CurrencyCode As String = String.Empty

        <DataMember(IsRequired:=True, Order:=10), NumberValidator(16, 2, True)>
        Public Property Amount As Decimal

        <DataMember(IsRequired:=True, Order:=11), NumberValidator(16, 2, True)>
        Public Property AmountNCC As Decimal

        <DataMember(IsRequired:=False, Order:=12), StringValidator(12)>
        Public Property PartnerCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=13), StringValidator(255, True)>
        Public Property PaymentAim As String = String.Empty

        <DataMember(IsRequired:=False, Order:=14), StringValidator(12)>
        Public Property AnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=15), StringValidator(12)>
        Public Property AnalyticGroup2 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=16), DateValidator(False)>
        Public Property TransactionDate As Nullable(Of DateTime)

        ''' <summary>
        ''' Not copied to the business object by InitializeDocument, so any incoming value is
        ''' ignored on import and overwritten by Import.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=17), StringValidator(38)>
        Public Property ISN As String = String.Empty

#End Region

        <ComVisible(False)>
        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
            Dim sr As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)
            Dim BOS = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New QuataVik.Accountant.BusinessObjects.PayOrd(BOS)
            InitializeDocument(doc)
            StoreDocument(BOS, doc, sr, False)
            ' Runs after StoreDocument, so the caller reads the ISN of the stored document from
            ' this object once Import returns.
            ISN = doc.ISN.ToString()
        End Sub

        ''' <summary>
        ''' A straight field copy with renames such as PayerSettlementAccount to PayerSettlAcc,
        ''' Amount to Summ and TransactionDate to TransDate. ISN is deliberately left out.
        ''' </summary>
        Private Sub InitializeDocument(doc As QuataVik.Accountant.BusinessObjects.PayOrd)

            doc.DocDate = DocumentDate
            doc.DocNum = DocumentNumber
            doc.CorrSyntAcc = CorrSyntAcc
            doc.PayerName = PayerName
            doc.PayerSettlAcc = PayerSettlementAccount
            doc.PayerTaxCode = PayerTaxCode
            doc.ReceiverName = ReceiverName
            doc.ReceiverSettlAcc = ReceiverSettlementAccount
            doc.ReceiverTaxCode = ReceiverTaxCode
            doc.CurrCode = CurrencyCode
            doc.Summ = Amount
            doc.SummNCC = AmountNCC
            doc.PartnerCode = PartnerCode
            doc.PaymentAim = PaymentAim
            doc.AnalyticGroup1 = AnalyticGroup1
            doc.AnalyticGroup2 = AnalyticGroup2
            doc.TransDate = TransactionDate

        End Sub

    End Class

    ''' <summary>
    ''' Specification row for material income, with its own data-contract order. Nothing in this
    ''' file reads it. Like the classes above, its initializers do not run under
    ''' DataContractSerializer.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    <ComVisible(True)>
    <Guid("3B699208-AC6B-4361-B2AC-25491AACD05A")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class MTIncomeSpecificationRow

        <DataMember(IsRequired:=True, Order:=0), StringValidator(20, True)>
        Public Property Code As String = String.Empty

        <DataMember(IsRequired:=True, Order:=1), NumberValidator(14, 4, True)>
        Public Property Quantity As Decimal

        <DataMember(IsRequired:=False, Order:=2), NumberValidator(18, 4)>
        Public Property InitialPrice As Decimal

        <DataMember(IsRequired:=False, Order:=3), NumberValidator(6, 2)>
        Public Property Discount As Decimal

        <DataMember(IsRequired:=True, Order:=4), NumberValidator(18, 4, True)>
        Public Property Price As Decimal

        <DataMember(IsRequired:=False, Order:=5), NumberValidator(16, 2, True)>
        Public Property Amount As Decimal

        <DataMember(IsRequired:=True, Order:=6), StringValidator(12, True)>
        Public Property Account As String = String.Empty

        <DataMember(IsRequired:=True, Order:=8)>
        Public Property VAT As Boolean = False

        ''' <summary>
        ''' Starts at -1 when created with New. A deserialized row that omits RowID gets the Integer
        ''' default of 0 instead, because the initializer is skipped.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=9)>
        Public Property RowID As Integer = -1

    End Class

End Namespace
