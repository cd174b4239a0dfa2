' Extends the MTIncome exchange contract with a department and an employee code, and imports the
' result as an income business object. Import follows the same sequence as the other exchange
' documents: store request, attribute validation, business object creation, field copy, then
' StoreDocument. InitializeDocument reads its own two fields and also the inherited header, row
' and signature fields, so renaming a member of MTIncome breaks this mapping too. The class is
' also exposed to COM with a fixed GUID.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports QuataVik.Core.Exchange
Imports QuataVik.Core

Namespace Exchange
    ''' <summary>
    ''' AutoDual generates a dual class interface whose layout follows the public members. The fixed
    ''' Guid keeps the COM class identifier stable across builds.
    ''' </summary>
    <ComVisible(True)> _
    <Guid("30979E92-CA15-483D-9313-0FBCFE319816")> _
    <ClassInterface(ClassInterfaceType.AutoDual)> _
    <DataContract(Namespace:="http://www.vendor.example/Accountant/6.0")> _
    Public Class QWIncome
        Inherits MTIncome

        Public Sub New()
            Me.Department = String.Empty
            EmployeeCode = String.Empty
        End Sub

        ''' <summary>
        ''' DataContractSerializer writes base-class members before derived ones, so these two
        ''' fields follow every inherited member whatever their Order numbers.
        ''' </summary>
        <DataMember(Order:=33, IsRequired:=True)>
        <StringValidator(3, True, TrimMode.All)> _
        Public Property Department As [String]

        <DataMember(Order:=34, IsRequired:=True)>
        <StringValidator(12, True, TrimMode.All)> _
        Public Property EmployeeCode As [String]

        Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As ImportMode)
            Dim sr As QuataVik.Core.StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New QuataVik.Accountant.BusinessObjects.QWIncome(bos)
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, sr, False)
        End Sub

        ''' <summary>
        ''' EmployeeCode is stored in ResponsePersonCode and IncomeType in QWIncomeType. Rows use
        ''' the MTIncome row type, with Price mapped to Cost and Account mapped to SyntAcc.
        ''' </summary>
        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As QuataVik.Accountant.BusinessObjects.QWIncome)
            With doc
                .DocNum = Me.DocumentNumber
                .DocDate = Me.DocumentDate
                .Department = Me.Department
                .ResponsePersonCode = Me.EmployeeCode
                .CurrCode = Me.CurrencyCode
                .CurrExChngRate = Me.CurrencyExchangeRate
                .CurrExChngBase = Me.CurrencyExchangeBase

                .PartnerCode = Me.PartnerCode
                .PartnerName = Me.PartnerName
                .PartnerSyntAcc = Me.PartnerAccount
                .PrePaymentSyntAcc = Me.PrePaymentAccount
                .AnalyticGroup1 = Me.AnalyticGroup1
                .AnalyticGroup2 = Me.AnalyticGroup2

                .InvoiceNumber = Me.InvoiceNumber
                .InvoiceDate = Me.InvoiceDate
                .Comment = Me.Comment
                .QWIncomeType = Me.IncomeType
                .VATType = Me.VATType
                .IncludeVATInCost = Me.IncludeVATInCost

                ' RowID is zero-based and MaxRowId ends as the row count: three rows get 0, 1 and
                ' 2, and MaxRowId becomes 3. With no specification, MaxRowId is left untouched.
                Dim rowNumber As Integer = 0
                If Me.Specification IsNot Nothing Then
                    For Each row In Me.Specification
                        .MTList.Add(New QuataVik.Accountant.BusinessObjects.MTIncome.MTIncomeSpecificationRow(doc) With {
                                    .MTCode = row.Code,
                                    .Quantity = row.Quantity,
                                    .Cost = row.Price,
                                    .VAT = row.VAT,
                                    .Summa = row.Amount,
                                    .SyntAcc = row.Account,
                                    .RowID = rowNumber
                            })
                        rowNumber += 1
                    Next
                    .MaxRowId = rowNumber
                End If

                .SummVAT = Me.AmountVAT
                .Trust = Me.Trust
                .Mediator = Me.Mediator
                .Machine = Me.Machine
                .Chief = Me.ChiefAccountant
                .Allower = Me.Allower
                .Response = Me.Response

                ' A blank or whitespace ISN leaves the business object's own identifier unchanged.
                ' Any other value must parse as a GUID, or the Guid constructor throws
                ' FormatException.
                If Not String.IsNullOrWhiteSpace(Me.ISN) Then
                    .OverWriteISN_OnlyForConvert = New Guid(Me.ISN)
                End If
            End With
        End Sub

    End Class

End Namespace
