' Exposes a MemOrder document both to COM clients, through a fixed Guid and a dual class
' interface, and to the data contract format, then stores it through the accountant business
' layer. Import builds a store request, validates the attributes, fills a new
' BusinessObjects.MemOrder through InitializeDocument and stores it. It then writes the stored
' document's ISN back into this object. AddRow appends rows to ManualEntriesList.
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports System.Runtime.InteropServices

Namespace Exchange

    ''' <summary>
    ''' Կարգադրագիր
    ''' </summary>
    <ComVisible(True)> _
    <Guid("0AEC83E9-044D-49E8-A8F1-EB3351F6B89C")> _
    <ClassInterface(ClassInterfaceType.AutoDual)> _
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Partial Public Class MemOrder
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' Strings start empty for objects created directly, including through COM; deserialization
        ''' skips this constructor.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            Comment = String.Empty
            CurrencyCode = String.Empty
            AnalyticGroup1 = String.Empty
            AnalyticGroup2 = String.Empty
            ISN = String.Empty
        End Sub


        <DataMember(Order:=0, IsRequired:=False)> _
        <StringValidator(13, False, TrimMode.All)> _
        Public Property DocumentNumber As String

        <DataMember(Order:=1, IsRequired:=True)> _
        <DateValidator(False)> _
        Public Property DocumentDate As DateTime

        <DataMember(Order:=2, IsRequired:=False)> _
        <NumberValidator(16, 2, False, True)> _
        Public Property Amount As Decimal

        <DataMember(Order:=3, IsRequired:=False)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property Comment As String

        <DataMember(Order:=4, IsRequired:=False)> _
        <StringValidator(3, False, TrimMode.All)> _
        Public Property CurrencyCode As String

        <DataMember(Order:=5, IsRequired:=False)> _
        <NumberValidator(11, 4, False, False)> _
        Public Property CurrencyExchangeRate As Decimal

        <DataMember(Order:=6, IsRequired:=False)> _
        <NumberValidator(5, 0, False, False)> _
        Public Property CurrencyExchangeBase As Decimal

        <DataMember(Order:=7, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup1 As String

        <DataMember(Order:=8, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property AnalyticGroup2 As String

        <DataMember(Order:=9, IsRequired:=False)> _
        <StringValidator(38, False, TrimMode.All)> _
        Public Property ISN As String


        ''' <summary>
        ''' ComVisible(False) keeps this member out of the class's COM interface.
        ''' </summary>
        <ComVisible(False)> _
        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            Dim sr = CreateStoreRequest(mode)
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)

            Dim bos As BusinessObjectsServer = bosBase
            Dim doc As New BusinessObjects.MemOrder(bos)
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, sr, False)
            ' ISN is read back after StoreDocument, so callers see the stored document's ISN as a
            ' string. Before import, ISN holds whatever the input supplied.
            ISN = doc.ISN.ToString()
        End Sub

        Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.MemOrder)
            doc.DocNum = DocumentNumber
            doc.DocDate = DocumentDate
            doc.Summ = Amount
            doc.Comment = Comment
            With doc
                ' A blank or whitespace currency code is replaced by bos.NCC on this object as
                ' well, so the change remains after Import. Rate and base each default to 1 on
                ' their own: rate 0 with base 100 yields rate 1, base 100.
                If String.IsNullOrWhiteSpace(CurrencyCode) Then CurrencyCode = bos.NCC
                .CurrCode = CurrencyCode
                .CurrExChngRate = If(CurrencyExchangeRate = 0, 1, CurrencyExchangeRate)
                .CurrExChngBase = If(CurrencyExchangeBase = 0, 1, CurrencyExchangeBase)
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
            End With
        End Sub

        ''' <summary>
        ''' Creates ManualEntriesList on first use, appends a new ManualEntryRow and returns that
        ''' row to the caller.
        ''' </summary>
        Public Function AddRow() As ManualEntryRow
            If ManualEntriesList Is Nothing Then
                ManualEntriesList = New List(Of ManualEntryRow)
            End If
            Dim row As New ManualEntryRow()
            ManualEntriesList.Add(row)
            Return row
        End Function

    End Class

End Namespace
