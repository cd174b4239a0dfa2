' Takes an MT complectation document in through data-contract serialization or COM and imports it
' into the business layer. Callers fill the header and add rows through AddRow, or a deserialized
' Specification list supplies them. Import builds a request for the mode and runs attribute
' validation. InitializeDocument then copies the header and rows into a new
' BusinessObjects.MTComplectation, and StoreDocument receives that object. Row IDs are assigned
' during that copy, so the order of Specification decides them.
Imports System.Runtime.InteropServices
Imports QuataVik.Core

Namespace Exchange
    ''' <summary>
    ''' The fixed Guid sets the COM class identity. With AutoDual, COM sees members in declaration
    ''' order, so reordering or inserting properties changes the interface that compiled COM clients
    ''' use.
    ''' </summary>
    <ComVisible(True), Guid("6AAE97CA-734D-4347-ADFF-0628BCF95A2F"), ClassInterface(ClassInterfaceType.AutoDual)>
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.softvendor.example/Accountant/6.0")>
    Public Class MTComplectationSpecificationRow
        ''' <summary>
        ''' With DataContractSerializer, a required member that is missing makes deserialization
        ''' fail, and members are emitted by Order. Property initializers such as String.Empty do
        ''' not run on deserialization, so an omitted optional string stays Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=0)> <StringValidator(1, True)> Public Property ItemType As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=10)> <StringValidator(Length:=20, IsRequired:=True)> Public Property ItemCode As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=20)> <NumberValidator(14, 4, True, False)> Public Property Quantity As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=30)> <NumberValidator(16, 2, False, False)> Public Property Amount As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=40)> <StringValidator(Length:=12)> Public Property SyntAccount As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=50)> <StringValidator(Length:=1)> Public Property ExpenseMethod As String = String.Empty
        ''' <summary>
        ''' This value is accepted and validated, but InitializeDocument never copies it; every
        ''' imported row gets Core.Resources.AutoSelection instead.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=60)> <StringValidator(Length:=19)> Public Property PartyMethod As String = String.Empty
    End Class

    <ComVisible(True), Guid("71E8B2EF-A6AC-4337-978B-F4A331BB29B0"), ClassInterface(ClassInterfaceType.AutoDual)>
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.softvendor.example/Accountant/6.0")>
    Public Class MTComplectation
        Inherits Exchange.ExchangeBaseDoc
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=0)> <StringValidator(Length:=13, IsRequired:=True)> Public Property DocumentNumber As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=10)> <DateValidator(False)> Public Property DocumentDate As Date
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=20)> <StringValidator(Length:=20, IsRequired:=True)> Public Property MTComplectCode As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=30)> <StringValidator(Length:=3)> Public Property StorageExpense As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=40)> <StringValidator(Length:=3, IsRequired:=True)> Public Property StorageIncome As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=50)> <StringValidator(Length:=255)> Public Property Comment As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=60)> <NumberValidator(14, 4, True, False)> Public Property Quantity As Decimal
        <System.Runtime.Serialization.DataMember(isRequired:=True, order:=70)> <StringValidator(Length:=12, IsRequired:=True)> Public Property ComplectSyntAccount As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=80)> <StringValidator(Length:=12)> Public Property TransitSyntAccount As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=90)> <StringValidator(Length:=12)> Public Property AnalyticGroup1 As String = String.Empty
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=100)> <StringValidator(Length:=12)> Public Property AnalyticGroup2 As String = String.Empty
        ''' <summary>
        ''' The list has no initializer and is not required, so it is Nothing until AddRow runs or
        ''' the element arrives. Both InitializeDocument and AddRow allow for that.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(isRequired:=False, order:=110)> Public Property Specification As List(Of MTComplectationSpecificationRow)

        ''' <summary>
        ''' The request for the mode is created before validation, and the business object is built
        ''' and filled only afterwards. DirectCast throws InvalidCastException when bosBase is not a
        ''' BusinessObjectsServer.
        ''' </summary>
        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            Dim request As Core.StoreRequest
            request = CreateStoreRequest(mode)
            DoAttributeValidations(False)
            Dim bos As BusinessObjectsServer
            bos = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As BusinessObjects.MTComplectation
            doc = New BusinessObjects.MTComplectation(bos)
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, request, True)
        End Sub

        ''' <summary>
        ''' Maps exchange names onto business-object names and copies the values unchanged:
        ''' DocumentNumber becomes DocNum, ComplectSyntAccount becomes ComplectSyntAcc, and a row's
        ''' Amount becomes Summa.
        ''' </summary>
        Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.MTComplectation)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                .MTComplectCode = MTComplectCode
                .StorageIncome = StorageIncome
                .StorageExpense = StorageExpense
                .Quantity = Quantity
                .ComplectSyntAcc = ComplectSyntAccount
                .TransitSyntAcc = TransitSyntAccount
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .Comment = Comment
                ' RowID is zero-based and follows list order, so MaxRowId ends equal to the row
                ' count, one past the last RowID. Three rows get RowIDs 0, 1 and 2, with MaxRowId
                ' 3. An empty list gives MaxRowId 0, and a Nothing list leaves MaxRowId untouched.
                Dim rowId As Integer = 0
                If Specification IsNot Nothing Then
                    For Each invoiceSpec In Specification
                        Dim row As BusinessObjects.MTComplectation.MTComplectationSpecificationRow
                        row = New BusinessObjects.MTComplectation.MTComplectationSpecificationRow(doc) With {
                            .ItemType = invoiceSpec.ItemType,
                            .ItemCode = invoiceSpec.ItemCode,
                            .Quantity = invoiceSpec.Quantity,
                            .SyntAcc = invoiceSpec.SyntAccount,
                            .PartyMethod = Core.Resources.AutoSelection,
                            .ExpenseMethod = invoiceSpec.ExpenseMethod,
                            .Summa = invoiceSpec.Amount,
                            .RowID = rowId
                        }
                        .ComplectPartsList.Add(row)
                        rowId += 1
                    Next
                    .MaxRowId = rowId
                End If

                ' Inside the With block, .Extension belongs to the business document and the bare
                ' Extension belongs to this exchange object. The extension data is copied into the
                ' document after the rows.
                If .HasExtension Then .Extension.FromExchange(Extension, False)
            End With
        End Sub
        ''' <summary>
        ''' Creates the list on first use, so callers, COM ones included, can add rows without
        ''' allocating it. The new empty row is returned for the caller to fill.
        ''' </summary>
        Public Function AddRow() As MTComplectationSpecificationRow
            If Specification Is Nothing Then
                Specification = New List(Of MTComplectationSpecificationRow)
            End If
            Dim returnValue As New MTComplectationSpecificationRow
            Specification.Add(returnValue)
            Return returnValue
        End Function
    End Class
End Namespace
