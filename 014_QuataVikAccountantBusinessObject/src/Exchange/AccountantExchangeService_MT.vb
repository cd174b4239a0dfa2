' Data contracts for exchanging material income documents, with a header and specification rows.
' MTIncomeRem.Import builds a store request from the import mode and runs attribute validation. It
' then casts the server to BusinessObjectsServer, creates a business-object MTIncomeRem, copies
' the header and rows into it, and stores it. QWIncomeRemSpecificationRow is a second row shape
' that carries a department and a responsible person instead of storage, VAT and account.
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.Exchange.Service

Namespace Exchange

    ''' <summary>
    ''' The contract namespace is part of the wire format, so clients must use the same namespace
    ''' string to deserialize these types.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class MTIncomeRemSpecificationRow
        ''' <summary>
        ''' Order fixes the element sequence in serialized XML, and IsRequired:=True members make
        ''' deserialization fail when their element is absent.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=0), StringValidator(3, True, TrimMode.All)> Public Property Storage As String = String.Empty
        <DataMember(IsRequired:=True, Order:=1), StringValidator(20, True, TrimMode.All)> Public Property Code As String = String.Empty
        <DataMember(IsRequired:=True, Order:=2), NumberValidator(14, 4, True, False)> Public Property Quantity As Decimal
        <DataMember(IsRequired:=True, Order:=3), NumberValidator(18, 4, True, False)> Public Property Price As Decimal
        <DataMember(IsRequired:=True, Order:=4), NumberValidator(16, 2, True, False)> Public Property Amount As Decimal
        ''' <summary>
        ''' VATAmount is optional, so when the element is missing it stays at the Decimal default of
        ''' 0 and is copied as 0.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=5), NumberValidator(16, 2, False, False)> Public Property VATAmount As Decimal
        <DataMember(IsRequired:=True, Order:=6), StringValidator(12, True, TrimMode.All)> Public Property Account As String = String.Empty
    End Class

    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class MTIncomeRem
        Inherits ExchangeBaseDoc

        <DataMember(IsRequired:=True, Order:=0), StringValidator(13, True, TrimMode.All)> Public Property DocumentNumber As String = String.Empty
        <DataMember(IsRequired:=True, Order:=1), DateValidator(False)> Public Property DocumentDate As Date
        <DataMember(IsRequired:=False, Order:=2), StringValidator(3, False, TrimMode.All)> Public Property Storage As String = String.Empty
        <DataMember(IsRequired:=False, Order:=3), StringValidator(12, False, TrimMode.All)> Public Property PartnerCode As String = String.Empty
        <DataMember(IsRequired:=False, Order:=4), StringValidator(12, False, TrimMode.All)> Public Property AnalyticGroup1 As String = String.Empty
        <DataMember(IsRequired:=False, Order:=5), StringValidator(12, False, TrimMode.All)> Public Property AnalyticGroup2 As String = String.Empty
        <DataMember(IsRequired:=False, Order:=6), StringValidator(255, False, TrimMode.All)> Public Property Comment As String = String.Empty
        ''' <summary>
        ''' The list has no initializer, so it is Nothing when the element is omitted.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=7)> Public Property Specification As List(Of MTIncomeRemSpecificationRow)

        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            Dim request As StoreRequest = CreateStoreRequest(mode)
            ' Validation runs before any business object is created. Its flag is True when the
            ' request makes a draft or this document is marked deleted.
            DoAttributeValidations(request.MakeDraft OrElse IsDeleted)
            ' DirectCast throws InvalidCastException when the server passed in is not a
            ' BusinessObjectsServer.
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New BusinessObjects.MTIncomeRem(bos)
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, request, False)
        End Sub

#Region " InitializeDocument MTIncomeRem "
        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As BusinessObjects.MTIncomeRem)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                ' Me makes clear that the value comes from this exchange object and not from the
                ' With target doc.
                .Storage = Me.Storage
                .PartnerCode = PartnerCode
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .Comment = Comment
                ' Row IDs are zero-based and sequential. For example, three rows get IDs 0, 1 and
                ' 2, and MaxRowId becomes 3.
                Dim rowID As Integer = 0
                ' With no Specification, no rows are added and MaxRowId is left as it is.
                If Specification IsNot Nothing Then
                    For Each row In Specification
                        ' Fields are renamed on the way in: Code becomes MTCode, Price becomes
                        ' Cost, Amount becomes Summa, VATAmount becomes VATSumma and Account
                        ' becomes SyntAcc. Each row keeps its own Storage apart from the header's.
                        .MTList.Add(New BusinessObjects.MTIncomeRem.MTIncomeRemSpecificationRow(doc) With {.Storage = row.Storage, .MTCode = row.Code, .Quantity = row.Quantity,
                                                                                            .Cost = row.Price, .Summa = row.Amount, .VATSumma = row.VATAmount, .SyntAcc = row.Account,
                                                                                            .RowID = rowID})
                        rowID += 1
                    Next
                    .MaxRowId = rowID
                End If
            End With
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' No code in this file builds a document from these rows.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class QWIncomeRemSpecificationRow
        <DataMember(IsRequired:=False, Order:=0), StringValidator(3, True, TrimMode.All)> Public Property Department As String = String.Empty
        <DataMember(IsRequired:=True, Order:=1), StringValidator(12, True, TrimMode.All)> Public Property MTResponsiblePerson As String = String.Empty
        <DataMember(IsRequired:=True, Order:=2), StringValidator(20, True, TrimMode.All)> Public Property Code As String = String.Empty
        <DataMember(IsRequired:=True, Order:=3), NumberValidator(14, 4, True, False)> Public Property Quantity As Decimal
        <DataMember(IsRequired:=True, Order:=4), NumberValidator(18, 4, True, False)> Public Property Price As Decimal
        <DataMember(IsRequired:=True, Order:=5), NumberValidator(16, 2, True, False)> Public Property Amount As Decimal
    End Class

End Namespace
