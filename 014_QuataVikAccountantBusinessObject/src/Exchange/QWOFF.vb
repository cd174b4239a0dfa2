' Describes a write-off document exchanged as a data contract and imports it as a business object.
' Import creates the store request, validates the attributes, builds the business object, copies
' header fields and specification rows, then calls StoreDocument. It passes True as
' StoreDocument's last argument, where the stock-taking and income importers pass False. Each
' incoming row becomes a row of the business object's QWList with a running zero-based RowID.
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Web.Services.Protocols
Imports QuataVik.Core.Exchange
Imports QuataVik.Core

Namespace Exchange

    <DataContract(Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class QWOFF
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' Only instances created in code get these empty strings. Deserialization skips the
        ''' constructor, so omitted optional strings arrive as Nothing.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            Comment = String.Empty
            DepartmentCode = String.Empty
            EmployeeCode = String.Empty
            AnalyticGroup1 = String.Empty
            AnalyticGroup2 = String.Empty
        End Sub

#Region "Data"
#Region "Attributes"
        <DataMember(Order:=0, IsRequired:=True)> _
        <StringValidator(13, True, TrimMode.All)> _
        Public Property DocumentNumber As [String]

        <DataMember(Order:=1, IsRequired:=True)> _
        <DateValidator(False)> _
        Public Property DocumentDate As Date

        <DataMember(Order:=2, IsRequired:=False)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property Comment As [String]

        ''' <summary>
        ''' DepartmentCode and EmployeeCode are mandatory in the message, but InitializeDocument
        ''' stores them as the business object's Department and ResponsePersonCode.
        ''' </summary>
        <DataMember(Order:=3, IsRequired:=True)> _
        <StringValidator(3, True, TrimMode.All)> _
        Public Property DepartmentCode As [String]

        <DataMember(Order:=4, IsRequired:=True)> _
        <StringValidator(12, True, TrimMode.All)> _
        Public Property EmployeeCode As [String]

        <DataMember(Order:=5, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup1 As [String]

        <DataMember(Order:=6, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup2 As [String]

#End Region

        ''' <summary>
        ''' This list is optional. When it is absent, no rows are added and MaxRowId is not
        ''' assigned.
        ''' </summary>
        <DataMember(Order:=7, IsRequired:=False)> _
        Public Property Specification As List(Of QWOffSpecificationRow)

#End Region

        Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As ImportMode)
            Dim sr As QuataVik.Core.StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New QuataVik.Accountant.BusinessObjects.QWOff(bos)
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, sr, True)
        End Sub

        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As QuataVik.Accountant.BusinessObjects.QWOff)
            With doc
                .DocNum = Me.DocumentNumber
                .DocDate = Me.DocumentDate
                .Department = Me.DepartmentCode
                .ResponsePersonCode = Me.EmployeeCode
                .AnalyticGroup1 = Me.AnalyticGroup1
                .AnalyticGroup2 = Me.AnalyticGroup2
                .Comment = Me.Comment

                ' RowID counts from zero and MaxRowId ends as the row count. For example, two rows
                ' give RowIDs 0 and 1 and a MaxRowId of 2.
                Dim rowNumber As Integer = 0
                If Me.Specification IsNot Nothing Then
                    For Each row In Me.Specification
                        ' PartyMethod is always set to the AutoSelection resource, so the
                        ' PartyMethod sent in the row is not read here. ExpenseMethod is copied as
                        ' sent, and Amount is copied into Summa.
                        .QWList.Add(New QuataVik.Accountant.BusinessObjects.QWOff.QWOffSpecificationRow(doc) With {
                                    .MTCode = row.MTCode,
                                    .Quantity = row.Quantity,
                                    .PartyMethod = QuataVik.Core.Resources.AutoSelection,
                                    .ExpenseMethod = row.ExpenseMethod,
                                    .Summa = row.Amount,
                                    .RowID = rowNumber
                            })
                        rowNumber += 1
                    Next
                    .MaxRowId = rowNumber
                End If
            End With
        End Sub
    End Class
End Namespace
