' Defines the exchange form of a decomplectation document and its specification rows, and imports
' it into the accountant business object of the same name. Import creates a store request from the
' mode, runs attribute validation, builds a new business object, fills its header and parts list
' through InitializeDocument, and stores it. Each MTDecomplectationSpecificationRow becomes one
' entry in ComplectPartsList, carrying its code, quantity, price part, amount part and account,
' numbered in list order.
Imports QuataVik.Core.BusinessObjectsDataTransfer
Imports QuataVik.Core.Exchange.Attributes
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Namespace Exchange
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class MTDecomplectationSpecificationRow
        ''' <summary>
        ''' Only the two string members get defaults; Quantity, PricePart and AmountPart keep the
        ''' Decimal default of zero.
        ''' </summary>
        Public Sub New()
            Code = String.Empty
            Account = String.Empty
        End Sub

        <DataMember(IsRequired:=True, Order:=0), StringValidator(20)> _
    Public Property Code As String

        <DataMember(IsRequired:=True, Order:=1), NumberValidator(14, 4, True, False)> _
    Public Property Quantity As Decimal

        <DataMember(IsRequired:=False, Order:=2), NumberValidator(15, 3, False)> _
        Public Property PricePart As Decimal

        <DataMember(IsRequired:=False, Order:=3), NumberValidator(15, 3, False)> _
        Public Property AmountPart As Decimal

        <DataMember(IsRequired:=True, Order:=4), StringValidator(12)> _
        Public Property Account As String

    End Class

    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class MTDecomplectation
        Inherits ExchangeBaseDoc
        ''' <summary>
        ''' Blanks every string member so an instance built in code has no Nothing strings;
        ''' DocumentDate and Quantity keep their type defaults, and Specification stays Nothing
        ''' until assigned.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            StorageExpense = String.Empty
            StorageIncome = String.Empty
            MTComplectCode = String.Empty
            TransitSyntAccount = String.Empty
            AnalyticGroup1 = String.Empty
            AnalyticGroup2 = String.Empty
            Comment = String.Empty
            PartyMethod = String.Empty
        End Sub

        <DataMember(IsRequired:=True, Order:=0), StringValidator(13)> _
        Public Property DocumentNumber As String

        <DataMember(IsRequired:=True, Order:=1), DateValidator(False)> _
        Public Property DocumentDate As Date

        <DataMember(IsRequired:=False, Order:=2), StringValidator(3, False)> _
        Public Property StorageExpense As String

        <DataMember(IsRequired:=True, Order:=3), StringValidator(3)> _
        Public Property StorageIncome As String

        <DataMember(IsRequired:=True, Order:=4), StringValidator(20)> _
        Public Property MTComplectCode As String

        <DataMember(IsRequired:=True, Order:=5), NumberValidator(14, 4, True, False)> _
        Public Property Quantity As Decimal

        <DataMember(IsRequired:=False, Order:=6), StringValidator(12, False)> _
        Public Property TransitSyntAccount As String

        <DataMember(IsRequired:=False, Order:=7), StringValidator(12, False)> _
        Public Property AnalyticGroup1 As String

        <DataMember(IsRequired:=False, Order:=8), StringValidator(12, False)> _
        Public Property AnalyticGroup2 As String

        <DataMember(IsRequired:=False, Order:=9), StringValidator(255, False)> _
        Public Property Comment As String

        <DataMember(IsRequired:=False, Order:=10), StringValidator(19, False)> _
        Public Property PartyMethod As String

        ''' <summary>
        ''' Nothing is accepted: InitializeDocument then adds no parts and leaves MaxRowID as the
        ''' business object had it.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=11)> _
        Public Property Specification As List(Of MTDecomplectationSpecificationRow)

        ''' <summary>
        ''' Unlike InvoiceForPay.Import, nothing is read back from the business object after
        ''' StoreDocument and no attachments are handled.
        ''' </summary>
        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            Dim sr As Core.StoreRequest = CreateStoreRequest(mode)
            ' Validation must come first, because once StoreDocument runs the business object has
            ' already been handed the unchecked values.
            DoAttributeValidations(sr.MakeDraft OrElse Me.IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New QuataVik.Accountant.BusinessObjects.MTDecomplectation(bos)
            InitializeDocument(bos, doc)
            Me.StoreDocument(bos, doc, sr, True)
        End Sub

        ''' <summary>
        ''' Copies header members one to one onto the business object's shorter names, for example
        ''' TransitSyntAccount onto TransitSyntAcc; bos is accepted but not used here.
        ''' </summary>
        Private Overloads Sub InitializeDocument(ByVal bos As BusinessObjectsServer,ByVal doc As QuataVik.Accountant.BusinessObjects.MTDecomplectation)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                .MTComplectCode = MTComplectCode
                .StorageIncome = StorageIncome
                .StorageExpense = StorageExpense
                .Quantity = Quantity
                .Comment = Comment
                .TransitSyntAcc = TransitSyntAccount
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .PartyMethod = Core.Resources.AutoSelection
                ' Parts are numbered in received order: two rows get RowIDs 0 and 1 and MaxRowID
                ' becomes 2, while an empty list sets MaxRowID to 0.
                Dim rowID As Integer = 0
                If Specification IsNot Nothing Then
                    For Each row In Specification
                        ' Each row is constructed with the parent document and maps AmountPart
                        ' onto SummaPart and Account onto SyntAcc.
                        .ComplectPartsList.Add(New QuataVik.Accountant.BusinessObjects.MTDecomplectation.MTDecomplectationSpecificationRow(doc) With _
                        {.MTCode = row.Code, _
                         .Quantity = row.Quantity, _
                         .PricePart = row.PricePart, _
                         .SummaPart = row.AmountPart, _
                         .SyntAcc = row.Account, _
                         .RowID = rowID})
                        rowID += 1
                    Next
                    .MaxRowID = rowID
                End If
            End With
        End Sub

    End Class
End Namespace
