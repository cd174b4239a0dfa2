' Maps a payments-from-account exchange record onto a WG_PaymentsFromAccount document and stores
' it. It follows the same path as the plain payments import: store request, attribute validation,
' base field copy, then the fields declared here, then StoreDocument. It differs by requiring a
' SettlementAccount and by being exposed to COM clients.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange


Namespace Exchange

    ''' <summary>
    ''' AutoDual generates a class interface that COM clients can bind to early or late. The fixed
    ''' Guid keeps the class identifier the same across builds, so registered clients keep finding
    ''' it.
    ''' </summary>
    <ComVisible(True)>
    <Guid("5529B2AB-181C-4F03-807C-0920384C4269")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    <DataContract(Namespace:="http://contracts.vendor.example/Accountant/6.0")>
    Public Class WGPaymentsFromAcc
        Inherits WGConstFeeHold

        ''' <summary>
        ''' Required at the contract level, so deserialization fails when the element is absent,
        ''' whatever the validator attribute says.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=7)>
        <StringValidator(22, True, trimMode:=TrimMode.All)>
        Public Property SettlementAccount As String = String.Empty

        <DataMember(IsRequired:=True, Order:=8)>
        <DateValidator()>
        Public Property CalcDate As Date

        <DataMember(IsRequired:=False, Order:=9)>
        <DateValidator()>
        Public Property TransDate As Date?

        <DataMember(IsRequired:=False, Order:=10)>
        <StringValidator(12, trimMode:=TrimMode.All)>
        Public Property CorrSyntAcc As String = String.Empty

        <DataMember(IsRequired:=False, Order:=20)>
        <StringValidator(12, trimMode:=TrimMode.All)>
        Public Property PrePaySyntAcc As String = String.Empty

        <DataMember(IsRequired:=False, Order:=40)>
        <StringValidator(1, trimMode:=TrimMode.All)>
        Public Property PaymentType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=50)>
        <StringValidator(3, trimMode:=TrimMode.All)>
        Public Property PrePaymentFeeHoldCode As String = String.Empty

        ''' <summary>
        ''' Named Amount in the contract but written to the document's PrePaymentSumma in
        ''' InitializeDocument.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=60)>
        <NumberValidator(16, 2)>
        Public Property PrePaymentAmount As Decimal

        <DataMember(IsRequired:=False, Order:=70)>
        <NumberValidator(6, 2)>
        Public Property Percent As Decimal


        <OnDeserialized()>
        Private Sub OnDeserialized(ByVal context As StreamingContext)
            ' A blank or missing payment type is replaced with "1" before Import reads it.
            ' Initializers do not run when the serializer skips constructors, so the value may be
            ' Nothing here.
            If String.IsNullOrWhiteSpace(Me.PaymentType) Then
                Me.PaymentType = "1"
            End If
        End Sub

        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            Dim sr = CreateStoreRequest(mode)
            ' The flag handed to the validations is True when the store request makes a draft or
            ' this record is flagged deleted.
            Me.DoAttributeValidations(sr.MakeDraft OrElse Me.IsDeleted)

            Dim bos = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc = New WG_PaymentsFromAccount(bos)
            InitializeDocument(bos, doc)

            StoreDocument(bos, doc, sr, False)
        End Sub

        Protected Overrides Sub InitializeDocument(bos As BusinessObjectsServer, doc As WG_ConstFeeHold)
            MyBase.InitializeDocument(bos, doc)

            Dim d = DirectCast(doc, WG_PaymentsFromAccount)
            d.SettlementAccount = Me.SettlementAccount
            d.CalcDate = Me.CalcDate
            d.TransDate = Me.TransDate
            d.CorrSyntAcc = Me.CorrSyntAcc
            d.PrePaySyntAcc = Me.PrePaySyntAcc
            d.PaymentType = Me.PaymentType
            d.PrePaymentFeeHoldCode = Me.PrePaymentFeeHoldCode
            d.PrePaymentSumma = Me.PrePaymentAmount
            d.Percent = Me.Percent
        End Sub

    End Class

End Namespace
