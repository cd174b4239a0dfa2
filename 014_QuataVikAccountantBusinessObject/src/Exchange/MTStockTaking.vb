' Carries a stock-taking document across the service boundary as a data contract and turns it into
' a business object. Import builds a store request from the mode, validates the attributes,
' creates the business object, copies header fields and specification rows into it in
' InitializeDocument, then passes it to StoreDocument. Validation runs before the business object
' is created, so copying starts only after DoAttributeValidations returns. The DataMember Order
' values fix the element sequence in the message, header fields first and the specification list
' last.
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports QuataVik.Core.Exchange
Imports QuataVik.Core

Namespace Exchange

    <DataContract(Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class MTStockTaking
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' These empty-string defaults hold only for instances built in code.
        ''' DataContractSerializer does not run constructors when it deserializes, so an incoming
        ''' message that omits an optional string leaves that property Nothing.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            Me.Storage = String.Empty
            MTGroup = String.Empty
            Comment = String.Empty
            CommissionHeadName = String.Empty
            CommissionHeadPosition = String.Empty
            CommissionMember1Name = String.Empty
            CommissionMember1Position = String.Empty
            CommissionMember2Name = String.Empty
            CommissionMember2Position = String.Empty
        End Sub

#Region "Data"
#Region "Attributes"
        ''' <summary>
        ''' IsRequired only demands that the element be present in the message; any content rules
        ''' come from the validator attribute beside it.
        ''' </summary>
        <DataMember(Order:=0, IsRequired:=True)> _
        <StringValidator(13, True, TrimMode.All)> _
        Public Property DocumentNumber As [String]

        <DataMember(Order:=1, IsRequired:=True)> _
        <DateValidator(False)> _
        Public Property DocumentDate As Date

        <DataMember(Order:=2, IsRequired:=True)> _
        <StringValidator(3, True, TrimMode.All)> _
        Public Property Storage As [String]

        ''' <summary>
        ''' Optional header fields pair IsRequired False with False as the validator's second
        ''' argument, unlike DocumentNumber and Storage.
        ''' </summary>
        <DataMember(Order:=3, IsRequired:=False)> _
        <StringValidator(5, False, TrimMode.All)> _
        Public Property MTGroup As [String]

        <DataMember(Order:=4, IsRequired:=False)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property Comment As [String]

        <DataMember(Order:=5, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionHeadName As [String]

        <DataMember(Order:=6, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionHeadPosition As [String]

        <DataMember(Order:=7, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionMember1Name As [String]

        <DataMember(Order:=8, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionMember1Position As [String]

        <DataMember(Order:=9, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionMember2Name As [String]

        <DataMember(Order:=10, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionMember2Position As [String]

#End Region

        ''' <summary>
        ''' No IsRequired is given, so it defaults to False; a missing list arrives as Nothing, and
        ''' InitializeDocument then adds no rows.
        ''' </summary>
        <DataMember(Order:=11)> _
        Public Property Specification As List(Of MTStockTakingSpecificationRow)

#End Region

        ''' <summary>
        ''' The mode is used only by CreateStoreRequest. The DirectCast throws InvalidCastException
        ''' if the server passed in is not a BusinessObjectsServer.
        ''' </summary>
        Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As ImportMode)
            Dim sr As QuataVik.Core.StoreRequest = CreateStoreRequest(mode)

            ' The flag is True when the request makes a draft or this instance is marked deleted,
            ' and the call happens before any business object exists.
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New QuataVik.Accountant.BusinessObjects.MTStockTaking(bos)
            InitializeDocument(bos, doc)
            ' The last argument is False here and in QWIncome, but True in QWOFF.
            StoreDocument(bos, doc, sr, False)
        End Sub

        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As QuataVik.Accountant.BusinessObjects.MTStockTaking)
            With doc
                .DocDate = Me.DocumentDate
                .DocNum = Me.DocumentNumber

                .Storage = Me.Storage
                .MTGroup = Me.MTGroup
                .Comment = Me.Comment
                .CommissionHeadName = Me.CommissionHeadName
                .CommissionHeadPosition = Me.CommissionHeadPosition
                .CommissionMember1Name = Me.CommissionMember1Name
                .CommissionMember1Position = Me.CommissionMember1Position
                .CommissionMember2Name = Me.CommissionMember2Name
                .CommissionMember2Position = Me.CommissionMember2Position

                ' RowNum is zero-based, so three rows get 0, 1 and 2. Because the counter is a
                ' Short, with default overflow checking the increment after the 32768th row throws
                ' OverflowException.
                Dim rowNumber As Short = 0
                If Me.Specification IsNot Nothing Then
                    For Each row In Me.Specification
                        ' The estimated values from the message fill AccQuantity and AccSumma.
                        ' VarianceQuantity is copied as sent rather than computed from the two
                        ' quantities.
                        .MTList.Add(New QuataVik.Accountant.BusinessObjects.MTStockTaking.MTStockTakingSpecificationRow(doc) With {
                                    .MTCode = row.MTCode,
                                    .AccQuantity = row.EstimatedQuantity,
                                    .ActualQuantity = row.ActualQuantity,
                                    .VarianceQuantity = row.VarianceQuantity,
                                    .AccSumma = row.EstimatedAmount,
                                    .ActualSumma = row.ActualAmount,
                                    .RowNum = rowNumber
                            })
                        rowNumber += 1
                    Next
                End If
            End With
        End Sub
    End Class
End Namespace
